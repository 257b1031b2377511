Imports ObvaNex.DB_MaterialsCAD
Imports ObvaNex.Library
Imports System.Data.Common
Imports VB = Microsoft.VisualBasic

''' <summary>
''' Création et mise à jour de la liaison entre les tables <see cref="Work_Works_Links">Work_Works_Links</see> et
''' <see cref="Work_TechnicalSpecifications_Links">Work_TechnicalSpecifications_Links</see>.
''' </summary>
Public Class Work_Works_Links : Inherits Plugin_DBLink2
    ''' <summary>
    ''' Constructeur.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        'Nom de la table mère.
        mNameTable = "Work_Works_Links"
        mNameColumnOfCode = "Code"
        ' The fields ending in 2 set in Initializes apply to this column.
        mNameColumnOfCode2 = "CodeWork"
    End Sub
    ''' <summary>
    ''' Initialisation de la mise en forme des codes suivant la base mère.
    ''' Contrôle est effectué uniquement sur la table mère quelque soit la table liaison.
    ''' </summary>
    Public Overrides Function Initializes(ByRef MyDefPlugin As IDefinePlugin) As Boolean
        ' Set before MyBase.Initializes, so the value is already assigned while the base
        ' initializes.
        mTypeQuerySQL = CType(MyDefPlugin, DefinePlugin).TypeQuerySQL
        ' If the base initialization fails, no parameter is read and the format fields keep
        ' whatever values they held before.
        If Not MyBase.Initializes(MyDefPlugin) Then Return False

        'Format de mise en forme du code.
        Try
            Using cmd As DbCommand = GetCommand(
"SELECT [Value] FROM [Parameters] WHERE [Id]='FormatCodeWork' ORDER BY [Id];",
mConnexion)
                ' With no matching row, ExecuteScalar returns Nothing and the next line turns it
                ' into "". A NULL Value makes the cast throw, and the Catch also falls back to "".
                mCodeFormat = CType(cmd.ExecuteScalar, String)
            End Using
            If mCodeFormat Is Nothing Then mCodeFormat = ""
        Catch ex As Exception
            mCodeFormat = ""
        End Try
        'Délimitation de la mise en forme du code.
        Try
            Using cmd As DbCommand = GetCommand(
"SELECT [Value] FROM [Parameters] WHERE [Id]='DelimitationCodeWork' ORDER BY [Id];",
mConnexion)
                mCodeDelimitation = CType(cmd.ExecuteScalar, String)
            End Using
            If mCodeDelimitation Is Nothing Then mCodeDelimitation = ""
        Catch ex As Exception
            mCodeDelimitation = ""
        End Try
        'Type de mise en page du code.
        Try
            Using cmd As DbCommand = GetCommand(
"SELECT [Value] FROM [Parameters] WHERE [Id]='AutoResizeFormatCodeWork' ORDER BY [Id];",
mConnexion)
                ' With no row, Nothing casts to False. A NULL Value, or text that does not convert
                ' to Boolean, throws, and the empty Catch leaves the field at its previous value
                ' rather than resetting it.
                mAutoResizeCodeFormat = CType(cmd.ExecuteScalar, Boolean)
            End Using
        Catch ex As Exception
        End Try
        'Format de mise en forme du code.
        Try
            ' CodeWork also holds work codes, so the second code reads the same work parameters as
            ' the first.
            Using cmd As DbCommand = GetCommand(
"SELECT [Value] FROM [Parameters] WHERE [Id]='FormatCodeWork' ORDER BY [Id];",
mConnexion)
                mCodeFormat2 = CType(cmd.ExecuteScalar, String)
            End Using
            If mCodeFormat2 Is Nothing Then mCodeFormat2 = ""
        Catch ex As Exception
            mCodeFormat2 = ""
        End Try
        'Délimitation de la mise en forme du code.
        Try
            Using cmd As DbCommand = GetCommand(
"SELECT [Value] FROM [Parameters] WHERE [Id]='DelimitationCodeWork' ORDER BY [Id];",
mConnexion)
                mCodeDelimitation2 = CType(cmd.ExecuteScalar, String)
            End Using
            If mCodeDelimitation2 Is Nothing Then mCodeDelimitation2 = ""
        Catch ex As Exception
            mCodeDelimitation2 = ""
        End Try
        'Type de mise en page du code.
        Try
            Using cmd As DbCommand = GetCommand(
"SELECT [Value] FROM [Parameters] WHERE [Id]='AutoResizeFormatCodeWork' ORDER BY [Id];",
mConnexion)
                mAutoResizeCodeFormat2 = CType(cmd.ExecuteScalar, Boolean)
            End Using
        Catch ex As Exception
        End Try

        ' Returns True even when every parameter read failed, so missing settings never block
        ' initialization.
        Return True
    End Function
End Class
''' <summary>
''' Création et mise à jour de la liaison entre la table <see cref="Work_TechnicalSpecifications_Links">Work_TechnicalSpecifications_Links</see>.
''' </summary>
Public Class Work_TechnicalSpecifications_Links : Inherits Plugin_DBLink2
    ''' <summary>
    ''' Constructeur.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        'Nom de la table mère.
        mNameTable = "Work_TechnicalSpecifications_Links"
        mNameColumnOfCode = "Code"
        ' The fields ending in 2 set in Initializes apply to this column.
        mNameColumnOfCode2 = "CodeTechnicalSpecification"
    End Sub
    ''' <summary>
    ''' Initialisation de la mise en forme des codes suivant la base mère.
    ''' Contrôle est effectué uniquement sur la table mère quelque soit la table liaison.
    ''' </summary>
    Public Overrides Function Initializes(ByRef MyDefPlugin As IDefinePlugin) As Boolean
        mTypeQuerySQL = CType(MyDefPlugin, DefinePlugin).TypeQuerySQL
        If Not MyBase.Initializes(MyDefPlugin) Then Return False

        'Format de mise en forme du code.
        Try
            Using cmd As DbCommand = GetCommand(
"SELECT [Value] FROM [Parameters] WHERE [Id]='FormatCodeWork' ORDER BY [Id];",
mConnexion)
                mCodeFormat = CType(cmd.ExecuteScalar, String)
            End Using
            If mCodeFormat Is Nothing Then mCodeFormat = ""
        Catch ex As Exception
            mCodeFormat = ""
        End Try
        'Délimitation de la mise en forme du code.
        Try
            Using cmd As DbCommand = GetCommand(
"SELECT [Value] FROM [Parameters] WHERE [Id]='DelimitationCodeWork' ORDER BY [Id];",
mConnexion)
                mCodeDelimitation = CType(cmd.ExecuteScalar, String)
            End Using
            If mCodeDelimitation Is Nothing Then mCodeDelimitation = ""
        Catch ex As Exception
            mCodeDelimitation = ""
        End Try
        'Type de mise en page du code.
        Try
            Using cmd As DbCommand = GetCommand(
"SELECT [Value] FROM [Parameters] WHERE [Id]='AutoResizeFormatCodeWork' ORDER BY [Id];",
mConnexion)
                mAutoResizeCodeFormat = CType(cmd.ExecuteScalar, Boolean)
            End Using
        Catch ex As Exception
        End Try
        'Format de mise en forme du code.
        Try
            ' Here the second code is a technical specification code and reads its own parameters,
            ' while the first code still uses the work parameters.
            Using cmd As DbCommand = GetCommand(
"SELECT [Value] FROM [Parameters] WHERE [Id]='FormatCodeTechnicalSpecification' ORDER BY [Id];",
mConnexion)
                mCodeFormat2 = CType(cmd.ExecuteScalar, String)
            End Using
            If mCodeFormat2 Is Nothing Then mCodeFormat2 = ""
        Catch ex As Exception
            mCodeFormat2 = ""
        End Try
        'Délimitation de la mise en forme du code.
        Try
            Using cmd As DbCommand = GetCommand(
"SELECT [Value] FROM [Parameters] WHERE [Id]='DelimitationCodeTechnicalSpecification' ORDER BY [Id]",
mConnexion)
                mCodeDelimitation2 = CType(cmd.ExecuteScalar, String)
            End Using
            If mCodeDelimitation2 Is Nothing Then mCodeDelimitation2 = ""
        Catch ex As Exception
            mCodeDelimitation2 = ""
        End Try
        'Type de mise en page du code.
        Try
            Using cmd As DbCommand = GetCommand(
"SELECT [Value] FROM [Parameters] WHERE [Id]='AutoResizeFormatCodeTechnicalSpecification' ORDER BY [Id]",
mConnexion)
                ' As for the first code, a missing row gives False, and a failed cast keeps the
                ' previous value.
                mAutoResizeCodeFormat2 = CType(cmd.ExecuteScalar, Boolean)
            End Using
        Catch ex As Exception
        End Try

        Return True
    End Function
End Class
