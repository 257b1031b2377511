' Context-menu and button handlers maintain four lists on the estimated-specification form:
' articles, contractors, technical specifications and the quantitative grid of quantities and
' locations. Adding goes through a frmSelectionInTree dialog filled from a ParentClass collection.
' An OK result takes an existing entry, while a Retry result either imports an entry from the
' ParentClass.Materials library or creates a new quantity or location. Modify handlers pass the
' row's code to a ParentClass Show method and reload the row from the code it returns. The
' handlers end with ActifInactifControls, SetMenu or both, so the states of controls and menu
' items follow the changed lists.
Imports ObvaNex.Library
Imports ObvaNex.Materials.General



Partial Friend Class frmEstimatedSpecification
    Inherits frmIProperty

#Region "fonctions de la page de propriétés"
    ''' <summary>
    ''' Removes the selected article row. On Error Resume Next makes any failure inside Remove be
    ''' ignored, so the two refresh calls still run afterwards. The Count check only skips the work
    ''' when the list is empty.
    ''' </summary>
    Private Sub mnuArticleRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuArticleRemove.Click
        On Error Resume Next
        If Articles.Count = 0 Then Exit Sub
        Articles.Remove(Articles.SelectedIndex)
        ActifInactifControls()
        SetMenu()
    End Sub

    ''' <summary>
    ''' Reopens the selected row's source entry, then copies its code, title, unit and purchase
    ''' price back into the row. The reload uses the code returned by the Show call, so if the code
    ''' is changed there, the row takes the new code. A Nothing result leaves the row as it was, and
    ''' errors are ignored throughout.
    ''' </summary>
    Private Sub mnuArticleModify_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuArticleModify.Click
        On Error Resume Next
        Dim sCode As String

        If Articles.SelectedIndex < 0 Then Exit Sub
        sCode = Articles.Code(Articles.SelectedIndex)
        If Len(sCode) = 0 Then Exit Sub
        ' A row whose default value is "O" is treated as a sub-work line and resolved through
        ' EstimatedSpecifications. Every other row is resolved as an article through
        ' ParentClass.Articles.
        If Articles(Articles.SelectedIndex) = "O" Then
            sCode = ParentClass.EstimatedSpecifications.ShowLine(sCode)
            Using objS As SubWorkDefinition = ParentClass.EstimatedSpecifications.SubWork(sCode)
                If Not (objS Is Nothing) Then
                    Articles.Code(Articles.SelectedIndex) = objS.Code
                    Articles.Title(Articles.SelectedIndex) = objS.Title
                    Articles.Unit(Articles.SelectedIndex) = objS.Unit
                    Articles.Purchase(Articles.SelectedIndex) = objS.Price_Purchase
                End If
            End Using
        Else
            sCode = ParentClass.Articles.ShowArticle(sCode)
            ' Same four-field copy as the sub-work branch, but the definition is read from
            ' ParentClass.Articles under the code returned by ShowArticle.
            Using objA As ArticleDefinition = ParentClass.Articles(sCode)
                If Not (objA Is Nothing) Then
                    Articles.Code(Articles.SelectedIndex) = objA.Code
                    Articles.Title(Articles.SelectedIndex) = objA.Title
                    Articles.Unit(Articles.SelectedIndex) = objA.Unit
                    Articles.Purchase(Articles.SelectedIndex) = objA.Price_Purchase
                End If
            End Using
        End If
    End Sub

    ''' <summary>
    ''' SelectRowFromCursor is called as the menu opens, so the SelectedIndex read by the item
    ''' handlers is set before any item is clicked.
    ''' </summary>
    Private Sub mnuArticles_Opening(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles mnuArticles.Opening
        Articles.SelectRowFromCursor()
    End Sub

    ''' <summary>
    ''' Flips the button's Tag between 0 and 1 and swaps the image to match, so the image shown
    ''' always corresponds to the Tag. Any Tag other than 0 counts as set and is reset to 0.
    ''' </summary>
    Private Sub btArticleTypeSelect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btArticleTypeSelect.Click
        If btArticleTypeSelect.Tag = 0 Then
            btArticleTypeSelect.Tag = 1
            btArticleTypeSelect.Image = My.Resources.BtSelectionSousTable2
        Else
            btArticleTypeSelect.Tag = 0
            btArticleTypeSelect.Image = My.Resources.BtSelectionSousTable
        End If
    End Sub

    ''' <summary>
    ''' Same 0/1 toggle as the type button, using the pair of selection images that belong to the
    ''' condition state.
    ''' </summary>
    Private Sub btArticleCondSelect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btArticleCondSelect.Click
        If btArticleCondSelect.Tag = 0 Then
            btArticleCondSelect.Tag = 1
            btArticleCondSelect.Image = My.Resources.BtSelectionDifferent
        Else
            btArticleCondSelect.Tag = 0
            btArticleCondSelect.Image = My.Resources.BtSelectionEguale
        End If
    End Sub


    ''' <summary>
    ''' The changed purchase value reaches pdPrice only when the row at Index is selected. Control
    ''' states are refreshed in both cases.
    ''' </summary>
    Private Sub Contractors_SelectedPurchaseUpdated(ByVal Index As Integer) Handles Contractors.SelectedPurchaseUpdated
        If Contractors.Selected(Index) Then
            pdPrice.UpdatePurchase(Contractors.Purchase(Index))
        End If
        ActifInactifControls()
    End Sub

    ''' <summary>
    ''' Adds a contractor row. With OK, the code picked in the tree over ParentClass.Contractors is
    ''' used, and a code already in the list is refused. With Retry, a second tree over the
    ''' Materials contractor library opens, and the picked entry, along with any missing parent
    ''' paths, is imported into ParentClass.Contractors before the row is added. Any other result
    ''' leaves sCode empty, so nothing is added.
    ''' </summary>
    Private Sub mnuContractorAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuContractorAdd.Click
        Dim sCode As String = ""

        Using iDlg As New frmSelectionInTree
            With ParentClass.Contractors
                .SetToControlView(iDlg.LibraryView)
            End With
            Select Case iDlg.ShowDialog(True)
                Case System.Windows.Forms.DialogResult.OK
                    sCode = iDlg.LibraryView.SelectedNode
                    ' Duplicate found: the existing row is selected and the user is told. The jump
                    ' skips the add, but the dialog is still closed and the controls and menus are
                    ' still refreshed.
                    For i As Integer = 0 To Contractors.Count - 1
                        If Contractors.Code(i) = sCode Then
                            Contractors.SelectedIndex = i
                            SendMessageBox(Me, MsgBoxStyle.OkOnly, Translation.Message.Lib_SelectedItemAlreadyInList_N1, sCode)
                            GoTo exit_label
                        End If
                    Next i
                Case System.Windows.Forms.DialogResult.Retry
                    Using iDlg2 As New frmSelectionInTree
                        iDlg2.FolderIsSelectable = False
                        With ParentClass.Materials.Contractors
                            .SetToControlView(iDlg2.LibraryView)
                        End With
                        If iDlg2.ShowDialog(False) = System.Windows.Forms.DialogResult.OK Then
                            Using objM As Materials.ContractorDefinition = ParentClass.Materials.Contractors(iDlg2.SelectedCode)
                                ' Converts the library code to local form: the Materials delimiter
                                ' is replaced by the local one, and the result is formatted with
                                ' ParentClass.Contractors.sData.
                                sCode = objM.Code.Replace(ParentClass.Materials.Contractors.CodeDelimitation, ParentClass.Contractors.CodeDelimitation)
                                sCode = MakeFormatCode(sCode, ParentClass.Contractors.sData)
                                ' Keys is read once, before anything is imported. GetNextCode is
                                ' applied for as long as the candidate is in that snapshot, so the
                                ' imported code differs from every key it holds.
                                Dim aList() As String = ParentClass.Contractors.Keys
                                If Not (aList Is Nothing) AndAlso (aList.Length > 0) Then
                                    Do While Array.IndexOf(aList, sCode) > -1
                                        sCode = GetNextCode(sCode, ParentClass.Contractors.sData)
                                    Loop
                                End If
                                Dim sChemin As String = ""
                                Dim sCheminM As String = ""
                                Dim aCodes() As String
                                ' Builds each ancestor path of the new code one segment at a time.
                                ' With delimiter "." and code "A.B.C", the loop runs for j = 0 and
                                ' 1, giving the local paths "A" and then "A.B". Alongside,
                                ' sCheminM rebuilds the same path in Materials format so the
                                ' matching library entry can be fetched. The last segment is left
                                ' out because the entry itself is added after the loop.
                                aCodes = sCode.Split(ParentClass.Contractors.CodeDelimitation)
                                For j As Integer = 0 To aCodes.Length - 2
                                    If j = 0 Then
                                        sChemin = aCodes(j)
                                        sCheminM = MakeFormatCode(aCodes(j), ParentClass.Materials.Contractors.CodeDelimitation, ParentClass.Materials.Contractors.CodeFormat, ParentClass.Materials.Contractors.AutoResizeCodeFormat)
                                    Else
                                        sChemin = sChemin & ParentClass.Contractors.CodeDelimitation & aCodes(j)
                                        sCheminM = MakeFormatCode(sCheminM & ParentClass.Materials.Contractors.CodeDelimitation & aCodes(j), ParentClass.Materials.Contractors.CodeDelimitation, ParentClass.Materials.Contractors.CodeFormat, ParentClass.Materials.Contractors.AutoResizeCodeFormat)
                                    End If
                                    ' Only ancestors absent from the Keys snapshot are added. When
                                    ' Keys is Nothing, every ancestor is added.
                                    If aList Is Nothing OrElse Array.IndexOf(aList, sChemin) < 0 Then
                                        Using objP As Materials.ContractorDefinition = ParentClass.Materials.Contractors(sCheminM)
                                            ParentClass.Contractors.Add(sChemin, objP)
                                        End Using
                                    End If
                                Next j
                                ' The imported entry itself is added last, under the deduplicated
                                ' code and after its parents.
                                ParentClass.Contractors.Add(sCode, objM)
                            End Using
                        End If
                        iDlg2.Close()
                    End Using
            End Select
            ' Shared tail for both branches. The row is built from the local definition: its code
            ' and society, the form's current title, four zero amounts, an empty text and False.
            ' The new row is then selected by its code.
            If sCode.Length > 0 Then
                Using objC As ContractorDefinition = ParentClass.Contractors(sCode)
                    If Not objC Is Nothing Then
                        Contractors.Add(objC.Code, objC.Society, txtTitle.Text, 0, 0, 0, 0, "", False)
                    End If
                End Using
                Contractors.SelectedIndex = Contractors.IndexOf(sCode)
            End If
exit_label:

            iDlg.Close()
        End Using
        ActifInactifControls()
        SetMenu()
    End Sub

    ''' <summary>
    ''' Same removal pattern as articles: errors are ignored, then controls and menus are refreshed.
    ''' </summary>
    Private Sub mnuContractorRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuContractorRemove.Click
        On Error Resume Next
        If Contractors.Count = 0 Then Exit Sub
        Contractors.Remove(Contractors.SelectedIndex)
        ActifInactifControls()
        SetMenu()
    End Sub

    ''' <summary>
    ''' Reopens the selected contractor through ShowContractor and reloads only the code and society
    ''' from the returned code. The row's other values are left untouched.
    ''' </summary>
    Private Sub mnuContractorModify_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuContractorModify.Click
        On Error Resume Next
        Dim sCode As String
        If Contractors.SelectedIndex < 0 Then Exit Sub
        sCode = Contractors.Code(Contractors.SelectedIndex)
        If Len(sCode) = 0 Then Exit Sub
        sCode = ParentClass.Contractors.ShowContractor(sCode)
        Using objC As ContractorDefinition = ParentClass.Contractors(sCode)
            If Not (objC Is Nothing) Then
                Contractors.Code(Contractors.SelectedIndex) = objC.Code
                Contractors.Society(Contractors.SelectedIndex) = objC.Society
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Sets the row under the cursor as selected when the menu opens, so the contractor item
    ''' handlers read that SelectedIndex.
    ''' </summary>
    Private Sub mnuContractors_Opening(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles mnuContractors.Opening
        Contractors.SelectRowFromCursor()
    End Sub

    ''' <summary>
    ''' Same 0/1 Tag toggle with matching image as the article type button.
    ''' </summary>
    Private Sub btContractorTypeSelect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btContractorTypeSelect.Click
        If btContractorTypeSelect.Tag = 0 Then
            btContractorTypeSelect.Tag = 1
            btContractorTypeSelect.Image = My.Resources.BtSelectionSousTable2
        Else
            btContractorTypeSelect.Tag = 0
            btContractorTypeSelect.Image = My.Resources.BtSelectionSousTable
        End If
    End Sub

    ''' <summary>
    ''' Same 0/1 Tag toggle with matching image as the article condition button.
    ''' </summary>
    Private Sub btContractorCondSelect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btContractorCondSelect.Click
        If btContractorCondSelect.Tag = 0 Then
            btContractorCondSelect.Tag = 1
            btContractorCondSelect.Image = My.Resources.BtSelectionDifferent
        Else
            btContractorCondSelect.Tag = 0
            btContractorCondSelect.Image = My.Resources.BtSelectionEguale
        End If
    End Sub

    ''' <summary>
    ''' Same add flow as for contractors, run over the technical-specification collections. The rows
    ''' carry only code and title, and afterwards only the menus are refreshed.
    ''' </summary>
    Private Sub mnuTechnicalSpecificationAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuTechnicalSpecificationAdd.Click
        Dim sCode As String = ""

        Using iDlg As New frmSelectionInTree
            With ParentClass.TechnicalSpecifications
                .SetToControlView(iDlg.LibraryView)
            End With
            Select Case iDlg.ShowDialog(True)
                Case System.Windows.Forms.DialogResult.OK
                    sCode = iDlg.LibraryView.SelectedNode
                    ' An existing row with the same code is selected and reported, and the jump
                    ' skips the add.
                    For i As Integer = 0 To TechnicalSpecification.Count - 1
                        If TechnicalSpecification.Code(i) = sCode Then
                            TechnicalSpecification.SelectedIndex = i
                            SendMessageBox(Me, MsgBoxStyle.OkOnly, Translation.Message.Lib_SelectedItemAlreadyInList_N1, sCode)
                            GoTo exit_label
                        End If
                    Next i
                Case System.Windows.Forms.DialogResult.Retry
                    Using iDlg2 As New frmSelectionInTree
                        iDlg2.FolderIsSelectable = False
                        With ParentClass.Materials.TechnicalSpecifications
                            .SetToControlView(iDlg2.LibraryView)
                        End With
                        If iDlg2.ShowDialog(False) = System.Windows.Forms.DialogResult.OK Then
                            Using objM As Materials.TechnicalSpecificationDefinition = ParentClass.Materials.TechnicalSpecifications(iDlg2.SelectedCode)
                                ' Converts the library code to the local delimiter and format, as
                                ' in the contractor import.
                                sCode = objM.Code.Replace(ParentClass.Materials.TechnicalSpecifications.CodeDelimitation, ParentClass.TechnicalSpecifications.CodeDelimitation)
                                sCode = MakeFormatCode(sCode, ParentClass.TechnicalSpecifications.sData)
                                ' The snapshot of existing keys drives both the GetNextCode loop
                                ' and the check for missing parents below.
                                Dim aList() As String = ParentClass.TechnicalSpecifications.Keys
                                If Not (aList Is Nothing) AndAlso (aList.Length > 0) Then
                                    Do While Array.IndexOf(aList, sCode) > -1
                                        sCode = GetNextCode(sCode, ParentClass.TechnicalSpecifications.sData)
                                    Loop
                                End If
                                Dim sChemin As String = ""
                                Dim sCheminM As String = ""
                                Dim aCodes() As String
                                ' Walks the parent paths of the new code, adding each local path
                                ' that is missing, with the library entry fetched through its
                                ' Materials-formatted path.
                                aCodes = sCode.Split(ParentClass.TechnicalSpecifications.CodeDelimitation)
                                For j As Integer = 0 To aCodes.Length - 2
                                    If j = 0 Then
                                        sChemin = aCodes(j)
                                        sCheminM = MakeFormatCode(aCodes(j), ParentClass.Materials.TechnicalSpecifications.CodeDelimitation, ParentClass.Materials.TechnicalSpecifications.CodeFormat, ParentClass.Materials.TechnicalSpecifications.AutoResizeCodeFormat)
                                    Else
                                        sChemin = sChemin & ParentClass.TechnicalSpecifications.CodeDelimitation & aCodes(j)
                                        sCheminM = MakeFormatCode(sCheminM & ParentClass.Materials.TechnicalSpecifications.CodeDelimitation & aCodes(j), ParentClass.Materials.TechnicalSpecifications.CodeDelimitation, ParentClass.Materials.TechnicalSpecifications.CodeFormat, ParentClass.Materials.TechnicalSpecifications.AutoResizeCodeFormat)
                                    End If
                                    If aList Is Nothing OrElse Array.IndexOf(aList, sChemin) < 0 Then
                                        Using objP As Materials.TechnicalSpecificationDefinition = ParentClass.Materials.TechnicalSpecifications(sCheminM)
                                            ParentClass.TechnicalSpecifications.Add(sChemin, objP)
                                        End Using
                                    End If
                                Next j
                                ' The imported entry is added after its parents, under the
                                ' deduplicated code.
                                ParentClass.TechnicalSpecifications.Add(sCode, objM)
                            End Using
                        End If
                        iDlg2.Close()
                    End Using
            End Select
            ' Both branches reach here with a local code. An empty code, from a cancelled dialog
            ' or a library dialog not confirmed, adds nothing.
            If sCode.Length > 0 Then
                Using objC As TechnicalSpecificationDefinition = ParentClass.TechnicalSpecifications(sCode)
                    If Not objC Is Nothing Then
                        TechnicalSpecification.Add(objC.Code, objC.Title)
                    End If
                End Using
                TechnicalSpecification.SelectedIndex = TechnicalSpecification.IndexOf(sCode)
            End If
exit_label:
            iDlg.Close()
        End Using
        SetMenu()
    End Sub

    ''' <summary>
    ''' Removes the selected row with errors ignored, then refreshes the menus.
    ''' </summary>
    Private Sub mnuTechnicalSpecificationRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuTechnicalSpecificationRemove.Click
        On Error Resume Next
        If TechnicalSpecification.Count = 0 Then Exit Sub
        TechnicalSpecification.Remove(TechnicalSpecification.SelectedIndex)
        SetMenu()
    End Sub

    ''' <summary>
    ''' Reloads the code and title from the code returned by ShowTechnicalSpecification. A Nothing
    ''' result leaves the row unchanged.
    ''' </summary>
    Private Sub mnuTechnicalSpecificationModify_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuTechnicalSpecificationModify.Click
        On Error Resume Next
        Dim sCode As String
        If TechnicalSpecification.SelectedIndex < 0 Then Exit Sub
        sCode = TechnicalSpecification.Code(TechnicalSpecification.SelectedIndex)
        If Len(sCode) = 0 Then Exit Sub
        sCode = ParentClass.TechnicalSpecifications.ShowTechnicalSpecification(sCode)
        Using objC As TechnicalSpecificationDefinition = ParentClass.TechnicalSpecifications(sCode)
            If Not (objC Is Nothing) Then
                TechnicalSpecification.Code(TechnicalSpecification.SelectedIndex) = objC.Code
                TechnicalSpecification.Title(TechnicalSpecification.SelectedIndex) = objC.Title
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Selects the row under the cursor when the menu opens, so the item handlers act on that row.
    ''' </summary>
    Private Sub mnuTechnicalSpecification_Opening(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles mnuTechnicalSpecification.Opening
        TechnicalSpecification.SelectRowFromCursor()
    End Sub

    ''' <summary>
    ''' Same 0/1 Tag toggle with matching image as the other type buttons.
    ''' </summary>
    Private Sub btTechnicalSpecificationTypeSelect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btTechnicalSpecificationTypeSelect.Click
        If btTechnicalSpecificationTypeSelect.Tag = 0 Then
            btTechnicalSpecificationTypeSelect.Tag = 1
            btTechnicalSpecificationTypeSelect.Image = My.Resources.BtSelectionSousTable2
        Else
            btTechnicalSpecificationTypeSelect.Tag = 0
            btTechnicalSpecificationTypeSelect.Image = My.Resources.BtSelectionSousTable
        End If
    End Sub

    ''' <summary>
    ''' Same 0/1 Tag toggle with matching image as the other condition buttons.
    ''' </summary>
    Private Sub btTechnicalSpecificationCondSelect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btTechnicalSpecificationCondSelect.Click
        If btTechnicalSpecificationCondSelect.Tag = 0 Then
            btTechnicalSpecificationCondSelect.Tag = 1
            btTechnicalSpecificationCondSelect.Image = My.Resources.BtSelectionDifferent
        Else
            btTechnicalSpecificationCondSelect.Tag = 0
            btTechnicalSpecificationCondSelect.Image = My.Resources.BtSelectionEguale
        End If
    End Sub

    ''' <summary>
    ''' Adds a quantity row. Quantitative rows are looked up by the pair (quantity code, location
    ''' code), and a quantity row has an empty location. So IndexOf3(sCode, "") finds an earlier row
    ''' for the same quantity with no location. With Retry, a new quantity is created under the
    ''' selected node, and the code that comes back is used.
    ''' </summary>
    Private Sub mnuQuantitativeAddQuantity_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuQuantitativeAddQuantity.Click
        Dim sCode As String = ""

        Using iDlg As New frmSelectionInTree
            With iDlg
                .FolderIsSelectable = True
            End With
            iDlg.LibraryView.ShowCode = Library.ControlToView.eCodeView.CodeMatériaux
            With ParentClass.Quantitative
                .SetToControlView(iDlg.LibraryView)
            End With

            Select Case iDlg.ShowDialog(True)
                Case System.Windows.Forms.DialogResult.OK
                    sCode = iDlg.LibraryView.SelectedNode
                    ' A duplicate pair selects the existing row, shows the message and skips the
                    ' add.
                    If lwqQuantitative.IndexOf3(sCode, "") > -1 Then
                        lwqQuantitative.SelectedIndex = lwqQuantitative.IndexOf3(sCode, "")
                        SendMessageBox(Me, MsgBoxStyle.OkOnly, Translation.Message.Lib_SelectedItemAlreadyInList_N1, sCode)
                        GoTo exit_label
                    End If
                Case System.Windows.Forms.DialogResult.Retry
                    sCode = ParentClass.Quantitative.ShowCreateQuantity(iDlg.LibraryView.SelectedNode)
            End Select

            If sCode.Length > 0 Then
                Using objA As QuantityDefinition = ParentClass.Quantitative(sCode)
                    If Not objA Is Nothing Then
                        ' The row takes the specification's code and title together with the
                        ' quantity's code, unit and value. The value is passed both before and
                        ' after the 1, so a quantity of 12 gives 12, 1, 12.
                        lwqQuantitative.Add(mEstimatedSpec.Code, objA.Code, "", mEstimatedSpec.Title, objA.Unit, objA.Quantity, 1, objA.Quantity)
                    End If
                End Using
                ' The new row is selected through the same (quantity, empty location) pair used
                ' for the duplicate check.
                lwqQuantitative.SelectedIndex = lwqQuantitative.IndexOf3(sCode, "")
            End If
exit_label:
            iDlg.Close()
        End Using
        SetMenu()
    End Sub

    ''' <summary>
    ''' Adds a location row. It is the mirror of the quantity add: the lookup pair is (empty
    ''' quantity, location code), and Retry creates a location under the selected node.
    ''' </summary>
    Private Sub mnuQuantitativeAddLocation_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuQuantitativeAddLocation.Click
        Dim sCode As String = ""

        Using iDlg As New frmSelectionInTree
            With iDlg
                .FolderIsSelectable = True
            End With
            iDlg.LibraryView.ShowCode = Library.ControlToView.eCodeView.CodeMatériaux
            With ParentClass.Locations
                .SetToControlView(iDlg.LibraryView)
            End With

            Select Case iDlg.ShowDialog(True)
                Case System.Windows.Forms.DialogResult.OK
                    sCode = iDlg.LibraryView.SelectedNode
                    ' Finds an earlier row for the same location with no quantity; such a
                    ' duplicate is selected, reported and not added.
                    If lwqQuantitative.IndexOf3("", sCode) > -1 Then
                        lwqQuantitative.SelectedIndex = lwqQuantitative.IndexOf3("", sCode)
                        SendMessageBox(Me, MsgBoxStyle.OkOnly, Translation.Message.Lib_SelectedItemAlreadyInList_N1, sCode)
                        GoTo exit_label
                    End If
                Case System.Windows.Forms.DialogResult.Retry
                    sCode = ParentClass.Locations.ShowCreateLocation(iDlg.LibraryView.SelectedNode)
            End Select

            If sCode.Length > 0 Then
                Using objA As LocationDefinition = ParentClass.Locations(sCode)
                    If Not objA Is Nothing Then
                        ' A location row has no quantity code, uses the specification's own unit
                        ' and starts with the values 0, 1, 0.
                        lwqQuantitative.Add(mEstimatedSpec.Code, "", objA.Code, mEstimatedSpec.Title, mEstimatedSpec.Unit, 0, 1, 0)
                    End If
                End Using
                ' Selects the new row through the (empty quantity, location) pair.
                lwqQuantitative.SelectedIndex = lwqQuantitative.IndexOf3("", sCode)
            End If
exit_label:
            iDlg.Close()
        End Using
        SetMenu()
    End Sub

    ''' <summary>
    ''' Removes the selected quantitative row with errors ignored, then refreshes the menus.
    ''' </summary>
    Private Sub mnuQuantitativeRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuQuantitativeRemove.Click
        On Error Resume Next
        If lwqQuantitative.Count = 0 Then Exit Sub
        lwqQuantitative.Remove(lwqQuantitative.SelectedIndex)
        SetMenu()
    End Sub

    ''' <summary>
    ''' Reloads the code, unit and quantity from the code returned by ShowQuantity. A row with no
    ''' quantity code, such as a location-only row, is left alone by the length check.
    ''' </summary>
    Private Sub mnuQuantitativeModifyQuantity_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuQuantitativeModifyQuantity.Click
        On Error Resume Next
        Dim sCode As String
        If lwqQuantitative.SelectedIndex < 0 Then Exit Sub
        sCode = lwqQuantitative.CodeQuantity(lwqQuantitative.SelectedIndex)
        If Len(sCode) = 0 Then Exit Sub
        sCode = ParentClass.Quantitative.ShowQuantity(sCode)
        Using objC As QuantityDefinition = ParentClass.Quantitative(sCode)
            If Not (objC Is Nothing) Then
                lwqQuantitative.CodeQuantity(lwqQuantitative.SelectedIndex) = objC.Code
                lwqQuantitative.Unit(lwqQuantitative.SelectedIndex) = objC.Unit
                lwqQuantitative.Quantity(lwqQuantitative.SelectedIndex) = objC.Quantity
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Reloads only the location code from the code returned by ShowLocation. A row without a
    ''' location code is skipped.
    ''' </summary>
    Private Sub mnuQuantitativeModifyLocation_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuQuantitativeModifyLocation.Click
        On Error Resume Next
        Dim sCode As String
        If lwqQuantitative.SelectedIndex < 0 Then Exit Sub
        sCode = lwqQuantitative.CodeLocation(lwqQuantitative.SelectedIndex)
        If Len(sCode) = 0 Then Exit Sub
        sCode = ParentClass.Locations.ShowLocation(sCode)
        Using objC As LocationDefinition = ParentClass.Locations(sCode)
            If Not (objC Is Nothing) Then
                lwqQuantitative.CodeLocation(lwqQuantitative.SelectedIndex) = objC.Code
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Replaces the selected row's quantity and keeps its location. The duplicate check uses the
    ''' new pair (new quantity, current location), and the message shows it as quantity/location.
    ''' </summary>
    Private Sub mnuQuantitativeSetQuantity_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuQuantitativeSetQuantity.Click
        Dim sCodeQty As String
        Dim sCodeLoc As String
        ' The index is read once, so the later writes go to the row that was selected when the
        ' menu item was used.
        Dim iIndex As Integer = lwqQuantitative.SelectedIndex

        sCodeLoc = lwqQuantitative.CodeLocation(iIndex)

        sCodeQty = ""
        Using iDlg As New frmSelectionInTree
            With iDlg
                .FolderIsSelectable = True
            End With
            With ParentClass.Quantitative
                .SetToControlView(iDlg.LibraryView)
            End With
            iDlg.LibraryView.ShowCode = Library.ControlToView.eCodeView.CodeMatériaux
            Select Case iDlg.ShowDialog(True)
                Case System.Windows.Forms.DialogResult.OK
                    sCodeQty = iDlg.LibraryView.SelectedNode
                    If lwqQuantitative.IndexOf3(sCodeQty, sCodeLoc) > -1 Then
                        lwqQuantitative.SelectedIndex = lwqQuantitative.IndexOf3(sCodeQty, sCodeLoc)
                        SendMessageBox(Me, MsgBoxStyle.OkOnly, Translation.Message.Lib_SelectedItemAlreadyInList_N1, sCodeQty & "/" & sCodeLoc)
                        GoTo exit_label
                    End If
                Case System.Windows.Forms.DialogResult.Retry
                    ' Retry creates a new quantity under the selected node; its returned code then
                    ' goes through the same write-back as an OK pick.
                    sCodeQty = ParentClass.Quantitative.ShowCreateQuantity(iDlg.LibraryView.SelectedNode)
            End Select

            If sCodeQty.Length > 0 Then
                Using objA As QuantityDefinition = ParentClass.Quantitative(
                    sCodeQty)
                    If Not objA Is Nothing Then
                        ' Only the quantity fields are overwritten: the code, unit and value. The
                        ' row's location stays as it was.
                        lwqQuantitative.CodeQuantity(iIndex) = objA.Code
                        lwqQuantitative.Unit(iIndex) = objA.Unit
                        lwqQuantitative.Quantity(iIndex) = objA.Quantity
                    End If
                End Using
            End If
exit_label:
            iDlg.Close()
        End Using
        SetMenu()
    End Sub

    ''' <summary>
    ''' Replaces the selected row's location and keeps its quantity. The duplicate check uses
    ''' (current quantity, new location), while the message shows it as location/quantity.
    ''' </summary>
    Private Sub mnuQuantitativeSetLocation_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuQuantitativeSetLocation.Click
        Dim sCodeQty As String
        Dim sCodeLoc As String
        ' Captured once, so the row written below is the one that was selected when the menu item
        ' was used.
        Dim iIndex As Integer = lwqQuantitative.SelectedIndex

        sCodeQty = lwqQuantitative.CodeQuantity(iIndex)

        sCodeLoc = ""
        Using iDlg As New frmSelectionInTree
            With iDlg
                .FolderIsSelectable = True
            End With
            With ParentClass.Locations
                .SetToControlView(iDlg.LibraryView)
            End With
            iDlg.LibraryView.ShowCode = Library.ControlToView.eCodeView.CodeMatériaux
            Select Case (iDlg.ShowDialog(True))
                Case System.Windows.Forms.DialogResult.OK
                    sCodeLoc = iDlg.LibraryView.SelectedNode
                    If lwqQuantitative.IndexOf3(sCodeQty, sCodeLoc) > -1 Then
                        lwqQuantitative.SelectedIndex = lwqQuantitative.IndexOf3(sCodeQty, sCodeLoc)
                        SendMessageBox(Me, MsgBoxStyle.OkOnly, Translation.Message.Lib_SelectedItemAlreadyInList_N1, sCodeLoc & "/" & sCodeQty)
                        GoTo exit_label
                    End If
                Case System.Windows.Forms.DialogResult.Retry
                    ' Retry creates a new location under the selected node, and the returned code
                    ' is written to the row.
                    sCodeLoc = ParentClass.Locations.ShowCreateLocation(iDlg.LibraryView.SelectedNode)
            End Select

            If sCodeLoc.Length > 0 Then
                Using objA As LocationDefinition = ParentClass.Locations(sCodeLoc)
                    If Not objA Is Nothing Then
                        ' Only the location code changes; the row's quantity, unit and values are
                        ' kept.
                        lwqQuantitative.CodeLocation(iIndex) = objA.Code
                    End If
                End Using
            End If
exit_label:
            iDlg.Close()
        End Using
        SetMenu()
    End Sub

    ''' <summary>
    ''' SetMenu is rerun on each change of the quantitative selection, so the menu state is
    ''' recomputed for the newly selected row.
    ''' </summary>
    Private Sub lwqQuantitative_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lwqQuantitative.SelectionChanged
        SetMenu()
    End Sub


#End Region



End Class
