' Edit-menu handlers for the materials form. They switch how codes and titles are shown, and they
' run cut, copy, paste and select commands. Each handler maps ToolChecked to one of seven
' CollectorView fields. The edit and select handlers first try the focused control cast to
' ControlToPreview. If that cast or call throws, they fall back to an operation on the view's
' tree. Cut and Copy only record CutCopyAction and CutCopyFrom and enable mnuPaste. Paste consumes
' that shared state to compute new codes and calls ChangeCode or DuplicateCode on the matching
' mMaterials collection, so a cut or copy must come before a paste.
Imports ObvaNex.Library.Generals
Imports ObvaNex.Library
Imports ObvaNex.Library.Translation
Partial Friend Class frmInterface
    Inherits ObvaNex.Library.frmIFORM

#Region " Global variable "
#End Region

#Region " Controls "
#End Region

#Region " mnuTools code "
    ''' <summary>
    ''' Switches the active tool's view to long codes with titles hidden. Every path ends at Fin, so
    ''' the wait cursor set first is always restored.
    ''' </summary>
    Private Sub mnuLongCodeOnly_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuLongCodeOnly.Click
        Me.Cursor = Cursors.WaitCursor
        Dim CV As CollectorView = Nothing

        ' ToolChecked picks one of seven views. An unknown value shows a critical message and
        ' jumps to Fin with CV still Nothing.
        Select Case ToolChecked
            Case TableOfMaterial.Name.Works : CV = cvWorks
            Case TableOfMaterial.Name.Articles : CV = cvArticles
            Case TableOfMaterial.Name.BuildingContract : CV = cvBuildingContract
            Case TableOfMaterial.Name.TechnicalSpecifications : CV = cvTechnicalSpecification
            Case TableOfMaterial.Name.Contractors : CV = cvContractors
            Case TableOfMaterial.Name.Dimensions
                ' The Dimensions view is always put in title mode with titles shown, whichever
                ' display menu was picked. The GoTo then skips the shared block below, so that
                ' block never overrides it.
                Me.cvDimensions.ShowCode = ControlToView.eCodeView.Title
                Me.cvDimensions.ShowTitle = True
                Me.cvDimensions.Refresh()
                UpdateShowHide_TreeTable_CodeTitle(Me.cvDimensions)
                GoTo Fin
            Case TableOfMaterial.Name.VAT : CV = cvVATS
            Case Else
                Dim exc As New Exception("Undetermined Tool")
                SendMessageBox(mMaterials, MsgBoxStyle.Critical, exc)
                GoTo Fin
        End Select

        ' CV is never Nothing here, because every branch that leaves it unset jumps to Fin first.
        CV.ShowCode = ControlToView.eCodeView.Long
        CV.ShowTitle = False
        CV.Refresh()
        UpdateShowHide_TreeTable_CodeTitle(CV)
Fin:
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Same flow as mnuLongCodeOnly_Click; only the code mode applied to the non-Dimensions views
    ''' differs (Short).
    ''' </summary>
    Private Sub mnuShortCodeOnly_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuShortCodeOnly.Click
        Me.Cursor = Cursors.WaitCursor
        Dim CV As CollectorView = Nothing

        Select Case ToolChecked
            Case TableOfMaterial.Name.Works : CV = cvWorks
            Case TableOfMaterial.Name.Articles : CV = cvArticles
            Case TableOfMaterial.Name.BuildingContract : CV = cvBuildingContract
            Case TableOfMaterial.Name.TechnicalSpecifications : CV = cvTechnicalSpecification
            Case TableOfMaterial.Name.Contractors : CV = cvContractors
            Case TableOfMaterial.Name.Dimensions
                Me.cvDimensions.ShowCode = ControlToView.eCodeView.Title
                Me.cvDimensions.ShowTitle = True
                Me.cvDimensions.Refresh()
                UpdateShowHide_TreeTable_CodeTitle(Me.cvDimensions)
                GoTo Fin
            Case TableOfMaterial.Name.VAT : CV = cvVATS
            Case Else
                Dim exc As New Exception("Undetermined Tool")
                SendMessageBox(mMaterials, MsgBoxStyle.Critical, exc)
                GoTo Fin
        End Select

        CV.ShowCode = ControlToView.eCodeView.Short
        CV.ShowTitle = False
        CV.Refresh()
        UpdateShowHide_TreeTable_CodeTitle(CV)
Fin:
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Same flow as the two handlers above, with title mode and titles shown. Here the Dimensions
    ''' branch ends in the same state as the shared block.
    ''' </summary>
    Private Sub mnuTitleOnly_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuTitleOnly.Click
        Me.Cursor = Cursors.WaitCursor
        Dim CV As CollectorView = Nothing

        Select Case ToolChecked
            Case TableOfMaterial.Name.Works : CV = cvWorks
            Case TableOfMaterial.Name.Articles : CV = cvArticles
            Case TableOfMaterial.Name.BuildingContract : CV = cvBuildingContract
            Case TableOfMaterial.Name.TechnicalSpecifications : CV = cvTechnicalSpecification
            Case TableOfMaterial.Name.Contractors : CV = cvContractors
            Case TableOfMaterial.Name.Dimensions
                Me.cvDimensions.ShowCode = ControlToView.eCodeView.Title
                Me.cvDimensions.ShowTitle = True
                Me.cvDimensions.Refresh()
                UpdateShowHide_TreeTable_CodeTitle(Me.cvDimensions)
                GoTo Fin
            Case TableOfMaterial.Name.VAT : CV = cvVATS
            Case Else
                Dim exc As New Exception("Undetermined Tool")
                SendMessageBox(mMaterials, MsgBoxStyle.Critical, exc)
                GoTo Fin
        End Select

        CV.ShowCode = ControlToView.eCodeView.Title
        CV.ShowTitle = True
        CV.Refresh()
        UpdateShowHide_TreeTable_CodeTitle(CV)
Fin:
        Me.Cursor = Cursors.Default
    End Sub

#End Region

#Region " mnuEdit code "

    ''' <summary>
    ''' Cut first goes to the focused control. If FocusedControl is not a ControlToPreview, the cast
    ''' throws. If it is Nothing, the cast yields Nothing and the Cut call throws. Either way, the
    ''' Catch performs a tree-level cut instead.
    ''' </summary>
    Private Sub mnuCut_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCut.Click
        Dim CV As CollectorView = Nothing

        Select Case ToolChecked
            Case TableOfMaterial.Name.Works : CV = cvWorks
            Case TableOfMaterial.Name.Articles : CV = cvArticles
            Case TableOfMaterial.Name.BuildingContract : CV = cvBuildingContract
            Case TableOfMaterial.Name.TechnicalSpecifications : CV = cvTechnicalSpecification
            Case TableOfMaterial.Name.Contractors : CV = cvContractors
            Case TableOfMaterial.Name.Dimensions : CV = Me.cvDimensions
            Case TableOfMaterial.Name.VAT : CV = cvVATS
            Case Else
                Dim exc As New Exception("Undetermined Tool")
                SendMessageBox(mMaterials, MsgBoxStyle.Critical, exc)
                ' Exit Sub is enough here, because this handler never changed the cursor.
                Exit Sub
        End Select

        Try
            CType(CV.FocusedControl, ControlToPreview).Cut()
        Catch ex As Exception
            ' A tree-level cut moves nothing yet. It only records the action, the source node and
            ' the selection, which mnuPaste_Click reads later. If nothing is selected, the current
            ' node is added so that paste has at least one key to move.
            CutCopyAction = enCutCopyAction.Cut
            If CV.Selections.Count = 0 Then CV.Selections.Add(CV.SelectedNode)
            ' CutCopyFrom is the source code that paste uses for its level (Niveau) and to refuse
            ' targets inside the source.
            CutCopyFrom = CV.SelectedNode
            mnuPaste.Enabled = True
        End Try
    End Sub

    ''' <summary>
    ''' Same as mnuCut_Click, except the action recorded is Copy, so paste will duplicate entries
    ''' rather than rename them.
    ''' </summary>
    Private Sub mnuCopy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCopy.Click
        Dim CV As CollectorView = Nothing

        Select Case ToolChecked
            Case TableOfMaterial.Name.Works : CV = cvWorks
            Case TableOfMaterial.Name.Articles : CV = cvArticles
            Case TableOfMaterial.Name.BuildingContract : CV = cvBuildingContract
            Case TableOfMaterial.Name.TechnicalSpecifications : CV = cvTechnicalSpecification
            Case TableOfMaterial.Name.Contractors : CV = cvContractors
            Case TableOfMaterial.Name.Dimensions : CV = Me.cvDimensions
            Case TableOfMaterial.Name.VAT : CV = cvVATS
            Case Else
                Dim exc As New Exception("Undetermined Tool")
                SendMessageBox(mMaterials, MsgBoxStyle.Critical, exc)
                Exit Sub
        End Select

        Try
            CType(CV.FocusedControl, ControlToPreview).Copy()
        Catch ex As Exception
            CutCopyAction = enCutCopyAction.Copy
            If CV.Selections.Count = 0 Then CV.Selections.Add(CV.SelectedNode)
            CutCopyFrom = CV.SelectedNode
            mnuPaste.Enabled = True
        End Try
    End Sub

    ''' <summary>
    ''' Paste tries the focused control first. The tree paste in the Catch moves or duplicates the
    ''' recorded selection under CV.SelectedNode, with new codes that avoid existing ones.
    ''' </summary>
    Private Sub mnuPaste_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPaste.Click
        Me.Cursor = Cursors.WaitCursor
        Dim CV As CollectorView = Nothing

        Select Case ToolChecked
            Case TableOfMaterial.Name.Works : CV = cvWorks
            Case TableOfMaterial.Name.Articles : CV = cvArticles
            Case TableOfMaterial.Name.BuildingContract : CV = cvBuildingContract
            Case TableOfMaterial.Name.TechnicalSpecifications : CV = cvTechnicalSpecification
            Case TableOfMaterial.Name.Contractors : CV = cvContractors
            Case TableOfMaterial.Name.Dimensions : CV = Me.cvDimensions
            Case TableOfMaterial.Name.VAT : CV = cvVATS
            Case Else
                Dim exc As New Exception("Undetermined Tool")
                SendMessageBox(mMaterials, MsgBoxStyle.Critical, exc)
                GoTo Fin
        End Select

        Try
            CType(CV.FocusedControl, ControlToPreview).Paste()
        Catch ex As Exception
            ' Reaching here means the focused control could not paste, so the recorded cut or copy
            ' is applied to the tree instead.
            Dim SelectedNode As String
            ' The tree paste needs three things: a pending Cut or Copy, a non-empty source code
            ' and at least one selection. Otherwise the Else branch clears the pending state and
            ' disables Paste. The plain And evaluates every operand.
            If (CutCopyAction = enCutCopyAction.Cut Or CutCopyAction = enCutCopyAction.Copy) _
                And Len(CutCopyFrom) > 0 And CV.Selections.Count > 0 Then

                SelectedNode = CV.SelectedNode

                ' The target is refused when it equals the source code or lies under it, so
                ' an entry is never pasted into itself or its own branch; nothing is changed
                ' in that case.
                If SelectedNode = CutCopyFrom OrElse SelectedNode.StartsWith(CutCopyFrom & CV.Data.CodeDelimitation) Then
                    SendMessageBox(Me.Parent, MsgBoxStyle.OkOnly, Translation.Message.E0832)
                    GoTo Fin
                End If

                ' Keys is a separate ArrayList, so the filtering below never changes
                ' CV.Selections. Index i of Keys stays aligned with index i of NewKeys through to
                ' ChangeCode and DuplicateCode.
                Dim Keys As New ArrayList(CV.Selections.Keys)
                Dim i As Integer

                'Keys management
                'Remove compact folder in the selection (we get files (only file) in the selection)
                For i = Keys.Count - 1 To 0 Step -1
                    ' The loop runs backwards so that RemoveAt does not shift keys not yet
                    ' visited.
                    If CV.Selections.Item(Keys.Item(i)) = SelectionType.SelectedFromParent Then Keys.RemoveAt(i)
                Next

                'sort the key list
                Keys.Sort()

                'remove sub folder (inutile pour fichier munis de nombre le tri élimine les enfans)
                Dim k, Niveau As Integer, AllKeys() As String
                Dim Delimitation As String

                'Get all Keys
                AllKeys = CV.GetKeys()

                'Get The Level Code Max
                Delimitation = CV.Data.CodeDelimitation
                ' Niveau is the level of the source code. It decides which children are dropped
                ' and how many trailing segments of each key are kept in its new code.
                Niveau = GetLevelCode(CutCopyFrom, Delimitation)

                'Remove Node Child
                i = 1
                ' This relies on the sort above placing a parent just before its children. A
                ' key whose level is at least Niveau and that starts with the previous key and
                ' the delimiter is dropped, since its ancestor is already in the list. After a removal i is
                ' stepped back, so the next key is again compared with the retained one.
                While i < Keys.Count
                    If GetLevelCode(CStr(Keys.Item(i)), Delimitation) >= Niveau AndAlso _
                    CStr(Keys.Item(i)).StartsWith(CStr(Keys.Item(i - 1)) & Delimitation) Then
                        ' For example, with delimiter "." and sorted keys "01", "01.02",
                        ' "01.02.03", all at level Niveau or deeper: "01.02" is removed, then
                        ' "01.02.03" is compared with "01" and removed too. Only "01" remains.
                        Keys.RemoveAt(i)
                        i -= 1
                    End If
                    i += 1
                End While

                'remove subfolder in the selection, whose level higher than selectedNode
                For i = Keys.Count - 1 To 0 Step -1
                    ' Keys that IsFolder reports as folders and that lie above the source level
                    ' are removed, backwards for the same index reason as before.
                    If IsFolder(Keys, Keys.Item(i), Delimitation) _
                        AndAlso GetLevelCode(CStr(Keys.Item(i)), Delimitation) < Niveau Then Keys.RemoveAt(i)
                Next

                'Full key construction
                'the brothers must be reassembled in the same parent
                Dim Engendrate(Keys.Count - 1) As String
                Dim Parts() As String
                ' Each kept key is rebuilt under the target. For example, if Niveau is 1,
                ' SelectedNode is "05" and the delimiter is ".", then "01.02" (two parts) becomes
                ' "05.02". "01.02.03" (three parts) keeps parts 1 to 2 and becomes "05.02.03".
                For i = 0 To Keys.Count - 1
                    Parts = Split(CType(Keys.Item(i), String), Delimitation)
                    If (Parts.Length - 1) <= Niveau Then
                        ' A key with no more than Niveau + 1 parts keeps only its last segment,
                        ' placed directly under the target node.
                        Engendrate(i) = SelectedNode + Delimitation + Parts(Parts.Length - 1)
                    Else
                        Engendrate(i) = SelectedNode
                        'reconstruit Keys
                        For k = Niveau To Parts.Length - 1
                            Engendrate(i) += Delimitation + Parts(k)
                        Next
                    End If
                Next

                ' NewKeys is filled one index at a time. Entries after i are still Nothing while
                ' index i is checked, so a new key only has to avoid existing codes and earlier
                ' new keys.
                Dim NewKeys(Engendrate.Length - 1) As String

                'Suppression des occurences conflictuelles pour la realisation du copier-coller
                For i = 0 To NewKeys.Length - 1
                    NewKeys(i) = Engendrate(i)
                    ' OrElse binds looser than And. A candidate is advanced with GetNextCode while
                    ' it already exists in AllKeys, or while it matches another NewKeys entry at a
                    ' different index. The loop ends only when GetNextCode yields a free code.
                    While Array.IndexOf(AllKeys, NewKeys(i)) >= 0 OrElse _
                        Array.IndexOf(NewKeys, NewKeys(i)) >= 0 And Array.IndexOf(NewKeys, NewKeys(i)) <> i
                        NewKeys(i) = GetNextCode(NewKeys(i), CV.Data)
                    End While
                Next

                ' On Cut, each Keys(i) is renamed to NewKeys(i). The selection is cleared, because
                ' it still refers to the old codes.
                If CutCopyAction = enCutCopyAction.Cut Then
                    Select Case ToolChecked
                        Case TableOfMaterial.Name.Works
                            For i = 0 To Keys.Count - 1
                                Me.mMaterials.Works.ChangeCode(CType(Keys.Item(i), String), NewKeys(i))
                            Next
                            cvWorks.Selections.DeSelectAll()
                            cvWorks.Refresh()

                        Case TableOfMaterial.Name.Articles
                            For i = 0 To Keys.Count - 1
                                Me.mMaterials.Articles.ChangeCode(CType(Keys.Item(i), String), NewKeys(i))
                            Next
                            cvArticles.Selections.DeSelectAll()
                            cvArticles.Refresh()
                        Case TableOfMaterial.Name.BuildingContract
                            For i = 0 To Keys.Count - 1
                                Me.mMaterials.BuildingContract.ChangeCode(CType(Keys.Item(i), String), NewKeys(i))
                            Next
                            cvBuildingContract.Selections.DeSelectAll()
                            cvBuildingContract.Refresh()

                        Case TableOfMaterial.Name.TechnicalSpecifications
                            For i = 0 To Keys.Count - 1
                                Me.mMaterials.TechnicalSpecifications.ChangeCode(CType(Keys.Item(i), String), NewKeys(i))
                            Next
                            cvTechnicalSpecification.Selections.DeSelectAll()
                            cvTechnicalSpecification.Refresh()

                        Case TableOfMaterial.Name.Contractors
                            For i = 0 To Keys.Count - 1
                                Me.mMaterials.Contractors.ChangeCode(CType(Keys.Item(i), String), NewKeys(i))
                            Next
                            cvContractors.Selections.DeSelectAll()
                            cvContractors.Refresh()

                        Case TableOfMaterial.Name.Dimensions
                            ' Dimensions and VAT cannot be moved. An error goes to Parent, but the
                            ' pending cut is still cleared below.
                            Parent.SendError("mnuPaste_Click", "This function is not disponible with dimension.")

                        Case TableOfMaterial.Name.VAT
                            Parent.SendError("mnuPaste_Click", "This function is not disponible with VAT.")

                        Case Else
                            Dim exc As New Exception("Undetermined Tool")
                            SendMessageBox(Me.mMaterials, MsgBoxStyle.Critical, exc)
                    End Select
                    ' After a cut, the pending state is reset and Paste is disabled, so the same
                    ' entries cannot be moved twice.
                    mnuPaste.Enabled = False
                    CutCopyAction = enCutCopyAction.None
                    CutCopyFrom = ""
                ElseIf CutCopyAction = enCutCopyAction.Copy Then
                    Select Case ToolChecked
                        Case TableOfMaterial.Name.Works
                            For i = 0 To Keys.Count - 1
                                ' Each collection's DuplicateCode takes a different set of flags.
                                ' Keys(i) is copied to NewKeys(i) in the same index order as the
                                ' cut path.
                                Me.mMaterials.Works.DuplicateCode(CType(Keys.Item(i), String), NewKeys(i), True, True, True, True)
                            Next
                            cvWorks.Refresh()
                        Case TableOfMaterial.Name.Articles
                            For i = 0 To Keys.Count - 1
                                Me.mMaterials.Articles.DuplicateCode(CType(Keys.Item(i), String), NewKeys(i), True)
                            Next
                            cvArticles.Refresh()
                        Case TableOfMaterial.Name.BuildingContract
                            For i = 0 To Keys.Count - 1
                                Me.mMaterials.BuildingContract.DuplicateCode(CType(Keys.Item(i), String), NewKeys(i))
                            Next
                            cvBuildingContract.Refresh()
                        Case TableOfMaterial.Name.TechnicalSpecifications
                            For i = 0 To Keys.Count - 1
                                Me.mMaterials.TechnicalSpecifications.DuplicateCode(CType(Keys.Item(i), String), NewKeys(i))
                            Next
                            cvTechnicalSpecification.Refresh()

                        Case TableOfMaterial.Name.Contractors
                            For i = 0 To Keys.Count - 1
                                Me.mMaterials.Contractors.DuplicateCode(CType(Keys.Item(i), String), NewKeys(i), True, True)
                            Next
                            cvContractors.Refresh()

                        Case TableOfMaterial.Name.Dimensions
                            ' Copy is refused for Dimensions and VAT as well, through the same
                            ' Parent.SendError call.
                            Parent.SendError("mnuPaste_Click", "This function is not disponible with dimension.")

                        Case TableOfMaterial.Name.VAT
                            Parent.SendError("mnuPaste_Click", "This function is not disponible with VAT.")

                        Case Else
                            Dim exc As New Exception("Undetermined Tool")
                            SendMessageBox(Me.mMaterials, MsgBoxStyle.Critical, exc)
                    End Select
                End If
            Else
                ' Reached when there is no usable pending cut or copy, such as an empty source or
                ' no selection. Paste is disabled and the state cleared.
                mnuPaste.Enabled = False
                CutCopyAction = enCutCopyAction.None
                CutCopyFrom = ""
            End If
        End Try
Fin:
        Me.Cursor = Cursors.Default
    End Sub
#End Region

#Region " mnuAction code "
    ''' <summary>
    ''' Select All goes to the focused control first. If that throws, it selects every entry of the
    ''' view's tree.
    ''' </summary>
    Private Sub mnuSelectAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSelectAll.Click
        Me.Cursor = Cursors.WaitCursor
        Dim CV As CollectorView = Nothing

        Select Case ToolChecked
            Case TableOfMaterial.Name.Works : CV = cvWorks
            Case TableOfMaterial.Name.Articles : CV = cvArticles
            Case TableOfMaterial.Name.BuildingContract : CV = cvBuildingContract
            Case TableOfMaterial.Name.TechnicalSpecifications : CV = cvTechnicalSpecification
            Case TableOfMaterial.Name.Contractors : CV = cvContractors
            Case TableOfMaterial.Name.Dimensions : CV = Me.cvDimensions
            Case TableOfMaterial.Name.VAT : CV = cvVATS
            Case Else
                Dim exc As New Exception("Undetermined Tool")
                SendMessageBox(mMaterials, MsgBoxStyle.Critical, exc)
                Exit Sub
        End Select

        Try
            CType(CV.FocusedControl, ControlToPreview).SelectAll()
        Catch ex As Exception
            CV.Selections.SelectAll()
            ' Selections was changed directly, so the view is invalidated for repaint and
            ' OnSelections_Changed is called explicitly.
            CV.Invalidate()
            CV.OnSelections_Changed()
        End Try
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Mirror of mnuSelectAll_Click: DeselectAll on the focused control, or otherwise DeSelectAll
    ''' on the tree with the same repaint and notification.
    ''' </summary>
    Private Sub mnuUnSelectAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuUnSelectAll.Click
        Me.Cursor = Cursors.WaitCursor
        Dim CV As CollectorView = Nothing

        Select Case ToolChecked
            Case TableOfMaterial.Name.Works : CV = cvWorks
            Case TableOfMaterial.Name.Articles : CV = cvArticles
            Case TableOfMaterial.Name.BuildingContract : CV = cvBuildingContract
            Case TableOfMaterial.Name.TechnicalSpecifications : CV = cvTechnicalSpecification
            Case TableOfMaterial.Name.Contractors : CV = cvContractors
            Case TableOfMaterial.Name.Dimensions : CV = Me.cvDimensions
            Case TableOfMaterial.Name.VAT : CV = cvVATS
            Case Else
                Dim exc As New Exception("Undetermined Tool")
                SendMessageBox(mMaterials, MsgBoxStyle.Critical, exc)
                Exit Sub
        End Select

        Try
            CType(CV.FocusedControl, ControlToPreview).DeselectAll()
        Catch ex As Exception
            CV.Selections.DeSelectAll()
            CV.Invalidate()
            CV.OnSelections_Changed()
        End Try
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Both by-parameter items share Selection. True is passed here and False by the unselect item
    ''' below.
    ''' </summary>
    Private Sub mnuSelectByParameters_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSelectByParameters.Click
        Me.Cursor = Cursors.WaitCursor
        Selection(True)
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub mnuUnSelectByParameters_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuUnSelectByParameters.Click
        Me.Cursor = Cursors.WaitCursor
        Selection(False)
        Me.Cursor = Cursors.Default
    End Sub

#End Region
End Class
