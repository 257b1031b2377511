<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmContractor
    Inherits frmPropertyMaterials

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblCode = New System.Windows.Forms.Label()
        Me.txtCode = New System.Windows.Forms.TextBox()
        Me.lblReference = New System.Windows.Forms.Label()
        Me.txtReference = New System.Windows.Forms.TextBox()
        Me.ckReference = New System.Windows.Forms.CheckBox()
        Me.lblSociety = New System.Windows.Forms.Label()
        Me.txtSociety = New System.Windows.Forms.TextBox()
        Me.ckSociety = New System.Windows.Forms.CheckBox()
        Me.lblAddress = New System.Windows.Forms.Label()
        Me.txtAddress = New System.Windows.Forms.TextBox()
        Me.ckAddress = New System.Windows.Forms.CheckBox()
        Me.lblPostalCode = New System.Windows.Forms.Label()
        Me.txtPostalCode = New System.Windows.Forms.TextBox()
        Me.ckPostalCode = New System.Windows.Forms.CheckBox()
        Me.lblCity = New System.Windows.Forms.Label()
        Me.txtCity = New System.Windows.Forms.TextBox()
        Me.ckCity = New System.Windows.Forms.CheckBox()
        Me.lblCountry = New System.Windows.Forms.Label()
        Me.txtCountry = New System.Windows.Forms.TextBox()
        Me.ckCountry = New System.Windows.Forms.CheckBox()
        Me.lblPhone = New System.Windows.Forms.Label()
        Me.txtPhone = New System.Windows.Forms.TextBox()
        Me.ckPhone = New System.Windows.Forms.CheckBox()
        Me.lblMobile = New System.Windows.Forms.Label()
        Me.txtMobile = New System.Windows.Forms.TextBox()
        Me.ckMobile = New System.Windows.Forms.CheckBox()
        Me.lblFax = New System.Windows.Forms.Label()
        Me.txtFax = New System.Windows.Forms.TextBox()
        Me.ckFax = New System.Windows.Forms.CheckBox()
        Me.lblEmail = New System.Windows.Forms.Label()
        Me.txtEmail = New System.Windows.Forms.TextBox()
        Me.ckEmail = New System.Windows.Forms.CheckBox()
        Me.lblWebSite = New System.Windows.Forms.Label()
        Me.txtWebSite = New System.Windows.Forms.TextBox()
        Me.ckWebSite = New System.Windows.Forms.CheckBox()
        Me.lblObservation = New System.Windows.Forms.Label()
        Me.txtObservation = New System.Windows.Forms.TextBox()
        Me.ckObservation = New System.Windows.Forms.CheckBox()
        Me.chkHidden = New System.Windows.Forms.CheckBox()
        Me.ckHidden = New System.Windows.Forms.CheckBox()
        Me.chkHiddenCode = New System.Windows.Forms.CheckBox()
        Me.ckHiddenCode = New System.Windows.Forms.CheckBox()
        Me.SuspendLayout()
        Me.lblCode.AutoSize = True
        Me.lblCode.Location = New System.Drawing.Point(8, 15)
        Me.lblCode.Name = "lblCode"
        Me.lblCode.Text = "Code"
        Me.txtCode.Location = New System.Drawing.Point(130, 12)
        Me.txtCode.Name = "txtCode"
        Me.txtCode.Size = New System.Drawing.Size(250, 20)
        Me.lblReference.AutoSize = True
        Me.lblReference.Location = New System.Drawing.Point(8, 41)
        Me.lblReference.Name = "lblReference"
        Me.lblReference.Text = "Reference"
        Me.txtReference.Location = New System.Drawing.Point(130, 38)
        Me.txtReference.Name = "txtReference"
        Me.txtReference.Size = New System.Drawing.Size(250, 20)
        Me.ckReference.AutoSize = True
        Me.ckReference.Location = New System.Drawing.Point(390, 41)
        Me.ckReference.Name = "ckReference"
        Me.ckReference.Visible = False
        Me.lblSociety.AutoSize = True
        Me.lblSociety.Location = New System.Drawing.Point(8, 67)
        Me.lblSociety.Name = "lblSociety"
        Me.lblSociety.Text = "Society"
        Me.txtSociety.Location = New System.Drawing.Point(130, 64)
        Me.txtSociety.Name = "txtSociety"
        Me.txtSociety.Size = New System.Drawing.Size(250, 20)
        Me.ckSociety.AutoSize = True
        Me.ckSociety.Location = New System.Drawing.Point(390, 67)
        Me.ckSociety.Name = "ckSociety"
        Me.ckSociety.Visible = False
        Me.lblAddress.AutoSize = True
        Me.lblAddress.Location = New System.Drawing.Point(8, 93)
        Me.lblAddress.Name = "lblAddress"
        Me.lblAddress.Text = "Address"
        Me.txtAddress.Location = New System.Drawing.Point(130, 90)
        Me.txtAddress.Name = "txtAddress"
        Me.txtAddress.Size = New System.Drawing.Size(250, 60)
        Me.txtAddress.Multiline = True
        Me.ckAddress.AutoSize = True
        Me.ckAddress.Location = New System.Drawing.Point(390, 93)
        Me.ckAddress.Name = "ckAddress"
        Me.ckAddress.Visible = False
        Me.lblPostalCode.AutoSize = True
        Me.lblPostalCode.Location = New System.Drawing.Point(8, 159)
        Me.lblPostalCode.Name = "lblPostalCode"
        Me.lblPostalCode.Text = "Postal code"
        Me.txtPostalCode.Location = New System.Drawing.Point(130, 156)
        Me.txtPostalCode.Name = "txtPostalCode"
        Me.txtPostalCode.Size = New System.Drawing.Size(250, 20)
        Me.ckPostalCode.AutoSize = True
        Me.ckPostalCode.Location = New System.Drawing.Point(390, 159)
        Me.ckPostalCode.Name = "ckPostalCode"
        Me.ckPostalCode.Visible = False
        Me.lblCity.AutoSize = True
        Me.lblCity.Location = New System.Drawing.Point(8, 185)
        Me.lblCity.Name = "lblCity"
        Me.lblCity.Text = "City"
        Me.txtCity.Location = New System.Drawing.Point(130, 182)
        Me.txtCity.Name = "txtCity"
        Me.txtCity.Size = New System.Drawing.Size(250, 20)
        Me.ckCity.AutoSize = True
        Me.ckCity.Location = New System.Drawing.Point(390, 185)
        Me.ckCity.Name = "ckCity"
        Me.ckCity.Visible = False
        Me.lblCountry.AutoSize = True
        Me.lblCountry.Location = New System.Drawing.Point(8, 211)
        Me.lblCountry.Name = "lblCountry"
        Me.lblCountry.Text = "Country"
        Me.txtCountry.Location = New System.Drawing.Point(130, 208)
        Me.txtCountry.Name = "txtCountry"
        Me.txtCountry.Size = New System.Drawing.Size(250, 20)
        Me.ckCountry.AutoSize = True
        Me.ckCountry.Location = New System.Drawing.Point(390, 211)
        Me.ckCountry.Name = "ckCountry"
        Me.ckCountry.Visible = False
        Me.lblPhone.AutoSize = True
        Me.lblPhone.Location = New System.Drawing.Point(8, 237)
        Me.lblPhone.Name = "lblPhone"
        Me.lblPhone.Text = "Phone"
        Me.txtPhone.Location = New System.Drawing.Point(130, 234)
        Me.txtPhone.Name = "txtPhone"
        Me.txtPhone.Size = New System.Drawing.Size(250, 20)
        Me.ckPhone.AutoSize = True
        Me.ckPhone.Location = New System.Drawing.Point(390, 237)
        Me.ckPhone.Name = "ckPhone"
        Me.ckPhone.Visible = False
        Me.lblMobile.AutoSize = True
        Me.lblMobile.Location = New System.Drawing.Point(8, 263)
        Me.lblMobile.Name = "lblMobile"
        Me.lblMobile.Text = "Mobile"
        Me.txtMobile.Location = New System.Drawing.Point(130, 260)
        Me.txtMobile.Name = "txtMobile"
        Me.txtMobile.Size = New System.Drawing.Size(250, 20)
        Me.ckMobile.AutoSize = True
        Me.ckMobile.Location = New System.Drawing.Point(390, 263)
        Me.ckMobile.Name = "ckMobile"
        Me.ckMobile.Visible = False
        Me.lblFax.AutoSize = True
        Me.lblFax.Location = New System.Drawing.Point(8, 289)
        Me.lblFax.Name = "lblFax"
        Me.lblFax.Text = "Fax"
        Me.txtFax.Location = New System.Drawing.Point(130, 286)
        Me.txtFax.Name = "txtFax"
        Me.txtFax.Size = New System.Drawing.Size(250, 20)
        Me.ckFax.AutoSize = True
        Me.ckFax.Location = New System.Drawing.Point(390, 289)
        Me.ckFax.Name = "ckFax"
        Me.ckFax.Visible = False
        Me.lblEmail.AutoSize = True
        Me.lblEmail.Location = New System.Drawing.Point(8, 315)
        Me.lblEmail.Name = "lblEmail"
        Me.lblEmail.Text = "Email"
        Me.txtEmail.Location = New System.Drawing.Point(130, 312)
        Me.txtEmail.Name = "txtEmail"
        Me.txtEmail.Size = New System.Drawing.Size(250, 20)
        Me.ckEmail.AutoSize = True
        Me.ckEmail.Location = New System.Drawing.Point(390, 315)
        Me.ckEmail.Name = "ckEmail"
        Me.ckEmail.Visible = False
        Me.lblWebSite.AutoSize = True
        Me.lblWebSite.Location = New System.Drawing.Point(8, 341)
        Me.lblWebSite.Name = "lblWebSite"
        Me.lblWebSite.Text = "Web site"
        Me.txtWebSite.Location = New System.Drawing.Point(130, 338)
        Me.txtWebSite.Name = "txtWebSite"
        Me.txtWebSite.Size = New System.Drawing.Size(250, 20)
        Me.ckWebSite.AutoSize = True
        Me.ckWebSite.Location = New System.Drawing.Point(390, 341)
        Me.ckWebSite.Name = "ckWebSite"
        Me.ckWebSite.Visible = False
        Me.lblObservation.AutoSize = True
        Me.lblObservation.Location = New System.Drawing.Point(8, 367)
        Me.lblObservation.Name = "lblObservation"
        Me.lblObservation.Text = "Observation"
        Me.txtObservation.Location = New System.Drawing.Point(130, 364)
        Me.txtObservation.Name = "txtObservation"
        Me.txtObservation.Size = New System.Drawing.Size(250, 60)
        Me.txtObservation.Multiline = True
        Me.ckObservation.AutoSize = True
        Me.ckObservation.Location = New System.Drawing.Point(390, 367)
        Me.ckObservation.Name = "ckObservation"
        Me.ckObservation.Visible = False
        Me.chkHidden.Location = New System.Drawing.Point(130, 430)
        Me.chkHidden.Name = "chkHidden"
        Me.chkHidden.Size = New System.Drawing.Size(250, 20)
        Me.chkHidden.Text = "Hidden"
        Me.ckHidden.AutoSize = True
        Me.ckHidden.Location = New System.Drawing.Point(390, 433)
        Me.ckHidden.Name = "ckHidden"
        Me.ckHidden.Visible = False
        Me.chkHiddenCode.Location = New System.Drawing.Point(130, 456)
        Me.chkHiddenCode.Name = "chkHiddenCode"
        Me.chkHiddenCode.Size = New System.Drawing.Size(250, 20)
        Me.chkHiddenCode.Text = "Hidden code"
        Me.ckHiddenCode.AutoSize = True
        Me.ckHiddenCode.Location = New System.Drawing.Point(390, 459)
        Me.ckHiddenCode.Name = "ckHiddenCode"
        Me.ckHiddenCode.Visible = False
        '
        'frmContractor
        '
        Me.ClientSize = New System.Drawing.Size(420, 542)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.lblCode, Me.txtCode, Me.lblReference, Me.txtReference, Me.ckReference, Me.lblSociety, Me.txtSociety, Me.ckSociety, Me.lblAddress, Me.txtAddress, Me.ckAddress, Me.lblPostalCode, Me.txtPostalCode, Me.ckPostalCode, Me.lblCity, Me.txtCity, Me.ckCity, Me.lblCountry, Me.txtCountry, Me.ckCountry, Me.lblPhone, Me.txtPhone, Me.ckPhone, Me.lblMobile, Me.txtMobile, Me.ckMobile, Me.lblFax, Me.txtFax, Me.ckFax, Me.lblEmail, Me.txtEmail, Me.ckEmail, Me.lblWebSite, Me.txtWebSite, Me.ckWebSite, Me.lblObservation, Me.txtObservation, Me.ckObservation, Me.chkHidden, Me.ckHidden, Me.chkHiddenCode, Me.ckHiddenCode})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "frmContractor"
        Me.Text = "Contractor"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub
    Friend WithEvents lblCode As System.Windows.Forms.Label
    Friend WithEvents txtCode As System.Windows.Forms.TextBox
    Friend WithEvents lblReference As System.Windows.Forms.Label
    Friend WithEvents txtReference As System.Windows.Forms.TextBox
    Friend WithEvents ckReference As System.Windows.Forms.CheckBox
    Friend WithEvents lblSociety As System.Windows.Forms.Label
    Friend WithEvents txtSociety As System.Windows.Forms.TextBox
    Friend WithEvents ckSociety As System.Windows.Forms.CheckBox
    Friend WithEvents lblAddress As System.Windows.Forms.Label
    Friend WithEvents txtAddress As System.Windows.Forms.TextBox
    Friend WithEvents ckAddress As System.Windows.Forms.CheckBox
    Friend WithEvents lblPostalCode As System.Windows.Forms.Label
    Friend WithEvents txtPostalCode As System.Windows.Forms.TextBox
    Friend WithEvents ckPostalCode As System.Windows.Forms.CheckBox
    Friend WithEvents lblCity As System.Windows.Forms.Label
    Friend WithEvents txtCity As System.Windows.Forms.TextBox
    Friend WithEvents ckCity As System.Windows.Forms.CheckBox
    Friend WithEvents lblCountry As System.Windows.Forms.Label
    Friend WithEvents txtCountry As System.Windows.Forms.TextBox
    Friend WithEvents ckCountry As System.Windows.Forms.CheckBox
    Friend WithEvents lblPhone As System.Windows.Forms.Label
    Friend WithEvents txtPhone As System.Windows.Forms.TextBox
    Friend WithEvents ckPhone As System.Windows.Forms.CheckBox
    Friend WithEvents lblMobile As System.Windows.Forms.Label
    Friend WithEvents txtMobile As System.Windows.Forms.TextBox
    Friend WithEvents ckMobile As System.Windows.Forms.CheckBox
    Friend WithEvents lblFax As System.Windows.Forms.Label
    Friend WithEvents txtFax As System.Windows.Forms.TextBox
    Friend WithEvents ckFax As System.Windows.Forms.CheckBox
    Friend WithEvents lblEmail As System.Windows.Forms.Label
    Friend WithEvents txtEmail As System.Windows.Forms.TextBox
    Friend WithEvents ckEmail As System.Windows.Forms.CheckBox
    Friend WithEvents lblWebSite As System.Windows.Forms.Label
    Friend WithEvents txtWebSite As System.Windows.Forms.TextBox
    Friend WithEvents ckWebSite As System.Windows.Forms.CheckBox
    Friend WithEvents lblObservation As System.Windows.Forms.Label
    Friend WithEvents txtObservation As System.Windows.Forms.TextBox
    Friend WithEvents ckObservation As System.Windows.Forms.CheckBox
    Friend WithEvents chkHidden As System.Windows.Forms.CheckBox
    Friend WithEvents ckHidden As System.Windows.Forms.CheckBox
    Friend WithEvents chkHiddenCode As System.Windows.Forms.CheckBox
    Friend WithEvents ckHiddenCode As System.Windows.Forms.CheckBox
End Class
