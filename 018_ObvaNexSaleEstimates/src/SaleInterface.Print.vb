Partial Public Class SaleInterface
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Prints the active view as it shows on screen, fitted to one page of the printer set up in
    ''' SaleEstimates.Printer; the generalities print when no table view is active.
    ''' </summary>
    Public Sub Print()
        Dim View As Control = GetActiveCollectorView()
        If View Is Nothing Then View = gdDetails
        ' Math.Max keeps the bitmap at least 1 by 1 pixel, because a Bitmap with a zero width or
        ' height cannot be created.
        Using Image As New Bitmap(Math.Max(View.Width, 1), Math.Max(View.Height, 1))
            View.DrawToBitmap(Image, New Rectangle(0, 0, Image.Width, Image.Height))
            ' The field hands the capture to Print_PrintPage, which runs inside .Print() below;
            ' the bitmap is disposed when this Using block ends.
            mPrintImage = Image
            With mSaleEstimates.Printer.Document
                ' The handler is attached only for this call and removed in Finally, so later
                ' prints on the same document neither draw this image nor get a second handler.
                AddHandler .PrintPage, AddressOf Print_PrintPage
                Try
                    .Print()
                Finally
                    RemoveHandler .PrintPage, AddressOf Print_PrintPage
                End Try
            End With
        End Using
    End Sub

    Private mPrintImage As Bitmap
    Private Sub Print_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs)
        Dim Image As Bitmap = mPrintImage
        ' The smaller ratio fits both margins, and the cap at 1 shrinks without enlarging: a
        ' 1600x800 image in 800x1000 margins gives 0.5 and 1.25, so it prints at 800x400.
        Dim Scale As Double = Math.Min(1.0, Math.Min(e.MarginBounds.Width / Image.Width, e.MarginBounds.Height / Image.Height))
        e.Graphics.DrawImage(Image, e.MarginBounds.Left, e.MarginBounds.Top, CInt(Image.Width * Scale), CInt(Image.Height * Scale))
        e.HasMorePages = False
    End Sub

    Private Sub mnuBuildingContractDuplicate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuBuildingContractDuplicate.Click
        Cursor = Cursors.WaitCursor
        Try
            Using frm As New frmDuplicate(mSaleEstimates.BuildingContract.Keys, cvBuildingContract.SelectedNode, mSaleEstimates.BuildingContract.CodeDelimitation, mSaleEstimates.BuildingContract.CodeFormat, mSaleEstimates.BuildingContract.AutoResizeCodeFormat)
                If frm.ShowDialog = Windows.Forms.DialogResult.OK Then
                    ' The undo group opens only after OK, so the duplication is undone as one
                    ' step.
                    mSaleEstimates.Undo.AddGroupe(Translator.Translate(Translation.Message.UndoDuplicate))
                    CType(mSaleEstimates.BuildingContract, IElements(Of BuildingContract_Line)).DuplicateCode(cvBuildingContract.SelectedNode, frm.NewCode)
                End If
                frm.Close()
            End Using
        Catch ex As Exception
            SendMessageBox(mSaleEstimates, MsgBoxStyle.Critical, ex)
        End Try
        ' This runs after the Catch, so the cursor is restored even when duplication fails.
        Cursor = Cursors.Default
    End Sub
End Class
