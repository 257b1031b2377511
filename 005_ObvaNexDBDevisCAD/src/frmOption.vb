' Options dialog for a plugin's database: it edits the connection (an .mdb file with an optional
' security file, or a server and database) and the code separators, code formats, AutoResize
' flags, rounding values and price symbol stored as rows of the Parameters table. Load copies the
' plugin's connection properties into the controls, opens a connection if needed, and fills each
' parameter control, keeping the loaded value in its Tag; btSave_Click writes a row only where the
' current value differs from that Tag. Editing any connection field disables the format panel,
' which only Load re-enables, and closing with OK applies the connection and keeps the form open
' while it cannot be opened. Format and separator changes run in five UpdateTable subclasses, each
' renaming the codes of one table and its link tables on a BackgroundWorker shown by a progress
' dialog. All of it happens inside one SQL transaction that is committed on success and rolled
' back on any error or cancel.
Imports System.Data.Common
Partial Public Class frmOption
    Inherits ObvaNex.Library.frmIOkCancel
#Region "Variables"
    ''' <summary>
    ''' The plugin whose connection settings the form reads at load and applies on OK; its
    ''' GetCommand builds every command run by the form and by the nested updaters.
    ''' </summary>
    Private mDefinitionLibrary As DefinePlugin
#End Region
#Region "Open Close"
    Public Sub New(ByVal Library As DefinePlugin)
        ' Cette méthode d'appel est requise. 
        InitializeComponent()
        ' Ajoutez du code à'initialisation après l'appel InitializeComponent().
        mDefinitionLibrary = Library
        ' The new-database button is usable only when dbini\list.mdb exists under the plugin
        ' folder; btNew_Click repeats this check when clicked.
        btNew.Enabled = IO.File.Exists(ObvaNex.Library.Generals.PathOfPlugin & "\dbini\list.mdb")
        'assure que la colonne AutoResize a la largeur nécessaire pour contenir le contenu du CheckBox
        Dim textSize As Size = System.Windows.Forms.TextRenderer.MeasureText(chkAutoResizeWork.Text, chkAutoResizeWork.Font)
        ' Column 3 of tlpFormat holds the AutoResize check boxes. When the caption of
        ' chkAutoResizeWork measures wider than that column, the column takes the measured width,
        ' so a 120-pixel caption in a 100-pixel column widens it to 120; a narrower caption leaves
        ' the width unchanged.
        If textSize.Width > tlpFormat.ColumnStyles(3).Width Then tlpFormat.ColumnStyles(3).Width = System.Windows.Forms.TextRenderer.MeasureText(chkAutoResizeWork.Text, chkAutoResizeWork.Font).Width
    End Sub
    ''' <summary>
    ''' Fills the connection controls, opens a connection when none is open, then reads the
    ''' Parameters table. Filling the connection fields raises their change handlers, and those
    ''' handlers disable tlpFormat, which is why enabling tlpFormat is the very last step.
    ''' </summary>
    Private Sub frmOption_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'charger les informations en cours
        txtFile.Text = mDefinitionLibrary.FileName
        ' FileName and SecurityFile belong to the file mode and Server and Database to the server
        ' mode; username, password and the remember flag are shared and go to whichever of
        ' SetACCESS or SetSQL FormClosing calls.
        txtSecurityFile.Text = mDefinitionLibrary.SecurityFile
        txtServer.Text = mDefinitionLibrary.Server
        txtDatabase.Text = mDefinitionLibrary.Database
        txtUsername.Text = mDefinitionLibrary.UserName
        txtPWD.Text = mDefinitionLibrary.PWD
        chkOutlook.Checked = mDefinitionLibrary.UseOutlook
        chkOutlook.Tag = chkOutlook.Checked 'car chkOutlook_CheckedChanged() modifie tlpFormat.Enabled, qui désactive du même coup chkOutlook. Avec le tag, je sais si la case à été modifiée
        chkRememberPWD.Checked = mDefinitionLibrary.RememberPWD
        chkUseCodeFormatOfLibrary.Checked = mDefinitionLibrary.UseCodeFormatOfLibrary
        ' Any TypeQuerySQL other than ACCESS selects the server option. Checking a radio button
        ' raises rbAccess_CheckedChanged, which enables the matching group box.
        If mDefinitionLibrary.TypeQuerySQL = ObvaNex.Library.TypeQuerySQL.ACCESS Then rbAccess.Checked = True Else rbSQL.Checked = True
        ' A moved library is shown read-only: the tab pages and their nested controls are
        ' disabled, OK is hidden and Cancel stays usable. Loading continues below so the current
        ' values are still displayed.
        If mDefinitionLibrary.IsMoved Then
            Me.DisabledAll(TabControl1.Controls)
            SetOkHide()
            CancelEnabled = True
        End If
        ' Only the first entry of Connexion is checked; when it is missing or not open,
        ' SetConnexion is tried once.
        If mDefinitionLibrary.Connexion(0) Is Nothing OrElse mDefinitionLibrary.Connexion(0).State <> ConnectionState.Open Then
            ' On failure Load just returns: no message is shown here, the parameter controls keep
            ' the values they had and tlpFormat is not enabled. The error surfaces when the user
            ' closes with OK and FormClosing tries to connect again.
            Try
                mDefinitionLibrary.SetConnexion()
                ' SetConnexion can leave the connection closed without raising anything, so this
                ' check turns that case into an exception and both kinds of failure reach the same
                ' Catch.
                If mDefinitionLibrary.Connexion(0) Is Nothing OrElse mDefinitionLibrary.Connexion(0).State <> ConnectionState.Open Then Throw New System.Exception("")
            Catch ex As System.Exception
                'Contrairement à la doc de SQL.SetConnexion, l'objet connexion ne renvoie pas forcement d'erreur, mais me renvoie parfois un état fermé sans erreur
                Return
            End Try
        End If
        ' Each Parameters row is an Id/Value pair. A known Id fills one control and stores the
        ' same value in its Tag, the baseline btSave_Click compares against; unknown Ids are
        ' ignored, and an Id missing from the table leaves its control and Tag untouched.
        Using COM_SELECT_PARAMETERS As System.Data.Common.DbCommand = mDefinitionLibrary.GetCommand("SELECT [Id], [Value] FROM [Parameters] ORDER BY [Id];")
            Using myReader As System.Data.Common.DbDataReader = COM_SELECT_PARAMETERS.ExecuteReader
                While myReader.Read
                    ' Id is compared to each string case; the Value column is assigned through
                    ' implicit conversion to the property's type, so a value that cannot be
                    ' converted raises an exception out of Load.
                    Select Case myReader.Item("Id")
                        Case "DelimitationCodeWork"
                            txtSeparatorWork.Text = myReader.Item("Value")
                            txtSeparatorWork.Tag = myReader.Item("Value")
                        Case "DelimitationCodeArticle"
                            txtSeparatorArticle.Text = myReader.Item("Value")
                            txtSeparatorArticle.Tag = myReader.Item("Value")
                        Case "DelimitationCodeBuildingContract"
                            txtSeparatorBuildingContract.Text = myReader.Item("Value")
                            txtSeparatorBuildingContract.Tag = myReader.Item("Value")
                        Case "DelimitationCodeTechnicalSpecification"
                            txtSeparatorTechnicalSpecification.Text = myReader.Item("Value")
                            txtSeparatorTechnicalSpecification.Tag = myReader.Item("Value")
                        Case "DelimitationCodeContractor"
                            txtSeparatorContractor.Text = myReader.Item("Value")
                            txtSeparatorContractor.Tag = myReader.Item("Value")
                        Case "FormatCodeWork"
                            txtFormatWork.Text = myReader.Item("Value")
                            txtFormatWork.Tag = myReader.Item("Value")
                        Case "FormatCodeArticle"
                            txtFormatArticle.Text = myReader.Item("Value")
                            txtFormatArticle.Tag = myReader.Item("Value")
                        Case "FormatCodeBuildingContract"
                            txtFormatBuildingContract.Text = myReader.Item("Value")
                            txtFormatBuildingContract.Tag = myReader.Item("Value")
                        Case "FormatCodeTechnicalSpecification"
                            txtFormatTechnicalSpecification.Text = myReader.Item("Value")
                            txtFormatTechnicalSpecification.Tag = myReader.Item("Value")
                        Case "FormatCodeContractor"
                            txtFormatContractor.Text = myReader.Item("Value")
                            txtFormatContractor.Tag = myReader.Item("Value")
                        Case "AutoResizeFormatCodeWork"
                            ' The Tag is stored through CBool so that the Checked <> Tag tests in
                            ' btSave_Click compare two Booleans.
                            chkAutoResizeWork.Checked = myReader.Item("Value")
                            chkAutoResizeWork.Tag = CBool(myReader.Item("Value"))
                        Case "AutoResizeFormatCodeArticle"
                            chkAutoResizeArticle.Checked = myReader.Item("Value")
                            chkAutoResizeArticle.Tag = CBool(myReader.Item("Value"))
                        Case "AutoResizeFormatCodeBuildingContract"
                            chkAutoResizeBuildingContract.Checked = myReader.Item("Value")
                            chkAutoResizeBuildingContract.Tag = CBool(myReader.Item("Value"))
                        Case "AutoResizeFormatCodeTechnicalSpecification"
                            chkAutoResizeTechnicalSpecification.Checked = myReader.Item("Value")
                            chkAutoResizeTechnicalSpecification.Tag = CBool(myReader.Item("Value"))
                        Case "AutoResizeFormatCodeContractor"
                            chkAutoResizeContractor.Checked = myReader.Item("Value")
                            chkAutoResizeContractor.Tag = CBool(myReader.Item("Value"))
                        Case "ArroundPrice"
                            ' The Tag keeps the raw column value; btSave_Click writes ArroundPrice
                            ' back only when the control's Value no longer equals it.
                            numArrounPrice.Value = myReader.Item("Value")
                            numArrounPrice.Tag = myReader.Item("Value")
                        Case "ArroundQuantity"
                            numArroundQuantity.Value = myReader.Item("Value")
                            numArroundQuantity.Tag = myReader.Item("Value")
                        Case "ArroundRate"
                            numArroundRate.Value = myReader.Item("Value")
                            numArroundRate.Tag = myReader.Item("Value")
                        Case "SymbolePrice"
                            ' The symbol is compared as text in btSave_Click, so any change to its
                            ' characters causes an update of the SymbolePrice row.
                            hTxtSymbolePrice.Text = myReader.Item("Value")
                            hTxtSymbolePrice.Tag = myReader.Item("Value")
                    End Select
                End While
                'charger le formatage (apres que txtSeparatorWork et txtSeparatorArticle soit charge)
                txtFormatWork.Separator = txtSeparatorWork.Text
                txtFormatArticle.Separator = txtSeparatorArticle.Text
                txtFormatBuildingContract.Separator = txtSeparatorBuildingContract.Text
                txtFormatTechnicalSpecification.Separator = txtSeparatorTechnicalSpecification.Text
                txtFormatContractor.Separator = txtSeparatorContractor.Text
                myReader.Close()
            End Using
            COM_SELECT_PARAMETERS.Dispose()
        End Using
        ' Setting txtServer, txtDatabase, txtUsername, txtPWD, chkRememberPWD and the radio
        ' buttons above raised handlers that disable tlpFormat; enabling it here, after the
        ' parameters were read, makes the format panel editable only when its values came from the
        ' open connection.
        tlpFormat.Enabled = True
    End Sub
    ''' <summary>
    ''' Only an OK result is checked; any other result closes without touching the connection. The
    ''' typed settings are applied through SetACCESS or SetSQL, depending on the radio button, and
    ''' the first Connexion must then be open.
    ''' </summary>
    Private Sub frmOption_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If DialogResult = Windows.Forms.DialogResult.OK Then
            'vérifier si une connexion a bien pu être ouverte
            Try
                If rbAccess.Checked Then
                    mDefinitionLibrary.SetACCESS(txtFile.Text, txtSecurityFile.Text, txtUsername.Text, txtPWD.Text, chkRememberPWD.Checked)
                Else
                    mDefinitionLibrary.SetSQL(txtServer.Text, txtDatabase.Text, txtUsername.Text, txtPWD.Text, chkRememberPWD.Checked)
                End If
                ' A connection that is missing or still closed after SetACCESS or SetSQL becomes
                ' the translated cannot-connect error, so it follows the same reporting path as an
                ' exception raised by those methods.
                If mDefinitionLibrary.Connexion(0) Is Nothing OrElse mDefinitionLibrary.Connexion(0).State <> ConnectionState.Open Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.Error_CanTConnectToDataBase)
            Catch ex As System.Exception
                'j'ai volontairement retarde l'affichage du message d'erreur dans Load,
                'car une boite de dialogue affichée lors de la defination d'une propriete de février (ex: une boite de dialogue lors du chargement du controle d'abonnement)
                'rend invalide le RegistryKey, et perturbe donc l'enregistrement des dernieres dimensions de frmOption
                mDefinitionLibrary.SendErr(ex)
                MsgBox(ex.Message)
                ' Cancelling the close keeps the dialog open after the message box so the user can
                ' correct the connection fields.
                e.Cancel = True
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Gives the base dialog class the key string held by DefinePlugin.RegKey, which is read
    ''' through the type, not through mDefinitionLibrary.
    ''' </summary>
    Protected Overrides ReadOnly Property RegKey() As String
        Get
            Return DefinePlugin.RegKey
        End Get
    End Property
#End Region
#Region "Connexion"
    ''' <summary>
    ''' Opens a picker limited to .mdb files, starting from the current path when one is typed. The
    ''' path changes and tlpFormat is disabled only when the user confirms a different file;
    ''' cancelling or re-selecting the same file leaves everything as it was, since the displayed
    ''' formats were read through the connection opened at load.
    ''' </summary>
    Private Sub btChangeFile_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btChangeFile.Click
        Using OpenFileDialogBD As New OpenFileDialog
            OpenFileDialogBD.Filter = ObvaNex.Library.Generals.Translator.Translate(ObvaNex.Library.Translation.Message.DataBase) & " (*.mdb)|*.mdb"
            If txtFile.Text.Length > 0 Then OpenFileDialogBD.FileName = txtFile.Text
            ' AndAlso skips the path comparison when the picker was cancelled.
            If OpenFileDialogBD.ShowDialog = DialogResult.OK AndAlso txtFile.Text <> OpenFileDialogBD.FileName Then
                txtFile.Text = OpenFileDialogBD.FileName
                tlpFormat.Enabled = False
            End If
        End Using
    End Sub

    ''' <summary>
    ''' When rbAccess becomes unchecked the Else branch enables the server group box instead, so
    ''' exactly one of hGbAccess and hGbSQL is enabled after each change. Switching mode also
    ''' disables the format panel like any other connection edit.
    ''' </summary>
    Private Sub rbAccess_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rbAccess.CheckedChanged
        tlpFormat.Enabled = False
        If rbAccess.Checked Then
            hGbAccess.Enabled = True
            hGbSQL.Enabled = False
        Else
            hGbAccess.Enabled = False
            hGbSQL.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Same pattern as btChangeFile_Click, for the .mdw security file: the field and the panel
    ''' change only when a different file is confirmed.
    ''' </summary>
    Private Sub btChangeSecurityFile_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btChangeSecurityFile.Click
        Using OpenFileDialogBD As New OpenFileDialog
            OpenFileDialogBD.Filter = ObvaNex.Library.Generals.Translator.Translate(ObvaNex.Library.Translation.Message.DataBaseSecurity) & " (*.mdw)|*.mdw"
            If txtSecurityFile.Text.Length > 0 Then OpenFileDialogBD.FileName = txtSecurityFile.Text
            If OpenFileDialogBD.ShowDialog = DialogResult.OK AndAlso txtSecurityFile.Text <> OpenFileDialogBD.FileName Then
                txtSecurityFile.Text = OpenFileDialogBD.FileName
                tlpFormat.Enabled = False
            End If
        End Using
    End Sub

    ''' <summary>
    ''' While checked, the contractor format is cleared and locked and contractor AutoResize is
    ''' forced on. On save the empty text becomes UpdateContractors' FormatCodeAfter: if it differs
    ''' from the Tag, the Parameters rows are rewritten, but the empty format skips renaming
    ''' contractor codes. Unchecking re-enables both controls without restoring the old text.
    ''' </summary>
    Private Sub chkOutlook_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkOutlook.CheckedChanged
        If chkOutlook.Checked = True Then
            txtFormatContractor.Enabled = False
            txtFormatContractor.Text = ""
            chkAutoResizeContractor.Enabled = False
            ' When the Tag holds False, forcing Checked to True makes btSave_Click see a change
            ' and write AutoResizeFormatCodeContractor as well.
            chkAutoResizeContractor.Checked = True
        Else
            txtFormatContractor.Enabled = True
            chkAutoResizeContractor.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' The panel is disabled only when there was a path to clear, so a click on an empty field
    ''' changes nothing.
    ''' </summary>
    Private Sub btErase_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles hBtErase.Click
        If txtSecurityFile.Text <> "" Then
            txtSecurityFile.Text = ""
            tlpFormat.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' The file check is repeated at click time because the file may have disappeared since the
    ''' form opened; if it is gone the button turns itself off and CreateNewDatabase is not called.
    ''' </summary>
    Private Sub btNew_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btNew.Click
        btNew.Enabled = IO.File.Exists(ObvaNex.Library.Generals.PathOfPlugin & "\dbini\list.mdb")
        If btNew.Enabled Then mDefinitionLibrary.CreateNewDatabase()
    End Sub

    ''' <summary>
    ''' desactiver tout les controles dans IntoControls
    ''' </summary>
    ''' <param name="IntoControls"></param>
    ''' <remarks></remarks>
    Protected Sub DisabledAll(ByRef IntoControls As System.Collections.ICollection)
        ' With On Error Resume Next a failing statement is skipped and execution carries on with
        ' the next one, so an error on one item does not stop the walk.
        On Error Resume Next
        Dim CurCtrl As Control
        Dim itemC As IEnumerator = IntoControls.GetEnumerator
        While itemC.MoveNext
            CurCtrl = itemC.Current
            CurCtrl.Enabled = False
            ' The recursion reaches controls nested inside group boxes and panels on each tab
            ' page; a control without children returns after an empty loop.
            DisabledAll(CurCtrl.Controls)
        End While
        ' The enumerator is disposed only when it implements IDisposable.
        If TypeOf (itemC) Is System.IDisposable Then CType(itemC, System.IDisposable).Dispose()
    End Sub
#End Region

    ''' <summary>
    ''' Any edit of the server name disables tlpFormat, and only frmOption_Load sets it back to
    ''' True, so format values can't be edited against connection settings other than the ones they
    ''' were read with.
    ''' </summary>
    Private Sub txtServer_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtServer.TextChanged
        tlpFormat.Enabled = False
    End Sub

    ''' <summary>
    ''' Same rule as txtServer_TextChanged, for the database name.
    ''' </summary>
    Private Sub txtDatabase_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtDatabase.TextChanged
        tlpFormat.Enabled = False
    End Sub

    ''' <summary>
    ''' Same rule as txtServer_TextChanged, for the user name shared by both connection modes.
    ''' </summary>
    Private Sub txtUsername_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtUsername.TextChanged
        tlpFormat.Enabled = False
    End Sub

    ''' <summary>
    ''' Same rule as txtServer_TextChanged, for the password.
    ''' </summary>
    Private Sub txtPWD_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtPWD.TextChanged
        tlpFormat.Enabled = False
    End Sub

    ''' <summary>
    ''' Toggling the remember-password option also counts as a connection change and disables the
    ''' format panel.
    ''' </summary>
    Private Sub chkRememberPWD_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkRememberPWD.CheckedChanged
        tlpFormat.Enabled = False
    End Sub

#Region "Afficher liste"
    ''' <summary>
    ''' Base of the five table updaters: it holds the separator and format before and after the
    ''' edit, the AutoResize flag and the plugin used to build commands. CreateListFormatedCode
    ''' produces the old-to-new code mapping that each subclass's DoWork applies to its own table
    ''' and link tables.
    ''' </summary>
    Private Class UpdateTable
        Implements System.IDisposable
        ''' <summary>
        ''' Before values come from the control Tags (as loaded or last saved) and After values from
        ''' the control Text; btSave_Click passes them in that order.
        ''' </summary>
        Public SeparatorBefore As String
        Public SeparatorAfter As String
        Public FormatCodeBefore As String
        ''' <summary>
        ''' Each DoWork overwrites FormatCodeAfter with the format it actually stored, and
        ''' btSave_Click copies it back into the form after the commit.
        ''' </summary>
        Public FormatCodeAfter As String
        Public AutoResizeFormatCode As Boolean
        ''' <summary>
        ''' The form's DefinePlugin; every updater builds its commands through this same object, and
        ''' Dispose only drops the reference.
        ''' </summary>
        Public mPlugin As DefinePlugin

        ''' <summary>
        ''' Plugin is passed ByRef but only read; its reference is kept in mPlugin.
        ''' </summary>
        Public Sub New(ByRef Plugin As DefinePlugin, ByVal SeparatorBefore As String, ByVal SeparatorAfter As String, ByVal FormatCodeBefore As String, ByVal FormatCodeAfter As String, ByVal AutoResizeFormatCode As Boolean)
            Me.SeparatorBefore = SeparatorBefore
            Me.SeparatorAfter = SeparatorAfter
            Me.FormatCodeBefore = FormatCodeBefore
            Me.FormatCodeAfter = FormatCodeAfter
            Me.AutoResizeFormatCode = AutoResizeFormatCode
            mPlugin = Plugin
        End Sub

        ''' <summary>
        ''' Overridable so each subclass can first stop and dispose its BackgroundWorker, then call
        ''' this to release the plugin reference.
        ''' </summary>
        Public Overridable Sub Dispose() Implements System.IDisposable.Dispose
            mPlugin = Nothing
            GC.SuppressFinalize(Me)
        End Sub

        ''' <summary>
        ''' Fills tempKeys with the existing codes of Table and tempValue with each code's
        ''' reformatted value at the same index. The arrays are ByRef because ReDim replaces them
        ''' and the caller must receive the new arrays. On cancellation it sets e.Cancel and leaves
        ''' the loop with the arrays partly filled; callers test e.Cancel right after the call.
        ''' </summary>
        Public Sub CreateListFormatedCode(ByRef Work As System.ComponentModel.BackgroundWorker, ByRef e As System.ComponentModel.DoWorkEventArgs, ByRef tempKeys() As String, ByRef tempValue() As String, ByVal Table As String, ByVal NameColCode As String)
            Dim CountWork As Integer = 0
            'calculer le nombre de codes dans la table
            With mPlugin
                Using COM_SELECT_COUNT As System.Data.Common.DbCommand = .GetCommand("SELECT COUNT([" & NameColCode & "]) FROM [" & Table & "];")
                    ' The count of the code column sizes both arrays; ExecuteScalar's result is
                    ' converted implicitly to Integer.
                    CountWork = COM_SELECT_COUNT.ExecuteScalar()
                End Using
            End With
            'lister les codes de chantiers
            Using COM_SELECT_Articles As System.Data.Common.DbCommand = mPlugin.GetCommand("SELECT [" & NameColCode & "] FROM [" & Table & "] ORDER BY [" & NameColCode & "] DESC;")
                Using MyReaderCode As System.Data.Common.DbDataReader = COM_SELECT_Articles.ExecuteReader
                    Dim i As Integer = 0
                    ' ReDim takes an upper bound, so each array gets CountWork + 1 slots: for 3
                    ' codes, indexes 0 to 3. The last slot stays Nothing, and in DoWork
                    ' tempKeys(i) <> tempValue(i) is False for two Nothing strings, so that slot
                    ' causes no update.
                    ReDim tempKeys(CountWork)
                    ReDim tempValue(CountWork)

                    Dim newFormatCode As String
                    While MyReaderCode.Read
                        If Work.CancellationPending Then
                            e.Cancel = True
                            Exit While
                        End If
                        ' Codes are read in descending order; each one is reformatted on its own
                        ' copy, while the raw value is stored unchanged in tempKeys below.
                        newFormatCode = MyReaderCode(0).ToString
                        ' Example: old code 01-002 with the separator changing from - to . becomes
                        ' 01.002 before formatting; with an unchanged separator the code is passed
                        ' on as read.
                        If SeparatorAfter <> SeparatorBefore Then newFormatCode = newFormatCode.Replace(SeparatorBefore, SeparatorAfter)
                        ' Generals.MakeFormatCode receives the new separator, new format and
                        ' AutoResize flag, and its result is the value the code will be renamed
                        ' to.
                        newFormatCode = ObvaNex.Library.Generals.MakeFormatCode(newFormatCode, SeparatorAfter, FormatCodeAfter, AutoResizeFormatCode)
                        'eviter les doublons
                        While Array.IndexOf(tempValue, newFormatCode) >= 0
                            newFormatCode = ObvaNex.Library.Generals.GetNextCode(newFormatCode, SeparatorAfter, FormatCodeAfter, AutoResizeFormatCode, True)
                        End While
                        ' tempKeys keeps the value exactly as read because DoWork uses it in the
                        ' WHERE clauses that find the stored rows.
                        tempKeys(i) = MyReaderCode(0)
                        tempValue(i) = newFormatCode
                        ' Progress is i out of CountWork - 1 as a percentage: with CountWork = 5,
                        ' i = 2 reports 50. The guard keeps the divisor positive when the table
                        ' holds one code or none.
                        If CountWork > 1 Then Work.ReportProgress((i / (CountWork - 1)) * 100)
                        i += 1
                    End While
                End Using
            End Using
        End Sub
    End Class
    ''' <summary>
    ''' Updater for the Works table: its BackgroundWorker is handed to the progress dialog, and its
    ''' DoWork rewrites the Works format and separator parameters and renames work codes. Dispose
    ''' cancels a busy worker, disposes it and clears the field before releasing the plugin
    ''' reference.
    ''' </summary>
    Private Class UpdateWorks
        Inherits UpdateTable
        ''' <summary>
        ''' WithEvents together with Handles Work.DoWork wires the handler when the object is built;
        ''' assigning Nothing to Work in Dispose unhooks it.
        ''' </summary>
        Public WithEvents Work As New System.ComponentModel.BackgroundWorker

        Public Sub New(ByRef Plugin As DefinePlugin, ByVal SeparatorBefore As String, ByVal SeparatorAfter As String, ByVal FormatCodeBefore As String, ByVal FormatCodeAfter As String, ByVal AutoResizeFormatCode As Boolean)
            MyBase.New(Plugin, SeparatorBefore, SeparatorAfter, FormatCodeBefore, FormatCodeAfter, AutoResizeFormatCode)
        End Sub

        Public Overrides Sub Dispose()
            If Work IsNot Nothing Then
                ' CancelAsync only raises CancellationPending, which DoWork and
                ' CreateListFormatedCode poll between rows; a command already executing is not
                ' interrupted.
                If Work.IsBusy Then Work.CancelAsync()
                Work.Dispose()
                Work = Nothing
            End If
            MyBase.Dispose()
        End Sub

        ''' <summary>
        ''' Unless the format or separator changed, this only reports 100. Otherwise it writes
        ''' FormatCodeWork and DelimitationCodeWork to Parameters, each of which must match a row,
        ''' keeps the stored format in FormatCodeAfter and, for a non-empty format, renames each
        ''' changed work code in Works and in every link table that refers to a work. The first
        ''' cancellation check throws outside the Try, so the Catch below does not absorb that
        ''' exception.
        ''' </summary>
        Private Sub Work_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles Work.DoWork
            If Work.CancellationPending Then
                e.Cancel = True
                Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.Cancelled)
            End If
            Try
                ' A change of the AutoResize flag alone does not enter this block: btSave_Click
                ' then writes only its Parameters row and existing codes keep their form.
                If FormatCodeAfter <> FormatCodeBefore OrElse SeparatorAfter <> SeparatorBefore Then
                    ' The stored format is the typed format with the old separator replaced:
                    ' format AA-999 with the separator changing from - to / is stored as AA/999.
                    Dim newFormatCode As String = FormatCodeAfter
                    If SeparatorAfter <> SeparatorBefore Then newFormatCode = newFormatCode.Replace(SeparatorBefore, SeparatorAfter)
                    'Modifier le format code dans paramètres
                    Using COM_UPDATE_PARAMETERS As System.Data.Common.DbCommand = mPlugin.GetCommand("UPDATE [Parameters] SET [Value]=" & ObvaNex.Library.SQL.GetStringForDB(newFormatCode) & " WHERE [Id]='FormatCodeWork';")
                        ' ExecuteNonQuery returns the rows affected; 0 means no FormatCodeWork row
                        ' exists, and the error ends this job and makes btSave_Click roll the
                        ' whole save back.
                        If COM_UPDATE_PARAMETERS.ExecuteNonQuery = 0 Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.WithoutExplanation)
                    End Using
                    'Modifier le séparateur dans paramètres
                    Using COM_UPDATE_PARAMETERS_SEPARATOR As System.Data.Common.DbCommand = mPlugin.GetCommand("UPDATE [Parameters] SET [Value]=" & ObvaNex.Library.SQL.GetStringForDB(SeparatorAfter) & " WHERE [Id]='DelimitationCodeWork';")
                        If COM_UPDATE_PARAMETERS_SEPARATOR.ExecuteNonQuery = 0 Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.Error_NotUpdated)
                    End Using
                    ' Exposes the format actually stored, so btSave_Click shows the same value the
                    ' Parameters row now holds.
                    FormatCodeAfter = newFormatCode
                    ' An empty format rewrites only the parameters and leaves the existing Works
                    ' codes as they are.
                    If newFormatCode.Length > 0 Then
                        'lister les codes utilisées dans la table traitées
                        Dim tempKeys() As String = Nothing
                        Dim tempValue() As String = Nothing
                        CreateListFormatedCode(Work, e, tempKeys, tempValue, "Works", "Code")
                        ' CreateListFormatedCode signals a cancel through e.Cancel; throwing here
                        ' reaches the Catch, which returns quietly because e.Cancel is set.
                        If e.Cancel Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.Cancelled)
                        'parcourir la liste des articles pour changer les codes articles (attention la requete retourne les codes dans le sens anti-alphabétique)
                        For i As Integer = 0 To tempKeys.Length - 1
                            ' Only codes whose new value differs are written. The Works row is
                            ' renamed first and must change, then the same code in each link
                            ' table, where zero matching rows is accepted.
                            If tempKeys(i) <> tempValue(i) Then
                                If Work.CancellationPending Then
                                    e.Cancel = True
                                    Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.Cancelled)
                                End If
                                Using mycmd As DbCommand = mPlugin.GetCommand("UPDATE [Works] SET [Code]=" & ObvaNex.Library.SQL.GetStringForDB(tempValue(i)) & " WHERE [Code]=" & ObvaNex.Library.SQL.GetStringForDB(tempKeys(i)) & ";")
                                    If mycmd.ExecuteNonQuery = 0 Then
                                        ' Reaching this point means no Works row still held the
                                        ' old code, so the rename could not be applied.
                                        Throw New System.Exception("The format '" & SeparatorAfter & "' is not applied. Probably the limit is reached.")
                                    End If
                                End Using
                                'changer les codes articles dans le lien avec la table Articles
                                Using mycmd As DbCommand = mPlugin.GetCommand("UPDATE [Work_Articles_Links] SET [Code]=" & ObvaNex.Library.SQL.GetStringForDB(tempValue(i)) & " WHERE [Code]=" & ObvaNex.Library.SQL.GetStringForDB(tempKeys(i)) & ";")
                                    mycmd.ExecuteNonQuery()
                                End Using
                                'changer les codes articles dans le lien de l'article aux ouvrages
                                Using mycmd As DbCommand = mPlugin.GetCommand("UPDATE [Work_Works_Links] SET [Code]=" & ObvaNex.Library.SQL.GetStringForDB(tempValue(i)) & " WHERE [Code]=" & ObvaNex.Library.SQL.GetStringForDB(tempKeys(i)) & ";")
                                    ' Work_Works_Links refers to works in two columns, Code and
                                    ' CodeWork, so both are renamed in separate statements.
                                    mycmd.ExecuteNonQuery()
                                End Using
                                'changer les codes articles dans le lien de l'ouvrage à l'article
                                Using mycmd As DbCommand = mPlugin.GetCommand("UPDATE [Work_Works_Links] SET [CodeWork]=" & ObvaNex.Library.SQL.GetStringForDB(tempValue(i)) & " WHERE [CodeWork]=" & ObvaNex.Library.SQL.GetStringForDB(tempKeys(i)) & ";")
                                    mycmd.ExecuteNonQuery()
                                End Using
                                'changer les codes articles dans le lien ouvrage - cctp
                                Using mycmd As DbCommand = mPlugin.GetCommand("UPDATE [Work_TechnicalSpecifications_Links] SET [Code]=" & ObvaNex.Library.SQL.GetStringForDB(tempValue(i)) & " WHERE [Code]=" & ObvaNex.Library.SQL.GetStringForDB(tempKeys(i)) & ";")
                                    mycmd.ExecuteNonQuery()
                                End Using
                                'changer les codes articles dans le lien ouvrage - Contractors
                                Using mycmd As DbCommand = mPlugin.GetCommand("UPDATE [Work_Contractors_Links] SET [Code]=" & ObvaNex.Library.SQL.GetStringForDB(tempValue(i)) & " WHERE [Code]=" & ObvaNex.Library.SQL.GetStringForDB(tempKeys(i)) & ";")
                                    mycmd.ExecuteNonQuery()
                                End Using
                            End If
                            'indiquer la progression
                            If tempKeys.Length > 1 Then Work.ReportProgress((i / (tempKeys.Length - 1)) * 100)
                        Next
                    End If
                End If
                ' Reached after any successful path, including the one where nothing changed, so
                ' the dialog always sees a finished bar for this table.
                Work.ReportProgress(100)
            Catch ex As System.Exception
                ' A cancelled run returns normally with e.Cancel set, so the worker completes as
                ' cancelled; any other exception is rethrown and left for the worker's completion
                ' to report as its error.
                If e.Cancel Then Return
                Throw
            End Try
        End Sub

    End Class
    ''' <summary>
    ''' Same flow as UpdateWorks for the Articles table, using the FormatCodeArticle and
    ''' DelimitationCodeArticle parameters; a renamed article code is also carried into
    ''' Work_Articles_Links and Article_Contractors_Links.
    ''' </summary>
    Private Class UpdateArticles
        Inherits UpdateTable
        Public WithEvents Work As New System.ComponentModel.BackgroundWorker

        Public Sub New(ByRef Plugin As DefinePlugin, ByVal SeparatorBefore As String, ByVal SeparatorAfter As String, ByVal FormatCodeBefore As String, ByVal FormatCodeAfter As String, ByVal AutoResizeFormatCode As Boolean)
            MyBase.New(Plugin, SeparatorBefore, SeparatorAfter, FormatCodeBefore, FormatCodeAfter, AutoResizeFormatCode)
        End Sub

        Public Overrides Sub Dispose()
            If Work IsNot Nothing Then
                If Work.IsBusy Then Work.CancelAsync()
                Work.Dispose()
                Work = Nothing
            End If
            MyBase.Dispose()
        End Sub

        ''' <summary>
        ''' Same steps as UpdateWorks.Work_DoWork, including the cancellation check that throws
        ''' outside the Try.
        ''' </summary>
        Private Sub Work_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles Work.DoWork
            If Work.CancellationPending Then
                e.Cancel = True
                Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.Cancelled)
            End If
            Try
                If FormatCodeAfter <> FormatCodeBefore OrElse SeparatorAfter <> SeparatorBefore Then
                    Dim newFormatCode As String = FormatCodeAfter
                    If SeparatorAfter <> SeparatorBefore Then newFormatCode = newFormatCode.Replace(SeparatorBefore, SeparatorAfter)
                    'Modifier le format code dans paramètres
                    Using COM_UPDATE_PARAMETERS As System.Data.Common.DbCommand = mPlugin.GetCommand("UPDATE [Parameters] SET [Value]=" & ObvaNex.Library.SQL.GetStringForDB(newFormatCode) & " WHERE [Id]='FormatCodeArticle';")
                        If COM_UPDATE_PARAMETERS.ExecuteNonQuery = 0 Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.WithoutExplanation)
                    End Using
                    'Modifier le séparateur dans paramètres
                    Using COM_UPDATE_PARAMETERS_SEPARATOR As System.Data.Common.DbCommand = mPlugin.GetCommand("UPDATE [Parameters] SET [Value]=" & ObvaNex.Library.SQL.GetStringForDB(SeparatorAfter) & " WHERE [Id]='DelimitationCodeArticle';")
                        If COM_UPDATE_PARAMETERS_SEPARATOR.ExecuteNonQuery = 0 Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.Error_NotUpdated)
                    End Using
                    FormatCodeAfter = newFormatCode
                    If newFormatCode.Length > 0 Then
                        'lister les codes utilisées dans la table traitées
                        Dim tempKeys() As String = Nothing
                        Dim tempValue() As String = Nothing
                        ' The mapping is built from the Code column of the Articles table with the
                        ' article separator, format and AutoResize flag given at construction.
                        CreateListFormatedCode(Work, e, tempKeys, tempValue, "Articles", "Code")
                        If e.Cancel Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.Cancelled)
                        'parcourir la liste des articles pour changer les codes articles (attention la requete retourne les codes dans le sens anti-alphabétique)
                        For i As Integer = 0 To tempKeys.Length - 1
                            If tempKeys(i) <> tempValue(i) Then
                                If Work.CancellationPending Then
                                    e.Cancel = True
                                    Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.Cancelled)
                                End If
                                ' The Articles row must change; a miss raises the plain exception
                                ' that names the new separator.
                                Using mycmd As DbCommand = mPlugin.GetCommand("UPDATE [Articles] SET [Code]=" & ObvaNex.Library.SQL.GetStringForDB(tempValue(i)) & " WHERE [Code]=" & ObvaNex.Library.SQL.GetStringForDB(tempKeys(i)) & ";")
                                    If mycmd.ExecuteNonQuery = 0 Then
                                        Throw New System.Exception("The format '" & SeparatorAfter & "' is not applied. Probably the limit is reached.")
                                    End If
                                End Using
                                'changer les codes articles dans le lien de l'ouvrage à l'article
                                Using mycmd As DbCommand = mPlugin.GetCommand("UPDATE [Work_Articles_Links] SET [CodeArticle]=" & ObvaNex.Library.SQL.GetStringForDB(tempValue(i)) & " WHERE [CodeArticle]=" & ObvaNex.Library.SQL.GetStringForDB(tempKeys(i)) & ";")
                                    ' In Work_Articles_Links the article side is CodeArticle,
                                    ' distinct from its Code column, which UpdateWorks renames.
                                    mycmd.ExecuteNonQuery()
                                End Using
                                'changer les codes articles dans le lien article - Contractors
                                Using mycmd As DbCommand = mPlugin.GetCommand("UPDATE [Article_Contractors_Links] SET [Code]=" & ObvaNex.Library.SQL.GetStringForDB(tempValue(i)) & " WHERE [Code]=" & ObvaNex.Library.SQL.GetStringForDB(tempKeys(i)) & ";")
                                    mycmd.ExecuteNonQuery()
                                End Using
                            End If
                            'indiquer la progression
                            If tempKeys.Length > 1 Then Work.ReportProgress((i / (tempKeys.Length - 1)) * 100)
                        Next
                    End If
                End If
                Work.ReportProgress(100)
            Catch ex As System.Exception
                If e.Cancel Then Return
                Throw
            End Try

        End Sub
    End Class
    ''' <summary>
    ''' Same flow for the BuildingContract table with the FormatCodeBuildingContract and
    ''' DelimitationCodeBuildingContract parameters; here a miss on the main table raises the
    ''' translated Error_NotUpdated instead of the plain exception.
    ''' </summary>
    Private Class UpdateBuildingContract
        Inherits UpdateTable
        Public WithEvents Work As New System.ComponentModel.BackgroundWorker

        Public Sub New(ByRef Plugin As DefinePlugin, ByVal SeparatorBefore As String, ByVal SeparatorAfter As String, ByVal FormatCodeBefore As String, ByVal FormatCodeAfter As String, ByVal AutoResizeFormatCode As Boolean)
            MyBase.New(Plugin, SeparatorBefore, SeparatorAfter, FormatCodeBefore, FormatCodeAfter, AutoResizeFormatCode)
        End Sub

        Public Overrides Sub Dispose()
            If Work IsNot Nothing Then
                If Work.IsBusy Then Work.CancelAsync()
                Work.Dispose()
                Work = Nothing
            End If
            MyBase.Dispose()
        End Sub

        Private Sub Work_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles Work.DoWork
            If Work.CancellationPending Then
                e.Cancel = True
                Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.Cancelled)
            End If
            Try
                If FormatCodeAfter <> FormatCodeBefore OrElse SeparatorAfter <> SeparatorBefore Then
                    Dim newFormatCode As String = FormatCodeAfter
                    If SeparatorAfter <> SeparatorBefore Then newFormatCode = newFormatCode.Replace(SeparatorBefore, SeparatorAfter)
                    'Modifier le format code dans paramètres
                    Using COM_UPDATE_PARAMETERS As System.Data.Common.DbCommand = mPlugin.GetCommand("UPDATE [Parameters] SET [Value]=" & ObvaNex.Library.SQL.GetStringForDB(newFormatCode) & " WHERE [Id]='FormatCodeBuildingContract';")
                        If COM_UPDATE_PARAMETERS.ExecuteNonQuery = 0 Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.WithoutExplanation)
                    End Using
                    'Modifier le séparateur dans paramètres
                    Using COM_UPDATE_PARAMETERS_SEPARATOR As System.Data.Common.DbCommand = mPlugin.GetCommand("UPDATE [Parameters] SET [Value]=" & ObvaNex.Library.SQL.GetStringForDB(SeparatorAfter) & " WHERE [Id]='DelimitationCodeBuildingContract';")
                        If COM_UPDATE_PARAMETERS_SEPARATOR.ExecuteNonQuery = 0 Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.Error_NotUpdated)
                    End Using
                    FormatCodeAfter = newFormatCode
                    If newFormatCode.Length > 0 Then
                        'lister les codes utilisées dans la table traitées
                        Dim tempKeys() As String = Nothing
                        Dim tempValue() As String = Nothing
                        ' The table name passed here is BuildingContract in the singular, matching
                        ' the UPDATE below.
                        CreateListFormatedCode(Work, e, tempKeys, tempValue, "BuildingContract", "Code")
                        If e.Cancel Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.Cancelled)
                        'parcourir la liste des articles pour changer les codes articles (attention la requete retourne les codes dans le sens anti-alphabétique)
                        For i As Integer = 0 To tempKeys.Length - 1
                            If tempKeys(i) <> tempValue(i) Then
                                If Work.CancellationPending Then
                                    e.Cancel = True
                                    Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.Cancelled)
                                End If
                                Using mycmd As DbCommand = mPlugin.GetCommand("UPDATE [BuildingContract] SET [Code]=" & ObvaNex.Library.SQL.GetStringForDB(tempValue(i)) & " WHERE [Code]=" & ObvaNex.Library.SQL.GetStringForDB(tempKeys(i)) & ";")
                                    If mycmd.ExecuteNonQuery = 0 Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.Error_NotUpdated)
                                End Using
                                ' Works rows point at a building contract through
                                ' BuildingContract_CodeAffected, so the new code is copied there;
                                ' works without that contract match no rows, which is accepted.
                                Using mycmd As DbCommand = mPlugin.GetCommand("UPDATE [Works] SET [BuildingContract_CodeAffected]=" & ObvaNex.Library.SQL.GetStringForDB(tempValue(i)) & " WHERE [BuildingContract_CodeAffected]=" & ObvaNex.Library.SQL.GetStringForDB(tempKeys(i)) & ";")
                                    mycmd.ExecuteNonQuery()
                                End Using
                            End If
                            'indiquer la progression
                            If tempKeys.Length > 1 Then Work.ReportProgress((i / (tempKeys.Length - 1)) * 100)
                        Next
                    End If
                End If
                Work.ReportProgress(100)
            Catch ex As System.Exception
                If e.Cancel Then Return
                Throw
            End Try
        End Sub
    End Class
    ''' <summary>
    ''' Same flow for the TechnicalSpecifications table with the FormatCodeTechnicalSpecification
    ''' and DelimitationCodeTechnicalSpecification parameters; the renamed code is also carried into
    ''' Work_TechnicalSpecifications_Links.
    ''' </summary>
    Private Class UpdateTechnicalSpecifications
        Inherits UpdateTable
        Public WithEvents Work As New System.ComponentModel.BackgroundWorker

        Public Sub New(ByRef Plugin As DefinePlugin, ByVal SeparatorBefore As String, ByVal SeparatorAfter As String, ByVal FormatCodeBefore As String, ByVal FormatCodeAfter As String, ByVal AutoResizeFormatCode As Boolean)
            MyBase.New(Plugin, SeparatorBefore, SeparatorAfter, FormatCodeBefore, FormatCodeAfter, AutoResizeFormatCode)
        End Sub

        Public Overrides Sub Dispose()
            If Work IsNot Nothing Then
                If Work.IsBusy Then Work.CancelAsync()
                Work.Dispose()
                Work = Nothing
            End If
            MyBase.Dispose()
        End Sub

        Private Sub Work_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles Work.DoWork
            ' Unlike the other updaters, a cancel noticed before starting returns with e.Cancel
            ' set instead of throwing.
            If Work.CancellationPending Then
                e.Cancel = True
                Return
            End If
            Try
                If FormatCodeAfter <> FormatCodeBefore OrElse SeparatorAfter <> SeparatorBefore Then
                    Dim newFormatCode As String = FormatCodeAfter
                    If SeparatorAfter <> SeparatorBefore Then newFormatCode = newFormatCode.Replace(SeparatorBefore, SeparatorAfter)
                    'Modifier le format code dans paramètres
                    Using COM_UPDATE_PARAMETERS As System.Data.Common.DbCommand = mPlugin.GetCommand("UPDATE [Parameters] SET [Value]=" & ObvaNex.Library.SQL.GetStringForDB(newFormatCode) & " WHERE [Id]='FormatCodeTechnicalSpecification';")
                        If COM_UPDATE_PARAMETERS.ExecuteNonQuery = 0 Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.WithoutExplanation)
                    End Using
                    'Modifier le séparateur dans paramètres
                    Using COM_UPDATE_PARAMETERS_SEPARATOR As System.Data.Common.DbCommand = mPlugin.GetCommand("UPDATE [Parameters] SET [Value]=" & ObvaNex.Library.SQL.GetStringForDB(SeparatorAfter) & " WHERE [Id]='DelimitationCodeTechnicalSpecification';")
                        If COM_UPDATE_PARAMETERS_SEPARATOR.ExecuteNonQuery = 0 Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.Error_NotUpdated)
                    End Using
                    FormatCodeAfter = newFormatCode
                    If newFormatCode.Length > 0 Then
                        'lister les codes utilisées dans la table traitées
                        Dim tempKeys() As String = Nothing
                        Dim tempValue() As String = Nothing
                        CreateListFormatedCode(Work, e, tempKeys, tempValue, "TechnicalSpecifications", "Code")
                        If e.Cancel Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.Cancelled)
                        'parcourir la liste des articles pour changer les codes articles (attention la requete retourne les codes dans le sens anti-alphabétique)
                        For i As Integer = 0 To tempKeys.Length - 1
                            If tempKeys(i) <> tempValue(i) Then
                                If Work.CancellationPending Then
                                    e.Cancel = True
                                    Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.Cancelled)
                                End If
                                Using mycmd As DbCommand = mPlugin.GetCommand("UPDATE [TechnicalSpecifications] SET [Code]=" & ObvaNex.Library.SQL.GetStringForDB(tempValue(i)) & " WHERE [Code]=" & ObvaNex.Library.SQL.GetStringForDB(tempKeys(i)) & ";")
                                    If mycmd.ExecuteNonQuery = 0 Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.Error_NotUpdated)
                                End Using
                                'changer les codes articles dans le lien articles
                                Using mycmd As DbCommand = mPlugin.GetCommand("UPDATE [Work_TechnicalSpecifications_Links] SET [CodeTechnicalSpecification]=" & ObvaNex.Library.SQL.GetStringForDB(tempValue(i)) & " WHERE [CodeTechnicalSpecification]=" & ObvaNex.Library.SQL.GetStringForDB(tempKeys(i)) & ";")
                                    ' CodeTechnicalSpecification is the specification side of the
                                    ' link; its Code column is the work side and is renamed by
                                    ' UpdateWorks.
                                    mycmd.ExecuteNonQuery()
                                End Using
                            End If
                            'indiquer la progression
                            If tempKeys.Length > 1 Then Work.ReportProgress((i / (tempKeys.Length - 1)) * 100)
                        Next
                    End If
                End If
                Work.ReportProgress(100)
            Catch ex As System.Exception
                If e.Cancel Then Return
                Throw
            End Try
        End Sub
    End Class
    ''' <summary>
    ''' Same flow for the Contractors table with the FormatCodeContractor and
    ''' DelimitationCodeContractor parameters; the renamed code is also carried into the contractor
    ''' column of both the work and article link tables.
    ''' </summary>
    Private Class UpdateContractors
        Inherits UpdateTable
        Public WithEvents Work As New System.ComponentModel.BackgroundWorker

        Public Sub New(ByRef Plugin As DefinePlugin, ByVal SeparatorBefore As String, ByVal SeparatorAfter As String, ByVal FormatCodeBefore As String, ByVal FormatCodeAfter As String, ByVal AutoResizeFormatCode As Boolean)
            MyBase.New(Plugin, SeparatorBefore, SeparatorAfter, FormatCodeBefore, FormatCodeAfter, AutoResizeFormatCode)
        End Sub

        Public Overrides Sub Dispose()
            If Work IsNot Nothing Then
                If Work.IsBusy Then Work.CancelAsync()
                Work.Dispose()
                Work = Nothing
            End If
            MyBase.Dispose()
        End Sub

        Private Sub Work_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles Work.DoWork
            If Work.CancellationPending Then
                e.Cancel = True
                Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.Cancelled)
            End If
            Try
                If FormatCodeAfter <> FormatCodeBefore OrElse SeparatorAfter <> SeparatorBefore Then
                    Dim newFormatCode As String = FormatCodeAfter
                    If SeparatorAfter <> SeparatorBefore Then newFormatCode = newFormatCode.Replace(SeparatorBefore, SeparatorAfter)
                    'Modifier le format code dans paramètres
                    Using COM_UPDATE_PARAMETERS As System.Data.Common.DbCommand = mPlugin.GetCommand("UPDATE [Parameters] SET [Value]=" & ObvaNex.Library.SQL.GetStringForDB(newFormatCode) & " WHERE [Id]='FormatCodeContractor';")
                        If COM_UPDATE_PARAMETERS.ExecuteNonQuery = 0 Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.WithoutExplanation)
                    End Using
                    'Modifier le séparateur dans paramètres
                    Using COM_UPDATE_PARAMETERS_SEPARATOR As System.Data.Common.DbCommand = mPlugin.GetCommand("UPDATE [Parameters] SET [Value]=" & ObvaNex.Library.SQL.GetStringForDB(SeparatorAfter) & " WHERE [Id]='DelimitationCodeContractor';")
                        If COM_UPDATE_PARAMETERS_SEPARATOR.ExecuteNonQuery = 0 Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.Error_NotUpdated)
                    End Using
                    FormatCodeAfter = newFormatCode
                    ' While chkOutlook is checked the format passed in is empty, so the run stops
                    ' here with only the two parameter rows written.
                    If newFormatCode.Length > 0 Then
                        'lister les codes utilisées dans la table traitées
                        Dim tempKeys() As String = Nothing
                        Dim tempValue() As String = Nothing
                        CreateListFormatedCode(Work, e, tempKeys, tempValue, "Contractors", "Code")
                        If e.Cancel Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.Cancelled)
                        'parcourir la liste des articles pour changer les codes articles (attention la requete retourne les codes dans le sens anti-alphabétique)
                        For i As Integer = 0 To tempKeys.Length - 1
                            If tempKeys(i) <> tempValue(i) Then
                                If Work.CancellationPending Then
                                    e.Cancel = True
                                    Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.Cancelled)
                                End If
                                'changer les codes articles 
                                Using mycmd As DbCommand = mPlugin.GetCommand("UPDATE [Contractors] SET [Code]=" & ObvaNex.Library.SQL.GetStringForDB(tempValue(i)) & " WHERE [Code]=" & ObvaNex.Library.SQL.GetStringForDB(tempKeys(i)) & ";")
                                    If mycmd.ExecuteNonQuery = 0 Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.Error_NotUpdated)
                                End Using
                                ' Contractors are referenced by CodeContractor in both
                                ' Work_Contractors_Links and Article_Contractors_Links; either
                                ' update may match no rows.
                                Using mycmd As DbCommand = mPlugin.GetCommand("UPDATE [Work_Contractors_Links] SET [CodeContractor]=" & ObvaNex.Library.SQL.GetStringForDB(tempValue(i)) & " WHERE [CodeContractor]=" & ObvaNex.Library.SQL.GetStringForDB(tempKeys(i)) & ";")
                                    mycmd.ExecuteNonQuery()
                                End Using
                                Using mycmd As DbCommand = mPlugin.GetCommand("UPDATE [Article_Contractors_Links] SET [CodeContractor]=" & ObvaNex.Library.SQL.GetStringForDB(tempValue(i)) & " WHERE [CodeContractor]=" & ObvaNex.Library.SQL.GetStringForDB(tempKeys(i)) & ";")
                                    mycmd.ExecuteNonQuery()
                                End Using
                            End If
                            'indiquer la progression
                            If tempKeys.Length > 1 Then Work.ReportProgress((i / (tempKeys.Length - 1)) * 100)
                        Next
                    End If
                End If
                Work.ReportProgress(100)
            Catch ex As System.Exception
                If e.Cancel Then Return
                Throw
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' Writes the changed rounding, symbol and AutoResize rows, then runs the five updaters through
    ''' the progress dialog, all inside one transaction begun with BEGIN TRANSACTION. Any error or
    ''' cancel rolls everything back and shows a message box; success commits and refreshes every
    ''' Tag, so the next save compares against the values just saved.
    ''' </summary>
    Private Sub btSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btSave.Click
        ' Set on the plugin before BEGIN TRANSACTION, so the rollback in the Catch does not revert
        ' it.
        mDefinitionLibrary.UseCodeFormatOfLibrary = chkUseCodeFormatOfLibrary.Checked
        ' The Using block disposes the progress dialog on every exit, including after the Catch
        ' has shown its message.
        Using mProgress As New ObvaNex.Library.Progress(ObvaNex.Library.Generals.Translator.Translate(ObvaNex.Library.Translation.Message.SaveChangeFomatCode), True, True, True, False)
            Dim InTransaction As Boolean = False
            Try
                'Enregistrer Prix arrondi et Symbole prix, puis chercher les modifications de format des codes
                Using COM_Begin As System.Data.Common.DbCommand = mDefinitionLibrary.GetCommand("BEGIN TRANSACTION")
                    COM_Begin.ExecuteNonQuery()
                End Using
                ' Set only once BEGIN has succeeded, so the Catch issues ROLLBACK only when a
                ' transaction was actually begun.
                InTransaction = True
                'début de la transaction
                If numArrounPrice.Value <> numArrounPrice.Tag Then
                    'changer le parametre ArroundPrice 
                    Using COM_UPDATE_PARAMETERS As System.Data.Common.DbCommand = mDefinitionLibrary.GetCommand("UPDATE [Parameters] SET [Value]=" & ObvaNex.Library.SQL.GetStringForDB(numArrounPrice.Value) & " WHERE [Id]='ArroundPrice';")
                        ' Zero rows means the ArroundPrice row is missing; the control is brought
                        ' forward and the translated error aborts the save, triggering the
                        ' rollback. The other parameter checks below follow the same rule.
                        If COM_UPDATE_PARAMETERS.ExecuteNonQuery = 0 Then
                            numArrounPrice.BringToFront()
                            Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.Error_updatingALine)
                        End If
                    End Using
                End If
                If numArroundQuantity.Value <> numArroundQuantity.Tag Then
                    'changer le parametre ArroundQuantity 
                    Using COM_UPDATE_PARAMETERS As System.Data.Common.DbCommand = mDefinitionLibrary.GetCommand("UPDATE [Parameters] SET [Value]=" & ObvaNex.Library.SQL.GetStringForDB(numArroundQuantity.Value) & " WHERE [Id]='ArroundQuantity';")
                        If COM_UPDATE_PARAMETERS.ExecuteNonQuery = 0 Then
                            numArroundQuantity.BringToFront()
                            Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.Error_updatingALine)
                        End If
                    End Using
                End If
                If numArroundRate.Value <> numArroundRate.Tag Then
                    'changer le parametre ArroundRate 
                    Using COM_UPDATE_PARAMETERS As System.Data.Common.DbCommand = mDefinitionLibrary.GetCommand("UPDATE [Parameters] SET [Value]=" & ObvaNex.Library.SQL.GetStringForDB(numArroundRate.Value) & " WHERE [Id]='ArroundRate';")
                        If COM_UPDATE_PARAMETERS.ExecuteNonQuery = 0 Then
                            numArroundRate.BringToFront()
                            Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.Error_updatingALine)
                        End If
                    End Using
                End If
                If hTxtSymbolePrice.Text <> hTxtSymbolePrice.Tag Then
                    'changer la valeur du Symbole prix dans paramètres 
                    Using COM_UPDATE_PARAMETERS As System.Data.Common.DbCommand = mDefinitionLibrary.GetCommand("UPDATE [Parameters] SET [Value]=" & ObvaNex.Library.SQL.GetStringForDB(hTxtSymbolePrice.Text) & " WHERE [Id]='SymbolePrice';")
                        If COM_UPDATE_PARAMETERS.ExecuteNonQuery = 0 Then
                            hTxtSymbolePrice.BringToFront()
                            Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.Error_updatingALine)
                        End If
                    End Using
                End If
                ' UseOutlook is a plugin property, not a Parameters row; it is set immediately and
                ' is not undone by the rollback.
                If chkOutlook.Checked <> chkOutlook.Tag Then
                    mDefinitionLibrary.UseOutlook = chkOutlook.Checked
                End If
                'verifier chaque ligne de tlpFormat
                If chkAutoResizeWork.Checked <> chkAutoResizeWork.Tag Then
                    'changer la valeur de AutoResizeFormatCodeWork dans paramètres 
                    Using COM_UPDATE_PARAMETERS As System.Data.Common.DbCommand = mDefinitionLibrary.GetCommand("UPDATE [Parameters] SET [Value]=" & ObvaNex.Library.SQL.GetStringForDB(chkAutoResizeWork.Checked) & " WHERE [Id]='AutoResizeFormatCodeWork';")
                        If COM_UPDATE_PARAMETERS.ExecuteNonQuery = 0 Then
                            chkAutoResizeWork.BringToFront()
                            Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.Error_updatingALine)
                        End If
                    End Using
                End If
                If chkAutoResizeArticle.Checked <> chkAutoResizeArticle.Tag Then
                    'changer la valeur de AutoResizeFormatCodeArticle dans paramètres 
                    Using COM_UPDATE_PARAMETERS As System.Data.Common.DbCommand = mDefinitionLibrary.GetCommand("UPDATE [Parameters] SET [Value]=" & ObvaNex.Library.SQL.GetStringForDB(chkAutoResizeArticle.Checked) & " WHERE [Id]='AutoResizeFormatCodeArticle';")
                        If COM_UPDATE_PARAMETERS.ExecuteNonQuery = 0 Then
                            chkAutoResizeArticle.BringToFront()
                            Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.Error_updatingALine)
                        End If
                    End Using
                End If
                If chkAutoResizeBuildingContract.Checked <> chkAutoResizeBuildingContract.Tag Then
                    'changer la valeur de AutoResizeFormatCodeBuildingContract dans paramètres 
                    Using COM_UPDATE_PARAMETERS As System.Data.Common.DbCommand = mDefinitionLibrary.GetCommand("UPDATE [Parameters] SET [Value]=" & ObvaNex.Library.SQL.GetStringForDB(chkAutoResizeBuildingContract.Checked) & " WHERE [Id]='AutoResizeFormatCodeBuildingContract';")
                        If COM_UPDATE_PARAMETERS.ExecuteNonQuery = 0 Then
                            chkAutoResizeBuildingContract.BringToFront()
                            Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.Error_updatingALine)
                        End If
                    End Using
                End If
                If chkAutoResizeTechnicalSpecification.Checked <> chkAutoResizeTechnicalSpecification.Tag Then
                    'changer la valeur de AutoResizeFormatCodeTechnicalSpecification dans paramètres 
                    Using COM_UPDATE_PARAMETERS As System.Data.Common.DbCommand = mDefinitionLibrary.GetCommand("UPDATE [Parameters] SET [Value]=" & ObvaNex.Library.SQL.GetStringForDB(chkAutoResizeTechnicalSpecification.Checked) & " WHERE [Id]='AutoResizeFormatCodeTechnicalSpecification';")
                        If COM_UPDATE_PARAMETERS.ExecuteNonQuery = 0 Then
                            chkAutoResizeTechnicalSpecification.BringToFront()
                            Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.Error_updatingALine)
                        End If
                    End Using
                End If
                If chkAutoResizeContractor.Checked <> chkAutoResizeContractor.Tag Then
                    'changer la valeur de AutoResizeFormatCodeContractor dans paramètres 
                    Using COM_UPDATE_PARAMETERS As System.Data.Common.DbCommand = mDefinitionLibrary.GetCommand("UPDATE [Parameters] SET [Value]=" & ObvaNex.Library.SQL.GetStringForDB(chkAutoResizeContractor.Checked) & " WHERE [Id]='AutoResizeFormatCodeContractor';")
                        If COM_UPDATE_PARAMETERS.ExecuteNonQuery = 0 Then
                            chkAutoResizeContractor.BringToFront()
                            Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.Error_updatingALine)
                        End If
                    End Using
                End If
                ' Tag holds the value loaded in frmOption_Load or stored by the last save, which is
                ' the "before" value. Text is the "after" value the user typed.
                Dim mUpdateWorks As New UpdateWorks(mDefinitionLibrary, txtSeparatorWork.Tag, txtSeparatorWork.Text, txtFormatWork.Tag, txtFormatWork.Text, chkAutoResizeWork.Checked)
                Dim mUpdateArticles As New UpdateArticles(mDefinitionLibrary, txtSeparatorArticle.Tag, txtSeparatorArticle.Text, txtFormatArticle.Tag, txtFormatArticle.Text, chkAutoResizeArticle.Checked)
                Dim mUpdateBuildingContract As New UpdateBuildingContract(mDefinitionLibrary, txtSeparatorBuildingContract.Tag, txtSeparatorBuildingContract.Text, txtFormatBuildingContract.Tag, txtFormatBuildingContract.Text, chkAutoResizeBuildingContract.Checked)
                Dim mUpdateTechnicalSpecifications As New UpdateTechnicalSpecifications(mDefinitionLibrary, txtSeparatorTechnicalSpecification.Tag, txtSeparatorTechnicalSpecification.Text, txtFormatTechnicalSpecification.Tag, txtFormatTechnicalSpecification.Text, chkAutoResizeTechnicalSpecification.Checked)
                Dim mUpdateContractors As New UpdateContractors(mDefinitionLibrary, txtSeparatorContractor.Tag, txtSeparatorContractor.Text, txtFormatContractor.Tag, txtFormatContractor.Text, chkAutoResizeContractor.Checked)
                ' Each worker is handed to mProgress with a translated caption; none of them is
                ' started in this method.
                mProgress.Add(mUpdateWorks.Work, ObvaNex.Library.Generals.Translator.Translate(ObvaNex.Library.Translation.Message.Works))
                mProgress.Add(mUpdateArticles.Work, ObvaNex.Library.Generals.Translator.Translate(ObvaNex.Library.Translation.Message.Articles))
                mProgress.Add(mUpdateBuildingContract.Work, ObvaNex.Library.Generals.Translator.Translate(ObvaNex.Library.Translation.Message.BuildingContract))
                mProgress.Add(mUpdateTechnicalSpecifications.Work, ObvaNex.Library.Generals.Translator.Translate(ObvaNex.Library.Translation.Message.TechnicalSpecification))
                mProgress.Add(mUpdateContractors.Work, ObvaNex.Library.Generals.Translator.Translate(ObvaNex.Library.Translation.Message.Contractor))
                ' Any dialog result other than OK counts as a cancel. After OK, an error raised
                ' inside a worker is rethrown as is and a cancelled response becomes the
                ' translated Cancelled error; both end in the rollback in the Catch.
                If mProgress.ShowDialog <> DialogResult.OK Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.Cancelled)
                If mProgress.Response IsNot Nothing AndAlso mProgress.Response.Error IsNot Nothing Then
                    Throw mProgress.Response.Error
                ElseIf mProgress.Response IsNot Nothing AndAlso mProgress.Response.Cancelled = True Then
                    Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.Cancelled)
                End If
                ' Updaters are disposed in reverse order of creation before COMMIT; Dispose
                ' cancels a worker that is still busy before releasing it.
                mUpdateContractors.Dispose()
                mUpdateTechnicalSpecifications.Dispose()
                mUpdateBuildingContract.Dispose()
                mUpdateArticles.Dispose()
                mUpdateWorks.Dispose()
                'fin de la transaction
                Using COM_Commit As System.Data.Common.DbCommand = mDefinitionLibrary.GetCommand("COMMIT TRANSACTION")
                    ' COMMIT makes the parameter rows and all code renames permanent together;
                    ' before it, everything written since BEGIN can still be rolled back.
                    COM_Commit.ExecuteNonQuery()
                End Using
                'mémoriser les valeurs enregistrées pour le prochain enregistrement
                numArrounPrice.Tag = numArrounPrice.Value
                ' Tags now hold the committed values, so a second save without edits writes no
                ' Parameters row and the updaters only report 100.
                numArroundQuantity.Tag = numArroundQuantity.Value
                numArroundRate.Tag = numArroundRate.Value
                hTxtSymbolePrice.Tag = hTxtSymbolePrice.Text
                chkOutlook.Tag = chkOutlook.Checked
                chkAutoResizeWork.Tag = chkAutoResizeWork.Checked
                chkAutoResizeArticle.Tag = chkAutoResizeArticle.Checked
                chkAutoResizeBuildingContract.Tag = chkAutoResizeBuildingContract.Checked
                chkAutoResizeTechnicalSpecification.Tag = chkAutoResizeTechnicalSpecification.Checked
                chkAutoResizeContractor.Tag = chkAutoResizeContractor.Checked
                txtSeparatorWork.Tag = txtSeparatorWork.Text
                txtSeparatorArticle.Tag = txtSeparatorArticle.Text
                txtSeparatorBuildingContract.Tag = txtSeparatorBuildingContract.Text
                txtSeparatorTechnicalSpecification.Tag = txtSeparatorTechnicalSpecification.Text
                txtSeparatorContractor.Tag = txtSeparatorContractor.Text
                ' The format boxes take the format each updater stored, which carries the new
                ' separator; Text and Tag become equal, so the next save sees no format change.
                txtFormatWork.Text = mUpdateWorks.FormatCodeAfter
                txtFormatWork.Tag = mUpdateWorks.FormatCodeAfter
                txtFormatArticle.Text = mUpdateArticles.FormatCodeAfter
                txtFormatArticle.Tag = mUpdateArticles.FormatCodeAfter
                txtFormatBuildingContract.Text = mUpdateBuildingContract.FormatCodeAfter
                txtFormatBuildingContract.Tag = mUpdateBuildingContract.FormatCodeAfter
                txtFormatTechnicalSpecification.Text = mUpdateTechnicalSpecifications.FormatCodeAfter
                txtFormatTechnicalSpecification.Tag = mUpdateTechnicalSpecifications.FormatCodeAfter
                txtFormatContractor.Text = mUpdateContractors.FormatCodeAfter
                txtFormatContractor.Tag = mUpdateContractors.FormatCodeAfter
                ' Each format box switches to the new separator, matching what Load does after
                ' reading the parameters.
                txtFormatWork.Separator = txtSeparatorWork.Text
                txtFormatArticle.Separator = txtSeparatorArticle.Text
                txtFormatBuildingContract.Separator = txtSeparatorBuildingContract.Text
                txtFormatTechnicalSpecification.Separator = txtSeparatorTechnicalSpecification.Text
                txtFormatContractor.Separator = txtSeparatorContractor.Text

            Catch ex As System.Exception
                ' Errors from ROLLBACK are swallowed so the original failure is the one reported.
                If InTransaction Then
                    Try
                        Using COM_ROLLBACK As System.Data.Common.DbCommand = mDefinitionLibrary.GetCommand("ROLLBACK TRANSACTION")
                            COM_ROLLBACK.ExecuteNonQuery()
                        End Using
                    Catch ex3 As System.Exception
                    End Try
                End If
                Dim mess As String = ""
                ' An error from a worker takes priority for both logging and the message;
                ' otherwise the exception caught here is reported.
                If mProgress.Response IsNot Nothing AndAlso mProgress.Response.Error IsNot Nothing Then
                    mDefinitionLibrary.SendErr(mProgress.Response.Error)
                    mess = mProgress.Response.Error.Message
                Else
                    mDefinitionLibrary.SendErr(ex)
                    mess = ex.Message
                End If
                ' The form stays open with the edited values, and since the Tags were not
                ' refreshed the same differences are found on the next save attempt.
                MsgBox(mess)
            End Try
        End Using
    End Sub
#End Region
End Class
