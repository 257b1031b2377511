Imports System.Data.OleDb

''' <summary>
''' Binds BatchAllocation. It reads the same FormatCodeWork, DelimitationCodeWork and
''' AutoResizeFormatCodeWork rows as Batch, so both follow one stored setting.
''' </summary>
Public Class BatchAllocation
    Inherits ObvaNex.Library.Plugin_DB

    Public Sub New()
        mNameTable = "BatchAllocation"
        mNameColumnOfCode = "Code"
    End Sub

    Public Overrides Function Initializes(ByRef MyDefPlugin As Library.IDefinePlugin) As Boolean
        If Not MyBase.Initializes(MyDefPlugin) Then Return False

        'Permet de récupérer le format du code ouvrage
        Try
            ' ExecuteScalar takes the first row's first column. Any exception falls back to an
            ' empty format.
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

        Return True
    End Function

End Class
