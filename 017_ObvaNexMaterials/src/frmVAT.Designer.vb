<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmVAT
    Inherits frmPropertyMaterials

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblCode = New System.Windows.Forms.Label()
        Me.txtCode = New System.Windows.Forms.TextBox()
        Me.lblRate = New System.Windows.Forms.Label()
        Me.numRate = New System.Windows.Forms.NumericUpDown()
        Me.ckRate = New System.Windows.Forms.CheckBox()
        Me.SuspendLayout()
        Me.lblCode.AutoSize = True
        Me.lblCode.Location = New System.Drawing.Point(8, 15)
        Me.lblCode.Name = "lblCode"
        Me.lblCode.Text = "Code"
        Me.txtCode.Location = New System.Drawing.Point(130, 12)
        Me.txtCode.Name = "txtCode"
        Me.txtCode.Size = New System.Drawing.Size(250, 20)
        Me.lblRate.AutoSize = True
        Me.lblRate.Location = New System.Drawing.Point(8, 41)
        Me.lblRate.Name = "lblRate"
        Me.lblRate.Text = "Rate"
        Me.numRate.Location = New System.Drawing.Point(130, 38)
        Me.numRate.Name = "numRate"
        Me.numRate.Size = New System.Drawing.Size(250, 20)
        Me.numRate.DecimalPlaces = 2
        Me.numRate.Maximum = New Decimal(999999999)
        Me.numRate.Minimum = New Decimal(-999999999)
        Me.ckRate.AutoSize = True
        Me.ckRate.Location = New System.Drawing.Point(390, 41)
        Me.ckRate.Name = "ckRate"
        Me.ckRate.Visible = False
        '
        'frmVAT
        '
        Me.ClientSize = New System.Drawing.Size(420, 124)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.lblCode, Me.txtCode, Me.lblRate, Me.numRate, Me.ckRate})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "frmVAT"
        Me.Text = "VAT"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub
    Friend WithEvents lblCode As System.Windows.Forms.Label
    Friend WithEvents txtCode As System.Windows.Forms.TextBox
    Friend WithEvents lblRate As System.Windows.Forms.Label
    Friend WithEvents numRate As System.Windows.Forms.NumericUpDown
    Friend WithEvents ckRate As System.Windows.Forms.CheckBox
End Class
