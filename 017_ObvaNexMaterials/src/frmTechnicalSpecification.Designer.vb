<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmTechnicalSpecification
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
        Me.chkHidden.Location = New System.Drawing.Point(130, 156)
        Me.chkHidden.Name = "chkHidden"
        Me.chkHidden.Size = New System.Drawing.Size(250, 20)
        Me.chkHidden.Text = "Hidden"
        Me.ckHidden.AutoSize = True
        Me.ckHidden.Location = New System.Drawing.Point(390, 159)
        Me.ckHidden.Name = "ckHidden"
        Me.ckHidden.Visible = False
        Me.chkHiddenCode.Location = New System.Drawing.Point(130, 182)
        Me.chkHiddenCode.Name = "chkHiddenCode"
        Me.chkHiddenCode.Size = New System.Drawing.Size(250, 20)
        Me.chkHiddenCode.Text = "Hidden code"
        Me.ckHiddenCode.AutoSize = True
        Me.ckHiddenCode.Location = New System.Drawing.Point(390, 185)
        Me.ckHiddenCode.Name = "ckHiddenCode"
        Me.ckHiddenCode.Visible = False
        '
        'frmTechnicalSpecification
        '
        Me.ClientSize = New System.Drawing.Size(420, 268)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.lblCode, Me.txtCode, Me.lblReference, Me.txtReference, Me.ckReference, Me.lblTitle, Me.txtTitle, Me.ckTitle, Me.lblDescription, Me.txtDescription, Me.ckDescription, Me.chkHidden, Me.ckHidden, Me.chkHiddenCode, Me.ckHiddenCode})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "frmTechnicalSpecification"
        Me.Text = "Technical specification"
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
    Friend WithEvents chkHidden As System.Windows.Forms.CheckBox
    Friend WithEvents ckHidden As System.Windows.Forms.CheckBox
    Friend WithEvents chkHiddenCode As System.Windows.Forms.CheckBox
    Friend WithEvents ckHiddenCode As System.Windows.Forms.CheckBox
End Class
