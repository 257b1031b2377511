' Exposes a read-only article catalogue as a two-level tree of folders and items. Folders come
' from each article's family and sub-family columns, and items are addressed as
' "family.subfamily.reference". Initializes reads the table schema, maps database columns to
' application names, and then calls MakeKeys. MakeKeys builds the folder map and the unit
' conversion map that GetKeys, the filter rewrite and both Rows properties later share. Folder
' codes get synthetic rows. Item codes are cut to their last segment before the base lookup, and
' the catalogue unit is then swapped for the application unit.
Imports ObvaNex.Library
Imports System.Data.Common

Public Class Works_ancien
    Inherits Plugin_DB

    ''' <summary>
    ''' Starts read-only. Initializes later replaces this flag with the plugin definition's setting.
    ''' </summary>
    Public Sub New()
        MyBase.mCodeFormat = ""
        MyBase.mCodeDelimitation = "."
        MyBase.mAutoResizeCodeFormat = False
        MyBase.mReadOnly = True       'By default in secure mode
    End Sub

    ''' <summary>
    ''' Unit table from the plugin definition. It gives the default unit for blank units and
    ''' folders, and it gains a new dimension for each catalogue unit it cannot match.
    ''' </summary>
    Private mDimensions As Dimensions
    ''' <summary>
    ''' Maps each folder code to its display title, e.g. "MAC" to "MAC" and "MAC.BRI" to "BRI".
    ''' Lookups ignore case.
    ''' </summary>
    Private mFolders As New Dictionary(Of String, String)(System.StringComparer.CurrentCultureIgnoreCase)
    ''' <summary>
    ''' Maps the raw unit text stored in the catalogue to the application unit it converts to.
    ''' Lookups must use the exact raw text, including an empty string.
    ''' </summary>
    Private mUnitConvertion As New SerializableDictionary(Of String, String)

    ''' <summary>
    ''' Returns False when there is no connection, when a column cannot be added or when MakeKeys
    ''' throws. Every later call relies on mColumns, the keys and the folder and unit maps that this
    ''' method builds.
    ''' </summary>
    Public Overrides Function Initializes(ByRef MyDefPlugin As Library.IDefinePlugin) As Boolean
        mDimensions = CType(MyDefPlugin, DefinePlugin).Dimensions

        mNameTable = "ARTICLE"
        mNameColumnOfCode = "REFERENCE"
        mTypeQuerySQL = TypeQuerySQL.TOP
        ' Maps each database column name to its application name. Unmapped columns keep their
        ' database name.
        mConvertNameColumns.Add("REFERENCE", "Reference", mNameTable)
        mConvertNameColumns.Add("DESIGN", "Title", mNameTable)
        mConvertNameColumns.Add("DESIGN_LONGUE", "Description", mNameTable)
        mConvertNameColumns.Add("UNITEVENTE", "Unit", mNameTable)
        mConvertNameColumns.Add("PRIXA", "Price_Purchase", mNameTable)
        mConvertNameColumns.Add("PRIXV", "Price_Unit", mNameTable)
        mConvertNameColumns.Add("CODETVA", "Price_CodeVAT", mNameTable)
        mConvertNameColumns.Add("PRIXTTC", "Price_UnitTTC", mNameTable)
        ' Stored before any error can occur, so that the SendErr calls below and in GetKeys can
        ' reach the plugin definition.
        Me.MyDefPlugin = MyDefPlugin

        mConnexion = MyDefPlugin.Connexion(mIndexConnexion)
        If mConnexion Is Nothing Then Return False

        mReadOnly = MyDefPlugin.ReadOnly

        'Create columns
        Dim MyDataAdapter As DbDataAdapter = GetAdapter("SELECT TOP 1 * FROM [" & mNameTable & "];", mConnexion)
        ' One row is enough, because only the column schema of the filled table is used.
        Dim tableORatrix As New DataTable(mNameTable, mNameTable)
        MyDataAdapter.Fill(tableORatrix)
        MyDataAdapter.Dispose()
        Dim iCol As Integer
        Dim nomCol As String
        Dim NewColumn As Column
        mColumns = New Columns(mNameTable)
        For iCol = 0 To tableORatrix.Columns.Count - 1
            nomCol = tableORatrix.Columns(iCol).ColumnName
            'Create column
            If mConvertNameColumns.ContainsKey(nomCol) Then
                NewColumn = mColumns.Add(mConvertNameColumns(nomCol).ColumnNameInDevisCAD, nomCol, mConvertNameColumns(nomCol).NameOfTableInDB)
            Else
                NewColumn = mColumns.Add(nomCol, nomCol, mNameTable)
            End If

            If NewColumn Is Nothing Then
                tableORatrix.Dispose()
                Return False
            End If

            ' When the filled table reports no primary key, a column named "code" or "id" in any
            ' letter case becomes the key instead.
            If tableORatrix.PrimaryKey Is Nothing OrElse tableORatrix.PrimaryKey.Length = 0 Then
                If nomCol.ToLower = "code" OrElse nomCol.ToLower = "id" Then
                    NewColumn.IsPrimaryKey = True    'It's a primary key
                    NewColumn.Unique = True
                End If
            ElseIf Array.IndexOf(tableORatrix.PrimaryKey, tableORatrix.Columns(iCol)) >= 0 Then
                NewColumn.IsPrimaryKey = True    'It's a primary key
                NewColumn.Unique = True
            End If

            'Dimension and converte type
            NewColumn.Type = SQL.DataTypeToColumnTypeDefinition(tableORatrix.Columns(iCol).DataType)

            If NewColumn.Type = ColumnTypeDefinition.String Then
                ' Compares the database column name, not the mapped application name. Strings get
                ' 255 characters unless the name contains "description" or equals "observation".
                If tableORatrix.Columns(iCol).ColumnName.ToLower() = "unit" Then
                    NewColumn.MaxLength = 4
                ElseIf (Not tableORatrix.Columns(iCol).ColumnName.ToLower().Contains("description")) And tableORatrix.Columns(iCol).ColumnName.ToLower() <> "observation" Then
                    NewColumn.MaxLength = 255
                End If
            ElseIf NewColumn.Type = ColumnTypeDefinition.None Then
                ' An unknown type is reported, but the column stays in mColumns and initialization
                ' goes on.
                Me.MyDefPlugin.SendErr("Type not reconized :'" & tableORatrix.Columns(iCol).DataType.Name & "' in column :'" & tableORatrix.Columns(iCol).ColumnName & "' for '" & mNameTable & "' . Verify your source code.")
                MsgBox("Type not reconized :'" & tableORatrix.Columns(iCol).DataType.Name & "' in column :'" & tableORatrix.Columns(iCol).ColumnName & "' for '" & mNameTable & "' . Verify your source code.")
            End If
        Next

        tableORatrix.Dispose()

        Try
            MakeKeys()
        Catch ex As Exception
            Dim exc As Exception = New Exception("Error to create keys in " & mNameTable, ex)
            Me.MyDefPlugin.SendErr(exc)
            MsgBox(exc.Message)
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Read MyDB and convert table
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub MakeKeys()
        'Create keys
        mKeys = Nothing
        ' Both maps are rebuilt from scratch, so calling this method again drops units and folders
        ' that are no longer in the table.
        mFolders.Clear()
        mUnitConvertion.Clear()

        ' Get Folders in Works
        Dim IDbCommand As DbCommand
        Dim req As String = ""
        ' Only articles with a non-empty family and a non-empty sub-family take part. Rows lacking
        ' either are left out of the keys and the folders.
        req = "SELECT [FAMILLE] + '" & mCodeDelimitation & "', [SOUSFAMILLE] + '" & mCodeDelimitation & "', [REFERENCE] FROM [ARTICLE] WHERE [FAMILLE] is not null AND Len([FAMILLE])>0 AND [SOUSFAMILLE] is not null AND Len([SOUSFAMILLE])>0 ORDER BY [FAMILLE], [SOUSFAMILLE], [REFERENCE];"
        Dim KeysList As ArrayList = KeysFromDB(req)
        ' mKeys stays Nothing when no article qualifies. In that case no folders are built below.
        If KeysList.Count > 0 Then mKeys = DirectCast(KeysList.ToArray(GetType(String)), String())

        If Not mKeys Is Nothing Then
            req = "SELECT [FAMILLE], [SOUSFAMILLE] FROM [ARTICLE] WHERE [FAMILLE] is not null AND Len([FAMILLE])>0 AND [SOUSFAMILLE] is not null AND Len([SOUSFAMILLE])>0 ORDER BY [FAMILLE], [SOUSFAMILLE];"
            IDbCommand = GetCommand(req, mConnexion)
            Dim IDbDataReader As DbDataReader = IDbCommand.ExecuteReader
            Dim famille As String
            Dim sousFamille As String
            Do While IDbDataReader.Read
                famille = IDbDataReader.Item(0).ToString
                sousFamille = IDbDataReader.Item(1).ToString
                ' Each pair adds its family folder and its "family.subfamily" folder once. For
                ' example, family "MAC" with sub-family "BRI" adds "MAC" and "MAC.BRI".
                If Not mFolders.ContainsKey(famille) Then mFolders.Add(famille, famille)
                If Not mFolders.ContainsKey(famille & mCodeDelimitation & sousFamille) Then mFolders.Add(famille & mCodeDelimitation & sousFamille, sousFamille)
            Loop
            IDbDataReader.Close()
            IDbDataReader = Nothing
            IDbCommand.Dispose()

            ' Merges the folder codes into the item keys and sorts them. A code sorts before any
            ' longer code it starts, so "MAC" comes before "MAC.BRI", which comes before
            ' "MAC.BRI.R12".
            Dim listKeys As ArrayList = New ArrayList(mKeys)
            listKeys.AddRange(mFolders.Keys)
            listKeys.Sort()
            mKeys = DirectCast(listKeys.ToArray(GetType(String)), String())
        End If

        req = "SELECT [UNITEVENTE] FROM [" & mNameTable & "] ORDER BY [" & mNameColumnOfCode & "];"
        IDbCommand = GetCommand(req, mConnexion)
        Dim reader As DbDataReader = IDbCommand.ExecuteReader
        Dim unit As String
        Dim unit_lower As String
        Dim newUnit As String
        Dim rowOfUnit As Row
        Dim NewDim As DimensionProtected

        Do While reader.Read
            unit = reader.Item(0).ToString
            unit_lower = unit

            ' A blank unit is converted from the default unit of the dimension row "008.001". It
            ' is still stored under the empty raw key.
            If Len(unit_lower) = 0 Then unit_lower = CStr(mDimensions.Rows("008.001").Item("Unit"))

            ' Each distinct raw unit is converted only once.
            If Not mUnitConvertion.ContainsKey(unit) Then
                newUnit = DimensionsGeneric.ConvertUnit(unit_lower)
                rowOfUnit = mDimensions.GetRowByUnit(newUnit)
                ' An unknown converted unit gets its own new dimension with a factor of 1, so
                ' later lookups of that unit find a row.
                If rowOfUnit Is Nothing Then
                    mUnitConvertion.Add(unit, newUnit)
                    NewDim = mDimensions.AddDimension(newUnit)
                    mDimensions.AddUnit(NewDim, newUnit, newUnit, 1, DimensionDecimal.Total)
                Else
                    'Find associate unit
                    mUnitConvertion.Add(unit, CStr(rowOfUnit.Item("Unit")))
                End If
            End If
        Loop

        reader.Close()
        reader = Nothing
        IDbCommand.Dispose()
    End Sub

    ''' <summary>
    ''' Keys is path for PlugIn works 'Code of folder'.'Code of work'
    ''' </summary>
    ''' <param name="Filters"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function GetKeys(ByRef Filters As FiltersDefinition) As String()
        ' A failed rewrite is only reported. The base lookup still runs with whatever filters were
        ' already changed.
        Try
            UpdateCodeAndUnitInFilter(Filters)
        Catch ex As Exception
            MyDefPlugin.SendErr(New Exception("Error convertion unit.", ex))
        End Try

        ' Gives the base class the "family.subfamily." prefix expression, so that keys returned
        ' from the database carry their folder path.
        Return MyBase.GetKeys(Filters, "[FAMILLE] + '" & mCodeDelimitation & "' + [SOUSFAMILLE] + '" & mCodeDelimitation & "'")
    End Function

    Private Sub UpdateCodeAndUnitInFilter(ByRef Filters As FiltersDefinition)
        ' Stops the recursion on filters that have no sub-filters.
        If Filters Is Nothing Then Return

        Dim listOfUnit_Key As String() = mUnitConvertion.ToKeysArray
        Dim listOfUnit_Value As String() = mUnitConvertion.ToValuesArray

        ' The loop bound is read once at the start. Unit filters appended during the loop are
        ' therefore not expanded again in this pass.
        For i As Integer = 0 To Filters.Count - 1
            If Filters(i).NameOfColumn = "Unit" Then
                For k As Integer = 0 To listOfUnit_Value.Length - 1
                    ' This is a reverse lookup. A filter on an application unit gains one extra
                    ' filter for every catalogue unit that converts to it. An equal filter and
                    ' its extra filters join with Or, since a row holds one unit.
                    If listOfUnit_Value(k) = Filters(i).Value1 Then
                        If Filters(i).Operator = FilterOperator.Equal Then Filters(i).Condition = FilterCondition.Or
                        'Add filter with found unit (Ex. :  Unit = 'u')
                        Filters.Add(Filters(i).Condition, Filters(i).NameOfColumn, Filters(i).Operator, listOfUnit_Key(k))
                    End If
                Next
            ElseIf Filters(i).NameOfColumn = "Code" Then
                ' A family folder code filters on the family column, and a sub-family folder code
                ' "F.S" on both family and sub-family columns. Any other code is cut to its last
                ' segment, e.g. "F.S.R12" becomes "R12".
                If mFolders.ContainsKey(Filters(i).Value1) Then
                    ' A sub-family folder keeps its own column and value and gains family and
                    ' sub-family sub-filters. The recursive call below leaves those two
                    ' sub-filters unchanged, because they are neither "Unit" nor "Code".
                    If Filters(i).Value1.Contains(mCodeDelimitation) Then
                        Dim temp As String() = Split(Filters(i).Value1, mCodeDelimitation)
                        Filters(i).SubFilter.Add(0, "FAMILLE", Filters(i).Operator, temp(0))
                        Filters(i).SubFilter.Add(0, "SOUSFAMILLE", Filters(i).Operator, temp(1))
                    Else
                        Filters(i).NameOfColumn = "FAMILLE"
                    End If
                Else
                    Dim temp As String() = Split(Filters(i).Value1, mCodeDelimitation)
                    Dim t As String = temp(temp.Length - 1)
                    Filters(i).Value = t
                End If
            End If

            'Find in sub filter
            UpdateCodeAndUnitInFilter(Filters(i).SubFilter)
        Next

    End Sub

    Default Public Overrides ReadOnly Property Rows(ByVal Code As String, ByVal NameOfColumn As String) As Object
        Get
            ' Folder codes never reach the database. Their values are synthetic, and their price
            ' and quantity are shown as hidden.
            Dim FolderCode As Boolean = mFolders.ContainsKey(Code)
            If FolderCode Then
                If NameOfColumn = "Unit" Then
                    Return mDimensions.Rows("008.001").Item("Unit")
                ElseIf NameOfColumn = "Code" Then
                    Return Code
                ElseIf NameOfColumn = "Title" Then
                    Return mFolders(Code)
                ElseIf NameOfColumn = "Hidden" Then
                    Return False
                ElseIf NameOfColumn = "HiddenCode" Then
                    Return False
                ElseIf NameOfColumn = "HiddenPrice" Then
                    Return True
                ElseIf NameOfColumn = "HiddenQty" Then
                    Return True
                Else
                    Return Nothing
                End If
            Else
                ' Only the last segment is looked up, e.g. "MAC.BRI.R12" is read as reference
                ' "R12".
                Dim temp As String() = Split(Code, mCodeDelimitation)
                Dim ref As String = temp(temp.Length - 1)
                If NameOfColumn = "Unit" Then
                    Dim u As String = MyBase.Rows(ref, NameOfColumn)
                    Try
                        ' A unit with no entry in the conversion map is returned as stored.
                        u = mUnitConvertion(u)
                    Catch ex As Exception
                    End Try
                    Return u
                ElseIf NameOfColumn = "Title" Then
                    Dim ligne As String
                    Try
                        ligne = MyBase.Rows(ref, NameOfColumn)
                        ' An empty or unreadable title becomes a single space, not an empty
                        ' string.
                        If Len(ligne) = 0 Then ligne = " "
                    Catch ex As Exception
                        ligne = " "
                    End Try
                    Return ligne
                ElseIf NameOfColumn = "Reference" Then
                    Return ref
                ElseIf NameOfColumn = "Code" Then
                    Return Code
                ElseIf NameOfColumn = "Price_Production" Then
                    ' All three sale prices read the purchase price column.
                    Return MyBase.Rows(ref, "Price_Purchase")
                ElseIf NameOfColumn = "Price_Unit" Then
                    Return MyBase.Rows(ref, "Price_Purchase")
                ElseIf NameOfColumn = "Price_UnitTTC" Then
                    Return MyBase.Rows(ref, "Price_Purchase")
                ElseIf NameOfColumn = "Hidden" Then
                    Return False
                ElseIf NameOfColumn = "HiddenCode" Then
                    Return False
                ElseIf NameOfColumn = "HiddenPrice" Then
                    Return False
                ElseIf NameOfColumn = "HiddenQty" Then
                    Return False
                Else
                    ' Any failure while reading another column yields Nothing, not an exception.
                    Dim ligne As Object
                    Try
                        ligne = MyBase.Rows(ref, NameOfColumn)
                    Catch ex As Exception
                        ligne = Nothing
                    End Try
                    Return ligne
                End If
            End If
        End Get
    End Property

    Default Public Overrides ReadOnly Property Rows(ByVal Code As String) As Row
        Get
            Dim results As Row = Nothing
            Dim FolderCode As Boolean
            FolderCode = mFolders.ContainsKey(Code)
            ' Builds the same synthetic folder row that the two-argument Rows returns value by
            ' value.
            If FolderCode Then
                results = New Row
                results.Add1("Code", Code)
                results.Add1("Title", mFolders(Code))
                results.Add1("Unit", CStr(mDimensions.Rows("008.001").Item("Unit")))
                results.Add4("Hidden", False)
                results.Add4("HiddenCode", False)
                results.Add4("HiddenPrice", True)
                results.Add4("HiddenQty", True)
            Else
                Dim temp As String() = Split(Code, mCodeDelimitation)
                Dim ref As String = temp(temp.Length - 1)
                results = MyBase.Rows(ref)
                ' An unknown reference returns Nothing before any conversion is tried.
                If results Is Nothing Then Return Nothing

                'Convert Unit and price table
                Dim u As String = CStr(results.Item("Unit"))

                ' The raw unit is replaced by its converted unit when the map holds it. Otherwise
                ' the raw unit stays.
                Try
                    u = mUnitConvertion(u)
                Catch ex As Exception
                End Try

                results.Add1("Code", Code)
                results.Item("Unit") = u
                results.Item("Reference") = ref
                ' Derives all three sale prices from the purchase price, which matches the
                ' two-argument Rows.
                results.Add3("Price_Production", CDbl(results.Item("Price_Purchase")))
                results.Add3("Price_Unit", CDbl(results.Item("Price_Purchase")))
                results.Add3("Price_UnitTTC", CDbl(results.Item("Price_Purchase")))
                results.Add4("Hidden", False)
                results.Add4("HiddenCode", False)
                results.Add4("HiddenPrice", False)
                results.Add4("HiddenQty", False)
            End If

            Return results
        End Get
    End Property

    ''' <summary>
    ''' Number of row in table
    ''' </summary>
    Public Overrides ReadOnly Property Count() As Integer
        Get
            Dim IDbCommand As DbCommand
            Dim r As Integer = 0
            Dim req As String
            Try
                ' Counts articles with a non-null reference and a non-null family. This does not
                ' check the sub-family or empty strings, unlike the key query in MakeKeys.
                req = "SELECT COUNT([" & mNameColumnOfCode & "]) FROM [" & mNameTable & "] WHERE [" & mNameColumnOfCode & "] is not null AND [FAMILLE] is not null;"
                IDbCommand = GetCommand(req, mConnexion)
                r = CInt(IDbCommand.ExecuteScalar)
                IDbCommand.Dispose()
            Catch ex As Exception
            End Try
            ' A failed query counts as zero articles, so the folders are still counted.
            Return r + mFolders.Count
        End Get
    End Property
End Class
