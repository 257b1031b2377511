''' <summary>
''' Runs the BackgroundWorkers given to Add while it is shown (ShowDialog), one bar a worker.
''' Parallel runs them all at once, else one after the other in the order added (workers that
''' share one connection or one output). MultiThread runs them on threads; without it each
''' DoWork runs in the window's thread. The dialog closes with OK once every worker has ended
''' well (AutoClose, else when OK is pressed); with Cancel when a worker was cancelled, by the
''' user (Cancelable) or by itself; with Abort when a worker failed. Response holds the
''' RunWorkerCompletedEventArgs of the worker that failed or was cancelled, else of the last one.
''' </summary>
Public Class Progress
    Inherits System.Windows.Forms.Form

    Private Class WorkItem
        Public Worker As BackgroundWorker
        Public Bar As ProgressBar
        Public Done As Boolean
    End Class

    Friend WithEvents lblTitle As System.Windows.Forms.Label
    Friend WithEvents tlpWorks As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents btOK As System.Windows.Forms.Button
    Friend WithEvents btCancel As System.Windows.Forms.Button

    Private mItems As New List(Of WorkItem)
    Private mCancelable As Boolean
    Private mAutoClose As Boolean
    Private mMultiThread As Boolean
    Private mParallel As Boolean
    Private mResponse As RunWorkerCompletedEventArgs = Nothing
    Private mStarted As Boolean = False
    Private mCancelRequested As Boolean = False

    Public Sub New(ByVal Title As String, ByVal Cancelable As Boolean, ByVal AutoClose As Boolean, ByVal MultiThread As Boolean, ByVal Parallel As Boolean)
        MyBase.New()
        InitializeComponent()
        Me.Title = Title
        mCancelable = Cancelable
        mAutoClose = AutoClose
        mMultiThread = MultiThread
        mParallel = Parallel
        btCancel.Enabled = Cancelable
    End Sub

    Private Sub InitializeComponent()
        lblTitle = New System.Windows.Forms.Label()
        tlpWorks = New System.Windows.Forms.TableLayoutPanel()
        btOK = New System.Windows.Forms.Button()
        btCancel = New System.Windows.Forms.Button()
        SuspendLayout()
        lblTitle.Dock = DockStyle.Top
        lblTitle.Name = "lblTitle"
        lblTitle.Padding = New Padding(6)
        lblTitle.Size = New Size(400, 36)
        tlpWorks.AutoScroll = True
        tlpWorks.ColumnCount = 2
        tlpWorks.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 40.0!))
        tlpWorks.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 60.0!))
        tlpWorks.Location = New Point(6, 40)
        tlpWorks.Name = "tlpWorks"
        tlpWorks.Size = New Size(388, 90)
        tlpWorks.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        btOK.Location = New Point(238, 138)
        btOK.Name = "btOK"
        btOK.Size = New Size(75, 23)
        btOK.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btOK.Text = "OK"
        btOK.Visible = False
        btCancel.Location = New Point(319, 138)
        btCancel.Name = "btCancel"
        btCancel.Size = New Size(75, 23)
        btCancel.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btCancel.Text = "Cancel"
        ClientSize = New Size(400, 168)
        Controls.Add(tlpWorks)
        Controls.Add(lblTitle)
        Controls.Add(btOK)
        Controls.Add(btCancel)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        Name = "Progress"
        ShowIcon = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterScreen
        ResumeLayout(False)
    End Sub

    ''' <summary>Text shown above the bars (and in the title bar); may be set from DoWork.</summary>
    Public Property Title() As String
        Get
            Return lblTitle.Text
        End Get
        Set(ByVal value As String)
            If InvokeRequired Then
                Invoke(New Action(Of String)(AddressOf SetTitle), value)
            Else
                lblTitle.Text = value
                Text = value
            End If
        End Set
    End Property

    Private Sub SetTitle(ByVal v As String)
        Me.Title = v
    End Sub

    ''' <summary>How the run ended; Nothing until a worker completed.</summary>
    Public ReadOnly Property Response() As RunWorkerCompletedEventArgs
        Get
            Return mResponse
        End Get
    End Property

    ''' <summary>Adds a worker, run by ShowDialog, with the caption of its bar.</summary>
    Public Sub Add(ByVal Worker As BackgroundWorker, ByVal Caption As String)
        If Worker Is Nothing Then Return
        Worker.WorkerReportsProgress = True
        Worker.WorkerSupportsCancellation = True
        Dim Item As New WorkItem With {.Worker = Worker, .Bar = New ProgressBar With {.Dock = DockStyle.Fill, .Maximum = 100}}
        mItems.Add(Item)
        tlpWorks.RowCount = mItems.Count
        tlpWorks.RowStyles.Add(New RowStyle(SizeType.Absolute, 26.0!))
        tlpWorks.Controls.Add(New Label With {.Text = Caption, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .AutoEllipsis = True}, 0, mItems.Count - 1)
        tlpWorks.Controls.Add(Item.Bar, 1, mItems.Count - 1)
        AddHandler Worker.ProgressChanged, AddressOf Worker_ProgressChanged
        AddHandler Worker.RunWorkerCompleted, AddressOf Worker_RunWorkerCompleted
        If mItems.Count > 3 AndAlso mItems.Count <= 12 Then Height += 26
    End Sub

    Private Sub Progress_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        If mStarted Then Return
        mStarted = True
        If mItems.Count = 0 Then
            Finish()
        ElseIf Not mMultiThread Then
            ' Each DoWork runs here, in the window's thread, one after the other.
            For Each Item As WorkItem In mItems
                If mCancelRequested OrElse (mResponse IsNot Nothing AndAlso (mResponse.Error IsNot Nothing OrElse mResponse.Cancelled)) Then Exit For
                RunHere(Item.Worker)
            Next
            Finish()
        ElseIf mParallel Then
            For Each Item As WorkItem In mItems
                Item.Worker.RunWorkerAsync()
            Next
        Else
            mItems(0).Worker.RunWorkerAsync()
        End If
    End Sub

    ''' <summary>
    ''' Runs a worker's DoWork handlers in this thread and raises its RunWorkerCompleted as
    ''' RunWorkerAsync would.
    ''' </summary>
    Private Sub RunHere(ByVal Worker As BackgroundWorker)
        Application.DoEvents()
        Dim Args As New DoWorkEventArgs(Nothing)
        Dim Err As Exception = Nothing
        Try
            GetType(BackgroundWorker).GetMethod("OnDoWork", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(Worker, New Object() {Args})
        Catch ex As Reflection.TargetInvocationException
            Err = ex.InnerException
        End Try
        Dim Completed As New RunWorkerCompletedEventArgs(If(Err Is Nothing AndAlso Not Args.Cancel, Args.Result, Nothing), Err, Err Is Nothing AndAlso Args.Cancel)
        GetType(BackgroundWorker).GetMethod("OnRunWorkerCompleted", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(Worker, New Object() {Completed})
    End Sub

    Private Function ItemOf(ByVal Worker As Object) As WorkItem
        For Each i As WorkItem In mItems
            If i.Worker Is Worker Then Return i
        Next
        Return Nothing
    End Function

    Private Shared Function IsDone(ByVal i As WorkItem) As Boolean
        Return i.Done
    End Function

    Private Shared Function IsBusy(ByVal i As WorkItem) As Boolean
        Return i.Worker.IsBusy
    End Function

    Private Sub Worker_ProgressChanged(ByVal sender As Object, ByVal e As ProgressChangedEventArgs)
        Dim Item As WorkItem = ItemOf(sender)
        If Item IsNot Nothing Then Item.Bar.Value = Math.Max(0, Math.Min(100, e.ProgressPercentage))
        If Not mMultiThread Then Application.DoEvents()
    End Sub

    Private Sub Worker_RunWorkerCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)
        Dim Item As WorkItem = ItemOf(sender)
        If Item Is Nothing OrElse Item.Done Then Return
        Item.Done = True
        ' The first worker that failed or was cancelled is kept.
        If mResponse Is Nothing OrElse (mResponse.Error Is Nothing AndAlso Not mResponse.Cancelled) Then mResponse = e
        If e.Error Is Nothing AndAlso Not e.Cancelled Then
            Item.Bar.Value = 100
        Else
            ' The others are asked to stop.
            For Each Other As WorkItem In mItems
                If Other.Worker.IsBusy Then Other.Worker.CancelAsync()
            Next
        End If
        ' Without threads the loop of Progress_Shown goes on and ends the run.
        If Not mMultiThread Then Return
        If Not mItems.TrueForAll(AddressOf IsDone) Then
            If Not mParallel AndAlso e.Error Is Nothing AndAlso Not e.Cancelled AndAlso Not mCancelRequested Then
                mItems(mItems.IndexOf(Item) + 1).Worker.RunWorkerAsync()
            ElseIf Not mParallel Then
                ' The workers not started end with the one that stopped the run.
                For Each Other As WorkItem In mItems
                    If Not Other.Worker.IsBusy Then Other.Done = True
                Next
                If mItems.TrueForAll(AddressOf IsDone) Then Finish()
            End If
            Return
        End If
        Finish()
    End Sub

    ''' <summary>Every worker ended: close with the result of the run.</summary>
    Private Sub Finish()
        btCancel.Enabled = False
        If mResponse IsNot Nothing AndAlso mResponse.Error IsNot Nothing Then
            DialogResult = System.Windows.Forms.DialogResult.Abort
        ElseIf mCancelRequested OrElse (mResponse IsNot Nothing AndAlso mResponse.Cancelled) Then
            DialogResult = System.Windows.Forms.DialogResult.Cancel
        ElseIf mAutoClose Then
            DialogResult = System.Windows.Forms.DialogResult.OK
        Else
            btOK.Visible = True
            btOK.Focus()
        End If
    End Sub

    Private Sub btOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btOK.Click
        DialogResult = System.Windows.Forms.DialogResult.OK
    End Sub

    Private Sub btCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btCancel.Click
        CancelWorks()
    End Sub

    Private Sub CancelWorks()
        If Not mCancelable Then Return
        mCancelRequested = True
        btCancel.Enabled = False
        For Each Item As WorkItem In mItems
            If Item.Worker.IsBusy Then Item.Worker.CancelAsync()
        Next
        If mStarted AndAlso mMultiThread AndAlso Not mItems.Exists(AddressOf IsBusy) Then
            For Each Item As WorkItem In mItems
                Item.Done = True
            Next
            Finish()
        End If
    End Sub

    Private Sub Progress_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' The window stays while a worker runs; closing it asks them to stop when allowed.
        If mItems.Exists(AddressOf IsBusy) Then
            CancelWorks()
            e.Cancel = True
        End If
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            For Each Item As WorkItem In mItems
                RemoveHandler Item.Worker.ProgressChanged, AddressOf Worker_ProgressChanged
                RemoveHandler Item.Worker.RunWorkerCompleted, AddressOf Worker_RunWorkerCompleted
            Next
            mItems.Clear()
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
