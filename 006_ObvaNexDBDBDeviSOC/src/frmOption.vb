' Options dialog for choosing the DeviSOC text file that the plugin reads. Loading shows the
' current path with OK disabled, and browsing enables OK only after the chosen file opens for
' reading. When the dialog closes with OK, the path is applied and a connection is attempted, and
' any failure keeps the dialog open.
Imports ObvaNex.Library.Translation
Imports ObvaNex.Library.Translation.Message

Public Class frmOption

    Private mDefinitionLibrary As DefinePlugin

    Public Sub New(ByVal Library As DefinePlugin)
        InitializeComponent()
        mDefinitionLibrary = Library
    End Sub

    Private Sub frmOption_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' OK stays disabled until btChangeFile has accepted a readable file.
        Me.OkEnabled = False
        txtFile.Text = mDefinitionLibrary.FileName
    End Sub

    Private Sub frmOption_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Only an OK close applies the path. An unopened connection is turned into an exception,
        ' so every failure is reported, disables OK and cancels the close.
        If Me.DialogResult = Windows.Forms.DialogResult.OK Then
            Try
                mDefinitionLibrary.SetParameters(txtFile.Text)
                mDefinitionLibrary.SetConnexion()
                If Not mDefinitionLibrary.IsOpened Then Throw New Exception("")
            Catch ex As Exception
                Dim mex As Library.ExceptionTranslated
                mex = New Library.ExceptionTranslated(52712, ex)
                mDefinitionLibrary.SendErr(mex)

                MsgBox(mex.Message)
                Me.OkEnabled = False
                e.Cancel = True
            End Try
        End If
    End Sub

    Protected Overrides ReadOnly Property RegKey As String
        Get
            Return DefinePlugin.RegKey()
        End Get
    End Property

    Private Sub btChangeFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btChangeFile.Click
        Using aFileDialog As New OpenFileDialog
        aFileDialog.AddExtension = True

        aFileDialog.Filter = "File DeviSOC(*.txt)|*.txt"
        If Len(txtFile.Text) > 0 Then
            aFileDialog.FileName = txtFile.Text
        End If
        If aFileDialog.ShowDialog = Windows.Forms.DialogResult.OK Then
            Try
                ' The reader is opened only to prove the file can be read; if it throws, the
                ' earlier path stays in the text box.
                Using lecteur As New IO.StreamReader(aFileDialog.FileName, True)
                    lecteur.Close()
                End Using
                txtFile.Text = aFileDialog.FileName
                Me.OkEnabled = True
            Catch ex As Exception
                Me.OkEnabled = False
                mDefinitionLibrary.SendErr(ex)
                MsgBox(ex.Message)
            End Try
        End If
        End Using

    End Sub

End Class
