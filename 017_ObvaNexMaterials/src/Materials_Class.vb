' Loads a data-store plugin assembly by reflection, builds the material-library tables from it,
' and exposes them to COM and .NET callers with window, refresh, reload and import/export entry
' points. A caller first passes HardDongle, which sets the authorization flag that the window,
' refresh, option and import/export methods check. It then picks a plugin with an Initialize
' overload or InitializeParameters, and calls Open to instantiate the plugin's table classes,
' initialize each one on a worker thread through the nested ThreadingITable helper, and wrap the
' results in Definition objects. Reload tears the definitions down, keeps the views attached to
' them, repeats Initialize and Open, then reattaches the views. Close and Dispose release
' everything, and errors from this class, the plugin and the plugin catalogue all go to one
' ErrorsLog file.
Imports System
Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.Marshal
Imports ObvaNex.Library
Imports ObvaNex.Library.Generals
Imports ObvaNex.Library.Translation
''' <summary>
''' ComClass makes the public members callable through COM. Alongside it, the Integer hWnd overloads
''' accept a native window handle, which GeneralsMat.GetWindowFromHwnd turns into an owner window.
''' </summary>
<ComClass()> _
Public NotInheritable Class Materials_Class
    Implements IDisposable

    ''' <summary>
    ''' Shared registry path made of PathInRegistry plus the executing assembly name. Initialize()
    ''' reads the SELECTED_PLUGIN value from this path under the current user hive, so every
    ''' instance in the process reads the same setting.
    ''' </summary>
    Public Shared ReadOnly RegKey As String = PathInRegistry & "\" & Reflection.Assembly.GetExecutingAssembly.GetName.Name
    Private ReadOnly NameOfAssembly As String = System.Reflection.Assembly.GetExecutingAssembly.GetName.Name _
                                                & "_" _
                                                & System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString
    ''' <summary>
    ''' Instance accessor for the shared RegKey value.
    ''' </summary>
    Public Function GetPathInRegistry() As String
        Return RegKey
    End Function
#Region "Declare AutoCAD"
    ''' <summary>
    ''' Delegate shape required by EnumWindows; UpdateAppListProc is passed as this delegate.
    ''' </summary>
    Private Delegate Function EnumThreadWindowsCallback(hWnd As IntPtr, lParam As IntPtr) As Boolean
    ''' <summary>
    ''' EnumWindows calls the callback once for each top-level window and stops early only if the
    ''' callback returns False. UpdateAppListProc always returns True, so every window is visited.
    ''' </summary>
    Private Declare Auto Function EnumWindows Lib "user32.dll" (callback As EnumThreadWindowsCallback, extraData As IntPtr) As Boolean
    ''' <summary>
    ''' SendMessage waits until the target window has processed the message. Both message arguments
    ''' go through as 32-bit integers.
    ''' </summary>
    Private Declare Auto Function SendMessage Lib "user32.dll" (hWnd As IntPtr, Msg As UInteger, wParam As Integer, lParam As Integer) As IntPtr
    ''' <summary>
    ''' Passed as the lParam of the change notification in UpdateAppListProc.
    ''' </summary>
    Friend Const IDM_FLISTLIB As UInteger = &H413
    ''' <summary>
    ''' Window that triggered the last library change. The ShowSelectPlugin and ShowOptions methods
    ''' set it just before EnumWindows. UpdateAppListProc skips this window and sends its handle to
    ''' the other windows, so the field is shared state between those methods and the callback.
    ''' </summary>
    Private ualHandle As IntPtr
#End Region
#Region "Value declare"
    ''' <summary>
    ''' Translated name of the default plugin, evaluated when the instance is built with the
    ''' translator culture in force then. Initialize() falls back to it when the registry gives no
    ''' choice or the chosen plugin is not installed, and Initialize(FileName) always uses it.
    ''' </summary>
    Friend DefaultNameOfDatabase As String = Translator.Translate(Message.Default_plugin_name)
#End Region
#Region "Error managment"
    ''' <summary>
    ''' Created by the constructor on message.xml in the application directory. ShowMessages opens
    ''' that file and EraseMessages deletes it.
    ''' </summary>
    Private ErrorsLog As ErrorsLog
    ''' <summary>
    ''' Logs under NameOfAssembly, which includes the version.
    ''' </summary>
    Public Sub SendError(Message As String)
        ErrorsLog.Add(NameOfAssembly, Message)
    End Sub
    Public Sub SendError(ByRef Ex As Exception)
        ErrorsLog.Add(NameOfAssembly, Ex)
    End Sub
    ''' <summary>
    ''' Caller-named overloads. The mPlugin event handlers below forward through them, so plugin
    ''' errors keep the plugin's own source name in the log.
    ''' </summary>
    Friend Sub SendError(Name As String, Message As String)
        ErrorsLog.Add(Name, Message)
    End Sub
    Friend Sub SendError(Name As String, ByRef Ex As Exception)
        ErrorsLog.Add(Name, Ex)
    End Sub
    ''' <summary>
    ''' mPlugin is declared WithEvents, so assigning a new PluginDefine to it attaches this handler
    ''' automatically, and assigning Nothing detaches it. Each plugin loaded by Initialize therefore
    ''' reports to the log without an explicit AddHandler.
    ''' </summary>
    Private Sub mPlugin_SendError(ByVal Name As String, ByVal Message As String) Handles mPlugin.SendError
        SendError(Name, Message)
    End Sub
    ''' <summary>
    ''' Exception counterpart of the handler above, rewired the same way whenever mPlugin is
    ''' reassigned.
    ''' </summary>
    Private Sub mPlugin_SendErrorEx(ByVal Name As String, ByRef Ex As System.Exception) Handles mPlugin.SendErrorEx
        SendError(Name, Ex)
    End Sub
    ''' <summary>
    ''' Starts the log file as a process, so the program associated with its extension opens it.
    ''' Disposing the Process object at the end of Using releases only the component, not the opened
    ''' program. Any failure, for example no associated program, is shown in a message box instead
    ''' of being thrown.
    ''' </summary>
    Public Sub ShowMessages()
        Try
            ' Get messages of errors. If exist.
            If IO.File.Exists(ErrorsLog.FileName) Then
                Using P As New Process
                    P.StartInfo.FileName = ErrorsLog.FileName
                    P.Start()
                End Using
            End If
        Catch ex As Exception
            SendMessageBox(Me, MsgBoxStyle.Exclamation, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Deletes the log file. File.Delete does not throw when the file is absent, so calling this
    ''' twice is harmless. Other failures, such as a locked file, are shown in a message box.
    ''' </summary>
    Public Sub EraseMessages()
        Try
            ' Erase if exists, the log of errors
            If ErrorsLog IsNot Nothing Then
                IO.File.Delete(ErrorsLog.FileName)
            End If
        Catch ex As Exception
            SendMessageBox(Me, MsgBoxStyle.Exclamation, ex)
        End Try
    End Sub
#End Region
#Region "Class constructor"
    ''' <summary>
    ''' The log is created first because the very next line writes the "Started" entry with the
    ''' translator culture. The PrintDialog uses the extended dialog style, is handed out through
    ''' Printer, and is disposed in Dispose. After construction the instance still needs HardDongle,
    ''' an Initialize call and Open before any table exists.
    ''' </summary>
    Public Sub New()
        ErrorsLog = New ErrorsLog(My.Application.Info.DirectoryPath & "\message.xml")
        SendError("Materials", "Started - " & Translator.Culture)
        mPrinter = New PrintDialog With {.UseEXDialog = True,
         .Document = New Printing.PrintDocument}
    End Sub
#End Region
#Region "Classes"
    ' Data tables -----------------------------------------------------------------------------
    Private WithEvents mDimensions As DimensionsDefinition = Nothing
    ''' <summary>
    ''' Each definition stays Nothing until Open builds it. Works and Dimensions are required there.
    ''' VATs, articles, building contract, technical specifications and contractors stay Nothing
    ''' when the plugin has no class for them or their initialization fails, which is why every use
    ''' below checks for Nothing.
    ''' </summary>
    Private WithEvents mVATs As VATsDefinition = Nothing
    Private WithEvents mWorks As WorksDefinition = Nothing
    Private WithEvents mArticles As ArticlesDefinition = Nothing
    Private WithEvents mBuildingContract As BuildingContractDefinition = Nothing
    Private WithEvents mTechnicalSpecifications As TechnicalSpecificationsDefinition = Nothing
    Private WithEvents mContractors As ContractorsDefinition = Nothing
    ''' <summary>
    ''' Wrapper of the loaded plugin, Nothing until Initialize or InitializeParameters finds a
    ''' usable plugin type. It is declared WithEvents so the error handlers above follow each
    ''' reassignment.
    ''' </summary>
    Private WithEvents mPlugin As PluginDefine = Nothing
    ' Licence ---------------------------------------------------------------------------------
    Private mVersion As VersionDefinition
    ''' <summary>
    ''' Product key or dongle serial, stored by HardDongle once it has at least 10 characters and
    ''' exposed read-only through SerialDongle.
    ''' </summary>
    Private mSerialDongle As String = ""
#End Region
#Region "Plugin LIB"
    ''' <summary>In Karnaugh mode, a dongle is connect.</summary>
    Private bHaveDongle As Short = 0
  
    ''' <summary>
    ''' Plugin assembly loaded by Initialize or InitializeParameters. Open scans it again for table
    ''' classes, so Open depends on it having been set by one of them. It is cleared when no plugin
    ''' interface is found; PluginAssembly exposes it.
    ''' </summary>
    Private objDLL As Reflection.Assembly = Nothing
    ''' <summary>Is for memory when the plug-in is dynamic, to can reload if necessary.</summary>
    Private memFileName As String = ""
    ''' <summary>Is for memory when the plug-in isn't dynamic.</summary>
    Private memParameters As String = ""
#End Region
#Region "Windows form"
    ''' <summary>
    ''' The single main window. Every Show and ShowDialog overload calls Hidden to close the
    ''' previous window before creating a new one. Reload calls Init before reinitializing and
    ''' InitAsynch afterwards on the current window.
    ''' </summary>
    Private fDiag As frmInterface
#End Region
#Region "Clears data"
    ''' <summary>
    ''' Order matters here. Close disposes the definitions and closes the plugin, then the print
    ''' dialog is released, then "Stopped" is logged. Only after all that is an upgrade file, if one
    ''' has been set, started as a separate process. Process.Close frees the component without
    ''' ending the program it started.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Close()

        If mPrinter IsNot Nothing Then
            mPrinter.Dispose()
            mPrinter = Nothing
        End If

        If ErrorsLog IsNot Nothing Then
            SendError("Materials", "Stopped")
        End If

        If mFileForUpgrade IsNot Nothing AndAlso Len(mFileForUpgrade) > 0 Then
            If ErrorsLog IsNot Nothing Then SendError("Materials", "Start Update")
            Using P As New Process
                P.StartInfo.FileName = mFileForUpgrade
                P.Start()
                P.Close()
            End Using

        End If

        GC.SuppressFinalize(Me)
    End Sub
#End Region
#Region "Class initializations"
    ''' <summary>
    ''' 0- KeyCode  
    ''' 1- Product key Or serial dongle 
    ''' 2- Version (Major) 
    ''' 3- Version (Minor) 
    ''' 4- Version (Revision)
    ''' </summary>
    Public Sub HardDongle(KeyCode As String,
                          ProductKeyOrelseSerialDongle As String,
                          Major As Integer,
                          Minor As Integer,
                          Revision As Integer)
        ' Authorizes this instance. The key must have at least 10 characters, Major must equal the
        ' running assembly's major version, and KeyCode must be non-empty and pass the date-based
        ' check below. On success bHaveDongle becomes 6, the value every guarded method compares
        ' against, and the version is recorded. Any failed check throws Null_serial_key.
        Dim Temp As Double

        ' A key shorter than 10 characters is rejected before anything else is stored.
        If ProductKeyOrelseSerialDongle.Length < 10 Then
            ' Error 'null' who is the authentification key.
            Throw New ExceptionTranslated(Message.Null_serial_key)
        Else
            mSerialDongle = ProductKeyOrelseSerialDongle
        End If
        ' Both conditions are needed. A different major version or an empty key code goes straight
        ' to the exception, without evaluating the code.
        If Major = Reflection.Assembly.GetExecutingAssembly.GetName.Version.Major And KeyCode.Length > 0 Then
            ' CInt needs a numeric KeyCode, otherwise an InvalidCastException leaves the method.
            ' The accepted value depends on today's month, day and year as well as Major, so a
            ' code that passes on one day fails on another. The result is a Double compared for
            ' exact equality with Major.
            Temp = (CInt(KeyCode) - (DateAndTime.Now.Month + 10) * (DateAndTime.Now.Day + 55)) / (DateAndTime.Now.Year * 3)
            If Temp = Major Then
                bHaveDongle = 6
            End If
        Else
            ' Error 'null' who is the authentification key.
            Throw New ExceptionTranslated(Message.Null_serial_key)
        End If

        ' bHaveDongle only changes when the check above matched, so this also catches a numeric
        ' key code that did not match.
        If bHaveDongle <> 6 Then
            ' Error 'null' who is the authentification key.
            Throw New ExceptionTranslated(Message.Null_serial_key)
        Else
            ' The build part is fixed to 0 and Revision becomes the fourth part. Major 3, Minor 1
            ' and Revision 7 give version 3.1.0.7.
            Me.mVersion = New VersionDefinition(New Version(Major, Minor, 0, Revision))
        End If
    End Sub
    Public Sub Initialize()
        ' Starts from the default plugin name and replaces it with the registry value
        ' SELECTED_PLUGIN when the key exists. A missing key, missing value or registry error
        ' leaves the default in place.
        Dim sSelectPlugin As String = DefaultNameOfDatabase

        Try
            Using Key As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(RegKey)
                If Key IsNot Nothing Then
                    sSelectPlugin = CStr(Key.GetValue("SELECTED_PLUGIN", sSelectPlugin))
                End If
            End Using
        Catch ex As Exception ' do nothing, but you can logging the reason

        End Try
        ' Connects with no file. Only a Bad_plugin error, meaning no installed plugin carries the
        ' stored name, is recovered: it is logged and shown, and initialization is retried once
        ' with the default plugin. Any other ExceptionTranslated is rethrown, other exception
        ' types pass through untouched, and a failing retry propagates.
        Try
            Initialize(sSelectPlugin, "")
        Catch ObvaNexEx As ExceptionTranslated
            If ObvaNexEx.IDMessage = Message.Bad_plugin Then
                Dim exW As ExceptionTranslated
                exW = New ExceptionTranslated(Message.Bad_this_plugin, ObvaNexEx)
                SendError(exW)
                MsgBox(ObvaNexEx.Message & vbNewLine & exW.Message)
                Initialize(DefaultNameOfDatabase, "")
            Else
                Throw ObvaNexEx
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Uses the default plugin with a file path. Initialize throws Error_not_movable if that plugin
    ''' cannot take a file.
    ''' </summary>
    Public Sub Initialize(FileName As String)
        Initialize(DefaultNameOfDatabase, FileName)
    End Sub
    ''' <summary>
    ''' When PluginName matches the already loaded plugin, nothing is reloaded and only the file
    ''' path is replaced. Otherwise the installed plugins are searched by name, the assembly is
    ''' loaded, and the first usable IDefinePluginLibrary type becomes mPlugin. Reload relies on the
    ''' first path: it closes the plugin and then calls this with the same name.
    ''' </summary>
    Public Sub Initialize(PluginName As String,
                          FileName As String)
        ' Set before any check, so UID reports this file name even when the call then throws.
        mUID = FileName
        Dim IName As Type
        Dim T As Type
        Dim _plugins As PluginsDefinitionLibrary

        ' Same-plugin path. Authorization is not rechecked and memParameters is not cleared here,
        ' but Open tries memFileName before memParameters, so a non-empty file name takes
        ' precedence.
        If mPlugin IsNot Nothing AndAlso mPlugin.Name.Equals(PluginName) Then
            ' A plugin that is not movable only works with its own default location, so any
            ' explicit file name is refused.
            If Not mPlugin.IsMovable And Len(FileName) > 0 Then
                Dim exW As New ExceptionTranslated(Message.Error_not_movable, mPlugin.Name)
                SendError(Reflection.Assembly.GetExecutingAssembly.GetName.Name, exW)
                Throw exW
            End If
            memFileName = FileName
        Else
            ' Loading a different plugin requires HardDongle to have succeeded.
            If bHaveDongle <> 6 Then
                ' Error 'null' who is the authentification key.
                Throw New ExceptionTranslated(Message.Null_serial_key)
            End If
            ' Catalogue of installed plugins. Its error events go to this class's log while it
            ' lives, and on each exit path the handlers are removed before it is disposed.
            _plugins = New PluginsDefinitionLibrary
            Try
                AddHandler _plugins.SendError, AddressOf SendError
                AddHandler _plugins.SendErrorEx, AddressOf SendError

                ' Linear search; the first entry whose DefinitionLibrary.Name equals PluginName is
                ' used, and later entries with the same name are ignored.
                For i As Integer = 0 To _plugins.Count - 1
                    If _plugins.Plugin(i).DefinitionLibrary.Name = PluginName Then


                        ' LoadFrom loads the plugin assembly into the current application domain.
                        ' It stays loaded for the life of the domain even after objDLL is cleared.
                        objDLL = System.Reflection.Assembly.LoadFrom(_plugins.Plugin(i).AssemblyPath)

                        ' Clearing mPlugin also detaches the WithEvents handlers from the previous
                        ' plugin. The previous plugin is not closed here; Reload closes it before
                        ' calling this method.
                        mPlugin = Nothing
                        ' Only public, non-abstract types are candidates. The interface is matched
                        ' by full name, ignoring case.
                        For Each T In objDLL.GetTypes()
                            ' Only class not abstract
                            If T.IsPublic AndAlso (Not ((T.Attributes And Reflection.TypeAttributes.Abstract) = Reflection.TypeAttributes.Abstract)) Then
                                IName = T.GetInterface("ObvaNex.Library.IDefinePluginLibrary", True)
                                If IName IsNot Nothing Then
                                    Try
                                        ' PluginDefine receives this instance as its parent. If
                                        ' creating or wrapping the type throws, the candidate is
                                        ' dropped and the scan continues with the next type.
                                        mPlugin = New PluginDefine(Me, CType(objDLL.CreateInstance(T.FullName), IDefinePluginLibrary))
                                        Exit For
                                    Catch ObvaNexEx As Exception
                                        mPlugin = Nothing
                                    End Try

                                End If
                            End If
                        Next

                        ' The assembly contained no constructible type implementing the plugin
                        ' interface. It is logged and thrown as Null_interface, naming the
                        ' interface.
                        If mPlugin Is Nothing Then
                            objDLL = Nothing
                            RemoveHandler _plugins.SendError, AddressOf SendError
                            RemoveHandler _plugins.SendErrorEx, AddressOf SendError
                            _plugins.Dispose()
                            Dim exW As New ExceptionTranslated(Message.Null_interface, "ObvaNex.Library.IDefinePluginLibrary")
                            SendError(Reflection.Assembly.GetExecutingAssembly.GetName.Name, exW)
                            Throw exW
                        End If

                        ' A plugin that loads correctly is still rejected when it is not movable
                        ' and a file name was supplied.
                        If Not mPlugin.IsMovable And Len(FileName) > 0 Then
                            objDLL = Nothing
                            RemoveHandler _plugins.SendError, AddressOf SendError
                            RemoveHandler _plugins.SendErrorEx, AddressOf SendError
                            _plugins.Dispose()
                            Dim exW As New ExceptionTranslated(Message.Error_not_movable, mPlugin.Name)
                            SendError(Reflection.Assembly.GetExecutingAssembly.GetName.Name, exW)
                            Throw exW
                        End If

                        ' memParameters belonged to the previous plugin, so it is cleared below.
                        RemoveHandler _plugins.SendError, AddressOf SendError
                        RemoveHandler _plugins.SendErrorEx, AddressOf SendError
                        ' Success path. Handlers are removed and the catalogue is released before
                        ' the state below is committed.
                        _plugins.Dispose()

                        ' This file name is only save if all be ok and need reload (movable).
                        memFileName = FileName
                        memParameters = ""

                        ' Leaving here still runs the Finally block below.
                        Exit Sub

                    End If
                Next

                ' Reached only when the loop finds no entry with the requested name.
                RemoveHandler _plugins.SendError, AddressOf SendError
                RemoveHandler _plugins.SendErrorEx, AddressOf SendError
                _plugins.Dispose()
            Finally
                ' The Finally block also covers exceptions thrown inside the loop, for example by
                ' LoadFrom or GetTypes, so the catalogue is released on every path.
                If _plugins IsNot Nothing Then
                    _plugins.Dispose()
                End If
            End Try


            ' This Bad_plugin ID is the one Initialize() catches to fall back to the default
            ' plugin.
            Dim exBP As New ExceptionTranslated(Message.Bad_plugin, PluginName)
            SendError(Reflection.Assembly.GetExecutingAssembly.GetName.Name, exBP)
            Throw exBP
        End If

    End Sub
    ''' <summary>
    ''' Parameters is a tab-separated list whose first field is the plugin name and whose remaining
    ''' fields are passed to the plugin. Unlike Initialize, this always reloads the assembly, even
    ''' for the plugin already in use. It also requires the plugin to support saved parameters.
    ''' </summary>
    Public Sub InitializeParameters(FromFileName As String, Parameters As String)
        mUID = FromFileName
        Dim IName As Type
        Dim T As Type
        Dim _plugins As PluginsDefinitionLibrary
        ' "P1<tab>a<tab>b" splits into P1, a, b. The reverse gives b, a, P1, trimming the last
        ' slot gives b, a, and the second reverse gives a, b, so PluginName is "P1" and Parameters
        ' becomes "a<tab>b". A string with no tab leaves an empty array and Parameters becomes an
        ' empty string.
        Dim _param As String() = Split(Parameters, vbTab)
        Dim PluginName As String = _param(0)
        Array.Reverse(_param)
        ReDim Preserve _param(_param.Length - 2)
        Array.Reverse(_param)
        Parameters = Join(_param, vbTab)

        ' Checked after parsing but before any assembly is touched.
        If bHaveDongle <> 6 Then
            ' Error  who is the authentification key.
            Throw New ExceptionTranslated(Message.Null_serial_key)
        End If
        ' A failure while building the catalogue is logged and rethrown with its original stack.
        Try
            _plugins = New PluginsDefinitionLibrary
            AddHandler _plugins.SendError, AddressOf SendError
            AddHandler _plugins.SendErrorEx, AddressOf SendError
        Catch ObvaNexEx As Exception
            SendError(Reflection.Assembly.GetExecutingAssembly.GetName.Name, ObvaNexEx)
            Throw
        End Try

        Try
        ' Same search as in Initialize. Here a type whose construction throws is skipped with
        ' Continue For, and Exit For is reached only after a successful wrap.
        For i As Integer = 0 To _plugins.Count - 1
            If _plugins.Plugin(i).DefinitionLibrary.Name = PluginName Then


                objDLL = System.Reflection.Assembly.LoadFrom(_plugins.Plugin(i).AssemblyPath)

                mPlugin = Nothing
                For Each T In objDLL.GetTypes()
                    ' Only class not abstract
                    If T.IsPublic AndAlso (Not ((T.Attributes And Reflection.TypeAttributes.Abstract) = Reflection.TypeAttributes.Abstract)) Then
                        IName = T.GetInterface("ObvaNex.Library.IDefinePluginLibrary", True)
                        If IName IsNot Nothing Then
                            Try
                                mPlugin = New PluginDefine(Me, CType(objDLL.CreateInstance(T.FullName), IDefinePluginLibrary))
                            Catch ObvaNexEx As Exception
                                mPlugin = Nothing
                                Continue For
                            End Try

                            Exit For
                        End If
                    End If
                Next

                ' _plugins is set to Nothing after disposal so the Catch block below, which also
                ' sees this throw, does not release it again.
                If mPlugin Is Nothing Then
                    objDLL = Nothing
                    RemoveHandler _plugins.SendError, AddressOf SendError
                    RemoveHandler _plugins.SendErrorEx, AddressOf SendError
                    _plugins.Dispose()
                    _plugins = Nothing
                    Dim exW As New ExceptionTranslated(Message.Null_interface, "ObvaNex.Library.IDefinePluginLibrary")
                    SendError(Reflection.Assembly.GetExecutingAssembly.GetName.Name, exW)
                    Throw exW
                End If

                ' Parameters can only be stored for plugins that support it. The refusal reuses
                ' the Error_not_movable message.
                If Not mPlugin.IsParametersSavable Then
                    objDLL = Nothing
                    RemoveHandler _plugins.SendError, AddressOf SendError
                    RemoveHandler _plugins.SendErrorEx, AddressOf SendError
                    _plugins.Dispose()
                    _plugins = Nothing
                    Dim exW As New ExceptionTranslated(Message.Error_not_movable, mPlugin.Name)
                    SendError(Reflection.Assembly.GetExecutingAssembly.GetName.Name, exW)
                    Throw exW
                End If

                RemoveHandler _plugins.SendError, AddressOf SendError
                RemoveHandler _plugins.SendErrorEx, AddressOf SendError
                _plugins.Dispose()
                _plugins = Nothing

                ' memFileName is left as it was. Open checks memFileName before memParameters, so
                ' these parameters are used only while no file name is remembered.
                Me.memParameters = Parameters

                Exit Sub

            End If
        Next
        Catch
            ' Catches every exception from the search, including those thrown above after their
            ' own cleanup; the Nothing check stops a second release. The exception is then
            ' rethrown unchanged.
            If _plugins IsNot Nothing Then
                RemoveHandler _plugins.SendError, AddressOf SendError
                RemoveHandler _plugins.SendErrorEx, AddressOf SendError
                _plugins.Dispose()
                _plugins = Nothing
            End If
            Throw
        End Try

        ' No installed plugin matched PluginName.
        RemoveHandler _plugins.SendError, AddressOf SendError
        RemoveHandler _plugins.SendErrorEx, AddressOf SendError
        _plugins.Dispose()
        _plugins = Nothing
        Dim exBP As New ExceptionTranslated(Message.Bad_plugin, PluginName)
        SendError(Reflection.Assembly.GetExecutingAssembly.GetName.Name, exBP)
        Throw exBP

    End Sub
    ''' <summary>
    ''' Builds the library from the loaded plugin. It finds the table classes in objDLL, connects
    ''' the plugin, initializes each table through ThreadingITable on its own thread, drops optional
    ''' tables that failed, checks that Works and Dimensions have columns, and wraps everything in
    ''' Definition objects. It needs HardDongle and a successful Initialize or InitializeParameters
    ''' first; any error inside the Try is logged and rethrown.
    ''' </summary>
    Public Sub Open()
        Dim exW As ExceptionTranslated

        If bHaveDongle <> 6 Then
            ' Error  who is the authentification key.
            Throw New ExceptionTranslated(Message.Null_serial_key)
        End If

        ' Without a loaded plugin there is no assembly to scan, so this fails early with
        ' Null_plugin.
        If mPlugin Is Nothing Then
            exW = New ExceptionTranslated(Message.Null_plugin)
            SendError(Reflection.Assembly.GetExecutingAssembly.GetName.Name, exW)
            Throw exW
        End If

        Try

            Dim strName As String()
            Dim Name As String
            Dim IName As Type
            Dim T As Type
            Dim tWorks As ITable1 = Nothing
            Dim tDimensions As ITable1 = Nothing
            Dim tArticles As ITable1 = Nothing
            Dim tBuildingContract As ITable1 = Nothing
            Dim tTechnicalSpecifications As ITable1 = Nothing
            Dim tVATs As ITable1 = Nothing
            Dim tContractors As ITable1 = Nothing

            Dim tLinks_work_works As ITable2 = Nothing
            Dim tLinks_work_articles As ITable2 = Nothing
            Dim tLinks_work_technicalspecifications As ITable2 = Nothing
            Dim tLinks_work_contractors As ITable2 = Nothing
            Dim tLinks_article_contractors As ITable2 = Nothing

            ' A class is recognised by the last segment of its lower-cased full name, so
            ' "Vendor.Data.Works" becomes "works". A type implementing both interfaces is treated
            ' only as ITable1. Unknown names are ignored, and when two classes share a last
            ' segment the later one in GetTypes order replaces the earlier.
            For Each T In objDLL.GetTypes()
                ' Only class not abstract
                If T.IsPublic AndAlso (Not ((T.Attributes And Reflection.TypeAttributes.Abstract) = Reflection.TypeAttributes.Abstract)) Then
                    IName = T.GetInterface("ObvaNex.Library.ITable1", True)
                    If IName IsNot Nothing Then
                        ' Each ITable1 match is instantiated with its default constructor through
                        ' CreateInstance.
                        strName = Split(T.FullName.ToLower, ".")
                        Name = strName(strName.Length - 1)
                        Select Case Name
                            Case "works"
                                tWorks = CType(objDLL.CreateInstance(T.FullName), ITable1)
                            Case "articles"
                                tArticles = CType(objDLL.CreateInstance(T.FullName), ITable1)
                            Case "buildingcontract"
                                tBuildingContract = CType(objDLL.CreateInstance(T.FullName), ITable1)
                            Case "technicalspecifications"
                                tTechnicalSpecifications = CType(objDLL.CreateInstance(T.FullName), ITable1)
                            Case "vats"
                                tVATs = CType(objDLL.CreateInstance(T.FullName), ITable1)
                            Case "dimensions"
                                tDimensions = CType(objDLL.CreateInstance(T.FullName), ITable1)
                            Case "contractors"
                                tContractors = CType(objDLL.CreateInstance(T.FullName), ITable1)
                        End Select

                    Else
                        ' Link tables implement ITable2 and are looked up the same way, under
                        ' their *_links names.
                        IName = T.GetInterface("ObvaNex.Library.ITable2", True)
                        If IName IsNot Nothing Then
                            strName = Split(T.FullName.ToLower, ".")
                            Name = strName(strName.Length - 1)
                            Select Case Name
                                Case "work_works_links"
                                    tLinks_work_works = CType(objDLL.CreateInstance(T.FullName), ITable2)
                                Case "work_articles_links"
                                    tLinks_work_articles = CType(objDLL.CreateInstance(T.FullName), ITable2)
                                Case "work_technicalspecifications_links"
                                    tLinks_work_technicalspecifications = CType(objDLL.CreateInstance(T.FullName), ITable2)
                                Case "work_contractors_links"
                                    tLinks_work_contractors = CType(objDLL.CreateInstance(T.FullName), ITable2)
                                Case "article_contractors_links"
                                    tLinks_article_contractors = CType(objDLL.CreateInstance(T.FullName), ITable2)
                            End Select
                        End If
                    End If
                End If
            Next

            Try
                ' Connection source in priority order: the remembered file path, then saved
                ' parameters, then the plugin's default connection.
                If Len(memFileName) > 0 Then
                    mPlugin.SetConnexion(memFileName)
                ElseIf Len(memParameters) > 0 Then
                    mPlugin.SetConnexionParameters(memParameters)
                Else
                    mPlugin.SetConnexion()
                End If
            Catch ObvaNexEx As Exception
                ' A failed connection is tolerated only when a file, parameters or an already
                ' initialized plugin were involved. The user is warned, and an empty Works table
                ' and generic Dimensions are installed so the library still has its two required
                ' tables; the method then returns without error. Otherwise the connection error is
                ' rethrown and logged by the outer Catch.
                If Len(memFileName) > 0 OrElse Len(memParameters) > 0 OrElse mPlugin.IsInitialized Then
                    exW = New ExceptionTranslated(Message.Empty_work_aipo_plugin, ObvaNexEx)
                    SendMessageBox(Me, MsgBoxStyle.Exclamation, exW)
                    ' Only Works and Dimensions are set on this path; the other definitions are
                    ' not touched.
                    Dim _wEmpty As New WorksEmptyPlugin
                    _wEmpty.Initializes(Nothing)
                    Dim _dGeneric As New DimensionsGeneric
                    _dGeneric.Initializes(Nothing)
                    Me.mWorks = New WorksDefinition(Me, _wEmpty, Nothing, Nothing, Nothing, Nothing)
                    Me.mDimensions = New DimensionsDefinition(Me, _dGeneric)
                    Exit Sub
                Else
                    Throw ObvaNexEx
                End If
            End Try

            ' Works and Dimensions are required; all other tables and links are optional.
            If tWorks Is Nothing Then
                Throw New ExceptionTranslated(Message.Null_interface, "Works")
            End If
            If tDimensions Is Nothing Then
                Throw New ExceptionTranslated(Message.Null_interface, "Dimensions")
            End If

            ' Dimensions is always initialized first and joined at once, whatever MultiThread
            ' says. Its success flag is not read; the column check after initialization covers it.
            Using staT As New ThreadingITable(Me, tDimensions, Me.mPlugin)
                Dim trT = New Thread(AddressOf staT.Start)
                ' Start the thread
                trT.Start()
                ' Use the join function to pause for the running thread to finish
                trT.Join()
            End Using
            Dim TtVATs As Thread = Nothing

            ' VATs is also initialized synchronously, and a failed initialization drops it right
            ' away.
            If tVATs IsNot Nothing Then
                Using staV As New ThreadingITable(Me, tVATs, Me.mPlugin)
                    TtVATs = New Thread(AddressOf staV.Start)
                    ' Start the thread
                    TtVATs.Start()
                    ' Use the join function to pause for the running thread to finish
                    TtVATs.Join()
                    ' Checked inside Using because disposal clears the helper's references.
                    If Not staV.IsInitialized Then tVATs = Nothing
                End Using
            End If

            ' =================================================================================

            ' Initializes and capture the result of Initializes function.
            Dim staW As New ThreadingITable(Me, tWorks, Me.mPlugin)
            ' Construct a thread for our task
            Dim trW = New Thread(AddressOf staW.Start)


            ' Start the thread
            trW.Start()
            ' Use the join function to pause for the running thread to finish
            If Not Me.mPlugin.MultiThread Then trW.Join()

            ' =================================================================================

            Dim sta1 As ThreadingITable = Nothing
            ' Works already runs on trW. With MultiThread it keeps running while the optional
            ' tables and links below start; every started thread is joined before any
            ' IsInitialized flag is read.
            Dim sta2 As ThreadingITable = Nothing
            Dim sta3 As ThreadingITable = Nothing
            Dim sta4 As ThreadingITable = Nothing
            Dim sti_row As ThreadingITable = Nothing
            Dim stc_row As ThreadingITable = Nothing
            Dim sti_com As ThreadingITable = Nothing
            Dim stc_com As ThreadingITable = Nothing
            Dim sta As ThreadingITable = Nothing
            Dim tr1 As Threading.Thread = Nothing
            Dim tr2 As Threading.Thread = Nothing
            Dim tr3 As Threading.Thread = Nothing
            Dim tr4 As Threading.Thread = Nothing
            Dim Ttc As Thread = Nothing
            Dim Ti_row As Thread = Nothing
            Dim Ti_com As Thread = Nothing
            Dim Tc_row As Thread = Nothing
            Dim tr As Thread = Nothing

            ' Each optional table present in the plugin gets its own thread. Without MultiThread
            ' each is joined at once, so they run one after another in this order.
            If tArticles IsNot Nothing Then
                sta1 = New ThreadingITable(Me, tArticles, Me.mPlugin)
                ' Construct a thread for our task
                tr1 = New Thread(AddressOf sta1.Start)
                ' Start the thread
                tr1.Start()
                ' Use the join function to pause for the running thread to finish
                If Not Me.mPlugin.MultiThread Then tr1.Join()
            End If
            If tBuildingContract IsNot Nothing Then
                sta2 = New ThreadingITable(Me, tBuildingContract, Me.mPlugin)
                ' Construct a thread for our task
                tr2 = New Thread(AddressOf sta2.Start)
                ' Start the thread
                tr2.Start()
                ' Use the join function to pause for the running thread to finish
                If Not Me.mPlugin.MultiThread Then tr2.Join()
            End If
            If tTechnicalSpecifications IsNot Nothing Then
                sta3 = New ThreadingITable(Me, tTechnicalSpecifications, Me.mPlugin)
                ' Construct a thread for our task
                tr3 = New Thread(AddressOf sta3.Start)
                ' Start the thread
                tr3.Start()
                ' Use the join function to pause for the running thread to finish
                If Not Me.mPlugin.MultiThread Then tr3.Join()
            End If

            If tContractors IsNot Nothing Then
                sta4 = New ThreadingITable(Me, tContractors, Me.mPlugin)
                ' Construct a thread for our task
                tr4 = New Thread(AddressOf sta4.Start)
                ' Start the thread
                tr4.Start()
                ' Use the join function to pause for the running thread to finish
                If Not Me.mPlugin.MultiThread Then tr4.Join()
            End If

            ' Asks the underlying plugin whether links must be initialized after the tables. If
            ' so, and MultiThread is on, all table threads and Works are joined first, then up to
            ' five link threads start and are joined. If not, links start at once alongside the
            ' tables and everything is joined at the end. The cast throws if the plugin object
            ' does not implement IDefinePlugin.
            If CType(Me.mPlugin.GetPlugin, IDefinePlugin).ImportLinkAfterTable Then
                ' This plugin need of table for initialise. 
                ' Wait all other initialising.
                If Me.mPlugin.MultiThread Then
                    ' Waits for every table thread before the links start; without MultiThread
                    ' they have already finished.
                    If tr1 IsNot Nothing Then tr1.Join()
                    If tr2 IsNot Nothing Then tr2.Join()
                    If tr3 IsNot Nothing Then tr3.Join()
                    If tr4 IsNot Nothing Then tr4.Join()
                    trW.Join()
                End If

                ' Link threads follow the same pattern as the tables: joined immediately without
                ' MultiThread, joined in the block further down with it.
                If tLinks_work_works IsNot Nothing Then
                    sti_row = New ThreadingITable(Me, tLinks_work_works, Me.mPlugin)
                    Ttc = New Thread(AddressOf sti_row.Start)
                    ' Start the thread
                    Ttc.Start()
                    ' Use the join function to pause for the running thread to finish
                    If Not Me.mPlugin.MultiThread Then Ttc.Join()
                End If

                If tLinks_work_articles IsNot Nothing Then
                    stc_row = New ThreadingITable(Me, tLinks_work_articles, Me.mPlugin)
                    Ti_row = New Thread(AddressOf stc_row.Start)
                    ' Start the thread
                    Ti_row.Start()
                    ' Use the join function to pause for the running thread to finish
                    If Not Me.mPlugin.MultiThread Then Ti_row.Join()
                End If

                If tLinks_work_technicalspecifications IsNot Nothing Then
                    sti_com = New ThreadingITable(Me, tLinks_work_technicalspecifications, Me.mPlugin)
                    Ti_com = New Thread(AddressOf sti_com.Start)
                    ' Start the thread
                    Ti_com.Start()
                    ' Use the join function to pause for the running thread to finish
                    If Not Me.mPlugin.MultiThread Then Ti_com.Join()
                End If

                If tLinks_work_contractors IsNot Nothing Then
                    stc_com = New ThreadingITable(Me, tLinks_work_contractors, Me.mPlugin)
                    Tc_row = New Thread(AddressOf stc_com.Start)
                    ' Start the thread
                    Tc_row.Start()
                    ' Use the join function to pause for the running thread to finish
                    If Not Me.mPlugin.MultiThread Then Tc_row.Join()
                End If

                If tLinks_article_contractors IsNot Nothing Then
                    sta = New ThreadingITable(Me, tLinks_article_contractors, Me.mPlugin)
                    tr = New Thread(AddressOf sta.Start)
                    ' Start the thread
                    tr.Start()
                    ' Use the join function to pause for the running thread to finish
                    If Not Me.mPlugin.MultiThread Then tr.Join()
                End If

                ' With MultiThread this is the only place the link threads are waited for.
                If Me.mPlugin.MultiThread Then
                    If Ttc IsNot Nothing Then Ttc.Join()
                    If Ti_row IsNot Nothing Then Ti_row.Join()
                    If Ti_com IsNot Nothing Then Ti_com.Join()
                    If Tc_row IsNot Nothing Then Tc_row.Join()
                    If tr IsNot Nothing Then tr.Join()
                End If
            Else
                ' Run Thread before TrW.join

                ' This plugin need of Links for initialise before the table. 
                ' Wait all links initialisations.

                If tLinks_work_works IsNot Nothing Then
                    'Construct a thread for build work works links
                    sti_row = New ThreadingITable(Me, tLinks_work_works, Me.mPlugin)
                    Ttc = New Thread(AddressOf sti_row.Start)
                    ' Start the thread
                    Ttc.Start()
                    ' Use the join function to pause for the running thread to finish
                    If Not Me.mPlugin.MultiThread Then Ttc.Join()
                End If

                If tLinks_work_articles IsNot Nothing Then
                    'Construct a thread for build work articles links
                    stc_row = New ThreadingITable(Me, tLinks_work_articles, Me.mPlugin)
                    Ti_row = New Thread(AddressOf stc_row.Start)
                    ' Start the thread
                    Ti_row.Start()
                    ' Use the join function to pause for the running thread to finish
                    If Not Me.mPlugin.MultiThread Then Ti_row.Join()
                End If

                If tLinks_work_technicalspecifications IsNot Nothing Then
                    'Construct a thread for build work technical specifications links
                    sti_com = New ThreadingITable(Me, tLinks_work_technicalspecifications, Me.mPlugin)
                    Ti_com = New Thread(AddressOf sti_com.Start)
                    ' Start the thread
                    Ti_com.Start()
                    ' Use the join function to pause for the running thread to finish
                    If Not Me.mPlugin.MultiThread Then Ti_com.Join()
                End If

                If tLinks_work_contractors IsNot Nothing Then
                    'Construct a thread for work contractors links
                    stc_com = New ThreadingITable(Me, tLinks_work_contractors, Me.mPlugin)
                    Tc_row = New Thread(AddressOf stc_com.Start)
                    ' Start the thread
                    Tc_row.Start()
                    ' Use the join function to pause for the running thread to finish
                    If Not Me.mPlugin.MultiThread Then Tc_row.Join()
                End If

                If tLinks_article_contractors IsNot Nothing Then
                    'Construct a thread for articles contractors links
                    sta = New ThreadingITable(Me, tLinks_article_contractors, Me.mPlugin)
                    tr = New Thread(AddressOf sta.Start)
                    ' Start the thread
                    tr.Start()
                    ' Use the join function to pause for the running thread to finish
                    If Not Me.mPlugin.MultiThread Then tr.Join()
                End If

                ' In this branch tables, links and Works are all waited for together here.
                If Me.mPlugin.MultiThread Then
                    If tr1 IsNot Nothing Then tr1.Join()
                    If tr2 IsNot Nothing Then tr2.Join()
                    If tr3 IsNot Nothing Then tr3.Join()
                    If tr4 IsNot Nothing Then tr4.Join()
                    If Ttc IsNot Nothing Then Ttc.Join()
                    If Ti_row IsNot Nothing Then Ti_row.Join()
                    If Ti_com IsNot Nothing Then Ti_com.Join()
                    If Tc_row IsNot Nothing Then Tc_row.Join()
                    If tr IsNot Nothing Then tr.Join()
                    trW.Join()
                End If
            End If

            ' An optional table or link is dropped when its class was missing (helper never
            ' created) or when Initializes returned False or threw (flag still False). For
            ' example, a Contractors class whose Initializes throws leaves tContractors Nothing,
            ' so no ContractorsDefinition is built. Works is not checked this way; its column
            ' count is.
            If sta1 Is Nothing OrElse Not sta1.IsInitialized Then tArticles = Nothing
            If sta2 Is Nothing OrElse Not sta2.IsInitialized Then tBuildingContract = Nothing
            If sta3 Is Nothing OrElse Not sta3.IsInitialized Then tTechnicalSpecifications = Nothing
            If sta4 Is Nothing OrElse Not sta4.IsInitialized Then tContractors = Nothing
            If sti_row Is Nothing OrElse Not sti_row.IsInitialized Then tLinks_work_works = Nothing
            If stc_row Is Nothing OrElse Not stc_row.IsInitialized Then tLinks_work_articles = Nothing
            If sti_com Is Nothing OrElse Not sti_com.IsInitialized Then tLinks_work_technicalspecifications = Nothing
            If stc_com Is Nothing OrElse Not stc_com.IsInitialized Then tLinks_work_contractors = Nothing
            If sta Is Nothing OrElse Not sta.IsInitialized Then tLinks_article_contractors = Nothing

            ' Disposing a helper only drops its references; the table objects themselves live on.
            If sta1 IsNot Nothing Then sta1.Dispose() : sta1 = Nothing
            If sta2 IsNot Nothing Then sta2.Dispose() : sta2 = Nothing
            If sta3 IsNot Nothing Then sta3.Dispose() : sta3 = Nothing
            If sta4 IsNot Nothing Then sta4.Dispose() : sta4 = Nothing
            If sti_row IsNot Nothing Then sti_row.Dispose() : sti_row = Nothing
            If stc_row IsNot Nothing Then stc_row.Dispose() : stc_row = Nothing
            If sti_com IsNot Nothing Then sti_com.Dispose() : sti_com = Nothing
            If stc_com IsNot Nothing Then stc_com.Dispose() : stc_com = Nothing
            If sta IsNot Nothing Then sta.Dispose() : sta = Nothing
            If staW IsNot Nothing Then staW.Dispose() : staW = Nothing

            ' =================================================================================

            If tWorks.Columns.Count = 0 Then
                ' A Works or Dimensions table with no columns cannot be used. The exception is
                ' logged by the outer Catch.
                Throw New ExceptionTranslated(Message.Empty_column, "Works")
            End If
            If tDimensions.Columns.Count = 0 Then
                Throw New ExceptionTranslated(Message.Empty_column, "Dimensions")
            End If

            ' The link tables go in this order: work-works, work-articles, work-contractors, then
            ' work-technical-specifications. Any of them may be Nothing.
            Me.mWorks = New WorksDefinition(Me, tWorks, _
                                      tLinks_work_works, _
                                      tLinks_work_articles, _
                                      tLinks_work_contractors, _
                                      tLinks_work_technicalspecifications)

            Me.mDimensions = New DimensionsDefinition(Me, tDimensions)

            ' CheckTable runs only when Dimensions has no rows.
            If mDimensions.Count = 0 Then
                mDimensions.CheckTable()
            End If

            ' Articles receives its article-contractors link table, which may be Nothing.
            If tArticles IsNot Nothing Then Me.mArticles = New ArticlesDefinition(Me, tArticles, tLinks_article_contractors)
            If tBuildingContract IsNot Nothing Then Me.mBuildingContract = New BuildingContractDefinition(Me, tBuildingContract)
            If tTechnicalSpecifications IsNot Nothing Then Me.mTechnicalSpecifications = New TechnicalSpecificationsDefinition(Me, tTechnicalSpecifications)
            If tVATs IsNot Nothing Then
                Me.mVATs = New VATsDefinition(Me, tVATs)
                ' CheckTableBegin runs only for an empty VATs table that is not read-only.
                If mVATs.Count = 0 And Not mVATs.ReadOnly Then
                    mVATs.CheckTableBegin()
                End If
            End If
            If tContractors IsNot Nothing Then Me.mContractors = New ContractorsDefinition(Me, tContractors)

        Catch ObvaNexEx As Exception
            ' Every error inside Open is logged here under the assembly name before being
            ' rethrown.
            SendError(Reflection.Assembly.GetExecutingAssembly.GetName.Name, ObvaNexEx)
            Throw ObvaNexEx
        End Try
    End Sub
    ''' <summary>
    ''' Plugins that save parameters are reloaded with their project parameters. The others are
    ''' reloaded by name with the remembered file path.
    ''' </summary>
    Public Sub Reload()
        If mPlugin.IsParametersSaved Then
            Reload(mPlugin.Name, mPlugin.GetParametersForProject)
        Else
            Reload(mPlugin.Name, "")
        End If
    End Sub
    ''' <summary>
    ''' Accepted only for plugins that save parameters. Otherwise a message is shown and nothing
    ''' changes.
    ''' </summary>
    Public Sub Reload(ParametersForProject As String)
        If Not mPlugin.IsParametersSaved Then
            SendMessageBox(Me, MsgBoxStyle.Critical, Message.Bad_parameters, "IsParametersSaved")
            Exit Sub
        End If
        Reload(mPlugin.Name, ParametersForProject)
    End Sub
    ''' <summary>
    ''' Order matters. Each definition's attached views are saved and disconnected before it is
    ''' disposed. The plugin is closed and the window reset, then Initialize or InitializeParameters
    ''' and Open run, and the views are reattached only to definitions that exist again. If
    ''' initialization or Open throws, the old definitions are already gone and their views stay
    ''' disconnected.
    ''' </summary>
    Private Sub Reload(sPluginName As String, sPluginParam As String)
        Dim _cvW As ControlToView() = Nothing
        Dim _cvB As ControlToView() = Nothing
        Dim _cvD As ControlToView() = Nothing
        Dim _cvC As ControlToView() = Nothing
        Dim _cvR As ControlToView() = Nothing
        Dim _cvV As ControlToView() = Nothing
        Dim _cvT As ControlToView() = Nothing

        ' SAVE THE INTERFACE STATUS


        If mWorks IsNot Nothing Then
            ' The local names do not follow the table letters: _cvV holds the Works views, _cvW
            ' the Articles views and _cvR the VATs views.
            _cvV = mWorks.GetUpdateControlView()
            If _cvV IsNot Nothing AndAlso _cvV.Length > 0 Then
                For Each item In _cvV
                    item.Disconnect()
                Next
            End If
            mWorks.Dispose()
            mWorks = Nothing
        End If
        If mDimensions IsNot Nothing Then
            _cvD = mDimensions.GetUpdateControlView
            If _cvD IsNot Nothing AndAlso _cvD.Length > 0 Then
                For Each item In _cvD
                    item.Disconnect()
                Next
            End If
            mDimensions.Dispose()
            mDimensions = Nothing
        End If
        If mArticles IsNot Nothing Then
            _cvW = mArticles.GetUpdateControlView
            If _cvW IsNot Nothing AndAlso _cvW.Length > 0 Then
                For Each item In _cvW
                    item.Disconnect()
                Next
            End If
            mArticles.Dispose()
            mArticles = Nothing
        End If
        If mBuildingContract IsNot Nothing Then
            _cvB = mBuildingContract.GetUpdateControlView
            If _cvB IsNot Nothing AndAlso _cvB.Length > 0 Then
                For Each item In _cvB
                    item.Disconnect()
                Next
            End If
            mBuildingContract.Dispose()
            mBuildingContract = Nothing
        End If
        If mTechnicalSpecifications IsNot Nothing Then
            _cvT = mTechnicalSpecifications.GetUpdateControlView
            If _cvT IsNot Nothing AndAlso _cvT.Length > 0 Then
                For Each item In _cvT
                    item.Disconnect()
                Next
            End If
            mTechnicalSpecifications.Dispose()
            mTechnicalSpecifications = Nothing
        End If
        If mVATs IsNot Nothing Then
            _cvR = mVATs.GetUpdateControlView
            If _cvR IsNot Nothing AndAlso _cvR.Length > 0 Then
                For Each item In _cvR
                    item.Disconnect()
                Next
            End If
            mVATs.Dispose()
            mVATs = Nothing
        End If
        If mContractors IsNot Nothing Then
            _cvC = mContractors.GetUpdateControlView
            If _cvC IsNot Nothing AndAlso _cvC.Length > 0 Then
                For Each item In _cvC
                    item.Disconnect()
                Next
            End If
            mContractors.Dispose()
            mContractors = Nothing
        End If

        ' Closed but still referenced, so Initialize with the same plugin name takes its
        ' same-plugin path and Open reconnects this very plugin object.
        Me.mPlugin.Close()

        ' Lets the window reset its state before the tables are rebuilt.
        If fDiag IsNot Nothing Then
            fDiag.Init()
        End If

        ' Non-empty parameters go back through InitializeParameters with the current UID.
        ' Otherwise Initialize reuses the remembered file path.
        If sPluginParam.Length > 0 Then
            InitializeParameters(Me.mUID, sPluginParam)
        Else
            Initialize(sPluginName, memFileName)
        End If
        Open()

        ' Views go back only to a definition that exists again. For example, if Articles fails to
        ' initialize after the reload, its saved views are simply not reattached.
        If _cvV IsNot Nothing AndAlso _cvV.Length > 0 AndAlso mWorks IsNot Nothing Then
            mWorks.SetUpdateControlView(_cvV)
        End If
        If _cvD IsNot Nothing AndAlso _cvD.Length > 0 AndAlso mDimensions IsNot Nothing Then
            mDimensions.SetUpdateControlView(_cvD)
        End If
        If _cvW IsNot Nothing AndAlso _cvW.Length > 0 AndAlso mArticles IsNot Nothing Then
            mArticles.SetUpdateControlView(_cvW)
        End If
        If _cvB IsNot Nothing AndAlso _cvB.Length > 0 AndAlso mBuildingContract IsNot Nothing Then
            mBuildingContract.SetUpdateControlView(_cvB)
        End If
        If _cvT IsNot Nothing AndAlso _cvT.Length > 0 AndAlso mTechnicalSpecifications IsNot Nothing Then
            mTechnicalSpecifications.SetUpdateControlView(_cvT)
        End If
        If _cvR IsNot Nothing AndAlso _cvR.Length > 0 AndAlso mVATs IsNot Nothing Then
            mVATs.SetUpdateControlView(_cvR)
        End If
        If _cvC IsNot Nothing AndAlso _cvC.Length > 0 AndAlso mContractors IsNot Nothing Then
            mContractors.SetUpdateControlView(_cvC)
        End If

        ' Tells the window to load its data again now that the tables are rebuilt.
        If fDiag IsNot Nothing Then
            fDiag.InitAsynch()
        End If

    End Sub
    ''' <summary>
    ''' Runs each existing definition's Refresh on its own thread. Without MultiThread each thread
    ''' is joined before the next starts; with it they overlap and are all joined at the end. Either
    ''' way the method returns only after every refresh has finished.
    ''' </summary>
    Public Sub Refesh()
        If bHaveDongle <> 6 Then
            ' Error  who is the authentification key.
            Throw New ExceptionTranslated(Message.Null_serial_key)
        End If

        ' =================================================================================
        Dim TW As Thread = Nothing
        Dim TD As Thread = Nothing
        Dim TA As Thread = Nothing
        Dim [TO] As Thread = Nothing
        Dim Tt As Thread = Nothing
        Dim TV As Thread = Nothing
        Dim TC As Thread = Nothing

        ' mPlugin.MultiThread is read only when at least one definition exists.
        If mWorks IsNot Nothing Then
            TW = New Thread(AddressOf mWorks.Refresh)
            ' Start the thread
            TW.Start()
            ' Use the join function to pause for the running thread to finish
            If Not Me.mPlugin.MultiThread Then TW.Join()
        End If
        If mDimensions IsNot Nothing Then
            TD = New Thread(AddressOf mDimensions.Refresh)
            ' Start the thread
            TD.Start()
            ' Use the join function to pause for the running thread to finish
            If Not Me.mPlugin.MultiThread Then TD.Join()
        End If
        If mArticles IsNot Nothing Then
            TA = New Thread(AddressOf mArticles.Refresh)
            ' Start the thread
            TA.Start()
            ' Use the join function to pause for the running thread to finish
            If Not Me.mPlugin.MultiThread Then TA.Join()
        End If
        If mBuildingContract IsNot Nothing Then
            [TO] = New Thread(AddressOf mBuildingContract.Refresh)
            ' Start the thread
            [TO].Start()
            ' Use the join function to pause for the running thread to finish
            If Not Me.mPlugin.MultiThread Then [TO].Join()
        End If
        If mTechnicalSpecifications IsNot Nothing Then
            Tt = New Thread(AddressOf mTechnicalSpecifications.Refresh)
            ' Start the thread
            Tt.Start()
            ' Use the join function to pause for the running thread to finish
            If Not Me.mPlugin.MultiThread Then Tt.Join()
        End If
        If mVATs IsNot Nothing Then
            TV = New Thread(AddressOf mVATs.Refresh)
            ' Start the thread
            TV.Start()
            ' Use the join function to pause for the running thread to finish
            If Not Me.mPlugin.MultiThread Then TV.Join()
        End If
        If mContractors IsNot Nothing Then
            TC = New Thread(AddressOf mContractors.Refresh)
            ' Start the thread
            TC.Start()
            ' Use the join function to pause for the running thread to finish
            If Not Me.mPlugin.MultiThread Then TC.Join()
        End If
        ' Every started thread is joined, so the join order does not change the result.
        If Me.mPlugin.MultiThread Then
            If TA IsNot Nothing Then TA.Join()
            If [TO] IsNot Nothing Then [TO].Join()
            If Tt IsNot Nothing Then Tt.Join()
            If TV IsNot Nothing Then TV.Join()
            If TC IsNot Nothing Then TC.Join()
            If (TW IsNot Nothing) Then TW.Join()
            If TD IsNot Nothing Then TD.Join()
        End If

    End Sub
    ''' <summary>
    ''' Calls each definition's asynchronous refresh from the calling thread. Whether these calls
    ''' return before their work ends is up to the definitions.
    ''' </summary>
    Public Sub RefeshAsynch()
        If bHaveDongle <> 6 Then
            ' Error  who is the authentification key.
            Throw New ExceptionTranslated(Message.Null_serial_key)
        End If
        ' =================================================================================

        If mWorks IsNot Nothing Then
            mWorks.RefreshAsynch()
        End If
        If mDimensions IsNot Nothing Then
            mDimensions.RefreshAsynch()
        End If
        If mArticles IsNot Nothing Then
            mArticles.RefreshAsynch()
        End If
        If mBuildingContract IsNot Nothing Then
            mBuildingContract.RefreshAsynch()
        End If
        If mTechnicalSpecifications IsNot Nothing Then
            mTechnicalSpecifications.RefreshAsynch()
        End If
        If mVATs IsNot Nothing Then
            mVATs.RefreshAsynch()
        End If
        If mContractors IsNot Nothing Then
            mContractors.RefreshAsynch()
        End If

    End Sub
    ''' <summary>
    ''' Closes the window before the definitions are disposed, then disposes every definition and
    ''' closes the plugin.
    ''' </summary>
    Public Sub Close()
        ' Every remaining step runs even when one fails, and errors are discarded without logging.
        ' This includes the plugin close when no plugin was ever loaded, as happens when Dispose
        ' runs without Initialize.
        On Error Resume Next
        Hidden()

        If mWorks IsNot Nothing Then
            mWorks.Dispose()
            mWorks = Nothing
        End If
        If mDimensions IsNot Nothing Then
            mDimensions.Dispose()
            mDimensions = Nothing
        End If
        If mArticles IsNot Nothing Then
            mArticles.Dispose()
            mArticles = Nothing
        End If
        If mBuildingContract IsNot Nothing Then
            mBuildingContract.Dispose()
            mBuildingContract = Nothing
        End If
        If mTechnicalSpecifications IsNot Nothing Then
            mTechnicalSpecifications.Dispose()
            mTechnicalSpecifications = Nothing
        End If
        If mVATs IsNot Nothing Then
            mVATs.Dispose()
            mVATs = Nothing
        End If

        If mContractors IsNot Nothing Then
            mContractors.Dispose()
            mContractors = Nothing
        End If

        Me.mPlugin.Close()
    End Sub
#End Region
#Region "Properties"
    ''' <summary>
    ''' The current plugin wrapper; Nothing before initialization.
    ''' </summary>
    Public ReadOnly Property Plugin As PluginDefine
        Get
            Return mPlugin
        End Get
    End Property
    ''' <summary>
    ''' Assembly the plugin and its tables come from; Nothing before a successful load.
    ''' </summary>
    Public ReadOnly Property PluginAssembly As System.Reflection.Assembly
        Get
            Return objDLL
        End Get
    End Property
    ''' <summary>
    ''' Version recorded by HardDongle; Nothing until it succeeds.
    ''' </summary>
    Public ReadOnly Property Version As VersionDefinition
        Get
            Return mVersion
        End Get
    End Property
    ''' <summary>
    ''' Returns this instance typed as Object.
    ''' </summary>
    Public Function ToObject() As Object
        Return Me
    End Function
    Public ReadOnly Property Dimensions As DimensionsDefinition
        Get
            Return mDimensions
        End Get
    End Property
    Public ReadOnly Property VATs As VATsDefinition
        Get
            Return mVATs
        End Get
    End Property
    Public ReadOnly Property Works As WorksDefinition
        Get
            Return mWorks
        End Get
    End Property
    Public ReadOnly Property Articles As ArticlesDefinition
        Get
            Return mArticles
        End Get
    End Property
    Public ReadOnly Property BuildingContract As BuildingContractDefinition
        Get
            Return mBuildingContract
        End Get
    End Property
    Public ReadOnly Property TechnicalSpecifications As TechnicalSpecificationsDefinition
        Get
            Return mTechnicalSpecifications
        End Get
    End Property
    Public ReadOnly Property Contractors As ContractorsDefinition
        Get
            Return mContractors
        End Get
    End Property
    Public ReadOnly Property SerialDongle As String
        Get
            Return mSerialDongle
        End Get
    End Property
    ''' <summary>
    ''' Handle of the open main window, or IntPtr.Zero when none is open.
    ''' </summary>
    Public Function GetHandle() As IntPtr
        If fDiag IsNot Nothing Then
            Return fDiag.Handle
        Else
            Return Nothing
        End If
    End Function
#End Region
#Region "Methodes show fDiag form"
    ''' <summary>
    ''' Every Show and ShowDialog variant needs authorization, closes any previous window through
    ''' Hidden, and creates a new window bound to this instance. This one shows it without an owner
    ''' and returns at once.
    ''' </summary>
    Public Sub Show()
        If bHaveDongle <> 6 Then
            ' Error  who is the authentification key.
            Throw New ExceptionTranslated(Message.Null_serial_key)
        End If
        Hidden()
        fDiag = New frmInterface(Me)
        fDiag.Show()
    End Sub
    Public Sub Show(owner As System.Windows.Forms.IWin32Window, _
                    Optional IsMDIParent As Boolean = False)
        If bHaveDongle <> 6 Then
            ' Error  who is the authentification key.
            Throw New ExceptionTranslated(Message.Null_serial_key)
        End If
        Hidden()
        fDiag = New frmInterface(Me)

        ' MdiParent requires the owner to be a Form; any other IWin32Window makes the cast throw.
        If IsMDIParent Then
            fDiag.MdiParent = CType(owner, Form)
            fDiag.Show()
        Else
            fDiag.Show(owner)
        End If

    End Sub
    ''' <summary>
    ''' The native handle is wrapped into an owner window before showing the form modelessly.
    ''' </summary>
    Public Sub Show(hWnd As Integer)
        Dim owner As IWin32Window

        If bHaveDongle <> 6 Then
            ' Error  who is the authentification key.
            Throw New ExceptionTranslated(Message.Null_serial_key)
        End If
        Hidden()
        fDiag = New frmInterface(Me)
        owner = GeneralsMat.GetWindowFromHwnd(hWnd)
        fDiag.Show(owner)
    End Sub
    ''' <summary>
    ''' Modal; returns the window's result. The closed form stays referenced in fDiag until Hidden
    ''' or the next Show.
    ''' </summary>
    Public Function ShowDialog() As System.Windows.Forms.DialogResult
        If bHaveDongle <> 6 Then
            ' Error  who is the authentification key.
            Throw New ExceptionTranslated(Message.Null_serial_key)
        End If
        Hidden()
        fDiag = New frmInterface(Me)
        Return fDiag.ShowDialog
    End Function
    ''' <summary>
    ''' Modal with an owner window; otherwise the same as above.
    ''' </summary>
    Public Function ShowDialog(ByRef owner As System.Windows.Forms.IWin32Window) As System.Windows.Forms.DialogResult
        If bHaveDongle <> 6 Then
            ' Error  who is the authentification key.
            Throw New ExceptionTranslated(Message.Null_serial_key)
        End If
        Hidden()
        fDiag = New frmInterface(Me)
        Return fDiag.ShowDialog(owner)
    End Function
    Public Function ShowDialog(hWnd As Integer) As System.Windows.Forms.DialogResult
        Dim owner As IWin32Window

        If bHaveDongle <> 6 Then
            ' Error  who is the authentification key.
            Throw New ExceptionTranslated(Message.Null_serial_key)
        End If
        Hidden()
        fDiag = New frmInterface(Me)
        owner = GeneralsMat.GetWindowFromHwnd(hWnd)
        Return fDiag.ShowDialog(owner)
    End Function
    ''' <summary>
    ''' Closes and forgets the current window, if any. Calling it with no window open does nothing.
    ''' </summary>
    Public Sub Hidden()
        If fDiag IsNot Nothing Then
            fDiag.Close()
            fDiag = Nothing
        End If
    End Sub
#End Region
#Region "Methodes show options and plugin selection"
    ' Option --------------------------------------------------------------------------------------
    Public Function ShowSelectPlugin() As DialogResult
        ' The selection window is refused with Abort while the current plugin uses saved
        ' parameters. Otherwise the options window is shown modally, and after OK with a changed
        ' database the library is reloaded and other windows are notified.
        Dim bOK As Boolean

        If bHaveDongle <> 6 Then
            ' Error  who is the authentification key.
            Throw New ExceptionTranslated(Message.Null_serial_key)
        End If
        ' A plugin tied to project parameters cannot be swapped from here.
        If mPlugin IsNot Nothing AndAlso mPlugin.IsParametersSaved Then
            SendMessageBox(Me, MsgBoxStyle.Critical, Message.Not_allow, "Selected_Plugin")
            Return DialogResult.Abort
        End If

        Using iSP As New frmOption(Me)
            bOK = iSP.ShowDialog = Windows.Forms.DialogResult.OK
            ' Both OK and an actual database change are needed before the costly reload.
            If bOK And iSP.DataBaseUpdatedOrChanged Then
                Dim _C As Cursor = Cursor.Current
                Cursor.Current = Cursors.WaitCursor
                Try
                    Reload(iSP.GetNameSelectedPlugin, "")
                    ' With no main window open, IntPtr.Zero is what the callback compares against.
                    ualHandle = If(fDiag IsNot Nothing, fDiag.Handle, IntPtr.Zero)
                    ' Notifies the other top-level windows only after a successful reload; a
                    ' failed reload jumps to the Catch and skips this.
                    EnumWindows(AddressOf UpdateAppListProc, IntPtr.Zero)
                Catch ObvaNexEx As Exception
                    SendError(ObvaNexEx)
                    MsgBox(ObvaNexEx.Message)
                End Try
                If fDiag IsNot Nothing Then
                    fDiag.BringToFront()
                    fDiag.Focus()
                End If
                Cursor.Current = _C
            End If
            iSP.Close()
            ' CInt(True) is -1 and CInt(False) is 0, so the result is -1 after OK and
            ' DialogResult.None otherwise.
            Return CType(CInt(bOK), DialogResult)
        End Using
    End Function
    ''' <summary>
    ''' Owned version. Here the reload runs whenever the options window reports a database change,
    ''' whether or not it closed with OK.
    ''' </summary>
    Public Function ShowSelectPlugin(ByRef owner As System.Windows.Forms.IWin32Window) As DialogResult
        Dim bOK As Boolean

        If bHaveDongle <> 6 Then
            ' Error  who is the authentification key.
            Throw New ExceptionTranslated(Message.Null_serial_key)
        End If
        If mPlugin IsNot Nothing AndAlso mPlugin.IsParametersSaved Then
            SendMessageBox(Me, MsgBoxStyle.Critical, Message.Not_allow, "Selected_Plugin")
            Return DialogResult.Abort
        End If

        Using iSP As New frmOption(Me)
            bOK = iSP.ShowDialog(owner) = Windows.Forms.DialogResult.OK
            ' Unlike the parameterless overload, OK is not required before reloading.
            If iSP.DataBaseUpdatedOrChanged Then
                Dim _C As Cursor = Cursor.Current
                Cursor.Current = Cursors.WaitCursor
                Try
                    Reload(iSP.GetNameSelectedPlugin, "")
                    ' The owner window is the one excluded from the notification and named as its
                    ' sender.
                    ualHandle = owner.Handle
                    EnumWindows(AddressOf UpdateAppListProc, IntPtr.Zero)
                Catch ObvaNexEx As Exception
                    SendError(ObvaNexEx)
                    MsgBox(ObvaNexEx.Message)
                End Try
                If fDiag IsNot Nothing Then
                    fDiag.BringToFront()
                    fDiag.Focus()
                End If
                Cursor.Current = _C
            End If
            iSP.Close()
            Return CType(CInt(bOK), DialogResult)
        End Using
    End Function
    ''' <summary>
    ''' Native-handle version; the handle is wrapped before the options window is shown.
    ''' </summary>
    Public Function ShowSelectPlugin(hWnd As Integer) As DialogResult
        Dim owner As IWin32Window
        Dim bOK As Boolean

        If bHaveDongle <> 6 Then
            ' Error  who is the authentification key.
            Throw New ExceptionTranslated(Message.Null_serial_key)
        End If
        If mPlugin IsNot Nothing AndAlso mPlugin.IsParametersSaved Then
            SendMessageBox(Me, MsgBoxStyle.Critical, Message.Not_allow, "Selected_Plugin")
            Return DialogResult.Abort
        End If

        Using iSP As New frmOption(Me)
            ' Wrapped here so that both the dialog and the notification use the same owner.
            owner = GeneralsMat.GetWindowFromHwnd(hWnd)
            bOK = iSP.ShowDialog(owner) = Windows.Forms.DialogResult.OK

            If iSP.DataBaseUpdatedOrChanged Then
                Dim _C As Cursor = Cursor.Current
                Cursor.Current = Cursors.WaitCursor
                Try
                    Reload(iSP.GetNameSelectedPlugin, "")
                    ualHandle = owner.Handle
                    EnumWindows(AddressOf UpdateAppListProc, IntPtr.Zero)
                Catch ObvaNexEx As Exception
                    SendError(ObvaNexEx)
                    MsgBox(ObvaNexEx.Message)
                End Try
                If fDiag IsNot Nothing Then
                    fDiag.BringToFront()
                    fDiag.Focus()
                End If
                Cursor.Current = _C
            End If
            iSP.Close()
            iSP.Dispose()
            Return CType(CInt(bOK), DialogResult)
        End Using
    End Function
    ''' <summary>
    ''' Lets the plugin show its own parameter window. If it reports a change, the library is
    ''' reloaded and other windows are notified. Returns True in that case and False when nothing
    ''' changed. mPlugin must already be loaded.
    ''' </summary>
    Public Function ShowOptions() As Boolean
        If bHaveDongle <> 6 Then
            ' Error  who is the authentification key.
            Throw New ExceptionTranslated(Message.Null_serial_key)
        End If

        ' ShowParameters decides whether a reload is needed.
        If mPlugin.ShowParameters Then
            Dim _C As Cursor = Cursor.Current
            Cursor.Current = Cursors.WaitCursor
            Try
                Reload()
                ualHandle = If(fDiag IsNot Nothing, fDiag.Handle, IntPtr.Zero)
                EnumWindows(AddressOf UpdateAppListProc, IntPtr.Zero)
            Catch ObvaNexEx As Exception
                SendError(ObvaNexEx)
                MsgBox(ObvaNexEx.Message)
            End Try
            If fDiag IsNot Nothing Then
                fDiag.BringToFront()
                fDiag.Focus()
            End If
            Cursor.Current = _C
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Returns -1 after a reload and DialogResult.None when the plugin reports no change.
    ''' </summary>
    Public Function ShowOptions(ByRef owner As System.Windows.Forms.IWin32Window) As DialogResult
        If bHaveDongle <> 6 Then
            ' Error  who is the authentification key.
            Throw New ExceptionTranslated(Message.Null_serial_key)
        End If
        If mPlugin.ShowParameters Then
            Dim _C As Cursor = Cursor.Current
            Cursor.Current = Cursors.WaitCursor
            Try
                Reload()
                ualHandle = owner.Handle
                EnumWindows(AddressOf UpdateAppListProc, IntPtr.Zero)
            Catch ObvaNexEx As Exception
                SendError(ObvaNexEx)
                MsgBox(ObvaNexEx.Message)
            End Try
            If fDiag IsNot Nothing Then
                fDiag.BringToFront()
                fDiag.Focus()
            End If
            Cursor.Current = _C
            ' The same -1 value the ShowSelectPlugin overloads return for OK.
            Return CType(-1, DialogResult)
        Else
            Return DialogResult.None
        End If
    End Function
    Public Function ShowOptions(hWnd As Integer) As DialogResult
        If bHaveDongle <> 6 Then
            ' Error  who is the authentification key.
            Throw New ExceptionTranslated(Message.Null_serial_key)
        End If
        If mPlugin.ShowParameters Then
            Dim owner As IWin32Window = GeneralsMat.GetWindowFromHwnd(hWnd)
            Dim _C As Cursor = Cursor.Current
            Cursor.Current = Cursors.WaitCursor
            Try
                Reload()
                ualHandle = owner.Handle
                EnumWindows(AddressOf UpdateAppListProc, IntPtr.Zero)
            Catch ObvaNexEx As Exception
                SendError(ObvaNexEx)
                MsgBox(ObvaNexEx.Message)
            End Try
            If fDiag IsNot Nothing Then
                fDiag.BringToFront()
                fDiag.Focus()
            End If
            Cursor.Current = _C
            Return CType(-1, DialogResult)
        Else
            Return DialogResult.None
        End If
    End Function
    ''' <summary>
    ''' Called once for each top-level window during EnumWindows. It returns True in every case so
    ''' the enumeration always covers all windows.
    ''' </summary>
    Private Function UpdateAppListProc(hWnd As IntPtr, lParam As IntPtr) As Boolean

        ' The window that triggered the change is not notified.
        If ualHandle = hWnd Then Return True

        ' Windows for which Translator.GetWindowsName returns an empty name are skipped.
        Dim sWinName As String = Translator.GetWindowsName(hWnd, True)
        If sWinName.Length = 0 Then Return True

        ' Only windows whose name equals the translated catalog-of-material window name are
        ' notified.
        If sWinName = Translator.GetWindowsName(Message.Windows_Catalog_of_material) Then
            ' The triggering window's handle goes as wParam and IDM_FLISTLIB as lParam.
            ' SendMessage waits for each matching window to process the message.
            SendMessage(hWnd, ContrMessageAutoCAD.Materials_changed, (CType(ualHandle, IntPtr)).ToInt32, IDM_FLISTLIB)
        End If
        Return True
    End Function
#End Region
#Region "Export - Import library"
    ''' <summary>
    ''' Each import and export method needs authorization and hands the work to a disposable helper
    ''' that receives this instance and the file name.
    ''' </summary>
    Public Sub LIS_ImportLibrary(FileName As String)
        If bHaveDongle <> 6 Then
            ' Error  who is the authentification key.
            Throw New ExceptionTranslated(Message.Null_serial_key)
        End If
        ' The helper is disposed even when the import throws.
        Using e As New ExpImpLIS(Me, FileName)
            e.Import(False)
        End Using
    End Sub
    Public Sub LIS_ExportLibrary(FileName As String, SelectionOnly As Boolean)
        If bHaveDongle <> 6 Then
            ' Error  who is the authentification key.
            Throw New ExceptionTranslated(Message.Null_serial_key)
        End If
        Using e As New ExpImpLIS(Me, FileName)
            e.Export(SelectionOnly)
        End Using
    End Sub
    ''' <summary>
    ''' The user first chooses XML import options. Nothing is imported unless that dialog returns
    ''' OK.
    ''' </summary>
    Public Sub XML_ImportLibrary(FileName As String)
        If bHaveDongle <> 6 Then
            ' Error  who is the authentification key.
            Throw New ExceptionTranslated(Message.Null_serial_key)
        End If
        ' The helper is given -1 as its third argument here and in the whole-library export, while
        ' the overload below passes a TableOfMaterial.Name.
        Using iI As New ObvaNex.Materials.frmImportXML
            If iI.ShowDialog = Windows.Forms.DialogResult.OK Then
                ' The XML source and code format come from the choices made in the options dialog.
                Using e As New ExpImpXML(Me, FileName, -1)
                    e.Import(iI.XmlImport, iI.ImportFormatOfCodes)
                End Using
            End If
            iI.Close()
            iI.Dispose()
        End Using
    End Sub
    Public Sub XML_ExportLibrary(FileName As String)
        If bHaveDongle <> 6 Then
            ' Error  who is the authentification key.
            Throw New ExceptionTranslated(Message.Null_serial_key)
        End If
        Using e As New ExpImpXML(Me, FileName, -1)
            e.Export()
        End Using
    End Sub
    ''' <summary>
    ''' Exports a single table named by What instead of the whole library.
    ''' </summary>
    Public Sub XML_ExportLibrary(FileName As String, What As TableOfMaterial.Name)
        If bHaveDongle <> 6 Then
            ' Error  who is the authentification key.
            Throw New ExceptionTranslated(Message.Null_serial_key)
        End If
        Using e As New ExpImpXML(Me, FileName, What)
            e.Export()
        End Using
    End Sub
    Public Sub TXT_ImportLibrary(FileName As String)
        If bHaveDongle <> 6 Then
            ' Error  who is the authentification key.
            Throw New ExceptionTranslated(Message.Null_serial_key)
        End If
        Using e As New ExpImpTXT(Me, FileName)
            e.Import(False)
        End Using
    End Sub
    Public Sub TXT_ExportLibrary(FileName As String, SelectionOnly As Boolean)
        If bHaveDongle <> 6 Then
            ' Error  who is the authentification key.
            Throw New ExceptionTranslated(Message.Null_serial_key)
        End If
        Using e As New ExpImpTXT(Me, FileName)
            e.Export(SelectionOnly)
        End Using
    End Sub
    Public Sub ODS_ImportLibrary(FileName As String)
        If bHaveDongle <> 6 Then
            ' Error  who is the authentification key.
            Throw New ExceptionTranslated(Message.Null_serial_key)
        End If
        Using e As New ExpImpODS(Me, FileName)
            e.Import(False)
        End Using
    End Sub
    Public Sub ODS_ExportLibrary(FileName As String, SelectionOnly As Boolean)
        If bHaveDongle <> 6 Then
            ' Error  who is the authentification key.
            Throw New ExceptionTranslated(Message.Null_serial_key)
        End If
        Using e As New ExpImpODS(Me, FileName)
            e.Export(SelectionOnly)
        End Using
    End Sub
#End Region
    ''' <summary>
    ''' The print dialog created by the constructor; Nothing after Dispose.
    ''' </summary>
    Public ReadOnly Property Printer As System.Windows.Forms.PrintDialog
        Get
            Return mPrinter
        End Get
    End Property
    ''' <summary>
    ''' The last file name given to Initialize or the project name given to InitializeParameters.
    ''' Reload passes it back to InitializeParameters.
    ''' </summary>
    Public ReadOnly Property UID As String
        Get
            Return mUID
        End Get
    End Property
    ''' <summary>
    ''' Created in the constructor and released in Dispose.
    ''' </summary>
    Private mPrinter As PrintDialog
    Private mUID As String

    ''' <summary>
    ''' Wraps one table so its Initializes call fits the parameterless ThreadStart signature that
    ''' Thread needs. The outcome is stored in IsInitialized for Open to read after joining the
    ''' thread.
    ''' </summary>
    <ComVisible(False)> _
    Private Class ThreadingITable
        Implements IDisposable

        ''' <summary>
        ''' Used only to log exceptions raised by Initializes.
        ''' </summary>
        Private mParent As Materials_Class
        ''' <summary>
        ''' Typed as Object so one helper serves both ITable1 and ITable2 tables. Initializes is
        ''' called late-bound on it.
        ''' </summary>
        Private mTable As Object
        Private mPlugin As PluginDefine
        ''' <summary>
        ''' Public field written by the worker thread. Open reads it only after Join, which makes
        ''' the write visible to the reading thread.
        ''' </summary>
        Public IsInitialized As Boolean = False

        ''' <summary>
        ''' Thread entry point; the value of Initializes decides the flag.
        ''' </summary>
        Public Sub Start()
            Try
                ' The result of Initializes is converted with CBool. An exception is logged
                ' through the parent and leaves the flag False, so Open treats the table as
                ' absent.
                IsInitialized = CBool(mTable.Initializes(mPlugin.GetPlugin()))
            Catch ex As Exception
                mParent.SendError(ex)
            End Try
        End Sub

        ''' <summary>
        ''' The ByRef parameters only copy references into the fields; the caller's variables are
        ''' not changed.
        ''' </summary>
        Public Sub New(ByRef Materials As Materials_Class, ByRef Table As Object, ByRef Plugin As PluginDefine)
            mParent = Materials
            mTable = Table
            mPlugin = Plugin
        End Sub

        ''' <summary>
        ''' Only drops references; the table and plugin stay owned by Open and the definitions.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            mParent = Nothing
            mTable = Nothing
            mPlugin = Nothing
        End Sub
    End Class

End Class
