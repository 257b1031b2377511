' Creates a new quote row in the connected database from the current sale estimate and a client
' chosen by the user. The constructor opens the plugin connection. Initialize asks for a password,
' which it uses to look up the representative code, and then asks for a client row. Generate then
' reads the next quote number, the currency settings of the client's billing country and the
' client's main contact, and inserts them into DEVIS. Generate reads mClient and CodeRep, so
' Initialize must have returned True before it runs.
Imports ObvaNex.Library
Imports ObvaNex.SaleEstimates

Public Class Generate_Codial
    Inherits gn_Generate


#Region "Variables privées"

    ''' <summary>
    ''' Holds the plugin connection; every query and insert in this class runs on Connexion(0).
    ''' </summary>
    Public mDefPlugin As DefinePlugin
    ''' <summary>
    ''' The estimate being generated. It stays Nothing until Initialize runs, so SendError only
    ''' forwards errors once it is set.
    ''' </summary>
    Public mSale As SaleEstimates_Class = Nothing
    Private mSelectionOnly As Boolean = False
    ''' <summary>
    ''' Password text typed in frmPWD, matched against MECA.MPASSE to find the representative.
    ''' </summary>
    Dim ID As String = ""
    ''' <summary>
    ''' Representative code found from the password; it is written into the DEVIS.CODEREP column.
    ''' </summary>
    Dim CodeRep As String = ""
    ''' <summary>
    ''' Client row returned by frmGenerate; it supplies the identity, address, country and code
    ''' columns for the insert.
    ''' </summary>
    Dim mClient As DataRow = Nothing

#End Region

    ''' <summary>
    ''' Connects at construction and throws if Connexion(0) is missing or not open. mSale is still
    ''' Nothing at this point, so SendError shows only the message box.
    ''' </summary>
    Public Sub New()
        Try
            mDefPlugin = New DefinePlugin()
            mDefPlugin.SetConnexion()
            If mDefPlugin.Connexion(0) Is Nothing OrElse mDefPlugin.Connexion(0).State <> ConnectionState.Open Then Throw New Exception("The plugin is not configured correctly.")
        Catch ex As Exception
            SendError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Retourne le nom de ce générateur.
    ''' </summary>
    Public Overrides ReadOnly Property Name() As String
        Get
            Return "Codial"
        End Get
    End Property

    ''' <summary>
    ''' Retourne la liste des balise à substituer.
    ''' </summary>
    ''' <param name="Before">Entoure chaque balise de ce préfixe concaténé à '<' et de ce suffixe concaténé à '>'.</param>
    Public Overrides Function GetParameters(ByVal Before As String) As String()
        ' No substitution tags are offered, so the returned array is always empty whatever Before
        ' holds.
        Dim ret As New List(Of String)

        Return ret.ToArray
    End Function

    ''' <summary>
    ''' Renseigne, dans "Into" avec les noeuds feuilles, la liste des balise à substituer.
    ''' </summary>
    ''' <param name="Into">Reçoit les noeuds feuilles représentant les balises à utiliser.</param>
    Public Overrides Sub GetParameters(ByRef Into As System.Windows.Forms.TreeNode)
        ' Pas utilisé.
    End Sub

    ''' <summary>
    ''' Initialise ce générateur.
    ''' </summary>
    ''' <param name="Sale">Devis en cours.</param>
    Public Overrides Function Initialize(ByRef Sale As Object) As Boolean
        ' DirectCast throws InvalidCastException if Sale is not a SaleEstimates_Class. mSale is
        ' set before the dialogs so that later errors can be reported to the estimate.
        mSale = DirectCast(Sale, SaleEstimates_Class)

        ' First dialog: cancelling it returns False before any query runs, so Generate has no
        ' representative or client.
        Using F As New frmPWD(Me)
            If F.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then F.Close() : Return False
            ID = F.txtPWD.Text

            ' Only rows with INT_SUPPRIME=0 are searched. ExecuteScalar returns the first column
            ' of the first matching row.
            Using Cmd As Common.DbCommand = GetCommand("SELECT [CodeRep] FROM [MECA] WHERE [INT_SUPPRIME]=0 AND [MPASSE]=" & SQL.GetStringForDB(ID) & ";", mDefPlugin.Connexion(0))
                CodeRep = Cmd.ExecuteScalar
            End Using

            F.Close()
        End Using

        ' Second dialog: it picks the client row and whether only the selected estimate lines are
        ' considered.
        Using F As New frmGenerate(Me)
            If F.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then F.Close() : Return False
            mClient = F.GetClient
            mSelectionOnly = F.chkSelectionOnly.Checked
            F.Close()
        End Using

        Return True
    End Function

    ''' <summary>
    ''' Lance la génération du devis courant avec le modèle défini.
    ''' </summary>
    Public Overrides Sub Generate()
        Try
            Dim numerod As Integer = 0
            ' The new quote number is one above the current maximum: with a maximum of 41, numerod
            ' becomes 42. If DEVIS is empty, MAX yields NULL, and converting DBNull to Integer
            ' throws; the Catch then reports it through SendError.
            Using Cmd As Common.DbCommand = GetCommand("SELECT MAX([NUMEROD]) FROM [DEVIS];", mDefPlugin.Connexion(0))
                numerod = Cmd.ExecuteScalar
            End Using
            numerod = numerod + 1

            Dim dCodeMonaitaire As String = "€"
            ' The three country lookups all key on the client's billing country code
            ' (CODE_PAYS_FACT). Each scalar result replaces the initial value assigned just before
            ' it.
            Using Cmd As Common.DbCommand = GetCommand("SELECT [SYMBOLE_MONETAIRE] FROM [FA4_PARAM_PAYS] WHERE [CODE]=" & SQL.GetStringForDB(mClient("CODE_PAYS_FACT")) & ";", mDefPlugin.Connexion(0))
                dCodeMonaitaire = Cmd.ExecuteScalar
            End Using

            Dim nDev As Integer = 1
            Using Cmd As Common.DbCommand = GetCommand("SELECT [PARITE_MONETAIRE] FROM [FA4_PARAM_PAYS] WHERE [CODE]=" & SQL.GetStringForDB(mClient("CODE_PAYS_FACT")) & ";", mDefPlugin.Connexion(0))
                nDev = Cmd.ExecuteScalar
            End Using

            Dim dNameDev As String = "Euros"
            Using Cmd As Common.DbCommand = GetCommand("SELECT [NOM_DEVISE] FROM [FA4_PARAM_PAYS] WHERE [CODE]=" & SQL.GetStringForDB(mClient("CODE_PAYS_FACT")) & ";", mDefPlugin.Connexion(0))
                dNameDev = Cmd.ExecuteScalar
            End Using

            Dim nIdContact As Integer = 0
            ' Rows with the highest INT_PRINCIPALE sort first. ExecuteScalar keeps only the first
            ' column of the first row, so nIdContact is that contact's ID_CONTACT.
            Using Cmd As Common.DbCommand = GetCommand("SELECT [ID_CONTACT], [INT_PRINCIPALE] FROM [FA4_TIERS_CONTACT] WHERE [CODE]=" & SQL.GetStringForDB(mClient("CODE")) & " ORDER BY [INT_PRINCIPALE] DESC;", mDefPlugin.Connexion(0))
                nIdContact = Cmd.ExecuteScalar
            End Using

            ' Builds the insert by string concatenation through the SQL helpers. The delivery
            ' columns (GENRBL, NOMBL, ADRESSE1BL and so on) repeat the client's billing identity
            ' and address, while CODE_PAYSBL takes CODE_PAYS_LIVR. The DATE and DRELANCE columns
            ' get today as yyyyMMdd, and DATEHEURE_CREA gets yyyyMMddHHmmss. M0CLEUNIK is the
            ' client code followed by 15 digits: 4 for the year and 2 each for the month, day,
            ' minute and second, then 3 for the milliseconds.
            Using Cmd As Common.DbCommand = GetCommand("INSERT INTO [DEVIS] " &
                                                                "([NUMEROD], " &
                                                                "[CODE], " &
                                                                "[GENRE], " &
                                                                "[NOM], " &
                                                                "[ADRESSE1], " &
                                                                "[ADRESSE2], " &
                                                                "[COP], " &
                                                                "[VILLE], " &
                                                                "[DATE], " &
                                                                "[RGLMT], " &
                                                                "[CODEREP], " &
                                                                "[GENRBL], " &
                                                                "[NOMBL], " &
                                                                "[ADRESSE1BL], " &
                                                                "[ADRESSE2BL], " &
                                                                "[COPBL], " &
                                                                "[VILLEBL], " &
                                                                "[CODE_PAYS_FACT], " &
                                                                "[CODE_PAYSBL], " &
                                                                "[CODE_DEVIS], " &
                                                                "[CODE_LIVRE], " &
                                                                "[CODE_PARC], " &
                                                                "[CODE_TARIF], " &
                                                                "[IDCLIENTI_LIVRE], " &
                                                                "[IDCLIENTI_PARC], " &
                                                                "[TRANSFERT], " &
                                                                "[ETATD], " &
                                                                "[DRELANCE], " &
                                                                "[ETAB], " &
                                                                "[AFFAIRE], " &
                                                                "[M0CLEUNIK], " &
                                                                "[DATEHEURE_CREA], " &
                                                                "[IDFA4_AFFECT_DOC], " &
                                                                "[ID_CONTACT], " &
                                                                "[SYMBOLE_MONETAIRE], " &
                                                                "[PARITE_MONETAIRE], " &
                                                                "[NOM_MONETAIRE], " &
                                                                "[LETTRE_ASSOCIE]) " &
                                                         "VALUES ( " & _
                                                                SQL.GetIntegerForDB(numerod) & ", " & _
                                                                SQL.GetStringForDB(mClient("CODE")) & ", " & _
                                                                SQL.GetStringForDB(mClient("GENRE")) & ", " & _
                                                                SQL.GetStringForDB(mClient("NOM")) & ", " & _
                                                                SQL.GetStringForDB(mClient("ADRESSE1")) & ", " & _
                                                                SQL.GetStringForDB(mClient("ADRESSE2")) & ", " & _
                                                                SQL.GetStringForDB(mClient("COP")) & ", " & _
                                                                SQL.GetStringForDB(mClient("VILLE")) & ", " & _
                                                                SQL.GetStringForDB(Format(Now, "yyyyMMdd")) & ", " & _
                                                                SQL.GetStringForDB(mClient("RGLT")) & ", " & _
                                                                SQL.GetStringForDB(CodeRep) & ", " & _
                                                                SQL.GetStringForDB(mClient("GENRE")) & ", " & _
                                                                SQL.GetStringForDB(mClient("NOM")) & ", " & _
                                                                SQL.GetStringForDB(mClient("ADRESSE1")) & ", " & _
                                                                SQL.GetStringForDB(mClient("ADRESSE2")) & ", " & _
                                                                SQL.GetStringForDB(mClient("COP")) & ", " & _
                                                                SQL.GetStringForDB(mClient("VILLE")) & ", " & _
                                                                SQL.GetStringForDB(mClient("CODE_PAYS_FACT")) & ", " & _
                                                                SQL.GetStringForDB(mClient("CODE_PAYS_LIVR")) & ", " & _
                                                                SQL.GetStringForDB(mClient("CODE_DEVIS")) & ", " & _
                                                                SQL.GetStringForDB(mClient("CODE_LIVRE")) & ", " & _
                                                                SQL.GetStringForDB(mClient("CODE_PARC")) & ", " & _
                                                                SQL.GetStringForDB(mClient("CODE_TARIF")) & ", " & _
                                                                SQL.GetIntegerForDB(mClient("IDCLIENTI_LIVRE")) & ", " & _
                                                                SQL.GetIntegerForDB(mClient("IDCLIENTI_PARC")) & ", " & _
                                                                SQL.GetIntegerForDB(1) & ", " & _
                                                                SQL.GetIntegerForDB(1) & ", " & _
                                                                SQL.GetStringForDB(Format(Now, "yyyyMMdd")) & ", " & _
                                                                SQL.GetStringForDB("01") & ", " & _
                                                                SQL.GetStringForDB(mClient("CODE") & Now.Year & Format(Now.Month, "00") & Format(Now.Day, "00") & Format(Now.Minute, "00") & Format(Now.Second, "00") & Format(Now.Millisecond, "000")) & ", " & _
                                                                SQL.GetIntegerForDB(2) & ", " & _
                                                                SQL.GetStringForDB(Format(Now, "yyyyMMddHHmmss")) & ", " & _
                                                                SQL.GetIntegerForDB(-1) & ", " & _
                                                                SQL.GetIntegerForDB(nIdContact) & ", " & _
                                                                SQL.GetStringForDB(dCodeMonaitaire) & ", " & _
                                                                SQL.GetIntegerForDB(nDev) & ", " & _
                                                                SQL.GetStringForDB(dNameDev) & ", " & _
                                                                SQL.GetStringForDB("{\rtf1\ansi\ansicpg1252\deff0\deflang1036{\fonttbl{\f0\fswiss\fprq2\fcharset0 Trebuchet MS;}}{\*\generator Msftedit 5.41.21.2510;}\viewkind4\uc1\pard\f0\fs17\par}") & ");", mDefPlugin.Connexion(0))
                ' ExecuteNonQuery returns the number of rows affected; 0 means no quote was
                ' written. The error goes straight to mSale rather than through SendError, shows a
                ' plain message box and stops Generate.
                If Cmd.ExecuteNonQuery = 0 Then
                    Dim Ex As New ExceptionTranslated(Translation.Message.DbInsertFailed, "Devis")
                    mSale.SendError(Ex)
                    MsgBox(Ex.Message)
                    Exit Sub
                End If
            End Using
            Dim nCodeDev As Integer = 0
            Using Cmd As Common.DbCommand = GetCommand("SELECT [PARITE_MONETAIRE] FROM [DEVIS] WHERE [CODE]=" & SQL.GetStringForDB(mClient("CODE_PAYS_FACT")) & ";", mDefPlugin.Connexion(0))
                nDev = Cmd.ExecuteScalar
            End Using


            ' Walks the estimate's line keys under the same filters as the ODS generator: lines
            ' that are not selected are skipped in selection-only mode, and so are folder keys.
            Dim Keys() As String = mSale.EstimatedSpecifications.Keys

            ' Keys can be Nothing when the estimate has no lines, so the loop is guarded.
            If Keys Is Nothing = False Then
                For I = 0 To Keys.Length - 1
                    ' Applies only when the user ticked chkSelectionOnly; a key absent from
                    ' Selections is then skipped.
                    If mSelectionOnly = True AndAlso mSale.EstimatedSpecifications.Selections.ContainsKey(Keys(I)) = False Then
                        Continue For
                    End If
                    ' A key counts as a folder according to CodeDelimitation, the separator used
                    ' in the estimate's hierarchical codes.
                    If Generals.IsFolder(Keys, Keys(I), mSale.EstimatedSpecifications.CodeDelimitation) Then
                        Continue For
                    End If
                Next
            End If
        Catch Ex As Exception
            ' Any failure in Generate, including conversion errors from the scalar reads, ends up
            ' here.
            SendError(Ex)
        End Try
    End Sub

#Region "Subprocs"

    ''' <summary>
    ''' Forwards the exception to the estimate when one is attached, and always shows its message
    ''' with an exclamation icon.
    ''' </summary>
    Friend Sub SendError(ByVal Ex As Exception)
        If mSale IsNot Nothing Then mSale.SendError(Ex)
        MsgBox(Ex.Message, MsgBoxStyle.Exclamation)
    End Sub
#End Region

End Class
