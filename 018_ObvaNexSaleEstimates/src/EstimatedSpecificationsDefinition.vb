' Manages the lines of a sale estimate kept in a table keyed by hierarchical codes, where
' GetParentCode gives each line's parent and a line that gets its first child is reset into a
' folder by SetFolderParameters. Lines come in from the materials library as works, articles and
' sub-works, and each add also brings in any missing units, VAT codes, contractors, technical
' specifications and building-contract entries, then copies the matching link rows. Adds,
' removals, renames, duplicates, shifts and recodifies keep several things in step: the link
' tables, the batch tables of top-level codes, and the running totals of the parent folders. Each
' change is recorded in the parent's undo log and then pushed to the registered views. Refresh can
' also run on a background thread that RefreshAsynch starts and WaitSynch joins.
Imports ObvaNex.Library
Imports ObvaNex.Materials
Imports System.Windows.Forms
Imports System.Drawing.Printing

''' <summary>
''' COM-visible collection over one estimate table; most read members pass straight through to
''' sData, while the write members also maintain link tables, batch tables, parent totals and the
''' undo log of mParent.
''' </summary>
<ComClass()> Public Class EstimatedSpecificationsDefinition
    Implements IElementsPrice(Of EstimatedSpecificationDefinition)
    Implements _EstimatedSpecificationsDefinition

#Region "Variables"
    ''' <summary>
    ''' Owning estimate; reached for Undo, VATs, Dimensions, Contractors, Articles,
    ''' TechnicalSpecifications, BuildingContract, Generalities and the rounding plugins, so every
    ''' write path needs it set.
    ''' </summary>
    Private mParent As SaleEstimates_Class
    ''' <summary>
    ''' Main table of estimate lines, one row per code; it is mandatory in the constructor and set
    ''' to Nothing only by Dispose.
    ''' </summary>
    Friend sData As ITable1
    ''' <summary>
    ''' Link tables keyed by an estimate code plus a second code (CodeWork, CodeArticle,
    ''' CodeContractor or CodeTechnicalSpecification, as the undo rows in UpdateLink show); each may
    ''' be Nothing, and refresh, removal, rename and copy paths check for that before use.
    ''' </summary>
    Friend sDataWorksLink As ITable2
    Friend sDataArticlesLink As ITable2
    Friend sDataContractorsLink As ITable2
    Friend sDataTechnicalSpecificationsLink As ITable2
    ''' <summary>
    ''' Quantitative link keyed by three parts, the estimate code plus CodeQuantity and
    ''' CodeLocation, which is why its keys come back as KeyDefinition2 with Code and Code2.
    ''' </summary>
    Friend sDataQuantitativeLink As ITable3
    ''' <summary>
    ''' Selection set built over sData in the constructor; Remove drops destroyed codes from it, and
    ''' Recodify reads it when renumbering only the selection.
    ''' </summary>
    Private mSelections As SelectionsDefinition
    ''' <summary>
    ''' Background thread started by RefreshAsynch; IsSynch and WaitSynch test it, and RefreshAsynch
    ''' and Dispose abort it while alive.
    ''' </summary>
    Private tResfreshAsynch As System.Threading.Thread
    ''' <summary>
    ''' Views registered through SetToControlView, SetToCollectorView or SetUpdateControlView;
    ''' RefreshControlView refreshes them after each change, and with none registered it reloads the
    ''' tables itself.
    ''' </summary>
    Private mUpdateControlView As New List(Of ControlToView)

#End Region

#Region "Variables"
    ''' <summary>
    ''' Lock objects for SyncLock blocks that guard imports into shared estimate collections
    ''' (folders, articles, building contract, technical specifications, contractors, sub-works,
    ''' units, VATs, batch rows); Dispose sets them to Nothing, and SyncLock on Nothing throws, so
    ''' no Add may run after Dispose.
    ''' </summary>
    Protected asynchAddFolder As Object = New Object()
    Protected asynchAddArt As Object = New Object()
    Protected asynchAddBuild As Object = New Object()
    Protected asynchAddTech As Object = New Object()
    Protected asynchAddContractor As Object = New Object()
    Protected asynchAddSubWork As Object = New Object()
    Protected asynchAddUnit As Object = New Object()
    Protected asynchAddVAT As Object = New Object()
    Protected asynchAddBatch As Object = New Object()
    Protected asynchAddBatchAllocation As Object = New Object()
#End Region


#Region "Initialize"

    ''' <summary>
    ''' Parent and Data are required and throw a translated MandatoryParameter error when missing;
    ''' the five link tables are stored as given and may be Nothing.
    ''' </summary>
    Public Sub New(ByRef Parent As SaleEstimates_Class, ByRef Data As ITable1, ByRef DataWorksLink As ITable2, ByRef DataArticlesLink As ITable2, ByRef DataContractorsLink As ITable2, ByRef DataTechnicalSpecificationsLink As ITable2, _
                   ByRef DataQuantitativeLink As ITable3)
        MyBase.New()
        If Parent Is Nothing Then Throw New ExceptionTranslated(Translation.Message.MandatoryParameter, "Parent")
        If Data Is Nothing Then Throw New ExceptionTranslated(Translation.Message.MandatoryParameter, "Data")
        Me.mParent = Parent
        Me.sData = Data
        ' The selection set is created over the same sData table so its keys match this
        ' collection's codes.
        mSelections = New SelectionsDefinition(Me.sData)
        Me.sDataContractorsLink = DataContractorsLink
        Me.sDataWorksLink = DataWorksLink
        Me.sDataArticlesLink = DataArticlesLink
        Me.sDataTechnicalSpecificationsLink = DataTechnicalSpecificationsLink
        Me.sDataQuantitativeLink = DataQuantitativeLink
    End Sub
    ''' <summary>
    ''' Stops any running refresh thread first so it cannot touch sData after the fields below are
    ''' cleared, then disposes the selections and drops every table, parent and lock reference.
    ''' </summary>
    Public Sub Dispose() Implements _EstimatedSpecificationsDefinition.Dispose, IElementsPrice(Of EstimatedSpecificationDefinition).Dispose
        If Not tResfreshAsynch Is Nothing Then
            ' A thread that is still alive is aborted.
            If tResfreshAsynch.IsAlive Then tResfreshAsynch.Abort()
            tResfreshAsynch = Nothing
        End If
        ' Only the view list is cleared; the views themselves are not disposed here because they
        ' are registered from outside.
        If Not mUpdateControlView Is Nothing Then
            mUpdateControlView.Clear()
            mUpdateControlView = Nothing
        End If
        If Not mSelections Is Nothing Then
            mSelections.Dispose()
            mSelections = Nothing
        End If
        sData = Nothing
        sDataContractorsLink = Nothing
        sDataArticlesLink = Nothing
        sDataWorksLink = Nothing
        sDataTechnicalSpecificationsLink = Nothing
        sDataQuantitativeLink = Nothing
        mParent = Nothing
        ' Nulling the lock objects makes any later Add fail at its SyncLock rather than run
        ' against cleared tables.
        asynchAddFolder = Nothing
        asynchAddArt = Nothing
        asynchAddBuild = Nothing
        asynchAddTech = Nothing
        asynchAddContractor = Nothing
        asynchAddSubWork = Nothing
        asynchAddUnit = Nothing
        asynchAddVAT = Nothing
        asynchAddBatch = Nothing
        asynchAddBatchAllocation = Nothing
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#Region "IDataStruct"
    ''' <summary>
    ''' These code-format properties come straight from sData and are what AddCode, GetNextCode and
    ''' MakeFormatCode receive elsewhere in this class.
    ''' </summary>
    Public ReadOnly Property AutoResizeCodeFormat As Boolean Implements _EstimatedSpecificationsDefinition.AutoResizeCodeFormat, IElements(Of EstimatedSpecificationDefinition).AutoResizeCodeFormat
        Get
            Return sData.AutoResizeCodeFormat
        End Get
    End Property
    Public ReadOnly Property CodeDelimitation As String Implements _EstimatedSpecificationsDefinition.CodeDelimitation, IElements(Of EstimatedSpecificationDefinition).CodeDelimitation
        Get
            Return sData.CodeDelimitation
        End Get
    End Property
    Public ReadOnly Property CodeFormat As String Implements _EstimatedSpecificationsDefinition.CodeFormat, IElements(Of EstimatedSpecificationDefinition).CodeFormat
        Get
            Return sData.CodeFormat
        End Get
    End Property
    Public ReadOnly Property Count As Integer Implements _EstimatedSpecificationsDefinition.Count, IElements(Of EstimatedSpecificationDefinition).Count
        Get
            Return sData.Count
        End Get
    End Property
    ''' <summary>
    ''' Builds a fresh Code object from the current key list and format settings, so it reflects the
    ''' keys at the moment of the call.
    ''' </summary>
    Public Function GetCodeProperty(ByVal Code As String) As Code Implements _EstimatedSpecificationsDefinition.GetCodeProperty, IElements(Of EstimatedSpecificationDefinition).GetCodeProperty
        Return New Library.Code(Me.Keys, Code, Me.CodeDelimitation, Me.CodeFormat, Me.AutoResizeCodeFormat)
    End Function
    Public Function GetKeys(ByVal Filters As FiltersDefinition) As String() Implements _EstimatedSpecificationsDefinition.GetKeys, IElements(Of EstimatedSpecificationDefinition).GetKeys
        Return sData.GetKeys(Filters)
    End Function
    ''' <summary>
    ''' Returns -1 both for an empty table and for a code that is absent; otherwise the position in
    ''' sData.Keys order.
    ''' </summary>
    Public Function IndexOf(ByVal Code As String) As Integer Implements _EstimatedSpecificationsDefinition.IndexOf, IElements(Of EstimatedSpecificationDefinition).IndexOf
        Dim mKeys() As String = sData.Keys
        If mKeys Is Nothing OrElse mKeys.Length = 0 Then Return -1
        Return Array.IndexOf(mKeys, Code)
    End Function

    ''' <summary>
    ''' Finds the estimate line that was imported from a given library code by filtering on the
    ''' CodeLibrary column, returning the first match or "" when there is none; the article import
    ''' uses it to reuse an existing line instead of adding a duplicate.
    ''' </summary>
    Public Function CodeOfCodeLibrary(ByVal CodeLibrary As String) As String
        Dim mFilters As FiltersDefinition
        Dim mCodes() As String
        mFilters = New Library.FiltersDefinition(sData.Columns)
        Try
            mFilters.Add("CodeLibrary", CodeLibrary)
            mCodes = sData.GetKeys(mFilters)
            If Not mCodes Is Nothing AndAlso mCodes.Length > 0 Then Return mCodes(0)
            Return ""
        Finally
            ' The filter is disposed on every path, including the early Return inside the Try.
            mFilters?.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Each call wraps the stored row in a new EstimatedSpecificationDefinition, or returns Nothing
    ''' for an unknown code; callers in this class dispose the wrapper when done.
    ''' </summary>
    Default Public Overloads ReadOnly Property Item(ByVal Code As String) As EstimatedSpecificationDefinition Implements _EstimatedSpecificationsDefinition.Item, IElementsPrice(Of EstimatedSpecificationDefinition).Item
        Get
            Dim mRow As Row = sData.Rows(Code)
            If mRow Is Nothing Then Return Nothing
            Return New EstimatedSpecificationDefinition(Me, mRow)
        End Get
    End Property
    ''' <summary>
    ''' Cell readers used by Remove to capture totals before rows are deleted; GetDouble and
    ''' GetInteger convert the raw cell value.
    ''' </summary>
    Public Function GetStringValue(ByVal Code As String, ByVal NameOfColumn As String) As String Implements IElements(Of EstimatedSpecificationDefinition).GetStringValue
        Return sData.Rows(Code, NameOfColumn).ToString
    End Function
    Public Function GetDoubleValue(ByVal Code As String, ByVal NameOfColumn As String) As Double Implements IElements(Of EstimatedSpecificationDefinition).GetDoubleValue
        Return GetDouble(sData.Rows(Code, NameOfColumn))
    End Function
    Public Function GetIntegerValue(ByVal Code As String, ByVal NameOfColumn As String) As Integer Implements IElements(Of EstimatedSpecificationDefinition).GetIntegerValue
        Return GetInteger(sData.Rows(Code, NameOfColumn))
    End Function
    ''' <summary>
    ''' Same lookup as Item but wraps the row as a SubWorkDefinition; the row itself is the same
    ''' kind of sData row, told apart only by its SubWork column.
    ''' </summary>
    Public Overloads ReadOnly Property SubWork(ByVal Code As String) As SubWorkDefinition
        Get
            Dim mRow As Row = sData.Rows(Code)
            If mRow Is Nothing Then Return Nothing
            Return New SubWorkDefinition(Me, mRow)
        End Get
    End Property
    ''' <summary>
    ''' Any failure while reading or converting the SubWork cell, such as a missing row, counts as
    ''' not a sub-work, so SuppressLink can call this on codes that may no longer resolve.
    ''' </summary>
    Public Function IsSubWork(ByVal Code As String) As Boolean
        Try
            Return CBool(sData.Rows(Code, "SubWork"))
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public ReadOnly Property Keys As String() Implements _EstimatedSpecificationsDefinition.Keys, IElements(Of EstimatedSpecificationDefinition).Keys
        Get
            Return sData.Keys
        End Get
    End Property
    ''' <summary>
    ''' The generic interface wants the parent as Object; the typed Parent property below returns
    ''' the same reference.
    ''' </summary>
    Private ReadOnly Property IElements_Parent As Object Implements IElements(Of EstimatedSpecificationDefinition).Parent
        Get
            Return mParent
        End Get
    End Property
    Public ReadOnly Property Parent As SaleEstimates_Class
        Get
            Return mParent
        End Get
    End Property
    Public ReadOnly Property [ReadOnly] As Boolean Implements _EstimatedSpecificationsDefinition.ReadOnly, IElements(Of EstimatedSpecificationDefinition).[ReadOnly]
        Get
            Return sData.ReadOnly
        End Get
    End Property

    ''' <summary>
    ''' Selections and GetSelectionsCOM hand out the same object; the COM variant is typed Object
    ''' for late-bound callers.
    ''' </summary>
    Public ReadOnly Property Selections As SelectionsDefinition Implements _EstimatedSpecificationsDefinition.Selections, IElementsPrice(Of EstimatedSpecificationDefinition).Selections
        Get
            Return mSelections
        End Get
    End Property
    Public Function GetSelectionsCOM() As Object Implements _EstimatedSpecificationsDefinition.GetSelectionsCOM, IElementsPrice(Of EstimatedSpecificationDefinition).GetSelectionsCOM
        Return mSelections
    End Function
    ''' <summary>
    ''' Reloads the main table and every link table that exists, then refreshes the views; any
    ''' exception is caught and dropped, so a failed refresh, including one on the background
    ''' thread, leaves no error for the caller.
    ''' </summary>
    Public Sub Refresh() Implements _EstimatedSpecificationsDefinition.Refresh, IElementsPrice(Of EstimatedSpecificationDefinition).Refresh
        Try
            sData.Refresh()
            If Not sDataContractorsLink Is Nothing Then sDataContractorsLink.Refresh()
            If Not sDataArticlesLink Is Nothing Then sDataArticlesLink.Refresh()
            If Not sDataWorksLink Is Nothing Then sDataWorksLink.Refresh()
            If Not sDataTechnicalSpecificationsLink Is Nothing Then sDataTechnicalSpecificationsLink.Refresh()
            If Not sDataQuantitativeLink Is Nothing Then sDataQuantitativeLink.Refresh()
            ' With no view registered, RefreshControlView reloads the same tables once more.
            RefreshControlView()
        Catch ex As System.Exception
        End Try
    End Sub
    ''' <summary>
    ''' Only one refresh thread exists at a time: a still-running one is aborted and replaced by a
    ''' new thread running Refresh.
    ''' </summary>
    Public Sub RefreshAsynch() Implements _EstimatedSpecificationsDefinition.RefreshAsynch, IElementsPrice(Of EstimatedSpecificationDefinition).RefreshAsynch
        If Not tResfreshAsynch Is Nothing Then
            If tResfreshAsynch.IsAlive Then tResfreshAsynch.Abort()
            tResfreshAsynch = Nothing
        End If
        tResfreshAsynch = New System.Threading.Thread(New System.Threading.ThreadStart(AddressOf Refresh))
        tResfreshAsynch.Start()
    End Sub
    ''' <summary>
    ''' True when no refresh thread exists or when that thread has ended.
    ''' </summary>
    Public ReadOnly Property IsSynch As Boolean Implements _EstimatedSpecificationsDefinition.IsSynch, IElementsPrice(Of EstimatedSpecificationDefinition).IsSynch
        Get
            Return tResfreshAsynch Is Nothing OrElse Not tResfreshAsynch.IsAlive
        End Get
    End Property
    ''' <summary>
    ''' Blocks the caller until the current background refresh ends; returns at once when none is
    ''' running.
    ''' </summary>
    Public Sub WaitSynch() Implements _EstimatedSpecificationsDefinition.WaitSynch, IElementsPrice(Of EstimatedSpecificationDefinition).WaitSynch
        If Not tResfreshAsynch Is Nothing AndAlso tResfreshAsynch.IsAlive Then
            tResfreshAsynch.Join()
        End If
    End Sub
#End Region

#Region "IDataWriteStruct"
    ''' <summary>
    ''' Builds an empty item wrapper for the given code and hands it to the item overload below,
    ''' which applies the lock check and batch setup.
    ''' </summary>
    Public Sub Add(ByVal Code As String) Implements _EstimatedSpecificationsDefinition.Add, IElements(Of EstimatedSpecificationDefinition).Add
        Add(New EstimatedSpecificationDefinition(Me.mParent, Code, Nothing))
    End Sub
    ''' <summary>
    ''' Adds a prepared item row, refuses when the table is read-only, makes its parent a folder if
    ''' needed and, for a top-level code, creates its batch rows; unlike the library imports below,
    ''' it records no undo rows.
    ''' </summary>
    Public Sub Add(ByRef NewItem As EstimatedSpecificationDefinition) Implements _EstimatedSpecificationsDefinition.Add, IElements(Of EstimatedSpecificationDefinition).Add
        If Me.sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.InvalidatedWhileSaleEstimatesLocked)
        If NewItem Is Nothing Then Throw New ExceptionTranslated(Translation.Message.MandatoryParameter, "NewItem")
        Dim mCode As String = NewItem.Code
        ' AddCode receives the current keys and code settings together with mCode before the row
        ' is stored under that code.
        AddCode(Me.sData.Keys, Me.sData.CodeDelimitation, Me.sData.CodeFormat, Me.sData.AutoResizeCodeFormat, mCode)
        Me.sData.Add(mCode, NewItem.GetRow)
        ' The new line's parent is passed to SetFolderParameters, which turns it into a folder if
        ' this line is its first child.
        SetFolderParameters(GetParentCode(mCode))
        ' Only top-level codes (no delimiter) get batch rows: one sDataBatch row per VAT code
        ' known to the estimate and one sDataBatchAllocation row, each added only when missing.
        If Not mCode.Contains(Me.sData.CodeDelimitation) Then
            If Not mParent.Generalities.sDataBatch Is Nothing Then
                Dim mKeys() As String = mParent.VATs.Keys
                For mCompteur As Integer = 0 To mKeys.Length - 1
                    If mParent.Generalities.sDataBatch.Rows(mCode, mKeys(mCompteur)) Is Nothing Then
                        mParent.Generalities.sDataBatch.Add(mCode, mKeys(mCompteur), Nothing)
                    End If
                Next
            End If
            If Not mParent.Generalities.sDataBatchAllocation Is Nothing AndAlso mParent.Generalities.sDataBatchAllocation.Rows(mCode) Is Nothing Then
                mParent.Generalities.sDataBatchAllocation.Add(mCode, Nothing)
            End If
        End If
        RefreshControlView()
    End Sub
    ''' <summary>
    ''' Same flow as the item overload for a prepared sub-work row, without any batch rows.
    ''' </summary>
    Public Sub Add(ByRef NewSubWork As SubWorkDefinition)
        If Me.sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.InvalidatedWhileSaleEstimatesLocked)
        If NewSubWork Is Nothing Then Throw New ExceptionTranslated(Translation.Message.MandatoryParameter, "NewSubWork")
        Dim mCode As String = NewSubWork.Code
        AddCode(Me.sData.Keys, Me.sData.CodeDelimitation, Me.sData.CodeFormat, Me.sData.AutoResizeCodeFormat, mCode)
        Me.sData.Add(mCode, NewSubWork.GetRow)
        SetFolderParameters(GetParentCode(mCode))
        RefreshControlView()
    End Sub
    ''' <summary>
    ''' Imports a library work under the matching code, first recreating any of its missing library
    ''' ancestors as estimate folders, and returns the code actually used. For library code
    ''' "01/02/03" with delimiter "/" and an estimate delimiter ".", it adds "01.02" and then "01"
    ''' if absent, then adds the work at "01.02.03" or the next free code after it. The whole
    ''' sequence runs under asynchAddFolder so two imports cannot create the same folder at once.
    ''' </summary>
    Protected Friend Function Add(ByVal AutoRefreshControl As Boolean, ByRef WorkItem As WorkDefinition, ByVal Quantity As Double) As String
        Dim mCodeParent, mKeys(), mParentPrec As String
        SyncLock asynchAddFolder
            mKeys = sData.Keys
            mParentPrec = ""
            Dim mCode As String = ""
            ' Ancestors are walked in the library's own code space, while mCode tracks the same
            ' ancestor translated to this table's delimiter and format.
            mCodeParent = Library.Generals.GetParentCode(WorkItem.Code, WorkItem.Parent.CodeDelimitation)
            mCode = MakeFormatCode(mCodeParent.Replace(WorkItem.Parent.CodeDelimitation, sData.CodeDelimitation), sData)
            ' Walks up while an ancestor is missing from the keys snapshot taken on entry; it
            ' stops at the first ancestor that already exists or after the top level.
            Do While mCodeParent.Length > 0 AndAlso (mKeys Is Nothing OrElse Array.IndexOf(mKeys, mCode) < 0)
                Using mWork As WorkDefinition = WorkItem.Parent(mCodeParent)
                    ' A missing library ancestor aborts the import with UnknownCodeLibrary before
                    ' the work itself is added; folders already added in earlier passes stay.
                    If mWork Is Nothing Then Throw New ExceptionTranslated(Translation.Message.UnknownCodeLibrary, mCodeParent)
                    ' The folder row is a clone of the library row, so later edits to the estimate
                    ' line do not reach the library.
                    sData.Add(mCode, mWork.GetRow.Clone)
                End Using
                mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Add, TableOfSaleEstimates.Name.EstimatedSpecifications, mCode, sData.Rows(mCode)))
                ' From the second ancestor up, the previously added code is a child of this one,
                ' so SetFolderParameters resets it to a folder; the first ancestor added has no
                ' child stored yet.
                If Not mParentPrec = "" Then SetFolderParameters(mCode)
                mParentPrec = mCode
                mCodeParent = Library.Generals.GetParentCode(mCodeParent, WorkItem.Parent.CodeDelimitation)
                ' The estimate-side parent is computed with this table's delimiter so it stays
                ' aligned with mCodeParent in the library.
                mCode = Library.Generals.GetParentCode(mCode, CodeDelimitation)
            Loop
            mCode = MakeFormatCode(WorkItem.Code.Replace(WorkItem.Parent.CodeDelimitation, sData.CodeDelimitation), sData)
            ' If the translated code is already taken in the entry snapshot, GetNextCode is
            ' applied until a free one is found; the folders added above are not in that snapshot.
            Do While Not mKeys Is Nothing AndAlso Array.IndexOf(mKeys, mCode) >= 0
                mCode = GetNextCode(mCode, sData)
            Loop
            Add(AutoRefreshControl, mCode, WorkItem, Quantity, False)
            Return mCode
        End SyncLock
    End Function
    ''' <summary>
    ''' Dispatches on the runtime type of the library item, so COM callers can pass either a work or
    ''' an article; any other type throws ParameterIsNotAsExpected.
    ''' </summary>
    Public Sub Add(ByVal Code As String, ByRef MaterialItemDefinition As Object, ByVal Quantity As Double, Optional ByVal SubWork As Boolean = False)
        If TypeOf (MaterialItemDefinition) Is WorkDefinition Then
            Add(True, Code, CType(MaterialItemDefinition, WorkDefinition), Quantity, SubWork)
        ElseIf TypeOf (MaterialItemDefinition) Is ObvaNex.Materials.ArticleDefinition Then
            Add(True, Code, CType(MaterialItemDefinition, ObvaNex.Materials.ArticleDefinition), Quantity)
        Else
            Throw New ExceptionTranslated(Translation.Message.ParameterIsNotAsExpected, Code)
        End If
    End Sub
    Public Sub Add(ByVal Code As String, ByRef WorkItem As WorkDefinition, ByVal Quantity As Double, Optional ByVal SubWork As Boolean = False)
        Add(True, Code, WorkItem, Quantity, SubWork)
    End Sub
    ''' <summary>
    ''' Core work import. It copies the library row with a unit and VAT the estimate knows, sets
    ''' quantities, stores the row, and assigns a building-contract slot. It then copies contractor,
    ''' article, sub-work and technical-specification links, and records undo rows along the way.
    ''' Sub-works (SubWork True) skip code formatting, batch rows, folder setup, contractors and
    ''' technical specifications. When AutoRefreshControl is False the views are not refreshed,
    ''' which the recursive sub-work call relies on.
    ''' </summary>
    Protected Friend Sub Add(ByVal AutoRefreshControl As Boolean, ByVal Code As String, ByRef WorkItem As WorkDefinition, ByVal Quantity As Double, ByVal SubWork As Boolean)
        Dim mEstimatedSpecification As EstimatedSpecificationDefinition
        Dim mRow As Row
        Dim mCodeUnit As String
        Dim mVATDefinition As ObvaNex.Materials.VATDefinition
        Dim mCodeAffected, mCodeEnd As String
        If Me.sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.InvalidatedWhileSaleEstimatesLocked)
        If Code.Length = 0 Then Throw New ExceptionTranslated(Translation.Message.MandatoryParameter, "Code")
        If WorkItem Is Nothing Then Throw New ExceptionTranslated(Translation.Message.MandatoryParameter, "WorkItem")
        ' The clone is edited locally and disposed in the Finally once stored, whether or not the
        ' insert succeeded.
        mRow = WorkItem.GetRow.Clone
        Try
            ' If the estimate lacks the work's unit, it is copied from the library's dimensions;
            ' if the library lacks it too, the row falls back to the translator's default unit.
            SyncLock asynchAddUnit
                If mParent.Dimensions.GetCodeOfUnit(WorkItem.Unit).Length = 0 Then
                    mCodeUnit = WorkItem.Parent.Parent.Dimensions.GetCodeOfUnit(WorkItem.Unit)
                    If mCodeUnit.Length > 0 Then
                        mParent.Dimensions.Add(WorkItem.Parent.Parent.Dimensions.Units(mCodeUnit))
                    Else
                        mRow.Item("Unit") = GeneralsMat.Translator.GetDefaultUnit
                    End If
                End If
            End SyncLock
            ' If the estimate lacks the work's VAT code, the library's VAT definition is copied
            ' in; if the library lacks it too, the row takes the code of the estimate's first VAT
            ' entry, so the estimate must hold at least one VAT.
            SyncLock asynchAddVAT
                If mParent.VATs.IndexOf(WorkItem.Price_CodeVAT) < 0 Then
                    mVATDefinition = WorkItem.Parent.Parent.VATs(WorkItem.Price_CodeVAT)
                    If Not mVATDefinition Is Nothing Then
                        mParent.VATs.Add(WorkItem.Parent.Parent.VATs(WorkItem.Price_CodeVAT))
                    Else
                        mRow.Item("Price_CodeVAT") = mParent.VATs(0).Code
                    End If
                End If
            End SyncLock
            ' Sub-work codes skip AddCode; they are built further down under a "~" prefix with
            ' their own format.
            If Not SubWork Then AddCode(Me.sData.Keys, Me.sData.CodeDelimitation, Me.sData.CodeFormat, Me.sData.AutoResizeCodeFormat, Code)
            ' Only real lines record their library code, so CodeOfCodeLibrary never returns a
            ' sub-work.
            If Not SubWork Then mRow.Add1("CodeLibrary", WorkItem.Code)
            mRow.Add4("SubWork", SubWork)

            ' Quantity is rounded for its unit, and the formula text is empty for zero or else the
            ' rounded number, so Formula, Quantity_Formula and Quantity start in agreement and
            ' Quantity_Location starts at 0.
            Quantity = GetQuantity_Rounded(Quantity, WorkItem.Unit)
            mRow.Item("Formula") = IIf(Quantity = 0, "", CStr(Quantity))
            mRow.Item("Quantity_Formula") = Quantity
            mRow.Add3("Quantity_Location", 0)
            mRow.Add3("Quantity", Quantity)
            ' A Quantity_Multiple already on the cloned row wins over the work's own value.
            If Not mRow.ContainsKey("Quantity_Multiple") Then mRow.Add3("Quantity_Multiple", WorkItem.Quantity_Multiple)

            Dim mQuantityMultiple As Double = GetDouble(mRow("Quantity_Multiple"))
            ' Quantity_Total is the rounded result of GetMultiple applied to the quantity and
            ' Quantity_Multiple, while Quantity keeps the value before that step.
            Quantity = GetQuantity_Rounded(GetMultiple(Quantity, mQuantityMultiple), WorkItem.Unit)

            mRow.Add3("Quantity_Total", Quantity)

            ' The library's building-contract codes are read before being blanked; they are
            ' resolved into this estimate's building contract after the insert.
            mCodeAffected = mRow("BuildingContract_CodeAffected")
            mCodeEnd = mRow("BuildingContract_CodeEnd")

            ' Blanking these two columns keeps the new row from matching itself when the free
            ' CodeEnd search below filters sData.
            mRow.Item("BuildingContract_CodeAffected") = ""
            mRow.Item("BuildingContract_CodeEnd") = ""
            Me.sData.Add(Code, mRow)
        Finally
            mRow?.Dispose()
        End Try
        ' The undo entry captures the stored row, read back from sData after the insert.
        mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Add, TableOfSaleEstimates.Name.EstimatedSpecifications, Code, sData.Rows(Code)))
        ' Sub-works are neither parents' first children for folder purposes nor top-level lines,
        ' so folder setup and batch rows apply only to real lines.
        If Not SubWork Then
            SetFolderParameters(GetParentCode(Code))
            If Not Code.Contains(Me.sData.CodeDelimitation) Then
                If Not mParent.Generalities.sDataBatch Is Nothing Then
                    SyncLock asynchAddBatch
                        Dim mKeys() As String = mParent.VATs.Keys
                        For mCompteur As Integer = 0 To mKeys.Length - 1
                            If mParent.Generalities.sDataBatch.Rows(Code, mKeys(mCompteur)) Is Nothing Then
                                mParent.Generalities.sDataBatch.Add(Code, mKeys(mCompteur), Nothing)
                                ' Each batch row created is logged with table Generals and index
                                ' -2, the same tag UpdateLink uses for batch rows.
                                mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Add, TableOfSaleEstimates.Name.Generals, -2, Code, mKeys(mCompteur), "", mParent.Generalities.sDataBatch.Rows(Code, mKeys(mCompteur))))
                            End If
                        Next
                    End SyncLock
                End If
                If Not mParent.Generalities.sDataBatchAllocation Is Nothing Then
                    SyncLock asynchAddBatchAllocation
                        If mParent.Generalities.sDataBatchAllocation.Rows(Code) Is Nothing Then
                            mParent.Generalities.sDataBatchAllocation.Add(Code, Nothing)
                            mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Add, TableOfSaleEstimates.Name.BatchAllocation, Code, mParent.Generalities.sDataBatchAllocation.Rows(Code)))
                        End If
                    End SyncLock
                End If
            End If
        End If
        ' Folders and estimates without a building contract skip this; otherwise the line gets an
        ' affected code in this estimate's building contract and an end code unique for that
        ' affected code.
        If Not WorkItem.IsFolder AndAlso Not mParent.BuildingContract Is Nothing Then
            Dim Codes() As String
            Dim mCodeAffectedEstimatedSp As String = ""
            Dim mFilters As FiltersDefinition
            ' The library's affected code is translated to this building contract's delimiter and
            ' format; if that code is absent, the library entry is imported and the code returned
            ' by the import is used.
            If mCodeAffected.Length > 0 Then
                mCodeAffectedEstimatedSp = MakeFormatCode(mCodeAffected.Replace(WorkItem.Parent.Parent.BuildingContract.CodeDelimitation, 
                                                          mParent.BuildingContract.CodeDelimitation), mParent.BuildingContract.sData)
                If mParent.BuildingContract.IndexOf(mCodeAffectedEstimatedSp) < 0 Then
                    SyncLock asynchAddBuild
                        mCodeAffectedEstimatedSp = mParent.BuildingContract.Add(AutoRefreshControl, WorkItem.Parent.Parent.BuildingContract(mCodeAffected))
                    End SyncLock
                End If
            End If
            SyncLock asynchAddBuild
                ' The search starts at "1" when the library gave no end code, and GetNextValeur
                ' advances it until no other line holds the same affected code and end value; for
                ' example, with lines already at ("X","1") and ("X","2"), the search ends at the
                ' first value GetNextValeur yields that neither holds.
                If mCodeEnd.Length = 0 Then mCodeEnd = "1"
                '  Avec auto incrementation
                mFilters = New Library.FiltersDefinition(Me.sData.Columns)
                Try
                    mFilters.Add("BuildingContract_CodeAffected", mCodeAffectedEstimatedSp)
                    mFilters.Add("BuildingContract_CodeEnd", mCodeEnd)
                    Codes = Me.sData.GetKeys(mFilters)
                    Do While Not Codes Is Nothing AndAlso Codes.Length > 0
                        mCodeEnd = GetNextValeur(mCodeEnd, True, False, False)
                        ' Only the second filter, the end code, changes between passes; the
                        ' affected code filter stays fixed.
                        mFilters.Item(1).Value = mCodeEnd
                        Codes = Me.sData.GetKeys(mFilters)
                    Loop
                Finally
                    mFilters?.Dispose()
                End Try
                ' Both columns are written under the lock so a concurrent import cannot claim the
                ' same end code in between.
                sData.Update(Code, "BuildingContract_CodeAffected", mCodeAffectedEstimatedSp)
                sData.Update(Code, "BuildingContract_CodeEnd", mCodeEnd)
            End SyncLock
            mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Update, TableOfSaleEstimates.Name.EstimatedSpecifications, Code, "BuildingContract_CodeAffected", mCodeAffectedEstimatedSp))
            mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Update, TableOfSaleEstimates.Name.EstimatedSpecifications, Code, "BuildingContract_CodeEnd", mCodeEnd))
        End If
        ' The wrapper for the new line gives access to its link collections for the copies below.
        mEstimatedSpecification = Me.Item(Code)
        ' Contractor links are copied only for real lines; when a real line has any, article and
        ' sub-work links are not copied, because the ElseIf below is then skipped.
        If Not SubWork AndAlso Not WorkItem.ContractorsLink Is Nothing AndAlso WorkItem.ContractorsLink.Count > 0 Then
            Dim mKeys() As String = WorkItem.ContractorsLink.Keys, mContractorLink As Work_Contractors_Link
            Dim mEstSpecContractorLink As EstimatedSpecification_Contractors_Link, mCodeContractor As String
            If Not mKeys Is Nothing Then
                For mCompteur As Integer = 0 To mKeys.Length - 1
                    mContractorLink = WorkItem.ContractorsLink.Links(mKeys(mCompteur))
                    Try
                        'Contractor
                        mCodeContractor = MakeFormatCode(mContractorLink.CodeContractor.Replace(WorkItem.Parent.Parent.Contractors.CodeDelimitation, mParent.Contractors.CodeDelimitation), mParent.Contractors.sData)
                        SyncLock asynchAddContractor
                            If mParent.Contractors.IndexOf(mCodeContractor) < 0 Then
                                mCodeContractor = mParent.Contractors.Add(AutoRefreshControl, WorkItem.Parent.Parent.Contractors(mContractorLink.CodeContractor))
                            End If
                        End SyncLock
                        ' The link row is cloned from the library link and keyed by the new line
                        ' code and the estimate contractor code.
                        mEstSpecContractorLink = New EstimatedSpecification_Contractors_Link(mEstimatedSpecification.ContractorsLink, Code, mCodeContractor, mContractorLink.GetRow.Clone)
                        Try
                            mEstimatedSpecification.ContractorsLink.Add(mEstSpecContractorLink)
                            mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Add, TableOfSaleEstimates.Name.EstimatedSpecifications, TableOfSaleEstimates.Name.Contractors, Code, mCodeContractor, "", mEstimatedSpecification.ContractorsLink.sData.Rows(Code, mCodeContractor)))
                        Finally
                            mEstSpecContractorLink?.Dispose()
                        End Try
                    Finally
                        mContractorLink?.Dispose()
                    End Try
                Next
            End If
        ElseIf Not WorkItem.ArticlesLink Is Nothing AndAlso WorkItem.ArticlesLink.Count > 0 OrElse Not WorkItem.WorksLink Is Nothing AndAlso WorkItem.WorksLink.Count > 0 Then 'work fictif
            If Not WorkItem.ArticlesLink Is Nothing AndAlso WorkItem.ArticlesLink.Count > 0 Then
                Dim mKeys() As String = WorkItem.ArticlesLink.Keys, mArticleLink As Work_Articles_Link
                Dim mEstSpecArticleLink As EstimatedSpecification_Articles_Link, mCode As String
                If Not mKeys Is Nothing Then
                    For mCompteur As Integer = 0 To mKeys.Length - 1
                        mArticleLink = WorkItem.ArticlesLink.Links(mKeys(mCompteur))
                        Try
                            ' An article already imported from the same library code is reused;
                            ' otherwise it is imported with quantity 0 and the code it was given
                            ' is used for the link.
                            mCode = mParent.Articles.CodeOfCodeLibrary(mArticleLink.CodeArticle)
                            If mCode.Length = 0 Then
                                SyncLock asynchAddArt
                                    mCode = mParent.Articles.Add(AutoRefreshControl, WorkItem.Parent.Parent.Articles(mArticleLink.CodeArticle), 0)
                                End SyncLock
                            End If
                            mEstSpecArticleLink = New EstimatedSpecification_Articles_Link(mEstimatedSpecification.ArticlesLink, Code, mCode, mArticleLink.GetRow.Clone)
                            Try
                                mEstimatedSpecification.ArticlesLink.Add(mEstSpecArticleLink)
                                mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Add, TableOfSaleEstimates.Name.EstimatedSpecifications, TableOfSaleEstimates.Name.Articles, Code, mCode, "", mEstimatedSpecification.ArticlesLink.sData.Rows(Code, mCode)))
                            Finally
                                mEstSpecArticleLink?.Dispose()
                            End Try
                        Finally
                            mArticleLink?.Dispose()
                        End Try
                    Next
                End If
            End If
            If Not WorkItem.WorksLink Is Nothing AndAlso WorkItem.WorksLink.Count > 0 Then
                Dim mKeys() As String = WorkItem.WorksLink.Keys, mLink As Work_Works_Link
                Dim mCode, mKeyFormat(), mCodeFormat As String
                Dim mEstSpecWorkLink As EstimatedSpecification_Works_Link
                If Not mKeys Is Nothing Then
                    For mCompteur As Integer = 0 To mKeys.Length - 1
                        mLink = WorkItem.WorksLink.Links(mKeys(mCompteur))
                        Try
                            ' Sub-work codes are "~", the delimiter, then the library work code,
                            ' advanced with GetNextCode under a "#"-prefixed format until free
                            ' among the current keys.
                            mCode = "~" & sData.CodeDelimitation & mLink.CodeWork
                            mKeyFormat = Keys
                            mCodeFormat = "#" & sData.CodeDelimitation & sData.CodeFormat
                            Do While Array.IndexOf(mKeyFormat, mCode) >= 0
                                mCode = GetNextCode(mCode, sData.CodeDelimitation, mCodeFormat, sData.AutoResizeCodeFormat, True)
                            Loop
                            SyncLock asynchAddSubWork
                                ' The sub-work is added recursively with quantity 1, SubWork True
                                ' and no view refresh; that call also copies the sub-work's own
                                ' article and work links.
                                Add(False, mCode, WorkItem.Parent.Parent.Works(mLink.CodeWork), 1, True)
                            End SyncLock
                            ' The work link ties the parent line's code to the sub-work code just
                            ' used, with the library link row cloned as its data.
                            mEstSpecWorkLink = New EstimatedSpecification_Works_Link(mEstimatedSpecification.WorksLink, Code, mCode, mLink.GetRow.Clone)
                            Try
                                mEstimatedSpecification.WorksLink.Add(mEstSpecWorkLink)
                                mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Add, TableOfSaleEstimates.Name.EstimatedSpecifications, TableOfSaleEstimates.Name.EstimatedSpecifications, Code, mCode, "", mEstimatedSpecification.WorksLink.sData.Rows(Code, mCode)))
                            Finally
                                mEstSpecWorkLink?.Dispose()
                            End Try
                        Finally
                            mLink?.Dispose()
                        End Try
                    Next
                End If
            End If
        End If
        ' Technical specifications are linked only for real lines; missing ones are imported after
        ' translating the code to this estimate's delimiter and format.
        If Not SubWork Then
            If Not WorkItem.TechnicalSpecificationsLink Is Nothing AndAlso WorkItem.TechnicalSpecificationsLink.Count > 0 Then
                Dim mKeys() As String = WorkItem.TechnicalSpecificationsLink.Keys, mTechLink As Work_TechnicalSpecifications_Link
                Dim mCodeTech As String, mEstSpecTechnicalSpecificationsLink As EstimatedSpecification_TechnicalSpecifications_Link
                If Not mKeys Is Nothing Then
                    For mCompteur As Integer = 0 To mKeys.Length - 1
                        mTechLink = WorkItem.TechnicalSpecificationsLink.Links(mKeys(mCompteur))
                        Try
                            mCodeTech = MakeFormatCode(mTechLink.CodeTechnicalSpecification.Replace(WorkItem.Parent.Parent.TechnicalSpecifications.CodeDelimitation, mParent.TechnicalSpecifications.CodeDelimitation), mParent.TechnicalSpecifications.sData)
                            If mParent.TechnicalSpecifications.IndexOf(mCodeTech) < 0 Then
                                SyncLock asynchAddTech
                                    mCodeTech = mParent.TechnicalSpecifications.Add(AutoRefreshControl, WorkItem.Parent.Parent.TechnicalSpecifications(mTechLink.CodeTechnicalSpecification))
                                End SyncLock
                            End If
                            mEstSpecTechnicalSpecificationsLink = New EstimatedSpecification_TechnicalSpecifications_Link(mEstimatedSpecification.TechnicalSpecificationsLink, Code, mCodeTech, mTechLink.GetRow.Clone)
                            Try
                                mEstimatedSpecification.TechnicalSpecificationsLink.Add(mEstSpecTechnicalSpecificationsLink)
                                mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Add, TableOfSaleEstimates.Name.EstimatedSpecifications, TableOfSaleEstimates.Name.TechnicalSpecifications, Code, mCodeTech, "", mEstimatedSpecification.TechnicalSpecificationsLink.sData.Rows(Code, mCodeTech)))
                            Finally
                                mEstSpecTechnicalSpecificationsLink?.Dispose()
                            End Try
                        Finally
                            mTechLink?.Dispose()
                        End Try
                    Next
                End If
            End If
        End If
        ' Assigning Price_Purchase to itself runs the property setter on the finished line, after
        ' all of its links are in place.
        If Not SubWork Then mEstimatedSpecification.Price_Purchase = mEstimatedSpecification.Price_Purchase
        ' Recursive sub-work calls pass False, so the views refresh once at the end of the outer
        ' import.
        If AutoRefreshControl Then RefreshControlView()
    End Sub
    Public Sub Add(ByVal Code As String, ByRef ArticleItem As ObvaNex.Materials.ArticleDefinition, ByVal Quantity As Double)
        Add(True, Code, ArticleItem, Quantity)
    End Sub
    ''' <summary>
    ''' Core article import, following the same path as the work import: unit and VAT import,
    ''' quantities, undo, folder and batch setup, contractor links, then Price_Purchase
    ''' self-assignment; it takes no locks and has no unit or VAT fallback.
    ''' </summary>
    Protected Friend Sub Add(ByVal AutoRefreshControl As Boolean, ByVal Code As String, ByRef ArticleItem As ObvaNex.Materials.ArticleDefinition, ByVal Quantity As Double)
        Dim mKeys1() As String
        If Me.sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.InvalidatedWhileSaleEstimatesLocked)
        If Code.Length = 0 Then Throw New ExceptionTranslated(Translation.Message.MandatoryParameter, "Code")
        If ArticleItem Is Nothing Then Throw New ExceptionTranslated(Translation.Message.MandatoryParameter, "ArticleItem")

        ' The unit and VAT are copied from the library whenever the estimate lacks them, with no
        ' default substituted.
        If mParent.Dimensions.GetCodeOfUnit(ArticleItem.Unit).Length = 0 Then mParent.Dimensions.Add(ArticleItem.Parent.Parent.Dimensions.Units(ArticleItem.Parent.Parent.Dimensions.GetCodeOfUnit(ArticleItem.Unit)))
        If mParent.VATs.IndexOf(ArticleItem.Price_CodeVAT) < 0 Then mParent.VATs.Add(ArticleItem.Parent.Parent.VATs(ArticleItem.Price_CodeVAT))
        AddCode(Me.sData.Keys, Me.sData.CodeDelimitation, Me.sData.CodeFormat, Me.sData.AutoResizeCodeFormat, Code)

        Dim mRow As Row = ArticleItem.GetRow.Clone
        Try
            With mRow
                .Add1("CodeLibrary", ArticleItem.Code)

                .Add4("SubWork", False)
                ' Formula holds the quantity as passed, before rounding, while Quantity_Formula
                ' and Quantity hold the rounded value.
                .Add3("Formula", IIf(Quantity = 0, "", CStr(Quantity)))

                Quantity = GetQuantity_Rounded(Quantity, ArticleItem.Unit)
                .Add3("Quantity_Formula", Quantity)
                .Add3("Quantity_Location", 0)
                .Add3("Quantity", Quantity)

                ' Quantity_Multiple comes only from the cloned article row; an absent cell yields
                ' whatever GetDouble returns for it.
                Dim mQuantityMultiple As Double = GetDouble(mRow("Quantity_Multiple"))
                Quantity = GetQuantity_Rounded(GetMultiple(Quantity, mQuantityMultiple), ArticleItem.Unit)

                .Add3("Quantity_Total", Quantity)
                Me.sData.Add(Code, mRow)
            End With
        Finally
            mRow?.Dispose()
        End Try
        mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Add, TableOfSaleEstimates.Name.EstimatedSpecifications, Code, sData.Rows(Code)))
        ' As with works, the parent becomes a folder if this is its first child, and a top-level
        ' code gets its batch rows with undo entries.
        SetFolderParameters(GetParentCode(Code))
        If Not Code.Contains(Me.sData.CodeDelimitation) Then
            If Not mParent.Generalities.sDataBatch Is Nothing Then
                mKeys1 = mParent.VATs.Keys
                For mCompteur As Integer = 0 To mKeys1.Length - 1
                    If mParent.Generalities.sDataBatch.Rows(Code, mKeys1(mCompteur)) Is Nothing Then
                        mParent.Generalities.sDataBatch.Add(Code, mKeys1(mCompteur), Nothing)
                        mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Add, TableOfSaleEstimates.Name.Generals, -2, Code, mKeys1(mCompteur), "", mParent.Generalities.sDataBatch.Rows(Code, mKeys1(mCompteur))))
                    End If
                Next
            End If
            If Not mParent.Generalities.sDataBatchAllocation Is Nothing Then
                If mParent.Generalities.sDataBatchAllocation.Rows(Code) Is Nothing Then
                    mParent.Generalities.sDataBatchAllocation.Add(Code, Nothing)
                    mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Add, TableOfSaleEstimates.Name.BatchAllocation, Code, mParent.Generalities.sDataBatchAllocation.Rows(Code)))
                End If
            End If
        End If
        ' The line wrapper is disposed by the Using block after the contractor links and
        ' Price_Purchase are set.
        Using mEstimatedSpecifications As EstimatedSpecificationDefinition = Me(Code)
            If ArticleItem.ContractorsLink.Count > 0 Then
                Dim mKeys() As String = ArticleItem.ContractorsLink.Keys, mContractorLink As ObvaNex.Materials.Article_Contractors_Link
                Dim mEstSpecContractorLinkDef As EstimatedSpecification_Contractors_Link
                If Not mKeys Is Nothing Then
                    For mCompteur As Integer = 0 To mKeys.Length - 1
                        mContractorLink = ArticleItem.ContractorsLink.Links(mKeys(mCompteur))
                        Try
                            'Contractor
                            If mParent.Contractors.IndexOf(mContractorLink.CodeContractor) < 0 Then
                                mParent.Contractors.Add(mContractorLink.CodeContractor, ArticleItem.Parent.Parent.Contractors(mContractorLink.CodeContractor))
                            End If

                            mEstSpecContractorLinkDef = New EstimatedSpecification_Contractors_Link(mEstimatedSpecifications.ContractorsLink, Code, mContractorLink.CodeContractor, mContractorLink.GetRow.Clone)
                            Try
                                mEstimatedSpecifications.ContractorsLink.Add(mEstSpecContractorLinkDef)
                            Finally
                                mEstSpecContractorLinkDef?.Dispose()
                            End Try
                            ' The undo entry reads the stored link row from the table, so it can
                            ' be recorded after the link object is disposed.
                            mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Add, TableOfSaleEstimates.Name.EstimatedSpecifications, TableOfSaleEstimates.Name.Contractors, Code, mContractorLink.CodeContractor, "", mEstimatedSpecifications.ContractorsLink.sData.Rows(Code, mContractorLink.CodeContractor)))
                        Finally
                            mContractorLink?.Dispose()
                        End Try
                    Next
                End If
            End If
            mEstimatedSpecifications.Price_Purchase = mEstimatedSpecifications.Price_Purchase
        End Using

        If AutoRefreshControl Then RefreshControlView()
    End Sub
    ''' <summary>
    ''' Deletes a line and the codes RemoveCode collects for it. Links and sub-works go first, then
    ''' each non-folder's totals are subtracted from its ancestors. Only after that are the rows,
    ''' batch rows and selections removed and the views refreshed. Throws when the table is locked,
    ''' has no keys, or the code is unknown.
    ''' </summary>
    Public Sub Remove(ByVal Code As String) Implements _EstimatedSpecificationsDefinition.Remove, IElements(Of EstimatedSpecificationDefinition).Remove
        If Me.sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.InvalidatedWhileSaleEstimatesLocked)
        Dim mCodeDestroy As New List(Of String)
        Using mFilters As New FiltersDefinition(Me.sData.Columns)
            ' The two EitherOr conditions match rows whose SubWork is True or False, so the key
            ' list covers sub-work and ordinary lines alike.
            mFilters.Add(FilterCondition.EitherOr, "SubWork", FilterOperator.Equal, True)
            mFilters.Add(FilterCondition.EitherOr, "SubWork", FilterOperator.Equal, False)
            Dim mKeys() As String = Me.sData.GetKeys(mFilters)
            If mKeys Is Nothing OrElse mKeys.Length = 0 Then Throw New ExceptionTranslated(Translation.Message.CopyWithoutItem)
            ' RemoveCode fills mCodeDestroy with the codes to delete; an empty list means the code
            ' was not found.
            RemoveCode(Me.sData, mKeys, "Code", Code, mCodeDestroy)
            If mCodeDestroy.Count = 0 Then Throw New ExceptionTranslated(Translation.Message.UnknownCodeLibrary, Code)
            ' Passing the requested code as the origin keeps SuppressLink from re-removing it
            ' while it removes any sub-work among the collected codes.
            SuppressLink({Code}, mCodeDestroy)
            For mCompteur As Integer = 0 To mCodeDestroy.Count - 1
                ' The totals are read while the rows still exist; they are needed to take each
                ' line's amounts back out of its parents.
                Dim mCodeVAT As Integer = GetIntegerValue(mCodeDestroy(mCompteur), "Price_CodeVAT"), mPrice_Total As Double = GetDoubleValue(mCodeDestroy(mCompteur), "Price_Total"), mPrice_TotalTTC As Double = GetDoubleValue(mCodeDestroy(mCompteur), "Price_TotalTTC")
                Dim mBuildingContract_Price_Total As Double = GetDoubleValue(mCodeDestroy(mCompteur), "BuildingContract_Price_Total"), mBuildingContract_Price_TotalTTC As Double = GetDoubleValue(mCodeDestroy(mCompteur), "BuildingContract_Price_TotalTTC"),
                    mBuildingContract_Price_Total_Reserved As Double = GetDoubleValue(mCodeDestroy(mCompteur), "BuildingContract_Price_Total_Reserved"), mBuildingContract_Price_TotalTTC_Reserved As Double = GetDoubleValue(mCodeDestroy(mCompteur), "BuildingContract_Price_TotalTTC_Reserved")
                Dim mBuildingContract_CodeAffected As String = GetStringValue(mCodeDestroy(mCompteur), "BuildingContract_CodeAffected")
                ' Folders are skipped because UpdateParentPrice already folds child totals into
                ' them; subtracting a folder and its children would take the same amount off the
                ' ancestors twice.
                If Not IsFolder(mKeys, mCodeDestroy(mCompteur), sData.CodeDelimitation) Then RemoveTotalPrice(mCodeDestroy(mCompteur), mCodeVAT, mPrice_Total, mPrice_TotalTTC, mBuildingContract_Price_Total, mBuildingContract_Price_TotalTTC, mBuildingContract_Price_Total_Reserved, mBuildingContract_Price_TotalTTC_Reserved, mBuildingContract_CodeAffected)
            Next
        End Using
        Me.sData.Remove(mCodeDestroy.ToArray)
        Try
            ' Batch rows exist only for top-level codes; a failure here, such as a missing batch
            ' table, is ignored so the removal still completes.
            If Not Code.Contains(sData.CodeDelimitation) Then mParent.Generalities.sDataBatch.Remove({Code})
        Catch ex As System.Exception
        End Try
        Try
            If Not Code.Contains(sData.CodeDelimitation) Then mParent.Generalities.sDataBatchAllocation.Remove({Code})
        Catch ex As System.Exception
        End Try
        mSelections.Remove(mCodeDestroy.ToArray)
        RefreshControlView()
    End Sub
    ''' <summary>
    ''' Array form of Remove: collects codes for every requested entry against one key snapshot and
    ''' throws only when none of them resolve. After the rows go, it clears sDataBatch for the
    ''' top-level entries; it does not touch sDataBatchAllocation.
    ''' </summary>
    Public Sub Remove(ByRef Code() As String) Implements _EstimatedSpecificationsDefinition.Remove
        If Me.sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.InvalidatedWhileSaleEstimatesLocked)
        Dim mKeys() As String = Me.sData.Keys, mCodeDestroy As New List(Of String)
        If mKeys Is Nothing OrElse mKeys.Length = 0 Then Throw New ExceptionTranslated(Translation.Message.CopyWithoutItem)
        For mLcv As Integer = 0 To Code.Length - 1
            RemoveCode(Me.sData, mKeys, "Code", Code(mLcv), mCodeDestroy)
        Next
        If mCodeDestroy.Count = 0 Then Throw New ExceptionTranslated(Translation.Message.UnknownCodeLibrary, Join(Code, ", "))
        SuppressLink(Code, mCodeDestroy)
        For mCompteur As Integer = 0 To mCodeDestroy.Count - 1
            Dim mCodeVAT As Integer = GetIntegerValue(mCodeDestroy(mCompteur), "Price_CodeVAT"), mPrice_Total As Double = GetDoubleValue(mCodeDestroy(mCompteur), "Price_Total"), mPrice_TotalTTC As Double = GetDoubleValue(mCodeDestroy(mCompteur), "Price_TotalTTC")
            Dim mBuildingContract_Price_Total As Double = GetDoubleValue(mCodeDestroy(mCompteur), "BuildingContract_Price_Total"), mBuildingContract_Price_TotalTTC As Double = GetDoubleValue(mCodeDestroy(mCompteur), "BuildingContract_Price_TotalTTC"),
                mBuildingContract_Price_Total_Reserved As Double = GetDoubleValue(mCodeDestroy(mCompteur), "BuildingContract_Price_Total_Reserved"), mBuildingContract_Price_TotalTTC_Reserved As Double = GetDoubleValue(mCodeDestroy(mCompteur), "BuildingContract_Price_TotalTTC_Reserved")
            Dim mBuildingContract_CodeAffected As String = GetStringValue(mCodeDestroy(mCompteur), "BuildingContract_CodeAffected")
            If Not IsFolder(mKeys, mCodeDestroy(mCompteur), sData.CodeDelimitation) Then
                RemoveTotalPrice(mCodeDestroy(mCompteur), mCodeVAT, mPrice_Total, mPrice_TotalTTC, mBuildingContract_Price_Total, mBuildingContract_Price_TotalTTC, mBuildingContract_Price_Total_Reserved, mBuildingContract_Price_TotalTTC_Reserved, mBuildingContract_CodeAffected)
            End If
        Next
        Me.sData.Remove(mCodeDestroy.ToArray)
        Try
            For Each mValue As String In Code
                ' GetLevelCode 0 marks a top-level code, the only kind that owns batch rows.
                If GetLevelCode(mValue, sData.CodeDelimitation) = 0 Then mParent.Generalities.sDataBatch.Remove({mValue})
            Next
        Catch ex As System.Exception
        End Try
        mSelections.Remove(mCodeDestroy.ToArray)
        RefreshControlView()
    End Sub
    ''' <summary>
    ''' Both item overloads reject Nothing and then remove by the item's code.
    ''' </summary>
    Public Sub Remove(ByRef ThisItem As SubWorkDefinition)
        If ThisItem Is Nothing Then Throw New ExceptionTranslated(Translation.Message.MandatoryParameter, "ThisItem")
        Me.Remove(ThisItem.Code)
    End Sub
    Public Sub Remove(ByRef ThisItem As EstimatedSpecificationDefinition) Implements _EstimatedSpecificationsDefinition.Remove, IElements(Of EstimatedSpecificationDefinition).Remove
        If ThisItem Is Nothing Then Throw New ExceptionTranslated(Translation.Message.MandatoryParameter, "ThisItem")
        Me.Remove(ThisItem.Code)
    End Sub
    ''' <summary>
    ''' Negates the captured amounts and propagates them: up this table's parent chain, and, when
    ''' the line had an affected code, up the building contract from that code. For a line with
    ''' Price_Total 100, each ancestor's Price_Total drops by 100, rounded.
    ''' </summary>
    Private Sub RemoveTotalPrice(ByVal Code As String, ByVal Price_CodeVAT As Integer, ByVal Price_Total As Double, ByVal Price_TotalTTC As Double,
                                 ByVal BuildingContract_Price_Total As Double, ByVal BuildingContract_Price_TotalTTC As Double, ByVal BuildingContract_Price_Total_Reserved As Double,
                                 ByVal BuildingContract_Price_TotalTTC_Reserved As Double, ByVal BuildingContract_CodeAffected As String)
        UpdateParentPrice(Code, Price_CodeVAT, -Price_Total, -Price_TotalTTC, -BuildingContract_Price_Total_Reserved, -BuildingContract_Price_TotalTTC_Reserved)
        If BuildingContract_CodeAffected.Length > 0 Then mParent.BuildingContract.UpdateParentPrice(BuildingContract_CodeAffected, Price_CodeVAT, -BuildingContract_Price_Total, -BuildingContract_Price_TotalTTC, -BuildingContract_Price_Total_Reserved, -BuildingContract_Price_TotalTTC_Reserved)
    End Sub
    ''' <summary>
    ''' Friend write helpers used by item wrappers; each refuses changes while the table is
    ''' read-only.
    ''' </summary>
    Friend Sub Update(ByVal Code As String, ByVal NameOfColumn As String, ByVal Value As Object)
        If Me.sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.InvalidatedWhileSaleEstimatesLocked)
        Me.sData.Update(Code, NameOfColumn, Value)
    End Sub
    Friend Sub Update(ByVal Code As String, ByRef Value As ValuesDefinition)
        If Me.sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.InvalidatedWhileSaleEstimatesLocked)
        Me.sData.Update(Code, Value)
    End Sub
    Friend Sub Updates(ByRef Filtre As FiltersDefinition, ByVal Values As ValuesDefinition)
        If Me.sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.InvalidatedWhileSaleEstimatesLocked)
        Me.sData.Updates(Filtre, Values)
    End Sub
#End Region

#Region "IDataCopyStruct"
    ''' <summary>
    ''' Renames a code and everything GeneralsMat.ChangeCode maps along with it. Each old→new pair
    ''' is applied as a filtered Code update with an UpdateCode undo row, and then UpdateLink moves
    ''' the link and batch rows to the new codes.
    ''' </summary>
    Public Sub ChangeCode(ByVal Code As String, ByVal ToCode As String) Implements _EstimatedSpecificationsDefinition.ChangeCode, IElements(Of EstimatedSpecificationDefinition).ChangeCode
        If Me.sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.InvalidatedWhileSaleEstimatesLocked)
        Dim mKeys() As String = Me.sData.Keys, mValue1 As Library.CopyDefinition
        If mKeys Is Nothing OrElse mKeys.Length = 0 Then Throw New ExceptionTranslated(Translation.Message.CopyWithoutItem)
        mValue1 = New Library.CopyDefinition
        GeneralsMat.ChangeCode(mKeys, Me.sData.CodeDelimitation, Me.sData.CodeFormat, Me.sData.AutoResizeCodeFormat, Code, ToCode, mValue1)
        ' An empty mapping means the source code was not found.
        If mValue1.Count = 0 Then Throw New ExceptionTranslated(Translation.Message.UnknownCodeLibrary, Code)
        mKeys = mValue1.Keys
        For mCompteur As Integer = 0 To mValue1.Count - 1
            Using mFilter As New FiltersDefinition(Me.sData.Columns)
                mFilter.Add(FilterCondition.EitherOr, "Code", FilterOperator.Equal, mKeys(mCompteur))
                Using mValues As New ValuesDefinition(Me.sData.Columns)
                    mValues.Add("Code", mValue1(mKeys(mCompteur)))
                    ' The undo row is logged before the update, with the new code as target and
                    ' the old code as value.
                    mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.UpdateCode, TableOfSaleEstimates.Name.EstimatedSpecifications, mValue1(mKeys(mCompteur)), "Code", mKeys(mCompteur)))
                    Me.sData.Updates(mFilter, mValues)
                End Using
            End Using
        Next
        UpdateLink(mKeys, mValue1)
        RefreshControlView()
    End Sub
    ''' <summary>
    ''' Default duplicate copies every kind of link and quantity data.
    ''' </summary>
    Public Sub DuplicateCode(ByVal Code As String, ByVal ToCode As String) Implements IElements(Of EstimatedSpecificationDefinition).DuplicateCode
        DuplicateCode(Code, ToCode, True, True, True, True, True)
    End Sub
    Public Sub DuplicateCode(ByVal Code As String, ByVal ToCode As String, ByVal IncludeContractor As Boolean)
        DuplicateCode(Code, ToCode, True, True, True, IncludeContractor, True)
    End Sub
    ''' <summary>
    ''' Private interface adapters route both DuplicateCode signatures to the public overload.
    ''' </summary>
    Private Sub _DuplicateCode(ByVal Code As String, ByVal ToCode As String, ByVal IncludeContractor As Boolean) Implements _EstimatedSpecificationsDefinition.DuplicateCode
        Me.DuplicateCode(Code, ToCode, IncludeContractor)
    End Sub
    Private Sub IElementsPrice_DuplicateCode(ByVal Code As String, ByVal ToCode As String, ByVal IncludeContractor As Boolean) Implements IElementsPrice(Of EstimatedSpecificationDefinition).DuplicateCode
        Me.DuplicateCode(Code, ToCode, IncludeContractor)
    End Sub

    ''' <summary>
    ''' Include flags set by DuplicateCode and read by IncludeLink, so IncludeLink only behaves as
    ''' intended when called from within DuplicateCode.
    ''' </summary>
    Dim mIncludeWork, mIncludeArticle, mIncludeTechnicalSpecification, mIncludeContractor, mIncludeQuantity As Boolean

    ''' <summary>
    ''' Copies a code and its subtree to ToCode. GeneralsMat.DuplicateCode returns two maps:
    ''' mValue1, source codes to their copies, and mFolderValue2, existing codes that must shift to
    ''' make room. The shifts are applied and their links moved first; then the rows are copied, the
    ''' chosen link kinds duplicated, and every new row and link row logged for undo.
    ''' </summary>
    Public Sub DuplicateCode(ByVal Code As String, ByVal ToCode As String, ByVal IncludeWork As Boolean, ByVal IncludeArticle As Boolean, ByVal IncludeTechnicalSpecification As Boolean, ByVal IncludeContractor As Boolean, ByVal IncludeQuantity As Boolean)
        mIncludeWork = IncludeWork
        mIncludeArticle = IncludeArticle
        mIncludeTechnicalSpecification = IncludeTechnicalSpecification
        mIncludeContractor = IncludeContractor
        mIncludeQuantity = IncludeQuantity
        Dim mKeys(), mKeys1() As String
        Dim mRow As Row
        If Me.sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.InvalidatedWhileSaleEstimatesLocked)
        mKeys = Me.sData.Keys
        If mKeys Is Nothing OrElse mKeys.Length = 0 Then Throw New ExceptionTranslated(Translation.Message.CopyWithoutItem)
        Using mValue1 As New Library.CopyDefinition
            Using mFolderValue2 As New Library.CopyDefinition
                GeneralsMat.DuplicateCode(mKeys, Me.sData.CodeDelimitation, Me.sData.CodeFormat, Me.sData.AutoResizeCodeFormat, Code, ToCode, mValue1, mFolderValue2)

                If mValue1.Count = 0 Then Throw New ExceptionTranslated(Translation.Message.UnknownCodeLibrary, Code)
                ' Existing codes are renamed before the copies are inserted, so the copies cannot
                ' clash with them.
                If mFolderValue2.Count > 0 Then
                    mKeys = mFolderValue2.Keys
                    For mCompteur As Integer = 0 To mFolderValue2.Count - 1
                        Using mFilter As New FiltersDefinition(Me.sData.Columns)
                            mFilter.Add(FilterCondition.EitherOr, "Code", FilterOperator.Equal, mKeys(mCompteur))
                            Using mValues As New ValuesDefinition(Me.sData.Columns)
                                mValues.Add("Code", mFolderValue2(mKeys(mCompteur)))
                                mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.UpdateCode, TableOfSaleEstimates.Name.EstimatedSpecifications, mFolderValue2(mKeys(mCompteur)), "Code", mKeys(mCompteur)))
                                Me.sData.Updates(mFilter, mValues)
                            End Using
                        End Using
                    Next
                    UpdateLink(mKeys, mFolderValue2)
                End If
            End Using
            ' sData.Add with a copy map inserts one new row per pair.
            Me.sData.Add(mValue1)
            mKeys = mValue1.Keys
            ' IncludeLink copies the link rows of each source code to its new code, for the kinds
            ' enabled by the flags.
            IncludeLink(mKeys, mValue1)
            ' For each copied code, the new row and each of its copied link rows get an undo
            ' entry, read back under the new code; each kind is logged only when its include flag
            ' is set and its table exists.
            For mCompteur As Integer = 0 To mKeys.Length - 1
                mRow = Me.sData.Rows(mValue1(mKeys(mCompteur)))
                mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Add, TableOfSaleEstimates.Name.EstimatedSpecifications, mValue1(mKeys(mCompteur)), mRow))
                If IncludeArticle AndAlso Not sDataArticlesLink Is Nothing Then
                    mKeys1 = sDataArticlesLink.Keys(mValue1(mKeys(mCompteur)))
                    If Not mKeys1 Is Nothing AndAlso mKeys1.Length > 0 Then
                        For mCompteur1 As Integer = 0 To mKeys1.Length - 1
                            mRow = sDataArticlesLink.Rows(mValue1(mKeys(mCompteur)), mKeys1(mCompteur1))
                            mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Add, TableOfSaleEstimates.Name.EstimatedSpecifications, TableOfSaleEstimates.Name.Articles, mValue1(mKeys(mCompteur)), mKeys1(mCompteur1), "", mRow))
                        Next
                    End If
                End If

                If IncludeContractor AndAlso Not sDataContractorsLink Is Nothing Then
                    mKeys1 = sDataContractorsLink.Keys(mValue1(mKeys(mCompteur)))
                    If Not mKeys1 Is Nothing AndAlso mKeys1.Length > 0 Then
                        For mCompteur1 As Integer = 0 To mKeys1.Length - 1
                            mRow = sDataContractorsLink.Rows(mValue1(mKeys(mCompteur)), mKeys1(mCompteur1))
                            mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Add, TableOfSaleEstimates.Name.EstimatedSpecifications, TableOfSaleEstimates.Name.Contractors, mValue1(mKeys(mCompteur)), mKeys1(mCompteur1), "", mRow))
                        Next
                    End If
                End If

                If IncludeTechnicalSpecification AndAlso Not sDataTechnicalSpecificationsLink Is Nothing Then
                    mKeys1 = sDataTechnicalSpecificationsLink.Keys(mValue1(mKeys(mCompteur)))
                    If Not mKeys1 Is Nothing AndAlso mKeys1.Length > 0 Then
                        For mCompteur1 As Integer = 0 To mKeys1.Length - 1
                            mRow = sDataTechnicalSpecificationsLink.Rows(mValue1(mKeys(mCompteur)), mKeys1(mCompteur1))
                            mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Add, TableOfSaleEstimates.Name.EstimatedSpecifications, TableOfSaleEstimates.Name.TechnicalSpecifications, mValue1(mKeys(mCompteur)), mKeys1(mCompteur1), "", mRow))
                        Next
                    End If
                End If

                If IncludeWork AndAlso Not sDataWorksLink Is Nothing Then
                    mKeys1 = sDataWorksLink.Keys(mValue1(mKeys(mCompteur)))
                    If Not mKeys1 Is Nothing AndAlso mKeys1.Length > 0 Then
                        For mCompteur1 As Integer = 0 To mKeys1.Length - 1
                            mRow = sDataWorksLink.Rows(mValue1(mKeys(mCompteur)), mKeys1(mCompteur1))
                            mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Add, TableOfSaleEstimates.Name.EstimatedSpecifications, TableOfSaleEstimates.Name.EstimatedSpecifications, mValue1(mKeys(mCompteur)), mKeys1(mCompteur1), "", mRow))
                        Next
                    End If
                End If

                ' Quantitative rows have a three-part key, so each copy is logged with Code and
                ' Code2 from its KeyDefinition2.
                If IncludeQuantity AndAlso Not sDataQuantitativeLink Is Nothing Then
                    Dim mKeyQtt() As KeyDefinition2 = sDataQuantitativeLink.Keys(mValue1(mKeys(mCompteur)))
                    If Not mKeyQtt Is Nothing AndAlso mKeyQtt.Length > 0 Then
                        For mCompteur1 As Integer = 0 To mKeyQtt.Length - 1
                            mRow = sDataQuantitativeLink.Rows(mValue1(mKeys(mCompteur)), mKeyQtt(mCompteur1).Code, mKeyQtt(mCompteur1).Code2)
                            mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Add, TableOfSaleEstimates.Name.EstimatedSpecifications, TableOfSaleEstimates.Name.Quantitative, mValue1(mKeys(mCompteur)), mKeyQtt(mCompteur1).Code, mKeyQtt(mCompteur1).Code2, mRow))
                        Next
                    End If
                End If
            Next
        End Using
        ' The copy's parent becomes a folder if the copy is its first child.
        SetFolderParameters(GetParentCode(ToCode))
        RefreshControlView()
    End Sub
    ''' <summary>
    ''' Shifts codes to open a slot at Code: GeneralsMat.ShiftCode returns old→new pairs, which are
    ''' applied with undo rows and followed by UpdateLink, as in ChangeCode.
    ''' </summary>
    Public Sub ShiftCode(ByVal Code As String) Implements IElements(Of EstimatedSpecificationDefinition).ShiftCode
        If Me.sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.InvalidatedWhileSaleEstimatesLocked)
        Dim mKeys() As String = Me.sData.Keys
        If mKeys Is Nothing OrElse mKeys.Length = 0 Then Throw New ExceptionTranslated(Translation.Message.CopyWithoutItem)

        Using mValue1 As New Library.CopyDefinition
            GeneralsMat.ShiftCode(mKeys, Me.sData.CodeDelimitation, Me.sData.CodeFormat, Me.sData.AutoResizeCodeFormat, Code, mValue1, Nothing)
            If mValue1.Count = 0 Then Throw New ExceptionTranslated(Translation.Message.UnknownCodeLibrary, Code)
            mKeys = mValue1.Keys
            For mCompteur As Integer = 0 To mValue1.Count - 1
                Using mFilter As New FiltersDefinition(Me.sData.Columns)
                    mFilter.Add(FilterCondition.EitherOr, "Code", FilterOperator.Equal, mKeys(mCompteur))
                    Using mValues As New ValuesDefinition(Me.sData.Columns)
                        mValues.Add("Code", mValue1(mKeys(mCompteur)))
                        mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.UpdateCode, TableOfSaleEstimates.Name.EstimatedSpecifications, mValue1(mKeys(mCompteur)), "Code", mKeys(mCompteur)))
                        Me.sData.Updates(mFilter, mValues)
                    End Using
                End Using
            Next
            UpdateLink(mKeys, mValue1)
        End Using
        RefreshControlView()
    End Sub
    ''' <summary>
    ''' Turns a line into a folder when it has just got its first child: its quantity and price
    ''' fields are reset to neutral values and all its links are removed, each with undo rows; an
    ''' empty code, meaning no parent, does nothing.
    ''' </summary>
    Private Sub SetFolderParameters(ByVal Code As String)
        If Code.Length > 0 Then
            Dim mKeys() As String, mCompteur As Integer, mKeyLinks() As KeyDefinition2
            mKeys = sData.Keys
            mCompteur = Array.IndexOf(mKeys, Code)
            ' The reset runs when the key two places after Code does not start with Code, or when
            ' Code is second to last; with children listed right after their parent, that is the
            ' case where Code has exactly one child, the one just added.
            If (mCompteur < mKeys.Length - 2 AndAlso Not mKeys(mCompteur + 2).StartsWith(Code)) OrElse mCompteur = mKeys.Length - 2 Then
                Using mValues1 As New Library.ValuesDefinition(Me.sData.Columns)
                    Dim mRowChild As Row = Me.sData.Rows(Code)
                    ' Each field is reset only if it differs from the folder value: quantities
                    ' become 1 for Quantity and Quantity_Total and 0 otherwise, prices and
                    ' building-contract codes are cleared, the unit becomes the default, and
                    ' HiddenQty and BuildingContract_HiddenQty become True.
                    If mRowChild.ContainsKey("HiddenQty") AndAlso Not mRowChild.Item4("HiddenQty") Then mValues1.Add("HiddenQty", True)
                    If mRowChild.ContainsKey("Unit") AndAlso mRowChild.Item("Unit") <> GeneralsMat.Translator.GetDefaultUnit Then mValues1.Add("Unit", GeneralsMat.Translator.GetDefaultUnit)
                    If mRowChild.ContainsKey("Formula") AndAlso mRowChild.Item1("Formula").Length > 0 Then mValues1.Add("Formula", "")
                    If mRowChild.ContainsKey("Quantity_Formula") AndAlso mRowChild.Item3("Quantity_Formula") <> 0 Then mValues1.Add("Quantity_Formula", 0.0)
                    If mRowChild.ContainsKey("Quantity_Location") AndAlso mRowChild.Item3("Quantity_Location") <> 0 Then mValues1.Add("Quantity_Location", 0.0)
                    If mRowChild.ContainsKey("Quantity") AndAlso mRowChild.Item3("Quantity") <> 1 Then mValues1.Add("Quantity", 1.0)
                    If mRowChild.ContainsKey("Quantity_Multiple") AndAlso mRowChild.Item3("Quantity_Multiple") <> 0 Then mValues1.Add("Quantity_Multiple", 0.0)
                    If mRowChild.ContainsKey("Quantity_Total") AndAlso mRowChild.Item3("Quantity_Total") <> 1 Then mValues1.Add("Quantity_Total", 1.0)
                    If mRowChild.ContainsKey("Price_Purchase") AndAlso mRowChild.Item3("Price_Purchase") <> 0 Then mValues1.Add("Price_Purchase", 0.0)
                    If mRowChild.ContainsKey("Price_RateFG") AndAlso mRowChild.Item3("Price_RateFG") <> 0 Then mValues1.Add("Price_RateFG", 0.0)
                    If mRowChild.ContainsKey("Price_Production") AndAlso mRowChild.Item3("Price_Production") <> 0 Then mValues1.Add("Price_Production", 0.0)
                    If mRowChild.ContainsKey("Price_RateBen") AndAlso mRowChild.Item3("Price_RateBen") <> 0 Then mValues1.Add("Price_RateBen", 0.0)
                    If mRowChild.ContainsKey("Price_Unit") AndAlso mRowChild.Item3("Price_Unit") <> 0 Then mValues1.Add("Price_Unit", 0.0)
                    If mRowChild.ContainsKey("Price_CodeVAT") AndAlso mRowChild.Item2("Price_CodeVAT") <> 0 Then mValues1.Add("Price_CodeVAT", 0)
                    If mRowChild.ContainsKey("Price_UnitVAT") AndAlso mRowChild.Item3("Price_UnitVAT") <> 0 Then mValues1.Add("Price_UnitVAT", 0.0)
                    If mRowChild.ContainsKey("Price_UnitTTC") AndAlso mRowChild.Item3("Price_UnitTTC") <> 0 Then mValues1.Add("Price_UnitTTC", 0.0)
                    If mRowChild.ContainsKey("BuildingContract_CodeAffected") AndAlso Len(mRowChild.Item1("BuildingContract_CodeAffected")) > 0 Then mValues1.Add("BuildingContract_CodeAffected", "")
                    If mRowChild.ContainsKey("BuildingContract_CodeEnd") AndAlso Len(mRowChild.Item1("BuildingContract_CodeEnd")) > 0 Then mValues1.Add("BuildingContract_CodeEnd", "")
                    If mRowChild.ContainsKey("BuildingContract_HiddenQty") AndAlso Not mRowChild.Item4("BuildingContract_HiddenQty") Then mValues1.Add("BuildingContract_HiddenQty", True)
                    If mRowChild.ContainsKey("BuildingContract_Reserved") AndAlso mRowChild.Item4("BuildingContract_Reserved") Then mValues1.Add("BuildingContract_Reserved", False)
                    If mRowChild.ContainsKey("BuildingContract_Weighting") AndAlso mRowChild.Item3("BuildingContract_Weighting") <> 0 Then mValues1.Add("BuildingContract_Weighting", 0.0)
                    ' The totals are cleared and HiddenPrice set only when at least one field
                    ' above needed a reset; a row already in folder shape is left untouched.
                    If mValues1.Count > 0 Then
                        If mRowChild.ContainsKey("Price_Total") AndAlso mRowChild.Item3("Price_Total") <> 0 Then mValues1.Add("Price_Total", 0.0)
                        If mRowChild.ContainsKey("Price_TotalTTC") AndAlso mRowChild.Item3("Price_TotalTTC") <> 0 Then mValues1.Add("Price_TotalTTC", 0.0)
                        If mRowChild.ContainsKey("Price_TotalVAT") AndAlso mRowChild.Item3("Price_TotalVAT") <> 0 Then mValues1.Add("Price_TotalVAT", 0.0)
                        If mRowChild.ContainsKey("BuildingContract_Price_Total") AndAlso mRowChild.Item3("BuildingContract_Price_Total") <> 0 Then mValues1.Add("BuildingContract_Price_Total", 0.0)
                        If mRowChild.ContainsKey("BuildingContract_Price_TotalVAT") AndAlso mRowChild.Item3("BuildingContract_Price_TotalVAT") <> 0 Then mValues1.Add("BuildingContract_Price_TotalVAT", 0.0)
                        If mRowChild.ContainsKey("BuildingContract_Price_TotalTTC") AndAlso mRowChild.Item3("BuildingContract_Price_TotalTTC") <> 0 Then mValues1.Add("BuildingContract_Price_TotalTTC", 0.0)
                        If mRowChild.ContainsKey("BuildingContract_Price_Total_Reserved") AndAlso mRowChild.Item3("BuildingContract_Price_Total_Reserved") <> 0 Then mValues1.Add("BuildingContract_Price_Total_Reserved", 0.0)
                        If mRowChild.ContainsKey("BuildingContract_Price_TotalVAT_Reserved") AndAlso mRowChild.Item3("BuildingContract_Price_TotalVAT_Reserved") <> 0 Then mValues1.Add("BuildingContract_Price_TotalVAT_Reserved", 0.0)
                        If mRowChild.ContainsKey("BuildingContract_Price_TotalTTC_Reserved") AndAlso mRowChild.Item3("BuildingContract_Price_TotalTTC_Reserved") <> 0 Then mValues1.Add("BuildingContract_Price_TotalTTC_Reserved", 0.0)
                        mValues1.Add("HiddenPrice", True)
                        ' The undo row keeps the whole row as it was before the reset, then the
                        ' new values are written through Update, which enforces the lock check.
                        mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Update, TableOfSaleEstimates.Name.EstimatedSpecifications, Code, mRowChild))
                        Me.Update(Code, mValues1)
                    Else
                        ' The row read for comparison is released at once when nothing needs
                        ' writing.
                        mRowChild.Dispose()
                        mRowChild = Nothing
                    End If
                End Using
                ' Each existing link row of the new folder is logged as a Remove undo entry before
                ' its link table drops every row keyed by this code; this runs whether or not any
                ' value above was reset.
                If Not sDataWorksLink Is Nothing Then
                    mKeys = sDataWorksLink.Keys(Code)
                    If Not mKeys Is Nothing AndAlso mKeys.Length > 0 Then
                        For mCompteur1 As Integer = 0 To mKeys.Length - 1
                            mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Remove, TableOfSaleEstimates.Name.EstimatedSpecifications, TableOfSaleEstimates.Name.EstimatedSpecifications, Code, mKeys(mCompteur1), "", sDataWorksLink.Rows(Code, mKeys(mCompteur1))))
                        Next
                        sDataWorksLink.Remove({Code})
                    End If
                End If
                If Not sDataArticlesLink Is Nothing Then
                    mKeys = sDataArticlesLink.Keys(Code)
                    If Not mKeys Is Nothing AndAlso mKeys.Length > 0 Then
                        For mCompteur1 As Integer = 0 To mKeys.Length - 1
                            mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Remove, TableOfSaleEstimates.Name.EstimatedSpecifications, TableOfSaleEstimates.Name.Articles, Code, mKeys(mCompteur1), "", sDataArticlesLink.Rows(Code, mKeys(mCompteur1))))
                        Next
                        sDataArticlesLink.Remove({Code})
                    End If
                End If
                If Not sDataTechnicalSpecificationsLink Is Nothing Then
                    mKeys = sDataTechnicalSpecificationsLink.Keys(Code)
                    If Not mKeys Is Nothing AndAlso mKeys.Length > 0 Then
                        For mCompteur1 As Integer = 0 To mKeys.Length - 1
                            mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Remove, TableOfSaleEstimates.Name.EstimatedSpecifications, TableOfSaleEstimates.Name.TechnicalSpecifications, Code, mKeys(mCompteur1), "", sDataTechnicalSpecificationsLink.Rows(Code, mKeys(mCompteur1))))
                        Next
                        sDataTechnicalSpecificationsLink.Remove({Code})
                    End If
                End If
                If Not sDataContractorsLink Is Nothing Then
                    mKeys = sDataContractorsLink.Keys(Code)
                    If Not mKeys Is Nothing AndAlso mKeys.Length > 0 Then
                        For mCompteur1 As Integer = 0 To mKeys.Length - 1
                            mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Remove, TableOfSaleEstimates.Name.EstimatedSpecifications, TableOfSaleEstimates.Name.Contractors, Code, mKeys(mCompteur1), "", sDataContractorsLink.Rows(Code, mKeys(mCompteur1))))
                        Next
                        sDataContractorsLink.Remove({Code})
                    End If
                End If
                If Not sDataQuantitativeLink Is Nothing Then
                    mKeyLinks = sDataQuantitativeLink.Keys(Code)
                    If Not mKeyLinks Is Nothing AndAlso mKeyLinks.Length > 0 Then
                        For mCompteur1 As Integer = 0 To mKeyLinks.Length - 1
                            mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Remove, TableOfSaleEstimates.Name.EstimatedSpecifications, TableOfSaleEstimates.Name.Quantitative, Code, mKeyLinks(mCompteur1).Code, mKeyLinks(mCompteur1).Code2, sDataQuantitativeLink.Rows(Code, mKeyLinks(mCompteur1).Code, mKeyLinks(mCompteur1).Code2)))
                        Next
                        sDataQuantitativeLink.Remove({Code})
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Clears every link held by the destroyed codes. Collected codes that are sub-works and were
    ''' not requested directly are removed through Remove, which recurses through their own links
    ''' and totals. Then the codes' rows are dropped from each link table and the batch tables, with
    ''' any failure ignored.
    ''' </summary>
    Private Sub SuppressLink(ByVal CodeComeFrom() As String, ByRef Result As List(Of String))
        Dim mCompteur As Integer
        If Not sDataWorksLink Is Nothing Then
            For mCompteur = 0 To Result.Count - 1
                ' Result is read by index while Remove runs on a sub-work; the removed codes' rows
                ' are dropped from the tables, not from this list.
                If Array.IndexOf(CodeComeFrom, Result(mCompteur)) < 0 AndAlso IsSubWork(Result(mCompteur)) Then Me.Remove(Result(mCompteur))
            Next
            Try
                ' The works link is cleared with Remove and then with Remove2; each call's failure
                ' is ignored independently.
                sDataWorksLink.Remove(Result.ToArray)
            Catch ex As Exception
            End Try
            Try
                sDataWorksLink.Remove2(Result.ToArray)
            Catch ex As Exception
            End Try
        End If
        If Not sDataArticlesLink Is Nothing Then
            Try
                sDataArticlesLink.Remove(Result.ToArray)
            Catch ex As Exception
            End Try
        End If
        If Not sDataTechnicalSpecificationsLink Is Nothing Then
            Try
                sDataTechnicalSpecificationsLink.Remove(Result.ToArray)
            Catch ex As Exception
            End Try
        End If
        If Not sDataContractorsLink Is Nothing Then
            Try
                sDataContractorsLink.Remove(Result.ToArray)
            Catch ex As Exception
            End Try
        End If
        If Not sDataQuantitativeLink Is Nothing Then
            Try
                sDataQuantitativeLink.Remove(Result.ToArray)
            Catch ex As Exception
            End Try
        End If
        If Not mParent.Generalities.sDataBatch Is Nothing Then
            Try
                mParent.Generalities.sDataBatch.Remove(Result.ToArray)
            Catch ex As Exception
            End Try
        End If
        If Not mParent.Generalities.sDataBatchAllocation Is Nothing Then
            Try
                mParent.Generalities.sDataBatchAllocation.Remove(Result.ToArray)
            Catch ex As Exception
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Moves link and batch rows from old codes to new ones after a rename, using Result to map
    ''' each key. Each table gets one filter and one value set, seeded from the first key and then
    ''' overwritten per key instead of being rebuilt. Each moved link row is logged with an
    ''' UpdateCode undo entry that names the new owner code and keeps the old key in a small Row.
    ''' </summary>
    Private Sub UpdateLink(ByRef mKeys() As String, ByRef Result As CopyDefinition)
        Dim mCompteur, mCompteur1 As Integer, mEstSpecKeys() As String = Nothing, mEstimatedSpecification As Row = Nothing
        If Not sDataWorksLink Is Nothing Then
            Using mFilters As New FiltersDefinition(sDataWorksLink.Columns)
                mFilters.Add(FilterCondition.None, "Code", FilterOperator.Equal, mKeys(0))
                Using mValues1 As New ValuesDefinition(sDataWorksLink.Columns)
                    mValues1.Add("Code", Result(mKeys(0)))
                    ' Only keys that own works-link rows are updated; Keys returns Nothing for a
                    ' code with none.
                    For mCompteur = 0 To mKeys.Length - 1
                        mEstSpecKeys = sDataWorksLink.Keys(mKeys(mCompteur))
                        If Not mEstSpecKeys Is Nothing Then
                            mFilters.Item(0).Value = mKeys(mCompteur)
                            mValues1.Item(0).Value = Result(mKeys(mCompteur))
                            sDataWorksLink.Updates(mFilters, mValues1)
                            For mCompteur1 = 0 To mEstSpecKeys.Length - 1
                                mEstimatedSpecification = New Row
                                mEstimatedSpecification.Add("Code", mKeys(mCompteur))
                                mEstimatedSpecification.Add("CodeWork", mEstSpecKeys(mCompteur1))
                                mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.UpdateCode, TableOfSaleEstimates.Name.EstimatedSpecifications, TableOfSaleEstimates.Name.EstimatedSpecifications, Result(mKeys(mCompteur)), mEstSpecKeys(mCompteur1), "", mEstimatedSpecification))
                            Next
                        End If
                    Next
                End Using
            End Using
            ' A second pass renames the same codes where they appear as the linked sub-work in the
            ' CodeWork column, found through Keys2, so links from other lines to a renamed
            ' sub-work still resolve.
            Using mFilters As New FiltersDefinition(sDataWorksLink.Columns)
                mFilters.Add(FilterCondition.None, "CodeWork", FilterOperator.Equal, mKeys(0))
                Using mValues1 As New ValuesDefinition(sDataWorksLink.Columns)
                    mValues1.Add("CodeWork", Result(mKeys(0)))
                    For mCompteur = 0 To mKeys.Length - 1
                        mEstSpecKeys = sDataWorksLink.Keys2(mKeys(mCompteur))
                        If Not mEstSpecKeys Is Nothing Then
                            mFilters.Item(0).Value = mKeys(mCompteur)
                            mValues1.Item(0).Value = Result(mKeys(mCompteur))
                            sDataWorksLink.Updates(mFilters, mValues1)
                            For mCompteur1 = 0 To mEstSpecKeys.Length - 1
                                mEstimatedSpecification = New Row
                                mEstimatedSpecification.Add("Code", mEstSpecKeys(mCompteur1))
                                mEstimatedSpecification.Add("CodeWork", mKeys(mCompteur))
                                mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.UpdateCode, TableOfSaleEstimates.Name.EstimatedSpecifications, TableOfSaleEstimates.Name.EstimatedSpecifications, mEstSpecKeys(mCompteur1), Result(mKeys(mCompteur)), "", mEstimatedSpecification))
                            Next
                        End If
                    Next
                End Using
            End Using
        End If
        ' Article, technical-specification and contractor links follow the same pattern on their
        ' Code column only.
        If Not sDataArticlesLink Is Nothing Then
            Using mFilters As New FiltersDefinition(sDataArticlesLink.Columns)
                mFilters.Add(FilterCondition.None, "Code", FilterOperator.Equal, mKeys(0))
                Using mValues1 As New ValuesDefinition(sDataArticlesLink.Columns)
                    mValues1.Add("Code", Result(mKeys(0)))
                    For mCompteur = 0 To mKeys.Length - 1
                        mEstSpecKeys = sDataArticlesLink.Keys(mKeys(mCompteur))
                        If Not mEstSpecKeys Is Nothing Then
                            mFilters.Item(0).Value = mKeys(mCompteur)
                            mValues1.Item(0).Value = Result(mKeys(mCompteur))
                            sDataArticlesLink.Updates(mFilters, mValues1)
                            For mCompteur1 = 0 To mEstSpecKeys.Length - 1
                                mEstimatedSpecification = New Row
                                mEstimatedSpecification.Add("Code", mKeys(mCompteur))
                                mEstimatedSpecification.Add("CodeArticle", mEstSpecKeys(mCompteur1))
                                mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.UpdateCode, TableOfSaleEstimates.Name.EstimatedSpecifications, TableOfSaleEstimates.Name.Articles, Result(mKeys(mCompteur)), mEstSpecKeys(mCompteur1), "", mEstimatedSpecification))
                            Next
                        End If
                    Next
                End Using
            End Using
        End If

        If Not sDataTechnicalSpecificationsLink Is Nothing Then
            Using mFilters As New FiltersDefinition(sDataTechnicalSpecificationsLink.Columns)
                mFilters.Add(FilterCondition.None, "Code", FilterOperator.Equal, mKeys(0))
                Using mValues1 As New ValuesDefinition(sDataTechnicalSpecificationsLink.Columns)
                    mValues1.Add("Code", Result(mKeys(0)))
                    For mCompteur = 0 To mKeys.Length - 1
                        mEstSpecKeys = sDataTechnicalSpecificationsLink.Keys(mKeys(mCompteur))
                        If Not mEstSpecKeys Is Nothing Then
                            mFilters.Item(0).Value = mKeys(mCompteur)
                            mValues1.Item(0).Value = Result(mKeys(mCompteur))
                            sDataTechnicalSpecificationsLink.Updates(mFilters, mValues1)
                            For mCompteur1 = 0 To mEstSpecKeys.Length - 1
                                mEstimatedSpecification = New Row
                                mEstimatedSpecification.Add("Code", mKeys(mCompteur))
                                mEstimatedSpecification.Add("CodeTechnicalSpecification", mEstSpecKeys(mCompteur1))
                                mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.UpdateCode, TableOfSaleEstimates.Name.EstimatedSpecifications, TableOfSaleEstimates.Name.TechnicalSpecifications, Result(mKeys(mCompteur)), mEstSpecKeys(mCompteur1), "", mEstimatedSpecification))
                            Next
                        End If
                    Next
                End Using
            End Using
        End If

        If Not sDataContractorsLink Is Nothing Then
            Using mFilters As New FiltersDefinition(sDataContractorsLink.Columns)
                mFilters.Add(FilterCondition.None, "Code", FilterOperator.Equal, mKeys(0))
                Using mValues1 As New ValuesDefinition(sDataContractorsLink.Columns)
                    mValues1.Add("Code", Result(mKeys(0)))
                    For mCompteur = 0 To mKeys.Length - 1
                        mEstSpecKeys = sDataContractorsLink.Keys(mKeys(mCompteur))
                        If Not mEstSpecKeys Is Nothing Then
                            mFilters.Item(0).Value = mKeys(mCompteur)
                            mValues1.Item(0).Value = Result(mKeys(mCompteur))
                            sDataContractorsLink.Updates(mFilters, mValues1)
                            For mCompteur1 = 0 To mEstSpecKeys.Length - 1
                                mEstimatedSpecification = New Row
                                mEstimatedSpecification.Add("Code", mKeys(mCompteur))
                                mEstimatedSpecification.Add("CodeContractor", mEstSpecKeys(mCompteur1))
                                mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.UpdateCode, TableOfSaleEstimates.Name.EstimatedSpecifications, TableOfSaleEstimates.Name.Contractors, Result(mKeys(mCompteur)), mEstSpecKeys(mCompteur1), "", mEstimatedSpecification))
                            Next
                        End If
                    Next
                End Using
            End Using
        End If

        ' Quantitative links are renamed on Code; their undo rows keep CodeQuantity and
        ' CodeLocation as the other two key parts.
        If Not sDataQuantitativeLink Is Nothing Then
            Using mFilters As New FiltersDefinition(sDataQuantitativeLink.Columns)
                mFilters.Add(FilterCondition.None, "Code", FilterOperator.Equal, mKeys(0))
                Using mValues1 As New ValuesDefinition(sDataQuantitativeLink.Columns)
                    mValues1.Add("Code", Result(mKeys(0)))
                    Dim mKeysQtt() As KeyDefinition2
                    For mCompteur = 0 To mKeys.Length - 1
                        mKeysQtt = sDataQuantitativeLink.Keys(mKeys(mCompteur))
                        If Not mKeysQtt Is Nothing Then
                            mFilters.Item(0).Value = mKeys(mCompteur)
                            mValues1.Item(0).Value = Result(mKeys(mCompteur))
                            sDataQuantitativeLink.Updates(mFilters, mValues1)
                            For mCompteur1 = 0 To mKeysQtt.Length - 1
                                mEstimatedSpecification = New Row
                                mEstimatedSpecification.Add("Code", mKeys(mCompteur))
                                mEstimatedSpecification.Add("CodeQuantity", mKeysQtt(mCompteur1).Code)
                                mEstimatedSpecification.Add("CodeLocation", mKeysQtt(mCompteur1).Code2)
                                mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.UpdateCode, TableOfSaleEstimates.Name.EstimatedSpecifications, TableOfSaleEstimates.Name.Quantitative, Result(mKeys(mCompteur)), mKeysQtt(mCompteur1).Code, mKeysQtt(mCompteur1).Code2, mEstimatedSpecification))
                            Next
                        End If
                    Next
                End Using
            End Using
        End If
        ' Batch rows exist only for top-level codes, so three cases arise. A top-level code that
        ' stays top-level has its rows renamed. One that becomes nested loses its rows. A nested
        ' code that becomes top-level gets one new row per VAT code. A nested code staying nested
        ' is skipped.
        Dim mRefreshGenerals As Boolean = False
        If Not mParent.Generalities.sDataBatch Is Nothing Then
            Using mFilters As New FiltersDefinition(mParent.Generalities.sDataBatch.Columns)
                mFilters.Add(FilterCondition.None, "Code", FilterOperator.Equal, mKeys(0))
                Using mValues1 As New ValuesDefinition(mParent.Generalities.sDataBatch.Columns)
                    mValues1.Add("Code", Result(mKeys(0)))
                    Dim mKeyBatch(), mKeyVAT() As String

                    mKeyVAT = mParent.VATs.Keys
                    For mCompteur = 0 To mKeys.Length - 1
                        If Not mKeys(mCompteur).Contains(sData.CodeDelimitation) AndAlso Not Result(mKeys(mCompteur)).Contains(sData.CodeDelimitation) Then
                            mKeyBatch = mParent.Generalities.sDataBatch.Keys(mKeys(mCompteur))
                            If Not mKeyBatch Is Nothing Then
                                mFilters.Item(0).Value = mKeys(mCompteur)
                                mValues1.Item(0).Value = Result(mKeys(mCompteur))
                                mParent.Generalities.sDataBatch.Updates(mFilters, mValues1)
                                For mCompteur1 = 0 To mKeyBatch.Length - 1
                                    mEstimatedSpecification = New Row
                                    mEstimatedSpecification.Add("Code", mKeys(mCompteur))
                                    mEstimatedSpecification.Add("CodeVAT", mKeyBatch(mCompteur1))
                                    mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.UpdateCode, TableOfSaleEstimates.Name.Generals, -2, Result(mKeys(mCompteur)), mKeyBatch(mCompteur1), "", mEstimatedSpecification))
                                Next
                            End If
                        ElseIf Not mKeys(mCompteur).Contains(sData.CodeDelimitation) Then
                            mKeyBatch = mParent.Generalities.sDataBatch.Keys(mKeys(mCompteur))
                            If Not mKeyBatch Is Nothing Then
                                For mCompteur1 = 0 To mKeyBatch.Length - 1
                                    mEstimatedSpecification = mParent.Generalities.sDataBatch.Rows(mKeys(mCompteur), mKeyBatch(mCompteur1))
                                    mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Remove, TableOfSaleEstimates.Name.Generals, -2, mKeys(mCompteur), mKeyBatch(mCompteur1), "", mEstimatedSpecification))
                                Next
                                mParent.Generalities.sDataBatch.Remove({mKeys(mCompteur)})
                                ' Generalities is refreshed at the end only when batch rows were
                                ' added or removed; a plain rename does not set the flag.
                                mRefreshGenerals = True
                            End If
                        ElseIf Not Result(mKeys(mCompteur)).Contains(sData.CodeDelimitation) Then
                            For mCompteur1 = 0 To mKeyVAT.Length - 1
                                mParent.Generalities.sDataBatch.Add(Result(mKeys(mCompteur)), mKeyVAT(mCompteur1), Nothing)
                                mEstimatedSpecification = mParent.Generalities.sDataBatch.Rows(Result(mKeys(mCompteur)), mKeyVAT(mCompteur1))
                                mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Add, TableOfSaleEstimates.Name.Generals, -2, Result(mKeys(mCompteur)), mKeyVAT(mCompteur1), "", mEstimatedSpecification))
                            Next
                            mRefreshGenerals = True
                        End If
                    Next
                End Using
            End Using
        End If
        ' Allocation rows follow the same three cases, one row per top-level code, with membership
        ' tested against the full key list.
        If Not mParent.Generalities.sDataBatchAllocation Is Nothing Then
            Using mFilters As New FiltersDefinition(mParent.Generalities.sDataBatchAllocation.Columns)
                mFilters.Add(FilterCondition.None, "Code", FilterOperator.Equal, mKeys(0))
                Using mValues1 As New ValuesDefinition(mParent.Generalities.sDataBatchAllocation.Columns)
                    mValues1.Add("Code", Result(mKeys(0)))
                    Dim mKeyBatch() As String
                    For mCompteur = 0 To mKeys.Length - 1
                        If Not mKeys(mCompteur).Contains(sData.CodeDelimitation) AndAlso Not Result(mKeys(mCompteur)).Contains(sData.CodeDelimitation) Then
                            mKeyBatch = mParent.Generalities.sDataBatchAllocation.Keys
                            If Not mKeyBatch Is Nothing AndAlso Array.IndexOf(mKeyBatch, mKeys(mCompteur)) > -1 Then
                                mFilters.Item(0).Value = mKeys(mCompteur)
                                mValues1.Item(0).Value = Result(mKeys(mCompteur))
                                mParent.Generalities.sDataBatchAllocation.Updates(mFilters, mValues1)
                                mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.UpdateCode, TableOfSaleEstimates.Name.BatchAllocation, Result(mKeys(mCompteur)), "Code", mKeys(mCompteur)))
                            End If
                        ElseIf Not mKeys(mCompteur).Contains(sData.CodeDelimitation) Then
                            mKeyBatch = mParent.Generalities.sDataBatchAllocation.Keys
                            If Not mKeyBatch Is Nothing AndAlso Array.IndexOf(mKeyBatch, mKeys(mCompteur)) > -1 Then
                                mEstimatedSpecification = mParent.Generalities.sDataBatchAllocation.Rows(mKeys(mCompteur))
                                mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Remove, TableOfSaleEstimates.Name.BatchAllocation, mKeys(mCompteur), mEstimatedSpecification))
                                mParent.Generalities.sDataBatchAllocation.Remove({mKeys(mCompteur)})
                            End If
                        ElseIf Not Result(mKeys(mCompteur)).Contains(sData.CodeDelimitation) Then
                            mParent.Generalities.sDataBatchAllocation.Add(Result(mKeys(mCompteur)), Nothing)
                            mEstimatedSpecification = mParent.Generalities.sDataBatchAllocation.Rows(Result(mKeys(mCompteur)))
                            mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Add, TableOfSaleEstimates.Name.BatchAllocation, Result(mKeys(mCompteur)), mEstimatedSpecification))
                        End If
                    Next
                End Using
            End Using
        End If
        ' Done once after both batch tables are settled rather than per code.
        If mRefreshGenerals Then mParent.Generalities.Refresh()
    End Sub
    ''' <summary>
    ''' Builds, for each link kind enabled by the include flags, a copy map limited to the source
    ''' codes that own link rows of that kind, and lets the link table copy those rows to the new
    ''' codes; a kind with no owners is left untouched.
    ''' </summary>
    Private Sub IncludeLink(ByRef mKeys() As String, ByRef Result As CopyDefinition)
        Dim mCompteur As Integer
        If mIncludeWork AndAlso Not sDataWorksLink Is Nothing Then
            Using mDataValue As New Library.CopyDefinition
                For mCompteur = 0 To mKeys.Length - 1
                    If Not sDataWorksLink.Keys(mKeys(mCompteur)) Is Nothing Then mDataValue.Add(mKeys(mCompteur), Result(mKeys(mCompteur)))
                Next
                If mDataValue.Count > 0 Then sDataWorksLink.Add(mDataValue)
            End Using
        End If

        If mIncludeArticle AndAlso Not sDataArticlesLink Is Nothing Then
            Using mDataValue As New Library.CopyDefinition
                For mCompteur = 0 To mKeys.Length - 1
                    If Not sDataArticlesLink.Keys(mKeys(mCompteur)) Is Nothing Then mDataValue.Add(mKeys(mCompteur), Result(mKeys(mCompteur)))
                Next
                If mDataValue.Count > 0 Then sDataArticlesLink.Add(mDataValue)
            End Using
        End If

        If mIncludeTechnicalSpecification AndAlso Not sDataTechnicalSpecificationsLink Is Nothing Then
            Using mDataValue As New Library.CopyDefinition
                For mCompteur = 0 To mKeys.Length - 1
                    If Not sDataTechnicalSpecificationsLink.Keys(mKeys(mCompteur)) Is Nothing Then mDataValue.Add(mKeys(mCompteur), Result(mKeys(mCompteur)))
                Next
                If mDataValue.Count > 0 Then sDataTechnicalSpecificationsLink.Add(mDataValue)
            End Using
        End If

        If mIncludeContractor AndAlso Not sDataContractorsLink Is Nothing Then
            Using mDataValue As New Library.CopyDefinition
                For mCompteur = 0 To mKeys.Length - 1
                    If Not sDataContractorsLink.Keys(mKeys(mCompteur)) Is Nothing Then mDataValue.Add(mKeys(mCompteur), Result(mKeys(mCompteur)))
                Next
                If mDataValue.Count > 0 Then sDataContractorsLink.Add(mDataValue)
            End Using
        End If

        If mIncludeQuantity AndAlso Not sDataQuantitativeLink Is Nothing Then
            Using mDataValue As New Library.CopyDefinition
                For mCompteur = 0 To mKeys.Length - 1
                    If Not sDataQuantitativeLink.Keys(mKeys(mCompteur)) Is Nothing Then mDataValue.Add(mKeys(mCompteur), Result(mKeys(mCompteur)))
                Next
                If mDataValue.Count > 0 Then sDataQuantitativeLink.Add(mDataValue)
            End Using
        End If
    End Sub

#End Region

#Region "EstimatedSpecifications"
    ''' <summary>
    ''' Adds the given differences to the parent's totals and recurses up the chain. The parent's
    ''' building-contract totals are set to the same new values as its price totals, and each VAT
    ''' column is derived as the new TTC total minus the new plain total. When there is no parent,
    ''' the code itself is top-level and the amounts go to Generalities for its batch rows instead.
    ''' </summary>
    Friend Sub UpdateParentPrice(ByVal Code As String, ByVal CodeTVA As Integer, ByVal Diff_Total As Double, ByVal Diff_TotalTTC As Double, ByVal Diff_BuildTotalReserved As Double, ByVal Diff_BuildTotalTTCReserved As Double)
        Dim mCodeParent As String
        ' Only the price differences decide whether anything propagates; reserved
        ' building-contract differences alone stop here.
        If Diff_Total = 0 AndAlso Diff_TotalTTC = 0 Then Exit Sub
        mCodeParent = GetParentCode(Code)
        If Len(mCodeParent) = 0 Then
            'Si Il n'y a pas de parent, c'est lui meme le parent
            mParent.Generalities.UpdatePrice_VAT(Code, CodeTVA, Diff_Total, Diff_BuildTotalReserved, Diff_BuildTotalTTCReserved)
            Exit Sub
        End If
        Dim mEstimatedSpecification As EstimatedSpecificationDefinition = Me(mCodeParent)
        Try
            Dim mNewPrice, mNewTotal, mNewBuildTotalReserved, mNewBuildTotalTTCReserved As Double
            ' New totals are the parent's current values plus the differences, rounded by the
            ' price plugin; for example, a parent at 250 with Diff_Total -100 becomes 150.
            mNewPrice = GetPrice_Rounded(mEstimatedSpecification.Price_Total + Diff_Total)
            mNewTotal = GetPrice_Rounded(mEstimatedSpecification.Price_TotalTTC + Diff_TotalTTC)
            mNewBuildTotalReserved = GetPrice_Rounded(mEstimatedSpecification.BuildingContract_Price_Total_Reserved + Diff_BuildTotalReserved)
            mNewBuildTotalTTCReserved = GetPrice_Rounded(mEstimatedSpecification.BuildingContract_Price_TotalTTC_Reserved + Diff_BuildTotalTTCReserved)
            Using mValues As New ValuesDefinition(Me.sData.Columns)
                mValues.Add("Price_Total", mNewPrice)
                mValues.Add("Price_TotalVAT", GetPrice_Rounded(mNewTotal - mNewPrice))
                mValues.Add("Price_TotalTTC", mNewTotal)
                mValues.Add("BuildingContract_Price_Total", mNewPrice)
                mValues.Add("BuildingContract_Price_TotalVAT", GetPrice_Rounded(mNewTotal - mNewPrice))
                mValues.Add("BuildingContract_Price_TotalTTC", mNewTotal)
                mValues.Add("BuildingContract_Price_Total_Reserved", mNewBuildTotalReserved)
                mValues.Add("BuildingContract_Price_TotalVAT_Reserved", GetPrice_Rounded(mNewBuildTotalTTCReserved - mNewBuildTotalReserved))
                mValues.Add("BuildingContract_Price_TotalTTC_Reserved", mNewBuildTotalTTCReserved)
                ' The parent's full row is logged before it changes, so undo restores all nine
                ' columns together.
                mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Update, TableOfSaleEstimates.Name.EstimatedSpecifications, mCodeParent, mEstimatedSpecification.GetRow))
                Update(mCodeParent, mValues)
            End Using
            ' The same differences, unchanged, are passed on from the parent to the grandparent,
            ' so every ancestor moves by the same amount.
            UpdateParentPrice(mCodeParent, CodeTVA, Diff_Total, Diff_TotalTTC, Diff_BuildTotalReserved, Diff_BuildTotalTTCReserved)
        Finally
            mEstimatedSpecification?.Dispose()
        End Try
    End Sub
#End Region

#Region "getCode"
    Public Function GetCodesWithUnit(ByVal Unit As String) As String()
        Return GetCodesWithUnits({Unit})
    End Function
    ''' <summary>
    ''' One EitherOr condition per unit returns the codes of lines whose unit equals any of those
    ''' given.
    ''' </summary>
    Public Function GetCodesWithUnits(ByVal Units() As String) As String()
        Dim mCodes() As String
        Using mFilters As New FiltersDefinition(Me.sData.Columns)
            For mCompteur As Integer = 0 To Units.Length - 1
                mFilters.Add(FilterCondition.EitherOr, "Unit", FilterOperator.Equal, Units(mCompteur))
            Next
            mCodes = Me.sData.GetKeys(mFilters)
        End Using
        Return mCodes
    End Function
#End Region

#Region "Function, Sub"

    ''' <summary>
    ''' Opens the modal edit form for a line and returns the code shown in the form after OK, which
    ''' may differ from the code passed in. On cancel, an unknown code or any error, the original
    ''' code comes back; errors are shown in a message box rather than thrown.
    ''' </summary>
    Public Function ShowLine(ByVal Code As String) As String
        Dim mEstimatesSpecifications As EstimatedSpecificationDefinition
        Try
            mEstimatesSpecifications = Me(Code)
            Try
                If mEstimatesSpecifications Is Nothing Then Exit Try
                Using mFrm As New frmEstimatedSpecification(mParent, frmIProperty.enMode.Modify, mEstimatesSpecifications.IsFolder)
                    mFrm.SetValues(mEstimatesSpecifications, False)
                    If mFrm.ShowDialog = Windows.Forms.DialogResult.OK Then Code = mFrm.txtCode.Text
                    mFrm.Close()
                End Using
            Finally
                mEstimatesSpecifications?.Dispose()
            End Try
        Catch ex As System.Exception
            SendMessageBox(mParent, MsgBoxStyle.Exclamation, ex)
        End Try
        Return Code
    End Function
    ''' <summary>
    ''' Proposes the next free code, at the top level or as the first free child of CodeParent, then
    ''' opens the creation form for a new empty item. Returns the item's code when the user
    ''' confirms, or "" on cancel or error.
    ''' </summary>
    Public Function ShowCreateLine(ByVal CodeParent As String) As String
        Dim mCode As String = ""
        Dim mKeys() As String, mEstimatedSpecifications As EstimatedSpecificationDefinition
        Dim mFrm As frmEstimatedSpecification
        Try
            Dim mCodeEstimatesSpecifications As String = ""
            ' An empty table or an empty CodeParent both start from "0" at the top level; with a
            ' parent, the search starts from "CodeParent<delimiter>0" so GetNextCode lands on a
            ' child slot.
            If Count = 0 Then
                mCodeEstimatesSpecifications = GetNextCode("0", CodeDelimitation, CodeFormat, AutoResizeCodeFormat, True)
            ElseIf CodeParent.Length > 0 Then
                mCodeEstimatesSpecifications = GetNextCode(CodeParent & CodeDelimitation & "0", CodeDelimitation, CodeFormat, AutoResizeCodeFormat, True)
            Else
                mCodeEstimatesSpecifications = GetNextCode("0", CodeDelimitation, CodeFormat, AutoResizeCodeFormat, True)
            End If
            mKeys = Keys
            If Not mKeys Is Nothing Then
                ' GetNextCode is reapplied until the proposal is absent from the current keys.
                Do While Array.IndexOf(mKeys, mCodeEstimatesSpecifications) >= 0
                    mCodeEstimatesSpecifications = GetNextCode(mCodeEstimatesSpecifications, CodeDelimitation, CodeFormat, AutoResizeCodeFormat, True)
                Loop
            End If
            mEstimatedSpecifications = New EstimatedSpecificationDefinition(mParent, mCodeEstimatesSpecifications, Nothing)
            Try
                If mEstimatedSpecifications Is Nothing Then Throw New ExceptionTranslated(Translation.Message.AddFailedValueNotSet)
                mFrm = New frmEstimatedSpecification(mParent, frmIProperty.enMode.Create, False)
                Try
                    mFrm.SetValues(mEstimatedSpecifications, False)
                    If mFrm.ShowDialog = Windows.Forms.DialogResult.OK Then mCode = mEstimatedSpecifications.Code
                    mFrm.Close()
                Finally
                    mFrm?.Dispose()
                End Try
            Finally
                mEstimatedSpecifications?.Dispose()
            End Try
        Catch ex As System.Exception
            SendMessageBox(mParent, MsgBoxStyle.Critical, ex)
        End Try
        Return mCode
    End Function
#End Region

#Region "ApplyArrondi"
    ''' <summary>
    ''' Rounding goes through the parent's plugins: quantities per unit, prices by one shared rule;
    ''' every stored quantity and total in this class passes through these two helpers.
    ''' </summary>
    Private Function GetQuantity_Rounded(ByVal Value As Double, ByVal Unit As String) As Double
        Return mParent.Plugin.ArroundQuantity.GetRounded(Value, Unit)
    End Function
    Private Function GetPrice_Rounded(ByVal Value As Double) As Double
        Return mParent.Plugin.ArroundPrice.GetRounded(Value)
    End Function
#End Region

#Region "Layout"
    ''' <summary>
    ''' Returns a copy of the table's layout so callers can change it freely; a layout with no grid
    ''' columns gets the defaults set below.
    ''' </summary>
    Public Function GetLayout() As TableViewStyle.ViewStyle Implements IElements(Of EstimatedSpecificationDefinition).GetLayout
        Dim mViewStyle As TableViewStyle.ViewStyle
        mViewStyle = sData.Layout.Clone
        If mViewStyle Is Nothing Then mViewStyle = New TableViewStyle.ViewStyle
        If mViewStyle.Data.Grid.Columns.Count = 0 Then
            mViewStyle.Data.Grid.BreakByLevel0 = True
            mViewStyle.Data.Grid.MainData = 0
            mViewStyle.Data.Grid.SecondaryData = -1
        End If
        Return mViewStyle
    End Function
#End Region

#Region "ControlToView"
    ''' <summary>
    ''' Hooks a view to this table: it marks BuildingContract_Reserved as the reserved column,
    ''' initializes the view with sData, the rounding plugins and the selections, and registers it
    ''' once for later refreshes.
    ''' </summary>
    Public Sub SetToControlView(ByRef CView As ControlToView) Implements _EstimatedSpecificationsDefinition.SetToControlView
        If CView Is Nothing Then Exit Sub
        CView.ReservedColumn = "BuildingContract_Reserved"
        CView.Initialize(sData, mParent.Plugin.ArroundPrice, mParent.Plugin.ArroundQuantity, mParent.Plugin.ArroundRate, mSelections)
        If mUpdateControlView.IndexOf(CView) < 0 Then mUpdateControlView.Add(CView)

    End Sub
    Public Sub SetToControlView(ByRef CView As Object) Implements _EstimatedSpecificationsDefinition.SetToControlView, IElements(Of EstimatedSpecificationDefinition).SetToControlView
        SetToControlView(CType(CView, ControlToView))
    End Sub
    ''' <summary>
    ''' A collector view is initialized with the printer document as well, and its tree view is what
    ''' gets registered for refreshes.
    ''' </summary>
    Public Sub SetToCollectorView(ByRef CView As CollectorView)
        If CView Is Nothing Then Exit Sub
        CView.ReservedColumn = "BuildingContract_Reserved"
        CView.Initialize(Me.sData, mParent.Plugin.ArroundPrice, mParent.Plugin.ArroundQuantity, mParent.Plugin.ArroundRate, mSelections, mParent.Printer.Document)
        If mUpdateControlView.IndexOf(CView.GetTreeView) < 0 Then mUpdateControlView.Add(CView.GetTreeView)
    End Sub
    Public Sub SetToCollectorView(ByRef CView As Object) Implements _EstimatedSpecificationsDefinition.SetToCollectorView, IElements(Of EstimatedSpecificationDefinition).SetToCollectorView
        SetToCollectorView(CType(CView, CollectorView))
    End Sub
    ''' <summary>
    ''' Refreshes every registered view; only when none is registered (or all entries are Nothing)
    ''' are the tables reloaded directly.
    ''' </summary>
    Protected Friend Sub RefreshControlView()
        Dim mSync As Boolean = False
        For Each mControl As ControlToView In mUpdateControlView
            If Not mControl Is Nothing Then
                mSync = True
                mControl.Refresh()
            End If
        Next
        If Not mSync Then
            If Not sData Is Nothing Then sData.Refresh()
            If Not sDataArticlesLink Is Nothing Then sDataArticlesLink.Refresh()
            If Not sDataContractorsLink Is Nothing Then sDataContractorsLink.Refresh()
            If Not sDataQuantitativeLink Is Nothing Then sDataQuantitativeLink.Refresh()
            If Not sDataTechnicalSpecificationsLink Is Nothing Then sDataTechnicalSpecificationsLink.Refresh()
            If Not sDataWorksLink Is Nothing Then sDataWorksLink.Refresh()
        End If
    End Sub
    Friend Function GetUpdateControlView() As ControlToView() Implements IElements(Of EstimatedSpecificationDefinition).GetUpdateControlView
        Return mUpdateControlView.ToArray
    End Function
    ''' <summary>
    ''' Replaces the registered views with the given ones, then initializes and refreshes each
    ''' against this table; Nothing or an empty array just clears the list.
    ''' </summary>
    Friend Sub SetUpdateControlView(ByRef Controls() As ControlToView) Implements IElements(Of EstimatedSpecificationDefinition).SetUpdateControlView
        Dim mCViews As ControlToView
        mUpdateControlView.Clear()
        If Not Controls Is Nothing AndAlso Controls.Length > 0 Then mUpdateControlView.AddRange(Controls)
        For Each mCViews In mUpdateControlView
            mCViews.Initialize(Me.sData, mParent.Plugin.ArroundPrice, mParent.Plugin.ArroundQuantity, mParent.Plugin.ArroundRate, mSelections)
            mCViews.Refresh()
        Next
    End Sub
#End Region

#Region "Columns"
    ''' <summary>
    ''' Returns the table's columns plus every column the estimate code expects but the table lacks,
    ''' each appended with the type and maximum length shown, so consumers always see the full
    ''' column set.
    ''' </summary>
    Public Function GetColumns() As Columns Implements IElements(Of EstimatedSpecificationDefinition).GetColumns
        Dim mColumns As Library.Columns, mTmp As Column
        mColumns = New Library.Columns(Me.sData.Columns.NameOfTable)
        For mCompteur As Integer = 0 To Me.sData.Columns.Count - 1
            mColumns.Add(Me.sData.Columns(mCompteur))
        Next
        If mColumns.IndexOf("CodeLibrary") < 0 Then
            mTmp = New Column
            mTmp.Name = "CodeLibrary"
            mTmp.MaxLength = 255
            mTmp.Type = ColumnTypeDefinition.String
            mColumns.Add(mTmp)
        End If
        If mColumns.IndexOf("SubWork") < 0 Then
            mTmp = New Column
            mTmp.Name = "SubWork"
            mTmp.Type = ColumnTypeDefinition.Boolean
            mColumns.Add(mTmp)
        End If
        If mColumns.IndexOf("Reference") < 0 Then
            mTmp = New Column
            mTmp.Name = "Reference"
            mTmp.MaxLength = 255
            mTmp.Type = ColumnTypeDefinition.String
            mColumns.Add(mTmp)
        End If
        If mColumns.IndexOf("Title") < 0 Then
            mTmp = New Column
            mTmp.Name = "Title"
            mTmp.MaxLength = 255
            mTmp.Type = ColumnTypeDefinition.String
            mColumns.Add(mTmp)
        End If
        If mColumns.IndexOf("Description") < 0 Then
            mTmp = New Column
            mTmp.Name = "Description"
            ' MaxLength -1 is used for the free-text columns Description, Formula and
            ' BuildingContract_Description, while short text columns get 255 and Unit gets 4.
            mTmp.MaxLength = -1
            mTmp.Type = ColumnTypeDefinition.String
            mColumns.Add(mTmp)
        End If
        If mColumns.IndexOf("Unit") < 0 Then
            mTmp = New Column
            mTmp.Name = "Unit"
            mTmp.MaxLength = 4
            mTmp.Type = ColumnTypeDefinition.String
            mColumns.Add(mTmp)
        End If
        If mColumns.IndexOf("Hidden") < 0 Then
            mTmp = New Column
            mTmp.Name = "Hidden"
            mTmp.Type = ColumnTypeDefinition.Boolean
            mColumns.Add(mTmp)
        End If
        If mColumns.IndexOf("HiddenCode") < 0 Then
            mTmp = New Column
            mTmp.Name = "HiddenCode"
            mTmp.Type = ColumnTypeDefinition.Boolean
            mColumns.Add(mTmp)
        End If
        If mColumns.IndexOf("HiddenPrice") < 0 Then
            mTmp = New Column
            mTmp.Name = "HiddenPrice"
            mTmp.Type = ColumnTypeDefinition.Boolean
            mColumns.Add(mTmp)
        End If
        If mColumns.IndexOf("HiddenQty") < 0 Then
            mTmp = New Column
            mTmp.Name = "HiddenQty"
            mTmp.Type = ColumnTypeDefinition.Boolean
            mColumns.Add(mTmp)
        End If
        If mColumns.IndexOf("Price_Purchase") < 0 Then
            mTmp = New Column
            mTmp.Name = "Price_Purchase"
            mTmp.Type = ColumnTypeDefinition.Number
            mColumns.Add(mTmp)
        End If

        If mColumns.IndexOf("Price_RateFG") < 0 Then
            mTmp = New Column
            mTmp.Name = "Price_RateFG"
            mTmp.Type = ColumnTypeDefinition.Number
            mColumns.Add(mTmp)
        End If
        If mColumns.IndexOf("Price_Production") < 0 Then
            mTmp = New Column
            mTmp.Name = "Price_Production"
            mTmp.Type = ColumnTypeDefinition.Number
            mColumns.Add(mTmp)
        End If


        If mColumns.IndexOf("Price_RateBen") < 0 Then
            mTmp = New Column
            mTmp.Name = "Price_RateBen"
            mTmp.Type = ColumnTypeDefinition.Number
            mColumns.Add(mTmp)
        End If
        If mColumns.IndexOf("Price_Unit") < 0 Then
            mTmp = New Column
            mTmp.Name = "Price_Unit"
            mTmp.Type = ColumnTypeDefinition.Number
            mColumns.Add(mTmp)
        End If
        If mColumns.IndexOf("Price_CodeVAT") < 0 Then
            mTmp = New Column
            mTmp.Name = "Price_CodeVAT"
            mTmp.Type = ColumnTypeDefinition.Integer
            mColumns.Add(mTmp)
        End If
        If mColumns.IndexOf("Price_UnitVAT") < 0 Then
            mTmp = New Column
            mTmp.Name = "Price_UnitVAT"
            mTmp.Type = ColumnTypeDefinition.Number
            mColumns.Add(mTmp)
        End If
        If mColumns.IndexOf("Price_UnitTTC") < 0 Then
            mTmp = New Column
            mTmp.Name = "Price_UnitTTC"
            mTmp.Type = ColumnTypeDefinition.Number
            mColumns.Add(mTmp)
        End If
        If mColumns.IndexOf("Formula") < 0 Then
            mTmp = New Column
            mTmp.Name = "Formula"
            mTmp.MaxLength = -1
            mTmp.Type = ColumnTypeDefinition.String
            mColumns.Add(mTmp)
        End If
        If mColumns.IndexOf("Quantity_Formula") < 0 Then
            mTmp = New Column
            mTmp.Name = "Quantity_Formula"
            mTmp.Type = ColumnTypeDefinition.Number
            mColumns.Add(mTmp)
        End If
        If mColumns.IndexOf("Quantity_Location") < 0 Then
            mTmp = New Column
            mTmp.Name = "Quantity_Location"
            mTmp.Type = ColumnTypeDefinition.Number
            mColumns.Add(mTmp)
        End If
        If mColumns.IndexOf("Quantity") < 0 Then
            mTmp = New Column
            mTmp.Name = "Quantity"
            mTmp.Type = ColumnTypeDefinition.Number
            mColumns.Add(mTmp)
        End If
        If mColumns.IndexOf("Quantity_Multiple") < 0 Then
            mTmp = New Column
            mTmp.Name = "Quantity_Multiple"
            mTmp.Type = ColumnTypeDefinition.Number
            mColumns.Add(mTmp)
        End If
        If mColumns.IndexOf("Quantity_Total") < 0 Then
            mTmp = New Column
            mTmp.Name = "Quantity_Total"
            mTmp.Type = ColumnTypeDefinition.Number
            mColumns.Add(mTmp)
        End If
        If mColumns.IndexOf("Price_Total") < 0 Then
            mTmp = New Column
            mTmp.Name = "Price_Total"
            mTmp.Type = ColumnTypeDefinition.Number
            mColumns.Add(mTmp)
        End If
        If mColumns.IndexOf("Price_TotalVAT") < 0 Then
            mTmp = New Column
            mTmp.Name = "Price_TotalVAT"
            mTmp.Type = ColumnTypeDefinition.Number
            mColumns.Add(mTmp)
        End If
        If mColumns.IndexOf("Price_TotalTTC") < 0 Then
            mTmp = New Column
            mTmp.Name = "Price_TotalTTC"
            mTmp.Type = ColumnTypeDefinition.Number
            mColumns.Add(mTmp)
        End If
        If mColumns.IndexOf("BuildingContract_CodeAffected") < 0 Then
            mTmp = New Column
            mTmp.Name = "BuildingContract_CodeAffected"
            mTmp.MaxLength = 255
            mTmp.Type = ColumnTypeDefinition.String
            mColumns.Add(mTmp)
        End If
        If mColumns.IndexOf("BuildingContract_CodeEnd") < 0 Then
            mTmp = New Column
            mTmp.Name = "BuildingContract_CodeEnd"
            mTmp.MaxLength = 255
            mTmp.Type = ColumnTypeDefinition.String
            mColumns.Add(mTmp)
        End If
        If mColumns.IndexOf("BuildingContract_Title") < 0 Then
            mTmp = New Column
            mTmp.Name = "BuildingContract_Title"
            mTmp.MaxLength = 255
            mTmp.Type = ColumnTypeDefinition.String
            mColumns.Add(mTmp)
        End If
        If mColumns.IndexOf("BuildingContract_Description") < 0 Then
            mTmp = New Column
            mTmp.Name = "BuildingContract_Description"
            mTmp.MaxLength = -1
            mTmp.Type = ColumnTypeDefinition.String
            mColumns.Add(mTmp)
        End If
        If mColumns.IndexOf("BuildingContract_Hidden") < 0 Then
            mTmp = New Column
            mTmp.Name = "BuildingContract_Hidden"
            mTmp.Type = ColumnTypeDefinition.Boolean
            mColumns.Add(mTmp)
        End If
        If mColumns.IndexOf("BuildingContract_HiddenCode") < 0 Then
            mTmp = New Column
            mTmp.Name = "BuildingContract_HiddenCode"
            mTmp.Type = ColumnTypeDefinition.Boolean
            mColumns.Add(mTmp)
        End If
        If mColumns.IndexOf("BuildingContract_HiddenPrice") < 0 Then
            mTmp = New Column
            mTmp.Name = "BuildingContract_HiddenPrice"
            mTmp.Type = ColumnTypeDefinition.Boolean
            mColumns.Add(mTmp)
        End If
        If mColumns.IndexOf("BuildingContract_HiddenQty") < 0 Then
            mTmp = New Column
            mTmp.Name = "BuildingContract_HiddenQty"
            mTmp.Type = ColumnTypeDefinition.Boolean
            mColumns.Add(mTmp)
        End If
        If mColumns.IndexOf("BuildingContract_ClosesCovered") < 0 Then
            mTmp = New Column
            mTmp.Name = "BuildingContract_ClosesCovered"
            mTmp.Type = ColumnTypeDefinition.Boolean
            mColumns.Add(mTmp)
        End If
        If mColumns.IndexOf("BuildingContract_Reserved") < 0 Then
            mTmp = New Column
            mTmp.Name = "BuildingContract_Reserved"
            mTmp.Type = ColumnTypeDefinition.Boolean
            mColumns.Add(mTmp)
        End If
        If mColumns.IndexOf("BuildingContract_Weighting") < 0 Then
            mTmp = New Column
            mTmp.Name = "BuildingContract_Weighting"
            mTmp.Type = ColumnTypeDefinition.Number
            mColumns.Add(mTmp)
        End If
        If mColumns.IndexOf("BuildingContract_Price_Total") < 0 Then
            mTmp = New Column
            mTmp.Name = "BuildingContract_Price_Total"
            mTmp.Type = ColumnTypeDefinition.Number
            mColumns.Add(mTmp)
        End If
        If mColumns.IndexOf("BuildingContract_Price_TotalVAT") < 0 Then
            mTmp = New Column
            mTmp.Name = "BuildingContract_Price_TotalVAT"
            mTmp.Type = ColumnTypeDefinition.Number
            mColumns.Add(mTmp)
        End If
        If mColumns.IndexOf("BuildingContract_Price_TotalTTC") < 0 Then
            mTmp = New Column
            mTmp.Name = "BuildingContract_Price_TotalTTC"
            mTmp.Type = ColumnTypeDefinition.Number
            mColumns.Add(mTmp)
        End If
        If mColumns.IndexOf("BuildingContract_Price_Total_Reserved") < 0 Then
            mTmp = New Column
            mTmp.Name = "BuildingContract_Price_Total_Reserved"
            mTmp.Type = ColumnTypeDefinition.Number
            mColumns.Add(mTmp)
        End If
        If mColumns.IndexOf("BuildingContract_Price_TotalVAT_Reserved") < 0 Then
            mTmp = New Column
            mTmp.Name = "BuildingContract_Price_TotalVAT_Reserved"
            mTmp.Type = ColumnTypeDefinition.Number
            mColumns.Add(mTmp)
        End If
        If mColumns.IndexOf("BuildingContract_Price_TotalTTC_Reserved") < 0 Then
            mTmp = New Column
            mTmp.Name = "BuildingContract_Price_TotalTTC_Reserved"
            mTmp.Type = ColumnTypeDefinition.Number
            mColumns.Add(mTmp)
        End If
        Return mColumns
    End Function
    ''' <summary>
    ''' Link-table column sets are built the same way: copy the table's columns, then append the
    ''' expected ones that are missing; these methods use the link table without a Nothing check.
    ''' </summary>
    Public Function GetColumnsArticlesLink() As Library.Columns
        Dim mColumns As Library.Columns, mTmp As Column
        mColumns = New Library.Columns(Me.sDataArticlesLink.Columns.NameOfTable)
        For mCompteur As Integer = 0 To Me.sDataArticlesLink.Columns.Count - 1
            mColumns.Add(Me.sDataArticlesLink.Columns(mCompteur))
        Next
        If mColumns.IndexOf("Quantity") < 0 Then
            mTmp = New Column
            mTmp.Name = "Quantity"
            mTmp.Type = ColumnTypeDefinition.Number
            mColumns.Add(mTmp)
        End If
        If mColumns.IndexOf("Quantity_Total") < 0 Then
            mTmp = New Column
            mTmp.Name = "Quantity_Total"
            mTmp.Type = ColumnTypeDefinition.Number
            mColumns.Add(mTmp)
        End If
        If mColumns.IndexOf("Price_RateFG") < 0 Then
            mTmp = New Column
            mTmp.Name = "Price_RateFG"
            mTmp.Type = ColumnTypeDefinition.Number
            mColumns.Add(mTmp)
        End If
        Return mColumns
    End Function
    Public Function GetColumnsContractorsLink() As Library.Columns
        Dim mColumns As Library.Columns, mTmp As Column
        mColumns = New Library.Columns(Me.sDataContractorsLink.Columns.NameOfTable)
        For mCompteur As Integer = 0 To Me.sDataContractorsLink.Columns.Count - 1
            mColumns.Add(Me.sDataContractorsLink.Columns(mCompteur))
        Next
        If mColumns.IndexOf("Reference") < 0 Then
            mTmp = New Column
            mTmp.Name = "Reference"
            mTmp.MaxLength = 255
            mTmp.Type = ColumnTypeDefinition.String
            mColumns.Add(mTmp)
        End If
        If mColumns.IndexOf("Title") < 0 Then
            mTmp = New Column
            mTmp.Name = "Title"
            mTmp.MaxLength = 255
            mTmp.Type = ColumnTypeDefinition.String
            mColumns.Add(mTmp)
        End If
        If mColumns.IndexOf("Selected") < 0 Then
            mTmp = New Column
            mTmp.Name = "Selected"
            mTmp.Type = ColumnTypeDefinition.Boolean
            mColumns.Add(mTmp)
        End If
        If mColumns.IndexOf("Price_Initial") < 0 Then
            mTmp = New Column
            mTmp.Name = "Price_Initial"
            mTmp.Type = ColumnTypeDefinition.Number
            mColumns.Add(mTmp)
        End If
        If mColumns.IndexOf("Price_RateDiscount1") < 0 Then
            mTmp = New Column
            mTmp.Name = "Price_RateDiscount1"
            mTmp.Type = ColumnTypeDefinition.Number
            mColumns.Add(mTmp)
        End If
        If mColumns.IndexOf("Price_RateDiscount2") < 0 Then
            mTmp = New Column
            mTmp.Name = "Price_RateDiscount2"
            mTmp.Type = ColumnTypeDefinition.Number
            mColumns.Add(mTmp)
        End If
        If mColumns.IndexOf("Price_Purchase") < 0 Then
            mTmp = New Column
            mTmp.Name = "Price_Purchase"
            mTmp.Type = ColumnTypeDefinition.Number
            mColumns.Add(mTmp)
        End If
        Return mColumns
    End Function
    Public Function GetColumnsQuantitativeLink() As Library.Columns
        Dim mColumns As Library.Columns, mTmp As Column
        mColumns = New Library.Columns(Me.sDataQuantitativeLink.Columns.NameOfTable)
        For mCompteur As Integer = 0 To Me.sDataQuantitativeLink.Columns.Count - 1
            mColumns.Add(Me.sDataQuantitativeLink.Columns(mCompteur))
        Next
        If mColumns.IndexOf("Quantity") < 0 Then
            mTmp = New Column
            mTmp.Name = "Quantity"
            mTmp.Type = ColumnTypeDefinition.Number
            mColumns.Add(mTmp)
        End If
        If mColumns.IndexOf("Coefficient") < 0 Then
            mTmp = New Column
            mTmp.Name = "Coefficient"
            mTmp.Type = ColumnTypeDefinition.Number
            mColumns.Add(mTmp)
        End If
        If mColumns.IndexOf("Quantity_Total") < 0 Then
            mTmp = New Column
            mTmp.Name = "Quantity_Total"
            mTmp.Type = ColumnTypeDefinition.Number
            mColumns.Add(mTmp)
        End If
        Return mColumns
    End Function
    ''' <summary>
    ''' Technical-specification links get no extra columns; the copy has exactly the table's own.
    ''' </summary>
    Public Function GetColumnsTechnicalSpecificationsLink() As Library.Columns
        Dim mColumns = New Library.Columns(Me.sDataTechnicalSpecificationsLink.Columns.NameOfTable)
        For mCompteur As Integer = 0 To Me.sDataTechnicalSpecificationsLink.Columns.Count - 1
            mColumns.Add(Me.sDataTechnicalSpecificationsLink.Columns(mCompteur))
        Next
        Return mColumns
    End Function
    Public Function GetColumnsWorksLink() As Library.Columns
        Dim mColumns As Library.Columns, mTmp As Column
        mColumns = New Library.Columns(Me.sDataWorksLink.Columns.NameOfTable)
        For mCompteur As Integer = 0 To Me.sDataWorksLink.Columns.Count - 1
            mColumns.Add(Me.sDataWorksLink.Columns(mCompteur))
        Next
        If mColumns.IndexOf("Quantity") < 0 Then
            mTmp = New Column
            mTmp.Name = "Quantity"
            mTmp.Type = ColumnTypeDefinition.Number
            mColumns.Add(mTmp)
        End If
        If mColumns.IndexOf("Quantity_Total") < 0 Then
            mTmp = New Column
            mTmp.Name = "Quantity_Total"
            mTmp.Type = ColumnTypeDefinition.Number
            mColumns.Add(mTmp)
        End If
        If mColumns.IndexOf("Price_RateFG") < 0 Then
            mTmp = New Column
            mTmp.Name = "Price_RateFG"
            mTmp.Type = ColumnTypeDefinition.Number
            mColumns.Add(mTmp)
        End If
        Return mColumns
    End Function
#End Region

#Region "Recodify"
    ''' <summary>
    ''' Renumbers codes in tree order, either for the whole table or for the selection together with
    ''' its ancestors. Each entry's last segment is set to Start when it opens a new level and is
    ''' otherwise advanced Increment times with GetNextValeur. Type then narrows which renames
    ''' apply, and the result is checked for collisions before the rows and links are renamed with
    ''' undo entries. It throws when the table is locked or empty, when a new code would clash with
    ''' an existing one, or when nothing changes.
    ''' </summary>
    Public Sub Recodify(ByVal Type As Library.Generals.RecodifyType, ByVal SelectionOnly As Boolean, ByVal Alphanumeric As Boolean, ByVal Start As String, ByVal Increment As Integer)
        If Me.sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.InvalidatedWhileSaleEstimatesLocked)

        Dim mKeys(), mNewKeys(), mStep() As String
        Dim mNewKeyFull, mChildCodeFull, mParentCode As String
        Dim mFolderResult As New List(Of String), mKeysResult As New List(Of String), mNewFolderName As New List(Of String)
        Dim mLevel, mCompteur As Integer
        Dim mNewKeysFullResult() As String

        mKeys = Me.sData.Keys
        If mKeys Is Nothing OrElse mKeys.Length = 0 Then Throw New ExceptionTranslated(Translation.Message.CopyWithoutItem)
        ' An empty selection falls back to renumbering the whole table.
        If SelectionOnly AndAlso mSelections.Count = 0 Then SelectionOnly = False
        If SelectionOnly Then
            mKeysResult.AddRange(mSelections.Keys)

            ' Ancestors missing from the selection are added so the tree walk sees each level in
            ' order; they are also noted in mNewFolderName, so their own codes are kept and only
            ' their children's prefixes follow them.
            For mCompteur = mKeysResult.Count - 1 To 0 Step -1
                mParentCode = GetParentCode(mKeysResult(mCompteur))
                Do While mParentCode.Length > 0 AndAlso Not mKeysResult.Contains(mParentCode)
                    mKeysResult.Add(mParentCode)
                    mNewFolderName.Add(mParentCode)
                    mParentCode = GetParentCode(mParentCode)
                Loop
            Next
            ' Sorting puts each parent right before its children, which the prefix rewrite in the
            ' main loop relies on.
            mKeysResult.Sort()
            mNewFolderName.Sort()
        Else
            mKeysResult.AddRange(Me.sData.Keys)
        End If

        ' mKeysResult keeps the original codes and mFolderResult the codes being rewritten; the
        ' two lists stay index-aligned through every removal below.
        mFolderResult.AddRange(mKeysResult)

        mNewKeys = New String() {}
        mCompteur = 0
        ' For keys 1, 1.1, 1.2 and 2, the first entry's last segment becomes Start; 1.1 opens
        ' level 1 with a second segment set to Start; 1.2 and 2 each advance the previous segment
        ' at their level.
        Do While mCompteur < mFolderResult.Count
            mChildCodeFull = mFolderResult(mCompteur)
            mLevel = GetLevelCode(mChildCodeFull, Me.CodeDelimitation)
            ' The first entry keeps its leading segments from its own code and only its last
            ' segment becomes Start.
            If mNewKeys.Length = 0 Then
                mStep = mChildCodeFull.Split(Me.CodeDelimitation)
                Do While mNewKeys.Length < (mLevel + 1)
                    ReDim Preserve mNewKeys(UBound(mNewKeys) + 1)
                    mNewKeys(UBound(mNewKeys)) = mStep(UBound(mNewKeys))
                Loop
                mNewKeys(UBound(mNewKeys)) = Start
                mNewKeys = MakeFormatCode(mNewKeys, Me.sData)
            ElseIf mNewKeys.Length < (mLevel + 1) Then
                Do While mNewKeys.Length < (mLevel + 1)
                    ReDim Preserve mNewKeys(UBound(mNewKeys) + 1)
                    mNewKeys(UBound(mNewKeys)) = Start
                Loop
                mNewKeys = MakeFormatCode(mNewKeys, Me.sData)
            ElseIf mNewKeys.Length > (mLevel + 1) Then
                Do While mNewKeys.Length > (mLevel + 1)
                    ReDim Preserve mNewKeys(UBound(mNewKeys) - 1)
                Loop
                For mOrdre As Integer = 1 To Increment
                    mNewKeys(UBound(mNewKeys)) = GetNextValeur(mNewKeys(UBound(mNewKeys)), True, Not Alphanumeric, False)
                Next
            Else
                For mOrdre As Integer = 1 To Increment
                    mNewKeys(UBound(mNewKeys)) = GetNextValeur(mNewKeys(UBound(mNewKeys)), True, Not Alphanumeric, False)
                Next
            End If
            mNewKeyFull = Join(mNewKeys, Me.CodeDelimitation)

            ' An entry whose code comes out unchanged is dropped from both lists without advancing
            ' the index; mNewKeys keeps its value, so numbering continues from it.
            If mKeysResult(mCompteur) = mNewKeyFull Then
                mKeysResult.RemoveAt(mCompteur)
                mFolderResult.RemoveAt(mCompteur)
                Continue Do
            End If

            ' The new prefix is written onto this entry and onto the following entries that start
            ' with its old code, stopping at the first that does not, so children are visited
            ' under their new parent prefix.
            For mCompteurFolderCurrent As Integer = mCompteur To mFolderResult.Count - 1
                If mFolderResult(mCompteurFolderCurrent) = mChildCodeFull Then
                    mFolderResult(mCompteurFolderCurrent) = mNewKeyFull
                ElseIf mFolderResult(mCompteurFolderCurrent).StartsWith(mChildCodeFull) Then
                    mFolderResult(mCompteurFolderCurrent) = mNewKeyFull & mFolderResult(mCompteurFolderCurrent).Substring(mChildCodeFull.Length)
                Else
                    Exit For
                End If
            Next
            mCompteur += 1
        Loop

        ' For each added ancestor, its children get back the ancestor's original code as prefix in
        ' place of the renumbered one, and the ancestor itself leaves both lists.
        If mNewFolderName.Count > 0 Then
            For mCompteurFolder As Integer = 0 To mNewFolderName.Count - 1
                mCompteur = mKeysResult.IndexOf(mNewFolderName(mCompteurFolder))
                If mCompteur < 0 Then Continue For
                For mCompteurResult As Integer = mCompteur + 1 To mKeysResult.Count - 1
                    If Not mKeysResult(mCompteurResult).StartsWith(mKeysResult(mCompteur)) Then Exit For
                    mFolderResult(mCompteurResult) = mKeysResult(mCompteur) & mFolderResult(mCompteurResult).Substring(mFolderResult(mCompteur).Length)
                Next
                mKeysResult.RemoveAt(mCompteur)
                mFolderResult.RemoveAt(mCompteur)
            Next
        End If

        ' Level1_Details drops every code containing the delimiter, Level0_Folders drops every
        ' non-folder, and Tree_Folders drops folders while keeping each remaining line's original
        ' parent code as its prefix.
        Select Case Type
            Case Library.Generals.RecodifyType.Level1_Details
                For mCompteur = mKeysResult.Count - 1 To 0 Step -1
                    If mKeysResult(mCompteur).Contains(Me.sData.CodeDelimitation) Then
                        mKeysResult.RemoveAt(mCompteur)
                        mFolderResult.RemoveAt(mCompteur)
                    End If
                Next
            Case Library.Generals.RecodifyType.Level0_Folders
                For mCompteur = mKeysResult.Count - 1 To 0 Step -1
                    If Not IsFolder(mKeys, mKeysResult(mCompteur), Me.sData.CodeDelimitation) Then
                        mKeysResult.RemoveAt(mCompteur)
                        mFolderResult.RemoveAt(mCompteur)
                    End If
                Next
            Case Library.Generals.RecodifyType.Tree_Folders
                For mCompteur = mKeysResult.Count - 1 To 0 Step -1
                    If IsFolder(mKeys, mKeysResult(mCompteur), Me.sData.CodeDelimitation) Then
                        mKeysResult.RemoveAt(mCompteur)
                        mFolderResult.RemoveAt(mCompteur)
                    Else
                        mParentCode = GetParentCode(mKeysResult(mCompteur))
                        ' The new code keeps the original parent and takes the remainder of the
                        ' renumbered code from the position at that parent's length.
                        mFolderResult(mCompteur) = mParentCode & mFolderResult(mCompteur).Substring(mParentCode.Length)
                    End If
                Next
        End Select

        If mKeysResult.Count > 0 Then
            Using mValuesChangeOfCode1 As New Library.CopyDefinition
                ' The pairs are loaded into a copy map, and the collision check below walks them
                ' in the order its Keys returns.
                mValuesChangeOfCode1.Add(mKeysResult, mFolderResult)
                mNewKeysFullResult = mValuesChangeOfCode1.Keys
                Dim mFolderResult1 As New List(Of String)
                mFolderResult1.AddRange(mKeys)
                ' Renames are applied in order to a copy of all keys; a target already present in
                ' that copy aborts the whole recodify with LoopBetweenTheCodes before any row
                ' changes.
                For mCompteur = 0 To mNewKeysFullResult.Length - 1
                    If mFolderResult1.Contains(mValuesChangeOfCode1(mNewKeysFullResult(mCompteur))) Then
                        Throw New ExceptionTranslated(Translation.Message.LoopBetweenTheCodes, mNewKeysFullResult(mCompteur), mValuesChangeOfCode1(mNewKeysFullResult(mCompteur)))
                    Else
                        mFolderResult1(mFolderResult1.IndexOf(mNewKeysFullResult(mCompteur))) = mValuesChangeOfCode1(mNewKeysFullResult(mCompteur))
                    End If
                Next
                mFolderResult1 = Nothing

                ' Each pair renames its row with an UpdateCode undo entry, then UpdateLink moves
                ' the link and batch rows the same way.
                For mCompteur = 0 To mNewKeysFullResult.Length - 1
                    Using mFilter As New FiltersDefinition(Me.sData.Columns)
                        mFilter.Add(FilterCondition.EitherOr, "Code", FilterOperator.Equal, mNewKeysFullResult(mCompteur))
                        Using mValues As New ValuesDefinition(Me.sData.Columns)
                            mValues.Add("Code", mValuesChangeOfCode1(mNewKeysFullResult(mCompteur)))
                            mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.UpdateCode, TableOfSaleEstimates.Name.EstimatedSpecifications, mValuesChangeOfCode1(mNewKeysFullResult(mCompteur)), "Code", mNewKeysFullResult(mCompteur)))
                            Me.sData.Updates(mFilter, mValues)
                        End Using
                    End Using
                Next
                UpdateLink(mNewKeysFullResult, mValuesChangeOfCode1)
            End Using
            RefreshControlView()
        Else
            ' An empty result means every code was already in place, so nothing was renamed.
            Throw New ExceptionTranslated(Translation.Message.NoItemReplaced)
        End If
    End Sub
#End Region

#Region "Alloc form code"
    ''' <summary>
    ''' Code helpers for forms; each uses this table's delimiter or format so results match the
    ''' stored keys.
    ''' </summary>
    Public Function GetEndCode(ByVal Code As String) As String Implements IElements(Of EstimatedSpecificationDefinition).GetEndCode
        Return Library.Generals.GetEndCode(Code, Me.sData.CodeDelimitation)
    End Function
    Public Function GetFormatedCode(ByVal Code As String) As String Implements IElements(Of EstimatedSpecificationDefinition).GetFormatedCode
        Return Library.Generals.MakeFormatCode(Code, Me.sData)
    End Function
    Public Function GetParentCode(ByVal Code As String) As String Implements IElements(Of EstimatedSpecificationDefinition).GetParentCode
        Return Library.Generals.GetParentCode(Code, Me.sData.CodeDelimitation)
    End Function
#End Region

End Class
