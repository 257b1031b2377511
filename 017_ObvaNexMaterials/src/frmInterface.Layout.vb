' Part of the main materials form. It keeps menus and toolbar buttons in step with the Dimensions
' and VAT grids, opens the printer properties dialog, and supplies a style editor with the data it
' needs. Each selection handler first works out a row count and whether adding is allowed. From
' those it enables the table-specific menu items, then copies their states onto the shared menu
' items and toolbar buttons. The layout helpers form a set keyed by an index from 0 to 6:
' GetMainData lists seven translated titles, GetSecondaryData lists the link choices for one
' index, GetDataColumns returns that table's columns, and SourceChanged hands the matching tables,
' keys and links to a frmStyleEditor. All table data is read through the mMaterials field.
#Region "Imports"

Imports System.Resources
Imports System.Reflection.Assembly
Imports System.IO.File
Imports System.IO.Path
Imports ObvaNex.Library
Imports ObvaNex.Library.Translation

Imports ObvaNex.Library.TableViewStyle


#End Region

Partial Friend Class frmInterface
    Inherits ObvaNex.Library.frmIFORM

#Region " Strucures & Declarations "


    ''' <summary>
    ''' Delegate type for a parameterless routine that takes no arguments and returns nothing.
    ''' </summary>
    Private Delegate Sub dInitAsynchInvoked()

    ''' <summary>
    ''' Clipboard action for the grids. None is zero, so a variable of this type that has not been
    ''' assigned means no cut or copy is pending.
    ''' </summary>
    Friend Enum enCutCopyAction
        None = 0
        Copy = 1
        Cut = 2
    End Enum

#End Region


#Region " Table Of Selections_Changed Handlers "

    'Projects
    'Works
    'BuildingContract
    'TechnicalSpecifications
    'Contractors
    'Dimensions
    'Articles
    'VATs

    Private Sub cvDimensions_Selections_Changed() Handles cvDimensions.Selections_Changed
        ' Row count of the dimensions grid. It stays 0 when no data is bound, which turns off
        ' every count-based item below.
        Dim nCount As Integer

        ' With no data bound, nothing can be added and nCount keeps its default of 0.
        If (cvDimensions.Data Is Nothing) Then
            nCount = 0
            mnuDimensionAddDim.Enabled = False

        Else
            ' Adding is blocked when either the grid's own data or the whole plugin is read-only.
            ' The count is still taken in that case, so selection and export items keep working on
            ' read-only data.
            If (cvDimensions.Data.ReadOnly OrElse mMaterials.Plugin.ReadOnly) Then
                nCount = cvDimensions.Data.Count
                mnuDimensionAddDim.Enabled = False
            Else
                nCount = cvDimensions.Data.Count
                mnuDimensionAddDim.Enabled = True
            End If
        End If
        ' Remove depends only on whether rows exist, not on the current selection or the read-only
        ' state.
        If (nCount = 0) Then
            mnuDimensionRemove.Enabled = False
        Else
            mnuDimensionRemove.Enabled = True
        End If

        ' Modify is shown or hidden, not enabled or disabled, depending on whether at least one
        ' row is selected.
        mnuDimensionModify.Visible = cvDimensions.Selections.Count > 0

        ' The gravity modification only needs the table to contain rows.
        mnuDimensionModifyGravity.Enabled = (nCount > 0)

        ' Adding a unit follows exactly the same rule as adding a dimension, so the two are tied
        ' together.
        mnuDimensionAddUnit.Enabled = mnuDimensionAddDim.Enabled

        ' Select all is offered only while some rows are still unselected. With 5 rows and 3
        ' selected it is enabled; with 5 of 5 selected, or 0 rows, it is disabled. Selecting by
        ' parameters shares that state.
        mnuDimensionSelectAll.Enabled = (nCount > 0 AndAlso nCount <> cvDimensions.Selections.Count)
        mnuDimensionSelectByParameters.Enabled = mnuDimensionSelectAll.Enabled

        ' Unselect items need at least one selected row, whatever the row count.
        mnuDimensionUnselectall.Enabled = (cvDimensions.Selections.Count <> 0)
        mnuDimensionUnselectByParameters.Enabled = mnuDimensionUnselectall.Enabled


        ' Export works on the whole table, so it needs rows; exporting the selection needs a
        ' non-empty selection.
        mnuExport.Enabled = (nCount > 0)
        mnuExportSelection.Enabled = (cvDimensions.Selections.Count > 0)

        ' The shared selection items copy the dimension-specific ones. These lines must therefore
        ' run after those items are set above, or they would pick up stale states.
        mnuSelectAll.Enabled = mnuDimensionSelectAll.Enabled
        mnuSelectByParameters.Enabled = mnuDimensionSelectByParameters.Enabled
        mnuUnSelectAll.Enabled = mnuDimensionUnselectall.Enabled
        mnuUnSelectByParameters.Enabled = mnuDimensionUnselectByParameters.Enabled

        ' Toolbar buttons mirror the menu items just set. Duplicate and shift are never available
        ' while the dimensions grid drives the state.
        btModify.Enabled = mnuDimensionModifyGravity.Enabled
        btAddSameLevel.Enabled = mnuDimensionAddDim.Enabled
        btAddUnder.Enabled = mnuDimensionAddUnit.Enabled
        btDuplicate.Enabled = False
        btShift.Enabled = False
        btRemove.Enabled = mnuDimensionRemove.Enabled
        btSelectAll.Enabled = mnuDimensionSelectAll.Enabled
        btSelectByParameters.Enabled = mnuDimensionSelectByParameters.Enabled
        btUnselectAll.Enabled = mnuDimensionUnselectall.Enabled
        btUnselectByParameters.Enabled = mnuDimensionUnselectByParameters.Enabled

    End Sub

    ''' <summary>
    ''' Same pattern as the dimensions handler, applied to the VAT grid and its own menu items.
    ''' </summary>
    Private Sub cvVATS_Selections_Changed() Handles cvVATS.Selections_Changed
        Dim nCount As Integer

        If (cvVATS.Data Is Nothing) Then
            nCount = 0
            mnuVATSAdd.Enabled = False

        Else
            ' Adding a VAT is blocked when either the grid data or the plugin is read-only. The
            ' count is still read so that remove, modify and export stay usable.
            If (cvVATS.Data.ReadOnly OrElse mMaterials.Plugin.ReadOnly) Then
                nCount = cvVATS.Data.Count
                mnuVATSAdd.Enabled = False
            Else
                nCount = cvVATS.Data.Count
                mnuVATSAdd.Enabled = True
            End If
        End If
        ' Remove needs only existing rows.
        If (nCount = 0) Then
            mnuVATSRemove.Enabled = False
        Else
            mnuVATSRemove.Enabled = True
        End If

        ' Unlike the dimensions view, VAT modification is enabled rather than shown, and it
        ' depends only on rows existing, not on the selection.
        mnuVATSModify.Enabled = (nCount > 0)

        mnuExport.Enabled = (nCount > 0)
        ' Selections is tested for Nothing before its count is read, so a grid without a selection
        ' collection disables export of the selection.
        mnuExportSelection.Enabled = (cvVATS.Selections IsNot Nothing AndAlso cvVATS.Selections.Count > 0)

        ' All selection menu items are switched off while the VAT grid drives the state.
        mnuSelectAll.Enabled = False
        mnuSelectByParameters.Enabled = False
        mnuUnSelectAll.Enabled = False
        mnuUnSelectByParameters.Enabled = False

        ' Buttons follow the VAT menu items set above. Adding below, duplicating, shifting and all
        ' selection buttons are always off here.
        btModify.Enabled = mnuVATSModify.Enabled
        btAddSameLevel.Enabled = mnuVATSAdd.Enabled
        btAddUnder.Enabled = False
        btDuplicate.Enabled = False
        btShift.Enabled = False
        btRemove.Enabled = mnuVATSRemove.Enabled
        btSelectAll.Enabled = False
        btSelectByParameters.Enabled = False
        btUnselectAll.Enabled = False
        btUnselectByParameters.Enabled = False

    End Sub

#End Region


#Region " Printing Configuration "

    ''' <summary>
    ''' Opens the printer properties dialog on the settings of the shared printer's document. Any
    ''' exception raised while building or showing the dialog is reported in an exclamation message
    ''' box and does not propagate.
    ''' </summary>
    Private Sub mnuConfiguration_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPrintSetup.Click
        Dim pDoc As Printing.PrintDocument
        Dim pDialog As DialogResult
        Dim Config As PrintingConfiguration

        Try

            Config = New PrintingConfiguration()

            ' The configuration object receives this form's window handle before any dialog is
            ' opened from it.
            Config.Initialize(Me.Handle)

            With mMaterials.Printer
                pDoc = .Document
                ' The dialog is given the PrinterSettings object of the document held by
                ' mMaterials.Printer, not a separate settings instance.
                pDialog = Config.OpenPrinterPropertiesDialog(pDoc.PrinterSettings)

            End With

            If (pDialog = Windows.Forms.DialogResult.OK) Then
            End If

        Catch ex As Exception

            ' Every failure ends here, including a missing printer document, and is shown through
            ' GeneralsMat with the exclamation style.
            GeneralsMat.SendMessageBox(mMaterials, MsgBoxStyle.Exclamation, ex)

        End Try


    End Sub

#End Region

#Region " Export & Import - Current sDataView "

    ''' <summary>
    ''' Returns, through NewLayout, the layout of the table whose tool is currently checked. Any
    ''' value not listed falls to Case Else and yields the Works layout.
    ''' </summary>
    Private Sub GetNewLayout(ByRef NewLayout As TableViewStyle.ViewStyle)

        Select Case Me.ToolChecked
            Case TableOfMaterial.Name.Articles
                NewLayout = mMaterials.Articles.GetLayout
            Case TableOfMaterial.Name.BuildingContract
                NewLayout = mMaterials.BuildingContract.GetLayout()
            Case TableOfMaterial.Name.Contractors
                NewLayout = mMaterials.Contractors.GetLayout()
            Case TableOfMaterial.Name.Dimensions
                NewLayout = mMaterials.Dimensions.GetLayout()
            Case TableOfMaterial.Name.TechnicalSpecifications
                NewLayout = mMaterials.TechnicalSpecifications.GetLayout()
            Case TableOfMaterial.Name.VAT
                NewLayout = mMaterials.VATs.GetLayout()
            Case Else ' Works
                NewLayout = mMaterials.Works.GetLayout
        End Select

    End Sub

    ''' <summary>
    ''' Fills MainData with seven translated titles in a fixed order. Positions 0 to 6 are the index
    ''' range that GetDataColumns, GetSecondaryData and SourceChanged switch on.
    ''' </summary>
    Private Sub GetMainData(ByRef MainData() As String)
        Dim lstData As List(Of String)

        lstData = New List(Of String)

        lstData.Add(GeneralsMat.Translator.Translate(Message.Project))
        lstData.Add(GeneralsMat.Translator.Translate(Message.Works))
        lstData.Add(GeneralsMat.Translator.Translate(Message.BuildingContract))
        lstData.Add(GeneralsMat.Translator.Translate(Message.TechnicalSpecifications))

        lstData.Add(GeneralsMat.Translator.Translate(Message.Contractors))
        lstData.Add(GeneralsMat.Translator.Translate(Message.Dimensions))
        lstData.Add(GeneralsMat.Translator.Translate(Message.VAT))

        ' ToArray copies the items into a new array, so clearing the list afterwards leaves
        ' MainData intact.
        MainData = lstData.ToArray()

        lstData.Clear()

    End Sub

    ''' <summary>
    ''' Returns, through ByRef parameters, the columns of the table chosen by MainDataIndex. Only
    ''' index 0 also returns the three BuildingContract column names.
    ''' </summary>
    Private Sub GetDataColumns(ByVal MainDataIndex As Integer,
                               ByRef DataColumns As Columns,
                                ByRef ReservedColumn As String,
                                ByRef CodeEndColumn As String,
                                ByRef AffectedColumn As String)

        ' The three names are reset first, so every index except 0 returns them empty. An index
        ' outside 0 to 6 matches no case and leaves DataColumns exactly as the caller passed it.
        ReservedColumn = ""
        CodeEndColumn = ""
        AffectedColumn = ""
        Select Case MainDataIndex
            Case 0 ' Title: Works
                DataColumns = mMaterials.Works.sData.Columns
                ReservedColumn = "BuildingContract_Reserved"
                CodeEndColumn = "BuildingContract_CodeEnd"
                AffectedColumn = "BuildingContract_CodeAffected"

            Case 1 ' Title: Articles
                DataColumns = mMaterials.Articles.sData.Columns
            Case 2 ' Title: BuildingContract
                DataColumns = mMaterials.BuildingContract.sData.Columns
            Case 3 ' Title: TechnicalSpecifications
                DataColumns = mMaterials.TechnicalSpecifications.sData.Columns
            Case 4 ' Title: Contractors
                DataColumns = mMaterials.Contractors.sData.Columns
            Case 5 ' Title: Dimensions
                DataColumns = mMaterials.Dimensions.sData.Columns
            Case 6 ' Title: VAT
                DataColumns = mMaterials.VATs.sData.Columns

        End Select
    End Sub


    ''' <summary>
    ''' Builds the translated link choices for one main index. Each index yields as many entries as
    ''' SourceChanged has specific secondary cases for it, for example three for index 0 and one for
    ''' index 2. An index outside 0 to 6 yields an empty array.
    ''' </summary>
    Private Sub GetSecondaryData(ByVal MainDataIndex As Integer,
                                 ByRef SecondaryData() As String)
        Dim lstData As List(Of String)

        lstData = New List(Of String)

        Select Case MainDataIndex

            Case 0 ' Title: Works
                ' Links


                lstData.Add(GeneralsMat.Translator.Translate(Message.Works))
                lstData.Add(GeneralsMat.Translator.Translate(Message.TechnicalSpecifications))
                lstData.Add(GeneralsMat.Translator.Translate(Message.Contractors))

            Case 1 ' Title: Articles

                lstData.Add(GeneralsMat.Translator.Translate(Message.Project))
                lstData.Add(GeneralsMat.Translator.Translate(Message.Contractors))

            Case 2 ' Title: BuildingContract
                lstData.Add(GeneralsMat.Translator.Translate(Message.Project))

            Case 3 ' Title: TechnicalSpecifications
                lstData.Add(GeneralsMat.Translator.Translate(Message.Project))

            Case 4 ' Title: Contractors
                lstData.Add(GeneralsMat.Translator.Translate(Message.Project))
                lstData.Add(GeneralsMat.Translator.Translate(Message.Works))

            Case 5 ' Title: Dimensions
                lstData.Add(GeneralsMat.Translator.Translate(Message.Project))
                lstData.Add(GeneralsMat.Translator.Translate(Message.Works))

            Case 6 ' Title: VAT
                lstData.Add(GeneralsMat.Translator.Translate(Message.Project))
                lstData.Add(GeneralsMat.Translator.Translate(Message.Works))

        End Select

        ' The array is a copy, so clearing the list does not empty SecondaryData.
        SecondaryData = lstData.ToArray
        lstData.Clear()

    End Sub


    ''' <summary>
    ''' Reconfigures the style editor for one main table and one of its link choices with a single
    ''' ChangeData call. Every call passes Nothing for the first four arguments, the VAT data fifth,
    ''' and then the main table's data and keys. Any secondary index without its own case, such as
    ''' -1, reaches Case Else: no link table, no linked data, Default direction and isOriginal.
    ''' </summary>
    Private Sub SourceChanged(ByRef fStyle As frmStyleEditor,
                              ByVal MainDataIndex As Integer,
                              ByVal SecondaryDataIndex As Integer)

        Select Case MainDataIndex

            Case 0 ' Title: Works
                ' to host original data
                Select Case SecondaryDataIndex


                    ' For index 0 each link choice passes a link table held by Works, with Default
                    ' direction and isOriginal, together with the data of the table on the other
                    ' end.
                    Case 0 ' Title: Articles links
                        fStyle.ChangeData(Nothing, Nothing, Nothing, Nothing,
                                          mMaterials.VATs.sData, mMaterials.Works.sData, mMaterials.Works.Keys, "", mMaterials.Works.sDataArticlesLink, LinkDirection.Default,
                                          mMaterials.Articles.sData, Nothing,
                                          "BuildingContract_Reserved", "", "", TableViewStyle.enUnitOfLinkFrom.isOriginal)

                    Case 1 ' Title: TechnicalSpecificationslinks
                        fStyle.ChangeData(Nothing, Nothing, Nothing, Nothing,
                                          mMaterials.VATs.sData, mMaterials.Works.sData, mMaterials.Works.Keys, "", mMaterials.Works.sDataTechnicalSpecificationsLink, LinkDirection.Default,
                                          mMaterials.TechnicalSpecifications.sData, Nothing,
                                          "BuildingContract_Reserved", "", "", TableViewStyle.enUnitOfLinkFrom.isOriginal)


                    Case 2 ' Title: Contractorslinks
                        fStyle.ChangeData(Nothing, Nothing, Nothing, Nothing,
                                          mMaterials.VATs.sData, mMaterials.Works.sData, mMaterials.Works.Keys, "", mMaterials.Works.sDataContractorsLink, LinkDirection.Default,
                                          mMaterials.Contractors.sData, Nothing,
                                          "BuildingContract_Reserved", "", "", TableViewStyle.enUnitOfLinkFrom.isOriginal)

                    ' The fallback for index 0 still names BuildingContract_Reserved, so that
                    ' column is passed whether or not a link is chosen.
                    Case Else
                        fStyle.ChangeData(Nothing, Nothing, Nothing, Nothing,
                     mMaterials.VATs.sData, mMaterials.Works.sData, mMaterials.Works.Keys, "", Nothing, LinkDirection.Default,
                     Nothing, Nothing,
                     "BuildingContract_Reserved", "", "", TableViewStyle.enUnitOfLinkFrom.isOriginal)

                End Select
            ' Articles is the destination side of the Works link, hence FromDestToSource,
            ' and the source side of the Contractors link, hence Default.
            Case 1 ' Title: Articles
                Select Case SecondaryDataIndex

                    ' Reuses the link table held by Works for its Articles choice, with Works'
                    ' data as the other side and the unit setting ToDestination.
                    Case 0 ' Title: works

                        fStyle.ChangeData(Nothing, Nothing, Nothing, Nothing,
                                          mMaterials.VATs.sData, mMaterials.Articles.sData, mMaterials.Articles.Keys, "", mMaterials.Works.sDataArticlesLink, LinkDirection.FromDestToSource,
                                          mMaterials.Works.sData, Nothing,
                                          "", "", "", TableViewStyle.enUnitOfLinkFrom.ToDestination)

                    Case 1 ' Title: Contractors links


                        ' Here Articles holds the link table itself, so the call keeps Default
                        ' direction and isOriginal.
                        fStyle.ChangeData(Nothing, Nothing, Nothing, Nothing,
                                          mMaterials.VATs.sData, mMaterials.Articles.sData, mMaterials.Articles.Keys, "",
                                          mMaterials.Articles.sDataContractorsLink, LinkDirection.Default,
                                          mMaterials.Contractors.sData, Nothing,
                                          "", "", "", TableViewStyle.enUnitOfLinkFrom.isOriginal)

                    Case Else
                        fStyle.ChangeData(Nothing, Nothing, Nothing, Nothing,
                                          mMaterials.VATs.sData, mMaterials.Articles.sData, mMaterials.Articles.Keys, "", Nothing, LinkDirection.Default,
                                          Nothing, Nothing,
                                          "", "", "", TableViewStyle.enUnitOfLinkFrom.isOriginal)

                End Select
            Case 2 ' Title: BuildingContract

                Select Case SecondaryDataIndex


                    ' No link table is passed, but the direction is reversed and the three
                    ' BuildingContract column names reported by GetDataColumns for index 0 are
                    ' supplied.
                    Case 0 ' Title: Works

                        fStyle.ChangeData(Nothing, Nothing, Nothing, Nothing,
                                          mMaterials.VATs.sData, mMaterials.BuildingContract.sData, mMaterials.BuildingContract.Keys, "", Nothing, LinkDirection.FromDestToSource,
                                          mMaterials.Works.sData, Nothing,
                                          "BuildingContract_Reserved", "BuildingContract_CodeEnd", "BuildingContract_CodeAffected", TableViewStyle.enUnitOfLinkFrom.ToDestination)


                    Case Else
                        fStyle.ChangeData(Nothing, Nothing, Nothing, Nothing,
                                          mMaterials.VATs.sData, mMaterials.BuildingContract.sData, mMaterials.BuildingContract.Keys, "", Nothing, LinkDirection.Default,
                                          Nothing, Nothing,
                                          "", "", "", TableViewStyle.enUnitOfLinkFrom.isOriginal)

                End Select
            Case 3 ' Title: TechnicalSpecifications
                Select Case SecondaryDataIndex

                    ' Uses the TechnicalSpecifications link held by Works, seen from its
                    ' destination end, with Works' data on the other side.
                    Case 0 ' Title: Works

                        fStyle.ChangeData(Nothing, Nothing, Nothing, Nothing,
                                          mMaterials.VATs.sData, mMaterials.TechnicalSpecifications.sData, mMaterials.TechnicalSpecifications.Keys, "", mMaterials.Works.sDataTechnicalSpecificationsLink, LinkDirection.FromDestToSource,
                                          mMaterials.Works.sData, Nothing,
                                          "", "", "", TableViewStyle.enUnitOfLinkFrom.ToDestination)

                    Case Else

                        fStyle.ChangeData(Nothing, Nothing, Nothing, Nothing,
                                          mMaterials.VATs.sData, mMaterials.TechnicalSpecifications.sData, mMaterials.TechnicalSpecifications.Keys, "", Nothing, LinkDirection.Default,
                                          Nothing, Nothing,
                                          "", "", "", TableViewStyle.enUnitOfLinkFrom.isOriginal)

                End Select
            Case 4 ' Title: Contractors
                Select Case SecondaryDataIndex


                    ' Contractors is the destination of two links, one held by Works and one by
                    ' Articles. Both calls reverse the direction and use ToDestination.
                    Case 0 ' Title: Works

                        fStyle.ChangeData(Nothing, Nothing, Nothing, Nothing,
                                          mMaterials.VATs.sData, mMaterials.Contractors.sData, mMaterials.Contractors.Keys, "", mMaterials.Works.sDataContractorsLink, LinkDirection.FromDestToSource,
                                          mMaterials.Works.sData, Nothing,
                                          "", "", "", TableViewStyle.enUnitOfLinkFrom.ToDestination)


                    Case 1

                        fStyle.ChangeData(Nothing, Nothing, Nothing, Nothing,
                                          mMaterials.VATs.sData, mMaterials.Contractors.sData, mMaterials.Contractors.Keys, "", mMaterials.Articles.sDataContractorsLink, LinkDirection.FromDestToSource,
                                          mMaterials.Articles.sData, Nothing,
                                          "", "", "", TableViewStyle.enUnitOfLinkFrom.ToDestination)

                    Case Else
                        fStyle.ChangeData(Nothing, Nothing, Nothing, Nothing,
                                          mMaterials.VATs.sData, mMaterials.Contractors.sData, mMaterials.Contractors.Keys, "", Nothing, LinkDirection.Default,
                                          Nothing, Nothing,
                                          "", "", "", TableViewStyle.enUnitOfLinkFrom.isOriginal)

                End Select
            Case 5 ' Title: Dimensions
                Select Case SecondaryDataIndex


                    Case 0 ' Title: Works

                        ' Dimensions passes no link table. Instead it names the column "Unit" and
                        ' supplies Works' data, with the direction reversed but the unit setting
                        ' left at isOriginal.
                        fStyle.ChangeData(Nothing, Nothing, Nothing, Nothing,
                                          mMaterials.VATs.sData, mMaterials.Dimensions.sData, mMaterials.Dimensions.Keys, "Unit", Nothing, LinkDirection.FromDestToSource,
                                          mMaterials.Works.sData, Nothing,
                                          "", "", "", TableViewStyle.enUnitOfLinkFrom.isOriginal)


                    ' Identical to the Works choice above, except that Articles' data is supplied
                    ' as the other side.
                    Case 1
                        fStyle.ChangeData(Nothing, Nothing, Nothing, Nothing,
                                          mMaterials.VATs.sData, mMaterials.Dimensions.sData, mMaterials.Dimensions.Keys, "Unit", Nothing, LinkDirection.FromDestToSource,
                                          mMaterials.Articles.sData, Nothing,
                                          "", "", "", TableViewStyle.enUnitOfLinkFrom.isOriginal)

                    ' The fallback clears the column name as well as the link, so "Unit" is passed
                    ' only when a link choice is made.
                    Case Else
                        fStyle.ChangeData(Nothing, Nothing, Nothing, Nothing,
                                          mMaterials.VATs.sData, mMaterials.Dimensions.sData, mMaterials.Dimensions.Keys, "", Nothing, LinkDirection.Default,
                                          Nothing, Nothing,
                                          "", "", "", TableViewStyle.enUnitOfLinkFrom.isOriginal)

                End Select
            Case 6 ' Title: VAT
                Select Case SecondaryDataIndex


                    Case 0 ' Title: Works
                        ' The VAT data appears both as the fifth argument and as the main table.
                        ' The named column is "CodeVAT", the direction is reversed, and the unit
                        ' setting is ToDestination.
                        fStyle.ChangeData(Nothing, Nothing, Nothing, Nothing,
                                          mMaterials.VATs.sData, mMaterials.VATs.sData, mMaterials.VATs.Keys, "CodeVAT", Nothing, LinkDirection.FromDestToSource,
                                          mMaterials.Works.sData, Nothing,
                                          "", "", "", TableViewStyle.enUnitOfLinkFrom.ToDestination)


                    Case 1 ' Title: Articles
                        fStyle.ChangeData(Nothing, Nothing, Nothing, Nothing,
                                          mMaterials.VATs.sData, mMaterials.VATs.sData, mMaterials.VATs.Keys, "CodeVAT", Nothing, LinkDirection.FromDestToSource,
                                          mMaterials.Articles.sData, Nothing,
                                          "", "", "", TableViewStyle.enUnitOfLinkFrom.ToDestination)


                    Case Else
                        ' The fallback drops "CodeVAT" and the linked data together.
                        fStyle.ChangeData(Nothing, Nothing, Nothing, Nothing,
                                          mMaterials.VATs.sData, mMaterials.VATs.sData, mMaterials.VATs.Keys, "", Nothing, LinkDirection.Default,
                                          Nothing, Nothing,
                                          "", "", "", TableViewStyle.enUnitOfLinkFrom.isOriginal)

                End Select
        End Select
    End Sub

#End Region

    ''' <summary>
    ''' Creates a new database only when the plugin reports that it can; otherwise the click does
    ''' nothing.
    ''' </summary>
    Private Sub mnuNewDB_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuNewDB.Click

        If mMaterials.Plugin.IsCanCreateNewDatabase Then
            mMaterials.Plugin.CreateNewDatabase()
        End If

    End Sub

End Class
