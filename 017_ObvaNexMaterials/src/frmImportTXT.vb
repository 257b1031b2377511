''' <summary>
''' Layout of a text file read or written by ExpImpTXT: the column separator, the delimitation of
''' the values and, for an import, the code page, the first row read and whether it holds the
''' column names.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Friend Class frmImportTXT
    Inherits ObvaNex.Library.frmIOkCancel

    ''' <summary>
    ''' Each value is the index of its item in cmbSeparator, because Separator converts to and from
    ''' SelectedIndex.
    ''' </summary>
    Public Enum SeparatorColumn
        Tabulation = 0
        Semicolon = 1
        Comma = 2
        Space = 3
    End Enum

    ''' <summary>
    ''' As with the separator, each value is the index of its item in cmbDelimitation.
    ''' </summary>
    Public Enum DelimitationTXT
        None = 0
        DoubleQuotes = 1
        SingleQuotes = 2
    End Enum

    ''' <summary>Code pages offered; 0 is the system's default one.</summary>
    Private Shared ReadOnly CodePages As Integer() = {0, 65001, 1252, 850}

    Friend WithEvents lblFile As System.Windows.Forms.Label
    Friend WithEvents lblSeparator As System.Windows.Forms.Label
    Friend WithEvents cmbSeparator As System.Windows.Forms.ComboBox
    Friend WithEvents lblDelimitation As System.Windows.Forms.Label
    Friend WithEvents cmbDelimitation As System.Windows.Forms.ComboBox
    Friend WithEvents lblCodePage As System.Windows.Forms.Label
    Friend WithEvents cmbCodePage As System.Windows.Forms.ComboBox
    Friend WithEvents lblStartAt As System.Windows.Forms.Label
    Friend WithEvents numStartAt As System.Windows.Forms.NumericUpDown
    Friend WithEvents chkFirstColumnIsHeader As System.Windows.Forms.CheckBox

    Public Sub New()
        MyBase.New()
        InitializeComponent()
        ' The items are added before the properties below are set, because setting SelectedIndex
        ' needs the items to exist.
        cmbSeparator.Items.AddRange(New Object() {"Tabulation", "Semicolon ;", "Comma ,", "Space"})
        cmbDelimitation.Items.AddRange(New Object() {"None", "Double quotes """, "Single quotes '"})
        cmbCodePage.Items.AddRange(New Object() {"Default", "UTF-8", "Windows-1252", "OEM 850"})
        ' The defaults are tab separator, double quotes, default code page and first row as
        ' header. StartAt stays at the NumericUpDown minimum of 1.
        Separator = SeparatorColumn.Tabulation
        Delimitation = DelimitationTXT.DoubleQuotes
        cmbCodePage.SelectedIndex = 0
        FirstColumnIsHeader = True
    End Sub

    Private Sub InitializeComponent()
        lblFile = New System.Windows.Forms.Label()
        lblSeparator = New System.Windows.Forms.Label()
        cmbSeparator = New System.Windows.Forms.ComboBox()
        lblDelimitation = New System.Windows.Forms.Label()
        cmbDelimitation = New System.Windows.Forms.ComboBox()
        lblCodePage = New System.Windows.Forms.Label()
        cmbCodePage = New System.Windows.Forms.ComboBox()
        lblStartAt = New System.Windows.Forms.Label()
        numStartAt = New System.Windows.Forms.NumericUpDown()
        chkFirstColumnIsHeader = New System.Windows.Forms.CheckBox()
        SuspendLayout()
        lblFile.Location = New Point(8, 8)
        lblFile.Size = New Size(368, 20)
        lblSeparator.Location = New Point(8, 37)
        lblSeparator.Size = New Size(120, 20)
        lblSeparator.Text = "Separator"
        cmbSeparator.DropDownStyle = ComboBoxStyle.DropDownList
        cmbSeparator.Location = New Point(130, 34)
        cmbSeparator.Size = New Size(246, 21)
        lblDelimitation.Location = New Point(8, 64)
        lblDelimitation.Size = New Size(120, 20)
        lblDelimitation.Text = "Delimitation"
        cmbDelimitation.DropDownStyle = ComboBoxStyle.DropDownList
        cmbDelimitation.Location = New Point(130, 61)
        cmbDelimitation.Size = New Size(246, 21)
        lblCodePage.Location = New Point(8, 91)
        lblCodePage.Size = New Size(120, 20)
        lblCodePage.Text = "Code page"
        cmbCodePage.DropDownStyle = ComboBoxStyle.DropDownList
        cmbCodePage.Location = New Point(130, 88)
        cmbCodePage.Size = New Size(246, 21)
        lblStartAt.Location = New Point(8, 118)
        lblStartAt.Size = New Size(120, 20)
        lblStartAt.Text = "Start at row"
        numStartAt.Location = New Point(130, 115)
        numStartAt.Minimum = 1
        numStartAt.Maximum = 1000000
        numStartAt.Size = New Size(80, 20)
        chkFirstColumnIsHeader.Location = New Point(8, 142)
        chkFirstColumnIsHeader.Size = New Size(368, 20)
        chkFirstColumnIsHeader.Text = "The first row holds the column names"
        ClientSize = New Size(384, 210)
        Controls.AddRange(New Control() {lblFile, lblSeparator, cmbSeparator, lblDelimitation, cmbDelimitation, lblCodePage, cmbCodePage, lblStartAt, numStartAt, chkFirstColumnIsHeader})
        FormBorderStyle = FormBorderStyle.FixedDialog
        Name = "frmImportTXT"
        Text = "Text file"
        ResumeLayout(False)
    End Sub

    ''' <summary>
    ''' Shows FileName; the code page and the first row are only asked for an import. Whether the
    ''' first row holds the column names is asked both ways: an export that writes them is read
    ''' back as one of this library's own files.
    ''' </summary>
    Public Sub Initialize(ByVal FileName As String, ByVal ForImport As Boolean)
        lblFile.Text = FileName
        ' Only visibility changes, so for an export StartAt and GetCodePage still return whatever
        ' the hidden controls hold.
        lblCodePage.Visible = ForImport : cmbCodePage.Visible = ForImport
        lblStartAt.Visible = ForImport : numStartAt.Visible = ForImport
    End Sub

    Public Property Separator() As SeparatorColumn
        Get
            ' With no selection, SelectedIndex is -1. That casts to a SeparatorColumn named by no
            ' member, and GetSeparator then falls into its Case Else.
            Return CType(cmbSeparator.SelectedIndex, SeparatorColumn)
        End Get
        Set(ByVal value As SeparatorColumn)
            ' The enum value is used directly as the index, so a value outside 0 to 3 makes the
            ' combo box throw.
            cmbSeparator.SelectedIndex = value
        End Set
    End Property

    Public Property Delimitation() As DelimitationTXT
        Get
            Return CType(cmbDelimitation.SelectedIndex, DelimitationTXT)
        End Get
        Set(ByVal value As DelimitationTXT)
            cmbDelimitation.SelectedIndex = value
        End Set
    End Property

    Public Property FirstColumnIsHeader() As Boolean
        Get
            Return chkFirstColumnIsHeader.Checked
        End Get
        Set(ByVal value As Boolean)
            chkFirstColumnIsHeader.Checked = value
        End Set
    End Property

    ''' <summary>Number (from 1) of the first row imported.</summary>
    Public Property StartAt() As Integer
        Get
            ' The decimal value is converted with CInt; the control keeps it between 1 and
            ' 1000000.
            Return CInt(numStartAt.Value)
        End Get
        Set(ByVal value As Integer)
            ' Assigning a value outside 1 to 1000000 makes the NumericUpDown throw.
            numStartAt.Value = value
        End Set
    End Property

    ''' <summary>
    ''' Turns the chosen separator into the text written or split on; for example, Semicolon gives
    ''' ";". Tabulation, and any value not listed, give a tab.
    ''' </summary>
    Public Function GetSeparator() As String
        Select Case Separator
            Case SeparatorColumn.Semicolon : Return ";"
            Case SeparatorColumn.Comma : Return ","
            Case SeparatorColumn.Space : Return " "
            Case Else : Return vbTab
        End Select
    End Function

    ''' <summary>
    ''' Gives the quote character placed around values, or an empty string for None.
    ''' </summary>
    Public Function GetDelimitation() As String
        Select Case Delimitation
            Case DelimitationTXT.DoubleQuotes : Return Chr(34)
            Case DelimitationTXT.SingleQuotes : Return "'"
            Case Else : Return ""
        End Select
    End Function

    Public Function GetCodePage() As Integer
        ' The chosen item is mapped to CodePages by position, so item 1 gives 65001, listed as
        ' UTF-8. Math.Max turns a missing selection (-1) into item 0, the system default.
        Return CodePages(Math.Max(cmbCodePage.SelectedIndex, 0))
    End Function

End Class
