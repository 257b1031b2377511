Imports Library = ObvaNex.Library
Imports System.ComponentModel
Imports Materials = ObvaNex.Materials
Imports System.Threading
Imports System.Runtime.InteropServices

''' <summary>
''' Exposed to COM, this class ties together the error log, activation, loading of the plugin
''' assembly, opening of every table of a sale estimate, the interface forms and undo/redo. The
''' calls go in this order: HardDongle sets the activation flag, Initialize picks and loads the
''' plugin, Open builds the table definitions, and Show or ShowDialog displays them. Close and
''' Dispose release them. Most public methods throw Sys_BadActivation until HardDongle has
''' succeeded.
''' </summary>
<ComClass()> _
Public Class SaleEstimates_Class
  Implements IDisposable

  ''' <summary>
  ''' Holds the assembly name and version joined by an underscore. The one-argument SendError
  ''' overloads use it as the source name of every log entry they write.
  ''' </summary>
  Private ReadOnly NameOfAssembly As String = _
      System.Reflection.Assembly.GetExecutingAssembly.GetName.Name & "_" & _
      System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString
  ''' <summary>
  ''' Plugin name that Initialize uses when the registry holds no saved selection, or when the
  ''' registry key does not exist.
  ''' </summary>
  Friend Const DefaultNameOfDatabase As String = "DevisCAD - Sale Estimates"
  ''' <summary>
  ''' Created in the constructor, and every SendError overload writes through it. EraseMessages
  ''' tests it for Nothing; the other members assume it exists.
  ''' </summary>
  Private ErrorsLog As ObvaNex.Library.ErrorsLog

  ''' <summary>
  ''' The public overloads tag each entry with this assembly's name and version. The Friend
  ''' overloads let the caller choose the source name, which is how errors raised by the plugin keep
  ''' the plugin's own name.
  ''' </summary>
  Public Sub SendError(ByVal Message As String)
    ErrorsLog.Add(NameOfAssembly, Message)
  End Sub
  ''' <summary>
  ''' Exceptions go to the log as objects rather than as text, so the log receives the whole
  ''' exception and not only its message.
  ''' </summary>
  Public Sub SendError(ByRef Ex As Exception)
    ErrorsLog.Add(NameOfAssembly, Ex)
  End Sub
  Friend Sub SendError(ByVal Name As String, ByVal Message As String)
    ErrorsLog.Add(Name, Message)
  End Sub
  Friend Sub SendError(ByVal Name As String, ByRef Ex As Exception)
    ErrorsLog.Add(Name, Ex)
  End Sub
  ''' <summary>
  ''' Relays errors reported by the plugin wrapper into the same log, under the name the plugin
  ''' supplied. Handles only fires once Initialize has assigned the WithEvents field mPlugin.
  ''' </summary>
  Private Sub mPlugin_SendError(ByVal Name As String, ByVal Message As String) Handles mPlugin.SendError

    SendError(Name, Message)

  End Sub
  ''' <summary>
  ''' Does the same for exceptions raised by the plugin, keeping the plugin's source name.
  ''' </summary>
  Private Sub mPlugin_SendErrorEx(ByVal Name As String, ByRef Ex As Exception) Handles mPlugin.SendErrorEx

    SendError(Name, Ex)

  End Sub
  ''' <summary>
  ''' Opens the log file with whatever program the shell associates with its extension. Close
  ''' releases the Process component without waiting for that program or ending it. Failures are
  ''' shown in a message box and not raised to the caller.
  ''' </summary>
  Public Sub ShowMessages()
    Try
      If System.IO.File.Exists(ErrorsLog.FileName) Then
        Using P As New Process
          P.StartInfo.FileName = ErrorsLog.FileName
          P.Start()
          P.Close()
        End Using
      End If
    Catch Ex As Exception
      GeneralsMat.SendMessageBox(Me, MsgBoxStyle.Exclamation, Ex)
    End Try

  End Sub
  ''' <summary>
  ''' File.Delete does not throw when the file is already absent, so clearing an empty log passes
  ''' quietly. Other IO failures are shown in a message box.
  ''' </summary>
  Public Sub EraseMessages()
    Try
      If ErrorsLog IsNot Nothing Then System.IO.File.Delete(ErrorsLog.FileName)
    Catch Ex As Exception
      GeneralsMat.SendMessageBox(Me, MsgBoxStyle.Exclamation, Ex)
    End Try
  End Sub

  ''' <summary>
  ''' Registry subkey under the library's common path, named after this assembly. Initialize reads
  ''' the selected plugin from it under HKEY_CURRENT_USER.
  ''' </summary>
  Public Shared ReadOnly RegKey As String = Library.Generals.PathInRegistry & "\" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Name

  ''' <summary>
  ''' Places the log file, message.xml, in the application directory and writes a first entry that
  ''' records the translator culture. It then prepares one print dialog with a fresh PrintDocument,
  ''' which the Printer property shares.
  ''' </summary>
  Public Sub New()
    MyBase.New()
    ErrorsLog = New ObvaNex.Library.ErrorsLog(My.Application.Info.DirectoryPath & "\message.xml")
    SendError("SaleEstimates", "Started - " & GeneralsMat.Translator.Culture.ToString)
    mPrinter = New PrintDialog
    With mPrinter
      .UseEXDialog = True
      .Document = New System.Drawing.Printing.PrintDocument
    End With

  End Sub

  ''' <summary>
  ''' Set only through SetMaterialsLibrary. While it is Nothing, Open and ThreadingITable.Start skip
  ''' every copy of a code format from the materials library.
  ''' </summary>
  Private mMaterials As Materials.Materials_Class = Nothing

  ''' <summary>
  ''' The definition fields are built by Open from the plugin's table objects and cleared by Close.
  ''' Until Open runs, and after Close, the matching properties return Nothing.
  ''' </summary>
  Private WithEvents mDimensions As DimensionsDefinition = Nothing
  Private WithEvents mVATs As VATsDefinition = Nothing
  Private WithEvents mGeneralities As GeneralitiesDefinition = Nothing
  Private WithEvents mQuantitative As QuantitativeDefinition = Nothing
  Private WithEvents mLocations As LocationsDefinition = Nothing
  Private WithEvents mEstimatedSpecifications As EstimatedSpecificationsDefinition = Nothing
  Private WithEvents mArticles As ArticlesDefinition = Nothing
  Private WithEvents mBuildingContract As BuildingContractDefinition = Nothing
  Private WithEvents mTechnicalSpecifications As TechnicalSpecificationsDefinition = Nothing
  Private WithEvents mContractors As ContractorsDefinition = Nothing
  Private WithEvents mUserParameters As UserParameters = Nothing
  ''' <summary>
  ''' Wrapper around the plugin instance that Initialize creates. Open, Close, the ReadOnly property
  ''' and the undo transactions all go through it.
  ''' </summary>
  Private WithEvents mPlugin As PluginDefine = Nothing
  ''' <summary>
  ''' Created by Initialize once a plugin has been found, and disposed in Dispose.
  ''' </summary>
  Private mGenerates As Generates = Nothing
  ''' <summary>
  ''' Built by HardDongle from the Major, Minor and Revision it is given, with the build number
  ''' fixed at 0.
  ''' </summary>
  Private mVersion As VersionDefinition
  ''' <summary>
  ''' The key string passed to HardDongle, stored even when the activation that follows fails.
  ''' SerialDongle exposes it.
  ''' </summary>
  Private mSerialDongle As String = ""
  ''' <summary>
  ''' Activation flag. Only HardDongle sets it, and each guarded method compares it with 6, throwing
  ''' Sys_BadActivation on any other value.
  ''' </summary>
  Private bHaveDongle As Int16 = 0
  ''' <summary>
  ''' The plugin assembly loaded by Initialize. Open scans its types again to find the table
  ''' classes.
  ''' </summary>
  Private objDLL As Reflection.Assembly = Nothing
  ''' <summary>
  ''' Path of the project file. Initialize sets it; when it is empty, Open replaces it with a new
  ''' temporary file name.
  ''' </summary>
  Private memFileName As String = ""
  ''' <summary>
  ''' The single interface form. Every Show and ShowDialog first closes the previous one through
  ''' Hidden, then creates a new one.
  ''' </summary>
  Private fDiag As frmInterface
  Private mPrinter As PrintDialog
  ''' <summary>
  ''' Undo stack. Its DoUndo and DoRedo events come to Undo_DoUndo and Undo_DoRedo, which replay the
  ''' rows of a group against the tables.
  ''' </summary>
  Private WithEvents mUndo As New Undo


  ''' <summary>
  ''' Friend code raises this through RaiseShowAbout, so that a host handling the event can show its
  ''' own about box.
  ''' </summary>
  Public Event ShowAbout()
  Friend Sub RaiseShowAbout()
    RaiseEvent ShowAbout()
  End Sub
  ''' <summary>
  ''' Same pattern as ShowAbout, passing on the help topic Id the caller asked for.
  ''' </summary>
  Public Event ShowHelp(ByVal Id As Integer)
  Friend Sub RaiseShowHelp(ByVal Id As Integer)
    RaiseEvent ShowHelp(Id)
  End Sub


  ''' <summary>
  ''' Hidden from COM. Each instance carries one table so that the table's Initializes can run on
  ''' its own thread. It keeps the parent, the table, the plugin wrapper and the table name used to
  ''' choose which materials format applies.
  ''' </summary>
  <ComVisible(False)> _
  Private Class ThreadingITable
    Implements IDisposable
    Private mParent As SaleEstimates_Class
    Private mTable As Library.ITable
    Private mPlugin As PluginDefine
    Private mWho As ObvaNex.SaleEstimates.TableOfSaleEstimates.Name
    ''' <summary>
    ''' The ByRef parameters are only copied into fields; the caller's variables are never
    ''' reassigned.
    ''' </summary>
    Public Sub New(ByRef Sale As SaleEstimates_Class, _
                   ByRef Table As Library.ITable, _
                   ByRef Plugin As PluginDefine, _
                   ByVal Who As ObvaNex.SaleEstimates.TableOfSaleEstimates.Name)
      mParent = Sale
      mTable = Table
      mPlugin = Plugin
      mWho = Who
    End Sub
    ''' <summary>
    ''' Only drops the references and does not dispose the table. Open keeps using the table objects
    ''' after disposing these wrappers.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
      mParent = Nothing
      mTable = Nothing
      mPlugin = Nothing
    End Sub
    ''' <summary>
    ''' Thread entry point. It initializes the table with the plugin's underlying object, then may
    ''' copy code settings from the materials library. Exceptions are logged through the parent and
    ''' not rethrown, because an exception escaping a thread started with Thread ends the process.
    ''' </summary>
    Public Sub Start()
      Try
        mTable.Initializes(mPlugin.GetPlugin)
        ' Copying happens only when all four tests pass: a materials library is set, the table
        ' implements ITable1, the name is not negative, and the materials plugin's
        ' UseLibraryFormatIntoSaleEstimate option is on.
        If mParent.Materials IsNot Nothing AndAlso TypeOf mTable Is Library.ITable1 AndAlso mWho >= 0 AndAlso mParent.Materials.Plugin.UseLibraryFormatIntoSaleEstimate Then
          Dim T As Library.ITable1 = CType(mTable, Library.ITable1)
          ' Only five names map to a materials table, and EstimatedSpecifications takes its
          ' settings from the materials Works table. Any other name, such as Dimensions, VAT or
          ' BatchAllocation, falls through with nothing copied.
          Select Case mWho
            Case ObvaNex.SaleEstimates.TableOfSaleEstimates.Name.Articles
              ' A materials table that is not loaded leaves this table's code format as
              ' Initializes set it.
              If mParent.Materials.Articles IsNot Nothing Then
                T.CodeFormat = mParent.Materials.Articles.CodeFormat
                T.CodeDelimitation = mParent.Materials.Articles.CodeDelimitation
                T.AutoResizeCodeFormat = mParent.Materials.Articles.AutoResizeCodeFormat
              End If

            Case ObvaNex.SaleEstimates.TableOfSaleEstimates.Name.BuildingContract
              If mParent.Materials.BuildingContract IsNot Nothing Then
                T.CodeFormat = mParent.Materials.BuildingContract.CodeFormat
                T.CodeDelimitation = mParent.Materials.BuildingContract.CodeDelimitation
                T.AutoResizeCodeFormat = mParent.Materials.BuildingContract.AutoResizeCodeFormat
              End If

            Case ObvaNex.SaleEstimates.TableOfSaleEstimates.Name.Contractors
              If mParent.Materials.Contractors IsNot Nothing Then
                T.CodeFormat = mParent.Materials.Contractors.CodeFormat
                T.CodeDelimitation = mParent.Materials.Contractors.CodeDelimitation
                T.AutoResizeCodeFormat = mParent.Materials.Contractors.AutoResizeCodeFormat
              End If

            Case ObvaNex.SaleEstimates.TableOfSaleEstimates.Name.EstimatedSpecifications
              If mParent.Materials.Works IsNot Nothing Then
                T.CodeFormat = mParent.Materials.Works.CodeFormat
                T.CodeDelimitation = mParent.Materials.Works.CodeDelimitation
                T.AutoResizeCodeFormat = mParent.Materials.Works.AutoResizeCodeFormat
              End If

            Case ObvaNex.SaleEstimates.TableOfSaleEstimates.Name.TechnicalSpecifications
              If mParent.Materials.TechnicalSpecifications IsNot Nothing Then
                T.CodeFormat = mParent.Materials.TechnicalSpecifications.CodeFormat
                T.CodeDelimitation = mParent.Materials.TechnicalSpecifications.CodeDelimitation
                T.AutoResizeCodeFormat = mParent.Materials.TechnicalSpecifications.AutoResizeCodeFormat
              End If
          End Select
        End If
      Catch Ex As Exception
        ' Logged under this assembly's name; the thread then ends normally, so the caller's Join
        ' still returns.
        mParent.SendError(Ex)
      End Try
    End Sub
  End Class

#Region " Mise en place d'un distributeur  "
  ''' <summary>
  ''' Requires a key string of at least 10 characters and stores it. It then requires Major to equal
  ''' this assembly's major version and KeyCode to be non-empty, and tests KeyCode against a value
  ''' derived from the current date and Major. On success it sets the flag and builds the version
  ''' object; any failure throws Sys_BadActivation. CInt throws if KeyCode is not numeric.
  ''' </summary>
  Public Sub HardDongle(ByVal KeyCode As String, ByVal ProductKeyOrelseSerialDongle As String, ByVal Major As Integer, ByVal Minor As Integer, ByVal Revision As Integer)
    If ProductKeyOrelseSerialDongle.Length < 10 Then Throw New Library.ExceptionTranslated(Library.Translation.Message.Sys_BadActivation)

    mSerialDongle = ProductKeyOrelseSerialDongle
    If Major = Reflection.Assembly.GetExecutingAssembly.GetName.Version.Major And KeyCode.Length > 0 Then
      ' The test reads today's month, day and year, so its outcome depends on the date of the
      ' call. "/" is floating-point division here, so the quotient must equal Major exactly.
      If ((((CInt(KeyCode) - ((Now.Month + 10) * (Now.Day + 55))) / (Now.Year * 3)) = Major)) Then
        bHaveDongle = 6
      End If
    Else
      ' A major version that does not match throws at once, without touching the flag.
      Throw New Library.ExceptionTranslated(Library.Translation.Message.Sys_BadActivation)
    End If
    ' Covers the path where the version matched but the KeyCode test failed.
    If bHaveDongle <> 6 Then Throw New Library.ExceptionTranslated(Library.Translation.Message.Sys_BadActivation)

    ' Built only after activation, so Major is known to equal the assembly's own major version
    ' here.
    mVersion = New VersionDefinition(New System.Version(Major, Minor, 0, Revision))

  End Sub
#End Region

#Region " Lecture du fichier de données "

  ''' <summary>
  ''' An empty project path makes Open create a temporary project file later.
  ''' </summary>
  Public Sub Initialize()
    Initialize("")
  End Sub
  ''' <summary>
  ''' Reads the saved plugin name from the value SaleEstimates_SelectedPlugin under RegKey in
  ''' HKEY_CURRENT_USER. A missing key or value falls back to DefaultNameOfDatabase. Registry errors
  ''' are logged under the assembly name and rethrown.
  ''' </summary>
  Public Sub Initialize(ByVal ProjectFile As String)
    Dim PluggedIn As String = DefaultNameOfDatabase
    Try
      Using MyKey As Microsoft.Win32.RegistryKey = _
        My.Computer.Registry.CurrentUser.OpenSubKey(RegKey, False)
        If MyKey IsNot Nothing Then PluggedIn = CStr(MyKey.GetValue("SaleEstimates_SelectedPlugin", PluggedIn))
      End Using
    Catch Ex As Exception
      Me.SendError(System.Reflection.Assembly.GetExecutingAssembly.GetName.Name, Ex)
      Throw
    End Try
    Initialize(ProjectFile, PluggedIn)

  End Sub

  ''' <summary>
  ''' Closes any open form and checks activation. It then walks the registered plugins for the one
  ''' whose IDefinePlugin name equals PluginName, loads that assembly and wraps its first public,
  ''' concrete type implementing IDefinePluginProject. On success it stores the project path and
  ''' creates Generates. An unknown name, or a plugin without a usable type, is logged and thrown as
  ''' Sys_InterfaceNotModuleValid.
  ''' </summary>
  Public Sub Initialize(ByVal ProjectFile As String, ByVal PluginName As String)
    Hidden()
    If bHaveDongle <> 6 Then Throw New Library.ExceptionTranslated(Library.Translation.Message.Sys_BadActivation)

    Using Plugins As New Library.PluginsDefinitionProject
      ' These handlers pass errors from the plugin list into the log while it is being read. Every
      ' exit path removes them, so the list, disposed by Using, keeps no reference to this object.
      AddHandler Plugins.SendError, AddressOf SendError
      AddHandler Plugins.SendErrorEx, AddressOf SendError

      For P As Integer = 0 To Plugins.Count - 1
        ' Each entry is either kept, when its name matches, or disposed before the loop moves on.
        Dim Plug As ObvaNex.Library.PluginDefinitionProject = Plugins.Plugin(P)
        If CType(Plug.DefinitionLibrary, Library.IDefinePlugin).Name = PluginName Then
          ' LoadFrom loads the assembly from the path recorded for the plugin. objDLL keeps it for
          ' Open's scan of the table classes.
          objDLL = Reflection.Assembly.LoadFrom(Plug.AssemblyPath)

          For Each ClassType As Type In objDLL.GetTypes
            ' Skips non-public types, and abstract types, which CreateInstance could not build.
            If ClassType.IsPublic AndAlso (ClassType.Attributes And System.Reflection.TypeAttributes.Abstract) <> System.Reflection.TypeAttributes.Abstract Then
              ' The True argument makes the interface name match ignore case.
              Dim args As Type = ClassType.GetInterface("ObvaNex.Library.IDefinePluginProject", True)
              If args IsNot Nothing Then
                Try
                  ' CreateInstance uses the type's parameterless constructor. A constructor that
                  ' throws leaves mPlugin at Nothing, and the check below reports the module as
                  ' invalid.
                  mPlugin = New PluginDefine(Me, CType(objDLL.CreateInstance(ClassType.FullName), Library.IDefinePluginProject))
                  ' Only the first matching type is used, even when the assembly holds several.
                  Exit For
                Catch Ex As Exception
                  mPlugin = Nothing
                  Exit For
                End Try
              End If
            End If
          Next
          ' Reached when no type implements the interface or when building it failed. The error
          ' names the interface that was expected.
          If mPlugin Is Nothing Then
            RemoveHandler Plugins.SendError, AddressOf SendError
            RemoveHandler Plugins.SendErrorEx, AddressOf SendError
            Dim ExPlugin As New Library.ExceptionTranslated(Library.Translation.Message.Sys_InterfaceNotModuleValid, "IDefinePluginProject")
            Me.SendError(Reflection.Assembly.GetExecutingAssembly.GetName.Name, ExPlugin)
            Throw ExPlugin
          Else
            RemoveHandler Plugins.SendError, AddressOf SendError
            RemoveHandler Plugins.SendErrorEx, AddressOf SendError
            ' The project path is remembered for Open. An empty path here makes Open create a
            ' temporary file.
            memFileName = ProjectFile
            mGenerates = New Generates(Me)

          End If
          ' Leaving from inside Using still disposes the plugin list.
          Exit Sub
        Else
          ' Entries that do not match are disposed as soon as they are checked.
          Plug.Dispose()
        End If
      Next
      RemoveHandler Plugins.SendError, AddressOf SendError
      RemoveHandler Plugins.SendErrorEx, AddressOf SendError

    End Using

    ' Reached only when no registered plugin carries the requested name. The name is put into the
    ' error text.
    Dim ExName As New Library.ExceptionTranslated(Library.Translation.Message.Sys_InterfaceNotModuleValid, "PluginName=" & PluginName)
    Me.SendError(Reflection.Assembly.GetExecutingAssembly.GetName.Name, ExName)
    Throw ExName

  End Sub

  ''' <summary>
  ''' Opens the whole project without the InitializeIt step.
  ''' </summary>
  Public Sub Open(ByVal [ReadOnly] As Boolean)
    Open([ReadOnly], False, False)
  End Sub
  ''' <summary>
  ''' With InitializeIt True, Open also seeds the code formats of empty tables from the materials
  ''' library and runs the Dimensions check.
  ''' </summary>
  Public Sub Open(ByVal [ReadOnly] As Boolean, ByVal InitializeIt As Boolean)
    Open([ReadOnly], InitializeIt, False)
  End Sub
  ''' <summary>
  ''' Template-only mode: only generalities, VAT, user parameters and the lookup tables are
  ''' initialized and wrapped.
  ''' </summary>
  Public Sub OpenForUpdateTemplate()
    Open(False, False, True)
  End Sub
  ''' <summary>
  ''' Needs activation and a successful Initialize. It creates every table class found in the plugin
  ''' assembly, opens or creates the project file, then initializes each table through
  ''' ThreadingITable on its own thread. Afterwards it wraps the tables in definition objects.
  ''' Dimensions and EstimatedSpecifications are mandatory; any other table may be missing, and its
  ''' definition then stays Nothing.
  ''' </summary>
  Private Sub Open(ByVal [ReadOnly] As Boolean, ByVal InitializeIt As Boolean, ByVal UpdateTemplateOnly As Boolean)
    Hidden()

    If bHaveDongle <> 6 Then Throw New Library.ExceptionTranslated(Library.Translation.Message.Sys_BadActivation)
    ' Initialize has not succeeded, so there is no plugin to open the file with.
    If mPlugin Is Nothing Then
      Dim ExNoPlugin As New Library.ExceptionTranslated(Library.Translation.Message.Sys_ID_04)
      Me.SendError(System.Reflection.Assembly.GetExecutingAssembly.GetName.Name, ExNoPlugin)
      Throw ExNoPlugin
    End If

    Try
      Dim objGenerality As Library.ITable1 = Nothing
      Dim objEstimatedSpecifications As Library.ITable1 = Nothing
      Dim objChargesFromTotalCost As Library.ITable2 = Nothing
      Dim objChargesFromTotalProduct As Library.ITable2 = Nothing
      Dim objQuantitative As Library.ITable1 = Nothing
      Dim objLocations As Library.ITable1 = Nothing
      Dim objBatch As Library.ITable2 = Nothing
      Dim objBatchAllocation As Library.ITable1 = Nothing
      Dim objTypes As Library.ITable1 = Nothing
      Dim objStatus As Library.ITable1 = Nothing
      Dim objCivilities As Library.ITable1 = Nothing
      Dim objArticles As Library.ITable1 = Nothing
      Dim objBuildingContract As Library.ITable1 = Nothing
      Dim objTechnicalSpecifications As Library.ITable1 = Nothing
      Dim objDimensions As Library.ITable1 = Nothing
      Dim objLinkAE As Library.ITable2 = Nothing
      Dim objLinkAW As Library.ITable2 = Nothing
      Dim objLinkAT As Library.ITable2 = Nothing
      Dim objLinkAC As Library.ITable2 = Nothing
      Dim objArticles_ContractorsLink As Library.ITable2 = Nothing
      Dim objContractors As Library.ITable1 = Nothing
      Dim objVATs As Library.ITable1 = Nothing
      Dim objEstimatedSpecifications_Quantitative_Links As Library.ITable3 = Nothing
      Dim objUserParameters As Library.ITable1 = Nothing

      ' Table classes are matched by the last segment of their full name in lower case. For
      ' example, Plugin.Tables.VATs becomes "vats" and lands in objVATs. The interfaces are tried
      ' in the order ITable1, ITable2, ITable3, so a type implementing ITable1 is never checked
      ' against the ITable2 names. Unknown names are ignored, and of two types sharing a last
      ' segment, the one later in GetTypes wins.
      Dim td() As Type = objDLL.GetTypes
      For Each ClassType As Type In td
        If ClassType.IsPublic AndAlso (ClassType.Attributes And System.Reflection.TypeAttributes.Abstract) <> System.Reflection.TypeAttributes.Abstract Then
          Dim interfaceType As Type = ClassType.GetInterface("ObvaNex.Library.ITable1", True)
          If interfaceType IsNot Nothing Then
            Dim parts As String() = Split(ClassType.FullName.ToLower, ".")
            Select Case parts(parts.Length - 1)
              Case "generalities" : objGenerality = CType(objDLL.CreateInstance(ClassType.FullName), Library.ITable1)
              Case "quantitative" : objQuantitative = CType(objDLL.CreateInstance(ClassType.FullName), Library.ITable1)
              Case "locations" : objLocations = CType(objDLL.CreateInstance(ClassType.FullName), Library.ITable1)
              Case "estimatedspecifications" : objEstimatedSpecifications = CType(objDLL.CreateInstance(ClassType.FullName), Library.ITable1)
              Case "articles" : objArticles = CType(objDLL.CreateInstance(ClassType.FullName), Library.ITable1)
              Case "buildingcontract" : objBuildingContract = CType(objDLL.CreateInstance(ClassType.FullName), Library.ITable1)
              Case "technicalspecifications" : objTechnicalSpecifications = CType(objDLL.CreateInstance(ClassType.FullName), Library.ITable1)
              Case "vats" : objVATs = CType(objDLL.CreateInstance(ClassType.FullName), Library.ITable1)
              Case "dimensions" : objDimensions = CType(objDLL.CreateInstance(ClassType.FullName), Library.ITable1)
              Case "contractors" : objContractors = CType(objDLL.CreateInstance(ClassType.FullName), Library.ITable1)
              Case "userparameters" : objUserParameters = CType(objDLL.CreateInstance(ClassType.FullName), Library.ITable1)
              Case "batchallocation" : objBatchAllocation = CType(objDLL.CreateInstance(ClassType.FullName), Library.ITable1)
              Case "types" : objTypes = CType(objDLL.CreateInstance(ClassType.FullName), Library.ITable1)
              Case "status" : objStatus = CType(objDLL.CreateInstance(ClassType.FullName), Library.ITable1)
              Case "civilities" : objCivilities = CType(objDLL.CreateInstance(ClassType.FullName), Library.ITable1)
            End Select
          Else
            interfaceType = ClassType.GetInterface("ObvaNex.Library.ITable2", True)
            If interfaceType IsNot Nothing Then
              Dim parts As String() = Split(ClassType.FullName.ToLower, ".")
              Select Case parts(parts.Length - 1)
                Case "batch" : objBatch = CType(objDLL.CreateInstance(ClassType.FullName), Library.ITable2)
                Case "chargesfromtotalcost" : objChargesFromTotalCost = CType(objDLL.CreateInstance(ClassType.FullName), Library.ITable2)
                Case "chargesfromtotalproduct" : objChargesFromTotalProduct = CType(objDLL.CreateInstance(ClassType.FullName), Library.ITable2)
                ' The works link table goes into objLinkAE and the articles link table into
                ' objLinkAW; the constructors below receive them in that order.
                Case "estimatedspecification_works_links" : objLinkAE = CType(objDLL.CreateInstance(ClassType.FullName), Library.ITable2)
                Case "estimatedspecification_articles_links" : objLinkAW = CType(objDLL.CreateInstance(ClassType.FullName), Library.ITable2)
                Case "estimatedspecification_technicalspecifications_links" : objLinkAT = CType(objDLL.CreateInstance(ClassType.FullName), Library.ITable2)
                Case "estimatedspecification_contractors_links" : objLinkAC = CType(objDLL.CreateInstance(ClassType.FullName), Library.ITable2)
                Case "article_contractors_links" : objArticles_ContractorsLink = CType(objDLL.CreateInstance(ClassType.FullName), Library.ITable2)
              End Select
            Else
              interfaceType = ClassType.GetInterface("ObvaNex.Library.ITable3", True)
              If interfaceType IsNot Nothing Then
                Dim parts As String() = Split(ClassType.FullName.ToLower, ".")
                Select Case parts(parts.Length - 1)
                  Case "estimatedspecification_quantitative_links" : objEstimatedSpecifications_Quantitative_Links = CType(objDLL.CreateInstance(ClassType.FullName), Library.ITable3)
                End Select
              End If
            End If
          End If
        End If
      Next
      ' Len returns a non-zero number for a non-empty path, which counts as True here, so an
      ' existing project is opened. Otherwise a new temporary project is created.
      If Len(memFileName) Then
        mPlugin.Open(memFileName)
      Else
        Dim i As Long = 0
        ' {0} is replaced by a counter until a free name turns up. For example, if tmpSale_0.mdb
        ' exists and tmpSale_1.mdb does not, the project becomes tmpSale_1.mdb in the user's temp
        ' folder.
        memFileName = My.Computer.FileSystem.SpecialDirectories.Temp & "\tmpSale_{0}.mdb"
        Do While System.IO.File.Exists(String.Format(memFileName, i))
          i += 1
        Loop
        memFileName = String.Format(memFileName, i)
        mPlugin.NewProject(memFileName)
      End If

      ' Read-only mode is applied to the plugin only when it differs from the plugin's current
      ' state.
      If mPlugin.ReadOnly <> [ReadOnly] Then
        CType(mPlugin.GetPlugin, Library.IDefinePlugin).SetReadOnly([ReadOnly])
      End If
      ' Checked after the file is open and before any table is initialized, so a plugin missing
      ' either table fails early.
      If objEstimatedSpecifications Is Nothing Then
        Throw New Library.ExceptionTranslated(Library.Translation.Message.Sys_ID_05, "EstimatedSpecifications")
      End If

      If objDimensions Is Nothing Then
        Throw New Library.ExceptionTranslated(Library.Translation.Message.Sys_ID_05, "Dimensions")
      End If

      '"Dimensions"
      Dim LDimensions As New SaleEstimates_Class.ThreadingITable(Me, objDimensions, mPlugin, TableOfSaleEstimates.Name.Dimensions)
      ' Dimensions always runs on its own thread but is joined at once, so it finishes before any
      ' other table starts. Template-only mode skips it.
      Dim TDimensions As Thread = Nothing
      If Not UpdateTemplateOnly Then
        TDimensions = New Thread(AddressOf LDimensions.Start)
        TDimensions.Start()
        TDimensions.Join()
      End If

      '"Estimated Specifications"
      Dim LEstimatedSpecifications As New SaleEstimates_Class.ThreadingITable(Me, objEstimatedSpecifications, mPlugin, TableOfSaleEstimates.Name.EstimatedSpecifications)
      Dim TEstimatedSpecifications As Thread = Nothing
      If Not UpdateTemplateOnly Then
        TEstimatedSpecifications = New Thread(AddressOf LEstimatedSpecifications.Start)
        TEstimatedSpecifications.Start()
        ' When the plugin is not multithreaded, each thread is joined right after it starts, so
        ' tables initialize strictly one after another in the order written. When it is
        ' multithreaded, they overlap and are joined further down.
        If Not mPlugin.MultiThread Then TEstimatedSpecifications.Join()
      End If

      ' Every wrapper and thread is declared up front, so the later joins and disposals can test
      ' each one for Nothing whatever branches ran.
      Dim LGenerality As SaleEstimates_Class.ThreadingITable = Nothing
      Dim LQuantitative As SaleEstimates_Class.ThreadingITable = Nothing
      Dim LLocations As SaleEstimates_Class.ThreadingITable = Nothing
      Dim LArticles As SaleEstimates_Class.ThreadingITable = Nothing
      Dim LBuildingContract As SaleEstimates_Class.ThreadingITable = Nothing
      Dim LTechnicalSpecifications As SaleEstimates_Class.ThreadingITable = Nothing
      Dim LVATs As SaleEstimates_Class.ThreadingITable = Nothing
      Dim LContractors As SaleEstimates_Class.ThreadingITable = Nothing
      Dim LUserParameters As SaleEstimates_Class.ThreadingITable = Nothing
      Dim LBatch As SaleEstimates_Class.ThreadingITable = Nothing
      Dim LBatchAllocation As SaleEstimates_Class.ThreadingITable = Nothing
      Dim LChargesFromTotalCost As SaleEstimates_Class.ThreadingITable = Nothing
      Dim LChargesFromTotalProduct As SaleEstimates_Class.ThreadingITable = Nothing
      Dim LTypes As SaleEstimates_Class.ThreadingITable = Nothing
      Dim LStatus As SaleEstimates_Class.ThreadingITable = Nothing
      Dim LCivilities As SaleEstimates_Class.ThreadingITable = Nothing
      Dim LQuantitativeLink As SaleEstimates_Class.ThreadingITable = Nothing
      Dim LWorksLink As SaleEstimates_Class.ThreadingITable = Nothing
      Dim LArticlesLink As SaleEstimates_Class.ThreadingITable = Nothing
      Dim LTechnicalSpecificationsLink As SaleEstimates_Class.ThreadingITable = Nothing
      Dim LContractorsLink As SaleEstimates_Class.ThreadingITable = Nothing
      Dim LArticles_ContractorsLink As SaleEstimates_Class.ThreadingITable = Nothing

      Dim TGenerality As Thread = Nothing
      Dim TQuantitative As Thread = Nothing
      Dim TLocations As Thread = Nothing
      Dim TArticles As Thread = Nothing
      Dim TBuildingContract As Thread = Nothing
      Dim TTechnicalSpecifications As Thread = Nothing
      Dim TVATs As Thread = Nothing
      Dim TContractors As Thread = Nothing
      Dim TUserParameters As Thread = Nothing
      Dim TBatch As Thread = Nothing
      Dim TBatchAllocation As Thread = Nothing
      Dim TChargesFromTotalCost As Thread = Nothing
      Dim TChargesFromTotalProduct As Thread = Nothing
      Dim TTypes As Thread = Nothing
      Dim TStatus As Thread = Nothing
      Dim TCivilities As Thread = Nothing
      Dim TQuantitativeLink As Thread = Nothing
      Dim TWorksLink As Thread = Nothing
      Dim TArticlesLink As Thread = Nothing
      Dim TTechnicalSpecificationsLink As Thread = Nothing
      Dim TContractorsLink As Thread = Nothing
      Dim TArticles_ContractorsLink As Thread = Nothing

      '"Generalities"
      If objGenerality IsNot Nothing Then
        LGenerality = New SaleEstimates_Class.ThreadingITable(Me, objGenerality, mPlugin, TableOfSaleEstimates.Name.Generals)
        TGenerality = New Thread(AddressOf LGenerality.Start)
        TGenerality.Start()
        If Not mPlugin.MultiThread Then TGenerality.Join()
      End If

      ' Template-only mode skips these project tables, so their threads stay Nothing.
      If Not UpdateTemplateOnly Then
        '"Quantitative"
        If objQuantitative IsNot Nothing Then
          LQuantitative = New SaleEstimates_Class.ThreadingITable(Me, objQuantitative, mPlugin, TableOfSaleEstimates.Name.Quantitative)
          TQuantitative = New Thread(AddressOf LQuantitative.Start)
          TQuantitative.Start()
          If Not mPlugin.MultiThread Then TQuantitative.Join()
        End If

        '"Locations"
        If objLocations IsNot Nothing Then
          LLocations = New SaleEstimates_Class.ThreadingITable(Me, objLocations, mPlugin, TableOfSaleEstimates.Name.Locations)
          TLocations = New Thread(AddressOf LLocations.Start)
          TLocations.Start()
          If Not mPlugin.MultiThread Then TLocations.Join()
        End If

        '"Articles"
        If objArticles IsNot Nothing Then
          LArticles = New SaleEstimates_Class.ThreadingITable(Me, objArticles, mPlugin, TableOfSaleEstimates.Name.Articles)
          TArticles = New Thread(AddressOf LArticles.Start)
          TArticles.Start()
          If Not mPlugin.MultiThread Then TArticles.Join()
        End If

        '"Building Contract"
        If objBuildingContract IsNot Nothing Then
          LBuildingContract = New SaleEstimates_Class.ThreadingITable(Me, objBuildingContract, mPlugin, TableOfSaleEstimates.Name.BuildingContract)
          TBuildingContract = New Thread(AddressOf LBuildingContract.Start)
          TBuildingContract.Start()
          If Not mPlugin.MultiThread Then TBuildingContract.Join()
        End If

        '"Technical Specifications"
        If objTechnicalSpecifications IsNot Nothing Then
          LTechnicalSpecifications = New SaleEstimates_Class.ThreadingITable(Me, objTechnicalSpecifications, mPlugin, TableOfSaleEstimates.Name.TechnicalSpecifications)
          TTechnicalSpecifications = New Thread(AddressOf LTechnicalSpecifications.Start)
          TTechnicalSpecifications.Start()
          If Not mPlugin.MultiThread Then TTechnicalSpecifications.Join()
        End If

        '"Contractors"
        If objContractors IsNot Nothing Then
          LContractors = New SaleEstimates_Class.ThreadingITable(Me, objContractors, mPlugin, TableOfSaleEstimates.Name.Contractors)
          TContractors = New Thread(AddressOf LContractors.Start)
          TContractors.Start()
          If Not mPlugin.MultiThread Then TContractors.Join()
        End If
      End If

      '"VAT"
      If objVATs IsNot Nothing Then
        LVATs = New SaleEstimates_Class.ThreadingITable(Me, objVATs, mPlugin, TableOfSaleEstimates.Name.VAT)
        TVATs = New Thread(AddressOf LVATs.Start)
        TVATs.Start()
        If Not mPlugin.MultiThread Then TVATs.Join()
      End If

      '"UserParameters"
      If objUserParameters IsNot Nothing Then
        LUserParameters = New SaleEstimates_Class.ThreadingITable(Me, objUserParameters, mPlugin, TableOfSaleEstimates.Name.UserParameters)
        TUserParameters = New Thread(AddressOf LUserParameters.Start)
        TUserParameters.Start()
        If Not mPlugin.MultiThread Then TUserParameters.Join()
      End If

      ' When the plugin sets ImportLinkAfterTable, all main table threads are joined in
      ' multithread mode before any lookup or link table starts, so the link tables initialize
      ' after the tables they refer to. Otherwise, the Else branch starts the same lookup and link
      ' tables without that wait.
      If CType(mPlugin.GetPlugin, Library.IDefinePlugin).ImportLinkAfterTable Then

        If mPlugin.MultiThread Then
          If TGenerality IsNot Nothing Then TGenerality.Join()
          If TQuantitative IsNot Nothing Then TQuantitative.Join()
          If TLocations IsNot Nothing Then TLocations.Join()
          If TArticles IsNot Nothing Then TArticles.Join()
          If TBuildingContract IsNot Nothing Then TBuildingContract.Join()
          If TTechnicalSpecifications IsNot Nothing Then TTechnicalSpecifications.Join()
          If TVATs IsNot Nothing Then TVATs.Join()
          If TContractors IsNot Nothing Then TContractors.Join()
          If TUserParameters IsNot Nothing Then TUserParameters.Join()
          If TEstimatedSpecifications IsNot Nothing Then TEstimatedSpecifications.Join()
        End If

        '"Charges from total cost"
        If objChargesFromTotalCost IsNot Nothing Then
          ' Name.None passes over the materials format copying in ThreadingITable.Start, since
          ' lookup and link tables have no library format.
          LChargesFromTotalCost = New SaleEstimates_Class.ThreadingITable(Me, objChargesFromTotalCost, mPlugin, TableOfSaleEstimates.Name.None)
          TChargesFromTotalCost = New Thread(AddressOf LChargesFromTotalCost.Start)
          TChargesFromTotalCost.Start()
          If Not mPlugin.MultiThread Then TChargesFromTotalCost.Join()
        End If

        '"Charges from total product"
        If objChargesFromTotalProduct IsNot Nothing Then
          LChargesFromTotalProduct = New SaleEstimates_Class.ThreadingITable(Me, objChargesFromTotalProduct, mPlugin, TableOfSaleEstimates.Name.None)
          TChargesFromTotalProduct = New Thread(AddressOf LChargesFromTotalProduct.Start)
          TChargesFromTotalProduct.Start()
          If Not mPlugin.MultiThread Then TChargesFromTotalProduct.Join()
        End If

        '"Types"
        If objTypes IsNot Nothing Then
          LTypes = New SaleEstimates_Class.ThreadingITable(Me, objTypes, mPlugin, TableOfSaleEstimates.Name.None)
          TTypes = New Thread(AddressOf LTypes.Start)
          TTypes.Start()
          If Not mPlugin.MultiThread Then TTypes.Join()
        End If

        '"Status"
        If objStatus IsNot Nothing Then
          LStatus = New SaleEstimates_Class.ThreadingITable(Me, objStatus, mPlugin, TableOfSaleEstimates.Name.None)
          TStatus = New Thread(AddressOf LStatus.Start)
          TStatus.Start()
          If Not mPlugin.MultiThread Then TStatus.Join()
        End If

        '"Civilities"
        If objCivilities IsNot Nothing Then
          LCivilities = New SaleEstimates_Class.ThreadingITable(Me, objCivilities, mPlugin, TableOfSaleEstimates.Name.None)
          TCivilities = New Thread(AddressOf LCivilities.Start)
          TCivilities.Start()
          If Not mPlugin.MultiThread Then TCivilities.Join()
        End If

        ' Batch, batch allocation and every link table are project data, so template-only mode
        ' skips them.
        If Not UpdateTemplateOnly Then
          '"Batch"
          If objBatch IsNot Nothing Then
            LBatch = New SaleEstimates_Class.ThreadingITable(Me, objBatch, mPlugin, TableOfSaleEstimates.Name.None)
            TBatch = New Thread(AddressOf LBatch.Start)
            TBatch.Start()
            If Not mPlugin.MultiThread Then TBatch.Join()
          End If

          '"Batch Allocation"
          If objBatchAllocation IsNot Nothing Then
            ' BatchAllocation passes its own name, but Start's Select has no case for it, so
            ' nothing is copied for it either.
            LBatchAllocation = New SaleEstimates_Class.ThreadingITable(Me, objBatchAllocation, mPlugin, TableOfSaleEstimates.Name.BatchAllocation)
            TBatchAllocation = New Thread(AddressOf LBatchAllocation.Start)
            TBatchAllocation.Start()
            If Not mPlugin.MultiThread Then TBatchAllocation.Join()
          End If

          '"Estimated Specifications / Quantitative"
          If objEstimatedSpecifications_Quantitative_Links IsNot Nothing Then
            LQuantitativeLink = New SaleEstimates_Class.ThreadingITable(Me, objEstimatedSpecifications_Quantitative_Links, mPlugin, TableOfSaleEstimates.Name.None)
            TQuantitativeLink = New Thread(AddressOf LQuantitativeLink.Start)
            TQuantitativeLink.Start()
            If Not mPlugin.MultiThread Then TQuantitativeLink.Join()
          End If

          '"Estimated Specifications / Works"
          If objLinkAE IsNot Nothing Then
            LWorksLink = New SaleEstimates_Class.ThreadingITable(Me, objLinkAE, mPlugin, TableOfSaleEstimates.Name.None)
            TWorksLink = New Thread(AddressOf LWorksLink.Start)
            TWorksLink.Start()
            If Not mPlugin.MultiThread Then TWorksLink.Join()
          End If

          '"Estimated Specifications / Articles"
          If objLinkAW IsNot Nothing Then
            LArticlesLink = New SaleEstimates_Class.ThreadingITable(Me, objLinkAW, mPlugin, TableOfSaleEstimates.Name.None)
            TArticlesLink = New Thread(AddressOf LArticlesLink.Start)
            TArticlesLink.Start()
            If Not mPlugin.MultiThread Then TArticlesLink.Join()
          End If

          '"Estimated Specifications / Technical Specifications"
          If objLinkAT IsNot Nothing Then
            LTechnicalSpecificationsLink = New SaleEstimates_Class.ThreadingITable(Me, objLinkAT, mPlugin, TableOfSaleEstimates.Name.None)
            TTechnicalSpecificationsLink = New Thread(AddressOf LTechnicalSpecificationsLink.Start)
            TTechnicalSpecificationsLink.Start()
            If Not mPlugin.MultiThread Then TTechnicalSpecificationsLink.Join()
          End If

          '"Estimated Specifications / Contractors"
          If objLinkAC IsNot Nothing Then
            LContractorsLink = New SaleEstimates_Class.ThreadingITable(Me, objLinkAC, mPlugin, TableOfSaleEstimates.Name.None)
            TContractorsLink = New Thread(AddressOf LContractorsLink.Start)
            TContractorsLink.Start()
            If Not mPlugin.MultiThread Then TContractorsLink.Join()
          End If

          '"Articles / Contractors"
          If objArticles_ContractorsLink IsNot Nothing Then
            LArticles_ContractorsLink = New SaleEstimates_Class.ThreadingITable(Me, objArticles_ContractorsLink, mPlugin, TableOfSaleEstimates.Name.None)
            TArticles_ContractorsLink = New Thread(AddressOf LArticles_ContractorsLink.Start)
            TArticles_ContractorsLink.Start()
            If Not mPlugin.MultiThread Then TArticles_ContractorsLink.Join()
          End If

        End If

        ' Second wait: only the lookup and link threads remain, because the main ones were joined
        ' before the links started.
        If mPlugin.MultiThread Then
          If TBatch IsNot Nothing Then TBatch.Join()
          If TBatchAllocation IsNot Nothing Then TBatchAllocation.Join()
          If TChargesFromTotalCost IsNot Nothing Then TChargesFromTotalCost.Join()
          If TChargesFromTotalProduct IsNot Nothing Then TChargesFromTotalProduct.Join()
          If TTypes IsNot Nothing Then TTypes.Join()
          If TStatus IsNot Nothing Then TStatus.Join()
          If TCivilities IsNot Nothing Then TCivilities.Join()
          If TQuantitativeLink IsNot Nothing Then TQuantitativeLink.Join()
          If TWorksLink IsNot Nothing Then TWorksLink.Join()
          If TArticlesLink IsNot Nothing Then TArticlesLink.Join()
          If TTechnicalSpecificationsLink IsNot Nothing Then TTechnicalSpecificationsLink.Join()
          If TContractorsLink IsNot Nothing Then TContractorsLink.Join()
          If TArticles_ContractorsLink IsNot Nothing Then TArticles_ContractorsLink.Join()
        End If

      Else

        '"Charges from total cost"
        If objChargesFromTotalCost IsNot Nothing Then
          ' Same tables in the same order as the branch above, but in multithread mode they start
          ' while the main tables may still be initializing.
          LChargesFromTotalCost = New SaleEstimates_Class.ThreadingITable(Me, objChargesFromTotalCost, mPlugin, TableOfSaleEstimates.Name.None)
          TChargesFromTotalCost = New Thread(AddressOf LChargesFromTotalCost.Start)
          TChargesFromTotalCost.Start()
          If Not mPlugin.MultiThread Then TChargesFromTotalCost.Join()
        End If

        '"Charges from total product"
        If objChargesFromTotalProduct IsNot Nothing Then
          LChargesFromTotalProduct = New SaleEstimates_Class.ThreadingITable(Me, objChargesFromTotalProduct, mPlugin, TableOfSaleEstimates.Name.None)
          TChargesFromTotalProduct = New Thread(AddressOf LChargesFromTotalProduct.Start)
          TChargesFromTotalProduct.Start()
          If Not mPlugin.MultiThread Then TChargesFromTotalProduct.Join()
        End If

        '"Types"
        If objTypes IsNot Nothing Then
          LTypes = New SaleEstimates_Class.ThreadingITable(Me, objTypes, mPlugin, TableOfSaleEstimates.Name.None)
          TTypes = New Thread(AddressOf LTypes.Start)
          TTypes.Start()
          If Not mPlugin.MultiThread Then TTypes.Join()
        End If

        '"Status"
        If objStatus IsNot Nothing Then
          LStatus = New SaleEstimates_Class.ThreadingITable(Me, objStatus, mPlugin, TableOfSaleEstimates.Name.None)
          TStatus = New Thread(AddressOf LStatus.Start)
          TStatus.Start()
          If Not mPlugin.MultiThread Then TStatus.Join()
        End If

        '"Civilities"
        If objCivilities IsNot Nothing Then
          LCivilities = New SaleEstimates_Class.ThreadingITable(Me, objCivilities, mPlugin, TableOfSaleEstimates.Name.None)
          TCivilities = New Thread(AddressOf LCivilities.Start)
          TCivilities.Start()
          If Not mPlugin.MultiThread Then TCivilities.Join()
        End If

        If Not UpdateTemplateOnly Then
          '"Batch"
          If objBatch IsNot Nothing Then
            LBatch = New SaleEstimates_Class.ThreadingITable(Me, objBatch, mPlugin, TableOfSaleEstimates.Name.None)
            TBatch = New Thread(AddressOf LBatch.Start)
            TBatch.Start()
            If Not mPlugin.MultiThread Then TBatch.Join()
          End If

          '"Batch Allocation"
          If objBatchAllocation IsNot Nothing Then
            LBatchAllocation = New SaleEstimates_Class.ThreadingITable(Me, objBatchAllocation, mPlugin, TableOfSaleEstimates.Name.BatchAllocation)
            TBatchAllocation = New Thread(AddressOf LBatchAllocation.Start)
            TBatchAllocation.Start()
            If Not mPlugin.MultiThread Then TBatchAllocation.Join()
          End If

          '"Estimated Specifications / Quantitative"
          If objEstimatedSpecifications_Quantitative_Links IsNot Nothing Then
            LQuantitativeLink = New SaleEstimates_Class.ThreadingITable(Me, objEstimatedSpecifications_Quantitative_Links, mPlugin, TableOfSaleEstimates.Name.None)
            TQuantitativeLink = New Thread(AddressOf LQuantitativeLink.Start)
            TQuantitativeLink.Start()
            If Not mPlugin.MultiThread Then TQuantitativeLink.Join()
          End If

          '"Estimated Specifications / Works"
          If objLinkAE IsNot Nothing Then
            LWorksLink = New SaleEstimates_Class.ThreadingITable(Me, objLinkAE, mPlugin, TableOfSaleEstimates.Name.None)
            TWorksLink = New Thread(AddressOf LWorksLink.Start)
            TWorksLink.Start()
            If Not mPlugin.MultiThread Then TWorksLink.Join()
          End If

          '"Estimated Specifications / Articles"
          If objLinkAW IsNot Nothing Then
            LArticlesLink = New SaleEstimates_Class.ThreadingITable(Me, objLinkAW, mPlugin, TableOfSaleEstimates.Name.None)
            TArticlesLink = New Thread(AddressOf LArticlesLink.Start)
            TArticlesLink.Start()
            If Not mPlugin.MultiThread Then TArticlesLink.Join()
          End If

          '"Estimated Specifications / Technical Specifications"
          If objLinkAT IsNot Nothing Then
            LTechnicalSpecificationsLink = New SaleEstimates_Class.ThreadingITable(Me, objLinkAT, mPlugin, TableOfSaleEstimates.Name.None)
            TTechnicalSpecificationsLink = New Thread(AddressOf LTechnicalSpecificationsLink.Start)
            TTechnicalSpecificationsLink.Start()
            If Not mPlugin.MultiThread Then TTechnicalSpecificationsLink.Join()
          End If

          '"Estimated Specifications / Contractors"
          If objLinkAC IsNot Nothing Then
            LContractorsLink = New SaleEstimates_Class.ThreadingITable(Me, objLinkAC, mPlugin, TableOfSaleEstimates.Name.None)
            TContractorsLink = New Thread(AddressOf LContractorsLink.Start)
            TContractorsLink.Start()
            If Not mPlugin.MultiThread Then TContractorsLink.Join()
          End If

          '"Articles / Contractors"
          If objArticles_ContractorsLink IsNot Nothing Then
            LArticles_ContractorsLink = New SaleEstimates_Class.ThreadingITable(Me, objArticles_ContractorsLink, mPlugin, TableOfSaleEstimates.Name.None)
            TArticles_ContractorsLink = New Thread(AddressOf LArticles_ContractorsLink.Start)
            TArticles_ContractorsLink.Start()
            If Not mPlugin.MultiThread Then TArticles_ContractorsLink.Join()
          End If

        End If

        ' One wait for every thread started in this branch; EstimatedSpecifications, started
        ' early, is joined last.
        If mPlugin.MultiThread Then
          If TGenerality IsNot Nothing Then TGenerality.Join()
          If TQuantitative IsNot Nothing Then TQuantitative.Join()
          If TLocations IsNot Nothing Then TLocations.Join()
          If TArticles IsNot Nothing Then TArticles.Join()
          If TBuildingContract IsNot Nothing Then TBuildingContract.Join()
          If TTechnicalSpecifications IsNot Nothing Then TTechnicalSpecifications.Join()
          If TVATs IsNot Nothing Then TVATs.Join()
          If TContractors IsNot Nothing Then TContractors.Join()
          If TUserParameters IsNot Nothing Then TUserParameters.Join()
          If TBatch IsNot Nothing Then TBatch.Join()
          If TBatchAllocation IsNot Nothing Then TBatchAllocation.Join()
          If TChargesFromTotalCost IsNot Nothing Then TChargesFromTotalCost.Join()
          If TChargesFromTotalProduct IsNot Nothing Then TChargesFromTotalProduct.Join()
          If TTypes IsNot Nothing Then TTypes.Join()
          If TStatus IsNot Nothing Then TStatus.Join()
          If TCivilities IsNot Nothing Then TCivilities.Join()
          If TQuantitativeLink IsNot Nothing Then TQuantitativeLink.Join()
          If TWorksLink IsNot Nothing Then TWorksLink.Join()
          If TArticlesLink IsNot Nothing Then TArticlesLink.Join()
          If TTechnicalSpecificationsLink IsNot Nothing Then TTechnicalSpecificationsLink.Join()
          If TContractorsLink IsNot Nothing Then TContractorsLink.Join()
          If TArticles_ContractorsLink IsNot Nothing Then TArticles_ContractorsLink.Join()
          If TEstimatedSpecifications IsNot Nothing Then TEstimatedSpecifications.Join()
        End If


      End If
      ' The wrappers are disposed only after every join. Their Dispose drops references and
      ' nothing more, so the table objects survive for the definitions built below.
      If LDimensions IsNot Nothing Then LDimensions.Dispose() : LDimensions = Nothing
      If LEstimatedSpecifications IsNot Nothing Then LEstimatedSpecifications.Dispose() : LEstimatedSpecifications = Nothing
      If LGenerality IsNot Nothing Then LGenerality.Dispose() : LGenerality = Nothing
      If LQuantitative IsNot Nothing Then LQuantitative.Dispose() : LQuantitative = Nothing
      If LLocations IsNot Nothing Then LLocations.Dispose() : LLocations = Nothing
      If LArticles IsNot Nothing Then LArticles.Dispose() : LArticles = Nothing
      If LBuildingContract IsNot Nothing Then LBuildingContract.Dispose() : LBuildingContract = Nothing
      If LTechnicalSpecifications IsNot Nothing Then LTechnicalSpecifications.Dispose() : LTechnicalSpecifications = Nothing
      If LVATs IsNot Nothing Then LVATs.Dispose() : LVATs = Nothing
      If LContractors IsNot Nothing Then LContractors.Dispose() : LContractors = Nothing
      If LBatch IsNot Nothing Then LBatch.Dispose() : LBatch = Nothing
      If LBatchAllocation IsNot Nothing Then LBatchAllocation.Dispose() : LBatchAllocation = Nothing
      If LChargesFromTotalCost IsNot Nothing Then LChargesFromTotalCost.Dispose() : LChargesFromTotalCost = Nothing
      If LChargesFromTotalProduct IsNot Nothing Then LChargesFromTotalProduct.Dispose() : LChargesFromTotalProduct = Nothing
      If LTypes IsNot Nothing Then LTypes.Dispose() : LTypes = Nothing
      If LStatus IsNot Nothing Then LStatus.Dispose() : LStatus = Nothing
      If LCivilities IsNot Nothing Then LCivilities.Dispose() : LCivilities = Nothing
      If LQuantitativeLink IsNot Nothing Then LQuantitativeLink.Dispose() : LQuantitativeLink = Nothing
      If LWorksLink IsNot Nothing Then LWorksLink.Dispose() : LWorksLink = Nothing
      If LArticlesLink IsNot Nothing Then LArticlesLink.Dispose() : LArticlesLink = Nothing
      If LTechnicalSpecificationsLink IsNot Nothing Then LTechnicalSpecificationsLink.Dispose() : LTechnicalSpecificationsLink = Nothing
      If LContractorsLink IsNot Nothing Then LContractorsLink.Dispose() : LContractorsLink = Nothing
      If LArticles_ContractorsLink IsNot Nothing Then LArticles_ContractorsLink.Dispose() : LArticles_ContractorsLink = Nothing


      ' A table with no columns after initialization means the plugin could not set up its
      ' structure, so it is rejected as an invalid module.
      If Not UpdateTemplateOnly Then
        If objEstimatedSpecifications.Columns.Count = 0 Then
          Throw New Library.ExceptionTranslated(Library.Translation.Message.Sys_InterfaceNotModuleValid, "Estimated Specifications")
        End If

        If objDimensions.Columns.Count = 0 Then
          Throw New Library.ExceptionTranslated(Library.Translation.Message.Sys_InterfaceNotModuleValid, "Dimensions")
        End If

        ' Created before the InitializeIt block so CheckTable can run on it once the formats are
        ' set.
        mDimensions = New DimensionsDefinition(Me, objDimensions)
        ' Copies code format, delimitation and auto-resize from the matching materials table, but
        ' only into empty tables. A table that already has rows is left unchanged and a log entry
        ' records it. EstimatedSpecifications also takes TypeSortKey; without a library its
        ' CodeFormat is set to an empty string, while the other tables are simply left as they
        ' are.
        If InitializeIt Then
          '"Estimated Specifications"
          If objEstimatedSpecifications IsNot Nothing Then
            If objEstimatedSpecifications.Count = 0 Then
              If mMaterials IsNot Nothing AndAlso mMaterials.Works IsNot Nothing Then
                objEstimatedSpecifications.CodeFormat = mMaterials.Works.CodeFormat
                objEstimatedSpecifications.CodeDelimitation = mMaterials.Works.CodeDelimitation
                objEstimatedSpecifications.AutoResizeCodeFormat = mMaterials.Works.AutoResizeCodeFormat
                objEstimatedSpecifications.TypeSortKey = mMaterials.Works.TypeSortKey
              Else
                objEstimatedSpecifications.CodeFormat = ""
              End If
            Else
              SendError("The parameters of 'Estimated Specifications' is not modified because is not empty.")
            End If
          End If

          '"Articles"
          If objArticles IsNot Nothing Then
            If objArticles.Count = 0 Then
              If mMaterials IsNot Nothing AndAlso mMaterials.Articles IsNot Nothing Then
                objArticles.CodeFormat = mMaterials.Articles.CodeFormat
                objArticles.CodeDelimitation = mMaterials.Articles.CodeDelimitation
                objArticles.AutoResizeCodeFormat = mMaterials.Articles.AutoResizeCodeFormat
              End If
            Else
              SendError("The parameters of 'Articles' is not modified because is not empty.")
            End If
          End If

          '"Building Contract"
          If objBuildingContract IsNot Nothing Then
            If objBuildingContract.Count = 0 Then
              If mMaterials IsNot Nothing AndAlso mMaterials.BuildingContract IsNot Nothing Then
                objBuildingContract.CodeFormat = mMaterials.BuildingContract.CodeFormat
                objBuildingContract.CodeDelimitation = mMaterials.BuildingContract.CodeDelimitation
                objBuildingContract.AutoResizeCodeFormat = mMaterials.BuildingContract.AutoResizeCodeFormat
              End If
            Else
              SendError("The parameters of 'Building Contract' is not modified because is not empty.")
            End If
          End If

          '"Technical Specifications"
          If objTechnicalSpecifications IsNot Nothing Then
            If objTechnicalSpecifications.Count = 0 Then
              If mMaterials IsNot Nothing AndAlso mMaterials.TechnicalSpecifications IsNot Nothing Then
                objTechnicalSpecifications.CodeFormat = mMaterials.TechnicalSpecifications.CodeFormat
                objTechnicalSpecifications.CodeDelimitation = mMaterials.TechnicalSpecifications.CodeDelimitation
                objTechnicalSpecifications.AutoResizeCodeFormat = mMaterials.TechnicalSpecifications.AutoResizeCodeFormat
              End If
            Else
              SendError("The parameters of 'Technical Specifications' is not modified because is not empty.")
            End If
          End If

          '"Contractors"
          If objContractors IsNot Nothing Then
            If objContractors.Count = 0 Then
              If mMaterials IsNot Nothing AndAlso mMaterials.Contractors IsNot Nothing Then
                objContractors.CodeFormat = mMaterials.Contractors.CodeFormat
                objContractors.CodeDelimitation = mMaterials.Contractors.CodeDelimitation
                objContractors.AutoResizeCodeFormat = mMaterials.Contractors.AutoResizeCodeFormat
              End If
            Else
              SendError("The parameters of 'Contractors' is not modified because is not empty.")
            End If
          End If

          ' With InitializeIt, the Dimensions check always runs; otherwise only when the
          ' dimensions table is empty.
          mDimensions.CheckTable()
        Else
          If mDimensions.Count = 0 Then mDimensions.CheckTable()
        End If
        ' Receives the five link tables, any of which is Nothing when the plugin has no class for
        ' it.
        mEstimatedSpecifications = New EstimatedSpecificationsDefinition(Me, objEstimatedSpecifications, objLinkAE, objLinkAW, objLinkAC, objLinkAT, objEstimatedSpecifications_Quantitative_Links)
        If objQuantitative IsNot Nothing Then
          mQuantitative = New QuantitativeDefinition(Me, objQuantitative)
        End If
        If objLocations IsNot Nothing Then
          mLocations = New LocationsDefinition(Me, objLocations)
        End If
        If objArticles IsNot Nothing Then
          ' The articles definition also gets the article–contractor link table.
          mArticles = New ArticlesDefinition(Me, objArticles, objArticles_ContractorsLink)
        End If
        If objBuildingContract IsNot Nothing Then
          mBuildingContract = New BuildingContractDefinition(Me, objBuildingContract)
        End If
        If objTechnicalSpecifications IsNot Nothing Then
          mTechnicalSpecifications = New TechnicalSpecificationsDefinition(Me, objTechnicalSpecifications)
        End If
        If objContractors IsNot Nothing Then
          mContractors = New ContractorsDefinition(Me, objContractors)
        End If
      End If
      ' Built in both modes. It receives the charges, batch, batch allocation, types, status and
      ' civilities tables, any of which may be Nothing.
      If objGenerality IsNot Nothing Then
        mGeneralities = New GeneralitiesDefinition(Me, objGenerality, objChargesFromTotalCost, objChargesFromTotalProduct, objBatch, objBatchAllocation, objTypes, objStatus, objCivilities)
      End If
      If objVATs IsNot Nothing Then
        mVATs = New VATsDefinition(Me, objVATs)
        ' Initial VAT rows are seeded only into an empty VAT table that is not read-only. "And"
        ' evaluates both tests.
        If mVATs.Count = 0 And Not mVATs.ReadOnly Then mVATs.CheckTableBegin()
      End If

      If objUserParameters IsNot Nothing Then
        mUserParameters = New UserParameters(Me, objUserParameters)
      End If

    Catch Ex As Exception
      ' Logged under the assembly name; the bare Throw then rethrows the original exception with
      ' its stack trace.
      If mPlugin IsNot Nothing Then SendError(System.Reflection.Assembly.GetExecutingAssembly.GetName.Name, Ex)
      Throw
    End Try

  End Sub

  ''' <summary>
  ''' Starts Refresh of every loaded definition on its own thread at once, then waits for all of
  ''' them. Unlike Open, it does not check MultiThread, so the refreshes always overlap. It returns
  ''' only after each one has finished.
  ''' </summary>
  Public Sub Refesh()
    If bHaveDongle <> 6 Then Throw New Library.ExceptionTranslated(Library.Translation.Message.Sys_BadActivation)

    Dim TEstimatedSpecifications As Thread = Nothing
    Dim TDimensions As Thread = Nothing
    Dim TQuantitative As Thread = Nothing
    Dim TGenerality As Thread = Nothing
    Dim TLocations As Thread = Nothing
    Dim TArticles As Thread = Nothing
    Dim TBuildingContract As Thread = Nothing
    Dim TTechnicalSpecifications As Thread = Nothing
    Dim TVATs As Thread = Nothing
    Dim TContractors As Thread = Nothing
    Dim TUserParameters As Thread = Nothing
    If mEstimatedSpecifications IsNot Nothing Then
      TEstimatedSpecifications = New Thread(AddressOf mEstimatedSpecifications.Refresh)
      TEstimatedSpecifications.Start()
    End If
    If mDimensions IsNot Nothing Then
      TDimensions = New Thread(AddressOf mDimensions.Refresh)
      TDimensions.Start()
    End If
    If mGeneralities IsNot Nothing Then
      TGenerality = New Thread(AddressOf mGeneralities.Refresh)
      TGenerality.Start()
    End If
    If mQuantitative IsNot Nothing Then
      TQuantitative = New Thread(AddressOf mQuantitative.Refresh)
      TQuantitative.Start()
    End If
    If mLocations IsNot Nothing Then
      TLocations = New Thread(AddressOf mLocations.Refresh)
      TLocations.Start()
    End If
    If mArticles IsNot Nothing Then
      TArticles = New Thread(AddressOf mArticles.Refresh)
      TArticles.Start()
    End If
    If mBuildingContract IsNot Nothing Then
      TBuildingContract = New Thread(AddressOf mBuildingContract.Refresh)
      TBuildingContract.Start()
    End If
    If mTechnicalSpecifications IsNot Nothing Then
      TTechnicalSpecifications = New Thread(AddressOf mTechnicalSpecifications.Refresh)
      TTechnicalSpecifications.Start()
    End If
    If mVATs IsNot Nothing Then
      TVATs = New Thread(AddressOf mVATs.Refresh)
      TVATs.Start()
    End If
    If mContractors IsNot Nothing Then
      TContractors = New Thread(AddressOf mContractors.Refresh)
      TContractors.Start()
    End If
    If mUserParameters IsNot Nothing Then
      TUserParameters = New Thread(AddressOf mUserParameters.Refresh)
      TUserParameters.Start()
    End If

    ' All threads are already running, so the order of these joins only sets the order of waiting.
    ' EstimatedSpecifications and Dimensions are waited for last.
    If TGenerality IsNot Nothing Then TGenerality.Join()
    If TQuantitative IsNot Nothing Then TQuantitative.Join()
    If TLocations IsNot Nothing Then TLocations.Join()
    If TArticles IsNot Nothing Then TArticles.Join()
    If TBuildingContract IsNot Nothing Then TBuildingContract.Join()
    If TTechnicalSpecifications IsNot Nothing Then TTechnicalSpecifications.Join()
    If TVATs IsNot Nothing Then TVATs.Join()
    If TContractors IsNot Nothing Then TContractors.Join()
    If TUserParameters IsNot Nothing Then TUserParameters.Join()

    If TEstimatedSpecifications IsNot Nothing Then TEstimatedSpecifications.Join()
    If TDimensions IsNot Nothing Then TDimensions.Join()

  End Sub

  ''' <summary>
  ''' Calls each definition's RefreshAsynch in turn and returns without waiting for any of them
  ''' here. Generalities comes last, unlike in Refesh.
  ''' </summary>
  Public Sub RefeshAsynch()
    If bHaveDongle <> 6 Then Throw New Library.ExceptionTranslated(Library.Translation.Message.Sys_BadActivation)

    If mEstimatedSpecifications IsNot Nothing Then mEstimatedSpecifications.RefreshAsynch()
    If mDimensions IsNot Nothing Then mDimensions.RefreshAsynch()
    If mQuantitative IsNot Nothing Then mQuantitative.RefreshAsynch()
    If mLocations IsNot Nothing Then mLocations.RefreshAsynch()
    If mArticles IsNot Nothing Then mArticles.RefreshAsynch()
    If mBuildingContract IsNot Nothing Then mBuildingContract.RefreshAsynch()
    If mTechnicalSpecifications IsNot Nothing Then mTechnicalSpecifications.RefreshAsynch()
    If mVATs IsNot Nothing Then mVATs.RefreshAsynch()
    If mContractors IsNot Nothing Then mContractors.RefreshAsynch()
    If mUserParameters IsNot Nothing Then mUserParameters.RefreshAsynch()
    If mGeneralities IsNot Nothing Then mGeneralities.RefreshAsynch()
  End Sub

  ''' <summary>
  ''' On Error Resume Next lets one failing Dispose pass without stopping the rest. The plugin,
  ''' objDLL and memFileName are kept, so a later Open reopens the same project through the same
  ''' plugin.
  ''' </summary>
  Public Sub Close()
    On Error Resume Next
    Hidden()
    If mEstimatedSpecifications IsNot Nothing Then mEstimatedSpecifications.Dispose() : mEstimatedSpecifications = Nothing
    If mDimensions IsNot Nothing Then mDimensions.Dispose() : mDimensions = Nothing
    If mGeneralities IsNot Nothing Then mGeneralities.Dispose() : mGeneralities = Nothing
    If mQuantitative IsNot Nothing Then mQuantitative.Dispose() : mQuantitative = Nothing
    If mLocations IsNot Nothing Then mLocations.Dispose() : mLocations = Nothing
    If mArticles IsNot Nothing Then mArticles.Dispose() : mArticles = Nothing
    If mBuildingContract IsNot Nothing Then mBuildingContract.Dispose() : mBuildingContract = Nothing
    If mTechnicalSpecifications IsNot Nothing Then mTechnicalSpecifications.Dispose() : mTechnicalSpecifications = Nothing
    If mVATs IsNot Nothing Then mVATs.Dispose() : mVATs = Nothing
    If mContractors IsNot Nothing Then mContractors.Dispose() : mContractors = Nothing
    If mUserParameters IsNot Nothing Then mUserParameters.Dispose() : mUserParameters = Nothing
    ' The plugin's file is closed last, after every definition built on its tables has been
    ' disposed.
    If mPlugin IsNot Nothing Then mPlugin.Close()
  End Sub

  ''' <summary>
  ''' Runs Close first, so the definitions are released before the plugin reference is dropped.
  ''' mUndo is only released, not disposed.
  ''' </summary>
  Public Sub Dispose() Implements IDisposable.Dispose
    Close()
    mMaterials = Nothing
    mPlugin = Nothing
    If mGenerates IsNot Nothing Then mGenerates.Dispose() : mGenerates = Nothing
    If mVersion IsNot Nothing Then mVersion.Dispose() : mVersion = Nothing
    objDLL = Nothing
    If fDiag IsNot Nothing Then fDiag.Close() : fDiag.Dispose() : fDiag = Nothing
    If mPrinter IsNot Nothing Then mPrinter.Dispose() : mPrinter = Nothing
    If mUndo IsNot Nothing Then mUndo = Nothing
    GC.SuppressFinalize(Me)
  End Sub
#End Region

#Region " Propriétés de la référence interne "
  ''' <summary>
  ''' Each getter returns its definition field: Nothing until Open has built it and after Close.
  ''' </summary>
  Public ReadOnly Property Dimensions() As DimensionsDefinition
    Get
      Return mDimensions
    End Get
  End Property
  Public ReadOnly Property VATs() As VATsDefinition
    Get
      Return mVATs
    End Get
  End Property
  Public ReadOnly Property Generalities() As GeneralitiesDefinition
    Get
      Return mGeneralities
    End Get
  End Property
  Public ReadOnly Property Quantitative() As QuantitativeDefinition
    Get
      Return mQuantitative
    End Get
  End Property
  Public ReadOnly Property Locations() As LocationsDefinition
    Get
      Return mLocations
    End Get
  End Property
  Public ReadOnly Property EstimatedSpecifications() As EstimatedSpecificationsDefinition
    Get
      Return mEstimatedSpecifications
    End Get
  End Property
  Public ReadOnly Property Articles() As ArticlesDefinition
    Get
      Return mArticles
    End Get
  End Property
  Public ReadOnly Property BuildingContract() As BuildingContractDefinition
    Get
      Return mBuildingContract
    End Get
  End Property
  Public ReadOnly Property TechnicalSpecifications() As TechnicalSpecificationsDefinition
    Get
      Return mTechnicalSpecifications
    End Get
  End Property
  Public ReadOnly Property Contractors() As ContractorsDefinition
    Get
      Return mContractors
    End Get
  End Property
  Public ReadOnly Property UserParameters() As UserParameters
    Get
      Return mUserParameters
    End Get
  End Property

  ''' <summary>
  ''' Nothing until Initialize has found a plugin, and again after Dispose.
  ''' </summary>
  Public ReadOnly Property Plugin() As PluginDefine
    Get
      Return mPlugin
    End Get
  End Property

  Public ReadOnly Property Generates() As Generates
    Get
      Return mGenerates
    End Get
  End Property

  ''' <summary>
  ''' Returns an empty string without a plugin, "New project" for a template, and the full file path
  ''' otherwise. ToString returns the same value.
  ''' </summary>
  Public ReadOnly Property Name() As String
    Get
      If mPlugin Is Nothing Then Return ""
      If mPlugin.IsTemplate Then Return "New project"
      Return mPlugin.FileName
    End Get
  End Property
  ''' <summary>
  ''' Like Name, but keeps only the file name. If FileInfo rejects the path, the full string is
  ''' returned instead.
  ''' </summary>
  Public ReadOnly Property ShortName() As String
    Get
      If mPlugin Is Nothing Then Return ""

      If mPlugin.IsTemplate Then Return "New project"

      Try
        Dim F As New System.IO.FileInfo(mPlugin.FileName)
        Return F.Name
      Catch Ex As Exception
        Return mPlugin.FileName
      End Try
    End Get
  End Property
  Public Overrides Function ToString() As String
    Return Name
  End Function
  ' implemented to meet interop-requirements
  Public Function ToObject() As Object
    Return Me
  End Function

  ''' <summary>
  ''' Permet de charger l'interface graphique
  ''' </summary>
  Public Sub Show()
    If bHaveDongle <> 6 Then Throw New Library.ExceptionTranslated(Library.Translation.Message.Sys_BadActivation)

    Hidden()
    fDiag = New frmInterface(Me)
    fDiag.Show()

  End Sub
  ''' <summary>
  ''' With IsMDIParent, the owner must be a Form, since CType throws otherwise, and the interface
  ''' becomes its MDI child. Without it, the form is simply owned by the given window.
  ''' </summary>
  Public Sub Show(ByVal owner As IWin32Window, Optional ByVal IsMDIParent As Boolean = False)
    If bHaveDongle <> 6 Then Throw New Library.ExceptionTranslated(Library.Translation.Message.Sys_BadActivation)

    Hidden()
    fDiag = New frmInterface(Me)
    If IsMDIParent Then
      fDiag.MdiParent = CType(owner, Form)
      fDiag.Show()
    Else
      fDiag.Show(owner)
    End If

  End Sub
  ''' <summary>
  ''' For native hosts: the raw window handle is turned into an owner through
  ''' GeneralsMat.GetWindowFromHwnd.
  ''' </summary>
  Public Sub Show(ByVal hWnd As Int32)
    If bHaveDongle <> 6 Then Throw New Library.ExceptionTranslated(Library.Translation.Message.Sys_BadActivation)

    Hidden()
    fDiag = New frmInterface(Me)
    Dim owner As IWin32Window = GeneralsMat.GetWindowFromHwnd(hWnd)
    fDiag.Show(owner)

  End Sub
#End Region

#Region " Affichage des sections : ShowDialog "
  ''' <summary>
  ''' Blocks until the form closes and returns its result. fDiag keeps the closed form until Hidden
  ''' or Dispose.
  ''' </summary>
  Public Function ShowDialog() As DialogResult
    If bHaveDongle <> 6 Then Throw New Library.ExceptionTranslated(Library.Translation.Message.Sys_BadActivation)

    Hidden()
    fDiag = New frmInterface(Me)
    Return fDiag.ShowDialog()

  End Function
  Public Function ShowDialog(ByRef owner As IWin32Window) As DialogResult
    If bHaveDongle <> 6 Then Throw New Library.ExceptionTranslated(Library.Translation.Message.Sys_BadActivation)

    Hidden()
    fDiag = New frmInterface(Me)
    Return fDiag.ShowDialog(owner)
  End Function
  ''' <summary>
  ''' Modal form owned by a native window given as a raw handle.
  ''' </summary>
  Public Function ShowDialog(ByVal hWnd As Int32) As DialogResult
    If bHaveDongle <> 6 Then Throw New Library.ExceptionTranslated(Library.Translation.Message.Sys_BadActivation)

    Hidden()
    fDiag = New frmInterface(Me)
    Dim owner As IWin32Window = GeneralsMat.GetWindowFromHwnd(hWnd)
    Return fDiag.ShowDialog(owner)

  End Function
  ''' <summary>
  ''' Show, ShowDialog, Initialize, Open and Close all call this first, so only one interface form
  ''' exists at a time.
  ''' </summary>
  Public Sub Hidden()
    If fDiag IsNot Nothing Then fDiag.Close() : fDiag = Nothing

  End Sub
  Public ReadOnly Property SerialDongle() As String
    Get
      Return mSerialDongle
    End Get
  End Property
  ''' <summary>
  ''' Returns IntPtr.Zero when no form is loaded.
  ''' </summary>
  Public Function GetHandle() As IntPtr
    If fDiag IsNot Nothing Then Return fDiag.Handle
    Return Nothing
  End Function
#End Region

#Region " Affichage des sections : ShowParameters "
  ''' <summary>
  ''' Each call builds a new options form, shows it modally and disposes it on return, passing the
  ''' dialog result through.
  ''' </summary>
  Public Function ShowParameters() As DialogResult
    Dim RES As DialogResult = DialogResult.Cancel
    Using F As New frmOption(Me)
      RES = F.ShowDialog()
      F.Close()
    End Using
    Return RES
  End Function
  Public Function ShowParameters(ByRef Owner As IWin32Window) As DialogResult
    Dim RES As DialogResult = DialogResult.Cancel
    Using F As New frmOption(Me)
      RES = F.ShowDialog(Owner)
      F.Close()
    End Using
    Return RES
  End Function
  ''' <summary>
  ''' Same as the other overloads, with the owner found from a native window handle.
  ''' </summary>
  Public Function ShowParameters(ByVal hWnd As Int32) As DialogResult
    Dim RES As DialogResult = DialogResult.Cancel
    Using F As New frmOption(Me)
      Dim Owner As IWin32Window = GeneralsMat.GetWindowFromHwnd(hWnd)
      RES = F.ShowDialog(Owner)
      F.Close()
    End Using
    Return RES
  End Function
#End Region


#Region " Propriétés de la référence à la bibliothèque de matériaux "
  ''' <summary>
  ''' Nothing until SetMaterialsLibrary is called.
  ''' </summary>
  Public ReadOnly Property Materials() As Materials.Materials_Class
    Get
      Return mMaterials
    End Get
  End Property

  ''' <summary>
  ''' Takes Object so COM callers can pass the library. CType throws if the object is not a
  ''' Materials_Class; Nothing clears the reference.
  ''' </summary>
  Public Sub SetMaterialsLibrary(ByVal Material As Object)
    mMaterials = CType(Material, Materials.Materials_Class)
  End Sub
#End Region

  ''' <summary>
  ''' The print dialog created in the constructor and shared by the forms. Only friend or derived
  ''' code may replace it.
  ''' </summary>
  Public Property Printer() As PrintDialog
    Get
      Return mPrinter
    End Get
    Protected Friend Set(ByVal value As PrintDialog)
      mPrinter = value
    End Set
  End Property

  ''' <summary>
  ''' Reads the plugin's state, so it needs Initialize to have set mPlugin.
  ''' </summary>
  Public ReadOnly Property [ReadOnly]() As Boolean
    Get
      Return mPlugin.ReadOnly
    End Get
  End Property
  Public ReadOnly Property Undo() As Undo
    Get
      Return mUndo
    End Get
  End Property
  ''' <summary>
  ''' Undo replays the group's rows from last to first.
  ''' </summary>
  Private Sub Undo_DoUndo(ByRef Groupe As UndoGroupe, ByRef Cancel As Boolean) Handles mUndo.DoUndo
    Me.UndoAction(Groupe, Cancel, True)
  End Sub

  ''' <summary>
  ''' Redo replays the same rows from first to last.
  ''' </summary>
  Private Sub Undo_DoRedo(ByRef Groupe As UndoGroupe, ByRef Cancel As Boolean) Handles mUndo.DoRedo
    Me.UndoAction(Groupe, Cancel, False)
  End Sub

  ''' <summary>
  ''' Replays every row of the group against its table, in reverse for undo. With 3 rows, undo runs
  ''' iU = 2, 1, 0 while progress shows Count - 1 - iU = 0, 1, 2; redo runs 0, 1, 2. An empty group
  ''' runs no row in either direction. Only the tables that were touched are refreshed afterwards.
  ''' </summary>
  Private Sub UndoAction(ByRef Groupe As UndoGroupe, ByRef Cancel As Boolean, ByVal ReverseDirectionRead As Boolean)
    Dim iStart As Int32 = CInt(IIf(ReverseDirectionRead, Groupe.Rows.Count - 1, 0))
    Dim iEnd As Int32 = CInt(IIf(ReverseDirectionRead, 0, Groupe.Rows.Count - 1))
    Dim iStep As Int32 = CInt(IIf(ReverseDirectionRead, -1, 1))

    ' These flags record which definitions were touched, so each one is refreshed once after all
    ' rows instead of once per row.
    Dim UArticles As Boolean = False
    Dim UBuildingContract As Boolean = False
    Dim UContractors As Boolean = False
    Dim UDimensions As Boolean = False
    Dim UEstimatedSpecifications As Boolean = False
    Dim ULocations As Boolean = False
    Dim UQuantitative As Boolean = False
    Dim UTechnicalSpecifications As Boolean = False
    Dim UVAT As Boolean = False
    Dim UUserParameters As Boolean = False
    ' The progress window is built with the plugin's IsTransactionable flag; its Count is the
    ' number of rows in the group.
    Dim p As New Library.Progress2(GeneralsMat.Translator.Translate(Library.Translation.Message.Sys_ID_02), mPlugin.IsTransactionable)
    p.Count = Groupe.Rows.Count
    p.Index = 0
    Using pi As Library.Progress2 = p
      pi.Show()
      ' One transaction covers all the rows, so a cancel rolls back the whole group. Without
      ' transactions, rows applied before the cancel stay applied.
      If mPlugin.IsTransactionable Then mPlugin.StartTransaction()
      For iU As Integer = iStart To iEnd Step iStep
        Dim UndoRow As UndoRow = Groupe.Rows(iU)
        ' Rows are routed by Source, then Source2, to the table that holds them. A pair not listed
        ' here is skipped. Generals and BatchAllocation rows set no flag, so Generalities is not
        ' refreshed afterwards.
        Select Case UndoRow.Source
          Case ObvaNex.SaleEstimates.TableOfSaleEstimates.Name.Articles
            Select Case UndoRow.Source2
              Case ObvaNex.SaleEstimates.TableOfSaleEstimates.Name.Contractors : Me.UndoAction(UndoRow, Articles.sDataContractorsLink)
              Case ObvaNex.SaleEstimates.TableOfSaleEstimates.Name.None : Me.UndoAction(UndoRow, Articles.sData)
            End Select
            UArticles = True
          Case ObvaNex.SaleEstimates.TableOfSaleEstimates.Name.BatchAllocation
            Select Case UndoRow.Source2
              Case ObvaNex.SaleEstimates.TableOfSaleEstimates.Name.None : Me.UndoAction(UndoRow, Generalities.sDataBatchAllocation)
            End Select
          Case ObvaNex.SaleEstimates.TableOfSaleEstimates.Name.BuildingContract
            Select Case UndoRow.Source2
              Case ObvaNex.SaleEstimates.TableOfSaleEstimates.Name.None : Me.UndoAction(UndoRow, BuildingContract.sData)
            End Select
            UBuildingContract = True
          Case ObvaNex.SaleEstimates.TableOfSaleEstimates.Name.Contractors
            Select Case UndoRow.Source2
              Case ObvaNex.SaleEstimates.TableOfSaleEstimates.Name.None : Me.UndoAction(UndoRow, Contractors.sData)
            End Select
            UContractors = True
          Case ObvaNex.SaleEstimates.TableOfSaleEstimates.Name.Dimensions
            Select Case UndoRow.Source2
              Case ObvaNex.SaleEstimates.TableOfSaleEstimates.Name.None : Me.UndoAction(UndoRow, Dimensions.sData)
            End Select
            UDimensions = True
          Case ObvaNex.SaleEstimates.TableOfSaleEstimates.Name.EstimatedSpecifications
            Select Case UndoRow.Source2
              ' For estimated specification rows, Source2 picks the link table, and
              ' Name.EstimatedSpecifications itself selects the works link.
              Case ObvaNex.SaleEstimates.TableOfSaleEstimates.Name.EstimatedSpecifications : Me.UndoAction(UndoRow, EstimatedSpecifications.sDataWorksLink)
              Case ObvaNex.SaleEstimates.TableOfSaleEstimates.Name.Articles : Me.UndoAction(UndoRow, EstimatedSpecifications.sDataArticlesLink)
              Case ObvaNex.SaleEstimates.TableOfSaleEstimates.Name.Contractors : Me.UndoAction(UndoRow, EstimatedSpecifications.sDataContractorsLink)
              Case ObvaNex.SaleEstimates.TableOfSaleEstimates.Name.Quantitative : Me.UndoAction(UndoRow, EstimatedSpecifications.sDataQuantitativeLink)
              Case ObvaNex.SaleEstimates.TableOfSaleEstimates.Name.TechnicalSpecifications : Me.UndoAction(UndoRow, EstimatedSpecifications.sDataTechnicalSpecificationsLink)
              Case ObvaNex.SaleEstimates.TableOfSaleEstimates.Name.None : Me.UndoAction(UndoRow, EstimatedSpecifications.sData)
            End Select
            UEstimatedSpecifications = True
          Case ObvaNex.SaleEstimates.TableOfSaleEstimates.Name.Generals
            Select Case UndoRow.Source2
              Case ObvaNex.SaleEstimates.TableOfSaleEstimates.Name.Batch : Me.UndoAction(UndoRow, Generalities.sDataBatch)
              Case ObvaNex.SaleEstimates.TableOfSaleEstimates.Name.SousTotal05_20 : Me.UndoAction(UndoRow, Generalities.sDataChargesFromCost)
              Case ObvaNex.SaleEstimates.TableOfSaleEstimates.Name.SousTotal14_40 : Me.UndoAction(UndoRow, Generalities.sDataChargesFromProduct)
              Case ObvaNex.SaleEstimates.TableOfSaleEstimates.Name.None : Me.UndoAction(UndoRow, Generalities.sData)
            End Select
          Case ObvaNex.SaleEstimates.TableOfSaleEstimates.Name.Locations
            Select Case UndoRow.Source2
              Case ObvaNex.SaleEstimates.TableOfSaleEstimates.Name.None : Me.UndoAction(UndoRow, Locations.sData)
            End Select
            ULocations = True
          Case ObvaNex.SaleEstimates.TableOfSaleEstimates.Name.Quantitative
            Select Case UndoRow.Source2
              Case ObvaNex.SaleEstimates.TableOfSaleEstimates.Name.None : Me.UndoAction(UndoRow, Quantitative.sData)
            End Select
            UQuantitative = True
          Case ObvaNex.SaleEstimates.TableOfSaleEstimates.Name.TechnicalSpecifications
            Select Case UndoRow.Source2
              Case ObvaNex.SaleEstimates.TableOfSaleEstimates.Name.None : Me.UndoAction(UndoRow, TechnicalSpecifications.sData)
            End Select
            UTechnicalSpecifications = True
          Case ObvaNex.SaleEstimates.TableOfSaleEstimates.Name.VAT
            Select Case UndoRow.Source2
              Case ObvaNex.SaleEstimates.TableOfSaleEstimates.Name.None : Me.UndoAction(UndoRow, VATs.sData)
            End Select
            UVAT = True
          Case ObvaNex.SaleEstimates.TableOfSaleEstimates.Name.UserParameters
            Select Case UndoRow.Source2
              Case ObvaNex.SaleEstimates.TableOfSaleEstimates.Name.None : Me.UndoAction(UndoRow, Me.UserParameters.sData)
            End Select
            UUserParameters = True
        End Select
        ' Cancel is tested after the current row has been applied, so that row stays applied. The
        ' caller's ByRef Cancel is set as well.
        If pi.Cancelled Then Cancel = True : Exit For
        ' Keeps the progress index rising in both directions.
        If iStep = 1 Then
          pi.Index = iU
        Else
          pi.Index = Groupe.Rows.Count - 1 - iU
        End If
      Next
      ' A cancel rolls back; otherwise the whole group is committed at once.
      If mPlugin.IsTransactionable Then
        If Cancel Then
          mPlugin.CancelTransaction()
        Else
          mPlugin.EndTransaction()
        End If
      End If
    End Using
    ' Refreshes run after Using has closed the progress window.
    If UArticles Then Articles.Refresh()
    If UBuildingContract Then BuildingContract.Refresh()
    If UContractors Then Contractors.Refresh()
    If UDimensions Then Dimensions.Refresh()
    If UEstimatedSpecifications Then EstimatedSpecifications.Refresh()
    If ULocations Then Locations.Refresh()
    If UQuantitative Then Quantitative.Refresh()
    If UTechnicalSpecifications Then TechnicalSpecifications.Refresh()
    If UVAT Then VATs.Refresh()
    If UUserParameters Then Me.UserParameters.Refresh()
  End Sub
  ''' <summary>
  ''' An Add is undone by removing the code and a Remove by adding back the stored row. For Update,
  ''' the current row is read before the stored values are written, then saved into the undo row, so
  ''' the same row reverses the change again on redo. UpdateCode swaps the code with the first Row
  ''' item: Code "A" with item "B" becomes Code "B" with item "A".
  ''' </summary>
  Private Sub UndoAction(ByRef uRow As UndoRow, ByRef sData As Library.ITable1)
    Select Case uRow.Type
      Case UndoRow.TypeUndo.Add : sData.Remove(New String() {uRow.Code})
      Case UndoRow.TypeUndo.Remove : sData.Add(uRow.Code, uRow.Row)
      Case UndoRow.TypeUndo.Update
        ' Must be read before Updates overwrites the row; otherwise the values saved for redo
        ' would be the new ones.
        Dim Row As Library.Row = sData.Rows(uRow.Code)
        sData.Updates(New String() {uRow.Code}, uRow.ToValues(sData.Columns))
        uRow.Row.Clear()
        Dim RowKeys As String() = Row.Keys
        For i As Integer = 0 To RowKeys.Length - 1
          uRow.Row.Add(RowKeys(i), Row.Item(RowKeys(i)))
        Next
      Case UndoRow.TypeUndo.UpdateCode
        Dim Keys As String() = uRow.Row.Keys
        sData.Update(uRow.Code, uRow.ToValues(sData.Columns))
        Dim t As String = uRow.Code
        uRow.Code = uRow.Row.Item(Keys(0))
        uRow.Row.Item(Keys(0)) = t
    End Select
  End Sub
  ''' <summary>
  ''' Same rules for tables with a two-part key. The first two Row keys hold the alternate codes
  ''' that UpdateCode swaps with Code and Code2.
  ''' </summary>
  Private Sub UndoAction(ByRef uRow As UndoRow, ByRef sData As Library.ITable2)
    Select Case uRow.Type
      Case UndoRow.TypeUndo.Add : sData.Remove(New ObvaNex.Library.KeyDefinition2(uRow.Code, uRow.Code2))
      Case UndoRow.TypeUndo.Remove : sData.Add(uRow.Code, uRow.Code2, uRow.Row)
      Case UndoRow.TypeUndo.Update
        Dim Row As Library.Row = sData.Rows(uRow.Code, uRow.Code2)
        sData.Update(uRow.Code, uRow.Code2, uRow.ToValues(sData.Columns))
        uRow.Row.Clear()
        Dim RowKeys As String() = Row.Keys
        For i As Integer = 0 To RowKeys.Length - 1
          uRow.Row.Add(RowKeys(i), Row.Item(RowKeys(i)))
        Next
      Case UndoRow.TypeUndo.UpdateCode
        Dim Keys As String() = uRow.Row.Keys
        sData.Update(uRow.Code, uRow.Code2, uRow.ToValues(sData.Columns))
        Dim t As String = uRow.Code
        uRow.Code = uRow.Row.Item(Keys(0))
        uRow.Row.Item(Keys(0)) = t
        t = uRow.Code2
        uRow.Code2 = uRow.Row.Item(Keys(1))
        uRow.Row.Item(Keys(1)) = t
    End Select
  End Sub
  ''' <summary>
  ''' Same rules for tables with a three-part key. The first three Row keys hold the alternate Code,
  ''' Code2 and Code3.
  ''' </summary>
  Private Sub UndoAction(ByRef uRow As UndoRow, ByRef sData As Library.ITable3)
    Select Case uRow.Type
      Case UndoRow.TypeUndo.Add : sData.Remove(New ObvaNex.Library.KeyDefinition3(uRow.Code, uRow.Code2, uRow.Code3))
      Case UndoRow.TypeUndo.Remove : sData.Add(uRow.Code, uRow.Code2, uRow.Code3, uRow.Row)
      Case UndoRow.TypeUndo.Update
        Dim Row As Library.Row = sData.Rows(uRow.Code, uRow.Code2, uRow.Code3)
        sData.Update(uRow.Code, uRow.Code2, uRow.Code3, uRow.ToValues(sData.Columns))
        uRow.Row.Clear()
        Dim RowKeys As String() = Row.Keys
        For i As Integer = 0 To RowKeys.Length - 1
          uRow.Row.Add(RowKeys(i), Row.Item(RowKeys(i)))
        Next
      Case UndoRow.TypeUndo.UpdateCode
        Dim Keys As String() = uRow.Row.Keys
        sData.Update(uRow.Code, uRow.Code2, uRow.Code3, uRow.ToValues(sData.Columns))
        Dim t As String = uRow.Code
        uRow.Code = uRow.Row.Item(Keys(0))
        uRow.Row.Item(Keys(0)) = t
        t = uRow.Code2
        uRow.Code2 = uRow.Row.Item(Keys(1))
        uRow.Row.Item(Keys(1)) = t
        t = uRow.Code3
        uRow.Code3 = uRow.Row.Item(Keys(2))
        uRow.Row.Item(Keys(2)) = t
    End Select
  End Sub

End Class
