' Represents one line of a sale estimate as a column-to-value Row and keeps that row, the owning
' EstimatedSpecificationsDefinition table and the parent totals consistent whenever a field
' changes. Each setter builds a ValuesDefinition holding every column it affects, pushes it
' through mParent.Update, and then mirrors the same values into Row, so the stored table and the
' in-memory row stay equal. Price setters walk a chain: purchase price, then production price
' through RateFG, then unit price through RateBen, then the price including VAT. Quantity setters
' walk their own chain: formula plus location gives the quantity, and the multiple gives the
' total. Both chains finish in UpdateTotalPrice, which sends only the change in totals to the
' parent table and to the building-contract table. A line built without a parent only edits its
' Row, while the parent-bound constructor also attaches the link collections used for component
' pricing and quantity propagation.
Imports ObvaNex.Library

''' <summary>
''' Implements IElementPriceRate and IElementCode so generic code can read the line's code, level,
''' row, VAT rate and building-contract code without knowing this class.
''' </summary>
<ComClass()> Public Class EstimatedSpecificationDefinition
    Implements ObvaNex.Library.IElementPriceRate
    Implements ObvaNex.Library.IElementCode

#Region "Constructor & Destructor"
    ''' <summary>
    ''' Binds the line to an existing row of its parent table. The Row object passed in is stored as
    ''' is, so later writes through this instance, and Dispose, act on that same object.
    ''' </summary>
    Public Sub New(ByRef Parent As EstimatedSpecificationsDefinition, ByRef Row As Row)
        ' Parent, Row and a non-empty Code are preconditions; Code is checked with Len, so a
        ' Nothing value fails the same way as an empty string.
        If Parent Is Nothing Then Throw New ExceptionTranslated(Translation.Message.Parent_Is_Nothing, "Parent")
        If Row Is Nothing Then Throw New ExceptionTranslated(Translation.Message.Parent_Is_Nothing, "Row")
        If Len(Row("Code")) = 0 Then Throw New ExceptionTranslated(Translation.Message.Parent_Is_Nothing, "Code")

        mParent = Parent
        ' The estimate is read from the parent table, so the parent must already belong to an
        ' estimate when this constructor runs.
        mSaleEstimates = mParent.Parent
        Me.Row = Row

        ' CheckRow has to run before any link collection or property reads the row, because
        ' getters such as Unit or Quantity_Total assume that every column exists.
        CheckRow()

        ' Each link collection is built in its own Try. If one constructor throws, only that field
        ' stays Nothing and the line still loads, which is why every user of these fields checks
        ' for Nothing first.
        Try
            mWorksLink = New EstimatedSpecification_Works_Links(Me)
        Catch ex As Exception
            mWorksLink = Nothing
        End Try

        Try
            mArticlesLink = New EstimatedSpecification_Articles_Links(Me)
        Catch ex As Exception
            mArticlesLink = Nothing
        End Try

        Try
            mContractorsLink = New EstimatedSpecification_Contractors_Links(Me)
        Catch ex As Exception
            mContractorsLink = Nothing
        End Try

        Try
            mTechnicalSpecificationsLink = New EstimatedSpecification_TechnicalSpecifications_Links(Me)
        Catch ex As Exception
            mTechnicalSpecificationsLink = Nothing
        End Try

        Try
            mQuantitativeLink = New EstimatedSpecification_Quantitative_Links(Me)
        Catch ex As Exception
            mQuantitativeLink = Nothing
        End Try

    End Sub
    ''' <summary>
    ''' Builds a detached line with no parent table and no link collections, on a fresh Row whose
    ''' Code is the given value and whose other columns are copied from CopyFromRow. Setters on such
    ''' a line only write the Row. Rounding, VAT rates and IsFolder still go through SaleEstimates,
    ''' which is why it is required.
    ''' </summary>
    Public Sub New(ByRef SaleEstimates As SaleEstimates_Class, ByVal Code As String, ByRef CopyFromRow As Row)
        Dim Cols() As String
        Dim i As Integer

        If Len(Code) = 0 Then Throw New ExceptionTranslated(Translation.Message.Parent_Is_Nothing, "Code")
        If SaleEstimates Is Nothing Then Throw New ExceptionTranslated(Translation.Message.Parent_Is_Nothing, "SaleEstimates")

        mSaleEstimates = SaleEstimates
        mParent = Nothing

        mWorksLink = Nothing
        mArticlesLink = Nothing
        mContractorsLink = Nothing
        mTechnicalSpecificationsLink = Nothing
        mQuantitativeLink = Nothing

        ' Code is added first and then skipped in the copy loop, so copying another line's row
        ' gives its values under the new code. Example: CopyFromRow {Code=A, Title=T} with Code B
        ' gives {Code=B, Title=T}.
        Row = New Row
        Row.Add("Code", Code)
        If CopyFromRow IsNot Nothing AndAlso CopyFromRow.Count > 0 Then
            Cols = CopyFromRow.Keys
            For i = 0 To Cols.Length - 1
                If Cols(i) <> "Code" Then Row.Add(Cols(i), CopyFromRow(Cols(i)))
            Next i
        End If

        ' Adds the default for any column the source row lacked, so a Nothing or empty CopyFromRow
        ' still yields a complete row.
        CheckRow()

    End Sub
    ''' <summary>
    ''' Releases the row and every link collection that was created, clearing each field. A second
    ''' call then finds only Nothing and does nothing more.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Row IsNot Nothing Then
            Row.Dispose()
            Row = Nothing
        End If

        mParent = Nothing

        If mWorksLink IsNot Nothing Then
            mWorksLink.Dispose()
            mWorksLink = Nothing
        End If

        If mArticlesLink IsNot Nothing Then
            mArticlesLink.Dispose()
            mArticlesLink = Nothing
        End If

        If mContractorsLink IsNot Nothing Then
            mContractorsLink.Dispose()
            mContractorsLink = Nothing
        End If

        If mTechnicalSpecificationsLink IsNot Nothing Then
            mTechnicalSpecificationsLink.Dispose()
            mTechnicalSpecificationsLink = Nothing
        End If

        If mQuantitativeLink IsNot Nothing Then
            mQuantitativeLink.Dispose()
            mQuantitativeLink = Nothing
        End If

        GC.SuppressFinalize(Me)

    End Sub

#End Region
    ''' <summary>
    ''' Field initialisers run before the constructor body, so CheckRow can already use this value
    ''' as the Unit default. The Unit setter also forces it on folder lines.
    ''' </summary>
    Private default_Unit As String = GeneralsMat.Translator.GetDefaultUnit()

    Private mParent As EstimatedSpecificationsDefinition
    ''' <summary>
    ''' Set directly by the second constructor and taken from Parent.Parent by the first. Rounding,
    ''' VAT lookup and IsFolder all read it.
    ''' </summary>
    Friend mSaleEstimates As SaleEstimates_Class

    ''' <summary>
    ''' Filled only by the parent-bound constructor; a detached line leaves all five Nothing.
    ''' </summary>
    Private mWorksLink As EstimatedSpecification_Works_Links                                                'Liens avec les ouvrages (lignes de détail)
    Private mArticlesLink As EstimatedSpecification_Articles_Links                                         'Liens avec les produits
    Private mContractorsLink As EstimatedSpecification_Contractors_Links                                    'Liens avec les sous-traitants
    Private mTechnicalSpecificationsLink As EstimatedSpecification_TechnicalSpecifications_Links            'Liens avec les CCTP
    Private mQuantitativeLink As EstimatedSpecification_Quantitative_Links                                  'Liens avec les métrés

    ''' <summary>
    ''' Holds every field of the line by column name. All getters read it, and all setters write it
    ''' after the parent table has been updated.
    ''' </summary>
    Friend Row As Row
    ''' <summary>
    ''' Adds each missing column with its default and leaves existing values untouched. Text columns
    ''' default to empty, flags to False, amounts and quantities to 0, the VAT code to 0 and Unit to
    ''' default_Unit. HiddenPrice, BuildingContract_HiddenPrice and BuildingContract_HiddenQty are
    ''' the exceptions and start True.
    ''' </summary>
    Private Sub CheckRow()
        If Not Row.ContainsKey("SubWork") Then Row.Add("SubWork", False)

        If Not Row.ContainsKey("CodeLibrary") Then Row.Add("CodeLibrary", "")
        If Not Row.ContainsKey("Reference") Then Row.Add("Reference", "")
        If Not Row.ContainsKey("Title") Then Row.Add("Title", "")
        If Not Row.ContainsKey("Description") Then Row.Add("Description", "")

        If Not Row.ContainsKey("Hidden") Then Row.Add("Hidden", False)
        If Not Row.ContainsKey("HiddenCode") Then Row.Add("HiddenCode", False)
        If Not Row.ContainsKey("HiddenQty") Then Row.Add("HiddenQty", False)
        If Not Row.ContainsKey("HiddenPrice") Then Row.Add("HiddenPrice", True)
        If Not Row.ContainsKey("Unit") Then Row.Add("Unit", default_Unit)

        If Not Row.ContainsKey("Price_Purchase") Then Row.Add("Price_Purchase", CDbl(0))
        If Not Row.ContainsKey("Price_RateFG") Then Row.Add("Price_RateFG", CDbl(0))
        If Not Row.ContainsKey("Price_Production") Then Row.Add("Price_Production", CDbl(0))
        If Not Row.ContainsKey("Price_RateBen") Then Row.Add("Price_RateBen", CDbl(0))
        If Not Row.ContainsKey("Price_Unit") Then Row.Add("Price_Unit", CDbl(0))
        If Not Row.ContainsKey("Price_CodeVAT") Then Row.Add("Price_CodeVAT", CInt(0))
        If Not Row.ContainsKey("Price_UnitVAT") Then Row.Add("Price_UnitVAT", CDbl(0))
        If Not Row.ContainsKey("Price_UnitTTC") Then Row.Add("Price_UnitTTC", CDbl(0))
        If Not Row.ContainsKey("Price_Total") Then Row.Add("Price_Total", CDbl(0))
        If Not Row.ContainsKey("Price_TotalVAT") Then Row.Add("Price_TotalVAT", CDbl(0))
        If Not Row.ContainsKey("Price_TotalTTC") Then Row.Add("Price_TotalTTC", CDbl(0))

        If Not Row.ContainsKey("BuildingContract_CodeAffected") Then Row.Add("BuildingContract_CodeAffected", "")
        If Not Row.ContainsKey("BuildingContract_CodeEnd") Then Row.Add("BuildingContract_CodeEnd", "")

        If Not Row.ContainsKey("BuildingContract_Title") Then Row.Add("BuildingContract_Title", "")
        If Not Row.ContainsKey("BuildingContract_Description") Then Row.Add("BuildingContract_Description", "")
        If Not Row.ContainsKey("BuildingContract_Hidden") Then Row.Add("BuildingContract_Hidden", False)
        If Not Row.ContainsKey("BuildingContract_HiddenCode") Then Row.Add("BuildingContract_HiddenCode", False)
        If Not Row.ContainsKey("BuildingContract_HiddenPrice") Then Row.Add("BuildingContract_HiddenPrice", True)
        If Not Row.ContainsKey("BuildingContract_HiddenQty") Then Row.Add("BuildingContract_HiddenQty", True)
        If Not Row.ContainsKey("BuildingContract_ClosesCovered") Then Row.Add("BuildingContract_ClosesCovered", False)
        If Not Row.ContainsKey("BuildingContract_Reserved") Then Row.Add("BuildingContract_Reserved", False)
        If Not Row.ContainsKey("BuildingContract_Weighting") Then Row.Add("BuildingContract_Weighting", CDbl(0))

        If Not Row.ContainsKey("Formula") Then Row.Add("Formula", "")
        If Not Row.ContainsKey("Quantity_Formula") Then Row.Add("Quantity_Formula", CDbl(0))
        If Not Row.ContainsKey("Quantity_Location") Then Row.Add("Quantity_Location", CDbl(0))
        If Not Row.ContainsKey("Quantity") Then Row.Add("Quantity", CDbl(0))
        If Not Row.ContainsKey("Quantity_Multiple") Then Row.Add("Quantity_Multiple", CDbl(0))
        If Not Row.ContainsKey("Quantity_Total") Then Row.Add("Quantity_Total", CDbl(0))

        If Not Row.ContainsKey("BuildingContract_Price_Total") Then Row.Add("BuildingContract_Price_Total", CDbl(0))
        If Not Row.ContainsKey("BuildingContract_Price_TotalVAT") Then Row.Add("BuildingContract_Price_TotalVAT", CDbl(0))
        If Not Row.ContainsKey("BuildingContract_Price_TotalTTC") Then Row.Add("BuildingContract_Price_TotalTTC", CDbl(0))
        If Not Row.ContainsKey("BuildingContract_Price_Total_Reserved") Then Row.Add("BuildingContract_Price_Total_Reserved", CDbl(0))
        If Not Row.ContainsKey("BuildingContract_Price_TotalVAT_Reserved") Then Row.Add("BuildingContract_Price_TotalVAT_Reserved", CDbl(0))
        If Not Row.ContainsKey("BuildingContract_Price_TotalTTC_Reserved") Then Row.Add("BuildingContract_Price_TotalTTC_Reserved", CDbl(0))
    End Sub
    ''' <summary>
    ''' Returns the instance itself typed as Object.
    ''' </summary>
    Public Function ToObject() As Object
        Return Me
    End Function

#Region "Propriétés"

    ''' <summary>
    ''' Private, so the parent is exposed as Object only through the IElementCode interface, while
    ''' callers of the class use the typed Parent property.
    ''' </summary>
    Private ReadOnly Property ElementCode_Parent() As Object Implements ObvaNex.Library.IElementCode.Parent
        Get
            Return mParent
        End Get
    End Property
    Public ReadOnly Property Parent() As EstimatedSpecificationsDefinition
        Get
            Return mParent
        End Get
    End Property

    ''' <summary>
    ''' May be Nothing for a detached line or when its constructor failed; the same holds for the
    ''' other link properties below.
    ''' </summary>
    Public ReadOnly Property WorksLink() As EstimatedSpecification_Works_Links
        Get
            Return mWorksLink
        End Get
    End Property
    Public ReadOnly Property ArticlesLink() As EstimatedSpecification_Articles_Links
        Get
            Return mArticlesLink
        End Get
    End Property
    Public ReadOnly Property ContractorsLink() As EstimatedSpecification_Contractors_Links
        Get
            Return mContractorsLink
        End Get
    End Property
    Public ReadOnly Property TechnicalSpecificationsLink() As EstimatedSpecification_TechnicalSpecifications_Links
        Get
            Return mTechnicalSpecificationsLink
        End Get
    End Property
    Public ReadOnly Property QuantitativeLink() As EstimatedSpecification_Quantitative_Links
        Get
            Return mQuantitativeLink
        End Get
    End Property

    ''' <summary>
    ''' Asks the parent table for the Code object matching this line's code; a detached line returns
    ''' Nothing.
    ''' </summary>
    Public Function GetCodeProperty() As Code Implements IElementCode.GetCodeProperty
        Return If(mParent Is Nothing, Nothing, mParent.GetCodeProperty(CStr(Row("Code"))))
    End Function

    Public Function GetRow() As Row Implements IElementCode.GetRow
        Return Row
    End Function

    ''' <summary>
    ''' Folder status is computed from the codes of all lines of the estimate and their delimiter,
    ''' not from this row alone. Folder lines refuse price and quantity edits and force
    ''' building-contract fields to fixed values.
    ''' </summary>
    Public ReadOnly Property IsFolder() As Boolean Implements IElementCode.IsFolder
        Get
            If mSaleEstimates Is Nothing Then Return False
            Return Generals.IsFolder(mSaleEstimates.EstimatedSpecifications.Keys, Row("Code"), mSaleEstimates.EstimatedSpecifications.CodeDelimitation)
        End Get
    End Property

    Public ReadOnly Property Code() As String Implements ObvaNex.Library.IElementCode.Code
        Get
            Return Row("Code")
        End Get
    End Property

    'Informations concernant la soumission
    Public Property CodeLibrary() As String
        Get
            CodeLibrary = CStr(Row("CodeLibrary"))
        End Get
        Set(ByVal Value As String)
            ' The simple setters share one order: the parent table is updated first and the Row
            ' copy second. If Update throws, the row keeps its old value.
            If Parent IsNot Nothing Then mParent.Update(Row("Code"), "CodeLibrary", Value)
            Row("CodeLibrary") = Value
        End Set
    End Property
    Public Property Title() As String
        Get
            Title = CStr(Row("Title"))
        End Get
        Set(ByVal Value As String)
            If mParent IsNot Nothing Then mParent.Update(Row("Code"), "Title", Value)
            Row("Title") = Value
        End Set
    End Property
    Public Property Description() As String
        Get
            Description = CStr(Row("Description"))
        End Get
        Set(ByVal Value As String)
            If mParent IsNot Nothing Then mParent.Update(Row("Code"), "Description", Value)
            Row("Description") = Value
        End Set
    End Property
    Public Property Reference() As String
        Get
            Reference = CStr(Row("Reference"))
        End Get
        Set(ByVal Value As String)
            If mParent IsNot Nothing Then mParent.Update(Row("Code"), "Reference", Value)
            Row("Reference") = Value
        End Set
    End Property
    Public Property Unit() As String
        Get
            Unit = CStr(Row("Unit"))
        End Get
        Set(ByVal Value As String)
            ' Folder lines always keep the default unit. With a parent, Formula = Formula re-runs
            ' the formula setter, so the quantity columns, the linked component quantities and the
            ' totals are recomputed after a unit change.
            If IsFolder Then Value = default_Unit
            If mParent IsNot Nothing Then
                mParent.Update(Row("Code"), "Unit", Value)
                Formula = Formula
            End If
            Row("Unit") = Value
        End Set
    End Property
    Public Property Hidden() As Boolean
        Get
            Hidden = Row.ToBoolean("Hidden")
        End Get
        Set(ByVal Value As Boolean)
            If mParent IsNot Nothing Then mParent.Update(Row("Code"), "Hidden", Value)
            Row("Hidden") = Value
        End Set
    End Property
    Public Property HiddenCode() As Boolean
        Get
            HiddenCode = Row.ToBoolean("HiddenCode")
        End Get
        Set(ByVal Value As Boolean)
            If mParent IsNot Nothing Then mParent.Update(Row("Code"), "HiddenCode", Value)
            Row("HiddenCode") = Value
        End Set
    End Property
    Public Property HiddenPrice() As Boolean
        Get
            HiddenPrice = Row.ToBoolean("HiddenPrice")
        End Get
        Set(ByVal Value As Boolean)
            If mParent IsNot Nothing Then mParent.Update(Row("Code"), "HiddenPrice", Value)
            Row("HiddenPrice") = Value
        End Set
    End Property
    Public Property HiddenQty() As Boolean
        Get
            HiddenQty = Row.ToBoolean("HiddenQty")
        End Get
        Set(ByVal Value As Boolean)
            ' A folder line never hides its quantity.
            If IsFolder Then Value = False
            If Parent IsNot Nothing Then mParent.Update(Row("Code"), "HiddenQty", Value)
            Row("HiddenQty") = Value
        End Set
    End Property

    'Liens avec les lots
    Public ReadOnly Property BuildingContract_Code() As String Implements IElementPriceRate.BuildingContract_Code
        Get
            ' Builds the full building-contract code from the stored affected part and ending. An
            ' empty ending gives an empty code. With an affected part, the two are joined by the
            ' building-contract delimiter, or glued directly when there is no building-contract
            ' table; for example A and 2 with delimiter '.' give A.2. Without an affected part,
            ' the ending alone is returned.
            If Row.ToString("BuildingContract_CodeEnd").Length = 0 Then
                BuildingContract_Code = ""
            ElseIf Row.ToString("BuildingContract_CodeAffected").Length > 0 Then
                If mSaleEstimates.BuildingContract Is Nothing Then
                    BuildingContract_Code = Row("BuildingContract_CodeAffected") & Row("BuildingContract_CodeEnd")
                Else
                    BuildingContract_Code = Row("BuildingContract_CodeAffected") & mSaleEstimates.BuildingContract.CodeDelimitation & Row("BuildingContract_CodeEnd")
                End If
            Else
                BuildingContract_Code = Row("BuildingContract_CodeEnd")
            End If
        End Get
    End Property
    ''' <summary>
    ''' Changing the affected part moves the line under another building-contract entry. The value
    ''' is validated, a free ending is found, and the line's building-contract totals are taken off
    ''' the old code and added to the new one.
    ''' </summary>
    Public Property BuildingContract_CodeAffected() As String
        Get
            BuildingContract_CodeAffected = Row("BuildingContract_CodeAffected")
        End Get
        Set(ByVal Value As String)
            ' Folder lines are never attached to a building contract.
            If IsFolder Then Value = ""

            If Parent IsNot Nothing Then
                Using Values As ValuesDefinition = CreateValuesDefinition()
                    Dim Code As String
                    Dim Filters As FiltersDefinition
                    Dim Keys() As String

                    ' Without a building-contract table, both parts are cleared whatever Value
                    ' was.
                    If mParent.Parent.BuildingContract Is Nothing Then
                        Value = ""
                        Values.Add("BuildingContract_CodeEnd", "")
                        Values.Add("BuildingContract_CodeAffected", "")

                    Else

                        'Controle que les deux codes existent bien dans le tableau des lots
                        If Value.Length > 0 Then
                            ' A non-empty affected code must exist in the building-contract table;
                            ' otherwise the change is refused before anything is written.
                            If Parent.Parent.BuildingContract.IndexOf(Value) < 0 Then
                                Throw New ExceptionTranslated(Translation.Message.BuildingContract_CodeAffected_Is_Wrong, Row("Code"), Value)
                            End If
                        End If

                        'Retourne le code de lot du critère affecté
                        Code = ""
                        ' Candidate full code: Value and the delimiter, then the current ending,
                        ' or 1 when there is none. MakeFormatCode then formats it against the
                        ' codes of the building-contract table.
                        If Value.Length > 0 Then Code = Value & Parent.Parent.BuildingContract.CodeDelimitation


                        Code = Code & IIf(BuildingContract_CodeEnd.Length > 0, Row("BuildingContract_CodeEnd"), "1")  'Utilise la finalité du critère actuel

                        'Trouve le numéro de lot disponible dans la table de critère
                        Code = Generals.MakeFormatCode(Code, Parent.Parent.BuildingContract.sData)

                        'Controle la dernière valeur avant le changement
                        Filters = New FiltersDefinition(Parent.sData.Columns)
                        ' Looks in this line's table for lines already using the same affected
                        ' part and ending, and advances the code with GetNextCode until no line
                        ' matches. Substring(Value.Length + 1) is used throughout to take the
                        ' ending back out of the full code.
                        Try
                            Filters.Add(FilterCondition.And, "BuildingContract_CodeAffected", FilterOperator.Equal, Value)
                            Filters.Add(FilterCondition.And, "BuildingContract_CodeEnd", FilterOperator.Equal, Code.Substring(Value.Length + 1))
                            Keys = mParent.sData.GetKeys(Filters)
                            While Keys IsNot Nothing AndAlso Keys.Length > 0
                                Code = Generals.GetNextCode(Code, Parent.Parent.BuildingContract.sData)
                                Filters(1).Value1 = Code.Substring(Value.Length + 1)
                                Keys = mParent.GetKeys(Filters)
                            End While
                        Finally
                            If Filters IsNot Nothing Then Filters.Dispose()
                        End Try

                        Values.Add("BuildingContract_CodeEnd", Code.Substring(Value.Length + 1))
                        Values.Add("BuildingContract_CodeAffected", Value)

                        ' Removes this line's current building-contract totals from the entry it
                        ' belongs to now, using the code computed while Row still holds the old
                        ' parts. Paired with the add after Row is updated, this moves the amounts
                        ' without recalculating them. Example: with a total of 500, the old entry
                        ' gets -500 and the new one +500.
                        If BuildingContract_Code.Length > 0 Then Parent.Parent.BuildingContract.UpdateParentPrice(BuildingContract_Code, Price_CodeVAT(), -BuildingContract_Price_Total, -BuildingContract_Price_TotalTTC, -BuildingContract_Price_Total_Reserved, -BuildingContract_Price_TotalTTC_Reserved)

                    End If

                    ' Both parts go to the parent in one update and are then mirrored into Row, so
                    ' BuildingContract_Code below already returns the new code.
                    mParent.Update(Row("Code"), Values)
                    Row("BuildingContract_CodeAffected") = Values(Values.IndexOf("BuildingContract_CodeAffected")).Value
                    Row("BuildingContract_CodeEnd") = Values(Values.IndexOf("BuildingContract_CodeEnd")).Value


                    If BuildingContract_Code.Length > 0 Then Parent.Parent.BuildingContract.UpdateParentPrice(BuildingContract_Code, Price_CodeVAT(), BuildingContract_Price_Total, BuildingContract_Price_TotalTTC, BuildingContract_Price_Total_Reserved, BuildingContract_Price_TotalTTC_Reserved)
                End Using

            Else
                ' A detached line stores the value without any check.
                Row("BuildingContract_CodeAffected") = Value
            End If
        End Set
    End Property
    Public Property BuildingContract_CodeEnd() As String
        Get
            BuildingContract_CodeEnd = Row("BuildingContract_CodeEnd")
        End Get
        Set(ByVal Value As String)
            ' Setting the ending directly. A non-empty ending must not be used by another line
            ' under the same affected part, or the change is refused with the formatted full code.
            ' An empty ending clears the affected part and takes the first free ending starting
            ' from 1.
            If IsFolder Then Value = ""

            If Parent IsNot Nothing Then
                Using Values As ValuesDefinition = CreateValuesDefinition()
                    Dim Code As String
                    Dim Filters As FiltersDefinition
                    Dim Keys() As String

                    If mParent.Parent.BuildingContract Is Nothing Then
                        Values.Add("BuildingContract_CodeAffected", "")
                        Value = ""

                    Else

                        If Value.Length > 0 Then
                            Filters = New FiltersDefinition(Parent.sData.Columns)
                            Try
                                Filters.Add(FilterCondition.And, "BuildingContract_CodeAffected", FilterOperator.Equal, BuildingContract_CodeAffected)
                                Filters.Add(FilterCondition.And, "BuildingContract_CodeEnd", FilterOperator.Equal, Value)
                                Keys = Parent.sData.GetKeys(Filters)
                                If Keys IsNot Nothing AndAlso Keys.Length > 0 Then
                                    Code = ""
                                    If BuildingContract_CodeAffected.Length > 0 Then Code = BuildingContract_CodeAffected & mParent.Parent.BuildingContract.CodeDelimitation
                                    Code = Code & Value

                                    Code = Generals.MakeFormatCode(Code, Parent.Parent.BuildingContract.sData)
                                    Throw New ExceptionTranslated(Translation.Message.BuildingContract_Code_Exist_Elements, Code)
                                End If
                            Finally
                                If Filters IsNot Nothing Then Filters.Dispose()
                            End Try


                        Else
                            ' The affected part is cleared and the search starts from 1, formatted
                            ' against the building-contract codes. It then advances with
                            ' GetNextCode while a line with an empty affected part already has
                            ' that ending.
                            Values.Add("BuildingContract_CodeAffected", "")
                            Code = "1"
                            Code = Generals.MakeFormatCode(Code, Parent.Parent.BuildingContract.sData)

                            'Controle la dernière valeur avant le changement
                            Filters = New FiltersDefinition(Parent.sData.Columns)
                            Try
                                Filters.Add(FilterCondition.And, "BuildingContract_CodeAffected", FilterOperator.Equal, "")
                                Filters.Add(FilterCondition.And, "BuildingContract_CodeEnd", FilterOperator.Equal, Code)
                                Keys = mParent.sData.GetKeys(Filters)
                                While Keys IsNot Nothing AndAlso Keys.Length > 0
                                    Code = Generals.GetNextCode(Code, Parent.Parent.BuildingContract.sData)
                                    Filters(1).Value1 = Code
                                    Keys = mParent.GetKeys(Filters)
                                End While
                            Finally
                                If Filters IsNot Nothing Then Filters.Dispose()
                            End Try


                            Value = Code


                        End If
                    End If

                    Values.Add("BuildingContract_CodeEnd", Value)

                    ' Same move as in BuildingContract_CodeAffected. The amounts are subtracted
                    ' from the code computed before Row changes and added to the code computed
                    ' after it.
                    Code = BuildingContract_Code()
                    If Code.Length > 0 Then Parent.Parent.BuildingContract.UpdateParentPrice(Code, Price_CodeVAT(), -BuildingContract_Price_Total, -BuildingContract_Price_TotalTTC, -BuildingContract_Price_Total_Reserved, -BuildingContract_Price_TotalTTC_Reserved)
                    mParent.Update(Row("Code"), "BuildingContract_CodeEnd", Value)
                    If Values.IndexOf("BuildingContract_CodeAffected") >= 0 Then Row("BuildingContract_CodeAffected") = Values(Values.IndexOf("BuildingContract_CodeAffected")).Value
                    Row("BuildingContract_CodeEnd") = Values(Values.IndexOf("BuildingContract_CodeEnd")).Value
                    Code = BuildingContract_Code()
                    If Code.Length > 0 Then Parent.Parent.BuildingContract.UpdateParentPrice(Code, Price_CodeVAT(), BuildingContract_Price_Total, BuildingContract_Price_TotalTTC, BuildingContract_Price_Total_Reserved, BuildingContract_Price_TotalTTC_Reserved)
                End Using
            Else
                ' A detached line stores the value without any check.
                Row("BuildingContract_CodeEnd") = Value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Sets both parts at once. Folder lines, and estimates without a building-contract table, get
    ''' both parts cleared and return at once. An unchanged pair with a non-empty ending returns
    ''' without writing anything.
    ''' </summary>
    Public Sub SetBuildingContract_Code(ByVal CodeAffected As String, ByVal CodeEnd As String)
        Dim Code As String
        Dim Filters As FiltersDefinition
        Dim Keys() As String

        If Parent IsNot Nothing Then
            Using Values As ValuesDefinition = CreateValuesDefinition()

                If IsFolder OrElse mParent.Parent.BuildingContract Is Nothing Then
                    Values.Add("BuildingContract_CodeAffected", "")
                    Values.Add("BuildingContract_CodeEnd", "")
                    mParent.Update(Row("Code"), Values)
                    Row("BuildingContract_CodeAffected") = Values(Values.IndexOf("BuildingContract_CodeAffected")).Value
                    Row("BuildingContract_CodeEnd") = Values(Values.IndexOf("BuildingContract_CodeEnd")).Value
                    Exit Sub
                End If

                If BuildingContract_CodeAffected = CodeAffected AndAlso BuildingContract_CodeEnd.Length > 0 AndAlso BuildingContract_CodeEnd = CodeEnd Then Exit Sub

                If CodeAffected.Length > 0 Then
                    ' A non-empty affected code must exist in the building-contract table, or an
                    ' exception names this line and the rejected code.
                    If mParent.Parent.BuildingContract.IndexOf(CodeAffected) < 0 Then Throw New ExceptionTranslated(Translation.Message.BuildingContract_CodeAffected_Is_Wrong, Row("Code"), CodeAffected)
                    Values.Add("BuildingContract_CodeAffected", CodeAffected)

                Else
                    Values.Add("BuildingContract_CodeAffected", "")

                End If

                ' An empty ending starts at 1, and GetNextValeur then advances it until no line of
                ' this table uses the same pair. Example: if endings 1 and 2 are already taken
                ' under the same affected code, the loop tries each next value in turn and stops
                ' at the first free one.
                If CodeEnd.Length = 0 Then CodeEnd = "1"

                'Controle la dernière valeur avant le changement
                Filters = New FiltersDefinition(Parent.sData.Columns)
                Try
                    Filters.Add(FilterCondition.And, "BuildingContract_CodeAffected", FilterOperator.Equal, CodeAffected)
                    Filters.Add(FilterCondition.And, "BuildingContract_CodeEnd", FilterOperator.Equal, CodeEnd)
                    Keys = mParent.sData.GetKeys(Filters)

                    While Keys IsNot Nothing AndAlso Keys.Length > 0
                        CodeEnd = Generals.GetNextValeur(CodeEnd, True, False, True)
                        Filters(1).Value1 = CodeEnd
                        Keys = mParent.sData.GetKeys(Filters)
                    End While
                Finally
                    If Filters IsNot Nothing Then Filters.Dispose()
                End Try


                Values.Add("BuildingContract_CodeEnd", CodeEnd)

                ' Moves the building-contract totals from the old full code to the new one around
                ' the row update, as the property setters do.
                Code = BuildingContract_Code()
                If Code.Length > 0 Then Parent.Parent.BuildingContract.UpdateParentPrice(Code, Price_CodeVAT(), -BuildingContract_Price_Total, -BuildingContract_Price_TotalTTC, -BuildingContract_Price_Total_Reserved, -BuildingContract_Price_TotalTTC_Reserved)
                mParent.Update(Row("Code"), Values)
                Row("BuildingContract_CodeAffected") = Values(Values.IndexOf("BuildingContract_CodeAffected")).Value
                Row("BuildingContract_CodeEnd") = Values(Values.IndexOf("BuildingContract_CodeEnd")).Value
                Code = BuildingContract_Code()
                If Code.Length > 0 Then Parent.Parent.BuildingContract.UpdateParentPrice(Code, Price_CodeVAT(), BuildingContract_Price_Total, BuildingContract_Price_TotalTTC, BuildingContract_Price_Total_Reserved, BuildingContract_Price_TotalTTC_Reserved)
            End Using
        Else
            ' A detached line stores both parts as given, except that folder lines get them
            ' cleared.
            If IsFolder Then
                CodeAffected = ""
                CodeEnd = ""
            End If
            Row("BuildingContract_CodeAffected") = CodeAffected
            Row("BuildingContract_CodeEnd") = CodeEnd
        End If
    End Sub
    Public Property BuildingContract_Title() As String
        Get
            ' The building-contract text and flag setters below share one pattern. Folder lines
            ' get a fixed value: empty text, False, or True for HiddenPrice and HiddenQty,
            ' matching the CheckRow defaults. Then the parent table and Row are updated.
            BuildingContract_Title = Row("BuildingContract_Title")
        End Get
        Set(ByVal Value As String)
            If IsFolder Then
                Value = ""
            End If
            If Parent IsNot Nothing Then mParent.Update(Row("Code"), "BuildingContract_Title", Value)
            Row("BuildingContract_Title") = Value
        End Set
    End Property
    Public Property BuildingContract_Description() As String
        Get
            BuildingContract_Description = Row("BuildingContract_Description")
        End Get
        Set(ByVal Value As String)
            If IsFolder Then
                Value = ""
            End If
            If Parent IsNot Nothing Then mParent.Update(Row("Code"), "BuildingContract_Description", Value)
            Row("BuildingContract_Description") = Value
        End Set
    End Property
    Public Property BuildingContract_Hidden() As Boolean
        Get
            BuildingContract_Hidden = Row.ToBoolean("BuildingContract_Hidden")
        End Get
        Set(ByVal Value As Boolean)
            If IsFolder Then
                Value = False
            End If
            If Parent IsNot Nothing Then mParent.Update(Row("Code"), "BuildingContract_Hidden", Value)
            Row("BuildingContract_Hidden") = Value
        End Set
    End Property
    Public Property BuildingContract_HiddenCode() As Boolean
        Get
            BuildingContract_HiddenCode = Row.ToBoolean("BuildingContract_HiddenCode")
        End Get
        Set(ByVal Value As Boolean)
            If IsFolder Then
                Value = False
            End If
            If Parent IsNot Nothing Then mParent.Update(Row("Code"), "BuildingContract_HiddenCode", Value)
            Row("BuildingContract_HiddenCode") = Value
        End Set
    End Property
    Public Property BuildingContract_HiddenPrice() As Boolean
        Get
            BuildingContract_HiddenPrice = Row.ToBoolean("BuildingContract_HiddenPrice")
        End Get
        Set(ByVal Value As Boolean)
            If IsFolder Then
                Value = True
            End If
            If Parent IsNot Nothing Then mParent.Update(Row("Code"), "BuildingContract_HiddenPrice", Value)
            Row("BuildingContract_HiddenPrice") = Value
        End Set
    End Property
    Public Property BuildingContract_HiddenQty() As Boolean
        Get
            BuildingContract_HiddenQty = Row.ToBoolean("BuildingContract_HiddenQty")
        End Get
        Set(ByVal Value As Boolean)
            If IsFolder Then
                Value = True
            End If
            If Parent IsNot Nothing Then mParent.Update(Row("Code"), "BuildingContract_HiddenQty", Value)
            Row("BuildingContract_HiddenQty") = Value
        End Set
    End Property
    Public Property BuildingContract_ClosesCovered() As Boolean
        Get
            BuildingContract_ClosesCovered = Row.ToBoolean("BuildingContract_ClosesCovered")
        End Get
        Set(ByVal Value As Boolean)
            If IsFolder Then
                Value = False
            End If
            If Parent IsNot Nothing Then mParent.Update(Row("Code"), "BuildingContract_ClosesCovered", Value)
            Row("BuildingContract_ClosesCovered") = Value
        End Set
    End Property
    Public Property BuildingContract_Reserved() As Boolean
        Get
            BuildingContract_Reserved = Row.ToBoolean("BuildingContract_Reserved")
        End Get
        Set(ByVal Value As Boolean)
            If IsFolder Then
                Value = False
            End If

            If Parent IsNot Nothing Then mParent.Update(Row("Code"), "BuildingContract_Reserved", Value)
            Row("BuildingContract_Reserved") = Value
            ' Reserved decides whether the totals land in the normal or the reserved columns, so
            ' UpdateTotalPrice runs to move them and send the differences up.
            UpdateTotalPrice()
        End Set
    End Property

    'Informations concernant les prix
    Public Property Price_Purchase() As Double
        Get
            Price_Purchase = Row.ToDouble("Price_Purchase")
        End Get
        Set(ByVal Value As Double)
            'Chemin critique
            If IsFolder Then Exit Property

            ' When the parent has a contractors-link table, a selected contractor row for this
            ' line replaces the requested value with that contractor's purchase price. Only the
            ' first matching key is used. Example: asking for 100 while the selected contractor
            ' has 90 stores 90.
            If mParent IsNot Nothing AndAlso mParent.sDataContractorsLink IsNot Nothing Then
                Dim Filters As FiltersDefinition
                Dim Keys() As KeyDefinition2

                Filters = New FiltersDefinition(mParent.sDataContractorsLink.Columns)
                Try
                    Filters.Add("Code", Row("Code"))
                    Filters.Add("Selected", True)
                    Keys = mParent.sDataContractorsLink.GetKeys(Filters)
                    If Not Keys Is Nothing AndAlso Keys.Length > 0 Then
                        Value = CDbl(mParent.sDataContractorsLink.Rows(Keys(0).Code, Keys(0).Code2, "Price_Purchase"))
                    End If
                Finally
                    If Filters IsNot Nothing Then Filters.Dispose()
                End Try
            End If

            ' The calculation itself is shared with callers that must skip the contractor lookup.
            Price_PurchaseNotUpdateByContractor = Value
        End Set
    End Property
    ''' <summary>
    ''' Recomputes the whole unit-price chain from a purchase price. When either link collection
    ''' returns a key array, purchase and production are rebuilt from the components and Value is
    ''' ignored; otherwise Value is used with the stored RateFG. Both paths then apply RateBen and
    ''' the VAT rate, and end with UpdateTotalPrice.
    ''' </summary>
    Friend Property Price_PurchaseNotUpdateByContractor() As Double
        Get
            Price_PurchaseNotUpdateByContractor = Row.ToDouble("Price_Purchase")
        End Get
        Set(ByVal Value As Double)
            If IsFolder Then Exit Property

            ' Rounded before use, although the linked branch below replaces it.
            Value = GetPrice_Rounded(Value)

            Using Values As ValuesDefinition = CreateValuesDefinition()

                Dim IdxArticle As Integer
                Dim ArticleLink As EstimatedSpecification_Articles_Link
                Dim Article As ArticleDefinition

                Dim IdxWork As Integer
                Dim WorkLink As EstimatedSpecification_Works_Link
                Dim EstimatedSpecification As EstimatedSpecificationDefinition
                Dim Total_Purchase, Total_Production, Rate_FG, Rate_Ben, TauxVAT As Double

                ' The key arrays stay Nothing when the matching link collection was never built.
                Dim ArticlesKeys() As String = Nothing
                If mArticlesLink IsNot Nothing Then ArticlesKeys = mArticlesLink.Keys()

                Dim WorksKeys() As String = Nothing
                If mWorksLink IsNot Nothing Then WorksKeys = mWorksLink.Keys()

                If ArticlesKeys IsNot Nothing OrElse WorksKeys IsNot Nothing Then
                    Total_Purchase = 0
                    Total_Production = 0

                    'Controle de la cohérence des liens avec les articles et si oui, calcul du prix de la ligne de détail
                    If ArticlesKeys IsNot Nothing Then
                        ' Each linked article adds its purchase price times the link quantity, and
                        ' the same amount raised by the link's own RateFG to production, each term
                        ' rounded on its own. A link whose article no longer exists is removed
                        ' from the link table instead. Each fetched article and link object is
                        ' disposed after use.
                        For IdxArticle = 0 To ArticlesKeys.Length - 1
                            Article = mParent.Parent.Articles(ArticlesKeys(IdxArticle))
                            Try
                                If Article Is Nothing Then
                                    mArticlesLink.sData.Remove(New KeyDefinition2(Row("Code"), ArticlesKeys(IdxArticle)))
                                Else
                                    ArticleLink = mArticlesLink.Links(ArticlesKeys(IdxArticle))
                                    Try
                                        Total_Purchase = Total_Purchase + GetPrice_Rounded(Article.Price_Purchase * ArticleLink.Quantity)
                                        Total_Production = Total_Production + GetPrice_Rounded(Article.Price_Purchase * ArticleLink.Quantity * (1 + (ArticleLink.Price_RateFG / 100)))
                                    Finally
                                        If ArticleLink IsNot Nothing Then ArticleLink.Dispose()
                                    End Try
                                End If
                            Finally
                                If Article IsNot Nothing Then Article.Dispose()
                            End Try
                        Next
                    End If

                    'Controle de la cohérence des liens avec les ouvrages et si oui, calcul du prix de la ligne de détail
                    If WorksKeys IsNot Nothing Then
                        ' Works are priced the same way from the purchase price stored on the
                        ' linked line. Example: an article at 10 x 3 with RateFG 5 gives 30 and
                        ' 31.5, and a work at 20 x 2 with RateFG 0 gives 40 and 40, so the line
                        ' gets purchase 70 and production 71.5.
                        For IdxWork = 0 To WorksKeys.Length - 1
                            EstimatedSpecification = mParent.Parent.EstimatedSpecifications(WorksKeys(IdxWork))
                            Try
                                If EstimatedSpecification Is Nothing Then
                                    mWorksLink.sData.Remove(New KeyDefinition2(Row("Code"), WorksKeys(IdxWork)))
                                Else
                                    WorkLink = mWorksLink.Links(WorksKeys(IdxWork))
                                    Try
                                        Total_Purchase = Total_Purchase + GetPrice_Rounded(EstimatedSpecification.Price_Purchase * WorkLink.Quantity)
                                        Total_Production = Total_Production + GetPrice_Rounded(EstimatedSpecification.Price_Purchase * WorkLink.Quantity * (1 + (WorkLink.Price_RateFG / 100)))
                                    Finally
                                        If WorkLink IsNot Nothing Then WorkLink.Dispose()
                                    End Try
                                End If
                            Finally
                                If EstimatedSpecification IsNot Nothing Then EstimatedSpecification.Dispose()
                            End Try
                        Next
                    End If

                    Values.Add("Price_Purchase", Total_Purchase)

                    ' The line's own RateFG is then derived from the two sums: (71.5 / 70 - 1) x
                    ' 100, about 2.14 before rate rounding. A zero purchase sum gives 0, which
                    ' avoids dividing by zero.
                    If Total_Purchase = 0 Then
                        Values.Add("Price_RateFG", CDbl(0))
                    Else
                        Values.Add("Price_RateFG", GetRate_Rounded(((Total_Production / Total_Purchase) - 1) * 100))
                    End If
                    Values.Add("Price_Production", Total_Production)

                Else
                    ' Without links, the given purchase price is kept and production follows from
                    ' the stored RateFG; for example 100 with RateFG 10 gives 110. A failing read
                    ' of the rate counts as 0.
                    Values.Add("Price_Purchase", Value)
                    Rate_FG = 0
                    Try
                        Rate_FG = Price_RateFG
                    Catch

                    End Try
                    Values.Add("Price_Production", GetPrice_Rounded(Values(Values.IndexOf("Price_Purchase")).ToDouble * (1 + (Rate_FG / 100))))

                End If

                Rate_Ben = 0
                Try
                    Rate_Ben = Price_RateBen
                Catch

                End Try
                ' Unit price is production x (1 + RateBen/100), and the price including VAT is
                ' unit x (1 + rate/100). Example: production 110, RateBen 20 and VAT 20 give 132
                ' and 158.4.
                Values.Add("Price_Unit", GetPrice_Rounded(Values(Values.IndexOf("Price_Production")).ToDouble * (1 + (Rate_Ben / 100))))

                TauxVAT = 0
                Try
                    TauxVAT = GetRate()
                Catch

                End Try
                Values.Add("Price_UnitTTC", GetPrice_Rounded(Values(Values.IndexOf("Price_Unit")).ToDouble * (1 + (TauxVAT / 100))))

                ' The VAT amount is taken as the difference of the two rounded prices rather than
                ' rounded separately, so the two parts add back to the price including VAT; in the
                ' example this gives 26.4.
                Values.Add("Price_UnitVAT", Values(Values.IndexOf("Price_UnitTTC")).ToDouble - Values(Values.IndexOf("Price_Unit")).ToDouble)

                ' Columns are written to Row only after the parent update has succeeded.
                If Parent IsNot Nothing Then mParent.Update(Row("Code"), Values)
                Row("Price_Purchase") = Values(Values.IndexOf("Price_Purchase")).Value
                Row("Price_Production") = Values(Values.IndexOf("Price_Production")).Value
                Row("Price_Unit") = Values(Values.IndexOf("Price_Unit")).Value
                Row("Price_UnitTTC") = Values(Values.IndexOf("Price_UnitTTC")).Value
                Row("Price_UnitVAT") = Values(Values.IndexOf("Price_UnitVAT")).Value
            End Using
            ' Totals depend on the new unit price, so they are recomputed and only their change is
            ' sent to the parent.
            UpdateTotalPrice()
        End Set
    End Property
    Public Property Price_RateFG() As Double
        Get
            Price_RateFG = Row.ToDouble("Price_RateFG")
        End Get
        Set(ByVal Value As Double)
            ' A new RateFG keeps the purchase price and rebuilds production, unit and
            ' VAT-inclusive prices. Example: purchase 100 with RateFG 10 gives production 110
            ' before rounding.
            If IsFolder Then Exit Property

            Using Values As ValuesDefinition = CreateValuesDefinition()
                Value = GetRate_Rounded(Value)
                Values.Add("Price_RateFG", Value)
                Values.Add("Price_Production", GetPrice_Rounded(Price_Purchase() * (1 + (Value / 100))))

                Dim Rate_Ben As Double = 0
                Try
                    Rate_Ben = Price_RateBen
                Catch ex As Exception

                End Try
                Values.Add("Price_Unit", GetPrice_Rounded(Values(Values.IndexOf("Price_Production")).ToDouble * (1 + (Rate_Ben / 100))))

                Dim TauxVAT As Double = 0
                Try
                    TauxVAT = GetRate()
                Catch ex As Exception

                End Try
                Values.Add("Price_UnitTTC", GetPrice_Rounded(Values(Values.IndexOf("Price_Unit")).ToDouble * (1 + (TauxVAT / 100))))

                Values.Add("Price_UnitVAT", Values(Values.IndexOf("Price_UnitTTC")).ToDouble - Values(Values.IndexOf("Price_Unit")).ToDouble)

                If mParent IsNot Nothing Then mParent.Update(Row("Code"), Values)
                Row("Price_RateFG") = Values(Values.IndexOf("Price_RateFG")).Value
                Row("Price_Production") = Values(Values.IndexOf("Price_Production")).Value
                Row("Price_Unit") = Values(Values.IndexOf("Price_Unit")).Value
                Row("Price_UnitTTC") = Values(Values.IndexOf("Price_UnitTTC")).Value
                Row("Price_UnitVAT") = Values(Values.IndexOf("Price_UnitVAT")).Value
            End Using
            UpdateTotalPrice()
        End Set
    End Property
    Public Property Price_Production() As Double
        Get
            Price_Production = Row.ToDouble("Price_Production")
        End Get
        Set(ByVal Value As Double)
            ' Production set directly. Lines with article or work links recompute everything from
            ' their components instead, and Value is ignored.
            If IsFolder Then Exit Property

            'Chemin critique
            Dim ArticlesKeys() As String = Nothing
            If mArticlesLink IsNot Nothing Then ArticlesKeys = mArticlesLink.Keys()

            Dim WorksKeys() As String = Nothing
            If mWorksLink IsNot Nothing Then WorksKeys = mWorksLink.Keys()

            If ArticlesKeys IsNot Nothing OrElse WorksKeys IsNot Nothing Then
                Price_PurchaseNotUpdateByContractor = Price_PurchaseNotUpdateByContractor
                Exit Property
            End If

            If IsFolder Then Value = 0

            Using Values As ValuesDefinition = CreateValuesDefinition()

                ' Three cases follow. A zero production zeroes the purchase price. A zero purchase
                ' price is back-computed from the stored RateFG, so 110 with RateFG 10 gives 100.
                ' Otherwise the purchase price stays and RateFG is re-derived, so purchase 100
                ' with production 120 gives 20.
                Values.Add("Price_Production", GetPrice_Rounded(Value))
                If Values(Values.IndexOf("Price_Production")).ToDouble() = 0 Then
                    Values.Add("Price_Purchase", CDbl(0))
                ElseIf Price_Purchase() = 0 Then
                    Dim Rate_FG As Double = 0
                    Try
                        Rate_FG = Price_RateFG
                    Catch ex As Exception

                    End Try
                    Values.Add("Price_Purchase", GetPrice_Rounded(Values(Values.IndexOf("Price_Production")).ToDouble() / (1 + (Rate_FG / 100))))
                Else
                    Values.Add("Price_RateFG", GetRate_Rounded(((Values(Values.IndexOf("Price_Production")).ToDouble() / Price_Purchase()) - 1) * 100))
                End If

                Dim Rate_Ben As Double = 0
                Try
                    Rate_Ben = Price_RateBen
                Catch ex As Exception

                End Try
                ' From production onward the chain is the same as in the purchase setter: RateBen,
                ' then VAT, then the VAT difference.
                Values.Add("Price_Unit", GetPrice_Rounded(Values(Values.IndexOf("Price_Production")).ToDouble() * (1 + (Rate_Ben / 100))))

                Dim TauxVAT As Double = 0
                Try
                    TauxVAT = GetRate()
                Catch ex As Exception

                End Try
                Values.Add("Price_UnitTTC", GetPrice_Rounded(Values(Values.IndexOf("Price_Unit")).ToDouble() * (1 + (TauxVAT / 100))))

                Values.Add("Price_UnitVAT", Values(Values.IndexOf("Price_UnitTTC")).ToDouble() - Values(Values.IndexOf("Price_Unit")).ToDouble())

                If mParent IsNot Nothing Then mParent.Update(Row("Code"), Values)
                ' Purchase price and RateFG are copied only when the branch above produced them.
                If Values.IndexOf("Price_Purchase") >= 0 Then Row("Price_Purchase") = Values(Values.IndexOf("Price_Purchase")).Value
                If Values.IndexOf("Price_RateFG") >= 0 Then Row("Price_RateFG") = Values(Values.IndexOf("Price_RateFG")).Value
                Row("Price_Production") = Values(Values.IndexOf("Price_Production")).Value
                Row("Price_Unit") = Values(Values.IndexOf("Price_Unit")).Value
                Row("Price_UnitTTC") = Values(Values.IndexOf("Price_UnitTTC")).Value
                Row("Price_UnitVAT") = Values(Values.IndexOf("Price_UnitVAT")).Value
            End Using
            UpdateTotalPrice()
        End Set
    End Property
    Public Property Price_RateBen() As Double
        Get
            Price_RateBen = Row.ToDouble("Price_RateBen")
        End Get
        Set(ByVal Value As Double)
            ' A new RateBen keeps production and rebuilds the unit and VAT-inclusive prices.
            ' Example: production 110 with RateBen 20 gives 132.
            If IsFolder Then Exit Property

            Using Values As ValuesDefinition = CreateValuesDefinition()
                Value = GetRate_Rounded(Value)
                Values.Add("Price_RateBen", Value)
                Values.Add("Price_Unit", GetPrice_Rounded(Price_Production() * (1 + (Value / 100))))

                Dim TauxVAT As Double = 0
                Try
                    TauxVAT = GetRate()
                Catch ex As Exception

                End Try
                Values.Add("Price_UnitTTC", GetPrice_Rounded(Values(Values.IndexOf("Price_Unit")).ToDouble * (1 + (TauxVAT / 100))))

                Values.Add("Price_UnitVAT", Values(Values.IndexOf("Price_UnitTTC")).ToDouble - Values(Values.IndexOf("Price_Unit")).ToDouble)

                If mParent IsNot Nothing Then mParent.Update(Row("Code"), Values)
                Row("Price_RateBen") = Values(Values.IndexOf("Price_RateBen")).Value
                Row("Price_Unit") = Values(Values.IndexOf("Price_Unit")).Value
                Row("Price_UnitTTC") = Values(Values.IndexOf("Price_UnitTTC")).Value
                Row("Price_UnitVAT") = Values(Values.IndexOf("Price_UnitVAT")).Value
            End Using
            UpdateTotalPrice()
        End Set
    End Property
    Public Property Price_Unit() As Double
        Get
            Price_Unit = Row.ToDouble("Price_Unit")
        End Get
        Set(ByVal Value As Double)
            If IsFolder Then Exit Property

            ' With no production price to compare against, the unit price is turned back into a
            ' production price through the stored RateBen, and the production setter does the
            ' rest; 132 with RateBen 20 gives 110. Otherwise production stays and RateBen is
            ' re-derived: 132 over 110 gives 20.
            If Price_Production() = 0 Then
                Price_Production = GetPrice_Rounded(Value / (1 + (Price_RateBen() / 100)))
            Else
                Using Values As ValuesDefinition = CreateValuesDefinition()
                    Value = GetPrice_Rounded(Value)
                    Values.Add("Price_Unit", Value)
                    Values.Add("Price_RateBen", GetPrice_Rounded(((Value / Price_Production()) - 1) * 100))

                    Dim TauxVAT As Double = 0
                    Try
                        TauxVAT = GetRate()
                    Catch ex As Exception

                    End Try
                    Values.Add("Price_UnitTTC", GetPrice_Rounded(Value * (1 + (TauxVAT / 100))))
                    Values.Add("Price_UnitVAT", Values(Values.IndexOf("Price_UnitTTC")).ToDouble - Value)

                    If mParent IsNot Nothing Then mParent.Update(Row("Code"), Values)
                    Row("Price_RateBen") = Values(Values.IndexOf("Price_RateBen")).Value
                    Row("Price_Unit") = Values(Values.IndexOf("Price_Unit")).Value
                    Row("Price_UnitTTC") = Values(Values.IndexOf("Price_UnitTTC")).Value
                    Row("Price_UnitVAT") = Values(Values.IndexOf("Price_UnitVAT")).Value
                End Using
                UpdateTotalPrice()
            End If
        End Set
    End Property
    Public Property Price_CodeVAT() As Integer
        Get
            Price_CodeVAT = Row.ToInteger("Price_CodeVAT")
        End Get
        Set(ByVal Value As Integer)
            If IsFolder Then Exit Property

            ' The local named Price_UnitTTC holds the VAT rate of the new code, not a price. The
            ' new VAT-inclusive price is the current unit price raised by that rate, and a failing
            ' lookup counts as 0.
            Using Values As ValuesDefinition = CreateValuesDefinition()
                Values.Add("Price_CodeVAT", Value)

                Dim Price_UnitTTC As Double = 0
                Try
                    Price_UnitTTC = GetRate(Value)
                Catch ex As Exception

                End Try
                Values.Add("Price_UnitTTC", GetPrice_Rounded(Price_Unit() * (1 + (Price_UnitTTC / 100))))
                Values.Add("Price_UnitVAT", Values(Values.IndexOf("Price_UnitTTC")).ToDouble() - Price_Unit())

                If mParent IsNot Nothing Then
                    Dim Code_Buildingcontract As String
                    mParent.Update(Row("Code"), Values)
                    ' Row still holds the old VAT code while this block runs, so Price_CodeVAT
                    ' returns the old code. The line's totals are first withdrawn from the parent
                    ' and building-contract sums under the old code, then added back under the new
                    ' one, because UpdateParentPrice receives a VAT code with each amount.
                    If Value <> Price_CodeVAT Then
                        Code_Buildingcontract = BuildingContract_Code
                        mParent.UpdateParentPrice(Row("Code"), Price_CodeVAT, -Price_Total, -Price_TotalTTC, -BuildingContract_Price_Total_Reserved, -BuildingContract_Price_TotalTTC_Reserved)

                        If Code_Buildingcontract.Length > 0 AndAlso mParent.Parent.BuildingContract IsNot Nothing Then mParent.Parent.BuildingContract.UpdateParentPrice(Code_Buildingcontract, Price_CodeVAT, -BuildingContract_Price_Total, -BuildingContract_Price_TotalTTC, -BuildingContract_Price_Total_Reserved, -BuildingContract_Price_TotalTTC_Reserved)
                        mParent.UpdateParentPrice(Row("Code"), Value, Price_Total, Price_TotalTTC, BuildingContract_Price_Total_Reserved, BuildingContract_Price_TotalTTC_Reserved)
                        If Code_Buildingcontract.Length > 0 AndAlso mParent.Parent.BuildingContract IsNot Nothing Then mParent.Parent.BuildingContract.UpdateParentPrice(Code_Buildingcontract, Value, BuildingContract_Price_Total, BuildingContract_Price_TotalTTC, BuildingContract_Price_Total_Reserved, BuildingContract_Price_TotalTTC_Reserved)
                    End If

                End If
                Row("Price_CodeVAT") = Values(Values.IndexOf("Price_CodeVAT")).Value
                Row("Price_UnitTTC") = Values(Values.IndexOf("Price_UnitTTC")).Value
                Row("Price_UnitVAT") = Values(Values.IndexOf("Price_UnitVAT")).Value
            End Using
            ' Totals are recomputed with the new rate, and only their difference is sent up.
            UpdateTotalPrice()
        End Set
    End Property
    ''' <summary>
    ''' Rate of the VAT code currently stored on the line.
    ''' </summary>
    Public Function GetRate() As Double Implements IElementPriceRate.GetRate
        Return GetRate(Price_CodeVAT)
    End Function
    ''' <summary>
    ''' Looks the code up in the estimate's VAT table, returning 0 when there is no table. Callers
    ''' in this class also wrap the call in Try and treat a failure as a rate of 0.
    ''' </summary>
    Public Function GetRate(ByVal CodeVAT As Integer) As Double
        If mSaleEstimates.VATs IsNot Nothing Then Return mSaleEstimates.VATs.GetRate(CodeVAT)
        Return 0
    End Function

    Public ReadOnly Property Price_UnitVAT() As Double
        Get
            Price_UnitVAT = Row.ToDouble("Price_UnitVAT")
        End Get
    End Property
    Public Property Price_UnitTTC() As Double
        Get
            Price_UnitTTC = Row.ToDouble("Price_UnitTTC")
        End Get
        Set(ByVal Value As Double)
            If IsFolder Then Exit Property

            ' Setting the VAT-inclusive price works backwards: to the unit price through the VAT
            ' rate, and then RateBen is re-derived against production. Example: 158.4 with VAT 20
            ' gives unit 132, and with production 110 RateBen becomes 20.
            Dim TauxVAT As Double = 0
            Try
                TauxVAT = GetRate()
            Catch ex As Exception

            End Try
            If Price_Production = 0 Then
                ' With zero production, the value is brought down through both rates and handed to
                ' the production setter: 158.4 becomes 132, then 110 with RateBen 20.
                Price_Production = GetPrice_Rounded(GetPrice_Rounded(Value / (1 + (TauxVAT / 100))) / (1 + (Price_RateBen() / 100)))
            Else
                Using Values As ValuesDefinition = CreateValuesDefinition()
                    Values.Add("Price_UnitTTC", GetPrice_Rounded(Value))
                    Values.Add("Price_Unit", GetPrice_Rounded(Values(Values.IndexOf("Price_UnitTTC")).ToDouble / (1 + (TauxVAT / 100))))
                    Values.Add("Price_UnitVAT", Values(Values.IndexOf("Price_UnitTTC")).ToDouble - Values(Values.IndexOf("Price_Unit")).ToDouble)
                    Values.Add("Price_RateBen", GetRate_Rounded(((Values(Values.IndexOf("Price_Unit")).ToDouble / Price_Production) - 1) * 100))
                    If mParent IsNot Nothing Then mParent.Update(Row("Code"), Values)
                    Row("Price_RateBen") = Values(Values.IndexOf("Price_RateBen")).Value
                    Row("Price_Unit") = Values(Values.IndexOf("Price_Unit")).Value
                    Row("Price_UnitTTC") = Values(Values.IndexOf("Price_UnitTTC")).Value
                    Row("Price_UnitVAT") = Values(Values.IndexOf("Price_UnitVAT")).Value
                End Using
                UpdateTotalPrice()
            End If
        End Set
    End Property
    Public Property BuildingContract_Weighting() As Double
        Get
            BuildingContract_Weighting = Row.ToDouble("BuildingContract_Weighting")
        End Get
        Set(ByVal Value As Double)
            If IsFolder Then Exit Property

            ' Weighting is rounded like a rate and only affects the totals of reserved lines,
            ' computed in UpdateTotalPrice.
            Value = GetRate_Rounded(Value)
            If Parent IsNot Nothing Then mParent.Update(Row("Code"), "BuildingContract_Weighting", Value)
            Row("BuildingContract_Weighting") = Value
            UpdateTotalPrice()
        End Set
    End Property

    'Informations sur les quantites
    Public Property Formula() As String
        Get
            Formula = CStr(Row("Formula"))
        End Get
        Set(ByVal Value As String)
            ' An empty formula gives 0; otherwise the library Formula class evaluates the text and
            ' the result is rounded for the line's unit. Quantity is that value plus
            ' Quantity_Location, and Quantity_Total applies Quantity_Multiple through
            ' Generals.GetMultiple before being rounded again. Example: a formula value of 6 and a
            ' location of 4 give a quantity of 10.
            If IsFolder Then Exit Property

            Using Values As ValuesDefinition = CreateValuesDefinition()

                'Touts ces calculs sont réalisés les métrés sont pris en compte
                Values.Add("Formula", Value)
                Dim Formula_Value As Double = 0

                If Len(Value) = 0 Then
                    Values.Add("Quantity_Formula", CDbl(0))
                Else
                    Dim Calcul As ObvaNex.Library.Formula = New ObvaNex.Library.Formula(Value)
                    Calcul.Calcul()
                    Formula_Value = GetQuantity_Rounded(CDbl(Calcul.Value))
                End If

                Values.Add("Quantity_Formula", Formula_Value)
                Formula_Value = Formula_Value + Quantity_Location()
                Values.Add("Quantity", Formula_Value)

                Dim Multi As Double = ObvaNex.Library.Generals.GetDouble(Row("Quantity_Multiple"))
                Values.Add("Quantity_Total", GetQuantity_Rounded(ObvaNex.Library.Generals.GetMultiple(Formula_Value, Multi)))

                If Parent IsNot Nothing Then mParent.Update(Row("Code"), Values)
                Row("Formula") = Values(Values.IndexOf("Formula")).Value
                Row("Quantity_Formula") = Values(Values.IndexOf("Quantity_Formula")).Value
                Row("Quantity") = Values(Values.IndexOf("Quantity")).Value
                Row("Quantity_Total") = Values(Values.IndexOf("Quantity_Total")).Value

            End Using
            ' Row already holds the new Quantity_Total here, so the linked article and work
            ' quantities are scaled from it before the totals are recomputed.
            UpdateQuantityLinks()
            UpdateTotalPrice()
        End Set
    End Property
    Public ReadOnly Property Quantity_Formula() As Double
        Get
            Quantity_Formula = Row.ToDouble("Quantity_Formula")
        End Get
    End Property
    Public Property Quantity_Location() As Double
        Get
            Quantity_Location = Row.ToDouble("Quantity_Location")
        End Get
        Set(ByVal Value As Double)
            ' When quantitative links exist, the given value is ignored and replaced by the sum of
            ' their Quantity_Total values. Example: links of 3 and 2 in the line's unit give 5.
            If IsFolder Then Exit Property

            Using Values As ValuesDefinition = CreateValuesDefinition()
                'Touts ces calculs sont réalisés les métrés sont pris en compte
                Dim Quantite As Double
                Dim Quantite_Total As Double
                Dim IdxQuantity As Integer
                Dim Quantitys() As ObvaNex.Library.KeyDefinition2
                Dim Quantity_Quantitative As Double
                Dim Quantity_Quantitative_Unit As String

                If mQuantitativeLink IsNot Nothing AndAlso mQuantitativeLink.Count > 0 Then
                    Value = 0
                    Quantitys = mQuantitativeLink.Keys
                    For IdxQuantity = 0 To Quantitys.Length - 1

                        Quantity_Quantitative = CDbl(mParent.sDataQuantitativeLink.Rows(CStr(Row("Code")), Quantitys(IdxQuantity).Code, Quantitys(IdxQuantity).Code2, "Quantity_Total"))
                        ' A link with a non-empty first code is converted from its quantitative
                        ' item's unit to this line's unit; one with an empty code is added as is.
                        If Quantitys(IdxQuantity).Code.Length > 0 Then
                            Quantity_Quantitative_Unit = mParent.Parent.Quantitative.GetStringValue(Quantitys(IdxQuantity).Code, "Unit")
                            Value = Value + mParent.Parent.Dimensions.ConvertQuantity2(Quantity_Quantitative_Unit, Me.Unit, Quantity_Quantitative)
                        Else
                            Value = Value + Quantity_Quantitative
                        End If
                    Next
                End If

                Values.Add("Quantity_Location", Value)

                ' Quantity is rebuilt from the stored formula part plus the new location part, and
                ' then the multiple is applied.
                Quantite_Total = Quantity_Formula() + Value
                Values.Add("Quantity", Quantite_Total)

                Quantite = Quantity_Multiple()
                Values.Add("Quantity_Total", GetQuantity_Rounded(ObvaNex.Library.Generals.GetMultiple(Quantite_Total, Quantite)))

                If Parent IsNot Nothing Then mParent.Update(Row("Code"), Values)
                Row("Quantity_Location") = Values(Values.IndexOf("Quantity_Location")).Value
                Row("Quantity") = Values(Values.IndexOf("Quantity")).Value
                Row("Quantity_Total") = Values(Values.IndexOf("Quantity_Total")).Value
            End Using
            UpdateQuantityLinks()
            UpdateTotalPrice()
        End Set
    End Property
    Public ReadOnly Property Quantity() As Double
        Get
            Quantity = Row.ToDouble("Quantity")
        End Get
    End Property
    Public Property Quantity_Multiple() As Double
        Get
            ' Guards against rows that lack the column; CheckRow normally adds it.
            If Not Row.ContainsKey("Quantity_Multiple") Then Return 0
            Quantity_Multiple = CDbl(Row("Quantity_Multiple"))
        End Get
        Set(ByVal Value As Double)
            If IsFolder Then Exit Property

            Using Values As ValuesDefinition = CreateValuesDefinition()
                Values.Add("Quantity_Multiple", Value)
                ' Only the total changes: the existing Quantity goes through GetMultiple with the
                ' new multiple, and then linked quantities and totals follow.
                Values.Add("Quantity_Total", GetQuantity_Rounded(ObvaNex.Library.Generals.GetMultiple(Quantity, Value)))
                If Parent IsNot Nothing Then mParent.Update(Row("Code"), Values)
                Row("Quantity_Multiple") = Values(Values.IndexOf("Quantity_Multiple")).Value
                Row("Quantity_Total") = Values(Values.IndexOf("Quantity_Total")).Value
            End Using
            UpdateQuantityLinks()
            UpdateTotalPrice()
        End Set
    End Property
    Public ReadOnly Property Quantity_Total() As Double
        Get
            Quantity_Total = Row.ToDouble("Quantity_Total")
        End Get
    End Property

    'Informations générales sur les prix de la soumission
    Public ReadOnly Property Price_Total() As Double
        Get
            Price_Total = Row.ToDouble("Price_Total")
        End Get
    End Property
    Public ReadOnly Property Price_TotalVAT() As Double
        Get
            Price_TotalVAT = Row.ToDouble("Price_TotalVAT")
        End Get
    End Property
    Public ReadOnly Property Price_TotalTTC() As Double
        Get
            Price_TotalTTC = Row.ToDouble("Price_TotalTTC")
        End Get
    End Property

    Public ReadOnly Property BuildingContract_Price_Total() As Double
        Get
            BuildingContract_Price_Total = Row.ToDouble("BuildingContract_Price_Total")
        End Get
    End Property
    Public ReadOnly Property BuildingContract_Price_TotalVAT() As Double
        Get
            BuildingContract_Price_TotalVAT = Row.ToDouble("BuildingContract_Price_TotalVAT")
        End Get
    End Property
    Public ReadOnly Property BuildingContract_Price_TotalTTC() As Double
        Get
            BuildingContract_Price_TotalTTC = Row.ToDouble("BuildingContract_Price_TotalTTC")
        End Get
    End Property

    Public ReadOnly Property BuildingContract_Price_Total_Reserved() As Double
        Get
            BuildingContract_Price_Total_Reserved = Row.ToDouble("BuildingContract_Price_Total_Reserved")
        End Get
    End Property
    Public ReadOnly Property BuildingContract_Price_TotalVAT_Reserved() As Double
        Get
            BuildingContract_Price_TotalVAT_Reserved = Row.ToDouble("BuildingContract_Price_TotalVAT_Reserved")
        End Get
    End Property
    Public ReadOnly Property BuildingContract_Price_TotalTTC_Reserved() As Double
        Get
            BuildingContract_Price_TotalTTC_Reserved = Row.ToDouble("BuildingContract_Price_TotalTTC_Reserved")
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Recomputes the line's totals from Quantity_Total and Price_Unit. Only the change, new minus
    ''' old, is sent to the parent table and to the building-contract entry, so a repeated call with
    ''' nothing changed sends zeros. Reserved lines carry their weighted amount in the reserved
    ''' columns and zero elsewhere. Other lines put the same amount in both the line and the
    ''' building-contract columns and zero in the reserved ones.
    ''' </summary>
    Friend Sub UpdateTotalPrice()
        Using Values As ValuesDefinition = CreateValuesDefinition()
            Dim TauxVAT As Double = 0
            Try
                TauxVAT = GetRate()
            Catch ex As Exception

            End Try

            ' Old values are captured before anything is written, because the deltas are computed
            ' from them.
            Dim Old_Price_Total As Double = Row("Price_Total")
            Dim Old_Price_TotalTTC As Double = Row("Price_TotalTTC")
            Dim Old_BuildingContract_Price_Total As Double = Row("BuildingContract_Price_Total")
            Dim Old_BuildingContract_Price_TotalTTC As Double = Row("BuildingContract_Price_TotalTTC")

            Dim Old_BuildingContract_Price_Total_Reserved As Double = Row("BuildingContract_Price_Total_Reserved")
            Dim Old_BuildingContract_Price_TotalTTC_Reserved As Double = Row("BuildingContract_Price_TotalTTC_Reserved")

            ' Example: a quantity total of 4 and a unit price of 132 give 528. With VAT 20 the
            ' VAT-inclusive total is 633.6 and the VAT part 105.6.
            Dim Price_Total_NotVAT As Double = GetPrice_Rounded(Quantity_Total() * Price_Unit())

            If BuildingContract_Reserved Then

                ' For reserved lines the amount is first raised by the weighting: 528 with
                ' weighting 10 gives 580.8, or 696.96 including VAT.
                Dim Price_Total_NotVAT_Weighting As Double = GetPrice_Rounded(Price_Total_NotVAT * (1 + (GetRate_Rounded(BuildingContract_Weighting) / 100)))
                Dim Price_Total_TTC_Weighting As Double = GetPrice_Rounded(Price_Total_NotVAT_Weighting * (1 + (TauxVAT / 100)))

                Values.Add("Price_Total", CDbl(0))
                Values.Add("Price_TotalTTC", CDbl(0))
                Values.Add("Price_TotalVAT", CDbl(0))

                Values.Add("BuildingContract_Price_Total", CDbl(0))
                Values.Add("BuildingContract_Price_TotalVAT", CDbl(0))
                Values.Add("BuildingContract_Price_TotalTTC", CDbl(0))

                Values.Add("BuildingContract_Price_Total_Reserved", Price_Total_NotVAT_Weighting)
                Values.Add("BuildingContract_Price_TotalTTC_Reserved", Price_Total_TTC_Weighting)
                Values.Add("BuildingContract_Price_TotalVAT_Reserved", Price_Total_TTC_Weighting - Price_Total_NotVAT_Weighting)

            Else
                Dim Price_Total_TTC As Double = GetPrice_Rounded(Price_Total_NotVAT * (1 + (TauxVAT / 100)))

                Values.Add("Price_Total", Price_Total_NotVAT)
                Values.Add("Price_TotalTTC", Price_Total_TTC)
                Values.Add("Price_TotalVAT", Price_Total_TTC - Price_Total_NotVAT)

                Values.Add("BuildingContract_Price_Total", Price_Total_NotVAT)
                Values.Add("BuildingContract_Price_TotalTTC", Price_Total_TTC)
                Values.Add("BuildingContract_Price_TotalVAT", Price_Total_TTC - Price_Total_NotVAT)

                Values.Add("BuildingContract_Price_Total_Reserved", CDbl(0))
                Values.Add("BuildingContract_Price_TotalTTC_Reserved", CDbl(0))
                Values.Add("BuildingContract_Price_TotalVAT_Reserved", CDbl(0))
            End If

            Dim Code_Buildingcontract As String

            ' A detached line only updates its Row and sends no deltas.
            If mParent IsNot Nothing Then mParent.Update(Row("Code"), Values)
            Row("Price_Total") = Values(Values.IndexOf("Price_Total")).Value
            Row("Price_TotalVAT") = Values(Values.IndexOf("Price_TotalVAT")).Value
            Row("Price_TotalTTC") = Values(Values.IndexOf("Price_TotalTTC")).Value

            Row("BuildingContract_Price_Total") = Values(Values.IndexOf("BuildingContract_Price_Total")).Value
            Row("BuildingContract_Price_TotalVAT") = Values(Values.IndexOf("BuildingContract_Price_TotalVAT")).Value
            Row("BuildingContract_Price_TotalTTC") = Values(Values.IndexOf("BuildingContract_Price_TotalTTC")).Value

            Row("BuildingContract_Price_Total_Reserved") = Values(Values.IndexOf("BuildingContract_Price_Total_Reserved")).Value
            Row("BuildingContract_Price_TotalVAT_Reserved") = Values(Values.IndexOf("BuildingContract_Price_TotalVAT_Reserved")).Value
            Row("BuildingContract_Price_TotalTTC_Reserved") = Values(Values.IndexOf("BuildingContract_Price_TotalTTC_Reserved")).Value

            If mParent IsNot Nothing Then

                ' Deltas go to the parent together with the current VAT code; for example, a total
                ' going from 500 to 528 sends +28.
                mParent.UpdateParentPrice(Row("Code"), Price_CodeVAT, Values(Values.IndexOf("Price_Total")).Value - Old_Price_Total, Values(Values.IndexOf("Price_TotalTTC")).Value - Old_Price_TotalTTC, Values(Values.IndexOf("BuildingContract_Price_Total_Reserved")).Value - Old_BuildingContract_Price_Total_Reserved, Values(Values.IndexOf("BuildingContract_Price_TotalTTC_Reserved")).Value - Old_BuildingContract_Price_TotalTTC_Reserved)

                Code_Buildingcontract = BuildingContract_Code
                ' The building-contract entry only receives deltas when the line has a full code
                ' and the estimate has a building-contract table.
                If Code_Buildingcontract.Length > 0 AndAlso mParent.Parent.BuildingContract IsNot Nothing Then mParent.Parent.BuildingContract.UpdateParentPrice(Code_Buildingcontract, Price_CodeVAT, Values(Values.IndexOf("BuildingContract_Price_Total")).Value - Old_BuildingContract_Price_Total, Values(Values.IndexOf("BuildingContract_Price_TotalTTC")).Value - Old_BuildingContract_Price_TotalTTC, Values(Values.IndexOf("BuildingContract_Price_Total_Reserved")).Value - Old_BuildingContract_Price_Total_Reserved, Values(Values.IndexOf("BuildingContract_Price_TotalTTC_Reserved")).Value - Old_BuildingContract_Price_TotalTTC_Reserved)

            End If

        End Using


    End Sub
    ''' <summary>
    ''' Pushes this line's new Quantity_Total down to every linked article and work. Each overload
    ''' does nothing when the result is unchanged.
    ''' </summary>
    Friend Sub UpdateQuantityLinks()
        Dim ArticleLink As EstimatedSpecification_Articles_Link
        Dim WorkLink As EstimatedSpecification_Works_Link

        If mArticlesLink IsNot Nothing AndAlso mArticlesLink.Count > 0 Then
            For Each ArticleLink In mArticlesLink.Links()
                UpdateQuantityLinks(ArticleLink)
            Next
        End If

        If mWorksLink IsNot Nothing AndAlso mWorksLink.Count > 0 Then
            For Each WorkLink In mWorksLink.Links()
                UpdateQuantityLinks(WorkLink)
            Next
        End If


    End Sub
    ''' <summary>
    ''' Link quantity is per unit of this line, so the new link total is link quantity x
    ''' Quantity_Total, rounded for the article's unit. Undo rows are recorded before the link and
    ''' the article change. The article's overall quantity is adjusted by the difference only: link
    ''' quantity 2 and line total 5 give 10, and if the link held 8 and the article 30, the article
    ''' becomes 32.
    ''' </summary>
    Friend Sub UpdateQuantityLinks(ByRef ForLink As EstimatedSpecification_Articles_Link)
        Dim Quantity As Double
        Dim Unit As String

        If mParent Is Nothing Then Exit Sub
        ' Articles with no Unit value are skipped.
        If mParent.Parent.Articles.sData.Rows(ForLink.CodeArticle, "Unit") Is Nothing Then Exit Sub

        Unit = mParent.Parent.Articles.GetStringValue(ForLink.CodeArticle, "Unit")
        Quantity = mParent.Parent.Plugin.ArroundQuantity.GetRounded(ForLink.Quantity * Quantity_Total, Unit)
        ' Equal totals mean no write and no undo entry.
        If Quantity = ForLink.Quantity_Total Then Exit Sub

        mParent.Parent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Modified, TableOfSaleEstimates.Name.SaleEstimates, TableOfSaleEstimates.Name.Articles, ForLink.Code, ForLink.CodeArticle, "", ForLink.GetRow))
        mArticlesLink.sData.Update(ForLink.Code, ForLink.CodeArticle, "Quantity_Total", Quantity)

        Dim Article As ArticleDefinition = mParent.Parent.Articles(ForLink.CodeArticle)
        Try
            mParent.Parent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Modified, TableOfSaleEstimates.Name.Articles, Article.Code, Article.GetRow))
            Article.Quantity = Article.Quantity - ForLink.Quantity_Total + Quantity
        Finally
            If Article IsNot Nothing Then Article.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Same scaling for a work link, using the linked line's unit and adjusting its sub-work
    ''' quantity by the difference, after recording undo rows.
    ''' </summary>
    Friend Sub UpdateQuantityLinks(ByRef ForLink As EstimatedSpecification_Works_Link)
        Dim Quantity As Double
        Dim Unit As String

        If mParent Is Nothing Then Exit Sub

        Unit = mParent.GetStringValue(ForLink.CodeWork, "Unit")
        Quantity = mParent.Parent.Plugin.ArroundQuantity.GetRounded(ForLink.Quantity * Quantity_Total, Unit)
        If Quantity = ForLink.Quantity_Total Then Exit Sub

        mParent.Parent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Modified, TableOfSaleEstimates.Name.SaleEstimates, TableOfSaleEstimates.Name.SaleEstimates, ForLink.Code, ForLink.CodeWork, "", ForLink.GetRow))
        mWorksLink.sData.Update(ForLink.Code, ForLink.CodeWork, "Quantity_Total", Quantity)

        Dim SubWork As SubWorkDefinition = mParent.SubWork(ForLink.CodeWork)
        Try
            mParent.Parent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Modified, TableOfSaleEstimates.Name.Articles, SubWork.Code, SubWork.GetRow))
            SubWork.Quantity = SubWork.Quantity - ForLink.Quantity_Total + Quantity
        Finally
            If SubWork IsNot Nothing Then SubWork.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Depth of the code within the parent's hierarchy, based on its delimiter; a detached line
    ''' reports -1.
    ''' </summary>
    Public Function GetLevel() As Integer Implements IElementCode.GetLevel
        If mParent Is Nothing Then Return -1
        Return Generals.GetLevelCode(Code, mParent.CodeDelimitation)
    End Function

#Region "Gestion de l'arrondi"
    ''' <summary>
    ''' All price rounding goes through the estimate's plugin, so even a detached line needs its
    ''' SaleEstimates.
    ''' </summary>
    Private Function GetPrice_Rounded(ByVal Value As Double) As Double
        Return mSaleEstimates.Plugin.ArroundPrice.GetRounded(Value)
    End Function
    Private Function GetRate_Rounded(ByVal Value As Double) As Double
        Return mSaleEstimates.Plugin.ArroundRate.GetRounded(Value)
    End Function
    ''' <summary>
    ''' Quantities are rounded according to the unit currently stored in Row.
    ''' </summary>
    Private Function GetQuantity_Rounded(ByVal Value As Double) As Double
        Return mSaleEstimates.Plugin.ArroundQuantity.GetRounded(Value, Me.Row("Unit"))
    End Function
#End Region

    ''' <summary>
    ''' A parent-bound line gets a ValuesDefinition built on the parent table's columns; a detached
    ''' line gets one built with no columns.
    ''' </summary>
    Private Function CreateValuesDefinition() As ValuesDefinition
        If mParent Is Nothing Then Return New ValuesDefinition
        Return New ValuesDefinition(mParent.sData.Columns)
    End Function

End Class
