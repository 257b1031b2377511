Imports ObvaNex.Library

''' <summary>
''' Generator des données relatives aux ventes : Article
''' </summary>
<Microsoft.VisualBasic.ComClass()>
Public Class GeneratorSaleItem
  Implements IDisposable

  ''' <summary>
  ''' clef de l'article
  ''' </summary>
  Private mCode As String = ""

  ''' <summary>
  ''' Clef de la vente
  ''' </summary>
  Private mCodeSale As String = ""

  ''' <summary>
  ''' Quantité
  ''' </summary>
  Private mQuantity As Double = 0

  ''' <summary>
  ''' Formule
  ''' </summary>
  Private mFormula As Double = 0

  ''' <summary>
  ''' Ensemble des liens métrés quantitatifs
  ''' </summary>
  Public ReadOnly Links As New System.Collections.Generic.Dictionary(Of String, GeneratorSaleLink)

  ''' <summary>
  ''' Génréateur de vente
  ''' </summary>
  Private mParent As GeneratorSale

  ''' <summary>
  ''' Unité
  ''' </summary>
  Private mUnit As String

#Region "Constructor & Initialize"
  ''' <summary>
  ''' Initialise une nouveau instance de definition de vente
  ''' </summary>
  ''' <param name="NewCode">Code utilisé</param>
  Public Sub New(ByRef Parent As GeneratorSale, ByVal NewCode As String)
    ' Items can only be built once Parent.Materials and Parent.Sales are set, because the unit
    ' and the sale code are read from both.
    mParent = Parent
    mCode = NewCode
    ' The unit comes from the Works entry with the same code. An empty value falls back to the
    ' translator default unit.
    mUnit = mParent.Materials.Works.GetStringValue(mCode, "Unit")
    If mUnit.Length = 0 Then mUnit = GeneralsMat.Translator.GetDefaultUnit()
    ' The sale code swaps the Works delimiter for the estimate delimiter before formatting
    ' against sData; with "." and "-", "A.1" becomes "A-1" before formatting.
    mCodeSale = Library.Generals.MakeFormatCode(Code.Replace(mParent.Materials.Works.CodeDelimitation, mParent.Sales.EstimatedSpecifications.CodeDelimitation), mParent.Sales.EstimatedSpecifications.sData)

  End Sub
#End Region

#Region "Destroy"

  ''' <summary>
  ''' Libère toutes les ressources utilisées par cet objet
  ''' </summary>
  Public Sub Dispose() Implements IDisposable.Dispose
    ' Links are only removed from the dictionary; each link object is left as is.
    Links.Clear()
    mParent = Nothing

    GC.SuppressFinalize(Me)
  End Sub

#End Region

#Region "Properties"

  ''' <summary>
  ''' Code de l'article
  ''' </summary>
  Public ReadOnly Property Code() As String
    Get
      Return mCode
    End Get
  End Property

  ''' <summary>
  ''' Code de la vente
  ''' </summary>
  Public ReadOnly Property CodeSale() As String
    Get
      Return mCodeSale
    End Get
  End Property

  ''' <summary>
  ''' Formule
  ''' </summary>
  Public Property Formula() As Double
    Get
      Return mFormula
    End Get
    Set(ByVal value As Double)
      ' GeneratorSale.Add adds here only the weighted quantity that was not recorded as a link,
      ' so Formula never exceeds the linked plus unlinked total held in Quantity.
      mFormula = value
    End Set
  End Property

  ''' <summary>
  ''' Quantité
  ''' </summary>
  Public Property Quantity() As Double
    Get
      Return mQuantity
    End Get
    Set(ByVal value As Double)
      ' GeneratorSale.Add adds every weighted quantity here, linked or not.
      mQuantity = value
    End Set
  End Property

  ''' <summary>
  ''' Unité de mesure
  ''' </summary>
  Public ReadOnly Property Unit() As String
    Get
      Return mUnit
    End Get
  End Property
#End Region
End Class
