''' <summary>
''' Base of the windows of the suite (frmInterface, the plug-ins' frmOption, …). When
''' SavePositionAndDimensions asks for it, the position and/or the size of the window are read
''' back from HKEY_CURRENT_USER\RegKey on Load and written there once it is closed, under the value
''' Name &amp; "_FRAME" ("Left,Top,Width,Height"), the same value frmInterface keeps itself.
''' </summary>
Public Class frmIFORM
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' What is kept between two openings. The Designer files use several names for one choice;
    ''' each stays as an alias of the same value.
    ''' </summary>
    Public Enum SavePositionAndDimension
        None = 0
        Position = 1
        PositionOnly = Position
        isWindowPosition = Position
        Size = 2
        ChangeSizeOnly = Size
        SizeOnlyAtDimension = Size
        All = 3
        LocationAndSize = All
        X_Y_WIDTH_HEIGHT = All
        SavePositionAndDimensions = All
        CurrentUser = All
    End Enum

    Private mSavePositionAndDimensions As SavePositionAndDimension = SavePositionAndDimension.None

    Public Sub New()
        MyBase.New()
    End Sub

    <System.ComponentModel.DefaultValue(GetType(SavePositionAndDimension), "None")> _
    Public Property SavePositionAndDimensions() As SavePositionAndDimension
        Get
            Return mSavePositionAndDimensions
        End Get
        Set(ByVal value As SavePositionAndDimension)
            mSavePositionAndDimensions = value
        End Set
    End Property

    ''' <summary>
    ''' Registry key (under HKEY_CURRENT_USER) of the window's settings; each part overrides it with
    ''' its own key.
    ''' </summary>
    Protected Overridable ReadOnly Property RegKey() As String
        Get
            Return Generals.PathInRegistry
        End Get
    End Property

    Private Sub frmIFORM_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If mSavePositionAndDimensions = SavePositionAndDimension.None OrElse String.IsNullOrEmpty(RegKey) Then Return
        Try
            Using reg As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(RegKey)
                If reg Is Nothing Then Return
                Dim Frame As Object = reg.GetValue(Name & "_FRAME")
                If Frame Is Nothing Then Return
                Dim Pos() As String = CStr(Frame).Split(","c)
                If Pos.Length <> 4 Then Return
                Dim Bounds As New Rectangle(CInt(Pos(0)), CInt(Pos(1)), CInt(Pos(2)), CInt(Pos(3)))
                ' A window saved on a screen that is gone is left where the form puts it.
                Dim OnScreen As Boolean = False
                For Each Scr As Screen In Screen.AllScreens
                    If Scr.WorkingArea.IntersectsWith(Bounds) Then OnScreen = True
                Next
                If (mSavePositionAndDimensions And SavePositionAndDimension.Position) <> 0 AndAlso OnScreen Then
                    StartPosition = FormStartPosition.Manual
                    Location = Bounds.Location
                End If
                If (mSavePositionAndDimensions And SavePositionAndDimension.Size) <> 0 AndAlso Bounds.Width > 0 AndAlso Bounds.Height > 0 Then
                    Size = Bounds.Size
                End If
            End Using
        Catch ex As Exception
            ' A bad stored value leaves the window as the Designer made it.
        End Try
    End Sub

    Private Sub frmIFORM_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        If mSavePositionAndDimensions = SavePositionAndDimension.None OrElse String.IsNullOrEmpty(RegKey) Then Return
        If WindowState <> FormWindowState.Normal Then Return
        Try
            Using reg As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(RegKey)
                reg.SetValue(Name & "_FRAME", Left & "," & Top & "," & Width & "," & Height)
            End Using
        Catch ex As Exception
            ' Closing is never blocked by the registry.
        End Try
    End Sub

End Class
