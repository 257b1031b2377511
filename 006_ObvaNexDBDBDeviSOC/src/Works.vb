' Loads a read-only, in-memory table of works from a tab-separated text file and gives each row a
' hierarchical code. The constructor sets "." as the code delimiter and marks the table read-only,
' and Initializes then defines the columns and reads the file line by line. Each code is rebuilt
' from the closest earlier reference that is a prefix of it, continuation lines are added to the
' previous row's description, and units are mapped onto the shared Dimensions table, which creates
' any unit it does not yet know. After MakeKeys, folder rows have their price and quantity hidden.
Imports ObvaNex.Library
Imports System.IO
Imports ObvaNex.Library.Generals

Public Class Works
    Inherits ObvaNex.Library.Plugin_DB_Memory
    ''' <summary>
    ''' Taken from the DefinePlugin in Initializes and used both for default units and for resolving
    ''' or registering units.
    ''' </summary>
    Dim mDimensions As ObvaNex.Library.Dimensions

    Sub New()
        Me.mCodeFormat = ""
        Me.mCodeDelimitation = "."
        Me.mAutoResizeCodeFormat = False
        Me.mReadOnly = True
    End Sub

    Public Overrides Function Initializes(ByRef MyDefPlugin As ObvaNex.Library.IDefinePlugin) As Boolean
        MyBase.Initializes(MyDefPlugin)
        mDimensions = CType(MyDefPlugin, DefinePlugin).Dimensions

        Dim aColumn As Library.Column

        aColumn = mColumns.Add("Title", "Title", mNameTable)
        aColumn.Type = Library.ColumnTypeDefinition.Strings
        aColumn = mColumns.Add("Description", "Description", mNameTable)
        aColumn.Type = Library.ColumnTypeDefinition.Strings
        aColumn = mColumns.Add("Unit", "Unit", mNameTable)
        aColumn.Type = Library.ColumnTypeDefinition.Strings

        aColumn = mColumns.Add("Hidden", "Hidden", mNameTable)
        aColumn.Type = Library.ColumnTypeDefinition.Booleans
        aColumn = mColumns.Add("HiddenCode", "HiddenCode", mNameTable)
        aColumn.Type = Library.ColumnTypeDefinition.Booleans
        aColumn = mColumns.Add("HiddenPrice", "HiddenPrice", mNameTable)
        aColumn.Type = Library.ColumnTypeDefinition.Booleans
        aColumn = mColumns.Add("HiddenQty", "HiddenQty", mNameTable)
        aColumn.Type = Library.ColumnTypeDefinition.Booleans

        aColumn = mColumns.Add("Price_Purchase", "Price_Purchase", mNameTable)
        aColumn.Type = Library.ColumnTypeDefinition.Values
        aColumn = mColumns.Add("Price_Production", "Price_Production", mNameTable)
        aColumn.Type = Library.ColumnTypeDefinition.Values
        aColumn = mColumns.Add("Price_Unit", "Price_Unit", mNameTable)
        aColumn.Type = Library.ColumnTypeDefinition.Values
        aColumn = mColumns.Add("Price_UnitTTC", "Price_UnitTTC", mNameTable)
        aColumn.Type = Library.ColumnTypeDefinition.Values

        aColumn = mColumns.Add("Reference", "Reference", mNameTable)
        aColumn.Type = Library.ColumnTypeDefinition.Strings


        Dim mFile As StreamReader = New StreamReader(MyDefPlugin.FileName, System.Text.Encoding.GetEncoding(28591))
        ' Maps raw unit text (case-insensitive) to the resolved dimension unit, so each distinct
        ' spelling is looked up or created only once per load.
        Dim nomenclaturesUnit As Dictionary(Of String, String) = New Dictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)
        ' references and nomenclatures are parallel: index p holds a raw file code and the built
        ' code that was made from it.
        Dim references As New Specialized.StringCollection
        Dim nomenclatures As New Specialized.StringCollection
        Try
            ' Discards the header line.
            mFile.ReadLine()
            While Not mFile.EndOfStream
                Dim aLine As String() = Split(mFile.ReadLine, Chr(9))
                ' A line with fewer than the four fields read ends the whole load; it is not just
                ' skipped.
                If aLine.Length < 4 Then Exit While

                ' A line whose first field is empty continues the last row read, and its third
                ' field goes to that row's Description; before any row exists, such a line is
                ' dropped.
                If aLine(0).Length = 0 Then
                    If nomenclatures.Count > 0 Then Me.mRows(nomenclatures(nomenclatures.Count - 1)).Add1("Description", aLine(2).Trim)
                Else
                    Dim aRow As New Library.Row

                    Dim nom As String = aLine(0)

                    ' Scanning from the newest entry backwards, the first earlier raw code that is
                    ' a strict prefix supplies its built code, with the delimiter added if
                    ' missing: after "A1" and "A12" (built "A1.2"), "A123" matches "A12" first and
                    ' becomes "A1.2.3".
                    If references.Count > 0 Then
                        For p As Integer = references.Count - 1 To 0 Step -1
                            If nom.Length > references(p).Length AndAlso nom.StartsWith(references(p)) Then
                                If nom.Substring(references(p).Length, 1) = mCodeDelimitation Then
                                    nom = nomenclatures(p) + nom.Substring(references(p).Length)
                                Else
                                    nom = nomenclatures(p) + mCodeDelimitation + nom.Substring(references(p).Length)
                                End If
                                Exit For
                            End If
                        Next
                    End If
                    ' The raw code is stored, not the built one, so prefix tests always compare
                    ' file codes with file codes.
                    references.Add(aLine(0))
                    nomenclatures.Add(nom)
                    aRow.Add1(Me.mNameColumnOfCode, nom)

                    aRow.Add1("Reference", aLine(0))


                    aRow.Add1("Title", aLine(1).Trim)
                    ' An empty title is stored as a single space rather than left empty.
                    If aRow.Item1("Title").Length = 0 Then aRow.Item("Title") = " "

                    ' A numeric fourth field, like an empty one, is not used as a unit, and the
                    ' row gets the Unit of dimension row "008.001" instead.
                    If IsNumeric(aLine(3)) Then
                        aRow.Add1("Unit", CType(mDimensions.Rows("008.001").Item("Unit"), String))
                    Else
                        aRow.Add1("Unit", aLine(3))
                        If aRow.Item1("Unit").Length = 0 Then aRow.Item("Unit") = mDimensions.Rows("008.001").Item("Unit")

                    End If

                    aRow.Add4("Hidden", False)
                    aRow.Add4("HiddenCode", False)
                    aRow.Add4("HiddenPrice", False)
                    aRow.Add4("HiddenQty", False)
                    aRow.Add3("Price_Purchase", 0)
                    aRow.Add3("Price_Production", 0)
                    aRow.Add3("Price_Unit", 0)
                    aRow.Add3("Price_UnitTTC", 0)

                    ' When no dimension has the converted unit, a new dimension is added with that
                    ' unit at factor 1 using Multiply, and the row's Unit is then replaced by the
                    ' mapped unit.
                    Dim aUnit As String = Library.DimensionsGeneric.ConvertUnit(aRow.Item("Unit"))
                    Dim aDimRow As Library.Row = mDimensions.GetRowByUnit(aUnit)
                    If Not nomenclaturesUnit.ContainsKey(aRow.Item("Unit")) Then
                        If aDimRow Is Nothing Then
                            Dim aData As Library.DimensionProtected = mDimensions.AddDimension(aUnit)
                            aData = mDimensions.AddUnit(aData, aUnit, aUnit, 1, Library.ModeConversion.Multiply)
                            nomenclaturesUnit.Add(aRow.Item("Unit"), aData.Unit)
                        Else
                            nomenclaturesUnit.Add(aRow.Item("Unit"), aDimRow.Item("Unit"))
                        End If
                    End If
                    aRow.Item("Unit") = nomenclaturesUnit.Item(aRow.Item("Unit"))

                    ' Rows are keyed by the built hierarchical code, not by the raw reference.
                    Me.mRows.Add(aRow.Item(mNameColumnOfCode), aRow)
                End If
            End While
        Catch ex As Exception
            mFile.Close()
            Throw ex
        End Try
        mFile.Close()
        ' A failure in MakeKeys is both sent to the plugin's error handler and shown, and
        ' Initializes returns False.
        Try
            Me.MakeKeys()
        Catch ex As Exception
            Me.MyDefPlugin.SendErr(New Exception("Error to create keys in " & mNameTable, ex))
            MsgBox("Error to create keys in " & mNameTable)
            Return False
        End Try
        ' Folder rows are only headings, so their price and quantity are flagged hidden.
        If Not mKeys Is Nothing Then
            For i As Integer = 0 To mKeys.Length - 1
                If IsFolder(mKeys, i, Me.mCodeDelimitation) Then
                    Dim aRow As Library.Row = mRows.Item(mKeys(i))
                    aRow.Item("HiddenPrice") = True
                    aRow.Item("HiddenQty") = True
                End If
            Next
        End If
        Return True
    End Function

End Class
