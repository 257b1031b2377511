''' <summary>
''' Options of the ALVOLOR plug-in: the folder of its files, and whether the articles are filed
''' under their families. OK stays disabled until a folder is picked.
''' </summary>
Public Class frmOption

    Private mDefinitionLibrary As DefinePlugin

    Public Sub New(ByVal Library As DefinePlugin)
        InitializeComponent()
        mDefinitionLibrary = Library
    End Sub

    Private Sub frmOption_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        OkEnabled = False
        txtDataFolder.Text = mDefinitionLibrary.FileName
        chkImportArticleFamilies.Checked = mDefinitionLibrary.ImportArticleFamilies
    End Sub

    Private Sub frmOption_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' The folder is saved before it is checked; if it is not there, the error is shown and the
        ' dialog stays open.
        If DialogResult = Windows.Forms.DialogResult.OK Then
            Try
                mDefinitionLibrary.SetParameters(txtDataFolder.Text, chkImportArticleFamilies.Checked)
                mDefinitionLibrary.SetConnexion()
                If Not mDefinitionLibrary.IsOpened Then Throw New Exception("")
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

    Private Sub btChangeFolder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btChangeFolder.Click
        Dim fChangeFolder As New FolderBrowserDialog
        fChangeFolder.ShowNewFolderButton = False
        fChangeFolder.Description = "Select the data folder of ALVOLOR:"
        If Len(txtDataFolder.Text) > 0 Then fChangeFolder.SelectedPath = txtDataFolder.Text
        If fChangeFolder.ShowDialog = Windows.Forms.DialogResult.OK Then
            ' The files are read as FileName & "\Fcorp0.txt", so a trailing backslash is dropped.
            Dim tFolderDB As String = fChangeFolder.SelectedPath
            If tFolderDB.EndsWith("\") Then tFolderDB = tFolderDB.Substring(0, tFolderDB.Length - 1)
            txtDataFolder.Text = tFolderDB
            OkEnabled = Directory.Exists(tFolderDB)
        End If
    End Sub
End Class
