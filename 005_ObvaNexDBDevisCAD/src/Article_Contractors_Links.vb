' Loads the code settings of a link table with two code columns, article code and contractor code,
' from the [Parameters] table. The constructor names the table and both code columns. Initializes
' lets the base class initialize first and only then runs six single-value queries on mConnexion.
' Each setting is read in its own Try block, so a missing or unreadable parameter never stops
' initialization. The method returns True whenever the base call succeeds.
Option Explicit On
Imports ObvaNex.Library
Imports ObvaNex.Library.Translation

Public Class Article_Contractors_Links
    Inherits Plugin_DBLink2

#Region "Init"
    Public Sub New()
        mNameTable = "Article_Contractors_Links"
        mNameColumnOfCode = "Code"
        mNameColumnOfCode2 = "CodeContractor"
    End Sub
    Public Overrides Function Initializes(ByRef MyDefPlugin As Library.IDefinePlugin) As Boolean
        ' TypeQuerySQL is taken from the DefinePlugin cast before the base call, and the cast
        ' throws if MyDefPlugin is any other IDefinePlugin implementation.
        mTypeQuerySQL = CType(MyDefPlugin, DefinePlugin).TypeQuerySQL
        If MyBase.Initializes(MyDefPlugin) = False Then
            Return False
        End If

        'Try to read de code format
        Try
            Using cmd As Common.DbCommand = Me.GetCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='FormatCodeArticle' ORDER BY [Id];", mConnexion)
                mCodeFormat = CType(cmd.ExecuteScalar(), String)
            End Using
            ' ExecuteScalar gives Nothing when no [Parameters] row matches. That case and any
            ' query or conversion error both leave the format as an empty string.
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
                ' Unlike the string settings, a failed read here leaves mAutoResizeCodeFormat at
                ' whatever value it already held. No matching row gives Nothing, which CType turns
                ' into False.
                mAutoResizeCodeFormat = CType(cmd.ExecuteScalar(), Boolean)
            End Using
        Catch ex As Exception
        End Try

        'Try to read de code format 2
        Try
            Using cmd As Common.DbCommand = Me.GetCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='FormatCodeContractor' ORDER BY [Id];", mConnexion)
                ' The contractor format and delimitation follow the same empty-string fallback as
                ' the article ones.
                mCodeFormat2 = CType(cmd.ExecuteScalar(), String)
            End Using
            If mCodeFormat2 Is Nothing Then mCodeFormat2 = ""
        Catch ex As Exception
            mCodeFormat2 = ""
        End Try

        'Try to read de code delimitation 2
        Try
            Using cmd As Common.DbCommand = Me.GetCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='DelimitationCodeContractor' ORDER BY [Id];", mConnexion)
                mCodeDelimitation2 = CType(cmd.ExecuteScalar(), String)
            End Using
            If mCodeDelimitation2 Is Nothing Then mCodeDelimitation2 = ""
        Catch ex As Exception
            mCodeDelimitation2 = ""
        End Try

        'Try to read Auto resize format code 2 value
        Try
            Using cmd As Common.DbCommand = Me.GetCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='AutoResizeFormatCodeContractor' ORDER BY [Id];", mConnexion)
                mAutoResizeCodeFormat2 = CType(cmd.ExecuteScalar(), Boolean)
            End Using
        Catch ex As Exception
        End Try
        Return True
    End Function
#End Region

End Class
