' Dialog for choosing the Euclide XML file. OK is enabled only after the browse button has opened
' the selected file for reading. Closing with OK calls SetParameters, which stores the path and
' may write it to the registry, and then SetConnexion to check the file. Any failure is reported
' through the plugin, shown to the user and cancels the close.
Imports ObvaNex.Library
Public Class frmOption
    Private mDefinitionLibrary As DefinePlugin

    Public Sub New(ByVal Library As DefinePlugin)
        InitializeComponent()
        mDefinitionLibrary = Library
    End Sub

    Private Sub frmOption_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' OK stays disabled until a file is picked through the browse button.
        Me.OkEnabled = False
        Me.txtFile.Text = Me.mDefinitionLibrary.FileName
    End Sub

    ''' <summary>
    ''' Open the file
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub frmOption_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        ' Only the OK path is validated, so Cancel closes without touching the plugin.
        If Me.DialogResult = Windows.Forms.DialogResult.OK Then
            Try
                Me.mDefinitionLibrary.SetParameters(Me.txtFile.Text)
                Me.mDefinitionLibrary.SetConnexion()
                If Not Me.mDefinitionLibrary.IsOpened Then
                    ' Sends the not-opened case into the same catch as real errors.
                    Throw New Exception("")
                End If
            Catch ex As Exception
                Dim ExMe As New ExceptionTranslated(Translation.Message._52712, ex)
                mDefinitionLibrary.SendErr(ExMe)
                MsgBox(ExMe.Message)
                Me.OkEnabled = False
                ' Cancelling the close keeps the dialog open so another file can be chosen.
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
        Using fd As New OpenFileDialog
        fd.AddExtension = True
        fd.Filter = "File Euclide(*.xml)|*.xml"
        If Len(Me.txtFile.Text) > 0 Then
            fd.FileName = Me.txtFile.Text
        End If
        If fd.ShowDialog = Windows.Forms.DialogResult.OK Then
            Try
                ' Opening and closing a reader proves the file is readable before it is accepted.
                Using Str As New IO.StreamReader(fd.FileName, True)
                    Str.Close()
                End Using
                Me.txtFile.Text = fd.FileName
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
