''' <summary>
''' Editor of a list of names of the project (its statuses, types or client civilities): one name a
''' line; OK adds the new names and removes the names taken out (IsSaved), and GetItems then gives
''' the names for the combo box of the generalities.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Friend MustInherit Class frmNames
    Inherits frmIOkCancel

    Friend WithEvents txtNames As System.Windows.Forms.TextBox

    ''' <summary>ProjectStatus, ProjectTypes or Client_Civilities: Keys, Add(Name), Remove(Name), ReadOnly.</summary>
    Private mList As Object
    ''' <summary>
    ''' This is set only after OK has written the names into the list without error; a cancel or a
    ''' failure leaves it False.
    ''' </summary>
    Private mIsSaved As Boolean = False

    Protected Sub New(ByVal List As Object, ByVal Title As String)
        MyBase.New()
        mList = List
        SuspendLayout()
        txtNames = New System.Windows.Forms.TextBox With {.Name = "txtNames", .Location = New Point(8, 8), .Size = New Size(366, 114), .Multiline = True, .ScrollBars = ScrollBars.Vertical, .AcceptsReturn = True, .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
        Controls.Add(txtNames)
        ClientSize = New Size(384, 161)
        Text = Title
        ResumeLayout(False)
        ' Keys and ReadOnly are reached by late binding on the Object list, and a Nothing Keys
        ' leaves the box empty.
        Dim Keys As String() = List.Keys
        If Keys IsNot Nothing Then txtNames.Lines = Keys
        ' A read-only list still shows its names, but OK is disabled, so nothing can be written
        ' back.
        OkEnabled = Not CBool(List.[ReadOnly])
    End Sub

    Public ReadOnly Property IsSaved() As Boolean
        Get
            Return mIsSaved
        End Get
    End Property

    Public Function GetItems() As String()
        ' The list is read again rather than the text box, so after OK it holds the names as
        ' saved, including those added.
        Dim Keys As String() = mList.Keys
        If Keys Is Nothing Then Return New String() {}
        Return Keys
    End Function

    Private Sub frmNames_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        If DialogResult <> DialogResult.OK Then Exit Sub
        Try
            Dim Names As New List(Of String)
            For Each Line As String In txtNames.Lines
                ' Lines are trimmed, blank lines dropped and repeats kept once: " A", "A", "", "B"
                ' give A and B. The comparison is case-sensitive.
                If Line.Trim.Length > 0 AndAlso Not Names.Contains(Line.Trim) Then Names.Add(Line.Trim)
            Next
            Dim Keys As New List(Of String)
            ' The old keys are copied first so that removing and adding below do not change what
            ' is looped over. For example, old A and C with new A and B remove C and add B.
            If mList.Keys IsNot Nothing Then Keys.AddRange(mList.Keys)
            For Each Name As String In Keys
                If Not Names.Contains(Name) Then mList.Remove(Name)
            Next
            For Each Name As String In Names
                If Not Keys.Contains(Name) Then mList.Add(Name)
            Next
            mIsSaved = True
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
            ' On an error the message is shown and the close is cancelled, so the names can be
            ' corrected.
            e.Cancel = True
        End Try
    End Sub
End Class

Friend Class frmStatus
    Inherits frmNames
    Public Sub New(ByVal Status As ProjectStatus)
        MyBase.New(Status, "Status")
    End Sub
End Class

Friend Class frmTypes
    Inherits frmNames
    Public Sub New(ByVal Types As ProjectTypes)
        MyBase.New(Types, "Types")
    End Sub
End Class

Friend Class frmCivilities
    Inherits frmNames
    Public Sub New(ByVal Civilities As Client_Civilities)
        MyBase.New(Civilities, "Civilities")
    End Sub
End Class
