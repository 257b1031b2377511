' Binds the two-code link plugin to the link table, pairing a work Code with a CodeArticle.
' Initializes reads the format, delimiter and auto-resize flag for each code from the Parameters
' table. Each read is guarded separately, so one bad or missing row does not stop the others.
#Region "Imports"
Imports ObvaNex.Library
Imports ObvaNex.Library.Form
Imports System.Data.Common
Imports System.Data.OleDb
#End Region

Public Class EstimatedSpecification_Articles_Links
    Inherits Plugin_DBLink2

    Public Sub New()
        mNameTable = "EstimatedSpecification_Articles_Links"
        mNameColumnOfCode = "Code"
        mNameColumnOfCode2 = "CodeArticle"
    End Sub

    Public Overrides Function Initializes(ByRef MyDefPlugin As IDefinePlugin) As Boolean
        'Initialize plugin data
        If Not MyBase.Initializes(MyDefPlugin) Then Return False

        ' A failed read empties the format or delimiter, while a failed auto-resize read keeps the
        ' value the field already had.
        Try
            Using Cmd As New OleDbCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='FormatCodeWork' ORDER BY [Id];", mConnexion)
                mCodeFormat = CType(Cmd.ExecuteScalar, String)
            End Using
        Catch ex As Exception
            mCodeFormat = ""
        End Try

        Try
            Using Cmd As New OleDbCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='DelimitationCodeWork' ORDER BY [Id];", mConnexion)
                mCodeDelimitation = CType(Cmd.ExecuteScalar, String)
            End Using
        Catch ex As Exception
            mCodeDelimitation = ""
        End Try

        Try
            Using Cmd As New OleDbCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='AutoResizeFormatCodeWork' ORDER BY [Id];", mConnexion)
                ' The stored value is converted with CType to Boolean, so text that cannot be
                ' converted throws and is ignored.
                mAutoResizeCodeFormat = CType(Cmd.ExecuteScalar, Boolean)
            End Using
        Catch ex As Exception

        End Try


        Try
            Using Cmd As New OleDbCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='FormatCodeArticle' ORDER BY [Id];", mConnexion)
                mCodeFormat2 = CType(Cmd.ExecuteScalar, String)
            End Using
        Catch ex As Exception
            mCodeFormat2 = ""
        End Try

        Try
            Using Cmd As New OleDbCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='DelimitationCodeArticle' ORDER BY [Id];", mConnexion)
                mCodeDelimitation2 = CType(Cmd.ExecuteScalar, String)
            End Using
        Catch ex As Exception
            mCodeDelimitation2 = ""
        End Try

        Try
            Using Cmd As New OleDbCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='AutoResizeFormatCodeArticle' ORDER BY [Id];", mConnexion)
                mAutoResizeCodeFormat2 = CType(Cmd.ExecuteScalar, Boolean)
            End Using
        Catch ex As Exception

        End Try

        ' True is returned whenever the base initialization succeeded, whatever happened to the
        ' parameter reads.
        Return True
    End Function
End Class
