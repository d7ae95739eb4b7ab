' A list-item template control that draws a heading line and fills its child controls from a data
' item through reflection. Each tooltip, visibility and enabled request is forwarded to the owning
' TemplateListBox set in TemplateListBoxRef, passing the control's Name. BindingDataInitialization
' walks DataBindingItemList, turns each source field into text with GetField, assigns it to the
' mapped property and then repaints. RaiseCustomDataInitialization lets handlers fill anything
' else. OnCreateControl must run before painting so that the heading bitmap is loaded.
Imports System.Reflection

<System.Drawing.ToolboxBitmap(GetType(TemplateItem), "TemplateItem.bmp")> _
Public Class TemplateItem

    Public Sub New()
        InitializeComponent()
    End Sub

    Private mImgMoins As System.Drawing.Bitmap

    Event CustomDataInitialization(ByVal e As CustomDataInitializationEventArgs)

    Public ReadOnly Property TemplateListBoxParent() As TemplateListBox
        Get
            Return mTemplateListBoxRef
        End Get
    End Property

    Private mDataBindingItemList As BindingMappingCollection
    ''' <summary>
    ''' Y position of the heading separator line; with the default 21, the line runs from (0,21) to
    ''' (Width,21).
    ''' </summary>
    Private mHeadingHeight As Integer = 21

    Public ReadOnly Property DataBindingItemList() As BindingMappingCollection
        Get
            If mDataBindingItemList Is Nothing Then
                mDataBindingItemList = New BindingMappingCollection
            End If
            Return mDataBindingItemList
        End Get
    End Property

    Public Property HeadingHeight() As Integer
        Get
            Return mHeadingHeight
        End Get
        Set(ByVal Value As Integer)
            mHeadingHeight = Value
            ' Repaint so that OnPaint redraws the line at the new height.
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Each of these wrappers requires TemplateListBoxRef to be set, and it passes only the
    ''' control's Name, not the control itself.
    ''' </summary>
    Public Function GetControlStaticTooltipText(ByVal Ctrl As System.Windows.Forms.Control) As String
        Return TemplateListBoxRef.GetControlStaticTooltipText(Ctrl.Name)
    End Function


    Public Sub SetControlStaticTooltipText(ByVal Ctrl As System.Windows.Forms.Control, ByVal TooltipText As String)
        TemplateListBoxRef.SetControlStaticTooltipText(Ctrl.Name, TooltipText)
    End Sub

    Public Function GetControlTooltipText(ByVal ListItemIndex As Integer, ByVal Ctrl As System.Windows.Forms.Control) As String
        Return TemplateListBoxRef.GetControlTooltipText(ListItemIndex, Ctrl.Name)
    End Function

    Public Sub SetControlTooltipText(ByVal ListItemIndex As Integer, ByVal Ctrl As System.Windows.Forms.Control, ByVal TooltipText As String)
        TemplateListBoxRef.SetControlTooltipText(ListItemIndex, Ctrl.Name, TooltipText)
    End Sub

    Public Function GetControlVisible(ByVal ListItemIndex As Integer, ByVal Ctrl As System.Windows.Forms.Control) As Boolean
        Return TemplateListBoxRef.GetControlVisible(ListItemIndex, Ctrl.Name)
    End Function

    Public Sub SetControlVisible(ByVal ListItemIndex As Integer, ByVal Ctrl As System.Windows.Forms.Control, ByVal Visible As Boolean)
        TemplateListBoxRef.SetControlVisible(ListItemIndex, Ctrl.Name, Visible)
    End Sub

    Public Function GetControlEnabled(ByVal ListItemIndex As Integer, ByVal Ctrl As System.Windows.Forms.Control) As Boolean
        Return TemplateListBoxRef.GetControlEnabled(ListItemIndex, Ctrl.Name)
    End Function

    Public Sub SetControlEnabled(ByVal ListItemIndex As Integer, ByVal Ctrl As System.Windows.Forms.Control, ByVal Enabled As Boolean)
        TemplateListBoxRef.SetControlEnabled(ListItemIndex, Ctrl.Name, Enabled)
    End Sub


    ''' <summary>
    ''' Converts obj to text. A DataRowView is read by column name, and primitives and strings are
    ''' returned whole, ignoring FieldName. Otherwise a readable public property is preferred over a
    ''' public field of that name.
    ''' </summary>
    Private Function GetField(ByVal obj As Object, ByVal FieldName As String) As String
        If TypeOf obj Is DataRowView Then
            Return DirectCast(obj, DataRowView).Item(FieldName).ToString
        End If
        If TypeOf obj Is System.ValueType AndAlso obj.GetType.IsPrimitive Then
            Return obj.ToString
        End If
        If TypeOf obj Is String Then
            Return CStr(obj)
        End If

        ' Only the reflection path is guarded: a Nothing obj or value throws here, and the
        ' exception's message is returned as the text.
        Try
            Dim FType As Type = obj.GetType()
            Dim pi As PropertyInfo = FType.GetProperty(FieldName)
            If pi Is Nothing OrElse Not pi.CanRead Then
                Dim fi As FieldInfo = FType.GetField(FieldName)
                If fi Is Nothing Then
                    Return "No such value " & FieldName
                End If
                Return fi.GetValue(obj).ToString
            End If
            Return pi.GetValue(obj, Nothing).ToString

        Catch ex As System.Exception
            Return ex.Message
        End Try
    End Function


    ''' <summary>
    ''' Draws the bitmap at the top-left and then the separator line, both before base OnPaint, so
    ''' Paint handlers draw over them.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        e.Graphics.DrawImage(mImgMoins, 0, 0)
        Dim FromPoint As New Point(0, mHeadingHeight)
        Dim ToPoint As New Point(Size.Width, mHeadingHeight)
        e.Graphics.DrawLine(Pens.Black, FromPoint, ToPoint)
        MyBase.OnPaint(e)
    End Sub


    Protected Overrides Sub OnCreateControl()
        MyBase.OnCreateControl()
        ' OnPaint relies on this bitmap, so control creation must precede the first paint.
        mImgMoins = Ressources.ObtenirBitmap("Moins.bmp")
    End Sub

    Private mTemplateListBoxRef As TemplateListBox
    Friend Property TemplateListBoxRef() As TemplateListBox
        Get
            Return mTemplateListBoxRef
        End Get
        Set(ByVal Value As TemplateListBox)
            mTemplateListBoxRef = Value
        End Set
    End Property


    Friend Sub RaiseCustomDataInitialization(ByVal ListItemIndex As Integer, ByVal DataItem As DataRowView)
        RaiseEvent CustomDataInitialization(New CustomDataInitializationEventArgs(ListItemIndex, DataItem))
    End Sub

    Friend Sub BindingDataInitialization(ByVal DataItem As DataRowView)
        ' Count is read through the property, which guarantees that mDataBindingItemList exists
        ' before the loop uses the field directly.
        For i As Integer = 0 To DataBindingItemList.Count - 1
            Dim tp As Type = mDataBindingItemList.Item(i).BindingControl.GetType
            Dim pi As PropertyInfo = tp.GetProperty(mDataBindingItemList.Item(i).PropertyName)
            ' GetField always returns a String, so each mapped property must accept a String
            ' value.
            pi.SetValue(mDataBindingItemList.Item(i).BindingControl, _
                    GetField(DataItem, mDataBindingItemList.Item(i).ItemSourceName), Nothing)
        Next i
        ' Invalidate(True) includes child controls, and Update paints at once instead of waiting
        ' for the message loop.
        Invalidate(True)
        Update()

    End Sub
End Class
