Partial Class frmEstimatedSpecification
    Inherits frmIProperty

    'REMARQUE: la procédure suivante est requise par le Concepteur Windows Form.
    'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmEstimatedSpecification))
        Me.pnGenerals = New System.Windows.Forms.Panel()
        Me.tcGenerals = New System.Windows.Forms.TabControl()
        Me.tabGeneral = New System.Windows.Forms.TabPage()
        Me.tlpGeneral = New System.Windows.Forms.TableLayoutPanel()
        Me.txtCodeLibrary = New ObvaNex.Library.FormatedCode()
        Me.lblCodeLibrary = New ObvaNex.Library.CheckedLabel()
        Me.lblCode = New ObvaNex.Library.CheckedLabel()
        Me.txtCode = New ObvaNex.Library.FormatedCode()
        Me.gbVisibility = New System.Windows.Forms.GroupBox()
        Me.chkHiddenQty = New ObvaNex.Library.CheckedCheckBox()
        Me.chkHiddenPrice = New ObvaNex.Library.CheckedCheckBox()
        Me.chkHiddenCode = New ObvaNex.Library.CheckedCheckBox()
        Me.chkHidden = New ObvaNex.Library.CheckedCheckBox()
        Me.lvUnite = New ObvaNex.Library.TreeView()
        Me.txtReference = New System.Windows.Forms.TextBox()
        Me.lblUnit = New ObvaNex.Library.CheckedLabel()
        Me.txtTitle = New System.Windows.Forms.TextBox()
        Me.lblTitle = New ObvaNex.Library.CheckedLabel()
        Me.lblReference = New ObvaNex.Library.CheckedLabel()
        Me.tabDescription = New System.Windows.Forms.TabPage()
        Me.rtfDescription = New ObvaNex.Library.RichTextForm()
        Me.tabPrice = New System.Windows.Forms.TabPage()
        Me.pdPrice = New ObvaNex.SaleEstimates.PriceDetail()
        Me.tabQuantity = New System.Windows.Forms.TabPage()
        Me.btQuantityTypeSelect = New System.Windows.Forms.Button()
        Me.btQuantityCondSelect = New System.Windows.Forms.Button()
        Me.tlpQuantity = New System.Windows.Forms.TableLayoutPanel()
        Me.numFormulaTotal = New ObvaNex.Library.NumericBox()
        Me.lblFormula = New ObvaNex.Library.CheckedLabel()
        Me.txtFormula = New System.Windows.Forms.TextBox()
        Me.numQuantityTotal = New ObvaNex.Library.NumericBox()
        Me.numQuantity = New ObvaNex.Library.NumericBox()
        Me.numMultiple = New ObvaNex.Library.NumericBox()
        Me.lblQuantity = New ObvaNex.Library.CheckedLabel()
        Me.lblQuantityTotal = New ObvaNex.Library.CheckedLabel()
        Me.lblMultiple = New ObvaNex.Library.CheckedLabel()
        Me.hLblMessageFormula = New System.Windows.Forms.Label()
        Me.numQuantitativeTotal = New ObvaNex.Library.NumericBox()
        Me.lwqQuantitative = New LinkedWorkQuantityLocation()
        Me.mnuQuantitative = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuQuantitativeModifyQuantity = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuQuantitativeModifyLocation = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuQuantitativeSep = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuQuantitativeAddQuantity = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuQuantitativeAddLocation = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuQuantitativeRemove = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuQuantitativeSep2 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuQuantitativeSetQuantity = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuQuantitativeSetLocation = New System.Windows.Forms.ToolStripMenuItem()
        Me.tabArticles = New System.Windows.Forms.TabPage()
        Me.btArticleCondSelect = New System.Windows.Forms.Button()
        Me.btArticleTypeSelect = New System.Windows.Forms.Button()
        Me.Articles = New ObvaNex.SaleEstimates.ArticlesFromWork()
        Me.mnuArticles = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuArticleModify = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuArticlesSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuArticleAddArticle = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuArticleAddWork = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuArticleRemove = New System.Windows.Forms.ToolStripMenuItem()
        Me.tabBuildingContract = New System.Windows.Forms.TabPage()
        Me.tlpBuildingContract = New System.Windows.Forms.TableLayoutPanel()
        Me.lblSymboleRate1 = New System.Windows.Forms.Label()
        Me.rtfBuildingContractDescription = New ObvaNex.Library.RichTextForm()
        Me.gbBuildingContractVisibility = New System.Windows.Forms.GroupBox()
        Me.chkBuildingContractHiddenQty = New ObvaNex.Library.CheckedCheckBox()
        Me.chkBuildingContractHiddenPrice = New ObvaNex.Library.CheckedCheckBox()
        Me.chkBuildingContractHiddenCode = New ObvaNex.Library.CheckedCheckBox()
        Me.chkBuildingContractHidden = New ObvaNex.Library.CheckedCheckBox()
        Me.lblBuildingContractTitle = New ObvaNex.Library.CheckedLabel()
        Me.txtBuildingContractTitle = New System.Windows.Forms.TextBox()
        Me.numBuildingContractPonderation = New ObvaNex.Library.NumericBox()
        Me.lblBuildingContractCodeEnd = New ObvaNex.Library.CheckedLabel()
        Me.txtBuildingContractCodeEnd = New ObvaNex.Library.FormatedCode()
        Me.lblBuildingContractCodeAffected = New ObvaNex.Library.CheckedLabel()
        Me.txtBuildingContractCodeAffected = New ObvaNex.Library.FormatedCode()
        Me.chkBuildingContractReserved = New ObvaNex.Library.CheckedCheckBox()
        Me.chkBuildingContractClosesCovered = New ObvaNex.Library.CheckedCheckBox()
        Me.lblBuildingContractPonderation = New ObvaNex.Library.CheckedLabel()
        Me.hBtClearCode = New System.Windows.Forms.Button()
        Me.tabTechnicalSpecification = New System.Windows.Forms.TabPage()
        Me.btTechnicalSpecificationCondSelect = New System.Windows.Forms.Button()
        Me.btTechnicalSpecificationTypeSelect = New System.Windows.Forms.Button()
        Me.TechnicalSpecification = New ObvaNex.Library.TechnicalSpecificationFromWork()
        Me.mnuTechnicalSpecification = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuTechnicalSpecificationModify = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTechnicalSpecificationSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuTechnicalSpecificationAdd = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTechnicalSpecificationRemove = New System.Windows.Forms.ToolStripMenuItem()
        Me.tabContractors = New System.Windows.Forms.TabPage()
        Me.btContractorCondSelect = New System.Windows.Forms.Button()
        Me.btContractorTypeSelect = New System.Windows.Forms.Button()
        Me.Contractors = New ObvaNex.Library.PricesFromContractors()
        Me.mnuContractors = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuContractorModify = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuContractorsSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuContractorAdd = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuContractorRemove = New System.Windows.Forms.ToolStripMenuItem()
        Me.pnGenerals.SuspendLayout()
        Me.tcGenerals.SuspendLayout()
        Me.tabGeneral.SuspendLayout()
        Me.tlpGeneral.SuspendLayout()
        Me.gbVisibility.SuspendLayout()
        Me.tabDescription.SuspendLayout()
        Me.tabPrice.SuspendLayout()
        Me.tabQuantity.SuspendLayout()
        Me.tlpQuantity.SuspendLayout()
        Me.mnuQuantitative.SuspendLayout()
        Me.tabArticles.SuspendLayout()
        Me.mnuArticles.SuspendLayout()
        Me.tabBuildingContract.SuspendLayout()
        Me.tlpBuildingContract.SuspendLayout()
        Me.gbBuildingContractVisibility.SuspendLayout()
        Me.tabTechnicalSpecification.SuspendLayout()
        Me.mnuTechnicalSpecification.SuspendLayout()
        Me.tabContractors.SuspendLayout()
        Me.mnuContractors.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnGenerals
        '
        Me.pnGenerals.Controls.Add(Me.tcGenerals)
        resources.ApplyResources(Me.pnGenerals, "pnGenerals")
        Me.pnGenerals.Name = "pnGenerals"
        '
        'tcGenerals
        '
        Me.tcGenerals.Controls.Add(Me.tabGeneral)
        Me.tcGenerals.Controls.Add(Me.tabDescription)
        Me.tcGenerals.Controls.Add(Me.tabPrice)
        Me.tcGenerals.Controls.Add(Me.tabQuantity)
        Me.tcGenerals.Controls.Add(Me.tabArticles)
        Me.tcGenerals.Controls.Add(Me.tabBuildingContract)
        Me.tcGenerals.Controls.Add(Me.tabTechnicalSpecification)
        Me.tcGenerals.Controls.Add(Me.tabContractors)
        resources.ApplyResources(Me.tcGenerals, "tcGenerals")
        Me.tcGenerals.Name = "tcGenerals"
        Me.tcGenerals.SelectedIndex = 0
        '
        'tabGeneral
        '
        Me.tabGeneral.Controls.Add(Me.tlpGeneral)
        Me.tabGeneral.ForeColor = System.Drawing.SystemColors.ControlText
        resources.ApplyResources(Me.tabGeneral, "tabGeneral")
        Me.tabGeneral.Name = "tabGeneral"
        Me.tabGeneral.UseVisualStyleBackColor = True
        '
        'tlpGeneral
        '
        resources.ApplyResources(Me.tlpGeneral, "tlpGeneral")
        Me.tlpGeneral.Controls.Add(Me.txtCodeLibrary, 1, 1)
        Me.tlpGeneral.Controls.Add(Me.lblCodeLibrary, 0, 1)
        Me.tlpGeneral.Controls.Add(Me.lblCode, 0, 0)
        Me.tlpGeneral.Controls.Add(Me.gbVisibility, 2, 4)
        Me.tlpGeneral.Controls.Add(Me.lvUnite, 1, 4)
        Me.tlpGeneral.Controls.Add(Me.txtReference, 1, 3)
        Me.tlpGeneral.Controls.Add(Me.lblUnit, 0, 4)
        Me.tlpGeneral.Controls.Add(Me.txtTitle, 1, 2)
        Me.tlpGeneral.Controls.Add(Me.txtCode, 1, 0)
        Me.tlpGeneral.Controls.Add(Me.lblTitle, 0, 2)
        Me.tlpGeneral.Controls.Add(Me.lblReference, 0, 3)
        Me.tlpGeneral.Name = "tlpGeneral"
        '
        'txtCodeLibrary
        '
        Me.txtCodeLibrary.AutoResizeCodeFormat = False
        Me.txtCodeLibrary.CodeAffected = ""
        Me.txtCodeLibrary.CodeDelimitation = Nothing
        Me.txtCodeLibrary.CodeFormat = Nothing
        Me.tlpGeneral.SetColumnSpan(Me.txtCodeLibrary, 2)
        resources.ApplyResources(Me.txtCodeLibrary, "txtCodeLibrary")
        Me.txtCodeLibrary.Keys = Nothing
        Me.txtCodeLibrary.Name = "txtCodeLibrary"
        '
        'lblCodeLibrary
        '
        resources.ApplyResources(Me.lblCodeLibrary, "lblCodeLibrary")
        Me.lblCodeLibrary.CheckedBox = False
        Me.lblCodeLibrary.CheckedBoxEnabled = False
        Me.lblCodeLibrary.CheckedBoxVisible = True
        Me.lblCodeLibrary.Name = "lblCodeLibrary"
        Me.lblCodeLibrary.ObjectLink = Me.txtCodeLibrary
        '
        'lblCode
        '
        resources.ApplyResources(Me.lblCode, "lblCode")
        Me.lblCode.CheckedBox = False
        Me.lblCode.CheckedBoxEnabled = False
        Me.lblCode.CheckedBoxVisible = True
        Me.lblCode.Name = "lblCode"
        Me.lblCode.ObjectLink = Me.txtCode
        '
        'txtCode
        '
        Me.txtCode.AutoResizeCodeFormat = False
        Me.txtCode.CodeAffected = ""
        Me.txtCode.CodeDelimitation = Nothing
        Me.txtCode.CodeFormat = Nothing
        Me.tlpGeneral.SetColumnSpan(Me.txtCode, 2)
        resources.ApplyResources(Me.txtCode, "txtCode")
        Me.txtCode.Keys = Nothing
        Me.txtCode.Name = "txtCode"
        '
        'gbVisibility
        '
        Me.gbVisibility.Controls.Add(Me.chkHiddenQty)
        Me.gbVisibility.Controls.Add(Me.chkHiddenPrice)
        Me.gbVisibility.Controls.Add(Me.chkHiddenCode)
        Me.gbVisibility.Controls.Add(Me.chkHidden)
        resources.ApplyResources(Me.gbVisibility, "gbVisibility")
        Me.gbVisibility.Name = "gbVisibility"
        Me.gbVisibility.TabStop = False
        '
        'chkHiddenQty
        '
        resources.ApplyResources(Me.chkHiddenQty, "chkHiddenQty")
        Me.chkHiddenQty.Checked = False
        Me.chkHiddenQty.CheckedBox = False
        Me.chkHiddenQty.CheckedBoxEnabled = True
        Me.chkHiddenQty.CheckedBoxVisible = True
        Me.chkHiddenQty.Name = "chkHiddenQty"
        '
        'chkHiddenPrice
        '
        resources.ApplyResources(Me.chkHiddenPrice, "chkHiddenPrice")
        Me.chkHiddenPrice.Checked = False
        Me.chkHiddenPrice.CheckedBox = False
        Me.chkHiddenPrice.CheckedBoxEnabled = True
        Me.chkHiddenPrice.CheckedBoxVisible = True
        Me.chkHiddenPrice.Name = "chkHiddenPrice"
        '
        'chkHiddenCode
        '
        resources.ApplyResources(Me.chkHiddenCode, "chkHiddenCode")
        Me.chkHiddenCode.Checked = False
        Me.chkHiddenCode.CheckedBox = False
        Me.chkHiddenCode.CheckedBoxEnabled = True
        Me.chkHiddenCode.CheckedBoxVisible = True
        Me.chkHiddenCode.Name = "chkHiddenCode"
        '
        'chkHidden
        '
        resources.ApplyResources(Me.chkHidden, "chkHidden")
        Me.chkHidden.Checked = False
        Me.chkHidden.CheckedBox = False
        Me.chkHidden.CheckedBoxEnabled = True
        Me.chkHidden.CheckedBoxVisible = True
        Me.chkHidden.Name = "chkHidden"
        '
        'lvUnite
        '
        Me.lvUnite.ActiveFilter = False
        Me.lvUnite.ActiveSelection = False
        Me.lvUnite.AffectedColumn = ""
        Me.lvUnite.AllowDrag = False
        Me.lvUnite.BackColor = System.Drawing.SystemColors.Window
        Me.lvUnite.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lvUnite.CodeEndColumn = ""
        resources.ApplyResources(Me.lvUnite, "lvUnite")
        Me.lvUnite.DragName = ""
        Me.lvUnite.Name = "lvUnite"
        Me.lvUnite.PersonalIcon = Nothing
        Me.lvUnite.PersonalIconDesactived = Nothing
        Me.lvUnite.PersonalIconSelected = Nothing
        Me.lvUnite.ReservedColumn = ""
        Me.lvUnite.ShowCode = ObvaNex.Library.ControlToView.eCodeView.NONE
        Me.lvUnite.ShowHidden = False
        Me.lvUnite.ShowReserved = ObvaNex.Library.TableViewStyle.ShowReservedOption.Slash
        Me.lvUnite.ShowTitle = True
        Me.lvUnite.SubTitle = ""
        Me.lvUnite.TitleColumn = "Title"
        '
        'txtReference
        '
        Me.tlpGeneral.SetColumnSpan(Me.txtReference, 2)
        resources.ApplyResources(Me.txtReference, "txtReference")
        Me.txtReference.Name = "txtReference"
        '
        'lblUnit
        '
        resources.ApplyResources(Me.lblUnit, "lblUnit")
        Me.lblUnit.CheckedBox = False
        Me.lblUnit.CheckedBoxEnabled = True
        Me.lblUnit.CheckedBoxVisible = True
        Me.lblUnit.Name = "lblUnit"
        Me.lblUnit.ObjectLink = Me.lvUnite
        '
        'txtTitle
        '
        Me.tlpGeneral.SetColumnSpan(Me.txtTitle, 2)
        resources.ApplyResources(Me.txtTitle, "txtTitle")
        Me.txtTitle.Name = "txtTitle"
        '
        'lblTitle
        '
        resources.ApplyResources(Me.lblTitle, "lblTitle")
        Me.lblTitle.CheckedBox = False
        Me.lblTitle.CheckedBoxEnabled = True
        Me.lblTitle.CheckedBoxVisible = True
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.ObjectLink = Me.txtTitle
        '
        'lblReference
        '
        resources.ApplyResources(Me.lblReference, "lblReference")
        Me.lblReference.CheckedBox = False
        Me.lblReference.CheckedBoxEnabled = True
        Me.lblReference.CheckedBoxVisible = True
        Me.lblReference.Name = "lblReference"
        Me.lblReference.ObjectLink = Me.txtReference
        '
        'tabDescription
        '
        Me.tabDescription.Controls.Add(Me.rtfDescription)
        resources.ApplyResources(Me.tabDescription, "tabDescription")
        Me.tabDescription.Name = "tabDescription"
        Me.tabDescription.UseVisualStyleBackColor = True
        '
        'rtfDescription
        '
        Me.rtfDescription.CheckedBoxEnabled = True
        Me.rtfDescription.CheckedBoxVisible = True
        Me.rtfDescription.DetectUrls = True
        resources.ApplyResources(Me.rtfDescription, "rtfDescription")
        Me.rtfDescription.Name = "rtfDescription"
        Me.rtfDescription.ReadOnly = False
        Me.rtfDescription.Rtf = "{\rtf1\ansi\ansicpg1252\deff0{\fonttbl{\f0\fnil\fcharset0 Microsoft Sans Serif;}}" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "{\*\generator Msftedit 5.41.21.2510;}\viewkind4\uc1\pard\lang1036\f0\fs17 RichTex" & _
            "tFrom1\par" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "}" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        '
        'tabPrice
        '
        Me.tabPrice.Controls.Add(Me.pdPrice)
        resources.ApplyResources(Me.tabPrice, "tabPrice")
        Me.tabPrice.Name = "tabPrice"
        Me.tabPrice.UseVisualStyleBackColor = True
        '
        'pdPrice
        '
        resources.ApplyResources(Me.pdPrice, "pdPrice")
        Me.pdPrice.Formula = "0"
        Me.pdPrice.MinimumSize = New System.Drawing.Size(202, 313)
        Me.pdPrice.Name = "pdPrice"
        Me.pdPrice.Quantity_Location = 0.0R
        Me.pdPrice.Quantity_Multiple = 0.0R
        Me.pdPrice.Reserved = False
        Me.pdPrice.Unit = ""
        Me.pdPrice.Weighting = 0.0R
        '
        'tabQuantity
        '
        Me.tabQuantity.Controls.Add(Me.btQuantityTypeSelect)
        Me.tabQuantity.Controls.Add(Me.btQuantityCondSelect)
        Me.tabQuantity.Controls.Add(Me.tlpQuantity)
        resources.ApplyResources(Me.tabQuantity, "tabQuantity")
        Me.tabQuantity.Name = "tabQuantity"
        Me.tabQuantity.UseVisualStyleBackColor = True
        '
        'btQuantityTypeSelect
        '
        Me.btQuantityTypeSelect.Image = My.Resources.Resources.BtSelectionSousTable
        resources.ApplyResources(Me.btQuantityTypeSelect, "btQuantityTypeSelect")
        Me.btQuantityTypeSelect.Name = "btQuantityTypeSelect"
        Me.btQuantityTypeSelect.Tag = "0"
        Me.btQuantityTypeSelect.UseVisualStyleBackColor = True
        '
        'btQuantityCondSelect
        '
        Me.btQuantityCondSelect.Image = My.Resources.Resources.BtSelectionEguale
        resources.ApplyResources(Me.btQuantityCondSelect, "btQuantityCondSelect")
        Me.btQuantityCondSelect.Name = "btQuantityCondSelect"
        Me.btQuantityCondSelect.Tag = "0"
        Me.btQuantityCondSelect.UseVisualStyleBackColor = True
        '
        'tlpQuantity
        '
        resources.ApplyResources(Me.tlpQuantity, "tlpQuantity")
        Me.tlpQuantity.Controls.Add(Me.numFormulaTotal, 2, 3)
        Me.tlpQuantity.Controls.Add(Me.lblFormula, 0, 2)
        Me.tlpQuantity.Controls.Add(Me.txtFormula, 1, 2)
        Me.tlpQuantity.Controls.Add(Me.numQuantityTotal, 1, 6)
        Me.tlpQuantity.Controls.Add(Me.numQuantity, 1, 4)
        Me.tlpQuantity.Controls.Add(Me.numMultiple, 1, 5)
        Me.tlpQuantity.Controls.Add(Me.lblQuantity, 0, 4)
        Me.tlpQuantity.Controls.Add(Me.lblQuantityTotal, 0, 6)
        Me.tlpQuantity.Controls.Add(Me.lblMultiple, 0, 5)
        Me.tlpQuantity.Controls.Add(Me.hLblMessageFormula, 1, 3)
        Me.tlpQuantity.Controls.Add(Me.numQuantitativeTotal, 2, 1)
        Me.tlpQuantity.Controls.Add(Me.lwqQuantitative, 0, 0)
        Me.tlpQuantity.Name = "tlpQuantity"
        '
        'numFormulaTotal
        '
        resources.ApplyResources(Me.numFormulaTotal, "numFormulaTotal")
        Me.numFormulaTotal.FormatString = "# ##0.00;- # ##0.00"
        Me.numFormulaTotal.Name = "numFormulaTotal"
        Me.numFormulaTotal.ReadOnly = True
        Me.numFormulaTotal.Value = 0.0R
        '
        'lblFormula
        '
        resources.ApplyResources(Me.lblFormula, "lblFormula")
        Me.lblFormula.CheckedBox = False
        Me.lblFormula.CheckedBoxEnabled = True
        Me.lblFormula.CheckedBoxVisible = True
        Me.lblFormula.Name = "lblFormula"
        Me.lblFormula.ObjectLink = Me.txtFormula
        '
        'txtFormula
        '
        Me.tlpQuantity.SetColumnSpan(Me.txtFormula, 2)
        resources.ApplyResources(Me.txtFormula, "txtFormula")
        Me.txtFormula.Name = "txtFormula"
        '
        'numQuantityTotal
        '
        Me.tlpQuantity.SetColumnSpan(Me.numQuantityTotal, 2)
        resources.ApplyResources(Me.numQuantityTotal, "numQuantityTotal")
        Me.numQuantityTotal.FormatString = "# ##0.00;- # ##0.00"
        Me.numQuantityTotal.Name = "numQuantityTotal"
        Me.numQuantityTotal.ReadOnly = True
        Me.numQuantityTotal.Value = 0.0R
        '
        'numQuantity
        '
        Me.tlpQuantity.SetColumnSpan(Me.numQuantity, 2)
        resources.ApplyResources(Me.numQuantity, "numQuantity")
        Me.numQuantity.FormatString = "# ##0.00;- # ##0.00"
        Me.numQuantity.Name = "numQuantity"
        Me.numQuantity.ReadOnly = True
        Me.numQuantity.Value = 0.0R
        '
        'numMultiple
        '
        Me.tlpQuantity.SetColumnSpan(Me.numMultiple, 2)
        resources.ApplyResources(Me.numMultiple, "numMultiple")
        Me.numMultiple.FormatString = "# ##0.00;- # ##0.00"
        Me.numMultiple.Name = "numMultiple"
        Me.numMultiple.Value = 0.0R
        '
        'lblQuantity
        '
        resources.ApplyResources(Me.lblQuantity, "lblQuantity")
        Me.lblQuantity.CheckedBox = False
        Me.lblQuantity.CheckedBoxEnabled = True
        Me.lblQuantity.CheckedBoxVisible = True
        Me.lblQuantity.Name = "lblQuantity"
        Me.lblQuantity.ObjectLink = Nothing
        '
        'lblQuantityTotal
        '
        resources.ApplyResources(Me.lblQuantityTotal, "lblQuantityTotal")
        Me.lblQuantityTotal.CheckedBox = False
        Me.lblQuantityTotal.CheckedBoxEnabled = True
        Me.lblQuantityTotal.CheckedBoxVisible = True
        Me.lblQuantityTotal.Name = "lblQuantityTotal"
        Me.lblQuantityTotal.ObjectLink = Nothing
        '
        'lblMultiple
        '
        resources.ApplyResources(Me.lblMultiple, "lblMultiple")
        Me.lblMultiple.CheckedBox = False
        Me.lblMultiple.CheckedBoxEnabled = True
        Me.lblMultiple.CheckedBoxVisible = True
        Me.lblMultiple.Name = "lblMultiple"
        Me.lblMultiple.ObjectLink = Me.numMultiple
        '
        'hLblMessageFormula
        '
        resources.ApplyResources(Me.hLblMessageFormula, "hLblMessageFormula")
        Me.hLblMessageFormula.ForeColor = System.Drawing.Color.Red
        Me.hLblMessageFormula.Name = "hLblMessageFormula"
        '
        'numQuantitativeTotal
        '
        resources.ApplyResources(Me.numQuantitativeTotal, "numQuantitativeTotal")
        Me.numQuantitativeTotal.FormatString = "# ##0.00;- # ##0.00"
        Me.numQuantitativeTotal.Name = "numQuantitativeTotal"
        Me.numQuantitativeTotal.ReadOnly = True
        Me.numQuantitativeTotal.Value = 0.0R
        '
        'lwqQuantitative
        '
        Me.lwqQuantitative.CheckedBox = False
        Me.lwqQuantitative.CheckedBoxEnabled = True
        Me.lwqQuantitative.CheckedBoxVisible = True
        Me.tlpQuantity.SetColumnSpan(Me.lwqQuantitative, 3)
        Me.lwqQuantitative.ContextMenuStrip = Me.mnuQuantitative
        resources.ApplyResources(Me.lwqQuantitative, "lwqQuantitative")
        Me.lwqQuantitative.Name = "lwqQuantitative"
        Me.lwqQuantitative.SelectedIndex = 0
        '
        'mnuQuantitative
        '
        Me.mnuQuantitative.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuQuantitativeModifyQuantity, Me.mnuQuantitativeModifyLocation, Me.mnuQuantitativeSep, Me.mnuQuantitativeAddQuantity, Me.mnuQuantitativeAddLocation, Me.mnuQuantitativeRemove, Me.mnuQuantitativeSep2, Me.mnuQuantitativeSetQuantity, Me.mnuQuantitativeSetLocation})
        Me.mnuQuantitative.Name = "ContextMenuStrip1"
        Me.mnuQuantitative.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
        resources.ApplyResources(Me.mnuQuantitative, "mnuQuantitative")
        '
        'mnuQuantitativeModifyQuantity
        '
        Me.mnuQuantitativeModifyQuantity.Name = "mnuQuantitativeModifyQuantity"
        resources.ApplyResources(Me.mnuQuantitativeModifyQuantity, "mnuQuantitativeModifyQuantity")
        '
        'mnuQuantitativeModifyLocation
        '
        Me.mnuQuantitativeModifyLocation.Name = "mnuQuantitativeModifyLocation"
        resources.ApplyResources(Me.mnuQuantitativeModifyLocation, "mnuQuantitativeModifyLocation")
        '
        'mnuQuantitativeSep
        '
        Me.mnuQuantitativeSep.Name = "mnuQuantitativeSep"
        resources.ApplyResources(Me.mnuQuantitativeSep, "mnuQuantitativeSep")
        '
        'mnuQuantitativeAddQuantity
        '
        Me.mnuQuantitativeAddQuantity.Name = "mnuQuantitativeAddQuantity"
        resources.ApplyResources(Me.mnuQuantitativeAddQuantity, "mnuQuantitativeAddQuantity")
        '
        'mnuQuantitativeAddLocation
        '
        Me.mnuQuantitativeAddLocation.Name = "mnuQuantitativeAddLocation"
        resources.ApplyResources(Me.mnuQuantitativeAddLocation, "mnuQuantitativeAddLocation")
        '
        'mnuQuantitativeRemove
        '
        Me.mnuQuantitativeRemove.Name = "mnuQuantitativeRemove"
        resources.ApplyResources(Me.mnuQuantitativeRemove, "mnuQuantitativeRemove")
        '
        'mnuQuantitativeSep2
        '
        Me.mnuQuantitativeSep2.Name = "mnuQuantitativeSep2"
        resources.ApplyResources(Me.mnuQuantitativeSep2, "mnuQuantitativeSep2")
        '
        'mnuQuantitativeSetQuantity
        '
        Me.mnuQuantitativeSetQuantity.Name = "mnuQuantitativeSetQuantity"
        resources.ApplyResources(Me.mnuQuantitativeSetQuantity, "mnuQuantitativeSetQuantity")
        '
        'mnuQuantitativeSetLocation
        '
        Me.mnuQuantitativeSetLocation.Name = "mnuQuantitativeSetLocation"
        resources.ApplyResources(Me.mnuQuantitativeSetLocation, "mnuQuantitativeSetLocation")
        '
        'tabArticles
        '
        Me.tabArticles.Controls.Add(Me.btArticleCondSelect)
        Me.tabArticles.Controls.Add(Me.btArticleTypeSelect)
        Me.tabArticles.Controls.Add(Me.Articles)
        resources.ApplyResources(Me.tabArticles, "tabArticles")
        Me.tabArticles.Name = "tabArticles"
        Me.tabArticles.UseVisualStyleBackColor = True
        '
        'btArticleCondSelect
        '
        Me.btArticleCondSelect.Image = My.Resources.Resources.BtSelectionEguale
        resources.ApplyResources(Me.btArticleCondSelect, "btArticleCondSelect")
        Me.btArticleCondSelect.Name = "btArticleCondSelect"
        Me.btArticleCondSelect.Tag = "0"
        Me.btArticleCondSelect.UseVisualStyleBackColor = True
        '
        'btArticleTypeSelect
        '
        Me.btArticleTypeSelect.Image = My.Resources.Resources.BtSelectionSousTable
        resources.ApplyResources(Me.btArticleTypeSelect, "btArticleTypeSelect")
        Me.btArticleTypeSelect.Name = "btArticleTypeSelect"
        Me.btArticleTypeSelect.Tag = "0"
        Me.btArticleTypeSelect.UseVisualStyleBackColor = True
        '
        'Articles
        '
        Me.Articles.CheckedBox = False
        Me.Articles.CheckedBoxEnabled = True
        Me.Articles.CheckedBoxVisible = True
        Me.Articles.ContextMenuStrip = Me.mnuArticles
        resources.ApplyResources(Me.Articles, "Articles")
        Me.Articles.Name = "Articles"
        Me.Articles.SelectedIndex = 0
        '
        'mnuArticles
        '
        Me.mnuArticles.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuArticleModify, Me.mnuArticlesSeparator1, Me.mnuArticleAddArticle, Me.mnuArticleAddWork, Me.mnuArticleRemove})
        Me.mnuArticles.Name = "ContextMenuStrip1"
        Me.mnuArticles.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
        resources.ApplyResources(Me.mnuArticles, "mnuArticles")
        '
        'mnuArticleModify
        '
        Me.mnuArticleModify.Name = "mnuArticleModify"
        resources.ApplyResources(Me.mnuArticleModify, "mnuArticleModify")
        '
        'mnuArticlesSeparator1
        '
        Me.mnuArticlesSeparator1.Name = "mnuArticlesSeparator1"
        resources.ApplyResources(Me.mnuArticlesSeparator1, "mnuArticlesSeparator1")
        '
        'mnuArticleAddArticle
        '
        Me.mnuArticleAddArticle.Name = "mnuArticleAddArticle"
        resources.ApplyResources(Me.mnuArticleAddArticle, "mnuArticleAddArticle")
        '
        'mnuArticleAddWork
        '
        Me.mnuArticleAddWork.Name = "mnuArticleAddWork"
        resources.ApplyResources(Me.mnuArticleAddWork, "mnuArticleAddWork")
        '
        'mnuArticleRemove
        '
        Me.mnuArticleRemove.Name = "mnuArticleRemove"
        resources.ApplyResources(Me.mnuArticleRemove, "mnuArticleRemove")
        '
        'tabBuildingContract
        '
        Me.tabBuildingContract.Controls.Add(Me.tlpBuildingContract)
        resources.ApplyResources(Me.tabBuildingContract, "tabBuildingContract")
        Me.tabBuildingContract.Name = "tabBuildingContract"
        Me.tabBuildingContract.UseVisualStyleBackColor = True
        '
        'tlpBuildingContract
        '
        resources.ApplyResources(Me.tlpBuildingContract, "tlpBuildingContract")
        Me.tlpBuildingContract.Controls.Add(Me.lblSymboleRate1, 3, 8)
        Me.tlpBuildingContract.Controls.Add(Me.rtfBuildingContractDescription, 0, 3)
        Me.tlpBuildingContract.Controls.Add(Me.gbBuildingContractVisibility, 2, 3)
        Me.tlpBuildingContract.Controls.Add(Me.lblBuildingContractTitle, 0, 2)
        Me.tlpBuildingContract.Controls.Add(Me.numBuildingContractPonderation, 2, 8)
        Me.tlpBuildingContract.Controls.Add(Me.lblBuildingContractCodeEnd, 0, 1)
        Me.tlpBuildingContract.Controls.Add(Me.lblBuildingContractCodeAffected, 0, 0)
        Me.tlpBuildingContract.Controls.Add(Me.txtBuildingContractCodeAffected, 1, 0)
        Me.tlpBuildingContract.Controls.Add(Me.txtBuildingContractCodeEnd, 1, 1)
        Me.tlpBuildingContract.Controls.Add(Me.txtBuildingContractTitle, 1, 2)
        Me.tlpBuildingContract.Controls.Add(Me.chkBuildingContractReserved, 2, 6)
        Me.tlpBuildingContract.Controls.Add(Me.chkBuildingContractClosesCovered, 2, 4)
        Me.tlpBuildingContract.Controls.Add(Me.lblBuildingContractPonderation, 2, 7)
        Me.tlpBuildingContract.Controls.Add(Me.hBtClearCode, 3, 0)
        Me.tlpBuildingContract.Name = "tlpBuildingContract"
        '
        'lblSymboleRate1
        '
        resources.ApplyResources(Me.lblSymboleRate1, "lblSymboleRate1")
        Me.lblSymboleRate1.Name = "lblSymboleRate1"
        '
        'rtfBuildingContractDescription
        '
        Me.rtfBuildingContractDescription.CheckedBoxEnabled = True
        Me.rtfBuildingContractDescription.CheckedBoxVisible = True
        Me.tlpBuildingContract.SetColumnSpan(Me.rtfBuildingContractDescription, 2)
        Me.rtfBuildingContractDescription.DetectUrls = True
        resources.ApplyResources(Me.rtfBuildingContractDescription, "rtfBuildingContractDescription")
        Me.rtfBuildingContractDescription.Name = "rtfBuildingContractDescription"
        Me.rtfBuildingContractDescription.ReadOnly = False
        Me.tlpBuildingContract.SetRowSpan(Me.rtfBuildingContractDescription, 7)
        Me.rtfBuildingContractDescription.Rtf = "{\rtf1\ansi\ansicpg1252\deff0{\fonttbl{\f0\fnil\fcharset0 Microsoft Sans Serif;}}" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "{\*\generator Msftedit 5.41.21.2510;}\viewkind4\uc1\pard\lang1036\f0\fs17 RichTex" & _
            "tFrom1\par" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "}" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        '
        'gbBuildingContractVisibility
        '
        Me.tlpBuildingContract.SetColumnSpan(Me.gbBuildingContractVisibility, 2)
        Me.gbBuildingContractVisibility.Controls.Add(Me.chkBuildingContractHiddenQty)
        Me.gbBuildingContractVisibility.Controls.Add(Me.chkBuildingContractHiddenPrice)
        Me.gbBuildingContractVisibility.Controls.Add(Me.chkBuildingContractHiddenCode)
        Me.gbBuildingContractVisibility.Controls.Add(Me.chkBuildingContractHidden)
        resources.ApplyResources(Me.gbBuildingContractVisibility, "gbBuildingContractVisibility")
        Me.gbBuildingContractVisibility.Name = "gbBuildingContractVisibility"
        Me.gbBuildingContractVisibility.TabStop = False
        '
        'chkBuildingContractHiddenQty
        '
        resources.ApplyResources(Me.chkBuildingContractHiddenQty, "chkBuildingContractHiddenQty")
        Me.chkBuildingContractHiddenQty.Checked = False
        Me.chkBuildingContractHiddenQty.CheckedBox = False
        Me.chkBuildingContractHiddenQty.CheckedBoxEnabled = True
        Me.chkBuildingContractHiddenQty.CheckedBoxVisible = True
        Me.chkBuildingContractHiddenQty.Name = "chkBuildingContractHiddenQty"
        '
        'chkBuildingContractHiddenPrice
        '
        resources.ApplyResources(Me.chkBuildingContractHiddenPrice, "chkBuildingContractHiddenPrice")
        Me.chkBuildingContractHiddenPrice.Checked = False
        Me.chkBuildingContractHiddenPrice.CheckedBox = False
        Me.chkBuildingContractHiddenPrice.CheckedBoxEnabled = True
        Me.chkBuildingContractHiddenPrice.CheckedBoxVisible = True
        Me.chkBuildingContractHiddenPrice.Name = "chkBuildingContractHiddenPrice"
        '
        'chkBuildingContractHiddenCode
        '
        resources.ApplyResources(Me.chkBuildingContractHiddenCode, "chkBuildingContractHiddenCode")
        Me.chkBuildingContractHiddenCode.Checked = False
        Me.chkBuildingContractHiddenCode.CheckedBox = False
        Me.chkBuildingContractHiddenCode.CheckedBoxEnabled = True
        Me.chkBuildingContractHiddenCode.CheckedBoxVisible = True
        Me.chkBuildingContractHiddenCode.Name = "chkBuildingContractHiddenCode"
        '
        'chkBuildingContractHidden
        '
        resources.ApplyResources(Me.chkBuildingContractHidden, "chkBuildingContractHidden")
        Me.chkBuildingContractHidden.Checked = False
        Me.chkBuildingContractHidden.CheckedBox = False
        Me.chkBuildingContractHidden.CheckedBoxEnabled = True
        Me.chkBuildingContractHidden.CheckedBoxVisible = True
        Me.chkBuildingContractHidden.Name = "chkBuildingContractHidden"
        '
        'lblBuildingContractTitle
        '
        resources.ApplyResources(Me.lblBuildingContractTitle, "lblBuildingContractTitle")
        Me.lblBuildingContractTitle.CheckedBox = False
        Me.lblBuildingContractTitle.CheckedBoxEnabled = True
        Me.lblBuildingContractTitle.CheckedBoxVisible = True
        Me.lblBuildingContractTitle.Name = "lblBuildingContractTitle"
        Me.lblBuildingContractTitle.ObjectLink = Me.txtBuildingContractTitle
        '
        'txtBuildingContractTitle
        '
        Me.tlpBuildingContract.SetColumnSpan(Me.txtBuildingContractTitle, 3)
        resources.ApplyResources(Me.txtBuildingContractTitle, "txtBuildingContractTitle")
        Me.txtBuildingContractTitle.Name = "txtBuildingContractTitle"
        '
        'numBuildingContractPonderation
        '
        resources.ApplyResources(Me.numBuildingContractPonderation, "numBuildingContractPonderation")
        Me.numBuildingContractPonderation.FormatString = "# ##0.000000;- # ##0.000000"
        Me.numBuildingContractPonderation.Name = "numBuildingContractPonderation"
        Me.numBuildingContractPonderation.Value = 0.0R
        '
        'lblBuildingContractCodeEnd
        '
        resources.ApplyResources(Me.lblBuildingContractCodeEnd, "lblBuildingContractCodeEnd")
        Me.lblBuildingContractCodeEnd.CheckedBox = False
        Me.lblBuildingContractCodeEnd.CheckedBoxEnabled = False
        Me.lblBuildingContractCodeEnd.CheckedBoxVisible = True
        Me.lblBuildingContractCodeEnd.Name = "lblBuildingContractCodeEnd"
        Me.lblBuildingContractCodeEnd.ObjectLink = Me.txtBuildingContractCodeEnd
        '
        'txtBuildingContractCodeEnd
        '
        Me.txtBuildingContractCodeEnd.AutoResizeCodeFormat = False
        Me.txtBuildingContractCodeEnd.CodeAffected = ""
        Me.txtBuildingContractCodeEnd.CodeDelimitation = Nothing
        Me.txtBuildingContractCodeEnd.CodeFormat = Nothing
        Me.tlpBuildingContract.SetColumnSpan(Me.txtBuildingContractCodeEnd, 2)
        resources.ApplyResources(Me.txtBuildingContractCodeEnd, "txtBuildingContractCodeEnd")
        Me.txtBuildingContractCodeEnd.Keys = Nothing
        Me.txtBuildingContractCodeEnd.Name = "txtBuildingContractCodeEnd"
        '
        'lblBuildingContractCodeAffected
        '
        resources.ApplyResources(Me.lblBuildingContractCodeAffected, "lblBuildingContractCodeAffected")
        Me.lblBuildingContractCodeAffected.CheckedBox = False
        Me.lblBuildingContractCodeAffected.CheckedBoxEnabled = True
        Me.lblBuildingContractCodeAffected.CheckedBoxVisible = True
        Me.lblBuildingContractCodeAffected.Name = "lblBuildingContractCodeAffected"
        Me.lblBuildingContractCodeAffected.ObjectLink = Me.txtBuildingContractCodeAffected
        '
        'txtBuildingContractCodeAffected
        '
        Me.txtBuildingContractCodeAffected.AutoResizeCodeFormat = False
        Me.txtBuildingContractCodeAffected.CodeAffected = ""
        Me.txtBuildingContractCodeAffected.CodeDelimitation = Nothing
        Me.txtBuildingContractCodeAffected.CodeFormat = Nothing
        Me.tlpBuildingContract.SetColumnSpan(Me.txtBuildingContractCodeAffected, 2)
        resources.ApplyResources(Me.txtBuildingContractCodeAffected, "txtBuildingContractCodeAffected")
        Me.txtBuildingContractCodeAffected.Keys = Nothing
        Me.txtBuildingContractCodeAffected.Name = "txtBuildingContractCodeAffected"
        '
        'chkBuildingContractReserved
        '
        resources.ApplyResources(Me.chkBuildingContractReserved, "chkBuildingContractReserved")
        Me.chkBuildingContractReserved.Checked = False
        Me.chkBuildingContractReserved.CheckedBox = False
        Me.chkBuildingContractReserved.CheckedBoxEnabled = True
        Me.chkBuildingContractReserved.CheckedBoxVisible = True
        Me.tlpBuildingContract.SetColumnSpan(Me.chkBuildingContractReserved, 2)
        Me.chkBuildingContractReserved.Name = "chkBuildingContractReserved"
        '
        'chkBuildingContractClosesCovered
        '
        resources.ApplyResources(Me.chkBuildingContractClosesCovered, "chkBuildingContractClosesCovered")
        Me.chkBuildingContractClosesCovered.Checked = False
        Me.chkBuildingContractClosesCovered.CheckedBox = False
        Me.chkBuildingContractClosesCovered.CheckedBoxEnabled = True
        Me.chkBuildingContractClosesCovered.CheckedBoxVisible = True
        Me.tlpBuildingContract.SetColumnSpan(Me.chkBuildingContractClosesCovered, 2)
        Me.chkBuildingContractClosesCovered.Name = "chkBuildingContractClosesCovered"
        '
        'lblBuildingContractPonderation
        '
        resources.ApplyResources(Me.lblBuildingContractPonderation, "lblBuildingContractPonderation")
        Me.lblBuildingContractPonderation.CheckedBox = False
        Me.lblBuildingContractPonderation.CheckedBoxEnabled = True
        Me.lblBuildingContractPonderation.CheckedBoxVisible = True
        Me.tlpBuildingContract.SetColumnSpan(Me.lblBuildingContractPonderation, 2)
        Me.lblBuildingContractPonderation.Name = "lblBuildingContractPonderation"
        Me.lblBuildingContractPonderation.ObjectLink = Me.numBuildingContractPonderation
        '
        'hBtClearCode
        '
        resources.ApplyResources(Me.hBtClearCode, "hBtClearCode")
        Me.hBtClearCode.Image = My.Resources.Resources._erase
        Me.hBtClearCode.Name = "hBtClearCode"
        Me.tlpBuildingContract.SetRowSpan(Me.hBtClearCode, 2)
        Me.hBtClearCode.UseVisualStyleBackColor = True
        '
        'tabTechnicalSpecification
        '
        Me.tabTechnicalSpecification.Controls.Add(Me.btTechnicalSpecificationCondSelect)
        Me.tabTechnicalSpecification.Controls.Add(Me.btTechnicalSpecificationTypeSelect)
        Me.tabTechnicalSpecification.Controls.Add(Me.TechnicalSpecification)
        resources.ApplyResources(Me.tabTechnicalSpecification, "tabTechnicalSpecification")
        Me.tabTechnicalSpecification.Name = "tabTechnicalSpecification"
        Me.tabTechnicalSpecification.UseVisualStyleBackColor = True
        '
        'btTechnicalSpecificationCondSelect
        '
        Me.btTechnicalSpecificationCondSelect.Image = My.Resources.Resources.BtSelectionEguale
        resources.ApplyResources(Me.btTechnicalSpecificationCondSelect, "btTechnicalSpecificationCondSelect")
        Me.btTechnicalSpecificationCondSelect.Name = "btTechnicalSpecificationCondSelect"
        Me.btTechnicalSpecificationCondSelect.Tag = "0"
        Me.btTechnicalSpecificationCondSelect.UseVisualStyleBackColor = True
        '
        'btTechnicalSpecificationTypeSelect
        '
        Me.btTechnicalSpecificationTypeSelect.Image = My.Resources.Resources.BtSelectionSousTable
        resources.ApplyResources(Me.btTechnicalSpecificationTypeSelect, "btTechnicalSpecificationTypeSelect")
        Me.btTechnicalSpecificationTypeSelect.Name = "btTechnicalSpecificationTypeSelect"
        Me.btTechnicalSpecificationTypeSelect.Tag = "0"
        Me.btTechnicalSpecificationTypeSelect.UseVisualStyleBackColor = True
        '
        'TechnicalSpecification
        '
        Me.TechnicalSpecification.CheckedBox = False
        Me.TechnicalSpecification.CheckedBoxEnabled = True
        Me.TechnicalSpecification.CheckedBoxVisible = True
        Me.TechnicalSpecification.ContextMenuStrip = Me.mnuTechnicalSpecification
        resources.ApplyResources(Me.TechnicalSpecification, "TechnicalSpecification")
        Me.TechnicalSpecification.Name = "TechnicalSpecification"
        Me.TechnicalSpecification.SelectedIndex = 0
        '
        'mnuTechnicalSpecification
        '
        Me.mnuTechnicalSpecification.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuTechnicalSpecificationModify, Me.mnuTechnicalSpecificationSeparator1, Me.mnuTechnicalSpecificationAdd, Me.mnuTechnicalSpecificationRemove})
        Me.mnuTechnicalSpecification.Name = "ContextMenuStrip1"
        Me.mnuTechnicalSpecification.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
        resources.ApplyResources(Me.mnuTechnicalSpecification, "mnuTechnicalSpecification")
        '
        'mnuTechnicalSpecificationModify
        '
        Me.mnuTechnicalSpecificationModify.Name = "mnuTechnicalSpecificationModify"
        resources.ApplyResources(Me.mnuTechnicalSpecificationModify, "mnuTechnicalSpecificationModify")
        '
        'mnuTechnicalSpecificationSeparator1
        '
        Me.mnuTechnicalSpecificationSeparator1.Name = "mnuTechnicalSpecificationSeparator1"
        resources.ApplyResources(Me.mnuTechnicalSpecificationSeparator1, "mnuTechnicalSpecificationSeparator1")
        '
        'mnuTechnicalSpecificationAdd
        '
        Me.mnuTechnicalSpecificationAdd.Name = "mnuTechnicalSpecificationAdd"
        resources.ApplyResources(Me.mnuTechnicalSpecificationAdd, "mnuTechnicalSpecificationAdd")
        '
        'mnuTechnicalSpecificationRemove
        '
        Me.mnuTechnicalSpecificationRemove.Name = "mnuTechnicalSpecificationRemove"
        resources.ApplyResources(Me.mnuTechnicalSpecificationRemove, "mnuTechnicalSpecificationRemove")
        '
        'tabContractors
        '
        Me.tabContractors.Controls.Add(Me.btContractorCondSelect)
        Me.tabContractors.Controls.Add(Me.btContractorTypeSelect)
        Me.tabContractors.Controls.Add(Me.Contractors)
        resources.ApplyResources(Me.tabContractors, "tabContractors")
        Me.tabContractors.Name = "tabContractors"
        Me.tabContractors.UseVisualStyleBackColor = True
        '
        'btContractorCondSelect
        '
        Me.btContractorCondSelect.Image = My.Resources.Resources.BtSelectionEguale
        resources.ApplyResources(Me.btContractorCondSelect, "btContractorCondSelect")
        Me.btContractorCondSelect.Name = "btContractorCondSelect"
        Me.btContractorCondSelect.Tag = "0"
        Me.btContractorCondSelect.UseVisualStyleBackColor = True
        '
        'btContractorTypeSelect
        '
        Me.btContractorTypeSelect.Image = My.Resources.Resources.BtSelectionSousTable
        resources.ApplyResources(Me.btContractorTypeSelect, "btContractorTypeSelect")
        Me.btContractorTypeSelect.Name = "btContractorTypeSelect"
        Me.btContractorTypeSelect.Tag = "0"
        Me.btContractorTypeSelect.UseVisualStyleBackColor = True
        '
        'Contractors
        '
        Me.Contractors.CheckedBox = False
        Me.Contractors.CheckedBoxEnabled = True
        Me.Contractors.CheckedBoxVisible = True
        Me.Contractors.ContextMenuStrip = Me.mnuContractors
        resources.ApplyResources(Me.Contractors, "Contractors")
        Me.Contractors.Name = "Contractors"
        Me.Contractors.SelectedIndex = 0
        '
        'mnuContractors
        '
        Me.mnuContractors.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuContractorModify, Me.mnuContractorsSeparator1, Me.mnuContractorAdd, Me.mnuContractorRemove})
        Me.mnuContractors.Name = "ContextMenuStrip1"
        Me.mnuContractors.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
        resources.ApplyResources(Me.mnuContractors, "mnuContractors")
        '
        'mnuContractorModify
        '
        Me.mnuContractorModify.Name = "mnuContractorModify"
        resources.ApplyResources(Me.mnuContractorModify, "mnuContractorModify")
        '
        'mnuContractorsSeparator1
        '
        Me.mnuContractorsSeparator1.Name = "mnuContractorsSeparator1"
        resources.ApplyResources(Me.mnuContractorsSeparator1, "mnuContractorsSeparator1")
        '
        'mnuContractorAdd
        '
        Me.mnuContractorAdd.Name = "mnuContractorAdd"
        resources.ApplyResources(Me.mnuContractorAdd, "mnuContractorAdd")
        '
        'mnuContractorRemove
        '
        Me.mnuContractorRemove.Name = "mnuContractorRemove"
        resources.ApplyResources(Me.mnuContractorRemove, "mnuContractorRemove")
        '
        'frmEstimatedSpecification
        '
        resources.ApplyResources(Me, "$this")
        Me.Controls.Add(Me.pnGenerals)
        Me.MaximizeBox = True
        Me.MinimizeBox = True
        Me.Name = "frmEstimatedSpecification"
        Me.ShowIcon = True
        Me.Controls.SetChildIndex(Me.pnGenerals, 0)
        Me.pnGenerals.ResumeLayout(False)
        Me.tcGenerals.ResumeLayout(False)
        Me.tabGeneral.ResumeLayout(False)
        Me.tlpGeneral.ResumeLayout(False)
        Me.tlpGeneral.PerformLayout()
        Me.gbVisibility.ResumeLayout(False)
        Me.gbVisibility.PerformLayout()
        Me.tabDescription.ResumeLayout(False)
        Me.tabPrice.ResumeLayout(False)
        Me.tabQuantity.ResumeLayout(False)
        Me.tlpQuantity.ResumeLayout(False)
        Me.tlpQuantity.PerformLayout()
        Me.mnuQuantitative.ResumeLayout(False)
        Me.tabArticles.ResumeLayout(False)
        Me.mnuArticles.ResumeLayout(False)
        Me.tabBuildingContract.ResumeLayout(False)
        Me.tlpBuildingContract.ResumeLayout(False)
        Me.tlpBuildingContract.PerformLayout()
        Me.gbBuildingContractVisibility.ResumeLayout(False)
        Me.gbBuildingContractVisibility.PerformLayout()
        Me.tabTechnicalSpecification.ResumeLayout(False)
        Me.mnuTechnicalSpecification.ResumeLayout(False)
        Me.tabContractors.ResumeLayout(False)
        Me.mnuContractors.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub


End Class
