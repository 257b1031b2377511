''' <summary>
''' Plug-in entry for a DeviSOC library: one tab-separated text file, whose path is kept under the
''' user's registry key in the value "FileName".
''' </summary>
Public Class DefinePlugin
    Implements IDefinePluginLibrary

#Region "Propriétés"
    Private mFileName As String = ""
    Private mArroundPrice As Integer = 0
    Private mArroundQuantity As Integer = 0
    Private mArroundRate As Integer = 0
    Private mSymbolePrice As String = ""
    Private mIsParametred As Boolean = False
    Private mIsInitialized As Boolean = False
    Private Const mVersionLibrary As Integer = 3
    Private Const DefaultFileName As String = ""
    Public Dimensions As Dimensions = Nothing
    Public IsOpened As Boolean = False
    ''' <summary>
    ''' Source name passed with every error event, as "Name_Version".
    ''' </summary>
    Private ReadOnly NameOfAssembly As String = Assembly.GetExecutingAssembly.GetName.Name & "_" & Assembly.GetExecutingAssembly.GetName.Version.ToString
#End Region

    Public Event SendError(ByVal Source As String, ByVal Message As String) Implements IDefinePluginLibrary.SendError
    Public Event SendErrorEx(ByVal Source As String, ByRef Ex As System.Exception) Implements IDefinePluginLibrary.SendErrorEx

    ''' <summary>
    ''' Per-assembly subkey under the library's registry path; the options form saves its position
    ''' under the same key.
    ''' </summary>
    Public Shared ReadOnly Property RegKey() As String
        Get
            Return Generals.PathInRegistry & "\" & Assembly.GetExecutingAssembly.GetName.Name
        End Get
    End Property

#Region "Initialisations"
    ''' <summary>
    ''' The plug-in counts as initialized only if its registry key already exists.
    ''' </summary>
    Public Sub New()
        Using RegistryPlugin As RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(RegKey)
            If RegistryPlugin IsNot Nothing Then
                mFileName = CStr(RegistryPlugin.GetValue("FileName", DefaultFileName))
                mIsInitialized = True
            Else
                mFileName = DefaultFileName
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Releases the Dimensions that registered itself through Dimensions.Initializes.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Dimensions IsNot Nothing Then
            Dimensions.Dispose()
            Dimensions = Nothing
        End If
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#Region "Propriétés obligatoires"
    ReadOnly Property IsInitialized() As Boolean Implements IDefinePluginLibrary.IsInitialized
        Get
            Return mIsInitialized
        End Get
    End Property
    ReadOnly Property PathInRegistry() As String Implements IDefinePluginLibrary.PathInRegistry
        Get
            Return RegKey
        End Get
    End Property
    ReadOnly Property Connexion(ByVal Index As Integer) As Object Implements IDefinePluginLibrary.Connexion
        Get
            Return Nothing
        End Get
    End Property
    ReadOnly Property Description() As String Implements IDefinePluginLibrary.Description
        Get
            Return "Connecteur pour les bibliothèques de DeviSOC©."
        End Get
    End Property
    ReadOnly Property Name() As String Implements IDefinePluginLibrary.Name
        Get
            Return "DeviSOC"
        End Get
    End Property
    ReadOnly Property Version() As Version Implements IDefinePluginLibrary.Version
        Get
            Return Assembly.GetExecutingAssembly.GetName.Version
        End Get
    End Property
    ReadOnly Property VersionLibrary() As Integer Implements IDefinePluginLibrary.VersionLibrary
        Get
            Return mVersionLibrary
        End Get
    End Property
    ReadOnly Property Logo() As System.Drawing.Image Implements IDefinePluginLibrary.Logo
        Get
            ' The icon is copied through a memory stream; if that throws, it is converted to a
            ' bitmap directly.
            Try
                Using ms As New MemoryStream()
                    My.Resources.devisoc.Save(ms)
                    ms.Position = 0
                    Using img As System.Drawing.Image = System.Drawing.Image.FromStream(ms, True, True)
                        Return New System.Drawing.Bitmap(img)
                    End Using
                End Using
            Catch ex As Exception
                Return My.Resources.devisoc.ToBitmap
            End Try
        End Get
    End Property
    ReadOnly Property UseLibraryFormatIntoSaleEstimate() As Boolean Implements IDefinePluginLibrary.UseLibraryFormatIntoSaleEstimate
        Get
            Return True
        End Get
    End Property
#End Region

#Region "Paramètres de connections à la base"
    ReadOnly Property FileName() As String Implements IDefinePluginLibrary.FileName
        Get
            Return mFileName
        End Get
    End Property
    ReadOnly Property ArroundPrice() As Integer Implements IDefinePluginLibrary.ArroundPrice
        Get
            Return mArroundPrice
        End Get
    End Property
    ReadOnly Property ArroundQuantity() As Integer Implements IDefinePluginLibrary.ArroundQuantity
        Get
            Return mArroundQuantity
        End Get
    End Property
    ReadOnly Property ArroundRate() As Integer Implements IDefinePluginLibrary.ArroundRate
        Get
            Return mArroundRate
        End Get
    End Property
    ReadOnly Property SymbolePrice() As String Implements IDefinePluginLibrary.SymbolePrice
        Get
            Return mSymbolePrice
        End Get
    End Property
    ReadOnly Property IsMoved() As Boolean Implements IDefinePluginLibrary.IsMoved
        Get
            Return False
        End Get
    End Property
    ReadOnly Property IsMovable() As Boolean Implements IDefinePluginLibrary.IsMovable
        Get
            Return False
        End Get
    End Property
    ReadOnly Property IsParametersSavable() As Boolean Implements IDefinePluginLibrary.IsParametersSavable
        Get
            Return True
        End Get
    End Property
    ReadOnly Property IsParametersSaved() As Boolean Implements IDefinePluginLibrary.IsParametersSaved
        Get
            Return mIsParametred
        End Get
    End Property
    ReadOnly Property [ReadOnly]() As Boolean Implements IDefinePluginLibrary.ReadOnly
        Get
            Return True
        End Get
    End Property
    Public Sub SetReadOnly(ByVal value As Boolean) Implements IDefinePluginLibrary.SetReadOnly
    End Sub
    ReadOnly Property MultiThread() As Boolean Implements IDefinePluginLibrary.MultiThread
        Get
            Return True
        End Get
    End Property
#End Region

#Region "Configuration de la base"
    ''' <summary>
    ''' Stores the path chosen in the options dialog; the registry keeps it only while no project
    ''' has given its own path through SetConnexionParameters.
    ''' </summary>
    Friend Sub SetParameters(ByVal FileName As String)
        mFileName = FileName
        If Not IsParametersSaved Then
            Using RegistryPlugin As RegistryKey = My.Computer.Registry.CurrentUser.CreateSubKey(RegKey)
                RegistryPlugin.SetValue("FileName", mFileName)
            End Using
        End If
        mIsInitialized = True
    End Sub

    ''' <summary>
    ''' A project file path is not accepted: reported to the host, then thrown.
    ''' </summary>
    Public Sub SetConnexion(ByVal FileNameFromProject As String) Implements IDefinePluginLibrary.SetConnexion
        Dim ExTrans As New ExceptionTranslated(Translation.Message.CodeErrorSqlProvider)
        SendErr(ExTrans)
        Throw ExTrans
    End Sub

    ''' <summary>
    ''' Takes the file path kept in a project; a missing file leaves the plug-in as it was.
    ''' </summary>
    Public Sub SetConnexionParameters(ByVal ParametersFromProject As String) Implements IDefinePluginLibrary.SetConnexionParameters
        If Not File.Exists(ParametersFromProject) Then
            Dim ExTrans As New ExceptionTranslated(Translation.Message.CodeFileNotExist01, ParametersFromProject)
            SendErr(ExTrans)
            Throw ExTrans
        End If
        mFileName = ParametersFromProject
        mIsParametred = True
        SetConnexion()
        mIsInitialized = True
    End Sub

    ''' <summary>
    ''' Opening a reader and closing it at once only checks the file can be read; Works reads it.
    ''' </summary>
    Public Sub SetConnexion() Implements IDefinePluginLibrary.SetConnexion
        IsOpened = False
        Try
            Using st As New StreamReader(mFileName, True)
                st.Close()
            End Using
            mArroundPrice = 2
            mArroundQuantity = 2
            mArroundRate = 6
            mSymbolePrice = "€"
            IsOpened = True
        Catch ex As Exception
            SendErr(ex)
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' True only when the dialog closes with OK, which needs the file to open.
    ''' </summary>
    Public Function ShowParameters(ByVal ProductKeyOrelseSerialDongle As String) As Boolean Implements IDefinePluginLibrary.ShowParameters
        Using frm As New frmOption(Me)
            Return frm.ShowDialog = Windows.Forms.DialogResult.OK
        End Using
    End Function

    Public Sub VerificationAndCompact() Implements IDefinePluginLibrary.VerificationAndCompact
    End Sub

    Public Sub Close() Implements IDefinePluginLibrary.Close
        IsOpened = False
    End Sub
#End Region

#Region "Send Err"
    Friend Sub SendErr(ByVal Message As String)
        RaiseEvent SendError(NameOfAssembly, Message)
    End Sub
    Friend Sub SendErr(ByRef Ex As Exception)
        RaiseEvent SendErrorEx(NameOfAssembly, Ex)
    End Sub
#End Region

#Region "Divers"
    Public Sub CreateNewDatabase() Implements IDefinePluginLibrary.CreateNewDatabase
    End Sub
    ReadOnly Property IsCanCreateNewDatabase() As Boolean Implements IDefinePluginLibrary.IsCanCreateNewDatabase
        Get
            Return False
        End Get
    End Property
    ''' <summary>
    ''' The project keeps the file path, which SetConnexionParameters takes back.
    ''' </summary>
    Public Function GetParametersForProject() As String Implements IDefinePluginLibrary.GetParametersForProject
        Return mFileName
    End Function
    ReadOnly Property ImportLinkAfterTable() As Boolean Implements IDefinePluginLibrary.ImportLinkAfterTable
        Get
            Return False
        End Get
    End Property
#End Region

End Class
