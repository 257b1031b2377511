' Binds the generic database plugin to the "Dimensions" table and stores its view layout as UTF-8
' text in the Parameters row 'LayoutDimension'. Initializes reads that text once, keeps its bytes
' in memLayout and opens them as the current ViewStyle. The Layout setter serializes the new
' style, compares it with memLayout and writes to the database only when they differ, then updates
' memLayout and the base layout.
Imports System.Data.Common
Imports System.Text
Imports ObvaNex.Library.TableViewStyle
Imports ObvaNex.Library

Public Class Dimensions
    Inherits Plugin_DB

    ''' <summary>
    ''' Bytes last read from or written to the database; empty until a stored layout is loaded.
    ''' </summary>
    Private memLayout() As Byte = {}

    Public Sub New()
        ' Initialisations:

        mNameTable = "Dimensions"
        mNameColumnOfCode = "Code"
        mCodeFormat = "###.###"
        mCodeDelimitation = "."
        mAutoResizeCodeFormat = False
    End Sub

    Public Overrides Function Initializes(ByRef MyDefPlugin As ObvaNex.Library.IDefinePlugin) As Boolean
        mTypeQuerySQL = CType(MyDefPlugin, DefinePlugin).TypeQuerySQL

        If Not MyBase.Initializes(MyDefPlugin) Then Return False

        ' Any failure while reading the stored layout is ignored, and initialization still returns
        ' True.
        Try
            Using cmdQuery As DbCommand = Me.GetCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='LayoutDimension' ORDER BY [Id];", mConnexion)
                mLayout = New ViewStyle
                Dim code As String = CType(cmdQuery.ExecuteScalar, String)
                ' A null or empty stored value leaves a blank ViewStyle and memLayout empty.
                If (code IsNot Nothing) AndAlso (code.Length > 0) Then
                    memLayout = Encoding.UTF8.GetBytes(code)
                    mLayout.Open(memLayout)
                End If
            End Using
        Catch ex As Exception
        End Try

        Return True
    End Function

    Public Overrides Property Layout() As ObvaNex.Library.TableViewStyle.ViewStyle
        Get
            Return MyBase.Layout
        End Get
        Set(ByVal value As ObvaNex.Library.TableViewStyle.ViewStyle)
            Try
                Dim Contenu() As Byte = {}
                If value IsNot Nothing Then value.Save(Contenu)
                ' Mise à jour du champs "Value" de la table "Parameters" :
                Dim code As String = New String(Encoding.UTF8.GetChars(Contenu))
                Dim memCode As String = New String(Encoding.UTF8.GetChars(memLayout))
                ' Identical text means no UPDATE; a Nothing value and an empty cache both give
                ' empty text.
                If code.CompareTo(memCode) = 0 Then Return ' Pas de Save() nécessaire.
                Using Cmd As DbCommand = Me.GetCommand("UPDATE [Parameters] SET [Value]=? WHERE [Id]='LayoutDimension';", mConnexion)
                    AddParameter(Cmd, "Value", code)
                    If Cmd.ExecuteNonQuery = 0 Then Throw New ExceptionTranslated(Library.Translation.Message.Erreur_A_persistent) ' "Sauvegarde déjà réalisée dans une autre session."
                End Using
                ' The cache changes only after a successful UPDATE.
                memLayout = Contenu
                MyBase.Layout = value
            Catch ex As Exception
                ' Every failure, including a missing row, is reported and then rethrown as the
                ' same translated error.
                MyDefPlugin.SendErr(ex)
                Throw New ExceptionTranslated(Library.Translation.Message.Erreur_A_persistent) ' "Sauvegarde déjà réalisée dans une autre session."
            End Try
        End Set
    End Property
End Class
