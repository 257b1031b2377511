' Wraps a table of user parameters and exposes it through IElements(Of IUserParameter): lookups by
' code, add, remove, update and code changes, plus dialogs that edit or create a parameter and
' registration of views that show the table. Every read and write goes through sData, and
' mSelections is built over that same table, so the two stay keyed by the same codes. Add, Remove
' and ChangeCode finish by calling RefreshControlView, which redraws the registered views or, when
' none is registered, refreshes the table directly. RefreshAsynch runs Refresh on a single tracked
' thread, and IsSynch and WaitSynch report on that thread or wait for it. The constructor needs a
' non-null parent and table, and Dispose clears all of this state.
Imports System.Threading
Imports ObvaNex.Library
Imports ObvaNex.Library.TableViewStyle
Imports System.Drawing.Printing

Public Class UserParameters
    Implements IElements(Of IUserParameter)

    ''' <summary>
    ''' Owning estimate object. It supplies the undo list, the plugin rounding settings, the printer
    ''' document and the estimated specifications, and it is the owner of every message box shown
    ''' here.
    ''' </summary>
    Private mParent As SaleEstimates_Class
    ''' <summary>
    ''' Backing table for every member. It is Friend so other code in the assembly can reach the
    ''' same rows, and it becomes Nothing after Dispose.
    ''' </summary>
    Friend sData As Library.ITable1
    ''' <summary>
    ''' Selection set built over sData in the constructor. Codes removed from the table are also
    ''' removed from it, so it never keeps deleted codes.
    ''' </summary>
    Private mSelections As SelectionsDefinition

    ''' <summary>
    ''' At most one background refresh thread is tracked at a time. RefreshAsynch replaces it, and
    ''' IsSynch, WaitSynch and Dispose inspect it.
    ''' </summary>
    Private tResfreshAsynch As Thread
    ''' <summary>
    ''' Views that are redrawn after Add, Remove and ChangeCode. SetToControlView adds a view only
    ''' if it is not already in the list, while SetUpdateControlView replaces the whole list as
    ''' given.
    ''' </summary>
    Private mUpdateControlView As New List(Of ControlToView)

#Region "Constructor/Destructor"

    ''' <summary>
    ''' Both arguments are checked before anything is assigned. mSelections is created after sData
    ''' is set because it is built from that table.
    ''' </summary>
    Public Sub New(ByRef Parent As SaleEstimates_Class, ByRef Data As Library.ITable1)
        If Parent Is Nothing Then
            Throw New ExceptionTranslated(Translation.Message.Argument_Is_Null, "Parent")
        End If
        If Data Is Nothing Then
            Throw New ExceptionTranslated(Translation.Message.Argument_Is_Null, "Data")
        End If

        mParent = Parent
        sData = Data
        mSelections = New SelectionsDefinition(sData)
    End Sub

    ''' <summary>
    ''' The refresh thread is stopped first because its Refresh reads sData, which is set to Nothing
    ''' further down. After Dispose, any member that reads sData or mUpdateControlView throws a
    ''' NullReferenceException.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Not tResfreshAsynch Is Nothing Then
            If tResfreshAsynch.IsAlive Then
                tResfreshAsynch.Abort()
            End If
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

#Region "INTERFACE"

#Region "PUBLIC READ-ONLY"

    Public ReadOnly Property AutoResizeCodeFormat() As Boolean Implements IElements(Of IUserParameter).AutoResizeCodeFormat
        Get
            Return sData.AutoResizeCodeFormat
        End Get
    End Property

    Public ReadOnly Property CodeDelimitation() As String Implements IElements(Of IUserParameter).CodeDelimitation
        Get
            Return sData.CodeDelimitation
        End Get
    End Property

    Public ReadOnly Property CodeFormat() As String Implements IElements(Of IUserParameter).CodeFormat
        Get
            Return sData.CodeFormat
        End Get
    End Property

    Public ReadOnly Property Count() As Integer Implements IElements(Of IUserParameter).Count
        Get
            Return sData.Count
        End Get
    End Property

    ''' <summary>
    ''' Explicit interface member that returns the parent as Object. The public Parent property
    ''' returns the same reference with its concrete type.
    ''' </summary>
    Private ReadOnly Property IElements_Parent() As Object Implements IElements(Of IUserParameter).Parent
        Get
            Return mParent
        End Get
    End Property

    Public ReadOnly Property Parent() As SaleEstimates_Class
        Get
            Return mParent
        End Get
    End Property

    ''' <summary>
    ''' Retourne le paramètre utilisateur par son code.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Code As String) As IUserParameter Implements IElements(Of IUserParameter).Item
        Get
            ' Each call builds a new wrapper around the row, chosen from the row's TypeValue. For
            ' example, a row whose TypeValue is Dbl yields a UserParameterDouble. A missing row
            ' yields Nothing, and an unknown type throws with the raw value in the message.
            Dim tbl As Row = sData.Rows(Code)
            If tbl Is Nothing Then Return Nothing

            Select Case DirectCast(tbl.Item("TypeValue"), TreeViewParameters.FIELD_TYPE)
                Case TreeViewParameters.FIELD_TYPE.Text
                    Return New UserParameterText(Me, tbl)
                Case TreeViewParameters.FIELD_TYPE.Integer
                    Return New UserParameterInteger(Me, tbl)
                Case TreeViewParameters.FIELD_TYPE.Dbl
                    Return New UserParameterDouble(Me, tbl)
                Case TreeViewParameters.FIELD_TYPE.Bool
                    Return New UserParameterYesNo(Me, tbl)
                Case TreeViewParameters.FIELD_TYPE.List
                    Return New UserParameterList(Me, tbl)
                Case TreeViewParameters.FIELD_TYPE.Dat
                    Return New UserParameterDate(Me, tbl)
                Case Else
                    Throw New ExceptionTranslated(Translation.Message.Column_X_Is_Not_Valid, "TypeValue=" & DirectCast(tbl.Item("TypeValue"), TreeViewParameters.FIELD_TYPE))
            End Select
        End Get
    End Property

    Public ReadOnly Property Keys() As String() Implements IElements(Of IUserParameter).Keys
        Get
            Return sData.Keys
        End Get
    End Property

    Public ReadOnly Property [ReadOnly]() As Boolean Implements IElements(Of IUserParameter).[ReadOnly]
        Get
            Return sData.ReadOnly
        End Get
    End Property

    Public ReadOnly Property Selections() As SelectionsDefinition Implements IElementsSelections(Of IUserParameter).Selections
        Get
            Return mSelections
        End Get
    End Property

    Public Function GetCodeProperty(ByVal Code As String) As Code Implements IElements(Of IUserParameter).GetCodeProperty
        ' Builds a Code object from the current keys and the table's delimitation and format
        ' settings, so its result reflects the keys at the time of the call.
        Return New Code(Keys, Code, CodeDelimitation, CodeFormat, AutoResizeCodeFormat)
    End Function

    Public ReadOnly Property IsSynch() As Boolean Implements IElements(Of IUserParameter).IsSynch
        Get
            ' True when no background refresh was started or its thread has ended.
            If tResfreshAsynch Is Nothing OrElse Not tResfreshAsynch.IsAlive Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns -1 when the table has no keys or when the code is not found. Otherwise it returns
    ''' the position of the code in the Keys array order.
    ''' </summary>
    Public Function IndexOf(ByVal Code As String) As Integer Implements IElements(Of IUserParameter).IndexOf
        Dim mKeys() As String
        mKeys = sData.Keys
        If mKeys Is Nothing OrElse mKeys.Length = 0 Then Return -1
        Return Array.IndexOf(mKeys, Code)
    End Function

    Public Function GetStringValue(ByVal Code As String, ByVal NameOfColumn As String) As String Implements IElements(Of IUserParameter).GetStringValue
        Return sData.Rows(Code, NameOfColumn).ToString
    End Function

    Public Function GetDoubleValue(ByVal Code As String, ByVal NameOfColumn As String) As Double Implements IElements(Of IUserParameter).GetDoubleValue
        ' The raw cell value is converted by the shared Generals helpers, which handle the value's
        ' type before it is returned.
        Return Generals.GetDouble(sData.Rows(Code, NameOfColumn))
    End Function

    Public Function GetIntegerValue(ByVal Code As String, ByVal NameOfColumn As String) As Integer Implements IElements(Of IUserParameter).GetIntegerValue
        Return Generals.GetInteger(sData.Rows(Code, NameOfColumn))
    End Function

    Public Function GetKeys(ByVal Filters As FiltersDefinition) As String() Implements IElements(Of IUserParameter).GetKeys
        Return sData.GetKeys(Filters)
    End Function

    Public Function GetLayout() As TableViewStyle.ViewStyle Implements IElements(Of IUserParameter).GetLayout
        ' If the layout's grid has no columns, a default grid is set up: it breaks at level 0,
        ' uses 11 as the main data and -1 for no secondary data. A new ViewStyle is used when the
        ' clone is Nothing.
        Dim M As TableViewStyle.ViewStyle = sData.Layout.Clone
        If M Is Nothing Then M = New TableViewStyle.ViewStyle
        If CType(M.Data.Grid, TableViewStyle.GridStyle).Columns.Count = 0 Then
            M.Data.Grid.BreakByLevel0 = True
            M.Data.Grid.MainData = 11
            M.Data.Grid.SecondaryData = -1
        End If
        Return M
    End Function

    Public Function GetSelectionsCOM() As Object Implements IElementsSelections(Of IUserParameter).GetSelectionsCOM
        Return mSelections
    End Function

    Public Sub Refresh() Implements IElements(Of IUserParameter).Refresh
        ' Any exception from the table refresh is swallowed, so neither direct callers nor the
        ' background thread started by RefreshAsynch can tell that a refresh failed.
        Try
            sData.Refresh()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Any refresh still alive is stopped before a new one starts, so only one
    ''' refresh thread is ever tracked.
    ''' </summary>
    Public Sub RefreshAsynch() Implements IElements(Of IUserParameter).RefreshAsynch
        If Not tResfreshAsynch Is Nothing Then
            If tResfreshAsynch.IsAlive Then
                tResfreshAsynch.Abort()
            End If
            tResfreshAsynch = Nothing
        End If
        ' The thread runs the same Refresh as a direct call, so errors from the table are caught
        ' inside it and do not end the thread with an exception.
        tResfreshAsynch = New Thread(AddressOf Me.Refresh)
        tResfreshAsynch.Start()
    End Sub

    ''' <summary>
    ''' Blocks the caller until the current background refresh finishes. It returns at once when no
    ''' refresh was started or the last one has already ended.
    ''' </summary>
    Public Sub WaitSynch() Implements IElements(Of IUserParameter).WaitSynch
        If Not tResfreshAsynch Is Nothing Then
            If tResfreshAsynch.IsAlive Then
                tResfreshAsynch.Join()
            End If
        End If
    End Sub

#End Region

#Region "PUBLIC ADD/REMOVE"

    ''' <summary>
    ''' Private explicit implementation that always throws, so a parameter can only be added as a
    ''' full IUserParameter through the public Add.
    ''' </summary>
    Private Sub Add(ByVal Code As String) Implements IElements(Of IUserParameter).Add
        Throw New Exception("Don't use this function directly 'Add'.")
    End Sub

    ''' <summary>
    ''' The read-only check runs before the null check, so a read-only table reports read-only even
    ''' when NewItem is Nothing. AddCode receives the current keys and code settings together with
    ''' the item's code before the row is stored under elCode.
    ''' </summary>
    Public Sub Add(ByRef NewItem As IUserParameter) Implements IElements(Of IUserParameter).Add
        If sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.Do_Not_Change_ReadOnly)
        If NewItem Is Nothing Then Throw New ExceptionTranslated(Translation.Message.Argument_Is_Null, "NewItem")

        Dim elCode As String = NewItem.Code
        Dim mKeys() As String = sData.Keys
        AddCode(mKeys, sData.CodeDelimitation, sData.CodeFormat, sData.AutoResizeCodeFormat, elCode)
        sData.Add(elCode, NewItem.GetRow)
        RefreshControlView()
    End Sub

    ''' <summary>
    ''' An empty table gives There_Is_Not_Item, and a code that RemoveCode does not match gives
    ''' There_Is_Not_Item1. The codes RemoveCode collects in list are removed from the table and
    ''' from the selections before the views are redrawn.
    ''' </summary>
    Public Sub Remove(ByVal Code As String) Implements IElements(Of IUserParameter).Remove
        'voir la version 3.0
        If sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.Do_Not_Change_ReadOnly)
        Dim mKeys() As String = sData.Keys
        If mKeys Is Nothing OrElse mKeys.Length = 0 Then Throw New ExceptionTranslated(Translation.Message.There_Is_Not_Item)
        Dim list As New List(Of String)
        RemoveCode(sData, mKeys, "Code", Code, list)
        If list.Count = 0 Then Throw New ExceptionTranslated(Translation.Message.There_Is_Not_Item1, Code)
        sData.Remove(list.ToArray)
        mSelections.Remove(list.ToArray)
        RefreshControlView()
    End Sub

    ''' <summary>
    ''' All matches are gathered into one list and removed in a single call. It throws only when
    ''' none of the codes matched, so unknown codes mixed in with known ones are ignored. For
    ''' example, {"A","B"} where only "A" exists removes only what was collected for "A".
    ''' </summary>
    Public Sub Remove(ByRef Code() As String)
        'voir la version 3.0
        If sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.Do_Not_Change_ReadOnly)
        Dim mKeys() As String = sData.Keys
        If mKeys Is Nothing OrElse mKeys.Length = 0 Then Throw New ExceptionTranslated(Translation.Message.There_Is_Not_Item)
        Dim list As New List(Of String)
        For I As Integer = 0 To Code.Length - 1
            RemoveCode(sData, mKeys, "Code", Code(I), list)
        Next
        If list.Count = 0 Then Throw New ExceptionTranslated(Translation.Message.There_Is_Not_Item1, Join(Code, ", "))

        sData.Remove(list.ToArray)
        mSelections.Remove(list.ToArray)
        RefreshControlView()
    End Sub

    ''' <summary>
    ''' Delegates to removal by code, so the read-only and not-found rules are the same.
    ''' </summary>
    Public Sub Remove(ByRef ThisItem As IUserParameter) Implements IElements(Of IUserParameter).Remove
        If ThisItem Is Nothing Then Throw New ExceptionTranslated(Translation.Message.Argument_Is_Null, "ThisItem")
        Remove(ThisItem.Code)
    End Sub

#End Region

#Region "PUBLIC UPDATE"

    ''' <summary>
    ''' These Friend updates only check the read-only flag and write to the table. Unlike Add,
    ''' Remove and ChangeCode, they do not call RefreshControlView, so the views are not redrawn.
    ''' </summary>
    Friend Sub Update(ByVal Code As String, ByVal NameOfColumn As String, ByVal Value As Object)
        If sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.Do_Not_Change_ReadOnly)
        sData.Update(Code, NameOfColumn, Value)
    End Sub

    Friend Sub Update(ByVal Code As String, ByRef Value As ValuesDefinition)
        If sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.Do_Not_Change_ReadOnly)
        sData.Update(Code, Value)
    End Sub

    Friend Sub Updates(ByRef Filtre As FiltersDefinition, ByVal Values As ValuesDefinition)
        If sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.Do_Not_Change_ReadOnly)
        sData.Updates(Filtre, Values)
    End Sub

    ''' <summary>
    ''' GeneralsMat.ChangeCode fills codesChanged with a map from each old code to its new code. The
    ''' map may hold any number of entries, and each entry is applied as a separate filtered update
    ''' of the Code column.
    ''' </summary>
    Public Sub ChangeCode(ByVal Code As String, ByVal ToCode As String) Implements IElements(Of IUserParameter).ChangeCode
        If sData.ReadOnly Then Throw New ExceptionTranslated(Translation.Message.Do_Not_Change_ReadOnly)
        Dim mKeys() As String = sData.Keys
        If mKeys Is Nothing OrElse mKeys.Length = 0 Then Throw New ExceptionTranslated(Translation.Message.There_Is_Not_Item)

        Dim codesChanged As New CopyDefinition()
        GeneralsMat.ChangeCode(mKeys, sData.CodeDelimitation, sData.CodeFormat, sData.AutoResizeCodeFormat, Code, ToCode, codesChanged)
        If codesChanged.Count = 0 Then Throw New ExceptionTranslated(Translation.Message.There_Is_Not_Item1, Code)

        ' mKeys is reused to hold the old codes, which are the keys of the map. The loop indexes
        ' the map's keys and its values with them.
        mKeys = codesChanged.Keys
        For I As Integer = 0 To codesChanged.Count - 1
            Dim fils As FiltersDefinition = New FiltersDefinition(sData.Columns)
            Try
                ' The filter and values objects are disposed in the Finally blocks even if the
                ' update throws, one pair per changed code.
                fils.Add(FilterCondition.And, "Code", FilterOperator.EqualTo, mKeys(I))
                Dim values As ValuesDefinition = New ValuesDefinition(sData.Columns)
                Try
                    values.Add("Code", codesChanged(mKeys(I)))
                    ' An UpdateCode undo row is recorded with the new code, the column name and
                    ' the old code. It is recorded before the table is updated.
                    mParent.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.UpdateCode, TableOfSaleEstimates.Name.UserParameters, codesChanged(mKeys(I)), "Code", mKeys(I)))
                    sData.Updates(fils, values)
                Finally
                    If Not values Is Nothing Then values.Dispose()
                End Try
            Finally
                If Not fils Is Nothing Then fils.Dispose()
            End Try
        Next
        RefreshControlView()
    End Sub

    ''' <summary>
    ''' Always throws, as does ShiftCode below. Neither operation is supported through this
    ''' collection.
    ''' </summary>
    Public Sub DuplicateCode(ByVal Code As String, ByVal ToCode As String) Implements IElements(Of IUserParameter).DuplicateCode
        Throw New Exception("Don't use this function directly 'DuplicateCode'.")
    End Sub

    Public Sub ShiftCode(ByVal Code As String) Implements IElements(Of IUserParameter).ShiftCode
        Throw New Exception("Don't use this function directly 'ShiftCode'.")
    End Sub

#End Region

#Region "PUBLIC FORM"

    ''' <summary>
    ''' Opens the edit dialog that matches the parameter's type. It returns the dialog's code when
    ''' the user confirms, and the code passed in when the user cancels or the code is not found.
    ''' Errors are shown in an exclamation box instead of being thrown.
    ''' </summary>
    Public Function ShowUserParameter(ByVal Code As String) As String
        Try
            Using tbl As IUserParameter = Me.Item(Code)
                If tbl Is Nothing Then Exit Try

                Select Case tbl.TypeValue
                    Case TreeViewParameters.FIELD_TYPE.Text
                        Using fP = New frmPUText(Me.mParent, frmIProperty.enMode.Edit, tbl.IsFolder)
                            fP.SetValues(tbl)
                            If fP.ShowDialog() = Windows.Forms.DialogResult.OK Then Code = fP.mPU.Code
                            fP.Close()
                        End Using
                    Case TreeViewParameters.FIELD_TYPE.Bool
                        Using fP = New frmPUYesNo(Me.mParent, frmIProperty.enMode.Edit, tbl.IsFolder)
                            fP.SetValues(tbl)
                            If fP.ShowDialog() = Windows.Forms.DialogResult.OK Then Code = fP.mPU.Code
                            fP.Close()
                        End Using
                    Case TreeViewParameters.FIELD_TYPE.Integer
                        Using fP = New frmPUInteger(Me.mParent, frmIProperty.enMode.Edit, tbl.IsFolder)
                            fP.SetValues(tbl)
                            If fP.ShowDialog() = Windows.Forms.DialogResult.OK Then Code = fP.mPU.Code
                            fP.Close()
                        End Using
                    Case TreeViewParameters.FIELD_TYPE.Dbl
                        Using fP = New frmPUDouble(Me.mParent, frmIProperty.enMode.Edit, tbl.IsFolder)
                            fP.SetValues(tbl)
                            If fP.ShowDialog() = Windows.Forms.DialogResult.OK Then Code = fP.mPU.Code
                            fP.Close()
                        End Using
                    Case TreeViewParameters.FIELD_TYPE.List
                        Using fP = New frmPUList(Me.mParent, frmIProperty.enMode.Edit, tbl.IsFolder)
                            fP.SetValues(tbl)
                            If fP.ShowDialog() = Windows.Forms.DialogResult.OK Then Code = fP.mPU.Code
                            fP.Close()
                        End Using
                    Case TreeViewParameters.FIELD_TYPE.Dat
                        Using fP = New frmPUDate(Me.mParent, frmIProperty.enMode.Edit, tbl.IsFolder)
                            fP.SetValues(tbl)
                            If fP.ShowDialog() = Windows.Forms.DialogResult.OK Then Code = fP.mPU.Code
                            fP.Close()
                        End Using
                    Case Else
                        Throw New ExceptionTranslated(Translation.Message.Column_X_Is_Not_Valid, "TypeValue=" & tbl.TypeValue)
                End Select
            End Using
        Catch ex As Exception
            SendMessageBox(mParent, MsgBoxStyle.Exclamation, ex)
        End Try

        Return Code
    End Function

    ''' <summary>
    ''' Returns the code of the created parameter, or "" when the user cancels the type dialog or
    ''' the edit dialog, or when an error occurs. Errors are shown in a critical message box.
    ''' </summary>
    Public Function ShowCreateUserParameter(ByVal CodeParent As String) As String
        Dim mCode As String = ""
        Try
            Dim newCode As String = ""
            ' With an empty table, or with no parent code, the seed is "0". Otherwise the seed is
            ' the parent code plus the delimitation plus "0", so with CodeParent "A" and
            ' delimitation "." the seed is "A.0". An empty table ignores CodeParent.
            If Count = 0 Then
                newCode = GetNextCode("0", CodeDelimitation, CodeFormat, AutoResizeCodeFormat)
            ElseIf CodeParent.Length > 0 Then
                newCode = GetNextCode(CodeParent & CodeDelimitation & "0", CodeDelimitation, CodeFormat, AutoResizeCodeFormat)
            Else
                newCode = GetNextCode("0", CodeDelimitation, CodeFormat, AutoResizeCodeFormat)
            End If

            Dim allKeys() As String = Keys
            If Not allKeys Is Nothing Then
                ' Keeps generating the next code until it is absent from the key snapshot taken
                ' just before, so the proposed code does not collide with an existing key.
                Do While Array.IndexOf(allKeys, newCode) >= 0
                    newCode = GetNextCode(newCode, CodeDelimitation, CodeFormat, AutoResizeCodeFormat)
                Loop
            End If


            ' The type dialog starts on Text, and the chosen type selects which new parameter and
            ' Add-mode dialog are used below.
            Dim Type As TreeViewParameters.FIELD_TYPE = TreeViewParameters.FIELD_TYPE.Text
            Using fP As New frmPUTypeSelect()
                fP.TypeValue = Type
                If fP.ShowDialog() <> Windows.Forms.DialogResult.OK Then Return ""
                Type = fP.TypeValue
                fP.Close()
            End Using

            Select Case Type
                Case TreeViewParameters.FIELD_TYPE.Text
                    ' New parameters are built from the parent and a code with no row, unlike
                    ' Item, which wraps an existing row. Each dialog is opened in Add mode as a
                    ' non-folder.
                    Using tbl As New UserParameterText(Me.mParent, newCode, Nothing)
                        Using fP = New frmPUText(Me.mParent, frmIProperty.enMode.Add, False)
                            fP.SetValues(tbl)
                            If fP.ShowDialog() = Windows.Forms.DialogResult.OK Then
                                mCode = fP.mPU.Code
                            End If
                            fP.Close()
                        End Using
                    End Using
                Case TreeViewParameters.FIELD_TYPE.Bool
                    Using tbl As New UserParameterYesNo(Me.mParent, newCode, Nothing)
                        Using fP = New frmPUYesNo(Me.mParent, frmIProperty.enMode.Add, False)
                            fP.SetValues(tbl)
                            If fP.ShowDialog() = Windows.Forms.DialogResult.OK Then mCode = fP.mPU.Code
                            fP.Close()
                        End Using
                    End Using
                Case TreeViewParameters.FIELD_TYPE.Integer
                    Using tbl As New UserParameterInteger(Me.mParent, newCode, Nothing)
                        Using fP = New frmPUInteger(Me.mParent, frmIProperty.enMode.Add, False)
                            fP.SetValues(tbl)
                            If fP.ShowDialog() = Windows.Forms.DialogResult.OK Then mCode = fP.mPU.Code
                            fP.Close()
                        End Using
                    End Using
                Case TreeViewParameters.FIELD_TYPE.Dbl
                    Using tbl As New UserParameterDouble(Me.mParent, newCode, Nothing)
                        Using fP = New frmPUDouble(Me.mParent, frmIProperty.enMode.Add, False)
                            fP.SetValues(tbl)
                            If fP.ShowDialog() = Windows.Forms.DialogResult.OK Then mCode = fP.mPU.Code
                            fP.Close()
                        End Using
                    End Using
                Case TreeViewParameters.FIELD_TYPE.List
                    Using tbl As New UserParameterList(Me.mParent, newCode, Nothing)
                        Using fP = New frmPUList(Me.mParent, frmIProperty.enMode.Add, False)
                            fP.SetValues(tbl)
                            If fP.ShowDialog() = Windows.Forms.DialogResult.OK Then mCode = fP.mPU.Code
                            fP.Close()
                        End Using
                    End Using
                Case TreeViewParameters.FIELD_TYPE.Dat
                    Using tbl As New UserParameterDate(Me.mParent, newCode, Nothing)
                        Using fP = New frmPUDate(Me.mParent, frmIProperty.enMode.Add, False)
                            fP.SetValues(tbl)
                            If fP.ShowDialog() = Windows.Forms.DialogResult.OK Then mCode = fP.mPU.Code
                            fP.Close()
                        End Using
                    End Using
                Case Else
                    Throw New ExceptionTranslated(Translation.Message.Column_X_Is_Not_Valid, "TypeValue=" & Type)
            End Select

        Catch ex As Exception
            SendMessageBox(mParent, MsgBoxStyle.Critical, ex)
        End Try
        Return mCode
    End Function

#End Region

#Region "PUBLIC CONTROL VIEW"

    ''' <summary>
    ''' A Nothing view is ignored. The view is initialized with the table, the plugin's price,
    ''' quantity and rate rounding settings and the shared selections, then registered only once.
    ''' </summary>
    Public Sub SetToControlView(ByRef CView As ControlToView)
        If CView Is Nothing Then Exit Sub

        CView.Initialize(sData, mParent.Plugin.ArroundPrice, _
                         mParent.Plugin.ArroundQuantity, mParent.Plugin.ArroundRate, _
                         mSelections)
        If mUpdateControlView.IndexOf(CView) < 0 Then mUpdateControlView.Add(CView)
    End Sub

    ''' <summary>
    ''' Object overload for the interface. CType throws InvalidCastException if the argument is not
    ''' a ControlToView.
    ''' </summary>
    Public Sub SetToControlView(ByRef CView As Object) Implements IElements(Of IUserParameter).SetToControlView
        SetToControlView(CType(CView, ControlToView))
    End Sub

    ''' <summary>
    ''' Same as SetToControlView, but it also passes the printer document. The collector's tree
    ''' view, cast to ControlToView, is the object that gets registered for refreshes.
    ''' </summary>
    Public Sub SetToCollectorView(ByRef CView As CollectorView)
        If CView Is Nothing Then Exit Sub

        CView.Initialize(sData, mParent.Plugin.ArroundPrice, _
                         mParent.Plugin.ArroundQuantity, mParent.Plugin.ArroundRate, _
                         mSelections, mParent.Printer.Document)
        If mUpdateControlView.IndexOf(CType(CView.GetTreeView, ControlToView)) < 0 Then mUpdateControlView.Add(CType(CView.GetTreeView, ControlToView))
    End Sub

    Public Sub SetToCollectorView(ByRef CView As Object) Implements IElements(Of IUserParameter).SetToCollectorView
        SetToCollectorView(CType(CView, CollectorView))
    End Sub

    ''' <summary>
    ''' Each non-null registered view is refreshed. If none was refreshed, the table is refreshed
    ''' directly, along with the estimated specifications' articles link table when both exist.
    ''' </summary>
    Protected Friend Sub RefreshControlView()
        Dim refreshed As Boolean = False
        For Each itm As ControlToView In mUpdateControlView
            If Not itm Is Nothing Then
                refreshed = True
                itm.Refresh()
            End If
        Next
        If Not refreshed Then
            If Not sData Is Nothing Then sData.Refresh()
            If Not mParent.EstimatedSpecifications Is Nothing AndAlso Not mParent.EstimatedSpecifications.sDataArticlesLink Is Nothing Then mParent.EstimatedSpecifications.sDataArticlesLink.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Returns the registered views as an array. SetUpdateControlView takes such an array, replaces
    ''' the list with it, and re-initializes and refreshes each view against this table.
    ''' </summary>
    Friend Function GetUpdateControlView() As ControlToView() Implements IElements(Of IUserParameter).GetUpdateControlView
        Return mUpdateControlView.ToArray
    End Function

    Friend Sub SetUpdateControlView(ByRef Controls As ControlToView()) Implements IElements(Of IUserParameter).SetUpdateControlView
        mUpdateControlView.Clear()
        If Not Controls Is Nothing AndAlso Controls.Length > 0 Then
            mUpdateControlView.AddRange(Controls)
        End If
        For Each itm As ControlToView In mUpdateControlView
            itm.Initialize(sData, mParent.Plugin.ArroundPrice, _
                         mParent.Plugin.ArroundQuantity, mParent.Plugin.ArroundRate, _
                         mSelections)
            itm.Refresh()
        Next
    End Sub

#End Region

#End Region

#Region "Methodes Privatee"

    ''' <summary>
    ''' Copies the table's columns into a new set with the same table name, then appends each of Id,
    ''' Value, Type, Minimum, Maximum and Format that is missing. Id is added as a unique
    ''' primary-key string of at most 255 characters, and the others are added with empty or zero
    ''' defaults. For example, a table that already has Id and Value gets the other four added.
    ''' </summary>
    Public Function GetColumns() As Library.Columns Implements IElements(Of IUserParameter).GetColumns
        Dim cols As New Library.Columns(sData.Columns.NameOfTable)
        Dim elCol As Column
        For I As Integer = 0 To sData.Columns.Count - 1
            cols.Add(sData.Columns.Item(I))
        Next
        If cols.IndexOf("Id") < 0 Then
            elCol = New Column
            elCol.IsPrimaryKey = True
            elCol.Unique = True
            elCol.Name = "Id"
            elCol.Type = ColumnTypeDefinition.String
            elCol.MaxLength = 255
            cols.Add(elCol)
        End If
        If cols.IndexOf("Value") < 0 Then
            elCol = New Column
            elCol.Name = "Value"
            elCol.Type = ColumnTypeDefinition.String
            elCol.DefaultValue = ""
            cols.Add(elCol)
        End If
        If cols.IndexOf("Type") < 0 Then
            elCol = New Column
            elCol.Name = "Type"
            elCol.Type = ColumnTypeDefinition.Integer
            elCol.DefaultValue = 0
            cols.Add(elCol)
        End If
        If cols.IndexOf("Minimum") < 0 Then
            elCol = New Column
            elCol.Name = "Minimum"
            elCol.Type = ColumnTypeDefinition.Dbl
            elCol.DefaultValue = 0.0R
            cols.Add(elCol)
        End If
        If cols.IndexOf("Maximum") < 0 Then
            elCol = New Column
            elCol.Name = "Maximum"
            elCol.Type = ColumnTypeDefinition.Dbl
            elCol.DefaultValue = 0.0R
            cols.Add(elCol)
        End If
        If cols.IndexOf("Format") < 0 Then
            elCol = New Column
            elCol.Name = "Format"
            elCol.Type = ColumnTypeDefinition.String
            elCol.DefaultValue = ""
            cols.Add(elCol)
        End If
        Return cols
    End Function

    ''' <summary>
    ''' These three helpers hand the code and the table's delimitation, or the table itself for
    ''' formatting, to Generals.
    ''' </summary>
    Public Function GetEndCode(ByVal Code As String) As String Implements IElements(Of IUserParameter).GetEndCode
        Return Generals.GetEndCode(Code, sData.CodeDelimitation)
    End Function

    Public Function GetFormatedCode(ByVal Code As String) As String Implements IElements(Of IUserParameter).GetFormatedCode
        Return Generals.MakeFormatCode(Code, sData)
    End Function

    Public Function GetParentCode(ByVal Code As String) As String Implements IElements(Of IUserParameter).GetParentCode
        Return Generals.GetParentCode(Code, sData.CodeDelimitation)
    End Function

#End Region

End Class
