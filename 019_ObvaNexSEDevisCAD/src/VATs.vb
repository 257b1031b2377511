' Binds the plugin base class to the VATs table and stores only its layout, in the Parameters row
' with Id 'LayoutVAT'. The code format, delimiter and auto-resize flag are fixed in the
' constructor rather than read from Parameters, and no setters for them are overridden here.
Option Strict On
Option Explicit On 
Option Infer Off

Imports System.Data
Imports System.Data.OleDb
Imports System.Text
Imports ObvaNex.Library


Public Class VATs
    Inherits Plugin_DB

    Public Sub New()
        mNameTable = "VATs"
        mNameColumnOfCode = "Code"
        mCodeFormat = ""
        mCodeDelimitation = "."
        mAutoResizeCodeFormat = False
    End Sub

    ''' <summary>
    ''' Returns False only when the base initialization fails. A failure while loading the layout is
    ''' caught, and the method still returns True.
    ''' </summary>
    Public Overrides Function Initializes(ByRef MyDefPlugin As IDefinePlugin) As Boolean
        If Not MyBase.Initializes(MyDefPlugin) = True Then
            Return False
        End If
        Try
            ' The layout is kept in the [Parameters] row with Id 'LayoutVAT', the same row the
            ' Layout setter writes.
            Using CmdSql As New OleDbCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='LayoutVAT' ORDER BY [Id];", CType(mConnexion, OleDbConnection))
                mLayout = New Library.TableViewStyle.ViewStyle
                Dim str As String = CStr(CmdSql.ExecuteScalar)

                mLayout.Open(Encoding.Unicode.GetBytes(str))
            End Using

        Catch ex As Exception
        End Try
        Return True
    End Function

    Public Overrides Property Layout As Library.TableViewStyle.ViewStyle
        Set(value As Library.TableViewStyle.ViewStyle)

            ' A Nothing layout is written as an empty string. The base Layout is updated only
            ' after the UPDATE changes a row; otherwise the setter throws and the base value stays
            ' unchanged.
            Dim bytes As Byte() = {}
            If Not value Is Nothing Then
                value.Save(bytes)
            End If

            Using cmdSql As New OleDbCommand("UPDATE [Parameters] SET [Value]=" & Library.SQL.GetStringForDB(New String(Encoding.Unicode.GetChars(bytes))) &
                                                           " WHERE [Id]='LayoutVAT';", CType(mConnexion, OleDbConnection))
                If cmdSql.ExecuteNonQuery = 0 Then
                    Throw New Library.ExceptionTranslated(Library.Translation.Message.Dimensions_UnabletoSaveDefaultViewStyle)
                End If
            End Using

            MyBase.Layout = value
        End Set
        Get
            Return MyBase.Layout
        End Get
    End Property
End Class
