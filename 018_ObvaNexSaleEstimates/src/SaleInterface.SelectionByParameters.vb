' Opens a property form for the row selected in the currently active table view, either so the
' user can select items by parameters or so they can enquire about the items already selected. The
' method branches on ToolChecked. Each table case runs the same steps on its own view, collection
' and form type. First a guard checks the view's selection count. Then the form is built in the
' chosen mode and loaded with the element found under the view's SelectedNode key. The form is
' shown modally and then disposed. Last, the view's OnSelections_Changed is raised. Errors are
' reported through SendMessageBox rather than passed to the caller.
Imports ObvaNex.Library
Imports ObvaNex.Library.Translation

Partial Public Class SaleInterface
    Inherits System.Windows.Forms.UserControl

#Region "Alert functions"

    ''' <summary>
    ''' InSelection True opens the form in selection mode and False opens it in enquiry mode. The
    ''' flag also chooses which guard applies: selection mode is refused when every item is already
    ''' selected, and enquiry mode is refused when nothing is selected. The method returns nothing;
    ''' its effects are the dialog, a refreshed view and the selections-changed notification.
    ''' </summary>
    Public Sub ShowSelectionByParameters(ByVal InSelection As Boolean)

        ' This outer handler catches anything the per-case handlers do not, such as failures in
        ' the Generals overload, in building a form, or in the guards themselves, and shows them
        ' as an exclamation message.
        Try
            ' ToolChecked holds the table that is currently active. Every case below pairs that
            ' table with its own view (the cv fields), its collection on mSaleEstimates and its
            ' form class.
            Select Case ToolChecked
                Case TableOfSaleEstimates.Name.Generals
                    ' General data is handled by the overload, which receives the estimates object
                    ' and the gdDetails grid. No count guard or form handling happens in this
                    ' method for it.
                    Me.ShowSelectionByParameters(mSaleEstimates, gdDetails, InSelection)
                Case TableOfSaleEstimates.Name.Quantitative
                    ' In selection mode, if the selection count equals the item count (for example
                    ' 7 of 7), there is nothing left to choose. The user is told so, and the
                    ' method returns before any form is created, so there is nothing to close or
                    ' dispose.
                    If InSelection Then
                        If cvQuantitative.Selections.Count = cvQuantitative.Data.Count Then
                            Call SendMessageBox(mSaleEstimates, MsgBoxStyle.Information, Message.CannotSelectAllClassCollection)
                            Exit Sub
                        End If
                    Else
                        ' In enquiry mode, a count of zero means there is nothing to enquire
                        ' about. The method returns with an information message and opens no form.
                        If cvQuantitative.Selections.Count = 0 Then
                            Call SendMessageBox(mSaleEstimates, MsgBoxStyle.Information, Message.SelectNothingClassCollection)
                            Exit Sub
                        End If
                    End If
                    Dim frm As frmQuantity
                    If InSelection Then
                        ' The form receives the estimates object and the mode constant. Only the
                        ' mode and the title suffix differ between the two branches.
                        frm = New frmQuantity(mSaleEstimates, frmIProperty.enMode.modeSelection, False)
                        ' The translated mode label is appended to the form's own caption after "
                        ' - ", so the title shows which mode is active.
                        frm.Text = frm.Text & " - " & Translator.Translate(Message.modeSelection)
                    Else
                        frm = New frmQuantity(mSaleEstimates, frmIProperty.enMode.modeEnquiry, False)
                        frm.Text = frm.Text & " - " & Translator.Translate(Message.modeEnquiry)
                    End If
                    ' The form is closed and disposed after this inner Try rather than inside it.
                    ' That way the form is released both when the dialog runs normally and when
                    ' loading the element throws.
                    Try
                        ' The element is looked up by the view's SelectedNode key. Using disposes
                        ' it when the block ends, including when the Throw below leaves the block.
                        ' If the lookup yields Nothing, Using skips disposal and the explicit
                        ' check raises a translated NotAssigned_ error naming mElement, which the
                        ' Catch below reports.
                        Using mElement As QuantityDefinition = mSaleEstimates.Quantitative.Item(cvQuantitative.SelectedNode)
                            If mElement Is Nothing Then Throw New ExceptionTranslated(Message.NotAssigned_, "mElement")
                            ' The element's values are loaded into the form first. The check-box
                            ' and option display setup follows, and all of this happens before
                            ' ShowDialog, so the modal dialog opens already populated.
                            frm.SetValues(mElement, True)
                            frm.SetCheckedBoxShow()
                            frm.ShowOption()
                            ' ShowDialog blocks until the user closes the form, so the refresh and
                            ' the disposal below only happen after the dialog is dismissed.
                            If frm.ShowDialog() = Windows.Forms.DialogResult.OK Then

                            End If
                        End Using
                        ' The view is refreshed only when no exception occurred. After a failure
                        ' the Catch runs instead, and the view keeps its previous display until
                        ' the selection notification below.
                        cvQuantitative.Refresh()
                    Catch e As Exception
                        ' The failure is reported as an exclamation message, and execution falls
                        ' through to the form cleanup instead of leaving the method.
                        Call SendMessageBox(mSaleEstimates, MsgBoxStyle.Exclamation, e)
                    End Try
                    ' Closing and then disposing releases the form's window resources. Setting the
                    ' variable to Nothing drops the last local reference before the notification.
                    frm.Close()
                    frm.Dispose()
                    frm = Nothing

                    ' The selections-changed notification is raised whatever the dialog result. It
                    ' is raised even when the inner handler caught an error, so listeners always
                    ' re-read the view's selections after the form has gone.
                    cvQuantitative.OnSelections_Changed()
                ' Locations follow the same guard, form, lookup, cleanup and notify sequence. The
                ' view is cvLocations, the collection is mSaleEstimates.Locations and the form is
                ' frmLocation.
                Case TableOfSaleEstimates.Name.Locations
                    If InSelection Then
                        ' The total here is the number of entries in cvLocations.Data. Selecting
                        ' when all of them are already selected is refused.
                        If cvLocations.Selections.Count = cvLocations.Data.Count Then
                            Call SendMessageBox(mSaleEstimates, MsgBoxStyle.Information, Message.CannotSelectAllClassCollection)
                            Exit Sub
                        End If
                    Else
                        If cvLocations.Selections.Count = 0 Then
                            Call SendMessageBox(mSaleEstimates, MsgBoxStyle.Information, Message.SelectNothingClassCollection)
                            Exit Sub
                        End If
                    End If
                    Dim frm As frmLocation
                    If InSelection Then
                        frm = New frmLocation(mSaleEstimates, frmIProperty.enMode.modeSelection, False)
                        frm.Text = frm.Text & " - " & Translator.Translate(Message.modeSelection)
                    Else
                        frm = New frmLocation(mSaleEstimates, frmIProperty.enMode.modeEnquiry, False)
                        frm.Text = frm.Text & " - " & Translator.Translate(Message.modeEnquiry)
                    End If
                    Try
                        Using mElement As LocationDefinition = mSaleEstimates.Locations.Item(cvLocations.SelectedNode)
                            If mElement Is Nothing Then Throw New ExceptionTranslated(Message.NotAssigned_, "mElement")
                            frm.SetValues(mElement, True)
                            frm.SetCheckedBoxShow()
                            frm.ShowOption()
                            If frm.ShowDialog() = Windows.Forms.DialogResult.OK Then

                            End If
                        End Using
                        cvLocations.Refresh()
                    Catch e As Exception
                        Call SendMessageBox(mSaleEstimates, MsgBoxStyle.Exclamation, e)
                    End Try
                    frm.Close()
                    frm.Dispose()
                    frm = Nothing
                    cvLocations.OnSelections_Changed()
                ' Estimated specifications repeat the pattern with cvEstimatedSpecs, the
                ' EstimatedSpecifications collection and frmEstimatedSpecification.
                Case TableOfSaleEstimates.Name.EstimatedSpecifications
                    If InSelection Then
                        If cvEstimatedSpecs.Selections.Count = cvEstimatedSpecs.Data.Count Then
                            Call SendMessageBox(mSaleEstimates, MsgBoxStyle.Information, Message.CannotSelectAllClassCollection)
                            Exit Sub
                        End If
                    Else
                        If cvEstimatedSpecs.Selections.Count = 0 Then
                            Call SendMessageBox(mSaleEstimates, MsgBoxStyle.Information, Message.SelectNothingClassCollection)
                            Exit Sub
                        End If
                    End If
                    Dim frm As frmEstimatedSpecification
                    If InSelection Then
                        frm = New frmEstimatedSpecification(mSaleEstimates, frmIProperty.enMode.modeSelection, False)
                        frm.Text = frm.Text & " - " & Translator.Translate(Message.modeSelection)
                    Else
                        frm = New frmEstimatedSpecification(mSaleEstimates, frmIProperty.enMode.modeEnquiry, False)
                        frm.Text = frm.Text & " - " & Translator.Translate(Message.modeEnquiry)
                    End If
                    Try
                        Using mElement As EstimatedSpecificationDefinition = mSaleEstimates.EstimatedSpecifications.Item(cvEstimatedSpecs.SelectedNode)
                            If mElement Is Nothing Then Throw New ExceptionTranslated(Message.NotAssigned_, "mElement")
                            frm.SetValues(mElement, True)
                            frm.SetCheckedBoxShow()
                            frm.ShowOption()
                            If frm.ShowDialog() = Windows.Forms.DialogResult.OK Then

                            End If
                        End Using
                        cvEstimatedSpecs.Refresh()
                    Catch e As Exception
                        Call SendMessageBox(mSaleEstimates, MsgBoxStyle.Exclamation, e)
                    End Try
                    frm.Close()
                    frm.Dispose()
                    frm = Nothing
                    cvEstimatedSpecs.OnSelections_Changed()
                ' Articles repeat the pattern with cvArticles, the Articles collection and
                ' frmArticle.
                Case TableOfSaleEstimates.Name.Articles
                    If InSelection Then
                        If cvArticles.Selections.Count = cvArticles.Data.Count Then
                            Call SendMessageBox(mSaleEstimates, MsgBoxStyle.Information, Message.CannotSelectAllClassCollection)
                            Exit Sub
                        End If
                    Else
                        If cvArticles.Selections.Count = 0 Then
                            Call SendMessageBox(mSaleEstimates, MsgBoxStyle.Information, Message.SelectNothingClassCollection)
                            Exit Sub
                        End If
                    End If
                    Dim frm As frmArticle
                    If InSelection Then
                        frm = New frmArticle(mSaleEstimates, frmIProperty.enMode.modeSelection, False)
                        frm.Text = frm.Text & " - " & Translator.Translate(Message.modeSelection)
                    Else
                        frm = New frmArticle(mSaleEstimates, frmIProperty.enMode.modeEnquiry, False)
                        frm.Text = frm.Text & " - " & Translator.Translate(Message.modeEnquiry)
                    End If
                    Try
                        Using mElement As ArticleDefinition = mSaleEstimates.Articles.Item(cvArticles.SelectedNode)
                            If mElement Is Nothing Then Throw New ExceptionTranslated(Message.NotAssigned_, "mElement")
                            frm.SetValues(mElement, True)
                            frm.SetCheckedBoxShow()
                            frm.ShowOption()
                            If frm.ShowDialog() = Windows.Forms.DialogResult.OK Then

                            End If
                        End Using
                        cvArticles.Refresh()
                    Catch e As Exception
                        Call SendMessageBox(mSaleEstimates, MsgBoxStyle.Exclamation, e)
                    End Try
                    frm.Close()
                    frm.Dispose()
                    frm = Nothing
                    cvArticles.OnSelections_Changed()
                ' Building contract lines repeat the pattern. The guard's total comes from a
                ' different source, and the element type is BuildingContract_Line.
                Case TableOfSaleEstimates.Name.BuildingContract
                    If InSelection Then
                        ' The total used for this view is the length of the key array from
                        ' GetKeys, not a Data count. Selection is refused when, for example, 4
                        ' selected items match 4 keys.
                        If cvBuildingContract.Selections.Count = cvBuildingContract.GetKeys.Length Then
                            Call SendMessageBox(mSaleEstimates, MsgBoxStyle.Information, Message.CannotSelectAllClassCollection)
                            Exit Sub
                        End If
                    Else
                        If cvBuildingContract.Selections.Count = 0 Then
                            Call SendMessageBox(mSaleEstimates, MsgBoxStyle.Information, Message.SelectNothingClassCollection)
                            Exit Sub
                        End If
                    End If
                    Dim frm As frmBuildingContract
                    If InSelection Then
                        frm = New frmBuildingContract(mSaleEstimates, frmIProperty.enMode.modeSelection, False)
                        frm.Text = frm.Text & " - " & Translator.Translate(Message.modeSelection)
                    Else
                        frm = New frmBuildingContract(mSaleEstimates, frmIProperty.enMode.modeEnquiry, False)
                        frm.Text = frm.Text & " - " & Translator.Translate(Message.modeEnquiry)
                    End If
                    Try
                        ' The line is fetched from mSaleEstimates.BuildingContract using the
                        ' selected node key, the same way the other tables use their own keys.
                        Using mElement As BuildingContract_Line = mSaleEstimates.BuildingContract.Item(cvBuildingContract.SelectedNode)
                            If mElement Is Nothing Then Throw New ExceptionTranslated(Message.NotAssigned_, "mElement")
                            frm.SetValues(mElement, True)
                            frm.SetCheckedBoxShow()
                            frm.ShowOption()
                            If frm.ShowDialog() = Windows.Forms.DialogResult.OK Then

                            End If
                        End Using
                        cvBuildingContract.Refresh()
                    Catch e As Exception
                        Call SendMessageBox(mSaleEstimates, MsgBoxStyle.Exclamation, e)
                    End Try
                    frm.Close()
                    frm.Dispose()
                    frm = Nothing
                    cvBuildingContract.OnSelections_Changed()
                ' Technical specifications repeat the pattern with cvTechnicalSpecification, the
                ' TechnicalSpecifications collection and frmTechnicalSpecification.
                Case TableOfSaleEstimates.Name.TechnicalSpecifications
                    If InSelection Then
                        If cvTechnicalSpecification.Selections.Count = cvTechnicalSpecification.Data.Count Then
                            Call SendMessageBox(mSaleEstimates, MsgBoxStyle.Information, Message.CannotSelectAllClassCollection)
                            Exit Sub
                        End If
                    Else
                        If cvTechnicalSpecification.Selections.Count = 0 Then
                            Call SendMessageBox(mSaleEstimates, MsgBoxStyle.Information, Message.SelectNothingClassCollection)
                            Exit Sub
                        End If
                    End If
                    Dim frm As frmTechnicalSpecification
                    If InSelection Then
                        frm = New frmTechnicalSpecification(mSaleEstimates, frmIProperty.enMode.modeSelection, False)
                        frm.Text = frm.Text & " - " & Translator.Translate(Message.modeSelection)
                    Else
                        frm = New frmTechnicalSpecification(mSaleEstimates, frmIProperty.enMode.modeEnquiry, False)
                        frm.Text = frm.Text & " - " & Translator.Translate(Message.modeEnquiry)
                    End If
                    Try
                        Using mElement As TechnicalSpecificationDefinition = mSaleEstimates.TechnicalSpecifications.Item(cvTechnicalSpecification.SelectedNode)
                            If mElement Is Nothing Then Throw New ExceptionTranslated(Message.NotAssigned_, "mElement")
                            frm.SetValues(mElement, True)
                            frm.SetCheckedBoxShow()
                            frm.ShowOption()
                            If frm.ShowDialog() = Windows.Forms.DialogResult.OK Then

                            End If
                        End Using
                        cvTechnicalSpecification.Refresh()
                    Catch e As Exception
                        Call SendMessageBox(mSaleEstimates, MsgBoxStyle.Exclamation, e)
                    End Try
                    frm.Close()
                    frm.Dispose()
                    frm = Nothing
                    cvTechnicalSpecification.OnSelections_Changed()
                ' Contractors repeat the pattern with cvContractors, the Contractors collection
                ' and frmContractor.
                Case TableOfSaleEstimates.Name.Contractors
                    If InSelection Then
                        If cvContractors.Selections.Count = cvContractors.Data.Count Then
                            Call SendMessageBox(mSaleEstimates, MsgBoxStyle.Information, Message.CannotSelectAllClassCollection)
                            Exit Sub
                        End If
                    Else
                        If cvContractors.Selections.Count = 0 Then
                            Call SendMessageBox(mSaleEstimates, MsgBoxStyle.Information, Message.SelectNothingClassCollection)
                            Exit Sub
                        End If
                    End If
                    Dim frm As frmContractor
                    If InSelection Then
                        frm = New frmContractor(mSaleEstimates, frmIProperty.enMode.modeSelection, False)
                        frm.Text = frm.Text & " - " & Translator.Translate(Message.modeSelection)
                    Else
                        frm = New frmContractor(mSaleEstimates, frmIProperty.enMode.modeEnquiry, False)
                        frm.Text = frm.Text & " - " & Translator.Translate(Message.modeEnquiry)
                    End If
                    Try
                        Using mElement As ContractorDefinition = mSaleEstimates.Contractors.Item(cvContractors.SelectedNode)
                            If mElement Is Nothing Then Throw New ExceptionTranslated(Message.NotAssigned_, "mElement")
                            frm.SetValues(mElement, True)
                            frm.SetCheckedBoxShow()
                            frm.ShowOption()
                            If frm.ShowDialog() = Windows.Forms.DialogResult.OK Then

                            End If
                        End Using
                        cvContractors.Refresh()
                    Catch e As Exception
                        Call SendMessageBox(mSaleEstimates, MsgBoxStyle.Exclamation, e)
                    End Try
                    frm.Close()
                    frm.Dispose()
                    frm = Nothing
                    cvContractors.OnSelections_Changed()
                ' The dimensions view holds two kinds of node. After the shared count guard, the
                ' selected key decides which form and which lookup are used.
                Case TableOfSaleEstimates.Name.Dimensions
                    If InSelection Then
                        If cvDimensions.Selections.Count = cvDimensions.Data.Count Then
                            Call SendMessageBox(mSaleEstimates, MsgBoxStyle.Information, Message.CannotSelectAllClassCollection)
                            Exit Sub
                        End If
                    Else
                        If cvDimensions.Selections.Count = 0 Then
                            Call SendMessageBox(mSaleEstimates, MsgBoxStyle.Information, Message.SelectNothingClassCollection)
                            Exit Sub
                        End If
                    End If
                    ' InStr returns the 1-based position of the delimiter, or 0 when it is absent.
                    ' So any key containing the delimiter, even as its first character, goes down
                    ' the unit branch, and all other keys go down the dimension branch.
                    If InStr(cvDimensions.SelectedNode, mSaleEstimates.Dimensions.sData.CodeDelimitation) > 0 Then
                        Dim frm As frmUnit
                        If InSelection Then
                            ' Unlike the other forms, the unit and dimension forms are constructed
                            ' with only the estimates object and the mode.
                            frm = New frmUnit(mSaleEstimates, frmIProperty.enMode.modeSelection)
                            frm.Text = frm.Text & " - " & Translator.Translate(Message.modeSelection)
                        Else
                            frm = New frmUnit(mSaleEstimates, frmIProperty.enMode.modeEnquiry)
                            frm.Text = frm.Text & " - " & Translator.Translate(Message.modeEnquiry)
                        End If
                        Try
                            ' Units are resolved through Dimensions.Units with the full selected
                            ' key, delimiter included, rather than through Dimensions.Item.
                            Using mElement As UnitDefinition = mSaleEstimates.Dimensions.Units(cvDimensions.SelectedNode)
                                If mElement Is Nothing Then Throw New ExceptionTranslated(Message.NotAssigned_, "mElement")
                                frm.SetValues(mElement, True)
                                frm.SetCheckedBoxShow()
                                frm.ShowOption()
                                If frm.ShowDialog() = Windows.Forms.DialogResult.OK Then

                                End If
                            End Using
                            ' Each branch refreshes cvDimensions after its own dialog. The refresh
                            ' is skipped when that branch's handler caught an error.
                            cvDimensions.Refresh()
                        Catch e As Exception
                            Call SendMessageBox(mSaleEstimates, MsgBoxStyle.Exclamation, e)
                        End Try
                        ' Each branch disposes its own form variable. Both variables are named frm
                        ' but are scoped to their If block, so they do not clash.
                        frm.Close()
                        frm.Dispose()
                        frm = Nothing
                    Else
                        Dim frm As frmDimension
                        If InSelection Then
                            frm = New frmDimension(mSaleEstimates, frmIProperty.enMode.modeSelection)
                            frm.Text = frm.Text & " - " & Translator.Translate(Message.modeSelection)
                        Else
                            frm = New frmDimension(mSaleEstimates, frmIProperty.enMode.modeEnquiry)
                            frm.Text = frm.Text & " - " & Translator.Translate(Message.modeEnquiry)
                        End If
                        Try
                            ' Keys without the delimiter are looked up as dimensions through
                            ' Dimensions.Item and edited in frmDimension.
                            Using mElement As DimensionDefinition = mSaleEstimates.Dimensions.Item(cvDimensions.SelectedNode)
                                If mElement Is Nothing Then Throw New ExceptionTranslated(Message.NotAssigned_, "mElement")
                                frm.SetValues(mElement, True)
                                frm.SetCheckedBoxShow()
                                frm.ShowOption()
                                If frm.ShowDialog() = Windows.Forms.DialogResult.OK Then

                                End If
                            End Using
                            cvDimensions.Refresh()
                        Catch e As Exception
                            Call SendMessageBox(mSaleEstimates, MsgBoxStyle.Exclamation, e)
                        End Try
                        frm.Close()
                        frm.Dispose()
                        frm = Nothing
                    End If

                    ' The notification is raised once, after whichever branch ran, and regardless
                    ' of that branch's result.
                    cvDimensions.OnSelections_Changed()
                ' VAT has no selection-by-parameters form. Instead of opening anything, a new
                ' exception carrying a fixed message is shown with critical style.
                Case TableOfSaleEstimates.Name.VAT
                    Dim e As New Exception("Undisponible function for this type")
                    Call SendMessageBox(mSaleEstimates, MsgBoxStyle.Critical, e)
                ' Any ToolChecked value not matched above is reported the same way, with critical
                ' style and a fixed message, and no view is touched.
                Case Else
                    Dim e As New Exception("Undetermined Tool")
                    Call SendMessageBox(mSaleEstimates, MsgBoxStyle.Critical, e)
            End Select
        Catch e As Exception
            ' Exceptions reaching this point have escaped the per-case handlers. They are reported
            ' with exclamation style, and nothing is re-thrown to the caller.
            Call SendMessageBox(mSaleEstimates, MsgBoxStyle.Exclamation, e)
        End Try
    End Sub

#End Region

End Class
