' Presents a table of location rows as a keyed collection for a sale-estimate document, passing
' reads and edits through to that table and building LocationDefinition objects on request.
' Code-changing operations (change, duplicate, shift) first get an old-to-new code map from
' GeneralsMat helpers. They then rewrite the Code column row by row, log each rewrite in the
' parent's undo list, and carry the new codes into the parent's quantitative link table. Removal
' gathers the matching codes, deletes their links, then deletes the rows and their selection
' entries. After an edit, every registered view in mUpdateControlView is refreshed; if none is
' registered, the table and link table are refreshed directly. A single background refresh thread
' is tracked so that IsSynch and WaitSynch can report on it or wait for it, and Dispose stops it.
Imports System.Runtime.InteropServices
Imports ObvaNex.Library


<ClassInterface(ClassInterfaceType.None)> _
Public Class LocationsDefinition
    Implements _LocationsDefinition
    Implements IElements(Of LocationDefinition)
    Implements IDisposable

    ''' <summary>
    ''' Owning document; supplies the undo list, the EstimatedSpecifications link table, the Plugin
    ''' rounding settings and the Printer document used by the views. It is set to Nothing in
    ''' Dispose.
    ''' </summary>
    Private mParent As SaleEstimates_Class
    ''' <summary>
    ''' Backing table that every read and write goes through. It is Friend so other types in the
    ''' assembly can reach it, and Dispose sets it to Nothing.
    ''' </summary>
    Friend sData As ITable1
    ''' <summary>
    ''' Selection set built over the same table in the constructor; the Remove methods remove the
    ''' same codes from it as from the table.
    ''' </summary>
    Private mSelections As SelectionsDefinition
    ''' <summary>
    ''' Thread started by RefreshAsynch. It is Nothing when no background refresh has been started,
    ''' or after Dispose.
    ''' </summary>
    Private tResfreshAsynch As System.Threading.Thread

    ''' <summary>
    ''' Both arguments are required; a Nothing argument raises a translated exception that names the
    ''' argument. Neither ByRef parameter is reassigned.
    ''' </summary>
    Public Sub New(ByRef Parent As SaleEstimates_Class, ByRef Data As ITable1)
        If Parent Is Nothing Then Throw New ExceptionTranslated(Translation.Message.argument_cannot_be_null, "Parent")
        If Data Is Nothing Then Throw New ExceptionTranslated(Translation.Message.argument_cannot_be_null, "Data")

        mParent = Parent
        sData = Data
        mSelections = New SelectionsDefinition(sData)
    End Sub
    ''' <summary>
    ''' Release all resources used by this instance.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' The background refresh is stopped before any field is cleared, because that thread runs
        ' Refresh, which reads sData and the view list.
        If tResfreshAsynch IsNot Nothing Then
            If tResfreshAsynch.IsAlive Then
                tResfreshAsynch.Abort()
            End If
            tResfreshAsynch = Nothing
        End If

        ' Clearing the list means no control is refreshed by this instance afterwards.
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
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Returns the Parent object to the cost elements of which this collection belongs.
    ''' </summary>
    ReadOnly Property Parent() As SaleEstimates_Class Implements _LocationsDefinition.Parent
        Get
            Return mParent
        End Get
    End Property
    ''' <summary>
    ''' Returns the same owner as Parent, typed as Object for the generic interface.
    ''' </summary>
    Private ReadOnly Property IElements_Parent() As Object Implements IElements(Of LocationDefinition).Parent
        Get
            Return mParent
        End Get
    End Property
    ''' <summary>
    ''' These three code-format settings come straight from the table and are the inputs that
    ''' GetCodeProperty, ShowCreateLocation and the GeneralsMat code helpers all use.
    ''' </summary>
    ReadOnly Property AutoResizeCodeFormat() As Boolean Implements _LocationsDefinition.AutoResizeCodeFormat, IElements(Of LocationDefinition).AutoResizeCodeFormat
        Get
            Return sData.AutoResizeCodeFormat
        End Get
    End Property
    ReadOnly Property CodeDelimitation() As String Implements _LocationsDefinition.CodeDelimitation, IElements(Of LocationDefinition).CodeDelimitation
        Get
            Return sData.CodeDelimitation
        End Get
    End Property
    ReadOnly Property CodeFormat() As String Implements _LocationsDefinition.CodeFormat, IElements(Of LocationDefinition).CodeFormat
        Get
            Return sData.CodeFormat
        End Get
    End Property
    ''' <summary>
    ''' Gets the number of elements contained in the collection.
    ''' </summary>
    Public ReadOnly Property Count() As Integer Implements _LocationsDefinition.Count, IElements(Of LocationDefinition).Count
        Get
            Return sData.Count
        End Get
    End Property
    ''' <summary>
    ''' A new Code helper is built on each call from the current key snapshot and format settings,
    ''' so it reflects the keys as they are at the moment of the call.
    ''' </summary>
    Public Function GetCodeProperty(Code As String) As Code Implements _LocationsDefinition.GetCodeProperty, IElements(Of LocationDefinition).GetCodeProperty
        Return New Code(Keys, Code, CodeDelimitation, CodeFormat, AutoResizeCodeFormat)
    End Function
    ''' <summary>
    ''' Returns the keys of the rows of the collection that meet the criteria specified.
    ''' </summary>
    ''' <param name="Filters">Criteria with that should meet the rows requested. 
    ''' The rows that meet all the given criteria will be returned.</param>
    ''' <returns>A list with the rows that meet the conditions in the filter
    ''' provided. The order of providing the keys will be the order of the rows in the table.</returns>
    Public Function GetKeys(ByVal Filters As FiltersDefinition) As String() Implements _LocationsDefinition.GetKeys, IElements(Of LocationDefinition).GetKeys
        Return sData.GetKeys(Filters)
    End Function
    ''' <summary>
    ''' Returns the index of the item with the code specified in the entire collection.
    ''' </summary>
    ''' <returns>The index of the element or -1 if the element is not found in the collection.</returns>
    Public Function IndexOf(ByVal Code As String) As Integer Implements _LocationsDefinition.IndexOf, IElements(Of LocationDefinition).IndexOf
        ' An empty or Nothing key array returns -1 early; Array.IndexOf would throw on a Nothing
        ' array. Example: with keys {"01","02"}, IndexOf("02") gives 1 and IndexOf("03") gives -1,
        ' matched by exact string equality.
        Dim mKeys() As String = sData.Keys
        If mKeys Is Nothing OrElse mKeys.Length = 0 Then Return -1

        Return Array.IndexOf(mKeys, Code)
    End Function
    ''' <summary>
    ''' Gets an element in the collection.
    ''' </summary>
    ''' <param name="Code">Code of the element to be obtained from the collection.</param>
    Default Public ReadOnly Property Item(ByVal Code As String) As LocationDefinition Implements _LocationsDefinition.Item, IElements(Of LocationDefinition).Item
        Get
            ' Returns Nothing when no row has this code; otherwise a new LocationDefinition is
            ' created on every access.
            Dim mRow As Row = sData.Rows(Code)
            If mRow Is Nothing Then Return Nothing
            Return New LocationDefinition(Me, mRow)
        End Get
    End Property
    ''' <summary>
    ''' The three typed getters read a single cell by row code and column name, and differ only in
    ''' converting it with ToString, GetDouble or GetInteger.
    ''' </summary>
    Public Function GetStringValue(ByVal Code As String, ByVal NameOfColumn As String) As String Implements _LocationsDefinition.GetStringValue, IElements(Of LocationDefinition).GetStringValue
        Return sData.Rows(Code, NameOfColumn).ToString
    End Function
    Public Function GetDoubleValue(ByVal Code As String, ByVal NameOfColumn As String) As Double Implements _LocationsDefinition.GetDoubleValue, IElements(Of LocationDefinition).GetDoubleValue
        Return GetDouble(sData.Rows(Code, NameOfColumn))
    End Function
    Public Function GetIntegerValue(ByVal Code As String, ByVal NameOfColumn As String) As Integer Implements _LocationsDefinition.GetIntegerValue, IElements(Of LocationDefinition).GetIntegerValue
        Return GetInteger(sData.Rows(Code, NameOfColumn))
    End Function

    ''' <summary>
    ''' Returns an array with all of the keys loaded in the collection.
    ''' </summary>
    ''' <returns>Array with the keys loaded in the collection.</returns>
    ReadOnly Property Keys() As String() Implements _LocationsDefinition.Keys, IElements(Of LocationDefinition).Keys
        Get
            Return sData.Keys
        End Get
    End Property
    ''' <summary>
    ''' Returns if the table is read only.
    ''' </summary>
    Public ReadOnly Property [ReadOnly]() As Boolean Implements _LocationsDefinition.ReadOnly, IElements(Of LocationDefinition).ReadOnly
        Get
            Return sData.ReadOnly
        End Get
    End Property
    ''' <summary>
    ''' Returns the selection of elements.
    ''' </summary>
    ReadOnly Property Selections() As SelectionsDefinition Implements _LocationsDefinition.Selections, IElements(Of LocationDefinition).Selections
        Get
            Return mSelections
        End Get
    End Property
    Public Function GetSelectionsCOM() As Object Implements IElements(Of LocationDefinition).GetSelectionsCOM, _LocationsDefinition.GetSelectionsCOM
        Return mSelections
    End Function
    ''' <summary>
    ''' Reloads the information of the collection.
    ''' </summary>
    Public Sub Refresh() Implements IElements(Of LocationDefinition).Refresh, _LocationsDefinition.Refresh
        ' Any exception from the table reload or the view refresh is swallowed, so a failed
        ' refresh, direct or on the background thread, leaves no trace for the caller.
        Try
            sData.Refresh()

            RefreshControlView()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Updates information of the collection asynchronously.
    ''' </summary>
    Public Sub RefreshAsynch() Implements IElements(Of LocationDefinition).RefreshAsynch, _LocationsDefinition.RefreshAsynch
        ' Only one background refresh is tracked. One still alive is aborted and awaited before
        ' its replacement starts.
        If tResfreshAsynch IsNot Nothing Then
            If tResfreshAsynch.IsAlive Then
                tResfreshAsynch.Abort()
                tResfreshAsynch.Join()
            End If
            tResfreshAsynch = Nothing
        End If

        ' The thread runs the same Refresh, so any registered views are also refreshed from this
        ' background thread.
        tResfreshAsynch = New System.Threading.Thread(AddressOf Refresh)
        tResfreshAsynch.Start()
    End Sub
    ''' <summary>
    ''' Returns true when controls managed in asynchronous way have terminated and the collection is synchronized.
    ''' </summary>
    ReadOnly Property IsSynch() As Boolean Implements IElements(Of LocationDefinition).IsSynch, _LocationsDefinition.IsSynch
        Get
            ' True when no background refresh exists or it has finished.
            Return tResfreshAsynch Is Nothing OrElse Not tResfreshAsynch.IsAlive
        End Get
    End Property
    ''' <summary>
    ''' Waits until all the controls managed in asynchronous way terminates and synchronizes the collection.
    ''' </summary>
    Public Sub WaitSynch() Implements IElements(Of LocationDefinition).WaitSynch, _LocationsDefinition.WaitSynch
        ' Blocks the caller only while the background refresh is still alive.
        If tResfreshAsynch IsNot Nothing AndAlso tResfreshAsynch.IsAlive Then tResfreshAsynch.Join()
    End Sub
    ''' <summary>
    ''' Builds an item with the document as parent and no row, then routes it through the item
    ''' overload, so the read-only and code checks are the same for both paths.
    ''' </summary>
    Public Sub Add(ByVal Code As String) Implements IElements(Of LocationDefinition).Add, _LocationsDefinition.Add
        Add(New LocationDefinition(mParent, Code, Nothing))
    End Sub
    ''' <summary>
    ''' Adds an element to the end of the collection.
    ''' </summary>
    ''' <param name="NewItem">Element to add to the collection.</param>
    Public Sub Add(ByRef NewItem As LocationDefinition) Implements IElements(Of LocationDefinition).Add
        ' The read-only check runs before the null check, so a read-only table reports read-only
        ' mode even when NewItem is Nothing.
        If sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.Database_is_in_read_only_mode)

        If NewItem Is Nothing Then Throw New ExceptionTranslated(Translation.Message.argument_cannot_be_null, "NewItem")

        ' GeneralsMat.AddCode receives the item's code together with the current keys and format
        ' settings before the row is stored under mCode.
        Dim mCode As String = NewItem.Code
        GeneralsMat.AddCode(sData.Keys, sData.CodeDelimitation, sData.CodeFormat, sData.AutoResizeCodeFormat, mCode)
        sData.Add(mCode, NewItem.GetRow)

        ' Registered views, or the table itself when no views are registered, are refreshed once
        ' the row is stored.
        RefreshControlView()
    End Sub
    ''' <summary>
    ''' Removes the specified element from the collection.
    ''' </summary>
    ''' <param name="Code">Code of the element to remove.</param>
    Public Sub Remove(ByVal Code As String) Implements IElements(Of LocationDefinition).Remove, _LocationsDefinition.Remove
        If sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.Database_is_in_read_only_mode)

        ' One key snapshot is taken and used for the whole search; an empty table throws before
        ' any matching is tried.
        Dim mKeys() As String = sData.Keys
        If mKeys Is Nothing OrElse mKeys.Length = 0 Then Throw New ExceptionTranslated(Translation.Message.There_are_no_elements_in_the_collection)

        'Removes elements with the specified code. If it is a folder will remove all the content
        Dim Result As New List(Of String)
        ' RemoveCode only gathers the matching codes into Result; nothing is deleted until at
        ' least one match is confirmed below.
        GeneralsMat.RemoveCode(sData, mKeys, "Code", Code, Result)

        'Controls that at least has been deleted an item
        If Result.Count = 0 Then Throw New ExceptionTranslated(Translation.Message.Code_0_not_exists_in_collection, Code)

        ' Order is links first, then table rows, then selection entries, all driven by the same
        ' gathered code list, and the views are refreshed last.
        SuppressLink(Result)

        sData.Remove(Result.ToArray)
        mSelections.Remove(Result.ToArray)

        RefreshControlView()
    End Sub
    ''' <summary>
    ''' Removes the elements specified from the collection.
    ''' </summary>
    ''' <param name="Code">Array of codes of the elements to be removed.</param>
    Public Sub Remove(ByRef Code() As String)
        If sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.Database_is_in_read_only_mode)

        Dim mKeys() As String = sData.Keys
        If mKeys Is Nothing OrElse mKeys.Length = 0 Then Throw New ExceptionTranslated(Translation.Message.There_are_no_elements_in_the_collection)

        'Removes elements with the specified code. If it is a folder will remove all the content
        Dim Result As New List(Of String)
        ' Each requested code adds its matches to the shared Result. The error is raised only when
        ' the combined Result is empty, so when some requested codes match and others do not, the
        ' matches are removed and no exception is thrown.
        For i As Integer = 0 To Code.Length - 1
            GeneralsMat.RemoveCode(sData, mKeys, "Code", Code(i), Result)
        Next

        'Controls that at least has been deleted an item
        If Result.Count = 0 Then Throw New ExceptionTranslated(Translation.Message.Code_0_not_exists_in_collection, Join(Code, ", "))

        SuppressLink(Result)

        sData.Remove(Result.ToArray)
        mSelections.Remove(Result.ToArray)

        RefreshControlView()
    End Sub
    ''' <summary>
    ''' Removes the specified element from the collection.
    ''' </summary>
    ''' <param name="ThisItem">Element to be removed from the collection.</param>
    Public Sub Remove(ByRef ThisItem As LocationDefinition) Implements IElements(Of LocationDefinition).Remove
        ' Reads the code through late binding and hands it to Remove(String), so the checks, link
        ' deletion and refresh are the same as when removing by code.
        If ThisItem Is Nothing Then Throw New ExceptionTranslated(Translation.Message.argument_cannot_be_null, "Work")

        Dim mCode As String = CStr(CObj(ThisItem).Code)
        Remove(mCode)
    End Sub
    ''' <summary>
    ''' These Friend write paths check read-only mode and write straight to the table; unlike
    ''' ChangeCode, DuplicateCode and ShiftCode, they add no undo entry and do not refresh the
    ''' views.
    ''' </summary>
    Friend Sub Update(ByVal Code As String, ByVal NameOfColumn As String, ByVal Value As Object)
        If sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.Database_is_in_read_only_mode)

        sData.Update(Code, NameOfColumn, Value)
    End Sub
    Friend Sub Update(ByVal Code As String, ByRef Value As ValuesDefinition)
        If sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.Database_is_in_read_only_mode)

        sData.Update(Code, Value)
    End Sub
    Friend Sub Updates(ByRef Filtre As FiltersDefinition, ByVal Values As ValuesDefinition)
        If sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.Database_is_in_read_only_mode)

        sData.Updates(Filtre, Values)
    End Sub
    ''' <summary>
    ''' Renames one code. GeneralsMat.ChangeCode fills Copys with a map from old to new codes, where
    ''' Copys' keys are current codes and its values are their replacements.
    ''' </summary>
    Public Sub ChangeCode(ByVal Code As String, ByVal ToCode As String) Implements IElements(Of LocationDefinition).ChangeCode, _LocationsDefinition.ChangeCode
        If sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.Database_is_in_read_only_mode)

        Dim mKeys() As String = sData.Keys
        If mKeys Is Nothing OrElse mKeys.Length = 0 Then Throw New ExceptionTranslated(Translation.Message.There_are_no_elements_in_the_collection)

        Using Copys As New CopyDefinition
            GeneralsMat.ChangeCode(mKeys, sData.CodeDelimitation, sData.CodeFormat, sData.AutoResizeCodeFormat, Code, ToCode, Copys)
            ' An empty map means nothing in the collection matched Code.
            If Copys.Count = 0 Then Throw New ExceptionTranslated(Translation.Message.Code_0_not_exists_in_collection, Code)

            ' mKeys is reused to hold the old codes from the map; the table's key snapshot is no
            ' longer needed.
            mKeys = Copys.Keys
            For i As Integer = 0 To Copys.Count - 1
                Using Filters As New FiltersDefinition(sData.Columns)
                    Filters.Add(FilterCondition.Where, "Code", FilterOperator.Equal, mKeys(i))

                    Using Values As New ValuesDefinition(sData.Columns)
                        Values.Add("Code", Copys(mKeys(i)))

                        ' Example: if Copys maps "01" to "05", the undo entry stores new code "05"
                        ' and old code "01", and then the row whose Code equals "01" gets Code
                        ' "05". The undo entry is always logged before the update.
                        mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.UpdateCode, TableOfSaleEstimates.Name.Locations, Copys(mKeys(i)), "Code", mKeys(i)))
                        sData.Updates(Filters, Values)
                    End Using
                End Using
            Next i
            ' Links are moved to the new codes only after every row has been rewritten, using the
            ' same old-to-new map.
            UpdateLink(mKeys, Copys)
        End Using

        RefreshControlView()
    End Sub
    ''' <summary>
    ''' Two maps are filled. CopyLinks is applied as an old-to-new rename of existing rows, with
    ''' undo entries and link updates. Copys supplies the rows to insert, each keyed by its source
    ''' code and valued by the new code.
    ''' </summary>
    Public Sub DuplicateCode(ByVal Code As String, ByVal ToCode As String) Implements IElements(Of LocationDefinition).DuplicateCode, _LocationsDefinition.DuplicateCode
        If sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.Database_is_in_read_only_mode)

        Dim mKeys() As String = sData.Keys
        If mKeys Is Nothing OrElse mKeys.Length = 0 Then Throw New ExceptionTranslated(Translation.Message.There_are_no_elements_in_the_collection)

        Using Copys As New CopyDefinition
            Using CopyLinks As New CopyDefinition
                GeneralsMat.DuplicateCode(mKeys, sData.CodeDelimitation, sData.CodeFormat, sData.AutoResizeCodeFormat, Code, ToCode, Copys, CopyLinks)
                If Copys.Count = 0 Then Throw New ExceptionTranslated(Translation.Message.Code_0_not_exists_in_collection, Code)

                ' The rename pass and UpdateLink run only when the helper reported existing rows
                ' to rename, which also keeps UpdateLink from receiving an empty key list.
                If CopyLinks.Count > 0 Then
                    mKeys = CopyLinks.Keys
                    For i As Integer = 0 To CopyLinks.Count - 1
                        Using Filters As New FiltersDefinition(sData.Columns)
                            Filters.Add(FilterCondition.Where, "Code", FilterOperator.Equal, mKeys(i))

                            Using Values As New ValuesDefinition(sData.Columns)
                                Values.Add("Code", CopyLinks(mKeys(i)))

                                mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.UpdateCode, TableOfSaleEstimates.Name.Locations, CopyLinks(mKeys(i)), "Code", mKeys(i)))
                                sData.Updates(Filters, Values)
                            End Using
                        End Using
                    Next i
                    UpdateLink(mKeys, CopyLinks)
                End If
            End Using

            ' The copies are inserted in one call. Each new row is then read back by its new code
            ' so that its full contents can be stored in an Add undo entry.
            sData.Add(Copys)
            mKeys = Copys.Keys
            For i As Integer = 0 To mKeys.Length - 1
                Dim mRow As Row = sData.Rows(Copys(mKeys(i)))
                mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Add, TableOfSaleEstimates.Name.Locations, Copys(mKeys(i)), mRow))
            Next i
        End Using

        RefreshControlView()

    End Sub
    ''' <summary>
    ''' Same rename pattern as ChangeCode, except that the helper works out the target codes from
    ''' Code alone; it is given Nothing for the second map.
    ''' </summary>
    Public Sub ShiftCode(ByVal Code As String) Implements IElements(Of LocationDefinition).ShiftCode, _LocationsDefinition.ShiftCode
        If sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.Database_is_in_read_only_mode)

        Dim mKeys() As String = sData.Keys
        If mKeys Is Nothing OrElse mKeys.Length = 0 Then Throw New ExceptionTranslated(Translation.Message.There_are_no_elements_in_the_collection)

        Using Copys As New CopyDefinition
            GeneralsMat.ShiftCode(mKeys, sData.CodeDelimitation, sData.CodeFormat, sData.AutoResizeCodeFormat, Code, Copys, Nothing)
            If Copys.Count = 0 Then Throw New ExceptionTranslated(Translation.Message.Code_0_not_exists_in_collection, Code)

            mKeys = Copys.Keys
            For i As Integer = 0 To Copys.Count - 1
                Using Filters As New FiltersDefinition(sData.Columns)
                    Filters.Add(FilterCondition.Where, "Code", FilterOperator.Equal, mKeys(i))

                    Using Values As New ValuesDefinition(sData.Columns)
                        Values.Add("Code", Copys(mKeys(i)))

                        mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.UpdateCode, TableOfSaleEstimates.Name.Locations, Copys(mKeys(i)), "Code", mKeys(i)))
                        sData.Updates(Filters, Values)
                    End Using
                End Using
            Next i
            UpdateLink(mKeys, Copys)
        End Using
        RefreshControlView()

    End Sub

#Region "Links of estimated specifications"
    ''' <summary>
    ''' Views that are refreshed after each edit. SetToControlView, SetToCollectorView and
    ''' SetUpdateControlView fill it, and Dispose clears it and sets it to Nothing.
    ''' </summary>
    Private mUpdateControlView As New List(Of ControlToView)
    Private Sub SuppressLink(ByRef Result As List(Of String))
        ' A document without a quantitative link table has no links to delete.
        If mParent.EstimatedSpecifications.sDataQuantitativeLink Is Nothing Then Return

        'Delete quantitative links
        Try
            ' A failure while deleting links is swallowed, so the rows are still removed
            ' afterwards.
            mParent.EstimatedSpecifications.sDataQuantitativeLink.Remove3(Result.ToArray)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Moves quantitative links from old location codes (mKeys) to new ones (Result's values).
    ''' Callers only get here with a non-empty map, which the mKeys(0) seeding below depends on.
    ''' </summary>
    Private Sub UpdateLink(ByRef mKeys() As String, ByRef Result As CopyDefinition)
        Dim CUndo As Row = Nothing

        ' With no link table there is nothing to update and no undo entry is logged.
        If mParent.EstimatedSpecifications.sDataQuantitativeLink Is Nothing Then Return

        Using Filters As New FiltersDefinition(mParent.EstimatedSpecifications.sDataQuantitativeLink.Columns)
            ' One filter and one value are built once and then reused for every key; the mKeys(0)
            ' seeds are overwritten in the loop.
            Filters.Add(FilterCondition.None, "CodeLocation", FilterOperator.Equal, mKeys(0))
            Using Values As New ValuesDefinition(mParent.EstimatedSpecifications.sDataQuantitativeLink.Columns)
                Values.Add("CodeLocation", Result(mKeys(0)))
                For i As Integer = 0 To mKeys.Length - 1
                    ' Keys3 lists the links that reference the old location; Nothing means there
                    ' are none, and the key is skipped.
                    Dim X() As KeyDefinition2 = mParent.EstimatedSpecifications.sDataQuantitativeLink.Keys3(mKeys(i))
                    If X IsNot Nothing Then
                        ' Example: if Result maps "01" to "05" and two links point at "01", a
                        ' single Updates call moves both to "05", and two undo entries each record
                        ' "01" as the old CodeLocation.
                        Filters(0).Value = mKeys(i)
                        Values(0).Value = Result(mKeys(i))
                        mParent.EstimatedSpecifications.sDataQuantitativeLink.Updates(Filters, Values)

                        ' One undo entry per link, holding its Code and CodeQuantity pair, the old
                        ' location in CUndo and the new location as the target.
                        For j As Integer = 0 To X.Length - 1
                            CUndo = New Row
                            CUndo.Add("Code", X(j).Code)
                            CUndo.Add("CodeQuantity", X(j).Code2)
                            CUndo.Add("CodeLocation", mKeys(i))
                            mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.UpdateCode, TableOfSaleEstimates.Name.EstimatedSpecifications, TableOfSaleEstimates.Name.Quantitative, X(j).Code, X(j).Code2, Result(mKeys(i)), CUndo))
                        Next j
                    End If
                Next i
            End Using
        End Using
    End Sub
#End Region

#Region "Interface"
    ''' <summary>
    ''' Opens the edit dialog for an existing location. It returns the code typed in the dialog on
    ''' OK, and the original code when the location is missing, the dialog is cancelled, or an error
    ''' is shown in a message box.
    ''' </summary>
    Public Function ShowLocation(ByVal Code As String) As String
        Try
            Using mLocation As LocationDefinition = Item(Code)
                ' Returning inside the Using still disposes the item.
                If mLocation Is Nothing Then Return Code

                Using frm As New frmLocation(mParent, frmIProperty.enMode.Edit, mLocation.IsFolder)
                    frm.SetValues(mLocation, False)

                    ' The result is the text of the dialog's code box, so a rename made in the
                    ' dialog is reflected in the returned code.
                    If frm.ShowDialog = DialogResult.OK Then Code = frm.txtCode.Text
                    frm.Close()
                End Using
            End Using
        Catch ex As Exception
            GeneralsMat.SendMessageBox(mParent, MsgBoxStyle.Exclamation, ex)
        End Try
        Return Code
    End Function
    ''' <summary>
    ''' Opens the create dialog with a proposed free code. It returns the item's code on OK and an
    ''' empty string on cancel or after an error, which is shown in a message box. This method does
    ''' not add the item to the collection itself.
    ''' </summary>
    Public Function ShowCreateLocation(ByVal CodeParent As String) As String
        Dim Code As String = ""
        Try
            Dim NewCode As String = ""
            ' An empty collection always seeds from "0" at root level and ignores CodeParent;
            ' otherwise a non-empty CodeParent seeds from CodeParent, the delimiter and "0", so
            ' that the first code proposed is a child. A Nothing CodeParent on a non-empty
            ' collection throws here and ends in the message box.
            If Count = 0 Then
                NewCode = GetNextCode("0", CodeDelimitation, CodeFormat, AutoResizeCodeFormat, True)
            ElseIf CodeParent.Length > 0 Then
                NewCode = GetNextCode(CodeParent & CodeDelimitation & "0", CodeDelimitation, CodeFormat, AutoResizeCodeFormat, True)
            Else
                NewCode = GetNextCode("0", CodeDelimitation, CodeFormat, AutoResizeCodeFormat, True)
            End If

            Dim mKeys() As String = Keys
            If mKeys IsNot Nothing Then
                ' GetNextCode keeps being applied until the proposed code is not among the
                ' existing keys, so the dialog never starts with a code already in use.
                While Array.IndexOf(mKeys, NewCode) >= 0
                    NewCode = GetNextCode(NewCode, CodeDelimitation, CodeFormat, AutoResizeCodeFormat, True)
                End While
            End If

            Using NewItem As New LocationDefinition(mParent, NewCode, Nothing)
                If NewItem Is Nothing Then Throw New ExceptionTranslated(Translation.Message.Error_Create_Element)
                Using Frm As New frmLocation(mParent, frmIProperty.enMode.Create, False)
                    Frm.SetValues(NewItem, False)

                    ' The code is read back from the item after the dialog, not from the proposal,
                    ' so a code changed in the dialog is the one returned.
                    If Frm.ShowDialog = DialogResult.OK Then Code = NewItem.Code
                    Frm.Close()
                End Using
            End Using
        Catch ex As Exception
            GeneralsMat.SendMessageBox(mParent, MsgBoxStyle.Critical, ex)
        End Try
        Return Code
    End Function
#End Region

#Region "Interaction with the visual components and VV"
    ''' <summary>
    ''' Starts from a clone of the table's stored layout, or a new default style when there is none.
    ''' </summary>
    Public Function GetLayout() As TableViewStyle.ViewStyle Implements _LocationsDefinition.GetLayout, IElements(Of LocationDefinition).GetLayout
        Dim mResult As TableViewStyle.ViewStyle = sData.Layout.Clone
        If mResult Is Nothing Then mResult = New TableViewStyle.ViewStyle

        ' A grid with no columns gets defaults: rows broken at level 0, Name as the main data and
        ' Code as the secondary data.
        If mResult.Data.Grid.Columns.Count = 0 Then
            mResult.Data.Grid.BreakByLevel0 = True
            mResult.Data.Grid.MainData = TableViewStyle.GridStyle.enumData.Name
            mResult.Data.Grid.SecondaryData = TableViewStyle.GridStyle.enumData.Code
        End If

        Return mResult
    End Function
    ''' <summary>
    ''' Binds the view to this collection's table and selections with the document's rounding
    ''' settings, shows codes and hides the title.
    ''' </summary>
    Public Sub SetToControlView(ByRef CView As ControlToView)
        If CView Is Nothing Then Exit Sub
        CView.Initialize(sData, mParent.Plugin.ArroundPrice, mParent.Plugin.ArroundQuantity, mParent.Plugin.ArroundRate, mSelections)
        CView.ShowCode = ControlToView.eCodeView.Code
        CView.ShowTitle = False

        ' Each view is registered only once, so repeated binding does not refresh the same view
        ' twice.
        If mUpdateControlView.IndexOf(CView) < 0 Then mUpdateControlView.Add(CView)
    End Sub
    ''' <summary>
    ''' CType raises InvalidCastException when the object is not a ControlToView.
    ''' </summary>
    Public Sub SetToControlView(ByRef CView As Object) Implements IElements(Of LocationDefinition).SetToControlView
        SetToControlView(CType(CView, ControlToView))
    End Sub
    Public Sub SetToCollectorView(ByRef CView As CollectorView)
        If CView Is Nothing Then Exit Sub
        CView.Initialize(sData, mParent.Plugin.ArroundPrice, mParent.Plugin.ArroundQuantity, mParent.Plugin.ArroundRate, mSelections, mParent.Printer.Document)
        CView.ShowCode = ControlToView.eCodeView.Code
        CView.ShowTitle = False

        ' For a collector view, its tree view is the control that gets registered and refreshed.
        If mUpdateControlView.IndexOf(CView.GetTreeView) < 0 Then mUpdateControlView.Add(CView.GetTreeView)
    End Sub
    Public Sub SetToCollectorView(ByRef CView As Object) Implements IElements(Of LocationDefinition).SetToCollectorView
        SetToCollectorView(CType(CView, CollectorView))
    End Sub
    ''' <summary>
    ''' Refreshes each non-Nothing registered view.
    ''' </summary>
    Protected Friend Sub RefreshControlView()
        Dim Update As Boolean = False
        For Each mControl As ControlToView In mUpdateControlView
            If mControl IsNot Nothing Then
                Update = True
                mControl.Refresh()
            End If
        Next
        ' With no view registered, the table and, if present, the link table are reloaded directly
        ' so the data still updates after an edit.
        If Not Update Then
            If sData IsNot Nothing Then sData.Refresh()
            If mParent.EstimatedSpecifications IsNot Nothing AndAlso mParent.EstimatedSpecifications.sDataQuantitativeLink IsNot Nothing Then
                mParent.EstimatedSpecifications.sDataQuantitativeLink.Refresh()
            End If
        End If
    End Sub
    Friend Function GetUpdateControlView() As ControlToView() Implements IElements(Of LocationDefinition).GetUpdateControlView
        Return mUpdateControlView.ToArray
    End Function
    ''' <summary>
    ''' Replaces the registered views with the given array, then binds each one to this collection's
    ''' table and selections and refreshes it. A Nothing or empty array leaves no view registered.
    ''' </summary>
    Friend Sub SetUpdateControlView(ByRef Controls() As ControlToView) Implements IElements(Of LocationDefinition).SetUpdateControlView
        mUpdateControlView.Clear()
        If Controls IsNot Nothing AndAlso Controls.Length > 0 Then
            mUpdateControlView.AddRange(Controls)
        End If
        For Each mControl As ControlToView In mUpdateControlView
            mControl.Initialize(sData, mParent.Plugin.ArroundPrice, mParent.Plugin.ArroundQuantity, mParent.Plugin.ArroundRate, mSelections)
            mControl.Refresh()
        Next
    End Sub
#End Region

#Region "Base Table"
    ''' <summary>
    ''' Returns a copy of the table's columns. The result always contains a column named Hidden: if
    ''' the table lacks one, a Boolean Hidden column is appended.
    ''' </summary>
    Public Function GetColumns() As Columns Implements IElements(Of LocationDefinition).GetColumns, _LocationsDefinition.GetColumns
        Dim mFilters As New Columns(sData.Columns.NameOfTable)

        For i As Integer = 0 To sData.Columns.Count - 1
            mFilters.Add(sData.Columns(i))
        Next i

        ' The Boolean Hidden column is appended only when the copied set has no column by that
        ' name, so it is never duplicated.
        If mFilters.IndexOf("Hidden") < 0 Then
            Dim mColumnFilter As New Column
            mColumnFilter.Name = "Hidden"
            mColumnFilter.Type = ColumnTypeDefinition.Boolean

            mFilters.Add(mColumnFilter)
        End If

        Return mFilters
    End Function
    ''' <summary>
    ''' The three code helpers pass the code to Generals together with this table's delimiter, or
    ''' the table itself, so the results follow the table's own code settings.
    ''' </summary>
    Public Function GetEndCode(ByVal Code As String) As String Implements IElements(Of LocationDefinition).GetEndCode, _LocationsDefinition.GetEndCode
        Return Generals.GetEndCode(Code, sData.CodeDelimitation)
    End Function
    Public Function GetFormatedCode(ByVal Code As String) As String Implements IElements(Of LocationDefinition).GetFormatedCode, _LocationsDefinition.GetFormatedCode
        Return Generals.MakeFormatCode(Code, sData)
    End Function
    Public Function GetParentCode(ByVal Code As String) As String Implements IElements(Of LocationDefinition).GetParentCode, _LocationsDefinition.GetParentCode
        Return Generals.GetParentCode(Code, sData.CodeDelimitation)
    End Function

#End Region

End Class
