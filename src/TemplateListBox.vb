Option Explicit On
Option Strict On

Imports System.ComponentModel
Imports System.Reflection

<ToolboxBitmapAttribute(GetType(TemplateListBox), "TemplateListBox.bmp")> _
Partial Public Class TemplateListBox

#Region "Local Variables"
    ''' <summary>
    ''' An empty or blank name (checked with Trim) means no template: rows keep the default height
    ''' and are drawn as their ToString text. A non-blank name is resolved as a type in the entry
    ''' assembly by GetUserControlItem and again by PerformControlClick.
    ''' </summary>
    Private mTemplItemName As String = ""
    ''' <summary>
    ''' The single instance that measures and paints every row; OnDrawItem rebinds it to each row's
    ''' data just before painting, so nothing on it belongs to one row between paints.
    ''' </summary>
    Private mTemplItem As TemplateItem
    ''' <summary>
    ''' Drawn at the top-left of expandable rows: mImgMoins when the row is expanded, mImgPlus when
    ''' it is collapsed.
    ''' </summary>
    Private mImgPlus, mImgMoins As Bitmap
    ''' <summary>
    ''' Row indexes whose expanded state is the opposite of mItemExpanded. With mItemExpanded False
    ''' and a list of {3}, only row 3 is expanded; with True, every row but 3 is.
    ''' </summary>
    Private mExpandedCollapsedItems As New System.Collections.ArrayList
    ''' <summary>
    ''' Row indexes whose expandable state is the opposite of mItemExpandable, read the same way as
    ''' mExpandedCollapsedItems.
    ''' </summary>
    Private mExpandableNonExpandableItems As New System.Collections.ArrayList
    ''' <summary>
    ''' Read by OnDrawItem on every row paint to choose how the template receives the row's data.
    ''' </summary>
    Private mBindingMode As BindingModeType = BindingModeType.Automatic
    ''' <summary>
    ''' True while Tab or Shift+Tab has put keyboard focus on a control inside the selected row. It
    ''' mutes the selected row colour, hides the list's own focus rectangle and lets Enter and Space
    ''' click; moving to another row clears it.
    ''' </summary>
    Private mTabMode As Boolean = False
    ''' <summary>
    ''' Position in mTemplItem.Controls, top level only, of the control focused in tab mode; -1
    ''' before the first Tab.
    ''' </summary>
    Private mIndexCtrlFocused As Integer = -1
    ''' <summary>
    ''' Row selected before the current one; it is repainted when the selection moves and after a
    ''' fallback click. It starts at 0.
    ''' </summary>
    Private mLastSelectedIndex As Integer = 0
    ''' <summary>
    ''' Nothing turns off all tooltip handling in OnMouseMove; texts can still be stored meanwhile.
    ''' </summary>
    Private mTooltipCtrl As ToolTip = Nothing
    ''' <summary>
    ''' Keys are the control name joined to the row index, so "btnOk" on row 3 is "btnOk3"; static
    ''' texts meant for every row use the suffix "-1" instead.
    ''' </summary>
    Private mTooltipTextList As New Hashtable
    ''' <summary>
    ''' Only the presence of a key matters: a name-and-row key here means that control is hidden on
    ''' that row, and any key not here reads as visible.
    ''' </summary>
    Private mNonVisibleList As New Hashtable
    ''' <summary>
    ''' Same scheme as mNonVisibleList: a key present means that control is disabled on that row.
    ''' </summary>
    Private mNonEnabledList As New Hashtable
    ''' <summary>
    ''' Whether the shared tooltip currently holds text set by OnMouseMove, so moving within the
    ''' same control does not set it again.
    ''' </summary>
    Private mTooltipDisplayed As Boolean = False
    ' default mode implies NON-EXPANDABLE ITEMS by default
    Private mItemExpanded As Boolean = False
    ''' <summary>
    ''' Every row is expandable unless its index is listed in mExpandableNonExpandableItems.
    ''' </summary>
    Private mItemExpandable As Boolean = True
#End Region

#Region "New"
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Variable owner draw makes the ListBox ask OnMeasureItem for each row's height, which
        ' lets expanded rows be taller than collapsed ones.
        DrawMode = System.Windows.Forms.DrawMode.OwnerDrawVariable
        SetStyle(ControlStyles.DoubleBuffer, True)

        ' The two expand images are loaded once here and reused by every row paint.
        mImgPlus = Ressources.ObtenirBitmap("Plus.bmp")
        mImgMoins = Ressources.ObtenirBitmap("Moins.bmp")

        ' Until TemplateItemName is set, the plain TemplateItem serves the mouse and key handlers.
        GetUserControlItem()
    End Sub
#End Region

#Region "Events"
    ''' <summary>
    ''' Raised by SetItemExpanded only when a row's state actually changes; the second argument is
    ''' Not IsExpanded, so it is True for a collapse. From CollapseAll and ExpandAll it fires for
    ''' each row before their single RefreshItems, so row heights are not yet updated when handlers
    ''' run.
    ''' </summary>
    Public Event ItemHeightChanged(ByVal sender As Object, ByVal e As ItemHeightChangedEventArgs)
#End Region

#Region "Properties"
    ''' <summary>
    ''' Read by OnDrawItem: Automatic calls BindingDataInitialization, Custom calls
    ''' RaiseCustomDataInitialization, and any other value calls both, the automatic one first.
    ''' </summary>
    Public Enum BindingModeType
        Automatic = 0
        Custom = 1
        AutoAndCustom = 2
    End Enum

    ''' <summary>
    ''' The setter does not repaint; a new mode shows on the next row paint.
    ''' </summary>
    <Browsable(True)> _
    Public Property BindingMode() As BindingModeType
        Get
            Return mBindingMode
        End Get
        Set(ByVal value As BindingModeType)
            mBindingMode = value
        End Set
    End Property

    ''' <summary>
    ''' Outside design mode, setting a name builds the new template at once, so an unknown name
    ''' throws from the setter; after that the list repaints with the new template.
    ''' </summary>
    Public Property TemplateItemName() As String
        Get
            Return mTemplItemName
        End Get
        Set(ByVal value As String)
            mTemplItemName = value

            ' Replaces mTemplItem and resets ItemHeight to the new template's HeadingHeight before
            ' the repaint.
            GetUserControlItem()
            Me.Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Only stored; OnMouseMove sets texts on this one tooltip for the whole list box as the
    ''' pointer moves over template controls.
    ''' </summary>
    Public Property TooltipCtrl() As ToolTip
        Get
            Return mTooltipCtrl
        End Get
        Set(ByVal value As ToolTip)
            mTooltipCtrl = value

        End Set
    End Property

    ''' <summary>
    ''' Flipping the default also flips the meaning of every index already in
    ''' mExpandedCollapsedItems: with {3} listed, changing False to True collapses row 3 and expands
    ''' all others. The setter neither remeasures nor repaints rows.
    ''' </summary>
    Public Property ItemExpanded() As Boolean
        Get
            Return mItemExpanded
        End Get
        Set(ByVal value As Boolean)
            mItemExpanded = value

        End Set
    End Property

    ''' <summary>
    ''' Like ItemExpanded, flipping this inverts every row's expandable state at once, and the
    ''' setter neither repaints nor touches expanded state.
    ''' </summary>
    Public Property ItemExpandable() As Boolean
        Get
            Return mItemExpandable
        End Get
        Set(ByVal value As Boolean)
            mItemExpandable = value

        End Set
    End Property

#End Region

#Region "Public"

    ''' <summary>
    ''' The result is the default flag XORed with membership in the exception list, e.g. a default
    ''' of True with the index listed gives False.
    ''' </summary>
    Public Function GetItemExpandable(ByVal Index As Integer) As Boolean
        If Index < 0 OrElse Index >= Items.Count Then
            Throw New System.ArgumentOutOfRangeException("Index", "The Index value: " & Index.ToString & " is out of range.")
        End If

        If mItemExpandable = True Then
            If mExpandableNonExpandableItems.IndexOf(Index) <> -1 Then
                Return False
            Else
                Return True
            End If
        Else
            If mExpandableNonExpandableItems.IndexOf(Index) <> -1 Then
                Return True
            Else
                Return False
            End If
        End If

    End Function

    ''' <summary>
    ''' Stores only rows that differ from mItemExpandable: making a row match the default removes
    ''' its index, and making it differ adds it once. ArrayList.Remove does nothing when the index
    ''' is absent. Expanded state is left as it was, and OnMeasureItem reads only GetItemExpanded.
    ''' </summary>
    Public Sub SetItemExpandable(ByVal Index As Integer, ByVal EstRoulable As Boolean)
        If Index < 0 OrElse Index >= Items.Count Then
            Throw New System.ArgumentOutOfRangeException("Index", "The Index value: " & Index.ToString & " is out of range.")
        End If

        If mItemExpandable = True Then
            If EstRoulable = True Then
                mExpandableNonExpandableItems.Remove(Index)
            Else
                If (mExpandableNonExpandableItems.IndexOf(Index)) = -1 Then
                    mExpandableNonExpandableItems.Add(Index)
                End If
            End If
        Else
            If EstRoulable = True Then
                If (mExpandableNonExpandableItems.IndexOf(Index)) = -1 Then
                    mExpandableNonExpandableItems.Add(Index)
                End If
            Else
                mExpandableNonExpandableItems.Remove(Index)
            End If
        End If

        ' Shrinks the list's spare capacity once it exceeds the row count, e.g. capacity 16 with 5
        ' rows trims down to the number of stored indexes.
        If mExpandableNonExpandableItems.Capacity > Items.Count Then
            mExpandableNonExpandableItems.TrimToSize()
        End If

        ' Only this row is repainted, so its plus or minus image appears or disappears; its height
        ' is not remeasured.
        Invalidate(GetItemRectangle(Index))
    End Sub

    ''' <summary>
    ''' Same XOR scheme as GetItemExpandable, against mItemExpanded and mExpandedCollapsedItems;
    ''' expandable state is not consulted here.
    ''' </summary>
    Public Function GetItemExpanded(ByVal Index As Integer) As Boolean
        If Index < 0 OrElse Index >= Items.Count Then
            Throw New System.ArgumentOutOfRangeException("Index", "The Index value: " & Index.ToString & " is out of range.")
        End If

        If mItemExpanded = True Then
            If mExpandedCollapsedItems.IndexOf(Index) <> -1 Then
                Return False
            Else
                Return True
            End If
        Else
            If mExpandedCollapsedItems.IndexOf(Index) <> -1 Then
                Return True
            Else
                Return False
            End If
        End If
    End Function

    Public Sub SetItemExpanded(ByVal Index As Integer, ByVal IsExpanded As Boolean)
        ' Public callers get a RefreshItems whenever the state changes, so heights follow the new
        ' state straight away.
        SetItemExpanded(Index, IsExpanded, True)
    End Sub

    Private Sub SetItemExpanded(ByVal Index As Integer, ByVal IsExpanded As Boolean, ByVal Refresh As Boolean)
        If Index < 0 OrElse Index >= Items.Count Then
            Throw New System.ArgumentOutOfRangeException("Index", "The Index value: " & Index.ToString & " is out of range.")
        End If

        ' Non-expandable rows, and requests that match the current state, change nothing: there is
        ' no refresh and no event.
        If (GetItemExpandable(Index) = True) AndAlso (GetItemExpanded(Index) <> IsExpanded) Then
            ' Same exception-list bookkeeping as SetItemExpandable, against mItemExpanded.
            If mItemExpanded = True Then
                If IsExpanded = True Then
                    mExpandedCollapsedItems.Remove(Index)
                Else
                    If (mExpandedCollapsedItems.IndexOf(Index)) = -1 Then
                        mExpandedCollapsedItems.Add(Index)
                    End If
                End If
            Else
                If IsExpanded = True Then
                    If (mExpandedCollapsedItems.IndexOf(Index)) = -1 Then
                        mExpandedCollapsedItems.Add(Index)
                    End If
                Else
                    mExpandedCollapsedItems.Remove(Index)
                End If
            End If

            If mExpandedCollapsedItems.Capacity > Items.Count Then
                mExpandedCollapsedItems.TrimToSize()
            End If

            ' RefreshItems re-adds the rows, so OnMeasureItem runs again with the new state;
            ' CollapseAll and ExpandAll pass False and refresh once after their loop.
            If Refresh = True Then
                RefreshItems()
            End If

            RaiseEvent ItemHeightChanged(Me, New ItemHeightChangedEventArgs(Index, Not IsExpanded))
        End If
    End Sub

    ''' <summary>
    ''' Uses Me.Parent for the wait cursor, so the list box must have a parent when this runs.
    ''' </summary>
    Public Sub CollapseAll()

        'suspend layout the set itemExpanded so that layout is buffered, while still setting item sizes.
        Me.Parent.Cursor = Cursors.WaitCursor
        Me.SuspendLayout()

        Dim i As Integer
        ' The selection is saved before the loop and set back after RefreshItems.
        Dim CurIndex As Integer = Me.SelectedIndex
        For i = 0 To Me.Items.Count - 1
            If GetItemExpandable(i) = True Then
                ' Refresh is False here, so each row only changes state and raises its event; the
                ' single RefreshItems below remeasures all rows.
                Call SetItemExpanded(i, False, False)
            End If
        Next
        RefreshItems()

        Me.ResumeLayout()
        Me.SelectedIndex = CurIndex
        Me.Parent.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Mirror of CollapseAll: each expandable row is expanded without a refresh, then one
    ''' RefreshItems follows and the selection is restored.
    ''' </summary>
    Public Sub ExpandAll()

        'suspend layout the set itemExpanded so that layout is buffered, while still setting item sizes.
        Parent.Cursor = Cursors.WaitCursor
        Me.SuspendLayout()

        Dim i As Integer
        Dim CurIndex As Integer = Me.SelectedIndex
        For i = 0 To Me.Items.Count - 1
            If GetItemExpandable(i) = True Then Call SetItemExpanded(i, True, False)
        Next
        RefreshItems()

        Me.ResumeLayout()
        Me.SelectedIndex = CurIndex
        Parent.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Static tooltips use the key suffix "-1", which a row key never produces, because row setters
    ''' reject negative indexes. Returns Nothing if no static text was set for the control.
    ''' </summary>
    Public Function GetControlStaticTooltipText(ByVal ControlName As String) As String
        Dim TooltipKey As String

        'tooltip key for this control, for all ListBox lines
        TooltipKey = ControlName & "-1"

        Return CType(mTooltipTextList.Item(TooltipKey), String)
    End Function

    ''' <summary>
    ''' No index check is made: the static text covers this control on every row that has no
    ''' row-specific text.
    ''' </summary>
    Public Sub SetControlStaticTooltipText(ByVal ControlName As String, ByVal TooltipText As String)
        Dim TooltipKey As String

        'tooltip key for this control, for all ListBox lines
        TooltipKey = ControlName & "-1"

        'add or update control's tooltip text
        If mTooltipTextList.ContainsKey(TooltipKey) = False Then
            ' Hashtable.Add throws on an existing key, which is why a second call with the same
            ' name takes the update branch.
            mTooltipTextList.Add(TooltipKey, TooltipText)
        Else
            mTooltipTextList.Item(TooltipKey) = TooltipText
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing if no text was set for this control and row.
    ''' </summary>
    Public Function GetControlTooltipText(ByVal ListItemIndex As Integer, ByVal ControlName As String) As String
        ' There is no range check, so an index of -1 builds the static key and returns the static
        ' text.
        Dim TooltipKey As String

        'check if this combination of index and controlname exists in our hashtable
        TooltipKey = ControlName & ListItemIndex.ToString

        Return CType(mTooltipTextList.Item(TooltipKey), String)
    End Function

    ''' <summary>
    ''' Row-specific text takes precedence over static text in OnMouseMove, for this row only.
    ''' </summary>
    Public Sub SetControlTooltipText(ByVal ListItemIndex As Integer, ByVal ControlName As String, ByVal TooltipText As String)
        Dim TooltipKey As String

        If ListItemIndex < 0 OrElse ListItemIndex >= Items.Count Then
            Throw New System.ArgumentOutOfRangeException("ListItemIndex", "The Index value: " & ListItemIndex.ToString & " is out of range.")
        End If

        'key for this control, that specific ListBox line
        TooltipKey = ControlName & ListItemIndex.ToString

        'add or update control's tooltip text related to that specific ListBox line
        If mTooltipTextList.ContainsKey(TooltipKey) = False Then
            mTooltipTextList.Add(TooltipKey, TooltipText)
        Else
            mTooltipTextList.Item(TooltipKey) = TooltipText
        End If
    End Sub

    ''' <summary>
    ''' Needs no range check: any key missing from mNonVisibleList reads as visible, including
    ''' indexes never set.
    ''' </summary>
    Public Function GetControlVisible(ByVal Index As Integer, ByVal ControlName As String) As Boolean
        Dim ControlKey As String

        'check if this combination of index and controlname exists in our hashtable
        ControlKey = ControlName & Index.ToString

        If mNonVisibleList.ContainsKey(ControlKey) = True Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Hiding adds the key once and showing removes it, so the table only ever lists hidden pairs.
    ''' The stored value is always False and is not read.
    ''' </summary>
    Public Sub SetControlVisible(ByVal ListItemIndex As Integer, ByVal ControlName As String, ByVal ControlVisible As Boolean)
        Dim ControlKey As String

        If ListItemIndex < 0 OrElse ListItemIndex >= Items.Count Then
            Throw New System.ArgumentOutOfRangeException("ListItemIndex", "The Index value: " & ListItemIndex.ToString & " is out of range.")
        End If

        'check if this combination of index and controlname exists in our hashtable
        ControlKey = ControlName & ListItemIndex.ToString

        If ControlVisible = False Then
            If mNonVisibleList.ContainsKey(ControlKey) = False Then
                mNonVisibleList.Add(ControlKey, ControlVisible)
            End If
        Else
            mNonVisibleList.Remove(ControlKey)
        End If
    End Sub

    ''' <summary>
    ''' Same rule as GetControlVisible, against mNonEnabledList: an absent key means enabled.
    ''' </summary>
    Public Function GetControlEnabled(ByVal Index As Integer, ByVal ControlName As String) As Boolean
        Dim ControlKey As String

        'check if this combination of index and controlname exists in our hashtable
        ControlKey = ControlName & Index.ToString

        If mNonEnabledList.ContainsKey(ControlKey) = True Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Same bookkeeping as SetControlVisible: disabling adds the key once, enabling removes it.
    ''' </summary>
    Public Sub SetControlEnabled(ByVal ListItemIndex As Integer, ByVal ControlName As String, ByVal ControlEnabled As Boolean)
        Dim ControlKey As String

        If ListItemIndex < 0 OrElse ListItemIndex >= Items.Count Then
            Throw New System.ArgumentOutOfRangeException("ListItemIndex", "The Index value: " & ListItemIndex.ToString & " is out of range.")
        End If

        'check if this combination of index and controlname exists in our hashtable
        ControlKey = ControlName & ListItemIndex.ToString

        If ControlEnabled = False Then
            If mNonEnabledList.ContainsKey(ControlKey) = False Then
                mNonEnabledList.Add(ControlKey, ControlEnabled)
            End If
        Else
            mNonEnabledList.Remove(ControlKey)
        End If


    End Sub
#End Region

#Region "Implementation"
    ''' <summary>
    ''' In design mode nothing is built and mTemplItem keeps its earlier value, which is Nothing on
    ''' a fresh control; the Nothing checks in ProcessCmdKey and OnSizeChanged cover that case.
    ''' </summary>
    Private Sub GetUserControlItem()

        If Not Me.DesignMode Then

            If mTemplItemName.Trim.Length <> 0 Then
                ' there is a user control with the template

                ' calculate the class name
                Dim AppName As String = Assembly.GetEntryAssembly.FullName
                ' FullName starts with the assembly's simple name followed by a comma, so this
                ' keeps just that name.
                AppName = AppName.Substring(0, AppName.IndexOf(","))
                ' The type is looked up as that name, a dot, the template name, a comma and the
                ' name again, e.g. "App.OrderRow, App". Type.GetType below throws when the type is
                ' missing and ignores case, Activator.CreateInstance needs a parameterless
                ' constructor, and the CType throws unless the type derives from TemplateItem.
                Dim FullyQualifiedTypeName As String = AppName & "." & mTemplItemName & ", " & AppName

                ' Get a Type object for the template item class. 
                Dim instanceType As Type = Type.GetType(FullyQualifiedTypeName, True, True)

                ' Create an instance of the template item. 
                mTemplItem = CType(Activator.CreateInstance(instanceType), TemplateItem)
                ' The instance stays hidden; rows show it only as images painted through
                ' PaintControl.
                mTemplItem.Visible = False
            Else
                ' no item name was specified
                mTemplItem = New TemplateItem
            End If

            ' Gives the template a reference back to this list box.
            mTemplItem.TemplateListBoxRef = Me

            ' The collapsed height becomes the default row height.
            ItemHeight = mTemplItem.HeadingHeight
        End If
    End Sub

    ''' <summary>
    ''' Strict comparisons mean rectangles that only share an edge do not overlap: a with Right 10
    ''' and b with Left 10 gives 10 &lt; 10, which is False.
    ''' </summary>
    Private Function RectangleOverlap(ByVal a As Rectangle, ByVal b As Rectangle) As Boolean
        Return _
        a.Left < b.Right And _
        a.Right > b.Left And _
        a.Top < b.Bottom And _
        a.Bottom > b.Top
    End Function

    ''' <summary>
    ''' r is the origin that ctl.Bounds is offset from; e supplies the row index, the selection
    ''' state and the row bounds used for the overlap test.
    ''' </summary>
    Private Sub PaintControlRecursive(ByVal g As Graphics, ByVal r As Rectangle, ByVal e As DrawItemEventArgs, ByVal ctl As Control)
        Dim CtrlRect As Rectangle

        ' A hidden control is skipped together with all of its children, because the recursion
        ' sits inside this test.
        If GetControlVisible(e.Index, ctl.Name) Then
            CtrlRect = New Rectangle(r.X + ctl.Bounds.X, r.Y + ctl.Bounds.Y, ctl.Bounds.Width, ctl.Bounds.Height)

            ' Only controls that reach into the row's bounds are painted, which is how a collapsed
            ' row hides the lower part of the template: with HeadingHeight 24, a control at Y 40
            ' starts below e.Bounds.Bottom and is skipped.
            If RectangleOverlap(e.Bounds, CtrlRect) Then

                ' The same control object serves every row, so Enabled is set on each paint to
                ' replace the value left by the previous row.
                If GetControlEnabled(e.Index, ctl.Name) Then
                    ctl.Enabled = True
                Else
                    ctl.Enabled = False
                End If

                If TypeOf ctl Is LinkLabel Then
                    Dim LinkColor As Color

                    ' Selected rows outside tab mode sit on the Highlight colour, so links switch
                    ' to HighlightText there; in tab mode the row is drawn with the Control colour
                    ' and keeps the normal link colour.
                    If (e.State And DrawItemState.Selected) = 0 Then
                        LinkColor = Color.Blue
                    Else
                        If mTabMode Then
                            LinkColor = Color.Blue
                        Else
                            LinkColor = SystemColors.HighlightText
                        End If
                    End If

                    CType(ctl, LinkLabel).LinkColor = LinkColor
                ElseIf TypeOf ctl Is Label OrElse TypeOf ctl Is CheckBox OrElse TypeOf ctl Is RadioButton Then
                    Dim ForeColor As Color

                    If (e.State And DrawItemState.Selected) = 0 Then
                        ForeColor = SystemColors.ControlText
                    Else
                        If mTabMode Then
                            ForeColor = SystemColors.ControlText
                        Else
                            ForeColor = SystemColors.HighlightText
                        End If
                    End If

                    ctl.ForeColor = ForeColor
                End If

                PaintControl(ctl, g, CtrlRect)

                ' The focus rectangle goes on the top-level control whose index equals
                ' mIndexCtrlFocused; nested controls give IndexOf -1 and so do not match.
                If mTabMode AndAlso (e.State And DrawItemState.Selected) <> 0 AndAlso mTemplItem.Controls.IndexOf(ctl) = mIndexCtrlFocused Then
                    Dim rect As Rectangle
                    rect = New Rectangle(r.X + ctl.Bounds.X, r.Y + ctl.Bounds.Y, ctl.Bounds.Width, ctl.Bounds.Height)

                    ' For labels the rectangle shrinks to the text's preferred size so the focus
                    ' cue hugs the text.
                    If TypeOf mTemplItem.Controls(mIndexCtrlFocused) Is LinkLabel Then
                        rect.Width = CType(ctl, LinkLabel).PreferredWidth
                        rect.Height = CType(ctl, LinkLabel).PreferredHeight
                    ElseIf TypeOf mTemplItem.Controls(mIndexCtrlFocused) Is Label Then
                        rect.Width = CType(ctl, Label).PreferredWidth
                        rect.Height = CType(ctl, Label).PreferredHeight
                    End If

                    ' Pulls the rectangle in 2 pixels on each side, e.g. 100 by 20 at (10, 5)
                    ' becomes 96 by 16 at (12, 7).
                    rect.Inflate(-2, -2)
                    ControlPaint.DrawFocusRectangle(g, rect)
                End If

            End If

            ' Children recurse even when their parent lies outside the row, since the overlap test
            ' is made for each child on its own.
            If ctl.Controls.Count > 0 Then
                For Each subctl As Control In ctl.Controls
                    ' Each child is offset from its parent's painted location, with r's size
                    ' carried along.
                    PaintControlRecursive(g, New Rectangle(CtrlRect.Location, r.Size), e, subctl)
                Next
            End If
        End If
    End Sub

    Private Sub PaintItem(ByVal e As DrawItemEventArgs)
        ' Starts the recursion at the template root, using the row's bounds as the origin.
        PaintControlRecursive(e.Graphics, e.Bounds, e, mTemplItem)
    End Sub

    ''' <summary>
    ''' Calls the control's protected OnPaint through reflection into an off-screen bitmap, then
    ''' copies it unscaled to TargetRect. A TargetRect with no width or height paints nothing.
    ''' </summary>
    Private Shared Sub PaintControl(ByVal Ctrl As Control, ByVal TargetGraphics As Graphics, ByVal TargetRect As Rectangle)
        ' NonPublic is needed because OnPaint is protected.
        Dim Flags As BindingFlags = BindingFlags.Public Or BindingFlags.NonPublic Or _
                  BindingFlags.Instance
        Dim Graph As Graphics
        Dim Image As Image
        Dim Info As MethodInfo

        ' The Bitmap constructor rejects a zero width or height, which this guard avoids.
        If TargetRect.Width <= 0 OrElse TargetRect.Height <= 0 Then Exit Sub

        Info = Ctrl.GetType.GetMethod("OnPaint", Flags)
        Image = New Bitmap(TargetRect.Width, TargetRect.Height)
        Graph = Graphics.FromImage(Image)

        ' The paint arguments clip to the whole bitmap, so the control draws at its own origin.
        Dim ea As New PaintEventArgs(Graph, New Rectangle(0, 0, Image.Width, Image.Height))
        Ctrl.Invalidate(True)
        Ctrl.Update()

        ' An exception from the control's OnPaint is swallowed, leaving the bitmap blank for that
        ' control.
        Try
            Info.Invoke(Ctrl, New Object() {ea})
        Catch ex As Exception
        End Try


        ' Unscaled, so the bitmap lands at TargetRect's location at its own size, which is the
        ' control's size.
        TargetGraphics.DrawImageUnscaled(Image, TargetRect)

        ' Both are created on each call, so both are released here.
        Graph.Dispose()
        Image.Dispose()
    End Sub

    ''' <summary>
    ''' Routes a click on a template control for the selected row; hidden or disabled controls on
    ''' that row get nothing.
    ''' </summary>
    Private Sub PerformControlClick(ByVal Ctrl As Control)
        Dim Flags As BindingFlags
        Dim AppName As String
        Dim ClassName As String
        Dim Info As MethodInfo
        Dim Args() As Object
        Dim ClassType As Type

        If GetControlVisible(SelectedIndex, Ctrl.Name) AndAlso GetControlEnabled(SelectedIndex, Ctrl.Name) Then
            Flags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic

            ' calculate the class name
            AppName = Assembly.GetEntryAssembly.FullName
            ' The template type name is built exactly as in GetUserControlItem.
            AppName = AppName.Substring(0, AppName.IndexOf(","))
            ClassName = AppName & "." & mTemplItemName & ", " & AppName

            ClassType = Type.GetType(ClassName, True, True)
            ReDim Args(1)

            If TypeOf Ctrl Is LinkLabel Then
                ' Looks on the template class for a handler named after the control, e.g.
                ' "lnkMore_LinkClicked" or "btnSave_Click"; NonPublic lets Private handlers be
                ' found.
                Info = ClassType.GetMethod(Ctrl.Name & "_LinkClicked", Flags)

                Args(0) = Ctrl

                If CType(Ctrl, LinkLabel).Links.Count > 0 Then
                    ' The event arguments carry only the first link; with no links the handler
                    ' receives Nothing.
                    Args(1) = New LinkLabelLinkClickedEventArgs(CType(Ctrl, LinkLabel).Links(0))
                Else
                    Args(1) = Nothing
                End If
            Else
                ' Args(1) stays Nothing, so a _Click handler receives Nothing as its EventArgs.
                Info = ClassType.GetMethod(Ctrl.Name & "_Click", Flags)

                Args(0) = Ctrl
            End If

            ' A found handler is called on mTemplItem with the control as sender, the same shape
            ' as a designer-wired handler.
            If Info IsNot Nothing Then
                ' call the user item event if it is defined!
                Info.Invoke(mTemplItem, Args)
            Else
                ' Without such a handler, the control's own OnLinkClicked or OnClick runs instead,
                ' which raises that control's event to its subscribers.
                ReDim Args(0)

                ClassType = Ctrl.GetType

                If TypeOf Ctrl Is LinkLabel Then
                    Info = ClassType.GetMethod("OnLinkClicked", Flags)

                    Args(0) = Ctrl

                    If CType(Ctrl, LinkLabel).Links.Count > 0 Then
                        Args(0) = New LinkLabelLinkClickedEventArgs(CType(Ctrl, LinkLabel).Links(0))
                    Else
                        Args(0) = Nothing
                    End If
                Else
                    Info = ClassType.GetMethod("OnClick", Flags)

                    Args(0) = Nothing
                End If

                If Info IsNot Nothing Then
                    Info.Invoke(Ctrl, Args)
                    ' The row is repainted after this fallback so changes the control made to
                    ' itself show; the handler path above does not repaint here.
                    Invalidate(GetItemRectangle(mLastSelectedIndex))
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Moves mIndexCtrlFocused back to the previous LinkLabel, CheckBox, RadioButton or Button in
    ''' mTemplItem.Controls order. Outside tab mode it starts past the last control, so the first
    ''' Shift+Tab lands on the last clickable one. With [Label, Button, LinkLabel] it gives 2, then
    ''' 1, then the Label at 0 fails and False is returned.
    ''' </summary>
    Private Function FindPreviousFocusIndex() As Boolean
        Dim bFound As Boolean = False

        If mTabMode = False Then
            mIndexCtrlFocused = mTemplItem.Controls.Count
        End If

        Do While bFound = False AndAlso mIndexCtrlFocused > 0
            mIndexCtrlFocused -= 1

            If TypeOf mTemplItem.Controls(mIndexCtrlFocused) Is LinkLabel OrElse TypeOf mTemplItem.Controls(mIndexCtrlFocused) Is CheckBox OrElse TypeOf mTemplItem.Controls(mIndexCtrlFocused) Is RadioButton OrElse TypeOf mTemplItem.Controls(mIndexCtrlFocused) Is Button Then
                bFound = True
            End If
        Loop

        Return bFound
    End Function

    ''' <summary>
    ''' Forward twin of FindPreviousFocusIndex; outside tab mode it starts at -1. With [Label,
    ''' Button, LinkLabel], Tab gives 1, then 2, then the loop stops at the last index and returns
    ''' False.
    ''' </summary>
    Private Function FindNextFocusIndex() As Boolean
        Dim bFound As Boolean = False

        If mTabMode = False Then
            mIndexCtrlFocused = -1
        End If

        Do While bFound = False AndAlso mIndexCtrlFocused < mTemplItem.Controls.Count - 1
            mIndexCtrlFocused += 1

            If TypeOf mTemplItem.Controls(mIndexCtrlFocused) Is LinkLabel OrElse TypeOf mTemplItem.Controls(mIndexCtrlFocused) Is CheckBox OrElse TypeOf mTemplItem.Controls(mIndexCtrlFocused) Is RadioButton OrElse TypeOf mTemplItem.Controls(mIndexCtrlFocused) Is Button Then
                bFound = True
            End If
        Loop

        Return bFound
    End Function

#End Region

#Region "Overrides"
    ''' <summary>
    ''' Paints one row. The background depends on selection and tab mode; with a template the row is
    ''' rebound, given its expand image and painted control by control, and without one its ToString
    ''' text is drawn.
    ''' </summary>
    Protected Overrides Sub OnDrawItem(ByVal e As DrawItemEventArgs)
        If Items.Count > 0 Then
            Dim ForeColor, BackColor As Color
            Dim r As Rectangle

            ' background
            e.DrawBackground()

            If e.Index <> -1 Then
                r = e.Bounds

                If (e.State And DrawItemState.Selected) = 0 Then
                    BackColor = SystemColors.Window
                Else
                    ' In tab mode the focus cue belongs to an inner control, so the selected row
                    ' uses the softer Control colour instead of Highlight.
                    If mTabMode Then
                        BackColor = SystemColors.Control
                    Else
                        BackColor = SystemColors.Highlight
                    End If
                End If

                Using BackBrush As New SolidBrush(BackColor)
                    e.Graphics.FillRectangle(BackBrush, r)
                End Using


                If mTemplItemName.Trim.Length <> 0 Then
                    ' horizontal rule
                    Dim sp, ep As Point
                    ' A one-pixel black rule on the row's last line, as wide as the template,
                    ' separates rows.
                    sp = New Point(r.X, r.Bottom - 1)
                    ep = New Point(r.X + mTemplItem.Width, r.Bottom - 1)
                    e.Graphics.DrawLine(Pens.Black, sp, ep)

                    ' draw the controls
                    mTemplItem.BackColor = BackColor

                    ' With a template, every item must be a DataRowView; any other item makes
                    ' these casts throw.
                    If BindingMode = BindingModeType.Automatic Then
                        mTemplItem.BindingDataInitialization(CType(Items.Item(e.Index), DataRowView))
                    ElseIf BindingMode = BindingModeType.Custom Then
                        mTemplItem.RaiseCustomDataInitialization(e.Index, CType(Items.Item(e.Index), DataRowView))
                    Else
                        mTemplItem.BindingDataInitialization(CType(Items.Item(e.Index), DataRowView))
                        mTemplItem.RaiseCustomDataInitialization(e.Index, CType(Items.Item(e.Index), DataRowView))
                    End If


                    ' The image goes down before the controls, so a control placed at the
                    ' template's top-left covers it. The same corner is where ControlButtonUpCheck
                    ' looks for toggle clicks.
                    If GetItemExpandable(e.Index) Then
                        If GetItemExpanded(e.Index) Then
                            e.Graphics.DrawImage(mImgMoins, r.X, r.Y)
                        Else
                            e.Graphics.DrawImage(mImgPlus, r.X, r.Y)
                        End If
                    End If

                    PaintItem(e)
                Else
                    ' Without a template, text is drawn at the row's origin, and tab mode does not
                    ' change these colours.
                    If (e.State And DrawItemState.Selected) = 0 Then
                        ForeColor = SystemColors.ControlText
                    Else
                        ForeColor = SystemColors.HighlightText
                    End If

                    Using ForeBrush As New SolidBrush(ForeColor)
                        e.Graphics.DrawString(Items(e.Index).ToString, Font, ForeBrush, New PointF(e.Bounds.X, e.Bounds.Y))
                    End Using
                End If
            End If
        End If

        ' default focus rect draw
        If Not mTabMode Then
            ' In tab mode PaintControlRecursive draws the focus rectangle around the inner control
            ' instead of the whole row.
            e.DrawFocusRectangle()
        End If

        ' The base call raises DrawItem after this painting.
        MyBase.OnDrawItem(e)
    End Sub

    ''' <summary>
    ''' Expanded rows get the template's Height plus 10 and collapsed ones its HeadingHeight: Height
    ''' 120 and HeadingHeight 24 give 130 and 24. Without a template, e keeps the ListBox's default
    ''' size.
    ''' </summary>
    Protected Overrides Sub OnMeasureItem(ByVal e As MeasureItemEventArgs)

        If Items.Count > 0 Then

            If mTemplItemName.Trim.Length <> 0 Then

                ' ItemWidth follows the template, whose width OnSizeChanged ties to the list box.
                e.ItemWidth = mTemplItem.Width

                If GetItemExpanded(e.Index) Then
                    e.ItemHeight = mTemplItem.Height + 10
                Else
                    e.ItemHeight = mTemplItem.HeadingHeight
                End If
            End If

        End If

        MyBase.OnMeasureItem(e)
    End Sub

#Region "Implementation"
    ''' <summary>
    ''' A pressed look is shown by switching a Button to Flat and repainting it straight onto the
    ''' list box. ControlButtonUpCheck switches it back to Standard. Hit tests use the selected row,
    ''' include the right and bottom edges, and only stop at visible and enabled controls.
    ''' </summary>
    Protected Sub ControlButtonDownCheck(ByVal rootctl As Control, ByVal e As MouseEventArgs)
        Dim r As Rectangle
        Dim CtrlRect As Rectangle
        Dim ch As Control
        Dim subctl As Control

        ' get the row rectangle
        r = GetItemRectangle(SelectedIndex)

        ' The point must fall inside the selected row; presses elsewhere change nothing here.
        If e.X >= r.X AndAlso e.X <= r.X + r.Width AndAlso e.Y >= r.Y AndAlso e.Y <= r.Y + r.Height Then
            ' is the point in the control, make it pressed
            For Each ch In rootctl.Controls
                ' Control bounds are offset from the row's origin, edges included.
                If e.X >= r.X + ch.Bounds.X AndAlso e.X <= r.X + ch.Bounds.X + ch.Bounds.Width AndAlso e.Y >= r.Y + ch.Bounds.Y AndAlso e.Y <= r.Y + ch.Bounds.Y + ch.Bounds.Height Then

                    If GetControlVisible(SelectedIndex, ch.Name) AndAlso GetControlEnabled(SelectedIndex, ch.Name) Then

                        If TypeOf ch Is Button Then

                            ' Flat style is the pressed look; it stays until ControlButtonUpCheck
                            ' resets it on release.
                            CType(ch, Button).FlatStyle = System.Windows.Forms.FlatStyle.Flat

                            CtrlRect = New Rectangle(r.X + ch.Bounds.X, r.Y + ch.Bounds.Y, ch.Width, ch.Height)

                            ' Painting goes straight to the list box's surface, outside the
                            ' DrawItem cycle, so the pressed button shows at once.
                            Using g As Graphics = CreateGraphics
                                PaintControl(ch, g, CtrlRect)
                            End Using
                        End If

                        ' The first visible and enabled control under the point ends the search; a
                        ' hidden or disabled one lets it go on.
                        Exit Sub
                    End If
                End If

                ' Nested controls are searched by recursing with the child as the new root.
                If ch.Controls.Count > 0 Then
                    For Each subctl In ch.Controls
                        ControlButtonDownCheck(subctl, e)
                    Next
                End If
            Next
        End If
    End Sub
#End Region

    Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
        ' Template controls react only while a row is selected, and only to the left button.
        If Items.Count > 0 AndAlso SelectedIndex <> -1 Then
            If e.Button = Windows.Forms.MouseButtons.Left Then

                ' is a button control pressed ?
                ControlButtonDownCheck(mTemplItem, e)

            End If
        End If

        MyBase.OnMouseDown(e)
    End Sub

#Region "Implementation"
    Protected Sub ControlButtonUpCheck(ByVal rootctrl As Control, ByVal e As MouseEventArgs)
        Dim r As Rectangle
        Dim CtrlRect As Rectangle
        Dim ch As Control
        Dim subctl As Control

        ' get the row rectangle
        r = GetItemRectangle(SelectedIndex)

        ' A 13-by-13 pixel square at the row's top-left, edges included, toggles expansion: with
        ' the row at (0, 48), a release at (5, 50) toggles and one at (20, 50) goes on to the
        ' control search.
        If e.X >= r.X AndAlso e.X <= r.X + 12 AndAlso e.Y >= r.Y AndAlso e.Y <= r.Y + 12 Then

            ' The public SetItemExpanded is used, so the row is refreshed at once; a
            ' non-expandable row ignores the toggle.
            SetItemExpanded(SelectedIndex, Not GetItemExpanded(SelectedIndex))

        ElseIf e.X >= r.X AndAlso e.X <= r.X + r.Width AndAlso e.Y >= r.Y AndAlso e.Y <= r.Y + r.Height Then

            For Each ch In rootctrl.Controls
                If e.X >= r.X + ch.Bounds.X AndAlso e.X <= r.X + ch.Bounds.X + ch.Bounds.Width AndAlso e.Y >= r.Y + ch.Bounds.Y AndAlso e.Y <= r.Y + ch.Bounds.Y + ch.Bounds.Height Then

                    ' is the point in the control, make it unpressed
                    If GetControlVisible(SelectedIndex, ch.Name) AndAlso GetControlEnabled(SelectedIndex, ch.Name) Then

                        If TypeOf ch Is Button Then
                            ' Restores the look set by ControlButtonDownCheck and repaints the
                            ' button at once.
                            CType(ch, Button).FlatStyle = System.Windows.Forms.FlatStyle.Standard

                            CtrlRect = New Rectangle(r.X + ch.Bounds.X, r.Y + ch.Bounds.Y, ch.Width, ch.Height)

                            Using g As Graphics = CreateGraphics
                                PaintControl(ch, g, CtrlRect)
                            End Using
                        End If

                        ' Any visible, enabled control under the point is clicked, not only
                        ' buttons.
                        PerformControlClick(ch)
                        Exit Sub
                    End If
                End If

                If ch.Controls.Count > 0 Then
                    For Each subctl In ch.Controls
                        ControlButtonUpCheck(subctl, e)
                    Next
                End If
            Next

        End If
    End Sub
#End Region

    Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
        ' Clicks reach template controls only while a row is selected, and only with the left
        ' button.
        If Items.Count > 0 AndAlso SelectedIndex <> -1 Then
            If e.Button = Windows.Forms.MouseButtons.Left Then
                ' is a button control pressed ?
                ControlButtonUpCheck(mTemplItem, e)
            End If
        End If

        MyBase.OnMouseUp(e)
    End Sub


    ''' <summary>
    ''' Follows the row under the pointer, not the selected one, to set the cursor and the list
    ''' box's single tooltip from the template control beneath it.
    ''' </summary>
    Protected Overrides Sub OnMouseMove(ByVal e As System.Windows.Forms.MouseEventArgs)

        If Items.Count > 0 Then
            Dim IdxItem As Integer
            Dim ItemRect As Rectangle
            Dim ctl As Control
            Dim bFound As Boolean

            ' get the item
            IdxItem = IndexFromPoint(e.X, e.Y)
            bFound = False

            If IdxItem >= 0 Then
                ItemRect = GetItemRectangle(IdxItem)

                If e.X >= ItemRect.X AndAlso e.X <= ItemRect.X + ItemRect.Width AndAlso e.Y >= ItemRect.Y AndAlso e.Y <= ItemRect.Y + ItemRect.Height Then
                    ' the point is in the item
                    For Each ctl In mTemplItem.Controls

                        If e.X >= ItemRect.X + ctl.Bounds.X AndAlso e.X <= ItemRect.X + ctl.Bounds.X + ctl.Bounds.Width AndAlso e.Y >= ItemRect.Y + ctl.Bounds.Y AndAlso e.Y <= ItemRect.Y + ctl.Bounds.Y + ctl.Bounds.Height Then
                            ' the point is in the control

                            bFound = True

                            ' A hidden or disabled control leaves the cursor unchanged; a visible,
                            ' enabled LinkLabel shows the hand.
                            If GetControlVisible(IdxItem, ctl.Name) AndAlso GetControlEnabled(IdxItem, ctl.Name) Then
                                If TypeOf ctl Is LinkLabel Then
                                    Cursor = Cursors.Hand
                                Else
                                    Cursor = Cursors.Default
                                End If
                            End If

                            ' Over a hidden control the tooltip keeps its current text, because
                            ' bFound is already True and the clearing below is skipped.
                            If mTooltipCtrl IsNot Nothing AndAlso GetControlVisible(IdxItem, ctl.Name) Then

                                Dim TooltipKey As String

                                'check if this combination of index and controlname exists in our hashtable
                                TooltipKey = ctl.Name & IdxItem.ToString
                                ' Row-specific text is tried first, then the static text with the
                                ' suffix "-1", and failing both the tooltip is cleared.
                                If mTooltipTextList.ContainsKey(TooltipKey) Then
                                    ' The text is set only when none is shown or it differs, so
                                    ' the same text is not set again on every mouse move.
                                    If Not mTooltipDisplayed OrElse mTooltipCtrl.GetToolTip(Me) <> mTooltipTextList.Item(TooltipKey).ToString Then
                                        mTooltipCtrl.SetToolTip(Me, mTooltipTextList.Item(TooltipKey).ToString)
                                        mTooltipDisplayed = True
                                    End If
                                Else
                                    'check if this controlname has been defined as a static tooltip
                                    'for ANY ListBoxitem's control
                                    TooltipKey = ctl.Name & "-1"
                                    If mTooltipTextList.ContainsKey(TooltipKey) Then
                                        If Not mTooltipDisplayed OrElse mTooltipCtrl.GetToolTip(Me) <> mTooltipTextList.Item(TooltipKey).ToString Then
                                            mTooltipCtrl.SetToolTip(Me, mTooltipTextList.Item(TooltipKey).ToString)
                                            mTooltipDisplayed = True
                                        End If
                                    Else
                                        ' An empty text clears the tooltip for the whole list box.
                                        mTooltipCtrl.SetToolTip(Me, "")
                                        mTooltipDisplayed = False
                                    End If
                                End If

                            End If

                            Exit For
                        End If

                    Next

                    ' Off every control, the cursor returns to Default and the tooltip is cleared.
                    If bFound = False Then
                        Cursor = Cursors.Default

                        If mTooltipCtrl IsNot Nothing Then
                            mTooltipCtrl.SetToolTip(Me, "")
                            mTooltipDisplayed = False
                        End If
                    End If
                End If
            End If
        End If

        MyBase.OnMouseMove(e)


    End Sub

    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean

        ' With no row selected, the keys that act on the selected row go to the base class.
        If SelectedIndex = -1 AndAlso (keyData = Keys.Left OrElse keyData = Keys.Right OrElse keyData = Keys.Tab OrElse keyData = (Keys.Tab Or Keys.Shift)) Then
            Return MyBase.ProcessCmdKey(msg, keyData)
        End If

        ' Left and Right act on the selected row and, with Shift, on all rows; returning True
        ' keeps the ListBox from handling them.
        Select Case keyData
            Case Keys.Left
                SetItemExpanded(SelectedIndex, False)
                Return True
            Case Keys.Left Or Keys.Shift
                ' Shift+Left and Shift+Right are not in the guard above, so they run even with no
                ' row selected.
                CollapseAll()
                Return True
            Case Keys.Right
                SetItemExpanded(SelectedIndex, True)
                Return True
            Case Keys.Right Or Keys.Shift
                ExpandAll()
                Return True
            ' Shift+Tab and Tab step through the selected row's clickable controls; while one is
            ' found the key is consumed and the row is repainted to move the focus rectangle.
            Case Keys.Tab Or Keys.Shift
                If mTemplItem IsNot Nothing Then
                    If FindPreviousFocusIndex() Then

                        mTabMode = True

                        Invalidate(GetItemRectangle(SelectedIndex))

                        Return True
                    Else
                        ' Past the first or last clickable control, tab mode ends and the base
                        ' class moves focus out of the list box.
                        mTabMode = False
                        Return MyBase.ProcessCmdKey(msg, keyData)
                    End If
                Else
                    Return MyBase.ProcessCmdKey(msg, keyData)
                End If
            Case Keys.Tab
                If mTemplItem IsNot Nothing Then
                    If FindNextFocusIndex() Then

                        mTabMode = True

                        Invalidate(GetItemRectangle(SelectedIndex))

                        Return True
                    Else
                        mTabMode = False
                        Return MyBase.ProcessCmdKey(msg, keyData)
                    End If
                Else
                    Return MyBase.ProcessCmdKey(msg, keyData)
                End If
            ' In tab mode Enter clicks a focused link or button, Space a focused check box, radio
            ' button or button. Both then return False, so normal key processing continues.
            Case Keys.Enter
                ' The range check keeps an out-of-range focus index from reaching Controls.
                If mTabMode AndAlso mTemplItem IsNot Nothing AndAlso mIndexCtrlFocused >= 0 AndAlso mIndexCtrlFocused < mTemplItem.Controls.Count Then
                    If TypeOf mTemplItem.Controls(mIndexCtrlFocused) Is LinkLabel OrElse TypeOf mTemplItem.Controls(mIndexCtrlFocused) Is Button Then
                        PerformControlClick(mTemplItem.Controls(mIndexCtrlFocused))
                    End If
                End If
            Case Keys.Space
                If mTabMode AndAlso mTemplItem IsNot Nothing AndAlso mIndexCtrlFocused >= 0 AndAlso mIndexCtrlFocused < mTemplItem.Controls.Count Then
                    If TypeOf mTemplItem.Controls(mIndexCtrlFocused) Is CheckBox OrElse TypeOf mTemplItem.Controls(mIndexCtrlFocused) Is RadioButton OrElse TypeOf mTemplItem.Controls(mIndexCtrlFocused) Is Button Then
                        PerformControlClick(mTemplItem.Controls(mIndexCtrlFocused))
                    End If
                End If
            Case Else
                Return MyBase.ProcessCmdKey(msg, keyData)
        End Select

        Return False
    End Function

    Protected Overrides Function CreateItemCollection() As System.Windows.Forms.ListBox.ObjectCollection
        ' Supplies the nested ObjectCollection, which the shadowed Items property casts
        ' MyBase.Items to.
        Return New ObjectCollection(Me)
    End Function

    ''' <summary>
    ''' When the selection moves to another row, tab mode ends and both rows repaint, so the old row
    ''' loses its highlight and focus rectangle. mIndexCtrlFocused is not reset, since the focus
    ''' searches restart from the ends whenever mTabMode is False.
    ''' </summary>
    Protected Overrides Sub OnSelectedIndexChanged(ByVal e As System.EventArgs)

        ' reset focus tab mode
        If SelectedIndex <> -1 AndAlso mLastSelectedIndex <> SelectedIndex Then
            mTabMode = False

            Invalidate(GetItemRectangle(mLastSelectedIndex))

            mLastSelectedIndex = SelectedIndex

            Invalidate(GetItemRectangle(mLastSelectedIndex))
        End If

        MyBase.OnSelectedIndexChanged(e)
    End Sub

    Protected Overrides Sub OnSizeChanged(ByVal e As EventArgs)
        If mTemplItem IsNot Nothing Then
            ' The template follows the list box's width, which OnMeasureItem reports as the item
            ' width and OnDrawItem uses for the row rule.
            mTemplItem.Width = Me.Width
        End If

        MyBase.OnSizeChanged(e)
    End Sub
#End Region

#Region "Items"
    ''' <summary>
    ''' Returns the typed collection made by CreateItemCollection, so Add with a collapsed state is
    ''' available.
    ''' </summary>
    Public Shadows ReadOnly Property Items() As ObjectCollection
        Get
            Return CType(MyBase.Items, ObjectCollection)
        End Get
    End Property


    ''' <summary>
    ''' Item collection that can set a new row's expanded state as the row is added.
    ''' </summary>
    Public Class ObjectCollection
        Inherits ListBox.ObjectCollection

        Private owner As TemplateListBox

        Public Sub New(ByVal owner As TemplateListBox)
            MyBase.New(owner)
            ' Kept so that Add can reach the owner's expansion state.
            Me.owner = owner
        End Sub


        ''' <summary>
        ''' The second argument is the collapsed state, so False expands the new row if it is
        ''' expandable.
        ''' </summary>
        Public Overloads Function Add(ByVal item As Object, ByVal IsCollapsed As Boolean) As Integer
            Dim Index As Integer = MyBase.Add(item)

            ' The new row starts in the default state; SetItemExpanded changes it only if the row
            ' is expandable and the request differs, and then refreshes all rows. With
            ' mItemExpanded False, Add(x, False) expands the row and refreshes, while Add(x, True)
            ' changes nothing.
            owner.SetItemExpanded(Index, Not IsCollapsed)

            Return Index
        End Function

    End Class

#End Region
End Class
