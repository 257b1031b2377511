''' <summary>
''' Options of Generate_ODS: the .ods file to write and whether only the selected lines are
''' written. The generator reads the controls once the dialog closed with OK.
''' </summary>
Public Class frmGenerate_ODS
    Inherits Library.frmIOkCancel

    Friend WithEvents lblOutputFileName As System.Windows.Forms.Label
    Public WithEvents txtOutputFileName As System.Windows.Forms.TextBox
    Friend WithEvents btOutputFileName As System.Windows.Forms.Button
    Public WithEvents chkSelectionOnly As System.Windows.Forms.CheckBox

    Public Sub New(ByVal Sale As Object)
        MyBase.New()
        lblOutputFileName = New System.Windows.Forms.Label()
        txtOutputFileName = New System.Windows.Forms.TextBox()
        btOutputFileName = New System.Windows.Forms.Button()
        chkSelectionOnly = New System.Windows.Forms.CheckBox()
        SuspendLayout()
        lblOutputFileName.AutoSize = True
        lblOutputFileName.Location = New Point(12, 15)
        lblOutputFileName.Name = "lblOutputFileName"
        lblOutputFileName.Text = "Output file:"
        txtOutputFileName.Location = New Point(100, 12)
        txtOutputFileName.Name = "txtOutputFileName"
        txtOutputFileName.Size = New Size(238, 20)
        txtOutputFileName.TabIndex = 0
        btOutputFileName.Location = New Point(344, 10)
        btOutputFileName.Name = "btOutputFileName"
        btOutputFileName.Size = New Size(28, 23)
        btOutputFileName.TabIndex = 1
        btOutputFileName.Text = "..."
        chkSelectionOnly.AutoSize = True
        chkSelectionOnly.Location = New Point(100, 44)
        chkSelectionOnly.Name = "chkSelectionOnly"
        chkSelectionOnly.TabIndex = 2
        chkSelectionOnly.Text = "Selection only"
        ClientSize = New Size(384, 111)
        Controls.Add(lblOutputFileName)
        Controls.Add(txtOutputFileName)
        Controls.Add(btOutputFileName)
        Controls.Add(chkSelectionOnly)
        FormBorderStyle = FormBorderStyle.FixedDialog
        Name = "frmGenerate_ODS"
        ShowInTaskbar = False
        Text = "Codial (ODS)"
        ResumeLayout(False)
        PerformLayout()
    End Sub

    ''' <summary>
    ''' Only the text box changes: on OK it takes the path the user chose, and on Cancel the
    ''' previous path stays as it was.
    ''' </summary>
    Private Sub btOutputFileName_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btOutputFileName.Click
        Using Dlg As New SaveFileDialog()
            ' Only .ods files are listed. AddExtension is left at its default, so a name typed
            ' without an extension gets .ods added.
            Dlg.Filter = "OpenDocument spreadsheet (*.ods)|*.ods"
            ' The generator asks itself before overwriting a file.
            Dlg.OverwritePrompt = False
            ' The dialog opens on the path already typed. When the box is empty, the dialog keeps
            ' its own starting folder.
            If Len(txtOutputFileName.Text) > 0 Then Dlg.FileName = txtOutputFileName.Text
            If Dlg.ShowDialog(Me) = System.Windows.Forms.DialogResult.OK Then txtOutputFileName.Text = Dlg.FileName
        End Using
    End Sub

    Private Sub frmGenerate_ODS_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' A file is needed; the dialog stays open until one is given.
        If DialogResult = System.Windows.Forms.DialogResult.OK AndAlso Trim(txtOutputFileName.Text).Length = 0 Then e.Cancel = True
    End Sub
End Class
