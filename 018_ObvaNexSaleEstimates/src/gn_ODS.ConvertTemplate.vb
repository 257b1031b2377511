' Converts a spreadsheet template from the older layout, which uses French sheet and named-cell
' names, into the layout this generator reads. It saves the result under a dated file name and
' records that path as the current template. ConvertTemplateFromDevisCADv2 works on the workbook
' already loaded in mOds and on its named-cell map mNamedCellules. It checks for the Style sheet,
' renames the sheets, and infers the main table kind from which marker cells exist. It then lets
' the user confirm in frmODS_ConV2, renames each known named cell, adds a Parameters sheet, saves,
' and writes the new path into fConfig and the current user's registry. The sheet renames happen
' before the user can cancel, so a cancelled or failed run leaves mOds changed in memory but
' unsaved.
Partial Public Class gn_ODS
    Implements ObvaNex.Library.IGenerate

    ''' <summary>
    ''' Returns False when the user cancels the dialog or declines to overwrite an existing file,
    ''' and True once the converted workbook is saved. It throws ExceptionTranslated with the
    ''' template path when the workbook lacks the Style sheet or the Modele sheet, or has no
    ''' ElementStart cell after renaming. fConfig.txtTemplate.Text must hold the path of the loaded
    ''' template, because it names the file in every error and seeds the suggested output name.
    ''' </summary>
    Private Function ConvertTemplateFromDevisCADv2() As Boolean

        ' on vérifie que c'est un modèle ods avec devis ma maison V2
        If Not (mOds.WorkSheets.Contains("Style")) Then Throw New Library.ExceptionTranslated(Library.Translation.Message.FileIsIncompatible, fConfig.txtTemplate.Text)

        ' on renomme les feuilles
        Dim recap = mOds.WorkSheets.WorkSheet("Recapitulatif")
        ' A missing Recapitulatif sheet is tolerated and skipped, unlike Modele below, which is
        ' required.
        If Not (recap Is Nothing) Then recap.Name = "Summary"
        Dim template = mOds.WorkSheets.WorkSheet("Modele")
        ' Without the Modele sheet the conversion stops here, but the Summary rename above has
        ' already been applied to mOds in memory.
        If (template Is Nothing) Then Throw New Library.ExceptionTranslated(Library.Translation.Message.FileIsIncompatible, fConfig.txtTemplate.Text)
        template.Name = "Template"

        ' Used only to split the template path into its base and its extension for the suggested
        ' output path.
        Dim rOdsTemplate = New IO.FileInfo(fConfig.txtTemplate.Text)

        ' The Using block disposes the dialog on every exit, including the early Return False
        ' statements and the exceptions thrown inside it.
        Using frmODS_Con = New frmODS_ConV2
            ' Suggested output path: the template path with its extension cut off, then an
            ' underscore, the year in four digits, and the month and day in two digits each, then
            ' the original extension. For example, devis.ods becomes devis_YYYY_MM_DD.ods in the
            ' same folder. If the path has no extension, the whole path is kept and nothing
            ' follows the date. Later steps read SaveAs back after the dialog closes, so whatever
            ' value the dialog leaves there is the one used.
            frmODS_Con.SaveAs = rOdsTemplate.FullName.Substring(0, rOdsTemplate.FullName.Length - rOdsTemplate.Extension.Length) & "_" & Now.Year.ToString("0000") & "_" & Now.Month.ToString("00") & "_" & Now.Day.ToString("00") & rOdsTemplate.Extension

            'on détermine le type de déterminant
            If mOds.WorkSheets.NamedCellules.Contains("CodeDQE") Then
                ' The first marker cell found decides the kind, checked in this order, so a
                ' template holding both CodeDQE and CodeMetre is treated as
                ' EstimatedSpecifications. The presence test uses the workbook's own named-cell
                ' collection, not mNamedCellules.
                frmODS_Con.What1 = TableOfSaleEstimates.Name.EstimatedSpecifications
            ElseIf mOds.WorkSheets.NamedCellules.Contains("CodeArticleAfficher") Then
                frmODS_Con.What1 = TableOfSaleEstimates.Name.Articles
            ElseIf mOds.WorkSheets.NamedCellules.Contains("Code451Afficher") Then
                frmODS_Con.What1 = TableOfSaleEstimates.Name.BuildingContract
            ElseIf mOds.WorkSheets.NamedCellules.Contains("CodeCCTPAfficher") Then
                frmODS_Con.What1 = TableOfSaleEstimates.Name.TechnicalSpecifications
            ElseIf mOds.WorkSheets.NamedCellules.Contains("CodeFournisseur") Then
                frmODS_Con.What1 = TableOfSaleEstimates.Name.Contractors
            ElseIf mOds.WorkSheets.NamedCellules.Contains("CodeMetre") Then
                frmODS_Con.What1 = TableOfSaleEstimates.Name.Quantitative
            Else
                ' Fallback when none of the six marker cells is present: the same kind as a
                ' CodeDQE match.
                frmODS_Con.What1 = TableOfSaleEstimates.Name.EstimatedSpecifications
            End If

            ' What1 is only a preset. The renames below and the Parameters sheet use whatever
            ' value it holds after the dialog closes. Any result other than OK ends the conversion
            ' with nothing saved.
            If frmODS_Con.ShowDialog <> Windows.Forms.DialogResult.OK Then Return False

            ' on vérifie si le fichier existe
            If IO.File.Exists(frmODS_Con.SaveAs) Then
                ' Choosing OK here lets mOds.SaveAs overwrite the existing file further down.
                ' Cancel ends the conversion before any cell is renamed.
                If MsgBox(GeneralsMat.Translator.Translate(Library.Translation.Message.FileExist1, frmODS_Con.SaveAs), MsgBoxStyle.OkCancel) = MsgBoxResult.Cancel Then Return False
            End If

            ' The loop walks this key list by position. Each name that matches a case is renamed
            ' through RenameCellule or dropped with Remove. Names that match no case, and cases
            ' with an empty body, keep their old name.
            Dim names = mNamedCellules.Keys

            For cpt = 0 To names.Length - 1
                ' Most cases are a fixed rename from the French name to the English one. The cases
                ' that test What1 depend on the table kind. Under BuildingContract the estimate
                ' columns get an EstimatedSpecifications_ prefix, because in that layout the plain
                ' Code name goes to Code451Afficher.
                Select Case names(cpt)
                    Case "Projet_Id"
                        RenameCellule(names(cpt), "Project_Code")
                    Case "Projet_Nom"
                        RenameCellule(names(cpt), "Project_Name")
                    Case "Projet_DateEdition"
                        RenameCellule(names(cpt), "Project_DateEdition")
                    Case "Projet_Etat"
                        RenameCellule(names(cpt), "Project_Status")
                    Case "Projet_Type"
                        RenameCellule(names(cpt), "Project_Type")
                    Case "Projet_DateDebutPrevisionnelle"
                        RenameCellule(names(cpt), "Project_DatePrevisionStart")
                    Case "Projet_DateDebutReel"
                        RenameCellule(names(cpt), "Project_DateRealStart")
                    Case "Projet_DateFinPrevisionnelle"
                        RenameCellule(names(cpt), "Project_DatePrevisionEnd")
                    Case "Projet_DateFinReel"
                        RenameCellule(names(cpt), "Project_DateRealEnd")
                    Case "Projet_Adresse"
                        RenameCellule(names(cpt), "Project_Address")
                    Case "Projet_CodePostal"
                        RenameCellule(names(cpt), "Project_PostalCode")
                    Case "Projet_Ville"
                        RenameCellule(names(cpt), "Project_City")
                    Case "Projet_Pays"
                        RenameCellule(names(cpt), "Project_Country")
                    Case "Projet_Observation"
                        RenameCellule(names(cpt), "Project_Observation")
                    ' Of the DQE totals, the cost becomes Project_TotalCost, and the HT, TVA and
                    ' TTC totals become Project_TotalEntreprise, Project_TotalEntrepriseVAT and
                    ' Project_TotalEntrepriseTTC.
                    Case "Projet_CoutHTDQE"
                        RenameCellule(names(cpt), "Project_TotalCost")
                    Case "Projet_TotalHTDQE"
                        RenameCellule(names(cpt), "Project_TotalEntreprise")
                    Case "Projet_TotalTVADQE"
                        RenameCellule(names(cpt), "Project_TotalEntrepriseVAT")
                    Case "Projet_TotalTTCDQE"
                        RenameCellule(names(cpt), "Project_TotalEntrepriseTTC")
                    Case "Projet_MontantHTArticle"
                        RenameCellule(names(cpt), "Project_Total_Articles")
                    ' The Notice451 amounts, not the DQE ones, receive the unsuffixed
                    ' Project_Total, Project_TotalVAT and Project_TotalTTC names.
                    Case "Projet_MontantHTNotice451"
                        RenameCellule(names(cpt), "Project_Total")
                    Case "Projet_MontantTVANotice451"
                        RenameCellule(names(cpt), "Project_TotalVAT")
                    Case "Projet_MontantTTCNotice451"
                        RenameCellule(names(cpt), "Project_TotalTTC")
                    Case "Projet_MontantTTCReserverNotice451"
                        RenameCellule(names(cpt), "Project_TotalTTC_Reserved")
                    Case "Projet_MargeCompris"
                        RenameCellule(names(cpt), "Project_FixedChargeEntreprise")
                    Case "Client_Nom"
                        RenameCellule(names(cpt), "Client_Name")
                    Case "Client_Adresse"
                        RenameCellule(names(cpt), "Client_Address")
                    Case "Client_CodePostal"
                        RenameCellule(names(cpt), "Client_PostalCode")
                    Case "Client_Ville"
                        RenameCellule(names(cpt), "Client_City")
                    Case "Client_Pays"
                        RenameCellule(names(cpt), "Client_Country")
                    Case "Client_Telephone"
                        RenameCellule(names(cpt), "Client_Phone")
                    Case "Client_SiteInternet"
                        RenameCellule(names(cpt), "Client_WebSite")
                    Case "Client_CodeTVAIntraComunautaire"
                        RenameCellule(names(cpt), "Client_VAT_Number")
                    Case "Client_Observation"
                        'pas_utilise
                    Case "Entrepreneur_CodeDQE"
                        ' Cases with an empty body, such as Client_Observation above, leave the
                        ' cell under its old name, which is the same result as a name that matches
                        ' no case at all.
                        RenameCellule(names(cpt), "Contractors_CodeWork")
                    Case "Entrepreneur_CodeFour"
                        RenameCellule(names(cpt), "Contractors_Code")
                    Case "Entrepreneur_CodeFour2"
                        'pas utilisé
                    Case "Entrepreneur_MasquerCode"
                        RenameCellule(names(cpt), "Contractors_HiddenCode")
                    Case "Entrepreneur_Nom"
                        RenameCellule(names(cpt), "Contractors_Society")
                    Case "Entrepreneur_Adresse"
                        RenameCellule(names(cpt), "Contractors_Address")
                    Case "Entrepreneur_CodePostal"
                        RenameCellule(names(cpt), "Contractors_PostalCode")
                    Case "Entrepreneur_Ville"
                        RenameCellule(names(cpt), "Contractors_City")
                    Case "Entrepreneur_Pays"
                        RenameCellule(names(cpt), "Contractors_Country")
                    Case "Entrepreneur_Telephone"
                        RenameCellule(names(cpt), "Contractors_Phone")
                    Case "Entrepreneur_Fax"
                        RenameCellule(names(cpt), "Contractors_Fax")
                    Case "Entrepreneur_Email"
                        RenameCellule(names(cpt), "Contractors_Email")
                    Case "Entrepreneur_SiteInternet"
                        RenameCellule(names(cpt), "Contractors_WebSite")
                    Case "Entrepreneur_Observation"
                        RenameCellule(names(cpt), "Contractors_Observation")
                    Case "Entrepreneur_Apercu"
                        'pas_utilise
                    Case "Projet_Honoraires1_Depart"
                        ' The two fee blocks share one pattern and differ only in the base named
                        ' in the target. Honoraires1 maps to ChargesFromTotalCost and Honoraires2
                        ' maps to ChargesFromTotalProduct. The trailing 0 of the old names is
                        ' dropped.
                        RenameCellule(names(cpt), "Summary_Project_ChargesFromTotalCost_ElementStart")
                    Case "Projet_Honoraires1_Id"
                        RenameCellule(names(cpt), "Summary_Project_ChargesFromTotalCost_Code")
                    Case "Projet_Honoraires1_Type0"
                        RenameCellule(names(cpt), "Summary_Project_ChargesFromTotalCost_Type")
                    Case "Projet_Honoraires1_Coeff0"
                        RenameCellule(names(cpt), "Summary_Project_ChargesFromTotalCost_Pourcentage")
                    Case "Projet_Honoraires1_Montant0"
                        RenameCellule(names(cpt), "Summary_Project_ChargesFromTotalCost_Amount")
                    Case "Projet_Honoraires1_Min0"
                        RenameCellule(names(cpt), "Summary_Project_ChargesFromTotalCost_Minimum")
                    Case "Projet_Honoraires1_Max0"
                        RenameCellule(names(cpt), "Summary_Project_ChargesFromTotalCost_Maximum")
                    Case "Projet_Honoraires1_Total0"
                        RenameCellule(names(cpt), "Summary_Project_ChargesFromTotalCost_Total")
                    Case "Projet_Honoraires2_Depart"
                        RenameCellule(names(cpt), "Summary_Project_ChargesFromTotalProduct_ElementStart")
                    Case "Projet_Honoraires2_Id"
                        RenameCellule(names(cpt), "Summary_Project_ChargesFromTotalProduct_Code")
                    Case "Projet_Honoraires2_Type0"
                        RenameCellule(names(cpt), "Summary_Project_ChargesFromTotalProduct_Type")
                    Case "Projet_Honoraires2_Coeff0"
                        RenameCellule(names(cpt), "Summary_Project_ChargesFromTotalProduct_Pourcentage")
                    Case "Projet_Honoraires2_Montant0"
                        RenameCellule(names(cpt), "Summary_Project_ChargesFromTotalProduct_Amount")
                    Case "Projet_Honoraires2_Min0"
                        RenameCellule(names(cpt), "Summary_Project_ChargesFromTotalProduct_Minimum")
                    Case "Projet_Honoraires2_Max0"
                        RenameCellule(names(cpt), "Summary_Project_ChargesFromTotalProduct_Maximum")
                    Case "Projet_Honoraires2_Total0"
                        RenameCellule(names(cpt), "Summary_Project_ChargesFromTotalProduct_Total")
                    Case "TypeElem"
                        RenameCellule(names(cpt), "ElementType")
                    Case "NiveauElem"
                        RenameCellule(names(cpt), "ElementLevel")
                    Case "CodeDQE"
                        ' Under BuildingContract this column takes the prefixed name, which leaves
                        ' the plain Code for Code451Afficher. For every other kind it becomes Code
                        ' itself.
                        If (frmODS_Con.What1 = TableOfSaleEstimates.Name.BuildingContract) Then
                            RenameCellule(names(cpt), "EstimatedSpecifications_Code")
                        Else
                            RenameCellule(names(cpt), "Code")
                        End If
                    Case "CodeBibliotheque"
                        If (frmODS_Con.What1 = TableOfSaleEstimates.Name.BuildingContract) Then
                            RenameCellule(names(cpt), "EstimatedSpecifications_CodeLibrary")
                        Else
                            RenameCellule(names(cpt), "CodeLibrary")
                        End If
                    Case "CodeExterne"
                        If (frmODS_Con.What1 = TableOfSaleEstimates.Name.BuildingContract) Then
                            RenameCellule(names(cpt), "EstimatedSpecifications_Reference")
                        Else
                            RenameCellule(names(cpt), "Reference")
                        End If
                    Case "Designation"
                        RenameCellule(names(cpt), "Title")
                    Case "Descriptif"
                        RenameCellule(names(cpt), "Description")
                    Case "Unite"
                        If (frmODS_Con.What1 = TableOfSaleEstimates.Name.BuildingContract) Then
                            RenameCellule(names(cpt), "EstimatedSpecifications_Unit")
                        Else
                            RenameCellule(names(cpt), "Unit")
                        End If
                    Case "Masquer"
                        If (frmODS_Con.What1 = TableOfSaleEstimates.Name.BuildingContract) Then
                            RenameCellule(names(cpt), "EstimatedSpecifications_Hidden")
                        Else
                            RenameCellule(names(cpt), "Hidden")
                        End If
                    Case "MasquerCode"
                        RenameCellule(names(cpt), "HiddenCode")
                    Case "MasquerPrix"
                        If (frmODS_Con.What1 = TableOfSaleEstimates.Name.BuildingContract) Then
                            RenameCellule(names(cpt), "EstimatedSpecifications_HiddenPrice")
                        Else
                            RenameCellule(names(cpt), "HiddenPrice")
                        End If
                    Case "MasquerQuantite"
                        If (frmODS_Con.What1 = TableOfSaleEstimates.Name.BuildingContract) Then
                            RenameCellule(names(cpt), "EstimatedSpecifications_HiddenQty")
                        Else
                            RenameCellule(names(cpt), "HiddenQty")
                        End If
                    Case "Debourser"
                        If (frmODS_Con.What1 = TableOfSaleEstimates.Name.BuildingContract) Then
                            RenameCellule(names(cpt), "EstimatedSpecifications_Price_Purchase")
                        Else
                            RenameCellule(names(cpt), "Price_Purchase")
                        End If
                    Case "FraisGenerauxFix"
                        'pas_utilise
                    Case "FraisGeneraux"
                        If (frmODS_Con.What1 = TableOfSaleEstimates.Name.BuildingContract) Then
                            RenameCellule(names(cpt), "EstimatedSpecifications_Price_RateFG")
                        Else
                            RenameCellule(names(cpt), "Price_RateFG")
                        End If
                    Case "PrixRevient"
                        If (frmODS_Con.What1 = TableOfSaleEstimates.Name.BuildingContract) Then
                            RenameCellule(names(cpt), "EstimatedSpecifications_Price_Production")
                        Else
                            RenameCellule(names(cpt), "Price_Production")
                        End If
                    Case "BeneficeFix"
                        'pas_utilise
                    Case "Benefice"
                        If (frmODS_Con.What1 = TableOfSaleEstimates.Name.BuildingContract) Then
                            RenameCellule(names(cpt), "EstimatedSpecifications_Price_RateBen")
                        Else
                            RenameCellule(names(cpt), "Price_RateBen")
                        End If
                    Case "PrixVenteHT"
                        If (frmODS_Con.What1 = TableOfSaleEstimates.Name.BuildingContract) Then
                            RenameCellule(names(cpt), "EstimatedSpecifications_Price_Unit")
                        Else
                            RenameCellule(names(cpt), "Price_Unit")
                        End If
                    Case "CodeTVAFix"
                        'pas_utilise
                    Case "CodeTVA"
                        ' CodeTVA has no BuildingContract variant. It is Price_CodeVAT in every
                        ' mode, the same target that Tb451_CodeTVA and DQE_CodeTVA receive.
                        RenameCellule(names(cpt), "Price_CodeVAT")
                    Case "TVAReel"
                        If (frmODS_Con.What1 = TableOfSaleEstimates.Name.BuildingContract) Then
                            RenameCellule(names(cpt), "EstimatedSpecifications_Price_UnitVAT")
                        Else
                            RenameCellule(names(cpt), "Price_UnitVAT")
                        End If
                    Case "PrixVenteTTC"
                        If (frmODS_Con.What1 = TableOfSaleEstimates.Name.BuildingContract) Then
                            RenameCellule(names(cpt), "EstimatedSpecifications_Price_UnitTTC")
                        Else
                            RenameCellule(names(cpt), "Price_UnitTTC")
                        End If
                    Case "Formule"
                        If (frmODS_Con.What1 = TableOfSaleEstimates.Name.BuildingContract) Then
                            RenameCellule(names(cpt), "EstimatedSpecifications_Formula")
                        Else
                            RenameCellule(names(cpt), "Formula")
                        End If
                    Case "Quantite"
                        ' Quantite is the only cell with three outcomes: the prefixed formula name
                        ' for BuildingContract, a bare Quantity for Contractors, and
                        ' Quantity_Formula for every other kind.
                        If (frmODS_Con.What1 = TableOfSaleEstimates.Name.BuildingContract) Then
                            RenameCellule(names(cpt), "EstimatedSpecifications_Quantity_Formula")
                        ElseIf (frmODS_Con.What1 = TableOfSaleEstimates.Name.Contractors) Then
                            RenameCellule(names(cpt), "Quantity")
                        Else
                            RenameCellule(names(cpt), "Quantity_Formula")
                        End If
                    Case "Multiple"
                        If (frmODS_Con.What1 = TableOfSaleEstimates.Name.BuildingContract) Then
                            RenameCellule(names(cpt), "EstimatedSpecifications_Quantity_Multiple")
                        Else
                            RenameCellule(names(cpt), "Quantity_Multiple")
                        End If
                    Case "QuantiteTotal"
                        If (frmODS_Con.What1 = TableOfSaleEstimates.Name.BuildingContract) Then
                            RenameCellule(names(cpt), "EstimatedSpecifications_Quantity_Total")
                        Else
                            RenameCellule(names(cpt), "Quantity_Total")
                        End If
                    Case "MontantHT"
                        ' MontantHT becomes Price_Total whatever the table kind, as do
                        ' Tb451_MontantHT and DQE_MontantHT.
                        RenameCellule(names(cpt), "Price_Total")
                    Case "MontantTTC"
                        If (frmODS_Con.What1 = TableOfSaleEstimates.Name.BuildingContract) Then
                            RenameCellule(names(cpt), "EstimatedSpecifications_Price_TotalTTC")
                        Else
                            RenameCellule(names(cpt), "Price_TotalTTC")
                        End If
                    Case "DateCreation"
                        'pas_utilise
                    Case "Code451Afficher"
                        ' This is the mirror of CodeDQE. In a BuildingContract template this
                        ' column becomes the main Code. For any other kind it becomes
                        ' BuildingContract_CodeAffected.
                        If (frmODS_Con.What1 = TableOfSaleEstimates.Name.BuildingContract) Then
                            RenameCellule(names(cpt), "Code")
                        Else
                            RenameCellule(names(cpt), "BuildingContract_CodeAffected")
                        End If
                    Case "Apercu"
                        'pas_utilise
                    Case "ApercuAlignement"
                        'pas_utilise
                    Case "ApercuStretch"
                        'pas_utilise
                    Case "Tb451_Code451Afficher"
                        ' The Tb451_ cells get BuildingContract_ names, except for the amount and
                        ' the VAT code, which take the generic Price_ names.
                        RenameCellule(names(cpt), "BuildingContract_Code")
                    Case "Tb451_MasquerCode"
                        RenameCellule(names(cpt), "BuildingContract_HiddenCode")
                    Case "Tb451_Designation"
                        RenameCellule(names(cpt), "BuildingContract_Title")
                    Case "Tb451_Descriptif"
                        RenameCellule(names(cpt), "BuildingContract_Description")
                    Case "Afficher"
                        'pas_utilise
                    Case "AfficherQuantite"
                        'pas_utilise
                    Case "ClotCouvert"
                        RenameCellule(names(cpt), "BuildingContract_ClosesCovered")
                    Case "AfficherPrix"
                        'pas_utilise
                    Case "NonCompris"
                        RenameCellule(names(cpt), "BuildingContract_Reserved")
                    Case "Tb451_MontantHT"
                        RenameCellule(names(cpt), "Price_Total")
                    Case "Ponderation"
                        ' The weighted cells (Pondere) map to the BuildingContract_Price_ names,
                        ' while the unweighted Tb451 amount maps to Price_Total.
                        RenameCellule(names(cpt), "BuildingContract_Weighting")
                    Case "MontantHTPondere"
                        RenameCellule(names(cpt), "BuildingContract_Price_Total")
                    Case "Tb451_CodeTVAFix"
                        'pas_utilise
                    Case "Tb451_CodeTVA"
                        RenameCellule(names(cpt), "Price_CodeVAT")
                    Case "TVAReelPondere"
                        RenameCellule(names(cpt), "BuildingContract_Price_TotalVAT")
                    Case "MontantTTCPondere"
                        RenameCellule(names(cpt), "BuildingContract_Price_TotalTTC")
                    Case "Tb451_Apercu"
                        'pas_utilise
                    Case "Tb451_ApercuAlignement"
                        'pas_utilise
                    Case "Tb451_ApercuStretch"
                        'pas_utilise
                        '-------------
                    Case "LOT_CodeDQE"
                        ' The LOT_ cells follow the element columns and map to Project_Batch_
                        ' names. None of them depends on What1, so their names are the same for
                        ' every table kind.
                        RenameCellule(names(cpt), "Project_Batch_Code")
                    Case "LOT_CodeBibliotheque"
                        RenameCellule(names(cpt), "Project_Batch_CodeLibrary")
                    Case "LOT_CodeExterne"
                        RenameCellule(names(cpt), "Project_Batch_Reference")
                    Case "LOT_Designation"
                        RenameCellule(names(cpt), "Project_Batch_Title")
                    Case "LOT_Descriptif"
                        RenameCellule(names(cpt), "Project_Batch_Description")
                    Case "LOT_Unite"
                        RenameCellule(names(cpt), "Project_Batch_Unit")
                    Case "LOT_Masquer"
                        RenameCellule(names(cpt), "Project_Batch_Hidden")
                    Case "LOT_MasquerCode"
                        RenameCellule(names(cpt), "Project_Batch_HiddenCode")
                    Case "LOT_MasquerPrix"
                        RenameCellule(names(cpt), "Project_Batch_HiddenPrice")
                    Case "LOT_MasquerQuantite"
                        RenameCellule(names(cpt), "Project_Batch_HiddenQty")
                    Case "LOT_Debourser"
                        RenameCellule(names(cpt), "Project_Batch_Price_Purchase")
                    Case "LOT_FraisGenerauxFix"
                        'pas_utilise
                    Case "LOT_FraisGeneraux"
                        RenameCellule(names(cpt), "Project_Batch_Price_RateFG")
                    Case "LOT_PrixRevient"
                        RenameCellule(names(cpt), "Project_Batch_Price_Production")
                    Case "LOT_BeneficeFix"
                        'pas_utilise
                    Case "LOT_Benefice"
                        RenameCellule(names(cpt), "Project_Batch_Price_RateBen")
                    Case "LOT_PrixVenteHT"
                        RenameCellule(names(cpt), "Project_Batch_Price_Unit")
                    Case "LOT_CodeTVAFix"
                        'pas_utilise
                    Case "LOT_CodeTVA"
                        RenameCellule(names(cpt), "Project_Batch_Price_CodeVAT")
                    Case "LOT_TVAReel"
                        RenameCellule(names(cpt), "Project_Batch_Price_UnitVAT")
                    Case "LOT_PrixVenteTTC"
                        RenameCellule(names(cpt), "Project_Batch_Price_UnitTTC")
                    Case "LOT_Formule"
                        RenameCellule(names(cpt), "Project_Batch_Formula")
                    Case "LOT_Quantite"
                        RenameCellule(names(cpt), "Project_Batch_Quantity_Formula")
                    Case "LOT_Multiple"
                        RenameCellule(names(cpt), "Project_Batch_Quantity_Multiple")
                    Case "LOT_QuantiteTotal"
                        RenameCellule(names(cpt), "Project_Batch_Quantity_Total")
                    Case "LOT_MontantHT"
                        RenameCellule(names(cpt), "Project_Batch_Price_Total")
                    Case "LOT_MontantTTC"
                        RenameCellule(names(cpt), "Project_Batch_Price_TotalTTC")
                    Case "LOT_DateCreation"
                        'pas_utilise
                    Case "LOT_Code451Afficher"
                        RenameCellule(names(cpt), "Project_Batch_BuildingContract_CodeAffected")
                    Case "LOT_Apercu"
                        'pas_utilise
                    Case "LOT_ApercuAlignement"
                        'pas_utilise
                    Case "LOT_ApercuStretch"
                        'pas_utilise
                    Case "LOT_Tb451_Code451Afficher"
                        RenameCellule(names(cpt), "Project_Batch_BuildingContract_CodeAffected")
                    Case "LOT_Tb451_MasquerCode"
                        RenameCellule(names(cpt), "Project_Batch_BuildingContract_HiddenCode")
                    Case "LOT_Tb451_Designation"
                        RenameCellule(names(cpt), "Project_Batch_BuildingContract_Title")
                    Case "LOT_Tb451_Descriptif"
                        RenameCellule(names(cpt), "Project_Batch_BuildingContract_Description")
                    Case "LOT_Afficher"
                        'pas_utilise
                    Case "LOT_AfficherQuantite"
                        'pas_utilise
                    Case "LOT_ClotCouvert"
                        RenameCellule(names(cpt), "Project_Batch_BuildingContract_ClosesCovered")
                    Case "LOT_AfficherPrix"
                        'pas_utilise
                    Case "LOT_NonCompris"
                        RenameCellule(names(cpt), "Project_Batch_BuildingContract_Reserved")
                    Case "LOT_Tb451_MontantHT"
                        RenameCellule(names(cpt), "Project_Batch_Price_Total")
                    Case "LOT_Ponderation"
                        RenameCellule(names(cpt), "Project_Batch_BuildingContract_Weighting")
                    Case "LOT_MontantHTPondere"
                        RenameCellule(names(cpt), "Project_Batch_BuildingContract_Price_Total")
                    Case "LOT_Tb451_CodeTVAFix"
                        'pas_utilise
                    Case "LOT_Tb451_CodeTVA"
                        RenameCellule(names(cpt), "Project_Batch_Price_CodeVAT")
                    Case "LOT_TVAReelPondere"
                        RenameCellule(names(cpt), "Project_Batch_BuildingContract_Price_TotalVAT")
                    Case "LOT_MontantTTCPondere"
                        RenameCellule(names(cpt), "Project_Batch_BuildingContract_Price_TotalTTC")
                        '-------------
                    Case "DepartRecapitulatif"
                        ' The summary start marker is kept under a new name. Its limit marker,
                        ' just below, is taken out of the map instead.
                        RenameCellule(names(cpt), "Summary_Project_Batch_ElementStart")
                    Case "LimiteRecapitulatif"
                        ' LimiteRecapitulatif is not carried into the converted layout. It is
                        ' removed from mNamedCellules rather than renamed.
                        mNamedCellules.Remove(names(cpt))
                    Case "Recapitulatif_Code"
                        RenameCellule(names(cpt), "Summary_Project_Batch_Link2_Code")
                    Case "Recapitulatif_Designation"
                        RenameCellule(names(cpt), "Summary_Project_Batch_Link2_Title")
                    Case "Recapitulatif_TOTAL_HT0"
                        RenameCellule(names(cpt), "Summary_Project_Batch_Link2_Total")
                    Case "Recapitulatif_TOTAL_HT1"
                        'pas_utilisé
                        '-------------
                    Case "DepartElement"
                        ' DepartElement becomes ElementStart, the one name checked after the loop.
                        ' A template without it fails the conversion.
                        RenameCellule(names(cpt), "ElementStart")
                    Case "LimiteTableau"
                        ' Like LimiteRecapitulatif, the table limit marker is dropped from the map
                        ' rather than renamed.
                        mNamedCellules.Remove(names(cpt))
                    Case "DQE_Designation"
                        ' The DQE_ title, description, hidden-code, VAT-code and amount cells take
                        ' the same generic names as the unprefixed cells above.
                        RenameCellule(names(cpt), "Title")
                    Case "DQE_Descriptif"
                        RenameCellule(names(cpt), "Description")
                    Case "DQE_MasquerCode"
                        RenameCellule(names(cpt), "HiddenCode")
                    Case "DQE_CodeTVA"
                        RenameCellule(names(cpt), "Price_CodeVAT")
                    Case "DQE_MontantHT"
                        RenameCellule(names(cpt), "Price_Total")
                    Case "DQE_Code451Afficher"
                        ' DQE_Code451Afficher, CodeCCTPAfficher and CodeArticleAfficher all become
                        ' the plain Code. CodeDQE gets this same target outside BuildingContract.
                        RenameCellule(names(cpt), "Code")
                    Case "CodeCCTPAfficher"
                        RenameCellule(names(cpt), "Code")
                    Case "CodeArticleAfficher"
                        RenameCellule(names(cpt), "Code")
                    Case "MainDOeuvre"
                        RenameCellule(names(cpt), "Labor")
                End Select
            Next

            ' Checked on mNamedCellules after renaming, so it passes only if a DepartElement cell
            ' was present or a cell was already named ElementStart. Throwing here leaves the
            ' renamed map and sheets in memory, unsaved.
            If Not (mNamedCellules.Contains("ElementStart")) Then Throw New Library.ExceptionTranslated(Library.Translation.Message.FileIsIncompatible, fConfig.txtTemplate.Text)

            ' Adds the sheet named Parameters, passing the Style sheet that the opening check
            ' guaranteed exists.
            Dim ws_params = mOds.WorkSheets.Add("Parameters", mOds.WorkSheets.WorkSheet("Style"), Nothing, Nothing)
            'on crée une feuille parametre
            With ws_params

                ' The Parameters sheet uses column 1 for labels and column 2 for values, on fixed
                ' rows. Row 1 holds the version value 3, and rows 2 to 4 hold the three table
                ' kinds.
                .Cellule(1, 1).SetValueString("Version")
                .Cellule(1, 1).Bold = True
                .Cellule(1, 2).SetValueFloat("3")
                .Cellule(2, 1).SetValueString("Table 1")
                ' Tables are stored as numeric codes. Table 1 is What1 as the dialog left it.
                ' Table 2 is What2, which this method reads but never assigns. Table 3 is -1,
                ' which the legend in column 4 labels as not used.
                .Cellule(2, 2).SetValueFloat(frmODS_Con.What1)
                .Cellule(3, 1).SetValueString("Table 2")
                .Cellule(3, 2).SetValueFloat(frmODS_Con.What2)
                .Cellule(4, 1).SetValueString("Table 3")
                .Cellule(4, 2).SetValueFloat(-1)

                ' The option rows use the encoding written at rows 23 and 24: -1 for true and 0
                ' for false. With these values reserved items are hidden, a page break follows
                ' each table, the summary goes on its own page, and the code tree stays visible.
                .Cellule(7, 1).SetValueString("Masquer les réservés")
                .Cellule(7, 2).SetValueFloat(-1)
                .Cellule(8, 1).SetValueString("Saut de page après chaque table")
                .Cellule(8, 2).SetValueFloat(-1)
                .Cellule(9, 1).SetValueString("Mettre le récapitulatif sur une autre page")
                .Cellule(9, 2).SetValueFloat(-1)
                .Cellule(10, 1).SetValueString("Masquer l'arborescence des codes")
                .Cellule(10, 2).SetValueFloat(0)

                ' Rows 13 to 15 and rows 18 to 20 start every line-break and title-replacement
                ' option at 0, that is off, for batches, chapters and elements.
                .Cellule(12, 1).SetValueString("Saut de ligne après chaque:")
                .Cellule(12, 1).Bold = True
                .Cellule(13, 1).SetValueString("Lots")
                .Cellule(13, 2).SetValueFloat(0)
                .Cellule(14, 1).SetValueString("Chapitres")
                .Cellule(14, 2).SetValueFloat(0)
                .Cellule(15, 1).SetValueString("Eléments")
                .Cellule(15, 2).SetValueFloat(0)

                .Cellule(17, 1).SetValueString("Remplacer le titre par le descriptif pour les:")
                .Cellule(17, 1).Bold = True
                .Cellule(18, 1).SetValueString("Lots")
                .Cellule(18, 2).SetValueFloat(0)
                .Cellule(19, 1).SetValueString("Chapitres")
                .Cellule(19, 2).SetValueFloat(0)
                .Cellule(20, 1).SetValueString("Eléments")
                .Cellule(20, 2).SetValueFloat(0)

                ' Rows 23 and 24 spell out the boolean encoding, -1 and 0, so the option values
                ' above can be read from the sheet itself.
                .Cellule(22, 1).SetValueString("Valeur booléenne:")
                .Cellule(22, 1).Bold = True
                .Cellule(23, 1).SetValueString("Vrai")
                .Cellule(23, 2).SetValueFloat(-1)
                .Cellule(24, 1).SetValueString("Faux")
                .Cellule(24, 2).SetValueFloat(0)

                ' Columns 4 and 5 hold a reference legend. Row 2 pairs -1 with "not used", which
                ' matches the Table 3 value.
                .Cellule(1, 4).SetValueString("Pour information:")
                .Cellule(1, 4).Bold = True
                .Cellule(2, 4).SetValueString("Non utilisé = ")
                .Cellule(2, 5).SetValueFloat(-1)

                ' The legend starts at row 3 in columns 4 and 5, one row per index i. The index
                ' of a label is its code.
                Dim tableNames = TableOfSaleEstimates.ToString

                ' Each name from TableOfSaleEstimates.ToString gets its own row starting at row 3.
                ' For example, index 2 lands on row 5, written as the name followed by " = ", with
                ' the number 2 beside it in column 5.
                For i = 0 To tableNames.Length - 1
                    .Cellule(3 + i, 4).SetValueString(tableNames(i) & " = ")
                    .Cellule(3 + i, 5).SetValueFloat(i)
                Next

            End With

            ' on sauvegarde
            mOds.SaveAs(frmODS_Con.SaveAs)

            'on sauvegarde le chemin du modèle dans la config
            fConfig.txtTemplate.Text = frmODS_Con.SaveAs
            ' Before this point the saved path has replaced the template path in fConfig, so the
            ' form and the registry entry point at the converted copy, not the original. The key
            ' is opened for writing. When it is missing, a key is created under
            ' SaleEstimates_Class.RegKey. The value name is fConfig.Name followed by _Template.
            Dim regK = My.Computer.Registry.CurrentUser.OpenSubKey(fConfig.GetRegKey, True)
            If regK Is Nothing Then regK = My.Computer.Registry.CurrentUser.CreateSubKey(SaleEstimates_Class.RegKey)
            'on sauvegarde dans le registre les modifs
            If Not (regK Is Nothing) Then regK.SetValue(fConfig.Name & "_Template", frmODS_Con.SaveAs)
            ' The close is guarded like the write above, since regK can still be Nothing after
            ' both the open and the create.
            If Not (regK Is Nothing) Then regK.Close()


        End Using

        ' Reached only after the save, the fConfig update and the registry step. Every earlier
        ' exit returns False or throws.
        Return True
    End Function

End Class
