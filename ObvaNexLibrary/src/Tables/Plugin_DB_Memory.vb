''' <summary>
''' A table held in memory, filled by its subclass from a file (mRows, by code). Keys, filters,
''' writes and copies all work on mRows.
''' </summary>
Public Class Plugin_DB_Memory
    Inherits Plugin_Table

    ''' <summary>The rows by code, in code order.</summary>
    Protected mRows As New SortedDictionary(Of String, Row)(StringComparer.Ordinal)

    ''' <summary>
    ''' Starts the columns with the column of the code; the subclass then adds its columns and rows
    ''' and calls MakeKeys.
    ''' </summary>
    Public Overrides Function Initializes(ByRef MyDefPlugin As IDefinePlugin) As Boolean
        MyBase.Initializes(MyDefPlugin)
        If mColumns.IndexOf(mNameColumnOfCode) < 0 Then
            Dim CodeColumn As Column = mColumns.Add(mNameColumnOfCode)
            CodeColumn.Type = mTypeColumnOfCode
            CodeColumn.IsPrimaryKey = True
            CodeColumn.Unique = True
        End If
        Return True
    End Function

    Protected Overrides Sub MakeKeys()
        mKeys = SortKeys(mRows.Keys)
    End Sub

    Public Overrides ReadOnly Property Count() As Integer
        Get
            Return mRows.Count
        End Get
    End Property

    ''' <summary>
    ''' A copy of the row of a code, or Nothing for an unknown code.
    ''' </summary>
    Default Public Overrides ReadOnly Property Rows(ByVal Code As String) As Row
        Get
            If Code Is Nothing OrElse Not mRows.ContainsKey(Code) Then Return Nothing
            Return mRows.Item(Code).Clone
        End Get
    End Property
    Default Public Overrides ReadOnly Property Rows(ByVal Code As String, ByVal NameOfColumn As String) As Object
        Get
            If Code Is Nothing OrElse Not mRows.ContainsKey(Code) Then Return Nothing
            Return ValueOf(mRows.Item(Code), NameOfColumn)
        End Get
    End Property

    ''' <summary>
    ''' The codes, in key order, whose rows meet the filters (all codes without filters).
    ''' </summary>
    Public Overrides Function GetKeys(ByRef Filters As FiltersDefinition) As String()
        If mKeys Is Nothing Then Return New String() {}
        If Filters Is Nothing OrElse Filters.Count = 0 Then Return CType(mKeys.Clone, String())
        Dim Result As New List(Of String)
        For Each Key As String In mKeys
            If mRows.ContainsKey(Key) AndAlso Filters.IsMatch(mRows.Item(Key)) Then Result.Add(Key)
        Next
        Return Result.ToArray
    End Function

    Public Overrides Sub Add(ByVal Code As String, Optional ByRef Row As Row = Nothing)
        CheckWritable()
        If mRows.ContainsKey(Code) Then Throw New ExceptionTranslated(Translation.Message.CodeAlreadyExists_Codes, Code)
        Dim NewRow As Row = If(Row Is Nothing, New Row, Row.Clone)
        NewRow.Item(mNameColumnOfCode) = Code
        mRows.Add(Code, NewRow)
        MakeKeys()
    End Sub

    Public Overrides Sub Update(ByVal Code As String, ByRef Values As ValuesDefinition)
        CheckWritable()
        If Not mRows.ContainsKey(Code) Then Throw New ExceptionTranslated(Translation.Message.CodeNotFound, Code)
        Write(Code, Values)
        MakeKeys()
    End Sub

    ''' <summary>
    ''' Writes the values into the rows that meet the filter; a new code moves the row.
    ''' </summary>
    Public Overrides Sub Updates(ByRef Filter As FiltersDefinition, ByRef Values As ValuesDefinition)
        CheckWritable()
        For Each Key As String In GetKeys(Filter)
            Write(Key, Values)
        Next
        MakeKeys()
    End Sub

    Private Sub Write(ByVal Code As String, ByVal Values As ValuesDefinition)
        Dim ThisRow As Row = mRows.Item(Code)
        Values.ApplyTo(ThisRow)
        Dim NewCode As String = ThisRow.Item1(mNameColumnOfCode)
        If NewCode <> Code Then
            mRows.Remove(Code)
            mRows.Add(NewCode, ThisRow)
        End If
    End Sub

    Public Overrides Sub Remove(ByRef Code() As String)
        CheckWritable()
        For Each OneCode As String In Code
            mRows.Remove(OneCode)
        Next
        MakeKeys()
    End Sub

    Public Overrides Sub RemoveAll()
        CheckWritable()
        mRows.Clear()
        MakeKeys()
    End Sub

    Public Overrides Sub Dispose()
        mRows.Clear()
        MyBase.Dispose()
    End Sub
End Class
