' Supplies component records from a Herakles Access database as a read-only data source with
' dot-separated codes. The table's own column names are mapped to generic names such as Code,
' Title and Unit. MakeKeys loads the sorted component codes and builds a map from raw database
' units to converted dimension units. It also registers any unit the dimensions do not yet know.
' The Rows properties and the filter rewrite in GetKeys both rely on that map. Units are
' translated from database to generic form on the way out, and from generic to database form
' inside incoming filters.
Imports System.Data.OleDb
Imports System.Data.Common

Imports ObvaNex.Library


Public Class Works
    Inherits Plugin_DB

    ''' <summary>
    ''' Dimension table taken from the defining plugin in Initializes; MakeKeys reads it and adds
    ''' new dimensions to it.
    ''' </summary>
    Dim mDimensions As Dimensions
    ''' <summary>
    ''' Maps each raw unit string found in the table to its converted unit. MakeKeys fills it, and
    ''' Rows and UpdateCodeAndUnitInFilter read it.
    ''' </summary>
    Dim mUnitConvertion As New SerializableDictionary(Of String, String)

    Public Sub New()
        ' Codes are split on "." and are not padded or resized; the source is never written to.
        mCodeFormat = ""
        mCodeDelimitation = "."
        mAutoResizeCodeFormat = False
        mReadOnly = True
    End Sub

    ''' <summary>
    ''' The column mappings must be added before the base Initializes runs, so that the base class
    ''' can use them.
    ''' </summary>
    Public Overrides Function Initializes(ByRef MyDefPlugin As ObvaNex.Library.IDefinePlugin) As Boolean
        mDimensions = CType(MyDefPlugin, DefinePlugin).Dimensions
        'WORKS
        mNameTable = "B50-Composants"
        mNameColumnOfCode = "T50-2-Code comp"
        mTypeQuerySQL = TypeQuerySQL.joinNoSubQuery
        'Convert Name Columns
        mConvertNameColumns.Add("T50-2-Code comp", "Code", mNameTable)
        mConvertNameColumns.Add("T50-37-Titre du composant", "Title", mNameTable)
        mConvertNameColumns.Add("T50-39-Descriptif long du composant", "Description", mNameTable)
        mConvertNameColumns.Add("T50-13-Unité de vente", "Unit", mNameTable)
        mConvertNameColumns.Add("T50-19-Prix de vente catalogue", "Price_Purchase", mNameTable)
        ' The base Initializes runs last, once table, code column and mappings are set.
        Return MyBase.Initializes(MyDefPlugin)
    End Function

    Protected Overrides Sub MakeKeys()
        Dim strSql As String = ""

        ' Both the key list and the unit map are rebuilt from scratch on each call.
        mKeys = Nothing
        mUnitConvertion.Clear()

        Dim CodeUnit As String
        Dim NewUnit As String
        Dim myRow As Row
        Dim myCmd As DbCommand
        Dim myRes As DbDataReader

        strSql = "SELECT [" & mNameColumnOfCode & "] FROM [" & mNameTable & "] ORDER BY [" & mNameColumnOfCode & "];"
        Dim CodeArr As ArrayList = KeysFromDB(strSql)
        ' When there are no codes, mKeys becomes an empty array rather than Nothing.
        If CodeArr.Count = 0 Then
            mKeys = Nothing
            ReDim mKeys(-1)
        Else
            mKeys = Nothing
            mKeys = CodeArr.ToArray(GetType(String))
        End If

        strSql = "SELECT [T50-13-Unité de vente] FROM [" & mNameTable & "];"
        myCmd = GetCommand(strSql, mConnexion)
        myRes = myCmd.ExecuteReader()
        While myRes.Read()
            CodeUnit = myRes.Item(0).ToString()     'unité
            NewUnit = CodeUnit
            ' An empty unit is replaced by the unit of dimension row "008.001" before conversion.
            ' The map key stays the raw empty string, so empty database units are still found
            ' later.
            If Len(NewUnit) = 0 Then
                NewUnit = mDimensions.Rows("008.001").Item("Unit") 'Sans unité
            End If
            ' Only the first occurrence of each raw unit is converted; later duplicates are
            ' skipped.
            If mUnitConvertion.ContainsKey(CodeUnit) = False Then
                Dim NewCodeUnit As String = DimensionsGeneric.ConvertUnit(NewUnit)
                myRow = mDimensions.GetRowByUnit(NewCodeUnit)
                ' If no dimension has the converted unit, a new dimension holding that unit is
                ' created. Otherwise the raw unit maps to the unit stored on the matching row.
                If myRow Is Nothing Then
                    mUnitConvertion.Add(CodeUnit, NewCodeUnit)  'Nouvelle dimension
                    Dim DimGx As DimensionProtected = mDimensions.AddDimension(NewCodeUnit)
                    mDimensions.AddUnit(DimGx, NewCodeUnit, NewCodeUnit, 1, 2)
                Else
                    mUnitConvertion.Add(CodeUnit, CStr(myRow.Item("Unit")))
                End If
            End If
        End While
        myRes.Close()
        myRes = Nothing
        myCmd.Dispose()


    End Sub

    ''' <summary>
    ''' Unit filters are rewritten in terms of database units before the base class runs the query.
    ''' A failed rewrite is reported, and the keys are still fetched with the filters as they stand.
    ''' </summary>
    Public Overrides Function GetKeys(ByRef Filters As ObvaNex.Library.FiltersDefinition) As String()
        Try
            UpdateCodeAndUnitInFilter(Filters)
        Catch ex As Exception
            MyDefPlugin.SendErr(New Exception("Error convertion unit.", ex))
        End Try
        Return MyBase.GetKeys(Filters)
    End Function

    ''' <summary>
    ''' Walks the filter tree recursively; a Nothing sub-filter ends that branch.
    ''' </summary>
    Private Sub UpdateCodeAndUnitInFilter(ByRef Filters As ObvaNex.Library.FiltersDefinition)
        If Filters Is Nothing Then
            Exit Sub
        End If

        ' The key and value arrays are read at the same index, so ASi(j) is the raw unit that maps
        ' to ASo(j).
        Dim ASi As String() = mUnitConvertion.ToKeysArray()
        Dim ASo As String() = mUnitConvertion.ToValuesArray()

        ' The loop bound is evaluated once, so filters appended during the loop are not visited
        ' again. For example, if raw units A and B both map to X, filter Unit = X gains two more
        ' filters, Unit = A and Unit = B, and then stops.
        For i As Integer = 0 To Filters.Count - 1
            If Filters.Item(i).NameOfColumn = "Unit" Then
                '============On cherche les unités====================
                For j As Integer = 0 To ASo.Length - 1
                    If ASo(j) = Filters.Item(i).Value1 Then
                        ' An equal filter and the added ones join with Or, since a row holds one unit.
                        If Filters.Item(i).Operator = FilterOperator.Equal Then Filters.Item(i).Condition = FilterCondition.Or
                        Filters.Add(Filters.Item(i).Condition, Filters.Item(i).NameOfColumn, Filters.Item(i).Operator, ASi(j))
                    End If
                Next
            End If
            UpdateCodeAndUnitInFilter(Filters.Item(i).SubFilter)
        Next
    End Sub

    Public Overloads Overrides ReadOnly Property Rows(ByVal Code As String, ByVal NameOfColumn As String) As Object
        Get
            ' Only the last segment of a dotted code is the database reference. For example,
            ' "10.20.C35" is looked up as "C35".
            Dim TableOfCode As String() = Split(Code, mCodeDelimitation)
            Dim RefOfCode As String = TableOfCode(TableOfCode.Length - 1)
            If NameOfColumn = "Unit" Then
                Dim Unit As String
                Unit = CStr(MyBase.Rows(RefOfCode, NameOfColumn))
                Try
                    ' A unit that is missing from the map raises an exception here, so the raw
                    ' database unit is returned unchanged.
                    Unit = mUnitConvertion.Item(Unit)
                Catch ex As Exception
                End Try
                Return Unit
            ElseIf NameOfColumn = "Title" Then
                Try
                    Dim TempTitle As String
                    TempTitle = CStr(MyBase.Rows(RefOfCode, NameOfColumn))
                    ' An empty or unreadable title becomes a single space instead of an empty
                    ' string.
                    If Len(TempTitle) = 0 Then
                        TempTitle = " "
                    End If
                    Return TempTitle
                Catch ex As Exception
                    Return " "
                End Try
            ElseIf NameOfColumn = "Reference" Then
                Return RefOfCode
            ElseIf NameOfColumn = "Code" Then
                Return Code
            ElseIf NameOfColumn = "Price_Production" Then
                Return MyBase.Rows(RefOfCode, "Price_Purchase")
            ElseIf NameOfColumn = "Price_Unit" Then
                Return MyBase.Rows(RefOfCode, "Price_Purchase")
            ElseIf NameOfColumn = "Price_UnitTTC" Then
                Return MyBase.Rows(RefOfCode, "Price_Purchase")
            Else
                ' Other columns come from the base class, and any lookup error gives Nothing.
                Try
                    Return MyBase.Rows(RefOfCode, NameOfColumn)
                Catch ex As Exception
                    Return Nothing
                End Try
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns the base row for the code's last segment. It fills in the converted unit and the
    ''' reference, and copies Price_Purchase as a Double into the three derived price entries.
    ''' </summary>
    Public Overrides ReadOnly Property Rows(ByVal Code As String) As Library.Row
        Get
            Dim NewUnit As String
            Dim MyRow As Row = Nothing

            Dim TableOfCode As String() = Split(Code, mCodeDelimitation)
            Dim RefOfCode As String = TableOfCode(TableOfCode.Length - 1)


            MyRow = MyBase.Rows(RefOfCode)
            If MyRow Is Nothing Then
                Return Nothing
            End If
            '------Récupération de l'unité du matériel--------
            NewUnit = CStr(MyRow.Item("Unit"))    'unité
            Try
                'tente de faire avec le code de l'unité
                NewUnit = mUnitConvertion.Item(NewUnit)
            Catch ex As Exception
            End Try

            ' The unit written back is the mapped unit when one exists, otherwise the raw unit.
            MyRow.Item("Unit") = NewUnit
            MyRow.Item("Reference") = RefOfCode    'On met à jour le code
            MyRow.Add3("Price_Production", CDbl(MyRow.Item("Price_Purchase")))
            MyRow.Add3("Price_Unit", CDbl(MyRow.Item("Price_Purchase")))
            MyRow.Add3("Price_UnitTTC", CDbl(MyRow.Item("Price_Purchase")))

            Return MyRow
        End Get
    End Property


End Class
