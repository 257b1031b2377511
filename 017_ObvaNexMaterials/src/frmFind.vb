''' <summary>
''' Finds, in the table shown by the catalogue window, the next row after the selected one that
''' holds the word searched in one of its values. The words searched are kept in the window's
''' WordFind for the next opening.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Friend Class frmFind
    Inherits ObvaNex.Library.frmIFORM

    Friend WithEvents cmbShearched As System.Windows.Forms.ComboBox
    Friend WithEvents btFindNext As System.Windows.Forms.Button
    Friend WithEvents btClose As System.Windows.Forms.Button

    ''' <summary>
    ''' This is the catalogue window whose active view is searched and whose WordFind list receives
    ''' each new word.
    ''' </summary>
    Private mInterface As frmInterface

    Public Sub New(ByRef Owner As frmInterface)
        MyBase.New()
        mInterface = Owner
        InitializeComponent()
        ' Making the catalogue window the owner keeps this tool window above it and closes it
        ' along with that window.
        Me.Owner = Owner
    End Sub

    Private Sub InitializeComponent()
        cmbShearched = New System.Windows.Forms.ComboBox()
        btFindNext = New System.Windows.Forms.Button()
        btClose = New System.Windows.Forms.Button()
        SuspendLayout()
        cmbShearched.Location = New Point(8, 10)
        cmbShearched.Name = "cmbShearched"
        cmbShearched.Size = New Size(250, 21)
        btFindNext.Location = New Point(266, 8)
        btFindNext.Name = "btFindNext"
        btFindNext.Size = New Size(90, 23)
        btFindNext.Text = "Find next"
        btClose.DialogResult = DialogResult.Cancel
        btClose.Location = New Point(266, 37)
        btClose.Name = "btClose"
        btClose.Size = New Size(90, 23)
        btClose.Text = "Close"
        AcceptButton = btFindNext
        CancelButton = btClose
        ClientSize = New Size(364, 68)
        Controls.AddRange(New Control() {cmbShearched, btFindNext, btClose})
        FormBorderStyle = FormBorderStyle.FixedToolWindow
        Name = "frmFind"
        ShowInTaskbar = False
        Text = "Find"
        ResumeLayout(False)
    End Sub

    Private Sub btFindNext_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btFindNext.Click
        Dim Word As String = cmbShearched.Text
        ' An empty box does nothing and adds no word to the history.
        If Word.Length = 0 Then Return
        ' Items.Contains compares strings exactly, so "Wall" and "wall" are kept as two entries.
        If Not cmbShearched.Items.Contains(Word) Then
            cmbShearched.Items.Add(Word)
            mInterface.WordFind.Add(Word)
        End If
        Try
            Dim CV As ObvaNex.Library.CollectorView = mInterface.ActiveView()
            If CV.Data Is Nothing Then Return
            Dim Keys As String() = CV.GetKeys
            If Keys Is Nothing OrElse Keys.Length = 0 Then Return
            ' IndexOf gives -1 when no row is selected. The first code tried is then at (-1+1) mod
            ' n = 0, the first row.
            Dim Start As Integer = Array.IndexOf(Keys, CV.SelectedNode)
            ' The search goes round the table once, starting after the selected row.
            For i As Integer = 1 To Keys.Length
                ' For example, with 5 keys and Start 2, the codes tried are at 3, 4, 0, 1 and 2,
                ' so the selected row is checked last.
                Dim Code As String = Keys((Start + i) Mod Keys.Length)
                If RowHolds(CV.Data.Rows(Code), Code, Word) Then
                    CV.SelectedNode = Code
                    Return
                End If
            Next
            ' When nothing matches, the word itself is shown in an information box titled with
            ' this window's caption.
            MsgBox(Word, MsgBoxStyle.Information, Text)
        Catch ex As Exception
            GeneralsMat.SendMessageBox(mInterface.Parent, MsgBoxStyle.Exclamation, ex)
        End Try
    End Sub

    Private Shared Function RowHolds(ByVal Row As ObvaNex.Library.Row, ByVal Code As String, ByVal Word As String) As Boolean
        ' The code is searched before the values, ignoring case under the current culture.
        If Code.IndexOf(Word, StringComparison.CurrentCultureIgnoreCase) >= 0 Then Return True
        If Row Is Nothing Then Return False
        For Each Key As String In Row.Keys
            Dim Value As Object = Row.Item(Key)
            ' Values that are Nothing are skipped. Other values go through CStr, so a number such
            ' as 12.5 matches the text "12".
            If Value IsNot Nothing AndAlso CStr(Value).IndexOf(Word, StringComparison.CurrentCultureIgnoreCase) >= 0 Then Return True
        Next
        Return False
    End Function

    Private Sub btClose_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btClose.Click
        ' Hide keeps the window and its word list for the next opening.
        Hide()
    End Sub

    ''' <summary>
    ''' Closing only hides the window, so the catalogue window keeps it with its words.
    ''' </summary>
    Private Sub frmFind_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        ' Only a close made by the user is turned into a hide. Other reasons, such as the owner
        ' closing, let the form close.
        If e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            Hide()
        End If
    End Sub

End Class
