''' <summary>
''' Conversion of an ODS template of the previous version (gn_ODS.ConvertTemplateFromDevisCADv2):
''' the file the converted template is saved as, and the tables of its first two levels.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Friend Class frmODS_ConV2
    Inherits frmIOkCancel

    Friend WithEvents lblSaveAs As System.Windows.Forms.Label
    Friend WithEvents txtSaveAs As System.Windows.Forms.TextBox
    Friend WithEvents lblWhat1 As System.Windows.Forms.Label
    Friend WithEvents cmbWhat1 As System.Windows.Forms.ComboBox
    Friend WithEvents lblWhat2 As System.Windows.Forms.Label
    Friend WithEvents cmbWhat2 As System.Windows.Forms.ComboBox

    Public Sub New()
        MyBase.New()
        SuspendLayout()
        lblSaveAs = New System.Windows.Forms.Label With {.Name = "lblSaveAs", .Location = New Point(8, 8), .AutoSize = True, .Text = "Save as"}
        txtSaveAs = New System.Windows.Forms.TextBox With {.Name = "txtSaveAs", .Location = New Point(8, 26), .Size = New Size(366, 20)}
        lblWhat1 = New System.Windows.Forms.Label With {.Name = "lblWhat1", .Location = New Point(8, 56), .AutoSize = True, .Text = "Table 1"}
        cmbWhat1 = New System.Windows.Forms.ComboBox With {.Name = "cmbWhat1", .Location = New Point(100, 52), .Size = New Size(274, 21), .DropDownStyle = ComboBoxStyle.DropDownList}
        lblWhat2 = New System.Windows.Forms.Label With {.Name = "lblWhat2", .Location = New Point(8, 84), .AutoSize = True, .Text = "Table 2"}
        cmbWhat2 = New System.Windows.Forms.ComboBox With {.Name = "cmbWhat2", .Location = New Point(100, 80), .Size = New Size(274, 21), .DropDownStyle = ComboBoxStyle.DropDownList}
        Controls.AddRange(New Control() {lblSaveAs, txtSaveAs, lblWhat1, cmbWhat1, lblWhat2, cmbWhat2})
        FormBorderStyle = FormBorderStyle.FixedDialog
        Name = "frmODS_ConV2"
        Text = "ODS"
        ResumeLayout(False)
        ' The tables are listed in the order of their values; the second level may be left unused.
        Dim Names As String() = TableOfSaleEstimates.ToString
        ' The empty first entry of the second list stands for no second table, so every table in
        ' cmbWhat2 sits one index after its place in cmbWhat1.
        cmbWhat2.Items.Add("")
        ' Values from 0 through UserParameters are listed, so in cmbWhat1 the index of an item
        ' equals its TableOfSaleEstimates.Name value. Names must hold at least that many entries.
        For i As Integer = 0 To TableOfSaleEstimates.Name.UserParameters
            cmbWhat1.Items.Add(Names(i))
            cmbWhat2.Items.Add(Names(i))
        Next
        ' By default the first level is EstimatedSpecifications and the second level is unused.
        cmbWhat1.SelectedIndex = TableOfSaleEstimates.Name.EstimatedSpecifications
        cmbWhat2.SelectedIndex = 0
    End Sub

    Public Property SaveAs() As String
        Get
            Return txtSaveAs.Text
        End Get
        Set(ByVal value As String)
            txtSaveAs.Text = value
        End Set
    End Property

    Public Property What1() As TableOfSaleEstimates.Name
        Get
            ' The selected index is read back as a Name value, relying on the index-equals-value
            ' order built in the constructor.
            Return CType(cmbWhat1.SelectedIndex, TableOfSaleEstimates.Name)
        End Get
        Set(ByVal value As TableOfSaleEstimates.Name)
            cmbWhat1.SelectedIndex = value
        End Set
    End Property

    ''' <summary>
    ''' None when no second table is chosen.
    ''' </summary>
    Public Property What2() As TableOfSaleEstimates.Name
        Get
            ' The shift undoes the empty first entry: index 0 (empty) gives -1, and index 1 gives
            ' value 0.
            Return CType(cmbWhat2.SelectedIndex - 1, TableOfSaleEstimates.Name)
        End Get
        Set(ByVal value As TableOfSaleEstimates.Name)
            ' The setter adds the same 1, so a value of 0 selects index 1 and -1 selects the empty
            ' entry.
            cmbWhat2.SelectedIndex = value + 1
        End Set
    End Property
End Class
