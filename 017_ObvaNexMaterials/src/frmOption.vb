''' <summary>
''' Chooses the database plug-in of the catalogue among those found beside the library, and opens
''' the chosen plug-in's own options. OK records the choice under SELECTED_PLUGIN in the
''' catalogue's registry key, where Materials_Class.Initialize reads it back.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Friend Class frmOption
    Inherits ObvaNex.Library.frmIOkCancel

    Friend WithEvents lstPlugins As System.Windows.Forms.ListBox
    Friend WithEvents lblDescription As System.Windows.Forms.Label
    Friend WithEvents btOptions As System.Windows.Forms.Button

    Private mMaterials As Materials_Class
    Private mPlugins As PluginsDefinitionLibrary
    Private mOptionsChanged As Boolean = False

    Public Sub New(ByRef Materials As Materials_Class)
        MyBase.New()
        mMaterials = Materials
        InitializeComponent()
        mPlugins = New PluginsDefinitionLibrary
        For i As Integer = 0 To mPlugins.Count - 1
            lstPlugins.Items.Add(mPlugins.Plugin(i).DefinitionLibrary.Name)
        Next
        ' The plug-in in use is the one shown first.
        If mMaterials.Plugin IsNot Nothing Then lstPlugins.SelectedItem = mMaterials.Plugin.Name
        If lstPlugins.SelectedIndex < 0 AndAlso lstPlugins.Items.Count > 0 Then lstPlugins.SelectedIndex = 0
    End Sub

    Private Sub InitializeComponent()
        lstPlugins = New System.Windows.Forms.ListBox()
        lblDescription = New System.Windows.Forms.Label()
        btOptions = New System.Windows.Forms.Button()
        SuspendLayout()
        lstPlugins.Location = New Point(8, 8)
        lstPlugins.Name = "lstPlugins"
        lstPlugins.Size = New Size(368, 134)
        lblDescription.Location = New Point(8, 148)
        lblDescription.Name = "lblDescription"
        lblDescription.Size = New Size(368, 40)
        btOptions.Location = New Point(8, 196)
        btOptions.Name = "btOptions"
        btOptions.Size = New Size(90, 23)
        btOptions.Text = "Options..."
        ClientSize = New Size(384, 260)
        Controls.AddRange(New Control() {lstPlugins, lblDescription, btOptions})
        FormBorderStyle = FormBorderStyle.FixedDialog
        Name = "frmOption"
        Text = "Database"
        ResumeLayout(False)
    End Sub

    ''' <summary>
    ''' Name of the plug-in chosen in the list, or "" when there is none.
    ''' </summary>
    Public Function GetNameSelectedPlugin() As String
        If lstPlugins.SelectedIndex < 0 Then Return ""
        Return CStr(lstPlugins.SelectedItem)
    End Function

    ''' <summary>
    ''' True when another plug-in was chosen, or when the chosen plug-in's options were changed, so
    ''' the catalogue must be reloaded.
    ''' </summary>
    Public ReadOnly Property DataBaseUpdatedOrChanged() As Boolean
        Get
            If DialogResult <> DialogResult.OK OrElse GetNameSelectedPlugin.Length = 0 Then Return False
            Return mOptionsChanged OrElse mMaterials.Plugin Is Nothing OrElse mMaterials.Plugin.Name <> GetNameSelectedPlugin()
        End Get
    End Property

    Private Sub lstPlugins_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles lstPlugins.SelectedIndexChanged
        If lstPlugins.SelectedIndex < 0 Then Return
        lblDescription.Text = mPlugins.Plugin(lstPlugins.SelectedIndex).DefinitionLibrary.Description
    End Sub

    Private Sub btOptions_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btOptions.Click
        If lstPlugins.SelectedIndex < 0 Then Return
        Try
            If mPlugins.Plugin(lstPlugins.SelectedIndex).DefinitionLibrary.ShowParameters(mMaterials.SerialDongle) Then mOptionsChanged = True
        Catch ex As Exception
            GeneralsMat.SendMessageBox(mMaterials, MsgBoxStyle.Exclamation, ex)
        End Try
    End Sub

    Private Sub btOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btOK.Click
        If GetNameSelectedPlugin.Length = 0 Then Return
        Using Key As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.CreateSubKey(Materials_Class.RegKey)
            Key.SetValue("SELECTED_PLUGIN", GetNameSelectedPlugin())
        End Using
    End Sub

    Private Sub frmOption_Disposed(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Disposed
        If mPlugins IsNot Nothing Then mPlugins.Dispose()
        mPlugins = Nothing
        mMaterials = Nothing
    End Sub

End Class
