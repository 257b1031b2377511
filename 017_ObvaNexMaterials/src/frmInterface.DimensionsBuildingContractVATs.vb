' Handles the main interface's menu commands for three tables: dimensions (with their units),
' building-contract lines and VAT rates. It also covers the general menu for updates, find and
' code/title display. Each table command reads the focused code from its CollectorView, looks the
' record up in the matching collection of mMaterials, then opens a property dialog or changes the
' collection. After a change, the view either gets a new focused node or has
' OnSelectedNode_Changed raised on its current one. Errors are caught inside each handler and
' shown through SendMessageBox, so a wait cursor set before a Try is reset after it.
Imports ObvaNex.Library.Translation
Imports ObvaNex.Library
Partial Friend Class frmInterface

    Inherits ObvaNex.Library.frmIFORM
#Region "Events Controles in the PartialClass"
#End Region

#Region "Cotations"
    ''' <summary>
    ''' Deletes the codes MakeListRemove collects from cvDimensions after a Yes to the translated
    ''' confirmation. Focus then moves to the key that now sits at the removed node's old position.
    ''' The position is read before Remove, since the focused code may no longer exist afterwards.
    ''' Example: focus at index 6 of 8 keys and three keys removed leaves 5 keys, so Index is
    ''' clamped from 6 to 4 and the last key is focused.
    ''' </summary>
    Private Sub mnuDimensionRemove_Click(sender As Object, e As EventArgs) Handles mnuDimensionRemove.Click
        Cursor = Cursors.WaitCursor
        Try
            If MsgBox(Translator.Translate(Message.ConfirmDelete), MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                Dim Index As Integer = 0
                Dim Dimensions As List(Of String) = MakeListRemove(cvDimensions)
                Index = mMaterials.Dimensions.IndexOf(cvDimensions.SelectedNode)
                mMaterials.Dimensions.Remove(Dimensions.ToArray)
                Dim collection As String() = mMaterials.Dimensions.Keys
                If collection IsNot Nothing AndAlso collection.Length > 0 Then
                    If Index > collection.Length - 1 Then Index = collection.Length - 1
                    ' When the key at that position is already the focused node, it is not
                    ' assigned again; OnSelectedNode_Changed is called directly instead, so the
                    ' view still reacts to the removal.
                    If cvDimensions.SelectedNode = collection(Index) Then
                        cvDimensions.OnSelectedNode_Changed(cvDimensions.SelectedNode)
                    Else
                        cvDimensions.SelectedNode = collection(Index)
                    End If
                Else
                    ' No key is left, but the change event is still raised with the old focused
                    ' code so the view can react to the emptied collection.
                    cvDimensions.OnSelectedNode_Changed(cvDimensions.SelectedNode)
                End If
            End If
        Catch smex As Exception
            ' A failure anywhere in the confirmation or removal ends up here as a warning, and the
            ' cursor reset below still runs.
            SendMessageBox(Parent, MsgBoxStyle.Exclamation, smex)
        End Try
        Cursor = Cursors.Default
    End Sub
    ''' <summary>
    ''' The selection commands of this menu forward to the shared selection handlers, passing sender
    ''' and e through unchanged.
    ''' </summary>
    Private Sub mnuDimensionSelectAll_Click(sender As Object, e As EventArgs) Handles mnuDimensionSelectAll.Click
        mnuSelectAll_Click(sender, e)
    End Sub
    Private Sub mnuDimensionSelectByParameters_Click(sender As Object, e As EventArgs) Handles mnuDimensionSelectByParameters.Click
        mnuSelectByParameters_Click(sender, e)
    End Sub
    Private Sub mnuDeminsionUnselectall_Click(sender As Object, e As EventArgs) Handles mnuDimensionUnselectall.Click
        mnuUnSelectAll_Click(sender, e)
    End Sub
    Private Sub mnuDimensionUnselectByParameters_Click(sender As Object, e As EventArgs) Handles mnuDimensionUnselectByParameters.Click
        mnuUnSelectByParameters_Click(sender, e)
    End Sub
    ''' <summary>
    ''' Opens the edit dialog for one code of the dimensions table. A code containing
    ''' CodeDelimitation (InStr gives a position above 0) is treated as a unit, taken from
    ''' Dimensions.Units and edited with frmUnit. Any other code is a dimension edited with
    ''' frmDimension. When FindIfInSelection is True and the view holds a selection, the dialog
    ''' title shows the selection count, SetValues gets True and ShowOption is called; otherwise
    ''' only the one record is loaded.
    ''' </summary>
    Sub ShowDimension(ByVal Code As String, ByVal FindIfInSelection As Boolean)
        If InStr(Code, mMaterials.Dimensions.CodeDelimitation) > 0 Then
            Try
                Using uniteInfo As UnitDefinition = mMaterials.Dimensions.Units(Code)
                    ' An unknown code opens no dialog and shows no message.
                    If uniteInfo Is Nothing Then Return
                    Using fUnit As New frmUnit(Parent, ObvaNex.Library.frmIProperty.enMode.Modify)
                        fUnit.Text &= " - " & Translator.Translate(Message.F52364_Modify)
                        If FindIfInSelection Then
                            If cvDimensions.Selections.Count > 0 Then
                                fUnit.Text &= " (" & cvDimensions.Selections.Count & ")"
                                fUnit.SetValues(uniteInfo, True)
                                fUnit.ShowOption()
                            Else
                                fUnit.SetValues(uniteInfo, False)
                            End If
                        Else
                            fUnit.SetValues(uniteInfo, False)
                        End If
                        ' Only OK re-raises the selection change so the views reload the edited
                        ' record; Cancel leaves them untouched.
                        If fUnit.ShowDialog() = Windows.Forms.DialogResult.OK Then
                            cvDimensions.OnSelectedNode_Changed(Me.cvDimensions.SelectedNode)
                        End If
                        fUnit.Close()
                    End Using
                End Using
            Catch smex As Exception
                SendMessageBox(Parent, MsgBoxStyle.Exclamation, smex)
            End Try
        Else
            Try
                ' Dimension codes are looked up through the collection's default indexer rather
                ' than through Units.
                Using cotationInfo As DimensionDefinition = mMaterials.Dimensions(Code)
                    If cotationInfo Is Nothing Then Return
                    Using fDimension As New frmDimension(Parent, ObvaNex.Library.frmIProperty.enMode.Modify)
                        fDimension.Text &= " - " & Translator.Translate(Message.F52364_Modify)
                        If FindIfInSelection Then
                            If cvDimensions.Selections.Count > 0 Then
                                fDimension.Text &= " (" & cvDimensions.Selections.Count & ")"
                                fDimension.SetValues(cotationInfo, True)
                                fDimension.ShowOption()
                            Else
                                fDimension.SetValues(cotationInfo, False)
                            End If
                        Else
                            fDimension.SetValues(cotationInfo, False)
                        End If
                        If fDimension.ShowDialog() = Windows.Forms.DialogResult.OK Then
                            cvDimensions.OnSelectedNode_Changed(Me.cvDimensions.SelectedNode)
                        End If
                        fDimension.Close()
                    End Using
                End Using
            Catch smex As Exception
                SendMessageBox(Parent, MsgBoxStyle.Exclamation, smex)
            End Try
        End If
    End Sub
#End Region

#Region "Building Contract"
    ''' <summary>
    ''' Modify passes True, so the dialog applies to the current multi-selection when there is one.
    ''' </summary>
    Private Sub mnuBuildingContractModify_Click(sender As Object, e As EventArgs) Handles mnuBuildingContractModify.Click
        Cursor = Cursors.WaitCursor
        ShowBuildingContract(Me.cvBuildingContract.SelectedNode, True)
        Cursor = Cursors.Default
    End Sub
    ''' <summary>
    ''' ModifyGravity passes False, so only the focused line is loaded, even when several lines are
    ''' selected.
    ''' </summary>
    Private Sub mnuBuildingContractModifyGravity_Click(sender As Object, e As EventArgs) Handles mnuBuildingContractModifyGravity.Click
        Cursor = Cursors.WaitCursor
        ShowBuildingContract(Me.cvBuildingContract.SelectedNode, False)
        Cursor = Cursors.Default
    End Sub
    Private Sub mnuBuildingContractAddBottom_Click(sender As Object, e As EventArgs) Handles mnuBuildingContractAddBottom.Click
        Cursor = Cursors.WaitCursor
        BuildingContractAdd(False)
        Cursor = Cursors.Default
    End Sub
    Private Sub mnuBuildingContractAddUnder_Click(sender As Object, e As EventArgs) Handles mnuBuildingContractAddUnder.Click
        Cursor = Cursors.WaitCursor
        BuildingContractAdd(True)
        Cursor = Cursors.Default
    End Sub
    ''' <summary>
    ''' Creates a building-contract line through ShowCreateBuildingContract. With an empty
    ''' collection the parent code stays empty. Otherwise Under makes the focused node the parent,
    ''' while False passes the parent code that GetParentCode derives from the focused node with
    ''' CodeDelimitation.
    ''' </summary>
    Private Sub BuildingContractAdd(Under As Boolean)
        Try
            Dim parentCode As String = ""
            If mMaterials.BuildingContract.Count > 0 Then
                If Under Then
                    parentCode = cvBuildingContract.SelectedNode
                Else
                    parentCode = GetParentCode(cvBuildingContract.SelectedNode, mMaterials.BuildingContract.CodeDelimitation)
                End If
            End If
            ' The variable is reused for the returned code: a non-empty result becomes the focused
            ' node, and an empty one leaves the focus where it was.
            parentCode = mMaterials.BuildingContract.ShowCreateBuildingContract(parentCode)
            If parentCode.Length > 0 Then cvBuildingContract.SelectedNode = parentCode
        Catch ex As Exception
            ' Unlike the other handlers, failures here are sent to mMaterials and flagged as
            ' critical.
            SendMessageBox(mMaterials, MsgBoxStyle.Critical, ex)
        End Try
    End Sub
    Private Sub mnuBuildingContractDuplicate_Click(sender As Object, e As EventArgs) Handles mnuBuildingContractDuplicate.Click
        Cursor = Cursors.WaitCursor
        Try
            ' frmDuplicate receives the existing keys, the focused code and the collection's code
            ' delimiter, code format and auto-resize setting.
            Using fDuplicate As New ObvaNex.Library.frmDuplicate(Parent.BuildingContract.Keys, cvBuildingContract.SelectedNode, Parent.BuildingContract.CodeDelimitation, Parent.BuildingContract.CodeFormat, Parent.BuildingContract.AutoResizeCodeFormat)
                If fDuplicate.ShowDialog() = Windows.Forms.DialogResult.OK Then
                    ' On OK, DuplicateCode copies the focused line under the code entered in the
                    ' dialog, and the view is then redrawn.
                    mMaterials.BuildingContract.DuplicateCode(cvBuildingContract.SelectedNode, fDuplicate.NewCode)
                    cvBuildingContract.Refresh()
                End If
                fDuplicate.Close()
            End Using
        Catch ex As Exception
            SendMessageBox(Parent, MsgBoxStyle.Exclamation, ex)
        End Try
        Cursor = Cursors.Default
    End Sub
    ''' <summary>
    ''' ShiftCode acts on the focused code at once, with no confirmation and no wait cursor; the
    ''' view is redrawn afterwards.
    ''' </summary>
    Private Sub mnuBuildingContractShift_Click(sender As Object, e As EventArgs) Handles mnuBuildingContractShift.Click
        Try
            mMaterials.BuildingContract.ShiftCode(cvBuildingContract.SelectedNode)
            cvBuildingContract.Refresh()
        Catch smex As Exception
            SendMessageBox(Parent, MsgBoxStyle.Exclamation, smex)
        End Try
    End Sub
    ''' <summary>
    ''' Same removal flow as for dimensions: confirm, collect codes with MakeListRemove, remember
    ''' the focused code's index, remove, then focus the key now at that index, clamped to the last
    ''' one.
    ''' </summary>
    Private Sub mnuBuildingContractRemove_Click(sender As Object, e As EventArgs) Handles mnuBuildingContractRemove.Click
        Cursor = Cursors.WaitCursor
        Try
            If MsgBox(Translator.Translate(Message.ConfirmDelete), MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                Dim Index As Integer = 0
                Dim BuildingContractCodes As List(Of String) = MakeListRemove(cvBuildingContract)
                Index = mMaterials.BuildingContract.IndexOf(cvBuildingContract.SelectedNode)
                mMaterials.BuildingContract.Remove(BuildingContractCodes.ToArray)
                Dim collection As String() = mMaterials.BuildingContract.Keys
                If collection IsNot Nothing AndAlso collection.Length > 0 Then
                    If Index > collection.Length - 1 Then Index = collection.Length - 1
                    If cvBuildingContract.SelectedNode = collection(Index) Then
                        cvBuildingContract.OnSelectedNode_Changed(cvBuildingContract.SelectedNode)
                    Else
                        cvBuildingContract.SelectedNode = collection(Index)
                    End If
                Else
                    cvBuildingContract.OnSelectedNode_Changed(cvBuildingContract.SelectedNode)
                End If
            End If
        Catch smex As Exception
            SendMessageBox(Parent, MsgBoxStyle.Exclamation, smex)
        End Try
        Cursor = Cursors.Default
    End Sub
    Private Sub mnuBuildingContractSelectAll_Click(sender As Object, e As EventArgs) Handles mnuBuildingContractSelectAll.Click
        mnuSelectAll_Click(sender, e)
    End Sub
    Private Sub mnuBuildingContractSelectByParameters_Click(sender As Object, e As EventArgs) Handles mnuBuildingContractSelectByParameters.Click
        mnuSelectByParameters_Click(sender, e)
    End Sub
    Private Sub mnuBuildingContractUnselectall_Click(sender As Object, e As EventArgs) Handles mnuBuildingContractUnselectall.Click
        mnuUnSelectAll_Click(sender, e)
    End Sub
    Private Sub mnuBuildingContractUnselectByParameters_Click(sender As Object, e As EventArgs) Handles mnuBuildingContractUnselectByParameters.Click
        mnuUnSelectByParameters_Click(sender, e)
    End Sub
    ''' <summary>
    ''' Edits one building-contract line. frmBuildingContract is built with the line's IsFolder
    ''' flag. The selection branch works as in ShowDimension: the count goes in the title, and
    ''' SetValues with True plus ShowOption are used only when FindIfInSelection is True and the
    ''' view has selections.
    ''' </summary>
    Sub ShowBuildingContract(ByVal Code As String, ByVal FindIfInSelection As Boolean)
        Try
            Using BuildingContractInfo As BuildingContract_Line = mMaterials.BuildingContract(Code)
                If BuildingContractInfo Is Nothing Then Return
                Using Form As New frmBuildingContract(Parent, ObvaNex.Library.frmIProperty.enMode.Modify, BuildingContractInfo.IsFolder)
                    Form.Text &= " - " & Translator.Translate(Message.F52364_Modify)
                    If FindIfInSelection Then
                        If Me.cvBuildingContract.Selections.Count > 0 Then
                            Form.Text &= " (" & Me.cvBuildingContract.Selections.Count & ")"
                            Form.SetValues(BuildingContractInfo, True)
                            Form.ShowOption()
                        Else
                            Form.SetValues(BuildingContractInfo, False)
                        End If
                    Else
                        Form.SetValues(BuildingContractInfo, False)
                    End If
                    ' OK re-raises the selection change on the focused node so the views reload
                    ' the edited line; the view itself is not refreshed here.
                    If Form.ShowDialog = Windows.Forms.DialogResult.OK Then
                        cvBuildingContract.OnSelectedNode_Changed(cvBuildingContract.SelectedNode)
                    End If
                    Form.Close()
                End Using
            End Using
        Catch smex As Exception
            SendMessageBox(Parent, MsgBoxStyle.Exclamation, smex)
        End Try
    End Sub
#End Region

#Region "VAT"
    Private Sub mnuVATSModify_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuVATSModify.Click
        Cursor = Cursors.WaitCursor
        ShowVAT(Me.cvVATS.SelectedNode, True)
        Cursor = Cursors.Default
    End Sub
    Private Sub mnuVATSAdd_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuVATSAdd.Click
        Cursor = Cursors.WaitCursor
        ' GetNextCode proposes a code from the focused VAT node with "." as delimiter; VATSAdd
        ' then checks that it is free.
        Dim code As String = GetNextCode(cvVATS.SelectedNode, ".", "", False, True)
        VATSAdd(code)
        Cursor = Cursors.Default
    End Sub
    ''' <summary>
    ''' Creates a VAT record and opens frmVAT in Add mode. Codes must be numeric: CInt(Code) throws
    ''' for a non-numeric code, and that error is shown as a warning.
    ''' </summary>
    Private Sub VATSAdd(Code As String)
        Try
            ' Keeps asking GetNextValeur for another code while IndexOf finds the current one, so
            ' the new record never takes a code already present in VATs at that moment.
            While mMaterials.VATs.IndexOf(Code) >= 0
                Code = GetNextValeur(Code, True, True, False)
            End While
            Using VATInfo As New VATDefinition(mMaterials, CInt(Code), Nothing)
                If VATInfo Is Nothing Then Throw New ExceptionTranslated(52123)
                Using Form As New frmVAT(Parent, ObvaNex.Library.frmIProperty.enMode.Add)
                    Form.SetValues(VATInfo, False)
                    ' On OK the view is refreshed first; then the new record's integer code,
                    ' turned back into text with CStr, becomes the focused node.
                    If Form.ShowDialog() = Windows.Forms.DialogResult.OK Then
                        cvVATS.Refresh()
                        cvVATS.SelectedNode = CStr(VATInfo.Code)
                    End If
                    Form.Close()
                End Using
            End Using
        Catch smex As Exception
            SendMessageBox(Parent, MsgBoxStyle.Exclamation, smex)
        End Try
    End Sub
    ''' <summary>
    ''' Deletes VAT codes after confirmation. Without a multi-selection only the focused node is
    ''' removed. With one, the selected keys are removed, whether or not they include the focused
    ''' node.
    ''' </summary>
    Private Sub mnuVATSRemove_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuVATSRemove.Click
        Cursor = Cursors.WaitCursor
        Try
            If MsgBox(Translator.Translate(Message.ConfirmDelete), MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                Dim Index As Integer = 0
                Dim VATSCodes As String()
                If cvVATS.Selections.Count = 0 Then
                    ReDim VATSCodes(0)
                    VATSCodes(0) = Me.cvVATS.SelectedNode
                Else
                    VATSCodes = Me.cvVATS.Selections.Keys
                End If
                ' Index is taken before removal, and the view is refreshed before Keys is read.
                ' Focus then moves to the key at that index, clamped to the last key: for example,
                ' index 3 with 2 keys left becomes 1.
                Index = mMaterials.VATs.IndexOf(Me.cvVATS.SelectedNode)
                mMaterials.VATs.Remove(VATSCodes)
                Me.cvVATS.Refresh()
                Dim collection As String() = mMaterials.VATs.Keys
                If collection IsNot Nothing AndAlso collection.Length > 0 Then
                    If Index > collection.Length - 1 Then Index = collection.Length - 1
                    If cvVATS.SelectedNode = collection(Index) Then
                        cvVATS.OnSelectedNode_Changed(cvVATS.SelectedNode)
                    Else
                        cvVATS.SelectedNode = collection(Index)
                    End If
                Else
                    cvVATS.OnSelectedNode_Changed(cvVATS.SelectedNode)
                End If
            End If
        Catch ex As Exception
            SendMessageBox(Parent, MsgBoxStyle.Exclamation, ex)
        End Try
        Cursor = Cursors.Default
    End Sub
    ''' <summary>
    ''' Edits one VAT rate with frmVAT in Modify mode, with the same selection-count title and
    ''' ShowOption handling as the other Show methods.
    ''' </summary>
    Sub ShowVAT(ByVal Code As String, ByVal FindIfInSelection As Boolean)
        Try
            Using VATInfo As VATDefinition = mMaterials.VATs(Code)
                If VATInfo Is Nothing Then Return
                Using fForm As New frmVAT(Parent, ObvaNex.Library.frmIProperty.enMode.Modify)
                    fForm.Text &= " - " & Translator.Translate(Message.F52364_Modify)
                    If FindIfInSelection Then
                        If cvVATS.Selections.Count > 0 Then
                            fForm.Text &= " (" & cvVATS.Selections.Count & ")"
                            fForm.SetValues(VATInfo, True)
                            fForm.ShowOption()
                        Else
                            fForm.SetValues(VATInfo, False)
                        End If
                    Else
                        fForm.SetValues(VATInfo, False)
                    End If
                    ' Unlike ShowBuildingContract, OK refreshes the whole view before re-raising
                    ' the selection change.
                    If fForm.ShowDialog() = Windows.Forms.DialogResult.OK Then
                        cvVATS.Refresh()
                        cvVATS.OnSelectedNode_Changed(cvVATS.SelectedNode)
                    End If
                    fForm.Close()
                End Using
            End Using
        Catch smex As Exception
            SendMessageBox(Parent, MsgBoxStyle.Exclamation, smex)
        End Try
    End Sub
#End Region

#Region "Menu"
    ''' <summary>
    ''' Checks for a newer program version. AskUpgrade is initialised with the running version's
    ''' major, minor and revision numbers and the Materials program range. If AskServeur is True and
    ''' the user agrees, a download is attempted; if it is False, a translated message is shown
    ''' instead.
    ''' </summary>
    Private Sub mnuUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuUpdate.Click
        Try
            Using AU As New ObvaNex.Library.AskUpgrade
                AU.Initialisation(Parent.Version.Major, Parent.Version.Minor, Parent.Version.Revision, ObvaNex.Library.GammeOfProgram.Materials)
                If AU.AskServeur Then
                    If MsgBox(Translator.Translate(22810), MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                        Dim FilePath As String = New String("")
                        ' FilePath starts empty; only when DownloadFile returns True is its value
                        ' kept in mFileForUpgrade and the form closed.
                        If AU.DownloadFile(FilePath) Then
                            mFileForUpgrade = FilePath
                            Me.Close()
                        End If
                    End If
                Else
                    MsgBox(Translator.Translate(22811))
                End If
            End Using
        Catch ex As Exception
            ' If any step of the check throws, a fixed version web address is handed to
            ' Process.Start instead, and Exit Sub leaves at once.
            Try
                Using p As New Process
                    p.StartInfo.FileName = "http://www.vendor.example/version/"
                    p.Start()
                    p.Close()
                End Using
                Exit Sub
            Catch ex_Process As Exception
                'Hummm Process ne marche pas ne rien faire
            End Try
        End Try
    End Sub
    ''' <summary>
    ''' Closing from the menu only hides the form, so the form object and its state are kept; the
    ''' upgrade path above calls Me.Close instead.
    ''' </summary>
    Private Sub mnuClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuClose.Click
        Hide()
    End Sub
    ''' <summary>
    ''' Shows the find window, reusing the one held in fFind. A new window is built only when fFind
    ''' is Nothing; its combo box is filled with the WordFind history and the last entry is
    ''' selected. If Show throws, fFind is cleared and the loop builds a fresh window; Exit Do is
    ''' reached only after Show succeeds.
    ''' </summary>
    Private Sub mnuFind_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFind.Click
        Do
            If fFind Is Nothing Then
                fFind = New frmFind(Me)
                If WordFind.Count > 0 Then
                    For Each Word As String In WordFind
                        fFind.cmbShearched.Items.Add(Word)
                    Next
                    fFind.cmbShearched.SelectedIndex = fFind.cmbShearched.Items.Count - 1
                End If
            End If
            Try
                fFind.Show()
            Catch ex As Exception
                fFind = Nothing
                Continue Do
            End Try
            Exit Do
        Loop
    End Sub
    ''' <summary>
    ''' Shows complete codes with titles in the view of the table picked by ToolChecked. Dimensions
    ''' is handled apart: its codes are hidden with eCodeView.None, only titles are shown, and the
    ''' method returns early. An unknown tool is reported as critical and no view changes. For the
    ''' other tables, UpdateShowHide_TreeTable_CodeTitle is called with the changed view after its
    ''' refresh.
    ''' </summary>
    Private Sub mnuLongCodeAndTitle_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuLongCodeAndTitle.Click
        Cursor = Cursors.WaitCursor
        Dim cvToChange As ObvaNex.Library.CollectorView = Nothing
        Select Case ToolChecked
            Case TableOfMaterial.Name.Works
                cvToChange = cvWorks
            Case TableOfMaterial.Name.Articles
                cvToChange = cvArticles
            Case TableOfMaterial.Name.BuildingContract
                cvToChange = cvBuildingContract
            Case TableOfMaterial.Name.TechnicalSpecifications
                cvToChange = cvTechnicalSpecification
            Case TableOfMaterial.Name.Contractors
                cvToChange = cvContractors
            Case TableOfMaterial.Name.Dimensions
                cvDimensions.ShowCode = ObvaNex.Library.ControlToView.eCodeView.None
                cvDimensions.ShowTitle = True
                cvDimensions.Refresh()
                UpdateShowHide_TreeTable_CodeTitle(Me.cvDimensions)
                Cursor = Cursors.Default
                Exit Sub
            Case TableOfMaterial.Name.VAT
                cvToChange = cvVATS
            Case Else
                SendMessageBox(mMaterials, MsgBoxStyle.Critical, New Exception("Undetermined Tool"))
                Cursor = Cursors.Default
                Exit Sub
        End Select
        cvToChange.ShowCode = ObvaNex.Library.ControlToView.eCodeView.Complete
        cvToChange.ShowTitle = True
        cvToChange.Refresh()
        UpdateShowHide_TreeTable_CodeTitle(cvToChange)
        Cursor = Cursors.Default
    End Sub
    ''' <summary>
    ''' Same dispatch as the long form but sets eCodeView.Short; the dimensions view again shows
    ''' titles only, with no code.
    ''' </summary>
    Private Sub mnuShortCodeAndTitle_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuShortCodeAndTitle.Click
        Cursor = Cursors.WaitCursor
        Dim cvToChange As ObvaNex.Library.CollectorView = Nothing
        Select Case ToolChecked
            Case TableOfMaterial.Name.Works
                cvToChange = Me.cvWorks
            Case TableOfMaterial.Name.Articles
                cvToChange = Me.cvArticles
            Case TableOfMaterial.Name.BuildingContract
                cvToChange = Me.cvBuildingContract
            Case TableOfMaterial.Name.TechnicalSpecifications
                cvToChange = Me.cvTechnicalSpecification
            Case TableOfMaterial.Name.Contractors
                cvToChange = Me.cvContractors
            Case TableOfMaterial.Name.Dimensions
                cvDimensions.ShowCode = ObvaNex.Library.ControlToView.eCodeView.None
                cvDimensions.ShowTitle = True
                cvDimensions.Refresh()
                UpdateShowHide_TreeTable_CodeTitle(Me.cvDimensions)
                Cursor = Cursors.Default
                Exit Sub
            Case TableOfMaterial.Name.VAT
                cvToChange = Me.cvVATS
            Case Else
                SendMessageBox(mMaterials, MsgBoxStyle.Critical, New Exception("Undetermined Tool"))
                Cursor = Cursors.Default
                Exit Sub
        End Select
        cvToChange.ShowCode = ObvaNex.Library.ControlToView.eCodeView.Short
        cvToChange.ShowTitle = True
        cvToChange.Refresh()
        UpdateShowHide_TreeTable_CodeTitle(cvToChange)
        Cursor = Cursors.Default
    End Sub
#End Region
End Class
