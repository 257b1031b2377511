' Puts the form's article, contractor, technical-specification and dimension trees behind
' dialog-based actions: view or edit a record, add one at a computed code, duplicate it, shift it,
' remove a selection, and forward select and unselect commands. Each menu handler reads the code
' selected in the matching tree, works on the matching collection in mMaterials, opens a modal
' form, and on OK moves or refreshes the tree selection. The handlers show a wait cursor around
' the work, and every method catches its own exceptions and reports them through SendMessageBox,
' so the cursor reset after each call still runs. New codes come from Generals.GetNextCode, which
' is called repeatedly until it produces a code the collection does not yet hold.
Imports ObvaNex.Library
Imports ObvaNex.Library.Translation

Partial Friend Class frmInterface
    Inherits ObvaNex.Library.frmIFORM

#Region "Decleration"

#End Region 'Decleration

    ''' <summary>
    ''' Opens the article with the given code in a modal property form and sets IsUpdated to True
    ''' only when that form closes with OK; IsUpdated is ByRef, so the caller sees the flag, and a
    ''' missing code leaves it unchanged.
    ''' </summary>
    Public Sub ShowArticle(ByVal Code As String, _
                        ByVal FindIfInSelection As Boolean, _
                        Optional ByRef IsUpdated As Boolean = False)

        Try

            ' An unknown code yields Nothing here, and the method then exits quietly without
            ' opening any form.
            Using SelectedArticle As ArticleDefinition = mMaterials.Articles(Code)

                If SelectedArticle Is Nothing Then Exit Sub

                ' The form opens in ReadOnly mode, and the folder flag of the article decides
                ' which layout it uses.
                Using frmArticle As New frmArticle(Parent, _
                              ObvaNex.Library.frmIProperty.enMode.ReadOnly, _
                              SelectedArticle.IsFolder)

                    frmArticle.Text &= " - " & Translator.Translate(Message.H_WITHREADONLY)

                    ' When FindIfInSelection is True and the article tree has checked selections,
                    ' the caption gains the selection count, SetValues gets True and ShowOption is
                    ' called. In every other case the form shows only this one article.
                    If FindIfInSelection Then

                        If Me.cvArticles.Selections.Count > 0 Then

                            frmArticle.Text &= " (" & Me.cvArticles.Selections.Count & ")"
                            frmArticle.SetValues(SelectedArticle, True)
                            frmArticle.ShowOption()
                        Else

                            frmArticle.SetValues(SelectedArticle, False)
                        End If

                    Else

                        frmArticle.SetValues(SelectedArticle, False)
                    End If

                    ' After OK the tree is refreshed first and the selection-changed handler then
                    ' runs again on the same node, so the views that depend on the selection
                    ' reload data that the dialog may have changed.
                    If frmArticle.ShowDialog = Windows.Forms.DialogResult.OK Then

                        IsUpdated = True

                        Me.cvArticles.Refresh()

                        Me.cvArticles.onSelectedNode_Changed(Me.cvArticles.SelectedNode)
                    End If

                    frmArticle.Close()

                End Using 'frmArticle

            End Using 'SelectedArticle

        Catch ex As Exception

            ' Errors are reported to the user instead of being passed on to the caller, so
            ' IsUpdated stays False when an exception happens before the dialog closes with OK.
            SendMessageBox(Parent, MsgBoxStyle.Exclamation, ex)

        End Try

    End Sub

#Region "Contractor REGION"

    ''' <summary>
    ''' The plain Modify command passes True, so ShowContractor takes the current selection into
    ''' account. The Gravity variant below passes False and shows only the selected contractor.
    ''' </summary>
    Private Sub mnuContractModify_Click(ByVal sender As Object, _
                                        ByVal e As System.EventArgs) _
                                        Handles mnuContractorModify.Click

        ' The wait cursor needs no Try here because ShowContractor catches its own exceptions, so
        ' the reset to the default cursor always runs.
        Me.Cursor = Cursors.WaitCursor

        ShowContractor(Me.cvContractors.SelectedNode, True)

        Me.Cursor = Cursors.Default

    End Sub

    Private Sub mnuContractModifyGravity_Click(ByVal sender As Object, _
                                               ByVal e As System.EventArgs) _
                                               Handles mnuContractorModifyGravity.Click

        Me.Cursor = Cursors.WaitCursor

        ShowContractor(Me.cvContractors.SelectedNode, False)

        Me.Cursor = Cursors.Default

    End Sub

    ''' <summary>
    ''' AddBottom passes Under = False, so the new contractor is created next to the selected one
    ''' under the same parent. AddUnder passes True, so it becomes a child of the selected
    ''' contractor.
    ''' </summary>
    Private Sub mnuContractAddBottom_Click(ByVal sender As Object, _
                                           ByVal e As System.EventArgs) _
                                           Handles mnuContractorAddBottom.Click

        Me.Cursor = Cursors.WaitCursor

        ContractorAdd(False)

        Me.Cursor = Cursors.Default

    End Sub

    Private Sub mnuContractAddUnder_Click(ByVal sender As Object, _
                                          ByVal e As System.EventArgs) _
                                          Handles mnuContractorAddUnder.Click

        Me.Cursor = Cursors.WaitCursor

        ContractorAdd(True)

        Me.Cursor = Cursors.Default

    End Sub

    ''' <summary>
    ''' Works out the parent code for a new contractor and hands it to ShowCreateContractor. A
    ''' non-empty code returned from that call is then selected in the tree.
    ''' </summary>
    Private Sub ContractorAdd(ByVal Under As Boolean)

        Try

            Dim SelectedKey As String = ""

            ' With an empty collection the key stays "", so ShowCreateContractor is asked to
            ' create at the top level whatever the tree currently shows as selected.
            If Me.mMaterials.Contractors.Count > 0 Then

                If Under Then

                    SelectedKey = Me.cvContractors.SelectedNode

                Else

                    ' For a sibling, the parent is taken by trimming the last segment from the
                    ' selected code, using the collection's own delimiter.
                    SelectedKey = Generals.GetParentCode(Me.cvContractors.SelectedNode, _
                                                             Me.mMaterials.Contractors.CodeDelimitation)

                End If

            End If

            ' The returned key replaces the parent key. An empty result is treated as a cancel,
            ' and the tree selection is then left as it was.
            SelectedKey = Me.mMaterials.Contractors.ShowCreateContractor(SelectedKey)

            If SelectedKey.Length > 0 Then Me.cvContractors.SelectedNode = SelectedKey

        Catch ex As Exception

            ' Unlike the other handlers, this one uses Critical style and passes mMaterials as the
            ' owner of the message box.
            SendMessageBox(Me.mMaterials, MsgBoxStyle.Critical, ex)

        End Try

    End Sub

    ''' <summary>
    ''' Lets the user choose a new code for a copy of the selected contractor. The duplicate dialog
    ''' gets all existing keys together with the code delimiter, code format and auto-resize
    ''' setting, so it can propose and check the code within the same scheme that the collection
    ''' uses.
    ''' </summary>
    Private Sub mnuContractDuplicate_Click(ByVal sender As Object, _
                                           ByVal e As System.EventArgs) _
                                           Handles mnuContractorDuplicate.Click

        Me.Cursor = Cursors.WaitCursor

        Try

            Using _frmDuplicate = New ObvaNex.Library.frmDuplicate( _
                            Parent.Contractors.Keys, _
                            Me.cvContractors.SelectedNode, _
                            Parent.Contractors.CodeDelimitation, _
                            Parent.Contractors.CodeFormat, _
                            Parent.Contractors.AutoResizeCodeFormat)

                If _frmDuplicate.ShowDialog = Windows.Forms.DialogResult.OK Then

                    ' The contractor copy passes two extra True flags to DuplicateCode, which the
                    ' technical-specification copy below does not pass. The tree is refreshed so
                    ' that the new code appears.
                    Me.mMaterials.Contractors.DuplicateCode( _
                            Me.cvContractors.SelectedNode, _
                            _frmDuplicate.NewCode, True, True)

                    Me.cvContractors.Refresh()

                End If

                _frmDuplicate.Close()

            End Using

        Catch ex As Exception

            SendMessageBox(Parent, MsgBoxStyle.Exclamation, ex)

        End Try

        Me.Cursor = Cursors.Default

    End Sub

    ''' <summary>
    ''' ShiftCode works on the collection alone, so the tree must be refreshed afterwards to show
    ''' the codes that moved.
    ''' </summary>
    Private Sub mnuContractorShift_Click(ByVal sender As Object, _
                                         ByVal e As System.EventArgs) _
                                         Handles mnuContractorShift.Click

        Me.Cursor = Cursors.WaitCursor

        Try

            Me.mMaterials.Contractors.ShiftCode(Me.cvContractors.SelectedNode)

            Me.cvContractors.Refresh()

        Catch ex As Exception

            SendMessageBox(Parent, MsgBoxStyle.Exclamation, ex)

        End Try

        Me.Cursor = Cursors.Default

    End Sub

    ''' <summary>
    ''' After the user confirms, removes every contractor gathered by MakeListRemove and then
    ''' chooses a neighbouring key to select.
    ''' </summary>
    Private Sub mnuContractRemove_Click(ByVal sender As Object, _
                                        ByVal e As System.EventArgs) _
                                        Handles mnuContractorRemove.Click
        Me.Cursor = Cursors.WaitCursor

        Try

            If MsgBox(Translator.Translate(Message.H_VALIDDELETE), _
                         MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then

                Dim _SelectedIndex As Integer = 0

                ' The list of codes and the index of the current node are both captured before
                ' Remove runs, because the index can only be looked up while the node still
                ' exists.
                Dim _List As List(Of String) = Me.MakeListRemove(Me.cvContractors)

                _SelectedIndex = Me.mMaterials.Contractors.IndexOf(Me.cvContractors.SelectedNode)

                Me.mMaterials.Contractors.Remove(_List.ToArray)

                Dim _arr As String() = Me.mMaterials.Contractors.Keys

                ' The saved position is clamped to the new key count. For example, with five keys,
                ' the last one selected (index 4) and only it removed, four keys remain and the
                ' index drops to 3, which selects the new last key.
                If Not _arr Is Nothing AndAlso _arr.Length > 0 Then

                    If _SelectedIndex > _arr.Length - 1 Then _SelectedIndex = _arr.Length - 1

                    ' When the key at that position is still the selected node, assigning it would
                    ' not change the selection, so the change handler is called directly to reload
                    ' the dependent views. A different key is assigned instead, which moves the
                    ' selection.
                    If Me.cvContractors.SelectedNode = _arr(_SelectedIndex) Then

                        Me.cvContractors.onSelectedNode_Changed(Me.cvContractors.SelectedNode)

                    Else

                        Me.cvContractors.SelectedNode = _arr(_SelectedIndex)

                    End If

                Else

                    ' When no contractors are left, the handler still runs on the old selection so
                    ' that the dependent views are refreshed after the removal.
                    Me.cvContractors.onSelectedNode_Changed(Me.cvContractors.SelectedNode)

                End If

            End If

        Catch ex As Exception

            SendMessageBox(Parent, MsgBoxStyle.Exclamation, ex)

        End Try

        Me.Cursor = Cursors.Default

    End Sub

    ''' <summary>
    ''' These four handlers forward the contractor menu's select and unselect commands, with the
    ''' same sender and arguments, to the form's shared selection handlers.
    ''' </summary>
    Private Sub mnuContractSelectAll_Click(ByVal sender As Object, _
                                           ByVal e As System.EventArgs) _
                                           Handles mnuContractorSelectAll.Click

        mnuSelectAll_Click(sender, e)

    End Sub

    Private Sub mnuContractSelectByParameters_Click(ByVal sender As Object, _
                                                    ByVal e As System.EventArgs) _
                                                    Handles mnuContractorSelectByParameters.Click

        mnuSelectByParameters_Click(sender, e)

    End Sub

    Private Sub mnuContractUnselectall_Click(ByVal sender As Object, _
                                             ByVal e As System.EventArgs) _
                                             Handles mnuContractorUnselectall.Click

        mnuUnSelectAll_Click(sender, e)

    End Sub

    Private Sub mnuContractUnselectByParameters_Click(ByVal sender As Object, _
                                                      ByVal e As System.EventArgs) _
                                                      Handles mnuContractorUnselectByParameters.Click

        mnuUnSelectByParameters_Click(sender, e)

    End Sub

    ''' <summary>
    ''' Works like ShowArticle for contractors, with two differences: nothing reports an update back
    ''' to the caller, and after OK only the selection-changed handler runs again, without
    ''' refreshing the tree first.
    ''' </summary>
    Public Sub ShowContractor(ByVal Code As String, ByVal FindIfInSelection As Boolean)

        Try

            Using _Node As ContractorDefinition = Me.mMaterials.Contractors(Code)

                If _Node Is Nothing Then Exit Sub

                Using _frmContractor As New frmContractor(Parent, _
                         ObvaNex.Library.frmIProperty.enMode.ReadOnly, _
                         _Node.IsFolder)

                    _frmContractor.Text &= " - " & Translator.Translate(Message.H_WITHREADONLY)

                    ' The selection-aware path is taken only when FindIfInSelection is True and at
                    ' least one contractor is checked. Otherwise the form shows only the single
                    ' record.
                    If FindIfInSelection Then

                        If Me.cvContractors.Selections.Count > 0 Then

                            _frmContractor.Text &= " (" & Me.cvContractors.Selections.Count & ")"
                            _frmContractor.SetValues(_Node, True)
                            _frmContractor.ShowOption()
                        Else

                            _frmContractor.SetValues(_Node, False)
                        End If

                    Else

                        _frmContractor.SetValues(_Node, False)
                    End If

                    If _frmContractor.ShowDialog = Windows.Forms.DialogResult.OK Then

                        Me.cvContractors.onSelectedNode_Changed(Me.cvContractors.SelectedNode)
                    End If

                    _frmContractor.Close()

                End Using

            End Using

        Catch ex As Exception

            SendMessageBox(Parent, MsgBoxStyle.Exclamation, ex)

        End Try

    End Sub

#End Region 'Contractor REGION

#Region "TechnicalSpecification REGION"

    ''' <summary>
    ''' Modify passes True and ModifyGravity passes False as FindIfInSelection, in the same way as
    ''' for the contractor commands.
    ''' </summary>
    Private Sub mnuTechnicalSpecificationModify_Click(ByVal sender As Object, _
                                                      ByVal e As System.EventArgs) _
                                                      Handles mnuTechnicalSpecificationModify.Click

        Me.Cursor = Cursors.WaitCursor

        Me.ShowTechnicalSpecification(Me.cvTechnicalSpecification.SelectedNode, True)

        Me.Cursor = Cursors.Default

    End Sub

    Private Sub mnuTechnicalSpecificationModifyGravity_Click(ByVal sender As Object, _
                                                             ByVal e As System.EventArgs) _
                                                             Handles mnuTechnicalSpecificationModifyGravity.Click

        Me.Cursor = Cursors.WaitCursor

        Me.ShowTechnicalSpecification(Me.cvTechnicalSpecification.SelectedNode, False)

        Me.Cursor = Cursors.Default

    End Sub

    ''' <summary>
    ''' AddBottom creates a sibling of the selected technical specification, and AddUnder creates a
    ''' child of it.
    ''' </summary>
    Private Sub mnuTechnicalSpecificationAddBottom_Click(ByVal sender As Object, _
                                                         ByVal e As System.EventArgs) _
                                                         Handles mnuTechnicalSpecificationAddBottom.Click

        Me.Cursor = Cursors.WaitCursor

        TechnicalSpecificationAdd(False)

        Me.Cursor = Cursors.Default

    End Sub

    Private Sub mnuTechnicalSpecificationAddUnder_Click(ByVal sender As Object, _
                                                        ByVal e As System.EventArgs) _
                                                        Handles mnuTechnicalSpecificationAddUnder.Click

        Me.Cursor = Cursors.WaitCursor

        TechnicalSpecificationAdd(True)

        Me.Cursor = Cursors.Default

    End Sub

    ''' <summary>
    ''' Unlike contractors, the code of a new technical specification is computed right here, and
    ''' the property form is then opened in AddNew mode for a definition built with that code.
    ''' </summary>
    Private Sub TechnicalSpecificationAdd(ByVal Under As Boolean)

        Try

            Dim _Node As String = ""

            ' An empty collection seeds the sequence from "0", so the first code is whatever
            ' GetNextCode returns after "0" in the collection's format.
            If Me.mMaterials.TechnicalSpecifications.Count = 0 Then

                _Node = _
                    Generals.GetNextCode("0", _
                        Me.mMaterials.TechnicalSpecifications.CodeDelimitation, _
                        Me.mMaterials.TechnicalSpecifications.CodeFormat, _
                        Me.mMaterials.TechnicalSpecifications.AutoResizeCodeFormat, True)

            Else

                If Under Then

                    ' A child code is found by appending the delimiter and "0" to the selected
                    ' code and asking for the next code, which gives the first child position
                    ' below the selected node.
                    _Node = _
                        Generals.GetNextCode(Me.cvTechnicalSpecification.SelectedNode & Me.mMaterials.TechnicalSpecifications.CodeDelimitation & "0", _
                            Me.mMaterials.TechnicalSpecifications.CodeDelimitation, _
                            Me.mMaterials.TechnicalSpecifications.CodeFormat, _
                            Me.mMaterials.TechnicalSpecifications.AutoResizeCodeFormat, True)

                Else

                    ' A sibling is the code that follows the selected one at the same level.
                    _Node = _
                        Generals.GetNextCode(Me.cvTechnicalSpecification.SelectedNode, _
                            Me.mMaterials.TechnicalSpecifications.CodeDelimitation, _
                            Me.mMaterials.TechnicalSpecifications.CodeFormat, _
                            Me.mMaterials.TechnicalSpecifications.AutoResizeCodeFormat, True)

                End If

            End If

            ' The computed code may already exist, for example when the next sibling slot is
            ' taken. The loop keeps stepping through GetNextCode until IndexOf returns -1, so the
            ' code handed to the form is free when it is computed.
            Do While Me.mMaterials.TechnicalSpecifications.IndexOf(_Node) >= 0

                _Node = Generals.GetNextCode(_Node, _
                                Me.mMaterials.TechnicalSpecifications.CodeDelimitation, _
                                Me.mMaterials.TechnicalSpecifications.CodeFormat, _
                                Me.mMaterials.TechnicalSpecifications.AutoResizeCodeFormat, True)
            Loop

            ' The definition is built with the chosen code and Nothing as its third argument, and
            ' it is passed to the form as a new, non-folder entry.
            Using _Node2 As New TechnicalSpecificationDefinition( _
                                        Me.mMaterials, _
                                        _Node, _
                                        Nothing)

                If _Node2 Is Nothing Then

                    Throw New ExceptionTranslated(Message.H_INTERNALERROR)
                End If

                Using _frmTechnicalSpecification As New frmTechnicalSpecification(Parent, _
                            ObvaNex.Library.frmIProperty.enMode.AddNew, False)

                    _frmTechnicalSpecification.SetValues(_Node2, False)

                    ' Only an OK result moves the tree selection to the new code. Cancelling
                    ' leaves the selection unchanged.
                    If _frmTechnicalSpecification.ShowDialog = Windows.Forms.DialogResult.OK Then

                        Me.cvTechnicalSpecification.SelectedNode = _Node2.Code
                    End If

                    _frmTechnicalSpecification.Close()

                End Using

            End Using

        Catch ex As Exception

            SendMessageBox(Parent, MsgBoxStyle.Exclamation, ex)

        End Try

    End Sub

    ''' <summary>
    ''' Lets the user choose a new code for a copy of the selected technical specification. As with
    ''' contractors, the dialog receives the existing keys and code rules; here DuplicateCode is
    ''' called without the two extra flags.
    ''' </summary>
    Private Sub mnuTechnicalSpecificationDuplicate_Click(ByVal sender As Object, _
                                                         ByVal e As System.EventArgs) _
                                                         Handles mnuTechnicalSpecificationDuplicate.Click

        Me.Cursor = Cursors.WaitCursor

        Try

            Using _frmDuplicate As New ObvaNex.Library.frmDuplicate( _
                        Parent.TechnicalSpecifications.Keys, _
                        Me.cvTechnicalSpecification.SelectedNode, _
                        Parent.TechnicalSpecifications.CodeDelimitation, _
                        Parent.TechnicalSpecifications.CodeFormat, _
                        Parent.TechnicalSpecifications.AutoResizeCodeFormat)

                If _frmDuplicate.ShowDialog = Windows.Forms.DialogResult.OK Then

                    Me.mMaterials.TechnicalSpecifications.DuplicateCode( _
                        Me.cvTechnicalSpecification.SelectedNode, _
                        _frmDuplicate.NewCode)

                    Me.cvTechnicalSpecification.Refresh()

                End If

                _frmDuplicate.Close()

            End Using

        Catch ex As Exception

            SendMessageBox(Parent, MsgBoxStyle.Exclamation, ex)

        End Try

        Me.Cursor = Cursors.Default

    End Sub

    ''' <summary>
    ''' The codes are shifted in the collection, and the tree is then refreshed to show the codes
    ''' that moved.
    ''' </summary>
    Private Sub mnuTechnicalSpecificationshift_Click(ByVal sender As Object, _
                                                     ByVal e As System.EventArgs) _
                                                     Handles mnuTechnicalSpecificationshift.Click

        Me.Cursor = Cursors.WaitCursor

        Try

            Me.mMaterials.TechnicalSpecifications.ShiftCode(Me.cvTechnicalSpecification.SelectedNode)

            Me.cvTechnicalSpecification.Refresh()

        Catch ex As Exception

            SendMessageBox(Parent, MsgBoxStyle.Exclamation, ex)

        End Try

        Me.Cursor = Cursors.Default

    End Sub

    ''' <summary>
    ''' Follows the same confirm, capture index, remove, clamp and reselect sequence as the
    ''' contractor removal, applied to the technical-specification tree and collection.
    ''' </summary>
    Private Sub mnuTechnicalSpecificationRemove_Click(ByVal sender As Object, _
                                                      ByVal e As System.EventArgs) _
                                                      Handles mnuTechnicalSpecificationRemove.Click

        Me.Cursor = Cursors.WaitCursor

        Try

            If MsgBox(Translator.Translate(Message.H_VALIDDELETE), _
                         MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then

                Dim _SelectedIndex As Integer = 0

                Dim _List As List(Of String) = Me.MakeListRemove(Me.cvTechnicalSpecification)

                _SelectedIndex = Me.mMaterials.TechnicalSpecifications.IndexOf(Me.cvTechnicalSpecification.SelectedNode)

                Me.mMaterials.TechnicalSpecifications.Remove(_List.ToArray)

                Dim _arr As String() = Me.mMaterials.TechnicalSpecifications.Keys

                If Not _arr Is Nothing AndAlso _arr.Length > 0 Then

                    ' Clamping keeps the index within the shorter key array, so removing the last
                    ' entries selects the entry that is now last.
                    If _SelectedIndex > _arr.Length - 1 Then _SelectedIndex = _arr.Length - 1

                    If Me.cvTechnicalSpecification.SelectedNode = _arr(_SelectedIndex) Then

                        Me.cvTechnicalSpecification.onSelectedNode_Changed(Me.cvTechnicalSpecification.SelectedNode)

                    Else

                        Me.cvTechnicalSpecification.SelectedNode = _arr(_SelectedIndex)

                    End If

                Else

                    Me.cvTechnicalSpecification.onSelectedNode_Changed(Me.cvTechnicalSpecification.SelectedNode)

                End If

            End If

        Catch ex As Exception

            SendMessageBox(Parent, MsgBoxStyle.Exclamation, ex)

        End Try

        Me.Cursor = Cursors.Default

    End Sub

    ''' <summary>
    ''' These four handlers forward the technical-specification menu's select and unselect commands
    ''' to the shared selection handlers.
    ''' </summary>
    Private Sub mnuTechnicalSpecificationselectAll_Click(ByVal sender As Object, _
                                                         ByVal e As System.EventArgs) _
                                                         Handles mnuTechnicalSpecificationselectAll.Click

        mnuSelectAll_Click(sender, e)

    End Sub

    Private Sub mnuTechnicalSpecificationselectByParameters_Click(ByVal sender As Object, _
                                                                  ByVal e As System.EventArgs) _
                                                                  Handles mnuTechnicalSpecificationselectByParameters.Click

        mnuSelectByParameters_Click(sender, e)

    End Sub

    Private Sub mnuTechnicalSpecificationUnselectall_Click(ByVal sender As Object, _
                                                           ByVal e As System.EventArgs) _
                                                           Handles mnuTechnicalSpecificationUnselectall.Click

        mnuUnSelectAll_Click(sender, e)

    End Sub

    Private Sub mnuTechnicalSpecificationUnselectByParameters_Click(ByVal sender As Object, _
                                                                    ByVal e As System.EventArgs) _
                                                                    Handles mnuTechnicalSpecificationUnselectByParameters.Click

        mnuUnSelectByParameters_Click(sender, e)

    End Sub

    ''' <summary>
    ''' Works like ShowContractor for technical specifications: a ReadOnly form with a caption
    ''' suffix, a selection-aware variant, and a selection-changed handler that runs again after OK.
    ''' </summary>
    Public Sub ShowTechnicalSpecification(ByVal Code As String, ByVal FindIfInSelection As Boolean)

        Try

            Using _Node As TechnicalSpecificationDefinition = Me.mMaterials.TechnicalSpecifications(Code)

                If _Node Is Nothing Then Exit Sub

                Using _frmTechnicalSpecification As New frmTechnicalSpecification(Parent, _
                         ObvaNex.Library.frmIProperty.enMode.ReadOnly, _
                         _Node.IsFolder)

                    _frmTechnicalSpecification.Text &= " - " & Translator.Translate(Message.H_WITHREADONLY)

                    If FindIfInSelection Then

                        If Me.cvTechnicalSpecification.Selections.Count > 0 Then

                            _frmTechnicalSpecification.Text &= " (" & Me.cvTechnicalSpecification.Selections.Count & ")"
                            _frmTechnicalSpecification.SetValues(_Node, True)
                            _frmTechnicalSpecification.ShowOption()
                        Else

                            _frmTechnicalSpecification.SetValues(_Node, False)
                        End If

                    Else

                        _frmTechnicalSpecification.SetValues(_Node, False)
                    End If

                    ' No tree refresh happens here, so only the views that depend on the selection
                    ' reload after OK.
                    If _frmTechnicalSpecification.ShowDialog = Windows.Forms.DialogResult.OK Then

                        Me.cvTechnicalSpecification.onSelectedNode_Changed(Me.cvTechnicalSpecification.SelectedNode)
                    End If

                    _frmTechnicalSpecification.Close()

                End Using

            End Using

        Catch ex As Exception

            SendMessageBox(Parent, MsgBoxStyle.Exclamation, ex)

        End Try

    End Sub

#End Region 'TechnicalSpecification REGION

#Region "Dimension REGION"

    ''' <summary>
    ''' Modify passes True and ModifyGravity passes False as FindIfInSelection for the dimension
    ''' form.
    ''' </summary>
    Private Sub mnuDimensionModify_Click(ByVal sender As Object, _
                                         ByVal e As System.EventArgs) _
                                         Handles mnuDimensionModify.Click

        Me.Cursor = Cursors.WaitCursor

        Me.ShowDimension(Me.cvDimensions.SelectedNode, True)

        Me.Cursor = Cursors.Default

    End Sub

    Private Sub mnuDimensionModifyGravity_Click(ByVal sender As Object, _
                                                ByVal e As System.EventArgs) _
                                                Handles mnuDimensionModifyGravity.Click

        Me.Cursor = Cursors.WaitCursor

        Me.ShowDimension(Me.cvDimensions.SelectedNode, False)

        Me.Cursor = Cursors.Default

    End Sub

    ''' <summary>
    ''' Creates a new top-level dimension. Its code is the first free code after the top segment of
    ''' the current selection, and its unit code is the first one GetCodeOfUnit does not know.
    ''' </summary>
    Private Sub mnuDimensionAddDim_Click(ByVal sender As Object, _
                                         ByVal e As System.EventArgs) _
                                         Handles mnuDimensionAddDim.Click

        Me.Cursor = Cursors.WaitCursor

        Try

            'Ściągamy wszystkie wymiary i wg kolejności tam sprawdzamy
            Dim _Key As String = _
                Split(Me.cvDimensions.SelectedNode, Me.mMaterials.Dimensions.CodeDelimitation)(0)

            ' The top segment comes from an existing node, so when a dimension is selected this
            ' loop advances at least once. It stops at the first top-level code that IndexOf does
            ' not find.
            Do While Me.mMaterials.Dimensions.IndexOf(_Key) >= 0

                _Key = Generals.GetNextCode(_Key, _
                                Me.mMaterials.Dimensions.CodeDelimitation, _
                                Me.mMaterials.Dimensions.CodeFormat, _
                                Me.mMaterials.Dimensions.AutoResizeCodeFormat, _
                                       True)
            Loop

            'go through the units
            Dim _unitkey As String = "§AAA"
            ' Len treats both an empty string and Nothing as length 0, so the loop stops at the
            ' first candidate for which GetCodeOfUnit returns nothing.
            Do While Len(Me.mMaterials.Dimensions.GetCodeOfUnit(_unitkey)) > 0

                _unitkey = Generals.GetNextCode(_unitkey, "####", ".", False, True)
            Loop

            ' The new dimension takes the free code, an empty second argument and the free unit
            ' code, and it is opened in an AddNew form.
            Using _Node As New DimensionDefinition( _
                                        Me.mMaterials, _
                                        _Key, _
                                        "", _
                                        _unitkey)

                If _Node Is Nothing Then

                    Throw New ExceptionTranslated(Message.H_INTERNALERROR)
                End If

                Using _frmDimension As New frmDimension(Parent, _
                                                        frmIProperty.enMode.AddNew)

                    _frmDimension.SetValues(_Node, False)

                    ' On OK the tree selection moves to the new dimension. Cancelling leaves the
                    ' selection unchanged.
                    If _frmDimension.ShowDialog = Windows.Forms.DialogResult.OK Then

                        Me.cvDimensions.SelectedNode = _Node.Code
                    End If

                    _frmDimension.Close()

                End Using

            End Using

        Catch ex As Exception

            SendMessageBox(Parent, MsgBoxStyle.Exclamation, ex)

        End Try

        Me.Cursor = Cursors.Default

    End Sub

    ''' <summary>
    ''' Adds a unit under the dimension that owns the selected node. The new unit takes the Arround
    ''' value of the selected definition.
    ''' </summary>
    Private Sub mnuDimensionAddUnit_Click(ByVal sender As Object, _
                                          ByVal e As System.EventArgs) _
                                          Handles mnuDimensionAddUnit.Click

        Me.Cursor = Cursors.WaitCursor

        Try

            ' If the selected code resolves to Nothing, reading Arround below throws, and the
            ' exception ends up in the message box of this handler.
            Using _Node As DimensionDefinition = Me.mMaterials.Dimensions(Me.cvDimensions.SelectedNode)

                Dim _Key As String = _
                    Split(Me.cvDimensions.SelectedNode, Me.mMaterials.Dimensions.CodeDelimitation)(0)

                ' Appending the delimiter and "0" to the top segment starts the search at the
                ' first child position of that dimension, whichever child or parent node is
                ' currently selected.
                _Key &= Me.mMaterials.Dimensions.CodeDelimitation & "0"

                ' The loop steps past child codes that already exist and stops at the first free
                ' code below the dimension.
                Do While Me.mMaterials.Dimensions.IndexOf(_Key) >= 0

                    _Key = Generals.GetNextCode(_Key, _
                                    Me.mMaterials.Dimensions.CodeDelimitation, _
                                    Me.mMaterials.Dimensions.CodeFormat, _
                                    Me.mMaterials.Dimensions.AutoResizeCodeFormat, _
                                           True)
                Loop

                ' The unit is built with the free code, two empty strings and the rounding setting
                ' copied from the selected definition.
                Using _Node2 As New UnitDefinition( _
                                            Me.mMaterials, _
                                            _Key, _
                                            "", _
                                            "", _
                                            _Node.Arround)

                    If _Node2 Is Nothing Then

                        Throw New ExceptionTranslated(Message.H_INTERNALERROR)
                    End If

                    Using _frmUnit As New frmUnit(Parent, _
                                ObvaNex.Library.frmIProperty.enMode.AddNew)

                        _frmUnit.SetValues(_Node2, False)

                        ' Only an OK result selects the new unit's code in the dimension tree.
                        If _frmUnit.ShowDialog = Windows.Forms.DialogResult.OK Then

                            Me.cvDimensions.SelectedNode = _Node2.Code
                        End If

                        _frmUnit.Close()

                    End Using

                End Using

            End Using

        Catch ex As Exception

            SendMessageBox(Parent, MsgBoxStyle.Exclamation, ex)

        End Try

        Me.Cursor = Cursors.Default

    End Sub

#End Region 'Dimension REGION

End Class
