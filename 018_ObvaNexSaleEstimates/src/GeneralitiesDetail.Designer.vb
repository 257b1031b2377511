Partial Class GeneralitiesDetail
    Inherits System.Windows.Forms.UserControl

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(GeneralitiesDetail))
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle6 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle7 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle10 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle8 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle9 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Me.tabGeneralities = New System.Windows.Forms.TabControl
        Me.tbProject = New System.Windows.Forms.TabPage
        Me.cmbCities = New ObvaNex.Library.ListCitiesBox
        Me.tlpProject = New System.Windows.Forms.TableLayoutPanel
        Me.btAddCity = New System.Windows.Forms.Button
        Me.cmbType = New System.Windows.Forms.ComboBox
        Me.cmbCountry = New ObvaNex.Library.ComboListItemsParams
        Me.btAddCountries = New System.Windows.Forms.Button
        Me.lblCountry = New System.Windows.Forms.Label
        Me.btAddTypes = New System.Windows.Forms.Button
        Me.lblState = New System.Windows.Forms.Label
        Me.cmbState = New ObvaNex.Library.ComboListItemsParams
        Me.btAddStates = New System.Windows.Forms.Button
        Me.lblType = New System.Windows.Forms.Label
        Me.cmbStatus = New System.Windows.Forms.ComboBox
        Me.lblPostalCodeCity = New System.Windows.Forms.Label
        Me.btAddStatus = New System.Windows.Forms.Button
        Me.lblAddress = New System.Windows.Forms.Label
        Me.lblStatus = New System.Windows.Forms.Label
        Me.lblName = New System.Windows.Forms.Label
        Me.gpDatesPrevision = New System.Windows.Forms.GroupBox
        Me.lblPrevisionalEndDate = New System.Windows.Forms.Label
        Me.lblPrevisionalStartDate = New System.Windows.Forms.Label
        Me.dtpPrevisionalEndDate = New System.Windows.Forms.DateTimePicker
        Me.dtpPrevisionalStartDate = New System.Windows.Forms.DateTimePicker
        Me.gpDatesReal = New System.Windows.Forms.GroupBox
        Me.lblRealStartDate = New System.Windows.Forms.Label
        Me.lblRealEndDate = New System.Windows.Forms.Label
        Me.dtpRealEndDate = New System.Windows.Forms.DateTimePicker
        Me.dtpRealStartDate = New System.Windows.Forms.DateTimePicker
        Me.txtName = New System.Windows.Forms.TextBox
        Me.txtAddress = New System.Windows.Forms.TextBox
        Me.txtPostalCode = New System.Windows.Forms.TextBox
        Me.txtCity = New System.Windows.Forms.TextBox
        Me.tbClient = New System.Windows.Forms.TabPage
        Me.cmbClientCities = New ObvaNex.Library.ListCitiesBox
        Me.tlpClient = New System.Windows.Forms.TableLayoutPanel
        Me.txtClientInterlocutor = New System.Windows.Forms.TextBox
        Me.cmbClientCivility = New System.Windows.Forms.ComboBox
        Me.btClientAddCivilities = New System.Windows.Forms.Button
        Me.lblClientInterlocutor = New System.Windows.Forms.Label
        Me.btClientAddCities = New System.Windows.Forms.Button
        Me.txtClientAddress = New System.Windows.Forms.TextBox
        Me.txtClientVATNumber = New System.Windows.Forms.TextBox
        Me.txtClientName = New System.Windows.Forms.TextBox
        Me.lblClientVATNumber = New System.Windows.Forms.Label
        Me.lblClientWebSite = New System.Windows.Forms.Label
        Me.txtClientWebSite = New System.Windows.Forms.TextBox
        Me.lblClientFax = New System.Windows.Forms.Label
        Me.txtClientFax = New System.Windows.Forms.TextBox
        Me.lblClientEmail = New System.Windows.Forms.Label
        Me.txtClientEmail = New System.Windows.Forms.TextBox
        Me.lblMobile = New System.Windows.Forms.Label
        Me.txtClientCity = New System.Windows.Forms.TextBox
        Me.txtClientPostalCode = New System.Windows.Forms.TextBox
        Me.lblClientName = New System.Windows.Forms.Label
        Me.txtClientMobile = New System.Windows.Forms.TextBox
        Me.lblClientAddress = New System.Windows.Forms.Label
        Me.lblClientPostalCodeCity = New System.Windows.Forms.Label
        Me.txtClientPhone = New System.Windows.Forms.TextBox
        Me.lblPhone = New System.Windows.Forms.Label
        Me.lblClientState = New System.Windows.Forms.Label
        Me.btClientAddStates = New System.Windows.Forms.Button
        Me.btClientAddCountries = New System.Windows.Forms.Button
        Me.cmbClientState = New ObvaNex.Library.ComboListItemsParams
        Me.cmbClientCountry = New ObvaNex.Library.ComboListItemsParams
        Me.lblClientCountry = New System.Windows.Forms.Label
        Me.tbPrices = New System.Windows.Forms.TabPage
        Me.pnLabelForTranslate = New System.Windows.Forms.Panel
        Me.lblPricesBCTotalTTCReserved = New System.Windows.Forms.Label
        Me.lblPricesBCTotalTTC = New System.Windows.Forms.Label
        Me.lblPricesBCTotal = New System.Windows.Forms.Label
        Me.lblPricesBCTotalProduct = New System.Windows.Forms.Label
        Me.lblPricesBCTotalEntreprise = New System.Windows.Forms.Label
        Me.lblPricesEstimateTotalTTC = New System.Windows.Forms.Label
        Me.lblPricesEstimateTotal = New System.Windows.Forms.Label
        Me.lblPricesEstimateTotalCost = New System.Windows.Forms.Label
        Me.tlpPrices = New System.Windows.Forms.TableLayoutPanel
        Me.lblArticles = New System.Windows.Forms.Label
        Me.lblSymbolePrice5 = New System.Windows.Forms.Label
        Me.numPricesArticles = New ObvaNex.Library.NumericBox
        Me.lblEstimatedSpecifications = New System.Windows.Forms.Label
        Me.gvPricesEstimatedSpecifications = New System.Windows.Forms.DataGridView
        Me.gvesTitle = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.gvesTotal = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.lblBuildingContract = New System.Windows.Forms.Label
        Me.gvPricesBuildingContract = New System.Windows.Forms.DataGridView
        Me.gvbcTitle = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.gvbcTotal = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.tbCharges = New System.Windows.Forms.TabPage
        Me.pnCharge1 = New System.Windows.Forms.Panel
        Me.gbSelectVAT = New System.Windows.Forms.GroupBox
        Me.tlpCharges = New System.Windows.Forms.TableLayoutPanel
        Me.lblSymbolePrice8 = New System.Windows.Forms.Label
        Me.lblTotalTTCReserved = New System.Windows.Forms.Label
        Me.numTotalTTCReserved = New ObvaNex.Library.NumericBox
        Me.lblTotalCost = New System.Windows.Forms.Label
        Me.lblSymbolePrice2 = New System.Windows.Forms.Label
        Me.numTotalProduct = New ObvaNex.Library.NumericBox
        Me.lblSymbolePrice7 = New System.Windows.Forms.Label
        Me.lblTotalTTC = New System.Windows.Forms.Label
        Me.numTotalTTC = New ObvaNex.Library.NumericBox
        Me.lblTotalProduct = New System.Windows.Forms.Label
        Me.lblPourcent2 = New System.Windows.Forms.Label
        Me.numFixedChargeEntreprise = New ObvaNex.Library.NumericBox
        Me.lblSymbolePrice1 = New System.Windows.Forms.Label
        Me.lblTotal = New System.Windows.Forms.Label
        Me.numTotal = New ObvaNex.Library.NumericBox
        Me.lblChargeFromProduct = New System.Windows.Forms.Label
        Me.gvChargeFromProduct = New ObvaNex.SaleEstimates.ChargesDetail
        Me.lblSymbolePrice3 = New System.Windows.Forms.Label
        Me.numTotalEntreprise = New ObvaNex.Library.NumericBox
        Me.lblSymbolePrice4 = New System.Windows.Forms.Label
        Me.lblChargeFromCost = New System.Windows.Forms.Label
        Me.numTotalCost = New ObvaNex.Library.NumericBox
        Me.gvChargesFromCost = New ObvaNex.SaleEstimates.ChargesDetail
        Me.lblTotalEntreprise = New System.Windows.Forms.Label
        Me.lblFixedChargeEntreprise = New System.Windows.Forms.Label
        Me.cmbChargesVAT = New System.Windows.Forms.ComboBox
        Me.pnCharge2 = New System.Windows.Forms.Panel
        Me.numIncludingMargins = New ObvaNex.Library.NumericBox
        Me.lblPourcent1 = New System.Windows.Forms.Label
        Me.lblIncludingMargins = New System.Windows.Forms.Label
        Me.tbObservation = New System.Windows.Forms.TabPage
        Me.txtObservation = New ObvaNex.Library.RichTextForm
        Me.tbUserParameters = New System.Windows.Forms.TabPage
        Me.TreeUserParameters = New ObvaNex.Library.TreeView
        Me.tabGeneralities.SuspendLayout()
        Me.tbProject.SuspendLayout()
        Me.tlpProject.SuspendLayout()
        Me.gpDatesPrevision.SuspendLayout()
        Me.gpDatesReal.SuspendLayout()
        Me.tbClient.SuspendLayout()
        Me.tlpClient.SuspendLayout()
        Me.tbPrices.SuspendLayout()
        Me.pnLabelForTranslate.SuspendLayout()
        Me.tlpPrices.SuspendLayout()
        CType(Me.gvPricesEstimatedSpecifications, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.gvPricesBuildingContract, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tbCharges.SuspendLayout()
        Me.pnCharge1.SuspendLayout()
        Me.gbSelectVAT.SuspendLayout()
        Me.tlpCharges.SuspendLayout()
        Me.pnCharge2.SuspendLayout()
        Me.tbObservation.SuspendLayout()
        Me.tbUserParameters.SuspendLayout()
        Me.SuspendLayout()
        '
        'tabGeneralities
        '
        Me.tabGeneralities.Controls.Add(Me.tbProject)
        Me.tabGeneralities.Controls.Add(Me.tbClient)
        Me.tabGeneralities.Controls.Add(Me.tbPrices)
        Me.tabGeneralities.Controls.Add(Me.tbCharges)
        Me.tabGeneralities.Controls.Add(Me.tbObservation)
        Me.tabGeneralities.Controls.Add(Me.tbUserParameters)
        resources.ApplyResources(Me.tabGeneralities, "tabGeneralities")
        Me.tabGeneralities.Name = "tabGeneralities"
        Me.tabGeneralities.SelectedIndex = 0
        '
        'tbProject
        '
        Me.tbProject.Controls.Add(Me.cmbCities)
        Me.tbProject.Controls.Add(Me.tlpProject)
        resources.ApplyResources(Me.tbProject, "tbProject")
        Me.tbProject.Name = "tbProject"
        Me.tbProject.UseVisualStyleBackColor = True
        '
        'cmbCities
        '
        Me.cmbCities.FileName = ""
        resources.ApplyResources(Me.cmbCities, "cmbCities")
        Me.cmbCities.Name = "cmbCities"
        Me.cmbCities.SelectedIndex = -1
        Me.cmbCities.SelectedItem = Nothing
        Me.cmbCities.SelectedValue = Nothing
        '
        'tlpProject
        '
        resources.ApplyResources(Me.tlpProject, "tlpProject")
        Me.tlpProject.Controls.Add(Me.btAddCity, 1, 4)
        Me.tlpProject.Controls.Add(Me.cmbType, 5, 1)
        Me.tlpProject.Controls.Add(Me.cmbCountry, 2, 6)
        Me.tlpProject.Controls.Add(Me.btAddCountries, 1, 6)
        Me.tlpProject.Controls.Add(Me.lblCountry, 0, 6)
        Me.tlpProject.Controls.Add(Me.btAddTypes, 4, 1)
        Me.tlpProject.Controls.Add(Me.lblState, 0, 5)
        Me.tlpProject.Controls.Add(Me.cmbState, 2, 5)
        Me.tlpProject.Controls.Add(Me.btAddStates, 1, 5)
        Me.tlpProject.Controls.Add(Me.lblType, 3, 1)
        Me.tlpProject.Controls.Add(Me.cmbStatus, 2, 1)
        Me.tlpProject.Controls.Add(Me.lblPostalCodeCity, 0, 4)
        Me.tlpProject.Controls.Add(Me.btAddStatus, 1, 1)
        Me.tlpProject.Controls.Add(Me.lblAddress, 0, 3)
        Me.tlpProject.Controls.Add(Me.lblStatus, 0, 1)
        Me.tlpProject.Controls.Add(Me.lblName, 0, 2)
        Me.tlpProject.Controls.Add(Me.gpDatesPrevision, 0, 0)
        Me.tlpProject.Controls.Add(Me.gpDatesReal, 3, 0)
        Me.tlpProject.Controls.Add(Me.txtName, 1, 2)
        Me.tlpProject.Controls.Add(Me.txtAddress, 1, 3)
        Me.tlpProject.Controls.Add(Me.txtPostalCode, 2, 4)
        Me.tlpProject.Controls.Add(Me.txtCity, 3, 4)
        Me.tlpProject.Name = "tlpProject"
        '
        'btAddCity
        '
        resources.ApplyResources(Me.btAddCity, "btAddCity")
        Me.btAddCity.Name = "btAddCity"
        Me.btAddCity.UseVisualStyleBackColor = True
        '
        'cmbType
        '
        resources.ApplyResources(Me.cmbType, "cmbType")
        Me.cmbType.FormattingEnabled = True
        Me.cmbType.Name = "cmbType"
        '
        'cmbCountry
        '
        Me.tlpProject.SetColumnSpan(Me.cmbCountry, 4)
        resources.ApplyResources(Me.cmbCountry, "cmbCountry")
        Me.cmbCountry.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbCountry.FormattingEnabled = True
        Me.cmbCountry.Name = "cmbCountry"
        Me.cmbCountry.SelectedItem = Nothing
        Me.cmbCountry.SelectedValue = "0"
        '
        'btAddCountries
        '
        resources.ApplyResources(Me.btAddCountries, "btAddCountries")
        Me.btAddCountries.Name = "btAddCountries"
        Me.btAddCountries.UseVisualStyleBackColor = True
        '
        'lblCountry
        '
        resources.ApplyResources(Me.lblCountry, "lblCountry")
        Me.lblCountry.Name = "lblCountry"
        '
        'btAddTypes
        '
        resources.ApplyResources(Me.btAddTypes, "btAddTypes")
        Me.btAddTypes.Name = "btAddTypes"
        Me.btAddTypes.UseVisualStyleBackColor = True
        '
        'lblState
        '
        resources.ApplyResources(Me.lblState, "lblState")
        Me.lblState.Name = "lblState"
        '
        'cmbState
        '
        Me.tlpProject.SetColumnSpan(Me.cmbState, 4)
        resources.ApplyResources(Me.cmbState, "cmbState")
        Me.cmbState.FormattingEnabled = True
        Me.cmbState.Name = "cmbState"
        Me.cmbState.SelectedItem = Nothing
        Me.cmbState.SelectedValue = "0"
        '
        'btAddStates
        '
        resources.ApplyResources(Me.btAddStates, "btAddStates")
        Me.btAddStates.Name = "btAddStates"
        Me.btAddStates.UseVisualStyleBackColor = True
        '
        'lblType
        '
        resources.ApplyResources(Me.lblType, "lblType")
        Me.lblType.Name = "lblType"
        '
        'cmbStatus
        '
        resources.ApplyResources(Me.cmbStatus, "cmbStatus")
        Me.cmbStatus.FormattingEnabled = True
        Me.cmbStatus.Name = "cmbStatus"
        '
        'lblPostalCodeCity
        '
        resources.ApplyResources(Me.lblPostalCodeCity, "lblPostalCodeCity")
        Me.lblPostalCodeCity.Name = "lblPostalCodeCity"
        '
        'btAddStatus
        '
        resources.ApplyResources(Me.btAddStatus, "btAddStatus")
        Me.btAddStatus.Name = "btAddStatus"
        Me.btAddStatus.UseVisualStyleBackColor = True
        '
        'lblAddress
        '
        resources.ApplyResources(Me.lblAddress, "lblAddress")
        Me.lblAddress.Name = "lblAddress"
        '
        'lblStatus
        '
        resources.ApplyResources(Me.lblStatus, "lblStatus")
        Me.lblStatus.Name = "lblStatus"
        '
        'lblName
        '
        resources.ApplyResources(Me.lblName, "lblName")
        Me.lblName.Name = "lblName"
        '
        'gpDatesPrevision
        '
        Me.tlpProject.SetColumnSpan(Me.gpDatesPrevision, 3)
        Me.gpDatesPrevision.Controls.Add(Me.lblPrevisionalEndDate)
        Me.gpDatesPrevision.Controls.Add(Me.lblPrevisionalStartDate)
        Me.gpDatesPrevision.Controls.Add(Me.dtpPrevisionalEndDate)
        Me.gpDatesPrevision.Controls.Add(Me.dtpPrevisionalStartDate)
        resources.ApplyResources(Me.gpDatesPrevision, "gpDatesPrevision")
        Me.gpDatesPrevision.Name = "gpDatesPrevision"
        Me.gpDatesPrevision.TabStop = False
        '
        'lblPrevisionalEndDate
        '
        resources.ApplyResources(Me.lblPrevisionalEndDate, "lblPrevisionalEndDate")
        Me.lblPrevisionalEndDate.Name = "lblPrevisionalEndDate"
        '
        'lblPrevisionalStartDate
        '
        resources.ApplyResources(Me.lblPrevisionalStartDate, "lblPrevisionalStartDate")
        Me.lblPrevisionalStartDate.Name = "lblPrevisionalStartDate"
        '
        'dtpPrevisionalEndDate
        '
        resources.ApplyResources(Me.dtpPrevisionalEndDate, "dtpPrevisionalEndDate")
        Me.dtpPrevisionalEndDate.Name = "dtpPrevisionalEndDate"
        '
        'dtpPrevisionalStartDate
        '
        resources.ApplyResources(Me.dtpPrevisionalStartDate, "dtpPrevisionalStartDate")
        Me.dtpPrevisionalStartDate.Name = "dtpPrevisionalStartDate"
        '
        'gpDatesReal
        '
        Me.tlpProject.SetColumnSpan(Me.gpDatesReal, 3)
        Me.gpDatesReal.Controls.Add(Me.lblRealStartDate)
        Me.gpDatesReal.Controls.Add(Me.lblRealEndDate)
        Me.gpDatesReal.Controls.Add(Me.dtpRealEndDate)
        Me.gpDatesReal.Controls.Add(Me.dtpRealStartDate)
        resources.ApplyResources(Me.gpDatesReal, "gpDatesReal")
        Me.gpDatesReal.Name = "gpDatesReal"
        Me.gpDatesReal.TabStop = False
        '
        'lblRealStartDate
        '
        resources.ApplyResources(Me.lblRealStartDate, "lblRealStartDate")
        Me.lblRealStartDate.Name = "lblRealStartDate"
        '
        'lblRealEndDate
        '
        resources.ApplyResources(Me.lblRealEndDate, "lblRealEndDate")
        Me.lblRealEndDate.Name = "lblRealEndDate"
        '
        'dtpRealEndDate
        '
        resources.ApplyResources(Me.dtpRealEndDate, "dtpRealEndDate")
        Me.dtpRealEndDate.Name = "dtpRealEndDate"
        '
        'dtpRealStartDate
        '
        resources.ApplyResources(Me.dtpRealStartDate, "dtpRealStartDate")
        Me.dtpRealStartDate.Name = "dtpRealStartDate"
        '
        'txtName
        '
        Me.tlpProject.SetColumnSpan(Me.txtName, 5)
        resources.ApplyResources(Me.txtName, "txtName")
        Me.txtName.Name = "txtName"
        '
        'txtAddress
        '
        Me.tlpProject.SetColumnSpan(Me.txtAddress, 5)
        resources.ApplyResources(Me.txtAddress, "txtAddress")
        Me.txtAddress.Name = "txtAddress"
        '
        'txtPostalCode
        '
        resources.ApplyResources(Me.txtPostalCode, "txtPostalCode")
        Me.txtPostalCode.Name = "txtPostalCode"
        '
        'txtCity
        '
        Me.tlpProject.SetColumnSpan(Me.txtCity, 3)
        resources.ApplyResources(Me.txtCity, "txtCity")
        Me.txtCity.Name = "txtCity"
        '
        'tbClient
        '
        Me.tbClient.Controls.Add(Me.cmbClientCities)
        Me.tbClient.Controls.Add(Me.tlpClient)
        resources.ApplyResources(Me.tbClient, "tbClient")
        Me.tbClient.Name = "tbClient"
        Me.tbClient.UseVisualStyleBackColor = True
        '
        'cmbClientCities
        '
        Me.cmbClientCities.FileName = ""
        resources.ApplyResources(Me.cmbClientCities, "cmbClientCities")
        Me.cmbClientCities.Name = "cmbClientCities"
        Me.cmbClientCities.SelectedIndex = -1
        Me.cmbClientCities.SelectedItem = Nothing
        Me.cmbClientCities.SelectedValue = Nothing
        '
        'tlpClient
        '
        resources.ApplyResources(Me.tlpClient, "tlpClient")
        Me.tlpClient.Controls.Add(Me.txtClientInterlocutor, 3, 5)
        Me.tlpClient.Controls.Add(Me.cmbClientCivility, 2, 5)
        Me.tlpClient.Controls.Add(Me.btClientAddCivilities, 1, 5)
        Me.tlpClient.Controls.Add(Me.lblClientInterlocutor, 0, 5)
        Me.tlpClient.Controls.Add(Me.btClientAddCities, 1, 2)
        Me.tlpClient.Controls.Add(Me.txtClientAddress, 1, 1)
        Me.tlpClient.Controls.Add(Me.txtClientVATNumber, 1, 11)
        Me.tlpClient.Controls.Add(Me.txtClientName, 1, 0)
        Me.tlpClient.Controls.Add(Me.lblClientVATNumber, 0, 11)
        Me.tlpClient.Controls.Add(Me.lblClientWebSite, 0, 10)
        Me.tlpClient.Controls.Add(Me.txtClientWebSite, 1, 10)
        Me.tlpClient.Controls.Add(Me.lblClientFax, 0, 8)
        Me.tlpClient.Controls.Add(Me.txtClientFax, 1, 8)
        Me.tlpClient.Controls.Add(Me.lblClientEmail, 0, 9)
        Me.tlpClient.Controls.Add(Me.txtClientEmail, 1, 9)
        Me.tlpClient.Controls.Add(Me.lblMobile, 0, 7)
        Me.tlpClient.Controls.Add(Me.txtClientCity, 3, 2)
        Me.tlpClient.Controls.Add(Me.txtClientPostalCode, 2, 2)
        Me.tlpClient.Controls.Add(Me.lblClientName, 0, 0)
        Me.tlpClient.Controls.Add(Me.txtClientMobile, 1, 7)
        Me.tlpClient.Controls.Add(Me.lblClientAddress, 0, 1)
        Me.tlpClient.Controls.Add(Me.lblClientPostalCodeCity, 0, 2)
        Me.tlpClient.Controls.Add(Me.txtClientPhone, 1, 6)
        Me.tlpClient.Controls.Add(Me.lblPhone, 0, 6)
        Me.tlpClient.Controls.Add(Me.lblClientState, 0, 3)
        Me.tlpClient.Controls.Add(Me.btClientAddStates, 1, 3)
        Me.tlpClient.Controls.Add(Me.btClientAddCountries, 1, 4)
        Me.tlpClient.Controls.Add(Me.cmbClientState, 2, 3)
        Me.tlpClient.Controls.Add(Me.cmbClientCountry, 2, 4)
        Me.tlpClient.Controls.Add(Me.lblClientCountry, 0, 4)
        Me.tlpClient.Name = "tlpClient"
        '
        'txtClientInterlocutor
        '
        resources.ApplyResources(Me.txtClientInterlocutor, "txtClientInterlocutor")
        Me.txtClientInterlocutor.Name = "txtClientInterlocutor"
        '
        'cmbClientCivility
        '
        resources.ApplyResources(Me.cmbClientCivility, "cmbClientCivility")
        Me.cmbClientCivility.FormattingEnabled = True
        Me.cmbClientCivility.Name = "cmbClientCivility"
        '
        'btClientAddCivilities
        '
        resources.ApplyResources(Me.btClientAddCivilities, "btClientAddCivilities")
        Me.btClientAddCivilities.Name = "btClientAddCivilities"
        Me.btClientAddCivilities.UseVisualStyleBackColor = True
        '
        'lblClientInterlocutor
        '
        resources.ApplyResources(Me.lblClientInterlocutor, "lblClientInterlocutor")
        Me.lblClientInterlocutor.Name = "lblClientInterlocutor"
        '
        'btClientAddCities
        '
        resources.ApplyResources(Me.btClientAddCities, "btClientAddCities")
        Me.btClientAddCities.Name = "btClientAddCities"
        Me.btClientAddCities.UseVisualStyleBackColor = True
        '
        'txtClientAddress
        '
        Me.tlpClient.SetColumnSpan(Me.txtClientAddress, 3)
        resources.ApplyResources(Me.txtClientAddress, "txtClientAddress")
        Me.txtClientAddress.Name = "txtClientAddress"
        '
        'txtClientVATNumber
        '
        Me.tlpClient.SetColumnSpan(Me.txtClientVATNumber, 3)
        resources.ApplyResources(Me.txtClientVATNumber, "txtClientVATNumber")
        Me.txtClientVATNumber.Name = "txtClientVATNumber"
        '
        'txtClientName
        '
        Me.tlpClient.SetColumnSpan(Me.txtClientName, 3)
        resources.ApplyResources(Me.txtClientName, "txtClientName")
        Me.txtClientName.Name = "txtClientName"
        '
        'lblClientVATNumber
        '
        resources.ApplyResources(Me.lblClientVATNumber, "lblClientVATNumber")
        Me.lblClientVATNumber.Name = "lblClientVATNumber"
        '
        'lblClientWebSite
        '
        resources.ApplyResources(Me.lblClientWebSite, "lblClientWebSite")
        Me.lblClientWebSite.Name = "lblClientWebSite"
        '
        'txtClientWebSite
        '
        Me.tlpClient.SetColumnSpan(Me.txtClientWebSite, 3)
        resources.ApplyResources(Me.txtClientWebSite, "txtClientWebSite")
        Me.txtClientWebSite.ForeColor = System.Drawing.SystemColors.MenuHighlight
        Me.txtClientWebSite.Name = "txtClientWebSite"
        '
        'lblClientFax
        '
        resources.ApplyResources(Me.lblClientFax, "lblClientFax")
        Me.lblClientFax.Name = "lblClientFax"
        '
        'txtClientFax
        '
        Me.tlpClient.SetColumnSpan(Me.txtClientFax, 3)
        resources.ApplyResources(Me.txtClientFax, "txtClientFax")
        Me.txtClientFax.Name = "txtClientFax"
        '
        'lblClientEmail
        '
        resources.ApplyResources(Me.lblClientEmail, "lblClientEmail")
        Me.lblClientEmail.Name = "lblClientEmail"
        '
        'txtClientEmail
        '
        Me.tlpClient.SetColumnSpan(Me.txtClientEmail, 3)
        resources.ApplyResources(Me.txtClientEmail, "txtClientEmail")
        Me.txtClientEmail.ForeColor = System.Drawing.SystemColors.MenuHighlight
        Me.txtClientEmail.Name = "txtClientEmail"
        '
        'lblMobile
        '
        resources.ApplyResources(Me.lblMobile, "lblMobile")
        Me.lblMobile.Name = "lblMobile"
        '
        'txtClientCity
        '
        resources.ApplyResources(Me.txtClientCity, "txtClientCity")
        Me.txtClientCity.Name = "txtClientCity"
        '
        'txtClientPostalCode
        '
        resources.ApplyResources(Me.txtClientPostalCode, "txtClientPostalCode")
        Me.txtClientPostalCode.Name = "txtClientPostalCode"
        '
        'lblClientName
        '
        resources.ApplyResources(Me.lblClientName, "lblClientName")
        Me.lblClientName.Name = "lblClientName"
        '
        'txtClientMobile
        '
        Me.tlpClient.SetColumnSpan(Me.txtClientMobile, 3)
        resources.ApplyResources(Me.txtClientMobile, "txtClientMobile")
        Me.txtClientMobile.Name = "txtClientMobile"
        '
        'lblClientAddress
        '
        resources.ApplyResources(Me.lblClientAddress, "lblClientAddress")
        Me.lblClientAddress.Name = "lblClientAddress"
        '
        'lblClientPostalCodeCity
        '
        resources.ApplyResources(Me.lblClientPostalCodeCity, "lblClientPostalCodeCity")
        Me.lblClientPostalCodeCity.Name = "lblClientPostalCodeCity"
        '
        'txtClientPhone
        '
        Me.tlpClient.SetColumnSpan(Me.txtClientPhone, 3)
        resources.ApplyResources(Me.txtClientPhone, "txtClientPhone")
        Me.txtClientPhone.Name = "txtClientPhone"
        '
        'lblPhone
        '
        resources.ApplyResources(Me.lblPhone, "lblPhone")
        Me.lblPhone.Name = "lblPhone"
        '
        'lblClientState
        '
        resources.ApplyResources(Me.lblClientState, "lblClientState")
        Me.lblClientState.Name = "lblClientState"
        '
        'btClientAddStates
        '
        resources.ApplyResources(Me.btClientAddStates, "btClientAddStates")
        Me.btClientAddStates.Name = "btClientAddStates"
        Me.btClientAddStates.UseVisualStyleBackColor = True
        '
        'btClientAddCountries
        '
        resources.ApplyResources(Me.btClientAddCountries, "btClientAddCountries")
        Me.btClientAddCountries.Name = "btClientAddCountries"
        Me.btClientAddCountries.UseVisualStyleBackColor = True
        '
        'cmbClientState
        '
        Me.tlpClient.SetColumnSpan(Me.cmbClientState, 2)
        resources.ApplyResources(Me.cmbClientState, "cmbClientState")
        Me.cmbClientState.FormattingEnabled = True
        Me.cmbClientState.Name = "cmbClientState"
        Me.cmbClientState.SelectedItem = Nothing
        Me.cmbClientState.SelectedValue = "0"
        '
        'cmbClientCountry
        '
        Me.tlpClient.SetColumnSpan(Me.cmbClientCountry, 2)
        resources.ApplyResources(Me.cmbClientCountry, "cmbClientCountry")
        Me.cmbClientCountry.FormattingEnabled = True
        Me.cmbClientCountry.Name = "cmbClientCountry"
        Me.cmbClientCountry.SelectedItem = Nothing
        Me.cmbClientCountry.SelectedValue = "0"
        '
        'lblClientCountry
        '
        resources.ApplyResources(Me.lblClientCountry, "lblClientCountry")
        Me.lblClientCountry.Name = "lblClientCountry"
        '
        'tbPrices
        '
        Me.tbPrices.Controls.Add(Me.pnLabelForTranslate)
        Me.tbPrices.Controls.Add(Me.tlpPrices)
        resources.ApplyResources(Me.tbPrices, "tbPrices")
        Me.tbPrices.Name = "tbPrices"
        Me.tbPrices.UseVisualStyleBackColor = True
        '
        'pnLabelForTranslate
        '
        Me.pnLabelForTranslate.Controls.Add(Me.lblPricesBCTotalTTCReserved)
        Me.pnLabelForTranslate.Controls.Add(Me.lblPricesBCTotalTTC)
        Me.pnLabelForTranslate.Controls.Add(Me.lblPricesBCTotal)
        Me.pnLabelForTranslate.Controls.Add(Me.lblPricesBCTotalProduct)
        Me.pnLabelForTranslate.Controls.Add(Me.lblPricesBCTotalEntreprise)
        Me.pnLabelForTranslate.Controls.Add(Me.lblPricesEstimateTotalTTC)
        Me.pnLabelForTranslate.Controls.Add(Me.lblPricesEstimateTotal)
        Me.pnLabelForTranslate.Controls.Add(Me.lblPricesEstimateTotalCost)
        resources.ApplyResources(Me.pnLabelForTranslate, "pnLabelForTranslate")
        Me.pnLabelForTranslate.Name = "pnLabelForTranslate"
        '
        'lblPricesBCTotalTTCReserved
        '
        resources.ApplyResources(Me.lblPricesBCTotalTTCReserved, "lblPricesBCTotalTTCReserved")
        Me.lblPricesBCTotalTTCReserved.Name = "lblPricesBCTotalTTCReserved"
        '
        'lblPricesBCTotalTTC
        '
        resources.ApplyResources(Me.lblPricesBCTotalTTC, "lblPricesBCTotalTTC")
        Me.lblPricesBCTotalTTC.Name = "lblPricesBCTotalTTC"
        '
        'lblPricesBCTotal
        '
        resources.ApplyResources(Me.lblPricesBCTotal, "lblPricesBCTotal")
        Me.lblPricesBCTotal.Name = "lblPricesBCTotal"
        '
        'lblPricesBCTotalProduct
        '
        resources.ApplyResources(Me.lblPricesBCTotalProduct, "lblPricesBCTotalProduct")
        Me.lblPricesBCTotalProduct.Name = "lblPricesBCTotalProduct"
        '
        'lblPricesBCTotalEntreprise
        '
        resources.ApplyResources(Me.lblPricesBCTotalEntreprise, "lblPricesBCTotalEntreprise")
        Me.lblPricesBCTotalEntreprise.Name = "lblPricesBCTotalEntreprise"
        '
        'lblPricesEstimateTotalTTC
        '
        resources.ApplyResources(Me.lblPricesEstimateTotalTTC, "lblPricesEstimateTotalTTC")
        Me.lblPricesEstimateTotalTTC.Name = "lblPricesEstimateTotalTTC"
        '
        'lblPricesEstimateTotal
        '
        resources.ApplyResources(Me.lblPricesEstimateTotal, "lblPricesEstimateTotal")
        Me.lblPricesEstimateTotal.Name = "lblPricesEstimateTotal"
        '
        'lblPricesEstimateTotalCost
        '
        resources.ApplyResources(Me.lblPricesEstimateTotalCost, "lblPricesEstimateTotalCost")
        Me.lblPricesEstimateTotalCost.Name = "lblPricesEstimateTotalCost"
        '
        'tlpPrices
        '
        resources.ApplyResources(Me.tlpPrices, "tlpPrices")
        Me.tlpPrices.Controls.Add(Me.lblArticles, 0, 0)
        Me.tlpPrices.Controls.Add(Me.lblSymbolePrice5, 2, 0)
        Me.tlpPrices.Controls.Add(Me.numPricesArticles, 1, 0)
        Me.tlpPrices.Controls.Add(Me.lblEstimatedSpecifications, 0, 1)
        Me.tlpPrices.Controls.Add(Me.gvPricesEstimatedSpecifications, 0, 2)
        Me.tlpPrices.Controls.Add(Me.lblBuildingContract, 0, 3)
        Me.tlpPrices.Controls.Add(Me.gvPricesBuildingContract, 0, 4)
        Me.tlpPrices.Name = "tlpPrices"
        '
        'lblArticles
        '
        resources.ApplyResources(Me.lblArticles, "lblArticles")
        Me.lblArticles.Name = "lblArticles"
        '
        'lblSymbolePrice5
        '
        resources.ApplyResources(Me.lblSymbolePrice5, "lblSymbolePrice5")
        Me.lblSymbolePrice5.Name = "lblSymbolePrice5"
        '
        'numPricesArticles
        '
        resources.ApplyResources(Me.numPricesArticles, "numPricesArticles")
        Me.numPricesArticles.FormatString = "# ##0.00;- # ##0.00"
        Me.numPricesArticles.Name = "numPricesArticles"
        Me.numPricesArticles.ReadOnly = True
        Me.numPricesArticles.Value = 0
        '
        'lblEstimatedSpecifications
        '
        resources.ApplyResources(Me.lblEstimatedSpecifications, "lblEstimatedSpecifications")
        Me.tlpPrices.SetColumnSpan(Me.lblEstimatedSpecifications, 3)
        Me.lblEstimatedSpecifications.Name = "lblEstimatedSpecifications"
        '
        'gvPricesEstimatedSpecifications
        '
        Me.gvPricesEstimatedSpecifications.AllowUserToAddRows = False
        Me.gvPricesEstimatedSpecifications.AllowUserToDeleteRows = False
        Me.gvPricesEstimatedSpecifications.AllowUserToResizeRows = False
        Me.gvPricesEstimatedSpecifications.BackgroundColor = System.Drawing.SystemColors.ControlLight
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.gvPricesEstimatedSpecifications.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle2
        Me.gvPricesEstimatedSpecifications.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.gvPricesEstimatedSpecifications.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.gvesTitle, Me.gvesTotal})
        Me.tlpPrices.SetColumnSpan(Me.gvPricesEstimatedSpecifications, 3)
        DataGridViewCellStyle6.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        DataGridViewCellStyle6.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle6.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle6.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle6.NullValue = "0"
        DataGridViewCellStyle6.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle6.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle6.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.gvPricesEstimatedSpecifications.DefaultCellStyle = DataGridViewCellStyle6
        resources.ApplyResources(Me.gvPricesEstimatedSpecifications, "gvPricesEstimatedSpecifications")
        Me.gvPricesEstimatedSpecifications.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
        Me.gvPricesEstimatedSpecifications.Name = "gvPricesEstimatedSpecifications"
        Me.gvPricesEstimatedSpecifications.ReadOnly = True
        Me.gvPricesEstimatedSpecifications.RowHeadersVisible = False
        Me.gvPricesEstimatedSpecifications.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        '
        'gvesTitle
        '
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.gvesTitle.DefaultCellStyle = DataGridViewCellStyle3
        Me.gvesTitle.FillWeight = 200.0!
        resources.ApplyResources(Me.gvesTitle, "gvesTitle")
        Me.gvesTitle.Name = "gvesTitle"
        Me.gvesTitle.ReadOnly = True
        '
        'gvesTotal
        '
        DataGridViewCellStyle4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.gvesTotal.DefaultCellStyle = DataGridViewCellStyle4
        resources.ApplyResources(Me.gvesTotal, "gvesTotal")
        Me.gvesTotal.Name = "gvesTotal"
        Me.gvesTotal.ReadOnly = True
        '
        'lblBuildingContract
        '
        resources.ApplyResources(Me.lblBuildingContract, "lblBuildingContract")
        Me.tlpPrices.SetColumnSpan(Me.lblBuildingContract, 3)
        Me.lblBuildingContract.Name = "lblBuildingContract"
        '
        'gvPricesBuildingContract
        '
        Me.gvPricesBuildingContract.AllowUserToAddRows = False
        Me.gvPricesBuildingContract.AllowUserToDeleteRows = False
        Me.gvPricesBuildingContract.AllowUserToResizeRows = False
        Me.gvPricesBuildingContract.BackgroundColor = System.Drawing.SystemColors.ControlLight
        DataGridViewCellStyle7.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle7.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle7.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle7.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle7.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle7.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle7.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.gvPricesBuildingContract.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle7
        Me.gvPricesBuildingContract.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.gvPricesBuildingContract.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.gvbcTitle, Me.gvbcTotal})
        Me.tlpPrices.SetColumnSpan(Me.gvPricesBuildingContract, 3)
        DataGridViewCellStyle10.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        DataGridViewCellStyle10.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle10.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle10.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle10.NullValue = "0"
        DataGridViewCellStyle10.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle10.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle10.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.gvPricesBuildingContract.DefaultCellStyle = DataGridViewCellStyle10
        resources.ApplyResources(Me.gvPricesBuildingContract, "gvPricesBuildingContract")
        Me.gvPricesBuildingContract.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
        Me.gvPricesBuildingContract.Name = "gvPricesBuildingContract"
        Me.gvPricesBuildingContract.ReadOnly = True
        Me.gvPricesBuildingContract.RowHeadersVisible = False
        Me.gvPricesBuildingContract.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        '
        'gvbcTitle
        '
        DataGridViewCellStyle8.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle8.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.gvbcTitle.DefaultCellStyle = DataGridViewCellStyle8
        Me.gvbcTitle.FillWeight = 200.0!
        resources.ApplyResources(Me.gvbcTitle, "gvbcTitle")
        Me.gvbcTitle.Name = "gvbcTitle"
        Me.gvbcTitle.ReadOnly = True
        '
        'gvbcTotal
        '
        DataGridViewCellStyle9.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.gvbcTotal.DefaultCellStyle = DataGridViewCellStyle9
        resources.ApplyResources(Me.gvbcTotal, "gvbcTotal")
        Me.gvbcTotal.Name = "gvbcTotal"
        Me.gvbcTotal.ReadOnly = True
        '
        'tbCharges
        '
        Me.tbCharges.Controls.Add(Me.pnCharge1)
        Me.tbCharges.Controls.Add(Me.pnCharge2)
        resources.ApplyResources(Me.tbCharges, "tbCharges")
        Me.tbCharges.Name = "tbCharges"
        Me.tbCharges.UseVisualStyleBackColor = True
        '
        'pnCharge1
        '
        Me.pnCharge1.Controls.Add(Me.gbSelectVAT)
        resources.ApplyResources(Me.pnCharge1, "pnCharge1")
        Me.pnCharge1.Name = "pnCharge1"
        '
        'gbSelectVAT
        '
        Me.gbSelectVAT.Controls.Add(Me.tlpCharges)
        Me.gbSelectVAT.Controls.Add(Me.cmbChargesVAT)
        resources.ApplyResources(Me.gbSelectVAT, "gbSelectVAT")
        Me.gbSelectVAT.Name = "gbSelectVAT"
        Me.gbSelectVAT.TabStop = False
        '
        'tlpCharges
        '
        resources.ApplyResources(Me.tlpCharges, "tlpCharges")
        Me.tlpCharges.Controls.Add(Me.lblSymbolePrice8, 2, 10)
        Me.tlpCharges.Controls.Add(Me.lblTotalTTCReserved, 0, 10)
        Me.tlpCharges.Controls.Add(Me.numTotalTTCReserved, 1, 10)
        Me.tlpCharges.Controls.Add(Me.lblTotalCost, 0, 0)
        Me.tlpCharges.Controls.Add(Me.lblSymbolePrice2, 2, 5)
        Me.tlpCharges.Controls.Add(Me.numTotalProduct, 1, 5)
        Me.tlpCharges.Controls.Add(Me.lblSymbolePrice7, 2, 9)
        Me.tlpCharges.Controls.Add(Me.lblTotalTTC, 0, 9)
        Me.tlpCharges.Controls.Add(Me.numTotalTTC, 1, 9)
        Me.tlpCharges.Controls.Add(Me.lblTotalProduct, 0, 5)
        Me.tlpCharges.Controls.Add(Me.lblPourcent2, 2, 4)
        Me.tlpCharges.Controls.Add(Me.numFixedChargeEntreprise, 1, 4)
        Me.tlpCharges.Controls.Add(Me.lblSymbolePrice1, 2, 8)
        Me.tlpCharges.Controls.Add(Me.lblTotal, 0, 8)
        Me.tlpCharges.Controls.Add(Me.numTotal, 1, 8)
        Me.tlpCharges.Controls.Add(Me.lblChargeFromProduct, 0, 6)
        Me.tlpCharges.Controls.Add(Me.gvChargeFromProduct, 0, 7)
        Me.tlpCharges.Controls.Add(Me.lblSymbolePrice3, 2, 3)
        Me.tlpCharges.Controls.Add(Me.numTotalEntreprise, 1, 3)
        Me.tlpCharges.Controls.Add(Me.lblSymbolePrice4, 2, 0)
        Me.tlpCharges.Controls.Add(Me.lblChargeFromCost, 0, 1)
        Me.tlpCharges.Controls.Add(Me.numTotalCost, 1, 0)
        Me.tlpCharges.Controls.Add(Me.gvChargesFromCost, 0, 2)
        Me.tlpCharges.Controls.Add(Me.lblTotalEntreprise, 0, 3)
        Me.tlpCharges.Controls.Add(Me.lblFixedChargeEntreprise, 0, 4)
        Me.tlpCharges.Name = "tlpCharges"
        '
        'lblSymbolePrice8
        '
        resources.ApplyResources(Me.lblSymbolePrice8, "lblSymbolePrice8")
        Me.lblSymbolePrice8.Name = "lblSymbolePrice8"
        '
        'lblTotalTTCReserved
        '
        resources.ApplyResources(Me.lblTotalTTCReserved, "lblTotalTTCReserved")
        Me.lblTotalTTCReserved.Name = "lblTotalTTCReserved"
        '
        'numTotalTTCReserved
        '
        resources.ApplyResources(Me.numTotalTTCReserved, "numTotalTTCReserved")
        Me.numTotalTTCReserved.FormatString = "# ##0.00;- # ##0.00"
        Me.numTotalTTCReserved.Name = "numTotalTTCReserved"
        Me.numTotalTTCReserved.ReadOnly = True
        Me.numTotalTTCReserved.Value = 0
        '
        'lblTotalCost
        '
        resources.ApplyResources(Me.lblTotalCost, "lblTotalCost")
        Me.lblTotalCost.Name = "lblTotalCost"
        '
        'lblSymbolePrice2
        '
        resources.ApplyResources(Me.lblSymbolePrice2, "lblSymbolePrice2")
        Me.lblSymbolePrice2.Name = "lblSymbolePrice2"
        '
        'numTotalProduct
        '
        resources.ApplyResources(Me.numTotalProduct, "numTotalProduct")
        Me.numTotalProduct.FormatString = "# ##0.00;- # ##0.00"
        Me.numTotalProduct.Name = "numTotalProduct"
        Me.numTotalProduct.ReadOnly = True
        Me.numTotalProduct.Value = 0
        '
        'lblSymbolePrice7
        '
        resources.ApplyResources(Me.lblSymbolePrice7, "lblSymbolePrice7")
        Me.lblSymbolePrice7.Name = "lblSymbolePrice7"
        '
        'lblTotalTTC
        '
        resources.ApplyResources(Me.lblTotalTTC, "lblTotalTTC")
        Me.lblTotalTTC.Name = "lblTotalTTC"
        '
        'numTotalTTC
        '
        resources.ApplyResources(Me.numTotalTTC, "numTotalTTC")
        Me.numTotalTTC.FormatString = "# ##0.00;- # ##0.00"
        Me.numTotalTTC.Name = "numTotalTTC"
        Me.numTotalTTC.ReadOnly = True
        Me.numTotalTTC.Value = 0
        '
        'lblTotalProduct
        '
        resources.ApplyResources(Me.lblTotalProduct, "lblTotalProduct")
        Me.lblTotalProduct.Name = "lblTotalProduct"
        '
        'lblPourcent2
        '
        resources.ApplyResources(Me.lblPourcent2, "lblPourcent2")
        Me.lblPourcent2.Name = "lblPourcent2"
        '
        'numFixedChargeEntreprise
        '
        resources.ApplyResources(Me.numFixedChargeEntreprise, "numFixedChargeEntreprise")
        Me.numFixedChargeEntreprise.FormatString = "# ##0.000000;- # ##0.000000"
        Me.numFixedChargeEntreprise.Name = "numFixedChargeEntreprise"
        Me.numFixedChargeEntreprise.Value = 0
        '
        'lblSymbolePrice1
        '
        resources.ApplyResources(Me.lblSymbolePrice1, "lblSymbolePrice1")
        Me.lblSymbolePrice1.Name = "lblSymbolePrice1"
        '
        'lblTotal
        '
        resources.ApplyResources(Me.lblTotal, "lblTotal")
        Me.lblTotal.Name = "lblTotal"
        '
        'numTotal
        '
        resources.ApplyResources(Me.numTotal, "numTotal")
        Me.numTotal.FormatString = "# ##0.00;- # ##0.00"
        Me.numTotal.Name = "numTotal"
        Me.numTotal.ReadOnly = True
        Me.numTotal.Value = 0
        '
        'lblChargeFromProduct
        '
        resources.ApplyResources(Me.lblChargeFromProduct, "lblChargeFromProduct")
        Me.tlpCharges.SetColumnSpan(Me.lblChargeFromProduct, 3)
        Me.lblChargeFromProduct.Name = "lblChargeFromProduct"
        '
        'gvChargeFromProduct
        '
        resources.ApplyResources(Me.gvChargeFromProduct, "gvChargeFromProduct")
        Me.tlpCharges.SetColumnSpan(Me.gvChargeFromProduct, 3)
        Me.gvChargeFromProduct.Name = "gvChargeFromProduct"
        '
        'lblSymbolePrice3
        '
        resources.ApplyResources(Me.lblSymbolePrice3, "lblSymbolePrice3")
        Me.lblSymbolePrice3.Name = "lblSymbolePrice3"
        '
        'numTotalEntreprise
        '
        resources.ApplyResources(Me.numTotalEntreprise, "numTotalEntreprise")
        Me.numTotalEntreprise.FormatString = "# ##0.00;- # ##0.00"
        Me.numTotalEntreprise.Name = "numTotalEntreprise"
        Me.numTotalEntreprise.ReadOnly = True
        Me.numTotalEntreprise.Value = 0
        '
        'lblSymbolePrice4
        '
        resources.ApplyResources(Me.lblSymbolePrice4, "lblSymbolePrice4")
        Me.lblSymbolePrice4.Name = "lblSymbolePrice4"
        '
        'lblChargeFromCost
        '
        resources.ApplyResources(Me.lblChargeFromCost, "lblChargeFromCost")
        Me.tlpCharges.SetColumnSpan(Me.lblChargeFromCost, 3)
        Me.lblChargeFromCost.Name = "lblChargeFromCost"
        '
        'numTotalCost
        '
        resources.ApplyResources(Me.numTotalCost, "numTotalCost")
        Me.numTotalCost.FormatString = "# ##0.00;- # ##0.00"
        Me.numTotalCost.Name = "numTotalCost"
        Me.numTotalCost.ReadOnly = True
        Me.numTotalCost.Value = 0
        '
        'gvChargesFromCost
        '
        resources.ApplyResources(Me.gvChargesFromCost, "gvChargesFromCost")
        Me.tlpCharges.SetColumnSpan(Me.gvChargesFromCost, 3)
        Me.gvChargesFromCost.Name = "gvChargesFromCost"
        '
        'lblTotalEntreprise
        '
        resources.ApplyResources(Me.lblTotalEntreprise, "lblTotalEntreprise")
        Me.lblTotalEntreprise.Name = "lblTotalEntreprise"
        '
        'lblFixedChargeEntreprise
        '
        resources.ApplyResources(Me.lblFixedChargeEntreprise, "lblFixedChargeEntreprise")
        Me.lblFixedChargeEntreprise.Name = "lblFixedChargeEntreprise"
        '
        'cmbChargesVAT
        '
        resources.ApplyResources(Me.cmbChargesVAT, "cmbChargesVAT")
        Me.cmbChargesVAT.FormattingEnabled = True
        Me.cmbChargesVAT.Name = "cmbChargesVAT"
        '
        'pnCharge2
        '
        Me.pnCharge2.Controls.Add(Me.numIncludingMargins)
        Me.pnCharge2.Controls.Add(Me.lblPourcent1)
        Me.pnCharge2.Controls.Add(Me.lblIncludingMargins)
        resources.ApplyResources(Me.pnCharge2, "pnCharge2")
        Me.pnCharge2.Name = "pnCharge2"
        '
        'numIncludingMargins
        '
        resources.ApplyResources(Me.numIncludingMargins, "numIncludingMargins")
        Me.numIncludingMargins.FormatString = "# ##0.000000;- # ##0.000000"
        Me.numIncludingMargins.Name = "numIncludingMargins"
        Me.numIncludingMargins.ReadOnly = True
        Me.numIncludingMargins.Value = 0
        '
        'lblPourcent1
        '
        resources.ApplyResources(Me.lblPourcent1, "lblPourcent1")
        Me.lblPourcent1.Name = "lblPourcent1"
        '
        'lblIncludingMargins
        '
        resources.ApplyResources(Me.lblIncludingMargins, "lblIncludingMargins")
        Me.lblIncludingMargins.Name = "lblIncludingMargins"
        '
        'tbObservation
        '
        Me.tbObservation.Controls.Add(Me.txtObservation)
        resources.ApplyResources(Me.tbObservation, "tbObservation")
        Me.tbObservation.Name = "tbObservation"
        Me.tbObservation.UseVisualStyleBackColor = True
        '
        'txtObservation
        '
        Me.txtObservation.CheckedBoxEnabled = True
        Me.txtObservation.CheckedBoxVisible = False
        Me.txtObservation.DetectUrls = True
        resources.ApplyResources(Me.txtObservation, "txtObservation")
        Me.txtObservation.Name = "txtObservation"
        Me.txtObservation.ReadOnly = False
        Me.txtObservation.Rtf = "{\rtf1\ansi\ansicpg1252\deff0\deflang1036{\fonttbl{\f0\fnil\fcharset0 Microso" & _
            "ft Sans Serif;}}" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "{\*\generator Msftedit 5.41.21.2510;}\viewkind4\uc1\pard\f0\fs17\par" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "}" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        '
        'tbUserParameters
        '
        Me.tbUserParameters.Controls.Add(Me.TreeUserParameters)
        resources.ApplyResources(Me.tbUserParameters, "tbUserParameters")
        Me.tbUserParameters.Name = "tbUserParameters"
        Me.tbUserParameters.UseVisualStyleBackColor = True
        '
        'TreeUserParameters
        '
        Me.TreeUserParameters.ActiveFilter = False
        Me.TreeUserParameters.ActiveSelection = True
        Me.TreeUserParameters.AffectedColumn = ""
        Me.TreeUserParameters.AllowDrag = False
        Me.TreeUserParameters.BackColor = System.Drawing.SystemColors.Window
        Me.TreeUserParameters.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TreeUserParameters.CodeEndColumn = ""
        resources.ApplyResources(Me.TreeUserParameters, "TreeUserParameters")
        Me.TreeUserParameters.DragName = ""
        Me.TreeUserParameters.Name = "TreeUserParameters"
        Me.TreeUserParameters.PersonalIcon = Nothing
        Me.TreeUserParameters.PersonalIconDesactived = Nothing
        Me.TreeUserParameters.PersonalIconSelected = Nothing
        Me.TreeUserParameters.ReservedColumn = ""
        Me.TreeUserParameters.ShowCode = ObvaNex.Library.ControlToView.eCodeView.NumberingLevel
        Me.TreeUserParameters.ShowHidden = True
        Me.TreeUserParameters.ShowReserved = ObvaNex.Library.TableViewStyle.ShowReservedOption.NoOption
        Me.TreeUserParameters.ShowTitle = True
        Me.TreeUserParameters.SubTitle = ""
        Me.TreeUserParameters.TitleColumn = "Title"
        '
        'GeneralitiesDetail
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Controls.Add(Me.tabGeneralities)
        Me.Name = "GeneralitiesDetail"
        Me.tabGeneralities.ResumeLayout(False)
        Me.tbProject.ResumeLayout(False)
        Me.tlpProject.ResumeLayout(False)
        Me.tlpProject.PerformLayout()
        Me.gpDatesPrevision.ResumeLayout(False)
        Me.gpDatesPrevision.PerformLayout()
        Me.gpDatesReal.ResumeLayout(False)
        Me.gpDatesReal.PerformLayout()
        Me.tbClient.ResumeLayout(False)
        Me.tlpClient.ResumeLayout(False)
        Me.tlpClient.PerformLayout()
        Me.tbPrices.ResumeLayout(False)
        Me.pnLabelForTranslate.ResumeLayout(False)
        Me.pnLabelForTranslate.PerformLayout()
        Me.tlpPrices.ResumeLayout(False)
        Me.tlpPrices.PerformLayout()
        CType(Me.gvPricesEstimatedSpecifications, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.gvPricesBuildingContract, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tbCharges.ResumeLayout(False)
        Me.pnCharge1.ResumeLayout(False)
        Me.gbSelectVAT.ResumeLayout(False)
        Me.tlpCharges.ResumeLayout(False)
        Me.tlpCharges.PerformLayout()
        Me.pnCharge2.ResumeLayout(False)
        Me.pnCharge2.PerformLayout()
        Me.tbObservation.ResumeLayout(False)
        Me.tbUserParameters.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
