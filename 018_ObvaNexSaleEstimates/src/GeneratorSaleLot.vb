''' <summary>
''' Keeps the generator items of one lot in a SortedDictionary, so Keys and ToArray list them in
''' ascending key order. Add throws on a key that is already present, and Item throws for an unknown
''' key, as the dictionary itself does. ToArray gives the snapshot that GeneratorSaleTaskEstimated
''' walks. Dispose empties and drops the dictionary, after which every member except Lot fails.
''' </summary>
<Microsoft.VisualBasic.ComClass()> Public Class GeneratorSaleLot : Implements IDisposable
    Private mList As New SortedDictionary(Of String, GeneratorSaleItem)
    Private mLot$ = ""

    Public Sub New(ByVal NewLot As String)
        mLot = NewLot
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        If mList IsNot Nothing Then
            mList.Clear()
            mList = Nothing
        End If
        GC.SuppressFinalize(Me)
    End Sub

    Public ReadOnly Property Lot() As String
        Get
            Return mLot
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Return mList.Count
        End Get
    End Property
    Public ReadOnly Property Item(ByVal key$) As GeneratorSaleItem
        Get
            Return mList(key)
        End Get
    End Property
    Public ReadOnly Property Keys() As String()
        Get
            Dim Value(mList.Keys.Count - 1) As String
            mList.Keys.CopyTo(Value, 0)
            Return Value
        End Get
    End Property
    Public Sub Add(ByVal key$, ByVal Item As GeneratorSaleItem)
        mList.Add(key, Item)
    End Sub
    Public Function ContainsKey(ByVal key$) As Boolean
        Return mList.ContainsKey(key)
    End Function
    Public Function ToArray() As GeneratorSaleItem()
        Dim Value(mList.Values.Count - 1) As GeneratorSaleItem
        mList.Values.CopyTo(Value, 0)
        ToArray = Value
    End Function
End Class
