' Writes the catalogue's dimensions, units and works to a pipe-separated text file in code page
' 1252, and reads such a file back into the catalogue. Export and Import each open a
' Library.Progress dialog around a fresh BackgroundWorker whose DoWork handler does the file work,
' then raise the worker's error or a generic message when the dialog does not end with OK. The
' file holds a type line, a code-delimiter line, "dim:" and "+unit:" lines, a header block closed
' by a blank line, then one work record per entry, whose description may span several lines.
' Import parses records in ExtractValues and groups them into ThreadLIS batches, each adding its
' rows on its own thread, and joins them all before refreshing the works. The catalogue, file
' name, culture, delimiter and folder flag are Shared, so every instance and the nested ThreadLIS
' read and overwrite the same values.
Imports ObvaNex.Library

''' --------------------------------------------------------------------------------
''' <summary>
''' Exportation et importation du catalogue au format LIS
''' </summary>
''' <remarks></remarks>
''' --------------------------------------------------------------------------------
<System.Runtime.InteropServices.ComVisible(False)> _
Friend Class ExpImpLIS : Implements System.IDisposable

#Region "Private"

    ''' <summary>Catalogue Materials</summary>
    Private Shared Materials As Materials_Class

    ''' <summary>Nom du fichier</summary>
    Private Shared FileName As String

#End Region

#Region "constantes"

    ''' <summary>Entete du type de fichier</summary>
    Const TypeDocument As String = Chr(3) & "This file is exported by ArchiTECH.PC"

    ''' <summary>Séparateur</summary>
    Const Sep As String = "|"

#End Region

#Region "Variables"

    ''' <summary>Code de la TVA</summary>
    Dim CodeVAT As Integer = 0

    ''' <summary>Taux de la TVA</summary>
    Dim Rate As Double = 0

    ''' <summary>Délimiteur de less code</summary>
    Private Shared Delimiteur As String = "."


#End Region

#Region "Propriétés"

    ''' <summary>
    ''' Culture handed to Generals.GetDouble when import parses unit factors and work prices, so
    ''' numbers in the file are read with "." as the decimal mark rather than the machine's own
    ''' setting.
    ''' </summary>
    Private Shared Culture As System.Globalization.CultureInfo

#End Region

#Region "Constructeurs"

    ''' --------------------------------------------------------------------------
    ''' <summary>
    ''' Constructeur sur une Materials/HQE
    ''' </summary>
    ''' <param name="mMaterials">Materials</param>
    ''' <param name="mFileName">Nom du fichier</param>
    ''' <remarks></remarks>
    ''' --------------------------------------------------------------------------
    Public Sub New(ByRef mMaterials As Materials_Class, ByVal mFileName As String)

        ' Both checks run before any shared field is assigned, so a failed construction leaves the
        ' catalogue and file name of an earlier instance in place.
        If mMaterials Is Nothing Then
            Throw New Library.ExceptionTranslated(Library.Translation.Message.MSG_52308, "Materials_Class")
        End If

        ' Len returns 0 for Nothing as well as for "", so a missing file name is rejected by the
        ' same MSG_52308 check.
        If Len(mFileName) = 0 Then
            Throw New Library.ExceptionTranslated(Library.Translation.Message.MSG_52308, "FileName")
        End If

        ' Materials and FileName are Shared: constructing another ExpImpLIS replaces them for
        ' every existing instance, and ThreadLIS batches reach the catalogue through this same
        ' field.
        Materials = mMaterials
        FileName = mFileName

        ' InvariantCulture is read-only, so it is cloned to get an instance whose NumberFormat can
        ' be changed.
        Culture = DirectCast(System.Globalization.CultureInfo.InvariantCulture.Clone(), System.Globalization.CultureInfo)
        Culture.NumberFormat.NumberDecimalSeparator = "."

    End Sub

#End Region

#Region "IDisposable Members"

    ''' <summary>
    ''' Only the shared catalogue and culture are cleared; FileName, Delimiteur and IsFolder keep
    ''' their values, and because the fields are Shared any other live instance loses its catalogue
    ''' as well.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose

        Materials = Nothing
        Culture = Nothing
        GC.SuppressFinalize(Me)

    End Sub

#End Region

#Region "Exportation"

    ''' <summary>
    ''' A new worker is assigned on each Export; WithEvents plus the Handles clause binds
    ''' ExpWork_DoWork to whichever worker the field holds at that moment.
    ''' </summary>
    Private WithEvents ExpWork As System.ComponentModel.BackgroundWorker

    ''' --------------------------------------------------------------------------
    ''' <summary>
    ''' Permet de lancer l'exportation d'un catalogue
    ''' </summary>
    ''' <remarks></remarks>
    ''' --------------------------------------------------------------------------
    Public Sub Export(ByVal SelectionOnly As Boolean)

        Using Progress As New Library.Progress(GeneralsMat.Translator.Translate(Translation.Message.MSG_52313), True, True, Materials.Plugin.MultiThread, True)

            ' DoWork exports every work when Selections is empty and only selected works
            ' otherwise, so a full export first clears the selection to force the all-rows branch;
            ' with SelectionOnly the current selection is the filter, and an empty one still
            ' exports everything.
            If (Not SelectionOnly) AndAlso (Not Materials.Works.Selections Is Nothing) AndAlso (Materials.Works.Selections.Count <> 0) Then
                Materials.Works.Selections.DeSelectAll()
            End If

            ExpWork = New System.ComponentModel.BackgroundWorker
            ' ExpWork_DoWork runs when this worker is started and writes the whole file on the
            ' worker's thread.
            Progress.Add(ExpWork, GeneralsMat.Translator.Translate(Library.Translation.Message.MSG_52312))

            ' Any result other than OK becomes an exception: the worker's own error when
            ' Progress.Response carries one, MSG_52314 otherwise.
            If Progress.ShowDialog = Windows.Forms.DialogResult.OK Then
            Else
                If Not Progress.Response Is Nothing AndAlso Not Progress.Response.Error Is Nothing Then
                    Throw Progress.Response.Error
                Else
                    Throw New Library.ExceptionTranslated(Translation.Message.MSG_52314)
                End If
            End If

        End Using

    End Sub

    ''' --------------------------------------------------------------------------
    ''' <summary>
    ''' Execute d'exportation
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    ''' --------------------------------------------------------------------------
    Private Sub ExpWork_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles ExpWork.DoWork

        ' The catch sets e.Cancel and rethrows; BackgroundWorker captures an exception that leaves
        ' DoWork and reports it as the run's error, which Export can then raise from
        ' Progress.Response.Error.
        Try

            Dim Works_sData As ObvaNex.Library.ITable1 = Nothing
            Dim Works_Keys() As String = Nothing

            ' Lower-cased code of every unit written in the dimension section; each exported
            ' work's unit must appear here, so the file never lists a work whose unit it does not
            ' define.
            Dim CodeUnits As New System.Collections.Generic.List(Of String)
            Dim Line As New System.Text.StringBuilder
            Dim NbTotal, Nb As Integer

            Const Separator As String = "|"

            Using Rich As New RichTextBoxDraw

                ' Overwrites any existing file (append is False); the code page matches the
                ' StreamReader in ImpWork_DoWork.
                Using LISStreamWriter As New System.IO.StreamWriter(FileName, False, System.Text.Encoding.GetEncoding(1252))

                    With LISStreamWriter

                        ' Import compares its first line with TypeDocument character for character
                        ' and rejects the file on any difference.
                        .WriteLine(TypeDocument) 'DT=43 Nom Métier?
                        ' Import reads this second line back as the code delimiter, which is why
                        ' work codes below are rewritten to use ".".
                        .WriteLine(".") 'DL=SL Sidelink (info qui n'est pas présente dans cette version)

                        ' First section: one "dim:" line per dimension carrying its base unit,
                        ' followed by a "+unit:" line for each of its other units.
                        Works_sData = Materials.Dimensions.sData
                        Works_Keys = Materials.Dimensions.KeysDimension

                        If Works_Keys Is Nothing OrElse Works_Keys.Length = 0 Then
                            ' A catalogue without dimensions aborts before any unit or work is
                            ' written, leaving only the two header lines in the file.
                            Throw New Library.ExceptionTranslated(Library.Translation.Message.MSG_52309)
                        Else

                            For NbTotal = 0 To Works_Keys.Length - 1

                                Using srcRow As Library.Row = Works_sData.Rows(Works_Keys(NbTotal))

                                    ' KeysUnits gives the row keys of this dimension's units in
                                    ' the same sData table; a dimension whose list is Nothing is
                                    ' skipped and writes nothing.
                                    Dim sKeys() As String = Materials.Dimensions.KeysUnits(Works_Keys(NbTotal))

                                    If sKeys Is Nothing Then
                                    Else
                                        Dim Unit As Library.Row = Nothing
                                        ' Line is shared by all dimensions, so it is emptied
                                        ' before each one; its length afterwards tells whether a
                                        ' base unit was found.
                                        Line.Clear()

                                        For Nb = 0 To sKeys.Length - 1
                                            Unit = Works_sData.Rows(sKeys(Nb))

                                            ' The base unit is the first unit whose Factor is
                                            ' exactly 1.0. Example: dimension "Length" with unit
                                            ' "M" titled "Metre" at factor 1 gives
                                            ' "dim:Length;m;Metre".
                                            If Unit.Item("Factor") = 1.0# Then
                                                Line.Append("dim:" & srcRow.Item("Title") & ";" & Unit.Item("Unit").ToString.ToLower & ";" & Unit.Item("Title"))
                                                Exit For
                                            End If
                                        Next

                                        ' An empty unit list, or one without a factor-1 unit,
                                        ' leaves Line empty and aborts the whole export with
                                        ' MSG_52310 naming the dimension.
                                        If Line.Length = 0 Then
                                            Throw New Library.ExceptionTranslated(Translation.Message.MSG_52310, srcRow.Item("Title"))
                                        End If

                                        ' After Exit For, Unit still holds the base unit row; it
                                        ' is recorded here and used below as the one row to skip.
                                        CodeUnits.Add(Unit.Item("Unit").ToString.ToLower)

                                        .WriteLine(Line.ToString)

                                        For Nunit1 As Integer = 0 To sKeys.Length - 1
                                            Dim dest As Library.Row = Works_sData.Rows(sKeys(Nunit1))

                                            ' Comparing codes excludes only the base unit itself;
                                            ' every other unit of the dimension, whatever its
                                            ' factor, becomes a "+unit:" line.
                                            If dest.Item("Code") <> Unit.Item("Code") Then
                                                ' Format follows the current culture, hence the
                                                ' comma-to-dot replace; the pattern keeps one to six
                                                ' decimals, e.g. factor 0.01 gives
                                                ' "+unit:cm;Centimetre;0.01" and 1000 gives
                                                ' "1000.0".
                                                .WriteLine("+unit:" & dest.Item("Unit").ToString.ToLower & ";" & dest.Item("Title") & ";" & Replace(Format(CDbl(dest.Item("Factor")), "###0.0#####"), ",", "."))
                                                CodeUnits.Add(dest.Item("Unit").ToString.ToLower)
                                            End If

                                        Next

                                        Unit = Nothing

                                    End If

                                End Using

                                ' The percentage uses the index before the row is finished, e.g.
                                ' key 3 of 12 reports CInt(3 / 12 * 100) = 25, so this pass never
                                ' reaches 100.
                                Me.ExpWork.ReportProgress(CInt(NbTotal / Works_Keys.Length * 100))

                            Next


                        End If

                        ' Second section: from here Works_sData and Works_Keys describe the works
                        ' table, not the dimensions.
                        Works_sData = Materials.Works.sData
                        Works_Keys = Materials.Works.Keys

                        ' The embedded vbCrLf makes this one call write two "market:" lines;
                        ' import skips both while looking for "code format:".
                        .WriteLine("market:FFT" & vbCrLf & "market: QP")
                        ' Header naming the long text fields; import skips this line as well.
                        .WriteLine("long text names:" & "Description" & Separator & "Titre1" & Separator & "Titre2" & Separator & "Reference")
                        ' Without a code format this line is omitted, and import then sets the
                        ' works table's CodeFormat to "".
                        If Works_sData.CodeFormat Is Nothing OrElse Works_sData.CodeFormat.Length = 0 Then
                        Else

                            Line.Clear()
                            Line.Append("code format:")

                            ' Normalising the table delimiter to "." lets the loop split segments
                            ' on "." alone; e.g. "##-###" with delimiter "-" becomes "##.###".
                            Dim ValFormatCOde As String = Works_sData.CodeFormat.Replace(Works_sData.CodeDelimitation, ".")
                            Dim F As Integer

                            ' Each segment's length becomes one "%.<n>i" item, items joined by
                            ' "."; "##.###" gives "code format:%.2i.%.3i". The loop stops at the
                            ' first segment of length 0.
                            For Nb = 0 To ValFormatCOde.Length
                                F = Generals.GetValPos(ValFormatCOde, Nb, ".").Length
                                If F = 0 Then Exit For
                                If Nb > 0 Then
                                    Line.Append(".%." & F & "i")
                                Else
                                    Line.Append("%." & F & "i")
                                End If
                            Next

                            .WriteLine(Line.ToString)

                            'Code format:%.1i.%.2i
                        End If
                        ' The blank line closes the header; import reads up to the first empty
                        ' line before treating lines as work records.
                        .WriteLine("")

                        ' An empty works table aborts with MSG_52354, after the dimension section
                        ' has already been written.
                        If Works_Keys Is Nothing OrElse Works_Keys.Length = 0 Then
                            Throw New Library.ExceptionTranslated(Library.Translation.Message.MSG_52354)
                        End If

                        If Works_Keys Is Nothing Then
                        Else

                            ' The two branches below hold the same record writer: this one writes
                            ' every work, the other only keys found in Selections; both follow
                            ' Works_Keys order, and a layout change must be made in both.
                            If Materials.Works.Selections Is Nothing OrElse Materials.Works.Selections.Count = 0 Then

                                For NbTotal = 0 To Works_Keys.Length - 1

                                    Using work_row As Library.Row = Works_sData.Rows(Works_Keys(NbTotal))

                                        'code
                                        If Works_sData.CodeDelimitation <> "." Then
                                            ' First field, the code in "." form: existing dots are
                                            ' dropped so they cannot pass for delimiters, then the
                                            ' table delimiter becomes "." and "|" is stripped.
                                            ' Example: delimiter "-" and code "A.1-02" give
                                            ' "A1.02|".
                                            .Write(work_row.Item("Code").ToString.Replace(".", "").Replace(Works_sData.CodeDelimitation, ".").Replace(Separator, "") & Separator)
                                        Else
                                            .Write(work_row.Item("Code").ToString.Replace(Separator, "") & Separator)
                                        End If

                                        'TITRE1||Titre2
                                        If Len(work_row.Item("Title")) = 0 Then
                                            ' An empty title is written as "-"; otherwise the
                                            ' title is cut to 79 characters and "|" removed. The
                                            ' doubled separator leaves the second title field
                                            ' empty.
                                            .Write("-" & Separator & Separator)
                                        Else
                                            .Write(Left(CStr(work_row.Item("Title")), 79).Replace(Separator, "") & Separator & Separator)
                                        End If

                                        'Unitée|PU|Taux de revision|vide|Catégorie de variation|Quantité|Livré|categorie d'approvisionnement
                                        If CodeUnits.IndexOf(work_row.Item1("Unit").ToLower) < 0 Then
                                            ' A work whose unit is missing from CodeUnits aborts
                                            ' the whole export with MSG_52311.
                                            Throw New Library.ExceptionTranslated(Translation.Message.MSG_52311, work_row.Item("Unit"))
                                        Else
                                            If work_row.IndexOfKey("Price_Unit") >= 0 Then
                                                ' Writes price|unit|1.00|;; with "." as the price's
                                                ' decimal mark; a missing Price_Unit column writes
                                                ' 0.0. The "|;" pair is what ExtractValues splits on
                                                ' to find where the description block starts.
                                                .Write(work_row.Item("Price_Unit").ToString.Replace(",", ".") & Separator & work_row.Item("Unit").ToString.ToLower & Separator & "1.00" & Separator & ";;")
                                            Else
                                                .Write("0.0" & Separator & work_row.Item("Unit").ToString.ToLower & Separator & "1.00" & Separator & ";;")
                                            End If

                                            ' The description may be RTF or plain text: the RTF
                                            ' setter is tried first, then plain text, and a value
                                            ' neither accepts leaves the box empty so no text is
                                            ' written.
                                            If work_row.IndexOfKey("Description") >= 0 Then
                                                Try
                                                    Rich.Rtf = work_row.Item("Description").ToString
                                                Catch exRtf As Exception
                                                    Try
                                                        Rich.Text = work_row.Item("Description").ToString
                                                    Catch exTxt As Exception
                                                        Rich.Text = ""
                                                    End Try
                                                End Try

                                                If Rich.TextLength > 0 Then
                                                    ' Only plain text reaches the file: "|" removed so
                                                    ' it cannot end the field, CR removed and each LF
                                                    ' widened to CRLF so every line ends alike, vertical
                                                    ' tabs dropped. A multi-line description makes the
                                                    ' record span several file lines, which import
                                                    ' rejoins.
                                                    LISStreamWriter.Write(Rich.Text.Replace(Separator, "").Replace(vbCr, "").Replace(vbLf, vbCrLf).Replace(vbVerticalTab, ""))
                                                End If
                                            End If

                                            ' Three separators leave two empty fields between
                                            ' description and reference, giving import the four
                                            ' fields it requires. Example record:
                                            ' "A1.02|Wall||12.5|m2|1.00|;;Plaster|||R-7"; without
                                            ' a Reference column it ends in "|||".
                                            .Write(Separator & Separator & Separator & "")
                                            If work_row.IndexOfKey("Reference") >= 0 Then
                                                .Write(work_row.Item("Reference").ToString.Replace(Separator, ""))
                                            End If
                                            .WriteLine("")


                                        End If

                                        ' Checked once per row: on cancel e.Cancel is set and the
                                        ' loop stops, and the rows already written stay in the
                                        ' file when the writer closes.
                                        Me.ExpWork.ReportProgress(CInt(NbTotal / Works_Keys.Length * 100))
                                        If Me.ExpWork.CancellationPending Then e.Cancel = True : Exit For

                                    End Using

                                Next


                            Else

                                For NbTotal = 0 To Works_Keys.Length - 1

                                    ' Selection membership is tested by key, one key at a time, so
                                    ' works are written in Works_Keys order rather than selection
                                    ' order.
                                    If Materials.Works.Selections.ContainsKey(Works_Keys(NbTotal)) Then

                                        Using selected_row As Library.Row = Works_sData.Rows(Works_Keys(NbTotal))

                                            'code
                                            If Works_sData.CodeDelimitation <> "." Then
                                                ' Same code conversion as in the all-rows branch, so
                                                ' import reads codes from both branches identically.
                                                .Write(selected_row.Item("Code").ToString.Replace(".", "").Replace(Works_sData.CodeDelimitation, ".").Replace(Separator, "") & Separator)
                                            Else
                                                .Write(selected_row.Item("Code").ToString.Replace(Separator, "") & Separator)
                                            End If

                                            'TITRE1||Titre2
                                            If Len(selected_row.Item("Title")) = 0 Then
                                                .Write("-" & Separator & Separator)
                                            Else
                                                .Write(Left(CStr(selected_row.Item("Title")), 79).Replace(Separator, "") & Separator & Separator)
                                            End If

                                            'Unitée|PU|Taux de revision|vide|Catégorie de variation|Quantité|Livré|categorie d'approvisionnement
                                            If CodeUnits.IndexOf(selected_row.Item1("Unit").ToLower) < 0 Then
                                                Throw New Library.ExceptionTranslated(Translation.Message.MSG_52311, selected_row.Item("Unit"))
                                            Else
                                                If selected_row.IndexOfKey("Price_Unit") >= 0 Then
                                                    .Write(selected_row.Item("Price_Unit").ToString.Replace(",", ".") & Separator & selected_row.Item("Unit").ToString.ToLower & Separator & "1.00" & Separator & ";;")
                                                Else
                                                    .Write("0.0" & Separator & selected_row.Item("Unit").ToString.ToLower & Separator & "1.00" & Separator & ";;")
                                                End If

                                                If selected_row.IndexOfKey("Description") >= 0 Then
                                                    Try
                                                        Rich.Rtf = selected_row.Item("Description").ToString
                                                    Catch exRtf As Exception
                                                        Try
                                                            Rich.Text = selected_row.Item("Description").ToString
                                                        Catch exTxt As Exception
                                                            Rich.Text = ""
                                                        End Try
                                                    End Try

                                                    If Rich.TextLength > 0 Then
                                                        LISStreamWriter.Write(Rich.Text.Replace(Separator, "").Replace(vbCr, "").Replace(vbLf, vbCrLf).Replace(vbVerticalTab, ""))
                                                    End If

                                                End If

                                                .Write(Separator & Separator & Separator & "")
                                                If selected_row.IndexOfKey("Reference") >= 0 Then
                                                    .Write(selected_row.Item("Reference").ToString.Replace(Separator, ""))
                                                End If
                                                .WriteLine("")


                                            End If
                                        End Using

                                    End If

                                    ' Progress and cancellation run for every key, selected or
                                    ' not, so the percentage tracks position in Works_Keys.
                                    Me.ExpWork.ReportProgress(CInt(NbTotal / Works_Keys.Length * 100))
                                    If Me.ExpWork.CancellationPending Then e.Cancel = True : Exit For

                                Next

                            End If

                        End If

                        .Close()
                        .Dispose()

                    End With

                End Using

            End Using

            CodeUnits.Clear()

        Catch Ex As Exception
            ' Once the exception leaves DoWork, BackgroundWorker reports it as the run's error;
            ' e.Cancel set beforehand does not turn it into a plain cancellation.
            e.Cancel = True
            Throw Ex
        End Try

    End Sub

#End Region

#Region "Importation"
    ''' <summary>
    ''' Import's worker, replaced on each Import and bound to ImpWork_DoWork like ExpWork.
    ''' </summary>
    Private WithEvents ImpWork As System.ComponentModel.BackgroundWorker

    ''' <summary>Est un fichier type Materials</summary>
    Private Shared IsFolder As Boolean

    ''' --------------------------------------------------------------------------
    ''' <summary>
    ''' Permet de lancer l'importation d'un fichier
    ''' </summary>
    ''' <remarks></remarks>
    ''' --------------------------------------------------------------------------
    Public Sub Import(ByVal mIsFolder As Boolean)

        ' IsFolder chooses between replace and merge: False empties the dimension, link and works
        ' tables before loading, True adds to what is already there.
        IsFolder = mIsFolder

        Using Progress As New Library.Progress(GeneralsMat.Translator.Translate(Translation.Message.MSG_52316), True, True, Materials.Plugin.MultiThread, True)

            ImpWork = New System.ComponentModel.BackgroundWorker
            Progress.Add(ImpWork, GeneralsMat.Translator.Translate(Translation.Message.MSG_52315))

            ' Same error handling as Export; only after a successful dialog is the catalogue
            ' refreshed.
            If Progress.ShowDialog = Windows.Forms.DialogResult.OK Then
            Else
                If Not Progress.Response Is Nothing AndAlso Not Progress.Response.Error Is Nothing Then
                    Throw Progress.Response.Error
                Else
                    Throw New Library.ExceptionTranslated(Translation.Message.MSG_52314)
                End If
            End If

        End Using
        'Rafraichit Materials.works
        Materials.Refesh()

    End Sub

    ''' --------------------------------------------------------------------------
    ''' <summary>
    ''' Execute de l'importation
    ''' </summary>
    ''' <param name="sender">Origine de l'appel</param>
    ''' <param name="e">Arguments</param>
    ''' <remarks></remarks>
    ''' --------------------------------------------------------------------------
    Private Sub ImpWork_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles ImpWork.DoWork

        ' These live outside the Try so the catch can abort running batch threads and clear both
        ' lists.
        Dim TotalLength As Long = 0
        Dim ListOfThreads As System.Collections.Generic.List(Of System.Threading.Thread)
        Dim CurrentPosition As Long = 0
        Dim Threads As System.Collections.Generic.List(Of ThreadLIS) = Nothing
        ListOfThreads = Nothing

        Materials.Dimensions.CheckTableEnd()

        Try

            Dim CodeBarre As String
            Dim Thread As ThreadLIS
            Dim LastDimension As DimensionDefinition
            Dim ValeurWork As String
            Dim ListOfThreadCurrent As System.Threading.Thread
            Dim Work As WorkDefinition

            Using Reader As New System.IO.StreamReader(FileName, System.Text.Encoding.GetEncoding(1252))

                ' Progress compares characters read against the stream's byte length; line breaks
                ' are not counted, so the figure is approximate.
                TotalLength = Reader.BaseStream.Length

                'Read line
                CodeBarre = Reader.ReadLine()
                CurrentPosition += Len(CodeBarre)
                If CodeBarre <> TypeDocument Then Throw New Library.ExceptionTranslated(Translation.Message.MSG_52317, FileName)

                'Read line '.'
                Delimiteur = Reader.ReadLine
                If Delimiteur Is Nothing Then Throw New Library.ExceptionTranslated(Translation.Message.MSG_52317, FileName)
                CurrentPosition += Delimiteur.Length

                Me.ImpWork.ReportProgress(CInt(CurrentPosition / TotalLength * 100))

                ' Clearing happens only after both header lines are validated, so a file of the
                ' wrong type leaves the catalogue untouched.
                If IsFolder = False Then
                    With Materials

                        ' A failure while clearing dimensions is ignored; failures on the link
                        ' tables or works are wrapped in MSG_52319 with the translated table name
                        ' and stop the import.
                        Try : .Dimensions.sData.RemoveAll() : Catch : End Try

                        ' Each table is cleared only when it exists and holds rows.
                        If (Not .Works.sDataWorksLink Is Nothing) AndAlso (.Works.sDataWorksLink.Count > 0) Then
                            Try
                                .Works.sDataWorksLink.RemoveAll()
                            Catch ex As Exception
                                Throw New Library.ExceptionTranslated(Translation.Message.MSG_52319, ex, GeneralsMat.Translator.Translate(Translation.Message.MSG_52009))
                            End Try

                        End If

                        If (Not .Works.sDataArticlesLink Is Nothing) AndAlso (.Works.sDataArticlesLink.Count > 0) Then
                            Try
                                .Works.sDataArticlesLink.RemoveAll()
                            Catch ex As Exception
                                Throw New Library.ExceptionTranslated(Translation.Message.MSG_52319, ex, GeneralsMat.Translator.Translate(Translation.Message.MSG_52010))
                            End Try

                        End If

                        If (Not .Works.sDataTechnicalSpecificationsLink Is Nothing) AndAlso (.Works.sDataTechnicalSpecificationsLink.Count > 0) Then
                            Try
                                .Works.sDataTechnicalSpecificationsLink.RemoveAll()
                            Catch ex As Exception
                                Throw New Library.ExceptionTranslated(Translation.Message.MSG_52319, ex, GeneralsMat.Translator.Translate(Translation.Message.MSG_52011))
                            End Try
                        End If

                        If (Not .Works.sDataContractorsLink Is Nothing) AndAlso (.Works.sDataContractorsLink.Count > 0) Then
                            Try
                                .Works.sDataContractorsLink.RemoveAll()
                            Catch ex As Exception
                                Throw New Library.ExceptionTranslated(Translation.Message.MSG_52319, ex, GeneralsMat.Translator.Translate(Translation.Message.MSG_52012))
                            End Try
                        End If

                        If (Not .Works.sData Is Nothing) AndAlso (.Works.sData.Count > 0) Then
                            Try
                                .Works.sData.RemoveAll()
                            Catch ex As Exception
                                Throw New Library.ExceptionTranslated(Translation.Message.MSG_52319, ex, GeneralsMat.Translator.Translate(Translation.Message.MSG_52002))
                            End Try
                        End If

                    End With
                End If

                'Read line and suppress CR 
                CodeBarre = Reader.ReadLine()
                If CodeBarre Is Nothing Then Throw New Library.ExceptionTranslated(Translation.Message.MSG_52317, FileName)
                CurrentPosition += CodeBarre.Length

                Materials.Dimensions.CheckTable()

                ' LastDimension is the dimension that following "+unit:" lines attach to; every
                ' "dim:" line sets it.
                LastDimension = Nothing
                'import des dimensions/unitées
                While CodeBarre.StartsWith("dim:") Or CodeBarre.StartsWith("+unit:")
                    Dim Dimension_val As String
                    Dim Dimension_Title As String
                    Dim Dimension_Unit As String
                    Dim Dimension As UnitDefinition
                    ' "dim:" fields as export writes them: 0 dimension title, 1 base unit code, 2
                    ' unit title. Mid is 1-based, so Mid(..., 5) drops the four characters of
                    ' "dim:".
                    If CodeBarre.StartsWith("dim:") Then
                        Dimension_val = Mid(CodeBarre, 5)
                        Dimension_Title = Generals.GetValPos(Dimension_val, 1, ";").ToLower
                        ' Lookup is by unit code, not dimension title: an existing base unit
                        ' reuses its dimension through Parent.Parent, otherwise a new dimension is
                        ' created. Example: "dim:Length;m;Metre" on an empty catalogue creates
                        ' "Length" with base unit "m".
                        Dimension = Materials.Dimensions.Units(Materials.Dimensions.GetCodeOfUnit(Dimension_Title))

                        If Dimension Is Nothing Then
                            LastDimension = ImportAddDimension(Generals.GetValPos(Dimension_val, 0, ";"), Generals.GetValPos(Dimension_val, 2, ";"), Dimension_Title)
                        Else
                            LastDimension = Dimension.Parent.Parent
                        End If

                    Else
                        ' "+unit:" fields: 0 unit code, 1 title, 2 factor; Mid(..., 7) drops the
                        ' six characters of "+unit:".
                        Dimension_val = Mid(CodeBarre, 7)
                        Dimension_Unit = Generals.GetValPos(Dimension_val, 0, ";").ToLower

                        'Recher si le matérieu existe déja 
                        If Materials.Dimensions.Units(Materials.Dimensions.GetCodeOfUnit(Dimension_Unit)) Is Nothing Then
                            ' A unit already known by its code is skipped, factor included; a new
                            ' one needs a "dim:" line before it, else MSG_52330.
                            If LastDimension Is Nothing Then
                                Throw New Library.ExceptionTranslated(Translation.Message.MSG_52330, Dimension_Unit)
                            Else
                                ' The factor is parsed with the "." culture, e.g. "0.01" gives
                                ' 0.01 whatever the machine's decimal mark.
                                ImportAddUnit(LastDimension, Generals.GetValPos(Dimension_val, 1, ";"), Dimension_Unit, Generals.GetDouble(Generals.GetValPos(Dimension_val, 2, ";"), Culture))
                            End If
                        End If

                    End If


                    ' Reaching the end of the file here returns from DoWork at once: no works are
                    ' read and the folder defaults below are not applied.
                    If Reader.EndOfStream Then
                        Exit Sub
                    Else
                        CodeBarre = Reader.ReadLine()
                        CurrentPosition += CodeBarre.Length
                        Me.ImpWork.ReportProgress(CInt(CurrentPosition / TotalLength * 100))
                    End If

                End While

                ' Chooses the VAT used for every imported price: CodeVAT starts at 0, and when no
                ' VAT is listed under "0" the VATs(0) entry supplies both code and rate.
                Materials.VATs.CheckTable()

                If Materials.VATs.IndexOf(CStr(CodeVAT)) < 0 Then
                    CodeVAT = Materials.VATs(0).Code
                    Rate = Materials.VATs(0).Rate
                Else
                    Rate = Materials.VATs(CodeVAT).Rate
                End If

                ' Skips the "market:" and "long text names:" lines until "code format:" or the
                ' blank line that ends the header.
                While CodeBarre.Length > 0 AndAlso Not CodeBarre.StartsWith("code format:")
                    If Reader.EndOfStream Then
                        Exit Sub
                    Else
                        CodeBarre = Reader.ReadLine()
                        CurrentPosition += CodeBarre.Length
                        Me.ImpWork.ReportProgress(CInt(CurrentPosition / TotalLength * 100))
                    End If
                End While

                ' The works table adopts the file's delimiter together with the converted format,
                ' so codes and format agree; without the line the format is cleared.
                If CodeBarre.Length > 0 AndAlso CodeBarre.StartsWith("code format:") Then
                    Materials.Works.sData.CodeDelimitation = Delimiteur
                    CodeBarre = CodeBarre.Substring(Len("code format:"))
                    Materials.Works.sData.CodeFormat = GetFormatCodeFromLISFile(CodeBarre, Delimiteur)
                Else
                    Materials.Works.sData.CodeFormat = ""
                End If

                ' Skips the remaining header lines; the loop stops on the empty line, which
                ' becomes the first text handed to ExtractValues and is rejected there.
                While CodeBarre.Length > 0
                    If Reader.EndOfStream Then
                        Exit Sub
                    Else
                        CodeBarre = Reader.ReadLine()
                        CurrentPosition += CodeBarre.Length
                        Me.ImpWork.ReportProgress(CInt(CurrentPosition / TotalLength * 100))
                    End If
                End While


                ' Parsed works are collected into ThreadLIS batches, each started on its own
                ' thread once full, so reading the file overlaps with adding rows.
                Threads = New List(Of ThreadLIS)
                Threads.Add(New ThreadLIS)

                ValeurWork = ""
                Work = Nothing
                Thread = Threads.Item(0)
                ListOfThreads = New System.Collections.Generic.List(Of System.Threading.Thread)

                ' Lines accumulate in ValeurWork, joined by CRLF, until ExtractValues accepts the
                ' text as a whole record; a description spanning lines keeps its breaks, and
                ' ValeurWork is cleared only after success.
                While Reader.EndOfStream = False
                    If ValeurWork <> "" Then
                        ValeurWork &= vbCrLf & CodeBarre
                    Else
                        ValeurWork &= CodeBarre
                    End If

                    If ExtractValues(ValeurWork, Work) Then
                        ' The size check precedes the add, so a batch starts once it holds 601
                        ' works and the new work opens a fresh batch. Example: 1,500 works give
                        ' batches of 601, 601 and 298, the last started after the loop.
                        If Thread.Values.Count > 600L Then
                            ListOfThreadCurrent = New System.Threading.Thread(AddressOf Thread.StartImport)
                            ListOfThreadCurrent.Start()
                            ListOfThreads.Add(ListOfThreadCurrent)

                            Threads.Add(New ThreadLIS)
                            Thread = Threads.Item(Threads.Count - 1)
                        End If

                        Thread.Values.Add(Work)

                        ValeurWork = ""
                    End If

                    ' The last line read here is handled after the loop, because EndOfStream is
                    ' already true once it has been read.
                    CodeBarre = Reader.ReadLine()
                    CurrentPosition += CodeBarre.Length
                    Me.ImpWork.ReportProgress(CInt(CurrentPosition / TotalLength * 100))

                    'Annulation de la tache
                    If Me.ImpWork.CancellationPending Then
                        'Indique à la tache appelante que l'opération a été abandonnée
                        e.Cancel = True
                        ' On cancel the reader is closed and started batches are joined, not
                        ' stopped, so their works are already in the table; works in the unstarted
                        ' current batch are dropped.
                        Try : Reader.Close() : Catch Ex As Exception : End Try
                        For X As Integer = 0 To ListOfThreads.Count - 1
                            ListOfThreads.Item(X).Join()
                        Next
                        Exit Sub
                    End If
                End While

                ' Same step as inside the loop, for the file's final line.
                If ValeurWork <> "" Then
                    ValeurWork &= vbCrLf & CodeBarre
                Else
                    ValeurWork &= CodeBarre
                End If

                If ExtractValues(ValeurWork, Work) Then
                    If Thread.Values.Count > 600L Then
                        ListOfThreadCurrent = New System.Threading.Thread(AddressOf Thread.StartImport)
                        ListOfThreadCurrent.Start()
                        ListOfThreads.Add(ListOfThreadCurrent)

                        Threads.Add(New ThreadLIS)
                        Thread = Threads.Item(Threads.Count - 1)
                    End If

                    Thread.Values.Add(Work)

                    ValeurWork = ""
                End If

                ' The last batch is always started, even when it holds no works.
                ListOfThreadCurrent = New System.Threading.Thread(AddressOf Thread.StartImport)
                ListOfThreadCurrent.Start()
                ListOfThreads.Add(ListOfThreadCurrent)

                Reader.Close()

            End Using


            ' Every batch must finish before Works.Refresh and the folder update read the works
            ' table.
            For X As Integer = 0 To ListOfThreads.Count - 1
                ListOfThreads.Item(X).Join()
            Next
            ListOfThreads.Clear()
            Threads.Clear()

            Materials.Works.Refresh()

            'Mise à jour de la facturation
            Dim keys_Folder As New List(Of String)(Materials.Works.sData.Keys)
            ' Keys for which Generals.IsFolder returns true, tested against the full key list and
            ' the table's delimiter, receive the folder defaults below.
            Dim keys As New List(Of String)
            For X As Integer = 0 To keys_Folder.Count - 1
                If Generals.IsFolder(keys_Folder, X, Materials.Works.sData.CodeDelimitation) Then
                    keys.Add(keys_Folder.Item(X))
                End If
            Next

            If keys.Count > 0 Then

                ' One Updates call writes the same defaults to all those keys: default unit, zero
                ' prices, VAT code 0, price and quantity hidden, code and row shown; imported
                ' works instead have HiddenPrice and HiddenQty False.
                Using values As New ValuesDefinition(Materials.Works.sData.Columns)

                    'valeurs par défaut
                    values.Add("BuildingContract_CodeAffected", "")
                    values.Add("BuildingContract_CodeEnd", "")
                    'Valeur de base
                    values.Add("Unit", GeneralsMat.Translator.GetDefaultUnit)
                    values.Add("Price_Purchase", 0.0#)
                    values.Add("Price_RateFG", 0.0#)
                    values.Add("Price_Production", 0.0#)
                    values.Add("Price_RateBen", 0.0#)
                    values.Add("Price_Unit", 0.0#)

                    values.Add("Price_CodeVAT", 0)
                    values.Add("Price_UnitVAT", 0.0#)
                    values.Add("Price_UnitTTC", 0.0#)
                    values.Add("Quantity_Multiple", 0.0#)

                    values.Add("Hidden", False)
                    values.Add("HiddenCode", False)
                    values.Add("HiddenPrice", True)
                    values.Add("HiddenQty", True)

                    values.Add("BuildingContract_Hidden", False)
                    values.Add("BuildingContract_HiddenCode", False)
                    values.Add("BuildingContract_HiddenPrice", True)
                    values.Add("BuildingContract_HiddenQty", True)
                    values.Add("BuildingContract_ClosesCovered", False)
                    values.Add("BuildingContract_Reserved", False)
                    Materials.Works.sData.Updates(keys.ToArray, values)
                End Using

            End If


        Catch Ex As Exception
            ' On failure e.Cancel is set, batch threads still in the Running state are aborted,
            ' both lists are cleared and the exception is rethrown for the worker to report.
            e.Cancel = True

            If ListOfThreads Is Nothing Then
            Else
                For X As Integer = 0 To ListOfThreads.Count - 1
                    If ListOfThreads.Item(X).ThreadState = Threading.ThreadState.Running Then
                        ListOfThreads.Item(X).Abort()
                    End If
                Next
                ListOfThreads.Clear()
            End If

            If Threads Is Nothing Then
            Else
                Threads.Clear()
            End If
            Throw Ex
        End Try

    End Sub


    ''' <summary>
    ''' Returns False while Text is not yet a whole record, leaving Work as it was; on True, Work is
    ''' a new WorkDefinition built from the code and row values. Expected text:
    ''' code|title1|title2|price|unit|...|;;description|||reference.
    ''' </summary>
    Private Function ExtractValues(ByVal Text As String, ByRef Work As WorkDefinition) As Boolean

        ' Splits at "|;": part 0 holds the fixed fields, the rest the description block; text
        ' without "|;" is incomplete.
        Dim ValuesNoDescriptions() As String = Split(Text, "|;") 'sparation avec déscription ou pas
        If ValuesNoDescriptions.Length < 2 Then
            Return False
        End If
        Dim ValuesNoDescription() As String = Split(ValuesNoDescriptions(0), "|")  'Début de sparation avec déscription
        ' At least six "|" fields are required, though only 0, 1, 3 and 4 are read.
        If ValuesNoDescription.Length < 6 Then
            Return False
        End If

        'dim_code;titre1;titre2;pu;unitée;?

        If Materials.Works.sData.CodeDelimitation <> Delimiteur Then
            ' Codes arrive with the file's delimiter and are rewritten to the works table's one
            ' when they differ, e.g. "A1.02" with table delimiter "-" becomes "A1-02".
            ValuesNoDescription(0) = ValuesNoDescription(0).Replace(Delimiteur, Materials.Works.sData.CodeDelimitation)
        End If

        Dim strTemp As String
        Dim Dbl As Double
        Dim Code As String


        Dim Values As New Row

        Code = ValuesNoDescription(0)

        strTemp = ValuesNoDescription(1).Trim.Replace(vbCrLf, "")
        ' Title is trimmed, stripped of line breaks and cut to 255 characters.
        strTemp = Left(strTemp, 255)
        Values.Add1("Title", strTemp)

        strTemp = ValuesNoDescription(4).Trim
        ' Unit is trimmed and cut to five characters; it is not checked here against the imported
        ' units.
        strTemp = Left(strTemp, 5)
        Values.Add1("Unit", strTemp)

        Dbl = 0.0#
        Try
            ' An unparsable price is ignored and leaves 0; a parsed one is rounded by ArroundPrice
            ' before use.
            Dbl = Materials.Plugin.ArroundPrice.GetRounded(Generals.GetDouble(ValuesNoDescription(3), Culture))
        Catch ex As Exception

        End Try

        ' The same rounded price fills purchase, production and unit price.
        Values.Add3("Price_Purchase", Dbl)
        Values.Add3("Price_Production", Dbl)
        Values.Add3("Price_Unit", Dbl)

        Values.Add3("Price_CodeVAT", CodeVAT)
        ' Price including tax uses the VAT chosen in ImpWork_DoWork and is rounded again; the tax
        ' amount is the difference. Example: 100 at rate 20 gives 120 and 20.
        Values.Add3("Price_UnitTTC", Materials.Plugin.ArroundPrice.GetRounded(Dbl * (1 + (Rate / 100))))
        Values.Add3("Price_UnitVAT", Values.Item("Price_UnitTTC") - Dbl)

        ' Imported works have code, price and quantity shown, while the building-contract price
        ' and quantity are hidden.
        Values.Add4("Hidden", False)
        Values.Add4("HiddenCode", False)
        Values.Add4("HiddenPrice", False)
        Values.Add4("HiddenQty", False)
        Values.Add4("BuildingContract_Hidden", False)
        Values.Add4("BuildingContract_HiddenCode", False)
        Values.Add4("BuildingContract_HiddenPrice", True)
        Values.Add4("BuildingContract_HiddenQty", True)
        Values.Add4("BuildingContract_ClosesCovered", False)
        Values.Add4("BuildingContract_Reserved", False)

        'TEXT;imprimable;V01
        Dim Begin_desc As Integer

        ' Reversing, dropping the last element and reversing back removes the first part, the
        ' fixed fields. Example: ["A1.02|Wall||12.5|m2|1.00", ";Plaster|||R-7"] leaves
        ' [";Plaster|||R-7"].
        System.Array.Reverse(ValuesNoDescriptions)
        ReDim Preserve ValuesNoDescriptions(0 To ValuesNoDescriptions.Length - 2)
        System.Array.Reverse(ValuesNoDescriptions)

        ' Rejoining with "|;" restores any pair inside the description part; the first ";" is the
        ' second one of the ";;" export writes, and what follows it is the description block.
        Text = Join(ValuesNoDescriptions, "|;")
        Begin_desc = Text.IndexOf(";")
        If Begin_desc < 0 Then
            Return False
        End If

        Text = Text.Substring(Begin_desc + 1)

        Dim ValuesDescription() As String = Split(Text, "|") 'Début de sparation avec déscription

        ' The block must split into exactly four fields, description, two empty fields and
        ' reference; "Plaster|||R-7" gives those four. Anything else returns False, so the caller
        ' appends the next line and retries.
        If ValuesDescription.Length <> 4 Then
            Return False
        End If

        Values.Add1("Description", (ValuesDescription(0)).Trim)

        ' A non-empty description is stored as RTF: text the RTF setter rejects is loaded as plain
        ' text, and reading Rtf back converts it either way.
        If Values.Item1("Description").Length > 0 Then
            Using Rich As New RichTextBoxDraw
                Try
                    Rich.Rtf = Values.Item1("Description")
                Catch ex As Exception
                    Rich.Text = Values.Item1("Description")
                End Try

                Values.Item("Description") = Rich.Rtf

            End Using

        End If


        ' Reference is trimmed, stripped of line breaks and cut to 255 characters.
        strTemp = ValuesDescription(3).Trim.Replace(vbCrLf, "")
        strTemp = Left(strTemp, 255)
        Values.Add1("Reference", strTemp)

        ' ByRef Work is assigned only on this success path.
        Work = New WorkDefinition(Materials, Code, Values)

        Return True

    End Function

    ''' --------------------------------------------------------------------------
    ''' <summary>
    ''' Retourne le format d'un code depuis l'APC 
    ''' </summary>
    ''' <param name="FormatCodeAPC">Format APC (%.1i.%.2i)</param>
    ''' <returns>Format code</returns>
    ''' <remarks></remarks>
    ''' --------------------------------------------------------------------------
    Private Function GetFormatCodeFromLISFile(ByVal FormatCodeAPC As String, ByVal Delimiteur As String) As String

        ' Turns the "%.<n>i" list back into a "#" mask. Example with ".": "%.2i.%.3i" becomes
        ' "2i.3i", then "2.3", split into "2" and "3", giving "##.###".
        FormatCodeAPC = FormatCodeAPC.Replace("%.", "")
        FormatCodeAPC = FormatCodeAPC.Replace("i", "")

        ' Splits on the file's delimiter; export writes "." both as that delimiter and between
        ' format items, so the two agree.
        Dim Bytes() As String = Split(FormatCodeAPC, Delimiteur)

        ' Each segment length becomes that many "#"; a non-numeric segment makes CInt throw, and
        ' the exception ends the import.
        FormatCodeAPC = Space(CInt(Bytes(0))).Replace(" ", "#")
        For Nb As Integer = 1 To Bytes.Length - 1
            FormatCodeAPC &= Delimiteur & Space(CInt(Bytes(Nb))).Replace(" ", "#")
        Next

        GetFormatCodeFromLISFile = FormatCodeAPC

    End Function

    ''' --------------------------------------------------------------------------
    ''' <summary>
    ''' Ajoute une dimension à la liste 
    ''' </summary>
    ''' <param name="Title">Titre de la dimension</param>
    ''' <param name="TitleUnit">Titre de l'unitée</param>
    ''' <param name="Unit">Unitée</param>
    ''' <returns>Dimension créée</returns>
    ''' <remarks></remarks>
    ''' --------------------------------------------------------------------------
    Private Function ImportAddDimension(ByVal Title As String, ByVal TitleUnit As String, ByVal Unit As String) As DimensionDefinition

        ' Preconditions: the dimension table must be writable, and the dimension title, unit title
        ' and unit code must be non-empty.
        If Materials.Dimensions.sData.ReadOnly Then Throw New Library.ExceptionTranslated(Translation.Message.MSG_52346)
        If Title.Length = 0 Then Throw New Library.ExceptionTranslated(Translation.Message.MSG_52334)
        If TitleUnit.Length = 0 Then Throw New Library.ExceptionTranslated(Translation.Message.MSG_52334)
        If Unit.Length = 0 Then Throw New Library.ExceptionTranslated(Translation.Message.MSG_52335)

        'Récupère la liste des codes
        Dim ListOfCode() As String = Materials.Dimensions.KeysDimension

        'Valeur par défaut du code
        Dim Code As String = "001"
        Dim CodeUnit As String

        ' With no dimension yet the code stays "001"; otherwise GetNextCode is applied after the
        ' last key and repeated until the code is not already a dimension key.
        If ListOfCode Is Nothing OrElse ListOfCode.Length = 0 Then
        Else

            ' récupère le tout dernier enreg
            Code = Generals.GetNextCode(ListOfCode(ListOfCode.Length - 1), Materials.Dimensions.sData.CodeDelimitation, Materials.Dimensions.sData.CodeFormat, False, True)

            'recherche si le code est déjà utilisé
            While System.Array.IndexOf(ListOfCode, Code) >= 0
                Code = Generals.GetNextCode(Code, Materials.Dimensions.sData.CodeDelimitation, Materials.Dimensions.sData.CodeFormat, False, True)
            End While

        End If

        ' The dimension's CodeUnit starts at "AAAA" and advances with a four-character "####"
        ' format until GetCodeOfUnit returns an empty string for it.
        CodeUnit = "AAAA"

        While Materials.Dimensions.GetCodeOfUnit(CodeUnit).Length > 0
            CodeUnit = Generals.GetNextCode(CodeUnit, ".", "####", False, True)
        End While

        ' The dimension row is added first, so its code exists before its base unit is created
        ' under it.
        Using Dimension As New DimensionDefinition(Materials, Code, Title, CodeUnit)
            Materials.Dimensions.sData.Add(Code, Dimension.GetRow)

            'Recherche les access secondaires
            ListOfCode = Materials.Dimensions.KeysUnits(Dimension.Code)
            ' The base unit code is derived from the dimension code plus delimiter and "000", then
            ' advanced past codes already used by the dimension's units.
            Code = Generals.GetNextCode(Dimension.Code & Materials.Dimensions.sData.CodeDelimitation & "000", Materials.Dimensions.sData.CodeDelimitation, Materials.Dimensions.sData.CodeFormat, False, True)

            If ListOfCode Is Nothing OrElse ListOfCode.Length = 0 Then
            Else
                'recherche si le code est déjà utilisé
                While System.Array.IndexOf(ListOfCode, Code) >= 0
                    Code = Generals.GetNextCode(Code, Materials.Dimensions.sData.CodeDelimitation, Materials.Dimensions.sData.CodeFormat, False, True)
                End While
            End If

            Using Unite As New UnitDefinition(Materials, Code, TitleUnit, Unit, CDbl(Dimension.Arround))
                ' The unit created with the dimension is its base unit, factor 1, using the
                ' dimension's rounding setting.
                Unite.Factor = 1
                Materials.Dimensions.sData.Add(Code, Unite.GetRow)
            End Using

            ' The result is read back from Materials.Dimensions after both rows are added, not
            ' taken from the local definition disposed at End Using.
            ImportAddDimension = Materials.Dimensions(Dimension.Code)
        End Using

    End Function

    ''' --------------------------------------------------------------------------
    ''' <summary>
    ''' Ajoute une unitée à la dimension
    ''' </summary>
    ''' <param name="InDimension">Dimension d'accueil</param>
    ''' <param name="Title">Titre de la dimension</param>
    ''' <param name="Unit">Unitée</param>
    ''' <param name="Factor">Facteur de conversion</param>
    ''' <returns>Unitée créée</returns>
    ''' <remarks></remarks>
    ''' --------------------------------------------------------------------------
    Private Function ImportAddUnit(ByVal InDimension As DimensionDefinition, ByVal Title As String, ByVal Unit As String, ByVal Factor As Double) As UnitDefinition

        ' Same preconditions as ImportAddDimension, plus a required target dimension.
        If Materials.Dimensions.sData.ReadOnly Then Throw New Library.ExceptionTranslated(Translation.Message.MSG_52346)
        If InDimension Is Nothing Then Throw New Library.ExceptionTranslated(Translation.Message.MSG_52308, "InDimension")
        If Title.Length = 0 Then Throw New Library.ExceptionTranslated(Translation.Message.MSG_52334)
        If Unit.Length = 0 Then Throw New Library.ExceptionTranslated(Translation.Message.MSG_52335)

        Dim ListOfKeys() As String = Materials.Dimensions.KeysUnits(InDimension.Code)

        ' Same code scheme as the base unit: dimension code, delimiter and "000", advanced to the
        ' next code unused by this dimension's units.
        Dim Code As String = Generals.GetNextCode(InDimension.Code & Materials.Dimensions.sData.CodeDelimitation & "000", Materials.Dimensions.sData.CodeDelimitation, Materials.Dimensions.sData.CodeFormat, False, True)

        'récupère la liste des codes
        If ListOfKeys Is Nothing OrElse ListOfKeys.Length = 0 Then
        Else
            'recherche si le code est déjà utilisé
            While System.Array.IndexOf(ListOfKeys, Code) >= 0
                Code = Generals.GetNextCode(Code, Materials.Dimensions.sData.CodeDelimitation, Materials.Dimensions.sData.CodeFormat, False, True)
            End While
        End If

        Using Unite As New UnitDefinition(Materials, Code, Title, Unit, CDbl(InDimension.Arround))
            ' The factor comes from the file and is relative to the dimension's base unit.
            Unite.Factor = Factor
            Materials.Dimensions.sData.Add(Code, Unite.GetRow)
        End Using

        'retourne la nouvelle ligne
        ImportAddUnit = InDimension.Units(Code)

    End Function

#Region "Class ThreadLIS"
    ''' <summary>
    ''' One batch of parsed works: ImpWork_DoWork fills Values on the reading thread, then runs
    ''' StartImport on a separate thread and moves on to a new batch, so the reader no longer adds
    ''' to this one.
    ''' </summary>
    Private Class ThreadLIS : Implements System.IDisposable
        Public Values As System.Collections.Generic.List(Of WorkDefinition)
        Public Sub New()
            Values = New List(Of WorkDefinition)
        End Sub

        ''' <summary>
        ''' Adds each work row to the shared works table under its code; several batches can run at
        ''' once, all writing to the same Materials.Works.sData.
        ''' </summary>
        Public Sub StartImport()

            For X As Integer = 0 To Values.Count - 1
                Materials.Works.sData.Add(Values.Item(X).Code, Values.Item(X).GetRow)
            Next

        End Sub

#Region "IDisposable Members"

        ''' <summary>
        ''' Empties and releases the work list; the shared catalogue is left alone.
        ''' </summary>
        Public Sub Dispose() Implements System.IDisposable.Dispose
            If Values Is Nothing Then
            Else
                Values.Clear()
                Values = Nothing
            End If
            GC.SuppressFinalize(Me)
        End Sub

#End Region
    End Class

#End Region


#End Region

End Class
