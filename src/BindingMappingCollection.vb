''' <summary>
''' Typed list of BindingMappingItem entries built on CollectionBase. The three-argument Add wraps
''' its arguments in a new item and forwards it to the single-item Add, and Item casts each stored
''' entry back to BindingMappingItem.
''' </summary>
Public Class BindingMappingCollection
    Inherits CollectionBase

    Public Shadows Sub Add(ByVal BindingControl As System.Windows.Forms.Control, _
                                            ByVal NomPropriete As String, _
                                            ByVal NomItemSource As String)
        Add(New BindingMappingItem(BindingControl, NomPropriete, NomItemSource))
    End Sub

    Public Overridable Shadows Sub Add(ByVal NewBindingMappingItem As BindingMappingItem)
        List.Add(NewBindingMappingItem)
    End Sub

    Public Overridable Shadows ReadOnly Property Item(ByVal Index As Integer) As _
            BindingMappingItem
        Get
            Return CType(List.Item(Index), BindingMappingItem)
        End Get
    End Property

End Class
