Partial Friend Class frmInterface
    Inherits ObvaNex.Library.frmIFORM

#Region "Print"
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
    ''' Prints the table shown on the printer chosen with mnuPrintSetup. Every view is given the
    ''' printer's document, and the view in front is the one that prints on it.
    ''' </summary>
    Private Sub mnuPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPrint.Click
        Try
            mMaterials.Printer.Document.DocumentName = Text
            mMaterials.Printer.Document.Print()
        Catch ex As Exception
            GeneralsMat.SendMessageBox(mMaterials, MsgBoxStyle.Exclamation, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the pages mnuPrint would print.
    ''' </summary>
    Private Sub mnuPrintView_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPrintView.Click
        Try
            mMaterials.Printer.Document.DocumentName = Text
            Dim Controller As Printing.PrintController = mMaterials.Printer.Document.PrintController
            Using Preview As New PrintPreviewDialog With {.Document = mMaterials.Printer.Document}
                Preview.ShowDialog(Me)
            End Using
            ' Mono's preview leaves its own controller on the document, which mnuPrint would then print to.
            mMaterials.Printer.Document.PrintController = Controller
        Catch ex As Exception
            GeneralsMat.SendMessageBox(mMaterials, MsgBoxStyle.Exclamation, ex)
        End Try
    End Sub
#End Region

End Class
