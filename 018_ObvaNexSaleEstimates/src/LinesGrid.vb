''' <summary>
''' A grid of lines edited in a property dialog, with, above it, the check box that marks the grid
''' as changed when several rows are edited at once (CheckedBox). Each line has a kind (Item) and
''' one cell per column; the derived controls name the columns and read and write the cells.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public MustInherit Class LinesGrid
    Inherits System.Windows.Forms.UserControl

    Friend WithEvents chkApply As System.Windows.Forms.CheckBox
    Friend WithEvents dgvLines As System.Windows.Forms.DataGridView

    Public Event SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs)

    ''' <summary>Columns: (name, editable) pairs.</summary>
    Protected Sub New(ByVal ParamArray Columns() As String)
        SuspendLayout()
        chkApply = New System.Windows.Forms.CheckBox With {.Name = "chkApply", .Dock = DockStyle.Top, .Text = "Apply", .Height = 20}
        dgvLines = New System.Windows.Forms.DataGridView With {.Name = "dgvLines", .Dock = DockStyle.Fill, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False, .RowHeadersVisible = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill, .BackgroundColor = Color.White}
        For Each Column As String In Columns
            Dim Name As String = Column.TrimEnd("*"c)
            dgvLines.Columns.Add(Name, Name)
            ' A name ending with * is a column the user types in.
            dgvLines.Columns(Name).ReadOnly = Not Column.EndsWith("*")
        Next
        Controls.Add(dgvLines)
        Controls.Add(chkApply)
        ResumeLayout(False)
    End Sub

    Public Property CheckedBox() As Boolean
        Get
            Return chkApply.Checked
        End Get
        Set(ByVal value As Boolean)
            chkApply.Checked = value
        End Set
    End Property

    Public Property CheckedBoxVisible() As Boolean
        Get
            Return chkApply.Visible
        End Get
        Set(ByVal value As Boolean)
            chkApply.Visible = value
        End Set
    End Property

    Public Property CheckedBoxEnabled() As Boolean
        Get
            Return chkApply.Enabled
        End Get
        Set(ByVal value As Boolean)
            chkApply.Enabled = value
        End Set
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Return dgvLines.Rows.Count
        End Get
    End Property

    ''' <summary>
    ''' The line selected, -1 when there is none.
    ''' </summary>
    Public Property SelectedIndex() As Integer
        Get
            If dgvLines.CurrentRow Is Nothing Then Return -1
            Return dgvLines.CurrentRow.Index
        End Get
        Set(ByVal value As Integer)
            If value < 0 OrElse value >= dgvLines.Rows.Count Then Exit Property
            dgvLines.CurrentCell = dgvLines.Rows(value).Cells(dgvLines.Columns.GetFirstColumn(DataGridViewElementStates.Visible).Index)
        End Set
    End Property

    ''' <summary>
    ''' The kind of the line Index.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Index As Integer) As String
        Get
            Return CStr(dgvLines.Rows(Index).Tag)
        End Get
    End Property

    Public Sub Remove(ByVal Index As Integer)
        If Index < 0 OrElse Index >= dgvLines.Rows.Count Then Exit Sub
        dgvLines.Rows.RemoveAt(Index)
        OnLinesChanged(Nothing)
    End Sub

    ''' <summary>
    ''' Selects the line under the mouse, as a right click opening the context menu expects.
    ''' </summary>
    Public Sub SelectRowFromCursor()
        Dim Hit As DataGridView.HitTestInfo = dgvLines.HitTest(dgvLines.PointToClient(Cursor.Position).X, dgvLines.PointToClient(Cursor.Position).Y)
        If Hit.RowIndex >= 0 Then SelectedIndex = Hit.RowIndex
    End Sub

    Protected Function AddLine(ByVal Kind As String, ByVal ParamArray Values() As Object) As Integer
        Dim Index As Integer = dgvLines.Rows.Add(Values)
        dgvLines.Rows(Index).Tag = Kind
        Return Index
    End Function

    Protected Property Cell(ByVal Index As Integer, ByVal Column As String) As Object
        Get
            Return dgvLines.Rows(Index).Cells(Column).Value
        End Get
        Set(ByVal value As Object)
            dgvLines.Rows(Index).Cells(Column).Value = value
        End Set
    End Property

    Protected Function ToDouble(ByVal Index As Integer, ByVal Column As String) As Double
        Dim Value As Object = Cell(Index, Column)
        If Value Is Nothing OrElse Not IsNumeric(Value) Then Return 0
        Return CDbl(Value)
    End Function

    ''' <summary>
    ''' A line typed in, added or removed; Column is the column typed in, Nothing otherwise.
    ''' </summary>
    Protected MustOverride Sub OnLinesChanged(ByVal Column As String)

    Private Sub dgvLines_CellEndEdit(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles dgvLines.CellEndEdit
        OnLinesChanged(dgvLines.Columns(e.ColumnIndex).Name)
    End Sub

    Private Sub dgvLines_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles dgvLines.SelectionChanged
        RaiseEvent SelectionChanged(Me, e)
    End Sub

    Private Sub LinesGrid_ContextMenuStripChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ContextMenuStripChanged
        dgvLines.ContextMenuStrip = Me.ContextMenuStrip
    End Sub
End Class

''' <summary>
''' The articles (kind "A") and works (kind "O") a line of the estimate is made of: for each, its
''' quantity for one unit of the line (typed in) and its rate of overheads (Fg, typed in), from which
''' the line's purchase and production prices are summed.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class ArticlesFromWork
    Inherits LinesGrid

    Public Event Quantity_Changed()
    Public Event FG_Changed()

    Public Sub New()
        MyBase.New("Code", "Title", "Quantity*", "Unit", "QuantityWork", "UnitWork", "Purchase", "Fg*")
    End Sub

    ''' <summary>
    ''' The roundings of the sale estimate; the columns of the line's unit and total quantity are
    ''' shown with ShowWork, and the grid is read-only with IsReadOnly.
    ''' </summary>
    Public Sub Initialize(ByVal ArroundQuantity As Object, ByVal ArroundPrice As Object, ByVal ArroundRate As Object, ByVal Dimensions As DimensionsDefinition, ByVal IsReadOnly As Boolean, ByVal ShowWork As Boolean, ByVal ShowPurchase As Boolean, ByVal ShowFg As Boolean)
        dgvLines.ReadOnly = IsReadOnly
        dgvLines.Columns("QuantityWork").Visible = ShowWork
        dgvLines.Columns("UnitWork").Visible = ShowWork
        dgvLines.Columns("Fg").Visible = ShowFg
    End Sub

    Public Sub Add(ByVal Code As String, ByVal Title As String, ByVal Quantity As Double, ByVal Unit As String, ByVal QuantityWork As Double, ByVal UnitWork As String, ByVal Purchase As Double, ByVal Fg As Double)
        AddLine("A", Code, Title, Quantity, Unit, QuantityWork, UnitWork, Purchase, Fg)
        RaiseEvent Quantity_Changed()
    End Sub

    ''' <summary>
    ''' Adds a work; its rate of overheads is FgOfWork, the rate it has in the work library, or
    ''' FgOfLine, the rate of the line it goes in, when it is taken as new from the library.
    ''' </summary>
    Public Sub AddWork(ByVal Code As String, ByVal Title As String, ByVal Quantity As Double, ByVal Unit As String, ByVal QuantityWork As Double, ByVal UnitWork As String, ByVal Purchase As Double, ByVal IsNew As Boolean, ByVal FgOfWork As Double, ByVal FgOfLine As Double)
        AddLine("O", Code, Title, Quantity, Unit, QuantityWork, UnitWork, Purchase, If(IsNew, FgOfLine, FgOfWork))
        RaiseEvent Quantity_Changed()
    End Sub

    Public Function IndexOf(ByVal Code As String, ByVal Kind As String) As Integer
        For i As Integer = 0 To Count - 1
            If CStr(Cell(i, "Code")) = Code AndAlso Item(i) = Kind Then Return i
        Next
        Return -1
    End Function

    Public Property Code(ByVal Index As Integer) As String
        Get
            Return CStr(Cell(Index, "Code"))
        End Get
        Set(ByVal value As String)
            Cell(Index, "Code") = value
        End Set
    End Property
    Public Property Title(ByVal Index As Integer) As String
        Get
            Return CStr(Cell(Index, "Title"))
        End Get
        Set(ByVal value As String)
            Cell(Index, "Title") = value
        End Set
    End Property
    Public Property Unit(ByVal Index As Integer) As String
        Get
            Return CStr(Cell(Index, "Unit"))
        End Get
        Set(ByVal value As String)
            Cell(Index, "Unit") = value
        End Set
    End Property
    Public Property Quantity(ByVal Index As Integer) As Double
        Get
            Return ToDouble(Index, "Quantity")
        End Get
        Set(ByVal value As Double)
            Cell(Index, "Quantity") = value
        End Set
    End Property
    Public Property Purchase(ByVal Index As Integer) As Double
        Get
            Return ToDouble(Index, "Purchase")
        End Get
        Set(ByVal value As Double)
            Cell(Index, "Purchase") = value
            RaiseEvent Quantity_Changed()
        End Set
    End Property
    Public Property Fg(ByVal Index As Integer) As Double
        Get
            Return ToDouble(Index, "Fg")
        End Get
        Set(ByVal value As Double)
            Cell(Index, "Fg") = value
        End Set
    End Property
    Public Property QuantityWork(ByVal Index As Integer) As Double
        Get
            Return ToDouble(Index, "QuantityWork")
        End Get
        Set(ByVal value As Double)
            Cell(Index, "QuantityWork") = value
        End Set
    End Property
    Public Property UnitWork(ByVal Index As Integer) As String
        Get
            Return CStr(Cell(Index, "UnitWork"))
        End Get
        Set(ByVal value As String)
            Cell(Index, "UnitWork") = value
        End Set
    End Property

    Protected Overrides Sub OnLinesChanged(ByVal Column As String)
        If Column = "Fg" Then RaiseEvent FG_Changed() Else RaiseEvent Quantity_Changed()
    End Sub
End Class

''' <summary>
''' The measures of a line of the estimate: each links the line to a quantity and/or a location, with
''' its quantity and coefficient (typed in) and the quantity weighted by the coefficient, in the
''' unit of the quantity.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class LinkedWorkQuantityLocation
    Inherits LinesGrid

    Public Event Quantity_Changed()

    Private mArroundQuantity As Object

    Public Sub New()
        MyBase.New("CodeWork", "CodeQuantity", "CodeLocation", "Title", "Unit", "Quantity*", "Coefficient*", "QuantityPonderated")
        dgvLines.Columns("CodeWork").Visible = False
    End Sub

    ''' <summary>
    ''' The roundings of the sale estimate; the title, the unit, the coefficient and the weighted
    ''' quantity are shown as asked, and the grid is read-only with IsReadOnly.
    ''' </summary>
    Public Sub Initialize(ByVal ArroundQuantity As Object, ByVal ArroundPrice As Object, ByVal ArroundRate As Object, ByVal IsReadOnly As Boolean, ByVal ShowTitle As Boolean, ByVal ShowUnit As Boolean, ByVal FrozenColumns As Integer, ByVal ShowCoefficient As Boolean, ByVal ShowQuantityPonderated As Boolean)
        mArroundQuantity = ArroundQuantity
        dgvLines.ReadOnly = IsReadOnly
        dgvLines.Columns("Title").Visible = ShowTitle
        dgvLines.Columns("Unit").Visible = ShowUnit
        dgvLines.Columns("Coefficient").Visible = ShowCoefficient
        dgvLines.Columns("QuantityPonderated").Visible = ShowQuantityPonderated
        If FrozenColumns > 0 Then dgvLines.Columns(FrozenColumns - 1).Frozen = True
    End Sub

    Public Sub Add(ByVal Code As String, ByVal CodeQuantity As String, ByVal CodeLocation As String, ByVal Title As String, ByVal Unit As String, ByVal Quantity As Double, ByVal Coefficient As Double, ByVal QuantityPonderated As Double)
        AddLine("Q", Code, CodeQuantity, CodeLocation, Title, Unit, Quantity, Coefficient, QuantityPonderated)
        RaiseEvent Quantity_Changed()
    End Sub

    Public Function IndexOf3(ByVal CodeQuantity As String, ByVal CodeLocation As String) As Integer
        For i As Integer = 0 To Count - 1
            If Me.CodeQuantity(i) = CodeQuantity AndAlso Me.CodeLocation(i) = CodeLocation Then Return i
        Next
        Return -1
    End Function

    Public Property CodeQuantity(ByVal Index As Integer) As String
        Get
            Return CStr(Cell(Index, "CodeQuantity"))
        End Get
        Set(ByVal value As String)
            Cell(Index, "CodeQuantity") = value
        End Set
    End Property
    Public Property CodeLocation(ByVal Index As Integer) As String
        Get
            Return CStr(Cell(Index, "CodeLocation"))
        End Get
        Set(ByVal value As String)
            Cell(Index, "CodeLocation") = value
        End Set
    End Property
    Public Property Unit(ByVal Index As Integer) As String
        Get
            Return CStr(Cell(Index, "Unit"))
        End Get
        Set(ByVal value As String)
            Cell(Index, "Unit") = value
        End Set
    End Property
    Public Property Quantity(ByVal Index As Integer) As Double
        Get
            Return ToDouble(Index, "Quantity")
        End Get
        Set(ByVal value As Double)
            Cell(Index, "Quantity") = value
            OnLinesChanged("Quantity")
        End Set
    End Property
    Public ReadOnly Property Coefficient(ByVal Index As Integer) As Double
        Get
            Return ToDouble(Index, "Coefficient")
        End Get
    End Property
    Public ReadOnly Property QuantityPonderated(ByVal Index As Integer) As Double
        Get
            Return ToDouble(Index, "QuantityPonderated")
        End Get
    End Property

    ''' <summary>
    ''' A quantity or coefficient typed in weights the line again, rounded in the line's unit.
    ''' </summary>
    Protected Overrides Sub OnLinesChanged(ByVal Column As String)
        If Column = "Quantity" OrElse Column = "Coefficient" Then
            For i As Integer = 0 To Count - 1
                Dim Value As Double = Quantity(i) * Coefficient(i)
                If mArroundQuantity IsNot Nothing Then Value = CDbl(mArroundQuantity.GetFormated(Value, Unit(i)))
                Cell(i, "QuantityPonderated") = Value
            Next
        End If
        RaiseEvent Quantity_Changed()
    End Sub
End Class

''' <summary>
''' The charges of one VAT rate of the project (ProjectCharges): one line a charge, its type,
''' percentage, amount, minimum and maximum typed in and written to the charge, which gives back its
''' total. ChargesUpdated tells the generalities to show the new amounts.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class ChargesDetail
    Inherits LinesGrid

    Public Event ChargesUpdated()

    Private mCharges As ProjectCharges

    Public Sub New()
        MyBase.New("Code", "Type*", "Pourcentage*", "Amount*", "Minimum*", "Maximum*", "Total")
        CheckedBoxVisible = False
    End Sub

    ''' <summary>
    ''' Shows Charges; Nothing empties the grid.
    ''' </summary>
    Public Sub Initialize(ByVal Charges As ProjectCharges)
        mCharges = Charges
        dgvLines.Rows.Clear()
        If Charges Is Nothing OrElse Charges.Keys Is Nothing Then Exit Sub
        For Each Code As String In Charges.Keys
            Dim Charge As ProjectCharge = Charges(Code)
            AddLine("C", Code, Charge.Type.ToString, Charge.Pourcentage, Charge.Amount, Charge.Minimum, Charge.Maximum, Charge.Total)
        Next
    End Sub

    Protected Overrides Sub OnLinesChanged(ByVal Column As String)
        Dim Index As Integer = SelectedIndex
        If mCharges Is Nothing OrElse Index < 0 OrElse Column Is Nothing Then Exit Sub
        Try
            Dim Charge As ProjectCharge = mCharges(CStr(Cell(Index, "Code")))
            Select Case Column
                Case "Type" : Charge.Type = [Enum].Parse(GetType(ProjectCharge.TypeCalculCharges), CStr(Cell(Index, "Type")))
                Case "Pourcentage" : Charge.Pourcentage = ToDouble(Index, Column)
                Case "Amount" : Charge.Amount = ToDouble(Index, Column)
                Case "Minimum" : Charge.Minimum = ToDouble(Index, Column)
                Case "Maximum" : Charge.Maximum = ToDouble(Index, Column)
            End Select
            Cell(Index, "Total") = Charge.Total
            RaiseEvent ChargesUpdated()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
        End Try
    End Sub
End Class
