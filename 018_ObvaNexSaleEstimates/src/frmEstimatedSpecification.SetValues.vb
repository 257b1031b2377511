' Fills the estimated-specification property form from the edited element and keeps its price
' fields, menus and link lists consistent while the user edits. SetValues copies the element's
' fields into controls and removes tabs whose link tables or libraries are absent. It then loads
' quantitative, work, article, contractor and technical-specification rows, and finally calls
' ActifInactifControls, SetMenu and the base SetValues, in that order. Article and work rows drive
' the purchase and production prices through ReCalculPriceFromArticles, and while any exist they
' disable the contractors tab and the matching price fields. The menu handlers add rows from the
' local libraries or import them from the materials libraries, advancing imported codes past keys
' already in use, and then refresh control states and menus.
Imports ObvaNex.Library
Imports ObvaNex.Library.Calculation
Imports ObvaNex.Library.frmGen
Imports ObvaNex.Materials

Partial Friend Class frmEstimatedSpecification
  Inherits frmIProperty

  ''' <summary>
  ''' Loads the form in a fixed order: list controls are initialized, fields copied, tabs pruned to
  ''' what the project supports, link rows loaded, and only then are quantity fields, control states
  ''' and menus derived. ActifInactifControls and SetMenu read the row counts filled here, so they
  ''' must come last.
  ''' </summary>
  Protected Overrides Sub SetValues()
    ' InReading stays True until the very end, after the base SetValues has run, so the whole
    ' load, including the direct handler call below, happens with it set.
    InReading = True
    ' mEstimatedSpec is taken from mElement here and is the source of every value copied below.
    mEstimatedSpec = mElement
    ' Each list receives the plugin rounding settings for quantities, prices and rates before any
    ' row is added to it.
    lwqQuantitative.Initialize(ParentClass.Plugin.ArroundQuantity, ParentClass.Plugin.ArroundPrice, ParentClass.Plugin.ArroundRate, False, True, True, 0, True, True)
    Articles.Initialize(ParentClass.Plugin.ArroundQuantity, ParentClass.Plugin.ArroundPrice, ParentClass.Plugin.ArroundRate, ParentClass.Dimensions, False, True, False, True)
    Contractors.Initialize(ParentClass.Plugin.ArroundPrice, ParentClass.Plugin.ArroundRate)
    numBuildingContractPonderation.FormatString = ParentClass.Plugin.ArroundRate.Format
    '-----------
    txtCode.Text = mEstimatedSpec.Code
    txtCodeLibrary.Text = mEstimatedSpec.CodeLibrary
    txtTitle.Text = mEstimatedSpec.Title
    txtReference.Text = mEstimatedSpec.Reference
    ' The unit tree is filled from the dimensions before a unit node is selected further down.
    ParentClass.Dimensions.SetToControlView(lvUnite)
    chkHidden.Checked = mEstimatedSpec.Hidden
    chkHiddenCode.Checked = mEstimatedSpec.HiddenCode
    chkHiddenPrice.Checked = mEstimatedSpec.HiddenPrice
    chkHiddenQty.Checked = mEstimatedSpec.HiddenQty
    ' A description that is not valid RTF makes the Rtf setter throw; it is then shown as plain
    ' text rather than failing the load.
    Try
      rtfDescription.Rtf = mEstimatedSpec.Description
    Catch e As Exception
      rtfDescription.Text = mEstimatedSpec.Description
    End Try
    ' The building contract tab is dropped when the project has no building contract, or when a
    ' materials library is attached but has none; otherwise its fields are filled from the
    ' element.
    If ParentClass.BuildingContract Is Nothing OrElse (Not ParentClass.Materials Is Nothing AndAlso ParentClass.Materials.BuildingContract Is Nothing) Then
      Me.tcGenerals.TabPages.Remove(tabBuildingContract)
    Else
      txtBuildingContractCodeAffected.Text = mEstimatedSpec.BuildingContract_CodeAffected
      txtBuildingContractCodeEnd.Text = mEstimatedSpec.BuildingContract_CodeEnd
      txtBuildingContractTitle.Text = mEstimatedSpec.BuildingContract_Title
      Try
        rtfBuildingContractDescription.Rtf = mEstimatedSpec.BuildingContract_Description
      Catch e As Exception
        rtfBuildingContractDescription.Text = mEstimatedSpec.BuildingContract_Description
      End Try
      numBuildingContractPonderation.Value = mEstimatedSpec.BuildingContract_Weighting
      chkBuildingContractReserved.Checked = mEstimatedSpec.BuildingContract_Reserved
      ' Runs the reserved checkbox handler directly, so its dependent control state is applied
      ' even when assigning Checked raised no change event.
      chkBuildingContractReserved_CheckedChanged(Nothing, Nothing)
      chkBuildingContractClosesCovered.Checked = mEstimatedSpec.BuildingContract_ClosesCovered
      chkBuildingContractHidden.Checked = mEstimatedSpec.BuildingContract_Hidden
      chkBuildingContractHiddenCode.Checked = mEstimatedSpec.BuildingContract_HiddenCode
      chkBuildingContractHiddenPrice.Checked = mEstimatedSpec.BuildingContract_HiddenPrice
      chkBuildingContractHiddenQty.Checked = mEstimatedSpec.BuildingContract_HiddenQty
    End If
    ' Only creation and modification unlock the library code field; other modes leave its Enabled
    ' state unchanged here.
    If Mode = enMode.eCreate OrElse Mode = enMode.eModify Then
      lblCodeLibrary.Enabled = True
      txtCodeLibrary.Enabled = True
    End If
    ' A duplicated folder opened outside selection gets a reduced form: the price is set with True
    ' as its last argument, the unit and most price parts are locked, and every link tab is
    ' removed, so none of the link rows in the other branch are loaded.
    If Mode = enMode.eDuplicate AndAlso Not mInSelection AndAlso IsFolder Then
      pdPrice.SetPrice(mEstimatedSpec, ParentClass, True)
      ' The unit code comes from the element's unit, and an empty code falls back to the fixed
      ' code below. If selecting the node throws, the unit is unhidden in the dimensions data and
      ' selected again, but only when its Hidden value is non-zero; otherwise the exception is
      ' swallowed.
      Dim lCode As String = ParentClass.Dimensions.GetCodeOfUnit(mEstimatedSpec.Unit)
      Try
        If lCode.Length = 0 Then lCode = "008.001"
        lvUnite.SelectedNode = lCode
      Catch
        If ParentClass.Dimensions.GetIntegerValue(lCode, "Hidden") <> 0 Then
          ParentClass.Dimensions.sData.Update(lCode, "Hidden", False)
          lvUnite.SelectedNode = lCode
        End If
      End Try
      pdPrice.UpdatePurchaseEnabled(False)
      pdPrice.UpdateProductionAndRateFGEnabled(False)
      pdPrice.UpdateUnitAndRateBenEnabled(False)
      pdPrice.UpdateCodeVATEnabled(False)
      lvUnite.Enabled = False
      chkHiddenQty.Visible = False
      tcGenerals.TabPages.Remove(tabQuantity)
      If Not ParentClass.BuildingContract Is Nothing Then
        tcGenerals.TabPages.Remove(tabBuildingContract)
      End If
      tcGenerals.TabPages.Remove(tabArticles)
      tcGenerals.TabPages.Remove(tabTechnicalSpecification)
      tcGenerals.TabPages.Remove(tabContractors)
    Else
      pdPrice.SetPrice(mEstimatedSpec, ParentClass, False)
      ' Unit selection works as in the duplicate branch: a fixed fallback for an empty code, and a
      ' retry after unhiding a hidden unit.
      Dim lCode As String = ParentClass.Dimensions.GetCodeOfUnit(mEstimatedSpec.Unit)
      Try
        If lCode.Length = 0 Then lCode = "008.001"
        lvUnite.SelectedNode = lCode
      Catch
        If ParentClass.Dimensions.GetIntegerValue(lCode, "Hidden") <> 0 Then
          ParentClass.Dimensions.sData.Update(lCode, "Hidden", False)
          lvUnite.SelectedNode = lCode
        End If
      End Try

      ' Without a quantitative link table the quantity tab goes; otherwise each of the element's
      ' quantitative links becomes one row.
      If ParentClass.EstimatedSpecifications.sDataQuantitativeLink Is Nothing Then
        tcGenerals.TabPages.Remove(tabQuantity)
      ElseIf (Not mEstimatedSpec.QuantitativeLink Is Nothing) Then
        Dim lLink() As EstimatedSpecification_Quantitative_Link = mEstimatedSpec.QuantitativeLink.Links
        If Not lLink Is Nothing Then
          For I As Integer = 0 To lLink.Length - 1
            ' The row unit defaults to the element's unit and is replaced by the unit of the
            ' linked quantity definition when that definition exists; the definition is disposed
            ' right after.
            Dim lUnit As String = mEstimatedSpec.Unit
            Using lQuantity As QuantityDefinition = ParentClass.Quantitative(lLink(I).CodeQuantity)
              If Not lQuantity Is Nothing Then lUnit = lQuantity.Unit
            End Using
            lwqQuantitative.Add(lLink(I).Code, lLink(I).CodeQuantity, lLink(I).CodeLocation, mEstimatedSpec.Title, lUnit, lLink(I).Quantity, lLink(I).Coefficient, lLink(I).Quantity_Total)
          Next
        End If
      End If
      ' Articles and works are loaded when either link table exists and there is either no
      ' materials library or one holding articles or works. Work rows are added before article
      ' rows. Contractors are loaded only when the element has neither article nor work links, so
      ' in this branch a specification with components shows no contractor rows.
      If (Not ParentClass.EstimatedSpecifications.sDataArticlesLink Is Nothing OrElse Not ParentClass.EstimatedSpecifications.sDataWorksLink Is Nothing) AndAlso (ParentClass.Materials Is Nothing OrElse ParentClass.Materials.Articles IsNot Nothing OrElse ParentClass.Materials.Works IsNot Nothing) Then
        Dim lArticleLink() As EstimatedSpecification_Articles_Link = Nothing
        If Not mEstimatedSpec.ArticlesLink Is Nothing Then lArticleLink = mEstimatedSpec.ArticlesLink.Links
        Dim lWorkLink() As EstimatedSpecification_Works_Link = Nothing
        If Not mEstimatedSpec.WorksLink Is Nothing Then lWorkLink = mEstimatedSpec.WorksLink.Links
        If Not lArticleLink Is Nothing OrElse Not lWorkLink Is Nothing Then
          If Not lWorkLink Is Nothing Then
            For I As Integer = 0 To lWorkLink.Length - 1
              Using lWork As SubWorkDefinition = ParentClass.EstimatedSpecifications.get_SubWork(lWorkLink(I).CodeWork)
                If Not lWork Is Nothing Then
                  ' Work rows are passed the element's total quantity and the form's price unit,
                  ' and carry both the link's own FG rate and the element's FG rate.
                  Articles.AddWork(lWork.Code, lWork.Title, lWorkLink(I).Quantity, lWork.Unit, mEstimatedSpec.Quantity_Total, pdPrice.Unit, lWork.Price_Purchase, False, lWorkLink(I).Price_RateFG, mEstimatedSpec.Price_RateFG)
                End If
              End Using
            Next
          End If
          If Not lArticleLink Is Nothing Then
            For I As Integer = 0 To lArticleLink.Length - 1
              Using lArticle As ArticleDefinition = ParentClass.Articles(lArticleLink(I).CodeArticle)
                If Not lArticle Is Nothing Then
                  ' A link whose article does not resolve in the local articles library is skipped
                  ' without a row.
                  Articles.Add(lArticle.Code, lArticle.Title, lArticleLink(I).Quantity, lArticle.Unit, mEstimatedSpec.Quantity_Total, pdPrice.Unit, lArticle.Price_Purchase, lArticleLink(I).Price_RateFG)
                End If
              End Using
            Next
          End If
        Else
          If Not mEstimatedSpec.ContractorsLink Is Nothing Then
            Dim lLink() As EstimatedSpecification_Contractors_Link = mEstimatedSpec.ContractorsLink.Links
            If lLink IsNot Nothing Then
              For r As Integer = 0 To lLink.Length - 1
                Using lContractor As ContractorDefinition = ParentClass.Contractors(lLink(r).CodeContractor)
                  ' A contractor code absent from the contractors library still gets a row, with
                  ' an empty society and the link's own title, prices and selection.
                  If lContractor Is Nothing Then
                    Contractors.Add(lLink(r).CodeContractor, "", lLink(r).Title, lLink(r).Price_Initial, lLink(r).Price_RateDiscount1, lLink(r).Price_RateDiscount2, lLink(r).Price_Purchase, lLink(r).Reference, lLink(r).Selected)
                  Else
                    Contractors.Add(lLink(r).CodeContractor, lContractor.Society, lLink(r).Title, lLink(r).Price_Initial, lLink(r).Price_RateDiscount1, lLink(r).Price_RateDiscount2, lLink(r).Price_Purchase, lLink(r).Reference, lLink(r).Selected)
                  End If
                End Using
              Next
            End If
          End If
        End If
        ' The contractors tab is kept only if the contractor link table exists and any attached
        ' materials library has contractors.
        If ParentClass.EstimatedSpecifications.sDataContractorsLink Is Nothing OrElse (Not ParentClass.Materials Is Nothing AndAlso ParentClass.Materials.Contractors Is Nothing) Then
          tcGenerals.TabPages.Remove(tabContractors)
        End If
      Else
        ' With no article or work source, the articles tab goes and contractors are loaded
        ' directly. Here the tab is also removed when this element has no contractor link object,
        ' whereas the check above tests the link table.
        tcGenerals.TabPages.Remove(tabArticles)
        If mEstimatedSpec.ContractorsLink Is Nothing OrElse (Not ParentClass.Materials Is Nothing AndAlso ParentClass.Materials.Contractors Is Nothing) Then
          tcGenerals.TabPages.Remove(tabContractors)
        Else
          Dim lLink() As EstimatedSpecification_Contractors_Link = mEstimatedSpec.ContractorsLink.Links
          If Not lLink Is Nothing Then
            For r As Integer = 0 To lLink.Length - 1
              Using lContractor As ContractorDefinition = ParentClass.Contractors(lLink(r).CodeContractor)
                If lContractor Is Nothing Then
                  Contractors.Add(lLink(r).CodeContractor, "", lLink(r).Title, lLink(r).Price_Initial, lLink(r).Price_RateDiscount1, lLink(r).Price_RateDiscount2, lLink(r).Price_Purchase, lLink(r).Reference, lLink(r).Selected)
                Else
                  Contractors.Add(lLink(r).CodeContractor, lContractor.Society, lLink(r).Title, lLink(r).Price_Initial, lLink(r).Price_RateDiscount1, lLink(r).Price_RateDiscount2, lLink(r).Price_Purchase, lLink(r).Reference, lLink(r).Selected)
                End If
              End Using
            Next
          End If
        End If

      End If
      ' Technical specifications are listed by code and title; links whose specification does not
      ' resolve are skipped.
      If ParentClass.EstimatedSpecifications.sDataTechnicalSpecificationsLink Is Nothing OrElse (Not ParentClass.Materials Is Nothing AndAlso ParentClass.Materials.TechnicalSpecifications Is Nothing) Then
        tcGenerals.TabPages.Remove(tabTechnicalSpecification)
      Else
        Dim lLink() As EstimatedSpecification_TechnicalSpecifications_Link = Nothing
        If Not mEstimatedSpec.TechnicalSpecificationsLink Is Nothing Then lLink = mEstimatedSpec.TechnicalSpecificationsLink.Links
        If Not lLink Is Nothing Then
          For I As Integer = 0 To lLink.Length - 1
            Using lTechnicalSpecification As TechnicalSpecificationDefinition = ParentClass.TechnicalSpecifications(lLink(I).CodeTechnicalSpecification)
              If Not lTechnicalSpecification Is Nothing Then
                TechnicalSpecification.Add(lLink(I).CodeTechnicalSpecification, lTechnicalSpecification.Title)
              End If
            End Using
          Next
        End If
      End If
    End If
    ' The quantity fields are copied from pdPrice after SetPrice has run, so they reflect what
    ' SetPrice loaded rather than being read again from the element.
    numQuantitativeTotal.Value = pdPrice.Quantity_Location
    txtFormula.Text = pdPrice.Formula
    numFormulaTotal.Value = pdPrice.Quantity_Formula
    numQuantity.Value = pdPrice.Quantity
    numMultiple.Value = pdPrice.Quantity_Multiple
    numQuantityTotal.Value = pdPrice.Quantity_Total
    ' Control states and menus depend on the rows loaded above, so they are set only after every
    ' list is filled.
    ActifInactifControls()
    SetMenu()
    MyBase.SetValues()
    InReading = False
  End Sub
  ''' <summary>
  ''' For non-folders, any article or work row locks the purchase and production/FG fields, which
  ''' ReCalculPriceFromArticles then fills from the rows, and it disables the contractors tab. With
  ''' no rows both fields are unlocked, then purchase is locked again as soon as one contractor row
  ''' is selected. Folders are left untouched.
  ''' </summary>
  Private Sub ActifInactifControls()
    If Not IsFolder Then
      tabContractors.Enabled = (Articles.Count = 0)
      If Articles.Count > 0 Then
        pdPrice.UpdatePurchaseEnabled(False)
        pdPrice.UpdateProductionAndRateFGEnabled(False)
      Else
        pdPrice.UpdateProductionAndRateFGEnabled(True)
        pdPrice.UpdatePurchaseEnabled(True)
        For i As Integer = 0 To Contractors.Count - 1
          If Contractors.Selected(i) Then
            pdPrice.UpdatePurchaseEnabled(False)
            Exit For
          End If
        Next
      End If
    End If
  End Sub
  ''' <summary>
  ''' Each list follows one pattern: Modify needs a non-empty list with a selection, Add needs an
  ''' enabled OK button and a writable target library, and Remove needs both. Adding a work further
  ''' needs a materials works library and the works link table.
  ''' </summary>
  Private Sub SetMenu()
    mnuArticleModify.Enabled = False
    If Articles.Count > 0 Then mnuArticleModify.Enabled = (Articles.SelectedIndex >= 0)
    mnuArticleAddArticle.Enabled = btOK.Enabled AndAlso Not ParentClass.Articles.ReadOnly
    mnuArticleAddWork.Enabled = mnuArticleAddArticle.Enabled AndAlso ParentClass.Materials IsNot Nothing AndAlso ParentClass.Materials.Works IsNot Nothing AndAlso ParentClass.EstimatedSpecifications.sDataWorksLink IsNot Nothing
    mnuArticleRemove.Enabled = mnuArticleAddArticle.Enabled AndAlso mnuArticleModify.Enabled
    '----
    mnuContractorModify.Enabled = False
    If Contractors.Count > 0 Then mnuContractorModify.Enabled = (Contractors.SelectedIndex >= 0)
    mnuContractorAdd.Enabled = btOK.Enabled AndAlso Not ParentClass.Contractors.ReadOnly
    mnuContractorRemove.Enabled = mnuContractorAdd.Enabled AndAlso mnuContractorModify.Enabled
    '----
    mnuTechnicalSpecificationModify.Enabled = False
    If TechnicalSpecification.Count > 0 Then mnuTechnicalSpecificationModify.Enabled = (TechnicalSpecification.SelectedIndex >= 0)
    mnuTechnicalSpecificationAdd.Enabled = btOK.Enabled AndAlso Not ParentClass.TechnicalSpecifications.ReadOnly
    mnuTechnicalSpecificationRemove.Enabled = mnuTechnicalSpecificationAdd.Enabled AndAlso mnuTechnicalSpecificationModify.Enabled
    '-------
    mnuQuantitativeAddQuantity.Enabled = btOK.Enabled AndAlso Not ParentClass.Quantitative.ReadOnly
    mnuQuantitativeAddLocation.Enabled = btOK.Enabled AndAlso Not ParentClass.Locations.ReadOnly
    mnuQuantitativeRemove.Enabled = False
    mnuQuantitativeModifyQuantity.Enabled = False
    mnuQuantitativeModifyLocation.Enabled = False
    mnuQuantitativeSetQuantity.Enabled = False
    mnuQuantitativeSetLocation.Enabled = False
    ' Quantitative commands act on the selected row. Remove needs either add command to be
    ' enabled, and each modify command needs the row to carry a non-empty quantity or location
    ' code for that side.
    If lwqQuantitative.Count > 0 AndAlso lwqQuantitative.SelectedIndex > -1 Then
      mnuQuantitativeRemove.Enabled = (mnuQuantitativeAddQuantity.Enabled OrElse mnuQuantitativeAddLocation.Enabled)
      mnuQuantitativeModifyQuantity.Enabled = lwqQuantitative.CodeQuantity(lwqQuantitative.SelectedIndex).Length > 0
      mnuQuantitativeModifyLocation.Enabled = lwqQuantitative.CodeLocation(lwqQuantitative.SelectedIndex).Length > 0
      mnuQuantitativeSetQuantity.Enabled = mnuQuantitativeAddQuantity.Enabled
      mnuQuantitativeSetLocation.Enabled = mnuQuantitativeAddLocation.Enabled
    End If
  End Sub

  ''' <summary>
  ''' Cancel is set first, so the control is told to cancel on every path, including a dismissed
  ''' dialog or an error. Picking a building contract node sets the affected code and, when the end
  ''' code field is enabled, an unused end code.
  ''' </summary>
  Private Sub txtBuildingContractCode_ModifCodeStart(ByVal Sender As System.Object, ByRef Cancel As Boolean) Handles txtBuildingContractCodeAffected.ModifCodeStart
    Cancel = True
    Using lfrmSelection As frmSelectionInTree = New frmSelectionInTree
      ParentClass.BuildingContract.SetToControlView(lfrmSelection.LibraryView)
      If Len(txtBuildingContractCodeAffected.Text) > 0 Then lfrmSelection.SelectedCode = txtBuildingContractCodeAffected.Text
      If lfrmSelection.ShowDialog(False) = Windows.Forms.DialogResult.OK Then
        Try
          If txtBuildingContractCodeEnd.Enabled Then
            ' The candidate is the picked code, the delimiter and the current end code or 1; for
            ' example, picked A with delimiter '.' and an empty end gives A.1 before formatting.
            ' The end part is cut out by skipping the picked code's length plus one delimiter
            ' character, which relies on the formatted code still starting with that prefix.
            Dim lCode As String = lfrmSelection.SelectedCode & ParentClass.BuildingContract.CodeDelimitation & CStr(IIf(txtBuildingContractCodeEnd.Text.Length > 0, txtBuildingContractCodeEnd.Text, "1"))
            lCode = MakeFormatCode(lCode, ParentClass.BuildingContract.sData)
            ' Searches estimated specifications with the same affected code and end code. While
            ' any key matches, the code is advanced with GetNextCode and the second filter's value
            ' is updated, so the loop stops on an end code that no specification uses for this
            ' affected code.
            Using lFilters As FiltersDefinition = New FiltersDefinition(ParentClass.EstimatedSpecifications.sData.Columns)
              lFilters.Add("BuildingContract_CodeAffected", lfrmSelection.SelectedCode)
              lFilters.Add(FilterCondition.IsInterval, "BuildingContract_CodeEnd", FilterOperator.Equal, lCode.Substring(lfrmSelection.SelectedCode.Length + 1))
              Dim lCodes() As String = ParentClass.EstimatedSpecifications.GetKeys(lFilters)
              Do While Not lCodes Is Nothing AndAlso lCodes.Length > 0
                lCode = GetNextCode(lCode, ParentClass.BuildingContract.sData)
                lFilters(1).Value1 = lCode.Substring(lfrmSelection.SelectedCode.Length + 1)
                lCodes = ParentClass.EstimatedSpecifications.GetKeys(lFilters)
              Loop
            End Using
            txtBuildingContractCodeEnd.Text = lCode.Substring(lfrmSelection.SelectedCode.Length + 1)
            lblBuildingContractCodeEnd.CheckedBox = True
          End If
          txtBuildingContractCodeAffected.Text = lfrmSelection.SelectedCode
        Catch Ex As Exception
          ' A failure before the end code is written leaves both code fields unchanged and is only
          ' reported.
          SendMessageBox(ParentClass, MsgBoxStyle.Exclamation, Ex)
        End Try
      End If
      lfrmSelection.Close()
    End Using
  End Sub

  ''' <summary>
  ''' Both list events recompute the purchase and production prices from all rows.
  ''' </summary>
  Private Sub Articles_FG_Changed() Handles Articles.FG_Changed
    ReCalculPriceFromArticles()
  End Sub
  Private Sub Articles_Quantity_Changed() Handles Articles.Quantity_Changed
    ReCalculPriceFromArticles()
  End Sub
  ''' <summary>
  ''' Purchase is the sum of purchase times quantity, and production also applies each row's FG
  ''' percent. For example, a row at 10 with quantity 2 and FG 15 gives purchase 20 and production
  ''' 23, while an empty list writes 0 to both.
  ''' </summary>
  Private Sub ReCalculPriceFromArticles()
    Dim lpur As Double = 0.0#
    Dim lProd As Double = 0.0#
    For i As Integer = 0 To Articles.Count - 1
      lpur += Articles.Purchase(i) * Articles.Quantity(i)
      lProd += Articles.Purchase(i) * Articles.Quantity(i) * (1 + Articles.Fg(i) / 100)
    Next
    pdPrice.UpdatePurchase(lpur)
    pdPrice.UpdateProduction(lProd)
  End Sub
  ''' <summary>
  ''' The first dialog is passed True when a materials articles library is attached; OK picks a
  ''' local article, while Retry opens that materials library to import one. An article already in
  ''' the list is only selected and reported, and no row is added.
  ''' </summary>
  Private Sub mnuArticleAddArticle_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuArticleAddArticle.Click
    Dim lArticleCode As String = ""
    Using lfrmSelection As frmSelectionInTree = New frmSelectionInTree
      ParentClass.Articles.SetToControlView(lfrmSelection.LibraryView)
      Dim lRes As System.Windows.Forms.DialogResult = lfrmSelection.ShowDialog(ParentClass.Materials IsNot Nothing AndAlso ParentClass.Materials.Articles IsNot Nothing)
      Select Case lRes
        Case System.Windows.Forms.DialogResult.OK
          lArticleCode = lfrmSelection.LibraryView.SelectedNode
          If Articles.IndexOf(lArticleCode, "A") >= 0 Then
            Articles.SelectedIndex = Articles.IndexOf(lArticleCode, "A")
            SendMessageBox(Me, MsgBoxStyle.OkOnly, Translation.Message.EstimatedSpecifications_Article_AlreadyExist, lArticleCode)
            GoTo CloseSelection
          End If
        Case System.Windows.Forms.DialogResult.Retry
          Using lfrmSelection2 As frmSelectionInTree = New frmSelectionInTree
            With lfrmSelection2
              .FolderIsSelectable = False
              ParentClass.Materials.Articles.SetToControlView(lfrmSelection2.LibraryView)
              If lfrmSelection2.ShowDialog(False) = System.Windows.Forms.DialogResult.OK Then
                Using lArticle As ObvaNex.Materials.ArticleDefinition = ParentClass.Materials.Articles(lfrmSelection2.SelectedCode)

                ' The imported code is rewritten with the local delimiter, formatted, then
                ' advanced with GetNextCode until it is not among the local article keys.
                lArticleCode = lArticle.Code.Replace(ParentClass.Materials.Articles.CodeDelimitation, ParentClass.Articles.CodeDelimitation)
                lArticleCode = MakeFormatCode(lArticleCode, ParentClass.Articles.sData)
                Dim lKeys() As String = ParentClass.Articles.Keys
                If Not lKeys Is Nothing AndAlso lKeys.Length > 0 Then
                  Do While Array.IndexOf(lKeys, lArticleCode) > -1
                    lArticleCode = GetNextCode(lArticleCode, ParentClass.Articles.sData)
                  Loop
                End If
                ' Creates any missing parent folders. For a code 01.02.003 with a '.' delimiter,
                ' the loop visits 01 and then 01.02, and adds each one absent from the keys,
                ' copied from the materials folder whose code is rebuilt in the materials format.
                ' The last segment is the article itself, which is added after the loop.
                Dim lCode As String = "" : Dim lFarther As String = ""
                Dim lSubCodes() As String = lArticleCode.Split(CChar(ParentClass.Articles.CodeDelimitation))
                For lIndex As Integer = 0 To lSubCodes.Length - 2
                  If lIndex = 0 Then
                    lCode = lSubCodes(lIndex)
                    lFarther = MakeFormatCode(lSubCodes(lIndex), ParentClass.Materials.Articles.CodeDelimitation, ParentClass.Materials.Articles.CodeFormat, ParentClass.Materials.Articles.AutoResizeCodeFormat)
                  Else
                    lCode = lCode & ParentClass.Articles.CodeDelimitation & lSubCodes(lIndex)
                    lFarther = MakeFormatCode(lFarther & ParentClass.Materials.Articles.CodeDelimitation & lSubCodes(lIndex), ParentClass.Materials.Articles.CodeDelimitation, ParentClass.Materials.Articles.CodeFormat, ParentClass.Materials.Articles.AutoResizeCodeFormat)
                  End If
                  If lKeys Is Nothing OrElse Array.IndexOf(lKeys, lCode) < 0 Then
                    Using lFarther2 As ObvaNex.Materials.ArticleDefinition = ParentClass.Materials.Articles(lFarther)
                      ParentClass.Articles.Add(lCode, lFarther2, 0)
                    End Using
                  End If
                Next
                ParentClass.Articles.Add(lArticleCode, lArticle, 0)
                End Using
              End If
              .Close()
            End With
          End Using
      End Select
      ' Both paths end here: the article is read back from the local library and added with
      ' quantity 0 and the element's FG rate, then selected by its code and type A.
      If lArticleCode.Length > 0 Then
        Using lArticle As ArticleDefinition = ParentClass.Articles(lArticleCode)
          If Not lArticle Is Nothing Then
            Articles.Add(lArticle.Code, lArticle.Title, 0, lArticle.Unit, numQuantityTotal.Value, pdPrice.Unit, lArticle.Price_Purchase, mEstimatedSpec.Price_RateFG)
          End If
        End Using
        Articles.SelectedIndex = Articles.IndexOf(lArticleCode, "A")
      End If
' Reached directly for a duplicate article; control states and menus are refreshed on every path.
CloseSelection:
      lfrmSelection.Close()
    End Using
    ActifInactifControls()
    SetMenu()
  End Sub

  ''' <summary>
  ''' Imports a work from the materials works library as a sub-work of the estimated specifications.
  ''' Its code is converted to their delimiter and format, then advanced until it is not among this
  ''' element's work link keys. The sub-work and its row are then added with quantity 0, using the
  ''' work's own FG rate, and the row is selected by type O.
  ''' </summary>
  Private Sub mnuArticleAddWork_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuArticleAddWork.Click
    Dim lArticleCode As String = ""
    Using lfrmSelection As frmSelectionInTree = New frmSelectionInTree
      With lfrmSelection
        .FolderIsSelectable = False
        ParentClass.Materials.Works.SetToControlView(lfrmSelection.LibraryView)
        If lfrmSelection.ShowDialog(False) = System.Windows.Forms.DialogResult.OK Then
          Using lWork As ObvaNex.Materials.WorkDefinition = ParentClass.Materials.Works(lfrmSelection.SelectedCode)
            lArticleCode = lWork.Code.Replace(ParentClass.Materials.Works.CodeDelimitation, ParentClass.EstimatedSpecifications.CodeDelimitation)
            lArticleCode = MakeFormatCode(lArticleCode, ParentClass.EstimatedSpecifications.sData)
            Dim lKeys() As String = ParentClass.EstimatedSpecifications.sDataWorksLink.Keys(mEstimatedSpec.Code)
            If Not lKeys Is Nothing AndAlso lKeys.Length > 0 Then
              Do While Array.IndexOf(lKeys, lArticleCode) > -1
                lArticleCode = GetNextCode(lArticleCode, ParentClass.EstimatedSpecifications.sData)
              Loop
            End If
            ParentClass.EstimatedSpecifications.Add(lArticleCode, lWork, 0, True)
            Articles.AddWork(lArticleCode, lWork.Title, 0, lWork.Unit, numQuantityTotal.Value, pdPrice.Unit, lWork.Price_Purchase, True, lWork.Price_RateFG, lWork.Price_RateFG)
          End Using
          Articles.SelectedIndex = Articles.IndexOf(lArticleCode, "O")
        End If
        .Close()
      End With
    End Using
    ActifInactifControls()
    SetMenu()
  End Sub

End Class
