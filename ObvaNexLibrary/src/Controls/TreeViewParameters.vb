''' <summary>
''' The user parameters of an estimate: the type of value each holds (column TypeValue of their
''' table).
''' </summary>
Public Class TreeViewParameters

    ''' <summary>
    ''' The type of a parameter's value. The parts use several names for one type; each stays as
    ''' an alias of the same value.
    ''' </summary>
    Public Enum FIELD_TYPE As Integer
        Text = 0
        FTString = Text
        YesNo = 1
        Bool = YesNo
        FTBoolean = YesNo
        [Integer] = 2
        VALOR_INTEIRO = [Integer]
        FTInteger = [Integer]
        [Double] = 3
        Dbl = [Double]
        VALOR_DUPLO = [Double]
        FTDouble = [Double]
        List = 4
        LISTA_UTILIZADOR = List
        FTList = List
        [Date] = 5
        Dat = [Date]
    End Enum

End Class
