''' <summary>
''' Options of MultidocGenerator: the template database copied, the folder and name of the copy,
''' whether the folders of the estimate are left out and whether only the selected lines are
''' written. The generator reads the controls once the dialog closed with OK.
''' </summary>
Public Class frmGenerate
    Inherits ObvaNex.Library.frmIOkCancel

    ''' <summary>
    ''' The text boxes and check boxes are Public so the generator can read them after the dialog
    ''' closes; the labels and buttons are only used inside the form.
    ''' </summary>
    Friend WithEvents lblTemplate As System.Windows.Forms.Label
    Public WithEvents txtTemplate As System.Windows.Forms.TextBox
    Friend WithEvents btTemplate As System.Windows.Forms.Button
    Friend WithEvents lblOutputFolder As System.Windows.Forms.Label
    Public WithEvents txtOutputFolder As System.Windows.Forms.TextBox
    Friend WithEvents btOutputFolder As System.Windows.Forms.Button
    Friend WithEvents lblName As System.Windows.Forms.Label
    Public WithEvents txtName As System.Windows.Forms.TextBox
    Public WithEvents chkSuppressFolders As System.Windows.Forms.CheckBox
    Public WithEvents chkSelectionOnly As System.Windows.Forms.CheckBox

    ''' <summary>
    ''' All the controls are built and placed here in code, three aligned rows and then two check
    ''' boxes, between SuspendLayout and ResumeLayout.
    ''' </summary>
    Public Sub New(ByVal Generator As MultidocGenerator)
        MyBase.New()
        lblTemplate = New System.Windows.Forms.Label()
        txtTemplate = New System.Windows.Forms.TextBox()
        btTemplate = New System.Windows.Forms.Button()
        lblOutputFolder = New System.Windows.Forms.Label()
        txtOutputFolder = New System.Windows.Forms.TextBox()
        btOutputFolder = New System.Windows.Forms.Button()
        lblName = New System.Windows.Forms.Label()
        txtName = New System.Windows.Forms.TextBox()
        chkSuppressFolders = New System.Windows.Forms.CheckBox()
        chkSelectionOnly = New System.Windows.Forms.CheckBox()
        SuspendLayout()
        ' y is the top of the current row and grows by 28 per row, so the rows sit at 12, 40 and
        ' 68 and y is 96 when the loop ends.
        Dim y As Integer = 12
        ' Each row is a label, a text box and, for the template and folder rows only, a "..."
        ' button; the name row has two controls.
        For Each Row As Control() In New Control()() {New Control() {lblTemplate, txtTemplate, btTemplate}, New Control() {lblOutputFolder, txtOutputFolder, btOutputFolder}, New Control() {lblName, txtName}}
            ' The label is moved 3 pixels down and the button 2 pixels up so that they line up
            ' with the text box.
            Row(0).Location = New Point(12, y + 3)
            Row(0).Size = New Size(100, 17)
            Row(1).Location = New Point(118, y)
            Row(1).Size = New Size(220, 20)
            If Row.Length > 2 Then
                Row(2).Location = New Point(344, y - 2)
                Row(2).Size = New Size(28, 23)
                Row(2).Text = "..."
            End If
            Controls.AddRange(Row)
            y += 28
        Next
        lblTemplate.Text = "Template:"
        lblOutputFolder.Text = "Output folder:"
        lblName.Text = "File name:"
        chkSuppressFolders.AutoSize = True
        ' With y at 96, the two check boxes sit at 96 and 120, under the text boxes.
        chkSuppressFolders.Location = New Point(118, y)
        chkSuppressFolders.Text = "Without the folders"
        chkSelectionOnly.AutoSize = True
        chkSelectionOnly.Location = New Point(118, y + 24)
        chkSelectionOnly.Text = "Selection only"
        Controls.Add(chkSuppressFolders)
        Controls.Add(chkSelectionOnly)
        ' The width of 384 leaves 12 pixels after the buttons, which end at 344 + 28 = 372.
        ClientSize = New Size(384, 191)
        FormBorderStyle = FormBorderStyle.FixedDialog
        Name = "frmGenerate"
        ShowInTaskbar = False
        Text = Generator.Name
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Private Sub btTemplate_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btTemplate.Click
        Using Dlg As New OpenFileDialog
            Dlg.Filter = "Multidoc(*.mdb)|*.mdb"
            ' The current path becomes the dialog's starting file, so reopening the dialog starts
            ' from the last choice.
            If Len(txtTemplate.Text) > 0 Then Dlg.FileName = txtTemplate.Text
            If Dlg.ShowDialog(Me) = System.Windows.Forms.DialogResult.OK Then txtTemplate.Text = Dlg.FileName
        End Using
    End Sub

    Private Sub btOutputFolder_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btOutputFolder.Click
        Using Dlg As New FolderBrowserDialog
            ' Starts browsing from the folder already typed, if any.
            If Len(txtOutputFolder.Text) > 0 Then Dlg.SelectedPath = txtOutputFolder.Text
            If Dlg.ShowDialog(Me) = System.Windows.Forms.DialogResult.OK Then txtOutputFolder.Text = Dlg.SelectedPath
        End Using
    End Sub

    ''' <summary>
    ''' Only an OK close is checked, and a field of blanks counts as empty; Cancel always closes.
    ''' </summary>
    Private Sub frmGenerate_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        ' The template, the folder and the name are all needed; the dialog stays open until given.
        If DialogResult = System.Windows.Forms.DialogResult.OK AndAlso (Trim(txtTemplate.Text).Length = 0 OrElse Trim(txtOutputFolder.Text).Length = 0 OrElse Trim(txtName.Text).Length = 0) Then e.Cancel = True
    End Sub
End Class
