''' <summary>
''' A text box for a number: only digits, one decimal separator (point or comma) and a leading minus
''' can be typed or pasted. On leaving, the text is written again in FormatString; Value is the number.
''' </summary>
Public Class NumericBox
    Inherits TextBox

    Private mFormatString As String = "# ##0.00;- # ##0.00"

    Public Sub New()
        MyBase.New()
        TextAlign = HorizontalAlignment.Right
        Text = Format(0.0R, mFormatString).Trim
    End Sub

    <DefaultValue("# ##0.00;- # ##0.00")>
    Public Property FormatString() As String
        Get
            Return mFormatString
        End Get
        Set(ByVal value As String)
            Dim Number As Double = Me.Value
            mFormatString = If(value, "")
            Me.Value = Number
        End Set
    End Property

    ''' <summary>The number shown (0 for an empty text).</summary>
    <DefaultValue(0.0R)>
    Public Property Value() As Double
        Get
            Return ToNumber(Text)
        End Get
        Set(ByVal value As Double)
            Text = If(mFormatString.Length = 0, value.ToString, Format(value, mFormatString).Trim)
        End Set
    End Property

    ''' <summary>
    ''' The number of a text as NumericBox keeps it: group spaces left out, a comma read as the
    ''' decimal point.
    ''' </summary>
    Public Shared Function ToNumber(ByVal Text As String) As Double
        Dim Clean As String = KeepNumber(If(Text, "")).Replace(","c, "."c)
        Dim Result As Double = 0
        Double.TryParse(Clean, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, Result)
        Return Result
    End Function
    ''' <summary>The characters of a text that may stand in a number, in their order.</summary>
    Private Shared Function KeepNumber(ByVal Text As String) As String
        Dim Result As New System.Text.StringBuilder
        For Each C As Char In Text
            If Char.IsDigit(C) OrElse (C = "-"c AndAlso Result.Length = 0) Then
                Result.Append(C)
            ElseIf (C = "."c OrElse C = ","c) AndAlso Result.ToString.IndexOfAny(New Char() {"."c, ","c}) < 0 Then
                Result.Append(C)
            End If
        Next
        Return Result.ToString
    End Function

    Protected Overrides Sub OnKeyPress(ByVal e As KeyPressEventArgs)
        MyBase.OnKeyPress(e)
        If Char.IsControl(e.KeyChar) OrElse Char.IsDigit(e.KeyChar) Then Exit Sub
        Dim Rest As String = Text.Remove(SelectionStart, SelectionLength)
        Select Case e.KeyChar
            Case "-"c
                e.Handled = SelectionStart <> 0 OrElse Rest.Contains("-")
            Case "."c, ","c
                e.Handled = Rest.IndexOfAny(New Char() {"."c, ","c}) >= 0
            Case Else
                e.Handled = True
        End Select
    End Sub
    ''' <summary>A text set or pasted keeps its number only.</summary>
    Protected Overrides Sub OnTextChanged(ByVal e As EventArgs)
        Dim Clean As String = Text.Replace(" "c, "").Replace(ChrW(160), "")
        If KeepNumber(Clean) <> Clean AndAlso Clean <> Format(ToNumber(Clean), mFormatString).Replace(" "c, "").Replace(ChrW(160), "") Then
            Dim Position As Integer = SelectionStart
            Text = KeepNumber(Text)
            SelectionStart = Math.Min(Position, Text.Length)
            Exit Sub
        End If
        MyBase.OnTextChanged(e)
    End Sub
    Protected Overrides Sub OnValidated(ByVal e As EventArgs)
        Value = Value
        MyBase.OnValidated(e)
    End Sub

End Class
