' Links records of EstimatedSpecification_Quantitative_Links through the three-code behaviour of
' Plugin_DBLink3 and loads, from the Parameters table, a format, a delimiter and an auto-resize
' setting for each of the three code columns. The constructor fixes the table name and column
' names. Initializes delegates to the base first and runs the nine parameter reads only when that
' call succeeds, storing each result in the field whose suffix (none, 2, 3) matches the column's
' position.
Imports ObvaNex.Library

Public Class EstimatedSpecification_Quantitative_Links
    Inherits Plugin_DBLink3

    Public Sub New()
        mNameTable = "EstimatedSpecification_Quantitative_Links"
        mNameColumnOfCode = "Code"
        mNameColumnOfCode2 = "CodeQuantity"
        ' The column order here sets which suffixed fields apply: Code uses the unsuffixed ones,
        ' CodeQuantity those ending in 2, CodeLocation those ending in 3.
        mNameColumnOfCode3 = "CodeLocation"
    End Sub

    Public Overrides Function Initializes(ByRef MyDefPlugin As IDefinePlugin) As Boolean

        ' Returning False here skips every parameter read, so the fields below stay as they were.
        If MyBase.Initializes(MyDefPlugin) = False Then Return False

        'Récupère le format du [Code]
        Try
            ' Code uses the work-code Ids, so it shares its format and delimiter with the main
            ' work-code settings. If no row matches, ExecuteScalar returns Nothing instead of
            ' throwing.
            Using Requete As New OleDb.OleDbCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='FormatCodeWork' ORDER BY [Id];", mConnexion)
                mCodeFormat = Requete.ExecuteScalar()
            End Using
        Catch ex As Exception
            ' On any error, such as a missing table or a value that won't convert, an empty format
            ' is kept and loading continues.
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
                ' With an empty Catch, a failed read leaves the flag unchanged rather than
                ' resetting it.
                mAutoResizeCodeFormat = Requete.ExecuteScalar()
            End Using
        Catch ex As Exception

        End Try

        'Récupère le format du [CodeQuantity]
        Try
            ' The quantity code has its own Ids, independent of the work-code settings.
            Using Requete As New OleDb.OleDbCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='FormatCodeQuantity' ORDER BY [Id];", mConnexion)
                mCodeFormat2 = Requete.ExecuteScalar()
            End Using
        Catch ex As Exception
            mCodeFormat2 = ""
        End Try

        'Récupère le délimiteur du [CodeQuantity]
        Try
            Using Requete As New OleDb.OleDbCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='DelimitationCodeQuantity' ORDER BY [Id];", mConnexion)
                mCodeDelimitation2 = Requete.ExecuteScalar()
            End Using
        Catch ex As Exception
            mCodeDelimitation2 = ""
        End Try

        'Récupère si le format du [CodeQuantity] doit être automatique
        Try
            Using Requete As New OleDb.OleDbCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='AutoResizeFormatCodeQuantity' ORDER BY [Id];", mConnexion)
                ' As for Code, no fallback is assigned if this read fails.
                mAutoResizeCodeFormat2 = Requete.ExecuteScalar()
            End Using
        Catch ex As Exception

        End Try

        'Récupère le format du [CodeLocation]
        Try
            ' The location code also reads its own Ids; its results go into the fields suffixed 3.
            Using Requete As New OleDb.OleDbCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='FormatCodeLocation' ORDER BY [Id];", mConnexion)
                mCodeFormat3 = Requete.ExecuteScalar()
            End Using
        Catch ex As Exception
            mCodeFormat3 = ""
        End Try

        'Récupère le délimiteur du [CodeLocation]
        Try
            Using Requete As New OleDb.OleDbCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='DelimitationCodeLocation' ORDER BY [Id];", mConnexion)
                mCodeDelimitation3 = Requete.ExecuteScalar()
            End Using
        Catch ex As Exception
            mCodeDelimitation3 = ""
        End Try

        'Récupère si le format du [CodeLocation] doit être automatique
        Try
            Using Requete As New OleDb.OleDbCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='AutoResizeFormatCodeLocation' ORDER BY [Id];", mConnexion)
                ' A failure here leaves the location flag unchanged as well.
                mAutoResizeCodeFormat3 = Requete.ExecuteScalar()
            End Using
        Catch ex As Exception

        End Try

        ' Parameter read errors never make this method return False.
        Return True

    End Function

End Class
