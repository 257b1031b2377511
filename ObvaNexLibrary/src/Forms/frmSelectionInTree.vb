''' <summary>
''' Picks one row of a table shown as a tree (works, articles, building contract, … of the
''' estimate or of the Materials library): the caller fills LibraryView with the table's
''' SetToControlView, then ShowDialog. OK returns the row in SelectedCode; ShowDialog(True) also
''' offers the button that returns Retry, where the caller picks from another place or creates
''' the row. Without FolderIsSelectable a folder cannot be chosen.
''' </summary>
Public Class frmSelectionInTree
    Inherits frmIOkCancel

    Friend WithEvents tvLibrary As TreeView
    Friend WithEvents btOther As System.Windows.Forms.Button

    Private mFolderIsSelectable As Boolean = True

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        tvLibrary = New TreeView()
        btOther = New System.Windows.Forms.Button()
        SuspendLayout()
        tvLibrary.Location = New Point(8, 8)
        tvLibrary.Name = "tvLibrary"
        ' Picking a row must not change the table's selections.
        tvLibrary.ActiveSelection = False
        tvLibrary.Size = New Size(368, 376)
        tvLibrary.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        tvLibrary.TabIndex = 0
        btOther.DialogResult = System.Windows.Forms.DialogResult.Retry
        btOther.Location = New Point(8, 394)
        btOther.Name = "btOther"
        btOther.Size = New Size(120, 23)
        btOther.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        btOther.TabIndex = 1
        btOther.Text = "Other..."
        btOther.Visible = False
        ClientSize = New Size(384, 425)
        Controls.Add(tvLibrary)
        Controls.Add(btOther)
        MinimumSize = New Size(260, 260)
        Name = "frmSelectionInTree"
        ShowInTaskbar = False
        SavePositionAndDimensions = SavePositionAndDimension.All
        Text = "Selection"
        ResumeLayout(False)
    End Sub

    ''' <summary>The view the caller fills with SetToControlView.</summary>
    Public ReadOnly Property LibraryView() As ControlToView
        Get
            Return tvLibrary
        End Get
    End Property

    ''' <summary>Code of the row chosen (or to show chosen when the dialog opens).</summary>
    Public Property SelectedCode() As String
        Get
            Return LibraryView.SelectedNode
        End Get
        Set(ByVal value As String)
            LibraryView.SelectedNode = value
        End Set
    End Property

    ''' <summary>False: only a row that holds no other row can be chosen.</summary>
    Public Property FolderIsSelectable() As Boolean
        Get
            Return mFolderIsSelectable
        End Get
        Set(ByVal value As Boolean)
            mFolderIsSelectable = value
        End Set
    End Property

    ''' <summary>Shows the dialog; ShowOther adds the button that closes it with Retry.</summary>
    Public Overloads Function ShowDialog(ByVal ShowOther As Boolean) As System.Windows.Forms.DialogResult
        btOther.Visible = ShowOther
        Return ShowDialog()
    End Function

    Private Sub frmSelectionInTree_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If DialogResult <> System.Windows.Forms.DialogResult.OK Then Return
        Dim Code As String = SelectedCode
        Dim Table As Object = LibraryView.Data
        If Len(Code) = 0 OrElse (Not mFolderIsSelectable AndAlso Table IsNot Nothing AndAlso Generals.IsFolder(Table.Keys, Code, Table.CodeDelimitation)) Then
            MsgBox(New ExceptionTranslated(Translation.Message.SelectNothingClassCollection).Message, MsgBoxStyle.Exclamation)
            e.Cancel = True
        End If
    End Sub

End Class
