' Hosts the sale-estimate screen: it docks its child views, restores toolbar placement from the
' current user's registry or applies a custom renderer, and later binds an estimates object. Once
' the window handle exists, the HandleCreated handler starts a worker thread that marshals the
' final initialization onto the UI thread through Invoke. Initialize stores the estimates and
' their materials, and restarts that worker only if one has already been created. Private helpers
' send window messages to a cached handle or, failing that, to the parent window.
Imports System.Threading
Imports System.Windows.Forms
Imports ObvaNex.Library.Translation
Imports ObvaNex.Library

Partial Public Class SaleInterface
    Inherits System.Windows.Forms.UserControl

    Friend WordFind As New ArrayList
    Friend CutCopyAction As enCutCopyAction = enCutCopyAction.None
    Friend CutCopyFrom As String = ""
    Private IdMenu As Int32 = 0
    ''' <summary>
    ''' When non-zero, this handle takes priority over the parent window found through GetParent.
    ''' </summary>
    Private mhWndFrame As IntPtr = System.IntPtr.Zero
    Private mhWndChild As IntPtr = System.IntPtr.Zero
    Public Event ActiveControlChanged As ActiveControlChangedEventHandler

#Region "Pass Up The Wire"
    ''' <summary>
    ''' Resolves the target in order: the cached frame handle, then the parent window of this
    ''' control.
    ''' </summary>
    Private Function GetHandleToFrame() As IntPtr
        ' Assume its not created
        Dim returnValue As IntPtr = Nothing
        If mhWndFrame <> System.IntPtr.Zero Then
            Return mhWndFrame
        End If

        Dim ParenthWnd As IntPtr = GetParent(Me.Handle)
        If ParenthWnd <> System.IntPtr.Zero Then
            Return ParenthWnd
        End If
        Return returnValue
    End Function

    ''' <summary>
    ''' Uses the same order as GetHandleToFrame with mhWndChild, so an unset child handle also falls
    ''' back to the parent window.
    ''' </summary>
    Private Function GetHandleToChild() As IntPtr
        ' Assume its not created
        Dim returnValue As IntPtr = Nothing
        If mhWndChild <> System.IntPtr.Zero Then
            Return mhWndChild
        End If

        Dim ParenthWnd As IntPtr = GetParent(Me.Handle)
        If ParenthWnd <> System.IntPtr.Zero Then
            Return ParenthWnd
        End If
        Return returnValue
    End Function

    ''' <summary>
    ''' Returns the SendMessage result; when no handle resolves, no message is sent and the function
    ''' ends returning the Int32 default 0.
    ''' </summary>
    Private Function SendMessageToFrame(ByVal msg As Int32, ByVal wParam As Int32, ByVal lParam As IntPtr) As Int32
        Dim windowHandle As IntPtr = GetHandleToFrame()
        If windowHandle <> System.IntPtr.Zero Then
            Return SendMessage(windowHandle, msg, wParam, lParam)
        End If
    End Function

    Private Function SendMessageToChild(ByVal msg As Int32, ByVal wParam As Int32, ByVal lParam As IntPtr) As Int32
        Dim windowHandle As IntPtr = GetHandleToChild()
        If windowHandle <> System.IntPtr.Zero Then
            Return SendMessage(windowHandle, msg, wParam, lParam)
        End If
    End Function
#End Region

    Public Sub New()
        InitializeComponent()
        ' Layout is suspended so the docking and toolbar moves below are laid out together at
        ' ResumeLayout.
        Me.SuspendLayout()
        'Add Fill to All Child Document GeneralitiesDetail
        Me.gdDetails.Dock = DockStyle.Fill
        'Add Fill to All View
        CType(Me.cvQuantitative, Control).Dock = DockStyle.Fill
        CType(Me.cvLocations, Control).Dock = DockStyle.Fill
        CType(Me.cvEstimatedSpecs, Control).Dock = DockStyle.Fill
        CType(Me.cvArticles, Control).Dock = DockStyle.Fill
        CType(Me.cvBuildingContract, Control).Dock = DockStyle.Fill
        CType(Me.cvTechnicalSpecification, Control).Dock = DockStyle.Fill
        CType(Me.cvContractors, Control).Dock = DockStyle.Fill
        CType(Me.cvDimensions, Control).Dock = DockStyle.Fill
        CType(Me.cvVATS, Control).Dock = DockStyle.Fill
        'Read Preferences
        Try
            ' The key is opened read-only, and a missing key yields Nothing rather than an
            ' exception.
            Using Key As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(SaleEstimates_Class.RegKey, False)
                If Key Is Nothing Then
                    tsMain.Renderer = New ToolStripRenderAPC(ToolStripRenderAPC.DimensionTool.Tool)
                    GoTo SkipApply
                End If
                'Load Values
                If Key.GetValue(Me.Name & "_STYLE_APC", 1) = 0 Then
                    'APPLY MAINTOOL 
                    Dim ArrToolStrip() As String = Split(CStr(Key.GetValue(Me.Name & "_MAINTOOL", "0,0,0")), ",")
                    ' Each stored value reads "panel,left,top": 1 is bottom, 2 right, 3 top,
                    ' anything else left; "2,40,5" puts tsMain in the right panel at Left 40, Top
                    ' 5.
                    Select Case ArrToolStrip(0)
                        Case 1
                            tsMain.Parent = Me.tscContainer.BottomToolStripPanel
                        Case 2
                            tsMain.Parent = Me.tscContainer.RightToolStripPanel
                        Case 3
                            tsMain.Parent = Me.tscContainer.TopToolStripPanel
                        Case Else
                            tsMain.Parent = Me.tscContainer.LeftToolStripPanel
                    End Select
                    ' A value with fewer than three parts or a non-numeric part throws here; the
                    ' silent catch then ends loading, and placements already applied stay in
                    ' effect.
                    tsMain.Left = ArrToolStrip(1)
                    tsMain.Top = ArrToolStrip(2)
                    'APPLY SUBTOOL
                    ArrToolStrip = Split(CStr(Key.GetValue(Me.Name & "_SUBTOOL", "0," & tsMain.Width & ",0")), ",")
                    ' With no stored value, the default puts tsActions in the left panel just past
                    ' tsMain; if tsMain is 120 wide, the default is "0,120,0".
                    Select Case ArrToolStrip(0)
                        Case 1
                            tsActions.Parent = Me.tscContainer.BottomToolStripPanel
                        Case 2
                            tsActions.Parent = Me.tscContainer.RightToolStripPanel
                        Case 3
                            tsActions.Parent = Me.tscContainer.TopToolStripPanel
                        Case Else
                            tsActions.Parent = Me.tscContainer.LeftToolStripPanel
                    End Select
                    tsActions.Left = ArrToolStrip(1)
                    tsActions.Top = ArrToolStrip(2)
                    'APPLY STATUSTOOL
                    ArrToolStrip = Split(CStr(Key.GetValue(Me.Name & "_STATUSTOOL", "1,0,0")), ",")
                    ' The default "1,0,0" puts the status strip in the bottom panel.
                    Select Case ArrToolStrip(0)
                        Case 1
                            tsBottom.Parent = Me.tscContainer.BottomToolStripPanel
                        Case 2
                            tsBottom.Parent = Me.tscContainer.RightToolStripPanel
                        Case 3
                            tsBottom.Parent = Me.tscContainer.TopToolStripPanel
                        Case Else
                            tsBottom.Parent = Me.tscContainer.LeftToolStripPanel
                    End Select
                    tsBottom.Left = ArrToolStrip(1)
                    tsBottom.Top = ArrToolStrip(2)
                Else
                    'APC NOT YET CONFIGURED
                    tsMain.Renderer = New ToolStripRenderAPC(ToolStripRenderAPC.DimensionTool.Tool)
                End If
SkipApply:
            End Using
        Catch ex As Exception
            'SILENT
        End Try
        ' The custom renderer is set only when the key is missing or the style value is not 0, so
        ' a restored layout skips this block.
        If (TypeOf tsMain.Renderer Is ToolStripRenderAPC) Then
            tsActions.Renderer = tsMain.Renderer
            tscContainer.LeftToolStripPanel.Renderer = tsMain.Renderer
            tsBottom.Renderer = New ToolStripRenderAPC(ToolStripRenderAPC.DimensionTool.Status)
            tscContainer.BottomToolStripPanel.Renderer = tsBottom.Renderer
            ' tsMain passes through the right panel, both strips are reset to 0,0, and tsMain then
            ' joins whichever panel holds tsActions.
            tsMain.Parent = tscContainer.RightToolStripPanel
            tsMain.Location = New Point(0, 0)
            tsActions.Location = New Point(0, 0)
            tsMain.Parent = tsActions.Parent
        End If
        ' False leaves the pending layout to happen later instead of forcing it now.
        Me.ResumeLayout(False)
    End Sub


    Public Sub Initialize(ByRef SaleEstimates As SaleEstimates_Class)
        Try
            ' The check is inside the Try, so its exception is reported only if an estimates
            ' object is already held from an earlier call.
            If SaleEstimates Is Nothing Then Throw New ExceptionTranslated(ObvaNex.Library.Translation.Message.ExpectedParamater, "SaleEstimates")
            mSaleEstimates = SaleEstimates
            mMaterials = mSaleEstimates.Materials
            ' Asynch Initialization of Libraries Collector
            If tInitAsynch IsNot Nothing Then
                ' This branch runs only once HandleCreated has made a thread; before that, handle
                ' creation starts the worker itself.
                If tInitAsynch.IsAlive Then
                    tInitAsynch.Abort()
                    tInitAsynch = Nothing
                End If
                tInitAsynch = New Threading.Thread(AddressOf InitializeEndAsynch)
                tInitAsynch.Start()
            End If
        Catch ex As Exception
            ' The error is reported to the estimates object and then rethrown to the caller.
            If mSaleEstimates IsNot Nothing Then mSaleEstimates.SendError(ex)
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Runs on every handle creation: a running worker is aborted and a fresh one started.
    ''' </summary>
    Private Sub SaleInterface_HandleCreated(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.HandleCreated
        If tInitAsynch IsNot Nothing Then
            If tInitAsynch.ThreadState = Threading.ThreadState.Running Then tInitAsynch.Abort()
        End If
        tInitAsynch = New Threading.Thread(AddressOf InitializeEndAsynch)
        tInitAsynch.Start()
    End Sub

    ''' <summary>
    ''' The worker returns at once if no handle exists; otherwise Invoke blocks it until
    ''' InitializeEndAsynchInvoked finishes on the UI thread.
    ''' </summary>
    Private Sub InitializeEndAsynch()
        ' This method is used to multi-thread on Load window
        If IsHandleCreated Then
            Me.Invoke(New dInitializeEndAsynch(AddressOf InitializeEndAsynchInvoked))
        End If
    End Sub

End Class
