''' <summary>
''' A list of rows of another table, one line a code, in the property dialog of an estimated
''' specification (its technical specifications, its contractors), with the box that says whether
''' the list is to be written. Index is the line; the columns are given by the derived list.
''' </summary>
Public Class CodeListControl
    Inherits CheckedBoxControl

    Protected WithEvents mGrid As New DataGridView

    Public Sub New()
        MyBase.New()
        mGrid.Dock = DockStyle.Fill
        mGrid.AllowUserToAddRows = False
        mGrid.AllowUserToDeleteRows = False
        mGrid.RowHeadersVisible = False
        mGrid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        mGrid.MultiSelect = False
        mGrid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        Controls.Add(mGrid)
        mGrid.BringToFront()
        AddColumn("Code", "Code", True)
    End Sub

    Protected Function AddColumn(ByVal Name As String, ByVal Header As String, ByVal IsReadOnly As Boolean) As DataGridViewColumn
        Dim Column As New DataGridViewTextBoxColumn
        Column.Name = Name
        Column.HeaderText = Header
        Column.ReadOnly = IsReadOnly
        mGrid.Columns.Add(Column)
        Return Column
    End Function
    Protected Property Cell(ByVal Index As Integer, ByVal Column As String) As Object
        Get
            Return mGrid.Rows(Index).Cells(Column).Value
        End Get
        Set(ByVal value As Object)
            mGrid.Rows(Index).Cells(Column).Value = value
        End Set
    End Property

    <Browsable(False)>
    Public ReadOnly Property Count() As Integer
        Get
            Return mGrid.Rows.Count
        End Get
    End Property
    <Browsable(False)>
    Public Property Code(ByVal Index As Integer) As String
        Get
            Return CStr(Cell(Index, "Code"))
        End Get
        Set(ByVal value As String)
            Cell(Index, "Code") = value
        End Set
    End Property
    <Browsable(False)>
    Public Property Title(ByVal Index As Integer) As String
        Get
            Return CStr(If(Cell(Index, "Title"), ""))
        End Get
        Set(ByVal value As String)
            Cell(Index, "Title") = value
        End Set
    End Property
    ''' <summary>The line of a code, -1 for none.</summary>
    Public Function IndexOf(ByVal Code As String) As Integer
        For Index As Integer = 0 To Count - 1
            If Me.Code(Index) = Code Then Return Index
        Next
        Return -1
    End Function
    Public Sub Remove(ByVal Index As Integer)
        If Index >= 0 AndAlso Index < Count Then mGrid.Rows.RemoveAt(Index)
    End Sub
    ''' <summary>The current line, -1 for none; a line out of the list selects none.</summary>
    <DefaultValue(-1)>
    Public Property SelectedIndex() As Integer
        Get
            If mGrid.CurrentRow Is Nothing Then Return -1
            Return mGrid.CurrentRow.Index
        End Get
        Set(ByVal value As Integer)
            If value < 0 OrElse value >= Count Then
                mGrid.ClearSelection()
                Exit Property
            End If
            mGrid.CurrentCell = mGrid.Rows(value).Cells(0)
            mGrid.Rows(value).Selected = True
        End Set
    End Property
    ''' <summary>Makes the line under the mouse the current one (before its right-click menu opens).</summary>
    Public Sub SelectRowFromCursor()
        Dim Hit As DataGridView.HitTestInfo = mGrid.HitTest(mGrid.PointToClient(Cursor.Position).X, mGrid.PointToClient(Cursor.Position).Y)
        If Hit.RowIndex >= 0 Then SelectedIndex = Hit.RowIndex
    End Sub
    Public Overrides Property ContextMenuStrip() As ContextMenuStrip
        Get
            Return MyBase.ContextMenuStrip
        End Get
        Set(ByVal value As ContextMenuStrip)
            MyBase.ContextMenuStrip = value
            mGrid.ContextMenuStrip = value
        End Set
    End Property
    Private Sub mGrid_CellValueChanged(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles mGrid.CellValueChanged
        TickFor(mGrid)
    End Sub
End Class

''' <summary>The technical specifications of a work: code and title.</summary>
Public Class TechnicalSpecificationFromWork
    Inherits CodeListControl

    Public Sub New()
        MyBase.New()
        AddColumn("Title", "Title", True)
    End Sub

    Public Sub Add(ByVal Code As String, ByVal Title As String)
        mGrid.Rows.Add(Code, Title)
    End Sub
End Class

''' <summary>
''' The prices of a work by contractor: the contractor's price, two discounts (in percent) and the
''' purchase price they give, the reference and whether this contractor's price is the one used
''' (Selected, one line at most). SelectedPurchaseUpdated tells of a line whose purchase price or
''' choice changed.
''' </summary>
Public Class PricesFromContractors
    Inherits CodeListControl

    Public Event SelectedPurchaseUpdated(ByVal Index As Integer)

    Private mUpdating As Boolean = False

    Public Sub New()
        MyBase.New()
        Dim Selected As New DataGridViewCheckBoxColumn
        Selected.Name = "Selected"
        Selected.HeaderText = ""
        Selected.FillWeight = 20
        mGrid.Columns.Insert(0, Selected)
        AddColumn("Society", "Society", True)
        AddColumn("Title", "Title", False)
        AddColumn("Reference", "Reference", False)
        For Each Name As String In New String() {"Price", "Discount1", "Discount2", "Purchase"}
            Dim Column As DataGridViewColumn = AddColumn(Name, If(Name.StartsWith("Discount"), "Discount " & Name.Substring(8) & " %", Name), Name = "Purchase")
            Column.ValueType = GetType(Double)
            Column.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        Next
    End Sub

    ''' <summary>The prices are shown as the rounding of prices asks, the discounts as that of rates.</summary>
    Public Sub Initialize(ByVal ArroundPrice As IArround, ByVal ArroundRate As IArround)
        If ArroundPrice IsNot Nothing Then
            mGrid.Columns("Price").DefaultCellStyle.Format = ArroundPrice.DefaultFormat
            mGrid.Columns("Purchase").DefaultCellStyle.Format = ArroundPrice.DefaultFormat
        End If
        If ArroundRate IsNot Nothing Then
            mGrid.Columns("Discount1").DefaultCellStyle.Format = ArroundRate.DefaultFormat
            mGrid.Columns("Discount2").DefaultCellStyle.Format = ArroundRate.DefaultFormat
        End If
    End Sub

    Public Sub Add(ByVal Code As String, ByVal Society As String, ByVal Title As String, ByVal Price As Double, ByVal Discount1 As Double, ByVal Discount2 As Double, ByVal Purchase As Double, ByVal Reference As String, ByVal Selected As Boolean)
        mUpdating = True
        mGrid.Rows.Add(Selected, Code, Society, Title, Reference, Price, Discount1, Discount2, Purchase)
        mUpdating = False
    End Sub

    Public Property Society(ByVal Index As Integer) As String
        Get
            Return CStr(If(Cell(Index, "Society"), ""))
        End Get
        Set(ByVal value As String)
            Cell(Index, "Society") = value
        End Set
    End Property
    Public Property Reference(ByVal Index As Integer) As String
        Get
            Return CStr(If(Cell(Index, "Reference"), ""))
        End Get
        Set(ByVal value As String)
            Cell(Index, "Reference") = value
        End Set
    End Property
    Public Property Selected(ByVal Index As Integer) As Boolean
        Get
            Return GetBoolean(Cell(Index, "Selected"))
        End Get
        Set(ByVal value As Boolean)
            Cell(Index, "Selected") = value
        End Set
    End Property
    Public ReadOnly Property Price_Contractor(ByVal Index As Integer) As Double
        Get
            Return GetDouble(Cell(Index, "Price"))
        End Get
    End Property
    Public ReadOnly Property Discount1(ByVal Index As Integer) As Double
        Get
            Return GetDouble(Cell(Index, "Discount1"))
        End Get
    End Property
    Public ReadOnly Property Discount2(ByVal Index As Integer) As Double
        Get
            Return GetDouble(Cell(Index, "Discount2"))
        End Get
    End Property
    Public ReadOnly Property Purchase(ByVal Index As Integer) As Double
        Get
            Return GetDouble(Cell(Index, "Purchase"))
        End Get
    End Property

    ''' <summary>
    ''' A price or a discount typed gives the purchase price again; choosing a line leaves the
    ''' others unchosen.
    ''' </summary>
    Private Sub mGrid_CellValueChanged(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles mGrid.CellValueChanged
        If mUpdating OrElse e.RowIndex < 0 Then Exit Sub
        mUpdating = True
        Try
            Select Case mGrid.Columns(e.ColumnIndex).Name
                Case "Price", "Discount1", "Discount2"
                    Cell(e.RowIndex, "Purchase") = Price_Contractor(e.RowIndex) * (1 - Discount1(e.RowIndex) / 100) * (1 - Discount2(e.RowIndex) / 100)
                Case "Selected"
                    If Selected(e.RowIndex) Then
                        For Index As Integer = 0 To Count - 1
                            If Index <> e.RowIndex Then Selected(Index) = False
                        Next
                    End If
                Case Else
                    Exit Sub
            End Select
        Finally
            mUpdating = False
        End Try
        RaiseEvent SelectedPurchaseUpdated(e.RowIndex)
    End Sub
    ''' <summary>A tick in the Selected column counts at once, not when the line is left.</summary>
    Private Sub mGrid_CurrentCellDirtyStateChanged(ByVal sender As Object, ByVal e As EventArgs) Handles mGrid.CurrentCellDirtyStateChanged
        If mGrid.IsCurrentCellDirty AndAlso TypeOf mGrid.CurrentCell Is DataGridViewCheckBoxCell Then mGrid.CommitEdit(DataGridViewDataErrorContexts.Commit)
    End Sub
End Class
