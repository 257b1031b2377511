' Keeps one article of a sale estimate as a Row of named fields and keeps that row in step with
' the owning ArticlesDefinition table and with the estimated specifications that use the article.
' When a parent exists, each setter first pushes the change to the parent table through Update and
' then writes the local Row. The price and quantity setters recompute Quantity_Total and
' Price_Total together and round them through the plugin's helpers. When the article is attached,
' they then pass the change in Price_Total upward through UpdatePrice or UpdateParentPrice.
' Changes to Unit and to the purchase price also recalculate the linked specifications, adding an
' undo row before each change. An article built by the second constructor has no parent, so its
' setters only edit its own row.
Imports ObvaNex.Library
Imports ObvaNex.Library.Translation

<Microsoft.VisualBasic.ComClass()> Public Class ArticleDefinition
    Implements IElementPrice
    Implements IElementCode

    ''' <summary>
    ''' Owning article table. It is Nothing for articles made by the detached constructor, and every
    ''' setter checks it before writing to the table.
    ''' </summary>
    Private mParent As ArticlesDefinition
    ''' <summary>
    ''' Root estimate, which supplies the rounding plugin, the undo list, the article keys and the
    ''' specifications. Dispose does not clear it.
    ''' </summary>
    Friend mSaleEstimates As SaleEstimates_Class
    ''' <summary>
    ''' Contractor links for this article. The detached constructor never sets it, and a failed
    ''' build leaves it Nothing, so callers of ContractorsLink must allow for Nothing.
    ''' </summary>
    Private mContractorsLink As Article_Contractors_Links
    ''' <summary>
    ''' Field store shared with the parent table's Update calls. Reading values through Item3 and
    ''' Item4 relies on CheckRow having added every key first.
    ''' </summary>
    Friend Row As Row
    ''' <summary>
    ''' Read once per instance from the translator. CheckRow uses it as the fallback unit, and the
    ''' Unit setter forces it on folders.
    ''' </summary>
    Private ReadOnly default_Unit As String = GeneralsMat.Translator.GetDefaultUnit

    ''' <summary>
    ''' Builds an article over an existing row of the parent table. Parent, Row and a non-empty Code
    ''' are required, and each missing one raises a translated parameter error.
    ''' </summary>
    Friend Sub New(ByRef Parent As ArticlesDefinition, ByRef Row As Library.Row)
        If Parent Is Nothing Then Throw New ExceptionTranslated(Message.STR_Param_not_valid, "Parent")
        If Row Is Nothing Then Throw New ExceptionTranslated(Message.STR_Param_not_valid, "Row")
        If Len(Row("Code")) = 0 Then Throw New ExceptionTranslated(Message.STR_Param_not_valid, "Code")

        Me.mParent = Parent
        ' The root estimate is taken from the parent table, so an attached article always shares
        ' its parent's estimate.
        Me.mSaleEstimates = Parent.Parent

        Me.Row = Row

        ' Defaults must be filled before the contractor links are built, because that constructor
        ' receives this article.
        Call CheckRow()
        ' A failure while building the links is swallowed and leaves ContractorsLink as Nothing
        ' instead of aborting the construction.
        Try
            Me.mContractorsLink = New Article_Contractors_Links(Me)
        Catch ex As Exception
            Me.mContractorsLink = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Builds a detached article, for example as a copy, with the given Code and every other field
    ''' copied from CopyFromRow. Fields missing from the source get their defaults from CheckRow.
    ''' </summary>
    Friend Sub New(ByRef SaleEstimates As SaleEstimates_Class, ByVal Code As String, ByRef CopyFromRow As Library.Row)
        If Len(Code) = 0 Then Throw New ExceptionTranslated(Message.STR_Param_not_valid, "Code")
        If SaleEstimates Is Nothing Then Throw New ExceptionTranslated(Message.STR_Param_not_valid, "SaleEstimates")


        Me.mSaleEstimates = SaleEstimates
        ' Without a parent, Update is never called, prices are not propagated, GetLevel returns -1
        ' and GetCodeProperty returns Nothing.
        Me.mParent = Nothing

        Me.Row = New Row
        Me.Row.Add1("Code", Code)
        If CopyFromRow Is Nothing = False AndAlso CopyFromRow.Count > 0 Then
            Dim tmp_Keys() As String = CopyFromRow.Keys
            For j As Integer = 0 To tmp_Keys.Length - 1 Step 1
                ' The source's Code is skipped so that the new Code added above is kept and not
                ' overwritten.
                If tmp_Keys(j) <> "Code" Then
                    Me.Row.Add(tmp_Keys(j), CopyFromRow.Item(tmp_Keys(j)))
                End If
            Next
        End If
        Call CheckRow()
    End Sub

    ''' <summary>
    ''' Releases the row and the contractor links and clears the link to the parent. After this
    ''' call, any property access would fail because Row is Nothing.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Me.Row Is Nothing = False Then
            Me.Row.Dispose()
            Me.Row = Nothing
        End If

        If Me.mContractorsLink Is Nothing = False Then
            Me.mContractorsLink.Dispose()
            Me.mContractorsLink = Nothing
        End If

        Me.mParent = Nothing

        System.GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Adds only the keys that are absent, so values already in the row are kept. HiddenPrice
    ''' starts True, the other flags start False, texts start empty and numbers start at 0.
    ''' </summary>
    Private Sub CheckRow()
        If Me.Row.ContainsKey("CodeLibrary") = False Then Me.Row.Add1("CodeLibrary", "")
        If Me.Row.ContainsKey("Reference") = False Then Me.Row.Add1("Reference", "")
        If Me.Row.ContainsKey("Title") = False Then Me.Row.Add1("Title", "")
        If Me.Row.ContainsKey("Description") = False Then Me.Row.Add1("Description", "")

        If Me.Row.ContainsKey("Hidden") = False Then Me.Row.Add4("Hidden", False)
        If Me.Row.ContainsKey("HiddenCode") = False Then Me.Row.Add4("HiddenCode", False)
        If Me.Row.ContainsKey("Unit") = False Then Me.Row.Add1("Unit", default_Unit)
        If Me.Row.ContainsKey("HiddenPrice") = False Then Me.Row.Add4("HiddenPrice", True)
        If Me.Row.ContainsKey("Price_Purchase") = False Then Me.Row.Add3("Price_Purchase", 0)
        If Me.Row.ContainsKey("HiddenQty") = False Then Me.Row.Add4("HiddenQty", False)
        If Me.Row.ContainsKey("Labor") = False Then Me.Row.Add4("Labor", False)

        If Me.Row.ContainsKey("Quantity_Multiple") = False Then Me.Row.Add3("Quantity_Multiple", 0)
        If Me.Row.ContainsKey("Quantity") = False Then Me.Row.Add3("Quantity", 0)
        If Me.Row.ContainsKey("Quantity_Total") = False Then Me.Row.Add3("Quantity_Total", 0)
        If Me.Row.ContainsKey("Price_Total") = False Then Me.Row.Add3("Price_Total", 0)
    End Sub

    Public ReadOnly Property ContractorsLink() As Article_Contractors_Links
        Get
            Return Me.mContractorsLink
        End Get
    End Property

    Public Function ToObject() As Object
        Return Me
    End Function

    ''' <summary>
    ''' Looks up the Code object in the parent table by this article's code, or returns Nothing when
    ''' the article is detached.
    ''' </summary>
    Public Function GetCodeProperty() As Library.Code Implements IElementCode.GetCodeProperty
        If Me.mParent Is Nothing Then Return Nothing
        Return Me.mParent.GetCodeProperty(Me.Row("Code"))
    End Function

    Public Function GetRow() As Library.Row Implements IElementCode.GetRow
        Return Me.Row
    End Function

    ''' <summary>
    ''' An article is a folder when Generals.IsFolder decides so from all article keys and the code
    ''' delimiter. Folders have their unit, quantity and price fields forced by the setters.
    ''' </summary>
    Public ReadOnly Property IsFolder() As Boolean Implements IElementCode.IsFolder
        Get
            If Me.mSaleEstimates Is Nothing Then Return False

            Return Generals.IsFolder(Me.mSaleEstimates.Articles.Keys, Me.Row("Code"), Me.mSaleEstimates.Articles.CodeDelimitation)
        End Get
    End Property


    ''' <summary>
    ''' Interface view of the parent, returned untyped for IElementCode.
    ''' </summary>
    Private ReadOnly Property IElementCode_Parent() As Object Implements Library.IElementCode.Parent
        Get
            Return Me.mParent
        End Get
    End Property

    Public ReadOnly Property Parent() As ArticlesDefinition
        Get
            Return Me.mParent
        End Get
    End Property

    Public ReadOnly Property Code() As String Implements IElementCode.Code
        Get
            Return Me.Row("Code")
        End Get
    End Property

    Public ReadOnly Property CodeLibrary() As String Implements IElementPrice.CodeLibrary
        Get
            Return Me.Row("CodeLibrary")
        End Get
    End Property

    Public Property Reference() As String Implements IElementPrice.Reference
        Get
            Return Me.Row("Reference")
        End Get
        Set(ByVal value As String)
            ' The parent table is updated before the local row. The same order is used by every
            ' setter below.
            If Me.mParent Is Nothing = False Then
                Me.mParent.Update(Me.Row("Code"), "Reference", value)
            End If
            Me.Row("Reference") = value
        End Set
    End Property

    Public Property Title() As String Implements IElementPrice.Title
        Get
            Return Me.Row("Title")
        End Get
        Set(ByVal value As String)
            If Me.mParent Is Nothing = False Then
                Me.mParent.Update(Me.Row("Code"), "Title", value)
            End If
            Me.Row("Title") = value
        End Set
    End Property

    Public Property Description() As String Implements IElementPrice.Description
        Get
            Return Me.Row("Description")
        End Get
        Set(ByVal value As String)
            If Me.mParent Is Nothing = False Then
                Me.mParent.Update(Me.Row("Code"), "Description", value)
            End If
            Me.Row("Description") = value
        End Set
    End Property

    Public Property Hidden() As Boolean Implements IElementPrice.Hidden
        Get
            Return Me.Row.Item4("Hidden")
        End Get
        Set(ByVal value As Boolean)
            If Me.mParent Is Nothing = False Then
                Me.mParent.Update(Me.Row("Code"), "Hidden", value)
            End If
            Me.Row("Hidden") = value
        End Set
    End Property

    Public Property HiddenCode() As Boolean Implements IElementPrice.HiddenCode
        Get
            Return Me.Row.Item4("HiddenCode")
        End Get
        Set(ByVal value As Boolean)
            If Me.mParent Is Nothing = False Then
                Me.mParent.Update(Me.Row("Code"), "HiddenCode", value)
            End If
            Me.Row("HiddenCode") = value
        End Set
    End Property

    Public Property HiddenQty() As Boolean Implements IElementPrice.HiddenQty
        Get
            Return Me.Row.Item4("HiddenQty")
        End Get
        Set(ByVal value As Boolean)
            ' Folders can never hide their quantity, whatever value is passed in.
            If Me.IsFolder Then value = False
            If Me.Parent Is Nothing = False Then
                Me.mParent.Update(Me.Row("Code"), "HiddenQty", value)
            End If
            Me.Row("HiddenQty") = value
        End Set
    End Property

    Public Property HiddenPrice() As Boolean Implements IElementPrice.HiddenPrice
        Get
            Return Me.Row.Item4("HiddenPrice")
        End Get
        Set(ByVal value As Boolean)
            If Me.mParent Is Nothing = False Then
                Me.mParent.Update(Me.Row("Code"), "HiddenPrice", value)
            End If
            Me.Row("HiddenPrice") = value
        End Set
    End Property

    Public Property Labor() As Boolean
        Get
            Return Me.Row.Item4("Labor")
        End Get
        Set(ByVal value As Boolean)
            ' Folders are never labour items.
            If Me.IsFolder Then value = False
            If Me.Parent Is Nothing = False Then
                Me.mParent.Update(Me.Row("Code"), "Labor", value)
            End If
            Me.Row("Labor") = value
        End Set
    End Property

    Public Property Unit() As String
        Get
            Return Me.Row("Unit")
        End Get
        Set(ByVal value As String)
            ' Folders always keep the default unit.
            If Me.IsFolder Then value = Me.default_Unit
            If Me.mParent Is Nothing = False Then
                Me.mParent.Update(Me.Row("Code"), "Unit", value)

                ' Collects each distinct specification whose article link changed, so each one is
                ' recalculated only once below.
                Dim tmp_SpecificationsModified As New List(Of String)

                If Me.mSaleEstimates.EstimatedSpecifications Is Nothing = False Then
                    If Me.mSaleEstimates.EstimatedSpecifications.sDataArticlesLink Is Nothing = False Then
                        ' Keys of every specification linked to this article code.
                        Dim tmp_Keys() As String = Me.mSaleEstimates.EstimatedSpecifications.sDataArticlesLink.Keys2(Me.Code)

                        If tmp_Keys Is Nothing = False AndAlso tmp_Keys.Length > 0 Then
                            For j As Integer = 0 To tmp_Keys.Length - 1 Step 1
                                Dim Qty As Double
                                ' Re-rounds each linked quantity with the new unit passed in. The
                                ' local Row("Unit") still holds the old unit at this point, so
                                ' GetQuantity_Rounded is not used here.
                                Qty = Generals.GetDouble(Me.mSaleEstimates.EstimatedSpecifications.sDataArticlesLink.Rows(tmp_Keys(j), Me.Code, "Quantity"))
                                Dim tmp_OldQty As Double = Qty
                                Qty = Me.mSaleEstimates.Plugin.ArroundQuantity.GetRounded(Qty, value)
                                ' The old quantity is recorded for undo before the link row is
                                ' overwritten.
                                Me.mSaleEstimates.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Update, TableOfSaleEstimates.Name.EstimatedSpecifications, TableOfSaleEstimates.Name.Articles, tmp_Keys(j), Me.Code, "", "Quantity", tmp_OldQty))
                                Me.mSaleEstimates.EstimatedSpecifications.sDataArticlesLink.Update(tmp_Keys(j), Me.Code, "Quantity", Qty)

                                If tmp_SpecificationsModified.Contains(tmp_Keys(j)) = False Then tmp_SpecificationsModified.Add(tmp_Keys(j))
                            Next
                        End If
                    End If
                End If

                ' Once all links are rounded, each affected specification is recalculated.
                If Me.mSaleEstimates.EstimatedSpecifications Is Nothing = False AndAlso Me.mSaleEstimates.EstimatedSpecifications.Count > 0 AndAlso tmp_SpecificationsModified.Count > 0 Then
                    For j As Integer = 0 To tmp_SpecificationsModified.Count - 1 Step 1
                        With Me.mSaleEstimates.EstimatedSpecifications.Item(tmp_SpecificationsModified(j))
                            Me.mSaleEstimates.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Update, TableOfSaleEstimates.Name.EstimatedSpecifications, .Code, .GetRow))
                            ' Assigning Formula to itself runs its setter again, so the
                            ' specification recalculates with the re-rounded link quantities. Its
                            ' previous row was saved to undo just above.
                            .Formula = .Formula
                        End With
                    Next

                    tmp_SpecificationsModified.Clear()
                End If
            End If
            ' The local unit is written last, after the parent table and the specifications have
            ' been updated.
            Me.Row("Unit") = value
        End Set
    End Property

    ''' <summary>
    ''' When attached, the article's price follows its selected contractor. If any contractor link
    ''' row for this code has Selected = True, the price of the first such row replaces the value
    ''' passed in, so a caller's value is ignored in that case.
    ''' </summary>
    Public Property Price_Purchase() As Double Implements IElementPrice.Price_Purchase
        Get
            Return Me.Row.Item3("Price_Purchase")
        End Get
        Set(ByVal value As Double)
            If Me.mParent Is Nothing = False Then
                Dim tmp_Primaries As Library.KeyDefinition2()
                Using tmp_Filters As New Library.FiltersDefinition(Me.mParent.sDataContractorsLink.Columns)
                    tmp_Filters.Add("Code", Me.Row.Item("Code"))
                    tmp_Filters.Add("Selected", True)

                    tmp_Primaries = Me.mParent.sDataContractorsLink.GetKeys(tmp_Filters)
                    If tmp_Primaries Is Nothing = False AndAlso tmp_Primaries.Length > 0 Then
                        value = Me.mParent.sDataContractorsLink.Rows(tmp_Primaries(0).Code, tmp_Primaries(0).Code2, "Price_Purchase")
                    End If
                End Using
            End If
            ' Rounding, total recalculation and propagation are left to the internal setter.
            Me.Price_PurchaseNotUpdateByContractor = value
        End Set
    End Property

    ''' <summary>
    ''' Sets the purchase price exactly as given, without the contractor override. It recomputes
    ''' Price_Total from the current Quantity_Total.
    ''' </summary>
    Friend Property Price_PurchaseNotUpdateByContractor() As Double
        Get
            Return Me.Row.Item3("Price_Purchase")
        End Get
        Set(ByVal value As Double)
            ' Folders carry no own purchase price.
            If Me.IsFolder Then value = 0

            ' The old total is captured so that only the difference is propagated. For example,
            ' with Quantity_Total 4, an old Price_Total of 8 and a new price of 2.5, if rounding
            ' leaves the numbers unchanged the new total is 10 and UpdatePrice receives 2.
            Dim tmp_Old_Price As Double = Me.Row.Item3("Price_Total")

            Using tmp_Values As Library.ValuesDefinition = Me.CreateValuesDefinition
                ' The price is rounded before the total is computed, so Price_Total is the rounded
                ' price times the quantity, rounded again.
                value = Me.GetPrice_Rounded(value)

                tmp_Values.Add("Price_Purchase", value)
                tmp_Values.Add("Price_Total", Me.GetPrice_Rounded(value * Me.Quantity_Total))

                If Me.mParent Is Nothing = False Then Me.mParent.Update(Me.Row.Item("Code"), tmp_Values)

                ' The row takes the values stored in tmp_Values after the parent update, so the
                ' table and the article hold the same numbers.
                Me.Row("Price_Purchase") = tmp_Values.Item(tmp_Values.IndexOf("Price_Purchase")).Value
                Me.Row("Price_Total") = tmp_Values.Item(tmp_Values.IndexOf("Price_Total")).Value

                ' Propagation needs the parent, because UpdatePrice reaches the specifications
                ' through Parent.Parent.
                If Me.mParent Is Nothing = False Then
                    Me.UpdatePrice(Me.Row.Item("Price_Total") - tmp_Old_Price)
                End If
            End Using
        End Set
    End Property


    ''' <summary>
    ''' Setting the base quantity recomputes Quantity_Total from it and Quantity_Multiple through
    ''' Generals.GetMultiple, rounds that total for the current unit, and prices it at the current
    ''' purchase price.
    ''' </summary>
    Public Property Quantity() As Double Implements IElementPrice.Quantity
        Get
            Return Me.Row.Item3("Quantity")
        End Get
        Protected Friend Set(ByVal value As Double)
            ' A folder's quantity is always 1.
            If Me.IsFolder Then value = 1

            Dim tmp_Old_Price As Double = Me.Row.Item3("Price_Total")
            Dim tmp_Qty_Total As Double = Me.GetQuantity_Rounded(Generals.GetMultiple(value, Me.Quantity_Multiple))

            Using tmp_Values As Library.ValuesDefinition = Me.CreateValuesDefinition
                tmp_Values.Add("Quantity", value)
                tmp_Values.Add("Quantity_Total", tmp_Qty_Total)
                tmp_Values.Add("Price_Total", Me.GetPrice_Rounded(tmp_Qty_Total * Me.Price_Purchase))

                If Me.Parent Is Nothing = False Then
                    Me.mParent.Update(Me.Row.Item("Code"), tmp_Values)
                End If

                Me.Row("Quantity") = tmp_Values.Item(tmp_Values.IndexOf("Quantity")).Value
                Me.Row("Quantity_Total") = tmp_Values.Item(tmp_Values.IndexOf("Quantity_Total")).Value
                Me.Row("Price_Total") = tmp_Values.Item(tmp_Values.IndexOf("Price_Total")).Value

                ' Unlike the purchase price setter, this passes the change in Price_Total straight
                ' to the parent table's UpdateParentPrice. Linked specifications are not
                ' recalculated here.
                If Me.mParent Is Nothing = False Then Me.Parent.UpdateParentPrice(Me.Row.Item("Code"), Me.Row.Item("Price_Total") - tmp_Old_Price)
            End Using
        End Set
    End Property

    ''' <summary>
    ''' Same recalculation as Quantity, but with the new multiple applied to the existing base
    ''' quantity.
    ''' </summary>
    Public Property Quantity_Multiple() As Double Implements IElementPrice.Quantity_Multiple
        Get
            Return Me.Row.Item3("Quantity_Multiple")
        End Get
        Set(ByVal value As Double)
            ' Folders have no multiple.
            If Me.IsFolder Then value = 0

            Dim tmp_Old_Price As Double = Me.Row.Item3("Price_Total")
            Dim tmp_Qty_Total As Double = Me.GetQuantity_Rounded(Generals.GetMultiple(Me.Quantity, value))

            Using tmp_Values As Library.ValuesDefinition = Me.CreateValuesDefinition
                tmp_Values.Add("Quantity_Multiple", value)
                tmp_Values.Add("Quantity_Total", tmp_Qty_Total)
                tmp_Values.Add("Price_Total", Me.GetPrice_Rounded(tmp_Qty_Total * Me.Price_Purchase))

                If Me.Parent Is Nothing = False Then
                    Me.mParent.Update(Me.Row.Item("Code"), tmp_Values)
                End If

                Me.Row("Quantity_Multiple") = tmp_Values.Item(tmp_Values.IndexOf("Quantity_Multiple")).Value
                Me.Row("Quantity_Total") = tmp_Values.Item(tmp_Values.IndexOf("Quantity_Total")).Value
                Me.Row("Price_Total") = tmp_Values.Item(tmp_Values.IndexOf("Price_Total")).Value

                If Me.mParent Is Nothing = False Then Me.Parent.UpdateParentPrice(Me.Row.Item("Code"), Me.Row.Item("Price_Total") - tmp_Old_Price)
            End Using
        End Set
    End Property

    ''' <summary>
    ''' Only the Quantity and Quantity_Multiple setters update this value. There is no setter of its
    ''' own.
    ''' </summary>
    Public ReadOnly Property Quantity_Total() As Double Implements IElementPrice.Quantity_Total
        Get
            Return Me.Row.Item3("Quantity_Total")
        End Get
    End Property

    ''' <summary>
    ''' Changes only through the price and quantity setters, which keep it equal to the rounded
    ''' product of Quantity_Total and Price_Purchase.
    ''' </summary>
    Public ReadOnly Property Price_Total() As Double Implements IElementPrice.Price_Total
        Get
            Return Me.Row.Item3("Price_Total")
        End Get
    End Property

    ''' <summary>
    ''' Recalculates every specification or sub-work linked to this article, then adds Diff_Total to
    ''' the parent prices. It needs an attached article, because Parent.Parent is used without a
    ''' check.
    ''' </summary>
    Friend Sub UpdatePrice(ByVal Diff_Total As Double)
        Dim tmp_Specifications As EstimatedSpecificationsDefinition = Me.Parent.Parent.EstimatedSpecifications
        Dim tmp_Keys() As String = tmp_Specifications.sDataArticlesLink.Keys2(Me.Row.Item("Code"))
        If tmp_Keys Is Nothing = False Then
            For j As Integer = 0 To tmp_Keys.Length - 1 Step 1
                ' Sub-works and ordinary specifications are different types, so each is fetched
                ' through its own accessor.
                If tmp_Specifications.IsSubWork(tmp_Keys(j)) Then
                    Using tmp_SubWork As SubWorkDefinition = tmp_Specifications.SubWork(tmp_Keys(j))
                        Me.mParent.Parent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Update, TableOfSaleEstimates.Name.EstimatedSpecifications, tmp_SubWork.Code, tmp_SubWork.GetRow))
                        ' Assigning Price_Purchase to itself runs its setter again, so the
                        ' sub-work reprices from the article's new price. Its row was saved to
                        ' undo first.
                        tmp_SubWork.Price_Purchase = tmp_SubWork.Price_Purchase
                    End Using
                Else
                    Using tmp_Row As EstimatedSpecificationDefinition = tmp_Specifications.Item(tmp_Keys(j))
                        Me.mParent.Parent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Update, TableOfSaleEstimates.Name.EstimatedSpecifications, tmp_Row.Code, tmp_Row.GetRow))
                        tmp_Row.Price_Purchase = tmp_Row.Price_Purchase
                    End Using
                End If
            Next
        End If
        ' Parent prices are updated after every linked specification has been recalculated.
        Me.Parent.UpdateParentPrice(Me.Row.Item("Code"), Diff_Total)
    End Sub

    ''' <summary>
    ''' Returns the depth of the code according to the parent's delimiter, or -1 when the article is
    ''' detached.
    ''' </summary>
    Public Function GetLevel() As Integer Implements IElementCode.GetLevel
        If Me.mParent Is Nothing Then Return -1
        Return Generals.GetLevelCode(Me.Code, Me.mParent.CodeDelimitation)
    End Function


    ''' <summary>
    ''' Price rounding comes from the estimate's plugin.
    ''' </summary>
    Private Function GetPrice_Rounded(ByVal Value As Double) As Double
        Return Me.mSaleEstimates.Plugin.ArroundPrice.GetRounded(Value)
    End Function

    ''' <summary>
    ''' Quantity rounding depends on the unit currently stored in the row.
    ''' </summary>
    Private Function GetQuantity_Rounded(ByVal Value As Double) As Double
        Return Me.mSaleEstimates.Plugin.ArroundQuantity.GetRounded(Value, Me.Row.Item("Unit"))
    End Function


    ''' <summary>
    ''' When attached, the values use the parent table's columns, so they match what its Update
    ''' expects. A detached article gets an untyped set of values.
    ''' </summary>
    Private Function CreateValuesDefinition() As Library.ValuesDefinition
        If Me.mParent Is Nothing Then Return New ValuesDefinition
        Return New ValuesDefinition(Me.mParent.sData.Columns)
    End Function
End Class
