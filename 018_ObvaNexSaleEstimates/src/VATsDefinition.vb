''' <summary>
''' Keeps the VAT codes of a sale estimate in a keyed table whose row keys are numeric code strings
''' and whose rows carry a "Rate" column. The table is checked or seeded from the parent's materials
''' VAT list by CheckTable, which can run on its own thread. Adding or removing a code keeps the
''' parent's batch table and specification lines in step, and only the Materials overload of Add
''' records undo steps. After each change the registered views are refreshed. The constructor needs
''' a parent and a table, and Dispose stops both worker threads and releases the table, the
''' selections and the parent.
''' </summary>
<ComClass()>
Public Class VATsDefinition
    Implements ObvaNex.Library.IElements(Of VATDefinition)


    ''' <summary>
    ''' Both arguments are required and a missing one raises a translated exception that names it.
    ''' The selections object is built over the same table, so selected codes refer to rows in
    ''' sData.
    ''' </summary>
    Public Sub New(ByRef Parent As SaleEstimates_Class, ByRef Data As ObvaNex.Library.ITable1)

        If Parent Is Nothing Then
            Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.M52308_Nothing, "Parent")
        End If
        If Data Is Nothing Then
            Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.M52308_Nothing, "Data")
        End If

        mParent = Parent

        sData = Data
        Me.mSelections = New Library.SelectionsDefinition(sData)

    End Sub

    ''' <summary>
    ''' The refresh thread is aborted whenever it is alive, but the check thread only when its
    ''' ThreadState is exactly Running; in any other state its reference is simply dropped. Once
    ''' sData and mParent are set to Nothing, any later member that reads them throws a
    ''' NullReferenceException.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose

        If Not Me.tResfreshAsynch Is Nothing Then
            If Me.tResfreshAsynch.IsAlive Then
                Me.tResfreshAsynch.Abort()
            End If
            Me.tResfreshAsynch = Nothing
        End If

        If Not Me.thCheck Is Nothing Then
            If Me.thCheck.ThreadState = System.Threading.ThreadState.Running Then
                Me.thCheck.Abort()
            End If
            Me.thCheck = Nothing
        End If
        ' The check thread is being discarded here, so the flag is cleared directly.
        Me.mInCheckingTable = False

        If Not Me.mUpdateControlView Is Nothing Then
            Me.mUpdateControlView.Clear()
            Me.mUpdateControlView = Nothing
        End If

        If Not Me.mSelections Is Nothing Then
            Me.mSelections.Dispose()
            Me.mSelections = Nothing
        End If

        Me.sData = Nothing
        Me.mParent = Nothing

        GC.SuppressFinalize(Me)
    End Sub

#Region "Check_Table"

    ''' <summary>
    ''' Worker thread started by CheckTableBegin, and a flag that reads True while a check is
    ''' pending or running.
    ''' </summary>
    Private thCheck As System.Threading.Thread = Nothing
    Private mInCheckingTable As Boolean = False

    Public ReadOnly Property InCheckingTable() As Boolean
        Get
            Return Me.mInCheckingTable
        End Get
    End Property

    ''' <summary>
    ''' Any earlier check is ended first. The flag is set before the thread starts, so
    ''' InCheckingTable already reads True when this method returns.
    ''' </summary>
    Public Sub CheckTableBegin()
        If Not Me.thCheck Is Nothing Then
            Me.CheckTableEnd()
        End If

        Me.mInCheckingTable = True

        Me.thCheck = New System.Threading.Thread(AddressOf Me.CheckTable)
        Me.thCheck.Start()
    End Sub
    ''' <summary>
    ''' Like Dispose, this aborts the thread only when its state is Running, and it always clears
    ''' the flag.
    ''' </summary>
    Public Sub CheckTableEnd()
        If Not Me.thCheck Is Nothing Then
            If Me.thCheck.ThreadState = System.Threading.ThreadState.Running Then
                Me.thCheck.Abort()
            End If
            Me.thCheck = Nothing
        End If
        Me.mInCheckingTable = False
    End Sub
    ''' <summary>
    ''' On an empty table it seeds rows and on a filled table it validates keys. Errors are shown in
    ''' a message box and are not rethrown, so the thread ends normally and the flag is reset at the
    ''' end.
    ''' </summary>
    Public Sub CheckTable()

        If Not Me.sData Is Nothing Then

            Me.mInCheckingTable = True

            Try

                If Me.sData.Count = 0 Then

                    ' If the materials VAT list exists but has no keys, the loop adds nothing and
                    ' the table stays empty.
                    If Not Me.mParent.Materials Is Nothing AndAlso Not Me.mParent.Materials.VATs Is Nothing Then
                        Dim Keys As String() = Me.mParent.Materials.VATs.Keys
                        For Cnt As Integer = 0 To Keys.Length - 1

                            ' The row is cloned before the materials item is disposed, so the
                            ' estimate gets its own copy of the row.
                            Using Item As ObvaNex.Materials.VATDefinition = Me.mParent.Materials.VATs.Item(Keys(Cnt))
                                Me.sData.Add(Item.Code, Item.GetRow.Clone)
                            End Using

                        Next
                    Else
                        ' Without a materials VAT list, the estimate gets a single code "0" with a
                        ' rate of 0.
                        Dim NewItem As New ObvaNex.Library.Row
                        NewItem.Add3("Rate", 0R)

                        Me.sData.Add("0", NewItem)
                    End If

                Else
                    Dim Keys() As String = Me.sData.Keys
                    For Cnt As Integer = 0 To Keys.Length - 1

                        ' Keys must be numeric because Item(String) and Remove convert them with
                        ' CInt. For example "5" passes, but "A5" raises M52353 for that key and
                        ' ends the check.
                        If Not IsNumeric(Keys(Cnt)) Then

                            Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.M52353_ErrorInCodeFormat_VAT, Keys(Cnt))

                        End If

                    Next

                End If

            Catch ex As Exception
                ObvaNex.SaleEstimates.GeneralsMat.SendMessageBox(Me.mParent, MsgBoxStyle.Critical, ex)
            End Try

        End If

        Me.mInCheckingTable = False
    End Sub

#End Region

#Region "Implements_IElements"

#Region "Read_Only_Properties"

    ''' <summary>
    ''' This property and the ones down to Count read straight through to the underlying table.
    ''' </summary>
    Public ReadOnly Property AutoResizeCodeFormat() As Boolean Implements ObvaNex.Library.IElements(Of VATDefinition).AutoResizeCodeFormat
        Get
            Return Me.sData.AutoResizeCodeFormat
        End Get
    End Property

    Public ReadOnly Property CodeDelimitation() As String Implements ObvaNex.Library.IElements(Of VATDefinition).CodeDelimitation
        Get
            Return Me.sData.CodeDelimitation()
        End Get
    End Property

    Public ReadOnly Property CodeFormat() As String Implements ObvaNex.Library.IElements(Of VATDefinition).CodeFormat
        Get
            Return Me.sData.CodeFormat
        End Get
    End Property

    Public ReadOnly Property Count() As Integer Implements ObvaNex.Library.IElements(Of VATDefinition).Count
        Get
            Return Me.sData.Count
        End Get
    End Property

    ''' <summary>
    ''' Builds a Code object from the current key list and the table's delimiter, format and
    ''' auto-resize settings.
    ''' </summary>
    Public Function GetCodeProperty(ByVal Code As String) As ObvaNex.Library.Code Implements ObvaNex.Library.IElements(Of VATDefinition).GetCodeProperty
        Return New ObvaNex.Library.Code(Me.Keys, Code, Me.CodeDelimitation, Me.CodeFormat, Me.AutoResizeCodeFormat)
    End Function

    Public Function GetKeys(ByVal Filters As ObvaNex.Library.FiltersDefinition) As String() Implements ObvaNex.Library.IElements(Of VATDefinition).GetKeys
        Return Me.sData.GetKeys(Filters)
    End Function

    ''' <summary>
    ''' Keys are compared as exact strings, so "05" does not match the key "5". No keys at all gives
    ''' -1.
    ''' </summary>
    Public Function IndexOf(ByVal Code As String) As Integer Implements ObvaNex.Library.IElements(Of VATDefinition).IndexOf
        Dim GetKeys As String() = sData.Keys
        If GetKeys Is Nothing OrElse GetKeys.Length = 0 Then Return -1
        Return Array.IndexOf(GetKeys, Code)
    End Function

    ''' <summary>
    ''' Each read creates a new VATDefinition over the row found for the integer code, and returns
    ''' Nothing when the table returns no row.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Code As Integer) As VATDefinition
        Get
            Dim Row As ObvaNex.Library.Row = Me.sData(Code)
            If Row Is Nothing Then Return Nothing
            Return New VATDefinition(Me, Row)
        End Get
    End Property
    ''' <summary>
    ''' Nothing or an empty string is looked up as code -1. Other strings go through CInt, so "abc"
    ''' throws an InvalidCastException and "2.5" becomes 2 by banker's rounding.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Code As String) As VATDefinition Implements ObvaNex.Library.IElements(Of VATDefinition).Item
        Get
            If Code Is Nothing OrElse Code.Length = 0 Then Return Me.Item(CInt(-1))
            Return Me.Item(CInt(Code))
        End Get
    End Property

    ''' <summary>
    ''' The cell must hold a value, because ToString is called on it directly.
    ''' </summary>
    Public Function GetStringValue(ByVal Code As String, ByVal NameOfColumn As String) As String Implements ObvaNex.Library.IElements(Of VATDefinition).GetStringValue
        Return Me.sData(Code, NameOfColumn).ToString()
    End Function
    ''' <summary>
    ''' The conversion is left to the library's GetDouble and GetInteger helpers rather than CDbl or
    ''' CInt.
    ''' </summary>
    Public Function GetDoubleValue(ByVal Code As String, ByVal NameOfColumn As String) As Double Implements ObvaNex.Library.IElements(Of VATDefinition).GetDoubleValue
        Return ObvaNex.Library.Generals.GetDouble(Me.sData(Code, NameOfColumn))
    End Function
    Public Function GetIntegerValue(ByVal Code As String, ByVal NameOfColumn As String) As Integer Implements ObvaNex.Library.IElements(Of VATDefinition).GetIntegerValue
        Return ObvaNex.Library.Generals.GetInteger(Me.sData(Code, NameOfColumn))
    End Function


    Public ReadOnly Property Keys() As String() Implements ObvaNex.Library.IElements(Of VATDefinition).Keys
        Get
            Return Me.sData.Keys
        End Get
    End Property


    ''' <summary>
    ''' The owning estimate supplies the materials VAT list, the batch table, the specifications,
    ''' undo, the plugin rounding settings and the printer document.
    ''' </summary>
    Private mParent As SaleEstimates_Class
    ''' <summary>
    ''' The interface version returns the parent as Object, and the public Parent property returns
    ''' the typed value.
    ''' </summary>
    Private ReadOnly Property _Parent() As Object Implements ObvaNex.Library.IElements(Of VATDefinition).Parent
        Get
            Return Me.mParent
        End Get
    End Property
    Public ReadOnly Property Parent() As SaleEstimates_Class
        Get
            Return Me.mParent
        End Get
    End Property

    Public ReadOnly Property [ReadOnly]() As Boolean Implements ObvaNex.Library.IElements(Of VATDefinition).ReadOnly
        Get
            Return Me.sData.ReadOnly
        End Get
    End Property

    ''' <summary>
    ''' Created in the constructor over sData, and Remove drops a deleted code from it.
    ''' </summary>
    Private mSelections As Library.SelectionsDefinition
    Public ReadOnly Property Selections() As Library.SelectionsDefinition Implements IElementsSelections(Of VATDefinition).Selections
        Get
            Return Me.mSelections
        End Get
    End Property
    ''' <summary>
    ''' Returns the same selections as Object for COM callers.
    ''' </summary>
    Public Function GetSelectionsCOM() As Object Implements ObvaNex.Library.IElements(Of VATDefinition).GetSelectionsCOM
        Return Me.mSelections
    End Function

    ''' <summary>
    ''' Reloads the table and then the views. Any exception is swallowed, so a RefreshAsynch thread
    ''' that runs this method ends quietly.
    ''' </summary>
    Public Sub Refresh() Implements ObvaNex.Library.IElements(Of VATDefinition).Refresh
        Try
            Me.sData.Refresh()
            Me.RefreshControlView()
        Catch ex As Exception

        End Try
    End Sub

    Private tResfreshAsynch As System.Threading.Thread
    ''' <summary>
    ''' Only one background refresh is tracked, so a refresh that is still alive is aborted before a
    ''' new thread runs Refresh.
    ''' </summary>
    Public Sub RefreshAsynch() Implements ObvaNex.Library.IElements(Of VATDefinition).RefreshAsynch
        If Not Me.tResfreshAsynch Is Nothing Then
            If Me.tResfreshAsynch.IsAlive Then
                Me.tResfreshAsynch.Abort()
            End If
            Me.tResfreshAsynch = Nothing
        End If

        Me.tResfreshAsynch = New System.Threading.Thread(AddressOf Me.Refresh)
        Me.tResfreshAsynch.Start()
    End Sub
    ''' <summary>
    ''' True when no refresh thread exists or the last one has finished.
    ''' </summary>
    Public ReadOnly Property IsSynch() As Boolean Implements ObvaNex.Library.IElements(Of VATDefinition).IsSynch
        Get
            If Me.tResfreshAsynch Is Nothing OrElse Not Me.tResfreshAsynch.IsAlive Then Return True
            Return False
        End Get
    End Property
    ''' <summary>
    ''' Blocks until the current background refresh ends, and returns at once if none is running.
    ''' </summary>
    Public Sub WaitSynch() Implements ObvaNex.Library.IElements(Of VATDefinition).WaitSynch
        If Not Me.tResfreshAsynch Is Nothing AndAlso Me.tResfreshAsynch.IsAlive Then
            Me.tResfreshAsynch.Join()
        End If
    End Sub

#End Region

    ''' <summary>
    ''' The table holds the VAT rows keyed by code string and is also read by other classes in the
    ''' assembly.
    ''' </summary>
    Friend sData As ObvaNex.Library.ITable1

    ''' <summary>
    ''' Any failure while reading or converting the "Rate" cell yields 0.0. For example, a code with
    ''' no row returns 0 instead of raising an error.
    ''' </summary>
    Public Function GetRate(ByVal Code As Integer) As Double
        Dim R As Double

        Try
            R = CDbl(Me.sData(Code, "Rate"))
        Catch ex As Exception
            R = 0.0
        End Try

        Return R
    End Function

    ''' <summary>
    ''' Builds a VATDefinition for CInt(Code), passing Nothing as its third argument, and goes
    ''' through the checked Add overload. A non-numeric code throws in CInt.
    ''' </summary>
    Public Sub Add(ByVal Code As String) Implements ObvaNex.Library.IElements(Of VATDefinition).Add
        Me.Add(New VATDefinition(Me.mParent, CInt(Code), Nothing))
    End Sub
    ''' <summary>
    ''' Checks that the table is writable, the item is present and the code is new, with codes
    ''' compared as CStr strings. The item's row is stored as given, without cloning, and no undo
    ''' entry is recorded.
    ''' </summary>
    Public Sub Add(ByRef NewItem As VATDefinition) Implements IElements(Of VATDefinition).Add
        If Me.sData.ReadOnly Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.M52346_ReadOnly)

        If NewItem Is Nothing Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.M52308_Nothing, "NewItem")

        Dim Keys As String() = Me.sData.Keys
        If Not Keys Is Nothing AndAlso Array.IndexOf(Keys, CStr(NewItem.Code)) >= 0 Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.M52303_Exist, NewItem.Code)

        Me.sData.Add(NewItem.Code, NewItem.GetRow)

        ' Only top-level specification keys get a batch cell for the new VAT code. For example,
        ' with a delimiter of "." the key "1" gets a cell but "1.2" does not, and cells that
        ' already exist are kept.
        If Not Me.mParent.Generalities.sDataBatch Is Nothing Then
            Dim KeysBatch As String() = Me.mParent.EstimatedSpecifications.Keys
            For Cnt As Integer = 0 To KeysBatch.Length - 1
                If Not KeysBatch(Cnt).Contains(Me.mParent.EstimatedSpecifications.CodeDelimitation) _
                    AndAlso Me.mParent.Generalities.sDataBatch(KeysBatch(Cnt), NewItem.Code) Is Nothing Then
                    Me.mParent.Generalities.sDataBatch.Add(KeysBatch(Cnt), NewItem.Code, Nothing)
                End If
            Next
        End If

        Me.RefreshControlView()
    End Sub
    ''' <summary>
    ''' Unlike the VATDefinition overload, this clones the materials row and records undo entries
    ''' for the new row and for each batch cell, so an undo can revert both.
    ''' </summary>
    Public Sub Add(ByRef NewItem As ObvaNex.Materials.VATDefinition)
        If Me.sData.ReadOnly Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.M52346_ReadOnly)

        If NewItem Is Nothing Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.M52308_Nothing, "NewItem")

        Dim Keys As String() = Me.sData.Keys
        If Not Keys Is Nothing AndAlso Array.IndexOf(Keys, CStr(NewItem.Code)) >= 0 Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.M52303_Exist, NewItem.Code)

        Me.sData.Add(NewItem.Code, NewItem.GetRow.Clone)

        ' The undo entry stores the row as it now sits in sData, which is the clone.
        Me.mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.TypeAdd, TableOfSaleEstimates.Name.TVA, NewItem.Code, Me.sData(NewItem.Code)))

        If Not Me.mParent.Generalities.sDataBatch Is Nothing Then
            Dim KeysBatch As String() = Me.mParent.EstimatedSpecifications.Keys
            For Cnt As Integer = 0 To KeysBatch.Length - 1
                If Not KeysBatch(Cnt).Contains(Me.mParent.EstimatedSpecifications.CodeDelimitation) _
                    AndAlso Me.mParent.Generalities.sDataBatch(KeysBatch(Cnt), NewItem.Code) Is Nothing Then

                    Me.mParent.Generalities.sDataBatch.Add(KeysBatch(Cnt), NewItem.Code, Nothing)
                    ' Each batch cell created here gets its own undo entry, marked TypeNoApply.
                    Me.mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.TypeAdd, TableOfSaleEstimates.Name.SpecificationsEstimate, UndoRow.TypeViewSub.TypeNoApply, KeysBatch(Cnt), NewItem.Code, "", Me.mParent.Generalities.sDataBatch(KeysBatch(Cnt), NewItem.Code)))
                End If
            Next
        End If

        Me.RefreshControlView()
    End Sub

    ''' <summary>
    ''' Uses code 0 as the replacement. Since the replacement must exist and differ from Code,
    ''' removing code 0 through this overload always raises M52347.
    ''' </summary>
    Public Sub Remove(ByVal Code As String) Implements ObvaNex.Library.IElements(Of VATDefinition).Remove
        Me.Remove(CInt(Code), 0)
    End Sub
    ''' <summary>
    ''' Codes are removed in order, so an exception partway through leaves the earlier codes already
    ''' removed.
    ''' </summary>
    Public Sub Remove(ByRef Code() As String)
        For Cnt As Integer = 0 To Code.Length - 1
            Me.Remove(CInt(Code(Cnt)), 0)
        Next
    End Sub
    Public Sub Remove(ByRef ThisItem As VATDefinition) Implements IElements(Of VATDefinition).Remove
        If ThisItem Is Nothing Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.M52308_Nothing, "ThisItem")
        Me.Remove(ThisItem.Code, 0)
    End Sub
    ''' <summary>
    ''' The table must be writable, hold more than one key and contain Code, because the last VAT
    ''' cannot be removed. UpdateToOlderVAT must be another existing code. Specification lines are
    ''' moved to it before the row, its batch column and its selection are removed.
    ''' </summary>
    Public Sub Remove(ByVal Code As Integer, ByVal UpdateToOlderVAT As Integer)
        If Me.sData.ReadOnly Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.M52346_ReadOnly)

        Dim Keys As String() = Me.sData.Keys
        If Keys Is Nothing OrElse Keys.Length = 0 Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.M52350_Empty)
        If Keys.Length - 1 = 0 Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.M52352_LastElement_VAT)
        If Array.IndexOf(Keys, CStr(Code)) < 0 Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.M52347_NotFound, Code)
        If UpdateToOlderVAT = Code OrElse Array.IndexOf(Keys, CStr(UpdateToOlderVAT)) < 0 Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.M52347_NotFound, UpdateToOlderVAT)

        For Cnt As Integer = Array.IndexOf(Keys, CStr(Code)) To Keys.Length - 1 - 1
            Keys(Cnt) = Keys(Cnt + 1)
        Next
        ReDim Preserve Keys(Keys.Length - 1 - 1)

        ' Moving specification lines first means none still point to the removed code. For
        ' example, removing 5 with a replacement of 0 sets every Price_CodeVAT of 5 to 0, and any
        ' failure in that update is ignored.
        If Not Me.mParent.EstimatedSpecifications Is Nothing Then
            Using Filters As New ObvaNex.Library.FiltersDefinition(Me.mParent.EstimatedSpecifications.sData.Columns)

                Filters.Add(ObvaNex.Library.FilterCondition.And, "Price_CodeVAT", ObvaNex.Library.FilterOperator.Equal, Code)

                Using Values As New ObvaNex.Library.ValuesDefinition(Me.mParent.EstimatedSpecifications.sData.Columns)

                    Values.Add("Price_CodeVAT", UpdateToOlderVAT)

                    Try
                        Me.mParent.EstimatedSpecifications.Updates(Filters, Values)
                    Catch ex As Exception

                    End Try

                End Using

            End Using
        End If

        ' The row is removed through a one-element key array.
        Me.sData.Remove(New String() {CStr(Code)})

        Try
            ' Failures are ignored here, including the NullReferenceException raised when the
            ' parent has no batch table.
            Me.mParent.Generalities.sDataBatch.Remove2(New String() {CStr(Code)})
        Catch ex2 As Exception

        End Try

        Me.mSelections.Remove(CStr(Code))

        Me.RefreshControlView()

    End Sub

    ''' <summary>
    ''' This and the next two updates check that the table is writable, write to it and trigger no
    ''' view refresh.
    ''' </summary>
    Friend Sub Update(ByVal Code As String, ByVal NameOfColumn As String, ByVal Value As Object)

        If Me.sData.ReadOnly Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.M52346_ReadOnly)

        Me.sData.Update(Code, NameOfColumn, Value)

    End Sub
    Friend Sub Update(ByVal Code As String, ByRef Value As ObvaNex.Library.ValuesDefinition)

        If Me.sData.ReadOnly Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.M52346_ReadOnly)

        Me.sData.Update(Code, Value)
    End Sub

    Friend Sub Updates(ByRef Filtre As ObvaNex.Library.FiltersDefinition, ByVal Values As ObvaNex.Library.ValuesDefinition)

        If Me.sData.ReadOnly Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.M52346_ReadOnly)

        Me.sData.Updates(Filtre, Values)

    End Sub

    ''' <summary>
    ''' This and the next two interface members throw a plain Exception on every call, so VAT codes
    ''' cannot be renamed, duplicated or shifted through IElements.
    ''' </summary>
    Private Sub _ChangeCode(ByVal Code As String, ByVal ToCode As String) Implements ObvaNex.Library.IElements(Of VATDefinition).ChangeCode
        Throw New Exception
    End Sub

    Private Sub _DuplicateCode(ByVal Code As String, ByVal ToCode As String) Implements ObvaNex.Library.IElements(Of VATDefinition).DuplicateCode
        Throw New Exception
    End Sub
    Private Sub _ShiftCode(ByVal Code As String) Implements ObvaNex.Library.IElements(Of VATDefinition).ShiftCode
        Throw New Exception
    End Sub

    ''' <summary>
    ''' Works on a clone, so the stored layout is left unchanged. If the clone has no grid columns,
    ''' it is given no level-0 breaks, Quantity_Rounding as the main data and no secondary data.
    ''' </summary>
    Public Function GetLayout() As Library.TableViewStyle.ViewStyle Implements Library.IElements(Of VATDefinition).GetLayout

        Dim Style As Library.TableViewStyle.ViewStyle = Me.sData.Layout.Clone

        If Style Is Nothing Then Style = New ObvaNex.Library.TableViewStyle.ViewStyle

        If Style.Data.Grid.Columns.Count = 0 Then
            Style.Data.Grid.BreakByLevel0 = False

            Style.Data.Grid.MainData = ObvaNex.Library.TableViewStyle_Tag.TagData.Quantity_Rounding
            Style.Data.Grid.SecondaryData = ObvaNex.Library.TableViewStyle_Tag.TagData.None
        End If

        Return Style
    End Function
    ''' <summary>
    ''' Binds the view to the table with the plugin's price, quantity and rate rounding and the
    ''' shared selections, hiding the code and title. The view is registered once so that
    ''' RefreshControlView updates it.
    ''' </summary>
    Public Sub SetToControlView(ByRef CView As ObvaNex.Library.ControlToView)
        If CView Is Nothing Then Exit Sub

        CView.Initialize(Me.sData, Me.mParent.Plugin.ArroundPrice, Me.mParent.Plugin.ArroundQuantity, Me.mParent.Plugin.ArroundRate, Me.mSelections)

        CView.ShowCode = False

        CView.ShowTitle = False

        If Me.mUpdateControlView.IndexOf(CView) < 0 Then
            Me.mUpdateControlView.Add(CView)
        End If
    End Sub
    ''' <summary>
    ''' The COM entry casts with CType, so an argument of any other type throws an
    ''' InvalidCastException.
    ''' </summary>
    Public Sub SetToControlView(ByRef CView As Object) Implements ObvaNex.Library.IElements(Of VATDefinition).SetToControlView
        Me.SetToControlView(CType(CView, ObvaNex.Library.ControlToView))
    End Sub
    ''' <summary>
    ''' Also passes the printer document. The collector's tree view, rather than the collector
    ''' itself, is what gets registered for refreshes.
    ''' </summary>
    Public Sub SetToCollectorView(ByRef CView As ObvaNex.Library.CollectorView)
        If CView Is Nothing Then Exit Sub

        CView.Initialize(Me.sData, Me.mParent.Plugin.ArroundPrice, Me.mParent.Plugin.ArroundQuantity, Me.mParent.Plugin.ArroundRate, Me.mSelections, Me.mParent.Printer.Document)

        CView.ShowCode = False

        CView.ShowTitle = False

        If Me.mUpdateControlView.IndexOf(CView.GetTreeView) < 0 Then
            Me.mUpdateControlView.Add(CView.GetTreeView)
        End If
    End Sub
    Public Sub SetToCollectorView(ByRef CView As Object) Implements ObvaNex.Library.IElements(Of VATDefinition).SetToCollectorView
        Me.SetToCollectorView(CType(CView, ObvaNex.Library.CollectorView))
    End Sub

    ''' <summary> For update control value </summary>
    Private mUpdateControlView As New Generic.List(Of ObvaNex.Library.ControlToView)
    ''' <summary>
    ''' Refreshes every non-null registered view. If none is registered, the table is refreshed
    ''' directly so the data still reloads.
    ''' </summary>
    Friend Sub RefreshControlView()
        Dim One As Boolean = False
        For Each CView As ObvaNex.Library.ControlToView In Me.mUpdateControlView
            If Not CView Is Nothing Then
                One = True
                CView.Refresh()
            End If
        Next

        If Not One AndAlso Not Me.sData Is Nothing Then
            Me.sData.Refresh()
        End If
    End Sub
    ''' <summary>
    ''' Returns a snapshot array, so changes to it do not affect the registered list.
    ''' </summary>
    Friend Function GetUpdateControlView() As ObvaNex.Library.ControlToView() Implements ObvaNex.Library.IElements(Of VATDefinition).GetUpdateControlView
        Return Me.mUpdateControlView.ToArray
    End Function

    ''' <summary>
    ''' Replaces the registered list and then initializes and refreshes each entry. Entries must not
    ''' be Nothing, because each one is initialized.
    ''' </summary>
    Friend Sub SetUpdateControlView(ByRef Controls() As ObvaNex.Library.ControlToView) Implements ObvaNex.Library.IElements(Of VATDefinition).SetUpdateControlView

        Me.mUpdateControlView.Clear()

        If Not Controls Is Nothing AndAlso Controls.Length > 0 Then
            Me.mUpdateControlView.AddRange(Controls)
        End If

        For Each CView As ObvaNex.Library.ControlToView In Me.mUpdateControlView
            CView.Initialize(Me.sData, Me.mParent.Plugin.ArroundPrice, Me.mParent.Plugin.ArroundQuantity, Me.mParent.Plugin.ArroundRate, Me.mSelections)
            CView.Refresh()
        Next
    End Sub

    ''' <summary>
    ''' Copies the table's columns into a new set named after the table. A Float "Rate" column is
    ''' added when it is missing, so callers always see Rate.
    ''' </summary>
    Public Function GetColumns() As ObvaNex.Library.Columns Implements ObvaNex.Library.IElements(Of VATDefinition).GetColumns
        Dim Cols As New ObvaNex.Library.Columns(Me.sData.Columns.NameOfTable)
        For CntCol As Integer = 0 To Me.sData.Columns.Count - 1
            Cols.Add(Me.sData.Columns(CntCol))
        Next

        If Cols.IndexOf("Rate") < 0 Then
            Dim NewColumn As New ObvaNex.Library.Column
            NewColumn.Name = "Rate"
            NewColumn.Type = ObvaNex.Library.ColumnTypeDefinition.Float
            Cols.Add(NewColumn)
        End If

        Return Cols
    End Function
    ''' <summary>
    ''' This and the next two helpers pass the code to the library routines together with this
    ''' table's delimiter or the table itself.
    ''' </summary>
    Private Function _GetEndCode(ByVal Code As String) As String Implements ObvaNex.Library.IElements(Of VATDefinition).GetEndCode
        Return ObvaNex.Library.Generals.GetEndCode(Code, Me.sData.CodeDelimitation)
    End Function

    Private Function _GetFormatedCode(ByVal Code As String) As String Implements ObvaNex.Library.IElements(Of VATDefinition).GetFormatedCode
        Return ObvaNex.Library.Generals.MakeFormatCode(Code, Me.sData)
    End Function

    Private Function _GetParentCode(ByVal Code As String) As String Implements ObvaNex.Library.IElements(Of VATDefinition).GetParentCode
        Return ObvaNex.Library.Generals.GetParentCode(Code, Me.sData.CodeDelimitation)
    End Function

#End Region

End Class
