''' <summary>
''' Options of an import from a .materials (XML) file, read by ExpImpXML.Import.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Friend Class frmImportXML
    Inherits ObvaNex.Library.frmIOkCancel

    ''' <summary>
    ''' ErazeBefore empties each table first; UpdateOnly changes the rows already there and adds
    ''' none; AddOnly adds the rows not there and changes none.
    ''' </summary>
    Public Enum XmlImportOption
        ''' <summary>
        ''' The option is read from the radio buttons by XmlImport, not from any control index, so
        ''' these numbers are independent of the layout.
        ''' </summary>
        ErazeBefore = 0
        UpdateOnly = 1
        AddOnly = 2
    End Enum

    Friend WithEvents rbErazeBefore As System.Windows.Forms.RadioButton
    Friend WithEvents rbUpdateOnly As System.Windows.Forms.RadioButton
    Friend WithEvents rbAddOnly As System.Windows.Forms.RadioButton
    Friend WithEvents chkImportFormatOfCodes As System.Windows.Forms.CheckBox

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        rbErazeBefore = New System.Windows.Forms.RadioButton()
        rbUpdateOnly = New System.Windows.Forms.RadioButton()
        rbAddOnly = New System.Windows.Forms.RadioButton()
        chkImportFormatOfCodes = New System.Windows.Forms.CheckBox()
        SuspendLayout()
        rbErazeBefore.Checked = True
        rbErazeBefore.Location = New Point(8, 8)
        rbErazeBefore.Name = "rbErazeBefore"
        rbErazeBefore.Size = New Size(368, 20)
        rbErazeBefore.Text = "Erase the tables before"
        rbUpdateOnly.Location = New Point(8, 32)
        rbUpdateOnly.Name = "rbUpdateOnly"
        rbUpdateOnly.Size = New Size(368, 20)
        rbUpdateOnly.Text = "Update only"
        rbAddOnly.Location = New Point(8, 56)
        rbAddOnly.Name = "rbAddOnly"
        rbAddOnly.Size = New Size(368, 20)
        rbAddOnly.Text = "Add only"
        chkImportFormatOfCodes.Location = New Point(8, 88)
        chkImportFormatOfCodes.Name = "chkImportFormatOfCodes"
        chkImportFormatOfCodes.Size = New Size(368, 20)
        chkImportFormatOfCodes.Text = "Import the format of the codes"
        ClientSize = New Size(384, 150)
        Controls.AddRange(New Control() {rbErazeBefore, rbUpdateOnly, rbAddOnly, chkImportFormatOfCodes})
        FormBorderStyle = FormBorderStyle.FixedDialog
        Name = "frmImportXML"
        Text = "Import"
        ResumeLayout(False)
    End Sub

    ''' <summary>
    ''' UpdateOnly is tested before AddOnly. When neither is checked the result is ErazeBefore,
    ''' which is also the button checked at start.
    ''' </summary>
    Public ReadOnly Property XmlImport() As XmlImportOption
        Get
            If rbUpdateOnly.Checked Then Return XmlImportOption.UpdateOnly
            If rbAddOnly.Checked Then Return XmlImportOption.AddOnly
            Return XmlImportOption.ErazeBefore
        End Get
    End Property

    Public ReadOnly Property ImportFormatOfCodes() As Boolean
        Get
            ' Stays unchecked unless the user checks it, since InitializeComponent never sets it.
            Return chkImportFormatOfCodes.Checked
        End Get
    End Property

End Class
