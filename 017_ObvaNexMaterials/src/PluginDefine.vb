' Wraps a plugin library for the materials parent. It forwards the plugin's identity and
' capability properties, relays its two error events, and passes on its connection, closing and
' database calls. The constructor scans the parent's plugin assembly and creates one instance of
' each public, non-abstract type that implements IGenerate; these are exposed by index. Rounding
' settings for rate, price and quantity are wrapped from the plugin at construction and wrapped
' again after each SetConnexion overload. VerificationAndCompact waits for the parent's dimension
' and VAT checks to finish, compacts through the plugin, closes and reopens the parent, then
' checks those tables again.
Imports ObvaNex.Library
Imports ObvaNex.Library.Translation

<ComClass()> _
Partial Public Class PluginDefine
  Implements IDisposable

#Region "Data"

  Private mParent As Materials_Class
  ''' <summary>
  ''' WithEvents binds the two relay handlers below to this plugin; setting the field to Nothing in
  ''' Dispose detaches them.
  ''' </summary>
  Private WithEvents mPlugin As IDefinePluginLibrary
  ''' <summary>
  ''' Filled only in the constructor, in GetTypes order, which fixes the indexes used by Generates
  ''' and ToObject.
  ''' </summary>
  Private mGenerates As List(Of IGenerate) = New List(Of IGenerate)
  Private mArroundRate As ArroundDefinition
  Private mArroundPrice As ArroundDefinition
  Private mArroundQuantity As ArroundQuantityDefinition

#End Region

#Region "Event"

  Public Event SendError(ByVal Name As String, ByVal Message As String)
  Public Event SendErrorEx(ByVal Name As String, ByRef Ex As Exception)

#End Region

#Region "Constructors/Destructors"

  Public Sub New(ByRef Parent As Materials_Class,
                 ByRef Plugin As IDefinePluginLibrary)

    If Parent Is Nothing Then Throw New ExceptionTranslated(Message.ErrorNotDefined, "Parent")
    If Plugin Is Nothing Then Throw New ExceptionTranslated(Message.ErrorNotDefined, "Plugin")

    mParent = Parent
    mPlugin = Plugin
    mArroundRate = New ArroundDefinition(mPlugin.ArroundRate)
    mArroundPrice = New ArroundDefinition(mPlugin.ArroundPrice)
    ' The quantity rounding also receives the parent, unlike the rate and price wrappers.
    mArroundQuantity = New ArroundQuantityDefinition(mParent, mPlugin.ArroundQuantity)

    For Each Type As Type In mParent.PluginAssembly.GetTypes
      ' The masked test holds when the Abstract bit is clear: for a public concrete class, Not
      ' Attributes keeps Abstract set, so the comparison is true. Interfaces and abstract classes
      ' carry the bit and are skipped, IGenerate itself included.
      If Type.IsPublic AndAlso ((Not Type.Attributes) And Reflection.TypeAttributes.Abstract) = Reflection.TypeAttributes.Abstract Then
        ' Matches the interface by its full name, ignoring case.
        Dim myInterface As Type = Type.GetInterface("ObvaNex.Library.IGenerate", True)
        If Not myInterface Is Nothing Then
          Try
            ' CreateInstance needs a public parameterless constructor; a type that lacks one or
            ' throws is skipped silently, and the scan goes on.
            mGenerates.Add(CType(mParent.PluginAssembly.CreateInstance(Type.FullName), IGenerate))
          Catch ex As Exception

          End Try
        End If
      End If
    Next

  End Sub

  ''' <summary>
  ''' Releases references only: the generators are removed from the list but not disposed, and the
  ''' plugin is not closed.
  ''' </summary>
  Public Sub Dispose() Implements System.IDisposable.Dispose
    mParent = Nothing
    mPlugin = Nothing
    mArroundRate = Nothing
    mArroundPrice = Nothing
    mArroundQuantity = Nothing
    If mGenerates IsNot Nothing Then
      mGenerates.Clear()
      mGenerates = Nothing
    End If
    GC.SuppressFinalize(Me)
  End Sub

#End Region

#Region "Properties"

  Public ReadOnly Property Name() As String
    Get
      Return mPlugin.Name
    End Get
  End Property

  Public ReadOnly Property Version() As VersionDefinition
    Get
      ' A new VersionDefinition is built from the plugin's value on every read.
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

  Public ReadOnly Property ArroundPrice() As ArroundDefinition
    Get
      Return mArroundPrice
    End Get
  End Property

  Public ReadOnly Property ArroundQuantity() As ArroundQuantityDefinition
    Get
      Return mArroundQuantity
    End Get
  End Property

  Public ReadOnly Property SymbolePrice() As String
    Get
      Return mPlugin.SymbolePrice
    End Get
  End Property

  Public Function ShowParameters() As Boolean
    ' Passes the parent's SerialDongle to the plugin and returns its result unchanged.
    Return mPlugin.ShowParameters(mParent.SerialDongle)
  End Function

  Public ReadOnly Property IsInitialized() As Boolean
    Get
      Return mPlugin.IsInitialized
    End Get
  End Property

  Public ReadOnly Property IsMoved() As Boolean
    Get
      Return mPlugin.IsMoved
    End Get
  End Property

  Public ReadOnly Property IsMovable() As Boolean
    Get
      Return mPlugin.IsMovable
    End Get
  End Property

  Public ReadOnly Property IsParametersSaved() As Boolean
    Get
      Return mPlugin.IsParametersSaved
    End Get
  End Property

  Public ReadOnly Property IsParametersSavable() As Boolean
    Get
      Return mPlugin.IsParametersSavable
    End Get
  End Property

  Public ReadOnly Property IsCanCreateNewDatabase() As Boolean
    Get
      Return mPlugin.IsCanCreateNewDatabase
    End Get
  End Property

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

  Public ReadOnly Property UseLibraryFormatIntoSaleEstimate() As Boolean
    Get
      Return mPlugin.UseLibraryFormatIntoSaleEstimate
    End Get
  End Property

#End Region

#Region "Connect"

  Friend Sub SetConnexion()
    ' The plugin connects first, then the three rounding wrappers are rebuilt from the values it
    ' reports afterwards. The other two overloads follow the same order.
    mPlugin.SetConnexion()
    mArroundRate = New ArroundDefinition(mPlugin.ArroundRate)
    mArroundPrice = New ArroundDefinition(mPlugin.ArroundPrice)
    mArroundQuantity = New ArroundQuantityDefinition(mParent, mPlugin.ArroundQuantity)
  End Sub

  Friend Sub SetConnexion(ByVal FileNameFromProject As String)
    mPlugin.SetConnexion(FileNameFromProject)
    mArroundRate = New ArroundDefinition(mPlugin.ArroundRate)
    mArroundPrice = New ArroundDefinition(mPlugin.ArroundPrice)
    mArroundQuantity = New ArroundQuantityDefinition(mParent, mPlugin.ArroundQuantity)
  End Sub

  Friend Sub SetConnexionParameters(ByVal ParametersFromProject As String)
    mPlugin.SetConnexionParameters(ParametersFromProject)
    mArroundRate = New ArroundDefinition(mPlugin.ArroundRate)
    mArroundPrice = New ArroundDefinition(mPlugin.ArroundPrice)
    mArroundQuantity = New ArroundQuantityDefinition(mParent, mPlugin.ArroundQuantity)
  End Sub

  Friend Sub Close()
    ' Only the plugin is closed; the rounding wrappers and generators stay in place.
    mPlugin.Close()
  End Sub

#End Region

#Region "Verification"

  Public Sub VerificationAndCompact()
    Dim Ex As Exception = Nothing    
    ' Polls once per second with no time limit, so this blocks for as long as the dimension table
    ' stays in checking. The VAT wait below behaves the same way.
    Do While mParent.Dimensions.InCheckingTable
      System.Threading.Thread.Sleep(1000)
    Loop
    Do While mParent.VATs.InCheckingTable
      System.Threading.Thread.Sleep(1000)
    Loop
    ' A compaction error is kept until the parent has been closed and reopened, so the parent is
    ' reopened even when compaction fails; close errors are ignored and an open error is raised
    ' when compaction succeeded.
    Try
      mPlugin.VerificationAndCompact()
    Catch excp As Exception
      Ex = excp
    End Try
    Try
      mParent.Close()
    Catch : End Try
    Try
      mParent.Open()
    Catch excp As Exception
      If Ex Is Nothing Then Ex = excp
    End Try
    ' A compaction error takes precedence over an open error; when either occurred, the table
    ' checks below are skipped.
    If Ex IsNot Nothing Then Throw Ex
    ' Reached only after a successful compaction and reopen; checks the two tables waited on at
    ' the start.
    mParent.Dimensions.CheckTable()
    mParent.VATs.CheckTable()
  End Sub

#End Region

#Region "Events"

  Private Sub mPlugin_SendError(ByVal Name As String, ByVal Message As String) Handles mPlugin.SendError
    RaiseEvent SendError(Name, Message)
  End Sub

  ''' <summary>
  ''' Ex is ByRef on both events, so an exception a handler assigns here flows back through this
  ''' relay to the plugin's raising call.
  ''' </summary>
  Private Sub mPlugin_SendErrorEx(ByVal Name As String, ByRef Ex As System.Exception) Handles mPlugin.SendErrorEx
    RaiseEvent SendErrorEx(Name, Ex)
  End Sub

#End Region

#Region "GetPlugin"

  Friend Function GetPlugin() As IDefinePluginLibrary
    ' Direct access to the wrapped plugin for code in this assembly.
    Return mPlugin
  End Function

#End Region

#Region "Generate"

  Public ReadOnly Property Generates(ByVal Index As Integer) As IGenerate
    Get
      ' Index must run from 0 to Count - 1; anything else makes List.Item throw
      ' ArgumentOutOfRangeException.
      Return mGenerates.Item(Index)
    End Get
  End Property

  Public ReadOnly Property Count() As Integer
    Get
      Return mGenerates.Count
    End Get
  End Property

  Public Function ToObject(ByVal Index As Integer) As Object
    ' Returns the same instance as Generates(Index), typed as Object.
    Return mGenerates.Item(Index)
  End Function

#End Region

  Public Sub CreateNewDatabase()
    ' Forwarded as is; the parent is not closed or reopened around it.
    mPlugin.CreateNewDatabase()
  End Sub

  Public Function GetParametersForProject() As String
    ' Joins the plugin name and its parameters with a tab: a plugin named P with parameters x=1
    ' gives P, a tab character, then x=1.
    Return mPlugin.Name + vbTab + mPlugin.GetParametersForProject
  End Function

End Class
