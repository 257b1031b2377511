Imports System.Reflection
Imports Microsoft.Win32
Imports Xunit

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
