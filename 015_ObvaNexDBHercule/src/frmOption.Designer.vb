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
        Me.txtUID = New System.Windows.Forms.TextBox()
        Me.lblName = New System.Windows.Forms.Label()
        Me.txtPWD = New System.Windows.Forms.TextBox()
        Me.lblPassword = New System.Windows.Forms.Label()
        Me.txtDataSource = New System.Windows.Forms.TextBox()
        Me.numPort = New ObvaNex.Library.NumericBox()
        Me.lblDataSource = New System.Windows.Forms.Label()
        Me.lblPort = New System.Windows.Forms.Label()
        Me.hLblMessage = New System.Windows.Forms.Label()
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
        '
        'txtUID
        '
        resources.ApplyResources(Me.txtUID, "txtUID")
        Me.txtUID.Name = "txtUID"
        '
        'lblName
        '
        resources.ApplyResources(Me.lblName, "lblName")
        Me.lblName.Name = "lblName"
        '
        'txtPWD
        '
        resources.ApplyResources(Me.txtPWD, "txtPWD")
        Me.txtPWD.Name = "txtPWD"
        '
        'lblPassword
        '
        resources.ApplyResources(Me.lblPassword, "lblPassword")
        Me.lblPassword.Name = "lblPassword"
        '
        'txtDataSource
        '
        resources.ApplyResources(Me.txtDataSource, "txtDataSource")
        Me.txtDataSource.Name = "txtDataSource"
        '
        'numPort
        '
        resources.ApplyResources(Me.numPort, "numPort")
        Me.numPort.FormatString = "#0"
        Me.numPort.Name = "numPort"
        Me.numPort.Value = 3050.0R
        '
        'lblDataSource
        '
        resources.ApplyResources(Me.lblDataSource, "lblDataSource")
        Me.lblDataSource.Name = "lblDataSource"
        '
        'lblPort
        '
        resources.ApplyResources(Me.lblPort, "lblPort")
        Me.lblPort.Name = "lblPort"
        '
        'hLblMessage
        '
        resources.ApplyResources(Me.hLblMessage, "hLblMessage")
        Me.hLblMessage.ForeColor = System.Drawing.Color.Red
        Me.hLblMessage.Name = "hLblMessage"
        '
        'frmOption
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.hLblMessage)
        Me.Controls.Add(Me.lblPort)
        Me.Controls.Add(Me.lblDataSource)
        Me.Controls.Add(Me.numPort)
        Me.Controls.Add(Me.txtDataSource)
        Me.Controls.Add(Me.lblPassword)
        Me.Controls.Add(Me.txtPWD)
        Me.Controls.Add(Me.txtUID)
        Me.Controls.Add(Me.lblName)
        Me.Controls.Add(Me.btChangeFile)
        Me.Controls.Add(Me.txtFile)
        Me.Controls.Add(Me.lblFile)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
        Me.Name = "frmOption"
        Me.SavePositionAndDimensions = ObvaNex.Library.frmIFORM.SavePositionAndDimension.All
        Me.ShowInTaskbar = False
        Me.Controls.SetChildIndex(Me.lblFile, 0)
        Me.Controls.SetChildIndex(Me.txtFile, 0)
        Me.Controls.SetChildIndex(Me.btChangeFile, 0)
        Me.Controls.SetChildIndex(Me.lblName, 0)
        Me.Controls.SetChildIndex(Me.txtUID, 0)
        Me.Controls.SetChildIndex(Me.txtPWD, 0)
        Me.Controls.SetChildIndex(Me.lblPassword, 0)
        Me.Controls.SetChildIndex(Me.txtDataSource, 0)
        Me.Controls.SetChildIndex(Me.numPort, 0)
        Me.Controls.SetChildIndex(Me.lblDataSource, 0)
        Me.Controls.SetChildIndex(Me.lblPort, 0)
        Me.Controls.SetChildIndex(Me.hLblMessage, 0)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblFile As System.Windows.Forms.Label
    Friend WithEvents btChangeFile As System.Windows.Forms.Button
    Friend WithEvents txtFile As System.Windows.Forms.TextBox
    Friend WithEvents txtUID As System.Windows.Forms.TextBox
    Friend WithEvents lblName As System.Windows.Forms.Label
    Friend WithEvents txtPWD As System.Windows.Forms.TextBox
    Friend WithEvents lblPassword As System.Windows.Forms.Label
    Friend WithEvents txtDataSource As System.Windows.Forms.TextBox
    Friend WithEvents numPort As ObvaNex.Library.NumericBox
    Friend WithEvents lblDataSource As System.Windows.Forms.Label
    Friend WithEvents lblPort As System.Windows.Forms.Label
    Friend WithEvents hLblMessage As System.Windows.Forms.Label
End Class
