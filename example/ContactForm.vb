''' <summary>
''' A list of contacts painted through ContactTemplate. Left / Right collapse and expand a row,
''' Shift+Left / Shift+Right all rows, Tab moves through the row's link, button and check box.
''' </summary>
Public Class ContactForm
    Inherits Form

    Private WithEvents lstContacts As New TemplateListBox With {.Dock = DockStyle.Fill}

    Public Sub New()
        Text = "Contacts"
        Size = New Size(360, 400)
        Controls.Add(lstContacts)

        Dim Contacts As New DataTable
        Contacts.Columns.Add("Name")
        Contacts.Columns.Add("Mail")
        Contacts.Columns.Add("Active", GetType(Boolean))
        Contacts.Rows.Add("Ann Archer", "ann@example.org", True)
        Contacts.Rows.Add("Bob Baker", "bob@example.org", False)
        Contacts.Rows.Add("Cid Carter", "cid@example.org", True)
        Contacts.Rows.Add("Dee Dalton", "dee@example.org", False)

        lstContacts.TemplateItemName = "ContactTemplate"
        lstContacts.BindingMode = TemplateListBox.BindingModeType.AutoAndCustom
        ' ShowAlways, so the tip shows also where no window manager makes the form active.
        lstContacts.TooltipCtrl = New ToolTip With {.ShowAlways = True}
        For Each Contact As DataRowView In Contacts.DefaultView
            ' The second argument is the collapsed state.
            lstContacts.Items.Add(Contact, Contact.Item("Name").ToString <> "Ann Archer")
        Next

        lstContacts.SetControlStaticTooltipText("btnCall", "Call this contact")
        lstContacts.SetControlTooltipText(0, "btnCall", "Call Ann at home")
        lstContacts.SetItemExpandable(2, False)
        lstContacts.SetControlEnabled(1, "btnCall", False)
        lstContacts.SetControlVisible(3, "lnkMail", False)
    End Sub

    Private Sub lstContacts_ItemHeightChanged(ByVal sender As Object, ByVal e As ItemHeightChangedEventArgs) Handles lstContacts.ItemHeightChanged
        Console.WriteLine("Row " & e.Index & If(e.IsCollapsed, " collapsed", " expanded"))
    End Sub

    Public Shared Sub Main()
        Application.Run(New ContactForm)
    End Sub

End Class
