''' <summary>
''' 005 (the catalogue kept in an Access or SQL Server database) as far as it runs without Jet: the
''' catalogue loads it by name, its options kept in the registry, the connection parameters a
''' project keeps. The database itself is not reached: Mono's OleDb refuses Access, and its
''' connection fails again when the GC finalizes it, which ends the test run.
''' </summary>
Public Class DevisCADTests

    Private Const PluginName As String = "DevisCAD - Database"
    ''' <summary>No SQL Server runs here: a port that refuses at once, and a short wait.</summary>
    Private Const Server As String = "localhost,1;Connect Timeout=1"

    ''' <summary>Starts from no settings of the plug-in, as on a first run.</summary>
    Private Shared Sub ClearSettings()
        Registry.CurrentUser.DeleteSubKeyTree(DB_DevisCAD.DefinePlugin.RegKey, False)
    End Sub

    ''' <summary>The plug-in's own settings, as its options window leaves them.</summary>
    Private Shared Sub WriteSettings(ByVal ParamArray NamesAndValues() As Object)
        Using Key As RegistryKey = Registry.CurrentUser.CreateSubKey(DB_DevisCAD.DefinePlugin.RegKey)
            For i As Integer = 0 To NamesAndValues.Length - 1 Step 2
                Key.SetValue(CStr(NamesAndValues(i)), NamesAndValues(i + 1))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub Catalogue_LoadsThePluginByName()
        ClearSettings()
        Using Catalogue As New Materials.Materials_Class
            GetType(Materials.Materials_Class).GetField("bHaveDongle", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(Catalogue, CShort(6))
            Catalogue.Initialize(PluginName, "")
            Assert.Equal(PluginName, Catalogue.Plugin.Name)
            Assert.True(Catalogue.Plugin.IsMovable)
        End Using
    End Sub

    <Fact>
    Public Sub Options_KeptInTheRegistry_AreReadByTheNextPlugin_AndGoIntoTheProject()
        ClearSettings()
        Using First As New DB_DevisCAD.DefinePlugin
            Assert.False(First.IsInitialized)
            ' The options window sets these two through the plug-in, which writes them at once.
            GetType(DB_DevisCAD.DefinePlugin).GetProperty("UseOutlook").SetValue(First, True)
            GetType(DB_DevisCAD.DefinePlugin).GetProperty("UseCodeFormatOfLibrary").SetValue(First, True)
        End Using
        WriteSettings("ACCESS", False, "Server", Server, "Database", "lib", "UserName", "bob")

        Dim Parameters As String
        Using Second As New DB_DevisCAD.DefinePlugin
            Assert.True(Second.IsInitialized)
            Assert.True(Second.UseOutlook)
            Assert.True(Second.UseLibraryFormatIntoSaleEstimate)
            Assert.Equal(Library.TypeQuerySQL.SQL, Second.TypeQuerySQL)
            Assert.False(Second.IsMovable)
            Parameters = Second.GetParametersForProject
        End Using
        Dim Fields() As String = Parameters.Split(ControlChars.Tab)
        Assert.Equal(9, Fields.Length)
        Assert.Equal(New String() {"1", Server, "lib", "bob"}, New String() {Fields(0), Fields(3), Fields(4), Fields(5)})
        Assert.Equal(New String() {"True", "True"}, New String() {Fields(7), Fields(8)})

        ' A project opened elsewhere gives its parameters back; they are kept whatever the server says.
        ClearSettings()
        Using FromProject As New DB_DevisCAD.DefinePlugin
            Assert.ThrowsAny(Of Exception)(Sub() FromProject.SetConnexionParameters(Parameters))
            Assert.True(FromProject.IsParametersSaved)
            Assert.Equal(Server, FromProject.Server)
            Assert.True(FromProject.UseOutlook)
            Assert.Equal(Parameters, FromProject.GetParametersForProject)
        End Using
        ClearSettings()
    End Sub

End Class

''' <summary>
''' 019 (the sale estimate kept in an Access file) as far as it runs without Jet: its conversions
''' and the renumbering of its template editor, on a small SQLite file opened through ODBC.
''' </summary>
Public Class SEDevisCADTests

    ''' <summary>A small SQLite database opened through ODBC (unixodbc and its SQLite3 driver).</summary>
    Private Shared Function OpenDatabase(ByVal ParamArray Commands() As String) As OdbcConnection
        Dim Connection As New OdbcConnection("Driver=SQLite3;Database=" & IO.Path.Combine(IO.Path.GetTempPath, "obvanex-se-" & Guid.NewGuid.ToString("N") & ".db") & ";")
        Connection.Open()
        For Each Command As String In Commands
            Using Cmd As New OdbcCommand(Command, Connection)
                Cmd.ExecuteNonQuery()
            End Using
        Next
        Return Connection
    End Function

    Private Shared Function Column(ByVal Connection As OdbcConnection, ByVal Query As String) As String()
        Dim Values As New List(Of String)
        Using Cmd As New OdbcCommand(Query, Connection)
            Using Reader As OdbcDataReader = Cmd.ExecuteReader
                Do While Reader.Read
                    Values.Add(Convert.ToString(Reader(0)))
                Loop
            End Using
        End Using
        Return Values.ToArray
    End Function

    <Fact>
    Public Sub Editor_LoadsThePluginByName_AndOpensTheProjectThroughIt()
        Dim Missing As String = IO.Path.Combine(IO.Path.GetTempPath, "obvanex-se-" & Guid.NewGuid.ToString("N") & ".mdb")
        Using Sale As New SaleEstimates.SaleEstimates_Class
            GetType(SaleEstimates.SaleEstimates_Class).GetField("bHaveDongle", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(Sale, CShort(6))
            Sale.Initialize(Missing, "DevisCAD - Sale Estimates")
            Assert.IsType(Of SE_DevisCAD.DefinePluginProject)(Sale.Plugin.GetPlugin)
            ' An existing project would be opened through Jet; a missing one is refused by the plug-in first.
            Dim Err As Exception = Assert.ThrowsAny(Of Exception)(Sub() Sale.Open(False))
            Do While Err.InnerException IsNot Nothing AndAlso Not Err.Message.Contains(Missing)
                Err = Err.InnerException
            Loop
            Assert.Contains(Missing, Err.Message)
        End Using
    End Sub

    <Fact>
    Public Sub Conversion_38_39_AddsTheTypesAndStatusTables_AndMovesTheVersion()
        Using Db As OdbcConnection = OpenDatabase("CREATE TABLE [Version] ([Number] INTEGER)", "INSERT INTO [Version] VALUES (38)")
            Dim Conversion As Library.IConversionLibrary = CType(Activator.CreateInstance(GetType(SE_DevisCAD.DefinePluginProject).Assembly.GetType("ObvaNex.SE_DevisCAD.Conversion_38_39"), True), Library.IConversionLibrary)
            Dim Connexion As Data.Common.DbConnection = Db
            Using Plugin As New SE_DevisCAD.DefinePluginProject
                Conversion.Start(CType(Plugin, Library.IDefinePlugin), Connexion, "")
            End Using
            Assert.Equal(New String() {"Industrial building", "Metal frame", "New", "Renovation", "Timber frame"}, Column(Db, "SELECT [Name] FROM [Types] ORDER BY [Name]"))
            Assert.Equal(New String() {"Accepted", "In progress", "Negotiation", "Refused"}, Column(Db, "SELECT [Name] FROM [Status] ORDER BY [Name]"))
            Assert.Equal(New String() {"39"}, Column(Db, "SELECT [Number] FROM [Version]"))
        End Using
    End Sub

    ''' <summary>
    ''' Runs one renumbering job of the template editor (a table of frmParameters) as its OK button does.
    ''' </summary>
    Private Shared Sub Renumber(ByVal Job As String, ByVal Connexion As Data.Common.DbConnection, ByVal SeparatorBefore As String, ByVal SeparatorAfter As String, ByVal FormatBefore As String, ByVal FormatAfter As String, ByVal AutoResize As Boolean)
        Dim JobType As Type = GetType(SE_DevisCAD.DefinePluginProject).Assembly.GetType("ObvaNex.SE_DevisCAD.frmParameters+" & Job)
        Dim Update As Object = Activator.CreateInstance(JobType, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic, Nothing, New Object() {Connexion, SeparatorBefore, SeparatorAfter, FormatBefore, FormatAfter, AutoResize}, Nothing)
        Using Dialog As New Library.Progress("", False, True, False, False)
            Dialog.Add(CType(JobType.GetProperty("Worker").GetValue(Update), ComponentModel.BackgroundWorker), "")
            Dialog.ShowDialog()
            If Dialog.Response IsNot Nothing AndAlso Dialog.Response.Error IsNot Nothing Then Throw Dialog.Response.Error
        End Using
        CType(Update, IDisposable).Dispose()
    End Sub

    <Fact>
    Public Sub Renumbering_Quantities_FollowsTheNewFormatAndSeparator_InTheLinksToo()
        Using Db As OdbcConnection = OpenDatabase("CREATE TABLE [Parameters] ([Id] TEXT, [Value] TEXT)",
                                                  "INSERT INTO [Parameters] VALUES ('FormatCodeQuantity', '0.0'), ('DelimitationCodeQuantity', '.')",
                                                  "CREATE TABLE [Quantitative] ([Code] TEXT PRIMARY KEY)", "INSERT INTO [Quantitative] VALUES ('1'), ('1.1'), ('1.12'), ('2')",
                                                  "CREATE TABLE [EstimatedSpecification_Quantitative_Links] ([Code] TEXT, [CodeQuantity] TEXT, [CodeLocation] TEXT)",
                                                  "INSERT INTO [EstimatedSpecification_Quantitative_Links] VALUES ('A', '1.12', 'L')")
            Renumber("UpdateQuantities", Db, ".", "-", "0.0", "00.000", False)
            Assert.Equal(New String() {"01", "01-001", "01-012", "02"}, Column(Db, "SELECT [Code] FROM [Quantitative] ORDER BY [Code]"))
            Assert.Equal(New String() {"01-012"}, Column(Db, "SELECT [CodeQuantity] FROM [EstimatedSpecification_Quantitative_Links]"))
            Assert.Equal(New String() {"-", "00-000"}, Column(Db, "SELECT [Value] FROM [Parameters] ORDER BY [Id]"))
        End Using
    End Sub

End Class
