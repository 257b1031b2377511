' Lets the user edit the database file, data source, port, user and password held by a
' DefinePlugin. On load the controls are filled from the plugin; on an OK close the values are
' written back with the password encrypted, and a connection is opened to test them. If the test
' fails, the error is reported and the form stays open.
Imports System.Windows.Forms
Imports ObvaNex.Library.Translation
Imports ObvaNex.Library

Public Class frmOption


    Dim mDefinitionLibrary As DefinePlugin
    Private MPEncryptionPWD As Byte() = New Byte() {&H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, _
                                                 &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, _
                                                &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, _
                                                &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0}
    Private IVEncryptionPWD As Byte() = New Byte() {&H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, _
     &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0}
    Public Sub New(ByVal Library As DefinePlugin)
        'Appel obligatoire par le concepteur
        InitializeComponent()
        Me.mDefinitionLibrary = Library
    End Sub

    Private Sub frmOption_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Assigning numPort.Value throws if the stored Port lies outside the control's
        ' Minimum–Maximum range.
        txtFile.Text = mDefinitionLibrary.FileName
        txtDataSource.Text = mDefinitionLibrary.DataSource
        numPort.Value = mDefinitionLibrary.Port
        txtUID.Text = mDefinitionLibrary.UID
        ' The password is stored encrypted (none while only the window's place is stored); the box
        ' takes it decrypted.
        txtPWD.Text = If(Len(mDefinitionLibrary.PWD) > 0, mDefinitionLibrary.UnCryptePWD(mDefinitionLibrary.PWD), "")
    End Sub

    Private Sub frmOption_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        If Me.DialogResult = DialogResult.OK Then
            Try
                ' The password is re-encrypted here, mirroring the decryption on load.
                mDefinitionLibrary.SetParameters(txtFile.Text, txtDataSource.Text, numPort.Value, txtUID.Text, mDefinitionLibrary.CryptePWD(txtPWD.Text))
                mDefinitionLibrary.SetConnexion()
                ' A missing or non-open first connection is turned into an exception so both
                ' failure paths share the catch below.
                If mDefinitionLibrary.Connexion(0) Is Nothing OrElse mDefinitionLibrary.Connexion(0).State <> ConnectionState.Open Then
                    Throw New Exception("")
                End If

            Catch ex As Exception
                mDefinitionLibrary.SendErr(New ExceptionTranslated(Translation.Message.ErrMaybeDisconnected, ex))
                MsgBox(ex.Message)
                ' Cancelling the close keeps the dialog open so the values can be corrected.
                e.Cancel = True
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Gives the base form DefinePlugin's shared RegKey.
    ''' </summary>
    Protected Overrides ReadOnly Property RegKey() As String
        Get
            Return DefinePlugin.RegKey
        End Get
    End Property

    Private Sub btChangeFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btChangeFile.Click
        hLblMessage.Text = ""
        Using dlg As New OpenFileDialog()
        With dlg
            .AddExtension = True
            .Filter = "File Hercule(*.fdb)|*.fdb"
            ' The dialog is preselected with the current path only when the box is not empty.
            If (Microsoft.VisualBasic.Len(txtFile.Text) > 0) Then
                .FileName = txtFile.Text
            End If
            ' Cancelling the dialog leaves the box unchanged.
            If dlg.ShowDialog = DialogResult.OK Then
                txtFile.Text = .FileName
            End If
        End With
        End Using
    End Sub

End Class
