''' <summary>
''' Options of the Metris2000 plug-in: the dBASE file of its price table. OK stays disabled until a
''' file picked with btChangeFile opens.
''' </summary>
Public Class frmOption

    Private mDefinitionLibrary As DefinePlugin

    Public Sub New(ByVal Library As DefinePlugin)
        InitializeComponent()
        mDefinitionLibrary = Library
    End Sub

    Private Sub frmOption_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        OkEnabled = False
        txtFile.Text = mDefinitionLibrary.FileName
    End Sub

    Private Sub frmOption_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        ' The path is saved before the connection is opened again; if that fails, the error is
        ' shown and the dialog stays open.
        If DialogResult = System.Windows.Forms.DialogResult.OK Then
            Try
                mDefinitionLibrary.SetParameters(txtFile.Text)
                mDefinitionLibrary.SetConnexion()
                If mDefinitionLibrary.Connexion(0) Is Nothing OrElse mDefinitionLibrary.Connexion(0).State <> ConnectionState.Open Then Throw New Exception("")
            Catch ex As Exception
                Dim ExTrans As New ExceptionTranslated(Translation.Message.CodeOpenDbWithErrByProvider, ex)
                mDefinitionLibrary.SendErr(ExTrans)
                MsgBox(ExTrans.Message)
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

    Private Sub btChangeFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btChangeFile.Click
        Dim OFD As New OpenFileDialog()
        OFD.AddExtension = True
        OFD.Filter = "File Metris2000(*.dbf)|*.dbf"
        If Len(txtFile.Text) > 0 Then OFD.FileName = txtFile.Text
        If OFD.ShowDialog() = DialogResult.OK Then
            Try
                ' A test connection is opened and closed only to validate the file.
                Using tConnexion As OleDbConnection = mDefinitionLibrary.CreateConnexion(OFD.FileName)
                    tConnexion.Close()
                End Using
                txtFile.Text = OFD.FileName
                OkEnabled = True
            Catch ex As Exception
                OkEnabled = False
                mDefinitionLibrary.SendErr(ex)
                MsgBox(ex.Message)
            End Try
        End If
    End Sub
End Class
