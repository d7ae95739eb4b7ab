''' <summary>
''' The template an application writes: a heading Label and, below HeadingHeight, a LinkLabel, a
''' Button and a CheckBox. TemplateListBox finds it by name in this entry assembly.
''' </summary>
Public Class RowTemplate
    Inherits TemplateItem

    Friend lblName As New Label With {.Name = "lblName", .Location = New Point(16, 2), .Size = New Size(150, 16)}
    Friend lnkMail As New LinkLabel With {.Name = "lnkMail", .Location = New Point(16, 30), .Size = New Size(150, 16)}
    Friend btnCall As New Button With {.Name = "btnCall", .Text = "Call", .Location = New Point(200, 30), .Size = New Size(80, 24)}
    Friend chkActive As New CheckBox With {.Name = "chkActive", .Location = New Point(200, 56), .Size = New Size(80, 20)}

    ''' <summary>
    ''' The instance the list made last, and what its handlers saw.
    ''' </summary>
    Public Shared Current As RowTemplate
    Public Shared Log As New List(Of String)

    Public Sub New()
        Controls.AddRange(New Control() {lblName, lnkMail, btnCall, chkActive})
        DataBindingItemList.Add(lblName, "Text", "Name")
        DataBindingItemList.Add(lnkMail, "Text", "Mail")
        Current = Me
        Log.Clear()
    End Sub

    Private Sub btnCall_Click(ByVal sender As Object, ByVal e As EventArgs)
        Log.Add("btnCall " & TemplateListBoxParent.SelectedIndex)
    End Sub

    Private Sub lnkMail_LinkClicked(ByVal sender As Object, ByVal e As LinkLabelLinkClickedEventArgs)
        Log.Add("lnkMail " & TemplateListBoxParent.SelectedIndex)
    End Sub

    Private Sub RowTemplate_CustomDataInitialization(ByVal e As CustomDataInitializationEventArgs) Handles Me.CustomDataInitialization
        Log.Add("custom " & e.ListItemIndex & " " & e.DataItem("Name").ToString & " " & lblName.Text)
    End Sub

End Class

''' <summary>
''' A template with no mappings, whose button sits inside a panel.
''' </summary>
Public Class PanelTemplate
    Inherits TemplateItem

    Friend pnlCall As New Panel With {.Name = "pnlCall", .Location = New Point(100, 30), .Size = New Size(120, 50)}
    Friend btnCall As New Button With {.Name = "btnCall", .Text = "Call", .Location = New Point(20, 10), .Size = New Size(80, 24)}

    Public Sub New()
        pnlCall.Controls.Add(btnCall)
        Controls.Add(pnlCall)
    End Sub

End Class
