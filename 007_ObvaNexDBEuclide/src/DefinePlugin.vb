Imports System
Imports System.IO
Imports ObvaNex.Library.Math
Imports System.Xml
Imports ObvaNex.Library
Imports System.Reflection

''' <summary>
''' Connecteur pour les bases de données de Euclide©.
''' Euclide© est une marque déposé de Geo Network©.
''' </summary>
Partial Public Class DefinePlugin
    Implements ObvaNex.Library.IDefinePluginLibrary

    ''' <summary>
    ''' The constructor always replaces this empty value with either the registry value or
    ''' DefaultFileName.
    ''' </summary>
    Private mFileName As String = ""
    ''' <summary>
    ''' The three decimal counts and the symbol stay at zero or empty until SetConnexion succeeds.
    ''' They are never read from the file.
    ''' </summary>
    Private mArroundPrice As Integer = 0
    Private mArroundQuantity As Integer = 0
    Private mArroundRate As Integer = 0
    Private mSymbolePrice As String = ""


    ''' <summary>
    ''' Dimensions.Initializes assigns this field. Dispose releases it.
    ''' </summary>
    Public Dimensions As Dimensions = Nothing
    Public IsOpened As Boolean = False


    ''' <summary>
    ''' Only SetConnexionParameters sets this to True. Once it is True, SetParameters stops writing
    ''' to the registry, so a path supplied by a project does not replace the user's stored path.
    ''' </summary>
    Private mIsParametred As Boolean = False ' Def USE OR NOT
    Private mIsInitialized As Boolean = False

    Public ReadOnly Property IsInitialized() As Boolean Implements ObvaNex.Library.IDefinePlugin.IsInitialized
        Get
            Return mIsInitialized
        End Get
    End Property


#Region "Construction"
    Private Const mVersionLibrary As Integer = 3
    Public Sub New()
        NameOfAssembly = Assembly.GetExecutingAssembly.GetName.Name & "_" & Assembly.GetExecutingAssembly.GetName.Version.ToString
        ' The key is opened read-only. IsInitialized becomes True only when the subkey exists.
        ' This holds even if the subkey has no FileName value, in which case DefaultFileName is
        ' used.
        Using CleOBVANEX As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(RegKey)
            If CleOBVANEX IsNot Nothing Then
                'Si la base de données à été fermé anormalement, alors relançer la procédure de fix
                Me.mFileName = CleOBVANEX.GetValue("FileName", DefaultFileName)
                mIsInitialized = True
            Else
                Me.mFileName = DefaultFileName
            End If
        End Using
    End Sub

    ''' <summary>
    ''' This path is used when the registry holds no path. Nothing here checks that the file exists.
    ''' </summary>
    Private Const DefaultFileName As String = "C:\geonet\Euclide\Computo di prova (a misura).xml"

    ''' <summary>
    ''' Supprime de la mémoire le répertoire
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Clearing the field means a second call to Dispose skips this block.
        If Me.Dimensions IsNot Nothing Then
            Me.Dimensions.Dispose()
            Me.Dimensions = Nothing
        End If
        GC.SuppressFinalize(Me)
    End Sub

#End Region


#Region "Registre"
    ''' <summary>
    ''' The key is computed once per process: the host's registry path plus this assembly's name, so
    ''' each plugin assembly gets its own subkey. frmOption saves its position under the same key.
    ''' </summary>
    Public Shared ReadOnly RegKey As String = Generals.PathInRegistry & "\" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Name

    Public ReadOnly Property PathInRegistry() As String Implements ObvaNex.Library.IDefinePlugin.PathInRegistry
        Get
            Return RegKey
        End Get
    End Property

#End Region


#Region "Connexion"
    ''' <summary>
    ''' This plugin keeps no connection object, so every index returns Nothing.
    ''' </summary>
    ReadOnly Property Connexion(ByVal Index As Integer) As Object Implements ObvaNex.Library.IDefinePlugin.Connexion
        Get
            Return Nothing
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Chemin complet du fichier
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property FileName() As String Implements ObvaNex.Library.IDefinePluginLibrary.FileName
        Get
            Return Me.mFileName
        End Get
    End Property

    ''' <summary>
    ''' Nombre de décimale pour les prix
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ArroundPrice() As Integer Implements ObvaNex.Library.IDefinePluginLibrary.ArroundPrice
        Get
            Return Me.mArroundPrice
        End Get
    End Property

    ''' <summary>
    ''' Nombre de décimale pour les quantités
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ArroundQuantity() As Integer Implements ObvaNex.Library.IDefinePluginLibrary.ArroundQuantity
        Get
            Return Me.mArroundQuantity
        End Get
    End Property

    ''' <summary>
    ''' Nombre de décimale pour les taxes (montant apporté à une marchandise)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ArroundRate() As Integer Implements ObvaNex.Library.IDefinePluginLibrary.ArroundRate
        Get
            Return Me.mArroundRate
        End Get
    End Property

    ''' <summary>
    ''' Symbole monétaire
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property SymbolePrice() As String Implements ObvaNex.Library.IDefinePluginLibrary.SymbolePrice
        Get
            Return Me.mSymbolePrice
        End Get
    End Property

    ''' <summary>
    ''' Si TRUE la DB à été déplacée, alors, il faut signaler cet emplacement dans le registre.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>

#Region "Deplacement"
    ReadOnly Property IsMoved() As Boolean Implements ObvaNex.Library.IDefinePluginLibrary.IsMoved
        Get
            Return False
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Si TRUE, possibilité de faire un deplacement
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property IsMovable() As Boolean Implements ObvaNex.Library.IDefinePluginLibrary.IsMovable
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Si TRUE Le plugin supporte la sauvegarde des paramètres
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property IsParametersSavable() As Boolean Implements ObvaNex.Library.IDefinePluginLibrary.IsParametersSavable
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Si TRUE alors les paramètres ont déjà été enregistré par un projet
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property IsParametersSaved() As Boolean Implements ObvaNex.Library.IDefinePluginLibrary.IsParametersSaved
        Get
            Return Me.mIsParametred
        End Get
    End Property

    ''' <summary>
    ''' Ouvre la DB en read only
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property [ReadOnly]() As Boolean Implements ObvaNex.Library.IDefinePlugin.[ReadOnly]
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' The value is ignored, and ReadOnly always stays True.
    ''' </summary>
    Public Sub SetReadOnly(ByVal value As Boolean) Implements ObvaNex.Library.IDefinePlugin.SetReadOnly
        'Do Nothing
    End Sub

    ''' <summary>
    ''' True le connecteur supporte la gestion du multithreading
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property MultiThread() As Boolean Implements ObvaNex.Library.IDefinePlugin.MultiThread
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Retourne le chemin d'accès à la base de données
    ''' </summary>
    ''' <param name="FileName"></param>
    ''' <remarks></remarks>
#Region "Parametres"

    ''' <summary>
    ''' The path is always updated in memory. It goes to the registry only while no project has
    ''' supplied parameters. The file itself is not checked here; frmOption calls SetConnexion right
    ''' after this.
    ''' </summary>
    Friend Sub SetParameters(ByVal FileName As String)
        Me.mFileName = FileName
        If Not Me.IsParametersSaved Then
            Dim RegKey As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(DefinePlugin.RegKey, True)
            If RegKey Is Nothing Then
                ' OpenSubKey returns Nothing when the subkey is missing, so it is created on first
                ' save.
                RegKey = My.Computer.Registry.CurrentUser.CreateSubKey(DefinePlugin.RegKey)
            End If
            RegKey.SetValue("FileName", Me.mFileName)
            RegKey.Close()
            RegKey.Dispose()
        End If
        ' This is set even when the registry write was skipped.
        Me.mIsInitialized = True
    End Sub
#End Region

    ''' <summary>
    ''' Positionne la connexion à la DB par rapport à des paramètres enregistré dans un projet.
    ''' </summary>
    ''' <remarks></remarks>
#Region "Connexion"
    ''' <summary>
    ''' This overload always reports the error and throws. Callers must use the parameterless
    ''' overload or SetConnexionParameters.
    ''' </summary>
    Sub SetConnexion(ByVal FileNameFromProject As String) Implements ObvaNex.Library.IDefinePluginLibrary.SetConnexion
        Dim ExMe As New ExceptionTranslated(Library.Translation.Message._52101)
        Me.SendErr(ExMe)
        Throw ExMe
    End Sub

    ''' <summary>
    ''' Accepte ou non (exemple des dongles temporaire) de crée une connexion à un fichier de base de données avec les
    ''' paramètres passé.
    ''' Les paramètres sont retournés par GetParametersForProject.
    ''' </summary>
    ''' <param name="ParametersFromProject"></param>
    ''' <exception cref="Library.Translation._52125">Vous ne pouvez pas utiliser  ce projet, car celui-ci n'est pas <b> compatible </b> avec le nom de votre session !</exception>
    ''' <remarks></remarks>
    Public Sub SetConnexionParameters(ParametersFromProject As String) Implements ObvaNex.Library.IDefinePluginLibrary.SetConnexionParameters
        'Si le fichier n'a pas le même nom alors ne pas l'utiliser
        If Not File.Exists(ParametersFromProject) Then
            ' The error is raised to the host before throwing, so listeners see it even if the
            ' caller catches the exception.
            Dim ExMe As New ExceptionTranslated(Library.Translation.Message._52125, ParametersFromProject)
            Me.SendErr(ExMe)
            Throw ExMe
        End If
        'Sauvegarde du nom du fichier
        Me.mFileName = ParametersFromProject
        'Indique qu'il est bien paramétré pour ce projet
        Me.mIsParametred = True

        ' The path and the flag are already set before this call. If it throws, they stay set
        ' while mIsInitialized keeps its previous value.
        Me.SetConnexion()

        'S'il ne renvoi pas d'exception, alors cela signifie que l'on accepte l'utilisation de cette DB avec ces paramètres.
        Me.mIsInitialized = True

    End Sub

    ''' <summary>
    ''' IsOpened is cleared first, so any failure below leaves it False.
    ''' </summary>
    Sub SetConnexion() Implements ObvaNex.Library.IDefinePluginLibrary.SetConnexion
        Me.IsOpened = False 'Connexion à la DB
        Try
            ' The file is only opened and closed to prove it can be read. Its content is not
            ' parsed here.
            Using Str As New StreamReader(Me.mFileName, True)
                Str.Close()
            End Using
            ' These are fixed values, not taken from the file. With 6 decimals, a rate of 0.196 is
            ' kept as 0.196000.
            Me.mArroundPrice = 2
            Me.mArroundQuantity = 2
            Me.mArroundRate = 6
            Me.mSymbolePrice = "€"
            Me.IsOpened = True
        Catch ex As Exception
            Me.SendErr(ex)
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' The key argument is ignored. FormClosing cancels an OK whose file fails to open, so a True
    ''' result means SetConnexion succeeded.
    ''' </summary>
    Public Function ShowParameters(ByVal ProductKeyOrelseSerialDongle As String) As Boolean Implements ObvaNex.Library.IDefinePlugin.ShowParameters
        Using frmOpt As New frmOption(Me)
            Return frmOpt.ShowDialog = System.Windows.Forms.DialogResult.OK
        End Using
    End Function

    ''' <summary>
    ''' Vérifie que la DB n'a aucune erreur et demande à ces sources pour fonctionner correctement.
    ''' Il peut y avoir ajouter des outils de fix, compacter le fichier etc...
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub VerificationAndCompact() Implements ObvaNex.Library.IDefinePlugin.VerificationAndCompact
        'Rien à faire
    End Sub


    ''' <summary>
    ''' No file handle is held, so closing only clears the flag.
    ''' </summary>
    Public Sub Close() Implements ObvaNex.Library.IDefinePluginLibrary.Close
        Me.IsOpened = False
    End Sub

    'Gestion de la prise en charge d'envois d'erreurs par les librairies
    ''' <summary>
    ''' Envoi un message d'erreurs aux solutions passants par ObvaNex
    ''' </summary>
    ''' <param name="Message"></param>
    ''' <remarks></remarks>
    Public Event SendError(ByVal ErrorSource As String, ByVal Message As String) Implements ObvaNex.Library.IDefinePlugin.SendError
    Private ReadOnly NameOfAssembly As String
    ''' <summary>
    ''' Events are raised synchronously. When no handler is attached, nothing happens.
    ''' </summary>
    Friend Sub SendErr(ByVal Message As String)
        RaiseEvent SendError(NameOfAssembly, Message)
    End Sub
    ''' <summary>
    ''' Envoyer une erreur et un message d'erreur à ceux qui sont en male avec ce source.
    ''' </summary>
    ''' <param name="Ex">Exception d'erreurs</param>
    ''' <remarks></remarks>
    Public Event SendErrorEx(ByVal ErrorSource As String, ByRef Ex As Exception) Implements ObvaNex.Library.IDefinePlugin.SendErrorEx
    Friend Sub SendErr(ByRef Ex As Exception)
        RaiseEvent SendErrorEx(NameOfAssembly, Ex)
    End Sub


#End Region

#Region "Creation"

    ''' <summary>
    ''' Création d'une nouvelle base à des fins de test.
    ''' </summary>
    ''' <remarks></remarks>
    Sub CreateNewDatabase() Implements ObvaNex.Library.IDefinePluginLibrary.CreateNewDatabase
    End Sub

    ''' <summary>
    ''' Si TRUE, la création d'une nouvelle base est possible à partir des données de cette base.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property IsCanCreateNewDatabase() As Boolean Implements ObvaNex.Library.IDefinePluginLibrary.IsCanCreateNewDatabase
        Get
            Return False
        End Get
    End Property

#End Region

#Region "Implementation"

    ''' <summary>
    ''' Indique que le nom du fichier suffit pour paramétrer la connexion
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property ImportLinkAfterTable() As Boolean Implements ObvaNex.Library.IDefinePlugin.ImportLinkAfterTable
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Retour le nom du fichier
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetParametersForProject() As String Implements ObvaNex.Library.IDefinePluginLibrary.GetParametersForProject
        ' A project stores this path. SetConnexionParameters accepts it back and rejects it if the
        ' file no longer exists.
        Return Me.mFileName
    End Function

#End Region

End Class
