''' <summary>
''' Options of the sale estimates (SaleEstimates_Class.ShowParameters): the project plug-in that
''' Initialize loads when it is given no plug-in name (SaleEstimates_SelectedPlugin), and the
''' parameters of the plug-in in use.
''' </summary>
Friend Class frmOption
    Inherits frmIOkCancel

    Friend WithEvents lblPlugin As System.Windows.Forms.Label
    Friend WithEvents cmbPlugin As System.Windows.Forms.ComboBox
    Friend WithEvents btParameters As System.Windows.Forms.Button

    Private mSaleEstimates As SaleEstimates_Class

    Public Sub New(ByRef SaleEstimates As SaleEstimates_Class)
        MyBase.New()
        mSaleEstimates = SaleEstimates
        Me.SuspendLayout()
        Me.lblPlugin = New System.Windows.Forms.Label With {.Name = "lblPlugin", .Location = New Point(8, 12), .AutoSize = True, .Text = "Plug-in"}
        Me.cmbPlugin = New System.Windows.Forms.ComboBox With {.Name = "cmbPlugin", .Location = New Point(8, 32), .Size = New Size(364, 21), .DropDownStyle = ComboBoxStyle.DropDownList}
        Me.btParameters = New System.Windows.Forms.Button With {.Name = "btParameters", .Location = New Point(8, 64), .Size = New Size(120, 23), .Text = "Parameters..."}
        Me.Controls.AddRange(New Control() {Me.lblPlugin, Me.cmbPlugin, Me.btParameters})
        Me.Name = "frmOption"
        Me.Text = "Options"
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.ResumeLayout(False)

        ' Without a saved choice the list preselects SaleEstimates_Class.DefaultNameOfDatabase; a
        ' value stored under SaleEstimates_SelectedPlugin replaces it.
        Dim Selected As String = SaleEstimates_Class.DefaultNameOfDatabase
        Using Key As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(SaleEstimates_Class.RegKey, False)
            If Key IsNot Nothing Then Selected = CStr(Key.GetValue("SaleEstimates_SelectedPlugin", Selected))
        End Using
        ' The plug-in list is only read for names and is disposed once they are copied into the
        ' combo box. Each plug-in is named by casting its DefinitionLibrary to IDefinePlugin.
        Using Plugins As New PluginsDefinitionProject
            For P As Integer = 0 To Plugins.Count - 1
                Me.cmbPlugin.Items.Add(CType(Plugins.Plugin(P).DefinitionLibrary, IDefinePlugin).Name)
            Next
        End Using
        ' Setting SelectedItem to a name absent from the list leaves nothing selected, and closing
        ' then saves nothing.
        Me.cmbPlugin.SelectedItem = Selected
        ' Parameters acts on the plug-in already loaded in mSaleEstimates, not on the one picked
        ' in the list, so it is disabled when none is loaded.
        Me.btParameters.Enabled = (mSaleEstimates.Plugin IsNot Nothing)
    End Sub

    Private Sub btParameters_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btParameters.Click
        Try
            mSaleEstimates.Plugin.ShowParameters()
        Catch ex As Exception
            ' A failure in the plug-in's own parameter window is reported through SendMessageBox,
            ' and the options stay open.
            SendMessageBox(mSaleEstimates, MsgBoxStyle.Exclamation, ex)
        End Try
    End Sub

    Private Sub frmOption_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Only OK with a plug-in selected writes the choice. It is used at the next Initialize
        ' without a plug-in name; nothing here changes the plug-in now loaded.
        If Me.DialogResult <> DialogResult.OK OrElse Me.cmbPlugin.SelectedItem Is Nothing Then Exit Sub
        Using Key As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.CreateSubKey(SaleEstimates_Class.RegKey)
            Key.SetValue("SaleEstimates_SelectedPlugin", CStr(Me.cmbPlugin.SelectedItem))
        End Using
    End Sub
End Class
