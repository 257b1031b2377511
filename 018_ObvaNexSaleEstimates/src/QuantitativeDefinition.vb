' Wraps one table of quantity rows, keyed by hierarchical codes, and exposes it through IElements
' as QuantityDefinition items. Each change first checks that the table is writable. GeneralsMat
' works out which codes are affected; the table is updated and the changes are mirrored into the
' owning estimate's EstimatedSpecifications.sDataQuantitativeLink table, with entries recorded in
' the owner's Undo. Registered views are then refreshed through RefreshControlView. A refresh can
' also run on one background thread, which IsSynch and WaitSynch observe and Dispose stops.
Imports ObvaNex.Library

<ComClass()> _
Public Class QuantitativeDefinition
    Implements IElements(Of QuantityDefinition)

#Region "Declaration"
    ''' <summary>
    ''' Owning estimate. It supplies Undo, the Plugin rounding settings, Printer.Document and the
    ''' EstimatedSpecifications link table that the link helpers below read and write.
    ''' </summary>
    Private mParent As SaleEstimates_Class

    ''' <summary>
    ''' Backing table. It is Friend so other classes of the assembly can reach it, and nearly every
    ''' property and change in this class forwards to it.
    ''' </summary>
    Friend sData As ObvaNex.Library.ITable1

    ''' <summary>
    ''' Selection set built on the same table in the constructor. It is handed to every view and
    ''' pruned in Remove so that it never keeps deleted codes.
    ''' </summary>
    Private mSelections As SelectionsDefinition

    ''' <summary>
    ''' Views refreshed after each change. SetToControlView and SetToCollectorView add a view only
    ''' when it is not already listed, so a view appears at most once through those paths.
    ''' </summary>
    Private mUpdateControlView As New List(Of ControlToView)

    ''' <summary>
    ''' The only background refresh thread tracked. RefreshAsynch replaces it and Dispose stops it.
    ''' </summary>
    Private tResfreshAsynch As Threading.Thread
#End Region

#Region "Constructor"
    ''' <summary>
    ''' Both arguments are required; a Nothing argument throws a translated MissingArgument naming
    ''' the parameter before any field is set.
    ''' </summary>
    Sub New(ByRef Parent As SaleEstimates_Class, ByRef Data As ObvaNex.Library.ITable1)
        If Parent Is Nothing Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.MissingArgument, "Parent")
        If Data Is Nothing Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.MissingArgument, "Data")
        mParent = Parent
        sData = Data
        mSelections = New SelectionsDefinition(sData)
    End Sub

    ''' <summary>
    ''' The thread is stopped first so that it cannot refresh views while the list is cleared. The
    ''' selections are disposed after that and all references are dropped.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Not tResfreshAsynch Is Nothing Then
            If tResfreshAsynch.IsAlive Then tResfreshAsynch.Abort()
            tResfreshAsynch = Nothing
        End If
        If Not mUpdateControlView Is Nothing Then
            mUpdateControlView.Clear()
            mUpdateControlView = Nothing
        End If
        If Not mSelections Is Nothing Then
            mSelections.Dispose()
            mSelections = Nothing
        End If
        sData = Nothing
        mParent = Nothing
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    ReadOnly Property Parent() As SaleEstimates_Class
        Get
            Parent = mParent
        End Get
    End Property

    ''' <summary>
    ''' Private explicit implementation that gives the interface the owner as Object; the public
    ''' Parent returns the typed owner.
    ''' </summary>
    Private ReadOnly Property ElementsParent() As Object Implements IElements(Of QuantityDefinition).Parent
        Get
            ElementsParent = mParent
        End Get
    End Property

    ReadOnly Property AutoResizeCodeFormat() As Boolean Implements IElements(Of QuantityDefinition).AutoResizeCodeFormat
        Get
            AutoResizeCodeFormat = sData.AutoResizeCodeFormat
        End Get
    End Property

    ReadOnly Property CodeDelimitation() As String Implements IElements(Of QuantityDefinition).CodeDelimitation
        Get
            CodeDelimitation = sData.CodeDelimitation
        End Get
    End Property

    ReadOnly Property CodeFormat() As String Implements IElements(Of QuantityDefinition).CodeFormat
        Get
            CodeFormat = sData.CodeFormat
        End Get
    End Property

    ReadOnly Property Count() As Integer Implements IElements(Of QuantityDefinition).Count
        Get
            Count = sData.Count
        End Get
    End Property

    ''' <summary>
    ''' Built from the current Keys and the table's code settings, so the Code object reflects the
    ''' keys as they are at the moment of the call.
    ''' </summary>
    Function GetCodeProperty(ByVal Code As String) As Code Implements IElements(Of QuantityDefinition).GetCodeProperty
        GetCodeProperty = New Library.Code(Keys, Code, CodeDelimitation, CodeFormat, AutoResizeCodeFormat)
    End Function

    Function GetKeys(ByVal Filters As ObvaNex.Library.FiltersDefinition) As String() Implements IElements(Of QuantityDefinition).GetKeys
        GetKeys = sData.GetKeys(Filters)
    End Function

    ''' <summary>
    ''' Copies the keys into an ArrayList and searches with Object equality. It returns -1 when the
    ''' code is absent, and also when building the list throws (a Nothing key array makes the
    ''' ArrayList constructor throw).
    ''' </summary>
    Function IndexOf(ByVal Code As String) As Integer Implements IElements(Of QuantityDefinition).IndexOf
        Try
            Dim MyArray As New ArrayList(sData.Keys)
            IndexOf = MyArray.IndexOf(Code)
        Catch ex As Exception
            IndexOf = -1
        End Try
    End Function

    ''' <summary>
    ''' Each call wraps the row in a new QuantityDefinition, so the caller owns the instance
    ''' (ShowQuantity disposes it). It returns Nothing when the table has no row for the code.
    ''' </summary>
    Default ReadOnly Property Item(ByVal Code As String) As QuantityDefinition Implements IElements(Of QuantityDefinition).Item
        Get
            Dim Row As Library.Row = sData.Rows(Code)
            If Row Is Nothing Then Return Nothing
            Item = New QuantityDefinition(Me, Row)
        End Get
    End Property

    ''' <summary>
    ''' Reads one cell by code and column name and converts it with Object.ToString; the Double and
    ''' Integer variants below convert through the Generals helpers instead.
    ''' </summary>
    Function GetStringValue(ByVal Code As String, ByVal NameOfColumn As String) As String Implements IElements(Of QuantityDefinition).GetStringValue
        GetStringValue = sData.Rows(Code, NameOfColumn).ToString
    End Function

    Function GetDoubleValue(ByVal Code As String, ByVal NameOfColumn As String) As Double Implements IElements(Of QuantityDefinition).GetDoubleValue
        GetDoubleValue = Library.Generals.GetDouble(sData.Rows(Code, NameOfColumn))
    End Function

    Function GetIntegerValue(ByVal Code As String, ByVal NameOfColumn As String) As Integer Implements IElements(Of QuantityDefinition).GetIntegerValue
        GetIntegerValue = Library.Generals.GetInteger(sData.Rows(Code, NameOfColumn))
    End Function

    ReadOnly Property Keys() As String() Implements IElements(Of QuantityDefinition).Keys
        Get
            Keys = sData.Keys
        End Get
    End Property

    ReadOnly Property [ReadOnly]() As Boolean Implements IElements(Of QuantityDefinition).ReadOnly
        Get
            [ReadOnly] = sData.ReadOnly
        End Get
    End Property

    ReadOnly Property Selections() As ObvaNex.Library.SelectionsDefinition Implements IElements(Of QuantityDefinition).Selections
        Get
            Selections = mSelections
        End Get
    End Property

    Function GetSelectionsCOM() As Object Implements IElements(Of QuantityDefinition).GetSelectionsCOM
        GetSelectionsCOM = mSelections
    End Function

    ''' <summary>
    ''' Reloads the table and then the views. Any exception is swallowed, so neither a direct caller
    ''' nor the background thread ever sees an error from here.
    ''' </summary>
    Sub Refresh() Implements IElements(Of QuantityDefinition).Refresh
        Try
            sData.Refresh()
            RefreshControlView()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Any running refresh is aborted and joined before a new one starts, so at most one refresh
    ''' thread is in flight; views are then refreshed from that thread.
    ''' </summary>
    Sub RefreshAsynch() Implements IElements(Of QuantityDefinition).RefreshAsynch
        If Not tResfreshAsynch Is Nothing Then
            If tResfreshAsynch.IsAlive Then tResfreshAsynch.Abort() : tResfreshAsynch.Join()
            tResfreshAsynch = Nothing
        End If
        tResfreshAsynch = New Threading.Thread(New Threading.ThreadStart(AddressOf Refresh))
        tResfreshAsynch.Start()
    End Sub

    ''' <summary>
    ''' True when no refresh thread exists or the last one has finished.
    ''' </summary>
    ReadOnly Property IsSynch() As Boolean Implements IElements(Of QuantityDefinition).IsSynch
        Get
            IsSynch = Not (Not tResfreshAsynch Is Nothing AndAlso tResfreshAsynch.IsAlive)
        End Get
    End Property

    ''' <summary>
    ''' Blocks until the background refresh ends; returns at once when none is running.
    ''' </summary>
    Sub WaitSynch() Implements IElements(Of QuantityDefinition).WaitSynch
        If Not tResfreshAsynch Is Nothing AndAlso tResfreshAsynch.IsAlive Then tResfreshAsynch.Join()
    End Sub

    ''' <summary>
    ''' Builds an item holding only the owner and the code, with Nothing for its data, and routes it
    ''' through the item overload.
    ''' </summary>
    Overloads Sub Add(ByVal Code As String) Implements IElements(Of QuantityDefinition).Add
        Me.Add(New QuantityDefinition(mParent, Code, Nothing))
    End Sub

    ''' <summary>
    ''' The read-only check comes before the argument check. GeneralsMat.AddCode is given the
    ''' current keys and code settings, and the item's row is then stored under Code.
    ''' </summary>
    Overloads Sub Add(ByRef NewItem As QuantityDefinition) Implements IElements(Of QuantityDefinition).Add
        If sData.ReadOnly Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.UpdateProhibited)
        If NewItem Is Nothing Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.MissingArgument, "NewItem")
        Dim Code As String = NewItem.Code
        GeneralsMat.AddCode(sData.Keys, sData.CodeDelimitation, sData.CodeFormat, sData.AutoResizeCodeFormat, Code)
        sData.Add(Code, NewItem.GetRow)
        RefreshControlView()
    End Sub

    ''' <summary>
    ''' GeneralsMat.RemoveCode fills Result with the codes to delete, matched on the "Code" column,
    ''' and the list may hold more than one code. An empty Result means CodeNotExist. Link rows are
    ''' removed first, then table rows, then selections.
    ''' </summary>
    Overloads Sub Remove(ByVal Code As String) Implements IElements(Of QuantityDefinition).Remove
        If sData.ReadOnly Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.UpdateProhibited)
        Dim MKeys As String() = sData.Keys
        ' An empty table is rejected with MissingElement before any code is looked up.
        If MKeys Is Nothing OrElse MKeys.Length = 0 Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.MissingElement)

        Dim Result As New List(Of String)
        GeneralsMat.RemoveCode(sData, MKeys, "Code", Code, Result)
        If Result.Count = 0 Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.CodeNotExist, Code)
        SuppressLink(Result)

        sData.Remove(Result.ToArray)
        mSelections.Remove(Result.ToArray)

        RefreshControlView()
    End Sub

    ''' <summary>
    ''' Gathers the codes matched by every input into one Result and throws only when none matched.
    ''' For example, with {"1","9"} and only "1" present, the codes that "1" yields are removed and
    ''' no error is raised; the message joins all inputs with ", ".
    ''' </summary>
    Overloads Sub Remove(ByRef Code As String())
        If sData.ReadOnly Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.UpdateProhibited)
        Dim MKeys As String() = sData.Keys
        If MKeys Is Nothing OrElse MKeys.Length = 0 Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.MissingElement)

        Dim Result As New List(Of String)
        For i As Integer = 0 To Code.Length - 1
            GeneralsMat.RemoveCode(sData, MKeys, "Code", Code(i), Result)
        Next
        If Result.Count = 0 Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.CodeNotExist, Join(Code, ", "))

        SuppressLink(Result)

        sData.Remove(Result.ToArray)
        mSelections.Remove(Result.ToArray)

        RefreshControlView()
    End Sub

    ''' <summary>
    ''' Removes by the item's code, so it behaves exactly like the code overload.
    ''' </summary>
    Overloads Sub Remove(ByRef ThisItem As QuantityDefinition) Implements IElements(Of QuantityDefinition).Remove
        If ThisItem Is Nothing Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.MissingArgument, "ThisItem")
        Remove(ThisItem.Code)
    End Sub

    ''' <summary>
    ''' These three Friend writers only enforce read-only; none of them calls RefreshControlView or
    ''' records undo entries.
    ''' </summary>
    Friend Sub Update(ByVal Code As String, ByVal NameOfColumn As String, ByVal Value As Object)
        If sData.ReadOnly Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.UpdateProhibited)
        sData.Update(Code, NameOfColumn, Value)
    End Sub

    Friend Sub Update(ByVal Code As String, ByRef Value As Library.ValuesDefinition)
        If sData.ReadOnly Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.UpdateProhibited)
        sData.Update(Code, Value)
    End Sub

    Friend Sub Updates(ByRef Filtre As ObvaNex.Library.FiltersDefinition, ByVal Values As Library.ValuesDefinition)
        If sData.ReadOnly Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.UpdateProhibited)
        sData.Updates(Filtre, Values)
    End Sub

    ''' <summary>
    ''' Defaults IncludeWorks to True, so link rows are copied along with the quantities.
    ''' </summary>
    Overloads Sub DuplicateCode(ByVal Code As String, ByVal ToCode As String) Implements IElements(Of QuantityDefinition).DuplicateCode
        DuplicateCode(Code, ToCode, True)
    End Sub

    ''' <summary>
    ''' GeneralsMat.DuplicateCode fills mResult with source code to new code pairs, which are used
    ''' below to add the copies. It fills mUpdate with existing code to new code pairs, which are
    ''' applied below as renames. An empty mResult means the source code was not found.
    ''' </summary>
    Overloads Sub DuplicateCode(ByVal Code As String, ByVal ToCode As String, ByVal IncludeWorks As Boolean)
        If sData.ReadOnly Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.UpdateProhibited)
        Dim MKeys As String() = sData.Keys
        If MKeys Is Nothing OrElse MKeys.Length = 0 Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.MissingElement)

        Using mResult As New CopyDefinition
            Using mUpdate As New CopyDefinition
                GeneralsMat.DuplicateCode(MKeys, sData.CodeDelimitation, sData.CodeFormat, sData.AutoResizeCodeFormat, Code, ToCode, mResult, mUpdate)
                If mResult.Count = 0 Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.CodeNotExist, Code)
                ' Existing codes are renamed, and their link rows moved, before the copies are
                ' inserted, so the table and the link table already hold the shifted codes when
                ' sData.Add runs.
                If mUpdate.Count > 0 Then
                    MKeys = mUpdate.Keys
                    For i = 0 To mUpdate.Count - 1
                        Using Fltr As FiltersDefinition = New FiltersDefinition(sData.Columns)
                            Fltr.Add(FilterCondition.And, "Code", FilterOperator.Equal, MKeys(i))

                            Using Values As ValuesDefinition = New ValuesDefinition(sData.Columns)
                                Values.Add("Code", CStr(mUpdate(MKeys(i))))

                                ' The undo entry records the new code, the column and the old
                                ' value, and it is added before the table is changed.
                                mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.UpdateCode, TableOfSaleEstimates.Name.Quantitative, CStr(mUpdate(CStr(MKeys(i)))), "Code", MKeys(i)))
                                sData.Updates(Fltr, Values)
                            End Using
                        End Using
                    Next
                    UpdateLink(MKeys, mUpdate)
                End If
            End Using

            ' Copies the rows according to the mapping. The link rows of sources that have links
            ' are then copied when IncludeWorks is set, and each new row is read back by its new
            ' code for its Add undo entry.
            sData.Add(mResult)
            MKeys = mResult.Keys
            If IncludeWorks Then IncludeLink(MKeys, mResult)
            For i = 0 To MKeys.Length - 1
                Dim Row As Library.Row = sData.Rows(mResult(MKeys(i)))
                mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Add, TableOfSaleEstimates.Name.Quantitative, CStr(mResult(MKeys(i))), Row))
                If IncludeWorks Then
                    ' Link keys for the new code. Code is the specification code and Code2 the
                    ' location code (UpdateLink writes Code2 into "CodeLocation"); each link row
                    ' is logged so that undo can remove it.
                    Dim SpecKeys As KeyDefinition2() = mParent.EstimatedSpecifications.sDataQuantitativeLink.Keys2(CStr(mResult(MKeys(i))))
                    If Not SpecKeys Is Nothing AndAlso SpecKeys.Length > 0 Then
                        For y = 0 To SpecKeys.Length - 1
                            Row = mParent.EstimatedSpecifications.sDataQuantitativeLink.Rows(CStr(SpecKeys(y).Code), CStr(mResult(MKeys(i))), CStr(SpecKeys(y).Code2))
                            mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Add, TableOfSaleEstimates.Name.EstimatedSpecifications, TableOfSaleEstimates.Name.Quantitative, CStr(SpecKeys(y).Code), CStr(mResult(MKeys(i))), CStr(SpecKeys(y).Code2), Row))
                        Next
                    End If
                End If
            Next
        End Using
        RefreshControlView()
    End Sub

    ''' <summary>
    ''' GeneralsMat.ChangeCode fills Result with old code to new code pairs. Each row is renamed
    ''' through a Code-equals filter, with its undo entry recorded first, and then the link table
    ''' follows through UpdateLink.
    ''' </summary>
    Sub ChangeCode(ByVal Code As String, ByVal ToCode As String) Implements IElements(Of QuantityDefinition).ChangeCode
        If sData.ReadOnly Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.UpdateProhibited)
        Dim MKeys As String() = sData.Keys
        If MKeys Is Nothing OrElse MKeys.Length = 0 Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.MissingElement)

        Dim Result As New CopyDefinition
        GeneralsMat.ChangeCode(MKeys, sData.CodeDelimitation, sData.CodeFormat, sData.AutoResizeCodeFormat, Code, ToCode, Result)
        If Result.Count = 0 Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.CodeNotExist, Code)
        MKeys = Result.Keys
        For i = 0 To Result.Count - 1
            Using Fltr As FiltersDefinition = New FiltersDefinition(sData.Columns)
                Fltr.Add(FilterCondition.And, "Code", FilterOperator.Equal, MKeys(i))

                Using Values As ValuesDefinition = New ValuesDefinition(sData.Columns)
                    Values.Add("Code", CStr(Result(MKeys(i))))

                    mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.UpdateCode, TableOfSaleEstimates.Name.Quantitative, CStr(Result(MKeys(i))), "Code", MKeys(i)))
                    sData.Updates(Fltr, Values)
                End Using
            End Using
        Next
        UpdateLink(MKeys, Result)
        RefreshControlView()
    End Sub

    ''' <summary>
    ''' Same rename pattern as ChangeCode, except that GeneralsMat.ShiftCode computes the pairs from
    ''' a single code and receives Nothing as its last argument.
    ''' </summary>
    Sub ShiftCode(ByVal Code As String) Implements IElements(Of QuantityDefinition).ShiftCode
        If sData.ReadOnly Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.UpdateProhibited)
        Dim MKeys As String() = sData.Keys
        If MKeys Is Nothing OrElse MKeys.Length = 0 Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.MissingElement)

        Dim Result As New CopyDefinition
        GeneralsMat.ShiftCode(MKeys, sData.CodeDelimitation, sData.CodeFormat, sData.AutoResizeCodeFormat, Code, Result, Nothing)
        If Result.Count = 0 Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.CodeNotExist, Code)
        MKeys = Result.Keys
        For i = 0 To Result.Count - 1
            Using Fltr As FiltersDefinition = New FiltersDefinition(sData.Columns)
                Fltr.Add(FilterCondition.And, "Code", FilterOperator.Equal, MKeys(i))

                Using Values As ValuesDefinition = New ValuesDefinition(sData.Columns)
                    Values.Add("Code", CStr(Result(MKeys(i))))

                    mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.UpdateCode, TableOfSaleEstimates.Name.Quantitative, CStr(Result(MKeys(i))), "Code", MKeys(i)))
                    sData.Updates(Fltr, Values)
                End Using
            End Using
        Next
        UpdateLink(MKeys, Result)
        RefreshControlView()
    End Sub

    ''' <summary>
    ''' Deletes every link row whose quantity code is in Result. Errors are ignored, so the main
    ''' table removal in Remove still goes ahead.
    ''' </summary>
    Private Sub SuppressLink(ByRef Result As List(Of String))
        If Not mParent.EstimatedSpecifications.sDataQuantitativeLink Is Nothing Then
            Try
                mParent.EstimatedSpecifications.sDataQuantitativeLink.Remove2(Result.ToArray)
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' One filter and one values object are built for mKeys(0) and then overwritten on each pass.
    ''' This requires a non-empty mKeys, which callers ensure by throwing earlier when their Result
    ''' is empty. Every link row with CodeQuantity equal to an old code is moved to the new code.
    ''' </summary>
    Private Sub UpdateLink(ByRef mKeys As String(), ByRef Result As CopyDefinition)
        If Not mParent.EstimatedSpecifications.sDataQuantitativeLink Is Nothing Then
            With mParent.EstimatedSpecifications
                Dim Row As Library.Row
                Using Fltr As FiltersDefinition = New FiltersDefinition(.sDataQuantitativeLink.Columns)
                    Fltr.Add(FilterCondition.None, "CodeQuantity", FilterOperator.Equal, mKeys(0))
                    Using Values As ValuesDefinition = New ValuesDefinition(.sDataQuantitativeLink.Columns)
                        Values.Add("CodeQuantity", Result(mKeys(0)))
                        Dim Keys2 As KeyDefinition2()
                        For i = 0 To mKeys.Length - 1
                            Keys2 = .sDataQuantitativeLink.Keys2(CStr(mKeys(i)))
                            If Keys2 Is Nothing = False Then
                                Fltr(0).Value = mKeys(i)
                                Values(0).Value = Result(mKeys(i))
                                .sDataQuantitativeLink.Updates(Fltr, Values)
                                For y = 0 To Keys2.Length - 1
                                    ' The undo row keeps the old composite key (specification, old
                                    ' quantity code, location) together with the new quantity
                                    ' code, so undo can find the moved row.
                                    Row = New Library.Row
                                    Row.Add("Code", CStr(Keys2(y).Code))
                                    Row.Add("CodeQuantity", CStr(mKeys(i)))
                                    Row.Add("CodeLocation", CStr(Keys2(y).Code2))
                                    mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.UpdateCode, TableOfSaleEstimates.Name.EstimatedSpecifications, TableOfSaleEstimates.Name.Quantitative, CStr(Keys2(y).Code), CStr(Result(mKeys(i))), CStr(Keys2(y).Code2), Row))
                                Next
                            End If
                        Next
                    End Using
                End Using
            End With
        End If
    End Sub
    ''' <summary>
    ''' Narrows the mapping to source codes that have link rows and copies those rows under the new
    ''' codes in one Add; when no source has link rows, nothing is added.
    ''' </summary>
    Private Sub IncludeLink(ByRef mKeys As String(), ByRef Result As CopyDefinition)
        If Not mParent.EstimatedSpecifications.sDataQuantitativeLink Is Nothing Then
            Using mResult As New CopyDefinition
                For i = 0 To mKeys.Length - 1
                    If mParent.EstimatedSpecifications.sDataQuantitativeLink.Keys(mKeys(i)) Is Nothing = False Then mResult.Add(mKeys(i), Result(mKeys(i)))
                Next
                If mResult.Count > 0 Then mParent.EstimatedSpecifications.sDataQuantitativeLink.Add(mResult)
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Opens frmQuantity in Modify mode. OK returns the text of txtCode, which may be a new code;
    ''' cancel, a missing row or an error (shown as an exclamation box) return the input code
    ''' unchanged.
    ''' </summary>
    Function ShowQuantity(ByVal Code As String) As String
        Try
            Using mItem As QuantityDefinition = Item(Code)
                If Not mItem Is Nothing Then
                    Using Form As New frmQuantity(mParent, Library.frmIProperty.enMode.Modify, mItem.IsFolder)
                        Form.SetValues(mItem, False)
                        If Form.ShowDialog = Windows.Forms.DialogResult.OK Then Code = Form.txtCode.Text
                        Form.Close()
                    End Using
                End If
            End Using
        Catch ex As Exception
            GeneralsMat.SendMessageBox(mParent, MsgBoxStyle.Exclamation, ex)
        End Try
        ShowQuantity = Code
    End Function

    ''' <summary>
    ''' Picks the first free code: the seed is "0" at the top level or CodeParent &amp; delimiter
    ''' &amp; "0" under a parent (CodeParent is ignored while the table is empty). GetNextCode is
    ''' then applied repeatedly while the candidate already exists. Returns the new code on OK, and
    ''' "" on cancel or on error; a Nothing CodeParent lands in the error path.
    ''' </summary>
    Function ShowCreateQuantity(ByVal CodeParent As String) As String
        ShowCreateQuantity = ""
        Try
            Dim MNewCode As String = ""
            If Me.Count = 0 Then
                MNewCode = Generals.GetNextCode("0", CodeDelimitation, CodeFormat, AutoResizeCodeFormat, True)
            Else
                If CodeParent.Length > 0 Then
                    MNewCode = Generals.GetNextCode(CodeParent & CodeDelimitation & "0", CodeDelimitation, CodeFormat, AutoResizeCodeFormat, True)
                Else
                    MNewCode = Generals.GetNextCode("0", CodeDelimitation, CodeFormat, AutoResizeCodeFormat, True)
                End If
            End If
            Dim Keys As String() = Me.Keys
            If Keys Is Nothing = False Then
                Do While Array.IndexOf(Keys, MNewCode) >= 0
                    MNewCode = Generals.GetNextCode(MNewCode, CodeDelimitation, CodeFormat, AutoResizeCodeFormat, True)
                Loop
            End If
            Using mItem As New QuantityDefinition(mParent, MNewCode, Nothing)
                If mItem Is Nothing Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.ObjectNotAllocated)
                Using Form As New frmQuantity(mParent, Library.frmIProperty.enMode.Create, False)
                    Form.SetValues(mItem, False)
                    If Form.ShowDialog = Windows.Forms.DialogResult.OK Then ShowCreateQuantity = mItem.Code
                    Form.Close()
                End Using
            End Using
        Catch ex As Exception
            GeneralsMat.SendMessageBox(mParent, MsgBoxStyle.Critical, ex)
        End Try
    End Function
    
    ''' <summary>
    ''' Returns a clone of the table's layout, or a new style when there is none. A grid without
    ''' columns gets the default values set below.
    ''' </summary>
    Function GetLayout() As ObvaNex.Library.TableViewStyle.ViewStyle Implements IElements(Of QuantityDefinition).GetLayout
        GetLayout = sData.Layout.Clone
        If GetLayout Is Nothing Then GetLayout = New ObvaNex.Library.TableViewStyle.ViewStyle()
        If CType(GetLayout.Data.Grid, TableViewStyle.GridStyle).Columns.Count = 0 Then
            GetLayout.Data.Grid.BreakByLevel0 = False
            GetLayout.Data.Grid.MainData = 8
            GetLayout.Data.Grid.SecondaryData = 0
        End If
    End Function

    ''' <summary>
    ''' A Nothing view is ignored. Otherwise the view is bound to this table, the owner's rounding
    ''' settings and the selections, shows formatted codes without a title, and is registered once
    ''' for refreshes.
    ''' </summary>
    Sub SetToControlView(ByRef CView As Library.ControlToView)
        If CView Is Nothing Then Exit Sub
        CView.Initialize(sData, mParent.Plugin.ArroundPrice, mParent.Plugin.ArroundQuantity, mParent.Plugin.ArroundRate, mSelections)
        CView.ShowCode = ControlToView.eCodeView.Format
        CView.ShowTitle = False
        If mUpdateControlView.IndexOf(CView) < 0 Then mUpdateControlView.Add(CView)
    End Sub
    ''' <summary>
    ''' Interface and COM entry point; CType throws InvalidCastException when the object is not a
    ''' ControlToView.
    ''' </summary>
    Sub SetToControlView(ByRef CView As Object) Implements IElements(Of QuantityDefinition).SetToControlView
        SetToControlView(CType(CView, Library.ControlToView))
    End Sub

    ''' <summary>
    ''' Like SetToControlView, but also passes the printer document. It registers the collector's
    ''' tree view, which is therefore what RefreshControlView refreshes.
    ''' </summary>
    Sub SetToCollectorView(ByRef CView As Library.CollectorView)
        If CView Is Nothing Then Exit Sub
        CView.Initialize(sData, mParent.Plugin.ArroundPrice, mParent.Plugin.ArroundQuantity, mParent.Plugin.ArroundRate, mSelections, mParent.Printer.Document)
        CView.ShowCode = ControlToView.eCodeView.Format
        CView.ShowTitle = False
        If mUpdateControlView.IndexOf(CView.GetTreeView) < 0 Then mUpdateControlView.Add(CView.GetTreeView)
    End Sub
    Sub SetToCollectorView(ByRef CView As Object) Implements IElements(Of QuantityDefinition).SetToCollectorView
        SetToCollectorView(CType(CView, Library.CollectorView))
    End Sub

    ''' <summary>
    ''' Binds a formula box to this table, a code and the quantity rounding. Formula boxes are not
    ''' registered, so changes here do not refresh them.
    ''' </summary>
    Sub SetToFormulaBox(ByRef CFrom As Library.FormulaBox, ByVal Code As String)
        If CFrom Is Nothing Then Exit Sub
        CFrom.Initialize(sData, Code, mParent.Plugin.ArroundQuantity)
    End Sub
    ''' <summary>
    ''' Late-bound variant: Initialize is resolved at run time on whatever object is passed.
    ''' </summary>
    Sub SetToFormulaBox(ByRef CFrom As Object, ByVal Code As String)
        If CFrom Is Nothing Then Exit Sub
        CFrom.Initialize(sData, Code, mParent.Plugin.ArroundQuantity)
    End Sub

    ''' <summary>
    ''' Refreshes each registered view that is not Nothing. Only when no view was refreshed are the
    ''' table and the link table reloaded directly here.
    ''' </summary>
    Protected Friend Sub RefreshControlView()
        Dim Done As Boolean = False
        For Each mControl In mUpdateControlView
            If Not mControl Is Nothing Then
                Done = True
                mControl.Refresh()
            End If
        Next
        If Done = False Then
            If Not sData Is Nothing Then sData.Refresh()
            If Not mParent.EstimatedSpecifications Is Nothing Then
                If Not mParent.EstimatedSpecifications.sDataQuantitativeLink Is Nothing Then mParent.EstimatedSpecifications.sDataQuantitativeLink.Refresh()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns a copy of the list as an array, so changing the array does not change the
    ''' registrations.
    ''' </summary>
    Friend Function GetUpdateControlView() As ControlToView() Implements IElements(Of QuantityDefinition).GetUpdateControlView
        GetUpdateControlView = mUpdateControlView.ToArray
    End Function
    ''' <summary>
    ''' Replaces the whole list, then re-binds every view to this table and its selections and
    ''' refreshes it; Nothing or an empty array leaves no views registered.
    ''' </summary>
    Friend Sub SetUpdateControlView(ByRef Controls As ControlToView()) Implements IElements(Of QuantityDefinition).SetUpdateControlView
        mUpdateControlView.Clear()
        If Not Controls Is Nothing AndAlso Controls.Length > 0 Then mUpdateControlView.AddRange(Controls)
        For Each mControl In mUpdateControlView
            mControl.Initialize(sData, mParent.Plugin.ArroundPrice, mParent.Plugin.ArroundQuantity, mParent.Plugin.ArroundRate, mSelections)
            mControl.Refresh()
        Next
    End Sub

    ''' <summary>
    ''' Copies the table's columns under the same table name, then appends each required column that
    ''' is missing, with its type and length (-1 for the formula columns). Columns already present
    ''' keep their own definitions. For example, a table holding only Code and Quantity gains Type,
    ''' Hidden, HiddenCode, Reference, Unit, Calculate, Formula and Formula2, in that order.
    ''' </summary>
    Function GetColumns() As Library.Columns Implements IElements(Of QuantityDefinition).GetColumns
        Dim Col As Library.Column
        GetColumns = New Library.Columns(sData.Columns.NameOfTable)
        For i = 0 To sData.Columns.Count - 1
            GetColumns.Add(sData.Columns(i))
        Next
        If GetColumns.IndexOf("Type") < 0 Then
            Col = New Library.Column
            Col.Name = "Type"
            Col.Type = Library.ColumnTypeDefinition.Integer
            GetColumns.Add(Col)
        End If
        If GetColumns.IndexOf("Hidden") < 0 Then
            Col = New Library.Column
            Col.Name = "Hidden"
            Col.Type = Library.ColumnTypeDefinition.Boolean
            GetColumns.Add(Col)
        End If

        If GetColumns.IndexOf("HiddenCode") < 0 Then
            Col = New Library.Column
            Col.Name = "HiddenCode"
            Col.Type = Library.ColumnTypeDefinition.Boolean
            GetColumns.Add(Col)
        End If

        If GetColumns.IndexOf("Reference") < 0 Then
            Col = New Library.Column
            Col.Name = "Reference"
            Col.MaxLength = 255
            Col.Type = Library.ColumnTypeDefinition.String
            GetColumns.Add(Col)
        End If

        If GetColumns.IndexOf("Unit") < 0 Then
            Col = New Library.Column
            Col.Name = "Unit"
            Col.MaxLength = 4
            Col.Type = Library.ColumnTypeDefinition.String
            GetColumns.Add(Col)
        End If

        If GetColumns.IndexOf("Calculate") < 0 Then
            Col = New Library.Column
            Col.Name = "Calculate"
            Col.Type = Library.ColumnTypeDefinition.Boolean
            GetColumns.Add(Col)
        End If

        If GetColumns.IndexOf("Formula") < 0 Then
            Col = New Library.Column
            Col.Name = "Formula"
            Col.MaxLength = -1
            Col.Type = Library.ColumnTypeDefinition.String
            GetColumns.Add(Col)
        End If

        If GetColumns.IndexOf("Formula2") < 0 Then
            Col = New Library.Column
            Col.Name = "Formula2"
            Col.MaxLength = -1
            Col.Type = Library.ColumnTypeDefinition.String
            GetColumns.Add(Col)
        End If

        If GetColumns.IndexOf("Quantity") < 0 Then
            Col = New Library.Column
            Col.Name = "Quantity"
            Col.Type = Library.ColumnTypeDefinition.Double
            GetColumns.Add(Col)
        End If
    End Function

    ''' <summary>
    ''' The three code helpers below forward to Generals with this table's delimiter.
    ''' GetFormatedCode passes the table itself, so that its format settings apply.
    ''' </summary>
    Function GetEndCode(ByVal Code As String) As String Implements IElements(Of QuantityDefinition).GetEndCode
        GetEndCode = ObvaNex.Library.Generals.GetEndCode(Code, sData.CodeDelimitation)
    End Function

    Function GetFormatedCode(ByVal Code As String) As String Implements IElements(Of QuantityDefinition).GetFormatedCode
        GetFormatedCode = ObvaNex.Library.Generals.MakeFormatCode(Code, sData)
    End Function

    Function GetParentCode(ByVal Code As String) As String Implements IElements(Of QuantityDefinition).GetParentCode
        GetParentCode = ObvaNex.Library.Generals.GetParentCode(Code, sData.CodeDelimitation)
    End Function
End Class
