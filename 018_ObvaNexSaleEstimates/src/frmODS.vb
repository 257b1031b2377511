''' <summary>
''' Choices of gn_ODS: the ODS template, the file written and whether it is opened once written.
''' The template and the file are kept in the registry (Name &amp; "_Template", Name &amp; "_FileName")
''' for the next generation; the CAD program may set the file through gn_ODS.Initialize(Sale,
''' FileName).
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Friend Class frmODS
    Inherits frmIOkCancel

    Friend WithEvents lblTemplate As System.Windows.Forms.Label
    Friend WithEvents txtTemplate As System.Windows.Forms.TextBox
    Friend WithEvents btTemplate As System.Windows.Forms.Button
    Friend WithEvents lblOutputFileName As System.Windows.Forms.Label
    Friend WithEvents txtOutputFileName As System.Windows.Forms.TextBox
    Friend WithEvents btOutputFileName As System.Windows.Forms.Button
    Friend WithEvents chkOpenIt As System.Windows.Forms.CheckBox

    Public Sub New(ByRef Generator As gn_ODS)
        MyBase.New()
        SuspendLayout()
        lblTemplate = New System.Windows.Forms.Label With {.Name = "lblTemplate", .Location = New Point(8, 8), .AutoSize = True, .Text = "Template"}
        txtTemplate = New System.Windows.Forms.TextBox With {.Name = "txtTemplate", .Location = New Point(8, 26), .Size = New Size(330, 20)}
        btTemplate = New System.Windows.Forms.Button With {.Name = "btTemplate", .Location = New Point(344, 25), .Size = New Size(30, 22), .Text = "..."}
        lblOutputFileName = New System.Windows.Forms.Label With {.Name = "lblOutputFileName", .Location = New Point(8, 54), .AutoSize = True, .Text = "File"}
        txtOutputFileName = New System.Windows.Forms.TextBox With {.Name = "txtOutputFileName", .Location = New Point(8, 72), .Size = New Size(330, 20)}
        btOutputFileName = New System.Windows.Forms.Button With {.Name = "btOutputFileName", .Location = New Point(344, 71), .Size = New Size(30, 22), .Text = "..."}
        ' Open it starts checked at every opening; unlike the template and the file, this choice
        ' is not written to the registry.
        chkOpenIt = New System.Windows.Forms.CheckBox With {.Name = "chkOpenIt", .Location = New Point(8, 100), .AutoSize = True, .Text = "Open it", .Checked = True}
        Controls.AddRange(New Control() {lblTemplate, txtTemplate, btTemplate, lblOutputFileName, txtOutputFileName, btOutputFileName, chkOpenIt})
        FormBorderStyle = FormBorderStyle.FixedDialog
        Name = "frmODS"
        Text = Generator.Name
        ResumeLayout(False)
        ' This is read after Name is set to "frmODS", so the values read are frmODS_Template and
        ' frmODS_FileName. The key is opened read-only, and when it does not exist yet both boxes
        ' stay empty.
        Using Key As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(GetRegKey, False)
            If Key IsNot Nothing Then
                txtTemplate.Text = CStr(Key.GetValue(Name & "_Template", ""))
                txtOutputFileName.Text = CStr(Key.GetValue(Name & "_FileName", ""))
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Registry key (under HKEY_CURRENT_USER) of the choices kept.
    ''' </summary>
    Public ReadOnly Property GetRegKey() As String
        Get
            ' This is the same key as SaleEstimates_Class.RegKey, which frmOption also uses for
            ' the chosen plug-in, so both dialogs keep their values under one key.
            Return SaleEstimates_Class.RegKey
        End Get
    End Property

    Private Sub btTemplate_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btTemplate.Click
        ' The dialog opens on the current template path, and cancelling leaves the box as it was.
        ' The filter offers .ods files first, then every file.
        Using Dialog As New OpenFileDialog With {.Filter = "ODS (*.ods)|*.ods|*.*|*.*", .FileName = txtTemplate.Text}
            If Dialog.ShowDialog(Me) = DialogResult.OK Then txtTemplate.Text = Dialog.FileName
        End Using
    End Sub

    Private Sub btOutputFileName_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btOutputFileName.Click
        ' OverwritePrompt is off, so choosing a file that already exists sets it without a
        ' question. The name may also be one of a file that does not exist yet.
        Using Dialog As New SaveFileDialog With {.Filter = "ODS (*.ods)|*.ods|*.*|*.*", .FileName = txtOutputFileName.Text, .OverwritePrompt = False}
            If Dialog.ShowDialog(Me) = DialogResult.OK Then txtOutputFileName.Text = Dialog.FileName
        End Using
    End Sub

    ''' <summary>
    ''' OK needs an existing template and a file name; both are then kept in the registry.
    ''' </summary>
    Private Sub frmODS_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        ' Cancel, the close box or any other result leaves the registry untouched and closes at
        ' once.
        If DialogResult <> DialogResult.OK Then Exit Sub
        ' On OK, a template path that is not an existing file, or a file name that is blank or
        ' only spaces, keeps the dialog open with no message. For example, a template typed as a
        ' folder path fails File.Exists.
        If Not IO.File.Exists(txtTemplate.Text) OrElse txtOutputFileName.Text.Trim.Length = 0 Then e.Cancel = True : Exit Sub
        ' CreateSubKey opens the key for writing and creates it on the first save, so the next
        ' opening finds both values.
        Using Key As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.CreateSubKey(GetRegKey)
            Key.SetValue(Name & "_Template", txtTemplate.Text)
            Key.SetValue(Name & "_FileName", txtOutputFileName.Text)
        End Using
    End Sub
End Class
