''' <summary>
''' What every plug-in of the suite gives its host: its name and version, its connection, its
''' rounding rules and its errors (through SendError and SendErrorEx).
''' </summary>
Public Interface IDefinePlugin
    Inherits IDisposable

    Event SendError(ByVal Name As String, ByVal Message As String)
    Event SendErrorEx(ByVal Name As String, ByRef Ex As Exception)

    ReadOnly Property Name() As String
    ReadOnly Property Description() As String
    ReadOnly Property Version() As Version
    ''' <summary>Version of the database the plug-in reads; an older one is converted first.</summary>
    ReadOnly Property VersionLibrary() As Integer
    ReadOnly Property Logo() As System.Drawing.Image
    ReadOnly Property FileName() As String
    ''' <summary>Registry key (under HKEY_CURRENT_USER) of the plug-in's settings.</summary>
    ReadOnly Property PathInRegistry() As String
    ReadOnly Property Connexion(ByVal Index As Integer) As Object
    ''' <summary>Decimals of prices, quantities and rates.</summary>
    ReadOnly Property ArroundPrice() As Integer
    ReadOnly Property ArroundQuantity() As Integer
    ReadOnly Property ArroundRate() As Integer
    ReadOnly Property SymbolePrice() As String
    ReadOnly Property IsInitialized() As Boolean
    ReadOnly Property [ReadOnly]() As Boolean
    ''' <summary>True when the tables may be read by several threads at once.</summary>
    ReadOnly Property MultiThread() As Boolean
    ''' <summary>True when the links are imported after all the tables.</summary>
    ReadOnly Property ImportLinkAfterTable() As Boolean

    Sub SetReadOnly(ByVal value As Boolean)
    ''' <summary>Shows the plug-in's options; True when they were changed.</summary>
    Function ShowParameters(ByVal ProductKeyOrelseSerialDongle As String) As Boolean
    Sub VerificationAndCompact()
    Sub Close()
End Interface

''' <summary>
''' A database plug-in of the catalogue of materials (Materials_Class).
''' </summary>
Public Interface IDefinePluginLibrary
    Inherits IDefinePlugin

    ''' <summary>True when the plug-in can open another file than its own.</summary>
    ReadOnly Property IsMovable() As Boolean
    ReadOnly Property IsMoved() As Boolean
    ''' <summary>True when its connection parameters can be kept in a project.</summary>
    ReadOnly Property IsParametersSavable() As Boolean
    ReadOnly Property IsParametersSaved() As Boolean
    ReadOnly Property IsCanCreateNewDatabase() As Boolean
    ReadOnly Property UseLibraryFormatIntoSaleEstimate() As Boolean

    ''' <summary>Connects to the file of its settings.</summary>
    Sub SetConnexion()
    Sub SetConnexion(ByVal FileNameFromProject As String)
    Sub SetConnexionParameters(ByVal ParametersFromProject As String)
    ''' <summary>The connection parameters to keep in a project (tab separated).</summary>
    Function GetParametersForProject() As String
    Sub CreateNewDatabase()
End Interface

''' <summary>
''' The plug-in that stores a sale estimate (SaleEstimates_Class).
''' </summary>
Public Interface IDefinePluginProject
    Inherits IDefinePlugin

    ''' <summary>True while the project is still the copy of the template, never saved.</summary>
    ReadOnly Property IsTemplate() As Boolean
    Sub NewProject(ByVal TemporaryFileName As String)
    Sub Open(ByVal FileName As String)
    Sub Save()

    ReadOnly Property IsTransactionable() As Boolean
    ReadOnly Property TransactionStarted() As Boolean
    Sub StartTransaction()
    Sub EndTransaction()
    Sub CancelTransaction()
End Interface

''' <summary>
''' A generator writing a sale estimate into another program's format.
''' </summary>
Public Interface IGenerate
    Inherits IDisposable

    ReadOnly Property Name() As String
    Property Simplified() As Boolean
    ''' <summary>Asks the user the settings of the generation; False when cancelled.</summary>
    Function Initialize(ByRef Sale As Object) As Boolean
    Function GetParameters(ByVal Before As String) As String()
    Sub GetParameters(ByRef Into As System.Windows.Forms.TreeNode)
    Sub Generate()
End Interface

''' <summary>
''' Converts a database of a plug-in from one version to the next.
''' </summary>
Public Interface IConversionLibrary
    ReadOnly Property FromVersion() As Integer
    ReadOnly Property ToVersion() As Integer
    Sub Start(ByRef Plugin As IDefinePlugin, ByRef Connexion As System.Data.Common.DbConnection, ByRef FileName As String)
End Interface

Namespace Global.ObvaNex
''' <summary>
''' Lets a table report through its plug-in: the plug-in's own SendErr (Friend in the plug-in)
''' raises its SendError or SendErrorEx. In the namespace ObvaNex, so that every part finds it.
''' </summary>
Public Module PluginErrors

    <Extension()>
    Public Sub SendErr(ByVal Plugin As Library.IDefinePlugin, ByVal Message As String)
        CallSendErr(Plugin, GetType(String), Message)
    End Sub
    <Extension()>
    Public Sub SendErr(ByVal Plugin As Library.IDefinePlugin, ByVal Ex As Exception)
        CallSendErr(Plugin, GetType(Exception), Ex)
    End Sub

    Private Sub CallSendErr(ByVal Plugin As Library.IDefinePlugin, ByVal Type As Type, ByVal Value As Object)
        If Plugin Is Nothing Then Return
        For Each Method As MethodInfo In Plugin.GetType.GetMethods(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
            If Method.Name <> "SendErr" Then Continue For
            Dim Params() As ParameterInfo = Method.GetParameters
            If Params.Length <> 1 Then Continue For
            Dim ParamType As Type = Params(0).ParameterType
            If ParamType.IsByRef Then ParamType = ParamType.GetElementType
            If ParamType Is Type Then
                Method.Invoke(Plugin, New Object() {Value})
                Return
            End If
        Next
    End Sub

End Module
End Namespace

''' <summary>
''' A plug-in assembly found in the plug-in folder, with an instance of its definition.
''' </summary>
Public Class PluginDefinition(Of T As IDefinePlugin)
    Implements IDisposable

    Private mDefinitionLibrary As T
    Private ReadOnly mAssemblyPath As String

    Public Sub New(ByVal DefinitionLibrary As T, ByVal AssemblyPath As String)
        mDefinitionLibrary = DefinitionLibrary
        mAssemblyPath = AssemblyPath
    End Sub

    Public ReadOnly Property DefinitionLibrary() As T
        Get
            Return mDefinitionLibrary
        End Get
    End Property

    Public ReadOnly Property AssemblyPath() As String
        Get
            Return mAssemblyPath
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        If mDefinitionLibrary IsNot Nothing Then
            Try
                mDefinitionLibrary.Dispose()
            Catch ex As Exception
            End Try
            mDefinitionLibrary = Nothing
        End If
        GC.SuppressFinalize(Me)
    End Sub
End Class

Public Class PluginDefinitionLibrary
    Inherits PluginDefinition(Of IDefinePluginLibrary)
    Public Sub New(ByVal DefinitionLibrary As IDefinePluginLibrary, ByVal AssemblyPath As String)
        MyBase.New(DefinitionLibrary, AssemblyPath)
    End Sub
End Class

Public Class PluginDefinitionProject
    Inherits PluginDefinition(Of IDefinePluginProject)
    Public Sub New(ByVal DefinitionLibrary As IDefinePluginProject, ByVal AssemblyPath As String)
        MyBase.New(DefinitionLibrary, AssemblyPath)
    End Sub
End Class

''' <summary>
''' The plug-ins of one kind found in the plug-in folder (PathOfPlugin): each assembly using this
''' library whose public class implements the contract gives one entry, with an instance of that
''' class. An assembly that fails to load is reported through SendError/SendErrorEx and left out.
''' </summary>
Public MustInherit Class PluginsDefinition(Of TPlugin As IDefinePlugin, TDefinition As PluginDefinition(Of TPlugin))
    Implements IDisposable

    Public Event SendError(ByVal Name As String, ByVal Message As String)
    Public Event SendErrorEx(ByVal Name As String, ByRef Ex As Exception)

    Private mPlugins As List(Of TDefinition)

    Protected MustOverride Function CreateDefinition(ByVal Plugin As TPlugin, ByVal AssemblyPath As String) As TDefinition

    Private Sub Find()
        mPlugins = New List(Of TDefinition)
        Dim Library As String = GetType(IDefinePlugin).Assembly.GetName.Name
        For Each FileName As String In IO.Directory.GetFiles(Generals.PathOfPlugin, "*.dll")
            Dim Asm As Assembly
            Try
                Dim Reference As AssemblyName = AssemblyName.GetAssemblyName(FileName)
                If Reference.Name = Library Then Continue For
                Asm = Assembly.LoadFrom(FileName)
                Dim UsesLibrary As Boolean = False
                For Each Used As AssemblyName In Asm.GetReferencedAssemblies
                    If Used.Name = Library Then UsesLibrary = True
                Next
                If Not UsesLibrary Then Continue For
            Catch ex As BadImageFormatException
                ' Not a .NET assembly (a native DLL beside the program).
                Continue For
            Catch ex As Exception
                Dim Err As Exception = New ExceptionTranslated(Translation.Message.Bad_this_plugin, ex, IO.Path.GetFileName(FileName))
                RaiseEvent SendErrorEx(IO.Path.GetFileNameWithoutExtension(FileName), Err)
                Continue For
            End Try
            Try
                For Each Type As Type In Asm.GetTypes
                    If Type.IsPublic AndAlso Not Type.IsAbstract AndAlso GetType(TPlugin).IsAssignableFrom(Type) Then
                        mPlugins.Add(CreateDefinition(CType(Activator.CreateInstance(Type), TPlugin), FileName))
                        Exit For
                    End If
                Next
            Catch ex As Exception
                Dim Err As Exception = New ExceptionTranslated(Translation.Message.Bad_this_plugin, ex, IO.Path.GetFileName(FileName))
                RaiseEvent SendErrorEx(Asm.GetName.Name, Err)
            End Try
        Next
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            If mPlugins Is Nothing Then Find()
            Return mPlugins.Count
        End Get
    End Property

    Public ReadOnly Property Plugin(ByVal Index As Integer) As TDefinition
        Get
            If mPlugins Is Nothing Then Find()
            Return mPlugins(Index)
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        If mPlugins IsNot Nothing Then
            For Each Definition As TDefinition In mPlugins
                Definition.Dispose()
            Next
            mPlugins = Nothing
        End If
        GC.SuppressFinalize(Me)
    End Sub
End Class

''' <summary>
''' The database plug-ins (IDefinePluginLibrary) of the plug-in folder.
''' </summary>
Public Class PluginsDefinitionLibrary
    Inherits PluginsDefinition(Of IDefinePluginLibrary, PluginDefinitionLibrary)
    Protected Overrides Function CreateDefinition(ByVal Plugin As IDefinePluginLibrary, ByVal AssemblyPath As String) As PluginDefinitionLibrary
        Return New PluginDefinitionLibrary(Plugin, AssemblyPath)
    End Function
End Class

''' <summary>
''' The project plug-ins (IDefinePluginProject) of the plug-in folder.
''' </summary>
Public Class PluginsDefinitionProject
    Inherits PluginsDefinition(Of IDefinePluginProject, PluginDefinitionProject)
    Protected Overrides Function CreateDefinition(ByVal Plugin As IDefinePluginProject, ByVal AssemblyPath As String) As PluginDefinitionProject
        Return New PluginDefinitionProject(Plugin, AssemblyPath)
    End Function
End Class
