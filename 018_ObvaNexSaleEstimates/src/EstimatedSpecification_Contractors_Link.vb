''' <summary>
''' Holds one contractor's pricing entry for an estimated specification in a Library.Row: reference,
''' title, selection flag, initial price, two discount rates and purchase price. A link is either
''' attached to a parent links collection or standalone, built directly from a SaleEstimates_Class
''' with mParent left as Nothing. Every constructor ends in CheckRow, so each column exists before
''' any property reads it. The price setters keep Price_Purchase equal to Price_Initial × (1 −
''' Rate1×100) × (1 − Rate2×100) by recomputing the dependent column. When attached, the setters
''' also round through the plugin, push changes through mParent.Update before writing the row, and
''' hand the purchase price up when Selected is true.
''' </summary>
<ComClass()> _
Public Class EstimatedSpecification_Contractors_Link
    Implements IDisposable
#Region " Members "
    ''' <summary>
    ''' Fallback values that CheckRow writes into any column the row lacks. String columns start
    ''' empty, Selected starts False and every price or rate starts at zero.
    ''' </summary>
    Const default_Reference As String = ""
    Const default_Title As String = ""
    Const default_Selected As Boolean = False
    Const default_Price_Initial As Double = 0
    Const default_Price_RateDiscount1 As Double = 0
    Const default_Price_RateDiscount2 As Double = 0
    Const default_Price_Purchase As Double = 0
    ''' <summary>
    ''' Backing store for every property. The link keeps the row instance it was given or built, and
    ''' Dispose disposes that same instance.
    ''' </summary>
    Private Row As ObvaNex.Library.Row
    Private mParent As EstimatedSpecification_Contractors_Links
    ''' <summary>
    ''' Set once in each constructor and never cleared, so the rounding helpers keep working after
    ''' Dispose has released mParent.
    ''' </summary>
    Friend ReadOnly mSaleEstimates As SaleEstimates_Class
#End Region
#Region " Constructor-Destructor "
    ''' <summary>
    ''' Wraps an existing row instead of building one, and keeps a reference to it. The row must
    ''' already carry non-empty Code and CodeContractor values. The SaleEstimates root is reached
    ''' four Parent steps above the links collection.
    ''' </summary>
    Public Sub New(ByRef Parent As EstimatedSpecification_Contractors_Links, ByRef Row As ObvaNex.Library.Row)
        If Parent Is Nothing Then Throw New Library.ExceptionTranslated(Library.Translation.Message.NullParameter, "Parent")
        If Row Is Nothing Then Throw New Library.ExceptionTranslated(Library.Translation.Message.NullParameter, "Row")
        If Len(Row("Code")) = 0 Then Throw New Library.ExceptionTranslated(Library.Translation.Message.NullParameter, "Code")
        If Len(Row("CodeContractor")) = 0 Then Throw New Library.ExceptionTranslated(Library.Translation.Message.NullParameter, "CodeContractor")
        mParent = Parent
        mSaleEstimates = mParent.Parent.Parent.Parent
        Me.Row = Row
        CheckRow()
    End Sub
    ''' <summary>
    ''' Standalone form with no parent collection. Setters on a link built this way skip rounding
    ''' and parent updates and only recompute values in the local row.
    ''' </summary>
    Public Sub New(ByRef SaleEstimates As SaleEstimates_Class, ByVal Code As String, ByVal CodeContractor As String)
        If Len(Code) = 0 Then Throw New Library.ExceptionTranslated(Library.Translation.Message.NullParameter, "Code")
        If Len(CodeContractor) = 0 Then Throw New Library.ExceptionTranslated(Library.Translation.Message.NullParameter, "CodeContractor")
        If SaleEstimates Is Nothing Then Throw New Library.ExceptionTranslated(Library.Translation.Message.NullParameter, "SaleEstimates")
        mSaleEstimates = SaleEstimates
        mParent = Nothing
        Me.Row = New ObvaNex.Library.Row
        Me.Row.Add1("Code", Code)
        Me.Row.Add1("CodeContractor", CodeContractor)
        CheckRow()
    End Sub
    ''' <summary>
    ''' Builds a fresh row from the two keys, then copies every other entry of InitialValues. Code
    ''' and CodeContractor are skipped so the arguments always win over duplicates. A Nothing
    ''' InitialValues simply leaves every other column to CheckRow's defaults.
    ''' </summary>
    Public Sub New(ByRef Parent As EstimatedSpecification_Contractors_Links, ByVal Code As String, ByVal CodeContractor As String, ByRef InitialValues As ObvaNex.Library.ValuesDefinition)
        If Parent Is Nothing Then Throw New Library.ExceptionTranslated(Library.Translation.Message.NullParameter, "Parent")
        If Len(Code) = 0 Then Throw New Library.ExceptionTranslated(Library.Translation.Message.NullParameter, "Code")
        If Len(CodeContractor) = 0 Then Throw New Library.ExceptionTranslated(Library.Translation.Message.NullParameter, "CodeContractor")
        mParent = Parent
        mSaleEstimates = Parent.Parent.Parent.Parent
        Me.Row = New ObvaNex.Library.Row
        Me.Row.Add1("Code", Code)
        Me.Row.Add1("CodeContractor", CodeContractor)
        If Not InitialValues Is Nothing Then
            Dim Keys() As String = InitialValues.Keys
            Dim icol As Integer
            For icol = 0 To InitialValues.Count - 1
                If Not Keys(icol) = "Code" And Not Keys(icol) = "CodeContractor" Then
                    ' Each value is looked up by name through IndexOf instead of by icol, so the
                    ' copy depends only on the names in Keys, not on the order of the entries.
                    Row.Add(CStr(Keys(icol)), InitialValues(InitialValues.IndexOf(Keys(icol))).Value)
                End If
            Next
        End If
        CheckRow()
    End Sub
    ''' <summary>
    ''' Same as the ValuesDefinition overload, but reads the initial values from another Row by key.
    ''' </summary>
    Public Sub New(ByRef Parent As EstimatedSpecification_Contractors_Links, ByVal Code As String, ByVal CodeContractor As String, ByRef InitialValues As ObvaNex.Library.Row)
        If Parent Is Nothing Then Throw New Library.ExceptionTranslated(Library.Translation.Message.NullParameter, "Parent")
        If Len(Code) = 0 Then Throw New Library.ExceptionTranslated(Library.Translation.Message.NullParameter, "Code")
        If Len(CodeContractor) = 0 Then Throw New Library.ExceptionTranslated(Library.Translation.Message.NullParameter, "CodeContractor")
        mParent = Parent
        mSaleEstimates = Parent.Parent.Parent.Parent
        Me.Row = New ObvaNex.Library.Row
        Me.Row.Add1("Code", Code)
        Me.Row.Add1("CodeContractor", CodeContractor)
        If Not InitialValues Is Nothing Then
            Dim Keys() As String = InitialValues.Keys
            Dim icol As Integer
            For icol = 0 To InitialValues.Count - 1
                If Not Keys(icol) = "Code" And Not Keys(icol) = "CodeContractor" Then
                    Row.Add(CStr(Keys(icol)), InitialValues.Item(CStr(Keys(icol))))
                End If
            Next
        End If
        CheckRow()
    End Sub
    ''' <summary>
    ''' Disposes and drops the row and releases the parent. Any property read after this fails,
    ''' because Row is Nothing.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Row Is Nothing Then
            Row.Dispose()
            Row = Nothing
        End If
        mParent = Nothing
        GC.SuppressFinalize(Me)
    End Sub
    ''' <summary>
    ''' Adds each missing column with its default and leaves existing values alone, so rows passed
    ''' in or partly filled keep their data. Selected is added with Add4 and read with Item4, and
    ''' the four price columns use Add3 and Item3. A new column must follow the same pairing.
    ''' </summary>
    Private Sub CheckRow()
        If Not Row.ContainsKey("Reference") Then
            Row.Add1("Reference", default_Reference)
        End If
        If Not Row.ContainsKey("Title") Then
            Row.Add1("Title", default_Title)
        End If
        If Not Row.ContainsKey("Selected") Then
            Row.Add4("Selected", default_Selected)
        End If
        If Not Row.ContainsKey("Price_Initial") Then
            Row.Add3("Price_Initial", default_Price_Initial)
        End If
        If Not Row.ContainsKey("Price_RateDiscount1") Then
            Row.Add3("Price_RateDiscount1", default_Price_RateDiscount1)
        End If
        If Not Row.ContainsKey("Price_RateDiscount2") Then
            Row.Add3("Price_RateDiscount2", default_Price_RateDiscount2)
        End If
        If Not Row.ContainsKey("Price_Purchase") Then
            Row.Add3("Price_Purchase", default_Price_Purchase)
        End If
    End Sub
#End Region
#Region " Parent "
    Public ReadOnly Property Parent() As EstimatedSpecification_Contractors_Links
        Get
            Return Me.mParent
        End Get
    End Property
#End Region
#Region " GetRow "
    Public Function GetRow() As Library.Row
        Return Me.Row
    End Function
#End Region
#Region " Code "
    Public ReadOnly Property Code() As String
        Get
            Return CType(Row("Code"), String)
        End Get
    End Property
#End Region
#Region " CodeContractor "
    Public ReadOnly Property CodeContractor() As String
        Get
            Return CType(Row("CodeContractor"), String)
        End Get
    End Property
#End Region
#Region " Reference "
    Public Property Reference() As String
        Get
            Return CStr(Me.Row("Reference"))
        End Get
        Set(ByVal Value As String)
            ' The parent is updated before the local row, keyed by this link's contractor code. A
            ' standalone link only changes its own row.
            If Not Me.mParent Is Nothing Then Me.mParent.Update(CStr(Row("CodeContractor")), "Reference", Value)
            Me.Row("Reference") = Value
        End Set
    End Property
#End Region
#Region " Title "
    Public Property Title() As String
        Get
            Return CStr(Me.Row("Title"))
        End Get
        Set(ByVal Value As String)
            If Not Me.mParent Is Nothing Then Me.mParent.Update(CStr(Row("CodeContractor")), "Title", Value)
            Me.Row("Title") = Value
        End Set
    End Property
#End Region
#Region " Selected "
    Public Property Selected() As Boolean
        Get
            Return Me.Row.Item4("Selected")
        End Get
        Set(ByVal Value As Boolean)
            ' Stores the flag first, then, only when attached and set to True, makes this
            ' contractor the single selected one for the specification.
            If Not Me.mParent Is Nothing Then Me.mParent.Update(CStr(Row("CodeContractor")), "Selected", Value)
            Me.Row("Selected") = Value
            If Not Me.mParent Is Nothing Then
                If Value Then
                    ' Gets every contractor key stored under the owning specification's Code in
                    ' the shared contractors-link data.
                    Dim Keys() As String = Me.mParent.Parent.Parent.sDataContractorsLink.Keys(Me.mParent.Parent.Code)
                    Dim icol As Integer
                    For icol = 0 To Keys.Length - 1
                        ' Clears Selected in the shared data for every other contractor that
                        ' currently has it, leaving this contractor as the only one selected.
                        ' Setting False clears nothing and does not touch the purchase price.
                        If Keys(icol) <> Me.Row("CodeContractor") Then
                            If Me.mParent.Parent.Parent.sDataContractorsLink.Rows(Me.mParent.Parent.Code, Keys(icol), "Selected") Then
                                Me.mParent.Parent.Parent.sDataContractorsLink.Update(Me.mParent.Parent.Code, Keys(icol), "Selected", False)
                            End If
                        End If
                    Next
                    ' Copies this contractor's rounded purchase price to the owning specification
                    ' once the contractor becomes the selected one.
                    Me.mParent.Parent.Price_PurchaseNotUpdateByContractor = GetPrice_Rounded(Price_Purchase)
                End If
            End If
        End Set
    End Property
#End Region
#Region " Price_Initial "
    Public Property Price_Initial() As Double
        Get
            Return Me.Row.Item3("Price_Initial")
        End Get
        Set(ByVal Value As Double)
            ' The ValuesDefinition collects the changed columns, so the parent receives
            ' Price_Initial and the recomputed Price_Purchase in a single Update call.
            Using Values As Library.ValuesDefinition = Me.CreateValuesDefinition()
                If Me.mParent Is Nothing Then
                    Values.Add("Price_Initial", Value)
                    ' Each discount applies as a factor of (1 − rate × 100), one after the other.
                    ' For example, an initial price of 200 with Rate1 0.001 and Rate2 0 gives 200
                    ' × 0.9 × 1 = 180.
                    Value = Value * (1.0# - (Me.Price_RateDiscount1 * 100.0#))
                    Value = Value * (1.0# - (Me.Price_RateDiscount2 * 100.0#))
                    Values.Add("Price_Purchase", Value)
                Else
                    ' Attached links round the input and then round again after each discount
                    ' step, so the stored purchase price is built from rounded intermediate
                    ' values.
                    Value = GetPrice_Rounded(Value)
                    Values.Add("Price_Initial", Value)
                    Value = GetPrice_Rounded(Value * (1.0# - (Me.Price_RateDiscount1 * 100.0#)))
                    Value = GetPrice_Rounded(Value * (1.0# - (Me.Price_RateDiscount2 * 100.0#)))
                    Values.Add("Price_Purchase", Value)
                    Me.mParent.Update(CStr(Row("CodeContractor")), Values)
                End If
                ' Both columns are copied back from Values, so the local row holds exactly what
                ' was sent to the parent, rounded or not.
                Row("Price_Initial") = Values(Values.IndexOf("Price_Initial")).Value
                Row("Price_Purchase") = Values(Values.IndexOf("Price_Purchase")).Value
                If Not Me.mParent Is Nothing AndAlso Me.Selected Then
                    ' At this point Value holds the purchase price after both discounts, not the
                    ' initial price that was passed in.
                    Me.mParent.Parent.Price_PurchaseNotUpdateByContractor = Value
                End If
            End Using
        End Set
    End Property
#End Region
#Region " Price_RateDiscount1 "
    Public Property Price_RateDiscount1() As Double
        Get
            Return Me.Row.Item3("Price_RateDiscount1")
        End Get
        Set(ByVal Value As Double)
            ' Changing Rate1 keeps Price_Initial and Rate2 as they are and recomputes only the
            ' purchase price from them.
            Using Values As Library.ValuesDefinition = Me.CreateValuesDefinition()
                Dim Price_Purchase As Double = Me.Price_Initial
                If Me.mParent Is Nothing Then
                    Values.Add("Price_RateDiscount1", Value)
                    Price_Purchase = Price_Purchase * (1.0# - (Value * 100.0#))
                    Price_Purchase = Price_Purchase * (1.0# - (Me.Price_RateDiscount2 * 100.0#))
                    Values.Add("Price_Purchase", Price_Purchase)
                Else
                    ' The rate is rounded with the rate rounder before it is used, so the purchase
                    ' price is derived from the stored, rounded rate.
                    Value = GetRate_Rounded(Value)
                    Values.Add("Price_RateDiscount1", Value)
                    Price_Purchase = GetPrice_Rounded(Price_Purchase * (1.0# - (Value * 100.0#)))
                    Price_Purchase = GetPrice_Rounded(Price_Purchase * (1.0# - (Me.Price_RateDiscount2 * 100.0#)))
                    Values.Add("Price_Purchase", Price_Purchase)
                    Me.mParent.Update(CStr(Row("CodeContractor")), Values)
                End If
                Row("Price_RateDiscount1") = Values(Values.IndexOf("Price_RateDiscount1")).Value
                Row("Price_Purchase") = Values(Values.IndexOf("Price_Purchase")).Value
                If Not Me.mParent Is Nothing AndAlso Me.Selected Then
                    Me.mParent.Parent.Price_PurchaseNotUpdateByContractor = Price_Purchase
                End If
            End Using
        End Set
    End Property
#End Region
#Region " Price_RateDiscount2 "
    Public Property Price_RateDiscount2() As Double
        Get
            Return Me.Row.Item3("Price_RateDiscount2")
        End Get
        Set(ByVal Value As Double)
            ' Mirrors the Rate1 setter: Price_Initial and Rate1 stay fixed and only Price_Purchase
            ' is recomputed.
            Using Values As Library.ValuesDefinition = Me.CreateValuesDefinition()
                Dim Price_Purchase As Double = Me.Price_Initial
                If Me.mParent Is Nothing Then
                    Values.Add("Price_RateDiscount2", Value)
                    Price_Purchase = Price_Purchase * (1.0# - (Me.Price_RateDiscount1 * 100.0#))
                    Price_Purchase = Price_Purchase * (1.0# - (Value * 100.0#))
                    Values.Add("Price_Purchase", Price_Purchase)
                Else
                    Value = GetRate_Rounded(Value)
                    Values.Add("Price_RateDiscount2", Value)
                    Price_Purchase = GetPrice_Rounded(Price_Purchase * (1.0# - (Me.Price_RateDiscount1 * 100.0#)))
                    Price_Purchase = GetPrice_Rounded(Price_Purchase * (1.0# - (Value * 100.0#)))
                    Values.Add("Price_Purchase", Price_Purchase)
                    Me.mParent.Update(CStr(Row("CodeContractor")), Values)
                End If
                Row("Price_RateDiscount2") = Values(Values.IndexOf("Price_RateDiscount2")).Value
                Row("Price_Purchase") = Values(Values.IndexOf("Price_Purchase")).Value
                If Not Me.mParent Is Nothing AndAlso Me.Selected Then
                    Me.mParent.Parent.Price_PurchaseNotUpdateByContractor = Price_Purchase
                End If
            End Using
        End Set
    End Property
#End Region
#Region " Price_Purchase "
    Public Property Price_Purchase() As Double
        Get
            Return Me.Row.Item3("Price_Purchase")
        End Get
        Set(ByVal Value As Double)
            ' Setting the purchase price adjusts a different column depending on the current
            ' initial price. Zero with zero stores only the purchase price. A zero initial price
            ' is derived back from the purchase price. Otherwise Rate2 is solved, and Rate1 is
            ' never changed.
            Using Values As Library.ValuesDefinition = Me.CreateValuesDefinition()
                Dim Price_Initial As Double = Me.Price_Initial
                If Me.mParent Is Nothing Then
                    If Price_Initial = 0.0# And Value = 0.0# Then
                        Values.Add("Price_Purchase", Value)
                    ElseIf Price_Initial = 0.0# Then
                        Values.Add("Price_Purchase", Value)
                        ' Works backwards by dividing out Rate2 and then Rate1. For example, a
                        ' purchase price of 180 with Rate1 0.001 and Rate2 0 gives 180 / 1 / 0.9 =
                        ' 200 as the initial price.
                        Price_Initial = Value
                        Price_Initial = Price_Initial / (1.0# - (Me.Price_RateDiscount2 * 100.0#))
                        Price_Initial = Price_Initial / (1.0# - (Me.Price_RateDiscount1 * 100.0#))
                        Values.Add("Price_Initial", Price_Initial)
                    Else
                        Values.Add("Price_Purchase", Value)
                        ' Applies Rate1 to the initial price, then solves for the Rate2 that
                        ' reaches Value. For example, initial 200 with Rate1 0.001 gives 180; a
                        ' purchase price of 162 gives (1 − 162/180) / 100 = 0.001.
                        Price_Initial = Price_Initial * (1.0# - (Me.Price_RateDiscount1 * 100.0#))
                        Values.Add("Price_RateDiscount2", (1.0# - (Value / Price_Initial)) / 100.0#)
                    End If
                Else
                    ' The purchase price is rounded first, and the zero tests below use the
                    ' rounded value.
                    Value = GetPrice_Rounded(Value)
                    If Price_Initial = 0.0# And Value = 0.0# Then
                        Values.Add("Price_Purchase", Value)
                    ElseIf Price_Initial = 0.0# Then
                        Values.Add("Price_Purchase", Value)
                        Price_Initial = Value
                        Price_Initial = GetPrice_Rounded(Price_Initial / (1.0# - (Me.Price_RateDiscount2 * 100.0#)))
                        Price_Initial = GetPrice_Rounded(Price_Initial / (1.0# - (Me.Price_RateDiscount1 * 100.0#)))
                        Values.Add("Price_Initial", Price_Initial)
                    Else
                        Values.Add("Price_Purchase", Value)
                        Price_Initial = GetPrice_Rounded(Price_Initial * (1.0# - (Me.Price_RateDiscount1 * 100.0#)))
                        Values.Add("Price_RateDiscount2", GetRate_Rounded((1.0# - (Value / Price_Initial)) / 100.0#))
                    End If
                    ' Only the columns actually added to Values are sent. That is Price_Purchase
                    ' and at most one of Price_Initial or Price_RateDiscount2.
                    Me.mParent.Update(CStr(Row("CodeContractor")), Values)
                End If
                ' IndexOf returning -1 means that branch left the column unchanged, so the local
                ' row keeps its current value.
                If Values.IndexOf("Price_Initial") >= 0 Then
                    Row("Price_Initial") = Values(Values.IndexOf("Price_Initial")).Value
                End If
                If Values.IndexOf("Price_RateDiscount2") >= 0 Then
                    Row("Price_RateDiscount2") = Values(Values.IndexOf("Price_RateDiscount2")).Value
                End If
                Row("Price_Purchase") = Values(Values.IndexOf("Price_Purchase")).Value
                If Not Me.mParent Is Nothing AndAlso Me.Selected Then
                    ' Value is the rounded purchase price here, the same figure that was sent to
                    ' the parent.
                    Me.mParent.Parent.Price_PurchaseNotUpdateByContractor = Value
                End If
            End Using
        End Set
    End Property
#End Region
#Region " GetRounded "
    ''' <summary>
    ''' Prices and rates use separate rounders taken from the SaleEstimates plugin. Only the
    ''' attached paths of the setters call them.
    ''' </summary>
    Private Function GetPrice_Rounded(ByVal Value As Double) As Double
        Return mSaleEstimates.Plugin.ArroundPrice.GetRounded(Value)
    End Function
    Private Function GetRate_Rounded(ByVal Value As Double) As Double
        Return mSaleEstimates.Plugin.ArroundRate.GetRounded(Value)
    End Function
#End Region
#Region " CreateValuesDefinition "
    ''' <summary>
    ''' For an attached link, Values is built on the parent's table columns, matching what
    ''' mParent.Update receives. A standalone link gets an empty definition that is only read back
    ''' locally.
    ''' </summary>
    Private Function CreateValuesDefinition() As Library.ValuesDefinition
        If mParent Is Nothing Then
            Return New Library.ValuesDefinition()
        End If
        Dim Columns As Library.Columns = CType(mParent.sData, Library.ITable).Columns
        Return New Library.ValuesDefinition(Columns)
    End Function
#End Region
End Class
