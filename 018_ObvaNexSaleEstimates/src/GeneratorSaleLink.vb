' Describes one link between a sale line and a quantity at a location, holding its raw quantity,
' coefficient and weighted quantity. The constructor rewrites the location and quantity codes from
' the origin delimiters into the delimiters of the target sale's Locations and Quantitative lists.
' It then formats them against those lists' data, so the stored codes are the ones the task
' classes pass to sDataQuantitativeLink.Add.
Imports ObvaNex.Library

<Microsoft.VisualBasic.ComClass()> Public Class GeneratorSaleLink : Implements IDisposable
    Private mParent As GeneratorSale
    Private mCodeLocation As String
    Private mCodeQuantity$
    Private mQuantity# = 0
    Private mCoefficient# = 0
    Private mQuantityPonderated# = 0

    Public Sub New(ByRef Parent As GeneratorSale, ByVal NewLocation As String, ByVal NewCodeQuantity$, ByVal NewQuantity As Double, ByVal NewCoefficient As Double, ByVal NewQuantityPonderated As Double)
        ' A missing parent is rejected first because both code conversions read its delimiters and
        ' its Sales.
        If Parent Is Nothing Then Throw New ExceptionTranslated(Translation.Message.error_ValueNull, "Parent")

        mParent = Parent

        mCodeLocation = NewLocation
        ' The location code is left exactly as passed when Locations is absent or the origin
        ' delimiter is empty. Otherwise every origin delimiter is replaced before formatting; for
        ' example, with "." as origin and "-" as target, "A.B" becomes "A-B".
        If mParent.Sales.Locations IsNot Nothing AndAlso mParent.CodeDelimitationOfLocationOrigine.Length > 0 Then
            mCodeLocation = MakeFormatCode(CodeLocation.Replace(mParent.CodeDelimitationOfLocationOrigine, mParent.Sales.Locations.CodeDelimitation), mParent.Sales.Locations.sData)
        End If

        mCodeQuantity = NewCodeQuantity
        ' The quantity code is converted only when the origin delimiter is non-empty. CodeQuantity
        ' reads mCodeQuantity set just above.
        If mParent.Sales.Quantitative IsNot Nothing AndAlso mParent.CodeDelimitationOfQuantitativeOrigine.Length > 0 Then
            mCodeQuantity = MakeFormatCode(CodeQuantity.Replace(mParent.CodeDelimitationOfQuantitativeOrigine, mParent.Sales.Quantitative.CodeDelimitation), mParent.Sales.Quantitative.sData)
        End If

        ' The three numbers are stored as given. Nothing here derives QuantityPonderated from
        ' Quantity and Coefficient, and the setters below do not recompute it either.
        mQuantity = NewQuantity
        mCoefficient = NewCoefficient
        mQuantityPonderated = NewQuantityPonderated
    End Sub

    Public Sub Dispose() Implements System.IDisposable.Dispose
        mParent = Nothing
        GC.SuppressFinalize(Me)
    End Sub

    Public ReadOnly Property CodeLocation() As String
        Get
            Return mCodeLocation
        End Get
    End Property
    Public ReadOnly Property CodeQuantity() As String
        Get
            Return mCodeQuantity
        End Get
    End Property
    Public Property Quantity() As Double
        Get
            Return mQuantity
        End Get
        Set(ByVal value As Double)
            mQuantity = value
        End Set
    End Property
    Public Property Coefficient() As Double
        Get
            Return mCoefficient
        End Get
        Set(ByVal value As Double)
            mCoefficient = value
        End Set
    End Property
    Public Property QuantityPonderated() As Double
        Get
            Return mQuantityPonderated
        End Get
        Set(ByVal value As Double)
            mQuantityPonderated = value
        End Set
    End Property
End Class
