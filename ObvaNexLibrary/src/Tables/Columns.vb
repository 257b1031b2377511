''' <summary>
''' One column of a table: its name in the suite (Name), its name in the database (NameInDB) and the
''' table holding it there (NameOfTable).
''' </summary>
Public Class Column
    Public Property Name As String = ""
    Public Property NameInDB As String = ""
    Public Property NameOfTable As String = ""
    Public Property Type As ColumnTypeDefinition = ColumnTypeDefinition.String
    ''' <summary>Maximum length of a text; -1 for no limit.</summary>
    Public Property MaxLength As Integer = -1
    Public Property IsPrimaryKey As Boolean = False
    Public Property Unique As Boolean = False
    Public Property DefaultValue As Object = Nothing

    Public Sub New()
    End Sub
    Public Sub New(ByVal Name As String, ByVal NameInDB As String, ByVal NameOfTable As String)
        Me.Name = Name
        Me.NameInDB = NameInDB
        Me.NameOfTable = NameOfTable
    End Sub

    ''' <summary>
    ''' The column as SQL: [Table].[Column].
    ''' </summary>
    Public Function ToSQL(Optional ByVal WithTable As Boolean = True) As String
        If WithTable AndAlso Len(NameOfTable) > 0 Then Return "[" & NameOfTable & "].[" & NameInDB & "]"
        Return "[" & NameInDB & "]"
    End Function
End Class

''' <summary>
''' The columns of a table, in order, found by name (ignoring case) or by position.
''' </summary>
Public Class Columns
    Implements IDisposable

    Private mList As New List(Of Column)
    Private mNameOfTable As String = ""

    Public Sub New()
    End Sub
    Public Sub New(ByVal NameOfTable As String)
        mNameOfTable = NameOfTable
    End Sub

    Public ReadOnly Property NameOfTable() As String
        Get
            Return mNameOfTable
        End Get
    End Property

    ''' <summary>
    ''' Adds a column of this table with the same name in the database.
    ''' </summary>
    Public Function Add(ByVal Name As String) As Column
        Return Add(Name, Name, mNameOfTable)
    End Function
    Public Function Add(ByVal Name As String, ByVal NameInDB As String, ByVal NameOfTable As String) As Column
        Return Add(New Column(Name, NameInDB, NameOfTable))
    End Function
    ''' <summary>
    ''' Adds a column; one whose name is already there replaces it.
    ''' </summary>
    Public Function Add(ByVal NewColumn As Column) As Column
        If Len(NewColumn.NameInDB) = 0 Then NewColumn.NameInDB = NewColumn.Name
        If Len(NewColumn.NameOfTable) = 0 Then NewColumn.NameOfTable = mNameOfTable
        Dim Index As Integer = IndexOf(NewColumn.Name)
        If Index >= 0 Then mList(Index) = NewColumn Else mList.Add(NewColumn)
        Return NewColumn
    End Function

    Public Function IndexOf(ByVal Name As String) As Integer
        For i As Integer = 0 To mList.Count - 1
            If String.Compare(mList(i).Name, Name, StringComparison.OrdinalIgnoreCase) = 0 Then Return i
        Next
        Return -1
    End Function
    Public Function ContainsKey(ByVal Name As String) As Boolean
        Return IndexOf(Name) >= 0
    End Function

    Default Public ReadOnly Property Item(ByVal Index As Integer) As Column
        Get
            Return mList(Index)
        End Get
    End Property
    Default Public ReadOnly Property Item(ByVal Name As String) As Column
        Get
            Dim Index As Integer = IndexOf(Name)
            If Index < 0 Then Throw New KeyNotFoundException(Name)
            Return mList(Index)
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Return mList.Count
        End Get
    End Property

    ''' <summary>
    ''' The names of all the columns, in order.
    ''' </summary>
    Public ReadOnly Property KeysAll() As String()
        Get
            Dim Result As New List(Of String)
            For Each ThisColumn As Column In mList
                Result.Add(ThisColumn.Name)
            Next
            Return Result.ToArray
        End Get
    End Property
    Public ReadOnly Property Keys() As String()
        Get
            Return KeysAll
        End Get
    End Property
    Public Function ToArray() As Column()
        Return mList.ToArray
    End Function

    Public Sub Remove(ByVal Name As String)
        Dim Index As Integer = IndexOf(Name)
        If Index >= 0 Then mList.RemoveAt(Index)
    End Sub
    Public Sub Clear()
        mList.Clear()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mList.Clear()
    End Sub
End Class
