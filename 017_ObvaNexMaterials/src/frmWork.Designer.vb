<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmWork
    Inherits frmPropertyMaterials

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblCode = New System.Windows.Forms.Label()
        Me.txtCode = New System.Windows.Forms.TextBox()
        Me.lblReference = New System.Windows.Forms.Label()
        Me.txtReference = New System.Windows.Forms.TextBox()
        Me.ckReference = New System.Windows.Forms.CheckBox()
        Me.lblTitle = New System.Windows.Forms.Label()
        Me.txtTitle = New System.Windows.Forms.TextBox()
        Me.ckTitle = New System.Windows.Forms.CheckBox()
        Me.lblDescription = New System.Windows.Forms.Label()
        Me.txtDescription = New System.Windows.Forms.TextBox()
        Me.ckDescription = New System.Windows.Forms.CheckBox()
        Me.lblUnit = New System.Windows.Forms.Label()
        Me.txtUnit = New System.Windows.Forms.TextBox()
        Me.ckUnit = New System.Windows.Forms.CheckBox()
        Me.lblPrice_Purchase = New System.Windows.Forms.Label()
        Me.numPrice_Purchase = New System.Windows.Forms.NumericUpDown()
        Me.ckPrice_Purchase = New System.Windows.Forms.CheckBox()
        Me.lblPrice_RateFG = New System.Windows.Forms.Label()
        Me.numPrice_RateFG = New System.Windows.Forms.NumericUpDown()
        Me.ckPrice_RateFG = New System.Windows.Forms.CheckBox()
        Me.lblPrice_RateBen = New System.Windows.Forms.Label()
        Me.numPrice_RateBen = New System.Windows.Forms.NumericUpDown()
        Me.ckPrice_RateBen = New System.Windows.Forms.CheckBox()
        Me.lblPrice_CodeVAT = New System.Windows.Forms.Label()
        Me.numPrice_CodeVAT = New System.Windows.Forms.NumericUpDown()
        Me.ckPrice_CodeVAT = New System.Windows.Forms.CheckBox()
        Me.chkHidden = New System.Windows.Forms.CheckBox()
        Me.ckHidden = New System.Windows.Forms.CheckBox()
        Me.chkHiddenCode = New System.Windows.Forms.CheckBox()
        Me.ckHiddenCode = New System.Windows.Forms.CheckBox()
        Me.chkHiddenPrice = New System.Windows.Forms.CheckBox()
        Me.ckHiddenPrice = New System.Windows.Forms.CheckBox()
        Me.chkHiddenQty = New System.Windows.Forms.CheckBox()
        Me.ckHiddenQty = New System.Windows.Forms.CheckBox()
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
        Me.lblTitle.AutoSize = True
        Me.lblTitle.Location = New System.Drawing.Point(8, 67)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Text = "Title"
        Me.txtTitle.Location = New System.Drawing.Point(130, 64)
        Me.txtTitle.Name = "txtTitle"
        Me.txtTitle.Size = New System.Drawing.Size(250, 20)
        Me.ckTitle.AutoSize = True
        Me.ckTitle.Location = New System.Drawing.Point(390, 67)
        Me.ckTitle.Name = "ckTitle"
        Me.ckTitle.Visible = False
        Me.lblDescription.AutoSize = True
        Me.lblDescription.Location = New System.Drawing.Point(8, 93)
        Me.lblDescription.Name = "lblDescription"
        Me.lblDescription.Text = "Description"
        Me.txtDescription.Location = New System.Drawing.Point(130, 90)
        Me.txtDescription.Name = "txtDescription"
        Me.txtDescription.Size = New System.Drawing.Size(250, 60)
        Me.txtDescription.Multiline = True
        Me.ckDescription.AutoSize = True
        Me.ckDescription.Location = New System.Drawing.Point(390, 93)
        Me.ckDescription.Name = "ckDescription"
        Me.ckDescription.Visible = False
        Me.lblUnit.AutoSize = True
        Me.lblUnit.Location = New System.Drawing.Point(8, 159)
        Me.lblUnit.Name = "lblUnit"
        Me.lblUnit.Text = "Unit"
        Me.txtUnit.Location = New System.Drawing.Point(130, 156)
        Me.txtUnit.Name = "txtUnit"
        Me.txtUnit.Size = New System.Drawing.Size(250, 20)
        Me.ckUnit.AutoSize = True
        Me.ckUnit.Location = New System.Drawing.Point(390, 159)
        Me.ckUnit.Name = "ckUnit"
        Me.ckUnit.Visible = False
        Me.lblPrice_Purchase.AutoSize = True
        Me.lblPrice_Purchase.Location = New System.Drawing.Point(8, 185)
        Me.lblPrice_Purchase.Name = "lblPrice_Purchase"
        Me.lblPrice_Purchase.Text = "Purchase price"
        Me.numPrice_Purchase.Location = New System.Drawing.Point(130, 182)
        Me.numPrice_Purchase.Name = "numPrice_Purchase"
        Me.numPrice_Purchase.Size = New System.Drawing.Size(250, 20)
        Me.numPrice_Purchase.DecimalPlaces = 2
        Me.numPrice_Purchase.Maximum = New Decimal(999999999)
        Me.numPrice_Purchase.Minimum = New Decimal(-999999999)
        Me.ckPrice_Purchase.AutoSize = True
        Me.ckPrice_Purchase.Location = New System.Drawing.Point(390, 185)
        Me.ckPrice_Purchase.Name = "ckPrice_Purchase"
        Me.ckPrice_Purchase.Visible = False
        Me.lblPrice_RateFG.AutoSize = True
        Me.lblPrice_RateFG.Location = New System.Drawing.Point(8, 211)
        Me.lblPrice_RateFG.Name = "lblPrice_RateFG"
        Me.lblPrice_RateFG.Text = "Overheads rate"
        Me.numPrice_RateFG.Location = New System.Drawing.Point(130, 208)
        Me.numPrice_RateFG.Name = "numPrice_RateFG"
        Me.numPrice_RateFG.Size = New System.Drawing.Size(250, 20)
        Me.numPrice_RateFG.DecimalPlaces = 2
        Me.numPrice_RateFG.Maximum = New Decimal(999999999)
        Me.numPrice_RateFG.Minimum = New Decimal(-999999999)
        Me.ckPrice_RateFG.AutoSize = True
        Me.ckPrice_RateFG.Location = New System.Drawing.Point(390, 211)
        Me.ckPrice_RateFG.Name = "ckPrice_RateFG"
        Me.ckPrice_RateFG.Visible = False
        Me.lblPrice_RateBen.AutoSize = True
        Me.lblPrice_RateBen.Location = New System.Drawing.Point(8, 237)
        Me.lblPrice_RateBen.Name = "lblPrice_RateBen"
        Me.lblPrice_RateBen.Text = "Profit rate"
        Me.numPrice_RateBen.Location = New System.Drawing.Point(130, 234)
        Me.numPrice_RateBen.Name = "numPrice_RateBen"
        Me.numPrice_RateBen.Size = New System.Drawing.Size(250, 20)
        Me.numPrice_RateBen.DecimalPlaces = 2
        Me.numPrice_RateBen.Maximum = New Decimal(999999999)
        Me.numPrice_RateBen.Minimum = New Decimal(-999999999)
        Me.ckPrice_RateBen.AutoSize = True
        Me.ckPrice_RateBen.Location = New System.Drawing.Point(390, 237)
        Me.ckPrice_RateBen.Name = "ckPrice_RateBen"
        Me.ckPrice_RateBen.Visible = False
        Me.lblPrice_CodeVAT.AutoSize = True
        Me.lblPrice_CodeVAT.Location = New System.Drawing.Point(8, 263)
        Me.lblPrice_CodeVAT.Name = "lblPrice_CodeVAT"
        Me.lblPrice_CodeVAT.Text = "VAT code"
        Me.numPrice_CodeVAT.Location = New System.Drawing.Point(130, 260)
        Me.numPrice_CodeVAT.Name = "numPrice_CodeVAT"
        Me.numPrice_CodeVAT.Size = New System.Drawing.Size(250, 20)
        Me.numPrice_CodeVAT.Maximum = New Decimal(99999)
        Me.ckPrice_CodeVAT.AutoSize = True
        Me.ckPrice_CodeVAT.Location = New System.Drawing.Point(390, 263)
        Me.ckPrice_CodeVAT.Name = "ckPrice_CodeVAT"
        Me.ckPrice_CodeVAT.Visible = False
        Me.chkHidden.Location = New System.Drawing.Point(130, 286)
        Me.chkHidden.Name = "chkHidden"
        Me.chkHidden.Size = New System.Drawing.Size(250, 20)
        Me.chkHidden.Text = "Hidden"
        Me.ckHidden.AutoSize = True
        Me.ckHidden.Location = New System.Drawing.Point(390, 289)
        Me.ckHidden.Name = "ckHidden"
        Me.ckHidden.Visible = False
        Me.chkHiddenCode.Location = New System.Drawing.Point(130, 312)
        Me.chkHiddenCode.Name = "chkHiddenCode"
        Me.chkHiddenCode.Size = New System.Drawing.Size(250, 20)
        Me.chkHiddenCode.Text = "Hidden code"
        Me.ckHiddenCode.AutoSize = True
        Me.ckHiddenCode.Location = New System.Drawing.Point(390, 315)
        Me.ckHiddenCode.Name = "ckHiddenCode"
        Me.ckHiddenCode.Visible = False
        Me.chkHiddenPrice.Location = New System.Drawing.Point(130, 338)
        Me.chkHiddenPrice.Name = "chkHiddenPrice"
        Me.chkHiddenPrice.Size = New System.Drawing.Size(250, 20)
        Me.chkHiddenPrice.Text = "Hidden price"
        Me.ckHiddenPrice.AutoSize = True
        Me.ckHiddenPrice.Location = New System.Drawing.Point(390, 341)
        Me.ckHiddenPrice.Name = "ckHiddenPrice"
        Me.ckHiddenPrice.Visible = False
        Me.chkHiddenQty.Location = New System.Drawing.Point(130, 364)
        Me.chkHiddenQty.Name = "chkHiddenQty"
        Me.chkHiddenQty.Size = New System.Drawing.Size(250, 20)
        Me.chkHiddenQty.Text = "Hidden quantity"
        Me.ckHiddenQty.AutoSize = True
        Me.ckHiddenQty.Location = New System.Drawing.Point(390, 367)
        Me.ckHiddenQty.Name = "ckHiddenQty"
        Me.ckHiddenQty.Visible = False
        '
        'frmWork
        '
        Me.ClientSize = New System.Drawing.Size(420, 450)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.lblCode, Me.txtCode, Me.lblReference, Me.txtReference, Me.ckReference, Me.lblTitle, Me.txtTitle, Me.ckTitle, Me.lblDescription, Me.txtDescription, Me.ckDescription, Me.lblUnit, Me.txtUnit, Me.ckUnit, Me.lblPrice_Purchase, Me.numPrice_Purchase, Me.ckPrice_Purchase, Me.lblPrice_RateFG, Me.numPrice_RateFG, Me.ckPrice_RateFG, Me.lblPrice_RateBen, Me.numPrice_RateBen, Me.ckPrice_RateBen, Me.lblPrice_CodeVAT, Me.numPrice_CodeVAT, Me.ckPrice_CodeVAT, Me.chkHidden, Me.ckHidden, Me.chkHiddenCode, Me.ckHiddenCode, Me.chkHiddenPrice, Me.ckHiddenPrice, Me.chkHiddenQty, Me.ckHiddenQty})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "frmWork"
        Me.Text = "Work"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub
    Friend WithEvents lblCode As System.Windows.Forms.Label
    Friend WithEvents txtCode As System.Windows.Forms.TextBox
    Friend WithEvents lblReference As System.Windows.Forms.Label
    Friend WithEvents txtReference As System.Windows.Forms.TextBox
    Friend WithEvents ckReference As System.Windows.Forms.CheckBox
    Friend WithEvents lblTitle As System.Windows.Forms.Label
    Friend WithEvents txtTitle As System.Windows.Forms.TextBox
    Friend WithEvents ckTitle As System.Windows.Forms.CheckBox
    Friend WithEvents lblDescription As System.Windows.Forms.Label
    Friend WithEvents txtDescription As System.Windows.Forms.TextBox
    Friend WithEvents ckDescription As System.Windows.Forms.CheckBox
    Friend WithEvents lblUnit As System.Windows.Forms.Label
    Friend WithEvents txtUnit As System.Windows.Forms.TextBox
    Friend WithEvents ckUnit As System.Windows.Forms.CheckBox
    Friend WithEvents lblPrice_Purchase As System.Windows.Forms.Label
    Friend WithEvents numPrice_Purchase As System.Windows.Forms.NumericUpDown
    Friend WithEvents ckPrice_Purchase As System.Windows.Forms.CheckBox
    Friend WithEvents lblPrice_RateFG As System.Windows.Forms.Label
    Friend WithEvents numPrice_RateFG As System.Windows.Forms.NumericUpDown
    Friend WithEvents ckPrice_RateFG As System.Windows.Forms.CheckBox
    Friend WithEvents lblPrice_RateBen As System.Windows.Forms.Label
    Friend WithEvents numPrice_RateBen As System.Windows.Forms.NumericUpDown
    Friend WithEvents ckPrice_RateBen As System.Windows.Forms.CheckBox
    Friend WithEvents lblPrice_CodeVAT As System.Windows.Forms.Label
    Friend WithEvents numPrice_CodeVAT As System.Windows.Forms.NumericUpDown
    Friend WithEvents ckPrice_CodeVAT As System.Windows.Forms.CheckBox
    Friend WithEvents chkHidden As System.Windows.Forms.CheckBox
    Friend WithEvents ckHidden As System.Windows.Forms.CheckBox
    Friend WithEvents chkHiddenCode As System.Windows.Forms.CheckBox
    Friend WithEvents ckHiddenCode As System.Windows.Forms.CheckBox
    Friend WithEvents chkHiddenPrice As System.Windows.Forms.CheckBox
    Friend WithEvents ckHiddenPrice As System.Windows.Forms.CheckBox
    Friend WithEvents chkHiddenQty As System.Windows.Forms.CheckBox
    Friend WithEvents ckHiddenQty As System.Windows.Forms.CheckBox
End Class
