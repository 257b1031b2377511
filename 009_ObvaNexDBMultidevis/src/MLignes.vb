''' <summary>
''' A line written into the quote by MultiQuoteGenerator: its IdDetail in [Etude] and its unit
''' prices (PAU, PRU, PVU), quantities, VAT rate as a multiplier and unit time.
''' </summary>
Public Class MLigne
    Public IdDetail As String = ""
    Public PAU As Double = 0
    Public PRU As Double = 0
    Public PVU As Double = 0
    Public Quantity As Double = 0
    Public QuantityTotal As Double = 0
    Public TauxTVA As Double = 1
    Public TempsU As Double = 0
End Class

''' <summary>
''' The lines of one export, by code of the estimate. A chapter (a line with lines under it) is
''' written with quantity 1 and no price; UpdatePrice gives it the totals of its lines.
''' </summary>
Public Class MLignes
    Implements IDisposable

    Private mGenerator As MultiQuoteGenerator
    Private mLines As New Dictionary(Of String, MLigne)

    Public Sub New(ByVal Generator As MultiQuoteGenerator)
        mGenerator = Generator
    End Sub

    ''' <summary>
    ''' The IdDetail under which the lines without a parent line go: the root of the quote.
    ''' </summary>
    Public ReadOnly Property IdDetail() As String
        Get
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' The line of a code of the estimate; Nothing when it was not written.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Code As String) As MLigne
        Get
            If Code Is Nothing OrElse Not mLines.ContainsKey(Code) Then Return Nothing
            Return mLines(Code)
        End Get
    End Property

    Public Function Add(ByVal Code As String, ByVal IdDetail As String) As MLigne
        Dim Line As New MLigne With {.IdDetail = IdDetail}
        mLines(Code) = Line
        Return Line
    End Function

    Private Shared Function CompareLongestFirst(ByVal a As String, ByVal b As String) As Integer
        Return b.Length.CompareTo(a.Length)
    End Function

    ''' <summary>
    ''' Gives each chapter, deepest first, the totals of the lines under it (unit values times
    ''' quantity) as its unit values, and writes them into its [Etude] row.
    ''' </summary>
    Public Sub UpdatePrice()
        Dim Codes As New List(Of String)(mLines.Keys)
        Codes.Sort(AddressOf CompareLongestFirst)
        For Each Code As String In Codes
            Dim Chapter As MLigne = Nothing
            For Each Other As KeyValuePair(Of String, MLigne) In mLines
                If ObvaNex.Library.Generals.GetParentCode(Other.Key, mGenerator.mCodeDelimitation) = Code Then
                    If Chapter Is Nothing Then
                        Chapter = mLines(Code)
                        Chapter.PAU = 0 : Chapter.PRU = 0 : Chapter.PVU = 0 : Chapter.TempsU = 0
                        Chapter.Quantity = 1 : Chapter.QuantityTotal = 1
                    End If
                    Chapter.PAU += Other.Value.PAU * Other.Value.Quantity
                    Chapter.PRU += Other.Value.PRU * Other.Value.Quantity
                    Chapter.PVU += Other.Value.PVU * Other.Value.Quantity
                    Chapter.TempsU += Other.Value.TempsU * Other.Value.Quantity
                End If
            Next
            If Chapter Is Nothing Then Continue For
            Using Cmd As DbCommand = MultiQuoteGenerator.GetCommand("UPDATE [Etude] SET [PAU]=?, [PRU]=?, [PVU]=?, [TempsU]=? WHERE [IdDetail]=?;", mGenerator.mConDevis)
                For Each Value As Object In New Object() {Chapter.PAU, Chapter.PRU, Chapter.PVU, Chapter.TempsU, Chapter.IdDetail}
                    Dim Parameter As DbParameter = Cmd.CreateParameter
                    Parameter.Value = Value
                    Cmd.Parameters.Add(Parameter)
                Next
                Cmd.ExecuteNonQuery()
            End Using
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mLines.Clear()
        mGenerator = Nothing
        GC.SuppressFinalize(Me)
    End Sub
End Class
