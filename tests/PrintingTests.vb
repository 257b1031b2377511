''' <summary>
''' Printing from the catalogue's window (017) on the PDF printer tests/hosts.sh sets up.
''' </summary>
Public Class PrintingTests

    <Fact>
    Public Sub Window_PreviewThenPrint_WritesThePdfOfTheWorks()
        Dim Folder As String = Path.Combine(Path.GetTempPath(), "PrintingTests_" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Folder)
        Dim FileName As String = Path.Combine(Folder, "prices.txt")
        File.WriteAllLines(FileName, New String() {"""A1"",""Brick wall"",""m2"",""12.50""", """A2"",""Roof"",""m2"",""30"""})
        Dim PdfFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "PDF")
        Dim Start As Date = Date.UtcNow.AddSeconds(-1)
        Using Materials As New Materials_Class
            GetType(Materials_Class).GetField("bHaveDongle", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(Materials, CShort(6))
            GetType(Materials_Class).GetField("mVersion", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(Materials, New ObvaNex.Materials.VersionDefinition(New Version(3, 0, 0, 0)))
            Materials.InitializeParameters(FileName, "ARTPRO" & vbTab & FileName)
            Materials.Open()
            Materials.Show()
            AddHandler Windows.Forms.Application.Idle, AddressOf CloseDialog
            Try
                For Each Form As Windows.Forms.Form In Windows.Forms.Application.OpenForms
                    If Form.GetType.Name = "frmInterface" Then
                        For Each Item As String In New String() {"mnuPrintView", "mnuPrint"}
                            CType(Form.GetType.GetProperty(Item, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Form), Windows.Forms.ToolStripMenuItem).PerformClick()
                        Next
                        Exit For
                    End If
                Next
            Finally
                RemoveHandler Windows.Forms.Application.Idle, AddressOf CloseDialog
                Materials.Hidden()
            End Try
        End Using
        ' cups-pdf writes the file after the job is queued.
        Dim Printed As Boolean = False
        For Wait As Integer = 1 To 60
            If Directory.Exists(PdfFolder) Then
                For Each Pdf As FileInfo In New DirectoryInfo(PdfFolder).GetFiles("*.pdf")
                    If Pdf.LastWriteTimeUtc >= Start AndAlso Pdf.Length > 0 Then Printed = True
                Next
            End If
            If Printed Then Exit For
            Threading.Thread.Sleep(1000)
        Next
        Assert.True(Printed, "no new PDF in " & PdfFolder)
    End Sub

    ''' <summary>Closes the preview (or a message) once it is shown and painted.</summary>
    Private Shared Sub CloseDialog(ByVal sender As Object, ByVal e As EventArgs)
        For Each Form As Windows.Forms.Form In Windows.Forms.Application.OpenForms
            If Form.Modal AndAlso Form.Visible Then
                For Each Child As Windows.Forms.Control In Form.Controls
                    Child.Refresh()
                Next
                Form.Close()
                Return
            End If
        Next
    End Sub

End Class
