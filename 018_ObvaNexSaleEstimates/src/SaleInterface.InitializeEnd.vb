' Finishes setting up the sale-estimate control and saves its toolbar layout when it is disposed.
' InitializeEndAsynchInvoked suspends layout, wires drag names, context menus and preview objects
' onto the collector views, then binds each section of mSaleEstimates that is not Nothing to its
' view. The first bound section becomes ToolChecked, and it is the only one that does. Dispose
' writes the toolbar render style and docking positions under the current user's registry key, to
' be read back by code elsewhere. The interface members expose the control to its host, and every
' section button switches ToolChecked on both Click and DragEnter.
Option Explicit On

Imports ObvaNex.Library
Imports ObvaNex.Materials
Imports Microsoft.Win32

Partial Public Class SaleInterface
    Inherits System.Windows.Forms.UserControl

    Implements SaleInterface._SaleInterface

#Region "-Declaration-"

#End Region

#Region "-Methods-"

    ''' <summary>
    ''' Initiailise les contrôles, Events, ..
    ''' Prépare les previews
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub InitializeEndAsynchInvoked()

        ' Records whether a section has already claimed ToolChecked. Only the first non-Nothing
        ' section, in the order checked below, sets it. If it is still False at the end, the
        ' actions toolbar is disabled.
        Dim flgDefault As Boolean = False

        ' The toolbars and detail grid are redrawn, and gdDetails is raised to the top of the
        ' z-order, before any layout is suspended.
        Me.tsMain.Refresh()
        Me.tsActions.Refresh()
        Me.gdDetails.BringToFront()
        Me.gdDetails.Refresh()
        Me.tsBottom.Refresh()

        ' Layout is suspended on the control, the grid and all nine collector views so that the
        ' many property changes below do not each trigger a layout pass. Every call here is paired
        ' with a ResumeLayout(False) near the end of the method, so the pairs must stay matched
        ' when a view is added or removed.
        Me.SuspendLayout()
        Me.gdDetails.SuspendLayout()
        Me.cvVATS.SuspendLayout()
        Me.cvDimensions.SuspendLayout()
        Me.cvContractors.SuspendLayout()
        Me.cvTechnicalSpecification.SuspendLayout()
        Me.cvBuildingContract.SuspendLayout()
        Me.cvArticles.SuspendLayout()
        Me.cvEstimatedSpecs.SuspendLayout()
        Me.cvLocations.SuspendLayout()
        Me.cvQuantitative.SuspendLayout()

        '--------------------
        '-ÉLÉMENTS ACTIFS...-
        '--------------------

        Me.btGenerality.AllowDrop = True
        ' All ten section buttons take AllowDrop, because WinForms raises DragEnter only on
        ' controls that allow drops, and the DragEnter handlers at the end rely on it.
        Me.btQuantitative.AllowDrop = True
        Me.btLocations.AllowDrop = True
        Me.btEstimatedSpecs.AllowDrop = True
        Me.btArticles.AllowDrop = True
        Me.btBuildingContract.AllowDrop = True
        Me.btTechnicalSpecification.AllowDrop = True
        Me.btContractors.AllowDrop = True
        Me.btDimensions.AllowDrop = True
        Me.btVATs.AllowDrop = True

        '-------------------------------
        '-DEFINITION DES DRAG NAMES...-
        '-------------------------------

        Me.cvQuantitative.DragName = Me.mSaleEstimates.Plugin.Name & "-" & _
                                                         CStr(Me.mSaleEstimates.Plugin.VersionLibrary) & _
                                                         "-SaleEstimate.Quantitative" & vbTab & vbTab & _
                                                         Me.mSaleEstimates.Plugin.FileName

        ' Each drag name follows one pattern: plugin Name, "-", VersionLibrary,
        ' "-SaleEstimate.<section>", a tab and the plugin FileName. For example, Name "P",
        ' VersionLibrary 2 and FileName "f.dll" give "P-2-SaleEstimate.Locations<TAB>f.dll". The
        ' Quantitative name above and the UserParameters name below put two tabs before the file
        ' name.
        Me.cvLocations.DragName = Me.mSaleEstimates.Plugin.Name & "-" & _
                                                      CStr(Me.mSaleEstimates.Plugin.VersionLibrary) & _
                                                      "-SaleEstimate.Locations" & vbTab & _
                                                      Me.mSaleEstimates.Plugin.FileName

        Me.cvEstimatedSpecs.DragName = Me.mSaleEstimates.Plugin.Name & "-" & _
                                                          CStr(Me.mSaleEstimates.Plugin.VersionLibrary) & _
                                                          "-SaleEstimate.EstimatedSpecification" & vbTab & _
                                                          Me.mSaleEstimates.Plugin.FileName

        Me.cvArticles.DragName = Me.mSaleEstimates.Plugin.Name & "-" & _
                                                 CStr(Me.mSaleEstimates.Plugin.VersionLibrary) & _
                                                 "-SaleEstimate.Articles" & vbTab & _
                                                 Me.mSaleEstimates.Plugin.FileName

        Me.cvBuildingContract.DragName = Me.mSaleEstimates.Plugin.Name & "-" & _
                                                         CStr(Me.mSaleEstimates.Plugin.VersionLibrary) & _
                                                         "-SaleEstimate.BuildingContract" & vbTab & _
                                                         Me.mSaleEstimates.Plugin.FileName

        Me.cvTechnicalSpecification.DragName = Me.mSaleEstimates.Plugin.Name & "-" & _
                                                               CStr(Me.mSaleEstimates.Plugin.VersionLibrary) & _
                                                               "-SaleEstimate.TechnicalSpecification" & vbTab & _
                                                               Me.mSaleEstimates.Plugin.FileName

        Me.cvContractors.DragName = Me.mSaleEstimates.Plugin.Name & "-" & _
                                                    CStr(Me.mSaleEstimates.Plugin.VersionLibrary) & _
                                                    "-SaleEstimate.Contractors" & vbTab & _
                                                    Me.mSaleEstimates.Plugin.FileName

        Me.cvDimensions.DragName = Me.mSaleEstimates.Plugin.Name & "-" & _
                                                   CStr(Me.mSaleEstimates.Plugin.VersionLibrary) & _
                                                   "-SaleEstimate.Dimensions" & vbTab & _
                                                   Me.mSaleEstimates.Plugin.FileName

        Me.cvVATS.DragName = Me.mSaleEstimates.Plugin.Name & "-" & _
                                             CStr(Me.mSaleEstimates.Plugin.VersionLibrary) & _
                                             "-SaleEstimate.VATS" & vbTab & _
                                             Me.mSaleEstimates.Plugin.FileName

        ' The user-parameter tree inside the details grid gets a drag name built the same way as
        ' the collector views.
        Me.gdDetails.TreeUserParameters.DragName = Me.mSaleEstimates.Plugin.Name & "-" & _
                                                   CStr(Me.mSaleEstimates.Plugin.VersionLibrary) & _
                                                   "-SaleEstimate.UserParameters" & vbTab & vbTab & _
                                                   Me.mSaleEstimates.Plugin.FileName

        '------------------------------
        '-GESTION DES MENUS CONTEXTE...-
        '------------------------------

        Me.mnuEstimatedSpecsAddBottomWork.Enabled = (Not Me.mMaterials Is Nothing AndAlso Not Me.mMaterials.Works Is Nothing)
        ' Each add-from-library menu item is enabled only when mMaterials exists and its matching
        ' library (Works, Articles, BuildingContract, TechnicalSpecifications or Contractors) is
        ' not Nothing. The "Bottom" and "Under" variants of a menu always share one condition.
        Me.mnuEstimatedSpecsAddBottomArticle.Enabled = (Not Me.mMaterials Is Nothing AndAlso Not Me.mMaterials.Articles Is Nothing)
        Me.mnuEstimatedSpecsAddUnderWork.Enabled = (Not Me.mMaterials Is Nothing AndAlso Not Me.mMaterials.Works Is Nothing)
        Me.mnuEstimatedSpecsAddUnderArticle.Enabled = (Not Me.mMaterials Is Nothing AndAlso Not Me.mMaterials.Articles Is Nothing)
        Me.mnuArticleAddBottomArticle.Enabled = (Not Me.mMaterials Is Nothing AndAlso Not Me.mMaterials.Articles Is Nothing)
        Me.mnuArticleAddUnderArticle.Enabled = (Not Me.mMaterials Is Nothing AndAlso Not Me.mMaterials.Articles Is Nothing)
        Me.mnuBuildingContractAddBottomLibrary.Enabled = (Not Me.mMaterials Is Nothing AndAlso Not Me.mMaterials.BuildingContract Is Nothing)
        Me.mnuBuildingContractAddUnderLibrary.Enabled = (Not Me.mMaterials Is Nothing AndAlso Not Me.mMaterials.BuildingContract Is Nothing)
        Me.mnuTechnicalSpecificationAddBottomLibrary.Enabled = (Not Me.mMaterials Is Nothing AndAlso Not Me.mMaterials.TechnicalSpecifications Is Nothing)
        Me.mnuTechnicalSpecificationAddUnderLibrary.Enabled = (Not Me.mMaterials Is Nothing AndAlso Not Me.mMaterials.TechnicalSpecifications Is Nothing)
        Me.mnuContractAddBottomLibrary.Enabled = (Not Me.mMaterials Is Nothing AndAlso Not Me.mMaterials.Contractors Is Nothing)
        Me.mnuContractAddUnderLibrary.Enabled = (Not Me.mMaterials Is Nothing AndAlso Not Me.mMaterials.Contractors Is Nothing)

        '-------------------------
        '-BUILDING DES PREVIEWS-
        '-------------------------
        Dim pMagEstimate As New PreviewEstimate(Me.mSaleEstimates)
        ' Each preview's Modify events are routed to this control's dShow handlers, so an estimate
        ' preview can open the related article, work, quantity or location. Every preview is built
        ' on the same mSaleEstimates instance.
        AddHandler pMagEstimate.ModifyArticle, AddressOf dShowArticle
        AddHandler pMagEstimate.ModifyWork, AddressOf dShowEstimatedSpecification
        AddHandler pMagEstimate.ModifyQuantity, AddressOf dShowQuantity
        AddHandler pMagEstimate.ModifyLocation, AddressOf dShowLocation
        Dim pMagArticle As New PreviewArticle(Me.mSaleEstimates)
        AddHandler pMagArticle.ModifyWork, AddressOf dShowEstimatedSpecification
        Dim pMagQuantity As New PreviewQuantity(Me.mSaleEstimates)
        AddHandler pMagQuantity.ModifyWork, AddressOf dShowEstimatedSpecification
        AddHandler pMagQuantity.ModifyLocation, AddressOf dShowLocation
        Dim pMagLocation As New PreviewLocation(Me.mSaleEstimates)
        AddHandler pMagLocation.ModifyWork, AddressOf dShowEstimatedSpecification
        AddHandler pMagLocation.ModifyQuantity, AddressOf dShowQuantity

        ' Only the quantity, location, estimate and article previews carry event handlers. The
        ' remaining five previews are created inline with none attached.
        Me.cvQuantitative.SetPreview(pMagQuantity)
        Me.cvLocations.SetPreview(pMagLocation)
        Me.cvEstimatedSpecs.SetPreview(pMagEstimate)
        Me.cvArticles.SetPreview(pMagArticle)
        Me.cvBuildingContract.SetPreview(New PreviewBuildContract(Me.mSaleEstimates))
        Me.cvTechnicalSpecification.SetPreview(New PreviewTechnicalSpecification(Me.mSaleEstimates))
        Me.cvContractors.SetPreview(New PreviewContractor(Me.mSaleEstimates))
        Me.cvDimensions.SetPreview(New PreviewDimension(Me.mSaleEstimates))
        Me.cvVATS.SetPreview(New PreviewVAT(Me.mSaleEstimates))

        '--------------------------------
        '-DEFINITION DES ACCES DIRECTS...
        '--------------------------------

        Dim objGenerals As GeneralitiesDefinition

        ' Generalities is checked first and sets ToolChecked without testing flgDefault. When
        ' present, it therefore always becomes the initial section. The grid is initialized with
        ' the generalities object and True.
        If Not Me.mSaleEstimates.Generalities Is Nothing Then
            Me.gdDetails.Enabled = True
            Me.btGenerality.Enabled = True
            objGenerals = Me.mSaleEstimates.Generalities
            Me.gdDetails.Initialize(objGenerals, True)
            flgDefault = True
            Me.ToolChecked = TableOfSaleEstimates.Name.Generals
        End If

        ' Every section block below follows one pattern: enable the view and its button, push the
        ' section's data into the view, then claim ToolChecked only if no earlier section did. For
        ' example, with Generalities and EstimatedSpecifications both Nothing but Quantitative
        ' present, ToolChecked ends as Quantitative, and later sections such as Locations only get
        ' bound.
        If Not Me.mSaleEstimates.EstimatedSpecifications Is Nothing Then
            Me.cvEstimatedSpecs.Enabled = True
            Me.btEstimatedSpecs.Enabled = True
            Me.mSaleEstimates.EstimatedSpecifications.SetToCollectorView(Me.cvEstimatedSpecs)
            If flgDefault = False Then
                flgDefault = True
                Me.ToolChecked = TableOfSaleEstimates.Name.EstimatedSpecifications
            End If
        End If

        ' Quantitative comes second in the fallback order, after EstimatedSpecifications.
        If Not Me.mSaleEstimates.Quantitative Is Nothing Then
            Me.cvQuantitative.Enabled = True
            Me.btQuantitative.Enabled = True
            Me.mSaleEstimates.Quantitative.SetToCollectorView(Me.cvQuantitative)
            If flgDefault = False Then
                flgDefault = True
                Me.ToolChecked = TableOfSaleEstimates.Name.Quantitative
            End If
        End If

        If Not Me.mSaleEstimates.Locations Is Nothing Then
            Me.cvLocations.Enabled = True
            Me.btLocations.Enabled = True
            Me.mSaleEstimates.Locations.SetToCollectorView(Me.cvLocations)
            If flgDefault = False Then
                flgDefault = True
                Me.ToolChecked = TableOfSaleEstimates.Name.Locations
            End If
        End If

        If Not Me.mSaleEstimates.Articles Is Nothing Then
            Me.cvArticles.Enabled = True
            Me.btArticles.Enabled = True
            Me.mSaleEstimates.Articles.SetToCollectorView(Me.cvArticles)
            If flgDefault = False Then
                flgDefault = True
                Me.ToolChecked = TableOfSaleEstimates.Name.Articles
            End If
        End If

        If Not Me.mSaleEstimates.BuildingContract Is Nothing Then
            Me.cvBuildingContract.Enabled = True
            Me.btBuildingContract.Enabled = True
            ' BuildingContract is pushed with SetCompletToCollectorView, while every other section
            ' uses SetToCollectorView.
            Me.mSaleEstimates.BuildingContract.SetCompletToCollectorView(Me.cvBuildingContract)
            If flgDefault = False Then
                flgDefault = True
                Me.ToolChecked = TableOfSaleEstimates.Name.BuildingContract
            End If
        End If

        If Not Me.mSaleEstimates.TechnicalSpecifications Is Nothing Then
            Me.cvTechnicalSpecification.Enabled = True
            Me.btTechnicalSpecification.Enabled = True
            Me.mSaleEstimates.TechnicalSpecifications.SetToCollectorView(Me.cvTechnicalSpecification)
            If flgDefault = False Then
                flgDefault = True
                Me.ToolChecked = TableOfSaleEstimates.Name.TechnicalSpecifications
            End If
        End If

        If Not Me.mSaleEstimates.Contractors Is Nothing Then
            Me.cvContractors.Enabled = True
            Me.btContractors.Enabled = True
            Me.mSaleEstimates.Contractors.SetToCollectorView(Me.cvContractors)
            If flgDefault = False Then
                flgDefault = True
                Me.ToolChecked = TableOfSaleEstimates.Name.Contractors
            End If
        End If

        If Not Me.mSaleEstimates.Dimensions Is Nothing Then
            Me.cvDimensions.Enabled = True
            Me.btDimensions.Enabled = True
            Me.mSaleEstimates.Dimensions.SetToCollectorView(Me.cvDimensions)
            If flgDefault = False Then
                flgDefault = True
                Me.ToolChecked = TableOfSaleEstimates.Name.Dimensions
            End If
        End If

        ' VAT is last in the fallback order, so it becomes the initial section only when every
        ' other section is Nothing.
        If Not Me.mSaleEstimates.VATs Is Nothing Then
            Me.cvVATS.Enabled = True
            Me.btVATs.Enabled = True
            Me.mSaleEstimates.VATs.SetToCollectorView(Me.cvVATS)
            If flgDefault = False Then
                flgDefault = True
                Me.ToolChecked = TableOfSaleEstimates.Name.VAT
            End If
        End If

        'AUCUN ÉLÉMENTS PAR DÉFAUT...

        If Not flgDefault Then
            ' No section exists, so the actions toolbar is disabled. Views and buttons are only
            ' ever set to Enabled = True in this method, so a missing section keeps whatever state
            ' the designer gave it.
            Me.tsActions.Enabled = False
        End If

        ' ResumeLayout(False) lifts each suspension without forcing an immediate layout pass. The
        ' views are resumed first, then the grid, then the control itself.
        Me.cvQuantitative.ResumeLayout(False)
        Me.cvLocations.ResumeLayout(False)
        Me.cvEstimatedSpecs.ResumeLayout(False)
        Me.cvArticles.ResumeLayout(False)
        Me.cvBuildingContract.ResumeLayout(False)
        Me.cvTechnicalSpecification.ResumeLayout(False)
        Me.cvContractors.ResumeLayout(False)
        Me.cvDimensions.ResumeLayout(False)
        Me.cvVATS.ResumeLayout(False)
        Me.gdDetails.ResumeLayout(False)
        Me.ResumeLayout(False)

        ' The PDF and generation menus are built only after the sections are bound and layout is
        ' resumed.
        Me.Menu_CreatePDF()

        Me.Menu_CreateGenerates()

    End Sub

    ''' <summary>
    ''' Clear all
    ''' </summary>
    ''' <param name="disposing"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' Registry and toolbar state are touched only on an explicit Dispose, not during
            ' finalization, when the child controls may already be gone.
            If disposing Then 'true from .Dispose()
                '-SAVE DES TOOLBARS STYLES-
                Dim regKey As RegistryKey

                ' The key under HKEY_CURRENT_USER is opened for writing and created when missing.
                ' Values are written only if one of the two calls returns a key.
                regKey = My.Computer.Registry.CurrentUser.OpenSubKey(SaleEstimates_Class.RegKey, True)

                If regKey Is Nothing Then
                    regKey = My.Computer.Registry.CurrentUser.CreateSubKey(SaleEstimates_Class.RegKey)
                End If

                If Not regKey Is Nothing Then

                    ' A Custom render mode stores only the style flag 1. Docking positions are
                    ' saved only for the other render modes, with the flag set to 0.
                    If Me.tsMain.RenderMode = System.Windows.Forms.ToolStripRenderMode.Custom Then
                        regKey.SetValue(Me.Name & "_STYLE_APC", 1)
                    Else
                        regKey.SetValue(Me.Name & "_STYLE_APC", 0)
                        ' Each entry is "panel,left,top". The panel code is 1 for the bottom
                        ' panel, 2 for the right panel, 3 for the top panel and 0 for any other
                        ' parent.
                        Dim tName() As String = {"0", CStr(Me.tsMain.Left), CStr(Me.tsMain.Top)}
                        If Me.tsMain.Parent Is Me.tscContainer.BottomToolStripPanel Then
                            tName(0) = "1"
                        ElseIf Me.tsMain.Parent Is Me.tscContainer.RightToolStripPanel Then
                            tName(0) = "2"
                        ElseIf Me.tsMain.Parent Is Me.tscContainer.TopToolStripPanel Then
                            tName(0) = "3"
                        Else
                            tName(0) = "0"
                        End If
                        ' For example, tsMain docked in the top panel at Left 3 and Top 0 is
                        ' stored as "3,3,0" under the control's Name followed by "_MAINTOOL".
                        regKey.SetValue(Me.Name & "_MAINTOOL", Join(tName, ","))
                        ' The array is reused for tsActions with the same encoding and stored
                        ' under the "_SUBTOOL" suffix.
                        tName = {"0", CStr(Me.tsActions.Left), CStr(Me.tsActions.Top)}
                        If Me.tsActions.Parent Is Me.tscContainer.BottomToolStripPanel Then
                            tName(0) = "1"
                        ElseIf Me.tsActions.Parent Is Me.tscContainer.RightToolStripPanel Then
                            tName(0) = "2"
                        ElseIf Me.tsActions.Parent Is Me.tscContainer.TopToolStripPanel Then
                            tName(0) = "3"
                        Else
                            tName(0) = "0"
                        End If
                        regKey.SetValue(Me.Name & "_SUBTOOL", Join(tName, ","))
                    End If

                End If

                regKey.Close()
                regKey = Nothing

                ' The designer component container is disposed after the registry work, still only
                ' on the explicit path.
                If Not components Is Nothing Then
                    components.Dispose()
                End If
            End If
        Finally
            ' Placed in Finally so the base UserControl is disposed even when the registry writes
            ' throw.
            MyBase.Dispose(disposing)
        End Try
    End Sub

#End Region

#Region "IMPLEMENTS"

#Region "PROPERTIES"

    ''' <summary>
    ''' Read-only access for the host to the estimates object that all views and previews were built
    ''' from.
    ''' </summary>
    Public ReadOnly Property SaleEstimates() As SaleEstimates_Class Implements _SaleInterface.SaleEstimates
        Get
            Return Me.mSaleEstimates
        End Get
    End Property

    Public Overloads Property BorderStyle() As System.Windows.Forms.BorderStyle Implements _SaleInterface.BorderStyle
        Get
            Return MyBase.BorderStyle
        End Get
        Set(ByVal Value As System.Windows.Forms.BorderStyle)
            ' The control is invalidated after the border changes so that it repaints with the new
            ' border.
            MyBase.BorderStyle = Value
            Me.Invalidate()
        End Set
    End Property

    Public Overloads Property Visible() As Boolean Implements _SaleInterface.Visible
        Get
            Return MyBase.Visible
        End Get
        Set(ByVal Value As Boolean)
            ' Passes straight through to the base property. It exists so the host can set
            ' visibility through the interface.
            MyBase.Visible = Value
        End Set
    End Property

#End Region

#Region "FUNCTIONS"

    Public Function GetHandle() As Integer Implements _SaleInterface.GetHandle
        ' Converts the window handle to a 32-bit integer for the interface. Reading Handle creates
        ' the window if it does not exist yet.
        Return Me.Handle.ToInt32()
    End Function

#End Region

#Region "SUBS"

    ''' <summary>
    ''' Shadows the base MoveTo and applies position first, then size, in a single call from the
    ''' host.
    ''' </summary>
    Public Shadows Sub MoveTo(ByVal X As Integer, ByVal Y As Integer, ByVal Width As Integer, ByVal Height As Integer) Implements _SaleInterface.MoveTo
        Me.Top = Y
        Me.Left = X
        Me.Width = Width
        Me.Height = Height
    End Sub

    Public Function ToObject() As Object Implements _SaleInterface.ToObject
        ' Returns the control itself, so a host holding only the interface can reach the
        ' UserControl.
        Return Me
    End Function

#End Region

#End Region

#Region "-Drag Enter-"

    ''' <summary>
    ''' Every section button has a Click/DragEnter pair that sets the same ToolChecked value, so
    ''' clicking a button and dragging over it switch sections identically.
    ''' </summary>
    Private Sub btGenerality_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btGenerality.Click
        Me.ToolChecked = TableOfSaleEstimates.Name.Generals
    End Sub

    ''' <summary>
    ''' Fires while something is dragged over the button, switching sections mid-drag. This needs
    ''' the AllowDrop setting made during initialization.
    ''' </summary>
    Private Sub btGenerality_DragEnter(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles btGenerality.DragEnter
        Me.ToolChecked = TableOfSaleEstimates.Name.Generals
    End Sub

    Private Sub btQuantitative_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btQuantitative.Click
        Me.ToolChecked = TableOfSaleEstimates.Name.Quantitative
    End Sub

    Private Sub btQuantitative_DragEnter(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles btQuantitative.DragEnter
        Me.ToolChecked = TableOfSaleEstimates.Name.Quantitative
    End Sub

    Private Sub btLocations_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btLocations.Click
        Me.ToolChecked = TableOfSaleEstimates.Name.Locations
    End Sub

    Private Sub btLocations_DragEnter(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles btLocations.DragEnter
        Me.ToolChecked = TableOfSaleEstimates.Name.Locations
    End Sub

    Private Sub btEstimatedSpecs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btEstimatedSpecs.Click
        Me.ToolChecked = TableOfSaleEstimates.Name.EstimatedSpecifications
    End Sub

    Private Sub btEstimatedSpecs_DragEnter(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles btEstimatedSpecs.DragEnter
        Me.ToolChecked = TableOfSaleEstimates.Name.EstimatedSpecifications
    End Sub

    Private Sub btArticles_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btArticles.Click
        Me.ToolChecked = TableOfSaleEstimates.Name.Articles
    End Sub

    Private Sub btArticles_DragEnter(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles btArticles.DragEnter
        Me.ToolChecked = TableOfSaleEstimates.Name.Articles
    End Sub

    ''' <summary>
    ''' BuildingContract, like every other section, is selected here by name even when its section
    ''' was never bound.
    ''' </summary>
    Private Sub btBuildingContract_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btBuildingContract.Click
        Me.ToolChecked = TableOfSaleEstimates.Name.BuildingContract
    End Sub

    Private Sub btBuildingContract_DragEnter(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles btBuildingContract.DragEnter
        Me.ToolChecked = TableOfSaleEstimates.Name.BuildingContract
    End Sub

    Private Sub btTechnicalSpecification_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btTechnicalSpecification.Click
        Me.ToolChecked = TableOfSaleEstimates.Name.TechnicalSpecifications
    End Sub

    Private Sub btTechnicalSpecification_DragEnter(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles btTechnicalSpecification.DragEnter
        Me.ToolChecked = TableOfSaleEstimates.Name.TechnicalSpecifications
    End Sub

    Private Sub btContractors_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btContractors.Click
        Me.ToolChecked = TableOfSaleEstimates.Name.Contractors
    End Sub

    Private Sub btContractors_DragEnter(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles btContractors.DragEnter
        Me.ToolChecked = TableOfSaleEstimates.Name.Contractors
    End Sub

    Private Sub btDimensions_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btDimensions.Click
        Me.ToolChecked = TableOfSaleEstimates.Name.Dimensions
    End Sub

    Private Sub btDimensions_DragEnter(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles btDimensions.DragEnter
        Me.ToolChecked = TableOfSaleEstimates.Name.Dimensions
    End Sub

    Private Sub btVATs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btVATs.Click
        Me.ToolChecked = TableOfSaleEstimates.Name.VAT
    End Sub

    ''' <summary>
    ''' Maps the VATs button to TableOfSaleEstimates.Name.VAT, the same value the initialization
    ''' uses as the last fallback.
    ''' </summary>
    Private Sub btVATs_DragEnter(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles btVATs.DragEnter
        Me.ToolChecked = TableOfSaleEstimates.Name.VAT
    End Sub

#End Region

End Class
