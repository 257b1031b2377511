''' <summary>
''' The catalogue plug-ins 004 CODIAL (through the ODBC DSN codial), 011 Progemi, 013 DescWord,
''' 014 ArchiTECH.PC LIS and 015 Hercule (Firebird on localhost), each loaded by its name through
''' Materials_Class on small data written by the test, the way a project reopens them
''' (InitializeParameters, then Open). tests/hosts.sh sets up the DSN and the Firebird server.
''' </summary>
Public Class PluginsBTests
    Implements IDisposable

    Private ReadOnly mFolder As String = Path.Combine(Path.GetTempPath, "PluginsBTests_" & Guid.NewGuid.ToString("N"))
    Private mMaterials As Materials_Class

    Public Sub New()
        Directory.CreateDirectory(mFolder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If mMaterials IsNot Nothing Then mMaterials.Dispose()
        Directory.Delete(mFolder, True)
    End Sub

    ''' <summary>
    ''' The catalogue behind the licence (set here, in the test, as the dongle would), with the
    ''' plug-in named PluginName opened on Parameters.
    ''' </summary>
    Private Function OpenCatalogue(ByVal PluginName As String, ByVal Parameters As String) As Materials_Class
        mMaterials = New Materials_Class
        GetType(Materials_Class).GetField("bHaveDongle", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).SetValue(mMaterials, CShort(6))
        mMaterials.InitializeParameters("", PluginName & vbTab & Parameters)
        mMaterials.Open()
        Return mMaterials
    End Function

    Private Function WriteFile(ByVal Name As String, ByVal Text As String, ByVal Encoding As Text.Encoding) As String
        Dim FileName As String = Path.Combine(mFolder, Name)
        File.WriteAllText(FileName, Text, Encoding)
        Return FileName
    End Function

    <Xunit.Fact>
    Public Sub DescWordFileGivesWorksUnderTheCodesTheyExtend()
        Dim FileName As String = WriteFile("descword.txt", Join(New String() {
            "1" & vbTab & "Masonry",
            "11" & vbTab & "Wall" & vbTab & "m2" & vbTab & "12.5",
            "12" & vbTab & "Slab + screed"}, vbCrLf), Text.Encoding.ASCII)

        With OpenCatalogue("DescWord", FileName).Works
            Xunit.Assert.Equal(New String() {"1", "1.1", "1.2"}, .Keys)
            Xunit.Assert.Equal("Wall", .GetStringValue("1.1", "Title"))
            Xunit.Assert.Equal("11", .GetStringValue("1.1", "Reference"))
            Xunit.Assert.Equal("Slab + screed", .GetStringValue("1.2", "Title"))
            Xunit.Assert.Equal("m²", .GetStringValue("1.1", "Unit"))
            Xunit.Assert.Equal(12.5, .GetDoubleValue("1.1", "Price_Purchase"))
            Xunit.Assert.Equal(12.5, .GetDoubleValue("1.1", "Price_Unit"))
            ' A line without unit or price takes the unit of a quantity without unit and costs 0.
            Xunit.Assert.Equal(0.0, .GetDoubleValue("1.2", "Price_Unit"))
            Xunit.Assert.Equal("True", .GetStringValue("1", "HiddenPrice"))
        End With
    End Sub

    ''' <summary>
    ''' A group record (36 characters) and an article record (407 characters) of Progemi's
    ''' fixed-width files.
    ''' </summary>
    Private Shared Function ProgemiGroup(ByVal Id As String, ByVal Title As String) As String
        Return Id & " " & Title.PadRight(30) & "  "
    End Function
    Private Shared Function ProgemiArticle(ByVal Id As String, ByVal Unit As String, ByVal Title As String) As String
        Return Id & " " & Unit.PadRight(5) & Title.PadRight(40) & "".PadRight(320) & "001250" & "010124" & "".PadRight(23) & " "
    End Function

    <Xunit.Fact>
    Public Sub ProgemiFilesGiveArticlesUnderTheirGroupsAndDropEmptyGroups()
        Dim Cp850 As Text.Encoding = Text.Encoding.GetEncoding(850)
        WriteFile("procde01.d", ProgemiGroup("10", "Maçonnerie") & ProgemiGroup("11", "Empty"), Cp850)
        Dim FileName As String = WriteFile("proart01.d", ProgemiArticle("10233", "M2", "Mur") & ProgemiArticle("10234", "", "Porte"), Cp850)

        With OpenCatalogue("Progemi", FileName).Works
            Xunit.Assert.Equal(New String() {"10", "10.233", "10.234"}, .Keys)
            Xunit.Assert.Equal("Maçonnerie", .GetStringValue("10", "Title"))
            Xunit.Assert.Equal("Mur", .GetStringValue("10.233", "Title"))
            Xunit.Assert.Equal("10233", .GetStringValue("10.233", "Reference"))
            Xunit.Assert.Equal("m²", .GetStringValue("10.233", "Unit"))
            Xunit.Assert.Equal("U", .GetStringValue("10.234", "Unit"))
        End With
    End Sub

    <Xunit.Fact>
    Public Sub ProgemiPriceListsChosenKeepOnlyTheArticlesTheyPrice()
        Dim Cp850 As Text.Encoding = Text.Encoding.GetEncoding(850)
        WriteFile("procde01.d", ProgemiGroup("10", "Maçonnerie"), Cp850)
        ' A price-list record (44 characters): supplier, article, then its price.
        WriteFile("probor01.d", "F0001" & "10234" & " " & "001250" & "".PadRight(32), Cp850)
        Dim FileName As String = WriteFile("proart01.d", ProgemiArticle("10233", "M2", "Mur") & ProgemiArticle("10234", "U", "Porte"), Cp850)
        ' The price lists chosen are the plug-in's own settings (its options write them there).
        Dim RegKey As String = ObvaNex.Library.Generals.PathInRegistry & "\ObvaNex.DB_Progemi"
        Using Key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(RegKey)
            Key.SetValue("Bordereaux", "F0001")
        End Using
        Try
            Xunit.Assert.Equal(New String() {"10", "10.234"}, OpenCatalogue("Progemi", FileName).Works.Keys)
        Finally
            Using Key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(RegKey, True)
                Key.DeleteValue("Bordereaux")
            End Using
        End Try
    End Sub

    Private Const LisHeader As String = ChrW(3) & "This file is exported by ArchiTECH.PC"

    <Xunit.Fact>
    Public Sub LisFileGivesItsUnitsAndWorksAtItsCodeFormat()
        Dim FileName As String = WriteFile("catalogue.lis", Join(New String() {
            LisHeader, ".",
            "dim:Angle;deg;Degree",
            "+unit:grad;Grad;0.9",
            "market:FFT", "market: QP",
            "long text names:Description|Titre1|Titre2|Reference",
            "code format:%.2i.%.3i",
            "",
            "1|Masonry||0.0|u|1.00|;;|||",
            "1.2|Too few fields|;;|||",
            "1.1|Brick wall||45.5|deg|1.00|;;A wall of",
            "bricks|||BW1",
            "1.4|Too few fields|;;|||",
            "1.3|Slab||10.0|u|1.00|;;|||SL1"}, vbCrLf), Text.Encoding.GetEncoding(1252))

        With OpenCatalogue("ArchiTECH.PC LIS", FileName)
            ' A record with too few fields is dropped, and the records after it are still read.
            Xunit.Assert.Equal(New String() {"01", "01.001", "01.003"}, .Works.Keys)
            Xunit.Assert.Equal("SL1", .Works.GetStringValue("01.003", "Reference"))
            Xunit.Assert.Equal("Brick wall", .Works.GetStringValue("01.001", "Title"))
            Xunit.Assert.Equal("BW1", .Works.GetStringValue("01.001", "Reference"))
            Xunit.Assert.Equal(45.5, .Works.GetDoubleValue("01.001", "Price_Unit"))
            Xunit.Assert.Equal("deg", .Works.GetStringValue("01.001", "Unit"))
            Xunit.Assert.Equal("True", .Works.GetStringValue("01", "HiddenPrice"))
        End With
    End Sub

    <Xunit.Fact>
    Public Sub HerculeDatabaseGivesWorks()
        ' The server writes the database itself, in a folder every user may write to.
        Dim FileName As String = Path.Combine(Path.GetTempPath, "PluginsBTests_" & Guid.NewGuid.ToString("N") & ".fdb")
        Dim Connexion As String = "User=SYSDBA;Password=masterkey;DataSource=localhost;Port=3050;Database=" & FileName
        FirebirdSql.Data.FirebirdClient.FbConnection.CreateDatabase(Connexion)
        Try
            Using Db As New FirebirdSql.Data.FirebirdClient.FbConnection(Connexion)
                Db.Open()
                For Each Sql As String In New String() {
                    "CREATE TABLE WORKS (CODE VARCHAR(40) NOT NULL PRIMARY KEY, TITLE VARCHAR(255), DESCRIPTION BLOB SUB_TYPE TEXT, UNIT VARCHAR(10), PRICE_PURCHASE DOUBLE PRECISION)",
                    "INSERT INTO WORKS VALUES ('1', 'Masonry', NULL, NULL, NULL)",
                    "INSERT INTO WORKS VALUES ('1.1', 'Wall', 'A wall', 'm2', 12.5)"}
                    Using Command As New FirebirdSql.Data.FirebirdClient.FbCommand(Sql, Db)
                        Command.ExecuteNonQuery()
                    End Using
                Next
            End Using
            ' No user given: the plug-in logs in as SYSDBA.
            With OpenCatalogue("Hercule", Join(New String() {FileName, "localhost", "3050", "", ""}, vbTab)).Works
                Xunit.Assert.Equal(New String() {"1", "1.1"}, .Keys)
                Xunit.Assert.Equal("Wall", .GetStringValue("1.1", "Title"))
                Xunit.Assert.Equal("A wall", .GetStringValue("1.1", "Description"))
                Xunit.Assert.Equal("m²", .GetStringValue("1.1", "Unit"))
                Xunit.Assert.Equal(12.5, .GetDoubleValue("1.1", "Price_Unit"))
            End With
        Finally
            mMaterials.Close()
            FirebirdSql.Data.FirebirdClient.FbConnection.ClearAllPools()
            FirebirdSql.Data.FirebirdClient.FbConnection.DropDatabase(Connexion)
        End Try
    End Sub

    ''' <summary>
    ''' The rates of CODIAL's VAT table, read through the DSN codial (a local SQLite database). Its
    ''' works are read with SQL of CODIAL's own driver (string "+", Len, TOP), which SQLite does not
    ''' speak: they are not read here.
    ''' </summary>
    <Xunit.Fact>
    Public Sub CodialVatRatesAreReadThroughTheDsn()
        Using Db As New Data.Odbc.OdbcConnection("DSN=codial")
            Db.Open()
            Using Command As New Data.Odbc.OdbcCommand("INSERT INTO FA4_TVA (CODE_TVA, TAUX_TVA) VALUES (7, 19.6);", Db)
                Command.ExecuteNonQuery()
            End Using
            Try
                With OpenCatalogue("CODIAL", mFolder & vbTab & mFolder).VATs
                    Xunit.Assert.Contains("7", .Keys)
                    Xunit.Assert.Equal(19.6, .GetDoubleValue("7", "Rate"))
                End With
            Finally
                Using Command As New Data.Odbc.OdbcCommand("DELETE FROM FA4_TVA WHERE CODE_TVA=7;", Db)
                    Command.ExecuteNonQuery()
                End Using
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' A filter of CODIAL's works on a unit of the suite is widened to the spellings of that unit
    ''' stored in the database (the step GetKeys takes before its query): a row holds one spelling,
    ''' so they are alternatives.
    ''' </summary>
    <Xunit.Fact>
    Public Sub CodialWorksFilterOnAUnitMatchesEachSpellingStored()
        Dim Works As New DB_CODIAL.Works
        Dim Flags As Reflection.BindingFlags = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic
        Dim Units As SerializableDictionary(Of String, String) = GetType(DB_CODIAL.Works).GetField("mUnitConvertion", Flags).GetValue(Works)
        Units.Add("M2", "m²")
        Units.Add("m2", "m²")
        Units.Add("ml", "m")
        Dim Filters As New FiltersDefinition
        Filters.Add("Unit", "m²")
        GetType(DB_CODIAL.Works).GetMethod("UpdateCodeAndUnitInFilter", Flags).Invoke(Works, New Object() {Filters})
        Xunit.Assert.Equal("([Unit]='m²' OR [Unit]='M2' OR [Unit]='m2')", Filters.ToSQL(TypeQuerySQL.Reader))
    End Sub

    <Xunit.Fact>
    Public Sub DeviSocFileWhoseFirstLineHasNoCodeGivesTheWorksAfterIt()
        ' A description line with no code before any coded line has no work to describe.
        Dim FileName As String = WriteFile("devisoc.txt", Join(New String() {
            "Code" & vbTab & "Title" & vbTab & "Description" & vbTab & "Unit",
            "" & vbTab & "" & vbTab & "Lot gros oeuvre" & vbTab & "",
            "GO" & vbTab & "Gros oeuvre" & vbTab & "" & vbTab & "1",
            "GO1" & vbTab & "Beton" & vbTab & "" & vbTab & "m3"}, vbCrLf), Text.Encoding.ASCII)

        With OpenCatalogue("DeviSOC", FileName).Works
            Xunit.Assert.Equal(New String() {"GO", "GO.1"}, .Keys)
            Xunit.Assert.Equal("m³", .GetStringValue("GO.1", "Unit"))
        End With
    End Sub
End Class
