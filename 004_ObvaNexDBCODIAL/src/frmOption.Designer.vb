<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmOption
    Inherits ObvaNex.Library.frmIOkCancel

    'Form remplace la méthode Dispose pour nettoyer la liste des composants.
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

    'Requise par le Concepteur Windows Form
    Private components As System.ComponentModel.IContainer

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmOption))
        Me.txtProgramFolder = New System.Windows.Forms.TextBox()
        Me.btChangeFolder = New System.Windows.Forms.Button()
        Me.lblProgramFolder = New System.Windows.Forms.Label()
        Me.lstDataFolder = New System.Windows.Forms.ListBox()
        Me.lblDataFolder = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'txtProgramFolder
        '
        resources.ApplyResources(Me.txtProgramFolder, "txtProgramFolder")
        Me.txtProgramFolder.Name = "txtProgramFolder"
        Me.txtProgramFolder.ReadOnly = True
        '
        'btChangeFolder
        '
        resources.ApplyResources(Me.btChangeFolder, "btChangeFolder")
        Me.btChangeFolder.Name = "btChangeFolder"
        Me.btChangeFolder.UseVisualStyleBackColor = True
        '
        'lblProgramFolder
        '
        resources.ApplyResources(Me.lblProgramFolder, "lblProgramFolder")
        Me.lblProgramFolder.Name = "lblProgramFolder"
        '
        'lstDataFolder
        '
        resources.ApplyResources(Me.lstDataFolder, "lstDataFolder")
        Me.lstDataFolder.FormattingEnabled = True
        Me.lstDataFolder.Name = "lstDataFolder"
        '
        'lblDataFolder
        '
        resources.ApplyResources(Me.lblDataFolder, "lblDataFolder")
        Me.lblDataFolder.Name = "lblDataFolder"
        '
        'frmOption
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.lblDataFolder)
        Me.Controls.Add(Me.lstDataFolder)
        Me.Controls.Add(Me.lblProgramFolder)
        Me.Controls.Add(Me.btChangeFolder)
        Me.Controls.Add(Me.txtProgramFolder)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
        Me.Name = "frmOption"
        Me.SavePositionAndDimensions = ObvaNex.Library.frmIFORM.SavePositionAndDimension.Position
        Me.ShowInTaskbar = False
        Me.Controls.SetChildIndex(Me.txtProgramFolder, 0)
        Me.Controls.SetChildIndex(Me.btChangeFolder, 0)
        Me.Controls.SetChildIndex(Me.lblProgramFolder, 0)
        Me.Controls.SetChildIndex(Me.lstDataFolder, 0)
        Me.Controls.SetChildIndex(Me.lblDataFolder, 0)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtProgramFolder As System.Windows.Forms.TextBox
    Friend WithEvents btChangeFolder As System.Windows.Forms.Button
    Friend WithEvents lblProgramFolder As System.Windows.Forms.Label
    Friend WithEvents lstDataFolder As System.Windows.Forms.ListBox
    Friend WithEvents lblDataFolder As System.Windows.Forms.Label
End Class
