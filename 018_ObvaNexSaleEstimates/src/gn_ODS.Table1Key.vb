' Binds a template sheet's named cells to table columns, lists the cell names a template may
' define, and writes one block per key into an output sheet. In DefStructureTable1Key, each key is
' written by this table first and then by each SubTable entry in list order; cell names are the
' prefix joined to a column or flag name. Rows or columns advance through the ByRef inRow and
' inCol passed down the recursion. A BackgroundWorker, when given, receives progress and can
' cancel the run, and any exception raised while cancellation is pending is dropped.
' DefStructureTable2Keys only lists names, for a table plus a link table.
Imports System.ComponentModel
Imports System.Windows.Forms
Imports ObvaNex.Library
Imports ObvaNex.Library.Translation.Message

Partial Public Class gn_ODS
    Implements IGenerate

    Partial Private Class DefStructureTable1Key
        Inherits DefStructureTableInitial
        ''' <summary>
        ''' Returns the base table as ITable1 so its Columns collection can be used for name
        ''' matching below.
        ''' </summary>
        Public ReadOnly Property Data As ITable1
            Get
                Return (MyBase.Data)
            End Get
        End Property
        ''' <summary>
        ''' Child tables written after this table for every key, in list order; their What values
        ''' also make up the "(A+B)" part of the labels built by both GetParameters overloads.
        ''' </summary>
        Public SubTable As New List(Of DefStructureTableInitial)

        ''' <summary>
        ''' Prepended to every cell name looked up or listed, so several tables can share one
        ''' template; an empty prefix leaves the names bare.
        ''' </summary>
        Private mPrefix As String = ""

        ''' <summary>
        ''' With GetParameters True the object is built only to list names, so no template cell is
        ''' bound.
        ''' </summary>
        Public Sub New(ByRef gODS As gn_ODS, ByVal What As TableName, ByVal IsTablePrincipal As Boolean, ByVal GetParameters As Boolean, ByVal Prefix As String, ByRef ModeleIs As odsWorkSheet)
            MyBase.New(gODS, What, IsTablePrincipal, ModeleIs)
            ' The check runs after MyBase.New has already received gODS.
            If gODS Is Nothing Then Throw New ExceptionTranslated(UNDEFINED1P, "gODS")
            Me.mPrefix = Prefix
            If GetParameters Then Exit Sub
            ' The named cell only has to exist to switch the table to horizontal writing; its
            ' content is not read.
            If gODS.mNamedCellules.Contains(Prefix & "IsHorizontal") Then Me.VerticalWrite = False
            Dim C As odsAddress
            ' A column is bound only if a cell with the prefixed name exists; for example, prefix
            ' "Sale_" and column "Amount" look up "Sale_Amount". Columns without a matching cell
            ' are left out without an error.
            For I As Integer = 0 To Me.Data.Columns.Count - 1
                C = gODS.mNamedCellules.NamedCellule(Prefix & Me.Data.Columns(I).Name)
                If C IsNot Nothing Then
                    Me.Add(C, 1, Me.Data.Columns(I), False)
                End If
            Next

            ' These two flag cells are bound with Nothing as the column, so they do not map to any
            ' column of Data.
            C = gODS.mNamedCellules.NamedCellule(Prefix & "ElementIsFolder")
            If C IsNot Nothing Then Me.Add(C, 1, Nothing, False)

            C = gODS.mNamedCellules.NamedCellule(Prefix & "ElementLevel")
            If C IsNot Nothing Then Me.Add(C, 1, Nothing, False)
        End Sub

        ''' <summary>
        ''' Empties the child list before the base cleanup runs.
        ''' </summary>
        Public Overrides Sub Dispose()
            If Me.SubTable IsNot Nothing Then
                Me.SubTable.Clear()
            End If
            MyBase.Dispose()
        End Sub

        ''' <summary>
        ''' Flattened name list, indented by Before. With children B and C, the header reads "[---A
        ''' (B+C)---]". Each child's entries follow with three more spaces of indent, so nesting
        ''' depth shows as indentation.
        ''' </summary>
        Public Overrides Function GetParameters(ByVal Before As String) As String()
            Dim mR As New List(Of String)
            Dim T As String = What.ToString
            If Me.SubTable.Count > 0 Then
                T &= " ("
                For I As Integer = 0 To Me.SubTable.Count - 1
                    If I > 0 Then T &= "+"
                    T &= Me.SubTable(I).What.ToString
                Next
                T &= ")"
            End If
            mR.Add(Before & "[---" & T & "---]")
            mR.Add(Before & mPrefix & "IsHorizontal")
            mR.Add(Before & mPrefix & "ElementIsFolder")
            mR.Add(Before & mPrefix & "ElementLevel")
            ' ElementStart is listed here, but only the horizontal range writer reads it.
            mR.Add(Before & mPrefix & "ElementStart")
            If Me.Data.Columns IsNot Nothing Then
                ' KeysAll can return Nothing, and then no column names are added.
                Dim T2 As String() = Me.Data.Columns.KeysAll
                If T2 IsNot Nothing Then
                    For I2 As Integer = 0 To T2.Length - 1
                        mR.Add(Before & mPrefix & T2(I2))
                    Next
                End If
            End If
            For I As Integer = 0 To Me.SubTable.Count - 1
                mR.AddRange(Me.SubTable(I).GetParameters(Before & "   "))
            Next
            Return mR.ToArray
        End Function

        ''' <summary>
        ''' Same names as the string overload, built as a tree instead: one node, with image 2, per
        ''' table, and a child node per name. Each SubTable adds its own node under this one.
        ''' </summary>
        Public Overrides Sub GetParameters(ByRef Into As System.Windows.Forms.TreeNode)
            Dim T As String = What.ToString
            If Me.SubTable.Count > 0 Then
                T &= " ("
                For I As Integer = 0 To Me.SubTable.Count - 1
                    If I > 0 Then T &= "+"
                    T &= Me.SubTable(I).What.ToString
                Next
                T &= ")"
            End If
            Dim Ts As TreeNode = Into.Nodes.Add(T)
            Ts.ImageIndex = 2
            Ts.SelectedImageIndex = 2
            Ts.Nodes.Add(mPrefix & "IsHorizontal")
            Ts.Nodes.Add(mPrefix & "ElementIsFolder")
            Ts.Nodes.Add(mPrefix & "ElementLevel")
            Ts.Nodes.Add(mPrefix & "ElementStart")
            If Me.Data.Columns IsNot Nothing Then
                Dim T2 As String() = Me.Data.Columns.KeysAll
                If T2 IsNot Nothing Then
                    For I2 As Integer = 0 To T2.Length - 1
                        Ts.Nodes.Add(mPrefix & T2(I2))
                    Next
                End If
            End If
            For I As Integer = 0 To Me.SubTable.Count - 1
                Me.SubTable(I).GetParameters(Ts)
            Next
        End Sub

        ''' <summary>
        ''' Writes one key when this table is itself a child inside a vertical run. A vertical child
        ''' keeps writing downward from inRow. A horizontal child starts at the leftmost StartColumn
        ''' among that child's columns and at the topmost StartRow among this table's columns. 99999
        ''' is only a starting minimum; it is passed on unchanged if no columns are bound.
        ''' </summary>
        Public Overrides Sub GenerateVertical(ByRef Worker As BackgroundWorker, ByRef StartRow As odsRow, ByRef inRow As odsRow, ByVal Key As String, ByRef WriteIn As odsWorkSheet)
            Try
                Me.WriteElementVertical(Worker, StartRow, inRow, Key, WriteIn)
                Dim StartColumn As Integer
                Dim mR As Integer
                For I As Integer = 0 To Me.SubTable.Count - 1
                    If Me.SubTable(I).VerticalWrite Then
                        Me.SubTable(I).GenerateVertical(Worker, StartRow, inRow, Key, WriteIn)
                    Else
                        StartColumn = 99999
                        For Each GC As DefStructureGroupeCellule In Me.SubTable(I).GroupeCellules.Values
                            For Each Col As DefStructureColumn In GC.Columns
                                If Col.StartColumn < StartColumn Then StartColumn = Col.StartColumn
                            Next
                        Next
                        mR = 99999
                        For Each GC As DefStructureGroupeCellule In Me.GroupeCellules.Values
                            For Each Col As DefStructureColumn In GC.Columns
                                If Col.StartRow < mR Then mR = Col.StartRow
                            Next
                        Next
                        Me.SubTable(I).GenerateHorizontal(Worker, StartRow, mR, inRow, StartColumn, Key, WriteIn)
                    End If
                Next
            Catch ex As Exception
                ' An error during a requested cancellation ends the call quietly; any other error
                ' is raised again.
                If Worker IsNot Nothing AndAlso Worker.CancellationPending Then Exit Sub
                Throw ex
            End Try
        End Sub

        ''' <summary>
        ''' Writes Keys(StartWork) through Keys(EndWork) inclusive, starting at StartRow. inRow is
        ''' passed ByRef, so each write moves it on for the next key. Progress example: StartWork 0
        ''' and EndWork 4 give Total 4, and after key 2 the report is CInt(2/4*100) = 50. If
        ''' StartWork equals EndWork, Total is 0, so only 0 and 100 are reported.
        ''' </summary>
        Public Overloads Sub GenerateVertical(ByRef Worker As BackgroundWorker, ByRef StartRow As odsRow, ByVal StartWork As Integer, ByVal EndWork As Integer, ByRef WriteIn As odsWorkSheet)
            Try
                Dim inRow As odsRow = StartRow
                Dim Total As Integer = EndWork - StartWork
                ' Reports 0 before the first key so the worker's progress starts from a known
                ' value.
                If Worker IsNot Nothing Then Worker.ReportProgress(0)
                For I As Integer = StartWork To EndWork
                    Me.WriteElementVertical(Worker, StartRow, inRow, Keys(I), WriteIn)
                    ' StartColumn and mR are worked out again for each child on every key, the
                    ' same way as in the per-key overload.
                    Dim StartColumn, mR As Integer
                    For J As Integer = 0 To Me.SubTable.Count - 1
                        If Me.SubTable(J).VerticalWrite Then
                            Me.SubTable(J).GenerateVertical(Worker, StartRow, inRow, Keys(I), WriteIn)
                        Else
                            StartColumn = 99999
                            For Each GC As DefStructureGroupeCellule In Me.SubTable(J).GroupeCellules.Values
                                For Each Col As DefStructureColumn In GC.Columns
                                    If Col.StartColumn < StartColumn Then StartColumn = Col.StartColumn
                                Next
                            Next
                            mR = 99999
                            For Each GC As DefStructureGroupeCellule In Me.GroupeCellules.Values
                                For Each Col As DefStructureColumn In GC.Columns
                                    If Col.StartRow < mR Then mR = Col.StartRow
                                Next
                            Next
                            Me.SubTable(J).GenerateHorizontal(Worker, StartRow, mR, inRow, StartColumn, Keys(I), WriteIn)
                        End If
                    Next
                    If Worker IsNot Nothing AndAlso Total > 0 Then
                        Worker.ReportProgress(CInt((I - StartWork) / Total * 100))
                        ' Cancellation is checked only after a whole key is written and only when
                        ' Total > 0. Leaving here also skips the row removal and the final 100
                        ' report.
                        If Worker.CancellationPending Then Exit Sub
                    End If
                Next
                ' Runs once, after every key has been written. A cancelled run never gets here, so
                ' StartRow stays in the sheet.
                WriteIn.Rows.Remove(StartRow, -1)
                If Worker IsNot Nothing Then Worker.ReportProgress(100)
            Catch ex As Exception
                If Worker IsNot Nothing AndAlso Worker.CancellationPending Then Exit Sub
                Throw ex
            End Try
        End Sub

        ''' <summary>
        ''' Writes one key across columns at firstCelluleRowPosition and moves inCol on through
        ''' ByRef. Children are given this table's topmost StartRow, not the row passed in. A
        ''' vertical child cannot follow a horizontal one, so it raises an error.
        ''' </summary>
        Public Overrides Sub GenerateHorizontal(ByRef Worker As BackgroundWorker, ByRef StartRow As odsRow, ByVal firstCelluleRowPosition As Integer, ByRef inRow As odsRow, ByRef inCol As Integer, ByVal Key As String, ByRef WriteIn As odsWorkSheet)
            Try
                Me.WriteElementHorizontal(Worker, firstCelluleRowPosition, inRow, inCol, Key, WriteIn)
                Dim mR As Integer
                For I As Integer = 0 To Me.SubTable.Count - 1
                    If Me.SubTable(I).VerticalWrite Then
                        Throw New Exception("Cannot generate vertical table after horizontal table")
                    End If
                    mR = 99999
                    For Each GC As DefStructureGroupeCellule In Me.GroupeCellules.Values
                        For Each Col As DefStructureColumn In GC.Columns
                            If Col.StartRow < mR Then mR = Col.StartRow
                        Next
                    Next
                    ' inCol is shared, so each child continues in the columns after what this
                    ' table just wrote.
                    Me.SubTable(I).GenerateHorizontal(Worker, StartRow, mR, inRow, inCol, Key, WriteIn)
                Next
            Catch ex As Exception
                If Worker IsNot Nothing AndAlso Worker.CancellationPending Then Exit Sub
                Throw ex
            End Try
        End Sub

        ''' <summary>
        ''' Horizontal writing for Keys(StartWork) through Keys(EndWork). It begins at column 1
        ''' unless an ElementStart cell exists; that cell is looked up in the workbook's sheet
        ''' names, not in the collection the constructor uses. Unlike the vertical range writer,
        ''' this method removes no row at the end.
        ''' </summary>
        Public Overloads Sub GenerateHorizontal(ByRef Worker As BackgroundWorker, ByRef StartRow As odsRow, ByVal StartWork As Integer, ByVal EndWork As Integer, ByRef WriteIn As odsWorkSheet)
            Try
                Dim inRow As odsRow = StartRow
                Dim Total As Integer = EndWork - StartWork
                If Worker IsNot Nothing Then Worker.ReportProgress(0)
                Dim inCol As Integer = 1
                If Me.gODS.mOds.WorkSheets.NamedCellules.Contains(Me.mPrefix & "ElementStart") Then
                    inCol = Me.gODS.mOds.WorkSheets.NamedCellules.NamedCellule(Me.mPrefix & "ElementStart").StartColumn
                End If
                ' The topmost StartRow of this table's columns. Bound columns do not change
                ' between keys, so it is found once before the loop.
                Dim mR As Integer = 99999
                For Each GC As DefStructureGroupeCellule In Me.GroupeCellules.Values
                    For Each Col As DefStructureColumn In GC.Columns
                        If Col.StartRow < mR Then mR = Col.StartRow
                    Next
                Next
                For I As Integer = StartWork To EndWork
                    Me.WriteElementHorizontal(Worker, mR, inRow, inCol, Keys(I), WriteIn)
                    For J As Integer = 0 To Me.SubTable.Count - 1
                        If Me.SubTable(J).VerticalWrite Then
                            ' The check runs for each key, so an error comes only after at least
                            ' one key has been written.
                            Throw New Exception("Cannot generate vertical table after horizontal table")
                        End If
                        Me.SubTable(J).GenerateHorizontal(Worker, StartRow, mR, inRow, inCol, Keys(I), WriteIn)
                    Next
                    If Worker IsNot Nothing AndAlso Total > 0 Then
                        Worker.ReportProgress(CInt((I - StartWork) / Total * 100))
                        ' A cancelled run returns here without the final 100 report.
                        If Worker.CancellationPending Then Exit Sub
                    End If
                Next
                If Worker IsNot Nothing Then Worker.ReportProgress(100)
            Catch ex As Exception
                If Worker IsNot Nothing AndAlso Worker.CancellationPending Then Exit Sub
                Throw ex
            End Try
        End Sub

    End Class

    Partial Private Class DefStructureTable2Keys
        Inherits DefStructureTableInitial

        ''' <summary>
        ''' Unlike the one-key table, names carry the table's Index. For example, prefix "P_", Index
        ''' 2 and column "Qty" give "P_Table2_Qty", and link columns give "P_Link2_Qty". No
        ''' ElementStart name is listed and no child tables are visited.
        ''' </summary>
        Public Overrides Function GetParameters(ByVal Before As String) As String()
            Dim mR As New List(Of String)
            mR.Add(Before & "[---" & What.ToString & "---]")
            mR.Add(Before & mPrefix & "Table" & Index & "_IsHorizontal")
            mR.Add(Before & mPrefix & "Table" & Index & "_ElementIsFolder")
            mR.Add(Before & mPrefix & "Table" & Index & "_ElementLevel")
            If Me.Data IsNot Nothing Then
                Dim T As String() = Me.Data.Columns.KeysAll
                For I As Integer = 0 To T.Length - 1
                    mR.Add(Before & mPrefix & "Table" & Index & "_" & T(I))
                Next
            End If
            ' Link column names are listed only when DataLink is set, after all main-table names.
            If Me.DataLink IsNot Nothing Then
                Dim T As String() = Me.DataLink.Columns.KeysAll
                For I As Integer = 0 To T.Length - 1
                    mR.Add(Before & mPrefix & "Link" & Index & "_" & T(I))
                Next
            End If
            Return mR.ToArray
        End Function

        ''' <summary>
        ''' Tree form of the same names: one node with image 2, and a child node per name.
        ''' </summary>
        Public Overrides Sub GetParameters(ByRef Into As System.Windows.Forms.TreeNode)
            Dim Ts As TreeNode = Into.Nodes.Add(What.ToString)
            Ts.ImageIndex = 2
            Ts.SelectedImageIndex = 2
            Ts.Nodes.Add(mPrefix & "Table" & Index & "_IsHorizontal")
            Ts.Nodes.Add(mPrefix & "Table" & Index & "_ElementIsFolder")
            Ts.Nodes.Add(mPrefix & "Table" & Index & "_ElementLevel")
            If Me.Data IsNot Nothing Then
                Dim T As String() = Me.Data.Columns.KeysAll
                ' Here a Nothing result from KeysAll just skips the main-table names.
                If T IsNot Nothing Then
                    For I As Integer = 0 To T.Length - 1
                        Ts.Nodes.Add(mPrefix & "Table" & Index & "_" & T(I))
                    Next
                End If
            End If
            If Me.DataLink IsNot Nothing Then
                Dim T As String() = Me.DataLink.Columns.KeysAll
                For I As Integer = 0 To T.Length - 1
                    Ts.Nodes.Add(mPrefix & "Link" & Index & "_" & T(I))
                Next
            End If
        End Sub

    End Class

End Class
