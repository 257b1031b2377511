''' <summary>
''' OpenDocument spreadsheets (odsDocument and its sheets, rows, cells, named cells and styles) and
''' PDF forms (PDFLibrary), used the way the exports, imports and generators use them.
''' </summary>
Public Class OdsPdfTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own folder under the temp path, because xUnit builds a new instance of
    ''' the class for each test. The "N" format writes the GUID as 32 hex digits with no hyphens.
    ''' </summary>
    Private ReadOnly Folder As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "OdsPdfTests_" & Guid.NewGuid.ToString("N"))

    Public Sub New()
        System.IO.Directory.CreateDirectory(Folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Removes the folder and everything the test wrote in it, recursively, once the test ends.
        System.IO.Directory.Delete(Folder, True)
    End Sub

    ''' <summary>
    ''' Does a round trip through a file. It saves Document as Name in Folder, disposes it, and
    ''' returns a new document read from that file. The caller must dispose the result, and Document
    ''' can't be used after the call.
    ''' </summary>
    Private Function Reopen(ByVal Document As ObvaNex.Library.odsDocument, ByVal Name As String) As ObvaNex.Library.odsDocument
        Dim FileName As String = System.IO.Path.Combine(Folder, Name)
        Document.SaveAs(FileName)
        Document.Dispose()
        Dim Result As New ObvaNex.Library.odsDocument
        Result.Initialize(FileName)
        Return Result
    End Function

    ''' <summary>
    ''' Cellule(row, column) takes one-based positions. On read, Row and Cellule take zero-based
    ''' indexes and CellulePosition takes a one-based column, so "Code", written at (1, 1), reads
    ''' back as Row(0).Cellule(0).
    ''' </summary>
    <Xunit.Fact>
    Public Sub Ods_TypedCellsWrittenByPositionReadBackByIndex()
        Dim Document As New ObvaNex.Library.odsDocument
        Document.Initialize()
        With Document.WorkSheets.WorkSheet(0)
            .Cellule(1, 1).SetValueString("Code")
            ' On read, the embedded line break and both spaces must come back unchanged.
            .Cellule(1, 3).SetValueString("Line 1" & vbCrLf & "Line  2")
            .Cellule(3, 1).SetValueFloat(2.5)
            .Cellule(3, 2).SetValueCurrency(12)
            ' A VB date literal is always month/day/year, whatever the current culture.
            .Cellule(3, 3).SetValueDate(#1/5/2024#)
        End With

        Dim FileName As String = System.IO.Path.Combine(Folder, "typed.ods")
        Document.SaveAs(FileName)
        ' An OpenDocument package starts with its mime type, stored uncompressed.
        Using Zip As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(FileName)
            Xunit.Assert.Equal("mimetype", Zip(0).FileName)
            Xunit.Assert.Equal(Ionic.Zip.CompressionMethod.None, Zip(0).CompressionMethod)
        End Using

        Using Read As New ObvaNex.Library.odsDocument
            Read.Initialize(FileName)
            Dim Sheet As ObvaNex.Library.odsWorkSheet = Read.WorkSheets.WorkSheet(0)
            ' Row 2 was never written, yet writing row 3 makes three rows. Row 2 then reads back
            ' with an empty-string first cell, not a missing one.
            Xunit.Assert.Equal(3, Sheet.Rows.Count)
            Xunit.Assert.Equal("Code", Sheet.Rows.Row(0).Cellules.Cellule(0).Value)
            Xunit.Assert.Equal("Line 1" & vbCrLf & "Line  2", Sheet.Rows.Row(0).Cellules.CellulePosition(3).Value)
            Xunit.Assert.Equal("", Sheet.Rows.Row(1).Cellules.Cellule(0).Value)
            Dim Data As ObvaNex.Library.odsCellules = Sheet.Rows.Row(2).Cellules
            Xunit.Assert.Equal(ObvaNex.Library.odsValueType.odsFloat, Data.Cellule(0).ValueType)
            ' Value is a string. Parsing it with InvariantCulture means the test expects a dot as
            ' the decimal separator on any machine.
            Xunit.Assert.Equal(2.5, Double.Parse(Data.Cellule(0).Value, System.Globalization.CultureInfo.InvariantCulture))
            Xunit.Assert.Equal(ObvaNex.Library.odsValueType.odsCurrency, Data.Cellule(1).ValueType)
            ' The currency value 12 comes back as "12", with no decimals added.
            Xunit.Assert.Equal("12", Data.Cellule(1).Value)
            Xunit.Assert.Equal(ObvaNex.Library.odsValueType.Date, Data.Cellule(2).ValueType)
            Xunit.Assert.Equal(#1/5/2024#, CDate(Data.Cellule(2).Value))
            ' An index past the last row gives Nothing rather than an exception.
            Xunit.Assert.Null(Sheet.Rows.Row(3))
        End Using
    End Sub

    ''' <summary>
    ''' A small template: sheet Modele whose row 2 is the element row, repeated three times, a named
    ''' cell on it and a named style "Title_1" (stored as Title_5f_1).
    ''' </summary>
    Private Function WriteTemplate() As String
        ' Declares the five ODF namespaces whose prefixes are used by both content.xml and
        ' styles.xml.
        Const Ns As String = "xmlns:office=""urn:oasis:names:tc:opendocument:xmlns:office:1.0"" xmlns:style=""urn:oasis:names:tc:opendocument:xmlns:style:1.0"" xmlns:text=""urn:oasis:names:tc:opendocument:xmlns:text:1.0"" xmlns:table=""urn:oasis:names:tc:opendocument:xmlns:table:1.0"" xmlns:fo=""urn:oasis:names:tc:opendocument:xmlns:xsl-fo-compatible:1.0"""
        Dim FileName As String = System.IO.Path.Combine(Folder, "template.ods")
        Using Zip As New Ionic.Zip.ZipFile
            ' This entry is added first and stored uncompressed, the same two rules the first test
            ' checks on a saved file.
            Zip.AddEntry("mimetype", "application/vnd.oasis.opendocument.spreadsheet").CompressionMethod = Ionic.Zip.CompressionMethod.None
            ' In sheet Modele, row 1 holds Header. Rows 2 to 4 are one row element repeated three
            ' times, with [Title] in a cell of style ce1. The last element pads the sheet with
            ' empty rows: 1 + 3 + 1048572 = 1048576. Title points at A3, inside the repeated
            ' group, and ElementStart at B3.
            Zip.AddEntry("content.xml", "<office:document-content " & Ns & "><office:automatic-styles>" &
                "<style:style style:name=""ce1"" style:family=""table-cell"" style:parent-style-name=""Default""><style:table-cell-properties fo:background-color=""#eeeeee""/></style:style>" &
                "</office:automatic-styles><office:body><office:spreadsheet>" &
                "<table:table table:name=""Modele""><table:table-column table:number-columns-repeated=""2""/>" &
                "<table:table-row><table:table-cell office:value-type=""string""><text:p>Header</text:p></table:table-cell></table:table-row>" &
                "<table:table-row table:number-rows-repeated=""3""><table:table-cell table:style-name=""ce1"" office:value-type=""string""><text:p>[Title]</text:p></table:table-cell><table:table-cell/></table:table-row>" &
                "<table:table-row table:number-rows-repeated=""1048572""><table:table-cell table:number-columns-repeated=""1024""/></table:table-row>" &
                "</table:table><table:named-expressions>" &
                "<table:named-range table:name=""Title"" table:base-cell-address=""$Modele.$A$3"" table:cell-range-address=""$Modele.$A$3""/>" &
                "<table:named-range table:name=""ElementStart"" table:base-cell-address=""$Modele.$B$3"" table:cell-range-address=""$Modele.$B$3:.$B$3""/>" &
                "</table:named-expressions></office:spreadsheet></office:body></office:document-content>")
            ' The named style is stored under its encoded name, while CelluleStyles finds it by
            ' its display name Title_1.
            Zip.AddEntry("styles.xml", "<office:document-styles " & Ns & "><office:styles>" &
                "<style:style style:name=""Default"" style:family=""table-cell""/>" &
                "<style:style style:name=""Title_5f_1"" style:display-name=""Title_1"" style:family=""table-cell"" style:parent-style-name=""Default""/>" &
                "</office:styles></office:document-styles>")
            Zip.Save(FileName)
        End Using
        Return FileName
    End Function

    <Xunit.Fact>
    Public Sub OdsTemplate_NamedCellFilledStyledAndSaved()
        Dim Document As New ObvaNex.Library.odsDocument
        Document.Initialize(WriteTemplate())
        Dim Names As ObvaNex.Library.odsNamedCellules = Document.WorkSheets.NamedCellules
        ' Keys come back in the order of the named-range elements. An unknown name gives Nothing
        ' rather than an exception.
        Xunit.Assert.Equal(New String() {"Title", "ElementStart"}, Names.Keys)
        Xunit.Assert.Null(Names.NamedCellule("Missing"))

        ' Renaming the sheet keeps the named cells on it, as the template conversion needs.
        Document.WorkSheets.WorkSheet("Modele").Name = "Template"
        ' After the sheet rename, the address reports the new sheet name. Positions are one-based,
        ' so A3 gives row 3, column 1.
        Dim Address As ObvaNex.Library.odsAddress = Names.NamedCellule("Title")
        Xunit.Assert.Equal("Template", Address.WorkSheet)
        Xunit.Assert.Equal(3, Address.StartRow)
        Xunit.Assert.Equal(1, Address.StartColumn)
        ' Renaming a named cell keeps its address; the reopened document finds it under the new
        ' name at row 3.
        Names.NamedCellule("ElementStart").Name = "Project_Batch_ElementStart"

        ' Looks the sheet up through the address, which now names Template.
        Dim Sheet As ObvaNex.Library.odsWorkSheet = Document.WorkSheets.WorkSheet(Address.WorkSheet)
        ' The empty rows repeated to the sheet's end are not rows of the template.
        Xunit.Assert.Equal(4, Sheet.Rows.Count)
        ' Row 3 is the middle copy of the repeated row element. Writing to it must leave rows 2
        ' and 4 with their template text, as the reopened file shows.
        Dim Cell As ObvaNex.Library.odsCellule = Sheet.Cellule(Address.StartRow, Address.StartColumn)
        Cell.SetValueString("Walls")
        ' The style is fetched by its display name and set as the cell's parent style.
        Cell.ChangeParentStyle(Document.Styles.CelluleStyles("Title_1"))
        ' Renaming a style changes its lookup key at once: the old name gives Nothing, and the new
        ' one is still found after saving.
        Document.Styles.CelluleStyles("Title_1").Name = "Title_2"
        Xunit.Assert.Null(Document.Styles.CelluleStyles("Title_1"))

        Using Read As ObvaNex.Library.odsDocument = Reopen(Document, "filled.ods")
            Dim Rows As ObvaNex.Library.odsRows = Read.WorkSheets.WorkSheet("Template").Rows
            ' There are still four rows after the save, so splitting the repeated group adds no
            ' rows and the padding rows stay out of the count.
            Xunit.Assert.Equal(4, Rows.Count)
            Xunit.Assert.Equal("Walls", Rows.RowPosition(3).Cellules.CellulePosition(1).Value)
            ' The repeated rows around the filled one keep their template text.
            Xunit.Assert.Equal("[Title]", Rows.RowPosition(2).Cellules.CellulePosition(1).Value)
            Xunit.Assert.Equal("[Title]", Rows.RowPosition(4).Cellules.CellulePosition(1).Value)
            Xunit.Assert.Equal(3, Read.WorkSheets.NamedCellules.NamedCellule("Project_Batch_ElementStart").StartRow)
            Xunit.Assert.NotNull(Read.Styles.CelluleStyles("Title_2"))
        End Using
    End Sub

    <Xunit.Fact>
    Public Sub OdsTemplate_ElementRowsCopiedAfterTheTemplateRowThenItRemoved()
        Dim Document As New ObvaNex.Library.odsDocument
        Document.Initialize(WriteTemplate())
        Dim Template As ObvaNex.Library.odsWorkSheet = Document.WorkSheets.WorkSheet("Modele")
        ' The new sheet starts with Modele's rows, since Result reads back Header and the template
        ' text. The saved file then holds both sheets.
        Dim Result As ObvaNex.Library.odsWorkSheet = Document.WorkSheets.Add("Result", Template, Nothing, Template)
        ' A hidden sheet is kept in the file and reads back hidden.
        Template.Visible = False

        ' As the vertical generation does: each element is a copy of the start row put after the
        ' last one written, and the start row goes at the end.
        Dim StartRow As ObvaNex.Library.odsRow = Result.Rows.RowPosition(2)
        ' Trace: Result starts as Header, T, T, T. A is inserted after StartRow and B after A,
        ' giving Header, StartRow, A, B, T, T. Removing StartRow leaves Header, A, B, T, T, so B
        ' ends at position 3.
        Dim InRow As ObvaNex.Library.odsRow = StartRow
        For Each Title As String In New String() {"A", "B"}
            InRow = Result.Rows.Add(InRow, , StartRow)
            InRow.Cellules.CellulePosition(1).SetValueString(Title)
        Next
        Result.Rows.Remove(StartRow, -1)
        ' Row takes a zero-based index, so Count - 1 is the last row, the final template copy.
        Result.Rows.Row(Result.Rows.Count - 1).PageBreakAfter = True
        Xunit.Assert.Equal(3, InRow.GetPosition)
        ' RowPosition(2) is A, and its GetRow(1) is the row after it, B, which is the same row as
        ' InRow.
        Xunit.Assert.Equal(InRow.GetIndex, Result.Rows.RowPosition(2).GetRow(1).GetIndex)

        Using Read As ObvaNex.Library.odsDocument = Reopen(Document, "result.ods")
            Xunit.Assert.Equal(2, Read.WorkSheets.Count)
            Xunit.Assert.False(Read.WorkSheets.WorkSheet("Modele").Visible)
            Dim Rows As ObvaNex.Library.odsRows = Read.WorkSheets.WorkSheet("Result").Rows
            Dim Texts As New List(Of String)
            For Each Row As ObvaNex.Library.odsRow In Rows.ToArray
                Texts.Add(Row.Cellules.Cellule(0).Value)
            Next
            Xunit.Assert.Equal(New String() {"Header", "A", "B", "[Title]", "[Title]"}, Texts.ToArray)
            Xunit.Assert.True(Rows.Row(Rows.Count - 1).PageBreakAfter)
            ' Row(1) is A; only the last row carries the page break after saving.
            Xunit.Assert.False(Rows.Row(1).PageBreakAfter)
        End Using
    End Sub

    ''' <summary>
    ''' A one-page PDF form: text field "Name", check box "Agree" (state Yes), radio group "Choice"
    ''' (states A and B) in a parent field "Group", and list "Color"; written as form.pdf in Folder.
    ''' </summary>
    Friend Shared Function WriteForm(ByVal Folder As String) As String
        ' Builds the form with PdfSharp directly, so the library under test reads a file it didn't
        ' write itself.
        Dim Pdf As New PdfSharp.Pdf.PdfDocument
        Dim Page As PdfSharp.Pdf.PdfPage = Pdf.AddPage
        Dim Annotations As New PdfSharp.Pdf.PdfArray(Pdf)
        Page.Elements("/Annots") = Annotations
        Dim Fields As New PdfSharp.Pdf.PdfArray(Pdf)
        Dim Form As New PdfSharp.Pdf.PdfDictionary(Pdf)
        Form.Elements("/Fields") = Fields
        ' Sets the default appearance for fields: font resource Helv, size 0 (auto size in PDF
        ' forms) and gray level 0, which is black. The filled value is later drawn in this font.
        Form.Elements("/DA") = New PdfSharp.Pdf.PdfString("/Helv 0 Tf 0 g")
        Pdf.Internals.Catalog.Elements("/AcroForm") = Form

        ' Every widget gets the same rectangle, 50,700 to 250,720, a 200 by 20 box. When States is
        ' given, the normal appearance /N gets one empty stream per state name. Each widget is
        ' registered as an indirect object and listed in the page's /Annots.
        Dim NewWidget = Function(Parent As PdfSharp.Pdf.PdfDictionary, States As String()) As PdfSharp.Pdf.PdfDictionary
                            Dim Widget As New PdfSharp.Pdf.PdfDictionary(Pdf)
                            Widget.Elements.SetName("/Type", "/Annot")
                            Widget.Elements.SetName("/Subtype", "/Widget")
                            Widget.Elements("/Rect") = New PdfSharp.Pdf.PdfArray(Pdf, New PdfSharp.Pdf.PdfReal(50), New PdfSharp.Pdf.PdfReal(700), New PdfSharp.Pdf.PdfReal(250), New PdfSharp.Pdf.PdfReal(720))
                            If States IsNot Nothing Then
                                Dim Normal As New PdfSharp.Pdf.PdfDictionary(Pdf)
                                For Each State As String In States
                                    Dim Look As New PdfSharp.Pdf.PdfDictionary(Pdf)
                                    Look.CreateStream(New Byte() {})
                                    ' Registered as an indirect object so that its reference can
                                    ' be stored in /N.
                                    Pdf.Internals.AddObject(Look)
                                    Normal.Elements("/" & State) = Look.Reference
                                Next
                                Dim Appearance As New PdfSharp.Pdf.PdfDictionary(Pdf)
                                Appearance.Elements("/N") = Normal
                                Widget.Elements("/AP") = Appearance
                            End If
                            If Parent IsNot Nothing Then Widget.Elements("/Parent") = Parent.Reference
                            Pdf.Internals.AddObject(Widget)
                            Annotations.Elements.Add(Widget.Reference)
                            Return Widget
                        End Function

        Dim Name As PdfSharp.Pdf.PdfDictionary = NewWidget(Nothing, Nothing)
        Name.Elements.SetName("/FT", "/Tx")
        Name.Elements("/T") = New PdfSharp.Pdf.PdfString("Name")
        Fields.Elements.Add(Name.Reference)

        ' Yes is the on state and Off isn't counted, so this check box reports one sub-item, whose
        ' name is the value that turns it on.
        Dim Agree As PdfSharp.Pdf.PdfDictionary = NewWidget(Nothing, New String() {"Yes", "Off"})
        Agree.Elements.SetName("/FT", "/Btn")
        Agree.Elements("/T") = New PdfSharp.Pdf.PdfString("Agree")
        Fields.Elements.Add(Agree.Reference)

        ' Group is a field with no type, only a partial name and kids. Its child's full name is
        ' therefore Group.Choice, the partial names joined by a dot.
        Dim Group As New PdfSharp.Pdf.PdfDictionary(Pdf)
        Group.Elements("/T") = New PdfSharp.Pdf.PdfString("Group")
        Pdf.Internals.AddObject(Group)
        Dim Choice As New PdfSharp.Pdf.PdfDictionary(Pdf)
        Choice.Elements("/T") = New PdfSharp.Pdf.PdfString("Choice")
        Choice.Elements.SetName("/FT", "/Btn")
        ' Bit 16 of the field flags, 1 << 15 = 32768, marks this button field as a radio group.
        Choice.Elements.SetInteger("/Ff", 1 << 15)
        Choice.Elements("/Parent") = Group
        Pdf.Internals.AddObject(Choice)
        ' The two kid widgets, with on states A and B, give the radio group its two sub-items in
        ' that order.
        Choice.Elements("/Kids") = New PdfSharp.Pdf.PdfArray(Pdf, NewWidget(Choice, New String() {"A", "Off"}).Reference, NewWidget(Choice, New String() {"B", "Off"}).Reference)
        Group.Elements("/Kids") = New PdfSharp.Pdf.PdfArray(Pdf, Choice.Reference)
        ' Only Group goes into /Fields; Choice is reached through its /Kids.
        Fields.Elements.Add(Group.Reference)

        Dim Color As PdfSharp.Pdf.PdfDictionary = NewWidget(Nothing, Nothing)
        Color.Elements.SetName("/FT", "/Ch")
        Color.Elements("/T") = New PdfSharp.Pdf.PdfString("Color")
        ' The first option is a bare string. The second is a pair: export value G and display text
        ' Green. The library reports the export value as the sub-item name.
        Color.Elements("/Opt") = New PdfSharp.Pdf.PdfArray(Pdf, New PdfSharp.Pdf.PdfString("Red"), New PdfSharp.Pdf.PdfArray(Pdf, New PdfSharp.Pdf.PdfString("G"), New PdfSharp.Pdf.PdfString("Green")))
        Fields.Elements.Add(Color.Reference)

        Dim FileName As String = System.IO.Path.Combine(Folder, "form.pdf")
        Pdf.Save(FileName)
        Return FileName
    End Function

    <Xunit.Fact>
    Public Sub Pdf_FormFieldsListedFilledAndSaved()
        Dim Source As String = WriteForm(Folder)
        Dim Filled As String = System.IO.Path.Combine(Folder, "filled.pdf")
        Using Pdf As ObvaNex.Library.PDFLibrary = ObvaNex.Library.PDFLibrary.GetPDFLibrary(Source)
            ' Fields are numbered from 1. For each one, its title, type code and sub-item count
            ' are listed together.
            Xunit.Assert.Equal(4, Pdf.FormFieldCount)
            Dim Listed As New List(Of String)
            For i As Integer = 1 To Pdf.FormFieldCount
                Listed.Add(Pdf.GetFormFieldTitle(i) & ":" & Pdf.GetFormFieldType(i) & ":" & Pdf.GetFormFieldSubCount(i))
            Next
            ' The type codes read back are 1, 3, 4 and 5 for the text field, check box, radio
            ' group and list.
            Xunit.Assert.Equal(New String() {"Name:1:0", "Agree:3:1", "Group.Choice:4:2", "Color:5:2"}, Listed.ToArray)
            Xunit.Assert.Equal("B", Pdf.GetFormFieldSubName(3, 2))
            Xunit.Assert.Equal("G", Pdf.GetFormFieldSubName(4, 2))
            ' The partial name Choice doesn't match the full title Group.Choice, so the lookup
            ' gives 0. Field numbers start at 1, so 0 is the not-found result.
            Xunit.Assert.Equal(0, Pdf.FindFormFieldByTitle("Choice"))
            ' The form has no XFA part, and the lookup by name gives 0.
            Xunit.Assert.Equal(0, Pdf.GetXFAFormFieldNameIndexOf("Name"))
            Xunit.Assert.Equal(1, Pdf.GetFormFieldPage(3))
            ' A widget at y 700 to 720 on a page 842 points high stands 122 points from its top.
            Xunit.Assert.Equal(122, Pdf.GetFormFieldBound(1, 1), 3)
            ' The second bound is the width, 250 - 50 = 200 points.
            Xunit.Assert.Equal(200, Pdf.GetFormFieldBound(1, 2), 3)

            ' The value contains accented letters and parentheses, and both need escaping in the
            ' drawn appearance.
            Xunit.Assert.True(Pdf.SetFormFieldValue(Pdf.FindFormFieldByTitle("Name"), "Dupont (été)"))
            ' The check box is set with the name of its only sub-item, its on state Yes.
            Xunit.Assert.True(Pdf.SetFormFieldValue(2, Pdf.GetFormFieldSubName(2, 1)))
            Xunit.Assert.Equal(2, Pdf.FindFormFieldSubByName(3, "B"))
            Xunit.Assert.True(Pdf.SetFormFieldValue(3, "B"))
            ' C isn't a state of the radio group, so the call returns False.
            Xunit.Assert.False(Pdf.SetFormFieldValue(3, "C"))
            ' Hides the list; the reopened file reports it as not visible.
            Pdf.SetFormFieldVisible(4, 0)
            ' SaveToFile gives 1 on success and 0 on failure, as the save into a folder that
            ' doesn't exist shows below.
            Xunit.Assert.Equal(1, Pdf.SaveToFile(Filled))
        End Using

        Using Pdf As ObvaNex.Library.PDFLibrary = ObvaNex.Library.PDFLibrary.GetPDFLibrary(Filled)
            Xunit.Assert.Equal("Dupont (été)", Pdf.GetFormFieldValue(1))
            Xunit.Assert.Equal("Yes", Pdf.GetFormFieldValue(2))
            Xunit.Assert.Equal("B", Pdf.GetFormFieldValue(3))
            Xunit.Assert.True(Pdf.GetFormFieldVisible(1))
            Xunit.Assert.False(Pdf.GetFormFieldVisible(4))
            Xunit.Assert.Equal(0, Pdf.SaveToFile(System.IO.Path.Combine(Folder, "missing", "out.pdf")))
            ' After the failed save, an ExceptionPDF built from the library carries a non-empty
            ' message.
            Xunit.Assert.NotEqual("", New ObvaNex.Library.ExceptionPDF(Pdf).Message)
        End Using
        ' The value is drawn in the widget's appearance, in the form's font, as a PDF string.
        Using Raw As PdfSharp.Pdf.PdfDocument = PdfSharp.Pdf.IO.PdfReader.Open(Filled, PdfSharp.Pdf.IO.PdfDocumentOpenMode.Import)
            ' Field 0 of /Fields is Name. Its /N entry is a single stream, not a dictionary of
            ' states.
            Dim Look As PdfSharp.Pdf.PdfDictionary = Raw.AcroForm.Elements.GetArray("/Fields").Elements.GetDictionary(0).Elements.GetDictionary("/AP").Elements.GetDictionary("/N")
            ' UnfilteredValue is the decoded stream. ASCII is enough here because the PDF string
            ' escapes its non-ASCII bytes.
            Dim Drawn As String = System.Text.Encoding.ASCII.GetString(Look.Stream.UnfilteredValue)
            Xunit.Assert.Contains("/Helv ", Drawn)
            ' Parentheses are escaped with backslashes, and é, byte 0xE9, is written as the octal
            ' escape \351.
            Xunit.Assert.Contains("(Dupont \(\351t\351\)) Tj", Drawn)
        End Using
    End Sub

End Class
