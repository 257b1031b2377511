' Keeps the price record pdPrice and the form's quantity fields in step as the user edits the
' formula, the multiple, the quantitative lines or the unit, and pushes each recomputed total into
' every row of Articles. The three quantity handlers do nothing while InReading is set, so loading
' values into the controls does not write back. A change of unit reformats the numeric fields and
' then reruns the formula and quantitative handlers so the totals are recomputed. The other
' handlers reject a duplicate contract end code, copy the reserve and weighting settings into
' pdPrice, clear both contract codes, and toggle two selection buttons.
Imports ObvaNex.Library
Imports ObvaNex.SaleEstimates.My.Resources

Partial Class frmEstimatedSpecification
    Inherits frmIProperty

#Region "     Gestion des quantitatifs"

    ''' <summary>
    ''' Modification de la formule de quantité
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks>
    ''' Le 19/03/2008
    ''' Bug mantis 2511
    ''' Si modification manuelle de la formule de l'article
    ''' Les quantitatifs ne sont pas actualisés
    ''' Corrigé améliorations diverses
    ''' </remarks>
    Private Sub txtFormula_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtFormula.TextChanged
        ' The error label is cleared before the InReading check, so a stale message disappears
        ' even while values are being loaded.
        hLblMessageFormula.Visible = False
        hLblMessageFormula.Text = ""
        If InReading Then Exit Sub
        Try
            ' Assigning the formula makes pdPrice evaluate it, and the three quantities are then
            ' read back from pdPrice.
            pdPrice.Formula = txtFormula.Text
            numFormulaTotal.Value = pdPrice.Quantity_Formula
            numQuantity.Value = pdPrice.Quantity
            numQuantityTotal.Value = pdPrice.Quantity_Total
        Catch ex As Exception
            ' If pdPrice cannot evaluate the formula, the message is shown and all three fields
            ' are set to zero, so the articles below receive 0.
            hLblMessageFormula.Text = ex.Message
            hLblMessageFormula.Visible = True
            numFormulaTotal.Value = 0
            numQuantity.Value = 0
            numQuantityTotal.Value = 0
        End Try
        ' This runs after both success and failure, so the articles always get the total that is
        ' displayed.
        For i As Integer = 0 To Articles.Count - 1
            Articles.QuantityWork(i) = numQuantityTotal.Value
        Next
    End Sub

    Private Sub numMultiple_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles numMultiple.TextChanged
        If InReading Then Exit Sub
        ' Only the total is refreshed here; the formula and quantity fields keep their values.
        pdPrice.Quantity_Multiple = numMultiple.Value
        numQuantityTotal.Value = pdPrice.Quantity_Total
        For i As Integer = 0 To Articles.Count - 1
            Articles.QuantityWork(i) = pdPrice.Quantity_Total
        Next
    End Sub

    ''' <summary>
    ''' Modifie la quantité devis total
    ''' </summary>
    ''' <remarks>
    ''' 03/10/2006
    ''' Ajoute la lecture de la condition et du type de quantitatif travail
    ''' Rafraichit la grille associée
    ''' </remarks>
    Private Sub lwqQuantitative_Quantity_Changed() Handles lwqQuantitative.Quantity_Changed
        If InReading Then Exit Sub
        Dim dDimension As Double = 0
        ' Each line's weighted quantity is converted from its own unit into the unit selected in
        ' lvUnite, and the sum becomes the location quantity on pdPrice.
        For i As Integer = 0 To lwqQuantitative.Count - 1
            dDimension += ParentClass.Dimensions.ConvertQuantity4(lwqQuantitative.Unit(i), lvUnite.SelectedNode, lwqQuantitative.QuantityPonderated(i))
        Next
        pdPrice.Quantity_Location = dDimension
        numQuantitativeTotal.Value = pdPrice.Quantity_Location
        numQuantity.Value = pdPrice.Quantity
        numQuantityTotal.Value = pdPrice.Quantity_Total
        For i As Integer = 0 To Articles.Count - 1
            Articles.QuantityWork(i) = pdPrice.Quantity_Total
        Next
    End Sub

#End Region

#Region "     Gestion Marché"

    ''' <summary>
    ''' Before editing starts, the end-code control is given the current affected code.
    ''' </summary>
    Private Sub txtBuildingContractCodeEnd_ModifCodeStart(ByVal Sender As Object, ByRef Cancel As Boolean) Handles txtBuildingContractCodeEnd.ModifCodeStart
        txtBuildingContractCodeEnd.CodeAffected = txtBuildingContractCodeAffected.Text
    End Sub

    Private Sub txtBuildingContractCodeEnd_ModifCodeEnd(ByVal Sender As Library.ITextControl, ByRef Cancel As Boolean, ByVal PreviousCode As String, ByVal NewCode As String) Handles txtBuildingContractCodeEnd.ModifCodeEnd
        ' This searches the existing specifications for one with the same affected code and the
        ' proposed end code.
        Using fdFilter As New Library.FiltersDefinition(ParentClass.EstimatedSpecifications.sData.Columns)
            With ParentClass.EstimatedSpecifications
                fdFilter.Add("BuildingContract_CodeAffected", txtBuildingContractCodeAffected.Text)
                fdFilter.Add(Library.FilterCondition.And, "BuildingContract_CodeEnd", Library.FilterOperator.Equal, NewCode)
                Dim keys() As String = .GetKeys(fdFilter)
                ' Any match means the combined code (affected code, delimiter, new code) is
                ' already used, so the user is warned and Cancel rejects the edit.
                If (Not keys Is Nothing) AndAlso (keys.Length > 0) Then
                    GeneralsMat.SendMessageBox(Parent, MsgBoxStyle.Exclamation, New ExceptionTranslated(Library.Translation.Message.CodeAlreadyUseInto_0, txtBuildingContractCodeAffected.Text & ParentClass.BuildingContract.CodeDelimitation & NewCode))
                    Cancel = True
                    Return
                End If
            End With
        End Using
    End Sub

    Private Sub lvUnite_SelectedNode_Changed(ByVal Code As String) Handles lvUnite.SelectedNode_Changed
        ' Only a selected node whose code contains the delimiter is acted on; any other selection
        ' leaves the unit and totals unchanged.
        If lvUnite.SelectedNode.Contains(lvUnite.Data.CodeDelimitation) Then
            pdPrice.Unit = ParentClass.Dimensions.GetStringValue(lvUnite.SelectedNode, "Unit")
            For i As Integer = 0 To lwqQuantitative.Count - 1
                ' Lines with a quantity code keep their own unit, and only lines without one
                ' follow the new unit.
                If lwqQuantitative.CodeQuantity(i).Length = 0 Then
                    lwqQuantitative.Unit(i) = pdPrice.Unit
                End If
            Next
            For i As Integer = 0 To Articles.Count - 1
                Articles.UnitWork(i) = pdPrice.Unit
            Next
            ' All five numeric fields share the rounding format of the new unit.
            numQuantitativeTotal.FormatString = ParentClass.Plugin.ArroundQuantity.Format(pdPrice.Unit)
            numFormulaTotal.FormatString = numQuantitativeTotal.FormatString
            numQuantity.FormatString = numQuantitativeTotal.FormatString
            numMultiple.FormatString = numQuantitativeTotal.FormatString
            numQuantityTotal.FormatString = numQuantitativeTotal.FormatString
            ' Both handlers are called to recompute the totals under the new unit, and they still
            ' do nothing while InReading is set.
            txtFormula_TextChanged(Nothing, Nothing)
            lwqQuantitative_Quantity_Changed()
        End If
    End Sub

    Private Sub chkBuildingContractReserved_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkBuildingContractReserved.CheckedChanged
        pdPrice.Reserved = chkBuildingContractReserved.Checked
        ' The weighting can be edited only while the contract is reserved.
        numBuildingContractPonderation.Enabled = chkBuildingContractReserved.Checked
    End Sub

    Private Sub numBuildingContractPonderation_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles numBuildingContractPonderation.Validated
        ' The weighting is copied once the field is validated, not on each keystroke.
        pdPrice.Weighting = numBuildingContractPonderation.Value
    End Sub

#End Region

#Region "     Controle des cles d'accès"

    Private Sub hBtClearCode_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles hBtClearCode.Click
        txtBuildingContractCodeAffected.Text = ""
        ' Clearing the two codes also sets CheckedBox on their labels.
        lblBuildingContractCodeAffected.CheckedBox = True
        txtBuildingContractCodeEnd.Text = ""
        lblBuildingContractCodeEnd.CheckedBox = True
    End Sub

#End Region

    Private Sub btQuantityTypeSelect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btQuantityTypeSelect.Click
        ' Tag alternates between 0 and 1 on each click, and the image is swapped to match the new
        ' state.
        If btQuantityTypeSelect.Tag = 0 Then
            btQuantityTypeSelect.Tag = 1
            btQuantityTypeSelect.Image = BtSelectionSousTable2
        Else
            btQuantityTypeSelect.Tag = 0
            btQuantityTypeSelect.Image = BtSelectionSousTable
        End If
    End Sub

    Private Sub btQuantityCondSelect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btQuantityCondSelect.Click
        ' Same toggle as the type button, showing the Different image for 1 and the Eguale image
        ' for 0.
        If btQuantityCondSelect.Tag = 0 Then
            btQuantityCondSelect.Tag = 1
            btQuantityCondSelect.Image = BtSelectionDifferent
        Else
            btQuantityCondSelect.Tag = 0
            btQuantityCondSelect.Image = BtSelectionEguale
        End If
    End Sub
End Class
