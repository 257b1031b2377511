''' <summary>
''' COM interface of the catalogue's building contract (BuildingContractDefinition), the members
''' COM clients reach.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)> _
Public Interface _BuildingContractDefinition
    ''' <summary>
    ''' Early-bound COM clients see the members in the order listed here, so inserting or moving one
    ''' shifts every member after it.
    ''' </summary>
    Sub Dispose()
    ReadOnly Property CodeDelimitation() As String
    ReadOnly Property CodeFormat() As String
    ReadOnly Property Count() As Integer
    Function GetCodeProperty(ByVal Code As String) As Code
    Function GetKeys(ByVal Filters As FiltersDefinition) As String()
    Function IndexOf(ByVal Code As String) As Integer
    ''' <summary>
    ''' Item is the default member, so a late-bound client can index the object by code without
    ''' naming Item.
    ''' </summary>
    Default ReadOnly Property Item(ByVal Code As String) As BuildingContract_Line
    Function GetStringValue(ByVal Code As String, ByVal NameOfColumn As String) As String
    Function GetDoubleValue(ByVal Code As String, ByVal NameOfColumn As String) As Double
    Function GetIntegerValue(ByVal Code As String, ByVal NameOfColumn As String) As Integer
    ReadOnly Property Keys() As String()
    ReadOnly Property Parent() As Materials_Class
    ReadOnly Property [ReadOnly]() As Boolean
    Sub Refresh()
    Sub RefreshAsynch()
    ReadOnly Property IsSynch() As Boolean
    Sub WaitSynch()
    ReadOnly Property AutoResizeCodeFormat() As Boolean
    ''' <summary>
    ''' Selections come back as Object, so a COM client reaches them by late binding, not through a
    ''' typed member.
    ''' </summary>
    Function GetSelectionsCOM() As Object
    Sub Add(ByVal Code As String)
    Sub Remove(ByVal Code As String)
    Sub ChangeCode(ByVal Code As String, ByVal ToCode As String)
    Sub DuplicateCode(ByVal Code As String, ByVal ToCode As String)
    Sub ShiftCode(ByVal Code As String)
    Function GetLayout() As ObvaNex.Library.TableViewStyle.ViewStyle
    ''' <summary>
    ''' CView is an Object passed ByRef, which COM carries as a reference to a VARIANT, so any view
    ''' object can be passed in.
    ''' </summary>
    Sub SetToControlView(ByRef CView As Object)
    Sub SetToCollectorView(ByRef CView As Object)
    Function GetColumns() As Columns
    Function GetEndCode(ByVal Code As String) As String
    Function GetFormatedCode(ByVal Code As String) As String
    Function GetParentCode(ByVal Code As String) As String
End Interface
