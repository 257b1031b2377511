Imports System
Imports System.Drawing
Imports System.Data
Imports System.Data.OleDb
Imports System.IO

Imports ObvaNex
Imports ObvaNex.Library
Imports ObvaNex.Library.Translation
Imports Microsoft.Win32

''' <summary>
''' Plug-in entry for a C.BATI database: a folder of dBASE files read through Jet OLE DB, whose path
''' is kept under the user's registry key in the value "Data".
''' </summary>
Public Class DefinePlugin
    Implements IDefinePluginLibrary

#Region " Lecture seul "
    Private mFolderDB As String = ""
    Private mConnexion As Common.DbConnection
    Private mArroundPrice As Integer = 0
    Private mArroundQuantity As Integer = 0
    Private mArroundRate As Integer = 0
    Private mSymbolePrice As String = ""
    Private mIsParametred As Boolean = False
    Public Dimensions As Dimensions = Nothing
#End Region

#Region " Constantes "
    Private Const mVersionLibrary As Integer = 3
#End Region

#Region " Déclaration des variables "
    Private mIsInitialized As Boolean = False

    ''' <summary>
    ''' Tags every error raised through SendError and SendErrorEx, as "Name_Version".
    ''' </summary>
    Private ReadOnly NameOfAssembly As String = System.Reflection.Assembly.GetExecutingAssembly.GetName.Name & "_" & _
                                                System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString

    Private Const DefaultFolderPath As String = "C:\CBATIDEM"

    ''' <summary>
    ''' Shared because frmOption also returns it as its own registry key.
    ''' </summary>
    Public Shared ReadOnly RegKey As String = Generals.PathInRegistry & "\" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Name
#End Region

    ''' <summary>
    ''' Création de la classe.<br/>
    ''' Le constructeur suppose que la classe est toujours exécuté dans le thread principal du processus.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        ' Opened read-only. When the key is absent the default folder is used and IsInitialized
        ' stays False until SetParameters or SetConnexionParameters runs.
        Using Cle As RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(RegKey)
            If Cle IsNot Nothing Then
                'Récupération des données : Chemin d'accès des données.
                mFolderDB = Cle.GetValue("Data", DefaultFolderPath)
                mIsInitialized = True
            Else
                mFolderDB = DefaultFolderPath
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Releases only the Dimensions registered by Dimensions.Initializes. The connection is
    ''' released by Close.
    ''' </summary>
    Public Sub Dispose() Implements IDefinePluginLibrary.Dispose
        If Me.Dimensions IsNot Nothing Then
            Me.Dimensions.Dispose()
            Me.Dimensions = Nothing
        End If
        GC.SuppressFinalize(Me)
    End Sub

#Region " Interface Publique "
#Region " IDefineLibrary "
    ''' <summary>
    ''' Permet de savoir si les paramètres de configuration sont sauvegardés.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property IsInitialized() As Boolean Implements IDefinePluginLibrary.IsInitialized
        Get
            Return mIsInitialized
        End Get
    End Property

    ''' <summary>
    ''' Représente l'élément que l'on souhaite avoir du registre parmis :<br/>
    ''' Common : Représente le chemin d'accès au registre contenant les données qui sont communes à toutes les applications de ObvaNex.<br/>
    ''' Specific : Représente le chemin d'accès au registre qui sont spécifiques à l'application.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property PathInRegistry() As String Implements IDefinePluginLibrary.PathInRegistry
        Get
            Return RegKey
        End Get
    End Property

    ''' <summary>
    ''' Représente la connexion au(x) module(s) des diverses librairies.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Connexion(ByVal Index As Integer) As Object Implements IDefinePluginLibrary.Connexion
        Get
            ' Index is ignored because there is a single connection. This is Nothing before
            ' SetConnexion and after Close.
            Return mConnexion
        End Get
    End Property

    ''' <summary>
    ''' Représente la description de la librairie.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Description() As String Implements IDefinePluginLibrary.Description
        Get
            Return "Connecteur pour les bases de données de C.BATI©." & vbCrLf & _
                   "C.BATI© est une marque déposé de FORMABAT©."
        End Get
    End Property

    ''' <summary>
    ''' Représente le nom de la libraire.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Name() As String Implements IDefinePluginLibrary.Name
        Get
            Return "C.BATI"
        End Get
    End Property

    ''' <summary>
    ''' Représente la version public de la libraire.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Version() As Version Implements IDefinePluginLibrary.Version
        Get
            Return System.Reflection.Assembly.GetExecutingAssembly.GetName.Version
        End Get
    End Property

    ''' <summary>
    ''' Représente la version d'interface avec le projet courant.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property VersionLibrary() As Integer Implements IDefinePluginLibrary.VersionLibrary
        Get
            Return mVersionLibrary
        End Get
    End Property

    ''' <summary>
    ''' Représente le logo de la librairie.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Logo() As System.Drawing.Image Implements IDefinePluginLibrary.Logo
        Get
            ' The icon resource is re-encoded through a memory stream. If that fails, its bitmap
            ' conversion is returned instead.
            Try
                Using Ms As New MemoryStream
                    My.Resources.Resources.CBATI.Save(Ms)
                    Ms.Position = 0
                    Using Img As Image = Image.FromStream(Ms, True, True)
                        Return New Bitmap(Img)
                    End Using
                End Using
            Catch ex As Exception
                Return My.Resources.Resources.CBATI.ToBitmap
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Représente le format à utiliser pour le devis estimatif pour cette libraire.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property UseLibraryFormatIntoSaleEstimate() As Boolean Implements IDefinePluginLibrary.UseLibraryFormatIntoSaleEstimate
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property FileName() As String Implements IDefinePluginLibrary.FileName
        Get
            Return mFolderDB
        End Get
    End Property

    Public ReadOnly Property ArroundPrice() As Integer Implements IDefinePluginLibrary.ArroundPrice
        Get
            ' Stays 0 until SetConnexion runs, like the other rounding values and the price
            ' symbol.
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

    Public ReadOnly Property SymbolePrice() As String Implements IDefinePluginLibrary.SymbolePrice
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
            ' True only once the folder has come from a project through SetConnexionParameters.
            Return mIsParametred
        End Get
    End Property

    Public ReadOnly Property [ReadOnly]() As Boolean Implements IDefinePluginLibrary.[ReadOnly]
        Get
            Return True
        End Get
    End Property

    Public Sub SetReadOnly(ByVal value As Boolean) Implements IDefinePluginLibrary.SetReadOnly
    End Sub

    ''' <summary>
    ''' Return if the Library is thread safe or multithread but NOT safe.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property MultiThread() As Boolean Implements IDefinePluginLibrary.MultiThread
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Définit les paramètres par défaut de connexion.<br/>
    ''' C'est le cas lorsqu'aucun paramètres n'est sauvegardés.<br/>
    ''' Cette fonction est appelée avant le formulaire de saisie de ces paramètres.
    ''' </summary>
    ''' <param name="FolderDB"></param>
    ''' <remarks></remarks>
    Friend Sub SetParameters(ByVal FolderDB As String)
        ' The folder is always taken, but it is written to the registry only when it did not come
        ' from a project. A project's folder therefore never replaces the user's stored one.
        mFolderDB = FolderDB
        If Not IsParametersSaved Then
            'Enregistrement du chemin d'accès aux données.
            Dim Cle As RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(RegKey, True)
            If Cle Is Nothing Then
                Cle = My.Computer.Registry.CurrentUser.CreateSubKey(RegKey)
            End If
            Cle.SetValue("Data", mFolderDB)
            Cle.Close()
            Cle.Dispose()
        End If
        mIsInitialized = True
    End Sub

    ''' <summary>
    ''' Pour la création d'une connexion à la base de données depuis un fichier de projet.
    ''' </summary>
    ''' <param name="FileNameFromProject"></param>
    ''' <remarks></remarks>
    Public Sub SetConnexion(ByVal FileNameFromProject As String) Implements IDefinePluginLibrary.SetConnexion
        ' A project file path is not accepted. The error goes to the host first and is then thrown
        ' to the caller.
        Dim tEx As New ExceptionTranslated(52101)
        SendErr(tEx)
        Throw tEx
    End Sub

    ''' <summary>
    ''' Pour la création d'une connexion à la base de données depuis une représentation sous forme de string des paramètres de connexions.
    ''' </summary>
    ''' <param name="ParametersFromProject"></param>
    ''' <remarks></remarks>
    Public Sub SetConnexionParameters(ByVal ParametersFromProject As String) Implements IDefinePluginLibrary.SetConnexionParameters
        ' The folder and the saved flag are set before connecting. If the connection fails they
        ' stay set, but IsInitialized keeps its previous value.
        mFolderDB = ParametersFromProject
        mIsParametred = True
        SetConnexion()
        mIsInitialized = True
    End Sub

    ''' <summary>
    ''' Créer la connexion à la base de données.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub SetConnexion() Implements IDefinePluginLibrary.SetConnexion
        ' Any open connection is closed first, so only one connection is ever held.
        If mConnexion IsNot Nothing Then
            Me.Close()
        End If
        ' If this throws, mConnexion stays Nothing from Close, and the rounding values and symbol
        ' keep their previous values.
        mConnexion = CreateConnexion(mFolderDB)
        ' Fixed for this database and not read from the data.
        mArroundPrice = 2
        mArroundQuantity = 2
        mArroundRate = 6
        mSymbolePrice = "€"
    End Sub

    Friend Function CreateConnexion(ByVal tFolderDB As String) As OleDbConnection
        Try
            ' With the dBASE IV extended property, Data Source is a folder and each .dbf file in
            ' it is a table. The Jet 4.0 provider exists only for 32-bit processes.
            CreateConnexion = New OleDbConnection("Provider='Microsoft.Jet.OLEDB.4.0';Persist Security Info=False;Data Source=" & SQL.GetStringForDB(tFolderDB) & ";Extended Properties='dBASE IV';")
            CreateConnexion.Open()
        Catch ex As Exception
            ' The host is notified before the exception reaches the caller.
            SendErr(ex)
            CreateConnexion = Nothing
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Affiche le formulaire de saisie des paramètres de connexion de la librairie.
    ''' </summary>
    ''' <param name="ProductKeyOrelseSerialDongle">Code unique permettant de tester si oui ou non les paramètres sont modifiables (format = Nothing (en fonction de la librairie, renvoyer "")).</param>
    ''' <returns>True si les paramètres sont sauvegardés, sinon False.</returns>
    ''' <remarks></remarks>
    Public Function ShowParameters(ByVal ProductKeyOrelseSerialDongle As String) As Boolean Implements IDefinePluginLibrary.ShowParameters
        Using tFrm As New frmOption(Me)
            ' True only when the dialog closes with OK, which needs the connection to open.
            Return tFrm.ShowDialog = Windows.Forms.DialogResult.OK
        End Using
    End Function

    ''' <summary>
    ''' Pour la vérification et le compactage de la base de données.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub VerificationAndCompact() Implements IDefinePluginLibrary.VerificationAndCompact

    End Sub

    Public Sub Close() Implements IDefinePluginLibrary.Close
        ' Lets Close be called with no connection open. Any error is skipped, and mConnexion
        ' always ends as Nothing.
        On Error Resume Next

        mConnexion.Close()
        mConnexion.Dispose()
        mConnexion = Nothing
    End Sub

    Friend Sub SendErr(ByVal Message As String)
        RaiseEvent SendError(NameOfAssembly, Message)
    End Sub

    Friend Sub SendErr(ByRef Ex As Exception)
        RaiseEvent SendErrorEx(NameOfAssembly, Ex)
    End Sub

    Public Sub CreateNewDatabase() Implements IDefinePluginLibrary.CreateNewDatabase
        'Normalement jamais appelé.
    End Sub

    Public ReadOnly Property IsCanCreateNewDatabase() As Boolean Implements IDefinePluginLibrary.IsCanCreateNewDatabase
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Récupére la string de connexion de la base de données à sauvegarder dans le projet.<br/>
    ''' Les paramètres de connexion sont traitées par la librairie.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetParametersForProject() As String Implements IDefinePluginLibrary.GetParametersForProject
        ' Only the folder path is stored in the project. SetConnexionParameters reads back exactly
        ' this string.
        Return mFolderDB
    End Function

#Region " Advanced "
    Public ReadOnly Property ImportLinkAfterTable() As Boolean Implements IDefinePluginLibrary.ImportLinkAfterTable
        Get
            Return False
        End Get
    End Property
#End Region

#Region " SQLNetOleDbInterface "
#End Region
#End Region
#End Region

#Region " Déclaration des EVENTS "
    Public Event SendError(ByVal SendBy As String, ByVal Message As String) Implements IDefinePluginLibrary.SendError

    Public Event SendErrorEx(ByVal SendBy As String, ByRef Ex As System.Exception) Implements IDefinePluginLibrary.SendErrorEx
#End Region
End Class
