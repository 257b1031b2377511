''' <summary>
''' Options of the SQL script written by ExpSQL: create the database (under the name given) or
''' write into an existing one, and whether the tables are emptied first.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Friend Class frmExportSQL
    Inherits ObvaNex.Library.frmIOkCancel

    Friend WithEvents chkCreateNewDatabase As System.Windows.Forms.CheckBox
    Friend WithEvents lblNameOfDatabase As System.Windows.Forms.Label
    Friend WithEvents txtNameOfDatabase As System.Windows.Forms.TextBox
    Friend WithEvents chkErazeTableBefore As System.Windows.Forms.CheckBox

    ''' <summary>
    ''' Parent is taken ByRef, but it is only read here for its default database name.
    ''' </summary>
    Public Sub New(ByRef Parent As Materials_Class)
        MyBase.New()
        InitializeComponent()
        txtNameOfDatabase.Text = Parent.DefaultNameOfDatabase
        ' Setting the name does not raise CheckedChanged, so the handler is called directly. At
        ' start the box is unchecked, which leaves the name disabled and the erase option enabled.
        chkCreateNewDatabase_CheckedChanged(Nothing, Nothing)
    End Sub

    Private Sub InitializeComponent()
        chkCreateNewDatabase = New System.Windows.Forms.CheckBox()
        lblNameOfDatabase = New System.Windows.Forms.Label()
        txtNameOfDatabase = New System.Windows.Forms.TextBox()
        chkErazeTableBefore = New System.Windows.Forms.CheckBox()
        SuspendLayout()
        chkCreateNewDatabase.Location = New Point(8, 8)
        chkCreateNewDatabase.Name = "chkCreateNewDatabase"
        chkCreateNewDatabase.Size = New Size(368, 20)
        chkCreateNewDatabase.Text = "Create a new database"
        lblNameOfDatabase.Location = New Point(8, 37)
        lblNameOfDatabase.Name = "lblNameOfDatabase"
        lblNameOfDatabase.Size = New Size(120, 20)
        lblNameOfDatabase.Text = "Name of the database"
        txtNameOfDatabase.Location = New Point(130, 34)
        txtNameOfDatabase.Name = "txtNameOfDatabase"
        txtNameOfDatabase.Size = New Size(246, 20)
        chkErazeTableBefore.Location = New Point(8, 62)
        chkErazeTableBefore.Name = "chkErazeTableBefore"
        chkErazeTableBefore.Size = New Size(368, 20)
        chkErazeTableBefore.Text = "Erase the tables before"
        ClientSize = New Size(384, 130)
        Controls.AddRange(New Control() {chkCreateNewDatabase, lblNameOfDatabase, txtNameOfDatabase, chkErazeTableBefore})
        FormBorderStyle = FormBorderStyle.FixedDialog
        Name = "frmExportSQL"
        Text = "SQL"
        ResumeLayout(False)
    End Sub

    ''' <summary>
    ''' These properties read the controls at the time of the call, so they still hold the choices
    ''' after ShowDialog returns.
    ''' </summary>
    Public ReadOnly Property CreateNewDatabase() As Boolean
        Get
            Return chkCreateNewDatabase.Checked
        End Get
    End Property

    Public ReadOnly Property NameOfDatabase() As String
        Get
            Return txtNameOfDatabase.Text
        End Get
    End Property

    Public ReadOnly Property ErazeTableBefore() As Boolean
        Get
            Return chkErazeTableBefore.Checked
        End Get
    End Property

    ''' <summary>
    ''' The name is only written for a new database, whose tables are empty anyway.
    ''' </summary>
    Private Sub chkCreateNewDatabase_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chkCreateNewDatabase.CheckedChanged
        txtNameOfDatabase.Enabled = chkCreateNewDatabase.Checked
        ' Checking the box enables the name and disables emptying; unchecking does the reverse. A
        ' disabled erase box keeps its last Checked value, and ErazeTableBefore still returns it.
        chkErazeTableBefore.Enabled = Not chkCreateNewDatabase.Checked
    End Sub

End Class
