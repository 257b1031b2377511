' Builds an OpenDocument spreadsheet for a sale estimate from a template workbook, as one of the
' library's IGenerate generators. Initialize shows the configuration dialog, loads the template
' and checks its Parameters sheet. It then builds the table structure in mDefSt, with up to two
' sub-tables, and reads the option flags, all of which Generate depends on. Generate splits the
' structure's keys into ranges and gives each range a background worker that writes into its own
' copy of the model sheet. The workers run under a progress dialog, and the copies are then merged
' into one Result sheet, an optional Summary is filled and the file is saved. GetParameters
' rebuilds the same structure from a temporary copy of the template to list its parameters, and
' Dispose releases the form, document, workers and progress.
Partial Public Class gn_ODS
    Implements Library.IGenerate

    ''' <summary>
    ''' Configuration dialog whose template path, output path and open-after-save box are read by
    ''' Initialize, Generate and GetParameters.
    ''' </summary>
    Private fConfig As frmODS

    Private mOds As Library.odsDocument
    Private mNamedCellules As Library.odsNamedCellules
    Private mSale As SaleEstimates_Class
    Private mDefSt As DefStructureTable1Key
    ''' <summary>
    ''' One tWorker per key range built in Generate; GenerateLot finds its own entry by comparing
    ''' the event sender with each Worker.
    ''' </summary>
    Private mWorkers As List(Of tWorker)
    Private MyProgress As Library.Progress

    ''' <summary>
    ''' Renames a named cell, the cell style of the same name and the styles suffixed _0 to _5,
    ''' reporting each clash or failure through mSale.SendError instead of throwing. A target name
    ''' already in use leaves that item unchanged, and a missing source style is skipped silently.
    ''' </summary>
    Private Sub RenameCellule(PreviousName As String, NewName As String)
        'if the name is already named we can pass Step
        If mNamedCellules.IndexOf(NewName) >= 0 Then
            mSale.SendError("Cellule '" & PreviousName & "' is not renomed to '" & NewName & "'.")
        Else
            Try
                mNamedCellules.NamedCellule(PreviousName).Name = NewName
            Catch ex As Exception
                mSale.SendError(ex)
            End Try
        End If

        If mOds.Styles.CelluleStyles(NewName) IsNot Nothing Then
            mSale.SendError("Style '" & PreviousName & "' is not renomed to '" & NewName & "'.")
        Else
            Try
                If mOds.Styles.CelluleStyles(PreviousName) IsNot Nothing Then
                    mOds.Styles.CelluleStyles(PreviousName).Name = NewName
                End If
            Catch ex As Exception
                mSale.SendError(ex)
            End Try
        End If

        ' Exactly six suffixed styles are handled, so for NewName "X" it checks X_0 through X_5;
        ' each is handled on its own, so one clash does not stop the others.
        For i As Integer = 0 To 5
            If mOds.Styles.CelluleStyles(NewName & "_" & i) IsNot Nothing Then
                mSale.SendError("Style '" & PreviousName & "_" & i & "' is not renomed to '" & NewName & "_" & i & "'.")
            Else
                Try
                    If mOds.Styles.CelluleStyles(PreviousName & "_" & i) IsNot Nothing Then
                        mOds.Styles.CelluleStyles(PreviousName & "_" & i).Name = NewName & "_" & i
                    End If
                Catch ex As Exception
                    mSale.SendError(ex)
                End Try
            End If
        Next


    End Sub
    ''' <summary>
    ''' Begin the process of Generate
    ''' </summary>
    ''' <param name="Sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub GenerateLot(ByVal Sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        'affecte le workbook au Thread
        For i As Integer = 0 To mWorkers.Count - 1
            ' Runs on the worker's DoWork event: the sender identifies which key range and result
            ' sheet belong to this thread, and Exit For stops at the first match.
            If mWorkers(i).Worker Is Sender Then
                ' VerticalWrite chooses the write direction; both calls get the same start row,
                ' the inclusive key range StartWork to EndWork and the target sheet.
                If mDefSt.VerticalWrite Then
                    mDefSt.GenerateVertical(mWorkers(i).Worker, mWorkers(i).StartRow, mWorkers(i).StartWork, mWorkers(i).EndWork, mWorkers(i).WriteIn)
                Else
                    mDefSt.GenerateHorizontal(mWorkers(i).Worker, mWorkers(i).StartRow, mWorkers(i).StartWork, mWorkers(i).EndWork, mWorkers(i).WriteIn)
                End If
                Exit For
            End If
        Next

    End Sub

    ''' <summary>
    ''' get the name of the generator
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Name() As String Implements Library.IGenerate.Name
        Get
            Return "ODS File"
        End Get
    End Property

    ''' <summary>
    ''' Initialize the Generator
    ''' </summary>
    ''' <param name="Sale"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Function Initialize(ByRef Sale As Object) As Boolean Implements Library.IGenerate.Initialize
        Dim DefStK3 As DefStructureTableInitial = Nothing
        ' A null Sale throws a translated exception before any field is set.
        If Sale Is Nothing Then Throw New Library.ExceptionTranslated(Library.Translation.Message.GToItIs_68, "Sale")
        mSale = Sale
        fConfig = New frmODS(Me)
        ' Cancelling the dialog returns False with mOds still unset, so a later Generate returns
        ' at once.
        If fConfig.ShowDialog() = Windows.Forms.DialogResult.Cancel Then Return False
        mOds = New Library.odsDocument
        mOds.Initialize(fConfig.txtTemplate.Text)

        mNamedCellules = mOds.WorkSheets.NamedCellules
        ' A document without named cells is rejected as not being a template.
        If mNamedCellules Is Nothing Then
            Throw New Library.ExceptionTranslated(Library.Translation.Message.GODS_NotTemplateIs_197, fConfig.txtTemplate.Text)
        End If
        ' A template without a Parameters sheet goes through the conversion routine first, and
        ' Initialize returns False if that fails or the sheet is still missing afterwards. The
        ' jump lands on the very next statement.
        If mOds.WorkSheets.Contains("Parameters") = False Then
            If ConvertTemplateFromDevisCADv2() = False Then Return False
            If mOds.WorkSheets.Contains("Parameters") = False Then Return False
            GoTo LabelAfterIsItSimplified
        End If

LabelAfterIsItSimplified:

        Dim ObjTemplate As Library.odsWorkSheet = mOds.WorkSheets.WorkSheet("Template")
        If ObjTemplate Is Nothing Then Throw New Library.ExceptionTranslated(Library.Translation.Message.GODS_NotTemplateIs_197, fConfig.txtTemplate.Text)

        Dim ObjParameters As Library.odsWorkSheet = mOds.WorkSheets.WorkSheet("Parameters")
        'Check version
        Select Case ObjParameters.Cellule(1, 2).Value
            Case "3"
            Case Else
                Throw New Library.ExceptionTranslated(Library.Translation.Message.GODS_BadVersion_199)
        End Select

        ' The first key number comes from row 2, column 2, and any negative value is reported as a
        ' bad version.
        Dim NumKey As Integer = ObjParameters.Cellule(2, 2).Value
        'Check if the NumKey is correct
        If NumKey < 0 Then Throw New Library.ExceptionTranslated(Library.Translation.Message.GODS_BadVersion_199)
        mDefSt = New DefStructureTable1Key(Me, NumKey, True, False, "", ObjTemplate)

        ' The second key level (row 3) is tried as a two-key table, then as a three-key table if
        ' that throws. If the cell conversion itself throws, NumKey still holds the first key's
        ' number when the fallback runs. A value of -1 or lower adds no sub-table, and a Nothing
        ' DefStK3 skips the third level.
        Try
            'Get Num if the second key
            NumKey = ObjParameters.Cellule(3, 2).Value
            'Check if the value is correct
            If NumKey > -1 Then
                DefStK3 = New DefStructureTable2Keys(mDefSt, NumKey, False, 2, "", ObjTemplate)
                mDefSt.SubTable.Add(DefStK3)
            End If
        Catch exN As Exception
            'the value is not correct
            Try
                DefStK3 = New DefStructureTable3Keys(mDefSt, NumKey, False, 2, "", ObjTemplate)
                mDefSt.SubTable.Add(DefStK3)
            Catch exC As Exception
                'The value is not correct
                DefStK3 = Nothing
            End Try
        End Try

        ' The third key level (row 4) follows the same pattern and is read only when the second
        ' level produced a sub-table; both are appended to mDefSt.SubTable in that order.
        If DefStK3 IsNot Nothing Then
            Dim DefStK4 As DefStructureTableInitial = Nothing
            Try
                'Get Num if the third key
                NumKey = ObjParameters.Cellule(4, 2).Value
                'Check if the value is correct
                If NumKey > -1 Then
                    DefStK4 = New DefStructureTable2Keys(mDefSt, NumKey, False, 3, "", ObjTemplate)
                    mDefSt.SubTable.Add(DefStK4)
                End If
            Catch exN As Exception
                'the value is not correct
                Try
                    DefStK4 = New DefStructureTable3Keys(mDefSt, NumKey, False, 3, "", ObjTemplate)
                    mDefSt.SubTable.Add(DefStK4)
                Catch exC As Exception
                    'The value is not correct
                    DefStK4 = Nothing
                End Try
            End Try
        End If

        ' The option flags come from fixed rows of column 2: rows 7 to 10, 13 to 15 and 18 to 20.
        HideReserved = ObjParameters.Cellule(7, 2).Value
        PageBreakAfterEachTable = ObjParameters.Cellule(8, 2).Value
        SetSummaryInAnotherPage = ObjParameters.Cellule(9, 2).Value
        HideLowerLevelOfCode = ObjParameters.Cellule(10, 2).Value
        LineBreakBeforeLots = ObjParameters.Cellule(13, 2).Value
        LineBreakBeforeChapters = ObjParameters.Cellule(14, 2).Value
        LineBreakBeforeElements = ObjParameters.Cellule(15, 2).Value
        ReplaceTitleLots = ObjParameters.Cellule(18, 2).Value
        ReplaceTitleChapters = ObjParameters.Cellule(19, 2).Value
        ReplaceTitleElements = ObjParameters.Cellule(20, 2).Value

        ' Rows 23 and 24 give the text written for true and false values.
        BoolTrue = CStr(ObjParameters.Cellule(23, 2).Value)
        BoolFalse = CStr(ObjParameters.Cellule(24, 2).Value)

        ' BoolIsNumeric follows the true text when it is not empty, otherwise the false text: true
        ' "" with false "0" gives True, while true "Yes" gives False whatever the false text is.
        If BoolTrue.Length > 0 Then
            BoolIsNumeric = IsNumeric(BoolTrue)
        ElseIf BoolFalse.Length > 0 Then
            BoolIsNumeric = IsNumeric(BoolFalse)
        Else
            BoolIsNumeric = False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Stores FileName as the frmODS_FileName value under the application's key in
    ''' HKEY_CURRENT_USER, creating the key if needed, then runs the normal Initialize, so the value
    ''' is already written when the dialog opens.
    ''' </summary>
    Public Overloads Function Initialize(ByRef Sale As SaleEstimates_Class, ByVal FileName As String) As Boolean
        Dim Key As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(SaleEstimates_Class.RegKey, True)
        If Key Is Nothing Then Key = My.Computer.Registry.CurrentUser.CreateSubKey(SaleEstimates_Class.RegKey)
        If Key IsNot Nothing Then Key.SetValue("frmODS_FileName", FileName)
        Key.Close()
        Key = Nothing
        Return Initialize(Sale)
    End Function


    ''' <summary>
    ''' Liberation of ressources and disposing this class
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Dispose() Implements Library.IGenerate.Dispose
        ' Released in order: dialog, document, named-cell collection, structure, workers, sale
        ' reference and progress; each field is set to Nothing, so a second call finds nothing
        ' left to release.
        If fConfig IsNot Nothing Then
            fConfig.Close()
            fConfig.Dispose()
            fConfig = Nothing
        End If

        If mOds IsNot Nothing Then
            mOds.Dispose()
            mOds = Nothing
        End If
        If mNamedCellules IsNot Nothing Then
            mNamedCellules.Dispose()
            mNamedCellules = Nothing
        End If

        mDefSt = Nothing

        If mWorkers IsNot Nothing Then
            mWorkers.Clear()
            mWorkers = Nothing
        End If

        mSale = Nothing
        If MyProgress IsNot Nothing Then
            MyProgress.Dispose()
            MyProgress = Nothing
        End If
        GC.SuppressFinalize(Me)
    End Sub

    'by defaultSimplify is True
    Private mSimplified As Boolean = True

    ''' <summary>
    ''' Get alternative in the generate, Simplified = True External, Simplified = False internal
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Simplified() As Boolean Implements Library.IGenerate.Simplified
        Get
            Return mSimplified
        End Get
        Set(ByVal value As Boolean)
            mSimplified = value
        End Set
    End Property
    Public Sub Generate() Implements Library.IGenerate.Generate

        'Generate
        'this proc is critical
        If mOds Is Nothing Then Exit Sub
        If mSale Is Nothing Then Exit Sub
        If mDefSt Is Nothing Then Exit Sub

        ' Answering No to the overwrite prompt leaves everything untouched.
        If IO.File.Exists(fConfig.txtOutputFileName.Text) Then
            If MsgBox(GeneralsMat.Translator.Translate(Library.Translation.Message.GODS_ConfirmToReplace_445), MsgBoxStyle.YesNo) = MsgBoxResult.No Then Exit Sub
        End If

        'This is to initialize data structure
        Using DSH As New DefStructureHeader
            ' The header is filled on the model sheet before any copy is made from it, so every
            ' worker sheet starts with the same header.
            DSH.Generate(Me, "", False, mDefSt.ModeleIs)
        End Using

        Dim ValueT0 As Date = Now
        Try
            ' The plugin's MultiThread setting is passed to the progress dialog, which runs the
            ' workers added below.
            MyProgress = New Library.Progress(GeneralsMat.Translator.Translate(Library.Translation.Message.GODS_ProgressActive_2219), True, True, mSale.Plugin.MultiThread, False)

            ' A template that already contains a Result sheet is rejected, since the merged output
            ' takes that name.
            If mOds.WorkSheets.Contains("Result") Then Throw New Library.ExceptionTranslated(Library.Translation.Message.GODS_NotTemplateIs_197, fConfig.txtTemplate.Text)

            'Set Page Break After Each Table
            If PageBreakAfterEachTable Then
                ' Marking the model's last row means every copied result sheet, and so every
                ' merged block, ends with a page break.
                mDefSt.ModeleIs.Rows.Row(mDefSt.ModeleIs.Rows.Count - 1).PageBreakAfter = True
            End If


            'Creation of Workers
            Dim Key As String = mDefSt.Data.CodeDelimitation

            Dim NumStart As Integer = 0
            Dim rElementStart As Integer = 1

            ' rElementStart is the template row where element data begins. Vertical mode uses the
            ' ElementStart named cell and defaults to 1, while horizontal mode takes the smallest
            ' StartRow of all group columns, starting from 99999 so that any real column lowers
            ' it.
            If mDefSt.VerticalWrite Then
                If mOds.WorkSheets.NamedCellules.Contains("ElementStart") Then
                    rElementStart = mOds.WorkSheets.NamedCellules.NamedCellule("ElementStart").StartRow
                End If
            Else
                rElementStart = 99999
                For Each Group As DefStructureGroupeCellule In mDefSt.GroupeCellules.Values
                    For Each Col As DefStructureColumn In Group.Columns
                        If Col.StartRow < rElementStart Then rElementStart = Col.StartRow
                    Next
                Next
            End If

            ' Keys are cut into ranges that each start at a key without the delimiter. With keys
            ' 1, 1.1, 1.2, 2, 2.1 and delimiter ".", i=3 closes range 0 to 2 and sets NumStart to
            ' 3, and the block after the loop adds range 3 to 4. With a single key the loop never
            ' runs and only that final range exists.
            For i As Integer = NumStart + 1 To mDefSt.Keys.Length - 1
                If mDefSt.Keys(i).Contains(Key) = False Then

                    Dim VW As New tWorker
                    ' Each range writes into its own copy of the model, named after its first
                    ' index such as Result-3, so no two workers share a sheet.
                    VW.WriteIn = mOds.WorkSheets.Add("Result-" & NumStart, mDefSt.ModeleIs, Nothing, mDefSt.ModeleIs)
                    VW.StartWork = NumStart
                    VW.EndWork = i - 1
                    ' StartRow maps the template's element row to its position in the copied
                    ' sheet.
                    VW.StartRow = VW.WriteIn.Rows.RowPosition(rElementStart)
                    mWorkers.Add(VW)
                    AddHandler VW.Worker.DoWork, AddressOf GenerateLot
                    ' The progress label is the range's first key, followed by its Title when the
                    ' data has titles.
                    If mDefSt.Data.NotHaveTitle Then
                        MyProgress.Add(VW.Worker, mDefSt.Keys(NumStart))
                    Else
                        MyProgress.Add(VW.Worker, mDefSt.Keys(NumStart) & " " & mDefSt.Data.Rows(mDefSt.Keys(NumStart), "Title"))
                    End If
                    NumStart = i
                End If

            Next


            ' The last range, from NumStart to the final key, is always added, even when the loop
            ' created none.
            Dim VT As New tWorker
            VT.WriteIn = mOds.WorkSheets.Add("Result-" & NumStart, mDefSt.ModeleIs, Nothing, mDefSt.ModeleIs)
            VT.StartWork = NumStart
            VT.EndWork = mDefSt.Keys.Length - 1
            VT.StartRow = VT.WriteIn.Rows.RowPosition(rElementStart)
            mWorkers.Add(VT)

            AddHandler VT.Worker.DoWork, AddressOf GenerateLot
            If mDefSt.Data.NotHaveTitle Then
                MyProgress.Add(VT.Worker, mDefSt.Keys(NumStart))
            Else
                MyProgress.Add(VT.Worker, mDefSt.Keys(NumStart) & " " & mDefSt.Data.Rows(mDefSt.Keys(NumStart), "Title"))
            End If


            ValueT0 = Now

            ' Any result other than OK becomes an exception: the worker's own error when the
            ' progress reports one, otherwise the cancel message, which the handler below keeps
            ' silent.
            If MyProgress.ShowDialog() <> Windows.Forms.DialogResult.OK Then
                If MyProgress.Response IsNot Nothing AndAlso MyProgress.Response.Error IsNot Nothing Then
                    Throw MyProgress.Response.Error
                Else
                    Throw New Library.ExceptionTranslated(Library.Translation.Message.GODS_CancelByUsers_2084)
                End If
            End If

            ' Merging keeps creation order: the first range's sheet becomes Result, and each later
            ' sheet's rows are appended to it before that sheet is removed.
            Dim WrkRes As Library.odsWorkSheet = mWorkers(0).WriteIn
            WrkRes.Name = "Result"
            For i As Integer = 1 To mWorkers.Count - 1
                WrkRes.Rows.Add(Nothing, mWorkers(i).WriteIn.Rows.ToArray)
                mWorkers(i).WriteIn.Remove()
            Next
            'Summary
            If mOds.WorkSheets.Contains("Summary") Then
                WrkRes = mOds.WorkSheets.WorkSheet("Summary")
                Using DSH As New DefStructureHeader
                    DSH.Generate(Me, "Summary_", False, WrkRes)
                End Using

                If SetSummaryInAnotherPage = False Then
                    mOds.WorkSheets.WorkSheet("Result").Rows.Add(Nothing, WrkRes.Rows.ToArray)
                    WrkRes.Visible = False
                End If
            End If


            WrkRes = Nothing
            Dim ValueT1 As Date = Now

            ' Helper sheets are hidden, not removed, before saving.
            If mOds.WorkSheets.Contains("Style") Then mOds.WorkSheets.WorkSheet("Style").Visible = False
            If mOds.WorkSheets.Contains("Parameters") Then mOds.WorkSheets.WorkSheet("Parameters").Visible = False
            If mOds.WorkSheets.Contains("Template") Then mOds.WorkSheets.WorkSheet("Template").Visible = False

            mOds.SaveAs(fConfig.txtOutputFileName.Text)
            ' Process.Close only releases this component's handle; the launched program keeps
            ' running.
            If fConfig.chkOpenIt.Checked Then
                Using pr As New Process
                    pr.StartInfo.FileName = fConfig.txtOutputFileName.Text
                    pr.Start()
                    pr.Close()
                End Using
            End If
            Dim ValueT2 As Date = Now

        Catch ex As Exception
            ' A translated cancel exception ends Generate silently; every other error is sent to
            ' the sale and shown in a message box.
            If ex.Data.Contains("IDTranslation") = False OrElse ex.Data("IDTranslation") <> Library.Translation.Message.GODS_CancelByUsers_2084 Then
                mSale.SendError(GeneralsMat.Translator.Translate(Library.Translation.Message.GO_CANTGenerate_234), ex)
                MsgBox(ex.Message)
            End If
        End Try

    End Sub


    ''' <summary>
    ''' Return a array of parameters currently used in a template
    ''' </summary>
    ''' <param name="Before">Comment at code to head of each line</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetParameters(ByVal Before As String) As String() Implements Library.IGenerate.GetParameters

        Dim Buff As New List(Of String)

        'Generate
        Using TempDoc As New Library.odsDocument

            Dim DSH As DefStructureHeader
            Dim DefSt As DefStructureTable1Key
            Dim DefStK2 As DefStructureTableInitial = Nothing

            'Duplicate the template file
            Dim FileName As String = My.Computer.FileSystem.GetTempFileName
            Try
                IO.File.Copy(fConfig.txtTemplate.Text, FileName, True)
                TempDoc.Initialize(FileName)
            Finally
                IO.File.Delete(FileName)
            End Try

            If TempDoc.WorkSheets.NamedCellules Is Nothing Then
                Throw New Library.ExceptionTranslated(Library.Translation.Message.GODS_NotTemplateIs_197, fConfig.txtTemplate.Text)
            ElseIf TempDoc.WorkSheets.Contains("Parameters") = False Then
                ' A template lacking a Parameters sheet must be converted first, which Initialize
                ' does but this method does not.
                Throw New Exception("The document can be upgraded before.")
            End If

            Dim ObjParameters As Library.odsWorkSheet = TempDoc.WorkSheets.WorkSheet("Parameters")

            Select Case ObjParameters.Cellule(1, 2).Value
                Case "3"
                Case Else
                    Throw New Library.ExceptionTranslated(Library.Translation.Message.GODS_BadVersion_199)
            End Select

            ' The structure is built as in Initialize, but with True where Initialize passes
            ' False, no template sheet and no range checks on the CInt key numbers. A level is
            ' dropped only when both table kinds throw.
            DefSt = New DefStructureTable1Key(Me, CInt(ObjParameters.Cellule(2, 2).Value), True, True, "", Nothing)
            Try
                DefStK2 = New DefStructureTable2Keys(DefSt, CInt(ObjParameters.Cellule(3, 2).Value), True, 2, "", Nothing)
                DefSt.SubTable.Add(DefStK2)
            Catch exN As Exception
                Try
                    DefStK2 = New DefStructureTable3Keys(DefSt, CInt(ObjParameters.Cellule(3, 2).Value), True, 2, "", Nothing)
                    DefSt.SubTable.Add(DefStK2)
                Catch exC As Exception
                    DefStK2 = Nothing
                End Try
            End Try

            If DefStK2 IsNot Nothing Then
                Dim DefStK3 As DefStructureTableInitial

                Try
                    DefStK3 = New DefStructureTable2Keys(DefSt, CInt(ObjParameters.Cellule(4, 2).Value), True, 3, "", Nothing)
                    DefSt.SubTable.Add(DefStK3)
                Catch exN As Exception
                    Try
                        DefStK3 = New DefStructureTable3Keys(DefSt, CInt(ObjParameters.Cellule(4, 2).Value), True, 3, "", Nothing)
                        DefSt.SubTable.Add(DefStK3)
                    Catch exC As Exception
                        DefStK3 = Nothing
                    End Try
                End Try
            End If

            ObjParameters = Nothing

            ' The result lists the template header parameters and the table parameters under one
            ' heading, each indented three spaces past Before. A blank line and the Summary_
            ' header parameters follow.
            Buff.Add(Before & "<----TEMPLATE WORKSHEET---->")
            DSH = New DefStructureHeader
            DSH.Generate(Me, "", True, Nothing)
            Buff.AddRange(DSH.GetParameters(Before & "   "))
            DSH.Dispose()
            DSH = Nothing
            Buff.AddRange(DefSt.GetParameters(Before & "   "))
            'End Template

            DefSt = Nothing

            'Summary
            Buff.Add("")
            Buff.Add(Before & "<----SUMMARY WORKSHEET---->")
            DSH = New DefStructureHeader
            DSH.Generate(Me, "Summary_", True, Nothing)
            Buff.AddRange(DSH.GetParameters(Before & "   "))
            DSH.Dispose()
            DSH = Nothing
        End Using

        Return Buff.ToArray

    End Function
End Class
