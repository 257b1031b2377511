<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDimension
    Inherits frmPropertyMaterials

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblCode = New System.Windows.Forms.Label()
        Me.txtCode = New System.Windows.Forms.TextBox()
        Me.lblTitle = New System.Windows.Forms.Label()
        Me.txtTitle = New System.Windows.Forms.TextBox()
        Me.ckTitle = New System.Windows.Forms.CheckBox()
        Me.lblArround = New System.Windows.Forms.Label()
        Me.numArround = New System.Windows.Forms.NumericUpDown()
        Me.ckArround = New System.Windows.Forms.CheckBox()
        Me.chkHidden = New System.Windows.Forms.CheckBox()
        Me.ckHidden = New System.Windows.Forms.CheckBox()
        Me.SuspendLayout()
        Me.lblCode.AutoSize = True
        Me.lblCode.Location = New System.Drawing.Point(8, 15)
        Me.lblCode.Name = "lblCode"
        Me.lblCode.Text = "Code"
        Me.txtCode.Location = New System.Drawing.Point(130, 12)
        Me.txtCode.Name = "txtCode"
        Me.txtCode.Size = New System.Drawing.Size(250, 20)
        Me.lblTitle.AutoSize = True
        Me.lblTitle.Location = New System.Drawing.Point(8, 41)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Text = "Title"
        Me.txtTitle.Location = New System.Drawing.Point(130, 38)
        Me.txtTitle.Name = "txtTitle"
        Me.txtTitle.Size = New System.Drawing.Size(250, 20)
        Me.ckTitle.AutoSize = True
        Me.ckTitle.Location = New System.Drawing.Point(390, 41)
        Me.ckTitle.Name = "ckTitle"
        Me.ckTitle.Visible = False
        Me.lblArround.AutoSize = True
        Me.lblArround.Location = New System.Drawing.Point(8, 67)
        Me.lblArround.Name = "lblArround"
        Me.lblArround.Text = "Rounding"
        Me.numArround.Location = New System.Drawing.Point(130, 64)
        Me.numArround.Name = "numArround"
        Me.numArround.Size = New System.Drawing.Size(250, 20)
        Me.numArround.Maximum = New Decimal(99999)
        Me.ckArround.AutoSize = True
        Me.ckArround.Location = New System.Drawing.Point(390, 67)
        Me.ckArround.Name = "ckArround"
        Me.ckArround.Visible = False
        Me.chkHidden.Location = New System.Drawing.Point(130, 90)
        Me.chkHidden.Name = "chkHidden"
        Me.chkHidden.Size = New System.Drawing.Size(250, 20)
        Me.chkHidden.Text = "Hidden"
        Me.ckHidden.AutoSize = True
        Me.ckHidden.Location = New System.Drawing.Point(390, 93)
        Me.ckHidden.Name = "ckHidden"
        Me.ckHidden.Visible = False
        '
        'frmDimension
        '
        Me.ClientSize = New System.Drawing.Size(420, 176)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.lblCode, Me.txtCode, Me.lblTitle, Me.txtTitle, Me.ckTitle, Me.lblArround, Me.numArround, Me.ckArround, Me.chkHidden, Me.ckHidden})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "frmDimension"
        Me.Text = "Dimension"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub
    Friend WithEvents lblCode As System.Windows.Forms.Label
    Friend WithEvents txtCode As System.Windows.Forms.TextBox
    Friend WithEvents lblTitle As System.Windows.Forms.Label
    Friend WithEvents txtTitle As System.Windows.Forms.TextBox
    Friend WithEvents ckTitle As System.Windows.Forms.CheckBox
    Friend WithEvents lblArround As System.Windows.Forms.Label
    Friend WithEvents numArround As System.Windows.Forms.NumericUpDown
    Friend WithEvents ckArround As System.Windows.Forms.CheckBox
    Friend WithEvents chkHidden As System.Windows.Forms.CheckBox
    Friend WithEvents ckHidden As System.Windows.Forms.CheckBox
End Class
