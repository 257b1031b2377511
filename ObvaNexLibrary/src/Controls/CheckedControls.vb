''' <summary>
''' A field of the property dialogs that edit several rows at once, with a box before it that says
''' whether the field is to be written (CheckedBox); a change made in the field by the user ticks it.
''' </summary>
Public Class CheckedBoxControl
    Inherits UserControl

    Protected mBox As New CheckBox
    Private mBoxVisible As Boolean = True

    Public Sub New()
        MyBase.New()
        mBox.AutoSize = True
        mBox.Dock = DockStyle.Left
        Controls.Add(mBox)
    End Sub

    <DefaultValue(False)>
    Public Property CheckedBox() As Boolean
        Get
            Return mBox.Checked
        End Get
        Set(ByVal value As Boolean)
            mBox.Checked = value
        End Set
    End Property
    <DefaultValue(True)>
    Public Property CheckedBoxEnabled() As Boolean
        Get
            Return mBox.Enabled
        End Get
        Set(ByVal value As Boolean)
            mBox.Enabled = value
        End Set
    End Property
    <DefaultValue(True)>
    Public Property CheckedBoxVisible() As Boolean
        Get
            Return mBoxVisible
        End Get
        Set(ByVal value As Boolean)
            mBoxVisible = value
            mBox.Visible = value
        End Set
    End Property
    ''' <summary>Ticks the box when the user changed Field (it has the focus) and the box is offered.</summary>
    Protected Sub TickFor(ByVal Field As Control)
        If mBoxVisible AndAlso mBox.Enabled AndAlso Field IsNot Nothing AndAlso Field.Focused Then mBox.Checked = True
    End Sub
End Class

''' <summary>
''' A label with the box of the field it names (ObjectLink): changing that control ticks it.
''' </summary>
Public Class CheckedLabel
    Inherits CheckedBoxControl

    Private mLabel As New Label
    Private WithEvents mObjectLink As Control = Nothing

    Public Sub New()
        MyBase.New()
        mLabel.Dock = DockStyle.Fill
        mLabel.TextAlign = ContentAlignment.MiddleLeft
        Controls.Add(mLabel)
        mLabel.BringToFront()
        Size = New Size(100, 20)
    End Sub

    <Browsable(True), DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
    Public Overrides Property Text() As String
        Get
            Return mLabel.Text
        End Get
        Set(ByVal value As String)
            mLabel.Text = value
        End Set
    End Property
    ''' <summary>The control of the field; a change of its text ticks the box while it is shown.</summary>
    <DefaultValue(GetType(Control), Nothing)>
    Public Property ObjectLink() As Control
        Get
            Return mObjectLink
        End Get
        Set(ByVal value As Control)
            mObjectLink = value
        End Set
    End Property
    Private Sub mObjectLink_Changed(ByVal sender As Object, ByVal e As EventArgs) Handles mObjectLink.TextChanged, mObjectLink.Click
        TickFor(mObjectLink)
    End Sub
End Class

''' <summary>
''' A check box with a second box before it, which says whether its value is to be written (see
''' CheckedLabel). Changing the value ticks that box.
''' </summary>
Public Class CheckedCheckBox
    Inherits CheckBox

    Private mCheckedBox As Boolean = False
    Private mCheckedBoxEnabled As Boolean = True
    Private mCheckedBoxVisible As Boolean = True
    Private Const BoxWidth As Integer = 16

    Public Sub New()
        MyBase.New()
        Padding = New Padding(BoxWidth, 0, 0, 0)
    End Sub

    <DefaultValue(False)>
    Public Property CheckedBox() As Boolean
        Get
            Return mCheckedBox
        End Get
        Set(ByVal value As Boolean)
            mCheckedBox = value
            Invalidate()
        End Set
    End Property
    <DefaultValue(True)>
    Public Property CheckedBoxEnabled() As Boolean
        Get
            Return mCheckedBoxEnabled
        End Get
        Set(ByVal value As Boolean)
            mCheckedBoxEnabled = value
            Invalidate()
        End Set
    End Property
    <DefaultValue(True)>
    Public Property CheckedBoxVisible() As Boolean
        Get
            Return mCheckedBoxVisible
        End Get
        Set(ByVal value As Boolean)
            mCheckedBoxVisible = value
            Padding = New Padding(If(value, BoxWidth, 0), 0, 0, 0)
            Invalidate()
        End Set
    End Property

    Protected Overrides Sub OnCheckedChanged(ByVal e As EventArgs)
        If mCheckedBoxVisible AndAlso mCheckedBoxEnabled AndAlso Focused Then mCheckedBox = True
        MyBase.OnCheckedChanged(e)
    End Sub
    ''' <summary>A click on the second box toggles it, not the value.</summary>
    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        If mCheckedBoxVisible AndAlso e.X < BoxWidth Then
            If mCheckedBoxEnabled Then CheckedBox = Not mCheckedBox
            Exit Sub
        End If
        MyBase.OnMouseDown(e)
    End Sub
    Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
        If mCheckedBoxVisible AndAlso e.X < BoxWidth Then Exit Sub
        MyBase.OnMouseUp(e)
    End Sub
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        If Not mCheckedBoxVisible Then Exit Sub
        Dim State As VisualStyles.CheckBoxState = If(mCheckedBox, VisualStyles.CheckBoxState.CheckedNormal, VisualStyles.CheckBoxState.UncheckedNormal)
        If Not mCheckedBoxEnabled Then State = If(mCheckedBox, VisualStyles.CheckBoxState.CheckedDisabled, VisualStyles.CheckBoxState.UncheckedDisabled)
        CheckBoxRenderer.DrawCheckBox(e.Graphics, New Point(1, (Height - 13) \ 2), State)
    End Sub
End Class

''' <summary>
''' A rich text box with the box that says whether its text is to be written. Typing in it ticks
''' the box.
''' </summary>
Public Class RichTextForm
    Inherits CheckedBoxControl

    Private WithEvents mText As New RichTextBoxExtanded

    Public Sub New()
        MyBase.New()
        mText.Dock = DockStyle.Fill
        Controls.Add(mText)
        mText.BringToFront()
    End Sub

    <DefaultValue(True)>
    Public Property DetectUrls() As Boolean
        Get
            Return mText.DetectUrls
        End Get
        Set(ByVal value As Boolean)
            mText.DetectUrls = value
        End Set
    End Property
    <DefaultValue(False)>
    Public Property [ReadOnly]() As Boolean
        Get
            Return mText.ReadOnly
        End Get
        Set(ByVal value As Boolean)
            mText.ReadOnly = value
        End Set
    End Property
    <Browsable(False)>
    Public Property Rtf() As String
        Get
            Return mText.Rtf
        End Get
        Set(ByVal value As String)
            mText.Rtf = value
        End Set
    End Property
    <Browsable(True), DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
    Public Overrides Property Text() As String
        Get
            Return mText.Text
        End Get
        Set(ByVal value As String)
            mText.Text = value
        End Set
    End Property
    Public Overrides Property ContextMenuStrip() As ContextMenuStrip
        Get
            Return MyBase.ContextMenuStrip
        End Get
        Set(ByVal value As ContextMenuStrip)
            MyBase.ContextMenuStrip = value
            mText.ContextMenuStrip = value
        End Set
    End Property
    Private Sub mText_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles mText.TextChanged
        TickFor(mText)
        OnTextChanged(e)
    End Sub
    Private Sub mText_GotFocus(ByVal sender As Object, ByVal e As EventArgs) Handles mText.GotFocus
        OnGotFocus(e)
    End Sub
    Private Sub mText_LostFocus(ByVal sender As Object, ByVal e As EventArgs) Handles mText.LostFocus
        OnLostFocus(e)
    End Sub
End Class

''' <summary>The rich text box of RichTextForm.</summary>
Public Class RichTextBoxExtanded
    Inherits RichTextBox
End Class

''' <summary>
''' A rich text box that the parts also use out of any window, to turn a rich text into plain text
''' (Rtf in, Text out) and back.
''' </summary>
Public Class RichTextBoxDraw
    Inherits RichTextBox
End Class
