' Keeps a collection of work items in a main table and keeps up to four link tables (works,
' articles, technical specifications, contractors) in step whenever codes are added, removed,
' renamed, shifted or duplicated. Items are addressed by string codes whose delimiter and format
' come from the main table, and GetParentCode finds the parent of a code. Each mutating method
' checks ReadOnly, changes the main table first, then the link tables, and finally calls
' RefreshControlView. RefreshControlView refreshes the registered views or, when no view is
' registered, reloads the tables. Refresh can also run on one background thread that callers poll
' with IsSynch or wait for with WaitSynch, and Dispose must be the last call because it drops
' every table reference.
Imports ObvaNex.Library
Imports ObvaNex.Library.TableViewStyle
Imports System.Drawing.Printing

''' <summary>
''' ComClass exposes the public members to COM clients, which is why selections are also offered
''' untyped through GetSelectionsCOM.
''' </summary>
<ComClass()> _
Public Class WorksDefinition
    Implements ObvaNex.Library.IElements(Of WorkDefinition)
    Implements ObvaNex.Library.IElementsPrice(Of WorkDefinition)

#Region "Variables"
#Region "Main"
    ''' <summary>
    ''' Main table holding one row per code; every code setting (delimiter, format, auto-resize) and
    ''' every key list used here is read from it at call time.
    ''' </summary>
    Friend sData As ObvaNex.Library.ITable1
    ''' <summary>
    ''' Link table for contractors; like the other three link fields it may be Nothing, because the
    ''' constructor only checks Parent and Data.
    ''' </summary>
    Friend sDataContractorsLink As ObvaNex.Library.ITable2
    ''' <summary>
    ''' Link table for works; besides its Code column, UpdateLink also rewrites its CodeWork column,
    ''' and removals call both Remove and Remove2 on it.
    ''' </summary>
    Friend sDataWorksLink As ObvaNex.Library.ITable2
    Friend sDataArticlesLink As ObvaNex.Library.ITable2
    Friend sDataTechnicalSpecificationsLink As ObvaNex.Library.ITable2
    ''' <summary>
    ''' Owner passed to every new WorkDefinition and form; it also supplies the plugin rounding
    ''' values and the printer document given to views.
    ''' </summary>
    Dim mParent As Materials_Class

    ''' <summary>
    ''' The four include flags are written only by the six-argument DuplicateCode and read only by
    ''' IncludeLink; they keep their values after the call, so IncludeLink relies on DuplicateCode
    ''' having set them just before.
    ''' </summary>
    Dim mIncludeWork As Boolean
    Dim mIncludeArticle As Boolean
    Dim mIncludeTechnicalSpecification As Boolean
    Dim mIncludeContractor As Boolean
#End Region

#Region "Selections"
    ''' <summary>
    ''' Selection state built over sData in the constructor; it is shared with every view that is
    ''' initialised here, and the Remove methods take removed codes out of it.
    ''' </summary>
    Dim mSelections As SelectionsDefinition
#End Region

#Region "Update Control View"
    ''' <summary>
    ''' Views refreshed after each change; SetToControlView and SetToCollectorView add a view only
    ''' if it is not already in the list.
    ''' </summary>
    Dim mUpdateControlView As New List(Of ControlToView)
#End Region

#Region "Threading"
    ''' <summary>
    ''' Holds at most one background refresh thread; it stays Nothing until RefreshAsynch first
    ''' runs.
    ''' </summary>
    Dim tResfreshAsynch As System.Threading.Thread
#End Region

#End Region

#Region "Constructor"
    ''' <summary>
    ''' Only Parent and Data are required; any link table may be passed as Nothing, and each is then
    ''' skipped wherever a Nothing check guards it. ByRef parameters are only read here, never
    ''' assigned back.
    ''' </summary>
    Public Sub New(ByRef Parent As Materials_Class, ByRef Data As ITable1, ByRef DataWorksLink As ObvaNex.Library.ITable2, ByRef DataArticlesLink As ObvaNex.Library.ITable2, ByRef DataContractorsLink As ObvaNex.Library.ITable2, ByRef DataTechnicalSpecificationsLink As ObvaNex.Library.ITable2)
        If Parent Is Nothing Then Throw New ExceptionTranslated(Translation.Message.Parameter_missing, "Parent")
        If Data Is Nothing Then Throw New ExceptionTranslated(Translation.Message.Parameter_missing, "Data")

        mParent = Parent
        sData = Data
        ' Created after sData is set, because the selections are built over the main table.
        mSelections = New SelectionsDefinition(sData)

        sDataContractorsLink = DataContractorsLink
        sDataWorksLink = DataWorksLink
        sDataArticlesLink = DataArticlesLink
        sDataTechnicalSpecificationsLink = DataTechnicalSpecificationsLink
    End Sub
#End Region

#Region "Destructor"
    ''' <summary>
    ''' Steps run in this order: the refresh thread is stopped before the table references are
    ''' cleared, so it does not keep reading them; then the view list is emptied, the selections are
    ''' disposed, and finally every table reference is dropped.
    ''' </summary>
    Public Sub Dispose() Implements ObvaNex.Library.IElements(Of WorkDefinition).Dispose
        If tResfreshAsynch IsNot Nothing Then
            If tResfreshAsynch.IsAlive Then tResfreshAsynch.Abort()
            tResfreshAsynch = Nothing
        End If

        If mUpdateControlView IsNot Nothing Then
            mUpdateControlView.Clear()
            mUpdateControlView = Nothing
        End If

        If mSelections IsNot Nothing Then
            mSelections.Dispose()
            mSelections = Nothing
        End If

        sData = Nothing
        mParent = Nothing
        sDataContractorsLink = Nothing
        sDataArticlesLink = Nothing
        sDataWorksLink = Nothing
        sDataTechnicalSpecificationsLink = Nothing

        GC.SuppressFinalize(Me)
    End Sub
#End Region

#Region "Properties"
#Region "Columns"
    ''' <summary>
    ''' The code-format properties are read live from the main table, so GetCodeProperty,
    ''' ShowCreateWork and the code helpers always agree on delimiter and format.
    ''' </summary>
    Public ReadOnly Property AutoResizeCodeFormat() As Boolean Implements ObvaNex.Library.IElements(Of WorkDefinition).AutoResizeCodeFormat
        Get
            Return sData.AutoResizeCodeFormat
        End Get
    End Property
    Public ReadOnly Property CodeDelimitation() As String Implements ObvaNex.Library.IElements(Of WorkDefinition).CodeDelimitation
        Get
            Return sData.CodeDelimitation
        End Get
    End Property
    Public ReadOnly Property CodeFormat() As String Implements ObvaNex.Library.IElements(Of WorkDefinition).CodeFormat
        Get
            Return sData.CodeFormat
        End Get
    End Property
    ''' <summary>
    ''' Not part of IElements; it passes the main table's sort type through to callers that know the
    ''' concrete class.
    ''' </summary>
    Public ReadOnly Property TypeSortKey() As eTypeSort
        Get
            Return sData.TypeSortKey
        End Get
    End Property
#End Region

#Region "Count Keys"
    Public ReadOnly Property Count() As Integer Implements ObvaNex.Library.IElements(Of WorkDefinition).Count
        Get
            Return sData.Count
        End Get
    End Property
    ''' <summary>
    ''' Builds a Code object from a fresh snapshot of the key list plus the current delimiter and
    ''' format, so codes added afterwards are not reflected in it.
    ''' </summary>
    Public Function GetCodeProperty(Code As String) As ObvaNex.Library.Code Implements ObvaNex.Library.IElements(Of WorkDefinition).GetCodeProperty
        Dim mKeys() As String = Keys
        Return New ObvaNex.Library.Code(mKeys, Code, Me.CodeDelimitation, CodeFormat, AutoResizeCodeFormat)
    End Function
    Public Overloads Function GetKeys(ByVal Filters As ObvaNex.Library.FiltersDefinition) As String() Implements ObvaNex.Library.IElements(Of WorkDefinition).GetKeys
        Return sData.GetKeys(Filters)
    End Function
    ''' <summary>
    ''' Returns -1 both when the table has no keys (Nothing or empty) and when Code is absent;
    ''' otherwise it gives the position in the key array as sData.Keys returns it, matching the
    ''' whole string exactly.
    ''' </summary>
    Public Function IndexOf(ByVal Code As String) As Integer Implements ObvaNex.Library.IElements(Of WorkDefinition).IndexOf
        Dim mKeys() As String = sData.Keys
        If mKeys Is Nothing OrElse mKeys.Length = 0 Then Return -1
        Return Array.IndexOf(mKeys, Code)
    End Function
#End Region

#Region "Values"
    ''' <summary>
    ''' Each read wraps the row in a new WorkDefinition, so two reads of the same code give two
    ''' distinct objects; an unknown code yields Nothing when the table returns no row.
    ''' </summary>
    Default Public ReadOnly Property Item(Code As String) As WorkDefinition Implements ObvaNex.Library.IElements(Of WorkDefinition).Item
        Get
            Dim mRow As ObvaNex.Library.Row = sData.Rows(Code)
            If mRow Is Nothing Then Return Nothing
            Return New WorkDefinition(Me, mRow)
        End Get
    End Property
    ''' <summary>
    ''' The string value is the cell's ToString result, while the double and integer getters convert
    ''' the cell through the Generals helpers.
    ''' </summary>
    Public Function GetStringValue(Code As String, NameOfColumn As String) As String Implements ObvaNex.Library.IElements(Of WorkDefinition).GetStringValue
        Return sData.Rows(Code, NameOfColumn).ToString
    End Function
    Public Function GetDoubleValue(Code As String, NameOfColumn As String) As Double Implements ObvaNex.Library.IElements(Of WorkDefinition).GetDoubleValue
        Return Generals.GetDouble(sData.Rows(Code, NameOfColumn))
    End Function
    Public Function GetIntegerValue(Code As String, NameOfColumn As String) As Integer Implements ObvaNex.Library.IElements(Of WorkDefinition).GetIntegerValue
        Return Generals.GetInteger(sData.Rows(Code, NameOfColumn))
    End Function
    Public ReadOnly Property Keys() As String() Implements ObvaNex.Library.IElements(Of WorkDefinition).Keys
        Get
            Return sData.Keys
        End Get
    End Property
#End Region

#Region "Parent"
    ''' <summary>
    ''' The interface sees the parent only as Object; the public Parent below returns the same field
    ''' typed as Materials_Class.
    ''' </summary>
    Private ReadOnly Property IElements_Parent() As Object Implements ObvaNex.Library.IElements(Of WorkDefinition).Parent
        Get
            Return mParent
        End Get
    End Property
    Public ReadOnly Property Parent() As Materials_Class
        Get
            Return mParent
        End Get
    End Property
#End Region

#Region "ReadOnly"
    ''' <summary>
    ''' Every mutating method checks this flag first and throws ReadOnly_unauthorized before it
    ''' touches any table.
    ''' </summary>
    Public ReadOnly Property [ReadOnly]() As Boolean Implements ObvaNex.Library.IElements(Of WorkDefinition).ReadOnly
        Get
            Return sData.ReadOnly
        End Get
    End Property
#End Region

#Region "Selections"
    Public ReadOnly Property Selections() As SelectionsDefinition Implements ObvaNex.Library.IElementsSelections(Of WorkDefinition).Selections
        Get
            Return mSelections
        End Get
    End Property
    ''' <summary>
    ''' Returns the same object as Selections, typed as Object for COM callers.
    ''' </summary>
    Public Function GetSelectionsCOM() As Object Implements ObvaNex.Library.IElementsSelections(Of WorkDefinition).GetSelectionsCOM
        Return mSelections
    End Function
#End Region

#Region "Refresh"
#Region "Synch"
    ''' <summary>
    ''' Reloads the main table, then each link table that exists, then the views. Any exception is
    ''' swallowed, so a caller, including the background thread started by RefreshAsynch, never sees
    ''' a failure.
    ''' </summary>
    Public Sub Refresh() Implements ObvaNex.Library.IElements(Of WorkDefinition).Refresh
        Try
            sData.Refresh()

            If sDataContractorsLink IsNot Nothing Then sDataContractorsLink.Refresh()
            If sDataArticlesLink IsNot Nothing Then sDataArticlesLink.Refresh()
            If sDataWorksLink IsNot Nothing Then sDataWorksLink.Refresh()
            If sDataTechnicalSpecificationsLink IsNot Nothing Then sDataTechnicalSpecificationsLink.Refresh()

            ' When no view is registered, RefreshControlView reloads the tables a second time.
            RefreshControlView()
        Catch ex As Exception
        End Try
    End Sub
#End Region
#Region "Asynch"
    ''' <summary>
    ''' Only a thread that is still alive is aborted. The reference is then dropped and a new
    ''' thread replaces it.
    ''' </summary>
    Public Sub RefreshAsynch() Implements ObvaNex.Library.IElements(Of WorkDefinition).RefreshAsynch
        If tResfreshAsynch IsNot Nothing Then
            If tResfreshAsynch.IsAlive Then tResfreshAsynch.Abort()
            tResfreshAsynch = Nothing
        End If

        ' The thread runs Refresh, which catches its own exceptions. Callers that need the
        ' reloaded data wait with WaitSynch or check IsSynch first.
        tResfreshAsynch = New Threading.Thread(AddressOf Refresh)
        tResfreshAsynch.Start()
    End Sub
    ''' <summary>
    ''' True when no refresh thread exists or the thread is no longer alive.
    ''' </summary>
    Public ReadOnly Property IsSynch() As Boolean Implements ObvaNex.Library.IElements(Of WorkDefinition).IsSynch
        Get
            Return tResfreshAsynch Is Nothing OrElse Not tResfreshAsynch.IsAlive
        End Get
    End Property
    ''' <summary>
    ''' Blocks the caller only when the refresh thread is still alive.
    ''' </summary>
    Public Sub WaitSynch() Implements ObvaNex.Library.IElements(Of WorkDefinition).WaitSynch
        If tResfreshAsynch IsNot Nothing AndAlso tResfreshAsynch.IsAlive Then
            tResfreshAsynch.Join()
        End If
    End Sub
#End Region
#End Region
#End Region

#Region "Methodes Ilments"
#Region "Add"
    ''' <summary>
    ''' Builds a new WorkDefinition for the owner with this code and hands it to the item overload,
    ''' so all checks and side effects happen there.
    ''' </summary>
    Public Overloads Sub Add(Code As String) Implements ObvaNex.Library.IElements(Of WorkDefinition).Add
        Add(New WorkDefinition(mParent, Code))
    End Sub
    Public Overloads Sub Add(ByRef NewItem As WorkDefinition) Implements ObvaNex.Library.IElements(Of WorkDefinition).Add
        ' ReadOnly is checked before the argument, so on a read-only table a Nothing item still
        ' gets ReadOnly_unauthorized.
        If sData.ReadOnly = True Then Throw New ExceptionTranslated(Translation.Message.ReadOnly_unauthorized)
        If NewItem Is Nothing Then Throw New ExceptionTranslated(Translation.Message.Parameter_missing, "NewItem")

        Dim NewCode As String = NewItem.Code
        ' AddCode runs against the current key list and code settings before the row is stored;
        ' the row is then stored under NewCode, which is not read back from NewItem.
        GeneralsMat.AddCode(sData.Keys, sData.CodeDelimitation, sData.CodeFormat, sData.AutoResizeCodeFormat, NewCode)
        sData.Add(NewCode, NewItem.GetRow)
        ' Adding a child resets its parent: SetFolderParameters receives the parent code and does
        ' nothing when that code is empty.
        SetFolderParameters(GetParentCode(NewCode))
        RefreshControlView()
    End Sub
#End Region

#Region "Remove"
    ''' <summary>
    ''' RemoveCode collects into Result the codes to delete for the given Code, and the rows are
    ''' then removed in one call with all of them.
    ''' </summary>
    Public Overloads Sub Remove(Code As String) Implements ObvaNex.Library.IElements(Of WorkDefinition).Remove
        If sData.ReadOnly = True Then Throw New ExceptionTranslated(Translation.Message.ReadOnly_unauthorized)

        Dim mKeys() As String = sData.Keys
        If mKeys Is Nothing OrElse mKeys.Length = 0 Then Throw New ExceptionTranslated(Translation.Message.Keys_undefined)

        Dim Result As New List(Of String)
        GeneralsMat.RemoveCode(sData, mKeys, "Code", Code, Result)
        ' An empty Result means nothing may be removed, and the error carries the requested code.
        If Result.Count = 0 Then Throw New ExceptionTranslated(Translation.Message.Reference_unauthorized, Code)
        ' Links are cleared before the rows. Each link table is cleared on its own, so a failure
        ' in one does not stop the rest, but it does stop the row removal.
        SuppressLink(Result)
        sData.Remove(Result.ToArray)
        ' Only the requested code is passed to the selections.
        mSelections.Remove(Code)
        RefreshControlView()
    End Sub
    ''' <summary>
    ''' Not part of the interface. Codes collected for every entry go into one shared Result, so one
    ''' SuppressLink call and one row removal cover them all. For example, Code = {"1","3"} with
    ''' nothing collected raises Reference_unauthorized with the text "1, 3".
    ''' </summary>
    Public Overloads Sub Remove(ByRef Code() As String)
        If sData.ReadOnly = True Then Throw New ExceptionTranslated(Translation.Message.ReadOnly_unauthorized)

        Dim mKeys() As String = sData.Keys
        If mKeys Is Nothing OrElse mKeys.Length = 0 Then Throw New ExceptionTranslated(Translation.Message.Keys_undefined)

        Dim Result As New List(Of String)
        For i As Integer = 0 To Code.Length - 1
            GeneralsMat.RemoveCode(sData, mKeys, "Code", Code(i), Result)
        Next
        If Result.Count = 0 Then Throw New ExceptionTranslated(Translation.Message.Reference_unauthorized, Join(Code, ", "))
        SuppressLink(Result)
        sData.Remove(Result.ToArray)
        mSelections.Remove(Code)
        RefreshControlView()
    End Sub
    ''' <summary>
    ''' Removal is by code only: the item's code is read and Remove(Code) applies the ReadOnly check
    ''' and everything else.
    ''' </summary>
    Public Overloads Sub Remove(ByRef ThisItem As WorkDefinition) Implements ObvaNex.Library.IElements(Of WorkDefinition).Remove
        If ThisItem Is Nothing Then Throw New ExceptionTranslated(Translation.Message.Parameter_missing, "ThisItem")
        Dim Code As String = ThisItem.Code
        Remove(Code)
    End Sub
#End Region

#Region "Update"
    ''' <summary>
    ''' The Update methods only check ReadOnly and write; they do not call RefreshControlView, so
    ''' callers refresh the views themselves. SetFolderParameters writes through the
    ''' ValuesDefinition overload.
    ''' </summary>
    Friend Overloads Sub Update(Code As String, NameOfColumn As String, Value As Object)
        If sData.ReadOnly = True Then Throw New ExceptionTranslated(Translation.Message.ReadOnly_unauthorized)
        sData.Update(Code, NameOfColumn, Value)
    End Sub
    Friend Overloads Sub Update(Code As String, ByRef Value As ValuesDefinition)
        If sData.ReadOnly = True Then Throw New ExceptionTranslated(Translation.Message.ReadOnly_unauthorized)
        sData.Update(Code, Value)
    End Sub
    ''' <summary>
    ''' Writes the same values to every row matching the filter in a single table call.
    ''' </summary>
    Friend Overloads Sub Updates(ByRef Filtre As FiltersDefinition, Values As ValuesDefinition)
        If sData.ReadOnly = True Then Throw New ExceptionTranslated(Translation.Message.ReadOnly_unauthorized)
        sData.Updates(Filtre, Values)
    End Sub
#End Region

#Region "Code Properties"
#Region "ChangeCode"
    ''' <summary>
    ''' GeneralsMat.ChangeCode fills cResult with a map from each affected old code to its new code.
    ''' Each main-table row whose Code equals an old key is then given its new code, one key at a
    ''' time, and UpdateLink applies the same map to the link tables.
    ''' </summary>
    Public Sub ChangeCode(Code As String, ToCode As String) Implements ObvaNex.Library.IElements(Of WorkDefinition).ChangeCode
        If sData.ReadOnly = True Then Throw New ExceptionTranslated(Translation.Message.ReadOnly_unauthorized)

        Dim Keys() As String = sData.Keys
        If Keys Is Nothing OrElse Keys.Length = 0 Then Throw New ExceptionTranslated(Translation.Message.Keys_undefined)

        Using cResult As New CopyDefinition
            GeneralsMat.ChangeCode(Keys, sData.CodeDelimitation, sData.CodeFormat, sData.AutoResizeCodeFormat, Code, ToCode, cResult)
            ' An empty map means the change was refused, and nothing has been written yet.
            If cResult.Count = 0 Then Throw New ExceptionTranslated(Translation.Message.Reference_unauthorized, Code)
            Keys = cResult.Keys

            For i As Integer = 0 To cResult.Count - 1
                ' One filter and value pair per key: the filter selects rows whose Code equals the
                ' old key, and the value sets Code to the mapped new code.
                Dim mFilters As New FiltersDefinition(sData.Columns)
                mFilters.Add(FilterCondition.And, "Code", FilterOperator.Equal, Keys(i))
                Dim mValues As New ValuesDefinition(sData.Columns)
                mValues.Add("Code", cResult(Keys(i)))
                sData.Updates(mFilters, mValues)
            Next

            ' Link tables are updated after every main row has been renamed, using the same key
            ' order.
            UpdateLink(Keys, cResult)
        End Using

        RefreshControlView()
    End Sub
#End Region


#Region "DuplicateCode"
    ''' <summary>
    ''' Interface form: copies all four kinds of link together with the rows.
    ''' </summary>
    Public Sub DuplicateCode(Code As String, ToCode As String) Implements ObvaNex.Library.IElementsPrice(Of WorkDefinition).DuplicateCode
        DuplicateCode(Code, ToCode, True, True, True, True)
    End Sub
    ''' <summary>
    ''' Copies work, article and technical specification links, and leaves the choice for contractor
    ''' links to the caller.
    ''' </summary>
    Public Sub DuplicateCode(Code As String, ToCode As String, IncludeContractor As Boolean)
        DuplicateCode(Code, ToCode, True, True, True, IncludeContractor)
    End Sub
    ''' <summary>
    ''' Explicit interface member that routes to the public three-argument overload.
    ''' </summary>
    Private Sub IElementsPrice_DuplicateCode(Code As String, ToCode As String, IncludeContractor As Boolean) Implements ObvaNex.Library.IElementsPrice(Of WorkDefinition).DuplicateCode
        DuplicateCode(Code, ToCode, IncludeContractor)
    End Sub
    ''' <summary>
    ''' The flags are stored before the ReadOnly check, so they change even when the call then
    ''' throws.
    ''' </summary>
    Public Sub DuplicateCode(Code As String, ToCode As String, IncludeWork As Boolean, IncludeArticle As Boolean, IncludeTechnicalSpecification As Boolean, IncludeContractor As Boolean)
        mIncludeWork = IncludeWork
        mIncludeArticle = IncludeArticle
        mIncludeTechnicalSpecification = IncludeTechnicalSpecification
        mIncludeContractor = IncludeContractor

        If sData.ReadOnly = True Then Throw New ExceptionTranslated(Translation.Message.ReadOnly_unauthorized)

        Dim Keys() As String = sData.Keys
        If Keys Is Nothing OrElse Keys.Length = 0 Then Throw New ExceptionTranslated(Translation.Message.Keys_undefined)

        Using cResult As New CopyDefinition
            Using mResult As New CopyDefinition
                ' GeneralsMat.DuplicateCode fills two maps: cResult maps the source codes to the
                ' codes of the copies to add, and mResult maps existing codes to new values. An
                ' empty cResult means the duplication was refused.
                GeneralsMat.DuplicateCode(Keys, sData.CodeDelimitation, sData.CodeFormat, sData.AutoResizeCodeFormat, Code, ToCode, cResult, mResult)
                If cResult.Count = 0 Then Throw New ExceptionTranslated(Translation.Message.Reference_unauthorized, Code)

                ' Existing rows listed in mResult are renamed first, in the main table and then in
                ' the links, the same way ChangeCode does, before any copy is added.
                If mResult.Count > 0 Then
                    Keys = mResult.Keys

                    For i As Integer = 0 To mResult.Count - 1
                        Dim mFilters As New FiltersDefinition(sData.Columns)
                        mFilters.Add(FilterCondition.And, "Code", FilterOperator.Equal, Keys(i))
                        Dim mValues As New ValuesDefinition(sData.Columns)
                        mValues.Add("Code", mResult(Keys(i)))
                        sData.Updates(mFilters, mValues)
                    Next

                    UpdateLink(Keys, mResult)
                End If
            End Using

            ' The copies are added from the map in one call, and IncludeLink then copies link
            ' entries for the same source codes.
            sData.Add(cResult)
            Keys = cResult.Keys
            IncludeLink(Keys, cResult)
        End Using

        ' The parent of the target code gets the same folder reset that Add applies.
        SetFolderParameters(GetParentCode(ToCode))
        RefreshControlView()
    End Sub
#End Region

#Region "ShiftCode"
    ''' <summary>
    ''' Same steps as ChangeCode, except that GeneralsMat.ShiftCode works out the old-to-new map
    ''' from Code alone.
    ''' </summary>
    Public Sub ShiftCode(Code As String) Implements ObvaNex.Library.IElements(Of WorkDefinition).ShiftCode
        If sData.ReadOnly = True Then Throw New ExceptionTranslated(Translation.Message.ReadOnly_unauthorized)

        Dim Keys() As String = sData.Keys
        If Keys Is Nothing OrElse Keys.Length = 0 Then Throw New ExceptionTranslated(Translation.Message.Keys_undefined)

        Dim cResult As New CopyDefinition
        GeneralsMat.ShiftCode(Keys, sData.CodeDelimitation, sData.CodeFormat, sData.AutoResizeCodeFormat, Code, cResult)
        If cResult.Count = 0 Then Throw New ExceptionTranslated(Translation.Message.Reference_unauthorized, Code)
        Keys = cResult.Keys

        For i As Integer = 0 To cResult.Count - 1
            ' Here the filter and values are disposed after each key's update.
            Using mFilters As New FiltersDefinition(sData.Columns)
                mFilters.Add(FilterCondition.And, "Code", FilterOperator.Equal, Keys(i))
                Using mValues As New ValuesDefinition(sData.Columns)
                    mValues.Add("Code", cResult(Keys(i)))
                    sData.Updates(mFilters, mValues)
                End Using
            End Using
        Next

        UpdateLink(Keys, cResult)

        RefreshControlView()
    End Sub
#End Region

    ''' <summary>
    ''' Resets the row at Code once it has a child. Each column that exists and holds a non-default
    ''' value is queued for reset: contract codes to "", HiddenQty to True, Unit to the translator's
    ''' default unit, and prices and the quantity multiple to zero. Only when something was queued
    ''' is HiddenPrice also set to True and the row written, so a row that is already at its
    ''' defaults is not written. The link entries keyed by Code are removed either way.
    ''' </summary>
    Private Sub SetFolderParameters(ByVal Code As String)
        If Len(Code) > 0 Then
            ' The row and the value set are disposed when the reset ends, whether or not anything
            ' was written.
            Using mRow As ObvaNex.Library.Row = sData.Rows(Code)
                Using mValues As New ValuesDefinition(sData.Columns)
                    If mRow.ContainsKey("BuildingContract_CodeAffected") AndAlso Len(mRow.Item("BuildingContract_CodeAffected")) > 0 Then mValues.Add("BuildingContract_CodeAffected", "")
                    If mRow.ContainsKey("BuildingContract_CodeEnd") AndAlso Len(mRow.Item("BuildingContract_CodeEnd")) > 0 Then mValues.Add("BuildingContract_CodeEnd", "")
                    If mRow.ContainsKey("HiddenQty") AndAlso mRow.Item4("HiddenQty") = False Then mValues.Add("HiddenQty", True)
                    ' Unit counts as non-default whenever it differs from
                    ' GeneralsMat.Translator.GetDefaultUnit. For example, a row with Unit already
                    ' at the default and Price_Unit 12.5 queues only Price_Unit 0.0, then
                    ' HiddenPrice True, and is written with those two values.
                    If mRow.ContainsKey("Unit") AndAlso mRow.Item("Unit") <> GeneralsMat.Translator.GetDefaultUnit Then mValues.Add("Unit", GeneralsMat.Translator.GetDefaultUnit)
                    If mRow.ContainsKey("Price_Purchase") AndAlso mRow.Item3("Price_Purchase") <> 0 Then mValues.Add("Price_Purchase", 0.0)
                    If mRow.ContainsKey("Price_RateFG") AndAlso mRow.Item3("Price_RateFG") <> 0 Then mValues.Add("Price_RateFG", 0.0)
                    If mRow.ContainsKey("Price_Production") AndAlso mRow.Item3("Price_Production") <> 0 Then mValues.Add("Price_Production", 0.0)
                    If mRow.ContainsKey("Price_RateBen") AndAlso mRow.Item3("Price_RateBen") <> 0 Then mValues.Add("Price_RateBen", 0.0)
                    If mRow.ContainsKey("Price_Unit") AndAlso mRow.Item3("Price_Unit") <> 0 Then mValues.Add("Price_Unit", 0.0)
                    If mRow.ContainsKey("Price_CodeVAT") AndAlso mRow.Item2("Price_CodeVAT") <> 0 Then mValues.Add("Price_CodeVAT", 0)
                    If mRow.ContainsKey("Price_UnitVAT") AndAlso mRow.Item3("Price_UnitVAT") <> 0 Then mValues.Add("Price_UnitVAT", 0.0)
                    If mRow.ContainsKey("Price_UnitTTC") AndAlso mRow.Item3("Price_UnitTTC") <> 0 Then mValues.Add("Price_UnitTTC", 0.0)
                    If mRow.ContainsKey("Quantity_Multiple") AndAlso mRow.Item3("Quantity_Multiple") <> 0 Then mValues.Add("Quantity_Multiple", 0.0)
                    ' HiddenPrice is added last and only alongside another change, so it never
                    ' triggers a write on its own.
                    If mValues.Count > 0 Then
                        mValues.Add("HiddenPrice", True)
                        ' Goes through Update, so a read-only table throws here after the values
                        ' were gathered.
                        Update(Code, mValues)
                    End If
                End Using
            End Using

            ' A non-Nothing Keys(Code) is taken as the sign that a link table holds entries for
            ' Code; only then is the removal attempted. For works, both Remove and Remove2 are
            ' called.
            If sDataWorksLink IsNot Nothing AndAlso sDataWorksLink.Keys(Code) IsNot Nothing Then
                sDataWorksLink.Remove(New String() {Code})
                sDataWorksLink.Remove2(New String() {Code})
            End If
            If sDataArticlesLink IsNot Nothing AndAlso sDataArticlesLink.Keys(Code) IsNot Nothing Then
                sDataArticlesLink.Remove(New String() {Code})
            End If
            If sDataTechnicalSpecificationsLink IsNot Nothing AndAlso sDataTechnicalSpecificationsLink.Keys(Code) IsNot Nothing Then
                sDataTechnicalSpecificationsLink.Remove(New String() {Code})
            End If
            If sDataContractorsLink IsNot Nothing AndAlso sDataContractorsLink.Keys(Code) IsNot Nothing Then
                sDataContractorsLink.Remove(New String() {Code})
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each removal is in its own Try, so a failing link table is skipped and does not stop the
    ''' others. An error is raised once all of them have been tried.
    ''' </summary>
    Private Sub SuppressLink(ByRef Result As List(Of String))
        Dim mError As Exception = Nothing
        If sDataWorksLink IsNot Nothing Then
            Try : sDataWorksLink.Remove(Result.ToArray) : Catch ex As Exception : mError = ex : End Try
            Try : sDataWorksLink.Remove2(Result.ToArray) : Catch ex As Exception : mError = ex : End Try
        End If

        If sDataArticlesLink IsNot Nothing Then
            Try : sDataArticlesLink.Remove(Result.ToArray) : Catch ex As Exception : mError = ex : End Try
        End If

        If sDataTechnicalSpecificationsLink IsNot Nothing Then
            Try : sDataTechnicalSpecificationsLink.Remove(Result.ToArray) : Catch ex As Exception : mError = ex : End Try
        End If

        If sDataContractorsLink IsNot Nothing Then
            Try : sDataContractorsLink.Remove(Result.ToArray) : Catch ex As Exception : mError = ex : End Try
        End If
        ' Only the last caught exception is kept, because each Catch overwrites mError, and it is
        ' raised after every table has been tried; the caller then skips removing the main rows.
        If mError IsNot Nothing Then Throw mError
    End Sub

    ''' <summary>
    ''' Applies an old-to-new code map to every link table that exists. mKeys must not be empty,
    ''' because mKeys(0) seeds each filter. Every caller ensures this: ChangeCode and ShiftCode
    ''' throw on an empty map, and DuplicateCode calls it only when mResult has entries. Per table
    ''' one filter and one value object are built, then their first entry is rewritten for each key
    ''' before Updates runs.
    ''' </summary>
    Private Sub UpdateLink(ByRef mKeys() As String, ByRef Result As CopyDefinition)
        If sDataWorksLink IsNot Nothing Then
            Using mFiltersCodeW As New FiltersDefinition(sDataWorksLink.Columns)
                mFiltersCodeW.Add(FilterCondition.Or, "Code", FilterOperator.Equal, mKeys(0))
                Using mValuesCodeW As New ValuesDefinition(sDataWorksLink.Columns)
                    mValuesCodeW.Add("Code", Result(mKeys(0)))

                    ' For a map such as {"2"→"3", "2.1"→"3.1"}, the first pass renames Code "2" to
                    ' "3" and the second pass renames Code "2.1" to "3.1". A key is skipped when
                    ' the works link holds no entries for it.
                    For i As Integer = 0 To mKeys.Length - 1
                        If sDataWorksLink.Keys(mKeys(i)) IsNot Nothing Then
                            mFiltersCodeW(0).Value = mKeys(i)
                            mValuesCodeW(0).Value = Result(mKeys(i))
                            sDataWorksLink.Updates(mFiltersCodeW, mValuesCodeW)
                        End If
                    Next
                End Using
            End Using

            ' Second pass over the works link: any row whose CodeWork holds an old code gets the
            ' new one. This pass has no existence check, so it runs for every key.
            Using mFiltersParentW As New FiltersDefinition(sDataWorksLink.Columns)
                mFiltersParentW.Add(FilterCondition.Or, "CodeWork", FilterOperator.Equal, mKeys(0))
                Using mValuesParentW As New ValuesDefinition(sDataWorksLink.Columns)
                    mValuesParentW.Add("CodeWork", Result(mKeys(0)))

                    For i As Integer = 0 To mKeys.Length - 1
                        mFiltersParentW(0).Value = mKeys(i)
                        mValuesParentW(0).Value = Result(mKeys(i))
                        sDataWorksLink.Updates(mFiltersParentW, mValuesParentW)
                    Next
                End Using
            End Using
        End If

        ' Article, technical specification and contractor links get the same single pass on Code,
        ' again only for keys they hold.
        If sDataArticlesLink IsNot Nothing Then
            Using mFiltersA As New FiltersDefinition(sDataArticlesLink.Columns)
                mFiltersA.Add(FilterCondition.Or, "Code", FilterOperator.Equal, mKeys(0))
                Using mValuesA As New ValuesDefinition(sDataArticlesLink.Columns)
                    mValuesA.Add("Code", Result(mKeys(0)))

                    For i As Integer = 0 To mKeys.Length - 1
                        If sDataArticlesLink.Keys(mKeys(i)) IsNot Nothing Then
                            mFiltersA(0).Value = mKeys(i)
                            mValuesA(0).Value = Result(mKeys(i))
                            sDataArticlesLink.Updates(mFiltersA, mValuesA)
                        End If
                    Next
                End Using
            End Using
        End If

        If sDataTechnicalSpecificationsLink IsNot Nothing Then
            Using mFiltersT As New FiltersDefinition(sDataTechnicalSpecificationsLink.Columns)
                mFiltersT.Add(FilterCondition.Or, "Code", FilterOperator.Equal, mKeys(0))
                Using mValuesT As New ValuesDefinition(sDataTechnicalSpecificationsLink.Columns)
                    mValuesT.Add("Code", Result(mKeys(0)))

                    For i As Integer = 0 To mKeys.Length - 1
                        If sDataTechnicalSpecificationsLink.Keys(mKeys(i)) IsNot Nothing Then
                            mFiltersT(0).Value = mKeys(i)
                            mValuesT(0).Value = Result(mKeys(i))
                            sDataTechnicalSpecificationsLink.Updates(mFiltersT, mValuesT)
                        End If
                    Next
                End Using
            End Using
        End If

        If sDataContractorsLink IsNot Nothing Then
            Using mFiltersC As New FiltersDefinition(sDataContractorsLink.Columns)
                mFiltersC.Add(FilterCondition.Or, "Code", FilterOperator.Equal, mKeys(0))
                Using mValuesC As New ValuesDefinition(sDataContractorsLink.Columns)
                    mValuesC.Add("Code", Result(mKeys(0)))

                    For i As Integer = 0 To mKeys.Length - 1
                        If sDataContractorsLink.Keys(mKeys(i)) IsNot Nothing Then
                            mFiltersC(0).Value = mKeys(i)
                            mValuesC(0).Value = Result(mKeys(i))
                            sDataContractorsLink.Updates(mFiltersC, mValuesC)
                        End If
                    Next
                End Using
            End Using
        End If
    End Sub

    ''' <summary>
    ''' For each link table enabled by its flag, gathers the source codes that the table holds,
    ''' paired with their new codes from Result, and adds them in one call; a table with no matching
    ''' code gets no call. For example, keys {"4","4.1"} where only "4" has article links give the
    ''' articles link the map {"4"→Result("4")}.
    ''' </summary>
    Private Sub IncludeLink(ByRef mKeys() As String, ByRef Result As CopyDefinition)
        If mIncludeWork AndAlso sDataWorksLink IsNot Nothing Then
            Using mResult As New CopyDefinition
                For i As Integer = 0 To mKeys.Length - 1
                    If sDataWorksLink.Keys(mKeys(i)) IsNot Nothing Then mResult.Add(mKeys(i), Result(mKeys(i)))
                Next
                If mResult.Count > 0 Then sDataWorksLink.Add(mResult)
            End Using
        End If

        If mIncludeArticle AndAlso sDataArticlesLink IsNot Nothing Then
            Using mResult As New CopyDefinition
                For i As Integer = 0 To mKeys.Length - 1
                    If sDataArticlesLink.Keys(mKeys(i)) IsNot Nothing Then mResult.Add(mKeys(i), Result(mKeys(i)))
                Next
                If mResult.Count > 0 Then sDataArticlesLink.Add(mResult)
            End Using
        End If

        If mIncludeTechnicalSpecification AndAlso sDataTechnicalSpecificationsLink IsNot Nothing Then
            Using mResult As New CopyDefinition
                For i As Integer = 0 To mKeys.Length - 1
                    If sDataTechnicalSpecificationsLink.Keys(mKeys(i)) IsNot Nothing Then mResult.Add(mKeys(i), Result(mKeys(i)))
                Next
                If mResult.Count > 0 Then sDataTechnicalSpecificationsLink.Add(mResult)
            End Using
        End If

        If mIncludeContractor AndAlso sDataContractorsLink IsNot Nothing Then
            Using mResult As New CopyDefinition
                For i As Integer = 0 To mKeys.Length - 1
                    If sDataContractorsLink.Keys(mKeys(i)) IsNot Nothing Then mResult.Add(mKeys(i), Result(mKeys(i)))
                Next
                If mResult.Count > 0 Then sDataContractorsLink.Add(mResult)
            End Using
        End If
    End Sub
#End Region
#End Region

#Region "GetCodesWith"
    ''' <summary>
    ''' A single-unit form of GetCodesWithUnits.
    ''' </summary>
    Public Function GetCodesWithUnit(ByVal Unit As String) As String()
        Return GetCodesWithUnits(New String() {Unit})
    End Function
    ''' <summary>
    ''' Builds one Or condition on Unit per entry, so {"m2","m3"} selects rows whose Unit equals m2
    ''' or equals m3, and returns their codes as the table's GetKeys gives them.
    ''' </summary>
    Public Function GetCodesWithUnits(ByVal Units() As String) As String()
        Using mFilters As New FiltersDefinition(sData.Columns)
            For i As Integer = 0 To Units.Length - 1 : mFilters.Add(FilterCondition.Or, "Unit", FilterOperator.Equal, Units(i)) : Next
            Return sData.GetKeys(mFilters)
        End Using
    End Function
#End Region

#Region "ShowForm"
    ''' <summary>
    ''' Opens the properties dialog for an existing work and returns the code typed in the dialog's
    ''' code box when the dialog ends with OK; otherwise it returns the input code. An unknown code
    ''' returns at once without a dialog, and an error is shown as an exclamation message, after
    ''' which Code is returned as it stands at that point.
    ''' </summary>
    Public Function ShowWork(ByVal Code As String) As String
        Try
            Using mWork As WorkDefinition = Me(Code)
                ' Exit Try leaves the Using block, so the lookup result is disposed before
                ' returning.
                If mWork Is Nothing Then Exit Try
                ' The dialog opens in Properties mode, and the work's IsFolder value is passed on
                ' to the form.
                Using frm As New frmWork(mParent, ObvaNex.Library.frmIProperty.enMode.Properties, mWork.IsFolder)
                    frm.SetValues(mWork)
                    If frm.ShowDialog = DialogResult.OK Then Code = frm.txtCode.Text
                    frm.Close()
                End Using
            End Using
        Catch ex As Exception : GeneralsMat.SendMessageBox(mParent, MsgBoxStyle.Exclamation, ex) : End Try
        Return Code
    End Function

    ''' <summary>
    ''' Proposes the next free code and opens the creation dialog. It returns the work's code on OK
    ''' and "" on cancel or error, with errors shown as a critical message. ShowCreateWork itself
    ''' writes nothing to the table.
    ''' </summary>
    Public Function ShowCreateWork(CodeParent As String) As String
        Dim Result As String = ""
        Try
            Dim NextCode As String = ""
            ' An empty table or an empty parent starts the search from "0". With a parent, the
            ' search starts from the parent, the delimiter and "0", so parent "2" with delimiter
            ' "." seeds "2.0". An empty table ignores the parent.
            If Me.Count = 0 Then : NextCode = Generals.GetNextCode("0", Me.CodeDelimitation, Me.CodeFormat, Me.AutoResizeCodeFormat, True)
            ElseIf CodeParent.Length > 0 Then : NextCode = Generals.GetNextCode(CodeParent & Me.CodeDelimitation & "0", Me.CodeDelimitation, Me.CodeFormat, Me.AutoResizeCodeFormat, True)
            Else : NextCode = Generals.GetNextCode("0", Me.CodeDelimitation, Me.CodeFormat, Me.AutoResizeCodeFormat, True)
            End If

            Dim mKeys() As String = Keys
            If mKeys IsNot Nothing Then
                ' Steps forward with GetNextCode until the proposal is not among the current keys,
                ' so the code offered is always unused at this moment.
                While Array.IndexOf(mKeys, NextCode) >= 0 : NextCode = Generals.GetNextCode(NextCode, Me.CodeDelimitation, Me.CodeFormat, Me.AutoResizeCodeFormat, True) : End While
            End If

            Using mWork As New WorkDefinition(mParent, NextCode)
                If mWork Is Nothing Then Throw New ExceptionTranslated(Translation.Message.Ressource_unavailable)

                Using frm As New frmWork(mParent, ObvaNex.Library.frmIProperty.enMode.Create, False)
                    frm.SetValues(mWork)
                    ' The returned code is read from mWork after the dialog closes, not from the
                    ' form's text box.
                    If frm.ShowDialog = DialogResult.OK Then Result = mWork.Code
                    frm.Close()
                End Using
            End Using
        Catch ex As Exception : GeneralsMat.SendMessageBox(mParent, MsgBoxStyle.Critical, ex) : End Try
        Return Result
    End Function
#End Region

#Region "Layout"
    ''' <summary>
    ''' A missing layout becomes a new ViewStyle. Only a grid with no columns gets the fixed
    ''' defaults below; a grid that has columns is returned as stored.
    ''' </summary>
    Public Function GetLayout() As ViewStyle Implements ObvaNex.Library.IElements(Of WorkDefinition).GetLayout
        Dim mLayout As ViewStyle = sData.Layout.Clone
        If mLayout Is Nothing Then mLayout = New ViewStyle
        If mLayout.Data.Grid.Columns.Count = 0 Then
            mLayout.Data.Grid.BreakByLevel0 = False
            mLayout.Data.Grid.MainData = 0
            mLayout.Data.Grid.SecondaryData = -1
        End If
        Return mLayout
    End Function
#End Region

#Region "GetColumns"
    ''' <summary>
    ''' Returns the table's own columns in their order, then appends each column from this fixed
    ''' list that the table lacks, with its type and, for strings, a maximum length (255, 4 for
    ''' Unit, or -1 as given). Existing columns keep their own definition: a table with Code and
    ''' Title yields Code, Title, then Reference, Description, Unit and the rest, with Title not
    ''' added again.
    ''' </summary>
    Public Function GetColumns() As Columns Implements ObvaNex.Library.IElements(Of WorkDefinition).GetColumns
        Dim mColumn As Column

        Dim mResult As New Columns(sData.Columns.NameOfTable)
        For i As Integer = 0 To sData.Columns.Count - 1 : mResult.Add(sData.Columns.Item(i)) : Next

        If mResult.IndexOf("Reference") < 0 Then : mColumn = New Column : mColumn.Name = "Reference" : mColumn.MaxLength = 255 : mColumn.Type = ColumnTypeDefinition.String : mResult.Add(mColumn) : End If
        If mResult.IndexOf("Title") < 0 Then : mColumn = New Column : mColumn.Name = "Title" : mColumn.MaxLength = 255 : mColumn.Type = ColumnTypeDefinition.String : mResult.Add(mColumn) : End If
        If mResult.IndexOf("Description") < 0 Then : mColumn = New Column : mColumn.Name = "Description" : mColumn.MaxLength = -1 : mColumn.Type = ColumnTypeDefinition.String : mResult.Add(mColumn) : End If
        If mResult.IndexOf("Unit") < 0 Then : mColumn = New Column : mColumn.Name = "Unit" : mColumn.MaxLength = 4 : mColumn.Type = ColumnTypeDefinition.String : mResult.Add(mColumn) : End If

        If mResult.IndexOf("Hidden") < 0 Then : mColumn = New Column : mColumn.Name = "Hidden" : mColumn.Type = ColumnTypeDefinition.Boolean : mResult.Add(mColumn) : End If
        If mResult.IndexOf("HiddenCode") < 0 Then : mColumn = New Column : mColumn.Name = "HiddenCode" : mColumn.Type = ColumnTypeDefinition.Boolean : mResult.Add(mColumn) : End If
        If mResult.IndexOf("HiddenPrice") < 0 Then : mColumn = New Column : mColumn.Name = "HiddenPrice" : mColumn.Type = ColumnTypeDefinition.Boolean : mResult.Add(mColumn) : End If
        If mResult.IndexOf("HiddenQty") < 0 Then : mColumn = New Column : mColumn.Name = "HiddenQty" : mColumn.Type = ColumnTypeDefinition.Boolean : mResult.Add(mColumn) : End If

        If mResult.IndexOf("Price_Purchase") < 0 Then : mColumn = New Column : mColumn.Name = "Price_Purchase" : mColumn.Type = ColumnTypeDefinition.Double : mResult.Add(mColumn) : End If
        If mResult.IndexOf("Price_RateFG") < 0 Then : mColumn = New Column : mColumn.Name = "Price_RateFG" : mColumn.Type = ColumnTypeDefinition.Double : mResult.Add(mColumn) : End If
        If mResult.IndexOf("Price_Production") < 0 Then : mColumn = New Column : mColumn.Name = "Price_Production" : mColumn.Type = ColumnTypeDefinition.Double : mResult.Add(mColumn) : End If
        If mResult.IndexOf("Price_RateBen") < 0 Then : mColumn = New Column : mColumn.Name = "Price_RateBen" : mColumn.Type = ColumnTypeDefinition.Double : mResult.Add(mColumn) : End If
        If mResult.IndexOf("Price_Unit") < 0 Then : mColumn = New Column : mColumn.Name = "Price_Unit" : mColumn.Type = ColumnTypeDefinition.Double : mResult.Add(mColumn) : End If
        If mResult.IndexOf("Price_CodeVAT") < 0 Then : mColumn = New Column : mColumn.Name = "Price_CodeVAT" : mColumn.Type = ColumnTypeDefinition.Integer : mResult.Add(mColumn) : End If
        If mResult.IndexOf("Price_UnitVAT") < 0 Then : mColumn = New Column : mColumn.Name = "Price_UnitVAT" : mColumn.Type = ColumnTypeDefinition.Double : mResult.Add(mColumn) : End If
        If mResult.IndexOf("Price_UnitTTC") < 0 Then : mColumn = New Column : mColumn.Name = "Price_UnitTTC" : mColumn.Type = ColumnTypeDefinition.Double : mResult.Add(mColumn) : End If

        If mResult.IndexOf("Formula") < 0 Then : mColumn = New Column : mColumn.Name = "Formula" : mColumn.MaxLength = -1 : mColumn.Type = ColumnTypeDefinition.String : mResult.Add(mColumn) : End If
        If mResult.IndexOf("Quantity_Formula") < 0 Then : mColumn = New Column : mColumn.Name = "Quantity_Formula" : mColumn.Type = ColumnTypeDefinition.Double : mResult.Add(mColumn) : End If
        If mResult.IndexOf("Quantity_Multiple") < 0 Then : mColumn = New Column : mColumn.Name = "Quantity_Multiple" : mColumn.Type = ColumnTypeDefinition.Double : mResult.Add(mColumn) : End If

        If mResult.IndexOf("BuildingContract_CodeAffected") < 0 Then : mColumn = New Column : mColumn.Name = "BuildingContract_CodeAffected" : mColumn.MaxLength = 255 : mColumn.Type = ColumnTypeDefinition.String : mResult.Add(mColumn) : End If

        If mResult.IndexOf("BuildingContract_CodeEnd") < 0 Then : mColumn = New Column : mColumn.Name = "BuildingContract_CodeEnd" : mColumn.MaxLength = 255 : mColumn.Type = ColumnTypeDefinition.String : mResult.Add(mColumn) : End If
        If mResult.IndexOf("BuildingContract_Title") < 0 Then : mColumn = New Column : mColumn.Name = "BuildingContract_Title" : mColumn.MaxLength = 255 : mColumn.Type = ColumnTypeDefinition.String : mResult.Add(mColumn) : End If
        If mResult.IndexOf("BuildingContract_Description") < 0 Then : mColumn = New Column : mColumn.Name = "BuildingContract_Description" : mColumn.MaxLength = -1 : mColumn.Type = ColumnTypeDefinition.String : mResult.Add(mColumn) : End If

        If mResult.IndexOf("BuildingContract_Hidden") < 0 Then : mColumn = New Column : mColumn.Name = "BuildingContract_Hidden" : mColumn.Type = ColumnTypeDefinition.Boolean : mResult.Add(mColumn) : End If
        If mResult.IndexOf("BuildingContract_HiddenCode") < 0 Then : mColumn = New Column : mColumn.Name = "BuildingContract_HiddenCode" : mColumn.Type = ColumnTypeDefinition.Boolean : mResult.Add(mColumn) : End If
        If mResult.IndexOf("BuildingContract_HiddenPrice") < 0 Then : mColumn = New Column : mColumn.Name = "BuildingContract_HiddenPrice" : mColumn.Type = ColumnTypeDefinition.Boolean : mResult.Add(mColumn) : End If
        If mResult.IndexOf("BuildingContract_HiddenQty") < 0 Then : mColumn = New Column : mColumn.Name = "BuildingContract_HiddenQty" : mColumn.Type = ColumnTypeDefinition.Boolean : mResult.Add(mColumn) : End If

        If mResult.IndexOf("BuildingContract_ClosesCovered") < 0 Then : mColumn = New Column : mColumn.Name = "BuildingContract_ClosesCovered" : mColumn.Type = ColumnTypeDefinition.Boolean : mResult.Add(mColumn) : End If
        If mResult.IndexOf("BuildingContract_Reserved") < 0 Then : mColumn = New Column : mColumn.Name = "BuildingContract_Reserved" : mColumn.Type = ColumnTypeDefinition.Boolean : mResult.Add(mColumn) : End If
        If mResult.IndexOf("BuildingContract_Weighting") < 0 Then : mColumn = New Column : mColumn.Name = "BuildingContract_Weighting" : mColumn.Type = ColumnTypeDefinition.Double : mResult.Add(mColumn) : End If
        Return mResult
    End Function
    ''' <summary>
    ''' The link column getters read their link table's Columns directly, so they need that table to
    ''' have been passed to the constructor. Each adds its own fixed set of missing columns in the
    ''' same way as GetColumns.
    ''' </summary>
    Public Function GetColumnsArticlesLink() As Columns
        Dim mColumn As Column

        Dim mResult As New Columns(sDataArticlesLink.Columns.NameOfTable)
        For i As Integer = 0 To sDataArticlesLink.Columns.Count - 1 : mResult.Add(sDataArticlesLink.Columns.Item(i)) : Next

        If mResult.IndexOf("Quantity") < 0 Then : mColumn = New Column : mColumn.Name = "Quantity" : mColumn.Type = ColumnTypeDefinition.Double : mResult.Add(mColumn) : End If
        If mResult.IndexOf("Quantity_Total") < 0 Then : mColumn = New Column : mColumn.Name = "Quantity_Total" : mColumn.Type = ColumnTypeDefinition.Double : mResult.Add(mColumn) : End If
        If mResult.IndexOf("Price_RateFG") < 0 Then : mColumn = New Column : mColumn.Name = "Price_RateFG" : mColumn.Type = ColumnTypeDefinition.Double : mResult.Add(mColumn) : End If
        Return mResult
    End Function

    Public Function GetColumnsContractorsLink() As Columns
        Dim mColumn As Column

        Dim mResult As New Columns(sDataContractorsLink.Columns.NameOfTable)
        For i As Integer = 0 To sDataContractorsLink.Columns.Count - 1 : mResult.Add(sDataContractorsLink.Columns.Item(i)) : Next

        If mResult.IndexOf("Reference") < 0 Then : mColumn = New Column : mColumn.Name = "Reference" : mColumn.MaxLength = 255 : mColumn.Type = ColumnTypeDefinition.String : mResult.Add(mColumn) : End If
        If mResult.IndexOf("Title") < 0 Then : mColumn = New Column : mColumn.Name = "Title" : mColumn.MaxLength = 255 : mColumn.Type = ColumnTypeDefinition.String : mResult.Add(mColumn) : End If

        If mResult.IndexOf("Selected") < 0 Then : mColumn = New Column : mColumn.Name = "Selected" : mColumn.Type = ColumnTypeDefinition.Boolean : mResult.Add(mColumn) : End If

        If mResult.IndexOf("Price_Initial") < 0 Then : mColumn = New Column : mColumn.Name = "Price_Initial" : mColumn.Type = ColumnTypeDefinition.Double : mResult.Add(mColumn) : End If
        If mResult.IndexOf("Price_RateDiscount1") < 0 Then : mColumn = New Column : mColumn.Name = "Price_RateDiscount1" : mColumn.Type = ColumnTypeDefinition.Double : mResult.Add(mColumn) : End If
        If mResult.IndexOf("Price_RateDiscount2") < 0 Then : mColumn = New Column : mColumn.Name = "Price_RateDiscount2" : mColumn.Type = ColumnTypeDefinition.Double : mResult.Add(mColumn) : End If
        If mResult.IndexOf("Price_Purchase") < 0 Then : mColumn = New Column : mColumn.Name = "Price_Purchase" : mColumn.Type = ColumnTypeDefinition.Double : mResult.Add(mColumn) : End If
        Return mResult
    End Function

    ''' <summary>
    ''' The technical specification link adds no columns; the result lists only the table's own
    ''' columns.
    ''' </summary>
    Public Function GetColumnsTechnicalSpecificationsLink() As Columns
        Dim mResult As New Columns(sDataTechnicalSpecificationsLink.Columns.NameOfTable)
        For i As Integer = 0 To sDataTechnicalSpecificationsLink.Columns.Count - 1 : mResult.Add(sDataTechnicalSpecificationsLink.Columns.Item(i)) : Next
        Return mResult
    End Function

    Public Function GetColumnsWorksLink() As Columns
        Dim mColumn As Column

        Dim mResult As New Columns(sDataWorksLink.Columns.NameOfTable)
        For i As Integer = 0 To sDataWorksLink.Columns.Count - 1 : mResult.Add(sDataWorksLink.Columns.Item(i)) : Next

        If mResult.IndexOf("Quantity") < 0 Then : mColumn = New Column : mColumn.Name = "Quantity" : mColumn.Type = ColumnTypeDefinition.Double : mResult.Add(mColumn) : End If
        If mResult.IndexOf("Quantity_Total") < 0 Then : mColumn = New Column : mColumn.Name = "Quantity_Total" : mColumn.Type = ColumnTypeDefinition.Double : mResult.Add(mColumn) : End If
        If mResult.IndexOf("Price_RateFG") < 0 Then : mColumn = New Column : mColumn.Name = "Price_RateFG" : mColumn.Type = ColumnTypeDefinition.Double : mResult.Add(mColumn) : End If
        Return mResult
    End Function
#End Region

#Region "GetFormatedCode"
    ''' <summary>
    ''' The three code helpers delegate to Generals with the main table's delimiter or with the
    ''' table itself, so they follow its current settings.
    ''' </summary>
    Public Function GetEndCode(ByVal Code As String) As String Implements ObvaNex.Library.IElements(Of WorkDefinition).GetEndCode
        Return Generals.GetEndCode(Code, Me.sData.CodeDelimitation)
    End Function
    Public Function GetFormatedCode(ByVal Code As String) As String Implements ObvaNex.Library.IElements(Of WorkDefinition).GetFormatedCode
        Return Generals.MakeFormatCode(Code, sData)
    End Function
    Public Function GetParentCode(ByVal Code As String) As String Implements ObvaNex.Library.IElements(Of WorkDefinition).GetParentCode
        Return Generals.GetParentCode(Code, Me.sData.CodeDelimitation)
    End Function
#End Region

#Region "Controls"
    ''' <summary>
    ''' Gives the view the main table, the owner's plugin rounding values for price, quantity and
    ''' rate, and the shared selections. Calling it again for the same view initialises it again but
    ''' does not register it twice.
    ''' </summary>
    Public Sub SetToControlView(ByRef CView As ControlToView)
        If CView Is Nothing Then Exit Sub

        CView.Initialize(sData, mParent.Plugin.ArroundPrice, mParent.Plugin.ArroundQuantity, mParent.Plugin.ArroundRate, mSelections)
        If mUpdateControlView.IndexOf(CView) < 0 Then mUpdateControlView.Add(CView)
    End Sub
    ''' <summary>
    ''' Interface form taking Object: CType throws InvalidCastException for any other type, while
    ''' Nothing passes through and is ignored by the typed overload.
    ''' </summary>
    Public Sub SetToControlView(ByRef CView As Object) Implements ObvaNex.Library.IElements(Of WorkDefinition).SetToControlView
        SetToControlView(CType(CView, ControlToView))
    End Sub
    Public Sub SetToCollectorView(ByRef CView As CollectorView)
        If CView Is Nothing Then Exit Sub

        ' A collector view also receives the owner's printer document, and its tree view is what
        ' gets registered for refreshes.
        CView.Initialize(sData, mParent.Plugin.ArroundPrice, mParent.Plugin.ArroundQuantity, mParent.Plugin.ArroundRate, mSelections, mParent.Printer.Document)
        If mUpdateControlView.IndexOf(CView.GetTreeView) < 0 Then mUpdateControlView.Add(CView.GetTreeView)
    End Sub
    Public Sub SetToCollectorView(ByRef CView As Object) Implements ObvaNex.Library.IElements(Of WorkDefinition).SetToCollectorView
        SetToCollectorView(CType(CView, CollectorView))
    End Sub

    ''' <summary>
    ''' Refreshes every registered view that is not Nothing. If none was refreshed, because the list
    ''' is empty or holds only Nothing, the tables are reloaded directly instead, so a change is
    ''' never left without a reload.
    ''' </summary>
    Friend Sub RefreshControlView()
        Dim mIsRefresh As Boolean = False
        For Each mControlView In mUpdateControlView
            If mControlView IsNot Nothing Then
                mIsRefresh = True
                mControlView.Refresh()
            End If
        Next

        If mIsRefresh = False Then
            If sData IsNot Nothing Then sData.Refresh()
            If sDataArticlesLink IsNot Nothing Then sDataArticlesLink.Refresh()
            If sDataContractorsLink IsNot Nothing Then sDataContractorsLink.Refresh()
            If sDataTechnicalSpecificationsLink IsNot Nothing Then sDataTechnicalSpecificationsLink.Refresh()
            If sDataWorksLink IsNot Nothing Then sDataWorksLink.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Returns an array copy of the list, so changing the array does not change which views are
    ''' registered.
    ''' </summary>
    Friend Function GetUpdateControlView() As ControlToView() Implements ObvaNex.Library.IElements(Of WorkDefinition).GetUpdateControlView
        Return mUpdateControlView.ToArray
    End Function
    ''' <summary>
    ''' Replaces the whole registration. Passing Nothing or an empty array leaves no view, and
    ''' RefreshControlView then falls back to reloading the tables. Each view that is kept is
    ''' initialised like SetToControlView does and refreshed at once.
    ''' </summary>
    Friend Sub SetUpdateControlView(ByRef Controls() As ControlToView) Implements ObvaNex.Library.IElements(Of WorkDefinition).SetUpdateControlView
        mUpdateControlView.Clear()
        If Controls IsNot Nothing AndAlso Controls.Length > 0 Then mUpdateControlView.AddRange(Controls)

        For Each mControlView In mUpdateControlView
            mControlView.Initialize(sData, mParent.Plugin.ArroundPrice, mParent.Plugin.ArroundQuantity, mParent.Plugin.ArroundRate, mSelections)
            mControlView.Refresh()
        Next
    End Sub
#End Region

End Class
