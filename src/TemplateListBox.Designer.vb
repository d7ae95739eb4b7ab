Option Explicit On
Option Strict On

Partial Class TemplateListBox
    Inherits ListBox

    Private components As System.ComponentModel.IContainer

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then

            mExpandedCollapsedItems.Clear()
            mExpandedCollapsedItems.TrimToSize()

            mExpandableNonExpandableItems.Clear()
            mExpandableNonExpandableItems.TrimToSize()

            mTooltipTextList.Clear()
            mNonVisibleList.Clear()
            mNonEnabledList.Clear()

            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
    End Sub

End Class
