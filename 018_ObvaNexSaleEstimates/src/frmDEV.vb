''' <summary>
''' Choices of gn_DEV: the DEV file written, whether it is opened once written, and whether only
''' the selected lines of the estimate are written.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Friend Class frmDEV
    Inherits frmIOkCancel

    Friend WithEvents lblOutputFileName As System.Windows.Forms.Label
    Friend WithEvents txtOutputFileName As System.Windows.Forms.TextBox
    Friend WithEvents btOutputFileName As System.Windows.Forms.Button
    Friend WithEvents chkOpenIt As System.Windows.Forms.CheckBox
    Friend WithEvents chkSelectionOnly As System.Windows.Forms.CheckBox

    ''' <summary>
    ''' Sale is read only here, to set the initial state of two controls; the form keeps no
    ''' reference to it.
    ''' </summary>
    Public Sub New(ByRef Sale As SaleEstimates_Class)
        MyBase.New()
        SuspendLayout()
        lblOutputFileName = New System.Windows.Forms.Label With {.Name = "lblOutputFileName", .Location = New Point(8, 10), .AutoSize = True, .Text = "File"}
        txtOutputFileName = New System.Windows.Forms.TextBox With {.Name = "txtOutputFileName", .Location = New Point(8, 28), .Size = New Size(330, 20)}
        btOutputFileName = New System.Windows.Forms.Button With {.Name = "btOutputFileName", .Location = New Point(344, 27), .Size = New Size(30, 22), .Text = "..."}
        chkOpenIt = New System.Windows.Forms.CheckBox With {.Name = "chkOpenIt", .Location = New Point(8, 60), .AutoSize = True, .Text = "Open it", .Checked = True}
        chkSelectionOnly = New System.Windows.Forms.CheckBox With {.Name = "chkSelectionOnly", .Location = New Point(8, 84), .AutoSize = True, .Text = "Selection only"}
        Controls.AddRange(New Control() {lblOutputFileName, txtOutputFileName, btOutputFileName, chkOpenIt, chkSelectionOnly})
        FormBorderStyle = FormBorderStyle.FixedDialog
        Name = "frmDEV"
        Text = "DEV File"
        ResumeLayout(False)
        ' With no selected lines in the estimate, "Selection only" stays disabled and unchecked,
        ' so it cannot be asked for.
        chkSelectionOnly.Enabled = (Sale.EstimatedSpecifications.Selections.Count > 0)
        ' The proposed file is the sale name with its extension replaced, e.g. "Villa.nex" gives
        ' "Villa.dev"; a name without an extension gets ".dev" appended.
        txtOutputFileName.Text = IO.Path.ChangeExtension(Sale.Name, ".dev")
    End Sub

    Private Sub btOutputFileName_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btOutputFileName.Click
        ' The dialog starts from the name already typed; OverwritePrompt is off, so choosing an
        ' existing file raises no warning here, and the second filter lets any extension be
        ' chosen.
        Using Dialog As New SaveFileDialog With {.Filter = "DEV (*.dev)|*.dev|*.*|*.*", .FileName = txtOutputFileName.Text, .OverwritePrompt = False}
            If Dialog.ShowDialog(Me) = DialogResult.OK Then txtOutputFileName.Text = Dialog.FileName
        End Using
    End Sub

    ''' <summary>
    ''' OK needs a file name.
    ''' </summary>
    Private Sub frmDEV_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        ' Because of Trim, a name made only of spaces counts as empty; cancelling the close keeps
        ' the form open, while Cancel or any other result closes it freely.
        If DialogResult = DialogResult.OK AndAlso txtOutputFileName.Text.Trim.Length = 0 Then e.Cancel = True
    End Sub
End Class
