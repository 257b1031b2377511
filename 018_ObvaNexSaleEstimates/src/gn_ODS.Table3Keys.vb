' Turns the records of a three-key table into spreadsheet rows or columns, listing its parameter
' names as plain strings or as tree nodes. GenerateVertical and GenerateHorizontal look up the
' link records that match the caller's key, choosing Keys, Keys2 or Keys3 from Order. For each
' record they hand the three codes to WriteElementVertical or WriteElementHorizontal. Those walk
' every cell group and column and fill each cell through SetValue, using DataLink, DataTierce or
' the main Data depending on the column. Insertion points travel by reference: inRow moves down in
' vertical mode and inCol moves right in horizontal mode, so successive calls write one after
' another.
Imports System.ComponentModel
Imports ObvaNex.Library

Partial Public Class gn_ODS
    Implements Library.IGenerate

#Region "Def structures"

    ''' <summary>
    ''' Structures propres aux classes derivant de ObvaNex.Library.DefStructureTable
    ''' </summary>
    Partial Private Class DefStructureTable3Keys
        Inherits DefStructureTableInitial

        ''' <summary>
        ''' Returns the flat parameter names, each prefixed by Before. A header line of the form
        ''' [---What---] comes first, then the three fixed Table names, then one per column key of
        ''' Data, DataLink and DataTierce when present. For example, with mPrefix P and Index 2 the
        ''' first fixed name is PTable2_IsHorizontal.
        ''' </summary>
        Public Overrides Function GetParameters(ByVal Before As String) As String()
            Dim liste As New List(Of String)
            liste.Add(Before & "[---" & What.ToString & "---]")
            liste.Add(Before & mPrefix & "Table" & Index & "_IsHorizontal")
            liste.Add(Before & mPrefix & "Table" & Index & "_ElementIsFolder")
            liste.Add(Before & mPrefix & "Table" & Index & "_ElementLevel")
            ' Each optional source adds its names only when it is set, so a structure without Data
            ' lists just the header and the three fixed names.
            If Data IsNot Nothing Then
                Dim parms As String() = Data.Columns.KeysAll
                For count As Integer = 0 To parms.Length - 1
                    liste.Add(Before & mPrefix & "Table" & Index & "_" & parms(count))
                Next
            End If
            If DataLink IsNot Nothing Then
                Dim parms As String() = DataLink.Columns.KeysAll
                For i As Integer = 0 To parms.Length - 1
                    ' This loop counts over the KeysAll array but takes each name from
                    ' DataLink.Columns(i).Name, so the two must line up by position.
                    liste.Add(Before & mPrefix & "Link" & Index & "_" & DataLink.Columns(i).Name)
                Next
            End If
            ' Names for the third source use the "b_" suffix after the index, with its own folder
            ' and level entries, so they stay apart from the main table's names.
            If DataTierce IsNot Nothing Then
                liste.Add(Before & mPrefix & "Table" & Index & "b_ElementIsFolder")
                liste.Add(Before & mPrefix & "Table" & Index & "b_ElementLevel")
                Dim parms As String() = DataTierce.Columns.KeysAll
                For i As Integer = 0 To parms.Length - 1
                    liste.Add(Before & mPrefix & "Table" & Index & "b_" & parms(i))
                Next
            End If
            Return liste.ToArray
        End Function

        ''' <summary>
        ''' Builds the same parameter names as the string overload, but as child nodes under one new
        ''' node labelled with What, and without the header or Before prefix.
        ''' </summary>
        Public Overrides Sub GetParameters(ByRef Into As System.Windows.Forms.TreeNode)
            ' The new node and its selected state both use image 2 of the tree's image list.
            With Into.Nodes.Add(What.ToString)
                .ImageIndex = 2
                .SelectedImageIndex = 2
                .Nodes.Add(mPrefix & "Table" & Index & "_IsHorizontal")
                .Nodes.Add(mPrefix & "Table" & Index & "_ElementIsFolder")
                .Nodes.Add(mPrefix & "Table" & Index & "_ElementLevel")
                ' This branch also skips a Nothing KeysAll array; the DataLink and DataTierce
                ' branches below index their arrays directly.
                If Data IsNot Nothing Then
                    Dim parms As String() = Data.Columns.KeysAll
                    If parms IsNot Nothing Then
                        For i As Integer = 0 To parms.Length - 1
                            .Nodes.Add(mPrefix & "Table" & Index & "_" & parms(i))
                        Next
                    End If
                End If
                If DataLink IsNot Nothing Then
                    Dim parms As String() = DataLink.Columns.KeysAll
                    For i As Integer = 0 To parms.Length - 1
                        .Nodes.Add(mPrefix & "Link" & Index & "_" & parms(i))
                    Next
                End If
                If DataTierce IsNot Nothing Then
                    .Nodes.Add(mPrefix & "Table" & Index & "b_ElementIsFolder")
                    .Nodes.Add(mPrefix & "Table" & Index & "b_ElementLevel")
                    Dim parms As String() = DataTierce.Columns.KeysAll
                    For i As Integer = 0 To parms.Length - 1
                        .Nodes.Add(mPrefix & "Table" & Index & "b_" & parms(i))
                    Next
                End If
            End With
        End Sub

        ''' <summary>
        ''' Writes one block of rows per link record matching Key. Order decides which DataLink
        ''' lookup is used and which of the three key slots receives Key; the record's Code and
        ''' Code2 fill the other two.
        ''' </summary>
        Public Overrides Sub GenerateVertical(ByRef Worker As System.ComponentModel.BackgroundWorker, ByRef StartRow As odsRow, ByRef inRow As odsRow, ByVal Key As String, ByRef WriteIn As odsWorkSheet)
            Try
                Dim keys As KeyDefinition2()
                ' Orders starting with Code look Key up as the first code, so WriteElementVertical
                ' receives (Key, Code, Code2).
                If Order = CodeOrder3.CodeCode2Code3 OrElse Order = CodeOrder3.CodeCode3Code2 Then
                    keys = Me.DataLink.Keys(Key)
                    If keys IsNot Nothing Then
                        For i As Integer = 0 To keys.Length - 1
                            Me.WriteElementVertical(Worker, StartRow, inRow, Key, keys(i).Code, keys(i).Code2, Order, WriteIn)
                        Next
                        Exit Sub
                    End If
                ElseIf Order = CodeOrder3.Code2Code3Code OrElse Order = CodeOrder3.Code2CodeCode3 Then
                    ' Orders starting with Code2 look Key up as the second code, so the call
                    ' receives (Code, Key, Code2).
                    keys = Me.DataLink.Keys2(Key)
                    If keys IsNot Nothing Then
                        For i As Integer = 0 To keys.Length - 1
                            Me.WriteElementVertical(Worker, StartRow, inRow, keys(i).Code, Key, keys(i).Code2, Order, WriteIn)
                        Next
                        Exit Sub
                    End If
                Else
                    ' Every remaining order starts with Code3: Key is looked up as the third code
                    ' and passed last, as (Code, Code2, Key).
                    keys = Me.DataLink.Keys3(Key)
                    If keys IsNot Nothing Then
                        For i As Integer = 0 To keys.Length - 1
                            Me.WriteElementVertical(Worker, StartRow, inRow, keys(i).Code, keys(i).Code2, Key, Order, WriteIn)
                        Next
                    End If
                End If
            Catch excep As Exception
                ' An exception raised while cancellation is pending ends the method quietly; any
                ' other exception goes back to the caller.
                If Worker IsNot Nothing AndAlso Worker.CancellationPending Then Exit Sub
                Throw excep
            End Try
        End Sub
        ''' <summary>
        ''' Adds one row per cell group from the StartRow template, positioned after inRow. Each
        ''' column's cell is filled from the three keys, and the row is kept or removed based on the
        ''' success values. inRow is ByRef, so a kept row becomes the anchor for the next group and
        ''' the next record.
        ''' </summary>
        Protected Sub WriteElementVertical(ByRef Worker As BackgroundWorker, ByRef StartRow As odsRow, ByRef inRow As odsRow, ByVal Key As String, ByVal Key2 As String, ByVal Key3 As String, ByVal Order As CodeOrder3, ByRef WriteIn As odsWorkSheet)
            For Each groupe As DefStructureGroupeCellule In Me.GroupeCellules.Values
                Dim osIsEmpty As Boolean = False
                ' Each group gets a fresh row, so a group's cells stay together and the row can be
                ' dropped whole if it is not kept.
                Dim newRow As odsRow = WriteIn.Rows.Add(inRow, Nothing, StartRow)
                With newRow
                    For Each aColumn As DefStructureColumn In groupe.Columns
                        ' The cell is found by the column's StartColumn within the new row.
                        ' Columns that share a StartColumn reach the same cell.
                        Dim Cellule As odsCellule = .Cellules.CellulePosition(aColumn.StartColumn)
                        Dim success As Boolean = True
                        ' Link columns receive all three keys, passed in the sequence the Order
                        ' name spells. For Code2CodeCode3 that is Key2, Key, Key3; for
                        ' Code3Code2Code it is Key3, Key2, Key.
                        If aColumn.IsLink Then
                            Select Case Order
                                Case CodeOrder3.CodeCode2Code3 : Me.SetValue(Cellule, Key, Key2, Key3, aColumn.Column, success)
                                Case CodeOrder3.Code2CodeCode3 : Me.SetValue(Cellule, Key2, Key, Key3, aColumn.Column, success)
                                Case CodeOrder3.CodeCode3Code2 : Me.SetValue(Cellule, Key, Key3, Key2, aColumn.Column, success)
                                Case CodeOrder3.Code2Code3Code : Me.SetValue(Cellule, Key2, Key3, Key, aColumn.Column, success)
                                Case CodeOrder3.Code3Code2Code : Me.SetValue(Cellule, Key3, Key2, Key, aColumn.Column, success)
                                Case CodeOrder3.Code3CodeCode2 : Me.SetValue(Cellule, Key3, Key, Key2, aColumn.Column, success)
                            End Select
                        Else
                            ' Columns with Data equal to 3 read from DataTierce, keyed by the key
                            ' ranked last in the Order name: Key3 for CodeCode2Code3, Key2 for
                            ' CodeCode3Code2, Key for Code2Code3Code.
                            If aColumn.Data = 3 Then
                                ' A column without a Column definition is a computed one. Its
                                ' value is the folder flag or level code of the DataTierce key,
                                ' picked by the suffix of NameCellule.
                                If aColumn.Column Is Nothing Then
                                    Dim elementIsFolder As Boolean = False
                                    Dim levelCode As Integer = 0
                                    ' When DataTierce has no key list, the flag stays False and
                                    ' the level stays 0, and those defaults are what gets written.
                                    Dim keys As String() = Me.DataTierce.Keys
                                    If keys IsNot Nothing Then
                                        Select Case Order
                                            Case CodeOrder3.CodeCode2Code3, CodeOrder3.Code2CodeCode3
                                                elementIsFolder = IsFolder(keys, Key3, Me.DataTierce.CodeDelimitation)
                                                levelCode = GetLevelCode(Key3, Me.DataTierce.CodeDelimitation)
                                            Case CodeOrder3.CodeCode3Code2, CodeOrder3.Code3CodeCode2
                                                elementIsFolder = IsFolder(keys, Key2, Me.DataTierce.CodeDelimitation)
                                                levelCode = GetLevelCode(Key2, Me.DataTierce.CodeDelimitation)
                                            Case CodeOrder3.Code2Code3Code, CodeOrder3.Code3Code2Code
                                                elementIsFolder = IsFolder(keys, Key, Me.DataTierce.CodeDelimitation)
                                                levelCode = GetLevelCode(Key, Me.DataTierce.CodeDelimitation)
                                        End Select
                                    End If
                                    ' Only names ending in ElementIsFolder or ElementLevel are
                                    ' written; any other computed name leaves the cell untouched
                                    ' and success at True.
                                    If aColumn.NameCellule.EndsWith("ElementIsFolder") Then
                                        Me.SetValue(Cellule, Nothing, elementIsFolder, success)
                                    ElseIf aColumn.NameCellule.EndsWith("ElementLevel") Then
                                        Me.SetValue(Cellule, Nothing, levelCode, success)
                                    End If
                                Else
                                    ' Each Order pairs with the same DataTierce key as in the
                                    ' computed branch above, so value cells and folder or level
                                    ' cells describe one element.
                                    Select Case Order
                                        Case CodeOrder3.CodeCode2Code3, CodeOrder3.Code2CodeCode3
                                            Me.SetValue(Cellule, Me.DataTierce, Key3, aColumn.Column, success)
                                        Case CodeOrder3.CodeCode3Code2, CodeOrder3.Code3CodeCode2
                                            Me.SetValue(Cellule, Me.DataTierce, Key2, aColumn.Column, success)
                                        Case CodeOrder3.Code2Code3Code, CodeOrder3.Code3Code2Code
                                            Me.SetValue(Cellule, Me.DataTierce, Key, aColumn.Column, success)
                                    End Select
                                End If
                            Else
                                ' Columns of the main table: computed cells use Me.Keys and Data's
                                ' CodeDelimitation, and take the same last-ranked key as the
                                ' DataTierce branch.
                                If aColumn.Column Is Nothing Then
                                    Dim elementIsFolder As Boolean = False
                                    Dim levelCode As Integer = 0
                                    ' A Nothing Me.Keys leaves the defaults False and 0 in place,
                                    ' as in the DataTierce branch.
                                    If Me.Keys IsNot Nothing Then
                                        Select Case Order
                                            Case CodeOrder3.CodeCode2Code3, CodeOrder3.Code2CodeCode3
                                                elementIsFolder = IsFolder(Me.Keys, Key3, Me.Data.CodeDelimitation)
                                                levelCode = GetLevelCode(Key3, Me.Data.CodeDelimitation)
                                            Case CodeOrder3.CodeCode3Code2, CodeOrder3.Code3CodeCode2
                                                elementIsFolder = IsFolder(Me.Keys, Key2, Me.Data.CodeDelimitation)
                                                levelCode = GetLevelCode(Key2, Me.Data.CodeDelimitation)
                                            Case CodeOrder3.Code2Code3Code, CodeOrder3.Code3Code2Code
                                                elementIsFolder = IsFolder(Me.Keys, Key, Me.Data.CodeDelimitation)
                                                levelCode = GetLevelCode(Key, Me.Data.CodeDelimitation)
                                        End Select
                                    End If
                                    If aColumn.NameCellule.EndsWith("ElementIsFolder") Then
                                        Me.SetValue(Cellule, Nothing, elementIsFolder, success)
                                    ElseIf aColumn.NameCellule.EndsWith("ElementLevel") Then
                                        Me.SetValue(Cellule, Nothing, levelCode, success)
                                    End If
                                Else
                                    ' Value cells of the main table use the key ranked second in
                                    ' the Order name. For example, CodeCode2Code3 and
                                    ' Code3Code2Code both put Key2 in the middle, so both read
                                    ' with Key2.
                                    Select Case Order
                                        Case CodeOrder3.CodeCode2Code3, CodeOrder3.Code3Code2Code : Me.SetValue(Cellule, Key2, aColumn.Column, success)
                                        Case CodeOrder3.CodeCode3Code2, CodeOrder3.Code2Code3Code : Me.SetValue(Cellule, Key3, aColumn.Column, success)
                                        Case CodeOrder3.Code2CodeCode3, CodeOrder3.Code3CodeCode2 : Me.SetValue(Cellule, Key, aColumn.Column, success)
                                    End Select
                                End If
                            End If
                        End If
                        ' The flag becomes True once any column of the group ends with success
                        ' False, and stays True for the rest of the group.
                        osIsEmpty = (osIsEmpty OrElse Not success)
                        ' Checking cancellation after every cell stops long exports quickly; the
                        ' partly filled row is then neither kept nor removed.
                        If Worker IsNot Nothing AndAlso Worker.CancellationPending Then Exit Sub
                    Next
                    ' When the flag is set, the row stays and inRow moves to it, so the next group
                    ' or record is inserted below. Otherwise the row is removed and inRow is
                    ' unchanged.
                    If osIsEmpty Then
                        inRow = newRow
                    Else
                        .Remove()
                    End If
                    If Worker IsNot Nothing AndAlso Worker.CancellationPending Then Exit Sub
                End With
            Next
        End Sub
        ''' <summary>
        ''' Writes one column per group for each matching link record, starting at inCol. Rows are
        ''' reserved below inRow first when the parent writes vertically or there is no parent. The
        ''' key lookup follows the same Order rules as GenerateVertical.
        ''' </summary>
        Public Overrides Sub GenerateHorizontal(ByRef Worker As BackgroundWorker, ByRef StartRow As odsRow, ByVal firstCelluleRowPosition As Integer, ByRef inRow As odsRow, ByRef inCol As Integer, ByVal Key As String, ByRef WriteIn As odsWorkSheet)
            Try
                Dim rowAdded As Integer = 0
                Dim row As odsRow = Nothing
                Dim Keys As KeyDefinition2() = Nothing
                If Order = CodeOrder3.CodeCode2Code3 OrElse Order = CodeOrder3.CodeCode3Code2 Then
                    Keys = Me.DataLink.Keys(Key)
                ElseIf Order = CodeOrder3.Code2Code3Code OrElse Order = CodeOrder3.Code2CodeCode3 Then
                    Keys = Me.DataLink.Keys2(Key)
                Else
                    Keys = Me.DataLink.Keys3(Key)
                End If
                ' With no matching records the method returns before touching the sheet, so no
                ' rows are reserved and inRow stays put.
                If Keys Is Nothing OrElse Keys.Length = 0 Then Exit Sub
                ' Only a vertically writing parent, or none, needs rows reserved here. Otherwise
                ' the rows already exist and writing starts at inRow as is.
                If Me.Parent Is Nothing OrElse Me.Parent.VerticalWrite Then
                    Dim lastRowPosition As Integer = -1
                    For Each Groupe As DefStructureGroupeCellule In Me.GroupeCellules.Values
                        For Each aColonne As DefStructureColumn In Groupe.Columns
                            ' The lowest row used by any column sets how many extra rows one
                            ' element spans.
                            If aColonne.StartRow > lastRowPosition Then lastRowPosition = aColonne.StartRow
                        Next
                    Next
                    ' For example, columns at StartRow 3 and 5 with firstCelluleRowPosition 3 give
                    ' rowAdded = 2. That is two rows copied from the StartRow template, added
                    ' after inRow. The value is clamped at 0 when every StartRow lies above the
                    ' first position.
                    rowAdded = lastRowPosition - firstCelluleRowPosition
                    If rowAdded < 0 Then rowAdded = 0
                    If rowAdded > 0 Then
                        Dim rows(rowAdded - 1) As odsRow
                        For count As Integer = 0 To rows.Length - 1
                            rows(count) = StartRow
                        Next
                        WriteIn.Rows.Add(inRow, rows)
                    End If
                    row = inRow
                Else
                    row = inRow
                End If
                ' Each record becomes one or more columns through WriteElementHorizontal. All
                ' share the same top row, and inCol moves right between them.
                If Me.Order = CodeOrder3.CodeCode2Code3 OrElse Me.Order = CodeOrder3.CodeCode3Code2 Then
                    For i As Integer = 0 To Keys.Length - 1
                        WriteElementHorizontal(Worker, firstCelluleRowPosition, row, inCol, Key, Keys(i).Code, Keys(i).Code2, Me.Order, WriteIn)
                    Next
                ElseIf Me.Order = CodeOrder3.Code2Code3Code OrElse Me.Order = CodeOrder3.Code2CodeCode3 Then
                    For i As Integer = 0 To Keys.Length - 1
                        WriteElementHorizontal(Worker, firstCelluleRowPosition, row, inCol, Keys(i).Code, Key, Keys(i).Code2, Me.Order, WriteIn)
                    Next
                Else
                    For i As Integer = 0 To Keys.Length - 1
                        WriteElementHorizontal(Worker, firstCelluleRowPosition, row, inCol, Keys(i).Code, Keys(i).Code2, Key, Me.Order, WriteIn)
                    Next
                End If
                ' After all columns are written, inRow jumps past the reserved rows. With rowAdded
                ' 2 it moves two rows down, so the next block starts below this one.
                If rowAdded > 0 Then inRow = inRow.GetRow(rowAdded)
            Catch excep As Exception
                ' As in GenerateVertical, errors during cancellation are swallowed and all others
                ' rethrown.
                If Worker IsNot Nothing AndAlso Worker.CancellationPending Then Exit Sub
                Throw excep
            End Try
        End Sub
        ''' <summary>
        ''' Fills one column per cell group at inCol, mapping each column's StartRow to a sheet row
        ''' relative to inRow. The key and source rules are the same as in WriteElementVertical;
        ''' only the cell addressing differs.
        ''' </summary>
        Protected Sub WriteElementHorizontal(ByRef Worker As BackgroundWorker, ByVal firstCelluleRowPosition As Integer, ByRef inRow As odsRow, ByRef inCol As Integer, ByVal Key As String, ByVal Key2 As String, ByVal Key3 As String, ByVal Order As CodeOrder3, ByRef WriteIn As odsWorkSheet)
            For Each groupe As DefStructureGroupeCellule In Me.GroupeCellules.Values
                Dim osIsEmpty As Boolean = False
                For Each aColumn As DefStructureColumn In groupe.Columns
                    ' The sheet row is inRow's position plus the column's offset from the first
                    ' cell row. For example, with inRow at 10, StartRow 5 and
                    ' firstCelluleRowPosition 3, the cell is on row 12, at column inCol.
                    Dim Cellule As odsCellule = WriteIn.Cellule(inRow.GetPosition + aColumn.StartRow - firstCelluleRowPosition, inCol)
                    Dim success As Boolean = True
                    ' Link cells receive the three keys in Order-name sequence, as in the vertical
                    ' writer.
                    If aColumn.IsLink Then
                        Select Case Order
                            Case CodeOrder3.CodeCode2Code3 : Me.SetValue(Cellule, Key, Key2, Key3, aColumn.Column, success)
                            Case CodeOrder3.Code2CodeCode3 : Me.SetValue(Cellule, Key2, Key, Key3, aColumn.Column, success)
                            Case CodeOrder3.CodeCode3Code2 : Me.SetValue(Cellule, Key, Key3, Key2, aColumn.Column, success)
                            Case CodeOrder3.Code2Code3Code : Me.SetValue(Cellule, Key2, Key3, Key, aColumn.Column, success)
                            Case CodeOrder3.Code3Code2Code : Me.SetValue(Cellule, Key3, Key2, Key, aColumn.Column, success)
                            Case CodeOrder3.Code3CodeCode2 : Me.SetValue(Cellule, Key3, Key, Key2, aColumn.Column, success)
                        End Select
                    Else
                        ' Data 3 columns again read DataTierce with the key ranked last in the
                        ' Order name. Computed cells fall back to False and 0 when DataTierce has
                        ' no key list.
                        If aColumn.Data = 3 Then
                            If aColumn.Column Is Nothing Then
                                Dim elementIsFolder As Boolean = False
                                Dim levelCode As Integer = 0
                                Dim keys As String() = Me.DataTierce.Keys
                                If keys IsNot Nothing Then
                                    Select Case Order
                                        Case CodeOrder3.CodeCode2Code3, CodeOrder3.Code2CodeCode3
                                            elementIsFolder = IsFolder(keys, Key3, Me.DataTierce.CodeDelimitation)
                                            levelCode = GetLevelCode(Key3, Me.DataTierce.CodeDelimitation)
                                        Case CodeOrder3.CodeCode3Code2, CodeOrder3.Code3CodeCode2
                                            elementIsFolder = IsFolder(keys, Key2, Me.DataTierce.CodeDelimitation)
                                            levelCode = GetLevelCode(Key2, Me.DataTierce.CodeDelimitation)
                                        Case CodeOrder3.Code2Code3Code, CodeOrder3.Code3Code2Code
                                            elementIsFolder = IsFolder(keys, Key, Me.DataTierce.CodeDelimitation)
                                            levelCode = GetLevelCode(Key, Me.DataTierce.CodeDelimitation)
                                    End Select
                                End If
                                If aColumn.NameCellule.EndsWith("ElementIsFolder") Then
                                    Me.SetValue(Cellule, Nothing, elementIsFolder, success)
                                ElseIf aColumn.NameCellule.EndsWith("ElementLevel") Then
                                    Me.SetValue(Cellule, Nothing, levelCode, success)
                                End If
                            Else
                                ' The key choice matches the computed branch just above, so folder
                                ' or level cells and value cells refer to the same DataTierce
                                ' element.
                                Select Case Order
                                    Case CodeOrder3.CodeCode2Code3, CodeOrder3.Code2CodeCode3
                                        Me.SetValue(Cellule, Me.DataTierce, Key3, aColumn.Column, success)
                                    Case CodeOrder3.CodeCode3Code2, CodeOrder3.Code3CodeCode2
                                        Me.SetValue(Cellule, Me.DataTierce, Key2, aColumn.Column, success)
                                    Case CodeOrder3.Code2Code3Code, CodeOrder3.Code3Code2Code
                                        Me.SetValue(Cellule, Me.DataTierce, Key, aColumn.Column, success)
                                End Select
                            End If
                        Else
                            ' Main-table computed cells use Me.Keys with Data's CodeDelimitation
                            ' and the last-ranked key.
                            If aColumn.Column Is Nothing Then
                                Dim elementIsFolder As Boolean = False
                                Dim levelCode As Integer = 0
                                If Me.Keys IsNot Nothing Then
                                    Select Case Order
                                        Case CodeOrder3.CodeCode2Code3, CodeOrder3.Code2CodeCode3
                                            elementIsFolder = IsFolder(Me.Keys, Key3, Me.Data.CodeDelimitation)
                                            levelCode = GetLevelCode(Key3, Me.Data.CodeDelimitation)
                                        Case CodeOrder3.CodeCode3Code2, CodeOrder3.Code3CodeCode2
                                            elementIsFolder = IsFolder(Me.Keys, Key2, Me.Data.CodeDelimitation)
                                            levelCode = GetLevelCode(Key2, Me.Data.CodeDelimitation)
                                        Case CodeOrder3.Code2Code3Code, CodeOrder3.Code3Code2Code
                                            elementIsFolder = IsFolder(Me.Keys, Key, Me.Data.CodeDelimitation)
                                            levelCode = GetLevelCode(Key, Me.Data.CodeDelimitation)
                                    End Select
                                End If
                                If aColumn.NameCellule.EndsWith("ElementIsFolder") Then
                                    Me.SetValue(Cellule, Nothing, elementIsFolder, success)
                                ElseIf aColumn.NameCellule.EndsWith("ElementLevel") Then
                                    Me.SetValue(Cellule, Nothing, levelCode, success)
                                End If
                            Else
                                ' Main-table value cells take the key ranked second in the Order
                                ' name, as in the vertical writer.
                                Select Case Order
                                    Case CodeOrder3.CodeCode2Code3, CodeOrder3.Code3Code2Code : Me.SetValue(Cellule, Key2, aColumn.Column, success)
                                    Case CodeOrder3.CodeCode3Code2, CodeOrder3.Code2Code3Code : Me.SetValue(Cellule, Key3, aColumn.Column, success)
                                    Case CodeOrder3.Code2CodeCode3, CodeOrder3.Code3CodeCode2 : Me.SetValue(Cellule, Key, aColumn.Column, success)
                                End Select
                            End If
                        End If
                    End If
                    ' Any column reporting success False marks the group, and that decides whether
                    ' the column position advances.
                    osIsEmpty = (osIsEmpty OrElse Not success)
                    If Worker IsNot Nothing AndAlso Worker.CancellationPending Then Exit Sub
                Next
                ' Unlike the vertical writer, nothing is removed here. The cells of an unmarked
                ' group stay where they are, and the next group writes into the same column.
                If osIsEmpty Then
                    inCol += 1
                End If
                ' Cancellation is checked per group as well as per cell, so an export stops
                ' between groups without another pass.
                If Worker IsNot Nothing AndAlso Worker.CancellationPending Then Exit Sub
            Next
        End Sub

    End Class

#End Region ' Def structures

End Class
