' Saves the parameter dialog when it closes with OK and handles its VAT and user-parameter menus
' and field events. On OK, eight update objects share one plugin connection and run as workers in
' a progress dialog, inside a SQL transaction when the plugin supports one. Any failure rolls
' back, reports the error and cancels the close; on success the sale is closed and its working
' file overwrites the template. The VAT and user-parameter handlers add, edit or remove entries in
' mSale's collections, then move or refresh the tree selection through OnSelectedNode_Changed.
' Each delimitation box rewrites its format box's separator, and each auto-resize box sends its
' flag to the plugin when validated. Errors are reported through SendMessageBox.
Imports ObvaNex.Library
Imports ObvaNex.Library.Generals
Imports ObvaNex.SaleEstimates
Partial Friend Class frmParameters

    Inherits frmIOkCancel

#Region "Evènements du formulaire"
    ''' <summary>
    ''' Only an OK result saves anything; any other result lets the form close untouched. Steps run
    ''' in order: begin transaction, build updaters, run them in the progress dialog, dispose them,
    ''' commit, then copy the template.
    ''' </summary>
    Private Sub FrmTemplateEditor_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If DialogResult = Windows.Forms.DialogResult.OK Then
            Using dl As New Progress("Apply option", mSale.Plugin.IsTransactionable, True, True, False)
                ' Connection 0 is shared by every updater and by the BEGIN/COMMIT/ROLLBACK
                ' commands, so the updates run on the connection that holds the transaction.
                Dim Cnx As Object = mPlugin.Connexion(0)
                ' The updaters are declared before the Try as Nothing so the Catch can dispose
                ' only those already built, for example only tsE and tsA if building tsB throws.
                Dim tsE As UpdateEstimatedSpecifications = Nothing
                Dim tsA As UpdateArticles = Nothing
                Dim tsB As UpdateBuildingContracts = Nothing
                Dim tsS As UpdateTechnicalSpecifications = Nothing
                Dim tsC As UpdateContractors = Nothing
                Dim tsQ As UpdateQuantities = Nothing
                Dim tsL As UpdateLocations = Nothing
                Dim tsU As UpdateUserParameters = Nothing
                Try

                    ' Déclaration de la transaction
                    If mSale.Plugin.IsTransactionable Then
                        ' The transaction is opened with plain SQL text and only for
                        ' transactionable plugins; otherwise this method has no transaction to
                        ' commit or roll back.
                        Using Cmd As System.Data.Common.DbCommand = DirectCast(Plugin_DB.GetCommand("BEGIN TRANSACTION", Cnx), System.Data.Common.DbCommand)
                            Cmd.ExecuteNonQuery()
                        End Using
                    End If

                    ' Mise à jour des parametres
                    tsE = New UpdateEstimatedSpecifications(Cnx, txtWorksDelimitation.Tag, txtWorksDelimitation.Text, txtWorksFormat.Tag, txtWorksFormat.Text, chkWorksAutoResize.Checked)
                    ' Each updater gets the Tag and current Text of its delimitation box and of
                    ' its format box, plus its auto-resize flag, all read from the form at closing
                    ' time.
                    tsA = New UpdateArticles(Cnx, txtArticlesDelimitation.Tag, txtArticlesDelimitation.Text, txtArticlesFormat.Tag, txtArticlesFormat.Text, chkArticlesAutoResize.Checked)
                    tsB = New UpdateBuildingContracts(Cnx, txtBuildDelimitation.Tag, txtBuildDelimitation.Text, txtBuildFormat.Tag, txtBuildFormat.Text, chkBuildAutoResize.Checked)
                    tsS = New UpdateTechnicalSpecifications(Cnx, txtTechDelimitation.Tag, txtTechDelimitation.Text, txtTechFormat.Tag, txtTechFormat.Text, chkTechAutoResize.Checked)
                    tsC = New UpdateContractors(Cnx, txtContractorsDelimitation.Tag, txtContractorsDelimitation.Text, txtContractorsFormat.Tag, txtContractorsFormat.Text, chkContractorsAutoResize.Checked)
                    tsQ = New UpdateQuantities(Cnx, txtQuantitiesDelimitation.Tag, txtQuantitiesDelimitation.Text, txtQuantitiesFormat.Tag, txtQuantitiesFormat.Text, chkQuantitiesAutoResize.Checked)
                    tsL = New UpdateLocations(Cnx, txtLocationsDelimitation.Tag, txtLocationsDelimitation.Text, txtLocationsFormat.Tag, txtLocationsFormat.Text, chkLocationsAutoResize.Checked)
                    tsU = New UpdateUserParameters(Cnx, txtUserDelimitation.Tag, txtUserDelimitation.Text, txtUserFormat.Tag, txtUserFormat.Text, chkUserAutoResize.Checked)

                    ' Each worker is registered with a translated caption; the dialog's outcome is
                    ' checked below.
                    dl.Add(tsE.Worker, Translator.Translate(52016))
                    dl.Add(tsA.Worker, Translator.Translate(Translation.Message.Articles))
                    dl.Add(tsB.Worker, Translator.Translate(Translation.Message.BuildingContract))
                    dl.Add(tsS.Worker, Translator.Translate(Translation.Message.TechnicalSpecifications))
                    dl.Add(tsC.Worker, Translator.Translate(Translation.Message.Contractors))
                    dl.Add(tsQ.Worker, Translator.Translate(52014))
                    dl.Add(tsL.Worker, Translator.Translate(52015))
                    dl.Add(tsU.Worker, Translator.Translate(52024))
                    ' Three outcomes count as failure and jump to the Catch: the dialog not
                    ' returning OK, a worker error, or a cancelled response; both cancel cases
                    ' raise message 52314.
                    If dl.ShowDialog() <> Windows.Forms.DialogResult.OK Then
                        Throw New ExceptionTranslated(52314)
                    ElseIf dl.Response IsNot Nothing AndAlso dl.Response.Error IsNot Nothing Then
                        ' The worker's own exception is rethrown, so the Catch shows its message
                        ' rather than a generic one.
                        Throw dl.Response.Error
                    ElseIf dl.Response IsNot Nothing AndAlso dl.Response.Cancelled Then
                        Throw New ExceptionTranslated(52314)
                    Else

                        ' On success the updaters are disposed in the reverse order of their
                        ' creation, and before COMMIT is sent.
                        tsU.Dispose()
                        tsL.Dispose()
                        tsQ.Dispose()
                        tsC.Dispose()
                        tsS.Dispose()
                        tsB.Dispose()
                        tsA.Dispose()
                        tsE.Dispose()

                        ' Déclaration de la transaction
                        If mSale.Plugin.IsTransactionable Then
                            ' The commit runs only after every worker finished without error or
                            ' cancellation and all updaters are disposed.
                            Using Cmd As System.Data.Common.DbCommand = DirectCast(Plugin_DB.GetCommand("COMMIT TRANSACTION", Cnx), System.Data.Common.DbCommand)
                                Cmd.ExecuteNonQuery()
                            End Using
                        End If

                    End If

                Catch ex As Exception
                    ' The same reverse disposal as on success, each guarded for Nothing because
                    ' construction may have stopped partway.
                    If tsU IsNot Nothing Then tsU.Dispose()
                    If tsL IsNot Nothing Then tsL.Dispose()
                    If tsQ IsNot Nothing Then tsQ.Dispose()
                    If tsC IsNot Nothing Then tsC.Dispose()
                    If tsS IsNot Nothing Then tsS.Dispose()
                    If tsB IsNot Nothing Then tsB.Dispose()
                    If tsA IsNot Nothing Then tsA.Dispose()
                    If tsE IsNot Nothing Then tsE.Dispose()
                    ' Déclaration de la transaction
                    If mSale.Plugin.IsTransactionable Then
                        ' The rollback follows disposal, mirroring the commit path, and undoes
                        ' every update made on Cnx since BEGIN.
                        Using Cmd As System.Data.Common.DbCommand = DirectCast(Plugin_DB.GetCommand("ROLLBACK TRANSACTION", Cnx), System.Data.Common.DbCommand)
                            Cmd.ExecuteNonQuery()
                        End Using
                    End If
                    ' A recorded worker error wins over the caught exception; for example, if the
                    ' dialog did not return OK and a worker had failed, the worker's error is
                    ' shown instead of message 52314.
                    Dim Err As Exception = If(dl.Response IsNot Nothing AndAlso dl.Response.Error IsNot Nothing, dl.Response.Error, ex)
                    SendMessageBox(mSale, MsgBoxStyle.Exclamation, Err)
                    ' Cancelling keeps the form open, and Return skips closing the sale and
                    ' copying the template, so a failed save leaves the template file untouched.
                    e.Cancel = True
                    Return
                End Try
                ' This only clears the local reference; the connection is not closed here.
                Cnx = Nothing
            End Using
            Try

                ' The sale is closed before the working file is copied; the dialog's Dispose
                ' disposes it. The copy overwrites any existing template (True).
                mSale.Close()
                IO.File.Copy(tFileName, mTemplateFileName, True)

            Catch ex As Exception
                ' The sale was closed above, so it is opened again on the working file, as the
                ' dialog stays open.
                Call Me.Initialize(True)
                SendMessageBox(mSale, MsgBoxStyle.Exclamation, ex)
                e.Cancel = True
            End Try
        End If
    End Sub

#Region "Vats"
    Private Sub mnuVATSCloseMenu_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuVATSCloseMenu.Click
    End Sub
    ''' <summary>
    ''' Passing True lets the edit apply to the whole multi-selection when one exists.
    ''' </summary>
    Private Sub mnuVATSModify_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuVATSModify.Click
        Me.Cursor = Cursors.WaitCursor
        ShowVAT(cvVATS.SelectedNode, True)
        Me.Cursor = Cursors.Default
    End Sub
    Private Sub mnuVATSAdd_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuVATSAdd.Click
        Me.Cursor = Cursors.WaitCursor
        ' The proposed code is based on the selected node; VATSAdd then bumps it until it is
        ' unique.
        Dim Code As String = GetNextCode(cvVATS.SelectedNode, ".", "", False, True)
        VATSAdd(Code)
        Me.Cursor = Cursors.Default
    End Sub
    Private Sub VATSAdd(ByVal Code As String)
        Try
            ' Each pass asks GetNextValeur for the next candidate until the code is not in
            ' mSale.VATs, so no duplicate code is ever offered.
            Do While mSale.VATs.IndexOf(Code) >= 0
                Code = GetNextValeur(Code, True, True, False)
            Loop
            ' The new definition exists only for the dialog's lifetime; it is disposed whether or
            ' not the user confirms.
            Using mElement As New VATDefinition(mSale, Code, Nothing)
                If mElement Is Nothing OrElse mSale Is Nothing Then Throw New ExceptionTranslated(52123, "mElement")
                Using frm As New frmVAT(mSale, frmIProperty.enMode.Create)
                    frm.SetValues(mElement, False)
                    ' On OK the tree moves to the new code; on cancel the selection is left as it
                    ' was.
                    If frm.ShowDialog() = Windows.Forms.DialogResult.OK Then
                        cvVATS.SelectedNode = mElement.Code
                    End If
                    frm.Close()
                End Using
            End Using
        Catch ex As Exception
            SendMessageBox(mSale, MsgBoxStyle.Critical, ex)
        End Try
    End Sub
    ''' <summary>
    ''' After confirmation, removal is refused when fewer than two VATs exist or when the keys to
    ''' remove cover the whole list, so at least one VAT always remains.
    ''' </summary>
    Private Sub mnuVATSRemove_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuVATSRemove.Click
        Me.Cursor = Cursors.WaitCursor
        Try
            Dim Response As MsgBoxResult = MsgBox(Translator.Translate(Translation.Message.ConfirmDelete), MsgBoxStyle.YesNo)
            If Response = MsgBoxResult.Yes Then
                If mSale.VATs.Count < 2 Then Throw New ExceptionTranslated(52352)
                ' The position is taken before removal so a neighbouring entry can be selected
                ' afterwards.
                Dim Index As Integer = mSale.VATs.IndexOf(cvVATS.SelectedNode)
                Dim keys() As String
                ' Without a multi-selection only the current node is removed.
                If cvVATS.Selections.Count = 0 Then
                    ReDim keys(0) : keys(0) = cvVATS.SelectedNode
                Else
                    keys = cvVATS.Selections.Keys
                End If
                If keys.Length >= mSale.VATs.Count Then Throw New ExceptionTranslated(52352)
                mSale.VATs.Remove(keys)

                keys = mSale.VATs.Keys
                If keys IsNot Nothing AndAlso keys.Length > 0 Then
                    ' The saved index is clamped to the shorter list; for example, removing the
                    ' last of 5 VATs at index 4 leaves 4 keys, so index 3 is selected.
                    If Index > keys.Length - 1 Then Index = keys.Length - 1
                    ' When the target key equals the current selection, the change handler is
                    ' called directly so the views refresh even though the selected key stays the
                    ' same.
                    If cvVATS.SelectedNode = keys(Index) Then
                        cvVATS.OnSelectedNode_Changed(cvVATS.SelectedNode)
                    Else
                        cvVATS.SelectedNode = keys(Index)
                    End If
                Else
                    cvVATS.OnSelectedNode_Changed(cvVATS.SelectedNode)
                End If
            End If
        Catch ex As Exception
            SendMessageBox(mSale, MsgBoxStyle.Critical, ex)
        End Try
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Opens the VAT in Show mode with "Modify" added to its title; returns silently when Code is
    ''' not found.
    ''' </summary>
    Public Sub ShowVAT(ByVal Code As String, ByVal FindIfInSelection As Boolean)
        Try
            Using mElement As VATDefinition = mSale.VATs(Code)
                If mElement Is Nothing Then Exit Sub
                Using frm As New frmVAT(mSale, frmIProperty.enMode.Show)
                    frm.Text &= " - " & Translator.Translate(Translation.Message.F52364_Modify)
                    If FindIfInSelection Then
                        ' With a multi-selection the title gains the count, e.g. " (3)", and the
                        ' form is told to apply the values to the selection.
                        If cvVATS.Selections.Count > 0 Then
                            frm.Text &= " (" & cvVATS.Selections.Count & ")"
                            frm.SetValues(mElement, True)
                            frm.ShowOption()
                        Else
                            frm.SetValues(mElement, False)
                        End If
                    Else
                        frm.SetValues(mElement, False)
                    End If
                    ' On OK the current node is re-announced so dependent views pick up the edited
                    ' values.
                    If frm.ShowDialog = Windows.Forms.DialogResult.OK Then
                        cvVATS.OnSelectedNode_Changed(cvVATS.SelectedNode)
                    End If
                    frm.Close()
                End Using
            End Using
        Catch ex As Exception
            SendMessageBox(mSale, MsgBoxStyle.Critical, ex)
        End Try
    End Sub

#End Region

#Region "User parameters"
    Private Sub mnuUserParametersCloseMenu_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuUserParametersCloseMenu.Click
    End Sub
    ''' <summary>
    ''' Modify and ModifyGravity open the same editor and differ only in whether the multi-selection
    ''' is included (True here, False there).
    ''' </summary>
    Private Sub mnuUserParametersModify_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuUserParametersModify.Click
        Me.Cursor = Cursors.WaitCursor
        ShowUserParameters(gdDetails.GetTreeUserParameters.SelectedNode, True)
        Me.Cursor = Cursors.Default
    End Sub
    Private Sub mnuUserParametersModifyGravity_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuUserParametersModifyGravity.Click
        Me.Cursor = Cursors.WaitCursor
        ShowUserParameters(gdDetails.GetTreeUserParameters.SelectedNode, False)
        Me.Cursor = Cursors.Default
    End Sub
    ''' <summary>
    ''' AddBottom creates a sibling of the selected node; AddUnder below creates a child of it.
    ''' </summary>
    Private Sub mnuUserParametersAddBottom_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuUserParametersAddBottom.Click
        Me.Cursor = Cursors.WaitCursor
        UserParametersAdd(False)
        Me.Cursor = Cursors.Default
    End Sub
    Private Sub mnuUserParametersAddUnder_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuUserParametersAddUnder.Click
        Me.Cursor = Cursors.WaitCursor
        UserParametersAdd(True)
        Me.Cursor = Cursors.Default
    End Sub
    Private Sub UserParametersAdd(ByVal Under As Boolean)
        Try
            Dim cLib As ControlToView = gdDetails.GetTreeUserParameters
            Dim ParentCode As String = ""
            ' The Else belongs to the inner If Under. With no parameters the parent stays empty;
            ' otherwise Under makes the selected node the parent, and the other case takes the
            ' selected node's parent using the collection's CodeDelimitation.
            If mSale.UserParameters.Count > 0 Then If Under Then ParentCode = cLib.SelectedNode Else ParentCode = GetParentCode(cLib.SelectedNode, mSale.UserParameters.CodeDelimitation)
            ' The dialog returns the created code, or an empty string when nothing is created, in
            ' which case the selection is left alone.
            ParentCode = mSale.UserParameters.ShowCreateUserParameter(ParentCode)
            If ParentCode.Length > 0 Then cLib.SelectedNode = ParentCode
        Catch ex As Exception
            SendMessageBox(mSale, MsgBoxStyle.Critical, ex)
        End Try
    End Sub
    Private Sub mnuUserParametersRemove_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuUserParametersRemove.Click
        Me.Cursor = Cursors.WaitCursor
        Try

            Dim Response As MsgBoxResult = MsgBox(Translator.Translate(Translation.Message.ConfirmDelete), MsgBoxStyle.YesNo)
            If Response = MsgBoxResult.Yes Then
                Dim cLib As ControlToView = gdDetails.GetTreeUserParameters
                ' The index is read before removal so a neighbour can be reselected, clamped as in
                ' the VAT removal.
                Dim Index As Integer = mSale.UserParameters.IndexOf(cLib.SelectedNode)
                Dim FocusedKeys As String() = Nothing
                ' The keys to remove are gathered from the tree by MakeListRemove; unlike VAT
                ' removal there is no minimum count, so the list can become empty.
                Dim RemoveList As Generic.List(Of String) = SaleEstimates.SaleInterface.MakeListRemove(cLib, FocusedKeys)
                mSale.UserParameters.Remove(RemoveList.ToArray)

                Dim keys() As String = mSale.UserParameters.Keys
                If keys IsNot Nothing AndAlso keys.Length > 0 Then
                    If Index > keys.Length - 1 Then Index = keys.Length - 1
                    If cLib.SelectedNode = keys(Index) Then
                        cLib.OnSelectedNode_Changed(cLib.SelectedNode)
                    Else
                        cLib.SelectedNode = keys(Index)
                    End If
                Else
                    ' With no keys left, the change handler is still called so the views are
                    ' cleared.
                    cLib.OnSelectedNode_Changed(cLib.SelectedNode)
                End If
            End If
        Catch ex As Exception
            SendMessageBox(mSale, MsgBoxStyle.Critical, ex)
        End Try
        Me.Cursor = Cursors.Default
    End Sub
    Private Sub mnuUserParametersSelectAll_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuUserParametersSelectAll.Click
        Me.Cursor = Cursors.WaitCursor
        ' Select-all acts only when the focused control is a ControlToView, then refreshes through
        ' OnActiveControlChanged.
        If TypeOf gdDetails.FocusedControl Is ControlToView Then
            Dim cLib As ObvaNex.Library.TreeView = gdDetails.FocusedControl
            cLib.Selections.SelectAll()
            cLib.Invalidate()
            OnActiveControlChanged(cLib)
        End If
        Me.Cursor = Cursors.Default
    End Sub
    Private Sub mnuUserParametersSelectByParameters_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuUserParametersSelectByParameters.Click
        Me.Cursor = Cursors.WaitCursor
        ShowSelectionByParameters(True)
        Me.Cursor = Cursors.Default
    End Sub
    Private Sub mnuUserParametersUnselectAll_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuUserParametersUnselectAll.Click
        Me.Cursor = Cursors.WaitCursor
        ' Unselect-all always targets the user-parameters tree, whichever control has focus.
        gdDetails.GetTreeUserParameters.Selections.DeSelectAll()
        gdDetails.GetTreeUserParameters.Invalidate()
        Me.Cursor = Cursors.Default
    End Sub
    Private Sub mnuUserParametersUnselectByParameters_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuUserParametersUnselectByParameters.Click
        Me.Cursor = Cursors.WaitCursor
        ShowSelectionByParameters(False)
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Adapter with a (Code, ByRef IsUpdated) signature that always passes FindIfInSelection as
    ''' False.
    ''' </summary>
    Private Sub dShowUserParameters(ByVal Code As String, ByRef IsUpdated As Boolean)
        ShowUserParameters(Code, False, IsUpdated)
    End Sub

    ''' <summary>
    ''' All work is done by SaleInterface.ShowUserParameters; IsUpdated is passed back ByRef to the
    ''' caller.
    ''' </summary>
    Public Sub ShowUserParameters(ByVal Code As String, ByVal FindIfInSelection As Boolean, Optional ByRef IsUpdated As Boolean = False)
        SaleInterface.ShowUserParameters(mSale, gdDetails, Code, FindIfInSelection, IsUpdated)
    End Sub
    ''' <summary>Montre les éléments en selection par les paramètres</summary>
    ''' <param name="InSelection">Choix de la selection mettre a vrai ou faux</param>
    Private Sub ShowSelectionByParameters(ByVal InSelection As Boolean)
        SaleInterface.ShowSelectionByParameters(mSale, gdDetails, InSelection)
    End Sub
#End Region

    ''' <summary>
    ''' A CollectorView is unwrapped to its inner ControlToView; both kinds raise the selections
    ''' change first and the selected-node change second. Exceptions are swallowed, so a failed
    ''' refresh never reaches the caller.
    ''' </summary>
    Public Overridable Sub OnActiveControlChanged(ByVal sender As Object)
        Try
            If TypeOf sender Is CollectorView Then
                Dim Control As ControlToView = DirectCast(sender, CollectorView).GetControlToView
                Control.OnSelections_Changed()
                Control.OnSelectedNode_Changed(Control.SelectedNode)

            ElseIf TypeOf sender Is ControlToView Then
                Dim Control As ControlToView = DirectCast(sender, ControlToView)
                Control.OnSelections_Changed()
                Control.OnSelectedNode_Changed(Control.SelectedNode)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The error is passed to Sale.SendError before the message box is shown, and the button the
    ''' user pressed is returned.
    ''' </summary>
    Private Shared Function SendMessageBox(ByRef Sale As SaleEstimates.SaleEstimates_Class, ByVal Buttons As MsgBoxStyle, ByVal Ex As Exception) As MsgBoxResult
        Sale.SendError(Ex)
        Return MsgBox(Ex.Message, Buttons)
    End Function
#End Region

#Region "Richtextboxes events"
    ''' <summary>Applique le changement en tous les paramètres actuels</summary>
    Private Sub txtWorksDelimitation_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles txtWorksDelimitation.Validating
        ' Every old separator in the format text is replaced by the new delimitation, and the new
        ' value is stored as the separator so the next change replaces the right text; e.g. format
        ' "XX.XX" with "." and new delimitation "-" becomes "XX-XX". The order matters: storing
        ' the separator first would turn the Replace into a no-op.
        txtWorksFormat.Text = txtWorksFormat.Text.Replace(txtWorksFormat.Separator, txtWorksDelimitation.Text)
        txtWorksFormat.Separator = txtWorksDelimitation.Text
    End Sub
    Private Sub chkWorksAutoResize_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles chkWorksAutoResize.Validating
        Try
            ' The flag is sent to the plugin as soon as the box is validated, not when the form
            ' closes; a failure is reported but does not block focus, because e.Cancel is never
            ' set.
            mPlugin.SetParameter("AutoResizeFormatCodeWork", chkWorksAutoResize.Checked)
        Catch ex As Exception
            SendMessageBox(mSale, MsgBoxStyle.Exclamation, ex)
        End Try
    End Sub
    Private Sub txtArticlesDelimitation_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles txtArticlesDelimitation.Validating
        ' Same separator rewrite as for works, applied to the articles format.
        txtArticlesFormat.Text = txtArticlesFormat.Text.Replace(txtArticlesFormat.Separator, txtArticlesDelimitation.Text)
        txtArticlesFormat.Separator = txtArticlesDelimitation.Text
    End Sub
    Private Sub chkArticlesAutoResize_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles chkArticlesAutoResize.Validating
        Try
            ' Same immediate plugin update as for works, under the article key.
            mPlugin.SetParameter("AutoResizeFormatCodeArticle", chkArticlesAutoResize.Checked)
        Catch ex As Exception
            SendMessageBox(mSale, MsgBoxStyle.Exclamation, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Same separator rewrite, applied to the building-contract format.
    ''' </summary>
    Private Sub txtBuildDelimitation_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles txtBuildDelimitation.Validating
        txtBuildFormat.Text = txtBuildFormat.Text.Replace(txtBuildFormat.Separator, txtBuildDelimitation.Text)
        txtBuildFormat.Separator = txtBuildDelimitation.Text
    End Sub
    Private Sub chkBuildAutoResize_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles chkBuildAutoResize.Validating
        Try
            ' Same immediate plugin update, under the building-contract key.
            mPlugin.SetParameter("AutoResizeFormatCodeBuildingContract", chkBuildAutoResize.Checked)
        Catch ex As Exception
            SendMessageBox(mSale, MsgBoxStyle.Exclamation, ex)
        End Try
    End Sub
#End Region

End Class
