' Binds the Works table to the plugin base and keeps its code-numbering settings and grid layout
' in the Parameters table. Initializes must run first: it takes the query type from the plugin
' definition, calls the base initialization, then reads each setting with its own guarded query,
' so one failing read does not stop the others. The setters for delimitation, format and
' auto-resize refuse any change once the table holds a row, then write the Parameters row, and
' only after that update the cached field. Layout keeps a UTF-8 byte copy of the last stored
' layout so that unchanged values skip the write.
Imports ObvaNex.Library
Imports System.Data.Common


Public Class Works
    Inherits Plugin_DB

    ''' <summary>
    ''' UTF-8 bytes of the layout last read from or written to Parameters, empty until then; the
    ''' Layout setter compares against it.
    ''' </summary>
    Private memLayout() As Byte = {}
    Public Sub New()
        MyBase.New()
        MyBase.mNameTable = "Works" 'nom en dur dans le code
        MyBase.mNameColumnOfCode = "Code" 'nom en dur dans le code
    End Sub
    Public Overrides Function Initializes(ByRef MyDefPlugin As IDefinePlugin) As Boolean

        ' Set before MyBase.Initializes runs; the DirectCast throws if the definition is not a
        ' DefinePlugin.
        Me.mTypeQuerySQL = DirectCast(MyDefPlugin, DefinePlugin).TypeQuerySQL

        ' A base failure returns False before any parameter is read.
        If MyBase.Initializes(MyDefPlugin) = False Then Return False

        'lecture des valeurs dans la table des parametres
        Try
            Using DbCmd As DbCommand = GetCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='FormatCodeWork' ORDER BY [Id];", mConnexion)
                mCodeFormat = DbCmd.ExecuteScalar
            End Using
            ' ExecuteScalar gives Nothing when no row matches, so a missing row and a query error
            ' both end with an empty format.
            If mCodeFormat Is Nothing Then mCodeFormat = ""
        Catch ex As Exception
            mCodeformat = ""
        End Try
        Try
            Using DbCmd As DbCommand = GetCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='DelimitationCodeWork' ORDER BY [Id];", mConnexion)
                mCodeDelimitation = DbCmd.ExecuteScalar
            End Using
            If mCodeDelimitation Is Nothing Then mCodeDelimitation = ""
        Catch ex As Exception
            mCodeDelimitation = ""
        End Try
        Try
            Using DbCmd As DbCommand = GetCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='AutoResizeFormatCodeWork' ORDER BY [Id];", mConnexion)
                ' Unlike the two text settings, there is no fallback here: on an error the field
                ' keeps its previous value.
                mAutoResizeCodeFormat = DbCmd.ExecuteScalar
            End Using
        Catch ex As Exception
        End Try

        Try
            Using DbCmd As DbCommand = GetCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='LayoutWork' ORDER BY [Id];", mConnexion)
                ' A fresh ViewStyle is created even when no layout row exists, so mLayout holds an
                ' empty style rather than Nothing.
                mLayout = New TableViewStyle.ViewStyle
                Dim SLayout As String
                SLayout = DbCmd.ExecuteScalar
                If SLayout IsNot Nothing AndAlso SLayout.Length > 0 Then
                    memLayout = System.Text.Encoding.UTF8.GetBytes(SLayout)
                    mLayout.Open(memLayout)
                End If
            End Using
        Catch ex As Exception
        End Try
        ' Returns True even when every parameter read failed; only a base failure gives False.
        Return True
    End Function
    Public Overrides Property CodeDelimitation() As String
        Get
            Return MyBase.CodeDelimitation
        End Get
        Set(ByVal value As String)
            'modification du motif de niveau du code, si aucun document est déja ouvert
            Using DbCmd As DbCommand = GetCommand("SELECT COUNT([Code]) FROM [" & mNameTable & "];", mConnexion)
                ' The table must be empty: with even one row the change is refused before
                ' Parameters is touched.
                If DbCmd.ExecuteScalar > 0 Then Throw New ExceptionTranslated(Library.Translation.Message.DevisCAD52700)
            End Using

            Using DbCmd As DbCommand = GetCommand("UPDATE [Parameters] SET [Value]=" & SQL.GetStringForDB(value) & " WHERE [Id]='DelimitationCodeWork';", mConnexion)
                ' Zero rows updated means the DelimitationCodeWork row is absent; the exception
                ' leaves mCodeDelimitation unchanged.
                If DbCmd.ExecuteNonQuery = 0 Then Throw New ExceptionTranslated(Library.Translation.Message.DevisCAD52701)
            End Using

            'memorise la valeur dans l'instance courante
            mCodeDelimitation = value
        End Set
    End Property

    Public Overrides Property CodeFormat() As String
        Get
            Return MyBase.CodeFormat
        End Get
        Set(ByVal value As String)
            'modification du motif de niveau du code, si aucun document est déja ouvert
            Using DbCmd As DbCommand = GetCommand("SELECT COUNT([Code]) FROM [" & mNameTable & "];", mConnexion)
                If DbCmd.ExecuteScalar > 0 Then Throw New ExceptionTranslated(Library.Translation.Message.DevisCAD52700)
            End Using

            Using DbCmd As DbCommand = GetCommand("UPDATE [Parameters] SET [Value]=" & SQL.GetStringForDB(value) & " WHERE [Id]='FormatCodeWork';", mConnexion)
                ' Same guard and order as CodeDelimitation, writing the FormatCodeWork row
                ' instead.
                If DbCmd.ExecuteNonQuery = 0 Then Throw New ExceptionTranslated(Library.Translation.Message.DevisCAD52702)
            End Using

            'memorise la valeur dans l'instance courante
            mCodeFormat = value
        End Set
    End Property
    Public Overrides Property AutoResizeCodeFormat() As Boolean
        Get
            Return MyBase.AutoResizeCodeFormat
        End Get
        Set(ByVal value As Boolean)
            'modification du motif de niveau du code, si aucun document est déja ouvert
            Using DbCmd As DbCommand = GetCommand("SELECT COUNT([Code]) FROM [" & mNameTable & "];", mConnexion)
                If DbCmd.ExecuteScalar > 0 Then Throw New ExceptionTranslated(Library.Translation.Message.DevisCAD52700)
            End Using

            ' The Boolean is passed through SQL.GetStringForDB like the text settings, and a
            ' failed update raises the same message as CodeFormat.
            Using DbCmd As DbCommand = GetCommand("UPDATE [Parameters] SET [Value]=" & SQL.GetStringForDB(value) & " WHERE [Id]='AutoResizeFormatCodeWork';", mConnexion)
                If DbCmd.ExecuteNonQuery = 0 Then Throw New ExceptionTranslated(Library.Translation.Message.DevisCAD52702)
            End Using

            'memorise la valeur dans l'instance courante
            mAutoResizeCodeFormat = value
        End Set
    End Property

    Public Overrides Property Layout() As ObvaNex.Library.TableViewStyle.ViewStyle
        Get
            Return MyBase.Layout
        End Get
        Set(ByVal value As ObvaNex.Library.TableViewStyle.ViewStyle)
            Try
                Dim MemStream() As Byte = {}
                ' Nothing leaves MemStream empty, so the new layout compares as an empty string.
                If value IsNot Nothing Then value.Save(Memstream)
                Dim NewLayout As String = New String(System.Text.Encoding.UTF8.GetChars(MemStream))
                Dim CurrentLayout As String = New String(System.Text.Encoding.UTF8.GetChars(memLayout))
                ' Equal text skips both the database write and the base update.
                If NewLayout.CompareTo(CurrentLayout) = 0 Then Exit Property  ' pas de changement

                ' mise à jour de la table des parametres
                Using DbCmd As DbCommand = GetCommand("UPDATE [Parameters] SET [Value]=? WHERE [Id]='LayoutWork';", mConnexion)
                    AddParameter(DbCmd, "Value", NewLayout)
                    If DbCmd.ExecuteNonQuery = 0 Then Throw New ExceptionTranslated(Library.Translation.Message.DevisCAD52714)
                End Using

                ' memorisation
                memLayout = MemStream

                MyBase.Layout = value
            Catch ex As Exception
                MyDefPlugin.SendErr(ex)
                ' Any failure, including zero rows updated, is reported through SendErr and
                ' rethrown as one translated message; memLayout and the base layout then stay
                ' unchanged.
                Throw New ExceptionTranslated(Library.Translation.Message.DevisCAD52714)
            End Try
        End Set
    End Property

End Class
