' Binds the plugin base class to the UserParameters table and keeps its code format, delimiter,
' auto-resize flag and layout in rows of the Parameters table. Initializes loads the four settings
' once the base initialization succeeds. Each setter writes to Parameters first and assigns the
' in-memory field only after the UPDATE has changed a row. Option Strict Off lets the Object
' returned by ExecuteScalar be compared with 0 directly.
Option Strict Off
Option Explicit On 
Option Infer Off

Imports System.Data
Imports System.Data.OleDb
Imports System.Text
Imports ObvaNex.Library


Public Class UserParameters
    Inherits Plugin_DB

    ''' <summary>
    ''' The table and code column names match the table that Conversion_40_41 creates with its Code
    ''' column.
    ''' </summary>
    Public Sub New()
        mNameTable = "UserParameters"
        mNameColumnOfCode = "Code"
        mNotHaveTitle = True
    End Sub

    ''' <summary>
    ''' Returns False without reading any settings if the base initialization fails. Otherwise it
    ''' returns True, because each read below catches its own error.
    ''' </summary>
    Public Overrides Function Initializes(ByRef MyDefPlugin As IDefinePlugin) As Boolean

        If Not MyBase.Initializes(MyDefPlugin) = True Then
            Return False
        End If

        Try
            Using CmdSql As New OleDbCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='FormatCodeUserParameters' ORDER BY [Id];", mConnexion)
                ' If this read fails, the format is reset to the empty string. The reads sit in
                ' separate Try blocks, so one failure does not skip the others.
                mCodeFormat = CStr(CmdSql.ExecuteScalar)
            End Using
        Catch ex As Exception
            mCodeFormat = ""
        End Try

        Try
            Using CmdSql As New OleDbCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='DelimitationCodeUserParameters' ORDER BY [Id];", mConnexion)
                mCodeDelimitation = CStr(CmdSql.ExecuteScalar)
            End Using
        Catch ex As Exception
            mCodeDelimitation = ""
        End Try

        Try
            Using CmdSql As New OleDbCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='AutoResizeFormatCodeUserParameters' ORDER BY [Id];", mConnexion)
                ' Unlike the string settings, a failed read here leaves mAutoResizeCodeFormat at
                ' whatever value it already had.
                mAutoResizeCodeFormat = CBool(CmdSql.ExecuteScalar)
            End Using
        Catch ex As Exception
        End Try

        Try
            Using CmdSql As New OleDbCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='LayoutUserParameters' ORDER BY [Id];", mConnexion)

                ' The ViewStyle is created before the query runs, so if the query throws, mLayout
                ' is left as a new, unopened ViewStyle. The stored text is turned back into bytes
                ' with Encoding.Unicode, which reverses the conversion in the Layout setter.
                mLayout = New Library.TableViewStyle.ViewStyle
                Dim str As String = CStr(CmdSql.ExecuteScalar)
                mLayout.Open(Encoding.Unicode.GetBytes(str))
            End Using
        Catch ex As Exception
        End Try

        Return True
    End Function

    Public Overrides Property CodeDelimitation As String
        Set(value As String)
            ' Counting codes first means the delimiter can change only while the table is empty.
            ' With one or more codes, the setter throws before it touches Parameters; the format
            ' and auto-resize setters follow the same rule.
            Using CmdSql As New OleDbCommand("SELECT COUNT([Code]) FROM [UserParameters];", mConnexion)
                If CmdSql.ExecuteScalar > 0 Then
                    Throw New Library.ExceptionTranslated(Library.Translation.Message.UserParameters_NoModificationPosible)
                End If
            End Using

            Using CmdSql As New OleDbCommand("UPDATE [Parameters] SET [Value]=" & Library.SQL.GetStringForDB(value) &
                                                            " WHERE [Id]='DelimitationCodeUserParameters';", mConnexion)
                If CmdSql.ExecuteNonQuery = 0 Then
                    CmdSql.Dispose()
                    Throw New Library.ExceptionTranslated(Library.Translation.Message.UserParameters_NoRowFound)
                End If
            End Using
            ' The field is assigned only after the database has accepted the change, so a thrown
            ' error also leaves the old value in memory.
            mCodeDelimitation = value
        End Set
        Get
            Return MyBase.CodeDelimitation
        End Get
    End Property

    Public Overrides Property CodeFormat As String
        Set(value As String)
            Using CmdSql As New OleDbCommand("SELECT COUNT([Code]) FROM [UserParameters];", mConnexion)
                If CmdSql.ExecuteScalar > 0 Then
                    Throw New Library.ExceptionTranslated(Library.Translation.Message.UserParameters_NoModificationPosible)
                End If
            End Using

            Using CmdSql As New OleDbCommand("UPDATE [Parameters] SET [Value]=" & Library.SQL.GetStringForDB(value) &
                                                           " WHERE [Id]='FormatCodeUserParameters';", mConnexion)
                If CmdSql.ExecuteNonQuery = 0 Then
                    Throw New Library.ExceptionTranslated(Library.Translation.Message.UserParameters_NoRowUpdated)
                End If
            End Using
            mCodeFormat = value
        End Set
        Get
            Return MyBase.CodeFormat
        End Get
    End Property


    Public Overrides Property AutoResizeCodeFormat As Boolean
        Set(value As Boolean)
            Using CmdSql As New OleDbCommand("SELECT COUNT([Code]) FROM [UserParameters];", mConnexion)
                If CmdSql.ExecuteScalar > 0 Then
                    Throw New Library.ExceptionTranslated(Library.Translation.Message.UserParameters_NoModificationPosible)
                End If
            End Using

            Using CmdSql As New OleDbCommand("UPDATE [Parameters] SET [Value]=" & Library.SQL.GetStringForDB(value) &
                                           " WHERE [Id]='AutoResizeFormatCodeUserParameters';", mConnexion)
                If CmdSql.ExecuteNonQuery = 0 Then
                    Throw New Library.ExceptionTranslated(Library.Translation.Message.UserParameters_NoRowUpdated)
                End If
            End Using
            mAutoResizeCodeFormat = value
        End Set
        Get
            Return MyBase.AutoResizeCodeFormat
        End Get
    End Property

    Public Overrides Property Layout As Library.TableViewStyle.ViewStyle
        Set(value As Library.TableViewStyle.ViewStyle)

            ' Starting from an empty array means a Nothing layout is stored as an empty string.
            ' Unlike the other setters, this one allows the layout to change while codes exist.
            Dim bytes As Byte() = {}
            If Not value Is Nothing Then
                value.Save(bytes)
            End If

            ' The bytes are read as UTF-16 characters so they can be stored in the text Value
            ' column.
            Using cmdSql As New OleDbCommand("UPDATE [Parameters] SET [Value]=" & Library.SQL.GetStringForDB(New String(Encoding.Unicode.GetChars(bytes))) &
                                                       " WHERE [Id]='LayoutUserParameters';", mConnexion)
                If cmdSql.ExecuteNonQuery = 0 Then
                    Throw New Library.ExceptionTranslated(Library.Translation.Message.UserParameters_NoRowUpdated)
                End If
            End Using

            MyBase.Layout = value
        End Set
        Get
            Return MyBase.Layout
        End Get
    End Property
End Class
