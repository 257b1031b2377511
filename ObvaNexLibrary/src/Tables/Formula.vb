''' <summary>
''' A quantity formula: numbers, variables, + - * / ^ and brackets, e.g. "[Length]*2.5+(3-1)/2".
''' Calcul evaluates Text into Value; for each variable, written [Name] or Name, the owner answers
''' GetValueOfVariable with its value and IsNotVar = False. A variable nobody answers is an error.
''' </summary>
Public Class Formula

    ''' <summary>
    ''' Where a quantity comes from (the Type of a row of the quantitative).
    ''' </summary>
    Public Enum QuantityType
        ''' <summary>
        ''' Each member carries an explicit number, so the number of a member does not depend on its
        ''' place in the list.
        ''' </summary>
        Given = 0
        UserParameter = 1
        Given_UserParameter = 2
        Given_UserParameter_NoConverted = 3
        Aggregation = 4
        AggregationUnSpecifiedFamily = 5
        ProjectDocument = 6
        ProjectIFC = 7
        OtherProject = 8
        SaleEstimated = 9
        BuildingContract_EV = 10
        BuildingContract_EV_Inverted = 11
        BuildingContractByDetailQuantity = 12
        Template = 13
        UnConnected = 14
        [Error] = 15
    End Enum

    ''' <summary>
    ''' All three arguments are ByRef: ReadVariable passes IsNotVar as True and Value as Nothing,
    ''' and a handler must set IsNotVar to False to claim the name. A bracketed variable arrives
    ''' with its brackets, e.g. "[Length]"; a bare one arrives without them.
    ''' </summary>
    Public Event GetValueOfVariable(ByRef Variable As String, ByRef Value As Object, ByRef IsNotVar As Boolean)

    Public Text As String = ""
    ''' <summary>
    ''' Set only at the end of a Calcul that succeeds, so a Calcul that throws leaves the previous
    ''' result in place.
    ''' </summary>
    Private mValue As Double = 0
    ''' <summary>
    ''' Read position in Text, shared by every Read function and moved forward as each one consumes
    ''' characters.
    ''' </summary>
    Private mPos As Integer

    Public Sub New()
    End Sub
    Public Sub New(ByVal Text As String)
        Me.Text = Text
    End Sub

    ''' <summary>The result of the last Calcul.</summary>
    Public ReadOnly Property Value() As Double
        Get
            Return mValue
        End Get
    End Property

    ''' <summary>
    ''' Evaluates Text; an empty text gives 0.
    ''' </summary>
    Public Sub Calcul()
        ' The cursor is reset because the same Formula can be evaluated again, for example after
        ' Text changes.
        mPos = 0
        If Text Is Nothing OrElse Text.Trim.Length = 0 Then
            mValue = 0
            Return
        End If
        Dim Result As Double = ReadSum()
        SkipSpaces()
        ' Anything left after a full sum is an error: "2 3" reads 2, stops before 3, and throws.
        If mPos < Text.Length Then Throw SyntaxError()
        mValue = Result
    End Sub

    Private Function SyntaxError() As ExceptionTranslated
        Return New ExceptionTranslated(Translation.Message.ERR_0_Invalid, Text)
    End Function

    Private Sub SkipSpaces()
        While mPos < Text.Length AndAlso Char.IsWhiteSpace(Text(mPos))
            mPos += 1
        End While
    End Sub
    Private Function Peek() As Char
        SkipSpaces()
        If mPos < Text.Length Then Return Text(mPos)
        ' The null character matches no case in the callers, so at the end of Text every loop
        ' returns.
        Return ControlChars.NullChar
    End Function

    ' Sum := Product { (+|-) Product }
    Private Function ReadSum() As Double
        ' The loop makes + and - left-associative: "8-3-2" gives (8-3)-2 = 3.
        Dim Result As Double = ReadProduct()
        Do
            Select Case Peek()
                Case "+"c : mPos += 1 : Result += ReadProduct()
                Case "-"c : mPos += 1 : Result -= ReadProduct()
                Case Else : Return Result
            End Select
        Loop
    End Function

    ' Product := Power { (*|/) Power }
    Private Function ReadProduct() As Double
        Dim Result As Double = ReadPower()
        Do
            Select Case Peek()
                Case "*"c : mPos += 1 : Result *= ReadPower()
                Case "/"c
                    mPos += 1
                    Dim Divisor As Double = ReadPower()
                    ' A zero divisor throws the same invalid-formula error as bad syntax instead
                    ' of giving an infinite Value.
                    If Divisor = 0 Then Throw New ExceptionTranslated(Translation.Message.ERR_0_Invalid, Text)
                    Result /= Divisor
                Case Else : Return Result
            End Select
        Loop
    End Function

    ' Power := Unary [ ^ Power ]
    Private Function ReadPower() As Double
        Dim Result As Double = ReadUnary()
        If Peek() = "^"c Then
            mPos += 1
            ' Recursion on the right makes ^ right-associative: "2^3^2" is 2^9 = 512. Because the
            ' base comes from ReadUnary, "-2^2" gives 4.
            Result = System.Math.Pow(Result, ReadPower())
        End If
        Return Result
    End Function

    ' Unary := (+|-) Unary | Number | Variable | ( Sum )
    Private Function ReadUnary() As Double
        Dim c As Char = Peek()
        If c = "-"c Then mPos += 1 : Return -ReadUnary()
        If c = "+"c Then mPos += 1 : Return ReadUnary()
        If c = "("c Then
            mPos += 1
            Dim Result As Double = ReadSum()
            If Peek() <> ")"c Then Throw SyntaxError()
            mPos += 1
            Return Result
        End If
        If Char.IsDigit(c) OrElse c = "."c OrElse c = ","c Then Return ReadNumber()
        If c = "["c Then
            ' The first "]" after the opening bracket ends the name, and the name kept runs from
            ' "[" to "]" inclusive.
            Dim Close As Integer = Text.IndexOf("]"c, mPos)
            If Close < 0 Then Throw SyntaxError()
            Dim Name As String = Text.Substring(mPos, Close - mPos + 1)
            mPos = Close + 1
            Return ReadVariable(Name)
        End If
        If Char.IsLetter(c) OrElse c = "_"c Then
            Dim Start As Integer = mPos
            ' A bare name runs over letters, digits and underscores, so "L2" is one name and a
            ' space or operator ends it.
            While mPos < Text.Length AndAlso (Char.IsLetterOrDigit(Text(mPos)) OrElse Text(mPos) = "_"c)
                mPos += 1
            End While
            Return ReadVariable(Text.Substring(Start, mPos - Start))
        End If
        Throw SyntaxError()
    End Function

    ''' <summary>
    ''' A number, with "." or "," before its decimals.
    ''' </summary>
    Private Function ReadNumber() As Double
        Dim Start As Integer = mPos
        While mPos < Text.Length AndAlso (Char.IsDigit(Text(mPos)) OrElse Text(mPos) = "."c OrElse Text(mPos) = ","c)
            mPos += 1
        End While
        Dim Result As Double
        ' Commas become dots, so "1,5" and "1.5" both give 1.5. Only a decimal point is allowed,
        ' so "1.2.3" fails to parse and throws.
        If Not Double.TryParse(Text.Substring(Start, mPos - Start).Replace(","c, "."c), Globalization.NumberStyles.AllowDecimalPoint, Globalization.CultureInfo.InvariantCulture, Result) Then Throw SyntaxError()
        Return Result
    End Function

    Private Function ReadVariable(ByVal Name As String) As Double
        Dim Value As Object = Nothing
        Dim IsNotVar As Boolean = True
        RaiseEvent GetValueOfVariable(Name, Value, IsNotVar)
        ' No handler, or none that cleared IsNotVar, makes the variable an error naming it.
        If IsNotVar Then Throw New ExceptionTranslated(Translation.Message.ERR_0_Value_Null, Name)
        ' A claimed variable with no value counts as 0.
        If Value Is Nothing OrElse Value Is DBNull.Value Then Return 0
        If TypeOf Value Is String Then Return Generals.GetDouble(CStr(Value))
        ' Other values go through CDbl, which throws for a type it cannot convert.
        Return CDbl(Value)
    End Function
End Class
