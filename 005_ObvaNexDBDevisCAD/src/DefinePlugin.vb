Imports System.Data
Imports System.Data.Common
Imports System.IO
Imports System.Data.OleDb
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Windows.Forms
Imports Microsoft.Win32

Imports ObvaNex.Library
Imports ObvaNex.Library.Generals

Imports ObvaNex.Materials
Imports ObvaNex.Materials.Library

''' <summary>
''' Manages one database connection for the plugin, either to an OLE DB file database or to a SQL
''' Server database. Settings come from the current user's registry in the constructor, from a
''' tab-separated project string, or from SetACCESS and SetSQL. Every connect path goes through
''' SetConnexionPlug, which opens the connection and asks for credentials on one specific OLE DB
''' error. It then checks the schema version, upgrades older databases step by step, and finally
''' reads four display parameters into fields. After an upgrade it throws ExceptionTranslated with
''' message 0; each caller catches that ID, waits one second and connects once more, so the second
''' pass meets the upgraded schema. GetCommand and GetAdapter hand out provider-specific objects
''' bound to the current connection.
''' </summary>
Public Class DefinePlugin
    Implements IDefinePluginLibrary

    ''' <summary>
    ''' The single live connection used by GetCommand, GetAdapter, VerificationAndCompact and Close.
    ''' It is replaced as a whole on each reconnect and is Nothing before the first success or after
    ''' Close.
    ''' </summary>
    Private mConnexion As DbConnection
    ''' <summary>
    ''' These four values are filled from rows of the Parameters table at the end of
    ''' SetConnexionPlug. They keep their defaults of 0 or empty until a connection has passed the
    ''' version check.
    ''' </summary>
    Private mArroundPrice As Integer = 0
    Private mArroundQuantity As Integer = 0
    Private mArroundRate As Integer = 0
    Private mSymbolePrice As String = ""

    ''' <summary>
    ''' Set only by SetConnexion(FileNameFromProject), when a project points the plugin at its own
    ''' file, and reported through IsMoved.
    ''' </summary>
    Private mIsMoved As Boolean = False

    ''' <summary>
    ''' Set by SetConnexionParameters. Once it is true, SetACCESS and SetSQL stop writing their
    ''' values to the registry, so parameters supplied by a project do not overwrite the user's
    ''' stored defaults.
    ''' </summary>
    Private mIsParametred As Boolean = False

    ''' <summary>
    ''' The schema version this code expects. SetConnexionPlug compares the highest Number in the
    ''' Version table with it and runs conversions until the stored version is no longer lower.
    ''' </summary>
    Private Const mVersionLibrary As Integer = 37

    'Variables pour la connexion à la base de données
    Public TypeQuerySQL As TypeQuerySQL = Nothing
    ''' <summary>
    ''' Path of the file database. Its stored default is the LISTBASE value under the
    ''' Materials_Class key, not under this plugin's own key.
    ''' </summary>
    Private mFileName As String = ""
    Private mSecurityFile As String = ""
    Private mServer As String = ""
    Private mDatabase As String = ""

    Private mUserName As String = ""
    Private mPWD As String = ""

    ''' <summary>
    ''' Key and IV for the Rijndael cipher in GetCryptedValue and GetUnCryptedValue. The 32 bytes
    ''' select a 256-bit key and the 16 bytes match the 128-bit block. Changing either makes every
    ''' stored PWD unreadable, and those values then decrypt to an empty string.
    ''' </summary>
    Private MPEncryption() As Byte = {0, 0, 0, 0, 0, 0, 0, 0, _
                               0, 0, 0, 0, 0, 0, 0, 0, _
                               0, 0, 0, 0, 0, 0, 0, 0, _
                               0, 0, 0, 0, 0, 0, 0, 0}
    Private IVEncryption() As Byte = {0, 0, 0, 0, 0, 0, 0, 0, _
                           0, 0, 0, 0, 0, 0, 0, 0}

    ''' <summary>
    ''' True once this plugin's registry key existed at construction, or once any of the Set methods
    ''' has connected successfully.
    ''' </summary>
    Private mIsInitialized As Boolean = False
    ''' <summary>
    ''' Read by SetConnexionPlug to pick the OLE DB share or read mode, and to refuse a schema
    ''' conversion on a read-only connection.
    ''' </summary>
    Private mReadOnly As Boolean = False

    Private mUseOutlook As Boolean = False
    Private mRememberPWD As Boolean = False

    Private mUseCodeFormatOfLibrary As Boolean = False

    ''' <summary>
    ''' Assembly name and version joined by an underscore, sent as the library name with every
    ''' SendError and SendErrorEx event.
    ''' </summary>
    Private ReadOnly NameOfAssembly As String = Assembly.GetExecutingAssembly.GetName.Name & "_" & Assembly.GetExecutingAssembly.GetName.Version.ToString

    ''' <summary>
    ''' Fallback file path under the application folder, used when no LISTBASE value is stored.
    ''' </summary>
    Private Shared ReadOnly DefaultFileName As String = My.Application.Info.DirectoryPath & "\" & Translator.Translate(222) & "\list\LIST.mdb"
    ''' <summary>
    ''' This plugin's own registry key: a subkey of the shared registry path, named after the
    ''' assembly.
    ''' </summary>
    Public Shared ReadOnly RegKey As String = Library.Generals.PathInRegistry & "\" & Assembly.GetExecutingAssembly.GetName.Name

    Public Sub New()

        ' LISTBASE is read from the shared Materials_Class key. A missing key and a missing value
        ' both fall back to DefaultFileName.
        Using tKey As RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(Materials_Class.RegKey)
            If tKey IsNot Nothing Then
                mFileName = CStr(tKey.GetValue("LISTBASE", DefaultFileName))
            Else
                mFileName = DefaultFileName
            End If
        End Using

        ' The remaining settings are loaded, and IsInitialized is set, only when this plugin's key
        ' exists. Without the key, the fields keep their defaults until one of the Set methods
        ' connects.
        Using tKey As RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(Me.RegKey)
            If tKey IsNot Nothing Then
                ' A key without an ACCESS value defaults to True and so selects OLE DB. IIf
                ' returns an Object, which is converted back to the enum on assignment.
                TypeQuerySQL = IIf(CBool(tKey.GetValue("ACCESS", True)), Library.TypeQuerySQL.OLEDB, Library.TypeQuerySQL.SQL)
                mSecurityFile = CStr(tKey.GetValue("SECURITYFILE", ""))
                mServer = CStr(tKey.GetValue("Server", ""))
                mDatabase = CStr(tKey.GetValue("Database", ""))
                mUserName = CStr(tKey.GetValue("UserName", ""))
                Dim tPWD As String = CStr(tKey.GetValue("PWD", ""))
                ' An empty PWD value skips decryption. A value that cannot be decrypted also ends
                ' up empty, because GetUnCryptedValue returns an empty string on any error.
                If tPWD.Length > 0 Then
                    mPWD = Me.GetUnCryptedValue(tPWD)
                Else
                    mPWD = ""
                End If

                mUseOutlook = CBool(tKey.GetValue("UseOutlook", False))

                mRememberPWD = CBool(tKey.GetValue("RememberPWD", False))
                mUseCodeFormatOfLibrary = CBool(tKey.GetValue("UseCodeFormatOfLibrary", False))

                Me.mIsInitialized = True
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Errors raised while closing are swallowed, so the connection is still disposed and cleared
    ''' whatever state it was in.
    ''' </summary>
    Public Sub Dispose() Implements IDefinePluginLibrary.Dispose
        If Me.mConnexion Is Nothing = False Then
            Try
                mConnexion.Close()
            Catch ex As Exception

            End Try
            mConnexion.Dispose()
            mConnexion = Nothing
        End If
        GC.SuppressFinalize(Me)
    End Sub

    Public ReadOnly Property IsInitialized() As Boolean Implements IDefinePluginLibrary.IsInitialized
        Get
            Return mIsInitialized
        End Get
    End Property

    Public ReadOnly Property PathInRegistry() As String Implements IDefinePluginLibrary.PathInRegistry
        Get
            Return RegKey
        End Get
    End Property

    ''' <summary>
    ''' Index is not used; every index returns the same connection object, which may be Nothing.
    ''' </summary>
    Public ReadOnly Property Connexion(ByVal Index As Integer) As Object Implements IDefinePluginLibrary.Connexion
        Get
            Return mConnexion
        End Get
    End Property

    Public ReadOnly Property Description() As String Implements IDefinePluginLibrary.Description
        Get
            Return Translator.Translate(52707) & Translator.Translate(52708) & Translator.Translate(52709)
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements IDefinePluginLibrary.Name
        Get
            ' An empty translation means the string resources could not supply the name. Each call
            ' then warns with a message box and returns a fixed name.
            Dim TempName As String = Translator.Translate(Translation.Message.Default_plugin_name)

            If TempName.Length = 0 Then
                MsgBox("str.dll invalid.")
                TempName = "DevisCAD - Database"
            End If

            Return TempName

        End Get
    End Property

    Public ReadOnly Property Version() As System.Version Implements IDefinePluginLibrary.Version
        Get
            Return Assembly.GetExecutingAssembly.GetName.Version
        End Get
    End Property

    Public ReadOnly Property VersionLibrary() As Integer Implements IDefinePluginLibrary.VersionLibrary
        Get
            Return DefinePlugin.mVersionLibrary
        End Get
    End Property

    Public ReadOnly Property Logo() As System.Drawing.Image Implements IDefinePluginLibrary.Logo
        Get
            Try
                ' The icon resource is saved to a memory stream, reloaded as an Image, and copied
                ' into a new Bitmap, so the returned image does not depend on the stream disposed
                ' by Using.
                Using msLogo As New System.IO.MemoryStream
                    My.Resources.DevisCAD2.Save(msLogo)
                    msLogo.Position = 0
                    Using Img As Image = Image.FromStream(msLogo, True, True)
                        Return New Bitmap(Img)
                    End Using
                End Using
            Catch ex As Exception
                ' Assigning to the property name sets the value returned when the Get ends; this
                ' is a direct icon-to-bitmap conversion used when the stream route fails.
                Logo = My.Resources.DevisCAD2.ToBitmap
            End Try
        End Get
    End Property

    Public ReadOnly Property UseLibraryFormatIntoSaleEstimate() As Boolean Implements IDefinePluginLibrary.UseLibraryFormatIntoSaleEstimate
        Get
            Return mUseCodeFormatOfLibrary
        End Get
    End Property

    Public ReadOnly Property FileName() As String Implements IDefinePluginLibrary.FileName
        Get
            Return mFileName
        End Get
    End Property

    Public ReadOnly Property SecurityFile() As String
        Get
            Return Me.mSecurityFile
        End Get
    End Property

    Public ReadOnly Property Server() As String
        Get
            Return Me.mServer
        End Get
    End Property

    Public ReadOnly Property Database() As String
        Get
            Return Me.mDatabase
        End Get
    End Property

    Public ReadOnly Property UserName() As String
        Get
            Return Me.mUserName
        End Get
    End Property

    Public ReadOnly Property PWD() As String
        Get
            Return Me.mPWD
        End Get
    End Property

    Public Property UseOutlook() As Boolean
        Get
            Return mUseOutlook
        End Get
        Friend Set(ByVal value As Boolean)
            mUseOutlook = value
            ' Write-through setter: the writable key is opened, or created if missing, and the
            ' value is saved at once. Unlike SetACCESS and SetSQL, this write does not check
            ' whether parameters came from a project.
            Dim tKey As RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(Me.RegKey, True)
            If tKey Is Nothing Then tKey = My.Computer.Registry.CurrentUser.CreateSubKey(Me.RegKey)
            tKey.SetValue("UseOutlook", mUseOutlook)
            tKey.Close()
        End Set
    End Property

    Public Property UseCodeFormatOfLibrary() As Boolean
        Get
            Return mUseCodeFormatOfLibrary
        End Get
        Friend Set(ByVal value As Boolean)
            mUseCodeFormatOfLibrary = value
            ' Same write-through pattern as UseOutlook, under the value name
            ' UseCodeFormatOfLibrary.
            Dim tKey As RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(Me.RegKey, True)
            If tKey Is Nothing Then tKey = My.Computer.Registry.CurrentUser.CreateSubKey(Me.RegKey)
            tKey.SetValue("UseCodeFormatOfLibrary", mUseCodeFormatOfLibrary)
            tKey.Close()
        End Set
    End Property

    Public ReadOnly Property RememberPWD() As String
        Get
            ' Returns the Boolean as the text "True" or "False". SetACCESS and SetSQL pass it
            ' where a Boolean is expected, relying on the conversion back from that text.
            Return CStr(mRememberPWD)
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

    Public ReadOnly Property SymbolePrice() As String Implements IDefinePluginLibrary.SymbolePrice
        Get
            Return mSymbolePrice
        End Get
    End Property

    Public ReadOnly Property IsMoved() As Boolean Implements IDefinePluginLibrary.IsMoved
        Get
            Return mIsMoved
        End Get
    End Property

    Public ReadOnly Property IsMovable() As Boolean Implements IDefinePluginLibrary.IsMovable
        Get
            ' Only file connections count as movable, since SetConnexion(FileNameFromProject) can
            ' redirect them to another file.
            Return Me.TypeQuerySQL = Library.TypeQuerySQL.OLEDB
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

    Public ReadOnly Property IsCanCreateNewDatabase() As Boolean Implements IDefinePluginLibrary.IsCanCreateNewDatabase
        Get
            ' New databases are made by copying a template list.mdb from the plugin's dbini
            ' folder. Without that file, CreateNewDatabase returns at once.
            Return IO.File.Exists(Library.Generals.PathOfPlugin & "\dbini\list.mdb")
        End Get
    End Property

    Public ReadOnly Property [ReadOnly]() As Boolean Implements IDefinePluginLibrary.[ReadOnly]
        Get
            Return mReadOnly
        End Get
    End Property

    Public Sub SetReadOnly(ByVal value As Boolean) Implements IDefinePluginLibrary.SetReadOnly
        mReadOnly = value

        ' Only an open connection is rebuilt, because the OLE DB share or read mode is fixed in
        ' the connection string when the connection is created. A closed or absent connection
        ' picks up the flag at its next connect.
        If Me.mConnexion Is Nothing = False AndAlso mConnexion.State = ConnectionState.Open Then
            Me.SetConnexion()
        End If
    End Sub

    Public ReadOnly Property MultiThread() As Boolean Implements IDefinePluginLibrary.MultiThread
        Get
            ' Uses the same test as IsMovable: only OLE DB connections report multi-thread
            ' support.
            Return Me.TypeQuerySQL = Library.TypeQuerySQL.OLEDB
        End Get
    End Property

    Friend Sub SetACCESS(ByVal FileName As String, ByVal SecurityFile As String, ByVal UserName As String, ByVal PWD As String, ByVal Remember As Boolean)
        Dim tmpConnexion As DbConnection = Nothing
        Try
            ' A trial connection is built from the given values before anything is replaced, so a
            ' failure leaves the current connection and all fields untouched.
            tmpConnexion = Me.SetConnexionPlug(Library.TypeQuerySQL.OLEDB, FileName, SecurityFile, mServer, mDatabase, _
                                               UserName, PWD, Me.RememberPWD)
        Catch ex As ExceptionTranslated
            ' SetConnexionPlug uses message 0 only after upgrading the schema. Reconnecting lets
            ' the version check pass on the second attempt; any other translated message
            ' propagates.
            If ex.IDMessage = 0 Then
                'C'est un problème que l'on doit essayer de contourner en ré-essayant de se connecter.
                If Not tmpConnexion Is Nothing Then
                    Try
                        tmpConnexion.Close()
                    Catch tex As Exception
                    End Try

                    tmpConnexion.Dispose()
                End If

                ' One-second pause before the single retry. A second failure, including another
                ' message 0, propagates to the caller.
                Threading.Thread.Sleep(1000)

                tmpConnexion = Me.SetConnexionPlug(Library.TypeQuerySQL.OLEDB, FileName, SecurityFile, mServer, mDatabase, _
                                                   UserName, PWD, Me.RememberPWD)
            Else
                Throw ex
            End If
        Catch ex As Exception
            Throw ex
        End Try

        ' The old connection is closed only after the new one has opened and passed its checks.
        If mConnexion Is Nothing = False Then Me.Close()
        mConnexion = tmpConnexion

        Me.TypeQuerySQL = Library.TypeQuerySQL.OLEDB

        mFileName = FileName
        mSecurityFile = SecurityFile

        mUserName = UserName
        mPWD = PWD
        mRememberPWD = Remember

        ' The registry is written only when the parameters did not come from a project. LISTBASE
        ' goes to the Materials_Class key and the rest to this plugin's key. The password is
        ' stored encrypted only when Remember is set; otherwise it is removed, and DeleteValue
        ' with False does not throw when the value is absent.
        If Me.IsParametersSaved = False Then
            Dim tKey As RegistryKey

            tKey = My.Computer.Registry.CurrentUser.OpenSubKey(Materials_Class.RegKey, True)
            If tKey Is Nothing Then tKey = My.Computer.Registry.CurrentUser.CreateSubKey(Materials_Class.RegKey)
            tKey.SetValue("LISTBASE", mFileName)
            tKey.Close()
            tKey.Dispose()

            tKey = My.Computer.Registry.CurrentUser.OpenSubKey(Me.RegKey, True)
            If tKey Is Nothing Then tKey = My.Computer.Registry.CurrentUser.CreateSubKey(Me.RegKey)
            tKey.SetValue("ACCESS", True)
            tKey.SetValue("SECURITYFILE", mSecurityFile)
            tKey.SetValue("RememberPWD", mRememberPWD)
            tKey.SetValue("UserName", mUserName)
            If mRememberPWD = True Then
                tKey.SetValue("PWD", Me.GetCryptedValue(mPWD))
            Else
                tKey.DeleteValue("PWD", False)
            End If
            tKey.Close()
            tKey.Dispose()
        End If

        Me.mIsInitialized = True
    End Sub

    Friend Sub SetSQL(ByVal Server As String, ByVal Database As String, ByVal UserName As String, ByVal PWD As String, ByVal Remember As Boolean)
        Dim tmpConnexion As DbConnection = Nothing
        Try
            ' Works like SetACCESS, but for SQL Server. The current file and security-file fields
            ' are passed through unchanged, since only the server values matter here.
            tmpConnexion = Me.SetConnexionPlug(Library.TypeQuerySQL.SQL, mFileName, mSecurityFile, Server, Database, _
                                               UserName, PWD, Me.RememberPWD)
        Catch ex As ExceptionTranslated
            ' Message 0 marks a completed schema upgrade, so one reconnect after a one-second
            ' pause is tried. Other messages are rethrown.
            If ex.IDMessage = 0 Then
                'C'est un problème que l'on doit essayer de contourner en ré-essayant de se connecter.
                If Not tmpConnexion Is Nothing Then
                    Try
                        tmpConnexion.Close()
                    Catch tex As Exception
                    End Try

                    tmpConnexion.Dispose()
                End If

                Threading.Thread.Sleep(1000)

                tmpConnexion = Me.SetConnexionPlug(Library.TypeQuerySQL.SQL, mFileName, mSecurityFile, Server, Database, _
                                                   UserName, PWD, Me.RememberPWD)
            Else
                Throw ex
            End If
        Catch ex As Exception
            Throw ex
        End Try

        If mConnexion Is Nothing = False Then Me.Close()
        mConnexion = tmpConnexion

        Me.TypeQuerySQL = Library.TypeQuerySQL.SQL

        mServer = Server
        mDatabase = Database

        mUserName = UserName
        mPWD = PWD
        mRememberPWD = Remember

        ' Writing ACCESS as False makes the constructor choose SQL Server on the next start. The
        ' file-related values stay as they were.
        If Me.IsParametersSaved = False Then
            Dim tKey As RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(Me.RegKey, True)
            If tKey Is Nothing Then tKey = My.Computer.Registry.CurrentUser.CreateSubKey(Me.RegKey)
            tKey.SetValue("ACCESS", False)
            tKey.SetValue("Server", mServer)
            tKey.SetValue("Database", mDatabase)
            tKey.SetValue("RememberPWD", mRememberPWD)
            tKey.SetValue("UserName", mUserName)
            If mRememberPWD = True Then
                tKey.SetValue("PWD", Me.GetCryptedValue(mPWD))
            Else
                tKey.DeleteValue("PWD", False)
            End If
            tKey.Close()
            tKey.Dispose()
        End If

        Me.mIsInitialized = True
    End Sub

    Public Sub SetConnexion(ByVal FileNameFromProject As String) Implements IDefinePluginLibrary.SetConnexion
        ' A missing file is reported through SendErrorEx and then thrown, with the path as the
        ' exception's FileName and the default FileNotFoundException message.
        If File.Exists(FileNameFromProject) = False Then
            Dim ex As New FileNotFoundException(New FileNotFoundException().Message, FileNameFromProject)
            Me.SendErr(ex)
            Throw ex
        End If

        ' A project file always means OLE DB. The stored credentials are reused and the registry
        ' is not changed.
        Me.TypeQuerySQL = Library.TypeQuerySQL.OLEDB

        mFileName = FileNameFromProject
        mIsMoved = True

        Me.SetConnexion()

        mIsInitialized = True
    End Sub

    Public Sub SetConnexionParameters(ByVal ParametersFromProject As String) Implements IDefinePluginLibrary.SetConnexionParameters

        '[Type]<TAB>[FileName]<TAB>[SecurityFile]<TAB>[Server]<TAB>[Database]<TAB>[UserName]<TAB>[PWD]<TAB>[UseOutlook]<TAB>[UseCodeFormatOfLibrary]

        Dim tP() As String = Split(ParametersFromProject, ControlChars.Tab)

        ' Fields are read in the order GetParametersForProject writes them. A string with fewer
        ' than nine tab-separated fields throws an index error before any connection is tried.
        Me.TypeQuerySQL = CInt(tP(0))
        mFileName = tP(1)
        mSecurityFile = tP(2)
        mServer = tP(3)
        mDatabase = tP(4)
        mUserName = tP(5)
        ' A password that cannot be decrypted becomes empty instead of raising an error.
        mPWD = Me.GetUnCryptedValue(tP(6))

        ' CBool reads back the "True" and "False" text that GetParametersForProject writes. For
        ' example, fields 7 and 8 holding "False" and "True" give UseOutlook False and
        ' UseCodeFormatOfLibrary True.
        mUseOutlook = CBool(tP(7))

        mUseCodeFormatOfLibrary = CBool(tP(8))

        ' The flag is set before connecting, so later SetACCESS or SetSQL calls keep project
        ' values out of the registry.
        mIsParametred = True
        Me.SetConnexion()

        mIsInitialized = True
    End Sub

    Public Sub SetConnexion() Implements IDefinePluginLibrary.SetConnexion
        ' Unlike SetACCESS and SetSQL, the existing connection is closed first, so a failed
        ' connect leaves mConnexion as Nothing.
        If mConnexion Is Nothing = False Then Me.Close()
        Try
            ' The fields are passed ByRef, so user name, password and remember choice entered in
            ' the password dialog are written straight back into them.
            mConnexion = Me.SetConnexionPlug(Me.TypeQuerySQL, mFileName, mSecurityFile, mServer, mDatabase, _
                                             mUserName, mPWD, mRememberPWD)

        Catch ex As ExceptionTranslated
            ' Message 0 follows a schema upgrade, so one reconnect is tried after a one-second
            ' pause; other translated errors are rethrown.
            If ex.IDMessage = 0 Then
                'C'est un problème que l'on doit essayer de contourner en ré-essayant de se connecter.
                If mConnexion Is Nothing = False Then
                    Try
                        mConnexion.Close()
                    Catch ex2 As Exception
                    End Try
                    mConnexion.Dispose()
                End If

                Threading.Thread.Sleep(1000)

                mConnexion = Me.SetConnexionPlug(Me.TypeQuerySQL, mFileName, mSecurityFile, mServer, mDatabase, _
                                                 mUserName, mPWD, mRememberPWD)
            Else
                Throw ex
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Returns an open connection whose schema version equals VersionLibrary, or throws. ThisFile,
    ''' UserName, PWD and RememberPWD are ByRef so that the password dialog's answers reach the
    ''' caller.
    ''' </summary>
    Private Function SetConnexionPlug(ByVal tTypeQuerySQL As Library.TypeQuerySQL, ByRef ThisFile As String, ByVal SecurityFile As String, ByVal Server As String, ByVal Database As String, ByRef UserName As String, ByRef PWD As String, ByRef RememberPWD As Boolean) As DbConnection
        Dim tempConnexion As DbConnection = Nothing
        Dim mVersion As Integer
        Dim cmd As DbCommand
        Dim TypePWD As Boolean

        Try
            TypePWD = False

            ' The loop repeats until Open succeeds. Each pass disposes the previous attempt and
            ' rebuilds the connection string from the possibly updated UserName and PWD.
            Do
                If Not tempConnexion Is Nothing Then
                    Try
                        If tempConnexion.State = ConnectionState.Open Then tempConnexion.Close()
                        tempConnexion.Dispose()
                        tempConnexion = Nothing
                    Catch ex As Exception
                    End Try
                End If

                Select Case tTypeQuerySQL
                    Case Library.TypeQuerySQL.SQL
                        tempConnexion = New SqlClient.SqlConnection("Data Source=" & Server & ";Initial Catalog=" & Database & ";Persist Security Info=False;")
                        ' A user name selects SQL authentication, with credentials escaped by
                        ' SQL.GetStringForDB. An empty user name selects Windows integrated
                        ' security and ignores PWD.
                        If UserName.Length > 0 Then
                            With tempConnexion
                                .ConnectionString &= ";Integrated Security=false;User ID=" & SQL.GetStringForDB(UserName) & ";Password=" & SQL.GetStringForDB(PWD)
                            End With
                        Else
                            With tempConnexion
                                .ConnectionString &= ";Integrated Security=SSPI"
                            End With
                        End If
                    Case Else
                        Dim CSQL As String = "Provider='Microsoft.Jet.OLEDB.4.0';Data Source=" & SQL.GetStringForDB(ThisFile)
                        ' A security file together with a user name selects the secured-workgroup
                        ' string, with the share mode chosen by ReadOnly. Otherwise the file is
                        ' opened plainly, with credentials only when a user name exists and
                        ' Mode='Read' when read-only.
                        If SecurityFile.Length > 0 AndAlso UserName.Length > 0 Then
                            If Me.mReadOnly = True Then
                                CSQL &= ";Mode=Share Deny Write"
                            Else
                                CSQL &= ";Mode=Share Deny None"
                            End If

                            CSQL &= ";Jet OLEDB:System Database=" & SQL.GetStringForDB(SecurityFile) & ";Extended Properties='';Jet OLEDB:Registry Path='';Jet OLEDB:Engine Type=5;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:SFP=False;User ID=" & SQL.GetStringForDB(UserName) & ";Password=" & SQL.GetStringForDB(PWD)
                        Else
                            CSQL &= ";Persist Security Info=False"
                            If UserName.Length > 0 Then
                                CSQL &= ";User ID=" & SQL.GetStringForDB(UserName) & ";Password=" & SQL.GetStringForDB(PWD)
                            End If

                            If Me.mReadOnly = True Then
                                CSQL &= ";Mode='Read'"
                            End If
                        End If
                        tempConnexion = New OleDbConnection(CSQL)
                End Select
                Try
                    tempConnexion.Open()
                    Exit Do
                Catch ex As OleDbException
                    ' Only this OLE DB error code opens the password dialog. Cancel rethrows the
                    ' original error, and OK loops to try again. SQL Server errors are not
                    ' OleDbException, so they are rethrown at once.
                    If ex.ErrorCode = -2147217843 Then
                        Beep()

                        Using tfrmPWD As New frmPWD With {.UserName = UserName, .PWD = PWD, .Remember = RememberPWD}
                            If tfrmPWD.ShowDialog = Windows.Forms.DialogResult.Cancel Then
                                Throw ex
                            End If

                            UserName = tfrmPWD.UserName
                            PWD = tfrmPWD.PWD
                            RememberPWD = tfrmPWD.Remember
                            tfrmPWD.Close()
                        End Using

                        ' Records that credentials came from the dialog, so they are saved once
                        ' the version check succeeds.
                        TypePWD = True
                    Else
                        Throw ex
                    End If
                Catch ex As Exception
                    Throw ex
                End Try
            Loop

            ' For these four reads only success matters: each query fails if its table or column
            ' is missing, and that failure becomes ExceptionTranslated 52317.
            Dim LastCode As String = ""

            Select Case tTypeQuerySQL
                Case Library.TypeQuerySQL.SQL
                    cmd = New SqlClient.SqlCommand("SELECT TOP 1 [Number] FROM [Version] ORDER BY [Number] DESC", _
                                                   CType(tempConnexion, SqlClient.SqlConnection))
                Case Else
                    cmd = New OleDbCommand("SELECT TOP 1 [Number] FROM [Version] ORDER BY [Number] DESC", _
                                           CType(tempConnexion, OleDbConnection))
            End Select
            Try

                ' If the Number query fails with an untranslated error, the outer Catch reads the
                ' Version table again with the column name Numero. An empty Version table gives
                ' Nothing here, which CType turns into 0.
                mVersion = CType(cmd.ExecuteScalar, Integer)

                Try
                    'Récupération des derniers codes
                    Select Case tTypeQuerySQL
                        Case Library.TypeQuerySQL.SQL
                            cmd = New SqlClient.SqlCommand("SELECT TOP 1 [Code] FROM [Works] ORDER BY [Code] DESC", _
                                                           CType(tempConnexion, SqlClient.SqlConnection))
                        Case Else
                            cmd = New OleDbCommand("SELECT TOP 1 [Code] FROM [Works] ORDER BY [Code] DESC", _
                                                   CType(tempConnexion, OleDbConnection))
                    End Select
                    LastCode = CType(cmd.ExecuteScalar, String)

                    Select Case tTypeQuerySQL
                        Case Library.TypeQuerySQL.SQL
                            cmd = New SqlClient.SqlCommand("SELECT TOP 1 [Code] FROM [VATs] ORDER BY [Code] DESC", _
                                                           CType(tempConnexion, SqlClient.SqlConnection))
                        Case Else
                            cmd = New OleDbCommand("SELECT TOP 1 [Code] FROM [VATs] ORDER BY [Code] DESC", _
                                                   CType(tempConnexion, OleDbConnection))
                    End Select
                    LastCode = CType(cmd.ExecuteScalar, String)

                    Select Case tTypeQuerySQL
                        Case Library.TypeQuerySQL.SQL
                            cmd = New SqlClient.SqlCommand("SELECT TOP 1 [Code] FROM [Dimensions] ORDER BY [Code] DESC", _
                                                           CType(tempConnexion, SqlClient.SqlConnection))
                        Case Else
                            cmd = New OleDbCommand("SELECT TOP 1 [Code] FROM [Dimensions] ORDER BY [Code] DESC", _
                                                   CType(tempConnexion, OleDbConnection))
                    End Select
                    LastCode = CType(cmd.ExecuteScalar, String)

                    Select Case tTypeQuerySQL
                        Case Library.TypeQuerySQL.SQL
                            cmd = New SqlClient.SqlCommand("SELECT TOP 1 [Id] FROM [Parameters] ORDER BY [Id] DESC", _
                                                           CType(tempConnexion, SqlClient.SqlConnection))
                        Case Else
                            cmd = New OleDbCommand("SELECT TOP 1 [Id] FROM [Parameters] ORDER BY [Id] DESC", _
                                                   CType(tempConnexion, OleDbConnection))
                    End Select
                    LastCode = CType(cmd.ExecuteScalar, String)
                Catch ex As Exception
                    cmd.Dispose()
                    tempConnexion.Close()
                    tempConnexion = Nothing
                    Throw New ExceptionTranslated(52317, ex)
                End Try

            Catch ex As ExceptionTranslated
                Throw ex
            Catch ex As Exception
                cmd.Dispose()

                Select Case tTypeQuerySQL
                    Case Library.TypeQuerySQL.SQL
                        cmd = New SqlClient.SqlCommand("SELECT TOP 1 [Numero] FROM [Version] ORDER BY [Numero] DESC", _
                                                       CType(tempConnexion, SqlClient.SqlConnection))
                    Case Else
                        cmd = New OleDbCommand("SELECT TOP 1 [Numero] FROM [Version] ORDER BY [Numero] DESC", _
                                               CType(tempConnexion, OleDbConnection))
                End Select
                mVersion = CType(cmd.ExecuteScalar, Integer)
            End Try

            ' On a mismatch, a read-only connection refuses to convert and throws 207. Otherwise
            ' conversions are chained, each step's ToVersion becoming the next mVersion, until the
            ' version is no longer lower than 37. A version with no listed case, such as 0 from an
            ' empty Version table, throws and is wrapped as 207. A version above 37 skips the loop
            ' but still ends in message 0.
            If mVersion <> Me.VersionLibrary Then
                If mReadOnly Then
                    Throw New ExceptionTranslated(207)
                End If
                cmd.Dispose()
                cmd = Nothing

                Try
                    Dim IConversion As IConversionLibrary = Nothing
                    Do While mVersion < Me.VersionLibrary
                        Select Case mVersion
                            Case 6
                                IConversion = New Conversion_6
                                IConversion.Start(Me, tempConnexion, ThisFile)
                            Case 13
                                IConversion = New Conversion_13
                                IConversion.Start(Me, tempConnexion, ThisFile)
                            Case 34
                                IConversion = New Conversion_34_35
                                IConversion.Start(Me, tempConnexion, ThisFile)
                            Case 35
                                IConversion = New Conversion_35_36
                                IConversion.Start(Me, tempConnexion, ThisFile)
                            Case 36
                                IConversion = New Conversion_36_37
                                IConversion.Start(Me, tempConnexion, ThisFile)
                            Case Else
                                Throw New Exception("Invalide version.")
                        End Select
                        mVersion = IConversion.ToVersion
                    Loop
                Catch ex As Exception
                    tempConnexion.Close()
                    tempConnexion = Nothing
                    Throw New ExceptionTranslated(207, ex)
                End Try

                ' Even after a successful conversion no connection is returned. Message 0 goes
                ' out, the outer Catch disposes this connection, and the caller reconnects so all
                ' checks run against the new schema.
                Throw New ExceptionTranslated(0)
            Else
                'On enregistre la valeur récupérée dans le registre...
                If TypePWD = True Then
                    Dim tKey As RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(Me.RegKey, True)
                    If tKey Is Nothing Then tKey = My.Computer.Registry.CurrentUser.CreateSubKey(Me.RegKey)
                    tKey.SetValue("RememberPWD", mRememberPWD)
                    tKey.SetValue("UserName", UserName)
                    If mRememberPWD = True Then
                        tKey.SetValue("PWD", Me.GetCryptedValue(PWD))
                    Else
                        tKey.DeleteValue("PWD", False)
                    End If
                    tKey.Close()
                End If
            End If

            ' Each of these four Parameters rows is read by Id. A missing row yields Nothing,
            ' which becomes 0 for the numeric values and Nothing for SymbolePrice.
            Select Case tTypeQuerySQL
                Case Library.TypeQuerySQL.SQL
                    cmd = New SqlClient.SqlCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='ArroundPrice' ORDER BY [Id]", _
                                                   CType(tempConnexion, SqlClient.SqlConnection))
                Case Else
                    cmd = New OleDbCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='ArroundPrice' ORDER BY [Id]", _
                                           CType(tempConnexion, OleDbConnection))
            End Select
            mArroundPrice = CType(cmd.ExecuteScalar, Integer)

            Select Case tTypeQuerySQL
                Case Library.TypeQuerySQL.SQL
                    cmd = New SqlClient.SqlCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='ArroundQuantity' ORDER BY [Id]", _
                                                   CType(tempConnexion, SqlClient.SqlConnection))
                Case Else
                    cmd = New OleDbCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='ArroundQuantity' ORDER BY [Id]", _
                                           CType(tempConnexion, OleDbConnection))
            End Select
            mArroundQuantity = CType(cmd.ExecuteScalar, Integer)

            Select Case tTypeQuerySQL
                Case Library.TypeQuerySQL.SQL
                    cmd = New SqlClient.SqlCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='ArroundRate' ORDER BY [Id]", _
                                                   CType(tempConnexion, SqlClient.SqlConnection))
                Case Else
                    cmd = New OleDbCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='ArroundRate' ORDER BY [Id]", _
                                           CType(tempConnexion, OleDbConnection))
            End Select
            mArroundRate = CType(cmd.ExecuteScalar, Integer)

            Select Case tTypeQuerySQL
                Case Library.TypeQuerySQL.SQL
                    cmd = New SqlClient.SqlCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='SymbolePrice' ORDER BY [Id]", _
                                                   CType(tempConnexion, SqlClient.SqlConnection))
                Case Else
                    cmd = New OleDbCommand("SELECT [Value] FROM [Parameters] WHERE [Id]='SymbolePrice' ORDER BY [Id]", _
                                           CType(tempConnexion, OleDbConnection))
            End Select
            mSymbolePrice = CType(cmd.ExecuteScalar, String)

            'Script de conversion des bases MS-Access... transformé en classe !

        Catch ex As Exception
            ' Every failure, including message 0, is reported through SendErrorEx, and the partly
            ' opened connection is disposed before rethrowing, so callers never receive a
            ' half-checked connection.
            Me.SendErr(ex)
            If tempConnexion IsNot Nothing Then tempConnexion.Dispose()
            tempConnexion = Nothing
            Throw ex
        End Try

        Return tempConnexion
    End Function

    Public Function ShowParameters(ByVal ProductKeyOrelseSerialDongle As String) As Boolean Implements IDefinePluginLibrary.ShowParameters
        Using frmOption As New frmOption(Me)
            ' True only when the options dialog closes with OK.
            Return frmOption.ShowDialog = Windows.Forms.DialogResult.OK
        End Using
    End Function

    Public Sub VerificationAndCompact() Implements IDefinePluginLibrary.VerificationAndCompact
        Dim tClosed As Boolean = False
        Try
            ' With no open connection this throws message 52720. Only unsecured OLE DB files are
            ' compacted; SQL Server or a secured file falls through and does nothing.
            If Me.mConnexion Is Nothing OrElse Me.mConnexion.State <> ConnectionState.Open Then
                Throw New ExceptionTranslated(52720)
            ElseIf Me.TypeQuerySQL = Library.TypeQuerySQL.OLEDB AndAlso mSecurityFile.Length = 0 AndAlso mUserName.Length = 0 Then
                mConnexion.Close()
                tClosed = True
                ' Compaction writes to tempdb.mdb in the temp folder through the late-bound JRO
                ' engine. The old file is then kept as .bak, replacing any earlier .bak, and the
                ' compacted copy takes its name before the connection reopens.
                Dim tNewFileName As String = My.Computer.FileSystem.SpecialDirectories.Temp & "\tempdb.mdb"
                Dim JRO As Object = System.Activator.CreateInstance(System.Type.GetTypeFromProgID("JRO.JetEngine"))
                Dim Params() As Object = New Object() {"Provider='Microsoft.Jet.OLEDB.4.0';Persist Security Info=False;Data Source='" & Me.mFileName & "';", _
                                                   "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & tNewFileName & ";Jet OLEDB:Engine Type=5"}

                JRO.GetType().InvokeMember("CompactDatabase", Reflection.BindingFlags.InvokeMethod, Nothing, JRO, Params)
                System.Runtime.InteropServices.Marshal.ReleaseComObject(JRO)
                JRO = Nothing

                If File.Exists(Me.mFileName & ".bak") = True Then File.Delete(Me.mFileName & ".bak")
                File.Move(Me.mFileName, Me.mFileName & ".bak")
                File.Move(tNewFileName, mFileName)

                'Réouverture de la base de données

                mConnexion.Open()
            End If
        Catch ex As Exception
            ' When the connection was closed here, reopening it is tried so callers keep a working
            ' connection. Errors from that reopen are ignored, and the original error is reported
            ' and rethrown.
            If tClosed AndAlso mConnexion.State = ConnectionState.Closed Then
                Try
                    mConnexion.Open()
                Catch ex2 As Exception
                End Try
            End If
            Me.SendErr(ex)
            Throw ex
        End Try
    End Sub

    Public Sub Close() Implements IDefinePluginLibrary.Close
        ' Resume Next lets Close run when mConnexion is already Nothing. The field ends as Nothing
        ' either way.
        On Error Resume Next

        mConnexion.Close()
        mConnexion.Dispose()
        mConnexion = Nothing
    End Sub

    Public Event SendError(ByVal NameOfLibrary As String, ByVal Message As String) Implements IDefinePlugin.SendError

    Friend Sub SendErr(ByVal Message As String)
        ' The string overload raises SendError; the exception overload below raises SendErrorEx.
        ' Both are tagged with NameOfAssembly.
        RaiseEvent SendError(NameOfAssembly, Message)
    End Sub

    Public Event SendErrorEx(ByVal NameOfLibrary As String, ByRef Ex As Exception) Implements IDefinePlugin.SendErrorEx

    Friend Sub SendErr(ByRef Ex As Exception)
        RaiseEvent SendErrorEx(NameOfAssembly, Ex)
    End Sub

    Public Function GetAdapter(ByVal Requete As String) As DbDataAdapter
        ' The connection is cast to match TypeQuerySQL and is not opened here, so callers need a
        ' connection made by one of the Set methods.
        Select Case TypeQuerySQL
            Case Library.TypeQuerySQL.SQL
                Return New SqlClient.SqlDataAdapter(Requete, CType(mConnexion, SqlClient.SqlConnection))
            Case Else
                Return New OleDbDataAdapter(Requete, CType(mConnexion, OleDbConnection))
        End Select
    End Function

    Public Function GetCommand(ByVal Requete As String) As DbCommand
        ' Same provider choice as GetAdapter, returning a command bound to the current connection.
        Select Case TypeQuerySQL
            Case Library.TypeQuerySQL.SQL
                Return New SqlClient.SqlCommand(Requete, CType(mConnexion, SqlClient.SqlConnection))
            Case Else
                Return New OleDbCommand(Requete, CType(mConnexion, OleDbConnection))
        End Select
    End Function

    Private Function GetCryptedValue(ByVal Texte As String) As String
        ' The text goes through a StreamWriter, UTF-8 by default, into the encrypting stream.
        ' Closing the writer flushes the final padded block before the buffer is read. For
        ' example, a 5-character ASCII password is 5 bytes, padded to one 16-byte block, which
        ' gives 24 Base64 characters. Any error yields an empty string.
        Dim msEncrypt As New IO.MemoryStream
        Dim csEncrypt As CryptoStream

        Try
            Dim sdEncryption As New RijndaelManaged

            csEncrypt = New CryptoStream(msEncrypt, _
                            sdEncryption.CreateEncryptor(Me.MPEncryption, IVEncryption), CryptoStreamMode.Write)

            Dim swEncrypt As New StreamWriter(csEncrypt)
            swEncrypt.Write(Texte)
            swEncrypt.Close()

            csEncrypt.Close()

            Return Convert.ToBase64String(msEncrypt.ToArray)
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Private Function GetUnCryptedValue(ByVal Texte As String) As String
        Dim TexteDecrypt As String
        Dim csDecrypt As CryptoStream

        Try
            ' Invalid Base64, a different key or bad padding all end in the Catch and return an
            ' empty string.
            Dim mData As Byte() = Convert.FromBase64String(Texte)


            Dim msDecrypt As New IO.MemoryStream(mData)

            Dim sdDecryption As New RijndaelManaged

            csDecrypt = New CryptoStream(msDecrypt, _
                            sdDecryption.CreateDecryptor(Me.MPEncryption, IVEncryption), CryptoStreamMode.Read)

            Dim srDecrypt As New StreamReader(csDecrypt)

            TexteDecrypt = srDecrypt.ReadToEnd
            TexteDecrypt.ToString()
            srDecrypt.Close()

            ' The result is trimmed, so leading or trailing spaces in a password do not survive a
            ' round trip.
            Return TexteDecrypt.Trim
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Sub CreateNewDatabase() Implements IDefinePluginLibrary.CreateNewDatabase
        If Me.IsCanCreateNewDatabase = False Then Exit Sub

        ' Copies the template to the chosen path using the system copy dialogs; a cancel in those
        ' dialogs does nothing. Errors are reported and shown. The new file is not connected.
        Using tDialog As New SaveFileDialog With {.Filter = "Microsoft Access Database (*.mdb)|*.mdb", .SupportMultiDottedExtensions = True}
            If tDialog.ShowDialog = Windows.Forms.DialogResult.OK Then
                Try
                    My.Computer.FileSystem.CopyFile(Library.Generals.PathOfPlugin & "\dbini\list.mdb", tDialog.FileName, FileIO.UIOption.AllDialogs, FileIO.UICancelOption.DoNothing)
                Catch ex As Exception
                    Me.SendErr(ex)
                    MsgBox(ex.Message)
                End Try
            End If
        End Using
    End Sub

    Public Function GetParametersForProject() As String Implements IDefinePluginLibrary.GetParametersForProject
        ' Builds the nine fields SetConnexionParameters expects, in the same order and joined by
        ' tabs. The enum is written as its integer, the Booleans as "True" or "False", and the
        ' password only in encrypted form.
        Dim tList As New List(Of String)

        tList.Add(CStr(CInt(Me.TypeQuerySQL)))
        tList.Add(mFileName)
        tList.Add(mSecurityFile)
        tList.Add(mServer)
        tList.Add(mDatabase)
        tList.Add(mUserName)
        tList.Add(Me.GetCryptedValue(mPWD))
        tList.Add(CStr(mUseOutlook))
        tList.Add(CStr(mUseCodeFormatOfLibrary))

        Return Join(tList.ToArray, ControlChars.Tab)
    End Function

    Public ReadOnly Property ImportLinkAfterTable() As Boolean Implements IDefinePluginLibrary.ImportLinkAfterTable
        Get
            ' Always False for this plugin.
            Return False
        End Get
    End Property
End Class
