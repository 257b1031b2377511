' Wraps an ITable1 of building contract lines for a Materials_Class parent and exposes it through
' the IElements collection contract and the COM interface _BuildingContractDefinition. Reads go
' straight to the table, and every edit first checks the table's ReadOnly flag. Add, Remove,
' ChangeCode, DuplicateCode and ShiftCode let GeneralsMat work out the affected codes, apply them
' to the table, update the BuildingContract_CodeAffected links in the parent's Works table where
' codes are removed or renamed, and end with RefreshControlView. The views in mUpdateControlView
' share this table and mSelections, and a single thread held in tResfreshAsynch runs Refresh in
' the background.
Option Explicit On
Option Strict On
Imports System.Threading

Imports ObvaNex.Library


''' <summary>
''' The ComClass attribute exposes the class to COM, which is why several members have Object-typed
''' twins such as SetToControlView(Object) and GetSelectionsCOM.
''' </summary>
<Microsoft.VisualBasic.ComClass()> Public Class BuildingContractDefinition
        Implements _BuildingContractDefinition
        Implements ObvaNex.Library.IElements(Of BuildingContract_Line)
        Implements System.IDisposable

#Region " Variables "

    ''' <summary>
    ''' Owning materials object; the Works table that link updates rewrite and the Plugin and
    ''' Printer settings passed to views both come from here.
    ''' </summary>
    Private mParent As Materials_Class
    ''' <summary>
    ''' Background thread started by RefreshAsynch; while it is Nothing or finished, IsSynch reports
    ''' True.
    ''' </summary>
    Private tResfreshAsynch As Thread
    ''' <summary>
    ''' Every data operation of this class goes through this table, and it is Friend so other
    ''' classes in the assembly can reach it the same way this class reaches Works.sData.
    ''' </summary>
    Friend sData As ITable1

    ''' <summary>
    ''' Views refreshed after each structural edit; registration checks IndexOf so a view is held at
    ''' most once.
    ''' </summary>
    Private mUpdateControlView As List(Of ControlToView)

    ''' <summary>
    ''' Selection set built over the same table; codes removed from the table are removed here too.
    ''' </summary>
    Private mSelections As SelectionsDefinition

#End Region
#Region " New "

    ''' <summary>
    ''' Both arguments are required, and each Nothing raises ParameterIsNothing naming the argument.
    ''' mSelections is built last because it needs sData already assigned.
    ''' </summary>
    Public Sub New(ByRef Parent As Materials_Class, ByRef Data As ITable1)
        If Parent Is Nothing Then Throw New ExceptionTranslated(Translation.Message.ParameterIsNothing, New Object() {"Parent"})
        If Data Is Nothing Then Throw New ExceptionTranslated(Translation.Message.ParameterIsNothing, New Object() {"Data"})

        Me.mParent = Parent

        Me.sData = Data
        Me.mUpdateControlView = New List(Of ControlToView)

        Me.mSelections = New SelectionsDefinition(Me.sData)
    End Sub

#End Region
#Region " Dispose "

    ''' <summary>
    ''' The background refresh is stopped first because that thread's Refresh reads sData and
    ''' mUpdateControlView, which are cleared below.
    ''' </summary>
    Public Sub Dispose() Implements _BuildingContractDefinition.Dispose, System.IDisposable.Dispose

        If Not tResfreshAsynch Is Nothing Then
            If tResfreshAsynch.IsAlive Then tResfreshAsynch.Abort()
            tResfreshAsynch = Nothing
            End If

        If Not mUpdateControlView Is Nothing Then
            mUpdateControlView.Clear()
            mUpdateControlView = Nothing
            End If

        If Not mSelections Is Nothing Then
            ' Selections are disposed because New created them; registered views are only dropped
            ' from the list, not disposed, since callers supplied them.
            mSelections.Dispose()
            mSelections = Nothing
            End If

        sData = Nothing
        mParent = Nothing

        System.GC.SuppressFinalize(Me)
    End Sub

#End Region
#Region " Params "

    Public ReadOnly Property CodeDelimitation() As String Implements _BuildingContractDefinition.CodeDelimitation, ObvaNex.Library.IElements(Of BuildingContract_Line).CodeDelimitation
        Get
            Return sData.CodeDelimitation
        End Get
    End Property

    Public ReadOnly Property CodeFormat() As String Implements _BuildingContractDefinition.CodeFormat, ObvaNex.Library.IElements(Of BuildingContract_Line).CodeFormat
        Get
            Return sData.CodeFormat
        End Get
    End Property

    Public ReadOnly Property Count() As Integer Implements _BuildingContractDefinition.Count, ObvaNex.Library.IElements(Of BuildingContract_Line).Count
        Get
            Return sData.Count
        End Get
    End Property

    ''' <summary>
    ''' Builds a Code object from a snapshot of the current keys plus the table's delimiter, format
    ''' and auto-resize setting.
    ''' </summary>
    Public Function GetCodeProperty(ByVal Code As String) As Code Implements _BuildingContractDefinition.GetCodeProperty, ObvaNex.Library.IElements(Of BuildingContract_Line).GetCodeProperty
        Return New Code(Me.Keys, Code, Me.CodeDelimitation, Me.CodeFormat, Me.AutoResizeCodeFormat)
    End Function

    Public Function GetKeys(ByVal Filters As FiltersDefinition) As String() Implements _BuildingContractDefinition.GetKeys, ObvaNex.Library.IElements(Of BuildingContract_Line).GetKeys
        Return Me.sData.GetKeys(Filters)
    End Function

    ''' <summary>
    ''' Returns -1 both when the table has no keys and when Code is absent; matching is exact,
    ''' through Array.IndexOf.
    ''' </summary>
    Public Function IndexOf(ByVal Code As String) As Integer Implements _BuildingContractDefinition.IndexOf, ObvaNex.Library.IElements(Of BuildingContract_Line).IndexOf
        Dim mKeys As String() = Me.Keys
        If mKeys Is Nothing OrElse mKeys.Length = 0 Then Return -1
        Return Array.IndexOf(mKeys, Code)
    End Function

    ''' <summary>
    ''' Each access creates a new BuildingContract_Line around the row, so two reads of the same
    ''' code give two objects; a missing row yields Nothing rather than an exception.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Code As String) As BuildingContract_Line Implements _BuildingContractDefinition.Item, ObvaNex.Library.IElements(Of BuildingContract_Line).Item
        Get
            Dim sTmp As Row = Me.sData.Rows(Code)
            If sTmp Is Nothing Then Return Nothing
            Return New BuildingContract_Line(Me, sTmp)
        End Get
    End Property

    ''' <summary>
    ''' Returns the cell value converted with ToString; no type check is made on the column.
    ''' </summary>
    Public Function GetStringValue(ByVal Code As String, ByVal NameOfColumn As String) As String Implements _BuildingContractDefinition.GetStringValue, ObvaNex.Library.IElements(Of BuildingContract_Line).GetStringValue
        Return Me.sData.Rows(Code, NameOfColumn).ToString
    End Function

    ''' <summary>
    ''' Conversion of the raw cell is left to Generals.GetDouble, as GetIntegerValue leaves it to
    ''' Generals.GetInteger.
    ''' </summary>
    Public Function GetDoubleValue(ByVal Code As String, ByVal NameOfColumn As String) As Double Implements _BuildingContractDefinition.GetDoubleValue, ObvaNex.Library.IElements(Of BuildingContract_Line).GetDoubleValue
        Return ObvaNex.Library.Generals.GetDouble(Me.sData.Rows(Code, NameOfColumn))
    End Function

    Public Function GetIntegerValue(ByVal Code As String, ByVal NameOfColumn As String) As Integer Implements _BuildingContractDefinition.GetIntegerValue, ObvaNex.Library.IElements(Of BuildingContract_Line).GetIntegerValue
        Return ObvaNex.Library.Generals.GetInteger(Me.sData.Rows(Code, NameOfColumn))
    End Function

    Public ReadOnly Property Keys() As String() Implements _BuildingContractDefinition.Keys, ObvaNex.Library.IElements(Of BuildingContract_Line).Keys
        Get
            Return Me.sData.Keys
        End Get
    End Property

    ''' <summary>
    ''' Private implementation of IElements.Parent, typed Object for the generic interface; Parent
    ''' below returns the same field strongly typed.
    ''' </summary>
    Private ReadOnly Property ParentExtern() As Object Implements ObvaNex.Library.IElements(Of BuildingContract_Line).Parent
        Get
            Return Me.mParent
        End Get
    End Property

    Public ReadOnly Property Parent() As Materials_Class Implements _BuildingContractDefinition.Parent
        Get
            Return Me.mParent
        End Get
    End Property

    Public ReadOnly Property [ReadOnly]() As Boolean Implements _BuildingContractDefinition.[ReadOnly], ObvaNex.Library.IElements(Of BuildingContract_Line).[ReadOnly]
        Get
            Return Me.sData.ReadOnly
        End Get
    End Property

    ''' <summary>
    ''' Reloads the table, then the views. Any exception is caught and dropped, which also keeps the
    ''' thread started by RefreshAsynch from ending with an unhandled exception.
    ''' </summary>
    Public Sub Refresh() Implements _BuildingContractDefinition.Refresh, ObvaNex.Library.IElements(Of BuildingContract_Line).Refresh
        Try
            Me.sData.Refresh()
            Me.RefreshControlView()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Keeps at most one background refresh: a running one is stopped and replaced. The call
    ''' returns at once; use IsSynch or WaitSynch to learn when the data is current.
    ''' </summary>
    Public Sub RefreshAsynch() Implements _BuildingContractDefinition.RefreshAsynch, ObvaNex.Library.IElements(Of BuildingContract_Line).RefreshAsynch
        If Not Me.tResfreshAsynch Is Nothing Then
            If Me.tResfreshAsynch.IsAlive Then Me.tResfreshAsynch.Abort()
            Me.tResfreshAsynch = Nothing
        End If

        Me.tResfreshAsynch = New Thread(AddressOf Me.Refresh)
        Me.tResfreshAsynch.Start()
    End Sub

    ''' <summary>
    ''' True when no background refresh was ever started or the last one has finished.
    ''' </summary>
    Public ReadOnly Property IsSynch() As Boolean Implements _BuildingContractDefinition.IsSynch, ObvaNex.Library.IElements(Of BuildingContract_Line).IsSynch
        Get
            Return Me.tResfreshAsynch Is Nothing OrElse Not Me.tResfreshAsynch.IsAlive
        End Get
    End Property

    ''' <summary>
    ''' Blocks the caller until the current background refresh ends; returns at once when none is
    ''' running.
    ''' </summary>
    Public Sub WaitSynch() Implements _BuildingContractDefinition.WaitSynch, ObvaNex.Library.IElements(Of BuildingContract_Line).WaitSynch
        If Not Me.tResfreshAsynch Is Nothing AndAlso Me.tResfreshAsynch.IsAlive Then
            Me.tResfreshAsynch.Join()
        End If
    End Sub

    Public ReadOnly Property AutoResizeCodeFormat() As Boolean Implements _BuildingContractDefinition.AutoResizeCodeFormat, ObvaNex.Library.IElements(Of BuildingContract_Line).AutoResizeCodeFormat
        Get
            Return Me.sData.AutoResizeCodeFormat
        End Get
    End Property

    Public ReadOnly Property Selections() As SelectionsDefinition Implements ObvaNex.Library.IElementsSelections(Of BuildingContract_Line).Selections
        Get
            Return Me.mSelections
        End Get
    End Property
    ''' <summary>
    ''' Same object as Selections, typed Object for COM callers.
    ''' </summary>
    Public Function GetSelectionsCOM() As Object Implements _BuildingContractDefinition.GetSelectionsCOM, ObvaNex.Library.IElements(Of BuildingContract_Line).GetSelectionsCOM
        Return Me.mSelections
    End Function

#End Region
#Region " Properties "

    ''' <summary>
    ''' Builds a new line with the parent and the code, passing Nothing for its third argument, and
    ''' hands it to the item overload.
    ''' </summary>
    Public Sub Add(ByVal Code As String) Implements _BuildingContractDefinition.Add, ObvaNex.Library.IElements(Of BuildingContract_Line).Add
        Me.Add(New BuildingContract_Line(Me.mParent, Code, Nothing))
    End Sub

    ''' <summary>
    ''' ReadOnly is checked before the Nothing check, so a read-only table rejects even a Nothing
    ''' item with TableReadOnly. The item's code goes through GeneralsMat.AddCode with the existing
    ''' keys and code format before the row is stored under it.
    ''' </summary>
    Public Sub Add(ByRef NewItem As BuildingContract_Line) Implements ObvaNex.Library.IElements(Of BuildingContract_Line).Add
        If Me.sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.TableReadOnly)
        If NewItem Is Nothing Then Throw New ExceptionTranslated(Translation.Message.ParameterIsNothing, New Object() {"NewItem"})

        Dim mCode As String = NewItem.Code
        GeneralsMat.AddCode(Me.sData.Keys, Me.sData.CodeDelimitation, Me.sData.CodeFormat, Me.sData.AutoResizeCodeFormat, mCode)
        Me.sData.Add(mCode, NewItem.GetRow)
        Me.RefreshControlView()
    End Sub

    ''' <summary>
    ''' GeneralsMat.RemoveCode collects into Result the codes to delete for Code, matching on the
    ''' "Code" column; if it finds none, CodeNotFound is raised. Links in Works are cleared first,
    ''' then the rows, the selections and the views.
    ''' </summary>
    Public Sub Remove(ByVal Code As String) Implements _BuildingContractDefinition.Remove, ObvaNex.Library.IElements(Of BuildingContract_Line).Remove
        If Me.sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.TableReadOnly)
        Dim mKeys As String() = Me.sData.Keys
        If mKeys Is Nothing OrElse mKeys.Length = 0 Then Throw New ExceptionTranslated(Translation.Message.NoCode)

        Dim Result As New List(Of String)
        GeneralsMat.RemoveCode(Me.sData, mKeys, "Code", Code, Result)
        If Result.Count = 0 Then Throw New ExceptionTranslated(Translation.Message.CodeNotFound, New Object() {Code})

        Me.SuppressLink(Result)
        Me.sData.Remove(Result.ToArray)
        Me.mSelections.Remove(Result.ToArray)
        Me.RefreshControlView()
    End Sub
    ''' <summary>
    ''' Collects the codes for every entry of Code into one Result, so the call fails only when none
    ''' of them is found; the error message lists all requested codes joined by ", ".
    ''' </summary>
    Public Sub Remove(ByRef Code As String())
        If Me.sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.TableReadOnly)
        Dim mKeys As String() = Me.sData.Keys
        If mKeys Is Nothing OrElse mKeys.Length = 0 Then Throw New ExceptionTranslated(Translation.Message.NoCode)

        Dim Result As New List(Of String)
        For i As Integer = 0 To Code.Length - 1
            GeneralsMat.RemoveCode(Me.sData, mKeys, "Code", Code(i), Result)
        Next
        If Result.Count = 0 Then Throw New ExceptionTranslated(Translation.Message.CodeNotFound, New Object() {Join(Code, ", ")})

        Me.SuppressLink(Result)
        Me.sData.Remove(Result.ToArray)
        Me.mSelections.Remove(Result.ToArray)
        Me.RefreshControlView()
    End Sub

    ''' <summary>
    ''' Removes by the item's Code through the string overload, so the same ReadOnly, NoCode and
    ''' CodeNotFound rules apply.
    ''' </summary>
    Public Sub Remove(ByRef ThisItem As BuildingContract_Line) Implements ObvaNex.Library.IElements(Of BuildingContract_Line).Remove
        If ThisItem Is Nothing Then Throw New ExceptionTranslated(Translation.Message.ParameterIsNothing, New Object() {"ThisItem"})

        Dim mCode As String = ThisItem.Code
        Me.Remove(mCode)
    End Sub

    ''' <summary>
    ''' Writes one cell only; unlike the structural edits it neither refreshes views nor touches
    ''' Works links, so callers must do that if needed.
    ''' </summary>
    Friend Sub Update( _
                        ByVal Code As String, _
                        ByVal NameOfColumn As String, _
                        ByVal Value As Object)
        If Me.sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.TableReadOnly)

        Me.sData.Update(Code, NameOfColumn, Value)
    End Sub

    ''' <summary>
    ''' Writes a whole set of column values for one code, with the same ReadOnly check and no
    ''' refresh.
    ''' </summary>
    Friend Sub Update(ByVal Code As String, ByRef Value As ValuesDefinition)
        If Me.sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.TableReadOnly)

        Me.sData.Update(Code, Value)
    End Sub

    ''' <summary>
    ''' Applies Values to every row matching Filtre; no refresh or link update follows.
    ''' </summary>
    Friend Sub Updates(ByRef Filtre As FiltersDefinition, ByVal Values As ValuesDefinition)
        If Me.sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.TableReadOnly)

        Me.sData.Updates(Filtre, Values)
    End Sub

    ''' <summary>
    ''' GeneralsMat.ChangeCode fills Result with old codes as keys and new codes as items. Each pair
    ''' becomes a filter Code = old and a value Code = new, applied in key order; for example, a
    ''' pair "A" to "B" renames row "A" to "B", and UpdateLink then rewrites Works rows linked to
    ''' "A" so they point to "B".
    ''' </summary>
    Public Sub ChangeCode(ByVal Code As String, ByVal ToCode As String) Implements _BuildingContractDefinition.ChangeCode, ObvaNex.Library.IElements(Of BuildingContract_Line).ChangeCode
        If Me.sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.TableReadOnly)
        Dim mKeys As String() = Me.sData.Keys
        If mKeys Is Nothing OrElse mKeys.Length = 0 Then Throw New ExceptionTranslated(Translation.Message.NoCode)

        Dim Result As New ObvaNex.Library.CopyDefinition
        GeneralsMat.ChangeCode(mKeys, Me.sData.CodeDelimitation, Me.sData.CodeFormat, Me.sData.AutoResizeCodeFormat, Code, ToCode, Result)
        If Result.Count = 0 Then Throw New ExceptionTranslated(Translation.Message.CodeNotFound, New Object() {Code})

        mKeys = Result.Keys
        For i As Integer = 0 To Result.Count - 1
            Dim tF As New FiltersDefinition(Me.sData.Columns)
            tF.Add(FilterCondition.And, "Code", FilterOperator.Equals, mKeys(i))
            Dim tV As New ValuesDefinition(Me.sData.Columns)
            tV.Add("Code", Result.Item(mKeys(i)))
            Me.sData.Updates(tF, tV)
            Next
        Me.UpdateLink(mKeys, Result)

        Me.RefreshControlView()
    End Sub

    ''' <summary>
    ''' GeneralsMat.DuplicateCode fills Result with the copies to insert and tResultLink with
    ''' existing codes to rename, as old-to-new pairs. The renames are applied to the table and to
    ''' Works links before sData.Add inserts the copies. If Result is empty, CodeNotFound is raised
    ''' inside the Using blocks, so both objects are still disposed.
    ''' </summary>
    Public Sub DuplicateCode(ByVal Code As String, ByVal ToCode As String) Implements _BuildingContractDefinition.DuplicateCode, ObvaNex.Library.IElements(Of BuildingContract_Line).DuplicateCode
        If Me.sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.TableReadOnly)
        Dim mKeys As String() = Me.sData.Keys
        If mKeys Is Nothing OrElse mKeys.Length = 0 Then Throw New ExceptionTranslated(Translation.Message.NoCode)

        Using Result As New ObvaNex.Library.CopyDefinition
            Using tResultLink As New CopyDefinition
                GeneralsMat.DuplicateCode(mKeys, Me.sData.CodeDelimitation, Me.sData.CodeFormat, Me.sData.AutoResizeCodeFormat, Code, ToCode, Result, tResultLink)
                If Result.Count = 0 Then Throw New ExceptionTranslated(Translation.Message.CodeNotFound, New Object() {Code})

                ' With no renames, the loop and UpdateLink are skipped, which also keeps
                ' UpdateLink from reading mKeys(0) of an empty array.
                If tResultLink.Count > 0 Then
                    mKeys = tResultLink.Keys
                    For i As Integer = 0 To tResultLink.Count - 1
                        Dim tF As New FiltersDefinition(Me.sData.Columns)
                        Try
                            tF.Add(FilterCondition.And, "Code", FilterOperator.Equals, mKeys(i))

                            Dim tV As New ValuesDefinition(Me.sData.Columns)
                            Try
                                tV.Add("Code", tResultLink.Item(mKeys(i)))
                                Me.sData.Updates(tF, tV)
                            Finally
                                If Not tV Is Nothing Then tV.Dispose()
                            End Try

                        Finally
                            If Not tF Is Nothing Then tF.Dispose()
                        End Try
                        Next

                    Me.UpdateLink(mKeys, tResultLink)
                End If
            End Using

            Me.sData.Add(Result)
        End Using

        Me.RefreshControlView()
    End Sub

    ''' <summary>
    ''' Works like ChangeCode, except that GeneralsMat.ShiftCode derives the old-to-new pairs from
    ''' Code alone, with Nothing passed as its last argument. The filter and values objects are
    ''' disposed on each pass.
    ''' </summary>
    Public Sub ShiftCode(ByVal Code As String) Implements _BuildingContractDefinition.ShiftCode, ObvaNex.Library.IElements(Of BuildingContract_Line).ShiftCode
        If Me.sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.TableReadOnly)
        Dim mKeys As String() = Me.sData.Keys
        If mKeys Is Nothing OrElse mKeys.Length = 0 Then Throw New ExceptionTranslated(Translation.Message.NoCode)

        Dim Result As New ObvaNex.Library.CopyDefinition
        GeneralsMat.ShiftCode(mKeys, Me.sData.CodeDelimitation, Me.sData.CodeFormat, Me.sData.AutoResizeCodeFormat, Code, Result, Nothing)
        If Result.Count = 0 Then Throw New ExceptionTranslated(Translation.Message.CodeNotFound, New Object() {Code})

        mKeys = Result.Keys
        For i As Integer = 0 To Result.Count - 1
            Dim tF As New FiltersDefinition(Me.sData.Columns)
            Try
                tF.Add(FilterCondition.And, "Code", FilterOperator.Equals, mKeys(i))
                Dim tV As New ValuesDefinition(Me.sData.Columns)
                Try
                    tV.Add("Code", Result(mKeys(i)))
                    Me.sData.Updates(tF, tV)
                Finally
                    If Not tV Is Nothing Then tV.Dispose()
                End Try
            Finally
                If Not tF Is Nothing Then tF.Dispose()
            End Try
        Next

        Me.UpdateLink(mKeys, Result)

        Me.RefreshControlView()
    End Sub

    ''' <summary>
    ''' Builds one filter that ORs BuildingContract_CodeAffected = each removed code, for example =
    ''' "A" Or = "B" when removing "A" and "B". It then blanks both BuildingContract_CodeAffected
    ''' and BuildingContract_CodeEnd on the matching Works rows. It does nothing when the parent has
    ''' no Works.
    ''' </summary>
    Private Sub SuppressLink(ByRef Result As List(Of String))
        If Me.mParent.Works Is Nothing Then Exit Sub
        Dim tF As New FiltersDefinition(Me.mParent.Works.sData.Columns)
        Try
            For i As Integer = 0 To Result.Count - 1
                tF.Add(FilterCondition.Or, "BuildingContract_CodeAffected", FilterOperator.Equals, Result(i))
            Next

            Dim tV As New ValuesDefinition(Me.mParent.Works.sData.Columns)
            Try
                tV.Add("BuildingContract_CodeAffected", "")
                tV.Add("BuildingContract_CodeEnd", "")

                ' A failure while updating Works is caught and dropped, so the table removal that
                ' follows still runs.
                Try
                    Me.mParent.Works.Updates(tF, tV)
                Catch ex As Exception

                End Try
            Finally
                If Not tV Is Nothing Then tV.Dispose()
            End Try

        Finally
            If Not tF Is Nothing Then tF.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Requires at least one key, since mKeys(0) seeds the filter and values; every caller ensures
    ''' this through its count check. One filter and one values object are reused, and each pass
    ''' overwrites their first entries. With keys "A","B" mapped to "C","D", rows linked to "A" are
    ''' set to "C", then rows linked to "B" are set to "D".
    ''' </summary>
    Private Sub UpdateLink(ByRef mKeys As String(), ByRef Result As CopyDefinition)
        If Me.mParent.Works Is Nothing Then Exit Sub
        Using tF As New FiltersDefinition(Me.mParent.Works.sData.Columns)
            tF.Add(FilterCondition.Or, "BuildingContract_CodeAffected", FilterOperator.Equals, mKeys(0))
            Using tV As New ValuesDefinition(Me.mParent.Works.sData.Columns)
                tV.Add("BuildingContract_CodeAffected", Result(mKeys(0)))

                If Not Me.mParent.Works Is Nothing Then
                    For i As Integer = 0 To mKeys.Length - 1
                        tF(0).Value = mKeys(i)
                        tV(0).Value = Result(mKeys(i))

                        Me.mParent.Works.Updates(tF, tV)
                    Next
                End If
            End Using
        End Using
    End Sub

#End Region
#Region " View "

    ''' <summary>
    ''' Opens the line in View mode and returns the form's txtCode text if the dialog ends with OK;
    ''' otherwise, or if no line exists for Code (Exit Try), it returns Code unchanged. Errors are
    ''' shown as an exclamation message box and Code is returned.
    ''' </summary>
    Public Function ShowBuildingContract(ByVal Code As String) As String
        Try
            Using tmp As BuildingContract_Line = Me(Code)
                If tmp Is Nothing Then Exit Try

                Using frm As New frmBuildingContract(Me.mParent, ObvaNex.Library.frmIProperty.enMode.View, tmp.IsFolder)
                    frm.SetValues(tmp, False)

                    If frm.ShowDialog() = DialogResult.OK Then
                        Code = frm.txtCode.Text
                    End If

                    frm.Close()
                End Using
            End Using
        Catch ex As Exception
            GeneralsMat.SendMessageBox(Me.mParent, MsgBoxStyle.Exclamation, ex)
        End Try

        Return Code
    End Function

    ''' <summary>
    ''' Picks a seed code and asks Generals.GetNextCode for the next one. With a non-empty table and
    ''' a CodeParent, the seed is CodeParent, the delimiter and "0"; for example, with "." as
    ''' delimiter and parent "2", the seed is "2.0". Otherwise the seed is "0". It returns "" when
    ''' the dialog is cancelled or an error occurs, and errors are shown as a critical message box.
    ''' </summary>
    Public Function ShowCreateBuildingContract(ByVal CodeParent As String) As String
        Dim sReturn As String = ""

        Try
            Dim sCode As String = ""
            If Me.Count = 0 Then
                sCode = Generals.GetNextCode("0", Me.CodeDelimitation, Me.CodeFormat, Me.AutoResizeCodeFormat, True)
            Else
                If CodeParent.Length > 0 Then
                    sCode = Generals.GetNextCode(CodeParent & Me.CodeDelimitation & "0", Me.CodeDelimitation, Me.CodeFormat, Me.AutoResizeCodeFormat, True)
                Else
                    sCode = Generals.GetNextCode("0", Me.CodeDelimitation, Me.CodeFormat, Me.AutoResizeCodeFormat, True)
                End If
            End If

            'Vérifie que le code n'existe pas pour un groupe de rang supérieur
            Dim tmpKeys As String() = Me.Keys
            ' The keys are read once before the loop, which keeps calling GetNextCode until the
            ' code is absent from that snapshot.
            If Not tmpKeys Is Nothing Then
                While Array.IndexOf(tmpKeys, sCode) >= 0
                    sCode = Generals.GetNextCode(sCode, Me.CodeDelimitation, Me.CodeFormat, Me.AutoResizeCodeFormat, True)
                End While
            End If

            Using tmp As New BuildingContract_Line(Me.mParent, sCode, Nothing)
                If tmp Is Nothing Then Throw New ExceptionTranslated(Translation.Message.ObjectNotCreated)

                ' The form opens in Create mode, with False passed where ShowBuildingContract
                ' passes the line's IsFolder.
                Using frm As New frmBuildingContract(Me.mParent, frmIProperty.enMode.Create, False)
                    frm.SetValues(tmp, False)

                    ' The result is the line's Code after the dialog, not a form field as in
                    ' ShowBuildingContract.
                    If frm.ShowDialog() = DialogResult.OK Then
                        sReturn = tmp.Code
                    End If

                    frm.Close()
                End Using
            End Using
        Catch ex As Exception
            GeneralsMat.SendMessageBox(Me.mParent, MsgBoxStyle.Critical, ex)
        End Try

        Return sReturn
    End Function

    ''' <summary>
    ''' Works on the value returned by Layout.Clone and falls back to a new ViewStyle when that is
    ''' Nothing. A layout with no grid columns gets defaults: no break by level 0, Total as main
    ''' data and -1 as secondary data.
    ''' </summary>
    Public Function GetLayout() As ObvaNex.Library.TableViewStyle.ViewStyle Implements _BuildingContractDefinition.GetLayout, ObvaNex.Library.IElements(Of BuildingContract_Line).GetLayout
        Dim mLayout As TableViewStyle.ViewStyle = Me.sData.Layout.Clone
        If mLayout Is Nothing Then mLayout = New TableViewStyle.ViewStyle
        If mLayout.Data.Grid.Columns.Count = 0 Then
            mLayout.Data.Grid.BreakByLevel0 = False
            mLayout.Data.Grid.MainData = Library.TableViewStyle.GridElement.enTypeData.Total
            mLayout.Data.Grid.SecondaryData = -1
        End If

        Return mLayout
    End Function

    ''' <summary>
    ''' Initializes the view with the table, the parent plugin's ArroundPrice, ArroundQuantity and
    ''' ArroundRate, and the shared selections. Calling it again re-initializes the view without
    ''' registering it twice, and Nothing is ignored.
    ''' </summary>
    Public Sub SetToControlView(ByRef CView As ControlToView)
        If CView Is Nothing Then Exit Sub

        CView.Initialize(Me.sData, Me.mParent.Plugin.ArroundPrice, Me.mParent.Plugin.ArroundQuantity, Me.mParent.Plugin.ArroundRate, Me.mSelections)

        If Me.mUpdateControlView.IndexOf(CView) < 0 Then Me.mUpdateControlView.Add(CView)
    End Sub
    ''' <summary>
    ''' COM entry point; CType raises InvalidCastException for an object that is not a
    ''' ControlToView, while Nothing passes through and is ignored.
    ''' </summary>
    Public Sub SetToControlView(ByRef CView As Object) Implements _BuildingContractDefinition.SetToControlView, ObvaNex.Library.IElements(Of BuildingContract_Line).SetToControlView
        Me.SetToControlView(CType(CView, ControlToView))
    End Sub

    ''' <summary>
    ''' Also passes the parent printer's Document. The collector's tree view, not the collector
    ''' itself, is what gets registered for refresh.
    ''' </summary>
    Public Sub SetToCollectorView(ByRef CView As CollectorView)
        If CView Is Nothing Then Exit Sub

        CView.Initialize(Me.sData, Me.mParent.Plugin.ArroundPrice, Me.mParent.Plugin.ArroundQuantity, Me.mParent.Plugin.ArroundRate, Me.mSelections, Me.mParent.Printer.Document)
        If Me.mUpdateControlView.IndexOf(CView.GetTreeView) < 0 Then Me.mUpdateControlView.Add(CView.GetTreeView)
    End Sub
    Public Sub SetToCollectorView(ByRef CView As Object) Implements _BuildingContractDefinition.SetToCollectorView, ObvaNex.Library.IElements(Of BuildingContract_Line).SetToCollectorView
        Me.SetToCollectorView(CType(CView, CollectorView))
    End Sub

    ''' <summary>
    ''' Refreshes each registered non-Nothing view. If none was refreshed, for example with an empty
    ''' list, it reloads this table and the Works table directly so the data is still current.
    ''' </summary>
    Private Sub RefreshControlView()
        Dim bRefresh As Boolean = False
        For Each tmp As ControlToView In Me.mUpdateControlView
            If Not tmp Is Nothing Then
                bRefresh = True
                tmp.Refresh()
            End If
        Next

        If Not bRefresh Then
            If Not Me.sData Is Nothing Then Me.sData.Refresh()
            If Not Me.mParent.Works Is Nothing AndAlso Not Me.mParent.Works.sData Is Nothing Then Me.mParent.Works.sData.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Returns a new array from the list, so changing the array does not change the registrations.
    ''' </summary>
    Friend Function GetUpdateControlView() As ControlToView() Implements ObvaNex.Library.IElements(Of BuildingContract_Line).GetUpdateControlView
        Return Me.mUpdateControlView.ToArray
    End Function
    ''' <summary>
    ''' Replaces all registrations with Controls; Nothing or an empty array leaves none. Each
    ''' remaining view is then initialized with this table and refreshed at once.
    ''' </summary>
    Friend Sub SetUpdateControlView(ByRef Controls As ControlToView()) Implements ObvaNex.Library.IElements(Of BuildingContract_Line).SetUpdateControlView
        Me.mUpdateControlView.Clear()
        If Not Controls Is Nothing AndAlso Controls.Length > 0 Then
            Me.mUpdateControlView.AddRange(Controls)
        End If

        For Each tmp As ControlToView In Me.mUpdateControlView
            tmp.Initialize(Me.sData, Me.mParent.Plugin.ArroundPrice, Me.mParent.Plugin.ArroundQuantity, Me.mParent.Plugin.ArroundRate, Me.mSelections)
            tmp.Refresh()
        Next

    End Sub

#End Region
#Region " Shared Function "

    ''' <summary>
    ''' Copies the table's columns into a new Columns with the same table name. It then appends
    ''' Title (string, 255), Description (string, -1) and the Boolean Hidden, HiddenCode,
    ''' HiddenPrice and HiddenQty columns, each only when no column of that name exists; a table
    ''' that already has Title gets only the other five.
    ''' </summary>
    Public Function GetColumns() As Columns Implements _BuildingContractDefinition.GetColumns, ObvaNex.Library.IElements(Of BuildingContract_Line).GetColumns
        Dim ResultColumn As Columns = New Columns(Me.sData.Columns.NameOfTable)
        For i As Integer = 0 To Me.sData.Columns.Count - 1
            ResultColumn.Add(Me.sData.Columns(i))
        Next

        If ResultColumn.IndexOf("Title") < 0 Then
            Dim tmp As New Column
            tmp.Name = "Title"
            tmp.MaxLength = 255
            tmp.Type = ColumnTypeDefinition.TypeString

            ResultColumn.Add(tmp)
        End If

        If ResultColumn.IndexOf("Description") < 0 Then
            Dim tmpDescription As New Column
            tmpDescription.Name = "Description"
            tmpDescription.MaxLength = -1
            tmpDescription.Type = ColumnTypeDefinition.TypeString

            ResultColumn.Add(tmpDescription)
        End If
        If ResultColumn.IndexOf("Hidden") < 0 Then
            Dim tmpHidden As Column = New Column
            tmpHidden.Name = "Hidden"
            tmpHidden.Type = ColumnTypeDefinition.TypeBoolean

            ResultColumn.Add(tmpHidden)
        End If
        If ResultColumn.IndexOf("HiddenCode") < 0 Then
            Dim tmpHiddenCode As Column = New Column
            tmpHiddenCode.Name = "HiddenCode"
            tmpHiddenCode.Type = ColumnTypeDefinition.TypeBoolean

            ResultColumn.Add(tmpHiddenCode)
        End If
        If ResultColumn.IndexOf("HiddenPrice") < 0 Then
            Dim tmpHiddenPrice As Column = New Column
            tmpHiddenPrice.Name = "HiddenPrice"
            tmpHiddenPrice.Type = ColumnTypeDefinition.TypeBoolean

            ResultColumn.Add(tmpHiddenPrice)
        End If
        If ResultColumn.IndexOf("HiddenQty") < 0 Then
            Dim tmpHiddenQty As Column = New Column
            tmpHiddenQty.Name = "HiddenQty"
            tmpHiddenQty.Type = ColumnTypeDefinition.TypeBoolean

            ResultColumn.Add(tmpHiddenQty)
        End If

        Return ResultColumn
    End Function

    ''' <summary>
    ''' Delegates to Generals.GetEndCode with the table's delimiter, as GetParentCode delegates to
    ''' Generals.GetParentCode.
    ''' </summary>
    Public Function GetEndCode(ByVal Code As String) As String Implements _BuildingContractDefinition.GetEndCode, ObvaNex.Library.IElements(Of BuildingContract_Line).GetEndCode
        Return ObvaNex.Library.Generals.GetEndCode(Code, Me.sData.CodeDelimitation)
    End Function

    ''' <summary>
    ''' Unlike its neighbours, this passes the whole table to Generals.MakeFormatCode rather than
    ''' the delimiter alone.
    ''' </summary>
    Public Function GetFormatedCode(ByVal Code As String) As String Implements _BuildingContractDefinition.GetFormatedCode, ObvaNex.Library.IElements(Of BuildingContract_Line).GetFormatedCode
        Return ObvaNex.Library.Generals.MakeFormatCode(Code, Me.sData)
    End Function

    Public Function GetParentCode(ByVal Code As String) As String Implements _BuildingContractDefinition.GetParentCode, ObvaNex.Library.IElements(Of BuildingContract_Line).GetParentCode
        Return ObvaNex.Library.Generals.GetParentCode(Code, Me.sData.CodeDelimitation)
    End Function

#End Region

End Class
