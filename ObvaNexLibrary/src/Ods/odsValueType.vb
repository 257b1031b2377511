''' <summary>
''' Type of the value a cell holds (office:value-type).
''' </summary>
Public Enum odsValueType
    odsFloat = 1
    odsPercentage = 2
    odsCurrency = 3
    odsDate = 4
    odsTime = 5
    odsBoolean = 6
    odsString = 7
    ''' <summary> A date, with or without its time (office:date-value). </summary>
    [Date] = odsDate
    DateTime = odsDate
End Enum
