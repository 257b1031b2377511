' Holds one estimate line that is written directly into the sale estimates: either a title line or
' a priced line with a unit, plus its quantity links keyed by string. The constructors keep the
' raw code as Key and build a formatted Code against the estimated specifications data. They also
' settle the unit through the sale dimensions. GeneratorSaleTaskEstimatedDirect later sorts these
' items by Code and turns each into a row with ToRow. It then applies Price_Purchase, Links and
' Formula to the stored definition separately.
Imports ObvaNex.Library

<Microsoft.VisualBasic.ComClass()> Public Class GeneratorSaleItemDirect : Implements IDisposable
    Private mKey$ = ""
    Private mCode$ = ""
    Private mTitle$
    Private mQuantity# = 0
    Private mFormula# = 0
    Public ReadOnly Links As New Dictionary(Of String, GeneratorSaleLink)
    Private mParent As GeneratorSale
    Private mUnit$
    Private mDescription$

    Private mIsTitle As Boolean
    Private mPricePurchase# = 0

    ''' <summary>
    ''' Builds a non-title line. An empty unit falls back to the default unit. If Dimensions knows a
    ''' code for the unit text, the stored unit becomes that code's "Unit" value; otherwise the
    ''' given text is kept.
    ''' </summary>
    Public Sub New(ByRef Parent As GeneratorSale, ByVal NewCode As String, ByVal NewUnit As String)
        mParent = Parent
        mKey = NewCode
        mCode = MakeFormatCode(NewCode, mParent.Sales.EstimatedSpecifications.sData)
        mUnit = NewUnit
        If mUnit.Length = 0 Then mUnit = GeneralsMat.Translator.GetDefaultUnit()
        Dim CodeUnit As String = mParent.Sales.Dimensions.GetCodeOfUnit(mUnit)
        If CodeUnit.Length > 0 Then
            mUnit = mParent.Sales.Dimensions.GetStringValue(CodeUnit, "Unit")
        End If
        mIsTitle = False
    End Sub
    ''' <summary>
    ''' Builds a title line, and a title line always gets the default unit.
    ''' </summary>
    Public Sub New(ByRef Parent As GeneratorSale, ByVal NewCode As String)
        mParent = Parent
        mKey = NewCode
        mCode = MakeFormatCode(NewCode, mParent.Sales.EstimatedSpecifications.sData)
        mUnit = GeneralsMat.Translator.GetDefaultUnit()
        mIsTitle = True
    End Sub

    ''' <summary>
    ''' Dispose only empties Links and drops the parent reference; it calls no Dispose on the links
    ''' it held.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose
        Links.Clear()
        mParent = Nothing
        GC.SuppressFinalize(Me)
    End Sub

    Public ReadOnly Property Key() As String
        Get
            Return mKey
        End Get
    End Property
    Public ReadOnly Property Code() As String
        Get
            Return mCode
        End Get
    End Property
    Public ReadOnly Property IsTitle() As Boolean
        Get
            Return mIsTitle
        End Get
    End Property
    Public Property Title() As String
        Get
            Return mTitle
        End Get
        Set(ByVal value As String)
            mTitle = value
        End Set
    End Property
    Public Property Description() As String
        Get
            Return mDescription
        End Get
        Set(ByVal value As String)
            mDescription = value
        End Set
    End Property
    Public Property Formula() As Double
        Get
            Return mFormula
        End Get
        Set(ByVal value As Double)
            mFormula = value
        End Set
    End Property
    Public Property Quantity() As Double
        Get
            Return mQuantity
        End Get
        Set(ByVal value As Double)
            mQuantity = value
        End Set
    End Property
    Public ReadOnly Property Unit() As String
        Get
            Return mUnit
        End Get
    End Property
    Public Property Price_Purchase() As Double
        Get
            Return mPricePurchase
        End Get
        Set(ByVal value As Double)
            mPricePurchase = value
        End Set
    End Property

    ''' <summary>
    ''' The row carries only Code, Title and Description, which stay Nothing if never set, and Unit.
    ''' Quantity, Formula and Price_Purchase are not part of the row, so the direct task sets them
    ''' on the stored definition afterwards.
    ''' </summary>
    Public Function ToRow() As Row
        ToRow = New Row
        Call ToRow.Add1("Code", Code)
        Call ToRow.Add1("Title", Title)
        Call ToRow.Add1("Description", Description)
        Call ToRow.Add1("Unit", Unit)
    End Function
End Class
