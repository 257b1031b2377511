''' <summary>
''' Type of the values of a column. The parts name one type under several spellings; each spelling
''' is kept as a member sharing the value of its type.
''' </summary>
Public Enum ColumnTypeDefinition
    None = -1
    [String] = 0
    Str = 0
    Text = 0
    eString = 0
    TypeString = 0
    IsString = 0
    ctd_String = 0
    _String = 0
    Strings = 0
    ColumnText = 0
    ''' <summary>The text columns as gn_ODS writes them (the code, the title...).</summary>
    Html = 0
    ''' <summary>Own values: a writer (gn_ODS) tells them apart from the texts above.</summary>
    STRING_ID = 6
    STRING_CODE = 7
    eId = 0
    PrimaryKey = 0
    Reference = 0
    [Boolean] = 1
    Bool = 1
    BooleanBit = 1
    TypeBoolean = 1
    IsBoolean = 1
    ctd_Bool = 1
    _Boolean = 1
    Booleans = 1
    ColumnBoolean = 1
    eBoolean = 1
    YesNo = 1
    Hidden = 1
    [Double] = 2
    Dbl = 2
    Number = 2
    [Decimal] = 2
    TypeNumeric = 2
    TypeReal = 2
    Float = 2
    IsNumeric = 2
    ctd_Double = 2
    _Double = 2
    Values = 2
    ColumnNumeric = 2
    Price = 2
    Quantity = 2
    [Integer] = 3
    Int = 3
    TypeInteger = 3
    [Date] = 4
    DateTime = 4
    DATE_TIME = 4
    TypeDate = 4
    ''' <summary>017's ODS import takes every text column (and the RTF of the descriptions) under this name.</summary>
    Description = 0
    ''' <summary>Long text: rich text (RTF) or a description kept as a blob.</summary>
    RFT = 5
    BlobDescription = 5
End Enum

''' <summary>
''' How a filter joins the others: the And ones must all hold, and among the Or ones at least one.
''' </summary>
Public Enum FilterCondition
    None = 0
    Alone = 0
    Empty = 0
    Where = 0
    [And] = 1
    AND_ = 1
    Obligatory = 1
    Obligatoire = 1
    IsInterval = 1
    [Or] = 2
    _OR = 2
    EitherOr = 2
    Facultatif = 2
    [Optional] = 2
End Enum

''' <summary>
''' Comparison of a filter.
''' </summary>
Public Enum FilterOperator
    Equal = 0
    EqualTo = 0
    Equals = 0
    Egual = 0
    Igual = 0
    Égal_à = 0
    NotEqual = 1
    StringIsEmpty = 2
End Enum

''' <summary>
''' Order of the keys of a table: as text (the default), or as numbers.
''' </summary>
Public Enum eTypeSort
    None = 0
    eNumerical = 2
    [Integer] = 2
End Enum
