' Builds the main materials window and keeps its layout across sessions. The constructor stores
' the Materials_Class object, docks seven collector views, names their drag channels after the
' major version and forces the window handle. Handle creation starts a short background thread
' that marshals Init back onto the UI thread, where previews, menu states and table bindings are
' set up. Load restores bounds and toolbar placement from a per-user registry key and FormClosing
' writes them back, so both must agree on value names and formats. WndProc answers two custom
' messages by writing data through an ApcDataExchange pipe, and Disposed releases the shared
' fields.
Imports System.Security.Permissions
Imports ObvaNex.Library
Imports ObvaNex.Library.Translation
Imports System.Threading
Imports System.Runtime.InteropServices
Partial Friend Class frmInterface
    Inherits ObvaNex.Library.frmIFORM

#Region " Construction - Destruction "
    ''' <summary>
    ''' A Nothing argument throws before InitializeComponent, so no controls exist when construction
    ''' fails that way. The argument is passed ByRef but only read and stored.
    ''' </summary>
    Public Sub New(ByRef Materials As Materials_Class)
        ' Cet appel est requis par le concepteur.
        If Materials Is Nothing Then
            Throw New ExceptionTranslated(Message.IsNull, "Materials")
        End If
        ' Stored first because the DragName lines below read its Version, and the forced handle
        ' creation starts InitAsynch, whose Init reads this field.
        mMaterials = Materials

        InitializeComponent()
        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().
        Me.Text = Translator.GetWindowsName(Message.WinMain)
        'attach collector votre
        cvWorks.Dock = DockStyle.Fill
        cvArticles.Dock = DockStyle.Fill
        cvBuildingContract.Dock = DockStyle.Fill
        cvTechnicalSpecification.Dock = DockStyle.Fill
        cvContractors.Dock = DockStyle.Fill
        cvDimensions.Dock = DockStyle.Fill
        cvVATS.Dock = DockStyle.Fill

        'Définir le nom des pipes pour la communication interapplication
        cvWorks.DragName = mMaterials.Version.Major & "-Materials.Works"
        ' Each name is the major version number followed by a fixed suffix. For example, a major
        ' version of 5 gives "5-Materials.Articles", so instances with different major versions
        ' get different names.
        cvArticles.DragName = mMaterials.Version.Major & "-Materials.Articles"
        cvBuildingContract.DragName = mMaterials.Version.Major & "-Materials.BuildingContract"
        cvTechnicalSpecification.DragName = mMaterials.Version.Major & "-Materials.TechnicalSpecification"
        cvContractors.DragName = mMaterials.Version.Major & "-Materials.Contractors"
        cvDimensions.DragName = mMaterials.Version.Major & "-Materials.Dimensions"
        cvVATS.DragName = mMaterials.Version.Major & "-Materials.VATS"

        ' Creating the handle here raises HandleCreated, which starts InitAsynch. It also gives
        ' Handle a value for the comparison just below.
        If IsHandleCreated = False Then CreateHandle()

        AntiDBG = New AntiDebugging(Me)
        ' If GetUb does not equal this window's handle, the constructor throws and the form is
        ' never returned to the caller.
        If AntiDBG.GetUb <> Handle.ToInt32 Then
            'Impossible d'attacher le thread sur UserBase à cette fenêtre
            Throw New ExceptionTranslated(Message.ErrAttachBase)
        End If
    End Sub

    ''' <summary>
    ''' HandleCreated fires each time the handle is created, so Init runs again whenever the window
    ''' handle is recreated.
    ''' </summary>
    Private Sub frmInterface_HandleCreated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.HandleCreated
        InitAsynch()
    End Sub

    ''' <summary>
    ''' Only one thread is tracked, in tInitAsynch. A previous thread still in the Running state is
    ''' aborted before the new one starts, while a finished one is simply dropped.
    ''' </summary>
    Friend Sub InitAsynch()
        If tInitAsynch IsNot Nothing Then
            If tInitAsynch.ThreadState = ThreadState.Running Then tInitAsynch.Abort()
            tInitAsynch = Nothing
        End If

        ' The thread does nothing but Invoke. Init therefore runs on the UI thread once that
        ' thread handles messages, rather than inside the constructor that created the handle.
        tInitAsynch = New Thread(AddressOf InitAsynchInvoke)
        tInitAsynch.Start()
    End Sub

    Private Sub InitAsynchInvoke()
        Try
            ' Both exceptions are swallowed. They arise when the form is disposed or its handle
            ' destroyed between the check and the Invoke, and in that case Init is simply skipped.
            If IsHandleCreated Then Invoke(New dInitAsynchInvoked(AddressOf Init))
        Catch ex As ObjectDisposedException
        Catch ex As InvalidOperationException
        End Try
    End Sub

    ''' <summary>
    ''' Visual records whether any table has been bound. The first non-null table, taken in the
    ''' order Works, Articles, BuildingContract, TechnicalSpecifications, Contractors, Dimensions,
    ''' VATs, becomes ToolChecked. For example, with Works Nothing and Articles set, Articles is
    ''' checked. With no tables at all, tsActions is disabled.
    ''' </summary>
    Friend Sub Init()
        Dim Visual As Boolean = False

        If mMaterials IsNot Nothing Then
            'Prévisualisation
            '-Works
            Dim Preview As New PreviewWork(mMaterials)
            ' Only the Works preview has its events wired. ModifyArticle goes to dShowArticle and
            ' ModifyWork goes to dShowWork.
            AddHandler Preview.ModifyArticle, New PreviewWork.ModifyArticleEventHandler(AddressOf dShowArticle)
            AddHandler Preview.ModifyWork, New PreviewWork.ModifyWorkEventHandler(AddressOf dShowWork)
            cvWorks.SetPreview(Preview)
            '-Articles
            cvArticles.SetPreview(New PreviewArticle(mMaterials))
            '-BuildingContract
            cvBuildingContract.SetPreview(New PreviewBuildContract(mMaterials))
            '-TechnicalSpecification
            cvTechnicalSpecification.SetPreview(New PreviewTechnicalSpecification(mMaterials))
            '-Contractors
            cvContractors.SetPreview(New PreviewContractor(mMaterials))
            '-Dimensions
            cvDimensions.SetPreview(New PreviewDimension(mMaterials))
            '-VAT
            cvVATS.SetPreview(New PreviewVAT(mMaterials))


            ' Menu availability follows the plugin's flags. Options is off once IsMoved is set,
            ' NewDB requires IsCanCreateNewDatabase, SelectPlugin is off once parameters are
            ' saved, and Import is off for a ReadOnly plugin.
            If mMaterials.Plugin IsNot Nothing Then
                mnuOptions.Enabled = Not mMaterials.Plugin.IsMoved
                mnuNewDB.Enabled = mMaterials.Plugin.IsCanCreateNewDatabase
                mnuSelectPlugin.Enabled = Not mMaterials.Plugin.IsParametersSaved
                mnuImport.Enabled = Not mMaterials.Plugin.ReadOnly
                mnuView.Enabled = True
            Else
                ' Without a plugin, SelectPlugin is the only one of these five items left enabled.
                mnuOptions.Enabled = False
                mnuNewDB.Enabled = False
                mnuSelectPlugin.Enabled = True
                mnuImport.Enabled = False
                mnuView.Enabled = False
            End If
        Else
            ' Uses the same menu state as the no-plugin branch, so the user can still pick a
            ' plugin.
            mnuOptions.Enabled = False
            mnuNewDB.Enabled = False
            mnuSelectPlugin.Enabled = True
            mnuImport.Enabled = False
            mnuView.Enabled = False


        End If

        ' Each table block follows the same pattern. A present table enables its view and button
        ' and binds its data with SetToCollectorView. A missing table disables both, so that view
        ' cannot be switched to.
        If mMaterials IsNot Nothing AndAlso mMaterials.Works IsNot Nothing Then
            cvWorks.Enabled = True
            btWorks.Enabled = True
            mMaterials.Works.SetToCollectorView(cvWorks)
            Visual = True
            ToolChecked = TableOfMaterial.Name.Works
        Else
            cvWorks.Enabled = False
            btWorks.Enabled = False
        End If

        If mMaterials IsNot Nothing AndAlso mMaterials.Articles IsNot Nothing Then
            cvArticles.Enabled = True
            btArticles.Enabled = True
            mMaterials.Articles.SetToCollectorView(cvArticles)
            If Visual = False Then
                Visual = True
                ToolChecked = TableOfMaterial.Name.Articles
            End If
        Else
            cvArticles.Enabled = False
            btArticles.Enabled = False
        End If

        If mMaterials IsNot Nothing AndAlso mMaterials.BuildingContract IsNot Nothing Then
            cvBuildingContract.Enabled = True
            btBuildingContract.Enabled = True
            mMaterials.BuildingContract.SetToCollectorView(cvBuildingContract)
            If Visual = False Then
                Visual = True
                ToolChecked = TableOfMaterial.Name.BuildingContract
            End If
        Else
            cvBuildingContract.Enabled = False
            btBuildingContract.Enabled = False
        End If

        If mMaterials IsNot Nothing AndAlso mMaterials.TechnicalSpecifications IsNot Nothing Then
            cvTechnicalSpecification.Enabled = True
            btTechnicalSpecification.Enabled = True
            mMaterials.TechnicalSpecifications.SetToCollectorView(cvTechnicalSpecification)
            If Visual = False Then
                Visual = True
                ToolChecked = TableOfMaterial.Name.TechnicalSpecifications
            End If
        Else
            cvTechnicalSpecification.Enabled = False
            btTechnicalSpecification.Enabled = False
        End If

        If mMaterials IsNot Nothing AndAlso mMaterials.Contractors IsNot Nothing Then
            cvContractors.Enabled = True
            btContractors.Enabled = True
            mMaterials.Contractors.SetToCollectorView(cvContractors)
            If Visual = False Then
                Visual = True
                ToolChecked = TableOfMaterial.Name.Contractors
            End If
        Else
            cvContractors.Enabled = False
            btContractors.Enabled = False
        End If

        If mMaterials IsNot Nothing AndAlso mMaterials.Dimensions IsNot Nothing Then
            cvDimensions.Enabled = True
            btDimensions.Enabled = True
            mMaterials.Dimensions.SetToCollectorView(cvDimensions)
            If Visual = False Then
                Visual = True
                ToolChecked = TableOfMaterial.Name.Dimensions
            End If
        Else
            cvDimensions.Enabled = False
            btDimensions.Enabled = False
        End If

        If mMaterials IsNot Nothing AndAlso mMaterials.VATs IsNot Nothing Then
            cvVATS.Enabled = True
            btVATs.Enabled = True
            mMaterials.VATs.SetToCollectorView(cvVATS)
            If Visual = False Then
                Visual = True
                ToolChecked = TableOfMaterial.Name.VAT
            End If
        Else
            cvVATS.Enabled = False
            btVATs.Enabled = False
        End If

        ' Reached only when all seven tables were Nothing or mMaterials itself was Nothing.
        If Visual = False Then
            tsActions.Enabled = False
        End If


    End Sub

    Private Sub frmInterface_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' When AntiRE_Check1 returns False, the form closes and the application exit is requested.
        If AntiDBG.AntiRE_Check1() = False Then
            Me.Close()
            Windows.Forms.Application.Exit()
        End If

        ' si vous changez THIS.NAME ici, pensez à la modifier dans le FORMCLOSING
        On Error Resume Next
        ' Under On Error Resume Next, any failing statement is skipped and the next one runs. A
        ' stored value that cannot convert to an Integer, for instance, just leaves the current
        ' property unchanged.
        Using reg As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(RegKey)
            If reg IsNot Nothing Then
                ' Values are stored as "Left,Top,Width,Height", and the default is the current
                ' bounds. For example, "100,50,800,600" sets Left 100, Top 50, Width 800, Height
                ' 600. A value with fewer than four parts fails at the missing index, and that
                ' error is skipped.
                Dim Pos() As String = Split(reg.GetValue(Name & "_FRAME", Left & "," & Top & "," & Width & "," & Height), ",")
                Left = Pos(0)
                Top = Pos(1)
                Width = Pos(2)
                Height = Pos(3)
                ' Only Maximized is restored. A stored Normal leaves WindowState as the designer
                ' set it.
                If reg.GetValue(Name & "_FRAME_STATE", WindowState) = FormWindowState.Maximized Then WindowState = FormWindowState.Maximized
            End If

            ' Because it starts from an empty rectangle at the origin, the union covers the origin
            ' plus the bounds of every screen.
            Dim DisplayRec As New Rectangle(0, 0, 0, 0)
            For Each Screen As Screen In Screen.AllScreens
                DisplayRec = Rectangle.Union(DisplayRec, Screen.Bounds)
            Next

            'Formposition
            If Left < DisplayRec.Left Then Left = DisplayRec.Left
            If Top < DisplayRec.Top Then Top = DisplayRec.Top
            ' When the window extends past the right edge, it is narrowed to fit, but never below
            ' MinimumSize. Example: Right 1920, Left 1500, Width 600, MinimumSize.Width 300 gives
            ' Width 420. With MinimumSize.Width 500 instead, Width becomes 500 and Left becomes
            ' 1420.
            If Left + Width > DisplayRec.Right Then
                If MinimumSize.Width < DisplayRec.Right - Left Then
                    Width = DisplayRec.Right - Left
                Else
                    Width = MinimumSize.Width
                    Left = DisplayRec.Right - Width
                End If
            End If
            ' The bottom edge follows the same rule as the right edge, using Height and
            ' MinimumSize.Height.
            If Top + Height > DisplayRec.Bottom Then
                If MinimumSize.Height < DisplayRec.Bottom - Top Then
                    Height = DisplayRec.Bottom - Top
                Else
                    Height = MinimumSize.Height
                    Top = DisplayRec.Bottom - Height
                End If
            End If

            'TOOLbar style
            If reg IsNot Nothing AndAlso reg.GetValue(Name & "_TOOL_STYLE_APC", 1) = 0 Then
                ' Saved strip positions are read only when _TOOL_STYLE_APC is stored as 0, since
                ' its default is 1. Values have the form "panel,Left,Top", where panel 1 is
                ' bottom, 2 is right, 3 is top and anything else is left. The default puts
                ' tsActions in the left panel at Left equal to tsMain's width.
                Dim ToolX As String() = Split(reg.GetValue(Name & "_SUBTOOL", "0," & tsMain.Width & ",0"), ",")
                'tsActions
                Select Case ToolX(0)
                    Case 1 : tsActions.Parent = tscContainer.BottomToolStripPanel
                    Case 2 : tsActions.Parent = tscContainer.RightToolStripPanel
                    Case 3 : tsActions.Parent = tscContainer.TopToolStripPanel
                    Case Else : tsActions.Parent = tscContainer.LeftToolStripPanel
                End Select
                ' The string parts are converted implicitly to Integer. A bad part fails and is
                ' skipped under On Error Resume Next.
                tsActions.Left = ToolX(1)
                tsActions.Top = ToolX(2)
                'ToolBar1
                ToolX = Split(reg.GetValue(Name & "_MAINTOOL", "0,0,0"), ",")
                ' The _MAINTOOL default of "0,0,0" places tsMain in the left panel at 0,0.
                Select Case ToolX(0)
                    Case 1 : tsMain.Parent = tscContainer.BottomToolStripPanel
                    Case 2 : tsMain.Parent = tscContainer.RightToolStripPanel
                    Case 3 : tsMain.Parent = tscContainer.TopToolStripPanel
                    Case Else : tsMain.Parent = tscContainer.LeftToolStripPanel
                End Select
                tsMain.Left = ToolX(1)
                tsMain.Top = ToolX(2)
            Else
                ' This branch is reached when the registry key is missing or the stored style is
                ' not 0. The APC renderer is then used and no saved strip positions are read.
                tsMain.Renderer = New ToolStripRenderAPC(0)
            End If
        End Using

        ' With the APC renderer, both strips share it and end up at (0,0) in the panel of
        ' tsActions. No saved Left and Top were read in that case.
        If TypeOf tsMain.Renderer Is ToolStripRenderAPC Then
            tsActions.Renderer = tsMain.Renderer
            tscContainer.LeftToolStripPanel.Renderer = tsMain.Renderer
            tsMain.Parent = tscContainer.RightToolStripPanel
            tsMain.Location = New Point(0, 0)
            tsActions.Location = New Point(0, 0)
            tsMain.Parent = tsActions.Parent
        End If

        ' A second check, run after the layout has been restored, behaves the same way as the
        ' first.
        If AntiDBG.AntiRE_Check2() = False Then
            Me.Close()
            Windows.Forms.Application.Exit()
        End If
    End Sub

    Private Sub frmInterface_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        ' si vous changez THIS.NAME ici, pensez à la modifier dans le FORMLOAD !!!!
        On Error Resume Next
        ' The key is opened writable and created if absent. Under On Error Resume Next, a failing
        ' SetValue is skipped and the remaining values are still written.
        Dim reg As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(RegKey, True)
        If reg Is Nothing Then reg = My.Computer.Registry.CurrentUser.CreateSubKey(RegKey)
        If reg IsNot Nothing Then
            ' A minimized window writes nothing about its frame, so the previous values stay. A
            ' maximized one writes only the state, so _FRAME keeps the last normal bounds for the
            ' next Load.
            If Not WindowState = FormWindowState.Minimized Then
                If WindowState = FormWindowState.Maximized Then
                    reg.SetValue(Name & "_FRAME_STATE", CInt(FormWindowState.Maximized))
                Else
                    reg.SetValue(Name & "_FRAME_STATE", CInt(FormWindowState.Normal))
                    reg.SetValue(Name & "_FRAME", Left & "," & Top & "," & Width & "," & Height)
                End If
            End If

            ' This is an exact type comparison, whereas Load tests with TypeOf, which also matches
            ' derived renderers.
            If tsMain.Renderer.GetType Is GetType(ToolStripRenderAPC) Then
                reg.SetValue(Name & "_TOOL_STYLE_APC", 1)
            Else
                reg.SetValue(Name & "_TOOL_STYLE_APC", 0)
                ' Panel codes mirror those read in Load. For example, tsMain in the top panel at
                ' Left 10, Top 0 is saved as "3,10,0".
                Dim ToolX As String() = {"0", tsMain.Left, tsMain.Top}
                If tsMain.Parent Is tscContainer.BottomToolStripPanel Then
                    ToolX(0) = "1"
                ElseIf tsMain.Parent Is tscContainer.RightToolStripPanel Then
                    ToolX(0) = "2"
                ElseIf tsMain.Parent Is tscContainer.TopToolStripPanel Then
                    ToolX(0) = "3"
                Else
                    ToolX(0) = "0"
                End If
                reg.SetValue(Name & "_MAINTOOL", Join(ToolX, ","))

                ' Stored under _SUBTOOL, which Load reads back for tsActions. The integer
                ' assignments below are converted to strings.
                ToolX = {"0", tsActions.Left, tsActions.Top}
                If tsActions.Parent Is tscContainer.BottomToolStripPanel Then
                    ToolX(0) = 1
                ElseIf tsActions.Parent Is tscContainer.RightToolStripPanel Then
                    ToolX(0) = 2
                ElseIf tsActions.Parent Is tscContainer.TopToolStripPanel Then
                    ToolX(0) = 3
                Else
                    ToolX(0) = 0
                End If
                reg.SetValue(Name & "_SUBTOOL", Join(ToolX, ","))
            End If

            ' The key is closed here because, unlike in Load, it is not opened in a Using block.
            reg.Close()
            reg = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Every release is guarded by a Nothing check, so this runs even when construction stopped
    ''' partway. After disposal, a pending InitAsynchInvoke ends in its swallowed
    ''' ObjectDisposedException.
    ''' </summary>
    Private Sub frmInterface_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        mMaterials = Nothing

        If fFind IsNot Nothing Then
            fFind.Close()
            fFind.Dispose()
            fFind = Nothing
        End If
        If WordFind IsNot Nothing Then
            WordFind.Clear()
            WordFind = Nothing
        End If
        If AntiDBG IsNot Nothing Then
            AntiDBG.Dispose()
            AntiDBG = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Load and FormClosing both read this key, so the window layout is stored under the
    ''' Materials_Class key.
    ''' </summary>
    Protected Overrides ReadOnly Property RegKey() As String
        Get
            Return Materials_Class.RegKey
        End Get
    End Property
#End Region


#Region "WND_PROCESS"
    'Surcharge des messages de la WindowsProcedure
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        ' Message 11002 has two meanings. When WParam equals this window's handle, mMaterials.UID
        ' is written to an ApcDataExchange pipe. Otherwise, the Int32 at LParam is compared with
        ' the reload-materials action and, on a match, mMaterials is reloaded.
        Select Case m.Msg
            Case 11002
                'Mise en place de la CHAINE 
                If m.WParam = Handle Then

                    Try
                        'Utilisation pour la REPLICATION
                        'Envoi de la valeur sous la forme d'une chaine de caractere dans la paire
                        Dim pipe As New ApcDataExchange(Handle, 4096)
                        ' If mMaterials is Nothing, the exception thrown here is caught below and
                        ' shown with MsgBox instead of SendError.
                        Dim values As Byte() = ApcDataExchange.ToByte(mMaterials.UID)
                        ' A False result from Write is turned into an exception, so it is reported
                        ' through the same catch as any other failure.
                        If pipe.Write(values, values.Length) = False Then Throw New Exception("Error to send value to REMOTE_DBCHECKING")
                    Catch ex As Exception
                        If mMaterials IsNot Nothing Then
                            mMaterials.SendError(ex)
                        Else
                            MsgBox(ex.Message)
                        End If
                    End Try

                ElseIf Runtime.InteropServices.Marshal.ReadInt32(m.LParam) = RelatedCAD.ActionToDo.REMOTE_RELOADMATERIALS Then
                    If mMaterials IsNot Nothing Then
                        mMaterials.Reload()
                    End If
                End If
            ' Message 11003 only answers when WParam equals this window's handle. It writes the
            ' plugin's project parameters to the pipe and has no LParam branch.
            Case 11003
                If m.WParam = Handle Then
                    Try
                        'Utilisation pour la REPLICATION
                        'Envoi de la valeur sous la forme d'une chaine de caractere dans la paire
                        Dim pipe As New ApcDataExchange(Handle, 4096)
                        Dim values As Byte() = ApcDataExchange.ToByte(mMaterials.Plugin.GetParametersForProject)
                        If pipe.Write(values, values.Length) = False Then Throw New Exception("Error to send value to REMOTE_DBPARAM")

                    Catch ex As Exception
                        If mMaterials IsNot Nothing Then
                            mMaterials.SendError(ex)
                        Else
                            MsgBox(ex.Message)
                        End If
                    End Try
                End If 'Réception de la CHAINE 
        End Select
        ' Every message, including the two handled above, is still passed on to the base WndProc.
        MyBase.WndProc(m)
    End Sub
#End Region


#Region "MENU"
    Private Sub mnuAbout_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAbout.Click
        Try
            ' The wait cursor covers building the dialog and is reset before ShowDialog. The catch
            ' resets it as well, so an error does not leave it stuck.
            Cursor = Cursors.WaitCursor
            Using AboutBox As New frmAboutBox
                With AboutBox
                    .Initialize(Parent.SerialDongle, Parent.Version.Major, Parent.Version.Minor, Parent.Version.Revision)
                    Cursor = Cursors.Default
                    .ShowDialog()
                    .Close()
                    .Dispose()
                End With
            End Using
        Catch ex As Exception
            Cursor = Cursors.Default
            GeneralsMat.SendMessageBox(Parent, MsgBoxStyle.Exclamation, ex)
        End Try
    End Sub

    Private Sub mnuManual_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuManual.Click
        Try
            ' Opens the help file named by win32Hlp.HLPFILE, owned by this window, and reports any
            ' error in a message box.
            win32Hlp.WinHelp(Handle, win32Hlp.HLPFILE, 3, 0)
        Catch Ex As Exception
            GeneralsMat.SendMessageBox(Parent, MsgBoxStyle.Exclamation, Ex)
        End Try
    End Sub
    Private Sub mnuSelectPlugin_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuSelectPlugin.Click
        Try
            ' Errors from the plugin selection dialog are reported through
            ' GeneralsMat.SendMessageBox instead of propagating out of the click handler.
            mMaterials.ShowSelectPlugin()
        Catch Ex As Exception
            GeneralsMat.SendMessageBox(Parent, MsgBoxStyle.Exclamation, Ex)
        End Try
    End Sub
    Private Sub mnuOptions_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuOptions.Click
        Try
            mMaterials.ShowOptions()
        Catch Ex As Exception
            GeneralsMat.SendMessageBox(Parent, MsgBoxStyle.Exclamation, Ex)
        End Try
    End Sub

    ''' <summary>
    ''' Brings the view menu in line with the given collector view. Code and title choices are
    ''' disabled for cvDimensions only. Exactly one of the five items ends up checked.
    ''' </summary>
    Private Sub UpdateShowHide_TreeTable_CodeTitle(ByRef lvControl As ObvaNex.Library.CollectorView)
        mnuViewOpenAll.Enabled = True
        mnuViewCloseAll.Enabled = True

        If lvControl Is cvDimensions Then
            mnuLongCodeAndTitle.Enabled = False
            mnuShortCodeAndTitle.Enabled = False
            mnuLongCodeOnly.Enabled = False
            mnuShortCodeOnly.Enabled = False
            mnuTitleOnly.Enabled = False
        Else
            mnuLongCodeAndTitle.Enabled = True
            mnuShortCodeAndTitle.Enabled = True
            mnuLongCodeOnly.Enabled = True
            mnuShortCodeOnly.Enabled = True
            mnuTitleOnly.Enabled = True
        End If

        ' Tests run in order and the first match wins. For example, ShortCode with ShowTitle False
        ' checks ShortCodeOnly. Any ShowCode other than LongCode or ShortCode checks TitleOnly,
        ' whatever ShowTitle is.
        If lvControl.ShowCode = ObvaNex.Library.ControlToView.eCodeView.LongCode And lvControl.ShowTitle Then
            mnuLongCodeAndTitle.Checked = True
            mnuShortCodeAndTitle.Checked = False
            mnuLongCodeOnly.Checked = False
            mnuShortCodeOnly.Checked = False
            mnuTitleOnly.Checked = False
        ElseIf lvControl.ShowCode = ObvaNex.Library.ControlToView.eCodeView.ShortCode And lvControl.ShowTitle Then
            mnuLongCodeAndTitle.Checked = False
            mnuShortCodeAndTitle.Checked = True
            mnuLongCodeOnly.Checked = False
            mnuShortCodeOnly.Checked = False
            mnuTitleOnly.Checked = False
        ElseIf lvControl.ShowCode = ObvaNex.Library.ControlToView.eCodeView.LongCode Then
            mnuLongCodeAndTitle.Checked = False
            mnuShortCodeAndTitle.Checked = False
            mnuLongCodeOnly.Checked = True
            mnuShortCodeOnly.Checked = False
            mnuTitleOnly.Checked = False
        ElseIf lvControl.ShowCode = ObvaNex.Library.ControlToView.eCodeView.ShortCode Then
            mnuLongCodeAndTitle.Checked = False
            mnuShortCodeAndTitle.Checked = False
            mnuLongCodeOnly.Checked = False
            mnuShortCodeOnly.Checked = True
            mnuTitleOnly.Checked = False
        Else
            mnuLongCodeAndTitle.Checked = False
            mnuShortCodeAndTitle.Checked = False
            mnuLongCodeOnly.Checked = False
            mnuShortCodeOnly.Checked = False
            mnuTitleOnly.Checked = True
        End If
    End Sub

#End Region

#Region "TOOLS"
    Private Sub btWorks_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btWorks.Click
        ' Each tool button sets ToolChecked to its own table, using the same values Init assigns
        ' to the first bound table.
        ToolChecked = TableOfMaterial.Name.Works
    End Sub

    Private Sub btArticles_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btArticles.Click
        ToolChecked = TableOfMaterial.Name.Articles
    End Sub

    Private Sub btBuildingContract_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btBuildingContract.Click
        ToolChecked = TableOfMaterial.Name.BuildingContract
    End Sub

    Private Sub btTechnicalSpecification_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btTechnicalSpecification.Click
        ToolChecked = TableOfMaterial.Name.TechnicalSpecifications
    End Sub

    Private Sub btContractors_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btContractors.Click
        ToolChecked = TableOfMaterial.Name.Contractors
    End Sub

    Private Sub btDimensions_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btDimensions.Click
        ToolChecked = TableOfMaterial.Name.Dimensions
    End Sub

    Private Sub btVATs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btVATs.Click
        ToolChecked = TableOfMaterial.Name.VAT
    End Sub
#End Region

#Region " Variables "

    ''' <summary>
    ''' Created empty with the form, and cleared and released when the form is disposed.
    ''' </summary>
    Friend WordFind As New ArrayList
    ''' <summary>
    ''' Starts at None, and CutCopyFrom starts empty.
    ''' </summary>
    Private CutCopyAction As enCutCopyAction = enCutCopyAction.None
    Private CutCopyFrom As String = ""
    ''' <summary>
    ''' Declared WithEvents. It is created in the constructor, used by both Load checks, and
    ''' disposed in the Disposed handler.
    ''' </summary>
    Private WithEvents AntiDBG As AntiDebugging
#End Region
End Class
