' Configures the shared two-column link plugin for the Work_Articles_Links table, whose rows pair
' a Code with a CodeArticle. Initializes reads six settings from the Parameters table: a code
' format, a delimiter and an auto-resize flag for work codes, then the same three for article
' codes in the second column. Each read sits in its own Try, so one missing or malformed row does
' not stop the rest.
Imports System.Data.Common

Imports ObvaNex.Library

Public Class Work_Articles_Links
  Inherits Plugin_DBLink2

#Region " Declarations "
#End Region

#Region " Constructeur "
  Public Sub New()
    mNameTable = "Work_Articles_Links"
    mNameColumnOfCode = "Code"
    mNameColumnOfCode2 = "CodeArticle"
  End Sub
#End Region

#Region " Main Functions "
  ''' <summary>
  ''' Returns True once the base succeeds, whatever happens to the individual settings.
  ''' </summary>
  Public Overrides Function Initializes(ByRef MyDefPlugin As IDefinePlugin) As Boolean
    mTypeQuerySQL = CType(MyDefPlugin, DefinePlugin).TypeQuerySQL

    If Not MyBase.Initializes(MyDefPlugin) Then Return False

    Try
      Using cmd As DbCommand = GetCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='FormatCodeWork' ORDER BY [Id];", mConnexion)
        mCodeFormat = CStr(cmd.ExecuteScalar)
      End Using
      ' CStr(Nothing) stays Nothing when the row is missing, so it is replaced by "" to keep the
      ' format non-null.
      If mCodeFormat Is Nothing Then mCodeFormat = ""
    Catch ex As Exception
      mCodeFormat = ""
    End Try

    Try
      Using cmd As DbCommand = GetCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='DelimitationCodeWork' ORDER BY [Id];", mConnexion)
        mCodeDelimitation = CStr(cmd.ExecuteScalar)
      End Using
      If mCodeDelimitation Is Nothing Then mCodeDelimitation = ""
    Catch ex As Exception
      ' A failed read, for example a DBNull value that CStr cannot convert, also falls back to "".
      mCodeDelimitation = ""
    End Try

    Try
      Using cmd As DbCommand = GetCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='AutoResizeFormatCodeWork' ORDER BY [Id];", mConnexion)
        ' A missing row gives CBool(Nothing) = False, while a failing conversion leaves the flag
        ' at whatever value it had before.
        mAutoResizeCodeFormat = CBool(cmd.ExecuteScalar)
      End Using
    Catch ex As Exception
    End Try

    Try
      Using cmd As DbCommand = GetCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='FormatCodeArticle' ORDER BY [Id];", mConnexion)
        ' The "2" fields hold the same settings for the CodeArticle column, read from the article
        ' rows rather than the work rows.
        mCodeFormat2 = CStr(cmd.ExecuteScalar)
      End Using
      If mCodeFormat2 Is Nothing Then mCodeFormat2 = ""
    Catch ex As Exception
      mCodeFormat2 = ""
    End Try

    Try
      Using cmd As DbCommand = GetCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='DelimitationCodeArticle' ORDER BY [Id]", mConnexion)
        mCodeDelimitation2 = CStr(cmd.ExecuteScalar)
      End Using
      If mCodeDelimitation2 Is Nothing Then mCodeDelimitation2 = ""
    Catch ex As Exception
      mCodeDelimitation2 = ""
    End Try

    Try
      Using cmd As DbCommand = GetCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='AutoResizeFormatCodeArticle' ORDER BY [Id]", mConnexion)
        ' Same rule as the work flag: an absent row gives False, and an error keeps the previous
        ' value.
        mAutoResizeCodeFormat2 = CBool(cmd.ExecuteScalar)
      End Using
    Catch ex As Exception
    End Try

    Return True
  End Function

#End Region

End Class
