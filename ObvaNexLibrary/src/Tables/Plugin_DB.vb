''' <summary>
''' A table over a database connection of the plug-in (MyDefPlugin.Connexion(mIndexConnexion)). Its
''' columns are read from the table mNameTable, renamed by mConvertNameColumns; keys, rows, filters
''' and writes are SQL on that table, joined with JoinedTable and restricted by AddWhere when set.
''' Values go to the database as parameters.
''' </summary>
Public Class Plugin_DB
    Inherits Plugin_Table

    Protected mConnexion As DbConnection = Nothing

    ''' <summary>
    ''' A column of the database that the suite knows under another name.
    ''' </summary>
    Public Class ConvertNameColumn
        Public ColumnNameInDevisCAD As String
        Public NameOfTableInDB As String
    End Class
    ''' <summary>
    ''' Names of the suite by database column name: Add(NameInDB, Name, NameOfTable).
    ''' </summary>
    Public Class ConvertNameColumns
        Inherits Dictionary(Of String, ConvertNameColumn)
        Public Sub New()
            MyBase.New(StringComparer.OrdinalIgnoreCase)
        End Sub
        Public Overloads Sub Add(ByVal NameInDB As String, ByVal Name As String, ByVal NameOfTable As String)
            Item(NameInDB) = New ConvertNameColumn With {.ColumnNameInDevisCAD = Name, .NameOfTableInDB = NameOfTable}
        End Sub
    End Class
    Protected mConvertNameColumns As New ConvertNameColumns

    ''' <summary>The FROM clause when the table is read joined with others; "[mNameTable]" if empty.</summary>
    Public JoinedTable As String = ""
    ''' <summary>A condition every row of the table meets (SQL), added to every query.</summary>
    Public AddWhere As String = ""

    ''' <summary>The table read, for a table set up by its caller before Initializes.</summary>
    Public Property BaseName() As String
        Get
            Return mNameTable
        End Get
        Set(ByVal value As String)
            mNameTable = value
        End Set
    End Property
    ''' <summary>The column of the codes of that table.</summary>
    Public Property FieldKey() As String
        Get
            Return mNameColumnOfCode
        End Get
        Set(ByVal value As String)
            mNameColumnOfCode = value
        End Set
    End Property

    Public Sub New()
    End Sub
    ''' <summary>
    ''' A table read with that kind of SQL on the connection of that index of the plug-in.
    ''' </summary>
    Public Sub New(ByVal TypeQuerySQL As TypeQuerySQL, ByVal IndexConnexion As Integer)
        mTypeQuerySQL = TypeQuerySQL
        mIndexConnexion = IndexConnexion
    End Sub

    ''' <summary>
    ''' Opens the table NameTable, whose codes are in the column NameColumnOfCode.
    ''' </summary>
    Public Overloads Function Initializes(ByVal NameTable As String, ByVal NameColumnOfCode As String, ByRef MyDefPlugin As IDefinePlugin) As Boolean
        mNameTable = NameTable
        mNameColumnOfCode = NameColumnOfCode
        Return Initializes(MyDefPlugin)
    End Function

    Public Overrides Function Initializes(ByRef MyDefPlugin As IDefinePlugin) As Boolean
        If MyDefPlugin Is Nothing Then Return False
        MyBase.Initializes(MyDefPlugin)
        mConnexion = CType(MyDefPlugin.Connexion(mIndexConnexion), DbConnection)
        If mConnexion Is Nothing Then Return False
        mReadOnly = MyDefPlugin.ReadOnly
        ReadColumns()
        Try
            MakeKeys()
        Catch ex As Exception
            Me.MyDefPlugin.SendErr(New Exception("Error to create keys in " & mNameTable, ex))
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Reads the columns of mNameTable (of JoinedTable when set), with their types, from an empty
    ''' query. A name that comes again in a join is numbered as a DataTable numbers it (NOMPHASE1).
    ''' </summary>
    Private Sub ReadColumns()
        mColumns = ReadColumns(mConnexion, mNameTable, mConvertNameColumns, New String() {mNameColumnOfCode}, FromSQL())
    End Sub
    Friend Shared Function ReadColumns(ByVal Connexion As DbConnection, ByVal NameTable As String, ByVal Convert As ConvertNameColumns, ByVal Codes() As String, Optional ByVal From As String = "") As Columns
        Dim Result As New Columns(NameTable)
        If Len(From) = 0 Then From = "[" & NameTable & "]"
        Using Command As DbCommand = GetCommand("SELECT * FROM " & From & " WHERE 1=0;", Connexion)
            Using Reader As DbDataReader = Command.ExecuteReader
                Dim Seen As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
                For i As Integer = 0 To Reader.FieldCount - 1
                    Dim NameInDB As String = Reader.GetName(i)
                    If Seen.ContainsKey(NameInDB) Then
                        Seen(NameInDB) += 1
                        NameInDB &= Seen(NameInDB)
                    Else
                        Seen.Add(NameInDB, 0)
                    End If
                    Dim Name As String = NameInDB
                    Dim NameOfTable As String = NameTable
                    If Convert IsNot Nothing AndAlso Convert.ContainsKey(Name) Then
                        NameOfTable = Convert(Name).NameOfTableInDB
                        Name = Convert(Name).ColumnNameInDevisCAD
                    End If
                    Dim NewColumn As Column = Result.Add(Name, NameInDB, NameOfTable)
                    NewColumn.Type = ColumnType(Reader.GetFieldType(i))
                    If HasName(Codes, Name) Then
                        NewColumn.IsPrimaryKey = True
                        NewColumn.Unique = Codes.Length = 1
                    End If
                Next
            End Using
        End Using
        Return Result
    End Function
    ''' <summary>Whether Names holds Name, in any case.</summary>
    Friend Shared Function HasName(ByVal Names() As String, ByVal Name As String) As Boolean
        For Each Other As String In Names
            If String.Compare(Other, Name, StringComparison.OrdinalIgnoreCase) = 0 Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' The column type of the values of a type of the provider.
    ''' </summary>
    Friend Shared Function ColumnType(ByVal DataType As Type) As ColumnTypeDefinition
        Select Case Type.GetTypeCode(DataType)
            Case TypeCode.String, TypeCode.Char : Return ColumnTypeDefinition.String
            Case TypeCode.Boolean : Return ColumnTypeDefinition.Boolean
            Case TypeCode.Double, TypeCode.Single, TypeCode.Decimal : Return ColumnTypeDefinition.Double
            Case TypeCode.Int16, TypeCode.Int32, TypeCode.Int64, TypeCode.Byte, TypeCode.SByte, TypeCode.UInt16, TypeCode.UInt32, TypeCode.UInt64 : Return ColumnTypeDefinition.Integer
            Case TypeCode.DateTime : Return ColumnTypeDefinition.Date
            Case Else : Return ColumnTypeDefinition.None
        End Select
    End Function

#Region "SQL"
    ''' <summary>The column of the code as SQL.</summary>
    Protected Function CodeSQL() As String
        Dim Index As Integer = If(mColumns Is Nothing, -1, mColumns.IndexOf(mNameColumnOfCode))
        If Index >= 0 Then Return mColumns(Index).ToSQL(True)
        Return "[" & mNameTable & "].[" & mNameColumnOfCode & "]"
    End Function
    Protected Function FromSQL() As String
        If Len(JoinedTable) > 0 Then Return JoinedTable
        Return "[" & mNameTable & "]"
    End Function
    ''' <summary>The WHERE clause (with the word) of Condition and AddWhere; empty if neither.</summary>
    Protected Function WhereSQL(ByVal Condition As String) As String
        Dim Parts As New List(Of String)
        If Len(Condition) > 0 Then Parts.Add("(" & Condition & ")")
        If Len(AddWhere) > 0 Then Parts.Add("(" & AddWhere & ")")
        If Parts.Count = 0 Then Return ""
        Return " WHERE " & String.Join(" AND ", Parts)
    End Function
    ''' <summary>The columns of the table for a SELECT, each under its name in the suite.</summary>
    Protected Function SelectSQL() As String
        Dim Parts As New List(Of String)
        For i As Integer = 0 To mColumns.Count - 1
            Parts.Add(mColumns(i).ToSQL(True) & " AS [" & mColumns(i).Name & "]")
        Next
        Return String.Join(", ", Parts)
    End Function
    ''' <summary>The placeholder of a parameter, as the provider of the connection takes it.</summary>
    Protected Function ParameterSQL(ByVal Name As String) As String
        Return ParameterSQL(mConnexion, Name)
    End Function
    Public Shared Function ParameterSQL(ByVal Connexion As DbConnection, ByVal Name As String) As String
        If TypeOf Connexion Is SqlClient.SqlConnection Then Return "@" & Name
        Return "?"
    End Function

    ''' <summary>
    ''' The SQL that reads the keys meeting a condition, with Prefix (SQL expressions, comma
    ''' separated) read before the code: each key is the text of all of them put together.
    ''' </summary>
    Public Function KeysSQL(ByVal Condition As String, Optional ByVal Prefix As String = "", Optional ByVal From As String = "") As String
        Dim Fields As String = CodeSQL()
        If Len(Prefix) > 0 Then Fields = Prefix & ", " & Fields
        If Len(From) = 0 Then From = FromSQL()
        Return "SELECT " & Fields & " FROM " & From & WhereSQL(Condition) & " ORDER BY " & CodeSQL() & ";"
    End Function

    ''' <summary>A command of the provider of the connection.</summary>
    Public Shared Function GetCommand(ByVal Requete As String, ByVal Connexion As DbConnection) As DbCommand
        Dim Command As DbCommand = Connexion.CreateCommand
        Command.CommandText = Requete
        Return Command
    End Function
    ''' <summary>A command on the connection of the table.</summary>
    Protected Function GetCommand(ByVal Requete As String) As DbCommand
        Return GetCommand(Requete, mConnexion)
    End Function
    ''' <summary>An adapter of the provider of the connection (ODBC, OLE DB or SQL Server).</summary>
    Protected Shared Function GetAdapter(ByVal Requete As String, ByVal Connexion As DbConnection) As DbDataAdapter
        If TypeOf Connexion Is Odbc.OdbcConnection Then Return New Odbc.OdbcDataAdapter(Requete, CType(Connexion, Odbc.OdbcConnection))
        If TypeOf Connexion Is OleDb.OleDbConnection Then Return New OleDb.OleDbDataAdapter(Requete, CType(Connexion, OleDb.OleDbConnection))
        Return New SqlClient.SqlDataAdapter(Requete, CType(Connexion, SqlClient.SqlConnection))
    End Function
    ''' <summary>Adds a parameter (named @NameColumn) with its value to the command.</summary>
    Protected Friend Shared Function AddParameter(ByVal Command As DbCommand, ByVal NameColumn As String, ByVal Value As Object) As DbParameter
        Dim Parameter As DbParameter = Command.CreateParameter
        Parameter.ParameterName = "@" & NameColumn
        Parameter.Value = If(Value, DBNull.Value)
        Command.Parameters.Add(Parameter)
        Return Parameter
    End Function

    ''' <summary>
    ''' The keys a query reads: for each row, the text of its fields put together (a Null field
    ''' counts as empty); the delimiter inside the last field becomes mCodeDelimitationReplacement
    ''' when one is set. Rows whose last field is Null give no key.
    ''' </summary>
    Protected Function KeysFromDB(ByVal Requete As String) As ArrayList
        Dim Result As New ArrayList
        Using Command As DbCommand = GetCommand(Requete, mConnexion)
            Using Reader As DbDataReader = Command.ExecuteReader
                Do While Reader.Read
                    Dim Last As Integer = Reader.FieldCount - 1
                    If Reader.IsDBNull(Last) Then Continue Do
                    Dim Key As New System.Text.StringBuilder
                    For i As Integer = 0 To Last - 1
                        If Not Reader.IsDBNull(i) Then Key.Append(Reader.GetValue(i).ToString)
                    Next
                    Dim Code As String = Reader.GetValue(Last).ToString
                    If Len(mCodeDelimitationReplacement) > 0 AndAlso Len(mCodeDelimitation) > 0 Then Code = Code.Replace(mCodeDelimitation, mCodeDelimitationReplacement)
                    Result.Add(Key.ToString & Code)
                Loop
            End Using
        End Using
        Return Result
    End Function

    ''' <summary>
    ''' The code as stored in the table (the replacement of the delimiter undone).
    ''' </summary>
    Protected Function CodeInDB(ByVal Code As String) As String
        If Len(mCodeDelimitationReplacement) > 0 AndAlso Len(mCodeDelimitation) > 0 Then Return Code.Replace(mCodeDelimitationReplacement, mCodeDelimitation)
        Return Code
    End Function

    ''' <summary>
    ''' Runs a command whose parameters are Values, in order.
    ''' </summary>
    Protected Function Execute(ByVal Requete As String, ByVal ParamArray Values() As Object) As Integer
        Return Execute(mConnexion, Requete, Values)
    End Function
    Friend Shared Function Execute(ByVal Connexion As DbConnection, ByVal Requete As String, ByVal Values() As Object) As Integer
        Using Command As DbCommand = GetCommand(Requete, Connexion)
            For i As Integer = 0 To Values.Length - 1
                AddParameter(Command, "p" & i, Values(i))
            Next
            Return Command.ExecuteNonQuery
        End Using
    End Function
#End Region

    Protected Overrides Sub MakeKeys()
        Dim List As ArrayList = KeysFromDB(KeysSQL(""))
        If List.Count = 0 Then
            mKeys = Nothing
        Else
            mKeys = CType(List.ToArray(GetType(String)), String())
        End If
    End Sub

    ''' <summary>
    ''' The keys of the rows meeting the filters (all without filters), in code order.
    ''' </summary>
    Public Overrides Function GetKeys(ByRef Filters As FiltersDefinition) As String()
        Return GetKeys(Filters, "")
    End Function
    ''' <summary>
    ''' As GetKeys, each key read with Prefix before the code (see KeysSQL).
    ''' </summary>
    Public Overloads Function GetKeys(ByRef Filters As FiltersDefinition, ByVal Prefix As String) As String()
        Dim Condition As String = ""
        Dim From As String = ""
        If Filters IsNot Nothing AndAlso Filters.Count > 0 Then
            Condition = Filters.ToSQL(mTypeQuerySQL)
            If Len(JoinedTable) = 0 Then From = Filters.ToSQL_From(mTypeQuerySQL, "")
        End If
        Return CType(KeysFromDB(KeysSQL(Condition, Prefix, From)).ToArray(GetType(String)), String())
    End Function

    Public Overrides ReadOnly Property Count() As Integer
        Get
            Using Command As DbCommand = GetCommand("SELECT COUNT(*) FROM " & FromSQL() & WhereSQL("") & ";", mConnexion)
                Return CInt(Command.ExecuteScalar)
            End Using
        End Get
    End Property

    ''' <summary>
    ''' The row of a code, columns under their names in the suite; Nothing for an unknown code.
    ''' </summary>
    Default Public Overrides ReadOnly Property Rows(ByVal Code As String) As Row
        Get
            If mColumns Is Nothing OrElse String.IsNullOrEmpty(Code) Then Return Nothing
            Using Command As DbCommand = GetCommand("SELECT " & SelectSQL() & " FROM " & FromSQL() & WhereSQL(CodeSQL() & "=" & ParameterSQL("Code")) & ";", mConnexion)
                AddParameter(Command, "Code", CodeInDB(Code))
                Using Reader As DbDataReader = Command.ExecuteReader
                    If Not Reader.Read Then Return Nothing
                    Dim Result As New Row
                    For i As Integer = 0 To Reader.FieldCount - 1
                        Result.Add(Reader.GetName(i), Reader.GetValue(i))
                    Next
                    Result.Item(mNameColumnOfCode) = Code
                    Return Result
                End Using
            End Using
        End Get
    End Property
    Default Public Overrides ReadOnly Property Rows(ByVal Code As String, ByVal NameOfColumn As String) As Object
        Get
            If mColumns Is Nothing OrElse String.IsNullOrEmpty(Code) Then Return Nothing
            If String.Compare(NameOfColumn, mNameColumnOfCode, StringComparison.OrdinalIgnoreCase) = 0 Then Return Code
            If mColumns.IndexOf(NameOfColumn) < 0 Then Return Nothing
            Using Command As DbCommand = GetCommand("SELECT " & mColumns(NameOfColumn).ToSQL(True) & " FROM " & FromSQL() & WhereSQL(CodeSQL() & "=" & ParameterSQL("Code")) & ";", mConnexion)
                AddParameter(Command, "Code", CodeInDB(Code))
                Return Command.ExecuteScalar
            End Using
        End Get
    End Property

#Region "Writes"
    ''' <summary>
    ''' The SET clause of an UPDATE and its values, from the columns of this table that Values names.
    ''' </summary>
    Private Function SetSQL(ByVal Values As ValuesDefinition, ByVal Parameters As List(Of Object)) As String
        Dim Parts As New List(Of String)
        For i As Integer = 0 To Values.Count - 1
            If mColumns.IndexOf(Values(i).NameOfColumn) < 0 Then Continue For
            Dim Target As Column = mColumns(Values(i).NameOfColumn)
            Dim Value As Object = Values(i).Value
            If Target.Name = mNameColumnOfCode AndAlso Value IsNot Nothing Then Value = CodeInDB(CStr(Value))
            Parts.Add("[" & Target.NameInDB & "]=" & ParameterSQL("p" & Parameters.Count))
            Parameters.Add(Value)
        Next
        Return String.Join(", ", Parts)
    End Function

    Public Overrides Sub Add(ByVal Code As String, Optional ByRef Row As Row = Nothing)
        CheckWritable()
        Dim Names As New List(Of String)
        Dim Parameters As New List(Of Object)
        Names.Add("[" & mColumns(mNameColumnOfCode).NameInDB & "]")
        Parameters.Add(CodeInDB(Code))
        If Row IsNot Nothing Then
            For Each Key As String In Row.Keys
                If String.Compare(Key, mNameColumnOfCode, StringComparison.OrdinalIgnoreCase) = 0 OrElse mColumns.IndexOf(Key) < 0 Then Continue For
                Names.Add("[" & mColumns(Key).NameInDB & "]")
                Parameters.Add(Row.Item(Key))
            Next
        End If
        Dim Marks As New List(Of String)
        For i As Integer = 0 To Parameters.Count - 1
            Marks.Add(ParameterSQL("p" & i))
        Next
        Execute("INSERT INTO [" & mNameTable & "] (" & String.Join(", ", Names) & ") VALUES (" & String.Join(", ", Marks) & ");", Parameters.ToArray)
        MakeKeys()
    End Sub

    Public Overrides Sub Update(ByVal Code As String, ByRef Values As ValuesDefinition)
        CheckWritable()
        Dim Parameters As New List(Of Object)
        Dim SetPart As String = SetSQL(Values, Parameters)
        If SetPart.Length = 0 Then Return
        Dim Where As String = "[" & mColumns(mNameColumnOfCode).NameInDB & "]=" & ParameterSQL("p" & Parameters.Count)
        Parameters.Add(CodeInDB(Code))
        Execute("UPDATE [" & mNameTable & "] SET " & SetPart & " WHERE " & Where & ";", Parameters.ToArray)
        MakeKeys()
    End Sub

    ''' <summary>
    ''' Writes the values into every row meeting the filter.
    ''' </summary>
    Public Overrides Sub Updates(ByRef Filter As FiltersDefinition, ByRef Values As ValuesDefinition)
        CheckWritable()
        Dim Parameters As New List(Of Object)
        Dim SetPart As String = SetSQL(Values, Parameters)
        If SetPart.Length = 0 Then Return
        Dim Where As String = ""
        If Filter IsNot Nothing AndAlso Filter.Count > 0 Then Where = " WHERE " & Filter.ToSQLNoTable(mTypeQuerySQL)
        Execute("UPDATE [" & mNameTable & "] SET " & SetPart & Where & ";", Parameters.ToArray)
        MakeKeys()
    End Sub

    Public Overrides Sub Remove(ByRef Code() As String)
        CheckWritable()
        For Each OneCode As String In Code
            Execute("DELETE FROM [" & mNameTable & "] WHERE [" & mColumns(mNameColumnOfCode).NameInDB & "]=" & ParameterSQL("p0") & ";", CodeInDB(OneCode))
        Next
        MakeKeys()
    End Sub

    Public Overrides Sub RemoveAll()
        CheckWritable()
        Execute("DELETE FROM [" & mNameTable & "];")
        MakeKeys()
    End Sub
#End Region

    Public Overrides Sub Dispose()
        mConnexion = Nothing
        MyBase.Dispose()
    End Sub
End Class
