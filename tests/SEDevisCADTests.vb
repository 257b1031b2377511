Imports System.Data.Odbc
Imports Xunit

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
