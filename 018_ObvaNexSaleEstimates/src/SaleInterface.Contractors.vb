' Handles the context-menu, dialog and drag-and-drop events that add, duplicate, renumber, delete
' and edit contractors and technical specifications in the sale-estimate control. Library inserts
' open a selection tree over the materials library and build a destination code from a prefix plus
' the last segment of the picked library code. The prefix is the selected node's parent for
' "bottom" inserts and the selected node itself for "under" inserts. That code is stepped with
' GetNextCode until it no longer matches an existing key, and only then is an undo group opened
' and the item added and selected. Every change to mSaleEstimates is preceded by an Undo.AddGroupe
' call with a translated label, and deletion also records each affected row before removing
' anything.
Imports ObvaNex.Library

Partial Public Class SaleInterface
    Inherits System.Windows.Forms.UserControl

#Region "Variables"
#End Region

#Region "Event Contractors"

    ''' <summary>
    ''' Inserts a library contractor as a sibling of the selected node. If GetParentCode returns
    ''' "01", the delimiter is "." and GetEndCode returns "07", CodeDest becomes "01.07". If the
    ''' estimate has no contractors, or the parent is empty, CodeDest is just "07".
    ''' </summary>
    Private Sub mnuContractAddBottomLibrary_Click(sender As Object, e As System.EventArgs) Handles mnuContractAddBottomLibrary.Click
        Using frmSelectionTree As New Library.frmSelectionInTree With {.FolderIsSelectable = False}
            mMaterials.Contractors.SetToControlView(frmSelectionTree.LibraryView)
            If frmSelectionTree.ShowDialog(False) = Windows.Forms.DialogResult.OK Then
                Dim CodeDest As String = ""
                ' The definition is read from the materials library by the code chosen in the
                ' dialog. It stays alive until Add has consumed it, and the Using block disposes
                ' it afterwards.
                Using DefItemSelected As Materials.ContractorDefinition = mMaterials.Contractors(frmSelectionTree.SelectedCode)
                    ' SelectedNode is only consulted when the estimate already holds contractors;
                    ' an empty collection leaves the prefix empty, so the item lands at the root.
                    If mSaleEstimates.Contractors.Count > 0 Then CodeDest = Generals.GetParentCode(cvContractors.SelectedNode, mSaleEstimates.Contractors.CodeDelimitation)
                    If CodeDest.Length > 0 Then
                        CodeDest &= mSaleEstimates.Contractors.CodeDelimitation & Generals.GetEndCode(frmSelectionTree.SelectedCode, mMaterials.Contractors.CodeDelimitation)
                    Else
                        CodeDest = Generals.GetEndCode(frmSelectionTree.SelectedCode, mMaterials.Contractors.CodeDelimitation)
                    End If
                    ' Keys is captured once and used as a fixed snapshot. The loop keeps calling
                    ' GetNextCode while CodeDest is still found in it, so a colliding "01.07" is
                    ' replaced by whatever free code follows. A Nothing or empty key list skips
                    ' the check entirely.
                    Dim Keys() As String = mSaleEstimates.Contractors.Keys
                    If Keys IsNot Nothing AndAlso Keys.Length > 0 Then
                        Do While Array.IndexOf(Keys, CodeDest) > -1
                            CodeDest = Generals.GetNextCode(CodeDest, mSaleEstimates.Contractors.CodeDelimitation, mSaleEstimates.Contractors.CodeFormat, mSaleEstimates.Contractors.AutoResizeCodeFormat, True)
                        Loop
                    End If
                    ' The undo group is opened only after the code is resolved and just before
                    ' Add, under the paste label, so a cancelled dialog leaves no empty group.
                    mSaleEstimates.Undo.AddGroupe(GeneralsMat.Translator.Translate(Library.Translation.Message.mnuEditPaste))
                    mSaleEstimates.Contractors.Add(CodeDest, DefItemSelected)
                End Using
                ' Selecting the new code after the Using block moves the tree to the inserted
                ' item; this relies on CodeDest being the exact key passed to Add.
                cvContractors.SelectedNode = CodeDest
            End If
            ' Close is called explicitly, and the surrounding Using still disposes the dialog
            ' afterwards.
            frmSelectionTree.Close()
        End Using
    End Sub

    ''' <summary>
    ''' ContractorAdd catches its own exceptions, so the cursor is always restored here.
    ''' </summary>
    Private Sub mnuContractAddUnderNew_Click(sender As Object, e As System.EventArgs) Handles mnuContractAddUnderNew.Click
        Cursor = Cursors.WaitCursor
        ContractorAdd(True)
        Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Same flow as the bottom insert, but the prefix is the selected node itself, so the item
    ''' becomes its child. With "01.03" selected and an end code of "07", CodeDest becomes
    ''' "01.03.07" before the collision check.
    ''' </summary>
    Private Sub mnuContractAddUnderLibrary_Click(sender As Object, e As System.EventArgs) Handles mnuContractAddUnderLibrary.Click
        Using frmSelectionTree As New Library.frmSelectionInTree With {.FolderIsSelectable = False}
            mMaterials.Contractors.SetToControlView(frmSelectionTree.LibraryView)
            If frmSelectionTree.ShowDialog(False) = Windows.Forms.DialogResult.OK Then
                Dim CodeDest As String = ""
                Using DefItemSelected As Materials.ContractorDefinition = mMaterials.Contractors(frmSelectionTree.SelectedCode)
                    If mSaleEstimates.Contractors.Count > 0 Then CodeDest = cvContractors.SelectedNode
                    If CodeDest.Length > 0 Then
                        CodeDest &= mSaleEstimates.Contractors.CodeDelimitation & Generals.GetEndCode(frmSelectionTree.SelectedCode, mMaterials.Contractors.CodeDelimitation)
                    Else
                        CodeDest = Generals.GetEndCode(frmSelectionTree.SelectedCode, mMaterials.Contractors.CodeDelimitation)
                    End If
                    Dim Keys() As String = mSaleEstimates.Contractors.Keys
                    If Keys IsNot Nothing AndAlso Keys.Length > 0 Then
                        Do While Array.IndexOf(Keys, CodeDest) > -1
                            CodeDest = Generals.GetNextCode(CodeDest, mSaleEstimates.Contractors.CodeDelimitation, mSaleEstimates.Contractors.CodeFormat, mSaleEstimates.Contractors.AutoResizeCodeFormat, True)
                        Loop
                    End If
                    mSaleEstimates.Undo.AddGroupe(GeneralsMat.Translator.Translate(Library.Translation.Message.mnuEditPaste))
                    mSaleEstimates.Contractors.Add(CodeDest, DefItemSelected)
                End Using
                cvContractors.SelectedNode = CodeDest
            End If
            frmSelectionTree.Close()
        End Using
    End Sub

    ''' <summary>
    ''' Under = True uses the selected node as the parent code; False uses that node's parent. With
    ''' no contractors the parent stays empty. ShowCreateContractor gets this parent and returns a
    ''' code, and only a non-empty return is selected in the tree. Any exception is reported in a
    ''' critical message box instead of propagating.
    ''' </summary>
    Private Sub ContractorAdd(ByVal Under As Boolean)
        Try
            Dim CodeParent As String = ""
            If mSaleEstimates.Contractors.Count > 0 Then
                If Under Then
                    CodeParent = cvContractors.SelectedNode
                Else
                    CodeParent = Generals.GetParentCode(cvContractors.SelectedNode, mSaleEstimates.Contractors.CodeDelimitation)
                End If
            End If
            ' CodeParent is reused to hold the code returned by the creation dialog.
            CodeParent = mSaleEstimates.Contractors.ShowCreateContractor(CodeParent)
            If CodeParent.Length > 0 Then
                cvContractors.SelectedNode = CodeParent
            End If
        Catch ex As Exception
            GeneralsMat.SendMessageBox(mSaleEstimates, MsgBoxStyle.Critical, ex)
        End Try
    End Sub

    ''' <summary>
    ''' frmDuplicate receives the existing keys, the source code and the code delimiter, format and
    ''' auto-resize settings, so it can build its NewCode under the same rules. The undo group is
    ''' opened only when the dialog returns OK, and the selected node is then duplicated under that
    ''' new code.
    ''' </summary>
    Private Sub mnuContractDuplicate_Click(sender As Object, e As System.EventArgs) Handles mnuContractDuplicate.Click
        Cursor = Cursors.WaitCursor
        Try
            Using clsFrm As New Library.frmDuplicate(mSaleEstimates.Contractors.Keys, cvContractors.SelectedNode, mSaleEstimates.Contractors.CodeDelimitation, mSaleEstimates.Contractors.CodeFormat, mSaleEstimates.Contractors.AutoResizeCodeFormat)
                If clsFrm.ShowDialog() = Windows.Forms.DialogResult.OK Then
                    mSaleEstimates.Undo.AddGroupe(GeneralsMat.Translator.Translate(Library.Translation.Message.mnuDuplicate))
                    mSaleEstimates.Contractors.DuplicateCode(cvContractors.SelectedNode, clsFrm.NewCode, True, True)
                End If
                clsFrm.Close()
            End Using
        Catch ex As Exception
            GeneralsMat.SendMessageBox(mSaleEstimates, MsgBoxStyle.Critical, ex)
        End Try
        Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Opens the renumbering undo group and then shifts codes starting from the selected node;
    ''' errors are shown in a critical message box and the cursor is still reset.
    ''' </summary>
    Private Sub mnuContractorShift_Click(sender As Object, e As System.EventArgs) Handles mnuContractorShift.Click
        Cursor = Cursors.WaitCursor
        Try
            mSaleEstimates.Undo.AddGroupe(GeneralsMat.Translator.Translate(Library.Translation.Message.mnuRenumeroted))
            mSaleEstimates.Contractors.ShiftCode(cvContractors.SelectedNode)
        Catch ex As Exception
            GeneralsMat.SendMessageBox(mSaleEstimates, MsgBoxStyle.Critical, ex)
        End Try
        Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Deletes the selected contractors after a Yes/No confirmation. SeqIndexOf keeps the selected
    ''' node's position so a neighbour can be selected after removal.
    ''' </summary>
    Private Sub mnuContractRemove_Click(sender As Object, e As System.EventArgs) Handles mnuContractRemove.Click
        Cursor = Cursors.WaitCursor
        Try
            If MsgBox(GeneralsMat.Translator.Translate(Library.Translation.Message.txtSupprimerEvaluation), MsgBoxStyle.YesNo) = vbYes Then
                Dim SeqIndexOf As Integer = mSaleEstimates.Contractors.IndexOf(cvContractors.SelectedNode)
                Dim KeysDeleted() As String = Nothing
                ' MakeListRemove returns the codes passed to Remove, and KeysDeleted is filled
                ' through its second argument. Both come from the current tree view.
                Dim List As List(Of String) = MakeListRemove(cvContractors.GetControlToView(), KeysDeleted)
                Dim Keys() As String
                Dim Row As Library.Row
                Dim i, j, k As Integer
                mSaleEstimates.Undo.AddGroupe(GeneralsMat.Translator.Translate(Library.Translation.Message.MnuDelete))
                ' For each deleted code, link rows from the estimated-specifications and articles
                ' link tables are recorded in undo first, then the contractor's own row. Keys2
                ' supplies the first keys paired with that contractor code. All rows are read
                ' before Remove runs, while they still exist.
                For i = 0 To KeysDeleted.Length - 1
                    Keys = mSaleEstimates.EstimatedSpecifications.sDataContractorsLink.Keys2(KeysDeleted(i))
                    If Keys IsNot Nothing AndAlso Keys.Length > 0 Then
                        For j = 0 To Keys.Length - 1
                            Row = mSaleEstimates.EstimatedSpecifications.sDataContractorsLink.Rows(Keys(j), KeysDeleted(i))
                            mSaleEstimates.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Remove, TableOfSaleEstimates.Name.EstimatedSpecifications, TableOfSaleEstimates.Name.Contractors, Keys(j), KeysDeleted(i), "", Row))
                        Next
                    End If
                    Keys = mSaleEstimates.Articles.sDataContractorsLink.Keys2(KeysDeleted(i))
                    If Keys IsNot Nothing AndAlso Keys.Length > 0 Then
                        For k = 0 To Keys.Length - 1
                            Row = mSaleEstimates.Articles.sDataContractorsLink.Rows(Keys(k), KeysDeleted(i))
                            mSaleEstimates.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Remove, TableOfSaleEstimates.Name.Articles, TableOfSaleEstimates.Name.Contractors, Keys(k), KeysDeleted(i), "", Row))
                        Next
                    End If
                    Row = mSaleEstimates.Contractors.sData.Rows(KeysDeleted(i))
                    mSaleEstimates.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Remove, TableOfSaleEstimates.Name.Contractors, KeysDeleted(i), Row))
                Next
                ' Removal happens once, for the whole list, after every undo row has been
                ' captured.
                mSaleEstimates.Contractors.Remove(List.ToArray)

                ' The neighbour is chosen by the old position, clamped to the last key. If the
                ' deleted item sat at index 5 and 4 keys remain, SeqIndexOf becomes 3 and Keys(3)
                ' is selected.
                Keys = mSaleEstimates.Contractors.Keys
                If Keys IsNot Nothing AndAlso Keys.Length > 0 Then
                    If SeqIndexOf > Keys.Length - 1 Then
                        SeqIndexOf = Keys.Length - 1
                    End If
                    ' When the chosen key already equals the selected node, the selection itself
                    ' does not change, so the change handler is raised directly to refresh the
                    ' dependent views.
                    If cvContractors.SelectedNode = Keys(SeqIndexOf) Then
                        cvContractors.OnSelectedNode_Changed(cvContractors.SelectedNode)
                    Else
                        cvContractors.SelectedNode = Keys(SeqIndexOf)
                    End If
                Else
                    ' With no contractors left, the handler is still raised for the current
                    ' selection so the views are refreshed.
                    cvContractors.OnSelectedNode_Changed(cvContractors.SelectedNode)
                End If
            End If
        Catch ex As Exception
            GeneralsMat.SendMessageBox(mSaleEstimates, MsgBoxStyle.Critical, ex)
        End Try
        Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' These four menu items reuse the matching button handlers, passing the same sender and event
    ''' arguments.
    ''' </summary>
    Private Sub mnuContractSelectAll_Click(sender As Object, e As System.EventArgs) Handles mnuContractSelectAll.Click
        Me.btSelectAll_Click(sender, e)
    End Sub

    Private Sub mnuContractSelectByParameters_Click(sender As Object, e As System.EventArgs) Handles mnuContractSelectByParameters.Click
        Me.btSelectByParameters_Click(sender, e)
    End Sub

    Private Sub mnuContractUnselectall_Click(sender As Object, e As System.EventArgs) Handles mnuContractUnselectall.Click
        Me.btUnselectAll_Click(sender, e)
    End Sub

    Private Sub mnuContractUnselectByParameters_Click(sender As Object, e As System.EventArgs) Handles mnuContractUnselectByParameters.Click
        Me.btUnselectByParameters_Click(sender, e)
    End Sub

    ''' <summary>
    ''' Opens the properties dialog for the contractor with the given code in modification mode and
    ''' returns silently when no definition exists. Exit Sub inside the Using still disposes the
    ''' definition.
    ''' </summary>
    Public Sub ShowContractor(ByVal Code As String, ByVal FindIfInSelection As Boolean)
        Try
            Using Def As ContractorDefinition = mSaleEstimates.Contractors.Item(Code)
                If Def Is Nothing Then Exit Sub

                Using clsFrm As New frmContractor(mSaleEstimates, Library.frmIProperty.enMode.Modif, Def.IsFolder)
                    clsFrm.Text = clsFrm.Text & " - " & GeneralsMat.Translator.Translate(Library.Translation.Message.CaCommonWordsProperties)
                    ' Only when FindIfInSelection is set and the tree has selections does the
                    ' title show the selection count. In that case SetValues is called with True
                    ' and the extra option is shown; every other case calls SetValues with False.
                    If FindIfInSelection Then
                        If Me.cvContractors.Selections.Count > 0 Then
                            clsFrm.Text = clsFrm.Text & " (" & Me.cvContractors.Selections.Count & ")"
                            clsFrm.SetValues(Def, True)
                            clsFrm.ShowOption()
                        Else
                            clsFrm.SetValues(Def, False)
                        End If
                    Else
                        clsFrm.SetValues(Def, False)
                    End If
                    ' On OK the selection-change handler is raised so views reflect the edited
                    ' values; Cancel leaves them untouched.
                    If clsFrm.ShowDialog() = Windows.Forms.DialogResult.OK Then
                        Me.cvContractors.OnSelectedNode_Changed(Me.cvContractors.SelectedNode)
                    End If
                    clsFrm.Close()
                End Using
            End Using
        Catch ex As Exception
            GeneralsMat.SendMessageBox(Me.mSaleEstimates, MsgBoxStyle.Critical, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Accepts a drop only when the allowed effect is exactly Copy and the source tag equals the
    ''' materials major version followed by "-Materials.Contractors". With major 3, the tag must be
    ''' "3-Materials.Contractors". The undo group is opened once for the whole drop.
    ''' </summary>
    Private Sub cvContractors_DragDrop(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles cvContractors.DragDrop
        Dim Dragged As New DragAndDrop(e.Data)
        Cursor = Cursors.WaitCursor
        If (Dragged IsNot Nothing) AndAlso (e.AllowedEffect = DragDropEffects.Copy) AndAlso (Dragged.Source = mMaterials.Version.Major & "-Materials.Contractors") Then
            mSaleEstimates.Undo.AddGroupe(GeneralsMat.Translator.Translate(Library.Translation.Message.mnuEditPaste))
            Using prgBar As New Library.Progress2(GeneralsMat.Translator.Translate(Library.Translation.Message.mnuUseObject), True)
                Try
                    'pour inserer un objet seul (cad sans selection)
                    If Dragged.SelectionsKey.Length = 0 Then
                        Using DefItemSelected As Materials.ContractorDefinition = mMaterials.Contractors(Dragged.SelectedNode)
                            Dim Parent As String = cvContractors.ActifNode
                            'renommage
                            If Parent.Length > 0 Then
                                Dim CodeDest As String = Parent & mSaleEstimates.Contractors.CodeDelimitation & Generals.GetEndCode(Dragged.SelectedNode, mMaterials.Contractors.CodeDelimitation)
                                CodeDest = Generals.MakeFormatCode(CodeDest, mSaleEstimates.Contractors.sData)
                                Dim Keys() As String = mSaleEstimates.Contractors.Keys
                                If Keys IsNot Nothing AndAlso Keys.Length > 0 Then
                                    Do While Array.IndexOf(Keys, CodeDest) > -1
                                        CodeDest = Generals.GetNextCode(CodeDest, mSaleEstimates.Contractors.CodeDelimitation, mSaleEstimates.Contractors.CodeFormat, mSaleEstimates.Contractors.AutoResizeCodeFormat, True)
                                    Loop
                                End If
                                mSaleEstimates.Contractors.Add(CodeDest, DefItemSelected)
                            Else
                                mSaleEstimates.Contractors.Add(True, DefItemSelected)
                            End If
                        End Using
                    Else
                        ' For a multi-selection, folders are skipped, and the progress bar counts
                        ' the items. Cancellation is checked after each item, so the item in
                        ' progress is always finished before the loop exits.
                        Dim ParentActifNode As String = cvContractors.ActifNode
                        prgBar.Index = 0
                        prgBar.Count = Dragged.SelectionsKey.Length
                        prgBar.Show()
                        If ParentActifNode.Length > 0 Then
                            For i As Integer = 0 To Dragged.SelectionsKey.Length - 1
                                Using DefItemSelected As Materials.ContractorDefinition = mMaterials.Contractors(Dragged.SelectionsKey(i))
                                    If Not DefItemSelected.IsFolder Then
                                        Dim CodeDest As String = ParentActifNode & mSaleEstimates.Contractors.CodeDelimitation & Generals.GetEndCode(Dragged.SelectionsKey(i), mMaterials.Contractors.CodeDelimitation)
                                        CodeDest = Generals.MakeFormatCode(CodeDest, mSaleEstimates.Contractors.sData)
                                        ' Keys is re-read on each iteration because each Add
                                        ' changes the key set, which stops two dropped items from
                                        ' receiving the same code.
                                        Dim Keys() As String = mSaleEstimates.Contractors.Keys
                                        If Keys IsNot Nothing AndAlso Keys.Length > 0 Then
                                            Do While Array.IndexOf(Keys, CodeDest) > -1
                                                CodeDest = Generals.GetNextCode(CodeDest, mSaleEstimates.Contractors.CodeDelimitation, mSaleEstimates.Contractors.CodeFormat, mSaleEstimates.Contractors.AutoResizeCodeFormat, True)
                                            Loop
                                        End If

                                        ' Items are added with False as the first argument, and
                                        ' the view is refreshed once after the loop rather than
                                        ' per item.
                                        mSaleEstimates.Contractors.Add(False, CodeDest, DefItemSelected)
                                    End If
                                End Using
                                If prgBar.Cancelled Then Exit For
                                prgBar.Index = i
                            Next
                        Else
                            ' Without an active node, each non-folder item is added without an
                            ' explicit code.
                            For i As Integer = 0 To Dragged.SelectionsKey.Length - 1
                                Using DefItemSelected As Materials.ContractorDefinition = mMaterials.Contractors(Dragged.SelectionsKey(i))
                                    If Not DefItemSelected.IsFolder Then mSaleEstimates.Contractors.Add(False, DefItemSelected)
                                End Using
                                If prgBar.Cancelled Then Exit For
                                prgBar.Index = i
                            Next
                        End If
                    End If
                    ' Runs for both the single-item and the multi-selection paths: the view is
                    ' rebuilt and the selection handler raised. Errors are reported with an
                    ' exclamation icon and the progress bar is still disposed.
                    mSaleEstimates.Contractors.RefreshControlView()
                    cvContractors.OnSelectedNode_Changed(cvContractors.SelectedNode)
                Catch ex As Exception
                    GeneralsMat.SendMessageBox(mSaleEstimates, MsgBoxStyle.Exclamation, ex)
                End Try
            End Using
        End If
        Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Sets the Copy effect only when the dragged source tag matches the one DragDrop checks;
    ''' otherwise Effect is left unchanged, so other drag sources get no Copy feedback.
    ''' </summary>
    Private Sub cvContractors_DragEnter(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles cvContractors.DragEnter
        Dim Dragged As New DragAndDrop(e.Data)
        If Dragged.Source = mMaterials.Version.Major & "-Materials.Contractors" Then
            e.Effect = DragDropEffects.Copy
        End If
    End Sub
#End Region

#Region "Event TechnicalSpecification"

    Private Sub mnuTechnicalSpecificationCloseMenu_Click(sender As Object, e As System.EventArgs) Handles mnuTechnicalSpecificationCloseMenu.Click
        'fermeture du contextMenu ====> ne fait rien
    End Sub

    ''' <summary>
    ''' Opens the selected technical specification with True as the second argument; the gravity
    ''' menu item opens the same node with False.
    ''' </summary>
    Private Sub mnuTechnicalSpecificationModify_Click(sender As Object, e As System.EventArgs) Handles mnuTechnicalSpecificationModify.Click
        Cursor = Cursors.WaitCursor
        ShowTechnicalSpecification(cvTechnicalSpecification.SelectedNode, True)
        Cursor = Cursors.Default
    End Sub

    Private Sub mnuTechnicalSpecificationModifyGravity_Click(sender As Object, e As System.EventArgs) Handles mnuTechnicalSpecificationModifyGravity.Click
        Cursor = Cursors.WaitCursor
        ShowTechnicalSpecification(cvTechnicalSpecification.SelectedNode, False)
        Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Adds a new technical specification as a sibling, meaning under the parent of the selected
    ''' node, with a wait cursor around the dialog.
    ''' </summary>
    Private Sub mnuTechnicalSpecificationAddBottomNew_Click(sender As Object, e As System.EventArgs) Handles mnuTechnicalSpecificationAddBottomNew.Click
        Cursor = Cursors.WaitCursor
        TechnicalSpecificationAdd(False)
        Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Follows the same sibling-insert flow as the contractor version, using the
    ''' technical-specification collections and delimiters. The undo group is labelled with the
    ''' add-from-library message rather than the paste message.
    ''' </summary>
    Private Sub mnuTechnicalSpecificationAddBottomLibrary_Click(sender As Object, e As System.EventArgs) Handles mnuTechnicalSpecificationAddBottomLibrary.Click
        Using frmSelectionTree As New Library.frmSelectionInTree With {.FolderIsSelectable = False}
            mMaterials.TechnicalSpecifications.SetToControlView(frmSelectionTree.LibraryView)
            If frmSelectionTree.ShowDialog(False) = Windows.Forms.DialogResult.OK Then
                Dim CodeDest As String = ""
                Using DefItemSelected As Materials.TechnicalSpecificationDefinition = mMaterials.TechnicalSpecifications(frmSelectionTree.SelectedCode)
                    ' An empty specification collection leaves the prefix empty, so the library
                    ' item's end code becomes a root code.
                    If mSaleEstimates.TechnicalSpecifications.Count > 0 Then CodeDest = Generals.GetParentCode(cvTechnicalSpecification.SelectedNode, mSaleEstimates.TechnicalSpecifications.CodeDelimitation)
                    If CodeDest.Length > 0 Then
                        CodeDest &= mSaleEstimates.TechnicalSpecifications.CodeDelimitation & Generals.GetEndCode(frmSelectionTree.SelectedCode, mMaterials.TechnicalSpecifications.CodeDelimitation)
                    Else
                        CodeDest = Generals.GetEndCode(frmSelectionTree.SelectedCode, mMaterials.TechnicalSpecifications.CodeDelimitation)
                    End If
                    ' Keys is captured once, and GetNextCode is applied until the code matches no
                    ' existing specification key.
                    Dim Keys() As String = mSaleEstimates.TechnicalSpecifications.Keys
                    If Keys IsNot Nothing AndAlso Keys.Length > 0 Then
                        Do While Array.IndexOf(Keys, CodeDest) > -1
                            CodeDest = Generals.GetNextCode(CodeDest, mSaleEstimates.TechnicalSpecifications.CodeDelimitation, mSaleEstimates.TechnicalSpecifications.CodeFormat, mSaleEstimates.TechnicalSpecifications.AutoResizeCodeFormat, True)
                        Loop
                    End If
                    mSaleEstimates.Undo.AddGroupe(GeneralsMat.Translator.Translate(Library.Translation.Message.mnuAddFromLibrary))
                    mSaleEstimates.TechnicalSpecifications.Add(CodeDest, DefItemSelected)
                End Using
                cvTechnicalSpecification.SelectedNode = CodeDest
            End If
            frmSelectionTree.Close()
        End Using
    End Sub

    ''' <summary>
    ''' Adds a new technical specification as a child of the selected node.
    ''' </summary>
    Private Sub mnuTechnicalSpecificationAddUnderNew_Click(sender As Object, e As System.EventArgs) Handles mnuTechnicalSpecificationAddUnderNew.Click
        Cursor = Cursors.WaitCursor
        TechnicalSpecificationAdd(True)
        Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Inserts the library specification as a child: the selected node is the prefix, so with "02"
    ''' selected and end code "05", CodeDest starts as "02.05" when the delimiter is ".".
    ''' </summary>
    Private Sub mnuTechnicalSpecificationAddUnderLibrary_Click(sender As Object, e As System.EventArgs) Handles mnuTechnicalSpecificationAddUnderLibrary.Click
        Using frmSelectionTree As New Library.frmSelectionInTree With {.FolderIsSelectable = False}
            mMaterials.TechnicalSpecifications.SetToControlView(frmSelectionTree.LibraryView)
            If frmSelectionTree.ShowDialog(False) = Windows.Forms.DialogResult.OK Then
                Dim CodeDest As String = ""
                Using DefItemSelected As Materials.TechnicalSpecificationDefinition = mMaterials.TechnicalSpecifications(frmSelectionTree.SelectedCode)
                    If mSaleEstimates.TechnicalSpecifications.Count > 0 Then CodeDest = cvTechnicalSpecification.SelectedNode
                    If CodeDest.Length > 0 Then
                        CodeDest &= mSaleEstimates.TechnicalSpecifications.CodeDelimitation & Generals.GetEndCode(frmSelectionTree.SelectedCode, mMaterials.TechnicalSpecifications.CodeDelimitation)
                    Else
                        CodeDest = Generals.GetEndCode(frmSelectionTree.SelectedCode, mMaterials.TechnicalSpecifications.CodeDelimitation)
                    End If
                    ' Same snapshot-and-step collision check as the sibling insert, and the undo
                    ' group is opened only after the final code is known.
                    Dim Keys() As String = mSaleEstimates.TechnicalSpecifications.Keys
                    If Keys IsNot Nothing AndAlso Keys.Length > 0 Then
                        Do While Array.IndexOf(Keys, CodeDest) > -1
                            CodeDest = Generals.GetNextCode(CodeDest, mSaleEstimates.TechnicalSpecifications.CodeDelimitation, mSaleEstimates.TechnicalSpecifications.CodeFormat, mSaleEstimates.TechnicalSpecifications.AutoResizeCodeFormat, True)
                        Loop
                    End If
                    mSaleEstimates.Undo.AddGroupe(GeneralsMat.Translator.Translate(Library.Translation.Message.mnuAddFromLibrary))
                    mSaleEstimates.TechnicalSpecifications.Add(CodeDest, DefItemSelected)
                End Using
                cvTechnicalSpecification.SelectedNode = CodeDest
            End If
            frmSelectionTree.Close()
        End Using
    End Sub

#End Region

#Region "Designer"
#End Region

End Class
