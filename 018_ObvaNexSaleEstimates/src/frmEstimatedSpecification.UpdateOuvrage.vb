' Writes the edits made in the estimated-specification form back to one element. It first saves
' the scalar columns whose control is flagged with CheckedBox. For elements that are not folders,
' it then reconciles the element's quantitative, works, article, contractor and
' technical-specification link collections. Column values are gathered into one ValuesDefinition
' and applied with a single Update, preceded by a PreModify undo entry. Each link collection is
' matched to its grid the same way: clear all when the grid is empty, add all when the collection
' is empty, otherwise update matches, remove the rest and add what is missing, logging each change
' to ParentClass.Undo.
Imports ObvaNex.Library

Partial Friend Class frmEstimatedSpecification
    Inherits frmIProperty


    ''' <summary>
    ''' mElement is passed ByRef because, after a column update, it is replaced by the instance
    ''' re-read from ParentClass.EstimatedSpecifications, so the caller ends up holding the
    ''' refreshed element. When IsFolder is True, every unit, quantity, building-contract, link and
    ''' pricing step is skipped. Only title, reference, the hidden flags and description can then
    ''' change. Throws ExceptionTranslated when the unit selection is rejected or a full clear of a
    ''' link collection fails.
    ''' </summary>
    Private Sub UpdateOuvrage(ByRef mElement As EstimatedSpecificationDefinition, ByVal IsFolder As Boolean)
        ' Set when a quantity-affecting value changed: formula, quantitative grid, multiple, unit,
        ' building-contract reserved flag or weighting, or entry into the quantitative, works or
        ' article link sections. It only decides whether Quantity_Location is reassigned at the
        ' very end.
        Dim AddUndo As Boolean = False
        ' Only columns whose control has CheckedBox set are added, so unflagged fields keep their
        ' stored value. v is built on the EstimatedSpecifications column set and disposed at End
        ' Using, after Update has consumed it.
        Using v As New ValuesDefinition(ParentClass.EstimatedSpecifications.sData.Columns)
            If lblTitle.CheckedBox Then v.Add("Title", txtTitle.Text)
            If lblReference.CheckedBox Then v.Add("Reference", txtReference.Text)
            ' Unit, hidden-quantity, formula and multiple columns exist only for non-folder
            ' elements.
            If Not IsFolder Then
                If lblUnit.CheckedBox Then
                    ' The selected node must contain the view's CodeDelimitation text. This check
                    ' runs before any Update or undo entry, so a rejection leaves the element and
                    ' the undo log untouched. The general tab is brought forward and the unit list
                    ' focused so the user lands on the field at fault.
                    If Not DirectCast(lvUnite, Library.ControlToView).SelectedNode.Contains(DirectCast(lvUnite, ControlToView).Data.CodeDelimitation) Then
                        tcGenerals.SelectedTab = tabGeneral
                        DirectCast(lvUnite, Control).Focus()
                        Throw New ExceptionTranslated(Translation.Message.EC21_MsgNomJalonManquant)
                    End If
                    ' The stored Unit is the value Dimensions returns for the selected node, not
                    ' the node text itself. It must be added before the formula block, which reads
                    ' it back through v.IndexOf("Unit").
                    v.Add("Unit", ParentClass.Dimensions.GetStringValue(DirectCast(lvUnite, Library.ControlToView).SelectedNode, "Unit"))
                End If
                If chkHiddenQty.CheckedBox Then v.Add("HiddenQty", chkHiddenQty.Checked)
                ' A unit change alone also rewrites Formula and Quantity_Formula, because the
                ' rounding of the computed quantity depends on the unit. The formula text is saved
                ' exactly as typed.
                If lblFormula.CheckedBox OrElse lblUnit.CheckedBox Then
                    v.Add("Formula", txtFormula.Text)
                    ' A non-empty formula is evaluated with Library.Formula.Calcul, and its Value
                    ' is rounded by the plugin's ArroundQuantity for the unit. If evaluation
                    ' throws, nothing has been written yet.
                    If txtFormula.Text.Length > 0 Then
                        Dim frm As Library.Formula = New Library.Formula(txtFormula.Text)
                        frm.Calcul()
                        ' Rounding uses the new unit when it was changed in this edit, otherwise
                        ' the element's current Unit. A formula edited without touching the unit
                        ' therefore keeps the existing rounding rule.
                        If lblUnit.CheckedBox Then
                            v.Add("Quantity_Formula", ParentClass.Plugin.ArroundQuantity.GetRounded(frm.Value, v(v.IndexOf("Unit")).ToString))
                        Else
                            v.Add("Quantity_Formula", ParentClass.Plugin.ArroundQuantity.GetRounded(frm.Value, mElement.Unit))
                        End If
                    Else
                        ' An empty formula stores a computed quantity of 0.0 rather than keeping
                        ' the previous value.
                        v.Add("Quantity_Formula", 0.0)
                    End If
                End If
                If lblMultiple.CheckedBox Then v.Add("Quantity_Multiple", numMultiple.Value)
                ' lwqQuantitative.CheckedBox counts here even though the grid itself is only
                ' written in the link section further down.
                If lblFormula.CheckedBox OrElse lwqQuantitative.CheckedBox OrElse lblMultiple.CheckedBox OrElse lblUnit.CheckedBox Then
                    AddUndo = True
                End If
            End If
            If chkHidden.CheckedBox Then v.Add("Hidden", chkHidden.Checked)
            If chkHiddenCode.CheckedBox Then v.Add("HiddenCode", chkHiddenCode.Checked)
            If chkHiddenPrice.CheckedBox Then v.Add("HiddenPrice", chkHiddenPrice.Checked)
            If rtfDescription.CheckedBox Then v.Add("Description", rtfDescription.Rtf)
            ' Building-contract columns apply only when the parent has a BuildingContract. Of
            ' these, only the reserved flag and the weighting mark the edit as quantity-affecting.
            If Not IsFolder AndAlso ParentClass.BuildingContract IsNot Nothing Then
                If lblBuildingContractTitle.CheckedBox Then v.Add("BuildingContract_Title", txtBuildingContractTitle.Text)
                If rtfBuildingContractDescription.CheckedBox Then v.Add("BuildingContract_Description", rtfBuildingContractDescription.Rtf)
                If chkBuildingContractReserved.CheckedBox Then AddUndo = True : v.Add("BuildingContract_Reserved", chkBuildingContractReserved.Checked)
                If chkBuildingContractClosesCovered.CheckedBox Then v.Add("BuildingContract_ClosesCovered", chkBuildingContractClosesCovered.Checked)
                If chkBuildingContractHidden.CheckedBox Then v.Add("BuildingContract_Hidden", chkBuildingContractHidden.Checked)
                If chkBuildingContractHiddenCode.CheckedBox Then v.Add("BuildingContract_HiddenCode", chkBuildingContractHiddenCode.Checked)
                If chkBuildingContractHiddenPrice.CheckedBox Then v.Add("BuildingContract_HiddenPrice", chkBuildingContractHiddenPrice.Checked)
                If chkBuildingContractHiddenQty.CheckedBox Then v.Add("BuildingContract_HiddenQty", chkBuildingContractHiddenQty.Checked)
                If lblBuildingContractPonderation.CheckedBox Then AddUndo = True : v.Add("BuildingContract_Weighting", numBuildingContractPonderation.Value)
            End If
            ' When at least one column is flagged, a PreModify entry built from the element's row
            ' is logged before Update runs. mElement is then re-read by code so every later step
            ' works on the updated instance.
            If v.Count > 0 Then
                ParentClass.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.PreModify, TableOfSaleEstimates.Name.EstimatedSpecifications, mElement.Code, mElement.GetRow))
                ParentClass.EstimatedSpecifications.Update(mElement.Code, v)
                mElement = ParentClass.EstimatedSpecifications(mElement.Code)
            Else
                ' Even with no flagged column, a PreModify entry is logged, here from a clone of
                ' the current row, so each completed call puts exactly one PreModify entry ahead
                ' of any link entries it adds.
                ParentClass.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.PreModify, TableOfSaleEstimates.Name.EstimatedSpecifications, mElement.Code, mElement.GetRow.Clone))
            End If
        End Using
        ' Link reconciliation and pricing apply only to non-folder elements. Each collection is
        ' skipped when the element has no link object for it.
        If Not IsFolder Then
            ' A unit change also forces the quantitative links to be rewritten from the grid, even
            ' when the grid itself was not flagged.
            If mElement.QuantitativeLink IsNot Nothing AndAlso (lwqQuantitative.CheckedBox OrElse lblUnit.CheckedBox) Then
                ' c is the number of grid rows. k holds the element's existing link keys, each a
                ' pair of quantity code (Code) and location code (Code2); Keys may return Nothing.
                Dim c As Integer = lwqQuantitative.Count
                Dim k() As ObvaNex.Library.KeyDefinition2 = mElement.QuantitativeLink.Keys
                ' Grid emptied: a Remove undo entry carrying the stored row is logged for every
                ' key, then all links are dropped at once. Any exception from the row lookup, the
                ' logging or RemoveAll is replaced by a translated message naming the element
                ' code.
                If c = 0 AndAlso k IsNot Nothing AndAlso k.Length > 0 Then
                    Try
                        For i As Integer = 0 To k.Length - 1
                            Dim row As Library.Row = mElement.QuantitativeLink.sData.Rows(mElement.Code, k(i).Code, k(i).Code2)
                            ParentClass.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Remove, TableOfSaleEstimates.Name.EstimatedSpecifications, TableOfSaleEstimates.Name.Quantitative, mElement.Code, k(i).Code, k(i).Code2, row))
                        Next
                        mElement.QuantitativeLink.RemoveAll()
                    Catch ex As Exception
                        Throw New ExceptionTranslated(Translation.Message.EE052_MsgUnableToDeleteAllQuantitative, mElement.Code)
                    End Try
                Else
                    ' No existing links: every grid row becomes a new link with its quantity and
                    ' coefficient, logged as Add after it is added. When both the grid and the
                    ' links are empty, none of these branches runs.
                    If c > 0 AndAlso (k Is Nothing OrElse k.Length = 0) Then
                        For i As Integer = 0 To c - 1
                            Using Link As New EstimatedSpecification_Quantitative_Link(ParentClass, mElement.Code, lwqQuantitative.CodeQuantity(i), lwqQuantitative.CodeLocation(i))
                                Link.Quantity = lwqQuantitative.Quantity(i)
                                Link.Coefficient = lwqQuantitative.Coefficient(i)
                                mElement.QuantitativeLink.Add(Link, False)
                                ParentClass.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Add, TableOfSaleEstimates.Name.EstimatedSpecifications, TableOfSaleEstimates.Name.Quantitative, mElement.Code, Link.CodeQuantity, Link.CodeLocation, Link.GetRow))
                            End Using
                        Next
                    ElseIf c > 0 Then
                        ' Both sides populated: each existing key is looked up in the grid by its
                        ' quantity/location pair with IndexOf3. Matches are updated in place; keys
                        ' absent from the grid are removed.
                        For i As Integer = 0 To k.Length - 1
                            Dim ind As Integer = lwqQuantitative.IndexOf3(k(i).Code, k(i).Code2)
                            If ind >= 0 Then
                                Using Link As EstimatedSpecification_Quantitative_Link = mElement.QuantitativeLink.Links(k(i).Code, k(i).Code2)
                                    ' An Update entry holding a clone of the old row is logged
                                    ' only when quantity or coefficient differ. Only the differing
                                    ' properties are then assigned.
                                    If Not Link.Quantity = lwqQuantitative.Quantity(ind) OrElse Not Link.Coefficient = lwqQuantitative.Coefficient(ind) Then
                                        ParentClass.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Update, TableOfSaleEstimates.Name.EstimatedSpecifications, TableOfSaleEstimates.Name.Quantitative, mElement.Code, Link.CodeQuantity, Link.CodeLocation, Link.GetRow.Clone))
                                        If Not Link.Quantity = lwqQuantitative.Quantity(ind) Then Link.Quantity = lwqQuantitative.Quantity(ind)
                                        If Not Link.Coefficient = lwqQuantitative.Coefficient(ind) Then Link.Coefficient = lwqQuantitative.Coefficient(ind)
                                    End If
                                End Using
                            Else
                                ' The Remove entry is taken from the link's row before Remove is
                                ' called on the key pair.
                                Using Link As EstimatedSpecification_Quantitative_Link = mElement.QuantitativeLink.Links(k(i).Code, k(i).Code2)
                                    ParentClass.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Remove, TableOfSaleEstimates.Name.EstimatedSpecifications, TableOfSaleEstimates.Name.Quantitative, mElement.Code, Link.CodeQuantity, Link.CodeLocation, Link.GetRow))
                                End Using
                                mElement.QuantitativeLink.Remove(k(i).Code, k(i).Code2, False)
                            End If
                        Next
                        ' Keys are re-read because the removals above changed the collection.
                        ' Every key still present matched a grid row, so an equal count means no
                        ' grid row is missing, provided the grid has no duplicate pairs. Example:
                        ' stored {A,B}, grid {B,C}: A is removed and B kept, leaving one key
                        ' against c = 2, so the pass below adds C.
                        k = mElement.QuantitativeLink.Keys
                        ' If every existing link was removed (stored {A}, grid {B}), the whole
                        ' grid is added as new links.
                        If k Is Nothing OrElse k.Length = 0 Then
                            For i As Integer = 0 To c - 1
                                Using Link As New EstimatedSpecification_Quantitative_Link(ParentClass, mElement.Code, lwqQuantitative.CodeQuantity(i), lwqQuantitative.CodeLocation(i))
                                    Link.Quantity = lwqQuantitative.Quantity(i)
                                    Link.Coefficient = lwqQuantitative.Coefficient(i)
                                    mElement.QuantitativeLink.Add(Link, False)
                                    ParentClass.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Add, TableOfSaleEstimates.Name.EstimatedSpecifications, TableOfSaleEstimates.Name.Quantitative, Link.Code, Link.CodeQuantity, Link.CodeLocation, Link.GetRow))
                                End Using
                            Next
                        ElseIf Not k.Length = c Then
                            ' Each grid row is searched linearly among the remaining keys. Only
                            ' rows with no matching quantity/location pair are added, so rows
                            ' updated above are not duplicated.
                            Dim found As Boolean = False
                            For i As Integer = 0 To c - 1
                                found = False
                                For j As Integer = 0 To k.Length - 1
                                    If k(j).Code = lwqQuantitative.CodeQuantity(i) AndAlso k(j).Code2 = lwqQuantitative.CodeLocation(i) Then
                                        found = True
                                        Exit For
                                    End If
                                Next
                                If Not found Then
                                    Using Link As New EstimatedSpecification_Quantitative_Link(ParentClass, mElement.Code, lwqQuantitative.CodeQuantity(i), lwqQuantitative.CodeLocation(i))
                                        Link.Quantity = lwqQuantitative.Quantity(i)
                                        Link.Coefficient = lwqQuantitative.Coefficient(i)
                                        mElement.QuantitativeLink.Add(Link, False)
                                        ParentClass.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Add, TableOfSaleEstimates.Name.EstimatedSpecifications, TableOfSaleEstimates.Name.Quantitative, Link.Code, Link.CodeQuantity, Link.CodeLocation, Link.GetRow))
                                    End Using
                                End If
                            Next
                        End If
                    End If
                End If
                ' Set whenever this section is entered, even if the grid and the links already
                ' agreed.
                AddUndo = True
            End If
            ' Works links are reconciled against the rows of the Articles grid whose type is "O";
            ' rows of any other type are ignored here.
            If mElement.WorksLink IsNot Nothing AndAlso Articles.CheckedBox Then
                ' c counts the "O" rows and is compared with WorksLink.Count, not with the size of
                ' the whole grid.
                Dim c As Integer = 0
                For i As Integer = 0 To Articles.Count - 1
                    If Articles(i) = "O" Then c += 1
                Next

                ' No "O" rows left: a Remove entry is logged for each stored work key, using the
                ' row found by element code and work code, then the collection is cleared. These
                ' undo entries name EstimatedSpecifications as both the owning and the linked
                ' table.
                If c = 0 AndAlso mElement.WorksLink.Count > 0 Then
                    Try
                        Dim i() As String = mElement.WorksLink.Keys
                        For j As Integer = 0 To i.Length - 1
                            Dim row As Library.Row = mElement.WorksLink.sData.Rows(mElement.Code, i(j))
                            ParentClass.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Remove, TableOfSaleEstimates.Name.EstimatedSpecifications, TableOfSaleEstimates.Name.EstimatedSpecifications, mElement.Code, i(j), "", row))
                        Next
                        mElement.WorksLink.RemoveAll()
                    Catch ex As Exception
                        Throw New ExceptionTranslated(Translation.Message.EE052_MsgUnableToDeleteAllQuantitative, mElement.Code)
                    End Try
                ElseIf c > 0 AndAlso mElement.WorksLink.Count = 0 Then
                    ' No stored works links: each "O" row becomes a link carrying its quantity and
                    ' its Fg rate as Price_RateFG.
                    For i As Integer = 0 To Articles.Count - 1
                        If Articles(i) = "O" Then
                            Using Link As New EstimatedSpecification_Works_Link(ParentClass, mElement.Code, Articles.Code(i))
                                Link.Quantity = Articles.Quantity(i)
                                Link.Price_RateFG = Articles.Fg(i)
                                mElement.WorksLink.Add(Link, False)
                                ParentClass.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Add, TableOfSaleEstimates.Name.EstimatedSpecifications, TableOfSaleEstimates.Name.EstimatedSpecifications, Link.Code, Link.CodeWork, "", Link.GetRow))
                            End Using
                        End If
                    Next
                Else
                    ' Reached when both sides are populated or both are empty; the c > 0 test
                    ' leaves the both-empty case untouched.
                    If c > 0 Then
                        Dim k() As String = mElement.WorksLink.Keys
                        If k IsNot Nothing Then
                            For i As Integer = 0 To k.Length - 1
                                Using Link As EstimatedSpecification_Works_Link = mElement.WorksLink.Links(k(i))
                                    ' IndexOf matches on both code and type, so a grid row with
                                    ' the same code but type "A" is not a match for a work link.
                                    Dim ind As Integer = Articles.IndexOf(k(i), "O")
                                    If ind >= 0 Then
                                        ' An Update entry with a clone of the old row is logged
                                        ' only when quantity or Price_RateFG differ.
                                        If Not Link.Quantity = Articles.Quantity(ind) OrElse Not Link.Price_RateFG = Articles.Fg(ind) Then
                                            ParentClass.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Update, TableOfSaleEstimates.Name.EstimatedSpecifications, TableOfSaleEstimates.Name.EstimatedSpecifications, Link.Code, Link.CodeWork, "", Link.GetRow.Clone))
                                            If Not Link.Quantity = Articles.Quantity(ind) Then Link.Quantity = Articles.Quantity(ind)
                                            If Not Link.Price_RateFG = Articles.Fg(ind) Then Link.Price_RateFG = Articles.Fg(ind)
                                        End If
                                    Else
                                        ' A work no longer in the grid has its row logged and is
                                        ' removed while the retrieved link is still in scope.
                                        ParentClass.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Remove, TableOfSaleEstimates.Name.EstimatedSpecifications, TableOfSaleEstimates.Name.EstimatedSpecifications, Link.Code, Link.CodeWork, "", Link.GetRow))
                                        mElement.WorksLink.Remove(k(i), False)
                                    End If
                                End Using
                            Next
                        End If
                        ' Re-read after removals. When Keys is Nothing every "O" row is added;
                        ' otherwise, if the remaining count differs from c, only "O" rows whose
                        ' code is not among the keys are added. Example: stored {W1,W2}, "O" rows
                        ' {W2,W3}: W1 is removed, leaving one key against c = 2, so W3 is added.
                        k = mElement.WorksLink.Keys
                        If k Is Nothing Then
                            For i As Integer = 0 To Articles.Count - 1
                                If Articles(i) = "O" Then
                                    Using Link As New EstimatedSpecification_Works_Link(ParentClass, mElement.Code, Articles.Code(i))
                                        Link.Quantity = Articles.Quantity(i)
                                        Link.Price_RateFG = Articles.Fg(i)
                                        mElement.WorksLink.Add(Link, False)
                                        ParentClass.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Add, TableOfSaleEstimates.Name.EstimatedSpecifications, TableOfSaleEstimates.Name.EstimatedSpecifications, Link.Code, Link.CodeWork, "", Link.GetRow))
                                    End Using
                                End If
                            Next
                        ElseIf Not k.Length = c Then
                            ' An empty key array instead of Nothing also lands here, since its
                            ' length 0 differs from c, and then every "O" row is added because
                            ' none matches.
                            Dim found As Boolean = False
                            For i As Integer = 0 To Articles.Count - 1
                                If Articles(i) = "O" Then
                                    found = False
                                    For j As Integer = 0 To k.Length - 1
                                        If k(j) = Articles.Code(i) Then
                                            found = True
                                            Exit For
                                        End If
                                    Next
                                    If Not found Then
                                        Using Link As New EstimatedSpecification_Works_Link(ParentClass, mElement.Code, Articles.Code(i))
                                            Link.Quantity = Articles.Quantity(i)
                                            Link.Price_RateFG = Articles.Fg(i)
                                            mElement.WorksLink.Add(Link, False)
                                            ParentClass.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Add, TableOfSaleEstimates.Name.EstimatedSpecifications, TableOfSaleEstimates.Name.EstimatedSpecifications, Link.Code, Link.CodeWork, "", Link.GetRow))
                                        End Using
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If
                ' As with quantitative links, entering this section marks the edit as
                ' quantity-affecting.
                AddUndo = True
            End If
            ' Article links follow the works-link logic on the same Articles grid, filtered to
            ' type "A" and logged against the Articles table. Both sections run whenever
            ' Articles.CheckedBox is set.
            If mElement.ArticlesLink IsNot Nothing AndAlso Articles.CheckedBox Then
                Dim c As Integer = 0
                For i As Integer = 0 To Articles.Count - 1
                    If Articles(i) = "A" Then c += 1
                Next
                ' No "A" rows: every stored article link is logged and removed. A failure is
                ' reported with the same translated message and element code as the other full
                ' clears.
                If c = 0 AndAlso mElement.ArticlesLink.Count > 0 Then
                    Try
                        Dim i() As String = mElement.ArticlesLink.Keys
                        For j As Integer = 0 To i.Length - 1
                            Dim row As Library.Row = mElement.ArticlesLink.sData.Rows(mElement.Code, i(j))
                            ParentClass.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Remove, TableOfSaleEstimates.Name.EstimatedSpecifications, TableOfSaleEstimates.Name.Articles, mElement.Code, i(j), "", row))
                        Next
                        mElement.ArticlesLink.RemoveAll()
                    Catch ex As Exception
                        Throw New ExceptionTranslated(Translation.Message.EE052_MsgUnableToDeleteAllQuantitative, mElement.Code)
                    End Try
                ElseIf c > 0 AndAlso mElement.ArticlesLink.Count = 0 Then
                    For i As Integer = 0 To Articles.Count - 1
                        If Articles(i) = "A" Then
                            Using Link As New EstimatedSpecification_Articles_Link(ParentClass, mElement.Code, Articles.Code(i))
                                Link.Quantity = Articles.Quantity(i)
                                Link.Price_RateFG = Articles.Fg(i)
                                mElement.ArticlesLink.Add(Link, False)
                                ParentClass.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Add, TableOfSaleEstimates.Name.EstimatedSpecifications, TableOfSaleEstimates.Name.Articles, Link.Code, Link.CodeArticle, "", Link.GetRow))
                            End Using
                        End If
                    Next
                Else
                    If c > 0 Then
                        ' Existing links are matched by code among "A" rows, updated when quantity
                        ' or Price_RateFG differ, and removed when absent. The loop walks k as
                        ' captured before any removal, so each stored key is visited once.
                        Dim k() As String = mElement.ArticlesLink.Keys
                        If k IsNot Nothing Then
                            For i As Integer = 0 To k.Length - 1
                                Using Link As EstimatedSpecification_Articles_Link = mElement.ArticlesLink.Links(k(i))
                                    Dim ind As Integer = Articles.IndexOf(k(i), "A")
                                    If ind >= 0 Then
                                        If Not Link.Quantity = Articles.Quantity(ind) OrElse Not Link.Price_RateFG = Articles.Fg(ind) Then
                                            ParentClass.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Update, TableOfSaleEstimates.Name.EstimatedSpecifications, TableOfSaleEstimates.Name.Articles, Link.Code, Link.CodeArticle, "", Link.GetRow.Clone))
                                            If Not Link.Quantity = Articles.Quantity(ind) Then Link.Quantity = Articles.Quantity(ind)
                                            If Not Link.Price_RateFG = Articles.Fg(ind) Then Link.Price_RateFG = Articles.Fg(ind)
                                        End If
                                    Else
                                        ParentClass.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Remove, TableOfSaleEstimates.Name.EstimatedSpecifications, TableOfSaleEstimates.Name.Articles, Link.Code, Link.CodeArticle, "", Link.GetRow))
                                        mElement.ArticlesLink.Remove(k(i), False)
                                    End If
                                End Using
                            Next
                        End If
                        ' After removals, missing "A" rows are added only when the remaining key
                        ' count differs from c, as in the works section.
                        k = mElement.ArticlesLink.Keys
                        If k Is Nothing Then
                            For i As Integer = 0 To Articles.Count - 1
                                If Articles(i) = "A" Then
                                    Using Link As New EstimatedSpecification_Articles_Link(ParentClass, mElement.Code, Articles.Code(i))
                                        Link.Quantity = Articles.Quantity(i)
                                        Link.Price_RateFG = Articles.Fg(i)
                                        mElement.ArticlesLink.Add(Link, False)
                                        ParentClass.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Add, TableOfSaleEstimates.Name.EstimatedSpecifications, TableOfSaleEstimates.Name.Articles, Link.Code, Link.CodeArticle, "", Link.GetRow))
                                    End Using
                                End If
                            Next
                        ElseIf Not k.Length = c Then
                            Dim found As Boolean = False
                            For i As Integer = 0 To Articles.Count - 1
                                If Articles(i) = "A" Then
                                    found = False
                                    For j As Integer = 0 To k.Length - 1
                                        If k(j) = Articles.Code(i) Then
                                            found = True
                                            Exit For
                                        End If
                                    Next
                                    If Not found Then
                                        Using Link As New EstimatedSpecification_Articles_Link(ParentClass, mElement.Code, Articles.Code(i))
                                            Link.Quantity = Articles.Quantity(i)
                                            Link.Price_RateFG = Articles.Fg(i)
                                            mElement.ArticlesLink.Add(Link, False)
                                            ParentClass.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Add, TableOfSaleEstimates.Name.EstimatedSpecifications, TableOfSaleEstimates.Name.Articles, Link.Code, Link.CodeArticle, "", Link.GetRow))
                                        End Using
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If
                ' Article reconciliation also triggers the final Quantity_Location reassignment.
                AddUndo = True
            End If
            ' Contractor links are reconciled without touching AddUndo, so they never cause the
            ' final Quantity_Location reassignment.
            If mElement.ContractorsLink IsNot Nothing Then
                ' An element with any article links keeps no contractor links. They are all logged
                ' and removed whatever the Contractors grid holds or its CheckedBox says. The
                ' count read here is the one left after the article reconciliation above.
                If mElement.ArticlesLink IsNot Nothing AndAlso mElement.ArticlesLink.Count > 0 Then
                    If mElement.ContractorsLink.Count > 0 Then
                        Try
                            Dim i() As String = mElement.ContractorsLink.Keys
                            For j As Integer = 0 To i.Length - 1
                                Dim row As Library.Row = mElement.ContractorsLink.sData.Rows(mElement.Code, i(j))
                                ParentClass.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Remove, TableOfSaleEstimates.Name.EstimatedSpecifications, TableOfSaleEstimates.Name.Contractors, mElement.Code, i(j), "", row))
                            Next
                            mElement.ContractorsLink.RemoveAll()
                        Catch ex As Exception
                            Throw New ExceptionTranslated(Translation.Message.EE052_MsgUnableToDeleteAllQuantitative, mElement.Code)
                        End Try
                    End If
                Else
                    ' Without article links, the Contractors grid is applied only when flagged,
                    ' and all of its rows are used with no type filter.
                    If Contractors.CheckedBox Then
                        ' Grid empty while links exist: a Remove entry is logged per key, then all
                        ' links are cleared.
                        If Contractors.Count = 0 AndAlso mElement.ContractorsLink.Count > 0 Then
                            Try
                                Dim i() As String = mElement.ContractorsLink.Keys
                                For j As Integer = 0 To i.Length - 1
                                    Dim row As Library.Row = mElement.ContractorsLink.sData.Rows(mElement.Code, i(j))
                                    ParentClass.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Remove, TableOfSaleEstimates.Name.EstimatedSpecifications, TableOfSaleEstimates.Name.Contractors, mElement.Code, i(j), "", row))
                                Next
                                mElement.ContractorsLink.RemoveAll()
                            Catch ex As Exception
                                Throw New ExceptionTranslated(Translation.Message.EE052_MsgUnableToDeleteAllQuantitative, mElement.Code)
                            End Try
                        ElseIf Contractors.Count > 0 AndAlso mElement.ContractorsLink.Count = 0 Then
                            ' No stored links: each grid row becomes a link copying initial and
                            ' purchase price, both discount rates, reference, selection flag and
                            ' title.
                            For i As Integer = 0 To Contractors.Count - 1
                                Using Link As New EstimatedSpecification_Contractors_Link(ParentClass, mElement.Code, Contractors.Code(i))
                                    Link.Price_Initial = Contractors.Price_Contractor(i)
                                    Link.Price_Purchase = Contractors.Purchase(i)
                                    Link.Price_RateDiscount1 = Contractors.Discount1(i)
                                    Link.Price_RateDiscount2 = Contractors.Discount2(i)
                                    Link.Reference = Contractors.Reference(i)
                                    Link.Selected = Contractors.Selected(i)
                                    Link.Title = Contractors.Title(i)
                                    mElement.ContractorsLink.Add(Link, False)
                                    ParentClass.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Add, TableOfSaleEstimates.Name.EstimatedSpecifications, TableOfSaleEstimates.Name.Contractors, Link.Code, Link.CodeContractor, "", Link.GetRow))
                                End Using
                            Next
                        Else
                            If Contractors.Count > 0 Then
                                Dim k() As String = mElement.ContractorsLink.Keys
                                If k IsNot Nothing Then
                                    For i As Integer = 0 To k.Length - 1
                                        ' Contractors are matched by code alone.
                                        Dim ind As Integer = Contractors.IndexOf(k(i))
                                        If ind >= 0 Then
                                            ' Records whether the price fields were rewritten, for
                                            ' the Selected handling further down.
                                            Dim selected As Boolean = False
                                            Using Link As EstimatedSpecification_Contractors_Link = mElement.ContractorsLink.Links(k(i))
                                                ' The four price fields are compared together. When
                                                ' any of them differs, all four are written in one
                                                ' ContractorsLink.Update through v2 instead of
                                                ' property by property.
                                                If Not Link.Price_Initial = Contractors.Price_Contractor(ind) OrElse
                                                    Not Link.Price_Purchase = Contractors.Purchase(ind) OrElse
                                                    Not Link.Price_RateDiscount1 = Contractors.Discount1(ind) OrElse
                                                    Not Link.Price_RateDiscount2 = Contractors.Discount2(ind) Then
                                                    selected = True
                                                    ' v2 is built on the Articles contractor-link column
                                                    ' set and first filled with the link's current
                                                    ' prices, so the Update undo entry is created from
                                                    ' the old values.
                                                    Using v2 As New ValuesDefinition(ParentClass.Articles.sDataContractorsLink.Columns)
                                                        v2.Add("Price_Initial", Link.Price_Initial)
                                                        v2.Add("Price_Purchase", Link.Price_Purchase)
                                                        v2.Add("Price_RateDiscount1", Link.Price_RateDiscount1)
                                                        v2.Add("Price_RateDiscount2", Link.Price_RateDiscount2)
                                                        ParentClass.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Update, TableOfSaleEstimates.Name.EstimatedSpecifications, TableOfSaleEstimates.Name.Contractors, Link.Code, Link.CodeContractor, "", v2))
                                                        ' Items 0 to 3 are overwritten with the grid values
                                                        ' in the same order as the Adds above. Reordering
                                                        ' those Adds would write prices into the wrong
                                                        ' columns.
                                                        v2(0).Value = Contractors.Price_Contractor(ind)
                                                        v2(1).Value = Contractors.Purchase(ind)
                                                        v2(2).Value = Contractors.Discount1(ind)
                                                        v2(3).Value = Contractors.Discount2(ind)
                                                        ' The new prices are applied through the collection
                                                        ' by contractor code, not through the Link
                                                        ' properties.
                                                        mElement.ContractorsLink.Update(k(i), v2)
                                                    End Using
                                                End If
                                                ' Reference, Selected and Title are each logged as a
                                                ' column name plus old value, then the new value is
                                                ' assigned.
                                                If Not Link.Reference = Contractors.Reference(ind) Then ParentClass.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Update, TableOfSaleEstimates.Name.EstimatedSpecifications, TableOfSaleEstimates.Name.Contractors, Link.Code, Link.CodeContractor, "", "Reference", Link.Reference)) : Link.Reference = Contractors.Reference(ind)
                                                ' When Selected is unchanged but the prices were
                                                ' just rewritten and the link is selected, Selected
                                                ' is assigned its own value so its setter runs again
                                                ' after the price update. The single-line If binds
                                                ' this Else If to this statement only.
                                                If Not Link.Selected = Contractors.Selected(ind) Then ParentClass.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Update, TableOfSaleEstimates.Name.EstimatedSpecifications, TableOfSaleEstimates.Name.Contractors, Link.Code, Link.CodeContractor, "", "Selected", Link.Selected)) : Link.Selected = Contractors.Selected(ind) Else If Link.Selected AndAlso selected Then Link.Selected = Link.Selected
                                                If Not Link.Title = Contractors.Title(ind) Then ParentClass.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Update, TableOfSaleEstimates.Name.EstimatedSpecifications, TableOfSaleEstimates.Name.Contractors, Link.Code, Link.CodeContractor, "", "Title", Link.Title)) : Link.Title = Contractors.Title(ind)
                                            End Using
                                        Else
                                            ' A contractor missing from the grid has its row
                                            ' logged and its link removed by code.
                                            Using Link As EstimatedSpecification_Contractors_Link = mElement.ContractorsLink.Links(k(i))
                                                ParentClass.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Remove, TableOfSaleEstimates.Name.EstimatedSpecifications, TableOfSaleEstimates.Name.Contractors, Link.Code, Link.CodeContractor, "", Link.GetRow))
                                                mElement.ContractorsLink.Remove(k(i), False)
                                            End Using
                                        End If
                                    Next
                                End If
                                ' Re-read after removals. With no keys left, every grid row is
                                ' added; otherwise, when the counts differ, only rows whose code
                                ' is not among the remaining keys are added.
                                k = mElement.ContractorsLink.Keys
                                If k Is Nothing Then
                                    For i As Integer = 0 To Contractors.Count - 1
                                        Using Link As New EstimatedSpecification_Contractors_Link(ParentClass, mElement.Code, Contractors.Code(i))
                                            Link.Price_Initial = Contractors.Price_Contractor(i)
                                            Link.Price_Purchase = Contractors.Purchase(i)
                                            Link.Price_RateDiscount1 = Contractors.Discount1(i)
                                            Link.Price_RateDiscount2 = Contractors.Discount2(i)
                                            Link.Reference = Contractors.Reference(i)
                                            Link.Selected = Contractors.Selected(i)
                                            Link.Title = Contractors.Title(i)
                                            mElement.ContractorsLink.Add(Link, False)
                                            ParentClass.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Add, TableOfSaleEstimates.Name.EstimatedSpecifications, TableOfSaleEstimates.Name.Contractors, Link.Code, Link.CodeContractor, "", Link.GetRow))
                                        End Using
                                    Next
                                ElseIf Not k.Length = Contractors.Count Then
                                    Dim found As Boolean = False
                                    For i As Integer = 0 To Contractors.Count - 1
                                        found = False
                                        For j As Integer = 0 To k.Length - 1
                                            If k(j) = Contractors.Code(i) Then
                                                found = True
                                                Exit For
                                            End If
                                        Next
                                        If Not found Then
                                            Using Link As New EstimatedSpecification_Contractors_Link(ParentClass, mElement.Code, Contractors.Code(i))
                                                Link.Price_Initial = Contractors.Price_Contractor(i)
                                                Link.Price_Purchase = Contractors.Purchase(i)
                                                Link.Price_RateDiscount1 = Contractors.Discount1(i)
                                                Link.Price_RateDiscount2 = Contractors.Discount2(i)
                                                Link.Reference = Contractors.Reference(i)
                                                Link.Selected = Contractors.Selected(i)
                                                Link.Title = Contractors.Title(i)
                                                mElement.ContractorsLink.Add(Link, False)
                                                ParentClass.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Add, TableOfSaleEstimates.Name.EstimatedSpecifications, TableOfSaleEstimates.Name.Contractors, Link.Code, Link.CodeContractor, "", Link.GetRow))
                                            End Using
                                        End If
                                    Next
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            ' Technical specifications carry only a code, so matched entries need no update; only
            ' additions and removals are reconciled. This section does not set AddUndo.
            If mElement.TechnicalSpecificationsLink IsNot Nothing AndAlso TechnicalSpecification.CheckedBox Then
                ' And evaluates both counts; either way, this branch runs only when stored links
                ' exist and the grid is empty.
                If mElement.TechnicalSpecificationsLink.Count > 0 And TechnicalSpecification.Count = 0 Then
                    Try
                        Dim i() As String = mElement.TechnicalSpecificationsLink.Keys
                        For j As Integer = 0 To i.Length - 1
                            Dim row As Library.Row = mElement.TechnicalSpecificationsLink.sData.Rows(mElement.Code, i(j))
                            ParentClass.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Remove, TableOfSaleEstimates.Name.EstimatedSpecifications, TableOfSaleEstimates.Name.TechnicalSpecifications, mElement.Code, i(j), "", row))
                        Next
                        mElement.TechnicalSpecificationsLink.RemoveAll()
                    Catch ex As Exception
                        Throw New ExceptionTranslated(Translation.Message.EE052_MsgUnableToDeleteAllQuantitative, mElement.Code)
                    End Try
                ElseIf mElement.TechnicalSpecificationsLink.Count = 0 And TechnicalSpecification.Count > 0 Then
                    ' Each grid code becomes a link, and its Add entry is logged after it is
                    ' added.
                    For i As Integer = 0 To TechnicalSpecification.Count - 1
                        Using Link As New EstimatedSpecification_TechnicalSpecifications_Link(ParentClass, mElement.Code, TechnicalSpecification.Code(i))
                            mElement.TechnicalSpecificationsLink.Add(Link)
                            ParentClass.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Add, TableOfSaleEstimates.Name.EstimatedSpecifications, TableOfSaleEstimates.Name.TechnicalSpecifications, Link.Code, Link.CodeTechnicalSpecification, "", Link.GetRow))
                        End Using
                    Next
                ElseIf TechnicalSpecification.Count > 0 Then
                    Dim k() As String = mElement.TechnicalSpecificationsLink.Keys
                    If k IsNot Nothing Then
                        For i As Integer = 0 To k.Length - 1
                            Dim ind As Integer = TechnicalSpecification.IndexOf(k(i))
                            If ind < 0 Then
                                ' For a code absent from the grid, the undo row comes from a new
                                ' link object constructed for that code rather than from the
                                ' stored link. The key is then removed.
                                Using Link As New EstimatedSpecification_TechnicalSpecifications_Link(ParentClass, mElement.Code, k(i))
                                    ParentClass.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Remove, TableOfSaleEstimates.Name.EstimatedSpecifications, TableOfSaleEstimates.Name.TechnicalSpecifications, Link.Code, Link.CodeTechnicalSpecification, "", Link.GetRow))
                                    mElement.TechnicalSpecificationsLink.Remove(k(i))
                                End Using
                            End If
                        Next
                    End If
                    ' Keys are re-read after removals. Missing codes are added only when the
                    ' remaining count differs from the grid count, as for the other collections.
                    k = mElement.TechnicalSpecificationsLink.Keys
                    If k Is Nothing Then
                        For i As Integer = 0 To TechnicalSpecification.Count - 1
                            Using Link As New EstimatedSpecification_TechnicalSpecifications_Link(ParentClass, mElement.Code, TechnicalSpecification.Code(i))
                                mElement.TechnicalSpecificationsLink.Add(Link)
                                ParentClass.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Add, TableOfSaleEstimates.Name.EstimatedSpecifications, TableOfSaleEstimates.Name.TechnicalSpecifications, Link.Code, Link.CodeTechnicalSpecification, "", Link.GetRow))
                            End Using
                        Next
                    ElseIf Not k.Length = TechnicalSpecification.Count Then
                        Dim found As Boolean = False
                        For i As Integer = 0 To TechnicalSpecification.Count - 1
                            found = False
                            For j As Integer = 0 To k.Length - 1
                                If k(j) = TechnicalSpecification.Code(i) Then
                                    found = True
                                    Exit For
                                End If
                            Next
                            If Not found Then
                                Using Link As New EstimatedSpecification_TechnicalSpecifications_Link(ParentClass, mElement.Code, TechnicalSpecification.Code(i))
                                    mElement.TechnicalSpecificationsLink.Add(Link)
                                    ParentClass.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Add, TableOfSaleEstimates.Name.EstimatedSpecifications, TableOfSaleEstimates.Name.TechnicalSpecifications, Link.Code, Link.CodeTechnicalSpecification, "", Link.GetRow))
                                End Using
                            End If
                        Next
                    End If
                End If
            End If
            ' GetPrice receives the element after every link collection has been reconciled, so it
            ' sees the final links of this edit. It runs even when nothing was flagged.
            pdPrice.GetPrice(mElement)
            ' Both codes are passed whenever either field is flagged, so the unflagged one is
            ' written with whatever its text box holds.
            If lblBuildingContractCodeEnd.CheckedBox OrElse lblBuildingContractCodeAffected.CheckedBox Then
                mElement.SetBuildingContract_Code(txtBuildingContractCodeAffected.Text, txtBuildingContractCodeEnd.Text)
            End If

            ' The self-assignment calls the Quantity_Location setter with its current value, so
            ' whatever that setter does is repeated once after any quantity-affecting change
            ' above.
            If AddUndo Then mElement.Quantity_Location = mElement.Quantity_Location
        End If
    End Sub

End Class
