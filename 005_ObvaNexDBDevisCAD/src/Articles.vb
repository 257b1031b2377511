' Manages the single-code Articles table and its code settings stored in [Parameters]. Initializes
' reads the article code format, delimitation, auto-resize flag and a saved table layout, each
' with its own fallback. The three code setters write back to [Parameters] only while the Articles
' table is empty, and they update their field only after the database write succeeds. The Layout
' setter keeps the stored layout text in memLayout so it can skip writes when nothing changed.
Option Explicit On
Imports ObvaNex.Library
Imports ObvaNex.Library.Translation

Public Class Articles
    Inherits Plugin_DB

#Region "Init"
    Public Sub New()
        mNameTable = "Articles"
        mNameColumnOfCode = "Code"
    End Sub
    Public Overrides Function Initializes(ByRef MyDefPlugin As Library.IDefinePlugin) As Boolean
        mTypeQuerySQL = CType(MyDefPlugin, DefinePlugin).TypeQuerySQL
        If MyBase.Initializes(MyDefPlugin) = False Then
            Return False
        End If

        'Try to read de code format
        Try
            Using cmd As Common.DbCommand = Me.GetCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='FormatCodeArticle' ORDER BY [Id];", mConnexion)
                mCodeFormat = CType(cmd.ExecuteScalar(), String)
            End Using
            If mCodeFormat Is Nothing Then mCodeFormat = ""
        Catch ex As Exception
            mCodeFormat = ""
        End Try

        'Try to read de code delimitation
        Try
            Using cmd As Common.DbCommand = Me.GetCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='DelimitationCodeArticle' ORDER BY [Id];", mConnexion)
                mCodeDelimitation = CType(cmd.ExecuteScalar(), String)
            End Using
            If mCodeDelimitation Is Nothing Then mCodeDelimitation = ""
        Catch ex As Exception
            mCodeDelimitation = ""
        End Try

        'Try to read Auto resize format code value
        Try
            Using cmd As Common.DbCommand = Me.GetCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='AutoResizeFormatCodeArticle' ORDER BY [Id];", mConnexion)
                mAutoResizeCodeFormat = CType(cmd.ExecuteScalar(), Boolean)
            End Using
        Catch ex As Exception
        End Try

        'Try to read de layout
        Try
            Using cmd As Common.DbCommand = Me.GetCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='LayoutArticle' ORDER BY [Id];", mConnexion)
                ' A fresh empty ViewStyle is assigned before the query, so a missing, empty or
                ' failing LayoutArticle value leaves an empty layout. memLayout is filled only
                ' when non-empty text is found, and it gives the Layout setter its baseline for
                ' comparison.
                mLayout = New Library.TableViewStyle.ViewStyle()
                Dim sNewLayout As String = CType(cmd.ExecuteScalar(), String)
                If Not (sNewLayout Is Nothing OrElse sNewLayout.Length <= 0) Then
                    Me.memLayout = System.Text.Encoding.UTF8.GetBytes(sNewLayout)
                    mLayout.Open(Me.memLayout)
                End If
            End Using
        Catch ex As Exception
        End Try
        Return True
    End Function
#End Region

#Region "Properties"
    ''' <summary>
    ''' The setter refuses any change once the table holds a row, then updates the
    ''' DelimitationCodeArticle row. If that row is absent, zero rows are affected and M2701 is
    ''' thrown with mCodeDelimitation untouched.
    ''' </summary>
    Public Overrides Property CodeDelimitation() As String
        Set(ByVal Value As String)
            'Do not modify the value if the type and the length are still in effect.
            'SELECT Count([Code]) FROM [Articles]
            Using cmd As Common.DbCommand = GetCommand("SELECT COUNT([Code]) FROM [" + mNameTable + "];", mConnexion)
                ' ExecuteScalar returns an Object, so this comparison is late-bound. For example,
                ' a table with 3 codes gives 3 > 0 and the change is refused with M2700.
                If cmd.ExecuteScalar() > 0 Then
                    Throw New ExceptionTranslated(TR.M2700)
                End If
            End Using

            'UPDATE [Parameters] SET [Value]='CodeDelimitation' WHERE [Id]='DelimitationCodeArticle';
            Using cmd As Common.DbCommand = Me.GetCommand("UPDATE [Parameters] SET [Value]=" + Library.SQL.GetStringForDB(Value) + " WHERE [Id]='DelimitationCodeArticle';", mConnexion)
                If cmd.ExecuteNonQuery() = 0 Then
                    Throw New ExceptionTranslated(TR.M2701)
                End If
            End Using

            mCodeDelimitation = Value
        End Set
        Get
            Return MyBase.CodeDelimitation
        End Get
    End Property
    Public Overrides Property CodeFormat() As String
        Get
            Return MyBase.CodeFormat
        End Get
        Set(ByVal Value As String)
            'Do not modify the value if the type and the length are still in effect.
            'SELECT Count([Code]) FROM [Articles]
            Using cmd As Common.DbCommand = GetCommand("SELECT COUNT([Code]) FROM [" + mNameTable + "];", mConnexion)
                If cmd.ExecuteScalar() > 0 Then
                    Throw New ExceptionTranslated(TR.M2700)
                End If
            End Using

            'UPDATE [Parameters] SET [Value]=CodeFormat' WHERE [Id]='FormatCodeArticle';
            Using cmd As Common.DbCommand = Me.GetCommand("UPDATE [Parameters] SET [Value]=" + Library.SQL.GetStringForDB(Value) + " WHERE [Id]='FormatCodeArticle';", mConnexion)
                If cmd.ExecuteNonQuery() = 0 Then
                    Throw New ExceptionTranslated(TR.M2702)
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
            'Do not modify the value if the type and the length are still in effect.
            'SELECT Count([Code]) FROM [Articles]
            Using cmd As Common.DbCommand = GetCommand("SELECT COUNT([Code]) FROM [" + mNameTable + "];", mConnexion)
                If cmd.ExecuteScalar() > 0 Then
                    Throw New ExceptionTranslated(TR.M2700)
                End If
            End Using

            'UPDATE [Parameters] SET [Value]='1' WHERE [Id]='AutoResizeFormatCodeArticle';
            Using cmd As Common.DbCommand = Me.GetCommand("UPDATE [Parameters] SET [Value]=" + Library.SQL.GetStringForDB(Value) + " WHERE [Id]='AutoResizeFormatCodeArticle';", mConnexion)
                If cmd.ExecuteNonQuery() = 0 Then
                    Throw New ExceptionTranslated(TR.M2702)
                End If
            End Using

            mAutoResizeCodeFormat = Value
        End Set
    End Property
    ''' <summary>
    ''' Holds the UTF-8 bytes of the layout last loaded by Initializes or saved by the Layout
    ''' setter. It starts empty, so an unset layout compares equal to an empty new one.
    ''' </summary>
    Private memLayout() As Byte = New Byte() {}
    Public Overrides Property Layout() As Library.TableViewStyle.ViewStyle
        Get
            Return MyBase.Layout
        End Get
        Set(ByVal Value As Library.TableViewStyle.ViewStyle)
            Try
                Dim aNewLayout() As Byte = New Byte() {}
                ' A Nothing layout leaves the array empty, which becomes an empty string below. If
                ' memLayout is also empty, the setter returns without writing.
                If Not Value Is Nothing Then Value.Save(aNewLayout)

                Dim sNewLayout As String = New String(System.Text.Encoding.UTF8.GetChars(aNewLayout))
                Dim sCurrentLayout As String = New String(System.Text.Encoding.UTF8.GetChars(Me.memLayout))
                If sNewLayout.CompareTo(sCurrentLayout) = 0 Then Return

                'Sauvegarde sur la base
                'UPDATE `Parameters` SET `Value`= "" WHERE Id = 'LayoutArticle';
                Using cmd As Common.DbCommand = Me.GetCommand("UPDATE [Parameters] SET [Value]=? WHERE [Id]='LayoutArticle';", mConnexion)
                    Plugin_DB.AddParameter(cmd, "Value", sNewLayout)
                    If cmd.ExecuteNonQuery() = 0 Then
                        Throw New ExceptionTranslated(TR.M2714)
                    End If
                End Using

                ' The cache and the base layout change only after the update succeeds, so they
                ' stay in step with the stored value.
                Me.memLayout = aNewLayout
                MyBase.Layout = Value
            Catch err As Exception
                ' Every failure, including the M2714 thrown above, is passed to SendErr and
                ' replaced by a new M2714. Callers therefore always see that message, and the
                ' original exception is not attached.
                MyDefPlugin.SendErr(err)
                Throw New ExceptionTranslated(TR.M2714)
            End Try
        End Set
    End Property
#End Region

End Class
