''' <summary>
''' Maps the columns of an imported file to the columns of the works table: for each column of
''' the table, the column of the file it is read from (or none). A column of the file whose name
''' is the name of a column of the table is proposed for it.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Friend Class frmImportTable
    Inherits ObvaNex.Library.frmIOkCancel

    Friend WithEvents dgvAffectations As System.Windows.Forms.DataGridView
    Private colTable As System.Windows.Forms.DataGridViewTextBoxColumn
    Private colFile As System.Windows.Forms.DataGridViewComboBoxColumn
    Private colExample As System.Windows.Forms.DataGridViewTextBoxColumn
    Private mHeader As String()
    Private mExample As Object()

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        dgvAffectations = New System.Windows.Forms.DataGridView()
        colTable = New System.Windows.Forms.DataGridViewTextBoxColumn()
        colFile = New System.Windows.Forms.DataGridViewComboBoxColumn()
        colExample = New System.Windows.Forms.DataGridViewTextBoxColumn()
        SuspendLayout()
        colTable.HeaderText = "Column"
        colTable.ReadOnly = True
        colFile.HeaderText = "Column of the file"
        colExample.HeaderText = "Example"
        colExample.ReadOnly = True
        dgvAffectations.AllowUserToAddRows = False
        dgvAffectations.AllowUserToDeleteRows = False
        dgvAffectations.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        dgvAffectations.Columns.AddRange(New DataGridViewColumn() {colTable, colFile, colExample})
        dgvAffectations.Location = New Point(8, 8)
        dgvAffectations.Name = "dgvAffectations"
        dgvAffectations.RowHeadersVisible = False
        dgvAffectations.Size = New Size(468, 310)
        ClientSize = New Size(484, 360)
        Controls.Add(dgvAffectations)
        Name = "frmImportTable"
        Text = "Columns"
        ResumeLayout(False)
    End Sub

    ''' <summary>
    ''' Header holds the names of the file's columns and Example the values of one row of it.
    ''' </summary>
    Public Sub Initialize(ByVal Header As String(), ByVal Example As Object(), ByVal Table As ITable1)
        mHeader = Header
        mExample = Example
        colFile.Items.Add("")
        colFile.Items.AddRange(Header)
        For Each Name As String In Table.Columns.KeysAll
            Dim Index As Integer = dgvAffectations.Rows.Add(Name, If(Array.IndexOf(Header, Name) >= 0, Name, ""), "")
            ShowExample(Index)
        Next
    End Sub

    Private Sub ShowExample(ByVal RowIndex As Integer)
        Dim i As Integer = Array.IndexOf(mHeader, CStr(dgvAffectations.Rows(RowIndex).Cells(1).Value))
        dgvAffectations.Rows(RowIndex).Cells(2).Value = If(i >= 0 AndAlso mExample IsNot Nothing AndAlso i < mExample.Length, CStr(mExample(i)), "")
    End Sub

    Private Sub dgvAffectations_CellValueChanged(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles dgvAffectations.CellValueChanged
        If e.RowIndex >= 0 AndAlso e.ColumnIndex = 1 Then ShowExample(e.RowIndex)
    End Sub

    Private Sub dgvAffectations_CurrentCellDirtyStateChanged(ByVal sender As Object, ByVal e As EventArgs) Handles dgvAffectations.CurrentCellDirtyStateChanged
        If dgvAffectations.IsCurrentCellDirty Then dgvAffectations.CommitEdit(DataGridViewDataErrorContexts.Commit)
    End Sub

    ''' <summary>
    ''' Each column of the table that is read from the file, with the index of the file's column.
    ''' </summary>
    Public Function GetAffectations() As SortedDictionary(Of String, Integer)
        Dim Result As New SortedDictionary(Of String, Integer)
        For Each Row As DataGridViewRow In dgvAffectations.Rows
            Dim i As Integer = Array.IndexOf(mHeader, CStr(Row.Cells(1).Value))
            If i >= 0 Then Result.Add(CStr(Row.Cells(0).Value), i)
        Next
        Return Result
    End Function

End Class
