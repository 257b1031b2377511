Imports System.Data.OleDb
''' <summary>
''' Binds Batch. Code follows the work code settings from Parameters, and CodeVAT is the second
''' code column.
''' </summary>
Public Class Batch
    Inherits ObvaNex.Library.Plugin_DBLink2

    Public Sub New()
        mNameTable = "Batch"
        mNameColumnOfCode = "Code"
        mNameColumnOfCode2 = "CodeVAT"
    End Sub

    Public Overrides Function Initializes(ByRef MyDefPlugin As Library.IDefinePlugin) As Boolean
        ' Stops before any Parameters query if the base initialisation fails.
        If Not MyBase.Initializes(MyDefPlugin) Then Return False

        'Permet de récupérer le format du code ouvrage
        Try
            Using Mycmd As New OleDbCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='FormatCodeWork' ORDER BY [Id];", mConnexion)
                mCodeFormat = Mycmd.ExecuteScalar
            End Using
        Catch ex As Exception
            mCodeFormat = ""
        End Try

        'Permet de récupérer le délimiteur pour le code ouvrage
        Try
            Using Mycmd As New OleDbCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='DelimitationCodeWork' ORDER BY [Id];", mConnexion)
                mCodeDelimitation = Mycmd.ExecuteScalar
            End Using
        Catch ex As Exception
            mCodeDelimitation = ""
        End Try

        'Permet de savoir si la table est en ajustement automatique
        Try
            Using Mycmd As New OleDbCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='AutoResizeFormatCodeWork' ORDER BY [Id];", mConnexion)
                ' A failed read has no fallback here, so the flag keeps its previous value.
                mAutoResizeCodeFormat = Mycmd.ExecuteScalar
            End Using
        Catch ex As Exception
        End Try

        'La terminaison de code article n'existe pas pour les ouvrages
        mCodeFormat2 = ""
        ' These second-code settings are fixed here and never read from Parameters: an empty
        ' format, a "." delimiter and no auto-resize.
        mCodeDelimitation2 = "."
        mAutoResizeCodeFormat2 = False

        Return True
    End Function
End Class
