''' <summary>
''' COM interface of the catalogue's VAT rates (VATsDefinition), the members COM clients reach.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)> _
Public Interface _VATsDefinition
    ''' <summary>
    ''' As in the building contract interface, early-bound COM clients depend on this member order,
    ''' so a new member belongs at the end.
    ''' </summary>
    Sub Dispose()
    Sub CheckTableBegin()
    Sub CheckTableEnd()
    ReadOnly Property AutoResizeCodeFormat() As Boolean
    ReadOnly Property CodeDelimitation() As String
    ReadOnly Property CodeFormat() As String
    ReadOnly Property Count() As Integer
    Function GetCodeProperty(ByVal Code As String) As Code
    Function GetKeys(ByVal Filters As Library.FiltersDefinition) As String()
    Function IndexOf(ByVal Code As String) As Integer
    ReadOnly Property Keys() As String()
    ''' <summary>
    ''' This interface has no Item, Parent, IsSynch or code-moving members, so COM clients read a
    ''' VAT row only through these getters, by code and column name.
    ''' </summary>
    Function GetStringValue(ByVal Code As String, ByVal NameOfColumn As String) As String
    Function GetDoubleValue(ByVal Code As String, ByVal NameOfColumn As String) As Double
    Function GetIntegerValue(ByVal Code As String, ByVal NameOfColumn As String) As Integer
    ReadOnly Property [ReadOnly]() As Boolean
    Function GetSelectionsCOM() As Object
    Sub Refresh()
    Sub RefreshAsynch()
    Sub WaitSynch()
    Sub Add(ByVal Code As String)
    Sub Remove(ByVal Code As String)
    Function GetLayout() As ObvaNex.Library.TableViewStyle.ViewStyle
    Sub SetToControlView(ByRef CView As Object)
    Sub SetToCollectorView(ByRef CView As Object)
    Function GetColumns() As ObvaNex.Library.Columns
End Interface
