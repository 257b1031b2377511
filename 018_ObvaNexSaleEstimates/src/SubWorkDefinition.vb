' Represents one subwork line of a sale estimate as a keyed Row, exposing its fields through the
' price, code and unit interfaces. When the instance is attached to a parent specifications
' collection, each setter first pushes the change to the parent's store with Update and then
' writes the local Row, so the two stay in step. A standalone instance built from a code skips the
' parent and has no links. Purchase price is derived from the linked articles and works, and total
' price is quantity total times purchase price. Both kinds of change cascade: price changes re-run
' the purchase-price setters of codes found through sDataWorksLink, and quantity changes rescale
' the linked items' quantity totals, recording undo rows before editing them.
Option Explicit On

Imports ObvaNex.Library
Imports ObvaNex.Library.Translation

''' <summary>
''' ComClass exposes the public members to COM clients, while the three Implements clauses let the
''' same Row-backed object serve as a price, code and unit element.
''' </summary>
<ComClass()> _
Public Class SubWorkDefinition
    Implements Library.IElementPrice
    Implements Library.IElementCode
    Implements Library.IElementUnit

    ' Classes and variables
    Private mSaleEstimates As SaleEstimates_Class
    ''' <summary>
    ''' Owning specifications collection. It is Nothing for instances built by the code-based
    ''' constructor, and parent updates, link cascades, GetCodeProperty and GetLevel all fall back
    ''' to local-only behaviour in that case.
    ''' </summary>
    Private mParent As EstimatedSpecificationsDefinition
    ''' <summary>
    ''' Holds every field value under the fixed keys that CheckRow guarantees. Getters read it
    ''' directly, and setters write it only after the parent has been updated.
    ''' </summary>
    Friend Row As Library.Row
    ''' <summary>
    ''' Built only by the parent-based constructor. It stays Nothing if its construction throws or
    ''' for standalone instances, and the price and quantity cascades then skip the works side.
    ''' </summary>
    Friend mWorksLink As EstimatedSpecification_Works_Links
    ''' <summary>
    ''' Same rules as mWorksLink, for the linked articles.
    ''' </summary>
    Friend mArticlesLink As EstimatedSpecification_Articles_Links

    ''' <summary>
    ''' Read once per instance; CheckRow uses it when the row has no Unit.
    ''' </summary>
    Private default_Unit As String = GeneralsMat.Translator.GetDefaultUnit

#Region " Default definitions"
    ''' <summary>
    ''' Drops the references to the estimate, its row and its links.
    ''' </summary>
    Public Sub Dispose() Implements Library.IElementCode.Dispose
        ' Unlike Disposable, this only drops references and leaves the Row and link objects
        ' themselves intact. The Using blocks in this class that hold a SubWorkDefinition end
        ' here.
        mParent = Nothing
        Row = Nothing
        mWorksLink = Nothing
        mArticlesLink = Nothing
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Attaches to a parent collection. It rejects a missing parent, row or code, takes the
    ''' rounding source from the parent's own Parent, and fills missing row keys. It builds the link
    ''' collections last, because their constructors receive Me and need Row and mParent already
    ''' set.
    ''' </summary>
    Public Sub New(ByRef Parent As EstimatedSpecificationsDefinition, _
                   ByRef Row As Library.Row)
        If Parent Is Nothing Then
            Throw New ExceptionTranslated(Message.Argument_EmptyOrNotIncluded, "Parent")
        End If

        If Row Is Nothing Then
            Throw New ExceptionTranslated(Message.Argument_EmptyOrNotIncluded, "Row")
        End If

        ' An empty code is rejected because every parent Update, link lookup and level calculation
        ' is keyed by it.
        If Len(Row.Item("Code")) = 0 Then
            Throw New ExceptionTranslated(Message.Argument_EmptyOrNotIncluded, "Code")
        End If

        ' Set variables
        mParent = Parent
        ' The rounding helpers read their plugins from here, so this must be set before any setter
        ' runs.
        mSaleEstimates = Parent.Parent
        Me.Row = Row

        ' Check row
        Call CheckRow()

        ' Set works links
        Try
            ' A failure to build the works links is swallowed, and the instance then behaves as if
            ' it had no linked works.
            mWorksLink = New EstimatedSpecification_Works_Links(Me)
        Catch ex As Exception
            mWorksLink = Nothing
        End Try

        ' Set articles links
        Try
            mArticlesLink = New EstimatedSpecification_Articles_Links(Me)
        Catch ex As Exception
            mArticlesLink = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' This constructor is used if you don't add more works/subworks/articles to its sName
    ''' </summary>
    ''' <param name="Code"></param>
    ''' <param name="CopyFromRow"></param>
    Public Sub New(ByRef SaleEstimates As SaleEstimates_Class, _
                   ByVal Code As String, _
                   ByRef CopyFromRow As Library.Row)

        ' Check parameters
        If Len(Code) = 0 Then
            Throw New ExceptionTranslated(Message.Argument_EmptyOrNotIncluded, "Code")
        End If
        If SaleEstimates Is Nothing Then
            Throw New ExceptionTranslated(Message.Argument_EmptyOrNotIncluded, "SaleEstimates")
        End If

        ' Set variables
        mSaleEstimates = SaleEstimates
        ' A standalone instance has no parent and no links. Its setters only touch the local Row,
        ' and Price_Purchase keeps the rounded value it is given.
        mWorksLink = Nothing
        mArticlesLink = Nothing
        mParent = Nothing

        ' Create row
        Row = New Library.Row
        ' Code is added first and skipped in the copy loop, so the given code wins over any Code
        ' in CopyFromRow. All other keys are copied as they are, before CheckRow fills whatever is
        ' still missing.
        Row.Add1("Code", Code)
        If Not CopyFromRow Is Nothing Then
            If CopyFromRow.Count > 0 Then
                Dim nKeys() As String = CopyFromRow.Keys
                For index As Integer = 0 To nKeys.Length - 1
                    If nKeys(index) <> "Code" Then Row.Add(nKeys(index), CopyFromRow.Item(nKeys(index)))
                Next
            End If
        End If

        ' Check row
        Call CheckRow()
    End Sub

    ''' <summary>
    ''' A fuller teardown than Dispose: it disposes the Row and both link collections before
    ''' dropping them, while mSaleEstimates is left set.
    ''' </summary>
    Public Sub Disposable()
        If Not Row Is Nothing Then
            Row.Dispose()
            Row = Nothing
        End If
        mParent = Nothing

        If Not mWorksLink Is Nothing Then
            mWorksLink.Dispose()
            mWorksLink = Nothing
        End If
        If Not mArticlesLink Is Nothing Then
            mArticlesLink.Dispose()
            mArticlesLink = Nothing
        End If
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Adds defaults only for absent keys, so values already present in a copied or parent row
    ''' survive. The quantity and price visibility flags default to hidden, the unit to the
    ''' translator's default, and all numbers to zero.
    ''' </summary>
    Private Sub CheckRow()
        If Not Row.ContainsKey("SubWork") Then Row.Add4("SubWork", True)
        If Not Row.ContainsKey("CodeLibrary") Then Row.Add1("CodeLibrary", "")
        If Not Row.ContainsKey("Reference") Then Row.Add1("Reference", "")
        If Not Row.ContainsKey("Title") Then Row.Add1("Title", "")
        If Not Row.ContainsKey("Description") Then Row.Add1("Description", "")
        If Not Row.ContainsKey("Hidden") Then Row.Add4("Hidden", False)
        If Not Row.ContainsKey("HiddenCode") Then Row.Add4("HiddenCode", False)
        If Not Row.ContainsKey("HiddenQty") Then Row.Add4("HiddenQty", True)
        If Not Row.ContainsKey("HiddenPrice") Then Row.Add4("HiddenPrice", True)
        If Not Row.ContainsKey("Unit") Then Row.Add1("Unit", Me.default_Unit)
        If Not Row.ContainsKey("Price_Purchase") Then Row.Add3("Price_Purchase", 0.0#)
        If Not Row.ContainsKey("Price_Total") Then Row.Add3("Price_Total", 0.0#)
        If Not Row.ContainsKey("Quantity") Then Row.Add3("Quantity", 0.0#)
        If Not Row.ContainsKey("Quantity_Multiple") Then Row.Add3("Quantity_Multiple", 0.0#)
        If Not Row.ContainsKey("Quantity_Total") Then Row.Add3("Quantity_Total", 0.0#)
    End Sub

    Public Function ToObject() As Object
        Return Me
    End Function
#End Region


#Region "Interface IElementPrice"
    ''' <summary>
    ''' Interface view of Parent; it is Nothing for a standalone instance.
    ''' </summary>
    Private ReadOnly Property ElementCode_Parent() As Object Implements Library.IElementCode.Parent
        Get
            Return mParent
        End Get
    End Property

    Public ReadOnly Property Parent() As EstimatedSpecificationsDefinition
        Get
            Return mParent
        End Get
    End Property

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

    ''' <summary>
    ''' Resolves the code through the parent, so a standalone instance yields Nothing.
    ''' </summary>
    Public Function GetCodeProperty() As Library.Code Implements IElementCode.GetCodeProperty
        If mParent Is Nothing Then Return Nothing
        Return mParent.GetCodeProperty(Row.Item("Code"))
    End Function

    Public Function GetRow() As Library.Row Implements Library.IElementCode.GetRow
        Return Row
    End Function

    Public ReadOnly Property IsFolder() As Boolean Implements Library.IElementCode.IsFolder
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property Code() As String Implements Library.IElementCode.Code
        Get
            Return Row.Item("Code")
        End Get
    End Property

    ''' <summary>
    ''' As in the other setters, the parent's store is updated before the local Row, so if Update
    ''' throws, the Row keeps its old value.
    ''' </summary>
    Public Property CodeLibrary() As String Implements Library.IElementPrice.CodeLibrary
        Get
            Return Row.Item("CodeLibrary")
        End Get
        Set(ByVal value As String)
            If Not Me.Parent Is Nothing Then
                mParent.Update(Row.Item("Code"), "CodeLibrary", value)
            End If
            Row.Item("CodeLibrary") = value
        End Set
    End Property

    Public Property Title() As String Implements Library.IElementPrice.Title
        Get
            Return Row.Item("Title")
        End Get
        Set(ByVal value As String)
            If Not mParent Is Nothing Then
                mParent.Update(Row.Item("Code"), "Title", value)
            End If
            Row.Item("Title") = value
        End Set
    End Property

    Public Property Description() As String Implements Library.IElementPrice.Description
        Get
            Return Row.Item("Description")
        End Get
        Set(ByVal value As String)
            If Not mParent Is Nothing Then
                mParent.Update(Row.Item("Code"), "Description", value)
            End If
            Row.Item("Description") = value
        End Set
    End Property

    Public Property Reference() As String Implements Library.IElementPrice.Reference
        Get
            Return Row.Item("Reference")
        End Get
        Set(ByVal value As String)
            If Not mParent Is Nothing Then
                mParent.Update(Row.Item("Code"), "Reference", value)
            End If
            Row.Item("Reference") = value
        End Set
    End Property

    ''' <summary>
    ''' Changing the unit does not recompute Quantity_Total. It only affects later quantity
    ''' rounding, because GetQuantity_Rounded reads the unit from the Row.
    ''' </summary>
    Public Property Unit() As String Implements Library.IElementUnit.Unit
        Get
            Return Row.Item("Unit")
        End Get
        Set(ByVal value As String)
            If IsFolder Then value = Me.default_Unit
            If Not mParent Is Nothing Then
                mParent.Update(Row.Item("Code"), "Unit", value)
            End If
            Row.Item("Unit") = value
        End Set
    End Property

    Public Property Hidden() As Boolean Implements Library.IElementPrice.Hidden
        Get
            Return Row.Item4("Hidden")
        End Get
        Set(ByVal value As Boolean)
            If Not mParent Is Nothing Then
                mParent.Update(Row.Item("Code"), "Hidden", value)
            End If
            Row.Item("Hidden") = value
        End Set
    End Property

    Public Property HiddenCode() As Boolean Implements Library.IElementPrice.HiddenCode
        Get
            Return Row.Item4("HiddenCode")
        End Get
        Set(ByVal value As Boolean)
            If Not mParent Is Nothing Then mParent.Update(Row.Item("Code"), "HiddenCode", value)
            Row.Item("HiddenCode") = value
        End Set
    End Property

    Public Property HiddenPrice() As Boolean Implements Library.IElementPrice.HiddenPrice
        Get
            Return Row.Item4("HiddenPrice")
        End Get
        Set(ByVal value As Boolean)
            If Not mParent Is Nothing Then mParent.Update(Row.Item("Code"), "HiddenPrice", value)
            Row.Item("HiddenPrice") = value
        End Set
    End Property

    Public Property HiddenQty() As Boolean Implements Library.IElementPrice.HiddenQty
        Get
            Return Row.Item4("HiddenQty")
        End Get
        Set(ByVal value As Boolean)
            If IsFolder Then value = True
            If Not Parent Is Nothing Then mParent.Update(Row.Item("Code"), "HiddenQty", value)
            Row.Item("HiddenQty") = value
        End Set
    End Property


    ''' <summary>
    ''' Specific of subwork, only this property is able set without verification
    ''' </summary>
    Friend Property Price_PurchaseNoVerification() As Double
        Get
            Return Row.Item3("Price_Purchase")
        End Get
        Set(ByVal value As Double)
            ' Rounded first; this is the value kept when no link keys are available to derive
            ' from.
            value = CType(GetPrice_Rounded(value), Double)

            ' Set Price_Purchase for all works and articles links
            Using mValuesDefinition As Library.ValuesDefinition = CreateValuesDefinition()

                ' Set Price_Purchase for articles in link
                Dim nArticles() As String = Nothing
                ' Link keys are gathered only when a parent exists, so standalone instances never
                ' sum links.
                If Not Parent Is Nothing AndAlso Not Me.mArticlesLink Is Nothing Then nArticles = Me.mArticlesLink.Keys
                Dim nWorks() As String = Nothing
                If Not Parent Is Nothing AndAlso Not Me.mWorksLink Is Nothing Then nWorks = Me.mWorksLink.Keys
                Dim nPrice_Purchase As Double = 0.0#
                ' When either key array exists, even an empty one, the given value is replaced by
                ' the sum of the links. For example, an article at 12.5 with link quantity 4 and a
                ' work at 30 with link quantity 2 give 50 + 60 = 110, with each product rounded
                ' before adding.
                If Not nArticles Is Nothing OrElse Not nWorks Is Nothing Then
                    If Not nArticles Is Nothing Then
                        For index As Integer = 0 To nArticles.Length - 1
                            Using mArticle As ArticleDefinition = Parent.Parent.Articles.Item(nArticles(index))
                                Using mLink As EstimatedSpecification_Articles_Link = Me.mArticlesLink.Links(nArticles(index))
                                    nPrice_Purchase += CType(GetPrice_Rounded(mArticle.Price_Purchase * mLink.Quantity), Double)
                                End Using
                            End Using
                        Next
                    End If

                    ' Set Price_Purchase for works in link
                    If Not nWorks Is Nothing Then
                        For index As Integer = 0 To nWorks.Length - 1
                            Using mSpecification As EstimatedSpecificationDefinition = Parent.Parent.EstimatedSpecifications.Item(nWorks(index))
                                Using mLink As EstimatedSpecification_Works_Link = Me.mWorksLink.Links(nWorks(index))
                                    nPrice_Purchase += CType(GetPrice_Rounded(mSpecification.Price_Purchase * mLink.Quantity), Double)
                                End Using
                            End Using
                        Next
                    End If

                    ' Set Price_Purchase
                    value = nPrice_Purchase
                End If
                mValuesDefinition.Add("Price_Purchase", value)

                ' Update sName
                If Not Parent Is Nothing Then mParent.Update(Row.Item("Code"), mValuesDefinition)
                ' Written after the parent update and taken from the values set, so the Row and
                ' the parent store receive the same value before UpdateTotalPrice runs.
                Row.Item("Price_Purchase") = mValuesDefinition(mValuesDefinition.IndexOf("Price_Purchase")).Value
            End Using

            ' Update price
            Call Me.UpdateTotalPrice()
        End Set
    End Property

    Public Property Price_Purchase() As Double Implements Library.IElementPrice.Price_Purchase
        Get
            Return Row.Item3("Price_Purchase")
        End Get
        Set(ByVal value As Double)
            ' The public setter has no check of its own and delegates entirely, so assigning any
            ' value to a linked subwork still yields the sum of its links.
            Me.Price_PurchaseNoVerification = value
        End Set
    End Property

    ''' <summary>
    ''' The setter is Friend. It stores the raw value as Quantity and the unit-rounded value as
    ''' Quantity_Total, with Price_Total = round(Quantity_Total × Price_Purchase). For example, if
    ''' the unit rounds 2.345 to 2.35 and the purchase price is 10, Price_Total is 23.5.
    ''' </summary>
    Public Property Quantity() As Double Implements Library.IElementPrice.Quantity
        Get
            Return Row.Item3("Quantity")
        End Get
        Friend Set(ByVal value As Double)
            Dim nTotal As Double = GetQuantity_Rounded(value)

            Using nValues As ValuesDefinition = CreateValuesDefinition()
                nValues.Add("Quantity", value)
                nValues.Add("Quantity_Total", nTotal)
                nValues.Add("Price_Total", GetPrice_Rounded(nTotal * Price_Purchase))
                ' All three values go to the parent in one Update call before the Row is written;
                ' the linked items are then rescaled from the new Quantity_Total.
                If Not Parent Is Nothing Then mParent.Update(Row.Item("Code"), nValues)
                Row.Item("Quantity") = nValues(nValues.IndexOf("Quantity")).Value
                Row.Item("Quantity_Total") = nValues(nValues.IndexOf("Quantity_Total")).Value
                Row.Item("Price_Total") = nValues(nValues.IndexOf("Price_Total")).Value
            End Using

            ' Update quantity total in links of articles
            Call Me.UpdateQuantityLinks()
        End Set
    End Property

    Public Property Quantity_Multiple() As Double Implements Library.IElementPrice.Quantity_Multiple
        Get
            Return Row.Item3("Quantity_Multiple")
        End Get
        Set(ByVal value As Double)
            value = 0.0#
            ' Totals come from Quantity alone, derived the same way the Quantity setter derives
            ' them, and the links are then rescaled.
            Dim nTotal As Double = GetQuantity_Rounded(Quantity)

            Using nValues As ValuesDefinition = CreateValuesDefinition()
                nValues.Add("Quantity_Multiple", value)
                nValues.Add("Quantity_Total", nTotal)
                nValues.Add("Price_Total", GetPrice_Rounded(nTotal * Price_Purchase))
                If Not Parent Is Nothing Then mParent.Update(Row.Item("Code"), nValues)
                Row.Item("Quantity_Multiple") = nValues(nValues.IndexOf("Quantity_Multiple")).Value
                Row.Item("Quantity_Total") = nValues(nValues.IndexOf("Quantity_Total")).Value
                Row.Item("Price_Total") = nValues(nValues.IndexOf("Price_Total")).Value
            End Using

            ' Update quantity total in links of articles
            Call Me.UpdateQuantityLinks()
        End Set
    End Property

    ''' <summary>
    ''' Read-only; it changes only through the Quantity and Quantity_Multiple setters.
    ''' </summary>
    Public ReadOnly Property Quantity_Total() As Double Implements Library.IElementPrice.Quantity_Total
        Get
            Return Row.Item3("Quantity_Total")
        End Get
    End Property

    Public ReadOnly Property Price_Total() As Double Implements Library.IElementPrice.Price_Total
        Get
            Return Row.Item3("Price_Total")
        End Get
    End Property

    ''' <summary>
    ''' Recomputes Price_Total from the stored Quantity_Total and Price_Purchase and stores it, then
    ''' pushes the change onward. Each code returned by sDataWorksLink.Keys2 for this code gets an
    ''' undo row and has its Price_Purchase reassigned to itself, which runs its setter. For a
    ''' SubWorkDefinition, that setter re-sums its links and calls UpdateTotalPrice again, so the
    ''' change climbs level by level.
    ''' </summary>
    Friend Sub UpdateTotalPrice()
        Using nValues As ValuesDefinition = CreateValuesDefinition()

            ' Set total price
            Dim nPrice_Total As Double = GetPrice_Rounded(Quantity_Total * Price_Purchase)
            nValues.Add("Price_Total", nPrice_Total)
            If Not mParent Is Nothing Then mParent.Update(Row.Item("Code"), nValues)
            Row.Item("Price_Total") = nValues(nValues.IndexOf("Price_Total")).Value

            ' Update in works
            If Not mParent Is Nothing AndAlso Not Me.Parent.sDataWorksLink Is Nothing Then
                Dim nWorks() As String = Me.Parent.sDataWorksLink.Keys2(Me.Code)
                If Not nWorks Is Nothing Then
                    For index As Integer = 0 To nWorks.Length - 1
                        ' IsSubWork chooses the wrapper type, so the matching Price_Purchase
                        ' setter runs for each code.
                        If Not Me.Parent.IsSubWork(nWorks(index)) Then
                            Using mSpecification As EstimatedSpecificationDefinition = Me.Parent.Item(nWorks(index))
                                mParent.Parent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Edited, TableOfSaleEstimates.Name.EstimatedSpecifications, mSpecification.Code, mSpecification.GetRow))
                                mSpecification.Price_Purchase = mSpecification.Price_Purchase
                            End Using
                        Else
                            Using mSpecification As SubWorkDefinition = Me.Parent.SubWork(nWorks(index))
                                mParent.Parent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Edited, TableOfSaleEstimates.Name.EstimatedSpecifications, mSpecification.Code, mSpecification.GetRow))
                                mSpecification.Price_Purchase = mSpecification.Price_Purchase
                            End Using
                        End If
                    Next
                End If
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Walks the article links and then the works links, handing each to the overload for its type;
    ''' a missing or empty collection is skipped.
    ''' </summary>
    Friend Sub UpdateQuantityLinks()
        If Not mArticlesLink Is Nothing AndAlso mArticlesLink.Count > 0 Then
            For Each nLink As EstimatedSpecification_Articles_Link In mArticlesLink.Links
                UpdateQuantityLinks(nLink)
            Next
        End If

        ' Update works links
        If Not mWorksLink Is Nothing AndAlso mWorksLink.Count > 0 Then
            For Each nWork As EstimatedSpecification_Works_Link In mWorksLink.Links
                UpdateQuantityLinks(nWork)
            Next
        End If
    End Sub

    ''' <summary>
    ''' The new link total is the link quantity × this Quantity_Total, rounded in the article's
    ''' unit; for example, 1.5 × 4 = 6 before rounding. Only a changed total is written, with undo
    ''' rows for the link and the article recorded first. The article's Quantity is then shifted by
    ''' the difference, so the shares of its other links are kept.
    ''' </summary>
    Friend Sub UpdateQuantityLinks(ByRef ForLink As EstimatedSpecification_Articles_Link)
        If mParent Is Nothing Then Return
        Dim nUnit As String = mParent.Parent.Articles.GetStringValue(ForLink.CodeArticle, "Unit")
        Dim nQuantity_Total As Double = mParent.Parent.Plugin.ArroundQuantity.GetRounded(ForLink.Quantity * Quantity_Total, nUnit)
        If nQuantity_Total <> ForLink.Quantity_Total Then
            mParent.Parent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Edited, TableOfSaleEstimates.Name.EstimatedSpecifications, TableOfSaleEstimates.Name.Articles, ForLink.Code, ForLink.CodeArticle, "", ForLink.GetRow))
            Me.mArticlesLink.sData.Update(ForLink.Code, ForLink.CodeArticle, "Quantity_Total", nQuantity_Total)
            Using mArticle As ArticleDefinition = mParent.Parent.Articles.Item(ForLink.CodeArticle)
                mParent.Parent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Edited, TableOfSaleEstimates.Name.Articles, mArticle.Code, mArticle.GetRow))
                ' Delta update: the article quantity, minus the link's Quantity_Total as read
                ' here, plus the new total. For example, 20 − 6 + 9 = 23.
                mArticle.Quantity = mArticle.Quantity - ForLink.Quantity_Total + nQuantity_Total
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Same scheme for a linked subwork, with the unit read from the parent's row for that code.
    ''' Setting the subwork's Quantity runs its Quantity setter, which calls UpdateQuantityLinks on
    ''' it, so the rescale descends through nested subworks.
    ''' </summary>
    Friend Sub UpdateQuantityLinks(ByRef ForLink As EstimatedSpecification_Works_Link)
        If mParent Is Nothing Then Return
        Dim nUnit As String = mParent.GetStringValue(ForLink.CodeWork, "Unit")
        Dim nQuantity_Total As Double = mParent.Parent.Plugin.ArroundQuantity.GetRounded(ForLink.Quantity * Quantity_Total, nUnit)
        If nQuantity_Total <> ForLink.Quantity_Total Then
            mParent.Parent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Edited, TableOfSaleEstimates.Name.EstimatedSpecifications, TableOfSaleEstimates.Name.EstimatedSpecifications, ForLink.Code, ForLink.CodeWork, "", ForLink.GetRow))
            Me.mWorksLink.sData.Update(ForLink.Code, ForLink.CodeWork, "Quantity_Total", nQuantity_Total)
            Using mWork As SubWorkDefinition = mParent.SubWork(ForLink.CodeWork)
                mParent.Parent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Edited, TableOfSaleEstimates.Name.EstimatedSpecifications, mWork.Code, mWork.GetRow))
                mWork.Quantity = mWork.Quantity - ForLink.Quantity_Total + nQuantity_Total
            End Using
        End If
    End Sub

    ''' <summary>
    ''' -1 marks a standalone instance; otherwise the level is derived from the code split by the
    ''' parent's delimiter.
    ''' </summary>
    Public Function GetLevel() As Integer Implements Library.IElementCode.GetLevel
        If mParent Is Nothing Then Return -1
        Return Generals.GetLevelCode(Code, mParent.CodeDelimitation)
    End Function
#End Region


#Region "Private functions"
    ''' <summary>
    ''' Uses mSaleEstimates rather than mParent, so rounding also works for standalone instances.
    ''' </summary>
    Private Function GetPrice_Rounded(ByVal Value As Double) As Double
        Return mSaleEstimates.Plugin.ArroundPrice.GetRounded(Value)
    End Function
    Private Function GetQuantity_Rounded(ByVal Value As Double) As Double
        ' The result depends on the current Unit in the Row.
        Return mSaleEstimates.Plugin.ArroundQuantity.GetRounded(Value, Row.Item("Unit"))
    End Function

    ''' <summary>
    ''' With a parent, the set is built over the parent's columns so it fits the parent's Update; a
    ''' standalone instance gets a set built without columns.
    ''' </summary>
    Private Function CreateValuesDefinition() As ValuesDefinition
        If mParent Is Nothing Then
            Return New ValuesDefinition
        Else
            Return New ValuesDefinition(mParent.sData.Columns)
        End If
    End Function
#End Region

End Class
