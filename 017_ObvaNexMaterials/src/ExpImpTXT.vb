' Exports the works table of a Materials_Class to a delimited text file and imports such a file
' back into it, each behind a frmImportTXT parameter dialog and a Progress dialog that is given a
' BackgroundWorker. Export writes an optional header from GetEntete, then one line per row (every
' key, or only the selected ones), quoting text through DelimitedValue. Import reads the first
' record. If it equals the table's own tab-separated header, columns are mapped by name without
' any dialog; otherwise the user picks the format and a column mapping (Affectations).
' ImpWork_DoWork then reads logical records with ReadRow, turns each into a WorkDefinition through
' ExtractValues, and adds them in batches on separate threads. Nearly all state (materials, file
' name, separator, delimiter, reader, mapping) sits in Shared fields, so the constructor must run
' before Export or Import, and every instance sees the same values.
Imports System.IO
Imports ObvaNex.Library
Imports ObvaNex.Library.Generals
Imports ObvaNex.Library.Translation
Imports GeneralsMat = ObvaNex.Materials.GeneralsMat

''' <summary>
''' Manage Saving and Loading Files TXT
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Friend Class ExpImpTXT
    Implements IDisposable
    Private Shared IsFolder As Boolean

#Region " Constructor / Destructor "
    ''' <summary>
    ''' Instanciate Import/Export TXT File
    ''' </summary>
    ''' <param name="mMaterials">Object Base Materials</param>
    ''' <param name="mFileName">Path and Name File for Export/Import</param>
    Public Sub New(ByRef mMaterials As Materials_Class, ByVal mFileName As String)
        ' Both arguments go into Shared fields, so a second instance overwrites the Materials and
        ' FileName of the first.
        If mMaterials Is Nothing Then Throw New ExceptionTranslated(Message.ParamEmpty, "Materials_Class")
        If Len(mFileName) = 0 Then Throw New ExceptionTranslated(Message.ParamEmpty, "FileName")
        Materials = mMaterials
        FileName = mFileName
    End Sub
    ''' <summary>
    ''' Dispose Objects for instance
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose
        ' Releases the dialog, the reader and the mapping. Because these fields are Shared,
        ' clearing them here also clears them for any other live instance.
        If Not fParameters Is Nothing Then
            fParameters.Close()
            fParameters.Dispose()
            fParameters = Nothing
        End If
        KeysAffectations = Nothing
        Header = Nothing
        Example = Nothing
        If Not Affectations Is Nothing Then
            Affectations.Clear()
            Materials = Nothing
        End If
        If Not mImpCode Is Nothing Then
            mImpCode.Clear()
            mImpCode = Nothing
        End If
        If Not iFile Is Nothing Then
            iFile.Close()
            iFile.Dispose()
            iFile = Nothing
        End If
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#Region " Export "
    Private mImpCode As List(Of System.Threading.Thread) = New List(Of System.Threading.Thread)
    ''' <summary>
    ''' Shared and Public so that the nested ThreadImpTXT, which has no reference to this instance,
    ''' can reach Works.sData when it adds rows.
    ''' </summary>
    Public Shared Materials As Materials_Class = Nothing
    Private Shared FileName As String = ""
    ''' <summary>
    ''' Starts at 0. ImpWork_DoWork keeps it only if a VAT with that code exists; otherwise it takes
    ''' the first VAT's code, and Rate always follows the chosen entry.
    ''' </summary>
    Private Shared CodeVAT As Integer = 0
    Private Shared Rate As Double = 0
    ''' <summary>
    ''' The dialog is kept after ShowDialog returns because the export worker later reads the code
    ''' page and FirstColumnIsHeader from it.
    ''' </summary>
    Public Shared fParameters As frmImportTXT = Nothing
    Private Shared Header As String() = Nothing
    Private Shared Example As String() = Nothing
    ''' <summary>
    ''' Maps a target column name to the zero-based position of its field in a split record.
    ''' ExtractValues needs a "Code" or a "Reference" entry.
    ''' </summary>
    Private Shared Affectations As New SortedDictionary(Of String, Integer)
    ''' <summary>
    ''' Array copy of the Affectations keys, filled at the end of Import's setup and walked by
    ''' ExtractValues for each record.
    ''' </summary>
    Private Shared KeysAffectations() As String
    ''' <summary>
    ''' Empty means no quoting. ReadRow then treats every physical line as one record, and
    ''' NetStringValue skips un-doubling.
    ''' </summary>
    Private Shared DelimitationTXT As String = ""
    Private Shared SeparatorColumn As String = ""
    ''' <summary>
    ''' Get Entete
    ''' </summary>
    ''' <param name="sData">Base Contains Data</param>
    Private Shared Function GetEntete(ByRef sData As ITable1) As String
        ' Joins every column name with SeparatorColumn and then drops the last character, which is
        ' the trailing separator when that separator is one character, such as a tab. Example:
        ' columns Code and Unit give "Code<tab>Unit<tab>", then "Code<tab>Unit". Import compares
        ' this text with a file's first record to recognise files in its own format.
        Dim Line As New System.Text.StringBuilder
        For Column As Integer = 0 To sData.Columns.Count - 1
            Line.Append(sData.Columns.Item(Column).Name & SeparatorColumn)
        Next
        Line.Remove(Line.Length - 1, 1)
        Return Line.ToString
    End Function

    ''' <summary>
    ''' A new worker is created on each Export. WithEvents attaches ExpWork_DoWork to it.
    ''' </summary>
    Private WithEvents ExpWork As System.ComponentModel.BackgroundWorker
    ''' <summary>
    ''' Load Parameters default for export
    ''' and Show Dialogue to User
    ''' </summary>
    ''' <param name="SelectionOnly">boolean define if selection only is made</param>
    Public Sub Export(ByVal SelectionOnly As Boolean)
        ' Initialize gets False here and True in Import, which selects the dialog's export or
        ' import mode.
        fParameters = New frmImportTXT
        fParameters.Initialize(FileName, False)
        ' Cancelling throws OpCanceled before any file is opened.
        If fParameters.ShowDialog() = Windows.Forms.DialogResult.Cancel Then Throw New ExceptionTranslated(Message.OpCanceled)
        DelimitationTXT = fParameters.GetDelimitation()
        SeparatorColumn = fParameters.GetSeparator()

        ' The worker is handed to the Progress dialog. Any result other than OK becomes an
        ' exception below.
        Using Report As New Progress(GeneralsMat.Translator.Translate(Message.WritingData), True, True, Materials.Plugin.MultiThread, True)
            ' ExpWork_DoWork exports only the selected rows whenever Selections is non-empty.
            ' Clearing the selection here is therefore what makes a full export write every row.
            If Not SelectionOnly Then
                If Not Materials.Works.Selections Is Nothing AndAlso _
                    Materials.Works.Selections.Count <> 0 Then
                    Materials.Works.Selections.DeSelectAll()
                End If
            End If
            ExpWork = New System.ComponentModel.BackgroundWorker
            Report.Add(ExpWork, GeneralsMat.Translator.Translate(Message.Recording))

            ' A worker error is rethrown as is; any other non-OK result is reported as a
            ' cancellation.
            If Not Report.ShowDialog() = Windows.Forms.DialogResult.OK Then
                If Not Report.Response Is Nothing AndAlso Not Report.Response.Error Is Nothing Then
                    Throw Report.Response.Error
                Else
                    Throw New ExceptionTranslated(Message.OpCanceled)
                End If
            End If
        End Using
    End Sub
    ''' <summary>
    '''  Write File TXT
    ''' </summary>
    Private Sub ExpWork_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles ExpWork.DoWork
        Dim Sw As StreamWriter = Nothing
        Try
            Dim sData As ITable1 = Nothing
            Dim Keys() As String = Nothing
            Dim Line As New System.Text.StringBuilder
            Using FieldRichText As New RichTextBoxDraw
                ' False truncates an existing file. The encoding comes from the code page chosen
                ' in the dialog.
                Sw = New StreamWriter(FileName, False, System.Text.Encoding.GetEncoding(fParameters.GetCodePage()))
                sData = Materials.Works.sData
                Keys = Materials.Works.Keys
                ' The header is written before the key check, so an empty table leaves a file
                ' holding only the header when NoData is thrown.
                If fParameters.FirstColumnIsHeader Then Sw.WriteLine(GetEntete(sData))
                If Keys Is Nothing OrElse Keys.Length = 0 Then
                    Throw New ExceptionTranslated(Message.NoData)
                End If

                ' With no selection, every key in Keys is exported. Otherwise only keys found in
                ' Selections are exported, still in Keys order.
                If Materials.Works.Selections Is Nothing _
                OrElse Materials.Works.Selections.Count = 0 Then
                    For i As Integer = 0 To Keys.Length - 1
                        ' All-rows branch: a field whose value is Nothing, or that the row
                        ' lacks, is left empty, so each value stays under its header.
                        Using Row As Row = sData.Rows(Keys(i))
                            Line = New System.Text.StringBuilder
                            Dim RowsKeys() As String = sData.Columns.Keys ' in the order of the header (GetEntete)
                            For j As Integer = 0 To RowsKeys.Length - 1
                                If Row.ContainsKey(RowsKeys(j)) AndAlso Not Row.Item(RowsKeys(j)) Is Nothing Then
                                    Select Case RowsKeys(j)
                                        Case "Description", "BuildingContract_Description"
                                            ' Description columns hold RTF. Loading them into the
                                            ' RichTextBoxDraw and reading Text gives plain text.
                                            ' Invalid RTF is taken as plain text, and if that also
                                            ' fails the field is written empty.
                                            Try : FieldRichText.Rtf = Row.Item(RowsKeys(j)).ToString
                                            Catch ex As Exception
                                                Try : FieldRichText.Text = Row.Item(RowsKeys(j)).ToString
                                                Catch ex2 As Exception : FieldRichText.Text = "" : End Try
                                            End Try
                                            ' Tabs become three spaces so that a tab separator
                                            ' cannot split the description into extra columns on
                                            ' re-import.
                                            Line.Append(DelimitedValue(CType(FieldRichText.Text, String).Replace(vbTab, "   ")))
                                        Case Else
                                            ' Every other column is formatted by its declared
                                            ' type, which is looked up by name through IndexOf.
                                            Select Case sData.Columns.Item(sData.Columns.IndexOf(RowsKeys(j))).Type
                                                Case ColumnTypeDefinition.Double
                                                    ' In this branch doubles use ToString, so the
                                                    ' decimal mark follows the current culture; "1,5"
                                                    ' stays "1,5", unlike in the selection branch.
                                                    Line.Append(Row.Item(RowsKeys(j)).ToString)
                                                Case ColumnTypeDefinition.Integer
                                                    Line.Append(Row.Item(RowsKeys(j)).ToString)
                                                Case ColumnTypeDefinition.Boolean
                                                    ' CType of a Boolean to Integer gives -1 for True
                                                    ' and 0 for False, so these columns hold -1 or 0.
                                                    Line.Append(CType(Row.Item(RowsKeys(j)), Integer))
                                                Case ColumnTypeDefinition.DateTime
                                                    ' Dates are converted to local time and then
                                                    ' appended with the current culture's default
                                                    ' format.
                                                    Line.Append(CType(Row.Item(RowsKeys(j)), Date).ToLocalTime)
                                                Case Else
                                                    Line.Append(DelimitedValue(Row.Item(RowsKeys(j)).ToString))
                                            End Select
                                    End Select
                                End If
                                ' A separator follows every field, even a skipped one, so column
                                ' positions always match the header.
                                Line.Append(SeparatorColumn)
                            Next
                            ' Removes the trailing separator by its full length. With a tab and
                            ' fields a, b, c, "a<tab>b<tab>c<tab>" becomes "a<tab>b<tab>c".
                            If SeparatorColumn.Length > 0 Then Line.Remove(Line.Length - SeparatorColumn.Length, SeparatorColumn.Length)
                            Sw.WriteLine(Line.ToString)
                            ' Percent of keys done. Example: i = 50 of 200 keys reports 25. The
                            ' last row reports (n-1)/n, never 100.
                            ExpWork.ReportProgress(CInt((i / Keys.Length) * 100))
                            ' Cancellation is checked after each written row. Exit For still
                            ' reaches Sw.Close below, so the rows written so far are flushed to
                            ' the file.
                            If ExpWork.CancellationPending Then
                                e.Cancel = True
                                Exit For
                            End If
                        End Using
                    Next
                Else
                    ' Selection Group
                    For i As Integer = 0 To Keys.Length - 1
                        ' Unselected keys are skipped, but progress and cancellation are still
                        ' checked for every key.
                        If Materials.Works.Selections.ContainsKey(Keys(i)) Then
                            ' Selection branch: as above, a field whose value is Nothing, or
                            ' that the row lacks, is left empty. Tabs inside descriptions become
                            ' three spaces, and commas in doubles become dots.
                            Using Row As Row = sData.Rows(Keys(i))
                                Line = New System.Text.StringBuilder
                                Dim RowsKeys() As String = sData.Columns.Keys
                                For j As Integer = 0 To RowsKeys.Length - 1
                                    If Not Row.ContainsKey(RowsKeys(j)) OrElse Row.Item(RowsKeys(j)) Is Nothing Then Line.Append(SeparatorColumn) : Continue For
                                    Select Case RowsKeys(j)
                                        Case "Description", "BuildingContract_Description"
                                            Try : FieldRichText.Rtf = Row.Item(RowsKeys(j)).ToString
                                            Catch ex As Exception
                                                Try : FieldRichText.Text = Row.Item(RowsKeys(j)).ToString
                                                Catch ex2 As Exception : FieldRichText.Text = "" : End Try
                                            End Try
                                            Line.Append(DelimitedValue(CType(FieldRichText.Text, String).Replace(vbTab, "   ")))
                                        Case Else
                                            Select Case sData.Columns.Item(sData.Columns.IndexOf(RowsKeys(j))).Type
                                                Case ColumnTypeDefinition.Double
                                                    Line.Append(Replace(Row.Item(RowsKeys(j)).ToString, ",", "."))
                                                Case ColumnTypeDefinition.Integer
                                                    Line.Append(Row.Item(RowsKeys(j)).ToString)
                                                Case ColumnTypeDefinition.Boolean
                                                    Line.Append(CType(Row.Item(RowsKeys(j)), Integer))
                                                Case ColumnTypeDefinition.DateTime
                                                    Line.Append(CType(Row.Item(RowsKeys(j)), Date).ToLocalTime)
                                                Case Else
                                                    Line.Append(DelimitedValue(Row.Item(RowsKeys(j)).ToString))
                                            End Select
                                    End Select
                                    Line.Append(SeparatorColumn)
                                Next
                                If SeparatorColumn.Length > 0 Then Line.Remove(Line.Length - SeparatorColumn.Length, SeparatorColumn.Length)
                                Sw.WriteLine(Line.ToString)
                            End Using
                        End If
                        ExpWork.ReportProgress(CInt((i / Keys.Length) * 100))
                        If ExpWork.CancellationPending Then
                            e.Cancel = True
                            Exit For
                        End If
                    Next
                End If
                ' Closed inside the Using so the writer is flushed both at the normal end and
                ' after a cancellation Exit For.
                Sw.Close()
                Sw.Dispose()
                Sw = Nothing
            End Using
        Catch ex As Exception
            ' The exception is rethrown so the worker ends in error; Export rethrows
            ' Report.Response.Error whenever it is set.
            e.Cancel = True
            Throw ex
        End Try
    End Sub
#End Region

#Region " Import "
    ''' <summary>
    ''' Reader shared by Import, ReadRow and ImpWork_DoWork. They rely on reading in that order, one
    ''' after another, from the same position.
    ''' </summary>
    Private Shared iFile As StreamReader = Nothing
    ''' <summary>
    ''' Count is the file length in bytes. Position adds the characters of each record without its
    ''' line breaks. Their ratio is only an estimate of the progress percent.
    ''' </summary>
    Private Shared Count As Long = 0
    Private Shared Position As Long = 0
    ''' <summary>
    ''' The last logical record read by ReadRow. Import splits it for Header and Example, and
    ''' ExtractValues parses it.
    ''' </summary>
    Private Shared PartTextInFile As String = ""

    ''' <summary>
    ''' One batch of parsed works. StartImport adds them to Materials.Works.sData on its own thread,
    ''' and several batches can be running at the same time.
    ''' </summary>
    Private Class ThreadImpTXT
        Implements IDisposable

        Public Values As List(Of WorkDefinition)
        Public Sub New()
            Values = New List(Of WorkDefinition)
        End Sub
        ''' <summary>
        ''' Adds the works in list order, each under its Code, with the row built by GetRow.
        ''' </summary>
        Public Sub StartImport()
            For Values_Index As Integer = 0 To Values.Count - 1
                With Values(Values_Index)
                    Materials.Works.sData.Add(.Code, .GetRow)
                End With
            Next
        End Sub
        Public Sub Dispose() Implements System.IDisposable.Dispose
            If Not Values Is Nothing Then
                Values.Clear()
                Values = Nothing
            End If
            GC.SuppressFinalize(Me)
        End Sub
    End Class
    ''' <summary>
    ''' Loading Parameters Default  And Affectations Columns 
    ''' and show dialogue
    ''' </summary>
    ''' <param name="mIsFolder">booolean if record is a folder</param>
    Public Sub Import(ByVal mIsFolder As Boolean)
        ' Kept in a Shared field so the worker can read it.
        IsFolder = mIsFolder
        Try
            fParameters = New frmImportTXT
            fParameters.Initialize(FileName, True)
            ' First pass, used only to read the opening record. The Boolean overload turns
            ' byte-order-mark detection on when the dialog's code page is non-zero.
            iFile = New StreamReader(FileName, fParameters.GetCodePage <> 0)
            ' DelimitationTXT still holds its previous value here. On first use it is empty, so
            ' exactly one physical line is read.
            ReadRow()
            iFile.Close()
            iFile.Dispose()
            ' Tab and double quote are the settings the export writes by default, so GetEntete
            ' rebuilds the header exactly as such a file would hold it.
            SeparatorColumn = vbTab : DelimitationTXT = Chr(34)
            ' An exact match means the file was written from this table. The format is then fixed
            ' without showing any dialog, and columns are mapped by header name.
            If GetEntete(Materials.Works.sData) = PartTextInFile Then
                fParameters.Separator = frmImportTXT.SeparatorColumn.Tabulation
                fParameters.Delimitation = frmImportTXT.DelimitationTXT.DoubleQuotes
                fParameters.FirstColumnIsHeader = True
                fParameters.StartAt = 1
                DelimitationTXT = fParameters.GetDelimitation()
                SeparatorColumn = fParameters.GetSeparator()
                ' Reopening restarts reading at the beginning of the file, now with the chosen
                ' encoding.
                iFile = New StreamReader(FileName, System.Text.Encoding.GetEncoding(fParameters.GetCodePage()))
                Count = iFile.BaseStream.Length : Position = 0
                ReadRow()
                Header = PartTextInFile.Split(SeparatorColumn)
                ' The first data record is read into Example and stays in PartTextInFile, so the
                ' worker imports it first.
                ReadRow()
                Example = PartTextInFile.Split(SeparatorColumn)
                For HeaderCount As Integer = 0 To Header.Length - 1 'Chargement Details
                    ' Each header name maps to its field position. A duplicate name in the header
                    ' makes Add throw, which ends the import.
                    Affectations.Add(Header(HeaderCount), HeaderCount)
                Next
            Else
                If fParameters.ShowDialog() = Windows.Forms.DialogResult.Cancel Then Throw New ExceptionTranslated(Message.OpCanceled)
                DelimitationTXT = fParameters.GetDelimitation()
                SeparatorColumn = fParameters.GetSeparator()
                iFile = New StreamReader(FileName, System.Text.Encoding.GetEncoding(fParameters.GetCodePage()))
                Count = iFile.BaseStream.Length : Position = 0
                ' With a header, the first record holds names and the second a sample. Without
                ' one, the first record is the sample, and its field numbers serve as names: three
                ' fields give "0", "1", "2".
                If fParameters.FirstColumnIsHeader Then
                    ReadRow()
                    Header = PartTextInFile.Split(SeparatorColumn)
                    ReadRow()
                    Example = PartTextInFile.Split(SeparatorColumn)
                Else
                    ReadRow()
                    Example = PartTextInFile.Split(SeparatorColumn)
                    ReDim Header(Example.Length - 1)
                    For HeaderCount As Integer = 0 To Example.Length - 1
                        Header(HeaderCount) = CType(HeaderCount, String)
                    Next
                End If
                ' The user maps file columns to table columns; the result replaces Affectations.
                Using frmAffectation As New frmImportTable
                    frmAffectation.Initialize(Header, Example, Materials.Works.sData)
                    If frmAffectation.ShowDialog() = Windows.Forms.DialogResult.Cancel Then Throw New ExceptionTranslated(Message.OpCanceled)
                    Affectations = frmAffectation.GetAffectations()
                End Using
                ' Each read replaces PartTextInFile. With a header and StartAt 3, two more reads
                ' leave the file's fourth record as the first one the worker imports; without a
                ' header, the third.
                For i As Integer = 1 To fParameters.StartAt - 1
                    ReadRow()
                Next
            End If
            ReDim KeysAffectations(Affectations.Keys.Count - 1)
            Affectations.Keys.CopyTo(KeysAffectations, 0)
        Catch ex As Exception
            ' On any setup failure the reader is closed, and errors from closing, such as iFile
            ' being Nothing, are ignored before rethrowing.
            Try : iFile.Close() : iFile.Dispose() : iFile = Nothing : Catch ex3 As Exception : End Try
            Throw ex
        End Try
        Using Progress As New Progress(GeneralsMat.Translator.Translate(Message.ReadData), True, True, Materials.Plugin.MultiThread, True)
            ImpWork = New System.ComponentModel.BackgroundWorker
            Progress.Add(ImpWork, GeneralsMat.Translator.Translate(Message.Importing))
            If Not Progress.ShowDialog() = Windows.Forms.DialogResult.OK Then
                If Not Progress.Response Is Nothing AndAlso Not Progress.Response.Error Is Nothing Then
                    Throw Progress.Response.Error
                Else
                    Throw New ExceptionTranslated(Message.OpCanceled)
                End If
            End If
        End Using
        ' Called only after the worker has finished with OK.
        Materials.Refesh()
    End Sub

    Dim WithEvents ImpWork As System.ComponentModel.BackgroundWorker
    ''' <summary>
    ''' Read All Rows For put in Values;
    ''' </summary>
    Private Sub ImpWork_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles ImpWork.DoWork
        Dim ListThreadImpTXT As List(Of System.Threading.Thread) = Nothing
        ' Runs before the Try, so its exceptions escape without the cleanup in the Catch below.
        Materials.Dimensions.CheckTableEnd()
        Try
            ImpWork.ReportProgress(CInt((Position / Count) * 100))
            ' A non-folder import replaces the content. Dimensions are cleared with errors
            ' ignored, then each non-empty link table and finally the data table; a failure there
            ' becomes CanNotClear naming that table.
            If Not IsFolder Then
                Try : Materials.Dimensions.sData.RemoveAll() : Catch : End Try
                If Not Materials.Works.sDataWorksLink Is Nothing AndAlso _
                    Materials.Works.sDataWorksLink.Count > 0 Then
                    Try : Materials.Works.sDataWorksLink.RemoveAll()
                    Catch ex As Exception
                        Throw New ExceptionTranslated(Message.CanNotClear, ex, GeneralsMat.Translator.Translate(Message.WorksLink))
                    End Try
                End If
                If Not Materials.Works.sDataArticlesLink Is Nothing AndAlso _
                    Materials.Works.sDataArticlesLink.Count > 0 Then
                    Try : Materials.Works.sDataArticlesLink.RemoveAll()
                    Catch ex As Exception
                        Throw New ExceptionTranslated(Message.CanNotClear, ex, GeneralsMat.Translator.Translate(Message.ArticlesLink))
                    End Try
                End If
                If Not Materials.Works.sDataTechnicalSpecificationsLink Is Nothing AndAlso _
                    Materials.Works.sDataTechnicalSpecificationsLink.Count > 0 Then
                    Try
                        Materials.Works.sDataTechnicalSpecificationsLink.RemoveAll()
                    Catch ex As Exception
                        Throw New ExceptionTranslated(Message.CanNotClear, ex, GeneralsMat.Translator.Translate(Message.TechnicalSpecificationsLink))
                    End Try
                End If
                If Not Materials.Works.sDataContractorsLink Is Nothing AndAlso _
                    Materials.Works.sDataContractorsLink.Count > 0 Then
                    Try
                        Materials.Works.sDataContractorsLink.RemoveAll()
                    Catch ex As Exception
                        Throw New ExceptionTranslated(Message.CanNotClear, ex, GeneralsMat.Translator.Translate(Message.ContractorsLink))
                    End Try
                End If
                If Not Materials.Works.sData Is Nothing AndAlso _
                    Materials.Works.sData.Count > 0 Then
                    Try : Materials.Works.sData.RemoveAll()
                    Catch ex As Exception
                        Throw New ExceptionTranslated(Message.CanNotClear, ex, GeneralsMat.Translator.Translate(Message.Data))
                    End Try
                End If
            End If
            Materials.Dimensions.CheckTable()
            Materials.VATs.CheckTable()
            ' Item(0) requires at least one VAT entry after CheckTable whenever CodeVAT is not
            ' found.
            If Materials.VATs.IndexOf(CodeVAT) >= 0 Then
                Rate = Materials.VATs.Item(CodeVAT).Rate
            Else
                CodeVAT = Materials.VATs.Item(0).Code
                Rate = Materials.VATs.Item(0).Rate
            End If
            Dim newthread As System.Threading.Thread
            Dim Work As WorkDefinition = Nothing
            ' Batching: before a work is added, a batch already holding more than 600 works is
            ' started on a new thread and a fresh batch is begun. Each started batch therefore
            ' holds 601 works: the 602nd record triggers the start.
            Dim ListImportation As New List(Of ThreadImpTXT)
            ListImportation.Add(New ThreadImpTXT)
            Dim OneImportation As ThreadImpTXT = ListImportation(0)
            ListThreadImpTXT = New List(Of System.Threading.Thread)
            ' The first record is already in PartTextInFile from Import, so it is parsed before
            ' the loop reads any further. ExtractValues either returns True or throws.
            If ExtractValues(Work) Then
                If OneImportation.Values.Count > 600 Then
                    newthread = New System.Threading.Thread(AddressOf OneImportation.StartImport) : newthread.Start()
                    ListThreadImpTXT.Add(newthread)
                    ListImportation.Add(New ThreadImpTXT)
                    OneImportation = ListImportation(ListImportation.Count - 1)
                End If
                OneImportation.Values.Add(Work)
            End If
            While Not iFile.EndOfStream
                ReadRow()
                If ExtractValues(Work) Then
                    If OneImportation.Values.Count > 600 Then
                        newthread = New System.Threading.Thread(AddressOf OneImportation.StartImport) : newthread.Start()
                        ListThreadImpTXT.Add(newthread)
                        ListImportation.Add(New ThreadImpTXT)
                        OneImportation = ListImportation(ListImportation.Count - 1)
                    End If
                    OneImportation.Values.Add(Work)
                End If
                ImpWork.ReportProgress(CInt((Position / Count) * 100))
                ' On cancel the method returns at once: the batch being filled is never started
                ' and the file is closed.
                If ImpWork.CancellationPending Then
                    e.Cancel = True
                    Try : iFile.Close() : iFile.Dispose() : iFile = Nothing : Catch : End Try
                    Exit Sub
                End If
            End While
            ' The last batch is always started, so ListThreadImpTXT holds exactly one thread per
            ' ListImportation entry, which the Join loop below relies on.
            newthread = New System.Threading.Thread(AddressOf OneImportation.StartImport) : newthread.Start()
            ListThreadImpTXT.Add(newthread)
            iFile.Close()
            iFile.Dispose()
            iFile = Nothing
            ' Waits for every batch so that all rows are in sData before Refresh and the folder
            ' pass read it.
            For i As Integer = 0 To ListImportation.Count - 1
                ListThreadImpTXT(i).Join()
            Next
            Materials.Works.Refresh()

            ' Search folders
            Dim Keys As New List(Of String)(Materials.Works.sData.Keys)
            Dim FoldersCode As New List(Of String)

            ' Recherche Nodes Folders
            For j As Integer = 0 To Keys.Count - 1
                ' Codes that Generals.IsFolder judges to be folders, using the table's
                ' CodeDelimitation, are collected for one bulk update.
                If ObvaNex.Library.Generals.IsFolder(Keys, j, Materials.Works.sData.CodeDelimitation) Then
                    FoldersCode.Add(Keys(j))
                End If
            Next
            If FoldersCode.Count > 0 Then
                ' Folder rows get neutral values: empty contract codes, the default unit, zero
                ' prices and quantity, VAT code 0, and price and quantity hidden. All of them are
                ' set with a single Updates call.
                Using Values As New ValuesDefinition(Materials.Works.sData.Columns)
                    Values.Add("BuildingContract_CodeAffected", "")
                    Values.Add("BuildingContract_CodeEnd", "")
                    Values.Add("Unit", GeneralsMat.Translator.GetDefaultUnit)
                    Values.Add("Price_Purchase", 0.0)
                    Values.Add("Price_RateFG", 0.0)
                    Values.Add("Price_Production", 0.0)
                    Values.Add("Price_RateBen", 0.0)
                    Values.Add("Price_Unit", 0.0)
                    Values.Add("Price_CodeVAT", 0)
                    Values.Add("Price_UnitVAT", 0.0)
                    Values.Add("Price_UnitTTC", 0.0)
                    Values.Add("Quantity_Multiple", 0.0)
                    Values.Add("Hidden", False)
                    Values.Add("HiddenCode", False)
                    Values.Add("HiddenPrice", True)
                    Values.Add("HiddenQty", True)
                    Values.Add("BuildingContract_Hidden", False)
                    Values.Add("BuildingContract_HiddenCode", False)
                    Values.Add("BuildingContract_HiddenPrice", True)
                    Values.Add("BuildingContract_HiddenQty", True)
                    Values.Add("BuildingContract_ClosesCovered", False)
                    Values.Add("BuildingContract_Reserved", False)
                    Materials.Works.sData.Updates(FoldersCode.ToArray, Values)
                End Using
            End If
        Catch ex As Exception
            e.Cancel = True
            If Not ListThreadImpTXT Is Nothing Then
                For i As Integer = 0 To ListThreadImpTXT.Count - 1
                    ' Only threads still running are aborted. Batches that have already finished
                    ' keep the rows they added.
                    If ListThreadImpTXT(i).ThreadState = System.Threading.ThreadState.Running Then ListThreadImpTXT(i).Abort()
                Next
            End If
            Try : iFile.Close() : iFile.Dispose() : iFile = Nothing : Catch : End Try
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Read A Row in the File 
    ''' </summary>
    Private Sub ReadRow()
        ' Joins physical lines until the record holds an even number of DelimitationTXT
        ' characters, so a quoted value with a line break spans lines. ReadLine drops the break,
        ' so the two lines are joined with nothing between them: "a and b"<tab>c become
        ' "ab"<tab>c.
        Dim BufferReal As String = ""
        While Not iFile.EndOfStream
            BufferReal &= iFile.ReadLine
            If DelimitationTXT.Length = 0 Then Exit While
            Dim PartialField As Boolean = False
            For i As Integer = 0 To BufferReal.Length - 1
                Dim OneChar As Char = BufferReal.Chars(i)
                ' A doubled delimiter inside a value toggles the flag twice, so escaped quotes do
                ' not change whether the record is complete.
                If CType(OneChar, String) = DelimitationTXT Then PartialField = Not PartialField
            Next
            If Not PartialField Then Exit While
        End While
        ' Line breaks are not counted, so Position grows more slowly than the bytes actually read.
        Position += BufferReal.Length
        PartTextInFile = BufferReal
    End Sub
    ''' <summary>
    ''' Extract affectationColumn  on string seek
    ''' </summary>
    Private Shared Function ExtractValues(ByRef Work As WorkDefinition) As Boolean
        Dim Delimitation() As String = Split(PartTextInFile, SeparatorColumn)
        Dim Code As String = ""
        ' Code comes from the Code column or, failing that, from Reference formatted by
        ' MakeFormatCode; either is cut to 255 characters. A record with fewer fields than the
        ' mapped index throws here, outside the per-field Try, and that ends the import.
        If Affectations.ContainsKey("Code") Then
            Code = Left(NetStringValue(Delimitation(Affectations.Item("Code"))), 255)
        ElseIf Affectations.ContainsKey("Reference") Then
            Code = Left(MakeFormatCode(NetStringValue(Delimitation(Affectations.Item("Reference"))), Materials.Works.sData), 255)
        Else
            Throw New ExceptionTranslated(Message.ParamNotFound, "Code/Reference")
        End If
        Using FieldRichText As New RichTextBoxDraw
            Dim sColumns As Columns = Materials.Works.GetColumns
            Using Row As New Row
                For a As Integer = 0 To KeysAffectations.Length - 1
                    ' Each mapped name is looked up among the table's columns, and names without a
                    ' column are skipped.
                    Dim Column As Column = sColumns.Item(sColumns.IndexOf(KeysAffectations(a)))
                    If Not Column Is Nothing Then
                        ' A failed conversion drops only that field from the Row, and the record
                        ' is still imported.
                        Try
                            Select Case Column.Type
                                Case ColumnTypeDefinition.Boolean
                                    Row.Add4(KeysAffectations(a), GetBoolean(Delimitation(Affectations.Item(KeysAffectations(a)))))
                                Case ColumnTypeDefinition.DateTime
                                    Row.Add(KeysAffectations(a), CDate(Delimitation(Affectations.Item(KeysAffectations(a)))))
                                Case ColumnTypeDefinition.Double
                                    Row.Add3(KeysAffectations(a), GetDouble(Delimitation(Affectations.Item(KeysAffectations(a)))))
                                Case ColumnTypeDefinition.Integer
                                    Row.Add2(KeysAffectations(a), GetInteger(Delimitation(Affectations.Item(KeysAffectations(a)))))
                                Case ColumnTypeDefinition.String
                                    Dim rString As String = NetStringValue(Delimitation(Affectations.Item(KeysAffectations(a))))
                                    If Column.Name = "Description" OrElse _
                                        Column.Name = "BuildingContract_Description" Then
                                        ' Text that is not valid RTF is loaded as plain text.
                                        ' Reading Rtf back then stores every description as RTF.
                                        Try : FieldRichText.Rtf = rString
                                        Catch ex As Exception : FieldRichText.Text = rString : End Try
                                        Row.Add1(KeysAffectations(a), FieldRichText.Rtf)
                                    Else
                                        ' A positive MaxLength truncates: with MaxLength 10,
                                        ' "Concrete slab" is stored as "Concrete s".
                                        If Column.MaxLength > 0 Then
                                            If rString.Length > 0 Then
                                                Row.Add1(KeysAffectations(a), Left(rString, Column.MaxLength))
                                            Else
                                                Row.Add1(KeysAffectations(a), rString)
                                            End If
                                        Else
                                            Row.Add1(KeysAffectations(a), rString)
                                        End If
                                    End If
                                Case Else
                                    Throw New ExceptionTranslated(Message.ParamFalseNumber, "Type")
                            End Select
                        Catch ex As Exception
                            ' Affectation non compatible ou Zone Vide
                        End Try
                    End If
                Next
                ' Every record yields a work, even one whose fields all failed to convert, as long
                ' as a code was read.
                Work = New WorkDefinition(Materials, Code, Row)
                Return True
            End Using
        End Using
    End Function
    ''' <summary>
    ''' Puts a text value between DelimitationTXT, doubling each DelimitationTXT inside it, so the
    ''' reader's count stays even; NetStringValue turns it back.
    ''' </summary>
    Private Shared Function DelimitedValue(ByVal Value As String) As String
        ' With a double-quote delimiter, He said "hi" is written as "He said ""hi""", in which the
        ' quote count stays even.
        Return DelimitationTXT & Replace(Value, DelimitationTXT, DelimitationTXT & DelimitationTXT) & DelimitationTXT
    End Function
    ''' <summary>
    ''' Removes at most one leading and one trailing double quote, whatever DelimitationTXT is,
    ''' then turns each doubled DelimitationTXT, which the export writes for one inside a value,
    ''' back into one. "Wall" in quotes becomes Wall, while a lone quote becomes "".
    ''' </summary>
    Private Shared Function NetStringValue(ByVal Value As String) As String
        If Value.StartsWith("""") Then Value = Value.Substring(1)
        If Value.EndsWith("""") Then Value = Value.Substring(0, Value.Length - 1)
        If DelimitationTXT.Length > 0 Then Value = Value.Replace(DelimitationTXT & DelimitationTXT, DelimitationTXT)
        Return Value
    End Function
#End Region

End Class
