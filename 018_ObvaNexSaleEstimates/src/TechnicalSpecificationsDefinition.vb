' Keeps the technical specifications of a sale estimate as a COM-visible collection over the table
' in sData, whose rows are keyed by hierarchical codes split into levels by the table's code
' delimiter. Reads are forwarded straight to sData. Each change first checks ReadOnly, then edits
' sData, records UndoRow entries on the parent's Undo, brings the parent's
' estimated-specifications link table into line, and ends with RefreshControlView. Views
' registered in mUpdateControlView share mSelections and are refreshed after each change; when
' none is registered, the tables themselves are refreshed. Refresh can also run on a background
' thread held in tResfreshAsynch, which IsSynch and WaitSynch let callers test or wait for.
Imports ObvaNex.Library
Imports ObvaNex.Library.Translation
Imports ObvaNex.Library.TableViewStyle
Imports ObvaNex.Materials

''' <summary>
''' COM clients reach the class through this attribute; members typed as Object, such as
''' GetSelectionsCOM and the Object overloads of SetToControlView and SetToCollectorView, give them
''' untyped entry points.
''' </summary>
<ComClass()>
Public Class TechnicalSpecificationsDefinition
    Implements IElements(Of TechnicalSpecificationDefinition)

    ''' <summary>
    ''' Backing table that every member reads or writes; Friend, so other types in the assembly can
    ''' use it directly. Dispose sets it to Nothing, so any later member call fails with a null
    ''' reference.
    ''' </summary>
    Friend sData As ITable1

    ''' <summary>
    ''' Owning sale estimate, which supplies Undo, the EstimatedSpecifications link table, the
    ''' Plugin rounding settings and the Printer document used throughout.
    ''' </summary>
    Private mParent As SaleEstimates_Class
    ''' <summary>
    ''' Built over sData in the constructor and handed to every view that is initialized, so all
    ''' views see the same selection.
    ''' </summary>
    Private mSelections As ObvaNex.Library.SelectionsDefinition
    ''' <summary>
    ''' Views refreshed by RefreshControlView after each change; SetToControlView and
    ''' SetToCollectorView add a view only once.
    ''' </summary>
    Private mUpdateControlView As New List(Of ControlToView)

    ''' <summary>
    ''' Thread of the latest RefreshAsynch call; at most one is tracked at a time.
    ''' </summary>
    Private tResfreshAsynch As System.Threading.Thread

    ''' <summary>
    ''' Both arguments are required and throw a translated exception when Nothing; they are stored
    ''' and never reassigned.
    ''' </summary>
    Public Sub New(ByRef Parent As SaleEstimates_Class, ByRef Data As ITable1)
        If Parent Is Nothing Then Throw New ExceptionTranslated(Message.Parametre_0_est_Nothing, "Parent")
        If Data Is Nothing Then Throw New ExceptionTranslated(Message.Parametre_0_est_Nothing, "Data")
        mParent = Parent
        sData = Data
        mSelections = New SelectionsDefinition(sData)
    End Sub

    ''' <summary>
    ''' The refresh thread is stopped first because Refresh reads sData and mUpdateControlView,
    ''' which are cleared just after. Each step checks for Nothing, so a second call does no harm.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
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

    ''' <summary>
    ''' This and the next two format properties are forwarded from sData and passed together to the
    ''' code helpers, for example in GetCodeProperty and ShowCreateTechnicalSpecification.
    ''' </summary>
    Public ReadOnly Property AutoResizeCodeFormat() As Boolean Implements IElements(Of TechnicalSpecificationDefinition).AutoResizeCodeFormat
        Get
            Return sData.AutoResizeCodeFormat
        End Get
    End Property

    Public ReadOnly Property CodeDelimitation() As String Implements IElements(Of TechnicalSpecificationDefinition).CodeDelimitation
        Get
            Return sData.CodeDelimitation
        End Get
    End Property

    Public ReadOnly Property CodeFormat() As String Implements IElements(Of TechnicalSpecificationDefinition).CodeFormat
        Get
            Return sData.CodeFormat
        End Get
    End Property

    Public ReadOnly Property Count() As Integer Implements IElements(Of TechnicalSpecificationDefinition).Count
        Get
            Return sData.Count
        End Get
    End Property

    ''' <summary>
    ''' Builds a Code object from the current key list and the table's delimiter and format
    ''' settings.
    ''' </summary>
    Public Function GetCodeProperty(ByVal Code As String) As ObvaNex.Library.Code Implements IElements(Of TechnicalSpecificationDefinition).GetCodeProperty
        Return New ObvaNex.Library.Code(Keys, Code, CodeDelimitation, CodeFormat, AutoResizeCodeFormat)
    End Function

    Public Function GetKeys(ByVal Filters As FiltersDefinition) As String() Implements IElements(Of TechnicalSpecificationDefinition).GetKeys
        Return sData.GetKeys(Filters)
    End Function

    ''' <summary>
    ''' Array.IndexOf would throw on a Nothing array, so an empty or missing key list returns -1
    ''' first; otherwise the result is the position in sData.Keys, or -1 when the code is absent.
    ''' </summary>
    Public Function IndexOf(ByVal Code As String) As Integer Implements IElements(Of TechnicalSpecificationDefinition).IndexOf
        Dim mKeys As String() = sData.Keys
        If mKeys Is Nothing OrElse mKeys.Length = 0 Then Return -1
        Return Array.IndexOf(mKeys, Code)
    End Function

    ''' <summary>
    ''' A new wrapper is created on each call, and the caller owns it (ShowTechnicalSpecification
    ''' disposes it with Using). An unknown code gives Nothing.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Code As String) As TechnicalSpecificationDefinition Implements IElements(Of TechnicalSpecificationDefinition).Item
        Get
            Dim mRow As Row = sData.Rows(Code)
            If mRow Is Nothing Then Return Nothing
            Return New TechnicalSpecificationDefinition(Me, mRow)
        End Get
    End Property

    ''' <summary>
    ''' The cell is turned to text with ToString; the Double and Integer getters below convert
    ''' through the Generals helpers.
    ''' </summary>
    Public Function GetStringValue(ByVal Code As String, ByVal NameOfColumn As String) As String Implements IElements(Of TechnicalSpecificationDefinition).GetStringValue
        Return sData.Rows(Code, NameOfColumn).ToString
    End Function

    Public Function GetDoubleValue(ByVal Code As String, ByVal NameOfColumn As String) As Double Implements IElements(Of TechnicalSpecificationDefinition).GetDoubleValue
        Return Generals.GetDouble(sData.Rows(Code, NameOfColumn))
    End Function

    Public Function GetIntegerValue(ByVal Code As String, ByVal NameOfColumn As String) As Integer Implements IElements(Of TechnicalSpecificationDefinition).GetIntegerValue
        Return Generals.GetInteger(sData.Rows(Code, NameOfColumn))
    End Function

    Public ReadOnly Property Keys() As String() Implements IElements(Of TechnicalSpecificationDefinition).Keys
        Get
            Return sData.Keys
        End Get
    End Property

    ''' <summary>
    ''' Interface version of Parent, typed as Object; it returns the same field as the public typed
    ''' Parent below.
    ''' </summary>
    Private ReadOnly Property ParentObject() As Object Implements IElements(Of TechnicalSpecificationDefinition).Parent
        Get
            Return mParent
        End Get
    End Property

    Public ReadOnly Property Parent() As SaleEstimates_Class
        Get
            Return mParent
        End Get
    End Property

    Public ReadOnly Property [ReadOnly]() As Boolean Implements IElements(Of TechnicalSpecificationDefinition).[ReadOnly]
        Get
            Return sData.ReadOnly
        End Get
    End Property

    ''' <summary>
    ''' Reloads the table, then the views. Any exception is swallowed, so callers get no failure
    ''' report; on the background thread from RefreshAsynch this also keeps an unhandled exception
    ''' from ending the process.
    ''' </summary>
    Public Sub Refresh() Implements IElements(Of TechnicalSpecificationDefinition).Refresh
        Try
            sData.Refresh()
            RefreshControlView()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Any refresh still running is aborted before a new thread is started on Refresh, so only one
    ''' thread is tracked. The views are then refreshed from that thread.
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

    Public ReadOnly Property IsSynch() As Boolean Implements IElements(Of TechnicalSpecificationDefinition).IsSynch
        Get
            ' True when no refresh thread exists or it has ended.
            Return tResfreshAsynch Is Nothing OrElse Not tResfreshAsynch.IsAlive
        End Get
    End Property

    ''' <summary>
    ''' Blocks until the tracked refresh thread ends; returns at once when there is none or it has
    ''' already ended.
    ''' </summary>
    Public Sub WaitSynch() Implements IElements(Of TechnicalSpecificationDefinition).WaitSynch
        If tResfreshAsynch IsNot Nothing AndAlso tResfreshAsynch.IsAlive Then
            tResfreshAsynch.Join()
        End If
    End Sub

    ''' <summary>
    ''' Same object that GetSelectionsCOM returns; this member implements the selections interface.
    ''' </summary>
    Public ReadOnly Property Selections() As ObvaNex.Library.SelectionsDefinition Implements IElementsSelections(Of TechnicalSpecificationDefinition).Selections
        Get
            Return mSelections
        End Get
    End Property

    Public Function GetSelectionsCOM() As Object Implements IElements(Of TechnicalSpecificationDefinition).GetSelectionsCOM
        Return mSelections
    End Function

    ''' <summary>
    ''' Wraps the code in a new definition with no row and goes through the NewItem overload, so the
    ''' same checks, undo entry and link cleanup apply.
    ''' </summary>
    Public Overloads Sub Add(ByVal Code As String) Implements IElements(Of TechnicalSpecificationDefinition).Add
        Add(New TechnicalSpecificationDefinition(mParent, Code, Nothing))
    End Sub

    ''' <summary>
    ''' Order matters: read-only and null checks, then GeneralsMat.AddCode with the current keys and
    ''' format, then the insert. The undo entry is recorded after the insert because it reads the
    ''' row back from sData. The parent's links are cleared, and finally the views refresh.
    ''' </summary>
    Public Overloads Sub Add(ByRef NewItem As TechnicalSpecificationDefinition) Implements IElements(Of TechnicalSpecificationDefinition).Add
        If sData.ReadOnly Then Throw New ExceptionTranslated(Message.Attention_4_est_en_cours_lecture_seule)
        If NewItem Is Nothing Then Throw New ExceptionTranslated(Message.Parametre_0_est_Nothing, "NewItem")
        Dim NewCode As String = NewItem.Code
        Dim mKeys As String() = sData.Keys
        GeneralsMat.AddCode(mKeys, sData.CodeDelimitation, sData.CodeFormat, sData.AutoResizeCodeFormat, NewCode)
        sData.Add(NewCode, NewItem.GetRow)
        ' The undo entry carries the row as stored, so the add can be undone later.
        mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Add, TableOfSaleEstimates.Name.TechnicalSpecifications, NewCode, sData.Rows(NewCode)))
        ' Once the parent code has a child, SetFolderParameters deletes that parent's rows in the
        ' link table, with undo entries.
        SetFolderParameters(GetParentCode(NewCode))
        RefreshControlView()
    End Sub

    ''' <summary>
    ''' Imports a materials specification together with any missing ancestors. The first loop walks
    ''' up from the nearest ancestor, translating the materials delimiter into this table's
    ''' delimiter and formatting the code. It stops at the first ancestor already present or when no
    ''' parent code is left. For example, materials "1.2.3" with "." here written with "-": "1-2" is
    ''' cloned from materials "1.2" if absent; then "1" is checked the same way.
    ''' </summary>
    Protected Friend Overloads Function Add(ByVal AutoRefreshControl As Boolean, ByRef TechItem As ObvaNex.Materials.TechnicalSpecificationDefinition) As String
        Dim NewCode As String
        Dim ParentCode As String
        ' Snapshot of the keys taken before anything is added; both loops test against this
        ' snapshot.
        Dim mKeys As String() = sData.Keys
        Dim LastCode As String = ""
        ParentCode = Generals.GetParentCode(TechItem.Code, TechItem.Parent.CodeDelimitation)
        NewCode = Generals.MakeFormatCode(ParentCode.Replace(TechItem.Parent.CodeDelimitation, sData.CodeDelimitation), sData)
        ' When the table is empty, mKeys is Nothing and every ancestor counts as missing.
        Do While ParentCode.Length > 0 AndAlso (mKeys Is Nothing OrElse Array.IndexOf(mKeys, NewCode) < 0)
            Using ParentItem As ObvaNex.Materials.TechnicalSpecificationDefinition = TechItem.Parent(ParentCode)
                ' Each ancestor must exist on the materials side; otherwise the import stops with
                ' a not-found error naming that code.
                If ParentItem Is Nothing Then Throw New ExceptionTranslated(Message.Attention_1_4_est_introuvable_dans_2, ParentCode)
                sData.Add(NewCode, ParentItem.GetRow.Clone)
            End Using
            mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Add, TableOfSaleEstimates.Name.TechnicalSpecifications, NewCode, sData.Rows(NewCode)))
            ' LastCode is empty on the first pass, so only the second and later ancestors added
            ' get SetFolderParameters on their new code.
            If LastCode <> "" Then SetFolderParameters(NewCode)
            LastCode = NewCode
            ParentCode = Generals.GetParentCode(ParentCode, TechItem.Parent.CodeDelimitation)
            ' The next local code is taken from the already formatted local code, not re-formatted
            ' from ParentCode.
            NewCode = Generals.GetParentCode(NewCode, CodeDelimitation)
        Loop
        ' The item's own code is translated the same way; while it is taken in the snapshot,
        ' GetNextCode advances it. The code finally used is returned.
        NewCode = Generals.MakeFormatCode(TechItem.Code.Replace(TechItem.Parent.CodeDelimitation, sData.CodeDelimitation), sData)
        Do While mKeys IsNot Nothing AndAlso Array.IndexOf(mKeys, NewCode) >= 0
            NewCode = Generals.GetNextCode(NewCode, sData)
        Loop
        ' The core overload repeats the read-only, empty-code and null checks and records the
        ' item's undo entry.
        Add(AutoRefreshControl, NewCode, TechItem)
        Return NewCode
    End Function

    ''' <summary>
    ''' Late-bound entry point: any object that is not a materials technical specification throws
    ''' with the code in the message.
    ''' </summary>
    Public Overloads Sub Add(ByVal Code As String, ByRef MaterialTechSpecItem As Object)
        If TypeOf MaterialTechSpecItem Is ObvaNex.Materials.TechnicalSpecificationDefinition Then
            Add(True, Code, CType(MaterialTechSpecItem, ObvaNex.Materials.TechnicalSpecificationDefinition))
        Else
            Throw New ExceptionTranslated(Message.Type_incorrect_pour_1, Code)
        End If
    End Sub

    Public Overloads Sub Add(ByVal Code As String, ByRef TechSpecItem As ObvaNex.Materials.TechnicalSpecificationDefinition)
        Add(True, Code, TechSpecItem)
    End Sub

    ''' <summary>
    ''' Core add of a materials item under an explicit code: the item's row is cloned into sData and
    ''' an undo entry is recorded. The parent's links are cleared, and the views refresh only when
    ''' AutoRefreshControl is True; with False, refreshing is left to the caller.
    ''' </summary>
    Protected Friend Overloads Sub Add(ByVal AutoRefreshControl As Boolean, ByVal Code As String, ByRef TechSpecItem As ObvaNex.Materials.TechnicalSpecificationDefinition)
        If sData.ReadOnly Then Throw New ExceptionTranslated(Message.Attention_4_est_en_cours_lecture_seule)
        If Code.Length = 0 Then Throw New ExceptionTranslated(Message.Parametre_0_est_Nothing, "Code")
        If TechSpecItem Is Nothing Then Throw New ExceptionTranslated(Message.Parametre_0_est_Nothing, "TechSpecItem")
        Dim mKeys As String() = sData.Keys
        GeneralsMat.AddCode(mKeys, sData.CodeDelimitation, sData.CodeFormat, sData.AutoResizeCodeFormat, Code)
        sData.Add(Code, TechSpecItem.GetRow.Clone)
        mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Add, TableOfSaleEstimates.Name.TechnicalSpecifications, Code, sData.Rows(Code)))
        SetFolderParameters(GetParentCode(Code))
        If AutoRefreshControl Then RefreshControlView()
    End Sub

    ''' <summary>
    ''' GeneralsMat.RemoveCode fills Result with the codes to delete for Code; an empty Result is a
    ''' not-found error. Link rows are removed before the table rows, then the selection entry, then
    ''' the views refresh.
    ''' </summary>
    Public Overloads Sub Remove(ByVal Code As String) Implements IElements(Of TechnicalSpecificationDefinition).Remove
        If sData.ReadOnly Then Throw New ExceptionTranslated(Message.Attention_4_est_en_cours_lecture_seule)
        Dim mKeys As String() = sData.Keys
        If mKeys Is Nothing OrElse mKeys.Length = 0 Then Throw New ExceptionTranslated(Message.Attention_5_est_vide)
        Dim Result As New List(Of String)
        GeneralsMat.RemoveCode(sData, mKeys, "Code", Code, Result)
        If Result.Count = 0 Then Throw New ExceptionTranslated(Message.Attention_1_4_est_introuvable_dans_2, Code)
        SuppressLink(Result)
        sData.Remove(Result.ToArray)
        mSelections.Remove(Code)
        RefreshControlView()
    End Sub

    ''' <summary>
    ''' Every code adds to the same Result, so the not-found error comes only when none matched. For
    ''' example, {"1","9"} where only "1" exists still removes what "1" matched; when none match,
    ''' the message lists all of them joined with ", ".
    ''' </summary>
    Public Overloads Sub Remove(ByRef Code As String())
        If sData.ReadOnly Then Throw New ExceptionTranslated(Message.Attention_4_est_en_cours_lecture_seule)
        Dim mKeys As String() = sData.Keys
        If mKeys Is Nothing OrElse mKeys.Length = 0 Then Throw New ExceptionTranslated(Message.Attention_5_est_vide)
        Dim Result As New List(Of String)
        For cpt As Integer = 0 To Code.Length - 1
            GeneralsMat.RemoveCode(sData, mKeys, "Code", Code(cpt), Result)
        Next
        If Result.Count = 0 Then Throw New ExceptionTranslated(Message.Attention_1_4_est_introuvable_dans_2, Join(Code, ", "))
        SuppressLink(Result)
        sData.Remove(Result.ToArray)
        mSelections.Remove(Code)
        RefreshControlView()
    End Sub

    ''' <summary>
    ''' Removes by the item's code through the single-code overload.
    ''' </summary>
    Public Overloads Sub Remove(ByRef ThisItem As TechnicalSpecificationDefinition) Implements IElements(Of TechnicalSpecificationDefinition).Remove
        If ThisItem Is Nothing Then Throw New ExceptionTranslated(Message.Parametre_0_est_Nothing, "ThisItem")
        Remove(ThisItem.Code)
    End Sub

    ''' <summary>
    ''' The Update overloads and Updates write straight to sData after the read-only check; they
    ''' record no undo entry and refresh no view, so the caller must refresh.
    ''' </summary>
    Friend Overloads Sub Update(ByVal Code As String, ByVal NameOfColumn As String, ByVal Value As Object)
        If sData.ReadOnly Then Throw New ExceptionTranslated(Message.Attention_4_est_en_cours_lecture_seule)
        sData.Update(Code, NameOfColumn, Value)
    End Sub

    Friend Overloads Sub Update(ByVal Code As String, ByRef Value As ValuesDefinition)
        If sData.ReadOnly Then Throw New ExceptionTranslated(Message.Attention_4_est_en_cours_lecture_seule)
        sData.Update(Code, Value)
    End Sub

    Friend Sub Updates(ByRef Filtre As FiltersDefinition, ByVal Values As ValuesDefinition)
        If sData.ReadOnly Then Throw New ExceptionTranslated(Message.Attention_4_est_en_cours_lecture_seule)
        sData.Updates(Filtre, Values)
    End Sub

    ''' <summary>
    ''' GeneralsMat.ChangeCode fills Result as a map from each old code (its Keys) to its new code
    ''' (Result(old)). Each old code is rewritten by a filtered update on the Code column, with an
    ''' UpdateCode undo entry holding the new code, the column and the old code. Then the links are
    ''' remapped, the new parent's links cleared, and the views refreshed.
    ''' </summary>
    Public Sub ChangeCode(ByVal Code As String, ByVal ToCode As String) Implements IElements(Of TechnicalSpecificationDefinition).ChangeCode
        If sData.ReadOnly Then Throw New ExceptionTranslated(Message.Attention_4_est_en_cours_lecture_seule)
        Dim mKeys As String() = sData.Keys
        If mKeys Is Nothing OrElse mKeys.Length = 0 Then Throw New ExceptionTranslated(Message.Attention_5_est_vide)
        Dim Result As New CopyDefinition
        GeneralsMat.ChangeCode(mKeys, sData.CodeDelimitation, sData.CodeFormat, sData.AutoResizeCodeFormat, Code, ToCode, Result)
        If Result.Count = 0 Then Throw New ExceptionTranslated(Message.Attention_1_4_est_introuvable_dans_2, Code)
        ' From here mKeys holds the old codes being renamed, not the whole table.
        mKeys = Result.Keys
        For cpt As Integer = 0 To Result.Count - 1
            Using Filtres As New FiltersDefinition(sData.Columns)
                Filtres.Add(FilterCondition.Obligatoire, "Code", ObvaNex.Library.FilterOperator.Égal_à, mKeys(cpt))
                Using mValues As New ValuesDefinition(sData.Columns)
                    mValues.Add("Code", Result(mKeys(cpt)))
                    ' The undo entry is recorded before the update, while the old code still
                    ' exists.
                    mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.UpdateCode, TableOfSaleEstimates.Name.TechnicalSpecifications, Result(mKeys(cpt)), "Code", mKeys(cpt)))
                    sData.Updates(Filtres, mValues)
                End Using
            End Using
        Next
        UpdateLink(mKeys, Result)
        SetFolderParameters(GetParentCode(ToCode))
        RefreshControlView()
    End Sub

    ''' <summary>
    ''' GeneralsMat.DuplicateCode fills two maps. ResultUpdate holds existing codes to rename,
    ''' applied first with the same filtered update, undo entries and link remapping as ChangeCode.
    ''' Result maps each source code to its copy's code, and the copies are inserted only after
    ''' those renames.
    ''' </summary>
    Public Sub DuplicateCode(ByVal Code As String, ByVal ToCode As String) Implements IElements(Of TechnicalSpecificationDefinition).DuplicateCode
        If sData.ReadOnly Then Throw New ExceptionTranslated(Message.Attention_4_est_en_cours_lecture_seule)
        Dim mKeys As String() = sData.Keys
        If mKeys Is Nothing OrElse mKeys.Length = 0 Then Throw New ExceptionTranslated(Message.Attention_5_est_vide)
        Using Result As New CopyDefinition
            Using ResultUpdate As New CopyDefinition
                GeneralsMat.DuplicateCode(mKeys, sData.CodeDelimitation, sData.CodeFormat, sData.AutoResizeCodeFormat, Code, ToCode, Result, ResultUpdate)
                If Result.Count = 0 Then Throw New ExceptionTranslated(Message.Attention_1_4_est_introuvable_dans_2, Code)
                If ResultUpdate.Count > 0 Then
                    mKeys = ResultUpdate.Keys
                    For cpt As Integer = 0 To ResultUpdate.Count - 1
                        Using Filtres As New FiltersDefinition(sData.Columns)
                            Filtres.Add(FilterCondition.Obligatoire, "Code", ObvaNex.Library.FilterOperator.Égal_à, mKeys(cpt))
                            Using mValues As New ValuesDefinition(sData.Columns)
                                mValues.Add("Code", ResultUpdate(mKeys(cpt)))
                                mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.UpdateCode, TableOfSaleEstimates.Name.TechnicalSpecifications, ResultUpdate(mKeys(cpt)), "Code", mKeys(cpt)))
                                sData.Updates(Filtres, mValues)
                            End Using
                        End Using
                    Next
                    UpdateLink(mKeys, ResultUpdate)
                End If
            End Using
            ' Inserts the copies described by Result in one call; undo entries follow, reading
            ' each inserted row back by its new code.
            sData.Add(Result)
            mKeys = Result.Keys
            Dim mRows As Row
            For cpt As Integer = 0 To mKeys.Length - 1
                ' Result.Item(source) is the copy's code, so the lookup finds the row just
                ' inserted.
                mRows = sData.Rows(Result.Item(mKeys(cpt)))
                mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Add, TableOfSaleEstimates.Name.TechnicalSpecifications, Result.Item(mKeys(cpt)), mRows))
            Next
        End Using
        SetFolderParameters(GetParentCode(ToCode))
        RefreshControlView()
    End Sub

    ''' <summary>
    ''' Same old-to-new rewrite as ChangeCode, but from GeneralsMat.ShiftCode with a Nothing last
    ''' argument, and with no SetFolderParameters call afterwards.
    ''' </summary>
    Public Sub ShiftCode(ByVal Code As String) Implements IElements(Of TechnicalSpecificationDefinition).ShiftCode
        If sData.ReadOnly Then Throw New ExceptionTranslated(Message.Attention_4_est_en_cours_lecture_seule)
        Dim mKeys As String() = sData.Keys
        If mKeys Is Nothing OrElse mKeys.Length = 0 Then Throw New ExceptionTranslated(Message.Attention_5_est_vide)
        Dim Result As New CopyDefinition
        GeneralsMat.ShiftCode(mKeys, sData.CodeDelimitation, sData.CodeFormat, sData.AutoResizeCodeFormat, Code, Result, Nothing)
        If Result.Count = 0 Then Throw New ExceptionTranslated(Message.Attention_1_4_est_introuvable_dans_2, Code)
        mKeys = Result.Keys
        For cpt As Integer = 0 To Result.Count - 1
            Using Filtres As New FiltersDefinition(sData.Columns)
                Filtres.Add(FilterCondition.Obligatoire, "Code", ObvaNex.Library.FilterOperator.Égal_à, mKeys(cpt))
                Using mValues As New ValuesDefinition(sData.Columns)
                    mValues.Add("Code", Result(mKeys(cpt)))
                    mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.UpdateCode, TableOfSaleEstimates.Name.TechnicalSpecifications, Result(mKeys(cpt)), "Code", mKeys(cpt)))
                    sData.Updates(Filtres, mValues)
                End Using
            End Using
        Next
        UpdateLink(mKeys, Result)
        RefreshControlView()
    End Sub

    ''' <summary>
    ''' Does nothing when Code is empty or the link table is missing. Keys2(Code) gives the first
    ''' keys of the link rows whose specification key is Code. Each row gets a Delete undo entry,
    ''' then one Remove2 call deletes them all; for example, Code "1" linked from "A" and "B" gives
    ''' two undo entries and Remove2({"1"}).
    ''' </summary>
    Private Sub SetFolderParameters(ByVal Code As String)
        If Len(Code) > 0 AndAlso mParent.EstimatedSpecifications IsNot Nothing AndAlso mParent.EstimatedSpecifications.sDataTechnicalSpecificationsLink IsNot Nothing Then
            Dim Keys As String() = mParent.EstimatedSpecifications.sDataTechnicalSpecificationsLink.Keys2(Code)
            If Keys IsNot Nothing AndAlso Keys.Length > 0 Then
                For cpt As Integer = 0 To Keys.Length - 1
                    mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Delete, TableOfSaleEstimates.Name.EstimatedSpecifications, TableOfSaleEstimates.Name.TechnicalSpecifications, Keys(cpt), Code, "", mParent.EstimatedSpecifications.sDataTechnicalSpecificationsLink.Rows(Keys(cpt), Code)))
                Next
                mParent.EstimatedSpecifications.sDataTechnicalSpecificationsLink.Remove2(New String() {Code})
            End If
        End If
    End Sub

    ''' <summary>
    ''' Removes the link rows of every deleted code by their specification key. Errors are swallowed
    ''' so the row removal in Remove still runs, and no undo entry is written here.
    ''' </summary>
    Private Sub SuppressLink(ByRef Result As List(Of String))
        If mParent.EstimatedSpecifications IsNot Nothing AndAlso mParent.EstimatedSpecifications.sDataTechnicalSpecificationsLink IsNot Nothing Then
            Try
                mParent.EstimatedSpecifications.sDataTechnicalSpecificationsLink.Remove2(Result.ToArray)
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Remaps link rows from old to new specification codes. A single filter and value set are
    ''' built on CodeTechnicalSpecification, then reused for each old code by overwriting Filtres(0)
    ''' and mValues(0). mKeys(0) is read on setup, so callers pass it only after checking the map is
    ''' non-empty.
    ''' </summary>
    Private Sub UpdateLink(ByRef mKeys As String(), ByRef Result As CopyDefinition)
        Dim mtKeys As String() = Nothing
        Dim mRows As Row = Nothing
        If mParent.EstimatedSpecifications IsNot Nothing AndAlso mParent.EstimatedSpecifications.sDataTechnicalSpecificationsLink IsNot Nothing Then
            Using Filtres As New FiltersDefinition(mParent.EstimatedSpecifications.sDataTechnicalSpecificationsLink.Columns)
                Filtres.Add(FilterCondition.Facultatif, "CodeTechnicalSpecification", ObvaNex.Library.FilterOperator.Égal_à, mKeys(0))
                Using mValues As New ValuesDefinition(mParent.EstimatedSpecifications.sDataTechnicalSpecificationsLink.Columns)
                    mValues.Add("CodeTechnicalSpecification", Result.Item(mKeys(0)))
                    For icpt As Integer = 0 To mKeys.Length - 1
                        mtKeys = mParent.EstimatedSpecifications.sDataTechnicalSpecificationsLink.Keys2(mKeys(icpt))
                        ' Old codes with no link rows give Nothing from Keys2 and are skipped
                        ' without an update.
                        If mtKeys IsNot Nothing Then
                            Filtres(0).Value = mKeys(icpt)
                            mValues(0).Value = Result.Item(mKeys(icpt))
                            mParent.EstimatedSpecifications.sDataTechnicalSpecificationsLink.Updates(Filtres, mValues)
                            For jcpt As Integer = 0 To mtKeys.Length - 1
                                ' For each link row, a fresh Row holds the link's own code and the
                                ' old specification code, so the UpdateCode undo entry can restore
                                ' it.
                                mRows = New Row()
                                mRows.Add("Code", mtKeys(jcpt))
                                mRows.Add("CodeTechnicalSpecification", mKeys(icpt))
                                mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.UpdateCode, TableOfSaleEstimates.Name.EstimatedSpecifications, TableOfSaleEstimates.Name.TechnicalSpecifications, mtKeys(jcpt), Result.Item(mKeys(icpt)), "", mRows))
                            Next
                        End If
                    Next
                End Using
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Opens the modify dialog for the code. On OK it returns the code typed in txtCode; otherwise
    ''' it returns the input unchanged, as it also does for an unknown code. Errors are shown in an
    ''' exclamation message box and not rethrown.
    ''' </summary>
    Public Function ShowTechnicalSpecification(ByVal Code As String) As String
        Try
            Using ThisTechnicalSpecification As TechnicalSpecificationDefinition = Item(Code)
                If ThisTechnicalSpecification IsNot Nothing Then
                    Using FormTechnicalSpecification As New frmTechnicalSpecification(mParent, Library.frmIProperty.enMode.Modify, ThisTechnicalSpecification.IsFolder)
                        FormTechnicalSpecification.SetValues(ThisTechnicalSpecification, False)
                        If FormTechnicalSpecification.ShowDialog() = Windows.Forms.DialogResult.OK Then
                            Code = FormTechnicalSpecification.txtCode.Text
                        End If
                        FormTechnicalSpecification.Close()
                    End Using
                End If
            End Using
        Catch ex As Exception
            GeneralsMat.SendMessageBox(mParent, MsgBoxStyle.Exclamation, ex)
        End Try
        Return Code
    End Function

    ''' <summary>
    ''' Proposes a free code for a new specification and opens the create dialog. An empty table or
    ''' an empty CodeParent seeds GetNextCode with "0" at the top level; otherwise the seed is
    ''' CodeParent, the delimiter and "0". Returns the definition's code on OK, or "" on cancel or
    ''' error.
    ''' </summary>
    Public Function ShowCreateTechnicalSpecification(ByVal CodeParent As String) As String
        Dim Code As String = ""
        Try
            Dim CodeTechnicalSpecification As String = ""

            ' When the table is empty, CodeParent is ignored and the proposal starts at the top
            ' level.
            If Count = 0 Then
                CodeTechnicalSpecification = Generals.GetNextCode("0", CodeDelimitation, CodeFormat, AutoResizeCodeFormat, True)
            Else
                If CodeParent.Length > 0 Then
                    CodeTechnicalSpecification = Generals.GetNextCode(CodeParent & CodeDelimitation & "0", CodeDelimitation, CodeFormat, AutoResizeCodeFormat, True)
                Else
                    CodeTechnicalSpecification = Generals.GetNextCode("0", CodeDelimitation, CodeFormat, AutoResizeCodeFormat, True)
                End If
            End If
            Dim Keys As String() = Me.Keys
            If Keys IsNot Nothing Then
                ' Advances the proposal until it is no longer an existing key.
                Do While Array.IndexOf(Keys, CodeTechnicalSpecification) >= 0
                    CodeTechnicalSpecification = Generals.GetNextCode(CodeTechnicalSpecification, CodeDelimitation, CodeFormat, AutoResizeCodeFormat, True)
                Loop
            End If

            Using mTechnicalSpecification As New TechnicalSpecificationDefinition(mParent, CodeTechnicalSpecification, Nothing)
                If mTechnicalSpecification Is Nothing Then Throw New ExceptionTranslated(Message.Erreur_interne_1)
                Using IHM_TechnicalSpecification As New frmTechnicalSpecification(mParent, Library.frmIProperty.enMode.Create, False)
                    IHM_TechnicalSpecification.SetValues(mTechnicalSpecification, False)
                    If IHM_TechnicalSpecification.ShowDialog = Windows.Forms.DialogResult.OK Then
                        Code = mTechnicalSpecification.Code
                    End If
                    IHM_TechnicalSpecification.Close()
                End Using
            End Using
        Catch ex As Exception
            ' Errors are shown as a critical message box, and the method still returns "".
            GeneralsMat.SendMessageBox(mParent, MsgBoxStyle.Critical, ex)
        End Try
        Return Code
    End Function

    ''' <summary>
    ''' Works on a clone of the table's layout, or a new ViewStyle when there is none. The grid
    ''' defaults below apply only when no grid columns are configured, so a saved layout is kept as
    ''' is.
    ''' </summary>
    Public Function GetLayout() As ViewStyle Implements IElements(Of TechnicalSpecificationDefinition).GetLayout
        Dim vStyle As ViewStyle = sData.Layout.Clone
        If vStyle Is Nothing Then
            vStyle = New ViewStyle
        End If
        If CType(vStyle.Data.Grid, GridStyle).Columns.Count = 0 Then
            vStyle.Data.Grid.BreakByLevel0 = False
            vStyle.Data.Grid.MainData = 3
            vStyle.Data.Grid.SecondaryData = -1
        End If
        Return vStyle
    End Function

    ''' <summary>
    ''' Hands the view the table, the plugin's Arround settings and the shared selections; a Nothing
    ''' view is ignored and no view is registered twice.
    ''' </summary>
    Public Sub SetToControlView(ByRef CView As ControlToView)
        If CView Is Nothing Then Return
        CView.Initialize(sData, mParent.Plugin.ArroundPrice, mParent.Plugin.ArroundQuantity, mParent.Plugin.ArroundRate, mSelections)
        If mUpdateControlView.IndexOf(CView) < 0 Then mUpdateControlView.Add(CView)
    End Sub

    Public Sub SetToControlView(ByRef CView As Object) Implements IElements(Of TechnicalSpecificationDefinition).SetToControlView
        SetToControlView(CType(CView, ControlToView))
    End Sub

    ''' <summary>
    ''' Same as SetToControlView but also passes the printer document. The collector's tree view is
    ''' the one registered for refreshes.
    ''' </summary>
    Public Sub SetToCollectorView(ByRef CView As CollectorView)
        If CView Is Nothing Then Return
        CView.Initialize(sData, mParent.Plugin.ArroundPrice, mParent.Plugin.ArroundQuantity, mParent.Plugin.ArroundRate, mSelections, mParent.Printer.Document)
        If mUpdateControlView.IndexOf(CView.GetTreeView) < 0 Then mUpdateControlView.Add(CView.GetTreeView)
    End Sub

    Public Sub SetToCollectorView(ByRef CView As Object) Implements IElements(Of TechnicalSpecificationDefinition).SetToCollectorView
        SetToCollectorView(CType(CView, CollectorView))
    End Sub

    ''' <summary>
    ''' Refreshes every registered non-null view. When none was refreshed (no views, or only Nothing
    ''' entries), sData and the link table are refreshed directly so the data is still reloaded.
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
            If mParent.EstimatedSpecifications IsNot Nothing AndAlso mParent.EstimatedSpecifications.sDataTechnicalSpecificationsLink IsNot Nothing Then
                mParent.EstimatedSpecifications.sDataTechnicalSpecificationsLink.Refresh()
            End If
        End If
    End Sub

    ''' <summary>
    ''' List.ToArray returns a new array, so changing it does not change the registered views.
    ''' </summary>
    Friend Function GetUpdateControlView() As ControlToView() Implements IElements(Of TechnicalSpecificationDefinition).GetUpdateControlView
        Return mUpdateControlView.ToArray
    End Function

    ''' <summary>
    ''' Replaces the registered views; Nothing or an empty array just clears them. Each new view is
    ''' initialized like in SetToControlView and refreshed at once.
    ''' </summary>
    Friend Sub SetUpdateControlView(ByRef Controls As ControlToView()) Implements IElements(Of TechnicalSpecificationDefinition).SetUpdateControlView
        mUpdateControlView.Clear()
        If Controls IsNot Nothing AndAlso Controls.Length > 0 Then
            mUpdateControlView.AddRange(Controls)
        End If
        For Each CView As ControlToView In mUpdateControlView
            CView.Initialize(sData, mParent.Plugin.ArroundPrice, mParent.Plugin.ArroundQuantity, mParent.Plugin.ArroundRate, mSelections)
            CView.Refresh()
        Next
    End Sub

    ''' <summary>
    ''' Copies the table's columns into a new list and appends Reference, Title, Description, Hidden
    ''' and HiddenCode only when missing; sData's own columns are not changed.
    ''' </summary>
    Public Function GetColumns() As Columns Implements IElements(Of TechnicalSpecificationDefinition).GetColumns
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

    ''' <summary>
    ''' Uses the table's delimiter; every add, rename and duplicate relies on it to find the parent
    ''' whose links SetFolderParameters clears.
    ''' </summary>
    Public Function GetParentCode(ByVal Code As String) As String Implements IElements(Of TechnicalSpecificationDefinition).GetParentCode
        Return Generals.GetParentCode(Code, sData.CodeDelimitation)
    End Function

End Class
