' Links records of EstimatedSpecification_Works_Links through Plugin_DBLink2, where both code
' columns hold work codes. Initializes calls the base first and, only when it succeeds, reads a
' format, a delimiter and an auto-resize flag for each column from Parameters. Both columns read
' the same three Ids, so the two sets of fields end up holding the same values.
Imports ObvaNex.Library

Public Class EstimatedSpecification_Works_Links
    Inherits Plugin_DBLink2

    Public Sub New()
        mNameTable = "EstimatedSpecification_Works_Links"
        mNameColumnOfCode = "Code"
        ' Code maps to the unsuffixed fields and CodeWork to those suffixed 2.
        mNameColumnOfCode2 = "CodeWork"
    End Sub

    Public Overrides Function Initializes(ByRef MyDefPlugin As IDefinePlugin) As Boolean

        ' A base failure returns False before any setting is read.
        If MyBase.Initializes(MyDefPlugin) = False Then Return False

        'Récupère le format du [Code]
        Try
            Using Requete As New OleDb.OleDbCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='FormatCodeWork' ORDER BY [Id];", mConnexion)
                ' ExecuteScalar returns the first matching row's Value. A missing row yields
                ' Nothing, and a failing read falls into the Catch below.
                mCodeFormat = Requete.ExecuteScalar()
            End Using
        Catch ex As Exception
            mCodeFormat = ""
        End Try

        'Récupère le délimiteur du [Code]
        Try
            Using Requete As New OleDb.OleDbCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='DelimitationCodeWork' ORDER BY [Id];", mConnexion)
                mCodeDelimitation = Requete.ExecuteScalar()
            End Using
        Catch ex As Exception
            mCodeDelimitation = ""
        End Try

        'Récupère si le format du [Code] doit être automatique
        Try
            Using Requete As New OleDb.OleDbCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='AutoResizeFormatCodeWork' ORDER BY [Id];", mConnexion)
                ' A failed read is swallowed, so the flag keeps its previous value.
                mAutoResizeCodeFormat = Requete.ExecuteScalar()
            End Using
        Catch ex As Exception

        End Try

        'Récupère le format du [CodeWork]
        Try
            ' This is the same Id as the read for Code, so CodeWork is formatted like Code;
            ' changing the FormatCodeWork parameter affects both columns.
            Using Requete As New OleDb.OleDbCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='FormatCodeWork' ORDER BY [Id];", mConnexion)
                mCodeFormat2 = Requete.ExecuteScalar()
            End Using
        Catch ex As Exception
            mCodeFormat2 = ""
        End Try

        'Récupère le délimiteur du [CodeWork]
        Try
            Using Requete As New OleDb.OleDbCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='DelimitationCodeWork' ORDER BY [Id];", mConnexion)
                mCodeDelimitation2 = Requete.ExecuteScalar()
            End Using
        Catch ex As Exception
            mCodeDelimitation2 = ""
        End Try

        'Récupère si le format du [CodeWork] doit être automatique
        Try
            Using Requete As New OleDb.OleDbCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='AutoResizeFormatCodeWork' ORDER BY [Id];", mConnexion)
                mAutoResizeCodeFormat2 = Requete.ExecuteScalar()
            End Using
        Catch ex As Exception

        End Try

        ' True is returned even if every parameter read failed.
        Return True

    End Function

End Class
