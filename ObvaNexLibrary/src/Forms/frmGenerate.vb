''' <summary>
''' Options of a generator that writes a sale estimate to one text file (the generators of 006,
''' 011, 013 and 016): the output file, whether to open it once written, only the selected rows
''' (not offered by a simplified generator), and the encoding (index 0: Windows-1252, 1: Unicode).
''' The generator reads the controls once the dialog closed with OK.
''' </summary>
Public Class frmGenerate
    Inherits frmIOkCancel

    Friend WithEvents lblOutputFileName As System.Windows.Forms.Label
    ''' <summary>
    ''' The generator reads the Public controls directly once the dialog closed with OK.
    ''' </summary>
    Public WithEvents txtOutputFileName As System.Windows.Forms.TextBox
    Friend WithEvents btOutputFileName As System.Windows.Forms.Button
    Friend WithEvents lblEncoding As System.Windows.Forms.Label
    Public WithEvents cmbEncoding As System.Windows.Forms.ComboBox
    Public WithEvents chkOpenIt As System.Windows.Forms.CheckBox
    Public WithEvents chkSelectionOnly As System.Windows.Forms.CheckBox

    Public Sub New(ByVal Generator As IGenerate)
        MyBase.New()
        InitializeComponent()
        ' With no generator, the title stays empty and Selection only stays on the form.
        If Generator IsNot Nothing Then
            Text = Generator.Name
            ' A simplified generator always writes every row.
            If Generator.Simplified Then Controls.Remove(chkSelectionOnly)
        End If
    End Sub

    Private Sub InitializeComponent()
        lblOutputFileName = New System.Windows.Forms.Label()
        txtOutputFileName = New System.Windows.Forms.TextBox()
        btOutputFileName = New System.Windows.Forms.Button()
        lblEncoding = New System.Windows.Forms.Label()
        cmbEncoding = New System.Windows.Forms.ComboBox()
        chkOpenIt = New System.Windows.Forms.CheckBox()
        chkSelectionOnly = New System.Windows.Forms.CheckBox()
        SuspendLayout()
        lblOutputFileName.AutoSize = True
        lblOutputFileName.Location = New Point(12, 15)
        lblOutputFileName.Name = "lblOutputFileName"
        lblOutputFileName.Text = "Output file:"
        txtOutputFileName.Location = New Point(100, 12)
        txtOutputFileName.Name = "txtOutputFileName"
        txtOutputFileName.Size = New Size(238, 20)
        txtOutputFileName.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        txtOutputFileName.TabIndex = 0
        btOutputFileName.Location = New Point(344, 10)
        btOutputFileName.Name = "btOutputFileName"
        btOutputFileName.Size = New Size(28, 23)
        btOutputFileName.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        btOutputFileName.TabIndex = 1
        btOutputFileName.Text = "..."
        lblEncoding.AutoSize = True
        lblEncoding.Location = New Point(12, 45)
        lblEncoding.Name = "lblEncoding"
        lblEncoding.Text = "Encoding:"
        cmbEncoding.DropDownStyle = ComboBoxStyle.DropDownList
        cmbEncoding.Items.AddRange(New Object() {"Windows (ANSI 1252)", "Unicode (UTF-16)"})
        cmbEncoding.Location = New Point(100, 42)
        cmbEncoding.Name = "cmbEncoding"
        cmbEncoding.Size = New Size(180, 21)
        cmbEncoding.TabIndex = 2
        cmbEncoding.SelectedIndex = 0
        chkOpenIt.AutoSize = True
        chkOpenIt.Checked = True
        chkOpenIt.Location = New Point(100, 72)
        chkOpenIt.Name = "chkOpenIt"
        chkOpenIt.TabIndex = 3
        chkOpenIt.Text = "Open the file once written"
        chkSelectionOnly.AutoSize = True
        chkSelectionOnly.Location = New Point(100, 96)
        chkSelectionOnly.Name = "chkSelectionOnly"
        chkSelectionOnly.TabIndex = 4
        chkSelectionOnly.Text = "Selection only"
        ClientSize = New Size(384, 161)
        Controls.Add(lblOutputFileName)
        Controls.Add(txtOutputFileName)
        Controls.Add(btOutputFileName)
        Controls.Add(lblEncoding)
        Controls.Add(cmbEncoding)
        Controls.Add(chkOpenIt)
        Controls.Add(chkSelectionOnly)
        FormBorderStyle = FormBorderStyle.FixedDialog
        Name = "frmGenerate"
        ShowInTaskbar = False
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Private Sub btOutputFileName_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btOutputFileName.Click
        Using Dlg As New SaveFileDialog()
            Dlg.Filter = "Text files (*.txt)|*.txt|All files (*.*)|*.*"
            ' The generator asks itself before overwriting a file.
            Dlg.OverwritePrompt = False
            ' The save dialog starts at the path already typed, if any.
            If Len(txtOutputFileName.Text) > 0 Then Dlg.FileName = txtOutputFileName.Text
            ' Only OK replaces the path, so cancelling the save dialog keeps what was typed.
            If Dlg.ShowDialog(Me) = System.Windows.Forms.DialogResult.OK Then txtOutputFileName.Text = Dlg.FileName
        End Using
    End Sub

    Private Sub frmGenerate_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Only OK checks the file name.
        If DialogResult <> System.Windows.Forms.DialogResult.OK Then Return
        ' A file is needed; the dialog stays open until one is given.
        If Trim(txtOutputFileName.Text).Length = 0 Then
            ' The exception only builds the translated text and is never thrown; a name of blanks
            ' counts as empty, and the path itself is not checked.
            MsgBox(New ExceptionTranslated(Translation.Message.FileDoesntExists, "").Message, MsgBoxStyle.Exclamation)
            txtOutputFileName.Focus()
            e.Cancel = True
        End If
    End Sub

End Class
