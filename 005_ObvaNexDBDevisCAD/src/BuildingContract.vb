' Stores the building-contract table's code-generation settings and its saved grid layout as rows
' of a Parameters table, on top of a database plugin base class. Initialization runs the base
' initialization first, then reads the code format, delimiter, auto-resize flag and layout, with
' each read falling back quietly if it fails. The setters write to the database before updating
' the cached field, so a failed write leaves the cache as it was. The getters return the base
' class properties.
#Region "Imports"

Imports ObvaNex.Library
Imports ObvaNex.Library.SQL
Imports ObvaNex.Library.Translation
Imports ObvaNex.Library.TableViewStyle

Imports System.Data.Common

#End Region ' Imports



Public Class BuildingContract
    Inherits Plugin_DB

    ''' <summary>
    ''' UTF-8 bytes of the layout last loaded or saved; the Layout setter compares against them to
    ''' skip unchanged writes. An empty array stands for no stored layout.
    ''' </summary>
    Private memLayout() As Byte = {}

    Public Sub New()
        mNameTable = "BuildingContract"
        mNameColumnOfCode = "Code"
    End Sub

    Public Overloads Overrides Function Initializes(ByRef MyDefPlugin As IDefinePlugin) As Boolean

        mTypeQuerySQL = CType(MyDefPlugin, DefinePlugin).TypeQuerySQL

        ' Chargement des paramètres génériques (version, emplacement des données (base principale, etc...)
        If Not MyBase.Initializes(MyDefPlugin) Then
            ' When the base initialization fails, none of the parameters below are read.
            Return False
        End If

        ' Initialisation du format pour la génération de code automatique

        Try
            Using cmd As DbCommand = Me.GetCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='FormatCodeBuildingContract' ORDER BY [Id];", mConnexion)
                mCodeFormat = CType(cmd.ExecuteScalar, String)
            End Using
            ' ExecuteScalar gives Nothing when no Parameters row matches; a DBNull value makes the
            ' CType throw and lands in the Catch. Either way the format ends up as an empty
            ' string.
            If mCodeFormat Is Nothing Then mCodeFormat = ""
        Catch exp As Exception
            mCodeFormat = ""
        End Try

        ' Initialisation du délimitateur pour la génération de code automatique
        Try
            Using cmd As DbCommand = Me.GetCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='DelimitationCodeBuildingContract' ORDER BY [Id];", mConnexion)
                mCodeDelimitation = CType(cmd.ExecuteScalar, String)
            End Using
            If mCodeDelimitation Is Nothing Then mCodeDelimitation = ""
        Catch exp As Exception
            mCodeDelimitation = ""
        End Try
        ' test si l'ajustement automatique de la longueur des codes


        Try
            Using cmd As DbCommand = Me.GetCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='AutoResizeFormatCodeBuildingContract' ORDER BY [Id];", mConnexion)
                ' A missing row converts to False, while a value that cannot convert throws and
                ' leaves the flag unchanged.
                mAutoResizeCodeFormat = CType(cmd.ExecuteScalar, Boolean)
            End Using
        Catch exp As Exception

        End Try

        ' récupère le layout sauvégardé dans la BD
        Try
            Using cmd As DbCommand = Me.GetCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='LayoutBuildingContract' ORDER BY [Id];", mConnexion)
                ' A fresh ViewStyle is created before reading, so with no stored text the layout
                ' is still a default object.
                mLayout = New ViewStyle
                Dim value As String = CStr(cmd.ExecuteScalar)
                If value IsNot Nothing AndAlso value.Length > 0 Then
                    memLayout = System.Text.Encoding.UTF8.GetBytes(value)
                    mLayout.Open(memLayout)
                End If
            End Using
        Catch exp As Exception

        End Try

        ' Returns True even when some parameter reads failed above.
        Return True

    End Function

    Public Overrides Property CodeDelimitation() As String
        Set(ByVal value As String)

            ' Sauvegarde dans la BD
            Using cmd As DbCommand = Me.GetCommand("SELECT COUNT([Code]) FROM [" & mNameTable & "];", mConnexion)
                ' Any change is refused with 52700 once the table holds a row with a non-null
                ' Code.
                If cmd.ExecuteScalar() > 0 Then Throw New ExceptionTranslated(52700)
            End Using
            ' If no Parameters row matches, 52701 is raised and the cached value stays unchanged.
            Using cmd As DbCommand = Me.GetCommand("UPDATE [Parameters] SET [Value]=" & GetStringForDB(value) & " WHERE [Id]='DelimitationCodeBuildingContract';", mConnexion)
                If cmd.ExecuteNonQuery = 0 Then Throw New ExceptionTranslated(52701)
            End Using

            ' Sauvegarde dans le cache
            mCodeDelimitation = value

        End Set
        Get
            Return MyBase.CodeDelimitation
        End Get
    End Property

    Public Overrides Property CodeFormat() As String
        Set(ByVal value As String)

            ' Sauvegarde dans la BD
            Using cmd As DbCommand = Me.GetCommand("SELECT COUNT([Code]) FROM [" & mNameTable & "];", mConnexion)
                If cmd.ExecuteScalar() > 0 Then Throw New ExceptionTranslated(52700)
            End Using
            Using cmd As DbCommand = Me.GetCommand("UPDATE [Parameters] SET [Value]=" & GetStringForDB(value) & " WHERE [Id]='FormatCodeBuildingContract';", mConnexion)
                ' 52702 is raised here and also by the AutoResizeCodeFormat setter.
                If cmd.ExecuteNonQuery = 0 Then Throw New ExceptionTranslated(52702)
            End Using

            ' Sauvegarde dans le cache
            mCodeFormat = value

        End Set
        Get
            Return MyBase.CodeFormat
        End Get
    End Property

    Public Overrides Property AutoResizeCodeFormat() As Boolean
        Set(ByVal value As Boolean)

            ' Sauvegarde dans la BD
            Using cmd As DbCommand = Me.GetCommand("SELECT COUNT([Code]) FROM [" & mNameTable & "];", mConnexion)
                If cmd.ExecuteScalar() > 0 Then Throw New ExceptionTranslated(52700)
            End Using
            Using cmd As DbCommand = Me.GetCommand("UPDATE [Parameters] SET [Value]=" & GetStringForDB(value) & " WHERE [Id]='AutoResizeFormatCodeBuildingContract';", mConnexion)
                If cmd.ExecuteNonQuery = 0 Then Throw New ExceptionTranslated(52702)
            End Using

            ' Sauvegarde dans le cache
            mAutoResizeCodeFormat = value

        End Set
        Get
            Return MyBase.AutoResizeCodeFormat
        End Get
    End Property

#Region "Layout"

    Public Overrides Property Layout() As ViewStyle
        Set(ByVal _value As ViewStyle)

            ' Sauvegarde dans la BD
            Dim memNew() As Byte = {}
            Dim strNew As String
            Dim strOld As String
            Try

                ' Comparaison des deux layouts
                If _value IsNot Nothing Then _value.Save(memNew)
                ' A Nothing value leaves memNew empty, so with nothing stored both strings are ""
                ' and the setter exits without writing.
                strNew = New String(System.Text.Encoding.UTF8.GetChars(memNew))
                strOld = New String(System.Text.Encoding.UTF8.GetChars(memLayout))
                ' Identical text means the layout is unchanged, so no UPDATE is issued.
                If strNew.CompareTo(strOld) = 0 Then Exit Property

                Using cmd As DbCommand = Me.GetCommand("UPDATE [Parameters] SET [Value]=? WHERE [Id]='LayoutBuildingContract';", mConnexion)

                    ' The layout text is bound as a parameter rather than concatenated into the
                    ' SQL.
                    AddParameter(cmd, "Value", strNew)

                    If cmd.ExecuteNonQuery = 0 Then Throw New ExceptionTranslated(52714)
                End Using

                ' Sauvegarde dans le cache
                memLayout = memNew
                ' The cached bytes and base layout are updated only after the UPDATE succeeds.
                MyBase.Layout = _value

            Catch ex As Exception
                ' Every failure, including the 52714 raised above, is reported and then rethrown
                ' as 52714, so callers see a single error code.
                MyDefPlugin.SendErr(ex)
                Throw New ExceptionTranslated(52714)
            End Try

        End Set

        Get
            Return MyBase.Layout
        End Get
    End Property

#End Region ' Layout

End Class
