''' <summary>
''' Keeps the contractor list of the catalogue and keeps the work and article link tables in
''' step with its codes. The overloads that
''' take Object let COM callers reach the typed versions.
''' </summary>
<ComClass()>
Public Class ContractorsDefinition
    Implements IDisposable
    Implements IElements(Of ContractorDefinition)

    '-------------------------------------------------------------------------------------
    ' Constructor / Destructor
    '-------------------------------------------------------------------------------------

    Public Sub New(ByRef Parent As Materials_Class, ByRef Data As ITable1)
        ' Both arguments are required. The selection set is bound to the same table.
        If Parent Is Nothing Then Throw New ExceptionTranslated(Translation.Message.eKey_MissingParameter, "Parent")
        If Data Is Nothing Then Throw New ExceptionTranslated(Translation.Message.eKey_MissingParameter, "Data")
        mParent = Parent
        sData = Data
        mSelections = New SelectionsDefinition(sData)
    End Sub

    ''' <summary>
    ''' Registered views are only removed from the list, not disposed, because they belong to
    ''' the callers that passed them in.
    ''' </summary>
    Public Overloads Sub Dispose() Implements IDisposable.Dispose

        If Not tResfreshAsynch Is Nothing Then
            If tResfreshAsynch.IsAlive Then
                tResfreshAsynch.Abort()
            End If
            tResfreshAsynch = Nothing
        End If
        If mUpdateControlView IsNot Nothing Then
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


    '-------------------------------------------------------------------------------------
    ' Private properties
    '-------------------------------------------------------------------------------------

    Private mParent As Materials_Class = Nothing                        ' Parent object
    Friend sData As ITable1 = Nothing                                      ' Liste des données
    Private mSelections As SelectionsDefinition = Nothing                   ' Select data
    Private mIncludeLinkWork As Boolean
    Private mIncludeLinkArticle As Boolean


    '-------------------------------------------------------------------------------------
    ' Get informations for all Rows
    '-------------------------------------------------------------------------------------


    Public ReadOnly Property AutoResizeCodeFormat() As Boolean Implements ObvaNex.Library.IElements(Of ContractorDefinition).AutoResizeCodeFormat
        Get
            Return sData.AutoResizeCodeFormat
        End Get
    End Property

    Public ReadOnly Property CodeDelimitation() As String Implements ObvaNex.Library.IElements(Of ContractorDefinition).CodeDelimitation
        Get
            Return sData.CodeDelimitation
        End Get
    End Property

    Public ReadOnly Property CodeFormat() As String Implements ObvaNex.Library.IElements(Of ContractorDefinition).CodeFormat
        Get
            Return sData.CodeFormat
        End Get
    End Property

    Public Function GetCodeProperty(ByVal Code As String) As Code Implements IElements(Of ContractorDefinition).GetCodeProperty
        Return New Code(Keys, Code, CodeDelimitation, CodeFormat, AutoResizeCodeFormat)
    End Function

    Public ReadOnly Property Count() As Integer Implements ObvaNex.Library.IElements(Of ContractorDefinition).Count
        Get
            Return sData.Count
        End Get
    End Property

    Public Function GetKeys(ByVal Filters As FiltersDefinition) As String() Implements IElements(Of ContractorDefinition).GetKeys
        Return sData.GetKeys(Filters)
    End Function

    ''' <summary>
    ''' Returns -1 when the table is empty or the code is absent. The match is exact.
    ''' </summary>
    Public Function IndexOf(ByVal Code As String) As Integer Implements IElements(Of ContractorDefinition).IndexOf
        Dim mKeys() As String = sData.Keys
        If mKeys Is Nothing OrElse mKeys.Length = 0 Then Return -1
        Return Array.IndexOf(mKeys, Code)
    End Function

    ''' <summary>
    ''' Returns Nothing for an unknown code. Each call wraps the row in a new disposable
    ''' ContractorDefinition.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Code As String) As ContractorDefinition Implements ObvaNex.Library.IElements(Of ContractorDefinition).Item
        Get
            Dim aRow As Row = sData.Rows(Code)
            If aRow Is Nothing Then
                Return Nothing
            Else
                Return New ContractorDefinition(Me, aRow)
            End If
        End Get
    End Property

    Public Function GetStringValue(ByVal Code As String, ByVal NameOfColumn As String) As String Implements IElements(Of ContractorDefinition).GetStringValue
        Return sData.Rows(Code, NameOfColumn).ToString
    End Function

    Public Function GetDoubleValue(ByVal Code As String, ByVal NameOfColumn As String) As Double Implements IElements(Of ContractorDefinition).GetDoubleValue
        Return GetDouble(sData.Rows(Code, NameOfColumn))
    End Function

    Public Function GetIntegerValue(ByVal Code As String, ByVal NameOfColumn As String) As Integer Implements IElements(Of ContractorDefinition).GetIntegerValue
        Return GetInteger(sData.Rows(Code, NameOfColumn))
    End Function

    Public ReadOnly Property Keys() As String() Implements ObvaNex.Library.IElements(Of ContractorDefinition).Keys
        Get
            Return sData.Keys
        End Get
    End Property

    Private ReadOnly Property IElements_Parent() As Object Implements IElements(Of ContractorDefinition).Parent
        Get
            Return mParent
        End Get
    End Property

    Public ReadOnly Property [ReadOnly]() As Boolean Implements ObvaNex.Library.IElements(Of ContractorDefinition).[ReadOnly]
        Get
            Return sData.ReadOnly
        End Get
    End Property

    Public ReadOnly Property Selections() As SelectionsDefinition Implements ObvaNex.Library.IElementsSelections(Of ContractorDefinition).Selections
        Get
            Return mSelections
        End Get
    End Property

    Public Function GetSelectionsCOM() As Object Implements IElements(Of ContractorDefinition).GetSelectionsCOM
        Return mSelections
    End Function


    '-------------------------------------------------------------------------------------
    ' Refresh the table
    '-------------------------------------------------------------------------------------

    Public Sub Refresh() Implements IElements(Of ContractorDefinition).Refresh
        Try
            sData.Refresh()
            Me.RefreshControlView()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' At most one background refresh runs at a time. A running one is stopped before the new
    ''' thread starts. Refresh catches its own errors, so the thread does not end on an
    ''' exception.
    ''' </summary>
    Public Sub RefreshAsynch() Implements IElements(Of ContractorDefinition).RefreshAsynch
        If Not tResfreshAsynch Is Nothing Then
            If tResfreshAsynch.IsAlive Then
                tResfreshAsynch.Abort()
            End If
            tResfreshAsynch = Nothing
        End If
        tResfreshAsynch = New Threading.Thread(AddressOf Me.Refresh)
        tResfreshAsynch.Start()
    End Sub

    ''' <summary>
    ''' True when no background refresh was started or the last one has ended.
    ''' </summary>
    Public ReadOnly Property IsSynch() As Boolean Implements ObvaNex.Library.IElements(Of ContractorDefinition).IsSynch
        Get
            Return tResfreshAsynch Is Nothing OrElse Not tResfreshAsynch.IsAlive
        End Get
    End Property

    Private tResfreshAsynch As Threading.Thread = Nothing

    ''' <summary>
    ''' Returns at once when no refresh thread is running.
    ''' </summary>
    Public Sub WaitSynch() Implements IElements(Of ContractorDefinition).WaitSynch
        If Not tResfreshAsynch Is Nothing AndAlso tResfreshAsynch.IsAlive Then
            tResfreshAsynch.Join()
        End If
    End Sub


    '-------------------------------------------------------------------------------------
    ' Inserting new Item
    '-------------------------------------------------------------------------------------

    Private Sub IElements_Add(ByVal Code As String) Implements IElements(Of ContractorDefinition).Add
        Exit Sub
    End Sub

    Public Sub Add(ByRef NewItem As ContractorDefinition) Implements ObvaNex.Library.IElements(Of ContractorDefinition).Add
        Dim mCode As String
        Dim aRow As Row

        If [ReadOnly] Then Throw New ExceptionTranslated(Translation.Message.eKey_ReadOnlyData)
        If NewItem Is Nothing Then Throw New ExceptionTranslated(Translation.Message.eKey_MissingParameter, "NewItem")
        mCode = NewItem.Code
        AddCode(sData.Keys, sData.CodeDelimitation, sData.CodeFormat, sData.AutoResizeCodeFormat, mCode)
        aRow = NewItem.GetRow
        sData.Add(mCode, aRow)
        ' The code is read back from the stored row and written to NewItem, so the caller
        ' holds the code the table kept.
        mCode = aRow.Item("Code")
        NewItem.SetCode(mCode)
        ' Adding a child turns its parent into a folder, which drops the parent's direct
        ' links.
        Me.SetFolderParameters(Me.GetParentCode(mCode))
        Me.RefreshControlView()
    End Sub


    '-------------------------------------------------------------------------------------
    ' Deleting a Row
    '-------------------------------------------------------------------------------------

    Public Sub Remove(ByVal Code As String) Implements IElements(Of ContractorDefinition).Remove
        If [ReadOnly] Then Throw New ExceptionTranslated(Translation.Message.eKey_ReadOnlyData)
        Dim mKeys() As String = sData.Keys

        If mKeys Is Nothing OrElse mKeys.Length = 0 Then Throw New ExceptionTranslated(Translation.Message.eKey_NoRowSelected)
        Dim Result As New List(Of String)
        ' RemoveCode gathers the codes to delete into Result. An empty result means Code
        ' matched nothing.
        RemoveCode(sData, mKeys, "Code", Code, Result)
        If Result.Count = 0 Then Throw New ExceptionTranslated(Translation.Message.eKey_CodeNotFoundInTable, Code)

        ' Links are detached before the rows go, and selections are cleaned after, so nothing
        ' keeps pointing at deleted codes. An error while removing links stops the deletion.
        SuppressLink(Result)
        sData.Remove(Result.ToArray)

        mSelections.Remove(Result.ToArray)
        Me.RefreshControlView()
    End Sub

    Public Sub Remove(ByRef Code() As String)
        If [ReadOnly] Then Throw New ExceptionTranslated(Translation.Message.eKey_ReadOnlyData)
        Dim mKeys() As String = sData.Keys

        If mKeys Is Nothing OrElse mKeys.Length = 0 Then Throw New ExceptionTranslated(Translation.Message.eKey_NoRowSelected)
        Dim Result As New List(Of String)
        ' All codes are gathered against the same key snapshot. The error fires only if none
        ' of them matched, and it lists every requested code.
        For i As Integer = 0 To Code.Length - 1
            RemoveCode(sData, mKeys, "Code", Code(i), Result)
        Next
        If Result.Count = 0 Then Throw New ExceptionTranslated(Translation.Message.eKey_CodeNotFoundInTable, Join(Code, ", "))
        SuppressLink(Result)
        sData.Remove(Result.ToArray)
        mSelections.Remove(Result.ToArray)
        Me.RefreshControlView()
    End Sub

    Public Sub Remove(ByRef ThisItem As ContractorDefinition) Implements ObvaNex.Library.IElements(Of ContractorDefinition).Remove
        If ThisItem Is Nothing Then Throw New ExceptionTranslated(Translation.Message.eKey_MissingParameter, "ThisItem")
        Dim mCode As String = ThisItem.Code
        Remove(mCode)
    End Sub


    '-------------------------------------------------------------------------------------
    ' Modification of the Column value
    '-------------------------------------------------------------------------------------

    Friend Sub Update(ByVal Code As String, ByVal NameOfColumn As String, ByVal Value As Object)
        If [ReadOnly] Then Throw New ExceptionTranslated(Translation.Message.eKey_ReadOnlyData)
        sData.Update(Code, NameOfColumn, Value)
    End Sub

    '-------------------------------------------------------------------------------------
    ' Other Actions
    '-------------------------------------------------------------------------------------

    Public Sub DuplicateCode(ByVal Code As String, ByVal ToCode As String) Implements IElements(Of ContractorDefinition).DuplicateCode
        DuplicateCode(Code, ToCode, True, True)
    End Sub
    ''' <summary>
    ''' Copies Code, together with whatever GeneralsMat.DuplicateCode selects with it, to
    ''' ToCode. DataToUpdate maps existing codes that must be renamed to their new codes.
    ''' DataToAdd maps each source code to the code of its copy. Renames and their links are
    ''' applied before the copies are inserted.
    ''' </summary>
    Public Sub DuplicateCode(ByVal Code As String, ByVal ToCode As String, ByVal IncludeLinkWork As Boolean, ByVal IncludeLinkArticle As Boolean)
        ' Kept in fields because IncludeLink reads the fields, not parameters. They are set
        ' even when the call then throws.
        mIncludeLinkWork = IncludeLinkWork
        mIncludeLinkArticle = IncludeLinkArticle

        If [ReadOnly] Then Throw New ExceptionTranslated(Translation.Message.eKey_ReadOnlyData)
        Dim mKeys() As String = sData.Keys

        If mKeys Is Nothing OrElse mKeys.Length = 0 Then Throw New ExceptionTranslated(Translation.Message.eKey_NoRowSelected)
        Using DataToAdd As New CopyDefinition
            Using DataToUpdate As New CopyDefinition
                GeneralsMat.DuplicateCode(mKeys, sData.CodeDelimitation, sData.CodeFormat, sData.AutoResizeCodeFormat, Code, ToCode, DataToAdd, DataToUpdate)

                '---> If no codes have been found, no rows are duplicated
                If DataToAdd.Count = 0 Then Throw New ExceptionTranslated(Translation.Message.eKey_CodeNotFoundInTable, Code)

                '---> Updates the rows to be modified
                If DataToUpdate.Count > 0 Then
                    ' From here on, mKeys holds the old codes of the rows to rename, not the
                    ' table keys.
                    mKeys = DataToUpdate.Keys
                    For ifor As Integer = 0 To DataToUpdate.Count - 1
                        Using Filtre As New FiltersDefinition(sData.Columns)
                            Filtre.Add(FilterCondition.Obligatory, "Code", FilterOperator.Equal, mKeys(ifor))
                            Using Values As New ValuesDefinition(sData.Columns)
                                Values.Add("Code", DataToUpdate(mKeys(ifor)))
                                '---> Code modification
                                sData.Updates(Filtre, Values)
                            End Using
                        End Using
                    Next
                    Me.UpdateLink(mKeys, DataToUpdate)
                End If

                '---> Inserts new rows
                sData.Add(DataToAdd)
                ' mKeys now holds the source codes, and DataToAdd(source) is the code of the
                ' copy.
                mKeys = DataToAdd.Keys
                Me.IncludeLink(mKeys, DataToAdd)
            End Using
        End Using
        '---> Proceeding to rename the parent code if necessary
        Me.SetFolderParameters(Me.GetParentCode(ToCode))
        Me.RefreshControlView()
    End Sub

    ''' <summary>
    ''' Renames Code to ToCode. GeneralsMat.ChangeCode decides which codes move with it, and
    ''' DataToUpdate maps old codes to new ones. Links follow through UpdateLink, and the new
    ''' parent becomes a folder, losing its direct links.
    ''' </summary>
    Public Sub ChangeCode(ByVal Code As String, ByVal ToCode As String) Implements IElements(Of ContractorDefinition).ChangeCode
        If [ReadOnly] Then Throw New ExceptionTranslated(Translation.Message.eKey_ReadOnlyData)
        Dim mKeys() As String = sData.Keys
        If mKeys Is Nothing OrElse mKeys.Length = 0 Then Throw New ExceptionTranslated(Translation.Message.eKey_NoRowSelected)

        Using DataToUpdate As New CopyDefinition
            GeneralsMat.ChangeCode(mKeys, sData.CodeDelimitation, sData.CodeFormat, sData.AutoResizeCodeFormat, Code, ToCode, DataToUpdate)
            If DataToUpdate.Count = 0 Then Throw New ExceptionTranslated(Translation.Message.eKey_CodeNotFoundInTable, Code)

            mKeys = DataToUpdate.Keys
            ' Each rename is applied before the next one. The key order given by GeneralsMat
            ' therefore decides whether a target code is still taken when its row moves.
            For i As Integer = 0 To DataToUpdate.Count - 1
                Using Filtre As New FiltersDefinition(sData.Columns)
                    Filtre.Add(FilterCondition.Obligatory, "Code", FilterOperator.Equal, mKeys(i))
                    Using Values As New ValuesDefinition(sData.Columns)
                        Values.Add("Code", DataToUpdate(mKeys(i)))
                        '---> Code modification
                        sData.Updates(Filtre, Values)
                    End Using
                End Using
            Next
            Me.UpdateLink(mKeys, DataToUpdate)
        End Using

        '---> Proceeding to rename the parent code if necessary
        Me.SetFolderParameters(Me.GetParentCode(ToCode))
        Me.RefreshControlView()
    End Sub

    ''' <summary>
    ''' Moves codes as chosen by GeneralsMat.ShiftCode. Unlike ChangeCode, no parent is turned
    ''' into a folder here.
    ''' </summary>
    Public Sub ShiftCode(ByVal Code As String) Implements IElements(Of ContractorDefinition).ShiftCode
        If [ReadOnly] Then Throw New ExceptionTranslated(Translation.Message.eKey_ReadOnlyData)
        Dim mKeys() As String = sData.Keys
        If mKeys Is Nothing OrElse mKeys.Length = 0 Then Throw New ExceptionTranslated(Translation.Message.eKey_NoRowSelected)

        Using DataToUpdate As New CopyDefinition
            GeneralsMat.ShiftCode(mKeys, sData.CodeDelimitation, sData.CodeFormat, sData.AutoResizeCodeFormat, Code, DataToUpdate, Nothing)
            If DataToUpdate.Count = 0 Then Throw New ExceptionTranslated(Translation.Message.eKey_CodeNotFoundInTable, Code)

            mKeys = DataToUpdate.Keys
            For i As Integer = 0 To DataToUpdate.Count - 1
                Using Filtre As New FiltersDefinition(sData.Columns)
                    Filtre.Add(FilterCondition.Obligatory, "Code", FilterOperator.Equal, mKeys(i))
                    Using Values As New ValuesDefinition(sData.Columns)
                        Values.Add("Code", DataToUpdate(mKeys(i)))
                        '---> Code modification
                        sData.Updates(Filtre, Values)
                    End Using
                End Using
            Next
            Me.UpdateLink(mKeys, DataToUpdate)
        End Using
        Me.RefreshControlView()
    End Sub


    ''' <summary>
    ''' Turns Code into a folder. Any work or article link that points straight at this code is
    ''' dropped, so a code with children carries no direct links. An empty code, meaning a
    ''' top-level item with no parent, does nothing.
    ''' </summary>
    Private Sub SetFolderParameters(ByVal Code As String)
        If Len(Code) > 0 Then
            Dim WorkKeys2() As String

            '---> To articles
            If mParent.Articles IsNot Nothing AndAlso mParent.Articles.sDataContractorsLink IsNot Nothing Then
                ' Keys2 lists the article codes linked to this contractor code. Nothing or an
                ' empty array means there is nothing to detach.
                WorkKeys2 = mParent.Articles.sDataContractorsLink.Keys2(Code)
                If Not WorkKeys2 Is Nothing AndAlso WorkKeys2.Length > 0 Then
                    mParent.Articles.sDataContractorsLink.Remove2(New String() {Code})
                End If
            End If

            '---> To works
            If mParent.Works IsNot Nothing AndAlso mParent.Works.sDataContractorsLink IsNot Nothing Then
                WorkKeys2 = mParent.Works.sDataContractorsLink.Keys2(Code)
                If Not WorkKeys2 Is Nothing AndAlso WorkKeys2.Length > 0 Then
                    mParent.Works.sDataContractorsLink.Remove2(New String() {Code})
                End If
            End If
        End If
    End Sub

    Private Sub SuppressLink(ByRef Result As List(Of String))
        '---> To works
        If mParent.Works IsNot Nothing AndAlso mParent.Works.sDataContractorsLink IsNot Nothing Then
            mParent.Works.sDataContractorsLink.Remove2(Result.ToArray)
        End If

        '---> To Articles
        If mParent.Articles IsNot Nothing AndAlso mParent.Articles.sDataContractorsLink IsNot Nothing Then
            mParent.Articles.sDataContractorsLink.Remove2(Result.ToArray)
        End If

    End Sub

    ''' <summary>
    ''' Carries the work and article links along when contractor codes are renamed. mKeys holds
    ''' the old codes and Result maps each old code to its new one. mKeys must not be empty,
    ''' because the filter and values are seeded from mKeys(0). Callers only come here when
    ''' DataToUpdate.Count &gt; 0.
    ''' </summary>
    Private Sub UpdateLink(ByRef mKeys() As String, ByRef Result As CopyDefinition)
        Dim sKeys() As String = Nothing

        '---> For work
        If mParent.Works IsNot Nothing AndAlso mParent.Works.sDataContractorsLink IsNot Nothing Then
            ' One filter and one value set are built once and retargeted for each key through
            ' index 0, which is their only entry.
            Using Filtre As New FiltersDefinition(mParent.Works.sDataContractorsLink.Columns)
                Filtre.Add(FilterCondition.Facultatif, "CodeContractor", FilterOperator.Equal, mKeys(0))
                Using Values As New ValuesDefinition(mParent.Works.sDataContractorsLink.Columns)
                    Values.Add("CodeContractor", Result(mKeys(0)))
                    For ikey As Integer = 0 To mKeys.Length - 1
                        ' The linked keys are read before Updates runs. After the rename they
                        ' would sit under the new code.
                        sKeys = mParent.Works.sDataContractorsLink.Keys2(mKeys(ikey))
                        If sKeys Is Nothing Then Continue For 'Normally not, but for precaution
                        Filtre(0).Value = mKeys(ikey)
                        Values(0).Value = Result(mKeys(ikey))
                        mParent.Works.sDataContractorsLink.Updates(Filtre, Values)
                    Next
                End Using
            End Using
        End If

        '---> For articles
        If mParent.Articles IsNot Nothing AndAlso mParent.Articles.sDataContractorsLink IsNot Nothing Then
            ' Same steps as for works, applied to the article link table.
            Using Filtre As New FiltersDefinition(mParent.Articles.sDataContractorsLink.Columns)
                Filtre.Add(FilterCondition.Facultatif, "CodeContractor", FilterOperator.Equal, mKeys(0))
                Using Values As New ValuesDefinition(mParent.Articles.sDataContractorsLink.Columns)
                    Values.Add("CodeContractor", Result(mKeys(0)))
                    For ikey As Integer = 0 To mKeys.Length - 1
                        sKeys = mParent.Articles.sDataContractorsLink.Keys2(mKeys(ikey))
                        If sKeys Is Nothing Then Continue For 'Normally not, but for precaution
                        Filtre(0).Value = mKeys(ikey)
                        Values(0).Value = Result(mKeys(ikey))
                        mParent.Articles.sDataContractorsLink.Updates(Filtre, Values)
                    Next
                End Using
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Copies work and article links from each source contractor code to its duplicate. Result
    ''' maps the source code to the new code. A source code is skipped when the link table
    ''' returns Nothing for it. Add2 runs only if at least one code remains.
    ''' </summary>
    Private Sub IncludeLink(ByRef mKeys() As String, ByRef Result As CopyDefinition)
        If mIncludeLinkWork AndAlso Not mParent.Works Is Nothing AndAlso Not mParent.Works.sDataContractorsLink Is Nothing Then
            Using DataToAdd As New CopyDefinition
                For i As Integer = 0 To mKeys.Length - 1
                    If mParent.Works.sDataContractorsLink.Keys(mKeys(i)) Is Nothing Then Continue For
                    DataToAdd.Add(mKeys(i), Result(mKeys(i)))
                Next
                If DataToAdd.Count > 0 Then mParent.Works.sDataContractorsLink.Add2(DataToAdd)
            End Using
        End If
        If mIncludeLinkArticle AndAlso Not mParent.Articles Is Nothing AndAlso Not mParent.Articles.sDataContractorsLink Is Nothing Then
            Using DataToAdd As New CopyDefinition
                For i As Integer = 0 To mKeys.Length - 1
                    If mParent.Articles.sDataContractorsLink.Keys(mKeys(i)) Is Nothing Then Continue For
                    DataToAdd.Add(mKeys(i), Result(mKeys(i)))
                Next
                If DataToAdd.Count > 0 Then mParent.Articles.sDataContractorsLink.Add2(DataToAdd)
            End Using
        End If
    End Sub


    '-------------------------------------------------------------------------------------
    ' Other Actions
    '-------------------------------------------------------------------------------------

    ''' <summary>
    ''' Opens a dialog to create a contractor. The proposed code is the next code after "0" at
    ''' top level, or after CodeParent, the delimiter and "0" under a parent. It then moves on
    ''' while the code is already taken. Returns "" on cancel or error.
    ''' </summary>
    Public Function ShowCreateContractor(ByVal CodeParent As String) As String
        Dim mCodeNew As String = ""
        Try
            '---> Preparing the new code --------------------------------------------------------- 
            Dim mCode As String = ""
            If Count = 0 Then
                mCode = GetNextCode("0", CodeDelimitation, CodeFormat, AutoResizeCodeFormat, True)
            Else
                If CodeParent.Length > 0 Then
                    mCode = GetNextCode(CodeParent & CodeDelimitation & "0", CodeDelimitation, CodeFormat, AutoResizeCodeFormat, True)
                Else
                    mCode = GetNextCode("0", CodeDelimitation, CodeFormat, AutoResizeCodeFormat, True)
                End If
            End If
            Dim mKeys() As String = Keys
            If Not mKeys Is Nothing Then
                Do While Array.IndexOf(mKeys, mCode) >= 0
                    mCode = GetNextCode(mCode, CodeDelimitation, CodeFormat, AutoResizeCodeFormat, True)
                Loop
            End If
            Using newContractor As New ContractorDefinition(mParent, mCode, Nothing)
                '---> Vérification si Contractoração Ok ---------------------------------------------
                If newContractor Is Nothing Then Throw New ExceptionTranslated(Translation.Message.eKey_CallAssistance)
                '---> Création de la fenêtre de propriété -------------------------------------------
                Using frm As New frmContractor(mParent, frmIProperty.enMode.Create, False)
                    frm.SetValues(newContractor, False)
                    If frm.ShowDialog = DialogResult.OK Then
                        mCodeNew = newContractor.Code

                    End If

                    frm.Close()
                End Using
            End Using
        Catch ex As Exception
            SendMessageBox(mParent, MsgBoxStyle.Critical, ex)
        End Try
        Return mCodeNew
    End Function

    '------------------------------------------------------------------------------------------------
    ' Get the Layout for the Table
    '------------------------------------------------------------------------------------------------

    Public Function GetLayout() As ViewStyle Implements IElements(Of ContractorDefinition).GetLayout
        Dim mLayout As ViewStyle = sData.Layout.Clone
        If mLayout Is Nothing Then
            mLayout = New ViewStyle
        End If
        ' An empty column set means no layout is configured. In that case a default inline
        ' grid is used, with no level-0 breaks and no secondary data.
        If mLayout.Data.Grid.Columns.Count = 0 Then
            mLayout.Data.Grid.BreakByLevel0 = False
            mLayout.Data.Grid.MainData = TableViewStyle.GridStyle.eMainData.eInline
            mLayout.Data.Grid.SecondaryData = -1
        End If
        Return mLayout
    End Function

    '------------------------------------------------------------------------------------------------
    ' Display function
    '------------------------------------------------------------------------------------------------

    Public Sub SetToControlView(ByRef CView As ControlToView)
        ' Binds the view to this table and its selections, and registers it only once so later
        ' changes refresh it through RefreshControlView.
        If CView Is Nothing Then Exit Sub
        CView.Initialize(sData, mParent.Plugin.ArroundPrice, mParent.Plugin.ArroundQuantity, mParent.Plugin.ArroundRate, mSelections)
        CView.ShowCode = ControlToView.eCodeView.eCodeProperty
        CView.ShowTitle = True
        CView.TitleColumn = "Society"
        If mUpdateControlView.IndexOf(CView) < 0 Then
            mUpdateControlView.Add(CView)
        End If
    End Sub

    Public Sub SetToControlView(ByRef CView As Object) Implements ObvaNex.Library.IElements(Of ContractorDefinition).SetToControlView
        Me.SetToControlView(CType(CView, ControlToView))
    End Sub

    Public Sub SetToCollectorView(ByRef CView As CollectorView)
        If CView Is Nothing Then Exit Sub
        CView.Initialize(sData, mParent.Plugin.ArroundPrice, mParent.Plugin.ArroundQuantity, mParent.Plugin.ArroundRate, mSelections, mParent.Printer.Document)
        CView.ShowCode = ControlToView.eCodeView.eCodeProperty
        CView.ShowTitle = True
        CView.TitleColumn = "Society"
        ' The collector's inner tree view is the one registered, so refreshes reach it
        ' directly.
        If mUpdateControlView.IndexOf(CView.GetTreeView) < 0 Then
            mUpdateControlView.Add(CView.GetTreeView)
        End If
    End Sub

    Public Sub SetToCollectorView(ByRef CView As Object) Implements ObvaNex.Library.IElements(Of ContractorDefinition).SetToCollectorView
        Me.SetToCollectorView(CType(CView, CollectorView))
    End Sub

    Protected Friend Sub RefreshControlView()
        ' Refreshes every registered view. With no view registered, the table and both link
        ' tables are refreshed directly instead.
        Dim HasView As Boolean = False
        For Each Control As ControlToView In mUpdateControlView
            If Not Control Is Nothing Then
                HasView = True
                Control.Refresh()
            End If
        Next
        If Not HasView Then
            If Not sData Is Nothing Then sData.Refresh()
            If Not mParent.Works Is Nothing AndAlso Not mParent.Works.sDataContractorsLink Is Nothing Then mParent.Works.sDataContractorsLink.Refresh()
            If Not mParent.Articles Is Nothing AndAlso Not mParent.Articles.sDataContractorsLink Is Nothing Then mParent.Articles.sDataContractorsLink.Refresh()
        End If
    End Sub

    Friend Function GetUpdateControlView() As ControlToView() Implements IElements(Of ContractorDefinition).GetUpdateControlView
        Return mUpdateControlView.ToArray
    End Function

    Friend Sub SetUpdateControlView(ByRef Controls() As ControlToView) Implements ObvaNex.Library.IElements(Of ContractorDefinition).SetUpdateControlView
        ' Replaces the registered views and binds each one again to this table and selections.
        mUpdateControlView.Clear()
        If Not Controls Is Nothing AndAlso Controls.Length > 0 Then
            mUpdateControlView.AddRange(Controls)
        End If
        For Each Control As ControlToView In mUpdateControlView
            Control.Initialize(sData, mParent.Plugin.ArroundPrice, mParent.Plugin.ArroundQuantity, mParent.Plugin.ArroundRate, mSelections)
            Control.Refresh()
        Next
    End Sub

    Private mUpdateControlView As List(Of ControlToView) = New List(Of ControlToView)

    '-------------------------------------------------------------------------------------
    ' Get the Columns
    '-------------------------------------------------------------------------------------

    Public Function GetColumns() As Columns Implements IElements(Of ContractorDefinition).GetColumns
        ' Starts from a copy of the table's columns. Each fixed column below is added only
        ' when missing, so a column already in the table keeps its own definition.
        Dim mColumns As New Columns(sData.Columns.NameOfTable)
        For icolumn As Integer = 0 To sData.Columns.Count - 1
            mColumns.Add(sData.Columns(icolumn))
        Next

        '---> Ajouting of reference
        If mColumns.IndexOf("Reference") < 0 Then
            Dim aColumn As New Column
            aColumn.Name = "Reference"
            aColumn.MaxLength = 255
            aColumn.Type = ColumnTypeDefinition.eString
            mColumns.Add(aColumn)
        End If

        '---> Ajouting of Hidden Column
        If mColumns.IndexOf("Hidden") < 0 Then
            Dim aColumn As New Column
            aColumn.Name = "Hidden"
            aColumn.Type = ColumnTypeDefinition.eBoolean
            mColumns.Add(aColumn)
        End If

        '---> Ajouting of HiddenCode Column
        If mColumns.IndexOf("HiddenCode") < 0 Then
            Dim aColumn As New Column
            aColumn.Name = "HiddenCode"
            aColumn.Type = ColumnTypeDefinition.eBoolean
            mColumns.Add(aColumn)
        End If

        '---> Publique society
        If mColumns.IndexOf("Society") < 0 Then
            Dim aColumn As New Column
            aColumn.Name = "Society"
            aColumn.MaxLength = 255
            aColumn.Type = ColumnTypeDefinition.eString
            mColumns.Add(aColumn)
        End If

        '---> Adding of the address
        If mColumns.IndexOf("Address") < 0 Then
            Dim aColumn As New Column
            aColumn.Name = "Address"
            aColumn.MaxLength = -1
            aColumn.Type = ColumnTypeDefinition.eString
            mColumns.Add(aColumn)
        End If

        '---> Adding of the postal code
        If mColumns.IndexOf("PostalCode") < 0 Then
            Dim aColumn As New Column
            aColumn.Name = "PostalCode"
            aColumn.MaxLength = 255
            aColumn.Type = ColumnTypeDefinition.eString
            mColumns.Add(aColumn)
        End If

        '---> Adding of the city
        If mColumns.IndexOf("City") < 0 Then
            Dim aColumn As New Column
            aColumn.Name = "City"
            aColumn.MaxLength = 255
            aColumn.Type = ColumnTypeDefinition.eString
            mColumns.Add(aColumn)
        End If
        '---> Adding of the state
        If mColumns.IndexOf("State") < 0 Then
            Dim aColumn As New Column
            aColumn.Name = "State"
            aColumn.MaxLength = 255
            aColumn.Type = ColumnTypeDefinition.eString
            mColumns.Add(aColumn)
        End If

        '---> Adding of the state name
        If mColumns.IndexOf("State_Name") < 0 Then
            Dim aColumn2 As New Column
            aColumn2.Name = "State_Name"
            aColumn2.MaxLength = 255
            aColumn2.Type = ColumnTypeDefinition.eString
            mColumns.Add(aColumn2)
        End If

        '---> Adding the country
        If mColumns.IndexOf("Country") < 0 Then
            Dim aColumn As New Column
            aColumn.Name = "Country"
            aColumn.MaxLength = 255
            aColumn.Type = ColumnTypeDefinition.eString
            mColumns.Add(aColumn)
        End If

        '---> Adding the country name
        If mColumns.IndexOf("Country_Name") < 0 Then
            Dim aColumn2 As New Column
            aColumn2.Name = "Country_Name"
            aColumn2.MaxLength = 255
            aColumn2.Type = ColumnTypeDefinition.eString
            mColumns.Add(aColumn2)
        End If

        '---> Added the phone number
        If mColumns.IndexOf("Phone") < 0 Then
            Dim aColumn As New Column
            aColumn.Name = "Phone"
            aColumn.MaxLength = 255
            aColumn.Type = ColumnTypeDefinition.eString
            mColumns.Add(aColumn)
        End If

        '---> Added the mobile phone number
        If mColumns.IndexOf("Mobile") < 0 Then
            Dim aColumn As New Column
            aColumn.Name = "Mobile"
            aColumn.MaxLength = 255
            aColumn.Type = ColumnTypeDefinition.eString
            mColumns.Add(aColumn)
        End If

        '---> Added the fax
        If mColumns.IndexOf("Fax") < 0 Then
            Dim aColumn As New Column
            aColumn.Name = "Fax"
            aColumn.MaxLength = 255
            aColumn.Type = ColumnTypeDefinition.eString
            mColumns.Add(aColumn)
        End If

        '---> Added the Email
        If mColumns.IndexOf("Email") < 0 Then
            Dim aColumn As New Column
            aColumn.Name = "Email"
            aColumn.MaxLength = 255
            aColumn.Type = ColumnTypeDefinition.eString
            mColumns.Add(aColumn)
        End If

        '---> Added the Web URL
        If mColumns.IndexOf("WebSite") < 0 Then
            Dim aColumn As New Column
            aColumn.Name = "WebSite"
            aColumn.MaxLength = 255
            aColumn.Type = ColumnTypeDefinition.eString
            mColumns.Add(aColumn)
        End If

        '---> Adding Observation
        If mColumns.IndexOf("Observation") < 0 Then
            Dim aColumn As New Column
            aColumn.Name = "Observation"
            aColumn.MaxLength = -1
            aColumn.Type = ColumnTypeDefinition.eString
            mColumns.Add(aColumn)
        End If

        Return mColumns
    End Function

    '-------------------------------------------------------------------------------------
    ' Other Actions
    '-------------------------------------------------------------------------------------

    Public Function GetEndCode(ByVal Code As String) As String Implements IElements(Of ContractorDefinition).GetEndCode
        Return ObvaNex.Library.GetEndCode(Code, sData.CodeDelimitation)
    End Function

    Public Function GetFormatedCode(ByVal Code As String) As String Implements IElements(Of ContractorDefinition).GetFormatedCode
        Return MakeFormatCode(Code, sData)
    End Function

    Public Function GetParentCode(ByVal Code As String) As String Implements IElements(Of ContractorDefinition).GetParentCode
        Return ObvaNex.Library.GetParentCode(Code, sData.CodeDelimitation)
    End Function

End Class
