''' <summary>
''' Exercises the shared library's helpers through xUnit facts: hierarchical codes split, padded and
''' stepped by a delimiter and a format, values read from loose input, SQL literals built for
''' several query kinds, translated messages and exceptions, an XML error log, and plug-in
''' discovery. Most facts call shared members directly and compare their results. The SQL fact
''' switches the thread culture and restores it in Finally. The log and plug-in facts write
''' temporary files that Finally deletes. The plug-in fact needs WritePlugin to have emitted an
''' assembly into the plug-in folder before either plug-in list is built.
''' </summary>
Public Class CoreTests

#Region "Codes"
    <Fact>
    Public Sub CodeParts()
        ' The parent is the code up to its last delimiter: "01.002.003" loses ".003". A code with
        ' no delimiter, as on the next line, has an empty parent.
        Assert.Equal("01.002", Generals.GetParentCode("01.002.003", "."))
        Assert.Equal("", Generals.GetParentCode("01", "."))
        ' The end code is the last segment, and with no delimiter it is the whole code.
        Assert.Equal("003", Generals.GetEndCode("01.002.003", "."))
        Assert.Equal("01", Generals.GetEndCode("01", "."))
        ' The level counts delimiters, so "01.002.003" is level 2 and a root code is level 0.
        Assert.Equal(2, Generals.GetLevelCode("01.002.003", "."))
        Assert.Equal(0, Generals.GetLevelCode("01", "."))
        ' A delimiter of several characters.
        Assert.Equal("A", Generals.GetParentCode("A--B", "--"))
        Assert.Equal("B", Generals.GetEndCode("A--B", "--"))
    End Sub

    <Fact>
    Public Sub IsFolderByKeyAndByIndex()
        ' The keys hold a folder, its child, a sibling and "010", which shares the text "01" but
        ' not the delimiter after it.
        Dim Keys() As String = {"01", "01.001", "02", "010"}
        ' "01" is a folder because "01.001" lies under it.
        Assert.True(Generals.IsFolder(Keys, "01", "."))
        ' "010" starts with "01" but does not lie under it.
        Assert.False(Generals.IsFolder(Keys, "02", "."))
        ' The index overload checks the key at that position: index 3 is "010", which has no
        ' children.
        Assert.False(Generals.IsFolder(Keys, 3, "."))
        ' The check works on a List as it does on an array. Index 0 is "01".
        Assert.True(Generals.IsFolder(New List(Of String)(Keys), 0, "."))
    End Sub

    <Fact>
    Public Sub MakeFormatCodePadsEachLevel()
        ' Each level is padded with zeros to the width of its format segment, so "1" under "##"
        ' gives "01" and "2" under "###" gives "002".
        Assert.Equal("01.002", Generals.MakeFormatCode("1.2", ".", "##.###", False))
        ' "02" is padded to "002". "7" has no third segment in the format and stays as typed.
        Assert.Equal("01.002.7", Generals.MakeFormatCode("1.02.7", ".", "##.###", False))
        ' A level that is not numeric, such as "~", is kept, while the numeric level "1" is still
        ' padded to "01".
        Assert.Equal("~.01", Generals.MakeFormatCode("~.1", ".", "#.##", False))
        ' An empty format leaves the code as typed.
        Assert.Equal("1.2", Generals.MakeFormatCode("1.2", ".", "", False))
        ' With the last argument True, a value wider than its segment is accepted: "100" under
        ' "##".
        Assert.Equal("100", Generals.MakeFormatCode("100", ".", "##", True))
        ' With that argument False, the same overflow throws ExceptionTranslated, whose IDMessage
        ' is the code-format error.
        Dim ex = Assert.Throws(Of ExceptionTranslated)(Sub() Generals.MakeFormatCode("100", ".", "##", False))
        Assert.Equal(Translation.Message.M52353_ErrorInCodeFormat_VAT, ex.IDMessage)
    End Sub

    <Fact>
    Public Sub GetNextCodeStepsTheLastLevel()
        ' The seeds the tables use for a first code and for the first child of a folder.
        Assert.Equal("01", Generals.GetNextCode("0", ".", "##.###", False))
        ' "0" steps to "1" and is padded to "01". Under "01.", the trailing "0" steps to "1" and
        ' is padded to "001".
        Assert.Equal("01.001", Generals.GetNextCode("01" & "." & "0", ".", "##.###", False))
        ' The step from 9 carries into the next digit, so "009" becomes "010" and keeps three
        ' digits.
        Assert.Equal("01.010", Generals.GetNextCode("01.009", ".", "##.###", False, True))
        ' When overflow is allowed, "99" steps to "100" even though "##" is two wide.
        Assert.Equal("100", Generals.GetNextCode("99", ".", "##", True))
        ' Without that permission, a step that outgrows its segment throws.
        Assert.Throws(Of ExceptionTranslated)(Sub() Generals.GetNextCode("99", ".", "##", False))
    End Sub

    <Fact>
    Public Sub GetNextValeurCarries()
        ' When the last character does not wrap, it is the only one that changes.
        Assert.Equal("02", Generals.GetNextValeur("01"))
        ' Without Extend a full run keeps its length (the fixed-width suffixes of 009).
        Assert.Equal("00", Generals.GetNextValeur("99"))
        ' With extension on, the carry off the first digit adds a new one: "99" becomes "100".
        Assert.Equal("100", Generals.GetNextValeur("99", True, False, True))
        ' Letters and digits carry into each other: the 9 of "A9" wraps to 0 and the A steps to B.
        Assert.Equal("B0", Generals.GetNextValeur("A9"))
        ' The delimiter is not stepped, so only the last group moves, from "002" to "003".
        Assert.Equal("001.003", Generals.GetNextValeur("001.002"))
        ' Letters wrap as well: "Z" wraps to "A", and extension adds another "A" in front.
        Assert.Equal("AA", Generals.GetNextValeur("Z", True, False, True))
        ' With these flags the width stays as given: "5" stays one digit, and "05" keeps its
        ' leading zero.
        Assert.Equal("6", Generals.GetNextValeur("5", True, True, False))
        Assert.Equal("06", Generals.GetNextValeur("05", True, True, False))
    End Sub

    <Fact>
    Public Sub ValuesAndMultiples()
        ' The value is raised to the next multiple of the step, so 23 with a step of 10 gives 30.
        Assert.Equal(30.0, Generals.GetMultiple(23, 10))
        ' Equality is checked to 9 decimal places, because 0.3 and 0.1 are not exact in binary
        ' floating point.
        Assert.Equal(0.3, Generals.GetMultiple(0.3, 0.1), 9)
        ' A zero step returns the value unchanged instead of dividing by zero.
        Assert.Equal(23.0, Generals.GetMultiple(23, 0))
        Dim Invariant = CultureInfo.InvariantCulture
        ' The culture sets the decimal separator, so InvariantCulture reads "12.5" with a point.
        Assert.Equal(12.5, Generals.GetDouble("12.5", Invariant))
        ' DBNull and text that cannot be parsed both read as 0 instead of throwing.
        Assert.Equal(0.0, Generals.GetDouble(DBNull.Value))
        Assert.Equal(0.0, Generals.GetDouble("abc"))
        ' Fields are counted from zero, so position 1 of "m;Metre;1" is "Metre". A position past
        ' the end gives an empty string.
        Assert.Equal("Metre", Generals.GetValPos("m;Metre;1", 1, ";"))
        Assert.Equal("", Generals.GetValPos("m;Metre;1", 5, ";"))
        ' "True" and "-1", the numeric value of True in Visual Basic, both read as True. Nothing
        ' reads as False.
        Assert.True(Generals.GetBoolean("True"))
        Assert.True(Generals.GetBoolean("-1"))
        Assert.False(Generals.GetBoolean(Nothing))
    End Sub
#End Region

#Region "SQL"
    <Fact>
    Public Sub SqlLiterals()
        ' The culture is changed for the whole thread, so it is saved here and restored in
        ' Finally. Otherwise later tests would also run with the French culture.
        Dim Saved = Threading.Thread.CurrentThread.CurrentCulture
        ' fr-FR writes decimals with a comma, so the literals below prove that the SQL helpers do
        ' not follow the current culture.
        Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("fr-FR")
        Try
            ' Quotes inside the text are doubled and the whole value is quoted. DBNull gives the
            ' keyword NULL.
            Assert.Equal("'l''eau'", SQL.GetStringForDB("l'eau"))
            Assert.Equal("NULL", SQL.GetStringForDB(DBNull.Value))
            Assert.Equal("12.5", SQL.GetDoubleForDB(12.5))
            ' "12,5" is read in the current French culture and written back with a point.
            Assert.Equal("12.5", SQL.GetDoubleForDB("12,5"))
            Assert.Equal("7", SQL.GetIntegerForDB("7"))
            ' The second argument turns empty input into NULL.
            Assert.Equal("NULL", SQL.GetIntegerForDB("", True))
            ' A Boolean becomes 1 or 0, whether it comes as a value or as text.
            Assert.Equal("1", SQL.GetBooleanForDB(True))
            Assert.Equal("0", SQL.GetBooleanForDB("False"))
            Dim d As New Date(2024, 3, 9, 14, 5, 6)
            ' In the Access form the month comes first, so 9 March is written 03/09 between #
            ' signs.
            Assert.Equal("#03/09/2024 14:05:06#", SQL.GetDateForDB(d, TypeQuerySQL.Access))
            Assert.Equal("#03/09/2024 14:05:06#", SQL.GetDateForDB(d))
            ' SQL Server takes a quoted ISO 8601 string, and Reader takes the ODBC {ts ...}
            ' escape.
            Assert.Equal("'2024-03-09T14:05:06'", SQL.GetDateForDB(d, TypeQuerySQL.SQLServer))
            Assert.Equal("{ts '2024-03-09 14:05:06'}", SQL.GetDateForDB(d, TypeQuerySQL.Reader))
            ' Empty input with the last argument True gives NULL.
            Assert.Equal("NULL", SQL.GetDateForDB("", TypeQuerySQL.Insert, True))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = Saved
        End Try
    End Sub
#End Region

#Region "Translation"
    <Fact>
    Public Sub TranslateWithValues()
        Dim Translator As New Translation
        ' The values fill the message's placeholders. With no "{" left, every placeholder was
        ' replaced.
        Dim Text As String = Translator.Translate(Translation.Message.ConversionFromXToY, 6, 13)
        Assert.Contains("6", Text)
        Assert.Contains("13", Text)
        Assert.DoesNotContain("{", Text)
        ' Several spellings and the number of one message give one text.
        Assert.Equal(Translator.Translate(Translation.Message.CodeErrorSqlProvider), Translator.Translate(Translation.Message._52101))
        ' An integer cast to Message gives the same text as the named member with that value.
        Assert.Equal(Translator.Translate(Translation.Message.F52337_SureToRemove), Translator.Translate(CType(52337, Translation.Message)))
        ' Values that are messages are translated first.
        Assert.Contains(Translator.Translate(Translation.Message.WorksLink), Translator.Translate(Translation.Message.CanNotClear, Translation.Message.WorksLink))
        ' A placeholder without its value is left out, with its space.
        Dim Empty As String = Translator.Translate(Translation.Message.MSG_52308)
        Assert.DoesNotContain("{", Empty)
        ' A double space would show that the placeholder was removed but the space next to it was
        ' kept.
        Assert.DoesNotContain("  ", Empty)
    End Sub

    <Fact>
    Public Sub ExceptionTranslatedCarriesItsMessage()
        Dim Inner As New InvalidOperationException("disk full")
        ' The third argument fills the message, and the inner exception's text is added to
        ' Message.
        Dim ex As New ExceptionTranslated(Translation.Message.ImpossibleToEraseTable, Inner, "Works")
        Assert.Contains("Works", ex.Message)
        Assert.Contains("disk full", ex.Message)
        Assert.Same(Inner, ex.InnerException)
        Assert.Equal(Translation.Message.ImpossibleToEraseTable, ex.IDMessage)
        ' The plug-ins' options give the message by its number with the inner error.
        Dim ByNumber As New ExceptionTranslated(52712, Inner)
        Assert.Same(Inner, ByNumber.InnerException)
        Assert.Equal(Translation.Message.omError, ByNumber.IDMessage)
        ' The parts recognise a cancel by the user from Data("IDTranslation"), under any of its names.
        Dim Cancel As New ExceptionTranslated(Translation.Message.OpCanceled)
        ' Data holds the message value, so a comparison with any other name of the same value
        ' succeeds.
        Assert.True(Cancel.Data("IDTranslation") = Translation.Message.ExceptionCancel)
        Assert.True(Cancel.Data("IDTranslation") = Translation.Message.MSG_InterfaceAborted)
    End Sub

    <Fact>
    Public Sub ErrorsLogKeepsEveryEntry()
        ' A GUID name keeps runs apart, and Finally deletes the file.
        Dim FileName As String = IO.Path.Combine(IO.Path.GetTempPath, Guid.NewGuid.ToString & ".xml")
        Try
            Dim Log As New ErrorsLog(FileName)
            Log.Add("Materials", "Started")
            Log.Add("Plugin", New ExceptionTranslated(Translation.Message.Bad_plugin, New Exception("inner"), "X"))
            Dim Doc As New Xml.XmlDocument
            ' The file is read while the log object is still alive, so both entries must already
            ' be on disk.
            Doc.Load(Log.FileName)
            ' Entries are Message children of the root, in the order they were added. Each has its
            ' source in an attribute and the inner exception's text in its body.
            Dim Entries = Doc.DocumentElement.SelectNodes("Message")
            Assert.Equal(2, Entries.Count)
            Assert.Equal("Plugin", Entries(1).Attributes("Source").Value)
            Assert.Contains("inner", Entries(1).InnerText)
        Finally
            IO.File.Delete(FileName)
        End Try
    End Sub
#End Region

#Region "Plug-ins"
    ''' <summary>
    ''' Writes into the plug-in folder an assembly whose public class implements
    ''' IDefinePluginLibrary; its Name returns PluginName and every other member a default.
    ''' </summary>
    Private Shared Function WritePlugin(ByVal AssemblyName As String, ByVal PluginName As String) As String
        ' The assembly is built to be saved into the plug-in folder, which is where the plug-in
        ' lists look.
        Dim Builder = AppDomain.CurrentDomain.DefineDynamicAssembly(New AssemblyName(AssemblyName), AssemblyBuilderAccess.Save, Generals.PathOfPlugin)
        ' The module's file name is the same as the name passed to Save below.
        Dim Module1 = Builder.DefineDynamicModule(AssemblyName, AssemblyName & ".dll")
        Dim Plugin = Module1.DefineType("TestPlugin", TypeAttributes.Public Or TypeAttributes.Class)
        ' Each interface is declared explicitly, and the next loop implements every method of each
        ' one.
        For Each Contract In {GetType(IDefinePluginLibrary), GetType(IDefinePlugin), GetType(IDisposable)}
            Plugin.AddInterfaceImplementation(Contract)
        Next
        For Each Contract In {GetType(IDefinePluginLibrary), GetType(IDefinePlugin), GetType(IDisposable)}
            ' GetMethods on an interface returns only that interface's own methods, property
            ' getters included, so each interface is walked in turn.
            For Each Method In Contract.GetMethods
                Dim Params = Array.ConvertAll(Method.GetParameters, Function(p) p.ParameterType)
                ' Virtual, NewSlot and Final define a sealed implementation. DefineMethodOverride
                ' below binds it to the interface method.
                Dim Body = Plugin.DefineMethod(Method.Name, MethodAttributes.Public Or MethodAttributes.Virtual Or MethodAttributes.NewSlot Or MethodAttributes.Final Or MethodAttributes.HideBySig, Method.ReturnType, Params)
                Dim IL = Body.GetILGenerator
                ' Only the Name getter returns something real, PluginName, which is how the test
                ' finds this plug-in.
                If Method.Name = "get_Name" Then
                    IL.Emit(OpCodes.Ldstr, PluginName)
                ElseIf Method.ReturnType.IsValueType AndAlso Method.ReturnType IsNot GetType(Void) Then
                    ' A value-type result is loaded from a new local, which holds the type's
                    ' default. Reference types return Nothing, and a Sub emits only Ret.
                    IL.Emit(OpCodes.Ldloc, IL.DeclareLocal(Method.ReturnType))
                ElseIf Method.ReturnType IsNot GetType(Void) Then
                    IL.Emit(OpCodes.Ldnull)
                End If
                IL.Emit(OpCodes.Ret)
                Plugin.DefineMethodOverride(Body, Method)
            Next
        Next
        ' The type must be created before Save writes the assembly.
        Plugin.CreateType()
        Builder.Save(AssemblyName & ".dll")
        ' This path is what the discovered plug-in's AssemblyPath is compared against.
        Return IO.Path.Combine(Generals.PathOfPlugin, AssemblyName & ".dll")
    End Function

    <Fact>
    Public Sub PluginsDefinitionFindsAPluginInTheFolder()
        ' A new GUID gives each run its own assembly name and file.
        Dim AssemblyName As String = "TestPlugin" & Guid.NewGuid.ToString("N")
        Dim FileName As String = WritePlugin(AssemblyName, "Test plug-in")
        Try
            Using Plugins As New PluginsDefinitionLibrary
                Dim Found As PluginDefinitionLibrary = Nothing
                For i As Integer = 0 To Plugins.Count - 1
                    ' Entries are matched by the Name returned from the emitted getter.
                    If Plugins.Plugin(i).DefinitionLibrary.Name = "Test plug-in" Then Found = Plugins.Plugin(i)
                Next
                Assert.NotNull(Found)
                ' The matching entry must point at the file just written.
                Assert.Equal(FileName, Found.AssemblyPath)
            End Using
            ' The project plug-ins are another kind: the library plug-in is not among them.
            Using Projects As New PluginsDefinitionProject
                For i As Integer = 0 To Projects.Count - 1
                    ' No project plug-in may point at the library plug-in's file.
                    Assert.NotEqual(FileName, Projects.Plugin(i).AssemblyPath)
                Next
            End Using
        Finally
            ' Any error from the delete is swallowed so that cleanup cannot fail the test.
            Try
                IO.File.Delete(FileName)
            Catch ex As Exception
            End Try
        End Try
    End Sub
#End Region

End Class
