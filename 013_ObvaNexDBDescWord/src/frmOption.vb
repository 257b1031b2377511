' Dialog for choosing the text file behind a DefinePlugin. Load shows the current file name with
' OK disabled, and OK is enabled only after Browse picks a file that opens for reading. Closing
' with OK applies the path and opens the connection; any failure is reported and keeps the dialog
' open.
Imports ObvaNex.Library
Imports ObvaNex.Library.Translation

Partial Public Class frmOption
    Inherits frmIOkCancel
    Private mDefinitionLibrary As DefinePlugin

    Public Sub New(ByVal Library As DefinePlugin)
        InitializeComponent()
        mDefinitionLibrary = Library
    End Sub
    Private Sub frmOption_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        OkEnabled = False
        txtFile.Text = mDefinitionLibrary.FileName
    End Sub

    Private Sub frmOption_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Only an OK close applies the file; other closes leave the library untouched.
        If DialogResult <> Windows.Forms.DialogResult.OK Then Return
        Try
            mDefinitionLibrary.SetParameters(txtFile.Text)
            mDefinitionLibrary.SetConnexion()
            ' A connection that did not open is routed into the same error handling.
            If Not mDefinitionLibrary.IsOpened Then Throw New Exception("")
        Catch ex1 As Exception
            Dim ex As ExceptionTranslated = New ExceptionTranslated(Message.DataNotAdded, ex1)
            mDefinitionLibrary.SendErr(ex)
            ' The error always goes to SendErr; the message box appears only once the library is
            ' initialized.
            If mDefinitionLibrary.IsInitialized Then
                MsgBox(ex.Message)
            End If
            OkEnabled = False
            e.Cancel = True
        End Try
    End Sub

    Protected Overrides ReadOnly Property RegKey() As String
        Get
            Return DefinePlugin.RegKey
        End Get
    End Property

    Private Sub btChangeFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btChangeFile.Click
        Using opf As New OpenFileDialog()
        opf.AddExtension = True
        opf.Filter = "File DescWord(*.txt)|*.txt"

        If Len(txtFile.Text) > 0 Then opf.FileName = txtFile.Text
        If opf.ShowDialog = Windows.Forms.DialogResult.OK Then  'try for integrity
            Try
                ' Opening a reader with byte-order-mark detection checks that the file can be read
                ' before it is accepted.
                Using F As New IO.StreamReader(opf.FileName, True)
                    F.Close()
                End Using
                txtFile.Text = opf.FileName
                OkEnabled = True
            Catch ex As Exception
                OkEnabled = False
                mDefinitionLibrary.SendErr(ex)
                MsgBox(ex.Message)
            End Try
        End If
        End Using
    End Sub
End Class
