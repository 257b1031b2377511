<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmPDFFrom
    Inherits ObvaNex.Library.frmIOkCancel

    'Form remplace la méthode Dispose pour nettoyer la liste des composants.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            mSale = Nothing
            mPDFDefine = Nothing
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Requise par le Concepteur Windows Form
    Private components As System.ComponentModel.IContainer

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmPDFFrom))
        Me.tlpPDF = New System.Windows.Forms.TableLayoutPanel()
        Me.pvPDF = New ObvaNex.Library.PDFViewForm()
        Me.lstParameters = New System.Windows.Forms.CheckedListBox()
        Me.mnuFields = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuCloseMenu = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSep1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuProperties = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSep2 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuSelectAll = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDeselectAll = New System.Windows.Forms.ToolStripMenuItem()
        Me.tlpPDF.SuspendLayout()
        Me.mnuFields.SuspendLayout()
        Me.SuspendLayout()
        '
        'tlpPDF
        '
        resources.ApplyResources(Me.tlpPDF, "tlpPDF")
        Me.tlpPDF.Controls.Add(Me.pvPDF, 1, 0)
        Me.tlpPDF.Controls.Add(Me.lstParameters, 0, 0)
        Me.tlpPDF.Name = "tlpPDF"
        '
        'pvPDF
        '
        resources.ApplyResources(Me.pvPDF, "pvPDF")
        Me.pvPDF.Name = "pvPDF"
        Me.pvPDF.PagePosition = 0
        '
        'lstParameters
        '
        Me.lstParameters.ContextMenuStrip = Me.mnuFields
        resources.ApplyResources(Me.lstParameters, "lstParameters")
        Me.lstParameters.FormattingEnabled = True
        Me.lstParameters.Name = "lstParameters"
        '
        'mnuFields
        '
        Me.mnuFields.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuCloseMenu, Me.mnuSep1, Me.mnuProperties, Me.mnuSep2, Me.mnuSelectAll, Me.mnuDeselectAll})
        Me.mnuFields.Name = "mnuFields"
        resources.ApplyResources(Me.mnuFields, "mnuFields")
        '
        'mnuCloseMenu
        '
        Me.mnuCloseMenu.Name = "mnuCloseMenu"
        resources.ApplyResources(Me.mnuCloseMenu, "mnuCloseMenu")
        '
        'mnuSep1
        '
        Me.mnuSep1.Name = "mnuSep1"
        resources.ApplyResources(Me.mnuSep1, "mnuSep1")
        '
        'mnuProperties
        '
        Me.mnuProperties.Name = "mnuProperties"
        resources.ApplyResources(Me.mnuProperties, "mnuProperties")
        '
        'mnuSep2
        '
        Me.mnuSep2.Name = "mnuSep2"
        resources.ApplyResources(Me.mnuSep2, "mnuSep2")
        '
        'mnuSelectAll
        '
        Me.mnuSelectAll.Name = "mnuSelectAll"
        resources.ApplyResources(Me.mnuSelectAll, "mnuSelectAll")
        '
        'mnuDeselectAll
        '
        Me.mnuDeselectAll.Name = "mnuDeselectAll"
        resources.ApplyResources(Me.mnuDeselectAll, "mnuDeselectAll")
        '
        'frmPDFFrom
        '
        resources.ApplyResources(Me, "$this")
        Me.Controls.Add(Me.tlpPDF)
        Me.MaximizeBox = True
        Me.MinimizeBox = True
        Me.Name = "frmPDFFrom"
        Me.ShowIcon = True
        Me.Controls.SetChildIndex(Me.tlpPDF, 0)
        Me.tlpPDF.ResumeLayout(False)
        Me.mnuFields.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents tlpPDF As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents pvPDF As ObvaNex.Library.PDFViewForm
    Friend WithEvents lstParameters As System.Windows.Forms.CheckedListBox
    Friend WithEvents mnuFields As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuSelectAll As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDeselectAll As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCloseMenu As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSep1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuProperties As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSep2 As System.Windows.Forms.ToolStripSeparator
End Class
