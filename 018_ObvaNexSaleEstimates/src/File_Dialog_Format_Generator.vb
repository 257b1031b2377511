#Region "IMPORTATION"
''' <summary>
''' Adds the given locations to the estimate's location table, using the background worker
''' passed in.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Friend Class GeneratorSaleTaskLocations : Implements IDisposable
    Public Sales As SaleEstimates_Class = Nothing 'Feuille active
    Public CodeDelimitationOfLocation As String 'Delimiteur des LOCALISATIONS
    Public Locations As GeneratorSaleLocations      'Liste des Localisations
    Private sData As ObvaNex.Library.ITable1
    '*****************************
    '*  METHODES - INITIALISEUR  *
    '*****************************
    Friend Sub New(ByRef Sale As SaleEstimates.SaleEstimates_Class, ByRef Loc As GeneratorSaleLocations, _
                   ByVal CodeDelimitation As String, ByRef Worker As System.ComponentModel.BackgroundWorker)
        Me.Locations = Loc
        Me.CodeDelimitationOfLocation = CodeDelimitation
        Me.Sales = Sale
        Me.sData = Me.Sales.Locations.sData
        ' Worker is declared WithEvents, so this assignment is what hooks up Worker_DoWork.
        Me.Worker = Worker
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        If Me.Worker IsNot Nothing Then
            ' CancelAsync throws if the worker was created with WorkerSupportsCancellation
            ' off.
            If Me.Worker.IsBusy Then
                ' DoWork still uses the fields below; it stops at its next cancellation check.
                Me.Worker.CancelAsync()
                Return
            End If
            Me.Worker.Dispose()
            Me.Worker = Nothing
        End If
        Me.Sales = Nothing
        Me.Locations = Nothing
        Me.sData = Nothing
        'Note: s'il y a un processus proprietaire terminer le dispose par une boucle sur les Filiales
        '      sinon terminer le Dispose par GC.SuppressFinalize(Me) 
        GC.SuppressFinalize(Me)
    End Sub

    Public WithEvents Worker As System.ComponentModel.BackgroundWorker
    Private Sub Worker_DoWork(sender As System.Object, e As System.ComponentModel.DoWorkEventArgs) Handles Worker.DoWork
        ' With an empty list the loop does not run, so nothing is divided by zero and nothing
        ' is reported.
        For kp As Integer = 0 To Me.Locations.Count - 1
            Using Location As LocationDefinition = New LocationDefinition(Me.Sales, Me.Locations.Item(kp), Nothing)
                Me.sData.Add(Location.Code, Location.GetRow)
                ' Progress is reported before the item counts as done. For 4 items this gives
                ' 0, 25, 50, 75, and never 100. ReportProgress requires WorkerReportsProgress.
                Me.Worker.ReportProgress((kp / Me.Locations.Count) * 100)
                ' The check comes after the add, so the current item and all earlier ones stay
                ' in the table after a cancel.
                If Me.Worker.CancellationPending Then
                    e.Cancel = True
                    Exit For
                End If
            End Using
        Next kp
    End Sub
End Class

<System.Runtime.InteropServices.ComVisible(False)> _
Partial Friend Class GeneratorSaleTaskQuantitative : Implements IDisposable
    Public Sales As SaleEstimates_Class = Nothing 'Feuille active
    Public CodeDelimitationOfQuantity As String 'Delimiteur des QUANTITES
    Private sData As ObvaNex.Library.ITable1
    '*****************************
    '*  METHODES - INITIALISEUR  *
    '*****************************
    Friend Sub New(ByRef Sale As SaleEstimates.SaleEstimates_Class, ByRef Qtys As List(Of QuantityDefinition), ByVal CodeDelimitation As String, _
                   ByRef Worker As System.ComponentModel.BackgroundWorker)
        Me.Quantities = Qtys
        Me.CodeDelimitationOfQuantity = CodeDelimitation
        Me.Sales = Sale
        Me.sData = Me.Sales.Quantitative.sData
        Me.Worker = Worker
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        If Me.Worker IsNot Nothing Then
            If Me.Worker.IsBusy Then
                ' DoWork still uses the fields below; it stops at its next cancellation check.
                Me.Worker.CancelAsync()
                Return
            End If
            Me.Worker.Dispose()
            Me.Worker = Nothing
        End If
        Me.Sales = Nothing
        Me.sData = Nothing
        'Note: s'il y a un processus proprietaire terminer le dispose par une boucle sur les Filiales
        '      sinon terminer le Dispose par GC.SuppressFinalize(Me) 
        GC.SuppressFinalize(Me)
    End Sub

    Public WithEvents Worker As System.ComponentModel.BackgroundWorker
    ''' <summary>
    ''' Same flow as the locations task, but the quantities are added as given, without building
    ''' a new definition.
    ''' </summary>
    Private Sub Worker_DoWork(sender As System.Object, e As System.ComponentModel.DoWorkEventArgs) Handles Worker.DoWork
        For kp As Integer = 0 To Me.Quantities.Count - 1
            Me.sData.Add(Me.Quantities.Item(kp).Code, Me.Quantities.Item(kp).GetRow)
            ' For example, 3 quantities report 0, 33 and 67, because the Double result is
            ' converted to Integer.
            Me.Worker.ReportProgress((kp / Me.Quantities.Count) * 100)
            If Me.Worker.CancellationPending Then
                e.Cancel = True
                Exit For
            End If
        Next kp
    End Sub
End Class
#End Region
