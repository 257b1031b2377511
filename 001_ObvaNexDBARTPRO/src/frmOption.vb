' Dialog for choosing the plugin's data file and applying it. A file picked with the change button
' must open before it reaches the text box and enables OK. Closing with OK saves the path through
' SetParameters and reopens it through SetConnexion, and the close is cancelled on failure. Errors
' go both to the plugin's SendErr and to a message box.
Imports System.IO
Imports ObvaNex.Library

Public Class frmOption
    Private mDefinitionLibrary As DefinePlugin

    Public Sub New(ByVal Library As DefinePlugin)
        InitializeComponent()
        mDefinitionLibrary = Library
    End Sub
    Private Sub frmOption_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' OK starts disabled, so the shown path can be confirmed only after a new pick passes the
        ' open check.
        OkEnabled = False
        txtFile.Text = mDefinitionLibrary.FileName
    End Sub

    Private Sub frmOption_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        ' The path is written to the registry before the file is opened again, so the registry
        ' keeps the new path even if that open fails. The failure is reported, shown, OK is
        ' disabled and the dialog stays open.
        If DialogResult = System.Windows.Forms.DialogResult.OK Then
            Try
                mDefinitionLibrary.SetParameters(txtFile.Text)
                mDefinitionLibrary.SetConnexion()
                ' Sends a not-opened state into the same catch path as a thrown exception.
                If Not mDefinitionLibrary.IsOpened Then
                    Throw New Exception("")
                End If
            Catch ex As Exception
                Dim ExTrans As New ExceptionTranslated(Translation.Message.CodeOpenDbWithErrByProvider, ex)
                mDefinitionLibrary.SendErr(ExTrans)
                MsgBox(ExTrans.Message)
                OkEnabled = False
                e.Cancel = True
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Hands the inherited form the plugin's registry key.
    ''' </summary>
    Protected Overrides ReadOnly Property RegKey() As String
        Get
            Return DefinePlugin.RegKey
        End Get
    End Property

    Private Sub btChangeFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btChangeFile.Click
        Dim OFD As New OpenFileDialog()
        OFD.AddExtension = True
        OFD.Filter = "File ARTPRO(*.asc)|*.asc"
        If Len(txtFile.Text) > 0 Then OFD.FileName = txtFile.Text
        If OFD.ShowDialog() = DialogResult.OK Then
            Try
                ' This open-and-close test matches the one in SetConnexion, so a file accepted
                ' here normally opens again on OK.
                Using st As StreamReader = New StreamReader(OFD.FileName, True)
                    st.Close()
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
