' Builds a read-only, two-key table by joining the totals of a batch table with either the
' descriptive columns of an estimate table or the rate of a VAT table. One of the two Initializes
' overloads must run first: it fixes the column set and copies one row per key pair of the batch
' table into an in-memory dictionary. Row lookups resolve a (Code, Code2) pair to its key by
' scanning the batch table's current keys, then read the copied row. Keys, counts, filters and
' code-format settings are passed straight to the batch table. Every write member of the interface
' does nothing.
Option Strict On
Option Explicit On
Option Infer Off

Imports ObvaNex.Library

''' <summary>
''' 本类采用 Readonly 方式从 DataVAT+Batch 与 DataEstimate+Batch (组合)构建数据。
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Friend Class gn_DataBatch : Implements IDisposable : Implements ITable2

    ''' <summary>
    ''' Batch table given to Initializes. It supplies keys, format settings and counts for the whole
    ''' lifetime of this object. Dispose only drops the reference and does not dispose it, so the
    ''' caller keeps ownership.
    ''' </summary>
    Private sData As ITable2
    ''' <summary>
    ''' Snapshot filled once by Initializes, holding one row per key that sData.Keys returned at
    ''' that moment. Later changes to the batch table are not copied here.
    ''' </summary>
    Private mRows As Dictionary(Of KeyDefinition2, Library.Row)
    Private mColumns As Columns

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Releases the snapshot and the column set. Any member that reads sData or mRows after this
    ''' throws a NullReferenceException until Initializes runs again.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        sData = Nothing
        If mRows IsNot Nothing Then
            mRows.Clear()
            mRows = Nothing
        End If
        If mColumns IsNot Nothing Then
            mColumns.Dispose()
            mColumns = Nothing
        End If
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' mRows = DataBatch + DataEstimate
    ''' </summary>
    Public Sub Initializes(ByRef DataBatch As ITable2, ByRef DataEstimate As Library.ITable1)

        ' The constructor sets nothing, so this must run before any row, column or count member is
        ' used. Calling it again replaces both the columns and the snapshot.
        sData = DataBatch
        mColumns = New Columns("Batch")

        ' The column names here must match the names passed to R.Add below, because rows are read
        ' back by column name.
        mColumns.Add("Code")
        mColumns.Add("CodeVAT")
        mColumns.Add("CodeLibrary")
        mColumns.Add("Reference")
        mColumns.Add("Title")
        mColumns.Add("Description")
        mColumns.Add("Total")
        mColumns.Add("TotalTTC")
        mColumns.Add("TotalReserved")
        mColumns.Add("TotalTTCReserved")

        mRows = New Dictionary(Of KeyDefinition2, Library.Row)

        Dim mKeys() As KeyDefinition2
        Dim k As Integer
        Dim R As Library.Row

        ' Each key pair becomes one row. The descriptive columns come from the estimate table and
        ' the totals come from the batch table.
        mKeys = sData.Keys
        For k = 0 To mKeys.Length - 1

            R = New Library.Row

            R.Add("Code", mKeys(k).Code)
            R.Add("CodeVAT", mKeys(k).Code2)
            ' The estimate table is looked up by Code alone. Every VAT code under the same batch
            ' code therefore gets the same library code, reference, title and description.
            R.Add("CodeLibrary", DataEstimate.Rows(mKeys(k).Code, "CodeLibrary"))
            R.Add("Reference", DataEstimate.Rows(mKeys(k).Code, "Reference"))
            R.Add("Title", DataEstimate.Rows(mKeys(k).Code, "Title"))
            R.Add("Description", DataEstimate.Rows(mKeys(k).Code, "Description"))
            R.Add("Total", DataBatch.Rows(mKeys(k).Code, mKeys(k).Code2, "Total"))
            R.Add("TotalTTC", DataBatch.Rows(mKeys(k).Code, mKeys(k).Code2, "TotalTTC"))
            R.Add("TotalReserved", DataBatch.Rows(mKeys(k).Code, mKeys(k).Code2, "TotalReserved"))
            R.Add("TotalTTCReserved", DataBatch.Rows(mKeys(k).Code, mKeys(k).Code2, "TotalTTCReserved"))

            ' Dictionary.Add throws an ArgumentException if sData.Keys returns the same key twice.
            mRows.Add(mKeys(k), R)

        Next k

    End Sub

    ''' <summary>
    ''' mRows = DataBatch + DataVAT
    ''' </summary>
    Public Sub Initializes(ByRef DataBatch As ITable2, ByRef DataVAT As ITable1, ByVal NoUsed As Boolean)

        ' The Boolean argument is never read. It only selects this VAT overload instead of the
        ' estimate overload.
        sData = DataBatch
        mColumns = New Columns("Batch")

        mColumns.Add("Code")
        mColumns.Add("CodeVAT")
        mColumns.Add("Rate")
        mColumns.Add("Total")
        mColumns.Add("TotalTTC")
        mColumns.Add("TotalReserved")
        mColumns.Add("TotalTTCReserved")

        mRows = New Dictionary(Of KeyDefinition2, Library.Row)

        Dim mKeys() As KeyDefinition2
        Dim k As Integer
        Dim R As Library.Row

        mKeys = sData.Keys
        For k = 0 To mKeys.Length - 1

            R = New Library.Row

            R.Add("Code", mKeys(k).Code)
            R.Add("CodeVAT", mKeys(k).Code2)
            ' The rate is looked up by Code2 only. For the keys ("A","V1") and ("B","V1"), both
            ' rows read DataVAT.Rows("V1","Rate") and get the same rate.
            R.Add("Rate", DataVAT.Rows(mKeys(k).Code2, "Rate"))
            R.Add("Total", DataBatch.Rows(mKeys(k).Code, mKeys(k).Code2, "Total"))
            R.Add("TotalTTC", DataBatch.Rows(mKeys(k).Code, mKeys(k).Code2, "TotalTTC"))
            R.Add("TotalReserved", DataBatch.Rows(mKeys(k).Code, mKeys(k).Code2, "TotalReserved"))
            R.Add("TotalTTCReserved", DataBatch.Rows(mKeys(k).Code, mKeys(k).Code2, "TotalTTCReserved"))

            mRows.Add(mKeys(k), R)

        Next k

    End Sub

#Region "实现 ITable2 接口"

    Public ReadOnly Property IndexConnexion() As Integer Implements ITable.IndexConnexion
        Get
            Return 0
        End Get
    End Property

    Public ReadOnly Property TypeQuerySQL() As TypeQuerySQL Implements ITable.TypeQuerySQL
        Get
            Return sData.TypeQuerySQL
        End Get
    End Property

    Public ReadOnly Property AutoResizeCodeFormat() As Boolean Implements ITable.AutoResizeCodeFormat
        Get
            Return sData.AutoResizeCodeFormat
        End Get
    End Property

    Public ReadOnly Property AutoResizeCodeFormat2() As Boolean Implements ITable2.AutoResizeCodeFormat2
        Get
            Return sData.AutoResizeCodeFormat2
        End Get
    End Property

    Public ReadOnly Property CodeDelimitation() As String Implements ITable.CodeDelimitation
        Get
            Return sData.CodeDelimitation
        End Get
    End Property

    Public ReadOnly Property CodeDelimitation2() As String Implements ITable2.CodeDelimitation2
        Get
            Return sData.CodeDelimitation2
        End Get
    End Property

    Public ReadOnly Property CodeFormat() As String Implements ITable.CodeFormat
        Get
            Return sData.CodeFormat
        End Get
    End Property

    Private Function GetFormatedCode(ByVal Code As String) As String Implements ITable.GetFormatedCode
        ' Passes this object as ITable, so the first-code format is built from the
        ' CodeDelimitation, CodeFormat and AutoResizeCodeFormat values delegated to sData.
        Return Generals.MakeFormatCode(Code, CType(Me, ITable))
    End Function

    Public ReadOnly Property CodeFormat2() As String Implements ITable2.CodeFormat2
        Get
            Return sData.CodeFormat2
        End Get
    End Property

    Private Function GetFormatedCode2(ByVal Code2 As String) As String Implements ITable2.GetFormatedCode2
        ' The second code is formatted from the delegated second-code settings, which are passed
        ' one by one.
        Return Generals.MakeFormatCode(Code2, CodeDelimitation2, CodeFormat2, AutoResizeCodeFormat2)
    End Function

    Public ReadOnly Property Columns() As Columns Implements ITable.Columns
        Get
            Return mColumns
        End Get
    End Property

    Public ReadOnly Property Keys() As KeyDefinition2() Implements ITable2.Keys
        Get
            Return sData.Keys
        End Get
    End Property

    Public ReadOnly Property Keys(ByVal Code As String) As String() Implements ITable2.Keys
        Get
            Return sData.Keys(Code)
        End Get
    End Property

    Public ReadOnly Property Keys2(ByVal Code2 As String) As String() Implements ITable2.Keys2
        Get
            Return sData.Keys2(Code2)
        End Get
    End Property

    Private ReadOnly Property Layout() As TableViewStyle.ViewStyle Implements ITable.Layout
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property [ReadOnly]() As Boolean Implements ITable.ReadOnly
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Finds the row for a key pair. It returns Nothing when sData has no such pair. If the pair
    ''' was added to sData after Initializes, mRows.Item throws a KeyNotFoundException.
    ''' </summary>
    Default Public ReadOnly Property Rows(ByVal Code As String, ByVal Code2 As String) As Library.Row Implements ITable2.Rows
        Get
            Dim mK As KeyDefinition2 = GetKeyDefinition(Code, Code2)
            If mK Is Nothing Then Return Nothing
            Return mRows.Item(mK)
        End Get
    End Property

    Default Public ReadOnly Property Rows(ByVal Code As String, ByVal Code2 As String, ByVal NameOfColumn As String) As Object Implements ITable2.Rows
        Get
            Dim R As Row = Me.Rows(Code, Code2)
            ' A missing key pair returns an empty string instead of Nothing, so callers that read
            ' one column always get a value.
            If R Is Nothing Then Return ""
            Return R.Item(NameOfColumn)
        End Get
    End Property

    Public ReadOnly Property RowsAllForCode(ByVal Code As String) As Library.Row() Implements ITable2.RowsAllForCode
        Get
            ' Walks the batch table's current keys in their order and collects the snapshot row of
            ' each key whose Code matches. The result is an empty array when nothing matches.
            Dim mKeys() As KeyDefinition2 = sData.Keys
            Dim R As New Generic.List(Of Library.Row)
            Dim k As Integer
            For k = 0 To mKeys.Length - 1
                If mKeys(k).Code = Code Then
                    R.Add(mRows.Item(mKeys(k)))
                End If
            Next k
            Return R.ToArray
        End Get
    End Property

    Public ReadOnly Property RowsAllForCode2(ByVal Code2 As String) As Library.Row() Implements ITable2.RowsAllForCode2
        Get
            Dim mKeys() As KeyDefinition2 = sData.Keys
            Dim R As New Generic.List(Of Library.Row)
            Dim k As Integer
            For k = 0 To mKeys.Length - 1
                If mKeys(k).Code2 = Code2 Then
                    R.Add(mRows.Item(mKeys(k)))
                End If
            Next k
            Return R.ToArray
        End Get
    End Property

    Public ReadOnly Property Count() As Integer Implements ITable.Count
        Get
            ' This counts the snapshot, while RowsCountForCode and RowsCountForCode2 ask the batch
            ' table. The two can differ if sData changes after Initializes.
            Return mRows.Count
        End Get
    End Property

    Public ReadOnly Property RowsCountForCode(ByVal Code As String) As Integer Implements ITable2.RowsCountForCode
        Get
            Return sData.RowsCountForCode(Code)
        End Get
    End Property

    Public ReadOnly Property RowsCountForCode2(ByVal Code2 As String) As Integer Implements ITable2.RowsCountForCode2
        Get
            Return sData.RowsCountForCode2(Code2)
        End Get
    End Property

    Public Function GetKeys(ByRef Filter As FiltersDefinition) As KeyDefinition2() Implements ITable2.GetKeys
        Return sData.GetKeys(Filter)
    End Function

    Public ReadOnly Property KeysBySeparator(ByVal UseSeparator As String) As String() Implements ITable2.KeysBySeparator
        Get
            Return sData.KeysBySeparator(UseSeparator)
        End Get
    End Property

    Private Function GetKeyDefinition(ByVal Code As String, ByVal Code2 As String) As KeyDefinition2
        ' Linear scan over all keys, repeated on every lookup, that returns the first key whose
        ' Code and Code2 both match. The key object it returns is then used as the dictionary key.
        Dim mKeys() As KeyDefinition2 = sData.Keys
        Dim k As Integer
        For k = 0 To mKeys.Length - 1
            If Not mKeys(k).Code = Code Then Continue For
            If Not mKeys(k).Code2 = Code2 Then Continue For
            Return mKeys(k)
        Next k
        Return Nothing
    End Function

#End Region

#Region "实现 ITable2 接口 - 过时的成员"

    ''' <summary>
    ''' These interface members have empty bodies. Add, Update, Remove and Refresh leave mRows
    ''' unchanged, and this Initializes returns the default False.
    ''' </summary>
    Private Function Initializes(ByRef MyDefPlugin As IDefinePlugin) As Boolean Implements Library.ITable.Initializes

    End Function
    Private Sub Refresh() Implements ITable.Refresh

    End Sub

    Private Sub Add(ByRef Codes As Library.CopyDefinition) Implements ITable2.Add
    End Sub

    Private Sub Add(ByVal Code As String, ByVal Code2 As String, Optional ByRef Row As Library.Row = Nothing) Implements ITable2.Add
    End Sub

    Private Sub Add2(ByRef Codes2 As Library.CopyDefinition) Implements ITable2.Add2
    End Sub

    Private Sub Update(ByVal Code As String, ByVal Code2 As String, ByRef Values As Library.ValuesDefinition) Implements ITable2.Update
    End Sub

    Private Sub Update(ByVal Code As String, ByVal Code2 As String, ByVal NamOfColumn As String, ByVal Value As Object) Implements ITable2.Update
    End Sub

    Private Sub Updates(ByRef Filter As Library.FiltersDefinition, ByRef Values As Library.ValuesDefinition) Implements Library.ITable.Updates
    End Sub

    Private Sub Remove(ByVal CodeCode2 As KeyDefinition2) Implements Library.ITable2.Remove
    End Sub
    Private Sub Remove(ByRef Code() As String) Implements Library.ITable2.Remove
    End Sub

    Private Sub Remove2(ByRef Code2() As String) Implements Library.ITable2.Remove2
    End Sub

    Private Sub RemoveAll() Implements ITable.RemoveAll
    End Sub

#End Region

End Class
