''' <summary>
''' Exports an estimate's specifications to a semicolon-separated text file, one line per item, and
''' can open the result afterwards. Initialize shows a frmGenerate dialog and copies its output
''' path, open-after flag, selection-only flag and encoding choice into fields. Generate then reads
''' those fields, so it has to run after an Initialize that returned True. Each exported line joins
''' the item's "Reference" value and its "Quantity_Total" value. Folder codes are skipped, and so
''' are unselected codes when only the selection is wanted.
''' </summary>
Public Class ProgemiGenerator
    Inherits SaleEstimates.gn_Generate
    Friend mSale As SaleEstimates.SaleEstimates_Class = Nothing
    Private mOutputFileName As String = ""
    Private mOpenIt As Boolean = True
    Private mSelectionOnly As Boolean = False
    Private mEncoding As Integer = 0

    Public Overrides Sub Dispose()
        Me.mSale = Nothing
        MyBase.Dispose()
    End Sub
    Public Overrides ReadOnly Property Name() As String
        Get
            Return "Progemi"
        End Get
    End Property

    Public Overrides Function GetParameters(ByVal Before As String) As String()
        Dim values As New List(Of String)
        Return values.ToArray
    End Function
    Public Overrides Sub GetParameters(ByRef Into As System.Windows.Forms.TreeNode)
        ' nothing this time
    End Sub
    ''' <summary>
    ''' mSale is stored before the dialog opens, so it is kept even when the user cancels. On cancel
    ''' the other fields keep their previous values and the function returns False.
    ''' </summary>
    Public Overrides Function Initialize(ByRef Sale As Object) As Boolean
        Me.mSale = Sale
        Dim frm As New frmGenerate(Me)
        If frm.ShowDialog <> Windows.Forms.DialogResult.OK Then
            frm.Close()
            frm.Dispose()
            Return False
        End If
        Me.mOutputFileName = frm.txtOutputFileName.Text
        Me.mOpenIt = frm.chkOpenIt.Checked
        Me.mSelectionOnly = frm.chkSelectionOnly.Checked
        Me.mEncoding = frm.cmbEncoding.SelectedIndex
        frm.Close()
        frm.Dispose()

        Return True
    End Function
    Public Overrides Sub Generate()
        ' When the file already exists, the user must confirm the overwrite. Cancel leaves the
        ' file untouched and writes nothing.
        If IO.File.Exists(Me.mOutputFileName) Then
            If MsgBox(Library.Generals.Translator.Translate(Library.Translation.Message.isFileAlreadyExistDoYouWantOverwriteIt, mOutputFileName), MsgBoxStyle.OkCancel) = MsgBoxResult.Cancel Then
                ' On record nothing
                Exit Sub
            End If
            IO.File.Delete(Me.mOutputFileName)
        End If

        ' Encoding index 0 selects code page 1252. Any other index, including -1 when nothing is
        ' selected, selects UTF-16 (Encoding.Unicode).
        Dim write As New IO.StreamWriter(Me.mOutputFileName, False, IIf(Me.mEncoding = 0, System.Text.Encoding.GetEncoding(1252), System.Text.Encoding.Unicode))

        Dim CodeList() As String = Me.mSale.EstimatedSpecifications.Keys
        For i As Integer = 0 To CodeList.Length - 1
            ' IsFolder judges a code against the full code list and the delimiter, so only leaf
            ' items reach the output.
            If Me.mSelectionOnly AndAlso Not Me.mSale.EstimatedSpecifications.Selections.ContainsKey(CodeList(i)) Then
                ' we work only on the item selected
                Continue For
            ElseIf Library.Generals.IsFolder(CodeList, CodeList(i), Me.mSale.EstimatedSpecifications.CodeDelimitation) Then
                Continue For
            Else
                Dim content As String = Me.mSale.EstimatedSpecifications.GetStringValue(CodeList(i), "Quantity_Total")
                Dim RefProgemi As String = Me.mSale.EstimatedSpecifications.GetStringValue(CodeList(i), "Reference")
                ' For example, reference "A12" with quantity "3" produces the line "A12;3".
                write.WriteLine(RefProgemi & ";" & content)
            End If
        Next

        write.Close()
        write.Dispose()
        ' Starting a process on the file name opens it with its associated program. Close releases
        ' only the Process object, not the program it started.
        If Me.mOpenIt Then
            Dim p As New Process
            p.StartInfo.FileName = Me.mOutputFileName
            p.Start()
            p.Close()
        End If
    End Sub
End Class
