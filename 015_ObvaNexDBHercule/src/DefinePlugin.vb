Imports System.IO
Imports System.Security.Cryptography
Imports ObvaNex.Library
Imports FirebirdSql.Data.FirebirdClient
Imports System.Drawing

''' <summary>
''' Connector that exposes a Firebird database to the host through IDefinePluginLibrary. Settings
''' come from the registry (constructor), from the options dialog (SetParameters) or from a project
''' string (SetConnexionParameters), and SetConnexion turns the current settings into one open
''' FbConnection.
''' </summary>
Public Class DefinePlugin : Implements ObvaNex.Library.IDefinePluginLibrary

    ''' <summary>
    ''' Key and IV shared by CryptePWD and UnCryptePWD. Both methods must use the same pair, and the
    ''' lengths (32 and 16 bytes) must be ones RijndaelManaged accepts, or CreateEncryptor and
    ''' CreateDecryptor throw.
    ''' </summary>
    Private MPEncryptionPWD() As Byte = {&H0, &H0, &H0, &H0, &H0, _
                           &H0, &H0, &H0, _
                           &H0, &H0, &H0, &H0, _
                           &H0, &H0, &H0, &H0, _
                           &H0, &H0, &H0, &H0, _
                           &H0, &H0, &H0, &H0, _
                           &H0, &H0, &H0, &H0, _
                           &H0, &H0, &H0, &H0}
    Private IVEncryptionPWD() As Byte = {&H0, _
                       &H0, &H0, &H0, _
                       &H0, &H0, &H0, &H0, _
                       &H0, &H0, &H0, &H0, _
                       &H0, &H0, &H0, &H0}

    Private mFileName As String

    Private mDataSource As String = "localhost"
    Private mPort As Integer = 3050
    Private mUID As String = ""
    ''' <summary>
    ''' Holds the password in the Base64 form produced by CryptePWD, because CreateConnexion
    ''' decrypts it before use.
    ''' </summary>
    Private mPWD As String
    ''' <summary>
    ''' The single connection returned by Connexion; it is Nothing until SetConnexion succeeds and
    ''' again after Close.
    ''' </summary>
    Private mConnexion As FbConnection
    ''' <summary>
    ''' The Arround values and mSymbolePrice stay 0 and empty until SetConnexion assigns them.
    ''' </summary>
    Private mArroundPrice As Integer = 0
    Private mArroundQuantity As Integer = 0
    Private mArroundRate As Integer = 0
    Private mSymbolePrice As String = ""

    ''' <summary>
    ''' Set once a project has supplied the parameters; while it is True, SetParameters stops
    ''' writing them to the registry.
    ''' </summary>
    Private mIsParametred As Boolean = False


    Private Const mVersionLibrary As Int32 = 3

    ''' <summary>
    ''' Assigned by Dimensions.Initializes and disposed together with this instance.
    ''' </summary>
    Public Dimensions As Dimensions = Nothing

    ''' <summary>
    ''' True once settings have come from the registry, the dialog or a project string; it does not
    ''' mean a connection is open.
    ''' </summary>
    Private mIsInitialized As Boolean = False

    ''' <summary>
    ''' Tag sent with every error event: the assembly name, an underscore, then the full version
    ''' string.
    ''' </summary>
    Private ReadOnly NameOfAssembly As String = System.Reflection.Assembly.GetExecutingAssembly.GetName.Name & "_" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString

    Private Const DefaultFileName As String = ""

    ''' <summary>
    ''' Subkey under HKEY_CURRENT_USER where the constructor reads the connection settings and
    ''' SetParameters writes them.
    ''' </summary>
    Public Shared ReadOnly RegKey As String = Generals.PathInRegistry & "\" & Reflection.Assembly.GetExecutingAssembly.GetName.Name

    Public Event SendError As IDefinePlugin.SendErrorEventHandler Implements IDefinePlugin.SendError

    Public Event SendErrorEx As IDefinePlugin.SendErrorExEventHandler Implements IDefinePlugin.SendErrorEx

    ''' <summary>
    ''' Loads the saved settings; each missing value falls back to the field's current default, and
    ''' Port is converted implicitly from the stored object. Without the key, the password becomes
    ''' the encrypted form of an empty string and IsInitialized stays False.
    ''' </summary>
    Public Sub New()
        Dim RegKeyBase As Microsoft.Win32.RegistryKey
        RegKeyBase = My.Computer.Registry.CurrentUser.OpenSubKey(DefinePlugin.RegKey)
        Try
            If Not RegKeyBase Is Nothing Then
                mFileName = RegKeyBase.GetValue("FileName", DefaultFileName)
                mDataSource = RegKeyBase.GetValue("DataSource", mDataSource)
                mPort = RegKeyBase.GetValue("Port", mPort)
                mUID = RegKeyBase.GetValue("UID", mUID)
                mPWD = RegKeyBase.GetValue("PWD", mPWD)
                mIsInitialized = True
            Else
                mFileName = DefaultFileName
                mPWD = CryptePWD("")

            End If
        Finally
            ' The key is released in every case, including when a conversion above throws.
            If Not RegKeyBase Is Nothing Then RegKeyBase.Dispose()
        End Try
    End Sub


    ''' <summary>
    ''' Closes the connection first, then disposes the Dimensions object linked by
    ''' Dimensions.Initializes and clears the reference so a second call skips it.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose

        Me.Close()
        If Not (Me.Dimensions Is Nothing) Then
            Me.Dimensions.Dispose()
            Me.Dimensions = Nothing
        End If
        GC.SuppressFinalize(Me)

    End Sub

#Region "Propriétés associés aux connexion avec la base de donnée Firebird"

#Region "Propriétés de Base"

    Public ReadOnly Property IsInitialized() As Boolean Implements IDefinePlugin.IsInitialized
        Get
            Return mIsInitialized
        End Get
    End Property


    Public ReadOnly Property PathInRegistry() As String Implements IDefinePlugin.PathInRegistry
        Get
            Return DefinePlugin.RegKey
        End Get
    End Property

    ''' <summary>
    ''' Index is ignored because there is only one connection; the result is Nothing before
    ''' SetConnexion and after Close.
    ''' </summary>
    Public ReadOnly Property Connexion(ByVal Index As Integer) As Object Implements IDefinePlugin.Connexion
        Get
            Return mConnexion
        End Get
    End Property

    Public ReadOnly Property Description() As String Implements IDefinePluginLibrary.Description
        Get
            Return "Connecteur pour les bases de données de Hercule©." & vbNewLine & _
            "Hercule© est une marque déposé de AST Groupe©."
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements IDefinePluginLibrary.Name
        Get
            Return "Hercule"
        End Get
    End Property

    Public ReadOnly Property Version() As System.Version Implements IDefinePluginLibrary.Version
        Get
            Return System.Reflection.Assembly.GetExecutingAssembly.GetName.Version
        End Get
    End Property

    Public ReadOnly Property VersionLibrary() As Integer Implements IDefinePluginLibrary.VersionLibrary
        Get
            Return mVersionLibrary
        End Get
    End Property


    Public ReadOnly Property Logo() As System.Drawing.Image Implements IDefinePluginLibrary.Logo
        Get
            Try
                ' The icon resource is re-encoded into a stream and copied into a new Bitmap, so
                ' the returned image no longer depends on the stream disposed on exit. If any step
                ' throws, a direct conversion of the icon is returned instead.
                Using ImageMemory As New System.IO.MemoryStream
                    My.Resources.hercule.Save(ImageMemory)
                    ImageMemory.Position = 0
                    Using Img As System.Drawing.Image = System.Drawing.Image.FromStream(ImageMemory, True, True)
                        Return New System.Drawing.Bitmap(Img)
                    End Using
                End Using
            Catch ex As Exception
                Return My.Resources.hercule.ToBitmap
            End Try
        End Get
    End Property

    Public ReadOnly Property UseLibraryFormatIntoSaleEstimate() As Boolean Implements ObvaNex.Library.IDefinePluginLibrary.UseLibraryFormatIntoSaleEstimate
        Get
            Return True
        End Get
    End Property

#End Region

#Region "Gestion des Paramètres"

    Public ReadOnly Property FileName() As String Implements IDefinePlugin.FileName
        Get
            Return mFileName

        End Get
    End Property

    Public ReadOnly Property ArroundPrice() As Integer Implements IDefinePlugin.ArroundPrice
        Get
            Return Me.mArroundPrice
        End Get
    End Property

    Public ReadOnly Property ArroundQuantity() As Integer Implements IDefinePlugin.ArroundQuantity
        Get
            Return Me.mArroundQuantity
        End Get
    End Property

    Public ReadOnly Property ArroundRate() As Integer Implements IDefinePlugin.ArroundRate
        Get
            Return Me.mArroundRate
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


#End Region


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

    Public Sub SetReadOnly(ByVal value As Boolean) Implements IDefinePlugin.SetReadOnly
    End Sub

    Public ReadOnly Property MultiThread() As Boolean Implements IDefinePlugin.MultiThread
        Get
            Return True
        End Get
    End Property

#Region "Propriétés de Connexion"

    ''' <summary>
    ''' Stores settings from the options dialog and, unless a project has already supplied them,
    ''' saves all five to the registry, creating the subkey on first use. PWD is stored as given and
    ''' later decrypted by CreateConnexion, so callers must pass the output of CryptePWD.
    ''' </summary>
    Friend Sub SetParameters(ByVal FileName As String, ByVal DataSource As String, ByVal Port As Integer, ByVal UID As String, ByVal PWD As String)
        mFileName = FileName
        mDataSource = DataSource
        mPort = Port
        mUID = UID
        mPWD = PWD
        If Not Me.IsParametersSaved Then
            Dim RegKeyBase As Microsoft.Win32.RegistryKey
            RegKeyBase = My.Computer.Registry.CurrentUser.OpenSubKey(DefinePlugin.RegKey, True)
            If RegKeyBase Is Nothing Then
                RegKeyBase = My.Computer.Registry.CurrentUser.CreateSubKey(DefinePlugin.RegKey)
            End If
            RegKeyBase.SetValue("FileName", mFileName)
            RegKeyBase.SetValue("DataSource", mDataSource)
            RegKeyBase.SetValue("Port", mPort)
            RegKeyBase.SetValue("UID", mUID)
            RegKeyBase.SetValue("PWD", mPWD)
            RegKeyBase.Close()
            RegKeyBase.Dispose()
        End If
        mIsInitialized = True
    End Sub

    ''' <summary>
    ''' Loading by file name is refused: each call raises SendErrorEx with the translated message
    ''' and then throws that same exception.
    ''' </summary>
    Public Sub SetConnexion(ByVal FileNameFromProject As String) Implements IDefinePluginLibrary.SetConnexion
        Dim Ex As New ExceptionTranslated(Translation.Message.Hercule_ImpossibleToLoadFile)
        Me.SendErr(Ex)
        Throw Ex
    End Sub


    ''' <summary>
    ''' Expects the tab-separated string from GetParametersForProject, in the same order: file, data
    ''' source, port, user, encrypted password. For example
    ''' "base.fdb&lt;TAB&gt;localhost&lt;TAB&gt;3050&lt;TAB&gt;user&lt;TAB&gt;cipher" gives port
    ''' 3050. Fewer than five fields throws IndexOutOfRangeException, and a non-numeric port throws
    ''' on conversion.
    ''' </summary>
    Public Sub SetConnexionParameters(ByVal ParametersFromProject As String) Implements IDefinePluginLibrary.SetConnexionParameters
        Dim Temp As String() = Split(ParametersFromProject, vbTab)
        mFileName = Temp(0)
        mDataSource = Temp(1)
        mPort = Temp(2)
        mUID = Temp(3)
        mPWD = Temp(4)
        ' The flag is set before connecting, so even if SetConnexion throws, later SetParameters
        ' calls stop writing to the registry while mIsInitialized is left unchanged.
        mIsParametred = True
        SetConnexion()
        mIsInitialized = True

    End Sub

    ''' <summary>
    ''' Replaces any open connection with a new one built from the current fields, then sets
    ''' ArroundPrice and ArroundQuantity to 2, ArroundRate to 6 and the symbol to the euro sign. If
    ''' opening fails, the old connection is already closed, the exception propagates and these
    ''' values keep their earlier state.
    ''' </summary>
    Public Sub SetConnexion() Implements IDefinePluginLibrary.SetConnexion
        If Not Me.mConnexion Is Nothing Then Me.Close()
        mConnexion = CreateConnexion(mFileName, mDataSource, mPort, mUID, mPWD)
        mArroundPrice = 2
        mArroundQuantity = 2
        mArroundRate = 6
        mSymbolePrice = "€"

    End Sub

    ''' <summary>
    ''' With a user name, the stored password is decrypted before use; with an empty user name,
    ''' fixed built-in administrator credentials are used instead. The connection is opened here, so
    ''' a bad path, host or credential surfaces as an exception that is reported through SendErrorEx
    ''' before being rethrown.
    ''' </summary>
    Friend Function CreateConnexion(ByVal ThisFile As String, ByVal tDataSource As String, ByVal tPort As String, ByVal tUID As String, ByVal tPWD As String) As FbConnection
        Try

            Dim ThisConnexion As FbConnection

            If tUID.Length > 0 Then
                ThisConnexion = New FbConnection(BuildConnexionString(tUID, UnCryptePWD(tPWD), ThisFile, tDataSource, tPort))

            Else
                ThisConnexion = New FbConnection(BuildConnexionString("SYSDBA", "masterkey", ThisFile, tDataSource, tPort))
            End If
            ThisConnexion.Open()
            Return ThisConnexion

        Catch ex As Exception
            Me.SendErr(ex)
            CreateConnexion = Nothing
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' The fixed options are parsed first, and the five properties set afterwards override any key
    ''' of the same name. CInt turns "3050" into 3050 and throws on a port that is not numeric.
    ''' </summary>
    Private Function BuildConnexionString(ByVal tUser As String, ByVal tPassword As String, ByVal ThisFile As String, ByVal tDataSource As String, ByVal tPort As String) As String
        Dim Builder As New FbConnectionStringBuilder("Dialect=3;Charset=NONE;Role=" & _
                                             ";Connection lifetime=15;Pooling=true;MinPoolSize=0;MaxPoolSize=50" & _
                                             ";Packet Size=8192;ServerType=0")
        Builder.UserID = tUser
        Builder.Password = tPassword
        Builder.Database = ThisFile
        Builder.DataSource = tDataSource
        Builder.Port = CInt(tPort)
        Return Builder.ConnectionString
    End Function

    ''' <summary>
    ''' Opens the options dialog bound to this instance and returns True only when it closes with
    ''' OK.
    ''' </summary>
    Public Function ShowParameters(ByVal ProductKeyOrelseSerialDongle As String) As Boolean Implements IDefinePlugin.ShowParameters
        Using Dim_Parametres As New frmOption(Me)

            Return Dim_Parametres.ShowDialog = Windows.Forms.DialogResult.OK
        End Using
    End Function

    Public Sub VerificationAndCompact() Implements IDefinePlugin.VerificationAndCompact
    End Sub


    ''' <summary>
    ''' On Error Resume Next skips each failing step, so a call with no connection still leaves
    ''' mConnexion set to Nothing.
    ''' </summary>
    Public Sub Close() Implements IDefinePlugin.Close
        On Error Resume Next
        mConnexion.Close()
        mConnexion.Dispose()
        mConnexion = Nothing
    End Sub

#End Region

#Region "Gestion des erreurs"


    ''' <summary>
    ''' Both overloads tag the error with NameOfAssembly; if no listener is attached, raising the
    ''' event does nothing.
    ''' </summary>
    Friend Overloads Sub SendErr(ByVal Message As String)
        RaiseEvent SendError(NameOfAssembly, Message)
    End Sub

    Friend Overloads Sub SendErr(ByRef Ex As System.Exception)
        RaiseEvent SendErrorEx(NameOfAssembly, Ex)
    End Sub

#End Region

#Region "Gestion des Mots de Passes"

    ''' <summary>
    ''' Encrypts with Rijndael using the class key and IV, writes the text through a StreamWriter
    ''' (UTF-8) and returns the ciphertext as Base64. On any failure it shows a message box and
    ''' returns an empty string.
    ''' </summary>
    Friend Function CryptePWD(ByVal Texte As String) As String
        Dim ms As New MemoryStream()
        Try
            Dim aes As New RijndaelManaged()
            Dim cs As New CryptoStream(ms, _
               aes.CreateEncryptor(MPEncryptionPWD, IVEncryptionPWD), _
               CryptoStreamMode.Write)

            Dim sw As New StreamWriter(cs)
            sw.Write(Texte)
            ' Closing the writer flushes the final padded block through the CryptoStream; reading
            ' ms before this point would lose that block.
            sw.Close()
            cs.Close()
            CryptePWD = Convert.ToBase64String(ms.ToArray())
        Catch ex As Exception
            MsgBox(ex.Message)
            CryptePWD = ""
        End Try
    End Function
    ''' <summary>
    ''' Reverses CryptePWD: decodes the Base64, decrypts with the same key and IV, reads all the
    ''' text and trims surrounding whitespace. Text that is not valid Base64 or was not produced by
    ''' CryptePWD shows a message box and yields an empty string, which CreateConnexion then sends
    ''' as the password.
    ''' </summary>
    Friend Function UnCryptePWD(ByVal Texte As String) As String
        Try
            Dim buffer As Byte() = Convert.FromBase64String(Texte)

            Dim ms As New MemoryStream(buffer)
            Dim aes As New RijndaelManaged()
            Dim cs As New CryptoStream(ms, _
                aes.CreateDecryptor(MPEncryptionPWD, IVEncryptionPWD), _
                CryptoStreamMode.Read)

            Dim sr As New StreamReader(cs)
            Dim decryptedText As String = sr.ReadToEnd()
            decryptedText.ToString()
            sr.Close()
            UnCryptePWD = decryptedText.Trim
        Catch ex As Exception
            MsgBox(ex.Message)
            UnCryptePWD = ""
        End Try
    End Function

#End Region

#End Region

#Region "Propriétés associés à la CADter©"

#Region "Chemin des Données de Hercule©"

    ''' <summary>
    ''' Chemin des Données de Hercule©
    ''' </summary>
    Public ReadOnly Property DataSource() As String
        Get
            Return mDataSource
        End Get
    End Property
    Public ReadOnly Property Port() As Integer
        Get
            Return mPort
        End Get
    End Property
    Public ReadOnly Property UID() As String
        Get
            Return mUID
        End Get
    End Property
    ''' <summary>
    ''' Returns the stored encrypted text, not the clear password.
    ''' </summary>
    Public ReadOnly Property PWD() As String
        Get
            Return mPWD
        End Get
    End Property

#End Region

#End Region

#Region "Gestion des Projets"

    Sub CreateNewDatabase() Implements ObvaNex.Library.IDefinePluginLibrary.CreateNewDatabase
    End Sub

    Public ReadOnly Property IsCanCreateNewDatabase() As Boolean Implements ObvaNex.Library.IDefinePluginLibrary.IsCanCreateNewDatabase
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Produces the string that SetConnexionParameters parses, so the field order must stay
    ''' identical in both places. The password stays encrypted and the port is written as decimal
    ''' text. A tab inside any value would shift every later field when the string is split.
    ''' </summary>
    Public Function GetParametersForProject() As String Implements ObvaNex.Library.IDefinePluginLibrary.GetParametersForProject
        Dim Infos As New List(Of String)
        Infos.Add(mFileName)
        Infos.Add(mDataSource)
        Infos.Add(mPort)
        Infos.Add(mUID)
        Infos.Add(mPWD)
        Return Join(Infos.ToArray, vbTab)

    End Function


    Public ReadOnly Property ImportLinkAfterTable() As Boolean Implements ObvaNex.Library.IDefinePlugin.ImportLinkAfterTable
        Get
            Return False
        End Get
    End Property

#End Region


End Class
