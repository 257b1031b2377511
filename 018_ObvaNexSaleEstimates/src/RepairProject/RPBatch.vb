' Builds a tree of estimate items from ordered delimited codes, computes it, and stores the root's
' per-VAT totals in the batch table. Before the calculation it adds any missing rows: one per VAT
' code for the root code in the batch table, and one for the root code in the allocation table, so
' the later updates find rows to change. It runs as a BackgroundWorker handler, reports progress
' through that worker, and exposes the root through Item.
Imports ObvaNex.Library

Namespace RepairProject
Partial Friend Class RPBatch
  Implements IDisposable
  '
  Public ReadOnly Generalities As GeneralitiesDefinition
  '
  '==========================================================================================
  '
  Public Keys As String()
  ''' <summary>
  ''' Root of the built tree; its Code is the key written to both batch tables.
  ''' </summary>
  Private mItem As RPItem
  '
  '==========================================================================================
  '
  Private Worker As System.ComponentModel.BackgroundWorker
  '
  '==========================================================================================
  '
  Public Sub New(ByRef Generalities As GeneralitiesDefinition, ByRef Estimate As EstimatedSpecificationsDefinition, ByRef VATs As VATsDefinition, ByRef BuildContract As BuildingContractDefinition, ByVal Keys As String(), ByRef Worker As System.ComponentModel.BackgroundWorker)
    Me.Generalities = Generalities
    Me.Estimate = Estimate
    Me.VATs = VATs
    Me.BuildContract = BuildContract
    '
    Me.Keys = Keys
    Me.Worker = Worker
  End Sub
  '
  '==========================================================================================
  '
  Public Sub Dispose() Implements IDisposable.Dispose
    ' Cancels a busy worker and disposes it, so this object owns the worker passed in.
    If Not Worker Is Nothing Then
      If Worker.IsBusy Then Worker.CancelAsync()
      Worker.Dispose()
      Worker = Nothing
    End If
    '
    If Not Me.mItem Is Nothing Then
      Me.mItem.Dispose()
      Me.mItem = Nothing
    End If
    '
    Me.Keys = Nothing
    '
    GC.SuppressFinalize(Me)
  End Sub
  '
  '==========================================================================================
  '
  Public ReadOnly Property Item As RPItem
    Get
      Return Me.mItem
    End Get
  End Property
  '
  '==========================================================================================
  '
  Public Sub Calcul(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
    ' This local Keys holds the VAT codes and hides the field of the same name, which holds the
    ' item codes and is reached as Me.Keys.
    Dim Keys As String() = Me.VATs.Keys
    Dim Code() As String
    Dim Idx0 As Integer
    Dim Idx1 As Integer
    Dim Folder As RPFolder
    Dim Idx2 As Integer
    Dim Idx3 As Integer
    '
    If Me.Keys.Length = 1 Then
      Me.mItem = New RPWork(Me.Estimate, Me.BuildContract, Me.Keys(0))
      Me.Worker.ReportProgress(50)
    Else
      Me.mItem = New RPFolder(Me.Estimate, Me.Keys(0))
      For Idx0 = 1 To Me.Keys.Length - 1
        Code = Me.Keys(Idx0).Split(Me.Estimate.CodeDelimitation)
        ' Generals.IsFolder decides from the key list whether the code is a folder or a work item.
        ' Parent folders must already be in the tree, since segments 1 to n-2 are fetched by name.
        If Generals.IsFolder(Me.Keys, Idx0, Estimate.CodeDelimitation) Then
          Folder = Me.mItem
          For Idx1 = 1 To Code.Length - 2
            Folder = Folder.Items(Code(Idx1))
          Next
          Folder.Items.Add(Code(Code.Length - 1), New RPFolder(Me.Estimate, Me.Keys(Idx0)))
        Else
          Folder = Me.mItem
          For Idx2 = 1 To Code.Length - 2
            Folder = Folder.Items(Code(Idx2))
          Next
          Folder.Items.Add(Code(Code.Length - 1), New RPWork(Me.Estimate, Me.BuildContract, Me.Keys(Idx0)))
        End If
        ' The same progress scale is used here: key 3 of 4 reports 75.
        Me.Worker.ReportProgress(CInt(Idx0 / Me.Keys.Length * 100.0#))
      Next
    End If
    '
    For Idx3 = 0 To Keys.Length - 1
      ' Only missing (root code, VAT code) rows are added, so running the job again does not
      ' duplicate rows.
      If Me.Generalities.sDataBatch.Rows(Me.mItem.Code, Keys(Idx3)) Is Nothing Then Me.Generalities.sDataBatch.Add(Me.mItem.Code, Keys(Idx3))
    Next
    If Me.Generalities.sDataBatchAllocation.Rows(Me.mItem.Code) Is Nothing Then Me.Generalities.sDataBatchAllocation.Add(Me.mItem.Code)
    '
    Me.mItem.Calcul()
    '
    Using Filters As New FiltersDefinition(Me.Generalities.sDataBatch.Columns)
      ' One filter set is reused for every VAT code. Condition 0 fixes the root code, and
      ' condition 1 starts at 0 and is overwritten with each VAT code in the loop.
      Filters.Add(FilterCondition.And, "Code", FilterOperator.Equal, _
                          Me.Item.Code)
      Filters.Add(FilterCondition.And, "CodeVAT", FilterOperator.Equal, _
                          0)
      ' Only VAT codes present in Prices after Calcul get their totals written; rows created above
      ' for other VAT codes keep whatever totals they had.
      For Each CodeVAT As Integer In Me.mItem.Prices.Keys
        Filters.Item(1).Value = CodeVAT
        Using Values As New ValuesDefinition(Me.Generalities.sDataBatch.Columns)
          Values.Add("Total", Me.Item.Prices(CodeVAT).Price_Total)
          Values.Add("TotalTTC", Me.Item.Prices(CodeVAT).Price_TotalTTC)
          Values.Add("TotalReserved", Me.Item.Prices(CodeVAT).Price_Total_Reserved)
          Values.Add("TotalTTCReserved", Me.Item.Prices(CodeVAT).Price_TotalTTC_Reserved)
          Me.Generalities.sDataBatch.Updates(Filters, Values)
        End Using
      Next
    End Using
    Me.Worker.ReportProgress(100)
  End Sub
End Class
End Namespace
