' A dialog for choosing the C.BATI data folder. Browsing to a folder first test-opens a dBASE
' connection there, and only then enables OK. Closing with OK saves the folder through the plugin
' and reconnects, and the close is cancelled if that connection is not open.
Imports System
Imports System.Windows.Forms
Imports System.Data.OleDb
Imports ObvaNex.Library

Public Class frmOption

    Private mDefinitionLibrary As DefinePlugin

    Sub New(ByVal Library As DefinePlugin)
        ' Cet appel est requis par le designer.
        InitializeComponent()

        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().
        mDefinitionLibrary = Library
    End Sub

    Private Sub frmOption_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' OK stays disabled until a browsed folder opens successfully, even when a saved path is
        ' already shown.
        OkEnabled = False
        txtDataFolder.Text = mDefinitionLibrary.FileName
    End Sub

    Private Sub frmOption_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If Me.DialogResult = Windows.Forms.DialogResult.OK Then
            Try
                mDefinitionLibrary.SetParameters(txtDataFolder.Text)
                mDefinitionLibrary.SetConnexion()
                ' SetConnexion already throws on failure, but this check also catches a null or
                ' unopened connection, so both cases reach the same catch.
                If mDefinitionLibrary.Connexion(0) Is Nothing OrElse mDefinitionLibrary.Connexion(0).State <> ConnectionState.Open Then Throw New Exception("")
            Catch ex As Exception
                Dim tEx As New ExceptionTranslated(52712, ex)
                mDefinitionLibrary.SendErr(tEx)
                MsgBox(tEx.Message)
                OkEnabled = False
                ' Cancelling keeps the dialog open, so ShowParameters returns True only after a
                ' working connection.
                e.Cancel = True
            End Try
        End If
    End Sub

    Protected Overrides ReadOnly Property RegKey() As String
        Get
            Return DefinePlugin.RegKey
        End Get
    End Property

    Private Sub btChangeFolder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btChangeFolder.Click
        Dim fChangeFolder As New FolderBrowserDialog
        fChangeFolder.ShowNewFolderButton = False
        fChangeFolder.Description = "Select the data folder of C.BATI:"
        If Len(txtDataFolder.Text) > 0 Then
            fChangeFolder.SelectedPath = txtDataFolder.Text
        End If

        If fChangeFolder.ShowDialog = Windows.Forms.DialogResult.OK Then
            Try
                Dim tFolderDB As String = fChangeFolder.SelectedPath
                ' A trailing backslash is stripped, so for example D:\ becomes D: before it is
                ' used as the Jet data source.
                If tFolderDB.EndsWith("\") Then tFolderDB = tFolderDB.Substring(0, tFolderDB.Length - 1)
                ' The connection only tests the folder and is disposed at once, leaving the
                ' plugin's own connection untouched.
                Using tConnexion As OleDbConnection = mDefinitionLibrary.CreateConnexion(tFolderDB)
                    tConnexion.Close()
                End Using
                txtDataFolder.Text = tFolderDB
                OkEnabled = True
            Catch ex As Exception
                OkEnabled = False
                mDefinitionLibrary.SendErr(ex)
                MsgBox(ex.Message)
            End Try
        End If
    End Sub
End Class
