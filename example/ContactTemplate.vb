''' <summary>
''' The template painted in each row: the name in the heading, then the mail link, a call button and
''' an active check box. TemplateListBox finds it by its name in this application's root namespace.
''' </summary>
Public Class ContactTemplate
    Inherits TemplateItem

    Private lblName As New Label With {.Name = "lblName", .Location = New Point(16, 3), .AutoSize = True}
    Private lnkMail As New LinkLabel With {.Name = "lnkMail", .Location = New Point(16, 30), .Size = New Size(200, 16)}
    Private btnCall As New Button With {.Name = "btnCall", .Text = "Call", .Location = New Point(230, 27), .Size = New Size(80, 24)}
    Private chkActive As New CheckBox With {.Name = "chkActive", .Text = "Active", .Location = New Point(16, 54), .Size = New Size(100, 20)}

    Public Sub New()
        Controls.AddRange(New Control() {lblName, lnkMail, btnCall, chkActive})
        DataBindingItemList.Add(lblName, "Text", "Name")
        DataBindingItemList.Add(lnkMail, "Text", "Mail")

        ' Under Mono a LinkLabel lays out its text only once it has a handle.
        lnkMail.Handle.ToString()
    End Sub

    Private Function SelectedName() As String
        Return CType(TemplateListBoxParent.SelectedItem, DataRowView).Item("Name").ToString
    End Function

    Private Sub btnCall_Click(ByVal sender As Object, ByVal e As EventArgs)
        Console.WriteLine("Call " & SelectedName())
    End Sub

    Private Sub lnkMail_LinkClicked(ByVal sender As Object, ByVal e As LinkLabelLinkClickedEventArgs)
        Console.WriteLine("Mail " & SelectedName())
    End Sub

    Private Sub ContactTemplate_CustomDataInitialization(ByVal e As CustomDataInitializationEventArgs) Handles Me.CustomDataInitialization
        chkActive.Checked = CBool(e.DataItem.Item("Active"))
    End Sub

End Class
