''' <summary>
''' Asks the code the copy of a row (and of the rows under it) gets. It proposes the next free code
''' after the copied one; on OK the code typed is formatted like the table's codes and must not
''' be one of Keys.
''' </summary>
Public Class frmDuplicate
    Inherits frmIOkCancel

    Friend WithEvents lblCode As System.Windows.Forms.Label
    Friend WithEvents txtCode As System.Windows.Forms.TextBox
    Friend WithEvents lblNewCode As System.Windows.Forms.Label
    Friend WithEvents txtNewCode As System.Windows.Forms.TextBox

    ''' <summary>
    ''' Codes the table already uses; a Keys of Nothing becomes an empty array, so the Array.IndexOf
    ''' checks below never receive Nothing.
    ''' </summary>
    Private mKeys As String()
    Private mCodeDelimitation As String
    Private mCodeFormat As String
    Private mAutoResizeCodeFormat As Boolean
    Private mNewCode As String = ""

    Public Sub New(ByVal Keys As String(), ByVal Code As String, ByVal CodeDelimitation As String, ByVal CodeFormat As String, ByVal AutoResizeCodeFormat As Boolean)
        MyBase.New()
        InitializeComponent()
        mKeys = If(Keys, New String() {})
        mCodeDelimitation = CodeDelimitation
        mCodeFormat = CodeFormat
        mAutoResizeCodeFormat = AutoResizeCodeFormat
        txtCode.Text = Code
        ' The next code after the copied one that no row uses yet.
        Dim Proposed As String = Code
        ' An empty Code gets no proposal, and the new code box starts empty.
        If Len(Proposed) > 0 Then
            ' Each pass steps on from the last proposal, so codes already in mKeys are skipped
            ' until Array.IndexOf (exact, case-sensitive string match) finds none.
            Do
                Proposed = Generals.GetNextCode(Proposed, CodeDelimitation, CodeFormat, AutoResizeCodeFormat, True)
            Loop While Array.IndexOf(mKeys, Proposed) >= 0
        End If
        txtNewCode.Text = Proposed
    End Sub

    Private Sub InitializeComponent()
        lblCode = New System.Windows.Forms.Label()
        txtCode = New System.Windows.Forms.TextBox()
        lblNewCode = New System.Windows.Forms.Label()
        txtNewCode = New System.Windows.Forms.TextBox()
        SuspendLayout()
        lblCode.AutoSize = True
        lblCode.Location = New Point(12, 15)
        lblCode.Name = "lblCode"
        lblCode.Text = "Code to duplicate:"
        txtCode.Location = New Point(140, 12)
        txtCode.Name = "txtCode"
        txtCode.ReadOnly = True
        txtCode.Size = New Size(232, 20)
        txtCode.TabStop = False
        lblNewCode.AutoSize = True
        lblNewCode.Location = New Point(12, 45)
        lblNewCode.Name = "lblNewCode"
        lblNewCode.Text = "New code:"
        txtNewCode.Location = New Point(140, 42)
        txtNewCode.Name = "txtNewCode"
        txtNewCode.Size = New Size(232, 20)
        txtNewCode.TabIndex = 0
        ClientSize = New Size(384, 106)
        Controls.Add(lblCode)
        Controls.Add(txtCode)
        Controls.Add(lblNewCode)
        Controls.Add(txtNewCode)
        FormBorderStyle = FormBorderStyle.FixedDialog
        Name = "frmDuplicate"
        ShowInTaskbar = False
        Text = "Duplicate"
        ResumeLayout(False)
        PerformLayout()
    End Sub

    ''' <summary>The code of the copy, formatted; set once the dialog closed with OK.</summary>
    Public ReadOnly Property NewCode() As String
        Get
            Return mNewCode
        End Get
    End Property

    Private Sub frmDuplicate_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Only OK checks the code, so Cancel or the close box always closes the dialog.
        If DialogResult <> System.Windows.Forms.DialogResult.OK Then Return
        Try
            Dim Code As String = Trim(txtNewCode.Text)
            If Code.Length = 0 Then Throw New ExceptionTranslated(Translation.Message.Code_is_empty)
            ' Formatting comes before the duplicate check, so a code typed unformatted is compared
            ' in the same form as the entries of mKeys.
            Code = Generals.MakeFormatCode(Code, mCodeDelimitation, mCodeFormat, mAutoResizeCodeFormat)
            If Array.IndexOf(mKeys, Code) >= 0 Then Throw New ExceptionTranslated(Translation.Message.CodeAlreadyExists_Codes, Code)
            mNewCode = Code
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
            txtNewCode.Focus()
            e.Cancel = True
        End Try
    End Sub

End Class
