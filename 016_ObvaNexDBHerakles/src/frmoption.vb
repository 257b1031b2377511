' Option dialog that chooses the Herakles database file. Picking a file through the browse button
' first test-opens a connection, and only a file that opens enables OK. Closing with OK applies
' the file to the defining plugin and reconnects it. If connection 0 is not open afterwards, the
' error is reported and shown, and the dialog stays open.
Imports ObvaNex.Library

Public Class frmOption

    Private mDefinitionLibrary As DefinePlugin

    Public Sub New(ByVal Library As DefinePlugin)

        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().
        mDefinitionLibrary = CType(Library, DefinePlugin)
    End Sub

    Private Sub frmOption_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' OK stays disabled until a new file has been picked and has opened successfully.
        OkEnabled = False
        txtFile.Text = mDefinitionLibrary.FileName
    End Sub

    Private Sub frmOption_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If DialogResult = Windows.Forms.DialogResult.OK Then
            Try
                mDefinitionLibrary.SetParameters(txtFile.Text)
                mDefinitionLibrary.SetConnexion()
                ' A missing or unopened first connection is turned into an exception, so it takes
                ' the same error path as a failed connect.
                If mDefinitionLibrary.Connexion(0) Is Nothing OrElse mDefinitionLibrary.Connexion(0).State <> Data.ConnectionState.Open Then
                    Throw New System.Exception("")
                End If
            Catch ex As System.Exception
                Dim myEx As ExceptionTranslated = New ExceptionTranslated(Translation.Message.Error_during_database_connection, ex)
                mDefinitionLibrary.SendErr(myEx)
                MsgBox(myEx.Message)
                OkEnabled = False
                ' Cancelling the close keeps the dialog open after a failed connection, so the
                ' user can pick another file.
                e.Cancel = True
            End Try
        End If
    End Sub

    Protected Overrides ReadOnly Property RegKey() As String
        Get
            Return DefinePlugin.RegKey
        End Get
    End Property

    Private Sub btChangeFile_Click(sender As Object, e As EventArgs) Handles btChangeFile.Click
        Dim myDlg As New OpenFileDialog
        myDlg.AddExtension = True
        myDlg.Filter = "File Herakles(*.mdb)|*.mdb"
        If Len(txtFile.Text) > 0 Then
            myDlg.FileName = txtFile.Text
        End If
        If myDlg.ShowDialog = Windows.Forms.DialogResult.OK Then
            Try
                ' The connection is opened only as a test and closed at once; the file name is
                ' accepted only if no exception occurs.
                Using cn As OleDb.OleDbConnection = mDefinitionLibrary.CreateConnexion(myDlg.FileName)
                    cn.Close()
                End Using
                txtFile.Text = myDlg.FileName
                OkEnabled = True
            Catch ex As System.Exception
                OkEnabled = False
                MsgBox(ex.Message)
            End Try
        End If
    End Sub

End Class
