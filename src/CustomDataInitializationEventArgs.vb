' Event data carrying a list item's index and its DataRowView, both fixed at construction and
' exposed to COM.
Imports System.Runtime.InteropServices

<ComVisible(True)> Public Class CustomDataInitializationEventArgs
    Inherits EventArgs

    Public ReadOnly ListItemIndex As Integer
    Public ReadOnly DataItem As DataRowView

    Sub New(ByVal NewListItemIndex As Integer, ByVal NewDataItem As DataRowView)
        ListItemIndex = NewListItemIndex
        DataItem = NewDataItem
    End Sub

End Class
