' Keeps one project header row of a sale estimate and exposes its fields as properties that write
' to the backing table and to a cached row in the same step. The constructor checks every table,
' makes sure the project table holds at least one row, builds the three lookup wrappers and caches
' the last row as mRow. Price changes flow from UpdatePrice_VAT, which recomputes one VAT group
' and its batch row, into UpdatePrice_Total, which sums every VAT row into the project totals;
' every amount is rounded by GetPrice_Rounded through the parent's plugin. Refresh reloads all
' tables and then reruns the repair-project calculation under a progress window, and RefreshAsynch
' runs it on a separate thread after waiting on the parent's other collections. SavePriceInUndo
' pushes update rows for the project, batch, charge and VAT tables onto the parent's undo log.
Imports ObvaNex.Library

<Microsoft.VisualBasic.ComClass()> _
Public Class GeneralitiesDefinition
    Implements IDisposable

    Private Const default_Etat As String = ""
    Private Const default_Type As String = ""
    ''' <summary>
    ''' Shared ReadOnly fields are set once, when the type is first initialised, so each date
    ''' default is that moment and not the time the property is read; the four date defaults can
    ''' differ by a few ticks.
    ''' </summary>
    Private Shared ReadOnly default_DatePrevisionStart As DateTime = Now
    Private Shared ReadOnly default_DateRealStart As DateTime = Now
    Private Shared ReadOnly default_DatePrevisionEnd As DateTime = Now
    Private Shared ReadOnly default_DateRealEnd As DateTime = Now
    Private Const default_Observation As String = ""

    ''' <summary>
    ''' These Friend table references are reached by other types in the assembly; the constructor
    ''' rejects Nothing for each of them, and Dispose sets them to Nothing.
    ''' </summary>
    Friend sData As ObvaNex.Library.ITable1
    Friend sDataChargesFromCost As ITable2
    Friend sDataChargesFromProduct As ITable2
    Friend sDataBatch As ITable2
    Friend sDataBatchAllocation As ITable1

    Private mProjectTypes As SaleEstimates.ProjectTypes
    Private mProjectStatus As SaleEstimates.ProjectStatus
    Private mClientCivilities As SaleEstimates.Client_Civilities
    Private mParent As SaleEstimates_Class
    ''' <summary>
    ''' Holds the thread started by RefreshAsynch; both RefreshAsynch and Dispose abort it while it
    ''' is still alive.
    ''' </summary>
    Private tResfreshAsynch As Threading.Thread

    Public Sub New(ByRef Parent As SaleEstimates_Class, _
               ByRef Data As ObvaNex.Library.ITable1, _
               ByRef DataChargesFromCost As ObvaNex.Library.ITable2, _
               ByVal DataChargesFromProduct As ObvaNex.Library.ITable2, _
               ByVal DataBatch As ObvaNex.Library.ITable2, _
               ByVal DataBatchAllocation As ObvaNex.Library.ITable1, _
               ByVal DataTypes As ObvaNex.Library.ITable1, _
               ByVal DataStatus As ObvaNex.Library.ITable1, _
               ByVal DataCivilities As ObvaNex.Library.ITable1 _
               )

        ' Each argument is checked in turn, and the first Nothing throws a translated E52101L that
        ' carries that parameter's name.
        If Parent Is Nothing Then Throw New ExceptionTranslated(Translation.Message.E52101L, NameOf(Parent))
        If Data Is Nothing Then Throw New ExceptionTranslated(Translation.Message.E52101L, NameOf(Data))
        If DataChargesFromCost Is Nothing Then Throw New ExceptionTranslated(Translation.Message.E52101L, NameOf(DataChargesFromCost))
        If DataChargesFromProduct Is Nothing Then Throw New ExceptionTranslated(Translation.Message.E52101L, NameOf(DataChargesFromProduct))
        If DataBatch Is Nothing Then Throw New ExceptionTranslated(Translation.Message.E52101L, NameOf(DataBatch))
        If DataBatchAllocation Is Nothing Then Throw New ExceptionTranslated(Translation.Message.E52101L, NameOf(DataBatchAllocation))
        If DataTypes Is Nothing Then Throw New ExceptionTranslated(Translation.Message.E52101L, NameOf(DataTypes))
        If DataStatus Is Nothing Then Throw New ExceptionTranslated(Translation.Message.E52101L, NameOf(DataStatus))
        If DataCivilities Is Nothing Then Throw New ExceptionTranslated(Translation.Message.E52101L, NameOf(DataCivilities))

        mParent = Parent
        ' An empty project table gets a row with key "1" so that mRow can be bound below; a failed
        ' Add is wrapped in a translated E52123L that keeps the original exception.
        If Data.Count = 0 Then
            Try
                Data.Add("1", Nothing)
            Catch ex As Exception
                Throw New ExceptionTranslated(Translation.Message.E52123L, ex)
            End Try
        End If
        sData = Data
        sDataChargesFromCost = DataChargesFromCost
        sDataChargesFromProduct = DataChargesFromProduct
        sDataBatch = DataBatch
        sDataBatchAllocation = DataBatchAllocation
        ' Each wrapper gets this instance as its owner, so it must be built after sData and the
        ' other tables are set.
        mProjectTypes = New SaleEstimates.ProjectTypes(Me, DataTypes)
        mProjectStatus = New SaleEstimates.ProjectStatus(Me, DataStatus)
        mClientCivilities = New SaleEstimates.Client_Civilities(Me, DataCivilities)
        ' The cached row is the one under the last key, which is the single row added above when
        ' the table was empty; if no row comes back, construction fails with E52123L.
        mRow = sData.Rows(sData.Keys(sData.Count - 1))
        If mRow Is Nothing Then Throw New ExceptionTranslated(Translation.Message.E52123L)

    End Sub
    ''' <summary>
    ''' The refresh thread is aborted first, so it stops before the tables and wrappers it uses are
    ''' released; each release is guarded by a Nothing check, so a second call only clears
    ''' references that are already Nothing.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If tResfreshAsynch IsNot Nothing Then
            If tResfreshAsynch.IsAlive Then tResfreshAsynch.Abort()
            tResfreshAsynch = Nothing
        End If
        If mProjectTypes IsNot Nothing Then
            mProjectTypes.Dispose()
            mProjectTypes = Nothing
        End If
        If mProjectStatus IsNot Nothing Then
            mProjectStatus.Dispose()
            mProjectStatus = Nothing
        End If

        If mClientCivilities IsNot Nothing Then
            mClientCivilities.Dispose()
            mClientCivilities = Nothing
        End If
        sData = Nothing
        sDataChargesFromCost = Nothing
        sDataChargesFromProduct = Nothing
        sDataBatch = Nothing
        sDataBatchAllocation = Nothing
        mParent = Nothing
        If mRow IsNot Nothing Then
            mRow.Dispose()
            mRow = Nothing
        End If
        GC.SuppressFinalize(Me)
    End Sub

    Public ReadOnly Property Parent() As SaleEstimates_Class
        Get
            Return mParent
        End Get
    End Property

    '------------------------------- Update Data/Query ----------------------------------------

    Public Sub Refresh()
        ' The parameterless form always passes True, so the progress window it opens lets the user
        ' cancel.
        Refresh(True)
    End Sub
    Public Sub RefreshAsynch()
        ' A previous refresh that is still alive is aborted before a new thread starts.
        If tResfreshAsynch IsNot Nothing Then
            If tResfreshAsynch.IsAlive Then tResfreshAsynch.Abort()
            tResfreshAsynch = Nothing
        End If
        ' Each call creates a new thread that runs pRefreshAsynch.
        tResfreshAsynch = New Threading.Thread(AddressOf pRefreshAsynch)
        tResfreshAsynch.Start()
    End Sub
    Private Sub pRefreshAsynch()

        ' Each parent collection that exists is waited on through WaitSynch in this fixed order,
        ' and any that is Nothing is skipped; only then does the full refresh run on this thread.
        If mParent.Articles IsNot Nothing Then mParent.Articles.WaitSynch()

        If mParent.BuildingContract IsNot Nothing Then mParent.BuildingContract.WaitSynch()

        If mParent.Contractors IsNot Nothing Then mParent.Contractors.WaitSynch()

        If mParent.Quantitative IsNot Nothing Then mParent.Quantitative.WaitSynch()

        If mParent.VATs IsNot Nothing Then mParent.VATs.WaitSynch()

        If mParent.EstimatedSpecifications IsNot Nothing Then mParent.EstimatedSpecifications.WaitSynch()

        Refresh(True)


    End Sub
    ''' <summary>
    ''' Reloads the project, charge, batch and allocation tables, then the three lookup wrappers,
    ''' and only after that runs the repair-project calculation, so the calculation reads the
    ''' reloaded data. Every exception is caught here and never reaches the caller.
    ''' </summary>
    Public Sub Refresh(ByVal Cancelable As Boolean)
        Try
            sData.Refresh()
            ' These two tables are checked for Nothing here, while sData, sDataBatch and
            ' sDataBatchAllocation are used without a check.
            If sDataChargesFromCost IsNot Nothing Then sDataChargesFromCost.Refresh()
            If sDataChargesFromProduct IsNot Nothing Then sDataChargesFromProduct.Refresh()
            sDataBatch.Refresh()
            sDataBatchAllocation.Refresh()

            mProjectTypes.Refresh()
            mProjectStatus.Refresh()
            mClientCivilities.Refresh()

            Dim oTaskRP As RepairProject.RPCommon
            ' Cancelable goes straight to the Progress window; the window is disposed when the
            ' Using block ends, even if Calcul throws.
            Using prg As New Progress(Translator.Translate(Translation.Message.I52370L), Cancelable, True, True, True)
                oTaskRP = New RepairProject.RPCommon(mParent)
                oTaskRP.Calcul(prg)
                oTaskRP = Nothing
            End Using

        Catch ex As Exception

            ' An exception is shown to the user when it has no IDTranslation entry or when its
            ' entry is anything other than W52314L; an exception tagged W52314L is dropped without
            ' a message.
            If ex.Data.Contains("IDTranslation") = False OrElse
                ex.Data("IDTranslation") <> Translation.Message.W52314L Then
                'exclude debug message
                SendMessageBox(mParent,
                               MsgBoxStyle.Exclamation,
                               ex)
            End If
        End Try


    End Sub

    ''' <summary>
    ''' The cached project row: getters read only from it, and every setter writes to sData first
    ''' and then to mRow, so both hold the same value after a successful write.
    ''' </summary>
    Friend mRow As ObvaNex.Library.Row
    '------------------------------- Property Generalities ----------------------------------------

    Friend ReadOnly Property Code() As String
        Get
            ' Has no fallback for a missing column; the value is the key for every write this
            ' class makes to sData.
            Return mRow.Item("Project_Code")
        End Get
    End Property

    Public Property Status() As String
        Get
            ' When the row has no such column, the getter returns the constant default instead of
            ' failing; the other getters follow the same pattern.
            If mRow.ContainsKey("Project_Status") = False Then Return default_Etat
            Return mRow("Project_Status")
        End Get
        Set(ByVal value As String)
            ' The table is updated before the cache, so if Update throws, mRow still holds the old
            ' value.
            sData.Update(Code, "Project_Status", value)
            mRow("Project_Status") = value
        End Set
    End Property

    Public Property Type() As String
        Get
            If Not mRow.ContainsKey("Project_Type") Then Return default_Type
            Return mRow("Project_Type")
        End Get
        Set(ByVal value As String)
            sData.Update(Code, "Project_Type", value)
            mRow("Project_Type") = value
        End Set
    End Property

    Public Property DatePrevisionStart() As Date
        Get
            ' A missing column yields the shared default, which is the time the type was
            ' initialised.
            If mRow.ContainsKey("Project_DatePrevisionStart") = False Then Return default_DatePrevisionStart
            Return mRow("Project_DatePrevisionStart")
        End Get
        Set(ByVal value As Date)
            sData.Update(Code, "Project_DatePrevisionStart", value)
            mRow("Project_DatePrevisionStart") = value
        End Set
    End Property
    Public Property DateRealStart() As Date
        Get
            If mRow.ContainsKey("Project_DateRealStart") = False Then Return default_DateRealStart
            Return mRow("Project_DateRealStart")
        End Get
        Set(ByVal value As Date)
            sData.Update(Code, "Project_DateRealStart", value)
            mRow("Project_DateRealStart") = value
        End Set
    End Property
    Public Property DatePrevisionEnd() As Date
        Get
            If Not mRow.ContainsKey("Project_DatePrevisionEnd") Then Return default_DatePrevisionEnd
            Return mRow("Project_DatePrevisionEnd")
        End Get
        Set(ByVal value As Date)
            sData.Update(Code, "Project_DatePrevisionEnd", value)
            mRow("Project_DatePrevisionEnd") = value
        End Set
    End Property
    Public Property DateRealEnd() As Date
        Get
            If mRow.ContainsKey("Project_DateRealEnd") = False Then Return default_DateRealEnd
            Return mRow("Project_DateRealEnd")
        End Get
        Set(ByVal value As Date)
            sData.Update(Code, "Project_DateRealEnd", value)
            mRow("Project_DateRealEnd") = value
        End Set
    End Property

    ''' <summary>
    ''' Each read builds a new wrapper around this instance, so two reads return two separate
    ''' objects.
    ''' </summary>
    Public ReadOnly Property Address() As ProjectAddress
        Get
            Return New ProjectAddress(Me)
        End Get
    End Property
    Public ReadOnly Property Client() As ClientContact
        Get
            Return New ClientContact(Me)
        End Get
    End Property
    Public ReadOnly Property Amounts() As ProjectAmount
        Get
            Return New ProjectAmount(Me)
        End Get
    End Property
    Public ReadOnly Property BatchAllocations() As ProjectBatchAllocations
        Get
            Return New ProjectBatchAllocations(Me)
        End Get
    End Property
    Public Property Observation() As String
        Get
            If mRow.ContainsKey("Project_Observation") = False Then Return default_Observation
            Return mRow("Project_Observation")
        End Get
        Set(ByVal value As String)
            sData.Update(Code, "Project_Observation", value)
            mRow("Project_Observation") = value
        End Set
    End Property

    ''' <summary>
    ''' A zero difference returns at once, with no write. Otherwise the current total is read from
    ''' the table, not from mRow, and the difference is added without rounding: 100 plus 25 gives
    ''' 125, which is written to both the table and mRow.
    ''' </summary>
    Friend Sub UpdatePrice_Articles(ByVal Diff_Total As Double)
        If Diff_Total = 0 Then Exit Sub

        Dim oTotal As Double = sData.Rows(Code, "Project_Total_Articles") + Diff_Total
        sData.Update(Code, "Project_Total_Articles", oTotal)
        mRow("Project_Total_Articles") = oTotal
    End Sub
    ''' <summary>
    ''' The Code parameter hides the Code property, so in this method Code is the batch key passed
    ''' by the caller, not the project code. The differences are added to the current totals of the
    ''' VAT group CodeVAT; the other values are then derived again from the group's rates and
    ''' charges.
    ''' </summary>
    Friend Sub UpdatePrice_VAT(ByVal Code As String, ByVal CodeVAT As Integer, Optional ByVal Diff_Total As Double = 0, Optional ByVal Diff_Total_Reserved As Double = 0, Optional ByVal Diff_TotalTTC_Reserved As Double = 0)
        'Warning this proc update only VAT table entries and Project.

        'Update VAT table entries

        Dim oTable As ITable1 = mParent.VATs.sData
        ' The chain runs cost, then cost charges to give the entreprise total, then the fixed
        ' charge to give the product total, then product charges to give the total, then VAT. For
        ' example, with cost 1000, rate 20, fixed charge 10 and both charge steps returning their
        ' input: entreprise 1000 has TTC 1200 and VAT 200, product is 1100, and total 1100 has TTC
        ' 1320 and VAT 220.
        Using oVAT As ProjectAmountVAT = Amounts.GetProjectAmountVAT(CodeVAT)

            'Cost
            Dim oTotalCost As Double = GetPrice_Rounded(oVAT.TotalCost + Diff_Total)

            'Charge from price cost
            Dim oTotalEntreprise As Double = oVAT.ChargesFromTotalCost.GetPrice(oTotalCost)

            'Total entreprise TTC
            Dim oTotalEntrepriseTTC As Double = GetPrice_Rounded(oTotalEntreprise * (1 + (oVAT.Rate / 100)))
            ' VAT is the difference of two values that are already rounded, so the TTC always
            ' equals the ex-tax amount plus the VAT.
            Dim oTotalEntrepriseVAT As Double = GetPrice_Rounded(oTotalEntrepriseTTC - oTotalEntreprise)

            'Total product
            Dim oTotalProduct As Double = GetPrice_Rounded(oTotalEntreprise * (1 + (oVAT.FixedCharge / 100)))

            'Charge from price product
            Dim oTotal As Double = oVAT.ChargesFromTotalProduct.GetPrice(oTotalProduct)
            'Total TTC
            Dim oTotalTTC As Double = GetPrice_Rounded(oTotal * (1 + (oVAT.Rate / 100)))
            'VAT
            Dim oTotalVAT As Double = GetPrice_Rounded(oTotalTTC - oTotal)

            'Reserved
            Dim oTotal_Reserved As Double = GetPrice_Rounded(oVAT.TotalReserved + Diff_Total_Reserved)
            ' Reserved amounts only take their differences; rates and charges are not applied to
            ' them, and their VAT is again the difference of the rounded TTC and ex-tax values.
            Dim oTotalTTC_Reserved As Double = GetPrice_Rounded(oVAT.TotalTTCReserved + Diff_TotalTTC_Reserved)

            'TotalVAT_Reserved
            Dim oTotalVAT_Reserved As Double = GetPrice_Rounded(oTotalTTC_Reserved - oTotal_Reserved)

            ' One ValuesDefinition holds all eleven values, so the VAT row is written in a single
            ' Update keyed by the VAT code as a string.
            Using vVal As New ValuesDefinition(oTable.Columns)

                vVal.Add("TotalCost", oTotalCost)
                vVal.Add("TotalEntreprise", oTotalEntreprise)
                vVal.Add("TotalEntrepriseVAT", oTotalEntrepriseVAT)
                vVal.Add("TotalEntrepriseTTC", oTotalEntrepriseTTC)
                vVal.Add("TotalProduct", oTotalProduct)
                vVal.Add("Total", oTotal)
                vVal.Add("TotalVAT", oTotalVAT)
                vVal.Add("TotalTTC", oTotalTTC)

                vVal.Add("TotalReserved", oTotal_Reserved)
                vVal.Add("TotalVATReserved", oTotalVAT_Reserved)
                vVal.Add("TotalTTCReserved", oTotalTTC_Reserved)

                oTable.Update(CStr(CodeVAT), vVal)

                ' mRow receives the same unprefixed column names as the VAT row; the Project_
                ' columns are written later by UpdatePrice_Total.
                mRow("TotalCost") = oTotalCost
                mRow("TotalEntreprise") = oTotalEntreprise
                mRow("TotalEntrepriseVAT") = oTotalEntrepriseVAT
                mRow("TotalEntrepriseTTC") = oTotalEntrepriseTTC
                mRow("TotalProduct") = oTotalProduct
                mRow("Total") = oTotal
                mRow("TotalVAT") = oTotalVAT
                mRow("TotalTTC") = oTotalTTC

                mRow("TotalReserved") = oTotal_Reserved
                mRow("TotalVATReserved") = oTotalVAT_Reserved
                mRow("TotalTTCReserved") = oTotalTTC_Reserved
            End Using

            Dim oRow As Library.Row
            ' The batch step runs only when a batch table is present and the batch key is not
            ' empty.
            If Not sDataBatch Is Nothing AndAlso Code.Length > 0 Then
                oRow = sDataBatch.Rows(Code, CStr(CodeVAT))
                ' If this batch has no row for the VAT code, a row is added for every VAT key of
                ' the parent that is still missing, together with an allocation row for the batch,
                ' and then the lookup is repeated.
                If oRow Is Nothing Then
                    Dim vGroupKey() As String = Parent.VATs.Keys
                    If Not vGroupKey Is Nothing AndAlso vGroupKey.Length > 0 Then
                        Dim iKey As Integer
                        For iKey = 0 To vGroupKey.Length - 1
                            If sDataBatch.Rows(Code, vGroupKey(iKey)) Is Nothing Then
                                sDataBatch.Add(Code, vGroupKey(iKey), Nothing)
                            End If
                        Next
                    End If
                    If sDataBatchAllocation.Rows(Code) Is Nothing Then sDataBatchAllocation.Add(Code, Nothing)
                    oRow = sDataBatch.Rows(Code, CStr(CodeVAT))
                End If

                ' The batch total is its stored Total plus the difference, and its TTC uses the
                ' rate alone, without charges or the fixed charge: stored 500, difference 50 and
                ' rate 20 give 550 and 660.
                oTotal = GetPrice_Rounded(oRow.Item3("Total") + Diff_Total)
                oTotalTTC = GetPrice_Rounded(oTotal * (1 + (oVAT.Rate / 100)))

                Using vVal As New ValuesDefinition(sDataBatch.Columns)
                    vVal.Add("Total", oTotal)
                    vVal.Add("TotalTTC", oTotalTTC)
                    ' Batch reserved values, like the group's, are only adjusted by their
                    ' differences.
                    vVal.Add("TotalReserved", GetPrice_Rounded(oRow.Item3("TotalReserved") + Diff_Total_Reserved))
                    vVal.Add("TotalTTCReserved", GetPrice_Rounded(oRow.Item3("TotalTTCReserved") + Diff_TotalTTC_Reserved))

                    sDataBatch.Update(Code, CStr(CodeVAT), vVal)
                End Using

                ' The batch row is disposed here because it was fetched or created inside this
                ' block.
                oRow.Dispose()
                oRow = Nothing
            End If

        End Using
        'Update Total.
        UpdatePrice_Total()

    End Sub
    ''' <summary>
    ''' Rebuilds the project totals from the VAT table alone. Each column is summed over every VAT
    ''' row and rounded once at the end, and VAT is then the rounded TTC minus the rounded total:
    ''' totals 100 and 50 with TTC 120 and 55 give 150, 175 and VAT 25. If the table returns no
    ''' keys, zeros are written.
    ''' </summary>
    Friend Sub UpdatePrice_Total()
        Dim oTable As ITable1 = mParent.VATs.sData

        Dim oTotalCost As Double = 0.0
        Dim oTotalEntreprise As Double = 0.0
        Dim oTotalEntrepriseVAT As Double = 0.0
        Dim oTotalEntrepriseTTC As Double = 0.0
        Dim oTotalProduct As Double = 0.0
        Dim oTotalWT As Double = 0.0
        Dim oTotalTTC As Double = 0.0

        Dim oTotal_Reserved As Double = 0
        Dim oTotalTTC_Reserved As Double = 0

        Dim vGroupKey() As String = oTable.Keys
        If Not vGroupKey Is Nothing Then
            Dim iKey As Integer
            For iKey = 0 To vGroupKey.Length - 1
                ' Each VAT row is disposed as soon as its values have been added.
                Using oRow As Library.Row = oTable.Rows(vGroupKey(iKey))
                    oTotalCost += oRow.Item("TotalCost")
                    oTotalEntreprise += oRow.Item("TotalEntreprise")
                    oTotalEntrepriseVAT += oRow.Item("TotalEntrepriseVAT")
                    oTotalEntrepriseTTC += oRow.Item("TotalEntrepriseTTC")
                    oTotalProduct += oRow.Item("TotalProduct")
                    oTotalWT += oRow.Item("Total")
                    oTotalTTC += oRow.Item("TotalTTC")

                    oTotal_Reserved += oRow.Item("TotalReserved")
                    'for Reserved
                    oTotalTTC_Reserved += oRow.Item("TotalTTCReserved")
                End Using
            Next
            oTotalCost = GetPrice_Rounded(oTotalCost)
            oTotalEntreprise = GetPrice_Rounded(oTotalEntreprise)
            oTotalEntrepriseVAT = GetPrice_Rounded(oTotalEntrepriseVAT)
            oTotalEntrepriseTTC = GetPrice_Rounded(oTotalEntrepriseTTC)
            oTotalProduct = GetPrice_Rounded(oTotalProduct)
            oTotalWT = GetPrice_Rounded(oTotalWT)
            oTotalTTC = GetPrice_Rounded(oTotalTTC)

            oTotal_Reserved = GetPrice_Rounded(oTotal_Reserved)
            oTotalTTC_Reserved = GetPrice_Rounded(oTotalTTC_Reserved)
        End If

        Dim oTotalVAT As Double = GetPrice_Rounded(oTotalTTC - oTotalWT)

        Dim oTotalVAT_Reserved As Double = GetPrice_Rounded(oTotalTTC_Reserved - oTotal_Reserved)

        Using vVal As New ValuesDefinition(sData.Columns)
            vVal.Add("Project_TotalCost", oTotalCost)
            vVal.Add("Project_TotalEntreprise", oTotalEntreprise)
            vVal.Add("Project_TotalEntrepriseVAT", oTotalEntrepriseVAT)
            vVal.Add("Project_TotalEntrepriseTTC", oTotalEntrepriseTTC)
            vVal.Add("Project_TotalProduct", oTotalProduct)
            vVal.Add("Project_Total", oTotalWT)
            vVal.Add("Project_TotalVAT", oTotalVAT)
            vVal.Add("Project_TotalTTC", oTotalTTC)

            vVal.Add("Project_Total_Reserved", oTotal_Reserved)
            vVal.Add("Project_TotalVAT_Reserved", oTotalVAT_Reserved)
            vVal.Add("Project_TotalTTC_Reserved", oTotalTTC_Reserved)

            ' All Project_ totals go to the table in one Update, and only then into mRow.
            sData.Update(Code, vVal)

            mRow("Project_TotalCost") = oTotalCost
            mRow("Project_TotalEntreprise") = oTotalEntreprise
            mRow("Project_TotalEntrepriseVAT") = oTotalEntrepriseVAT
            mRow("Project_TotalEntrepriseTTC") = oTotalEntrepriseTTC
            mRow("Project_TotalProduct") = oTotalProduct
            mRow("Project_Total") = oTotalWT
            mRow("Project_TotalVAT") = oTotalVAT
            mRow("Project_TotalTTC") = oTotalTTC

            mRow("Project_Total_Reserved") = oTotal_Reserved
            mRow("Project_TotalVAT_Reserved") = oTotalVAT_Reserved
            mRow("Project_TotalTTC_Reserved") = oTotalTTC_Reserved
        End Using

    End Sub
    ''' <summary>
    ''' Every amount in this class passes through this single function, so the parent plugin's
    ''' ArroundPrice decides the rounding for all stored totals.
    ''' </summary>
    Protected Friend Function GetPrice_Rounded(ByVal Value As Double) As Double
        Return mParent.Plugin.ArroundPrice.GetRounded(Value)
    End Function

    ''' <summary>
    ''' The project row goes onto the undo log as a clone of mRow. Every batch, cost-charge,
    ''' product-charge and VAT row follows, in that order, each as an update entry that is given the
    ''' row returned by its table.
    ''' </summary>
    Friend Sub SavePriceInUndo()

        mParent.Undo _
            .AddRow(New UndoRow(UndoRow.TypeUndo.Update, TableOfSaleEstimates.Name.Project, Code, mRow.Clone))

        Dim vKeys() As KeyDefinition2
        Dim vKeysVAT() As String
        Dim iKey As Integer

        ' Batch and charge tables use two-part keys, so each undo entry passes both Code and Code2
        ' under the project table name.
        vKeys = sDataBatch.Keys
        If vKeys IsNot Nothing AndAlso vKeys.Length > 0 Then
            For iKey = 0 To vKeys.Length - 1
                mParent.Undo _
                    .AddRow(New UndoRow(UndoRow.TypeUndo.Update, TableOfSaleEstimates.Name.Project, TableOfSaleEstimates.Name.Project_Batch_Quantitative, vKeys(iKey).Code, vKeys(iKey).Code2, "", sDataBatch.Rows(vKeys(iKey).Code, vKeys(iKey).Code2)))
            Next
        End If
        vKeys = sDataChargesFromCost.Keys
        If vKeys IsNot Nothing AndAlso vKeys.Length > 0 Then
            For iKey = 0 To vKeys.Length - 1
                mParent.Undo _
                    .AddRow(New UndoRow(UndoRow.TypeUndo.Update, TableOfSaleEstimates.Name.Project, TableOfSaleEstimates.Name.Project_Charges_From_Total_Cost, vKeys(iKey).Code, vKeys(iKey).Code2, "", sDataChargesFromCost.Rows(vKeys(iKey).Code, vKeys(iKey).Code2)))
            Next
        End If
        vKeys = sDataChargesFromProduct.Keys
        If vKeys IsNot Nothing AndAlso vKeys.Length > 0 Then
            For iKey = 0 To vKeys.Length - 1
                mParent.Undo _
                    .AddRow(New UndoRow(UndoRow.TypeUndo.Update, TableOfSaleEstimates.Name.Project, TableOfSaleEstimates.Name.Project_Charges_From_Total_Product, vKeys(iKey).Code, vKeys(iKey).Code2, "", sDataChargesFromProduct.Rows(vKeys(iKey).Code, vKeys(iKey).Code2)))
            Next
        End If

        ' VAT rows use single string keys and are logged under the VAT table name, not under the
        ' project.
        vKeysVAT = Parent.VATs.sData.Keys
        If vKeysVAT IsNot Nothing AndAlso vKeysVAT.Length > 0 Then
            For iKey = 0 To vKeysVAT.Length - 1
                mParent.Undo _
                    .AddRow(New UndoRow(UndoRow.TypeUndo.Update, TableOfSaleEstimates.Name.VAT, vKeysVAT(iKey), Parent.VATs.sData.Rows(vKeysVAT(iKey))))
            Next
        End If

    End Sub

    ''' <summary>
    ''' Returns the wrapper built in the constructor; it is Nothing after Dispose.
    ''' </summary>
    Public ReadOnly Property ProjectTypes() As SaleEstimates.ProjectTypes
        Get
            Return mProjectTypes
        End Get
    End Property

    Public ReadOnly Property ProjectStatus() As SaleEstimates.ProjectStatus
        Get
            Return mProjectStatus
        End Get
    End Property

    Public ReadOnly Property ClientCivilities() As SaleEstimates.Client_Civilities
        Get
            Return mClientCivilities
        End Get
    End Property
End Class
