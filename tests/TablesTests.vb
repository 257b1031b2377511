''' <summary>
''' The table bases of the library (issue "library part 2"): memory tables, keys and folders from
''' codes, the SQL of a database table (ODBC on a small SQLite file), the dimensions and formulas.
''' </summary>
Public Class TablesTests

#Region "Helpers"
    ''' <summary>
    ''' A memory table as a file plug-in fills it (as 001 or 014 do): rows added to mRows, then keys.
    ''' </summary>
    Private Class MemoryWorks
        Inherits Library.Plugin_DB_Memory
        ''' <summary>
        ''' Writable is inverted into mReadOnly, so New MemoryWorks(False) builds the table that the
        ''' read-only test expects to refuse Add and Update.
        ''' </summary>
        Public Sub New(ByVal Writable As Boolean)
            mNameTable = "Works"
            mReadOnly = Not Writable
        End Sub
        ''' <summary>
        ''' The base Initializes runs first and its result is ignored. The two extra columns are
        ''' declared, then each row is stored in mRows under its code in an unsorted order (02, 01,
        ''' 01.002, 01.001). MakeKeys is called only after every row is in. The tests expect 01,
        ''' 01.001, 01.002, 02, which shows the keys are built sorted from mRows.
        ''' </summary>
        Public Overrides Function Initializes(ByRef MyDefPlugin As Library.IDefinePlugin) As Boolean
            MyBase.Initializes(MyDefPlugin)
            mColumns.Add("Unit")
            mColumns.Add("Price").Type = Library.ColumnTypeDefinition.Double
            ' Each line holds code;unit;price separated by semicolons, so Parts(0), Parts(1) and
            ' Parts(2) feed the code column, Unit and Price.
            For Each Line As String In {"02;u;5", "01;m;0", "01.002;m²;2.5", "01.001;m;1.5"}
                Dim Parts() As String = Line.Split(";"c)
                Dim NewRow As New Library.Row
                NewRow.Add1(mNameColumnOfCode, Parts(0))
                NewRow.Add1("Unit", Parts(1))
                ' The price is parsed with the invariant culture, so "2.5" reads as two and a half
                ' on any machine. Add3 stores the Double from GetDouble, while Add1 stores the
                ' text fields.
                NewRow.Add3("Price", Library.Generals.GetDouble(Parts(2), Globalization.CultureInfo.InvariantCulture))
                mRows.Add(Parts(0), NewRow)
            Next
            MakeKeys()
            Return True
        End Function
    End Class

    ''' <summary>
    ''' What the table needs of its plug-in: the connection and whether it may write.
    ''' </summary>
    Private Class OdbcPlugin
        Implements Library.IDefinePlugin
        ''' <summary>
        ''' Connexion returns this connection whatever Index is asked. Close and Dispose act on it,
        ''' so disposing the plug-in also disposes the test database connection.
        ''' </summary>
        Public ReadOnly Connection As Odbc.OdbcConnection
        Private mReadOnly As Boolean
        ''' <summary>
        ''' IsReadOnly is what the table later reads through ReadOnly. SetReadOnly can change it
        ''' afterwards.
        ''' </summary>
        Public Sub New(ByVal Connection As Odbc.OdbcConnection, ByVal IsReadOnly As Boolean)
            Me.Connection = Connection
            mReadOnly = IsReadOnly
        End Sub
        Public Event SendError(ByVal Name As String, ByVal Message As String) Implements Library.IDefinePlugin.SendError
        Public Event SendErrorEx(ByVal Name As String, ByRef Ex As Exception) Implements Library.IDefinePlugin.SendErrorEx
        Public ReadOnly Property Connexion(ByVal Index As Integer) As Object Implements Library.IDefinePlugin.Connexion
            Get
                Return Connection
            End Get
        End Property
        Public ReadOnly Property [ReadOnly] As Boolean Implements Library.IDefinePlugin.ReadOnly
            Get
                Return mReadOnly
            End Get
        End Property
        Public ReadOnly Property Name As String = "Test" Implements Library.IDefinePlugin.Name
        Public ReadOnly Property Description As String = "" Implements Library.IDefinePlugin.Description
        Public ReadOnly Property Version As New Version(1, 0) Implements Library.IDefinePlugin.Version
        Public ReadOnly Property VersionLibrary As Integer Implements Library.IDefinePlugin.VersionLibrary
        Public ReadOnly Property Logo As Drawing.Image Implements Library.IDefinePlugin.Logo
        Public ReadOnly Property FileName As String = "" Implements Library.IDefinePlugin.FileName
        Public ReadOnly Property PathInRegistry As String = "" Implements Library.IDefinePlugin.PathInRegistry
        Public ReadOnly Property ArroundPrice As Integer = 2 Implements Library.IDefinePlugin.ArroundPrice
        Public ReadOnly Property ArroundQuantity As Integer = 2 Implements Library.IDefinePlugin.ArroundQuantity
        Public ReadOnly Property ArroundRate As Integer = 2 Implements Library.IDefinePlugin.ArroundRate
        Public ReadOnly Property SymbolePrice As String = "" Implements Library.IDefinePlugin.SymbolePrice
        Public ReadOnly Property IsInitialized As Boolean = True Implements Library.IDefinePlugin.IsInitialized
        Public ReadOnly Property MultiThread As Boolean Implements Library.IDefinePlugin.MultiThread
        Public ReadOnly Property ImportLinkAfterTable As Boolean Implements Library.IDefinePlugin.ImportLinkAfterTable
        Public Sub SetReadOnly(ByVal value As Boolean) Implements Library.IDefinePlugin.SetReadOnly
            mReadOnly = value
        End Sub
        ''' <summary>
        ''' Returns False without showing anything.
        ''' </summary>
        Public Function ShowParameters(ByVal ProductKeyOrelseSerialDongle As String) As Boolean Implements Library.IDefinePlugin.ShowParameters
            Return False
        End Function
        Public Sub VerificationAndCompact() Implements Library.IDefinePlugin.VerificationAndCompact
        End Sub
        Public Sub Close() Implements Library.IDefinePlugin.Close
            Connection.Close()
        End Sub
        ''' <summary>
        ''' In the tests' Using Plugin, Works blocks, resources are disposed in reverse order. The
        ''' table is therefore disposed before this runs, and the connection outlives it.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Connection.Dispose()
        End Sub
    End Class

    ''' <summary>
    ''' A database table as 019's tables declare it; its price column is named Price_Unit in the suite.
    ''' </summary>
    Private Class DBWorks
        Inherits Library.Plugin_DB
        Public Sub New()
            mNameTable = "Works"
            mNameColumnOfCode = "Code"
            ' Maps the database column PU of table Works to the name Price_Unit. Because of this
            ' mapping, the tests ask for Price_Unit while the SQL schema only has PU.
            mConvertNameColumns.Add("PU", "Price_Unit", "Works")
        End Sub
        ''' <summary>
        ''' The second argument of GetKeys is the SQL expression that yields each key: the Family
        ''' column followed by the quoted code delimiter. With the sample rows, this gives F1.A1
        ''' instead of A1.
        ''' </summary>
        Public Function KeysWithFamily(ByVal Filters As Library.FiltersDefinition) As String()
            Return GetKeys(Filters, "[Family], '" & mCodeDelimitation & "'")
        End Function
    End Class

    Private Class DBLinks
        Inherits Library.Plugin_DBLink2
        ''' <summary>
        ''' The link table is keyed by two codes, Code and CodeArticle. Keys(code) lists the second
        ''' codes linked to a first code, and Keys2(code) lists the first codes linked to a second
        ''' code.
        ''' </summary>
        Public Sub New()
            mNameTable = "Work_Articles_Links"
            mNameColumnOfCode = "Code"
            mNameColumnOfCode2 = "CodeArticle"
        End Sub
    End Class

    ''' <summary>
    ''' A small SQLite database opened through ODBC (unixodbc and its SQLite3 driver).
    ''' </summary>
    Private Shared Function OpenDatabase(ByVal ParamArray Commands() As String) As Odbc.OdbcConnection
        ' A new Guid makes each call a distinct file in the temp folder, so no two tests share a
        ' database.
        Dim Path As String = IO.Path.Combine(IO.Path.GetTempPath, "obvanex-tables-" & Guid.NewGuid.ToString("N") & ".db")
        ' Opening requires an ODBC driver registered under the name SQLite3.
        Dim Connection As New Odbc.OdbcConnection("Driver=SQLite3;Database=" & Path & ";")
        Connection.Open()
        ' The commands run in the order given, each as a non-query, so a CREATE TABLE must come
        ' before its INSERT.
        For Each Command As String In Commands
            Using Cmd As New Odbc.OdbcCommand(Command, Connection)
                Cmd.ExecuteNonQuery()
            End Using
        Next
        ' The connection is returned open and the caller owns it. In the tests, it is closed
        ' through OdbcPlugin's Dispose.
        Return Connection
    End Function

    Private Shared Function WorksDatabase() As Odbc.OdbcConnection
        ' The rows are inserted as B2, A1, A2, so the expected order A1, A2, B2 shows that keys
        ' are sorted. B2 is the only row with PU 120.5, which is the value the filter test
        ' excludes.
        Return OpenDatabase("CREATE TABLE Works (Code TEXT PRIMARY KEY, Family TEXT, Title TEXT, Unit TEXT, PU REAL);",
                            "INSERT INTO Works VALUES ('B2', 'F2', 'Door', 'u', 120.5), ('A1', 'F1', 'Wall', 'm²', 30), ('A2', 'F1', 'Beam', 'm', 12);")
    End Function
#End Region

#Region "Memory table"
    <Xunit.Fact>
    Public Sub MemoryTable_KeysSortedFoldersFilteredCopied()
        Using Works As New MemoryWorks(True)
            Xunit.Assert.True(Works.Initializes(Nothing))
            Xunit.Assert.Equal(New String() {"01", "01.001", "01.002", "02"}, Works.Keys)
            ' Codes 01.001 and 01.002 sit under 01, so the key at index 0 counts as a folder.
            Xunit.Assert.True(Library.Generals.IsFolder(Works.Keys, 0, Works.CodeDelimitation))
            Xunit.Assert.Equal(2.5, CDbl(Works.Rows("01.002", "Price")))

            ' Unit m and (code 01.001 or code 02): only 01.001 meets both.
            Dim Filters As New Library.FiltersDefinition(Works.Columns)
            Filters.Add(Library.FilterCondition.And, "Unit", Library.FilterOperator.Equal, "m")
            ' EitherOr conditions form one OR group, which is joined by AND to the And conditions.
            ' Unit m matches 01 and 01.001, while the group matches 01.001 and 02, so only 01.001
            ' meets both.
            Filters.Add(Library.FilterCondition.EitherOr, "Code", Library.FilterOperator.Equal, "01.001")
            Filters.Add(Library.FilterCondition.EitherOr, "Code", Library.FilterOperator.Equal, "02")
            Xunit.Assert.Equal(New String() {"01.001"}, Works.GetKeys(Filters))

            ' A copy takes every value of its source under the new code.
            Dim Copy As New Library.CopyDefinition
            Copy.Add("01.002", "03")
            ' The copy sorts after 02 as 03, and its Code value is rewritten to 03 rather than
            ' kept as 01.002.
            Works.Add(Copy)
            Xunit.Assert.Equal(New String() {"01", "01.001", "01.002", "02", "03"}, Works.Keys)
            Xunit.Assert.Equal("m²", Works.Rows("03").Item1("Unit"))
            Xunit.Assert.Equal("03", Works.Rows("03").Item1("Code"))

            ' Recoding by filter moves the row to its new code.
            Dim OnCode As New Library.FiltersDefinition(Works.Columns)
            OnCode.Add(Library.FilterCondition.And, "Code", Library.FilterOperator.Equal, "02")
            Dim Values As New Library.ValuesDefinition(Works.Columns)
            Values.Add("Code", "04")
            ' Setting the code column through Updates rekeys the row: Rows("02") then gives
            ' Nothing, and the same values are found under 04.
            Works.Updates(OnCode, Values)
            Xunit.Assert.Null(Works.Rows("02"))
            Xunit.Assert.Equal("u", Works.Rows("04", "Unit"))
        End Using
    End Sub

    <Xunit.Fact>
    Public Sub MemoryTable_ReadOnlyRefusesWrites()
        Using Works As New MemoryWorks(False)
            Works.Initializes(Nothing)
            ' Each write on a read-only table throws ExceptionTranslated. Count staying at 4 shows
            ' nothing was added.
            Xunit.Assert.Throws(Of Library.ExceptionTranslated)(Sub() Works.Add("05"))
            Xunit.Assert.Throws(Of Library.ExceptionTranslated)(Sub() Works.Update("01", "Unit", "t"))
            Xunit.Assert.Equal(4, Works.Count)
        End Using
    End Sub

    <Xunit.Fact>
    Public Sub Row_TypedValuesOfEmptyOrMissingColumns()
        ' Item1 reads DBNull as "", and Item3 reads "" as 0.0. A missing column makes TryGetValue4
        ' return False but makes the indexer Item throw KeyNotFoundException. Assigning through
        ' the default property adds the column, and Keys keeps insertion order.
        Dim Row As New Library.Row
        Row.Add("Title", DBNull.Value)
        Row.Add("Quantity", "")
        Xunit.Assert.Equal("", Row.Item1("Title"))
        Xunit.Assert.Equal(0.0, Row.Item3("Quantity"))
        Xunit.Assert.False(Row.TryGetValue4("Hidden"))
        Xunit.Assert.Throws(Of KeyNotFoundException)(Function() Row.Item("Hidden"))
        Row("Hidden") = True
        Xunit.Assert.Equal(New String() {"Title", "Quantity", "Hidden"}, Row.Keys)
    End Sub

    <Xunit.Fact>
    Public Sub Selections_FolderSelectsTheCodesUnderIt()
        Using Works As New MemoryWorks(True)
            Works.Initializes(Nothing)
            ' Adding a folder selects it together with every code under it, and each child is
            ' marked SelectedFromParent. Removing the folder also removes those children, which
            ' leaves Count at 0.
            Dim Selections As New Library.SelectionsDefinition(Works)
            Selections.Add("01")
            Xunit.Assert.Equal(New String() {"01", "01.001", "01.002"}, Selections.KeysFullSelected)
            Xunit.Assert.Equal(Library.SelectionType.SelectedFromParent, Selections("01.002"))
            Selections.Remove("01")
            Xunit.Assert.Equal(0, Selections.Count)
        End Using
    End Sub
#End Region

#Region "Database table"
    <Xunit.Fact>
    Public Sub FiltersSQL_AndThenEitherOrGroup()
        Dim Columns As New Library.Columns("Works")
        Columns.Add("Unit")
        ' Columns.Add takes the name, the database column and the table, so Price_Unit is written
        ' as [Works].[PU] in SQL.
        Columns.Add("Price_Unit", "PU", "Works").Type = Library.ColumnTypeDefinition.Double
        Dim Filters As New Library.FiltersDefinition(Columns)
        ' The And filter is added between the two EitherOr filters, yet the SQL puts the And term
        ' first and groups both EitherOr terms in parentheses. The quote in l'u is doubled, and
        ' 12.5 is written with a dot. ToSQLNoTable only drops the [Works]. prefix.
        Filters.Add(Library.FilterCondition.EitherOr, "Unit", Library.FilterOperator.Equal, "l'u")
        Filters.Add(Library.FilterCondition.And, "Price_Unit", Library.FilterOperator.NotEqual, 12.5)
        Filters.Add(Library.FilterCondition.EitherOr, "Unit", Library.FilterOperator.Equal, "m")
        Xunit.Assert.Equal("[Works].[PU]<>12.5 AND ([Works].[Unit]='l''u' OR [Works].[Unit]='m')", Filters.ToSQL(Library.TypeQuerySQL.Reader))
        Xunit.Assert.Equal("[PU]<>12.5 AND ([Unit]='l''u' OR [Unit]='m')", Filters.ToSQLNoTable(Library.TypeQuerySQL.Reader))
    End Sub

    <Xunit.Fact>
    Public Sub DatabaseTable_KeysRowsFiltersAndWrites()
        Using Plugin As New OdbcPlugin(WorksDatabase, False), Works As New DBWorks
            Xunit.Assert.True(Works.Initializes(Plugin))
            Xunit.Assert.Equal(New String() {"A1", "A2", "B2"}, Works.Keys)
            ' Item("Price_Unit") reads the PU column through the name mapping set in DBWorks.
            Xunit.Assert.Equal(120.5, CDbl(Works.Rows("B2").Item("Price_Unit")))
            Xunit.Assert.Equal("Beam", Works.Rows("A2", "Title"))
            ' A code missing from the table makes Rows return Nothing rather than throw.
            Xunit.Assert.Null(Works.Rows("Z9"))

            Dim Filters As New Library.FiltersDefinition(Works.Columns)
            ' NotEqual 120.5 excludes only B2.
            Filters.Add(Library.FilterCondition.And, "Price_Unit", Library.FilterOperator.NotEqual, 120.5)
            Xunit.Assert.Equal(New String() {"A1", "A2"}, Works.GetKeys(Filters))
            ' Keys read with the family before them make folders of the families.
            Xunit.Assert.Equal(New String() {"F1.A1", "F1.A2"}, Works.KeysWithFamily(Filters))

            ' The row is added empty and then filled by Update. The apostrophe in the title reads
            ' back unchanged.
            Works.Add("C3", New Library.Row)
            Works.Update("C3", "Title", "Roof o'clock")
            Xunit.Assert.Equal("Roof o'clock", Works.Rows("C3", "Title"))
            ' Remove takes several codes at once, which leaves two rows, A2 and B2.
            Works.Remove(New String() {"A1", "C3"})
            Xunit.Assert.Equal(New String() {"A2", "B2"}, Works.Keys)
            Xunit.Assert.Equal(2, Works.Count)
        End Using
    End Sub

    <Xunit.Fact>
    Public Sub DatabaseTable_ReadOnlyPluginRefusesWrites()
        Using Plugin As New OdbcPlugin(WorksDatabase, True), Works As New DBWorks
            Works.Initializes(Plugin)
            ' With the plug-in read-only, RemoveAll throws, and all 3 rows remain.
            Xunit.Assert.Throws(Of Library.ExceptionTranslated)(Sub() Works.RemoveAll())
            Xunit.Assert.Equal(3, Works.Count)
        End Using
    End Sub

    <Xunit.Fact>
    Public Sub LinkTable_KeysBothWaysAndCopy()
        ' W1 is inserted with A2 before A1, yet Keys("W1") gives A1, A2, so the second codes come
        ' back sorted.
        Dim Connection As Odbc.OdbcConnection = OpenDatabase("CREATE TABLE Work_Articles_Links (Code TEXT, CodeArticle TEXT, Quantity REAL);",
                                                        "INSERT INTO Work_Articles_Links VALUES ('W1', 'A2', 2), ('W1', 'A1', 1), ('W2', 'A1', 4);")
        Using Plugin As New OdbcPlugin(Connection, False), Links As New DBLinks
            Xunit.Assert.True(Links.Initializes(Plugin))
            Xunit.Assert.Equal(New String() {"A1", "A2"}, Links.Keys("W1"))
            Xunit.Assert.Equal(New String() {"W1", "W2"}, Links.Keys2("A1"))
            ' A code without links gives Nothing: the callers read that as "no links" (018 keeps a line's price then).
            Xunit.Assert.Null(Links.Keys("W9"))
            ' Rows with both codes and a column name reads a single link's value, here the
            ' quantity 4 of W2 to A1.
            Xunit.Assert.Equal(4.0, CDbl(Links.Rows("W2", "A1", "Quantity")))

            Dim Copy As New Library.CopyDefinition
            Copy.Add("W1", "W3")
            ' Copying W1 to W3 duplicates both of W1's links, each with its quantity.
            Links.Add(Copy)
            Xunit.Assert.Equal(New String() {"A1", "A2"}, Links.Keys("W3"))
            Xunit.Assert.Equal(2.0, CDbl(Links.Rows("W3", "A2", "Quantity")))
            ' Remove2 deletes by second code, so every A1 link goes: W1-A1, W2-A1 and the copied
            ' W3-A1. Only W1-A2 and W3-A2 remain, which is why both Code2 values are A2.
            Links.Remove2(New String() {"A1"})
            Xunit.Assert.Equal(New String() {"A2", "A2"}, Array.ConvertAll(Links.Keys, Function(k) k.Code2))
        End Using
    End Sub
#End Region

#Region "Dimensions and formulas"
    <Xunit.Fact>
    Public Sub Dimensions_GenericUnitsAndNewUnits()
        Using Dimensions As New Library.DimensionsGeneric
            ' With Nothing as plug-in, the table fills its built-in dimensions. 008.001 carries
            ' the translator's default unit, and ConvertUnit turns " M2 " into the form stored for
            ' 002.001.
            Dimensions.Initializes(Nothing)
            Xunit.Assert.Equal(Library.Generals.Translator.GetDefaultUnit, Dimensions.Rows("008.001").Item1("Unit"))
            Xunit.Assert.Equal("002.001", Dimensions.GetRowByUnit(Library.DimensionsGeneric.ConvertUnit(" M2 ")).Item1("Code"))
            Xunit.Assert.Null(Dimensions.GetRowByUnit("sac"))

            ' AddDimension takes the next code after the built-in ones, 009, and its first unit
            ' gets 009.001. GetRowByUnit then finds that unit from "SAC", although it was added as
            ' "sac".
            Dim NewDimension As Library.DimensionProtected = Dimensions.AddDimension("Bag")
            Dim NewUnit As Library.DimensionProtected = Dimensions.AddUnit(NewDimension, "Bag", "sac", 25, 0)
            Xunit.Assert.Equal("009", NewDimension.Code)
            Xunit.Assert.Equal("009.001", NewUnit.Code)
            Xunit.Assert.Equal("009.001", Dimensions.GetRowByUnit("SAC").Item1("Code"))
        End Using
    End Sub

    ''' <summary>
    ''' Holds the variable values that the formula handler serves. xUnit creates a new class
    ''' instance for each test, so this dictionary starts empty every time.
    ''' </summary>
    Private mVariables As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Only known names get a Value and clear IsNotVar. Unknown names are left untouched, which is
    ''' how [Height] makes Calcul throw.
    ''' </summary>
    Private Sub GetValueOfVariable(ByRef Variable As String, ByRef Value As Object, ByRef IsNotVar As Boolean)
        If mVariables.ContainsKey(Variable) Then
            Value = mVariables(Variable)
            IsNotVar = False
        End If
    End Sub

    <Xunit.Fact>
    Public Sub Formula_WithVariables()
        mVariables.Add("[Length]", 4.0)
        mVariables.Add("Width", (2.5).ToString)
        ' Worked: [Length]*Width is 4*2.5 = 10. 2^3^0 is read right to left as 2^(3^0) = 2^1 = 2.
        ' -(1+1)/4 is -0.5, and subtracting it adds 0.5. The total is 10 + 2 + 0.5 = 12.5.
        Dim F As New Library.Formula("[Length]*Width + 2^3^0 - -(1+1)/4")
        AddHandler F.GetValueOfVariable, AddressOf GetValueOfVariable
        F.Calcul()
        Xunit.Assert.Equal(12.5, F.Value)

        ' Setting Text replaces the expression. An unknown variable and an unclosed parenthesis
        ' each make Calcul throw ExceptionTranslated.
        F.Text = "[Height]*2"
        Xunit.Assert.Throws(Of Library.ExceptionTranslated)(Sub() F.Calcul())
        F.Text = "(1+2"
        Xunit.Assert.Throws(Of Library.ExceptionTranslated)(Sub() F.Calcul())
    End Sub
#End Region

End Class
