' Sets up a user control that groups project, client, price and charge fields once the designer
' code has created them. The constructor fills two price grids with fixed title rows taken from
' label captions and bolds their total column headers. It also places each city list just above
' its postal code box so it spans the postal code and city boxes. It then passes the four table
' layouts to AddSubControl and routes the focus of four input controls to one FocusChanged
' handler, all between SuspendLayout and ResumeLayout.
Imports ObvaNex.Materials
Imports ObvaNex.Library

Partial Public Class GeneralitiesDetail
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' WithEvents lets methods of this control attach to these fields through Handles clauses.
    ''' </summary>
    Friend WithEvents txtClientVATNumber As System.Windows.Forms.TextBox
    Friend WithEvents txtClientPostalCode As System.Windows.Forms.TextBox
    Friend WithEvents txtClientCity As System.Windows.Forms.TextBox
    Friend WithEvents lblMobile As System.Windows.Forms.Label
    Friend WithEvents lblClientFax As System.Windows.Forms.Label
    Friend WithEvents lblClientWebSite As System.Windows.Forms.Label
    Friend WithEvents txtClientFax As System.Windows.Forms.TextBox
    Friend WithEvents lblClientVATNumber As System.Windows.Forms.Label
    Friend WithEvents lblPhone As System.Windows.Forms.Label
    Friend WithEvents txtClientPhone As System.Windows.Forms.TextBox
    Friend WithEvents txtClientMobile As System.Windows.Forms.TextBox
    Friend WithEvents btClientAddStates As System.Windows.Forms.Button
    Friend WithEvents btClientAddCountries As System.Windows.Forms.Button
    Friend WithEvents lblClientEmail As System.Windows.Forms.Label
    Friend WithEvents txtClientWebSite As System.Windows.Forms.TextBox
    Friend WithEvents cmbClientCountry As ObvaNex.Library.ComboListItemsParams
    Friend WithEvents cmbClientState As ObvaNex.Library.ComboListItemsParams
    Friend WithEvents txtClientEmail As System.Windows.Forms.TextBox
    Friend WithEvents lblClientPostalCodeCity As System.Windows.Forms.Label
    Friend WithEvents lblClientState As System.Windows.Forms.Label
    Friend WithEvents lblClientCountry As System.Windows.Forms.Label
    ''' <summary>
    ''' Only gvbcTotal and gvesTotal are touched in the constructor, where their header cells get a
    ''' bold font.
    ''' </summary>
    Friend WithEvents gvbcTitle As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents gvbcTotal As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents gvesTitle As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents gvesTotal As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents tlpProject As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents tlpClient As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents tlpPrices As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents tlpCharges As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents pnLabelForTranslate As System.Windows.Forms.Panel
    ''' <summary>
    ''' These labels' Text supplies the first-column titles of the price grid rows in the
    ''' constructor, so changing a caption changes the matching row title.
    ''' </summary>
    Friend WithEvents lblPricesEstimateTotalCost As System.Windows.Forms.Label
    Friend WithEvents lblPricesBCTotalTTCReserved As System.Windows.Forms.Label
    Friend WithEvents lblPricesBCTotalTTC As System.Windows.Forms.Label
    Friend WithEvents lblPricesBCTotal As System.Windows.Forms.Label
    Friend WithEvents lblPricesBCTotalProduct As System.Windows.Forms.Label
    Friend WithEvents lblPricesBCTotalEntreprise As System.Windows.Forms.Label
    Friend WithEvents lblPricesEstimateTotalTTC As System.Windows.Forms.Label
    Friend WithEvents lblPricesEstimateTotal As System.Windows.Forms.Label
    Friend WithEvents btAddCity As System.Windows.Forms.Button
    ''' <summary>
    ''' The constructor moves and resizes both city lists relative to the postal code and city text
    ''' boxes, replacing the position set by the designer.
    ''' </summary>
    Friend WithEvents cmbCities As ObvaNex.Library.ListCitiesBox
    Friend WithEvents cmbClientCities As ObvaNex.Library.ListCitiesBox
    Friend WithEvents txtPostalCode As System.Windows.Forms.TextBox
    Friend WithEvents txtCity As System.Windows.Forms.TextBox
    Friend WithEvents btClientAddCities As System.Windows.Forms.Button
    Friend WithEvents tbUserParameters As System.Windows.Forms.TabPage
    Friend WithEvents txtClientInterlocutor As System.Windows.Forms.TextBox
    Friend WithEvents cmbClientCivility As System.Windows.Forms.ComboBox
    Friend WithEvents btClientAddCivilities As System.Windows.Forms.Button
    Friend WithEvents lblClientInterlocutor As System.Windows.Forms.Label
    Friend WithEvents TreeUserParameters As ObvaNex.Library.TreeView

    ''' <summary>
    ''' Callers subscribe with AddHandler or Handles; the constructor does not raise either event.
    ''' </summary>
    Public Event UserParameters_SelectedNode_Changed As UserParameters_SelectedNode_ChangedEventHandler
    Public Event UserParameters_Selections_Changed As UserParameters_Selections_ChangedEventHandler

    Public Sub New()

        InitializeComponent()
        ' Layout is suspended only after InitializeComponent, so the docking, row and position
        ' changes below are applied as one batch.
        Me.SuspendLayout()

        ' Fill docking makes the project and client tables take the whole client area of their
        ' containers.
        Me.tlpProject.Dock = DockStyle.Fill
        Me.tlpClient.Dock = DockStyle.Fill

        ' Rows.Add returns the index of the new row, which is used to set its first cell; three
        ' rows are appended in the order of the three estimate labels.
        Dim ind As Integer = Me.gvPricesEstimatedSpecifications.Rows.Add()
        Me.gvPricesEstimatedSpecifications.Rows.Item(ind).Cells(0).Value = Me.lblPricesEstimateTotalCost.Text
        ind = Me.gvPricesEstimatedSpecifications.Rows.Add()
        Me.gvPricesEstimatedSpecifications.Rows.Item(ind).Cells(0).Value = Me.lblPricesEstimateTotal.Text
        ind = Me.gvPricesEstimatedSpecifications.Rows.Add()
        Me.gvPricesEstimatedSpecifications.Rows.Item(ind).Cells(0).Value = Me.lblPricesEstimateTotalTTC.Text
        ' The bold font is built from the control's own font, so family and size follow it.
        Me.gvesTotal.HeaderCell.Style.Font = New Font(Me.Font, FontStyle.Bold)

        ' Five building contract rows are appended, again in label order, each titled in column 0.
        ind = Me.gvPricesBuildingContract.Rows.Add()
        Me.gvPricesBuildingContract.Rows.Item(ind).Cells(0).Value = Me.lblPricesBCTotalEntreprise.Text
        ind = Me.gvPricesBuildingContract.Rows.Add()
        Me.gvPricesBuildingContract.Rows.Item(ind).Cells(0).Value = Me.lblPricesBCTotalProduct.Text
        ind = Me.gvPricesBuildingContract.Rows.Add()
        Me.gvPricesBuildingContract.Rows.Item(ind).Cells(0).Value = Me.lblPricesBCTotal.Text
        ind = Me.gvPricesBuildingContract.Rows.Add()
        Me.gvPricesBuildingContract.Rows.Item(ind).Cells(0).Value = Me.lblPricesBCTotalTTC.Text
        ind = Me.gvPricesBuildingContract.Rows.Add()
        Me.gvPricesBuildingContract.Rows.Item(ind).Cells(0).Value = Me.lblPricesBCTotalTTCReserved.Text
        Me.gvbcTotal.HeaderCell.Style.Font = New Font(Me.Font, FontStyle.Bold)

        ' ''Position and anchor off ComboBox
        Me.cmbCities.Top = Me.txtPostalCode.Top - Me.cmbCities.Height - 2
        ' With the line above, the list sits 2 pixels above the postal code box: a box Top of 100
        ' and list Height of 21 give Top 77. Its width runs from the postal code box's left edge
        ' to the city box's right edge, e.g. 180 + 120 - 80 = 220.
        Me.cmbCities.Left = Me.txtPostalCode.Left
        Me.cmbCities.Width = Me.txtCity.Left + Me.txtCity.Width - Me.txtPostalCode.Left
        ' Anchoring to bottom, left and right keeps the gap to the parent's bottom edge fixed and
        ' stretches the width as the parent resizes.
        Me.cmbCities.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        ' Same placement rule for the client city list, measured against the client postal code
        ' and city boxes.
        Me.cmbClientCities.Top = Me.txtClientPostalCode.Top - Me.cmbClientCities.Height - 2
        Me.cmbClientCities.Left = Me.txtClientPostalCode.Left
        Me.cmbClientCities.Width = Me.txtClientCity.Left + Me.txtClientCity.Width - Me.txtClientPostalCode.Left
        Me.cmbClientCities.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        ' Add any initialization after the InitializeComponent() call.

        ' messages TranslatorScript ""
        Me.AddSubControl(Me.tlpProject) ' "TranslatorScript"
        ' All four table layouts go through AddSubControl, and only after their grids and lists
        ' have been set up.
        Me.AddSubControl(Me.tlpClient) ' "TranslatorScript"
        Me.AddSubControl(Me.tlpPrices) ' "TranslatorScript"
        Me.AddSubControl(Me.tlpCharges) ' "TranslatorScript"

        ' The four controls share one GotFocus handler, attached here rather than by Handles.
        AddHandler cmbChargesVAT.GotFocus, AddressOf FocusChanged
        AddHandler numIncludingMargins.GotFocus, AddressOf FocusChanged
        AddHandler txtObservation.GotFocus, AddressOf FocusChanged
        AddHandler TreeUserParameters.GotFocus, AddressOf FocusChanged

        ' False ends the suspension without forcing an immediate layout pass; pending layout runs
        ' on the next layout event.
        Me.ResumeLayout(False)
    End Sub

End Class
