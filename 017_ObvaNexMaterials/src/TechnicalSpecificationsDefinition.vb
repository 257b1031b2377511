''' <summary>
''' ComClass exposes this list to COM. The Object-typed overloads and GetSelectionsCOM serve
''' late-bound callers.
''' </summary>
<ComClass()>
Public Class TechnicalSpecificationsDefinition
    Implements IElements(Of TechnicalSpecificationDefinition)

    ''' <summary>
    ''' Holds the rows keyed by hierarchical code. Every member reads or changes the list
    ''' through it.
    ''' </summary>
    Friend sData As ITable1

    Private mParent As Materials_Class
    Private mSelections As ObvaNex.Library.SelectionsDefinition
    Private mUpdateControlView As New List(Of ControlToView)

    Private tResfreshAsynch As System.Threading.Thread

    Public Sub New(ByRef Parent As Materials_Class, ByRef Data As ITable1)
        If Parent Is Nothing Then Throw New ExceptionTranslated(Translation.Message.Parametre_0_est_Nothing, "Parent")
        If Data Is Nothing Then Throw New ExceptionTranslated(Translation.Message.Parametre_0_est_Nothing, "Data")
        mParent = Parent
        sData = Data
        mSelections = New SelectionsDefinition(sData)
    End Sub

    ''' <summary>
    ''' Stops a running refresh, drops the views and disposes the selections. Every member that
    ''' reads sData fails after this call.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose
        If tResfreshAsynch IsNot Nothing Then
            If tResfreshAsynch.IsAlive Then
                tResfreshAsynch.Abort()
            End If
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
        GC.SuppressFinalize(Me)
    End Sub

    Public ReadOnly Property AutoResizeCodeFormat() As Boolean Implements ObvaNex.Library.IElements(Of TechnicalSpecificationDefinition).AutoResizeCodeFormat
        Get
            Return sData.AutoResizeCodeFormat
        End Get
    End Property

    Public ReadOnly Property CodeDelimitation() As String Implements ObvaNex.Library.IElements(Of TechnicalSpecificationDefinition).CodeDelimitation
        Get
            Return sData.CodeDelimitation
        End Get
    End Property

    Public ReadOnly Property CodeFormat() As String Implements ObvaNex.Library.IElements(Of TechnicalSpecificationDefinition).CodeFormat
        Get
            Return sData.CodeFormat
        End Get
    End Property

    Public ReadOnly Property Count() As Integer Implements IElements(Of TechnicalSpecificationDefinition).Count
        Get
            Return sData.Count
        End Get
    End Property

    Public Function GetCodeProperty(ByVal Code As String) As ObvaNex.Library.Code Implements IElements(Of TechnicalSpecificationDefinition).GetCodeProperty
        Return New ObvaNex.Library.Code(Keys, Code, CodeDelimitation, CodeFormat, AutoResizeCodeFormat)
    End Function

    Public Function GetKeys(ByVal Filters As FiltersDefinition) As String() Implements IElements(Of TechnicalSpecificationDefinition).GetKeys
        Return sData.GetKeys(Filters)
    End Function

    Public Function IndexOf(ByVal Code As String) As Integer Implements IElements(Of TechnicalSpecificationDefinition).IndexOf
        Dim mKeys As String() = sData.Keys
        ' Returns -1 both for an empty list and for an unknown code.
        If mKeys Is Nothing OrElse mKeys.Length = 0 Then Return -1
        Return Array.IndexOf(mKeys, Code)
    End Function

    Default Public ReadOnly Property Item(ByVal Code As String) As TechnicalSpecificationDefinition Implements ObvaNex.Library.IElements(Of TechnicalSpecificationDefinition).Item
        Get
            ' Returns Nothing for an unknown code. Each call wraps the row in a new object,
            ' and callers in this file dispose it.
            Dim mRow As Row = sData.Rows(Code)
            If mRow Is Nothing Then Return Nothing
            Return New TechnicalSpecificationDefinition(Me, mRow)
        End Get
    End Property

    Public Function GetStringValue(ByVal Code As String, ByVal NameOfColumn As String) As String Implements IElements(Of TechnicalSpecificationDefinition).GetStringValue
        Return sData.Rows(Code, NameOfColumn).ToString
    End Function

    Public Function GetDoubleValue(ByVal Code As String, ByVal NameOfColumn As String) As Double Implements IElements(Of TechnicalSpecificationDefinition).GetDoubleValue
        Return Generals.GetDouble(sData.Rows(Code, NameOfColumn))
    End Function

    Public Function GetIntegerValue(ByVal Code As String, ByVal NameOfColumn As String) As Integer Implements IElements(Of TechnicalSpecificationDefinition).GetIntegerValue
        Return Generals.GetInteger(sData.Rows(Code, NameOfColumn))
    End Function

    Public ReadOnly Property Keys() As String() Implements ObvaNex.Library.IElements(Of TechnicalSpecificationDefinition).Keys
        Get
            Return sData.Keys
        End Get
    End Property

    Private ReadOnly Property ParentObject() As Object Implements IElements(Of TechnicalSpecificationDefinition).Parent
        Get
            Return mParent
        End Get
    End Property

    Public ReadOnly Property [ReadOnly]() As Boolean Implements ObvaNex.Library.IElements(Of TechnicalSpecificationDefinition).[ReadOnly]
        Get
            Return sData.ReadOnly
        End Get
    End Property

    Public Sub Refresh() Implements IElements(Of TechnicalSpecificationDefinition).Refresh
        Try
            sData.Refresh()
            RefreshControlView()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' A refresh that is still running is aborted first, so at most one refresh thread is kept.
    ''' Refresh catches every exception, which keeps an abort or a failure from escaping the
    ''' worker thread.
    ''' </summary>
    Public Sub RefreshAsynch() Implements IElements(Of TechnicalSpecificationDefinition).RefreshAsynch
        If tResfreshAsynch IsNot Nothing Then
            If tResfreshAsynch.IsAlive Then
                tResfreshAsynch.Abort()
            End If
            tResfreshAsynch = Nothing
        End If
        tResfreshAsynch = New System.Threading.Thread(AddressOf Refresh)
        tResfreshAsynch.Start()
    End Sub

    Public ReadOnly Property IsSynch() As Boolean Implements ObvaNex.Library.IElements(Of TechnicalSpecificationDefinition).IsSynch
        Get
            ' True when no refresh thread exists or the thread has ended.
            Return tResfreshAsynch Is Nothing OrElse Not (tResfreshAsynch.IsAlive)
        End Get
    End Property

    Public Sub WaitSynch() Implements IElements(Of TechnicalSpecificationDefinition).WaitSynch
        If tResfreshAsynch IsNot Nothing AndAlso tResfreshAsynch.IsAlive Then
            tResfreshAsynch.Join()
        End If
    End Sub

    Public ReadOnly Property Selections() As ObvaNex.Library.SelectionsDefinition Implements ObvaNex.Library.IElementsSelections(Of TechnicalSpecificationDefinition).Selections
        Get
            Return mSelections
        End Get
    End Property

    Public Function GetSelectionsCOM() As Object Implements IElements(Of TechnicalSpecificationDefinition).GetSelectionsCOM
        Return mSelections
    End Function

    Public Overloads Sub Add(ByVal Code As String) Implements IElements(Of TechnicalSpecificationDefinition).Add
        Add(New TechnicalSpecificationDefinition(mParent, Code, Nothing))
    End Sub

    Public Overloads Sub Add(ByRef NewItem As TechnicalSpecificationDefinition) Implements ObvaNex.Library.IElements(Of TechnicalSpecificationDefinition).Add
        If sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.Attention_4_est_en_cours_lecture_seule)
        If NewItem Is Nothing Then Throw New ExceptionTranslated(Translation.Message.Parametre_0_est_Nothing, "NewItem")
        Dim NewCode As String = NewItem.Code
        Dim mKeys As String() = sData.Keys
        GeneralsMat.AddCode(mKeys, sData.CodeDelimitation, sData.CodeFormat, sData.AutoResizeCodeFormat, NewCode)
        sData.Add(NewCode, NewItem.GetRow)
        SetFolderParameters(GetParentCode(NewCode))
        RefreshControlView()
    End Sub

    Public Overloads Sub Remove(ByVal Code As String) Implements IElements(Of TechnicalSpecificationDefinition).Remove
        If sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.Attention_4_est_en_cours_lecture_seule)
        Dim mKeys As String() = sData.Keys
        If mKeys Is Nothing OrElse mKeys.Length = 0 Then Throw New ExceptionTranslated(Translation.Message.Attention_5_est_vide)
        Dim Result As New List(Of String)
        ' Result gathers every code RemoveCode selects for deletion. It stays empty only when
        ' Code matches nothing.
        GeneralsMat.RemoveCode(sData, mKeys, "Code", Code, Result)
        If Result.Count = 0 Then Throw New ExceptionTranslated(Translation.Message.Attention_1_4_est_introuvable_dans_2, Code)
        ' Links go first so that no work still points to a removed specification.
        SuppressLink(Result)
        sData.Remove(Result.ToArray)
        mSelections.Remove(Code)
        RefreshControlView()
    End Sub

    Public Overloads Sub Remove(ByRef Code As String())
        If sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.Attention_4_est_en_cours_lecture_seule)
        Dim mKeys As String() = sData.Keys
        If mKeys Is Nothing OrElse mKeys.Length = 0 Then Throw New ExceptionTranslated(Translation.Message.Attention_5_est_vide)
        Dim Result As New List(Of String)
        ' All codes are matched against the same snapshot. The error is raised only when none
        ' of them matches; partial matches are removed without notice.
        For cpt As Integer = 0 To Code.Length - 1
            GeneralsMat.RemoveCode(sData, mKeys, "Code", Code(cpt), Result)
        Next
        If Result.Count = 0 Then Throw New ExceptionTranslated(Translation.Message.Attention_1_4_est_introuvable_dans_2, Join(Code, ", "))
        SuppressLink(Result)
        sData.Remove(Result.ToArray)
        mSelections.Remove(Code)
        RefreshControlView()
    End Sub

    Public Overloads Sub Remove(ByRef ThisItem As TechnicalSpecificationDefinition) Implements ObvaNex.Library.IElements(Of TechnicalSpecificationDefinition).Remove
        If ThisItem Is Nothing Then Throw New ExceptionTranslated(Translation.Message.Parametre_0_est_Nothing, "ThisItem")
        Remove(ThisItem.Code)
    End Sub

    Friend Overloads Sub Update(ByVal Code As String, ByVal NameOfColumn As String, ByVal Value As Object)
        If sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.Attention_4_est_en_cours_lecture_seule)
        sData.Update(Code, NameOfColumn, Value)
    End Sub

    Public Sub ChangeCode(ByVal Code As String, ByVal ToCode As String) Implements IElements(Of TechnicalSpecificationDefinition).ChangeCode
        If sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.Attention_4_est_en_cours_lecture_seule)
        Dim mKeys As String() = sData.Keys
        If mKeys Is Nothing OrElse mKeys.Length = 0 Then Throw New ExceptionTranslated(Translation.Message.Attention_5_est_vide)
        Dim Result As New CopyDefinition
        ' Result maps each old code to its new code and holds every code the change moves. An
        ' empty Result means Code was not found.
        GeneralsMat.ChangeCode(mKeys, sData.CodeDelimitation, sData.CodeFormat, sData.AutoResizeCodeFormat, Code, ToCode, Result)
        If Result.Count = 0 Then Throw New ExceptionTranslated(Translation.Message.Attention_1_4_est_introuvable_dans_2, Code)
        mKeys = Result.Keys
        For cpt As Integer = 0 To Result.Count - 1
            Using Filtres As New FiltersDefinition(sData.Columns)
                Filtres.Add(FilterCondition.Obligatoire, "Code", ObvaNex.Library.FilterOperator.Égal_à, mKeys(cpt))
                Using mValues As New ValuesDefinition(sData.Columns)
                    mValues.Add("Code", Result(mKeys(cpt)))
                    ' Rows are renamed one at a time with a filter on the old code.
                    sData.Updates(Filtres, mValues)
                End Using
            End Using
        Next
        ' Links are rewritten only after every row carries its new code.
        UpdateLink(mKeys, Result)
        ' The moved code now sits under ToCode's parent, so that parent becomes a folder.
        SetFolderParameters(GetParentCode(ToCode))
        RefreshControlView()
    End Sub

    Public Sub DuplicateCode(ByVal Code As String, ByVal ToCode As String) Implements IElements(Of TechnicalSpecificationDefinition).DuplicateCode
        If sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.Attention_4_est_en_cours_lecture_seule)
        Dim mKeys As String() = sData.Keys
        If mKeys Is Nothing OrElse mKeys.Length = 0 Then Throw New ExceptionTranslated(Translation.Message.Attention_5_est_vide)
        ' Result maps each source code to the code of its copy. ResultUpdate maps existing
        ' codes that must move to make room.
        Using Result As New CopyDefinition
            Using ResultUpdate As New CopyDefinition
                GeneralsMat.DuplicateCode(mKeys, sData.CodeDelimitation, sData.CodeFormat, sData.AutoResizeCodeFormat, Code, ToCode, Result, ResultUpdate)
                If Result.Count = 0 Then Throw New ExceptionTranslated(Translation.Message.Attention_1_4_est_introuvable_dans_2, Code)
                ' Existing rows are renumbered and their links updated before the copies are
                ' added, so new codes cannot collide with rows still under their old codes.
                If ResultUpdate.Count > 0 Then
                    mKeys = ResultUpdate.Keys
                    For cpt As Integer = 0 To ResultUpdate.Count - 1
                        Using Filtres As New FiltersDefinition(sData.Columns)
                            Filtres.Add(FilterCondition.Obligatoire, "Code", ObvaNex.Library.FilterOperator.Égal_à, mKeys(cpt))
                            Using mValues As New ValuesDefinition(sData.Columns)
                                mValues.Add("Code", ResultUpdate(mKeys(cpt)))
                                sData.Updates(Filtres, mValues)
                            End Using
                        End Using
                    Next
                    UpdateLink(mKeys, ResultUpdate)
                End If
            End Using
            sData.Add(Result)
        End Using
        SetFolderParameters(GetParentCode(ToCode))
        RefreshControlView()
    End Sub

    Public Sub ShiftCode(ByVal Code As String) Implements IElements(Of TechnicalSpecificationDefinition).ShiftCode
        If sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.Attention_4_est_en_cours_lecture_seule)
        Dim mKeys As String() = sData.Keys
        If mKeys Is Nothing OrElse mKeys.Length = 0 Then Throw New ExceptionTranslated(Translation.Message.Attention_5_est_vide)
        Dim Result As New CopyDefinition
        ' Nothing is passed for the second result list, so only the Result entries are renamed
        ' here.
        GeneralsMat.ShiftCode(mKeys, sData.CodeDelimitation, sData.CodeFormat, sData.AutoResizeCodeFormat, Code, Result, Nothing)
        If Result.Count = 0 Then Throw New ExceptionTranslated(Translation.Message.Attention_1_4_est_introuvable_dans_2, Code)
        mKeys = Result.Keys
        For cpt As Integer = 0 To Result.Count - 1
            Using Filtres As New FiltersDefinition(sData.Columns)
                Filtres.Add(FilterCondition.Obligatoire, "Code", ObvaNex.Library.FilterOperator.Égal_à, mKeys(cpt))
                Using mValues As New ValuesDefinition(sData.Columns)
                    mValues.Add("Code", Result(mKeys(cpt)))
                    sData.Updates(Filtres, mValues)
                End Using
            End Using
        Next
        UpdateLink(mKeys, Result)
        RefreshControlView()
    End Sub

    ''' <summary>
    ''' A code that gains a child becomes a folder, and works may no longer link to it.
    ''' An empty Code, meaning top level, does nothing.
    ''' </summary>
    Private Sub SetFolderParameters(ByVal Code As String)
        If Len(Code) > 0 AndAlso mParent.Works IsNot Nothing AndAlso mParent.Works.sDataTechnicalSpecificationsLink IsNot Nothing Then
            Dim Keys As String() = mParent.Works.sDataTechnicalSpecificationsLink.Keys2(Code)
            If Keys IsNot Nothing AndAlso Keys.Length > 0 Then
                mParent.Works.sDataTechnicalSpecificationsLink.Remove2(New String() {Code})
            End If
        End If
    End Sub

    ''' <summary>
    ''' A failure while removing links is raised, so the rows are not removed.
    ''' </summary>
    Private Sub SuppressLink(ByRef Result As List(Of String))
        If mParent.Works IsNot Nothing AndAlso mParent.Works.sDataTechnicalSpecificationsLink IsNot Nothing Then
            mParent.Works.sDataTechnicalSpecificationsLink.Remove2(Result.ToArray)
        End If
    End Sub

    ''' <summary>
    ''' mKeys holds old codes and Result maps each one to its new code. The caller must pass at
    ''' least one key, since mKeys(0) seeds the filter and value entries that are then
    ''' overwritten on every pass.
    ''' </summary>
    Private Sub UpdateLink(ByRef mKeys As String(), ByRef Result As CopyDefinition)
        Dim mtKeys As String() = Nothing
        If mParent.Works IsNot Nothing AndAlso mParent.Works.sDataTechnicalSpecificationsLink IsNot Nothing Then
            Using Filtres As New FiltersDefinition(mParent.Works.sDataTechnicalSpecificationsLink.Columns)
                Filtres.Add(FilterCondition.Facultatif, "CodeTechnicalSpecification", ObvaNex.Library.FilterOperator.Égal_à, mKeys(0))
                Using mValues As New ValuesDefinition(mParent.Works.sDataTechnicalSpecificationsLink.Columns)
                    mValues.Add("CodeTechnicalSpecification", Result.Item(mKeys(0)))
                    For icpt As Integer = 0 To mKeys.Length - 1
                        ' The linked works are read before Updates rewrites them;
                        ' afterwards no link would match the old code.
                        mtKeys = mParent.Works.sDataTechnicalSpecificationsLink.Keys2(mKeys(icpt))
                        If mtKeys IsNot Nothing Then
                            Filtres(0).Value = mKeys(icpt)
                            mValues(0).Value = Result.Item(mKeys(icpt))
                            mParent.Works.sDataTechnicalSpecificationsLink.Updates(Filtres, mValues)
                        End If
                    Next
                End Using
            End Using
        End If
    End Sub

    Public Function GetLayout() As ViewStyle Implements IElements(Of TechnicalSpecificationDefinition).GetLayout
        Dim vStyle As ViewStyle = sData.Layout.Clone
        If vStyle Is Nothing Then
            vStyle = New ViewStyle
        End If
        ' The defaults apply only when the stored layout defines no grid columns, so a saved
        ' layout keeps its own settings.
        If CType(vStyle.Data.Grid, GridStyle).Columns.Count = 0 Then
            vStyle.Data.Grid.BreakByLevel0 = False
            vStyle.Data.Grid.MainData = 3
            vStyle.Data.Grid.SecondaryData = -1
        End If
        Return vStyle
    End Function

    Public Sub SetToControlView(ByRef CView As ControlToView)
        If CView Is Nothing Then Return
        CView.Initialize(sData, mParent.Plugin.ArroundPrice, mParent.Plugin.ArroundQuantity, mParent.Plugin.ArroundRate, mSelections)
        ' A view is registered only once, so each change refreshes it once.
        If mUpdateControlView.IndexOf(CView) < 0 Then mUpdateControlView.Add(CView)
    End Sub

    Public Sub SetToControlView(ByRef CView As Object) Implements ObvaNex.Library.IElements(Of TechnicalSpecificationDefinition).SetToControlView
        SetToControlView(CType(CView, ControlToView))
    End Sub

    Public Sub SetToCollectorView(ByRef CView As CollectorView)
        If CView Is Nothing Then Return
        CView.Initialize(sData, mParent.Plugin.ArroundPrice, mParent.Plugin.ArroundQuantity, mParent.Plugin.ArroundRate, mSelections, mParent.Printer.Document)
        ' A collector view is tracked through its tree view, which is the object that gets
        ' refreshed.
        If mUpdateControlView.IndexOf(CView.GetTreeView) < 0 Then mUpdateControlView.Add(CView.GetTreeView)
    End Sub

    Public Sub SetToCollectorView(ByRef CView As Object) Implements ObvaNex.Library.IElements(Of TechnicalSpecificationDefinition).SetToCollectorView
        SetToCollectorView(CType(CView, CollectorView))
    End Sub

    ''' <summary>
    ''' Registered views refresh themselves. The table and the link table are refreshed directly
    ''' only when no non-null view is registered.
    ''' </summary>
    Protected Friend Sub RefreshControlView()
        Dim Refreshed As Boolean = False
        For Each CView As ControlToView In mUpdateControlView
            If CView IsNot Nothing Then
                Refreshed = True
                CView.Refresh()
            End If
        Next
        If Not Refreshed Then
            If sData IsNot Nothing Then
                sData.Refresh()
            End If
            If mParent.Works IsNot Nothing AndAlso mParent.Works.sDataTechnicalSpecificationsLink IsNot Nothing Then
                mParent.Works.sDataTechnicalSpecificationsLink.Refresh()
            End If
        End If
    End Sub

    Friend Function GetUpdateControlView() As ControlToView() Implements IElements(Of TechnicalSpecificationDefinition).GetUpdateControlView
        Return mUpdateControlView.ToArray
    End Function

    ''' <summary>
    ''' Replaces every registered view. Each one is re-initialised on this list's data and
    ''' selections, then refreshed.
    ''' </summary>
    Friend Sub SetUpdateControlView(ByRef Controls As ControlToView()) Implements ObvaNex.Library.IElements(Of TechnicalSpecificationDefinition).SetUpdateControlView
        mUpdateControlView.Clear()
        If Controls IsNot Nothing AndAlso Controls.Length > 0 Then
            mUpdateControlView.AddRange(Controls)
        End If
        For Each CView As ControlToView In mUpdateControlView
            CView.Initialize(sData, mParent.Plugin.ArroundPrice, mParent.Plugin.ArroundQuantity, mParent.Plugin.ArroundRate, mSelections)
            CView.Refresh()
        Next
    End Sub

    Public Function GetColumns() As Columns Implements IElements(Of TechnicalSpecificationDefinition).GetColumns
        ' Callers always see the Reference, Title, Description, Hidden and HiddenCode columns.
        ' Each one is added only when the table does not already have it.
        Dim Result As New Columns(sData.Columns.NameOfTable)
        For cpt As Integer = 0 To sData.Columns.Count - 1
            Result.Add(sData.Columns(cpt))
        Next
        If Result.IndexOf("Reference") < 0 Then
            Dim Col As New Column()
            Col.Name = "Reference"
            Col.MaxLength = 255
            Col.Type = ColumnTypeDefinition.String
            Result.Add(Col)
        End If
        If Result.IndexOf("Title") < 0 Then
            Dim Col As New Column()
            Col.Name = "Title"
            Col.MaxLength = 255
            Col.Type = ColumnTypeDefinition.String
            Result.Add(Col)
        End If
        If Result.IndexOf("Description") < 0 Then
            Dim Col As New Column()
            Col.Name = "Description"
            Col.MaxLength = -1
            Col.Type = ColumnTypeDefinition.String
            Result.Add(Col)
        End If
        If Result.IndexOf("Hidden") < 0 Then
            Dim Col As New Column
            Col.Name = "Hidden"
            Col.Type = ColumnTypeDefinition.Boolean
            Result.Add(Col)
        End If
        If Result.IndexOf("HiddenCode") < 0 Then
            Dim Col As New Column
            Col.Name = "HiddenCode"
            Col.Type = ColumnTypeDefinition.Boolean
            Result.Add(Col)
        End If
        Return Result
    End Function

    Public Function GetEndCode(ByVal Code As String) As String Implements IElements(Of TechnicalSpecificationDefinition).GetEndCode
        Return Generals.GetEndCode(Code, sData.CodeDelimitation)
    End Function

    Public Function GetFormatedCode(ByVal Code As String) As String Implements IElements(Of TechnicalSpecificationDefinition).GetFormatedCode
        Return Generals.MakeFormatCode(Code, sData)
    End Function

    Public Function GetParentCode(ByVal Code As String) As String Implements IElements(Of TechnicalSpecificationDefinition).GetParentCode
        Return Generals.GetParentCode(Code, sData.CodeDelimitation)
    End Function

End Class
