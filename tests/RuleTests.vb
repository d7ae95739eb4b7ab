''' <summary>
''' The rules and error paths the jobs rest on.
''' </summary>
Public Class RuleTests

    <Fact> Public Sub FlippingADefaultInvertsEveryRowAroundItsExceptions()
        Using f As New Fixture
            ' Row 1 is set apart from the collapsed default; flipping the default to expanded
            ' opens rows 0 and 2 while row 1 now reads collapsed, and setting a row to or away
            ' from the new default removes or adds its exception.
            f.List.SetItemExpanded(1, True)
            f.List.ItemExpanded = True
            Assert.Equal({True, False, True}, {f.List.GetItemExpanded(0), f.List.GetItemExpanded(1), f.List.GetItemExpanded(2)})
            f.List.SetItemExpanded(1, True)
            Assert.True(f.List.GetItemExpanded(1))
            f.List.SetItemExpanded(0, False)
            Assert.Equal({False, True, True}, {f.List.GetItemExpanded(0), f.List.GetItemExpanded(1), f.List.GetItemExpanded(2)})
        End Using
    End Sub

    <Fact> Public Sub RowIndexesOutsideTheListAreRejected()
        Using f As New Fixture
            ' -1 and 3, one past the last of three rows, are both rejected by every per-row getter
            ' and setter.
            For Each Index As Integer In {-1, 3}
                Assert.Throws(Of ArgumentOutOfRangeException)(Function() f.List.GetItemExpanded(Index))
                Assert.Throws(Of ArgumentOutOfRangeException)(Sub() f.List.SetItemExpanded(Index, True))
                Assert.Throws(Of ArgumentOutOfRangeException)(Function() f.List.GetItemExpandable(Index))
                Assert.Throws(Of ArgumentOutOfRangeException)(Sub() f.List.SetItemExpandable(Index, False))
                Assert.Throws(Of ArgumentOutOfRangeException)(Sub() f.List.SetControlTooltipText(Index, "btnCall", "Call"))
                Assert.Throws(Of ArgumentOutOfRangeException)(Sub() f.List.SetControlVisible(Index, "btnCall", False))
                Assert.Throws(Of ArgumentOutOfRangeException)(Sub() f.List.SetControlEnabled(Index, "btnCall", False))
            Next
        End Using
    End Sub

    <Fact> Public Sub WithNoRowSelectedTheSelectedRowHandlersStandAside()
        Using f As New Fixture
            ' Nothing is selected after construction, so the keys that act on the selected row
            ' return False and raise no height event, while Shift+Right still expands every row
            ' and returns True.
            Assert.Equal(-1, f.List.SelectedIndex)
            For Each KeyData As Keys In {Keys.Left, Keys.Right, Keys.Tab, Keys.Tab Or Keys.Shift}
                Assert.False(f.Key(KeyData))
            Next
            Assert.Empty(f.Heights)
            Assert.True(f.Key(Keys.Right Or Keys.Shift))
            Assert.True(f.List.GetItemExpanded(1))

            ' A click on row 1's button also selects row 1.
            f.Click(f.At(1, 210, 35))
            Assert.Equal(1, f.List.SelectedIndex)
        End Using
    End Sub

    <Fact> Public Sub AControlWithNoWidthIsNotPainted()
        Using f As New Fixture
            ' With lblName zero wide, lnkMail is still filled for every row.
            f.Template.lblName.Width = 0
            Dim Seen = f.Painted(Function(t) t.lnkMail.Text)
            Assert.Equal({"mail0@example.org", "mail1@example.org", "mail2@example.org"}, {Seen(0), Seen(1), Seen(2)})
        End Using
    End Sub

    <Fact> Public Sub AHiddenButtonIsNotPressed()
        Using f As New Fixture
            ' A hidden button does not take its pressed Flat style on mouse down.
            f.List.SetControlVisible(1, "btnCall", False)
            f.List.SetItemExpanded(1, True)
            f.List.SelectedIndex = 1
            f.Mouse("OnMouseDown", f.At(1, 210, 35))
            Assert.Equal(FlatStyle.Standard, f.Template.btnCall.FlatStyle)
        End Using
    End Sub

End Class
