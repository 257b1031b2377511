' Builds a parameters dialog over a working copy of a plugin template, loaded through a
' SaleEstimates engine instance. The constructor creates the engine and keeps the plugin's name
' and template path, and Initialize must be called after it. Initialize copies the template to a
' temporary file, opens it in the engine, and fills the VAT view, the generalities grid and each
' code format field from the engine's plugin parameters. Dispose closes the engine before it
' deletes the temporary file, because the file cannot be removed while the engine still refers to
' it.
Partial Friend Class frmParameters
    Inherits ObvaNex.Library.frmIOkCancel

#Region "Déclaration des variables privées"
    ''' <summary>
    ''' Path of the template that Initialize copies over the temporary file; set once in the
    ''' constructor.
    ''' </summary>
    Private ReadOnly mTemplateFileName As String
    Private ReadOnly mPluginName As String

    ''' <summary>
    ''' GetTempFileName already creates an empty file at this path when the form is built, so the
    ''' copy in Initialize must overwrite it.
    ''' </summary>
    Private tFileName As String = My.Computer.FileSystem.GetTempFileName()
#End Region

#Region "Constructeur"
    ''' <summary>
    ''' Plugin is only read here, so passing it ByRef changes nothing for the caller; the form stays
    ''' unusable until Initialize has run.
    ''' </summary>
    Public Sub New(ByRef Plugin As DefinePluginProject)

        ' Cet appel est requis par le concepteur.
        InitializeComponent()
        mSale = New ObvaNex.SaleEstimates.SaleEstimates_Class()
        mPluginName = Plugin.Name
        mTemplateFileName = Plugin.TemplateFileName


    End Sub
#End Region

#Region "Destructeur"
    Protected Overrides Sub Dispose(disposing As Boolean)
        ' The engine is closed and released before the temporary file is deleted below; reversing
        ' this order would leave the file held by the engine.
        If Not mSale Is Nothing Then
            mSale.Close()
            mSale.Dispose()
            mSale = Nothing
        End If
        ' A failed deletion is swallowed so that the form still disposes its components and its
        ' base class.
        Try
            'impossible de supprimer un fichier auquel la référence d'objet est dans une instance du moteur.
            If System.IO.File.Exists(tFileName) Then
                System.IO.File.Delete(tFileName)
            End If
        Catch ex As Exception
            'Impossible de supprimer le fichier temporaire
        End Try
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
#End Region

#Region "Procedures/Fonctions Publiques"
    ''' <summary>
    ''' Builds a numeric key from the assembly's major version and today's date and hands it, the
    ''' given product key or dongle serial, and the major, minor and revision numbers to the
    ''' engine's licence check.
    ''' </summary>
    Public Sub HardDongle(ProductKeyOrelseSerialDongle As String)
        Dim HardCodeDongleKey As Integer = 6
        Dim Mai As Integer = System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.Major
        Dim Min As Integer = System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.Minor
        Dim Rev As Integer = System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.Revision

        ' The key depends on the current date, so its value changes from one day to the next.
        HardCodeDongleKey = Mai * (Now.Year * 3)
        HardCodeDongleKey = HardCodeDongleKey + ((Now.Month + 10) * (Now.Day + 55))

        'utilisation de la méthode de gestion de licence dans la dll SaleEstimates.
        mSale.HardDongle(CStr(HardCodeDongleKey), ProductKeyOrelseSerialDongle, Mai, Min, Rev)

    End Sub
    Public Sub Initialize()
        Initialize(False)
    End Sub
    ''' <summary>
    ''' When DontRecopyFile is False, the temporary file is replaced by a fresh copy of the
    ''' template, discarding earlier edits; the public overload always passes False.
    ''' </summary>
    Private Sub Initialize(DontRecopyFile As Boolean)

        ' Layout is suspended while many controls are filled and is resumed at the end, so the
        ' form does not redraw after each assignment.
        Me.SuspendLayout()
        gdDetails.SuspendLayout()
        cvVATS.SuspendLayout()

        If Not DontRecopyFile Then
            System.IO.File.Copy(mTemplateFileName, tFileName, True)
        End If

        ' The engine must be initialised on the temporary copy and opened for template update
        ' before Plugin, Generalities and VATs are read below.
        mSale.Initialize(tFileName, mPluginName)

        mSale.OpenForUpdateTemplate()

        'instance de la class d'affectation des propriétés du plugin via le moteur
        mPlugin = mSale.Plugin.GetPlugin
        'Initialisation des generalities
        Me.gdDetails.Initialize(mSale.Generalities, False)
        'Affectation du moteur pour la prévisualisation des VATs
        Me.cvVATS.SetPreview(New ObvaNex.SaleEstimates.PreviewVAT(mSale))
        cvVATS.Enabled = True
        'Remplissage des données depuis le moteur.
        mSale.VATs.SetToCollectorView(cvVATS)

        ' Each code block follows one pattern: the format text, its separator and the auto-resize
        ' flag come from the parameters named Format…, Delimitation… and AutoResizeFormat…. Tag
        ' keeps the value as loaded. CBool throws if the stored flag is not Boolean or numeric
        ' text.
        txtWorksFormat.Text = mPlugin.GetParameter("FormatCodeWork")
        txtWorksFormat.Tag = txtWorksFormat.Text
        txtWorksFormat.Separator = mPlugin.GetParameter("DelimitationCodeWork")
        txtWorksDelimitation.Text = txtWorksFormat.Separator
        txtWorksDelimitation.Tag = txtWorksDelimitation.Text
        chkWorksAutoResize.Checked = CBool(mPlugin.GetParameter("AutoResizeFormatCodeWork"))

        txtArticlesFormat.Text = mPlugin.GetParameter("FormatCodeArticle")
        txtArticlesFormat.Tag = txtArticlesFormat.Text
        txtArticlesFormat.Separator = mPlugin.GetParameter("DelimitationCodeArticle")
        txtArticlesDelimitation.Text = txtArticlesFormat.Separator
        txtArticlesDelimitation.Tag = txtArticlesDelimitation.Text
        chkArticlesAutoResize.Checked = CBool(mPlugin.GetParameter("AutoResizeFormatCodeArticle"))

        txtBuildFormat.Text = mPlugin.GetParameter("FormatCodeBuildingContract")
        txtBuildFormat.Tag = txtBuildFormat.Text
        txtBuildFormat.Separator = mPlugin.GetParameter("DelimitationCodeBuildingContract")
        txtBuildDelimitation.Text = txtBuildFormat.Separator
        txtBuildDelimitation.Tag = txtBuildDelimitation.Text
        chkBuildAutoResize.Checked = CBool(mPlugin.GetParameter("AutoResizeFormatCodeBuildingContract"))

        txtContractorsFormat.Text = mPlugin.GetParameter("FormatCodeContractor")
        txtContractorsFormat.Tag = txtContractorsFormat.Text
        txtContractorsFormat.Separator = mPlugin.GetParameter("DelimitationCodeContractor")
        txtContractorsDelimitation.Text = txtContractorsFormat.Separator
        txtContractorsDelimitation.Tag = txtContractorsDelimitation.Text
        chkContractorsAutoResize.Checked = CBool(mPlugin.GetParameter("AutoResizeFormatCodeContractor"))

        txtTechFormat.Text = mPlugin.GetParameter("FormatCodeTechnicalSpecification")
        txtTechFormat.Tag = txtTechFormat.Text
        txtTechFormat.Separator = mPlugin.GetParameter("DelimitationCodeTechnicalSpecification")
        txtTechDelimitation.Text = txtTechFormat.Separator
        txtTechDelimitation.Tag = txtTechDelimitation.Text
        chkTechAutoResize.Checked = CBool(mPlugin.GetParameter("AutoResizeFormatCodeTechnicalSpecification"))

        txtQuantitiesFormat.Text = mPlugin.GetParameter("FormatCodeQuantity")
        txtQuantitiesFormat.Tag = txtQuantitiesFormat.Text
        txtQuantitiesFormat.Separator = mPlugin.GetParameter("DelimitationCodeQuantity")
        txtQuantitiesDelimitation.Text = txtQuantitiesFormat.Separator
        txtQuantitiesDelimitation.Tag = txtQuantitiesDelimitation.Text
        chkQuantitiesAutoResize.Checked = CBool(mPlugin.GetParameter("AutoResizeFormatCodeQuantity"))

        txtLocationsFormat.Text = mPlugin.GetParameter("FormatCodeLocation")
        txtLocationsFormat.Tag = txtLocationsFormat.Text
        txtLocationsFormat.Separator = mPlugin.GetParameter("DelimitationCodeLocation")
        txtLocationsDelimitation.Text = txtLocationsFormat.Separator
        txtLocationsDelimitation.Tag = txtLocationsDelimitation.Text
        chkLocationsAutoResize.Checked = CBool(mPlugin.GetParameter("AutoResizeFormatCodeLocation"))

        txtUserFormat.Text = mPlugin.GetParameter("FormatCodeUserParameters")
        txtUserFormat.Tag = txtUserFormat.Text
        txtUserFormat.Separator = mPlugin.GetParameter("DelimitationCodeUserParameters")
        txtUserDelimitation.Text = txtUserFormat.Separator
        txtUserDelimitation.Tag = txtUserDelimitation.Text
        chkUserAutoResize.Checked = CBool(mPlugin.GetParameter("AutoResizeFormatCodeUserParameters"))

        numArroundPrice.Value = mPlugin.ArroundPrice
        numArroundQuantity.Value = mPlugin.ArroundQuantity
        numArroundRate.Value = mPlugin.ArroundRate
        txtSymbolePrice.Text = mPlugin.SymbolePrice

        cvVATS.ResumeLayout(False)
        gdDetails.ResumeLayout(False)
        Me.ResumeLayout(False)
        ' Runs the selection handler for the node already selected, after the VAT view has been
        ' filled and layout has resumed.
        Me.cvVATS.OnSelectedNode_Changed(Me.cvVATS.SelectedNode)

    End Sub

#End Region

End Class
