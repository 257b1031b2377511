''' <summary>
''' The view of one table in the windows of 017, 018 and 019: the tree of its rows (the library's
''' TreeView, GetTreeView) above the preview of the current row (SetPreview). It passes on the
''' tree's properties and events, raises ControlGotFocus with the inner control that got the focus,
''' and prints its rows on the document given to Initialize while it is the view in front.
''' </summary>
Public Class CollectorView
    Inherits System.Windows.Forms.UserControl

    Public Event Selections_Changed()
    Public Event SelectedNode_Changed(ByVal Code As String)
    ''' <summary>The tree or the preview got the focus; sender is that control.</summary>
    Public Event ControlGotFocus(ByVal sender As Object)

    Private WithEvents mSplit As New SplitContainer
    Private WithEvents mTree As New TreeView
    Private WithEvents mPreview As ControlToPreview = Nothing
    Private WithEvents mDocument As PrintDocument = Nothing
    ' The next code to print, in the order of GetKeys.
    Private mPrintIndex As Integer = 0

    Public Sub New()
        MyBase.New()
        mSplit.Dock = DockStyle.Fill
        mSplit.Orientation = Orientation.Horizontal
        mSplit.Panel2Collapsed = True
        mTree.Dock = DockStyle.Fill
        mTree.BorderStyle = BorderStyle.None
        mSplit.Panel1.Controls.Add(mTree)
        Controls.Add(mSplit)
    End Sub

#Region "Initialize"

    ''' <summary>
    ''' The document is kept before the tree is initialized. Its BeginPrint and PrintPage handlers
    ''' attach as soon as it is assigned, because mDocument is WithEvents. Until the tree has Data,
    ''' IsPrinted is false, so this view prints nothing.
    ''' </summary>
    Public Sub Initialize(ByRef Data As ITable1, ByRef ArroundPrice As IArround, ByRef ArroundQuantity As IArround, ByRef ArroundRate As IArround, ByRef Selections As SelectionsDefinition, ByRef Document As PrintDocument)
        mDocument = Document
        mTree.Initialize(Data, ArroundPrice, ArroundQuantity, ArroundRate, Selections)
    End Sub
    ''' <summary>Also shows the rows of Linked under the rows they name (see TreeView).</summary>
    Public Sub Initialize(ByRef Data As ITable1, ByRef ArroundPrice As IArround, ByRef ArroundQuantity As IArround, ByRef ArroundRate As IArround, ByRef Selections As SelectionsDefinition, ByRef Linked As ITable1, ByRef Document As PrintDocument)
        mDocument = Document
        mTree.Initialize(Data, ArroundPrice, ArroundQuantity, ArroundRate, Selections, Linked)
    End Sub

    ''' <summary>
    ''' Shows Preview under the tree; it reads the current row each time the current node changes.
    ''' </summary>
    Public Sub SetPreview(ByVal Preview As ControlToPreview)
        ' The old preview has to come out of Panel2, or both would stay docked there. Reassigning
        ' the WithEvents field also moves the Enter handler from the old preview to the new one.
        If mPreview IsNot Nothing Then mSplit.Panel2.Controls.Remove(mPreview)
        mPreview = Preview
        ' Nothing collapses Panel2, leaving only the tree.
        mSplit.Panel2Collapsed = Preview Is Nothing
        If Preview Is Nothing Then Exit Sub
        Preview.Dock = DockStyle.Fill
        mSplit.Panel2.Controls.Add(Preview)
        ' A new preview shows the current node at once. Otherwise it would wait for the next
        ' SelectedNode_Changed.
        Preview.Code = mTree.SelectedNode
    End Sub

    ''' <summary>
    ''' GetTreeView and GetControlToView hand out the same inner tree, under two types.
    ''' </summary>
    Public Function GetTreeView() As TreeView
        Return mTree
    End Function
    Public Function GetControlToView() As ControlToView
        Return mTree
    End Function
    ''' <summary>The preview when it holds the focus, else the tree.</summary>
    <Browsable(False)>
    Public ReadOnly Property FocusedControl() As Control
        Get
            ' ContainsFocus is also true when a child of the preview has the focus.
            If mPreview IsNot Nothing AndAlso mPreview.ContainsFocus Then Return mPreview
            Return mTree
        End Get
    End Property

#End Region

#Region "The tree's members"

    ''' <summary>
    ''' The members of this region keep no state of their own. Each reads or writes the tree, so
    ''' values set before or after Initialize are the tree's.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Data() As ITable1
        Get
            Return mTree.Data
        End Get
    End Property
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Selections() As SelectionsDefinition
        Get
            Return mTree.Selections
        End Get
    End Property
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property SelectedNode() As String
        Get
            Return mTree.SelectedNode
        End Get
        Set(ByVal value As String)
            mTree.SelectedNode = value
        End Set
    End Property
    <Browsable(False)>
    Public ReadOnly Property ActifNode() As String
        Get
            Return mTree.ActifNode
        End Get
    End Property
    Public Function GetKeys() As String()
        Return mTree.GetKeys
    End Function
    Public Function IsOpened(ByVal Code As String) As Boolean
        Return mTree.IsOpened(Code)
    End Function
    Public Sub OpenAll()
        mTree.OpenAll()
    End Sub
    Public Sub CloseAll()
        mTree.CloseAll()
    End Sub
    ''' <summary>
    ''' The tree is refreshed before the view itself.
    ''' </summary>
    Public Overrides Sub Refresh()
        mTree.Refresh()
        MyBase.Refresh()
    End Sub
    ''' <summary>Draws the tree again, its boxes following the selections.</summary>
    Public Shadows Sub Invalidate()
        mTree.Invalidate()
        MyBase.Invalidate()
    End Sub
    ''' <summary>
    ''' This lets the owner tell the tree that the selections changed. Whatever the tree raises in
    ''' turn comes back through the handlers below.
    ''' </summary>
    Public Sub OnSelections_Changed()
        mTree.OnSelections_Changed()
    End Sub
    Public Sub OnSelectedNode_Changed(ByVal Code As String)
        mTree.OnSelectedNode_Changed(Code)
    End Sub

    <DefaultValue(GetType(ControlToView.eCodeView), "Court")>
    Public Property ShowCode() As ControlToView.eCodeView
        Get
            Return mTree.ShowCode
        End Get
        Set(ByVal value As ControlToView.eCodeView)
            mTree.ShowCode = value
        End Set
    End Property
    <DefaultValue(True)>
    Public Property ShowTitle() As Boolean
        Get
            Return mTree.ShowTitle
        End Get
        Set(ByVal value As Boolean)
            mTree.ShowTitle = value
        End Set
    End Property
    <DefaultValue(True)>
    Public Property ShowHidden() As Boolean
        Get
            Return mTree.ShowHidden
        End Get
        Set(ByVal value As Boolean)
            mTree.ShowHidden = value
        End Set
    End Property
    <DefaultValue("Title")>
    Public Property TitleColumn() As String
        Get
            Return mTree.TitleColumn
        End Get
        Set(ByVal value As String)
            mTree.TitleColumn = value
        End Set
    End Property
    <DefaultValue("")>
    Public Property SubTitle() As String
        Get
            Return mTree.SubTitle
        End Get
        Set(ByVal value As String)
            mTree.SubTitle = value
        End Set
    End Property
    <DefaultValue("")>
    Public Property ReservedColumn() As String
        Get
            Return mTree.ReservedColumn
        End Get
        Set(ByVal value As String)
            mTree.ReservedColumn = value
        End Set
    End Property
    <DefaultValue("")>
    Public Property CodeEndColumn() As String
        Get
            Return mTree.CodeEndColumn
        End Get
        Set(ByVal value As String)
            mTree.CodeEndColumn = value
        End Set
    End Property
    <DefaultValue("")>
    Public Property AffectedColumn() As String
        Get
            Return mTree.AffectedColumn
        End Get
        Set(ByVal value As String)
            mTree.AffectedColumn = value
        End Set
    End Property
    <DefaultValue(True)>
    Public Property ActiveSelection() As Boolean
        Get
            Return mTree.ActiveSelection
        End Get
        Set(ByVal value As Boolean)
            mTree.ActiveSelection = value
        End Set
    End Property
    <DefaultValue(False)>
    Public Property AllowDrag() As Boolean
        Get
            Return mTree.AllowDrag
        End Get
        Set(ByVal value As Boolean)
            mTree.AllowDrag = value
        End Set
    End Property
    <DefaultValue("")>
    Public Property DragName() As String
        Get
            Return mTree.DragName
        End Get
        Set(ByVal value As String)
            mTree.DragName = value
        End Set
    End Property
    ''' <summary>Drops are taken by the tree and raised as this view's DragEnter and DragDrop.</summary>
    Public Overrides Property AllowDrop() As Boolean
        Get
            Return MyBase.AllowDrop
        End Get
        Set(ByVal value As Boolean)
            ' Both must allow drops. The tree fills the view, so a drop lands on the tree, and its
            ' handlers pass it on to this view.
            MyBase.AllowDrop = value
            mTree.AllowDrop = value
        End Set
    End Property
    Public Overrides Property ContextMenuStrip() As ContextMenuStrip
        Get
            Return MyBase.ContextMenuStrip
        End Get
        Set(ByVal value As ContextMenuStrip)
            ' The tree fills the view, so the menu is put on the tree too, or a right-click would
            ' show nothing.
            MyBase.ContextMenuStrip = value
            mTree.ContextMenuStrip = value
        End Set
    End Property

#End Region

#Region "Events of the tree and the preview"

    Private Sub mTree_Selections_Changed() Handles mTree.Selections_Changed
        RaiseEvent Selections_Changed()
    End Sub
    Private Sub mTree_SelectedNode_Changed(ByVal Code As String) Handles mTree.SelectedNode_Changed
        ' The preview is updated before SelectedNode_Changed is raised, so handlers of the view
        ' already see the preview on the new row.
        If mPreview IsNot Nothing Then mPreview.Code = Code
        RaiseEvent SelectedNode_Changed(Code)
    End Sub
    ''' <summary>
    ''' The Enter handlers of the tree and the preview raise ControlGotFocus with that control, not
    ''' with the view.
    ''' </summary>
    Private Sub mTree_Enter(ByVal sender As Object, ByVal e As EventArgs) Handles mTree.Enter
        RaiseEvent ControlGotFocus(mTree)
    End Sub
    Private Sub mPreview_Enter(ByVal sender As Object, ByVal e As EventArgs) Handles mPreview.Enter
        RaiseEvent ControlGotFocus(mPreview)
    End Sub
    ''' <summary>
    ''' The same DragEventArgs is passed to the view's own events, so an Effect set by a handler of
    ''' the view applies to the drag over the tree.
    ''' </summary>
    Private Sub mTree_DragEnter(ByVal sender As Object, ByVal e As DragEventArgs) Handles mTree.DragEnter
        OnDragEnter(e)
    End Sub
    Private Sub mTree_DragOver(ByVal sender As Object, ByVal e As DragEventArgs) Handles mTree.DragOver
        OnDragOver(e)
    End Sub
    Private Sub mTree_DragDrop(ByVal sender As Object, ByVal e As DragEventArgs) Handles mTree.DragDrop
        OnDragDrop(e)
    End Sub
    ''' <summary>
    ''' The focus given to the view is passed to the tree, so the keyboard acts on the rows.
    ''' </summary>
    Protected Overrides Sub OnGotFocus(ByVal e As EventArgs)
        MyBase.OnGotFocus(e)
        mTree.Focus()
    End Sub

#End Region

#Region "Printing"

    ''' <summary>
    ''' Only the view in front (first of its parent's controls) prints, as several views share the
    ''' printer's document.
    ''' </summary>
    Private Function IsPrinted() As Boolean
        ' A view without a parent always prints once it has data. With a parent, it must be
        ' visible and at child index 0, the front of the z-order.
        Return mTree.Data IsNot Nothing AndAlso (Parent Is Nothing OrElse (Visible AndAlso Parent.Controls.GetChildIndex(Me) = 0))
    End Function
    Private Sub mDocument_BeginPrint(ByVal sender As Object, ByVal e As PrintEventArgs) Handles mDocument.BeginPrint
        ' Each print job starts again from the first key, whether or not this view is the one
        ' printed.
        mPrintIndex = 0
    End Sub
    ''' <summary>
    ''' One line a row, as the tree shows it, indented by its level, with the values of the layout's
    ''' grid columns on the right; a row of the first level starts a page with BreakByLevel0.
    ''' </summary>
    Private Sub mDocument_PrintPage(ByVal sender As Object, ByVal e As PrintPageEventArgs) Handles mDocument.PrintPage
        ' A view not in front leaves the page and HasMorePages untouched. The view in front
        ' decides them.
        If Not IsPrinted() Then Exit Sub
        Dim Keys As String() = mTree.GetKeys
        Dim Columns As TableViewStyle.GridElement() = mTree.GetGridColumns
        Dim Y As Single = e.MarginBounds.Top
        Using Font As New Font(mTree.Font.FontFamily, 9)
            Dim LineHeight As Single = Font.GetHeight(e.Graphics)
            ' Right becomes the left edge of the columns area. For example, a margin right of 750
            ' with columns of width 100 and 80 gives 570, and the tree text is clipped before it.
            Dim Right As Single = e.MarginBounds.Right
            For Each Column As TableViewStyle.GridElement In Columns
                Right -= Column.Width
            Next
            If Columns.Length > 0 Then
                ' The captions are repeated at the top of every page.
                PrintColumns(e.Graphics, Font, Columns, Y, LineHeight, e.MarginBounds.Right, True, Nothing)
                Y += LineHeight
            End If
            Dim First As Boolean = True
            ' A line is printed only if it fits whole above the bottom margin.
            Do While mPrintIndex < Keys.Length AndAlso Y + LineHeight <= e.MarginBounds.Bottom
                Dim Code As String = Keys(mPrintIndex)
                Dim Level As Integer = GetLevelCode(Code, mTree.Data.CodeDelimitation)
                ' A level-0 row ends the page only when it is not the page's first line, so a page
                ' that starts with such a row still progresses. For keys A, A.1, B: page 1 prints
                ' A and A.1, and B stops it; page 2 opens with B.
                If Not First AndAlso Level = 0 AndAlso mTree.Data.Layout IsNot Nothing AndAlso mTree.Data.Layout.Data.Grid.BreakByLevel0 Then Exit Do
                First = False
                PrintColumns(e.Graphics, Font, Columns, Y, LineHeight, e.MarginBounds.Right, False, Code)
                Dim Text As String = mTree.GetNodeText(Code)
                ' The indent is 15 per level, as GetLevelCode reads the code with the table's
                ' delimitation. At level 2, the text starts at Left + 30.
                Dim X As Single = e.MarginBounds.Left + 15 * Level
                ' The width is kept at least 1 when a deep indent passes Right.
                e.Graphics.DrawString(Text, Font, Brushes.Black, New RectangleF(X, Y, Math.Max(Right - X, 1), LineHeight))
                Y += LineHeight
                mPrintIndex += 1
            Loop
        End Using
        ' While keys remain, the print job calls PrintPage again, and it continues from
        ' mPrintIndex.
        e.HasMorePages = mPrintIndex < Keys.Length
    End Sub

    ''' <summary>One line of the grid columns (their captions with Header, else their texts for Code), right-aligned, the last ending at Right.</summary>
    Private Sub PrintColumns(ByVal Graphics As Graphics, ByVal Font As Font, ByVal Columns As TableViewStyle.GridElement(), ByVal Y As Single, ByVal LineHeight As Single, ByVal Right As Single, ByVal Header As Boolean, ByVal Code As String)
        ' Far alignment right-aligns the text inside each column's cell.
        Using Format As New StringFormat
            Format.Alignment = StringAlignment.Far
            ' The columns are walked from last to first, subtracting each width from Right, so the
            ' last column ends at the margin. With Right 750 and widths 100 and 80, the last
            ' column is drawn at 670 to 746 and the first at 570 to 666. The width minus 4 leaves
            ' a gap before the next column.
            For Index As Integer = Columns.Length - 1 To 0 Step -1
                Right -= Columns(Index).Width
                Graphics.DrawString(If(Header, Columns(Index).Caption, mTree.GetColumnText(Code, Columns(Index))), Font, Brushes.Black, New RectangleF(Right, Y, Columns(Index).Width - 4, LineHeight), Format)
            Next
        End Using
    End Sub

#End Region

End Class
