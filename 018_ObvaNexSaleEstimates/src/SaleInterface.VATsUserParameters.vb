' Manages the sale estimate's VAT rates and user parameters, and routes focus changes from its
' views. Menu handlers show a wait cursor and call worker methods, which catch their own
' exceptions and report them through SendMessageBox. Each removal first opens an undo group and
' records the rows it is about to delete, then removes them and selects the entry now at the old
' index. VAT rates dropped from the materials view are copied into the estimate. Focus events from
' the views all go through OnActiveControlChanged, which raises ActiveControlChanged and then
' refreshes the focused view's selections and selected node.
Imports ObvaNex.Library
Imports ObvaNex.Materials

Partial Public Class SaleInterface
    Inherits System.Windows.Forms.UserControl

#Region "Declarations - Variables"


    'Objects

	'Windows constants

#End Region

#Region "VATs"

    ''' <summary>
    ''' Derives a proposed code from the selected VAT node and hands it to VATSAdd, which catches
    ''' its own errors, so the cursor reset below is reached whenever VATSAdd returns.
    ''' </summary>
    Private Sub mnuVATSAdd_Click(sender As Object, e As System.EventArgs) Handles mnuVATSAdd.Click

		Me.Cursor = Windows.Forms.Cursors.WaitCursor

		' The proposed code is only a starting point; VATSAdd moves on to another code if this one
		' is already used.
		Dim Code As String = GetNextCode(cvVATS.SelectedNode, ".", "", False, True)

		VATSAdd(Code)

		Me.Cursor = Windows.Forms.Cursors.Default

    End Sub
    ''' <summary>
    ''' Creates a VAT definition under a free code and opens the add form on it; when the form
    ''' returns OK, the view selects the new code.
    ''' </summary>
    Private Sub VATSAdd(Code As String)

		Try

            ' IndexOf returns a negative value when the code is absent, so the loop keeps stepping
            ' the code with GetNextValeur until it finds one that no rate holds.
            While mSaleEstimates.VATs.IndexOf(Code) >= 0
                Code = GetNextValeur(Code, True, True, False)
            End While

            ' The definition is disposed when the form closes; after that only its code is used,
            ' to select the node.
            Using mElement As New VATDefinition(mSaleEstimates, Code)

				If mElement Is Nothing Then Throw New ExceptionTranslated(Translation.Message.F52123_ElementEmpty, "mElement")

                ' The form is opened in Add mode and filled from the new definition with the
                ' multi-selection flag off.
                Using F As New frmVAT(mSaleEstimates, Library.frmIProperty.enMode.Add)
                    F.SetValues(mElement, False)

                    If F.ShowDialog() = Windows.Forms.DialogResult.OK Then
                        ' Moving the view's selection onto the new code shows the rate the user
                        ' just added.
                        cvVATS.SelectedNode = mElement.Code
                    End If

                    F.Close()
                End Using
            End Using

		Catch ex As Exception
			' Errors from building the definition or from the form are shown as a critical message
			' and are not passed on to the menu handler.
			SendMessageBox(mSaleEstimates, MsgBoxStyle.Critical, ex)
		End Try

    End Sub

    ''' <summary>
    ''' Asks for confirmation, collects the codes to remove, keeps at least one rate, records undo
    ''' data, removes the rates and then reselects a neighbouring rate.
    ''' </summary>
    Private Sub mnuVATSRemove_Click(sender As Object, e As System.EventArgs) Handles mnuVATSRemove.Click

		Me.Cursor = Windows.Forms.Cursors.WaitCursor

		Try

			If MsgBox(Translator.Translate(Translation.Message.F52337_SureToRemove), MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then

				' The position is read before removal so the selection can return to the same
				' place in the shortened list.
				Dim LastIndex As Integer = mSaleEstimates.VATs.IndexOf(cvVATS.SelectedNode)
				Dim Codes() As String

				'Array, element selected, only one, or selections
				If cvVATS.Selections.Count = 0 Then
					' With no multi-selection, only the focused node is removed.
					ReDim Codes(0)
					Codes(0) = cvVATS.SelectedNode
				Else
					' With a multi-selection, the selection keys are removed and the focused node
					' plays no part.
					Codes = cvVATS.Selections.Keys
				End If

				' The check compares how many rates exist with how many are to be removed, so at
				' least one rate always remains.
				If mSaleEstimates.VATs.Count - Codes.Length < 1 Then Throw New ExceptionTranslated(Translation.Message.F52352_MustAddVAT)

                ' The undo group is opened only after the count check, so a refused removal
                ' records nothing. For example, with three rates, removing two leaves 3 - 2 = 1
                ' and goes ahead, while removing all three leaves 0 and throws.
                mSaleEstimates.Undo.AddGroupe(Translator.Translate(Translation.Message.F52697))

				' For each code, every estimated-specification row whose Price_CodeVAT equals that
				' code is saved as an Update undo entry, and the VAT row itself is saved as a
				' Remove entry. All of this happens before Remove runs, while the rows still hold
				' their current values.
				For I As Integer = 0 To Codes.Length - 1
                    ' The filter is built over the specification columns and disposed after each
                    ' code, so each code's filter matches only that code.
                    Using colFilter As New FiltersDefinition(mSaleEstimates.EstimatedSpecifications.GetColumns)
                        colFilter.Add("Price_CodeVAT", Codes(I))

                        Dim Keys() As String = mSaleEstimates.EstimatedSpecifications.GetKeys(colFilter)

                        ' GetKeys can return Nothing or an empty array when no specification uses
                        ' the rate; in that case only the VAT row is recorded.
                        If Keys IsNot Nothing AndAlso Keys.Length > 0 Then
							Dim mRow As Row

							For J As Integer = 0 To Keys.Length - 1
								mRow = mSaleEstimates.EstimatedSpecifications.sData.Rows(Keys(J))
								mSaleEstimates.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Update, TableOfSaleEstimates.Name.EstimatedSpecifications, Keys(J), mRow))
							Next
						End If
                    End Using

                    ' The VAT row is read here because it no longer exists once Remove has run.
                    Dim nRow As Row = mSaleEstimates.VATs.sData.Rows(Codes(I))
                    mSaleEstimates.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Remove, TableOfSaleEstimates.Name.VAT, Codes(I), nRow))
                Next

				'Remove elements
				mSaleEstimates.VATs.Remove(Codes)

				'Control View
				Codes = mSaleEstimates.VATs.Keys

				If Not Codes Is Nothing AndAlso Codes.Length > 0 Then
					' The old index is clamped to the new length. For example, with five rates,
					' removing the last one (index 4) leaves four keys, so the index drops to 3
					' and the new last rate is selected.
					If LastIndex > Codes.Length - 1 Then LastIndex = Codes.Length - 1

					' If the target is already the selected node, the change handler is called
					' directly, so the dependent views still refresh even though the selection
					' does not change.
					If cvVATS.SelectedNode = Codes(LastIndex) Then
						cvVATS.OnSelectedNode_Changed(cvVATS.SelectedNode)
					Else
						cvVATS.SelectedNode = Codes(LastIndex)
					End If
				Else
					' With no keys left, the view is refreshed on whatever node it still reports.
					cvVATS.OnSelectedNode_Changed(cvVATS.SelectedNode)
				End If
			End If

		Catch ex As Exception
			SendMessageBox(mSaleEstimates, MsgBoxStyle.Critical, ex)
		End Try

		Me.Cursor = Windows.Forms.Cursors.Default

    End Sub

    ''' <summary>
    ''' Opens the property form for an existing rate. When FindIfInSelection is set and the view has
    ''' a multi-selection, the form opens in selection mode and its title shows the count. On OK,
    ''' the VAT, estimated-specification and building-contract views are all refreshed.
    ''' </summary>
    Public Sub ShowVAT(Code As String, FindIfInSelection As Boolean)

		Try
			'Get the element
			Using mElement As VATDefinition = mSaleEstimates.VATs.Item(Code)

				' An unknown code ends the method silently, without a message.
				If mElement Is Nothing Then Exit Sub

                Using F As New frmVAT(mSaleEstimates, Library.frmIProperty.enMode.Propertys)
                    F.Text &= " - " & Translator.Translate(Translation.Message.F52364_Modify)

                    If FindIfInSelection Then
                        If cvVATS.Selections.Count > 0 Then
                            F.Text &= " (" & cvVATS.Selections.Count & ")"
                            ' Passing True makes SetValues work on the multi-selection, and
                            ' ShowOption then shows the option that goes with that mode.
                            F.SetValues(mElement, True)
                            F.ShowOption()
                        Else
                            F.SetValues(mElement, False)
                        End If
                    Else
                        F.SetValues(mElement, False)
                    End If

                    ' Nothing is refreshed when the dialog is cancelled.
                    If F.ShowDialog() = Windows.Forms.DialogResult.OK Then
                        cvVATS.OnSelectedNode_Changed(cvVATS.SelectedNode)
                        cvEstimatedSpecs.OnSelectedNode_Changed(cvEstimatedSpecs.SelectedNode)
                        cvBuildingContract.OnSelectedNode_Changed(cvBuildingContract.SelectedNode)
                    End If

                    F.Close()
                End Using
            End Using

		Catch ex As Exception
			SendMessageBox(mSaleEstimates, MsgBoxStyle.Critical, ex)
		End Try

    End Sub

    ''' <summary>
    ''' Accepts only copy drags that come from the materials VAT view. Each dragged definition is
    ''' added to the estimate's VAT rates under one undo group, and then the view is rebuilt and
    ''' refreshed.
    ''' </summary>
    Private Sub cvVATS_DragDrop(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles cvVATS.DragDrop

        Dim DD As New DragAndDrop(e.Data)

        Me.Cursor = Windows.Forms.Cursors.WaitCursor

        If DD IsNot Nothing Then
            If e.AllowedEffect = DragDropEffects.Copy Then

                ' The expected source tag is built from the materials' major version, so a drag
                ' whose tag carries another major version, or another view, is ignored.
                If DD.Source = mMaterials.Version.Major & "-Materials.VATS" Then
                    mSaleEstimates.Undo.AddGroupe(Translator.Translate(Translation.Message.F52688))

                    Try
                        ' An empty SelectionsKey means a single node was dragged; otherwise every
                        ' selected key is copied.
                        If DD.SelectionsKey.Length = 0 Then
                            Using mElement As Materials.VATDefinition = mMaterials.VATs.Item(DD.SelectedNode)
                                mSaleEstimates.VATs.Add(mElement)
                            End Using
                        Else
                            For I As Integer = 0 To DD.SelectionsKey.Length - 1
                                Using mElement As Materials.VATDefinition = mMaterials.VATs.Item(DD.SelectionsKey(I))
                                    mSaleEstimates.VATs.Add(mElement)
                                End Using
                            Next
                        End If

                        ' The control view is rebuilt only after all additions, not once per added
                        ' rate.
                        mSaleEstimates.VATs.RefreshControlView()

                        cvVATS.OnSelectedNode_Changed(cvVATS.SelectedNode)
                    Catch ex As Exception
                        ' Errors while copying are reported as an exclamation rather than a
                        ' critical error, and the undo group stays open with whatever was added
                        ' before the failure.
                        SendMessageBox(mSaleEstimates, MsgBoxStyle.Exclamation, ex)
                    End Try
                End If
            End If
        End If

        Me.Cursor = Windows.Forms.Cursors.Default

    End Sub
    ''' <summary>
    ''' Sets the Copy effect only for the materials VAT source; for any other source the handler
    ''' leaves the effect unchanged. DragDrop then checks that Copy is allowed before copying.
    ''' </summary>
    Private Sub cvVATS_DragEnter(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles cvVATS.DragEnter

        Dim DD As New DragAndDrop(e.Data)

        If DD.Source = mMaterials.Version.Major & "-Materials.VATS" Then
            e.Effect = DragDropEffects.Copy
        End If

    End Sub

#End Region

#Region "User parameters Local"

#Region "Context menu"
    Private Sub mnuUserParametersCloseMenu_Click(sender As Object, e As System.EventArgs) Handles mnuUserParametersCloseMenu.Click
		'Nothing to do
	End Sub

    ''' <summary>
    ''' Passes True so the edit takes any multi-selection in the parameter tree into account.
    ''' </summary>
    Private Sub mnuUserParametersModify_Click(sender As Object, e As System.EventArgs) Handles mnuUserParametersModify.Click

        Me.Cursor = Windows.Forms.Cursors.WaitCursor

        ShowUserParameters(gdDetails.TreeUserParameters.SelectedNode, True)

        Me.Cursor = Windows.Forms.Cursors.Default

    End Sub
    ''' <summary>
    ''' Passes False, so only the focused parameter is edited, even when others are selected.
    ''' </summary>
    Private Sub mnuUserParametersModifyGravity_Click(sender As Object, e As System.EventArgs) Handles mnuUserParametersModifyGravity.Click

        Me.Cursor = Windows.Forms.Cursors.WaitCursor

        ShowUserParameters(gdDetails.TreeUserParameters.SelectedNode, False)

        Me.Cursor = Windows.Forms.Cursors.Default

    End Sub
    ''' <summary>
    ''' Adding at the bottom creates the parameter next to the selected one, under the selected
    ''' node's parent.
    ''' </summary>
    Private Sub mnuUserParametersAddBottom_Click(sender As Object, e As System.EventArgs) Handles mnuUserParametersAddBottom.Click

        Me.Cursor = Windows.Forms.Cursors.WaitCursor

        UserParametersAdd(False)

        Me.Cursor = Windows.Forms.Cursors.Default

    End Sub
    ''' <summary>
    ''' Adding under creates the parameter as a child of the selected node.
    ''' </summary>
    Private Sub mnuUserParametersAddUnder_Click(sender As Object, e As System.EventArgs) Handles mnuUserParametersAddUnder.Click

        Me.Cursor = Windows.Forms.Cursors.WaitCursor

        UserParametersAdd(True)

        Me.Cursor = Windows.Forms.Cursors.Default

    End Sub

    ''' <summary>
    ''' Works out the parent code for the new parameter, lets the collection's creation dialog build
    ''' it, and selects the returned code.
    ''' </summary>
    Private Sub UserParametersAdd(Under As Boolean)

        Try
            Dim Code As String
            Dim Parent As String = ""

            'Parent of the new user parameter
            If mSaleEstimates.UserParameters.Count > 0 Then
                If Under Then
                    Parent = gdDetails.TreeUserParameters.SelectedNode
                Else
                    ' The parent is taken from the selected code, using the collection's own code
                    ' delimiter.
                    Parent = GetParentCode(gdDetails.TreeUserParameters.SelectedNode, mSaleEstimates.UserParameters.CodeDelimitation)
                End If
            End If

            'form for user parameters. Creation Of New Element
            Code = mSaleEstimates.UserParameters.ShowCreateUserParameter(Parent)

            ' An empty returned code leaves the tree selection as it is.
            If Code.Length > 0 Then
                gdDetails.TreeUserParameters.SelectedNode = Code
            End If

        Catch ex As Exception
            SendMessageBox(mSaleEstimates, MsgBoxStyle.Critical, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Unlike VAT removal, there is no minimum count here, so every parameter can be removed and
    ''' the empty-keys branch then refreshes the tree.
    ''' </summary>
    Private Sub mnuUserParametersRemove_Click(sender As Object, e As System.EventArgs) Handles mnuUserParametersRemove.Click

        Me.Cursor = Windows.Forms.Cursors.WaitCursor

        Dim Codes() As String
		Dim LastIndex As Integer
		Dim Keys() As String

        Try

            If MsgBox(Translator.Translate(Translation.Message.F52337_SureToRemove), MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then

                ' The index is read before removal so the neighbouring parameter can be selected
                ' afterwards.
                LastIndex = mSaleEstimates.UserParameters.IndexOf(gdDetails.TreeUserParameters.SelectedNode)

                ' Codes is set to Nothing before MakeListRemove, which receives it along with the
                ' tree. The undo loop then reads Codes, while Remove is given the returned list.
                Codes = Nothing
                Dim ListRemove As List(Of String) = MakeListRemove(gdDetails.TreeUserParameters, Codes)

                ' Undo entries are recorded before Remove runs, while the rows still exist in
                ' sData.
                mSaleEstimates.Undo.AddGroupe(Translator.Translate(Translation.Message.F52657))

                For I As Integer = 0 To Codes.Length - 1
                    Dim mRow As Row = mSaleEstimates.UserParameters.sData.Rows(Codes(I))
                    mSaleEstimates.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Remove, TableOfSaleEstimates.Name.UserParameters, Codes(I), mRow))
                Next

                mSaleEstimates.UserParameters.Remove(ListRemove.ToArray)

                'Control View
                Keys = mSaleEstimates.UserParameters.Keys

                If Keys IsNot Nothing AndAlso Keys.Length > 0 Then
                    ' The same clamping as for VAT removal: an index past the new end falls back
                    ' to the last remaining parameter.
                    If LastIndex > Keys.Length - 1 Then LastIndex = Keys.Length - 1

                    ' When the target is already selected, the change handler is called directly
                    ' so the tree still refreshes.
                    If gdDetails.TreeUserParameters.SelectedNode = Keys(LastIndex) Then
                        gdDetails.TreeUserParameters.OnSelectedNode_Changed(gdDetails.TreeUserParameters.SelectedNode)
                    Else
                        gdDetails.TreeUserParameters.SelectedNode = Keys(LastIndex)
                    End If
                Else
                    gdDetails.TreeUserParameters.OnSelectedNode_Changed(gdDetails.TreeUserParameters.SelectedNode)
                End If
            End If

        Catch ex As Exception
            SendMessageBox(mSaleEstimates, MsgBoxStyle.Critical, ex)
        End Try

        Me.Cursor = Windows.Forms.Cursors.Default

    End Sub

    ''' <summary>
    ''' The context-menu selection items forward to the matching toolbar button handlers, passing
    ''' the same sender and arguments.
    ''' </summary>
    Private Sub mnuUserParametersSelectAll_Click(sender As Object, e As System.EventArgs) Handles mnuUserParametersSelectAll.Click
        btSelectAll_Click(sender, e)
    End Sub
    Private Sub mnuUserParametersSelectByParameters_Click(sender As Object, e As System.EventArgs) Handles mnuUserParametersSelectByParameters.Click
        btSelectByParameters_Click(sender, e)
    End Sub
    Private Sub mnuUserParametersUnselectAll_Click(sender As Object, e As System.EventArgs) Handles mnuUserParametersUnselectAll.Click
        btUnselectAll_Click(sender, e)
    End Sub
    Private Sub mnuUserParametersUnselectByParameters_Click(sender As Object, e As System.EventArgs) Handles mnuUserParametersUnselectByParameters.Click
        btUnselectByParameters_Click(sender, e)
    End Sub

#End Region

	''' <summary>
	''' Delegate-shaped wrapper that always edits a single parameter and passes IsUpdated back by
	''' reference.
	''' </summary>
	Private Sub dShowUserParameters(Code As String, ByRef IsUpdated As Boolean)
		ShowUserParameters(Code, False, IsUpdated)
	End Sub
    ''' <summary>
    ''' Instance overload that supplies this control's estimate and detail panel to the shared
    ''' version.
    ''' </summary>
    Public Overloads Sub ShowUserParameters(Code As String, FindIfInSelection As Boolean, Optional ByRef IsUpdated As Boolean = False)
        ShowUserParameters(mSaleEstimates, gdDetails, Code, FindIfInSelection, IsUpdated)
    End Sub
    ''' <summary>
    ''' Shared so that code without an instance can open a parameter editor. TypeValue picks the
    ''' form class, and every branch follows the same steps: set the title, fill the form (in
    ''' selection mode only when a multi-selection exists), show it, and on OK set IsUpdated and
    ''' refresh the tree. IsUpdated is only ever set to True, so the caller's initial value survives
    ''' a cancel.
    ''' </summary>
    Public Overloads Shared Sub ShowUserParameters(ByRef mSaleEstimates As SaleEstimates_Class, ByRef gdDetails As GeneralitiesDetail, Code As String, FindIfInSelection As Boolean, Optional ByRef IsUpdated As Boolean = False)

        Try
            'Get the element
            Using mElement As IUserParameter = mSaleEstimates.UserParameters.Item(Code)

                ' A missing code returns without opening a form and without touching IsUpdated.
                If mElement Is Nothing Then Exit Sub

                Select Case mElement.TypeValue
                    Case TreeViewParameters.FIELD_TYPE.FTString
                        ' IsFolder is passed to the form's constructor, so folder parameters and
                        ' value parameters share the same form class.
                        Using F As New frmPUText(mSaleEstimates, Library.frmIProperty.enMode.Propertys, mElement.IsFolder)
                            F.Text &= " - " & Translator.Translate(Translation.Message.F52364_Modify)

                            If FindIfInSelection Then
                                If gdDetails.TreeUserParameters.Selections.Count > 0 Then
                                    F.Text &= " (" & gdDetails.TreeUserParameters.Selections.Count & ")"
                                    F.SetValues(mElement, True)
                                    F.ShowOption()
                                Else
                                    F.SetValues(mElement, False)
                                End If
                            Else
                                F.SetValues(mElement, False)
                            End If

                            If F.ShowDialog() = Windows.Forms.DialogResult.OK Then
                                IsUpdated = True
                                ' The tree is refreshed on the code held by the form's mPU, not on
                                ' the incoming Code.
                                gdDetails.TreeUserParameters.OnSelectedNode_Changed(F.mPU.Code)
                            End If

                            F.Close()
                        End Using

                    Case TreeViewParameters.FIELD_TYPE.FTBoolean
                        Using F As New frmPUYesNo(mSaleEstimates, Library.frmIProperty.enMode.Propertys, mElement.IsFolder)
                            F.Text &= " - " & Translator.Translate(Translation.Message.F52364_Modify)

                            If FindIfInSelection Then
                                If gdDetails.TreeUserParameters.Selections.Count > 0 Then
                                    F.Text &= " (" & gdDetails.TreeUserParameters.Selections.Count & ")"
                                    F.SetValues(mElement, True)
                                    F.ShowOption()
                                Else
                                    F.SetValues(mElement, False)
                                End If
                            Else
                                F.SetValues(mElement, False)
                            End If

                            If F.ShowDialog() = Windows.Forms.DialogResult.OK Then
                                IsUpdated = True
                                gdDetails.TreeUserParameters.OnSelectedNode_Changed(F.mPU.Code)
                            End If

                            F.Close()
                        End Using

                    Case TreeViewParameters.FIELD_TYPE.FTInteger
                        Using F As New frmPUInteger(mSaleEstimates, Library.frmIProperty.enMode.Propertys, mElement.IsFolder)
                            F.Text &= " - " & Translator.Translate(Translation.Message.F52364_Modify)

                            If FindIfInSelection Then
                                If gdDetails.TreeUserParameters.Selections.Count > 0 Then
                                    F.Text &= " (" & gdDetails.TreeUserParameters.Selections.Count & ")"
                                    F.SetValues(mElement, True)
                                    F.ShowOption()
                                Else
                                    F.SetValues(mElement, False)
                                End If
                            Else
                                F.SetValues(mElement, False)
                            End If

                            If F.ShowDialog() = Windows.Forms.DialogResult.OK Then
                                IsUpdated = True
                                gdDetails.TreeUserParameters.OnSelectedNode_Changed(F.mPU.Code)
                            End If

                            F.Close()
                        End Using

                    Case TreeViewParameters.FIELD_TYPE.FTDouble
                        Using F As New frmPUDouble(mSaleEstimates, Library.frmIProperty.enMode.Propertys, mElement.IsFolder)
                            F.Text &= " - " & Translator.Translate(Translation.Message.F52364_Modify)

                            If FindIfInSelection Then
                                If gdDetails.TreeUserParameters.Selections.Count > 0 Then
                                    F.Text &= " (" & gdDetails.TreeUserParameters.Selections.Count & ")"
                                    F.SetValues(mElement, True)
                                    F.ShowOption()
                                Else
                                    F.SetValues(mElement, False)
                                End If
                            Else
                                F.SetValues(mElement, False)
                            End If

                            If F.ShowDialog() = Windows.Forms.DialogResult.OK Then
                                IsUpdated = True
                                gdDetails.TreeUserParameters.OnSelectedNode_Changed(F.mPU.Code)
                            End If

                            F.Close()
                        End Using

                    Case TreeViewParameters.FIELD_TYPE.FTList
                        Using F As New frmPUList(mSaleEstimates, Library.frmIProperty.enMode.Propertys, mElement.IsFolder)
                            F.Text &= " - " & Translator.Translate(Translation.Message.F52364_Modify)

                            If FindIfInSelection Then
                                If gdDetails.TreeUserParameters.Selections.Count > 0 Then
                                    F.Text &= " (" & gdDetails.TreeUserParameters.Selections.Count & ")"
                                    F.SetValues(mElement, True)
                                    F.ShowOption()
                                Else
                                    F.SetValues(mElement, False)
                                End If
                            Else
                                F.SetValues(mElement, False)
                            End If

                            If F.ShowDialog() = Windows.Forms.DialogResult.OK Then
                                IsUpdated = True
                                gdDetails.TreeUserParameters.OnSelectedNode_Changed(F.mPU.Code)
                            End If

                            F.Close()
                        End Using

                    Case Else
                        ' A value type with no matching form raises a translated error that
                        ' includes the type, and the Catch below reports it.
                        Throw New ExceptionTranslated(Translation.Message.F52101_ValueNotDefined, "TypeValue=" & mElement.TypeValue)
                End Select

            End Using

        Catch ex As Exception
            ' Errors never reach the caller; IsUpdated keeps whatever value it had when the error
            ' was raised.
            SendMessageBox(mSaleEstimates, MsgBoxStyle.Critical, ex)
        End Try

    End Sub

#End Region

#Region "ControlView"

    ''' <summary>
    ''' The event is raised before any refresh. A CollectorView is refreshed through the
    ''' ControlToView it returns, and a ControlToView is refreshed directly, selections first and
    ''' then the selected node. Any other sender, or any error during the refresh, sends
    ''' USER_MENUADD to the child instead.
    ''' </summary>
    Public Overridable Sub OnActiveControlChanged(sender As Object)

        RaiseEvent ActiveControlChanged(sender)

        Try
            If TypeOf (sender) Is CollectorView Then
                Dim mView As ControlToView = DirectCast(sender, CollectorView).GetControlToView

                mView.OnSelections_Changed()
                mView.OnSelectedNode_Changed(mView.SelectedNode)

                Exit Sub
            End If

            If TypeOf (sender) Is ControlToView Then
                Dim mView As ControlToView = DirectCast(sender, ControlToView)

                mView.OnSelections_Changed()
                mView.OnSelectedNode_Changed(mView.SelectedNode)

                Exit Sub
            End If

            SendMessageToChild(USER_MENUADD, 0, 0)
        Catch ex As Exception
            SendMessageToChild(USER_MENUADD, 0, 0)
        End Try

    End Sub
    Private Sub gdDetails_GotFocus(sender As Object, e As EventArgs) Handles gdDetails.GotFocus
        ' The action toolbar is enabled only while the focused control inside the details panel is
        ' a ControlToView.
        If TypeOf (gdDetails.FocusedControl) Is ControlToView Then
            tsActions.Enabled = True
        Else
            tsActions.Enabled = False
        End If

        OnActiveControlChanged(gdDetails.FocusedControl)
    End Sub

    ''' <summary>
    ''' Each view's focus event goes through the same routine, so the toolbar and menus follow
    ''' whichever view gained focus.
    ''' </summary>
    Private Sub cvQuantitative_ControlGotFocus(sender As Object) Handles cvQuantitative.ControlGotFocus
        OnActiveControlChanged(sender)
    End Sub

    Private Sub cvLocations_ControlGotFocus(sender As Object) Handles cvLocations.ControlGotFocus
        OnActiveControlChanged(sender)
    End Sub


    Private Sub cvEstimatedSpecs_ControlGotFocus(sender As Object) Handles cvEstimatedSpecs.ControlGotFocus
        OnActiveControlChanged(sender)
    End Sub

    Private Sub cvArticles_ControlGotFocus(sender As Object) Handles cvArticles.ControlGotFocus
        OnActiveControlChanged(sender)
    End Sub

    Private Sub cvBuildingContract_ControlGotFocus(sender As Object) Handles cvBuildingContract.ControlGotFocus
        OnActiveControlChanged(sender)
    End Sub

#End Region

End Class
