Partial Friend Class frmParameters
    Inherits ObvaNex.Library.frmIOkCancel

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmParameters))
        Me.tcGenerals = New System.Windows.Forms.TabControl()
        Me.tpGeneralities = New System.Windows.Forms.TabPage()
        Me.gdDetails = New ObvaNex.SaleEstimates.GeneralitiesDetail()
        Me.tpVATS = New System.Windows.Forms.TabPage()
        Me.cvVATS = New ObvaNex.Library.CollectorView()
        Me.mnuVATS = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuVATSCloseMenu = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuVATSSep0 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuVATSModify = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuVATSSep1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuVATSAdd = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuVATSRemove = New System.Windows.Forms.ToolStripMenuItem()
        Me.tbProperties = New System.Windows.Forms.TabPage()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.gbCodification = New System.Windows.Forms.GroupBox()
        Me.tcCodification = New System.Windows.Forms.TabControl()
        Me.tbCodeWorks = New System.Windows.Forms.TabPage()
        Me.tlpWorksCodification = New System.Windows.Forms.TableLayoutPanel()
        Me.txtWorksFormat = New ObvaNex.Library.TextFormat()
        Me.txtWorksDelimitation = New System.Windows.Forms.TextBox()
        Me.lblWorksFormat = New System.Windows.Forms.Label()
        Me.lblWorksDelimitation = New System.Windows.Forms.Label()
        Me.chkWorksAutoResize = New System.Windows.Forms.CheckBox()
        Me.tbCodeArticles = New System.Windows.Forms.TabPage()
        Me.tlpArticlesCodification = New System.Windows.Forms.TableLayoutPanel()
        Me.txtArticlesFormat = New ObvaNex.Library.TextFormat()
        Me.txtArticlesDelimitation = New System.Windows.Forms.TextBox()
        Me.lblArticlesFormat = New System.Windows.Forms.Label()
        Me.lblArticlesDelimitation = New System.Windows.Forms.Label()
        Me.chkArticlesAutoResize = New System.Windows.Forms.CheckBox()
        Me.tbCodeBuildingContract = New System.Windows.Forms.TabPage()
        Me.tlpBuildCodification = New System.Windows.Forms.TableLayoutPanel()
        Me.txtBuildFormat = New ObvaNex.Library.TextFormat()
        Me.txtBuildDelimitation = New System.Windows.Forms.TextBox()
        Me.lblBuildFormat = New System.Windows.Forms.Label()
        Me.lblBuildDelimitation = New System.Windows.Forms.Label()
        Me.chkBuildAutoResize = New System.Windows.Forms.CheckBox()
        Me.tbCodeContractor = New System.Windows.Forms.TabPage()
        Me.tlpContractorsCodification = New System.Windows.Forms.TableLayoutPanel()
        Me.txtContractorsFormat = New ObvaNex.Library.TextFormat()
        Me.txtContractorsDelimitation = New System.Windows.Forms.TextBox()
        Me.lblContractorsFormat = New System.Windows.Forms.Label()
        Me.lblContractorsDelimitation = New System.Windows.Forms.Label()
        Me.chkContractorsAutoResize = New System.Windows.Forms.CheckBox()
        Me.tbCodeTechnicalSpecification = New System.Windows.Forms.TabPage()
        Me.tlpTechCodification = New System.Windows.Forms.TableLayoutPanel()
        Me.txtTechFormat = New ObvaNex.Library.TextFormat()
        Me.txtTechDelimitation = New System.Windows.Forms.TextBox()
        Me.lblTechFormat = New System.Windows.Forms.Label()
        Me.lblTechDelimitation = New System.Windows.Forms.Label()
        Me.chkTechAutoResize = New System.Windows.Forms.CheckBox()
        Me.tbCodeQuantities = New System.Windows.Forms.TabPage()
        Me.tlpQuantitiesCodification = New System.Windows.Forms.TableLayoutPanel()
        Me.txtQuantitiesFormat = New ObvaNex.Library.TextFormat()
        Me.txtQuantitiesDelimitation = New System.Windows.Forms.TextBox()
        Me.lblQuantitiesFormat = New System.Windows.Forms.Label()
        Me.lblQuantitiesDelimitation = New System.Windows.Forms.Label()
        Me.chkQuantitiesAutoResize = New System.Windows.Forms.CheckBox()
        Me.tbCodeLocations = New System.Windows.Forms.TabPage()
        Me.tlpLocationsCodification = New System.Windows.Forms.TableLayoutPanel()
        Me.txtLocationsFormat = New ObvaNex.Library.TextFormat()
        Me.txtLocationsDelimitation = New System.Windows.Forms.TextBox()
        Me.lblLocationsFormat = New System.Windows.Forms.Label()
        Me.lblLocationsDelimitation = New System.Windows.Forms.Label()
        Me.chkLocationsAutoResize = New System.Windows.Forms.CheckBox()
        Me.tbCodeUserParameters = New System.Windows.Forms.TabPage()
        Me.tlpUserCodification = New System.Windows.Forms.TableLayoutPanel()
        Me.txtUserFormat = New ObvaNex.Library.TextFormat()
        Me.txtUserDelimitation = New System.Windows.Forms.TextBox()
        Me.lblUserFormat = New System.Windows.Forms.Label()
        Me.lblUserDelimitation = New System.Windows.Forms.Label()
        Me.chkUserAutoResize = New System.Windows.Forms.CheckBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.gbArround = New System.Windows.Forms.GroupBox()
        Me.tlpArround = New System.Windows.Forms.TableLayoutPanel()
        Me.numArroundRate = New ObvaNex.Library.NumericBox()
        Me.numArroundQuantity = New ObvaNex.Library.NumericBox()
        Me.lblPrice = New System.Windows.Forms.Label()
        Me.lblQuantity = New System.Windows.Forms.Label()
        Me.lblRate = New System.Windows.Forms.Label()
        Me.numArroundPrice = New ObvaNex.Library.NumericBox()
        Me.txtSymbolePrice = New System.Windows.Forms.TextBox()
        Me.mnuUserParameters = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuUserParametersCloseMenu = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuUserParametersSepView0 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuUserParametersModify = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuUserParametersModifyGravity = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuUserParametersAddBottom = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuUserParametersAddUnder = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuUserParametersRemove = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuUserParametersSep2 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuUserParametersSelectAll = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuUserParametersSelectByParameters = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuUserParametersUnselectAll = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuUserParametersUnselectByParameters = New System.Windows.Forms.ToolStripMenuItem()
        Me.tcGenerals.SuspendLayout()
        Me.tpGeneralities.SuspendLayout()
        Me.tpVATS.SuspendLayout()
        Me.mnuVATS.SuspendLayout()
        Me.tbProperties.SuspendLayout()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.gbCodification.SuspendLayout()
        Me.tcCodification.SuspendLayout()
        Me.tbCodeWorks.SuspendLayout()
        Me.tlpWorksCodification.SuspendLayout()
        Me.tbCodeArticles.SuspendLayout()
        Me.tlpArticlesCodification.SuspendLayout()
        Me.tbCodeBuildingContract.SuspendLayout()
        Me.tlpBuildCodification.SuspendLayout()
        Me.tbCodeContractor.SuspendLayout()
        Me.tlpContractorsCodification.SuspendLayout()
        Me.tbCodeTechnicalSpecification.SuspendLayout()
        Me.tlpTechCodification.SuspendLayout()
        Me.tbCodeQuantities.SuspendLayout()
        Me.tlpQuantitiesCodification.SuspendLayout()
        Me.tbCodeLocations.SuspendLayout()
        Me.tlpLocationsCodification.SuspendLayout()
        Me.tbCodeUserParameters.SuspendLayout()
        Me.tlpUserCodification.SuspendLayout()
        Me.gbArround.SuspendLayout()
        Me.tlpArround.SuspendLayout()
        Me.mnuUserParameters.SuspendLayout()
        Me.SuspendLayout()
        '
        'tcGenerals
        '
        Me.tcGenerals.Controls.Add(Me.tpGeneralities)
        Me.tcGenerals.Controls.Add(Me.tpVATS)
        Me.tcGenerals.Controls.Add(Me.tbProperties)
        resources.ApplyResources(Me.tcGenerals, "tcGenerals")
        Me.tcGenerals.Name = "tcGenerals"
        Me.tcGenerals.SelectedIndex = 0
        '
        'tpGeneralities
        '
        Me.tpGeneralities.Controls.Add(Me.gdDetails)
        resources.ApplyResources(Me.tpGeneralities, "tpGeneralities")
        Me.tpGeneralities.Name = "tpGeneralities"
        Me.tpGeneralities.UseVisualStyleBackColor = True
        '
        'gdDetails
        '
        Me.gdDetails.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.gdDetails.ContextMenuStripUserParameters = Me.mnuUserParameters
        resources.ApplyResources(Me.gdDetails, "gdDetails")
        Me.gdDetails.Name = "gdDetails"
        '
        'tpVATS
        '
        Me.tpVATS.Controls.Add(Me.cvVATS)
        resources.ApplyResources(Me.tpVATS, "tpVATS")
        Me.tpVATS.Name = "tpVATS"
        Me.tpVATS.UseVisualStyleBackColor = True
        '
        'cvVATS
        '
        Me.cvVATS.ActiveSelection = True
        Me.cvVATS.AffectedColumn = ""
        Me.cvVATS.AllowDrag = False
        Me.cvVATS.AllowDrop = True
        Me.cvVATS.CodeEndColumn = ""
        Me.cvVATS.ContextMenuStrip = Me.mnuVATS
        resources.ApplyResources(Me.cvVATS, "cvVATS")
        Me.cvVATS.DragName = ""
        Me.cvVATS.Name = "cvVATS"
        Me.cvVATS.ReservedColumn = ""
        Me.cvVATS.ShowCode = ObvaNex.Library.ControlToView.eCodeView.NoView
        Me.cvVATS.ShowHidden = True
        Me.cvVATS.ShowTitle = False
        Me.cvVATS.SubTitle = ""
        Me.cvVATS.TitleColumn = "Title"
        '
        'mnuVATS
        '
        Me.mnuVATS.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuVATSCloseMenu, Me.mnuVATSSep0, Me.mnuVATSModify, Me.mnuVATSSep1, Me.mnuVATSAdd, Me.mnuVATSRemove})
        Me.mnuVATS.Name = "mnuVATS"
        Me.mnuVATS.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
        resources.ApplyResources(Me.mnuVATS, "mnuVATS")
        Me.mnuVATS.Tag = "VATS"
        '
        'mnuVATSCloseMenu
        '
        Me.mnuVATSCloseMenu.Name = "mnuVATSCloseMenu"
        resources.ApplyResources(Me.mnuVATSCloseMenu, "mnuVATSCloseMenu")
        '
        'mnuVATSSep0
        '
        Me.mnuVATSSep0.Name = "mnuVATSSep0"
        resources.ApplyResources(Me.mnuVATSSep0, "mnuVATSSep0")
        '
        'mnuVATSModify
        '
        Me.mnuVATSModify.Name = "mnuVATSModify"
        resources.ApplyResources(Me.mnuVATSModify, "mnuVATSModify")
        '
        'mnuVATSSep1
        '
        Me.mnuVATSSep1.Name = "mnuVATSSep1"
        resources.ApplyResources(Me.mnuVATSSep1, "mnuVATSSep1")
        '
        'mnuVATSAdd
        '
        Me.mnuVATSAdd.Name = "mnuVATSAdd"
        resources.ApplyResources(Me.mnuVATSAdd, "mnuVATSAdd")
        '
        'mnuVATSRemove
        '
        Me.mnuVATSRemove.Name = "mnuVATSRemove"
        resources.ApplyResources(Me.mnuVATSRemove, "mnuVATSRemove")
        '
        'tbProperties
        '
        Me.tbProperties.Controls.Add(Me.TableLayoutPanel1)
        resources.ApplyResources(Me.tbProperties, "tbProperties")
        Me.tbProperties.Name = "tbProperties"
        Me.tbProperties.UseVisualStyleBackColor = True
        '
        'TableLayoutPanel1
        '
        resources.ApplyResources(Me.TableLayoutPanel1, "TableLayoutPanel1")
        Me.TableLayoutPanel1.Controls.Add(Me.gbCodification, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.Label1, 0, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.gbArround, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.txtSymbolePrice, 1, 2)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        '
        'gbCodification
        '
        Me.TableLayoutPanel1.SetColumnSpan(Me.gbCodification, 2)
        Me.gbCodification.Controls.Add(Me.tcCodification)
        resources.ApplyResources(Me.gbCodification, "gbCodification")
        Me.gbCodification.Name = "gbCodification"
        Me.gbCodification.TabStop = False
        '
        'tcCodification
        '
        Me.tcCodification.Controls.Add(Me.tbCodeWorks)
        Me.tcCodification.Controls.Add(Me.tbCodeArticles)
        Me.tcCodification.Controls.Add(Me.tbCodeBuildingContract)
        Me.tcCodification.Controls.Add(Me.tbCodeContractor)
        Me.tcCodification.Controls.Add(Me.tbCodeTechnicalSpecification)
        Me.tcCodification.Controls.Add(Me.tbCodeQuantities)
        Me.tcCodification.Controls.Add(Me.tbCodeLocations)
        Me.tcCodification.Controls.Add(Me.tbCodeUserParameters)
        resources.ApplyResources(Me.tcCodification, "tcCodification")
        Me.tcCodification.Name = "tcCodification"
        Me.tcCodification.SelectedIndex = 0
        '
        'tbCodeWorks
        '
        Me.tbCodeWorks.Controls.Add(Me.tlpWorksCodification)
        resources.ApplyResources(Me.tbCodeWorks, "tbCodeWorks")
        Me.tbCodeWorks.Name = "tbCodeWorks"
        Me.tbCodeWorks.UseVisualStyleBackColor = True
        '
        'tlpWorksCodification
        '
        resources.ApplyResources(Me.tlpWorksCodification, "tlpWorksCodification")
        Me.tlpWorksCodification.Controls.Add(Me.txtWorksFormat, 1, 0)
        Me.tlpWorksCodification.Controls.Add(Me.txtWorksDelimitation, 0, 1)
        Me.tlpWorksCodification.Controls.Add(Me.lblWorksFormat, 0, 0)
        Me.tlpWorksCodification.Controls.Add(Me.lblWorksDelimitation, 0, 1)
        Me.tlpWorksCodification.Controls.Add(Me.chkWorksAutoResize, 2, 1)
        Me.tlpWorksCodification.Name = "tlpWorksCodification"
        Me.tlpWorksCodification.SetColumnSpan(Me.txtWorksFormat, 2)
        '
        'txtWorksFormat
        '
        resources.ApplyResources(Me.txtWorksFormat, "txtWorksFormat")
        Me.txtWorksFormat.Name = "txtWorksFormat"
        Me.txtWorksFormat.Separator = "."
        '
        'txtWorksDelimitation
        '
        resources.ApplyResources(Me.txtWorksDelimitation, "txtWorksDelimitation")
        Me.txtWorksDelimitation.Name = "txtWorksDelimitation"
        '
        'lblWorksFormat
        '
        resources.ApplyResources(Me.lblWorksFormat, "lblWorksFormat")
        Me.lblWorksFormat.Name = "lblWorksFormat"
        '
        'lblWorksDelimitation
        '
        resources.ApplyResources(Me.lblWorksDelimitation, "lblWorksDelimitation")
        Me.lblWorksDelimitation.Name = "lblWorksDelimitation"
        '
        'chkWorksAutoResize
        '
        resources.ApplyResources(Me.chkWorksAutoResize, "chkWorksAutoResize")
        Me.chkWorksAutoResize.Name = "chkWorksAutoResize"
        Me.chkWorksAutoResize.UseVisualStyleBackColor = True
        '
        'tbCodeArticles
        '
        Me.tbCodeArticles.Controls.Add(Me.tlpArticlesCodification)
        resources.ApplyResources(Me.tbCodeArticles, "tbCodeArticles")
        Me.tbCodeArticles.Name = "tbCodeArticles"
        Me.tbCodeArticles.UseVisualStyleBackColor = True
        '
        'tlpArticlesCodification
        '
        resources.ApplyResources(Me.tlpArticlesCodification, "tlpArticlesCodification")
        Me.tlpArticlesCodification.Controls.Add(Me.txtArticlesFormat, 1, 0)
        Me.tlpArticlesCodification.Controls.Add(Me.txtArticlesDelimitation, 0, 1)
        Me.tlpArticlesCodification.Controls.Add(Me.lblArticlesFormat, 0, 0)
        Me.tlpArticlesCodification.Controls.Add(Me.lblArticlesDelimitation, 0, 1)
        Me.tlpArticlesCodification.Controls.Add(Me.chkArticlesAutoResize, 2, 1)
        Me.tlpArticlesCodification.Name = "tlpArticlesCodification"
        Me.tlpArticlesCodification.SetColumnSpan(Me.txtArticlesFormat, 2)
        '
        'txtArticlesFormat
        '
        resources.ApplyResources(Me.txtArticlesFormat, "txtArticlesFormat")
        Me.txtArticlesFormat.Name = "txtArticlesFormat"
        Me.txtArticlesFormat.Separator = "."
        '
        'txtArticlesDelimitation
        '
        resources.ApplyResources(Me.txtArticlesDelimitation, "txtArticlesDelimitation")
        Me.txtArticlesDelimitation.Name = "txtArticlesDelimitation"
        '
        'lblArticlesFormat
        '
        resources.ApplyResources(Me.lblArticlesFormat, "lblArticlesFormat")
        Me.lblArticlesFormat.Name = "lblArticlesFormat"
        '
        'lblArticlesDelimitation
        '
        resources.ApplyResources(Me.lblArticlesDelimitation, "lblArticlesDelimitation")
        Me.lblArticlesDelimitation.Name = "lblArticlesDelimitation"
        '
        'chkArticlesAutoResize
        '
        resources.ApplyResources(Me.chkArticlesAutoResize, "chkArticlesAutoResize")
        Me.chkArticlesAutoResize.Name = "chkArticlesAutoResize"
        Me.chkArticlesAutoResize.UseVisualStyleBackColor = True
        '
        'tbCodeBuildingContract
        '
        Me.tbCodeBuildingContract.Controls.Add(Me.tlpBuildCodification)
        resources.ApplyResources(Me.tbCodeBuildingContract, "tbCodeBuildingContract")
        Me.tbCodeBuildingContract.Name = "tbCodeBuildingContract"
        Me.tbCodeBuildingContract.UseVisualStyleBackColor = True
        '
        'tlpBuildCodification
        '
        resources.ApplyResources(Me.tlpBuildCodification, "tlpBuildCodification")
        Me.tlpBuildCodification.Controls.Add(Me.txtBuildFormat, 1, 0)
        Me.tlpBuildCodification.Controls.Add(Me.txtBuildDelimitation, 0, 1)
        Me.tlpBuildCodification.Controls.Add(Me.lblBuildFormat, 0, 0)
        Me.tlpBuildCodification.Controls.Add(Me.lblBuildDelimitation, 0, 1)
        Me.tlpBuildCodification.Controls.Add(Me.chkBuildAutoResize, 2, 1)
        Me.tlpBuildCodification.Name = "tlpBuildCodification"
        Me.tlpBuildCodification.SetColumnSpan(Me.txtBuildFormat, 2)
        '
        'txtBuildFormat
        '
        resources.ApplyResources(Me.txtBuildFormat, "txtBuildFormat")
        Me.txtBuildFormat.Name = "txtBuildFormat"
        Me.txtBuildFormat.Separator = "."
        '
        'txtBuildDelimitation
        '
        resources.ApplyResources(Me.txtBuildDelimitation, "txtBuildDelimitation")
        Me.txtBuildDelimitation.Name = "txtBuildDelimitation"
        '
        'lblBuildFormat
        '
        resources.ApplyResources(Me.lblBuildFormat, "lblBuildFormat")
        Me.lblBuildFormat.Name = "lblBuildFormat"
        '
        'lblBuildDelimitation
        '
        resources.ApplyResources(Me.lblBuildDelimitation, "lblBuildDelimitation")
        Me.lblBuildDelimitation.Name = "lblBuildDelimitation"
        '
        'chkBuildAutoResize
        '
        resources.ApplyResources(Me.chkBuildAutoResize, "chkBuildAutoResize")
        Me.chkBuildAutoResize.Name = "chkBuildAutoResize"
        Me.chkBuildAutoResize.UseVisualStyleBackColor = True
        '
        'tbCodeContractor
        '
        Me.tbCodeContractor.Controls.Add(Me.tlpContractorsCodification)
        resources.ApplyResources(Me.tbCodeContractor, "tbCodeContractor")
        Me.tbCodeContractor.Name = "tbCodeContractor"
        Me.tbCodeContractor.UseVisualStyleBackColor = True
        '
        'tlpContractorsCodification
        '
        resources.ApplyResources(Me.tlpContractorsCodification, "tlpContractorsCodification")
        Me.tlpContractorsCodification.Controls.Add(Me.txtContractorsFormat, 1, 0)
        Me.tlpContractorsCodification.Controls.Add(Me.txtContractorsDelimitation, 0, 1)
        Me.tlpContractorsCodification.Controls.Add(Me.lblContractorsFormat, 0, 0)
        Me.tlpContractorsCodification.Controls.Add(Me.lblContractorsDelimitation, 0, 1)
        Me.tlpContractorsCodification.Controls.Add(Me.chkContractorsAutoResize, 2, 1)
        Me.tlpContractorsCodification.Name = "tlpContractorsCodification"
        Me.tlpContractorsCodification.SetColumnSpan(Me.txtContractorsFormat, 2)
        '
        'txtContractorsFormat
        '
        resources.ApplyResources(Me.txtContractorsFormat, "txtContractorsFormat")
        Me.txtContractorsFormat.Name = "txtContractorsFormat"
        Me.txtContractorsFormat.Separator = "."
        '
        'txtContractorsDelimitation
        '
        resources.ApplyResources(Me.txtContractorsDelimitation, "txtContractorsDelimitation")
        Me.txtContractorsDelimitation.Name = "txtContractorsDelimitation"
        '
        'lblContractorsFormat
        '
        resources.ApplyResources(Me.lblContractorsFormat, "lblContractorsFormat")
        Me.lblContractorsFormat.Name = "lblContractorsFormat"
        '
        'lblContractorsDelimitation
        '
        resources.ApplyResources(Me.lblContractorsDelimitation, "lblContractorsDelimitation")
        Me.lblContractorsDelimitation.Name = "lblContractorsDelimitation"
        '
        'chkContractorsAutoResize
        '
        resources.ApplyResources(Me.chkContractorsAutoResize, "chkContractorsAutoResize")
        Me.chkContractorsAutoResize.Name = "chkContractorsAutoResize"
        Me.chkContractorsAutoResize.UseVisualStyleBackColor = True
        '
        'tbCodeTechnicalSpecification
        '
        Me.tbCodeTechnicalSpecification.Controls.Add(Me.tlpTechCodification)
        resources.ApplyResources(Me.tbCodeTechnicalSpecification, "tbCodeTechnicalSpecification")
        Me.tbCodeTechnicalSpecification.Name = "tbCodeTechnicalSpecification"
        Me.tbCodeTechnicalSpecification.UseVisualStyleBackColor = True
        '
        'tlpTechCodification
        '
        resources.ApplyResources(Me.tlpTechCodification, "tlpTechCodification")
        Me.tlpTechCodification.Controls.Add(Me.txtTechFormat, 1, 0)
        Me.tlpTechCodification.Controls.Add(Me.txtTechDelimitation, 0, 1)
        Me.tlpTechCodification.Controls.Add(Me.lblTechFormat, 0, 0)
        Me.tlpTechCodification.Controls.Add(Me.lblTechDelimitation, 0, 1)
        Me.tlpTechCodification.Controls.Add(Me.chkTechAutoResize, 2, 1)
        Me.tlpTechCodification.Name = "tlpTechCodification"
        Me.tlpTechCodification.SetColumnSpan(Me.txtTechFormat, 2)
        '
        'txtTechFormat
        '
        resources.ApplyResources(Me.txtTechFormat, "txtTechFormat")
        Me.txtTechFormat.Name = "txtTechFormat"
        Me.txtTechFormat.Separator = "."
        '
        'txtTechDelimitation
        '
        resources.ApplyResources(Me.txtTechDelimitation, "txtTechDelimitation")
        Me.txtTechDelimitation.Name = "txtTechDelimitation"
        '
        'lblTechFormat
        '
        resources.ApplyResources(Me.lblTechFormat, "lblTechFormat")
        Me.lblTechFormat.Name = "lblTechFormat"
        '
        'lblTechDelimitation
        '
        resources.ApplyResources(Me.lblTechDelimitation, "lblTechDelimitation")
        Me.lblTechDelimitation.Name = "lblTechDelimitation"
        '
        'chkTechAutoResize
        '
        resources.ApplyResources(Me.chkTechAutoResize, "chkTechAutoResize")
        Me.chkTechAutoResize.Name = "chkTechAutoResize"
        Me.chkTechAutoResize.UseVisualStyleBackColor = True
        '
        'tbCodeQuantities
        '
        Me.tbCodeQuantities.Controls.Add(Me.tlpQuantitiesCodification)
        resources.ApplyResources(Me.tbCodeQuantities, "tbCodeQuantities")
        Me.tbCodeQuantities.Name = "tbCodeQuantities"
        Me.tbCodeQuantities.UseVisualStyleBackColor = True
        '
        'tlpQuantitiesCodification
        '
        resources.ApplyResources(Me.tlpQuantitiesCodification, "tlpQuantitiesCodification")
        Me.tlpQuantitiesCodification.Controls.Add(Me.txtQuantitiesFormat, 1, 0)
        Me.tlpQuantitiesCodification.Controls.Add(Me.txtQuantitiesDelimitation, 0, 1)
        Me.tlpQuantitiesCodification.Controls.Add(Me.lblQuantitiesFormat, 0, 0)
        Me.tlpQuantitiesCodification.Controls.Add(Me.lblQuantitiesDelimitation, 0, 1)
        Me.tlpQuantitiesCodification.Controls.Add(Me.chkQuantitiesAutoResize, 2, 1)
        Me.tlpQuantitiesCodification.Name = "tlpQuantitiesCodification"
        Me.tlpQuantitiesCodification.SetColumnSpan(Me.txtQuantitiesFormat, 2)
        '
        'txtQuantitiesFormat
        '
        resources.ApplyResources(Me.txtQuantitiesFormat, "txtQuantitiesFormat")
        Me.txtQuantitiesFormat.Name = "txtQuantitiesFormat"
        Me.txtQuantitiesFormat.Separator = "."
        '
        'txtQuantitiesDelimitation
        '
        resources.ApplyResources(Me.txtQuantitiesDelimitation, "txtQuantitiesDelimitation")
        Me.txtQuantitiesDelimitation.Name = "txtQuantitiesDelimitation"
        '
        'lblQuantitiesFormat
        '
        resources.ApplyResources(Me.lblQuantitiesFormat, "lblQuantitiesFormat")
        Me.lblQuantitiesFormat.Name = "lblQuantitiesFormat"
        '
        'lblQuantitiesDelimitation
        '
        resources.ApplyResources(Me.lblQuantitiesDelimitation, "lblQuantitiesDelimitation")
        Me.lblQuantitiesDelimitation.Name = "lblQuantitiesDelimitation"
        '
        'chkQuantitiesAutoResize
        '
        resources.ApplyResources(Me.chkQuantitiesAutoResize, "chkQuantitiesAutoResize")
        Me.chkQuantitiesAutoResize.Name = "chkQuantitiesAutoResize"
        Me.chkQuantitiesAutoResize.UseVisualStyleBackColor = True
        '
        'tbCodeLocations
        '
        Me.tbCodeLocations.Controls.Add(Me.tlpLocationsCodification)
        resources.ApplyResources(Me.tbCodeLocations, "tbCodeLocations")
        Me.tbCodeLocations.Name = "tbCodeLocations"
        Me.tbCodeLocations.UseVisualStyleBackColor = True
        '
        'tlpLocationsCodification
        '
        resources.ApplyResources(Me.tlpLocationsCodification, "tlpLocationsCodification")
        Me.tlpLocationsCodification.Controls.Add(Me.txtLocationsFormat, 1, 0)
        Me.tlpLocationsCodification.Controls.Add(Me.txtLocationsDelimitation, 0, 1)
        Me.tlpLocationsCodification.Controls.Add(Me.lblLocationsFormat, 0, 0)
        Me.tlpLocationsCodification.Controls.Add(Me.lblLocationsDelimitation, 0, 1)
        Me.tlpLocationsCodification.Controls.Add(Me.chkLocationsAutoResize, 2, 1)
        Me.tlpLocationsCodification.Name = "tlpLocationsCodification"
        Me.tlpLocationsCodification.SetColumnSpan(Me.txtLocationsFormat, 2)
        '
        'txtLocationsFormat
        '
        resources.ApplyResources(Me.txtLocationsFormat, "txtLocationsFormat")
        Me.txtLocationsFormat.Name = "txtLocationsFormat"
        Me.txtLocationsFormat.Separator = "."
        '
        'txtLocationsDelimitation
        '
        resources.ApplyResources(Me.txtLocationsDelimitation, "txtLocationsDelimitation")
        Me.txtLocationsDelimitation.Name = "txtLocationsDelimitation"
        '
        'lblLocationsFormat
        '
        resources.ApplyResources(Me.lblLocationsFormat, "lblLocationsFormat")
        Me.lblLocationsFormat.Name = "lblLocationsFormat"
        '
        'lblLocationsDelimitation
        '
        resources.ApplyResources(Me.lblLocationsDelimitation, "lblLocationsDelimitation")
        Me.lblLocationsDelimitation.Name = "lblLocationsDelimitation"
        '
        'chkLocationsAutoResize
        '
        resources.ApplyResources(Me.chkLocationsAutoResize, "chkLocationsAutoResize")
        Me.chkLocationsAutoResize.Name = "chkLocationsAutoResize"
        Me.chkLocationsAutoResize.UseVisualStyleBackColor = True
        '
        'tbCodeUserParameters
        '
        Me.tbCodeUserParameters.Controls.Add(Me.tlpUserCodification)
        resources.ApplyResources(Me.tbCodeUserParameters, "tbCodeUserParameters")
        Me.tbCodeUserParameters.Name = "tbCodeUserParameters"
        Me.tbCodeUserParameters.UseVisualStyleBackColor = True
        '
        'tlpUserCodification
        '
        resources.ApplyResources(Me.tlpUserCodification, "tlpUserCodification")
        Me.tlpUserCodification.Controls.Add(Me.txtUserFormat, 1, 0)
        Me.tlpUserCodification.Controls.Add(Me.txtUserDelimitation, 0, 1)
        Me.tlpUserCodification.Controls.Add(Me.lblUserFormat, 0, 0)
        Me.tlpUserCodification.Controls.Add(Me.lblUserDelimitation, 0, 1)
        Me.tlpUserCodification.Controls.Add(Me.chkUserAutoResize, 2, 1)
        Me.tlpUserCodification.Name = "tlpUserCodification"
        Me.tlpUserCodification.SetColumnSpan(Me.txtUserFormat, 2)
        '
        'txtUserFormat
        '
        resources.ApplyResources(Me.txtUserFormat, "txtUserFormat")
        Me.txtUserFormat.Name = "txtUserFormat"
        Me.txtUserFormat.Separator = "."
        '
        'txtUserDelimitation
        '
        resources.ApplyResources(Me.txtUserDelimitation, "txtUserDelimitation")
        Me.txtUserDelimitation.Name = "txtUserDelimitation"
        '
        'lblUserFormat
        '
        resources.ApplyResources(Me.lblUserFormat, "lblUserFormat")
        Me.lblUserFormat.Name = "lblUserFormat"
        '
        'lblUserDelimitation
        '
        resources.ApplyResources(Me.lblUserDelimitation, "lblUserDelimitation")
        Me.lblUserDelimitation.Name = "lblUserDelimitation"
        '
        'chkUserAutoResize
        '
        resources.ApplyResources(Me.chkUserAutoResize, "chkUserAutoResize")
        Me.chkUserAutoResize.Name = "chkUserAutoResize"
        Me.chkUserAutoResize.UseVisualStyleBackColor = True
        '
        'Label1
        '
        resources.ApplyResources(Me.Label1, "Label1")
        Me.Label1.Name = "Label1"
        '
        'gbArround
        '
        Me.TableLayoutPanel1.SetColumnSpan(Me.gbArround, 2)
        Me.gbArround.Controls.Add(Me.tlpArround)
        resources.ApplyResources(Me.gbArround, "gbArround")
        Me.gbArround.Name = "gbArround"
        Me.gbArround.TabStop = False
        '
        'tlpArround
        '
        resources.ApplyResources(Me.tlpArround, "tlpArround")
        Me.tlpArround.Controls.Add(Me.numArroundRate, 1, 2)
        Me.tlpArround.Controls.Add(Me.numArroundQuantity, 1, 1)
        Me.tlpArround.Controls.Add(Me.lblPrice, 0, 0)
        Me.tlpArround.Controls.Add(Me.lblQuantity, 0, 1)
        Me.tlpArround.Controls.Add(Me.lblRate, 0, 2)
        Me.tlpArround.Controls.Add(Me.numArroundPrice, 1, 0)
        Me.tlpArround.Name = "tlpArround"
        '
        'numArroundRate
        '
        resources.ApplyResources(Me.numArroundRate, "numArroundRate")
        Me.numArroundRate.FormatString = "# ##0;- # ##0"
        Me.numArroundRate.Name = "numArroundRate"
        Me.numArroundRate.Value = 0.0R
        '
        'numArroundQuantity
        '
        resources.ApplyResources(Me.numArroundQuantity, "numArroundQuantity")
        Me.numArroundQuantity.FormatString = "# ##0;- # ##0"
        Me.numArroundQuantity.Name = "numArroundQuantity"
        Me.numArroundQuantity.Value = 0.0R
        '
        'lblPrice
        '
        resources.ApplyResources(Me.lblPrice, "lblPrice")
        Me.lblPrice.Name = "lblPrice"
        '
        'lblQuantity
        '
        resources.ApplyResources(Me.lblQuantity, "lblQuantity")
        Me.lblQuantity.Name = "lblQuantity"
        '
        'lblRate
        '
        resources.ApplyResources(Me.lblRate, "lblRate")
        Me.lblRate.Name = "lblRate"
        '
        'numArroundPrice
        '
        resources.ApplyResources(Me.numArroundPrice, "numArroundPrice")
        Me.numArroundPrice.FormatString = "# ##0;- # ##0"
        Me.numArroundPrice.Name = "numArroundPrice"
        Me.numArroundPrice.Value = 0.0R
        '
        'txtSymbolePrice
        '
        resources.ApplyResources(Me.txtSymbolePrice, "txtSymbolePrice")
        Me.txtSymbolePrice.Name = "txtSymbolePrice"
        '
        'mnuUserParameters
        '
        Me.mnuUserParameters.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuUserParametersCloseMenu, Me.mnuUserParametersSepView0, Me.mnuUserParametersModify, Me.mnuUserParametersModifyGravity, Me.mnuUserParametersAddBottom, Me.mnuUserParametersAddUnder, Me.mnuUserParametersRemove, Me.mnuUserParametersSep2, Me.mnuUserParametersSelectAll, Me.mnuUserParametersSelectByParameters, Me.mnuUserParametersUnselectAll, Me.mnuUserParametersUnselectByParameters})
        Me.mnuUserParameters.Name = "mnuParamUser"
        Me.mnuUserParameters.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
        resources.ApplyResources(Me.mnuUserParameters, "mnuUserParameters")
        Me.mnuUserParameters.Tag = "UserParameters"
        '
        'mnuUserParametersCloseMenu
        '
        Me.mnuUserParametersCloseMenu.Name = "mnuUserParametersCloseMenu"
        resources.ApplyResources(Me.mnuUserParametersCloseMenu, "mnuUserParametersCloseMenu")
        '
        'mnuUserParametersSepView0
        '
        Me.mnuUserParametersSepView0.Name = "mnuUserParametersSepView0"
        resources.ApplyResources(Me.mnuUserParametersSepView0, "mnuUserParametersSepView0")
        '
        'mnuUserParametersModify
        '
        Me.mnuUserParametersModify.Name = "mnuUserParametersModify"
        resources.ApplyResources(Me.mnuUserParametersModify, "mnuUserParametersModify")
        '
        'mnuUserParametersModifyGravity
        '
        Me.mnuUserParametersModifyGravity.Name = "mnuUserParametersModifyGravity"
        resources.ApplyResources(Me.mnuUserParametersModifyGravity, "mnuUserParametersModifyGravity")
        '
        'mnuUserParametersAddBottom
        '
        Me.mnuUserParametersAddBottom.Name = "mnuUserParametersAddBottom"
        resources.ApplyResources(Me.mnuUserParametersAddBottom, "mnuUserParametersAddBottom")
        '
        'mnuUserParametersAddUnder
        '
        Me.mnuUserParametersAddUnder.Name = "mnuUserParametersAddUnder"
        resources.ApplyResources(Me.mnuUserParametersAddUnder, "mnuUserParametersAddUnder")
        '
        'mnuUserParametersRemove
        '
        Me.mnuUserParametersRemove.Name = "mnuUserParametersRemove"
        resources.ApplyResources(Me.mnuUserParametersRemove, "mnuUserParametersRemove")
        '
        'mnuUserParametersSep2
        '
        Me.mnuUserParametersSep2.Name = "mnuUserParametersSep2"
        resources.ApplyResources(Me.mnuUserParametersSep2, "mnuUserParametersSep2")
        '
        'mnuUserParametersSelectAll
        '
        Me.mnuUserParametersSelectAll.Name = "mnuUserParametersSelectAll"
        resources.ApplyResources(Me.mnuUserParametersSelectAll, "mnuUserParametersSelectAll")
        '
        'mnuUserParametersSelectByParameters
        '
        Me.mnuUserParametersSelectByParameters.Name = "mnuUserParametersSelectByParameters"
        resources.ApplyResources(Me.mnuUserParametersSelectByParameters, "mnuUserParametersSelectByParameters")
        '
        'mnuUserParametersUnselectAll
        '
        resources.ApplyResources(Me.mnuUserParametersUnselectAll, "mnuUserParametersUnselectAll")
        Me.mnuUserParametersUnselectAll.Name = "mnuUserParametersUnselectAll"
        '
        'mnuUserParametersUnselectByParameters
        '
        resources.ApplyResources(Me.mnuUserParametersUnselectByParameters, "mnuUserParametersUnselectByParameters")
        Me.mnuUserParametersUnselectByParameters.Name = "mnuUserParametersUnselectByParameters"
        '
        'frmParameters
        '
        resources.ApplyResources(Me, "$this")
        Me.Controls.Add(Me.tcGenerals)
        Me.MaximizeBox = True
        Me.MinimizeBox = True
        Me.Name = "frmParameters"
        Me.SavePositionAndDimensions = ObvaNex.Library.frmIFORM.SavePositionAndDimension.SavePositionAndDimensions
        Me.ShowIcon = True
        Me.Controls.SetChildIndex(Me.tcGenerals, 0)
        Me.tcGenerals.ResumeLayout(False)
        Me.tpGeneralities.ResumeLayout(False)
        Me.tpVATS.ResumeLayout(False)
        Me.mnuVATS.ResumeLayout(False)
        Me.tbProperties.ResumeLayout(False)
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.gbCodification.ResumeLayout(False)
        Me.tcCodification.ResumeLayout(False)
        Me.tbCodeWorks.ResumeLayout(False)
        Me.tlpWorksCodification.ResumeLayout(False)
        Me.tlpWorksCodification.PerformLayout()
        Me.tbCodeArticles.ResumeLayout(False)
        Me.tlpArticlesCodification.ResumeLayout(False)
        Me.tlpArticlesCodification.PerformLayout()
        Me.tbCodeBuildingContract.ResumeLayout(False)
        Me.tlpBuildCodification.ResumeLayout(False)
        Me.tlpBuildCodification.PerformLayout()
        Me.tbCodeContractor.ResumeLayout(False)
        Me.tlpContractorsCodification.ResumeLayout(False)
        Me.tlpContractorsCodification.PerformLayout()
        Me.tbCodeTechnicalSpecification.ResumeLayout(False)
        Me.tlpTechCodification.ResumeLayout(False)
        Me.tlpTechCodification.PerformLayout()
        Me.tbCodeQuantities.ResumeLayout(False)
        Me.tlpQuantitiesCodification.ResumeLayout(False)
        Me.tlpQuantitiesCodification.PerformLayout()
        Me.tbCodeLocations.ResumeLayout(False)
        Me.tlpLocationsCodification.ResumeLayout(False)
        Me.tlpLocationsCodification.PerformLayout()
        Me.tbCodeUserParameters.ResumeLayout(False)
        Me.tlpUserCodification.ResumeLayout(False)
        Me.tlpUserCodification.PerformLayout()
        Me.gbArround.ResumeLayout(False)
        Me.tlpArround.ResumeLayout(False)
        Me.tlpArround.PerformLayout()
        Me.mnuUserParameters.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
