' Provides the quantity and location menus of the sale interface, where the user creates,
' duplicates, shifts, removes and edits tree entries. It also holds a shared routine that opens a
' typed parameter dialog to select or unselect tree items by parameter. Each menu handler shows a
' wait cursor, hands the work to a method here or to the mSaleEstimates collections, then restores
' the default cursor. Changes to structure open an undo group before any data changes, and
' removals first record every deleted row, including linked estimated-specification rows, as undo
' rows. After an edit the other tree views get OnSelectedNode_Changed so their displays follow,
' and errors are caught and shown through GeneralsMat.SendMessageBox.
Imports ObvaNex
Imports ObvaNex.Library

Partial Public Class SaleInterface
    Inherits System.Windows.Forms.UserControl
    Implements SaleInterface._SaleInterface

    ''' <summary>
    ''' Shared, so the estimates object and the details holder are passed in; InSelection chooses
    ''' selecting (True) or unselecting (False). Two guards run before anything opens, and the early
    ''' exits skip the OnSelections_Changed call at the end.
    ''' </summary>
    Public Shared Sub ShowSelectionByParameters(ByRef mSaleEstimates As SaleEstimates_Class, ByRef gdDetails As GeneralitiesDetail, ByVal InSelection As Boolean)
        If InSelection Then
            ' Selecting is refused when every item is already selected, for example 10 selections
            ' out of 10 data items.
            If gdDetails.TreeUserParameters.Selections.Count = gdDetails.TreeUserParameters.Data.Count Then
                GeneralsMat.SendMessageBox(mSaleEstimates, MsgBoxStyle.Information, ObvaNex.Library.Translation.Message.mlngZoneDeSelectionPleine)
                Exit Sub
            End If
        ElseIf gdDetails.TreeUserParameters.Selections.Count = 0 Then
            ' Unselecting is refused when nothing is selected, since there would be nothing to
            ' remove.
            GeneralsMat.SendMessageBox(mSaleEstimates, MsgBoxStyle.Information, ObvaNex.Library.Translation.Message.mlngZoneDeSelectionVide)
            Exit Sub
        End If
        ' A failure anywhere inside, including an unknown parameter or type, is shown as an
        ' exclamation message and skips the tree refresh, but OnSelections_Changed still runs
        ' afterwards.
        Try
            ' The parameter is taken from the tree's selected node, and the Using block disposes
            ' it once the dialog is done.
            Using Parameter As IUserParameter = mSaleEstimates.UserParameters.Item(gdDetails.TreeUserParameters.SelectedNode)
                If Parameter Is Nothing Then Throw New ExceptionTranslated(Translation.Message.mlngParamètreInconnu, "mElement")
                ' Declared as Object because the six dialog classes differ, so Text, SetValues,
                ' ShowOption, ShowDialog, Close and Dispose below are resolved by late binding at
                ' run time.
                Dim frm As Object = Nothing
                ' Blank mode serves selection and Unselection mode serves unselection; each dialog
                ' receives the same mode and False as its third constructor argument.
                Dim Mode As ObvaNex.Library.frmIProperty.enMode = If(InSelection, ObvaNex.Library.frmIProperty.enMode.Blank, ObvaNex.Library.frmIProperty.enMode.Unselection)
                ' Each type of parameter has its own dialog, as in UserParameters.ShowUserParameter.
                Select Case Parameter.TypeValue
                    Case TreeViewParameters.FIELD_TYPE.Text : frm = New frmPUText(mSaleEstimates, Mode, False)
                    Case TreeViewParameters.FIELD_TYPE.Bool : frm = New frmPUYesNo(mSaleEstimates, Mode, False)
                    Case TreeViewParameters.FIELD_TYPE.Integer : frm = New frmPUInteger(mSaleEstimates, Mode, False)
                    Case TreeViewParameters.FIELD_TYPE.Dbl : frm = New frmPUDouble(mSaleEstimates, Mode, False)
                    Case TreeViewParameters.FIELD_TYPE.List : frm = New frmPUList(mSaleEstimates, Mode, False)
                    Case TreeViewParameters.FIELD_TYPE.Dat : frm = New frmPUDate(mSaleEstimates, Mode, False)
                    ' An unrecognised TypeValue throws before any dialog is built, so the cleanup
                    ' code never meets a frm that is still Nothing.
                    Case Else
                        Throw New ExceptionTranslated(Translation.Message.mlngTypeInconnu, "TypeValue=" & Parameter.TypeValue)
                End Select
                ' The title gets a suffix that tells the user whether the dialog will select or
                ' unselect.
                If InSelection Then
                    frm.Text &= " - " & GeneralsMat.Translator.Translate(ObvaNex.Library.Translation.Message.mlngSelectionParParametres)
                Else
                    frm.Text &= " - " & GeneralsMat.Translator.Translate(ObvaNex.Library.Translation.Message.mlngDeselectionParParametres)
                End If
                ' The inner Try closes and disposes the dialog before the exception goes on to the
                ' outer handler, so a failing dialog is not left open.
                Try
                    ' SetValues is called with True, as ShowQuantity does when items are selected,
                    ' and then the check boxes and options are shown before the modal display.
                    frm.SetValues(Parameter, True)
                    frm.SetCheckedBoxShow()
                    frm.ShowOption()
                    ' Whatever the dialog returns, the dialog is closed and the tree is refreshed
                    ' below.
                    If frm.ShowDialog = Windows.Forms.DialogResult.OK Then

                    End If
                Catch exc As Exception
                    frm.Close()
                    frm.Dispose()
                    Throw exc
                End Try
                ' Normal path: the dialog is closed and disposed here, because the Using above
                ' only covers the parameter.
                frm.Close()
                frm.Dispose()
                frm = Nothing
            End Using
            ' Refresh runs only when the dialog path finished without an exception.
            gdDetails.TreeUserParameters.Refresh()
        Catch exc As Exception
            GeneralsMat.SendMessageBox(mSaleEstimates, MsgBoxStyle.Exclamation, exc)
        End Try
        ' Raised on both the success and the error path, so listeners see the selection state
        ' after the dialog, whatever it is.
        gdDetails.TreeUserParameters.OnSelections_Changed()
    End Sub

    Private Sub mnuQuantitativeCloseMenu_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuQuantitativeCloseMenu.Click
    End Sub

    ''' <summary>
    ''' True lets ShowQuantity switch to multi-item editing when the tree has selections;
    ''' ShowQuantity catches its own errors, so the cursor reset always runs.
    ''' </summary>
    Private Sub mnuQuantitativeModify_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuQuantitativeModify.Click
        Me.Cursor = Cursors.WaitCursor
        ShowQuantity(cvQuantitative.SelectedNode, True)
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' False makes ShowQuantity edit only the focused code and ignore any selections.
    ''' </summary>
    Private Sub mnuQuantitativeModifyGravity_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuQuantitativeModifyGravity.Click
        Me.Cursor = Cursors.WaitCursor
        ShowQuantity(cvQuantitative.SelectedNode, False)
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' False here and True in the Under handler decide how QuantitativeAdd picks the parent code.
    ''' </summary>
    Private Sub mnuQuantitativeAddBottom_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuQuantitativeAddBottom.Click
        Me.Cursor = Cursors.WaitCursor
        QuantitativeAdd(False)
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub mnuQuantitativeAddUnder_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuQuantitativeAddUnder.Click
        Me.Cursor = Cursors.WaitCursor
        QuantitativeAdd(True)
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Works out a parent code and asks the quantitative collection to create an entry under it,
    ''' then moves the tree to the new code.
    ''' </summary>
    Private Sub QuantitativeAdd(ByVal Under As Boolean)
        Try
            Dim ParentNode As String = ""
            ' With an empty collection ParentNode stays empty and the selected node is not read,
            ' so the first entry is created with no parent.
            If mSaleEstimates.Quantitative.Count > 0 Then
                If Under Then
                    ParentNode = cvQuantitative.SelectedNode
                Else
                    ' Otherwise the parent comes from the selected code through
                    ' Generals.GetParentCode, using the collection's own CodeDelimitation.
                    ParentNode = Generals.GetParentCode(cvQuantitative.SelectedNode, mSaleEstimates.Quantitative.CodeDelimitation)
                End If
            End If
            Dim NewCode As String = mSaleEstimates.Quantitative.ShowCreateQuantity(ParentNode)
            ' An empty returned code leaves the tree selection unchanged; any other value becomes
            ' the selected node.
            If NewCode.Length > 0 Then
                cvQuantitative.SelectedNode = NewCode
            End If
        Catch exc As Exception
            GeneralsMat.SendMessageBox(mSaleEstimates, MsgBoxStyle.Critical, exc)
        End Try

    End Sub

    ''' <summary>
    ''' The duplicate dialog receives the quantitative collection's existing keys, the source code
    ''' and its code delimiter, format and auto-resize setting.
    ''' </summary>
    Private Sub mnuQuantitativeDuplicate_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuQuantitativeDuplicate.Click
        Me.Cursor = Cursors.WaitCursor
        Try
            Using frm As New frmDuplicate(mSaleEstimates.Quantitative.Keys, cvQuantitative.SelectedNode, mSaleEstimates.Quantitative.CodeDelimitation, mSaleEstimates.Quantitative.CodeFormat, mSaleEstimates.Quantitative.AutoResizeCodeFormat)
                If frm.ShowDialog = Windows.Forms.DialogResult.OK Then
                    ' The undo group is opened only after OK, so a cancelled dialog leaves no
                    ' empty group, and it is opened before DuplicateCode changes the data.
                    mSaleEstimates.Undo.AddGroupe(GeneralsMat.Translator.Translate(ObvaNex.Library.Translation.Message.mlngDupliquerQuantitatif))
                    mSaleEstimates.Quantitative.DuplicateCode(cvQuantitative.SelectedNode, frm.NewCode)
                End If
                ' The dialog is closed explicitly, while the Using block handles disposal.
                frm.Close()
            End Using
        Catch exc As Exception
            GeneralsMat.SendMessageBox(mSaleEstimates, MsgBoxStyle.Critical, exc)
        End Try
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Shifts the selected quantity code with no confirmation; the undo group is opened before
    ''' ShiftCode changes anything.
    ''' </summary>
    Private Sub mnuQuantitativeShift_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuQuantitativeShift.Click
        Me.Cursor = Cursors.WaitCursor
        Try
            mSaleEstimates.Undo.AddGroupe(GeneralsMat.Translator.Translate(ObvaNex.Library.Translation.Message.mlngDécalerQuantitatif))
            mSaleEstimates.Quantitative.ShiftCode(cvQuantitative.SelectedNode)
        Catch exc As Exception
            GeneralsMat.SendMessageBox(mSaleEstimates, MsgBoxStyle.Critical, exc)
        End Try
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Confirms, records undo rows for every code to delete, removes the codes, then picks a new
    ''' selection by position. Example: keys A,B,C,D with C selected (index 2); removing C and D
    ''' leaves A,B, the index is clamped to 1 and B is selected.
    ''' </summary>
    Private Sub mnuQuantitativeRemove_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuQuantitativeRemove.Click
        Me.Cursor = Cursors.WaitCursor
        Try
            If MsgBox(GeneralsMat.Translator.Translate(ObvaNex.Library.Translation.Message.mlngContinuerSuppressionDialog), MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                ' The index is taken before removal so the new selection can stay close to where
                ' the removed node was.
                Dim mIndexOfNode As Integer = mSaleEstimates.Quantitative.IndexOf(cvQuantitative.SelectedNode)
                Dim CodesToRemove() As String = Nothing
                ' CodesToRemove starts as Nothing and is read after this call, so MakeListRemove
                ' must assign it; the returned list is what is actually removed.
                Dim Code As List(Of String) = MakeListRemove(cvQuantitative.GetControlToView, CodesToRemove)
                Dim r As Row
                mSaleEstimates.Undo.AddGroupe(GeneralsMat.Translator.Translate(ObvaNex.Library.Translation.Message.mlngSupprimerQuantitatif))
                For i As Integer = 0 To CodesToRemove.Length - 1
                    ' Keys2 returns the link keys that mention this quantity code; each link row
                    ' is keyed with the quantity code in the middle position.
                    Dim Keys As KeyDefinition2() = mSaleEstimates.EstimatedSpecifications.sDataQuantitativeLink.Keys2(CodesToRemove(i))
                    If Keys IsNot Nothing AndAlso Keys.Length > 0 Then
                        For x As Integer = 0 To Keys.Length - 1
                            r = mSaleEstimates.EstimatedSpecifications.sDataQuantitativeLink.Rows(Keys(x).Code, CodesToRemove(i), Keys(x).Code2)
                            ' Link rows are recorded as undo rows before the quantity row and
                            ' before Remove runs, so the Row objects are captured while the data
                            ' still holds them.
                            mSaleEstimates.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Remove, TableOfSaleEstimates.Name.EstimatedSpecifications, TableOfSaleEstimates.Name.Quantitative, Keys(x).Code, CodesToRemove(i), Keys(x).Code2, r))
                        Next
                    End If
                    ' The quantity's own row is then recorded under the Quantitative table name.
                    r = mSaleEstimates.Quantitative.sData.Rows(CodesToRemove(i))
                    mSaleEstimates.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Remove, TableOfSaleEstimates.Name.Quantitative, CodesToRemove(i), r))
                Next
                mSaleEstimates.Quantitative.Remove(Code.ToArray)
                Dim NewKeys() As String = mSaleEstimates.Quantitative.Keys
                If NewKeys IsNot Nothing AndAlso NewKeys.Length > 0 Then
                    ' Clamps the old index when the removal shortened the list past it.
                    If mIndexOfNode > NewKeys.Length - 1 Then mIndexOfNode = NewKeys.Length - 1
                    ' When the node at that index is already selected, assigning it again would
                    ' not change the value, so the change handler is raised directly to refresh
                    ' the views.
                    If cvQuantitative.SelectedNode = NewKeys(mIndexOfNode) Then
                        cvQuantitative.OnSelectedNode_Changed(cvQuantitative.SelectedNode)
                    Else
                        cvQuantitative.SelectedNode = NewKeys(mIndexOfNode)
                    End If
                Else
                    ' Empty collection: the handler is still raised with the old selected node so
                    ' the views can clear themselves.
                    cvQuantitative.OnSelectedNode_Changed(cvQuantitative.SelectedNode)
                End If
            End If
        Catch exc As Exception
            GeneralsMat.SendMessageBox(mSaleEstimates, MsgBoxStyle.Critical, exc)
        End Try
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' The select and unselect menu entries reuse the matching button handlers with the same sender
    ''' and arguments.
    ''' </summary>
    Private Sub mnuQuantitativeSelectAll_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuQuantitativeSelectAll.Click
        btSelectAll_Click(sender, e)
    End Sub

    Private Sub mnuQuantitativeSelectByParameters_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuQuantitativeSelectByParameters.Click
        btSelectByParameters_Click(sender, e)
    End Sub

    Private Sub mnuQuantitativeUnselectAll_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuQuantitativeUnselectAll.Click
        btUnselectAll_Click(sender, e)
    End Sub

    Private Sub mnuQuantitativeUnselectByParameters_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuQuantitativeUnselectByParameters.Click
        btUnselectByParameters_Click(sender, e)
    End Sub


    ''' <summary>
    ''' Always edits the single code (FindIfInSelection False) and passes IsUpdated by reference so
    ''' the caller learns whether the dialog was confirmed.
    ''' </summary>
    Private Sub dShowQuantity(ByVal Code As String, ByRef IsUpdated As Boolean)
        ShowQuantity(Code, False, IsUpdated)
    End Sub

    ''' <summary>
    ''' Opens the quantity dialog in Modify mode. With FindIfInSelection and, say, 3 selections, the
    ''' title ends in " (3)" and SetValues gets True for multi-item editing; otherwise only the one
    ''' quantity is loaded.
    ''' </summary>
    Public Sub ShowQuantity(ByVal Code As String, ByVal FindIfInSelection As Boolean, Optional ByRef IsUpdated As Boolean = False) Implements _SaleInterface.ShowQuantity
        Try
            Using Quantity As QuantityDefinition = mSaleEstimates.Quantitative.Item(Code)
                ' An unknown code exits at once, which also skips the refresh of the other views
                ' below.
                If Quantity Is Nothing Then Exit Sub
                ' The dialog is built with the quantity's IsFolder flag.
                Using frm As New frmQuantity(mSaleEstimates, frmIProperty.enMode.Modify, Quantity.IsFolder)
                    frm.Text &= " - " & GeneralsMat.Translator.Translate(ObvaNex.Library.Translation.Message.mlngModifier)
                    If FindIfInSelection Then
                        If cvQuantitative.Selections.Count > 0 Then
                            frm.Text &= " (" & cvQuantitative.Selections.Count & ")"
                            frm.SetValues(Quantity, True)
                            frm.ShowOption()
                        Else
                            frm.SetValues(Quantity)
                        End If
                    Else
                        frm.SetValues(Quantity)
                    End If
                    If frm.ShowDialog = Windows.Forms.DialogResult.OK Then
                        ' IsUpdated is only ever set to True here and never reset, so on cancel
                        ' the caller keeps its own starting value.
                        IsUpdated = True
                        ' The quantitative view is refreshed only after OK.
                        cvQuantitative.OnSelectedNode_Changed(cvQuantitative.SelectedNode)
                    End If
                    frm.Close()
                End Using
            End Using
            ' The four other views are refreshed after the dialog closes, whether or not it was
            ' confirmed.
            cvLocations.OnSelectedNode_Changed(cvLocations.SelectedNode)
            cvEstimatedSpecs.OnSelectedNode_Changed(cvEstimatedSpecs.SelectedNode)
            cvArticles.OnSelectedNode_Changed(cvArticles.SelectedNode)
            cvBuildingContract.OnSelectedNode_Changed(cvBuildingContract.SelectedNode)
        Catch exc As Exception
            GeneralsMat.SendMessageBox(mSaleEstimates, MsgBoxStyle.Critical, exc)
        End Try
    End Sub

    Private Sub mnuLocationsCloseMenu_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuLocationsCloseMenu.Click
    End Sub

    ''' <summary>
    ''' True lets ShowLocation use multi-item editing when locations are selected; ShowLocation
    ''' catches its own errors, so the cursor reset always runs.
    ''' </summary>
    Private Sub mnuLocationsModify_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuLocationsModify.Click
        Me.Cursor = Cursors.WaitCursor
        ShowLocation(cvLocations.SelectedNode, True)
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' False edits only the focused location and ignores any selections.
    ''' </summary>
    Private Sub mnuLocationsModifyGravity_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuLocationsModifyGravity.Click
        Me.Cursor = Cursors.WaitCursor
        ShowLocation(cvLocations.SelectedNode, False)
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub mnuLocationsAddBottom_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuLocationsAddBottom.Click
        Me.Cursor = Cursors.WaitCursor
        LocationsAdd(False)
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub mnuLocationsAddUnder_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuLocationsAddUnder.Click
        Me.Cursor = Cursors.WaitCursor
        LocationsAdd(True)
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Same parent rule as QuantitativeAdd, applied to the Locations collection and its
    ''' CodeDelimitation; an empty collection gives an empty parent.
    ''' </summary>
    Private Sub LocationsAdd(ByVal Under As Boolean)
        Try
            Dim ParentNode As String = ""
            If mSaleEstimates.Locations.Count > 0 Then
                If Under Then
                    ParentNode = cvLocations.SelectedNode
                Else
                    ParentNode = Generals.GetParentCode(cvLocations.SelectedNode, mSaleEstimates.Locations.CodeDelimitation)
                End If
            End If
            ' An empty returned code means nothing was created and the selection is left as it is.
            Dim NewCode As String = mSaleEstimates.Locations.ShowCreateLocation(ParentNode)
            If NewCode.Length > 0 Then
                cvLocations.SelectedNode = NewCode
            End If
        Catch exc As Exception
            GeneralsMat.SendMessageBox(mSaleEstimates, MsgBoxStyle.Critical, exc)
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as quantity duplication, using the Locations keys and code settings; the undo
    ''' group opens only when the dialog returns OK.
    ''' </summary>
    Private Sub mnuLocationsDuplicate_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuLocationsDuplicate.Click
        Me.Cursor = Cursors.WaitCursor
        Try
            Using frm As New frmDuplicate(mSaleEstimates.Locations.Keys, cvLocations.SelectedNode, mSaleEstimates.Locations.CodeDelimitation, mSaleEstimates.Locations.CodeFormat, mSaleEstimates.Locations.AutoResizeCodeFormat)
                If frm.ShowDialog = Windows.Forms.DialogResult.OK Then
                    mSaleEstimates.Undo.AddGroupe(GeneralsMat.Translator.Translate(ObvaNex.Library.Translation.Message.mlngDupliquerLocaux))
                    mSaleEstimates.Locations.DuplicateCode(cvLocations.SelectedNode, frm.NewCode)
                End If
                frm.Close()
            End Using
        Catch exc As Exception
            GeneralsMat.SendMessageBox(mSaleEstimates, MsgBoxStyle.Critical, exc)
        End Try
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Shifts the selected location code with no confirmation, after its undo group is opened.
    ''' </summary>
    Private Sub mnuLocationsShift_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuLocationsShift.Click
        Me.Cursor = Cursors.WaitCursor
        Try
            mSaleEstimates.Undo.AddGroupe(GeneralsMat.Translator.Translate(ObvaNex.Library.Translation.Message.mlngDécalerLocaux))
            mSaleEstimates.Locations.ShiftCode(cvLocations.SelectedNode)
        Catch exc As Exception
            GeneralsMat.SendMessageBox(mSaleEstimates, MsgBoxStyle.Critical, exc)
        End Try
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Same flow as quantity removal, including the index clamping after removal, but applied to
    ''' the Locations collection.
    ''' </summary>
    Private Sub mnuLocationsRemove_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuLocationsRemove.Click
        Me.Cursor = Cursors.WaitCursor
        Try
            If MsgBox(GeneralsMat.Translator.Translate(ObvaNex.Library.Translation.Message.mlngContinuerSuppressionDialog), MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                Dim mIndexOfNode As Integer = mSaleEstimates.Locations.IndexOf(cvLocations.SelectedNode)
                Dim CodesToRemove() As String = Nothing
                Dim Code As List(Of String) = MakeListRemove(cvLocations.GetControlToView, CodesToRemove)
                Dim r As Row
                mSaleEstimates.Undo.AddGroupe(GeneralsMat.Translator.Translate(ObvaNex.Library.Translation.Message.mlngSupprimerLocaux))
                For i As Integer = 0 To CodesToRemove.Length - 1
                    ' Keys3 finds link rows by location code, which sits in the third position of
                    ' the link key, whereas quantity removal puts its code in the middle.
                    Dim Keys As KeyDefinition2() = mSaleEstimates.EstimatedSpecifications.sDataQuantitativeLink.Keys3(CodesToRemove(i))
                    If Keys IsNot Nothing AndAlso Keys.Length > 0 Then
                        For x As Integer = 0 To Keys.Length - 1
                            r = mSaleEstimates.EstimatedSpecifications.sDataQuantitativeLink.Rows(Keys(x).Code, Keys(x).Code2, CodesToRemove(i))
                            mSaleEstimates.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Remove, TableOfSaleEstimates.Name.EstimatedSpecifications, TableOfSaleEstimates.Name.Quantitative, Keys(x).Code, Keys(x).Code2, CodesToRemove(i), r))
                        Next
                    End If
                    ' The location's own row is recorded under the Locations table name before the
                    ' collection removes it.
                    r = mSaleEstimates.Locations.sData.Rows(CodesToRemove(i))
                    mSaleEstimates.Undo.AddRow(New UndoRow(UndoRow.TypeUndo.Remove, TableOfSaleEstimates.Name.Locations, CodesToRemove(i), r))
                Next
                mSaleEstimates.Locations.Remove(Code.ToArray)
                Dim NewKeys() As String = mSaleEstimates.Locations.Keys
                If NewKeys IsNot Nothing AndAlso NewKeys.Length > 0 Then
                    If mIndexOfNode > NewKeys.Length - 1 Then mIndexOfNode = NewKeys.Length - 1
                    ' If the location at the clamped index is already selected, the change handler
                    ' is raised directly because the selection value would not change.
                    If cvLocations.SelectedNode = NewKeys(mIndexOfNode) Then
                        cvLocations.OnSelectedNode_Changed(cvLocations.SelectedNode)
                    Else
                        cvLocations.SelectedNode = NewKeys(mIndexOfNode)
                    End If
                Else
                    cvLocations.OnSelectedNode_Changed(cvLocations.SelectedNode)
                End If
            End If
        Catch exc As Exception
            GeneralsMat.SendMessageBox(mSaleEstimates, MsgBoxStyle.Critical, exc)
        End Try
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub mnuLocationsSelectAll_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuLocationsSelectAll.Click
        btSelectAll_Click(sender, e)
    End Sub

    Private Sub mnuLocationsSelectByParameters_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuLocationsSelectByParameters.Click
        btSelectByParameters_Click(sender, e)
    End Sub

    Private Sub mnuLocationsUnselectAll_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuLocationsUnselectAll.Click
        btUnselectAll_Click(sender, e)
    End Sub

    Private Sub mnuLocationsUnselectByParameters_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuLocationsUnselectByParameters.Click
        btUnselectByParameters_Click(sender, e)
    End Sub

    ''' <summary>
    ''' Always edits only the single location and passes IsUpdated back by reference.
    ''' </summary>
    Private Sub dShowLocation(ByVal Code As String, ByRef IsUpdated As Boolean)
        ShowLocation(Code, False, IsUpdated)
    End Sub

    ''' <summary>
    ''' Mirrors ShowQuantity for locations: an unknown code exits before any refresh, the title and
    ''' SetValues switch to multi-item editing when FindIfInSelection meets a non-empty selection,
    ''' and IsUpdated is only set after OK.
    ''' </summary>
    Public Sub ShowLocation(ByVal Code As String, ByVal FindIfInSelection As Boolean, Optional ByRef IsUpdated As Boolean = False) Implements _SaleInterface.ShowLocation
        Try
            Using Local As LocationDefinition = mSaleEstimates.Locations.Item(Code)
                If Local Is Nothing Then Exit Sub
                Using frm As New frmLocation(mSaleEstimates, frmIProperty.enMode.Modify, Local.IsFolder)
                    frm.Text &= " - " & GeneralsMat.Translator.Translate(ObvaNex.Library.Translation.Message.mlngModifier)
                    If FindIfInSelection Then
                        If cvLocations.Selections.Count > 0 Then
                            frm.Text &= " (" & cvLocations.Selections.Count & ")"
                            frm.SetValues(Local, True)
                            frm.ShowOption()
                        Else
                            frm.SetValues(Local)
                        End If
                    Else
                        frm.SetValues(Local)
                    End If
                    If frm.ShowDialog = Windows.Forms.DialogResult.OK Then
                        IsUpdated = True
                        cvLocations.OnSelectedNode_Changed(cvLocations.SelectedNode)
                    End If
                    frm.Close()
                End Using
            End Using
            ' After the dialog, the quantitative, estimated-specification, article and
            ' building-contract views are refreshed whether or not it was confirmed.
            cvQuantitative.OnSelectedNode_Changed(cvQuantitative.SelectedNode)
            cvEstimatedSpecs.OnSelectedNode_Changed(cvEstimatedSpecs.SelectedNode)
            cvArticles.OnSelectedNode_Changed(cvArticles.SelectedNode)
            cvBuildingContract.OnSelectedNode_Changed(cvBuildingContract.SelectedNode)
        Catch exc As Exception
            GeneralsMat.SendMessageBox(mSaleEstimates, MsgBoxStyle.Critical, exc)
        End Try
    End Sub

    Private Sub mnuEstimatedSpecsCloseMenu_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuEstimatedSpecsCloseMenu.Click
    End Sub

    ''' <summary>
    ''' True lets ShowEstimatedSpecification take the current selection into account, as the other
    ''' Modify entries do.
    ''' </summary>
    Private Sub mnuEstimatedSpecsModify_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuEstimatedSpecsModify.Click
        Me.Cursor = Cursors.WaitCursor
        ShowEstimatedSpecification(cvEstimatedSpecs.SelectedNode, True)
        Me.Cursor = Cursors.Default
    End Sub
End Class
