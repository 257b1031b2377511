' Runs in a BackgroundWorker and adds one estimated specification for each lot item with a
' non-zero quantity, taking the work definition from the materials by the item's code. The
' constructor takes a snapshot of the lot in key order. DoWork walks that snapshot and attaches
' each item's links as quantitative link rows under the sale code returned by the add. It reports
' progress after every item and stops when cancellation is requested.
Imports ObvaNex.Library
Imports ObvaNex.Materials

<System.Runtime.InteropServices.ComVisible(False)> _
Friend Class GeneratorSaleTaskEstimated : Implements IDisposable
    Public Materials As Materials.Materials_Class = Nothing
    Public Sales As SaleEstimates.SaleEstimates_Class = Nothing
    Public Items() As GeneratorSaleItem = Nothing
    Public WithEvents Worker As System.ComponentModel.BackgroundWorker


    ''' <summary>
    ''' Mat is declared Object and is converted to Materials_Class on assignment, so an object of
    ''' another type throws here.
    ''' </summary>
    Public Sub New(ByRef Mat As Object, ByRef Sale As SaleEstimates_Class, ByRef Lot As GeneratorSaleLot, ByRef Worker As System.ComponentModel.BackgroundWorker)
        Materials = Mat
        Sales = Sale
        Items = Lot.ToArray
        Me.Worker = Worker
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        ' A running job is only asked to cancel and keeps the data it still works on.
        If Worker IsNot Nothing AndAlso Worker.IsBusy Then
            Worker.CancelAsync()
            Return
        End If
        If Items IsNot Nothing Then
            Items = Nothing
            Items = Nothing
        End If
        If Worker IsNot Nothing Then
            If Worker.IsBusy Then Worker.CancelAsync()
            Worker.Dispose()
            Worker = Nothing
        End If
        Materials = Nothing
        Sales = Nothing
        GC.SuppressFinalize(Me)
    End Sub

    Private Sub Worker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles Worker.DoWork
        For I As Integer = 0 To Items.Length - 1
            Dim Item As GeneratorSaleItem = Items(I)
            ' Items with zero quantity add nothing, but they still count toward progress.
            If Item.Quantity <> 0 Then
                Dim Work As WorkDefinition = Materials.Works(Item.Code)
                Try
                    ' A missing work throws inside the Try, so Finally still runs. The exception
                    ' then leaves DoWork and ends the whole run, and BackgroundWorker hands it to
                    ' RunWorkerCompleted as its error.
                    If Work Is Nothing Then Throw New ExceptionTranslated(Translation.Message.error_ItemNotFound, Item.Code)
                    ' The code returned by Add is the key under which the new specification and
                    ' its links are stored.
                    Dim CodeSale As String = Sales.EstimatedSpecifications.Add(False, Work, Item.Formula)
                    If Item.Links.Count > 0 Then
                        Using SaleEstimatedSpecification As EstimatedSpecificationDefinition = Sales.EstimatedSpecifications(CodeSale)
                            For Each Link As GeneratorSaleLink In Item.Links.Values
                                Using RowX As New Row
                                    Call RowX.Add3("Quantity", Link.Quantity)
                                    Call RowX.Add3("Coefficient", Link.Coefficient)
                                    Call RowX.Add3("Quantity_Total", Link.QuantityPonderated)
                                    Call SaleEstimatedSpecification.Parent.sDataQuantitativeLink.Add(CodeSale, Link.CodeQuantity, Link.CodeLocation, RowX)
                                End Using
                            Next
                            ' Assigning the property to itself runs its setter with the current
                            ' value once all links have been added.
                            SaleEstimatedSpecification.Quantity_Location = SaleEstimatedSpecification.Quantity_Location
                        End Using
                    End If
                Finally
                    If Work IsNot Nothing Then Work.Dispose() : Work = Nothing
                End Try
            End If
            ' Progress is the share of items handled so far: with 3 items, CInt gives 33, 67 and
            ' 100. An empty array skips the loop, so no division by zero happens.
            Worker.ReportProgress(CInt((I + 1) / Items.Length * 100))
            ' Cancellation is checked only after an item is finished, so the item in progress is
            ' completed before stopping.
            If Worker.CancellationPending Then e.Cancel = True : Return
        Next
    End Sub

End Class
