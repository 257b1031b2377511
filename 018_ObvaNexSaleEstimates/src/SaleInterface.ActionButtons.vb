' Drives the toolbar of the sale-estimate editor: a group of toggle buttons picks which of ten
' views is shown, and the action buttons work on that view. ToolChecked is the shared state. Its
' getter reports which toggle is checked, and each action handler switches on it to call the
' matching menu handler of the active view, so the toolbar and the context menus run the same
' code. Its setter checks at most one enabled toggle, falls back to an enabled one when the
' requested view is unavailable, clears cut/copy state, then shows and focuses the chosen view.
' Add, shift and remove return early when mSaleEstimates is read-only.
Imports ObvaNex.Library

'''<summary>
''' Interface del componente dim Di permette la gestione (visualizzazione, inserimento, modifica,...). E' composta da una
''' barra della pulsantiera e da un collectorView che gestisce le informazioni da visualizzare
'''</summary>
Partial Public Class SaleInterface
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Maps the toggle buttons to a TableOfSaleEstimates.Name in both directions. Reading it
    ''' reports the active view. Assigning it switches the visible view, so it is the single place
    ''' where view changes happen.
    ''' </summary>
    Public Property ToolChecked() As TableOfSaleEstimates.Name
        Get
            ' The getter tests the toggles in a fixed order and returns the first one that is
            ' checked. The setter leaves at most one toggle checked, so in practice the order does
            ' not change the result.
            If btGenerality.Checked Then Return TableOfSaleEstimates.Name.Generals
            If btQuantitative.Checked Then Return TableOfSaleEstimates.Name.Quantitative
            If btLocations.Checked Then Return TableOfSaleEstimates.Name.Locations
            If btEstimatedSpecs.Checked Then Return TableOfSaleEstimates.Name.EstimatedSpecifications
            If btArticles.Checked Then Return TableOfSaleEstimates.Name.Articles
            If btBuildingContract.Checked Then Return TableOfSaleEstimates.Name.BuildingContract
            If btTechnicalSpecification.Checked Then Return TableOfSaleEstimates.Name.TechnicalSpecifications
            If btContractors.Checked Then Return TableOfSaleEstimates.Name.Contractors
            If btDimensions.Checked Then Return TableOfSaleEstimates.Name.Dimensions
            If btVATs.Checked Then Return TableOfSaleEstimates.Name.VAT
            ' When no toggle is checked, the getter returns -1. That matches no Case in the action
            ' handlers below, so each of them falls into its empty Case Else and does nothing.
            Return -1
        End Get
        Set(ByVal Value As TableOfSaleEstimates.Name)
            ' Focus moves to txtForFocus only when the general-data toggle was checked before the
            ' switch, so focus leaves that view before the buttons change.
            If btGenerality.Checked Then txtForFocus.Focus()
            ' The expression groups as (Value = Generals) And Enabled, so a disabled toggle can
            ' never end up checked. The same pattern repeats for each button, leaving true only on
            ' the one whose name equals Value.
            btGenerality.Checked = Value = TableOfSaleEstimates.Name.Generals And btGenerality.Enabled
            btQuantitative.Checked = Value = TableOfSaleEstimates.Name.Quantitative And btQuantitative.Enabled
            btLocations.Checked = Value = TableOfSaleEstimates.Name.Locations And btLocations.Enabled
            btEstimatedSpecs.Checked = Value = TableOfSaleEstimates.Name.EstimatedSpecifications And btEstimatedSpecs.Enabled
            btArticles.Checked = Value = TableOfSaleEstimates.Name.Articles And btArticles.Enabled
            btBuildingContract.Checked = Value = TableOfSaleEstimates.Name.BuildingContract And btBuildingContract.Enabled
            btTechnicalSpecification.Checked = Value = TableOfSaleEstimates.Name.TechnicalSpecifications And btTechnicalSpecification.Enabled
            btContractors.Checked = Value = TableOfSaleEstimates.Name.Contractors And btContractors.Enabled
            btDimensions.Checked = Value = TableOfSaleEstimates.Name.Dimensions And btDimensions.Enabled
            btVATs.Checked = Value = TableOfSaleEstimates.Name.Vat And btVATs.Enabled
            ' This branch runs when the requested view's toggle is disabled. Example: if Value is
            ' Locations but btLocations is disabled, every line above sets False.
            If Not btGenerality.Checked AndAlso Not btEstimatedSpecs.Checked AndAlso Not btQuantitative.Checked AndAlso Not btLocations.Checked AndAlso Not btArticles.Checked AndAlso Not btBuildingContract.Checked AndAlso Not btTechnicalSpecification.Checked AndAlso Not btContractors.Checked AndAlso Not btDimensions.Checked AndAlso Not btVATs.Checked Then
                ' The fallback picks the first enabled toggle in this order: general data,
                ' estimated specifications, quantities, locations, and the rest. This order
                ' differs from the getter's order because estimated specifications come before
                ' quantities. Value is reassigned so that the Select below shows the fallback
                ' view. If every toggle is disabled, Value keeps the requested name and no toggle
                ' is checked.
                If btGenerality.Enabled Then
                    Value = TableOfSaleEstimates.Name.Generals
                    btGenerality.Checked = True
                ElseIf btEstimatedSpecs.Enabled Then
                    Value = TableOfSaleEstimates.Name.EstimatedSpecifications
                    btEstimatedSpecs.Checked = True
                ElseIf btQuantitative.Enabled Then
                    Value = TableOfSaleEstimates.Name.Quantitative
                    btQuantitative.Checked = True
                ElseIf btLocations.Enabled Then
                    Value = TableOfSaleEstimates.Name.Locations
                    btLocations.Checked = True
                ElseIf btArticles.Enabled Then
                    Value = TableOfSaleEstimates.Name.Articles
                    btArticles.Checked = True
                ElseIf btBuildingContract.Enabled Then
                    Value = TableOfSaleEstimates.Name.BuildingContract
                    btBuildingContract.Checked = True
                ElseIf btTechnicalSpecification.Enabled Then
                    Value = TableOfSaleEstimates.Name.TechnicalSpecifications
                    btTechnicalSpecification.Checked = True
                ElseIf btContractors.Enabled Then
                    Value = TableOfSaleEstimates.Name.Contractors
                    btContractors.Checked = True
                ElseIf btDimensions.Enabled Then
                    Value = TableOfSaleEstimates.Name.Dimensions
                    btDimensions.Checked = True
                ElseIf btVATs.Enabled Then
                    Value = TableOfSaleEstimates.Name.Vat
                    btVATs.Checked = True
                End If
            End If

            ' Any pending cut or copy is cleared on every view switch, so its state is not carried
            ' from one view into another.
            CutCopyAction = enCutCopyAction.None
            CutCopyFrom = ""
            ' Each case brings its view in front of the others and gives it focus. Only the
            ' general-data view reloads its content (gdDetails.Read) before it is shown.
            Select Case Value
                Case TableOfSaleEstimates.Name.Generals
                    gdDetails.Read()
                    gdDetails.BringToFront()
                    ' In the general-data view, the actions bar is enabled only while the focused
                    ' control is a ControlToView. All other views always enable it.
                    If TypeOf gdDetails.FocusedControl Is ControlToView Then
                        tsActions.Enabled = True
                    Else
                        tsActions.Enabled = False
                    End If

                    ' If the general-data view has no remembered focused control, the view itself
                    ' takes focus instead.
                    If gdDetails.FocusedControl Is Nothing Then
                        gdDetails.Focus()
                    Else
                        gdDetails.FocusedControl.Focus()
                    End If
                    ' Assigning the current node back to itself runs the SelectedNode setter again
                    ' for the selection that is already there.
                    gdDetails.TreeUserParameters.SelectedNode = gdDetails.TreeUserParameters.SelectedNode
                Case TableOfSaleEstimates.Name.Quantitative
                    cvQuantitative.BringToFront()
                    tsActions.Enabled = True

                    cvQuantitative.Focus()
                    ' Same self-assignment as in the general-data case: it replays the setter for
                    ' the node already selected in this view.
                    cvQuantitative.SelectedNode = cvQuantitative.SelectedNode
                Case TableOfSaleEstimates.Name.Locations
                    cvLocations.BringToFront()
                    tsActions.Enabled = True

                    cvLocations.Focus()
                    cvLocations.SelectedNode = cvLocations.SelectedNode
                Case TableOfSaleEstimates.Name.EstimatedSpecifications
                    cvEstimatedSpecs.BringToFront()
                    tsActions.Enabled = True

                    cvEstimatedSpecs.Focus()
                    cvEstimatedSpecs.SelectedNode = cvEstimatedSpecs.SelectedNode
                Case TableOfSaleEstimates.Name.Articles
                    cvArticles.BringToFront()
                    tsActions.Enabled = True

                    cvArticles.Focus()
                    cvArticles.SelectedNode = cvArticles.SelectedNode
                Case TableOfSaleEstimates.Name.BuildingContract
                    cvBuildingContract.BringToFront()
                    tsActions.Enabled = True

                    cvBuildingContract.Focus()
                    cvBuildingContract.SelectedNode = cvBuildingContract.SelectedNode
                Case TableOfSaleEstimates.Name.TechnicalSpecifications
                    cvTechnicalSpecification.BringToFront()
                    tsActions.Enabled = True

                    cvTechnicalSpecification.Focus()
                    cvTechnicalSpecification.SelectedNode = cvTechnicalSpecification.SelectedNode
                Case TableOfSaleEstimates.Name.Contractors
                    cvContractors.BringToFront()
                    tsActions.Enabled = True

                    cvContractors.Focus()
                    cvContractors.SelectedNode = cvContractors.SelectedNode
                Case TableOfSaleEstimates.Name.Dimensions
                    cvDimensions.BringToFront()
                    tsActions.Enabled = True

                    cvDimensions.Focus()
                    cvDimensions.SelectedNode = cvDimensions.SelectedNode
                Case TableOfSaleEstimates.Name.VAT
                    cvVATS.BringToFront()
                    tsActions.Enabled = True

                    cvVATS.Focus()
                    cvVATS.SelectedNode = cvVATS.SelectedNode
            End Select
        End Set
    End Property

#Region "Code Generator Command Table"
    ''' <summary>
    ''' Forwards to the modify handler of the active view. This handler has no read-only check,
    ''' unlike add, shift and remove.
    ''' </summary>
    Private Sub btModify_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btModify.Click
        Select Case ToolChecked
            Case TableOfSaleEstimates.Name.Generals
                mnuUserParametersModify_Click(sender, e)
            Case TableOfSaleEstimates.Name.Quantitative
                mnuQuantitativeModify_Click(sender, e)
            Case TableOfSaleEstimates.Name.Locations
                mnuLocationsModify_Click(sender, e)
            Case TableOfSaleEstimates.Name.EstimatedSpecifications
                mnuEstimatedSpecsModify_Click(sender, e)
            Case TableOfSaleEstimates.Name.Articles
                mnuArticleModify_Click(sender, e)
            Case TableOfSaleEstimates.Name.BuildingContract
                mnuBuildingContractModify_Click(sender, e)
            Case TableOfSaleEstimates.Name.TechnicalSpecifications
                mnuTechnicalSpecificationModify_Click(sender, e)
            Case TableOfSaleEstimates.Name.Contractors
                mnuContractModify_Click(sender, e)
            Case TableOfSaleEstimates.Name.Dimensions
                mnuDimensionModify_Click(sender, e)
            Case TableOfSaleEstimates.Name.VAT
                mnuVATSModify_Click(sender, e)
            Case Else

        End Select
    End Sub

    ''' <summary>
    ''' Adds at the same level in the active view. Dimensions uses the dimension-add handler here,
    ''' while adding under uses the unit-add handler.
    ''' </summary>
    Private Sub btAddSameLevel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btAddSameLevel.Click
        ' Returns before any dispatch when the estimate is read-only, so no menu handler runs.
        If mSaleEstimates.ReadOnly Then Exit Sub
        Select Case ToolChecked
            Case TableOfSaleEstimates.Name.Generals
                mnuUserParametersAddBottom_Click(sender, e)
            Case TableOfSaleEstimates.Name.Quantitative
                mnuQuantitativeAddBottom_Click(sender, e)
            Case TableOfSaleEstimates.Name.Locations
                mnuLocationsAddBottom_Click(sender, e)
            Case TableOfSaleEstimates.Name.EstimatedSpecifications
                mnuEstimatedSpecsAddBottomNew_Click(sender, e)
            Case TableOfSaleEstimates.Name.Articles
                mnuArticleAddBottomNew_Click(sender, e)
            Case TableOfSaleEstimates.Name.BuildingContract
                mnuBuildingContractAddBottomNew_Click(sender, e)
            Case TableOfSaleEstimates.Name.TechnicalSpecifications
                mnuTechnicalSpecificationAddBottomNew_Click(sender, e)
            Case TableOfSaleEstimates.Name.Contractors
                mnuContractAddBottomNew_Click(sender, e)
            Case TableOfSaleEstimates.Name.Dimensions
                mnuDimensionAddDim_Click(sender, e)
            Case TableOfSaleEstimates.Name.VAT
                ' VAT has a single add handler, so this button and the add-under button do the
                ' same thing in that view.
                mnuVATSAdd_Click(sender, e)
            Case Else

        End Select
    End Sub

    ''' <summary>
    ''' Adds a child under the current item of the active view. It has the same read-only guard as
    ''' adding at the same level.
    ''' </summary>
    Private Sub btAddUnder_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btAddUnder.Click
        If mSaleEstimates.ReadOnly Then Exit Sub
        Select Case ToolChecked
            Case TableOfSaleEstimates.Name.Generals
                mnuUserParametersAddUnder_Click(sender, e)
            Case TableOfSaleEstimates.Name.Quantitative
                mnuQuantitativeAddUnder_Click(sender, e)
            Case TableOfSaleEstimates.Name.Locations
                mnuLocationsAddUnder_Click(sender, e)
            Case TableOfSaleEstimates.Name.EstimatedSpecifications
                mnuEstimatedSpecsAddUnderNew_Click(sender, e)
            Case TableOfSaleEstimates.Name.Articles
                mnuArticleAddUnderNew_Click(sender, e)
            Case TableOfSaleEstimates.Name.BuildingContract
                mnuBuildingContractAddUnderNew_Click(sender, e)
            Case TableOfSaleEstimates.Name.TechnicalSpecifications
                mnuTechnicalSpecificationAddUnderNew_Click(sender, e)
            Case TableOfSaleEstimates.Name.Contractors
                mnuContractAddUnderNew_Click(sender, e)
            Case TableOfSaleEstimates.Name.Dimensions
                mnuDimensionAddUnit_Click(sender, e)
            Case TableOfSaleEstimates.Name.VAT
                mnuVATSAdd_Click(sender, e)
            Case Else

        End Select
    End Sub

    ''' <summary>
    ''' Quantities, locations, estimated specifications, articles, building contract, technical
    ''' specifications and contractors duplicate. General data, dimensions and VAT fall to Case Else,
    ''' so all three do nothing.
    ''' </summary>
    Private Sub btDuplicate_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btDuplicate.Click
        ' This handler has no read-only check, unlike the add, shift and remove handlers.
        Select Case ToolChecked
            Case TableOfSaleEstimates.Name.Quantitative
                mnuQuantitativeDuplicate_Click(sender, e)
            Case TableOfSaleEstimates.Name.Locations
                mnuLocationsDuplicate_Click(sender, e)
            Case TableOfSaleEstimates.Name.EstimatedSpecifications
                mnuEstimatedSpecsDuplicate_Click(sender, e)
            Case TableOfSaleEstimates.Name.Articles
                mnuArticleDuplicate_Click(sender, e)
            Case TableOfSaleEstimates.Name.BuildingContract
                mnuBuildingContractDuplicate_Click(sender, e)
            Case TableOfSaleEstimates.Name.TechnicalSpecifications
                mnuTechnicalSpecificationDuplicate_Click(sender, e)
            Case TableOfSaleEstimates.Name.Contractors
                mnuContractDuplicate_Click(sender, e)
            Case Else

        End Select
    End Sub

    ''' <summary>
    ''' Only the quantities, locations, estimated specifications, articles, building contract and
    ''' technical specifications views are forwarded. General data, dimensions and VAT fall into
    ''' Case Else.
    ''' </summary>
    Private Sub btShift_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btShift.Click
        If mSaleEstimates.ReadOnly Then Exit Sub
        Select Case ToolChecked
            Case TableOfSaleEstimates.Name.Quantitative
                mnuQuantitativeShift_Click(sender, e)
            Case TableOfSaleEstimates.Name.Locations
                mnuLocationsShift_Click(sender, e)
            Case TableOfSaleEstimates.Name.EstimatedSpecifications
                mnuEstimatedSpecsShift_Click(sender, e)
            Case TableOfSaleEstimates.Name.Articles
                mnuArticleShift_Click(sender, e)
            Case TableOfSaleEstimates.Name.BuildingContract
                mnuBuildingContractShift_Click(sender, e)
            Case TableOfSaleEstimates.Name.TechnicalSpecifications
                mnuTechnicalSpecificationShift_Click(sender, e)
            ' Contractors matches this case, but the case has no statement, so shifting in that
            ' view does nothing.
            Case TableOfSaleEstimates.Name.Contractors
            Case Else

        End Select
    End Sub

    ''' <summary>
    ''' Removal covers all ten views and is blocked when the estimate is read-only.
    ''' </summary>
    Private Sub btRemove_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btRemove.Click
        If mSaleEstimates.ReadOnly Then Exit Sub
        Select Case ToolChecked
            Case TableOfSaleEstimates.Name.Generals
                mnuUserParametersRemove_Click(sender, e)
            Case TableOfSaleEstimates.Name.Quantitative
                mnuQuantitativeRemove_Click(sender, e)
            Case TableOfSaleEstimates.Name.Locations
                mnuLocationsRemove_Click(sender, e)
            Case TableOfSaleEstimates.Name.EstimatedSpecifications
                mnuEstimatedSpecsRemove_Click(sender, e)
            Case TableOfSaleEstimates.Name.Articles
                mnuArticleRemove_Click(sender, e)
            Case TableOfSaleEstimates.Name.BuildingContract
                mnuBuildingContractRemove_Click(sender, e)
            Case TableOfSaleEstimates.Name.TechnicalSpecifications
                mnuTechnicalSpecificationRemove_Click(sender, e)
            Case TableOfSaleEstimates.Name.Contractors
                mnuContractRemove_Click(sender, e)
            Case TableOfSaleEstimates.Name.Dimensions
                mnuDimensionRemove_Click(sender, e)
            Case TableOfSaleEstimates.Name.VAT
                mnuVATSRemove_Click(sender, e)
            Case Else

        End Select
    End Sub

    ''' <summary>
    ''' Selection is delegated to ActiveView_SelectionAll, which picks the target view itself rather
    ''' than switching on ToolChecked here.
    ''' </summary>
    Private Sub btSelectAll_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btSelectAll.Click
        ActiveView_SelectionAll()
    End Sub

    ''' <summary>
    ''' The wait cursor is shown only for the duration of the call. The same routine serves both
    ''' directions: True selects by parameters and False unselects.
    ''' </summary>
    Private Sub btSelectByParameters_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btSelectByParameters.Click
        Me.Cursor = Cursors.WaitCursor

        ShowSelectionByParameters(True)

        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Unselecting is delegated in the same way as selecting all.
    ''' </summary>
    Private Sub btUnselectAll_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btUnselectAll.Click
        ActiveView_UnSelectionAll()
    End Sub

    ''' <summary>
    ''' Mirrors select-by-parameters with False, running the same parameter dialog to unselect
    ''' instead of select.
    ''' </summary>
    Private Sub btUnselectByParameters_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btUnselectByParameters.Click
        Me.Cursor = Cursors.WaitCursor

        ShowSelectionByParameters(False)

        Me.Cursor = Cursors.Default
    End Sub
#End Region

End Class
