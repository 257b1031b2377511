' Wraps a project plugin for COM callers, passing its descriptive properties, transaction calls,
' file operations and parameter dialog straight through to it. The ArroundRate, ArroundPrice and
' ArroundQuantity definitions are built from the plugin's settings and cached here, then rebuilt
' after NewProject and Open so they match the file now loaded. Error events raised by the plugin
' are re-raised unchanged as this class's own events. VerificationAndCompact runs a fixed
' maintenance sequence on the parent: wait for table checks, verify and compact, close, reopen,
' check the tables again and repair, then rethrow the first error it met.
Imports System.Runtime.InteropServices
Imports ObvaNex.Library

<ComClass()>
Public Class PluginDefine
    Implements IDisposable

#Region "Properties"
    ''' <summary>
    ''' Parent project, used to build ArroundQuantityDefinition and, in VerificationAndCompact, to
    ''' wait on its tables, close and reopen it and report errors.
    ''' </summary>
    Private mParent As SaleEstimates_Class
    ''' <summary>
    ''' Declared WithEvents so that the handlers near the end of the class receive the plugin's
    ''' error events; setting it to Nothing detaches them.
    ''' </summary>
    Private WithEvents mPlugin As IDefinePluginProject
#End Region

#Region "Events Declarations"
    Public Event SendError(ByVal Name As String, ByVal Message As String)
    Public Event SendErrorEx(ByVal Name As String, ByRef Ex As Exception)
#End Region

#Region "New or Finalize"
    ''' <summary>
    ''' Both arguments are required, and the three Arround definitions are built here at once, so
    ''' the plugin must already expose its settings when passed in.
    ''' </summary>
    Public Sub New(ByRef Parent As SaleEstimates_Class, ByRef Plugin As IDefinePluginProject)
        MyBase.New()
        If Parent Is Nothing Then Throw New ExceptionTranslated(Translation.Message.Exception_ParameterNull, "Parent")
        If Plugin Is Nothing Then Throw New ExceptionTranslated(Translation.Message.Exception_ParameterNull, "Plugin")
        mParent = Parent
        mPlugin = Plugin
        mArroundRate = New ArroundDefinition(mPlugin.ArroundRate)
        mArroundPrice = New ArroundDefinition(mPlugin.ArroundPrice)
        mArroundQuantity = New ArroundQuantityDefinition(mParent, mPlugin.ArroundQuantity)
    End Sub

    ''' <summary>
    ''' Only drops references, so handlers on mPlugin are detached; neither the plugin nor the
    ''' parent is closed here.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        mArroundRate = Nothing
        mArroundPrice = Nothing
        mArroundQuantity = Nothing
        mPlugin = Nothing
        mParent = Nothing
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#Region "Propriétés [In] IDefinePlugin"
    Public ReadOnly Property Name() As String
        Get
            Return mPlugin.Name
        End Get
    End Property

    Public ReadOnly Property Version() As VersionDefinition
        Get
            ' Each read builds a new VersionDefinition, so two reads give two separate objects.
            Return New VersionDefinition(mPlugin.Version)
        End Get
    End Property

    Public ReadOnly Property VersionLibrary() As Integer
        Get
            Return mPlugin.VersionLibrary
        End Get
    End Property

    Public ReadOnly Property Description() As String
        Get
            Return mPlugin.Description
        End Get
    End Property

    Public ReadOnly Property FileName() As String
        Get
            Return mPlugin.FileName
        End Get
    End Property

    Public ReadOnly Property ArroundRate() As ArroundDefinition
        Get
            Return mArroundRate
        End Get
    End Property
    ''' <summary>
    ''' Cached copy that NewProject and Open replace; callers holding an older instance keep the old
    ''' values.
    ''' </summary>
    Private mArroundRate As ArroundDefinition

    Public ReadOnly Property ArroundPrice() As ArroundDefinition
        Get
            Return mArroundPrice
        End Get
    End Property
    Private mArroundPrice As ArroundDefinition

    Public ReadOnly Property ArroundQuantity() As ArroundQuantityDefinition
        Get
            Return mArroundQuantity
        End Get
    End Property
    Private mArroundQuantity As ArroundQuantityDefinition

    Public ReadOnly Property SymbolePrice() As String
        Get
            Return mPlugin.SymbolePrice
        End Get
    End Property

    Public ReadOnly Property IsTemplate() As Boolean
        Get
            Return mPlugin.IsTemplate
        End Get
    End Property

    Public ReadOnly Property IsTransactionable() As Boolean
        Get
            Return mPlugin.IsTransactionable
        End Get
    End Property

    ''' <summary>
    ''' Forwarded as is; IsTransactionable is not checked here.
    ''' </summary>
    Protected Friend Sub StartTransaction()
        mPlugin.StartTransaction()
    End Sub

    Protected Friend Sub EndTransaction()
        mPlugin.EndTransaction()
    End Sub

    Protected Friend Sub CancelTransaction()
        mPlugin.CancelTransaction()
    End Sub

    Public ReadOnly Property [ReadOnly]() As Boolean
        Get
            Return mPlugin.ReadOnly
        End Get
    End Property

    Public ReadOnly Property MultiThread() As Boolean
        Get
            Return mPlugin.MultiThread
        End Get
    End Property

    ''' <summary>
    ''' The old definitions are cleared before the plugin call, so if NewProject throws, the three
    ''' properties return Nothing instead of values from the previous project.
    ''' </summary>
    Friend Sub NewProject(ByVal TemporaryFileName As String)
        mArroundRate = Nothing
        mArroundPrice = Nothing
        mArroundQuantity = Nothing
        mPlugin.NewProject(TemporaryFileName)
        mArroundRate = New ArroundDefinition(mPlugin.ArroundRate)
        mArroundPrice = New ArroundDefinition(mPlugin.ArroundPrice)
        mArroundQuantity = New ArroundQuantityDefinition(mParent, mPlugin.ArroundQuantity)
    End Sub

    ''' <summary>
    ''' Same rebuild pattern as NewProject, for an existing file.
    ''' </summary>
    Friend Sub Open(ByVal FileName As String)
        mArroundRate = Nothing
        mArroundPrice = Nothing
        mArroundQuantity = Nothing
        mPlugin.Open(FileName)
        mArroundRate = New ArroundDefinition(mPlugin.ArroundRate)
        mArroundPrice = New ArroundDefinition(mPlugin.ArroundPrice)
        mArroundQuantity = New ArroundQuantityDefinition(mParent, mPlugin.ArroundQuantity)
    End Sub

    Public Sub VerificationAndCompact()
        Dim LogErr As Exception = Nothing
        ' Attente des mises à jour des tables
        While mParent.Dimensions.InCheckingTable
            Threading.Thread.Sleep(1000)
        End While
        While mParent.VATs.InCheckingTable
            Threading.Thread.Sleep(1000)
        End While
        ' A verification error is reported and kept, but the sequence goes on so that the project
        ' is still closed and reopened.
        Try
            mPlugin.VerificationAndCompact()
        Catch ex As Exception
            mParent.SendError(ex)
            LogErr = ex
        End Try
        Try
            ' Errors from closing are swallowed and are neither reported nor rethrown.
            mParent.Close()
        Catch ex As Exception
        End Try
        Try
            ' Reopens with the plugin's ReadOnly flag; if this fails, the earlier verification
            ' error takes precedence over the open error, and the table checks and repair are
            ' skipped.
            mParent.Open(mPlugin.ReadOnly)
        Catch ex As Exception
            ' Open has already reported its error.
            If LogErr Is Nothing Then LogErr = ex
            Throw LogErr
        End Try
        ' The table checks start again on the reopened project.
        mParent.Dimensions.CheckTable()
        mParent.VATs.CheckTable()

        Try
            ' Both the Progress display and the repair object are released by Using, even when
            ' Calcul throws.
            Using Temp As New Progress(GeneralsMat.Translator.Translate(Translation.Message.Label_RepairProject), False, True, True, True)
                Using RP As New ObvaNex.SaleEstimates.RepairProject.RPCommon(mParent)
                    RP.Calcul(Temp)
                End Using
            End Using
        Catch ex As Exception
            mParent.SendError(ex)
            If LogErr Is Nothing Then LogErr = ex
        End Try
        ' Every step has run by now; only the first error kept is rethrown, so a verification
        ' failure hides a later repair failure.
        If LogErr IsNot Nothing Then Throw LogErr
    End Sub

    Friend Sub Close()
        mPlugin.Close()
    End Sub

    ' Propager les evènements
    Private Sub mPlugin_SendError(ByVal Name As String, ByVal Message As String) Handles mPlugin.SendError
        ' Passes the plugin's event on unchanged to this object's subscribers.
        RaiseEvent SendError(Name, Message)
    End Sub

    Private Sub mPlugin_SendErrorEx(ByVal Name As String, ByRef Ex As Exception) Handles mPlugin.SendErrorEx
        RaiseEvent SendErrorEx(Name, Ex)
    End Sub

    Public Function ShowParameters() As Boolean
        ' The parent's SerialDongle is handed to the plugin's dialog; the Boolean result comes
        ' straight from the plugin.
        Return mPlugin.ShowParameters(mParent.SerialDongle)
    End Function
#End Region

#Region "Propriété interne"
    ''' <summary>
    ''' Hidden from COM, so the raw plugin interface can be reached from .NET code only.
    ''' </summary>
    <ComVisible(False)>
    Public Function GetPlugin() As IDefinePluginProject
        Return mPlugin
    End Function
#End Region

End Class
