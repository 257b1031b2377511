' Links records of EstimatedSpecification_Contractors_Links through the two-code behaviour of
' Plugin_DBLink2, then loads a format, a delimiter and an auto-resize setting for each code column
' from the Parameters table. The constructor fixes the table and column names. Initializes calls
' the base first and reads the six settings only when the base returns True.
Imports ObvaNex.Library

Public Class EstimatedSpecification_Contractors_Links
    Inherits Plugin_DBLink2

    Public Sub New()
        mNameTable = "EstimatedSpecification_Contractors_Links"
        mNameColumnOfCode = "Code"
        ' The first code column (Code) is paired with the unsuffixed fields below, and
        ' CodeContractor with the fields suffixed 2.
        mNameColumnOfCode2 = "CodeContractor"
    End Sub

    Public Overrides Function Initializes(ByRef MyDefPlugin As IDefinePlugin) As Boolean

        ' A base failure returns False before any parameter is read, so every format field keeps
        ' its prior value.
        If MyBase.Initializes(MyDefPlugin) = False Then Return False

        'Récupère le format du [Code]
        Try
            ' Code takes the settings stored under the work-code Ids. ExecuteScalar yields the
            ' Value of the first matching row, so if an Id were duplicated only one row would
            ' count.
            Using Requete As New OleDb.OleDbCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='FormatCodeWork' ORDER BY [Id];", mConnexion)
                mCodeFormat = Requete.ExecuteScalar()
            End Using
        Catch ex As Exception
            ' Any failure here, including a value that won't convert to the field, leaves an empty
            ' format instead of stopping initialisation.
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
                ' This read has no fallback, so on failure the flag keeps whatever value it
                ' already held.
                mAutoResizeCodeFormat = Requete.ExecuteScalar()
            End Using
        Catch ex As Exception

        End Try

        'Récupère le format du [CodeContractor]
        Try
            Using Requete As New OleDb.OleDbCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='FormatCodeContractor' ORDER BY [Id];", mConnexion)
                mCodeFormat2 = Requete.ExecuteScalar()
            End Using
        Catch ex As Exception
            mCodeFormat2 = ""
        End Try

        'Récupère le délimiteur du [CodeContractor]
        Try
            Using Requete As New OleDb.OleDbCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='DelimitationCodeContractor' ORDER BY [Id];", mConnexion)
                mCodeDelimitation2 = Requete.ExecuteScalar()
            End Using
        Catch ex As Exception
            mCodeDelimitation2 = ""
        End Try

        'Récupère si le format du [CodeContractor] doit être automatique
        Try
            Using Requete As New OleDb.OleDbCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='AutoResizeFormatCodeContractor' ORDER BY [Id];", mConnexion)
                mAutoResizeCodeFormat2 = Requete.ExecuteScalar()
            End Using
        Catch ex As Exception

        End Try

        ' True is returned even when every parameter read failed; only the base call can make
        ' initialisation fail.
        Return True

    End Function

End Class
