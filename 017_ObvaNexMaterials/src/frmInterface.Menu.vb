' Drives the menus and toolbar of the materials form. The export and import handlers let the user
' pick a format through the filter of a save or open dialog. They remember the last filter and
' path per form in the user's registry key. When a collector view gains focus, SetMenu sets the
' shared clipboard, print and find items, either from the view's data or from a focused preview
' control. Each view's selection handler first sets its own context menu items. It then copies
' those states onto the shared main menu items and toolbar buttons, so the last handler to run
' decides what those shared controls show.
Imports ObvaNex.Library
Imports ObvaNex.Library.Translation

Partial Friend Class frmInterface
	Inherits ObvaNex.Library.frmIFORM

#Region "Menu"

#Region "Menu Stuff"

	#Region "Gestion du Fichier"

		''' <summary>
		''' Exports mMaterials to one of four formats, chosen by the dialog's filter index. The
		''' index is 1-based in the order of the filter string: 1 is *.materials, 2 is SQL, 3 is LIS
		''' and 4 is TXT.
		''' </summary>
		Private Sub mnuExportSelection_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuExportSelection.Click
			Try
				' The key is opened writable because the chosen format and path are stored back
				' into it. Value names are prefixed with the form name so each form keeps its own
				' defaults. CreateSubKey opens RegKey under HKEY_CURRENT_USER, and creates it for a
				' new user who has none yet.
				Using rk As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.CreateSubKey(RegKey)
					Using SFD As New SaveFileDialog
						SFD.AddExtension = True
						SFD.SupportMultiDottedExtensions = True
						SFD.Filter = GeneralsMat.Translator.Translate(Message.MSG_FilterMaterials) & " (*.materials)|*.materials|" & GeneralsMat.Translator.Translate(Message.MSG_FilterSQL) & " (*.sql)|*.sql|" & GeneralsMat.Translator.Translate(Message.MSG_FilterLIS) & " (*.lis)|*.lis|" & GeneralsMat.Translator.Translate(Message.MSG_FilterTXT) & " (*.txt)|*.txt"
						' GetValue returns an Object that is converted implicitly to the index.
						' The default of 0 applies only while nothing has been stored yet.
						SFD.FilterIndex = rk.GetValue(Me.Name & "_ExportLibrary_FilterIndex", 0)
						' Using the dialog's own FileName as the default leaves the name unchanged
						' on the first run.
						SFD.FileName = rk.GetValue(Me.Name & "_ExportLibrary_FileName", SFD.FileName)
						' On Cancel nothing is exported and the registry keeps its previous
						' choice.
						If SFD.ShowDialog() = Windows.Forms.DialogResult.OK Then
							Select Case SFD.FilterIndex
								Case 2 'SQL
									' SQL needs extra options from a second dialog. If that dialog
									' is cancelled, no SQL is written, but the filter index and
									' path are still saved below because the saving sits after End
									' Select.
									Using Export As New frmExportSQL(Parent)
										If Export.ShowDialog() = Windows.Forms.DialogResult.OK Then
											' The database choices from the options dialog and
											' ToolChecked are passed straight to the exporter,
											' together with the path chosen in the save dialog.
											Dim Expor As New ExpSQL(mMaterials, SFD.FileName, Export.CreateNewDatabase, Export.NameOfDatabase, Export.ErazeTableBefore, ToolChecked)
											Expor.Export()
										End If
									End Using
								Case 3 'LIS
									' The LIS and TXT exporters are disposable and are released by
									' Using even when Export throws.
									Using Lis As New ExpImpLIS(mMaterials, SFD.FileName)
										Lis.Export(True)
									End Using
								Case 4
									Using Txt As New ExpImpTXT(mMaterials, SFD.FileName)
										Txt.Export(True)
									End Using
								Case Else
									' Index 1 (*.materials) and any unexpected index fall here, so
									' the .materials format is written by the XML exporter.
									Using Xml As New ExpImpXML(mMaterials, SFD.FileName, ToolChecked)
										Xml.Export()
									End Using
							End Select
							' The choice is stored only after the exporter returns normally. If an
							' exporter throws, control jumps to Catch and the next export reopens
							' with the older settings.
							rk.SetValue(Me.Name & "_ExportLibrary_FilterIndex", SFD.FilterIndex)
							rk.SetValue(Me.Name & "_ExportLibrary_FileName", SFD.FileName)

						End If
					End Using
				End Using

			Catch ex As Exception
				' Every failure, whether from the registry, a dialog or an exporter, ends in a
				' single exclamation box owned by Parent. Nothing is rethrown.
				GeneralsMat.SendMessageBox(Parent, MsgBoxStyle.Exclamation, ex)
			End Try

		End Sub

		''' <summary>
		''' Imports a library file into mMaterials. The filter order differs from export: 1 is
		''' *.materials, 2 is LIS, 3 is ODS and 4 is TXT. There is no SQL import, and ODS exists
		''' only here. Separate registry value names keep the import and export choices apart.
		''' </summary>
		Private Sub mnuImport_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuImport.Click
			Try
				Using rk As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.CreateSubKey(RegKey)
					Using OFD As New OpenFileDialog
						' With a single selection only, OFD.FileName is the one path handed to the
						' importer.
						OFD.Multiselect = False
						OFD.Filter = GeneralsMat.Translator.Translate(Message.MSG_FilterMaterials) & " (*.materials)|*.materials|" & GeneralsMat.Translator.Translate(Message.MSG_FilterLIS) & " (*.lis)|*.lis|" & GeneralsMat.Translator.Translate(Message.MSG_FilterODS) & " (*.ods)|*.ods|" & GeneralsMat.Translator.Translate(Message.MSG_FilterTXT) & " (*.txt)|*.txt"
						OFD.FilterIndex = rk.GetValue(Me.Name & "_ImportLibrary_FilterIndex", 0)
						OFD.FileName = rk.GetValue(Me.Name & "_ImportLibrary_FileName", OFD.FileName)
						If OFD.ShowDialog = Windows.Forms.DialogResult.OK Then
							Select Case OFD.FilterIndex
								Case 2
									' The import methods belong to mMaterials, so the loaded data
									' lands in the shared materials object rather than in this
									' form.
									mMaterials.LIS_ImportLibrary(OFD.FileName)
								Case 3
									mMaterials.ODS_ImportLibrary(OFD.FileName)
								Case 4
									mMaterials.TXT_ImportLibrary(OFD.FileName)
								Case Else
									mMaterials.XML_ImportLibrary(OFD.FileName)
							End Select
							' As with export, the filter index and path are remembered only when
							' the import returns without throwing.
							rk.SetValue(Me.Name & "_ImportLibrary_FilterIndex", OFD.FilterIndex)
							rk.SetValue(Me.Name & "_ImportLibrary_FileName", OFD.FileName)
						End If
					End Using
				End Using

			Catch ex As Exception
				' An exception whose Data carries IDTranslation equal to MSG_InterfaceAborted is
				' dropped silently. Any other exception is reported, here with mMaterials as
				' owner. Contains is checked first so the comparison only runs when the key is
				' present.
				If Not ex.Data.Contains("IDTranslation") OrElse ex.Data("IDTranslation") <> ObvaNex.Library.Translation.Message.MSG_InterfaceAborted Then _
				GeneralsMat.SendMessageBox(mMaterials, MsgBoxStyle.Exclamation, ex)
			End Try
			' The refresh sits outside the Try, so the views are redrawn after a successful,
			' failed or cancelled import alike.
			Me.mnuViewRefresh_Click(Nothing, Nothing)
		End Sub

	#End Region

	#Region "Message"

		''' <summary>
		''' Showing the message list is left entirely to mMaterials.
		''' </summary>
		Private Sub mnuMessage_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuMessage.Click

			mMaterials.ShowMessages()

		End Sub

		''' <summary>
		''' Clearing is delegated to mMaterials as well. No view or menu state is refreshed here.
		''' </summary>
		Private Sub mnuEraseMessages_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuEraseMessages.Click

			mMaterials.EraseMessages()

		End Sub

	#End Region

#End Region

#Region "Enabled"

	''' <summary>
	''' The sender is passed on so that SetMenu can use a focused preview control. If that overload
	''' throws, the view-only overload is used instead, so the menus are still set.
	''' </summary>
	Private Sub cvWorks_ControlGotFocus(ByVal sender As Object) Handles cvWorks.ControlGotFocus
		Try
			SetMenu(cvWorks, sender)
		Catch ex As Exception
			SetMenu(cvWorks)
		End Try
	End Sub

	''' <summary>
	''' Same focus pattern as cvWorks, applied to cvArticles.
	''' </summary>
	Private Sub cvArticles_ControlGotFocus(ByVal sender As Object) Handles cvArticles.ControlGotFocus
		Try
			SetMenu(cvArticles, sender)
		Catch ex As Exception
			SetMenu(cvArticles)
		End Try
	End Sub

	Private Sub cvBuildingContract_ControlGotFocus(ByVal sender As Object) Handles cvBuildingContract.ControlGotFocus
		Try
			SetMenu(cvBuildingContract, sender)
		Catch ex As Exception
			SetMenu(cvBuildingContract)
		End Try
	End Sub

	Private Sub cvTechnicalSpecification_ControlGotFocus(ByVal sender As Object) Handles cvTechnicalSpecification.ControlGotFocus
		Try
			SetMenu(cvTechnicalSpecification, sender)
		Catch ex As Exception
			SetMenu(cvTechnicalSpecification)
		End Try
	End Sub

	Private Sub cvContractors_ControlGotFocus(ByVal sender As Object) Handles cvContractors.ControlGotFocus
		Try
			SetMenu(cvContractors, sender)
		Catch ex As Exception
			SetMenu(cvContractors)
		End Try
	End Sub

	Private Sub cvDimensions_ControlGotFocus(ByVal sender As Object) Handles cvDimensions.ControlGotFocus
		Try
			SetMenu(cvDimensions, sender)
		Catch ex As Exception
			SetMenu(cvDimensions)
		End Try
	End Sub

	''' <summary>
	''' For cvVATS (and cvDimensions) the view-only overload always disables Cut, Copy and Paste.
	''' </summary>
	Private Sub cvVATS_ControlGotFocus(ByVal sender As Object) Handles cvVATS.ControlGotFocus
		Try
			SetMenu(cvVATS, sender)
		Catch ex As Exception
			SetMenu(cvVATS)
		End Try
	End Sub

	''' <summary>
	''' A single empty handler serves the Close item of all seven context menus.
	''' </summary>
	Private Sub mnuCloseMenu_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuWorkClose.Click, mnuArticleClose.Click, mnuBuildingContractClose.Click, mnuTechnicalSpecificationClose.Click, mnuContractorClose.Click, mnuDimensionClose.Click, mnuVATSClose.Click
		'Nothing to do: the click closes the right-click menu
	End Sub

	''' <summary>
	''' Sets the shared items from a view's data alone. The print items are always enabled and Find
	''' needs at least one row. The clipboard items are disabled when there is no view or no data,
	''' or when the view is cvVATS or cvDimensions.
	''' </summary>
	Private Sub SetMenu(ByRef LibView As CollectorView)
		Dim HasData As Boolean = False
		If LibView IsNot Nothing AndAlso LibView.Data IsNot Nothing Then _
		HasData = LibView.Data.Count > 0
		mnuPrintSetup.Enabled = True
		mnuPrintView.Enabled = True
		mnuPrint.Enabled = True
		If LibView Is Nothing OrElse LibView.Data Is Nothing OrElse LibView Is Me.cvVATS OrElse LibView Is Me.cvDimensions Then
			mnuCut.Enabled = False
			mnuCopy.Enabled = False
			mnuPaste.Enabled = False
		Else
			' Example: three rows in read-only data give Cut disabled and Copy enabled. Zero rows
			' disable both.
			mnuCut.Enabled = HasData And Not LibView.Data.ReadOnly
			mnuCopy.Enabled = HasData
			' Paste does not depend on HasData, so a pending cut or copy can be pasted into an
			' empty list as long as it is writable.
			mnuPaste.Enabled = CutCopyAction <> enCutCopyAction.None And Not LibView.Data.ReadOnly
		End If
		If LibView IsNot Nothing Then
			' This is called after the clipboard items are set, so anything it triggers sees them
			' already updated. With no view it is skipped.
			LibView.OnSelections_Changed()
		End If
		mnuFind.Enabled = HasData
	End Sub

	''' <summary>
	''' Used when the focused control may be a preview. The clipboard items follow the preview's own
	''' flags, whole-list selection stays on and selection by parameters is turned off. This
	''' overload leaves the print items untouched and does not call OnSelections_Changed.
	''' </summary>
	Private Sub SetMenu(ByRef LibView As CollectorView, ByRef Preview As Object)
		' Preview is typed Object, so its members are called late-bound below. This type test
		' makes sure they are only called on a ControlToPreview.
		If Preview Is Nothing OrElse Not TypeOf (Preview) Is ControlToPreview Then
			SetMenu(LibView)
			Exit Sub
		End If

		Dim HasData As Boolean = False
		If LibView IsNot Nothing AndAlso LibView.Data IsNot Nothing Then _
		HasData = LibView.Data.Count > 0

		mnuCut.Enabled = Preview.IsCutable
		mnuCopy.Enabled = Preview.IsCopyable
		mnuPaste.Enabled = Preview.IsPastable

		mnuSelectAll.Enabled = True
		mnuSelectByParameters.Enabled = False
		mnuUnSelectAll.Enabled = True
		mnuUnSelectByParameters.Enabled = False

		mnuFind.Enabled = HasData
	End Sub

	''' <summary>
	''' Recomputes the cvWorks context menu, then mirrors it onto the shared menu and buttons.
	''' AddBottom works as the "writable" flag: it is on only when data exists and neither the data
	''' nor the plugin is read-only.
	''' </summary>
	Private Sub cvWorks_Selections_Changed() Handles cvWorks.Selections_Changed
		Dim C As Integer

		If cvWorks.Data Is Nothing Then
			C = 0
			mnuWorkAddBottom.Enabled = False
		ElseIf cvWorks.Data.ReadOnly OrElse mMaterials.Plugin.ReadOnly Then
			C = cvWorks.Data.Count
			mnuWorkAddBottom.Enabled = False
		Else
			C = cvWorks.Data.Count
			mnuWorkAddBottom.Enabled = True
		End If

		' Only the Works handler also checks the add state here. Read-only works therefore hide
		' Duplicate and Shift and disable Remove, while the other views test only for an empty
		' list.
		If C = 0 OrElse Not mnuWorkAddBottom.Enabled Then
			mnuWorkDuplicate.Visible = False
			mnuWorkShift.Visible = False
			mnuWorkRemove.Enabled = False
			btDuplicate.Enabled = False
			btShift.Enabled = False
		Else
			' Duplicate and Shift show only when nothing is selected, while Modify below shows
			' only when something is. The menu thus switches between single-row and selection
			' actions.
			mnuWorkDuplicate.Visible = cvWorks.Selections.Count = 0
			mnuWorkShift.Visible = cvWorks.Selections.Count = 0
			mnuWorkRemove.Enabled = True
			btDuplicate.Enabled = cvWorks.Selections.Count = 0
			btShift.Enabled = cvWorks.Selections.Count = 0
		End If

		mnuWorkModify.Visible = cvWorks.Selections.Count > 0
		mnuWorkModifyGravity.Enabled = C > 0
		mnuWorkAddUnder.Enabled = mnuWorkAddBottom.Enabled
		' Example: with five rows and five selected, Select All is off because nothing is left to
		' add. With two selected it is on, and Unselect All is on as soon as one row is selected.
		mnuWorkSelectAll.Enabled = C > 0 AndAlso C <> cvWorks.Selections.Count
		mnuWorkSelectByParameters.Enabled = mnuWorkSelectAll.Enabled
		mnuWorkUnselectAll.Enabled = cvWorks.Selections.Count <> 0
		mnuWorkUnselectByParameters.Enabled = mnuWorkUnselectAll.Enabled

		' Export needs rows, while Export Selection needs a selection, even though its handler
		' above exports the whole mMaterials.
		mnuExport.Enabled = C > 0
		mnuExportSelection.Enabled = cvWorks.Selections.Count > 0

		' These main menu items are shared by every view, so their state is whatever the most
		' recently run selection handler left.
		mnuSelectAll.Enabled = mnuWorkSelectAll.Enabled
		mnuSelectByParameters.Enabled = mnuWorkSelectByParameters.Enabled
		mnuUnSelectAll.Enabled = mnuWorkUnselectAll.Enabled
		mnuUnSelectByParameters.Enabled = mnuWorkUnselectByParameters.Enabled

		' Modify follows ModifyGravity, so the button is enabled whenever the list has rows,
		' selected or not.
		btModify.Enabled = mnuWorkModifyGravity.Enabled
		btAddSameLevel.Enabled = mnuWorkAddBottom.Enabled
		btAddUnder.Enabled = mnuWorkAddUnder.Enabled
		btRemove.Enabled = mnuWorkRemove.Enabled
		btSelectAll.Enabled = mnuWorkSelectAll.Enabled
		btSelectByParameters.Enabled = mnuWorkSelectByParameters.Enabled
		btUnselectAll.Enabled = mnuWorkUnselectAll.Enabled
		btUnselectByParameters.Enabled = mnuWorkUnselectByParameters.Enabled
	End Sub

	''' <summary>
	''' Same pattern as cvWorks, except that the test at the first If is C = 0 alone. On read-only
	''' articles, Remove stays enabled and Duplicate and Shift stay visible.
	''' </summary>
	Private Sub cvArticles_Selections_Changed() Handles cvArticles.Selections_Changed
		Dim C As Integer

		If cvArticles.Data Is Nothing Then
			C = 0
			mnuArticleAddBottom.Enabled = False
		ElseIf cvArticles.Data.ReadOnly OrElse mMaterials.Plugin.ReadOnly Then
			C = cvArticles.Data.Count
			mnuArticleAddBottom.Enabled = False
		Else
			C = cvArticles.Data.Count
			mnuArticleAddBottom.Enabled = True
		End If

		' Only an empty or missing list hides the single-row actions here.
		If C = 0 Then
			mnuArticleDuplicate.Visible = False
			mnuArticleShift.Visible = False
			mnuArticleRemove.Enabled = False
			btDuplicate.Enabled = False
			btShift.Enabled = False
		Else
			mnuArticleDuplicate.Visible = cvArticles.Selections.Count = 0
			mnuArticleShift.Visible = cvArticles.Selections.Count = 0
			mnuArticleRemove.Enabled = True
			btDuplicate.Enabled = cvArticles.Selections.Count = 0
			btShift.Enabled = cvArticles.Selections.Count = 0
		End If

		mnuArticleModify.Visible = cvArticles.Selections.Count > 0
		mnuArticleModifyGravity.Enabled = C > 0
		mnuArticleAddUnder.Enabled = mnuArticleAddBottom.Enabled
		mnuArticleSelectAll.Enabled = C > 0 AndAlso C <> cvArticles.Selections.Count
		mnuArticleSelectByParameters.Enabled = mnuArticleSelectAll.Enabled
		mnuArticleUnselectall.Enabled = cvArticles.Selections.Count <> 0
		mnuArticleUnselectByParameters.Enabled = mnuArticleUnselectall.Enabled

		mnuExport.Enabled = C > 0
		mnuExportSelection.Enabled = cvArticles.Selections.Count > 0

		mnuSelectAll.Enabled = mnuArticleSelectAll.Enabled
		mnuSelectByParameters.Enabled = mnuArticleSelectByParameters.Enabled
		mnuUnSelectAll.Enabled = mnuArticleUnselectall.Enabled
		mnuUnSelectByParameters.Enabled = mnuArticleUnselectByParameters.Enabled

		btModify.Enabled = mnuArticleModifyGravity.Enabled
		btAddSameLevel.Enabled = mnuArticleAddBottom.Enabled
		btAddUnder.Enabled = mnuArticleAddUnder.Enabled
		btRemove.Enabled = mnuArticleRemove.Enabled
		btSelectAll.Enabled = mnuArticleSelectAll.Enabled
		btSelectByParameters.Enabled = mnuArticleSelectByParameters.Enabled
		btUnselectAll.Enabled = mnuArticleUnselectall.Enabled
		btUnselectByParameters.Enabled = mnuArticleUnselectByParameters.Enabled
	End Sub

	''' <summary>
	''' Same pattern for building contracts, again gating Remove, Duplicate and Shift only on an
	''' empty list.
	''' </summary>
	Private Sub cvBuildingContract_Selections_Changed() Handles cvBuildingContract.Selections_Changed
		Dim C As Integer

		If cvBuildingContract.Data Is Nothing Then
			C = 0
			mnuBuildingContractAddBottom.Enabled = False
		ElseIf cvBuildingContract.Data.ReadOnly OrElse mMaterials.Plugin.ReadOnly Then
			C = cvBuildingContract.Data.Count
			mnuBuildingContractAddBottom.Enabled = False
		Else
			C = cvBuildingContract.Data.Count
			mnuBuildingContractAddBottom.Enabled = True
		End If

		If C = 0 Then
			mnuBuildingContractDuplicate.Visible = False
			mnuBuildingContractShift.Visible = False
			mnuBuildingContractRemove.Enabled = False
			btDuplicate.Enabled = False
			btShift.Enabled = False
		Else
			mnuBuildingContractDuplicate.Visible = cvBuildingContract.Selections.Count = 0
			mnuBuildingContractShift.Visible = cvBuildingContract.Selections.Count = 0
			mnuBuildingContractRemove.Enabled = True
			btDuplicate.Enabled = cvBuildingContract.Selections.Count = 0
			btShift.Enabled = cvBuildingContract.Selections.Count = 0
		End If

		mnuBuildingContractModify.Visible = cvBuildingContract.Selections.Count > 0
		mnuBuildingContractModifyGravity.Enabled = C > 0
		mnuBuildingContractAddUnder.Enabled = mnuBuildingContractAddBottom.Enabled
		mnuBuildingContractSelectAll.Enabled = C > 0 AndAlso C <> cvBuildingContract.Selections.Count
		mnuBuildingContractSelectByParameters.Enabled = mnuBuildingContractSelectAll.Enabled
		mnuBuildingContractUnselectall.Enabled = cvBuildingContract.Selections.Count <> 0
		mnuBuildingContractUnselectByParameters.Enabled = mnuBuildingContractUnselectall.Enabled

		mnuExport.Enabled = C > 0
		mnuExportSelection.Enabled = cvBuildingContract.Selections.Count > 0

		mnuSelectAll.Enabled = mnuBuildingContractSelectAll.Enabled
		mnuSelectByParameters.Enabled = mnuBuildingContractSelectByParameters.Enabled
		mnuUnSelectAll.Enabled = mnuBuildingContractUnselectall.Enabled
		mnuUnSelectByParameters.Enabled = mnuBuildingContractUnselectByParameters.Enabled

		btModify.Enabled = mnuBuildingContractModifyGravity.Enabled
		btAddSameLevel.Enabled = mnuBuildingContractAddBottom.Enabled
		btAddUnder.Enabled = mnuBuildingContractAddUnder.Enabled
		btRemove.Enabled = mnuBuildingContractRemove.Enabled
		btSelectAll.Enabled = mnuBuildingContractSelectAll.Enabled
		btSelectByParameters.Enabled = mnuBuildingContractSelectByParameters.Enabled
		btUnselectAll.Enabled = mnuBuildingContractUnselectall.Enabled
		btUnselectByParameters.Enabled = mnuBuildingContractUnselectByParameters.Enabled
	End Sub

	''' <summary>
	''' Same pattern for technical specifications. Apart from case in some names, the logic matches
	''' the articles handler.
	''' </summary>
	Private Sub cvTechnicalSpecification_Selections_Changed() Handles cvTechnicalSpecification.Selections_Changed
		Dim C As Integer

		If cvTechnicalSpecification.Data Is Nothing Then
			C = 0
			mnuTechnicalSpecificationAddBottom.Enabled = False
		ElseIf cvTechnicalSpecification.Data.ReadOnly OrElse mMaterials.Plugin.ReadOnly Then
			C = cvTechnicalSpecification.Data.Count
			mnuTechnicalSpecificationAddBottom.Enabled = False
		Else
			C = cvTechnicalSpecification.Data.Count
			mnuTechnicalSpecificationAddBottom.Enabled = True
		End If

		If C = 0 Then
			mnuTechnicalSpecificationDuplicate.Visible = False
			mnuTechnicalSpecificationshift.Visible = False
			mnuTechnicalSpecificationRemove.Enabled = False
			btDuplicate.Enabled = False
			btShift.Enabled = False
		Else
			mnuTechnicalSpecificationDuplicate.Visible = cvTechnicalSpecification.Selections.Count = 0
			mnuTechnicalSpecificationshift.Visible = cvTechnicalSpecification.Selections.Count = 0
			mnuTechnicalSpecificationRemove.Enabled = True
			btDuplicate.Enabled = cvTechnicalSpecification.Selections.Count = 0
			btShift.Enabled = cvTechnicalSpecification.Selections.Count = 0
		End If

		mnuTechnicalSpecificationModify.Visible = cvTechnicalSpecification.Selections.Count > 0
		mnuTechnicalSpecificationModifyGravity.Enabled = C > 0
		mnuTechnicalSpecificationAddUnder.Enabled = mnuTechnicalSpecificationAddBottom.Enabled
		mnuTechnicalSpecificationselectAll.Enabled = C > 0 AndAlso C <> cvTechnicalSpecification.Selections.Count
		mnuTechnicalSpecificationselectByParameters.Enabled = mnuTechnicalSpecificationselectAll.Enabled
		mnuTechnicalSpecificationUnselectall.Enabled = cvTechnicalSpecification.Selections.Count <> 0
		mnuTechnicalSpecificationUnselectByParameters.Enabled = mnuTechnicalSpecificationUnselectall.Enabled

		mnuExport.Enabled = C > 0
		mnuExportSelection.Enabled = cvTechnicalSpecification.Selections.Count > 0

		mnuSelectAll.Enabled = mnuTechnicalSpecificationselectAll.Enabled
		mnuSelectByParameters.Enabled = mnuTechnicalSpecificationselectByParameters.Enabled
		mnuUnSelectAll.Enabled = mnuTechnicalSpecificationUnselectall.Enabled
		mnuUnSelectByParameters.Enabled = mnuTechnicalSpecificationUnselectByParameters.Enabled

		btModify.Enabled = mnuTechnicalSpecificationModifyGravity.Enabled
		btAddSameLevel.Enabled = mnuTechnicalSpecificationAddBottom.Enabled
		btAddUnder.Enabled = mnuTechnicalSpecificationAddUnder.Enabled
		btRemove.Enabled = mnuTechnicalSpecificationRemove.Enabled
		btSelectAll.Enabled = mnuTechnicalSpecificationselectAll.Enabled
		btSelectByParameters.Enabled = mnuTechnicalSpecificationselectByParameters.Enabled
		btUnselectAll.Enabled = mnuTechnicalSpecificationUnselectall.Enabled
		btUnselectByParameters.Enabled = mnuTechnicalSpecificationUnselectByParameters.Enabled
	End Sub

	''' <summary>
	''' Same pattern for contractors. The shared buttons are overwritten here as in the other
	''' handlers.
	''' </summary>
	Private Sub cvContractors_Selections_Changed() Handles cvContractors.Selections_Changed
		Dim C As Integer
		If cvContractors.Data Is Nothing Then
			C = 0
			mnuContractorAddBottom.Enabled = False
		ElseIf cvContractors.Data.ReadOnly OrElse mMaterials.Plugin.ReadOnly Then
			C = cvContractors.Data.Count
			mnuContractorAddBottom.Enabled = False
		Else
			C = cvContractors.Data.Count
			mnuContractorAddBottom.Enabled = True
		End If

		If C = 0 Then
			mnuContractorDuplicate.Visible = False
			mnuContractorShift.Visible = False
			mnuContractorRemove.Enabled = False
			btDuplicate.Enabled = False
			btShift.Enabled = False
		Else
			mnuContractorDuplicate.Visible = cvContractors.Selections.Count = 0
			mnuContractorShift.Visible = cvContractors.Selections.Count = 0
			mnuContractorRemove.Enabled = True
			btDuplicate.Enabled = cvContractors.Selections.Count = 0
			btShift.Enabled = cvContractors.Selections.Count = 0
		End If

		mnuContractorModify.Visible = cvContractors.Selections.Count > 0
		mnuContractorModifyGravity.Enabled = C > 0
		mnuContractorAddUnder.Enabled = mnuContractorAddBottom.Enabled
		' Example: with ten contractors and none selected, Select All, Select by Parameters and
		' the matching buttons are enabled, while Unselect All is disabled.
		mnuContractorSelectAll.Enabled = C > 0 AndAlso C <> cvContractors.Selections.Count
		mnuContractorSelectByParameters.Enabled = mnuContractorSelectAll.Enabled
		mnuContractorUnselectall.Enabled = cvContractors.Selections.Count <> 0
		mnuContractorUnselectByParameters.Enabled = mnuContractorUnselectall.Enabled

		mnuExport.Enabled = C > 0
		mnuExportSelection.Enabled = cvContractors.Selections.Count > 0

		mnuSelectAll.Enabled = mnuContractorSelectAll.Enabled
		mnuSelectByParameters.Enabled = mnuContractorSelectByParameters.Enabled
		mnuUnSelectAll.Enabled = mnuContractorUnselectall.Enabled
		mnuUnSelectByParameters.Enabled = mnuContractorUnselectByParameters.Enabled

		btModify.Enabled = mnuContractorModifyGravity.Enabled
		btAddSameLevel.Enabled = mnuContractorAddBottom.Enabled
		btAddUnder.Enabled = mnuContractorAddUnder.Enabled
		btRemove.Enabled = mnuContractorRemove.Enabled
		btSelectAll.Enabled = mnuContractorSelectAll.Enabled
		btSelectByParameters.Enabled = mnuContractorSelectByParameters.Enabled
		btUnselectAll.Enabled = mnuContractorUnselectall.Enabled
		btUnselectByParameters.Enabled = mnuContractorUnselectByParameters.Enabled
	End Sub

#End Region

#End Region

End Class
