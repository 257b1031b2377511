' Manages the article and estimated-specification trees of a sales-estimate user control. It
' copies items dragged in from the materials library, runs the context-menu commands that add,
' duplicate, shift, edit and remove articles, and opens the article property dialog. Most commands
' that change data open a group on mSaleEstimates.Undo before the first change, so the whole
' operation undoes as one step, and afterwards reselect or re-raise the tree's selected node so
' dependent views reload. New codes are built by appending the last segment of a source code to a
' parent code, then stepping it with Generals.GetNextCode until it matches no existing key.
Option Strict On

Imports ObvaNex.Library
Partial Public Class SaleInterface
    Inherits System.Windows.Forms.UserControl

#Region "cv"
    ''' <summary>
    ''' Copies work definitions dropped from the materials Works tree into the estimated
    ''' specifications. A drop is accepted only when its source tag is the materials major version
    ''' followed by "-Materials.Works", so data dragged from another tree or another materials
    ''' version is ignored. AllowedEffect is compared for equality with Copy, so a drag that offers
    ''' Copy combined with other effects does not pass this test.
    ''' </summary>
    Private Sub cvEstimatedSpecs_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles cvEstimatedSpecs.DragDrop
        Dim dad As New Library.DragAndDrop(e.Data)
        Cursor = Cursors.WaitCursor
        If (Not dad Is Nothing AndAlso e.AllowedEffect = DragDropEffects.Copy AndAlso dad.Source = mMaterials.Version.Major & "-Materials.Works") Then
            ' The undo group opens before any Add, so every specification added by this drop is
            ' undone together.
            mSaleEstimates.Undo.AddGroupe(GeneralsMat.Translator.Translate(CType(52682, Library.Translation.Message)))
            'copy Node
            Using p As New Library.Progress2(GeneralsMat.Translator.Translate(Library.Translation.Message.Data), True)
                Try
                    With mMaterials.Works
                        ' An empty selection list means a single node was dragged, and
                        ' dad.SelectedNode identifies it.
                        If (dad.SelectionsKey.Length = 0) Then
                            'Copy Actif Node
                            Using w As ObvaNex.Materials.WorkDefinition = .Item(dad.SelectedNode)
                                ' The new code goes under the tree's active node. For example,
                                ' active node "01", delimiter "." and an end code of "07" give
                                ' "01.07" before formatting.
                                Dim keyNew As String = cvEstimatedSpecs.ActifNode
                                If (keyNew.Length > 0) Then
                                    keyNew &= mSaleEstimates.EstimatedSpecifications.CodeDelimitation & Generals.GetEndCode(dad.SelectedNode, .CodeDelimitation)
                                    ' The formatted code, not the raw concatenation, is what gets
                                    ' tested against existing keys and then added.
                                    keyNew = Generals.MakeFormatCode(keyNew, mSaleEstimates.EstimatedSpecifications.sData)
                                    ' The loop advances the code until it is absent from the key
                                    ' snapshot. It ends only if GetNextCode returns a different
                                    ' code each call. A null or empty key list skips the test
                                    ' entirely.
                                    Dim cd As String() = mSaleEstimates.EstimatedSpecifications.Keys
                                    If (Not cd Is Nothing AndAlso cd.Length > 0) Then
                                        Do While (Array.IndexOf(Of String)(cd, keyNew) > -1)
                                            keyNew = Generals.GetNextCode(keyNew, mSaleEstimates.EstimatedSpecifications.CodeDelimitation, mSaleEstimates.EstimatedSpecifications.CodeFormat, mSaleEstimates.EstimatedSpecifications.AutoResizeCodeFormat, True)
                                        Loop
                                    End If
                                    mSaleEstimates.EstimatedSpecifications.Add(keyNew, w, 0, False)
                                Else
                                    ' With no active node, the Boolean overload is used and the
                                    ' code is not built here.
                                    mSaleEstimates.EstimatedSpecifications.Add(False, w, 0)
                                End If
                            End Using
                        Else
                            ' A multi-node drop shows a progress window counting from 0 to the
                            ' number of dragged keys.
                            Dim keyFather As String = cvEstimatedSpecs.ActifNode
                            p.Index = 0
                            p.Count = dad.SelectionsKey.Length
                            p.Show()
                            'copy
                            If (keyFather.Length > 0) Then
                                For i As Integer = 0 To dad.SelectionsKey.Length - 1
                                    Using w As ObvaNex.Materials.WorkDefinition = .Item(dad.SelectionsKey(i))
                                        ' Folders in the dragged selection are skipped, so only
                                        ' non-folder works are copied.
                                        If (Not w.IsFolder) Then
                                            Dim keyNew As String = keyFather & mSaleEstimates.EstimatedSpecifications.CodeDelimitation & Generals.GetEndCode(dad.SelectionsKey(i), .CodeDelimitation)
                                            keyNew = Generals.MakeFormatCode(keyNew, mSaleEstimates.EstimatedSpecifications.sData)
                                            ' Keys are re-read on each pass, so codes added
                                            ' earlier in the same drop count as taken. Two dragged
                                            ' works with the same end code therefore get distinct
                                            ' codes.
                                            Dim cd As String() = mSaleEstimates.EstimatedSpecifications.Keys
                                            If (Not cd Is Nothing AndAlso cd.Length > 0) Then
                                                Do While (Array.IndexOf(Of String)(cd, keyNew) > -1)
                                                    keyNew = Generals.GetNextCode(keyNew, mSaleEstimates.EstimatedSpecifications.CodeDelimitation, mSaleEstimates.EstimatedSpecifications.CodeFormat, mSaleEstimates.EstimatedSpecifications.AutoResizeCodeFormat, True)
                                                Loop
                                            End If
                                            mSaleEstimates.EstimatedSpecifications.Add(False, keyNew, w, 0, False)
                                        End If
                                    End Using
                                    ' Cancel is checked after each item is handled. The item just
                                    ' added stays added, and later items are not processed.
                                    If (p.Cancelled) Then Exit For
                                    p.Index = i
                                Next
                            Else
                                For i As Integer = 0 To dad.SelectionsKey.Length - 1
                                    Using w As ObvaNex.Materials.WorkDefinition = .Item(dad.SelectionsKey(i))
                                        If (Not w.IsFolder) Then
                                            mSaleEstimates.EstimatedSpecifications.Add(False, w, 0)
                                        End If
                                    End Using
                                    If (p.Cancelled) Then Exit For
                                    p.Index = i
                                Next
                            End If
                        End If
                    End With
                    ' The view is rebuilt once after all adds rather than once per item. The
                    ' selected-node event is then raised again so panes bound to the selection
                    ' reload.
                    mSaleEstimates.EstimatedSpecifications.RefreshControlView()
                    cvEstimatedSpecs.OnSelectedNode_Changed(cvEstimatedSpecs.SelectedNode)
                Catch ex As Exception
                    ' Items added before an exception stay in the collection. The error is only
                    ' shown to the user.
                    GeneralsMat.SendMessageBox(mSaleEstimates, MsgBoxStyle.Exclamation, ex)
                End Try
            End Using
        End If
        Cursor = Cursors.Default
    End Sub
    ''' <summary>
    ''' Sets the Copy effect only for drags from the materials Works tree of the same major version.
    ''' Otherwise e.Effect is left unchanged.
    ''' </summary>
    Private Sub cvEstimatedSpecs_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles cvEstimatedSpecs.DragEnter
        Dim dad As New Library.DragAndDrop(e.Data)
        If (dad.Source = mMaterials.Version.Major & "-Materials.Works") Then
            e.Effect = DragDropEffects.Copy
        End If
    End Sub


    Private Sub mnuArticleCloseMenu_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuArticleCloseMenu.Click

    End Sub
    ''' <summary>
    ''' True lets the dialog offer to apply the change to every selected article when a
    ''' multi-selection exists.
    ''' </summary>
    Private Sub mnuArticleModify_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuArticleModify.Click
        Cursor = Cursors.WaitCursor
        ShowArticle(cvArticles.SelectedNode, True)
        Cursor = Cursors.Default
    End Sub
    ''' <summary>
    ''' Edits only the selected node. A multi-selection is ignored because FindIfInSelection is
    ''' False.
    ''' </summary>
    Private Sub mnuArticleModifyGravity_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuArticleModifyGravity.Click
        Cursor = Cursors.WaitCursor
        ShowArticle(cvArticles.SelectedNode, False)
        Cursor = Cursors.Default
    End Sub
    Private Sub mnuArticleAddBottomNew_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuArticleAddBottomNew.Click
        Cursor = Cursors.WaitCursor
        ArticleAdd(False)
        Cursor = Cursors.Default
    End Sub
    ''' <summary>
    ''' Adds an existing library article as a sibling of the selected node. The new code is the
    ''' selected node's parent code plus the chosen article's end code. With no articles yet, the
    ''' code is the end code alone.
    ''' </summary>
    Private Sub mnuArticleAddBottomArticle_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuArticleAddBottomArticle.Click
        'Add Articles
        Using frm As New frmSelectionInTree With {.FolderIsSelectable = False}
            mMaterials.Articles.SetToControlView(CType(frm.LibraryView, Library.ControlToView))
            ' Nothing is changed unless the selection dialog returns OK.
            If (frm.ShowDialog(False) = DialogResult.OK) Then
                Dim key As String = ""
                Using w As ObvaNex.Materials.ArticleDefinition = mMaterials.Articles.Item(frm.SelectedCode)
                    If (mSaleEstimates.Articles.Count > 0) Then
                        key = Generals.GetParentCode(cvArticles.SelectedNode, mSaleEstimates.Articles.CodeDelimitation)
                    End If
                    ' An empty parent code places the article at the top level of the tree.
                    If (key.Length > 0) Then
                        key &= mSaleEstimates.Articles.CodeDelimitation & Generals.GetEndCode(frm.SelectedCode, mMaterials.Articles.CodeDelimitation)
                    Else
                        key = Generals.GetEndCode(frm.SelectedCode, mMaterials.Articles.CodeDelimitation)
                    End If
                    Dim cd As String() = mSaleEstimates.Articles.Keys
                    If (Not cd Is Nothing AndAlso cd.Length > 0) Then
                        Do While (Array.IndexOf(Of String)(cd, key) > -1)
                            key = Generals.GetNextCode(key, mSaleEstimates.Articles.CodeDelimitation, mSaleEstimates.Articles.CodeFormat, mSaleEstimates.Articles.AutoResizeCodeFormat, True)
                        Loop
                    End If
                    ' The undo group opens only after the user confirmed and the code is settled,
                    ' so cancelling leaves no empty group behind.
                    mSaleEstimates.Undo.AddGroupe(GeneralsMat.Translator.Translate(CType(52683, Library.Translation.Message)))
                    mSaleEstimates.Articles.Add(key, w, 0)
                End Using
                ' Selecting the new code moves the tree to the inserted article.
                cvArticles.SelectedNode = key
            End If
            frm.Close()
        End Using
    End Sub
    Private Sub mnuArticleAddUnderNew_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuArticleAddUnderNew.Click
        Cursor = Cursors.WaitCursor
        ArticleAdd(True)
        Cursor = Cursors.Default
    End Sub
    ''' <summary>
    ''' Same steps as adding a sibling, except the selected node itself is the parent, so the
    ''' article becomes its child.
    ''' </summary>
    Private Sub mnuArticleAddUnderArticle_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuArticleAddUnderArticle.Click
        'Add Articles
        Using frm As New frmSelectionInTree With {.FolderIsSelectable = False}
            mMaterials.Articles.SetToControlView(CType(frm.LibraryView, Library.ControlToView))
            If (frm.ShowDialog(False) = DialogResult.OK) Then
                Dim key As String = ""
                Using w As ObvaNex.Materials.ArticleDefinition = mMaterials.Articles.Item(frm.SelectedCode)
                    If (mSaleEstimates.Articles.Count > 0) Then
                        key = cvArticles.SelectedNode
                    End If
                    If (key.Length > 0) Then
                        key &= mSaleEstimates.Articles.CodeDelimitation & Generals.GetEndCode(frm.SelectedCode, mMaterials.Articles.CodeDelimitation)
                    Else
                        key = Generals.GetEndCode(frm.SelectedCode, mMaterials.Articles.CodeDelimitation)
                    End If
                    Dim cd As String() = mSaleEstimates.Articles.Keys
                    If (Not cd Is Nothing AndAlso cd.Length > 0) Then
                        Do While (Array.IndexOf(Of String)(cd, key) > -1)
                            key = Generals.GetNextCode(key, mSaleEstimates.Articles.CodeDelimitation, mSaleEstimates.Articles.CodeFormat, mSaleEstimates.Articles.AutoResizeCodeFormat, True)
                        Loop
                    End If
                    mSaleEstimates.Undo.AddGroupe(GeneralsMat.Translator.Translate(CType(52683, Library.Translation.Message)))
                    mSaleEstimates.Articles.Add(key, w, 0)
                End Using
                cvArticles.SelectedNode = key
            End If
            frm.Close()
        End Using
    End Sub
    ''' <summary>
    ''' Creates a new article through the collection's creation dialog. When Under is True the
    ''' parent is the selected node; otherwise it is that node's parent. An empty collection always
    ''' uses an empty parent code.
    ''' </summary>
    Private Sub ArticleAdd(ByVal Under As Boolean)
        Try
            Dim parentCode As String = ""
            If (mSaleEstimates.Articles.Count > 0) Then
                If (Under) Then parentCode = cvArticles.SelectedNode Else parentCode = Generals.GetParentCode(cvArticles.SelectedNode, mSaleEstimates.Articles.CodeDelimitation)
            End If
            ' A non-empty return is selected in the tree. An empty return leaves the selection as
            ' it was.
            parentCode = mSaleEstimates.Articles.ShowCreateArticle(parentCode)
            If (parentCode.Length > 0) Then cvArticles.SelectedNode = parentCode
        Catch ex As Exception
            GeneralsMat.SendMessageBox(mSaleEstimates, MsgBoxStyle.Critical, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Passes the existing keys and the code-format settings to the duplicate dialog, which
    ''' supplies frm.NewCode. The copy is made only on OK, inside its own undo group.
    ''' </summary>
    Private Sub mnuArticleDuplicate_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuArticleDuplicate.Click
        Cursor = Cursors.WaitCursor
        Try
            Using frm As New Library.frmDuplicate(mSaleEstimates.Articles.Keys, cvArticles.SelectedNode, mSaleEstimates.Articles.CodeDelimitation, mSaleEstimates.Articles.CodeFormat, mSaleEstimates.Articles.AutoResizeCodeFormat)
                If (frm.ShowDialog() = DialogResult.OK) Then
                    mSaleEstimates.Undo.AddGroupe(GeneralsMat.Translator.Translate(CType(52661, Library.Translation.Message)))
                    mSaleEstimates.Articles.DuplicateCode(cvArticles.SelectedNode, frm.NewCode, True)
                End If
                frm.Close()
            End Using
        Catch ex As Exception
            GeneralsMat.SendMessageBox(mSaleEstimates, MsgBoxStyle.Critical, ex)
        End Try
        Cursor = Cursors.Default
    End Sub
    Private Sub mnuArticleShift_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuArticleShift.Click
        Cursor = Cursors.WaitCursor
        Try
            ' The undo group is opened before ShiftCode so the shift can be reverted as one step.
            mSaleEstimates.Undo.AddGroupe(GeneralsMat.Translator.Translate(CType(52667, Library.Translation.Message)))
            mSaleEstimates.Articles.ShiftCode(cvArticles.SelectedNode)
        Catch ex As Exception
            GeneralsMat.SendMessageBox(mSaleEstimates, MsgBoxStyle.Critical, ex)
        End Try
        Cursor = Cursors.Default
    End Sub
    ''' <summary>
    ''' Removes the selected articles after confirmation. Before deleting, an undo row is recorded
    ''' for each link to an estimated specification, each link to a contractor, and each article
    ''' row, so the removal and its links can be restored together.
    ''' </summary>
    Private Sub mnuArticleRemove_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuArticleRemove.Click
        Cursor = Cursors.WaitCursor
        Try
            If (MsgBox(GeneralsMat.Translator.Translate(Library.Translation.Message.F52337_SureToRemove), MsgBoxStyle.YesNo) = MsgBoxResult.Yes) Then
                ' The position of the selected article is kept so a nearby article can be selected
                ' after removal.
                Dim idx As Integer = mSaleEstimates.Articles.IndexOf(cvArticles.SelectedNode)
                Dim values As String() = Nothing
                ' MakeListRemove returns the codes to delete and fills values, through ByRef, with
                ' the codes whose rows are saved for undo.
                Dim cod As List(Of String) = MakeListRemove(cvArticles.GetControlToView, values)
                Dim rows() As String
                Dim irow As Library.Row
                mSaleEstimates.Undo.AddGroupe(GeneralsMat.Translator.Translate(CType(52692, Library.Translation.Message)))
                For i As Integer = 0 To values.Length - 1
                    'Lie les EstimatedSpecifications
                    rows = mSaleEstimates.EstimatedSpecifications.sDataArticlesLink.Keys2(values(i))
                    If (Not rows Is Nothing AndAlso rows.Length > 0) Then
                        For j As Integer = 0 To rows.Length - 1
                            irow = mSaleEstimates.EstimatedSpecifications.sDataArticlesLink.Rows(rows(j), values(i))
                            mSaleEstimates.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Remove, TableOfSaleEstimates.Name.EstimatedSpecifications, TableOfSaleEstimates.Name.Articles, rows(j), values(i), "", irow))
                        Next
                    End If
                    'Contractor
                    rows = mSaleEstimates.Articles.sDataContractorsLink.Keys(values(i))
                    If (Not rows Is Nothing AndAlso rows.Length > 0) Then
                        For j As Integer = 0 To rows.Length - 1
                            irow = mSaleEstimates.Articles.sDataContractorsLink.Rows(values(i), rows(j))
                            mSaleEstimates.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Remove, TableOfSaleEstimates.Name.Articles, TableOfSaleEstimates.Name.Contractors, values(i), rows(j), "", irow))
                        Next
                    End If
                    'Supp Articles
                    irow = mSaleEstimates.Articles.sData.Rows(values(i))
                    mSaleEstimates.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Remove, TableOfSaleEstimates.Name.Articles, values(i), irow))
                Next
                ' Deletion happens only after every undo row is stored.
                mSaleEstimates.Articles.Remove(cod.ToArray)
                cvArticles.Refresh()
                ' Reselects the article now at the old position, clamped to the last one. For
                ' example, with 5 articles and the 5th selected (idx 4), removing 2 leaves 3 keys,
                ' so idx becomes 2.
                rows = mSaleEstimates.Articles.Keys 'contient les codes de tous les elements
                If (Not rows Is Nothing AndAlso rows.Length > 0) Then
                    If (idx > rows.Length - 1) Then idx = rows.Length - 1
                    ' When the target code is already selected, the event is raised directly
                    ' instead of assigning the same code, so dependent views still reload.
                    If (cvArticles.SelectedNode = rows(idx)) Then
                        cvArticles.OnSelectedNode_Changed(cvArticles.SelectedNode)
                    Else
                        cvArticles.SelectedNode = rows(idx)
                    End If
                Else
                    ' With no articles left, the event is still raised so views bound to the
                    ' selection refresh.
                    cvArticles.OnSelectedNode_Changed(cvArticles.SelectedNode)
                End If
            End If
        Catch ex As Exception
            GeneralsMat.SendMessageBox(mSaleEstimates, MsgBoxStyle.Critical, ex)
        End Try
        Cursor = Cursors.Default
    End Sub
    Private Sub mnuArticleSelectAll_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuArticleSelectAll.Click
        ' The menu commands reuse the matching toolbar button handlers, passing the same sender
        ' and arguments.
        btSelectAll_Click(sender, e)
    End Sub
    Private Sub mnuArticleSelectByParameters_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuArticleSelectByParameters.Click
        btSelectByParameters_Click(sender, e)
    End Sub
    Private Sub mnuArticleUnselectall_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuArticleUnselectall.Click
        btUnselectAll_Click(sender, e)
    End Sub
    Private Sub mnuArticleUnselectByParameters_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuArticleUnselectByParameters.Click
        btUnselectByParameters_Click(sender, e)
    End Sub


    'frmArticle
    Private Sub dShowArticle(ByVal Code As String, ByRef IsUpdated As Boolean)
        ' Adapts the article dialog to a (Code, ByRef IsUpdated) signature. It always edits the
        ' single given code without the multi-selection option, and IsUpdated comes back True only
        ' when the dialog returned OK.
        ShowArticle(Code, False, IsUpdated)
    End Sub
    ''' <summary>
    ''' Opens the article dialog in Modify mode for Code. If that code has no article, the method
    ''' returns at once and skips the refresh of the other two trees.
    ''' </summary>
    Public Sub ShowArticle(ByVal Code As String, ByVal FindIfInSelection As Boolean, Optional ByRef IsUpdated As Boolean = False)
        Try
            Using i As ArticleDefinition = mSaleEstimates.Articles.Item(Code)
                If (i Is Nothing) Then Exit Sub
                Using frm As New frmArticle(mSaleEstimates, Library.frmIProperty.enMode.Modify, i.IsFolder)
                    frm.Text &= " - " & GeneralsMat.Translator.Translate(Library.Translation.Message.F52364_Modify)
                    ' Only when requested and the tree has selections does the title show the
                    ' selection count. In that case SetValues receives True and the option
                    ' controls are shown.
                    If (FindIfInSelection) Then
                        If (cvArticles.Selections.Count > 0) Then
                            frm.Text &= " (" & CStr(cvArticles.Selections.Count) & ")"
                            frm.SetValues(i, True)
                            frm.ShowOption()
                        Else
                            frm.SetValues(i, False)
                        End If
                    Else
                        frm.SetValues(i, False)
                    End If
                    ' On OK the caller's IsUpdated flag is set and the article view reloads for
                    ' the current node.
                    If (frm.ShowDialog = DialogResult.OK) Then
                        IsUpdated = True
                        cvArticles.OnSelectedNode_Changed(cvArticles.SelectedNode)
                    End If
                    frm.Close()
                End Using
            End Using
            ' The specification and contract views reload whether the dialog was confirmed or
            ' cancelled.
            cvEstimatedSpecs.OnSelectedNode_Changed(cvEstimatedSpecs.SelectedNode)
            cvBuildingContract.OnSelectedNode_Changed(cvBuildingContract.SelectedNode)
        Catch ex As Exception
            GeneralsMat.SendMessageBox(mSaleEstimates, MsgBoxStyle.Critical, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Mirrors the specification drop for articles dragged from the materials Articles tree, under
    ''' its own undo group. It differs in two ways: a single drop with no active node calls Add with
    ''' True, and in the keyed loop the cancel check runs inside the Using block after the add.
    ''' </summary>
    Private Sub cvArticles_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles cvArticles.DragDrop
        Dim dad As New Library.DragAndDrop(e.Data)
        Cursor = Cursors.WaitCursor
        If (Not dad Is Nothing AndAlso e.AllowedEffect = DragDropEffects.Copy AndAlso dad.Source = mMaterials.Version.Major & "-Materials.Articles") Then
            mSaleEstimates.Undo.AddGroupe(GeneralsMat.Translator.Translate(CType(52683, Library.Translation.Message)))
            'copy Node
            Using p As New Library.Progress2(GeneralsMat.Translator.Translate(Library.Translation.Message.Articles), True)
                Try
                    If (dad.SelectionsKey.Length = 0) Then
                        'Copy Actif Node
                        Using a As ObvaNex.Materials.ArticleDefinition = mMaterials.Articles.Item(dad.SelectedNode)
                            Dim keyNew As String = cvArticles.ActifNode
                            If (keyNew.Length > 0) Then
                                keyNew &= mSaleEstimates.Articles.CodeDelimitation & Generals.GetEndCode(dad.SelectedNode, mMaterials.Articles.CodeDelimitation)
                                ' The code is formatted against the article table before collision
                                ' testing, as on the specification side.
                                keyNew = Generals.MakeFormatCode(keyNew, mSaleEstimates.Articles.sData)
                                Dim cd As String() = mSaleEstimates.Articles.Keys
                                If (Not cd Is Nothing AndAlso cd.Length > 0) Then
                                    Do While (Array.IndexOf(Of String)(cd, keyNew) > -1)
                                        keyNew = Generals.GetNextCode(keyNew, mSaleEstimates.Articles.CodeDelimitation, mSaleEstimates.Articles.CodeFormat, mSaleEstimates.Articles.AutoResizeCodeFormat, True)
                                    Loop
                                End If
                                mSaleEstimates.Articles.Add(keyNew, a, 0)
                            Else
                                mSaleEstimates.Articles.Add(True, a, 0)
                            End If
                        End Using
                    Else
                        Dim keyFather As String = cvArticles.ActifNode
                        p.Index = 0
                        p.Count = dad.SelectionsKey.Length
                        p.Show()
                        'copy
                        If (keyFather.Length > 0) Then
                            For i As Integer = 0 To dad.SelectionsKey.Length - 1
                                Using a As ObvaNex.Materials.ArticleDefinition = mMaterials.Articles.Item(dad.SelectionsKey(i))
                                    If (Not a.IsFolder) Then
                                        Dim keyNew As String = keyFather & mSaleEstimates.Articles.CodeDelimitation & Generals.GetEndCode(dad.SelectionsKey(i), mMaterials.Articles.CodeDelimitation)
                                        keyNew = Generals.MakeFormatCode(keyNew, mSaleEstimates.Articles.sData)
                                        ' Keys are re-read each iteration, so an article added
                                        ' earlier in this drop blocks the same code for the next
                                        ' one.
                                        Dim cd As String() = mSaleEstimates.Articles.Keys
                                        If (Not cd Is Nothing AndAlso cd.Length > 0) Then
                                            Do While (Array.IndexOf(Of String)(cd, keyNew) > -1)
                                                keyNew = Generals.GetNextCode(keyNew, mSaleEstimates.Articles.CodeDelimitation, mSaleEstimates.Articles.CodeFormat, mSaleEstimates.Articles.AutoResizeCodeFormat, True)
                                            Loop
                                        End If
                                        mSaleEstimates.Articles.Add(False, keyNew, a, 0)
                                    End If
                                    ' Cancel stops the loop after the current article, which stays
                                    ' added.
                                    If (p.Cancelled) Then Exit For
                                    p.Index = i
                                End Using
                            Next
                        Else
                            For i As Integer = 0 To dad.SelectionsKey.Length - 1
                                Using a As ObvaNex.Materials.ArticleDefinition = mMaterials.Articles.Item(dad.SelectionsKey(i))
                                    If (Not a.IsFolder) Then
                                        mSaleEstimates.Articles.Add(False, a, 0)
                                    End If
                                End Using
                                If (p.Cancelled) Then Exit For
                                p.Index = i
                            Next
                        End If
                    End If
                    ' The view is rebuilt once, then the selection event is re-raised so bound
                    ' panes reload.
                    mSaleEstimates.Articles.RefreshControlView()
                    cvArticles.OnSelectedNode_Changed(cvArticles.SelectedNode)
                Catch ex As Exception
                    GeneralsMat.SendMessageBox(mSaleEstimates, MsgBoxStyle.Exclamation, ex)
                End Try
            End Using
        End If
        Cursor = Cursors.Default
    End Sub
    ''' <summary>
    ''' Accepts only drags tagged with the same materials major version followed by
    ''' "-Materials.Articles", and offers Copy for them.
    ''' </summary>
    Private Sub cvArticles_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles cvArticles.DragEnter
        Dim dad As New Library.DragAndDrop(e.Data)
        If (dad.Source = mMaterials.Version.Major & "-Materials.Articles") Then
            e.Effect = DragDropEffects.Copy
        End If
    End Sub
#End Region

#Region "ctxContractor"
    Private Sub mnuContractCloseMenu_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuContractCloseMenu.Click

    End Sub
    ''' <summary>
    ''' The contractor menu follows the article pattern. True lets the dialog consider the
    ''' multi-selection, while the "Gravity" variant edits only the selected node.
    ''' </summary>
    Private Sub mnuContractModify_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuContractModify.Click
        Cursor = Cursors.WaitCursor
        ShowContractor(cvContractors.SelectedNode, True)
        Cursor = Cursors.Default
    End Sub
    Private Sub mnuContractModifyGravity_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuContractModifyGravity.Click
        Cursor = Cursors.WaitCursor
        ShowContractor(cvContractors.SelectedNode, False)
        Cursor = Cursors.Default
    End Sub
    ''' <summary>
    ''' Adds a new contractor as a sibling of the selected node, as ArticleAdd(False) does for
    ''' articles.
    ''' </summary>
    Private Sub mnuContractAddBottomNew_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuContractAddBottomNew.Click
        Cursor = Cursors.WaitCursor
        ContractorAdd(False)
        Cursor = Cursors.Default
    End Sub
#End Region

End Class
