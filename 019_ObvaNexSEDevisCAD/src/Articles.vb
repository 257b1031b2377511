' Binds the plugin to the Articles table and keeps its code settings in the shared Parameters
' table. Initializes first lets the base class set things up, then reads the code format,
' delimiter, auto-resize flag and list layout from Parameters rows keyed by Id. Each read has its
' own Try, so one missing or bad row does not stop the others. The three code setters refuse
' changes once any article exists, write the Parameters row, and only then refresh the cached
' field that the getters return through the base class.
Imports System.Data.OleDb

Public Class Articles
    Inherits ObvaNex.Library.Plugin_DB


    Public Sub New()
        mNameTable = "Articles"
        mNameColumnOfCode = "Code"
    End Sub

    ''' <summary>
    ''' Returns False only when base initialization fails; every later read failure is swallowed and
    ''' the method still returns True.
    ''' </summary>
    Public Overrides Function Initializes(ByRef MyDefPlugin As Library.IDefinePlugin) As Boolean
        If Not MyBase.Initializes(MyDefPlugin) Then Return False

        'Permet de récupérer le format du code article
        Try
            Using Mycmd As New OleDbCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='FormatCodeArticle' ORDER BY [Id];", mConnexion)
                ' ExecuteScalar yields Nothing when no row matches, which leaves the field Nothing
                ' rather than the empty string set by the Catch.
                mCodeFormat = Mycmd.ExecuteScalar
            End Using
        Catch ex As Exception
            mCodeFormat = ""
        End Try

        'Permet de récupérer le délimiteur pour le code article
        Try
            Using Mycmd As New OleDbCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='DelimitationCodeArticle' ORDER BY [Id];", mConnexion)
                mCodeDelimitation = Mycmd.ExecuteScalar
            End Using
        Catch ex As Exception
            mCodeDelimitation = ""
        End Try

        'Permet de savoir si la table est en ajustement automatique
        Try
            Using Mycmd As New OleDbCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='AutoResizeFormatCodeArticle' ORDER BY [Id];", mConnexion)
                ' There is no fallback in the Catch: on error the field keeps whatever value it
                ' held before this call.
                mAutoResizeCodeFormat = Mycmd.ExecuteScalar
            End Using
        Catch ex As Exception
        End Try

        'Permet de répcupèrer le style de la liste des articles
        Try
            Using Mycmd As New OleDbCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='LayoutArticle' ORDER BY [Id];", mConnexion)
                ' The ViewStyle is created before the read, so if the text is missing (GetBytes
                ' throws on Nothing) or Open fails, mLayout stays this fresh, unopened instance.
                mLayout = New Library.TableViewStyle.ViewStyle
                Dim layoutText As String = Mycmd.ExecuteScalar
                ' The stored text is the layout's bytes viewed as UTF-16 characters; GetBytes
                ' reverses the conversion made in the Layout setter, e.g. 6 characters give back
                ' 12 bytes.
                mLayout.Open(System.Text.Encoding.Unicode.GetBytes(layoutText))
            End Using
        Catch ex As Exception
        End Try

        Return True
    End Function

    Public Overrides Property CodeDelimitation() As String
        Get
            Return MyBase.CodeDelimitation
        End Get
        Set(ByVal Value As String)
            ' The code settings can only change while Articles is empty; a count of 0 passes, any
            ' larger count throws before Parameters is touched.
            Using Mycmd As New OleDbCommand("SELECT COUNT([Code]) FROM [Articles];", mConnexion)
                If Mycmd.ExecuteScalar > 0 Then Throw New Library.ExceptionTranslated(Library.Translation.Message.AccessCanceled_PluginInUsing)
            End Using
            Using Mycmd As New OleDbCommand("UPDATE [Parameters] SET [Value]=" & Library.SQL.GetStringForDB(Value) & " WHERE [Id]='DelimitationCodeArticle';", mConnexion)
                ' Zero affected rows means the DelimitationCodeArticle row is absent; the cached
                ' field is then left unchanged.
                If Mycmd.ExecuteNonQuery = 0 Then
                    Mycmd.Dispose()
                    Throw New Library.ExceptionTranslated(Library.Translation.Message.AccessCanceled_Line_NotUpdated)
                End If
            End Using
            ' Assigned only after the database write succeeds, so a failed update leaves the cache
            ' matching Parameters.
            mCodeDelimitation = Value
        End Set
    End Property

    Public Overrides Property CodeFormat() As String
        Get
            Return MyBase.CodeFormat
        End Get
        Set(ByVal Value As String)
            Using Mycmd As New OleDbCommand("SELECT COUNT([Code]) FROM [Articles];", mConnexion)
                If Mycmd.ExecuteScalar > 0 Then Throw New Library.ExceptionTranslated(Library.Translation.Message.AccessCanceled_PluginInUsing)
            End Using
            Using Mycmd As New OleDbCommand("UPDATE [Parameters] SET [Value]=" & Library.SQL.GetStringForDB(Value) & " WHERE [Id]='FormatCodeArticle';", mConnexion)
                ' Same rule as CodeDelimitation, but a missing row is reported with the NotExists
                ' message instead of NotUpdated.
                If Mycmd.ExecuteNonQuery = 0 Then
                    Throw New Library.ExceptionTranslated(Library.Translation.Message.AccessCanceled_Line_NotExists)
                End If
            End Using
            mCodeFormat = Value
        End Set
    End Property

    Public Overrides Property AutoResizeCodeFormat() As Boolean
        Get
            Return MyBase.AutoResizeCodeFormat
        End Get
        Set(ByVal Value As Boolean)
            Using Mycmd As New OleDbCommand("SELECT COUNT([Code]) FROM [Articles];", mConnexion)
                If Mycmd.ExecuteScalar > 0 Then Throw New Library.ExceptionTranslated(Library.Translation.Message.AccessCanceled_PluginInUsing)
            End Using
            Using Mycmd As New OleDbCommand("UPDATE [Parameters] SET [Value]=" & Library.SQL.GetStringForDB(Value) & " WHERE [Id]='AutoResizeFormatCodeArticle';", mConnexion)
                If Mycmd.ExecuteNonQuery = 0 Then
                    Throw New Library.ExceptionTranslated(Library.Translation.Message.AccessCanceled_Line_NotExists)
                End If
            End Using
            mAutoResizeCodeFormat = Value
        End Set
    End Property

    Public Overrides Property Layout() As ObvaNex.Library.TableViewStyle.ViewStyle
        Get
            Return MyBase.Layout
        End Get
        Set(ByVal Value As ObvaNex.Library.TableViewStyle.ViewStyle)
            ' Starts as a zero-length array; when Value is Nothing, Save is not called and an
            ' empty string is written.
            Dim layoutBytes(-1) As Byte
            If Not Value Is Nothing Then Value.Save(layoutBytes)

            ' Unlike the other setters there is no row-count check, so the layout may change while
            ' articles exist. Each pair of bytes becomes one UTF-16 character, matching the decode
            ' in Initializes.
            Using Mycmd As New OleDbCommand("UPDATE [Parameters] SET [Value]=" & Library.SQL.GetStringForDB(New String(System.Text.Encoding.Unicode.GetChars(layoutBytes))) & " WHERE [Id]='LayoutArticle';", mConnexion)
                If Mycmd.ExecuteNonQuery = 0 Then
                    Throw New Library.ExceptionTranslated(Library.Translation.Message.AccessCanceled_Line_NotExists)
                End If
            End Using
            ' Stored through the base property rather than by assigning mLayout directly.
            MyBase.Layout = Value
        End Set
    End Property
End Class
