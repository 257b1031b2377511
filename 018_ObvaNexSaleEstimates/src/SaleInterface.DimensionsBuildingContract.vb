' Handles the context-menu, property-form and drag-and-drop actions of the dimension and
' building-contract views in the sale-estimate control, working on the shared mSaleEstimates data,
' the mMaterials library and the cv* tree views. Menu items either forward to the shared button
' handlers or open a modal property form through ShowDimension or ShowBuildingContract, which
' re-raise the selected-node change of the affected views when the form returns OK. Lines copied
' from the library, by menu or by drop, get a code built from the target node plus the end of the
' library code. That code is advanced with GetNextCode until it is absent from the existing keys,
' and then the line is added. The library-add, shift, remove and drop paths open an undo group
' before they add, update or remove rows, so each action is undone as one group.
Imports ObvaNex.Library
Imports ObvaNex.Materials

Partial Public Class SaleInterface
    Inherits System.Windows.Forms.UserControl

#Region "Dimensions"
    ''' <summary>
    ''' Dimension menu entries forward to the toolbar button handlers with the same sender and
    ''' arguments, so menu and buttons share one selection behaviour.
    ''' </summary>
    Private Sub mnuDimensionSelectByParameters_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDimensionSelectByParameters.Click
        btSelectByParameters_Click(sender, e)
    End Sub
    Private Sub mnuDimensionUnselectall_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDimensionUnselectall.Click
        btUnselectAll_Click(sender, e)
    End Sub
    Private Sub mnuDimensionUnselectByParameters_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDimensionUnselectByParameters.Click
        btUnselectByParameters_Click(sender, e)
    End Sub

    ''' <summary>Display the form of properties of the Measured.</summary>
    ''' <param name="Code">Identifier of the Measured to display.</param>
    ''' <param name="FindIfInSelection">The measured is selected by the options in the selection.</param>
    Public Sub ShowDimension(ByVal Code As String, ByVal FindIfInSelection As Boolean)
        Try
            ' A code that contains the dimension table's delimiter is a unit under a dimension and
            ' is edited in frmUnit; a code without it is a top-level dimension edited in
            ' frmDimension. For example, if the delimiter were ".", "A.1" would open the unit form
            ' and "A" the dimension form.
            If Code.Contains(mSaleEstimates.Dimensions.sData.CodeDelimitation) Then
                ' A code with no matching unit leaves silently without showing a form; the Exit
                ' Sub still disposes the Using block.
                Using Unit As UnitDefinition = mSaleEstimates.Dimensions.Units(Code)
                    If Unit Is Nothing Then Exit Sub
                    Using frmU As New frmUnit(mSaleEstimates, frmIProperty.enMode.Modify)
                        frmU.Text &= " - " & Translator.Translate(Translation.Message.msMod_RenameSelection)
                        ' Selection mode applies only when the caller asks for it and at least one
                        ' node is selected; the title then shows the selection count and SetValues
                        ' gets True. In every other case the form edits only this unit.
                        If FindIfInSelection Then
                            If cvDimensions.Selections.Count > 0 Then
                                frmU.Text &= " (" & cvDimensions.Selections.Count & ")"
                                frmU.SetValues(Unit, True)
                                frmU.ShowOption()
                            Else
                                frmU.SetValues(Unit, False)
                            End If
                        Else
                            frmU.SetValues(Unit, False)
                        End If
                        ' After OK, each view that shows unit data is refreshed by re-raising its
                        ' selected-node change with the node it already has.
                        If frmU.ShowDialog = Windows.Forms.DialogResult.OK Then
                            cvDimensions.OnSelectedNode_Changed(cvDimensions.SelectedNode)
                            cvQuantitative.OnSelectedNode_Changed(cvQuantitative.SelectedNode)
                            cvLocations.OnSelectedNode_Changed(cvLocations.SelectedNode)
                            cvEstimatedSpecs.OnSelectedNode_Changed(cvEstimatedSpecs.SelectedNode)
                            cvArticles.OnSelectedNode_Changed(cvArticles.SelectedNode)
                            cvBuildingContract.OnSelectedNode_Changed(cvBuildingContract.SelectedNode)
                        End If
                        ' The form is closed explicitly before the Using block disposes it.
                        frmU.Close()
                    End Using
                End Using
            Else
                ' Same flow as the unit branch, but only the dimensions view is refreshed after
                ' OK.
                Using Dim_Renamed As DimensionDefinition = mSaleEstimates.Dimensions.Item(Code)
                    If Dim_Renamed Is Nothing Then Exit Sub

                    Using frmD As New frmDimension(mSaleEstimates, frmIProperty.enMode.Modify)
                        frmD.Text &= " - " & Translator.Translate(Translation.Message.msMod_RenameSelection)
                        If FindIfInSelection Then
                            If cvDimensions.Selections.Count > 0 Then
                                frmD.Text &= " (" & cvDimensions.Selections.Count & ")"
                                frmD.SetValues(Dim_Renamed, True)
                                frmD.ShowOption()
                            Else
                                frmD.SetValues(Dim_Renamed, False)
                            End If
                        Else
                            frmD.SetValues(Dim_Renamed, False)
                        End If
                        If frmD.ShowDialog = Windows.Forms.DialogResult.OK Then
                            cvDimensions.OnSelectedNode_Changed(cvDimensions.SelectedNode)
                        End If
                        frmD.Close()
                    End Using
                End Using
            End If

        Catch ex As Exception
            ' Any failure in either branch ends in a critical message box and is not rethrown.
            SendMessageBox(mSaleEstimates, MsgBoxStyle.Critical, ex)
        End Try
    End Sub
#End Region

#Region "BuildingContract"
    Private Sub mnuBuildingContractCloseMenu_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuBuildingContractCloseMenu.Click

    End Sub
    ''' <summary>
    ''' Modify asks for selection-aware editing (True), while ModifyGravity edits only the selected
    ''' node (False). ShowBuildingContract catches its own exceptions, so the cursor reset is
    ''' reached.
    ''' </summary>
    Private Sub mnuBuildingContractModify_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuBuildingContractModify.Click
        Me.Cursor = Cursors.WaitCursor
        ShowBuildingContract(cvBuildingContract.SelectedNode, True)
        Me.Cursor = Cursors.Default
    End Sub
    Private Sub mnuBuildingContractModifyGravity_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuBuildingContractModifyGravity.Click
        Me.Cursor = Cursors.WaitCursor
        ShowBuildingContract(cvBuildingContract.SelectedNode, False)
        Me.Cursor = Cursors.Default
    End Sub
    ''' <summary>
    ''' "Bottom" adds a sibling of the selected node: BuildingContractAdd(False) uses the node's
    ''' parent as prefix.
    ''' </summary>
    Private Sub mnuBuildingContractAddBottomNew_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuBuildingContractAddBottomNew.Click
        Me.Cursor = Cursors.WaitCursor
        BuildingContractAdd(False)
        Me.Cursor = Cursors.Default
    End Sub
    ''' <summary>
    ''' Adds a copy of a library building-contract line as a sibling of the selected node; folders
    ''' cannot be picked in the selection form.
    ''' </summary>
    Private Sub mnuBuildingContractAddBottomLibrary_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuBuildingContractAddBottomLibrary.Click
        Using frmS As New frmSelectionInTree
            frmS.FolderIsSelectable = False
            With frmS
                ' The selection form's tree is filled from the materials library, so .SelectedCode
                ' is a library code and not an estimate code.
                Me.mMaterials.BuildingContract.SetToControlView(.LibraryView)
                If .ShowDialog(False) = Windows.Forms.DialogResult.OK Then
                    Dim Code As String = ""
                    Using BuildingContract_Line As ObvaNex.Materials.BuildingContract_Line = mMaterials.BuildingContract(.SelectedCode)
                        ' With no lines in the estimate yet the prefix stays empty and the new
                        ' line goes to the top level; otherwise the selected node's parent is the
                        ' prefix.
                        If mSaleEstimates.BuildingContract.Count > 0 Then Code = GetParentCode(cvBuildingContract.SelectedNode, mSaleEstimates.BuildingContract.CodeDelimitation)
                        If Code.Length > 0 Then
                            ' The new code is the prefix, the estimate's delimiter, then the part
                            ' GetEndCode returns for the library code, read with the library's own
                            ' delimiter.
                            Code &= mSaleEstimates.BuildingContract.CodeDelimitation & GetEndCode(.SelectedCode, mMaterials.BuildingContract.CodeDelimitation)
                        Else
                            Code = GetEndCode(.SelectedCode, mMaterials.BuildingContract.CodeDelimitation)
                        End If
                        ' Gives a unique code to the record
                        Dim Keys As String() = mSaleEstimates.BuildingContract.KeysComplet
                        ' Codes are matched exactly against KeysComplet, and GetNextCode is
                        ' applied again until the code is absent from it; with no keys at all the
                        ' code is kept as built.
                        If Not Keys Is Nothing AndAlso Keys.Length > 0 Then
                            While Array.IndexOf(Keys, Code) > -1
                                Code = GetNextCode(Code, mSaleEstimates.BuildingContract.CodeDelimitation, mSaleEstimates.BuildingContract.CodeFormat, mSaleEstimates.BuildingContract.AutoResizeCodeFormat, True)
                            End While
                        End If

                        ' The undo group is opened before Add, so the insertion is recorded under
                        ' the create label.
                        mSaleEstimates.Undo.AddGroupe(Translator.Translate(ObvaNex.Library.Translation.Message.msUndo_BuildingContractCreate))
                        mSaleEstimates.BuildingContract.Add(Code, BuildingContract_Line)
                    End Using
                    ' The new code is selected after the library line is disposed; only the string
                    ' is still in use.
                    cvBuildingContract.SelectedNode = Code
                End If
                .Close()
            End With
        End Using
    End Sub

    Private Sub mnuBuildingContractAddUnderNew_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuBuildingContractAddUnderNew.Click
        Me.Cursor = Cursors.WaitCursor
        BuildingContractAdd(True)
        Me.Cursor = Cursors.Default
    End Sub
    ''' <summary>
    ''' "Under" variant of the library add: the selected node itself is the prefix, so the copied
    ''' line becomes its child.
    ''' </summary>
    Private Sub mnuBuildingContractAddUnderLibrary_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuBuildingContractAddUnderLibrary.Click
        Try
            Using frmS As New frmSelectionInTree
                frmS.FolderIsSelectable = False
                With frmS
                    Me.mMaterials.BuildingContract.SetToControlView(.LibraryView)
                    If .ShowDialog(False) = Windows.Forms.DialogResult.OK Then
                        Dim Code As String = ""
                        Using BuildingContract_Line As ObvaNex.Materials.BuildingContract_Line = mMaterials.BuildingContract(.SelectedCode)
                            ' The prefix is the full selected node here, not its parent as in the
                            ' sibling variant.
                            If mSaleEstimates.BuildingContract.Count > 0 Then Code = cvBuildingContract.SelectedNode
                            If Code.Length > 0 Then
                                Code &= mSaleEstimates.BuildingContract.CodeDelimitation & GetEndCode(.SelectedCode, mMaterials.BuildingContract.CodeDelimitation)
                            Else
                                Code = GetEndCode(.SelectedCode, mMaterials.BuildingContract.CodeDelimitation)
                            End If

                            ' Gives a unique code to the record
                            Dim Keys As String() = mSaleEstimates.BuildingContract.KeysComplet
                            If Not Keys Is Nothing AndAlso Keys.Length > 0 Then
                                While Array.IndexOf(Keys, Code) > -1
                                    Code = GetNextCode(Code, mSaleEstimates.BuildingContract.CodeDelimitation, mSaleEstimates.BuildingContract.CodeFormat, mSaleEstimates.BuildingContract.AutoResizeCodeFormat, True)
                                End While
                            End If

                            mSaleEstimates.Undo.AddGroupe(Translator.Translate(ObvaNex.Library.Translation.Message.msUndo_BuildingContractCreate))
                            mSaleEstimates.BuildingContract.Add(Code, BuildingContract_Line)
                        End Using
                        cvBuildingContract.SelectedNode = Code
                    End If
                    .Close()
                End With
            End Using
        Catch ex As Exception
            SendMessageBox(mSaleEstimates, MsgBoxStyle.Critical, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Shared by both "new" menu items. Under picks the selected node as prefix (child) and
    ''' otherwise its parent (sibling); with an empty contract set the prefix is empty.
    ''' </summary>
    Private Sub BuildingContractAdd(ByVal Under As Boolean)
        Try
            Dim Code As String = ""
            If mSaleEstimates.BuildingContract.Count > 0 Then
                If Under Then
                    Code = cvBuildingContract.SelectedNode
                Else
                    Code = GetParentCode(cvBuildingContract.SelectedNode, mSaleEstimates.BuildingContract.CodeDelimitation)
                End If
            End If
            ' ShowCreateBuildingContract gets the prefix and returns a code; an empty result
            ' leaves the selection as it was.
            Code = mSaleEstimates.BuildingContract.ShowCreateBuildingContract(Code)
            If Code.Length > 0 Then cvBuildingContract.SelectedNode = Code
        Catch ex As Exception
            SendMessageBox(mSaleEstimates, MsgBoxStyle.Critical, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Shifts the selected code and the codes after it on the same level. A node that is a real
    ''' contract key is shifted by ShiftCode; otherwise only the code ends assigned in estimated
    ''' specifications are moved.
    ''' </summary>
    Private Sub mnuBuildingContractShift_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuBuildingContractShift.Click
        Me.Cursor = Cursors.WaitCursor
        Try
            Dim Keys As String() = mSaleEstimates.BuildingContract.Keys
            ' The undo group is opened before either branch so the whole shift undoes as one step.
            mSaleEstimates.Undo.AddGroupe(Translator.Translate(Translation.Message.msUndo_DimensionShiftCode))
            If Array.IndexOf(Keys, cvBuildingContract.SelectedNode) >= 0 Then
                ' It is possible to shift the end of the code directly in the set buildingContract
                mSaleEstimates.BuildingContract.ShiftCode(cvBuildingContract.SelectedNode)
            Else
                ' Change the end of the code assignments estimated specifications
                Dim FCode As String = GetParentCode(cvBuildingContract.SelectedNode, mSaleEstimates.BuildingContract.CodeDelimitation)
                ' The branch handles a selected code that is not a contract key. It looks for
                ' estimated specifications whose assigned parent code equals the selected node's
                ' parent.
                Dim Estimated_KeysFiltered As String()
                Using Filter As New FiltersDefinition(CType(mSaleEstimates.EstimatedSpecifications.sData, ObvaNex.Library.ITable).Columns)
                    Filter.Add("BuildingContract_CodeAffected", FCode)
                    Estimated_KeysFiltered = mSaleEstimates.EstimatedSpecifications.GetKeys(Filter)
                End Using
                ' Each KeysBuild pairs a specification key with its current code end (Code) and,
                ' later, its shifted end (NewCode).
                Dim Lst As New List(Of KeysBuild)
                Dim Key As KeysBuild
                ' Only ends that compare greater than or equal to the selected end take part. With
                ' a selected end of "03" and assigned ends "01", "03", "04", "06", the ends "03",
                ' "04" and "06" are kept. The comparison is a string comparison under the file's
                ' Option Compare setting.
                Dim CodeEnd As String = GetEndCode(cvBuildingContract.SelectedNode, mSaleEstimates.BuildingContract.CodeDelimitation)
                For i As Integer = 0 To Estimated_KeysFiltered.Length - 1
                    Key = New KeysBuild
                    Key.Key = Estimated_KeysFiltered(i)
                    Key.Code = mSaleEstimates.EstimatedSpecifications.GetStringValue(Estimated_KeysFiltered(i), "BuildingContract_CodeEnd")
                    If Key.Code >= CodeEnd Then Lst.Add(Key)
                Next i

                ' Sort code
                Lst.Sort(New KeysBuildComparer)

                ' Shift code
                Dim Div As New List(Of KeysBuild)
                Dim Code As String
                ' Each end is replaced by the end of the code GetNextCode returns after it. The
                ' loop stops after the first entry whose new end sorts below the next entry's
                ' current end. If GetNextCode turned "03" into "04", the list "03","04","06" gives
                ' "03"→"04" (not below "04", go on), then "04"→"05" (below "06", stop), so "06"
                ' stays.
                For i As Integer = 0 To Lst.Count - 1
                    Code = FCode & mSaleEstimates.BuildingContract.CodeDelimitation & Lst(i).Code
                    Lst(i).NewCode = GetEndCode(GetNextCode(Code, mSaleEstimates.BuildingContract.sData), mSaleEstimates.BuildingContract.sData)
                    Div.Add(Lst(i))
                    If i < Lst.Count - 1 AndAlso Lst(i).NewCode < Lst(i + 1).Code Then Exit For
                Next i
                ' Updates go from the last collected entry to the first. Each is preceded by an
                ' undo row that holds the old end, so undo restores it.
                For i As Integer = Div.Count - 1 To 0 Step -1
                    mSaleEstimates.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Update, TableOfSaleEstimates.Name.EstimatedSpecifications, Div(i).Key, "BuildingContract_CodeEnd", Div(i).Code))
                    mSaleEstimates.EstimatedSpecifications.Update(Div(i).Key, "BuildingContract_CodeEnd", Div(i).NewCode)
                Next i
                ' Remove all mistakes
                mSaleEstimates.BuildingContract.RefreshControlView()
            End If
        Catch ex As Exception
            SendMessageBox(mSaleEstimates, MsgBoxStyle.Critical, ex)
        End Try
        Me.Cursor = Cursors.Default
    End Sub
    ''' <summary>
    ''' Removes the selected building-contract codes after confirmation and records each removal for
    ''' undo before anything is deleted.
    ''' </summary>
    Private Sub mnuBuildingContractRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuBuildingContractRemove.Click
        Me.Cursor = Cursors.WaitCursor
        Try
            If MsgBox(Translator.Translate(Translation.Message.msMod_RemoveSelectionQuestion), MsgBoxStyle.YesNo) = vbYes Then
                ' The position of the selected node is kept so that a neighbour can be selected
                ' once the removal is done.
                Dim i As Integer = mSaleEstimates.BuildingContract.IndexOf(cvBuildingContract.SelectedNode)
                Dim SelectKey As String() = Nothing
                ' The loop below reads SelectKey as set by this call. SelectKey and SelectCode are
                ' used in parallel by index.
                Dim SelectCode As List(Of String) = MakeListRemove(cvBuildingContract.GetControlToView, SelectKey)

                Dim Row As Library.Row
                mSaleEstimates.Undo.AddGroupe(Translator.Translate(Translation.Message.msUndo_BuildingContractRemove))
                For j As Integer = 0 To SelectKey.Length - 1
                    Row = mSaleEstimates.BuildingContract.sData.Rows(SelectKey(j))
                    ' A key with no contract row is a code that exists only through an estimated
                    ' specification. That specification is found by its assigned parent code, or
                    ' "" when the code has no delimiter, and by its code end, and its first match
                    ' is recorded for undo.
                    If Row Is Nothing Then
                        ' In case there is a line estimates with the key deleted at this point
                        Using Filter As New FiltersDefinition(CType(mSaleEstimates.EstimatedSpecifications.sData, ObvaNex.Library.ITable).Columns)
                            If SelectCode(j).Contains(cvBuildingContract.Data.CodeDelimitation) Then
                                Filter.Add("BuildingContract_CodeAffected", GetParentCode(SelectKey(j), cvBuildingContract.Data.CodeDelimitation))
                            Else
                                Filter.Add("BuildingContract_CodeAffected", "")
                            End If
                            Filter.Add("BuildingContract_CodeEnd", GetEndCode(SelectKey(j), cvBuildingContract.Data.CodeDelimitation))
                            Dim Estimated_Key As String() = mSaleEstimates.EstimatedSpecifications.GetKeys(Filter)
                            If Not Estimated_Key Is Nothing AndAlso Estimated_Key.Length > 0 Then
                                Dim Estimated_Line As EstimatedSpecificationDefinition = mSaleEstimates.EstimatedSpecifications.Item(Estimated_Key(0))
                                mSaleEstimates.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Remove, TableOfSaleEstimates.Name.EstimatedSpecifications, Estimated_Key(0), Estimated_Line.GetRow()))
                            End If
                        End Using
                    Else
                        ' A real contract row is stored whole in the undo row so that removing it
                        ' can be reversed.
                        mSaleEstimates.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Remove, TableOfSaleEstimates.Name.BuildingContract, SelectKey(j), Row))
                    End If
                Next j
                ' Remove entries
                mSaleEstimates.BuildingContract.Remove(SelectCode.ToArray)

                ' Redefines the row selection
                Dim Keys As String() = mSaleEstimates.BuildingContract.Keys
                ' The old index is clamped to the remaining keys. If the last of 5 lines, at index
                ' 4, was removed along with another, 3 keys remain and index 2 is selected.
                If Keys IsNot Nothing AndAlso Keys.Length > 0 Then
                    If i > Keys.Length - 1 Then i = Keys.Length - 1
                    If i < 0 Then i = 0
                    ' When the clamped key is already the selected node, the change event is
                    ' raised by hand so that the view still refreshes.
                    If cvBuildingContract.SelectedNode = Keys(i) Then
                        cvBuildingContract.OnSelectedNode_Changed(cvBuildingContract.SelectedNode)
                    Else
                        cvBuildingContract.SelectedNode = Keys(i)
                    End If
                Else
                    ' With no keys left, the current node's change is re-raised to refresh the
                    ' now-empty view.
                    cvBuildingContract.OnSelectedNode_Changed(cvBuildingContract.SelectedNode)
                End If
            End If
        Catch ex As Exception
            SendMessageBox(mSaleEstimates, MsgBoxStyle.Critical, ex)
        End Try
        Me.Cursor = Cursors.Default
    End Sub
    ''' <summary>
    ''' The selection menu items of the building-contract view forward to the same button handlers
    ''' as the dimension menu.
    ''' </summary>
    Private Sub mnuBuildingContractSelectAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuBuildingContractSelectAll.Click
        btSelectAll_Click(sender, e)
    End Sub
    Private Sub mnuBuildingContractSelectByParameters_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuBuildingContractSelectByParameters.Click
        btSelectByParameters_Click(sender, e)
    End Sub
    Private Sub mnuBuildingContractUnselectall_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuBuildingContractUnselectall.Click
        btUnselectAll_Click(sender, e)
    End Sub
    Private Sub mnuBuildingContractUnselectByParameters_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuBuildingContractUnselectByParameters.Click
        btUnselectByParameters_Click(sender, e)
    End Sub
    ''' <summary>Shows the form of BuildingContract corresponding to the property set in arguments.</summary>
    ''' <param name="Code">Identifier of the BuildingContract to display.</param>
    ''' <param name="FindIfInSelection">The BuildingContract is selected by the options in the selection.</param>
    Public Sub ShowBuildingContract(ByVal Code As String, ByVal FindIfInSelection As Boolean)
        Try
            ' A missing line leaves early; the estimated-specifications refresh further down then
            ' does not run.
            Using BuildingContract_Line As BuildingContract_Line = mSaleEstimates.BuildingContract.Item(Code)
                If BuildingContract_Line Is Nothing Then Exit Sub
                ' The line's folder flag is passed to the form constructor.
                Using frmU As New frmBuildingContract(mSaleEstimates, frmIProperty.enMode.Modify, BuildingContract_Line.IsFolder)
                    frmU.Text &= " - " & Translator.Translate(Translation.Message.msMod_RenameSelection)
                    ' As in ShowDimension, selection mode needs both the flag and a non-empty
                    ' selection; otherwise only this line is edited.
                    If FindIfInSelection Then
                        If cvBuildingContract.Selections.Count > 0 Then
                            frmU.Text &= " (" & cvBuildingContract.Selections.Count & ")"
                            frmU.SetValues(BuildingContract_Line, True)
                            frmU.ShowOption()
                        Else
                            frmU.SetValues(BuildingContract_Line, False)
                        End If
                    Else
                        frmU.SetValues(BuildingContract_Line, False)
                    End If
                    If frmU.ShowDialog = Windows.Forms.DialogResult.OK Then
                        cvBuildingContract.OnSelectedNode_Changed(cvBuildingContract.SelectedNode)
                    End If
                End Using
            End Using
            ' Estimated specifications are refreshed whether the form returned OK or not, as long
            ' as the line existed.
            cvEstimatedSpecs.OnSelectedNode_Changed(cvEstimatedSpecs.SelectedNode)
        Catch ex As Exception
            SendMessageBox(mSaleEstimates, MsgBoxStyle.Critical, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Copies building-contract lines dropped from the materials library into the estimate, under
    ''' the active node or at the top level when there is no active node.
    ''' </summary>
    Private Sub cvBuildingContract_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles cvBuildingContract.DragDrop
        Dim DragAndDrop As New DragAndDrop(e.Data)
        Me.Cursor = Cursors.WaitCursor
        ' A drop is taken only when Copy is the allowed effect and the source tag equals the
        ' materials major version followed by "-Materials.BuildingContract", the same tag
        ' DragEnter checks.
        If Not DragAndDrop Is Nothing AndAlso e.AllowedEffect = DragDropEffects.Copy AndAlso DragAndDrop.Source = mMaterials.Version.Major & "-Materials.BuildingContract" Then
            mSaleEstimates.Undo.AddGroupe(Translator.Translate(Translation.Message.msUndo_BuildingContractCreate))
            Using Progress As New ObvaNex.Library.Progress2(Translator.Translate(Translation.Message.msMod_AddSelectionProgress), True)
                Try
                    Dim BuildingContractDefinition As ObvaNex.Materials.BuildingContractDefinition = mMaterials.BuildingContract
                    ' With no multi-selection, the single dropped node is copied, and it is not
                    ' checked for being a folder.
                    If DragAndDrop.SelectionsKey.Length = 0 Then
                        Using BuildingContract_Line As ObvaNex.Materials.BuildingContract_Line = BuildingContractDefinition(DragAndDrop.SelectedNode)
                            Dim Code As String = cvBuildingContract.ActifNode
                            If Code.Length > 0 Then
                                Code &= mSaleEstimates.BuildingContract.CodeDelimitation & GetEndCode(DragAndDrop.SelectedNode, BuildingContractDefinition.CodeDelimitation)
                                ' Drop codes go through MakeFormatCode before the uniqueness loop,
                                ' which checks Keys rather than KeysComplet.
                                Code = MakeFormatCode(Code, mSaleEstimates.BuildingContract.sData)
                                ' Gives a unique code to the record
                                Dim Keys As String() = mSaleEstimates.BuildingContract.Keys
                                If Not Keys Is Nothing AndAlso Keys.Length > 0 Then
                                    While Array.IndexOf(Keys, Code) > -1
                                        Code = GetNextCode(Code, mSaleEstimates.BuildingContract.CodeDelimitation, mSaleEstimates.BuildingContract.CodeFormat, mSaleEstimates.BuildingContract.AutoResizeCodeFormat, True)
                                    End While
                                End If
                                mSaleEstimates.BuildingContract.Add(Code, BuildingContract_Line)
                            Else
                                ' With no active node, the line is added without a code built
                                ' here.
                                mSaleEstimates.BuildingContract.Add(True, BuildingContract_Line)
                            End If
                        End Using
                    Else
                        ' For a multi-selection the progress dialog is sized to the number of
                        ' keys. Folders are skipped, and each remaining line is added with False
                        ' as first argument; the view is refreshed once after the loop.
                        Dim CodeNode As String = cvBuildingContract.ActifNode
                        Progress.Index = 0
                        Progress.Count = DragAndDrop.SelectionsKey.Length
                        Progress.Show()
                        If CodeNode.Length > 0 Then
                            For i As Integer = 0 To DragAndDrop.SelectionsKey.Length - 1
                                Using BuildingContract_Line As ObvaNex.Materials.BuildingContract_Line = BuildingContractDefinition.Item(DragAndDrop.SelectionsKey(i))
                                    If Not BuildingContract_Line.IsFolder Then
                                        Dim Code As String
                                        Code = CodeNode & mSaleEstimates.BuildingContract.CodeDelimitation & GetEndCode(DragAndDrop.SelectionsKey(i), BuildingContractDefinition.CodeDelimitation)
                                        Code = MakeFormatCode(Code, mSaleEstimates.BuildingContract.sData)
                                        ' Gives a unique code to the record
                                        Dim Keys As String() = mSaleEstimates.BuildingContract.Keys
                                        If Not Keys Is Nothing AndAlso Keys.Length > 0 Then
                                            While Array.IndexOf(Keys, Code) > -1
                                                Code = GetNextCode(Code, mSaleEstimates.BuildingContract.CodeDelimitation, mSaleEstimates.BuildingContract.CodeFormat, mSaleEstimates.BuildingContract.AutoResizeCodeFormat, True)
                                            End While
                                        End If
                                        mSaleEstimates.BuildingContract.Add(False, Code, BuildingContract_Line)
                                    End If
                                End Using
                                ' Cancel is checked after each item, so the item in progress is
                                ' added before the loop stops.
                                If Progress.Cancelled Then Exit For
                                Progress.Index = i
                            Next i
                        Else
                            ' Same loop without an active node: each non-folder line is added
                            ' without a code built here.
                            For i As Integer = 0 To DragAndDrop.SelectionsKey.Length - 1
                                Using BuildingContract_Line As ObvaNex.Materials.BuildingContract_Line = BuildingContractDefinition.Item(DragAndDrop.SelectionsKey(i))
                                    If Not BuildingContract_Line.IsFolder Then
                                        mSaleEstimates.BuildingContract.Add(False, BuildingContract_Line)
                                    End If
                                End Using
                                If Progress.Cancelled Then Exit For
                                Progress.Index = i
                            Next i
                        End If
                    End If
                    ' Runs after either kind of drop to rebuild the tree and reselect the current
                    ' node.
                    mSaleEstimates.BuildingContract.RefreshControlView()
                    cvBuildingContract.OnSelectedNode_Changed(cvBuildingContract.SelectedNode)
                Catch ex As Exception
                    ' A failure here gives an exclamation message; lines already added, and the
                    ' undo group, stay in place.
                    SendMessageBox(mSaleEstimates, MsgBoxStyle.Exclamation, ex)
                End Try
                Progress.Dispose()
            End Using
        End If
        Me.Cursor = Cursors.Default
    End Sub
    ''' <summary>
    ''' Only data whose source tag matches the materials library's building contract gets the Copy
    ''' effect; any other data keeps the effect it came with.
    ''' </summary>
    Private Sub cvBuildingContract_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles cvBuildingContract.DragEnter
        Dim DragAndDrop As New DragAndDrop(e.Data)
        If DragAndDrop.Source = mMaterials.Version.Major & "-Materials.BuildingContract" Then
            e.Effect = DragDropEffects.Copy
        End If
    End Sub

#End Region

#Region "VATS"
    Private Sub mnuVATSCloseMenu_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuVATSCloseMenu.Click

    End Sub
    ''' <summary>
    ''' The VAT view's Modify item asks for selection-aware editing, as the building-contract Modify
    ''' item does.
    ''' </summary>
    Private Sub mnuVATSModify_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuVATSModify.Click
        Me.Cursor = Cursors.WaitCursor
        ShowVAT(cvVATS.SelectedNode, True)
        Me.Cursor = Cursors.Default
    End Sub
#End Region

End Class
