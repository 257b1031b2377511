Partial Public Class SaleInterface
    Inherits System.Windows.Forms.UserControl

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SaleInterface))
        Me.tscContainer = New System.Windows.Forms.ToolStripContainer()
        Me.tsBottom = New System.Windows.Forms.ToolStrip()
        Me.btRefresh = New System.Windows.Forms.ToolStripButton()
        Me.btBottomSplit1 = New System.Windows.Forms.ToolStripSeparator()
        Me.btUndo = New System.Windows.Forms.ToolStripButton()
        Me.btRedo = New System.Windows.Forms.ToolStripButton()
        Me.btBottomSplit2 = New System.Windows.Forms.ToolStripSeparator()
        Me.btBottomFolder = New System.Windows.Forms.ToolStripButton()
        Me.btBottomCodeText = New System.Windows.Forms.ToolStripButton()
        Me.btFind = New System.Windows.Forms.ToolStripButton()
        Me.cvLocations = New ObvaNex.Library.CollectorView()
        Me.mnuLocations = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuLocationsCloseMenu = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuLocationsSepView0 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuLocationsSepView1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuLocationsModify = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuLocationsModifyGravity = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuLocationsAddBottom = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuLocationsAddUnder = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuLocationsDuplicate = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuLocationsShift = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuLocationsRemove = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuLocationsSep2 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuLocationsGenerate = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuLocationsGeneratePDF = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuLocationsGeneratePDFEmpty = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuLocationsGenerateSep1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuLocationsGenerateODS = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuLocationsGenerateDEV = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuLocationsSep3 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuLocationsSelectAll = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuLocationsSelectByParameters = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuLocationsUnselectAll = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuLocationsUnselectByParameters = New System.Windows.Forms.ToolStripMenuItem()
        Me.cvQuantitative = New ObvaNex.Library.CollectorView()
        Me.mnuQuantitative = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuQuantitativeCloseMenu = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuQuantitativeSepView0 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuQuantitativeSepView1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuQuantitativeModify = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuQuantitativeModifyGravity = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuQuantitativeAddBottom = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuQuantitativeAddUnder = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuQuantitativeDuplicate = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuQuantitativeShift = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuQuantitativeRemove = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuQuantitativeSep2 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuQuantitativeGenerate = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuQuantitativeGeneratePDF = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuQuantitativeGeneratePDFEmpty = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuQuantitativeGenerateSep1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuQuantitativeGenerateODS = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuQuantitativeGenerateDEV = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuQuantitativeSep3 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuQuantitativeSelectInto = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuQuantitativeSelectAll = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuQuantitativeSelectByParameters = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuQuantitativeUnselectAll = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuQuantitativeUnselectByParameters = New System.Windows.Forms.ToolStripMenuItem()
        Me.txtForFocus = New System.Windows.Forms.TextBox()
        Me.gdDetails = New ObvaNex.SaleEstimates.GeneralitiesDetail()
        Me.mnuUserParameters = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuUserParametersCloseMenu = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuUserParametersSepView0 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuUserParametersSepView1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuUserParametersModify = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuUserParametersModifyGravity = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuUserParametersAddBottom = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuUserParametersAddUnder = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuUserParametersRemove = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuUserParametersSep2 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuUserParametersGenerate = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuUserParametersGeneratePDF = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuUserParametersGeneratePDFEmpty = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuUserParametersGenerateSep1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuUserParametersGenerateODS = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuUserParametersGenerateDEV = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuUserParametersSep3 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuUserParametersSelectAll = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuUserParametersSelectByParameters = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuUserParametersUnselectAll = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuUserParametersUnselectByParameters = New System.Windows.Forms.ToolStripMenuItem()
        Me.cvVATS = New ObvaNex.Library.CollectorView()
        Me.mnuVATS = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuVATSCloseMenu = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuVATSSepView0 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuVATSSepView1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuVATSModify = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuVATSSep2 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuVATSAdd = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuVATSRemove = New System.Windows.Forms.ToolStripMenuItem()
        Me.cvDimensions = New ObvaNex.Library.CollectorView()
        Me.mnuDimension = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuDimensionCloseMenu = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDimensionSepView0 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuDimensionSepView1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuDimensionModify = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDimensionModifyGravity = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDimensionAddDim = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDimensionAddUnit = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDimensionRemove = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDimensionSep2 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuDimensionGenerate = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDimensionGeneratePDF = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDimensionGeneratePDFEmpty = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDimensionGenerateSep1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuDimensionGenerateODS = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDimensionGenerateDEV = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDimensionSep3 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuDimensionSelectAll = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDimensionSelectByParameters = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDimensionUnselectall = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDimensionUnselectByParameters = New System.Windows.Forms.ToolStripMenuItem()
        Me.cvContractors = New ObvaNex.Library.CollectorView()
        Me.mnuContractor = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuContractCloseMenu = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuContractSepView0 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuContractSepView1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuContractModify = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuContractModifyGravity = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuContractAddBottom = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuContractAddBottomNew = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuContractAddBottomLibrary = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuContractAddUnder = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuContractAddUnderNew = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuContractAddUnderLibrary = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuContractDuplicate = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuContractorShift = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuContractRemove = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuContractSep2 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuContractGenerate = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuContractGeneratePDF = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuContractGeneratePDFEmpty = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuContractGenerateSep1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuContractGenerateODS = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuContractGenerateDEV = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuContractSep3 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuContractSelectAll = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuContractSelectByParameters = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuContractUnselectall = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuContractUnselectByParameters = New System.Windows.Forms.ToolStripMenuItem()
        Me.cvArticles = New ObvaNex.Library.CollectorView()
        Me.mnuArticle = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuArticleCloseMenu = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuArticleSepView0 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuArticleSepView1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuArticleModify = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuArticleModifyGravity = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuArticleAddBottom = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuArticleAddBottomNew = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuArticleAddBottomArticle = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuArticleAddUnder = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuArticleAddUnderNew = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuArticleAddUnderArticle = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuArticleDuplicate = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuArticleShift = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuArticleRemove = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuArticleSep2 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuArticleGenerate = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuArticleGeneratePDF = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuArticleGeneratePDFEmpty = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuArticleGenerateSep1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuArticleGenerateODS = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuArticleGenerateDEV = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuArticleSep3 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuArticleSelectAll = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuArticleSelectByParameters = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuArticleUnselectall = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuArticleUnselectByParameters = New System.Windows.Forms.ToolStripMenuItem()
        Me.cvTechnicalSpecification = New ObvaNex.Library.CollectorView()
        Me.mnuTechnicalSpecification = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuTechnicalSpecificationCloseMenu = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTechnicalSpecificationSepView0 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuTechnicalSpecificationSepView1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuTechnicalSpecificationModify = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTechnicalSpecificationModifyGravity = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTechnicalSpecificationAddBottom = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTechnicalSpecificationAddBottomNew = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTechnicalSpecificationAddBottomLibrary = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTechnicalSpecificationAddUnder = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTechnicalSpecificationAddUnderNew = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTechnicalSpecificationAddUnderLibrary = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTechnicalSpecificationDuplicate = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTechnicalSpecificationShift = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTechnicalSpecificationRemove = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTechnicalSpecificationSep2 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuTechnicalSpecificationGenerate = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTechnicalSpecificationGeneratePDF = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTechnicalSpecificationGeneratePDFEmpty = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTechnicalSpecificationGenerateSep1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuTechnicalSpecificationGenerateODS = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTechnicalSpecificationGenerateDEV = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTechnicalSpecificationSep3 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuTechnicalSpecificationSelectAll = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTechnicalSpecificationSelectByParameters = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTechnicalSpecificationUnselectall = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTechnicalSpecificationUnselectByParameters = New System.Windows.Forms.ToolStripMenuItem()
        Me.cvBuildingContract = New ObvaNex.Library.CollectorView()
        Me.mnuBuildingContract = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuBuildingContractCloseMenu = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuBuildingContractSepView0 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuBuildingContractSepView1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuBuildingContractModify = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuBuildingContractModifyGravity = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuBuildingContractAddBottom = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuBuildingContractAddBottomNew = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuBuildingContractAddBottomLibrary = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuBuildingContractAddUnder = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuBuildingContractAddUnderNew = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuBuildingContractAddUnderLibrary = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuBuildingContractDuplicate = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuBuildingContractShift = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuBuildingContractRemove = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuBuildingContractSep2 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuBuildingContractGenerate = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuBuildingContractGeneratePDF = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuBuildingContractGeneratePDFEmpty = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuBuildingContractGenerateSep1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuBuildingContractGenerateODS = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuBuildingContractGenerateDEV = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuBuildingContractSep3 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuBuildingContractSelectAll = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuBuildingContractSelectByParameters = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuBuildingContractUnselectall = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuBuildingContractUnselectByParameters = New System.Windows.Forms.ToolStripMenuItem()
        Me.cvEstimatedSpecs = New ObvaNex.Library.CollectorView()
        Me.mnuEstimatedSpecs = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuEstimatedSpecsCloseMenu = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEstimatedSpecsSepView0 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuEstimatedSpecsSepView1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuEstimatedSpecsModify = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEstimatedSpecsModifyGravity = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEstimatedSpecsAddBottom = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEstimatedSpecsAddBottomNew = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEstimatedSpecsAddBottomWork = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEstimatedSpecsAddBottomArticle = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEstimatedSpecsAddUnder = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEstimatedSpecsAddUnderNew = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEstimatedSpecsAddUnderWork = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEstimatedSpecsAddUnderArticle = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEstimatedSpecsDuplicate = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEstimatedSpecsShift = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEstimatedSpecsRemove = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRecodify = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEstimatedSpecsSep3 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuEstimatedSpecsGenerate = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEstimatedSpecsGeneratePDF = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEstimatedSpecsGeneratePDFEmpty = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEstimatedSpecsGenerateSep1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuEstimatedSpecsGenerateODS = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEstimatedSpecsGenerateDEV = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEstimatedSpecsSep4 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuEstimatedSpecsSelectInto = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEstimatedSpecsSelectAll = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEstimatedSpecsSelectByParameters = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEstimatedSpecsUnselectAll = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEstimatedSpecsUnselectByParameters = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEstimatedSpecsSep5 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuBatchAllocation = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsMain = New System.Windows.Forms.ToolStrip()
        Me.btGenerality = New System.Windows.Forms.ToolStripButton()
        Me.btQuantitative = New System.Windows.Forms.ToolStripButton()
        Me.btLocations = New System.Windows.Forms.ToolStripButton()
        Me.btEstimatedSpecs = New System.Windows.Forms.ToolStripButton()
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
        Me.tscContainer.BottomToolStripPanel.SuspendLayout()
        Me.tscContainer.ContentPanel.SuspendLayout()
        Me.tscContainer.LeftToolStripPanel.SuspendLayout()
        Me.tscContainer.SuspendLayout()
        Me.tsBottom.SuspendLayout()
        Me.mnuLocations.SuspendLayout()
        Me.mnuQuantitative.SuspendLayout()
        Me.mnuUserParameters.SuspendLayout()
        Me.mnuVATS.SuspendLayout()
        Me.mnuDimension.SuspendLayout()
        Me.mnuContractor.SuspendLayout()
        Me.mnuArticle.SuspendLayout()
        Me.mnuTechnicalSpecification.SuspendLayout()
        Me.mnuBuildingContract.SuspendLayout()
        Me.mnuEstimatedSpecs.SuspendLayout()
        Me.tsMain.SuspendLayout()
        Me.tsActions.SuspendLayout()
        Me.SuspendLayout()
        '
        'tscContainer
        '
        Me.tscContainer.BottomToolStripPanel.Controls.Add(Me.tsBottom)
        '
        'tscContainer.ContentPanel
        '
        Me.tscContainer.ContentPanel.Controls.Add(Me.cvLocations)
        Me.tscContainer.ContentPanel.Controls.Add(Me.cvQuantitative)
        Me.tscContainer.ContentPanel.Controls.Add(Me.txtForFocus)
        Me.tscContainer.ContentPanel.Controls.Add(Me.gdDetails)
        Me.tscContainer.ContentPanel.Controls.Add(Me.cvVATS)
        Me.tscContainer.ContentPanel.Controls.Add(Me.cvDimensions)
        Me.tscContainer.ContentPanel.Controls.Add(Me.cvContractors)
        Me.tscContainer.ContentPanel.Controls.Add(Me.cvArticles)
        Me.tscContainer.ContentPanel.Controls.Add(Me.cvTechnicalSpecification)
        Me.tscContainer.ContentPanel.Controls.Add(Me.cvBuildingContract)
        Me.tscContainer.ContentPanel.Controls.Add(Me.cvEstimatedSpecs)
        resources.ApplyResources(Me.tscContainer.ContentPanel, "tscContainer.ContentPanel")
        resources.ApplyResources(Me.tscContainer, "tscContainer")
        '
        'tscContainer.LeftToolStripPanel
        '
        Me.tscContainer.LeftToolStripPanel.Controls.Add(Me.tsMain)
        Me.tscContainer.LeftToolStripPanel.Controls.Add(Me.tsActions)
        Me.tscContainer.Name = "tscContainer"
        '
        'tsBottom
        '
        resources.ApplyResources(Me.tsBottom, "tsBottom")
        Me.tsBottom.GripMargin = New System.Windows.Forms.Padding(0)
        Me.tsBottom.ImageScalingSize = New System.Drawing.Size(20, 18)
        Me.tsBottom.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btRefresh, Me.btBottomSplit1, Me.btUndo, Me.btRedo, Me.btBottomSplit2, Me.btBottomFolder, Me.btBottomCodeText, Me.btFind})
        Me.tsBottom.Name = "tsBottom"
        '
        'btRefresh
        '
        Me.btRefresh.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btRefresh.Image = My.Resources.Resources.Tool_Refresh
        resources.ApplyResources(Me.btRefresh, "btRefresh")
        Me.btRefresh.Name = "btRefresh"
        '
        'btBottomSplit1
        '
        Me.btBottomSplit1.Name = "btBottomSplit1"
        resources.ApplyResources(Me.btBottomSplit1, "btBottomSplit1")
        '
        'btUndo
        '
        Me.btUndo.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btUndo, "btUndo")
        Me.btUndo.Image = My.Resources.Resources.Tool_Undo
        Me.btUndo.Name = "btUndo"
        '
        'btRedo
        '
        Me.btRedo.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btRedo, "btRedo")
        Me.btRedo.Image = My.Resources.Resources.Tool_Redo
        Me.btRedo.Name = "btRedo"
        '
        'btBottomSplit2
        '
        Me.btBottomSplit2.Name = "btBottomSplit2"
        resources.ApplyResources(Me.btBottomSplit2, "btBottomSplit2")
        '
        'btBottomFolder
        '
        Me.btBottomFolder.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btBottomFolder, "btBottomFolder")
        Me.btBottomFolder.Image = My.Resources.Resources.Tool_Folder
        Me.btBottomFolder.Name = "btBottomFolder"
        '
        'btBottomCodeText
        '
        Me.btBottomCodeText.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btBottomCodeText, "btBottomCodeText")
        Me.btBottomCodeText.Image = My.Resources.Resources.Tool_CodeLongText
        Me.btBottomCodeText.Name = "btBottomCodeText"
        '
        'btFind
        '
        Me.btFind.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btFind, "btFind")
        Me.btFind.Image = My.Resources.Resources.Tool_Find
        Me.btFind.Name = "btFind"
        '
        'cvLocations
        '
        Me.cvLocations.ActiveSelection = True
        Me.cvLocations.AffectedColumn = ""
        Me.cvLocations.AllowDrag = False
        Me.cvLocations.CodeEndColumn = ""
        Me.cvLocations.ContextMenuStrip = Me.mnuLocations
        Me.cvLocations.DragName = ""
        resources.ApplyResources(Me.cvLocations, "cvLocations")
        Me.cvLocations.Name = "cvLocations"
        Me.cvLocations.ReservedColumn = ""
        Me.cvLocations.ShowCode = ObvaNex.Library.ControlToView.eCodeView.normal
        Me.cvLocations.ShowHidden = True
        Me.cvLocations.ShowTitle = False
        Me.cvLocations.SubTitle = ""
        Me.cvLocations.TitleColumn = "Title"
        '
        'mnuLocations
        '
        Me.mnuLocations.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuLocationsCloseMenu, Me.mnuLocationsSepView0, Me.mnuLocationsSepView1, Me.mnuLocationsModify, Me.mnuLocationsModifyGravity, Me.mnuLocationsAddBottom, Me.mnuLocationsAddUnder, Me.mnuLocationsDuplicate, Me.mnuLocationsShift, Me.mnuLocationsRemove, Me.mnuLocationsSep2, Me.mnuLocationsGenerate, Me.mnuLocationsSep3, Me.mnuLocationsSelectAll, Me.mnuLocationsSelectByParameters, Me.mnuLocationsUnselectAll, Me.mnuLocationsUnselectByParameters})
        Me.mnuLocations.Name = "mnuBuildingContract"
        Me.mnuLocations.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
        resources.ApplyResources(Me.mnuLocations, "mnuLocations")
        Me.mnuLocations.Tag = "Location"
        '
        'mnuLocationsCloseMenu
        '
        Me.mnuLocationsCloseMenu.Name = "mnuLocationsCloseMenu"
        resources.ApplyResources(Me.mnuLocationsCloseMenu, "mnuLocationsCloseMenu")
        '
        'mnuLocationsSepView0
        '
        Me.mnuLocationsSepView0.Name = "mnuLocationsSepView0"
        resources.ApplyResources(Me.mnuLocationsSepView0, "mnuLocationsSepView0")
        '
        'mnuLocationsSepView1
        '
        Me.mnuLocationsSepView1.Name = "mnuLocationsSepView1"
        resources.ApplyResources(Me.mnuLocationsSepView1, "mnuLocationsSepView1")
        '
        'mnuLocationsModify
        '
        Me.mnuLocationsModify.Name = "mnuLocationsModify"
        resources.ApplyResources(Me.mnuLocationsModify, "mnuLocationsModify")
        '
        'mnuLocationsModifyGravity
        '
        Me.mnuLocationsModifyGravity.Name = "mnuLocationsModifyGravity"
        resources.ApplyResources(Me.mnuLocationsModifyGravity, "mnuLocationsModifyGravity")
        '
        'mnuLocationsAddBottom
        '
        Me.mnuLocationsAddBottom.Name = "mnuLocationsAddBottom"
        resources.ApplyResources(Me.mnuLocationsAddBottom, "mnuLocationsAddBottom")
        '
        'mnuLocationsAddUnder
        '
        Me.mnuLocationsAddUnder.Name = "mnuLocationsAddUnder"
        resources.ApplyResources(Me.mnuLocationsAddUnder, "mnuLocationsAddUnder")
        '
        'mnuLocationsDuplicate
        '
        Me.mnuLocationsDuplicate.Name = "mnuLocationsDuplicate"
        resources.ApplyResources(Me.mnuLocationsDuplicate, "mnuLocationsDuplicate")
        '
        'mnuLocationsShift
        '
        Me.mnuLocationsShift.Name = "mnuLocationsShift"
        resources.ApplyResources(Me.mnuLocationsShift, "mnuLocationsShift")
        '
        'mnuLocationsRemove
        '
        Me.mnuLocationsRemove.Name = "mnuLocationsRemove"
        resources.ApplyResources(Me.mnuLocationsRemove, "mnuLocationsRemove")
        '
        'mnuLocationsSep2
        '
        Me.mnuLocationsSep2.Name = "mnuLocationsSep2"
        resources.ApplyResources(Me.mnuLocationsSep2, "mnuLocationsSep2")
        '
        'mnuLocationsGenerate
        '
        Me.mnuLocationsGenerate.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuLocationsGeneratePDF, Me.mnuLocationsGenerateSep1, Me.mnuLocationsGenerateODS, Me.mnuLocationsGenerateDEV})
        Me.mnuLocationsGenerate.Name = "mnuLocationsGenerate"
        resources.ApplyResources(Me.mnuLocationsGenerate, "mnuLocationsGenerate")
        '
        'mnuLocationsGeneratePDF
        '
        Me.mnuLocationsGeneratePDF.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuLocationsGeneratePDFEmpty})
        Me.mnuLocationsGeneratePDF.Name = "mnuLocationsGeneratePDF"
        resources.ApplyResources(Me.mnuLocationsGeneratePDF, "mnuLocationsGeneratePDF")
        '
        'mnuLocationsGeneratePDFEmpty
        '
        resources.ApplyResources(Me.mnuLocationsGeneratePDFEmpty, "mnuLocationsGeneratePDFEmpty")
        Me.mnuLocationsGeneratePDFEmpty.Name = "mnuLocationsGeneratePDFEmpty"
        '
        'mnuLocationsGenerateSep1
        '
        Me.mnuLocationsGenerateSep1.Name = "mnuLocationsGenerateSep1"
        resources.ApplyResources(Me.mnuLocationsGenerateSep1, "mnuLocationsGenerateSep1")
        '
        'mnuLocationsGenerateODS
        '
        Me.mnuLocationsGenerateODS.Name = "mnuLocationsGenerateODS"
        resources.ApplyResources(Me.mnuLocationsGenerateODS, "mnuLocationsGenerateODS")
        '
        'mnuLocationsGenerateDEV
        '
        Me.mnuLocationsGenerateDEV.Name = "mnuLocationsGenerateDEV"
        resources.ApplyResources(Me.mnuLocationsGenerateDEV, "mnuLocationsGenerateDEV")
        '
        'mnuLocationsSep3
        '
        Me.mnuLocationsSep3.Name = "mnuLocationsSep3"
        resources.ApplyResources(Me.mnuLocationsSep3, "mnuLocationsSep3")
        '
        'mnuLocationsSelectAll
        '
        Me.mnuLocationsSelectAll.Name = "mnuLocationsSelectAll"
        resources.ApplyResources(Me.mnuLocationsSelectAll, "mnuLocationsSelectAll")
        '
        'mnuLocationsSelectByParameters
        '
        Me.mnuLocationsSelectByParameters.Name = "mnuLocationsSelectByParameters"
        resources.ApplyResources(Me.mnuLocationsSelectByParameters, "mnuLocationsSelectByParameters")
        '
        'mnuLocationsUnselectAll
        '
        resources.ApplyResources(Me.mnuLocationsUnselectAll, "mnuLocationsUnselectAll")
        Me.mnuLocationsUnselectAll.Name = "mnuLocationsUnselectAll"
        '
        'mnuLocationsUnselectByParameters
        '
        resources.ApplyResources(Me.mnuLocationsUnselectByParameters, "mnuLocationsUnselectByParameters")
        Me.mnuLocationsUnselectByParameters.Name = "mnuLocationsUnselectByParameters"
        '
        'cvQuantitative
        '
        Me.cvQuantitative.ActiveSelection = True
        Me.cvQuantitative.AffectedColumn = ""
        Me.cvQuantitative.AllowDrag = False
        Me.cvQuantitative.CodeEndColumn = ""
        Me.cvQuantitative.ContextMenuStrip = Me.mnuQuantitative
        Me.cvQuantitative.DragName = ""
        resources.ApplyResources(Me.cvQuantitative, "cvQuantitative")
        Me.cvQuantitative.Name = "cvQuantitative"
        Me.cvQuantitative.ReservedColumn = ""
        Me.cvQuantitative.ShowCode = ObvaNex.Library.ControlToView.eCodeView.normal
        Me.cvQuantitative.ShowHidden = True
        Me.cvQuantitative.ShowTitle = False
        Me.cvQuantitative.SubTitle = ""
        Me.cvQuantitative.TitleColumn = "Title"
        '
        'mnuQuantitative
        '
        Me.mnuQuantitative.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuQuantitativeCloseMenu, Me.mnuQuantitativeSepView0, Me.mnuQuantitativeSepView1, Me.mnuQuantitativeModify, Me.mnuQuantitativeModifyGravity, Me.mnuQuantitativeAddBottom, Me.mnuQuantitativeAddUnder, Me.mnuQuantitativeDuplicate, Me.mnuQuantitativeShift, Me.mnuQuantitativeRemove, Me.mnuQuantitativeSep2, Me.mnuQuantitativeGenerate, Me.mnuQuantitativeSep3, Me.mnuQuantitativeSelectInto, Me.mnuQuantitativeSelectAll, Me.mnuQuantitativeSelectByParameters, Me.mnuQuantitativeUnselectAll, Me.mnuQuantitativeUnselectByParameters})
        Me.mnuQuantitative.Name = "mnuBuildingContract"
        Me.mnuQuantitative.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
        resources.ApplyResources(Me.mnuQuantitative, "mnuQuantitative")
        Me.mnuQuantitative.Tag = "Quantitative"
        '
        'mnuQuantitativeCloseMenu
        '
        Me.mnuQuantitativeCloseMenu.Name = "mnuQuantitativeCloseMenu"
        resources.ApplyResources(Me.mnuQuantitativeCloseMenu, "mnuQuantitativeCloseMenu")
        '
        'mnuQuantitativeSepView0
        '
        Me.mnuQuantitativeSepView0.Name = "mnuQuantitativeSepView0"
        resources.ApplyResources(Me.mnuQuantitativeSepView0, "mnuQuantitativeSepView0")
        '
        'mnuQuantitativeSepView1
        '
        Me.mnuQuantitativeSepView1.Name = "mnuQuantitativeSepView1"
        resources.ApplyResources(Me.mnuQuantitativeSepView1, "mnuQuantitativeSepView1")
        '
        'mnuQuantitativeModify
        '
        Me.mnuQuantitativeModify.Name = "mnuQuantitativeModify"
        resources.ApplyResources(Me.mnuQuantitativeModify, "mnuQuantitativeModify")
        '
        'mnuQuantitativeModifyGravity
        '
        Me.mnuQuantitativeModifyGravity.Name = "mnuQuantitativeModifyGravity"
        resources.ApplyResources(Me.mnuQuantitativeModifyGravity, "mnuQuantitativeModifyGravity")
        '
        'mnuQuantitativeAddBottom
        '
        Me.mnuQuantitativeAddBottom.Name = "mnuQuantitativeAddBottom"
        resources.ApplyResources(Me.mnuQuantitativeAddBottom, "mnuQuantitativeAddBottom")
        '
        'mnuQuantitativeAddUnder
        '
        Me.mnuQuantitativeAddUnder.Name = "mnuQuantitativeAddUnder"
        resources.ApplyResources(Me.mnuQuantitativeAddUnder, "mnuQuantitativeAddUnder")
        '
        'mnuQuantitativeDuplicate
        '
        Me.mnuQuantitativeDuplicate.Name = "mnuQuantitativeDuplicate"
        resources.ApplyResources(Me.mnuQuantitativeDuplicate, "mnuQuantitativeDuplicate")
        '
        'mnuQuantitativeShift
        '
        Me.mnuQuantitativeShift.Name = "mnuQuantitativeShift"
        resources.ApplyResources(Me.mnuQuantitativeShift, "mnuQuantitativeShift")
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
        'mnuQuantitativeGenerate
        '
        Me.mnuQuantitativeGenerate.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuQuantitativeGeneratePDF, Me.mnuQuantitativeGenerateSep1, Me.mnuQuantitativeGenerateODS, Me.mnuQuantitativeGenerateDEV})
        Me.mnuQuantitativeGenerate.Name = "mnuQuantitativeGenerate"
        resources.ApplyResources(Me.mnuQuantitativeGenerate, "mnuQuantitativeGenerate")
        '
        'mnuQuantitativeGeneratePDF
        '
        Me.mnuQuantitativeGeneratePDF.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuQuantitativeGeneratePDFEmpty})
        Me.mnuQuantitativeGeneratePDF.Name = "mnuQuantitativeGeneratePDF"
        resources.ApplyResources(Me.mnuQuantitativeGeneratePDF, "mnuQuantitativeGeneratePDF")
        '
        'mnuQuantitativeGeneratePDFEmpty
        '
        resources.ApplyResources(Me.mnuQuantitativeGeneratePDFEmpty, "mnuQuantitativeGeneratePDFEmpty")
        Me.mnuQuantitativeGeneratePDFEmpty.Name = "mnuQuantitativeGeneratePDFEmpty"
        '
        'mnuQuantitativeGenerateSep1
        '
        Me.mnuQuantitativeGenerateSep1.Name = "mnuQuantitativeGenerateSep1"
        resources.ApplyResources(Me.mnuQuantitativeGenerateSep1, "mnuQuantitativeGenerateSep1")
        '
        'mnuQuantitativeGenerateODS
        '
        Me.mnuQuantitativeGenerateODS.Name = "mnuQuantitativeGenerateODS"
        resources.ApplyResources(Me.mnuQuantitativeGenerateODS, "mnuQuantitativeGenerateODS")
        '
        'mnuQuantitativeGenerateDEV
        '
        Me.mnuQuantitativeGenerateDEV.Name = "mnuQuantitativeGenerateDEV"
        resources.ApplyResources(Me.mnuQuantitativeGenerateDEV, "mnuQuantitativeGenerateDEV")
        '
        'mnuQuantitativeSep3
        '
        Me.mnuQuantitativeSep3.Name = "mnuQuantitativeSep3"
        resources.ApplyResources(Me.mnuQuantitativeSep3, "mnuQuantitativeSep3")
        '
        'mnuQuantitativeSelectInto
        '
        Me.mnuQuantitativeSelectInto.Name = "mnuQuantitativeSelectInto"
        resources.ApplyResources(Me.mnuQuantitativeSelectInto, "mnuQuantitativeSelectInto")
        '
        'mnuQuantitativeSelectAll
        '
        Me.mnuQuantitativeSelectAll.Name = "mnuQuantitativeSelectAll"
        resources.ApplyResources(Me.mnuQuantitativeSelectAll, "mnuQuantitativeSelectAll")
        '
        'mnuQuantitativeSelectByParameters
        '
        Me.mnuQuantitativeSelectByParameters.Name = "mnuQuantitativeSelectByParameters"
        resources.ApplyResources(Me.mnuQuantitativeSelectByParameters, "mnuQuantitativeSelectByParameters")
        '
        'mnuQuantitativeUnselectAll
        '
        resources.ApplyResources(Me.mnuQuantitativeUnselectAll, "mnuQuantitativeUnselectAll")
        Me.mnuQuantitativeUnselectAll.Name = "mnuQuantitativeUnselectAll"
        '
        'mnuQuantitativeUnselectByParameters
        '
        resources.ApplyResources(Me.mnuQuantitativeUnselectByParameters, "mnuQuantitativeUnselectByParameters")
        Me.mnuQuantitativeUnselectByParameters.Name = "mnuQuantitativeUnselectByParameters"
        '
        'txtForFocus
        '
        resources.ApplyResources(Me.txtForFocus, "txtForFocus")
        Me.txtForFocus.Name = "txtForFocus"
        '
        'gdDetails
        '
        Me.gdDetails.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.gdDetails.ContextMenuStripUserParameters = Me.mnuUserParameters
        resources.ApplyResources(Me.gdDetails, "gdDetails")
        Me.gdDetails.Name = "gdDetails"
        '
        'mnuUserParameters
        '
        Me.mnuUserParameters.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuUserParametersCloseMenu, Me.mnuUserParametersSepView0, Me.mnuUserParametersSepView1, Me.mnuUserParametersModify, Me.mnuUserParametersModifyGravity, Me.mnuUserParametersAddBottom, Me.mnuUserParametersAddUnder, Me.mnuUserParametersRemove, Me.mnuUserParametersSep2, Me.mnuUserParametersGenerate, Me.mnuUserParametersSep3, Me.mnuUserParametersSelectAll, Me.mnuUserParametersSelectByParameters, Me.mnuUserParametersUnselectAll, Me.mnuUserParametersUnselectByParameters})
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
        'mnuUserParametersSepView1
        '
        Me.mnuUserParametersSepView1.Name = "mnuUserParametersSepView1"
        resources.ApplyResources(Me.mnuUserParametersSepView1, "mnuUserParametersSepView1")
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
        'mnuUserParametersGenerate
        '
        Me.mnuUserParametersGenerate.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuUserParametersGeneratePDF, Me.mnuUserParametersGenerateSep1, Me.mnuUserParametersGenerateODS, Me.mnuUserParametersGenerateDEV})
        Me.mnuUserParametersGenerate.Name = "mnuUserParametersGenerate"
        resources.ApplyResources(Me.mnuUserParametersGenerate, "mnuUserParametersGenerate")
        '
        'mnuUserParametersGeneratePDF
        '
        Me.mnuUserParametersGeneratePDF.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuUserParametersGeneratePDFEmpty})
        Me.mnuUserParametersGeneratePDF.Name = "mnuUserParametersGeneratePDF"
        resources.ApplyResources(Me.mnuUserParametersGeneratePDF, "mnuUserParametersGeneratePDF")
        '
        'mnuUserParametersGeneratePDFEmpty
        '
        resources.ApplyResources(Me.mnuUserParametersGeneratePDFEmpty, "mnuUserParametersGeneratePDFEmpty")
        Me.mnuUserParametersGeneratePDFEmpty.Name = "mnuUserParametersGeneratePDFEmpty"
        '
        'mnuUserParametersGenerateSep1
        '
        Me.mnuUserParametersGenerateSep1.Name = "mnuUserParametersGenerateSep1"
        resources.ApplyResources(Me.mnuUserParametersGenerateSep1, "mnuUserParametersGenerateSep1")
        '
        'mnuUserParametersGenerateODS
        '
        Me.mnuUserParametersGenerateODS.Name = "mnuUserParametersGenerateODS"
        resources.ApplyResources(Me.mnuUserParametersGenerateODS, "mnuUserParametersGenerateODS")
        '
        'mnuUserParametersGenerateDEV
        '
        Me.mnuUserParametersGenerateDEV.Name = "mnuUserParametersGenerateDEV"
        resources.ApplyResources(Me.mnuUserParametersGenerateDEV, "mnuUserParametersGenerateDEV")
        '
        'mnuUserParametersSep3
        '
        Me.mnuUserParametersSep3.Name = "mnuUserParametersSep3"
        resources.ApplyResources(Me.mnuUserParametersSep3, "mnuUserParametersSep3")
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
        'cvVATS
        '
        Me.cvVATS.ActiveSelection = True
        Me.cvVATS.AffectedColumn = ""
        Me.cvVATS.AllowDrag = False
        Me.cvVATS.AllowDrop = True
        Me.cvVATS.CodeEndColumn = ""
        Me.cvVATS.ContextMenuStrip = Me.mnuVATS
        Me.cvVATS.DragName = ""
        resources.ApplyResources(Me.cvVATS, "cvVATS")
        Me.cvVATS.Name = "cvVATS"
        Me.cvVATS.ReservedColumn = ""
        Me.cvVATS.ShowCode = ObvaNex.Library.ControlToView.eCodeView.totalProtected
        Me.cvVATS.ShowHidden = True
        Me.cvVATS.ShowTitle = False
        Me.cvVATS.SubTitle = ""
        Me.cvVATS.TitleColumn = "Title"
        '
        'mnuVATS
        '
        Me.mnuVATS.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuVATSCloseMenu, Me.mnuVATSSepView0, Me.mnuVATSSepView1, Me.mnuVATSModify, Me.mnuVATSSep2, Me.mnuVATSAdd, Me.mnuVATSRemove})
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
        'mnuVATSSepView0
        '
        Me.mnuVATSSepView0.Name = "mnuVATSSepView0"
        resources.ApplyResources(Me.mnuVATSSepView0, "mnuVATSSepView0")
        '
        'mnuVATSSepView1
        '
        Me.mnuVATSSepView1.Name = "mnuVATSSepView1"
        resources.ApplyResources(Me.mnuVATSSepView1, "mnuVATSSepView1")
        '
        'mnuVATSModify
        '
        Me.mnuVATSModify.Name = "mnuVATSModify"
        resources.ApplyResources(Me.mnuVATSModify, "mnuVATSModify")
        '
        'mnuVATSSep2
        '
        Me.mnuVATSSep2.Name = "mnuVATSSep2"
        resources.ApplyResources(Me.mnuVATSSep2, "mnuVATSSep2")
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
        Me.cvDimensions.ShowCode = ObvaNex.Library.ControlToView.eCodeView.hierarchic
        Me.cvDimensions.ShowHidden = True
        Me.cvDimensions.ShowTitle = True
        Me.cvDimensions.SubTitle = ""
        Me.cvDimensions.TitleColumn = "Title"
        '
        'mnuDimension
        '
        Me.mnuDimension.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuDimensionCloseMenu, Me.mnuDimensionSepView0, Me.mnuDimensionSepView1, Me.mnuDimensionModify, Me.mnuDimensionModifyGravity, Me.mnuDimensionAddDim, Me.mnuDimensionAddUnit, Me.mnuDimensionRemove, Me.mnuDimensionSep2, Me.mnuDimensionGenerate, Me.mnuDimensionSep3, Me.mnuDimensionSelectAll, Me.mnuDimensionSelectByParameters, Me.mnuDimensionUnselectall, Me.mnuDimensionUnselectByParameters})
        Me.mnuDimension.Name = "mnuDimension"
        Me.mnuDimension.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
        resources.ApplyResources(Me.mnuDimension, "mnuDimension")
        Me.mnuDimension.Tag = "Dimension"
        '
        'mnuDimensionCloseMenu
        '
        Me.mnuDimensionCloseMenu.Name = "mnuDimensionCloseMenu"
        resources.ApplyResources(Me.mnuDimensionCloseMenu, "mnuDimensionCloseMenu")
        '
        'mnuDimensionSepView0
        '
        Me.mnuDimensionSepView0.Name = "mnuDimensionSepView0"
        resources.ApplyResources(Me.mnuDimensionSepView0, "mnuDimensionSepView0")
        '
        'mnuDimensionSepView1
        '
        Me.mnuDimensionSepView1.Name = "mnuDimensionSepView1"
        resources.ApplyResources(Me.mnuDimensionSepView1, "mnuDimensionSepView1")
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
        'mnuDimensionSep2
        '
        Me.mnuDimensionSep2.Name = "mnuDimensionSep2"
        resources.ApplyResources(Me.mnuDimensionSep2, "mnuDimensionSep2")
        '
        'mnuDimensionGenerate
        '
        Me.mnuDimensionGenerate.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuDimensionGeneratePDF, Me.mnuDimensionGenerateSep1, Me.mnuDimensionGenerateODS, Me.mnuDimensionGenerateDEV})
        Me.mnuDimensionGenerate.Name = "mnuDimensionGenerate"
        resources.ApplyResources(Me.mnuDimensionGenerate, "mnuDimensionGenerate")
        '
        'mnuDimensionGeneratePDF
        '
        Me.mnuDimensionGeneratePDF.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuDimensionGeneratePDFEmpty})
        Me.mnuDimensionGeneratePDF.Name = "mnuDimensionGeneratePDF"
        resources.ApplyResources(Me.mnuDimensionGeneratePDF, "mnuDimensionGeneratePDF")
        '
        'mnuDimensionGeneratePDFEmpty
        '
        resources.ApplyResources(Me.mnuDimensionGeneratePDFEmpty, "mnuDimensionGeneratePDFEmpty")
        Me.mnuDimensionGeneratePDFEmpty.Name = "mnuDimensionGeneratePDFEmpty"
        '
        'mnuDimensionGenerateSep1
        '
        Me.mnuDimensionGenerateSep1.Name = "mnuDimensionGenerateSep1"
        resources.ApplyResources(Me.mnuDimensionGenerateSep1, "mnuDimensionGenerateSep1")
        '
        'mnuDimensionGenerateODS
        '
        Me.mnuDimensionGenerateODS.Name = "mnuDimensionGenerateODS"
        resources.ApplyResources(Me.mnuDimensionGenerateODS, "mnuDimensionGenerateODS")
        '
        'mnuDimensionGenerateDEV
        '
        Me.mnuDimensionGenerateDEV.Name = "mnuDimensionGenerateDEV"
        resources.ApplyResources(Me.mnuDimensionGenerateDEV, "mnuDimensionGenerateDEV")
        '
        'mnuDimensionSep3
        '
        Me.mnuDimensionSep3.Name = "mnuDimensionSep3"
        resources.ApplyResources(Me.mnuDimensionSep3, "mnuDimensionSep3")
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
        resources.ApplyResources(Me.mnuDimensionUnselectall, "mnuDimensionUnselectall")
        Me.mnuDimensionUnselectall.Name = "mnuDimensionUnselectall"
        '
        'mnuDimensionUnselectByParameters
        '
        resources.ApplyResources(Me.mnuDimensionUnselectByParameters, "mnuDimensionUnselectByParameters")
        Me.mnuDimensionUnselectByParameters.Name = "mnuDimensionUnselectByParameters"
        '
        'cvContractors
        '
        Me.cvContractors.ActiveSelection = True
        Me.cvContractors.AffectedColumn = ""
        Me.cvContractors.AllowDrag = False
        Me.cvContractors.AllowDrop = True
        Me.cvContractors.CodeEndColumn = ""
        Me.cvContractors.ContextMenuStrip = Me.mnuContractor
        Me.cvContractors.DragName = ""
        resources.ApplyResources(Me.cvContractors, "cvContractors")
        Me.cvContractors.Name = "cvContractors"
        Me.cvContractors.ReservedColumn = ""
        Me.cvContractors.ShowCode = ObvaNex.Library.ControlToView.eCodeView.normal
        Me.cvContractors.ShowHidden = True
        Me.cvContractors.ShowTitle = False
        Me.cvContractors.SubTitle = ""
        Me.cvContractors.TitleColumn = "Title"
        '
        'mnuContractor
        '
        Me.mnuContractor.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuContractCloseMenu, Me.mnuContractSepView0, Me.mnuContractSepView1, Me.mnuContractModify, Me.mnuContractModifyGravity, Me.mnuContractAddBottom, Me.mnuContractAddUnder, Me.mnuContractDuplicate, Me.mnuContractorShift, Me.mnuContractRemove, Me.mnuContractSep2, Me.mnuContractGenerate, Me.mnuContractSep3, Me.mnuContractSelectAll, Me.mnuContractSelectByParameters, Me.mnuContractUnselectall, Me.mnuContractUnselectByParameters})
        Me.mnuContractor.Name = "mnuContractor"
        Me.mnuContractor.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
        resources.ApplyResources(Me.mnuContractor, "mnuContractor")
        Me.mnuContractor.Tag = "Contractor"
        '
        'mnuContractCloseMenu
        '
        Me.mnuContractCloseMenu.Name = "mnuContractCloseMenu"
        resources.ApplyResources(Me.mnuContractCloseMenu, "mnuContractCloseMenu")
        '
        'mnuContractSepView0
        '
        Me.mnuContractSepView0.Name = "mnuContractSepView0"
        resources.ApplyResources(Me.mnuContractSepView0, "mnuContractSepView0")
        '
        'mnuContractSepView1
        '
        Me.mnuContractSepView1.Name = "mnuContractSepView1"
        resources.ApplyResources(Me.mnuContractSepView1, "mnuContractSepView1")
        '
        'mnuContractModify
        '
        Me.mnuContractModify.Name = "mnuContractModify"
        resources.ApplyResources(Me.mnuContractModify, "mnuContractModify")
        '
        'mnuContractModifyGravity
        '
        Me.mnuContractModifyGravity.Name = "mnuContractModifyGravity"
        resources.ApplyResources(Me.mnuContractModifyGravity, "mnuContractModifyGravity")
        '
        'mnuContractAddBottom
        '
        Me.mnuContractAddBottom.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuContractAddBottomNew, Me.mnuContractAddBottomLibrary})
        Me.mnuContractAddBottom.Name = "mnuContractAddBottom"
        resources.ApplyResources(Me.mnuContractAddBottom, "mnuContractAddBottom")
        '
        'mnuContractAddBottomNew
        '
        Me.mnuContractAddBottomNew.Name = "mnuContractAddBottomNew"
        resources.ApplyResources(Me.mnuContractAddBottomNew, "mnuContractAddBottomNew")
        '
        'mnuContractAddBottomLibrary
        '
        resources.ApplyResources(Me.mnuContractAddBottomLibrary, "mnuContractAddBottomLibrary")
        Me.mnuContractAddBottomLibrary.Name = "mnuContractAddBottomLibrary"
        '
        'mnuContractAddUnder
        '
        Me.mnuContractAddUnder.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuContractAddUnderNew, Me.mnuContractAddUnderLibrary})
        Me.mnuContractAddUnder.Name = "mnuContractAddUnder"
        resources.ApplyResources(Me.mnuContractAddUnder, "mnuContractAddUnder")
        '
        'mnuContractAddUnderNew
        '
        Me.mnuContractAddUnderNew.Name = "mnuContractAddUnderNew"
        resources.ApplyResources(Me.mnuContractAddUnderNew, "mnuContractAddUnderNew")
        '
        'mnuContractAddUnderLibrary
        '
        resources.ApplyResources(Me.mnuContractAddUnderLibrary, "mnuContractAddUnderLibrary")
        Me.mnuContractAddUnderLibrary.Name = "mnuContractAddUnderLibrary"
        '
        'mnuContractDuplicate
        '
        Me.mnuContractDuplicate.Name = "mnuContractDuplicate"
        resources.ApplyResources(Me.mnuContractDuplicate, "mnuContractDuplicate")
        '
        'mnuContractorShift
        '
        Me.mnuContractorShift.Name = "mnuContractorShift"
        resources.ApplyResources(Me.mnuContractorShift, "mnuContractorShift")
        '
        'mnuContractRemove
        '
        Me.mnuContractRemove.Name = "mnuContractRemove"
        resources.ApplyResources(Me.mnuContractRemove, "mnuContractRemove")
        '
        'mnuContractSep2
        '
        Me.mnuContractSep2.Name = "mnuContractSep2"
        resources.ApplyResources(Me.mnuContractSep2, "mnuContractSep2")
        '
        'mnuContractGenerate
        '
        Me.mnuContractGenerate.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuContractGeneratePDF, Me.mnuContractGenerateSep1, Me.mnuContractGenerateODS, Me.mnuContractGenerateDEV})
        Me.mnuContractGenerate.Name = "mnuContractGenerate"
        resources.ApplyResources(Me.mnuContractGenerate, "mnuContractGenerate")
        '
        'mnuContractGeneratePDF
        '
        Me.mnuContractGeneratePDF.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuContractGeneratePDFEmpty})
        Me.mnuContractGeneratePDF.Name = "mnuContractGeneratePDF"
        resources.ApplyResources(Me.mnuContractGeneratePDF, "mnuContractGeneratePDF")
        '
        'mnuContractGeneratePDFEmpty
        '
        resources.ApplyResources(Me.mnuContractGeneratePDFEmpty, "mnuContractGeneratePDFEmpty")
        Me.mnuContractGeneratePDFEmpty.Name = "mnuContractGeneratePDFEmpty"
        '
        'mnuContractGenerateSep1
        '
        Me.mnuContractGenerateSep1.Name = "mnuContractGenerateSep1"
        resources.ApplyResources(Me.mnuContractGenerateSep1, "mnuContractGenerateSep1")
        '
        'mnuContractGenerateODS
        '
        Me.mnuContractGenerateODS.Name = "mnuContractGenerateODS"
        resources.ApplyResources(Me.mnuContractGenerateODS, "mnuContractGenerateODS")
        '
        'mnuContractGenerateDEV
        '
        Me.mnuContractGenerateDEV.Name = "mnuContractGenerateDEV"
        resources.ApplyResources(Me.mnuContractGenerateDEV, "mnuContractGenerateDEV")
        '
        'mnuContractSep3
        '
        Me.mnuContractSep3.Name = "mnuContractSep3"
        resources.ApplyResources(Me.mnuContractSep3, "mnuContractSep3")
        '
        'mnuContractSelectAll
        '
        Me.mnuContractSelectAll.Name = "mnuContractSelectAll"
        resources.ApplyResources(Me.mnuContractSelectAll, "mnuContractSelectAll")
        '
        'mnuContractSelectByParameters
        '
        Me.mnuContractSelectByParameters.Name = "mnuContractSelectByParameters"
        resources.ApplyResources(Me.mnuContractSelectByParameters, "mnuContractSelectByParameters")
        '
        'mnuContractUnselectall
        '
        resources.ApplyResources(Me.mnuContractUnselectall, "mnuContractUnselectall")
        Me.mnuContractUnselectall.Name = "mnuContractUnselectall"
        '
        'mnuContractUnselectByParameters
        '
        resources.ApplyResources(Me.mnuContractUnselectByParameters, "mnuContractUnselectByParameters")
        Me.mnuContractUnselectByParameters.Name = "mnuContractUnselectByParameters"
        '
        'cvArticles
        '
        Me.cvArticles.ActiveSelection = True
        Me.cvArticles.AffectedColumn = ""
        Me.cvArticles.AllowDrag = False
        Me.cvArticles.AllowDrop = True
        Me.cvArticles.CodeEndColumn = ""
        Me.cvArticles.ContextMenuStrip = Me.mnuArticle
        Me.cvArticles.DragName = ""
        resources.ApplyResources(Me.cvArticles, "cvArticles")
        Me.cvArticles.Name = "cvArticles"
        Me.cvArticles.ReservedColumn = ""
        Me.cvArticles.ShowCode = ObvaNex.Library.ControlToView.eCodeView.totalProtected
        Me.cvArticles.ShowHidden = True
        Me.cvArticles.ShowTitle = True
        Me.cvArticles.SubTitle = ""
        Me.cvArticles.TitleColumn = "Title"
        '
        'mnuArticle
        '
        Me.mnuArticle.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuArticleCloseMenu, Me.mnuArticleSepView0, Me.mnuArticleSepView1, Me.mnuArticleModify, Me.mnuArticleModifyGravity, Me.mnuArticleAddBottom, Me.mnuArticleAddUnder, Me.mnuArticleDuplicate, Me.mnuArticleShift, Me.mnuArticleRemove, Me.mnuArticleSep2, Me.mnuArticleGenerate, Me.mnuArticleSep3, Me.mnuArticleSelectAll, Me.mnuArticleSelectByParameters, Me.mnuArticleUnselectall, Me.mnuArticleUnselectByParameters})
        Me.mnuArticle.Name = "mnuArticle"
        Me.mnuArticle.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
        resources.ApplyResources(Me.mnuArticle, "mnuArticle")
        Me.mnuArticle.Tag = "Articles"
        '
        'mnuArticleCloseMenu
        '
        Me.mnuArticleCloseMenu.Name = "mnuArticleCloseMenu"
        resources.ApplyResources(Me.mnuArticleCloseMenu, "mnuArticleCloseMenu")
        '
        'mnuArticleSepView0
        '
        Me.mnuArticleSepView0.Name = "mnuArticleSepView0"
        resources.ApplyResources(Me.mnuArticleSepView0, "mnuArticleSepView0")
        '
        'mnuArticleSepView1
        '
        Me.mnuArticleSepView1.Name = "mnuArticleSepView1"
        resources.ApplyResources(Me.mnuArticleSepView1, "mnuArticleSepView1")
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
        Me.mnuArticleAddBottom.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuArticleAddBottomNew, Me.mnuArticleAddBottomArticle})
        Me.mnuArticleAddBottom.Name = "mnuArticleAddBottom"
        resources.ApplyResources(Me.mnuArticleAddBottom, "mnuArticleAddBottom")
        '
        'mnuArticleAddBottomNew
        '
        Me.mnuArticleAddBottomNew.Name = "mnuArticleAddBottomNew"
        resources.ApplyResources(Me.mnuArticleAddBottomNew, "mnuArticleAddBottomNew")
        '
        'mnuArticleAddBottomArticle
        '
        resources.ApplyResources(Me.mnuArticleAddBottomArticle, "mnuArticleAddBottomArticle")
        Me.mnuArticleAddBottomArticle.Name = "mnuArticleAddBottomArticle"
        '
        'mnuArticleAddUnder
        '
        Me.mnuArticleAddUnder.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuArticleAddUnderNew, Me.mnuArticleAddUnderArticle})
        Me.mnuArticleAddUnder.Name = "mnuArticleAddUnder"
        resources.ApplyResources(Me.mnuArticleAddUnder, "mnuArticleAddUnder")
        '
        'mnuArticleAddUnderNew
        '
        Me.mnuArticleAddUnderNew.Name = "mnuArticleAddUnderNew"
        resources.ApplyResources(Me.mnuArticleAddUnderNew, "mnuArticleAddUnderNew")
        '
        'mnuArticleAddUnderArticle
        '
        resources.ApplyResources(Me.mnuArticleAddUnderArticle, "mnuArticleAddUnderArticle")
        Me.mnuArticleAddUnderArticle.Name = "mnuArticleAddUnderArticle"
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
        'mnuArticleSep2
        '
        Me.mnuArticleSep2.Name = "mnuArticleSep2"
        resources.ApplyResources(Me.mnuArticleSep2, "mnuArticleSep2")
        '
        'mnuArticleGenerate
        '
        Me.mnuArticleGenerate.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuArticleGeneratePDF, Me.mnuArticleGenerateSep1, Me.mnuArticleGenerateODS, Me.mnuArticleGenerateDEV})
        Me.mnuArticleGenerate.Name = "mnuArticleGenerate"
        resources.ApplyResources(Me.mnuArticleGenerate, "mnuArticleGenerate")
        '
        'mnuArticleGeneratePDF
        '
        Me.mnuArticleGeneratePDF.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuArticleGeneratePDFEmpty})
        Me.mnuArticleGeneratePDF.Name = "mnuArticleGeneratePDF"
        resources.ApplyResources(Me.mnuArticleGeneratePDF, "mnuArticleGeneratePDF")
        '
        'mnuArticleGeneratePDFEmpty
        '
        resources.ApplyResources(Me.mnuArticleGeneratePDFEmpty, "mnuArticleGeneratePDFEmpty")
        Me.mnuArticleGeneratePDFEmpty.Name = "mnuArticleGeneratePDFEmpty"
        '
        'mnuArticleGenerateSep1
        '
        Me.mnuArticleGenerateSep1.Name = "mnuArticleGenerateSep1"
        resources.ApplyResources(Me.mnuArticleGenerateSep1, "mnuArticleGenerateSep1")
        '
        'mnuArticleGenerateODS
        '
        Me.mnuArticleGenerateODS.Name = "mnuArticleGenerateODS"
        resources.ApplyResources(Me.mnuArticleGenerateODS, "mnuArticleGenerateODS")
        '
        'mnuArticleGenerateDEV
        '
        Me.mnuArticleGenerateDEV.Name = "mnuArticleGenerateDEV"
        resources.ApplyResources(Me.mnuArticleGenerateDEV, "mnuArticleGenerateDEV")
        '
        'mnuArticleSep3
        '
        Me.mnuArticleSep3.Name = "mnuArticleSep3"
        resources.ApplyResources(Me.mnuArticleSep3, "mnuArticleSep3")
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
        resources.ApplyResources(Me.mnuArticleUnselectall, "mnuArticleUnselectall")
        Me.mnuArticleUnselectall.Name = "mnuArticleUnselectall"
        '
        'mnuArticleUnselectByParameters
        '
        resources.ApplyResources(Me.mnuArticleUnselectByParameters, "mnuArticleUnselectByParameters")
        Me.mnuArticleUnselectByParameters.Name = "mnuArticleUnselectByParameters"
        '
        'cvTechnicalSpecification
        '
        Me.cvTechnicalSpecification.ActiveSelection = True
        Me.cvTechnicalSpecification.AffectedColumn = ""
        Me.cvTechnicalSpecification.AllowDrag = False
        Me.cvTechnicalSpecification.AllowDrop = True
        Me.cvTechnicalSpecification.CodeEndColumn = ""
        Me.cvTechnicalSpecification.ContextMenuStrip = Me.mnuTechnicalSpecification
        Me.cvTechnicalSpecification.DragName = ""
        resources.ApplyResources(Me.cvTechnicalSpecification, "cvTechnicalSpecification")
        Me.cvTechnicalSpecification.Name = "cvTechnicalSpecification"
        Me.cvTechnicalSpecification.ReservedColumn = ""
        Me.cvTechnicalSpecification.ShowCode = ObvaNex.Library.ControlToView.eCodeView.totalProtected
        Me.cvTechnicalSpecification.ShowHidden = True
        Me.cvTechnicalSpecification.ShowTitle = True
        Me.cvTechnicalSpecification.SubTitle = ""
        Me.cvTechnicalSpecification.TitleColumn = "Title"
        '
        'mnuTechnicalSpecification
        '
        Me.mnuTechnicalSpecification.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuTechnicalSpecificationCloseMenu, Me.mnuTechnicalSpecificationSepView0, Me.mnuTechnicalSpecificationSepView1, Me.mnuTechnicalSpecificationModify, Me.mnuTechnicalSpecificationModifyGravity, Me.mnuTechnicalSpecificationAddBottom, Me.mnuTechnicalSpecificationAddUnder, Me.mnuTechnicalSpecificationDuplicate, Me.mnuTechnicalSpecificationShift, Me.mnuTechnicalSpecificationRemove, Me.mnuTechnicalSpecificationSep2, Me.mnuTechnicalSpecificationGenerate, Me.mnuTechnicalSpecificationSep3, Me.mnuTechnicalSpecificationSelectAll, Me.mnuTechnicalSpecificationSelectByParameters, Me.mnuTechnicalSpecificationUnselectall, Me.mnuTechnicalSpecificationUnselectByParameters})
        Me.mnuTechnicalSpecification.Name = "mnuTechnicalSpecification"
        Me.mnuTechnicalSpecification.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
        resources.ApplyResources(Me.mnuTechnicalSpecification, "mnuTechnicalSpecification")
        Me.mnuTechnicalSpecification.Tag = "Technical"
        '
        'mnuTechnicalSpecificationCloseMenu
        '
        Me.mnuTechnicalSpecificationCloseMenu.Name = "mnuTechnicalSpecificationCloseMenu"
        resources.ApplyResources(Me.mnuTechnicalSpecificationCloseMenu, "mnuTechnicalSpecificationCloseMenu")
        '
        'mnuTechnicalSpecificationSepView0
        '
        Me.mnuTechnicalSpecificationSepView0.Name = "mnuTechnicalSpecificationSepView0"
        resources.ApplyResources(Me.mnuTechnicalSpecificationSepView0, "mnuTechnicalSpecificationSepView0")
        '
        'mnuTechnicalSpecificationSepView1
        '
        Me.mnuTechnicalSpecificationSepView1.Name = "mnuTechnicalSpecificationSepView1"
        resources.ApplyResources(Me.mnuTechnicalSpecificationSepView1, "mnuTechnicalSpecificationSepView1")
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
        Me.mnuTechnicalSpecificationAddBottom.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuTechnicalSpecificationAddBottomNew, Me.mnuTechnicalSpecificationAddBottomLibrary})
        Me.mnuTechnicalSpecificationAddBottom.Name = "mnuTechnicalSpecificationAddBottom"
        resources.ApplyResources(Me.mnuTechnicalSpecificationAddBottom, "mnuTechnicalSpecificationAddBottom")
        '
        'mnuTechnicalSpecificationAddBottomNew
        '
        Me.mnuTechnicalSpecificationAddBottomNew.Name = "mnuTechnicalSpecificationAddBottomNew"
        resources.ApplyResources(Me.mnuTechnicalSpecificationAddBottomNew, "mnuTechnicalSpecificationAddBottomNew")
        '
        'mnuTechnicalSpecificationAddBottomLibrary
        '
        resources.ApplyResources(Me.mnuTechnicalSpecificationAddBottomLibrary, "mnuTechnicalSpecificationAddBottomLibrary")
        Me.mnuTechnicalSpecificationAddBottomLibrary.Name = "mnuTechnicalSpecificationAddBottomLibrary"
        '
        'mnuTechnicalSpecificationAddUnder
        '
        Me.mnuTechnicalSpecificationAddUnder.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuTechnicalSpecificationAddUnderNew, Me.mnuTechnicalSpecificationAddUnderLibrary})
        Me.mnuTechnicalSpecificationAddUnder.Name = "mnuTechnicalSpecificationAddUnder"
        resources.ApplyResources(Me.mnuTechnicalSpecificationAddUnder, "mnuTechnicalSpecificationAddUnder")
        '
        'mnuTechnicalSpecificationAddUnderNew
        '
        Me.mnuTechnicalSpecificationAddUnderNew.Name = "mnuTechnicalSpecificationAddUnderNew"
        resources.ApplyResources(Me.mnuTechnicalSpecificationAddUnderNew, "mnuTechnicalSpecificationAddUnderNew")
        '
        'mnuTechnicalSpecificationAddUnderLibrary
        '
        resources.ApplyResources(Me.mnuTechnicalSpecificationAddUnderLibrary, "mnuTechnicalSpecificationAddUnderLibrary")
        Me.mnuTechnicalSpecificationAddUnderLibrary.Name = "mnuTechnicalSpecificationAddUnderLibrary"
        '
        'mnuTechnicalSpecificationDuplicate
        '
        Me.mnuTechnicalSpecificationDuplicate.Name = "mnuTechnicalSpecificationDuplicate"
        resources.ApplyResources(Me.mnuTechnicalSpecificationDuplicate, "mnuTechnicalSpecificationDuplicate")
        '
        'mnuTechnicalSpecificationShift
        '
        Me.mnuTechnicalSpecificationShift.Name = "mnuTechnicalSpecificationShift"
        resources.ApplyResources(Me.mnuTechnicalSpecificationShift, "mnuTechnicalSpecificationShift")
        '
        'mnuTechnicalSpecificationRemove
        '
        Me.mnuTechnicalSpecificationRemove.Name = "mnuTechnicalSpecificationRemove"
        resources.ApplyResources(Me.mnuTechnicalSpecificationRemove, "mnuTechnicalSpecificationRemove")
        '
        'mnuTechnicalSpecificationSep2
        '
        Me.mnuTechnicalSpecificationSep2.Name = "mnuTechnicalSpecificationSep2"
        resources.ApplyResources(Me.mnuTechnicalSpecificationSep2, "mnuTechnicalSpecificationSep2")
        '
        'mnuTechnicalSpecificationGenerate
        '
        Me.mnuTechnicalSpecificationGenerate.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuTechnicalSpecificationGeneratePDF, Me.mnuTechnicalSpecificationGenerateSep1, Me.mnuTechnicalSpecificationGenerateODS, Me.mnuTechnicalSpecificationGenerateDEV})
        Me.mnuTechnicalSpecificationGenerate.Name = "mnuTechnicalSpecificationGenerate"
        resources.ApplyResources(Me.mnuTechnicalSpecificationGenerate, "mnuTechnicalSpecificationGenerate")
        '
        'mnuTechnicalSpecificationGeneratePDF
        '
        Me.mnuTechnicalSpecificationGeneratePDF.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuTechnicalSpecificationGeneratePDFEmpty})
        Me.mnuTechnicalSpecificationGeneratePDF.Name = "mnuTechnicalSpecificationGeneratePDF"
        resources.ApplyResources(Me.mnuTechnicalSpecificationGeneratePDF, "mnuTechnicalSpecificationGeneratePDF")
        '
        'mnuTechnicalSpecificationGeneratePDFEmpty
        '
        resources.ApplyResources(Me.mnuTechnicalSpecificationGeneratePDFEmpty, "mnuTechnicalSpecificationGeneratePDFEmpty")
        Me.mnuTechnicalSpecificationGeneratePDFEmpty.Name = "mnuTechnicalSpecificationGeneratePDFEmpty"
        '
        'mnuTechnicalSpecificationGenerateSep1
        '
        Me.mnuTechnicalSpecificationGenerateSep1.Name = "mnuTechnicalSpecificationGenerateSep1"
        resources.ApplyResources(Me.mnuTechnicalSpecificationGenerateSep1, "mnuTechnicalSpecificationGenerateSep1")
        '
        'mnuTechnicalSpecificationGenerateODS
        '
        Me.mnuTechnicalSpecificationGenerateODS.Name = "mnuTechnicalSpecificationGenerateODS"
        resources.ApplyResources(Me.mnuTechnicalSpecificationGenerateODS, "mnuTechnicalSpecificationGenerateODS")
        '
        'mnuTechnicalSpecificationGenerateDEV
        '
        Me.mnuTechnicalSpecificationGenerateDEV.Name = "mnuTechnicalSpecificationGenerateDEV"
        resources.ApplyResources(Me.mnuTechnicalSpecificationGenerateDEV, "mnuTechnicalSpecificationGenerateDEV")
        '
        'mnuTechnicalSpecificationSep3
        '
        Me.mnuTechnicalSpecificationSep3.Name = "mnuTechnicalSpecificationSep3"
        resources.ApplyResources(Me.mnuTechnicalSpecificationSep3, "mnuTechnicalSpecificationSep3")
        '
        'mnuTechnicalSpecificationSelectAll
        '
        Me.mnuTechnicalSpecificationSelectAll.Name = "mnuTechnicalSpecificationSelectAll"
        resources.ApplyResources(Me.mnuTechnicalSpecificationSelectAll, "mnuTechnicalSpecificationSelectAll")
        '
        'mnuTechnicalSpecificationSelectByParameters
        '
        Me.mnuTechnicalSpecificationSelectByParameters.Name = "mnuTechnicalSpecificationSelectByParameters"
        resources.ApplyResources(Me.mnuTechnicalSpecificationSelectByParameters, "mnuTechnicalSpecificationSelectByParameters")
        '
        'mnuTechnicalSpecificationUnselectall
        '
        resources.ApplyResources(Me.mnuTechnicalSpecificationUnselectall, "mnuTechnicalSpecificationUnselectall")
        Me.mnuTechnicalSpecificationUnselectall.Name = "mnuTechnicalSpecificationUnselectall"
        '
        'mnuTechnicalSpecificationUnselectByParameters
        '
        resources.ApplyResources(Me.mnuTechnicalSpecificationUnselectByParameters, "mnuTechnicalSpecificationUnselectByParameters")
        Me.mnuTechnicalSpecificationUnselectByParameters.Name = "mnuTechnicalSpecificationUnselectByParameters"
        '
        'cvBuildingContract
        '
        Me.cvBuildingContract.ActiveSelection = True
        Me.cvBuildingContract.AffectedColumn = ""
        Me.cvBuildingContract.AllowDrag = False
        Me.cvBuildingContract.AllowDrop = True
        Me.cvBuildingContract.CodeEndColumn = ""
        Me.cvBuildingContract.ContextMenuStrip = Me.mnuBuildingContract
        Me.cvBuildingContract.DragName = ""
        resources.ApplyResources(Me.cvBuildingContract, "cvBuildingContract")
        Me.cvBuildingContract.Name = "cvBuildingContract"
        Me.cvBuildingContract.ReservedColumn = ""
        Me.cvBuildingContract.ShowCode = ObvaNex.Library.ControlToView.eCodeView.totalProtected
        Me.cvBuildingContract.ShowHidden = True
        Me.cvBuildingContract.ShowTitle = True
        Me.cvBuildingContract.SubTitle = ""
        Me.cvBuildingContract.TitleColumn = "Title"
        '
        'mnuBuildingContract
        '
        Me.mnuBuildingContract.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuBuildingContractCloseMenu, Me.mnuBuildingContractSepView0, Me.mnuBuildingContractSepView1, Me.mnuBuildingContractModify, Me.mnuBuildingContractModifyGravity, Me.mnuBuildingContractAddBottom, Me.mnuBuildingContractAddUnder, Me.mnuBuildingContractDuplicate, Me.mnuBuildingContractShift, Me.mnuBuildingContractRemove, Me.mnuBuildingContractSep2, Me.mnuBuildingContractGenerate, Me.mnuBuildingContractSep3, Me.mnuBuildingContractSelectAll, Me.mnuBuildingContractSelectByParameters, Me.mnuBuildingContractUnselectall, Me.mnuBuildingContractUnselectByParameters})
        Me.mnuBuildingContract.Name = "mnuBuildingContract"
        Me.mnuBuildingContract.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
        resources.ApplyResources(Me.mnuBuildingContract, "mnuBuildingContract")
        Me.mnuBuildingContract.Tag = "BuildingContract"
        '
        'mnuBuildingContractCloseMenu
        '
        Me.mnuBuildingContractCloseMenu.Name = "mnuBuildingContractCloseMenu"
        resources.ApplyResources(Me.mnuBuildingContractCloseMenu, "mnuBuildingContractCloseMenu")
        '
        'mnuBuildingContractSepView0
        '
        Me.mnuBuildingContractSepView0.Name = "mnuBuildingContractSepView0"
        resources.ApplyResources(Me.mnuBuildingContractSepView0, "mnuBuildingContractSepView0")
        '
        'mnuBuildingContractSepView1
        '
        Me.mnuBuildingContractSepView1.Name = "mnuBuildingContractSepView1"
        resources.ApplyResources(Me.mnuBuildingContractSepView1, "mnuBuildingContractSepView1")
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
        Me.mnuBuildingContractAddBottom.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuBuildingContractAddBottomNew, Me.mnuBuildingContractAddBottomLibrary})
        Me.mnuBuildingContractAddBottom.Name = "mnuBuildingContractAddBottom"
        resources.ApplyResources(Me.mnuBuildingContractAddBottom, "mnuBuildingContractAddBottom")
        '
        'mnuBuildingContractAddBottomNew
        '
        Me.mnuBuildingContractAddBottomNew.Name = "mnuBuildingContractAddBottomNew"
        resources.ApplyResources(Me.mnuBuildingContractAddBottomNew, "mnuBuildingContractAddBottomNew")
        '
        'mnuBuildingContractAddBottomLibrary
        '
        resources.ApplyResources(Me.mnuBuildingContractAddBottomLibrary, "mnuBuildingContractAddBottomLibrary")
        Me.mnuBuildingContractAddBottomLibrary.Name = "mnuBuildingContractAddBottomLibrary"
        '
        'mnuBuildingContractAddUnder
        '
        Me.mnuBuildingContractAddUnder.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuBuildingContractAddUnderNew, Me.mnuBuildingContractAddUnderLibrary})
        Me.mnuBuildingContractAddUnder.Name = "mnuBuildingContractAddUnder"
        resources.ApplyResources(Me.mnuBuildingContractAddUnder, "mnuBuildingContractAddUnder")
        '
        'mnuBuildingContractAddUnderNew
        '
        Me.mnuBuildingContractAddUnderNew.Name = "mnuBuildingContractAddUnderNew"
        resources.ApplyResources(Me.mnuBuildingContractAddUnderNew, "mnuBuildingContractAddUnderNew")
        '
        'mnuBuildingContractAddUnderLibrary
        '
        resources.ApplyResources(Me.mnuBuildingContractAddUnderLibrary, "mnuBuildingContractAddUnderLibrary")
        Me.mnuBuildingContractAddUnderLibrary.Name = "mnuBuildingContractAddUnderLibrary"
        '
        'mnuBuildingContractDuplicate
        '
        resources.ApplyResources(Me.mnuBuildingContractDuplicate, "mnuBuildingContractDuplicate")
        Me.mnuBuildingContractDuplicate.Name = "mnuBuildingContractDuplicate"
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
        'mnuBuildingContractSep2
        '
        Me.mnuBuildingContractSep2.Name = "mnuBuildingContractSep2"
        resources.ApplyResources(Me.mnuBuildingContractSep2, "mnuBuildingContractSep2")
        '
        'mnuBuildingContractGenerate
        '
        Me.mnuBuildingContractGenerate.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuBuildingContractGeneratePDF, Me.mnuBuildingContractGenerateSep1, Me.mnuBuildingContractGenerateODS, Me.mnuBuildingContractGenerateDEV})
        Me.mnuBuildingContractGenerate.Name = "mnuBuildingContractGenerate"
        resources.ApplyResources(Me.mnuBuildingContractGenerate, "mnuBuildingContractGenerate")
        '
        'mnuBuildingContractGeneratePDF
        '
        Me.mnuBuildingContractGeneratePDF.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuBuildingContractGeneratePDFEmpty})
        Me.mnuBuildingContractGeneratePDF.Name = "mnuBuildingContractGeneratePDF"
        resources.ApplyResources(Me.mnuBuildingContractGeneratePDF, "mnuBuildingContractGeneratePDF")
        '
        'mnuBuildingContractGeneratePDFEmpty
        '
        resources.ApplyResources(Me.mnuBuildingContractGeneratePDFEmpty, "mnuBuildingContractGeneratePDFEmpty")
        Me.mnuBuildingContractGeneratePDFEmpty.Name = "mnuBuildingContractGeneratePDFEmpty"
        '
        'mnuBuildingContractGenerateSep1
        '
        Me.mnuBuildingContractGenerateSep1.Name = "mnuBuildingContractGenerateSep1"
        resources.ApplyResources(Me.mnuBuildingContractGenerateSep1, "mnuBuildingContractGenerateSep1")
        '
        'mnuBuildingContractGenerateODS
        '
        Me.mnuBuildingContractGenerateODS.Name = "mnuBuildingContractGenerateODS"
        resources.ApplyResources(Me.mnuBuildingContractGenerateODS, "mnuBuildingContractGenerateODS")
        '
        'mnuBuildingContractGenerateDEV
        '
        Me.mnuBuildingContractGenerateDEV.Name = "mnuBuildingContractGenerateDEV"
        resources.ApplyResources(Me.mnuBuildingContractGenerateDEV, "mnuBuildingContractGenerateDEV")
        '
        'mnuBuildingContractSep3
        '
        Me.mnuBuildingContractSep3.Name = "mnuBuildingContractSep3"
        resources.ApplyResources(Me.mnuBuildingContractSep3, "mnuBuildingContractSep3")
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
        resources.ApplyResources(Me.mnuBuildingContractUnselectall, "mnuBuildingContractUnselectall")
        Me.mnuBuildingContractUnselectall.Name = "mnuBuildingContractUnselectall"
        '
        'mnuBuildingContractUnselectByParameters
        '
        resources.ApplyResources(Me.mnuBuildingContractUnselectByParameters, "mnuBuildingContractUnselectByParameters")
        Me.mnuBuildingContractUnselectByParameters.Name = "mnuBuildingContractUnselectByParameters"
        '
        'cvEstimatedSpecs
        '
        Me.cvEstimatedSpecs.ActiveSelection = True
        Me.cvEstimatedSpecs.AffectedColumn = ""
        Me.cvEstimatedSpecs.AllowDrag = False
        Me.cvEstimatedSpecs.AllowDrop = True
        Me.cvEstimatedSpecs.CodeEndColumn = ""
        Me.cvEstimatedSpecs.ContextMenuStrip = Me.mnuEstimatedSpecs
        Me.cvEstimatedSpecs.DragName = ""
        resources.ApplyResources(Me.cvEstimatedSpecs, "cvEstimatedSpecs")
        Me.cvEstimatedSpecs.Name = "cvEstimatedSpecs"
        Me.cvEstimatedSpecs.ReservedColumn = ""
        Me.cvEstimatedSpecs.ShowCode = ObvaNex.Library.ControlToView.eCodeView.totalProtected
        Me.cvEstimatedSpecs.ShowHidden = True
        Me.cvEstimatedSpecs.ShowTitle = True
        Me.cvEstimatedSpecs.SubTitle = ""
        Me.cvEstimatedSpecs.TitleColumn = "Title"
        '
        'mnuEstimatedSpecs
        '
        Me.mnuEstimatedSpecs.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuEstimatedSpecsCloseMenu, Me.mnuEstimatedSpecsSepView0, Me.mnuEstimatedSpecsSepView1, Me.mnuEstimatedSpecsModify, Me.mnuEstimatedSpecsModifyGravity, Me.mnuEstimatedSpecsAddBottom, Me.mnuEstimatedSpecsAddUnder, Me.mnuEstimatedSpecsDuplicate, Me.mnuEstimatedSpecsShift, Me.mnuEstimatedSpecsRemove, Me.mnuRecodify, Me.mnuEstimatedSpecsSep3, Me.mnuEstimatedSpecsGenerate, Me.mnuEstimatedSpecsSep4, Me.mnuEstimatedSpecsSelectInto, Me.mnuEstimatedSpecsSelectAll, Me.mnuEstimatedSpecsSelectByParameters, Me.mnuEstimatedSpecsUnselectAll, Me.mnuEstimatedSpecsUnselectByParameters, Me.mnuEstimatedSpecsSep5, Me.mnuBatchAllocation})
        Me.mnuEstimatedSpecs.Name = "mnuWork"
        Me.mnuEstimatedSpecs.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
        resources.ApplyResources(Me.mnuEstimatedSpecs, "mnuEstimatedSpecs")
        Me.mnuEstimatedSpecs.Tag = "Estimated"
        '
        'mnuEstimatedSpecsCloseMenu
        '
        Me.mnuEstimatedSpecsCloseMenu.Name = "mnuEstimatedSpecsCloseMenu"
        resources.ApplyResources(Me.mnuEstimatedSpecsCloseMenu, "mnuEstimatedSpecsCloseMenu")
        '
        'mnuEstimatedSpecsSepView0
        '
        Me.mnuEstimatedSpecsSepView0.Name = "mnuEstimatedSpecsSepView0"
        resources.ApplyResources(Me.mnuEstimatedSpecsSepView0, "mnuEstimatedSpecsSepView0")
        '
        'mnuEstimatedSpecsSepView1
        '
        Me.mnuEstimatedSpecsSepView1.Name = "mnuEstimatedSpecsSepView1"
        resources.ApplyResources(Me.mnuEstimatedSpecsSepView1, "mnuEstimatedSpecsSepView1")
        '
        'mnuEstimatedSpecsModify
        '
        Me.mnuEstimatedSpecsModify.Name = "mnuEstimatedSpecsModify"
        resources.ApplyResources(Me.mnuEstimatedSpecsModify, "mnuEstimatedSpecsModify")
        '
        'mnuEstimatedSpecsModifyGravity
        '
        Me.mnuEstimatedSpecsModifyGravity.Name = "mnuEstimatedSpecsModifyGravity"
        resources.ApplyResources(Me.mnuEstimatedSpecsModifyGravity, "mnuEstimatedSpecsModifyGravity")
        '
        'mnuEstimatedSpecsAddBottom
        '
        Me.mnuEstimatedSpecsAddBottom.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuEstimatedSpecsAddBottomNew, Me.mnuEstimatedSpecsAddBottomWork, Me.mnuEstimatedSpecsAddBottomArticle})
        Me.mnuEstimatedSpecsAddBottom.Name = "mnuEstimatedSpecsAddBottom"
        resources.ApplyResources(Me.mnuEstimatedSpecsAddBottom, "mnuEstimatedSpecsAddBottom")
        '
        'mnuEstimatedSpecsAddBottomNew
        '
        Me.mnuEstimatedSpecsAddBottomNew.Name = "mnuEstimatedSpecsAddBottomNew"
        resources.ApplyResources(Me.mnuEstimatedSpecsAddBottomNew, "mnuEstimatedSpecsAddBottomNew")
        '
        'mnuEstimatedSpecsAddBottomWork
        '
        resources.ApplyResources(Me.mnuEstimatedSpecsAddBottomWork, "mnuEstimatedSpecsAddBottomWork")
        Me.mnuEstimatedSpecsAddBottomWork.Name = "mnuEstimatedSpecsAddBottomWork"
        '
        'mnuEstimatedSpecsAddBottomArticle
        '
        resources.ApplyResources(Me.mnuEstimatedSpecsAddBottomArticle, "mnuEstimatedSpecsAddBottomArticle")
        Me.mnuEstimatedSpecsAddBottomArticle.Name = "mnuEstimatedSpecsAddBottomArticle"
        '
        'mnuEstimatedSpecsAddUnder
        '
        Me.mnuEstimatedSpecsAddUnder.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuEstimatedSpecsAddUnderNew, Me.mnuEstimatedSpecsAddUnderWork, Me.mnuEstimatedSpecsAddUnderArticle})
        Me.mnuEstimatedSpecsAddUnder.Name = "mnuEstimatedSpecsAddUnder"
        resources.ApplyResources(Me.mnuEstimatedSpecsAddUnder, "mnuEstimatedSpecsAddUnder")
        '
        'mnuEstimatedSpecsAddUnderNew
        '
        Me.mnuEstimatedSpecsAddUnderNew.Name = "mnuEstimatedSpecsAddUnderNew"
        resources.ApplyResources(Me.mnuEstimatedSpecsAddUnderNew, "mnuEstimatedSpecsAddUnderNew")
        '
        'mnuEstimatedSpecsAddUnderWork
        '
        resources.ApplyResources(Me.mnuEstimatedSpecsAddUnderWork, "mnuEstimatedSpecsAddUnderWork")
        Me.mnuEstimatedSpecsAddUnderWork.Name = "mnuEstimatedSpecsAddUnderWork"
        '
        'mnuEstimatedSpecsAddUnderArticle
        '
        resources.ApplyResources(Me.mnuEstimatedSpecsAddUnderArticle, "mnuEstimatedSpecsAddUnderArticle")
        Me.mnuEstimatedSpecsAddUnderArticle.Name = "mnuEstimatedSpecsAddUnderArticle"
        '
        'mnuEstimatedSpecsDuplicate
        '
        Me.mnuEstimatedSpecsDuplicate.Name = "mnuEstimatedSpecsDuplicate"
        resources.ApplyResources(Me.mnuEstimatedSpecsDuplicate, "mnuEstimatedSpecsDuplicate")
        '
        'mnuEstimatedSpecsShift
        '
        Me.mnuEstimatedSpecsShift.Name = "mnuEstimatedSpecsShift"
        resources.ApplyResources(Me.mnuEstimatedSpecsShift, "mnuEstimatedSpecsShift")
        '
        'mnuEstimatedSpecsRemove
        '
        Me.mnuEstimatedSpecsRemove.Name = "mnuEstimatedSpecsRemove"
        resources.ApplyResources(Me.mnuEstimatedSpecsRemove, "mnuEstimatedSpecsRemove")
        '
        'mnuRecodify
        '
        Me.mnuRecodify.Name = "mnuRecodify"
        resources.ApplyResources(Me.mnuRecodify, "mnuRecodify")
        '
        'mnuEstimatedSpecsSep3
        '
        Me.mnuEstimatedSpecsSep3.Name = "mnuEstimatedSpecsSep3"
        resources.ApplyResources(Me.mnuEstimatedSpecsSep3, "mnuEstimatedSpecsSep3")
        '
        'mnuEstimatedSpecsGenerate
        '
        Me.mnuEstimatedSpecsGenerate.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuEstimatedSpecsGeneratePDF, Me.mnuEstimatedSpecsGenerateSep1, Me.mnuEstimatedSpecsGenerateODS, Me.mnuEstimatedSpecsGenerateDEV})
        Me.mnuEstimatedSpecsGenerate.Name = "mnuEstimatedSpecsGenerate"
        resources.ApplyResources(Me.mnuEstimatedSpecsGenerate, "mnuEstimatedSpecsGenerate")
        '
        'mnuEstimatedSpecsGeneratePDF
        '
        Me.mnuEstimatedSpecsGeneratePDF.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuEstimatedSpecsGeneratePDFEmpty})
        Me.mnuEstimatedSpecsGeneratePDF.Name = "mnuEstimatedSpecsGeneratePDF"
        resources.ApplyResources(Me.mnuEstimatedSpecsGeneratePDF, "mnuEstimatedSpecsGeneratePDF")
        '
        'mnuEstimatedSpecsGeneratePDFEmpty
        '
        resources.ApplyResources(Me.mnuEstimatedSpecsGeneratePDFEmpty, "mnuEstimatedSpecsGeneratePDFEmpty")
        Me.mnuEstimatedSpecsGeneratePDFEmpty.Name = "mnuEstimatedSpecsGeneratePDFEmpty"
        '
        'mnuEstimatedSpecsGenerateSep1
        '
        Me.mnuEstimatedSpecsGenerateSep1.Name = "mnuEstimatedSpecsGenerateSep1"
        resources.ApplyResources(Me.mnuEstimatedSpecsGenerateSep1, "mnuEstimatedSpecsGenerateSep1")
        '
        'mnuEstimatedSpecsGenerateODS
        '
        Me.mnuEstimatedSpecsGenerateODS.Name = "mnuEstimatedSpecsGenerateODS"
        resources.ApplyResources(Me.mnuEstimatedSpecsGenerateODS, "mnuEstimatedSpecsGenerateODS")
        '
        'mnuEstimatedSpecsGenerateDEV
        '
        Me.mnuEstimatedSpecsGenerateDEV.Name = "mnuEstimatedSpecsGenerateDEV"
        resources.ApplyResources(Me.mnuEstimatedSpecsGenerateDEV, "mnuEstimatedSpecsGenerateDEV")
        '
        'mnuEstimatedSpecsSep4
        '
        Me.mnuEstimatedSpecsSep4.Name = "mnuEstimatedSpecsSep4"
        resources.ApplyResources(Me.mnuEstimatedSpecsSep4, "mnuEstimatedSpecsSep4")
        '
        'mnuEstimatedSpecsSelectInto
        '
        Me.mnuEstimatedSpecsSelectInto.Name = "mnuEstimatedSpecsSelectInto"
        resources.ApplyResources(Me.mnuEstimatedSpecsSelectInto, "mnuEstimatedSpecsSelectInto")
        '
        'mnuEstimatedSpecsSelectAll
        '
        Me.mnuEstimatedSpecsSelectAll.Name = "mnuEstimatedSpecsSelectAll"
        resources.ApplyResources(Me.mnuEstimatedSpecsSelectAll, "mnuEstimatedSpecsSelectAll")
        '
        'mnuEstimatedSpecsSelectByParameters
        '
        Me.mnuEstimatedSpecsSelectByParameters.Name = "mnuEstimatedSpecsSelectByParameters"
        resources.ApplyResources(Me.mnuEstimatedSpecsSelectByParameters, "mnuEstimatedSpecsSelectByParameters")
        '
        'mnuEstimatedSpecsUnselectAll
        '
        resources.ApplyResources(Me.mnuEstimatedSpecsUnselectAll, "mnuEstimatedSpecsUnselectAll")
        Me.mnuEstimatedSpecsUnselectAll.Name = "mnuEstimatedSpecsUnselectAll"
        '
        'mnuEstimatedSpecsUnselectByParameters
        '
        resources.ApplyResources(Me.mnuEstimatedSpecsUnselectByParameters, "mnuEstimatedSpecsUnselectByParameters")
        Me.mnuEstimatedSpecsUnselectByParameters.Name = "mnuEstimatedSpecsUnselectByParameters"
        '
        'mnuEstimatedSpecsSep5
        '
        Me.mnuEstimatedSpecsSep5.Name = "mnuEstimatedSpecsSep5"
        resources.ApplyResources(Me.mnuEstimatedSpecsSep5, "mnuEstimatedSpecsSep5")
        '
        'mnuBatchAllocation
        '
        Me.mnuBatchAllocation.Name = "mnuBatchAllocation"
        resources.ApplyResources(Me.mnuBatchAllocation, "mnuBatchAllocation")
        '
        'tsMain
        '
        resources.ApplyResources(Me.tsMain, "tsMain")
        Me.tsMain.GripMargin = New System.Windows.Forms.Padding(0)
        Me.tsMain.ImageScalingSize = New System.Drawing.Size(30, 28)
        Me.tsMain.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btGenerality, Me.btQuantitative, Me.btLocations, Me.btEstimatedSpecs, Me.btArticles, Me.btBuildingContract, Me.btTechnicalSpecification, Me.btContractors, Me.btDimensions, Me.btVATs})
        Me.tsMain.Name = "tsMain"
        '
        'btGenerality
        '
        Me.btGenerality.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btGenerality, "btGenerality")
        Me.btGenerality.Image = My.Resources.Resources.Tool_Generalities
        Me.btGenerality.Name = "btGenerality"
        '
        'btQuantitative
        '
        Me.btQuantitative.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btQuantitative, "btQuantitative")
        Me.btQuantitative.Image = My.Resources.Resources.Tool_Quantities
        Me.btQuantitative.Name = "btQuantitative"
        '
        'btLocations
        '
        Me.btLocations.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btLocations, "btLocations")
        Me.btLocations.Image = My.Resources.Resources.Tool_Locations
        Me.btLocations.Name = "btLocations"
        '
        'btEstimatedSpecs
        '
        Me.btEstimatedSpecs.Checked = True
        Me.btEstimatedSpecs.CheckOnClick = True
        Me.btEstimatedSpecs.CheckState = System.Windows.Forms.CheckState.Checked
        Me.btEstimatedSpecs.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btEstimatedSpecs, "btEstimatedSpecs")
        Me.btEstimatedSpecs.Image = My.Resources.Resources.Tool_Works
        Me.btEstimatedSpecs.Name = "btEstimatedSpecs"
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
        resources.ApplyResources(Me.btModify, "btModify")
        Me.btModify.Image = My.Resources.Resources.Tool_Modify
        Me.btModify.Name = "btModify"
        '
        'btAddSameLevel
        '
        Me.btAddSameLevel.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btAddSameLevel, "btAddSameLevel")
        Me.btAddSameLevel.Image = My.Resources.Resources.Tool_AddSameLevel
        Me.btAddSameLevel.Name = "btAddSameLevel"
        '
        'btAddUnder
        '
        Me.btAddUnder.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btAddUnder, "btAddUnder")
        Me.btAddUnder.Image = My.Resources.Resources.Tool_AddUnder
        Me.btAddUnder.Name = "btAddUnder"
        '
        'btDuplicate
        '
        Me.btDuplicate.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btDuplicate, "btDuplicate")
        Me.btDuplicate.Image = My.Resources.Resources.Tool_Duplicate
        Me.btDuplicate.Name = "btDuplicate"
        '
        'btShift
        '
        Me.btShift.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btShift, "btShift")
        Me.btShift.Image = My.Resources.Resources.Tool_Shift
        Me.btShift.Name = "btShift"
        '
        'btRemove
        '
        Me.btRemove.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btRemove, "btRemove")
        Me.btRemove.Image = My.Resources.Resources.Tool_Delete
        Me.btRemove.Name = "btRemove"
        '
        'btSelectAll
        '
        Me.btSelectAll.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btSelectAll, "btSelectAll")
        Me.btSelectAll.Image = My.Resources.Resources.Tool_SelectAll
        Me.btSelectAll.Name = "btSelectAll"
        '
        'btSelectByParameters
        '
        Me.btSelectByParameters.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btSelectByParameters, "btSelectByParameters")
        Me.btSelectByParameters.Image = My.Resources.Resources.Tool_SelectByParameters
        Me.btSelectByParameters.Name = "btSelectByParameters"
        '
        'btUnselectAll
        '
        Me.btUnselectAll.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btUnselectAll, "btUnselectAll")
        Me.btUnselectAll.Image = My.Resources.Resources.Tool_UnselectAll
        Me.btUnselectAll.Name = "btUnselectAll"
        '
        'btUnselectByParameters
        '
        Me.btUnselectByParameters.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.btUnselectByParameters, "btUnselectByParameters")
        Me.btUnselectByParameters.Image = My.Resources.Resources.Tool_UnselectByParameters
        Me.btUnselectByParameters.Name = "btUnselectByParameters"
        '
        'SaleInterface
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.tscContainer)
        Me.Name = "SaleInterface"
        Me.tscContainer.BottomToolStripPanel.ResumeLayout(False)
        Me.tscContainer.BottomToolStripPanel.PerformLayout()
        Me.tscContainer.ContentPanel.ResumeLayout(False)
        Me.tscContainer.ContentPanel.PerformLayout()
        Me.tscContainer.LeftToolStripPanel.ResumeLayout(False)
        Me.tscContainer.LeftToolStripPanel.PerformLayout()
        Me.tscContainer.ResumeLayout(False)
        Me.tscContainer.PerformLayout()
        Me.tsBottom.ResumeLayout(False)
        Me.tsBottom.PerformLayout()
        Me.mnuLocations.ResumeLayout(False)
        Me.mnuQuantitative.ResumeLayout(False)
        Me.mnuUserParameters.ResumeLayout(False)
        Me.mnuVATS.ResumeLayout(False)
        Me.mnuDimension.ResumeLayout(False)
        Me.mnuContractor.ResumeLayout(False)
        Me.mnuArticle.ResumeLayout(False)
        Me.mnuTechnicalSpecification.ResumeLayout(False)
        Me.mnuBuildingContract.ResumeLayout(False)
        Me.mnuEstimatedSpecs.ResumeLayout(False)
        Me.tsMain.ResumeLayout(False)
        Me.tsMain.PerformLayout()
        Me.tsActions.ResumeLayout(False)
        Me.tsActions.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
End Class
