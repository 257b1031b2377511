''' <summary>
''' What the link tables share: rows keyed by several codes (mNameColumnOfCode, mNameColumnOfCode2
''' and, for three, mNameColumnOfCode3) in one table of the plug-in's database.
''' </summary>
Public MustInherit Class Plugin_DBLink
    Implements ITable, IDisposable

    ''' <summary>
    ''' Plugin definition that Initializes receives and keeps. It supplies the connection and the
    ''' read-only flag, and receives errors through SendErr. Dispose sets it to Nothing.
    ''' </summary>
    Protected MyDefPlugin As IDefinePlugin = Nothing
    Protected mConnexion As DbConnection = Nothing
    ''' <summary>
    ''' Which of the plug-in's connections Initializes takes. The connection is read only once, so a
    ''' subclass must set this index before Initializes runs.
    ''' </summary>
    Protected mIndexConnexion As Integer = 0
    ''' <summary>
    ''' Passed to Filters.ToSQLNoTable in KeysFiltered, so filter SQL is written for this query
    ''' type. The default is the member whose value is 0.
    ''' </summary>
    Protected mTypeQuerySQL As TypeQuerySQL = CType(0, TypeQuerySQL)
    ''' <summary>
    ''' Table name placed in square brackets in every statement. It must be set before Initializes,
    ''' because ReadColumns and MakeKeys already use it there.
    ''' </summary>
    Protected mNameTable As String = ""
    ''' <summary>
    ''' The code column names feed CodeColumns. Their order fixes the position of each code in every
    ''' Codes array, in the SELECT list and in ORDER BY. Only Plugin_DBLink3 uses the third one.
    ''' </summary>
    Protected mNameColumnOfCode As String = "Code"
    Protected mNameColumnOfCode2 As String = "Code2"
    Protected mNameColumnOfCode3 As String = "Code3"
    ''' <summary>
    ''' Per-column format settings for Generals.MakeFormatCode. GetFormatedCode reads the first set,
    ''' and Plugin_DBLink2.GetFormatedCode2 reads the second.
    ''' </summary>
    Protected mCodeFormat As String = ""
    Protected mCodeFormat2 As String = ""
    Protected mCodeFormat3 As String = ""
    Protected mCodeDelimitation As String = "."
    Protected mCodeDelimitation2 As String = "."
    Protected mCodeDelimitation3 As String = "."
    Protected mAutoResizeCodeFormat As Boolean = True
    Protected mAutoResizeCodeFormat2 As Boolean = True
    Protected mAutoResizeCodeFormat3 As Boolean = True
    ''' <summary>
    ''' Starts True, so CheckWritable refuses every write until Initializes copies the plug-in's
    ''' flag. If Initializes stops before that step, the table stays read-only.
    ''' </summary>
    Protected mReadOnly As Boolean = True
    ''' <summary>
    ''' Filled by Initializes. AddRow, UpdateRow and the Rows(..., NameOfColumn) getters use it to
    ''' map a column name to its NameInDB, and they skip names it does not know.
    ''' </summary>
    Protected mColumns As Columns = Nothing
    ''' <summary>
    ''' Kept when a subclass sets it before Initializes; otherwise Initializes creates a default
    ''' one.
    ''' </summary>
    Protected mLayout As TableViewStyle.ViewStyle = Nothing
    ''' <summary>The codes of every row, in code order.</summary>
    Protected mKeysAll As New List(Of String())

    ''' <summary>The names of the code columns, in order.</summary>
    Protected MustOverride ReadOnly Property CodeColumns() As String()

    ''' <summary>
    ''' Steps run in this order: plug-in, connection, read-only flag, layout, columns, then keys. It
    ''' returns False for a missing plug-in, a missing connection or failed keys. Only the key step
    ''' is caught, so errors from ReadColumns propagate.
    ''' </summary>
    Public Overridable Function Initializes(ByRef MyDefPlugin As IDefinePlugin) As Boolean Implements ITable.Initializes
        If MyDefPlugin Is Nothing Then Return False
        Me.MyDefPlugin = MyDefPlugin
        ' Casts the plug-in's connection at mIndexConnexion. A Nothing result makes Initializes
        ' return False before any query runs.
        mConnexion = CType(MyDefPlugin.Connexion(mIndexConnexion), DbConnection)
        If mConnexion Is Nothing Then Return False
        mReadOnly = MyDefPlugin.ReadOnly
        If mLayout Is Nothing Then mLayout = New TableViewStyle.ViewStyle
        ' Columns are read before the keys so that writes and the column getters can resolve
        ' names. The code column names go along to ReadColumns.
        mColumns = Plugin_DB.ReadColumns(mConnexion, mNameTable, Nothing, CodeColumns)
        Try
            ' Loads the key cache with the first query on the table. A failure is wrapped with the
            ' table name and sent to the plug-in, and Initializes returns False with mConnexion
            ' already set.
            MakeKeys()
        Catch ex As Exception
            Me.MyDefPlugin.SendErr(New Exception("Error to create keys in " & mNameTable, ex))
            Return False
        End Try
        Return True
    End Function

#Region "SQL"
    ''' <summary>
    ''' Thin wrappers, so subclasses build commands and parameters the way Plugin_DB does.
    ''' </summary>
    Protected Function GetCommand(ByVal Requete As String, ByVal Connexion As DbConnection) As DbCommand
        Return Plugin_DB.GetCommand(Requete, Connexion)
    End Function
    Protected Function AddParameter(ByVal Command As DbCommand, ByVal NameColumn As String, ByVal Value As Object) As DbParameter
        Return Plugin_DB.AddParameter(Command, NameColumn, Value)
    End Function
    ''' <summary>
    ''' Builds the placeholder for parameter "p" &amp; i in the connection's SQL dialect. ReadRows
    ''' adds its parameters under the same "p" &amp; i names, so a mark's number must equal the
    ''' position of its value in the parameter list.
    ''' </summary>
    Private Function Mark(ByVal i As Integer) As String
        Return Plugin_DB.ParameterSQL(mConnexion, "p" & i)
    End Function
    ''' <summary>
    ''' "[c1]=? AND [c2]=?" for the code columns given, their values added to Parameters.
    ''' </summary>
    Private Function WhereCodes(ByVal Indexes() As Integer, ByVal Codes() As String, ByVal Parameters As List(Of Object)) As String
        ' Indexes(i) selects the column and Codes(i) supplies its value, so Codes lines up with
        ' Indexes, not with CodeColumns.
        Dim Parts As New List(Of String)
        For i As Integer = 0 To Indexes.Length - 1
            ' Numbering starts at the current Parameters.Count, so values already in the list keep
            ' their marks. Example: UpdateRow puts two SET values first (p0, p1), and a two-column
            ' Plugin_DBLink2 key then gets p2 and p3.
            Parts.Add("[" & CodeColumns(Indexes(i)) & "]=" & Mark(Parameters.Count))
            Parameters.Add(Codes(i))
        Next
        Return String.Join(" AND ", Parts)
    End Function
    ''' <summary>
    ''' Returns 0 to CodeColumns.Length - 1, for example {0, 1, 2} in Plugin_DBLink3. Passing these
    ''' to WhereCodes matches a full key.
    ''' </summary>
    Private Function AllIndexes() As Integer()
        Dim Result(CodeColumns.Length - 1) As Integer
        For i As Integer = 0 To Result.Length - 1
            Result(i) = i
        Next
        Return Result
    End Function

    ''' <summary>
    ''' The rows whose code columns of Indexes hold Codes, columns under their names.
    ''' </summary>
    Protected Function ReadRows(ByVal Indexes() As Integer, ByVal Codes() As String) As Row()
        Dim Parameters As New List(Of Object)
        ' Ordering by all code columns returns rows in the same order as mKeysAll.
        Dim Requete As String = "SELECT * FROM [" & mNameTable & "] WHERE " & WhereCodes(Indexes, Codes, Parameters) & " ORDER BY " & OrderSQL() & ";"
        Dim Result As New List(Of Row)
        Using Command As DbCommand = GetCommand(Requete, mConnexion)
            ' Parameters are added in list order, which is the order WhereCodes numbered their
            ' marks.
            For i As Integer = 0 To Parameters.Count - 1
                AddParameter(Command, "p" & i, Parameters(i))
            Next
            Using Reader As DbDataReader = Command.ExecuteReader
                Do While Reader.Read
                    Dim NewRow As New Row
                    For i As Integer = 0 To Reader.FieldCount - 1
                        ' Each value is stored under the name the reader reports. The Rows(...,
                        ' NameOfColumn) getters therefore look values up by NameInDB, not by the
                        ' column's own name.
                        NewRow.Add(Reader.GetName(i), Reader.GetValue(i))
                    Next
                    Result.Add(NewRow)
                Loop
            End Using
        End Using
        Return Result.ToArray
    End Function
    ''' <summary>
    ''' Builds, for example, "[Code], [Code2]". It serves both as the SELECT list and as ORDER BY,
    ''' so reader field i is code column i.
    ''' </summary>
    Private Function OrderSQL() As String
        Dim Parts As New List(Of String)
        For Each NameColumn As String In CodeColumns
            Parts.Add("[" & NameColumn & "]")
        Next
        Return String.Join(", ", Parts)
    End Function
#End Region

    ''' <summary>
    ''' Clears the list, then rebuilds the whole key cache from the table. Every write method calls
    ''' it afterwards, so each write costs a full key read. If the query throws, the cache stays
    ''' empty or partly filled.
    ''' </summary>
    Protected Overridable Sub MakeKeys()
        mKeysAll.Clear()
        Using Command As DbCommand = GetCommand("SELECT " & OrderSQL() & " FROM [" & mNameTable & "] ORDER BY " & OrderSQL() & ";", mConnexion)
            Using Reader As DbDataReader = Command.ExecuteReader
                Do While Reader.Read
                    Dim Codes(CodeColumns.Length - 1) As String
                    For i As Integer = 0 To Codes.Length - 1
                        ' A NULL code becomes "", so in the cache it cannot be told apart from an
                        ' empty code.
                        Codes(i) = If(Reader.IsDBNull(i), "", Reader.GetValue(i).ToString)
                    Next
                    mKeysAll.Add(Codes)
                Loop
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' The codes of the rows whose code column Index holds Code.
    ''' </summary>
    Protected Function KeysWhere(ByVal Index As Integer, ByVal Code As String) As List(Of String())
        ' Scans the cache only, without a query. The result is a new list that holds the cached
        ' arrays themselves, so callers must clone an array before changing it, as CopyRows does.
        Dim Result As New List(Of String())
        For Each Codes As String() In mKeysAll
            If Codes(Index) = Code Then Result.Add(Codes)
        Next
        Return Result
    End Function

    ''' <summary>
    ''' The codes of the rows meeting the filters, in code order.
    ''' </summary>
    Protected Function KeysFiltered(ByVal Filters As FiltersDefinition) As List(Of String())
        ' With no filter, the result is a new list over the cached arrays. Otherwise the database
        ' is queried with the filter's SQL, and the codes come back in the same code order as the
        ' cache.
        If Filters Is Nothing OrElse Filters.Count = 0 Then Return New List(Of String())(mKeysAll)
        Dim Result As New List(Of String())
        Using Command As DbCommand = GetCommand("SELECT " & OrderSQL() & " FROM [" & mNameTable & "] WHERE " & Filters.ToSQLNoTable(mTypeQuerySQL) & " ORDER BY " & OrderSQL() & ";", mConnexion)
            Using Reader As DbDataReader = Command.ExecuteReader
                Do While Reader.Read
                    Dim Codes(CodeColumns.Length - 1) As String
                    For i As Integer = 0 To Codes.Length - 1
                        Codes(i) = If(Reader.IsDBNull(i), "", Reader.GetValue(i).ToString)
                    Next
                    Result.Add(Codes)
                Loop
            End Using
        End Using
        Return Result
    End Function

    ''' <summary>
    ''' Matches every code column. Nothing means no such row; if several rows share the codes, the
    ''' first in code order is returned.
    ''' </summary>
    Protected Function ReadRow(ByVal Codes() As String) As Row
        Dim Found() As Row = ReadRows(AllIndexes, Codes)
        If Found.Length = 0 Then Return Nothing
        Return Found(0)
    End Function

    Protected Sub CheckWritable()
        ' Every write calls this first, so a read-only table throws before any SQL runs.
        If mReadOnly Then Throw New ExceptionTranslated(Translation.Message.TableReadOnly)
    End Sub

    ''' <summary>
    ''' The codes come first, in column order. Then the Row's values are added, except names that
    ''' are code columns or that mColumns does not know; those are dropped without an error. The
    ''' keys are reloaded afterwards.
    ''' </summary>
    Protected Sub AddRow(ByVal Codes() As String, ByVal Row As Row)
        CheckWritable()
        Dim Names As New List(Of String)
        Dim Parameters As New List(Of Object)
        For i As Integer = 0 To Codes.Length - 1
            Names.Add("[" & CodeColumns(i) & "]")
            Parameters.Add(Codes(i))
        Next
        If Row IsNot Nothing Then
            For Each Key As String In Row.Keys
                ' Skipping code column names lets a Row read from another key, as in CopyRows, be
                ' inserted without its old codes overwriting the target codes.
                If Plugin_DB.HasName(CodeColumns, Key) OrElse mColumns.IndexOf(Key) < 0 Then Continue For
                Names.Add("[" & mColumns(Key).NameInDB & "]")
                Parameters.Add(Row.Item(Key))
            Next
        End If
        Dim Marks As New List(Of String)
        ' One mark per value, p0 to pN-1, in the same order as Names and Parameters.
        For i As Integer = 0 To Parameters.Count - 1
            Marks.Add(Mark(i))
        Next
        Plugin_DB.Execute(mConnexion, "INSERT INTO [" & mNameTable & "] (" & String.Join(", ", Names) & ") VALUES (" & String.Join(", ", Marks) & ");", Parameters.ToArray)
        MakeKeys()
    End Sub

    ''' <summary>
    ''' Adds a copy of the rows of each code of Codes.Keys, under the code it maps to in the code
    ''' column Index.
    ''' </summary>
    Protected Sub CopyRows(ByVal Index As Integer, ByVal Codes As CopyDefinition)
        ' For Plugin_DBLink2 with Index 0 and Codes mapping "A" to "B", each link (A, x) is added
        ' as (B, x) with the other columns of (A, x). Because AddRow reloads the keys, HasKey sees
        ' rows added earlier in the same call. KeysWhere returns a separate list, so that reload
        ' does not disturb the inner loop.
        CheckWritable()
        For Each Key As String In Codes.Keys
            For Each Source As String() In KeysWhere(Index, Key)
                ' The clone keeps the cached source key unchanged when the code at Index is
                ' replaced.
                Dim Target() As String = CType(Source.Clone, String())
                Target(Index) = Codes(Key)
                ' An existing target key is left as it is, so a copy never duplicates or
                ' overwrites a link.
                If HasKey(Target) Then Continue For
                AddRow(Target, ReadRow(Source))
            Next
        Next
    End Sub

    ''' <summary>
    ''' Compares whole keys against the cache. Joining with a NUL character keeps {"AB", "C"}
    ''' distinct from {"A", "BC"}.
    ''' </summary>
    Private Function HasKey(ByVal Codes() As String) As Boolean
        For Each Other As String() In mKeysAll
            If String.Join(vbNullChar, Other) = String.Join(vbNullChar, Codes) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' SET values are numbered first and the key's WHERE marks follow them. Unknown column names
    ''' are skipped. If no value remains, nothing runs and the keys are not reloaded. A value may
    ''' rename a code column; MakeKeys then picks up the new codes.
    ''' </summary>
    Protected Sub UpdateRow(ByVal Codes() As String, ByVal Values As ValuesDefinition)
        CheckWritable()
        Dim Parameters As New List(Of Object)
        Dim Parts As New List(Of String)
        For i As Integer = 0 To Values.Count - 1
            If mColumns.IndexOf(Values(i).NameOfColumn) < 0 Then Continue For
            Parts.Add("[" & mColumns(Values(i).NameOfColumn).NameInDB & "]=" & Mark(Parameters.Count))
            Parameters.Add(Values(i).Value)
        Next
        If Parts.Count = 0 Then Return
        Dim Where As String = WhereCodes(AllIndexes, Codes, Parameters)
        Plugin_DB.Execute(mConnexion, "UPDATE [" & mNameTable & "] SET " & String.Join(", ", Parts) & " WHERE " & Where & ";", Parameters.ToArray)
        MakeKeys()
    End Sub

    ''' <summary>
    ''' Removes the rows whose code column Index holds one of Codes.
    ''' </summary>
    Protected Sub RemoveWhere(ByVal Index As Integer, ByVal Codes() As String)
        ' Runs one DELETE per code, each reusing Mark(0) because every statement has a single
        ' parameter. It removes all rows holding that code at Index and reloads the keys once at
        ' the end.
        CheckWritable()
        For Each Code As String In Codes
            Plugin_DB.Execute(mConnexion, "DELETE FROM [" & mNameTable & "] WHERE [" & CodeColumns(Index) & "]=" & Mark(0) & ";", New Object() {Code})
        Next
        MakeKeys()
    End Sub
    ''' <summary>
    ''' Deletes only rows whose every code column matches Codes.
    ''' </summary>
    Protected Sub RemoveRow(ByVal Codes() As String)
        CheckWritable()
        Dim Parameters As New List(Of Object)
        Plugin_DB.Execute(mConnexion, "DELETE FROM [" & mNameTable & "] WHERE " & WhereCodes(AllIndexes, Codes, Parameters) & ";", Parameters.ToArray)
        MakeKeys()
    End Sub

#Region "ITable"
    Public Overridable Property CodeFormat() As String Implements ITable.CodeFormat
        Get
            Return mCodeFormat
        End Get
        Set(ByVal value As String)
            mCodeFormat = value
        End Set
    End Property
    Public Overridable Property CodeDelimitation() As String Implements ITable.CodeDelimitation
        Get
            Return mCodeDelimitation
        End Get
        Set(ByVal value As String)
            mCodeDelimitation = value
        End Set
    End Property
    Public Overridable Property AutoResizeCodeFormat() As Boolean Implements ITable.AutoResizeCodeFormat
        Get
            Return mAutoResizeCodeFormat
        End Get
        Set(ByVal value As Boolean)
            mAutoResizeCodeFormat = value
        End Set
    End Property
    ''' <summary>
    ''' Uses only the first set of format settings.
    ''' </summary>
    Public Function GetFormatedCode(ByVal Code As String) As String Implements ITable.GetFormatedCode
        Return Generals.MakeFormatCode(Code, mCodeDelimitation, mCodeFormat, mAutoResizeCodeFormat)
    End Function
    Public ReadOnly Property Columns() As Columns Implements ITable.Columns
        Get
            Return mColumns
        End Get
    End Property
    ''' <summary>
    ''' Read from the cache, not the table, so changes made outside this object appear only after
    ''' Refresh.
    ''' </summary>
    Public ReadOnly Property Count() As Integer Implements ITable.Count
        Get
            Return mKeysAll.Count
        End Get
    End Property
    Public ReadOnly Property IndexConnexion() As Integer Implements ITable.IndexConnexion
        Get
            Return mIndexConnexion
        End Get
    End Property
    Public ReadOnly Property [ReadOnly]() As Boolean Implements ITable.ReadOnly
        Get
            Return mReadOnly
        End Get
    End Property
    Public ReadOnly Property TypeQuerySQL() As TypeQuerySQL Implements ITable.TypeQuerySQL
        Get
            Return mTypeQuerySQL
        End Get
    End Property
    Public Overridable Property Layout() As TableViewStyle.ViewStyle Implements ITable.Layout
        Get
            Return mLayout
        End Get
        Set(ByVal value As TableViewStyle.ViewStyle)
            mLayout = value
        End Set
    End Property
    Public Sub Refresh() Implements ITable.Refresh
        MakeKeys()
    End Sub
    ''' <summary>
    ''' Removes the rows of these codes (first code column).
    ''' </summary>
    Public Sub Remove(ByRef Code() As String) Implements ITable.Remove
        ' Acts on code column 0. For Plugin_DBLink2, "A" removes every link of A, whatever its
        ' second code.
        RemoveWhere(0, Code)
    End Sub
    Public Sub RemoveAll() Implements ITable.RemoveAll
        CheckWritable()
        ' Deletes with no parameters and then empties the cache through MakeKeys.
        Plugin_DB.Execute(mConnexion, "DELETE FROM [" & mNameTable & "];", New Object() {})
        MakeKeys()
    End Sub
    ''' <summary>
    ''' Writes the values into every row meeting the filter.
    ''' </summary>
    Public Sub Updates(ByRef Filter As FiltersDefinition, ByRef Values As ValuesDefinition) Implements ITable.Updates
        ' KeysFiltered returns its own list, so the key reload inside each UpdateRow does not
        ' disturb this loop. When nothing matches, no UpdateRow runs and a read-only table raises
        ' nothing.
        For Each Codes As String() In KeysFiltered(Filter)
            UpdateRow(Codes, Values)
        Next
    End Sub
#End Region

    ''' <summary>
    ''' Only drops the cache and the references. The connection object is not closed here.
    ''' </summary>
    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        mKeysAll.Clear()
        mConnexion = Nothing
        MyDefPlugin = Nothing
        GC.SuppressFinalize(Me)
    End Sub
End Class

''' <summary>
''' A link table between a code and a second code (Work_Articles_Links, ...).
''' </summary>
Public Class Plugin_DBLink2
    Inherits Plugin_DBLink
    Implements ITable2

    Protected Overrides ReadOnly Property CodeColumns() As String()
        Get
            ' Position 0 holds the code and 1 the second code. Every index passed to KeysWhere,
            ' ReadRows and RemoveWhere in this class follows this order.
            Return New String() {mNameColumnOfCode, mNameColumnOfCode2}
        End Get
    End Property

    Public ReadOnly Property AutoResizeCodeFormat2() As Boolean Implements ITable2.AutoResizeCodeFormat2
        Get
            Return mAutoResizeCodeFormat2
        End Get
    End Property
    Public ReadOnly Property CodeDelimitation2() As String Implements ITable2.CodeDelimitation2
        Get
            Return mCodeDelimitation2
        End Get
    End Property
    Public ReadOnly Property CodeFormat2() As String Implements ITable2.CodeFormat2
        Get
            Return mCodeFormat2
        End Get
    End Property
    ''' <summary>
    ''' Formats a second code with the second set of settings.
    ''' </summary>
    Public Function GetFormatedCode2(ByVal Code2 As String) As String Implements ITable2.GetFormatedCode2
        Return Generals.MakeFormatCode(Code2, mCodeDelimitation2, mCodeFormat2, mAutoResizeCodeFormat2)
    End Function

    ''' <summary>
    ''' Turns a cached array into a key: Codes(0) is the code and Codes(1) the second code.
    ''' </summary>
    Private Shared Function ToKey(ByVal Codes() As String) As KeyDefinition2
        Return New KeyDefinition2(Codes(0), Codes(1))
    End Function
    ''' <summary>The code at Index of each of Keys; Nothing when there is none (a code without links).</summary>
    Private Shared Function CodesAt(ByVal Keys As List(Of String()), ByVal Index As Integer) As String()
        ' Example: with links (A, x) and (A, y), Keys("A") gives KeysWhere rows {A, x} and {A, y},
        ' and index 1 yields {"x", "y"}.
        If Keys.Count = 0 Then Return Nothing
        Dim Result As New List(Of String)
        For Each Codes As String() In Keys
            Result.Add(Codes(Index))
        Next
        Return Result.ToArray
    End Function

    Public ReadOnly Property Keys() As KeyDefinition2() Implements ITable2.Keys
        Get
            ' All keys from the cache, in code order.
            Return mKeysAll.ConvertAll(AddressOf ToKey).ToArray
        End Get
    End Property
    ''' <summary>The second codes linked to a code.</summary>
    Public ReadOnly Property Keys(ByVal Code As String) As String() Implements ITable2.Keys
        Get
            Return CodesAt(KeysWhere(0, Code), 1)
        End Get
    End Property
    ''' <summary>The codes linked to a second code.</summary>
    Public ReadOnly Property Keys2(ByVal Code2 As String) As String() Implements ITable2.Keys2
        Get
            Return CodesAt(KeysWhere(1, Code2), 0)
        End Get
    End Property
    ''' <summary>Each key as one text: code, separator, second code.</summary>
    Public ReadOnly Property KeysBySeparator(ByVal UseSeparator As String) As String() Implements ITable2.KeysBySeparator
        Get
            Dim Result As New List(Of String)
            For Each Codes As String() In mKeysAll
                ' Example: separator "|" and link (A, x) give "A|x".
                Result.Add(Codes(0) & UseSeparator & Codes(1))
            Next
            Return Result.ToArray
        End Get
    End Property
    Public Function GetKeys(ByRef Filter As FiltersDefinition) As KeyDefinition2() Implements ITable2.GetKeys
        ' Filtered in SQL, returned in code order.
        Return KeysFiltered(Filter).ConvertAll(AddressOf ToKey).ToArray
    End Function

    Default Public ReadOnly Property Rows(ByVal Code As String, ByVal Code2 As String) As Row Implements ITable2.Rows
        Get
            ' Nothing when the pair is not linked.
            Return ReadRow(New String() {Code, Code2})
        End Get
    End Property
    Default Public ReadOnly Property Rows(ByVal Code As String, ByVal Code2 As String, ByVal NameOfColumn As String) As Object Implements ITable2.Rows
        Get
            Dim Found As Row = Rows(Code, Code2)
            If Found Is Nothing OrElse mColumns.IndexOf(NameOfColumn) < 0 Then Return Nothing
            ' ReadRows stores values under their database names, so the column is first mapped to
            ' its NameInDB. An unknown column gives Nothing.
            Return Found.Item(mColumns(NameOfColumn).NameInDB)
        End Get
    End Property
    Public ReadOnly Property RowsAllForCode(ByVal Code As String) As Row() Implements ITable2.RowsAllForCode
        Get
            ' Queries the database. The counts below read the cache instead.
            Return ReadRows(New Integer() {0}, New String() {Code})
        End Get
    End Property
    Public ReadOnly Property RowsAllForCode2(ByVal Code2 As String) As Row() Implements ITable2.RowsAllForCode2
        Get
            Return ReadRows(New Integer() {1}, New String() {Code2})
        End Get
    End Property
    Public ReadOnly Property RowsCountForCode(ByVal Code As String) As Integer Implements ITable2.RowsCountForCode
        Get
            Return KeysWhere(0, Code).Count
        End Get
    End Property
    Public ReadOnly Property RowsCountForCode2(ByVal Code2 As String) As Integer Implements ITable2.RowsCountForCode2
        Get
            Return KeysWhere(1, Code2).Count
        End Get
    End Property

    ''' <summary>Copies the links of each code of Codes.Keys to the code it maps to.</summary>
    Public Sub Add(ByRef Codes As CopyDefinition) Implements ITable2.Add
        ' Maps first codes (index 0); the second codes stay as they are.
        CopyRows(0, Codes)
    End Sub
    Public Sub Add(ByVal Code As String, ByVal Code2 As String, Optional ByRef Row As Row = Nothing) Implements ITable2.Add
        ' A pair that already exists is not checked here and is left to the database.
        AddRow(New String() {Code, Code2}, Row)
    End Sub
    ''' <summary>Copies the links of each second code of Codes2.Keys to the second code it maps to.</summary>
    Public Sub Add2(ByRef Codes2 As CopyDefinition) Implements ITable2.Add2
        ' Maps second codes (index 1); the first codes stay as they are.
        CopyRows(1, Codes2)
    End Sub
    Public Sub Remove(ByVal CodeCode2 As KeyDefinition2) Implements ITable2.Remove
        RemoveRow(New String() {CodeCode2.Code, CodeCode2.Code2})
    End Sub
    Public Sub Remove2(ByRef Code2() As String) Implements ITable2.Remove2
        ' Removes every link whose second code is in the list.
        RemoveWhere(1, Code2)
    End Sub
    Public Sub Update(ByVal Code As String, ByVal Code2 As String, ByRef Values As ValuesDefinition) Implements ITable2.Update
        UpdateRow(New String() {Code, Code2}, Values)
    End Sub
    Public Sub Update(ByVal Code As String, ByVal Code2 As String, ByVal NamOfColumn As String, ByVal Value As Object) Implements ITable2.Update
        ' A ValuesDefinition over mColumns with one value, disposed after the update.
        Using Values As New ValuesDefinition(mColumns)
            Values.Add(NamOfColumn, Value)
            UpdateRow(New String() {Code, Code2}, Values)
        End Using
    End Sub
End Class

''' <summary>
''' A link table between a code and a pair of codes (EstimatedSpecification_Quantitative_Links).
''' </summary>
Public Class Plugin_DBLink3
    Inherits Plugin_DBLink
    Implements ITable3

    Protected Overrides ReadOnly Property CodeColumns() As String()
        Get
            ' Positions 0, 1 and 2 hold the code, the second code and the third code. Pairs and
            ' the indexes below rely on this order.
            Return New String() {mNameColumnOfCode, mNameColumnOfCode2, mNameColumnOfCode3}
        End Get
    End Property

    Public ReadOnly Property AutoResizeCodeFormat2() As Boolean Implements ITable3.AutoResizeCodeFormat2
        Get
            Return mAutoResizeCodeFormat2
        End Get
    End Property
    Public ReadOnly Property CodeDelimitation2() As String Implements ITable3.CodeDelimitation2
        Get
            Return mCodeDelimitation2
        End Get
    End Property
    Public ReadOnly Property CodeFormat2() As String Implements ITable3.CodeFormat2
        Get
            Return mCodeFormat2
        End Get
    End Property

    Private Shared Function ToKey(ByVal Codes() As String) As KeyDefinition3
        ' Turns a cached array into a three-code key, in column order.
        Return New KeyDefinition3(Codes(0), Codes(1), Codes(2))
    End Function
    ''' <summary>The codes at First and Second of each of Keys; Nothing when there is none (a code without links).</summary>
    Private Shared Function Pairs(ByVal Keys As List(Of String()), ByVal First As Integer, ByVal Second As Integer) As KeyDefinition2()
        ' Example: with rows {A, x, 1} and {A, y, 2}, Keys("A") calls Pairs with First 1 and
        ' Second 2 and returns (x, 1) and (y, 2).
        If Keys.Count = 0 Then Return Nothing
        Dim Result As New List(Of KeyDefinition2)
        For Each Codes As String() In Keys
            Result.Add(New KeyDefinition2(Codes(First), Codes(Second)))
        Next
        Return Result.ToArray
    End Function

    Public ReadOnly Property Keys() As KeyDefinition3() Implements ITable3.Keys
        Get
            Return mKeysAll.ConvertAll(AddressOf ToKey).ToArray
        End Get
    End Property
    ''' <summary>The pairs (Code2, Code3) linked to a code.</summary>
    Public ReadOnly Property Keys(ByVal Code As String) As KeyDefinition2() Implements ITable3.Keys
        Get
            ' Filters the cache on the code, keeping the second and third codes.
            Return Pairs(KeysWhere(0, Code), 1, 2)
        End Get
    End Property
    ''' <summary>The pairs (Code, Code3) linked to a second code.</summary>
    Public ReadOnly Property Keys2(ByVal Code2 As String) As KeyDefinition2() Implements ITable3.Keys2
        Get
            ' Filters on the second code, keeping the code and the third code.
            Return Pairs(KeysWhere(1, Code2), 0, 2)
        End Get
    End Property
    ''' <summary>The pairs (Code, Code2) linked to a third code.</summary>
    Public ReadOnly Property Keys3(ByVal Code3 As String) As KeyDefinition2() Implements ITable3.Keys3
        Get
            ' Filters on the third code, keeping the code and the second code.
            Return Pairs(KeysWhere(2, Code3), 0, 1)
        End Get
    End Property
    Public Function GetKeys(ByRef Filter As FiltersDefinition) As KeyDefinition3() Implements ITable3.GetKeys
        Return KeysFiltered(Filter).ConvertAll(AddressOf ToKey).ToArray
    End Function

    Default Public ReadOnly Property Rows(ByVal Code As String, ByVal Code2 As String, ByVal Code3 As String) As Row Implements ITable3.Rows
        Get
            ' All three codes must match; Nothing when no row matches.
            Return ReadRow(New String() {Code, Code2, Code3})
        End Get
    End Property
    Default Public ReadOnly Property Rows(ByVal Code As String, ByVal Code2 As String, ByVal Code3 As String, ByVal NameOfColumn As String) As Object Implements ITable3.Rows
        Get
            Dim Found As Row = Rows(Code, Code2, Code3)
            If Found Is Nothing OrElse mColumns.IndexOf(NameOfColumn) < 0 Then Return Nothing
            ' Looks the value up by NameInDB, the name under which ReadRows stored it.
            Return Found.Item(mColumns(NameOfColumn).NameInDB)
        End Get
    End Property
    Public ReadOnly Property RowsAllForCode(ByVal Code As String) As Row() Implements ITable3.RowsAllForCode
        Get
            ' Queries the database on the code alone.
            Return ReadRows(New Integer() {0}, New String() {Code})
        End Get
    End Property
    Public ReadOnly Property RowsCountForCode(ByVal Code As String) As Integer Implements ITable3.RowsCountForCode
        Get
            ' Counts from the cache, without a query.
            Return KeysWhere(0, Code).Count
        End Get
    End Property

    Public Sub Add(ByRef Codes As CopyDefinition) Implements ITable3.Add
        ' Maps codes at index 0; the second and third codes are kept.
        CopyRows(0, Codes)
    End Sub
    Public Sub Add(ByVal Code As String, ByVal Code2 As String, ByVal Code3 As String, Optional ByRef Row As Row = Nothing) Implements ITable3.Add
        AddRow(New String() {Code, Code2, Code3}, Row)
    End Sub
    Public Sub Remove(ByVal Key As KeyDefinition3) Implements ITable3.Remove
        ' Deletes only the row whose three codes all match.
        RemoveRow(New String() {Key.Code, Key.Code2, Key.Code3})
    End Sub
    Public Sub Remove2(ByRef Code2() As String) Implements ITable3.Remove2
        RemoveWhere(1, Code2)
    End Sub
    Public Sub Remove3(ByRef Code3() As String) Implements ITable3.Remove3
        ' Removes every row whose third code is in the list.
        RemoveWhere(2, Code3)
    End Sub
    Public Sub Update(ByVal Code As String, ByVal Code2 As String, ByVal Code3 As String, ByRef Values As ValuesDefinition) Implements ITable3.Update
        UpdateRow(New String() {Code, Code2, Code3}, Values)
    End Sub
    Public Sub Update(ByVal Code As String, ByVal Code2 As String, ByVal Code3 As String, ByVal NamOfColumn As String, ByVal Value As Object) Implements ITable3.Update
        ' A ValuesDefinition over mColumns with one value, disposed after the update.
        Using Values As New ValuesDefinition(mColumns)
            Values.Add(NamOfColumn, Value)
            UpdateRow(New String() {Code, Code2, Code3}, Values)
        End Using
    End Sub
End Class
