''' <summary>
''' A message confirmed by OK or refused by Cancel, with the box "Do not show this message again"
''' whose state the caller reads in DontRememder and keeps where it likes.
''' </summary>
Public Class frmMessageRemember
    Inherits frmIOkCancel

    Friend WithEvents lblMessage As System.Windows.Forms.Label
    Friend WithEvents chkDontRemember As System.Windows.Forms.CheckBox

    Public Sub New(ByVal Message As String, ByVal DontRemember As Boolean)
        MyBase.New()
        InitializeComponent()
        lblMessage.Text = Message
        chkDontRemember.Checked = DontRemember
    End Sub

    Private Sub InitializeComponent()
        lblMessage = New System.Windows.Forms.Label()
        chkDontRemember = New System.Windows.Forms.CheckBox()
        SuspendLayout()
        lblMessage.Location = New Point(12, 12)
        lblMessage.Name = "lblMessage"
        lblMessage.Size = New Size(360, 84)
        lblMessage.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        chkDontRemember.AutoSize = True
        chkDontRemember.Location = New Point(12, 104)
        chkDontRemember.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        chkDontRemember.Name = "chkDontRemember"
        chkDontRemember.TabIndex = 0
        chkDontRemember.Text = "Do not show this message again"
        Controls.Add(lblMessage)
        Controls.Add(chkDontRemember)
        FormBorderStyle = FormBorderStyle.FixedDialog
        Name = "frmMessageRemember"
        ShowInTaskbar = False
        Text = Application.ProductName
        ResumeLayout(False)
        PerformLayout()
    End Sub

    ''' <summary>True when the user asked not to see the message again.</summary>
    Public ReadOnly Property DontRememder() As Boolean
        Get
            Return chkDontRemember.Checked
        End Get
    End Property

End Class
