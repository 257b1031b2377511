''' <summary>
''' What every table of a plug-in gives: its columns, its code rules and its refresh. The hosts load
''' a table by its interface and start Initializes on a thread.
''' </summary>
Public Interface ITable
    ''' <summary>
    ''' Plugin_DB returns False when the plug-in is Nothing, its connection at IndexConnexion is
    ''' missing, or the keys cannot be built, and True once columns and keys are read.
    ''' </summary>
    Function Initializes(ByRef MyDefPlugin As IDefinePlugin) As Boolean
    ReadOnly Property AutoResizeCodeFormat() As Boolean
    ReadOnly Property CodeDelimitation() As String
    ReadOnly Property CodeFormat() As String
    Function GetFormatedCode(ByVal Code As String) As String
    ReadOnly Property Columns() As Columns
    ReadOnly Property Count() As Integer
    ''' <summary>
    ''' Plugin_DB takes this index in its constructor and opens MyDefPlugin.Connexion at that index
    ''' in Initializes.
    ''' </summary>
    ReadOnly Property IndexConnexion() As Integer
    ReadOnly Property [ReadOnly]() As Boolean
    ''' <summary>
    ''' Plugin_DB takes a TypeQuerySQL in its constructor and turns its filters into SQL with it.
    ''' </summary>
    ReadOnly Property TypeQuerySQL() As TypeQuerySQL
    ReadOnly Property Layout() As TableViewStyle.ViewStyle
    Sub Refresh()
    ''' <summary>
    ''' Plugin_DB deletes the codes one by one and rebuilds its keys once at the end.
    ''' </summary>
    Sub Remove(ByRef Code() As String)
    Sub RemoveAll()
    ''' <summary>
    ''' In Plugin_DB, no filter or an empty one writes every row. Values naming no column of the
    ''' table are skipped, and when none is left no query runs.
    ''' </summary>
    Sub Updates(ByRef Filter As FiltersDefinition, ByRef Values As ValuesDefinition)
End Interface

''' <summary>
''' A table of rows with one code each (Works, Articles, Dimensions, ...).
''' </summary>
Public Interface ITable1
    Inherits ITable
    ''' <summary>
    ''' Shadows makes these three a separate, read-write set of members: a caller holding an ITable
    ''' sees only the getters, while one holding an ITable1 can also set them.
    ''' </summary>
    Shadows Property AutoResizeCodeFormat() As Boolean
    Shadows Property CodeDelimitation() As String
    Shadows Property CodeFormat() As String
    ''' <summary>
    ''' In Plugin_DB, when both this and CodeDelimitation are set, codes read from the database get
    ''' the delimiter replaced by it, and codes written get it turned back. With "." and "_", "A.1"
    ''' in the table is the key "A_1".
    ''' </summary>
    Property CodeDelimitationReplacement() As String
    Property TypeSortKey() As eTypeSort
    ReadOnly Property NotHaveTitle() As Boolean
    ReadOnly Property Keys() As String()
    ''' <summary>
    ''' Plugin_DB reads these from the database on each call, in code order, and returns all keys
    ''' when the filter is Nothing or empty.
    ''' </summary>
    Function GetKeys(ByRef Filter As FiltersDefinition) As String()
    ''' <summary>
    ''' There are two default overloads: table(Code) gives the whole row and table(Code,
    ''' NameOfColumn) one value. Plugin_DB gives Nothing for an empty or unknown code, and returns
    ''' the code itself for the code column without a query.
    ''' </summary>
    Default ReadOnly Property Rows(ByVal Code As String) As Row
    Default ReadOnly Property Rows(ByVal Code As String, ByVal NameOfColumn As String) As Object
    Sub Add(ByRef Codes As CopyDefinition)
    ''' <summary>
    ''' Plugin_DB inserts the code with those fields of Row that name a column of the table,
    ''' skipping the code column and any other key.
    ''' </summary>
    Sub Add(ByVal Code As String, Optional ByRef Row As Row = Nothing)
    Sub Update(ByVal Code As String, ByRef Values As ValuesDefinition)
    Sub Update(ByVal Code As String, ByVal NamOfColumn As String, ByVal Value As Object)
    ''' <summary>
    ''' Overloads keeps ITable's filter form of Updates beside this form by codes.
    ''' </summary>
    Overloads Sub Updates(ByRef Code() As String, ByRef Values As ValuesDefinition)
End Interface

''' <summary>
''' A link table: each row links a code (Code) to a second code (Code2).
''' </summary>
Public Interface ITable2
    Inherits ITable
    ReadOnly Property AutoResizeCodeFormat2() As Boolean
    ReadOnly Property CodeDelimitation2() As String
    ReadOnly Property CodeFormat2() As String
    Function GetFormatedCode2(ByVal Code2 As String) As String
    ReadOnly Property Keys() As KeyDefinition2()
    ''' <summary>
    ''' Keys has two overloads: without an argument it gives KeyDefinition2 values, and with a Code
    ''' it gives a String array.
    ''' </summary>
    ReadOnly Property Keys(ByVal Code As String) As String()
    ReadOnly Property Keys2(ByVal Code2 As String) As String()
    ReadOnly Property KeysBySeparator(ByVal UseSeparator As String) As String()
    Function GetKeys(ByRef Filter As FiltersDefinition) As KeyDefinition2()
    Default ReadOnly Property Rows(ByVal Code As String, ByVal Code2 As String) As Row
    Default ReadOnly Property Rows(ByVal Code As String, ByVal Code2 As String, ByVal NameOfColumn As String) As Object
    ReadOnly Property RowsAllForCode(ByVal Code As String) As Row()
    ReadOnly Property RowsAllForCode2(ByVal Code2 As String) As Row()
    ReadOnly Property RowsCountForCode(ByVal Code As String) As Integer
    ReadOnly Property RowsCountForCode2(ByVal Code2 As String) As Integer
    Sub Add(ByRef Codes As CopyDefinition)
    Sub Add(ByVal Code As String, ByVal Code2 As String, Optional ByRef Row As Row = Nothing)
    Sub Add2(ByRef Codes2 As CopyDefinition)
    ''' <summary>
    ''' Removes one link by its pair; the inherited Remove takes an array of codes.
    ''' </summary>
    Overloads Sub Remove(ByVal CodeCode2 As KeyDefinition2)
    Sub Remove2(ByRef Code2() As String)
    Sub Update(ByVal Code As String, ByVal Code2 As String, ByRef Values As ValuesDefinition)
    Sub Update(ByVal Code As String, ByVal Code2 As String, ByVal NamOfColumn As String, ByVal Value As Object)
End Interface

''' <summary>
''' A link table: each row links a code (Code) to a pair of codes (Code2, Code3).
''' </summary>
Public Interface ITable3
    Inherits ITable
    ''' <summary>
    ''' ITable2 and ITable3 each declare these second-code members separately rather than through a
    ''' shared base.
    ''' </summary>
    ReadOnly Property AutoResizeCodeFormat2() As Boolean
    ReadOnly Property CodeDelimitation2() As String
    ReadOnly Property CodeFormat2() As String
    ReadOnly Property Keys() As KeyDefinition3()
    ''' <summary>
    ''' Keys by one code answers with KeyDefinition2 values, two codes each, where the full Keys
    ''' gives KeyDefinition3.
    ''' </summary>
    ReadOnly Property Keys(ByVal Code As String) As KeyDefinition2()
    ReadOnly Property Keys2(ByVal Code2 As String) As KeyDefinition2()
    ReadOnly Property Keys3(ByVal Code3 As String) As KeyDefinition2()
    Function GetKeys(ByRef Filter As FiltersDefinition) As KeyDefinition3()
    Default ReadOnly Property Rows(ByVal Code As String, ByVal Code2 As String, ByVal Code3 As String) As Row
    Default ReadOnly Property Rows(ByVal Code As String, ByVal Code2 As String, ByVal Code3 As String, ByVal NameOfColumn As String) As Object
    ReadOnly Property RowsAllForCode(ByVal Code As String) As Row()
    ReadOnly Property RowsCountForCode(ByVal Code As String) As Integer
    Sub Add(ByRef Codes As CopyDefinition)
    Sub Add(ByVal Code As String, ByVal Code2 As String, ByVal Code3 As String, Optional ByRef Row As Row = Nothing)
    ''' <summary>
    ''' Removes one row by its three codes; Remove2 and Remove3 take arrays of second and third
    ''' codes.
    ''' </summary>
    Overloads Sub Remove(ByVal Key As KeyDefinition3)
    Sub Remove2(ByRef Code2() As String)
    Sub Remove3(ByRef Code3() As String)
    Sub Update(ByVal Code As String, ByVal Code2 As String, ByVal Code3 As String, ByRef Values As ValuesDefinition)
    Sub Update(ByVal Code As String, ByVal Code2 As String, ByVal Code3 As String, ByVal NamOfColumn As String, ByVal Value As Object)
End Interface

''' <summary>
''' The collections of 017 and 018 (WorksDefinition, VATsDefinition, ...) over one table.
''' </summary>
Public Interface IElements(Of T)
    Inherits IElementsSelections(Of T), IDisposable
    ''' <summary>
    ''' IElements inherits IDisposable as well as IElementsSelections, so each collection can be
    ''' disposed; Parent is typed Object.
    ''' </summary>
    ReadOnly Property Parent() As Object
    ReadOnly Property Count() As Integer
    ReadOnly Property Keys() As String()
    Default ReadOnly Property Item(ByVal Code As String) As T
    ReadOnly Property CodeFormat() As String
    ReadOnly Property CodeDelimitation() As String
    ReadOnly Property AutoResizeCodeFormat() As Boolean
    ReadOnly Property [ReadOnly]() As Boolean
    ReadOnly Property IsSynch() As Boolean
    Sub Refresh()
    Sub RefreshAsynch()
    Sub WaitSynch()
    Sub Add(ByVal Code As String)
    ''' <summary>
    ''' There are two Add overloads: one by a new code and one by an item already built, passed
    ''' ByRef.
    ''' </summary>
    Sub Add(ByRef NewItem As T)
    Sub Remove(ByVal Code As String)
    Sub Remove(ByRef ThisItem As T)
    Sub ChangeCode(ByVal Code As String, ByVal ToCode As String)
    Sub DuplicateCode(ByVal Code As String, ByVal ToCode As String)
    Sub ShiftCode(ByVal Code As String)
    Function IndexOf(ByVal Code As String) As Integer
    Function GetKeys(ByVal Filters As FiltersDefinition) As String()
    Function GetCodeProperty(ByVal Code As String) As Code
    Function GetParentCode(ByVal Code As String) As String
    Function GetEndCode(ByVal Code As String) As String
    Function GetFormatedCode(ByVal Code As String) As String
    Function GetStringValue(ByVal Code As String, ByVal NameOfColumn As String) As String
    Function GetDoubleValue(ByVal Code As String, ByVal NameOfColumn As String) As Double
    Function GetIntegerValue(ByVal Code As String, ByVal NameOfColumn As String) As Integer
    Function GetColumns() As Columns
    Function GetLayout() As TableViewStyle.ViewStyle
    Function GetUpdateControlView() As ControlToView()
    Sub SetUpdateControlView(ByRef Controls As ControlToView())
    Sub SetToControlView(ByRef CView As Object)
    Sub SetToCollectorView(ByRef CView As Object)
End Interface

''' <summary>
''' The collections whose elements carry prices (articles, estimated specifications).
''' </summary>
Public Interface IElementsPrice(Of T)
    Inherits IElements(Of T)
    ''' <summary>
    ''' Overloads adds IncludeContractor beside the two-argument DuplicateCode inherited from
    ''' IElements, which remains part of the contract.
    ''' </summary>
    Overloads Sub DuplicateCode(ByVal Code As String, ByVal ToCode As String, ByVal IncludeContractor As Boolean)
End Interface

''' <summary>
''' The selection of a collection.
''' </summary>
Public Interface IElementsSelections(Of T)
    ReadOnly Property Selections() As SelectionsDefinition
    ''' <summary>
    ''' Gives the selections as Object rather than as SelectionsDefinition.
    ''' </summary>
    Function GetSelectionsCOM() As Object
End Interface

''' <summary>
''' One element of a collection, found by its code.
''' </summary>
Public Interface IElementCode
    Inherits IDisposable
    ReadOnly Property Code() As String
    ReadOnly Property Parent() As Object
    ReadOnly Property IsFolder() As Boolean
    Function GetLevel() As Integer
    Function GetRow() As Row
    Function GetCodeProperty() As Code
End Interface

Public Interface IElementDescription
    Property Title() As String
    Property Description() As String
    Property Reference() As String
End Interface

Public Interface IElementHidden
    Property Hidden() As Boolean
    Property HiddenCode() As Boolean
End Interface

Public Interface IElementUnit
    Property Unit() As String
End Interface

Public Interface IElementPrice
    ''' <summary>
    ''' IElementPrice repeats the members of IElementDescription and IElementHidden instead of
    ''' inheriting them. A class implementing several of these interfaces must name each interface
    ''' member in its Implements clauses, and one property may list several.
    ''' </summary>
    Property Title() As String
    Property Description() As String
    Property Reference() As String
    ReadOnly Property CodeLibrary() As String
    Property Hidden() As Boolean
    Property HiddenCode() As Boolean
    Property HiddenPrice() As Boolean
    Property HiddenQty() As Boolean
    Property Price_Purchase() As Double
    ''' <summary>
    ''' Price_Total and Quantity_Total are read-only, while the price and quantities beside them are
    ''' settable.
    ''' </summary>
    ReadOnly Property Price_Total() As Double
    Property Quantity() As Double
    Property Quantity_Multiple() As Double
    ReadOnly Property Quantity_Total() As Double
End Interface

Public Interface IElementPriceRate
    ReadOnly Property BuildingContract_Code() As String
    Function GetRate() As Double
End Interface

''' <summary>
''' Rounding of prices, quantities or rates, by unit.
''' </summary>
Public Interface IArround
    ReadOnly Property DefaultArround() As Integer
    ReadOnly Property DefaultFormat() As String
    ''' <summary>
    ''' Arround and Format take a Unit, while DefaultArround and DefaultFormat take none.
    ''' </summary>
    ReadOnly Property Arround(ByVal Unit As String) As Integer
    ReadOnly Property Format(ByVal Unit As String) As String
    Function GetFormated(ByVal Value As Double, ByVal Unit As String) As String
    ''' <summary>
    ''' Three GetRounded overloads take the value as Double, Object or String; the compiler picks
    ''' one from the static type of the argument.
    ''' </summary>
    Function GetRounded(ByVal Value As Double, ByVal Unit As String) As Double
    Function GetRounded(ByVal Value As Object, ByVal Unit As String) As Double
    Function GetRounded(ByVal Value As String, ByVal Unit As String) As Double
    ''' <summary>
    ''' Gives the rounding as Object.
    ''' </summary>
    Function ToObject() As Object
End Interface
