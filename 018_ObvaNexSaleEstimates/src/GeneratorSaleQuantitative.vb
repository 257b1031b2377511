' Collects the quantity definitions of a sale generation in two parallel lists: converted codes in
' one and built QuantityDefinition objects in the other. Both lists are appended together, so an
' index from IndexOf addresses the matching Item. Every Add overload ends in the full form. The
' full form converts the code from the origin delimiter to the target Quantitative delimiter,
' rejects duplicates, packs the values into a Row and builds the definition from that row.
Imports ObvaNex.Library

<Microsoft.VisualBasic.ComClass()> Public Class GeneratorSaleQuantitative : Implements IDisposable
    Private mItem As New List(Of QuantityDefinition)
    Private mKey As New List(Of String)
    Private mParent As GeneratorSale

    ''' <summary>
    ''' Parent, Sales and Quantitative are all checked here because the full Add reads each of them.
    ''' </summary>
    Public Sub New(ByRef Parent As GeneratorSale)
        If Parent Is Nothing Then Throw New ExceptionTranslated(Translation.Message.error_ValueNull, "Parent")
        If Parent.Sales Is Nothing Then Throw New ExceptionTranslated(Translation.Message.error_ValueNull, "Sales")
        If Parent.Sales.Quantitative Is Nothing Then Throw New ExceptionTranslated(Translation.Message.error_ValueNull, "Quantitative")
        mParent = Parent
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        If mItem IsNot Nothing Then
            mItem.Clear()
            mItem = Nothing
        End If
        If mKey IsNot Nothing Then
            mKey.Clear()
            mKey = Nothing
        End If
        mParent = Nothing
        GC.SuppressFinalize(Me)
    End Sub
    Public ReadOnly Property Item(ByVal Index As Integer) As QuantityDefinition
        Get
            Return mItem(Index)
        End Get
    End Property
    Public ReadOnly Property Count() As Integer
        Get
            Return mItem.Count
        End Get
    End Property
    ''' <summary>
    ''' The code is compared as stored. A code that has not gone through the same conversion as Add
    ''' may not be found, in which case the result is -1.
    ''' </summary>
    Public Function IndexOf(ByVal Code As String) As Integer
        IndexOf = mKey.IndexOf(Code)
    End Function
    ''' <summary>
    ''' The short forms add empty Formula and Formula2 values, a quantity of 0, the default unit and
    ''' Calculate set to False.
    ''' </summary>
    Public Sub Add(ByVal Code As String, ByVal Type As Integer)
        Call Add(Code, Type, "", "", 0, GeneralsMat.Translator.GetDefaultUnit(), False)
    End Sub
    Public Sub Add(ByVal Code As String, ByVal Type As Formula.QuantityType)
        Call Add(Code, Type, "", "", 0, GeneralsMat.Translator.GetDefaultUnit(), False)
    End Sub
    ''' <summary>
    ''' The integer is cast to Formula.QuantityType as is, so any integer value passes through.
    ''' </summary>
    Public Sub Add(ByVal Code As String, ByVal Type As Integer, ByVal Formula As String, ByVal Formula2 As String, ByVal Quantity#, ByVal Unit$, ByVal Calculate As Boolean)
        Call Add(Code, CType(Type, Formula.QuantityType), Formula, Formula2, Quantity, Unit, Calculate)
    End Sub
    Public Sub Add(ByVal Code As String, ByVal Type As Formula.QuantityType, ByVal Formula As String, ByVal Formula2 As String, ByVal Quantity#, ByVal Unit$, ByVal Calculate As Boolean)
        If mParent.CodeDelimitationOfQuantitativeOrigine.Length = 0 Then Throw New Exception("Update CodeDelimitationOfQuantitativeOrigine before call 'Initiatlization'!")
        Code = MakeFormatCode(Code.Replace(mParent.CodeDelimitationOfQuantitativeOrigine, mParent.Sales.Quantitative.CodeDelimitation), mParent.Sales.Quantitative.sData)
        ' The duplicate check runs on the converted code, so raw codes that convert to the same
        ' text collide.
        If mKey.Contains(Code) Then Throw New ExceptionTranslated(Translation.Message.error_AlreadyExist, Code)
        mKey.Add(Code)
        ' An empty unit becomes the default unit, the same unit the short overloads pass.
        If Unit.Length = 0 Then Unit = GeneralsMat.Translator.GetDefaultUnit()
        Dim Row As Row = New Row
        ' The type is stored as its integer value, next to the formulas, unit, quantity and flag,
        ' under the column names QuantityDefinition is built from.
        Call Row.Add2("Type", CType(Type, Integer))
        Call Row.Add1("Formula", Formula)
        Call Row.Add1("Formula2", Formula2)
        Call Row.Add1("Unit", Unit)
        Call Row.Add3("Quantity", Quantity)
        Call Row.Add4("Calculate", Calculate)
        Dim NewItem As New QuantityDefinition(mParent.Sales, Code, Row)
        mItem.Add(NewItem)
    End Sub
    <System.Runtime.InteropServices.ComVisible(False)> _
    Friend Function GetRange(ByVal start As Integer, ByVal count As Integer) As List(Of QuantityDefinition)
        Return mItem.GetRange(start, count)
    End Function
End Class
