Partial Class TemplateItem
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            'Libérer les ressources utilisées par la liste de composants
            If mDataBindingItemList IsNot Nothing Then
                mDataBindingItemList.Clear()
            End If
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        '
        'TemplateItem
        '
        Me.BackColor = System.Drawing.SystemColors.Window
        Me.Name = "TemplateItem"
        Me.Size = New System.Drawing.Size(352, 80)

    End Sub

End Class
