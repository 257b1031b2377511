' Binds a GeneralitiesDefinition to this control and writes user edits back into it. Initialize
' fills the combo lists, locks editors when the parent is read-only, trims tabs for a reduced
' view, then calls ReadAsynch. ReadAsynch starts a thread whose Read call hands itself straight
' back to the UI thread, where dates, status, addresses, client contact, VAT list and observation
' are copied into controls. Read then calls ChargeUpdated(True), which rebuilds the per-rate price
' grids, the selected rate's charge panel and the margin figure. Each LostFocus handler writes one
' control back into mParentClass, so the model changes field by field as focus leaves a control;
' charge grid events and the fixed-charge box call ChargeUpdated(False).
Imports System.Threading
Imports ObvaNex.Library
Imports ObvaNex.Material
Imports ObvaNex
Partial Public Class GeneralitiesDetail
    Inherits System.Windows.Forms.UserControl


    ''' <summary>
    ''' Generalities is only read here, never reassigned, so ByRef has no effect on the caller.
    ''' mParentClass must be set before the read-only check below, because that check reads
    ''' mParentClass.Parent.
    ''' </summary>
    Public Sub Initialize(ByRef Generalities As GeneralitiesDefinition, Optional Complet As Boolean = True)
        If Generalities Is Nothing Then Throw New ExceptionTranslated(Translation.Message.val_FunctionParamNotIsNothing, "Generalities")
        mParentClass = Generalities

        ' Paired with ResumeLayout(False) further down, so the list, tab and row changes in this
        ' method are laid out once instead of after each change.
        Me.SuspendLayout()

        Me.cmbStatus.Items.Clear()
        ' The leading empty entry gives each list a blank choice ahead of the dictionary keys.
        Me.cmbStatus.Items.Add("")
        Try
            ' If reading the keys fails, the error is reported through OnSendError and Initialize
            ' goes on, with only the blank entry left in the list.
            Me.cmbStatus.Items.AddRange(Generalities.ProjectStatus.Keys)
        Catch ex As Exception
            OnSendError(ex.Message, ex)
        End Try
        Me.cmbType.Items.Clear()
        Me.cmbType.Items.Add("")
        Try
            Me.cmbType.Items.AddRange(Generalities.ProjectTypes.Keys)
        Catch ex As Exception
            OnSendError(ex.Message, ex)
        End Try

        Me.cmbClientCivility.Items.Clear()
        Me.cmbClientCivility.Items.Add("")
        Try
            Me.cmbClientCivility.Items.AddRange(Generalities.ClientCivilities.Keys)
        Catch ex As Exception
            OnSendError(ex.Message, ex)
        End Try

        Me.cmbCountry.Items.Clear()
        Me.cmbCountry.Items.Add("")
        Me.cmbClientCountry.Items.Clear()
        Me.cmbClientCountry.Items.Add("")

        Try

            ' The country list is read from countries.txt in the application folder, with columns
            ' code and name. The same item array is added to both the project and the client
            ' country combo, and the LostFocus handlers later read each item's name column.
            Dim FileName As String = My.Application.Info.DirectoryPath & "\" & "countries.txt"
            Dim items As Library.ComboListItemsParams.ComboListItem() = Library.ComboListItemsParams.GetList(FileName, New String() {"code", "name"})
            ' A missing or empty list leaves both country combos with only their blank entry.
            If (Not items Is Nothing AndAlso items.Length > 0) Then
                Me.cmbCountry.Items.AddRange(items)
                Me.cmbClientCountry.Items.AddRange(items)
            End If
        Catch ex As Exception
            OnSendError(ex.Message, ex)
        End Try

        ' Text boxes are made ReadOnly rather than disabled, so their text can still be selected
        ' and copied. Pickers, combos and the add buttons are disabled outright.
        If mParentClass.Parent.ReadOnly Then
            Me.dtpPrevisionalStartDate.Enabled = False
            Me.dtpPrevisionalEndDate.Enabled = False
            Me.dtpRealStartDate.Enabled = False
            Me.dtpRealEndDate.Enabled = False

            Me.btAddStatus.Enabled = False
            Me.cmbStatus.Enabled = False

            Me.btAddTypes.Enabled = False
            Me.cmbType.Enabled = False

            Me.txtName.ReadOnly = True
            Me.txtAddress.ReadOnly = True
            Me.txtPostalCode.ReadOnly = True
            Me.txtCity.ReadOnly = True
            Me.btAddStates.Enabled = False
            Me.cmbState.Enabled = False
            Me.btAddCountries.Enabled = False
            Me.cmbCountry.Enabled = False

            Me.txtClientName.ReadOnly = True
            Me.txtClientAddress.ReadOnly = True
            Me.txtClientPostalCode.ReadOnly = True
            Me.txtClientCity.ReadOnly = True
            Me.btClientAddStates.Enabled = False
            Me.cmbClientState.Enabled = False
            Me.btClientAddCountries.Enabled = False
            Me.cmbClientCountry.Enabled = False

            Me.btClientAddCivilities.Enabled = False
            Me.cmbClientCivility.Enabled = False
            Me.txtClientInterlocutor.ReadOnly = True

            Me.txtClientPhone.ReadOnly = True
            Me.txtClientMobile.ReadOnly = True
            Me.txtClientFax.ReadOnly = True
            Me.txtClientEmail.ReadOnly = True
            Me.txtClientWebSite.ReadOnly = True
            Me.txtClientVATNumber.ReadOnly = True

            Me.numFixedChargeEntreprise.Enabled = False

            Me.txtObservation.ReadOnly = True
        End If

        ' The user parameters tab is removed when the parent has no user parameters, rather than
        ' being shown empty.
        If Not Generalities.Parent.UserParameters Is Nothing Then
            Generalities.Parent.UserParameters.SetToControlView(Me.TreeUserParameters)
        Else
            Me.tabGeneralities.TabPages.Remove(Me.tbUserParameters)
        End If

        ' Reduced view: the Prices tab is dropped, and rows 0, 3, 5, 8, 9 and 10 of tlpCharges are
        ' collapsed to zero height with the total boxes in them hidden. ChargeUpdated still writes
        ' to these hidden boxes. The row indexes must match the designer layout of tlpCharges.
        If Not Complet Then
            Me.tabGeneralities.TabPages.Remove(Me.tbPrices)

            'Libération de l'espace de l'onglet Charge
            Me.tlpCharges.RowStyles(0).Height = 0
            Me.numTotalCost.Visible = False
            Me.tlpCharges.RowStyles(3).Height = 0
            Me.numTotalEntreprise.Visible = False
            Me.tlpCharges.RowStyles(5).Height = 0
            Me.numTotalProduct.Visible = False
            Me.tlpCharges.RowStyles(8).Height = 0
            Me.numTotal.Visible = False
            Me.tlpCharges.RowStyles(9).Height = 0
            Me.numTotalTTC.Visible = False
            Me.tlpCharges.RowStyles(10).Height = 0
            Me.numTotalTTCReserved.Visible = False
            Me.tbCharges.Controls.Remove(Me.pnCharge2)

        End If

        Me.ResumeLayout(False)

        ' Loading starts only after layout is resumed and the lists are filled, because Read
        ' selects values inside those lists.
        ReadAsynch()
    End Sub

    ''' <summary>
    ''' Returns the object given to Initialize; it is Nothing until Initialize has run.
    ''' </summary>
    Public ReadOnly Property ParentClass() As GeneralitiesDefinition
        Get
            Return mParentClass
        End Get
    End Property

    ''' <summary>
    ''' Passes straight through to the observation rich text box's own context menu.
    ''' </summary>
    Public Property ContextMenuStripRTF() As System.Windows.Forms.ContextMenuStrip
        Get
            Return Me.txtObservation.ContextMenuStrip
        End Get
        Set(ByVal value As System.Windows.Forms.ContextMenuStrip)
            Me.txtObservation.ContextMenuStrip = value
        End Set
    End Property
    ''' <summary>
    ''' Passes straight through to the context menu of the user parameters tree.
    ''' </summary>
    Public Property ContextMenuStripUserParameters() As System.Windows.Forms.ContextMenuStrip
        Get
            Return Me.TreeUserParameters.ContextMenuStrip
        End Get
        Set(ByVal value As System.Windows.Forms.ContextMenuStrip)
            Me.TreeUserParameters.ContextMenuStrip = value
        End Set
    End Property

    ''' <summary>
    ''' While an earlier read thread is still alive, a new request is dropped rather than queued, so
    ''' at most one load runs at a time.
    ''' </summary>
    Public Sub ReadAsynch()
        If Not tRead Is Nothing Then
            If tRead.IsAlive Then Exit Sub
            tRead = Nothing
        End If

        ' Read marshals itself onto the UI thread at once, so this thread mostly waits there, and
        ' IsAlive stays True for the whole load.
        tRead = New System.Threading.Thread(AddressOf Read)

        tRead.Start()
    End Sub

    ''' <summary>
    ''' InRead stays True for the whole load and is reset only after the Catch, so it is cleared
    ''' even when loading fails. Called from another thread, such as the one started by ReadAsynch,
    ''' it hands itself to the thread that owns the control. It can also be called directly.
    ''' </summary>
    Public Sub Read()
        ' Invoke is synchronous: the calling thread blocks until the UI-thread run of Read has
        ' finished, and then exits immediately.
        If Me.InvokeRequired Then
            Me.Invoke(New System.Windows.Forms.MethodInvoker(AddressOf Read))
            Exit Sub
        End If
        InRead = True
        Me.SuspendLayout()

        Try
            ' A DateTimePicker throws when given a value outside its MinDate/MaxDate range. The
            ' outer Catch would then skip every later step of the load.
            dtpPrevisionalStartDate.Value = mParentClass.DatePrevisionStart
            dtpPrevisionalEndDate.Value = mParentClass.DatePrevisionEnd
            dtpRealStartDate.Value = mParentClass.DateRealStart
            dtpRealEndDate.Value = mParentClass.DateRealEnd

            Me.cmbStatus.Text = mParentClass.Status
            Me.cmbType.Text = mParentClass.Type

            ' The Using block disposes the ProjectAddress returned by the property once its fields
            ' have been copied. The LostFocus handlers read the Address property again on each
            ' edit.
            Using Address As ProjectAddress = mParentClass.Address
                Me.txtName.Text = Address.Name
                Me.txtAddress.Text = Address.Address
                Me.cmbCountry.SelectedValue = Address.Country
                Me.txtPostalCode.Text = Address.PostalCode
                Me.txtCity.Text = Address.City
                Me.cmbState.SelectedValue = Address.State
            End Using

            Using Client As ClientContact = mParentClass.Client
                Me.txtClientName.Text = Client.Name
                Me.txtClientAddress.Text = Client.Address
                Me.cmbClientCountry.SelectedValue = Client.Country
                Me.txtClientPostalCode.Text = Client.PostalCode
                Me.txtClientCity.Text = Client.City
                Me.cmbClientState.SelectedValue = Client.State
                Me.cmbClientCivility.SelectedValue = Client.Civility
                Me.txtClientInterlocutor.Text = Client.Interlocutor
                Me.txtClientPhone.Text = Client.Phone
                Me.txtClientMobile.Text = Client.Mobile
                Me.txtClientFax.Text = Client.Fax
                Me.txtClientEmail.Text = Client.Email
                ' WebSite holds a Uri or Nothing; Nothing is shown as an empty box.
                If Client.WebSite Is Nothing Then
                    Me.txtClientWebSite.Text = ""
                Else
                    Me.txtClientWebSite.Text = Client.WebSite.ToString
                End If
                Me.txtClientVATNumber.Text = Client.VAT_Number
            End Using

            ' The VAT combo is rebuilt on each Read, holding VATDefinition objects in the order of
            ' the parent's VAT keys.
            Me.cmbChargesVAT.Items.Clear()
            'Rempli les comboBox de la TVA
            If mParentClass.Parent.VATs.Count > 0 Then
                Dim Keys As String() = mParentClass.Parent.VATs.Keys
                For i = 0 To Keys.Length - 1
                    Me.cmbChargesVAT.Items.Add(Me.mParentClass.Parent.VATs.Item(Keys(i)))
                Next
            End If
            ' After the Clear above nothing is selected, so the first rate is picked. Setting
            ' SelectedItem raises SelectedIndexChanged, which fills the charge panel for that
            ' rate.
            If cmbChargesVAT.SelectedItem = Nothing AndAlso Me.cmbChargesVAT.Items.Count > 0 Then
                Me.cmbChargesVAT.SelectedItem = Me.cmbChargesVAT.Items(0)
            End If

            ' The margin is reset before ChargeUpdated recomputes it from the amounts.
            numIncludingMargins.Value = 0

            ' ChargeUpdated(True) reloads both charge grids and the fixed charge of the selected
            ' rate, not only the totals.
            If Me.InvokeRequired Then
                Me.Invoke(New dChargeUpdated(AddressOf ChargeUpdated), True)
            Else
                Me.ChargeUpdated(True)
            End If

            ' The observation is stored as RTF. If the stored text is not valid RTF, the Rtf
            ' setter throws and the raw string is shown as plain text instead.
            Try
                txtObservation.Rtf = mParentClass.Observation
            Catch ex2 As Exception
                txtObservation.Text = mParentClass.Observation
            End Try

        Catch ex As Exception
            ' Any load error goes to the parent's SendError. Layout is still resumed and InRead
            ' still cleared after it.
            mParentClass.Parent.SendError(ex)
        End Try
        Me.ResumeLayout(False)

        InRead = False

        ' OnResize is raised once the content is in place, so the layout is recomputed for the new
        ' values and grid columns.
        If Me.InvokeRequired Then
            Me.Invoke(New dOnResize(AddressOf OnResize), New System.EventArgs)
        Else
            Me.OnResize(New System.EventArgs)
        End If

    End Sub


    ''' <summary>
    ''' Fills the charge panel from the ProjectAmountVAT of the selected rate's code. With no
    ''' selection every box is set to 0 and both grids are initialized with Nothing.
    ''' </summary>
    Private Sub cmbChargesVAT_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbChargesVAT.SelectedIndexChanged
        Dim NewVAT As VATDefinition = Me.cmbChargesVAT.SelectedItem

        If Not NewVAT Is Nothing Then
            Using AmountVAT As ProjectAmountVAT = mParentClass.Amounts.GetProjectAmountVAT(NewVAT.Code)
                Me.numTotalCost.Value = AmountVAT.TotalCost
                Me.gvChargesFromCost.Initialize(AmountVAT.ChargesFromTotalCost)
                Me.numTotalEntreprise.Value = AmountVAT.TotalEntreprise
                ' If this assignment changes the box's text, numFixedChargeEntreprise_TextChanged
                ' runs, writes the value back to the same rate and calls ChargeUpdated(False).
                Me.numFixedChargeEntreprise.Value = AmountVAT.FixedCharge
                Me.numTotalProduct.Value = AmountVAT.TotalProduct
                Me.gvChargeFromProduct.Initialize(AmountVAT.ChargesFromTotalProduct)
                Me.numTotal.Value = AmountVAT.Total
                Me.numTotalTTC.Value = AmountVAT.TotalTTC
                Me.numTotalTTCReserved.Value = AmountVAT.TotalTTCReserved
            End Using
        Else
            Me.numTotalCost.Value = 0
            Me.gvChargesFromCost.Initialize(Nothing)
            Me.numTotalEntreprise.Value = 0
            Me.numFixedChargeEntreprise.Value = 0
            Me.numTotalProduct.Value = 0
            Me.gvChargeFromProduct.Initialize(Nothing)
            Me.numTotal.Value = 0
            Me.numTotalTTC.Value = 0
            Me.numTotalTTCReserved.Value = 0
        End If

        Me.numTotalCost.Focus()
    End Sub

    ''' <summary>
    ''' ReloadCharge False refreshes the totals without re-initializing the grids, so the grid that
    ''' raised the event keeps its current rows.
    ''' </summary>
    Private Sub gvChargesFromCost_ChargesUpdated() Handles gvChargesFromCost.ChargesUpdated
        ChargeUpdated(False)
    End Sub

    Private Sub gvChargeFromProduct_ChargesUpdated() Handles gvChargeFromProduct.ChargesUpdated
        ChargeUpdated(False)
    End Sub
    ''' <summary>
    ''' Each text change is written at once to the amount of the selected rate, then the totals are
    ''' refreshed. With no rate selected, the typed value is not stored.
    ''' </summary>
    Private Sub numFixedChargeEntreprise_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles numFixedChargeEntreprise.TextChanged

        Dim NewVAT As VATDefinition = Me.cmbChargesVAT.SelectedItem

        If Not NewVAT Is Nothing Then
            mParentClass.Amounts.GetProjectAmountVAT(NewVAT.Code).FixedCharge = Me.numFixedChargeEntreprise.Value
            ChargeUpdated(False)
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds both price grids with one column per VAT rate, placed before the total column, and
    ''' refreshes the selected rate's charge panel and the margin. ReloadCharge True also reloads
    ''' the two charge grids and the fixed-charge box from the model.
    ''' </summary>
    Private Sub ChargeUpdated(ByVal ReloadCharge As Boolean)
        Dim TotalEntreprise As Double
        Dim Total As Double

        Dim mAmount As ProjectAmount = mParentClass.Amounts
        Me.numPricesArticles.Value = mAmount.Articles.Total

        Try
            ' Old rate columns are removed by name from index 0 upward. Remove throws on the first
            ' name that is absent, and the empty Catch ends the loop there. Example: with columns
            ' gvesTVA0 to gvesTVA2, those three go, and the attempt on gvesTVA3 ends the loop.
            For index = 0 To Me.gvPricesEstimatedSpecifications.Columns.Count - 1
                Me.gvPricesEstimatedSpecifications.Columns.Remove("gvesTVA" & index)
            Next
        Catch ex As Exception
        End Try
        ' A new column is added last, so lowering its DisplayIndex by one shows it just before the
        ' previous last column, the total. The header is the rate with two decimals, for example
        ' 20 gives "20.00 %". Rows 0 to 2 must already exist in the grid.
        For i = 0 To mAmount.Count - 1
            Using AmountVAT As ProjectAmountVAT = mAmount.VAT(i)
                Me.gvPricesEstimatedSpecifications.Columns.Add("gvesTVA" & i, Format(AmountVAT.Rate, "0.00") & " %")
                Me.gvPricesEstimatedSpecifications.Columns.Item("gvesTVA" & i).DisplayIndex -= 1

                Me.gvPricesEstimatedSpecifications.Rows(0).Cells("gvesTVA" & i).Value = GetPrice_Formated(AmountVAT.TotalCost)
                Me.gvPricesEstimatedSpecifications.Rows(1).Cells("gvesTVA" & i).Value = GetPrice_Formated(AmountVAT.TotalProduct)
                ' Row 2 holds the product total including tax. Example: 1000 at rate 20 gives 1000
                ' * 1.2 = 1200.
                Me.gvPricesEstimatedSpecifications.Rows(2).Cells("gvesTVA" & i).Value = GetPrice_Formated(AmountVAT.TotalProduct * (1 + (AmountVAT.Rate / 100)))
            End Using
        Next


        ' The total column uses the model's EstimatedSpecifications figures, not a sum of the rate
        ' columns.
        Me.gvPricesEstimatedSpecifications.Rows(0).Cells(Me.gvesTotal.Index).Value = GetPrice_Formated(mAmount.EstimatedSpecifications.TotalCost)
        Me.gvPricesEstimatedSpecifications.Rows(1).Cells(Me.gvesTotal.Index).Value = GetPrice_Formated(mAmount.EstimatedSpecifications.Total)
        Me.gvPricesEstimatedSpecifications.Rows(2).Cells(Me.gvesTotal.Index).Value = GetPrice_Formated(mAmount.EstimatedSpecifications.TotalTTC)

        Try
            For index = 0 To Me.gvPricesBuildingContract.Columns.Count - 1
                Me.gvPricesBuildingContract.Columns.Remove("gvbcTVA" & index)
            Next
        Catch ex As Exception
        End Try
        ' In the building contract grid, the first two total cells are sums built in this loop.
        ' Rows 2 to 4 of the total column come from mAmount.BuildingContract.
        TotalEntreprise = 0
        Total = 0
        For i = 0 To mAmount.Count - 1
            Using AmountVAT As ProjectAmountVAT = mAmount.VAT(i)
                Me.gvPricesBuildingContract.Columns.Add("gvbcTVA" & i, Format(AmountVAT.Rate, "0.00") & " %")
                Me.gvPricesBuildingContract.Columns.Item("gvbcTVA" & i).DisplayIndex -= 1
                TotalEntreprise += AmountVAT.TotalEntreprise
                Total += AmountVAT.TotalProduct

                Me.gvPricesBuildingContract.Rows(0).Cells("gvbcTVA" & i).Value = GetPrice_Formated(AmountVAT.TotalEntreprise)
                Me.gvPricesBuildingContract.Rows(1).Cells("gvbcTVA" & i).Value = GetPrice_Formated(AmountVAT.TotalProduct)
                Me.gvPricesBuildingContract.Rows(2).Cells("gvbcTVA" & i).Value = GetPrice_Formated(AmountVAT.Total)
                Me.gvPricesBuildingContract.Rows(3).Cells("gvbcTVA" & i).Value = GetPrice_Formated(AmountVAT.TotalTTC)
                Me.gvPricesBuildingContract.Rows(4).Cells("gvbcTVA" & i).Value = GetPrice_Formated(AmountVAT.TotalTTCReserved)
            End Using
        Next
        Me.gvPricesBuildingContract.Rows(0).Cells(Me.gvbcTotal.Index).Value = GetPrice_Formated(TotalEntreprise)
        Me.gvPricesBuildingContract.Rows(1).Cells(Me.gvbcTotal.Index).Value = GetPrice_Formated(Total)
        Me.gvPricesBuildingContract.Rows(2).Cells(Me.gvbcTotal.Index).Value = GetPrice_Formated(mAmount.BuildingContract.Total)
        Me.gvPricesBuildingContract.Rows(3).Cells(Me.gvbcTotal.Index).Value = GetPrice_Formated(mAmount.BuildingContract.TotalTTC)
        Me.gvPricesBuildingContract.Rows(4).Cells(Me.gvbcTotal.Index).Value = GetPrice_Formated(mAmount.BuildingContract.TotalTTC_Reserved)

        ' With ReloadCharge False only the numeric total boxes are refreshed, and the charge grids
        ' and the fixed charge are left as the user has them.
        Dim NewVAT As VATDefinition = Me.cmbChargesVAT.SelectedItem

        If Not NewVAT Is Nothing Then
            Dim AmountVAT As ProjectAmountVAT = mParentClass.Amounts.GetProjectAmountVAT(NewVAT.Code)
            Me.numTotalCost.Value = AmountVAT.TotalCost
            If ReloadCharge Then Me.gvChargesFromCost.Initialize(AmountVAT.ChargesFromTotalCost)
            Me.numTotalEntreprise.Value = AmountVAT.TotalEntreprise
            ' Setting the fixed charge can fire its TextChanged handler, which calls
            ' ChargeUpdated(False). That nested call does not set this box again, so the recursion
            ' stops after one level.
            If ReloadCharge Then Me.numFixedChargeEntreprise.Value = AmountVAT.FixedCharge
            Me.numTotalProduct.Value = AmountVAT.TotalProduct
            If ReloadCharge Then Me.gvChargeFromProduct.Initialize(AmountVAT.ChargesFromTotalProduct)
            Me.numTotal.Value = AmountVAT.Total
            Me.numTotalTTC.Value = AmountVAT.TotalTTC
            Me.numTotalTTCReserved.Value = AmountVAT.TotalTTCReserved
        End If

        ' Margin as a percent over estimated cost. Example: contract total 1150 and estimated cost
        ' 1000 give (1150 / 1000 - 1) * 100 = 15. A zero cost shows 0 instead of dividing by zero.
        If mAmount.EstimatedSpecifications.TotalCost <> 0 Then
            numIncludingMargins.Value = ((mAmount.BuildingContract.Total / mAmount.EstimatedSpecifications.TotalCost) - 1) * 100
        Else
            numIncludingMargins.Value = 0
        End If

        ' The grid columns have changed, so the layout is recomputed.
        Me.OnResize(New System.EventArgs)

    End Sub

    ''' <summary>
    ''' Each date picker writes to the model only when it loses focus, not on every value change.
    ''' </summary>
    Private Sub dtpPrevisionalStartDate_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles dtpPrevisionalStartDate.LostFocus
        mParentClass.DatePrevisionStart = Me.dtpPrevisionalStartDate.Value
    End Sub
    Private Sub dtpPrevisionalEndDate_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles dtpPrevisionalEndDate.LostFocus
        mParentClass.DatePrevisionEnd = Me.dtpPrevisionalEndDate.Value
    End Sub
    Private Sub dtpRealStartDate_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles dtpRealStartDate.LostFocus
        mParentClass.DateRealStart = Me.dtpRealStartDate.Value
    End Sub
    Private Sub dtpRealEndDate_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles dtpRealEndDate.LostFocus
        mParentClass.DateRealEnd = Me.dtpRealEndDate.Value
    End Sub

    ''' <summary>
    ''' Entering one of these project fields hides cmbCities.
    ''' </summary>
    Private Sub cmbStatus_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbStatus.GotFocus
        cmbCities.Visible = False
    End Sub

    Private Sub cmbStatus_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbStatus.LostFocus
        ' The status is stored as free text, so a value typed outside the list is kept as typed.
        mParentClass.Status = cmbStatus.Text
    End Sub

    Private Sub cmbType_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbType.GotFocus
        cmbCities.Visible = False
    End Sub


    Private Sub cmbType_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbType.LostFocus
        mParentClass.Type = cmbType.Text
    End Sub

    Private Sub txtName_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtName.GotFocus
        cmbCities.Visible = False
    End Sub

    Private Sub txtName_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtName.LostFocus
        mParentClass.Address.Name = txtName.Text
    End Sub

    Private Sub txtAddress_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtAddress.GotFocus
        cmbCities.Visible = False
    End Sub

    Private Sub txtAddress_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtAddress.LostFocus
        mParentClass.Address.Address = txtAddress.Text
    End Sub

    Private Sub cmbState_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbState.GotFocus
        cmbCities.Visible = False
    End Sub

    Private Sub txtPostalCode_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtPostalCode.LostFocus
        mParentClass.Address.PostalCode = txtPostalCode.Text
    End Sub

    Private Sub txtCity_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtCity.LostFocus
        mParentClass.Address.City = txtCity.Text
    End Sub

    Private Sub cmbState_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbState.LostFocus
        ' When the typed text matches no item, SelectedValue is Nothing: the text itself is stored
        ' as the state and the name is cleared. Otherwise the item's value and its name column are
        ' stored.
        If cmbState.SelectedValue Is Nothing Then
            mParentClass.Address.State = cmbState.Text
        Else
            mParentClass.Address.State = cmbState.SelectedValue
        End If
        If cmbState.SelectedItem Is Nothing Then
            mParentClass.Address.State_Name = ""
        Else
            ' SelectedItem is used late-bound here; Param("name") reads the item's name column.
            mParentClass.Address.State_Name = cmbState.SelectedItem.Param("name")
        End If
    End Sub

    Private Sub cmbCountry_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbCountry.GotFocus
        cmbCities.Visible = False
    End Sub

    Private Sub cmbCountry_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbCountry.LostFocus
        ' Same rule as for the state: free text when no item matches, otherwise the item's value
        ' plus its name column from countries.txt.
        If cmbCountry.SelectedValue Is Nothing Then
            mParentClass.Address.Country = cmbCountry.Text
        Else
            mParentClass.Address.Country = cmbCountry.SelectedValue
        End If
        If cmbCountry.SelectedItem Is Nothing Then
            mParentClass.Address.Country_Name = ""
        Else
            mParentClass.Address.Country_Name = cmbCountry.SelectedItem.Param("name")
        End If
    End Sub

    ''' <summary>
    ''' Entering one of these client fields hides cmbClientCities.
    ''' </summary>
    Private Sub txtClientName_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtClientName.GotFocus
        cmbClientCities.Visible = False
    End Sub


    Private Sub txtClientName_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtClientName.LostFocus
        mParentClass.Client.Name = txtClientName.Text
    End Sub

    Private Sub txtClientAddress_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtClientAddress.GotFocus
        cmbClientCities.Visible = False
    End Sub

    Private Sub txtClientAddress_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtClientAddress.LostFocus
        mParentClass.Client.Address = txtClientAddress.Text
    End Sub

    Private Sub txtClientPostalCode_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtClientPostalCode.LostFocus
        mParentClass.Client.PostalCode = txtClientPostalCode.Text
    End Sub

    Private Sub txtClientCity_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtClientCity.LostFocus
        mParentClass.Client.City = txtClientCity.Text
    End Sub


    Private Sub cmbClientState_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbClientState.GotFocus
        cmbClientCities.Visible = False
    End Sub

    ''' <summary>
    ''' Same rule as cmbState_LostFocus, applied to the client's state.
    ''' </summary>
    Private Sub cmbClientState_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbClientState.LostFocus
        If cmbClientState.SelectedValue Is Nothing Then
            mParentClass.Client.State = cmbClientState.Text
        Else
            mParentClass.Client.State = cmbClientState.SelectedValue
        End If
        If cmbClientState.SelectedItem Is Nothing Then
            mParentClass.Client.State_Name = ""
        Else
            mParentClass.Client.State_Name = cmbClientState.SelectedItem.Param("name")
        End If
    End Sub

    Private Sub cmbClientCountry_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbClientCountry.GotFocus
        cmbClientCities.Visible = False
    End Sub

    ''' <summary>
    ''' Same rule as cmbCountry_LostFocus, applied to the client's country.
    ''' </summary>
    Private Sub cmbClientCountry_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbClientCountry.LostFocus
        If cmbClientCountry.SelectedValue Is Nothing Then
            mParentClass.Client.Country = cmbClientCountry.Text
        Else
            mParentClass.Client.Country = cmbClientCountry.SelectedValue
        End If
        If cmbClientCountry.SelectedItem Is Nothing Then
            mParentClass.Client.Country_Name = ""
        Else
            mParentClass.Client.Country_Name = cmbClientCountry.SelectedItem.Param("name")
        End If
    End Sub

    Private Sub txtClientInterlocutor_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtClientInterlocutor.GotFocus
        cmbClientCities.Visible = False
    End Sub

    Private Sub txtClientInterlocutor_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtClientInterlocutor.LostFocus
        mParentClass.Client.Interlocutor = txtClientInterlocutor.Text
    End Sub

    Private Sub txtClientPhone_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtClientPhone.GotFocus
        cmbClientCities.Visible = False
    End Sub

    Private Sub txtClientPhone_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtClientPhone.LostFocus
        mParentClass.Client.Phone = txtClientPhone.Text
    End Sub


    Private Sub txtClientMobile_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtClientMobile.GotFocus
        cmbClientCities.Visible = False
    End Sub

    Private Sub txtClientMobile_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtClientMobile.LostFocus
        mParentClass.Client.Mobile = txtClientMobile.Text
    End Sub

    Private Sub txtClientFax_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtClientFax.GotFocus
        cmbClientCities.Visible = False
    End Sub

    Private Sub txtClientFax_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtClientFax.LostFocus
        mParentClass.Client.Fax = txtClientFax.Text
    End Sub

    Private Sub txtClientEmail_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtClientEmail.GotFocus
        cmbClientCities.Visible = False
    End Sub

    ''' <summary>
    ''' A non-empty address is checked by parsing it as a mailto: Uri. On failure the model keeps
    ''' its old value, the error is reported and focus returns to the box. An empty box skips the
    ''' check and stores an empty address.
    ''' </summary>
    Private Sub txtClientEmail_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtClientEmail.LostFocus
        Try
            If txtClientEmail.Text.Length <> 0 Then
                Dim UriTest As New System.Uri("mailto:" & txtClientEmail.Text)
            End If
            mParentClass.Client.Email = txtClientEmail.Text
        Catch ex As Exception
            OnSendError(ex.Message, ex)
            Beep() : txtClientEmail.Focus()
        End Try
    End Sub

    Private Sub txtClientWebSite_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtClientWebSite.GotFocus
        cmbClientCities.Visible = False
    End Sub

    Private Sub txtClientWebSite_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtClientWebSite.LostFocus
        Try

            If txtClientWebSite.Text.Length = 0 Then
                mParentClass.Client.WebSite = Nothing
            Else

                If txtClientWebSite.Text.StartsWith("http://") OrElse txtClientWebSite.Text.StartsWith("https://") OrElse txtClientWebSite.Text.StartsWith("ftp://") Then
                    mParentClass.Client.WebSite = New System.Uri(txtClientWebSite.Text)
                Else
                    mParentClass.Client.WebSite = New System.Uri("http://" & txtClientWebSite.Text)
                    txtClientWebSite.Text = mParentClass.Client.WebSite.ToString
                End If

            End If
        Catch ex As Exception
            OnSendError(ex.Message, ex)
            Beep() : txtClientWebSite.Focus()
        End Try
    End Sub

    Private Sub txtClientVATNumber_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtClientVATNumber.GotFocus
        cmbClientCities.Visible = False
    End Sub


    Private Sub txtClientVATNumber_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtClientVATNumber.LostFocus
        mParentClass.Client.VAT_Number = txtClientVATNumber.Text
    End Sub

    ''' <summary>
    ''' Saved as RTF, matching Read, which tries the Rtf setter first.
    ''' </summary>
    Private Sub txtObservation_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtObservation.LostFocus
        mParentClass.Observation = txtObservation.Rtf
    End Sub

    ''' <summary>
    ''' Moving focus away and back fires txtClientEmail_LostFocus, so the address is validated and
    ''' stored before the mail handler is started. Start passes mailto: plus the address to the
    ''' shell; Close releases the handle without waiting, and any failure is ignored.
    ''' </summary>
    Private Sub txtClientEmail_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles txtClientEmail.MouseDoubleClick
        Try
            Me.txtClientVATNumber.Focus()
            Me.txtClientEmail.Focus()
            Using p As New System.Diagnostics.Process()
                p.StartInfo.FileName = "mailto:" & Me.txtClientEmail.Text
                p.Start()
                p.Close()
            End Using
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The focus round trip runs txtClientWebSite_LostFocus first, so the text already carries a
    ''' scheme when the shell opens it. Any failure is ignored.
    ''' </summary>
    Private Sub txtClientWebSite_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles txtClientWebSite.MouseDoubleClick
        Try
            Me.txtClientVATNumber.Focus()
            Me.txtClientWebSite.Focus()
            Using p As New System.Diagnostics.Process()
                p.StartInfo.FileName = Me.txtClientWebSite.Text
                p.Start()
                p.Close()
            End Using
        Catch ex As Exception

        End Try
    End Sub

End Class
