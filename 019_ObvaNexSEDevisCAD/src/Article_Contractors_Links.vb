Imports System.Data.OleDb

''' <summary>
''' Binds Article_Contractors_Links, which has two code columns. Code follows the article code
''' settings and CodeContractor follows the contractor code settings.
''' </summary>
Public Class Article_Contractors_Links
    Inherits ObvaNex.Library.Plugin_DBLink2


    Public Sub New()
        mNameTable = "Article_Contractors_Links"
        mNameColumnOfCode = "Code"
        mNameColumnOfCode2 = "CodeContractor"
    End Sub

    Public Overrides Function Initializes(ByRef MyDefPlugin As Library.IDefinePlugin) As Boolean
        ' Stops before any Parameters query if the base initialisation fails.
        If Not MyBase.Initializes(MyDefPlugin) Then Return False

        'Permet de récupérer le format du code article
        Try
            ' ExecuteScalar returns the first column of the first row, so a duplicated Id
            ' yields only one of its values. Any exception falls back to an empty format.
            Using Mycmd As New OleDbCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='FormatCodeArticle' ORDER BY [Id];", mConnexion)
                mCodeFormat = Mycmd.ExecuteScalar
            End Using
        Catch ex As Exception
            mCodeFormat = ""
        End Try

        'Permet de récupérer le délimiteur pour le code article
        Try
            Using Mycmd As New OleDbCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='DelimitationCodeArticle' ORDER BY [Id];", mConnexion)
                mCodeDelimitation = Mycmd.ExecuteScalar
            End Using
        Catch ex As Exception
            mCodeDelimitation = ""
        End Try

        'Permet de savoir si la table est en ajustement automatique
        Try
            Using Mycmd As New OleDbCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='AutoResizeFormatCodeArticle' ORDER BY [Id];", mConnexion)
                ' A failed read has no fallback here, so the flag keeps whatever value it held
                ' before.
                mAutoResizeCodeFormat = Mycmd.ExecuteScalar
            End Using
        Catch ex As Exception
        End Try

        'Permet de récupérer le format du code entreprise
        Try
            Using Mycmd As New OleDbCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='FormatCodeContractor' ORDER BY [Id];", mConnexion)
                mCodeFormat2 = Mycmd.ExecuteScalar
            End Using
        Catch ex As Exception
            mCodeFormat2 = ""
        End Try

        'Permet de récupérer le delimiteur pour le code entreprise
        Try
            Using Mycmd As New OleDbCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='DelimitationCodeContractor' ORDER BY [Id];", mConnexion)
                mCodeDelimitation2 = Mycmd.ExecuteScalar
            End Using
        Catch ex As Exception
            mCodeDelimitation2 = ""
        End Try

        'Permet de savoir si la table est en ajustement automatique
        Try
            Using Mycmd As New OleDbCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='AutoResizeFormatCodeContractor' ORDER BY [Id];", mConnexion)
                mAutoResizeCodeFormat2 = Mycmd.ExecuteScalar
            End Using
        Catch ex As Exception
        End Try

        ' Returns True even if some parameter reads failed.
        Return True
    End Function
End Class
