''' <summary>
''' Dimension rows and their unit rows share one table. A dimension code has no delimiter; a unit
''' code is the dimension code, the delimiter and a unit part.
''' </summary>
<ComClass()> _
Public Class DimensionsDefinition
    Implements Library.IElements(Of DimensionDefinition)

#Region "Construction/Destruction"
    ''' <summary>
    ''' Both Parent and Data are required. The selections are bound to the same table.
    ''' </summary>
    Public Sub New(ByRef Parent As Materials_Class, ByRef Data As Library.ITable1)
        If (IsNothing(Parent)) Then Throw New Library.ExceptionTranslated(Library.Translation.Message.Parameter_is_missing, "Parent")
        If (IsNothing(Data)) Then Throw New Library.ExceptionTranslated(Library.Translation.Message.Parameter_is_missing, "Data")
        mParent = Parent
        sData = Data
        Me.mSelections = New Library.SelectionsDefinition(Me.sData)
    End Sub

    Public Sub Dispose() Implements System.IDisposable.Dispose
        If (Not IsNothing(Me.tResfreshAsynch)) Then
            ' The refresh thread is stopped before sData and mParent are cleared, because it
            ' reads them. Only a thread that is still alive is aborted.
            If (Me.tResfreshAsynch.IsAlive) Then Me.tResfreshAsynch.Abort()
            Me.tResfreshAsynch = Nothing
        End If
        Me.mInCheckingTable = False
        If (Not IsNothing(Me.mUpdateControlView)) Then
            Me.mUpdateControlView.Clear()
            Me.mUpdateControlView = Nothing
        End If

        If (Not IsNothing(Me.mSelections)) Then
            Me.mSelections.Dispose()
            Me.mSelections = Nothing
        End If

        Me.sData = Nothing
        Me.mParent = Nothing
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#Region "CheckTable"
    Private mInCheckingTable As Boolean = False
    Public ReadOnly Property InCheckingTable As Boolean
        Get
            Return mInCheckingTable
        End Get
    End Property
    Public Sub CheckTableEnd()
        Me.mInCheckingTable = False
    End Sub
    Public Sub CheckTable()
        ' PReserved lists the protected units. Each one is enforced below on every pass.
        Using PReserved As New Library.DimensionsProtected
            Dim DimensionKeys As String()
            If (Not IsNothing(sData)) Then

                ' Raised here so that InCheckingTable reports the check in progress.
                Me.mInCheckingTable = True

                Try
                    Dim i As Integer

                    Dim k As Integer

                    Dim oValue As Library.ValuesDefinition
                    Dim Row As Library.Row

                    Dim oFilters As Library.FiltersDefinition
                    Dim KeysUpdateToOlderUnit As String()
                    Dim CodeParentSources As String
                    Dim l As Integer
                    Dim oFiltersUpdateToOlderUnit As Library.FiltersDefinition

                    ' These keys include unit codes as well as dimension codes, so a protected
                    ' code is found whichever kind it is.
                    DimensionKeys = Me.sData.Keys
                    For k = 0 To PReserved.Count - 1
                        If (Not IsNothing(DimensionKeys)) AndAlso (Array.IndexOf(DimensionKeys, PReserved(k).Code) >= 0) Then
                            oValue = New Library.ValuesDefinition(Me.sData.Columns)
                            Try
                                Row = Me.sData.Rows(PReserved(k).Code)
                                Try
                                    ' The protected row carries a different unit. If another row
                                    ' already holds the protected unit, that row's child units are
                                    ' removed before the protected row takes the unit over.
                                    If (Row("Unit") <> PReserved(k).Unit) Then
                                        oFilters = New Library.FiltersDefinition(Me.sData.Columns)
                                        Try
                                            oFilters.Add("Unit", PReserved(k).Unit)
                                            KeysUpdateToOlderUnit = Me.sData.GetKeys(oFilters)
                                            If (Not IsNothing(KeysUpdateToOlderUnit)) AndAlso (KeysUpdateToOlderUnit.Length > 0) Then
                                                Dim AddToRemove As New List(Of String)
                                                CodeParentSources = KeysUpdateToOlderUnit(0) & Me.sData.CodeDelimitation
                                                For l = 0 To DimensionKeys.Length - 1
                                                    ' When the first holder of the unit is the protected
                                                    ' code itself, this loop adds nothing to remove.
                                                    If (PReserved(k).Code = KeysUpdateToOlderUnit(0)) Then Continue For
                                                    If (DimensionKeys(l) = KeysUpdateToOlderUnit(0)) Then Continue For
                                                    If DimensionKeys(l).StartsWith(CodeParentSources) Then AddToRemove.Add(DimensionKeys(l))
                                                Next
                                                If (AddToRemove.Count > 0) Then
                                                    Me.sData.Remove(AddToRemove.ToArray())
                                                    ' Keys are re-read so the steps below do not see the
                                                    ' removed codes.
                                                    DimensionKeys = Me.sData.Keys
                                                End If
                                            End If
                                        Finally
                                            If (Not IsNothing(oFilters)) Then CType(oFilters, System.IDisposable).Dispose()
                                        End Try
                                        oValue.Add("Unit", PReserved(k).Unit)
                                    End If
                                    ' Protected rows always end with Unit and Factor from the
                                    ' protected definition and with Editable False. Only the
                                    ' columns that differ are written.
                                    If (Row("Factor") <> PReserved(k).Factor) Then oValue.Add("Factor", PReserved(k).Factor)
                                    If (Row("Editable") <> False) Then oValue.Add("Editable", False)
                                    If (oValue.Count > 0) Then Me.sData.Update(PReserved(k).Code, oValue)
                                    ' Continue For inside Try/Finally still runs both Finally
                                    ' blocks, so Row and oValue are disposed. It also skips the
                                    ' missing-code path below for this protected entry.
                                    Continue For
                                Finally
                                    If Not IsNothing(Row) Then CType(Row, System.IDisposable).Dispose()
                                End Try
                            Finally
                                If (Not IsNothing(oValue)) Then CType(oValue, System.IDisposable).Dispose()
                            End Try
                        End If
                        oFiltersUpdateToOlderUnit = New Library.FiltersDefinition(Me.sData.Columns)
                        Try
                            oFiltersUpdateToOlderUnit.Add("Unit", PReserved(k).Unit)
                            KeysUpdateToOlderUnit = Me.sData.GetKeys(oFiltersUpdateToOlderUnit)
                            If (Not IsNothing(KeysUpdateToOlderUnit)) AndAlso (KeysUpdateToOlderUnit.Length > 0) Then
                                Dim AddToRemove As New List(Of String)
                                ' Child rows are found by prefix, the old code plus the delimiter.
                                ' They are removed because only the parent row is renamed, so they
                                ' stay keyed under the old code.
                                CodeParentSources = KeysUpdateToOlderUnit(0) & Me.sData.CodeDelimitation
                                For l = 0 To DimensionKeys.Length - 1
                                    If (DimensionKeys(l) = KeysUpdateToOlderUnit(0)) Then
                                        ' The first row already holding the protected unit is
                                        ' renamed to the protected code. Only Code changes, so its
                                        ' Title, Factor and Editable stay as they were.
                                        Me.sData.Update(DimensionKeys(l), "Code", PReserved(k).Code)
                                        Continue For
                                    End If
                                    If DimensionKeys(l).StartsWith(CodeParentSources) Then AddToRemove.Add(DimensionKeys(l))
                                Next
                                If (AddToRemove.Count > 0) Then
                                    Me.sData.Remove(AddToRemove.ToArray())
                                End If
                            Else
                                ' No row holds the protected unit, so a new row is built from the
                                ' protected definition. Editable False makes Remove refuse it
                                ' later.
                                Row = New Library.Row
                                Try
                                    Row.Add("Code", PReserved(k).Code)
                                    Row.Add("Title", PReserved(k).Title)
                                    Row.Add("Unit", PReserved(k).Unit)
                                    Row.Add("Factor", PReserved(k).Factor)
                                    Row.Add("Arround", PReserved(k).Arround)
                                    Row.Add("Hidden", False)
                                    Row.Add("Editable", False)
                                    Me.sData.Add(PReserved(k).Code, Row)
                                Finally
                                    If (Not IsNothing(Row)) Then CType(Row, System.IDisposable).Dispose()
                                End Try
                            End If
                        Finally
                            If (Not IsNothing(oFiltersUpdateToOlderUnit)) Then CType(oFiltersUpdateToOlderUnit, System.IDisposable).Dispose()
                        End Try
                        ' Keys are re-read after every protected entry, so the next entry sees the
                        ' rows renamed, added or removed here.
                        DimensionKeys = Me.sData.Keys
                    Next

                Catch ex As Exception
                    ' Any error ends the whole pass. It is shown in a message box, and the
                    ' remaining protected entries are not processed.
                    GeneralsMat.SendMessageBox(Me.mParent, MsgBoxStyle.Critical, ex)
                End Try
            End If
            ' The flag is reset even when sData is Nothing.
            mInCheckingTable = False
            DimensionKeys = Nothing
        End Using
    End Sub
#End Region

#Region "Private members of table"
    Private mParent As Materials_Class
    Friend sData As Library.ITable1
    ''' <summary>
    ''' Replacement unit for the Remove call in progress, read by SuppressLink.
    ''' </summary>
    Private mUpdateToOlderUnit As String
#End Region

#Region "Keys/Item/Values"
    ''' <summary>
    ''' Dimension keys are the keys without the delimiter; unit keys contain it. Returns Nothing,
    ''' not an empty array, when there are none.
    ''' </summary>
    Public ReadOnly Property KeysDimension() As String()
        Get
            Dim DimensionKeys As String()
            Dim k As ArrayList = New ArrayList()
            DimensionKeys = Me.sData.Keys
            If (Not IsNothing(DimensionKeys)) Then
                For i As Integer = 0 To DimensionKeys.Length - 1
                    If Not DimensionKeys(i).Contains(Me.CodeDelimitation) Then k.Add(DimensionKeys(i))
                Next
            End If
            If (k.Count = 0) Then Return Nothing
            Return DirectCast(k.ToArray(GetType(String)), String())
        End Get
    End Property
    Public ReadOnly Property KeysUnits(ByVal CodeDimension As String) As String()
        Get
            Dim DimensionKeys As String()
            Dim k As ArrayList = New ArrayList()
            Dim aStart As String
            DimensionKeys = Me.sData.Keys
            ' The delimiter is part of the prefix. With '.', dimension "001" matches "001.002" but
            ' not "0010.001".
            aStart = CodeDimension & Me.sData.CodeDelimitation
            For i As Integer = 0 To DimensionKeys.Length - 1
                If (DimensionKeys(i).StartsWith(aStart)) Then k.Add(DimensionKeys(i))
            Next
            If (k.Count = 0) Then Return Nothing
            Return DirectCast(k.ToArray(GetType(String)), String())
        End Get
    End Property

    Public ReadOnly Property AutoResizeCodeFormat As Boolean Implements ObvaNex.Library.IElements(Of DimensionDefinition).AutoResizeCodeFormat
        Get
            Return sData.AutoResizeCodeFormat
        End Get
    End Property
    Public ReadOnly Property CodeDelimitation() As String Implements ObvaNex.Library.IElements(Of DimensionDefinition).CodeDelimitation
        Get
            Return sData.CodeDelimitation
        End Get
    End Property
    Public ReadOnly Property CodeFormat() As String Implements ObvaNex.Library.IElements(Of DimensionDefinition).CodeFormat
        Get
            Return sData.CodeFormat
        End Get
    End Property
    Public ReadOnly Property Count() As Integer Implements ObvaNex.Library.IElements(Of DimensionDefinition).Count
        Get
            Return sData.Count
        End Get
    End Property
    Public Function GetCodeProperty(ByVal Code As String) As Library.Code Implements Library.IElements(Of DimensionDefinition).GetCodeProperty
        Return New Library.Code(Me.Keys, Code, CodeDelimitation, CodeFormat, AutoResizeCodeFormat)
    End Function
    Public Function GetKeys(ByVal Filters As Library.FiltersDefinition) As String() Implements Library.IElements(Of DimensionDefinition).GetKeys
        Return Me.sData.GetKeys(Filters)
    End Function
    Public Function IndexOf(ByVal Code As String) As Integer Implements Library.IElements(Of DimensionDefinition).IndexOf
        Dim keys As String()
        keys = sData.Keys
        If (IsNothing(keys)) OrElse (keys.Length = 0) Then Return -1
        Return Array.IndexOf(keys, Code)
    End Function
    Default Public ReadOnly Property Item(ByVal Code As String) As DimensionDefinition Implements ObvaNex.Library.IElements(Of DimensionDefinition).Item
        Get
            ' Unit codes return Nothing here; use Units for them. Unknown codes also return
            ' Nothing.
            If (Code.Contains(Me.CodeDelimitation)) Then Return Nothing
            Dim Row As Library.Row = sData.Rows(Code)
            If (Row Is Nothing) Then Return Nothing
            Return New DimensionDefinition(Me, Row)
        End Get
    End Property
    Public Function GetStringValue(ByVal Code As String, ByVal NameOfColumn As String) As String Implements Library.IElements(Of DimensionDefinition).GetStringValue
        Return sData.Rows(Code, NameOfColumn).ToString
    End Function
    Public Function GetDoubleValue(ByVal Code As String, ByVal NameOfColumn As String) As Double Implements Library.IElements(Of DimensionDefinition).GetDoubleValue
        Return Library.Generals.GetDouble(sData.Rows(Code, NameOfColumn))
    End Function
    Public Function GetIntegerValue(ByVal Code As String, ByVal NameOfColumn As String) As Integer Implements Library.IElements(Of DimensionDefinition).GetIntegerValue
        Return Library.Generals.GetInteger(sData.Rows(Code, NameOfColumn))
    End Function
    Public ReadOnly Property Keys() As String() Implements ObvaNex.Library.IElements(Of DimensionDefinition).Keys
        Get
            Return Me.sData.Keys
        End Get
    End Property
    Private ReadOnly Property ElementsParent() As Object Implements Library.IElements(Of DimensionDefinition).Parent
        Get
            Return mParent
        End Get
    End Property
    Public ReadOnly Property Parent As Materials_Class
        Get
            Return mParent
        End Get
    End Property
    Public ReadOnly Property [ReadOnly]() As Boolean Implements ObvaNex.Library.IElements(Of DimensionDefinition).[ReadOnly]
        Get
            Return sData.ReadOnly
        End Get
    End Property
#End Region

#Region "Selections"
    Private mSelections As Library.SelectionsDefinition
    Public ReadOnly Property Selections As Library.SelectionsDefinition Implements ObvaNex.Library.IElementsSelections(Of DimensionDefinition).Selections
        Get
            Return Me.mSelections
        End Get
    End Property
    Public Function GetSelectionsCOM() As Object Implements Library.IElements(Of DimensionDefinition).GetSelectionsCOM
        Return Me.mSelections
    End Function
#End Region

#Region "Refresh"
    ''' <summary>
    ''' Errors are dropped. Refresh is also the RefreshAsynch thread body, where an unhandled
    ''' exception would end the process.
    ''' </summary>
    Public Sub Refresh() Implements Library.IElements(Of DimensionDefinition).Refresh
        Try
            Me.sData.Refresh()
            RefreshControlView()
        Catch ex As Exception

        End Try
    End Sub
    Private tResfreshAsynch As Threading.Thread
    Public Sub RefreshAsynch() Implements Library.IElements(Of DimensionDefinition).RefreshAsynch
        If (Not IsNothing(Me.tResfreshAsynch)) Then
            If (Me.tResfreshAsynch.IsAlive) Then Me.tResfreshAsynch.Abort()
            Me.tResfreshAsynch = Nothing
        End If
        ' A running refresh is aborted before a new one starts, so only one refresh thread is
        ' kept.
        Me.tResfreshAsynch = New Threading.Thread(New Threading.ThreadStart(AddressOf Refresh))
        Me.tResfreshAsynch.Start()
    End Sub
    Public ReadOnly Property IsSynch() As Boolean Implements ObvaNex.Library.IElements(Of DimensionDefinition).IsSynch
        Get
            ' True when no refresh thread exists or the thread has ended.
            Return Me.tResfreshAsynch Is Nothing OrElse Not Me.tResfreshAsynch.IsAlive
        End Get
    End Property
    Public Sub WaitSynch() Implements Library.IElements(Of DimensionDefinition).WaitSynch
        ' Join happens only while the thread is alive. Once it has ended this returns at
        ' once.
        If (Not IsNothing(Me.tResfreshAsynch)) AndAlso (Me.tResfreshAsynch.IsAlive) Then Me.tResfreshAsynch.Join()
    End Sub
#End Region

#Region "Add/Remove/Update"

    ''' <summary>
    ''' The interface Add overloads always throw. Units are added through the Add overload below,
    ''' which generates the codes.
    ''' </summary>
    Private Sub AddCode(ByVal Code As String) Implements Library.IElements(Of DimensionDefinition).Add
        Throw New Exception()
    End Sub
    Private Sub Add(ByRef NewItem As DimensionDefinition) Implements Library.IElements(Of DimensionDefinition).Add
        Throw New Exception()
    End Sub


    Friend Function Add(ByRef InDimension As DimensionDefinition, ByVal Title As String, ByVal Unit As String) As UnitDefinition
        If (Me.sData.ReadOnly) Then Throw New Library.ExceptionTranslated(Library.Translation.Message.Access_denied)
        If (InDimension Is Nothing) Then Throw New Library.ExceptionTranslated(Library.Translation.Message.Parameter_is_missing, "InDimension")
        If (Title.Length = 0) Then Throw New Library.ExceptionTranslated(Library.Translation.Message.Title_empty)
        If (Unit.Length = 0) Then Throw New Library.ExceptionTranslated(Library.Translation.Message.Unit_is_empty)

        Dim UnitCode As String
        Dim CodesUnits As String()

        CodesUnits = Me.KeysUnits(InDimension.Code)
        ' Unit numbering starts from the code after the dimension code, the delimiter and "000".
        ' It then steps past any code already used under that dimension.
        UnitCode = Library.Generals.GetNextCode(String.Concat(InDimension.Code, Me.sData.CodeDelimitation, "000"), Me.sData.CodeDelimitation, Me.sData.CodeFormat, False, True)

        If (Not IsNothing(CodesUnits)) AndAlso (CodesUnits.Length > 0) Then
            While (Array.IndexOf(CodesUnits, UnitCode) >= 0)
                UnitCode = Library.Generals.GetNextCode(UnitCode, Me.sData.CodeDelimitation, Me.sData.CodeFormat, False, True)
            End While
        End If

        Dim NewUnit As New UnitDefinition(Me.mParent, UnitCode, Title, Unit, InDimension.Arround)
        Me.sData.Add(UnitCode, NewUnit.GetRow)
        RefreshControlView()

        Return Me.Units(UnitCode)
    End Function

    Public Sub Remove(ByVal Code As String) Implements Library.IElements(Of DimensionDefinition).Remove
        ' Overloads without a replacement unit reassign related rows to the translator's default
        ' unit.
        Me.Remove(Code, GeneralsMat.Translator.GetDefaultUnit)
    End Sub
    Public Sub Remove(ByRef Code As String())
        For i As Integer = 0 To Code.Length - 1
            Me.Remove(Code(i), GeneralsMat.Translator.GetDefaultUnit)
        Next
    End Sub
    Public Sub Remove(ByRef ThisItem As DimensionDefinition) Implements ObvaNex.Library.IElements(Of DimensionDefinition).Remove
        Me.Remove(ThisItem, GeneralsMat.Translator.GetDefaultUnit)
    End Sub

    Public Sub Remove(ByRef Dimension As DimensionDefinition, ByVal UpdateToOlderUnit As String)
        Remove(Dimension.Code, UpdateToOlderUnit)
    End Sub
    Public Sub Remove(ByVal Code As String, ByVal UpdateToOlderUnit As String)
        Dim Keys As String()
        If (Me.sData.ReadOnly) Then Throw New Library.ExceptionTranslated(Library.Translation.Message.Access_denied)
        Dim Row As Library.Row
        Row = Me.sData.Rows(Code)
        ' Only a row whose Editable column holds False is refused. A row with Editable True, or
        ' with no Editable column at all, can be removed. CheckTable sets Editable False on
        ' protected units, so those are the rows this guards.
        If (If(Not Row.ContainsKey("Editable") OrElse Not CBool(Not Row("Editable")), False, True)) Then Throw New Library.ExceptionTranslated(Library.Translation.Message.Remove_element_access_denied)

        ' Kept in a field because SuppressLink, called below, reads the replacement unit from it.
        Me.mUpdateToOlderUnit = UpdateToOlderUnit
        Keys = Me.sData.Keys
        ' An empty table raises Remove_empty_table before any lookup.
        If (IsNothing(Keys)) OrElse (Keys.Length = 0) Then Throw New Library.ExceptionTranslated(Library.Translation.Message.Remove_empty_table)
        Dim ResultCode As New List(Of String)
        GeneralsMat.RemoveCode(Me.sData, Keys, "Code", Code, ResultCode)
        ' RemoveCode fills ResultCode with the codes to delete. An empty list means the code was
        ' not found.
        If (ResultCode.Count = 0) Then Throw New Library.ExceptionTranslated(Library.Translation.Message.Code_not_found, Code)
        ' SuppressLink must run before the rows are removed. It reads each removed row's Unit from
        ' this table, and after sData.Remove those rows are gone.
        Me.SuppressLink(ResultCode)
        sData.Remove(ResultCode.ToArray())
        ' Removed codes are also dropped from the selections, which are bound to this table.
        Me.mSelections.Remove(ResultCode.ToArray())

        RefreshControlView()
    End Sub

    Friend Sub Update(ByVal Code As String, ByVal NameOfColumn As String, ByVal Value As Object)
        If (Me.sData.ReadOnly) Then Throw New Library.ExceptionTranslated(Library.Translation.Message.Access_denied)
        sData.Update(Code, NameOfColumn, Value)
    End Sub


    ''' <summary>
    ''' Codes are generated by this class and cannot be changed, duplicated or shifted through the
    ''' interface.
    ''' </summary>
    Private Sub ChangeCode(ByVal Code As String, ByVal ToCode As String) Implements Library.IElements(Of DimensionDefinition).ChangeCode
        Throw New Library.ExceptionTranslated(Library.Translation.Message.You_cannot_modify_this_code, Code)
    End Sub
    Private Sub DuplicateCode(ByVal Code As String, ByVal ToCode As String) Implements Library.IElements(Of DimensionDefinition).DuplicateCode
        Throw New Library.ExceptionTranslated(Library.Translation.Message.You_cannot_duplicate_this_code, Code)
    End Sub
    Private Sub ShiftCode(ByVal Code As String) Implements Library.IElements(Of DimensionDefinition).ShiftCode
        Throw New Library.ExceptionTranslated(Library.Translation.Message.You_cannot_modify_this_code, Code)
    End Sub
    ''' <summary>
    ''' In the works and articles tables, rows that use a removed unit get the replacement unit. The
    ''' filter holds one Unit equality per removed code, joined with AND. Errors from each table's
    ''' update are swallowed, so the other tables and the removal itself still go ahead.
    ''' </summary>
    Private Sub SuppressLink(ByRef Result As List(Of String))
        Dim oFiltersUpdateToOlderUnit As Library.FiltersDefinition
        Dim i As Integer
        Dim dimension As String
        Dim oValuesUpdateToOlderUnit As Library.ValuesDefinition
        'Remove link relation table Works
        If (Not IsNothing(Me.mParent.Works)) Then
            oFiltersUpdateToOlderUnit = New Library.FiltersDefinition(Me.mParent.Works.sData.Columns)
            Try
                For i = 0 To Result.Count - 1
                    dimension = Me.sData.Rows(Result(i), "Unit")
                    oFiltersUpdateToOlderUnit.Add(Library.FilterCondition.OR, "Unit", Library.FilterOperator.EQUAL, dimension)
                Next
                oValuesUpdateToOlderUnit = New Library.ValuesDefinition(DirectCast(Me.mParent.Works.sData, Library.ITable).Columns)
                Try
                    oValuesUpdateToOlderUnit.Add("Unit", Me.mUpdateToOlderUnit)
                    Try
                        Me.mParent.Works.Updates(oFiltersUpdateToOlderUnit, oValuesUpdateToOlderUnit)
                    Catch
                    End Try
                Finally
                    If Not IsNothing(oValuesUpdateToOlderUnit) Then CType(oValuesUpdateToOlderUnit, System.IDisposable).Dispose()
                End Try
            Finally
                If Not IsNothing(oFiltersUpdateToOlderUnit) Then CType(oFiltersUpdateToOlderUnit, System.IDisposable).Dispose()
            End Try
        End If
        'Remove link relation table MatArticles
        If (Not IsNothing(Me.mParent.Articles)) Then
            oFiltersUpdateToOlderUnit = New Library.FiltersDefinition(Me.mParent.Articles.sData.Columns)
            Try
                For i = 0 To Result.Count - 1
                    dimension = Me.sData.Rows(Result(i), "Unit")
                    oFiltersUpdateToOlderUnit.Add(Library.FilterCondition.OR, "Unit", Library.FilterOperator.EQUAL, dimension)
                Next
                oValuesUpdateToOlderUnit = New Library.ValuesDefinition(DirectCast(Me.mParent.Articles.sData, Library.ITable).Columns)
                Try
                    oValuesUpdateToOlderUnit.Add("Unit", Me.mUpdateToOlderUnit)
                    Try
                        Me.mParent.Articles.Updates(oFiltersUpdateToOlderUnit, oValuesUpdateToOlderUnit)
                    Catch
                    End Try
                Finally
                    If Not IsNothing(oValuesUpdateToOlderUnit) Then CType(oValuesUpdateToOlderUnit, System.IDisposable).Dispose()
                End Try
            Finally
                If Not IsNothing(oFiltersUpdateToOlderUnit) Then CType(oFiltersUpdateToOlderUnit, System.IDisposable).Dispose()
            End Try
        End If

    End Sub
#End Region

#Region "Units"

    Public ReadOnly Property Units(ByVal Code As String) As UnitDefinition
        Get
            Dim Ids As String()
            ' A unit code has exactly one delimiter. With '.' as delimiter, "001.002" resolves
            ' under dimension "001", while "001" or "001.002.003" returns Nothing.
            Ids = Split(Code, Me.sData.CodeDelimitation)
            If (Ids.Length <> 2) Then Return Nothing
            Dim GetCodeDimension As String = Ids(0)
            Dim Row As Library.Row
            Row = Me.sData.Rows(GetCodeDimension)
            If (Row Is Nothing) Then Return Nothing
            Dim GetDimensionItem As DimensionDefinition
            GetDimensionItem = New DimensionDefinition(Me, Row)
            If (GetDimensionItem Is Nothing) Then Return Nothing
            Return GetDimensionItem.Units(Code)
        End Get
    End Property
    ''' <summary>
    ''' Returns the key of the first row, in table order, whose Unit equals the text, or "" rather
    ''' than Nothing when no row matches. Dimension rows carry a Unit too, so the match can be a
    ''' dimension code, which ConvertQuantity1 rejects for lacking the delimiter.
    ''' </summary>
    Public Function GetCodeOfUnit(ByVal Unit As String) As String
        Dim Keys As String()
        Dim oFilters As Library.FiltersDefinition
        oFilters = New Library.FiltersDefinition(sData.Columns)
        Try
            oFilters.Add(Library.FilterCondition.NONE, "Unit", Library.FilterOperator.EQUAL, Unit)
            Keys = sData.GetKeys(oFilters)
            If (Keys Is Nothing) Then Return ""
            Try
                Return Keys(0)
            Catch ex As Exception
                Return ""
            End Try
        Finally
            If Not IsNothing(oFilters) Then CType(oFilters, System.IDisposable).Dispose()
        End Try
    End Function

    Public Function ConvertQuantity1(ByVal CodeUnitSource As String, ByVal CodeUnitDestination As String, ByVal Quantity As Double) As Double
        ' Equal codes or a zero quantity return before any code is checked, so even an empty or
        ' unknown code passes here.
        If (CodeUnitSource = CodeUnitDestination) OrElse (Quantity = 0) Then Return Quantity
        Dim factor As Double
        If (Len(CodeUnitSource) = 0) Then Throw New Library.ExceptionTranslated(Library.Translation.Message.Code_is_empty, CodeUnitSource)
        If Not CodeUnitSource.Contains(Me.sData.CodeDelimitation) Then Throw New Library.ExceptionTranslated(Library.Translation.Message.Unit_not_found, CodeUnitSource)
        factor = Me.Units(CodeUnitSource).Factor
        ' A quantity passes through the base: divide by the source Factor, then multiply by the
        ' destination Factor. With Factor 1000 on the source and 1 on the destination, 2500
        ' becomes 2500 / 1000 * 1 = 2.5. A source Factor of 0 gives Infinity or NaN rather than an
        ' exception, since this is Double arithmetic.
        Quantity = Quantity / factor
        If (Len(CodeUnitDestination) = 0) Then Throw New Library.ExceptionTranslated(Library.Translation.Message.Code_is_empty, CodeUnitDestination)
        If Not CodeUnitDestination.Contains(Me.sData.CodeDelimitation) Then Throw New Library.ExceptionTranslated(Library.Translation.Message.Unit_not_found, CodeUnitDestination)
        factor = Me.Units(CodeUnitDestination).Factor
        Return Quantity * factor
    End Function
    Public Function ConvertQuantity2(ByVal UnitSource As String, ByVal UnitDestination As String, ByVal Quantity As Double) As Double
        ' GetCodeOfUnit returns "" for an unknown unit. Two different unknown units therefore both
        ' become "", and ConvertQuantity1 returns the quantity unchanged. A single unknown unit
        ' raises Code_is_empty.
        If (UnitSource = UnitDestination) OrElse (Quantity = 0) Then Return Quantity
        Dim CodeUnitSource As String = GetCodeOfUnit(UnitSource)
        Dim CodeUnitDestination As String = GetCodeOfUnit(UnitDestination)
        Return ConvertQuantity1(CodeUnitSource, CodeUnitDestination, Quantity)
    End Function

#End Region

#Region "Layout"
    Public Function GetLayout() As Library.TableViewStyle.ViewStyle Implements Library.IElements(Of DimensionDefinition).GetLayout
        Dim layout As Library.TableViewStyle.ViewStyle = sData.Layout.Clone
        If (layout Is Nothing) Then layout = New Library.TableViewStyle.ViewStyle
        ' Defaults apply only to a layout without grid columns, so a saved layout is returned as
        ' stored.
        If (layout.Data.Grid.Columns.Count = 0) Then
            layout.Data.Grid.BreakByLevel0 = False
            layout.Data.Grid.MainData = 5
            layout.Data.Grid.SecondaryData = -1
        End If

        Return layout
    End Function

#End Region

#Region "Event of control view"
    Private mUpdateControlView As New List(Of Library.ControlToView)
    Public Sub SetToControlView(ByRef CView As Library.ControlToView)
        If (CView Is Nothing) Then Return
        ' Each view gets the plugin's rounding settings and the shared selections.
        CView.Initialize(sData, Me.Parent.Plugin.ArroundPrice, Me.Parent.Plugin.ArroundQuantity, Me.Parent.Plugin.ArroundRate, mSelections)
        CView.ShowCode = Library.ControlToView.eCodeView.CodeInShort
        CView.ShowTitle = True
        ' Each view is registered once. RefreshControlView refreshes every registered view.
        If mUpdateControlView.IndexOf(CView) < 0 Then mUpdateControlView.Add(CView)
    End Sub
    Public Sub SetToControlView(ByRef CView As Object) Implements ObvaNex.Library.IElements(Of DimensionDefinition).SetToControlView
        Me.SetToControlView(DirectCast(CView, Library.ControlToView))
    End Sub
    Public Sub SetToCollectorView(ByRef CView As Library.CollectorView)
        If (CView Is Nothing) Then Return
        CView.Initialize(sData, Me.Parent.Plugin.ArroundPrice, Me.Parent.Plugin.ArroundQuantity, Me.Parent.Plugin.ArroundRate, mSelections, Me.Parent.Printer.Document)
        CView.ShowCode = Library.ControlToView.eCodeView.CodeInShort
        CView.ShowTitle = True
        ' The collector is tracked through its tree view.
        If mUpdateControlView.IndexOf(CView.GetTreeView) < 0 Then mUpdateControlView.Add(CView.GetTreeView)
    End Sub
    Public Sub SetToCollectorView(ByRef CView As Object) Implements ObvaNex.Library.IElements(Of DimensionDefinition).SetToCollectorView
        Me.SetToCollectorView(DirectCast(CView, Library.CollectorView))
    End Sub
    Friend Sub RefreshControlView()
        Dim refreshed As Boolean = False
        For Each vw As Library.ControlToView In mUpdateControlView
            If (vw Is Nothing) Then Continue For
            refreshed = True
            vw.Refresh()
        Next
        ' When no view is registered, the table is refreshed directly instead.
        If (Not refreshed) AndAlso (Not IsNothing(sData)) Then
            sData.Refresh()
        End If
    End Sub
    Friend Function GetUpdateControlView() As Library.ControlToView() Implements Library.IElements(Of DimensionDefinition).GetUpdateControlView
        Return mUpdateControlView.ToArray
    End Function
    Friend Sub SetUpdateControlView(ByRef Controls As Library.ControlToView()) Implements ObvaNex.Library.IElements(Of DimensionDefinition).SetUpdateControlView
        ' Replaces the registered views and re-initialises each one against this table.
        mUpdateControlView.Clear()
        If (Not IsNothing(Controls)) AndAlso (Controls.Length > 0) Then mUpdateControlView.AddRange(Controls)
        For Each CView As Library.ControlToView In mUpdateControlView
            CView.Initialize(sData, Me.Parent.Plugin.ArroundPrice, Me.Parent.Plugin.ArroundQuantity, Me.Parent.Plugin.ArroundRate, mSelections)
            CView.Refresh()
        Next
    End Sub
#End Region

#Region "Get columns"
    Public Function GetColumns() As Library.Columns Implements Library.IElements(Of DimensionDefinition).GetColumns
        Dim result As New Library.Columns(Me.sData.Columns.NameOfTable)
        Dim columnActual As Library.Column

        For i As Integer = 0 To sData.Columns.Count - 1
            result.Add(sData.Columns(i))
        Next

        ' The result always has these six columns. Existing definitions are kept, and missing ones
        ' are added with default types.
        If (result.IndexOf("Title") < 0) Then
            columnActual = New Library.Column With {.Name = "Title", .MaxLength = 255, .Type = Library.ColumnTypeDefinition.String}
            result.Add(columnActual)
        End If
        If (result.IndexOf("Unit") < 0) Then
            columnActual = New Library.Column With {.Name = "Unit", .MaxLength = 4, .Type = Library.ColumnTypeDefinition.String}
            result.Add(columnActual)
        End If
        If (result.IndexOf("Factor") < 0) Then
            columnActual = New Library.Column With {.Name = "Factor", .Type = Library.ColumnTypeDefinition.Double}
            result.Add(columnActual)
        End If
        If (result.IndexOf("Hidden") < 0) Then
            columnActual = New Library.Column With {.Name = "Hidden", .Type = Library.ColumnTypeDefinition.Boolean}
            result.Add(columnActual)
        End If
        If (result.IndexOf("Editable") < 0) Then
            columnActual = New Library.Column With {.Name = "Editable", .Type = Library.ColumnTypeDefinition.Boolean}
            result.Add(columnActual)
        End If
        If (result.IndexOf("Arround") < 0) Then
            columnActual = New Library.Column With {.Name = "Arround", .Type = Library.ColumnTypeDefinition.Integer}
            result.Add(columnActual)
        End If
        Return result
    End Function
#End Region

#Region "Codes"
    Private Function GetEndCode(ByVal Code As String) As String Implements Library.IElements(Of DimensionDefinition).GetEndCode
        Return Library.Generals.GetEndCode(Code, sData.CodeDelimitation)
    End Function
    Private Function GetFormatedCode(ByVal Code As String) As String Implements Library.IElements(Of DimensionDefinition).GetFormatedCode
        Return Library.Generals.MakeFormatCode(Code, sData)
    End Function
    Private Function GetParentCode(ByVal Code As String) As String Implements Library.IElements(Of DimensionDefinition).GetParentCode
        Return Library.Generals.GetParentCode(Code, sData.CodeDelimitation)
    End Function
#End Region

End Class
