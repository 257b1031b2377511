Namespace RepairProject
Partial Friend Class RPCommon
  Public ReadOnly Estimate As EstimatedSpecificationsDefinition
  Public ReadOnly VATs As VATsDefinition
  Public ReadOnly BuildingContract As BuildingContractDefinition
  Public ReadOnly Articles As ArticlesDefinition
  Public ReadOnly Contractors As ContractorsDefinition
  Public ReadOnly Quantitative As QuantitativeDefinition
  '
  '==========================================================================================
  '
  ''' <summary>
  ''' Repairs the project: the quantities' formulas first, then one worker for each batch of the
  ''' estimate (a top-level code and the codes under it) and one for each top-level article, run
  ''' by Progress. A worker's error, or a cancel, is thrown.
  ''' </summary>
  Public Sub Calcul(ByRef Progress As Progress)
    Using Quantities As New RPQuantities(Me.Quantitative)
      Quantities.Calcul()
    End Using
    '
    Dim Batches As List(Of String()) = GetBatches(Me.Estimate.Keys, Me.Estimate.CodeDelimitation)
    ' The articles read the works' Quantity_Total: their workers wait until every batch is done.
    Dim BatchesDone As New System.Threading.CountdownEvent(Batches.Count)
    For Each Keys As String() In Batches
      Dim Worker As New System.ComponentModel.BackgroundWorker With {.WorkerReportsProgress = True, .WorkerSupportsCancellation = True}
      Dim Batch As New RPBatch(Me.Generalities, Me.Estimate, Me.VATs, Me.BuildingContract, Keys, Worker)
      Me.Items.Add(Keys(0), Batch)
      Batch.BatchesDone = BatchesDone
      AddHandler Worker.DoWork, AddressOf Batch.CalculThenSignal
      Progress.Add(Worker, Keys(0) & " " & Me.Estimate.GetStringValue(Keys(0), "Title"))
    Next
    For Each Keys As String() In GetBatches(Me.Articles.Keys, Me.Articles.CodeDelimitation)
      Dim Worker As New System.ComponentModel.BackgroundWorker With {.WorkerReportsProgress = True, .WorkerSupportsCancellation = True}
      Dim Article As New RPArticles(Me.Generalities, Me.Estimate, Me.Articles, Keys, Worker)
      Me.ItemsArticles.Add(Keys(0), Article)
      Article.BatchesDone = BatchesDone
      AddHandler Worker.DoWork, AddressOf Article.WaitThenCalcul
      Progress.Add(Worker, Keys(0) & " " & Me.Articles.GetStringValue(Keys(0), "Title"))
    Next
    If Me.Items.Count = 0 AndAlso Me.ItemsArticles.Count = 0 Then Exit Sub
    '
    ' A worker's error is thrown before the cancel it leads to.
    Dim Result As DialogResult = Progress.ShowDialog()
    If Progress.Response IsNot Nothing AndAlso Progress.Response.Error IsNot Nothing Then Throw Progress.Response.Error
    If Result <> DialogResult.OK OrElse (Progress.Response IsNot Nothing AndAlso Progress.Response.Cancelled) Then Throw New ExceptionTranslated(Translation.Message.Cancelled)
  End Sub
  '
  ''' <summary>
  ''' Splits the sorted keys at each top-level code: {A, A.1, A.2, B} gives {A, A.1, A.2} and {B}.
  ''' </summary>
  Private Shared Function GetBatches(ByVal Keys As String(), ByVal CodeDelimitation As String) As List(Of String())
    Dim Batches As New List(Of String())
    If Keys Is Nothing Then Return Batches
    Dim Batch As List(Of String) = Nothing
    For Each Key As String In Keys
      If Batch Is Nothing OrElse Not Key.Contains(CodeDelimitation) Then
        Batch = New List(Of String)
        Batches.Add(Nothing)
      End If
      Batch.Add(Key)
      Batches(Batches.Count - 1) = Batch.ToArray
    Next
    Return Batches
  End Function
End Class
'
'==========================================================================================
'
Partial Friend Class RPBatch
  Public ReadOnly Estimate As EstimatedSpecificationsDefinition
  Public ReadOnly VATs As VATsDefinition
  Public ReadOnly BuildContract As BuildingContractDefinition
  Public BatchesDone As System.Threading.CountdownEvent
  '
  ''' <summary>The DoWork of the batch's worker: Calcul, then signals BatchesDone, even on error.</summary>
  Public Sub CalculThenSignal(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
    Try
      Me.Calcul(sender, e)
    Finally
      Me.BatchesDone.Signal()
    End Try
  End Sub
End Class
'
Partial Friend Class RPArticles
  Public ReadOnly Estimate As EstimatedSpecificationsDefinition
  Public ReadOnly Articles As ArticlesDefinition
  Public BatchesDone As System.Threading.CountdownEvent
  '
  ''' <summary>The DoWork of the article's worker: waits until every batch is done, then Calcul.</summary>
  Public Sub WaitThenCalcul(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
    Me.BatchesDone.Wait()
    Me.Calcul(sender, e)
  End Sub
End Class
'
Partial Friend MustInherit Class RPItem
  Public ReadOnly Estimate As EstimatedSpecificationsDefinition
End Class
'
Partial Friend MustInherit Class RPItemA
  Public ReadOnly Estimate As EstimatedSpecificationsDefinition
  Public ReadOnly Articles As ArticlesDefinition
End Class
'
Partial Class RPItemQ
  Public ReadOnly Quantitative As QuantitativeDefinition
End Class
'
Partial Class RPQuantities
  Public ReadOnly Quantities As QuantitativeDefinition
End Class
'
Partial Class RPWork
  Public ReadOnly BuildContract As BuildingContractDefinition
  Public ReadOnly Dimensions As DimensionsDefinition
End Class
End Namespace
