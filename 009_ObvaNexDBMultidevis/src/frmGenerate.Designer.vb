<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmGenerate
    Inherits ObvaNex.Library.frmIOkCancel

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmGenerate))
        Me.cmbDevis = New System.Windows.Forms.ComboBox()
        Me.lblQuotation = New System.Windows.Forms.Label()
        Me.cmbClient = New System.Windows.Forms.ComboBox()
        Me.lblClient = New System.Windows.Forms.Label()
        Me.chkCreateChapters = New System.Windows.Forms.CheckBox()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.chkSelectionOnly = New System.Windows.Forms.CheckBox()
        Me.SuspendLayout()
        '
        'cmbDevis
        '
        resources.ApplyResources(Me.cmbDevis, "cmbDevis")
        Me.cmbDevis.FormattingEnabled = True
        Me.cmbDevis.Name = "cmbDevis"
        Me.ToolTip1.SetToolTip(Me.cmbDevis, resources.GetString("cmbDevis.ToolTip"))
        '
        'lblQuotation
        '
        resources.ApplyResources(Me.lblQuotation, "lblQuotation")
        Me.lblQuotation.Name = "lblQuotation"
        '
        'cmbClient
        '
        resources.ApplyResources(Me.cmbClient, "cmbClient")
        Me.cmbClient.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbClient.FormattingEnabled = True
        Me.cmbClient.Name = "cmbClient"
        Me.ToolTip1.SetToolTip(Me.cmbClient, resources.GetString("cmbClient.ToolTip"))
        '
        'lblClient
        '
        resources.ApplyResources(Me.lblClient, "lblClient")
        Me.lblClient.Name = "lblClient"
        '
        'chkCreateChapters
        '
        resources.ApplyResources(Me.chkCreateChapters, "chkCreateChapters")
        Me.chkCreateChapters.Checked = True
        Me.chkCreateChapters.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkCreateChapters.Name = "chkCreateChapters"
        Me.ToolTip1.SetToolTip(Me.chkCreateChapters, resources.GetString("chkCreateChapters.ToolTip"))
        Me.chkCreateChapters.UseVisualStyleBackColor = True
        '
        'chkSelectionOnly
        '
        resources.ApplyResources(Me.chkSelectionOnly, "chkSelectionOnly")
        Me.chkSelectionOnly.Name = "chkSelectionOnly"
        Me.chkSelectionOnly.UseVisualStyleBackColor = True
        '
        'frmGenerate
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.chkSelectionOnly)
        Me.Controls.Add(Me.chkCreateChapters)
        Me.Controls.Add(Me.lblClient)
        Me.Controls.Add(Me.cmbClient)
        Me.Controls.Add(Me.lblQuotation)
        Me.Controls.Add(Me.cmbDevis)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
        Me.Name = "frmGenerate"
        Me.SavePositionAndDimensions = ObvaNex.Library.frmIFORM.SavePositionAndDimension.X_Y_WIDTH_HEIGHT
        Me.ShowInTaskbar = False
        Me.Controls.SetChildIndex(Me.cmbDevis, 0)
        Me.Controls.SetChildIndex(Me.lblQuotation, 0)
        Me.Controls.SetChildIndex(Me.cmbClient, 0)
        Me.Controls.SetChildIndex(Me.lblClient, 0)
        Me.Controls.SetChildIndex(Me.chkCreateChapters, 0)
        Me.Controls.SetChildIndex(Me.chkSelectionOnly, 0)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents cmbDevis As System.Windows.Forms.ComboBox
    Friend WithEvents lblQuotation As System.Windows.Forms.Label
    Friend WithEvents cmbClient As System.Windows.Forms.ComboBox
    Friend WithEvents lblClient As System.Windows.Forms.Label
    Friend WithEvents chkCreateChapters As System.Windows.Forms.CheckBox
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents chkSelectionOnly As System.Windows.Forms.CheckBox
End Class
