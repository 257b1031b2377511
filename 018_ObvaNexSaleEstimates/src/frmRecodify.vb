''' <summary>
''' Choices of EstimatedSpecificationsDefinition.Recodify: which levels are renumbered (batches,
''' folders, all, or the local level), on the selection only or not, in numbers or letters, from
''' which start and by which step.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Friend Class frmRecodify
    Inherits frmIOkCancel

    Friend WithEvents rbBatch As System.Windows.Forms.RadioButton
    Friend WithEvents rbFolder As System.Windows.Forms.RadioButton
    Friend WithEvents rbAll As System.Windows.Forms.RadioButton
    Friend WithEvents rbLocal As System.Windows.Forms.RadioButton
    Friend WithEvents chkSelectionOnly As System.Windows.Forms.CheckBox
    Friend WithEvents chkAlphanumeric As System.Windows.Forms.CheckBox
    Friend WithEvents lblStart As System.Windows.Forms.Label
    Friend WithEvents txtStart As System.Windows.Forms.TextBox
    Friend WithEvents lblIncrement As System.Windows.Forms.Label
    Friend WithEvents numIncrement As System.Windows.Forms.NumericUpDown

    Public Sub New()
        MyBase.New()
        SuspendLayout()
        rbBatch = New System.Windows.Forms.RadioButton With {.Name = "rbBatch", .Location = New Point(8, 8), .AutoSize = True, .Text = "Batches"}
        rbFolder = New System.Windows.Forms.RadioButton With {.Name = "rbFolder", .Location = New Point(8, 30), .AutoSize = True, .Text = "Folders"}
        ' All is checked at first, so one of the four levels is chosen from the start; the radio
        ' buttons share the form and exclude each other.
        rbAll = New System.Windows.Forms.RadioButton With {.Name = "rbAll", .Location = New Point(8, 52), .AutoSize = True, .Text = "All", .Checked = True}
        rbLocal = New System.Windows.Forms.RadioButton With {.Name = "rbLocal", .Location = New Point(8, 74), .AutoSize = True, .Text = "Local level"}
        ' Selection only starts unchecked and enabled until Initialises sets both from the
        ' estimate's selections.
        chkSelectionOnly = New System.Windows.Forms.CheckBox With {.Name = "chkSelectionOnly", .Location = New Point(190, 8), .AutoSize = True, .Text = "Selection only"}
        chkAlphanumeric = New System.Windows.Forms.CheckBox With {.Name = "chkAlphanumeric", .Location = New Point(190, 30), .AutoSize = True, .Text = "Alphanumeric"}
        lblStart = New System.Windows.Forms.Label With {.Name = "lblStart", .Location = New Point(190, 56), .AutoSize = True, .Text = "Start"}
        ' Start is free text, so it can hold a number or letters; the Alphanumeric handler keeps
        ' it in step with the choice.
        txtStart = New System.Windows.Forms.TextBox With {.Name = "txtStart", .Location = New Point(270, 52), .Size = New Size(100, 20), .Text = "1"}
        lblIncrement = New System.Windows.Forms.Label With {.Name = "lblIncrement", .Location = New Point(190, 80), .AutoSize = True, .Text = "Increment"}
        ' The step runs from 1 to 1000, so a zero or negative step cannot be entered.
        numIncrement = New System.Windows.Forms.NumericUpDown With {.Name = "numIncrement", .Location = New Point(270, 76), .Size = New Size(100, 20), .Minimum = 1, .Maximum = 1000, .Value = 1}
        Controls.AddRange(New Control() {rbBatch, rbFolder, rbAll, rbLocal, chkSelectionOnly, chkAlphanumeric, lblStart, txtStart, lblIncrement, numIncrement})
        FormBorderStyle = FormBorderStyle.FixedDialog
        Name = "frmRecodify"
        Text = "Recodify"
        ResumeLayout(False)
    End Sub

    ''' <summary>
    ''' The selection-only choice is offered only when rows are selected.
    ''' </summary>
    Public Sub Initialises(ByVal Estimates As EstimatedSpecificationsDefinition)
        ' A Nothing or empty selection list disables the choice; for example, three selected rows
        ' give Count 3 and enable it.
        chkSelectionOnly.Enabled = (Estimates.Selections IsNot Nothing AndAlso Estimates.Selections.Count > 0)
        ' Checked follows Enabled, so with rows selected the renumbering defaults to the
        ' selection, and without them the box is cleared and greyed.
        chkSelectionOnly.Checked = chkSelectionOnly.Enabled
    End Sub

    ''' <summary>
    ''' Letters start at "A", numbers at "1", when the start left is not of the kind chosen.
    ''' </summary>
    Private Sub chkAlphanumeric_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chkAlphanumeric.CheckedChanged
        ' IsNumeric decides the kind: checking Alphanumeric with "10" gives "A", while a start
        ' such as "C" is kept.
        If chkAlphanumeric.Checked AndAlso IsNumeric(txtStart.Text) Then txtStart.Text = "A"
        ' Unchecking with "C" gives "1", while "25" is kept; each test runs only for its own state
        ' of the box.
        If Not chkAlphanumeric.Checked AndAlso Not IsNumeric(txtStart.Text) Then txtStart.Text = "1"
    End Sub
End Class
