Partial Class frmInterface
    Inherits ObvaNex.Library.frmIFORM

    'REQUIRÉ PAR LE CONCEPTEUR DE FORMULAIRES WINDOWS
    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmInterface))
        Me.tscContainer = New System.Windows.Forms.ToolStripContainer()
        Me.cvVATS = New ObvaNex.Library.CollectorView()
        Me.mnuVATS = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuVATSClose = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuVATSSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuVATSModify = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuVATSAdd = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuVATSRemove = New System.Windows.Forms.ToolStripMenuItem()
        Me.cvDimensions = New ObvaNex.Library.CollectorView()
        Me.mnuDimension = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuDimensionClose = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDimensionSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuDimensionModify = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDimensionModifyGravity = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDimensionAddDim = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDimensionAddUnit = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDimensionRemove = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDimensionSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuDimensionSelectAll = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDimensionSelectByParameters = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDimensionUnselectall = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDimensionUnselectByParameters = New System.Windows.Forms.ToolStripMenuItem()
        Me.cvContractors = New ObvaNex.Library.CollectorView()
        Me.mnuContractor = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuContractorClose = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuContractorSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuContractorModify = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuContractorModifyGravity = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuContractorAddBottom = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuContractorAddUnder = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuContractorDuplicate = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuContractorShift = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuContractorRemove = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuContractorSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuContractorSelectAll = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuContractorSelectByParameters = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuContractorUnselectall = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuContractorUnselectByParameters = New System.Windows.Forms.ToolStripMenuItem()
        Me.cvArticles = New ObvaNex.Library.CollectorView()
        Me.mnuArticle = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuArticleClose = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuArticleSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuArticleModify = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuArticleModifyGravity = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuArticleAddBottom = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuArticleAddUnder = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuArticleDuplicate = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuArticleShift = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuArticleRemove = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuArticleSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuArticleSelectAll = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuArticleSelectByParameters = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuArticleUnselectall = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuArticleUnselectByParameters = New System.Windows.Forms.ToolStripMenuItem()
        Me.cvTechnicalSpecification = New ObvaNex.Library.CollectorView()
        Me.mnuTechnicalSpecification = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuTechnicalSpecificationClose = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTechnicalSpecificationseparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuTechnicalSpecificationModify = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTechnicalSpecificationModifyGravity = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTechnicalSpecificationAddBottom = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTechnicalSpecificationAddUnder = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTechnicalSpecificationDuplicate = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTechnicalSpecificationshift = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTechnicalSpecificationRemove = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTechnicalSpecificationseparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuTechnicalSpecificationselectAll = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTechnicalSpecificationselectByParameters = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTechnicalSpecificationUnselectall = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTechnicalSpecificationUnselectByParameters = New System.Windows.Forms.ToolStripMenuItem()
        Me.cvBuildingContract = New ObvaNex.Library.CollectorView()
        Me.mnuBuildingContract = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuBuildingContractClose = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuBuildingContractSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuBuildingContractModify = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuBuildingContractModifyGravity = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuBuildingContractAddBottom = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuBuildingContractAddUnder = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuBuildingContractDuplicate = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuBuildingContractShift = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuBuildingContractRemove = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuBuildingContractSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuBuildingContractSelectAll = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuBuildingContractSelectByParameters = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuBuildingContractUnselectall = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuBuildingContractUnselectByParameters = New System.Windows.Forms.ToolStripMenuItem()
        Me.cvWorks = New ObvaNex.Library.CollectorView()
        Me.mnuWork = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuWorkClose = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuWorkSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuWorkModify = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuWorkModifyGravity = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuWorkAddBottom = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuWorkAddUnder = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuWorkDuplicate = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuWorkShift = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuWorkRemove = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuWorkSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuWorkSelectAll = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuWorkSelectByParameters = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuWorkUnselectAll = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuWorkUnselectByParameters = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsMain = New System.Windows.Forms.ToolStrip()
        Me.btWorks = New System.Windows.Forms.ToolStripButton()
        Me.btArticles = New System.Windows.Forms.ToolStripButton()
        Me.btBuildingContract = New System.Windows.Forms.ToolStripButton()
        Me.btTechnicalSpecification = New System.Windows.Forms.ToolStripButton()
        Me.btContractors = New System.Windows.Forms.ToolStripButton()
        Me.btDimensions = New System.Windows.Forms.ToolStripButton()
        Me.btVATs = New System.Windows.Forms.ToolStripButton()
        Me.tsActions = New System.Windows.Forms.ToolStrip()
        Me.btModify = New System.Windows.Forms.ToolStripButton()
        Me.btAddSameLevel = New System.Windows.Forms.ToolStripButton()
        Me.btAddUnder = New System.Windows.Forms.ToolStripButton()
        Me.btDuplicate = New System.Windows.Forms.ToolStripButton()
        Me.btShift = New System.Windows.Forms.ToolStripButton()
        Me.btRemove = New System.Windows.Forms.ToolStripButton()
        Me.btSelectAll = New System.Windows.Forms.ToolStripButton()
        Me.btSelectByParameters = New System.Windows.Forms.ToolStripButton()
        Me.btUnselectAll = New System.Windows.Forms.ToolStripButton()
        Me.btUnselectByParameters = New System.Windows.Forms.ToolStripButton()
        Me.hMnuMain = New System.Windows.Forms.MenuStrip()
        Me.mnuFile = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuNewDB = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFileSeparator0 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuExport = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuExportLibrary = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuExportSelection = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuImport = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFileSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuPrintSetup = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPrintView = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPrint = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFileSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuClose = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEdition = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCut = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCopy = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPaste = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEditionSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuSelectAll = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSelectByParameters = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuUnSelectAll = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuUnSelectByParameters = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTools = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFind = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuToolsSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuSelectPlugin = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuOptions = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuView = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuViewRefresh = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuViewOpenAll = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuViewCloseAll = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuViewSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuLongCodeAndTitle = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuShortCodeAndTitle = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuLongCodeOnly = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuShortCodeOnly = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTitleOnly = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuViewSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuMessage = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEraseMessages = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuHelp = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuManual = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuHelpSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuUpdate = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuHelpSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuAbout = New System.Windows.Forms.ToolStripMenuItem()
        Me.tscContainer.ContentPanel.SuspendLayout()
        Me.tscContainer.LeftToolStripPanel.SuspendLayout()
        Me.tscContainer.TopToolStripPanel.SuspendLayout()
        Me.tscContainer.SuspendLayout()
        Me.mnuVATS.SuspendLayout()
        Me.mnuDimension.SuspendLayout()
        Me.mnuContractor.SuspendLayout()
        Me.mnuArticle.SuspendLayout()
        Me.mnuTechnicalSpecification.SuspendLayout()
        Me.mnuBuildingContract.SuspendLayout()
        Me.mnuWork.SuspendLayout()
        Me.tsMain.SuspendLayout()
        Me.tsActions.SuspendLayout()
        Me.hMnuMain.SuspendLayout()
        Me.SuspendLayout()
        '
        'tscContainer
        '
        '
        'tscContainer.ContentPanel
        '
        Me.tscContainer.ContentPanel.Controls.Add(Me.cvVATS)
        Me.tscContainer.ContentPanel.Controls.Add(Me.cvDimensions)
        Me.tscContainer.ContentPanel.Controls.Add(Me.cvContractors)
        Me.tscContainer.ContentPanel.Controls.Add(Me.cvArticles)
        Me.tscContainer.ContentPanel.Controls.Add(Me.cvTechnicalSpecification)
        Me.tscContainer.ContentPanel.Controls.Add(Me.cvBuildingContract)
        Me.tscContainer.ContentPanel.Controls.Add(Me.cvWorks)
        resources.ApplyResources(Me.tscContainer.ContentPanel, "tscContainer.ContentPanel")
        resources.ApplyResources(Me.tscContainer, "tscContainer")
        '
        'tscContainer.LeftToolStripPanel
        '
        Me.tscContainer.LeftToolStripPanel.Controls.Add(Me.tsMain)
        Me.tscContainer.LeftToolStripPanel.Controls.Add(Me.tsActions)
        Me.tscContainer.Name = "tscContainer"
        '
        'tscContainer.TopToolStripPanel
        '
        Me.tscContainer.TopToolStripPanel.Controls.Add(Me.hMnuMain)
        '
        'cvVATS
        '
        Me.cvVATS.ActiveSelection = True
        Me.cvVATS.AffectedColumn = ""
        Me.cvVATS.AllowDrag = True
        Me.cvVATS.CodeEndColumn = ""
        Me.cvVATS.ContextMenuStrip = Me.mnuVATS
        Me.cvVATS.DragName = ""
        resources.ApplyResources(Me.cvVATS, "cvVATS")
        Me.cvVATS.Name = "cvVATS"
        Me.cvVATS.ReservedColumn = ""
        Me.cvVATS.ShowCode = ObvaNex.Library.ControlToView.eCodeView.ShortCodeView
        Me.cvVATS.ShowHidden = True
        Me.cvVATS.ShowTitle = False
        Me.cvVATS.SubTitle = ""
        Me.cvVATS.TitleColumn = "Title"
        '
        'mnuVATS
        '
        Me.mnuVATS.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuVATSClose, Me.mnuVATSSeparator1, Me.mnuVATSModify, Me.mnuVATSAdd, Me.mnuVATSRemove})
        Me.mnuVATS.Name = "mnuVATS"
        Me.mnuVATS.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
        resources.ApplyResources(Me.mnuVATS, "mnuVATS")
        '
        'mnuVATSClose
        '
        Me.mnuVATSClose.Name = "mnuVATSClose"
        resources.ApplyResources(Me.mnuVATSClose, "mnuVATSClose")
        '
        'mnuVATSSeparator1
        '
        Me.mnuVATSSeparator1.Name = "mnuVATSSeparator1"
        resources.ApplyResources(Me.mnuVATSSeparator1, "mnuVATSSeparator1")
        '
        'mnuVATSModify
        '
        Me.mnuVATSModify.Name = "mnuVATSModify"
        resources.ApplyResources(Me.mnuVATSModify, "mnuVATSModify")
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
        'cvDimensions
        '
        Me.cvDimensions.ActiveSelection = True
        Me.cvDimensions.AffectedColumn = ""
        Me.cvDimensions.AllowDrag = False
        Me.cvDimensions.CodeEndColumn = ""
        Me.cvDimensions.ContextMenuStrip = Me.mnuDimension
        Me.cvDimensions.DragName = ""
        resources.ApplyResources(Me.cvDimensions, "cvDimensions")
        Me.cvDimensions.Name = "cvDimensions"
        Me.cvDimensions.ReservedColumn = ""
        Me.cvDimensions.ShowCode = ObvaNex.Library.ControlToView.eCodeView.FullCodeView
        Me.cvDimensions.ShowHidden = True
        Me.cvDimensions.ShowTitle = True
        Me.cvDimensions.SubTitle = ""
        Me.cvDimensions.TitleColumn = "Title"
        '
        'mnuDimension
        '
        Me.mnuDimension.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuDimensionClose, Me.mnuDimensionSeparator1, Me.mnuDimensionModify, Me.mnuDimensionModifyGravity, Me.mnuDimensionAddDim, Me.mnuDimensionAddUnit, Me.mnuDimensionRemove, Me.mnuDimensionSeparator2, Me.mnuDimensionSelectAll, Me.mnuDimensionSelectByParameters, Me.mnuDimensionUnselectall, Me.mnuDimensionUnselectByParameters})
        Me.mnuDimension.Name = "mnuDimension"
        Me.mnuDimension.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
        resources.ApplyResources(Me.mnuDimension, "mnuDimension")
        '
        'mnuDimensionClose
        '
        Me.mnuDimensionClose.Name = "mnuDimensionClose"
        resources.ApplyResources(Me.mnuDimensionClose, "mnuDimensionClose")
        '
        'mnuDimensionSeparator1
        '
        Me.mnuDimensionSeparator1.Name = "mnuDimensionSeparator1"
        resources.ApplyResources(Me.mnuDimensionSeparator1, "mnuDimensionSeparator1")
        '
        'mnuDimensionModify
        '
        Me.mnuDimensionModify.Name = "mnuDimensionModify"
        resources.ApplyResources(Me.mnuDimensionModify, "mnuDimensionModify")
        '
        'mnuDimensionModifyGravity
        '
        Me.mnuDimensionModifyGravity.Name = "mnuDimensionModifyGravity"
        resources.ApplyResources(Me.mnuDimensionModifyGravity, "mnuDimensionModifyGravity")
        '
        'mnuDimensionAddDim
        '
        Me.mnuDimensionAddDim.Name = "mnuDimensionAddDim"
        resources.ApplyResources(Me.mnuDimensionAddDim, "mnuDimensionAddDim")
        '
        'mnuDimensionAddUnit
        '
        Me.mnuDimensionAddUnit.Name = "mnuDimensionAddUnit"
        resources.ApplyResources(Me.mnuDimensionAddUnit, "mnuDimensionAddUnit")
        '
        'mnuDimensionRemove
        '
        Me.mnuDimensionRemove.Name = "mnuDimensionRemove"
        resources.ApplyResources(Me.mnuDimensionRemove, "mnuDimensionRemove")
        '
        'mnuDimensionSeparator2
        '
        Me.mnuDimensionSeparator2.Name = "mnuDimensionSeparator2"
        resources.ApplyResources(Me.mnuDimensionSeparator2, "mnuDimensionSeparator2")
        '
        'mnuDimensionSelectAll
        '
        Me.mnuDimensionSelectAll.Name = "mnuDimensionSelectAll"
        resources.ApplyResources(Me.mnuDimensionSelectAll, "mnuDimensionSelectAll")
        '
        'mnuDimensionSelectByParameters
        '
        Me.mnuDimensionSelectByParameters.Name = "mnuDimensionSelectByParameters"
        resources.ApplyResources(Me.mnuDimensionSelectByParameters, "mnuDimensionSelectByParameters")
        '
        'mnuDimensionUnselectall
        '
        Me.mnuDimensionUnselectall.Name = "mnuDimensionUnselectall"
        resources.ApplyResources(Me.mnuDimensionUnselectall, "mnuDimensionUnselectall")
        '
        'mnuDimensionUnselectByParameters
        '
        Me.mnuDimensionUnselectByParameters.Name = "mnuDimensionUnselectByParameters"
        resources.ApplyResources(Me.mnuDimensionUnselectByParameters, "mnuDimensionUnselectByParameters")
        '
        'cvContractors
        '
        Me.cvContractors.ActiveSelection = True
        Me.cvContractors.AffectedColumn = ""
        Me.cvContractors.AllowDrag = True
        Me.cvContractors.CodeEndColumn = ""
        Me.cvContractors.ContextMenuStrip = Me.mnuContractor
        Me.cvContractors.DragName = ""
        resources.ApplyResources(Me.cvContractors, "cvContractors")
        Me.cvContractors.Name = "cvContractors"
        Me.cvContractors.ReservedColumn = ""
        Me.cvContractors.ShowCode = ObvaNex.Library.ControlToView.eCodeView.ReducedCodeView
        Me.cvContractors.ShowHidden = True
        Me.cvContractors.ShowTitle = False
        Me.cvContractors.SubTitle = ""
        Me.cvContractors.TitleColumn = "Title"
        '
        'mnuContractor
        '
        Me.mnuContractor.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuContractorClose, Me.mnuContractorSeparator1, Me.mnuContractorModify, Me.mnuContractorModifyGravity, Me.mnuContractorAddBottom, Me.mnuContractorAddUnder, Me.mnuContractorDuplicate, Me.mnuContractorShift, Me.mnuContractorRemove, Me.mnuContractorSeparator2, Me.mnuContractorSelectAll, Me.mnuContractorSelectByParameters, Me.mnuContractorUnselectall, Me.mnuContractorUnselectByParameters})
        Me.mnuContractor.Name = "mnuContractor"
        Me.mnuContractor.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
        resources.ApplyResources(Me.mnuContractor, "mnuContractor")
        '
        'mnuContractorClose
        '
        Me.mnuContractorClose.Name = "mnuContractorClose"
        resources.ApplyResources(Me.mnuContractorClose, "mnuContractorClose")
        '
        'mnuContractorSeparator1
        '
        Me.mnuContractorSeparator1.Name = "mnuContractorSeparator1"
        resources.ApplyResources(Me.mnuContractorSeparator1, "mnuContractorSeparator1")
        '
        'mnuContractorModify
        '
        Me.mnuContractorModify.Name = "mnuContractorModify"
        resources.ApplyResources(Me.mnuContractorModify, "mnuContractorModify")
        '
        'mnuContractorModifyGravity
        '
        Me.mnuContractorModifyGravity.Name = "mnuContractorModifyGravity"
        resources.ApplyResources(Me.mnuContractorModifyGravity, "mnuContractorModifyGravity")
        '
        'mnuContractorAddBottom
        '
        Me.mnuContractorAddBottom.Name = "mnuContractorAddBottom"
        resources.ApplyResources(Me.mnuContractorAddBottom, "mnuContractorAddBottom")
        '
        'mnuContractorAddUnder
        '
        Me.mnuContractorAddUnder.Name = "mnuContractorAddUnder"
        resources.ApplyResources(Me.mnuContractorAddUnder, "mnuContractorAddUnder")
        '
        'mnuContractorDuplicate
        '
        Me.mnuContractorDuplicate.Name = "mnuContractorDuplicate"
        resources.ApplyResources(Me.mnuContractorDuplicate, "mnuContractorDuplicate")
        '
        'mnuContractorShift
        '
        Me.mnuContractorShift.Name = "mnuContractorShift"
        resources.ApplyResources(Me.mnuContractorShift, "mnuContractorShift")
        '
        'mnuContractorRemove
        '
        Me.mnuContractorRemove.Name = "mnuContractorRemove"
        resources.ApplyResources(Me.mnuContractorRemove, "mnuContractorRemove")
        '
        'mnuContractorSeparator2
        '
        Me.mnuContractorSeparator2.Name = "mnuContractorSeparator2"
        resources.ApplyResources(Me.mnuContractorSeparator2, "mnuContractorSeparator2")
        '
        'mnuContractorSelectAll
        '
        Me.mnuContractorSelectAll.Name = "mnuContractorSelectAll"
        resources.ApplyResources(Me.mnuContractorSelectAll, "mnuContractorSelectAll")
        '
        'mnuContractorSelectByParameters
        '
        Me.mnuContractorSelectByParameters.Name = "mnuContractorSelectByParameters"
        resources.ApplyResources(Me.mnuContractorSelectByParameters, "mnuContractorSelectByParameters")
        '
        'mnuContractorUnselectall
        '
        Me.mnuContractorUnselectall.Name = "mnuContractorUnselectall"
        resources.ApplyResources(Me.mnuContractorUnselectall, "mnuContractorUnselectall")
        '
        'mnuContractorUnselectByParameters
        '
        Me.mnuContractorUnselectByParameters.Name = "mnuContractorUnselectByParameters"
        resources.ApplyResources(Me.mnuContractorUnselectByParameters, "mnuContractorUnselectByParameters")
        '
        'cvArticles
        '
        Me.cvArticles.ActiveSelection = True
        Me.cvArticles.AffectedColumn = ""
        Me.cvArticles.AllowDrag = True
        Me.cvArticles.CodeEndColumn = ""
        Me.cvArticles.ContextMenuStrip = Me.mnuArticle
        Me.cvArticles.DragName = ""
        resources.ApplyResources(Me.cvArticles, "cvArticles")
        Me.cvArticles.Name = "cvArticles"
        Me.cvArticles.ReservedColumn = ""
        Me.cvArticles.ShowCode = ObvaNex.Library.ControlToView.eCodeView.ShortCodeView
        Me.cvArticles.ShowHidden = True
        Me.cvArticles.ShowTitle = True
        Me.cvArticles.SubTitle = ""
        Me.cvArticles.TitleColumn = "Title"
        '
        'mnuArticle
        '
        Me.mnuArticle.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuArticleClose, Me.mnuArticleSeparator1, Me.mnuArticleModify, Me.mnuArticleModifyGravity, Me.mnuArticleAddBottom, Me.mnuArticleAddUnder, Me.mnuArticleDuplicate, Me.mnuArticleShift, Me.mnuArticleRemove, Me.mnuArticleSeparator2, Me.mnuArticleSelectAll, Me.mnuArticleSelectByParameters, Me.mnuArticleUnselectall, Me.mnuArticleUnselectByParameters})
        Me.mnuArticle.Name = "mnuArticle"
        Me.mnuArticle.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
        resources.ApplyResources(Me.mnuArticle, "mnuArticle")
        '
        'mnuArticleClose
        '
        Me.mnuArticleClose.Name = "mnuArticleClose"
        resources.ApplyResources(Me.mnuArticleClose, "mnuArticleClose")
        '
        'mnuArticleSeparator1
        '
        Me.mnuArticleSeparator1.Name = "mnuArticleSeparator1"
        resources.ApplyResources(Me.mnuArticleSeparator1, "mnuArticleSeparator1")
        '
        'mnuArticleModify
        '
        Me.mnuArticleModify.Name = "mnuArticleModify"
        resources.ApplyResources(Me.mnuArticleModify, "mnuArticleModify")
        '
        'mnuArticleModifyGravity
        '
        Me.mnuArticleModifyGravity.Name = "mnuArticleModifyGravity"
        resources.ApplyResources(Me.mnuArticleModifyGravity, "mnuArticleModifyGravity")
        '
        'mnuArticleAddBottom
        '
        Me.mnuArticleAddBottom.Name = "mnuArticleAddBottom"
        resources.ApplyResources(Me.mnuArticleAddBottom, "mnuArticleAddBottom")
        '
        'mnuArticleAddUnder
        '
        Me.mnuArticleAddUnder.Name = "mnuArticleAddUnder"
        resources.ApplyResources(Me.mnuArticleAddUnder, "mnuArticleAddUnder")
        '
        'mnuArticleDuplicate
        '
        Me.mnuArticleDuplicate.Name = "mnuArticleDuplicate"
        resources.ApplyResources(Me.mnuArticleDuplicate, "mnuArticleDuplicate")
        '
        'mnuArticleShift
        '
        Me.mnuArticleShift.Name = "mnuArticleShift"
        resources.ApplyResources(Me.mnuArticleShift, "mnuArticleShift")
        '
        'mnuArticleRemove
        '
        Me.mnuArticleRemove.Name = "mnuArticleRemove"
        resources.ApplyResources(Me.mnuArticleRemove, "mnuArticleRemove")
        '
        'mnuArticleSeparator2
        '
        Me.mnuArticleSeparator2.Name = "mnuArticleSeparator2"
        resources.ApplyResources(Me.mnuArticleSeparator2, "mnuArticleSeparator2")
        '
        'mnuArticleSelectAll
        '
        Me.mnuArticleSelectAll.Name = "mnuArticleSelectAll"
        resources.ApplyResources(Me.mnuArticleSelectAll, "mnuArticleSelectAll")
        '
        'mnuArticleSelectByParameters
        '
        Me.mnuArticleSelectByParameters.Name = "mnuArticleSelectByParameters"
        resources.ApplyResources(Me.mnuArticleSelectByParameters, "mnuArticleSelectByParameters")
        '
        'mnuArticleUnselectall
        '
        Me.mnuArticleUnselectall.Name = "mnuArticleUnselectall"
        resources.ApplyResources(Me.mnuArticleUnselectall, "mnuArticleUnselectall")
        '
        'mnuArticleUnselectByParameters
        '
        Me.mnuArticleUnselectByParameters.Name = "mnuArticleUnselectByParameters"
        resources.ApplyResources(Me.mnuArticleUnselectByParameters, "mnuArticleUnselectByParameters")
        '
        'cvTechnicalSpecification
        '
        Me.cvTechnicalSpecification.ActiveSelection = True
        Me.cvTechnicalSpecification.AffectedColumn = ""
        Me.cvTechnicalSpecification.AllowDrag = True
        Me.cvTechnicalSpecification.CodeEndColumn = ""
        Me.cvTechnicalSpecification.ContextMenuStrip = Me.mnuTechnicalSpecification
        Me.cvTechnicalSpecification.DragName = ""
        resources.ApplyResources(Me.cvTechnicalSpecification, "cvTechnicalSpecification")
        Me.cvTechnicalSpecification.Name = "cvTechnicalSpecification"
        Me.cvTechnicalSpecification.ReservedColumn = ""
        Me.cvTechnicalSpecification.ShowCode = ObvaNex.Library.ControlToView.eCodeView.ShortCodeView
        Me.cvTechnicalSpecification.ShowHidden = True
        Me.cvTechnicalSpecification.ShowTitle = True
        Me.cvTechnicalSpecification.SubTitle = ""
        Me.cvTechnicalSpecification.TitleColumn = "Title"
        '
        'mnuTechnicalSpecification
        '
        Me.mnuTechnicalSpecification.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuTechnicalSpecificationClose, Me.mnuTechnicalSpecificationseparator1, Me.mnuTechnicalSpecificationModify, Me.mnuTechnicalSpecificationModifyGravity, Me.mnuTechnicalSpecificationAddBottom, Me.mnuTechnicalSpecificationAddUnder, Me.mnuTechnicalSpecificationDuplicate, Me.mnuTechnicalSpecificationshift, Me.mnuTechnicalSpecificationRemove, Me.mnuTechnicalSpecificationseparator2, Me.mnuTechnicalSpecificationselectAll, Me.mnuTechnicalSpecificationselectByParameters, Me.mnuTechnicalSpecificationUnselectall, Me.mnuTechnicalSpecificationUnselectByParameters})
        Me.mnuTechnicalSpecification.Name = "mnuTechnicalSpecification"
        Me.mnuTechnicalSpecification.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
        resources.ApplyResources(Me.mnuTechnicalSpecification, "mnuTechnicalSpecification")
        '
        'mnuTechnicalSpecificationClose
        '
        Me.mnuTechnicalSpecificationClose.Name = "mnuTechnicalSpecificationClose"
        resources.ApplyResources(Me.mnuTechnicalSpecificationClose, "mnuTechnicalSpecificationClose")
        '
        'mnuTechnicalSpecificationseparator1
        '
        Me.mnuTechnicalSpecificationseparator1.Name = "mnuTechnicalSpecificationseparator1"
        resources.ApplyResources(Me.mnuTechnicalSpecificationseparator1, "mnuTechnicalSpecificationseparator1")
        '
        'mnuTechnicalSpecificationModify
        '
        Me.mnuTechnicalSpecificationModify.Name = "mnuTechnicalSpecificationModify"
        resources.ApplyResources(Me.mnuTechnicalSpecificationModify, "mnuTechnicalSpecificationModify")
        '
        'mnuTechnicalSpecificationModifyGravity
        '
        Me.mnuTechnicalSpecificationModifyGravity.Name = "mnuTechnicalSpecificationModifyGravity"
        resources.ApplyResources(Me.mnuTechnicalSpecificationModifyGravity, "mnuTechnicalSpecificationModifyGravity")
        '
        'mnuTechnicalSpecificationAddBottom
        '
        Me.mnuTechnicalSpecificationAddBottom.Name = "mnuTechnicalSpecificationAddBottom"
        resources.ApplyResources(Me.mnuTechnicalSpecificationAddBottom, "mnuTechnicalSpecificationAddBottom")
        '
        'mnuTechnicalSpecificationAddUnder
        '
        Me.mnuTechnicalSpecificationAddUnder.Name = "mnuTechnicalSpecificationAddUnder"
        resources.ApplyResources(Me.mnuTechnicalSpecificationAddUnder, "mnuTechnicalSpecificationAddUnder")
        '
        'mnuTechnicalSpecificationDuplicate
        '
        Me.mnuTechnicalSpecificationDuplicate.Name = "mnuTechnicalSpecificationDuplicate"
        resources.ApplyResources(Me.mnuTechnicalSpecificationDuplicate, "mnuTechnicalSpecificationDuplicate")
        '
        'mnuTechnicalSpecificationshift
        '
        Me.mnuTechnicalSpecificationshift.Name = "mnuTechnicalSpecificationshift"
        resources.ApplyResources(Me.mnuTechnicalSpecificationshift, "mnuTechnicalSpecificationshift")
        '
        'mnuTechnicalSpecificationRemove
        '
        Me.mnuTechnicalSpecificationRemove.Name = "mnuTechnicalSpecificationRemove"
        resources.ApplyResources(Me.mnuTechnicalSpecificationRemove, "mnuTechnicalSpecificationRemove")
        '
        'mnuTechnicalSpecificationseparator2
        '
        Me.mnuTechnicalSpecificationseparator2.Name = "mnuTechnicalSpecificationseparator2"
        resources.ApplyResources(Me.mnuTechnicalSpecificationseparator2, "mnuTechnicalSpecificationseparator2")
        '
        'mnuTechnicalSpecificationselectAll
        '
        Me.mnuTechnicalSpecificationselectAll.Name = "mnuTechnicalSpecificationselectAll"
        resources.ApplyResources(Me.mnuTechnicalSpecificationselectAll, "mnuTechnicalSpecificationselectAll")
        '
        'mnuTechnicalSpecificationselectByParameters
        '
        Me.mnuTechnicalSpecificationselectByParameters.Name = "mnuTechnicalSpecificationselectByParameters"
        resources.ApplyResources(Me.mnuTechnicalSpecificationselectByParameters, "mnuTechnicalSpecificationselectByParameters")
        '
        'mnuTechnicalSpecificationUnselectall
        '
        Me.mnuTechnicalSpecificationUnselectall.Name = "mnuTechnicalSpecificationUnselectall"
        resources.ApplyResources(Me.mnuTechnicalSpecificationUnselectall, "mnuTechnicalSpecificationUnselectall")
        '
        'mnuTechnicalSpecificationUnselectByParameters
        '
        Me.mnuTechnicalSpecificationUnselectByParameters.Name = "mnuTechnicalSpecificationUnselectByParameters"
        resources.ApplyResources(Me.mnuTechnicalSpecificationUnselectByParameters, "mnuTechnicalSpecificationUnselectByParameters")
        '
        'cvBuildingContract
        '
        Me.cvBuildingContract.ActiveSelection = True
        Me.cvBuildingContract.AffectedColumn = ""
        Me.cvBuildingContract.AllowDrag = True
        Me.cvBuildingContract.CodeEndColumn = ""
        Me.cvBuildingContract.ContextMenuStrip = Me.mnuBuildingContract
        Me.cvBuildingContract.DragName = ""
        resources.ApplyResources(Me.cvBuildingContract, "cvBuildingContract")
        Me.cvBuildingContract.Name = "cvBuildingContract"
        Me.cvBuildingContract.ReservedColumn = ""
        Me.cvBuildingContract.ShowCode = ObvaNex.Library.ControlToView.eCodeView.ShortCodeView
        Me.cvBuildingContract.ShowHidden = True
        Me.cvBuildingContract.ShowTitle = True
        Me.cvBuildingContract.SubTitle = ""
        Me.cvBuildingContract.TitleColumn = "Title"
        '
        'mnuBuildingContract
        '
        Me.mnuBuildingContract.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuBuildingContractClose, Me.mnuBuildingContractSeparator1, Me.mnuBuildingContractModify, Me.mnuBuildingContractModifyGravity, Me.mnuBuildingContractAddBottom, Me.mnuBuildingContractAddUnder, Me.mnuBuildingContractDuplicate, Me.mnuBuildingContractShift, Me.mnuBuildingContractRemove, Me.mnuBuildingContractSeparator2, Me.mnuBuildingContractSelectAll, Me.mnuBuildingContractSelectByParameters, Me.mnuBuildingContractUnselectall, Me.mnuBuildingContractUnselectByParameters})
        Me.mnuBuildingContract.Name = "mnuBuildingContract"
        Me.mnuBuildingContract.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
        resources.ApplyResources(Me.mnuBuildingContract, "mnuBuildingContract")
        '
        'mnuBuildingContractClose
        '
        Me.mnuBuildingContractClose.Name = "mnuBuildingContractClose"
        resources.ApplyResources(Me.mnuBuildingContractClose, "mnuBuildingContractClose")
        '
        'mnuBuildingContractSeparator1
        '
        Me.mnuBuildingContractSeparator1.Name = "mnuBuildingContractSeparator1"
        resources.ApplyResources(Me.mnuBuildingContractSeparator1, "mnuBuildingContractSeparator1")
        '
        'mnuBuildingContractModify
        '
        Me.mnuBuildingContractModify.Name = "mnuBuildingContractModify"
        resources.ApplyResources(Me.mnuBuildingContractModify, "mnuBuildingContractModify")
        '
        'mnuBuildingContractModifyGravity
        '
        Me.mnuBuildingContractModifyGravity.Name = "mnuBuildingContractModifyGravity"
        resources.ApplyResources(Me.mnuBuildingContractModifyGravity, "mnuBuildingContractModifyGravity")
        '
        'mnuBuildingContractAddBottom
        '
        Me.mnuBuildingContractAddBottom.Name = "mnuBuildingContractAddBottom"
        resources.ApplyResources(Me.mnuBuildingContractAddBottom, "mnuBuildingContractAddBottom")
        '
        'mnuBuildingContractAddUnder
        '
        Me.mnuBuildingContractAddUnder.Name = "mnuBuildingContractAddUnder"
        resources.ApplyResources(Me.mnuBuildingContractAddUnder, "mnuBuildingContractAddUnder")
        '
        'mnuBuildingContractDuplicate
        '
        Me.mnuBuildingContractDuplicate.Name = "mnuBuildingContractDuplicate"
        resources.ApplyResources(Me.mnuBuildingContractDuplicate, "mnuBuildingContractDuplicate")
        '
        'mnuBuildingContractShift
        '
        Me.mnuBuildingContractShift.Name = "mnuBuildingContractShift"
        resources.ApplyResources(Me.mnuBuildingContractShift, "mnuBuildingContractShift")
        '
        'mnuBuildingContractRemove
        '
        Me.mnuBuildingContractRemove.Name = "mnuBuildingContractRemove"
        resources.ApplyResources(Me.mnuBuildingContractRemove, "mnuBuildingContractRemove")
        '
        'mnuBuildingContractSeparator2
        '
        Me.mnuBuildingContractSeparator2.Name = "mnuBuildingContractSeparator2"
        resources.ApplyResources(Me.mnuBuildingContractSeparator2, "mnuBuildingContractSeparator2")
        '
        'mnuBuildingContractSelectAll
        '
        Me.mnuBuildingContractSelectAll.Name = "mnuBuildingContractSelectAll"
        resources.ApplyResources(Me.mnuBuildingContractSelectAll, "mnuBuildingContractSelectAll")
        '
        'mnuBuildingContractSelectByParameters
        '
        Me.mnuBuildingContractSelectByParameters.Name = "mnuBuildingContractSelectByParameters"
        resources.ApplyResources(Me.mnuBuildingContractSelectByParameters, "mnuBuildingContractSelectByParameters")
        '
        'mnuBuildingContractUnselectall
        '
        Me.mnuBuildingContractUnselectall.Name = "mnuBuildingContractUnselectall"
        resources.ApplyResources(Me.mnuBuildingContractUnselectall, "mnuBuildingContractUnselectall")
        '
        'mnuBuildingContractUnselectByParameters
        '
        Me.mnuBuildingContractUnselectByParameters.Name = "mnuBuildingContractUnselectByParameters"
        resources.ApplyResources(Me.mnuBuildingContractUnselectByParameters, "mnuBuildingContractUnselectByParameters")
        '
        'cvWorks
        '
        Me.cvWorks.ActiveSelection = True
        Me.cvWorks.AffectedColumn = ""
        Me.cvWorks.AllowDrag = True
        Me.cvWorks.CodeEndColumn = ""
        Me.cvWorks.ContextMenuStrip = Me.mnuWork
        Me.cvWorks.DragName = ""
        resources.ApplyResources(Me.cvWorks, "cvWorks")
        Me.cvWorks.Name = "cvWorks"
        Me.cvWorks.ReservedColumn = ""
        Me.cvWorks.ShowCode = ObvaNex.Library.ControlToView.eCodeView.ShortCodeView
        Me.cvWorks.ShowHidden = True
        Me.cvWorks.ShowTitle = True
        Me.cvWorks.SubTitle = ""
        Me.cvWorks.TitleColumn = "Title"
        '
        'mnuWork
        '
        Me.mnuWork.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuWorkClose, Me.mnuWorkSeparator1, Me.mnuWorkModify, Me.mnuWorkModifyGravity, Me.mnuWorkAddBottom, Me.mnuWorkAddUnder, Me.mnuWorkDuplicate, Me.mnuWorkShift, Me.mnuWorkRemove, Me.mnuWorkSeparator2, Me.mnuWorkSelectAll, Me.mnuWorkSelectByParameters, Me.mnuWorkUnselectAll, Me.mnuWorkUnselectByParameters})
        Me.mnuWork.Name = "cmsWork"
        Me.mnuWork.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
        resources.ApplyResources(Me.mnuWork, "mnuWork")
        '
        'mnuWorkClose
        '
        Me.mnuWorkClose.Name = "mnuWorkClose"
        resources.ApplyResources(Me.mnuWorkClose, "mnuWorkClose")
        '
        'mnuWorkSeparator1
        '
        Me.mnuWorkSeparator1.Name = "mnuWorkSeparator1"
        resources.ApplyResources(Me.mnuWorkSeparator1, "mnuWorkSeparator1")
        '
        'mnuWorkModify
        '
        Me.mnuWorkModify.Name = "mnuWorkModify"
        resources.ApplyResources(Me.mnuWorkModify, "mnuWorkModify")
        '
        'mnuWorkModifyGravity
        '
        Me.mnuWorkModifyGravity.Name = "mnuWorkModifyGravity"
        resources.ApplyResources(Me.mnuWorkModifyGravity, "mnuWorkModifyGravity")
        '
        'mnuWorkAddBottom
        '
        Me.mnuWorkAddBottom.Name = "mnuWorkAddBottom"
        resources.ApplyResources(Me.mnuWorkAddBottom, "mnuWorkAddBottom")
        '
        'mnuWorkAddUnder
        '
        Me.mnuWorkAddUnder.Name = "mnuWorkAddUnder"
        resources.ApplyResources(Me.mnuWorkAddUnder, "mnuWorkAddUnder")
        '
        'mnuWorkDuplicate
        '
        Me.mnuWorkDuplicate.Name = "mnuWorkDuplicate"
        resources.ApplyResources(Me.mnuWorkDuplicate, "mnuWorkDuplicate")
        '
        'mnuWorkShift
        '
        Me.mnuWorkShift.Name = "mnuWorkShift"
        resources.ApplyResources(Me.mnuWorkShift, "mnuWorkShift")
        '
        'mnuWorkRemove
        '
        Me.mnuWorkRemove.Name = "mnuWorkRemove"
        resources.ApplyResources(Me.mnuWorkRemove, "mnuWorkRemove")
        '
        'mnuWorkSeparator2
        '
        Me.mnuWorkSeparator2.Name = "mnuWorkSeparator2"
        resources.ApplyResources(Me.mnuWorkSeparator2, "mnuWorkSeparator2")
        '
        'mnuWorkSelectAll
        '
        Me.mnuWorkSelectAll.Name = "mnuWorkSelectAll"
        resources.ApplyResources(Me.mnuWorkSelectAll, "mnuWorkSelectAll")
        '
        'mnuWorkSelectByParameters
        '
        Me.mnuWorkSelectByParameters.Name = "mnuWorkSelectByParameters"
        resources.ApplyResources(Me.mnuWorkSelectByParameters, "mnuWorkSelectByParameters")
        '
        'mnuWorkUnselectAll
        '
        Me.mnuWorkUnselectAll.Name = "mnuWorkUnselectAll"
        resources.ApplyResources(Me.mnuWorkUnselectAll, "mnuWorkUnselectAll")
        '
        'mnuWorkUnselectByParameters
        '
        Me.mnuWorkUnselectByParameters.Name = "mnuWorkUnselectByParameters"
        resources.ApplyResources(Me.mnuWorkUnselectByParameters, "mnuWorkUnselectByParameters")
        '
        'tsMain
        '
        resources.ApplyResources(Me.tsMain, "tsMain")
        Me.tsMain.GripMargin = New System.Windows.Forms.Padding(0)
        Me.tsMain.ImageScalingSize = New System.Drawing.Size(30, 28)
        Me.tsMain.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btWorks, Me.btArticles, Me.btBuildingContract, Me.btTechnicalSpecification, Me.btContractors, Me.btDimensions, Me.btVATs})
        Me.tsMain.Name = "tsMain"
        '
        'btWorks
        '
        Me.btWorks.Checked = True
        Me.btWorks.CheckOnClick = True
        Me.btWorks.CheckState = System.Windows.Forms.CheckState.Checked
        Me.btWorks.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btWorks, "btWorks")
        Me.btWorks.Image = My.Resources.Resources.Tool_Works
        Me.btWorks.Name = "btWorks"
        '
        'btArticles
        '
        Me.btArticles.CheckOnClick = True
        Me.btArticles.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btArticles, "btArticles")
        Me.btArticles.Image = My.Resources.Resources.Tool_Articles
        Me.btArticles.Name = "btArticles"
        '
        'btBuildingContract
        '
        Me.btBuildingContract.CheckOnClick = True
        Me.btBuildingContract.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btBuildingContract, "btBuildingContract")
        Me.btBuildingContract.Image = My.Resources.Resources.Tool_BuildingContract
        Me.btBuildingContract.Name = "btBuildingContract"
        '
        'btTechnicalSpecification
        '
        Me.btTechnicalSpecification.CheckOnClick = True
        Me.btTechnicalSpecification.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btTechnicalSpecification, "btTechnicalSpecification")
        Me.btTechnicalSpecification.Image = My.Resources.Resources.Tool_TechnicalSpecification
        Me.btTechnicalSpecification.Name = "btTechnicalSpecification"
        '
        'btContractors
        '
        Me.btContractors.CheckOnClick = True
        Me.btContractors.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btContractors, "btContractors")
        Me.btContractors.Image = My.Resources.Resources.Tool_Contractors
        Me.btContractors.Name = "btContractors"
        '
        'btDimensions
        '
        Me.btDimensions.CheckOnClick = True
        Me.btDimensions.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btDimensions, "btDimensions")
        Me.btDimensions.Image = My.Resources.Resources.Tool_Units
        Me.btDimensions.Name = "btDimensions"
        '
        'btVATs
        '
        Me.btVATs.CheckOnClick = True
        Me.btVATs.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btVATs, "btVATs")
        Me.btVATs.Image = My.Resources.Resources.Tool_VATs
        Me.btVATs.Name = "btVATs"
        '
        'tsActions
        '
        resources.ApplyResources(Me.tsActions, "tsActions")
        Me.tsActions.GripMargin = New System.Windows.Forms.Padding(0)
        Me.tsActions.ImageScalingSize = New System.Drawing.Size(30, 28)
        Me.tsActions.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btModify, Me.btAddSameLevel, Me.btAddUnder, Me.btDuplicate, Me.btShift, Me.btRemove, Me.btSelectAll, Me.btSelectByParameters, Me.btUnselectAll, Me.btUnselectByParameters})
        Me.tsActions.Name = "tsActions"
        '
        'btModify
        '
        Me.btModify.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btModify.Image = My.Resources.Resources.Tool_Modify
        resources.ApplyResources(Me.btModify, "btModify")
        Me.btModify.Name = "btModify"
        '
        'btAddSameLevel
        '
        Me.btAddSameLevel.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btAddSameLevel.Image = My.Resources.Resources.Tool_AddSameLevel
        resources.ApplyResources(Me.btAddSameLevel, "btAddSameLevel")
        Me.btAddSameLevel.Name = "btAddSameLevel"
        '
        'btAddUnder
        '
        Me.btAddUnder.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btAddUnder.Image = My.Resources.Resources.Tool_AddUnder
        resources.ApplyResources(Me.btAddUnder, "btAddUnder")
        Me.btAddUnder.Name = "btAddUnder"
        '
        'btDuplicate
        '
        Me.btDuplicate.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btDuplicate.Image = My.Resources.Resources.Tool_Duplicate
        resources.ApplyResources(Me.btDuplicate, "btDuplicate")
        Me.btDuplicate.Name = "btDuplicate"
        '
        'btShift
        '
        Me.btShift.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btShift.Image = My.Resources.Resources.Tool_Shift
        resources.ApplyResources(Me.btShift, "btShift")
        Me.btShift.Name = "btShift"
        '
        'btRemove
        '
        Me.btRemove.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btRemove.Image = My.Resources.Resources.Tool_Delete
        resources.ApplyResources(Me.btRemove, "btRemove")
        Me.btRemove.Name = "btRemove"
        '
        'btSelectAll
        '
        Me.btSelectAll.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btSelectAll.Image = My.Resources.Resources.Tool_SelectAll
        resources.ApplyResources(Me.btSelectAll, "btSelectAll")
        Me.btSelectAll.Name = "btSelectAll"
        '
        'btSelectByParameters
        '
        Me.btSelectByParameters.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btSelectByParameters.Image = My.Resources.Resources.Tool_SelectByParameters
        resources.ApplyResources(Me.btSelectByParameters, "btSelectByParameters")
        Me.btSelectByParameters.Name = "btSelectByParameters"
        '
        'btUnselectAll
        '
        Me.btUnselectAll.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btUnselectAll.Image = My.Resources.Resources.Tool_UnselectAll
        resources.ApplyResources(Me.btUnselectAll, "btUnselectAll")
        Me.btUnselectAll.Name = "btUnselectAll"
        '
        'btUnselectByParameters
        '
        Me.btUnselectByParameters.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btUnselectByParameters.Image = My.Resources.Resources.Tool_UnselectByParameters
        resources.ApplyResources(Me.btUnselectByParameters, "btUnselectByParameters")
        Me.btUnselectByParameters.Name = "btUnselectByParameters"
        '
        'hMnuMain
        '
        resources.ApplyResources(Me.hMnuMain, "hMnuMain")
        Me.hMnuMain.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFile, Me.mnuEdition, Me.mnuTools, Me.mnuView, Me.mnuHelp})
        Me.hMnuMain.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.HorizontalStackWithOverflow
        Me.hMnuMain.Name = "hMnuMain"
        Me.hMnuMain.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
        '
        'mnuFile
        '
        Me.mnuFile.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuFile.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuNewDB, Me.mnuFileSeparator0, Me.mnuExport, Me.mnuImport, Me.mnuFileSeparator1, Me.mnuPrintSetup, Me.mnuPrintView, Me.mnuPrint, Me.mnuFileSeparator2, Me.mnuClose})
        Me.mnuFile.Name = "mnuFile"
        resources.ApplyResources(Me.mnuFile, "mnuFile")
        '
        'mnuNewDB
        '
        resources.ApplyResources(Me.mnuNewDB, "mnuNewDB")
        Me.mnuNewDB.Name = "mnuNewDB"
        '
        'mnuFileSeparator0
        '
        Me.mnuFileSeparator0.Name = "mnuFileSeparator0"
        resources.ApplyResources(Me.mnuFileSeparator0, "mnuFileSeparator0")
        '
        'mnuExport
        '
        Me.mnuExport.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuExportLibrary, Me.mnuExportSelection})
        resources.ApplyResources(Me.mnuExport, "mnuExport")
        Me.mnuExport.Name = "mnuExport"
        '
        'mnuExportLibrary
        '
        Me.mnuExportLibrary.Name = "mnuExportLibrary"
        resources.ApplyResources(Me.mnuExportLibrary, "mnuExportLibrary")
        '
        'mnuExportSelection
        '
        Me.mnuExportSelection.Name = "mnuExportSelection"
        resources.ApplyResources(Me.mnuExportSelection, "mnuExportSelection")
        '
        'mnuImport
        '
        Me.mnuImport.Name = "mnuImport"
        resources.ApplyResources(Me.mnuImport, "mnuImport")
        '
        'mnuFileSeparator1
        '
        Me.mnuFileSeparator1.Name = "mnuFileSeparator1"
        resources.ApplyResources(Me.mnuFileSeparator1, "mnuFileSeparator1")
        '
        'mnuPrintSetup
        '
        resources.ApplyResources(Me.mnuPrintSetup, "mnuPrintSetup")
        Me.mnuPrintSetup.Name = "mnuPrintSetup"
        '
        'mnuPrintView
        '
        resources.ApplyResources(Me.mnuPrintView, "mnuPrintView")
        Me.mnuPrintView.Name = "mnuPrintView"
        '
        'mnuPrint
        '
        resources.ApplyResources(Me.mnuPrint, "mnuPrint")
        Me.mnuPrint.Name = "mnuPrint"
        '
        'mnuFileSeparator2
        '
        Me.mnuFileSeparator2.Name = "mnuFileSeparator2"
        resources.ApplyResources(Me.mnuFileSeparator2, "mnuFileSeparator2")
        '
        'mnuClose
        '
        Me.mnuClose.Name = "mnuClose"
        resources.ApplyResources(Me.mnuClose, "mnuClose")
        '
        'mnuEdition
        '
        Me.mnuEdition.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuEdition.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuCut, Me.mnuCopy, Me.mnuPaste, Me.mnuEditionSeparator1, Me.mnuSelectAll, Me.mnuSelectByParameters, Me.mnuUnSelectAll, Me.mnuUnSelectByParameters})
        Me.mnuEdition.Name = "mnuEdition"
        resources.ApplyResources(Me.mnuEdition, "mnuEdition")
        '
        'mnuCut
        '
        resources.ApplyResources(Me.mnuCut, "mnuCut")
        Me.mnuCut.Name = "mnuCut"
        '
        'mnuCopy
        '
        resources.ApplyResources(Me.mnuCopy, "mnuCopy")
        Me.mnuCopy.Name = "mnuCopy"
        '
        'mnuPaste
        '
        resources.ApplyResources(Me.mnuPaste, "mnuPaste")
        Me.mnuPaste.Name = "mnuPaste"
        '
        'mnuEditionSeparator1
        '
        Me.mnuEditionSeparator1.Name = "mnuEditionSeparator1"
        resources.ApplyResources(Me.mnuEditionSeparator1, "mnuEditionSeparator1")
        '
        'mnuSelectAll
        '
        resources.ApplyResources(Me.mnuSelectAll, "mnuSelectAll")
        Me.mnuSelectAll.Name = "mnuSelectAll"
        '
        'mnuSelectByParameters
        '
        resources.ApplyResources(Me.mnuSelectByParameters, "mnuSelectByParameters")
        Me.mnuSelectByParameters.Name = "mnuSelectByParameters"
        '
        'mnuUnSelectAll
        '
        resources.ApplyResources(Me.mnuUnSelectAll, "mnuUnSelectAll")
        Me.mnuUnSelectAll.Name = "mnuUnSelectAll"
        '
        'mnuUnSelectByParameters
        '
        resources.ApplyResources(Me.mnuUnSelectByParameters, "mnuUnSelectByParameters")
        Me.mnuUnSelectByParameters.Name = "mnuUnSelectByParameters"
        '
        'mnuTools
        '
        Me.mnuTools.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuTools.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFind, Me.mnuToolsSeparator1, Me.mnuSelectPlugin, Me.mnuOptions})
        Me.mnuTools.Name = "mnuTools"
        resources.ApplyResources(Me.mnuTools, "mnuTools")
        '
        'mnuFind
        '
        resources.ApplyResources(Me.mnuFind, "mnuFind")
        Me.mnuFind.Name = "mnuFind"
        '
        'mnuToolsSeparator1
        '
        Me.mnuToolsSeparator1.Name = "mnuToolsSeparator1"
        resources.ApplyResources(Me.mnuToolsSeparator1, "mnuToolsSeparator1")
        '
        'mnuSelectPlugin
        '
        Me.mnuSelectPlugin.Name = "mnuSelectPlugin"
        resources.ApplyResources(Me.mnuSelectPlugin, "mnuSelectPlugin")
        '
        'mnuOptions
        '
        Me.mnuOptions.Name = "mnuOptions"
        resources.ApplyResources(Me.mnuOptions, "mnuOptions")
        '
        'mnuView
        '
        Me.mnuView.BackColor = System.Drawing.SystemColors.Control
        Me.mnuView.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuView.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuViewRefresh, Me.mnuViewOpenAll, Me.mnuViewCloseAll, Me.mnuViewSeparator1, Me.mnuLongCodeAndTitle, Me.mnuShortCodeAndTitle, Me.mnuLongCodeOnly, Me.mnuShortCodeOnly, Me.mnuTitleOnly, Me.mnuViewSeparator2, Me.mnuMessage, Me.mnuEraseMessages})
        Me.mnuView.Name = "mnuView"
        resources.ApplyResources(Me.mnuView, "mnuView")
        '
        'mnuViewRefresh
        '
        Me.mnuViewRefresh.Name = "mnuViewRefresh"
        resources.ApplyResources(Me.mnuViewRefresh, "mnuViewRefresh")
        '
        'mnuViewOpenAll
        '
        Me.mnuViewOpenAll.Name = "mnuViewOpenAll"
        resources.ApplyResources(Me.mnuViewOpenAll, "mnuViewOpenAll")
        '
        'mnuViewCloseAll
        '
        Me.mnuViewCloseAll.Name = "mnuViewCloseAll"
        resources.ApplyResources(Me.mnuViewCloseAll, "mnuViewCloseAll")
        '
        'mnuViewSeparator1
        '
        Me.mnuViewSeparator1.Name = "mnuViewSeparator1"
        resources.ApplyResources(Me.mnuViewSeparator1, "mnuViewSeparator1")
        '
        'mnuLongCodeAndTitle
        '
        Me.mnuLongCodeAndTitle.Checked = True
        Me.mnuLongCodeAndTitle.CheckState = System.Windows.Forms.CheckState.Checked
        Me.mnuLongCodeAndTitle.Name = "mnuLongCodeAndTitle"
        resources.ApplyResources(Me.mnuLongCodeAndTitle, "mnuLongCodeAndTitle")
        '
        'mnuShortCodeAndTitle
        '
        Me.mnuShortCodeAndTitle.Name = "mnuShortCodeAndTitle"
        resources.ApplyResources(Me.mnuShortCodeAndTitle, "mnuShortCodeAndTitle")
        '
        'mnuLongCodeOnly
        '
        Me.mnuLongCodeOnly.Name = "mnuLongCodeOnly"
        resources.ApplyResources(Me.mnuLongCodeOnly, "mnuLongCodeOnly")
        '
        'mnuShortCodeOnly
        '
        Me.mnuShortCodeOnly.Name = "mnuShortCodeOnly"
        resources.ApplyResources(Me.mnuShortCodeOnly, "mnuShortCodeOnly")
        '
        'mnuTitleOnly
        '
        Me.mnuTitleOnly.Name = "mnuTitleOnly"
        resources.ApplyResources(Me.mnuTitleOnly, "mnuTitleOnly")
        '
        'mnuViewSeparator2
        '
        Me.mnuViewSeparator2.Name = "mnuViewSeparator2"
        resources.ApplyResources(Me.mnuViewSeparator2, "mnuViewSeparator2")
        '
        'mnuMessage
        '
        Me.mnuMessage.Name = "mnuMessage"
        resources.ApplyResources(Me.mnuMessage, "mnuMessage")
        '
        'mnuEraseMessages
        '
        Me.mnuEraseMessages.Name = "mnuEraseMessages"
        resources.ApplyResources(Me.mnuEraseMessages, "mnuEraseMessages")
        '
        'mnuHelp
        '
        Me.mnuHelp.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuHelp.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuManual, Me.mnuHelpSeparator1, Me.mnuUpdate, Me.mnuHelpSeparator2, Me.mnuAbout})
        Me.mnuHelp.Name = "mnuHelp"
        resources.ApplyResources(Me.mnuHelp, "mnuHelp")
        '
        'mnuManual
        '
        Me.mnuManual.Name = "mnuManual"
        resources.ApplyResources(Me.mnuManual, "mnuManual")
        '
        'mnuHelpSeparator1
        '
        Me.mnuHelpSeparator1.Name = "mnuHelpSeparator1"
        resources.ApplyResources(Me.mnuHelpSeparator1, "mnuHelpSeparator1")
        '
        'mnuUpdate
        '
        Me.mnuUpdate.Name = "mnuUpdate"
        resources.ApplyResources(Me.mnuUpdate, "mnuUpdate")
        '
        'mnuHelpSeparator2
        '
        Me.mnuHelpSeparator2.Name = "mnuHelpSeparator2"
        resources.ApplyResources(Me.mnuHelpSeparator2, "mnuHelpSeparator2")
        '
        'mnuAbout
        '
        Me.mnuAbout.Name = "mnuAbout"
        resources.ApplyResources(Me.mnuAbout, "mnuAbout")
        '
        'frmInterface
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.tscContainer)
        Me.MainMenuStrip = Me.hMnuMain
        Me.MaximizeBox = True
        Me.MinimizeBox = True
        Me.Name = "frmInterface"
        Me.ShowIcon = True
        Me.tscContainer.ContentPanel.ResumeLayout(False)
        Me.tscContainer.LeftToolStripPanel.ResumeLayout(False)
        Me.tscContainer.LeftToolStripPanel.PerformLayout()
        Me.tscContainer.TopToolStripPanel.ResumeLayout(False)
        Me.tscContainer.TopToolStripPanel.PerformLayout()
        Me.tscContainer.ResumeLayout(False)
        Me.tscContainer.PerformLayout()
        Me.mnuVATS.ResumeLayout(False)
        Me.mnuDimension.ResumeLayout(False)
        Me.mnuContractor.ResumeLayout(False)
        Me.mnuArticle.ResumeLayout(False)
        Me.mnuTechnicalSpecification.ResumeLayout(False)
        Me.mnuBuildingContract.ResumeLayout(False)
        Me.mnuWork.ResumeLayout(False)
        Me.tsMain.ResumeLayout(False)
        Me.tsMain.PerformLayout()
        Me.tsActions.ResumeLayout(False)
        Me.tsActions.PerformLayout()
        Me.hMnuMain.ResumeLayout(False)
        Me.hMnuMain.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

End Class
