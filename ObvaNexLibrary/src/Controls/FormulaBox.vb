''' <summary>
''' A text box for a quantity formula (see Formula). Value is the result rounded for Unit; a
''' variable is the code of another row of the table given to Initialize, and stands for its
''' Quantity. TextWithoutVariable is the formula with each variable written as its value.
''' </summary>
Public Class FormulaBox
    Inherits TextBox

    Private mData As ITable1 = Nothing
    Private mCode As String = ""
    Private mArroundQuantity As IArround = Nothing
    Private mUnit As String = ""
    ' The variables met by the last calculation, with their values.
    Private mVariables As New Dictionary(Of String, Double)

    Public Sub Initialize(ByVal ArroundQuantity As IArround)
        mArroundQuantity = ArroundQuantity
    End Sub
    ''' <summary>Code is the row of the formula itself, which cannot be its own variable.</summary>
    Public Sub Initialize(ByVal Data As ITable1, ByVal Code As String, ByVal ArroundQuantity As IArround)
        mData = Data
        mCode = If(Code, "")
        mArroundQuantity = ArroundQuantity
    End Sub

    <DefaultValue("")>
    Public Property Unit() As String
        Get
            Return mUnit
        End Get
        Set(ByVal value As String)
            mUnit = If(value, "")
        End Set
    End Property

    <Browsable(False)>
    Public ReadOnly Property Value() As Double
        Get
            Dim Result As Double = Calculate()
            If mArroundQuantity Is Nothing Then Return Result
            Return mArroundQuantity.GetRounded(Result, mUnit)
        End Get
    End Property

    <Browsable(False)>
    Public ReadOnly Property TextWithoutVariable() As String
        Get
            Calculate()
            Dim Result As String = Text
            For Each Variable As KeyValuePair(Of String, Double) In mVariables
                Result = Result.Replace(Variable.Key, Variable.Value.ToString(Globalization.CultureInfo.InvariantCulture))
            Next
            Return Result
        End Get
    End Property

    Private Function Calculate() As Double
        mVariables.Clear()
        Dim Calculation As New Formula(Text)
        AddHandler Calculation.GetValueOfVariable, AddressOf GetValueOfVariable
        Try
            Calculation.Calcul()
            Return Calculation.Value
        Finally
            RemoveHandler Calculation.GetValueOfVariable, AddressOf GetValueOfVariable
        End Try
    End Function
    Private Sub GetValueOfVariable(ByRef Variable As String, ByRef Value As Object, ByRef IsNotVar As Boolean)
        If mData Is Nothing Then Exit Sub
        Dim Code As String = Variable.Trim("["c, "]"c)
        If Code = mCode OrElse mData.Rows(Code) Is Nothing Then Exit Sub
        Dim Quantity As Double = GetDouble(mData.Rows(Code, "Quantity"))
        mVariables.Item(Variable) = Quantity
        Value = Quantity
        IsNotVar = False
    End Sub

End Class
