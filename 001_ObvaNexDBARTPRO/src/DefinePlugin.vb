' Defines a read-only data plugin that points at a single file. The file's path is kept in a
' per-user registry key or comes from the project. The constructor loads the saved path, and
' SetConnexionParameters or the option dialog supply a new one. SetConnexion proves the file can
' be opened, then sets fixed rounding digits and the currency symbol and marks the plugin open. A
' Dimensions object registers itself in the public Dimensions field and is disposed with the
' plugin, and errors go out through the SendError and SendErrorEx events before being thrown.
Imports System.IO
Imports System.Reflection
Imports Microsoft.Win32
Imports ObvaNex.Library

Public Class DefinePlugin
    Implements IDefinePluginLibrary
#Region "Propriétés"
    ''' <summary>
    ''' Built from the shared base path, a backslash and this assembly's name, so with base P and
    ''' assembly A it is P\A. The constructor reads it, SetParameters writes it, and PathInRegistry
    ''' and the option form expose it.
    ''' </summary>
    Public Shared ReadOnly RegKey As String = Generals.PathInRegistry & "\" & Assembly.GetExecutingAssembly.GetName.Name
    Private mFileName As String = ""
    Private mArroundPrice As Integer = 0
    Private mArroundQuantity As Integer = 0
    Private mArroundRate As Integer = 0
    Private mSymbolePrice As String = ""
    ''' <summary>
    ''' Set once the path came from the project through SetConnexionParameters, after which
    ''' SetParameters skips the registry write.
    ''' </summary>
    Private mIsParametred As Boolean = False
    Private Const mVersionLibrary As Integer = 3
    Public Dimensions As Dimensions = Nothing
    ''' <summary>
    ''' Cleared at the start of each SetConnexion and set only after the file opened; Close clears
    ''' it again.
    ''' </summary>
    Public IsOpened As Boolean = False
    Private mIsInitialized As Boolean = False
    ''' <summary>
    ''' Source tag for both error events: assembly name, underscore, version, for example A_1.2.0.0.
    ''' </summary>
    Private ReadOnly NameOfAssembly As String = Assembly.GetExecutingAssembly.GetName.Name & "_" & Assembly.GetExecutingAssembly.GetName.Version.ToString
#End Region


    Public Event SendError(ByVal Source As String, ByVal Message As String) Implements IDefinePlugin.SendError
    Public Event SendErrorEx(ByVal Source As String, ByRef Ex As System.Exception) Implements IDefinePlugin.SendErrorEx

    Private Const DefaultFileName As String = ""

#Region "Initialisations"

    ''' <summary>
    ''' IsInitialized becomes True only when the key exists, even if it has no FileName value, in
    ''' which case GetValue returns DefaultFileName. Without the key the path falls back to
    ''' DefaultFileName and IsInitialized stays False.
    ''' </summary>
    Public Sub New()
        Using RegistryPlugin As RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(RegKey)
            If Not RegistryPlugin Is Nothing Then
                mFileName = CStr(RegistryPlugin.GetValue("FileName", DefaultFileName))
                mIsInitialized = True
            Else
                mFileName = DefaultFileName
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Drops the reference after disposing, so a second call does not dispose Dimensions twice.
    ''' </summary>
    Public Sub Dispose() Implements IDefinePlugin.Dispose
        If Not Dimensions Is Nothing Then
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

    ReadOnly Property PathInRegistry() As String Implements IDefinePlugin.PathInRegistry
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
            Return "Connecteur pour les bases de données de ARTPRO©." & vbNewLine & _
              "ARTPRO© est une marque déposé de CPPE©."
        End Get
    End Property
    ReadOnly Property Name() As String Implements IDefinePluginLibrary.Name
        Get
            Return "ARTPRO"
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
            ' The icon resource is written to a memory stream and read back as an image. Copying
            ' it into a new Bitmap lets the result outlive the stream, which an image from
            ' Image.FromStream otherwise needs to stay open.
            Try
                Using ms As MemoryStream = New MemoryStream()
                    My.Resources.artprot.Save(ms)
                    ms.Position = 0
                    Using Img As System.Drawing.Image = System.Drawing.Image.FromStream(ms, True, True)
                        Return New System.Drawing.Bitmap(Img)
                    End Using
                End Using
            Catch ex As Exception
                ' Any failure in that round trip falls back to the resource's own bitmap
                ' conversion.
                Return My.Resources.artprot.ToBitmap
            End Try
        End Get
    End Property
    ReadOnly Property UseLibraryFormatIntoSaleEstimate() As Boolean Implements IDefinePluginLibrary.UseLibraryFormatIntoSaleEstimate
        Get
            Return True
        End Get
    End Property

#End Region

#Region "Propriétés"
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
#End Region

    ReadOnly Property IsParametersSaved() As Boolean Implements IDefinePluginLibrary.IsParametersSaved
        Get
            Return mIsParametred
        End Get
    End Property
    ReadOnly Property [ReadOnly]() As Boolean Implements IDefinePlugin.ReadOnly
        Get
            Return True
        End Get
    End Property
    Public Sub SetReadOnly(ByVal value As Boolean) Implements IDefinePlugin.SetReadOnly
    End Sub
    ReadOnly Property MultiThread() As Boolean Implements IDefinePluginLibrary.MultiThread
        Get
            Return True
        End Get
    End Property
#End Region

#Region "Configuration de la base"
    ''' <summary>
    ''' Called by the option form. The path goes to the registry, opening the key for writing or
    ''' creating it, unless parameters came from the project, so a project path never overwrites the
    ''' saved one. The file itself is not checked here.
    ''' </summary>
    Friend Sub SetParameters(ByVal FileName As String)
        mFileName = FileName
        If Not IsParametersSaved Then
            Dim RegistryPlugin As RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(RegKey, True)
            If RegistryPlugin Is Nothing Then
                RegistryPlugin = My.Computer.Registry.CurrentUser.CreateSubKey(RegKey)
            End If
            RegistryPlugin.SetValue("FileName", mFileName)
            RegistryPlugin.Close()
            RegistryPlugin.Dispose()
        End If
        mIsInitialized = True
    End Sub
    ''' <summary>
    ''' Every call with a project file name reports a translated provider error through SendErrorEx
    ''' and then throws it.
    ''' </summary>
    Public Sub SetConnexion(ByVal FileNameFromProject As String) Implements IDefinePluginLibrary.SetConnexion
        Dim ExTrans As New ExceptionTranslated(Translation.Message.CodeErrorSqlProvider)
        SendErr(ExTrans)
        Throw ExTrans
    End Sub
    ''' <summary>
    ''' A missing file is reported and thrown before any state changes. Otherwise the path is kept
    ''' only in memory and flagged as project parameters, and IsInitialized is set only if
    ''' SetConnexion does not throw.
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

    Public Sub SetConnexion() Implements IDefinePluginLibrary.SetConnexion
        IsOpened = False
        Try
            ' Opening with encoding detection and closing at once only proves the file can be
            ' read, so nothing stays open.
            Using st As StreamReader = New StreamReader(mFileName, True)
                st.Close()
            End Using
            ' These values are fixed and set only after a successful open, so a failed open keeps
            ' the previous ones.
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
    ''' The key argument is not used. The form's closing handler cancels an OK close unless the new
    ''' path was saved and opened.
    ''' </summary>
    Public Function ShowParameters(ByVal ProductKeyOrelseSerialDongle As String) As Boolean Implements IDefinePlugin.ShowParameters
        Using frm As New frmOption(Me)
            Return frm.ShowDialog = Windows.Forms.DialogResult.OK
        End Using
    End Function
#End Region

    Public Sub VerificationAndCompact() Implements IDefinePlugin.VerificationAndCompact
    End Sub

#Region "Fermeture"
    Public Sub Close() Implements IDefinePluginLibrary.Close
        IsOpened = False
    End Sub
#End Region

#Region "Send Err"
    ''' <summary>
    ''' Both overloads tag the error with NameOfAssembly, and raising an event with no handler
    ''' attached does nothing.
    ''' </summary>
    Friend Sub SendErr(ByVal Message As String)
        RaiseEvent SendError(NameOfAssembly, Message)
    End Sub
    Friend Sub SendErr(ByRef Ex As Exception)
        RaiseEvent SendErrorEx(NameOfAssembly, Ex)
    End Sub
#End Region

    Public Sub CreateNewDatabase() Implements IDefinePluginLibrary.CreateNewDatabase
    End Sub

    ReadOnly Property IsCanCreateNewDatabase() As Boolean Implements IDefinePluginLibrary.IsCanCreateNewDatabase
        Get
            Return False
        End Get
    End Property

#Region "Divers"
    ''' <summary>
    ''' Returns the same path string that SetConnexionParameters accepts.
    ''' </summary>
    Public Function GetParametersForProject() As String Implements IDefinePluginLibrary.GetParametersForProject
        Return mFileName
    End Function

    ReadOnly Property ImportLinkAfterTable() As Boolean Implements IDefinePlugin.ImportLinkAfterTable
        Get
            Return False
        End Get
    End Property
#End Region

End Class
