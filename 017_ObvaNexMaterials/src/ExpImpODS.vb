' Exports the work records of a Materials_Class to an ODS spreadsheet and imports them back.
' Export and Import each open a Progress dialog that hosts a BackgroundWorker, and the work
' happens in that worker's DoWork handler. Export writes a header row of field names and then one
' sheet row per record, either every record or only the selected ones, and saves to FileName.
' Import runs in two phases. First, on the caller's thread, it opens the file and builds the
' column mapping (Affectations/KeysAffectations), from the header directly or through
' frmImportTable. Then the worker clears existing data unless in folder mode, turns each sheet row
' into a WorkDefinition through ExtractValues, adds them in batches and resets folder records.
' iFile, wSheet and rRow are shared by these steps, and ExtractValues reads whichever row the
' import loop last put in rRow.
Imports System.ComponentModel
Imports ObvaNex.Materials.GeneralsMat
Imports ObvaNex.Library

<System.Runtime.InteropServices.ComVisible(False)>
Friend Class ExpImpODS
    Implements IDisposable

#Region "Variables"
    ''' <summary>
    ''' Owner whose Works, Dimensions and VATs tables are read on export and rewritten on import;
    ''' Dispose drops the reference.
    ''' </summary>
    Public Materials As Materials_Class = Nothing
    ''' <summary>
    ''' Destination of Export and source of Import; the constructor rejects an empty value.
    ''' </summary>
    Private FileName As String = ""
    Dim mImpCode As New List(Of Threading.Thread)
    ''' <summary>
    ''' Starts at 0; the import worker keeps it if VATs has that code, otherwise replaces it and
    ''' Rate with the first VAT entry's values. ExtractValues does not read either field and takes a
    ''' rate per row instead.
    ''' </summary>
    Private CodeVAT As Integer = 0
    Private Rate As Double = 0.0
    ''' <summary>
    ''' Field names from the first sheet row, in column order, cut at the first empty cell.
    ''' </summary>
    Private Header As String() = Nothing
    ''' <summary>
    ''' Values from the second sheet row, aligned with Header, passed to the mapping dialog as a
    ''' sample.
    ''' </summary>
    Private Example As String() = Nothing
    ''' <summary>
    ''' Maps a table column name to a zero-based sheet column index. Being sorted, its keys come out
    ''' alphabetically, which fixes the order in which ExtractValues fills a row.
    ''' </summary>
    Private Affectations As New SortedDictionary(Of String, Integer)
    ''' <summary>
    ''' Document, first worksheet and current row, shared by Import, the worker handlers and
    ''' ExtractValues; Dispose releases whichever are still open.
    ''' </summary>
    Private iFile As ObvaNex.Library.odsDocument
    Private wSheet As ObvaNex.Library.odsWorkSheet
    Private rRow As ObvaNex.Library.odsRow
    ''' <summary>
    ''' Snapshot of Affectations' keys taken at the end of Import's first phase and iterated for
    ''' every row in ExtractValues.
    ''' </summary>
    Private KeysAffectations As String()
#End Region

#Region "New"
    ''' <summary>
    ''' Both checks throw before any field is assigned. Len returns 0 for Nothing, so a null file
    ''' name is rejected as well as an empty one.
    ''' </summary>
    Public Sub New(ByRef mMaterials As Materials_Class, mFileName As String)
        If mMaterials Is Nothing Then
            Throw New ExceptionTranslated(Library.Translation.Message.LibraryMessage52308, "Materials_Class")
        End If

        If Len(mFileName) = 0 Then
            Throw New ExceptionTranslated(Library.Translation.Message.LibraryMessage52308, "FileName")
        End If

        Materials = mMaterials
        FileName = mFileName
    End Sub

#End Region

#Region "Dispose"

    ''' <summary>
    ''' Sets Affectations to Nothing, so the instance cannot run another import after Dispose.
    ''' Disposing iFile, wSheet and rRow here covers the case where an operation left them open.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Materials = Nothing

        If mImpCode IsNot Nothing Then
            mImpCode.Clear()
            mImpCode = Nothing
        End If

        Header = Nothing
        Example = Nothing

        If Affectations IsNot Nothing Then
            Affectations.Clear()
            Affectations = Nothing
        End If

        If iFile IsNot Nothing Then
            iFile.Dispose()
            iFile = Nothing
        End If

        If wSheet IsNot Nothing Then
            wSheet.Dispose()
            wSheet = Nothing
        End If

        If rRow IsNot Nothing Then
            rRow.Dispose()
            rRow = Nothing
        End If

        KeysAffectations = Nothing

        GC.SuppressFinalize(Me)
    End Sub

#End Region

#Region "Exportation"
    ''' <summary>
    ''' Joins the column names with tab characters in column order, e.g. columns Code and Unit give
    ''' "Code&lt;TAB&gt;Unit". Import compares this with the sheet header to decide whether a
    ''' mapping dialog is needed.
    ''' </summary>
    Private Shared Function GetEntete(ByRef sData As ITable1) As String
        Dim strEntete As New System.Text.StringBuilder

        For i As Integer = 0 To sData.Columns.Count - 1
            strEntete.Append(sData.Columns(i).Name & Chr(9))
        Next

        ' Drops the trailing tab. With zero columns the builder is empty and Remove receives a
        ' start of -1, which throws.
        strEntete.Remove(strEntete.Length - 1, 1)

        Return strEntete.ToString
    End Function
    ''' <summary>
    ''' Declared WithEvents so that ExpWork_DoWork, through its Handles clause, runs when this
    ''' worker starts.
    ''' </summary>
    Private WithEvents ExpWork As BackgroundWorker
    ''' <summary>
    ''' When SelectionOnly is False, the current selection is cleared so DoWork finds Selections
    ''' empty and exports every record. When True, the existing selection is used, and an empty
    ''' selection still exports everything.
    ''' </summary>
    Public Sub Export(ByVal SelectionOnly As Boolean)

        Using Prog As New Progress(Translator.Translate(Library.Translation.Message.LibraryMessage52376), True, True, Materials.Plugin.MultiThread, True)

            If SelectionOnly = False AndAlso Materials.Works.Selections IsNot Nothing AndAlso Materials.Works.Selections.Count <> 0 Then
                Materials.Works.Selections.DeSelectAll()
            End If

            ExpWork = New BackgroundWorker

            ' The worker is registered with the dialog; the dialog's result and Response decide
            ' whether Export succeeds.
            Prog.Add(ExpWork, Translator.Translate(Library.Translation.Message.LibraryMessage52312))

            ' A non-OK result always ends in an exception: the worker's own error when the dialog
            ' captured one, otherwise a generic translated one. A user cancel therefore reaches
            ' the caller as an exception.
            If Prog.ShowDialog <> DialogResult.OK Then
                If Prog.Response IsNot Nothing AndAlso Prog.Response.Error IsNot Nothing Then
                    Throw Prog.Response.Error
                End If

                Throw New ExceptionTranslated(Library.Translation.Message.LibraryMessage52314)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Builds a fresh ODS document from Works.sData on the worker thread and saves it to FileName.
    ''' </summary>
    Private Sub ExpWork_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles ExpWork.DoWork
        Try

            Dim sData As ITable1 = Nothing
            Dim Keys As String() = Nothing

            ' The RichTextBox only turns stored RTF descriptions into plain text for the cells,
            ' and it is disposed at the end of the export.
            Using Notes As New RichTextBox
                iFile = New odsDocument
                iFile.Initialize()

                ' Guarantees a first worksheet exists before it is fetched by index 0.
                If iFile.WorkSheets.Count = 0 Then
                    iFile.WorkSheets.Add("Feuil1")
                End If

                wSheet = iFile.WorkSheets.WorkSheet(0)

                sData = Materials.Works.sData
                Keys = Materials.Works.Keys

                ' Export needs at least one record, because the header is taken from Keys(0).
                If Keys Is Nothing OrElse Keys.Length = 0 Then
                    Throw New ExceptionTranslated(Library.Translation.Message.LibraryMessage52354)
                End If

                ' Reserves one header row plus one row per key. A selection export fills fewer of
                ' them.
                wSheet.Rows.AddAtEnd(Keys.Length + 1)

                ' Header names come from the first record's field order, and every later row is
                ' written in its own Row.Keys order under those headers.
                Dim Row As Row = sData.Rows(Keys(0))

                Dim Keys2 As String() = Row.Keys

                For i As Integer = 0 To Keys2.Length - 1
                    wSheet.Cellule(1, i + 1).SetValueString(Keys2(i))
                Next


                'Cas ou tous les lignes du tableau sont exportées
                If Materials.Works.Selections Is Nothing OrElse Materials.Works.Selections.Count = 0 Then

                    ' Sheet rows are 1-based here: record i goes to sheet row i + 2, so Keys(0)
                    ' lands on row 2 under the header.
                    For i As Integer = 0 To Keys.Length - 1
                        Row = sData.Rows(Keys(i))
                        Keys2 = Row.Keys
                        For j = 0 To Keys2.Length - 1
                            ' Fields holding Nothing are skipped and leave their cell empty.
                            If Row.Item(Keys2(j)) IsNot Nothing Then

                                Using Curs As odsCellule = wSheet.Cellule(i + 2, j + 1)
                                    ' Description fields hold RTF. The text is parsed as RTF
                                    ' first, then taken as plain text, and left empty if both
                                    ' fail.
                                    Select Case Keys2(j)
                                        Case "Description", "BuildingContract_Description"
                                            Try
                                                Notes.Rtf = Row.Item(Keys2(j)).ToString
                                            Catch ex As Exception
                                                Try
                                                    Notes.Text = Row.Item(Keys2(j)).ToString
                                                Catch ex2 As Exception
                                                    Notes.Text = ""
                                                End Try
                                            End Try

                                            Curs.SetValueString(Notes.Text)

                                        Case Else
                                            ' Other fields are written according to their column
                                            ' type, looked up by field name in sData.Columns.
                                            Select Case sData.Columns(sData.Columns.IndexOf(Keys2(j))).Type
                                                Case ColumnTypeDefinition.Quantity
                                                    Curs.SetValueFloat(CDbl(Row.Item(Keys2(j))))
                                                Case ColumnTypeDefinition.Price
                                                    ' Prices and yes/no values are both converted to
                                                    ' Integer and written as currency cells. Import
                                                    ' reads integer columns back with GetInteger.
                                                    Curs.SetValueCurrency(CType(Row.Item(Keys2(j)), Integer))
                                                Case ColumnTypeDefinition.YesNo
                                                    Curs.SetValueCurrency(CType(Row.Item(Keys2(j)), Integer))
                                                Case ColumnTypeDefinition.Date
                                                    Curs.SetValueDate(CDate(Row.Item(Keys2(j))))
                                                Case Else
                                                    Curs.SetValueString(CStr(Row.Item(Keys2(j))))
                                            End Select
                                    End Select
                                End Using

                            End If

                        Next
                        ' Each record's Row is disposed once its cells are written.
                        Row.Dispose()

                        ' Percentage of keys scanned, in Double arithmetic before CInt. For
                        ' example, i = 49 of 200 gives 24.5, which CInt rounds to even, 24. The
                        ' last report is (n-1)/n*100, so this loop never reports 100.
                        ExpWork.ReportProgress(CInt((i / Keys.Length) * 100))

                        ' On cancellation the loop stops, but execution still reaches SaveAs, so
                        ' the rows written so far are saved.
                        If ExpWork.CancellationPending = True Then
                            e.Cancel = True
                            Exit For
                        End If

                    Next
                Else
                    ' Separate row counter, so selected records are packed from sheet row 2
                    ' without gaps for the keys that were skipped.
                    Dim i2 As Integer = 2
                    For i = 0 To Keys.Length - 1
                        If Materials.Works.Selections.ContainsKey(Keys(i)) = True Then
                            Row = sData.Rows(Keys(i))
                            Keys2 = Row.Keys
                            For j = 0 To Keys2.Length - 1
                                ' In this branch Nothing values are not skipped. Description
                                ' fallbacks end as an empty string, and the VB conversions give 0,
                                ' an empty string or the default date.
                                Dim Curs As odsCellule = wSheet.Cellule(i2, j + 1)

                                Select Case Keys2(j)
                                    Case "Description", "BuildingContract_Description"
                                        Try
                                            Notes.Rtf = Row.Item(Keys2(j)).ToString
                                        Catch ex As Exception
                                            Try
                                                Notes.Text = Row.Item(Keys2(j)).ToString
                                            Catch ex2 As Exception
                                                Notes.Text = ""
                                            End Try
                                        End Try

                                        Curs.SetValueString(Notes.Text)

                                    Case Else
                                        Select Case sData.Columns(sData.Columns.IndexOf(Keys2(j))).Type
                                            Case ColumnTypeDefinition.Quantity
                                                Curs.SetValueFloat(CDbl(Row.Item(Keys2(j))))
                                            Case ColumnTypeDefinition.Price
                                                Curs.SetValueCurrency(CType(Row.Item(Keys2(j)), Integer))
                                            Case ColumnTypeDefinition.YesNo
                                                Curs.SetValueCurrency(CType(Row.Item(Keys2(j)), Integer))
                                            Case ColumnTypeDefinition.Date
                                                Curs.SetValueDate(CDate(Row.Item(Keys2(j))))
                                            Case Else
                                                Curs.SetValueString(CStr(Row.Item(Keys2(j))))
                                        End Select

                                End Select

                            Next
                            Row.Dispose()

                            ' Advances only when a record was written.
                            i2 = i2 + 1
                        End If

                        ' Progress still follows the scanned keys, not the written rows.
                        ExpWork.ReportProgress(CInt((i / Keys.Length) * 100))

                        If ExpWork.CancellationPending = True Then
                            e.Cancel = True
                            Exit For
                        End If
                    Next
                End If

                ' The file is written only here, once the loop completes or is cancelled.
                iFile.SaveAs(FileName)

                iFile.Dispose()
                iFile = Nothing
            End Using

        Catch ex As Exception
            ' Marks the work cancelled and rethrows, so Export's check of Prog.Response.Error can
            ' surface this exception.
            e.Cancel = True
            Throw ex
        End Try
    End Sub

#End Region

#Region "Importation"
    Private WithEvents ImpWork As BackgroundWorker
    ''' <summary>
    ''' Shared, so every instance sees the same value; each Import sets it just before its worker
    ''' runs.
    ''' </summary>
    Private Shared IsFolder As Boolean
    ''' <summary>
    ''' The first phase (open, read the header, map) runs on the caller's thread, and any failure
    ''' there disposes iFile before the worker starts. The second phase runs in ImpWork_DoWork under
    ''' the progress dialog.
    ''' </summary>
    Public Sub Import(mIsFolder As Boolean)
        IsFolder = mIsFolder

        Try
            iFile = New odsDocument
            iFile.Initialize(FileName)

            If iFile.WorkSheets.Count = 0 Then
                Throw New ExceptionTranslated(Library.Translation.Message.LibraryMessage52366, FileName)
            End If

            wSheet = iFile.WorkSheets.WorkSheet(0)
            ' Rows are addressed from 0 here, so Row(0) is the header row.
            rRow = wSheet.Rows.Row(0)

            Dim Values As New List(Of String)

            ' The header stops at the first empty cell. For example, cells Code, Unit, "", Price
            ' give a Header of only Code and Unit.
            For i As Integer = 0 To rRow.Cellules.Count - 1
                If rRow.Cellules.Cellule(i).Value.Length = 0 Then Exit For
                Values.Add(rRow.Cellules.Cellule(i).Value)
            Next

            ' When the names equal the table's column names, in the same order and joined the same
            ' way, each name maps straight to its own index and no dialog is shown.
            If GetEntete(Materials.Works.sData) = Join(Values.ToArray, Chr(9)) Then
                Header = Values.ToArray

                For i As Integer = 0 To Header.Length - 1
                    ' A header name that appears twice makes Add throw, which aborts the import.
                    Affectations.Add(Header(i), i)
                Next
            Else
                ' Otherwise the second sheet row is read as sample data; CellulePosition is used
                ' with 1-based positions 1..Header.Length.
                Header = Values.ToArray
                Values.Clear()

                rRow = wSheet.Rows.Row(1)

                For i = 1 To Header.Length
                    Values.Add(rRow.Cellules.CellulePosition(i).Value)
                Next

                Example = Values.ToArray

                Using ImpTable As New frmImportTable
                    ImpTable.Initialize(Header, Example, Materials.Works.sData)

                    ' Cancelling the dialog throws, and the Catch below disposes the document.
                    If ImpTable.ShowDialog = DialogResult.Cancel Then
                        Throw New ExceptionTranslated(Library.Translation.Message.LibraryMessage52314)
                    End If

                    ' The dialog's mapping replaces the empty dictionary created with the
                    ' instance.
                    Affectations = ImpTable.GetAffectations
                End Using

            End If

            ' With an empty mapping, ReDim to -1 yields a zero-length array, so ExtractValues adds
            ' no fields.
            ReDim KeysAffectations(Affectations.Keys.Count - 1)
            Affectations.Keys.CopyTo(KeysAffectations, 0)
        Catch ex As Exception
            ' Errors from disposal are ignored, including when iFile was never created, so the
            ' original exception is the one rethrown.
            Try
                iFile.Dispose()
                iFile = Nothing
            Catch ex2 As Exception
            End Try

            Throw ex
        End Try

        ' The second phase runs under its own progress dialog, using the same OK/error handling as
        ' Export.
        Using Prog As New Progress(Translator.Translate(Library.Translation.Message.LibraryMessage52377), True, True, Materials.Plugin.MultiThread, True)

            ImpWork = New BackgroundWorker

            Prog.Add(ImpWork, Translator.Translate(Library.Translation.Message.LibraryMessage52315))

            If Prog.ShowDialog <> DialogResult.OK Then
                If Prog.Response IsNot Nothing AndAlso Prog.Response.Error IsNot Nothing Then
                    Throw Prog.Response.Error
                End If

                Throw New ExceptionTranslated(Library.Translation.Message.LibraryMessage52314)
            End If
        End Using

        'Rafraichissement des donnees dans l'affichage.
        Materials.Refesh()
    End Sub

    Private Sub ImpWork_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles ImpWork.DoWork
        ' Total counts the header row too, so progress is approximate.
        Dim Total As Long = wSheet.Rows.Count
        Dim Progress As Long = 0

        Materials.Dimensions.CheckTableEnd()

        Try
            ImpWork.ReportProgress(CInt((Progress / Total) * 100))

            ' Outside folder mode, existing data is replaced. Dimensions are cleared with errors
            ' ignored, then each non-empty link table and finally the main Works table. A failure
            ' there stops the import with an error that names the table. In folder mode existing
            ' records stay and imported rows are added beside them.
            If Not IsFolder Then
                Try
                    Materials.Dimensions.sData.RemoveAll()
                Catch ex As Exception
                End Try

                If Materials.Works.sDataWorksLink IsNot Nothing AndAlso Materials.Works.sDataWorksLink.Count > 0 Then
                    Try
                        Materials.Works.sDataWorksLink.RemoveAll()
                    Catch ex As Exception
                        Throw New ExceptionTranslated(Library.Translation.Message.LibraryMessage52319, ex, GeneralsMat.Translator.Translate(Library.Translation.Message.LibraryMessage52009))
                    End Try
                End If

                If Materials.Works.sDataArticlesLink IsNot Nothing AndAlso Materials.Works.sDataArticlesLink.Count > 0 Then
                    Try
                        Materials.Works.sDataArticlesLink.RemoveAll()
                    Catch ex As Exception
                        Throw New ExceptionTranslated(Library.Translation.Message.LibraryMessage52319, ex, GeneralsMat.Translator.Translate(Library.Translation.Message.LibraryMessage52010))
                    End Try
                End If

                If Materials.Works.sDataTechnicalSpecificationsLink IsNot Nothing AndAlso Materials.Works.sDataTechnicalSpecificationsLink.Count > 0 Then
                    Try
                        Materials.Works.sDataTechnicalSpecificationsLink.RemoveAll()
                    Catch ex As Exception
                        Throw New ExceptionTranslated(Library.Translation.Message.LibraryMessage52319, ex, GeneralsMat.Translator.Translate(Library.Translation.Message.LibraryMessage52011))
                    End Try
                End If

                If Materials.Works.sDataContractorsLink IsNot Nothing AndAlso Materials.Works.sDataContractorsLink.Count > 0 Then
                    Try
                        Materials.Works.sDataContractorsLink.RemoveAll()
                    Catch ex As Exception
                        Throw New ExceptionTranslated(Library.Translation.Message.LibraryMessage52319, ex, GeneralsMat.Translator.Translate(Library.Translation.Message.LibraryMessage52012))
                    End Try
                End If

                If Materials.Works.sData IsNot Nothing AndAlso Materials.Works.sData.Count > 0 Then
                    Try
                        Materials.Works.sData.RemoveAll()
                    Catch ex As Exception
                        Throw New ExceptionTranslated(Library.Translation.Message.LibraryMessage52319, ex, GeneralsMat.Translator.Translate(Library.Translation.Message.LibraryMessage52002))
                    End Try
                End If
            End If

            Materials.Dimensions.CheckTable()
            Materials.VATs.CheckTable()

            ' Index 0 is read as the fallback, so VATs must hold at least one entry after
            ' CheckTable.
            If Materials.VATs.IndexOf(CodeVAT) >= 0 Then
                Rate = Materials.VATs.Item(CodeVAT).Rate
            Else
                CodeVAT = Materials.VATs.Item(0).Code
                Rate = Materials.VATs.Item(0).Rate
            End If

            Dim Works As New List(Of WorkDefinition)
            Dim Work As WorkDefinition = Nothing

            ' Data starts at row index 1, just below the header.
            Progress = 1

            rRow = wSheet.Rows.Row(CInt(Progress))

            ' Reading stops at the first missing row or at a row whose first cell is empty,
            ' whatever column that cell is mapped to. Rows after such a gap are not imported.
            Do Until rRow Is Nothing OrElse rRow.Cellules.Cellule(0).Value Is Nothing OrElse rRow.Cellules.Cellule(0).Value.Length <= 0

                ' ExtractValues either returns True with Work filled or throws, and a throw ends
                ' the whole import through the outer Catch.
                If ExtractValues(Work) Then
                    ' Buffered records are flushed when the list already holds more than 1000. For
                    ' 2500 rows, the flushes hold 1001, 1001, and finally 498 in the tail loop
                    ' after the sheet ends.
                    If Works.Count > 1000 Then
                        For i As Integer = 0 To Works.Count - 1
                            Materials.Works.sData.Add(Works(i).Code, Works.Item(i).GetRow)

                            ' Cancelling mid-flush leaves the records already added in sData.
                            If ImpWork.CancellationPending = True Then
                                e.Cancel = True
                                Exit Sub
                            End If
                        Next

                        Works.Clear()
                    End If

                    Works.Add(Work)
                End If

                ImpWork.ReportProgress(CInt((Progress / Total) * 100))

                If ImpWork.CancellationPending = True Then
                    e.Cancel = True
                    Exit Sub
                End If
                Progress = Progress + 1
                rRow = wSheet.Rows.Row(CInt(Progress))
            Loop

            ' Adds the last partial batch, which may be all the rows when there are 1001 or fewer.
            For i As Integer = 0 To Works.Count - 1
                Materials.Works.sData.Add(Works(i).Code, Works.Item(i).GetRow)

                If ImpWork.CancellationPending = True Then
                    e.Cancel = True
                    Exit Sub
                End If
            Next

            Works.Clear()
            Works = Nothing

            Materials.Works.Refresh()

            ' Collects the keys for which Generals.IsFolder reports true, given the full key list,
            ' the position and the table's code delimiter.
            Dim Folders As New List(Of String)(Materials.Works.sData.Keys)
            Dim Codes As New List(Of String)

            For i As Integer = 0 To Folders.Count - 1
                If ObvaNex.Library.Generals.IsFolder(Folders, i, Materials.Works.sData.CodeDelimitation) Then
                    Codes.Add(Folders(i))
                End If
            Next

            If Codes.Count > 0 Then
                ' Folder records are reset in one Updates call: codes blanked, unit defaulted,
                ' prices, rates and multiple zeroed, and price and quantity hidden.
                Dim ValuesDef As New ObvaNex.Library.ValuesDefinition(Materials.Works.sData.Columns)
                ValuesDef.Add("BuildingContract_CodeAffected", "")
                ValuesDef.Add("BuildingContract_CodeEnd", "")
                ValuesDef.Add("Unit", GeneralsMat.Translator.GetDefaultUnit)
                ValuesDef.Add("Price_Purchase", 0.0)
                ValuesDef.Add("Price_RateFG", 0.0)
                ValuesDef.Add("Price_Production", 0.0)
                ValuesDef.Add("Price_RateBen", 0.0)
                ValuesDef.Add("Price_Unit", 0.0)
                ValuesDef.Add("Price_CodeVAT", 0)
                ValuesDef.Add("Price_UnitVAT", 0.0)
                ValuesDef.Add("Price_UnitTTC", 0.0)
                ValuesDef.Add("Quantity_Multiple", 0.0)
                ValuesDef.Add("Hidden", False)
                ValuesDef.Add("HiddenCode", False)
                ValuesDef.Add("HiddenPrice", True)
                ValuesDef.Add("HiddenQty", True)
                ValuesDef.Add("BuildingContract_Hidden", False)
                ValuesDef.Add("BuildingContract_HiddenCode", False)
                ValuesDef.Add("BuildingContract_HiddenPrice", True)
                ValuesDef.Add("BuildingContract_HiddenQty", True)
                ValuesDef.Add("BuildingContract_ClosesCovered", False)
                ValuesDef.Add("BuildingContract_Reserved", False)

                Materials.Works.sData.Updates(Codes.ToArray, ValuesDef)
            End If

        Catch ex As Exception
            ' Same pattern as export: flag cancellation and rethrow so the dialog sees the error.
            e.Cancel = True
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Builds a WorkDefinition from the current rRow through the ByRef Work argument. Mapped fields
    ''' are converted by column type, then missing prices and rates are derived from those present.
    ''' </summary>
    Private Function ExtractValues(ByRef Work As WorkDefinition) As Boolean
        Dim Code As String = ""

        'récupére le code article.
        If Affectations.ContainsKey("Code") = True Then
            ' A Code mapping takes priority over a Reference mapping, and Reference values go
            ' through MakeFormatCode. Either result is cut to 255 characters after outer quotes
            ' are stripped. With neither mapped, every row throws.
            Code = Left(NetStringValue(rRow.Cellules.Cellule(Affectations("Code")).Value), 255)
        ElseIf Affectations.ContainsKey("Reference") = True Then
            Code = Left(Generals.MakeFormatCode(NetStringValue(rRow.Cellules.Cellule(Affectations("Reference")).Value), Materials.Works.sData), 255)
        Else
            Throw New ExceptionTranslated(Library.Translation.Message.LibraryMessage52106, "Code/Reference")
        End If

        Dim Columns As Columns = Materials.Works.GetColumns

        Using Row As New Row()

            For i = 0 To KeysAffectations.Length - 1
                ' Names that resolve to no table column are skipped by the Nothing check.
                Dim Column As ObvaNex.Library.Column = Columns(Columns.IndexOf(KeysAffectations(i)))

                If Column Is Nothing Then Continue For

                ' Affectations holds zero-based indexes while CellulePosition takes 1-based
                ' positions, hence the + 1.
                Dim Cellule As odsCellule = rRow.Cellules.CellulePosition(Affectations.Item(KeysAffectations(i)) + 1)

                Try
                    ' Conversion errors and unlisted column types, which reach Case Else, are
                    ' swallowed by the empty Catch, so that field is simply absent from Row.
                    Select Case Column.Type
                        Case ColumnTypeDefinition.YesNo
                            Row.Add4(KeysAffectations(i), Generals.GetBoolean(Cellule.Value))
                        Case ColumnTypeDefinition.Date
                            Row.Add(KeysAffectations(i), CDate(Cellule.Value))
                        Case ColumnTypeDefinition.Quantity
                            Row.Add3(KeysAffectations(i), Generals.GetDouble(Cellule.Value))
                        Case ColumnTypeDefinition.Integer
                            Row.Add2(KeysAffectations(i), Generals.GetInteger(Cellule.Value))
                        Case ColumnTypeDefinition.Description
                            Dim StrNotes As String = NetStringValue(Cellule.Value)

                            ' Description text is stored as RTF: a valid RTF string is kept, and
                            ' plain text is wrapped by the control before Notes.Rtf is read back.
                            If Column.Name = "Description" OrElse Column.Name = "BuildingContract_Description" Then
                                Using Notes As New RichTextBoxDraw
                                    Try
                                        Notes.Rtf = StrNotes
                                    Catch ex As Exception
                                        Notes.Text = StrNotes
                                    End Try

                                    Row.Add1(KeysAffectations(i), Notes.Rtf)
                                End Using

                            Else
                                ' A positive MaxLength truncates the text; zero or less keeps it
                                ' whole.
                                If Column.MaxLength > 0 Then
                                    If StrNotes.Length > 0 Then
                                        Row.Add1(KeysAffectations(i), Left(StrNotes, Column.MaxLength))
                                    Else
                                        Row.Add1(KeysAffectations(i), StrNotes)
                                    End If
                                Else
                                    Row.Add1(KeysAffectations(i), StrNotes)
                                End If
                            End If
                        Case Else
                            Throw New ExceptionTranslated(Library.Translation.Message.LibraryMessage52317, "Type")
                    End Select
                Catch ex As Exception

                End Try

            Next

            ' A row without a VAT code gets code 0, and its rate comes from VATs.GetRate.
            If Row.ContainsKey("Price_CodeVAT") = False Then
                Row.Add2("Price_CodeVAT", 0)
            End If

            Dim Rate = Materials.VATs.GetRate(Row.Item("Price_CodeVAT"))

            'Si on a un prix achat, il faut calculer le prix de production
            If Row.ContainsKey("Price_Purchase") = True AndAlso Row.ContainsKey("Price_Production") = False Then
                If Row.ContainsKey("Price_RateFG") = True Then
                    Row.Add3("Price_Production", Materials.Plugin.ArroundPrice.GetRounded(Row.Item("Price_Purchase") * (1.0 + (Row.Item("Price_RateFG") / 100.0))))
                Else
                    Row.Add3("Price_Production", CDbl(Row.Item("Price_Purchase")))
                End If
            End If

            'Si on a un prix de production, il faut calculer le prix unitaire
            If Row.ContainsKey("Price_Production") = True AndAlso Row.ContainsKey("Price_Unit") = False Then
                If Row.ContainsKey("Price_RateBen") = True Then
                    Row.Add3("Price_Unit", Materials.Plugin.ArroundPrice.GetRounded(Row.Item("Price_Production") * (1.0 + (Row.Item("Price_RateBen") / 100.0))))
                Else
                    Row.Add3("Price_Unit", CDbl(Row.Item("Price_Production")))
                End If
            End If

            'Si prix unitaire alors prix unitaire TTC
            If Row.ContainsKey("Price_Unit") = True AndAlso Row.ContainsKey("Price_UnitTTC") = False Then
                Row.Add3("Price_UnitTTC", Materials.Plugin.ArroundPrice.GetRounded(Row.Item("Price_Unit") * (1 + (Rate / 100.0))))
            End If

            'Si prix unitaire TTC alors prix unitaire
            If Row.ContainsKey("Price_Unit") = False AndAlso Row.ContainsKey("Price_UnitTTC") = True Then
                Row.Add3("Price_Unit", Materials.Plugin.ArroundPrice.GetRounded(Row.Item("Price_UnitTTC") / (1 + (Rate / 100.0))))
            End If

            'Si prix unitaire alors prix de production
            If Row.ContainsKey("Price_Production") = False AndAlso Row.ContainsKey("Price_Unit") = True Then
                If Row.ContainsKey("Price_RateBen") = True Then
                    Row.Add3("Price_Production", Materials.Plugin.ArroundPrice.GetRounded(Row.Item("Price_Unit") / (1.0 + (Row.Item("Price_RateBen") / 100.0))))
                Else
                    Row.Add3("Price_Production", CDbl(Row.Item("Price_Unit")))
                End If
            End If

            'Si prix de production alors calcul du prix d'achat.
            If Row.ContainsKey("Price_Purchase") = False AndAlso Row.ContainsKey("Price_Production") = True Then
                If Row.ContainsKey("Price_RateFG") = True Then
                    Row.Add3("Price_Purchase", Materials.Plugin.ArroundPrice.GetRounded(Row.Item("Price_Production") / (1.0 + (Row.Item("Price_RateFG") / 100.0))))
                Else
                    Row.Add3("Price_Purchase", CDbl(Row.Item("Price_Production")))
                End If
            End If

            'Si prix unitaire TTC et prix unitaire alors prix unitaire VAT
            If Row.ContainsKey("Price_UnitVAT") = True Then
                Row.Item("Price_UnitVAT") = Row.Item("Price_UnitTTC") - Row.Item("Price_Unit")
            Else
                Row.Add3("Price_UnitVAT", CDbl(Row.Item("Price_UnitTTC") - Row.Item("Price_Unit")))
            End If

            'Si prix achat et prix de production alors calcul du TAR FG
            If Row.ContainsKey("Price_RateFG") = False Then
                If Row.Item3("Price_Purchase") = Row.Item3("Price_Production") Then
                    Row.Add3("Price_RateFG", CDbl(0.0))
                Else
                    Row.Add3("Price_RateFG", Materials.Plugin.ArroundPrice.GetRounded(((Row.Item("Price_Production") / Row.Item("Price_Purchase")) - 1) * 100.0))
                End If
            End If

            'Si prix de production et prix unitaire alors calcul du taux Ben
            If Row.ContainsKey("Price_RateBen") = False Then
                If Row.Item3("Price_Production") = Row.Item3("Price_Unit") Then
                    Row.Add3("Price_RateBen", CDbl(0.0))
                Else
                    Row.Add3("Price_RateBen", Materials.Plugin.ArroundPrice.GetRounded(((Row.Item("Price_Unit") / Row.Item("Price_Production")) - 1) * 100.0))
                End If
            End If

            Work = New WorkDefinition(Materials, Code, Row)
        End Using

        Return True
    End Function

    ''' <summary>
    ''' Strips at most one leading and one trailing double quote, each independently, so a string
    ''' with only an opening quote loses just that quote. A Nothing value throws on StartsWith.
    ''' </summary>
    Private Shared Function NetStringValue(ByVal Value As String) As String
        If Value.StartsWith(Chr(34)) Then
            Value = Value.Substring(1)
        End If

        If Value.EndsWith(Chr(34)) Then
            Value = Value.Substring(0, Value.Length - 1)
        End If

        Return Value
    End Function

    ''' <summary>
    ''' Holds a list of WorkDefinitions and adds each one to Works.sData in StartImport.
    ''' </summary>
    Private Class ThreadImpODS
        Implements IDisposable

        Private Materials As Materials_Class

        Public Sub New(ByRef Materials As Materials_Class)
            Me.Materials = Materials
        End Sub

        ''' <summary>
        ''' Must be filled before StartImport runs.
        ''' </summary>
        Public Values As New List(Of WorkDefinition)

        Public Sub StartImport()
            ' The empty Catch stops at the first failing Add, for example a duplicate code, and
            ' keeps the items already added without reporting an error.
            Try
                For i As Integer = 0 To Values.Count - 1
                    Dim Value As WorkDefinition = Values.Item(i)

                    Materials.Works.sData.Add(Value.Code, Value.GetRow)
                Next
            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' Clears the list and drops the Materials reference, so StartImport cannot run after
        ''' Dispose.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If Values IsNot Nothing Then
                Values.Clear()
                Values = Nothing
            End If

            Materials = Nothing

            GC.SuppressFinalize(Me)
        End Sub
    End Class


#End Region


End Class
