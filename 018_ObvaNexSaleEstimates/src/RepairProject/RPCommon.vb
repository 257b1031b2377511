' Gathers the sale's definition objects in one place and keeps dictionaries of batch and article
' jobs keyed by string. Its rounding helpers pass values through the estimate owner's plugin
' formatting and convert the result back to Double.
Namespace RepairProject
Partial Friend Class RPCommon
  Implements IDisposable
  '
  Public ReadOnly Generalities As GeneralitiesDefinition
  '
  '==========================================================================================
  '
  Public ReadOnly Items As Dictionary(Of String, RPBatch)
  ''' <summary>
  ''' Article jobs are held separately from the batch jobs in Items but use the same kind of string
  ''' key.
  ''' </summary>
  Public ReadOnly ItemsArticles As Dictionary(Of String, RPArticles)
  '
  '==========================================================================================
  '
  Public Sub New(ByRef Sale As SaleEstimates_Class)
    Me.Items = New Dictionary(Of String, RPBatch)
    Me.ItemsArticles = New Dictionary(Of String, RPArticles)
    '
    Me.Generalities = Sale.Generalities
    Me.Estimate = Sale.EstimatedSpecifications
    Me.VATs = Sale.VATs
    Me.BuildingContract = Sale.BuildingContract
    Me.Articles = Sale.Articles
    Me.Contractors = Sale.Contractors
    Me.Quantitative = Sale.Quantitative
  End Sub
  '
  '==========================================================================================
  '
  Public Sub Dispose() Implements IDisposable.Dispose
    ' Empties both dictionaries without disposing the jobs they held.
    Me.Items.Clear()
    Me.ItemsArticles.Clear()
    GC.SuppressFinalize(Me)
  End Sub
  '
  '==========================================================================================
  '
  Public Function GetArroundPrice(ByVal Value As Double) As Double
    ' Each helper returns the plugin's formatted value converted to Double with CDbl.
    Return CDbl(Estimate.Parent.Plugin.ArroundPrice.GetFormated(Value))
  End Function
  Public Function GetArroundQuantity(ByVal Value As Double, ByVal Unit As String) As Double
    Return CDbl(Estimate.Parent.Plugin.ArroundQuantity.GetFormated(Value, Unit))
  End Function
  Public Function GetArroundRate(ByVal Value As Double) As Double
    Return CDbl(Estimate.Parent.Plugin.ArroundRate.GetFormated(Value))
  End Function
End Class
End Namespace
