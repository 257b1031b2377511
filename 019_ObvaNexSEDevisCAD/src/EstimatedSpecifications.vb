Imports ObvaNex.Library

Public Class EstimatedSpecifications
    Inherits Plugin_DB

    Public Sub New()
        mNameTable = "EstimatedSpecifications"
        mNameColumnOfCode = "Code"
    End Sub

    Public Overrides Function Initializes(ByRef MyDefPlugin As IDefinePlugin) As Boolean

        If MyBase.Initializes(MyDefPlugin) = False Then Return False

        'Récupère le format du [Code]
        Try
            ' Each parameter is read on its own, so one failed read does not stop the others.
            ' A query error falls back to an empty format, but a missing row leaves Nothing.
            Using Requete As New OleDb.OleDbCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='FormatCodeWork' ORDER BY [Id];", mConnexion)
                mCodeFormat = Requete.ExecuteScalar()
            End Using
        Catch ex As Exception
            mCodeFormat = ""
        End Try

        'Récupère le délimiteur du [Code]
        Try
            Using Requete As New OleDb.OleDbCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='DelimitationCodeWork' ORDER BY [Id];", mConnexion)
                mCodeDelimitation = Requete.ExecuteScalar()
            End Using
        Catch ex As Exception
            mCodeDelimitation = ""
        End Try

        'Récupère si le format du [Code] doit être automatique
        Try
            ' This read has no fallback, so on failure the flag keeps the value it had before
            ' this call.
            Using Requete As New OleDb.OleDbCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='AutoResizeFormatCodeWork' ORDER BY [Id];", mConnexion)
                mAutoResizeCodeFormat = Requete.ExecuteScalar()
            End Using
        Catch ex As Exception

        End Try

        'Récupère la disposition des champs
        Try
            Using Requete As New OleDb.OleDbCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='LayoutWork' ORDER BY [Id];", mConnexion)
                ' The layout object is created before the read, so a failed or missing value
                ' still leaves an empty layout rather than Nothing.
                mLayout = New TableViewStyle.ViewStyle
                Dim Valeur As String = Requete.ExecuteScalar()
                ' The layout is stored as text and turned back into UTF-16 bytes here,
                ' matching the Unicode.GetChars conversion in the Layout setter. For example,
                ' a 3-character value gives 6 bytes.
                mLayout.Open(System.Text.Encoding.Unicode.GetBytes(Valeur))
            End Using
        Catch ex As Exception

        End Try

        ' Only a base initialisation failure returns False; failed parameter reads still
        ' report success.
        Return True

    End Function

    'Détermine ou définit le délimiteur du [Code]
    Public Overrides Property CodeDelimitation() As String
        Get
            Return MyBase.CodeDelimitation
        End Get
        Set(ByVal value As String)

            'Vérifie que la table est vide
            Using Requete As New OleDb.OleDbCommand("SELECT COUNT([Code]) FROM [EstimatedSpecifications];", mConnexion)
                ' The delimiter can only change while no specification has a code; otherwise
                ' error 52700 is raised. COUNT([Code]) skips rows whose Code is null.
                If Requete.ExecuteScalar() > 0 Then Throw New Library.ExceptionTranslated(52700)
            End Using

            'Enregistre le délimiteur
            Using Requete As New OleDb.OleDbCommand("UPDATE [Parameters] SET [Value]=" & Library.SQL.GetStringForDB(value) & " WHERE [Id]='DelimitationCodeWork';", mConnexion)
                ' No rows updated means the Parameters row is missing; it is never inserted
                ' here. The cached value changes only after both checks pass.
                If Requete.ExecuteNonQuery() = 0 Then Throw New Library.ExceptionTranslated(52701)
            End Using

            'Enregistre le délimiteur
            mCodeDelimitation = value

        End Set
    End Property

    'Détermine ou définit le format du [Code]
    Public Overrides Property CodeFormat() As String
        Get
            Return MyBase.CodeFormat
        End Get
        Set(ByVal value As String)

            'Vérifie que la table est vide
            Using Requete As New OleDb.OleDbCommand("SELECT COUNT([Code]) FROM [EstimatedSpecifications];", mConnexion)
                If Requete.ExecuteScalar() > 0 Then Throw New Library.ExceptionTranslated(52700)
            End Using

            'Enregistre le format
            Using Requete As New OleDb.OleDbCommand("UPDATE [Parameters] SET [Value]=" & Library.SQL.GetStringForDB(value) & " WHERE [Id]='FormatCodeWork';", mConnexion)
                ' Error 52702 is also raised by the AutoResizeCodeFormat setter, so the number
                ' alone does not tell the two apart.
                If Requete.ExecuteNonQuery() = 0 Then Throw New Library.ExceptionTranslated(52702)
            End Using

            'Enregistre le format
            mCodeFormat = value

        End Set
    End Property

    'Détermine ou définit le format automatique du [Code]
    Public Overrides Property AutoResizeCodeFormat() As Boolean
        Get
            Return MyBase.AutoResizeCodeFormat
        End Get
        Set(value As Boolean)

            'Vérifie que la table est vide
            Using Requete As New OleDb.OleDbCommand("SELECT COUNT([Code]) FROM [EstimatedSpecifications];", mConnexion)
                If Requete.ExecuteScalar() > 0 Then Throw New Library.ExceptionTranslated(52700)
            End Using

            'Enregistre le format
            Using Requete As New OleDb.OleDbCommand("UPDATE [Parameters] SET [Value]=" & Library.SQL.GetStringForDB(CObj(value)) & " WHERE [Id]='AutoResizeFormatCodeWork';", mConnexion)
                ' The Boolean is passed as an Object, and its stored text is read back in
                ' Initializes by implicit conversion to Boolean.
                If Requete.ExecuteNonQuery() = 0 Then Throw New Library.ExceptionTranslated(52702)
            End Using

            'Enregistre la valeur du format
            mAutoResizeCodeFormat = value
        End Set
    End Property

    ''' <summary>
    ''' Only top-level records (SubWork=False) are listed, in code order.
    ''' </summary>
    Protected Overrides Sub MakeKeys()

        'Réinitialise les clés (Indispensable sinon le ListBox reste garnit)
        mKeys = Nothing

        'Requête SQL pour récupèrer toutes les clés
        Dim SQL As String = "SELECT [" & mNameColumnOfCode & "] FROM [" & mNameTable & "] WHERE [SubWork]=False ORDER BY [" & mNameColumnOfCode & "];"

        'Recherche  les clés non orphelines
        Dim List As ArrayList = KeysFromDB(SQL)

        'Si le résultat est vide ...
        If List.Count = 0 Then

            'On réinitialise toutes les clés
            mKeys = Nothing
            ' An empty result leaves mKeys as Nothing, not an empty array, so callers must
            ' handle Nothing.
            mKeys = Nothing

        Else

            mKeys = Nothing
            mKeys = List.ToArray(GetType(String))

        End If

    End Sub

    'Retourne les clés conformes aux filtres
    Public Overrides Function GetKeys(ByRef Filters As FiltersDefinition) As String()

        'Définie un filtre par défaut
        If Filters Is Nothing Then Filters = New FiltersDefinition(Me.Columns)

        'Ajoute un filtre par défaut
        If (Filters.Columns.IndexOf("SubWork") >= 0) AndAlso (Filters.IndexOf("SubWork") < 0) Then

            'Ajoute un filtre par défaut
            Filters.Add(FilterCondition.Alone, "SubWork", FilterOperator.Equals, False)

        End If

        ' Filters is ByRef, so a caller passing Nothing gets back the created definition, with
        ' the SubWork=False condition added. A caller that already filters on SubWork keeps
        ' its own condition.
        Return MyBase.GetKeys(Filters)

    End Function

    'Détermione ou définit la disposition des champs
    Public Overrides Property Layout() As TableViewStyle.ViewStyle

        Get
            Return MyBase.Layout
        End Get

        Set(ByVal value As TableViewStyle.ViewStyle)

            'Récupère la disposition des champs
            Dim mLayout(-1) As Byte
            ' A Nothing value saves an empty layout. The local byte array hides the field
            ' mLayout, which changes only through MyBase.Layout.
            If value IsNot Nothing Then value.Save(mLayout)

            'Enregistre la disposition
            Using Requete As New OleDb.OleDbCommand("UPDATE [Parameters] SET [Value]=" & Library.SQL.GetStringForDB(New String(System.Text.Encoding.Unicode.GetChars(mLayout))) & " WHERE [Id]='LayoutWork';", mConnexion)
                ' The base layout is replaced only after the database row is updated; a
                ' missing row raises 52714 and keeps the old layout.
                If Requete.ExecuteNonQuery() = 0 Then Throw New Library.ExceptionTranslated(52714)
            End Using

            'Enregistre la disposition
            MyBase.Layout = value

        End Set

    End Property

End Class
