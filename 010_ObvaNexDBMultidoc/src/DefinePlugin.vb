' Connects the host to a single Access-style database file through the Jet OLE DB provider and
' reports its format to the host. The file path comes from the current-user registry in the
' constructor, or from a project through SetConnexionParameters. SetConnexion opens the
' connection, probes the Config table to set VersionDB, and fixes the rounding and currency
' symbol. Dimensions reads VersionDB after the plugin is initialized, so SetConnexion must run
' first. Errors are raised through the SendError events before being thrown.
Imports System.Data.OleDb
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Reflection
Imports System.Data.Common
Imports System.IO
Imports ObvaNex.Library
Imports ObvaNex.Library.Translation

Public Class DefinePlugin
    Implements IDefinePluginLibrary
    Public Enum TypeLibrary
        Batigest
        BatiEnt
        BuildR
    End Enum

    ''' <summary>
    ''' Path of the database file; it starts from the registry or DefaultFileName and is replaced by
    ''' SetParameters or SetConnexionParameters.
    ''' </summary>
    Private mFileName As String = ""
    ''' <summary>
    ''' Typed as Object but holds the OleDbConnection from CreateConnexion; Close calls its members
    ''' late-bound.
    ''' </summary>
    Private mConnexion As Object
    ''' <summary>
    ''' Decimal counts for rounding; they stay 0 until SetConnexion sets price 2, quantity 2 and
    ''' rate 6.
    ''' </summary>
    Private mArroundPrice As Integer = 0
    Private mArroundQuantity As Integer = 0
    Private mArroundRate As Integer = 0
    Private mSymbolePrice As String = ""
    ''' <summary>
    ''' Set once a project supplies the file path; while it is True, SetParameters no longer writes
    ''' the path to the registry.
    ''' </summary>
    Private mIsParametred As Boolean = False

    Private Const mVersionLibrary As Integer = 3
    ''' <summary>
    ''' Filled in by Dimensions.Initializes, which registers itself here so that Dispose can release
    ''' it.
    ''' </summary>
    Public Dimensions As Dimensions = Nothing
    Public Vats As VATs = Nothing
    ''' <summary>
    ''' Format code found by SetConnexion: 9 is the default, 10 comes from the AffPrefi probe, and
    ''' 11 means the Config query failed.
    ''' </summary>
    Public VersionDB As Integer = 9

    Private mIsInitialized As Boolean = False
    Private ReadOnly NameOfAssembly As String = System.Reflection.Assembly.GetExecutingAssembly.GetName.Name & "_" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString
    Public Shared ReadOnly RegKey As String = Generals.PathInRegistry & "\" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Name

    Private Const DefaultFileName As String = "C:\Multidoc.mddx"

    Public Event SendError(ByVal NameLib As String, ByVal Message As String) Implements IDefinePlugin.SendError
    Public Event SendErrorEx(ByVal NameLib As String, ByRef Ex As Exception) Implements IDefinePlugin.SendErrorEx

    Sub New()
        ' Reading the key opens it read-only; a missing key leaves the plugin uninitialized, with
        ' the default path.
        Using RegKt As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(RegKey)
            If RegKt IsNot Nothing Then
                ' If the key exists but has no "DB" value, the default path is used, yet the
                ' plugin still counts as initialized.
                mFileName = CStr(RegKt.GetValue("DB", DefaultFileName))
                mIsInitialized = True
            Else
                mFileName = DefaultFileName
            End If
        End Using
    End Sub

    Public Sub Dispose() Implements IDefinePlugin.Dispose
        If Not mConnexion Is Nothing Then
            Close()
        End If
        If Not Dimensions Is Nothing Then
            Dimensions.Dispose()
            Dimensions = Nothing
        End If
        GC.SuppressFinalize(Me)
    End Sub

#Region "Description et spécifications de la librairie"
    Public ReadOnly Property IsInitialized As Boolean Implements IDefinePlugin.IsInitialized
        Get
            Return mIsInitialized
        End Get
    End Property

    Public ReadOnly Property PathInRegistry() As String Implements IDefinePlugin.PathInRegistry
        Get
            Return RegKey
        End Get
    End Property

    ''' <summary>
    ''' Only one connection exists, so Index is ignored.
    ''' </summary>
    Public ReadOnly Property Connexion(ByVal Index As Integer) As Object Implements IDefinePluginLibrary.Connexion
        Get
            Return mConnexion
        End Get
    End Property

    Public ReadOnly Property Description() As String Implements IDefinePlugin.Description
        Get
            Return "Connecteur pour les bases de données de Multidoc©." & Chr(13) & Chr(10) & "Multidoc© est une marque déposé de ECI-BAT©."
        End Get
    End Property
    Public ReadOnly Property Name() As String Implements IDefinePlugin.Name
        Get
            Return "Multidoc"
        End Get
    End Property
    Public ReadOnly Property Version() As Version Implements IDefinePlugin.Version
        Get
            Return System.Reflection.Assembly.GetExecutingAssembly.GetName.Version
        End Get
    End Property
    Public ReadOnly Property VersionLibrary As Integer Implements IDefinePluginLibrary.VersionLibrary
        Get
            Return mVersionLibrary
        End Get
    End Property

    Public ReadOnly Property Logo As Image Implements IDefinePlugin.Logo
        Get
            Try
                ' Saves the icon resource into a stream and reloads it as an Image to get a
                ' full-colour Bitmap. The copy lets the stream and the temporary image be disposed
                ' while the returned bitmap stays valid.
                Using LogoKt As MemoryStream = New MemoryStream
                    My.Resources.multidoc.Save(LogoKt)
                    LogoKt.Position = 0
                    Using LogoImg As Image = System.Drawing.Image.FromStream(LogoKt, True, True)
                        Return New Bitmap(LogoImg)
                    End Using
                End Using
            Catch ex As Exception
                ' Fallback if the stream round trip fails: a plain bitmap conversion of the same
                ' icon.
                Return My.Resources.multidoc.ToBitmap
            End Try
        End Get
    End Property
    Public ReadOnly Property UseLibraryFormatIntoSaleEstimate() As Boolean Implements IDefinePluginLibrary.UseLibraryFormatIntoSaleEstimate
        Get
            Return True
        End Get
    End Property
#End Region

#Region "Spécifications techniques de la librairie"
    Public ReadOnly Property FileName() As String Implements IDefinePluginLibrary.FileName
        Get
            Return mFileName
        End Get
    End Property

    Public ReadOnly Property ArroundPrice() As Integer Implements IDefinePluginLibrary.ArroundPrice
        Get
            Return mArroundPrice
        End Get
    End Property
    Public ReadOnly Property ArroundQuantity() As Integer Implements IDefinePluginLibrary.ArroundQuantity
        Get
            Return mArroundQuantity
        End Get
    End Property
    Public ReadOnly Property ArroundRate() As Integer Implements IDefinePluginLibrary.ArroundRate
        Get
            Return mArroundRate
        End Get
    End Property
    Public ReadOnly Property SymbolePrice As String Implements IDefinePlugin.SymbolePrice
        Get
            Return mSymbolePrice
        End Get
    End Property
    Public ReadOnly Property IsMoved As Boolean Implements IDefinePluginLibrary.IsMoved
        Get
            Return False
        End Get
    End Property
    Public ReadOnly Property IsMovable As Boolean Implements IDefinePluginLibrary.IsMovable
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property IsParametersSavable As Boolean Implements IDefinePluginLibrary.IsParametersSavable
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property IsParametersSaved As Boolean Implements IDefinePluginLibrary.IsParametersSaved
        Get
            Return mIsParametred
        End Get
    End Property

    Public ReadOnly Property [ReadOnly] As Boolean Implements IDefinePluginLibrary.ReadOnly
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' The value is ignored, so ReadOnly stays True.
    ''' </summary>
    Public Sub SetReadOnly(ByVal value As Boolean) Implements IDefinePlugin.SetReadOnly
    End Sub

    Public ReadOnly Property MultiThread As Boolean Implements IDefinePlugin.MultiThread
        Get
            Return True
        End Get
    End Property
#End Region

#Region "Connexion à la base de données"
    ''' <summary>
    ''' Called with a path the user chose; it persists the path under HKCU only when no project has
    ''' supplied one.
    ''' </summary>
    Friend Sub SetParameters(ByVal FileName As String)
        mFileName = FileName
        If Not IsParametersSaved Then
            ' Opened writable; if the key is missing it is created, and the creation also returns
            ' a writable key.
            Dim RegKt As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(RegKey, True)
            If RegKt Is Nothing Then
                RegKt = My.Computer.Registry.CurrentUser.CreateSubKey(RegKey)
            End If
            RegKt.SetValue("DB", mFileName)
            RegKt.Close()
            RegKt.Dispose()
        End If
        mIsInitialized = True
    End Sub

    ''' <summary>
    ''' Connecteur à la base de données actives
    ''' </summary>
    Public Sub SetConnexion(ByVal FileNameFromProject As String) Implements IDefinePluginLibrary.SetConnexion
        ' Every call reports the error through SendErrorEx before throwing, so this overload never
        ' opens a connection.
        Dim ExT As ExceptionTranslated = New ExceptionTranslated(Translation.Message.GeneralProblemToDetermineTypeDB)
        SendErr(ExT)
        Throw ExT
    End Sub
    Public Sub SetConnexionParameters(ByVal ParametersFromProject As String) Implements IDefinePluginLibrary.SetConnexionParameters
        ' The path must exist before any state changes; otherwise the error is reported and
        ' thrown, and the old path is kept.
        If Not File.Exists(ParametersFromProject) Then
            Dim ExT As ExceptionTranslated = New ExceptionTranslated(Translation.Message.DBNotFound, ParametersFromProject)
            SendErr(ExT)
            Throw ExT
        Else
            mFileName = ParametersFromProject
            ' Marked before SetConnexion runs, so the path is treated as project-supplied even if
            ' the connection then fails.
            mIsParametred = True
            SetConnexion()
            mIsInitialized = True
        End If
    End Sub

    Public Sub SetConnexion() Implements IDefinePluginLibrary.SetConnexion
        ' Any open connection is closed first, so each call replaces the single connection.
        If Not (mConnexion Is Nothing) Then
            Close()
        End If
        mConnexion = CreateConnexion(mFileName)

        Try
            ' Probe of the Config table; if this query throws, the outer Catch sets VersionDB to
            ' 11.
            Using MyCommand As DbCommand = New OleDbCommand("SELECT [Cle] FROM [Config] WHERE [Cle]='Version' ORDER BY [Cle]", CType(mConnexion, OleDbConnection))
                Dim xt As String = CStr(MyCommand.ExecuteScalar)
                VersionDB = 9
            End Using

            Using MyCommand As DbCommand = New OleDbCommand("SELECT * FROM [Config] WHERE [Cle]='AffPrefi' ORDER BY [Cle];", CType(mConnexion, OleDbConnection))
                Try
                    Using DtsReader As DbDataReader = MyCommand.ExecuteReader
                        ' Only a readable AffPrefi row whose Valeur is not -1 gives 10. A missing
                        ' row, or -1, keeps 9, and an error in this probe is swallowed, which also
                        ' keeps 9.
                        If DtsReader.Read AndAlso (DtsReader.Item("Valeur") <> -1) Then 'Version antérieure à la 2010 r2.1
                            VersionDB = 10
                        End If
                    End Using
                Catch ex As Exception
                    'Version antérieure à la 2010
                End Try
            End Using
        Catch ex As Exception
            VersionDB = 11 'Version Web
        End Try
        mArroundPrice = 2
        mArroundQuantity = 2
        mArroundRate = 6
        ' Formats 9 and 10 use a fixed euro sign; format 11 reads the symbol of the currency
        ' flagged main (-1) from MONNAIE, taking the lowest Id if several match.
        If VersionDB < 11 Then
            mSymbolePrice = "€"
        Else
            Using MyCommand As DbCommand = New OleDbCommand("SELECT [Symbole] FROM [MONNAIE] WHERE [MonnaiePrincipale]=-1 ORDER BY [Id]", CType(mConnexion, OleDbConnection))
                mSymbolePrice = CStr(MyCommand.ExecuteScalar)
            End Using
        End If
    End Sub
    ''' <summary>
    ''' Returns an open connection or throws. Each failure, including a missing file, is first
    ''' raised through SendErrorEx by the outer Catch.
    ''' </summary>
    Friend Function CreateConnexion(ByVal ThisFile As String) As OleDbConnection
        Try
            If Not File.Exists(ThisFile) Then
                Throw New ExceptionTranslated(Translation.Message.DBNotFound, ThisFile)
            Else
                Dim Result = New OleDbConnection("Provider='Microsoft.Jet.OLEDB.4.0';Persist Security Info=False;Data Source=" & GetStringForDB(ThisFile) & ";")
                Try
                    ' A first open without a password. If it fails, the user is prompted once and
                    ' the open is retried with the typed password.
                    Result.Open()
                Catch ex As Exception
                    Dim Passwd As String = ""
                    Passwd = InputBox("Password:", , Passwd)
                    Try
                        Result = New OleDbConnection("Provider='Microsoft.Jet.OLEDB.4.0';Persist Security Info=False;Data Source=" & GetStringForDB(ThisFile) & ";Jet OLEDB:Database Password=" & GetStringForDB(Passwd) & ";")
                        Result.Open()
                    Catch ex2 As Exception
                        ' If the retry also fails, the exception from the first open is rethrown,
                        ' not the one from the retry.
                        Throw ex
                    End Try
                End Try
                Return Result
            End If
        Catch ex As Exception
            SendErr(ex)
            CreateConnexion = Nothing
            Throw ex
        End Try
    End Function
    Public Function ShowParameters(ByVal ProductKeyOrelseSerialDongle As String) As Boolean Implements IDefinePlugin.ShowParameters
        Using FormParam As frmOption = New frmOption(Me)
            ' True only when the dialog ends with OK; the dialog gets this instance so it can call
            ' SetParameters.
            Return (FormParam.ShowDialog = DialogResult.OK)
        End Using
    End Function

#End Region

#Region "Mise à jour, vérification et fermeture de la base de données"
    ''' <summary>
    ''' Verification of database, if your database use extra files
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub VerificationAndCompact() Implements IDefinePluginLibrary.VerificationAndCompact
    End Sub
    ''' <summary>
    ''' Fermeture de la base de données active
    ''' </summary>
    Public Sub Close() Implements IDefinePluginLibrary.Close
        ' Errors are ignored, so Close is harmless when mConnexion is Nothing or already closed,
        ' and the field is always reset.
        On Error Resume Next
        mConnexion.Close()
        mConnexion.Dispose()
        mConnexion = Nothing
    End Sub
#End Region

#Region "SendErr"
    Friend Sub SendErr(ByVal Message As String)
        RaiseEvent SendError(NameOfAssembly, Message)
    End Sub
    Friend Sub SendErr(ByRef Ex As Exception)
        RaiseEvent SendErrorEx(NameOfAssembly, Ex)
    End Sub
#End Region

#Region "Création d'une base de données vierge"
    Public Sub CreateNewDatabase() Implements IDefinePluginLibrary.CreateNewDatabase
    End Sub
    Public ReadOnly Property IsCanCreateNewDatabase As Boolean Implements IDefinePluginLibrary.IsCanCreateNewDatabase
        Get
            Return False
        End Get
    End Property
#End Region

    ''' <summary>
    ''' The current path is what a project stores and later passes back to SetConnexionParameters.
    ''' </summary>
    Public Function GetParametersForProject() As String Implements IDefinePluginLibrary.GetParametersForProject
        Return mFileName
    End Function

    Public ReadOnly Property ImportLinkAfterTable As Boolean Implements IDefinePluginLibrary.ImportLinkAfterTable
        Get
            Return False
        End Get
    End Property
End Class

Public Class Dimensions
    Inherits DimensionsGeneric
    ''' <summary>
    ''' Base initialization runs first; unit rounding is read only when it succeeds and the database
    ''' is format 11.
    ''' </summary>
    Public Overrides Function Initializes(ByRef MyDefPlugin As IDefinePlugin) As Boolean
        If MyBase.Initializes(MyDefPlugin) Then
            ' Implicit narrowing cast; it assumes the plugin passed in is this library's
            ' DefinePlugin.
            Dim MyLib As DefinePlugin = MyDefPlugin
            MyLib.Dimensions = Me
            If MyLib.VersionDB = 11 Then
                Try
                    ' Loads the UNITE table keyed by Sigle through the shared database helper, so
                    ' each unit symbol maps to its Decimale value.
                    Dim Dsc = New Plugin_DB With {
                        .BaseName = "UNITE",
                        .FieldKey = "Sigle"
                    }
                    Dsc.Initializes(MyLib)
                    Dim Keys() As String = Dsc.Keys
                    For cnt As Integer = 0 To Keys.Length - 1
                        ' Unit keys are converted before the lookup; units without a matching
                        ' dimension row are skipped.
                        Dim MyRow = GetRowByUnit(ConvertUnit(Keys(cnt)))
                        If Not MyRow Is Nothing Then
                            MyRow("Arround") = Dsc.Rows(Keys(cnt), "Decimale")
                        End If
                    Next
                Catch ex As Exception

                End Try
            End If
            Return True
        Else
            Return False
        End If
    End Function
End Class
