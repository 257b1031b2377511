' Lists open quotations and active clients in two combo boxes on load. The user either picks an
' existing quotation, whose billing client is then selected and locked, or types a new code and
' picks a client by hand. On an OK close, the choices are checked and written into the shared
' MultiQuoteGenerator. Closing is cancelled instead if a check fails.
Imports ObvaNex.Library

Public Class frmGenerate

    ''' <summary>
    ''' Combo-box entry for a quotation; CodeClient holds the billing client code used to preselect
    ''' the client when this quotation is chosen.
    ''' </summary>
    Private Class ItemDevis
        Public Code As String = ""
        Public Libelle As String = ""
        Public CodeClient As String = ""

        Public Sub New()

        End Sub

        Public Sub New(ByVal Code As String, ByVal Libelle As String, ByVal CodeClient As String)
            Me.Code = Code
            Me.Libelle = Libelle
            Me.CodeClient = CodeClient
        End Sub

        ''' <summary>
        ''' Display text in the combo box, e.g. code "D001" with label "Kitchen" shows as "D001 -
        ''' Kitchen".
        ''' </summary>
        Public Overrides Function ToString() As String
            Return (Me.Code + " - " + Me.Libelle)
        End Function
    End Class

    ''' <summary>
    ''' Combo-box entry for a client; Code is matched against ItemDevis.CodeClient and used for the
    ''' client lookup on closing.
    ''' </summary>
    Private Class ItemClient
        Public Code As String = ""
        Public Title As String = ""

        Public Sub New()

        End Sub

        Public Sub New(ByVal Code As String, ByVal Title As String)
            Me.Code = Code
            Me.Title = Title
        End Sub

        Public Overrides Function ToString() As String
            Return (Me.Code + " - " + Me.Title)
        End Function
    End Class

    Private mInLoad As Boolean = True
    Private mGen As MultiQuoteGenerator

    ''' <summary>
    ''' Keeps the generator that receives the user's choices when the dialog closes with OK.
    ''' </summary>
    Public Sub New(ByVal Gen As MultiQuoteGenerator)
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        mGen = Gen

        ' In simplified mode the selection-only checkbox is taken off the form, though its Checked
        ' value is still copied to the generator on OK.
        If mGen.Simplified Then
            Me.Controls.Remove(chkSelectionOnly)
        End If
    End Sub

    ''' <summary>
    ''' Refills both lists on each load; OK is enabled only if both queries finish, otherwise the
    ''' error is reported, shown and OK stays disabled.
    ''' </summary>
    Private Sub frmOption_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        mInLoad = True
        cmbDevis.Items.Clear()
        cmbClient.Items.Clear()
        Dim cmd As System.Data.Common.DbCommand = Nothing
        Dim cursor As System.Data.Common.DbDataReader = Nothing
        Try
            ' Only non-archived quotations of type 'D' whose Etat is not 3, sorted by code; null
            ' columns become empty strings through ToString.
            cmd = mGen.GetCommand("SELECT [Code affaire], [Libelle], [Code client facture] FROM [Affaires] WHERE [Archive]=0 AND [Etat]<>3 AND [Type]='D' ORDER BY [Code affaire]", mGen.mDefPlugin.Connexion(3))
            cursor = cmd.ExecuteReader()
            While (cursor.Read())
                cmbDevis.Items.Add(New ItemDevis(cursor(0).ToString(), cursor(1).ToString(), cursor(2).ToString()))
            End While

            ' The first reader and command are released before the same variables are reused for
            ' the client query; the Finally block then releases whatever is still held.
            cursor.Close()
            cmd.Dispose()
            ' Only clients with Sommeil=0, sorted by code.
            cmd = mGen.GetCommand("SELECT [CClient], [Nom] FROM [Clients] WHERE [Sommeil]=0 ORDER BY [CClient]", mGen.mDefPlugin.Connexion(3))
            cursor = cmd.ExecuteReader()
            While (cursor.Read())
                cmbClient.Items.Add(New ItemClient(cursor(0).ToString(), cursor(1).ToString()))
            End While
        Catch ex As Exception
            mGen.mSale.SendError(ex)
            MsgBox(ex.Message)
            OkEnabled = False
            mInLoad = False
            Return
        Finally
            If (Not (cursor Is Nothing)) Then cursor.Close()
            If (Not (cmd Is Nothing)) Then cmd.Dispose()
        End Try

        OkEnabled = True
        mInLoad = False
    End Sub

    ''' <summary>
    ''' On OK, checks in order that a client is selected, a quotation code is present and the client
    ''' exists exactly once in the database; each failure is reported, shown and cancels closing so
    ''' the user can correct it.
    ''' </summary>
    Private Sub frmOption_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Dim adapter As System.Data.Common.DbDataAdapter = Nothing
        Dim cmd As System.Data.Common.DbCommand = Nothing
        If (Me.DialogResult = DialogResult.OK) Then
            If (cmbClient.SelectedIndex < 0) Then
                Dim ex1 As New Exception("You must select a client")
                mGen.mSale.SendError(ex1)
                MsgBox(ex1.Message)
                e.Cancel = True
                Exit Sub
            End If
            ' Typed text is upper-cased, so "d12" becomes "D12"; a selected list item overrides it
            ' with the item's stored code.
            Dim lCodeDevis As String = cmbDevis.Text.ToUpper
            If (Not (cmbDevis.SelectedItem Is Nothing)) Then
                lCodeDevis = CType(cmbDevis.SelectedItem, ItemDevis).Code
            End If
            If (lCodeDevis.Length = 0) Then
                Dim ex1 As New Exception("You must select a quotation or give the new code")
                mGen.mSale.SendError(ex1)
                MsgBox(ex1.Message)
                e.Cancel = True
                Exit Sub
            End If

            Dim lCodeClient As String = CType(cmbClient.SelectedItem, ItemClient).Code
            Dim Client As New System.Data.DataTable("Client", "Client")
            ' The client code is quoted with SQL.GetStringForDB before being concatenated into the
            ' query.
            adapter = mGen.GetAdapter("SELECT * FROM [Clients] WHERE [CClient]=" + SQL.GetStringForDB(lCodeClient), mGen.mDefPlugin.Connexion(3))
            adapter.Fill(Client)
            adapter.Dispose()
            ' Both zero and several matching rows reject the choice.
            If (Client.Rows.Count <> 1) Then
                Dim ex1 As New Exception("Cannot find the client '" + lCodeClient + "'")
                mGen.mSale.SendError(ex1)
                MsgBox(ex1.Message)
                e.Cancel = True
                Exit Sub
            End If
            ' The generator is only written after every check passes, so a cancelled close leaves
            ' it unchanged.
            mGen.CodeDevis = lCodeDevis
            mGen.mClient = Client.Rows(0)
            mGen.CreateChapters = chkCreateChapters.Checked
            mGen.SelectionOnly = chkSelectionOnly.Checked
        End If
    End Sub

    Protected Overrides ReadOnly Property RegKey() As String
        Get
            Return DefinePlugin.RegKey
        End Get
    End Property

    ''' <summary>
    ''' Typing while a quotation is selected clears the text to start a new code, and unlocks the
    ''' client box since the typed code may be new.
    ''' </summary>
    Private Sub cmbDevis_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles cmbDevis.KeyPress

        If (cmbDevis.SelectedIndex >= 0) Then
            cmbDevis.Text = ""
        End If
        cmbClient.Enabled = True
    End Sub

    ''' <summary>
    ''' The typed text is upper-cased and compared exactly with stored codes, so "d12" selects the
    ''' item whose Code is "D12".
    ''' </summary>
    Private Sub cmbDevis_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbDevis.LostFocus
        ' Try to find a match corresponding to the text
        For Each item As ItemDevis In cmbDevis.Items
            If (item.Code = cmbDevis.Text.ToUpper) Then
                cmbDevis.SelectedItem = item
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Selecting a quotation picks its billing client and locks the client box; if that client is
    ''' not listed, such as one filtered out by Sommeil, the box is unlocked for a manual choice.
    ''' </summary>
    Private Sub cmbDevis_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbDevis.SelectedIndexChanged
        If (cmbDevis.SelectedIndex < 0) Then
            cmbClient.Enabled = True
        Else
            cmbClient.Enabled = False
            Dim lItemClientCode As String = CType(cmbDevis.SelectedItem, ItemDevis).CodeClient
            For Each item As ItemClient In cmbClient.Items
                If (item.Code = lItemClientCode) Then
                    cmbClient.SelectedItem = item
                    Exit For
                End If
            Next
            If (cmbClient.SelectedIndex < 0) Then cmbClient.Enabled = True
        End If
    End Sub
End Class
