' Prepares a property form for an estimated specification and switches its per-field check boxes
' on or off. The constructor calls the base form with the estimate, the mode and the folder flag,
' then builds the controls. It then copies code-format settings from the parent's
' estimated-specification collection and from its building contract into the two code boxes.
' SetCheckedBoxShow and SetCheckedBoxHide are mirror overrides that change the same set of labels,
' check boxes and buttons. Show makes each check box visible and unticked and locks both code
' boxes. Hide removes and clears the check boxes, unlocks the code boxes and hides the type and
' condition selection buttons.
#Region "References"
Imports System
Imports System.Drawing
Imports System.Windows.Forms
Imports ObvaNex.Library
#End Region

Partial Friend Class frmEstimatedSpecification
    Inherits frmIProperty

    ''' <summary>
    ''' The constructor takes the building-contract code box's format from
    ''' ParentClass.BuildingContract, and both check-box routines change whether it is enabled.
    ''' </summary>
    Friend WithEvents txtBuildingContractCodeEnd As Library.FormatedCode
    Friend WithEvents lblBuildingContractCodeEnd As Library.CheckedLabel
    Friend WithEvents txtBuildingContractTitle As System.Windows.Forms.TextBox
    Friend WithEvents lblBuildingContractTitle As Library.CheckedLabel
    Friend WithEvents numFormulaTotal As Library.NumericBox
    Friend WithEvents numQuantitativeTotal As Library.NumericBox
    Friend WithEvents hLblMessageFormula As System.Windows.Forms.Label
    Friend WithEvents tlpBuildingContract As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents tlpGeneral As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents tlpQuantity As System.Windows.Forms.TableLayoutPanel
    ''' <summary>
    ''' Quantity list that takes part in the check-box switching like the labels do, through its own
    ''' CheckedBoxVisible and CheckedBox properties.
    ''' </summary>
    Friend WithEvents lwqQuantitative As ObvaNex.SaleEstimates.LinkedWorkQuantityLocation
    Friend WithEvents mnuQuantitative As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuQuantitativeModifyQuantity As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuQuantitativeSep As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuQuantitativeAddQuantity As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuQuantitativeRemove As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuQuantitativeSep2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuQuantitativeSetLocation As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuQuantitativeModifyLocation As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuQuantitativeAddLocation As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuQuantitativeSetQuantity As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents txtCodeLibrary As Library.FormatedCode
    Friend WithEvents lblCodeLibrary As Library.CheckedLabel
    Friend WithEvents rtfBuildingContractDescription As ObvaNex.Library.RichTextForm
    Friend WithEvents hBtClearCode As System.Windows.Forms.Button
    Friend WithEvents btQuantityCondSelect As System.Windows.Forms.Button
    Friend WithEvents btQuantityTypeSelect As System.Windows.Forms.Button
    Friend WithEvents lblSymboleRate1 As System.Windows.Forms.Label

#Region "Fields"
    Dim InReading As Boolean = False
    Private mEstimatedSpec As EstimatedSpecificationDefinition
#End Region

#Region "Initialize"

    ''' <summary>
    ''' The base constructor must run first, because ParentClass, Mode and btOK are read right after
    ''' it. InitializeComponent must run before any control property is set, since it is what
    ''' creates those controls.
    ''' </summary>
    Sub New(ByRef fSaleEstimates As SaleEstimates_Class, ByVal Mode As Library.frmIProperty.enMode, ByVal IsFolder As Boolean)

        'constructeur de Windows Form
        MyBase.New(fSaleEstimates, Mode, IsFolder)
        InitializeComponent()

        ' Only Create and Modif touch OK, and then it is disabled if either the estimate or its
        ' estimated-specification collection is read-only. For example, a writable estimate with a
        ' read-only collection gives Not (False OrElse True), which is False. Other modes leave
        ' btOK as the base form set it.
        If Mode = enMode.Create OrElse Mode = enMode.Modif Then
            btOK.Enabled = Not (ParentClass.ReadOnly OrElse ParentClass.EstimatedSpecifications.ReadOnly)
        End If

        'Fixe des valeurs par défault dans controles
        txtCode.Keys = ParentClass.EstimatedSpecifications.Keys
        ' The code box uses the collection's format, delimitation and auto-resize settings as well
        ' as its keys. This makes a code entered here follow the same layout as the codes already
        ' in that collection.
        txtCode.CodeFormat = ParentClass.EstimatedSpecifications.CodeFormat
        txtCode.CodeDelimitation = ParentClass.EstimatedSpecifications.CodeDelimitation
        txtCode.AutoResizeCodeFormat = ParentClass.EstimatedSpecifications.AutoResizeCodeFormat
        'Control Keys & Code of the building contract
        If ParentClass.BuildingContract Is Nothing Then
            ' With no building contract there are no keys or format to apply, so the end-code box
            ' is disabled rather than configured.
            txtBuildingContractCodeEnd.Enabled = False
        Else
            ' Same four settings as the main code box, but read from the building contract. The
            ' key list comes from KeysComplet instead of Keys.
            txtBuildingContractCodeEnd.Keys = ParentClass.BuildingContract.KeysComplet
            txtBuildingContractCodeEnd.CodeFormat = ParentClass.BuildingContract.CodeFormat
            txtBuildingContractCodeEnd.CodeDelimitation = ParentClass.BuildingContract.CodeDelimitation
            txtBuildingContractCodeEnd.AutoResizeCodeFormat = ParentClass.BuildingContract.AutoResizeCodeFormat
        End If

    End Sub
#End Region

#Region "CheckBox"

    ''' <summary>
    ''' Each control gets CheckedBoxVisible = False together with CheckedBox = False, so no check
    ''' box that has been hidden can stay ticked from an earlier SetCheckedBoxShow. The field list
    ''' must match SetCheckedBoxShow one for one, or a control would be left in the other state.
    ''' </summary>
    Public Overrides Sub SetCheckedBoxHide()
        lblCode.CheckedBoxVisible = False
        lblCode.CheckedBox = False
        lblCodeLibrary.CheckedBoxVisible = False
        lblCodeLibrary.CheckedBox = False
        lblTitle.CheckedBoxVisible = False
        lblTitle.CheckedBox = False
        lblReference.CheckedBoxVisible = False
        lblReference.CheckedBox = False
        lblUnit.CheckedBoxVisible = False
        lblUnit.CheckedBox = False
        chkHidden.CheckedBoxVisible = False
        chkHidden.CheckedBox = False
        chkHiddenCode.CheckedBoxVisible = False
        chkHiddenCode.CheckedBox = False
        chkHiddenPrice.CheckedBoxVisible = False
        chkHiddenPrice.CheckedBox = False
        chkHiddenQty.CheckedBoxVisible = False
        chkHiddenQty.CheckedBox = False
        rtfDescription.CheckedBoxVisible = False
        rtfDescription.CheckedBox = False
        ' The price control switches its own inner check boxes, so it gets a call instead of the
        ' two property settings. Nothing is passed as its argument in both routines.
        pdPrice.SetCheckedBoxHide(Nothing)
        lwqQuantitative.CheckedBoxVisible = False
        lwqQuantitative.CheckedBox = False
        lblFormula.CheckedBoxVisible = False
        lblFormula.CheckedBox = False
        lblQuantity.CheckedBoxVisible = False
        lblQuantity.CheckedBox = False
        lblMultiple.CheckedBoxVisible = False
        lblMultiple.CheckedBox = False
        lblQuantityTotal.CheckedBoxVisible = False
        lblQuantityTotal.CheckedBox = False
        Articles.CheckedBoxVisible = False
        Articles.CheckedBox = False
        lblBuildingContractCodeAffected.CheckedBoxVisible = False
        lblBuildingContractCodeAffected.CheckedBox = False
        lblBuildingContractCodeEnd.CheckedBoxVisible = False
        lblBuildingContractCodeEnd.CheckedBox = False
        lblBuildingContractTitle.CheckedBoxVisible = False
        lblBuildingContractTitle.CheckedBox = False
        rtfBuildingContractDescription.CheckedBoxVisible = False
        rtfBuildingContractDescription.CheckedBox = False
        chkBuildingContractHidden.CheckedBoxVisible = False
        chkBuildingContractHidden.CheckedBox = False
        chkBuildingContractHiddenCode.CheckedBoxVisible = False
        chkBuildingContractHiddenCode.CheckedBox = False
        chkBuildingContractHiddenPrice.CheckedBoxVisible = False
        chkBuildingContractHiddenPrice.CheckedBox = False
        chkBuildingContractHiddenQty.CheckedBoxVisible = False
        chkBuildingContractHiddenQty.CheckedBox = False
        chkBuildingContractClosesCovered.CheckedBoxVisible = False
        chkBuildingContractClosesCovered.CheckedBox = False
        chkBuildingContractReserved.CheckedBoxVisible = False
        chkBuildingContractReserved.CheckedBox = False
        lblBuildingContractPonderation.CheckedBoxVisible = False
        lblBuildingContractPonderation.CheckedBox = False
        TechnicalSpecification.CheckedBoxVisible = False
        TechnicalSpecification.CheckedBox = False
        Contractors.CheckedBoxVisible = False
        Contractors.CheckedBox = False
        ' Both code boxes are re-enabled here because SetCheckedBoxShow disables them. Switching
        ' back from check-box mode would otherwise leave the codes locked.
        txtCode.Enabled = True
        txtBuildingContractCodeEnd.Enabled = True
        ' The type and condition selection buttons are hidden whatever the mode, while
        ' SetCheckedBoxShow shows them only in the multi modes.
        btArticleTypeSelect.Visible = False
        btArticleCondSelect.Visible = False
        btTechnicalSpecificationTypeSelect.Visible = False
        btTechnicalSpecificationCondSelect.Visible = False
        btContractorTypeSelect.Visible = False
        btContractorCondSelect.Visible = False
        btQuantityTypeSelect.Visible = False
        btQuantityCondSelect.Visible = False
    End Sub

    ''' <summary>
    ''' Each check box becomes visible but starts unticked, so the user has to tick each field they
    ''' want to apply. A field left unticked stays unselected.
    ''' </summary>
    Public Overrides Sub SetCheckedBoxShow()
        lblCode.CheckedBoxVisible = True
        lblCode.CheckedBox = False
        lblCodeLibrary.CheckedBoxVisible = True
        lblCodeLibrary.CheckedBox = False
        lblTitle.CheckedBoxVisible = True
        lblTitle.CheckedBox = False
        lblReference.CheckedBoxVisible = True
        lblReference.CheckedBox = False
        lblUnit.CheckedBoxVisible = True
        lblUnit.CheckedBox = False
        chkHidden.CheckedBoxVisible = True
        chkHidden.CheckedBox = False
        chkHiddenCode.CheckedBoxVisible = True
        chkHiddenCode.CheckedBox = False
        chkHiddenPrice.CheckedBoxVisible = True
        chkHiddenPrice.CheckedBox = False
        chkHiddenQty.CheckedBoxVisible = True
        chkHiddenQty.CheckedBox = False
        rtfDescription.CheckedBoxVisible = True
        rtfDescription.CheckedBox = False
        pdPrice.SetCheckedBoxShow(Nothing)
        lwqQuantitative.CheckedBoxVisible = True
        lwqQuantitative.CheckedBox = False
        lblFormula.CheckedBoxVisible = True
        lblFormula.CheckedBox = False
        lblQuantity.CheckedBoxVisible = True
        lblQuantity.CheckedBox = False
        lblMultiple.CheckedBoxVisible = True
        lblMultiple.CheckedBox = False
        lblQuantityTotal.CheckedBoxVisible = True
        lblQuantityTotal.CheckedBox = False
        Articles.CheckedBoxVisible = True
        Articles.CheckedBox = False
        lblBuildingContractCodeAffected.CheckedBoxVisible = True
        lblBuildingContractCodeAffected.CheckedBox = False
        lblBuildingContractCodeEnd.CheckedBoxVisible = True
        lblBuildingContractCodeEnd.CheckedBox = False
        lblBuildingContractTitle.CheckedBoxVisible = True
        lblBuildingContractTitle.CheckedBox = False
        rtfBuildingContractDescription.CheckedBoxVisible = True
        rtfBuildingContractDescription.CheckedBox = False
        chkBuildingContractHidden.CheckedBoxVisible = True
        chkBuildingContractHidden.CheckedBox = False
        chkBuildingContractHiddenCode.CheckedBoxVisible = True
        chkBuildingContractHiddenCode.CheckedBox = False
        chkBuildingContractHiddenPrice.CheckedBoxVisible = True
        chkBuildingContractHiddenPrice.CheckedBox = False
        chkBuildingContractHiddenQty.CheckedBoxVisible = True
        chkBuildingContractHiddenQty.CheckedBox = False
        chkBuildingContractClosesCovered.CheckedBoxVisible = True
        chkBuildingContractClosesCovered.CheckedBox = False
        chkBuildingContractReserved.CheckedBoxVisible = True
        chkBuildingContractReserved.CheckedBox = False
        lblBuildingContractPonderation.CheckedBoxVisible = True
        lblBuildingContractPonderation.CheckedBox = False
        TechnicalSpecification.CheckedBoxVisible = True
        TechnicalSpecification.CheckedBox = False
        Contractors.CheckedBoxVisible = True
        Contractors.CheckedBox = False
        ' The code boxes are locked while the per-field check boxes are shown. Unlike the other
        ' fields, they have no check box here to select them.
        txtCode.Enabled = False
        txtBuildingContractCodeEnd.Enabled = False
        ' The selection buttons are shown only for MultiCreate or MultiModif. In Create or Modif
        ' this block is skipped and the buttons keep whatever visibility they had, for example
        ' hidden after an earlier SetCheckedBoxHide.
        If Mode = frmIProperty.enMode.MultiCreate Or Mode = frmIProperty.enMode.MultiModif Then
            btArticleTypeSelect.Visible = True
            btArticleCondSelect.Visible = True
            btTechnicalSpecificationTypeSelect.Visible = True
            btTechnicalSpecificationCondSelect.Visible = True
            btContractorTypeSelect.Visible = True
            btContractorCondSelect.Visible = True
            btQuantityTypeSelect.Visible = True
            btQuantityCondSelect.Visible = True
        End If
    End Sub

#End Region

End Class
