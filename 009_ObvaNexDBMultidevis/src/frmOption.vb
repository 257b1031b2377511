' Lets the user choose the data folder for a DefinePlugin. On load it shows the stored folder and,
' when connection 0 can be opened, that connection's data source. The folder button tests a new
' folder by opening and closing four connections, and OK is enabled only after that succeeds. On
' an OK close the folder is saved and a reconnect must succeed, or closing is cancelled.
Imports ObvaNex.Library
Imports SaleEstimates

Public Class frmOption

    ''' <summary>
    ''' Plugin definition whose folder parameter and connections this dialog reads and changes.
    ''' </summary>
    Dim mDefinitionLibrary As DefinePlugin

    Public Sub New(ByVal Library As DefinePlugin)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        mDefinitionLibrary = Library
    End Sub

    Private Sub frmOption_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' OK starts disabled; only a successful folder test in btChangeFolder_Click enables it.
        OkEnabled = False

        txtDataFolder.Text = mDefinitionLibrary.FileName
        ' Reconnects only when connection 0 is missing or not open; any failure returns silently
        ' without filling the library field.
        If (mDefinitionLibrary.Connexion(0) Is Nothing OrElse _
            mDefinitionLibrary.Connexion(0).State <> System.Data.ConnectionState.Open) Then
            Try
                mDefinitionLibrary.SetConnexion()
                If (mDefinitionLibrary.Connexion(0) Is Nothing OrElse _
                    mDefinitionLibrary.Connexion(0).State <> System.Data.ConnectionState.Open) Then
                    ' The empty exception sends a still-closed connection to the same silent exit
                    ' as a thrown error.
                    Throw New Exception("")
                End If
            Catch ex As Exception
                ' Do nothing
                Return
            End Try
        End If

        If (Not mDefinitionLibrary.Connexion(0) Is Nothing) Then
            txtLibrary.Text = CType(mDefinitionLibrary.Connexion(0), System.Data.Common.DbConnection).DataSource
        End If

    End Sub

    Private Sub frmOption_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If (Me.DialogResult = DialogResult.OK) Then
            Try
                ' The folder is stored before reconnecting, and connection 0 must be open
                ' afterwards.
                mDefinitionLibrary.SetParameters(txtDataFolder.Text)
                mDefinitionLibrary.SetConnexion()
                If (mDefinitionLibrary.Connexion(0) Is Nothing OrElse _
                    mDefinitionLibrary.Connexion(0).State <> System.Data.ConnectionState.Open) Then
                    Throw New Exception("")
                End If
            Catch ex As Exception
                ' Failures are reported as a translated library-access error, shown, and both
                ' disable OK and cancel the close.
                Dim et As New ExceptionTranslated(Library.Translation.Message.Error_AccessLibrary, ex)
                mDefinitionLibrary.SendErr(et)
                MsgBox(et.Message)
                OkEnabled = False
                e.Cancel = True
            End Try
        End If
    End Sub

    Protected Overrides ReadOnly Property RegKey() As String
        Get
            Return DefinePlugin.RegKey
        End Get
    End Property


    ''' <summary>
    ''' Opens a folder picker, starting at the current folder if one is set, and test-connects the
    ''' chosen folder through CreateConnexion.
    ''' </summary>
    Private Sub btChangeFolder_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btChangeFolder.Click
        Dim lConnexion As System.Data.OleDb.OleDbConnection() = Nothing
        Using dlgFolder As New FolderBrowserDialog()
        dlgFolder.ShowNewFolderButton = False
        dlgFolder.Description = "Select the data folder of MultiDevis:"
        If (Len(txtDataFolder.Text) > 0) Then
            dlgFolder.SelectedPath = txtDataFolder.Text
        End If
        If (dlgFolder.ShowDialog() = DialogResult.OK) Then
            Try
                Dim lFolder As String = dlgFolder.SelectedPath
                ' A trailing backslash is stripped, so "C:\Data\" becomes "C:\Data", and this
                ' stripped form is what the text box keeps.
                If (lFolder.EndsWith("\")) Then
                    lFolder = lFolder.Substring(0, lFolder.Length - 1)
                End If
                lConnexion = mDefinitionLibrary.CreateConnexion(lFolder)
                If (lConnexion(0) IsNot Nothing) Then
                    txtLibrary.Text = lConnexion(0).DataSource
                End If
                ' All four test connections are closed and disposed; the folder text and OK are
                ' updated only after this cleanup succeeds.
                lConnexion(0).Close()
                lConnexion(0).Dispose()
                lConnexion(1).Close()
                lConnexion(1).Dispose()
                lConnexion(2).Close()
                lConnexion(2).Dispose()
                lConnexion(3).Close()
                lConnexion(3).Dispose()
                txtDataFolder.Text = lFolder
                OkEnabled = True
            Catch ex As Exception
                ' Each connection is closed in its own Try so one failing close does not stop
                ' cleanup of the others; the folder text keeps its previous value.
                OkEnabled = False
                Try
                    lConnexion(0).Close()
                    lConnexion(0).Dispose()
                Catch ex2 As Exception

                End Try
                Try
                    lConnexion(1).Close()
                    lConnexion(1).Dispose()
                Catch ex2 As Exception

                End Try
                Try
                    lConnexion(2).Close()
                    lConnexion(2).Dispose()
                Catch ex2 As Exception

                End Try
                Try
                    lConnexion(3).Close()
                    lConnexion(3).Dispose()
                Catch ex2 As Exception

                End Try
                MsgBox(ex.Message)
            End Try
        End If
        End Using
    End Sub
End Class
