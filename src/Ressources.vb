''' <summary>
''' Loads icons, bitmaps and strings by name from one shared ResourceManager. ObtenirRM creates it
''' on first use from the embedded resources of this class's own assembly and then reuses it.
''' </summary>
Public Class Ressources

    Private Shared mResourceManager As System.Resources.ResourceManager

    Private Shared Function ObtenirRM() As System.Resources.ResourceManager
        If mResourceManager Is Nothing Then
            mResourceManager = _
                New System.Resources.ResourceManager("WindowsControlLibrary7.Ressources", _
                                                     GetType(Ressources).Assembly)
        End If
        Return mResourceManager
    End Function

    Public Shared Function ObtenirIcon(ByVal Nom As String) As System.Drawing.Icon
        ' CType on a missing resource yields Nothing, while an entry of another type throws
        ' InvalidCastException.
        Return CType(ObtenirRM.GetObject(Nom), System.Drawing.Icon)
    End Function

    Public Shared Function ObtenirBitmap(ByVal Nom As String) As System.Drawing.Bitmap
        Return CType(ObtenirRM.GetObject(Nom), System.Drawing.Bitmap)
    End Function

    Public Shared Function ObtenirString(ByVal Nom As String) As String
        Return ObtenirRM.GetString(Nom)
    End Function
End Class
