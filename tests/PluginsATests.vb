''' <summary>
''' The file-based catalogue plug-ins (001 ARTPRO, 002 ALVOLOR, 006 DeviSOC, 007 Euclide), each
''' loaded by its name through Materials_Class on a small file written by the test, the way a
''' project reopens them (InitializeParameters, then Open).
''' </summary>
Public Class PluginsATests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own folder under the temp path, removed in Dispose.
    ''' </summary>
    Private ReadOnly mFolder As String = Path.Combine(Path.GetTempPath, "PluginsATests_" & Guid.NewGuid.ToString("N"))
    ''' <summary>
    ''' Kept in a field so that Dispose releases the catalogue even when an assertion fails.
    ''' </summary>
    Private mMaterials As Materials_Class

    Public Sub New()
        Directory.CreateDirectory(mFolder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The catalogue is disposed before the delete, so any file it still holds in the folder
        ' can't block the delete.
        If mMaterials IsNot Nothing Then mMaterials.Dispose()
        Directory.Delete(mFolder, True)
    End Sub

    ''' <summary>
    ''' The catalogue behind the licence (set here, in the test, as the dongle would), with the
    ''' plug-in named PluginName opened on Parameters.
    ''' </summary>
    Private Function OpenCatalogue(ByVal PluginName As String, ByVal Parameters As String) As Materials_Class
        ' Creates a new catalogue on each call; each test opens just one.
        mMaterials = New Materials_Class
        ' bHaveDongle is a Short, and FieldInfo.SetValue refuses an Integer for it, hence the
        ' CShort.
        GetType(Materials_Class).GetField("bHaveDongle", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).SetValue(mMaterials, CShort(6))
        ' The parameter string is the plug-in name, a tab, and then the plug-in's own argument: a
        ' file, or a folder for ALVOLOR.
        mMaterials.InitializeParameters("", PluginName & vbTab & Parameters)
        mMaterials.Open()
        Return mMaterials
    End Function

    Private Function WriteFile(ByVal Name As String, ByVal CodePage As Integer, ByVal ParamArray Lines() As String) As String
        Dim FileName As String = Path.Combine(mFolder, Name)
        ' Each line is written in the given code page, so each plug-in reads accented text in the
        ' encoding it expects.
        File.WriteAllLines(FileName, Lines, Text.Encoding.GetEncoding(CodePage))
        Return FileName
    End Function

    <Xunit.Fact>
    Public Sub ArtproFileGivesWorksWithUnitsAndPrices()
        ' Fields are quoted and comma-separated: code, title, unit and price. The comma inside the
        ' quoted title stays part of the title, and A3, which has no price, is left out of Keys.
        Dim FileName As String = WriteFile("prices.asc", 858,
            """A1"",""Parpaing creux, 20 cm"",""m2"",""12.50""",
            """A2"",""Forfait"","""",""3""",
            """A3"",""Line without price""")

        With OpenCatalogue("ARTPRO", FileName).Works
            Xunit.Assert.Equal(New String() {"A1", "A2"}, .Keys)
            Xunit.Assert.Equal("Parpaing creux, 20 cm", .GetStringValue("A1", "Title"))
            ' m2 reads back as m² and an empty unit as U, and the price fills both Price_Unit and
            ' Price_Purchase.
            Xunit.Assert.Equal("m²", .GetStringValue("A1", "Unit"))
            Xunit.Assert.Equal(12.5, .GetDoubleValue("A1", "Price_Unit"))
            Xunit.Assert.Equal(12.5, .GetDoubleValue("A1", "Price_Purchase"))
            Xunit.Assert.Equal("U", .GetStringValue("A2", "Unit"))
            Xunit.Assert.Equal(3.0, .GetDoubleValue("A2", "Price_Unit"))
        End With
    End Sub

    <Xunit.Fact>
    Public Sub AlvolorFolderGivesWorksUnderTheirFamiliesAndPricedArticles()
        ' Family codes grow by level, 01, 01001 and 01001001, and become the dotted keys 01,
        ' 01.001 and 01.001.001.
        WriteFile("Fcorp0.txt", 858, "01Gros oeuvre")
        WriteFile("Ffam0.txt", 858, "01001Maçonnerie")
        WriteFile("Fsfam0.txt", 858, "01001001Murs")
        ' A work line is 255 characters wide; a shorter one ends the file.
        WriteFile("Fouvra0.txt", 858,
            "0100100100010" & "Mur en parpaings".PadRight(240) & "M2",
            "0100100100020Cut short")
        WriteFile("Ffamc0.txt", 858, "01001Agglomérés")
        WriteFile("Fsfamc0.txt", 858, "01001001Parpaings")
        ' An article line holds its family code from column 87; a shorter one ends the file.
        WriteFile("Fcompo0.txt", 858,
            "PARP20".PadRight(13) & "Parpaing 20".PadRight(60) & "U " & "1.85".PadRight(10) & "  " & "01001001",
            "MACON".PadRight(13) & "Maçon".PadRight(60) & "H " & "35".PadRight(10) & "MO" & "01001001",
            "SHORT".PadRight(13) & "Cut short")

        With OpenCatalogue("ALVOLOR", mFolder)
            Xunit.Assert.Equal(New String() {"01", "01.001", "01.001.001", "01.001.001.00010"}, .Works.Keys)
            Xunit.Assert.Equal("Mur en parpaings", .Works.GetStringValue("01.001.001.00010", "Title"))
            Xunit.Assert.Equal("m²", .Works.GetStringValue("01.001.001.00010", "Unit"))
            Xunit.Assert.Equal("Maçonnerie", .Works.GetStringValue("01.001", "Title"))

            ' Article keys are the family key plus the article code, in ascending order, so MACON
            ' comes before PARP20 even though it was written after it. The unit H becomes h, and U
            ' stays U.
            Xunit.Assert.Equal(New String() {"01", "01.001", "01.001.001", "01.001.001.MACON", "01.001.001.PARP20"}, .Articles.Keys)
            Xunit.Assert.Equal(1.85, .Articles.GetDoubleValue("01.001.001.PARP20", "Price_Unit"))
            Xunit.Assert.Equal("U", .Articles.GetStringValue("01.001.001.PARP20", "Unit"))
            Xunit.Assert.Equal("h", .Articles.GetStringValue("01.001.001.MACON", "Unit"))
            Xunit.Assert.Equal(35.0, .Articles.GetDoubleValue("01.001.001.MACON", "Price_Unit"))
        End With
    End Sub

    <Xunit.Fact>
    Public Sub DeviSocFileGivesWorksCodedUnderTheirParents()
        ' A plus sign is read as it is. A line without code carries the description of the line
        ' above; a line with fewer than four fields ends the file.
        Dim FileName As String = WriteFile("library.txt", 20127,
            "Code" & vbTab & "Title" & vbTab & "Description" & vbTab & "Unit",
            "GO" & vbTab & "Gros oeuvre" & vbTab & "" & vbTab & "1",
            "GO1" & vbTab & "Beton + acier" & vbTab & "" & vbTab & "m3",
            "" & vbTab & "" & vbTab & "Coule en place" & vbTab & "",
            "GO2" & vbTab & "Cut short")

        ' GO1 becomes GO.1 under its parent GO, while Reference keeps GO1. The first line is read
        ' as a header. A unit of 1 reads back as U and m3 as m³, and the parent GO hides its
        ' price.
        With OpenCatalogue("DeviSOC", FileName).Works
            Xunit.Assert.Equal(New String() {"GO", "GO.1"}, .Keys)
            Xunit.Assert.Equal("GO1", .GetStringValue("GO.1", "Reference"))
            Xunit.Assert.Equal("Beton + acier", .GetStringValue("GO.1", "Title"))
            Xunit.Assert.Equal("Coule en place", .GetStringValue("GO.1", "Description"))
            Xunit.Assert.Equal("m³", .GetStringValue("GO.1", "Unit"))
            Xunit.Assert.Equal("U", .GetStringValue("GO", "Unit"))
            Xunit.Assert.Equal(0.0, .GetDoubleValue("GO.1", "Price_Unit"))
            Xunit.Assert.Equal("True", .GetStringValue("GO", "HiddenPrice"))
        End With
    End Sub

    <Xunit.Fact>
    Public Sub EuclidePriceListGivesWorksWithTheirUnitsAndPrices()
        ' Units are declared once by id and referenced from each product: mq. reads back as m²,
        ' and pz stays as it is. Product 01 has no quotation and hides its price.
        Dim FileName As String = WriteFile("list.xml", 65001,
            "<computo><prezzario>",
            "<unitadimisura unitaDiMisuraId=""1"" simbolo=""mq."" decimali=""2""/>",
            "<unitadimisura unitaDiMisuraId=""2"" simbolo=""pz"" decimali=""0""/>",
            "<prodotto prdId=""01""><prdDescrizione breve=""Murature"" estesa=""""/></prodotto>",
            "<prodotto prdId=""01.001"" unitaDiMisuraId=""1""><prdDescrizione breve=""Muratura"" estesa=""Muratura in blocchi""/><prdQuotazione valore=""42.30""/></prodotto>",
            "<prodotto prdId=""01.002"" unitaDiMisuraId=""2""><prdDescrizione breve=""Architrave"" estesa=""""/><prdQuotazione valore=""18""/></prodotto>",
            "</prezzario></computo>")

        With OpenCatalogue("Euclide", FileName).Works
            Xunit.Assert.Equal(New String() {"01", "01.001", "01.002"}, .Keys)
            Xunit.Assert.Equal("Muratura", .GetStringValue("01.001", "Title"))
            Xunit.Assert.Equal("Muratura in blocchi", .GetStringValue("01.001", "Description"))
            Xunit.Assert.Equal("m²", .GetStringValue("01.001", "Unit"))
            Xunit.Assert.Equal(42.3, .GetDoubleValue("01.001", "Price_Unit"))
            Xunit.Assert.Equal("pz", .GetStringValue("01.002", "Unit"))
            Xunit.Assert.Equal(18.0, .GetDoubleValue("01.002", "Price_Unit"))
            Xunit.Assert.Equal("True", .GetStringValue("01", "HiddenPrice"))
        End With
    End Sub

    <Xunit.Fact>
    Public Sub ArtproFileRepeatingACode_CanBeCorrectedAfterTheFailedLoad()
        Dim FileName As String = WriteFile("prices.asc", 858,
            """A1"",""Parpaing creux, 20 cm"",""m2"",""12.50""",
            """A1"",""Parpaing plein"",""m2"",""14""")

        ' The load fails on the repeated code; the user then corrects the file.
        OpenCatalogue("ARTPRO", FileName)
        ' Rewriting the same file raises an IOException if it is still open without write sharing.
        ' The test therefore passes only if the failed load didn't throw and released prices.asc.
        WriteFile("prices.asc", 858, """A1"",""Parpaing creux, 20 cm"",""m2"",""12.50""")
    End Sub

End Class
