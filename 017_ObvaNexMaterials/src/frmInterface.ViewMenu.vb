' Handles the View and Export menu commands of the interface form. Each View command branches on
' ToolChecked, which names the active table of materials, and acts on that table's view control
' (the cv fields) and, for refresh and selection, on the matching collection in mMaterials.
' Selection opens the table's property form in Selection or Deselection mode for the focused node,
' then refreshes the view and calls OnSelections_Changed. Export writes the whole library in one
' of five formats chosen in a save dialog, and keeps the chosen format and file name in the
' current user's registry under RegKey.
Imports ObvaNex.Library

Partial Friend Class frmInterface
    Inherits frmIFORM


#Region "Local variable"

#End Region


#Region "Menu View"


    ''' <summary>
    ''' Each branch refreshes the collection in mMaterials before its view, so the view's refresh
    ''' runs after the collection's has finished. The wait cursor covers both calls and is reset
    ''' once the Select ends.
    ''' </summary>
    Private Sub mnuViewRefresh_Click(sender As System.Object, e As System.EventArgs) Handles mnuViewRefresh.Click
        Me.Cursor = Cursors.WaitCursor

        Select Case ToolChecked
            Case TableOfMaterial.Name.Works
                Me.mMaterials.Works.Refresh()
                Me.cvWorks.Refresh()
            Case TableOfMaterial.Name.Articles
                Me.mMaterials.Articles.Refresh()
                Me.cvArticles.Refresh()
            Case TableOfMaterial.Name.BuildingContract
                Me.mMaterials.BuildingContract.Refresh()
                Me.cvBuildingContract.Refresh()
            Case TableOfMaterial.Name.TechnicalSpecifications
                Me.mMaterials.TechnicalSpecifications.Refresh()
                Me.cvTechnicalSpecification.Refresh()
            Case TableOfMaterial.Name.Contractors
                Me.mMaterials.Contractors.Refresh()
                Me.cvContractors.Refresh()
            Case TableOfMaterial.Name.Dimensions
                Me.mMaterials.Dimensions.Refresh()
                Me.cvDimensions.Refresh()
            Case TableOfMaterial.Name.VAT
                Me.mMaterials.VATs.Refresh()
                Me.cvVATS.Refresh()
            ' Any ToolChecked value outside the seven handled tables, for example
            ' TableOfMaterial.Name.All, touches no view and is reported as a critical message
            ' built from a new exception.
            Case Else
                Dim ex As New Exception("Undetermined Tool")
                GeneralsMat.SendMessageBox(Me.mMaterials, MsgBoxStyle.Critical, ex)
        End Select

        Me.Cursor = Cursors.Default
    End Sub
    ''' <summary>
    ''' Acts on the view only and leaves the collection alone, so no collection refresh is needed
    ''' here. The dispatch matches the refresh handler case for case.
    ''' </summary>
    Private Sub mnuViewOpenAll_Click(sender As System.Object, e As System.EventArgs) Handles mnuViewOpenAll.Click
        Me.Cursor = Cursors.WaitCursor

        Select Case ToolChecked
            Case TableOfMaterial.Name.Works
                Me.cvWorks.OpenAll()
            Case TableOfMaterial.Name.Articles
                Me.cvArticles.OpenAll()
            Case TableOfMaterial.Name.BuildingContract
                Me.cvBuildingContract.OpenAll()
            Case TableOfMaterial.Name.TechnicalSpecifications
                Me.cvTechnicalSpecification.OpenAll()
            Case TableOfMaterial.Name.Contractors
                Me.cvContractors.OpenAll()
            Case TableOfMaterial.Name.Dimensions
                Me.cvDimensions.OpenAll()
            Case TableOfMaterial.Name.VAT
                Me.cvVATS.OpenAll()
            Case Else
                Dim ex As New Exception("Undetermined Tool")
                GeneralsMat.SendMessageBox(Me.mMaterials, MsgBoxStyle.Critical, ex)
        End Select

        Me.Cursor = Cursors.Default
    End Sub
    ''' <summary>
    ''' Mirror of the open-all handler, calling CloseAll on the same view for each table, with the
    ''' same critical message for an unknown tool.
    ''' </summary>
    Private Sub mnuViewCloseAll_Click(sender As System.Object, e As System.EventArgs) Handles mnuViewCloseAll.Click
        Me.Cursor = Cursors.WaitCursor

        Select Case ToolChecked
            Case TableOfMaterial.Name.Works
                Me.cvWorks.CloseAll()
            Case TableOfMaterial.Name.Articles
                Me.cvArticles.CloseAll()
            Case TableOfMaterial.Name.BuildingContract
                Me.cvBuildingContract.CloseAll()
            Case TableOfMaterial.Name.TechnicalSpecifications
                Me.cvTechnicalSpecification.CloseAll()
            Case TableOfMaterial.Name.Contractors
                Me.cvContractors.CloseAll()
            Case TableOfMaterial.Name.Dimensions
                Me.cvDimensions.CloseAll()
            Case TableOfMaterial.Name.VAT
                Me.cvVATS.CloseAll()
            Case Else
                Dim ex As New Exception("Undetermined Tool")
                GeneralsMat.SendMessageBox(Me.mMaterials, MsgBoxStyle.Critical, ex)
        End Select

        Me.Cursor = Cursors.Default
    End Sub


    ''' <summary>
    ''' InSelection True opens the property form in Selection mode and False opens it in Deselection
    ''' mode. Each table branch first checks that the request can change anything, then builds the
    ''' form, looks up the focused node's record, shows the dialog, refreshes the view, releases the
    ''' form and finally calls OnSelections_Changed.
    ''' </summary>
    Private Sub Selection(ByVal InSelection As Boolean)
        Select Case Me.ToolChecked
            Case TableOfMaterial.Name.Works
                ' Guard before any form is built: in Selection mode, when the view's Selections
                ' entries equal its key count (say 10 keys and 10 entries) there is nothing left
                ' to select; in Deselection mode, zero entries means nothing to clear. Either case
                ' shows an information message and returns early.
                If InSelection = True Then
                    If Me.cvWorks.Selections.Count = Me.cvWorks.GetKeys.Length Then
                        GeneralsMat.SendMessageBox(Parent, MsgBoxStyle.OkOnly, Translation.Message.InfoErrorNoSelection)
                        Return
                    End If
                Else
                    If Me.cvWorks.Selections.Count = 0 Then
                        GeneralsMat.SendMessageBox(Parent, MsgBoxStyle.OkOnly, Translation.Message.InfoErrorNoDeselection)
                        Return
                    End If
                End If

                ' The third constructor argument is False for every table except Dimensions, whose
                ' frmUnit and frmDimension constructors take only the parent and mode. The title
                ' gets a translated Select or Deselect suffix.
                Dim frm As frmWork
                If InSelection = True Then
                    frm = New frmWork(Parent, frmIProperty.enMode.Selection, False)
                    frm.Text &= " - " & GeneralsMat.Translator.Translate(Translation.Message.FormTitleSelect)
                Else
                    frm = New frmWork(Parent, frmIProperty.enMode.Deselection, False)
                    frm.Text &= " - " & GeneralsMat.Translator.Translate(Translation.Message.FormTitleDeselect)
                End If

                Try
                    Dim def As WorkDefinition

                    ' The record is looked up by the focused node's key. A Nothing result throws
                    ' ExceptionTranslated, which jumps straight to the Catch, so the view refresh
                    ' below is skipped and an exclamation message is shown instead.
                    def = Me.mMaterials.Works(Me.cvWorks.SelectedNode)
                    If def Is Nothing Then
                        Throw New ExceptionTranslated(Translation.Message.ExceptionNoSelection)
                    Else
                        ' SetValues receives True and ShowOption runs before ShowDialog. The view
                        ' refresh that follows runs whatever the dialog returns, because no branch
                        ' depends on the result.
                        frm.SetValues(def, True)
                        frm.ShowOption()
                        If frm.ShowDialog = Windows.Forms.DialogResult.OK Then
                        End If
                    End If

                    ' Refresh
                    Me.cvWorks.Refresh()

                Catch ex As Exception
                    GeneralsMat.SendMessageBox(Parent, MsgBoxStyle.Exclamation, ex)
                End Try

                ' The form is closed and disposed after the Try block, so it is released on the
                ' success path and on the error path alike. OnSelections_Changed is then called in
                ' both cases.
                frm.Close()
                frm.Dispose()
                frm = Nothing

                Me.cvWorks.OnSelections_Changed()

            ' Same flow as the Works branch, using frmArticle and ArticleDefinition from
            ' mMaterials.Articles.
            Case TableOfMaterial.Name.Articles
                If InSelection = True Then
                    If Me.cvArticles.Selections.Count = Me.cvArticles.GetKeys.Length Then
                        GeneralsMat.SendMessageBox(Parent, MsgBoxStyle.OkOnly, Translation.Message.InfoErrorNoSelection)
                        Return
                    End If
                Else
                    If Me.cvArticles.Selections.Count = 0 Then
                        GeneralsMat.SendMessageBox(Parent, MsgBoxStyle.OkOnly, Translation.Message.InfoErrorNoDeselection)
                        Return
                    End If
                End If

                Dim frm As frmArticle
                If InSelection = True Then
                    frm = New frmArticle(Parent, frmIProperty.enMode.Selection, False)
                    frm.Text &= " - " & GeneralsMat.Translator.Translate(Translation.Message.FormTitleSelect)
                Else
                    frm = New frmArticle(Parent, frmIProperty.enMode.Deselection, False)
                    frm.Text &= " - " & GeneralsMat.Translator.Translate(Translation.Message.FormTitleDeselect)
                End If

                Try
                    Dim def As ArticleDefinition

                    def = Me.mMaterials.Articles(Me.cvArticles.SelectedNode)
                    If def Is Nothing Then
                        Throw New ExceptionTranslated(Translation.Message.ExceptionNoSelection)
                    Else
                        frm.SetValues(def, True)
                        frm.ShowOption()
                        If frm.ShowDialog = Windows.Forms.DialogResult.OK Then
                        End If
                    End If

                    ' Refresh
                    Me.cvArticles.Refresh()

                Catch ex As Exception
                    GeneralsMat.SendMessageBox(Parent, MsgBoxStyle.Exclamation, ex)
                End Try

                frm.Close()
                frm.Dispose()
                frm = Nothing

                Me.cvArticles.OnSelections_Changed()

            ' Same flow again, but the lookup in mMaterials.BuildingContract returns a
            ' BuildingContract_Line record rather than a definition type.
            Case TableOfMaterial.Name.BuildingContract
                If InSelection = True Then
                    If Me.cvBuildingContract.Selections.Count = Me.cvBuildingContract.GetKeys.Length Then
                        GeneralsMat.SendMessageBox(Parent, MsgBoxStyle.OkOnly, Translation.Message.InfoErrorNoSelection)
                        Return
                    End If
                Else
                    If Me.cvBuildingContract.Selections.Count = 0 Then
                        GeneralsMat.SendMessageBox(Parent, MsgBoxStyle.OkOnly, Translation.Message.InfoErrorNoDeselection)
                        Return
                    End If
                End If

                Dim frm As frmBuildingContract
                If InSelection = True Then
                    frm = New frmBuildingContract(Parent, frmIProperty.enMode.Selection, False)
                    frm.Text &= " - " & GeneralsMat.Translator.Translate(Translation.Message.FormTitleSelect)
                Else
                    frm = New frmBuildingContract(Parent, frmIProperty.enMode.Deselection, False)
                    frm.Text &= " - " & GeneralsMat.Translator.Translate(Translation.Message.FormTitleDeselect)
                End If

                Try
                    Dim def As BuildingContract_Line

                    def = Me.mMaterials.BuildingContract(Me.cvBuildingContract.SelectedNode)
                    If def Is Nothing Then
                        Throw New ExceptionTranslated(Translation.Message.ExceptionNoSelection)
                    Else
                        frm.SetValues(def, True)
                        frm.ShowOption()
                        If frm.ShowDialog = Windows.Forms.DialogResult.OK Then
                        End If
                    End If

                    ' Refresh
                    Me.cvBuildingContract.Refresh()

                Catch ex As Exception
                    GeneralsMat.SendMessageBox(Parent, MsgBoxStyle.Exclamation, ex)
                End Try

                frm.Close()
                frm.Dispose()
                frm = Nothing

                Me.cvBuildingContract.OnSelections_Changed()

            ' Same flow for technical specifications. Note that the view field is
            ' cvTechnicalSpecification (singular) while the collection is TechnicalSpecifications.
            Case TableOfMaterial.Name.TechnicalSpecifications
                If InSelection = True Then
                    If Me.cvTechnicalSpecification.Selections.Count = Me.cvTechnicalSpecification.GetKeys.Length Then
                        GeneralsMat.SendMessageBox(Parent, MsgBoxStyle.OkOnly, Translation.Message.InfoErrorNoSelection)
                        Return
                    End If
                Else
                    If Me.cvTechnicalSpecification.Selections.Count = 0 Then
                        GeneralsMat.SendMessageBox(Parent, MsgBoxStyle.OkOnly, Translation.Message.InfoErrorNoDeselection)
                        Return
                    End If
                End If

                Dim frm As frmTechnicalSpecification
                If InSelection = True Then
                    frm = New frmTechnicalSpecification(Parent, frmIProperty.enMode.Selection, False)
                    frm.Text &= " - " & GeneralsMat.Translator.Translate(Translation.Message.FormTitleSelect)
                Else
                    frm = New frmTechnicalSpecification(Parent, frmIProperty.enMode.Deselection, False)
                    frm.Text &= " - " & GeneralsMat.Translator.Translate(Translation.Message.FormTitleDeselect)
                End If

                Try
                    Dim def As TechnicalSpecificationDefinition

                    def = Me.mMaterials.TechnicalSpecifications(Me.cvTechnicalSpecification.SelectedNode)
                    If def Is Nothing Then
                        Throw New ExceptionTranslated(Translation.Message.ExceptionNoSelection)
                    Else
                        frm.SetValues(def, True)
                        frm.ShowOption()
                        If frm.ShowDialog = Windows.Forms.DialogResult.OK Then
                        End If
                    End If

                    ' Refresh
                    Me.cvTechnicalSpecification.Refresh()

                Catch ex As Exception
                    GeneralsMat.SendMessageBox(Parent, MsgBoxStyle.Exclamation, ex)
                End Try

                frm.Close()
                frm.Dispose()
                frm = Nothing

                Me.cvTechnicalSpecification.OnSelections_Changed()

            ' Same flow for contractors, with frmContractor and ContractorDefinition.
            Case TableOfMaterial.Name.Contractors
                If InSelection = True Then
                    If Me.cvContractors.Selections.Count = Me.cvContractors.GetKeys.Length Then
                        GeneralsMat.SendMessageBox(Parent, MsgBoxStyle.OkOnly, Translation.Message.InfoErrorNoSelection)
                        Return
                    End If
                Else
                    If Me.cvContractors.Selections.Count = 0 Then
                        GeneralsMat.SendMessageBox(Parent, MsgBoxStyle.OkOnly, Translation.Message.InfoErrorNoDeselection)
                        Return
                    End If
                End If

                Dim frm As frmContractor
                If InSelection = True Then
                    frm = New frmContractor(Parent, frmIProperty.enMode.Selection, False)
                    frm.Text &= " - " & GeneralsMat.Translator.Translate(Translation.Message.FormTitleSelect)
                Else
                    frm = New frmContractor(Parent, frmIProperty.enMode.Deselection, False)
                    frm.Text &= " - " & GeneralsMat.Translator.Translate(Translation.Message.FormTitleDeselect)
                End If

                Try
                    Dim def As ContractorDefinition

                    def = Me.mMaterials.Contractors(Me.cvContractors.SelectedNode)
                    If def Is Nothing Then
                        Throw New ExceptionTranslated(Translation.Message.ExceptionNoSelection)
                    Else
                        frm.SetValues(def, True)
                        frm.ShowOption()
                        If frm.ShowDialog = Windows.Forms.DialogResult.OK Then
                        End If
                    End If

                    ' Refresh
                    Me.cvContractors.Refresh()

                Catch ex As Exception
                    GeneralsMat.SendMessageBox(Parent, MsgBoxStyle.Exclamation, ex)
                End Try

                frm.Close()
                frm.Dispose()
                frm = Nothing

                Me.cvContractors.OnSelections_Changed()

            Case TableOfMaterial.Name.Dimensions
                If InSelection = True Then
                    If Me.cvDimensions.Selections.Count = Me.cvDimensions.GetKeys.Length Then
                        GeneralsMat.SendMessageBox(Parent, MsgBoxStyle.OkOnly, Translation.Message.InfoErrorNoSelection)
                        Return
                    End If
                Else
                    If Me.cvDimensions.Selections.Count = 0 Then
                        GeneralsMat.SendMessageBox(Parent, MsgBoxStyle.OkOnly, Translation.Message.InfoErrorNoDeselection)
                        Return
                    End If
                End If

                ' A Dimensions key that contains CodeDelimitation (InStr returns its 1-based
                ' position, or 0 when absent) is treated as a unit. It opens frmUnit and is looked
                ' up through Dimensions.Units; any other key opens frmDimension and is looked up
                ' in Dimensions itself.
                If InStr(Me.cvDimensions.SelectedNode, Me.mMaterials.Dimensions.CodeDelimitation) > 0 Then
                    Dim frm As frmUnit
                    If InSelection = True Then
                        ' Unlike the other tables, frmUnit is built with only a parent and a mode.
                        frm = New frmUnit(Parent, frmIProperty.enMode.Selection)
                        frm.Text &= " - " & GeneralsMat.Translator.Translate(Translation.Message.FormTitleSelect)
                    Else
                        frm = New frmUnit(Parent, frmIProperty.enMode.Deselection)
                        frm.Text &= " - " & GeneralsMat.Translator.Translate(Translation.Message.FormTitleDeselect)
                    End If

                    Try
                        Dim def As UnitDefinition

                        ' Units is indexed with the full node key, delimiter included, not just
                        ' the part after it.
                        def = Me.mMaterials.Dimensions.Units(Me.cvDimensions.SelectedNode)
                        If def Is Nothing Then
                            Throw New ExceptionTranslated(Translation.Message.ExceptionNoSelection)
                        Else
                            frm.SetValues(def, True)
                            frm.ShowOption()
                            If frm.ShowDialog = Windows.Forms.DialogResult.OK Then
                            End If
                        End If

                        ' Refresh
                        Me.cvDimensions.Refresh()

                    Catch ex As Exception
                        GeneralsMat.SendMessageBox(Parent, MsgBoxStyle.Exclamation, ex)
                    End Try

                    frm.Close()
                    frm.Dispose()
                    frm = Nothing
                Else
                    ' Dimension branch: same lookup, dialog, refresh and disposal steps as the
                    ' unit branch, but with frmDimension and DimensionDefinition.
                    Dim frm As frmDimension
                    If InSelection = True Then
                        frm = New frmDimension(Parent, frmIProperty.enMode.Selection)
                        frm.Text &= " - " & GeneralsMat.Translator.Translate(Translation.Message.FormTitleSelect)
                    Else
                        frm = New frmDimension(Parent, frmIProperty.enMode.Deselection)
                        frm.Text &= " - " & GeneralsMat.Translator.Translate(Translation.Message.FormTitleDeselect)
                    End If

                    Try
                        Dim def As DimensionDefinition

                        def = Me.mMaterials.Dimensions(Me.cvDimensions.SelectedNode)
                        If def Is Nothing Then
                            Throw New ExceptionTranslated(Translation.Message.ExceptionNoSelection)
                        Else
                            frm.SetValues(def, True)
                            frm.ShowOption()
                            If frm.ShowDialog = Windows.Forms.DialogResult.OK Then
                            End If
                        End If

                        ' Refresh
                        Me.cvDimensions.Refresh()

                    Catch ex As Exception
                        GeneralsMat.SendMessageBox(Parent, MsgBoxStyle.Exclamation, ex)
                    End Try

                    frm.Close()
                    frm.Dispose()
                    frm = Nothing
                End If

                ' Called once after either the unit or the dimension branch, and only after that
                ' branch's form has been disposed.
                Me.cvDimensions.OnSelections_Changed()

            ' VAT has no property form for selection. The request is reported through
            ' Parent.SendError rather than a message box, and the selection guards above are never
            ' run.
            Case TableOfMaterial.Name.VAT
                Parent.SendError("Selection", "Undisponible function for this type.")
            ' An unknown tool gets the same critical message used by the other view handlers.
            Case Else
                Dim ex As New Exception("Undetermined Tool")
                GeneralsMat.SendMessageBox(Me.mMaterials, MsgBoxStyle.Critical, ex)
        End Select
    End Sub

#End Region

#Region "Menu Export"

    ''' <summary>
    ''' Builds the list of keys an action should apply to. With no marked entries, the list holds
    ''' just the focused node. Otherwise it holds only keys marked SelectionType.Selected, and any
    ''' key that begins with the key just before it followed by a separator is dropped, so a parent
    ''' is not listed again through its own children. Example: "A", "A.1", "A.1.2", "B" becomes "A", "B".
    ''' </summary>
    Private Function MakeListRemove(ByRef lvControl As CollectorView) As Generic.List(Of String)
        Dim ListKey As New Generic.List(Of String)
        Dim offset As Integer

        ' When there are no marked entries, the focused node is the only key returned, and no
        ' pruning takes place.
        If lvControl.Selections.Count = 0 Then
            ListKey.Add(lvControl.SelectedNode)
        Else
            ' Keys keep the enumeration order of Selections.Keys. Entries whose value is anything
            ' other than SelectionType.Selected are left out.
            For Each itemKey As String In lvControl.Selections.Keys
                If lvControl.Selections(itemKey) = SelectionType.Selected Then
                    ListKey.Add(itemKey)
                End If
            Next

            offset = 0
            ' Pruning compares only neighbouring keys, so a child is dropped only when it directly
            ' follows its parent. For example, "A", "B", "A.1" keeps all three, because "A.1" is
            ' compared with "B".
            While offset < ListKey.Count - 1
                ' The length test makes sure the character right after the prefix exists before it
                ' is indexed. That character must not be a letter or digit: "A.1" after "A" is
                ' removed because '.' qualifies, while "A1" after "A" is kept because '1' is a
                ' digit.
                If ListKey.Item(offset + 1).StartsWith(ListKey.Item(offset)) AndAlso _
                   ListKey.Item(offset + 1).Length > ListKey.Item(offset).Length AndAlso _
                   Not Char.IsLetterOrDigit(ListKey.Item(offset + 1)(ListKey.Item(offset).Length)) Then
                    ListKey.RemoveAt(offset + 1)
                    ' Stepping back one before the increment compares the same surviving key with
                    ' its new neighbour. For "A", "A.1", "A.1.2", the key "A.1" is removed, then
                    ' "A.1.2" is compared with "A" and removed as well, leaving "A".
                    offset = offset - 1
                End If
                offset = offset + 1
            End While
        End If

        Return (ListKey)
    End Function

    ''' <summary>
    ''' CreateSubKey opens the RegKey subkey under the current user, or creates it when it is
    ''' absent, so the stored values can be read even on first use. Both the registry key and the
    ''' save dialog are disposed by their Using blocks.
    ''' </summary>
    Private Sub mnuExportLibrary_Click(sender As System.Object, e As System.EventArgs) Handles mnuExportLibrary.Click
        Try
            Using rkApp As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.CreateSubKey(RegKey)
                Using saveFile As New System.Windows.Forms.SaveFileDialog
                    ' The order of the five filter entries fixes the FilterIndex values tested
                    ' below: 1 .materials, 2 .sql, 3 .lis, 4 .ods, 5 .txt. Inserting or reordering
                    ' an entry would change which exporter runs for each choice.
                    saveFile.Filter = GeneralsMat.Translator.Translate(Translation.Message.MsgbxSaveMaterialsFile) & " (*.materials)|*.materials|" & _
                                      GeneralsMat.Translator.Translate(Translation.Message.MsgbxSaveSQLFile) & " (*.sql)|*.sql|" & _
                                      GeneralsMat.Translator.Translate(Translation.Message.MsgbxSaveExportFile) & " (*.lis)|*.lis|" & _
                                      GeneralsMat.Translator.Translate(Translation.Message.MsgbxSaveODSFile) & " (*.ods)|*.ods|" & _
                                      GeneralsMat.Translator.Translate(Translation.Message.MsgbxSaveTextFile) & " (*.txt)|*.txt"
                    ' On first use the stored index defaults to 0 and the file name defaults to
                    ' the dialog's own default. Value names are prefixed with the form's Name so
                    ' that each form keeps its own settings.
                    saveFile.FilterIndex = CInt(rkApp.GetValue(Me.Name & "_ExportLibrary_FilterIndex", 0))
                    saveFile.FileName = CStr(rkApp.GetValue(Me.Name & "_ExportLibrary_FileName", saveFile.FileName))

                    If saveFile.ShowDialog = Windows.Forms.DialogResult.OK Then
                        ' Case Else covers index 1, the .materials format, which is written by
                        ' ExpImpXML. It also covers any other index value the dialog reports.
                        Select Case saveFile.FilterIndex
                            Case 2
                                ' SQL export asks for its options in a further dialog. If that
                                ' dialog is not confirmed, nothing is exported, but the registry
                                ' values below are still saved because the outer dialog returned
                                ' OK.
                                Using frm As New frmExportSQL(Me.Parent)
                                    If frm.ShowDialog = Windows.Forms.DialogResult.OK Then
                                        ' The SQL exporter receives the create-database flag, the
                                        ' database name and the erase-tables flag from the options
                                        ' form, and always exports every table.
                                        Dim expFile As New ExpSQL(Me.mMaterials, saveFile.FileName, frm.CreateNewDatabase, _
                                                                  frm.NameOfDatabase, frm.ErazeTableBefore, TableOfMaterial.Name.All)
                                        Try
                                            expFile.Export()
                                        Finally
                                            ' Finally disposes the exporter even when Export
                                            ' throws. The exception then carries on to the outer
                                            ' Catch, which skips the registry updates.
                                            If expFile IsNot Nothing Then expFile.Dispose()
                                        End Try
                                    End If
                                    frm.Dispose()
                                End Using
                            Case 3
                                Dim expFile As New ExpImpLIS(Me.mMaterials, saveFile.FileName)
                                Try
                                    ' The LIS, ODS and TXT exporters take only the collection and
                                    ' the file name, and their Export is called with False. The
                                    ' XML and SQL exporters take a table name and their Export
                                    ' takes no argument.
                                    expFile.Export(False)
                                Finally
                                    If expFile IsNot Nothing Then expFile.Dispose()
                                End Try
                            Case 4
                                Dim expFile As New ExpImpODS(Me.mMaterials, saveFile.FileName)
                                Try
                                    expFile.Export(False)
                                Finally
                                    If expFile IsNot Nothing Then expFile.Dispose()
                                End Try
                            Case 5
                                Dim expFile As New ExpImpTXT(Me.mMaterials, saveFile.FileName)
                                Try
                                    expFile.Export(False)
                                Finally
                                    If expFile IsNot Nothing Then expFile.Dispose()
                                End Try
                            Case Else
                                Dim expFile As New ExpImpXML(Me.mMaterials, saveFile.FileName, TableOfMaterial.Name.All)
                                Try
                                    expFile.Export()
                                Finally
                                    If expFile IsNot Nothing Then expFile.Dispose()
                                End Try
                        End Select

                        ' Reached only after the save dialog returns OK and no export threw, so a
                        ' failed export leaves the previous format and file name in the registry.
                        rkApp.SetValue(Me.Name & "_ExportLibrary_FilterIndex", saveFile.FilterIndex)
                        rkApp.SetValue(Me.Name & "_ExportLibrary_FileName", saveFile.FileName)
                    End If
                End Using
            End Using
        Catch ex As System.Exception
            ' An exception whose Data holds an IDTranslation equal to ExceptionCancel is swallowed
            ' without a message. Any other exception, including one with no IDTranslation entry,
            ' is shown as an exclamation message built from mMaterials.
            If Not ex.Data.Contains("IDTranslation") OrElse (ex.Data("IDTranslation") <> Library.Translation.Message.ExceptionCancel) Then
                GeneralsMat.SendMessageBox(Me.mMaterials, MsgBoxStyle.Exclamation, ex)
            End If

            Return
        End Try
    End Sub

#End Region

End Class
