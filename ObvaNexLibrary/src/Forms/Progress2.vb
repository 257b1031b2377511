''' <summary>
''' A progress window shown (Show) while the caller loops in the window's thread: the caller sets
''' Count, then Index at each step; each step lets the window repaint and take a click on Cancel
''' (when Cancelable), after which Cancelled is True and the caller stops its loop.
''' </summary>
Public Class Progress2
    Inherits System.Windows.Forms.Form

    Friend WithEvents lblTitle As System.Windows.Forms.Label
    Friend WithEvents pbProgress As System.Windows.Forms.ProgressBar
    Friend WithEvents btCancel As System.Windows.Forms.Button

    Private mCancelled As Boolean = False

    Public Sub New(ByVal Title As String, ByVal Cancelable As Boolean)
        MyBase.New()
        InitializeComponent()
        lblTitle.Text = Title
        Text = Title
        btCancel.Enabled = Cancelable
    End Sub

    Private Sub InitializeComponent()
        lblTitle = New System.Windows.Forms.Label()
        pbProgress = New System.Windows.Forms.ProgressBar()
        btCancel = New System.Windows.Forms.Button()
        SuspendLayout()
        lblTitle.Location = New Point(12, 9)
        lblTitle.Name = "lblTitle"
        lblTitle.Size = New Size(376, 30)
        pbProgress.Location = New Point(12, 42)
        pbProgress.Name = "pbProgress"
        pbProgress.Size = New Size(376, 20)
        btCancel.Location = New Point(313, 70)
        btCancel.Name = "btCancel"
        btCancel.Size = New Size(75, 23)
        btCancel.Text = "Cancel"
        ClientSize = New Size(400, 102)
        Controls.Add(lblTitle)
        Controls.Add(pbProgress)
        Controls.Add(btCancel)
        FormBorderStyle = FormBorderStyle.FixedDialog
        Name = "Progress2"
        ShowIcon = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterScreen
        TopMost = True
        ResumeLayout(False)
    End Sub

    ''' <summary>Number of steps.</summary>
    Public Property Count() As Integer
        Get
            Return pbProgress.Maximum
        End Get
        Set(ByVal value As Integer)
            pbProgress.Maximum = Math.Max(0, value)
        End Set
    End Property

    ''' <summary>Current step (0 to Count).</summary>
    Public Property Index() As Integer
        Get
            Return pbProgress.Value
        End Get
        Set(ByVal value As Integer)
            pbProgress.Value = Math.Max(0, Math.Min(pbProgress.Maximum, value))
            If Visible Then Application.DoEvents()
        End Set
    End Property

    ''' <summary>True once Cancel was pressed.</summary>
    Public ReadOnly Property Cancelled() As Boolean
        Get
            Return mCancelled
        End Get
    End Property

    Public Shadows Sub Show()
        MyBase.Show()
        Application.DoEvents()
    End Sub

    Private Sub btCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btCancel.Click
        mCancelled = True
        btCancel.Enabled = False
    End Sub

End Class
