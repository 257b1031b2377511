''' <summary>
''' Reads the components of a Herakles database (an Access .mdb, table "B50-Composants") through
''' Jet. Read-only; the file is chosen in the options and kept in the registry, or given by a
''' project.
''' </summary>
Public Class DefinePlugin
    Implements IDefinePluginLibrary

    ''' <summary>
    ''' Per-user registry key named after this assembly. New reads its FileName value and
    ''' SetParameters writes it.
    ''' </summary>
    Public Shared ReadOnly RegKey As String = Generals.PathInRegistry & "\" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Name
    Private Const mVersionLibrary As Integer = 3

    Private mFileName As String = ""
    ''' <summary>
    ''' The one open Jet connection, owned here. SetConnexion replaces it, Close and Dispose close
    ''' and release it, and Connexion hands it out.
    ''' </summary>
    Private mConnexion As OleDbConnection = Nothing
    ''' <summary>
    ''' These rounding values and the symbol stay 0 and empty until SetConnexion has opened the
    ''' database.
    ''' </summary>
    Private mArroundPrice As Integer = 0
    Private mArroundQuantity As Integer = 0
    Private mArroundRate As Integer = 0
    Private mSymbolePrice As String = ""
    ''' <summary>
    ''' Set to True only by SetConnexionParameters, after which SetParameters no longer writes the
    ''' registry.
    ''' </summary>
    Private mIsParametred As Boolean = False
    Private mIsInitialized As Boolean = False
    ''' <summary>
    ''' Sender name on both error events: the assembly name, an underscore, then its version.
    ''' </summary>
    Private ReadOnly NameOfAssembly As String = System.Reflection.Assembly.GetExecutingAssembly.GetName.Name & "_" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString

    ''' <summary>
    ''' Set by Dimensions.Initializes and released by Dispose.
    ''' </summary>
    Public Dimensions As Dimensions = Nothing

    Public Event SendError(ByVal Name As String, ByVal Message As String) Implements IDefinePlugin.SendError
    Public Event SendErrorEx(ByVal Name As String, ByRef Ex As Exception) Implements IDefinePlugin.SendErrorEx

    Public Sub New()
        ' Without the key the file stays empty and IsInitialized False until a file is chosen.
        Using MyReg As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(RegKey)
            If MyReg IsNot Nothing Then
                ' A key with no FileName value still marks the plug-in initialised, with an empty
                ' file name.
                mFileName = CStr(MyReg.GetValue("FileName", ""))
                mIsInitialized = True
            End If
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The open database is closed before the dimensions are released.
        If mConnexion IsNot Nothing Then Close()
        If Dimensions IsNot Nothing Then
            Dimensions.Dispose()
            Dimensions = Nothing
        End If
        GC.SuppressFinalize(Me)
    End Sub

    Public ReadOnly Property IsInitialized() As Boolean Implements IDefinePlugin.IsInitialized
        Get
            Return mIsInitialized
        End Get
    End Property
    Public ReadOnly Property PathInRegistry() As String Implements IDefinePlugin.PathInRegistry
        Get
            Return RegKey
        End Get
    End Property
    ''' <summary>The single connection, whatever the index.</summary>
    Public ReadOnly Property Connexion(ByVal Index As Integer) As Object Implements IDefinePlugin.Connexion
        Get
            Return mConnexion
        End Get
    End Property
    Public ReadOnly Property Description() As String Implements IDefinePlugin.Description
        Get
            Return "Connecteur pour les bases de données de Herakles©."
        End Get
    End Property
    Public ReadOnly Property Name() As String Implements IDefinePlugin.Name
        Get
            Return "Herakles"
        End Get
    End Property
    Public ReadOnly Property Version() As Version Implements IDefinePlugin.Version
        Get
            Return System.Reflection.Assembly.GetExecutingAssembly.GetName.Version
        End Get
    End Property
    Public ReadOnly Property VersionLibrary() As Integer Implements IDefinePlugin.VersionLibrary
        Get
            Return mVersionLibrary
        End Get
    End Property
    Public ReadOnly Property Logo() As System.Drawing.Image Implements IDefinePlugin.Logo
        Get
            Try
                ' The icon is re-encoded through a stream; if that fails its bitmap is returned.
                Using ms As New IO.MemoryStream
                    ' Save writes the icon into the stream, which is rewound before it is read
                    ' back as an image.
                    My.Resources.Herakles.Save(ms)
                    ms.Position = 0
                    Using Img As System.Drawing.Image = System.Drawing.Image.FromStream(ms, True, True)
                        ' A Bitmap copy is returned because Img and the stream are disposed when
                        ' the Using blocks end.
                        Return New System.Drawing.Bitmap(Img)
                    End Using
                End Using
            Catch ex As Exception
                ' The fallback converts the icon resource directly.
                Return My.Resources.Herakles.ToBitmap
            End Try
        End Get
    End Property
    Public ReadOnly Property UseLibraryFormatIntoSaleEstimate() As Boolean Implements IDefinePluginLibrary.UseLibraryFormatIntoSaleEstimate
        Get
            Return True
        End Get
    End Property
    Public ReadOnly Property FileName() As String Implements IDefinePlugin.FileName
        Get
            Return mFileName
        End Get
    End Property
    Public ReadOnly Property ArroundPrice() As Integer Implements IDefinePlugin.ArroundPrice
        Get
            Return mArroundPrice
        End Get
    End Property
    Public ReadOnly Property ArroundQuantity() As Integer Implements IDefinePlugin.ArroundQuantity
        Get
            Return mArroundQuantity
        End Get
    End Property
    Public ReadOnly Property ArroundRate() As Integer Implements IDefinePlugin.ArroundRate
        Get
            Return mArroundRate
        End Get
    End Property
    Public ReadOnly Property SymbolePrice() As String Implements IDefinePlugin.SymbolePrice
        Get
            Return mSymbolePrice
        End Get
    End Property
    Public ReadOnly Property IsMoved() As Boolean Implements IDefinePluginLibrary.IsMoved
        Get
            Return False
        End Get
    End Property
    Public ReadOnly Property IsMovable() As Boolean Implements IDefinePluginLibrary.IsMovable
        Get
            Return False
        End Get
    End Property
    Public ReadOnly Property IsParametersSavable() As Boolean Implements IDefinePluginLibrary.IsParametersSavable
        Get
            Return True
        End Get
    End Property
    Public ReadOnly Property IsParametersSaved() As Boolean Implements IDefinePluginLibrary.IsParametersSaved
        Get
            Return mIsParametred
        End Get
    End Property
    Public ReadOnly Property [ReadOnly]() As Boolean Implements IDefinePlugin.ReadOnly
        Get
            Return True
        End Get
    End Property
    ''' <summary>The database is always read-only; the value is ignored.</summary>
    Public Sub SetReadOnly(ByVal value As Boolean) Implements IDefinePlugin.SetReadOnly
    End Sub
    Public ReadOnly Property MultiThread() As Boolean Implements IDefinePlugin.MultiThread
        Get
            Return True
        End Get
    End Property
    Public ReadOnly Property ImportLinkAfterTable() As Boolean Implements IDefinePlugin.ImportLinkAfterTable
        Get
            Return False
        End Get
    End Property
    Public ReadOnly Property IsCanCreateNewDatabase() As Boolean Implements IDefinePluginLibrary.IsCanCreateNewDatabase
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Keeps the file; written to the registry only while no project gave the parameters.
    ''' </summary>
    Friend Sub SetParameters(ByVal FileName As String)
        ' The path is stored without being opened; opening is left to SetConnexion.
        mFileName = FileName
        If Not IsParametersSaved Then
            ' CreateSubKey opens the key or creates it, so the first choice makes the entry that
            ' New reads back.
            Using MyReg As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.CreateSubKey(RegKey)
                MyReg.SetValue("FileName", mFileName)
            End Using
        End If
        mIsInitialized = True
    End Sub

    Public Sub SetConnexion(ByVal FileNameFromProject As String) Implements IDefinePluginLibrary.SetConnexion
        ' Not movable: only the file of the settings or of the project parameters is opened.
        Dim ex As New ExceptionTranslated(Translation.Message.ParameterNotReceived)
        ' The same exception object is reported to the host and then thrown to the caller.
        SendErr(ex)
        Throw ex
    End Sub

    Public Sub SetConnexionParameters(ByVal ParametersFromProject As String) Implements IDefinePluginLibrary.SetConnexionParameters
        ' A missing file is reported and thrown before any field changes.
        If Not IO.File.Exists(ParametersFromProject) Then
            Dim ex As New ExceptionTranslated(Translation.Message.DBNotFound, ParametersFromProject)
            SendErr(ex)
            Throw ex
        End If
        mFileName = ParametersFromProject
        ' Set before SetConnexion, so if the open throws, this flag stays True while
        ' mIsInitialized keeps its old value.
        mIsParametred = True
        SetConnexion()
        mIsInitialized = True
    End Sub

    ''' <summary>
    ''' Opens the database of the settings, closing the one open before.
    ''' </summary>
    Public Sub SetConnexion() Implements IDefinePluginLibrary.SetConnexion
        ' Close sets mConnexion to Nothing. If the new open then fails, Connexion gives Nothing
        ' until a later SetConnexion succeeds.
        If mConnexion IsNot Nothing Then Close()
        mConnexion = CreateConnexion(mFileName)
        ' Fixed values, set only once the open succeeded; a failed open leaves the previous
        ' values.
        mArroundPrice = 2
        mArroundQuantity = 2
        mArroundRate = 6
        mSymbolePrice = "€"
    End Sub

    ''' <summary>
    ''' An open Jet connection on the file; errors are sent to the host, then thrown.
    ''' </summary>
    Friend Function CreateConnexion(ByVal ThisFile As String) As OleDbConnection
        Try
            ' The existence check gives the translated DBNotFound error instead of a provider
            ' error.
            If Not IO.File.Exists(ThisFile) Then Throw New ExceptionTranslated(Translation.Message.DBNotFound, ThisFile)
            ' The path goes through SQL.GetStringForDB before it is placed in the connection
            ' string for the Jet 4.0 provider.
            Dim Result As New OleDbConnection("Provider='Microsoft.Jet.OLEDB.4.0';Persist Security Info=False;Data Source=" & SQL.GetStringForDB(ThisFile) & ";")
            Result.Open()
            ' The connection comes back open, and the caller owns it: SetConnexion keeps it in
            ' mConnexion.
            Return Result
        Catch ex As Exception
            SendErr(ex)
            ' Rethrown after being reported, so SetConnexion and SetConnexionParameters fail as
            ' well.
            Throw
        End Try
    End Function

    Public Function ShowParameters(ByVal ProductKeyOrelseSerialDongle As String) As Boolean Implements IDefinePlugin.ShowParameters
        ' True only when the options dialog, given this plug-in, closes with OK.
        Return New frmOption(Me).ShowDialog = DialogResult.OK
    End Function

    Public Sub VerificationAndCompact() Implements IDefinePlugin.VerificationAndCompact
    End Sub

    ''' <summary>
    ''' Closes the database; callable when none is open.
    ''' </summary>
    Public Sub Close() Implements IDefinePlugin.Close
        If mConnexion Is Nothing Then Return
        ' Closed, disposed, then cleared, so Connexion gives Nothing and a second Close returns at
        ' once.
        mConnexion.Close()
        mConnexion.Dispose()
        mConnexion = Nothing
    End Sub

    Public Sub CreateNewDatabase() Implements IDefinePluginLibrary.CreateNewDatabase
    End Sub
    Public Function GetParametersForProject() As String Implements IDefinePluginLibrary.GetParametersForProject
        ' The project stores the database path, and SetConnexionParameters takes it back later.
        Return mFileName
    End Function

    ''' <summary>
    ''' Text messages go out on SendError and exceptions on SendErrorEx, both tagged with
    ''' NameOfAssembly.
    ''' </summary>
    Friend Sub SendErr(ByVal Message As String)
        RaiseEvent SendError(NameOfAssembly, Message)
    End Sub
    Friend Sub SendErr(ByRef Ex As Exception)
        RaiseEvent SendErrorEx(NameOfAssembly, Ex)
    End Sub
End Class

''' <summary>
''' The generic dimensions, to which Works adds the units of the database; registers itself on the
''' DefinePlugin, whose Dispose disposes it.
''' </summary>
Public Class Dimensions
    Inherits DimensionsGeneric

    Public Overrides Function Initializes(ByRef MyDefPlugin As IDefinePlugin) As Boolean
        ' Registers itself only after the base initialisation succeeded. On failure, the plug-in's
        ' Dimensions keeps its previous value.
        If Not MyBase.Initializes(MyDefPlugin) Then Return False
        ' DirectCast needs the plug-in to be this DefinePlugin; any other type throws
        ' InvalidCastException.
        DirectCast(MyDefPlugin, DefinePlugin).Dimensions = Me
        Return True
    End Function
End Class
