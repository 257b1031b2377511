<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmOption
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmOption))
        Me.lblFolder = New System.Windows.Forms.Label()
        Me.txtDataFolder = New System.Windows.Forms.TextBox()
        Me.btChangeFolder = New System.Windows.Forms.Button()
        Me.chkImportArticleFamilies = New System.Windows.Forms.CheckBox()
        Me.SuspendLayout()
        '
        'lblFolder
        '
        resources.ApplyResources(Me.lblFolder, "lblFolder")
        Me.lblFolder.Name = "lblFolder"
        '
        'txtDataFolder
        '
        resources.ApplyResources(Me.txtDataFolder, "txtDataFolder")
        Me.txtDataFolder.Name = "txtDataFolder"
        Me.txtDataFolder.ReadOnly = True
        '
        'btChangeFolder
        '
        resources.ApplyResources(Me.btChangeFolder, "btChangeFolder")
        Me.btChangeFolder.Name = "btChangeFolder"
        Me.btChangeFolder.UseVisualStyleBackColor = True
        '
        'chkImportArticleFamilies
        '
        resources.ApplyResources(Me.chkImportArticleFamilies, "chkImportArticleFamilies")
        Me.chkImportArticleFamilies.Name = "chkImportArticleFamilies"
        Me.chkImportArticleFamilies.UseVisualStyleBackColor = True
        '
        'frmOption
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.chkImportArticleFamilies)
        Me.Controls.Add(Me.btChangeFolder)
        Me.Controls.Add(Me.txtDataFolder)
        Me.Controls.Add(Me.lblFolder)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
        Me.Name = "frmOption"
        Me.SavePositionAndDimensions = ObvaNex.Library.frmIFORM.SavePositionAndDimension.LocationAndSize
        Me.ShowInTaskbar = False
        Me.Controls.SetChildIndex(Me.lblFolder, 0)
        Me.Controls.SetChildIndex(Me.txtDataFolder, 0)
        Me.Controls.SetChildIndex(Me.btChangeFolder, 0)
        Me.Controls.SetChildIndex(Me.chkImportArticleFamilies, 0)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblFolder As System.Windows.Forms.Label
    Friend WithEvents txtDataFolder As System.Windows.Forms.TextBox
    Friend WithEvents btChangeFolder As System.Windows.Forms.Button
    Friend WithEvents chkImportArticleFamilies As System.Windows.Forms.CheckBox
End Class
