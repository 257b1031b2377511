Imports System.Drawing.Printing
Imports ObvaNex.Library

Partial Friend Class frmInterface
    Inherits ObvaNex.Library.frmIFORM

#Region "Print"
    ''' <summary>Lines of the view being printed, and the next one to print.</summary>
    Private PrintLines As List(Of String)
    Private PrintLineIndex As Integer

    ''' <summary>
    ''' The collector view of the table shown (the one ToolChecked names).
    ''' </summary>
    Friend Function ActiveView() As CollectorView
        Select Case ToolChecked
            Case TableOfMaterial.Name.Articles : Return cvArticles
            Case TableOfMaterial.Name.BuildingContract : Return cvBuildingContract
            Case TableOfMaterial.Name.TechnicalSpecifications : Return cvTechnicalSpecification
            Case TableOfMaterial.Name.Contractors : Return cvContractors
            Case TableOfMaterial.Name.Dimensions : Return cvDimensions
            Case TableOfMaterial.Name.VAT : Return cvVATS
            Case Else : Return cvWorks
        End Select
    End Function

    ''' <summary>
    ''' Prints the table shown on the printer chosen with mnuPrintSetup.
    ''' </summary>
    Private Sub mnuPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPrint.Click
        Try
            PrepareDocument()
            mMaterials.Printer.Document.Print()
        Catch ex As Exception
            GeneralsMat.SendMessageBox(mMaterials, MsgBoxStyle.Exclamation, ex)
        Finally
            RemoveHandler mMaterials.Printer.Document.PrintPage, AddressOf Document_PrintPage
        End Try
    End Sub

    ''' <summary>
    ''' Shows the pages mnuPrint would print.
    ''' </summary>
    Private Sub mnuPrintView_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPrintView.Click
        Try
            PrepareDocument()
            Using Preview As New PrintPreviewDialog With {.Document = mMaterials.Printer.Document}
                Preview.ShowDialog(Me)
            End Using
        Catch ex As Exception
            GeneralsMat.SendMessageBox(mMaterials, MsgBoxStyle.Exclamation, ex)
        Finally
            RemoveHandler mMaterials.Printer.Document.PrintPage, AddressOf Document_PrintPage
        End Try
    End Sub

    ''' <summary>
    ''' One line a row of the view: its code, indented by level, and its title.
    ''' </summary>
    Private Sub PrepareDocument()
        Dim CV As CollectorView = ActiveView()
        Dim TitleColumn As String = If(String.IsNullOrEmpty(CV.TitleColumn), "Title", CV.TitleColumn)
        PrintLines = New List(Of String)
        If CV.Data IsNot Nothing Then
            Dim Delimitation As String = CV.Data.CodeDelimitation
            For Each Code As String In CV.GetKeys
                Dim Title As String = ""
                Try
                    Title = CStr(CV.Data.Rows(Code, TitleColumn))
                Catch ex As Exception
                End Try
                Dim Level As Integer = If(String.IsNullOrEmpty(Delimitation), 0, Split(Code, Delimitation).Length - 1)
                PrintLines.Add(New String(" "c, Level * 4) & Code & "    " & Title)
            Next
        End If
        PrintLineIndex = 0
        mMaterials.Printer.Document.DocumentName = Text
        AddHandler mMaterials.Printer.Document.PrintPage, AddressOf Document_PrintPage
    End Sub

    Private Sub Document_PrintPage(ByVal sender As Object, ByVal e As PrintPageEventArgs)
        Using PrintFont As New Font("Arial", 10)
            Dim y As Single = e.MarginBounds.Top
            Dim LineHeight As Single = PrintFont.GetHeight(e.Graphics)
            Do While PrintLineIndex < PrintLines.Count AndAlso y + LineHeight <= e.MarginBounds.Bottom
                e.Graphics.DrawString(PrintLines(PrintLineIndex), PrintFont, Brushes.Black, e.MarginBounds.Left, y)
                y += LineHeight
                PrintLineIndex += 1
            Loop
        End Using
        e.HasMorePages = PrintLineIndex < PrintLines.Count
        ' A preview prints the document again when shown: it starts over from the first line.
        If Not e.HasMorePages Then PrintLineIndex = 0
    End Sub
#End Region

End Class
