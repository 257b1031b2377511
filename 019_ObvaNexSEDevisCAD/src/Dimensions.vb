' Binds the generic table plugin to the Dimensions table, with a fixed code format of "###.###"
' split on "." that is not resized automatically. Initializes loads a saved grid layout from the
' LayoutDimension parameter, and the Layout setter writes the layout back there as Unicode text.
#Region "Imports"
Imports ObvaNex.Library
Imports ObvaNex.Library.Form
Imports System.Data.Common
Imports System.Data.OleDb
#End Region

Public Class Dimensions
    Inherits Plugin_DB

    Public Sub New()
        mNameTable = "Dimensions"
        mNameColumnOfCode = "Code"
        mCodeFormat = "###.###"
        mCodeDelimitation = "."
        mAutoResizeCodeFormat = False
    End Sub

    Public Overrides Function Initializes(ByRef MyDefPlugin As IDefinePlugin) As Boolean
        'Initialize plugin data
        If Not MyBase.Initializes(MyDefPlugin) Then Return False

        ' Any failure reading the layout, such as a missing row, is ignored. Initialization still
        ' succeeds with the blank ViewStyle already assigned.
        Try
            Using Cmd As New OleDbCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='LayoutDimension' ORDER BY [Id];", mConnexion)
                mLayout = New Library.TableViewStyle.ViewStyle
                Dim x As String = CType(Cmd.ExecuteScalar, String)
                mLayout.Open(System.Text.Encoding.Unicode.GetBytes(x))
            End Using
        Catch ex As Exception

        End Try
        Return True
    End Function

    Public Overrides Property Layout() As Library.TableViewStyle.ViewStyle
        Get
            Return MyBase.Layout
        End Get
        Set(ByVal value As Library.TableViewStyle.ViewStyle)
            ' The serialized bytes are stored as a Unicode string, and a Nothing layout stores an
            ' empty byte array.
            Dim x As Byte() = New Byte() {}
            If value IsNot Nothing Then value.Save(x)
            Using Cmd As New OleDbCommand("UPDATE [Parameters] SET [Value]=" & SQL.GetStringForDB(New String(System.Text.Encoding.Unicode.GetChars(x))) & " WHERE [Id]='LayoutDimension';", mConnexion)
                ' If no row is updated, the error is thrown before the base layout changes, so
                ' memory and database stay consistent.
                If Cmd.ExecuteNonQuery = 0 Then Throw New Library.ExceptionTranslated(Library.Translation.Message.ErrorSaving)
            End Using
            MyBase.Layout = value
        End Set
    End Property

End Class
