<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmBuildingContract
    Inherits frmPropertyMaterials

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblCode = New System.Windows.Forms.Label()
        Me.txtCode = New System.Windows.Forms.TextBox()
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
        Me.lblDescription.AutoSize = True
        Me.lblDescription.Location = New System.Drawing.Point(8, 67)
        Me.lblDescription.Name = "lblDescription"
        Me.lblDescription.Text = "Description"
        Me.txtDescription.Location = New System.Drawing.Point(130, 64)
        Me.txtDescription.Name = "txtDescription"
        Me.txtDescription.Size = New System.Drawing.Size(250, 60)
        Me.txtDescription.Multiline = True
        Me.ckDescription.AutoSize = True
        Me.ckDescription.Location = New System.Drawing.Point(390, 67)
        Me.ckDescription.Name = "ckDescription"
        Me.ckDescription.Visible = False
        Me.chkHidden.Location = New System.Drawing.Point(130, 130)
        Me.chkHidden.Name = "chkHidden"
        Me.chkHidden.Size = New System.Drawing.Size(250, 20)
        Me.chkHidden.Text = "Hidden"
        Me.ckHidden.AutoSize = True
        Me.ckHidden.Location = New System.Drawing.Point(390, 133)
        Me.ckHidden.Name = "ckHidden"
        Me.ckHidden.Visible = False
        Me.chkHiddenCode.Location = New System.Drawing.Point(130, 156)
        Me.chkHiddenCode.Name = "chkHiddenCode"
        Me.chkHiddenCode.Size = New System.Drawing.Size(250, 20)
        Me.chkHiddenCode.Text = "Hidden code"
        Me.ckHiddenCode.AutoSize = True
        Me.ckHiddenCode.Location = New System.Drawing.Point(390, 159)
        Me.ckHiddenCode.Name = "ckHiddenCode"
        Me.ckHiddenCode.Visible = False
        Me.chkHiddenPrice.Location = New System.Drawing.Point(130, 182)
        Me.chkHiddenPrice.Name = "chkHiddenPrice"
        Me.chkHiddenPrice.Size = New System.Drawing.Size(250, 20)
        Me.chkHiddenPrice.Text = "Hidden price"
        Me.ckHiddenPrice.AutoSize = True
        Me.ckHiddenPrice.Location = New System.Drawing.Point(390, 185)
        Me.ckHiddenPrice.Name = "ckHiddenPrice"
        Me.ckHiddenPrice.Visible = False
        Me.chkHiddenQty.Location = New System.Drawing.Point(130, 208)
        Me.chkHiddenQty.Name = "chkHiddenQty"
        Me.chkHiddenQty.Size = New System.Drawing.Size(250, 20)
        Me.chkHiddenQty.Text = "Hidden quantity"
        Me.ckHiddenQty.AutoSize = True
        Me.ckHiddenQty.Location = New System.Drawing.Point(390, 211)
        Me.ckHiddenQty.Name = "ckHiddenQty"
        Me.ckHiddenQty.Visible = False
        '
        'frmBuildingContract
        '
        Me.ClientSize = New System.Drawing.Size(420, 294)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.lblCode, Me.txtCode, Me.lblTitle, Me.txtTitle, Me.ckTitle, Me.lblDescription, Me.txtDescription, Me.ckDescription, Me.chkHidden, Me.ckHidden, Me.chkHiddenCode, Me.ckHiddenCode, Me.chkHiddenPrice, Me.ckHiddenPrice, Me.chkHiddenQty, Me.ckHiddenQty})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "frmBuildingContract"
        Me.Text = "Building contract"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub
    Friend WithEvents lblCode As System.Windows.Forms.Label
    Friend WithEvents txtCode As System.Windows.Forms.TextBox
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
    Friend WithEvents chkHiddenPrice As System.Windows.Forms.CheckBox
    Friend WithEvents ckHiddenPrice As System.Windows.Forms.CheckBox
    Friend WithEvents chkHiddenQty As System.Windows.Forms.CheckBox
    Friend WithEvents ckHiddenQty As System.Windows.Forms.CheckBox
End Class
