' Runs in a BackgroundWorker and writes direct items into the sale estimates: title items always,
' other items only when their quantity is non-zero. Each item is added as a definition built from
' its ToRow. Each non-title item is then fetched again by code to set its purchase price,
' quantitative links and a positive formula. Items are processed in Code order, sorted once by the
' constructor.
Imports ObvaNex.Library

<System.Runtime.InteropServices.ComVisible(False)> _
Friend Class GeneratorSaleTaskEstimatedDirect : Implements IDisposable
    Public Sales As SaleEstimates_Class = Nothing
    Public Items() As GeneratorSaleItemDirect = Nothing
    Public WithEvents Worker As System.ComponentModel.BackgroundWorker


    Public Sub New(ByRef Sale As SaleEstimates_Class, ByRef Items() As GeneratorSaleItemDirect, ByRef Worker As System.ComponentModel.BackgroundWorker)
        Sales = Sale
        Me.Items = Items
        Me.Worker = Worker
        ' The array is shared with the caller, so the caller's array is reordered too.
        ' String.Compare makes the ordering culture-sensitive.
        Array.Sort(Me.Items, AddressOf CompareByCode)
    End Sub
    Private Shared Function CompareByCode(x As GeneratorSaleItemDirect, y As GeneratorSaleItemDirect) As Integer
        Return String.Compare(x.Code, y.Code)
    End Function
    Public Sub Dispose() Implements IDisposable.Dispose
        If Items IsNot Nothing Then
            Items = Nothing
            Items = Nothing
        End If
        If Worker IsNot Nothing Then
            If Worker.IsBusy Then Worker.CancelAsync()
            Worker.Dispose()
            Worker = Nothing
        End If
        Sales = Nothing
        GC.SuppressFinalize(Me)
    End Sub

    Private Sub Worker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles Worker.DoWork
        For I As Integer = 0 To Items.Length - 1
            Dim Item As GeneratorSaleItemDirect = Items(I)
            If Item.IsTitle OrElse Item.Quantity <> 0 Then
                ' This definition is only the one handed to Add. For non-title items it is
                ' disposed and the stored one is fetched by Item.Code, so later changes go to the
                ' stored entry.
                Dim DefinitionSale As New EstimatedSpecificationDefinition(Sales, Item.Code, Item.ToRow)
                Sales.EstimatedSpecifications.Add(DefinitionSale)
                If Not Item.IsTitle Then
                    DefinitionSale.Dispose()
                    DefinitionSale = Sales.EstimatedSpecifications(Item.Code)
                    DefinitionSale.Price_Purchase = Item.Price_Purchase
                    If Item.Links.Count > 0 Then
                        For Each Link As GeneratorSaleLink In Item.Links.Values
                            Using RowX As New Row
                                Call RowX.Add3("Quantity", Link.Quantity)
                                Call RowX.Add3("Coefficient", Link.Coefficient)
                                Call RowX.Add3("Quantity_Total", Link.QuantityPonderated)
                                Call DefinitionSale.Parent.sDataQuantitativeLink.Add(Item.Code, Link.CodeQuantity, Link.CodeLocation, RowX)
                            End Using
                        Next
                        ' The self-assignment runs the Quantity_Location setter once every link
                        ' has been added.
                        DefinitionSale.Quantity_Location = DefinitionSale.Quantity_Location
                    End If
                    ' A formula of zero or less leaves the definition formula unchanged; a
                    ' positive one is stored in its string form.
                    If Item.Formula > 0 Then DefinitionSale.Formula = CStr(Item.Formula)
                End If
                DefinitionSale.Dispose()
            End If
            ' Progress is reported after every item, counted or skipped: 4 items give 25, 50, 75
            ' and 100, and cancellation only stops the loop after the current item.
            Worker.ReportProgress(CInt((I + 1) / Items.Length * 100))
            If Worker.CancellationPending Then e.Cancel = True : Return
        Next
    End Sub

End Class
