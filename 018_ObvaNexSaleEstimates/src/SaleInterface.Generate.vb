' Builds and drives the sale-estimate control's generate menus, and keeps its menus and shared
' toolbar buttons in step with each tree view's data and selection. Menu_CreateGenerates puts one
' menu item per entry of mSaleEstimates.Generates into each of nine Generate submenus and stores
' the entry in the item's Tag, which Generate_Click later reads back; GeneratePDF_Click reads a
' PDF definition from Tag the same way. The per-view ODS and DEV handlers all forward to the
' estimated-specs handlers, so generation and its error reporting follow one path. Each
' Selections_Changed handler first sets that view's menu items, then copies their states onto the
' btModify, btAdd…, btRemove and btSelect… buttons that every view shares, so the handler that ran
' last decides what those buttons show. Undo and Redo call mSaleEstimates.Undo and then refresh
' the tool state and the active control.
Imports ObvaNex.Library
Imports ObvaNex.Library.Translation

Partial Public Class SaleInterface
    Inherits System.Windows.Forms.UserControl

#Region " Generate "
    ''' <summary>
    ''' Empties the nine GeneratePDF submenus. When IsEmpty is True, each submenu gets back its own
    ''' Empty item, which is an existing field and not a new object, so the same placeholder
    ''' instance is reused on every call. When IsEmpty is False, all nine submenus are left with no
    ''' items.
    ''' </summary>
    Private Sub Menu_CreatePDF_Clear(ByVal IsEmpty As Boolean)
        mnuUserParametersGeneratePDF.DropDownItems.Clear()
        mnuQuantitativeGeneratePDF.DropDownItems.Clear()
        mnuLocationsGeneratePDF.DropDownItems.Clear()
        mnuEstimatedSpecsGeneratePDF.DropDownItems.Clear()
        mnuArticleGeneratePDF.DropDownItems.Clear()
        mnuBuildingContractGeneratePDF.DropDownItems.Clear()
        mnuTechnicalSpecificationGeneratePDF.DropDownItems.Clear()
        mnuContractGeneratePDF.DropDownItems.Clear()
        mnuDimensionGeneratePDF.DropDownItems.Clear()

        If IsEmpty Then
            mnuUserParametersGeneratePDF.DropDownItems.Add(mnuUserParametersGeneratePDFEmpty)
            mnuQuantitativeGeneratePDF.DropDownItems.Add(mnuQuantitativeGeneratePDFEmpty)
            mnuLocationsGeneratePDF.DropDownItems.Add(mnuLocationsGeneratePDFEmpty)
            mnuEstimatedSpecsGeneratePDF.DropDownItems.Add(mnuEstimatedSpecsGeneratePDFEmpty)
            mnuArticleGeneratePDF.DropDownItems.Add(mnuArticleGeneratePDFEmpty)
            mnuBuildingContractGeneratePDF.DropDownItems.Add(mnuBuildingContractGeneratePDFEmpty)
            mnuTechnicalSpecificationGeneratePDF.DropDownItems.Add(mnuTechnicalSpecificationGeneratePDFEmpty)
            mnuContractGeneratePDF.DropDownItems.Add(mnuContractGeneratePDFEmpty)
            mnuDimensionGeneratePDF.DropDownItems.Add(mnuDimensionGeneratePDFEmpty)
        End If
    End Sub

    ''' <summary>
    ''' Runs only when an estimate is loaded and it has at least one generator; otherwise the nine
    ''' Generate submenus are left as they are. Nothing is removed first, so each call adds another
    ''' separator and another full set of generator items to every submenu.
    ''' </summary>
    Private Sub Menu_CreateGenerates()
        If mSaleEstimates IsNot Nothing AndAlso mSaleEstimates.Generates.Count > 0 Then
            Menu_CreateGenerates(mnuUserParametersGenerate.DropDownItems)
            Menu_CreateGenerates(mnuQuantitativeGenerate.DropDownItems)
            Menu_CreateGenerates(mnuLocationsGenerate.DropDownItems)
            Menu_CreateGenerates(mnuEstimatedSpecsGenerate.DropDownItems)
            Menu_CreateGenerates(mnuArticleGenerate.DropDownItems)
            Menu_CreateGenerates(mnuBuildingContractGenerate.DropDownItems)
            Menu_CreateGenerates(mnuTechnicalSpecificationGenerate.DropDownItems)
            Menu_CreateGenerates(mnuContractGenerate.DropDownItems)
            Menu_CreateGenerates(mnuDimensionGenerate.DropDownItems)
        End If
    End Sub
    ''' <summary>
    ''' Inserts at index 0 each time, so every insert pushes the earlier ones down. For generators
    ''' A, B, C the submenu ends as C, B, A, separator, then the items that were already there.
    ''' </summary>
    Private Sub Menu_CreateGenerates(ByVal SubItems As ToolStripItemCollection)
        Dim Separator As New ToolStripSeparator()
        SubItems.Insert(0, Separator)

        For Index As Integer = 0 To mSaleEstimates.Generates.Count - 1
            Dim Generate As New ToolStripMenuItem(mSaleEstimates.Generates.Item(Index).Name, Nothing, AddressOf Generate_Click)
            ' Tag holds the generator object itself; Generate_Click reads it back from the clicked
            ' item and makes no lookup by name.
            Generate.Tag = mSaleEstimates.Generates.Item(Index)
            Dim menu As ToolStripItem = Generate
            SubItems.Insert(0, menu)
        Next
    End Sub
    ''' <summary>
    ''' Any exception from generation is reported through SendMessageBox with an exclamation style
    ''' and does not escape the click event.
    ''' </summary>
    Private Sub mnuEstimatedSpecsGenerateODS_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuEstimatedSpecsGenerateODS.Click
        Try
            mSaleEstimates.Generates.GenerateODS()
        Catch ex As Exception
            SendMessageBox(mSaleEstimates, MsgBoxStyle.Exclamation, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Same error handling as the ODS handler: failures are shown to the user and do not propagate.
    ''' </summary>
    Private Sub mnuEstimatedSpecsGenerateDEV_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuEstimatedSpecsGenerateDEV.Click
        Try
            mSaleEstimates.Generates.GenerateDev()
        Catch ex As Exception
            SendMessageBox(mSaleEstimates, MsgBoxStyle.Exclamation, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Every per-view ODS handler forwards here with Nothing for sender and e; the target ignores
    ''' both, so the result is the same whichever view's menu was used.
    ''' </summary>
    Private Sub mnuUserParametersGenerateODS_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuUserParametersGenerateODS.Click
        mnuEstimatedSpecsGenerateODS_Click(Nothing, Nothing)
    End Sub
    Private Sub mnuQuantitativeGenerateODS_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuQuantitativeGenerateODS.Click
        mnuEstimatedSpecsGenerateODS_Click(Nothing, Nothing)
    End Sub
    Private Sub mnuLocationsGenerateODS_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuLocationsGenerateODS.Click
        mnuEstimatedSpecsGenerateODS_Click(Nothing, Nothing)
    End Sub
    Private Sub mnuArticleGenerateODS_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuArticleGenerateODS.Click
        mnuEstimatedSpecsGenerateODS_Click(Nothing, Nothing)
    End Sub
    Private Sub mnuBuildingContractGenerateODS_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuBuildingContractGenerateODS.Click
        mnuEstimatedSpecsGenerateODS_Click(Nothing, Nothing)
    End Sub
    Private Sub mnuTechnicalSpecificationGenerateODS_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuTechnicalSpecificationGenerateODS.Click
        mnuEstimatedSpecsGenerateODS_Click(Nothing, Nothing)
    End Sub
    Private Sub mnuContractGenerateODS_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuContractGenerateODS.Click
        mnuEstimatedSpecsGenerateODS_Click(Nothing, Nothing)
    End Sub
    Private Sub mnuDimensionGenerateODS_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuDimensionGenerateODS.Click
        mnuEstimatedSpecsGenerateODS_Click(Nothing, Nothing)
    End Sub
    ''' <summary>
    ''' Every per-view DEV handler forwards to the estimated-specs DEV handler with Nothing
    ''' arguments, which that handler never reads.
    ''' </summary>
    Private Sub mnuUserParametersGenerateDEV_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuUserParametersGenerateDEV.Click
        mnuEstimatedSpecsGenerateDEV_Click(Nothing, Nothing)
    End Sub
    Private Sub mnuQuantitativeGenerateDEV_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuQuantitativeGenerateDEV.Click
        mnuEstimatedSpecsGenerateDEV_Click(Nothing, Nothing)
    End Sub
    Private Sub mnuLocationsGenerateDEV_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuLocationsGenerateDEV.Click
        mnuEstimatedSpecsGenerateDEV_Click(Nothing, Nothing)
    End Sub
    Private Sub mnuArticleGenerateDEV_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuArticleGenerateDEV.Click
        mnuEstimatedSpecsGenerateDEV_Click(Nothing, Nothing)
    End Sub
    Private Sub mnuBuildingContractGenerateDEV_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuBuildingContractGenerateDEV.Click
        mnuEstimatedSpecsGenerateDEV_Click(Nothing, Nothing)
    End Sub
    Private Sub mnuTechnicalSpecificationGenerateDEV_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuTechnicalSpecificationGenerateDEV.Click
        mnuEstimatedSpecsGenerateDEV_Click(Nothing, Nothing)
    End Sub
    Private Sub mnuContractGenerateDEV_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuContractGenerateDEV.Click
        mnuEstimatedSpecsGenerateDEV_Click(Nothing, Nothing)
    End Sub
    Private Sub mnuDimensionGenerateDEV_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuDimensionGenerateDEV.Click
        mnuEstimatedSpecsGenerateDEV_Click(Nothing, Nothing)
    End Sub
    ''' <summary>
    ''' Has no Handles clause; it is wired as the click handler of each item built by
    ''' Menu_CreateGenerates. The generator's Generate runs only when its Initialize returns True
    ''' for the current estimate.
    ''' </summary>
    Private Sub Generate_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            ' Tag is read through late binding because sender is typed Object; if the Tag does not
            ' hold an IGenerate, the conversion throws and the Catch below reports it.
            Dim oGenerate As IGenerate = sender.tag
            If oGenerate.Initialize(mSaleEstimates) Then oGenerate.Generate()
        Catch ex As Exception
            SendMessageBox(mSaleEstimates, MsgBoxStyle.Exclamation, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Has no Handles clause, so it runs only for items that are given it as their click handler;
    ''' the item's Tag must hold a CreatePDF_Define.
    ''' </summary>
    Private Sub GeneratePDF_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            Dim oGeneratePDF As CreatePDF_Define = sender.tag
            ' The Ctrl key state is read at the moment of the click: with Ctrl held, the
            ' definition is opened in the frmPDFFrom dialog; without it, the PDF is generated at
            ' once with no dialog.
            If My.Computer.Keyboard.CtrlKeyDown Then
                Using ofPDF As New frmPDFFrom
                    ofPDF.Initialize(mSaleEstimates, oGeneratePDF)
                    ofPDF.ShowDialog()
                    ' The Using block disposes the dialog after this explicit Close.
                    ofPDF.Close()
                End Using
            Else
                oGeneratePDF.Generate(mSaleEstimates)
            End If
        Catch ex As Exception
            SendMessageBox(mSaleEstimates, MsgBoxStyle.Exclamation, ex)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Opens a tree selection dialog in which folders cannot be chosen. It is preselected with the
    ''' current batch allocation of the node selected in cvEstimatedSpecs, and its library view is
    ''' filled from mSaleEstimates.Contractors.
    ''' </summary>
    Private Sub mnuBatchAllocation_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuBatchAllocation.Click
        ' Allocation is indexed by the selected node; it is read here to preselect the dialog and
        ' written back below under the same index.
        Using DlgAllocation As New ObvaNex.Library.frmSelectionInTree With {.FolderIsSelectable = False, .SelectedCode = mSaleEstimates.Generalities.BatchAllocations.Allocation(cvEstimatedSpecs.SelectedNode)}
            mSaleEstimates.Contractors.SetToControlView(DlgAllocation.LibraryView)
            ' Unless the dialog returns OK, no undo group is added and the allocation is not
            ' written.
            If DlgAllocation.ShowDialog(False) = Windows.Forms.DialogResult.OK Then
                ' The undo group, labelled with a translated message, is added before the
                ' allocation is changed.
                mSaleEstimates.Undo.AddGroupe(Translator.Translate(ObvaNex.Library.Translation.Message.Cst_User_CodeBatchAllocation))
                mSaleEstimates.Generalities.BatchAllocations.Allocation(cvEstimatedSpecs.SelectedNode) = DlgAllocation.SelectedCode
            End If
            DlgAllocation.Close()
        End Using
    End Sub

    ''' <summary>
    ''' The toolbar buttons call the public Undo and Redo, so buttons and outside callers go through
    ''' the same refresh sequence.
    ''' </summary>
    Private Sub btUndo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btUndo.Click
        Undo()
    End Sub
    Private Sub btRedo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btRedo.Click
        Redo()
    End Sub
    ''' <summary>
    ''' Reverts the last change through the estimate's undo store. Assigning ToolChecked to itself
    ''' only re-runs its setter with the current value, and the active control is then passed to
    ''' OnActiveControlChanged so it refreshes after the data has changed.
    ''' </summary>
    Public Sub Undo()
        mSaleEstimates.Undo.Undo()
        ToolChecked = ToolChecked
        OnActiveControlChanged(GetActiveControl)
    End Sub
    ''' <summary>
    ''' Mirrors Undo step for step, but re-applies a change instead of reverting it.
    ''' </summary>
    Public Sub Redo()
        mSaleEstimates.Undo.Redo()
        ToolChecked = ToolChecked
        OnActiveControlChanged(GetActiveControl)
    End Sub

#Region " Changed selected node method."
    ''' <summary>
    ''' After posting USER_MENUADD to the child and before updating the status tool, decides whether
    ''' batch allocation is offered for the newly selected node.
    ''' </summary>
    Private Sub cvEstimatedSpecs_SelectedNode_Changed(ByVal Code As String) Handles cvEstimatedSpecs.SelectedNode_Changed
        SendMessageToChild(USER_MENUADD, 0, 0)

        ' OrElse short-circuits from left to right, so ReadOnly and Count are never read on a Data
        ' that is Nothing.
        If (mSaleEstimates.ReadOnly) OrElse (cvEstimatedSpecs.Data Is Nothing) OrElse (cvEstimatedSpecs.Data.ReadOnly) OrElse (cvEstimatedSpecs.Data.Count = 0) Then
            mnuBatchAllocation.Enabled = False
        Else
            ' Enabled only for a non-empty code that does not contain the estimate's
            ' CodeDelimitation; an empty code, or one that contains the delimiter anywhere,
            ' disables the item.
            mnuBatchAllocation.Enabled = (Code.Length > 0) AndAlso (Not Code.Contains(mSaleEstimates.EstimatedSpecifications.CodeDelimitation))
        End If
        UpdateStatusTool()
    End Sub
    ''' <summary>
    ''' IntNbNodes is the node count, which is 0 when Data is Nothing.
    ''' mnuEstimatedSpecsAddBottom.Enabled serves as the editable flag: it is True only when the
    ''' data and the estimate are both writable. The rest of the menu and toolbar state is derived
    ''' from these two values and from the selection count.
    ''' </summary>
    Private Sub cvEstimatedSpecs_Selections_Changed() Handles cvEstimatedSpecs.Selections_Changed
        Dim IntNbNodes As Integer
        If cvEstimatedSpecs.Data Is Nothing Then
            IntNbNodes = 0
            mnuEstimatedSpecsAddBottom.Enabled = False
        ElseIf cvEstimatedSpecs.Data.ReadOnly OrElse mSaleEstimates.ReadOnly Then
            IntNbNodes = cvEstimatedSpecs.Data.Count
            mnuEstimatedSpecsAddBottom.Enabled = False
        Else
            IntNbNodes = cvEstimatedSpecs.Data.Count
            mnuEstimatedSpecsAddBottom.Enabled = True
        End If

        ' Nodes that cannot be edited are treated like an empty view, so duplicate and shift are
        ' hidden and remove and recodify are disabled.
        If (IntNbNodes = 0) OrElse (Not mnuEstimatedSpecsAddBottom.Enabled) Then
            mnuEstimatedSpecsDuplicate.Visible = False
            mnuEstimatedSpecsShift.Visible = False
            mnuEstimatedSpecsRemove.Enabled = False
            mnuRecodify.Enabled = False
            btDuplicate.Enabled = False
            btShift.Enabled = False
        Else
            ' Duplicate and shift are shown only while nothing is selected, so they act on the
            ' current node rather than on a multiple selection.
            mnuEstimatedSpecsDuplicate.Visible = (cvEstimatedSpecs.Selections.Count = 0)
            mnuEstimatedSpecsShift.Visible = (cvEstimatedSpecs.Selections.Count = 0)
            mnuEstimatedSpecsRemove.Enabled = True
            mnuRecodify.Enabled = True
            btDuplicate.Enabled = (cvEstimatedSpecs.Selections.Count = 0)
            btShift.Enabled = (cvEstimatedSpecs.Selections.Count = 0)
        End If
        ' These states hold whether or not the view is editable: ModifyGravity needs only at least
        ' one node, and Modify is visible only while something is selected.
        mnuEstimatedSpecsModify.Visible = (cvEstimatedSpecs.Selections.Count > 0)
        mnuEstimatedSpecsModifyGravity.Enabled = (IntNbNodes > 0)
        mnuEstimatedSpecsAddUnder.Enabled = mnuEstimatedSpecsAddBottom.Enabled
        ' Select-all is offered only when some nodes are still unselected: with 5 nodes and 2
        ' selected it is enabled, and with 5 of 5 selected, or 0 nodes, it is disabled.
        ' Select-by-parameters follows the same state.
        mnuEstimatedSpecsSelectAll.Enabled = (IntNbNodes > 0) AndAlso (IntNbNodes <> cvEstimatedSpecs.Selections.Count)
        mnuEstimatedSpecsSelectByParameters.Enabled = mnuEstimatedSpecsSelectAll.Enabled
        mnuEstimatedSpecsUnselectAll.Enabled = Not (cvEstimatedSpecs.Selections.Count = 0)
        mnuEstimatedSpecsUnselectByParameters.Enabled = mnuEstimatedSpecsUnselectAll.Enabled

        ' The bt… buttons are shared by all views and are copied from this view's menu items, so
        ' they show the state of the view whose handler ran last.
        btModify.Enabled = mnuEstimatedSpecsModifyGravity.Enabled
        btAddSameLevel.Enabled = mnuEstimatedSpecsAddBottom.Enabled
        btAddUnder.Enabled = mnuEstimatedSpecsAddUnder.Enabled
        btRemove.Enabled = mnuEstimatedSpecsRemove.Enabled
        btSelectAll.Enabled = mnuEstimatedSpecsSelectAll.Enabled
        btSelectByParameters.Enabled = mnuEstimatedSpecsSelectByParameters.Enabled
        btUnselectAll.Enabled = mnuEstimatedSpecsUnselectAll.Enabled
        btUnselectByParameters.Enabled = mnuEstimatedSpecsUnselectByParameters.Enabled
    End Sub

    ''' <summary>
    ''' Like the other SelectedNode_Changed handlers except the estimated-specs one, it only posts
    ''' USER_MENUADD to the child and refreshes the status tool.
    ''' </summary>
    Private Sub cvArticles_SelectedNode_Changed(ByVal Code As String) Handles cvArticles.SelectedNode_Changed
        SendMessageToChild(USER_MENUADD, 0, 0)
        UpdateStatusTool()
    End Sub
    ''' <summary>
    ''' Applies the same rules as the estimated-specs handler to cvArticles, except that there is no
    ''' recodify item here.
    ''' </summary>
    Private Sub cvArticles_Selections_Changed() Handles cvArticles.Selections_Changed
        Dim IntNbNodes As Integer
        If cvArticles.Data Is Nothing Then
            IntNbNodes = 0
            mnuArticleAddBottom.Enabled = False
        ElseIf cvArticles.Data.ReadOnly OrElse mSaleEstimates.ReadOnly Then
            IntNbNodes = cvArticles.Data.Count
            mnuArticleAddBottom.Enabled = False
        Else
            IntNbNodes = cvArticles.Data.Count
            mnuArticleAddBottom.Enabled = True
        End If

        ' As with estimated specs, an empty or non-editable article view hides duplicate and shift
        ' and disables remove and both shared buttons.
        If (IntNbNodes = 0) OrElse (Not mnuArticleAddBottom.Enabled) Then
            mnuArticleModifyGravity.Enabled = False
            mnuArticleDuplicate.Visible = False
            mnuArticleShift.Visible = False
            mnuArticleRemove.Enabled = False
            btDuplicate.Enabled = False
            btShift.Enabled = False
        Else
            mnuArticleDuplicate.Visible = (cvArticles.Selections.Count = 0)
            mnuArticleShift.Visible = (cvArticles.Selections.Count = 0)
            mnuArticleRemove.Enabled = True
            btDuplicate.Enabled = (cvArticles.Selections.Count = 0)
            btShift.Enabled = (cvArticles.Selections.Count = 0)
        End If
        mnuArticleModify.Visible = (cvArticles.Selections.Count > 0)
        mnuArticleModifyGravity.Enabled = (IntNbNodes > 0)
        mnuArticleAddUnder.Enabled = mnuArticleAddBottom.Enabled
        ' Same rule as before: enabled only when at least one node exists and not every node is
        ' selected.
        mnuArticleSelectAll.Enabled = (IntNbNodes > 0) AndAlso (IntNbNodes <> cvArticles.Selections.Count)
        mnuArticleSelectByParameters.Enabled = mnuArticleSelectAll.Enabled
        mnuArticleUnselectall.Enabled = Not (cvArticles.Selections.Count = 0)
        mnuArticleUnselectByParameters.Enabled = mnuArticleUnselectall.Enabled

        btModify.Enabled = mnuArticleModifyGravity.Enabled
        btAddSameLevel.Enabled = mnuArticleAddBottom.Enabled
        btAddUnder.Enabled = mnuArticleAddUnder.Enabled
        btRemove.Enabled = mnuArticleRemove.Enabled
        btSelectAll.Enabled = mnuArticleSelectAll.Enabled
        btSelectByParameters.Enabled = mnuArticleSelectByParameters.Enabled
        btUnselectAll.Enabled = mnuArticleUnselectall.Enabled
        btUnselectByParameters.Enabled = mnuArticleUnselectByParameters.Enabled
    End Sub

    Private Sub cvBuildingContract_SelectedNode_Changed(ByVal Code As String) Handles cvBuildingContract.SelectedNode_Changed
        SendMessageToChild(USER_MENUADD, 0, 0)
        UpdateStatusTool()
    End Sub
    ''' <summary>
    ''' Same rules applied to cvBuildingContract, with no recodify item; the shared buttons are
    ''' again overwritten with this view's states.
    ''' </summary>
    Private Sub cvBuildingContract_Selections_Changed() Handles cvBuildingContract.Selections_Changed
        Dim IntNbNodes As Integer
        If cvBuildingContract.Data Is Nothing Then
            IntNbNodes = 0
            mnuBuildingContractAddBottom.Enabled = False
        ElseIf cvBuildingContract.Data.ReadOnly OrElse mSaleEstimates.ReadOnly Then
            IntNbNodes = cvBuildingContract.Data.Count
            mnuBuildingContractAddBottom.Enabled = False
        Else
            IntNbNodes = cvBuildingContract.Data.Count
            mnuBuildingContractAddBottom.Enabled = True
        End If

        ' Nodes that cannot be edited are treated like an empty view, which disables remove and
        ' the shared duplicate and shift buttons.
        If (IntNbNodes = 0) OrElse (Not mnuBuildingContractAddBottom.Enabled) Then
            mnuBuildingContractDuplicate.Visible = False
            mnuBuildingContractShift.Visible = False
            mnuBuildingContractRemove.Enabled = False
            btDuplicate.Enabled = False
            btShift.Enabled = False
        Else
            mnuBuildingContractDuplicate.Visible = (cvBuildingContract.Selections.Count = 0)
            mnuBuildingContractShift.Visible = (cvBuildingContract.Selections.Count = 0)
            mnuBuildingContractRemove.Enabled = True
            btDuplicate.Enabled = (cvBuildingContract.Selections.Count = 0)
            btShift.Enabled = (cvBuildingContract.Selections.Count = 0)
        End If
        mnuBuildingContractModify.Visible = (cvBuildingContract.Selections.Count > 0)
        mnuBuildingContractModifyGravity.Enabled = (IntNbNodes > 0)
        mnuBuildingContractAddUnder.Enabled = mnuBuildingContractAddBottom.Enabled
        mnuBuildingContractSelectAll.Enabled = (IntNbNodes > 0) AndAlso (IntNbNodes <> cvBuildingContract.Selections.Count)
        mnuBuildingContractSelectByParameters.Enabled = mnuBuildingContractSelectAll.Enabled
        mnuBuildingContractUnselectall.Enabled = Not (cvBuildingContract.Selections.Count = 0)
        mnuBuildingContractUnselectByParameters.Enabled = mnuBuildingContractUnselectall.Enabled

        btModify.Enabled = mnuBuildingContractModifyGravity.Enabled
        btAddSameLevel.Enabled = mnuBuildingContractAddBottom.Enabled
        btAddUnder.Enabled = mnuBuildingContractAddUnder.Enabled
        btRemove.Enabled = mnuBuildingContractRemove.Enabled
        btSelectAll.Enabled = mnuBuildingContractSelectAll.Enabled
        btSelectByParameters.Enabled = mnuBuildingContractSelectByParameters.Enabled
        btUnselectAll.Enabled = mnuBuildingContractUnselectall.Enabled
        btUnselectByParameters.Enabled = mnuBuildingContractUnselectByParameters.Enabled
    End Sub

    Private Sub cvTechnicalSpecification_SelectedNode_Changed(ByVal Code As String) Handles cvTechnicalSpecification.SelectedNode_Changed
        SendMessageToChild(USER_MENUADD, 0, 0)
        UpdateStatusTool()
    End Sub
    ''' <summary>
    ''' Same rules applied to cvTechnicalSpecification; duplicate and shift are shown only while the
    ''' selection is empty and the view is editable.
    ''' </summary>
    Private Sub cvTechnicalSpecification_Selections_Changed() Handles cvTechnicalSpecification.Selections_Changed
        Dim IntNbNodes As Integer
        If cvTechnicalSpecification.Data Is Nothing Then
            IntNbNodes = 0
            mnuTechnicalSpecificationAddBottom.Enabled = False
        ElseIf cvTechnicalSpecification.Data.ReadOnly OrElse mSaleEstimates.ReadOnly Then
            IntNbNodes = cvTechnicalSpecification.Data.Count
            mnuTechnicalSpecificationAddBottom.Enabled = False
        Else
            IntNbNodes = cvTechnicalSpecification.Data.Count
            mnuTechnicalSpecificationAddBottom.Enabled = True
        End If

        ' An empty or read-only view hides duplicate and shift, disables remove, and turns off the
        ' shared duplicate and shift buttons.
        If (IntNbNodes = 0) OrElse (Not mnuTechnicalSpecificationAddBottom.Enabled) Then
            mnuTechnicalSpecificationDuplicate.Visible = False
            mnuTechnicalSpecificationShift.Visible = False
            mnuTechnicalSpecificationRemove.Enabled = False
            btDuplicate.Enabled = False
            btShift.Enabled = False
        Else
            mnuTechnicalSpecificationDuplicate.Visible = (cvTechnicalSpecification.Selections.Count = 0)
            mnuTechnicalSpecificationShift.Visible = (cvTechnicalSpecification.Selections.Count = 0)
            mnuTechnicalSpecificationRemove.Enabled = True
            btDuplicate.Enabled = (cvTechnicalSpecification.Selections.Count = 0)
            btShift.Enabled = (cvTechnicalSpecification.Selections.Count = 0)
        End If
        mnuTechnicalSpecificationModify.Visible = (cvTechnicalSpecification.Selections.Count > 0)
        mnuTechnicalSpecificationModifyGravity.Enabled = (IntNbNodes > 0)
        mnuTechnicalSpecificationAddUnder.Enabled = mnuTechnicalSpecificationAddBottom.Enabled
        mnuTechnicalSpecificationSelectAll.Enabled = (IntNbNodes > 0) AndAlso (IntNbNodes <> cvTechnicalSpecification.Selections.Count)
        mnuTechnicalSpecificationSelectByParameters.Enabled = mnuTechnicalSpecificationSelectAll.Enabled
        mnuTechnicalSpecificationUnselectall.Enabled = Not (cvTechnicalSpecification.Selections.Count = 0)
        mnuTechnicalSpecificationUnselectByParameters.Enabled = mnuTechnicalSpecificationUnselectall.Enabled

        btModify.Enabled = mnuTechnicalSpecificationModifyGravity.Enabled
        btAddSameLevel.Enabled = mnuTechnicalSpecificationAddBottom.Enabled
        btAddUnder.Enabled = mnuTechnicalSpecificationAddUnder.Enabled
        btRemove.Enabled = mnuTechnicalSpecificationRemove.Enabled
        btSelectAll.Enabled = mnuTechnicalSpecificationSelectAll.Enabled
        btSelectByParameters.Enabled = mnuTechnicalSpecificationSelectByParameters.Enabled
        btUnselectAll.Enabled = mnuTechnicalSpecificationUnselectall.Enabled
        btUnselectByParameters.Enabled = mnuTechnicalSpecificationUnselectByParameters.Enabled
    End Sub

    Private Sub cvContractors_SelectedNode_Changed(ByVal Code As String) Handles cvContractors.SelectedNode_Changed
        SendMessageToChild(USER_MENUADD, 0, 0)
        UpdateStatusTool()
    End Sub
    ''' <summary>
    ''' Same rules applied to cvContractors, which has no shift menu item. The duplicate menu item
    ''' can be shown, but the shared btDuplicate is always disabled for this view, while btShift
    ''' still follows the empty-selection rule.
    ''' </summary>
    Private Sub cvContractors_Selections_Changed() Handles cvContractors.Selections_Changed
        Dim IntNbNodes As Integer
        If cvContractors.Data Is Nothing Then
            IntNbNodes = 0
            mnuContractAddBottom.Enabled = False
        ElseIf cvContractors.Data.ReadOnly OrElse mSaleEstimates.ReadOnly Then
            IntNbNodes = cvContractors.Data.Count
            mnuContractAddBottom.Enabled = False
        Else
            IntNbNodes = cvContractors.Data.Count
            mnuContractAddBottom.Enabled = True
        End If

        ' An empty or non-editable contractors view hides duplicate, disables remove and turns off
        ' btShift.
        If (IntNbNodes = 0) OrElse (Not mnuContractAddBottom.Enabled) Then
            mnuContractDuplicate.Visible = False
            mnuContractRemove.Enabled = False
            btShift.Enabled = False
        Else
            mnuContractDuplicate.Visible = (cvContractors.Selections.Count = 0)

            mnuContractRemove.Enabled = True
            btShift.Enabled = (cvContractors.Selections.Count = 0)
        End If
        mnuContractModify.Visible = (cvContractors.Selections.Count > 0)
        mnuContractModifyGravity.Enabled = (IntNbNodes > 0)
        mnuContractAddUnder.Enabled = mnuContractAddBottom.Enabled
        mnuContractSelectAll.Enabled = (IntNbNodes > 0) AndAlso (IntNbNodes <> cvContractors.Selections.Count)
        mnuContractSelectByParameters.Enabled = mnuContractSelectAll.Enabled
        mnuContractUnselectall.Enabled = Not (cvContractors.Selections.Count = 0)
        mnuContractUnselectByParameters.Enabled = mnuContractUnselectall.Enabled

        btModify.Enabled = mnuContractModifyGravity.Enabled
        btAddSameLevel.Enabled = mnuContractAddBottom.Enabled
        btAddUnder.Enabled = mnuContractAddUnder.Enabled
        ' Set to False whatever the data or selection, so duplicating is never offered from the
        ' toolbar while this view drives the buttons.
        btDuplicate.Enabled = False
        btRemove.Enabled = mnuContractRemove.Enabled
        btSelectAll.Enabled = mnuContractSelectAll.Enabled
        btSelectByParameters.Enabled = mnuContractSelectByParameters.Enabled
        btUnselectAll.Enabled = mnuContractUnselectall.Enabled
        btUnselectByParameters.Enabled = mnuContractUnselectByParameters.Enabled
    End Sub

    Private Sub cvDimensions_SelectedNode_Changed(ByVal Code As String) Handles cvDimensions.SelectedNode_Changed
        SendMessageToChild(USER_MENUADD, 0, 0)
        UpdateStatusTool()
    End Sub
    ''' <summary>
    ''' mnuDimensionAddDim is the add-at-same-level item and the editable flag, and
    ''' mnuDimensionAddUnit is the add-under item; both are enabled only when the dimension data and
    ''' the estimate are writable.
    ''' </summary>
    Private Sub cvDimensions_Selections_Changed() Handles cvDimensions.Selections_Changed
        Dim IntNbNodes As Integer
        If cvDimensions.Data Is Nothing Then
            IntNbNodes = 0
            mnuDimensionAddDim.Enabled = False
        ElseIf cvDimensions.Data.ReadOnly OrElse mSaleEstimates.ReadOnly Then
            IntNbNodes = cvDimensions.Data.Count
            mnuDimensionAddDim.Enabled = False
        Else
            IntNbNodes = cvDimensions.Data.Count
            mnuDimensionAddDim.Enabled = True
        End If

        ' Remove needs at least one node and an editable view; no duplicate or shift items are
        ' involved here.
        If (IntNbNodes = 0) OrElse (Not mnuDimensionAddDim.Enabled) Then
            mnuDimensionRemove.Enabled = False
        Else
            mnuDimensionRemove.Enabled = True
        End If
        mnuDimensionModify.Visible = (cvDimensions.Selections.Count > 0)
        mnuDimensionModifyGravity.Enabled = (IntNbNodes > 0)
        mnuDimensionAddUnit.Enabled = mnuDimensionAddDim.Enabled
        mnuDimensionSelectAll.Enabled = (IntNbNodes > 0) AndAlso (IntNbNodes <> cvDimensions.Selections.Count)
        mnuDimensionSelectByParameters.Enabled = mnuDimensionSelectAll.Enabled
        mnuDimensionUnselectall.Enabled = Not (cvDimensions.Selections.Count = 0)
        mnuDimensionUnselectByParameters.Enabled = mnuDimensionUnselectall.Enabled

        btModify.Enabled = mnuDimensionModifyGravity.Enabled
        btAddSameLevel.Enabled = mnuDimensionAddDim.Enabled
        btAddUnder.Enabled = mnuDimensionAddUnit.Enabled
        ' Duplicate and shift are always turned off on the shared toolbar while the dimensions
        ' view drives it.
        btDuplicate.Enabled = False
        btShift.Enabled = False
        btRemove.Enabled = mnuDimensionRemove.Enabled
        btSelectAll.Enabled = mnuDimensionSelectAll.Enabled
        btSelectByParameters.Enabled = mnuDimensionSelectByParameters.Enabled
        btUnselectAll.Enabled = mnuDimensionUnselectall.Enabled
        btUnselectByParameters.Enabled = mnuDimensionUnselectByParameters.Enabled
    End Sub

    ''' <summary>
    ''' Posts USER_MENUADD to the child and refreshes the status tool, as the other views do when
    ''' their selected node changes.
    ''' </summary>
    Private Sub cvLocations_SelectedNode_Changed(ByVal Code As String) Handles cvLocations.SelectedNode_Changed
        SendMessageToChild(USER_MENUADD, 0, 0)
        UpdateStatusTool()
    End Sub
#End Region
End Class
