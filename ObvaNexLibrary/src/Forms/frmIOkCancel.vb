''' <summary>
''' Base of the dialogs closed by OK or Cancel (every plug-in's frmOption, frmGenerate,
''' frmParameters, frmPDFFrom, the property dialogs). btOK and btCancel belong to this class: the
''' Designer files of the derived forms lay them out without declaring them. btOK closes with
''' DialogResult.OK and btCancel with DialogResult.Cancel; a FormClosing handler of the derived
''' form may still keep the dialog open with e.Cancel.
''' </summary>
Public Class frmIOkCancel
    Inherits frmIFORM

    Protected Friend WithEvents btOK As System.Windows.Forms.Button
    Protected Friend WithEvents btCancel As System.Windows.Forms.Button

    Public Sub New()
        MyBase.New()
        InitializeOkCancel()
    End Sub

    Private Sub InitializeOkCancel()
        btOK = New System.Windows.Forms.Button()
        btCancel = New System.Windows.Forms.Button()
        SuspendLayout()
        ClientSize = New Size(384, 161)
        '
        'btOK
        '
        btOK.DialogResult = System.Windows.Forms.DialogResult.OK
        btOK.Location = New Point(216, 130)
        btOK.Name = "btOK"
        btOK.Size = New Size(75, 23)
        btOK.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btOK.TabIndex = 1000
        btOK.Text = "OK"
        btOK.UseVisualStyleBackColor = True
        '
        'btCancel
        '
        btCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        btCancel.Location = New Point(297, 130)
        btCancel.Name = "btCancel"
        btCancel.Size = New Size(75, 23)
        btCancel.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btCancel.TabIndex = 1001
        btCancel.Text = "Cancel"
        btCancel.UseVisualStyleBackColor = True
        '
        'frmIOkCancel
        '
        AcceptButton = btOK
        CancelButton = btCancel
        Controls.Add(btOK)
        Controls.Add(btCancel)
        MaximizeBox = False
        MinimizeBox = False
        ShowIcon = False
        StartPosition = FormStartPosition.CenterParent
        ResumeLayout(False)
    End Sub

    ''' <summary>
    ''' Buttons that the derived form left where this class put them go to the bottom right corner
    ''' of the size the derived form gave the window (Mono does not move anchored controls when
    ''' the window is resized while its layout is suspended, as InitializeComponent does).
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        If btCancel.Location = New Point(297, 130) Then btCancel.Location = New Point(ClientSize.Width - 12 - btCancel.Width, ClientSize.Height - 8 - btCancel.Height)
        If btOK.Location = New Point(216, 130) Then btOK.Location = New Point(btCancel.Left - 6 - btOK.Width, btCancel.Top)
        MyBase.OnLoad(e)
    End Sub

    ''' <summary>
    ''' OK can be pressed (also through the Enter key).
    ''' </summary>
    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public Property OkEnabled() As Boolean
        Get
            Return btOK.Enabled
        End Get
        Set(ByVal value As Boolean)
            btOK.Enabled = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public Property CancelEnabled() As Boolean
        Get
            Return btCancel.Enabled
        End Get
        Set(ByVal value As Boolean)
            btCancel.Enabled = value
        End Set
    End Property

    ''' <summary>
    ''' For a dialog that can only be looked at: OK disappears and Enter no longer closes it.
    ''' </summary>
    Public Sub SetOkHide()
        btOK.Visible = False
        btOK.Enabled = False
        AcceptButton = Nothing
    End Sub

End Class
