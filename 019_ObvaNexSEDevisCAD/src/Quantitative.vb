' Binds the shared database plugin to the Quantitative table, with options stored in Parameters
' under the Quantity-suffixed Ids. Initializes loads the code format, delimitation, auto-resize
' flag and layout, tolerating failure on each read separately. The setters persist changes back to
' those rows. The three code options can only change while Quantitative has no rows, and each
' cached field is updated only after its UPDATE succeeds. All queries go through the inherited
' mConnexion, so base initialisation has to happen before any of them.
Imports System.Data.OleDb
Imports ObvaNex.Library

Public Class Quantitative
    Inherits Plugin_DB

    ''' <summary>
    ''' Quantitative entries are keyed by their Code column.
    ''' </summary>
    Public Sub New()
        mNameTable = "Quantitative"
        mNameColumnOfCode = "Code"
    End Sub

    Public Overrides Function Initializes(ByRef MyDefPlugin As IDefinePlugin) As Boolean
        ' If the base class fails to initialise, False is returned before any parameter is
        ' queried.
        If Not MyBase.Initializes(MyDefPlugin) Then Return False
        ' *****************************************************************************************************************************
        ' Options d'apparences
        ' *****************************************************************************************************************************
        Try
            ' With one Id in the WHERE clause, ExecuteScalar simply yields that row's Value; the
            ' ORDER BY changes nothing.
            Using myCmd As New OleDbCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='FormatCodeQuantity' ORDER BY [Id];", mConnexion)
                mCodeFormat = CStr(myCmd.ExecuteScalar())
            End Using
        Catch ex As Exception
            ' On any error, including a DBNull Value that CStr rejects, the format becomes an
            ' empty string.
            mCodeFormat = ""
        End Try
        Try
            Using myCmd As New OleDbCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='DelimitationCodeQuantity' ORDER BY [Id];", mConnexion)
                mCodeDelimitation = CStr(myCmd.ExecuteScalar())
            End Using
        Catch ex As Exception
            mCodeDelimitation = ""
        End Try
        Try
            ' Propre à cette classe
            Using myCmd As New OleDbCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='AutoResizeFormatCodeQuantity' ORDER BY [Id];", mConnexion)
                ' The catch has no assignment, so a failed read or conversion leaves the flag's
                ' previous value in place.
                mAutoResizeCodeFormat = CBool(myCmd.ExecuteScalar())
            End Using
        Catch ex As Exception
        End Try
        Try
            Using myCmd As New OleDbCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='LayoutQuantity' ORDER BY [Id];", mConnexion)
                ' A fresh ViewStyle is assigned first, so a failing query or Open still leaves a
                ' usable empty layout instead of Nothing.
                mLayout = New TableViewStyle.ViewStyle
                Dim InputStream As String = CStr(myCmd.ExecuteScalar())
                ' UTF-16 bytes match those produced in the Layout setter by
                ' Encoding.Unicode.GetChars, keeping storage and loading symmetric.
                mLayout.Open(System.Text.Encoding.Unicode.GetBytes(InputStream))
            End Using
        Catch ex As Exception
        End Try
        Return True
    End Function

    Public Overrides Property CodeDelimitation() As String
        Get
            Return MyBase.CodeDelimitation
        End Get
        Set(value As String)
            ' A count above zero means codes already exist in Quantitative, and the setter throws
            ' before any write.
            Using myCmd As New OleDbCommand("SELECT COUNT([Code]) FROM [Quantitative];", mConnexion)
                If myCmd.ExecuteScalar() > 0 Then
                    Throw New ExceptionTranslated(Translation.Message._52700_CodeDelimitationCannotBeUpdated)
                End If
            End Using
            Using myCmd As New OleDbCommand("UPDATE [Parameters] SET [Value]=" & SQL.GetStringForDB(value) & " WHERE [Id]='DelimitationCodeQuantity';", mConnexion)
                ' No affected row means DelimitationCodeQuantity is not present in Parameters; the
                ' cached value stays as it was.
                If myCmd.ExecuteNonQuery() = 0 Then
                    Throw New ExceptionTranslated(Translation.Message._52701_ErrorUpdatingTheDelimitationDatabaseParameterForCodes)
                End If
            End Using
            mCodeDelimitation = value
        End Set
    End Property

    Public Overrides Property CodeFormat() As String
        Get
            Return MyBase.CodeFormat
        End Get
        Set(value As String)
            Using myCmd As New OleDbCommand("SELECT COUNT([Code]) FROM [Quantitative];", mConnexion)
                ' This guard reuses message 52700, the same one raised for delimitation changes.
                If myCmd.ExecuteScalar() > 0 Then
                    Throw New ExceptionTranslated(Translation.Message._52700_CodeDelimitationCannotBeUpdated)
                End If
            End Using
            Using myCmd As New OleDbCommand("UPDATE [Parameters] SET [Value]=" & SQL.GetStringForDB(value) & " WHERE [Id]='FormatCodeQuantity';", mConnexion)
                If myCmd.ExecuteNonQuery() = 0 Then
                    Throw New ExceptionTranslated(Translation.Message._52702_ErrorUpdatingTheFormatDatabaseParameterForCodes)
                End If
            End Using
            mCodeFormat = value
        End Set
    End Property

    Public Overrides Property AutoResizeCodeFormat() As Boolean
        Get
            Return MyBase.AutoResizeCodeFormat
        End Get
        Set(value As Boolean)
            Using myCmd As New OleDbCommand("SELECT COUNT([Code]) FROM [Quantitative];", mConnexion)
                If myCmd.ExecuteScalar() > 0 Then
                    Throw New ExceptionTranslated(Translation.Message._52700_CodeDelimitationCannotBeUpdated)
                End If
            End Using
            ' SQL.GetStringForDB receives the Boolean, and the resulting text is what CBool parses
            ' in Initializes.
            Using myCmd As New OleDbCommand("UPDATE [Parameters] SET [Value]=" & SQL.GetStringForDB(value) & " WHERE [Id]='AutoResizeFormatCodeQuantity';", mConnexion)
                If myCmd.ExecuteNonQuery() = 0 Then
                    Throw New ExceptionTranslated(Translation.Message._52702_ErrorUpdatingTheFormatDatabaseParameterForCodes)
                End If
            End Using
            mAutoResizeCodeFormat = value
        End Set
    End Property

    Public Overrides Property Layout() As TableViewStyle.ViewStyle
        Get
            Return MyBase.Layout
        End Get
        Set(value As TableViewStyle.ViewStyle)
            ' Empty until Save runs; a Nothing layout skips Save and persists an empty string
            ' under LayoutQuantity.
            Dim OutputStream(-1) As Byte
            If value IsNot Nothing Then value.Save(OutputStream)
            ' The layout is not tied to the row-count guard, so it can be updated while
            ' Quantitative holds data.
            Using myCmd As New OleDbCommand("UPDATE [Parameters] SET [Value]=" & SQL.GetStringForDB(System.Text.Encoding.Unicode.GetChars(OutputStream)) & " WHERE [Id]='LayoutQuantity';", mConnexion)
                If myCmd.ExecuteNonQuery() = 0 Then
                    Throw New ExceptionTranslated(Translation.Message._52714_ErrorUpdatingLayoutDataBaseParameterForTheReferential)
                End If
            End Using
            ' Stored via MyBase.Layout, and only after the UPDATE has affected a row.
            MyBase.Layout = value
        End Set
    End Property

End Class
