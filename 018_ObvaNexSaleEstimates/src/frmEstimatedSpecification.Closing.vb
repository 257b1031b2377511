' Runs when the estimated-specification property form closes with OK and applies the dialog
' according to Mode. In Edit mode it updates the current definition or every selected code, and in
' Add mode it creates, registers and records one definition for undo. In Filter and Deselection
' modes it collects field criteria into a filter set, intersects or unions the result with
' link-table lookups, and then adds the codes to or removes them from the shared Selections. Any
' exception is shown to the user and cancels the close, so the form stays open for correction.
Partial Class frmEstimatedSpecification
    Inherits frmIProperty

    ''' <summary>
    ''' Supplies the base form with the code separator taken from the code text box, not from the
    ''' specification collection.
    ''' </summary>
    Protected Overrides Function GetCodeDelimitation() As String
        Return Me.txtCode.CodeDelimitation
    End Function

    Private Sub frmEstimatedSpec_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If Me.DialogResult = DialogResult.OK Then
            Try
                Select Case Mode
                    Case frmIProperty.enMode.Edit
                        ' The undo group is opened and prices are saved before any update, so
                        ' every change made below follows them in the undo history.
                        ParentClass.Undo.AddGroupe(GeneralsMat.Translator.Translate(Translation.Undo.editing))
                        ParentClass.Generalities.SavePriceInUndo()
                        ' With a visible title checkbox and a non-empty selection, the edit is
                        ' applied to each selected code rather than to mEstimatedSpec alone.
                        If Me.lblTitle.CheckedBoxVisible AndAlso ParentClass.EstimatedSpecifications.Selections.Count > 0 Then
                            Dim Selections As String() = ParentClass.EstimatedSpecifications.Selections.Keys
                            Dim Keys As String() = ParentClass.EstimatedSpecifications.Keys
                            For i As Int32 = 0 To Selections.Length - 1
                                ' Folder status is derived from the full key list and the
                                ' collection's separator, so it depends on whether other keys sit
                                ' under this one.
                                Dim IsFld As Boolean = Library.Generals.IsFolder(Keys, Selections(i), ParentClass.EstimatedSpecifications.CodeDelimitation)
                                ' The radio options limit the bulk edit: element-only skips
                                ' folders, folder-only skips elements, and the third choice
                                ' updates both.
                                If Me.rbOptionElementOnly.Checked Then
                                    If Not IsFld Then UpdateOuvrage(Selections(i), IsFld)
                                ElseIf rbOptionFolderOnly.Checked Then
                                    If IsFld Then UpdateOuvrage(Selections(i), IsFld)
                                Else
                                    UpdateOuvrage(Selections(i), IsFld)
                                End If
                            Next
                        Else
                            ' The update runs while the definition still has its old code; only
                            ' afterwards does the parent rename it to the text-box value.
                            UpdateOuvrage(mEstimatedSpec, Me.IsFolder())
                            If mEstimatedSpec.Code <> txtCode.Text Then
                                mEstimatedSpec.Parent.ChangeCode(mEstimatedSpec.Code, txtCode.Text)
                            End If
                        End If
                    Case frmIProperty.enMode.Add
                        ' The new definition is created from the typed code with no second
                        ' argument before it is added to the collection.
                        mEstimatedSpec = New EstimatedSpecificationDefinition(ParentClass, txtCode.Text, Nothing)
                        If Me.mEstimatedSpec Is Nothing Then Throw New Library.ExceptionTranslated(Translation.Errors.ErrorOnAdd)
                        ParentClass.EstimatedSpecifications.Add(mEstimatedSpec)
                        ' Re-reads the definition from the collection by its code, so later calls
                        ' work on the instance the collection holds.
                        mEstimatedSpec = ParentClass.EstimatedSpecifications(mEstimatedSpec.Code)
                        ' Switching to Edit means that if a later step throws and the close is
                        ' cancelled, pressing OK again goes through the Edit branch instead of
                        ' adding the code a second time.
                        Me.Mode = frmIProperty.enMode.Edit
                        ParentClass.Undo.AddGroupe(GeneralsMat.Translator.Translate(Translation.Undo.adding))
                        ParentClass.Generalities.SavePriceInUndo()
                        ' The undo row stores the new code and its row data, so undoing the add
                        ' knows which entry to remove.
                        ParentClass.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Add, TableOfSaleEstimates.Name.EstimatedSpecifications, mEstimatedSpec.Code, mEstimatedSpec.GetRow))
                        UpdateOuvrage(mEstimatedSpec, Me.IsFolder())
                    Case frmIProperty.enMode.Filter, frmIProperty.enMode.Deselection
                        Dim CodesEstimatedSpecifications As List(Of String)
                        ' The filter set is built on the columns of the specification table and is
                        ' disposed at End Using, including on the early Exit Sub.
                        Using Filtres As New Library.FiltersDefinition(CType(ParentClass.EstimatedSpecifications.sData, Library.ITable).Columns)
                            If Me.lblTitle.CheckedBox Then Filtres.Add("Title", Me.txtTitle.Text)
                            If Me.lblCodeLibrary.CheckedBox Then Filtres.Add("CodeLibrary", txtCodeLibrary.Text)
                            If Me.lblReference.CheckedBox Then Filtres.Add("Reference", Me.txtReference.Text)
                            ' The unit filter uses the Unit value of the dimension unit selected
                            ' in lvUnite, not the control's text.
                            If Me.lblUnit.CheckedBox Then Filtres.Add("Unit", ParentClass.Dimensions.Units(CType(Me.lvUnite, Library.ControlToView).SelectedNode).Unit)
                            If Me.chkHidden.CheckedBox Then Filtres.Add("Hidden", chkHidden.Checked)
                            If Me.chkHiddenCode.CheckedBox Then Filtres.Add("HiddenCode", chkHiddenCode.Checked)
                            If Me.chkHiddenPrice.CheckedBox Then Filtres.Add("HiddenPrice", chkHiddenPrice.Checked)
                            If Me.chkHiddenQty.CheckedBox Then Filtres.Add("HiddenQty", chkHiddenQty.Checked)
                            If rtfDescription.CheckedBox Then Filtres.Add("Description", rtfDescription.Rtf)

                            ' Building-contract criteria are added only when the estimate has a
                            ' building contract.
                            If ParentClass.BuildingContract IsNot Nothing Then
                                If Me.lblBuildingContractCodeAffected.CheckedBox Then Filtres.Add("BuildingContract_CodeAffected", Me.txtBuildingContractCodeAffected.Text)
                                If Me.lblBuildingContractTitle.CheckedBox Then Filtres.Add("BuildingContract_Title", Me.txtBuildingContractTitle.Text)
                                If rtfBuildingContractDescription.CheckedBox Then Filtres.Add("BuildingContract_Description", rtfBuildingContractDescription.Rtf)
                                If Me.lblBuildingContractPonderation.CheckedBox Then Filtres.Add("BuildingContract_Weighting", Me.numBuildingContractPonderation.Value)
                                If Me.chkBuildingContractReserved.CheckedBox Then Filtres.Add("BuildingContract_Reserved", chkBuildingContractReserved.Checked)
                                If Me.chkBuildingContractClosesCovered.CheckedBox Then Filtres.Add("BuildingContract_ClosesCovered", chkBuildingContractClosesCovered.Checked)

                                If Me.chkBuildingContractHidden.CheckedBox Then Filtres.Add("BuildingContract_Hidden", chkBuildingContractHidden.Checked)
                                If Me.chkBuildingContractHiddenCode.CheckedBox Then Filtres.Add("BuildingContract_HiddenCode", chkBuildingContractHiddenCode.Checked)
                                If Me.chkBuildingContractHiddenPrice.CheckedBox Then Filtres.Add("BuildingContract_HiddenPrice", chkBuildingContractHiddenPrice.Checked)
                                If Me.chkBuildingContractHiddenQty.CheckedBox Then Filtres.Add("BuildingContract_HiddenQty", chkBuildingContractHiddenQty.Checked)
                            End If

                            ' The same filter set is handed to pdPrice, between the
                            ' building-contract and quantity entries.
                            pdPrice.GetFiltre(Filtres)

                            If Me.lblFormula.CheckedBox Then Filtres.Add("Formula", txtFormula.Text)
                            If Me.lblQuantity.CheckedBox Then Filtres.Add("Quantity", numQuantity.Value)
                            If Me.lblMultiple.CheckedBox Then Filtres.Add("Quantity_Multiple", numMultiple.Value)
                            If Me.lblQuantityTotal.CheckedBox Then Filtres.Add("Quantity_Total", numQuantityTotal.Value)
                            ' When no field is checked the list starts empty, so any link-table
                            ' criteria below start from no codes.
                            If Filtres.Count = 0 Then
                                CodesEstimatedSpecifications = New List(Of String)
                            Else
                                CodesEstimatedSpecifications = New List(Of String)(CType(ParentClass, SaleEstimates_Class).EstimatedSpecifications.GetKeys(Filtres))
                                ' Field criteria that match nothing end the handler without
                                ' touching Selections; e.Cancel stays unset, so the form still
                                ' closes.
                                If CodesEstimatedSpecifications.Count = 0 Then Exit Sub
                            End If
                        End Using
                        ' The full key list is read once and shared by every lookup and merge
                        ' below.
                        Dim AllKeys As String() = ParentClass.EstimatedSpecifications.Keys

                        If Me.Articles.CheckedBox Then
                            Dim CodesWorks As New List(Of String)
                            Dim CodesArticles As New List(Of String)
                            Dim CodesUsed As New List(Of String)
                            If Me.Articles.Count > 0 Then
                                For i As Int32 = 0 To Me.Articles.Count - 1
                                    ' Entries marked "O" are looked up in the works link table;
                                    ' all others go to the articles link table.
                                    If Me.Articles(i) = "O" Then CodesUsed.Add(Me.Articles.Code(i))
                                Next
                                ' Each lookup runs only when its list gained codes; otherwise
                                ' CodesWorks stays empty.
                                If CodesUsed.Count > 0 Then CodesWorks = Me.Selection_GetCodesFrom(AllKeys, ParentClass.EstimatedSpecifications.sDataWorksLink, False, "CodeWork", (Me.btArticleTypeSelect.Tag = 0), CodesUsed)
                                CodesUsed = New List(Of String)
                                For i As Int32 = 0 To Me.Articles.Count - 1
                                    If Me.Articles(i) <> "O" Then CodesUsed.Add(Me.Articles.Code(i))
                                Next
                                If CodesUsed.Count > 0 Then CodesArticles = Me.Selection_GetCodesFrom(AllKeys, ParentClass.EstimatedSpecifications.sDataArticlesLink, False, "CodeArticle", (Me.btArticleTypeSelect.Tag = 0), CodesUsed)
                            Else
                                ' With no article listed, both link tables are queried with an
                                ' empty code list.
                                CodesWorks = Me.Selection_GetCodesFrom(AllKeys, ParentClass.EstimatedSpecifications.sDataWorksLink, False, "CodeWork", (Me.btArticleTypeSelect.Tag = 0), CodesUsed)
                                CodesArticles = Me.Selection_GetCodesFrom(AllKeys, ParentClass.EstimatedSpecifications.sDataArticlesLink, False, "CodeArticle", (Me.btArticleTypeSelect.Tag = 0), CodesUsed)
                            End If

                            ' When works gave nothing, the article result is used as it stands.
                            ' When both lists have codes, btArticleTypeSelect.Tag = 0 unions them,
                            ' and any other value intersects them.
                            If CodesWorks.Count = 0 Then
                                CodesWorks = CodesArticles
                            ElseIf CodesArticles.Count <> 0 Then
                                If Me.btArticleTypeSelect.Tag = 0 Then
                                    ' Union example: works [A, B] and articles [B, C] give [A, B,
                                    ' C], with B kept once.
                                    For i As Int32 = 0 To CodesArticles.Count - 1
                                        If Not CodesWorks.Contains(CodesArticles(i)) Then CodesWorks.Add(CodesArticles(i))
                                    Next
                                Else
                                    ' Intersection example: works [A, B] and articles [B, C] give
                                    ' [B]. The index advances only when an item is kept, because
                                    ' RemoveAt shifts later items down.
                                    Dim i As Int32 = 0
                                    While i < CodesWorks.Count
                                        If CodesArticles.Contains(CodesWorks(i)) Then
                                            i += 1
                                        Else
                                            CodesWorks.RemoveAt(i)
                                        End If
                                    End While
                                End If
                            End If
                            ' The combined article result is merged into
                            ' CodesEstimatedSpecifications, with btArticleCondSelect.Tag = 0
                            ' passed as the condition flag.
                            Me.Selection_MergeFilter(AllKeys, Me.btArticleCondSelect.Tag = 0, CodesEstimatedSpecifications, CodesWorks)
                        End If

                        If lwqQuantitative.CheckedBox Then
                            Dim CodesQuantityLocation As List(Of Library.KeyDefinition2) = New List(Of Library.KeyDefinition2)
                            For i As Int32 = 0 To lwqQuantitative.Count - 1
                                ' Each quantitative row becomes a quantity and location pair, so
                                ' the lookup matches both columns together.
                                CodesQuantityLocation.Add(New Library.KeyDefinition2(lwqQuantitative.CodeQuantity(i), lwqQuantitative.CodeLocation(i)))
                            Next
                            ' This overload matches on two columns, CodeQuantity and CodeLocation,
                            ' and uses the key form of the codes.
                            Dim CodesOK As List(Of String) = Selection_GetCodesFrom(AllKeys, ParentClass.EstimatedSpecifications.sDataQuantitativeLink, frmIProperty.TypeUseCode.Key, "CodeQuantity", "CodeLocation", (btQuantityTypeSelect.Tag = 0), CodesQuantityLocation)
                            Selection_MergeFilter(AllKeys, btQuantityCondSelect.Tag = 0, CodesEstimatedSpecifications, CodesOK)
                            CodesQuantityLocation.Clear()
                        End If

                        If Me.Contractors.CheckedBox Then
                            ' Every listed contractor code is used, with no type split like the
                            ' one for articles.
                            Dim list As New List(Of String)
                            For i As Int32 = 0 To Contractors.Count - 1
                                list.Add(Contractors.Code(i))
                            Next
                            ' The contractor link table is matched on CodeContractor, and
                            ' btContractorTypeSelect.Tag = 0 is passed as the type flag.
                            Dim codesOK As List(Of String) = Selection_GetCodesFrom(AllKeys, ParentClass.EstimatedSpecifications.sDataContractorsLink, False, "CodeContractor", (btContractorTypeSelect.Tag = 0), list)
                            Selection_MergeFilter(AllKeys, btContractorCondSelect.Tag = 0, CodesEstimatedSpecifications, codesOK)
                            list.Clear()
                        End If

                        If Me.TechnicalSpecification.CheckedBox Then
                            ' Technical specifications follow the same collect, look up and merge
                            ' steps as contractors.
                            Dim list As New List(Of String)
                            For i As Int32 = 0 To TechnicalSpecification.Count - 1
                                list.Add(TechnicalSpecification.Code(i))
                            Next
                            Dim codesOK As List(Of String) = Selection_GetCodesFrom(AllKeys, ParentClass.EstimatedSpecifications.sDataTechnicalSpecificationsLink, False, "CodeTechnicalSpecification", (btTechnicalSpecificationTypeSelect.Tag = 0), list)
                            Selection_MergeFilter(AllKeys, btTechnicalSpecificationCondSelect.Tag = 0, CodesEstimatedSpecifications, codesOK)
                            list.Clear()
                        End If

                        ' Selections change only when at least one code remains after all merges.
                        If Not CodesEstimatedSpecifications Is Nothing AndAlso CodesEstimatedSpecifications.Count > 0 Then
                            ' Selection_ApplyOption is given the result before it is applied, in
                            ' both Filter and Deselection.
                            Selection_ApplyOption(AllKeys, CodesEstimatedSpecifications)
                            If Me.Mode = frmIProperty.enMode.Filter Then
                                ' Filter adds the codes to the shared Selections; Deselection
                                ' removes them.
                                ParentClass.EstimatedSpecifications.Selections.Add(CodesEstimatedSpecifications.ToArray)
                            Else
                                ParentClass.EstimatedSpecifications.Selections.Remove(CodesEstimatedSpecifications.ToArray)
                            End If
                        End If
                End Select
            Catch ex As Exception
                ' The error is shown against this form, and setting Cancel keeps the dialog open
                ' with its entries intact.
                GeneralsMat.SendMessageBox(Me, MsgBoxStyle.Exclamation, ex)
                e.Cancel = True
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Looks up the definition by code and forwards it to the overload that takes the definition,
    ''' which the bulk edit loop relies on.
    ''' </summary>
    Private Sub UpdateOuvrage(ByVal Code As String, ByVal IsFolder As Boolean)
        UpdateOuvrage(ParentClass.EstimatedSpecifications(Code), IsFolder)
    End Sub

End Class
