''' <summary>
''' Chooses the client of the quote Generate_Codial writes: the rows of [CLIENT] of the CODIAL
''' database, by code and name; and whether only the selected lines are exported.
''' </summary>
Public Class frmGenerate
    Inherits Library.frmIOkCancel

    Friend WithEvents lblClient As System.Windows.Forms.Label
    Friend WithEvents lstClient As System.Windows.Forms.ListBox
    Public WithEvents chkSelectionOnly As System.Windows.Forms.CheckBox
    Private mClients As New DataTable("CLIENT")

    Public Sub New(ByVal Generator As Generate_Codial)
        MyBase.New()
        lblClient = New System.Windows.Forms.Label()
        lstClient = New System.Windows.Forms.ListBox()
        chkSelectionOnly = New System.Windows.Forms.CheckBox()
        SuspendLayout()
        lblClient.AutoSize = True
        lblClient.Location = New Point(12, 12)
        lblClient.Name = "lblClient"
        lblClient.Text = "Client:"
        lstClient.Location = New Point(12, 32)
        lstClient.Name = "lstClient"
        lstClient.Size = New Size(360, 160)
        lstClient.TabIndex = 0
        chkSelectionOnly.AutoSize = True
        chkSelectionOnly.Location = New Point(12, 200)
        chkSelectionOnly.Name = "chkSelectionOnly"
        chkSelectionOnly.TabIndex = 1
        chkSelectionOnly.Text = "Selection only"
        ClientSize = New Size(384, 261)
        Controls.Add(lblClient)
        Controls.Add(lstClient)
        Controls.Add(chkSelectionOnly)
        FormBorderStyle = FormBorderStyle.FixedDialog
        Name = "frmGenerate"
        ShowInTaskbar = False
        Text = Generator.Name
        ResumeLayout(False)
        PerformLayout()

        Using Adapter As Common.DbDataAdapter = Generate_Codial.GetAdapter("SELECT * FROM [CLIENT] ORDER BY [CODE];", Generator.mDefPlugin.Connexion(0))
            Adapter.Fill(mClients)
        End Using
        For Each Client As DataRow In mClients.Rows
            lstClient.Items.Add(Client("CODE").ToString & " - " & Client("NOM").ToString)
        Next
        If lstClient.Items.Count > 0 Then lstClient.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' The row of the client chosen; Nothing when the list is empty.
    ''' </summary>
    Public Function GetClient() As DataRow
        If lstClient.SelectedIndex < 0 Then Return Nothing
        Return mClients.Rows(lstClient.SelectedIndex)
    End Function

    Private Sub frmGenerate_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' A client is needed; the dialog stays open until one is chosen.
        If DialogResult = System.Windows.Forms.DialogResult.OK AndAlso GetClient() Is Nothing Then e.Cancel = True
    End Sub
End Class
