Imports ObvaNex.Library

''' <summary>
''' Holds one link between a work specification and a work in a single Row. With a parent, each
''' change goes to the parent's table and the owner is asked to recalculate; without a parent, the
''' Row is the only store.
''' </summary>
<ComClass()> _
Public Class EstimatedSpecification_Works_Link
   Implements IDisposable ' Dichiara che questa classe implementa il pattern IDisposable

#Region " Membri "

   ''' <summary>
   ''' Contiene i dati della lavorazione collegata alla specifica delle lavorazioni.
   ''' </summary>
   ''' <remarks></remarks>
   Private Row As ObvaNex.Library.Row

   ''' <summary>
   ''' Contiene un riferimento alla classe padre, <see cref="EstimatedSpecification_Works_Links"/>.
   ''' </summary>
   ''' <remarks></remarks>
   Private mParent As EstimatedSpecification_Works_Links

   '''<summary>
   ''' Contiene un riferimento alla classe proprietaria. 
   ''' </summary>
   ''' <remarks></remarks>
   Friend ReadOnly mSaleEstimates As SaleEstimates_Class

   ''' <summary>
   ''' Contiene il valore predefinito per la proprietà <c>Price_RateFG</c>, ovvero zero.
   ''' </summary>
   ''' <remarks></remarks>
   Private Const default_Price_RateFG As Double = 0

   ''' <summary>
   ''' Contiene il valore predefinito per la proprietà <c>Quantity</c>, ovvero zero.
   ''' </summary>
   ''' <remarks></remarks>
   Private Const default_Quantity As Double = 0

#End Region
#Region " New "

   ''' <summary>
   ''' Crea una istanza della classe utilizzando il riferimento al database specificato.
   ''' Il collegamento deve ancora essere creato.
   ''' </summary>
   ''' <param name="Parent">Indica una istanza della classe <see cref="EstimatedSpecification_Works_Links"/> che rappresenta la specifica delle lavorazioni collegata.</param>
   ''' <param name="Row">Indica i dati della lavorazione collegata alla specifica delle lavorazioni.</param>
   ''' <remarks></remarks>
   Public Sub New(ByRef Parent As EstimatedSpecification_Works_Links, ByRef Row As ObvaNex.Library.Row)

      If Parent Is Nothing Then
         Throw New ObvaNex.Library.ExceptionTranslated(Library.Translation.Message.Library_Parameter_NotOptional, "Parent")
      End If

      If Row Is Nothing Then
         Throw New ObvaNex.Library.ExceptionTranslated(Library.Translation.Message.Library_Parameter_NotOptional, "Row")
      End If

      ' Both key values must already be in the Row. Len returns 0 for Nothing as well as for an
      ' empty string, so a null Code or CodeWork is rejected here too.
      If Len(Row.Item("Code")) = 0 Then Throw New ObvaNex.Library.ExceptionTranslated(Library.Translation.Message.Library_Parameter_NotOptional, "Code")
      If Len(Row.Item("CodeWork")) = 0 Then Throw New ObvaNex.Library.ExceptionTranslated(Library.Translation.Message.Library_Parameter_NotOptional, "CodeWork")

      Me.mParent = Parent
      ' The owning library is reached four Parent levels up, so every level of that chain must be
      ' set before a link is built.
      Me.mSaleEstimates = Me.mParent.Parent.Parent.Parent
      Me.Row = Row

      ' Verifica che all'oggetto Row vi siano tutti gli elementi che costituiscono questa classe
      Call Me.CheckRow()

   End Sub

   ''' <summary>
   ''' Crea una istanza della classe utilizzando il riferimento al database specificato.
   ''' Il collegamento deve ancora essere creato.
   ''' </summary>
   ''' <param name="SaleEstimates">Indica la libreria che gestisce il database.</param>
   ''' <param name="Code">Indica il codice della specifica della lavorazione collegata alla specifica delle lavorazioni.</param>
   ''' <param name="CodeWork">Indica il codice della lavorazione collegata alla specifica delle lavorazioni.</param>
   ''' <remarks></remarks>
   Public Sub New(ByRef SaleEstimates As SaleEstimates_Class, _
                  ByVal Code As String, _
                  ByVal CodeWork As String)

      If Len(Code) = 0 Then Throw New ObvaNex.Library.ExceptionTranslated(Library.Translation.Message.Library_Parameter_NotOptional, "Code")
      If Len(CodeWork) = 0 Then Throw New ObvaNex.Library.ExceptionTranslated(Library.Translation.Message.Library_Parameter_NotOptional, "CodeWork")
      If SaleEstimates Is Nothing Then Throw New ObvaNex.Library.ExceptionTranslated(Library.Translation.Message.Library_Parameter_NotOptional, "SaleEstimates")

      Me.mSaleEstimates = SaleEstimates
      ' With no parent, the setters skip the table update and the owner recalculation and only
      ' write to the Row.
      Me.mParent = Nothing

      ' Crea il nuovo collegamento
      Me.Row = New ObvaNex.Library.Row()
      ' The keys go in before CheckRow, so CheckRow only ever adds the value columns.
      Me.Row.Add1("Code", Code)
      Me.Row.Add1("CodeWork", CodeWork)

      ' Verifica che all'oggetto Row vi siano tutti gli elementi che costituiscono questa classe
      Call Me.CheckRow()

   End Sub

   ''' <summary>
   ''' Crea una istanza della classe utilizzando il riferimento al database specificato.
   ''' Il collegamento deve ancora essere creato.
   ''' </summary>
   ''' <param name="Parent">Indica una istanza della classe <see cref="EstimatedSpecification_Works_Links"/> che rappresenta la specifica delle lavorazioni collegata.</param>
   ''' <param name="Code">Indica il codice della specifica della lavorazione collegata alla specifica delle lavorazioni.</param>
   ''' <param name="CodeWork">Indica il codice della lavorazione collegata alla specifica delle lavorazioni.</param>
   ''' <param name="InitialValues">Specifica i valini iniziali.</param>
   ''' <remarks></remarks>
   Public Sub New(ByRef Parent As EstimatedSpecification_Works_Links, _
                  ByVal Code As String, _
                  ByVal CodeWork As String, _
                  ByRef InitialValues As ObvaNex.Library.ValuesDefinition)

      If Parent Is Nothing Then Throw New ObvaNex.Library.ExceptionTranslated(Library.Translation.Message.Library_Parameter_NotOptional, "Parent")
      If Len(Code) = 0 Then Throw New ObvaNex.Library.ExceptionTranslated(Library.Translation.Message.Library_Parameter_NotOptional, "Code")
      If Len(CodeWork) = 0 Then Throw New ObvaNex.Library.ExceptionTranslated(Library.Translation.Message.Library_Parameter_NotOptional, "CodeWork")

      Me.mParent = Parent
      Me.mSaleEstimates = Parent.Parent.Parent.Parent

      Dim Keys() As String
      Dim i As Integer

      ' Crea il nuovo collegamento
      Me.Row = New ObvaNex.Library.Row()
      Me.Row.Add1("Code", Code)
      Me.Row.Add1("CodeWork", CodeWork)
      ' Code and CodeWork from InitialValues are skipped, so the constructor arguments always win
      ' over any key copy inside InitialValues.
      If InitialValues Is Nothing = False Then
         Keys = InitialValues.Keys
         ' Relies on Keys holding Count entries in the same order as the collection.
         For i = 0 To InitialValues.Count - 1
            If Keys(i) = "Code" = False And Keys(i) = "CodeWork" = False Then
               Me.Row.Add(Keys(i), InitialValues.Item(Keys(i)))
            End If
         Next
      End If

      ' Verifica che all'oggetto Row vi siano tutti gli elementi che costituiscono questa classe
      Call Me.CheckRow()

   End Sub

   ''' <summary>
   ''' Crea una istanza della classe utilizzando il riferimento al database specificato.
   ''' Il collegamento deve ancora essere creato.
   ''' </summary>
   ''' <param name="Parent">Indica una istanza della classe <see cref="EstimatedSpecification_Works_Links"/> che rappresenta la specifica delle lavorazioni collegata.</param>
   ''' <param name="Code">Indica il codice della specifica della lavorazione collegata alla specifica delle lavorazioni.</param>
   ''' <param name="CodeWork">Indica il codice della lavorazione collegata alla specifica delle lavorazioni.</param>
   ''' <param name="InitialValues">Specifica i valini iniziali.</param>
   ''' <remarks></remarks>
   Public Sub New(ByRef Parent As EstimatedSpecification_Works_Links, _
                  ByVal Code As String, _
                  ByVal CodeWork As String, _
                  ByRef InitialValues As ObvaNex.Library.Row)

      If Parent Is Nothing Then Throw New ObvaNex.Library.ExceptionTranslated(Library.Translation.Message.Library_Parameter_NotOptional, "Parent")
      If Len(Code) = 0 Then Throw New ObvaNex.Library.ExceptionTranslated(Library.Translation.Message.Library_Parameter_NotOptional, "Code")
      If Len(CodeWork) = 0 Then Throw New ObvaNex.Library.ExceptionTranslated(Library.Translation.Message.Library_Parameter_NotOptional, "CodeWork")

      Me.mParent = Parent
      Me.mSaleEstimates = Parent.Parent.Parent.Parent

      Dim Keys() As String
      Dim i As Integer

      ' Crea il nuovo collegamento
      Me.Row = New ObvaNex.Library.Row()
      Me.Row.Add1("Code", Code)
      Me.Row.Add1("CodeWork", CodeWork)
      ' Same rules as the ValuesDefinition overload: the argument keys win, and the other columns
      ' are copied before CheckRow fills the gaps.
      If InitialValues Is Nothing = False Then
         Keys = InitialValues.Keys
         For i = 0 To InitialValues.Count - 1
            If Keys(i) = "Code" = False And Keys(i) = "CodeWork" = False Then
               Me.Row.Add(Keys(i), InitialValues.Item(Keys(i)))
            End If
         Next
      End If

      ' Verifica che all'oggetto Row vi siano tutti gli elementi che costituiscono questa classe
      Call Me.CheckRow()

   End Sub

#End Region
#Region " Dispose "

   ''' <summary>
   '''   Chiude correttamente l'istanza di questa classe visualizzato.
   ''' </summary>
   ''' <remarks></remarks>
   Public Sub Dispose() Implements IDisposable.Dispose

      ' Dealloca lo spazio utilizzato dalla variabile
      If Me.Row Is Nothing = False Then
         ' The Row is disposed even when the caller passed it in, so that Row must not be used
         ' elsewhere after Dispose. Every property fails afterwards because Row is Nothing.
         Me.Row.Dispose()
         Me.Row = Nothing
      End If

      Me.mParent = Nothing

      ' Rimuove questo oggetto dal GarbageCollector così da esegui il più velocemente possibile la sua eliminazione
      GC.SuppressFinalize(Me)

   End Sub

#End Region
#Region " Controlla le proprietà "

   ''' <summary>
   ''' Controlla che l'oggetto Row contenga tutte le proprietà necessarie per la corretta esecuzione di questo codice.
   ''' Se mancano inserisce i valori predefiniti.
   ''' </summary>
   ''' <remarks></remarks>
   Private Sub CheckRow()

      ' Inserisce i valori predefiniti
      If Row.ContainsKey("Price_RateFG") = False Then
         ' Defaults only fill missing columns, so values supplied through a Row or InitialValues
         ' are never overwritten.
         Row.Add3("Price_RateFG", default_Price_RateFG)
      End If

      If Row.ContainsKey("Quantity") = False Then
         Row.Add3("Quantity", default_Quantity)
      End If

      If Row.ContainsKey("Quantity_Total") = False Then
         ' Starts at zero even when Quantity was supplied; only the Quantity setter brings the
         ' total in line.
         Row.Add3("Quantity_Total", 0.0)
      End If

   End Sub

#End Region
#Region " Proprietà "

   ''' <summary>
   ''' Specifica un riferimento alla classe padre, <see cref="EstimatedSpecification_Works_Links"/>.
   ''' </summary>
   ''' <value></value>
   ''' <remarks></remarks>
   Public ReadOnly Property Parent() As EstimatedSpecification_Works_Links
      Get
         Return Me.mParent
      End Get
   End Property

   ''' <summary>
   '''   Ottiene la riga.
   ''' </summary>
   ''' <remarks></remarks>
   '''<include file='IncludeComments.xml' path='Comments/Comment[@name="GetRow"]/*'/>
   Public Function GetRow() As ObvaNex.Library.Row
      ' Values written straight to this row skip the rounding and the parent table update done by
      ' the setters.
      Return Me.Row
   End Function

   ''' <summary>
   ''' Specifica il codice della specifica della lavorazione collegata alla specifica delle lavorazioni.
   ''' </summary>
   ''' <value></value>
   '''<include file='IncludeComments.xml' path='Comments/Comment[@name="Code"]/*'/>
   Public ReadOnly Property Code() As String
      Get
         Return Me.Row.Item("Code")
      End Get
   End Property

   ''' <summary>
   ''' Specifica il codice della lavorazione collegata alla specifica delle lavorazioni.
   ''' </summary>
   ''' <value></value>
   '''<include file='IncludeComments.xml' path='Comments/Comment[@name="CodeWork"]/*'/>
   Public ReadOnly Property CodeWork() As String
      Get
         Return Me.Row.Item("CodeWork")
      End Get
   End Property

   ''' <summary>
   ''' Specifica il prezzo della manodopera utilizzata per questa lavorazione, espresso in <see cref="Money"/> per <see cref="Times"/>.
   ''' </summary>
   ''' <value></value>
   ''' <remarks></remarks>
   Public Property Price_RateFG() As Double
      Get
         Return Me.Row.Item3("Price_RateFG")

      End Get
      Set(ByVal value As Double)

         ' Aggiorna se stesso
         If Me.mParent Is Nothing = False Then

            ' Only an owner of type EstimatedSpecificationDefinition keeps a rate, rounded. Any
            ' other owner forces the rate to 0.
            If Me.mParent.Parent Is Nothing = False AndAlso TypeOf Me.mParent.Parent Is EstimatedSpecificationDefinition Then
               ' E' una specifica

               value = Me.GetRate_Rounded(value)

            Else
               ' E' una lavorazione

               ' Non ci sono i livelli
               value = 0

            End If

            ' The table is written before the Row. If the update throws, for example on a
            ' read-only table, the Row keeps its old rate.
            Me.mParent.Update(Me.Row.Item("CodeWork"), _
                               "Price_RateFG", _
                               value)

         Else
            ' Arrotonda i dati secondo i parametri definiti.
            value = Me.GetRate_Rounded(value)

         End If

         ' Without a parent, the rounded value is stored only here.
         Me.Row.Item("Price_RateFG") = value

         ' Poiché questa classe viene usata solo dalle specifiche per e 
         ' dovendo aggiornare il prezzo di acquisto viene richiamato questa proprietà sull'owner
         ' in modo da applicare, ad esempio, le funzioni di approssimazioni definite dall'utente
         If Me.mParent Is Nothing = False Then
            If Me.mParent.Parent Is Nothing = False AndAlso TypeOf Me.mParent.Parent Is EstimatedSpecificationDefinition Then
               ' E' una specifica
               With DirectCast(Me.mParent.Parent, EstimatedSpecificationDefinition)
                  .Price_PurchaseNotUpdateByContractor = .Price_PurchaseNotUpdateByContractor
               End With


            Else
               ' E' una lavorazione
               With DirectCast(Me.mParent.Parent, SubWorkDefinition)
                  .Price_PurchaseNoVerification = .Price_PurchaseNoVerification
               End With


            End If
         End If

      End Set
   End Property

   ''' <summary>
   ''' Specifica la quantità di ripetizioni di questa lavorazione nella specifica delle lavorazioni.
   ''' </summary>
   ''' <value></value>
   ''' <remarks></remarks>
   Public Property Quantity() As Double
      Get
         Return Me.Row.Item3("Quantity")
      End Get
      Set(ByVal value As Double)

         ' Aggiorna se stesso
         If Me.mParent Is Nothing Then
            ' Without a parent there is no unit to round against, so the value is stored as given
            ' and the total equals it. Setting 3.456 stores 3.456 in both.
            Me.Row.Item("Quantity") = value
            Me.Row.Item("Quantity_Total") = value

         Else
            ' Rounding uses the owner's Unit, which is why it is only reached when a parent
            ' exists.
            value = Me.GetQuantity_Rounded(value)
            ' The table is written before the Row, so a failing update leaves the Row unchanged.
            Me.mParent.Update(Me.Row.Item("CodeWork"), _
                                "Quantity", _
                                value)
            Me.Row.Item("Quantity") = value

            If Me.mParent.Parent Is Nothing = False AndAlso TypeOf Me.mParent.Parent Is EstimatedSpecificationDefinition Then
               ' E' una specifica
               With DirectCast(Me.mParent.Parent, EstimatedSpecificationDefinition)
                  ' UpdateQuantityLinks must run first: the total is read back from the shared
                  ' table on the next line, not computed here.
                  .UpdateQuantityLinks(Me)
                  Me.Row.Item("Quantity_Total") = Me.mParent.sData.Rows(Me.Row.Item("Code"), Me.Row.Item("CodeWork"), "Quantity_Total")
                  ' The owner's price is refreshed only after the Row holds the new total.
                  .Price_PurchaseNotUpdateByContractor = .Price_PurchaseNotUpdateByContractor
               End With

            Else
               ' E' una lavorazione
               With DirectCast(Me.mParent.Parent, SubWorkDefinition)
                  .UpdateQuantityLinks(Me)
                  ' Same order as the specification branch: recalculate the links, read the total
                  ' from the table, then refresh the owner's price.
                  Me.Row.Item("Quantity_Total") = Me.mParent.sData.Rows(Me.Row.Item("Code"), Me.Row.Item("CodeWork"), "Quantity_Total")
                  .Price_PurchaseNoVerification = .Price_PurchaseNoVerification
               End With

            End If

         End If

      End Set
   End Property

   ''' <summary>
   ''' Specifica, in sola lettura, la quantità totale di ripetizioni della lavorazione master presente all'interno
   ''' della lavorazione(slave) padre. Il valore è ottenuto dalla proprietà Quantity delle lavorazioni padri.
   ''' </summary>
   ''' <value></value>
   ''' <remarks></remarks>
   Public ReadOnly Property Quantity_Total() As Double
      Get
         ' Changes only through the Quantity setter; without a parent it is the plain quantity.
         Return Me.Row.Item3("Quantity_Total")
      End Get
   End Property

#End Region
#Region " Funzioni private "

   ''' <summary>
   ''' Arrotonda il tasso o il rate secondo quanto deciso dalla funzione di
   ''' arrotondamento definita dall'utente.
   ''' </summary>
   ''' <param name="Value"></param>
   ''' <returns></returns>
   ''' <remarks></remarks>
   Private Function GetRate_Rounded(ByVal Value As Double) As Double

      ' The rate is rounded without regard to any unit, unlike the quantity.
      Return Me.mSaleEstimates.Plugin.ArroundRate.GetRounded(Value)

   End Function

   ''' <summary>
   ''' Arrotonda la quantità in base a quanto deciso dalla funzione di 
   ''' arrotondamento per le quantità.
   ''' </summary>
   ''' <param name="Value"></param>
   ''' <returns></returns>
   ''' <remarks></remarks>
   Private Function GetQuantity_Rounded(ByVal Value As Double) As Double

      ' Dereferences mParent.Parent, so this must not be called on a link without a parent.
      Return Me.mSaleEstimates.Plugin.ArroundQuantity.GetRounded(Value, Me.mParent.Parent.Unit)

   End Function

#End Region
End Class ' EstimatedSpecification_Works_Link
