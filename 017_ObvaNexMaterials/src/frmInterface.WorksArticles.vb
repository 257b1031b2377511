' Lets the user pick which material table the form shows and routes generic toolbar commands to
' the editing routines for that table. The ToolChecked property ties seven toggle buttons to
' TableOfMaterial.Name values: reading it reports the checked button, and setting it checks one
' button, clears the pending cut/copy state and brings the matching tree view forward. The shared
' toolbar handlers read ToolChecked and call the table-specific menu handler. For Works and
' Articles, the menu handlers call the matching collection on mMaterials (create, duplicate,
' shift, remove, edit), refresh the tree view and set its selection again. Exceptions are caught
' and shown through GeneralsMat.SendMessageBox.
Partial Friend Class frmInterface
    Inherits ObvaNex.Library.frmIFORM

#Region "-----PROPRIETES-----"

    ''' <summary>
    ''' The getter checks the buttons in a fixed order and returns the first checked one. If no
    ''' button is checked, the getter ends without a Return and yields the enum's default zero
    ''' value, so the dispatching handlers below run whichever case, if any, matches zero.
    ''' </summary>
    Public Property ToolChecked() As TableOfMaterial.Name
        Get
            If btWorks.Checked Then Return TableOfMaterial.Name.Works
            If btArticles.Checked Then Return TableOfMaterial.Name.Articles
            If btBuildingContract.Checked Then Return TableOfMaterial.Name.BuildingContract
            If btTechnicalSpecification.Checked Then Return TableOfMaterial.Name.TechnicalSpecifications
            If btContractors.Checked Then Return TableOfMaterial.Name.Contractors
            If btDimensions.Checked Then Return TableOfMaterial.Name.Dimensions
            If btVATs.Checked Then Return TableOfMaterial.Name.VAT
        End Get
        Set(ByVal value As TableOfMaterial.Name)
            ' Each button is set to the result of a comparison, so at most one ends up checked. A
            ' value outside these seven leaves every button unchecked.
            btWorks.Checked = (value = TableOfMaterial.Name.Works)
            btArticles.Checked = (value = TableOfMaterial.Name.Articles)
            btBuildingContract.Checked = (value = TableOfMaterial.Name.BuildingContract)
            btTechnicalSpecification.Checked = (value = TableOfMaterial.Name.TechnicalSpecifications)
            btContractors.Checked = (value = TableOfMaterial.Name.Contractors)
            btDimensions.Checked = (value = TableOfMaterial.Name.Dimensions)
            btVATs.Checked = (value = TableOfMaterial.Name.VAT)

            ' Switching tables clears any pending cut or copy, so a source code recorded in the
            ' previous view does not carry over to the new one.
            CutCopyAction = enCutCopyAction.None
            CutCopyFrom = ""

            ' Every branch runs the same steps on its own tree view: bring it forward, adjust the
            ' tree/table and code/title display, enable the action toolbar, give it focus, then
            ' set its selection again. A value outside these cases leaves the views and tsActions
            ' as they were.
            Select Case value
                Case TableOfMaterial.Name.Works
                    cvWorks.BringToFront()
                    UpdateShowHide_TreeTable_CodeTitle(cvWorks)
                    tsActions.Enabled = True
                    cvWorks.Focus()
                    ' The current code is assigned back to SelectedNode after the view is in front
                    ' and focused, so it passes through the setter again now that this view is
                    ' active.
                    cvWorks.SelectedNode = cvWorks.SelectedNode
                Case TableOfMaterial.Name.Articles
                    cvArticles.BringToFront()
                    UpdateShowHide_TreeTable_CodeTitle(cvArticles)
                    tsActions.Enabled = True
                    cvArticles.Focus()
                    cvArticles.SelectedNode = cvArticles.SelectedNode
                Case TableOfMaterial.Name.BuildingContract
                    cvBuildingContract.BringToFront()
                    UpdateShowHide_TreeTable_CodeTitle(cvBuildingContract)
                    tsActions.Enabled = True
                    cvBuildingContract.Focus()
                    cvBuildingContract.SelectedNode = cvBuildingContract.SelectedNode
                Case TableOfMaterial.Name.TechnicalSpecifications
                    cvTechnicalSpecification.BringToFront()
                    UpdateShowHide_TreeTable_CodeTitle(cvTechnicalSpecification)
                    tsActions.Enabled = True
                    cvTechnicalSpecification.Focus()
                    cvTechnicalSpecification.SelectedNode = cvTechnicalSpecification.SelectedNode
                Case TableOfMaterial.Name.Contractors
                    cvContractors.BringToFront()
                    UpdateShowHide_TreeTable_CodeTitle(cvContractors)
                    tsActions.Enabled = True
                    cvContractors.Focus()
                    cvContractors.SelectedNode = cvContractors.SelectedNode
                Case TableOfMaterial.Name.Dimensions
                    cvDimensions.BringToFront()
                    UpdateShowHide_TreeTable_CodeTitle(cvDimensions)
                    tsActions.Enabled = True
                    cvDimensions.Focus()
                    cvDimensions.SelectedNode = cvDimensions.SelectedNode
                Case TableOfMaterial.Name.VAT
                    cvVATS.BringToFront()
                    UpdateShowHide_TreeTable_CodeTitle(cvVATS)
                    tsActions.Enabled = True
                    cvVATS.Focus()
                    cvVATS.SelectedNode = cvVATS.SelectedNode
            End Select
        End Set
    End Property
#End Region

#Region "-----GESTION DES MENUS ET BOUTONS-----"
    ''' <summary>
    ''' Reads ToolChecked each time, so the modify button always acts on the tree view currently in
    ''' front.
    ''' </summary>
    Private Sub btModify_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btModify.Click
        Select Case ToolChecked
            Case TableOfMaterial.Name.Works : mnuWorkModify_Click(sender, e)
            Case TableOfMaterial.Name.Articles : mnuArticleModify_Click(sender, e)
            Case TableOfMaterial.Name.BuildingContract : mnuBuildingContractModify_Click(sender, e)
            Case TableOfMaterial.Name.TechnicalSpecifications : mnuTechnicalSpecificationModify_Click(sender, e)
            Case TableOfMaterial.Name.Contractors : mnuContractModify_Click(sender, e)
            Case TableOfMaterial.Name.Dimensions : mnuDimensionModify_Click(sender, e)
            Case TableOfMaterial.Name.VAT : mnuVATSModify_Click(sender, e)
        End Select
    End Sub

    ''' <summary>
    ''' Dimensions maps "same level" to adding a dimension, and VAT has a single add action.
    ''' </summary>
    Private Sub btAddSameLevel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btAddSameLevel.Click
        Select Case ToolChecked
            Case TableOfMaterial.Name.Works : mnuWorkAddBottom_Click(sender, e)
            Case TableOfMaterial.Name.Articles : mnuArticleAddBottom_Click(sender, e)
            Case TableOfMaterial.Name.BuildingContract : mnuBuildingContractAddBottom_Click(sender, e)
            Case TableOfMaterial.Name.TechnicalSpecifications : mnuTechnicalSpecificationAddBottom_Click(sender, e)
            Case TableOfMaterial.Name.Contractors : mnuContractAddBottom_Click(sender, e)
            Case TableOfMaterial.Name.Dimensions : mnuDimensionAddDim_Click(sender, e)
            Case TableOfMaterial.Name.VAT : mnuVATSAdd_Click(sender, e)
        End Select
    End Sub

    ''' <summary>
    ''' For Dimensions, "under" adds a unit, the counterpart of adding a dimension at the same
    ''' level. VAT uses the same add routine for both add buttons.
    ''' </summary>
    Private Sub btAddUnder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btAddUnder.Click
        Select Case ToolChecked
            Case TableOfMaterial.Name.Works : mnuWorkAddUnder_Click(sender, e)
            Case TableOfMaterial.Name.Articles : mnuArticleAddUnder_Click(sender, e)
            Case TableOfMaterial.Name.BuildingContract : mnuBuildingContractAddUnder_Click(sender, e)
            Case TableOfMaterial.Name.TechnicalSpecifications : mnuTechnicalSpecificationAddUnder_Click(sender, e)
            Case TableOfMaterial.Name.Contractors : mnuContractAddUnder_Click(sender, e)
            Case TableOfMaterial.Name.Dimensions : mnuDimensionAddUnit_Click(sender, e)
            Case TableOfMaterial.Name.VAT : mnuVATSAdd_Click(sender, e)
        End Select
    End Sub

    ''' <summary>
    ''' Dimensions and VAT have empty cases, so the duplicate button does nothing for those tables.
    ''' </summary>
    Private Sub btDuplicate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btDuplicate.Click
        Select Case ToolChecked
            Case TableOfMaterial.Name.Works : mnuWorkDuplicate_Click(sender, e)
            Case TableOfMaterial.Name.Articles : mnuArticleDuplicate_Click(sender, e)
            Case TableOfMaterial.Name.BuildingContract : mnuBuildingContractDuplicate_Click(sender, e)
            Case TableOfMaterial.Name.TechnicalSpecifications : mnuTechnicalSpecificationDuplicate_Click(sender, e)
            Case TableOfMaterial.Name.Contractors : mnuContractDuplicate_Click(sender, e)
            Case TableOfMaterial.Name.Dimensions
            Case TableOfMaterial.Name.VAT
        End Select
    End Sub

    ''' <summary>
    ''' Shift only acts on the four hierarchical tables. Contractors, Dimensions and VAT fall into
    ''' empty cases.
    ''' </summary>
    Private Sub btShift_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btShift.Click
        Select Case ToolChecked
            Case TableOfMaterial.Name.Works : mnuWorkShift_Click(sender, e)
            Case TableOfMaterial.Name.Articles : mnuArticleShift_Click(sender, e)
            Case TableOfMaterial.Name.BuildingContract : mnuBuildingContractShift_Click(sender, e)
            Case TableOfMaterial.Name.TechnicalSpecifications : mnuTechnicalSpecificationshift_Click(sender, e)
            Case TableOfMaterial.Name.Contractors
            Case TableOfMaterial.Name.Dimensions
            Case TableOfMaterial.Name.VAT
        End Select
    End Sub

    Private Sub btRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btRemove.Click
        Select Case ToolChecked
            Case TableOfMaterial.Name.Works : mnuWorkDelete_Click(sender, e)
            Case TableOfMaterial.Name.Articles : mnuArticleRemove_Click(sender, e)
            Case TableOfMaterial.Name.BuildingContract : mnuBuildingContractRemove_Click(sender, e)
            Case TableOfMaterial.Name.TechnicalSpecifications : mnuTechnicalSpecificationRemove_Click(sender, e)
            Case TableOfMaterial.Name.Contractors : mnuContractRemove_Click(sender, e)
            Case TableOfMaterial.Name.Dimensions : mnuDimensionRemove_Click(sender, e)
            Case TableOfMaterial.Name.VAT : mnuVATSRemove_Click(sender, e)
        End Select
    End Sub

    ''' <summary>
    ''' Selection commands do not depend on ToolChecked; they go straight to the shared selection
    ''' handlers.
    ''' </summary>
    Private Sub btSelectAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btSelectAll.Click
        Call mnuSelectAll_Click(sender, e)
    End Sub

    Private Sub btSelectByParameters_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btSelectByParameters.Click
        Call mnuSelectByParameters_Click(sender, e)
    End Sub

    Private Sub btUnselectAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btUnselectAll.Click
        Call mnuUnSelectAll_Click(sender, e)
    End Sub

    Private Sub btUnselectByParameters_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btUnselectByParameters.Click
        Call mnuUnSelectByParameters_Click(sender, e)
    End Sub
#End Region

#Region "-----MATERIAL-----"
#Region "-----WORKS-----"
    ''' <summary>
    ''' Passes True so ShowWork checks the tree's multi-selection: if items are selected, the dialog
    ''' opens in multi-edit mode.
    ''' </summary>
    Private Sub mnuWorkModify_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuWorkModify.Click
        Me.Cursor = Cursors.WaitCursor
        ShowWork(cvWorks.SelectedNode, True)
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Passes False, so only the focused work is edited even when a multi-selection exists.
    ''' </summary>
    Private Sub mnuWorkModifyGravity_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuWorkModifyGravity.Click
        Me.Cursor = Cursors.WaitCursor
        ShowWork(cvWorks.SelectedNode, False)
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub mnuWorkAddBottom_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuWorkAddBottom.Click
        Me.Cursor = Cursors.WaitCursor
        WorkAdd(False)
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub mnuWorkAddUnder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuWorkAddUnder.Click
        Me.Cursor = Cursors.WaitCursor
        WorkAdd(True)
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Under = True makes the selected code the parent of the new work. Otherwise the selected
    ''' code's parent is used, so the new work becomes a sibling.
    ''' </summary>
    Private Sub WorkAdd(ByVal Under As Boolean)
        Try
            Dim CodeParent As String = ""
            ' With an empty collection no parent is looked up, and ShowCreateWork receives an
            ' empty parent code.
            If mMaterials.Works.Count > 0 Then
                If Under Then
                    CodeParent = cvWorks.SelectedNode
                Else
                    CodeParent = Library.Generals.GetParentCode(cvWorks.SelectedNode, mMaterials.Works.CodeDelimitation)
                End If
            End If
            ' The same variable now holds the code returned by the creation dialog. An empty
            ' string means nothing is selected afterwards.
            CodeParent = mMaterials.Works.ShowCreateWork(CodeParent)
            If CodeParent.Length > 0 Then
                cvWorks.Refresh()
                ' The tree is refreshed before the returned code is selected, so the selection
                ' targets a node the refreshed view already contains.
                cvWorks.SelectedNode = CodeParent
            End If
        Catch ex As Exception
            ' Unlike the other handlers, this one reports with mMaterials as owner and the
            ' Critical style.
            GeneralsMat.SendMessageBox(mMaterials, MsgBoxStyle.Critical, ex)
        End Try
    End Sub

    Private Sub mnuWorkDuplicate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuWorkDuplicate.Click
        Me.Cursor = Cursors.WaitCursor
        Try
            ' The duplicate dialog receives the existing keys, the source code and the
            ' collection's code delimiter, format and auto-resize setting, so the new code it
            ' proposes follows the same coding rules.
            Using frmDuplic As New Library.frmDuplicate(Parent.Works.Keys, cvWorks.SelectedNode, Parent.Works.CodeDelimitation, Parent.Works.CodeFormat, Parent.Works.AutoResizeCodeFormat)
                If frmDuplic.ShowDialog = Windows.Forms.DialogResult.OK Then
                    ' Duplication only runs when the dialog returns OK, and it copies from the
                    ' code selected at that moment to the dialog's NewCode.
                    mMaterials.Works.DuplicateCode(cvWorks.SelectedNode, frmDuplic.NewCode, True, True, True, True)
                    cvWorks.Refresh()
                End If
                ' Close is explicit; the Using block still disposes the dialog on every path,
                ' including exceptions.
                frmDuplic.Close()
            End Using
        Catch ex As Exception
            GeneralsMat.SendMessageBox(Parent, MsgBoxStyle.Exclamation, ex)
        End Try
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub mnuWorkShift_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuWorkShift.Click
        Me.Cursor = Cursors.WaitCursor
        Try
            ' Shifts the selected work's code in the collection, then refreshes so the tree shows
            ' the new code order.
            mMaterials.Works.ShiftCode(cvWorks.SelectedNode)
            cvWorks.Refresh()
        Catch ex As Exception
            GeneralsMat.SendMessageBox(Parent, MsgBoxStyle.Exclamation, ex)
        End Try
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub mnuWorkDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuWorkRemove.Click
        Me.Cursor = Cursors.WaitCursor
        Try
            ' Nothing is removed unless the user answers Yes to the translated confirmation.
            If MsgBox(GeneralsMat.Translator.Translate(Library.Translation.Message.ConfirmDelete), MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                Dim delIndex As Integer = 0
                Dim delList As List(Of String) = MakeListRemove(cvWorks)
                ' The selected item's position is taken before removal so the selection can land
                ' at the same position afterwards.
                delIndex = mMaterials.Works.IndexOf(cvWorks.SelectedNode)
                mMaterials.Works.Remove(delList.ToArray)
                cvWorks.Refresh()
                Dim Keys As String() = mMaterials.Works.Keys
                If Keys IsNot Nothing AndAlso Keys.Length > 0 Then
                    ' Clamps to the last remaining key. Example: 5 keys with index 4 selected;
                    ' after removing that item 4 keys remain, so delIndex becomes 3.
                    If delIndex > (Keys.Length - 1) Then delIndex = (Keys.Length - 1)
                    ' If the key at that position is already the selected code, assigning it again
                    ' is skipped and the change handler is called directly, so dependent displays
                    ' still update after the removal.
                    If cvWorks.SelectedNode = Keys(delIndex) Then
                        cvWorks.OnSelectedNode_Changed(cvWorks.SelectedNode)
                    Else
                        cvWorks.SelectedNode = Keys(delIndex)
                    End If
                Else
                    ' With no works left, the change handler is still raised with the current
                    ' selection so dependent displays reflect the empty table.
                    cvWorks.OnSelectedNode_Changed(cvWorks.SelectedNode)
                End If
            End If
        Catch ex As Exception
            GeneralsMat.SendMessageBox(Parent, MsgBoxStyle.Exclamation, ex)
        End Try
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Context-menu selection commands for works go to the same shared handlers as the toolbar
    ''' buttons.
    ''' </summary>
    Private Sub mnuWorkSelectAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuWorkSelectAll.Click
        Call mnuSelectAll_Click(sender, e)
    End Sub

    Private Sub mnuWorkSelectByParameters_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuWorkSelectByParameters.Click
        Call mnuSelectByParameters_Click(sender, e)
    End Sub

    Private Sub mnuWorkUnselectAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuWorkUnselectAll.Click
        Call mnuUnSelectAll_Click(sender, e)
    End Sub

    Private Sub mnuWorkUnselectByParameters_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuWorkUnselectByParameters.Click
        Call mnuUnSelectByParameters_Click(sender, e)
    End Sub

    ''' <summary>
    ''' Edits a single work (FindIfInSelection = False) and reports through the ByRef flag whether
    ''' the dialog was confirmed.
    ''' </summary>
    Private Sub dShowWork(ByVal Code As String, ByRef IsUpdated As Boolean)
        ShowWork(Code, False, IsUpdated)
    End Sub

    ''' <summary>
    ''' Looks up the work by code and exits without any dialog when the code is not found. IsUpdated
    ''' is only ever set to True, never reset, so a caller's initial value survives a cancel.
    ''' </summary>
    Public Sub ShowWork(ByVal Code As String, ByVal FindIfInSelection As Boolean, Optional ByRef IsUpdated As Boolean = False)
        Try
            ' The Using block disposes the retrieved WorkDefinition when editing ends, on every
            ' exit path.
            Using myWork As WorkDefinition = mMaterials.Works(Code)
                If myWork Is Nothing Then Exit Sub
                ' The dialog opens in Modify mode and gets the work's IsFolder flag as its third
                ' argument.
                Using frmF As New frmWork(Parent, Library.frmIProperty.enMode.Modify, myWork.IsFolder)
                    frmF.Text = frmF.Text & " - " & GeneralsMat.Translator.Translate(Library.Translation.Message.F52364_Modify)
                    If FindIfInSelection Then
                        ' With a multi-selection, the title gets the count appended (three
                        ' selected items give "... (3)"), SetValues receives True and ShowOption
                        ' is called. Otherwise only the one work's values are loaded.
                        If cvWorks.Selections.Count > 0 Then
                            frmF.Text = frmF.Text & " (" & cvWorks.Selections.Count & ")"
                            frmF.SetValues(myWork, True)
                            frmF.ShowOption()
                        Else
                            frmF.SetValues(myWork, False)
                        End If
                    Else 'modifier une seule méthode
                        frmF.SetValues(myWork, False)
                    End If
                    ' Only an OK result marks the work as updated, refreshes the tree and raises
                    ' the selection change so dependent views reload the edited values.
                    If frmF.ShowDialog = Windows.Forms.DialogResult.OK Then
                        IsUpdated = True
                        cvWorks.Refresh()
                        cvWorks.OnSelectedNode_Changed(cvWorks.SelectedNode)
                    End If
                    frmF.Close()
                End Using
            End Using
        Catch ex As Exception
            GeneralsMat.SendMessageBox(Parent, MsgBoxStyle.Exclamation, ex)
        End Try
    End Sub
#End Region

#Region "-----ARTICLES-----"
    Private Sub mnuArticleModify_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuArticleModify.Click
        Me.Cursor = Cursors.WaitCursor
        ' Same pattern as the Works modify handler, but with a literal False in the third
        ' position, where dShowArticle passes its ByRef flag.
        ShowArticle(cvArticles.SelectedNode, True, False)
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub mnuArticleModifyGravity_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuArticleModifyGravity.Click
        Me.Cursor = Cursors.WaitCursor
        ShowArticle(cvArticles.SelectedNode, False, False)
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub mnuArticleAddBottom_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuArticleAddBottom.Click
        Me.Cursor = Cursors.WaitCursor
        ArticleAdd(False)
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub mnuArticleAddUnder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuArticleAddUnder.Click
        Me.Cursor = Cursors.WaitCursor
        ArticleAdd(True)
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Chooses the parent code the same way as WorkAdd: the selected code when adding under,
    ''' otherwise its parent. An empty collection gives an empty parent.
    ''' </summary>
    Private Sub ArticleAdd(ByVal Under As Boolean)
        Try
            Dim CodeParent As String = ""
            If mMaterials.Articles.Count > 0 Then
                If Under Then
                    CodeParent = cvArticles.SelectedNode
                Else
                    CodeParent = Library.Generals.GetParentCode(cvArticles.SelectedNode, mMaterials.Articles.CodeDelimitation)
                End If
            End If
            ' An empty returned code skips the refresh and reselection.
            CodeParent = mMaterials.Articles.ShowCreateArticle(CodeParent)
            If CodeParent.Length > 0 Then
                cvArticles.Refresh()
                cvArticles.SelectedNode = CodeParent
            End If
        Catch ex As Exception
            ' Errors are reported with mMaterials as owner and the Critical style, as in WorkAdd.
            GeneralsMat.SendMessageBox(mMaterials, MsgBoxStyle.Critical, ex)
        End Try
    End Sub

    Private Sub mnuArticleDuplicate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuArticleDuplicate.Click
        Me.Cursor = Cursors.WaitCursor
        Try
            ' The dialog receives the Articles key list and coding rules, so the new code follows
            ' the article code format.
            Using frmDuplic As New Library.frmDuplicate(Parent.Articles.Keys, cvArticles.SelectedNode, Parent.Articles.CodeDelimitation, Parent.Articles.CodeFormat, Parent.Articles.AutoResizeCodeFormat)
                If frmDuplic.ShowDialog = Windows.Forms.DialogResult.OK Then
                    ' Unlike the Works duplication, DuplicateCode is called here with a single
                    ' flag after the two codes.
                    mMaterials.Articles.DuplicateCode(cvArticles.SelectedNode, frmDuplic.NewCode, True)
                    cvArticles.Refresh()
                End If
                frmDuplic.Close()
            End Using
        Catch ex As Exception
            GeneralsMat.SendMessageBox(Parent, MsgBoxStyle.Exclamation, ex)
        End Try
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub mnuArticleShift_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuArticleShift.Click
        Me.Cursor = Cursors.WaitCursor
        Try
            ' Shifts the selected article's code, then refreshes the tree to show the new order.
            mMaterials.Articles.ShiftCode(cvArticles.SelectedNode)
            cvArticles.Refresh()
        Catch ex As Exception
            GeneralsMat.SendMessageBox(Parent, MsgBoxStyle.Exclamation, ex)
        End Try
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub mnuArticleRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuArticleRemove.Click
        Me.Cursor = Cursors.WaitCursor
        Try
            If MsgBox(GeneralsMat.Translator.Translate(Library.Translation.Message.ConfirmDelete), MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                Dim delIndex As Integer = 0
                Dim delList As List(Of String) = MakeListRemove(cvArticles)
                ' The position is captured before removal, so after deleting, the selection moves
                ' to the item now at that position, or to the last item if the list got shorter.
                delIndex = mMaterials.Articles.IndexOf(cvArticles.SelectedNode)
                mMaterials.Articles.Remove(delList.ToArray)
                cvArticles.Refresh()
                Dim Keys As String() = mMaterials.Articles.Keys
                If Keys IsNot Nothing AndAlso Keys.Length > 0 Then
                    If delIndex > (Keys.Length - 1) Then delIndex = (Keys.Length - 1)
                    ' When the clamped position already holds the selected code, the change
                    ' handler is invoked directly instead of assigning the same code again.
                    If cvArticles.SelectedNode = Keys(delIndex) Then
                        cvArticles.OnSelectedNode_Changed(cvArticles.SelectedNode)
                    Else
                        cvArticles.SelectedNode = Keys(delIndex)
                    End If
                Else
                    ' An empty Articles table still raises the selection change so dependent
                    ' displays update.
                    cvArticles.OnSelectedNode_Changed(cvArticles.SelectedNode)
                End If
            End If
        Catch ex As Exception
            GeneralsMat.SendMessageBox(Parent, MsgBoxStyle.Exclamation, ex)
        End Try
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Article context-menu selection commands share the toolbar's selection handlers.
    ''' </summary>
    Private Sub mnuArticleSelectAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuArticleSelectAll.Click
        Call mnuSelectAll_Click(sender, e)
    End Sub

    Private Sub mnuArticleSelectByParameters_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuArticleSelectByParameters.Click
        Call mnuSelectByParameters_Click(sender, e)
    End Sub

    Private Sub mnuArticleUnselectall_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuArticleUnselectall.Click
        Call mnuUnSelectAll_Click(sender, e)
    End Sub

    Private Sub mnuArticleUnselectByParameters_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuArticleUnselectByParameters.Click
        Call mnuUnSelectByParameters_Click(sender, e)
    End Sub

    ''' <summary>
    ''' Forwards the code and the caller's ByRef flag to ShowArticle, with False as the second
    ''' argument so the tree's multi-selection is not used.
    ''' </summary>
    Private Sub dShowArticle(ByVal Code As String, ByRef IsUpdated As Boolean)
        ShowArticle(Code, False, IsUpdated)
    End Sub
#End Region

#End Region

End Class
