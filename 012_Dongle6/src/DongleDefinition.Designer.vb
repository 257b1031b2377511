<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DongleDefinition
    Inherits System.Windows.Forms.Form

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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DongleDefinition))
        Me.lblSerial = New System.Windows.Forms.Label
        Me.cmbSerial = New System.Windows.Forms.ComboBox
        Me.btnRead = New System.Windows.Forms.Button
        Me.btnProgram = New System.Windows.Forms.Button
        Me.grpKey = New System.Windows.Forms.GroupBox
        Me.lblTV1 = New System.Windows.Forms.Label
        Me.LblV1 = New System.Windows.Forms.Label
        Me.lblTV2 = New System.Windows.Forms.Label
        Me.LblV2 = New System.Windows.Forms.Label
        Me.lblTV3 = New System.Windows.Forms.Label
        Me.LblV3 = New System.Windows.Forms.Label
        Me.lblTV4 = New System.Windows.Forms.Label
        Me.LblV4 = New System.Windows.Forms.Label
        Me.lblTV5 = New System.Windows.Forms.Label
        Me.LblV5 = New System.Windows.Forms.Label
        Me.lblTV6 = New System.Windows.Forms.Label
        Me.LblV6 = New System.Windows.Forms.Label
        Me.grpProducts = New System.Windows.Forms.GroupBox
        Me.lblTVersion = New System.Windows.Forms.Label
        Me.lblTModule = New System.Windows.Forms.Label
        Me.lblTDev = New System.Windows.Forms.Label
        Me.LblVerDev = New System.Windows.Forms.Label
        Me.LblModDev = New System.Windows.Forms.Label
        Me.lblTKutch = New System.Windows.Forms.Label
        Me.LblVerKutch = New System.Windows.Forms.Label
        Me.LblModKutch = New System.Windows.Forms.Label
        Me.lblTConv = New System.Windows.Forms.Label
        Me.LblVerConv = New System.Windows.Forms.Label
        Me.LblModConv = New System.Windows.Forms.Label
        Me.lblTAPC = New System.Windows.Forms.Label
        Me.LblVerAPC = New System.Windows.Forms.Label
        Me.LblModAPC = New System.Windows.Forms.Label
        Me.lblTMinute3D = New System.Windows.Forms.Label
        Me.LblVerMinute3D = New System.Windows.Forms.Label
        Me.LblModMinute3D = New System.Windows.Forms.Label
        Me.lblTS3D = New System.Windows.Forms.Label
        Me.LblVerS3D = New System.Windows.Forms.Label
        Me.LblModS3D = New System.Windows.Forms.Label
        Me.grpOptions = New System.Windows.Forms.GroupBox
        Me.lblTLanguage = New System.Windows.Forms.Label
        Me.lblLanguage = New System.Windows.Forms.Label
        Me.lblTAPJViewver = New System.Windows.Forms.Label
        Me.lblAPJViewver = New System.Windows.Forms.Label
        Me.lblTBanner = New System.Windows.Forms.Label
        Me.lblBanner = New System.Windows.Forms.Label
        Me.lblTRedway = New System.Windows.Forms.Label
        Me.lblRedway = New System.Windows.Forms.Label
        Me.lblTList = New System.Windows.Forms.Label
        Me.lblList = New System.Windows.Forms.Label
        Me.lblTRenovation = New System.Windows.Forms.Label
        Me.lblRenovation = New System.Windows.Forms.Label
        Me.lblTCompatibility = New System.Windows.Forms.Label
        Me.lblCompatibility = New System.Windows.Forms.Label
        Me.lblTTerrain = New System.Windows.Forms.Label
        Me.lblTerrain = New System.Windows.Forms.Label
        Me.lblTArchiWIZARD = New System.Windows.Forms.Label
        Me.lblArchiWIZARD = New System.Windows.Forms.Label
        Me.grpCode = New System.Windows.Forms.GroupBox
        Me.lblTCodeFunc = New System.Windows.Forms.Label
        Me.txtCodeFunc = New System.Windows.Forms.TextBox
        Me.lblTCodeValue = New System.Windows.Forms.Label
        Me.txtCodeValue = New System.Windows.Forms.TextBox
        Me.btnApplyCode = New System.Windows.Forms.Button
        Me.lblMessage = New System.Windows.Forms.Label
        Me.CmbMM = New System.Windows.Forms.ComboBox
        Me.cmbKK = New System.Windows.Forms.ComboBox
        Me.cmbCC = New System.Windows.Forms.ComboBox
        Me.cmbAA = New System.Windows.Forms.ComboBox
        Me.cmbMinut3D_2 = New System.Windows.Forms.ComboBox
        Me.cmbMinut = New System.Windows.Forms.ComboBox
        Me.cmbSS = New System.Windows.Forms.ComboBox
        Me.cmbLimitLanguage = New System.Windows.Forms.ComboBox
        Me.rbAPJViewver = New System.Windows.Forms.RadioButton
        Me.rbAPJViewver2 = New System.Windows.Forms.RadioButton
        Me.rbBanner = New System.Windows.Forms.RadioButton
        Me.rbBanner2 = New System.Windows.Forms.RadioButton
        Me.rbBanner3 = New System.Windows.Forms.RadioButton
        Me.grpKey.SuspendLayout()
        Me.grpProducts.SuspendLayout()
        Me.grpOptions.SuspendLayout()
        Me.grpCode.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblSerial
        '
        resources.ApplyResources(Me.lblSerial, "lblSerial")
        Me.lblSerial.Name = "lblSerial"
        '
        'cmbSerial
        '
        resources.ApplyResources(Me.cmbSerial, "cmbSerial")
        Me.cmbSerial.Name = "cmbSerial"
        '
        'btnRead
        '
        resources.ApplyResources(Me.btnRead, "btnRead")
        Me.btnRead.Name = "btnRead"
        Me.btnRead.UseVisualStyleBackColor = True
        '
        'btnProgram
        '
        resources.ApplyResources(Me.btnProgram, "btnProgram")
        Me.btnProgram.Name = "btnProgram"
        Me.btnProgram.UseVisualStyleBackColor = True
        '
        'grpKey
        '
        Me.grpKey.Controls.Add(Me.lblTV1)
        Me.grpKey.Controls.Add(Me.LblV1)
        Me.grpKey.Controls.Add(Me.lblTV2)
        Me.grpKey.Controls.Add(Me.LblV2)
        Me.grpKey.Controls.Add(Me.lblTV3)
        Me.grpKey.Controls.Add(Me.LblV3)
        Me.grpKey.Controls.Add(Me.lblTV4)
        Me.grpKey.Controls.Add(Me.LblV4)
        Me.grpKey.Controls.Add(Me.lblTV5)
        Me.grpKey.Controls.Add(Me.LblV5)
        Me.grpKey.Controls.Add(Me.lblTV6)
        Me.grpKey.Controls.Add(Me.LblV6)
        resources.ApplyResources(Me.grpKey, "grpKey")
        Me.grpKey.Name = "grpKey"
        Me.grpKey.TabStop = False
        '
        'lblTV1
        '
        resources.ApplyResources(Me.lblTV1, "lblTV1")
        Me.lblTV1.Name = "lblTV1"
        '
        'LblV1
        '
        resources.ApplyResources(Me.LblV1, "LblV1")
        Me.LblV1.Name = "LblV1"
        '
        'lblTV2
        '
        resources.ApplyResources(Me.lblTV2, "lblTV2")
        Me.lblTV2.Name = "lblTV2"
        '
        'LblV2
        '
        resources.ApplyResources(Me.LblV2, "LblV2")
        Me.LblV2.Name = "LblV2"
        '
        'lblTV3
        '
        resources.ApplyResources(Me.lblTV3, "lblTV3")
        Me.lblTV3.Name = "lblTV3"
        '
        'LblV3
        '
        resources.ApplyResources(Me.LblV3, "LblV3")
        Me.LblV3.Name = "LblV3"
        '
        'lblTV4
        '
        resources.ApplyResources(Me.lblTV4, "lblTV4")
        Me.lblTV4.Name = "lblTV4"
        '
        'LblV4
        '
        resources.ApplyResources(Me.LblV4, "LblV4")
        Me.LblV4.Name = "LblV4"
        '
        'lblTV5
        '
        resources.ApplyResources(Me.lblTV5, "lblTV5")
        Me.lblTV5.Name = "lblTV5"
        '
        'LblV5
        '
        resources.ApplyResources(Me.LblV5, "LblV5")
        Me.LblV5.Name = "LblV5"
        '
        'lblTV6
        '
        resources.ApplyResources(Me.lblTV6, "lblTV6")
        Me.lblTV6.Name = "lblTV6"
        '
        'LblV6
        '
        resources.ApplyResources(Me.LblV6, "LblV6")
        Me.LblV6.Name = "LblV6"
        '
        'grpProducts
        '
        Me.grpProducts.Controls.Add(Me.lblTVersion)
        Me.grpProducts.Controls.Add(Me.lblTModule)
        Me.grpProducts.Controls.Add(Me.lblTDev)
        Me.grpProducts.Controls.Add(Me.LblVerDev)
        Me.grpProducts.Controls.Add(Me.LblModDev)
        Me.grpProducts.Controls.Add(Me.lblTKutch)
        Me.grpProducts.Controls.Add(Me.LblVerKutch)
        Me.grpProducts.Controls.Add(Me.LblModKutch)
        Me.grpProducts.Controls.Add(Me.lblTConv)
        Me.grpProducts.Controls.Add(Me.LblVerConv)
        Me.grpProducts.Controls.Add(Me.LblModConv)
        Me.grpProducts.Controls.Add(Me.lblTAPC)
        Me.grpProducts.Controls.Add(Me.LblVerAPC)
        Me.grpProducts.Controls.Add(Me.LblModAPC)
        Me.grpProducts.Controls.Add(Me.lblTMinute3D)
        Me.grpProducts.Controls.Add(Me.LblVerMinute3D)
        Me.grpProducts.Controls.Add(Me.LblModMinute3D)
        Me.grpProducts.Controls.Add(Me.lblTS3D)
        Me.grpProducts.Controls.Add(Me.LblVerS3D)
        Me.grpProducts.Controls.Add(Me.LblModS3D)
        resources.ApplyResources(Me.grpProducts, "grpProducts")
        Me.grpProducts.Name = "grpProducts"
        Me.grpProducts.TabStop = False
        '
        'lblTVersion
        '
        resources.ApplyResources(Me.lblTVersion, "lblTVersion")
        Me.lblTVersion.Name = "lblTVersion"
        '
        'lblTModule
        '
        resources.ApplyResources(Me.lblTModule, "lblTModule")
        Me.lblTModule.Name = "lblTModule"
        '
        'lblTDev
        '
        resources.ApplyResources(Me.lblTDev, "lblTDev")
        Me.lblTDev.Name = "lblTDev"
        '
        'LblVerDev
        '
        resources.ApplyResources(Me.LblVerDev, "LblVerDev")
        Me.LblVerDev.Name = "LblVerDev"
        '
        'LblModDev
        '
        resources.ApplyResources(Me.LblModDev, "LblModDev")
        Me.LblModDev.Name = "LblModDev"
        '
        'lblTKutch
        '
        resources.ApplyResources(Me.lblTKutch, "lblTKutch")
        Me.lblTKutch.Name = "lblTKutch"
        '
        'LblVerKutch
        '
        resources.ApplyResources(Me.LblVerKutch, "LblVerKutch")
        Me.LblVerKutch.Name = "LblVerKutch"
        '
        'LblModKutch
        '
        resources.ApplyResources(Me.LblModKutch, "LblModKutch")
        Me.LblModKutch.Name = "LblModKutch"
        '
        'lblTConv
        '
        resources.ApplyResources(Me.lblTConv, "lblTConv")
        Me.lblTConv.Name = "lblTConv"
        '
        'LblVerConv
        '
        resources.ApplyResources(Me.LblVerConv, "LblVerConv")
        Me.LblVerConv.Name = "LblVerConv"
        '
        'LblModConv
        '
        resources.ApplyResources(Me.LblModConv, "LblModConv")
        Me.LblModConv.Name = "LblModConv"
        '
        'lblTAPC
        '
        resources.ApplyResources(Me.lblTAPC, "lblTAPC")
        Me.lblTAPC.Name = "lblTAPC"
        '
        'LblVerAPC
        '
        resources.ApplyResources(Me.LblVerAPC, "LblVerAPC")
        Me.LblVerAPC.Name = "LblVerAPC"
        '
        'LblModAPC
        '
        resources.ApplyResources(Me.LblModAPC, "LblModAPC")
        Me.LblModAPC.Name = "LblModAPC"
        '
        'lblTMinute3D
        '
        resources.ApplyResources(Me.lblTMinute3D, "lblTMinute3D")
        Me.lblTMinute3D.Name = "lblTMinute3D"
        '
        'LblVerMinute3D
        '
        resources.ApplyResources(Me.LblVerMinute3D, "LblVerMinute3D")
        Me.LblVerMinute3D.Name = "LblVerMinute3D"
        '
        'LblModMinute3D
        '
        resources.ApplyResources(Me.LblModMinute3D, "LblModMinute3D")
        Me.LblModMinute3D.Name = "LblModMinute3D"
        '
        'lblTS3D
        '
        resources.ApplyResources(Me.lblTS3D, "lblTS3D")
        Me.lblTS3D.Name = "lblTS3D"
        '
        'LblVerS3D
        '
        resources.ApplyResources(Me.LblVerS3D, "LblVerS3D")
        Me.LblVerS3D.Name = "LblVerS3D"
        '
        'LblModS3D
        '
        resources.ApplyResources(Me.LblModS3D, "LblModS3D")
        Me.LblModS3D.Name = "LblModS3D"
        '
        'grpOptions
        '
        Me.grpOptions.Controls.Add(Me.lblTLanguage)
        Me.grpOptions.Controls.Add(Me.lblLanguage)
        Me.grpOptions.Controls.Add(Me.lblTAPJViewver)
        Me.grpOptions.Controls.Add(Me.lblAPJViewver)
        Me.grpOptions.Controls.Add(Me.lblTBanner)
        Me.grpOptions.Controls.Add(Me.lblBanner)
        Me.grpOptions.Controls.Add(Me.lblTRedway)
        Me.grpOptions.Controls.Add(Me.lblRedway)
        Me.grpOptions.Controls.Add(Me.lblTList)
        Me.grpOptions.Controls.Add(Me.lblList)
        Me.grpOptions.Controls.Add(Me.lblTRenovation)
        Me.grpOptions.Controls.Add(Me.lblRenovation)
        Me.grpOptions.Controls.Add(Me.lblTCompatibility)
        Me.grpOptions.Controls.Add(Me.lblCompatibility)
        Me.grpOptions.Controls.Add(Me.lblTTerrain)
        Me.grpOptions.Controls.Add(Me.lblTerrain)
        Me.grpOptions.Controls.Add(Me.lblTArchiWIZARD)
        Me.grpOptions.Controls.Add(Me.lblArchiWIZARD)
        resources.ApplyResources(Me.grpOptions, "grpOptions")
        Me.grpOptions.Name = "grpOptions"
        Me.grpOptions.TabStop = False
        '
        'lblTLanguage
        '
        resources.ApplyResources(Me.lblTLanguage, "lblTLanguage")
        Me.lblTLanguage.Name = "lblTLanguage"
        '
        'lblLanguage
        '
        resources.ApplyResources(Me.lblLanguage, "lblLanguage")
        Me.lblLanguage.Name = "lblLanguage"
        '
        'lblTAPJViewver
        '
        resources.ApplyResources(Me.lblTAPJViewver, "lblTAPJViewver")
        Me.lblTAPJViewver.Name = "lblTAPJViewver"
        '
        'lblAPJViewver
        '
        resources.ApplyResources(Me.lblAPJViewver, "lblAPJViewver")
        Me.lblAPJViewver.Name = "lblAPJViewver"
        '
        'lblTBanner
        '
        resources.ApplyResources(Me.lblTBanner, "lblTBanner")
        Me.lblTBanner.Name = "lblTBanner"
        '
        'lblBanner
        '
        resources.ApplyResources(Me.lblBanner, "lblBanner")
        Me.lblBanner.Name = "lblBanner"
        '
        'lblTRedway
        '
        resources.ApplyResources(Me.lblTRedway, "lblTRedway")
        Me.lblTRedway.Name = "lblTRedway"
        '
        'lblRedway
        '
        resources.ApplyResources(Me.lblRedway, "lblRedway")
        Me.lblRedway.Name = "lblRedway"
        '
        'lblTList
        '
        resources.ApplyResources(Me.lblTList, "lblTList")
        Me.lblTList.Name = "lblTList"
        '
        'lblList
        '
        resources.ApplyResources(Me.lblList, "lblList")
        Me.lblList.Name = "lblList"
        '
        'lblTRenovation
        '
        resources.ApplyResources(Me.lblTRenovation, "lblTRenovation")
        Me.lblTRenovation.Name = "lblTRenovation"
        '
        'lblRenovation
        '
        resources.ApplyResources(Me.lblRenovation, "lblRenovation")
        Me.lblRenovation.Name = "lblRenovation"
        '
        'lblTCompatibility
        '
        resources.ApplyResources(Me.lblTCompatibility, "lblTCompatibility")
        Me.lblTCompatibility.Name = "lblTCompatibility"
        '
        'lblCompatibility
        '
        resources.ApplyResources(Me.lblCompatibility, "lblCompatibility")
        Me.lblCompatibility.Name = "lblCompatibility"
        '
        'lblTTerrain
        '
        resources.ApplyResources(Me.lblTTerrain, "lblTTerrain")
        Me.lblTTerrain.Name = "lblTTerrain"
        '
        'lblTerrain
        '
        resources.ApplyResources(Me.lblTerrain, "lblTerrain")
        Me.lblTerrain.Name = "lblTerrain"
        '
        'lblTArchiWIZARD
        '
        resources.ApplyResources(Me.lblTArchiWIZARD, "lblTArchiWIZARD")
        Me.lblTArchiWIZARD.Name = "lblTArchiWIZARD"
        '
        'lblArchiWIZARD
        '
        resources.ApplyResources(Me.lblArchiWIZARD, "lblArchiWIZARD")
        Me.lblArchiWIZARD.Name = "lblArchiWIZARD"
        '
        'grpCode
        '
        Me.grpCode.Controls.Add(Me.lblTCodeFunc)
        Me.grpCode.Controls.Add(Me.txtCodeFunc)
        Me.grpCode.Controls.Add(Me.lblTCodeValue)
        Me.grpCode.Controls.Add(Me.txtCodeValue)
        Me.grpCode.Controls.Add(Me.btnApplyCode)
        resources.ApplyResources(Me.grpCode, "grpCode")
        Me.grpCode.Name = "grpCode"
        Me.grpCode.TabStop = False
        '
        'lblTCodeFunc
        '
        resources.ApplyResources(Me.lblTCodeFunc, "lblTCodeFunc")
        Me.lblTCodeFunc.Name = "lblTCodeFunc"
        '
        'txtCodeFunc
        '
        resources.ApplyResources(Me.txtCodeFunc, "txtCodeFunc")
        Me.txtCodeFunc.Name = "txtCodeFunc"
        Me.txtCodeFunc.MaxLength = 4
        '
        'lblTCodeValue
        '
        resources.ApplyResources(Me.lblTCodeValue, "lblTCodeValue")
        Me.lblTCodeValue.Name = "lblTCodeValue"
        '
        'txtCodeValue
        '
        resources.ApplyResources(Me.txtCodeValue, "txtCodeValue")
        Me.txtCodeValue.Name = "txtCodeValue"
        Me.txtCodeValue.MaxLength = 16
        '
        'btnApplyCode
        '
        resources.ApplyResources(Me.btnApplyCode, "btnApplyCode")
        Me.btnApplyCode.Name = "btnApplyCode"
        Me.btnApplyCode.UseVisualStyleBackColor = True
        '
        'lblMessage
        '
        resources.ApplyResources(Me.lblMessage, "lblMessage")
        Me.lblMessage.Name = "lblMessage"
        '
        'CmbMM
        '
        Me.CmbMM.Name = "CmbMM"
        Me.CmbMM.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CmbMM.Items.AddRange(New Object() {"-", "Full", "Lite", "Education"})
        Me.CmbMM.Visible = False
        '
        'cmbKK
        '
        Me.cmbKK.Name = "cmbKK"
        Me.cmbKK.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbKK.Items.AddRange(New Object() {"-", "Lite", "Full", "Lite Charpente", "Basic", "Lite Photo", "Lite Charpente Photo", "Basic Photo", "Basic Charpente", "Basic Charpente Photo"})
        Me.cmbKK.Visible = False
        '
        'cmbCC
        '
        Me.cmbCC.Name = "cmbCC"
        Me.cmbCC.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbCC.Items.AddRange(New Object() {"-", "Full"})
        Me.cmbCC.Visible = False
        '
        'cmbAA
        '
        Me.cmbAA.Name = "cmbAA"
        Me.cmbAA.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbAA.Items.AddRange(New Object() {"-", "Full", "Revendeur", "Education", "Render", "Lite Color", "Lite Metre", "Lite", "Draft Metre Export 3D DWG", "Draft Metre", "Draft Export 3D DWG", "Draft", "S2D Metre", "S2D", "KutchCAD", "Minute3D", "First Edition", "KutchCAD Lite"})
        Me.cmbAA.Visible = False
        '
        'cmbMinut3D_2
        '
        Me.cmbMinut3D_2.Name = "cmbMinut3D_2"
        Me.cmbMinut3D_2.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbMinut3D_2.Items.AddRange(New Object() {"-", "Full", "Revendeur", "Education", "Render", "Lite Color", "Lite Metre", "Lite", "Draft Metre Export 3D DWG", "Draft Metre", "Draft Export 3D DWG", "Draft", "S2D Metre", "S2D", "KutchCAD", "Minute3D", "First Edition", "KutchCAD Lite"})
        Me.cmbMinut3D_2.Visible = False
        '
        'cmbMinut
        '
        Me.cmbMinut.Name = "cmbMinut"
        Me.cmbMinut.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbMinut.Items.AddRange(New Object() {"-", "Lite", "Full", "Lite Charpente", "Basic", "Lite Photo", "Lite Charpente Photo", "Basic Photo", "Basic Charpente", "Basic Charpente Photo"})
        Me.cmbMinut.Visible = False
        '
        'cmbSS
        '
        Me.cmbSS.Name = "cmbSS"
        Me.cmbSS.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbSS.Items.AddRange(New Object() {"-", "Full", "Lite", "Education"})
        Me.cmbSS.Visible = False
        '
        'cmbLimitLanguage
        '
        Me.cmbLimitLanguage.Name = "cmbLimitLanguage"
        Me.cmbLimitLanguage.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbLimitLanguage.Items.AddRange(New Object() {"Any - (-1)"})
        Me.cmbLimitLanguage.Visible = False
        '
        'rbAPJViewver
        '
        resources.ApplyResources(Me.rbAPJViewver, "rbAPJViewver")
        Me.rbAPJViewver.Name = "rbAPJViewver"
        Me.rbAPJViewver.Visible = False
        '
        'rbAPJViewver2
        '
        resources.ApplyResources(Me.rbAPJViewver2, "rbAPJViewver2")
        Me.rbAPJViewver2.Name = "rbAPJViewver2"
        Me.rbAPJViewver2.Visible = False
        '
        'rbBanner
        '
        resources.ApplyResources(Me.rbBanner, "rbBanner")
        Me.rbBanner.Name = "rbBanner"
        Me.rbBanner.Visible = False
        '
        'rbBanner2
        '
        resources.ApplyResources(Me.rbBanner2, "rbBanner2")
        Me.rbBanner2.Name = "rbBanner2"
        Me.rbBanner2.Visible = False
        '
        'rbBanner3
        '
        resources.ApplyResources(Me.rbBanner3, "rbBanner3")
        Me.rbBanner3.Name = "rbBanner3"
        Me.rbBanner3.Visible = False
        '
        'DongleDefinition
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.lblSerial)
        Me.Controls.Add(Me.cmbSerial)
        Me.Controls.Add(Me.btnRead)
        Me.Controls.Add(Me.btnProgram)
        Me.Controls.Add(Me.grpKey)
        Me.Controls.Add(Me.grpProducts)
        Me.Controls.Add(Me.grpOptions)
        Me.Controls.Add(Me.grpCode)
        Me.Controls.Add(Me.lblMessage)
        Me.Controls.Add(Me.CmbMM)
        Me.Controls.Add(Me.cmbKK)
        Me.Controls.Add(Me.cmbCC)
        Me.Controls.Add(Me.cmbAA)
        Me.Controls.Add(Me.cmbMinut3D_2)
        Me.Controls.Add(Me.cmbMinut)
        Me.Controls.Add(Me.cmbSS)
        Me.Controls.Add(Me.cmbLimitLanguage)
        Me.Controls.Add(Me.rbAPJViewver)
        Me.Controls.Add(Me.rbAPJViewver2)
        Me.Controls.Add(Me.rbBanner)
        Me.Controls.Add(Me.rbBanner2)
        Me.Controls.Add(Me.rbBanner3)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "DongleDefinition"
        Me.grpKey.ResumeLayout(False)
        Me.grpProducts.ResumeLayout(False)
        Me.grpOptions.ResumeLayout(False)
        Me.grpCode.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lblSerial As System.Windows.Forms.Label
    Friend WithEvents cmbSerial As System.Windows.Forms.ComboBox
    Friend WithEvents btnRead As System.Windows.Forms.Button
    Friend WithEvents btnProgram As System.Windows.Forms.Button
    Friend WithEvents grpKey As System.Windows.Forms.GroupBox
    Friend WithEvents lblTV1 As System.Windows.Forms.Label
    Friend WithEvents LblV1 As System.Windows.Forms.Label
    Friend WithEvents lblTV2 As System.Windows.Forms.Label
    Friend WithEvents LblV2 As System.Windows.Forms.Label
    Friend WithEvents lblTV3 As System.Windows.Forms.Label
    Friend WithEvents LblV3 As System.Windows.Forms.Label
    Friend WithEvents lblTV4 As System.Windows.Forms.Label
    Friend WithEvents LblV4 As System.Windows.Forms.Label
    Friend WithEvents lblTV5 As System.Windows.Forms.Label
    Friend WithEvents LblV5 As System.Windows.Forms.Label
    Friend WithEvents lblTV6 As System.Windows.Forms.Label
    Friend WithEvents LblV6 As System.Windows.Forms.Label
    Friend WithEvents grpProducts As System.Windows.Forms.GroupBox
    Friend WithEvents lblTVersion As System.Windows.Forms.Label
    Friend WithEvents lblTModule As System.Windows.Forms.Label
    Friend WithEvents lblTDev As System.Windows.Forms.Label
    Friend WithEvents LblVerDev As System.Windows.Forms.Label
    Friend WithEvents LblModDev As System.Windows.Forms.Label
    Friend WithEvents lblTKutch As System.Windows.Forms.Label
    Friend WithEvents LblVerKutch As System.Windows.Forms.Label
    Friend WithEvents LblModKutch As System.Windows.Forms.Label
    Friend WithEvents lblTConv As System.Windows.Forms.Label
    Friend WithEvents LblVerConv As System.Windows.Forms.Label
    Friend WithEvents LblModConv As System.Windows.Forms.Label
    Friend WithEvents lblTAPC As System.Windows.Forms.Label
    Friend WithEvents LblVerAPC As System.Windows.Forms.Label
    Friend WithEvents LblModAPC As System.Windows.Forms.Label
    Friend WithEvents lblTMinute3D As System.Windows.Forms.Label
    Friend WithEvents LblVerMinute3D As System.Windows.Forms.Label
    Friend WithEvents LblModMinute3D As System.Windows.Forms.Label
    Friend WithEvents lblTS3D As System.Windows.Forms.Label
    Friend WithEvents LblVerS3D As System.Windows.Forms.Label
    Friend WithEvents LblModS3D As System.Windows.Forms.Label
    Friend WithEvents grpOptions As System.Windows.Forms.GroupBox
    Friend WithEvents lblTLanguage As System.Windows.Forms.Label
    Friend WithEvents lblLanguage As System.Windows.Forms.Label
    Friend WithEvents lblTAPJViewver As System.Windows.Forms.Label
    Friend WithEvents lblAPJViewver As System.Windows.Forms.Label
    Friend WithEvents lblTBanner As System.Windows.Forms.Label
    Friend WithEvents lblBanner As System.Windows.Forms.Label
    Friend WithEvents lblTRedway As System.Windows.Forms.Label
    Friend WithEvents lblRedway As System.Windows.Forms.Label
    Friend WithEvents lblTList As System.Windows.Forms.Label
    Friend WithEvents lblList As System.Windows.Forms.Label
    Friend WithEvents lblTRenovation As System.Windows.Forms.Label
    Friend WithEvents lblRenovation As System.Windows.Forms.Label
    Friend WithEvents lblTCompatibility As System.Windows.Forms.Label
    Friend WithEvents lblCompatibility As System.Windows.Forms.Label
    Friend WithEvents lblTTerrain As System.Windows.Forms.Label
    Friend WithEvents lblTerrain As System.Windows.Forms.Label
    Friend WithEvents lblTArchiWIZARD As System.Windows.Forms.Label
    Friend WithEvents lblArchiWIZARD As System.Windows.Forms.Label
    Friend WithEvents grpCode As System.Windows.Forms.GroupBox
    Friend WithEvents lblTCodeFunc As System.Windows.Forms.Label
    Friend WithEvents txtCodeFunc As System.Windows.Forms.TextBox
    Friend WithEvents lblTCodeValue As System.Windows.Forms.Label
    Friend WithEvents txtCodeValue As System.Windows.Forms.TextBox
    Friend WithEvents btnApplyCode As System.Windows.Forms.Button
    Friend WithEvents lblMessage As System.Windows.Forms.Label
    Friend WithEvents CmbMM As System.Windows.Forms.ComboBox
    Friend WithEvents cmbKK As System.Windows.Forms.ComboBox
    Friend WithEvents cmbCC As System.Windows.Forms.ComboBox
    Friend WithEvents cmbAA As System.Windows.Forms.ComboBox
    Friend WithEvents cmbMinut3D_2 As System.Windows.Forms.ComboBox
    Friend WithEvents cmbMinut As System.Windows.Forms.ComboBox
    Friend WithEvents cmbSS As System.Windows.Forms.ComboBox
    Friend WithEvents cmbLimitLanguage As System.Windows.Forms.ComboBox
    Friend WithEvents rbAPJViewver As System.Windows.Forms.RadioButton
    Friend WithEvents rbAPJViewver2 As System.Windows.Forms.RadioButton
    Friend WithEvents rbBanner As System.Windows.Forms.RadioButton
    Friend WithEvents rbBanner2 As System.Windows.Forms.RadioButton
    Friend WithEvents rbBanner3 As System.Windows.Forms.RadioButton
End Class
