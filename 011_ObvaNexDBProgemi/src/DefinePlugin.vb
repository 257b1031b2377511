' Implements the host's plugin contract for a database held in a single file. The file path and a
' tab-separated list of "bordereaux" are kept under the current user's registry key: the
' constructor loads them, and SetParameters writes them back unless the path came from a project.
' SetConnexionParameters takes a path from a project, locks the parameters and calls SetConnexion,
' which only checks that the file can be opened before it sets the rounding digits, the price
' symbol and IsOpened. Errors go out through SendError or SendErrorEx and are then rethrown. A
' Dimensions object attaches itself to the public Dimensions field when it is initialized, and
' Dispose releases it.
Imports ObvaNex.Library
''' <summary>
''' Gére les paramètres de base de données
''' Il y a possibilité de faire des requétes
''' </summary>
Public Class DefinePlugin
    Implements ObvaNex.Library.IDefinePluginLibrary
    ''' <summary>
    ''' Mise à jour interne le 
    ''' </summary>
    Const mVersionLibrary As Integer = 3

    ''' <summary>
    ''' Set by Dimensions.Initializes to the instance being initialized; Dispose disposes it and
    ''' clears the field.
    ''' </summary>
    Public Dimensions As Dimensions = Nothing

    ''' <summary>
    ''' Est ouvert tous exceptions gérer sans vérification
    ''' </summary>
    Public IsOpened As Boolean = False

    'Gestion de la saisie des paramètres
    Dim mIsInitialized As Boolean = False

    ''' <summary>
    ''' Filled from the registry in New, or by SetParameters or SetConnexionParameters, and returned
    ''' unchanged by FileName and GetParametersForProject.
    ''' </summary>
    Dim mFileName As String = ""
    ''' <summary>
    ''' Starts as a one-element array holding an empty string, so Bordereaux returns an array until
    ''' SetParameters passes Nothing.
    ''' </summary>
    Dim mBordereaux() As String = {""}
    ''' <summary>
    ''' This and the next two rounding counts stay 0 until SetConnexion succeeds, which sets them to
    ''' 2, 2 and 6.
    ''' </summary>
    Dim mArroundPrice As Integer = 0
    Dim mArroundQuantity As Integer = 0
    Dim mArroundRate As Integer = 0
    Dim mSymbolePrice As String = ""
    ''' <summary>
    ''' Set by SetConnexionParameters; once True, SetParameters still updates the fields in memory
    ''' but no longer writes them to the registry.
    ''' </summary>
    Dim mIsParametred As Boolean = False

    ''' <summary>
    ''' Sender name passed with every SendError and SendErrorEx event: the assembly name, an
    ''' underscore, then its four-part version.
    ''' </summary>
    Private ReadOnly NameOfAssembly As String = System.Reflection.Assembly.GetExecutingAssembly.GetName.Name & "_" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString

    Const DefaultFileName As String = ""

    Public Event SendError(ByVal name As String, ByVal Message As String) Implements Library.IDefinePlugin.SendError
    Public Event SendErrorEx(ByVal name As String, ByRef Ex As System.Exception) Implements Library.IDefinePlugin.SendErrorEx

    ''' <summary>
    ''' Subkey opened under HKEY_CURRENT_USER, built from Generals.PathInRegistry plus the assembly
    ''' name; both New and SetParameters use it.
    ''' </summary>
    Public Shared ReadOnly RegKey As String = Generals.PathInRegistry & "\" & Reflection.Assembly.GetExecutingAssembly.GetName.Name

    ''' <summary>
    ''' Création de la class
    ''' </summary>
    Public Sub New()
        ' OpenSubKey returns Nothing when the subkey does not exist yet, for example before the
        ' first save, so the plugin then stays uninitialized with an empty file name.
        Using RegKeyRead As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(RegKey)
            If Not RegKeyRead Is Nothing Then
                mFileName = RegKeyRead.GetValue("FileName", "")
                ' Splitting on tabs undoes the Join in SetParameters; an empty stored value gives
                ' a one-element array holding an empty string, not an empty array.
                mBordereaux = Split(RegKeyRead.GetValue("Bordereaux", ""), vbTab)
                ' IsInitialized becomes True as soon as the key exists, even if the values inside
                ' it are empty.
                mIsInitialized = True
            Else
                mFileName = ""
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Fermeture de la class
    ''' </summary>
    Public Sub Dispose() Implements ObvaNex.Library.IDefinePlugin.Dispose
        If Not Dimensions Is Nothing Then
            Dimensions.Dispose()
            Dimensions = Nothing
        End If
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Est initialisé sans saisie
    ''' </summary>
    Public ReadOnly Property IsInitialized() As Boolean Implements Library.IDefinePlugin.IsInitialized
        Get
            Return mIsInitialized
        End Get
    End Property

    Public ReadOnly Property PathInRegistry() As String Implements Library.IDefinePlugin.PathInRegistry
        Get
            Return RegKey
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing for any index.
    ''' </summary>
    Public ReadOnly Property Connexion(ByVal Index As Integer) As Object Implements Library.IDefinePlugin.Connexion
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property Description() As String Implements Library.IDefinePlugin.Description
        Get
            Return "Connecteur pour les bases de données de Progemi©." & vbCrLf & "Progemi© est une marque déposé de ADR+©."
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements Library.IDefinePlugin.Name
        Get
            Return "Progemi"
        End Get
    End Property

    Public ReadOnly Property Version() As System.Version Implements Library.IDefinePlugin.Version
        Get
            Return System.Reflection.Assembly.GetExecutingAssembly.GetName().Version
        End Get
    End Property

    Public ReadOnly Property VersionLibrary() As Integer Implements Library.IDefinePlugin.VersionLibrary
        Get
            Return mVersionLibrary
        End Get
    End Property

    ''' <summary>
    ''' Retourne le logo
    ''' </summary>
    Public ReadOnly Property Logo() As System.Drawing.Image Implements Library.IDefinePlugin.Logo
        Get
            ' If saving the icon resource to a stream or decoding it again fails, the catch falls
            ' back to converting the icon directly with ToBitmap.
            Try
                Using ms As New IO.MemoryStream
                    My.Resources.progemi.Save(ms)
                    ms.Position = 0
                    Using img As System.Drawing.Image = System.Drawing.Image.FromStream(ms, True, True)
                        ' A new Bitmap is copied from the decoded image because both img and its
                        ' stream are disposed when the Using blocks end, and an image read from a
                        ' stream needs that stream to stay open.
                        Return New System.Drawing.Bitmap(img)
                    End Using
                End Using
            Catch ex As Exception
                Return My.Resources.progemi.ToBitmap
            End Try
        End Get
    End Property

    Public ReadOnly Property UseLibraryFormatIntoSaleEstimate() As Boolean Implements Library.IDefinePluginLibrary.UseLibraryFormatIntoSaleEstimate
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property FileName() As String Implements Library.IDefinePluginLibrary.FileName
        Get
            Return mFileName
        End Get
    End Property

    ''' <summary>
    ''' Not part of the interface; returns the stored array itself, so a caller that changes its
    ''' elements changes the plugin's state.
    ''' </summary>
    Public ReadOnly Property Bordereaux() As String()
        Get
            Return mBordereaux
        End Get
    End Property

    Public ReadOnly Property ArroundPrice() As Integer Implements Library.IDefinePlugin.ArroundPrice
        Get
            Return mArroundPrice
        End Get
    End Property

    Public ReadOnly Property ArroundQuantity() As Integer Implements Library.IDefinePlugin.ArroundQuantity
        Get
            Return mArroundQuantity
        End Get
    End Property

    Public ReadOnly Property ArroundRate() As Integer Implements Library.IDefinePlugin.ArroundRate
        Get
            Return mArroundRate
        End Get
    End Property

    Public ReadOnly Property SymbolePrice() As String Implements Library.IDefinePlugin.SymbolePrice
        Get
            Return mSymbolePrice
        End Get
    End Property

    Public ReadOnly Property IsMoved() As Boolean Implements ObvaNex.Library.IDefinePluginLibrary.IsMoved
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property IsMovable() As Boolean Implements ObvaNex.Library.IDefinePluginLibrary.IsMovable
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property IsParametersSavable() As Boolean Implements ObvaNex.Library.IDefinePluginLibrary.IsParametersSavable
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Les paramètres sont enregistrés et ne peuvent être modifiés
    ''' </summary>
    Public ReadOnly Property IsParametersSaved() As Boolean Implements ObvaNex.Library.IDefinePluginLibrary.IsParametersSaved
        Get
            Return mIsParametred
        End Get
    End Property

    ''' <summary>
    ''' Lecture seulement
    ''' </summary>
    Public ReadOnly Property [ReadOnly]() As Boolean Implements Library.IDefinePlugin.ReadOnly
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Empty, so ReadOnly keeps returning True whatever value is passed.
    ''' </summary>
    Public Sub SetReadOnly(ByVal value As Boolean) Implements ObvaNex.Library.IDefinePlugin.SetReadOnly

    End Sub

    ''' <summary>
    ''' Retourne True si on peut utiliser Multi-Thread
    ''' </summary>
    Public ReadOnly Property [MultiThread]() As Boolean Implements Library.IDefinePlugin.MultiThread
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Stores the values in memory first, then persists them only when the parameters did not come
    ''' from a project. For example, {"A","B"} is written as A, a tab, then B; Nothing or an empty
    ''' array is written as an empty string, which New reads back as {""}.
    ''' </summary>
    Friend Sub SetParameters(ByVal FileName As String, ByVal Bordereaux() As String)
        mFileName = FileName
        mBordereaux = Bordereaux
        If Not IsParametersSaved Then
            ' Opens the key for writing; CreateSubKey handles the first save, when the key does
            ' not exist yet.
            Dim RegKeyWrite As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(RegKey, True)
            If RegKeyWrite Is Nothing Then RegKeyWrite = My.Computer.Registry.CurrentUser.CreateSubKey(RegKey)
            RegKeyWrite.SetValue("FileName", mFileName)
            If mBordereaux Is Nothing OrElse mBordereaux.Length = 0 Then
                RegKeyWrite.SetValue("Bordereaux", "")
            Else
                RegKeyWrite.SetValue("Bordereaux", Join(mBordereaux, vbTab))
            End If
            RegKeyWrite.Close()
            RegKeyWrite.Dispose()
        End If
        ' Set even when the registry write was skipped.
        mIsInitialized = True
    End Sub

    ''' <summary>
    ''' Connexion via projet
    ''' </summary>
    Public Sub SetConnexion(ByVal FileNameFromProject As String) Implements Library.IDefinePluginLibrary.SetConnexion
        ' This overload reports NonDisponible_Dans_Plugin through SendErrorEx and then throws, so
        ' a connection from a project goes through SetConnexionParameters instead.
        Dim Ex As New ExceptionTranslated(Translation.Message.NonDisponible_Dans_Plugin)
        SendErr(Ex)
        Throw Ex
    End Sub

    Public Sub SetConnexionParameters(ByVal ParametersFromProject As String) Implements Library.IDefinePluginLibrary.SetConnexionParameters
        ' The project value is treated as a file path; a missing file is reported and thrown
        ' before any state changes.
        If Not System.IO.File.Exists(ParametersFromProject) Then
            Dim Ex As New ExceptionTranslated(Translation.Message.File_Not_Found, ParametersFromProject)
            SendErr(Ex)
            Throw Ex
        End If
        mFileName = ParametersFromProject
        ' Set before SetConnexion runs, so the path stays locked against registry writes even if
        ' the check below throws, while mIsInitialized is set only when that check succeeds.
        mIsParametred = True
        SetConnexion()
        mIsInitialized = True
    End Sub

    ''' <summary>
    ''' Connexion à l'ouverture
    ''' </summary>
    Public Sub SetConnexion() Implements Library.IDefinePluginLibrary.SetConnexion
        ' Reset first so that a failed check leaves IsOpened False.
        IsOpened = False
        Try
            ' Opening and closing a StreamReader only proves that the file exists and can be read;
            ' nothing is read from it. An empty path makes the constructor throw, which lands in
            ' the catch.
            Using fic As New IO.StreamReader(mFileName, True)
                fic.Close()
            End Using
            ' Fixed values, applied only after the file check passes: two decimals for price and
            ' quantity, six for rate.
            mArroundPrice = 2
            mArroundQuantity = 2
            mArroundRate = 6
            mSymbolePrice = "€"
            IsOpened = True
        Catch ex As Exception
            SendErr(ex)
            ' The exception has already been sent to listeners, but it is still thrown, so the
            ' caller must handle it too.
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' The product key argument is not used; frmOption receives this instance, and the result is
    ''' True only when the dialog closes with OK.
    ''' </summary>
    Public Function ShowParameters(ByVal ProductKeyOrelseSerialDongle As String) As Boolean Implements Library.IDefinePlugin.ShowParameters
        Using frm As New frmOption(Me)
            Return frm.ShowDialog = Windows.Forms.DialogResult.OK
        End Using
    End Function

    ''' <summary>
    ''' Rien n'est utilisé
    ''' </summary>
    Public Sub VerificationAndCompact() Implements Library.IDefinePluginLibrary.VerificationAndCompact

    End Sub

    ''' <summary>
    ''' La connexion ou base de donnée est fermé
    ''' </summary>
    Public Sub Close() Implements Library.IDefinePlugin.Close
        ' Only clears the flag; the Dimensions object stays attached until Dispose.
        IsOpened = False
    End Sub

    ''' <summary>
    ''' Envoie un message interne
    ''' </summary>
    Friend Sub SendErr(ByVal Message As String)
        ' Raised with the assembly-and-version name so listeners can tell which plugin sent the
        ' message.
        RaiseEvent SendError(NameOfAssembly, Message)
    End Sub

    ''' <summary>
    ''' Envoie un message interne
    ''' </summary>
    ''' <param name="Ex">Exception à transmetre</param>
    Friend Sub SendErr(ByRef Ex As Exception)
        ' ByRef matches the SendErrorEx event, which takes the exception by reference.
        RaiseEvent SendErrorEx(NameOfAssembly, Ex)
    End Sub

    Public Sub CreateNewDatabase() Implements ObvaNex.Library.IDefinePluginLibrary.CreateNewDatabase

    End Sub

    ''' <summary>
    ''' La base n'est pas une création de base
    ''' </summary>
    Public ReadOnly Property IsCanCreateNewDatabase() As Boolean Implements ObvaNex.Library.IDefinePluginLibrary.IsCanCreateNewDatabase
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Returns only the file path, the same value SetConnexionParameters expects back from a
    ''' project.
    ''' </summary>
    Public Function GetParametersForProject() As String Implements ObvaNex.Library.IDefinePluginLibrary.GetParametersForProject
        Return mFileName
    End Function

    Public ReadOnly Property ImportLinkAfterTable() As Boolean Implements ObvaNex.Library.IDefinePlugin.ImportLinkAfterTable
        Get
            Return False
        End Get
    End Property
End Class
