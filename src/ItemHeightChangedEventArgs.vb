' Event data holding an item index and whether it is collapsed, both read-only after construction.
Imports System.Runtime.InteropServices
<ComVisible(True)> Public Class ItemHeightChangedEventArgs
    Inherits EventArgs

    Public ReadOnly Index As Integer
    Public ReadOnly IsCollapsed As Boolean

    Sub New(ByVal pIndex As Integer, ByVal pIsCollapsed As Boolean)
        Index = pIndex
        IsCollapsed = pIsCollapsed
    End Sub

End Class
