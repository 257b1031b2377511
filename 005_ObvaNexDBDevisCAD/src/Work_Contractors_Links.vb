' Configures the shared two-column link plugin for Work_Contractors_Links, whose rows pair a work
' Code with a CodeContractor. Initializes loads the format, delimiter and auto-resize setting for
' each column from named rows of the Parameters table. The work-code rows are the same three that
' Work_Articles_Links reads. Each lookup is guarded separately, and every string setting falls
' back to "" on a missing value or an error.
Imports System.Data.Common

Imports ObvaNex.Library

Public Class Work_Contractors_Links
  Inherits Plugin_DBLink2

#Region " Declarations "
#End Region

#Region " Constructeur "
  Public Sub New()
    mNameTable = "Work_Contractors_Links"
    mNameColumnOfCode = "Code"
    mNameColumnOfCode2 = "CodeContractor"
  End Sub
#End Region

#Region " Main Functions "
  ''' <summary>
  ''' Succeeds whenever the base initialization succeeds; problems with individual settings are
  ''' absorbed, not reported.
  ''' </summary>
  Public Overrides Function Initializes(ByRef MyDefPlugin As IDefinePlugin) As Boolean
    mTypeQuerySQL = CType(MyDefPlugin, DefinePlugin).TypeQuerySQL

    If Not MyBase.Initializes(MyDefPlugin) Then Return False

    Try
      Using cmd As DbCommand = GetCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='FormatCodeWork' ORDER BY [Id];", mConnexion)
        mCodeFormat = CStr(cmd.ExecuteScalar)
      End Using
      ' A missing Parameters row leaves CStr returning Nothing, so "" is substituted.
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
      mCodeDelimitation = ""
    End Try

    Try
      Using cmd As DbCommand = GetCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='AutoResizeFormatCodeWork' ORDER BY [Id];", mConnexion)
        ' An absent row yields False, and a conversion error is swallowed, leaving the existing
        ' flag unchanged.
        mAutoResizeCodeFormat = CBool(cmd.ExecuteScalar)
      End Using
    Catch ex As Exception
    End Try

    Try
      Using cmd As DbCommand = GetCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='FormatCodeContractor' ORDER BY [Id];", mConnexion)
        ' Contractor-code settings feed the second column's format, delimiter and auto-resize
        ' fields.
        mCodeFormat2 = CStr(cmd.ExecuteScalar)
      End Using
      If mCodeFormat2 Is Nothing Then mCodeFormat2 = ""
    Catch ex As Exception
      mCodeFormat2 = ""
    End Try

    Try
      Using cmd As DbCommand = GetCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='DelimitationCodeContractor' ORDER BY [Id]", mConnexion)
        mCodeDelimitation2 = CStr(cmd.ExecuteScalar)
      End Using
      If mCodeDelimitation2 Is Nothing Then mCodeDelimitation2 = ""
    Catch ex As Exception
      mCodeDelimitation2 = ""
    End Try

    Try
      Using cmd As DbCommand = GetCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='AutoResizeFormatCodeContractor' ORDER BY [Id]", mConnexion)
        ' Same handling as the work flag: an absent row gives False, and an error keeps the prior
        ' value.
        mAutoResizeCodeFormat2 = CBool(cmd.ExecuteScalar)
      End Using
    Catch ex As Exception
    End Try

    Return True
  End Function

#End Region

End Class
