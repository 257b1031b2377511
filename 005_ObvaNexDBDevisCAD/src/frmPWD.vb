''' <summary>
''' Asks the user name and password of a secured Access database (security file) when the
''' connection of DefinePlugin or a conversion is refused; Remember keeps the password in the
''' registry.
''' </summary>
Public Class frmPWD
    Inherits Library.frmIOkCancel

    ''' <summary>
    ''' The controls stay Friend; outside the assembly the values are reached only through UserName,
    ''' PWD and Remember.
    ''' </summary>
    Friend WithEvents lblUserName As System.Windows.Forms.Label
    Friend WithEvents txtUserName As System.Windows.Forms.TextBox
    Friend WithEvents lblPWD As System.Windows.Forms.Label
    Friend WithEvents txtPWD As System.Windows.Forms.TextBox
    Friend WithEvents chkRemember As System.Windows.Forms.CheckBox

    ''' <summary>
    ''' There are no parameters. Any values shown come from the three properties, set before the
    ''' dialog is displayed.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        lblUserName = New System.Windows.Forms.Label()
        txtUserName = New System.Windows.Forms.TextBox()
        lblPWD = New System.Windows.Forms.Label()
        txtPWD = New System.Windows.Forms.TextBox()
        chkRemember = New System.Windows.Forms.CheckBox()
        SuspendLayout()
        lblUserName.AutoSize = True
        lblUserName.Location = New Point(12, 15)
        lblUserName.Name = "lblUserName"
        lblUserName.Text = "User name:"
        txtUserName.Location = New Point(120, 12)
        txtUserName.Name = "txtUserName"
        txtUserName.Size = New Size(252, 20)
        txtUserName.TabIndex = 0
        lblPWD.AutoSize = True
        lblPWD.Location = New Point(12, 41)
        lblPWD.Name = "lblPWD"
        lblPWD.Text = "Password:"
        txtPWD.Location = New Point(120, 38)
        txtPWD.Name = "txtPWD"
        ' The mask changes only the display; Text, and so PWD, returns the characters as typed.
        txtPWD.PasswordChar = "*"c
        txtPWD.Size = New Size(252, 20)
        txtPWD.TabIndex = 1
        chkRemember.AutoSize = True
        chkRemember.Location = New Point(120, 64)
        chkRemember.Name = "chkRemember"
        chkRemember.TabIndex = 2
        chkRemember.Text = "Remember the password"
        ClientSize = New Size(384, 121)
        Controls.Add(lblUserName)
        Controls.Add(txtUserName)
        Controls.Add(lblPWD)
        Controls.Add(txtPWD)
        Controls.Add(chkRemember)
        FormBorderStyle = FormBorderStyle.FixedDialog
        Name = "frmPWD"
        ShowInTaskbar = False
        Text = "Password"
        ResumeLayout(False)
        PerformLayout()
    End Sub

    ''' <summary>
    ''' No copy is kept: the property is the text box itself, so the getter returns exactly what was
    ''' typed, spaces included.
    ''' </summary>
    Public Property UserName() As String
        Get
            Return txtUserName.Text
        End Get
        Set(ByVal value As String)
            txtUserName.Text = value
        End Set
    End Property

    ''' <summary>
    ''' PWD may be empty; nothing here checks it or trims it.
    ''' </summary>
    Public Property PWD() As String
        Get
            Return txtPWD.Text
        End Get
        Set(ByVal value As String)
            txtPWD.Text = value
        End Set
    End Property

    ''' <summary>
    ''' This only mirrors the check box; the form itself writes nothing to the registry.
    ''' </summary>
    Public Property Remember() As Boolean
        Get
            Return chkRemember.Checked
        End Get
        Set(ByVal value As Boolean)
            chkRemember.Checked = value
        End Set
    End Property
End Class
