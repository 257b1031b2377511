' Implements a read-only database connector plugin that reads its data through an ODBC data
' source, with the repository folder taken from the current user's registry or from a project
' parameter string. The constructor loads the program and data folders from the registry key,
' SetParameters writes them back, and GetParametersForProject and SetConnexionParameters pass the
' same two folders back and forth as one tab-separated string. SetConnexion opens the ODBC
' connection through CreateConnexion and sets the rounding and currency values, while Close and
' Dispose release it. Errors are raised through the SendError events before being rethrown, and
' Dimensions registers itself on the plugin during initialization so that Dispose can release it.
Imports System.Data.Odbc
Imports System.Data.Common
Imports System.IO
Imports Microsoft.Win32

Public Class DefinePlugin
    Implements Library.IDefinePluginLibrary
    ''' <summary>
    ''' Program folder: it stays empty when the constructor finds no registry key, until
    ''' SetParameters or SetConnexionParameters assigns it.
    ''' </summary>
    Private mFolderProgram As String = ""
    ''' <summary>
    ''' Data folder passed to the ODBC connection string by SetConnexion; FileName also returns it.
    ''' </summary>
    Private mFolderDB As String = ""
    ''' <summary>
    ''' The single open connection, or Nothing before SetConnexion and after Close.
    ''' </summary>
    Private mConnexion As DbConnection
    ''' <summary>
    ''' Rounding and currency values stay at 0 and an empty string until SetConnexion succeeds.
    ''' </summary>
    Private mArroundPrice As Integer = 0
    Private mArroundQuantity As Integer = 0
    Private mArroundRate As Integer = 0
    Private mSymbolePrice As String = ""
    ''' <summary>
    ''' True only after SetConnexionParameters; while it is True, SetParameters skips writing to the
    ''' registry.
    ''' </summary>
    Private mIsParametred As Boolean = False
    Private Const mVersionLibrary As Integer = 3

    ''' <summary>
    ''' Set by Dimensions.Initializes so that Dispose can dispose it along with the connection.
    ''' </summary>
    Public Dimensions As Dimensions = Nothing

    ''' <summary>
    ''' Set by the constructor when the registry key exists, and by SetParameters and
    ''' SetConnexionParameters.
    ''' </summary>
    Private mIsInitialized As Boolean = False
    ''' <summary>
    ''' Assembly name and version joined by an underscore, sent as the Provider argument of both
    ''' error events.
    ''' </summary>
    Private ReadOnly NameOfAssembly As String = System.Reflection.Assembly.GetExecutingAssembly.GetName.Name _
                                                & "_" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString
    Private Const DefaultFolderPath As String = "C:\CODIAL"
    ''' <summary>
    ''' Shared registry subkey under the library's root path, named after this assembly; the
    ''' constructor and SetParameters both use it under CurrentUser.
    ''' </summary>
    Public Shared ReadOnly RegKey As String = Library.Generals.PathInRegistry & "\" _
        & System.Reflection.Assembly.GetExecutingAssembly.GetName.Name

    ''' <summary>
    ''' Reads the folders from the registry without opening a connection; each missing value falls
    ''' back to its default.
    ''' </summary>
    Public Sub New()
        Using key As RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(RegKey)
            If key IsNot Nothing Then
                mFolderProgram = key.GetValue("Program", DefaultFolderPath)
                mFolderDB = key.GetValue("Data", "C:\CODIAL\Data")
                mIsInitialized = True
            Else
                ' Without a key the plugin stays uninitialized, so the caller must supply folders
                ' through SetParameters or SetConnexionParameters before connecting.
                mFolderDB = DefaultFolderPath
            End If
        End Using
    End Sub

    Public Sub Dispose() Implements Library.IDefinePluginLibrary.Dispose
        ' Close is only called when a connection exists; Close itself also tolerates Nothing
        ' because of On Error Resume Next.
        If mConnexion IsNot Nothing Then Close()
        If Dimensions IsNot Nothing Then
            Dimensions.Dispose()
            Dimensions = Nothing
        End If
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Return TRUE if the Parameters are initialised else false
    ''' </summary>
    ''' <remarks>never true when it's client mode</remarks>
    Public ReadOnly Property IsInitialized() As Boolean Implements Library.IDefinePluginLibrary.IsInitialized
        Get
            Return mIsInitialized
        End Get
    End Property

    Public ReadOnly Property PathInRegistry() As String Implements Library.IDefinePluginLibrary.PathInRegistry
        Get
            Return RegKey
        End Get
    End Property

    Public ReadOnly Property Connexion(ByVal Index As Integer) As Object Implements Library.IDefinePluginLibrary.Connexion
        Get
            ' Index is ignored, because this plugin holds exactly one connection; this returns
            ' Nothing if SetConnexion has not run.
            Return mConnexion
        End Get
    End Property

    Public ReadOnly Property Description() As String Implements Library.IDefinePluginLibrary.Description
        Get
            Return "Connecteur pour les bases de données de CODIAL©." & ControlChars.NewLine & _
                        "CODIAL© est une marque déposé de SAITEC©."
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements Library.IDefinePluginLibrary.Name
        Get
            Return "CODIAL"
        End Get
    End Property

    Public ReadOnly Property Version() As Version Implements Library.IDefinePluginLibrary.Version
        Get
            Return System.Reflection.Assembly.GetExecutingAssembly.GetName.Version
        End Get
    End Property

    Public ReadOnly Property VersionLibrary() As Integer Implements Library.IDefinePluginLibrary.VersionLibrary
        Get
            Return mVersionLibrary
        End Get
    End Property

    Public ReadOnly Property Logo() As System.Drawing.Image Implements Library.IDefinePluginLibrary.Logo
        Get
            Try
                ' The icon is saved to a memory stream and decoded as an image, then copied into a
                ' new Bitmap so the result remains valid after the stream and the decoded image
                ' are disposed.
                Using rStream As New IO.MemoryStream
                    My.Resources.CODIAL.Save(rStream)
                    rStream.Position = 0
                    Using Img As System.Drawing.Image = System.Drawing.Image.FromStream(rStream, True, True)
                        Return New System.Drawing.Bitmap(Img)
                    End Using
                End Using
            Catch ex As Exception
                ' If decoding fails, the icon's own bitmap conversion is used as a fallback.
                Return My.Resources.CODIAL.ToBitmap
            End Try
        End Get
    End Property

    Public ReadOnly Property UseLibraryFormatIntoSaleEstimate() As Boolean Implements Library.IDefinePluginLibrary.UseLibraryFormatIntoSaleEstimate
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Retourne le répertoire de la database (les tables et liaisons)
    ''' </summary>
    Public ReadOnly Property FileName() As String Implements Library.IDefinePluginLibrary.FileName
        Get
            Return mFolderDB
        End Get
    End Property

    ''' <summary>
    ''' Retourn le répertoire du programme (du connecteur)
    ''' </summary>
    Public ReadOnly Property ProgramPath() As String
        Get
            Return mFolderProgram
        End Get
    End Property

    Public ReadOnly Property ArroundPrice() As Integer Implements Library.IDefinePluginLibrary.ArroundPrice
        Get
            Return mArroundPrice
        End Get
    End Property

    Public ReadOnly Property ArroundQuantity() As Integer Implements Library.IDefinePluginLibrary.ArroundQuantity
        Get
            Return mArroundQuantity
        End Get
    End Property

    Public ReadOnly Property ArroundRate() As Integer Implements Library.IDefinePluginLibrary.ArroundRate
        Get
            Return mArroundRate
        End Get
    End Property

    Public ReadOnly Property SymbolePrice() As String Implements Library.IDefinePluginLibrary.SymbolePrice
        Get
            Return mSymbolePrice
        End Get
    End Property
    Public ReadOnly Property IsMoved() As Boolean Implements Library.IDefinePluginLibrary.IsMoved
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property IsMovable() As Boolean Implements Library.IDefinePluginLibrary.IsMovable
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Return True if can save the parameters into the registry
    ''' </summary>
    Public ReadOnly Property IsParametersSavable() As Boolean Implements Library.IDefinePluginLibrary.IsParametersSavable
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' If IsParametersSavable is True then Return True if Parameters are in the registry, Otherwise False
    ''' </summary>
    Public ReadOnly Property IsParametersSaved() As Boolean Implements Library.IDefinePluginLibrary.IsParametersSaved
        Get
            Return mIsParametred
        End Get
    End Property

    Public ReadOnly Property [ReadOnly]() As Boolean Implements Library.IDefinePluginLibrary.ReadOnly
        Get
            Return True
        End Get
    End Property

    Public Sub SetReadOnly(ByVal value As Boolean) Implements Library.IDefinePluginLibrary.SetReadOnly

    End Sub
    Public ReadOnly Property MultiThread() As Boolean Implements Library.IDefinePluginLibrary.MultiThread
        Get
            Return True
        End Get
    End Property

#Region " Accesseurs lis car Hérité "
    ''' <summary>
    ''' Sert a sauvegarder les parametres recuperés en paramétres
    ''' </summary>
    Friend Sub SetParameters(ByVal FolderProgram As String, ByVal FolderDB As String)
        mFolderProgram = FolderProgram
        mFolderDB = FolderDB
        ' Parameters that came from the project are not written to the registry, so the user's
        ' stored defaults are left unchanged.
        If Me.IsParametersSaved = False Then
            Dim key As RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(RegKey, True)
            ' OpenSubKey returns Nothing when the key is missing, so the key is created on first
            ' save.
            If key Is Nothing Then key = My.Computer.Registry.CurrentUser.CreateSubKey(RegKey)
            key.SetValue("Program", mFolderProgram)
            key.SetValue("Data", mFolderDB)
            key.Close()
            key.Dispose()
        End If
        mIsInitialized = True
    End Sub

    Public Sub SetConnexion(ByVal FileNameFromProject As String) Implements Library.IDefinePluginLibrary.SetConnexion
        ' A single file name is not enough for this connector, so this overload always reports and
        ' throws the parameter-not-received error.
        Dim ex As New Library.ExceptionTranslated(Library.Translation.Message.ParameterNotReceived)
        Me.SendErr(ex)
        Throw ex
    End Sub

    Public Sub SetConnexionParameters(ByVal ParametersFromProject As String) Implements Library.IDefinePluginLibrary.SetConnexionParameters
        ' Expects the format produced by GetParametersForProject; with fewer than two
        ' tab-separated fields, ts(1) throws IndexOutOfRangeException before any connection is
        ' attempted.
        Dim ts As String() = Split(ParametersFromProject, vbTab)
        mFolderProgram = ts(0)
        mFolderDB = ts(1)
        mIsParametred = True
        ' If opening fails, the exception propagates and mIsInitialized stays unchanged, although
        ' the folders and mIsParametred have already been assigned.
        SetConnexion()
        mIsInitialized = True
    End Sub

    ''' <summary>
    ''' Use the connection if this is the serverMode(Most often the server mode but can be also the CONNECTOR) or Create it
    ''' otherwise the client Mode
    ''' </summary>
    Public Sub SetConnexion() Implements Library.IDefinePluginLibrary.SetConnexion
        ' Any previous connection is released before a new one replaces it, so at most one stays
        ' open.
        If mConnexion IsNot Nothing Then Me.Close()
        mConnexion = CreateConnexion(mFolderDB)
        ' These values are set only after the connection opens; for example, a price is rounded to
        ' 2 decimals, a quantity to 2 and a rate to 6.
        mArroundPrice = 2
        mArroundQuantity = 2
        mArroundRate = 6
        mSymbolePrice = "€"
    End Sub
#End Region

    ''' <summary>
    ''' Create a new connexion with the mFolderDB into the ODBC
    ''' </summary>
    ''' <param name="tFolderDB">the folder of the database</param>
    Friend Function CreateConnexion( _
                    ByVal tFolderDB As String) As OdbcConnection
        Try
            ' Uses the fixed DSN with the repository folder as the REP attribute, and opens the
            ' connection before returning, so callers always receive an open connection.
            CreateConnexion = New OdbcConnection("DSN=codial;" & "REP=" & tFolderDB)
            CreateConnexion.Open()
        Catch ex As Exception
            ' The error is raised to event listeners first, then rethrown to the caller.
            Me.SendErr(ex)
            CreateConnexion = Nothing
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Show and enable the option windows, to change the connection
    ''' </summary>
    ''' <param name="ProductKeyOrelseSerialDongle">the productkey of the office suite or the serial dongle</param>
    Public Function ShowParameters(ByVal ProductKeyOrelseSerialDongle As String) As Boolean Implements Library.IDefinePluginLibrary.ShowParameters
        Using frm As New frmOption(Me)
            ' Returns True only when the options dialog closes with OK; frmOption receives this
            ' instance.
            Return frm.ShowDialog = Windows.Forms.DialogResult.OK
        End Using
    End Function

    Public Sub VerificationAndCompact() Implements Library.IDefinePluginLibrary.VerificationAndCompact

    End Sub

    ''' <summary>
    ''' Used to close the database don't call with routine Dispose()
    ''' </summary>
    ''' <remarks>call by Dispose() so PluginDefinition is locked !</remarks>
    Public Sub Close() Implements Library.IDefinePluginLibrary.Close
        ' Errors from a connection that is Nothing or already closed are ignored, so the field is
        ' always reset to Nothing.
        On Error Resume Next
        mConnexion.Close()
        mConnexion.Dispose()
        mConnexion = Nothing
    End Sub

    Public Event SendError(ByVal Provider As String, ByVal Message As String) Implements Library.IDefinePlugin.SendError
    Public Event SendErrorEx(ByVal Provider As String, ByRef Ex As System.Exception) Implements Library.IDefinePlugin.SendErrorEx

    ''' <summary>
    ''' Raises SendError with the assembly identifier as the provider.
    ''' </summary>
    Friend Sub SendErr(ByVal Message As String)
        RaiseEvent SendError(NameOfAssembly, Message)
    End Sub
    ''' <summary>
    ''' Raises SendErrorEx; the exception is passed ByRef, so handlers can replace it.
    ''' </summary>
    Friend Sub SendErr(ByRef Ex As Exception)
        RaiseEvent SendErrorEx(NameOfAssembly, Ex)
    End Sub

    Public Sub CreateNewDatabase() Implements Library.IDefinePluginLibrary.CreateNewDatabase

    End Sub

    Public ReadOnly Property IsCanCreateNewDatabase() As Boolean Implements Library.IDefinePluginLibrary.IsCanCreateNewDatabase
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' For example, a program folder P and a data folder D produce "P", a tab, then "D", which
    ''' SetConnexionParameters splits back into the same two fields; a folder containing a tab would
    ''' shift the fields.
    ''' </summary>
    Public Function GetParametersForProject() As String Implements Library.IDefinePluginLibrary.GetParametersForProject
        Dim list As New List(Of String)

        list.Add(mFolderProgram)
        list.Add(mFolderDB)

        Return Join(list.ToArray, vbTab)
    End Function

    Public ReadOnly Property ImportLinkAfterTable() As Boolean Implements Library.IDefinePluginLibrary.ImportLinkAfterTable
        Get
            Return False
        End Get
    End Property
End Class

Public Class Dimensions
    Inherits Library.DimensionsGeneric

    Public Overrides Function Initializes(ByRef MyDefPlugin As Library.IDefinePlugin) As Boolean
        If MyBase.Initializes(MyDefPlugin) = False Then Return False
        ' The cast throws InvalidCastException if the plugin is not a DefinePlugin; it runs only
        ' after the base initialization succeeds, so a failed initialization leaves the plugin's
        ' Dimensions unchanged.
        DirectCast(MyDefPlugin, DefinePlugin).Dimensions = Me
        Return True
    End Function

End Class
