''' <summary>
''' The programs of the suite, as the update server knows them.
''' </summary>
Public Enum GammeOfProgram As Integer
    Materials = 0
    SaleEstimates = 1
End Enum

''' <summary>
''' Texts of values for messages.
''' </summary>
Public NotInheritable Class RoutinesValidations
    Private Sub New()
    End Sub
    ''' <summary>
    ''' The value as text; Nothing and DBNull give "".
    ''' </summary>
    Public Shared Function GetObjectToString(ByVal Value As Object) As String
        If Value Is Nothing OrElse IsDBNull(Value) Then Return ""
        Return Convert.ToString(Value, Globalization.CultureInfo.CurrentCulture)
    End Function
End Class

''' <summary>
''' How the factor of a unit converts it to the base unit of its dimension.
''' </summary>
Public Enum ModeConversion As Integer
    Multiply = 0
End Enum
