' Builds spreadsheet rows or columns for a table whose elements are identified by one key or by a
' pair of keys, nested under the element of a parent table that is being written. GenerateVertical
' and GenerateHorizontal receive the parent's key and pick the matching child keys. They filter
' Me.Data or Me.DataLink, read one column of the parent row, or scan Me.KeysLink, depending on
' which table the parent or this node is. Each resulting key is passed to WriteElementVertical,
' which adds one row per cell group, or to WriteElementHorizontal, which fills one column per cell
' group. Both share inRow, inCol and the worksheet through ByRef parameters, so every write
' continues where the previous one stopped. A pending cancellation on the BackgroundWorker stops
' work between cells and turns exceptions into a silent exit.
Imports ObvaNex.Library
Imports ObvaNex.Library.Generals

Partial Public Class gn_ODS : Implements Library.IGenerate

    Partial Private Class DefStructureTable2Keys : Inherits DefStructureTableInitial

        ''' <summary>
        ''' Branch order matters: the tests on Me.Parent.What come before the matching tests on
        ''' Me.What, so a parent of Dimensions wins even when this node is also Dimensions. Every
        ''' branch except the last ends with Exit Sub. Because inRow is ByRef and moved by the
        ''' writers, the elements of one parent key are stacked below each other and the caller
        ''' continues below the last kept row.
        ''' </summary>
        Public Overrides Sub GenerateVertical(ByRef Worker As System.ComponentModel.BackgroundWorker, ByRef StartRow As Library.odsRow, ByRef inRow As Library.odsRow, ByVal Key As String, ByRef WriteIn As Library.odsWorkSheet)
            Try
                ' Parent is Dimensions: this table is filtered on its Unit column, using the Unit
                ' value of the parent row addressed by Key, and every matching key is written as
                ' its own element.
                If Me.Parent.What = TableName.Dimensions Then
                    Using filters As New Library.FiltersDefinition(CType(Me.Data, Library.ITable).Columns)
                        filters.Add(Library.FilterCondition.AND, _
                                    "Unit", Library.FilterOperator.Equal, _
                                    Me.Parent.Data.Rows(Key, "Unit"))
                        ' GetKeys can return Nothing, for example when no row matches, so the loop
                        ' is guarded rather than assuming an empty array.
                        Dim _keys As String() = CType(Me.Data, Library.ITable1).GetKeys(filters)
                        If Not _keys Is Nothing Then
                            For i As Integer = 0 To _keys.Length - 1
                                Call WriteElementVertical(Worker, StartRow, inRow, _keys(i), WriteIn)
                            Next
                        End If
                        ' Leaving from inside the Using block still disposes the filter definition
                        ' before the method returns.
                        Exit Sub
                    End Using
                ElseIf Me.What = TableName.Dimensions Then
                    ' This node is Dimensions: the parent row's Unit is turned into a single code
                    ' that replaces Key, so exactly one element is written.
                    Key = Me.Parent.gODS.mSale.Dimensions.GetCodeOfUnit(Me.Parent.Data.Rows(Key, "Unit"))
                    Call WriteElementVertical(Worker, StartRow, inRow, Key, WriteIn)
                    Exit Sub
                ElseIf Me.Parent.What = TableName.VAT Then
                    ' Parent is VAT and this node has no own data: the link table is queried for
                    ' key pairs whose CodeVAT equals the parent key. Each pair is written in
                    ' CodeCode2 order whatever Me.Order holds.
                    If Me.Data Is Nothing Then
                        Using filters As New Library.FiltersDefinition(CType(Me.DataLink, Library.ITable).Columns)
                            filters.Add(Library.FilterCondition.AND, _
                                        "CodeVAT", Library.FilterOperator.Equal, _
                                        Key)
                            Dim _keys As Library.KeyDefinition2() = CType(Me.DataLink, Library.ITable2).GetKeys(filters)
                            If Not _keys Is Nothing Then
                                For i As Integer = 0 To _keys.Length - 1
                                    Call WriteElementVertical(Worker, StartRow, inRow, _keys(i).Code, _keys(i).Code2, CodeOrder2.CodeCode2, WriteIn)
                                Next
                            End If
                            Exit Sub
                        End Using
                    Else
                        ' Parent is VAT with own data: rows of this table whose Price_CodeVAT
                        ' equals the parent key are written one by one.
                        Using filters As New Library.FiltersDefinition(CType(Me.Data, Library.ITable).Columns)
                            filters.Add(Library.FilterCondition.AND, _
                                        "Price_CodeVAT", Library.FilterOperator.Equal, _
                                        Key)
                            Dim _keys As String() = CType(Me.Data, Library.ITable1).GetKeys(filters)
                            If Not _keys Is Nothing Then
                                For i As Integer = 0 To _keys.Length - 1
                                    Call WriteElementVertical(Worker, StartRow, inRow, _keys(i), WriteIn)
                                Next
                            End If
                        End Using
                        Exit Sub
                    End If
                ElseIf Me.What = TableName.VAT Then
                    ' This node is VAT under a charges parent: KeysLink is scanned and the parent
                    ' key is compared with Code in CodeCode2 order, otherwise with Code2. Every
                    ' matching pair is written, so a key appearing in several pairs produces
                    ' several elements.
                    If Me.Parent.What = TableName.ChargesFromCost Or _
                        Me.Parent.What = TableName.ChargesFromProduct Then
                        If Me.Order = CodeOrder2.CodeCode2 Then
                            For i As Integer = 0 To KeysLink.Length - 1
                                If KeysLink(i).Code = Key Then
                                    Call WriteElementVertical(Worker, StartRow, inRow, KeysLink(i).Code, KeysLink(i).Code2, Me.Order, WriteIn)
                                End If
                            Next
                        Else
                            For i As Integer = 0 To KeysLink.Length - 1
                                If KeysLink(i).Code2 = Key Then
                                    Call WriteElementVertical(Worker, StartRow, inRow, KeysLink(i).Code, KeysLink(i).Code2, Me.Order, WriteIn)
                                End If
                            Next
                        End If
                        Exit Sub
                    Else
                        ' Any other parent: the parent row's Price_CodeVAT value becomes the
                        ' single VAT key written for it.
                        Key = Me.Parent.Data.Rows(Key, "Price_CodeVAT")
                        Call WriteElementVertical(Worker, StartRow, inRow, Key, WriteIn)
                        Exit Sub
                    End If
                ElseIf Me.Parent.What = TableName.BuildingContract Then
                    ' Parent is BuildingContract: both filters are ANDed, so only rows pointing at
                    ' the parent key and having a non-empty BuildingContract_CodeEnd are written.
                    ' The matching branch of GenerateHorizontal applies only the first filter.
                    Using filters As New Library.FiltersDefinition(CType(Me.Data, Library.ITable).Columns)
                        filters.Add(Library.FilterCondition.AND, _
                                    "BuildingContract_CodeAffected", Library.FilterOperator.Equal, _
                                    Key)
                        filters.Add(Library.FilterCondition.AND, _
                                    "BuildingContract_CodeEnd", Library.FilterOperator.NotEqual, _
                                    String.Empty)
                        Dim _keys As String() = CType(Me.Data, Library.ITable1).GetKeys(filters)
                        If Not _keys Is Nothing Then
                            For i As Integer = 0 To _keys.Length - 1
                                Call WriteElementVertical(Worker, StartRow, inRow, _keys(i), WriteIn)
                            Next
                        End If
                        Exit Sub
                    End Using
                ElseIf Me.What = TableName.BuildingContract Then
                    ' This node is BuildingContract: the parent row's
                    ' BuildingContract_CodeAffected value is the one key written.
                    Key = Me.Parent.Data.Rows(Key, "BuildingContract_CodeAffected")
                    Call WriteElementVertical(Worker, StartRow, inRow, Key, WriteIn)
                    Exit Sub
                ElseIf Me.Parent.What = TableName.BatchAllocation Then
                    ' Parent is BatchAllocation: the contractor code is read from the generalities
                    ' batch allocation data rather than from Me.Parent.Data, and one element is
                    ' written for it.
                    Key = Me.Parent.gODS.mSale.Generalities.sDataBatchAllocation.Rows(Key, "CodeContractor")
                    Call WriteElementVertical(Worker, StartRow, inRow, Key, WriteIn)
                    Exit Sub
                Else
                    ' Generic two-key link: with KeysLink Nothing nothing is written and inRow
                    ' stays unchanged; otherwise the parent key is matched against Code or Code2
                    ' exactly as in the VAT branch above.
                    If Not KeysLink Is Nothing Then
                        If Me.Order = CodeOrder2.CodeCode2 Then
                            For i As Integer = 0 To KeysLink.Length - 1
                                If KeysLink(i).Code = Key Then
                                    Call WriteElementVertical(Worker, StartRow, inRow, KeysLink(i).Code, KeysLink(i).Code2, Me.Order, WriteIn)
                                End If
                            Next
                        Else
                            For i As Integer = 0 To KeysLink.Length - 1
                                If KeysLink(i).Code2 = Key Then
                                    Call WriteElementVertical(Worker, StartRow, inRow, KeysLink(i).Code, KeysLink(i).Code2, Me.Order, WriteIn)
                                End If
                            Next
                        End If
                    End If
                End If
            Catch ex As System.Exception
                ' Errors raised while cancellation is pending are dropped because the sheet being
                ' built is abandoned anyway; any other error goes up to the caller.
                If Not Worker Is Nothing AndAlso Worker.CancellationPending Then
                    Exit Sub
                Else
                    Throw ex
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Writes one two-key element: for each cell group a row is inserted and filled cell by
        ''' cell, and the row is kept or removed depending on the flags SetValue returns. Link
        ''' columns are read from DataLink with both keys, while other columns are read with the
        ''' element's own key, which is Key2 in CodeCode2 order and Key otherwise.
        ''' </summary>
        Protected Sub WriteElementVertical(ByRef Worker As System.ComponentModel.BackgroundWorker, ByRef StartRow As Library.odsRow, ByRef inRow As Library.odsRow, ByVal Key As String, ByVal Key2 As String, ByVal Order As CodeOrder2, ByRef WriteIn As Library.odsWorkSheet)
            For Each GroupeCellule As DefStructureGroupeCellule In Me.GroupeCellules.Values
                Dim _iscelluleValid As Boolean = False

                ' The new row is placed relative to the current inRow, with StartRow passed along.
                ' It only becomes the new inRow if the group is kept.
                Dim _row As Library.odsRow = WriteIn.Rows.Add(inRow, , StartRow)
                For Each cellule As DefStructureColumn In GroupeCellule.Columns
                    ' The cell is chosen by the column's StartColumn within the new row, so groups
                    ' with the same columns line up in the same sheet columns.
                    Dim _cellule As Library.odsCellule = _row.Cellules.CellulePosition(cellule.StartColumn)
                    Dim isValid As Boolean = True
                    If cellule.IsLink Then
                        ' With pair Code = "A" and Code2 = "B" in CodeCode2 order, the DataLink
                        ' lookup uses ("A", "B"); in the other order the same pair is looked up as
                        ' ("B", "A").
                        If Order = CodeOrder2.CodeCode2 Then
                            SetValue(_cellule, Key, Key2, cellule.Column, isValid)
                        Else
                            SetValue(_cellule, Key2, Key, cellule.Column, isValid)
                        End If
                    Else
                        ' Cells without a data column are computed ones. Only names ending in
                        ' ElementIsFolder or ElementLevel receive a value; any other such cell is
                        ' left untouched and its flag stays True.
                        If cellule.Column Is Nothing Then
                            Dim _isFolder As Boolean = False
                            Dim _level As Integer = 0
                            ' Without Me.Keys the folder flag stays False and the level stays 0.
                            If Not Me.Keys Is Nothing Then
                                If Order = CodeOrder2.CodeCode2 Then
                                    ' The folder test and level use the same own key as the data
                                    ' columns below: Key2 in CodeCode2 order, Key otherwise. Both
                                    ' split the code with the table's CodeDelimitation.
                                    _isFolder = IsFolder(Me.Keys, Key2, Me.Data.CodeDelimitation)
                                    _level = GetLevelCode(Key2, Me.Data.CodeDelimitation)
                                Else
                                    _isFolder = IsFolder(Me.Keys, Key, Me.Data.CodeDelimitation)
                                    _level = GetLevelCode(Key, Me.Data.CodeDelimitation)
                                End If
                            End If
                            If cellule.NameCellule.EndsWith("ElementIsFolder") Then
                                SetValue(_cellule, CType(Nothing, Library.Column), _isFolder, isValid)
                            ElseIf cellule.NameCellule.EndsWith("ElementLevel") Then
                                SetValue(_cellule, CType(Nothing, Library.Column), _level, isValid)
                            End If
                        Else
                            If Order = CodeOrder2.CodeCode2 Then
                                SetValue(_cellule, Key2, cellule.Column, isValid)
                            Else
                                SetValue(_cellule, Key, cellule.Column, isValid)
                            End If
                        End If
                    End If
                    ' The group's row is kept when at least one SetValue call in it left its flag
                    ' False; if every flag stays True, the row is discarded.
                    _iscelluleValid = _iscelluleValid Or _
                                      Not isValid
                    ' Leaving here skips the keep-or-remove decision below, so the row being
                    ' filled stays in the sheet as it is.
                    If Not Worker Is Nothing AndAlso Worker.CancellationPending Then
                        Exit Sub
                    End If
                Next
                ' Moving inRow to the kept row makes the next group or element go below it.
                ' Removing a discarded row means groups with nothing to show leave no blank line.
                If _iscelluleValid Then
                    inRow = _row
                Else
                    WriteIn.Rows.Remove(_row)
                End If

                If Not Worker Is Nothing AndAlso Worker.CancellationPending Then
                    Exit Sub
                End If
            Next
        End Sub

        ''' <summary>
        ''' Writes elements across the sheet: each element fills one column per kept group, starting
        ''' at inCol, on rows placed relative to inRow by each cell's StartRow. When the parent is
        ''' absent or written vertically, rows are reserved below inRow first so that multi-row cell
        ''' layouts have room.
        ''' </summary>
        Public Overrides Sub GenerateHorizontal(ByRef Worker As System.ComponentModel.BackgroundWorker, ByRef StartRow As Library.odsRow, ByVal firstCelluleRowPosition As Integer, ByRef inRow As Library.odsRow, ByRef inCol As Integer, ByVal Key As String, ByRef WriteIn As Library.odsWorkSheet)
            Try
                Dim _isCellule As Boolean = False
                Dim _deltaRow As Integer = 0
                Dim _row As Library.odsRow = Nothing
                ' Only in this case are extra rows inserted; when the parent itself writes
                ' horizontally, the rows are expected to exist already and inRow is used as is.
                If Me.Parent Is Nothing OrElse Me.Parent.VerticalWrite Then
                    ' The scan finds the lowest and highest StartRow over all cells. The highest
                    ' one fixes how many rows the block spans below firstCelluleRowPosition.
                    Dim _maxrow As Integer = -1
                    Dim _minrow As Integer = 9999
                    For Each GroupeCellule As DefStructureGroupeCellule In Me.GroupeCellules.Values
                        For Each cellule As DefStructureColumn In GroupeCellule.Columns
                            If cellule.StartRow < _minrow Then
                                _minrow = cellule.StartRow
                            End If
                            If cellule.StartRow > _maxrow Then
                                _maxrow = cellule.StartRow
                            End If
                        Next
                    Next
                    ' Example: cells on rows 3, 4 and 6 with firstCelluleRowPosition 3 give
                    ' _deltaRow 3, so three rows are added after inRow and offsets 0 to 3 all
                    ' exist.
                    _deltaRow = _maxrow - firstCelluleRowPosition
                    ' A maximum above the first cell row would give a negative count; clamping to
                    ' 0 means no rows are inserted.
                    If _deltaRow < 0 Then _deltaRow = 0
                    If _deltaRow > 0 Then
                        ' A VB array declared with upper bound _deltaRow - 1 has exactly _deltaRow
                        ' entries, each set to StartRow, so one new row is added per entry.
                        Dim _rows(_deltaRow - 1) As Library.odsRow
                        For i As Integer = 0 To _rows.Length - 1
                            _rows(i) = StartRow
                        Next
                        WriteIn.Rows.Add(inRow, _rows)
                    End If
                    ' _row stays on the top row of the block; WriteElementHorizontal addresses
                    ' every cell as an offset from its position.
                    _row = inRow
                Else
                    _row = inRow
                End If

                ' Same key selection as GenerateVertical, but without Exit Sub, because the row
                ' bookkeeping after the branches must run. _isCellule records whether any write
                ' call was made.
                If Me.Parent.What = TableName.Dimensions Then
                    Using filters As New Library.FiltersDefinition(CType(Me.Data, Library.ITable).Columns)
                        filters.Add(Library.FilterCondition.AND, _
                                    "Unit", Library.FilterOperator.Equal, _
                                    Me.Parent.Data.Rows(Key, "Unit"))
                        Dim _keys As String() = CType(Me.Data, Library.ITable1).GetKeys(filters)
                        If Not _keys Is Nothing Then
                            For i As Integer = 0 To _keys.Length - 1
                                _isCellule = True
                                Call WriteElementHorizontal(Worker, firstCelluleRowPosition, _row, inCol, _keys(i), WriteIn)
                            Next
                        End If
                    End Using
                ElseIf Me.What = TableName.Dimensions Then
                    Key = Me.Parent.gODS.mSale.Dimensions.GetCodeOfUnit(Me.Parent.Data.Rows(Key, "Unit"))
                    _isCellule = True
                    Call WriteElementHorizontal(Worker, firstCelluleRowPosition, _row, inCol, Key, WriteIn)
                ElseIf Me.Parent.What = TableName.VAT Then
                    If Me.Data Is Nothing Then
                        Using filters As New Library.FiltersDefinition(CType(Me.DataLink, Library.ITable).Columns)
                            filters.Add(Library.FilterCondition.AND, _
                                        "CodeVAT", Library.FilterOperator.Equal, _
                                        Key)
                            Dim _keys As Library.KeyDefinition2() = CType(Me.DataLink, Library.ITable2).GetKeys(filters)
                            If Not _keys Is Nothing Then
                                For i As Integer = 0 To _keys.Length - 1
                                    _isCellule = True
                                    Call WriteElementHorizontal(Worker, firstCelluleRowPosition, _row, inCol, _keys(i).Code, _keys(i).Code2, CodeOrder2.CodeCode2, WriteIn)
                                Next
                            End If
                        End Using
                    Else
                        Using filters As New Library.FiltersDefinition(CType(Me.Data, Library.ITable).Columns)
                            filters.Add(Library.FilterCondition.AND, _
                                        "Price_CodeVAT", Library.FilterOperator.Equal, _
                                        Key)
                            Dim _keys As String() = CType(Me.Data, Library.ITable1).GetKeys(filters)
                            If Not _keys Is Nothing Then
                                For i As Integer = 0 To _keys.Length - 1
                                    _isCellule = True
                                    Call WriteElementHorizontal(Worker, firstCelluleRowPosition, _row, inCol, _keys(i), WriteIn)
                                Next
                            End If
                        End Using
                    End If
                ElseIf Me.What = TableName.VAT Then
                    If Me.Parent.What = TableName.ChargesFromCost Or _
                        Me.Parent.What = TableName.ChargesFromProduct Then
                        If Me.Order = CodeOrder2.CodeCode2 Then
                            For i As Integer = 0 To KeysLink.Length - 1
                                If KeysLink(i).Code = Key Then
                                    _isCellule = True
                                    Call WriteElementHorizontal(Worker, firstCelluleRowPosition, _row, inCol, KeysLink(i).Code, KeysLink(i).Code2, Me.Order, WriteIn)
                                End If
                            Next
                        Else
                            For i As Integer = 0 To KeysLink.Length - 1
                                If KeysLink(i).Code2 = Key Then
                                    _isCellule = True
                                    Call WriteElementHorizontal(Worker, firstCelluleRowPosition, _row, inCol, KeysLink(i).Code, KeysLink(i).Code2, Me.Order, WriteIn)
                                End If
                            Next
                        End If
                    Else
                        Key = Me.Parent.Data.Rows(Key, "Price_CodeVAT")
                        _isCellule = True
                        Call WriteElementHorizontal(Worker, firstCelluleRowPosition, _row, inCol, Key, WriteIn)
                    End If
                ElseIf Me.Parent.What = TableName.BuildingContract Then
                    ' Only BuildingContract_CodeAffected is filtered here; the non-empty
                    ' BuildingContract_CodeEnd condition of the vertical branch is not applied.
                    Using filters As New Library.FiltersDefinition(CType(Me.Data, Library.ITable).Columns)
                        filters.Add(Library.FilterCondition.AND, _
                                    "BuildingContract_CodeAffected", Library.FilterOperator.Equal, _
                                    Key)
                        Dim _keys As String() = CType(Me.Data, Library.ITable1).GetKeys(filters)
                        If Not _keys Is Nothing Then
                            For i As Integer = 0 To _keys.Length - 1
                                _isCellule = True
                                Call WriteElementHorizontal(Worker, firstCelluleRowPosition, _row, inCol, _keys(i), WriteIn)
                            Next
                        End If
                    End Using
                ElseIf Me.What = TableName.BuildingContract Then
                    Key = Me.Parent.Data.Rows(Key, "BuildingContract_CodeAffected")
                    _isCellule = True
                    Call WriteElementHorizontal(Worker, firstCelluleRowPosition, _row, inCol, Key, WriteIn)
                ElseIf Me.Parent.What = TableName.BatchAllocation Then
                    Key = Me.Parent.gODS.mSale.Generalities.sDataBatchAllocation.Rows(Key, "CodeContractor")
                    _isCellule = True
                    Call WriteElementHorizontal(Worker, firstCelluleRowPosition, _row, inCol, Key, WriteIn)
                Else
                    ' With KeysLink Nothing no call is made, _isCellule stays False and any
                    ' reserved rows are removed below.
                    If Not Me.KeysLink Is Nothing Then
                        If Me.Order = CodeOrder2.CodeCode2 Then
                            For i As Integer = 0 To Me.KeysLink.Length - 1
                                If Me.KeysLink(i).Code = Key Then
                                    _isCellule = True
                                    Call WriteElementHorizontal(Worker, firstCelluleRowPosition, _row, inCol, KeysLink(i).Code, KeysLink(i).Code2, Me.Order, WriteIn)
                                End If
                            Next
                        Else
                            For i As Integer = 0 To Me.KeysLink.Length - 1
                                If Me.KeysLink(i).Code2 = Key Then
                                    _isCellule = True
                                    Call WriteElementHorizontal(Worker, firstCelluleRowPosition, _row, inCol, KeysLink(i).Code, KeysLink(i).Code2, Me.Order, WriteIn)
                                End If
                            Next
                        End If
                    End If
                End If
                ' After something was written, inRow jumps _deltaRow rows down to the last
                ' reserved row so the caller continues after the block.
                If _deltaRow > 0 Then
                    If _isCellule Then
                        inRow = inRow.GetRow(_deltaRow)
                    Else
                        ' Otherwise the reserved rows are deleted from the highest index
                        ' downwards, so each removal leaves the indexes still to be removed
                        ' unchanged. With _row at index 10 and _deltaRow 3, indexes 13, 12 and 11
                        ' are removed.
                        For i1 As Integer = _row.GetIndex + _deltaRow To _row.GetIndex + 1 Step -1
                            WriteIn.Rows.Remove(, i1)
                        Next
                    End If
                End If
            Catch ex As System.Exception
                ' As in GenerateVertical, an error during a pending cancellation ends the call
                ' quietly; otherwise it is raised again.
                If Not Worker Is Nothing AndAlso Worker.CancellationPending Then
                    Exit Sub
                Else
                    Throw ex
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Fills one column per cell group with the given key or key pair, using the same value
        ''' rules as WriteElementVertical. Only inCol is advanced; inRow is not changed here.
        ''' </summary>
        Protected Sub WriteElementHorizontal(ByRef Worker As System.ComponentModel.BackgroundWorker, ByVal firstCelluleRowPosition As Integer, ByRef inRow As Library.odsRow, ByRef inCol As Integer, ByVal Key As String, ByVal Key2 As String, ByVal Order As CodeOrder2, ByRef WriteIn As Library.odsWorkSheet)
            For Each GroupeCellule As DefStructureGroupeCellule In Me.GroupeCellules.Values
                Dim _iscelluleValid As Boolean = False

                For Each cellule As DefStructureColumn In GroupeCellule.Columns
                    ' The sheet row is the block's top row plus the cell's offset from the first
                    ' cell row. With inRow at position 20, StartRow 5 and firstCelluleRowPosition
                    ' 3, the cell goes to row 22 in column inCol.
                    Dim _cellule As Library.odsCellule = WriteIn.Cellule(inRow.GetPosition + cellule.StartRow - firstCelluleRowPosition, inCol)
                    Dim isValid As Boolean = True
                    If cellule.IsLink Then
                        If Order = CodeOrder2.CodeCode2 Then
                            SetValue(_cellule, Key, Key2, cellule.Column, isValid)
                        Else
                            SetValue(_cellule, Key2, Key, cellule.Column, isValid)
                        End If
                    Else
                        If cellule.Column Is Nothing Then
                            Dim _isFolder As Boolean = False
                            Dim _level As Integer = 0
                            If Not Me.Keys Is Nothing Then
                                If Order = CodeOrder2.CodeCode2 Then
                                    _isFolder = IsFolder(Me.Keys, Key2, Me.Data.CodeDelimitation)
                                    _level = GetLevelCode(Key2, Me.Data.CodeDelimitation)
                                Else
                                    _isFolder = IsFolder(Me.Keys, Key, Me.Data.CodeDelimitation)
                                    _level = GetLevelCode(Key, Me.Data.CodeDelimitation)
                                End If
                            End If
                            If cellule.NameCellule.EndsWith("ElementIsFolder") Then
                                SetValue(_cellule, CType(Nothing, Library.Column), _isFolder, isValid)
                            ElseIf cellule.NameCellule.EndsWith("ElementLevel") Then
                                SetValue(_cellule, CType(Nothing, Library.Column), _level, isValid)
                            End If
                        Else
                            If Order = CodeOrder2.CodeCode2 Then
                                SetValue(_cellule, Key2, cellule.Column, isValid)
                            Else
                                SetValue(_cellule, Key, cellule.Column, isValid)
                            End If
                        End If
                    End If
                    ' Same keep rule as in the vertical writer: one cell whose flag came back
                    ' False is enough to keep the group's column.
                    _iscelluleValid = _iscelluleValid Or _
                                      Not isValid

                    ' Leaving mid-group keeps the values already written, and inCol is not
                    ' advanced for this group.
                    If Not Worker Is Nothing AndAlso Worker.CancellationPending Then
                        Exit Sub
                    End If
                Next
                ' Nothing is deleted when a group is not kept: inCol stays put, so the next group
                ' or element writes into the same column.
                If _iscelluleValid Then
                    inCol += 1
                End If

                If Not Worker Is Nothing AndAlso Worker.CancellationPending Then
                    Exit Sub
                End If
            Next
        End Sub

        ''' <summary>
        ''' Reads the DataLink row addressed by the two keys in the given order, takes the value of
        ''' the column named Column.Name, and passes it to the single-column SetValue overload.
        ''' Column must not be Nothing here. The flag is passed on ByRef, so the caller's isValid
        ''' receives whatever the inner call sets.
        ''' </summary>
        Protected Sub SetValue(ByVal Cellule As Library.odsCellule, ByVal Key As String, ByVal Key2 As String, ByVal Column As Library.Column, ByRef IsEmpty As Boolean)
            SetValue(Cellule, Column, Me.DataLink.Rows(Key, Key2, Column.Name), IsEmpty)
        End Sub

    End Class

End Class
