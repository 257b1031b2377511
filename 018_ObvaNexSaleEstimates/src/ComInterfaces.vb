''' <summary>
''' COM interfaces of the classes that name them in their Implements clauses: only the members
''' these classes map onto them.
''' </summary>
Partial Public Class SaleInterface
    ''' <summary>
    ''' Only members that SaleInterface maps through its Implements clauses belong here.
    ''' ShowQuantity and ShowLocation report back through the optional ByRef IsUpdated; a caller
    ''' that omits it passes the default False and gets nothing back.
    ''' </summary>
    Public Interface _SaleInterface
        ReadOnly Property SaleEstimates() As SaleEstimates_Class
        Property BorderStyle() As System.Windows.Forms.BorderStyle
        Property Visible() As Boolean
        Function GetHandle() As Integer
        Sub MoveTo(ByVal X As Integer, ByVal Y As Integer, ByVal Width As Integer, ByVal Height As Integer)
        Function ToObject() As Object
        Sub ShowQuantity(ByVal Code As String, ByVal FindIfInSelection As Boolean, Optional ByRef IsUpdated As Boolean = False)
        Sub ShowLocation(ByVal Code As String, ByVal FindIfInSelection As Boolean, Optional ByRef IsUpdated As Boolean = False)
    End Interface
End Class

''' <summary>
''' This is the read side of the locations table: lookups by code, typed values by code and column
''' name, and a key list filtered through a FiltersDefinition. frmPropertyMaterials uses GetColumns
''' and GetKeys the same way in Selection mode.
''' </summary>
Public Interface _LocationsDefinition
    ReadOnly Property Parent() As SaleEstimates_Class
    ReadOnly Property AutoResizeCodeFormat() As Boolean
    ReadOnly Property CodeDelimitation() As String
    ReadOnly Property CodeFormat() As String
    ReadOnly Property Count() As Integer
    Function GetCodeProperty(ByVal Code As String) As Code
    Function GetKeys(ByVal Filters As FiltersDefinition) As String()
    Function IndexOf(ByVal Code As String) As Integer
    ''' <summary>
    ''' The default Item property lets a caller write Table(Code), which is the form GetItem uses in
    ''' frmPropertyMaterials.
    ''' </summary>
    Default ReadOnly Property Item(ByVal Code As String) As LocationDefinition
    Function GetStringValue(ByVal Code As String, ByVal NameOfColumn As String) As String
    Function GetDoubleValue(ByVal Code As String, ByVal NameOfColumn As String) As Double
    Function GetIntegerValue(ByVal Code As String, ByVal NameOfColumn As String) As Integer
    ReadOnly Property Keys() As String()
    ReadOnly Property [ReadOnly]() As Boolean
    ReadOnly Property Selections() As SelectionsDefinition
    Function GetSelectionsCOM() As Object
    Sub Refresh()
    Sub RefreshAsynch()
    ReadOnly Property IsSynch() As Boolean
    Sub WaitSynch()
    Sub Add(ByVal Code As String)
    Sub Remove(ByVal Code As String)
    ''' <summary>
    ''' ChangeCode takes the current code first and the new code second, the order in which
    ''' frmPropertyMaterials.btOK_Click passes them.
    ''' </summary>
    Sub ChangeCode(ByVal Code As String, ByVal ToCode As String)
    Sub DuplicateCode(ByVal Code As String, ByVal ToCode As String)
    Sub ShiftCode(ByVal Code As String)
    Function GetLayout() As TableViewStyle.ViewStyle
    Function GetColumns() As Columns
    Function GetEndCode(ByVal Code As String) As String
    Function GetFormatedCode(ByVal Code As String) As String
    Function GetParentCode(ByVal Code As String) As String
End Interface

''' <summary>
''' Unlike the locations interface, this one exposes Dispose. Items can be added or removed by code
''' or by object, and Remove also accepts an array of codes. DuplicateCode takes IncludeContractor
''' as well.
''' </summary>
Public Interface _EstimatedSpecificationsDefinition
    Sub Dispose()
    ReadOnly Property AutoResizeCodeFormat() As Boolean
    ReadOnly Property CodeDelimitation() As String
    ReadOnly Property CodeFormat() As String
    ReadOnly Property Count() As Integer
    Function GetCodeProperty(ByVal Code As String) As Code
    Function GetKeys(ByVal Filters As FiltersDefinition) As String()
    Function IndexOf(ByVal Code As String) As Integer
    Default ReadOnly Property Item(ByVal Code As String) As EstimatedSpecificationDefinition
    ReadOnly Property Keys() As String()
    ReadOnly Property [ReadOnly]() As Boolean
    ReadOnly Property Selections() As SelectionsDefinition
    Function GetSelectionsCOM() As Object
    Sub Refresh()
    Sub RefreshAsynch()
    ReadOnly Property IsSynch() As Boolean
    Sub WaitSynch()
    Sub Add(ByVal Code As String)
    Sub Add(ByRef NewItem As EstimatedSpecificationDefinition)
    Sub Remove(ByVal Code As String)
    Sub Remove(ByRef Code() As String)
    Sub Remove(ByRef ThisItem As EstimatedSpecificationDefinition)
    Sub ChangeCode(ByVal Code As String, ByVal ToCode As String)
    Sub DuplicateCode(ByVal Code As String, ByVal ToCode As String, ByVal IncludeContractor As Boolean)
    ''' <summary>
    ''' For a variable typed ControlToView, the first overload is chosen at compile time. The second
    ''' takes the view as Object, and SetToCollectorView accepts only that form.
    ''' </summary>
    Sub SetToControlView(ByRef CView As ControlToView)
    Sub SetToControlView(ByRef CView As Object)
    Sub SetToCollectorView(ByRef CView As Object)
End Interface
