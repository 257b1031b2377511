' SourceChanged hands a style editor form the data it should work on, picked from the sale
' estimate held in Me.SaleEstimates by two indexes. The main index picks the table being styled
' and the secondary index picks which other table, if any, is linked to it. Every matched branch
' makes one ChangeData call. The first five arguments are always the general data, the two charge
' tables, the batch data or Nothing, and the VAT data. The rest carry the main table and its keys,
' an optional link table with its direction, up to two linked tables, four column names and a link
' unit.
Imports ObvaNex.Library

Partial Public Class SaleInterface
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Reads Me.SaleEstimates and changes nothing on this control; the only output is the
    ''' ChangeData call on fStyle, which is passed ByRef but never reassigned here. In each call the
    ''' arguments in order are: five shared tables, the main table, its key array, a column name, a
    ''' link table, a LinkDirection, a first and second linked table, three more column names and an
    ''' enUnitOfLinkFrom value.
    ''' </summary>
    Private Sub SourceChanged(ByRef fStyle As TableViewStyle.frmStyleEditor, ByVal MainDataIndex As Integer, ByVal SecondaryDataIndex As Integer)

        ' Main index map: 0 and 10 EstimatedSpecifications, 1 Articles, 2 BuildingContract, 3
        ' TechnicalSpecifications, 4 Contractors, 5 Dimensions, 6 VATs, 7 Generalities, 8
        ' Quantitative, 9 Locations, 11 UserParameters. A main index outside 0 to 11 matches no
        ' case, so no call is made and the editor is left with whatever data it already had.
        Select Case MainDataIndex
            Case 0
                ' Under main index 0 every branch passes the batch data,
                ' "BuildingContract_Reserved" as the first trailing name and link unit None.
                ' Secondary indexes 0 to 4 each pick a link table owned by
                ' EstimatedSpecifications.
                Select Case SecondaryDataIndex
                    ' Articles are linked upward through
                    ' EstimatedSpecifications.sDataArticlesLink. Main index 1, secondary 0 passes
                    ' the same link table with HorizontalDown and the two data tables swapped.
                    Case 0
                        fStyle.ChangeData(Me.SaleEstimates.Generalities.sData, Me.SaleEstimates.Generalities.sDataChargesFromCost, Me.SaleEstimates.Generalities.sDataChargesFromProduct, Me.SaleEstimates.Generalities.sDataBatch, Me.SaleEstimates.VATs.sData, Me.SaleEstimates.EstimatedSpecifications.sData, Me.SaleEstimates.EstimatedSpecifications.Keys, _
                                          "", Me.SaleEstimates.EstimatedSpecifications.sDataArticlesLink, Generals.LinkDirection.HorizontalUp, Me.SaleEstimates.Articles.sData, Nothing, _
                                          "BuildingContract_Reserved", "", "", TableViewStyle.enUnitOfLinkFrom.None)
                    ' Technical specifications are linked through their link table on
                    ' EstimatedSpecifications. Main index 3, secondary 0 passes this table again
                    ' with HorizontalDown.
                    Case 1
                        fStyle.ChangeData(Me.SaleEstimates.Generalities.sData, Me.SaleEstimates.Generalities.sDataChargesFromCost, Me.SaleEstimates.Generalities.sDataChargesFromProduct, Me.SaleEstimates.Generalities.sDataBatch, Me.SaleEstimates.VATs.sData, Me.SaleEstimates.EstimatedSpecifications.sData, Me.SaleEstimates.EstimatedSpecifications.Keys, _
                                          "", Me.SaleEstimates.EstimatedSpecifications.sDataTechnicalSpecificationsLink, Generals.LinkDirection.HorizontalUp, Me.SaleEstimates.TechnicalSpecifications.sData, Nothing, _
                                          "BuildingContract_Reserved", "", "", TableViewStyle.enUnitOfLinkFrom.None)
                    ' Contractors are linked through EstimatedSpecifications.sDataContractorsLink,
                    ' the table main index 4, secondary 0 uses from the other side.
                    Case 2
                        fStyle.ChangeData(Me.SaleEstimates.Generalities.sData, Me.SaleEstimates.Generalities.sDataChargesFromCost, Me.SaleEstimates.Generalities.sDataChargesFromProduct, Me.SaleEstimates.Generalities.sDataBatch, Me.SaleEstimates.VATs.sData, Me.SaleEstimates.EstimatedSpecifications.sData, Me.SaleEstimates.EstimatedSpecifications.Keys, _
                                          "", Me.SaleEstimates.EstimatedSpecifications.sDataContractorsLink, Generals.LinkDirection.HorizontalUp, Me.SaleEstimates.Contractors.sData, Nothing, _
                                          "BuildingContract_Reserved", "", "", TableViewStyle.enUnitOfLinkFrom.None)
                    ' Secondary indexes 3 and 4 share the quantitative link table but differ in
                    ' the two linked tables. Here Quantitative comes first and Locations second,
                    ' with HorizontalUp.
                    Case 3
                        fStyle.ChangeData(Me.SaleEstimates.Generalities.sData, Me.SaleEstimates.Generalities.sDataChargesFromCost, Me.SaleEstimates.Generalities.sDataChargesFromProduct, Me.SaleEstimates.Generalities.sDataBatch, Me.SaleEstimates.VATs.sData, Me.SaleEstimates.EstimatedSpecifications.sData, Me.SaleEstimates.EstimatedSpecifications.Keys, _
                                          "", Me.SaleEstimates.EstimatedSpecifications.sDataQuantitativeLink, Generals.LinkDirection.HorizontalUp, Me.SaleEstimates.Quantitative.sData, Me.SaleEstimates.Locations.sData, _
                                          "BuildingContract_Reserved", "", "", TableViewStyle.enUnitOfLinkFrom.None)
                    ' Here the order is reversed, Locations first and Quantitative second, and the
                    ' direction is HorizontalAll instead of HorizontalUp.
                    Case 4
                        fStyle.ChangeData(Me.SaleEstimates.Generalities.sData, Me.SaleEstimates.Generalities.sDataChargesFromCost, Me.SaleEstimates.Generalities.sDataChargesFromProduct, Me.SaleEstimates.Generalities.sDataBatch, Me.SaleEstimates.VATs.sData, Me.SaleEstimates.EstimatedSpecifications.sData, Me.SaleEstimates.EstimatedSpecifications.Keys, _
                                          "", Me.SaleEstimates.EstimatedSpecifications.sDataQuantitativeLink, Generals.LinkDirection.HorizontalAll, Me.SaleEstimates.Locations.sData, Me.SaleEstimates.Quantitative.sData, _
                                          "BuildingContract_Reserved", "", "", TableViewStyle.enUnitOfLinkFrom.None)
                    ' Any other secondary index keeps the main table but passes Nothing for the
                    ' link table and both linked tables. It still passes
                    ' "BuildingContract_Reserved", which main indexes 1 to 11 leave empty in their
                    ' fallback branches.
                    Case Else
                        fStyle.ChangeData(Me.SaleEstimates.Generalities.sData, Me.SaleEstimates.Generalities.sDataChargesFromCost, Me.SaleEstimates.Generalities.sDataChargesFromProduct, Me.SaleEstimates.Generalities.sDataBatch, Me.SaleEstimates.VATs.sData, Me.SaleEstimates.EstimatedSpecifications.sData, Me.SaleEstimates.EstimatedSpecifications.Keys, _
                                          "", Nothing, Generals.LinkDirection.HorizontalUp, Nothing, Nothing, _
                                          "BuildingContract_Reserved", "", "", TableViewStyle.enUnitOfLinkFrom.None)
                End Select
            ' From main index 1 on, the batch argument is Nothing wherever it is not named. Main
            ' index 1 is also the first to use HorizontalDown and Row links back toward the
            ' estimated specifications.
            Case 1
                Select Case SecondaryDataIndex
                    ' Mirrors main 0, secondary 0: same sDataArticlesLink table, but Articles is
                    ' the main table, EstimatedSpecifications is the linked one and the direction
                    ' is HorizontalDown with a Row link unit.
                    Case 0
                        fStyle.ChangeData(Me.SaleEstimates.Generalities.sData, Me.SaleEstimates.Generalities.sDataChargesFromCost, Me.SaleEstimates.Generalities.sDataChargesFromProduct, Nothing, Me.SaleEstimates.VATs.sData, Me.SaleEstimates.Articles.sData, Me.SaleEstimates.Articles.Keys, _
                                          "", Me.SaleEstimates.EstimatedSpecifications.sDataArticlesLink, Generals.LinkDirection.HorizontalDown, Me.SaleEstimates.EstimatedSpecifications.sData, Nothing, _
                                          "", "", "", TableViewStyle.enUnitOfLinkFrom.Row)
                    ' Uses the link table owned by Articles rather than one on
                    ' EstimatedSpecifications. Unlike the other HorizontalDown branches, this one
                    ' passes link unit None. The same sDataContractorsLink table is reused by main
                    ' 4, secondary 1 with the roles swapped.
                    Case 1
                        fStyle.ChangeData(Me.SaleEstimates.Generalities.sData, Me.SaleEstimates.Generalities.sDataChargesFromCost, Me.SaleEstimates.Generalities.sDataChargesFromProduct, Nothing, Me.SaleEstimates.VATs.sData, Me.SaleEstimates.Articles.sData, Me.SaleEstimates.Articles.Keys, _
                                          "", Me.SaleEstimates.Articles.sDataContractorsLink, Generals.LinkDirection.HorizontalDown, Me.SaleEstimates.Contractors.sData, Nothing, _
                                          "", "", "", TableViewStyle.enUnitOfLinkFrom.None)
                    Case Else
                        fStyle.ChangeData(Me.SaleEstimates.Generalities.sData, Me.SaleEstimates.Generalities.sDataChargesFromCost, Me.SaleEstimates.Generalities.sDataChargesFromProduct, Nothing, Me.SaleEstimates.VATs.sData, Me.SaleEstimates.Articles.sData, Me.SaleEstimates.Articles.Keys, _
                                          "", Nothing, Generals.LinkDirection.HorizontalUp, Nothing, Nothing, _
                                          "", "", "", TableViewStyle.enUnitOfLinkFrom.None)
                End Select
            ' BuildingContract is the only main table for which the column-name arguments are
            ' filled in: "BuildingContract_CodeAffected" in the eighth and fifteenth positions,
            ' and "BuildingContract_Reserved" and "BuildingContract_CodeEnd" in the thirteenth and
            ' fourteenth.
            Case 2
                Select Case SecondaryDataIndex
                    Case 0
                        ' No link table is passed, yet EstimatedSpecifications is given as the
                        ' linked table with HorizontalDown and Row. The relation therefore rests
                        ' on the named columns, not on a separate link table.
                        fStyle.ChangeData(Me.SaleEstimates.Generalities.sData, Me.SaleEstimates.Generalities.sDataChargesFromCost, Me.SaleEstimates.Generalities.sDataChargesFromProduct, Nothing, Me.SaleEstimates.VATs.sData, Me.SaleEstimates.BuildingContract.sData, Me.SaleEstimates.BuildingContract.Keys, _
                                          "BuildingContract_CodeAffected", Nothing, Generals.LinkDirection.HorizontalDown, Me.SaleEstimates.EstimatedSpecifications.sData, Nothing, _
                                          "BuildingContract_Reserved", "BuildingContract_CodeEnd", "BuildingContract_CodeAffected", TableViewStyle.enUnitOfLinkFrom.Row)
                    Case Else
                        fStyle.ChangeData(Me.SaleEstimates.Generalities.sData, Me.SaleEstimates.Generalities.sDataChargesFromCost, Me.SaleEstimates.Generalities.sDataChargesFromProduct, Nothing, Me.SaleEstimates.VATs.sData, Me.SaleEstimates.BuildingContract.sData, Me.SaleEstimates.BuildingContract.Keys, _
                                          "", Nothing, Generals.LinkDirection.HorizontalUp, Nothing, Nothing, _
                                          "", "", "", TableViewStyle.enUnitOfLinkFrom.None)
                End Select
            ' Mirror of main 0, secondary 1: the technical specifications link table owned by
            ' EstimatedSpecifications, seen from the TechnicalSpecifications side, with
            ' HorizontalDown and Row.
            Case 3
                Select Case SecondaryDataIndex
                    Case 0
                        fStyle.ChangeData(Me.SaleEstimates.Generalities.sData, Me.SaleEstimates.Generalities.sDataChargesFromCost, Me.SaleEstimates.Generalities.sDataChargesFromProduct, Nothing, Me.SaleEstimates.VATs.sData, Me.SaleEstimates.TechnicalSpecifications.sData, Me.SaleEstimates.TechnicalSpecifications.Keys, _
                                          "", Me.SaleEstimates.EstimatedSpecifications.sDataTechnicalSpecificationsLink, Generals.LinkDirection.HorizontalDown, Me.SaleEstimates.EstimatedSpecifications.sData, Nothing, _
                                          "", "", "", TableViewStyle.enUnitOfLinkFrom.Row)
                    Case Else
                        fStyle.ChangeData(Me.SaleEstimates.Generalities.sData, Me.SaleEstimates.Generalities.sDataChargesFromCost, Me.SaleEstimates.Generalities.sDataChargesFromProduct, Nothing, Me.SaleEstimates.VATs.sData, Me.SaleEstimates.TechnicalSpecifications.sData, Me.SaleEstimates.TechnicalSpecifications.Keys, _
                                          "", Nothing, Generals.LinkDirection.HorizontalUp, Nothing, Nothing, _
                                          "", "", "", TableViewStyle.enUnitOfLinkFrom.None)
                End Select
            ' Contractors has three linked views. Secondary 0 and 1 reach EstimatedSpecifications
            ' and Articles through their contractor link tables. Secondary 2 goes through the
            ' batch allocation table.
            Case 4
                Select Case SecondaryDataIndex
                    Case 0
                        ' Mirror of main 0, secondary 2: same sDataContractorsLink table, with
                        ' Contractors as the main table.
                        fStyle.ChangeData(Me.SaleEstimates.Generalities.sData, Me.SaleEstimates.Generalities.sDataChargesFromCost, Me.SaleEstimates.Generalities.sDataChargesFromProduct, Nothing, Me.SaleEstimates.VATs.sData, Me.SaleEstimates.Contractors.sData, Me.SaleEstimates.Contractors.Keys, _
                                          "", Me.SaleEstimates.EstimatedSpecifications.sDataContractorsLink, Generals.LinkDirection.HorizontalDown, Me.SaleEstimates.EstimatedSpecifications.sData, Nothing, _
                                          "", "", "", TableViewStyle.enUnitOfLinkFrom.Row)
                    Case 1
                        ' Mirror of main 1, secondary 1: uses Articles.sDataContractorsLink with
                        ' Articles as the linked table, but with a Row link unit where that branch
                        ' passes None.
                        fStyle.ChangeData(Me.SaleEstimates.Generalities.sData, Me.SaleEstimates.Generalities.sDataChargesFromCost, Me.SaleEstimates.Generalities.sDataChargesFromProduct, Nothing, Me.SaleEstimates.VATs.sData, Me.SaleEstimates.Contractors.sData, Me.SaleEstimates.Contractors.Keys, _
                                          "", Me.SaleEstimates.Articles.sDataContractorsLink, Generals.LinkDirection.HorizontalDown, Me.SaleEstimates.Articles.sData, Nothing, _
                                          "", "", "", TableViewStyle.enUnitOfLinkFrom.Row)
                    Case 2
                        ' Of the main 4 branches, only this one passes the batch data. It uses
                        ' Generalities.sDataBatchAllocation as the link table with TransposedAll
                        ' and a Column link unit. Main 10, secondary 0 passes the same allocation
                        ' table with HorizontalUp and Contractors as the linked table.
                        fStyle.ChangeData(Me.SaleEstimates.Generalities.sData, Me.SaleEstimates.Generalities.sDataChargesFromCost, Me.SaleEstimates.Generalities.sDataChargesFromProduct, Me.SaleEstimates.Generalities.sDataBatch, Me.SaleEstimates.VATs.sData, Me.SaleEstimates.Contractors.sData, Me.SaleEstimates.Contractors.Keys, _
                                          "", Me.SaleEstimates.Generalities.sDataBatchAllocation, Generals.LinkDirection.TransposedAll, Me.SaleEstimates.EstimatedSpecifications.sData, Nothing, _
                                          "", "", "", TableViewStyle.enUnitOfLinkFrom.Column)
                    Case Else
                        fStyle.ChangeData(Me.SaleEstimates.Generalities.sData, Me.SaleEstimates.Generalities.sDataChargesFromCost, Me.SaleEstimates.Generalities.sDataChargesFromProduct, Nothing, Me.SaleEstimates.VATs.sData, Me.SaleEstimates.Contractors.sData, Me.SaleEstimates.Contractors.Keys, _
                                          "", Nothing, Generals.LinkDirection.HorizontalUp, Nothing, Nothing, _
                                          "", "", "", TableViewStyle.enUnitOfLinkFrom.None)
                End Select
            ' Dimensions has no link table in any branch. Secondary 0 and 1 pass "Unit" as the
            ' column name and only pick whether EstimatedSpecifications or Articles is the linked
            ' table, both with link unit None.
            Case 5
                Select Case SecondaryDataIndex
                    Case 0
                        fStyle.ChangeData(Me.SaleEstimates.Generalities.sData, Me.SaleEstimates.Generalities.sDataChargesFromCost, Me.SaleEstimates.Generalities.sDataChargesFromProduct, Nothing, Me.SaleEstimates.VATs.sData, Me.SaleEstimates.Dimensions.sData, Me.SaleEstimates.Dimensions.Keys, _
                                          "Unit", Nothing, Generals.LinkDirection.HorizontalDown, Me.SaleEstimates.EstimatedSpecifications.sData, Nothing, _
                                          "", "", "", TableViewStyle.enUnitOfLinkFrom.None)
                    Case 1
                        fStyle.ChangeData(Me.SaleEstimates.Generalities.sData, Me.SaleEstimates.Generalities.sDataChargesFromCost, Me.SaleEstimates.Generalities.sDataChargesFromProduct, Nothing, Me.SaleEstimates.VATs.sData, Me.SaleEstimates.Dimensions.sData, Me.SaleEstimates.Dimensions.Keys, _
                                          "Unit", Nothing, Generals.LinkDirection.HorizontalDown, Me.SaleEstimates.Articles.sData, Nothing, _
                                          "", "", "", TableViewStyle.enUnitOfLinkFrom.None)
                    Case Else
                        ' Unlike its secondary 0 and 1 siblings, this fallback passes the batch
                        ' data in the fourth position.
                        fStyle.ChangeData(Me.SaleEstimates.Generalities.sData, Me.SaleEstimates.Generalities.sDataChargesFromCost, Me.SaleEstimates.Generalities.sDataChargesFromProduct, Me.SaleEstimates.Generalities.sDataBatch, Me.SaleEstimates.VATs.sData, Me.SaleEstimates.Dimensions.sData, Me.SaleEstimates.Dimensions.Keys, _
                                          "", Nothing, Generals.LinkDirection.HorizontalUp, Nothing, Nothing, _
                                          "", "", "", TableViewStyle.enUnitOfLinkFrom.None)
                End Select
            ' For VATs, VATs.sData is passed twice: as the shared fifth argument and again as the
            ' main table, with VATs.Keys as its keys.
            Case 6
                Select Case SecondaryDataIndex
                    Case 0
                        ' "CodeVAT" is the column-name argument and no link table is given. The
                        ' linked table is EstimatedSpecifications, with HorizontalDown and Row.
                        fStyle.ChangeData(Me.SaleEstimates.Generalities.sData, Me.SaleEstimates.Generalities.sDataChargesFromCost, Me.SaleEstimates.Generalities.sDataChargesFromProduct, Nothing, Me.SaleEstimates.VATs.sData, Me.SaleEstimates.VATs.sData, Me.SaleEstimates.VATs.Keys, _
                                          "CodeVAT", Nothing, Generals.LinkDirection.HorizontalDown, Me.SaleEstimates.EstimatedSpecifications.sData, Nothing, _
                                          "", "", "", TableViewStyle.enUnitOfLinkFrom.Row)
                    Case 1
                        ' Same as secondary 0, except the linked table is Articles.
                        fStyle.ChangeData(Me.SaleEstimates.Generalities.sData, Me.SaleEstimates.Generalities.sDataChargesFromCost, Me.SaleEstimates.Generalities.sDataChargesFromProduct, Nothing, Me.SaleEstimates.VATs.sData, Me.SaleEstimates.VATs.sData, Me.SaleEstimates.VATs.Keys, _
                                          "CodeVAT", Nothing, Generals.LinkDirection.HorizontalDown, Me.SaleEstimates.Articles.sData, Nothing, _
                                          "", "", "", TableViewStyle.enUnitOfLinkFrom.Row)
                    Case Else
                        fStyle.ChangeData(Me.SaleEstimates.Generalities.sData, Me.SaleEstimates.Generalities.sDataChargesFromCost, Me.SaleEstimates.Generalities.sDataChargesFromProduct, Nothing, Me.SaleEstimates.VATs.sData, Me.SaleEstimates.VATs.sData, Me.SaleEstimates.VATs.Keys, _
                                          "", Nothing, Generals.LinkDirection.HorizontalUp, Nothing, Nothing, _
                                          "", "", "", TableViewStyle.enUnitOfLinkFrom.None)
                End Select
            ' Main index 7 ignores the secondary index. Generalities.sData is both the first
            ' shared argument and the main table. Its keys are read from sData.Keys, not from a
            ' Keys member on the Generalities object as the other branches do.
            Case 7
                fStyle.ChangeData(Me.SaleEstimates.Generalities.sData, Me.SaleEstimates.Generalities.sDataChargesFromCost, Me.SaleEstimates.Generalities.sDataChargesFromProduct, Me.SaleEstimates.Generalities.sDataBatch, Me.SaleEstimates.VATs.sData, Me.SaleEstimates.Generalities.sData, Me.SaleEstimates.Generalities.sData.Keys, _
                                  "", Nothing, Generals.LinkDirection.HorizontalUp, Nothing, Nothing, _
                                  "", "", "", TableViewStyle.enUnitOfLinkFrom.None)
            ' Quantitative rows are linked to both EstimatedSpecifications and Locations through
            ' the quantitative link table owned by EstimatedSpecifications. The secondary index
            ' decides which of the two comes first.
            Case 8
                Select Case SecondaryDataIndex
                    Case 0
                        ' EstimatedSpecifications comes first and Locations second, with
                        ' HorizontalDown and a Row link unit. This is the reverse side of main 0,
                        ' secondary 3.
                        fStyle.ChangeData(Me.SaleEstimates.Generalities.sData, Me.SaleEstimates.Generalities.sDataChargesFromCost, Me.SaleEstimates.Generalities.sDataChargesFromProduct, Nothing, Me.SaleEstimates.VATs.sData, Me.SaleEstimates.Quantitative.sData, Me.SaleEstimates.Quantitative.Keys, _
                                          "", Me.SaleEstimates.EstimatedSpecifications.sDataQuantitativeLink, Generals.LinkDirection.HorizontalDown, Me.SaleEstimates.EstimatedSpecifications.sData, Me.SaleEstimates.Locations.sData, _
                                          "", "", "", TableViewStyle.enUnitOfLinkFrom.Row)
                    Case 1
                        ' The linked tables are swapped, Locations first and
                        ' EstimatedSpecifications second, with TransposedHorizontal and a Column
                        ' link unit.
                        fStyle.ChangeData(Me.SaleEstimates.Generalities.sData, Me.SaleEstimates.Generalities.sDataChargesFromCost, Me.SaleEstimates.Generalities.sDataChargesFromProduct, Nothing, Me.SaleEstimates.VATs.sData, Me.SaleEstimates.Quantitative.sData, Me.SaleEstimates.Quantitative.Keys, _
                                          "", Me.SaleEstimates.EstimatedSpecifications.sDataQuantitativeLink, Generals.LinkDirection.TransposedHorizontal, Me.SaleEstimates.Locations.sData, Me.SaleEstimates.EstimatedSpecifications.sData, _
                                          "", "", "", TableViewStyle.enUnitOfLinkFrom.Column)
                    Case Else
                        fStyle.ChangeData(Me.SaleEstimates.Generalities.sData, Me.SaleEstimates.Generalities.sDataChargesFromCost, Me.SaleEstimates.Generalities.sDataChargesFromProduct, Nothing, Me.SaleEstimates.VATs.sData, Me.SaleEstimates.Quantitative.sData, Me.SaleEstimates.Quantitative.Keys, _
                                          "", Nothing, Generals.LinkDirection.HorizontalUp, Nothing, Nothing, _
                                          "", "", "", TableViewStyle.enUnitOfLinkFrom.None)
                End Select
            ' Locations uses the same quantitative link table as main 8, so all three tables
            ' (specifications, quantities and locations) stay tied through one link table
            ' whichever side is styled.
            Case 9
                Select Case SecondaryDataIndex
                    Case 0
                        ' EstimatedSpecifications comes first and Quantitative second, with
                        ' TransposedAll and a Row link unit.
                        fStyle.ChangeData(Me.SaleEstimates.Generalities.sData, Me.SaleEstimates.Generalities.sDataChargesFromCost, Me.SaleEstimates.Generalities.sDataChargesFromProduct, Nothing, Me.SaleEstimates.VATs.sData, Me.SaleEstimates.Locations.sData, Me.SaleEstimates.Locations.Keys, _
                                          "", Me.SaleEstimates.EstimatedSpecifications.sDataQuantitativeLink, Generals.LinkDirection.TransposedAll, Me.SaleEstimates.EstimatedSpecifications.sData, Me.SaleEstimates.Quantitative.sData, _
                                          "", "", "", TableViewStyle.enUnitOfLinkFrom.Row)
                    Case 1
                        ' Quantitative comes first and EstimatedSpecifications second, with
                        ' TransposedVertical and a Column link unit.
                        fStyle.ChangeData(Me.SaleEstimates.Generalities.sData, Me.SaleEstimates.Generalities.sDataChargesFromCost, Me.SaleEstimates.Generalities.sDataChargesFromProduct, Nothing, Me.SaleEstimates.VATs.sData, Me.SaleEstimates.Locations.sData, Me.SaleEstimates.Locations.Keys, _
                                          "", Me.SaleEstimates.EstimatedSpecifications.sDataQuantitativeLink, Generals.LinkDirection.TransposedVertical, Me.SaleEstimates.Quantitative.sData, Me.SaleEstimates.EstimatedSpecifications.sData, _
                                          "", "", "", TableViewStyle.enUnitOfLinkFrom.Column)
                    Case Else
                        fStyle.ChangeData(Me.SaleEstimates.Generalities.sData, Me.SaleEstimates.Generalities.sDataChargesFromCost, Me.SaleEstimates.Generalities.sDataChargesFromProduct, Nothing, Me.SaleEstimates.VATs.sData, Me.SaleEstimates.Locations.sData, Me.SaleEstimates.Locations.Keys, _
                                          "", Nothing, Generals.LinkDirection.HorizontalUp, Nothing, Nothing, _
                                          "", "", "", TableViewStyle.enUnitOfLinkFrom.None)
                End Select
            ' Main index 10 shows the same EstimatedSpecifications table as main 0, but first
            ' drops from its key list every key that contains the CodeDelimitation text. Main
            ' index 10 also uses different links from main 0.
            Case 10
                ' Remove delimiter keys
                Dim BuffJointKeys As New List(Of String)
                ' newKeys refers to the existing key array. The loop only reads it, so the keys
                ' held by EstimatedSpecifications are left unchanged.
                Dim newKeys As String() = Me.SaleEstimates.EstimatedSpecifications.Keys
                ' Keeps the original order of the surviving keys. For example, with keys K1, K2
                ' and K3 where only K2 contains the delimitation code, the editor gets K1 and K3.
                ' The check is a case-sensitive substring test, so it also matches the code inside
                ' a longer key.
                For i As Integer = 0 To newKeys.Length - 1
                    If Not newKeys(i).Contains(Me.SaleEstimates.EstimatedSpecifications.CodeDelimitation) Then
                        BuffJointKeys.Add(newKeys(i))
                    End If
                Next
                ' Both branches pass the filtered keys and the batch data, and neither names the
                ' "BuildingContract_Reserved" column that main 0 passes.
                Select Case SecondaryDataIndex
                    Case 0
                        ' Links the filtered specifications to Contractors through the batch
                        ' allocation table, with HorizontalUp and link unit None. This is the
                        ' opposite side of main 4, secondary 2. ToArray builds a new array for the
                        ' call, so the editor never gets the list itself.
                        fStyle.ChangeData(Me.SaleEstimates.Generalities.sData, Me.SaleEstimates.Generalities.sDataChargesFromCost, Me.SaleEstimates.Generalities.sDataChargesFromProduct, Me.SaleEstimates.Generalities.sDataBatch, Me.SaleEstimates.VATs.sData, Me.SaleEstimates.EstimatedSpecifications.sData, BuffJointKeys.ToArray, _
                                          "", Me.SaleEstimates.Generalities.sDataBatchAllocation, Generals.LinkDirection.HorizontalUp, Me.SaleEstimates.Contractors.sData, Nothing, _
                                          "", "", "", TableViewStyle.enUnitOfLinkFrom.None)
                    Case Else
                        fStyle.ChangeData(Me.SaleEstimates.Generalities.sData, Me.SaleEstimates.Generalities.sDataChargesFromCost, Me.SaleEstimates.Generalities.sDataChargesFromProduct, Me.SaleEstimates.Generalities.sDataBatch, Me.SaleEstimates.VATs.sData, Me.SaleEstimates.EstimatedSpecifications.sData, BuffJointKeys.ToArray, _
                                          "", Nothing, Generals.LinkDirection.HorizontalUp, Nothing, Nothing, _
                                          "", "", "", TableViewStyle.enUnitOfLinkFrom.None)
                End Select
            ' Main index 11 ignores the secondary index and passes UserParameters as the main
            ' table with no links and no batch data.
            Case 11
                fStyle.ChangeData(Me.SaleEstimates.Generalities.sData, Me.SaleEstimates.Generalities.sDataChargesFromCost, Me.SaleEstimates.Generalities.sDataChargesFromProduct, Nothing, Me.SaleEstimates.VATs.sData, Me.SaleEstimates.UserParameters.sData, Me.SaleEstimates.UserParameters.Keys, _
                                  "", Nothing, Generals.LinkDirection.HorizontalUp, Nothing, Nothing, _
                                  "", "", "", TableViewStyle.enUnitOfLinkFrom.None)
        End Select
    End Sub

End Class
