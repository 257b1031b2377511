''' <summary>
''' One value to write into a column.
''' </summary>
Public Class ValueDefinition
    Public NameOfColumn As String
    Public Value As Object

    Public Sub New(ByVal NameOfColumn As String, ByVal Value As Object)
        Me.NameOfColumn = NameOfColumn
        Me.Value = Value
    End Sub

    Public ReadOnly Property Value1() As String
        Get
            If Value Is Nothing OrElse Value Is DBNull.Value Then Return ""
            Return CStr(Value)
        End Get
    End Property
    Public ReadOnly Property Value3() As Double
        Get
            Return Generals.GetDouble(Value)
        End Get
    End Property
    Public ReadOnly Property Value4() As Boolean
        Get
            If Value Is Nothing OrElse Value Is DBNull.Value Then Return False
            Return CBool(Value)
        End Get
    End Property
    ''' <summary>The value as a number (017's articles and works read their prices so).</summary>
    Public Function ToDouble() As Double
        Return Generals.GetDouble(Value)
    End Function
    ''' <summary>The value as text.</summary>
    Public Overrides Function ToString() As String
        Return Value1
    End Function
End Class

''' <summary>
''' The values an Update writes, by column name, in order.
''' </summary>
Public Class ValuesDefinition
    Implements IDisposable

    Private mList As New List(Of ValueDefinition)
    Private mColumns As Columns

    Public Sub New()
    End Sub
    Public Sub New(ByVal Columns As Columns)
        mColumns = Columns
    End Sub

    Public ReadOnly Property Columns() As Columns
        Get
            Return mColumns
        End Get
    End Property

    ''' <summary>
    ''' Sets the value of a column; a column given twice keeps the last value.
    ''' </summary>
    Public Sub Add(ByVal NameOfColumn As String, ByVal Value As Object)
        Dim Index As Integer = IndexOf(NameOfColumn)
        If Index >= 0 Then mList(Index).Value = Value Else mList.Add(New ValueDefinition(NameOfColumn, Value))
    End Sub

    Public Function IndexOf(ByVal NameOfColumn As String) As Integer
        For i As Integer = 0 To mList.Count - 1
            If String.Compare(mList(i).NameOfColumn, NameOfColumn, StringComparison.OrdinalIgnoreCase) = 0 Then Return i
        Next
        Return -1
    End Function

    Default Public ReadOnly Property Item(ByVal Index As Integer) As ValueDefinition
        Get
            Return mList(Index)
        End Get
    End Property
    Default Public ReadOnly Property Item(ByVal NameOfColumn As String) As ValueDefinition
        Get
            Return mList(IndexOf(NameOfColumn))
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Return mList.Count
        End Get
    End Property
    Public ReadOnly Property Keys() As String()
        Get
            Dim Result As New List(Of String)
            For Each Value As ValueDefinition In mList
                Result.Add(Value.NameOfColumn)
            Next
            Return Result.ToArray
        End Get
    End Property

    ''' <summary>
    ''' The values as a row.
    ''' </summary>
    Public Function ToRow() As Row
        Dim Result As New Row
        For Each v As ValueDefinition In mList
            Result.Add(v.NameOfColumn, v.Value)
        Next
        Return Result
    End Function

    ''' <summary>
    ''' Writes the values into a row, adding the columns it lacks.
    ''' </summary>
    Public Sub ApplyTo(ByVal Row As Row)
        For Each v As ValueDefinition In mList
            Row.Item(v.NameOfColumn) = v.Value
        Next
    End Sub

    Public Sub Clear()
        mList.Clear()
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        mList.Clear()
    End Sub
End Class

''' <summary>
''' One condition of a filter: a column compared to a value. When SubFilter holds conditions, they
''' stand in for this one.
''' </summary>
Public Class FilterDefinition
    Public Condition As FilterCondition
    Public NameOfColumn As String
    Public [Operator] As FilterOperator
    Public Value As Object
    Public ReadOnly SubFilter As FiltersDefinition

    Public Sub New(ByVal Columns As Columns, ByVal Condition As FilterCondition, ByVal NameOfColumn As String, ByVal [Operator] As FilterOperator, ByVal Value As Object)
        Me.Condition = Condition
        Me.NameOfColumn = NameOfColumn
        Me.Operator = [Operator]
        Me.Value = Value
        SubFilter = New FiltersDefinition(Columns)
    End Sub

    Public Property Value1() As String
        Get
            If Value Is Nothing OrElse Value Is DBNull.Value Then Return ""
            Return CStr(Value)
        End Get
        Set(ByVal value As String)
            Me.Value = value
        End Set
    End Property

    ''' <summary>
    ''' Whether a row meets this condition (a missing column counts as empty).
    ''' </summary>
    Public Function IsMatch(ByVal Row As Row) As Boolean
        If SubFilter.Count > 0 Then Return SubFilter.IsMatch(Row)
        Dim RowValue As Object = Nothing
        If Row.ContainsKey(NameOfColumn) Then RowValue = Row.Item(NameOfColumn)
        Dim Empty As Boolean = RowValue Is Nothing OrElse RowValue Is DBNull.Value OrElse CStr(RowValue).Length = 0
        Select Case [Operator]
            Case FilterOperator.StringIsEmpty
                Return Empty
            Case FilterOperator.NotEqual
                Return Not IsEqual(RowValue, Empty)
            Case Else
                Return IsEqual(RowValue, Empty)
        End Select
    End Function

    Private Function IsEqual(ByVal RowValue As Object, ByVal Empty As Boolean) As Boolean
        If Value Is Nothing OrElse Value Is DBNull.Value Then Return Empty
        If Empty Then Return CStr(Value).Length = 0
        If TypeOf Value Is Boolean OrElse TypeOf RowValue Is Boolean Then Return CBool(RowValue) = CBool(Value)
        If TypeOf Value Is String OrElse TypeOf RowValue Is String Then Return String.Compare(CStr(RowValue), CStr(Value), StringComparison.OrdinalIgnoreCase) = 0
        Return CDbl(RowValue) = CDbl(Value)
    End Function

    ''' <summary>
    ''' The condition as SQL, with the value written by the SQL helpers for its column's type.
    ''' </summary>
    Public Function ToSQL(ByVal Columns As Columns, ByVal WithTable As Boolean, ByVal TypeQuery As TypeQuerySQL) As String
        If SubFilter.Count > 0 Then Return "(" & SubFilter.ToSQL(WithTable, TypeQuery) & ")"
        Dim ColumnSQL As String = "[" & NameOfColumn & "]"
        Dim Type As ColumnTypeDefinition = ColumnTypeDefinition.String
        If Columns IsNot Nothing AndAlso Columns.IndexOf(NameOfColumn) >= 0 Then
            ColumnSQL = Columns(NameOfColumn).ToSQL(WithTable)
            Type = Columns(NameOfColumn).Type
        End If
        If [Operator] = FilterOperator.StringIsEmpty Then Return "(" & ColumnSQL & " IS NULL OR " & ColumnSQL & "='')"
        If Value Is Nothing OrElse Value Is DBNull.Value Then
            Return ColumnSQL & If([Operator] = FilterOperator.NotEqual, " IS NOT NULL", " IS NULL")
        End If
        Dim ValueSQL As String
        Select Case Type
            Case ColumnTypeDefinition.Boolean : ValueSQL = SQL.GetBooleanForDB(Value)
            Case ColumnTypeDefinition.Double : ValueSQL = SQL.GetDoubleForDB(Value)
            Case ColumnTypeDefinition.Integer : ValueSQL = SQL.GetIntegerForDB(Value)
            Case ColumnTypeDefinition.Date : ValueSQL = SQL.GetDateForDB(Value, TypeQuery)
            Case Else : ValueSQL = SQL.GetStringForDB(CStr(Value))
        End Select
        Return ColumnSQL & If([Operator] = FilterOperator.NotEqual, "<>", "=") & ValueSQL
    End Function
End Class

''' <summary>
''' The conditions that choose rows. The And conditions must all hold; of the Or conditions, one at
''' least. Example: Unit=m And (Code=01 Or Code=02).
''' </summary>
Public Class FiltersDefinition
    Implements IDisposable

    Private mList As New List(Of FilterDefinition)
    Private mColumns As Columns

    Public Sub New()
    End Sub
    Public Sub New(ByVal Columns As Columns)
        mColumns = Columns
    End Sub

    Public ReadOnly Property Columns() As Columns
        Get
            Return mColumns
        End Get
    End Property

    Public Function Add(ByVal Condition As FilterCondition, ByVal NameOfColumn As String, ByVal [Operator] As FilterOperator, ByVal Value As Object) As FilterDefinition
        Dim NewFilter As New FilterDefinition(mColumns, Condition, NameOfColumn, [Operator], Value)
        mList.Add(NewFilter)
        Return NewFilter
    End Function
    ''' <summary>A column that must equal Value.</summary>
    Public Function Add(ByVal NameOfColumn As String, ByVal Value As Object) As FilterDefinition
        Return Add(FilterCondition.And, NameOfColumn, FilterOperator.Equal, Value)
    End Function

    Default Public ReadOnly Property Item(ByVal Index As Integer) As FilterDefinition
        Get
            Return mList(Index)
        End Get
    End Property
    Public ReadOnly Property Count() As Integer
        Get
            Return mList.Count
        End Get
    End Property
    ''' <summary>
    ''' Position of the first condition on that column, or -1.
    ''' </summary>
    Public Function IndexOf(ByVal NameOfColumn As String) As Integer
        For i As Integer = 0 To mList.Count - 1
            If String.Compare(mList(i).NameOfColumn, NameOfColumn, StringComparison.OrdinalIgnoreCase) = 0 Then Return i
        Next
        Return -1
    End Function

    Private Shared Function IsOr(ByVal Filter As FilterDefinition) As Boolean
        Return Filter.Condition = FilterCondition.Or
    End Function

    ''' <summary>
    ''' Whether a row meets the filters; no condition keeps every row.
    ''' </summary>
    Public Function IsMatch(ByVal Row As Row) As Boolean
        Dim HaveOr As Boolean = False
        Dim OneOr As Boolean = False
        For Each Filter As FilterDefinition In mList
            If IsOr(Filter) Then
                HaveOr = True
                If Not OneOr AndAlso Filter.IsMatch(Row) Then OneOr = True
            ElseIf Not Filter.IsMatch(Row) Then
                Return False
            End If
        Next
        Return OneOr OrElse Not HaveOr
    End Function

    ''' <summary>
    ''' The WHERE clause of the filters (without the word WHERE), columns with their tables.
    ''' </summary>
    Public Function ToSQL(ByVal Type As TypeQuerySQL) As String
        Return ToSQL(True, Type)
    End Function
    ''' <summary>
    ''' As ToSQL, the columns without their tables.
    ''' </summary>
    Public Function ToSQLNoTable(ByVal Type As TypeQuerySQL) As String
        Return ToSQL(False, Type)
    End Function

    Friend Function ToSQL(ByVal WithTable As Boolean, ByVal Type As TypeQuerySQL) As String
        Dim Ands As New List(Of String)
        Dim Ors As New List(Of String)
        For Each Filter As FilterDefinition In mList
            If IsOr(Filter) Then Ors.Add(Filter.ToSQL(mColumns, WithTable, Type)) Else Ands.Add(Filter.ToSQL(mColumns, WithTable, Type))
        Next
        If Ors.Count > 0 Then Ands.Add("(" & String.Join(" OR ", Ors) & ")")
        Return String.Join(" AND ", Ands)
    End Function

    ''' <summary>
    ''' The FROM clause the filters need: the tables of their columns (the table of the columns when
    ''' none), then Joined when given.
    ''' </summary>
    Public Function ToSQL_From(ByVal Type As TypeQuerySQL, ByVal Joined As String) As String
        Dim Tables As New List(Of String)
        CollectTables(Tables)
        If Tables.Count = 0 AndAlso mColumns IsNot Nothing Then Tables.Add(mColumns.NameOfTable)
        For i As Integer = 0 To Tables.Count - 1
            Tables(i) = "[" & Tables(i) & "]"
        Next
        Dim Result As String = String.Join(", ", Tables)
        If Len(Joined) > 0 Then Result &= If(Result.Length > 0, ", ", "") & Joined
        Return Result
    End Function

    Private Sub CollectTables(ByVal Tables As List(Of String))
        For Each Filter As FilterDefinition In mList
            If mColumns IsNot Nothing AndAlso mColumns.IndexOf(Filter.NameOfColumn) >= 0 Then
                Dim Table As String = mColumns(Filter.NameOfColumn).NameOfTable
                If Len(Table) > 0 AndAlso Not Tables.Contains(Table) Then Tables.Add(Table)
            End If
            Filter.SubFilter.CollectTables(Tables)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mList.Clear()
    End Sub
End Class

''' <summary>
''' How a code is selected: by itself, or because a folder above it is.
''' </summary>
Public Enum SelectionType
    This_Item = 0
    Selected = 0
    SelectedFromParent = 1
End Enum

''' <summary>
''' The codes selected in a table. Selecting a folder selects the codes under it.
''' </summary>
Public Class SelectionsDefinition
    Implements IDisposable

    Private mData As ITable
    Private mList As New SortedDictionary(Of String, SelectionType)(StringComparer.Ordinal)

    Public Sub New(ByVal Data As ITable)
        mData = Data
    End Sub

    Private Function ChildrenOf(ByVal Code As String) As String()
        Dim Table As ITable1 = TryCast(mData, ITable1)
        If Table Is Nothing OrElse Table.Keys Is Nothing OrElse Len(Table.CodeDelimitation) = 0 Then Return New String() {}
        Dim Prefix As String = Code & Table.CodeDelimitation
        Dim Result As New List(Of String)
        For Each Key As String In Table.Keys
            If Key.StartsWith(Prefix, StringComparison.Ordinal) Then Result.Add(Key)
        Next
        Return Result.ToArray
    End Function

    Public Sub Add(ByVal Code As String)
        mList.Item(Code) = SelectionType.Selected
        For Each Child As String In ChildrenOf(Code)
            If Not mList.ContainsKey(Child) Then mList.Add(Child, SelectionType.SelectedFromParent)
        Next
    End Sub
    ''' <summary>
    ''' Unselects a code and the codes under it.
    ''' </summary>
    Public Sub Remove(ByVal Code As String)
        mList.Remove(Code)
        For Each Child As String In ChildrenOf(Code)
            mList.Remove(Child)
        Next
    End Sub
    Public Sub Remove(ByVal Codes() As String)
        For Each Code As String In Codes
            Remove(Code)
        Next
    End Sub
    ''' <summary>Selects every code of the table.</summary>
    Public Sub SelectAll()
        Dim Table As ITable1 = TryCast(mData, ITable1)
        If Table Is Nothing OrElse Table.Keys Is Nothing Then Return
        For Each Code As String In Table.Keys
            mList.Item(Code) = SelectionType.Selected
        Next
    End Sub
    Public Sub DeSelectAll()
        mList.Clear()
    End Sub

    Public Function ContainsKey(ByVal Code As String) As Boolean
        Return mList.ContainsKey(Code)
    End Function
    Default Public ReadOnly Property Item(ByVal Code As String) As SelectionType
        Get
            Return mList.Item(Code)
        End Get
    End Property
    Public ReadOnly Property Count() As Integer
        Get
            Return mList.Count
        End Get
    End Property
    ''' <summary>
    ''' The selected codes in code order, those under a selected folder included.
    ''' </summary>
    Public ReadOnly Property Keys() As String()
        Get
            Return New List(Of String)(mList.Keys).ToArray
        End Get
    End Property
    Public ReadOnly Property KeysFullSelected() As String()
        Get
            Return Keys
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        mList.Clear()
        mData = Nothing
    End Sub
End Class

''' <summary>
''' Codes to copy or recode: each source code with the code it goes to, in the order added.
''' </summary>
Public Class CopyDefinition
    Implements IDisposable

    Private mKeys As New List(Of String)
    Private mValues As New Dictionary(Of String, String)

    Public Sub Add(ByVal Code As String, ByVal ToCode As String)
        If mValues.ContainsKey(Code) Then
            mValues.Item(Code) = ToCode
        Else
            mValues.Add(Code, ToCode)
            mKeys.Add(Code)
        End If
    End Sub
    ''' <summary>
    ''' Adds each code of Codes with the code of ToCodes at the same place.
    ''' </summary>
    Public Sub Add(ByVal Codes As List(Of String), ByVal ToCodes As List(Of String))
        For i As Integer = 0 To Codes.Count - 1
            Add(Codes(i), ToCodes(i))
        Next
    End Sub
    Default Public ReadOnly Property Item(ByVal Code As String) As String
        Get
            Return mValues.Item(Code)
        End Get
    End Property
    Public Function IndexOf(ByVal Code As String) As Integer
        Return mKeys.IndexOf(Code)
    End Function
    Public ReadOnly Property Count() As Integer
        Get
            Return mKeys.Count
        End Get
    End Property
    Public ReadOnly Property Keys() As String()
        Get
            Return mKeys.ToArray
        End Get
    End Property
    ''' <summary>
    ''' The codes copied to, in the order of Keys.
    ''' </summary>
    Public Function ToArray() As String()
        Dim Result As New List(Of String)
        For Each Code As String In mKeys
            Result.Add(mValues.Item(Code))
        Next
        Return Result.ToArray
    End Function
    Public Sub Dispose() Implements IDisposable.Dispose
        mKeys.Clear()
        mValues.Clear()
    End Sub
End Class

''' <summary>
''' The key of a row of a link table: a code and the code linked to it.
''' </summary>
Public Class KeyDefinition2
    Public Code As String
    Public Code2 As String
    Public Sub New(ByVal Code As String, ByVal Code2 As String)
        Me.Code = Code
        Me.Code2 = Code2
    End Sub
End Class

''' <summary>
''' The key of a row of a link table between three codes.
''' </summary>
Public Class KeyDefinition3
    Public Code As String
    Public Code2 As String
    Public Code3 As String
    Public Sub New(ByVal Code As String, ByVal Code2 As String, ByVal Code3 As String)
        Me.Code = Code
        Me.Code2 = Code2
        Me.Code3 = Code3
    End Sub
End Class

''' <summary>
''' A code with the code rules of its table.
''' </summary>
Public Class Code
    Public ReadOnly Value As String
    Public ReadOnly CodeDelimitation As String
    Public ReadOnly CodeFormat As String
    Public ReadOnly AutoResizeCodeFormat As Boolean

    Public Sub New(ByVal Keys() As String, ByVal Code As String, ByVal CodeDelimitation As String, ByVal CodeFormat As String, ByVal AutoResizeCodeFormat As Boolean)
        Value = Code
        Me.CodeDelimitation = CodeDelimitation
        Me.CodeFormat = CodeFormat
        Me.AutoResizeCodeFormat = AutoResizeCodeFormat
    End Sub

    Public Overrides Function ToString() As String
        Return Value
    End Function
End Class
