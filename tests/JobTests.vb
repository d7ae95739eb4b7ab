''' <summary>
''' One test for each job of the library, through a form, a template and a DataTable's rows.
''' </summary>
Public Class JobTests

    ''' <summary>
    ''' In the default binding mode the DataBindingItemList mappings copy Name into lblName and Mail
    ''' into lnkMail for each painted row, and Log stays empty, so CustomDataInitialization is not
    ''' raised.
    ''' </summary>
    <Fact> Public Sub AutomaticBindingFillsTheTemplateFromEachRow()
        Using f As New Fixture
            Dim Seen = f.Painted(Function(t) t.lblName.Text & " " & t.lnkMail.Text)
            Assert.Equal("Name1 mail1@example.org", Seen(1))
            Assert.Equal("Name2 mail2@example.org", Seen(2))
            Assert.Empty(RowTemplate.Log)
        End Using

        ' A template with no mappings is painted, its nested button at the panel's offset.
        Using f As New Fixture("PanelTemplate")
            f.List.ExpandAll()
            Dim b As Bitmap = f.Snapshot()
            ' The nested button spans 120,40 to 200,64 in the row (panel at 100,30 plus button at
            ' 20,10); 60,22 lies where the button would sit without the panel's offset, so it must
            ' stay window-coloured.
            Dim Nested As Point = f.At(0, 160, 52), Unmoved As Point = f.At(0, 60, 22)
            Assert.NotEqual(SystemColors.Window.ToArgb, b.GetPixel(Nested.X, Nested.Y).ToArgb)
            Assert.Equal(SystemColors.Window.ToArgb, b.GetPixel(Unmoved.X, Unmoved.Y).ToArgb)
        End Using
    End Sub

    <Fact> Public Sub CustomBindingRaisesCustomDataInitialization()
        Using f As New Fixture
            ' In Custom mode the mappings are skipped: lblName is blanked first, and the entry
            ' "custom 1 Name1 " shows it is still empty when the event runs for row 1.
            f.List.BindingMode = TemplateListBox.BindingModeType.Custom
            f.Template.lblName.Text = ""
            f.Snapshot()
            Assert.Contains("custom 1 Name1 ", RowTemplate.Log)

            ' In AutoAndCustom the mappings run first, so the handler already sees Name1 in
            ' lblName.
            f.List.BindingMode = TemplateListBox.BindingModeType.AutoAndCustom
            f.Snapshot()
            Assert.Contains("custom 1 Name1 Name1", RowTemplate.Log)
        End Using
    End Sub

    <Fact> Public Sub WithNoTemplateNameRowsAreDrawnAsText()
        Using f As New Fixture(Nothing, 0)
            f.List.Items.Add("plain row")
            f.Mouse("OnMouseMove", f.At(0, 5, 5))
            Dim b As Bitmap = f.Snapshot()
            Dim Ink As Integer = 0
            ' Dark pixels are counted over the first 61 columns of row 0; more than 20 means the
            ' string was drawn as text.
            For x As Integer = 0 To 60
                For y As Integer = 0 To f.List.GetItemRectangle(0).Height - 1
                    If b.GetPixel(x, y).GetBrightness < 0.5 Then Ink += 1
                Next
            Next
            Assert.True(Ink > 20)
        End Using
    End Sub

    <Fact> Public Sub OneRowExpandsAndCollapses()
        Using f As New Fixture
            Assert.False(f.List.GetItemExpanded(1))
            Assert.Equal(f.Template.HeadingHeight, f.List.GetItemRectangle(1).Height)

            f.List.SetItemExpanded(1, True)
            ' The repeated call changes nothing, so only one "1 expanded" event is recorded.
            f.List.SetItemExpanded(1, True)
            Assert.True(f.List.GetItemExpanded(1))
            Assert.Equal(f.Template.Height + 10, f.List.GetItemRectangle(1).Height)
            f.List.SetItemExpanded(1, False)
            Assert.Equal({"1 expanded", "1 collapsed"}, f.Heights)

            ' Row 3 is added with True and comes out collapsed; row 4 is added with False and
            ' comes out expanded.
            f.List.Items.Add(f.Table.DefaultView(0), True)
            f.List.Items.Add(f.Table.DefaultView(1), False)
            Assert.False(f.List.GetItemExpanded(3))
            Assert.True(f.List.GetItemExpanded(4))

            ' The icon sits at the top-left corner of expandable rows only.
            f.List.SetItemExpandable(2, False)
            ' The raw pixel 5,5 is taken as row 0's corner; the selected row 0 has its icon there,
            ' so not the highlight colour, while the non-expandable row 2 shows highlight at the
            ' same offset.
            f.List.SelectedIndex = 0
            Dim b As Bitmap = f.Snapshot()
            Assert.NotEqual(SystemColors.Highlight.ToArgb, b.GetPixel(5, 5).ToArgb)
            f.List.SelectedIndex = 2
            b = f.Snapshot()
            Dim p As Point = f.At(2, 5, 5)
            Assert.Equal(SystemColors.Highlight.ToArgb, b.GetPixel(p.X, p.Y).ToArgb)
        End Using
    End Sub

    <Fact> Public Sub AllExpandableRowsExpandAndCollapseKeepingTheSelection()
        Using f As New Fixture
            ' ExpandAll and CollapseAll pass over row 1, which cannot expand, raise their events
            ' in row order and leave SelectedIndex at 2.
            f.List.SetItemExpandable(1, False)
            f.List.SelectedIndex = 2
            f.List.ExpandAll()
            Assert.Equal({True, False, True}, {f.List.GetItemExpanded(0), f.List.GetItemExpanded(1), f.List.GetItemExpanded(2)})
            Assert.Equal(2, f.List.SelectedIndex)
            f.List.CollapseAll()
            Assert.Equal({"0 expanded", "2 expanded", "0 collapsed", "2 collapsed"}, f.Heights)
            Assert.Equal(2, f.List.SelectedIndex)
        End Using
    End Sub

    <Fact> Public Sub ExpandableIsTheDefaultWithExceptions()
        Using f As New Fixture
            f.List.SetItemExpandable(1, False)
            Assert.Equal({True, False, True}, {f.List.GetItemExpandable(0), f.List.GetItemExpandable(1), f.List.GetItemExpandable(2)})
            ' Expanding a non-expandable row is ignored rather than rejected.
            f.List.SetItemExpanded(1, True)
            Assert.False(f.List.GetItemExpanded(1))

            ' Flipping the default inverts every row, and row 1, set apart before, stays apart and
            ' becomes the only expandable one.
            f.List.ItemExpandable = False
            Assert.Equal({False, True, False}, {f.List.GetItemExpandable(0), f.List.GetItemExpandable(1), f.List.GetItemExpandable(2)})
        End Using
    End Sub

    <Fact> Public Sub MouseTogglesTheIconPressesButtonsAndRunsHandlers()
        Using f As New Fixture
            f.List.SelectedIndex = 1
            f.Click(f.At(1, 5, 5))
            Assert.True(f.List.GetItemExpanded(1))

            ' 210,35 is inside btnCall (200,30 to 280,54): the template's button takes Flat style
            ' while pressed, and mouse up restores Standard and runs btnCall_Click.
            f.Mouse("OnMouseDown", f.At(1, 210, 35))
            Assert.Equal(FlatStyle.Flat, f.Template.btnCall.FlatStyle)
            f.Mouse("OnMouseUp", f.At(1, 210, 35))
            Assert.Equal(FlatStyle.Standard, f.Template.btnCall.FlatStyle)
            ' 20,35 is inside lnkMail (16,30 to 166,46); neither handler has a Handles clause or
            ' AddHandler, so these log entries, tagged with SelectedIndex 1, come from the list
            ' invoking them.
            f.Click(f.At(1, 20, 35))
            Assert.Equal({"btnCall 1", "lnkMail 1"}, RowTemplate.Log)

            ' With no handler of its name, the control's own OnClick runs.
            Dim Checked As Boolean = f.Template.chkActive.Checked
            f.Click(f.At(1, 205, 60))
            Assert.NotEqual(Checked, f.Template.chkActive.Checked)

            f.Mouse("OnMouseMove", f.At(1, 20, 35))
            Assert.Equal(Cursors.Hand, f.List.Cursor)
            f.Mouse("OnMouseMove", f.At(1, 210, 35))
            Assert.Equal(Cursors.Default, f.List.Cursor)

            f.Click(f.At(1, 5, 5))
            Assert.False(f.List.GetItemExpanded(1))
        End Using
    End Sub

    <Fact> Public Sub KeysExpandRowsAndTabThroughTheRowControls()
        Using f As New Fixture
            f.List.SelectedIndex = 0
            ' Right returns True when it expands the selected row and Left collapses it; the Shift
            ' forms act on every row and keep row 0 selected.
            Assert.True(f.Key(Keys.Right))
            Assert.True(f.List.GetItemExpanded(0))
            f.Key(Keys.Left)
            Assert.False(f.List.GetItemExpanded(0))
            f.Key(Keys.Right Or Keys.Shift)
            Assert.True(f.List.GetItemExpanded(2))
            f.Key(Keys.Left Or Keys.Shift)
            Assert.False(f.List.GetItemExpanded(2))
            Assert.Equal(0, f.List.SelectedIndex)

            ' Tab walks lnkMail, btnCall, chkActive on row 0 although it is collapsed again: Enter
            ' fires the link, Space does not; both click the button; only Space toggles the check
            ' box; a fourth Tab returns False.
            Assert.True(f.Key(Keys.Tab))
            f.Key(Keys.Enter)
            f.Key(Keys.Space)
            Assert.True(f.Key(Keys.Tab))
            f.Key(Keys.Enter)
            f.Key(Keys.Space)
            Assert.True(f.Key(Keys.Tab))
            Dim Checked As Boolean = f.Template.chkActive.Checked
            f.Key(Keys.Enter)
            Assert.Equal(Checked, f.Template.chkActive.Checked)
            f.Key(Keys.Space)
            Assert.NotEqual(Checked, f.Template.chkActive.Checked)
            Assert.False(f.Key(Keys.Tab))
            Assert.Equal({"lnkMail 0", "btnCall 0", "btnCall 0"}, RowTemplate.Log)

            ' Both Shift+Tab steps are consumed by the list.
            Assert.True(f.Key(Keys.Tab Or Keys.Shift))
            Assert.True(f.Key(Keys.Tab Or Keys.Shift))
            f.Key(Keys.Enter)
            Assert.Equal("btnCall 0", RowTemplate.Log.Last)

            ' Moving to another row ends tab mode, so Enter clicks nothing there.
            f.List.SelectedIndex = 1
            f.Key(Keys.Enter)
            Assert.Equal("btnCall 0", RowTemplate.Log.Last)
        End Using
    End Sub

    <Fact> Public Sub TheTooltipFollowsTheHoveredControl()
        Using f As New Fixture
            ' Per-row text and per-name static text are stored apart, and unset entries read back
            ' as Nothing.
            f.List.TooltipCtrl = New ToolTip
            f.List.SetControlStaticTooltipText("btnCall", "Call")
            f.List.SetControlTooltipText(1, "btnCall", "Call Name1")
            Assert.Equal("Call", f.List.GetControlStaticTooltipText("btnCall"))
            Assert.Equal("Call Name1", f.List.GetControlTooltipText(1, "btnCall"))
            Assert.Null(f.List.GetControlTooltipText(0, "btnCall"))
            Assert.Null(f.List.GetControlStaticTooltipText("lnkMail"))

            f.List.ExpandAll()
            ' Hovering with no button held: row 1's own text wins over the static text, 100,70
            ' hits no control and clears the tip, and row 0 falls back to the static text.
            f.Mouse("OnMouseMove", f.At(1, 210, 35), MouseButtons.None)
            Assert.Equal("Call Name1", f.List.TooltipCtrl.GetToolTip(f.List))
            f.Mouse("OnMouseMove", f.At(1, 100, 70), MouseButtons.None)
            Assert.Equal("", f.List.TooltipCtrl.GetToolTip(f.List))
            f.Mouse("OnMouseMove", f.At(0, 210, 35), MouseButtons.None)
            Assert.Equal("Call", f.List.TooltipCtrl.GetToolTip(f.List))
        End Using
    End Sub

    <Fact> Public Sub ControlsAreHiddenOrDisabledInOneRow()
        Using f As New Fixture
            ' Each setting applies to one row only; the other rows keep the template's visible,
            ' enabled button.
            f.List.SetControlVisible(1, "btnCall", False)
            f.List.SetControlEnabled(2, "btnCall", False)
            Assert.Equal({True, False, True}, {f.List.GetControlVisible(0, "btnCall"), f.List.GetControlVisible(1, "btnCall"), f.List.GetControlVisible(2, "btnCall")})
            Assert.Equal({True, True, False}, {f.List.GetControlEnabled(0, "btnCall"), f.List.GetControlEnabled(1, "btnCall"), f.List.GetControlEnabled(2, "btnCall")})

            f.List.ExpandAll()
            ' The shared button's Enabled is switched per row as each row is painted.
            Dim Enabled = f.Painted(Function(t) t.btnCall.Enabled.ToString)
            Assert.Equal({"True", "True", "False"}, {Enabled(0), Enabled(1), Enabled(2)})
            Dim b As Bitmap = f.Snapshot()
            ' 240,53 lies inside btnCall's bounds (200,30 to 280,54), so the hidden button in row
            ' 1 leaves window colour there.
            Dim Shown As Point = f.At(0, 240, 53), Hidden As Point = f.At(1, 240, 53)
            Assert.NotEqual(SystemColors.Window.ToArgb, b.GetPixel(Shown.X, Shown.Y).ToArgb)
            Assert.Equal(SystemColors.Window.ToArgb, b.GetPixel(Hidden.X, Hidden.Y).ToArgb)

            For Each Row As Integer In {1, 2}
                f.List.SelectedIndex = Row
                f.Click(f.At(Row, 210, 35))
            Next
            Assert.Empty(RowTemplate.Log)
        End Using
    End Sub

    <Fact> Public Sub TemplateItemPassesItsCallsToTheListAndDrawsItsHeading()
        Using f As New Fixture
            Dim t As RowTemplate = f.Template
            ' TemplateListBoxParent is the list that made the template; its helper methods take
            ' the control itself and act on the list's per-name settings, as the reads through
            ' f.List show.
            Assert.Same(f.List, t.TemplateListBoxParent)
            t.SetControlStaticTooltipText(t.btnCall, "Call")
            t.SetControlTooltipText(1, t.btnCall, "Call Name1")
            t.SetControlVisible(1, t.lnkMail, False)
            t.SetControlEnabled(2, t.btnCall, False)
            Assert.Equal("Call", f.List.GetControlStaticTooltipText("btnCall"))
            Assert.Equal("Call Name1", t.GetControlTooltipText(1, t.btnCall))
            Assert.Equal("Call", t.GetControlStaticTooltipText(t.btnCall))
            Assert.False(f.List.GetControlVisible(1, "lnkMail"))
            Assert.False(t.GetControlVisible(1, t.lnkMail))
            Assert.False(t.GetControlEnabled(2, t.btnCall))
        End Using

        Using Form As New Form
            ' This is a bare TemplateItem outside any list: with HeadingHeight 40 the test expects
            ' white at 5,5, black at 100,40, and the red BackColor at 100,21.
            Dim Item As New TemplateItem With {.BackColor = Color.Red, .HeadingHeight = 40}
            Form.Controls.Add(Item)
            Form.Show()
            Application.DoEvents()
            Dim b As New Bitmap(Item.Width, Item.Height)
            Item.DrawToBitmap(b, New Rectangle(0, 0, Item.Width, Item.Height))
            Assert.Equal(Color.White.ToArgb, b.GetPixel(5, 5).ToArgb)
            Assert.Equal(Color.Black.ToArgb, b.GetPixel(100, 40).ToArgb)
            Assert.Equal(Color.Red.ToArgb, b.GetPixel(100, 21).ToArgb)
        End Using
    End Sub

    <Fact> Public Sub ResourcesAreReadByName()
        ' Plus.bmp and Moins.bmp are both 12 by 12, and an unknown name gives Nothing from each
        ' reader rather than an exception.
        Assert.Equal(New Size(12, 12), Ressources.ObtenirBitmap("Plus.bmp").Size)
        Assert.Equal(New Size(12, 12), Ressources.ObtenirBitmap("Moins.bmp").Size)
        Assert.Null(Ressources.ObtenirBitmap("Nothing.bmp"))
        Assert.Null(Ressources.ObtenirIcon("Nothing.ico"))
        Assert.Null(Ressources.ObtenirString("Nothing"))
    End Sub

End Class
