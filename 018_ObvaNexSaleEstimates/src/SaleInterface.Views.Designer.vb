Partial Public Class SaleInterface
    Inherits System.Windows.Forms.UserControl

    Friend WithEvents btQuantitative As System.Windows.Forms.ToolStripButton
    Friend WithEvents btLocations As System.Windows.Forms.ToolStripButton
    Friend WithEvents cvEstimatedSpecs As Library.CollectorView
    Friend WithEvents cvArticles As Library.CollectorView
    Friend WithEvents cvTechnicalSpecification As Library.CollectorView
    Friend WithEvents cvBuildingContract As Library.CollectorView
    Friend WithEvents cvVATS As Library.CollectorView
    Friend WithEvents cvDimensions As Library.CollectorView
    Friend WithEvents cvContractors As Library.CollectorView
    Friend WithEvents txtForFocus As System.Windows.Forms.TextBox
    Friend WithEvents cvQuantitative As Library.CollectorView
    Friend WithEvents cvLocations As Library.CollectorView
    Friend WithEvents mnuQuantitative As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuQuantitativeModify As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuQuantitativeModifyGravity As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuQuantitativeSepView1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuQuantitativeAddBottom As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuQuantitativeAddUnder As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuQuantitativeDuplicate As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuQuantitativeShift As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuQuantitativeRemove As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuQuantitativeSep3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuQuantitativeSelectAll As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuQuantitativeSelectByParameters As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuQuantitativeUnselectAll As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuQuantitativeUnselectByParameters As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuLocations As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuLocationsModify As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuLocationsModifyGravity As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuLocationsSepView1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuLocationsAddBottom As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuLocationsAddUnder As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuLocationsDuplicate As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuLocationsShift As System.Windows.Forms.ToolStripMenuItem
End Class
