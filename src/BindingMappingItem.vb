''' <summary>
''' Immutable record that pairs a control and one of its property names with a source field name,
''' whose value gets copied into that property.
''' </summary>
Public Class BindingMappingItem

    Private mBindingControl As Windows.Forms.Control
    Private mPropertyName As String
    Private mItemSourceName As String

    ''' <summary>
    ''' Names are stored unchecked; a wrong one surfaces only when reflection later uses it.
    ''' </summary>
    Sub New( _
        ByVal BindingControl As System.Windows.Forms.Control, _
        ByVal PropertyName As String, _
        ByVal ItemSourceName As String)
        mBindingControl = BindingControl
        mPropertyName = PropertyName
        mItemSourceName = ItemSourceName
    End Sub

    Public ReadOnly Property BindingControl() As System.Windows.Forms.Control
        Get
            Return mBindingControl
        End Get
    End Property

    Public ReadOnly Property PropertyName() As String
        Get
            Return mPropertyName
        End Get
    End Property

    Public ReadOnly Property ItemSourceName() As String
        Get
            Return mItemSourceName
        End Get
    End Property

End Class
