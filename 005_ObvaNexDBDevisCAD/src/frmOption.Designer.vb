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
        components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmOption))
        Me.txtSeparatorArticle = New System.Windows.Forms.TextBox()
        Me.lblArticle = New System.Windows.Forms.Label()
        Me.txtSeparatorBuildingContract = New System.Windows.Forms.TextBox()
        Me.lblBuildingContract = New System.Windows.Forms.Label()
        Me.txtSeparatorTechnicalSpecification = New System.Windows.Forms.TextBox()
        Me.lblTechnicalSpecification = New System.Windows.Forms.Label()
        Me.txtSeparatorContractor = New System.Windows.Forms.TextBox()
        Me.lblContractor = New System.Windows.Forms.Label()
        Me.lblFile = New System.Windows.Forms.Label()
        Me.txtFile = New System.Windows.Forms.TextBox()
        Me.btChangeFile = New System.Windows.Forms.Button()
        Me.numArroundQuantity = New System.Windows.Forms.NumericUpDown()
        Me.lblArroundQty = New System.Windows.Forms.Label()
        Me.numArroundRate = New System.Windows.Forms.NumericUpDown()
        Me.lblArroundRate = New System.Windows.Forms.Label()
        Me.chkAutoResizeArticle = New System.Windows.Forms.CheckBox()
        Me.chkAutoResizeBuildingContract = New System.Windows.Forms.CheckBox()
        Me.chkAutoResizeTechnicalSpecification = New System.Windows.Forms.CheckBox()
        Me.chkAutoResizeContractor = New System.Windows.Forms.CheckBox()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.tbConnection = New System.Windows.Forms.TabPage()
        Me.rbSQL = New System.Windows.Forms.RadioButton()
        Me.rbAccess = New System.Windows.Forms.RadioButton()
        Me.tlpConnection = New System.Windows.Forms.TableLayoutPanel()
        Me.lblUsername = New System.Windows.Forms.Label()
        Me.txtPWD = New System.Windows.Forms.TextBox()
        Me.lblPWD = New System.Windows.Forms.Label()
        Me.txtUsername = New System.Windows.Forms.TextBox()
        Me.hGbAccess = New System.Windows.Forms.GroupBox()
        Me.btNew = New System.Windows.Forms.Button()
        Me.hBtErase = New System.Windows.Forms.Button()
        Me.txtSecurityFile = New System.Windows.Forms.TextBox()
        Me.btChangeSecurityFile = New System.Windows.Forms.Button()
        Me.lblSecurityFile = New System.Windows.Forms.Label()
        Me.hGbSQL = New System.Windows.Forms.GroupBox()
        Me.tlpSQL = New System.Windows.Forms.TableLayoutPanel()
        Me.lblServer = New System.Windows.Forms.Label()
        Me.txtServer = New System.Windows.Forms.TextBox()
        Me.txtDatabase = New System.Windows.Forms.TextBox()
        Me.lblDatabase = New System.Windows.Forms.Label()
        Me.chkRememberPWD = New System.Windows.Forms.CheckBox()
        Me.tbFormat = New System.Windows.Forms.TabPage()
        Me.tlpFormat = New System.Windows.Forms.TableLayoutPanel()
        Me.lblWork = New System.Windows.Forms.Label()
        Me.txtSeparatorWork = New System.Windows.Forms.TextBox()
        Me.txtFormatWork = New ObvaNex.Library.TextFormat()
        Me.txtFormatTechnicalSpecification = New ObvaNex.Library.TextFormat()
        Me.txtFormatBuildingContract = New ObvaNex.Library.TextFormat()
        Me.txtFormatArticle = New ObvaNex.Library.TextFormat()
        Me.chkAutoResizeWork = New System.Windows.Forms.CheckBox()
        Me.lblArroundPrice = New System.Windows.Forms.Label()
        Me.lblSymbolePrice = New System.Windows.Forms.Label()
        Me.numArrounPrice = New System.Windows.Forms.NumericUpDown()
        Me.hTxtSymbolePrice = New System.Windows.Forms.TextBox()
        Me.txtFormatContractor = New ObvaNex.Library.TextFormat()
        Me.chkOutlook = New System.Windows.Forms.CheckBox()
        Me.chkUseCodeFormatOfLibrary = New System.Windows.Forms.CheckBox()
        Me.btSave = New System.Windows.Forms.Button()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        CType(Me.numArroundQuantity, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numArroundRate, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabControl1.SuspendLayout()
        Me.tbConnection.SuspendLayout()
        Me.tlpConnection.SuspendLayout()
        Me.hGbAccess.SuspendLayout()
        Me.hGbSQL.SuspendLayout()
        Me.tlpSQL.SuspendLayout()
        Me.tbFormat.SuspendLayout()
        Me.tlpFormat.SuspendLayout()
        CType(Me.numArrounPrice, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btOK
        '
        resources.ApplyResources(Me.btOK, "btOK")
        '
        'btCancel
        '
        resources.ApplyResources(Me.btCancel, "btCancel")
        '
        'txtSeparatorArticle
        '
        resources.ApplyResources(Me.txtSeparatorArticle, "txtSeparatorArticle")
        Me.txtSeparatorArticle.Name = "txtSeparatorArticle"
        '
        'lblArticle
        '
        resources.ApplyResources(Me.lblArticle, "lblArticle")
        Me.lblArticle.Name = "lblArticle"
        '
        'txtSeparatorBuildingContract
        '
        resources.ApplyResources(Me.txtSeparatorBuildingContract, "txtSeparatorBuildingContract")
        Me.txtSeparatorBuildingContract.Name = "txtSeparatorBuildingContract"
        '
        'lblBuildingContract
        '
        resources.ApplyResources(Me.lblBuildingContract, "lblBuildingContract")
        Me.lblBuildingContract.Name = "lblBuildingContract"
        '
        'txtSeparatorTechnicalSpecification
        '
        resources.ApplyResources(Me.txtSeparatorTechnicalSpecification, "txtSeparatorTechnicalSpecification")
        Me.txtSeparatorTechnicalSpecification.Name = "txtSeparatorTechnicalSpecification"
        '
        'lblTechnicalSpecification
        '
        resources.ApplyResources(Me.lblTechnicalSpecification, "lblTechnicalSpecification")
        Me.lblTechnicalSpecification.Name = "lblTechnicalSpecification"
        '
        'txtSeparatorContractor
        '
        resources.ApplyResources(Me.txtSeparatorContractor, "txtSeparatorContractor")
        Me.txtSeparatorContractor.Name = "txtSeparatorContractor"
        '
        'lblContractor
        '
        resources.ApplyResources(Me.lblContractor, "lblContractor")
        Me.lblContractor.Name = "lblContractor"
        '
        'lblFile
        '
        resources.ApplyResources(Me.lblFile, "lblFile")
        Me.lblFile.Name = "lblFile"
        '
        'txtFile
        '
        resources.ApplyResources(Me.txtFile, "txtFile")
        Me.txtFile.Name = "txtFile"
        Me.txtFile.ReadOnly = True
        '
        'btChangeFile
        '
        resources.ApplyResources(Me.btChangeFile, "btChangeFile")
        Me.btChangeFile.Name = "btChangeFile"
        Me.btChangeFile.UseVisualStyleBackColor = True
        '
        'numArroundQuantity
        '
        resources.ApplyResources(Me.numArroundQuantity, "numArroundQuantity")
        Me.numArroundQuantity.Maximum = New Decimal(New Integer() {8, 0, 0, 0})
        Me.numArroundQuantity.Name = "numArroundQuantity"
        Me.numArroundQuantity.Value = New Decimal(New Integer() {2, 0, 0, 0})
        '
        'lblArroundQty
        '
        resources.ApplyResources(Me.lblArroundQty, "lblArroundQty")
        Me.lblArroundQty.Name = "lblArroundQty"
        '
        'numArroundRate
        '
        resources.ApplyResources(Me.numArroundRate, "numArroundRate")
        Me.numArroundRate.Maximum = New Decimal(New Integer() {8, 0, 0, 0})
        Me.numArroundRate.Name = "numArroundRate"
        Me.numArroundRate.Value = New Decimal(New Integer() {6, 0, 0, 0})
        '
        'lblArroundRate
        '
        resources.ApplyResources(Me.lblArroundRate, "lblArroundRate")
        Me.lblArroundRate.Name = "lblArroundRate"
        '
        'chkAutoResizeArticle
        '
        resources.ApplyResources(Me.chkAutoResizeArticle, "chkAutoResizeArticle")
        Me.chkAutoResizeArticle.Name = "chkAutoResizeArticle"
        Me.chkAutoResizeArticle.UseVisualStyleBackColor = True
        '
        'chkAutoResizeBuildingContract
        '
        resources.ApplyResources(Me.chkAutoResizeBuildingContract, "chkAutoResizeBuildingContract")
        Me.chkAutoResizeBuildingContract.Name = "chkAutoResizeBuildingContract"
        Me.chkAutoResizeBuildingContract.UseVisualStyleBackColor = True
        '
        'chkAutoResizeTechnicalSpecification
        '
        resources.ApplyResources(Me.chkAutoResizeTechnicalSpecification, "chkAutoResizeTechnicalSpecification")
        Me.chkAutoResizeTechnicalSpecification.Name = "chkAutoResizeTechnicalSpecification"
        Me.chkAutoResizeTechnicalSpecification.UseVisualStyleBackColor = True
        '
        'chkAutoResizeContractor
        '
        resources.ApplyResources(Me.chkAutoResizeContractor, "chkAutoResizeContractor")
        Me.chkAutoResizeContractor.Name = "chkAutoResizeContractor"
        Me.chkAutoResizeContractor.UseVisualStyleBackColor = True
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.tbConnection)
        Me.TabControl1.Controls.Add(Me.tbFormat)
        resources.ApplyResources(Me.TabControl1, "TabControl1")
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        '
        'tbConnection
        '
        Me.tbConnection.Controls.Add(Me.rbSQL)
        Me.tbConnection.Controls.Add(Me.rbAccess)
        Me.tbConnection.Controls.Add(Me.tlpConnection)
        resources.ApplyResources(Me.tbConnection, "tbConnection")
        Me.tbConnection.Name = "tbConnection"
        Me.tbConnection.UseVisualStyleBackColor = True
        '
        'rbSQL
        '
        resources.ApplyResources(Me.rbSQL, "rbSQL")
        Me.rbSQL.BackColor = System.Drawing.Color.Transparent
        Me.rbSQL.Name = "rbSQL"
        Me.rbSQL.UseVisualStyleBackColor = False
        '
        'rbAccess
        '
        resources.ApplyResources(Me.rbAccess, "rbAccess")
        Me.rbAccess.BackColor = System.Drawing.Color.Transparent
        Me.rbAccess.Checked = True
        Me.rbAccess.Name = "rbAccess"
        Me.rbAccess.TabStop = True
        Me.rbAccess.UseVisualStyleBackColor = False
        '
        'tlpConnection
        '
        resources.ApplyResources(Me.tlpConnection, "tlpConnection")
        Me.tlpConnection.Controls.Add(Me.lblUsername, 0, 2)
        Me.tlpConnection.Controls.Add(Me.txtPWD, 1, 3)
        Me.tlpConnection.Controls.Add(Me.lblPWD, 0, 3)
        Me.tlpConnection.Controls.Add(Me.txtUsername, 1, 2)
        Me.tlpConnection.Controls.Add(Me.hGbAccess, 0, 0)
        Me.tlpConnection.Controls.Add(Me.hGbSQL, 0, 1)
        Me.tlpConnection.Controls.Add(Me.chkRememberPWD, 1, 4)
        Me.tlpConnection.Name = "tlpConnection"
        '
        'lblUsername
        '
        resources.ApplyResources(Me.lblUsername, "lblUsername")
        Me.lblUsername.Name = "lblUsername"
        '
        'txtPWD
        '
        resources.ApplyResources(Me.txtPWD, "txtPWD")
        Me.txtPWD.Name = "txtPWD"
        Me.txtPWD.ShortcutsEnabled = False
        Me.txtPWD.UseSystemPasswordChar = True
        '
        'lblPWD
        '
        resources.ApplyResources(Me.lblPWD, "lblPWD")
        Me.lblPWD.Name = "lblPWD"
        '
        'txtUsername
        '
        resources.ApplyResources(Me.txtUsername, "txtUsername")
        Me.txtUsername.Name = "txtUsername"
        '
        'hGbAccess
        '
        Me.tlpConnection.SetColumnSpan(Me.hGbAccess, 2)
        Me.hGbAccess.Controls.Add(Me.btNew)
        Me.hGbAccess.Controls.Add(Me.hBtErase)
        Me.hGbAccess.Controls.Add(Me.txtSecurityFile)
        Me.hGbAccess.Controls.Add(Me.btChangeSecurityFile)
        Me.hGbAccess.Controls.Add(Me.lblSecurityFile)
        Me.hGbAccess.Controls.Add(Me.txtFile)
        Me.hGbAccess.Controls.Add(Me.btChangeFile)
        Me.hGbAccess.Controls.Add(Me.lblFile)
        resources.ApplyResources(Me.hGbAccess, "hGbAccess")
        Me.hGbAccess.Name = "hGbAccess"
        Me.hGbAccess.TabStop = False
        '
        'btNew
        '
        resources.ApplyResources(Me.btNew, "btNew")
        Me.btNew.Image = My.Resources.Resources.new_image
        Me.btNew.Name = "btNew"
        Me.btNew.UseVisualStyleBackColor = True
        '
        'hBtErase
        '
        resources.ApplyResources(Me.hBtErase, "hBtErase")
        Me.hBtErase.Image = My.Resources.Resources.erase_image
        Me.hBtErase.Name = "hBtErase"
        Me.hBtErase.UseVisualStyleBackColor = True
        '
        'txtSecurityFile
        '
        resources.ApplyResources(Me.txtSecurityFile, "txtSecurityFile")
        Me.txtSecurityFile.Name = "txtSecurityFile"
        Me.txtSecurityFile.ReadOnly = True
        '
        'btChangeSecurityFile
        '
        resources.ApplyResources(Me.btChangeSecurityFile, "btChangeSecurityFile")
        Me.btChangeSecurityFile.Name = "btChangeSecurityFile"
        Me.btChangeSecurityFile.UseVisualStyleBackColor = True
        '
        'lblSecurityFile
        '
        resources.ApplyResources(Me.lblSecurityFile, "lblSecurityFile")
        Me.lblSecurityFile.Name = "lblSecurityFile"
        '
        'hGbSQL
        '
        Me.tlpConnection.SetColumnSpan(Me.hGbSQL, 2)
        Me.hGbSQL.Controls.Add(Me.tlpSQL)
        resources.ApplyResources(Me.hGbSQL, "hGbSQL")
        Me.hGbSQL.Name = "hGbSQL"
        Me.hGbSQL.TabStop = False
        '
        'tlpSQL
        '
        resources.ApplyResources(Me.tlpSQL, "tlpSQL")
        Me.tlpSQL.Controls.Add(Me.lblServer, 0, 0)
        Me.tlpSQL.Controls.Add(Me.txtServer, 1, 0)
        Me.tlpSQL.Controls.Add(Me.txtDatabase, 1, 1)
        Me.tlpSQL.Controls.Add(Me.lblDatabase, 0, 1)
        Me.tlpSQL.Name = "tlpSQL"
        '
        'lblServer
        '
        resources.ApplyResources(Me.lblServer, "lblServer")
        Me.lblServer.Name = "lblServer"
        '
        'txtServer
        '
        resources.ApplyResources(Me.txtServer, "txtServer")
        Me.txtServer.Name = "txtServer"
        Me.ToolTip1.SetToolTip(Me.txtServer, resources.GetString("txtServer.ToolTip"))
        '
        'txtDatabase
        '
        resources.ApplyResources(Me.txtDatabase, "txtDatabase")
        Me.txtDatabase.Name = "txtDatabase"
        '
        'lblDatabase
        '
        resources.ApplyResources(Me.lblDatabase, "lblDatabase")
        Me.lblDatabase.Name = "lblDatabase"
        '
        'chkRememberPWD
        '
        resources.ApplyResources(Me.chkRememberPWD, "chkRememberPWD")
        Me.chkRememberPWD.Name = "chkRememberPWD"
        Me.chkRememberPWD.UseVisualStyleBackColor = True
        '
        'tbFormat
        '
        Me.tbFormat.Controls.Add(Me.tlpFormat)
        resources.ApplyResources(Me.tbFormat, "tbFormat")
        Me.tbFormat.Name = "tbFormat"
        Me.tbFormat.UseVisualStyleBackColor = True
        '
        'tlpFormat
        '
        resources.ApplyResources(Me.tlpFormat, "tlpFormat")
        Me.tlpFormat.Controls.Add(Me.lblWork, 0, 0)
        Me.tlpFormat.Controls.Add(Me.lblArticle, 0, 1)
        Me.tlpFormat.Controls.Add(Me.txtSeparatorWork, 1, 0)
        Me.tlpFormat.Controls.Add(Me.txtFormatWork, 2, 0)
        Me.tlpFormat.Controls.Add(Me.txtFormatTechnicalSpecification, 2, 3)
        Me.tlpFormat.Controls.Add(Me.txtFormatBuildingContract, 2, 2)
        Me.tlpFormat.Controls.Add(Me.txtFormatArticle, 2, 1)
        Me.tlpFormat.Controls.Add(Me.lblBuildingContract, 0, 2)
        Me.tlpFormat.Controls.Add(Me.lblTechnicalSpecification, 0, 3)
        Me.tlpFormat.Controls.Add(Me.txtSeparatorArticle, 1, 1)
        Me.tlpFormat.Controls.Add(Me.txtSeparatorBuildingContract, 1, 2)
        Me.tlpFormat.Controls.Add(Me.txtSeparatorTechnicalSpecification, 1, 3)
        Me.tlpFormat.Controls.Add(Me.lblArroundQty, 0, 6)
        Me.tlpFormat.Controls.Add(Me.numArroundQuantity, 1, 6)
        Me.tlpFormat.Controls.Add(Me.chkAutoResizeWork, 3, 0)
        Me.tlpFormat.Controls.Add(Me.chkAutoResizeArticle, 3, 1)
        Me.tlpFormat.Controls.Add(Me.chkAutoResizeBuildingContract, 3, 2)
        Me.tlpFormat.Controls.Add(Me.chkAutoResizeTechnicalSpecification, 3, 3)
        Me.tlpFormat.Controls.Add(Me.numArroundRate, 3, 6)
        Me.tlpFormat.Controls.Add(Me.lblArroundRate, 2, 6)
        Me.tlpFormat.Controls.Add(Me.lblArroundPrice, 0, 7)
        Me.tlpFormat.Controls.Add(Me.lblSymbolePrice, 2, 7)
        Me.tlpFormat.Controls.Add(Me.numArrounPrice, 1, 7)
        Me.tlpFormat.Controls.Add(Me.hTxtSymbolePrice, 3, 7)
        Me.tlpFormat.Controls.Add(Me.lblContractor, 0, 5)
        Me.tlpFormat.Controls.Add(Me.txtSeparatorContractor, 1, 5)
        Me.tlpFormat.Controls.Add(Me.txtFormatContractor, 2, 5)
        Me.tlpFormat.Controls.Add(Me.chkAutoResizeContractor, 3, 5)
        Me.tlpFormat.Controls.Add(Me.chkOutlook, 0, 4)
        Me.tlpFormat.Controls.Add(Me.chkUseCodeFormatOfLibrary, 0, 8)
        Me.tlpFormat.Controls.Add(Me.btSave, 0, 9)
        Me.tlpFormat.Name = "tlpFormat"
        '
        'lblWork
        '
        resources.ApplyResources(Me.lblWork, "lblWork")
        Me.lblWork.Name = "lblWork"
        '
        'txtSeparatorWork
        '
        resources.ApplyResources(Me.txtSeparatorWork, "txtSeparatorWork")
        Me.txtSeparatorWork.Name = "txtSeparatorWork"
        '
        'txtFormatWork
        '
        resources.ApplyResources(Me.txtFormatWork, "txtFormatWork")
        Me.txtFormatWork.Name = "txtFormatWork"
        Me.txtFormatWork.Separator = "."
        '
        'txtFormatTechnicalSpecification
        '
        resources.ApplyResources(Me.txtFormatTechnicalSpecification, "txtFormatTechnicalSpecification")
        Me.txtFormatTechnicalSpecification.Name = "txtFormatTechnicalSpecification"
        Me.txtFormatTechnicalSpecification.Separator = "."
        '
        'txtFormatBuildingContract
        '
        resources.ApplyResources(Me.txtFormatBuildingContract, "txtFormatBuildingContract")
        Me.txtFormatBuildingContract.Name = "txtFormatBuildingContract"
        Me.txtFormatBuildingContract.Separator = "."
        '
        'txtFormatArticle
        '
        resources.ApplyResources(Me.txtFormatArticle, "txtFormatArticle")
        Me.txtFormatArticle.Name = "txtFormatArticle"
        Me.txtFormatArticle.Separator = "."
        '
        'chkAutoResizeWork
        '
        resources.ApplyResources(Me.chkAutoResizeWork, "chkAutoResizeWork")
        Me.chkAutoResizeWork.Name = "chkAutoResizeWork"
        Me.chkAutoResizeWork.UseVisualStyleBackColor = True
        '
        'lblArroundPrice
        '
        resources.ApplyResources(Me.lblArroundPrice, "lblArroundPrice")
        Me.lblArroundPrice.Name = "lblArroundPrice"
        '
        'lblSymbolePrice
        '
        resources.ApplyResources(Me.lblSymbolePrice, "lblSymbolePrice")
        Me.lblSymbolePrice.Name = "lblSymbolePrice"
        '
        'numArrounPrice
        '
        resources.ApplyResources(Me.numArrounPrice, "numArrounPrice")
        Me.numArrounPrice.Maximum = New Decimal(New Integer() {8, 0, 0, 0})
        Me.numArrounPrice.Name = "numArrounPrice"
        Me.numArrounPrice.Value = New Decimal(New Integer() {2, 0, 0, 0})
        '
        'hTxtSymbolePrice
        '
        resources.ApplyResources(Me.hTxtSymbolePrice, "hTxtSymbolePrice")
        Me.hTxtSymbolePrice.Name = "hTxtSymbolePrice"
        '
        'txtFormatContractor
        '
        resources.ApplyResources(Me.txtFormatContractor, "txtFormatContractor")
        Me.txtFormatContractor.Name = "txtFormatContractor"
        Me.txtFormatContractor.Separator = "."
        '
        'chkOutlook
        '
        resources.ApplyResources(Me.chkOutlook, "chkOutlook")
        Me.chkOutlook.Name = "chkOutlook"
        Me.chkOutlook.UseVisualStyleBackColor = True
        '
        'chkUseCodeFormatOfLibrary
        '
        resources.ApplyResources(Me.chkUseCodeFormatOfLibrary, "chkUseCodeFormatOfLibrary")
        Me.tlpFormat.SetColumnSpan(Me.chkUseCodeFormatOfLibrary, 4)
        Me.chkUseCodeFormatOfLibrary.Name = "chkUseCodeFormatOfLibrary"
        Me.chkUseCodeFormatOfLibrary.UseVisualStyleBackColor = True
        '
        'btSave
        '
        resources.ApplyResources(Me.btSave, "btSave")
        Me.btSave.Name = "btSave"
        Me.btSave.UseVisualStyleBackColor = True
        '
        'frmOption
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.TabControl1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
        Me.Name = "frmOption"
        Me.SavePositionAndDimensions = ObvaNex.Library.frmIFORM.SavePositionAndDimension.ChangeSizeOnly
        Me.ShowInTaskbar = False
        Me.Controls.SetChildIndex(Me.TabControl1, 0)
        CType(Me.numArroundQuantity, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numArroundRate, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabControl1.ResumeLayout(False)
        Me.tbConnection.ResumeLayout(False)
        Me.tbConnection.PerformLayout()
        Me.tlpConnection.ResumeLayout(False)
        Me.tlpConnection.PerformLayout()
        Me.hGbAccess.ResumeLayout(False)
        Me.hGbAccess.PerformLayout()
        Me.hGbSQL.ResumeLayout(False)
        Me.tlpSQL.ResumeLayout(False)
        Me.tlpSQL.PerformLayout()
        Me.tbFormat.ResumeLayout(False)
        Me.tlpFormat.ResumeLayout(False)
        Me.tlpFormat.PerformLayout()
        CType(Me.numArrounPrice, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents txtFormatArticle As ObvaNex.Library.TextFormat
    Friend WithEvents txtSeparatorArticle As System.Windows.Forms.TextBox
    Friend WithEvents lblArticle As System.Windows.Forms.Label
    Friend WithEvents txtFormatBuildingContract As ObvaNex.Library.TextFormat
    Friend WithEvents txtSeparatorBuildingContract As System.Windows.Forms.TextBox
    Friend WithEvents lblBuildingContract As System.Windows.Forms.Label
    Friend WithEvents txtFormatTechnicalSpecification As ObvaNex.Library.TextFormat
    Friend WithEvents txtSeparatorTechnicalSpecification As System.Windows.Forms.TextBox
    Friend WithEvents lblTechnicalSpecification As System.Windows.Forms.Label
    Friend WithEvents txtFormatContractor As ObvaNex.Library.TextFormat
    Friend WithEvents txtSeparatorContractor As System.Windows.Forms.TextBox
    Friend WithEvents lblContractor As System.Windows.Forms.Label
    Friend WithEvents lblFile As System.Windows.Forms.Label
    Friend WithEvents txtFile As System.Windows.Forms.TextBox
    Friend WithEvents btChangeFile As System.Windows.Forms.Button
    Friend WithEvents numArroundQuantity As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblArroundQty As System.Windows.Forms.Label
    Friend WithEvents numArroundRate As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblArroundRate As System.Windows.Forms.Label
    Friend WithEvents chkAutoResizeArticle As System.Windows.Forms.CheckBox
    Friend WithEvents chkAutoResizeBuildingContract As System.Windows.Forms.CheckBox
    Friend WithEvents chkAutoResizeTechnicalSpecification As System.Windows.Forms.CheckBox
    Friend WithEvents chkAutoResizeContractor As System.Windows.Forms.CheckBox
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents tbConnection As System.Windows.Forms.TabPage
    Friend WithEvents tbFormat As System.Windows.Forms.TabPage
    Friend WithEvents tlpFormat As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents tlpConnection As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents hGbAccess As System.Windows.Forms.GroupBox
    Friend WithEvents hGbSQL As System.Windows.Forms.GroupBox
    Friend WithEvents rbSQL As System.Windows.Forms.RadioButton
    Friend WithEvents rbAccess As System.Windows.Forms.RadioButton
    Friend WithEvents tlpSQL As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents lblServer As System.Windows.Forms.Label
    Friend WithEvents txtServer As System.Windows.Forms.TextBox
    Friend WithEvents txtDatabase As System.Windows.Forms.TextBox
    Friend WithEvents lblDatabase As System.Windows.Forms.Label
    Friend WithEvents lblWork As System.Windows.Forms.Label
    Friend WithEvents txtSeparatorWork As System.Windows.Forms.TextBox
    Friend WithEvents txtFormatWork As ObvaNex.Library.TextFormat
    Friend WithEvents lblSymbolePrice As System.Windows.Forms.Label
    Friend WithEvents lblArroundPrice As System.Windows.Forms.Label
    Friend WithEvents numArrounPrice As System.Windows.Forms.NumericUpDown
    Friend WithEvents chkAutoResizeWork As System.Windows.Forms.CheckBox
    Friend WithEvents hTxtSymbolePrice As System.Windows.Forms.TextBox
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents txtUsername As System.Windows.Forms.TextBox
    Friend WithEvents txtPWD As System.Windows.Forms.TextBox
    Friend WithEvents lblUsername As System.Windows.Forms.Label
    Friend WithEvents lblPWD As System.Windows.Forms.Label
    Friend WithEvents txtSecurityFile As System.Windows.Forms.TextBox
    Friend WithEvents btChangeSecurityFile As System.Windows.Forms.Button
    Friend WithEvents lblSecurityFile As System.Windows.Forms.Label
    Friend WithEvents chkOutlook As System.Windows.Forms.CheckBox
    Friend WithEvents chkRememberPWD As System.Windows.Forms.CheckBox
    Friend WithEvents hBtErase As System.Windows.Forms.Button
    Friend WithEvents chkUseCodeFormatOfLibrary As System.Windows.Forms.CheckBox
    Friend WithEvents btNew As System.Windows.Forms.Button
    Friend WithEvents btSave As System.Windows.Forms.Button

End Class
