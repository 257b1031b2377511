''' <summary>
''' The kind of database a table reads or a query is written for (the tables' plug-ins name it
''' each in their way; the names of one kind share one value).
''' </summary>
Public Enum TypeQuerySQL As Integer
    ''' <summary>Access (Jet) through OLE DB, dBASE files through Jet too: dates as #MM/dd/yyyy HH:mm:ss#.</summary>
    OLEDB = 0
    Access = 0
    AccessOleDb = 0
    MSAccess = 0
    InAccess = 0
    None = 0
    Generic = 0
    SELECTquery = 0
    Insert = 0
    Read = 0
    SimpleTable = 0
    joinNoSubQuery = 0
    ''' <summary>SQL Server: dates as 'yyyy-MM-ddTHH:mm:ss'.</summary>
    SQL = 1
    SQLServer = 1
    SqlServerOleDb = 1
    ''' <summary>An ODBC data source: dates in the {ts '…'} escape.</summary>
    Reader = 2
End Enum

''' <summary>
''' Writes values as SQL literals. Nothing and DBNull are NULL; with NullIfEmpty, an empty text is
''' NULL too.
''' </summary>
Public NotInheritable Class SQL

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The column type of the values of a type a provider reads.
    ''' </summary>
    Public Shared Function DataTypeToColumnTypeDefinition(ByVal DataType As Type) As ColumnTypeDefinition
        Return Plugin_DB.ColumnType(DataType)
    End Function

    Private Shared Function IsNull(ByVal Value As Object) As Boolean
        Return Value Is Nothing OrElse IsDBNull(Value)
    End Function

    ''' <summary>
    ''' The text between single quotes, its quotes doubled ("l'eau" gives 'l''eau').
    ''' </summary>
    Public Shared Function GetStringForDB(ByVal Value As Object) As String
        If IsNull(Value) Then Return "NULL"
        Return "'" & CStr(Value).Replace("'", "''") & "'"
    End Function

    Public Shared Function GetIntegerForDB(ByVal Value As Object, Optional ByVal NullIfEmpty As Boolean = False) As String
        If IsNull(Value) OrElse (NullIfEmpty AndAlso Len(CStr(Value).Trim) = 0) Then Return "NULL"
        Return CLng(System.Math.Round(Generals.GetDouble(Value))).ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' The number with a point as decimal separator, whatever the user's culture.
    ''' </summary>
    Public Shared Function GetDoubleForDB(ByVal Value As Object, Optional ByVal NullIfEmpty As Boolean = False) As String
        If IsNull(Value) OrElse (NullIfEmpty AndAlso Len(CStr(Value).Trim) = 0) Then Return "NULL"
        Return Generals.GetDouble(Value).ToString("R", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' 1 for True, 0 for False (a bit in SQL Server, a Yes/No in Access).
    ''' </summary>
    Public Shared Function GetBooleanForDB(ByVal Value As Object, Optional ByVal NullIfEmpty As Boolean = False) As String
        If IsNull(Value) OrElse (NullIfEmpty AndAlso Len(CStr(Value).Trim) = 0) Then Return "NULL"
        Return If(Generals.GetBoolean(Value), "1", "0")
    End Function

    ''' <summary>
    ''' The date in the form the kind of database reads.
    ''' </summary>
    Public Shared Function GetDateForDB(ByVal Value As Object, Optional ByVal Type As TypeQuerySQL = TypeQuerySQL.Access, Optional ByVal NullIfEmpty As Boolean = False) As String
        If IsNull(Value) OrElse (NullIfEmpty AndAlso Len(CStr(Value).Trim) = 0) Then Return "NULL"
        Dim Value1 As Date = CDate(Value)
        Select Case Type
            Case TypeQuerySQL.SQL
                Return "'" & Value1.ToString("yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture) & "'"
            Case TypeQuerySQL.Reader
                Return "{ts '" & Value1.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'}"
            Case Else
                Return "#" & Value1.ToString("MM/dd/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "#"
        End Select
    End Function

End Class
