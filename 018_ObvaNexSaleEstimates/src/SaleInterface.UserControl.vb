' Routes view commands from the toolbar and from outside callers to the table view chosen by
' ToolChecked: refresh, expand/collapse, code/title display cycling, select/deselect all and
' printing. The active view is fetched on each call through GetActiveControlToView or
' GetActiveCollectorView, and most members do nothing when that returns Nothing. The Generals tool
' is handled apart, through the focused control of gdDetails. Three private helpers build
' parallel, index-keyed lists: position N in GetMainData's translated names picks the column set
' in GetDataColumns and the related names in GetSecondaryData.
Imports ObvaNex.Library
Imports ObvaNex.Library.Translation
Imports ObvaNex.Library.TableViewStyle

Partial Public Class SaleInterface
    Inherits System.Windows.Forms.UserControl

#Region " Declaration "


#End Region ' Declaration

#Region " View "

    'NO TRADUCIDO - NOT TRANSLATED
    Public Sub ActiveView_Refresh()
        ' Errors are reported through SendError and then rethrown, so callers still see the
        ' failure.
        Try
            Select Case ToolChecked

                ' Generalities is refreshed only when the estimate is editable, while
                ' UserParameters is refreshed whenever it exists; gdDetails.Read() then reloads
                ' the detail grid in every Generals case.
                Case TableOfSaleEstimates.Name.Generals
                    If Not mSaleEstimates.ReadOnly Then
                        mSaleEstimates.Generalities.Refresh()
                    End If
                    If mSaleEstimates.UserParameters IsNot Nothing Then mSaleEstimates.UserParameters.Refresh()
                    gdDetails.Read()

                Case TableOfSaleEstimates.Name.Quantitative
                    mSaleEstimates.Quantitative.Refresh()

                Case TableOfSaleEstimates.Name.Locations
                    mSaleEstimates.Locations.Refresh()

                Case TableOfSaleEstimates.Name.EstimatedSpecifications
                    mSaleEstimates.EstimatedSpecifications.Refresh()

                Case TableOfSaleEstimates.Name.Articles
                    mSaleEstimates.Articles.Refresh()

                Case TableOfSaleEstimates.Name.BuildingContract
                    mSaleEstimates.BuildingContract.Refresh()

                Case TableOfSaleEstimates.Name.TechnicalSpecifications
                    mSaleEstimates.TechnicalSpecifications.Refresh()

                Case TableOfSaleEstimates.Name.Contractors
                    mSaleEstimates.Contractors.Refresh()

                Case TableOfSaleEstimates.Name.Dimensions
                    mSaleEstimates.Dimensions.Refresh()

                Case TableOfSaleEstimates.Name.VAT
                    mSaleEstimates.VATs.Refresh()

                ' An unknown tool shows a critical message box but throws nothing, so the call
                ' returns normally.
                Case Else
                    SendMessageBox(mSaleEstimates, MsgBoxStyle.Critical, New Exception("Undetermined Tool"))

            End Select

        Catch ex As Exception
            mSaleEstimates.SendError(ex)
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Toggles the whole tree from the selected node: on an open folder everything collapses, on a
    ''' closed folder everything expands, and on a non-folder node everything collapses.
    ''' </summary>
    Private Sub btBottomFolder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btBottomFolder.Click
        Dim cvView As CollectorView
        Dim strKeys() As String

        cvView = GetActiveCollectorView()
        If cvView Is Nothing Then Exit Sub

        strKeys = cvView.GetKeys()
        ' Folder status depends on the view's keys, the selected node and the code delimiter of
        ' the view's data. Expanding or collapsing is then done on the active ControlToView, not
        ' on cvView itself.
        If Generals.IsFolder(strKeys, cvView.SelectedNode, cvView.Data.CodeDelimitation) Then

            If cvView.IsOpened(cvView.SelectedNode) Then
                ActiveView_CloseAll()

            Else
                ActiveView_OpenAll()

            End If

        Else
            ActiveView_CloseAll()

        End If
    End Sub
    Public Sub ActiveView_OpenAll()
        Dim cvView As ControlToView = GetActiveControlToView()
        If cvView Is Nothing Then Exit Sub
        cvView.OpenAll()
    End Sub
    Public Sub ActiveView_CloseAll()
        Dim cvView As ControlToView = GetActiveControlToView()
        If cvView Is Nothing Then Exit Sub
        cvView.CloseAll()
    End Sub
    ''' <summary>
    ''' Each click moves the active view to its next code/title display and sets a matching button
    ''' image. VAT always ends on short code without title, and Dimensions always ends on text with
    ''' title. Quantitative and Locations swap between long and short code, leaving the title as it
    ''' is.
    ''' </summary>
    Private Sub btBottomCodeText_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btBottomCodeText.Click
        Select Case ToolChecked
            Case TableOfSaleEstimates.Name.VAT
                btBottomCodeText.Image = My.Resources.Tool_CodeCourt
                ActiveView_ShowCode = ControlToView.eCodeView.Court
                ActiveView_ShowTitle = False

            Case TableOfSaleEstimates.Name.Dimensions
                btBottomCodeText.Image = My.Resources.Tool_Text
                ActiveView_ShowCode = ControlToView.eCodeView.Text
                ActiveView_ShowTitle = True

            Case TableOfSaleEstimates.Name.Quantitative, TableOfSaleEstimates.Name.Locations
                Select Case ActiveView_ShowCode
                    Case ControlToView.eCodeView.Long
                        btBottomCodeText.Image = My.Resources.Tool_CodeCourt
                        ActiveView_ShowCode = ControlToView.eCodeView.Court

                    Case ControlToView.eCodeView.Court
                        btBottomCodeText.Image = My.Resources.Tool_CodeLong
                        ActiveView_ShowCode = ControlToView.eCodeView.Long

                    Case Else
                        btBottomCodeText.Image = My.Resources.Tool_CodeCourt
                        ActiveView_ShowCode = ControlToView.eCodeView.Court

                End Select

            ' Other tables cycle through five states. Text goes to long+title, then short+title,
            ' then long without title, then short without title, then back to text+title. For
            ' example, long without title goes to short without title because ShowTitle is False.
            Case Else
                Select Case ActiveView_ShowCode
                    Case ControlToView.eCodeView.Long
                        If ActiveView_ShowTitle Then
                            btBottomCodeText.Image = My.Resources.Tool_CodeCourtText
                            ActiveView_ShowCode = ControlToView.eCodeView.Court
                            ActiveView_ShowTitle = True
                        Else
                            btBottomCodeText.Image = My.Resources.Tool_CodeCourt
                            ActiveView_ShowCode = ControlToView.eCodeView.Court
                            ActiveView_ShowTitle = False
                        End If

                    Case ControlToView.eCodeView.Court
                        If ActiveView_ShowTitle Then
                            btBottomCodeText.Image = My.Resources.Tool_CodeLong
                            ActiveView_ShowCode = ControlToView.eCodeView.Long
                            ActiveView_ShowTitle = False
                        Else
                            btBottomCodeText.Image = My.Resources.Tool_Text
                            ActiveView_ShowCode = ControlToView.eCodeView.Text
                            ActiveView_ShowTitle = True
                        End If

                    Case Else
                        btBottomCodeText.Image = My.Resources.Tool_CodeLongText
                        ActiveView_ShowCode = ControlToView.eCodeView.Long
                        ActiveView_ShowTitle = True

                End Select
        End Select
        ' Listeners are told that the active control changed, so they can pick up the new display
        ' mode.
        OnActiveControlChanged(GetActiveControl)
    End Sub
    ''' <summary>
    ''' Only the active view's setting is read or written. Without an active view, Get returns
    ''' Nothing, which for this enum is its zero value, and Set is ignored.
    ''' </summary>
    <System.ComponentModel.Browsable(False)> _
    Public Property ActiveView_ShowCode() As ControlToView.eCodeView
        Get
            Dim cvView As ControlToView = GetActiveControlToView()
            If cvView Is Nothing Then Return Nothing
            Return cvView.ShowCode
        End Get
        Set(ByVal ShowCode As ControlToView.eCodeView)
            Dim cvView As ControlToView = GetActiveControlToView()
            If cvView Is Nothing Then Exit Property
            cvView.ShowCode = ShowCode
        End Set
    End Property
    ''' <summary>
    ''' Integer wrapper of ActiveView_ShowCode for COM callers. The value is cast to the enum
    ''' without a range check.
    ''' </summary>
    <System.ComponentModel.Browsable(False)> _
    Public Property ActiveView_ShowCodeCOM() As Integer
        Get
            Return Me.ActiveView_ShowCode
        End Get
        Set(ByVal ShowCode As Integer)
            Me.ActiveView_ShowCode = CType(ShowCode, ControlToView.eCodeView)
        End Set
    End Property
    ''' <summary>
    ''' Without an active view, Get returns Nothing, which for a Boolean is False, and Set is
    ''' ignored.
    ''' </summary>
    <System.ComponentModel.Browsable(False)> _
    Public Property ActiveView_ShowTitle() As Boolean
        Get
            Dim cvView As ControlToView = GetActiveControlToView()
            If cvView Is Nothing Then Return Nothing
            Return cvView.ShowTitle
        End Get
        Set(ByVal ShowTitle As Boolean)
            Dim cvView As ControlToView = GetActiveControlToView()
            If cvView Is Nothing Then Exit Property
            cvView.ShowTitle = ShowTitle
        End Set
    End Property
    <System.ComponentModel.Browsable(False)> _
    Public ReadOnly Property ActiveView_Selections() As SelectionsDefinition
        Get
            Dim cvView As ControlToView = GetActiveControlToView()
            If cvView Is Nothing Then Return Nothing
            Return cvView.Selections
        End Get
    End Property
    Public Function ActiveView_GetKeys() As String()
        Dim cvView As ControlToView = GetActiveControlToView()
        If cvView Is Nothing Then Return Nothing
        Return cvView.GetKeys()
    End Function
    ''' <summary>
    ''' The wait cursor is restored on every exit path, including the early exit when there is no
    ''' collector view.
    ''' </summary>
    Public Sub ActiveView_SelectionAll()
        Me.Cursor = Cursors.WaitCursor
        If ToolChecked = TableOfSaleEstimates.Name.Generals Then
            ' For Generals, only a focused control of type ControlToView in gdDetails is acted on;
            ' any other focused control leaves the selection as it is.
            If TypeOf (gdDetails.FocusedControl) Is ControlToView Then
                With CType(gdDetails.FocusedControl, Library.TreeView)
                    .Selections.SelectAll()
                    .Invalidate()
                    OnActiveControlChanged(CType(gdDetails.FocusedControl, Library.TreeView))
                End With
            End If
        Else
            Dim cvView As CollectorView = GetActiveCollectorView()
            If cvView Is Nothing Then Me.Cursor = Cursors.Default : Exit Sub
            ' The focused control is treated first as a ControlToPreview. If that assignment or
            ' SelectAll throws, for example because the focused control is of another type, the
            ' whole collector view is selected and repainted. Only this fallback raises
            ' OnActiveControlChanged.
            Try
                Dim ctpControl As ControlToPreview = cvView.FocusedControl
                ctpControl.SelectAll()
            Catch ex As Exception
                cvView.Selections.SelectAll()
                cvView.Invalidate()
                OnActiveControlChanged(cvView)
            End Try
        End If
        Me.Cursor = Cursors.Default
    End Sub
    ''' <summary>
    ''' Mirrors ActiveView_SelectionAll. It clears the selection with the same Generals branch, the
    ''' same preview-first attempt and the same collector fallback.
    ''' </summary>
    Public Sub ActiveView_UnSelectionAll()
        Me.Cursor = Cursors.WaitCursor
        If ToolChecked = TableOfSaleEstimates.Name.Generals Then
            If TypeOf (gdDetails.FocusedControl) Is ControlToView Then
                With CType(gdDetails.FocusedControl, Library.TreeView)
                    .Selections.DeSelectAll()
                    .Invalidate()
                    OnActiveControlChanged(CType(gdDetails.FocusedControl, Library.TreeView))
                End With
            End If
        Else
            Dim cvView As CollectorView = GetActiveCollectorView()
            If cvView Is Nothing Then Me.Cursor = Cursors.Default : Exit Sub
            Try
                Dim ctpControl As ControlToPreview = cvView.FocusedControl
                ctpControl.DeselectAll()
            Catch ex As Exception
                cvView.Selections.DeSelectAll()
                cvView.Invalidate()
                OnActiveControlChanged(cvView)
            End Try
        End If
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' These three public entry points reuse the button handlers and pass Nothing as sender and
    ''' event arguments.
    ''' </summary>
    Public Sub ActiveView_SelectionProperties()
        btSelectByParameters_Click(Nothing, Nothing)
    End Sub
    Public Sub ActiveView_UnSelectionProperties()
        btUnselectByParameters_Click(Nothing, Nothing)
    End Sub
    Public Sub ActiveView_Remove()
        btRemove_Click(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Shows the printer properties dialog for the shared printer settings, owned by this control's
    ''' window handle. Any failure is shown as an exclamation message and not rethrown.
    ''' </summary>
    Public Sub ActiveView_PrintConfiguration()
        Dim AddIn As PrintingConfiguration = Nothing

        Try

            AddIn = New PrintingConfiguration
            AddIn.Initialize(Me.Handle)

            With Me.SaleEstimates.Printer
                AddIn.OpenPrinterPropertiesDialog(.PrinterSettings)
            End With

        Catch ex As Exception
            SendMessageBox(Me.SaleEstimates, MsgBoxStyle.Exclamation, ex)

        End Try

        If Not AddIn Is Nothing Then
            AddIn = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Printing happens only when the user confirms the print dialog with OK. Exceptions become a
    ''' message box, and the control is shown again whatever the outcome.
    ''' </summary>
    Public Sub ActiveView_Print()
        Try
            If Me.SaleEstimates.Printer.ShowDialog() = DialogResult.OK Then
                Print()
            End If

        Catch ex As Exception
            SendMessageBox(Me.SaleEstimates, MsgBoxStyle.Exclamation, ex)
        End Try
        Me.Show()
    End Sub
    ''' <summary>
    ''' The given dialog replaces the estimate's Printer, so later prints and configuration use it
    ''' too.
    ''' </summary>
    Public Sub ActiveView_Print(ByVal Printer As PrintDialog)
        mSaleEstimates.Printer = Printer
        ActiveView_Print()
    End Sub
    ''' <summary>
    ''' Skips the print dialog: the settings are applied by SetPrintConfiguration and printing
    ''' starts at once. Exceptions are not caught here.
    ''' </summary>
    Public Sub ActiveView_Print(ByVal PrinterName As String, ByVal bPrintToFile As Boolean, ByVal Duplex As Integer, ByVal Collate As Boolean, ByVal Color As Boolean, ByVal Copies As Integer, ByVal Landscape As Boolean, ByVal PaperSource As Integer, ByVal PaperSize As Integer, ByVal PrinterResolution As Integer)
        SetPrintConfiguration(PrinterName, bPrintToFile, Duplex, Collate, Color, Copies, Landscape, PaperSource, PaperSize, PrinterResolution)
        Print()
        Me.Show()
    End Sub
    ''' <summary>
    ''' Takes native DEVNAMES and DEVMODE handles and copies them into the shared PrinterSettings
    ''' before printing, again without a dialog or error handling.
    ''' </summary>
    Public Sub ActiveView_Print(ByVal hDevNames As IntPtr, ByVal hDevMode As IntPtr)
        Me.SaleEstimates.Printer.PrinterSettings.SetHdevnames(hDevNames)
        Me.SaleEstimates.Printer.PrinterSettings.SetHdevmode(hDevMode)
        Print()
        Me.Show()
    End Sub

    ''' <summary>
    ''' Any tool not listed, Generals included, falls back to the EstimatedSpecifications layout.
    ''' </summary>
    Private Sub GetNewLayout(ByRef NewLayout As ViewStyle)
    Select Case ToolChecked
        Case TableOfSaleEstimates.Name.Articles : NewLayout = Me.SaleEstimates.Articles.GetLayout()
        Case TableOfSaleEstimates.Name.BuildingContract : NewLayout = Me.SaleEstimates.BuildingContract.GetLayout()
        Case TableOfSaleEstimates.Name.Contractors : NewLayout = Me.SaleEstimates.Contractors.GetLayout()
        Case TableOfSaleEstimates.Name.Dimensions : NewLayout = Me.SaleEstimates.Dimensions.GetLayout()
        Case TableOfSaleEstimates.Name.TechnicalSpecifications : NewLayout = Me.SaleEstimates.TechnicalSpecifications.GetLayout()
        Case TableOfSaleEstimates.Name.VAT : NewLayout = Me.SaleEstimates.VATs.GetLayout()
        Case TableOfSaleEstimates.Name.Quantitative : NewLayout = Me.SaleEstimates.Quantitative.GetLayout()
        Case TableOfSaleEstimates.Name.Locations : NewLayout = Me.SaleEstimates.Locations.GetLayout()
        Case TableOfSaleEstimates.Name.UserParameters : NewLayout = Me.SaleEstimates.UserParameters.GetLayout()
        Case Else : NewLayout = Me.SaleEstimates.EstimatedSpecifications.GetLayout()

    End Select
    End Sub
    ''' <summary>
    ''' Builds the translated table names in a fixed order of 12 entries. The index of each entry is
    ''' the MainDataIndex read by GetDataColumns and GetSecondaryData, so reordering here means
    ''' reordering their cases too.
    ''' </summary>
    Private Sub GetMainData(ByRef MainData() As String)
        Dim aItem As New List(Of String)

        aItem.Add(Translator.Translate(Message.TableSaleEstimates_Key))
        aItem.Add(Translator.Translate(Message.TableEstimatedSpecifications_Key))
        aItem.Add(Translator.Translate(Message.TableArticles_Key))
        aItem.Add(Translator.Translate(Message.TableAltResources_Key))
        aItem.Add(Translator.Translate(Message.TableContractors_Key))
        aItem.Add(Translator.Translate(Message.TableMathExpresion_Key))
        aItem.Add(Translator.Translate(Message.TableTaxes_Key))
        aItem.Add(Translator.Translate(Message.TableGeneralities_Key))
        aItem.Add(Translator.Translate(Message.TableQuantitative_Key))
        aItem.Add(Translator.Translate(Message.TableLocations_Key))
        aItem.Add(Translator.Translate(Message.TableBatch_Key))
        aItem.Add(Translator.Translate(Message.TableUserParameters_Key))

        ' ToArray makes a new array, so clearing the list afterwards leaves the result intact.
        MainData = aItem.ToArray()
        aItem.Clear()
    End Sub
    ''' <summary>
    ''' Returns, by reference, the column set for one MainDataIndex from 0 to 11. The three column
    ''' names are reset to empty first, so only index 0 returns non-empty reserved, code-end and
    ''' affected column names.
    ''' </summary>
    Private Sub GetDataColumns(ByVal MainDataIndex As Integer, ByRef DataColumns As Columns, ByRef ReservedColumn As String, ByRef CodeEndColumn As String, ByRef AffectedColumn As String)
        ReservedColumn = ""
        CodeEndColumn = ""
        AffectedColumn = ""
        ' An index outside 0–11 matches no case and leaves DataColumns as the caller passed it.
        ' Index 10 reads the batch-allocation columns of Generalities instead of its main data.
        Select Case MainDataIndex
            Case 0 : DataColumns = Me.SaleEstimates.EstimatedSpecifications.sData.Columns : ReservedColumn = "BuildingContract_Reserved" : CodeEndColumn = "BuildingContract_CodeEnd" : AffectedColumn = "BuildingContract_CodeAffected"
            Case 1 : DataColumns = Me.SaleEstimates.Articles.sData.Columns
            Case 2 : DataColumns = Me.SaleEstimates.BuildingContract.sData.Columns
            Case 3 : DataColumns = Me.SaleEstimates.TechnicalSpecifications.sData.Columns
            Case 4 : DataColumns = Me.SaleEstimates.Contractors.sData.Columns
            Case 5 : DataColumns = Me.SaleEstimates.Dimensions.sData.Columns
            Case 6 : DataColumns = Me.SaleEstimates.VATs.sData.Columns
            Case 7 : DataColumns = Me.SaleEstimates.Generalities.sData.Columns
            Case 8 : DataColumns = Me.SaleEstimates.Quantitative.sData.Columns
            Case 9 : DataColumns = Me.SaleEstimates.Locations.sData.Columns
            Case 10 : DataColumns = Me.SaleEstimates.Generalities.sDataBatchAllocation.Columns
            Case 11 : DataColumns = Me.SaleEstimates.UserParameters.sData.Columns
        End Select
    End Sub
    ''' <summary>
    ''' Lists the translated names of the tables tied to the chosen MainDataIndex. Indexes 7 and 11,
    ''' and any index out of range, have no case and give an empty array.
    ''' </summary>
    Private Sub GetSecondaryData(ByVal MainDataIndex As Integer, ByRef SecondaryData() As String)
        Dim aItem As New List(Of String)

        Select Case MainDataIndex
            Case 0
                aItem.Add(Translator.Translate(Message.TableEstimatedSpecifications_Key))
                aItem.Add(Translator.Translate(Message.TableAltResources_Key))
                aItem.Add(Translator.Translate(Message.TableContractors_Key))
                aItem.Add(Translator.Translate(Message.TableQuantitative_Key))
                aItem.Add(Translator.Translate(Message.TableLocations_Key))
            Case 1
                aItem.Add(Translator.Translate(Message.TableSaleEstimates_Key))
                aItem.Add(Translator.Translate(Message.TableContractors_Key))
            Case 2
                aItem.Add(Translator.Translate(Message.TableSaleEstimates_Key))
            Case 3
                aItem.Add(Translator.Translate(Message.TableSaleEstimates_Key))
            Case 4
                aItem.Add(Translator.Translate(Message.TableSaleEstimates_Key))
                aItem.Add(Translator.Translate(Message.TableEstimatedSpecifications_Key))
                aItem.Add(Translator.Translate(Message.TableBatch_Key))
            Case 5
                aItem.Add(Translator.Translate(Message.TableSaleEstimates_Key))
                aItem.Add(Translator.Translate(Message.TableEstimatedSpecifications_Key))
            Case 6
                aItem.Add(Translator.Translate(Message.TableSaleEstimates_Key))
                aItem.Add(Translator.Translate(Message.TableEstimatedSpecifications_Key))
            Case 8
                aItem.Add(Translator.Translate(Message.TableSaleEstimates_Key))
                aItem.Add(Translator.Translate(Message.TableLocations_Key))
            Case 9
                aItem.Add(Translator.Translate(Message.TableSaleEstimates_Key))
                aItem.Add(Translator.Translate(Message.TableQuantitative_Key))
            Case 10
                aItem.Add(Translator.Translate(Message.TableContractors_Key))
        End Select

        SecondaryData = aItem.ToArray()
        aItem.Clear()
    End Sub

#End Region ' View


End Class
