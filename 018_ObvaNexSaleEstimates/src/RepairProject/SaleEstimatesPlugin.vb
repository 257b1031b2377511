' Computes and stores quantities and prices for a repair project's estimate, working on the
' library's data tables through ValuesDefinition batches written back row by row. RPQuantities
' holds one RPItemQ per quantitative code and runs every item's formula; variables that a formula
' resolves are recorded in the shared References map, and the items they name are recalculated
' until no new references appear. RPWork derives a work's quantities, its purchase, production and
' unit prices, its VAT totals per VAT code in an RPPrice, and a unique building-contract end code.
' RPWorkA derives an article's quantity from the work rows that use it and prices that quantity.
Imports ObvaNex.Library
Imports GeneralsMat.SaleEstimates

Namespace RepairProject

#Region "RPItemQ"
    Partial Class RPItemQ
        Implements IDisposable

        Public ReadOnly Parent As RPQuantities
        Public ReadOnly Code As String
        Public ReadOnly Calculate As Boolean
        Public ReadOnly Formula As String

        Public Calulated As Boolean
        Private WithEvents mFormula As Formula

        Private lstVariableUsed As New Dictionary(Of String, Double)
        Private mKeys As String()

        ''' <summary>
        ''' Reads the row's Calculate flag and Formula once, so later edits to those columns are not
        ''' seen by this instance.
        ''' </summary>
        Public Sub New(ByRef Parent As RPQuantities, ByVal Code As String)
            Me.Parent = Parent
            Me.Quantitative = Parent.Quantities
            Me.Code = Code
            Calculate = Quantitative.sData(Code, "Calculate")
            Formula = Quantitative.sData(Code, "Formula")

            ' An item that needs no calculation starts out marked as calculated, so only
            ' calculable items start false.
            Calulated = Not Calculate
        End Sub

        Public Overridable Sub Dispose() Implements IDisposable.Dispose
            Me.mFormula = Nothing

            If Me.lstVariableUsed IsNot Nothing Then
                Me.lstVariableUsed.Clear()
                Me.lstVariableUsed = Nothing
            End If

            Me.mKeys = Nothing

            GC.SuppressFinalize(Me)
        End Sub

#Region "Calcul"
        ''' <summary>
        ''' Evaluates the stored formula, resolving variables through mFormula_GetValueOfVariable,
        ''' then writes Quantity, Formula2 and, when needed, a replacement Unit to this item's row
        ''' in one update.
        ''' </summary>
        Public Sub Calcul()
            If Not Me.Calculate Then Exit Sub

            Dim ValueDefinition As ValuesDefinition = Nothing

            Try
                ' The ValuesDefinition collects every column to change, so the row is written by a
                ' single Updates call.
                ValueDefinition = New ValuesDefinition(Me.Quantitative.sData.Columns)

                Dim UnitCode As String = Quantitative.sData(Code, "Unit")
                Dim Code_UnitCode As String = Parent.Quantities.Parent.Dimensions.GetCodeOfUnit(UnitCode)
                ' When Dimensions does not know the row's unit, the default unit is used and
                ' written back to the row.
                If Code_UnitCode.Length = 0 Then
                    UnitCode = GeneralsMat.Translator.GetDefaultUnit()
                    ValueDefinition.Add("Unit", UnitCode)
                End If

                ' mKeys must be set before Calcul on the formula runs, because the variable
                ' handler searches it.
                Me.mKeys = Me.Quantitative.Keys()
                Me.mFormula = New Formula(Me.Formula)
                Me.mFormula.Calcul()

                ' Formula2 is the formula text with each recorded variable token replaced by its
                ' numeric value, kept beside the result for display.
                Dim Formula2 As String = Me.mFormula.Text
                For Each Key As String In Me.lstVariableUsed.Keys
                    Formula2 = Formula2.Replace(Key, Me.lstVariableUsed(Key))
                Next
                ValueDefinition.Add("Formula2", Formula2)

                ValueDefinition.Add("Quantity", Me.mFormula.Value)
                Me.Quantitative.sData.Updates(New String() {Me.Code}, ValueDefinition)

            Finally
                ' There is no Catch, so a failing formula propagates to the caller after the value
                ' set is disposed, and Calulated keeps its old value.
                If ValueDefinition IsNot Nothing Then ValueDefinition.Dispose()
            End Try

            Me.Calulated = True
        End Sub

        ''' <summary>
        ''' Rounds a price with the plugin's price rounding settings; the next two helpers do the
        ''' same for quantities in a given unit and for rates.
        ''' </summary>
        Function GetArroundPrice(ByVal Value As Double) As Double
            Return Me.Quantitative.Parent.Plugin.ArroundPrice.GetFormated(Value)
        End Function

        Function GetArroundQuantity(ByVal Value As Double, ByVal Unit As String) As Double
            Return Me.Quantitative.Parent.Plugin.ArroundQuantity.GetFormated(Value, Unit)
        End Function

        Function GetArroundRate(ByVal Value As Double) As Double
            Return Me.Quantitative.Parent.Plugin.ArroundRate.GetFormated(Value)
        End Function

        ''' <summary>
        ''' Called by Formula for each variable token; sets Value to the Quantity of the matching
        ''' quantitative row and IsNotVar to False when a row is found.
        ''' </summary>
        Private Sub mFormula_GetValueOfVariable(ByRef Variable As String, ByRef Value As Double, ByRef IsNotVar As Boolean) Handles mFormula.GetValueOfVariable
            If Quantitative Is Nothing Then Exit Sub

            Me.lstVariableUsed.Clear()

            Dim VarName As String = Variable
            ' A token written as [name] has its first and last characters removed before lookup.
            If VarName.StartsWith("[") Then VarName = VarName.Substring(1, VarName.Length - 2)
            ' For a nested code the search starts at the parent: it tries the key parent code plus
            ' delimiter plus name, then the same with each further parent, so the nearest
            ' enclosing definition wins.
            If Generals.GetLevelCode(Me.Code, Quantitative.CodeDelimitation) > 0 Then
                Dim Idx As Integer = -1
                Idx = Array.IndexOf(Me.mKeys, GetParentCode(Me.Code, Quantitative.CodeDelimitation))
                ' When an ancestor whose level is not positive still has no such child, control
                ' jumps to the plain top-level lookup below.
                While Array.IndexOf(Me.mKeys, Me.mKeys(Idx) + Quantitative.CodeDelimitation + VarName) < 0
                    If GetLevelCode(Me.mKeys(Idx), Quantitative.CodeDelimitation) <= 0 Then GoTo Calcul1
                    Idx = Array.IndexOf(Me.mKeys, GetParentCode(Me.mKeys(Idx), Quantitative.CodeDelimitation))
                End While
                Value = GetDouble(Quantitative.sData(Me.mKeys(Idx) + Quantitative.CodeDelimitation + VarName, "Quantity"))

            Else
Calcul1:
                ' An unknown name leaves Value and IsNotVar as Formula passed them, so the token
                ' is not treated as a resolved variable and no reference is recorded.
                If Array.IndexOf(Me.mKeys, VarName) < 0 Then Exit Sub
                Value = GetDouble(Quantitative.sData(VarName, "Quantity"))
            End If
            ' Keyed by the raw token, brackets included, so Calcul can replace that exact text in
            ' the formula.
            Me.lstVariableUsed.Add(Variable, Value)

            Dim lst As List(Of String)
            ' References maps each resolved token to the codes whose formulas used it; a code is
            ' added once per token.
            If Me.Parent.References.ContainsKey(Variable) Then
                lst = Me.Parent.References(Variable)
                If Not lst.Contains(Me.Code) Then
                    lst.Add(Me.Code)
                End If
            Else
                lst = New List(Of String)
                lst.Add(Me.Code)
                Me.Parent.References.Add(Variable, lst)
            End If

            ' Tells Formula the token was resolved to Value.
            IsNotVar = False
        End Sub
#End Region

    End Class
#End Region

#Region "RepairProject"

#Region "Prices"
    ''' <summary>
    ''' Totals of one work for one VAT code: net, VAT and gross amounts, kept separately for the
    ''' normal and the building-contract reserved case; RPWork.Calcul zeroes one set depending on
    ''' the row's reserved flag.
    ''' </summary>
    Class RPPrice
        Public Price_Total As Double = 0
        Public Price_TotalVAT As Double = 0
        Public Price_TotalTTC As Double = 0
        Public Price_Total_Reserved As Double = 0
        Public Price_TotalVAT_Reserved As Double = 0
        Public Price_TotalTTC_Reserved As Double = 0

    End Class
#End Region

#Region "Quantities"

    Partial Class RPQuantities
        Implements IDisposable

        ''' <summary>
        ''' One RPItemQ per quantitative code, keyed by that code.
        ''' </summary>
        Public ReadOnly Quantity As New Dictionary(Of String, RPItemQ)
        ''' <summary>
        ''' Filled by RPItemQ while formulas resolve variables, and drained by Calcul.
        ''' </summary>
        Public References As New Dictionary(Of String, List(Of String))

        ''' <summary>
        ''' Builds an item for every key; a Nothing or empty key array gives an empty collection,
        ''' and a repeated key would make Dictionary.Add throw.
        ''' </summary>
        Public Sub New(ByRef Quantities As QuantitativeDefinition)
            Me.Quantities = Quantities

            Dim Keys As String() = Quantities.Keys
            If Keys IsNot Nothing AndAlso Keys.Length > 0 Then
                For X As Integer = 0 To Keys.Length - 1
                    Me.Quantity.Add(Keys(X), New RPItemQ(Me, Keys(X)))
                Next
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Me.Quantity.Clear()

            If Me.References IsNot Nothing Then
                Me.References.Clear()
                Me.References = Nothing
            End If

            GC.SuppressFinalize(Me)
        End Sub

#Region "Calcul"
        ''' <summary>
        ''' Runs every item once, then repeatedly recalculates the items named by the tokens
        ''' recorded in References during the previous pass.
        ''' </summary>
        Public Sub Calcul()
            For Each Quantity As RPItemQ In Me.Quantity.Values
                Quantity.Calcul()
            Next

            ' Each pass may record new tokens, so the loop stops only on a pass that records none.
            Do While Me.References.Count > 0
                Dim Codes As New List(Of String)
                Codes.AddRange(Me.References.Keys)
                ' Cleared before recalculating so only tokens resolved in this pass drive the next
                ' one.
                Me.References.Clear()
                For Each Code As String In Codes
                    ' Strips the first and last characters of the token, which expects the [code]
                    ' form, to get the item code; a name that is not a key throws
                    ' KeyNotFoundException.
                    Me.Quantity(Code.Substring(1, Code.Length - 2)).Calcul()
                Next
            Loop
        End Sub
#End Region

    End Class
#End Region

#Region "Works"
    '================================
    Class RPWork
        Inherits RPItem

        ''' <summary>
        ''' The row's Price_CodeVAT, converted with CInt; it is the only key this work adds to
        ''' Prices.
        ''' </summary>
        Public ReadOnly CodeVAT As Integer = 0

        '-----
        Protected Lock As New Object

        ''' <summary>
        ''' Seeds the RPPrice for this work's VAT code from the totals already stored in the row, so
        ''' they are available before Calcul runs.
        ''' </summary>
        Public Sub New(ByRef Estimate As EstimatedSpecificationsDefinition, ByRef BuildContract As BuildingContractDefinition, ByVal Code As String)
            MyBase.New(Estimate, Code)

            '-----
            Me.BuildContract = BuildContract
            Me.Dimensions = Estimate.Parent.Dimensions
            '-----
            Me.CodeVAT = CInt(Estimate.sData(Code, "Price_CodeVAT"))
            '-----

            '----
            Me.Prices.Add(Me.CodeVAT, New RPPrice With {
                    .Price_Total = Estimate.sData(Code, "Price_Total"),
                    .Price_TotalVAT = Estimate.sData(Code, "Price_TotalVAT"),
                    .Price_TotalTTC = Estimate.sData(Code, "Price_TotalTTC"),
                    .Price_Total_Reserved = Estimate.sData(Code, "BuildingContract_Price_Total_Reserved"),
                    .Price_TotalVAT_Reserved = Estimate.sData(Code, "BuildingContract_Price_TotalVAT_Reserved"),
                    .Price_TotalTTC_Reserved = Estimate.sData(Code, "BuildingContract_Price_TotalTTC_Reserved")
                })
        End Sub

        Public Overrides Sub Dispose()
            Me.Lock = Nothing

            MyBase.Dispose()
        End Sub

#Region "Calcul"
        ''' <summary>
        ''' Recomputes the work row: location, formula and total quantities, then prices from
        ''' components, contractors or stored values, then VAT totals, then the row update and, if
        ''' missing, a building-contract end code.
        ''' </summary>
        Public Overrides Sub Calcul()
            Dim ValueDefinition As ValuesDefinition = Nothing
            Try
                ValueDefinition = New ValuesDefinition(Me.Estimate.sData.Columns)

                '-----
                Dim UnitCode As String = Me.Estimate.sData(Me.Code, "Unit")
                Dim Code_UnitCode As String = Me.Dimensions.GetCodeOfUnit(UnitCode)
                ' An unknown unit is replaced by the default one, which then serves as the target
                ' unit for every quantity below.
                If Code_UnitCode.Length = 0 Then
                    UnitCode = GeneralsMat.Translator.GetDefaultUnit()
                    ValueDefinition.Add("Unit", UnitCode)
                End If

                '========Quantitative====
                Dim Quantity_Location As Double = 0
                ' Linked quantitative rows replace the stored location quantity: each link's
                ' Quantity_Total is converted from its quantitative row's unit into this work's
                ' unit and summed, and only the sum is rounded.
                Dim KeyQuantitative() As KeyDefinition2 = Me.Estimate.sDataQuantitativeLink.Keys(Me.Code)
                If KeyQuantitative IsNot Nothing AndAlso KeyQuantitative.Length > 0 Then
                    Dim Quantities As QuantitativeDefinition = Me.Estimate.Parent.Quantitative
                    Dim Unit As String
                    For Index As Integer = 0 To KeyQuantitative.Length - 1
                        Unit = Quantities.sData(KeyQuantitative(Index).Code, "Unit")
                        Quantity_Location += Me.Dimensions.ConvertQuantity2(Unit, UnitCode, Me.Estimate.sDataQuantitativeLink(Me.Code, KeyQuantitative(Index).Code, KeyQuantitative(Index).Code2, "Quantity_Total"))
                    Next
                    Quantity_Location = Me.GetArroundQuantity(Quantity_Location, UnitCode)
                Else
                    ' With no links the stored Quantity_Location is kept, only re-rounded in the
                    ' current unit.
                    Quantity_Location = Me.GetArroundQuantity(Me.Estimate.sData(Me.Code, "Quantity_Location"), UnitCode)
                End If
                ValueDefinition.Add("Quantity_Location", Quantity_Location)

                Dim Quantity_Formula As Double = 0
                ' Any exception while evaluating the work's own formula counts as a quantity of 0
                ' rather than stopping the calculation.
                Try
                    Dim T As New Formula(Me.Estimate.sData(Me.Code, "Formula"))
                    T.Calcul()
                    Quantity_Formula = Me.GetArroundQuantity(T.Value, UnitCode)
                Catch ex As Exception
                    Quantity_Formula = 0
                End Try
                ValueDefinition.Add("Quantity_Formula", Quantity_Formula)

                Dim Quantity As Double = Quantity_Location + Quantity_Formula
                ValueDefinition.Add("Quantity", Quantity)

                '========Quantity_Total=======
                Dim Quantity_Multiple As Double = Me.Estimate.sData(Me.Code, "Quantity_Multiple")
                ' The summed quantity is adjusted by Generals.GetMultiple with the row's
                ' Quantity_Multiple, then rounded in the work's unit.
                Dim Quantity_Total As Double = Me.GetArroundQuantity(Generals.GetMultiple(Quantity, Quantity_Multiple), UnitCode)
                ValueDefinition.Add("Quantity_Total", Quantity_Total)

                '=========Articles and Contractors
                Dim Keys_Contractors() As String = Me.Estimate.sDataContractorsLink.Keys(Me.Code)
                Dim Keys_Articles() As String = Me.Estimate.sDataArticlesLink.Keys(Me.Code)
                Dim Keys_Works() As String = Me.Estimate.sDataWorksLink.Keys(Me.Code)

                Dim Price_Purchase As Double
                Dim Price_Production As Double
                Dim Price_RateFG As Double
                Dim Price_RateBen As Double
                Dim Price_UnitBen As Double
                ' Articles or sub-works make the work a composite and remove its contractor links.
                ' Each component adds price times link quantity to Price_Purchase and that amount
                ' plus its overhead rate to Price_Production; e.g. price 10, quantity 3, rate 20
                ' gives 30 and 36, and the stored overhead rate becomes (36-30)/30*100 = 20.
                If (Keys_Articles IsNot Nothing AndAlso Keys_Articles.Length > 0) OrElse (Keys_Works IsNot Nothing AndAlso Keys_Works.Length > 0) Then
                    ' Contractor links are deleted because a composite work takes its price only
                    ' from its components.
                    If Keys_Contractors IsNot Nothing AndAlso Keys_Contractors.Length() > 0 Then Me.Estimate.sDataContractorsLink.Remove(New String() {Me.Code})
                    '-----
                    Price_Purchase = 0
                    Price_Production = 0
                    With Me.Estimate.Parent.Articles.sData
                        Dim Price_One As Double
                        Dim RateFG As Double
                        Dim Quantity_One As Double
                        If Keys_Articles IsNot Nothing Then
                            For Index As Integer = 0 To Keys_Articles.Length - 1
                                Price_One = Me.GetArroundPrice(.Rows(Keys_Articles(Index), "Price_Purchase"))
                                RateFG = Me.GetArroundRate(Me.Estimate.sDataArticlesLink(Me.Code, Keys_Articles(Index), "Price_RateFG"))
                                Quantity_One = Me.GetArroundRate(Me.Estimate.sDataArticlesLink(Me.Code, Keys_Articles(Index), "Quantity"))
                                Price_One *= Quantity_One
                                Price_Purchase += Price_One
                                Price_Production += Me.GetArroundPrice(Price_One * (1 + RateFG / 100))
                            Next
                        End If
                        ' Sub-works are priced from their own row's Price_Purchase in the estimate
                        ' table, read as last stored by their own Calcul.
                        If Keys_Works IsNot Nothing Then
                            For Index As Integer = 0 To Keys_Works.Length - 1
                                Price_One = Me.GetArroundPrice(Me.Estimate.sData(Keys_Works(Index), "Price_Purchase"))
                                RateFG = Me.GetArroundRate(Me.Estimate.sDataWorksLink(Me.Code, Keys_Works(Index), "Price_RateFG"))
                                Quantity_One = Me.GetArroundRate(Me.Estimate.sDataWorksLink(Me.Code, Keys_Works(Index), "Quantity"))
                                Price_One *= Quantity_One
                                Price_Purchase += Price_One
                                Price_Production += Me.GetArroundPrice(Price_One * (1 + RateFG / 100))
                            Next

                        End If
                    End With
                    '-----
                    Price_RateFG = Me.GetArroundRate(((Price_Production - Price_Purchase) / Price_Purchase) * 100)
                    ' The benefit rate comes from the row in every branch; e.g. production 36 with
                    ' a rate of 10 gives a unit price of 39.6 after rounding.
                    Price_RateBen = Me.GetArroundRate(Me.Estimate.sData(Me.Code, "Price_RateBen"))
                    Price_UnitBen = Me.GetArroundPrice(Price_Production * (1 + Price_RateBen / 100))
                    '-----
                    ValueDefinition.Add("Price_Purchase", Price_Purchase)
                    ValueDefinition.Add("Price_RateFG", Price_RateFG)
                ElseIf Keys_Contractors IsNot Nothing AndAlso Keys_Contractors.Length() > 0 Then
                    ' Only the first selected contractor supplies the purchase price; any later
                    ' selected one is unselected, so at most one stays selected after this loop.
                    Dim Selected As Boolean = False
                    For Index As Integer = 0 To Keys_Contractors.Length() - 1
                        If CBool(Me.Estimate.sDataContractorsLink(Me.Code, Keys_Contractors(Index), "Selected")) Then
                            If Not Selected Then
                                Selected = True
                                Price_Purchase = Me.Estimate.sDataContractorsLink(Me.Code, Keys_Contractors(Index), "Price_Purchase")
                            Else
                                Me.Estimate.sDataContractorsLink.Update(Me.Code, Keys_Contractors(Index), "Selected", False)
                            End If
                        End If
                    Next
                    ' Price_Purchase is written only when it came from a contractor; otherwise the
                    ' row's own value is kept and only re-rounded here.
                    If Selected Then
                        ValueDefinition.Add("Price_Purchase", Price_Purchase)
                    Else
                        Price_Purchase = Me.GetArroundPrice(Me.Estimate.sData(Me.Code, "Price_Purchase"))
                    End If
                    Price_RateFG = Me.Estimate.sData(Me.Code, "Price_RateFG")
                    Price_Production = Me.GetArroundPrice(Price_Purchase * (1 + Price_RateFG / 100))
                    Price_RateBen = Me.Estimate.sData(Me.Code, "Price_RateBen")
                    Price_UnitBen = Me.GetArroundPrice(Price_Production * (1 + Price_RateBen / 100))
                Else
                    ' A work with neither components nor contractors keeps its stored purchase,
                    ' overhead and benefit inputs and only recomputes the derived prices.
                    Price_Purchase = Me.Estimate.sData(Me.Code, "Price_Purchase")
                    Price_RateFG = Me.Estimate.sData(Me.Code, "Price_RateFG")
                    Price_Production = Me.GetArroundPrice(Price_Purchase * (1 + Price_RateFG / 100))
                    Price_RateBen = Me.Estimate.sData(Me.Code, "Price_RateBen")
                    Price_UnitBen = Me.GetArroundPrice(Price_Production * (1 + Price_RateBen / 100))
                End If

                '-----------
                If Me.Estimate.sData(Me.Code, "BuildingContract_Reserved") Then
                    ' A reserved work moves its amount to the reserved totals and zeroes the
                    ' normal ones; e.g. unit price 39.6, quantity 5 and weighting 0 give 198, and
                    ' a 20 percent VAT rate adds 39.6 for 237.6.
                    Me.Prices(Me.CodeVAT).Price_Total = 0
                    Me.Prices(Me.CodeVAT).Price_TotalVAT = 0
                    Me.Prices(Me.CodeVAT).Price_TotalTTC = 0
                    Me.Prices(Me.CodeVAT).Price_Total_Reserved = Me.GetArroundPrice(Price_UnitBen * Quantity_Total * (1 + Me.Estimate.sData(Me.Code, "BuildingContract_Weighting") / 100))
                    Me.Prices(Me.CodeVAT).Price_TotalVAT_Reserved = Me.GetArroundPrice(Me.Prices(Me.CodeVAT).Price_Total_Reserved * Me.Estimate.Parent.VATs.GetRate(Me.CodeVAT) / 100)
                    Me.Prices(Me.CodeVAT).Price_TotalTTC_Reserved = Me.Prices(Me.CodeVAT).Price_Total_Reserved + Me.Prices(Me.CodeVAT).Price_TotalVAT_Reserved
                Else
                    ' An unreserved work has the normal totals computed without weighting and the
                    ' reserved ones zeroed, so only one set is ever non-zero.
                    Me.Prices(Me.CodeVAT).Price_Total = Me.GetArroundPrice(Price_UnitBen * Quantity_Total)
                    Me.Prices(Me.CodeVAT).Price_TotalVAT = Me.GetArroundPrice(Me.Prices(Me.CodeVAT).Price_Total * Me.Estimate.Parent.VATs.GetRate(Me.CodeVAT) / 100)
                    Me.Prices(Me.CodeVAT).Price_TotalTTC = Me.Prices(Me.CodeVAT).Price_Total + Me.Prices(Me.CodeVAT).Price_TotalVAT
                    Me.Prices(Me.CodeVAT).Price_Total_Reserved = 0
                    Me.Prices(Me.CodeVAT).Price_TotalVAT_Reserved = 0
                    Me.Prices(Me.CodeVAT).Price_TotalTTC_Reserved = 0
                End If

                ValueDefinition.Add("Price_Production", Price_Production)

                ValueDefinition.Add("Price_Unit", Price_UnitBen)

                ' Unit VAT is rounded on its own, and the gross unit price reads that rounded
                ' value back from the value set before adding it.
                ValueDefinition.Add("Price_UnitVAT", Me.GetArroundPrice(Price_UnitBen * Me.Estimate.Parent.VATs.GetRate(Me.CodeVAT) / 100))
                ValueDefinition.Add("Price_UnitTTC", Price_UnitBen + ValueDefinition.Item(ValueDefinition.IndexOf("Price_UnitVAT")).Value3)

                ValueDefinition.Add("Price_Total", Me.Prices(Me.CodeVAT).Price_Total)
                ValueDefinition.Add("Price_TotalVAT", Me.Prices(Me.CodeVAT).Price_TotalVAT)
                ValueDefinition.Add("Price_TotalTTC", Me.Prices(Me.CodeVAT).Price_TotalTTC)

                '-----
                ValueDefinition.Add("BuildingContract_Price_Total", Me.Prices(Me.CodeVAT).Price_Total)
                ValueDefinition.Add("BuildingContract_Price_TotalVAT_Reserved", Me.Prices(Me.CodeVAT).Price_TotalVAT)
                ValueDefinition.Add("BuildingContract_Price_TotalTTC_Reserved", Me.Prices(Me.CodeVAT).Price_TotalTTC)
                ' These values come from the RPPrice just computed, so the row and Prices agree
                ' after the update.
                ValueDefinition.Add("BuildingContract_Price_Total_Reserved", Me.Prices(Me.CodeVAT).Price_Total_Reserved)
                ValueDefinition.Add("BuildingContract_Price_TotalVAT_Reserved", Me.Prices(Me.CodeVAT).Price_TotalVAT_Reserved)
                ValueDefinition.Add("BuildingContract_Price_TotalTTC_Reserved", Me.Prices(Me.CodeVAT).Price_TotalTTC_Reserved)

                '=========
                Try
                    ' A failed row update is reported through SendError and the calculation goes
                    ' on to the end-code step.
                    Me.Estimate.sData.Updates(New String() {Me.Code}, ValueDefinition)

                Catch ex As Exception
                    Me.Estimate.Parent.SendError(ex)
                End Try
                '-----
                Dim BuildingContract_CodeEnd As String = Me.Estimate.sData(Me.Code, "BuildingContract_CodeEnd")
                ' An end code is generated only when the row has none, so an existing one is never
                ' changed.
                Dim BuildingContract_CodeAffected As String = Me.Estimate.sData(Me.Code, "BuildingContract_CodeAffected")
                If BuildingContract_CodeEnd Is Nothing OrElse BuildingContract_CodeEnd.Length = 0 Then
                    Dim CodeEnd As String = ""

                    ' With an affected code the candidate starts with that code and the delimiter,
                    ' and the later Substring calls strip exactly that prefix before comparing or
                    ' storing.
                    If BuildingContract_CodeAffected IsNot Nothing AndAlso BuildingContract_CodeAffected.Length > 0 Then
                        CodeEnd = BuildingContract_CodeAffected & Me.BuildContract.CodeDelimitation
                    End If
                    ' The formatted code built from the contract's data is appended to form the
                    ' first candidate.
                    CodeEnd += Generals.MakeFormatCode(BuildingContract_CodeEnd, Me.BuildContract.sData)

                    ' The per-instance lock keeps the search for a free code and the write of that
                    ' code together for calls on this instance.
                    SyncLock Me.Lock
                        Dim FiltersDefinition As New FiltersDefinition(Me.Estimate.sData.Columns)
                        Try
                            FiltersDefinition.Add(FilterCondition.AND_, "BuildingContract_CodeAffected", FilterOperator.Equal, BuildingContract_CodeAffected)
                            '-----
                            FiltersDefinition.Add(FilterCondition.AND_, "BuildingContract_CodeEnd", FilterOperator.Equal, CodeEnd.Substring(BuildingContract_CodeAffected.Length + 1))
                            ' Rows with the same affected code and the same end code show the
                            ' candidate is taken.
                            Dim Keys() As String = Me.Estimate.sData.GetKeys(FiltersDefinition)
                            Do While Keys IsNot Nothing AndAlso Keys.Length > 0
                                ' GetNextCode advances the candidate and only the end-code filter
                                ' value is changed before searching again, until no row matches.
                                CodeEnd = GetNextCode(CodeEnd, Me.BuildContract.sData)
                                FiltersDefinition.Item(1).Value1 = CodeEnd.Substring(BuildingContract_CodeAffected.Length + 1)

                                Keys = Me.Estimate.GetKeys(FiltersDefinition)
                            Loop
                            Me.Estimate.sData.Update(Me.Code, "BuildingContract_CodeEnd", CodeEnd.Substring(BuildingContract_CodeAffected.Length + 1))
                        Finally
                            If Not FiltersDefinition Is Nothing Then FiltersDefinition.Dispose()
                        End Try
                    End SyncLock
                End If

            Finally
                ' The value set is disposed on every path, including when an earlier step throws.
                If ValueDefinition IsNot Nothing Then ValueDefinition.Dispose()
            End Try
        End Sub


#End Region

    End Class
    '==================================
    Class RPWorkA
        Inherits RPItemA

        ''' <summary>
        ''' Seeds the article's price and quantity multiple from its row, before any contractor
        ''' price is applied.
        ''' </summary>
        Public Sub New(ByRef Estimate As EstimatedSpecificationsDefinition, ByRef Articles As ArticlesDefinition, ByVal Code As String)
            MyBase.New(Estimate, Articles, Code)

            '-----
            Me.Price = Articles.sData(Code, "Price_Purchase")
            Me.QuantityMultiple = Articles.sData(Code, "Quantity_Multiple")
        End Sub


#Region "Calcul"
        ''' <summary>
        ''' Recomputes an article row: price from a selected contractor if any, quantity from every
        ''' work using the article, then total quantity and total price.
        ''' </summary>
        Public Overrides Sub Calcul()
            Dim ValueDefinition As ValuesDefinition = Nothing

            Try
                ValueDefinition = New ValuesDefinition(Me.Articles.sData.Columns)

                Dim UnitCode As String = Me.Articles.sData(Me.Code, "Unit")
                Dim Code_UnitCode As String = Me.Articles.Parent.Dimensions.GetCodeOfUnit(UnitCode)
                ' The default unit replaces an unknown one and is then used to round the article's
                ' quantities.
                If Code_UnitCode.Length = 0 Then
                    UnitCode = GeneralsMat.Translator.GetDefaultUnit()
                    ValueDefinition.Add("Unit", UnitCode)
                End If

                '------
                '----
                Dim Filters As FiltersDefinition = New FiltersDefinition(Me.Articles.sDataContractorsLink.Columns)
                ' The filter finds contractor links of this article marked Selected; only the
                ' first key found sets the price.
                Try
                    Filters.Add(FilterCondition.AND_, "Code", FilterOperator.Equal, Me.Code)
                    Filters.Add(FilterCondition.AND_, "Selected", FilterOperator.Equal, True)
                    Dim Keys() As KeyDefinition2 = Me.Articles.sDataContractorsLink.GetKeys(Filters)
                    If Keys IsNot Nothing AndAlso Keys.Length > 0 Then
                        Me.Price = Me.GetArroundPrice(Me.Articles.sDataContractorsLink(Keys(0).Code, Keys(0).Code2, "Price_Purchase"))
                        ValueDefinition.Add("Price_Purchase", Me.Price)
                    End If
                Finally
                    If Filters IsNot Nothing Then Filters.Dispose()
                End Try
                '----

                '-----
                Me.Quantity = 0
                ' Keys2 gives the works linked to this article; Quantity is reset first so a
                ' repeated Calcul does not add to the previous result.
                Dim Keys_Work() As String = Me.Estimate.sDataArticlesLink.Keys2(Me.Code)
                If Keys_Work IsNot Nothing AndAlso Keys_Work.Length > 0 Then
                    Dim Q As Double
                    Dim Quantity As Double
                    For X As Integer = 0 To Keys_Work.Length - 1
                        ' Reads each work's Quantity_Total as last written by RPWork.Calcul,
                        ' rounded in that work's own unit.
                        Q = Me.Estimate.Parent.Plugin.ArroundQuantity.GetFormated(Me.Estimate.sData(Keys_Work(X), "Quantity_Total"), Me.Estimate.sData(Keys_Work(X), "Unit"))
                        ' Per-work need is the link quantity times the work quantity; e.g. 0.5 per
                        ' unit on a work of 12 gives 6, which is stored on the link and summed.
                        Quantity = Me.Estimate.sDataArticlesLink(Keys_Work(X), Me.Code, "Quantity") * Q
                        Me.Estimate.sDataArticlesLink.Update(Keys_Work(X), Me.Code, "Quantity_Total", Quantity)
                        Me.Quantity += Quantity
                    Next
                    ' The summed quantity is rounded once, not each term.
                    Me.Quantity = Me.GetArroundQuantity(Me.Quantity, UnitCode)
                End If
                ' Total quantity applies the article's multiple to the rounded quantity, and the
                ' total price is that total times the unit price, rounded again.
                Me.QuantityTotal = Me.GetArroundQuantity(Generals.GetMultiple(Me.Quantity, Me.QuantityMultiple), UnitCode)
                Me.PriceTotal = Me.GetArroundPrice(Me.QuantityTotal * Me.Price)
                ValueDefinition.Add("Quantity", Me.Quantity)
                ValueDefinition.Add("Quantity_Total", Me.QuantityTotal)
                ValueDefinition.Add("Price_Total", Me.PriceTotal)
                ' All changed article columns are written to the row in one update.
                Me.Articles.sData.Updates(New String() {Me.Code}, ValueDefinition)

            Finally
                If ValueDefinition IsNot Nothing Then ValueDefinition.Dispose()
            End Try

        End Sub
#End Region

    End Class
#End Region

#End Region

End Namespace
