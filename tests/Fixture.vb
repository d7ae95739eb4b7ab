Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A shown form holding a TemplateListBox over a DataTable's rows, and the user's mouse and keys
''' handed to the list's own handlers.
''' </summary>
Public Class Fixture
    Implements IDisposable

    Public Form As New Form With {.Size = New Size(400, 400)}
    Public List As New TemplateListBox With {.Dock = DockStyle.Fill}
    Public Table As New DataTable
    ''' <summary>
    ''' Each ItemHeightChanged adds the row index and its new state, e.g. "1 expanded", so tests can
    ''' compare the whole sequence of events.
    ''' </summary>
    Public Heights As New List(Of String)

    Public Sub New(Optional ByVal TemplateName As String = "RowTemplate", Optional ByVal Rows As Integer = 3)
        Table.Columns.Add("Name")
        Table.Columns.Add("Mail")
        For i As Integer = 0 To Rows - 1
            Table.Rows.Add("Name" & i, "mail" & i & "@example.org")
        Next
        Form.Controls.Add(List)
        If TemplateName IsNot Nothing Then List.TemplateItemName = TemplateName
        AddHandler List.ItemHeightChanged, Sub(s, e) Heights.Add(e.Index & If(e.IsCollapsed, " collapsed", " expanded"))
        For Each Row As DataRowView In Table.DefaultView
            List.Items.Add(Row)
        Next
        ' Showing the form and pumping messages lets the list get its handle and lay out before a
        ' test reads its rectangles.
        Form.Show()
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Only RowTemplate's constructor sets Current, so with any other template this returns the
    ''' last RowTemplate built.
    ''' </summary>
    Public ReadOnly Property Template() As RowTemplate
        Get
            Return RowTemplate.Current
        End Get
    End Property

    ''' <summary>
    ''' A point in row Index, at the given offset from the row's top-left corner.
    ''' </summary>
    Public Function At(ByVal Index As Integer, ByVal X As Integer, ByVal Y As Integer) As Point
        ' These are client coordinates of the list, as its mouse handlers and Snapshot use; At(1,
        ' 210, 35) lands inside btnCall, which RowTemplate puts at 200,30 with size 80x24.
        Dim r As Rectangle = List.GetItemRectangle(Index)
        Return New Point(r.X + X, r.Y + Y)
    End Function

    Public Sub Mouse(ByVal Handler As String, ByVal p As Point, Optional ByVal Button As MouseButtons = MouseButtons.Left)
        Invoke(Handler, New MouseEventArgs(Button, 1, p.X, p.Y, 0))
    End Sub

    Public Sub Click(ByVal p As Point)
        Mouse("OnMouseDown", p)
        Mouse("OnMouseUp", p)
        Application.DoEvents()
    End Sub

    Public Function Key(ByVal KeyData As Keys) As Boolean
        Dim Result As Boolean = CBool(Invoke("ProcessCmdKey", New Message, KeyData))
        Application.DoEvents()
        Return Result
    End Function

    Private Function Invoke(ByVal Name As String, ParamArray Args() As Object) As Object
        ' The call reaches the list's override of the protected method; unwrapping
        ' TargetInvocationException lets Assert.Throws see the list's own exception.
        Try
            Return GetType(Control).GetMethod(Name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(List, Args)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary>
    ''' Records what the shared template holds as each row is painted.
    ''' </summary>
    Public Function Painted(ByVal What As Func(Of RowTemplate, String)) As Dictionary(Of Integer, String)
        Dim Seen As New Dictionary(Of Integer, String)
        ' The template is read during DrawItem because one instance is refilled for each row; a
        ' later paint of the same index overwrites its entry.
        AddHandler List.DrawItem, Sub(s, e) Seen(e.Index) = What(Template)
        Snapshot()
        Return Seen
    End Function

    ''' <summary>
    ''' What the list shows on screen.
    ''' </summary>
    Public Function Snapshot() As Bitmap
        Application.DoEvents()
        Dim b As New Bitmap(List.Width, List.Height)
        List.DrawToBitmap(b, New Rectangle(0, 0, List.Width, List.Height))
        Return b
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Form.Dispose()
    End Sub

End Class
