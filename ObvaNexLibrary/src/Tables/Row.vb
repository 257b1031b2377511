''' <summary>
''' One row of a table: its values by column name, in the order they were added. Names are matched
''' ignoring case. The numbered members type the value: 1 String, 2 Integer, 3 Double, 4 Boolean.
''' </summary>
Public Class Row
    Implements IDisposable

    ''' <summary>
    ''' mKeys holds the column order and mValues holds the values under the same names. Every change
    ''' of name goes through Add, Remove or Clear, which update both, so Keys, Count and IndexOfKey
    ''' always agree with the dictionary.
    ''' </summary>
    Private mKeys As New List(Of String)
    Private mValues As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' mValues.Add runs first, so a name already present throws before mKeys is touched. The check
    ''' ignores case, so "Title" after "TITLE" also throws, and the two lists stay in step.
    ''' </summary>
    Public Sub Add(ByVal Key As String, ByVal Value As Object)
        mValues.Add(Key, Value)
        mKeys.Add(Key)
    End Sub
    ''' <summary>
    ''' Add1 to Add4 only fix the type the caller passes; the value is boxed through Add, so Item
    ''' later returns the String, Integer, Double or Boolean as it was given.
    ''' </summary>
    Public Sub Add1(ByVal Key As String, ByVal Value As String)
        Add(Key, Value)
    End Sub
    Public Sub Add2(ByVal Key As String, ByVal Value As Integer)
        Add(Key, Value)
    End Sub
    Public Sub Add3(ByVal Key As String, ByVal Value As Double)
        Add(Key, Value)
    End Sub
    Public Sub Add4(ByVal Key As String, ByVal Value As Boolean)
        Add(Key, Value)
    End Sub

    ''' <summary>
    ''' The value of a column; a missing column throws. Setting a missing column adds it.
    ''' </summary>
    Default Public Property Item(ByVal Key As String) As Object
        Get
            Return mValues.Item(Key)
        End Get
        Set(ByVal value As Object)
            ' An existing column keeps its place in Keys and only its value changes; a new column
            ' goes to the end of Keys.
            If mValues.ContainsKey(Key) Then mValues.Item(Key) = value Else Add(Key, value)
        End Set
    End Property
    Public Property Value(ByVal Key As String) As Object
        Get
            Return Item(Key)
        End Get
        Set(ByVal value As Object)
            Item(Key) = value
        End Set
    End Property

    ''' <summary>
    ''' Reads give "" for Nothing or DBNull and otherwise CStr, so a stored Integer 5 reads "5".
    ''' Setting stores the String, replacing a value of any other type.
    ''' </summary>
    Public Property Item1(ByVal Key As String) As String
        Get
            Return ToText(mValues.Item(Key))
        End Get
        Set(ByVal value As String)
            Item(Key) = value
        End Set
    End Property
    ''' <summary>
    ''' A missing column throws, as with Item. An empty value (Nothing, DBNull or "") gives 0 or
    ''' False instead of reaching the conversion.
    ''' </summary>
    Public ReadOnly Property Item2(ByVal Key As String) As Integer
        Get
            Return ToInteger(mValues.Item(Key))
        End Get
    End Property
    Public ReadOnly Property Item3(ByVal Key As String) As Double
        Get
            Return ToDouble(mValues.Item(Key))
        End Get
    End Property
    Public ReadOnly Property Item4(ByVal Key As String) As Boolean
        Get
            Return ToBoolean(mValues.Item(Key))
        End Get
    End Property

    ''' <summary>
    ''' Item1 to Item4 under the other names the parts give them.
    ''' </summary>
    Public Overloads Function ToString(ByVal Key As String) As String
        Return Item1(Key)
    End Function
    Public Function ToInteger(ByVal Key As String) As Integer
        Return Item2(Key)
    End Function
    Public Function ValueInt(ByVal Key As String) As Integer
        Return Item2(Key)
    End Function
    Public Function ToDouble(ByVal Key As String) As Double
        Return Item3(Key)
    End Function
    Public Function ValueDbl(ByVal Key As String) As Double
        Return Item3(Key)
    End Function
    Public Function ToBoolean(ByVal Key As String) As Boolean
        Return Item4(Key)
    End Function
    Public Function ValueBoo(ByVal Key As String) As Boolean
        Return Item4(Key)
    End Function

    ''' <summary>
    ''' As Item1 to Item4, but a missing column gives the empty value of the type.
    ''' </summary>
    Public Function TryGetValue1(ByVal Key As String) As String
        ' Find gives Nothing for a missing column, and the converters turn Nothing into "", 0, 0.0
        ' or False. A missing column and an empty one therefore read the same; ContainsKey tells
        ' them apart.
        Return ToText(Find(Key))
    End Function
    Public Function TryGetValue2(ByVal Key As String) As Integer
        Return ToInteger(Find(Key))
    End Function
    Public Function TryGetValue3(ByVal Key As String) As Double
        Return ToDouble(Find(Key))
    End Function
    Public Function TryGetValue4(ByVal Key As String) As Boolean
        Return ToBoolean(Find(Key))
    End Function

    Private Function Find(ByVal Key As String) As Object
        Dim Result As Object = Nothing
        mValues.TryGetValue(Key, Result)
        Return Result
    End Function

    Private Shared Function IsEmpty(ByVal Value As Object) As Boolean
        ' Only a zero-length String counts as empty; " " is not empty and goes on to the
        ' conversion.
        Return Value Is Nothing OrElse Value Is DBNull.Value OrElse (TypeOf Value Is String AndAlso CStr(Value).Length = 0)
    End Function
    Private Shared Function ToText(ByVal Value As Object) As String
        If Value Is Nothing OrElse Value Is DBNull.Value Then Return ""
        Return CStr(Value)
    End Function
    Private Shared Function ToInteger(ByVal Value As Object) As Integer
        If IsEmpty(Value) Then Return 0
        ' CInt rounds a Double to the nearest even number on a tie: 2.5 gives 2 and 3.5 gives 4.
        Return CInt(Value)
    End Function
    Private Shared Function ToDouble(ByVal Value As Object) As Double
        If IsEmpty(Value) Then Return 0
        ' Text is read by Generals.GetDouble and not by CDbl; every other value goes through CDbl.
        If TypeOf Value Is String Then Return Generals.GetDouble(CStr(Value))
        Return CDbl(Value)
    End Function
    Private Shared Function ToBoolean(ByVal Value As Object) As Boolean
        If IsEmpty(Value) Then Return False
        ' CBool makes any non-zero number True.
        Return CBool(Value)
    End Function

    Public Function ContainsKey(ByVal Key As String) As Boolean
        Return mValues.ContainsKey(Key)
    End Function
    Public Function IndexOfKey(ByVal Key As String) As Integer
        ' This scan uses the same ignore-case rule as the dictionary, so the index it gives is the
        ' position in Keys. It gives -1 when the name is missing.
        For i As Integer = 0 To mKeys.Count - 1
            If String.Compare(mKeys(i), Key, StringComparison.OrdinalIgnoreCase) = 0 Then Return i
        Next
        Return -1
    End Function
    Public Function IndexOf(ByVal Key As String) As Integer
        Return IndexOfKey(Key)
    End Function

    Public ReadOnly Property Keys() As String()
        Get
            ' Each call gives a new array, so changing that array leaves the row unchanged.
            Return mKeys.ToArray
        End Get
    End Property
    Public ReadOnly Property Count() As Integer
        Get
            Return mKeys.Count
        End Get
    End Property

    Public Sub Remove(ByVal Key As String)
        ' The index is found first, so a missing name returns before either list changes.
        ' mValues.Remove takes the caller's casing, which the ignore-case comparer still matches.
        Dim Index As Integer = IndexOfKey(Key)
        If Index < 0 Then Return
        mKeys.RemoveAt(Index)
        mValues.Remove(Key)
    End Sub
    Public Sub Clear()
        mKeys.Clear()
        mValues.Clear()
    End Sub

    ''' <summary>
    ''' A new row with the same columns and values (the values themselves are shared).
    ''' </summary>
    Public Function Clone() As Row
        Dim Result As New Row
        ' Columns are copied in mKeys order, so the clone keeps the column order.
        ' Plugin_Table.Add(CopyDefinition) relies on this clone and then sets the code column of
        ' the copy.
        For Each Key As String In mKeys
            Result.Add(Key, mValues.Item(Key))
        Next
        Return Result
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Dispose only empties the row, so the row can still be filled again afterwards.
        Clear()
    End Sub
End Class
