''' <summary>
''' An OpenDocument spreadsheet (.ods) held in memory: a zip whose content.xml holds the sheets and
''' named cells and whose styles.xml holds the named styles. The other entries are kept as read.
''' </summary>
Public Class odsDocument
    Implements IDisposable

    Private Const MimeType As String = "application/vnd.oasis.opendocument.spreadsheet"

    Friend Content As System.Xml.XmlDocument
    Friend StylesXml As System.Xml.XmlDocument
    ''' <summary> Every sheet, row and cell change of this document is made under this lock, so
    ''' generators may fill different sheets from several threads. </summary>
    Friend ReadOnly Lock As New Object
    ''' <summary> Automatic cell styles made by a change, by the style changed and the change. </summary>
    Friend ReadOnly StyleCache As New Dictionary(Of String, String)
    Private mEntries As New List(Of KeyValuePair(Of String, Byte()))
    Private mWorkSheets As odsWorkSheets
    Private mStyles As odsStyles

    ''' <summary>
    ''' Starts a new document holding one empty sheet.
    ''' </summary>
    Public Sub Initialize()
        mEntries.Clear()
        Content = LoadXml(System.Text.Encoding.UTF8.GetBytes(
            "<office:document-content xmlns:office=""" & NsOffice & """ xmlns:style=""" & NsStyle & """ xmlns:text=""" & NsText &
            """ xmlns:table=""" & NsTable & """ xmlns:fo=""" & NsFo & """ office:version=""1.2"">" &
            "<office:automatic-styles><style:style style:name=""ta1"" style:family=""table"" style:master-page-name=""Default"">" &
            "<style:table-properties table:display=""true""/></style:style></office:automatic-styles>" &
            "<office:body><office:spreadsheet><table:table table:name=""Feuil1"" table:style-name=""ta1"">" &
            "<table:table-column/><table:table-row><table:table-cell/></table:table-row></table:table>" &
            "</office:spreadsheet></office:body></office:document-content>"))
        StylesXml = LoadXml(System.Text.Encoding.UTF8.GetBytes(
            "<office:document-styles xmlns:office=""" & NsOffice & """ xmlns:style=""" & NsStyle & """ xmlns:fo=""" & NsFo & """ office:version=""1.2"">" &
            "<office:styles><style:style style:name=""Default"" style:family=""table-cell""/></office:styles>" &
            "<office:master-styles><style:master-page style:name=""Default""/></office:master-styles></office:document-styles>"))
        mEntries.Add(New KeyValuePair(Of String, Byte())("META-INF/manifest.xml", System.Text.Encoding.UTF8.GetBytes(
            "<?xml version=""1.0"" encoding=""UTF-8""?><manifest:manifest xmlns:manifest=""urn:oasis:names:tc:opendocument:xmlns:manifest:1.0"" manifest:version=""1.2"">" &
            "<manifest:file-entry manifest:full-path=""/"" manifest:version=""1.2"" manifest:media-type=""" & MimeType & """/>" &
            "<manifest:file-entry manifest:full-path=""content.xml"" manifest:media-type=""text/xml""/>" &
            "<manifest:file-entry manifest:full-path=""styles.xml"" manifest:media-type=""text/xml""/></manifest:manifest>")))
        Reset()
    End Sub

    ''' <summary>
    ''' Reads the document FileName (a spreadsheet or a template) wholly into memory; the file is
    ''' closed on return.
    ''' </summary>
    Public Sub Initialize(ByVal FileName As String)
        mEntries.Clear()
        Content = Nothing
        StylesXml = Nothing
        Using Zip As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(New System.IO.MemoryStream(System.IO.File.ReadAllBytes(FileName)))
            For Each Entry As Ionic.Zip.ZipEntry In Zip.Entries
                If Entry.IsDirectory OrElse Entry.FileName = "mimetype" Then Continue For
                Using Data As New System.IO.MemoryStream
                    Entry.Extract(Data)
                    Select Case Entry.FileName
                        Case "content.xml" : Content = LoadXml(Data.ToArray)
                        Case "styles.xml" : StylesXml = LoadXml(Data.ToArray)
                        Case Else : mEntries.Add(New KeyValuePair(Of String, Byte())(Entry.FileName, Data.ToArray))
                    End Select
                End Using
            Next
        End Using
        If Content Is Nothing Then Throw New System.IO.InvalidDataException(FileName & ": content.xml")
        If StylesXml Is Nothing Then StylesXml = LoadXml(System.Text.Encoding.UTF8.GetBytes("<office:document-styles xmlns:office=""" & NsOffice & """ office:version=""1.2""/>"))
        Reset()
        ' Trailing empty rows repeated up to the sheet's end only carry formatting; they would make
        ' every row count reach the last row of the sheet.
        For Each Table As System.Xml.XmlElement In mWorkSheets.Tables
            Dim Rows As List(Of System.Xml.XmlElement) = RowElements(Table)
            If Rows.Count > 1 AndAlso GetRepeat(Rows(Rows.Count - 1), RowsRepeated) > 1 AndAlso Rows(Rows.Count - 1).InnerText.Length = 0 Then
                Dim Last As System.Xml.XmlElement = Rows(Rows.Count - 1)
                If Last.SelectNodes(".//@*[local-name()='value-type' or local-name()='formula']").Count = 0 Then Last.ParentNode.RemoveChild(Last)
            End If
        Next
    End Sub

    Private Sub Reset()
        StyleCache.Clear()
        mWorkSheets = New odsWorkSheets(Me)
        mStyles = New odsStyles(Me)
    End Sub

    Private Shared Function LoadXml(ByVal Data As Byte()) As System.Xml.XmlDocument
        Dim Doc As New System.Xml.XmlDocument
        Doc.PreserveWhitespace = True
        Using Stream As New System.IO.MemoryStream(Data)
            Doc.Load(Stream)
        End Using
        Return Doc
    End Function

    Private Shared Function SaveXml(ByVal Doc As System.Xml.XmlDocument) As Byte()
        Using Stream As New System.IO.MemoryStream
            Using Writer As System.Xml.XmlWriter = System.Xml.XmlWriter.Create(Stream, New System.Xml.XmlWriterSettings With {.Encoding = New System.Text.UTF8Encoding(False)})
                Doc.Save(Writer)
            End Using
            Return Stream.ToArray
        End Using
    End Function

    Public ReadOnly Property WorkSheets() As odsWorkSheets
        Get
            Return mWorkSheets
        End Get
    End Property

    ''' <summary> Named styles of the document (styles.xml). </summary>
    Public ReadOnly Property Styles() As odsStyles
        Get
            Return mStyles
        End Get
    End Property

    ''' <summary>
    ''' Writes the document to FileName: mimetype first and stored, then the sheets and styles, then
    ''' every other entry as it was read.
    ''' </summary>
    Public Sub SaveAs(ByVal FileName As String)
        SyncLock Lock
            For Each Table As System.Xml.XmlElement In mWorkSheets.Tables
                DeclareColumns(Table)
                BreakBeforeNextRows(Table)
            Next
            Using Zip As New Ionic.Zip.ZipFile
                Zip.EmitTimesInWindowsFormatWhenSaving = False
                Zip.EmitTimesInUnixFormatWhenSaving = False
                Zip.AddEntry("mimetype", System.Text.Encoding.ASCII.GetBytes(MimeType)).CompressionMethod = Ionic.Zip.CompressionMethod.None
                Zip.AddEntry("content.xml", SaveXml(Content))
                Zip.AddEntry("styles.xml", SaveXml(StylesXml))
                For Each Entry As KeyValuePair(Of String, Byte()) In mEntries
                    Zip.AddEntry(Entry.Key, Entry.Value)
                Next
                Zip.Save(FileName)
            End Using
        End SyncLock
    End Sub

    ''' <summary>
    ''' A sheet declares at least as many columns as its longest row holds cells.
    ''' </summary>
    Private Sub DeclareColumns(ByVal Table As System.Xml.XmlElement)
        Dim Needed As Integer = 1
        For Each Row As System.Xml.XmlElement In RowElements(Table)
            Needed = Math.Max(Needed, CountOf(CellElements(Row), ColumnsRepeated))
        Next
        Dim Columns As List(Of System.Xml.XmlElement) = ColumnElements(Table)
        Dim Missing As Integer = Needed - CountOf(Columns, ColumnsRepeated)
        If Missing <= 0 Then Exit Sub
        Dim Column As System.Xml.XmlElement = Content.CreateElement("table", "table-column", NsTable)
        SetRepeat(Column, ColumnsRepeated, Missing)
        If Columns.Count > 0 Then
            Columns(Columns.Count - 1).ParentNode.InsertAfter(Column, Columns(Columns.Count - 1))
        Else
            Dim First As System.Xml.XmlNode = Nothing
            For Each Node As System.Xml.XmlNode In Table.ChildNodes
                If IsElement(Node, NsTable, "table-row", "table-header-rows", "table-rows", "table-row-group") Then First = Node : Exit For
            Next
            Table.InsertBefore(Column, First)
        End If
    End Sub

    ''' <summary>
    ''' A page break after a row is also written as a break before the next row, the form
    ''' spreadsheet programs read.
    ''' </summary>
    Private Sub BreakBeforeNextRows(ByVal Table As System.Xml.XmlElement)
        Dim Rows As List(Of System.Xml.XmlElement) = RowElements(Table)
        For i As Integer = 0 To Rows.Count - 2
            Dim Style As System.Xml.XmlElement = FindStyle(AutomaticStyles(Content), "table-row", Rows(i).GetAttribute("style-name", NsTable))
            If GetStyleProperty(Style, "table-row-properties", NsFo, "break-after") <> "page" Then Continue For
            Dim NextRow As System.Xml.XmlElement = ElementAt(New List(Of System.Xml.XmlElement) From {Rows(i + 1)}, RowsRepeated, 0)
            Dim Made As String = Nothing
            Dim Key As String = NextRow.GetAttribute("style-name", NsTable) & vbTab & "break-before"
            If Not StyleCache.TryGetValue(Key, Made) Then
                Dim Before As System.Xml.XmlElement = NewAutomaticStyle(Content, "table-row", "ro", NextRow.GetAttribute("style-name", NsTable))
                StyleProperties(Before, "table-row-properties").SetAttribute("break-before", NsFo, "page")
                Made = Before.GetAttribute("name", NsStyle)
                StyleCache(Key) = Made
            End If
            NextRow.SetAttribute("style-name", NsTable, Made)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Content = Nothing
        StylesXml = Nothing
        mEntries.Clear()
        mWorkSheets = Nothing
        mStyles = Nothing
        GC.SuppressFinalize(Me)
    End Sub

End Class
