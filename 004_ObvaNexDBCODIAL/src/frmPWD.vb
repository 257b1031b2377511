''' <summary>
''' Asks the password of the sales representative for Generate_Codial, which looks it up in [MECA]
''' once the dialog closed with OK.
''' </summary>
Public Class frmPWD
    Inherits Library.frmIOkCancel

    Friend WithEvents lblPWD As System.Windows.Forms.Label
    Public WithEvents txtPWD As System.Windows.Forms.TextBox

    Public Sub New(ByVal Generator As Generate_Codial)
        MyBase.New()
        lblPWD = New System.Windows.Forms.Label()
        txtPWD = New System.Windows.Forms.TextBox()
        SuspendLayout()
        lblPWD.AutoSize = True
        lblPWD.Location = New Point(12, 15)
        lblPWD.Name = "lblPWD"
        lblPWD.Text = "Password of the sales representative:"
        txtPWD.Location = New Point(12, 38)
        txtPWD.Name = "txtPWD"
        txtPWD.PasswordChar = "*"c
        txtPWD.Size = New Size(360, 20)
        txtPWD.TabIndex = 0
        ClientSize = New Size(384, 101)
        Controls.Add(lblPWD)
        Controls.Add(txtPWD)
        FormBorderStyle = FormBorderStyle.FixedDialog
        Name = "frmPWD"
        ShowInTaskbar = False
        Text = Generator.Name
        ResumeLayout(False)
        PerformLayout()
    End Sub
End Class
