' Keeps the enabled and visible state of the context menus and the shared bottom toolbar in step
' with the data and selection of the locations, quantities, VAT and user-parameter trees, and
' reports which quantity rows are currently selectable. Each Selections_Changed handler first
' works out whether its tree has data and can be edited (the tree's data and the whole estimate
' must both not be read-only), then sets its own menu items and copies them onto the toolbar
' buttons. The toolbar buttons are shared by all trees, so whichever handler ran last decides
' their state. SelectedNode_Changed handlers end by calling UpdateStatusTool, which sets the
' refresh, undo/redo, folder, code-text and find buttons for the table chosen in ToolChecked.
Imports ObvaNex.Library
Imports ObvaNex.Library.Formula

Partial Public Class SaleInterface
    Inherits System.Windows.Forms.UserControl

#Region " Declare variables"

#End Region

#Region "Events"

    ''' <summary>
    ''' Three states decide the menus: no data (count 0, adding off), data present but read-only at
    ''' tree or estimate level (count kept, adding off), or editable (adding on).
    ''' mnuLocationsAddBottom.Enabled then serves as the "editable" flag for the rest of the method.
    ''' </summary>
    Private Sub cvLocations_Selections_Changed() Handles cvLocations.Selections_Changed
        Dim countData As Integer
        If cvLocations.Data Is Nothing Then
            countData = 0
            mnuLocationsAddBottom.Enabled = False
        ElseIf cvLocations.Data.ReadOnly OrElse mSaleEstimates.ReadOnly Then
            countData = cvLocations.Data.Count
            mnuLocationsAddBottom.Enabled = False
        Else
            countData = cvLocations.Data.Count
            mnuLocationsAddBottom.Enabled = True
        End If

        ' Duplicate, shift and remove need editable data; duplicate and shift are further limited
        ' to the case with no multi-selection, so with 3 rows selected they are hidden even though
        ' remove stays enabled.
        If countData = 0 OrElse mnuLocationsAddBottom.Enabled = False Then
            mnuLocationsDuplicate.Visible = False
            mnuLocationsShift.Visible = False
            mnuLocationsRemove.Enabled = False
            btDuplicate.Enabled = False
            btShift.Enabled = False
        Else
            mnuLocationsDuplicate.Visible = (cvLocations.Selections.Count = 0)
            mnuLocationsShift.Visible = (cvLocations.Selections.Count = 0)
            mnuLocationsRemove.Enabled = True
            btDuplicate.Enabled = (cvLocations.Selections.Count = 0)
            btShift.Enabled = (cvLocations.Selections.Count = 0)
        End If

        ' Modify is shown only while at least one row is selected, whereas modify-gravity below
        ' works on read-only data too, because it depends only on a non-zero count.
        mnuLocationsModify.Visible = (cvLocations.Selections.Count > 0)

        mnuLocationsModifyGravity.Enabled = (countData > 0)
        mnuLocationsAddUnder.Enabled = mnuLocationsAddBottom.Enabled
        ' Select-all is pointless when everything is already selected: with 5 rows and 5
        ' selections it is disabled, with 5 rows and 2 selections it is enabled. The by-parameters
        ' variants follow the same rule as their all-variants.
        mnuLocationsSelectAll.Enabled = ((countData > 0) AndAlso (countData <> cvLocations.Selections.Count))
        mnuLocationsSelectByParameters.Enabled = mnuLocationsSelectAll.Enabled
        mnuLocationsUnselectAll.Enabled = Not (cvLocations.Selections.Count = 0)
        mnuLocationsUnselectByParameters.Enabled = mnuLocationsUnselectAll.Enabled

        ' The toolbar buttons mirror the menu items just computed; btDuplicate and btShift were
        ' already set in the branch above.
        btModify.Enabled = mnuLocationsModifyGravity.Enabled
        btAddSameLevel.Enabled = mnuLocationsAddBottom.Enabled
        btAddUnder.Enabled = mnuLocationsAddUnder.Enabled
        btRemove.Enabled = mnuLocationsRemove.Enabled
        btSelectAll.Enabled = mnuLocationsSelectAll.Enabled
        btSelectByParameters.Enabled = mnuLocationsSelectByParameters.Enabled
        btUnselectAll.Enabled = mnuLocationsUnselectAll.Enabled
        btUnselectByParameters.Enabled = mnuLocationsUnselectByParameters.Enabled
    End Sub

    ''' <summary>
    ''' Sends the USER_MENUADD message to the child before refreshing the select-into item and the
    ''' toolbar, so the child's menu state is in place first.
    ''' </summary>
    Private Sub cvQuantitative_SelectedNode_Changed(ByVal Code As String) Handles cvQuantitative.SelectedNode_Changed
        Me.SendMessageToChild(USER_MENUADD, 0, IntPtr.Zero)
        QuantitiesUpdateSelectInto()
        UpdateStatusTool()
    End Sub

    ''' <summary>
    ''' Same logic as the locations handler, applied to the quantities tree and its menu items.
    ''' </summary>
    Private Sub cvQuantitative_Selections_Changed() Handles cvQuantitative.Selections_Changed
        Dim countData As Integer
        If cvQuantitative.Data Is Nothing Then
            countData = 0
            mnuQuantitativeAddBottom.Enabled = False
        ElseIf cvQuantitative.Data.ReadOnly OrElse mSaleEstimates.ReadOnly Then
            countData = cvQuantitative.Data.Count
            mnuQuantitativeAddBottom.Enabled = False
        Else
            countData = cvQuantitative.Data.Count
            mnuQuantitativeAddBottom.Enabled = True
        End If

        If countData = 0 OrElse mnuQuantitativeAddBottom.Enabled = False Then
            mnuQuantitativeDuplicate.Visible = False
            mnuQuantitativeShift.Visible = False
            mnuQuantitativeRemove.Enabled = False
            btDuplicate.Enabled = False
            btShift.Enabled = False
        Else
            mnuQuantitativeDuplicate.Visible = (cvQuantitative.Selections.Count = 0)
            mnuQuantitativeShift.Visible = (cvQuantitative.Selections.Count = 0)
            mnuQuantitativeRemove.Enabled = True
            btDuplicate.Enabled = (cvQuantitative.Selections.Count = 0)
            btShift.Enabled = (cvQuantitative.Selections.Count = 0)
        End If

        mnuQuantitativeModify.Visible = (cvQuantitative.Selections.Count > 0)

        mnuQuantitativeModifyGravity.Enabled = (countData > 0)
        mnuQuantitativeAddUnder.Enabled = mnuQuantitativeAddBottom.Enabled
        mnuQuantitativeSelectAll.Enabled = ((countData > 0) AndAlso (countData <> cvQuantitative.Selections.Count))
        mnuQuantitativeSelectByParameters.Enabled = mnuQuantitativeSelectAll.Enabled
        mnuQuantitativeUnselectAll.Enabled = Not (cvQuantitative.Selections.Count = 0)
        mnuQuantitativeUnselectByParameters.Enabled = mnuQuantitativeUnselectAll.Enabled

        ' These assignments overwrite whatever another tree's handler left on the shared toolbar
        ' buttons.
        btModify.Enabled = mnuQuantitativeModifyGravity.Enabled
        btAddSameLevel.Enabled = mnuQuantitativeAddBottom.Enabled
        btAddUnder.Enabled = mnuQuantitativeAddUnder.Enabled
        btRemove.Enabled = mnuQuantitativeRemove.Enabled
        btSelectAll.Enabled = mnuQuantitativeSelectAll.Enabled
        btSelectByParameters.Enabled = mnuQuantitativeSelectByParameters.Enabled
        btUnselectAll.Enabled = mnuQuantitativeUnselectAll.Enabled
        btUnselectByParameters.Enabled = mnuQuantitativeUnselectByParameters.Enabled
    End Sub

    ''' <summary>
    ''' Enables select-into when at least one selected quantity row has a type in the accepted list,
    ''' or, with no multi-selection, when the focused node has such a type. Without data it is
    ''' always disabled.
    ''' </summary>
    Private Sub QuantitiesUpdateSelectInto()
        Dim countData As Integer
        If cvQuantitative.Data Is Nothing Then
            countData = 0
        Else
            countData = cvQuantitative.Data.Count
        End If

        If (countData > 0) Then
            ' With a multi-selection the item starts disabled and is switched on by the first
            ' accepted type found; if no key matches, it stays disabled.
            If cvQuantitative.Selections.Count > 0 Then
                mnuQuantitativeSelectInto.Enabled = False

                ' Only fully selected keys are checked, and each type is read from the estimate's
                ' quantitative table, not from the tree.
                Dim Keys As String() = cvQuantitative.Selections.KeysFullSelected
                Dim QuantitiesType As QuantityType
                For i = 0 To Keys.Length - 1
                    QuantitiesType = CType(mSaleEstimates.Quantitative.GetIntegerValue(Keys(i), "Type"), QuantityType)
                    Select Case QuantitiesType
                        Case QuantityType.Aggregation,
                            QuantityType.AggregationUnSpecifiedFamily,
                            QuantityType.Error, QuantityType.Given,
                            QuantityType.ProjectIFC,
                            QuantityType.UserParameter, QuantityType.Given_UserParameter,
                            QuantityType.Given_UserParameter_NoConverted,
                            QuantityType.UnConnected,
                            QuantityType.Template,
                            QuantityType.BuildingContract_EV, QuantityType.BuildingContract_EV_Inverted,
                            QuantityType.BuildingContractByDetailQuantity,
                            QuantityType.SaleEstimated,
                            QuantityType.ProjectDocument,
                            QuantityType.OtherProject

                            mnuQuantitativeSelectInto.Enabled = True
                            ' One matching row is enough, so the scan stops at the first hit.
                            Exit For
                    End Select
                Next
            Else
                ' Without a multi-selection only the focused node is checked. This accepted type
                ' list is also used in GetElementsSelectedInQuantitiesCOM, and the two must stay
                ' in sync or the menu and the returned selection will disagree.
                Dim QuantitiesType As QuantityType = CType(mSaleEstimates.Quantitative.GetIntegerValue(cvQuantitative.SelectedNode, "Type"), QuantityType)
                Select Case QuantitiesType
                    Case QuantityType.Aggregation,
                        QuantityType.AggregationUnSpecifiedFamily,
                        QuantityType.Error, QuantityType.Given,
                        QuantityType.ProjectIFC,
                        QuantityType.UserParameter, QuantityType.Given_UserParameter,
                        QuantityType.Given_UserParameter_NoConverted,
                        QuantityType.UnConnected,
                        QuantityType.Template,
                        QuantityType.BuildingContract_EV, QuantityType.BuildingContract_EV_Inverted,
                        QuantityType.BuildingContractByDetailQuantity,
                        QuantityType.SaleEstimated,
                        QuantityType.ProjectDocument,
                        QuantityType.OtherProject

                        mnuQuantitativeSelectInto.Enabled = True

                    Case Else
                        mnuQuantitativeSelectInto.Enabled = False

                End Select
            End If
        Else
            mnuQuantitativeSelectInto.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Sends the same USER_MENUADD message as the quantities handler, then refreshes the toolbar;
    ''' it keeps no select-into state.
    ''' </summary>
    Private Sub cvVATS_SelectedNode_Changed(ByVal Code As String) Handles cvVATS.SelectedNode_Changed
        Me.SendMessageToChild(USER_MENUADD, 0, IntPtr.Zero)
        UpdateStatusTool()
    End Sub

    ''' <summary>
    ''' The VAT list is flat: add-under, duplicate, shift and all selection buttons are forced off.
    ''' Remove needs editable data, while modify only needs at least one row.
    ''' </summary>
    Private Sub cvVATS_Selections_Changed() Handles cvVATS.Selections_Changed
        Dim countData As Integer
        If cvVATS.Data Is Nothing Then
            countData = 0
            mnuVATSAdd.Enabled = False
        ElseIf cvVATS.Data.ReadOnly OrElse mSaleEstimates.ReadOnly Then
            countData = cvVATS.Data.Count
            mnuVATSAdd.Enabled = False
        Else
            countData = cvVATS.Data.Count
            mnuVATSAdd.Enabled = True
        End If

        If countData = 0 OrElse mnuVATSAdd.Enabled = False Then
            mnuVATSRemove.Enabled = False
        Else
            mnuVATSRemove.Enabled = True
        End If

        mnuVATSModify.Enabled = (countData > 0)

        btModify.Enabled = mnuVATSModify.Enabled
        btAddSameLevel.Enabled = mnuVATSAdd.Enabled
        btAddUnder.Enabled = False
        btDuplicate.Enabled = False
        btShift.Enabled = False
        btRemove.Enabled = mnuVATSRemove.Enabled
        btSelectAll.Enabled = False
        btSelectByParameters.Enabled = False
        btUnselectAll.Enabled = False
        btUnselectByParameters.Enabled = False
    End Sub

    ''' <summary>
    ''' Only the toolbar is refreshed here; the menu state is handled by the selections handler
    ''' below.
    ''' </summary>
    Private Sub gdDetails_UserParameters_SelectedNode_Changed(ByVal Code As String) Handles gdDetails.UserParameters_SelectedNode_Changed
        UpdateStatusTool()
    End Sub

    ''' <summary>
    ''' Same pattern as the locations handler, applied to the user-parameter tree inside gdDetails,
    ''' except that duplicate and shift are always disabled.
    ''' </summary>
    Private Sub gdDetails_UserParameters_Selections_Changed() Handles gdDetails.UserParameters_Selections_Changed
        Dim countData As Integer
        If gdDetails.TreeUserParameters.Data Is Nothing Then
            countData = 0
            mnuUserParametersAddBottom.Enabled = False
        ElseIf gdDetails.TreeUserParameters.Data.ReadOnly OrElse mSaleEstimates.ReadOnly Then
            countData = gdDetails.TreeUserParameters.Data.Count
            mnuUserParametersAddBottom.Enabled = False
        Else
            countData = gdDetails.TreeUserParameters.Data.Count
            mnuUserParametersAddBottom.Enabled = True
        End If

        If countData = 0 OrElse mnuUserParametersAddBottom.Enabled = False Then
            mnuUserParametersRemove.Enabled = False
        Else
            mnuUserParametersRemove.Enabled = True
        End If

        mnuUserParametersModify.Visible = (gdDetails.TreeUserParameters.Selections.Count > 0)

        mnuUserParametersModifyGravity.Enabled = (countData > 0)
        mnuUserParametersAddUnder.Enabled = mnuUserParametersAddBottom.Enabled
        mnuUserParametersSelectAll.Enabled = ((countData > 0) AndAlso (countData <> gdDetails.TreeUserParameters.Selections.Count))
        mnuUserParametersSelectByParameters.Enabled = mnuUserParametersSelectAll.Enabled
        mnuUserParametersUnselectAll.Enabled = Not (gdDetails.TreeUserParameters.Selections.Count = 0)
        mnuUserParametersUnselectByParameters.Enabled = mnuUserParametersUnselectAll.Enabled

        btModify.Enabled = mnuUserParametersModifyGravity.Enabled
        btAddSameLevel.Enabled = mnuUserParametersAddBottom.Enabled
        btAddUnder.Enabled = mnuUserParametersAddUnder.Enabled
        btRemove.Enabled = mnuUserParametersRemove.Enabled
        btDuplicate.Enabled = False
        btShift.Enabled = False
        btSelectAll.Enabled = mnuUserParametersSelectAll.Enabled
        btSelectByParameters.Enabled = mnuUserParametersSelectByParameters.Enabled
        btUnselectAll.Enabled = mnuUserParametersUnselectAll.Enabled
        btUnselectByParameters.Enabled = mnuUserParametersUnselectByParameters.Enabled
    End Sub

    ''' <summary>
    ''' Returns, as Object, a selection holding the quantity keys whose type is in the accepted
    ''' list. It uses the fully selected keys when any exist, otherwise the focused node. Keys with
    ''' other types are skipped, so 4 selected rows of which 1 has an unlisted type yield 3 keys.
    ''' </summary>
    Public Function GetElementsSelectedInQuantitiesCOM() As Object
        ' The selection is built before the data check, so with no data or an empty tree an empty
        ' selection over cvQuantitative.Data is still returned.
        Dim elementsSelected As New SelectionsDefinition(cvQuantitative.Data)
        If cvQuantitative.Data IsNot Nothing AndAlso cvQuantitative.Data.Count > 0 Then
            If cvQuantitative.Selections.Count > 0 Then
                ' Unlike QuantitiesUpdateSelectInto there is no early exit here, because every
                ' accepted key must be collected.
                Dim Keys As String() = cvQuantitative.Selections.KeysFullSelected
                Dim QuantitiesType As QuantityType
                For i = 0 To Keys.Length - 1
                    QuantitiesType = CType(mSaleEstimates.Quantitative.GetIntegerValue(Keys(i), "Type"), QuantityType)
                    Select Case QuantitiesType
                        Case QuantityType.Aggregation,
                            QuantityType.AggregationUnSpecifiedFamily,
                            QuantityType.Error, QuantityType.Given,
                            QuantityType.ProjectIFC,
                            QuantityType.UserParameter, QuantityType.Given_UserParameter,
                            QuantityType.Given_UserParameter_NoConverted,
                            QuantityType.UnConnected,
                            QuantityType.Template,
                            QuantityType.BuildingContract_EV, QuantityType.BuildingContract_EV_Inverted,
                            QuantityType.BuildingContractByDetailQuantity,
                            QuantityType.SaleEstimated,
                            QuantityType.ProjectDocument,
                            QuantityType.OtherProject

                            elementsSelected.Add(Keys(i))
                    End Select
                Next
            Else
                ' When nothing is multi-selected, the result holds at most the focused node.
                Dim QuantitiesType As QuantityType = CType(mSaleEstimates.Quantitative.GetIntegerValue(cvQuantitative.SelectedNode, "Type"), QuantityType)
                Select Case QuantitiesType
                    Case QuantityType.Aggregation,
                        QuantityType.AggregationUnSpecifiedFamily,
                        QuantityType.Error, QuantityType.Given,
                        QuantityType.ProjectIFC,
                        QuantityType.UserParameter, QuantityType.Given_UserParameter,
                        QuantityType.Given_UserParameter_NoConverted,
                        QuantityType.UnConnected,
                        QuantityType.Template,
                        QuantityType.BuildingContract_EV, QuantityType.BuildingContract_EV_Inverted,
                        QuantityType.BuildingContractByDetailQuantity,
                        QuantityType.SaleEstimated,
                        QuantityType.ProjectDocument,
                        QuantityType.OtherProject

                        elementsSelected.Add(cvQuantitative.SelectedNode)
                End Select

            End If
        End If

        ' The result is assigned through the function name, which returns it when the function
        ' ends.
        GetElementsSelectedInQuantitiesCOM = elementsSelected
    End Function

#End Region

#Region "Procedure"


    ''' <summary>
    ''' Resets the bottom toolbar to defaults, then enables buttons for the table named by
    ''' ToolChecked and picks the code-text icon from that table's view settings.
    ''' </summary>
    Private Sub UpdateStatusTool()
        ' Layout is suspended so the many property changes below cause one relayout at the end.
        tsBottom.SuspendLayout()

        btRefresh.Enabled = False
        ' Undo and redo follow the estimate's undo and redo stacks: an empty stack disables its
        ' button.
        btUndo.Enabled = (mSaleEstimates.Undo.Undo_s.Count > 0)
        btRedo.Enabled = (mSaleEstimates.Undo.Redo_s.Count > 0)
        btBottomFolder.Enabled = False
        btBottomCodeText.Enabled = False
        btFind.Enabled = False

        ' ToolView stays Nothing when the chosen table has no view or no data, and the icon update
        ' below is skipped in that case.
        Dim ToolView As ControlToView = Nothing
        Select Case ToolChecked
            Case TableOfSaleEstimates.Name.Generals
                btRefresh.Enabled = True
                ' For the generals table the view comes from whichever control has focus in
                ' gdDetails. Folder, code-text and find are enabled only when that control is a
                ' ControlToView and user parameters exist.
                If TypeOf gdDetails.FocusedControl Is ControlToView Then
                    ToolView = CType(gdDetails.FocusedControl, ControlToView)
                    If Not (mSaleEstimates.UserParameters Is Nothing) Then
                        If mSaleEstimates.UserParameters.Count > 0 Then
                            btBottomFolder.Enabled = True
                            btBottomCodeText.Enabled = True
                            btFind.Enabled = True
                        End If
                    End If
                End If
            ' Each table case follows the same rule: refresh needs a non-null table, while folder,
            ' code-text and find also need at least one row.
            Case TableOfSaleEstimates.Name.Quantitative
                If Not (mSaleEstimates.Quantitative Is Nothing) Then
                    btRefresh.Enabled = True
                    ToolView = cvQuantitative.GetControlToView
                    If mSaleEstimates.Quantitative.Count > 0 Then
                        btBottomFolder.Enabled = True
                        btBottomCodeText.Enabled = True
                        btFind.Enabled = True
                    End If
                End If
            Case TableOfSaleEstimates.Name.Locations
                If Not (mSaleEstimates.Locations Is Nothing) Then
                    btRefresh.Enabled = True
                    ToolView = cvLocations.GetControlToView
                    If mSaleEstimates.Locations.Count > 0 Then
                        btBottomFolder.Enabled = True
                        btBottomCodeText.Enabled = True
                        btFind.Enabled = True
                    End If
                End If
            Case TableOfSaleEstimates.Name.EstimatedSpecifications
                If Not (mSaleEstimates.EstimatedSpecifications Is Nothing) Then
                    btRefresh.Enabled = True
                    ToolView = cvEstimatedSpecs.GetControlToView
                    If mSaleEstimates.EstimatedSpecifications.Count > 0 Then
                        btBottomFolder.Enabled = True
                        btBottomCodeText.Enabled = True
                        btFind.Enabled = True
                    End If
                End If
            Case TableOfSaleEstimates.Name.Articles
                If Not (mSaleEstimates.Articles Is Nothing) Then
                    btRefresh.Enabled = True
                    ToolView = cvArticles.GetControlToView
                    If mSaleEstimates.Articles.Count > 0 Then
                        btBottomFolder.Enabled = True
                        btBottomCodeText.Enabled = True
                        btFind.Enabled = True
                    End If
                End If
            Case TableOfSaleEstimates.Name.BuildingContract
                If Not (mSaleEstimates.BuildingContract Is Nothing) Then
                    btRefresh.Enabled = True
                    ToolView = cvBuildingContract.GetControlToView
                    If mSaleEstimates.BuildingContract.Count > 0 Then
                        btBottomFolder.Enabled = True
                        btBottomCodeText.Enabled = True
                        btFind.Enabled = True
                    End If
                End If
            Case TableOfSaleEstimates.Name.TechnicalSpecifications
                If Not (mSaleEstimates.TechnicalSpecifications Is Nothing) Then
                    btRefresh.Enabled = True
                    ToolView = cvTechnicalSpecification.GetControlToView
                    If mSaleEstimates.TechnicalSpecifications.Count > 0 Then
                        btBottomFolder.Enabled = True
                        btBottomCodeText.Enabled = True
                        btFind.Enabled = True
                    End If
                End If
            Case TableOfSaleEstimates.Name.Contractors
                If Not (mSaleEstimates.Contractors Is Nothing) Then
                    btRefresh.Enabled = True
                    ToolView = cvContractors.GetControlToView
                    If mSaleEstimates.Contractors.Count > 0 Then
                        btBottomFolder.Enabled = True
                        btBottomCodeText.Enabled = True
                        btFind.Enabled = True
                    End If
                End If
            ' Dimensions never enables the code-text button, even with rows.
            Case TableOfSaleEstimates.Name.Dimensions
                If Not (mSaleEstimates.Dimensions Is Nothing) Then
                    btRefresh.Enabled = True
                    ToolView = cvDimensions.GetControlToView
                    If mSaleEstimates.Dimensions.Count > 0 Then
                        btBottomFolder.Enabled = True
                        btFind.Enabled = True
                    End If
                End If
            ' For VAT only find depends on having rows; folder and code-text stay disabled.
            Case TableOfSaleEstimates.Name.VAT
                If Not (mSaleEstimates.VATs Is Nothing) Then
                    btRefresh.Enabled = True
                    ToolView = cvVATS.GetControlToView
                    If mSaleEstimates.VATs.Count > 0 Then
                        btFind.Enabled = True
                    End If
                End If
            ' An unknown ToolChecked value raises no exception; it is reported through a critical
            ' message box and the buttons keep the defaults set above.
            Case Else
                Dim Ex As New Exception("Undetermined Tool")
                Call GeneralsMat.SendMessageBox(mSaleEstimates, MsgBoxStyle.Critical, Ex)
        End Select

        ' The icon shows the code mode (long or court) combined with whether titles are shown; any
        ' other mode shows the text-only icon.
        If Not (ToolView Is Nothing) Then
            Select Case ToolView.ShowCode
                Case ControlToView.eCodeView.LONG
                    If ToolView.ShowTitle Then
                        btBottomCodeText.Image = My.Resources.Tool_CodeLongText
                    Else
                        btBottomCodeText.Image = My.Resources.Tool_CodeLong
                    End If
                Case ControlToView.eCodeView.COURT
                    If ToolView.ShowTitle Then
                        btBottomCodeText.Image = My.Resources.Tool_CodeCourtText
                    Else
                        btBottomCodeText.Image = My.Resources.Tool_CodeCourt
                    End If
                Case Else
                    btBottomCodeText.Image = My.Resources.Tool_Text
            End Select
        End If

        ' Passing False resumes layout without forcing an immediate relayout.
        tsBottom.ResumeLayout(False)
    End Sub

#End Region

#Region " KeysBuild internal class "

    ''' <summary>
    ''' Holds a row key with its current code and a new code, so entries can be sorted by code with
    ''' KeysBuildComparer.
    ''' </summary>
    Private Class KeysBuild

        Public Key As String
        Public Code As String
        Public NewCode As String

    End Class

    ''' <summary>
    ''' Orders KeysBuild entries by their Code field only; Key and NewCode do not affect the order.
    ''' </summary>
    Private Class KeysBuildComparer
        Implements IComparer(Of KeysBuild)

        Public Function Compare(ByVal x As KeysBuild, ByVal y As KeysBuild) As Integer Implements System.Collections.Generic.IComparer(Of KeysBuild).Compare
            ' String.Compare uses the current culture and is case-sensitive; a Nothing code sorts
            ' before any string, but a Nothing x or y raises NullReferenceException.
            Return String.Compare(x.Code, y.Code)
        End Function

    End Class


#End Region

    ''' <summary>
    ''' Handler signature that passes only the sender, with no event-args parameter.
    ''' </summary>
    Public Delegate Sub ActiveControlChangedEventHandler(ByVal sender As Object)

End Class

#Region "Enum"

Partial Public Class SaleInterface

    ''' <summary>
    ''' Kinds of view. NOT_VIEW uses -1 so that "no view" stays apart from the valid kinds, which
    ''' are numbered from 0.
    ''' </summary>
    Public Enum ViewType
        NOT_VIEW = -1
        KETD = 0
        HAROMD = 1
        PLOTTER = 2
        SALE = 3
        IMAGE = 4
    End Enum

End Class

#End Region
