' Handles the context-menu commands of the estimated-specifications tree: editing the selected
' node, adding blank, work-based or article-based lines beside or beneath the selection, and
' duplicating, shifting, deleting, recoding and selecting. Every handler reads the current node
' from cvEstimatedSpecs.SelectedNode and edits mSaleEstimates.EstimatedSpecifications. The work,
' article, duplicate, shift, remove and recode commands open a group on mSaleEstimates.Undo before
' changing data. Library items come from mMaterials through a selection dialog, and their codes
' are rebuilt with the tree's delimiter and format, then bumped until unique. After an edit, the
' handlers move or refresh the tree selection so that the dependent views follow it.
Partial Public Class SaleInterface
    Inherits System.Windows.Forms.UserControl

#Region " Windows Form Designer generated code "

#End Region

#Region " Tree "
    ''' <summary>
    ''' Opens the edit dialog for the selected node with FindIfInSelection set to False, so this
    ''' menu never shows the multi-selection count or the option panel. The wait cursor stays on for
    ''' the whole modal dialog.
    ''' </summary>
    Private Sub mnuEstimatedSpecsModifyGravity_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEstimatedSpecsModifyGravity.Click
        Cursor = Cursors.WaitCursor
        ShowEstimatedSpecification(cvEstimatedSpecs.SelectedNode, False)
        Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Adds a blank line at the level of the selected node (Under = False).
    ''' EstimatedSpecificationsAdd catches its own errors, so control returns here and the cursor is
    ''' restored.
    ''' </summary>
    Private Sub mnuEstimatedSpecsAddBottomNew_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEstimatedSpecsAddBottomNew.Click
        Cursor = Cursors.WaitCursor
        EstimatedSpecificationsAdd(False)
        Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Adds a line built from a library work at the level of the selected node. Folders cannot be
    ''' picked, and nothing changes unless the dialog returns OK.
    ''' </summary>
    Private Sub mnuEstimatedSpecsAddBottomWork_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEstimatedSpecsAddBottomWork.Click
        Using FrmSelection As New Library.frmSelectionInTree
            FrmSelection.FolderIsSelectable = False
            mMaterials.Works.SetToControlView(FrmSelection.LibraryView)
            If FrmSelection.ShowDialog(False) = DialogResult.OK Then
                Using Work As ObvaNex.Materials.WorkDefinition = mMaterials.Works.Item(FrmSelection.SelectedCode)
                    Dim Code As String = ""
                    ' An empty tree has no selection to build on, so the prefix stays empty and
                    ' the code is only the end part of the work's library code. Otherwise the
                    ' prefix is whatever GetParentCode returns for the selected node.
                    If mSaleEstimates.EstimatedSpecifications.Count > 0 Then Code = Library.Generals.GetParentCode(cvEstimatedSpecs.SelectedNode, mSaleEstimates.EstimatedSpecifications.CodeDelimitation)
                    If Code.Length > 0 Then
                        ' Joins the tree prefix and the library end code with the tree's
                        ' delimiter, not the library's. For example, prefix "10", delimiter "."
                        ' and end code "3" give "10.3" before formatting.
                        Code &= mSaleEstimates.EstimatedSpecifications.CodeDelimitation & Library.Generals.GetEndCode(FrmSelection.SelectedCode, mMaterials.Works.CodeDelimitation)
                    Else
                        Code = Library.Generals.GetEndCode(FrmSelection.SelectedCode, mMaterials.Works.CodeDelimitation)
                    End If
                    ' MakeFormatCode reshapes the joined code against the specifications table, so
                    ' the uniqueness test below compares codes in the same form as the stored
                    ' keys.
                    Code = Library.Generals.MakeFormatCode(Code, mSaleEstimates.EstimatedSpecifications.sData)
                    ' Keys is read once. The loop tests each candidate against this snapshot,
                    ' which stays current because nothing is added until after the loop.
                    Dim Keys As String() = mSaleEstimates.EstimatedSpecifications.Keys
                    If Keys IsNot Nothing AndAlso Keys.Length > 0 Then
                        ' Keeps asking GetNextCode for another candidate while the current one
                        ' already exists, so the Add below never reuses a key. With no keys at
                        ' all, the formatted code is used as it is.
                        Do While Array.IndexOf(Keys, Code) > -1
                            Code = Library.Generals.GetNextCode(Code, mSaleEstimates.EstimatedSpecifications.CodeDelimitation, mSaleEstimates.EstimatedSpecifications.CodeFormat, mSaleEstimates.EstimatedSpecifications.AutoResizeCodeFormat, True)
                        Loop
                    End If
                    ' The undo group is opened before Add, so whatever Add records falls under the
                    ' translated label for a new line.
                    mSaleEstimates.Undo.AddGroupe(GeneralsMat.Translator.Translate(Library.Translation.Message.AddNewEstimatedSpecification))
                    mSaleEstimates.EstimatedSpecifications.Add(Code, Work, 0, False)
                    ' Selecting the new code moves the tree onto the line just created, and the
                    ' other views then follow it.
                    cvEstimatedSpecs.SelectedNode = Code
                End Using
            End If
            FrmSelection.Close()
        End Using
    End Sub

    ''' <summary>
    ''' Follows the same steps as the work handler at the level of the selected node. The dialog
    ''' lists mMaterials.Articles instead, and the end code is cut with the article library's
    ''' delimiter.
    ''' </summary>
    Private Sub mnuEstimatedSpecsAddBottomArticle_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEstimatedSpecsAddBottomArticle.Click
        Using FrmSelection As New Library.frmSelectionInTree
            FrmSelection.FolderIsSelectable = False
            mMaterials.Articles.SetToControlView(FrmSelection.LibraryView)
            If FrmSelection.ShowDialog(False) = DialogResult.OK Then
                Using Article As ObvaNex.Materials.ArticleDefinition = mMaterials.Articles.Item(FrmSelection.SelectedCode)
                    Dim Code As String = ""
                    If mSaleEstimates.EstimatedSpecifications.Count > 0 Then Code = Library.Generals.GetParentCode(cvEstimatedSpecs.SelectedNode, mSaleEstimates.EstimatedSpecifications.CodeDelimitation)
                    If Code.Length > 0 Then
                        Code &= mSaleEstimates.EstimatedSpecifications.CodeDelimitation & Library.Generals.GetEndCode(FrmSelection.SelectedCode, mMaterials.Articles.CodeDelimitation)
                    Else
                        Code = Library.Generals.GetEndCode(FrmSelection.SelectedCode, mMaterials.Articles.CodeDelimitation)
                    End If
                    Code = Library.Generals.MakeFormatCode(Code, mSaleEstimates.EstimatedSpecifications.sData)
                    Dim Keys As String() = mSaleEstimates.EstimatedSpecifications.Keys
                    If Keys IsNot Nothing AndAlso Keys.Length > 0 Then
                        Do While Array.IndexOf(Keys, Code) > -1
                            Code = Library.Generals.GetNextCode(Code, mSaleEstimates.EstimatedSpecifications.CodeDelimitation, mSaleEstimates.EstimatedSpecifications.CodeFormat, mSaleEstimates.EstimatedSpecifications.AutoResizeCodeFormat, True)
                        Loop
                    End If
                    mSaleEstimates.Undo.AddGroupe(GeneralsMat.Translator.Translate(Library.Translation.Message.AddNewEstimatedSpecification))
                    ' Unlike works, articles are added through the three-argument overload.
                    mSaleEstimates.EstimatedSpecifications.Add(Code, Article, 0)
                    cvEstimatedSpecs.SelectedNode = Code
                End Using
            End If
            FrmSelection.Close()
        End Using
    End Sub

    ''' <summary>
    ''' Adds a blank line beneath the selected node rather than beside it (Under = True).
    ''' </summary>
    Private Sub mnuEstimatedSpecsAddUnderNew_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEstimatedSpecsAddUnderNew.Click
        Cursor = Cursors.WaitCursor
        EstimatedSpecificationsAdd(True)
        Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Differs from the level version of the work handler only in that the prefix is the selected
    ''' node itself, not its parent.
    ''' </summary>
    Private Sub mnuEstimatedSpecsAddUnderWork_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEstimatedSpecsAddUnderWork.Click
        Using FrmSelection As New Library.frmSelectionInTree
            FrmSelection.FolderIsSelectable = False
            mMaterials.Works.SetToControlView(FrmSelection.LibraryView)
            If FrmSelection.ShowDialog(False) = DialogResult.OK Then
                Using Work As ObvaNex.Materials.WorkDefinition = mMaterials.Works.Item(FrmSelection.SelectedCode)
                    Dim Code As String = ""
                    ' The selected code becomes the parent, so a selected "10" with end code "3"
                    ' gives "10.3" before formatting and bumping. An empty selection still falls
                    ' back to the bare end code.
                    If mSaleEstimates.EstimatedSpecifications.Count > 0 Then Code = cvEstimatedSpecs.SelectedNode
                    If Code.Length > 0 Then
                        Code &= mSaleEstimates.EstimatedSpecifications.CodeDelimitation & Library.Generals.GetEndCode(FrmSelection.SelectedCode, mMaterials.Works.CodeDelimitation)
                    Else
                        Code = Library.Generals.GetEndCode(FrmSelection.SelectedCode, mMaterials.Works.CodeDelimitation)
                    End If
                    Code = Library.Generals.MakeFormatCode(Code, mSaleEstimates.EstimatedSpecifications.sData)
                    Dim Keys As String() = mSaleEstimates.EstimatedSpecifications.Keys
                    If Keys IsNot Nothing AndAlso Keys.Length > 0 Then
                        Do While Array.IndexOf(Keys, Code) > -1
                            Code = Library.Generals.GetNextCode(Code, mSaleEstimates.EstimatedSpecifications.CodeDelimitation, mSaleEstimates.EstimatedSpecifications.CodeFormat, mSaleEstimates.EstimatedSpecifications.AutoResizeCodeFormat, True)
                        Loop
                    End If
                    mSaleEstimates.Undo.AddGroupe(GeneralsMat.Translator.Translate(Library.Translation.Message.AddNewEstimatedSpecification))
                    mSaleEstimates.EstimatedSpecifications.Add(Code, Work, 0, False)
                    cvEstimatedSpecs.SelectedNode = Code
                End Using
            End If
            FrmSelection.Close()
        End Using
    End Sub

    ''' <summary>
    ''' Article version of the beneath-selection work handler, drawing on mMaterials.Articles and
    ''' its delimiter.
    ''' </summary>
    Private Sub mnuEstimatedSpecsAddUnderArticle_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEstimatedSpecsAddUnderArticle.Click
        Using FrmSelection As New Library.frmSelectionInTree
            FrmSelection.FolderIsSelectable = False
            mMaterials.Articles.SetToControlView(FrmSelection.LibraryView)
            If FrmSelection.ShowDialog(False) = DialogResult.OK Then
                Using Article As ObvaNex.Materials.ArticleDefinition = mMaterials.Articles.Item(FrmSelection.SelectedCode)
                    Dim Code As String = ""
                    If mSaleEstimates.EstimatedSpecifications.Count > 0 Then Code = cvEstimatedSpecs.SelectedNode
                    If Code.Length > 0 Then
                        Code &= mSaleEstimates.EstimatedSpecifications.CodeDelimitation & Library.Generals.GetEndCode(FrmSelection.SelectedCode, mMaterials.Articles.CodeDelimitation)
                    Else
                        Code = Library.Generals.GetEndCode(FrmSelection.SelectedCode, mMaterials.Articles.CodeDelimitation)
                    End If
                    Code = Library.Generals.MakeFormatCode(Code, mSaleEstimates.EstimatedSpecifications.sData)
                    Dim Keys As String() = mSaleEstimates.EstimatedSpecifications.Keys
                    If Keys IsNot Nothing AndAlso Keys.Length > 0 Then
                        Do While Array.IndexOf(Keys, Code) > -1
                            Code = Library.Generals.GetNextCode(Code, mSaleEstimates.EstimatedSpecifications.CodeDelimitation, mSaleEstimates.EstimatedSpecifications.CodeFormat, mSaleEstimates.EstimatedSpecifications.AutoResizeCodeFormat, True)
                        Loop
                    End If
                    mSaleEstimates.Undo.AddGroupe(GeneralsMat.Translator.Translate(Library.Translation.Message.AddNewEstimatedSpecification))
                    mSaleEstimates.EstimatedSpecifications.Add(Code, Article, 0)
                    cvEstimatedSpecs.SelectedNode = Code
                End Using
            End If
            FrmSelection.Close()
        End Using
    End Sub

    ''' <summary>
    ''' Shared by both blank-add menus. Under chooses whether the new line's parent is the selected
    ''' node or the code GetParentCode gives for it.
    ''' </summary>
    Private Sub EstimatedSpecificationsAdd(ByVal Under As Boolean)
        Try
            Dim Code As String = ""
            ' On an empty tree the parent stays empty, so ShowCreateLine is called with "".
            If mSaleEstimates.EstimatedSpecifications.Count > 0 Then
                If Under Then
                    Code = cvEstimatedSpecs.SelectedNode
                Else
                    Code = Library.Generals.GetParentCode(cvEstimatedSpecs.SelectedNode, mSaleEstimates.EstimatedSpecifications.CodeDelimitation)
                End If
            End If
            ' ShowCreateLine takes the parent code and returns a code. When that code is empty,
            ' the selection stays where it was.
            Code = mSaleEstimates.EstimatedSpecifications.ShowCreateLine(Code)
            If Code.Length > 0 Then
                cvEstimatedSpecs.SelectedNode = Code
            End If
        Catch ex As Exception
            ' Errors are shown in a critical message box instead of being passed on, so both
            ' blank-add menu handlers continue and reset the cursor.
            GeneralsMat.SendMessageBox(mSaleEstimates, MsgBoxStyle.Critical, ex)
        End Try
    End Sub

    ''' <summary>
    ''' frmDuplicate receives the existing keys plus the delimiter, format and auto-resize setting
    ''' that the add handlers also pass to GetNextCode. Its NewCode is the target that the selected
    ''' node is copied to.
    ''' </summary>
    Private Sub mnuEstimatedSpecsDuplicate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEstimatedSpecsDuplicate.Click
        Cursor = Cursors.WaitCursor
        Try
            Using FrmDuplicate As New Library.frmDuplicate(mSaleEstimates.EstimatedSpecifications.Keys, cvEstimatedSpecs.SelectedNode, mSaleEstimates.EstimatedSpecifications.CodeDelimitation, mSaleEstimates.EstimatedSpecifications.CodeFormat, mSaleEstimates.EstimatedSpecifications.AutoResizeCodeFormat)
                If FrmDuplicate.ShowDialog() = DialogResult.OK Then
                    mSaleEstimates.Undo.AddGroupe(GeneralsMat.Translator.Translate(Library.Translation.Message.DuplicationOfEstimatedSpecification))
                    ' The undo group is opened only after OK, so a cancelled duplication leaves no
                    ' group behind.
                    mSaleEstimates.EstimatedSpecifications.DuplicateCode(cvEstimatedSpecs.SelectedNode, FrmDuplicate.NewCode, True, True, True, True, True)
                End If
                FrmDuplicate.Close()
            End Using
        Catch ex As Exception
            GeneralsMat.SendMessageBox(mSaleEstimates, MsgBoxStyle.Critical, ex)
        End Try
        Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Shifts the selected node without asking for confirmation, opening the shifting undo group
    ''' first.
    ''' </summary>
    Private Sub mnuEstimatedSpecsShift_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEstimatedSpecsShift.Click
        Cursor = Cursors.WaitCursor
        Try
            mSaleEstimates.Undo.AddGroupe(GeneralsMat.Translator.Translate(Library.Translation.Message.ShiftingOfEstimatedSpecification))
            mSaleEstimates.EstimatedSpecifications.ShiftCode(cvEstimatedSpecs.SelectedNode)
        Catch ex As Exception
            GeneralsMat.SendMessageBox(mSaleEstimates, MsgBoxStyle.Critical, ex)
        End Try
        Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' After a Yes/No prompt, deletes the selected nodes and their descendants, first writing every
    ''' row that will disappear into the undo history.
    ''' </summary>
    Private Sub mnuEstimatedSpecsRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEstimatedSpecsRemove.Click
        Cursor = Cursors.WaitCursor
        Try
            If MsgBox(GeneralsMat.Translator.Translate(Library.Translation.Message.AreYouSureToDeleteEstimatedSpecification), MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                ' The position of the selected node is taken before removal, so a replacement can
                ' be picked at the same place afterwards.
                Dim Index As Integer = mSaleEstimates.EstimatedSpecifications.IndexOf(cvEstimatedSpecs.SelectedNode)
                Dim Codes As String() = Nothing
                ' Codes starts as Nothing and is filled by MakeListRemove along with the returned
                ' list. The loop below needs it to be set.
                Dim Nodes As List(Of String) = MakeListRemove(cvEstimatedSpecs.GetControlToView, Codes) 'Récupère tous les noeuds qu'il faut supprimer: le(s) noeuds sélectionnés et leurs enfants.
                Dim Keys As String()
                Dim Row As Library.Row
                mSaleEstimates.Undo.AddGroupe(GeneralsMat.Translator.Translate(Library.Translation.Message.DeleteEstimatedSpecification))
                For Index1 As Integer = 0 To Codes.Length - 1 ' Enregistre dans l'historique l'état des lignes qui seront supprimées.
                    'récupération des links associés
                    Keys = mSaleEstimates.EstimatedSpecifications.sDataArticlesLink.Keys(Codes(Index1))
                    Dim Index2 As Integer
                    If Keys IsNot Nothing AndAlso Keys.Length > 0 Then
                        For Index2 = 0 To Keys.Length - 1
                            ' For each linked article key, the current row is captured and stored
                            ' as a Remove entry. The entry is keyed by the owning code and the
                            ' linked key, with an empty third key.
                            Row = mSaleEstimates.EstimatedSpecifications.sDataArticlesLink.Rows(Codes(Index1), Keys(Index2))
                            mSaleEstimates.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Remove, TableOfSaleEstimates.Name.EstimatedSpecifications, TableOfSaleEstimates.Name.Articles, Codes(Index1), Keys(Index2), "", Row))
                        Next
                    End If
                    ' Contractor and technical-specification links follow the same pattern. Each
                    ' entry is tagged with its own table name so that undo can tell which link
                    ' table the row belongs to.
                    Keys = mSaleEstimates.EstimatedSpecifications.sDataContractorsLink.Keys(Codes(Index1))
                    If Keys IsNot Nothing AndAlso Keys.Length > 0 Then
                        For Index2 = 0 To Keys.Length - 1
                            Row = mSaleEstimates.EstimatedSpecifications.sDataContractorsLink.Rows(Codes(Index1), Keys(Index2))
                            mSaleEstimates.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Remove, TableOfSaleEstimates.Name.EstimatedSpecifications, TableOfSaleEstimates.Name.Contractors, Codes(Index1), Keys(Index2), "", Row))
                        Next
                    End If
                    Keys = mSaleEstimates.EstimatedSpecifications.sDataTechnicalSpecificationsLink.Keys(Codes(Index1))
                    If Keys IsNot Nothing AndAlso Keys.Length > 0 Then
                        For Index2 = 0 To Keys.Length - 1
                            Row = mSaleEstimates.EstimatedSpecifications.sDataTechnicalSpecificationsLink.Rows(Codes(Index1), Keys(Index2))
                            mSaleEstimates.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Remove, TableOfSaleEstimates.Name.EstimatedSpecifications, TableOfSaleEstimates.Name.TechnicalSpecifications, Codes(Index1), Keys(Index2), "", Row))
                        Next
                    End If
                    ' Work links are recorded with EstimatedSpecifications as their target table
                    ' name.
                    Keys = mSaleEstimates.EstimatedSpecifications.sDataWorksLink.Keys(Codes(Index1))
                    If Keys IsNot Nothing AndAlso Keys.Length > 0 Then
                        For Index2 = 0 To Keys.Length - 1
                            Row = mSaleEstimates.EstimatedSpecifications.sDataWorksLink.Rows(Codes(Index1), Keys(Index2))
                            mSaleEstimates.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Remove, TableOfSaleEstimates.Name.EstimatedSpecifications, TableOfSaleEstimates.Name.EstimatedSpecifications, Codes(Index1), Keys(Index2), "", Row))
                        Next
                    End If
                    ' Quantitative links use two-part keys, so both Code and Code2 go into the row
                    ' lookup and into the undo entry's third key slot.
                    Dim Keys2 As Library.KeyDefinition2() = mSaleEstimates.EstimatedSpecifications.sDataQuantitativeLink.Keys(Codes(Index1))
                    If Keys2 IsNot Nothing AndAlso Keys2.Length > 0 Then
                        For Index2 = 0 To Keys2.Length - 1
                            Row = mSaleEstimates.EstimatedSpecifications.sDataQuantitativeLink.Rows(Codes(Index1), Keys2(Index2).Code, Keys2(Index2).Code2)
                            mSaleEstimates.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Remove, TableOfSaleEstimates.Name.EstimatedSpecifications, TableOfSaleEstimates.Name.Quantitative, Codes(Index1), Keys2(Index2).Code, Keys2(Index2).Code2, Row))
                        Next
                    End If
                    Row = mSaleEstimates.EstimatedSpecifications.sData.Rows(Codes(Index1)) 'l'enregistrement dans l'historique de la dernière ligne de suppression (ne pas inverser l'ordre!!)
                    mSaleEstimates.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Remove, TableOfSaleEstimates.Name.EstimatedSpecifications, Codes(Index1), Row))
                Next
                ' Removal runs only after every row has been captured, so the undo entries hold
                ' the rows as they were before deletion.
                mSaleEstimates.EstimatedSpecifications.Remove(Nodes.ToArray) ' Supprime la descendance

                ' Keys is read again after removal to choose the node that takes over the
                ' selection.
                Keys = mSaleEstimates.EstimatedSpecifications.Keys ' Sélectionne le prochain noeud
                If Keys IsNot Nothing AndAlso Keys.Length > 0 Then
                    ' Clamps the saved position to the new last index. For example, removing only
                    ' the last of five lines leaves four keys, so Index 4 becomes 3.
                    If Index > Keys.Length - 1 Then Index = Keys.Length - 1
                    ' If the node at that position is already selected, assigning it again may not
                    ' signal a change. The change handler is therefore called directly so the
                    ' views refresh.
                    If cvEstimatedSpecs.SelectedNode = Keys(Index) Then
                        cvEstimatedSpecs.OnSelectedNode_Changed(cvEstimatedSpecs.SelectedNode)
                    Else
                        cvEstimatedSpecs.SelectedNode = Keys(Index)
                    End If
                Else
                    ' With no keys left, the change handler still runs with the current
                    ' SelectedNode, so the views reflect the emptied tree.
                    cvEstimatedSpecs.OnSelectedNode_Changed(cvEstimatedSpecs.SelectedNode)
                End If
            End If
        Catch ex As Exception
            GeneralsMat.SendMessageBox(mSaleEstimates, MsgBoxStyle.Critical, ex)
        End Try
        Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Recodes the specifications using the scope and options chosen in frmRecodify, which is first
    ''' initialised with the collection.
    ''' </summary>
    Private Sub mnuRecodify_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRecodify.Click
        Dim Type As ObvaNex.Library.Generals.RecodifyType
        Try
            Using FrmRecodify As New frmRecodify
                FrmRecodify.Initialises(mSaleEstimates.EstimatedSpecifications)
                If FrmRecodify.ShowDialog = DialogResult.OK Then
                    ' The radio buttons are tested in the order Batch, Folder, All. If none of
                    ' them is checked, the scope falls back to Local.
                    If FrmRecodify.rbBatch.Checked Then
                        Type = ObvaNex.Library.Generals.RecodifyType.Batch
                    ElseIf FrmRecodify.rbFolder.Checked Then
                        Type = ObvaNex.Library.Generals.RecodifyType.Folder
                    ElseIf FrmRecodify.rbAll.Checked Then
                        Type = ObvaNex.Library.Generals.RecodifyType.All
                    Else
                        Type = ObvaNex.Library.Generals.RecodifyType.Local
                    End If
                    mSaleEstimates.Undo.AddGroupe(GeneralsMat.Translator.Translate(Library.Translation.Message.Recodify))
                    ' numIncrement.Value is converted with CInt, which rounds halves to the
                    ' nearest even number (2.5 gives 2). The txtStart text is passed on without
                    ' parsing.
                    mSaleEstimates.EstimatedSpecifications.Recodify(Type, FrmRecodify.chkSelectionOnly.Checked, FrmRecodify.chkAlphanumeric.Checked, FrmRecodify.txtStart.Text, CInt(FrmRecodify.numIncrement.Value))
                End If
                FrmRecodify.Close()
            End Using
        Catch ex As Exception
            GeneralsMat.SendMessageBox(mSaleEstimates, MsgBoxStyle.Critical, ex)
        End Try
    End Sub

    ''' <summary>
    ''' The four selection menu items forward to the matching button handlers with the same sender
    ''' and arguments, so both entry points share one implementation.
    ''' </summary>
    Private Sub mnuEstimatedSpecsSelectAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEstimatedSpecsSelectAll.Click
        btSelectAll_Click(sender, e)
    End Sub

    Private Sub mnuEstimatedSpecsSelectByParameters_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEstimatedSpecsSelectByParameters.Click
        btSelectByParameters_Click(sender, e)
    End Sub

    Private Sub mnuEstimatedSpecsUnselectAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEstimatedSpecsUnselectAll.Click
        btUnselectAll_Click(sender, e)
    End Sub

    Private Sub mnuEstimatedSpecsUnselectByParameters_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEstimatedSpecsUnselectByParameters.Click
        btUnselectByParameters_Click(sender, e)
    End Sub

#End Region

#Region " Call Forms "
    ''' <summary>
    ''' Has a (Code, ByRef IsUpdated) shape. It opens the dialog without selection handling and
    ''' hands the updated flag back to its caller.
    ''' </summary>
    Private Sub dShowEstimatedSpecification(ByVal Code As String, ByRef IsUpdated As Boolean)
        ShowEstimatedSpecification(Code, False, IsUpdated)
    End Sub

    ''' <summary>
    ''' Opens the modal edit dialog for one specification, then refreshes the dependent views.
    ''' IsUpdated is only ever set to True, so a caller must start it at False to learn whether OK
    ''' was pressed.
    ''' </summary>
    Public Overloads Sub ShowEstimatedSpecification(ByVal Code As String, ByVal FindIfInSelection As Boolean, Optional ByRef IsUpdated As Boolean = False)
        Try
            Dim Obj As EstimatedSpecificationDefinition = mSaleEstimates.EstimatedSpecifications.Item(Code)
            ' An unknown code returns quietly, with no dialog and no view refresh.
            If Obj Is Nothing Then Exit Sub
            ' The dialog is built in the Modify mode, and Obj.IsFolder chooses the folder
            ' layout.
            Using FrmEstimatedSpecification As New frmEstimatedSpecification(mSaleEstimates, Library.frmIProperty.enMode.Modify, Obj.IsFolder)
                FrmEstimatedSpecification.Text &= " - " & GeneralsMat.Translator.Translate(Library.Translation.Message.EstimatedSpecification)
                ' Only when FindIfInSelection is True and at least one node is selected does the
                ' title show the count, such as " (3)". In that case the dialog also receives True
                ' and shows its option panel; otherwise SetValues gets False.
                If FindIfInSelection Then
                    If cvEstimatedSpecs.Selections.Count > 0 Then
                        FrmEstimatedSpecification.Text &= " (" & cvEstimatedSpecs.Selections.Count & ")"
                        FrmEstimatedSpecification.SetValues(Obj, True)
                        FrmEstimatedSpecification.ShowOption()
                    Else
                        FrmEstimatedSpecification.SetValues(Obj, False)
                    End If
                Else
                    FrmEstimatedSpecification.SetValues(Obj, False)
                End If
                ' On OK, the tree's change handler runs again for the current node so that its
                ' display picks up the edited values.
                If FrmEstimatedSpecification.ShowDialog = DialogResult.OK Then
                    IsUpdated = True
                    cvEstimatedSpecs.OnSelectedNode_Changed(cvEstimatedSpecs.SelectedNode)
                End If
                FrmEstimatedSpecification.Close()
            End Using
            ' These five refreshes run whether the dialog was accepted or cancelled, and each view
            ' reruns its own change handler with its own current selection.
            cvQuantitative.OnSelectedNode_Changed(cvQuantitative.SelectedNode)
            cvLocations.OnSelectedNode_Changed(cvLocations.SelectedNode)
            cvArticles.OnSelectedNode_Changed(cvArticles.SelectedNode)
            cvBuildingContract.OnSelectedNode_Changed(cvBuildingContract.SelectedNode)
            cvTechnicalSpecification.OnSelectedNode_Changed(cvTechnicalSpecification.SelectedNode)
        Catch ex As Exception
            GeneralsMat.SendMessageBox(mSaleEstimates, MsgBoxStyle.Critical, ex)
        End Try
    End Sub
#End Region

End Class
