' Gathers work items and "direct" items with their rounded, coefficient-weighted quantities, then
' writes them into the sale estimate through background tasks. Codes passed to Add are grouped
' into lots by the part before the Materials works delimiter, while DirectAdd keeps a separate
' list matched by code without regard to case. Each entry adds its quantity either to a Formula
' total or to a link keyed by a location/quantity code pair. An Initialize overload must run
' first: it checks and stores Materials and Sales and, when both delimitation codes are given,
' creates the Locations and Quantitative sub-generators. GenerateSales then runs location and
' quantitative batch workers, then either one direct-item task or one task per lot, and reports
' any errors collected through AddError.
Imports ObvaNex.Library

''' <summary>
''' Generator des données relatives aux ventes
''' </summary>
<Microsoft.VisualBasic.ComClass()>
Public Class GeneratorSale
  Implements IDisposable

  ''' <summary>
  ''' Materials
  ''' </summary>
  Friend Materials As ObvaNex.Materials.Materials_Class = Nothing

  ''' <summary>
  ''' Sales
  ''' </summary>
  Friend Sales As SaleEstimates_Class = Nothing

  ''' <summary>
  ''' Générateur des quantitatifs
  ''' </summary>
  Private mQuantitative As GeneratorSaleQuantitative = Nothing

  ''' <summary>
  ''' Générateur des métrés
  ''' </summary>
  Private mLocations As GeneratorSaleLocations = Nothing

  ''' <summary>
  ''' Délimitation de la clef pour les quantitatifs
  ''' </summary>
  Friend CodeDelimitationOfQuantitativeOrigine As String = ""

  ''' <summary>
  ''' Délimitation de la clef pour les métrés
  ''' </summary>
  Friend CodeDelimitationOfLocationOrigine As String = ""

  ''' <summary>
  ''' Ensemble des lots
  ''' </summary>
  Private mLists As New System.Collections.Generic.SortedDictionary(Of String, GeneratorSaleLot)

  ''' <summary>
  ''' Ensemble des items directs
  ''' </summary>
  Private mListsDirect As New System.Collections.Generic.List(Of GeneratorSaleItemDirect)

  ''' <summary>
  ''' Liste des erreurs
  ''' </summary>
  Private mErrors As New System.Collections.Generic.List(Of String)

  ''' <summary>
  ''' Libère toutes les ressources utilisées par cet objet
  ''' </summary>
  Public Sub Dispose() Implements System.IDisposable.Dispose
    ' Materials and Sales are only released here, not disposed, while the sub-generators this
    ' class created are disposed; after this call the lists are Nothing, so the instance cannot be
    ' reused.
    Materials = Nothing
    Sales = Nothing

    If mQuantitative IsNot Nothing Then
      mQuantitative.Dispose()
      mQuantitative = Nothing
    End If

    If mLocations IsNot Nothing Then
      mLocations.Dispose()
      mLocations = Nothing
    End If

    If mLists IsNot Nothing Then
      mLists.Clear()
      mLists = Nothing
    End If

    If mListsDirect IsNot Nothing Then
      mListsDirect.Clear()
      mListsDirect = Nothing
    End If

    If mErrors IsNot Nothing Then
      mErrors.Clear()
      mErrors = Nothing
    End If

    GC.SuppressFinalize(Me)
  End Sub

  ''' <summary>
  ''' Initialisation
  ''' </summary>
  ''' <param name="Mat">Materials</param>
  ''' <param name="Sale">Sales</param>
  ''' <param name="CodeDelimitationOfLocationOrigine">Délimitation des métrés</param>
  ''' <param name="CodeDelimitationOfQuantitativeOrigine">Délimitation des quantitatifs</param>
  Public Sub Initialize(ByRef Mat As Object, _
                        ByRef Sale As SaleEstimates_Class, _
                        ByVal CodeDelimitationOfLocationOrigine As String, _
                        ByVal CodeDelimitationOfQuantitativeOrigine As String)
    ' Both codes are checked before any field is assigned, so a rejected call leaves the previous
    ' state untouched.
    If CodeDelimitationOfLocationOrigine.Length = 0 Then
      Throw New Library.ExceptionTranslated(Library.Translation.Message.ArgumentExcepted, "CodeDelimitationOfLocationOrigine")
    End If

    If CodeDelimitationOfQuantitativeOrigine.Length = 0 Then
      Throw New Library.ExceptionTranslated(Library.Translation.Message.ArgumentExcepted, "CodeDelimitationOfQuantitativeOrigine")
    End If

    ' Mat arrives as Object and is converted when it is assigned to the typed field, so an object
    ' of another type fails here rather than in the checks below; Materials is already replaced
    ' when the following checks throw.
    Materials = Mat
    ' Works must exist and be non-empty, because Add takes lot codes from its delimitation and
    ' GeneratorSaleItem reads each unit from it.
    If Materials Is Nothing OrElse Materials.Works Is Nothing Then Throw New Library.ExceptionTranslated(Library.Translation.Message.ParameterIsNothing, "Mat")
    If Materials.Works.Count = 0 Then Throw New Library.ExceptionTranslated(Translation.Message.NoWorksDefined)

    Sales = Sale
    If Sales Is Nothing OrElse Sales.EstimatedSpecifications Is Nothing Then Throw New Library.ExceptionTranslated(Library.Translation.Message.ParameterIsNothing, "Sale")
    ' The estimate table must exist and be writable, since the generation tasks write into it;
    ' GenerateSales checks this again because the table can change state after Initialize.
    If Sales.EstimatedSpecifications.sData Is Nothing OrElse Sales.EstimatedSpecifications.sData.ReadOnly Then Throw New Library.ExceptionTranslated(Library.Translation.Message.TableIsReadOnly)

    ' The Me qualifier is required because the parameters carry the same names as the fields.
    Me.CodeDelimitationOfLocationOrigine = CodeDelimitationOfLocationOrigine
    Me.CodeDelimitationOfQuantitativeOrigine = CodeDelimitationOfQuantitativeOrigine
    ' The sub-generators receive this instance and are built only after every check has passed and
    ' the delimitation codes are stored.
    mLocations = New GeneratorSaleLocations(Me)
    mQuantitative = New GeneratorSaleQuantitative(Me)
  End Sub

  ''' <summary>
  ''' Initialisation
  ''' </summary>
  ''' <param name="Mat">Materials</param>
  ''' <param name="Sale">Sales</param>
  Public Sub Initialize(ByRef Mat As Object, _
                        ByRef Sale As SaleEstimates_Class)
    ' This overload leaves the sub-generators, delimitation codes and accumulated lists as they
    ' were, so on a fresh instance Locations and Quantitative stay Nothing and GenerateSales skips
    ' those steps.
    Materials = Mat
    If Materials Is Nothing OrElse Materials.Works Is Nothing Then Throw New Library.ExceptionTranslated(Library.Translation.Message.ParameterIsNothing, "Mat")
    If Materials.Works.Count = 0 Then Throw New Library.ExceptionTranslated(Translation.Message.NoWorksDefined)

    Sales = Sale
    If Sales Is Nothing OrElse Sales.EstimatedSpecifications Is Nothing Then Throw New Library.ExceptionTranslated(Library.Translation.Message.ParameterIsNothing, "Sale")
    If Sales.EstimatedSpecifications.sData Is Nothing OrElse Sales.EstimatedSpecifications.sData.ReadOnly Then Throw New Library.ExceptionTranslated(Library.Translation.Message.TableIsReadOnly)

  End Sub

  ''' <summary>
  ''' Initialisation
  ''' </summary>
  ''' <param name="Sale">Sales</param>
  ''' <param name="CodeDelimitationOfLocationOrigine">Délimitation des métrés</param>
  ''' <param name="CodeDelimitationOfQuantitativeOrigine">Délimitation des quantitatifs</param>
  Public Sub Initialize(ByRef Sale As SaleEstimates_Class, _
                        ByVal CodeDelimitationOfLocationOrigine As String, _
                        ByVal CodeDelimitationOfQuantitativeOrigine As String)
    If CodeDelimitationOfLocationOrigine.Length = 0 Then
      Throw New Library.ExceptionTranslated(Library.Translation.Message.ArgumentExcepted, "CodeDelimitationOfLocationOrigine")
    End If

    If CodeDelimitationOfQuantitativeOrigine.Length = 0 Then
      Throw New Library.ExceptionTranslated(Library.Translation.Message.ArgumentExcepted, "CodeDelimitationOfQuantitativeOrigine")
    End If

    ' Clearing Materials puts the generator in direct-item mode: Add then throws, and
    ' GenerateSales runs only the direct-item task.
    Materials = Nothing

    Sales = Sale
    If Sales Is Nothing OrElse Sales.EstimatedSpecifications Is Nothing Then Throw New Library.ExceptionTranslated(Library.Translation.Message.ParameterIsNothing, "Sale")
    If Sales.EstimatedSpecifications.sData Is Nothing OrElse Sales.EstimatedSpecifications.sData.ReadOnly Then Throw New Library.ExceptionTranslated(Library.Translation.Message.TableIsReadOnly)

    Me.CodeDelimitationOfLocationOrigine = CodeDelimitationOfLocationOrigine
    Me.CodeDelimitationOfQuantitativeOrigine = CodeDelimitationOfQuantitativeOrigine
    mLocations = New GeneratorSaleLocations(Me)
    mQuantitative = New GeneratorSaleQuantitative(Me)

  End Sub

  ''' <summary>
  ''' Initialisation
  ''' </summary>
  ''' <param name="Sale">Sales</param>
  Public Sub Initialize(ByRef Sale As SaleEstimates_Class)
    ' Same direct-item mode as above, with no sub-generators created on a fresh instance.
    Materials = Nothing

    Sales = Sale
    If Sales Is Nothing OrElse Sales.EstimatedSpecifications Is Nothing Then Throw New Library.ExceptionTranslated(Library.Translation.Message.ParameterIsNothing, "Sale")
    If Sales.EstimatedSpecifications.sData Is Nothing OrElse Sales.EstimatedSpecifications.sData.ReadOnly Then Throw New Library.ExceptionTranslated(Library.Translation.Message.TableIsReadOnly)

  End Sub

  ''' <summary>
  ''' Générateur des métrés
  ''' </summary>
  Public ReadOnly Property Locations() As GeneratorSaleLocations
    Get
      ' Nothing until an Initialize overload that takes delimitation codes has run.
      Return mLocations
    End Get
  End Property

  ''' <summary>
  ''' Générateur des quantitatifs
  ''' </summary>
  Public ReadOnly Property Quantitative() As GeneratorSaleQuantitative
    Get
      Return mQuantitative
    End Get
  End Property

  ''' <summary>
  ''' Ajoute un item
  ''' </summary>
  ''' <param name="Code">Code de l'item</param>
  ''' <param name="QuantityElement">Quantité de base</param>
  ''' <param name="CoefficientElement">Coefficient de la quantité</param>
  ''' <param name="CodeLocation">Clef du lot de métré</param>
  ''' <param name="CodeQuantity">Clef du lot de quantitatif</param>
  Public Sub Add(ByVal Code As String, ByVal QuantityElement As Double, ByVal CoefficientElement As Double, _
                 ByVal CodeLocation As String, _
                 ByVal CodeQuantity As String)

    ' Materials is needed to split the lot code and to resolve the item unit, so this overload is
    ' unusable in direct-item mode.
    If Sales Is Nothing OrElse Materials Is Nothing Then Throw New Library.ExceptionTranslated(Library.Translation.Message.ParameterIsNothing, "Materials/Sales")

    ' The lot code is the prefix before the first works delimiter; with a delimiter of "." the
    ' code "A.B.C" goes to lot "A", a code with no delimiter is its own lot, and ".B" has an empty
    ' prefix and so falls back to ".B".
    Dim CodeLot As String = Code
    If Code.Contains(Materials.Works.CodeDelimitation) Then CodeLot = Code.Substring(0, Code.IndexOf(Materials.Works.CodeDelimitation))
    If CodeLot.Length = 0 Then CodeLot = Code

    Dim Lot As GeneratorSaleLot
    ' Get-or-create on the sorted lot dictionary; its key order is the order in which lot tasks
    ' are queued in GenerateSales.
    If mLists.ContainsKey(CodeLot) Then
      Lot = mLists.Item(CodeLot)
    Else
      mLists.Add(CodeLot, New GeneratorSaleLot(CodeLot))
      Lot = mLists.Item(CodeLot)
    End If

    Dim item As GeneratorSaleItem
    ' One item per full code inside its lot, so repeated calls with the same code keep adding to
    ' the same item, whose unit was fixed when it was created.
    If Lot.ContainsKey(Code) Then
      item = Lot.Item(Code)
    Else
      item = New GeneratorSaleItem(Me, Code)
      Lot.Add(Code, item)
    End If

    ' Rounding is done twice, by the item's unit: first the base quantity, then its product with
    ' the coefficient; if the unit rounded to two decimals, 1.234 becomes 1.23 and with
    ' coefficient 3 gives 3.69.
    QuantityElement = GetQuantity_Rounded(QuantityElement, item.Unit)
    Dim QuantityPonderated As Double = GetQuantity_Rounded(QuantityElement * CoefficientElement, item.Unit)

    ' The amount goes to a link only when at least one key is non-empty and Sales has a locations
    ' or quantitative target; otherwise it is added to Formula, so Formula holds only the unlinked
    ' share.
    If (CodeLocation.Length > 0 OrElse CodeQuantity.Length > 0) AndAlso (Sales.Locations IsNot Nothing OrElse Sales.Quantitative IsNot Nothing) Then
      ' Links are keyed by joining both codes with "-|-", so location "L1" with an empty quantity
      ' code gives "L1-|-", and each distinct pair accumulates separately.
      If item.Links.ContainsKey(CodeLocation & "-|-" & CodeQuantity) Then
        Dim link As GeneratorSaleLink = item.Links.Item(CodeLocation & "-|-" & CodeQuantity)
        link.Quantity += QuantityElement
        link.QuantityPonderated += QuantityPonderated
        ' The coefficient becomes a weighted average: adding 10 with coefficient 2 and then 5 with
        ' coefficient 1 gives 15 and 25, so 25 / 15 ≈ 1.667; if the summed quantity is 0 the
        ' Double division yields NaN or infinity instead of throwing.
        link.Coefficient = link.QuantityPonderated / link.Quantity
      Else
        Dim link As New GeneratorSaleLink(Me, CodeLocation, CodeQuantity, QuantityElement, CoefficientElement, QuantityPonderated)
        item.Links.Add(CodeLocation & "-|-" & CodeQuantity, link)
      End If
    Else
      item.Formula += QuantityPonderated
    End If

    ' Quantity always takes the weighted amount, whichever branch received it above.
    item.Quantity += QuantityPonderated
  End Sub

  ''' <summary>
  ''' Ajoute un item
  ''' </summary>
  ''' <param name="Code">Code de l'item</param>
  ''' <param name="QuantityElement">Quantité de base</param>
  ''' <param name="CoefficientElement">Coefficient de la quantité</param>
  Public Sub Add(ByVal Code As String, ByVal QuantityElement As Double, ByVal CoefficientElement As Double)
    ' Without link codes, every weighted amount goes to Formula as well as to Quantity.
    If Sales Is Nothing OrElse Materials Is Nothing Then Throw New Library.ExceptionTranslated(Library.Translation.Message.ParameterIsNothing, "Materials/Sales")

    Dim CodeLot As String = Code
    If Code.Contains(Materials.Works.CodeDelimitation) Then CodeLot = Code.Substring(0, Code.IndexOf(Materials.Works.CodeDelimitation))
    If CodeLot.Length = 0 Then CodeLot = Code

    Dim Lot As GeneratorSaleLot
    If mLists.ContainsKey(CodeLot) Then
      Lot = mLists.Item(CodeLot)
    Else
      mLists.Add(CodeLot, New GeneratorSaleLot(CodeLot))
      Lot = mLists.Item(CodeLot)
    End If

    Dim item As GeneratorSaleItem
    If Lot.ContainsKey(Code) Then
      item = Lot.Item(Code)
    Else
      item = New GeneratorSaleItem(Me, Code)
      Lot.Add(Code, item)
    End If

    QuantityElement = GetQuantity_Rounded(QuantityElement, item.Unit)
    Dim QuantityPonderated As Double = GetQuantity_Rounded(QuantityElement * CoefficientElement, item.Unit)

    item.Formula += QuantityPonderated
    item.Quantity += QuantityPonderated
  End Sub

  ''' <summary>
  ''' Ajoute un item direct
  ''' </summary>
  ''' <param name="Code">Code de l'item</param>
  ''' <param name="Title">Titre de l'item</param>
  ''' <param name="Description">Description de l'item</param>
  Public Sub DirectAdd(ByVal Code As String, ByVal Title As String, ByVal Description As String)
    ' Only Sales is required, so direct items can be added with or without Materials.
    If Sales Is Nothing Then Throw New Library.ExceptionTranslated(Library.Translation.Message.ParameterIsNothing, "Materials/Sales")

    ' The item is built before the duplicate test; when the code already exists (ignoring case)
    ' the new one is discarded and the first Title and Description are kept.
    Dim nItem As New GeneratorSaleItemDirect(Me, Code)
    nItem.Title = Title
    nItem.Description = Description
    Dim Item As GeneratorSaleItemDirect = nItem

    If Not DirectContains(Code) Then
      mListsDirect.Add(Item)
    End If

  End Sub

  ''' <summary>
  ''' Ajoute un item direct
  ''' </summary>
  ''' <param name="Code">Code de l'item</param>
  ''' <param name="Title">Titre de l'item</param>
  ''' <param name="Description">Description de l'item</param>
  ''' <param name="Unit">Unité</param>
  ''' <param name="QuantityElement">Quantité de base</param>
  ''' <param name="CoefficientElement">Coefficient de la quantité</param>
  ''' <param name="Price_Purchase">Prix d'achat</param>
  ''' <param name="CodeLocation">Clef du lot de métré</param>
  ''' <param name="CodeQuantity">Clef du lot de quantitatif</param>
  Public Sub DirectAdd(ByVal Code As String, ByVal Title As String, ByVal Description As String, ByVal Unit As String, ByVal QuantityElement As Double, ByVal CoefficientElement As Double, _
                                     ByVal Price_Purchase As Double, _
                                     ByVal CodeLocation As String, _
                                     ByVal CodeQuantity As String)

    If Sales Is Nothing Then Throw New Library.ExceptionTranslated(Library.Translation.Message.ParameterIsNothing, "Materials/Sales")

    ' An existing direct item is reused as is; Unit, Title, Description and Price_Purchase are
    ' taken only from the first call for a code, and later calls only add quantities.
    Dim iIndex As Integer = DirectIndexOf(Code)
    Dim item As GeneratorSaleItemDirect
    If iIndex > -1 Then
      item = mListsDirect.Item(iIndex)
    Else
      item = New GeneratorSaleItemDirect(Me, Code, Unit)
      item.Title = Title
      item.Description = Description
      item.Price_Purchase = Price_Purchase
      mListsDirect.Add(item)
    End If

    ' Rounding uses the stored unit of the item, which for an existing item can differ from the
    ' Unit argument passed in.
    QuantityElement = GetQuantity_Rounded(QuantityElement, item.Unit)
    Dim QuantityPonderated As Double = GetQuantity_Rounded(QuantityElement * CoefficientElement, item.Unit)

    ' The routing between link and Formula follows the same rule and key format as in Add.
    If (CodeLocation.Length > 0 OrElse CodeQuantity.Length > 0) AndAlso (Sales.Locations IsNot Nothing OrElse Sales.Quantitative IsNot Nothing) Then
      If item.Links.ContainsKey(CodeLocation & "-|-" & CodeQuantity) Then
        Dim link As GeneratorSaleLink = item.Links.Item(CodeLocation & "-|-" & CodeQuantity)
        link.Quantity += QuantityElement
        link.QuantityPonderated += QuantityPonderated
        link.Coefficient = link.QuantityPonderated / link.Quantity
      Else
        Dim link As New GeneratorSaleLink(Me, CodeLocation, CodeQuantity, QuantityElement, CoefficientElement, QuantityPonderated)
        item.Links.Add(CodeLocation & "-|-" & CodeQuantity, link)
      End If
    Else
      item.Formula += QuantityPonderated
    End If

    item.Quantity += QuantityPonderated
  End Sub

  ''' <summary>
  ''' Ajoute un item direct
  ''' </summary>
  ''' <param name="Code">Code de l'item</param>
  ''' <param name="Title">Titre de l'item</param>
  ''' <param name="Description">Description de l'item</param>
  ''' <param name="Unit">Unité</param>
  ''' <param name="QuantityElement">Quantité de base</param>
  ''' <param name="CoefficientElement">Coefficient de la quantité</param>
  ''' <param name="Price_Purchase">Prix d'achat</param>
  Public Sub DirectAdd(ByVal Code As String, ByVal Title As String, ByVal Description As String, ByVal Unit As String, ByVal QuantityElement As Double, ByVal CoefficientElement As Double, _
                                     ByVal Price_Purchase As Double)
    ' This overload has no link codes, so the weighted amount always goes to Formula.
    If Sales Is Nothing Then Throw New Library.ExceptionTranslated(Library.Translation.Message.ParameterIsNothing, "Sales")

    Dim iIndex As Integer = DirectIndexOf(Code)
    Dim item As GeneratorSaleItemDirect
    If iIndex > -1 Then
      item = mListsDirect.Item(iIndex)
    Else
      item = New GeneratorSaleItemDirect(Me, Code, Unit)
      item.Title = Title
      item.Description = Description
      item.Price_Purchase = Price_Purchase
      mListsDirect.Add(item)
    End If

    QuantityElement = GetQuantity_Rounded(QuantityElement, item.Unit)
    Dim QuantityPonderated As Double = GetQuantity_Rounded(QuantityElement * CoefficientElement, item.Unit)

    item.Formula += QuantityPonderated
    item.Quantity += QuantityPonderated
  End Sub

  ''' <summary>
  ''' Vérifie la présence d'un item direct
  ''' </summary>
  ''' <param name="Code">Code de l'item direct</param>
  ''' <returns>Resultat</returns>
  Public Function DirectContains(ByVal Code As String) As Boolean
    ' Matching is delegated to DirectIndexOf, so it ignores case and never matches an empty code.
    Return DirectIndexOf(Code) > -1
  End Function

  ''' <summary>
  ''' Recherche l'indexe de l'item direct
  ''' </summary>
  ''' <param name="Code">Code de l'item direct</param>
  ''' <returns>Resultat</returns>
  Public Function DirectIndexOf(ByVal Code As String) As Integer
    ' An empty code is never found, so each DirectAdd with an empty code appends a new entry
    ' instead of merging.
    If Code.Length = 0 Then Return -1

    For i As Integer = 0 To mListsDirect.Count - 1
      ' A linear scan with invariant-culture, case-insensitive comparison; "abc" and "ABC" are the
      ' same direct item.
      If mListsDirect.Item(i).Key.Equals(Code, StringComparison.InvariantCultureIgnoreCase) Then
        Return i
      End If
    Next

    Return -1
  End Function

  ''' <summary>
  ''' Recherche le code parent
  ''' </summary>
  ''' <param name="Code">Code de l'item direct</param>
  ''' <returns>Resultat</returns>
  Public Function GetParent(ByVal Code As String) As String
    ' The parent is worked out with the estimate's delimitation, not the Materials one, and needs
    ' Sales to be set.
    Return Library.Generals.GetParentCode(Code, Sales.EstimatedSpecifications.CodeDelimitation)
  End Function

  ''' <summary>
  ''' Génére les données
  ''' </summary>
  ''' <returns>Indique si aucune erreur</returns>
  Public Function GenerateSales() As Boolean
    ' Checked again here because the table can become read-only after Initialize.
    If Sales.EstimatedSpecifications.sData Is Nothing OrElse Sales.EstimatedSpecifications.sData.ReadOnly Then Throw New Library.ExceptionTranslated(Library.Translation.Message.TableIsReadOnly)
    Dim NoError As Boolean = True

    ' A step runs only when its sub-generator exists, holds entries, and Sales has the matching
    ' target.
    Dim CalculateLocations As Boolean = If(mLocations Is Nothing, False, If(mLocations.Count > 0 AndAlso Sales.Locations IsNot Nothing, True, False))
    Dim CalculateQuantitative As Boolean = If(mQuantitative Is Nothing, False, If(mQuantitative.Count > 0 AndAlso Sales.Quantitative IsNot Nothing, True, False))

    ' The undo history is cleared before any task writes into the sale.
    Sales.Undo.Clear()

    If CalculateLocations OrElse CalculateQuantitative Then
      ' A single progress dialog hosts the locations worker and every quantitative batch worker.
      Using Prog As New Library.Progress("Generate Sales", True, True, Sales.Plugin.MultiThread, True)
        Dim iLot As Integer
        Dim iLotCount As Integer

        Dim iBegin As Integer
        Dim iLength As Integer

        Dim TaskLocations As GeneratorSaleTaskLocations = Nothing
        Dim taskQuantitaive As New List(Of GeneratorSaleTaskQuantitative)
        If CalculateLocations And mLocations.Count > 0 Then
          TaskLocations = New GeneratorSaleTaskLocations(Sales, mLocations, CodeDelimitationOfLocationOrigine, New System.ComponentModel.BackgroundWorker)
          Prog.Add(TaskLocations.Worker, "Locations")
        End If

        If CalculateQuantitative And mQuantitative.Count > 0 Then
          ' Quantitative entries are split into batches of 100, or 200 above 1000 entries; 250
          ' entries give batches of 100, 100 and 50, and 1500 give eight batches with the last
          ' holding 100.
          iLot = 1
          iLotCount = 100
          If mQuantitative.Count > 1000 Then iLotCount = 200

          iLength = iLotCount
          For iBegin = 0 To mQuantitative.Count - 1 Step iLotCount
            ' The length shrinks only for the final, partial batch so that GetRange stays in
            ' bounds.
            If iBegin + iLength > mQuantitative.Count Then iLength = mQuantitative.Count - iBegin
            Dim TaskQuantitative As New GeneratorSaleTaskQuantitative(Sales, mQuantitative.GetRange(iBegin, iLength), CodeDelimitationOfQuantitativeOrigine, New System.ComponentModel.BackgroundWorker)
            taskQuantitaive.Add(TaskQuantitative)
            ' Batch labels are numbered from 1 in creation order: "Quantitative 1", "Quantitative
            ' 2", and so on.
            Prog.Add(TaskQuantitative.Worker, String.Concat("Quantitative ", CStr(iLot)))
            iLot += 1
          Next
        End If

        ' Any result other than OK marks failure, which also skips the estimate generation below;
        ' a message is shown only when the response carries an error.
        If Prog.ShowDialog <> System.Windows.Forms.DialogResult.OK Then
          NoError = False
          If Prog.Response IsNot Nothing AndAlso Prog.Response.Error IsNot Nothing Then GeneralsMat.SendMessageBox(Sales, Microsoft.VisualBasic.MsgBoxStyle.Exclamation, Prog.Response.Error)
        End If

        taskQuantitaive.Clear()
        If TaskLocations IsNot Nothing Then TaskLocations.Dispose()
      End Using
      ' The views are refreshed after the dialog closes, for whichever targets were processed.
      If CalculateLocations Then Sales.Locations.RefreshControlView()
      If CalculateQuantitative Then Sales.Quantitative.RefreshControlView()
    End If

    If NoError Then
      ' Materials decides the path: without it, all direct items go as one array to a single task;
      ' with it, each lot gets its own worker and task, labelled with its lot code, and the
      ' direct-item list is not used.
      If Materials Is Nothing Then
        'génération des items directs
        Using progEstimated As New Library.Progress(GeneralsMat.Translator.Translate(Library.Translation.Message.GenerateSale), True, True, Sales.Plugin.MultiThread, True)
          Dim worker As New System.ComponentModel.BackgroundWorker
          Using task As New GeneratorSaleTaskEstimatedDirect(Sales, mListsDirect.ToArray, worker)
            progEstimated.Add(worker, GeneralsMat.Translator.Translate(Library.Translation.Message.GenerateSale))

            If progEstimated.ShowDialog <> System.Windows.Forms.DialogResult.OK Then
              NoError = False
              If progEstimated.Response IsNot Nothing AndAlso progEstimated.Response.Error IsNot Nothing Then GeneralsMat.SendMessageBox(Sales, Microsoft.VisualBasic.MsgBoxStyle.Exclamation, progEstimated.Response.Error)
            End If
          End Using
        End Using
      Else
        'génération des items
        Using progEstimated As New Library.Progress(GeneralsMat.Translator.Translate(Library.Translation.Message.GenerateSale), True, True, Sales.Plugin.MultiThread, True)
          Dim ltasks As New List(Of GeneratorSaleTaskEstimated)
          Dim Element As GeneratorSaleTaskEstimated

          For Each Lot As GeneratorSaleLot In mLists.Values
            Dim worker As New System.ComponentModel.BackgroundWorker
            Dim task As New GeneratorSaleTaskEstimated(Materials, Sales, Lot, worker)
            Element = task
            ltasks.Add(Element)
            progEstimated.Add(worker, Lot.Lot)
          Next

          If progEstimated.ShowDialog <> System.Windows.Forms.DialogResult.OK Then
            NoError = False
            If progEstimated.Response IsNot Nothing AndAlso progEstimated.Response.Error IsNot Nothing Then GeneralsMat.SendMessageBox(Sales, Microsoft.VisualBasic.MsgBoxStyle.Exclamation, progEstimated.Response.Error)
          End If
          ltasks.Clear()
          ltasks = Nothing
        End Using
      End If
      ' The estimate view is refreshed on either path, even when its dialog did not end with OK.
      Sales.EstimatedSpecifications.RefreshControlView()
    End If

    ' Collected errors are shown only after a run that succeeded, one per line.
    If NoError AndAlso mErrors.Count > 0 Then GeneralsMat.SendMessageBox(Sales, MsgBoxStyle.Exclamation, Library.Translation.Message.DirectItemWithoutCoefficient, Join(mErrors.ToArray, vbCrLf))
    Return NoError
  End Function

  ''' <summary>
  ''' Ajoute une erreur
  ''' </summary>
  ''' <param name="Message">Message</param>
  Public Sub AddError(ByVal Message As String)
    ' Every message is forwarded to Sales, but the local list keeps the first 10 plus one "..."
    ' marker, so the final report holds at most 11 lines.
    Sales.SendError("Generator", Message)
    If mErrors.Count < 10 Then
      mErrors.Add(Message)
    ElseIf mErrors.Count = 10 Then
      mErrors.Add("...")
    End If
  End Sub

  ''' <summary>
  ''' Ajoute une erreur
  ''' </summary>
  ''' <param name="Ex">Exception</param>
  Public Sub AddError(ByVal Ex As Exception)
    ' Same cap as the message overload; only the exception's Message is kept for the final report.
    Sales.SendError("Generator", Ex)
    If mErrors.Count < 10 Then
      mErrors.Add(Ex.Message)
    ElseIf mErrors.Count = 10 Then
      mErrors.Add("...")
    End If
  End Sub

  ''' <summary>
  ''' Arrondi les valeurs
  ''' </summary>
  ''' <param name="Value">Valeurs</param>
  ''' <param name="Unit">Unité</param>
  ''' <returns>Resultat</returns>
  Private Function GetQuantity_Rounded(ByVal Value As Double, ByVal Unit As String) As Double
    ' Rounding is delegated to the plugin's per-unit rule, so both Add and DirectAdd round the
    ' same way for the same unit.
    Return Sales.Plugin.ArroundQuantity.GetRounded(Value, Unit)
  End Function
End Class
