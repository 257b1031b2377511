''' <summary>
''' The prices and quantities of a line of the estimate in its property dialog. They are worked out
''' on a detached copy of the line (SetPrice), so the line's own rules compute the production and
''' sale prices, the quantities and the totals while the user types; GetPrice writes the prices to
''' the line when the dialog is confirmed. When several lines are edited at once, each price has a
''' check box, and only the prices ticked are written (GetPrice) or searched (GetFiltre).
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class PriceDetail
    Inherits System.Windows.Forms.UserControl

    Friend WithEvents tlpPrices As System.Windows.Forms.TableLayoutPanel

    ''' <summary>The prices the user types, in the order the line computes them.</summary>
    Private Shared ReadOnly Editable As String() = {"Price_Purchase", "Price_RateFG", "Price_Production", "Price_RateBen", "Price_Unit", "Price_CodeVAT", "Price_UnitTTC"}
    ''' <summary>The values the line computes, shown only.</summary>
    Private Shared ReadOnly Computed As String() = {"Price_UnitVAT", "Quantity_Total", "Price_Total", "Price_TotalVAT", "Price_TotalTTC"}

    Private mPrice As EstimatedSpecificationDefinition
    Private mChecks As New Dictionary(Of String, CheckBox)
    Private mValues As New Dictionary(Of String, TextBox)
    Private mReading As Boolean = False

    Public Sub New()
        SuspendLayout()
        tlpPrices = New System.Windows.Forms.TableLayoutPanel With {.Name = "tlpPrices", .Dock = DockStyle.Fill, .ColumnCount = 3, .AutoScroll = True}
        For Each Field As String In Editable
            AddField(Field, False)
        Next
        For Each Field As String In Computed
            AddField(Field, True)
        Next
        Controls.Add(tlpPrices)
        Name = "PriceDetail"
        ResumeLayout(False)
    End Sub

    Private Sub AddField(ByVal Field As String, ByVal IsReadOnly As Boolean)
        Dim Check As New CheckBox With {.Name = "chk" & Field, .AutoSize = True, .Visible = False}
        Dim Value As New TextBox With {.Name = "num" & Field, .Width = 100, .ReadOnly = IsReadOnly, .TextAlign = HorizontalAlignment.Right}
        tlpPrices.Controls.Add(Check, 0, tlpPrices.RowCount)
        tlpPrices.Controls.Add(New Label With {.Name = "lbl" & Field, .Text = Field, .AutoSize = True, .Anchor = AnchorStyles.Left}, 1, tlpPrices.RowCount)
        tlpPrices.Controls.Add(Value, 2, tlpPrices.RowCount)
        tlpPrices.RowCount += 1
        mChecks.Add(Field, Check)
        mValues.Add(Field, Value)
        If Not IsReadOnly Then AddHandler Value.Validated, AddressOf Value_Validated
    End Sub

    ''' <summary>
    ''' Shows the prices of Element, worked out from now on on a copy of it. IsFolder: the line is
    ''' a folder, whose quantities are not its own.
    ''' </summary>
    Public Sub SetPrice(ByVal Element As EstimatedSpecificationDefinition, ByVal Sale As SaleEstimates_Class, ByVal IsFolder As Boolean)
        If mPrice IsNot Nothing Then mPrice.Dispose()
        mPrice = New EstimatedSpecificationDefinition(Sale, Element.Code, Element.GetRow)
        mValues("Quantity_Total").Visible = Not IsFolder
        ReadPrices()
    End Sub

    ''' <summary>
    ''' Writes the prices to Element: all of them, or only those ticked when the check boxes show.
    ''' </summary>
    Public Sub GetPrice(ByVal Element As EstimatedSpecificationDefinition)
        If mPrice Is Nothing Then Exit Sub
        For Each Field As String In Editable
            If mChecks(Field).Visible AndAlso Not mChecks(Field).Checked Then Continue For
            Dim Value As Object = CallByName(mPrice, Field, CallType.Get)
            If Not Value.Equals(CallByName(Element, Field, CallType.Get)) Then CallByName(Element, Field, CallType.Let, Value)
        Next
    End Sub

    ''' <summary>
    ''' Adds to Filtres the prices ticked, to find the lines that hold them.
    ''' </summary>
    Public Sub GetFiltre(ByVal Filtres As FiltersDefinition)
        For Each Field As String In Editable
            If mChecks(Field).Visible AndAlso mChecks(Field).Checked Then Filtres.Add(Field, CallByName(mPrice, Field, CallType.Get))
        Next
    End Sub

    Public Sub SetCheckedBoxShow(ByVal sender As Object)
        For Each Check As CheckBox In mChecks.Values
            Check.Visible = Array.IndexOf(Editable, Check.Name.Substring(3)) >= 0
            Check.Checked = False
        Next
    End Sub

    Public Sub SetCheckedBoxHide(ByVal sender As Object)
        For Each Check As CheckBox In mChecks.Values
            Check.Visible = False
            Check.Checked = False
        Next
    End Sub

    Public Sub UpdatePurchaseEnabled(ByVal Enabled As Boolean)
        mValues("Price_Purchase").Enabled = Enabled
    End Sub
    Public Sub UpdateProductionAndRateFGEnabled(ByVal Enabled As Boolean)
        mValues("Price_Production").Enabled = Enabled
        mValues("Price_RateFG").Enabled = Enabled
    End Sub
    Public Sub UpdateUnitAndRateBenEnabled(ByVal Enabled As Boolean)
        mValues("Price_Unit").Enabled = Enabled
        mValues("Price_RateBen").Enabled = Enabled
    End Sub
    Public Sub UpdateCodeVATEnabled(ByVal Enabled As Boolean)
        mValues("Price_CodeVAT").Enabled = Enabled
    End Sub

    ''' <summary>
    ''' The purchase price summed from the articles and works of the line.
    ''' </summary>
    Public Sub UpdatePurchase(ByVal Value As Double)
        SetPriceValue("Price_Purchase", Value)
    End Sub
    ''' <summary>
    ''' The production price summed from the articles and works of the line.
    ''' </summary>
    Public Sub UpdateProduction(ByVal Value As Double)
        SetPriceValue("Price_Production", Value)
    End Sub

    Public Property Formula() As String
        Get
            If mPrice Is Nothing Then Return ""
            Return mPrice.Formula
        End Get
        Set(ByVal value As String)
            If mPrice Is Nothing Then Exit Property
            mPrice.Formula = value
            ReadPrices()
        End Set
    End Property
    Public Property Quantity_Location() As Double
        Get
            If mPrice Is Nothing Then Return 0
            Return mPrice.Quantity_Location
        End Get
        Set(ByVal value As Double)
            SetPriceValue("Quantity_Location", value)
        End Set
    End Property
    Public Property Quantity_Multiple() As Double
        Get
            If mPrice Is Nothing Then Return 0
            Return mPrice.Quantity_Multiple
        End Get
        Set(ByVal value As Double)
            SetPriceValue("Quantity_Multiple", value)
        End Set
    End Property
    Public Property Unit() As String
        Get
            If mPrice Is Nothing Then Return ""
            Return mPrice.Unit
        End Get
        Set(ByVal value As String)
            SetPriceValue("Unit", value)
        End Set
    End Property
    Public Property Reserved() As Boolean
        Get
            If mPrice Is Nothing Then Return False
            Return mPrice.BuildingContract_Reserved
        End Get
        Set(ByVal value As Boolean)
            SetPriceValue("BuildingContract_Reserved", value)
        End Set
    End Property
    Public Property Weighting() As Double
        Get
            If mPrice Is Nothing Then Return 0
            Return mPrice.BuildingContract_Weighting
        End Get
        Set(ByVal value As Double)
            SetPriceValue("BuildingContract_Weighting", value)
        End Set
    End Property
    Public ReadOnly Property Quantity_Formula() As Double
        Get
            If mPrice Is Nothing Then Return 0
            Return mPrice.Quantity_Formula
        End Get
    End Property
    Public ReadOnly Property Quantity() As Double
        Get
            If mPrice Is Nothing Then Return 0
            Return mPrice.Quantity
        End Get
    End Property
    Public ReadOnly Property Quantity_Total() As Double
        Get
            If mPrice Is Nothing Then Return 0
            Return mPrice.Quantity_Total
        End Get
    End Property

    ''' <summary>
    ''' Sets one value of the copy, which works out the others, and shows them; before SetPrice
    ''' (the Designer's values) there is nothing to set.
    ''' </summary>
    Private Sub SetPriceValue(ByVal Field As String, ByVal Value As Object)
        If mPrice Is Nothing Then Exit Sub
        CallByName(mPrice, Field, CallType.Let, Value)
        ReadPrices()
    End Sub

    Private Sub ReadPrices()
        mReading = True
        For Each Field As String In mValues.Keys
            mValues(Field).Text = CStr(CallByName(mPrice, Field, CallType.Get))
        Next
        mReading = False
    End Sub

    Private Sub Value_Validated(ByVal sender As Object, ByVal e As System.EventArgs)
        If mReading OrElse mPrice Is Nothing Then Exit Sub
        Dim Field As String = CType(sender, TextBox).Name.Substring(3)
        Try
            SetPriceValue(Field, CType(sender, TextBox).Text)
        Catch ex As Exception
            ReadPrices()
        End Try
    End Sub
End Class
