' Defines the two abstract bases of the repair trees. RPItem serves estimate items and keeps
' results per VAT code; RPItemA serves article items and keeps single price and quantity figures.
' Subclasses fill these values in their Calcul override. Both bases offer rounding helpers that
' format through an owner's plugin and convert the result back to Double.
Imports ObvaNex.Library

Namespace RepairProject
Partial Friend MustInherit Class RPItem
  Implements IDisposable

  ''' <summary>
  ''' Shared by all instances and read once, when the type is first used, from the translator's
  ''' default unit.
  ''' </summary>
  Public Shared UnitFolder As String = GeneralsMat.Translator.GetDefaultUnit
  '
  '==========================================================================================
  '
  Public ReadOnly Code As String
  ''' <summary>
  ''' Results keyed by VAT code; after Calcul, RPBatch writes one batch row per key.
  ''' </summary>
  Public ReadOnly Prices As Dictionary(Of Integer, RPPrice)
  '
  '==========================================================================================
  '
  Public Sub New(ByRef Estimate As EstimatedSpecificationsDefinition, ByVal Code As String)
    Me.Prices = New Dictionary(Of Integer, RPPrice)
    '
    Me.Estimate = Estimate
    Me.Code = Code
  End Sub
  '
  '==========================================================================================
  '
  Public MustOverride Sub Calcul()
  '
  '==========================================================================================
  '
  Public Overridable Sub Dispose() Implements IDisposable.Dispose
    ' Only clears the results; because it is Overridable, subclasses can release more.
    Me.Prices.Clear()
    '
    GC.SuppressFinalize(Me)
  End Sub
  '
  '==========================================================================================
  '
  Public Function GetArroundPrice(ByVal Value As Double) As Double
    Return CDbl(Estimate.Parent.Plugin.ArroundPrice.GetFormated(Value))
  End Function
  Public Function GetArroundQuantity(ByVal Value As Double, ByVal Unit As String) As Double
    Return CDbl(Estimate.Parent.Plugin.ArroundQuantity.GetFormated(Value, Unit))
  End Function
  Public Function GetArroundRate(ByVal Value As Double) As Double
    Return CDbl(Estimate.Parent.Plugin.ArroundRate.GetFormated(Value))
  End Function
End Class
'
'==========================================================================================
'
'==========================================================================================
'
Partial Friend MustInherit Class RPItemA
  Implements IDisposable

  ''' <summary>
  ''' Separate from RPItem.UnitFolder but read from the same default unit.
  ''' </summary>
  Public Shared UnitFolder As String = GeneralsMat.Translator.GetDefaultUnit
  '
  '==========================================================================================
  '
  Public ReadOnly Code As String
  '
  Public Price As Double
  ''' <summary>
  ''' Subclasses fill these numeric fields in Calcul; the base never sets them, so they stay 0 until
  ''' then.
  ''' </summary>
  Public Quantity As Double
  Public QuantityMultiple As Double
  Public QuantityTotal As Double
  Public PriceTotal As Double
  '
  '==========================================================================================
  '
  Public Sub New(ByRef Estimate As EstimatedSpecificationsDefinition, ByRef Articles As ArticlesDefinition, ByVal Code As String)
    Me.Estimate = Estimate
    Me.Articles = Articles
    '
    Me.Code = Code
  End Sub
  '
  '==========================================================================================
  '
  Public MustOverride Sub Calcul()
  '
  '==========================================================================================
  '
  Public Overridable Sub Dispose() Implements IDisposable.Dispose
    GC.SuppressFinalize(Me)
  End Sub
  '
  '==========================================================================================
  '
  Public Function GetArroundPrice(ByVal Value As Double) As Double
    ' Price and quantity rounding use the plugin of the articles' owner, while GetArroundRate uses
    ' the estimate owner's plugin.
    Return CDbl(Articles.Parent.Plugin.ArroundPrice.GetFormated(Value))
  End Function
  Public Function GetArroundQuantity(ByVal Value As Double, ByVal Unit As String) As Double
    Return CDbl(Articles.Parent.Plugin.ArroundQuantity.GetFormated(Value, Unit))
  End Function
  Public Function GetArroundRate(ByVal Value As Double) As Double
    Return CDbl(Estimate.Parent.Plugin.ArroundRate.GetFormated(Value))
  End Function
End Class
End Namespace
