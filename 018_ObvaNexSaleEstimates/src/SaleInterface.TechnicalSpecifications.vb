' Menu, dialog and drag-and-drop handlers for the technical specification tree and the dimension
' tree of the sale-estimate control. Add handlers derive a free hierarchical code with
' Generals.GetNextCode, build a definition with it and open the matching property dialog in Add
' mode. The tree selection moves to the new code only when the dialog returns OK. Remove handlers
' open an undo group and record every affected row before deleting, then reselect the key now at
' the former position. Drag-drop copies definitions from mMaterials into mSaleEstimates under the
' active node, and every handler reports exceptions through SendMessageBox instead of rethrowing.
Imports System.Runtime.InteropServices
Imports ObvaNex.Library
Imports ObvaNex.Materials

Partial Public Class SaleInterface
    Inherits System.Windows.Forms.UserControl
#Region " Objects "
#End Region

#Region " Technical Specification "
    ''' <summary>
    ''' Under = True seeds the code as a child of the selected node (SelectedNode &amp; delimiter
    ''' &amp; "0"), while False seeds it from the selected node itself so GetNextCode gives a
    ''' following sibling. An empty collection starts from "0" whatever Under says. The code format
    ''' and auto-resize settings of the collection are passed on every call, so candidates always
    ''' follow its numbering rules.
    ''' </summary>
    Private Sub TechnicalSpecificationAdd(ByVal Under As Boolean)
        Try
            Dim Code As String = ""
            If mSaleEstimates.TechnicalSpecifications.Count = 0 Then
                Code = Generals.GetNextCode("0", mSaleEstimates.TechnicalSpecifications.CodeDelimitation, mSaleEstimates.TechnicalSpecifications.CodeFormat, mSaleEstimates.TechnicalSpecifications.AutoResizeCodeFormat, True)
            Else
                If Under Then
                    Code = Generals.GetNextCode(cvTechnicalSpecification.SelectedNode & mSaleEstimates.TechnicalSpecifications.CodeDelimitation & "0", mSaleEstimates.TechnicalSpecifications.CodeDelimitation, mSaleEstimates.TechnicalSpecifications.CodeFormat, mSaleEstimates.TechnicalSpecifications.AutoResizeCodeFormat, True)
                Else
                    Code = Generals.GetNextCode(cvTechnicalSpecification.SelectedNode, mSaleEstimates.TechnicalSpecifications.CodeDelimitation, mSaleEstimates.TechnicalSpecifications.CodeFormat, mSaleEstimates.TechnicalSpecifications.AutoResizeCodeFormat, True)
                End If
            End If

            ' GetNextCode only proposes a candidate and does not know which codes are taken, so
            ' the loop advances until IndexOf returns -1. The element therefore never reuses an
            ' existing key.
            While mSaleEstimates.TechnicalSpecifications.IndexOf(Code) >= 0
                Code = Generals.GetNextCode(Code, mSaleEstimates.TechnicalSpecifications.CodeDelimitation, mSaleEstimates.TechnicalSpecifications.CodeFormat, mSaleEstimates.TechnicalSpecifications.AutoResizeCodeFormat, True)
            End While

            Using mElement As New TechnicalSpecificationDefinition(mSaleEstimates, Code, Nothing)
                If mElement Is Nothing Then Throw New ExceptionTranslated(Translation.Message.NewNotInstanced, "mElement")

                ' Add mode with False as the folder flag. The dialog gets the new element through
                ' the frmIProperty interface before it is shown.
                Using Interface_ As New frmTechnicalSpecification(mSaleEstimates, frmIProperty.enMode.Add, False)
                    CType(Interface_, frmIProperty).SetValues(mElement, False)
                    If Interface_.ShowDialog = Windows.Forms.DialogResult.OK Then
                        ' After OK, the tree selection moves to the element's code so the view
                        ' shows the entry the dialog accepted. On Cancel the selection is left as
                        ' it was.
                        cvTechnicalSpecification.SelectedNode = mElement.Code
                    End If
                    Interface_.Close()
                End Using
            End Using
        Catch ex As Exception
            ' Any failure, including one raised inside the dialog, ends here as a critical message
            ' box. The method returns normally, with no rollback of its own.
            SendMessageBox(mSaleEstimates, MsgBoxStyle.Critical, ex)
        End Try
    End Sub
    ''' <summary>
    ''' frmDuplicate receives the existing keys and the code settings so it can offer and check a
    ''' new code. The undo group is opened only after OK and immediately before DuplicateCode, so a
    ''' cancelled dialog leaves no empty group in the undo history.
    ''' </summary>
    Private Sub mnuTechnicalSpecificationDuplicate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuTechnicalSpecificationDuplicate.Click
        Cursor = Cursors.WaitCursor
        Try
            Using frm As New frmDuplicate(mSaleEstimates.TechnicalSpecifications.Keys, cvTechnicalSpecification.SelectedNode, mSaleEstimates.TechnicalSpecifications.CodeDelimitation, mSaleEstimates.TechnicalSpecifications.CodeFormat, mSaleEstimates.TechnicalSpecifications.AutoResizeCodeFormat)
                If frm.ShowDialog = Windows.Forms.DialogResult.OK Then
                    mSaleEstimates.Undo.AddGroupe(Translator.Translate(Translation.Message.UndoDuplicate))
                    mSaleEstimates.TechnicalSpecifications.DuplicateCode(cvTechnicalSpecification.SelectedNode, frm.NewCode)
                End If
                frm.Close()
            End Using
        Catch ex As Exception
            SendMessageBox(mSaleEstimates, MsgBoxStyle.Critical, ex)
        End Try
        ' Reset after the Try block because the Catch swallows the exception, so the wait cursor
        ' is cleared on both success and failure.
        Cursor = Cursors.Default
    End Sub
    ''' <summary>
    ''' The undo group is opened before ShiftCode so every change ShiftCode makes to the codes can
    ''' be undone as one step.
    ''' </summary>
    Private Sub mnuTechnicalSpecificationShift_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuTechnicalSpecificationShift.Click
        Cursor = Cursors.WaitCursor
        Try
            mSaleEstimates.Undo.AddGroupe(Translator.Translate(Translation.Message.UndoShift))
            mSaleEstimates.TechnicalSpecifications.ShiftCode(cvTechnicalSpecification.SelectedNode)
        Catch ex As Exception
            SendMessageBox(mSaleEstimates, MsgBoxStyle.Critical, ex)
        End Try
        Cursor = Cursors.Default
    End Sub
    ''' <summary>
    ''' Index is captured before anything is removed. It is used afterwards to reselect whatever key
    ''' ends up at the same position.
    ''' </summary>
    Private Sub mnuTechnicalSpecificationRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuTechnicalSpecificationRemove.Click
        Cursor = Cursors.WaitCursor
        Try
            If MsgBox(Translator.Translate(Translation.Message.RemoveSelectionQ), MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                Dim Index As Integer = mSaleEstimates.TechnicalSpecifications.IndexOf(cvTechnicalSpecification.SelectedNode)
                Dim Keys() As String = Nothing

                ' MakeListRemove fills Keys by reference and returns the list actually passed to
                ' Remove. Keys drives the undo recording, and l drives the deletion.
                Dim l As List(Of String) = MakeListRemove(cvTechnicalSpecification.GetControlToView, Keys)

                mSaleEstimates.Undo.AddGroupe(Translator.Translate(Translation.Message.UndoRemove))
                For iRow As Integer = 0 To Keys.Length - 1
                    ' Link rows that tie estimated specifications to this technical specification
                    ' are recorded first, with both table names and both keys. Undo can then
                    ' restore them alongside the specification row.
                    Dim Links() As String = mSaleEstimates.EstimatedSpecifications.sDataTechnicalSpecificationsLink.Keys2(Keys(iRow))
                    If Links IsNot Nothing AndAlso Links.Length > 0 Then
                        For iRowLink As Integer = 0 To Links.Length - 1
                            Dim Row As Row = mSaleEstimates.EstimatedSpecifications.sDataTechnicalSpecificationsLink(Links(iRowLink), Keys(iRow))
                            mSaleEstimates.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Remove, TableOfSaleEstimates.Name.EstimatedSpecifications, TableOfSaleEstimates.Name.TechnicalSpecifications, Links(iRowLink), Keys(iRow), "", Row))
                        Next
                    End If

                    ' The specification's own row is read and stored before Remove runs, because
                    ' after removal its data could no longer be fetched.
                    Dim r As Row = mSaleEstimates.TechnicalSpecifications.sData(Keys(iRow))
                    mSaleEstimates.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Remove, TableOfSaleEstimates.Name.TechnicalSpecifications, Keys(iRow), r))
                Next
                mSaleEstimates.TechnicalSpecifications.Remove(l.ToArray)

                ' Keys is reused to hold the remaining keys. Index is clamped to the last one. For
                ' example, selecting the fifth of five keys (Index 4) and removing two leaves
                ' three keys, so Index becomes 2.
                Keys = mSaleEstimates.TechnicalSpecifications.Keys

                If Keys IsNot Nothing AndAlso Keys.Length > 0 Then
                    If Index > Keys.Length - 1 Then Index = Keys.Length - 1
                    ' When the key at that position is already the selected one, the change
                    ' handler is called directly so dependent views still refresh. Otherwise
                    ' assigning SelectedNode moves the selection.
                    If cvTechnicalSpecification.SelectedNode = Keys(Index) Then
                        cvTechnicalSpecification.OnSelectedNode_Changed(cvTechnicalSpecification.SelectedNode)
                    Else
                        cvTechnicalSpecification.SelectedNode = Keys(Index)
                    End If
                Else
                    ' With no keys left, the handler is still raised so views bound to the
                    ' selection are refreshed after the deletion.
                    cvTechnicalSpecification.OnSelectedNode_Changed(cvTechnicalSpecification.SelectedNode)
                End If
            End If
        Catch ex As Exception
            SendMessageBox(mSaleEstimates, MsgBoxStyle.Critical, ex)
        End Try
        Cursor = Cursors.Default
    End Sub
    ''' <summary>
    ''' Each selection menu entry only forwards to the shared button handler, so menu and toolbar
    ''' behave the same.
    ''' </summary>
    Private Sub mnuTechnicalSpecificationSelectAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuTechnicalSpecificationSelectAll.Click
        btSelectAll_Click(sender, e)
    End Sub
    Private Sub mnuTechnicalSpecificationSelectByParameters_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuTechnicalSpecificationSelectByParameters.Click
        btSelectByParameters_Click(sender, e)
    End Sub
    Private Sub mnuTechnicalSpecificationUnselectall_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuTechnicalSpecificationUnselectall.Click
        btUnselectAll_Click(sender, e)
    End Sub
    Private Sub mnuTechnicalSpecificationUnselectByParameters_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuTechnicalSpecificationUnselectByParameters.Click
        btUnselectByParameters_Click(sender, e)
    End Sub
    ''' <summary>
    ''' Returns silently when Code is not in the collection. The folder flag of the element decides
    ''' which variant of the dialog is built.
    ''' </summary>
    Public Sub ShowTechnicalSpecification(ByVal Code As String, ByVal FindIfInSelection As Boolean)
        Try
            Using mElement As TechnicalSpecificationDefinition = mSaleEstimates.TechnicalSpecifications(Code)
                If mElement Is Nothing Then Exit Sub

                Using Interface_ As New frmTechnicalSpecification(mSaleEstimates, frmIProperty.enMode.Modify, mElement.IsFolder)
                    Interface_.Text &= " - " & Translator.Translate(Translation.Message.TechnicalSpecification)
                    ' Multi-edit applies only when FindIfInSelection is True and at least one node
                    ' is selected. For example, three selected nodes give a title ending in "
                    ' (3)", SetValues receives True and the dialog's option panel is shown.
                    ' Otherwise the dialog edits this one element.
                    If FindIfInSelection Then
                        If cvTechnicalSpecification.Selections.Count > 0 Then
                            Interface_.Text &= " (" & cvTechnicalSpecification.Selections.Count & ")"
                            CType(Interface_, frmIProperty).SetValues(mElement, True)
                            Interface_.ShowOption()
                        Else
                            CType(Interface_, frmIProperty).SetValues(mElement, False)
                        End If
                    Else
                        CType(Interface_, frmIProperty).SetValues(mElement, False)
                    End If
                    ' After OK, the tree's own change handler is called on the current selection
                    ' to redisplay the edited data.
                    If Interface_.ShowDialog = Windows.Forms.DialogResult.OK Then
                        cvTechnicalSpecification.OnSelectedNode_Changed(cvTechnicalSpecification.SelectedNode)
                    End If
                    Interface_.Close()
                End Using
            End Using

            ' The estimated specifications view is refreshed whether the dialog was accepted or
            ' cancelled. It is skipped only by the early Exit Sub when the code is unknown.
            cvEstimatedSpecs.OnSelectedNode_Changed(cvEstimatedSpecs.SelectedNode)
        Catch ex As Exception
            SendMessageBox(mSaleEstimates, MsgBoxStyle.Critical, ex)
        End Try
    End Sub
    ''' <summary>
    ''' A drop is accepted only when Copy is allowed and the payload's Source string matches the one
    ''' DragEnter tests, built from the materials major version. Everything added by one drop goes
    ''' into a single "add" undo group.
    ''' </summary>
    Private Sub cvTechnicalSpecification_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles cvTechnicalSpecification.DragDrop
        Dim DragAndDrop As New DragAndDrop(e.Data)
        Cursor = Cursors.WaitCursor
        If DragAndDrop IsNot Nothing AndAlso _
            e.AllowedEffect = DragDropEffects.Copy AndAlso _
            DragAndDrop.Source = mMaterials.Version.Major & "-Materials.TechnicalSpecification" Then

            mSaleEstimates.Undo.AddGroupe(Translator.Translate(Translation.Message.UndoAdd))
            Using Progress As New Progress2(Translator.Translate(Translation.Message.WaitPleaseProcessing), True)
                Try
                    ' No multi-selection in the payload means only SelectedNode is copied, and
                    ' folders are not excluded on this path.
                    If DragAndDrop.SelectionsKey.Length = 0 Then
                        Using element As ObvaNex.Materials.TechnicalSpecificationDefinition = mMaterials.TechnicalSpecifications(DragAndDrop.SelectedNode)
                            Dim Code As String = cvTechnicalSpecification.ActifNode
                            ' Under an active node, the new code is the active node, the
                            ' sale-estimate delimiter and the end part of the material code. The
                            ' material delimiter is used to cut the source code. MakeFormatCode
                            ' then shapes it against the existing data, and GetNextCode bumps it
                            ' until it is free.
                            If Code.Length > 0 Then
                                Code &= mSaleEstimates.TechnicalSpecifications.CodeDelimitation & Generals.GetEndCode(DragAndDrop.SelectedNode, mMaterials.TechnicalSpecifications.CodeDelimitation)
                                Code = Generals.MakeFormatCode(Code, mSaleEstimates.TechnicalSpecifications.sData)

                                Dim Keys() As String = mSaleEstimates.TechnicalSpecifications.Keys
                                If Keys IsNot Nothing AndAlso Keys.Length > 0 Then
                                    While Array.IndexOf(Keys, Code) > -1
                                        Code = Generals.GetNextCode(Code, mSaleEstimates.TechnicalSpecifications.CodeDelimitation, mSaleEstimates.TechnicalSpecifications.CodeFormat, mSaleEstimates.TechnicalSpecifications.AutoResizeCodeFormat, True)
                                    End While
                                End If
                                mSaleEstimates.TechnicalSpecifications.Add(Code, element)
                            Else
                                ' With no active node, this overload receives no code, so choosing
                                ' the code is left to the collection.
                                mSaleEstimates.TechnicalSpecifications.Add(True, element)
                            End If
                        End Using
                    Else
                        Dim Parent As String = cvTechnicalSpecification.ActifNode

                        ' The progress window counts the selected keys. Index is updated after
                        ' each item, and Cancelled is checked between items, so a cancel stops
                        ' before the next element while keeping those already added.
                        Progress.Index = 0
                        Progress.Count = DragAndDrop.SelectionsKey.Length
                        Progress.Show()

                        If Parent.Length > 0 Then
                            For iRow As Integer = 0 To DragAndDrop.SelectionsKey.Length - 1
                                Using SelectedElement As ObvaNex.Materials.TechnicalSpecificationDefinition = mMaterials.TechnicalSpecifications(DragAndDrop.SelectionsKey(iRow))
                                    ' Folders in a multi-selection are skipped, and only leaf
                                    ' definitions are copied.
                                    If Not SelectedElement.IsFolder Then
                                        Dim Code As String = Parent & mSaleEstimates.TechnicalSpecifications.CodeDelimitation & Generals.GetEndCode(DragAndDrop.SelectionsKey(iRow), mMaterials.TechnicalSpecifications.CodeDelimitation)
                                        Code = Generals.MakeFormatCode(Code, mSaleEstimates.TechnicalSpecifications.sData)

                                        ' Keys is re-read for every item, so codes added earlier
                                        ' in the same drop also count as taken.
                                        Dim Keys() As String = mSaleEstimates.TechnicalSpecifications.Keys
                                        If Keys IsNot Nothing AndAlso Keys.Length > 0 Then
                                            While Array.IndexOf(Keys, Code) > -1
                                                Code = Generals.GetNextCode(Code, mSaleEstimates.TechnicalSpecifications.CodeDelimitation, mSaleEstimates.TechnicalSpecifications.CodeFormat, mSaleEstimates.TechnicalSpecifications.AutoResizeCodeFormat, True)
                                            End While
                                        End If
                                        mSaleEstimates.TechnicalSpecifications.Add(False, Code, SelectedElement)
                                    End If
                                End Using

                                If Progress.Cancelled Then Exit For
                                Progress.Index = iRow
                            Next
                        Else
                            ' Without an active node, each leaf is added through the overload that
                            ' takes no code, so no code is derived here.
                            For iRow As Integer = 0 To DragAndDrop.SelectionsKey.Length - 1
                                Using SelectedElement As ObvaNex.Materials.TechnicalSpecificationDefinition = mMaterials.TechnicalSpecifications(DragAndDrop.SelectionsKey(iRow))
                                    If Not SelectedElement.IsFolder Then
                                        mSaleEstimates.TechnicalSpecifications.Add(False, SelectedElement)
                                    End If
                                End Using

                                If Progress.Cancelled Then Exit For
                                Progress.Index = iRow
                            Next
                        End If
                    End If

                    ' The view is rebuilt once after all additions rather than per item, then the
                    ' selection handler is raised to show the new content.
                    mSaleEstimates.TechnicalSpecifications.RefreshControlView()
                    cvTechnicalSpecification.OnSelectedNode_Changed(cvTechnicalSpecification.SelectedNode)
                Catch ex As Exception
                    ' Failures in a drop are shown as exclamations rather than critical errors.
                    ' Items added before the failure remain in the collection.
                    SendMessageBox(mSaleEstimates, MsgBoxStyle.Exclamation, ex)
                End Try
            End Using
        End If
        ' Restored even when the drop was rejected by the source test, because it sits outside the
        ' If block.
        Cursor = Cursors.Default
    End Sub
    ''' <summary>
    ''' Only the matching materials source gets the Copy effect. Any other payload keeps the effect
    ''' it arrived with.
    ''' </summary>
    Private Sub cvTechnicalSpecification_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles cvTechnicalSpecification.DragEnter
        Dim DragAndDrop As New DragAndDrop(e.Data)
        If DragAndDrop.Source = mMaterials.Version.Major & "-Materials.TechnicalSpecification" Then
            e.Effect = DragDropEffects.Copy
        End If
    End Sub
#End Region

#Region " Dimension "
    Private Sub mnuDimensionCloseMenu_Click(sender As Object, e As EventArgs) Handles mnuDimensionCloseMenu.Click
    End Sub
    ''' <summary>
    ''' Modify and gravity modify both open ShowDimension on the selected node, differing only in
    ''' the Boolean passed.
    ''' </summary>
    Private Sub mnuDimensionModify_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDimensionModify.Click
        Cursor = Cursors.WaitCursor
        ShowDimension(cvDimensions.SelectedNode, True)
        Cursor = Cursors.Default
    End Sub
    Private Sub mnuDimensionModifyGravity_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDimensionModifyGravity.Click
        Cursor = Cursors.WaitCursor
        ShowDimension(cvDimensions.SelectedNode, False)
        Cursor = Cursors.Default
    End Sub
    ''' <summary>
    ''' The dimension code is the first segment of the selected node, and the loop bumps it until
    ''' free. For example, a selected unit "03.02" with delimiter "." gives "03", which already
    ''' exists, so GetNextCode moves on. The unit code starts from the literal "§AAA" and is bumped
    ''' with "." and "####" until GetCodeOfUnit returns an empty string, meaning no unit uses it
    ''' yet.
    ''' </summary>
    Private Sub mnuDimensionAddDim_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDimensionAddDim.Click
        Cursor = Cursors.WaitCursor
        Try
            Dim Code As String = Split(cvDimensions.SelectedNode, mSaleEstimates.Dimensions.CodeDelimitation)(0)
            While mSaleEstimates.Dimensions.IndexOf(Code) >= 0
                Code = Generals.GetNextCode(Code, mSaleEstimates.Dimensions.CodeDelimitation, mSaleEstimates.Dimensions.CodeFormat, mSaleEstimates.Dimensions.AutoResizeCodeFormat, True)
            End While
            Dim CodeUnit As String = "§AAA"
            While Len(mSaleEstimates.Dimensions.GetCodeOfUnit(CodeUnit)) > 0
                CodeUnit = Generals.GetNextCode(CodeUnit, ".", "####", False, True)
            End While
            Using mElement As New DimensionDefinition(mSaleEstimates, Code, "", CodeUnit)
                If mElement Is Nothing Then Throw New ExceptionTranslated(Translation.Message.NewNotInstanced, "mElement")

                Using Interface_ As New frmDimension(mSaleEstimates, frmIProperty.enMode.Add)
                    CType(Interface_, frmIProperty).SetValues(mElement, False)
                    If Interface_.ShowDialog = Windows.Forms.DialogResult.OK Then
                        cvDimensions.SelectedNode = mElement.Code
                    End If
                    Interface_.Close()
                End Using
            End Using
        Catch ex As Exception
            SendMessageBox(mSaleEstimates, MsgBoxStyle.Critical, ex)
        End Try
        Cursor = Cursors.Default
    End Sub
    ''' <summary>
    ''' ParentDim is looked up with the full selected code, and only its Arround value is passed to
    ''' the new unit. The unit code is a child of the selected dimension. For example, "03.02" with
    ''' delimiter "." seeds "03.0", which GetNextCode advances until it is unused.
    ''' </summary>
    Private Sub mnuDimensionAddUnit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDimensionAddUnit.Click
        Cursor = Cursors.WaitCursor
        Try
            Dim ParentDim As DimensionDefinition = mSaleEstimates.Dimensions(cvDimensions.SelectedNode)

            Dim Code As String = Split(cvDimensions.SelectedNode, mSaleEstimates.Dimensions.CodeDelimitation)(0) & _
                mSaleEstimates.Dimensions.CodeDelimitation & "0"

            While mSaleEstimates.Dimensions.IndexOf(Code) >= 0
                Code = Generals.GetNextCode(Code, mSaleEstimates.Dimensions.CodeDelimitation, mSaleEstimates.Dimensions.CodeFormat, mSaleEstimates.Dimensions.AutoResizeCodeFormat, True)
            End While

            Using mElement As New UnitDefinition(mSaleEstimates, Code, "", "", ParentDim.Arround)
                If mElement Is Nothing Then Throw New ExceptionTranslated(Translation.Message.NewNotInstanced, "mElement")

                Using Interface_ As New frmUnit(mSaleEstimates, frmIProperty.enMode.Add)
                    CType(Interface_, frmIProperty).SetValues(mElement, False)
                    If Interface_.ShowDialog = Windows.Forms.DialogResult.OK Then
                        cvDimensions.SelectedNode = mElement.Code
                    End If
                    Interface_.Close()
                End Using
            End Using
        Catch ex As Exception
            SendMessageBox(mSaleEstimates, MsgBoxStyle.Critical, ex)
        End Try
        Cursor = Cursors.Default
    End Sub
    ''' <summary>
    ''' Index is kept for reselection, and MakeListRemove splits the selection into Keys for undo
    ''' and l for the deletion, as in the technical specification removal.
    ''' </summary>
    Private Sub mnuDimensionRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDimensionRemove.Click
        Cursor = Cursors.WaitCursor
        Try
            If MsgBox(Translator.Translate(Translation.Message.RemoveSelectionQ), MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                Dim Index As Integer = mSaleEstimates.Dimensions.IndexOf(cvDimensions.SelectedNode)
                Dim Keys() As String = Nothing
                Dim l As List(Of String) = MakeListRemove(cvDimensions.GetControlToView, Keys)

                mSaleEstimates.Undo.AddGroupe(Translator.Translate(Translation.Message.UndoRemove))
                For iRow As Integer = 0 To Keys.Length - 1
                    Dim r As Row
                    Dim UsedKeys() As String

                    ' Rows in EstimatedSpecifications, Articles and Quantitative whose Unit column
                    ' equals the removed key are stored as Update undo rows, not Remove. They stay
                    ' in their tables, and undo restores their previous content. Each filter is
                    ' disposed as soon as GetKeys has returned.
                    Using f As New FiltersDefinition(mSaleEstimates.EstimatedSpecifications.GetColumns)
                        f.Add("Unit", Keys(iRow))
                        UsedKeys = mSaleEstimates.EstimatedSpecifications.GetKeys(f)
                    End Using
                    If UsedKeys IsNot Nothing AndAlso UsedKeys.Length > 0 Then
                        For iRow2 As Integer = 0 To UsedKeys.Length - 1
                            r = mSaleEstimates.EstimatedSpecifications.sData(UsedKeys(iRow2))
                            mSaleEstimates.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Update, TableOfSaleEstimates.Name.EstimatedSpecifications, UsedKeys(iRow2), r))
                        Next
                    End If

                    Using f As New FiltersDefinition(mSaleEstimates.Articles.GetColumns)
                        f.Add("Unit", Keys(iRow))
                        UsedKeys = mSaleEstimates.Articles.GetKeys(f)
                    End Using
                    If UsedKeys IsNot Nothing AndAlso UsedKeys.Length > 0 Then
                        For iRow2 As Integer = 0 To UsedKeys.Length - 1
                            r = mSaleEstimates.Articles.sData(UsedKeys(iRow2))
                            mSaleEstimates.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Update, TableOfSaleEstimates.Name.Articles, UsedKeys(iRow2), r))
                        Next
                    End If

                    Using f As New FiltersDefinition(mSaleEstimates.Quantitative.GetColumns)
                        f.Add("Unit", Keys(iRow))
                        UsedKeys = mSaleEstimates.Quantitative.GetKeys(f)
                    End Using
                    If UsedKeys IsNot Nothing AndAlso UsedKeys.Length > 0 Then
                        For iRow2 As Integer = 0 To UsedKeys.Length - 1
                            r = mSaleEstimates.Quantitative.sData(UsedKeys(iRow2))
                            mSaleEstimates.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Update, TableOfSaleEstimates.Name.Quantitative, UsedKeys(iRow2), r))
                        Next
                    End If

                    ' The dimension row itself is stored as a Remove entry after its dependants,
                    ' all inside the same undo group.
                    r = mSaleEstimates.Dimensions.sData(Keys(iRow))
                    mSaleEstimates.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Remove, TableOfSaleEstimates.Name.Dimensions, Keys(iRow), r))
                Next

                ' Deletion happens only after all undo rows are recorded. Reselection then clamps
                ' Index to the remaining keys and refreshes the view exactly as in the technical
                ' specification removal.
                mSaleEstimates.Dimensions.Remove(l.ToArray)

                Keys = mSaleEstimates.Dimensions.Keys

                If Keys IsNot Nothing AndAlso Keys.Length > 0 Then
                    If Index > Keys.Length - 1 Then Index = Keys.Length - 1
                    If cvDimensions.SelectedNode = Keys(Index) Then
                        cvDimensions.OnSelectedNode_Changed(cvDimensions.SelectedNode)
                    Else
                        cvDimensions.SelectedNode = Keys(Index)
                    End If
                Else
                    cvDimensions.OnSelectedNode_Changed(cvDimensions.SelectedNode)
                End If
            End If
        Catch ex As Exception
            SendMessageBox(mSaleEstimates, MsgBoxStyle.Critical, ex)
        End Try
        Cursor = Cursors.Default
    End Sub
    ''' <summary>
    ''' Forwards to the shared select-all button handler.
    ''' </summary>
    Private Sub mnuDimensionSelectAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDimensionSelectAll.Click
        btSelectAll_Click(sender, e)
    End Sub
#End Region
End Class
