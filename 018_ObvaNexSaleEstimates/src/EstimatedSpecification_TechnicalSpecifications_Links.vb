Imports ObvaNex.Library

''' <summary>
''' A view over the shared link table, filtered by the parent's Code. It stores no rows itself, and
''' each Links call builds new link objects over the table rows.
''' </summary>
<ComClass()> _
Public Class EstimatedSpecification_TechnicalSpecifications_Links
   Implements IDisposable ' Dichiara che questa classe implementa il pattern IDisposable

   ''' <summary>
   ''' Contiene un riferimento alla classe padre.
   ''' </summary>
   ''' <remarks></remarks>
   Private mParent As EstimatedSpecificationDefinition

   ''' <summary>
   ''' Contiene la tabella dei collegamenti.
   ''' </summary>
   ''' <remarks></remarks>
   Friend sData As ObvaNex.Library.ITable2

   ''' <summary>
   ''' Crea una istanza della classe.
   ''' </summary>
   ''' <param name="Parent">Specifica la specifica di vendita.</param>
   ''' <remarks></remarks>
   Public Sub New(ByRef Parent As EstimatedSpecificationDefinition)

      If Parent Is Nothing Then
         Throw New ObvaNex.Library.ExceptionTranslated(Library.Translation.Message.Library_Parameter_NotOptional, "Parent")
      End If

      ' The table is taken from the parent's parent. A missing table is reported under the name
      ' "Library", and the parent is stored only once a table was found.
      Me.sData = Parent.Parent.sDataTechnicalSpecificationsLink
      If Me.sData Is Nothing Then
         Throw New ObvaNex.Library.ExceptionTranslated(Library.Translation.Message.Library_Parameter_NotOptional, "Library")
      End If

      Me.mParent = Parent

   End Sub

#Region " Dispose "

   ''' <summary>
   '''   Chiude correttamente l'istanza di questa classe visualizzato.
   ''' </summary>
   ''' <remarks></remarks>
   Public Sub Dispose() Implements IDisposable.Dispose

      ' Only the references are dropped; the shared table itself is not disposed here. Any member
      ' used after Dispose fails.
      Me.sData = Nothing
      Me.mParent = Nothing

      ' Rimuove questo oggetto dal GarbageCollector così da esegui il più velocemente possibile la sua eliminazione
      GC.SuppressFinalize(Me)

   End Sub

#End Region
#Region " Proprietà "

   ''' <summary>
   ''' Specifica, in sola lettura, un riferimento alla classe padre.
   ''' </summary>
   ''' <value></value>
   ''' <remarks></remarks>
   Public ReadOnly Property Parent() As EstimatedSpecificationDefinition
      Get
         Return Me.mParent
      End Get
   End Property

#End Region
#Region " Add "

   ''' <summary>
   '''   Aggiunge una specifica della committenza collegata alla specifica di
   '''   vendita.
   ''' </summary>
   ''' <param name="CodeTechnicalSpecification">
   '''   Specifica il codice della specifica della committenza.
   ''' </param>
   ''' <remarks></remarks>
   Public Sub Add(ByVal CodeTechnicalSpecification As String)

      ' Aggiunge il collegamento
      Me.Add(New EstimatedSpecification_TechnicalSpecifications_Link(Me.mParent.mSaleEstimates, Me.mParent.Code, CodeTechnicalSpecification))

   End Sub

   ''' <summary>
   '''   Aggiunge una specifica della committenza collegata alla specifica di
   '''   vendita.
   ''' </summary>
   ''' <param name="NewLink">
   '''   Indica il collegamento da aggiungere.
   ''' </param>
   ''' <remarks></remarks>
   Public Sub Add(ByRef NewLink As EstimatedSpecification_TechnicalSpecifications_Link)

      ' Checks run in this order: read-only table, null link, unknown sales specification, unknown
      ' technical specification, duplicate. A read-only table is therefore reported before any
      ' argument error.
      If Me.sData.ReadOnly = True Then ' Tabella in sola lettura
         Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.Warning_Library_ClassIsReadOnly)
      End If

      If NewLink Is Nothing Then
         Throw New ObvaNex.Library.ExceptionTranslated(Library.Translation.Message.Library_Parameter_NotOptional, "NewLink")
      End If

      ' Verifica che la specifica di vendita esista
      If Me.mParent.Parent.IndexOf(NewLink.Code) < 0 Then
         ' The link's own Code must exist in the parent collection. It is not compared with this
         ' parent's Code.
         Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.Fatal_Library_ItemNotFound, NewLink.Code)
      End If

      ' Verifica che il codice della specifica della committenza esista
      If Me.mParent.mSaleEstimates.TechnicalSpecifications.IndexOf(NewLink.CodeTechnicalSpecification) < 0 Then
         Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.Fatal_Library_ItemNotFound, NewLink.CodeTechnicalSpecification)
      End If

      ' Verifica che il codice della specifica di ricerca non sia stato già collegato alla specifica di vendita del collegamento
      If Me.sData.Rows(NewLink.Code, NewLink.CodeTechnicalSpecification) IsNot Nothing Then
         ' Rejects a second link to the same technical specification, keeping each pair unique in
         ' the table.
         Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.Fatal_Library_KeyDefinitionIsNotUnique, NewLink.CodeTechnicalSpecification, NewLink.Code)
      End If

      ' Aggiunge il collegamento alla tabella
      Me.sData.Add(NewLink.Code, NewLink.CodeTechnicalSpecification, NewLink.GetRow)

   End Sub

#End Region
#Region " Remove "

   ''' <summary>
   ''' Rimuove tutte le specifiche della committenza collegate a quella di vendita.
   ''' </summary>
   ''' <remarks></remarks>
   Public Sub RemoveAll()

      If Me.sData.ReadOnly = True Then ' Tabella in sola lettura
         Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.Warning_Library_ClassIsReadOnly)
      End If

      ' The one-element key holds only the parent's Code, so every link of this sales
      ' specification goes and links of other specifications stay.
      Me.sData.Remove(New String() {Me.mParent.Code})

   End Sub

   ''' <summary>
   ''' Rimuove la specifica della committenza collegata a quella di vendita specificata.
   ''' </summary>
   ''' <param name="CodeTechnicalSpecification">Indica il codice della specifica della commitenza collegata a quella di vendita.</param>
   ''' <remarks></remarks>
   Public Sub Remove(ByVal CodeTechnicalSpecification As String)

      ' Always removes under this parent's Code.
      Me.Remove(Me.mParent.Code, CodeTechnicalSpecification)

   End Sub

   ''' <summary>
   ''' Rimuove la specifica della committenza collegata a quella di vendita specificata.
   ''' </summary>
   ''' <param name="Link">Indica un collegamento da rimuovere.</param>
   ''' <remarks></remarks>
   Public Sub Remove(ByVal Link As EstimatedSpecification_TechnicalSpecifications_Link)

      If Link Is Nothing Then
         Throw New ObvaNex.Library.ExceptionTranslated(Library.Translation.Message.Library_Parameter_NotOptional, "Link")
      End If


      ' Uses the link's own Code, which need not be this parent's Code.
      Me.Remove(Link.Code, Link.CodeTechnicalSpecification)

   End Sub

   ''' <summary>
   '''   Rimuove una specifica della committenza collegata alla specifica di
   '''   vendita.
   ''' </summary>
   ''' <param name="Code">Indica il codice della specifica di vendita.</param>
   ''' <param name="CodeTechnicalSpecification">Indica il codice della specifica della committenza.</param>
   ''' <remarks></remarks>
   '''<include file='IncludeComments.xml' path='Comments/Comment[@name="RemoveLink_2Params_2"]/*'/>
   Friend Sub Remove(ByVal Code As String, _
                     ByVal CodeTechnicalSpecification As String)

      If Me.sData.ReadOnly = True Then ' Tabella in sola lettura
         Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.Warning_Library_ClassIsReadOnly)
      End If

      ' Nothing and empty codes are both rejected, after the read-only check.
      If Code Is Nothing OrElse Code.Length = 0 Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.Library_ParameterIsEmpty, "Code")
      If CodeTechnicalSpecification Is Nothing OrElse CodeTechnicalSpecification.Length = 0 Then Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.Library_ParameterIsEmpty, "CodeTechnicalSpecification")

      Me.sData.Remove(New ObvaNex.Library.KeyDefinition2(Code, CodeTechnicalSpecification))

   End Sub

#End Region
#Region " Update "

   ''' <summary>
   '''   Aggiorna il collegamento tra specifica di vendita e specifica della
   '''   committenza.
   ''' </summary>
   ''' <param name="CodeTechnicalSpecification">
   '''   Specifica il codice della specifica della committenza.
   ''' </param>
   ''' <param name="Values">
   '''   Contiene i valori da aggiornare.
   ''' </param>
   ''' <remarks></remarks>
   Friend Sub Update(ByVal CodeTechnicalSpecification As String, _
                     ByRef Values As ObvaNex.Library.ValuesDefinition)

      If Me.sData.ReadOnly = True Then ' Tabella in sola lettura
         Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.Warning_Library_ClassIsReadOnly)
      End If

      ' Always keyed by the parent's Code, so only this specification's links can be updated this
      ' way.
      Me.sData.Update(Me.mParent.Code, _
                      CodeTechnicalSpecification, _
                      Values)

   End Sub

   ''' <summary>
   '''   Aggiorna il collegamento tra specifica di vendita e specifica della committenza. 
   ''' </summary>
   ''' <param name="CodeTechnicalSpecification">
   '''   Specifica il codice della specifica della committenza.
   ''' </param>
   ''' <param name="NamOfColumn">
   '''   Indica la colonna da aggiornare.
   ''' </param>
   ''' <param name="Value">
   '''   Indica il dato di aggiornamento.
   ''' </param>
   ''' <remarks></remarks>
   Friend Sub Update(ByVal CodeTechnicalSpecification As String, _
                     ByVal NamOfColumn As String, _
                     ByVal Value As Object)

      If Me.sData.ReadOnly = True Then ' Tabella in sola lettura
         Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.Warning_Library_ClassIsReadOnly)
      End If

      Me.sData.Update(Me.mParent.Code, _
                      CodeTechnicalSpecification, _
                      NamOfColumn, _
                      Value)

   End Sub

   ''' <summary>
   '''   Aggiorna i collegamenti tra specifiche di vendita e specifiche della
   '''   committenza.
   ''' </summary>
   ''' <param name="Condition">
   '''   Specifica la condizione.
   ''' </param>
   ''' <param name="Values">
   '''   Contiene i valori da aggiornare o aggiungere.
   ''' </param>
   ''' <remarks></remarks>
   Friend Sub Updates(ByRef Condition As ObvaNex.Library.FiltersDefinition, _
                      ByRef Values As ObvaNex.Library.ValuesDefinition)

      If Me.sData.ReadOnly = True Then ' Tabella in sola lettura
         Throw New ObvaNex.Library.ExceptionTranslated(ObvaNex.Library.Translation.Message.Warning_Library_ClassIsReadOnly)
      End If

      ' Not limited to the parent's Code: the condition alone decides which rows change, across
      ' all sales specifications.
      Me.sData.Updates(Condition, Values)

   End Sub

#End Region
#Region " Links "

   ''' <summary>
   '''   Restituisce un collegamento tra specifica di vendita e specifica della
   '''   committenza.
   ''' </summary>
   ''' <param name="CodeTechnicalSpecification">
   '''   Indica il codice della specifica della committenza.
   ''' </param>
   ''' <value></value>
   ''' <remarks></remarks>
   Public ReadOnly Property Links(ByVal CodeTechnicalSpecification As String) As EstimatedSpecification_TechnicalSpecifications_Link
      Get
         Dim Row As ObvaNex.Library.Row = Me.sData.Rows(Me.mParent.Code, CodeTechnicalSpecification)

         ' An unknown technical specification gives Nothing, not an exception.
         If Row Is Nothing Then
            Return Nothing
         Else
            Return New EstimatedSpecification_TechnicalSpecifications_Link(Me, Row)
         End If

      End Get
   End Property

   ''' <summary>
   ''' Restituisce i collegamenti tra le specifiche di vendita e le specifiche della committenza.
   ''' </summary>
   ''' <value></value>
   ''' <remarks></remarks>
   Public ReadOnly Property Links() As EstimatedSpecification_TechnicalSpecifications_Link()
      Get

         Dim Rows() As ObvaNex.Library.Row = Me.sData.RowsAllForCode(Me.mParent.Code)
         Dim Result() As EstimatedSpecification_TechnicalSpecifications_Link
         Dim i As Integer

         ' Callers must test for Nothing; when rows exist, the result has exactly one link per
         ' row, in the table's order.
         If Rows Is Nothing Then
            Return Nothing
         Else
            ReDim Result(0 To Rows.Length - 1)
            For i = 0 To Rows.Length - 1
               Result(i) = New EstimatedSpecification_TechnicalSpecifications_Link(Me, Rows(i))
            Next
            Return Result
         End If

      End Get
   End Property

   ''' <summary>
   '''   Restituisce un array contenente i codici delle specifiche di commitenza
   '''   collegate alla specifica di vendita.
   ''' </summary>
   ''' <value></value>
   ''' <remarks></remarks>
   '''<include file='IncludeComments.xml' path='Comments/Comment[@name="GetSubLocationKeys_1"]/*'/>
   Public ReadOnly Property Keys() As String()
      Get
         Return Me.sData.Keys(Me.mParent.Code)
      End Get
   End Property

   ''' <summary>
   '''   Restituisce un array contenente tutti i codici delle specifiche della 
   '''   committenza collegati a questa specifica di vendita.
   ''' </summary>
   ''' <returns></returns>
   ''' <remarks></remarks>
   Public Function GetKeysAll() As ObvaNex.Library.KeyDefinition2()
      ' Returns the key pairs of the whole table, not only those of this sales specification.
      Return Me.sData.Keys()
   End Function

   ''' <summary>
   '''   Restituisce un array contenente i codici delle specifiche di commitenza
   '''   collegate alla specifica di vendita.
   ''' </summary>
   ''' <param name="CodeTechnicalSpecification">
   '''   Specifica il cpdice di ricerca.
   ''' </param>
   ''' <returns></returns>
   ''' <remarks></remarks>
   Public Function GetKeysFrom(ByVal CodeTechnicalSpecification As String) As String()
      Return Me.sData.Keys2(CodeTechnicalSpecification)
   End Function

   ''' <summary>
   '''   Restituisce la posizione del <see cref="EstimatedSpecification_TechnicalSpecifications_Link"/> che utilizza il chiave of Keys
   '''   di ricerca specificato all'interno della collezione di collegamenti
   '''   oppure <c>-1</c> se questa non esiste.
   ''' </summary>
   ''' <param name="CodeTechnicalSpecification">
   '''   Indica il codice della specifica della committenza oggetto della
   '''   ricerca.
   ''' </param>
   ''' <returns>
   '''   Un <see cref="System.Int32"/> uguale a zero o maggiore se l'elemento da ricercare
   '''   esiste oppure un valore minore di zero se l'elemento non esiste.
   ''' </returns>
   ''' <remarks></remarks>
   Public Function IndexOf(ByVal CodeTechnicalSpecification As String) As Integer

      Dim Keys() As String = Me.sData.Keys(Me.mParent.Code)

      ' Nothing and an empty array both give -1. Otherwise Array.IndexOf uses string equality,
      ' which is case-sensitive. The position refers to this specification's key array only and
      ' holds only until the table changes.
      If Keys Is Nothing OrElse Keys.Length = 0 Then
         Return -1
      Else
         Return Array.IndexOf(Keys, CodeTechnicalSpecification)
      End If
   End Function

   ''' <summary>
   '''   Restituisce un <see cref="System.Int32"/> che rappresenta la quantità di collegamenti
   '''   tra specifiche di vendita e specifiche della committenza.
   ''' </summary>
   ''' <value></value>
   ''' <remarks></remarks>
   Public ReadOnly Property Count() As Integer
      Get
         ' Counts only the rows under the parent's Code.
         Return Me.sData.RowsCountForCode(Me.mParent.Code)
      End Get
   End Property

#End Region
End Class ' EstimatedSpecification_TechnicalSpecifications_Links
