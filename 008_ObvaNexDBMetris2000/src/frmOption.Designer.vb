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
		Me.lblFile = New System.Windows.Forms.Label()
		Me.btChangeFile = New System.Windows.Forms.Button()
		Me.txtFile = New System.Windows.Forms.TextBox()
		Me.SuspendLayout()
		'
		'lblFile
		'
		resources.ApplyResources(Me.lblFile, "lblFile")
		Me.lblFile.Name = "lblFile"
		'
		'btChangeFile
		'
		resources.ApplyResources(Me.btChangeFile, "btChangeFile")
		Me.btChangeFile.Name = "btChangeFile"
		Me.btChangeFile.UseVisualStyleBackColor = True
		'
		'txtFile
		'
		resources.ApplyResources(Me.txtFile, "txtFile")
		Me.txtFile.Name = "txtFile"
		Me.txtFile.ReadOnly = True
		'
		'frmOption
		'
		resources.ApplyResources(Me, "$this")
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.Controls.Add(Me.btChangeFile)
		Me.Controls.Add(Me.txtFile)
		Me.Controls.Add(Me.lblFile)
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
		Me.Name = "frmOption"
		Me.SavePositionAndDimensions = ObvaNex.Library.frmIFORM.SavePositionAndDimension.CurrentUser
		Me.ShowInTaskbar = False
		Me.Controls.SetChildIndex(Me.lblFile, 0)
		Me.Controls.SetChildIndex(Me.txtFile, 0)
		Me.Controls.SetChildIndex(Me.btChangeFile, 0)
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub
	Friend WithEvents lblFile As System.Windows.Forms.Label
    Friend WithEvents btChangeFile As System.Windows.Forms.Button
    Friend WithEvents txtFile As System.Windows.Forms.TextBox

End Class
