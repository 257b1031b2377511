''' <summary>
''' Options of the Multidoc plug-in: the database file, test-opened when chosen and reconnected
''' on OK; without an open connection the dialog stays open.
''' </summary>
Public Class frmOption
    Inherits ObvaNex.Library.frmIOkCancel

    Friend WithEvents lblFile As System.Windows.Forms.Label
    Friend WithEvents txtFile As System.Windows.Forms.TextBox
    Friend WithEvents btChangeFile As System.Windows.Forms.Button
    ''' <summary>
    ''' The plug-in this dialog edits. SetParameters, SetConnexion, Connexion, CreateConnexion and
    ''' SendErr are all called on it.
    ''' </summary>
    Private mDefinitionLibrary As DefinePlugin

    ''' <summary>
    ''' Builds the three controls in code: a label, a read-only text box and the Change button. The
    ''' dialog's OK state is driven through the inherited OkEnabled.
    ''' </summary>
    Public Sub New(ByVal Library As DefinePlugin)
        MyBase.New()
        mDefinitionLibrary = Library
        lblFile = New System.Windows.Forms.Label()
        txtFile = New System.Windows.Forms.TextBox()
        btChangeFile = New System.Windows.Forms.Button()
        SuspendLayout()
        lblFile.AutoSize = True
        lblFile.Location = New Point(12, 12)
        lblFile.Name = "lblFile"
        lblFile.Text = "Multidoc database:"
        txtFile.Location = New Point(12, 35)
        txtFile.Name = "txtFile"
        ' Read-only, so the path can only come from btChangeFile_Click, which writes it after a
        ' successful test open.
        txtFile.ReadOnly = True
        txtFile.Size = New Size(270, 20)
        btChangeFile.Location = New Point(288, 33)
        btChangeFile.Name = "btChangeFile"
        btChangeFile.Size = New Size(84, 23)
        btChangeFile.Text = "Change..."
        Controls.Add(lblFile)
        Controls.Add(txtFile)
        Controls.Add(btChangeFile)
        FormBorderStyle = FormBorderStyle.FixedDialog
        Name = "frmOption"
        ShowInTaskbar = False
        Text = "Options Multidoc"
        ResumeLayout(False)
        PerformLayout()
    End Sub

    ''' <summary>
    ''' Gives the base form the plug-in's own registry key.
    ''' </summary>
    Protected Overrides ReadOnly Property RegKey() As String
        Get
            Return DefinePlugin.RegKey
        End Get
    End Property

    Private Sub frmOption_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        ' OK stays disabled until a file has been chosen and test-opened.
        OkEnabled = False
        ' Shows the plug-in's current file, even though OK starts disabled.
        txtFile.Text = mDefinitionLibrary.FileName
    End Sub

    Private Sub frmOption_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        ' A close by Cancel or by the window box leaves the plug-in's parameters and connection as
        ' they were.
        If DialogResult <> System.Windows.Forms.DialogResult.OK Then Return
        Try
            ' The parameters are set first, then the connection is made. A failure in either, or a
            ' connection that is missing or not open afterwards, goes to the Catch.
            mDefinitionLibrary.SetParameters(txtFile.Text)
            mDefinitionLibrary.SetConnexion()
            ' The empty message is never shown: the Catch wraps it in the translated connection
            ' error.
            If mDefinitionLibrary.Connexion(0) Is Nothing OrElse mDefinitionLibrary.Connexion(0).State <> ConnectionState.Open Then Throw New Exception("")
        Catch ex As Exception
            Dim myEx As New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.Error_during_database_connection, ex)
            mDefinitionLibrary.SendErr(myEx)
            MsgBox(myEx.Message)
            ' Cancelling the close keeps the dialog open. OK stays off until another file passes
            ' the test open.
            OkEnabled = False
            e.Cancel = True
        End Try
    End Sub

    Private Sub btChangeFile_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btChangeFile.Click
        ' The file dialog is disposed on every path, including the early Return on cancel.
        Using Dlg As New OpenFileDialog
            Dlg.Filter = "File Multidoc(*.mdb;*.mddx)|*.mdb;*.mddx"
            ' Opens the file dialog on the current file when there is one.
            If Len(txtFile.Text) > 0 Then Dlg.FileName = txtFile.Text
            If Dlg.ShowDialog <> System.Windows.Forms.DialogResult.OK Then Return
            Try
                ' Test-opens the file; only on success is the path accepted.
                Using cn As OleDb.OleDbConnection = mDefinitionLibrary.CreateConnexion(Dlg.FileName)
                    ' The connection is only a test. It is closed and disposed at once, and the
                    ' lasting one is made on OK.
                    cn.Close()
                End Using
                txtFile.Text = Dlg.FileName
                OkEnabled = True
            Catch ex As Exception
                ' A failed test leaves txtFile on its previous path but disables OK, so that path
                ' can't be confirmed either.
                OkEnabled = False
                MsgBox(ex.Message)
            End Try
        End Using
    End Sub
End Class
