''' <summary>
''' Shows the rows of a table as a tree: each code hangs under its parent code (the code up to its
''' last delimiter). A node shows its code as ShowCode asks and, with ShowTitle, the value of
''' TitleColumn. With ActiveSelection each node has a box that adds its code to the selections, or
''' takes it out. SelectedNode is the code of the current node.
''' </summary>
Public Class TreeView
    Inherits System.Windows.Forms.TreeView
    Implements ControlToView

    ''' <summary>Raised when the user changes the selections, or by OnSelections_Changed.</summary>
    Public Event Selections_Changed()
    ''' <summary>Raised when another node becomes current, or by OnSelectedNode_Changed.</summary>
    Public Event SelectedNode_Changed(ByVal Code As String)

    Private mData As ITable1 = Nothing
    Private mLinked As ITable1 = Nothing
    Private mArroundPrice As IArround = Nothing
    Private mArroundQuantity As IArround = Nothing
    Private mArroundRate As IArround = Nothing
    Private mSelections As SelectionsDefinition = Nothing

    Private mShowCode As ControlToView.eCodeView = ControlToView.eCodeView.Court
    Private mShowTitle As Boolean = True
    Private mShowHidden As Boolean = True
    Private mShowReserved As TableViewStyle.ShowReservedOption = TableViewStyle.ShowReservedOption.Slash
    Private mTitleColumn As String = "Title"
    Private mSubTitle As String = ""
    Private mReservedColumn As String = ""
    Private mCodeEndColumn As String = ""
    Private mAffectedColumn As String = ""
    Private mActiveSelection As Boolean = True
    Private mActiveFilter As Boolean = False
    Private mAllowDrag As Boolean = False
    Private mDragName As String = ""
    Private mPersonalIcon As Image = Nothing
    Private mPersonalIconSelected As Image = Nothing
    Private mPersonalIconDesactived As Image = Nothing

    ' The node of each code shown, and the code the mouse is over while something is dragged.
    Private mNodes As New Dictionary(Of String, TreeNode)(StringComparer.Ordinal)
    Private mActifNode As String = ""
    Private mDragEffect As DragDropEffects = DragDropEffects.None
    ' Set while the boxes are written from the selections, so that AfterCheck does not take it
    ' for a click.
    Private mSynchronizing As Boolean = False

    Public Sub New()
        MyBase.New()
        HideSelection = False
        CheckBoxes = mActiveSelection
    End Sub

#Region "ControlToView"

    Public Sub Initialize(ByRef Data As ITable1, ByRef ArroundPrice As IArround, ByRef ArroundQuantity As IArround, ByRef ArroundRate As IArround, ByRef Selections As SelectionsDefinition) Implements ControlToView.Initialize
        Initialize(Data, ArroundPrice, ArroundQuantity, ArroundRate, Selections, Nothing)
    End Sub
    ''' <summary>
    ''' Also shows, under each node, the rows of Linked whose AffectedColumn holds its code (the
    ''' estimate lines of a building contract line).
    ''' </summary>
    Public Sub Initialize(ByRef Data As ITable1, ByRef ArroundPrice As IArround, ByRef ArroundQuantity As IArround, ByRef ArroundRate As IArround, ByRef Selections As SelectionsDefinition, ByRef Linked As ITable1) Implements ControlToView.Initialize
        mData = Data
        mLinked = Linked
        mArroundPrice = ArroundPrice
        mArroundQuantity = ArroundQuantity
        mArroundRate = ArroundRate
        mSelections = Selections
        Refresh()
    End Sub
    ''' <summary>
    ''' The selections left are empty, not Nothing: 017's window reads their count whenever the view
    ''' gets the focus, also while Reload has the view disconnected.
    ''' </summary>
    Public Sub Disconnect() Implements ControlToView.Disconnect
        mData = Nothing
        mLinked = Nothing
        mSelections = New SelectionsDefinition(Nothing)
        Nodes.Clear()
        mNodes.Clear()
    End Sub

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Data() As ITable1 Implements ControlToView.Data
        Get
            Return mData
        End Get
    End Property
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Selections() As SelectionsDefinition Implements ControlToView.Selections
        Get
            Return mSelections
        End Get
    End Property
    <Browsable(False)>
    Public ReadOnly Property ArroundPrice() As IArround
        Get
            Return mArroundPrice
        End Get
    End Property
    <Browsable(False)>
    Public ReadOnly Property ArroundQuantity() As IArround
        Get
            Return mArroundQuantity
        End Get
    End Property
    <Browsable(False)>
    Public ReadOnly Property ArroundRate() As IArround
        Get
            Return mArroundRate
        End Get
    End Property

    ''' <summary>
    ''' The codes of the table, in its order; rows marked Hidden are left out unless ShowHidden, and
    ''' codes not selected with ActiveFilter.
    ''' </summary>
    Public Function GetKeys() As String() Implements ControlToView.GetKeys
        If mData Is Nothing Then Return New String() {}
        Dim Keys As String() = mData.Keys
        If Keys Is Nothing Then Return New String() {}
        If mActiveFilter AndAlso mSelections IsNot Nothing Then Keys = Array.FindAll(Keys, AddressOf IsSelected)
        If mShowHidden Then Return Keys
        Return Array.FindAll(Keys, AddressOf IsShown)
    End Function
    Private Function IsSelected(ByVal Code As String) As Boolean
        Return mSelections.ContainsKey(Code)
    End Function
    Private Function IsShown(ByVal Code As String) As Boolean
        Return Not IsTrue(mData.Rows(Code), "Hidden")
    End Function

    Private Sub InvalidateView() Implements ControlToView.Invalidate
        Invalidate()
    End Sub

    ''' <summary>
    ''' Builds the nodes again from the table, on the window's thread; the open nodes, the current
    ''' node (without raising SelectedNode_Changed) and the scroll stay.
    ''' </summary>
    Public Overrides Sub Refresh() Implements ControlToView.Refresh
        ' The collections also refresh their views from their background threads.
        If InvokeRequired AndAlso IsHandleCreated Then
            BeginInvoke(New MethodInvoker(AddressOf Refresh))
            Exit Sub
        End If
        Dim Opened As New List(Of String)
        For Each Item As KeyValuePair(Of String, TreeNode) In mNodes
            If Item.Value.IsExpanded Then Opened.Add(Item.Key)
        Next
        Dim Current As String = SelectedNode
        Dim Top As String = If(TopNode Is Nothing, "", CStr(TopNode.Tag))

        DrawMode = If(GetGridColumns().Length > 0, TreeViewDrawMode.OwnerDrawText, TreeViewDrawMode.Normal)
        BeginUpdate()
        mSynchronizing = True
        Try
            Nodes.Clear()
            mNodes.Clear()
            If mData IsNot Nothing Then
                For Each Code As String In GetKeys()
                    AddNode(Code, mData.Rows(Code), False)
                Next
                AddLinked()
                If mShowCode = ControlToView.eCodeView.NumberingLevel Then Renumber(Nodes, "")
                For Each Code As String In Opened
                    If mNodes.ContainsKey(Code) Then mNodes.Item(Code).Expand()
                Next
            End If
            If mNodes.ContainsKey(Current) Then MyBase.SelectedNode = mNodes.Item(Current)
            If mNodes.ContainsKey(Top) Then TopNode = mNodes.Item(Top)
        Finally
            mSynchronizing = False
            EndUpdate()
        End Try
        MyBase.Refresh()
    End Sub

    Private Sub AddNode(ByVal Code As String, ByVal Row As Row, ByVal IsLinked As Boolean)
        Dim Node As New TreeNode(MakeText(Code, Row, IsLinked))
        Node.Name = Code
        Node.Tag = Code
        If IsReserved(Row) AndAlso mShowReserved <> TableViewStyle.ShowReservedOption.NoOption Then Node.ForeColor = SystemColors.GrayText
        If mSelections IsNot Nothing AndAlso Not IsLinked Then Node.Checked = mSelections.ContainsKey(Code)

        Dim Parent As String = GetParentCode(Code, mData.CodeDelimitation)
        If IsLinked Then Parent = ValueOf(Row, mAffectedColumn)
        If Parent.Length > 0 AndAlso mNodes.ContainsKey(Parent) Then
            mNodes.Item(Parent).Nodes.Add(Node)
        Else
            Nodes.Add(Node)
        End If
        If Not IsLinked Then mNodes.Item(Code) = Node
    End Sub

    ''' <summary>
    ''' The rows of the linked table that name a shown code in AffectedColumn.
    ''' </summary>
    Private Sub AddLinked()
        If mLinked Is Nothing OrElse mAffectedColumn.Length = 0 OrElse mLinked.Keys Is Nothing Then Exit Sub
        For Each Code As String In mLinked.Keys
            Dim Row As Row = mLinked.Rows(Code)
            If mNodes.ContainsKey(ValueOf(Row, mAffectedColumn)) Then AddNode(Code, Row, True)
        Next
    End Sub

    Private Sub Renumber(ByVal Level As TreeNodeCollection, ByVal Prefix As String)
        For Each Node As TreeNode In Level
            Dim Number As String = Prefix & (Node.Index + 1)
            Dim Title As String = If(mData Is Nothing, "", TitleOf(mData.Rows(CStr(Node.Tag))))
            Node.Text = Number & If(mShowTitle AndAlso Title.Length > 0, " " & Title, "")
            Renumber(Node.Nodes, Number & ".")
        Next
    End Sub

    ''' <summary>
    ''' The text of a node: its code as ShowCode asks, then its title with ShowTitle (the title
    ''' alone when no code is shown), then the SubTitle column. A reserved row starts with "/".
    ''' </summary>
    Protected Overridable Function MakeText(ByVal Code As String, ByVal Row As Row, ByVal IsLinked As Boolean) As String
        Dim Shown As String = ""
        Dim Delimitation As String = If(IsLinked, mLinked.CodeDelimitation, mData.CodeDelimitation)
        If IsLinked AndAlso mCodeEndColumn.Length > 0 AndAlso ValueOf(Row, mCodeEndColumn).Length > 0 Then
            Shown = ValueOf(Row, mCodeEndColumn)
        ElseIf Not IsTrue(Row, "HiddenCode") Then
            Select Case mShowCode
                Case ControlToView.eCodeView.Long : Shown = Code
                Case ControlToView.eCodeView.Court : Shown = GetEndCode(Code, Delimitation)
                Case ControlToView.eCodeView.Format : Shown = If(IsLinked, mLinked, mData).GetFormatedCode(Code)
            End Select
        End If
        Dim Title As String = TitleOf(Row)
        If mShowTitle OrElse Shown.Length = 0 Then
            If Shown.Length = 0 Then
                Shown = If(Title.Length > 0, Title, GetEndCode(Code, Delimitation))
            ElseIf Title.Length > 0 Then
                Shown &= " " & Title
            End If
        End If
        If mSubTitle.Length > 0 AndAlso ValueOf(Row, mSubTitle).Length > 0 Then Shown &= " - " & ValueOf(Row, mSubTitle)
        If mShowReserved = TableViewStyle.ShowReservedOption.Slash AndAlso IsReserved(Row) Then Shown = "/ " & Shown
        Return Shown
    End Function

    ''' <summary>
    ''' The columns of the table's layout (its grid), shown on the right of the nodes and printed.
    ''' </summary>
    Public Function GetGridColumns() As TableViewStyle.GridElement()
        If mData Is Nothing OrElse mData.Layout Is Nothing Then Return New TableViewStyle.GridElement() {}
        Return mData.Layout.Data.Grid.Columns.ToArray
    End Function
    ''' <summary>
    ''' The value of a grid column for a code: a number is written as the rounding of prices,
    ''' quantities or rates asks for the row's unit (by the column's name), else as it is.
    ''' </summary>
    Public Function GetColumnText(ByVal Code As String, ByVal Column As TableViewStyle.GridElement) As String
        If mData Is Nothing OrElse Not mNodes.ContainsKey(Code) Then Return ""
        Dim Value As Object = mData.Rows(Code, Column.Name)
        If Value Is Nothing OrElse IsDBNull(Value) Then Return ""
        If Not (TypeOf Value Is Double OrElse TypeOf Value Is Single OrElse TypeOf Value Is Decimal) Then Return CStr(Value)
        Dim Arround As IArround = Nothing
        If Column.Name.Contains("Price") Then
            Arround = mArroundPrice
        ElseIf Column.Name.Contains("Quantity") Then
            Arround = mArroundQuantity
        ElseIf Column.Name.Contains("Rate") Then
            Arround = mArroundRate
        End If
        If Arround Is Nothing Then Return CStr(Value)
        Return Arround.GetFormated(CDbl(Value), CStr(If(mData.Rows(Code, "Unit"), "")))
    End Function

    ''' <summary>With grid columns, each node draws its text, then their values on the right.</summary>
    Protected Overrides Sub OnDrawNode(ByVal e As DrawTreeNodeEventArgs)
        MyBase.OnDrawNode(e)
        If e.Node Is Nothing OrElse e.Bounds.IsEmpty Then Exit Sub
        Dim Selected As Boolean = (e.State And TreeNodeStates.Selected) <> 0
        Dim Fore As Color = If(Selected AndAlso Focused, SystemColors.HighlightText, If(e.Node.ForeColor.IsEmpty, ForeColor, e.Node.ForeColor))
        If Selected AndAlso Focused Then e.Graphics.FillRectangle(SystemBrushes.Highlight, e.Bounds)
        TextRenderer.DrawText(e.Graphics, e.Node.Text, Font, e.Bounds.Location, Fore)
        Dim X As Integer = ClientSize.Width
        Dim Columns As TableViewStyle.GridElement() = GetGridColumns()
        For Index As Integer = Columns.Length - 1 To 0 Step -1
            X -= Columns(Index).Width
            Dim Cell As New Rectangle(X, e.Bounds.Top, Columns(Index).Width - 4, e.Bounds.Height)
            TextRenderer.DrawText(e.Graphics, GetColumnText(CStr(e.Node.Tag), Columns(Index)), Font, Cell, ForeColor, TextFormatFlags.Right Or TextFormatFlags.EndEllipsis)
        Next
    End Sub

    Private Function TitleOf(ByVal Row As Row) As String
        Return ValueOf(Row, mTitleColumn).Replace(vbCrLf, " ").Replace(vbLf, " ")
    End Function
    Private Function IsReserved(ByVal Row As Row) As Boolean
        Return mReservedColumn.Length > 0 AndAlso IsTrue(Row, mReservedColumn)
    End Function
    Private Shared Function ValueOf(ByVal Row As Row, ByVal Column As String) As String
        If Row Is Nothing OrElse String.IsNullOrEmpty(Column) OrElse Not Row.ContainsKey(Column) OrElse Row.Item(Column) Is Nothing OrElse IsDBNull(Row.Item(Column)) Then Return ""
        Return CStr(Row.Item(Column))
    End Function
    Private Shared Function IsTrue(ByVal Row As Row, ByVal Column As String) As Boolean
        Return ValueOf(Row, Column).Length > 0 AndAlso GetBoolean(Row.Item(Column))
    End Function

    ''' <summary>
    ''' The code of the current node ("" for none). Setting a code that is shown makes its node
    ''' current and visible, which raises SelectedNode_Changed when it was not current.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Shadows Property SelectedNode() As String Implements ControlToView.SelectedNode
        Get
            If MyBase.SelectedNode Is Nothing Then Return ""
            Return CStr(MyBase.SelectedNode.Tag)
        End Get
        Set(ByVal Code As String)
            If Code Is Nothing OrElse Not mNodes.ContainsKey(Code) Then Exit Property
            MyBase.SelectedNode = mNodes.Item(Code)
            mNodes.Item(Code).EnsureVisible()
        End Set
    End Property
    ''' <summary>
    ''' The code the mouse is over while something is dragged onto the tree, else the current code.
    ''' </summary>
    <Browsable(False)>
    Public ReadOnly Property ActifNode() As String
        Get
            If mActifNode.Length > 0 Then Return mActifNode
            Return SelectedNode
        End Get
    End Property
    ''' <summary>The text the node of a code shows ("" for a code not shown).</summary>
    Public Function GetNodeText(ByVal Code As String) As String
        If Code Is Nothing OrElse Not mNodes.ContainsKey(Code) Then Return ""
        Return mNodes.Item(Code).Text
    End Function
    Public Function IsOpened(ByVal Code As String) As Boolean
        Return Code IsNot Nothing AndAlso mNodes.ContainsKey(Code) AndAlso mNodes.Item(Code).IsExpanded
    End Function
    Public Sub OpenAll() Implements ControlToView.OpenAll
        ExpandAll()
    End Sub
    Public Sub CloseAll() Implements ControlToView.CloseAll
        CollapseAll()
    End Sub

    Public Sub OnSelections_Changed() Implements ControlToView.OnSelections_Changed
        RaiseEvent Selections_Changed()
    End Sub
    Public Sub OnSelectedNode_Changed(ByVal Code As String) Implements ControlToView.OnSelectedNode_Changed
        RaiseEvent SelectedNode_Changed(Code)
    End Sub

#End Region

#Region "Display properties"
    ' A view is shown again in another code or title mode, or title column (018 changes them after
    ' Initialize, without a Refresh).

    <DefaultValue(GetType(ControlToView.eCodeView), "Court")>
    Public Property ShowCode() As ControlToView.eCodeView Implements ControlToView.ShowCode
        Get
            Return mShowCode
        End Get
        Set(ByVal value As ControlToView.eCodeView)
            If mShowCode = value Then Exit Property
            mShowCode = value
            If mData IsNot Nothing Then Refresh()
        End Set
    End Property
    <DefaultValue(True)>
    Public Property ShowTitle() As Boolean Implements ControlToView.ShowTitle
        Get
            Return mShowTitle
        End Get
        Set(ByVal value As Boolean)
            If mShowTitle = value Then Exit Property
            mShowTitle = value
            If mData IsNot Nothing Then Refresh()
        End Set
    End Property
    <DefaultValue("Title")>
    Public Property TitleColumn() As String Implements ControlToView.TitleColumn
        Get
            Return mTitleColumn
        End Get
        Set(ByVal value As String)
            If mTitleColumn = If(value, "") Then Exit Property
            mTitleColumn = If(value, "")
            If mData IsNot Nothing Then Refresh()
        End Set
    End Property
    <DefaultValue("")>
    Public Property ReservedColumn() As String Implements ControlToView.ReservedColumn
        Get
            Return mReservedColumn
        End Get
        Set(ByVal value As String)
            mReservedColumn = If(value, "")
        End Set
    End Property
    <DefaultValue("")>
    Public Property SubTitle() As String Implements ControlToView.SubTitle
        Get
            Return mSubTitle
        End Get
        Set(ByVal value As String)
            mSubTitle = If(value, "")
        End Set
    End Property
    <DefaultValue("")>
    Public Property CodeEndColumn() As String Implements ControlToView.CodeEndColumn
        Get
            Return mCodeEndColumn
        End Get
        Set(ByVal value As String)
            mCodeEndColumn = If(value, "")
        End Set
    End Property
    <DefaultValue("")>
    Public Property AffectedColumn() As String Implements ControlToView.AffectedColumn
        Get
            Return mAffectedColumn
        End Get
        Set(ByVal value As String)
            mAffectedColumn = If(value, "")
        End Set
    End Property
    <DefaultValue(True)>
    Public Property ShowHidden() As Boolean
        Get
            Return mShowHidden
        End Get
        Set(ByVal value As Boolean)
            mShowHidden = value
        End Set
    End Property
    <DefaultValue(GetType(TableViewStyle.ShowReservedOption), "Slash")>
    Public Property ShowReserved() As TableViewStyle.ShowReservedOption
        Get
            Return mShowReserved
        End Get
        Set(ByVal value As TableViewStyle.ShowReservedOption)
            mShowReserved = value
        End Set
    End Property
    ''' <summary>Each node has a box that selects its code.</summary>
    <DefaultValue(True)>
    Public Property ActiveSelection() As Boolean
        Get
            Return mActiveSelection
        End Get
        Set(ByVal value As Boolean)
            mActiveSelection = value
            CheckBoxes = value
        End Set
    End Property
    ''' <summary>Only the selected codes are shown.</summary>
    <DefaultValue(False)>
    Public Property ActiveFilter() As Boolean
        Get
            Return mActiveFilter
        End Get
        Set(ByVal value As Boolean)
            mActiveFilter = value
        End Set
    End Property
    <DefaultValue(False)>
    Public Property AllowDrag() As Boolean
        Get
            Return mAllowDrag
        End Get
        Set(ByVal value As Boolean)
            mAllowDrag = value
        End Set
    End Property
    ''' <summary>The source name a drag from this tree carries (see DragAndDrop).</summary>
    <DefaultValue("")>
    Public Property DragName() As String
        Get
            Return mDragName
        End Get
        Set(ByVal value As String)
            mDragName = If(value, "")
        End Set
    End Property
    ''' <summary>Image of the nodes; Selected for the current node, Desactived for a reserved one.</summary>
    <DefaultValue(GetType(Image), Nothing)>
    Public Property PersonalIcon() As Image
        Get
            Return mPersonalIcon
        End Get
        Set(ByVal value As Image)
            mPersonalIcon = value
            SetImages()
        End Set
    End Property
    <DefaultValue(GetType(Image), Nothing)>
    Public Property PersonalIconSelected() As Image
        Get
            Return mPersonalIconSelected
        End Get
        Set(ByVal value As Image)
            mPersonalIconSelected = value
            SetImages()
        End Set
    End Property
    <DefaultValue(GetType(Image), Nothing)>
    Public Property PersonalIconDesactived() As Image
        Get
            Return mPersonalIconDesactived
        End Get
        Set(ByVal value As Image)
            mPersonalIconDesactived = value
            SetImages()
        End Set
    End Property
    Private Sub SetImages()
        If mPersonalIcon Is Nothing Then
            ImageList = Nothing
            Exit Sub
        End If
        Dim Images As New ImageList
        Images.Images.Add(mPersonalIcon)
        Images.Images.Add(If(mPersonalIconSelected, mPersonalIcon))
        ImageList = Images
        ImageIndex = 0
        SelectedImageIndex = 1
    End Sub

#End Region

#Region "Events"

    Protected Overrides Sub OnAfterSelect(ByVal e As TreeViewEventArgs)
        MyBase.OnAfterSelect(e)
        If Not mSynchronizing Then RaiseEvent SelectedNode_Changed(SelectedNode)
    End Sub

    ''' <summary>A right click makes its node current before the node's menu opens.</summary>
    Protected Overrides Sub OnNodeMouseClick(ByVal e As TreeNodeMouseClickEventArgs)
        If e.Button = MouseButtons.Right AndAlso e.Node IsNot Nothing Then MyBase.SelectedNode = e.Node
        MyBase.OnNodeMouseClick(e)
    End Sub

    ''' <summary>A box the user ticks adds the code (and the codes under it) to the selections.</summary>
    Protected Overrides Sub OnAfterCheck(ByVal e As TreeViewEventArgs)
        MyBase.OnAfterCheck(e)
        If mSynchronizing OrElse mSelections Is Nothing OrElse e.Node Is Nothing Then Exit Sub
        Dim Code As String = CStr(e.Node.Tag)
        If Not mNodes.ContainsKey(Code) Then Exit Sub
        If e.Node.Checked Then mSelections.Add(Code) Else mSelections.Remove(Code)
        Invalidate()
        RaiseEvent Selections_Changed()
    End Sub

    ''' <summary>The boxes follow the selections each time the tree is drawn again.</summary>
    Protected Overrides Sub OnInvalidated(ByVal e As InvalidateEventArgs)
        MyBase.OnInvalidated(e)
        If mSynchronizing OrElse mSelections Is Nothing OrElse Not mActiveSelection Then Exit Sub
        mSynchronizing = True
        Try
            For Each Item As KeyValuePair(Of String, TreeNode) In mNodes
                Dim Selected As Boolean = mSelections.ContainsKey(Item.Key)
                If Item.Value.Checked <> Selected Then Item.Value.Checked = Selected
            Next
        Finally
            mSynchronizing = False
        End Try
    End Sub

    ''' <summary>
    ''' A drag carries DragName, the current code and the selected codes (see DragAndDrop).
    ''' </summary>
    Protected Overrides Sub OnItemDrag(ByVal e As ItemDragEventArgs)
        MyBase.OnItemDrag(e)
        If Not mAllowDrag OrElse mDragName.Length = 0 Then Exit Sub
        If TypeOf e.Item Is TreeNode Then MyBase.SelectedNode = CType(e.Item, TreeNode)
        Dim Keys As String() = If(mSelections Is Nothing, New String() {}, mSelections.Keys)
        DoDragDrop(DragAndDrop.MakeData(mDragName, SelectedNode, Keys), DragDropEffects.Copy Or DragDropEffects.Move)
    End Sub
    ''' <summary>The effect the DragEnter handlers chose holds while the mouse moves over the tree.</summary>
    Protected Overrides Sub OnDragEnter(ByVal e As DragEventArgs)
        MyBase.OnDragEnter(e)
        mDragEffect = e.Effect
    End Sub
    Protected Overrides Sub OnDragOver(ByVal e As DragEventArgs)
        Dim Node As TreeNode = GetNodeAt(PointToClient(New Point(e.X, e.Y)))
        mActifNode = If(Node Is Nothing, "", CStr(Node.Tag))
        If e.Effect = DragDropEffects.None Then e.Effect = mDragEffect And e.AllowedEffect
        MyBase.OnDragOver(e)
    End Sub
    Protected Overrides Sub OnDragDrop(ByVal e As DragEventArgs)
        MyBase.OnDragDrop(e)
        mActifNode = ""
    End Sub
    Protected Overrides Sub OnDragLeave(ByVal e As EventArgs)
        MyBase.OnDragLeave(e)
        mActifNode = ""
    End Sub

#End Region

End Class
