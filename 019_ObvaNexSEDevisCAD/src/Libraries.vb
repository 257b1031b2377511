' Four plugin classes bind database tables to the shared Plugin_DB and Plugin_DBLink2 bases: each
' constructor names the table and its code column or columns, and each Initializes fills in
' code-formatting settings only after the base initialization succeeds. Contractors reads its code
' format, delimitation, auto-resize flag and grid layout from rows of the Parameters table over
' the base connection. Its overriding setters write those rows back over the same connection.
' Civilities and the two charge classes assign fixed settings instead of reading stored ones.
Imports System.Data.OleDb
Imports System.Text
Imports ObvaNex.Library


Public Class Contractors
    Inherits Plugin_DB
    Public Sub New()
        mNameTable = "Contractors"
        mNameColumnOfCode = "Code"
    End Sub

    Public Overrides Function Initializes(ByRef MyDefPlugin As IDefinePlugin) As Boolean
        ' A base failure returns False before any Parameters query runs, so the fields below are
        ' left unset.
        If Not MyBase.Initializes(MyDefPlugin) Then Return False

        'Format code
        Try
            'Retreive Code Format
            Using Command As New OleDbCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='FormatCodeContractor' ORDER BY [Id];", mConnexion)
                ' ExecuteScalar yields the first column of the first row. Any query failure leaves
                ' the format empty rather than failing initialization.
                mCodeFormat = Command.ExecuteScalar()
            End Using
        Catch ex As Exception
            mCodeFormat = ""
        End Try

        'Delimitation code
        Try
            'Retreive Code Delimitation
            Using Command As New OleDbCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='DelimitationCodeContractor' ORDER BY [Id];", mConnexion)
                mCodeDelimitation = Command.ExecuteScalar()
            End Using
        Catch ex As Exception
            mCodeDelimitation = ""
        End Try

        'AutoResize
        Try
            'Retreive AutoResize of Code Format
            Using Command As New OleDbCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='AutoResizeFormatCodeContractor' ORDER BY [Id];", mConnexion)
                ' Unlike the format and delimitation, there is no fallback here. A failed query or
                ' Boolean conversion leaves mAutoResizeCodeFormat at whatever value it already
                ' had.
                mAutoResizeCodeFormat = Command.ExecuteScalar()
            End Using
        Catch ex As Exception
        End Try

        'Layout
        Try
            'Retreive Layout
            Using Command As New OleDbCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='LayoutContractor' ORDER BY [Id];", mConnexion)
                ' mLayout is replaced before the query runs. If reading or opening fails, it keeps
                ' this fresh, unopened ViewStyle instead of its earlier value.
                mLayout = New TableViewStyle.ViewStyle
                Dim ValueByte As String = Command.ExecuteScalar()
                ' The layout is stored as text, so its UTF-16 bytes are recovered with
                ' Encoding.Unicode, mirroring the encoding used by the Layout setter.
                mLayout.Open(System.Text.Encoding.Unicode.GetBytes(ValueByte))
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
            'Check if not already data in table
            Using Command As New OleDbCommand("SELECT COUNT([Code]) FROM [Contractors];", mConnexion)
                ' Any existing contractor row blocks the change, raising 52700 before the
                ' Parameters row is touched. The format, delimitation and auto-resize settings
                ' therefore change only while the table is empty.
                If Command.ExecuteScalar > 0 Then Throw New ExceptionTranslated(52700)
            End Using

            'Update DB
            Using Command As New OleDbCommand("UPDATE [Parameters] SET [Value]=" & SQL.GetStringForDB(value) & " WHERE [Id]='DelimitationCodeContractor';", mConnexion)
                ' Zero updated rows means no DelimitationCodeContractor row exists. The exception
                ' leaves mCodeDelimitation unchanged.
                If Command.ExecuteNonQuery() = 0 Then Throw New ExceptionTranslated(52701)
            End Using

            'Define variable
            mCodeDelimitation = value
        End Set
    End Property
    Public Overrides Property CodeFormat() As String
        Get
            Return MyBase.CodeFormat
        End Get
        Set(value As String)
            'Check if not already data in table
            Using Command As New OleDbCommand("SELECT COUNT([Code]) FROM [Contractors];", mConnexion)
                If Command.ExecuteScalar > 0 Then Throw New ExceptionTranslated(52700)
            End Using

            'Update DB
            Using Command As New OleDbCommand("UPDATE [Parameters] SET [Value]=" & SQL.GetStringForDB(value) & " WHERE [Id]='FormatCodeContractor';", mConnexion)
                ' This setter raises 52702, the same error the AutoResizeCodeFormat setter uses.
                If Command.ExecuteNonQuery() = 0 Then Throw New ExceptionTranslated(52702)
            End Using

            'Define variable
            mCodeFormat = value
        End Set
    End Property
    Public Overrides Property AutoResizeCodeFormat() As Boolean
        Get
            Return MyBase.AutoResizeCodeFormat
        End Get
        Set(value As Boolean)
            'Check if not already data in table
            Using Command As New OleDbCommand("SELECT COUNT([Code]) FROM [Contractors];", mConnexion)
                If Command.ExecuteScalar > 0 Then Throw New ExceptionTranslated(52700)
            End Using

            'Update DB
            Using Command As New OleDbCommand("UPDATE [Parameters] SET [Value]=" & SQL.GetStringForDB(CObj(value)) & " WHERE [Id]='AutoResizeFormatCodeContractor';", mConnexion)
                If Command.ExecuteNonQuery() = 0 Then Throw New ExceptionTranslated(52702)
            End Using

            'Define variable
            mAutoResizeCodeFormat = value
        End Set
    End Property
    Public Overrides Property Layout As TableViewStyle.ViewStyle
        Get
            Return MyBase.Layout
        End Get
        Set(value As TableViewStyle.ViewStyle)
            ' A zero-length array is used, so a Nothing layout is stored as an empty string.
            ' Unlike the other setters, this one has no check for existing rows, so the layout can
            ' change at any time.
            Dim ValueByte(-1) As Byte

            If value IsNot Nothing Then value.Save(ValueByte)

            'Update DB
            Using Command As New OleDbCommand("UPDATE [Parameters] SET [Value]=" & SQL.GetStringForDB(New String(System.Text.Encoding.Unicode.GetChars(ValueByte))) & " WHERE [Id]='LayoutContractor';", mConnexion)
                If Command.ExecuteNonQuery() = 0 Then Throw New ExceptionTranslated(52714)
            End Using

            'Define variable
            MyBase.Layout = value
        End Set
    End Property
End Class

Public Class Civilities
    Inherits Plugin_DB
    Public Sub New()
        mNameTable = "Civilities"
        mNameColumnOfCode = "Name"
    End Sub

    Public Overrides Function Initializes(ByRef MyDefPlugin As IDefinePlugin) As Boolean
        If Not MyBase.Initializes(MyDefPlugin) Then Return False

        ' Civilities keeps its codes in the Name column, with no format, no delimitation and
        ' auto-resize switched on.
        mCodeFormat = ""
        mCodeDelimitation = ""
        mAutoResizeCodeFormat = True

        Return True
    End Function
End Class

Public Class ChargesFromTotalCost
    Inherits Plugin_DBLink2
    Public Sub New()
        mNameTable = "ChargesFromTotalCost"
        mNameColumnOfCode = "Code"
        ' CodeVAT is the second code column handled by the link base, and it has its own set of
        ' format fields.
        mNameColumnOfCode2 = "CodeVAT"
    End Sub

    Public Overrides Function Initializes(ByRef MyDefPlugin As IDefinePlugin) As Boolean
        If Not MyBase.Initializes(MyDefPlugin) Then Return False

        ' Both code columns use "." as the delimiter, an empty format and no auto-resize.
        mCodeFormat = ""
        mCodeDelimitation = "."
        mAutoResizeCodeFormat = False

        mCodeFormat2 = ""
        mCodeDelimitation2 = "."
        mAutoResizeCodeFormat2 = False

        Return True
    End Function
End Class

Public Class ChargesFromTotalProduct
    Inherits Plugin_DBLink2
    Public Sub New()
        mNameTable = "ChargesFromTotalProduct"
        mNameColumnOfCode = "Code"
        mNameColumnOfCode2 = "CodeVAT"
    End Sub

    Public Overrides Function Initializes(ByRef MyDefPlugin As IDefinePlugin) As Boolean
        If Not MyBase.Initializes(MyDefPlugin) Then Return False

        ' These are the same fixed settings as in ChargesFromTotalCost, applied to the
        ' ChargesFromTotalProduct table.
        mCodeFormat = ""
        mCodeDelimitation = "."
        mAutoResizeCodeFormat = False

        mCodeFormat2 = ""
        mCodeDelimitation2 = "."
        mAutoResizeCodeFormat2 = False

        Return True
    End Function
End Class
