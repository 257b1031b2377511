' Connects the host application to a single data file, whose path comes either from the current
' user's registry key or from a project, and exposes fixed metadata and formatting settings
' through the plugin interfaces. The constructor reads the saved path. SetParameters stores a new
' path in the registry unless a project already supplied one, while SetConnexionParameters takes
' the project's path and calls SetConnexion. SetConnexion only checks that the file can be opened,
' then fills in the rounding and currency settings and marks the plugin open. Failures are first
' raised through SendErrorEx, tagged with the assembly name and version, and then thrown.
Option Explicit On

Imports ObvaNex.Library

Public Class DefinePlugin
    Implements ObvaNex.Library.IDefinePluginLibrary


    ''' <summary>
    ''' Per-user key under HKEY_CURRENT_USER, built from Generals.PathInRegistry plus this
    ''' assembly's name. The constructor and SetParameters both use it, so renaming the assembly
    ''' moves the saved FileName to a new key.
    ''' </summary>
    Public Shared ReadOnly RegKey As String = Generals.PathInRegistry & "\" & System.Reflection.Assembly.GetExecutingAssembly().GetName().Name
    Private mFileName As String = ""
    ''' <summary>
    ''' The rounding fields and mSymbolePrice stay at 0 and "" until SetConnexion succeeds; Close
    ''' does not reset them.
    ''' </summary>
    Private mArroundPrice As Integer = 0
    Private mArroundQuantity As Integer = 0
    Private mArroundRate As Integer = 0
    Private mSymbolePrice As String = ""
    ''' <summary>
    ''' Set only by SetConnexionParameters. Once True, SetParameters stops writing the path to the
    ''' registry, because the project owns it.
    ''' </summary>
    Private mIsParametred As Boolean = False

    'Ne pas changer cette propriété
    Private Const mVersionLibrary As Integer = 3

    Event SendError(ByVal AssemblyName As String, ByVal Message As String) Implements IDefinePlugin.SendError
    Event SendErrorEx(ByVal AssemblyName As String, ByRef Ex As System.Exception) Implements IDefinePlugin.SendErrorEx

    'Ne pas modifier
    Public Dimensions As Dimensions = Nothing
    Public IsOpened As Boolean = False

    'Ne pas modifier
    Private mIsInitialized As Boolean = False
    Private disposedValue As Boolean
    Private ReadOnly NameOfAssembly As String
    Private Const DefaultFileName As String = ""

#Region "DefínePlugin"
    Public Sub New()
        NameOfAssembly = System.Reflection.Assembly.GetExecutingAssembly().GetName().Name & "_" & System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString

        'Initialisation de la connexion pour la base locale
        Using MyReg As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(RegKey)
            ' mIsInitialized becomes True whenever the key exists, even if it holds no FileName
            ' value and the path falls back to "".
            If MyReg IsNot Nothing Then
                mFileName = CStr(MyReg.GetValue("FileName", DefaultFileName))
                mIsInitialized = True
            Else
                mFileName = DefaultFileName
            End If
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The Dimensions instance is attached by Dimensions.Initializes, so the plugin owns it and
        ' releases it here.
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

    Public ReadOnly Property Connexion(ByVal Index As Integer) As Object Implements IDefinePlugin.Connexion
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property Description() As String Implements IDefinePlugin.Description
        Get
            Return "Connecteur pour les bases de données de DescWord©." & vbCrLf & "DescWord© est une marque déposé de AJ Soft©."
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements IDefinePlugin.Name
        Get
            Return "DescWord"
        End Get
    End Property

    Public ReadOnly Property Version() As Version Implements IDefinePlugin.Version
        Get
            Return System.Reflection.Assembly.GetExecutingAssembly().GetName().Version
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
                ' The icon resource is saved to a memory stream and reloaded. The result is copied
                ' into a new Bitmap because an image read by FromStream depends on its stream, and
                ' this stream is disposed at the end of the Using block.
                Using img As New System.IO.MemoryStream
                    My.Resources.solrirex.Save(img)
                    img.Position = 0
                    Using LogoImage As Drawing.Image = Drawing.Image.FromStream(img, True, True)
                        Return New Drawing.Bitmap(LogoImage)
                    End Using
                End Using
            Catch ex As Exception
                ' Fallback if the stream round trip throws: the icon's own bitmap conversion.
                Return My.Resources.solrirex.ToBitmap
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
    ''' <summary>
    ''' Cette fonction est réservé uniquement à ce DefinePlugin et ne peut pas étre utiliser dans une DLL externe.
    ''' </summary>
    ''' <param name="Value"></param>
    ''' <remarks></remarks>
    Public Sub SetReadOnly(ByVal value As Boolean) Implements IDefinePlugin.SetReadOnly
        'Tu me cause mais j'écoute pas
    End Sub

    Public ReadOnly Property MultiThread() As Boolean Implements IDefinePlugin.MultiThread
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Doit etre utiliser pour initialiser correctement cette DLL
    ''' </summary>
    ''' <param name="FileName"></param>
    ''' <remarks></remarks>
    Friend Sub SetParameters(ByVal FileName As String)

        Me.mFileName = FileName
        ' Skipped after SetConnexionParameters, so a project-supplied path is used for this
        ' session without overwriting the user's saved default.
        If Me.IsParametersSaved = False Then
            Dim MyReg As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(RegKey, True)

            If MyReg Is Nothing Then
                ' CreateSubKey returns a writable key, so the following SetValue works whether or
                ' not the key existed.
                MyReg = My.Computer.Registry.CurrentUser.CreateSubKey(RegKey)
            End If
            MyReg.SetValue("FileName", mFileName)
            MyReg.Close()
            MyReg.Dispose()
        End If

        'Initialisation de la connexion pour la base locale
        mIsInitialized = True
    End Sub

    Public Sub SetConnexion(ByVal FileNameFromProject As String) Implements IDefinePluginLibrary.SetConnexion
        ' This overload always reports an error through SendErrorEx and then throws the same
        ' exception.
        Dim ex As New ExceptionTranslated(Translation.Message.ErrorArgument_0)
        SendErr(ex)
        Throw ex
    End Sub

    Public Sub SetConnexionParameters(ByVal ParametersFromProject As String) Implements IDefinePluginLibrary.SetConnexionParameters
        ' The path is checked before any state changes, so a missing file leaves mFileName and
        ' mIsParametred untouched.
        If IO.File.Exists(ParametersFromProject) = False Then
            Dim ex As New ExceptionTranslated(Translation.Message.ErrorProjectFileNotFoundWhenConnectingToDescWord, ParametersFromProject)
            SendErr(ex)
            Throw ex
        End If

        mFileName = ParametersFromProject
        ' Set before SetConnexion runs, so it stays True even if opening then fails, while
        ' mIsInitialized below is reached only on success.
        mIsParametred = True
        Me.SetConnexion()

        mIsInitialized = True
    End Sub

    ''' <summary>
    ''' Connexion a la base de donnée.
    ''' </summary>
    Public Sub SetConnexion() Implements IDefinePluginLibrary.SetConnexion
        IsOpened = False
        Try
            ' Opening and closing a reader is the whole connection step: it proves the file exists
            ' and is readable, and nothing is kept open.
            Using tmp As New System.IO.StreamReader(mFileName, True)
                tmp.Close()
            End Using

            ' Fixed values reached only after the open succeeds. Prices and quantities round to 2
            ' decimals and rates to 6, whatever the file contains.
            mArroundPrice = 2
            mArroundQuantity = 2
            mArroundRate = 6
            mSymbolePrice = "€"
            IsOpened = True

        Catch ex As Exception
            SendErr(ex)
            ' IsOpened stays False here because it was cleared at the start, and the host receives
            ' both the SendErrorEx event and the exception.
            Throw ex
        End Try
    End Sub

    Public Function ShowParameters(ByVal ProductKeyOrelseSerialDongle As String) As Boolean Implements IDefinePlugin.ShowParameters
        Using frm As New frmOption(Me)
            ' True only when the dialog returns OK; any other result, including Cancel, gives
            ' False.
            Return (frm.ShowDialog = Windows.Forms.DialogResult.OK)
        End Using
    End Function

    Sub VerificationAndCompact() Implements IDefinePlugin.VerificationAndCompact
    End Sub


    Public Sub Close() Implements ObvaNex.Library.IDefinePlugin.Close
        ' Only clears the flag; the path and rounding settings remain for a later SetConnexion.
        IsOpened = False
    End Sub

    Friend Sub SendErr(ByVal Message As String)
        RaiseEvent SendError(NameOfAssembly, Message)
    End Sub

    Friend Sub SendErr(ByRef Ex As System.Exception)
        RaiseEvent SendErrorEx(NameOfAssembly, Ex)
    End Sub


    Public Sub CreateNewDatabase() Implements ObvaNex.Library.IDefinePluginLibrary.CreateNewDatabase
    End Sub

    Public ReadOnly Property IsCanCreateNewDatabase As Boolean Implements IDefinePluginLibrary.IsCanCreateNewDatabase
        Get
            Return False
        End Get
    End Property

#End Region

    Public Function GetParametersForProject() As String Implements IDefinePluginLibrary.GetParametersForProject
        ' Returns the same path that SetConnexionParameters accepts, so the host can store it in a
        ' project and hand it back later.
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

    Public Overrides Function Initializes(ByRef MyDefPlugin As IDefinePlugin) As Boolean
        If MyBase.Initializes(MyDefPlugin) = False Then Return False
        ' Links this instance back to the plugin so that DefinePlugin.Dispose releases it.
        ' DirectCast throws InvalidCastException if the plugin passed in is not a DefinePlugin,
        ' and the link is made only after the base initialization succeeds.
        DirectCast(MyDefPlugin, DefinePlugin).Dimensions = Me
        Return True
    End Function
End Class
