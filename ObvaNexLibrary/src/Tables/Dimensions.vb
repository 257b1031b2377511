''' <summary>
''' A dimension or a unit: a dimension (code "001") gathers units (codes "001.001", ...) converted to
''' each other by their Factor; Arround is the number of decimals of a quantity in that unit.
''' </summary>
Public Class DimensionProtected
    Public Code As String
    Public Title As String
    Public Unit As String
    Public Factor As Double
    Public Arround As Integer
    Friend Row As Row

    Public Sub New(ByVal Code As String, ByVal Title As String, ByVal Unit As String, ByVal Factor As Double, ByVal Arround As Integer)
        Me.Code = Code
        Me.Title = Title
        Me.Unit = Unit
        Me.Factor = Factor
        Me.Arround = Arround
    End Sub

    ''' <summary>
    ''' The row of this dimension or unit in its table (a new row when it has none).
    ''' </summary>
    Public Function ToRow() As Row
        If Row IsNot Nothing Then Return Row
        Dim Result As New Row
        Result.Add1("Code", Code)
        Result.Add1("Title", Title)
        Result.Add1("Unit", Unit)
        Result.Add3("Factor", Factor)
        Result.Add2("Arround", Arround)
        Result.Add4("Hidden", False)
        Result.Add4("Editable", False)
        Return Result
    End Function
End Class

''' <summary>
''' The generic dimensions and units every catalogue starts from, which stay as they are. Unit
''' "008.001" is the unit of a quantity without unit (Translator.GetDefaultUnit).
''' </summary>
Public Class DimensionsProtected
    Implements IDisposable

    Private mList As New List(Of DimensionProtected)

    Public Sub New()
        Add("001", "Length", "m", 1, 2)
        Add("001.001", "Meter", "m", 1, 2)
        Add("001.002", "Centimeter", "cm", 0.01, 1)
        Add("001.003", "Millimeter", "mm", 0.001, 0)
        Add("001.004", "Kilometer", "km", 1000, 3)
        Add("002", "Surface", "m²", 1, 2)
        Add("002.001", "Square meter", "m²", 1, 2)
        Add("002.002", "Square centimeter", "cm²", 0.0001, 0)
        Add("002.003", "Hectare", "ha", 10000, 4)
        Add("003", "Volume", "m³", 1, 3)
        Add("003.001", "Cubic meter", "m³", 1, 3)
        Add("003.002", "Liter", "l", 0.001, 0)
        Add("004", "Weight", "kg", 1, 2)
        Add("004.001", "Kilogram", "kg", 1, 2)
        Add("004.002", "Gram", "g", 0.001, 0)
        Add("004.003", "Tonne", "t", 1000, 3)
        Add("005", "Time", "h", 1, 2)
        Add("005.001", "Hour", "h", 1, 2)
        Add("005.002", "Minute", "min", 1 / 60, 0)
        Add("005.003", "Day", "d", 24, 2)
        Add("006", "Lump sum", "lump", 1, 0)
        Add("006.001", "Lump sum", "lump", 1, 0)
        Add("008", "Unit", Translator.GetDefaultUnit, 1, 0)
        Add("008.001", "Unit", Translator.GetDefaultUnit, 1, 0)
    End Sub

    Public Sub Add(ByVal Code As String, ByVal Title As String, ByVal Unit As String, ByVal Factor As Double, ByVal Arround As Integer)
        mList.Add(New DimensionProtected(Code, Title, Unit, Factor, Arround))
    End Sub

    Default Public ReadOnly Property Item(ByVal Index As Integer) As DimensionProtected
        Get
            Return mList(Index)
        End Get
    End Property
    Public ReadOnly Property Count() As Integer
        Get
            Return mList.Count
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        mList.Clear()
    End Sub
End Class

''' <summary>
''' The table of dimensions and units of a plug-in, in memory. A plug-in adds the units of its source
''' with AddDimension and AddUnit, and finds a unit's row with GetRowByUnit.
''' </summary>
Public Class Dimensions
    Inherits Plugin_DB_Memory

    ''' <summary>This table, for the subclasses that add to it by that name.</summary>
    Protected mDimensions As Dimensions

    Public Sub New()
        mDimensions = Me
        mNameTable = "Dimensions"
        mNameColumnOfCode = "Code"
        mCodeFormat = "###.###"
        mCodeDelimitation = "."
        mAutoResizeCodeFormat = False
        mReadOnly = True
    End Sub

    Public Overrides Function Initializes(ByRef MyDefPlugin As IDefinePlugin) As Boolean
        MyBase.Initializes(MyDefPlugin)
        If mColumns.IndexOf("Title") < 0 Then
            mColumns.Add("Title").Type = ColumnTypeDefinition.String
            mColumns.Add("Unit").Type = ColumnTypeDefinition.String
            mColumns.Add("Factor").Type = ColumnTypeDefinition.Double
            mColumns.Add("Arround").Type = ColumnTypeDefinition.Integer
            mColumns.Add("Hidden").Type = ColumnTypeDefinition.Boolean
            mColumns.Add("Editable").Type = ColumnTypeDefinition.Boolean
        End If
        MakeKeys()
        Return True
    End Function

    ''' <summary>
    ''' The row of the unit (not of a dimension) whose symbol is Unit, ignoring case; Nothing if none.
    ''' </summary>
    Public Function GetRowByUnit(ByVal Unit As String) As Row
        For Each Item As KeyValuePair(Of String, Row) In mRows
            If Item.Key.Contains(mCodeDelimitation) AndAlso String.Compare(Item.Value.Item1("Unit"), Unit, StringComparison.CurrentCultureIgnoreCase) = 0 Then Return Item.Value
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The dimension or unit of a code, tied to its row.
    ''' </summary>
    Public Function Dimension(ByVal Code As String) As DimensionProtected
        If Not mRows.ContainsKey(Code) Then Return Nothing
        Dim Found As Row = mRows.Item(Code)
        Dim Result As New DimensionProtected(Code, Found.Item1("Title"), Found.Item1("Unit"), Found.TryGetValue3("Factor"), Found.TryGetValue2("Arround"))
        Result.Row = Found
        Return Result
    End Function

    Private Function Store(ByVal Item As DimensionProtected) As DimensionProtected
        Item.Row = Item.ToRow
        mRows.Item(Item.Code) = Item.Row
        MakeKeys()
        Return Item
    End Function

    ''' <summary>
    ''' Adds a dimension under the next free code ("001", "002", ...).
    ''' </summary>
    Public Function AddDimension(ByVal Title As String) As DimensionProtected
        Dim Code As String = NextCode("")
        Return Store(New DimensionProtected(Code, Title, Title, 1, 2))
    End Function

    ''' <summary>
    ''' Adds a unit to a dimension, under the next free code of that dimension.
    ''' </summary>
    Public Function AddUnit(ByVal Dimension As DimensionProtected, ByVal Title As String, ByVal Unit As String, ByVal Factor As Double, ByVal Arround As Integer) As DimensionProtected
        Dim Code As String = NextCode(Dimension.Code)
        Return Store(New DimensionProtected(Code, Title, Unit, Factor, Arround))
    End Function

    ''' <summary>
    ''' The first code after the last one under Parent ("" for the dimensions).
    ''' </summary>
    Private Function NextCode(ByVal Parent As String) As String
        Dim Last As String = If(Parent.Length = 0, "000", Parent & mCodeDelimitation & "000")
        For Each Key As String In mRows.Keys
            If Generals.GetParentCode(Key, mCodeDelimitation) = Parent AndAlso String.CompareOrdinal(Key, Last) > 0 Then Last = Key
        Next
        Return Generals.GetNextCode(Last, mCodeDelimitation, mCodeFormat, mAutoResizeCodeFormat, False)
    End Function
End Class

''' <summary>
''' The dimensions table filled with the generic dimensions and units (DimensionsProtected): where
''' every plug-in starts from.
''' </summary>
Public Class DimensionsGeneric
    Inherits Dimensions

    Public Overrides Function Initializes(ByRef MyDefPlugin As IDefinePlugin) As Boolean
        MyBase.Initializes(MyDefPlugin)
        Using Generic As New DimensionsProtected
            For i As Integer = 0 To Generic.Count - 1
                If Not mRows.ContainsKey(Generic(i).Code) Then mRows.Add(Generic(i).Code, Generic(i).ToRow)
            Next
        End Using
        MakeKeys()
        Return True
    End Function

    ''' <summary>
    ''' The symbol of the generic unit a unit text stands for ("M2", "m2" give "m²"); any other text
    ''' comes back trimmed.
    ''' </summary>
    Public Shared Function ConvertUnit(ByVal Unit As String) As String
        If Unit Is Nothing Then Return ""
        Dim Text As String = Unit.Trim
        Select Case Text.ToLowerInvariant.Replace(" ", "")
            Case "m", "ml", "mètre", "metre", "meter" : Return "m"
            Case "m2", "m²", "mq" : Return "m²"
            Case "m3", "m³", "mc" : Return "m³"
            Case "cm2", "cm²" : Return "cm²"
            Case "l", "lt", "litre", "liter" : Return "l"
            Case "kg", "kgs" : Return "kg"
            Case "t", "to", "tonne" : Return "t"
            Case "h", "hr", "heure", "hour" : Return "h"
            Case "j", "jour", "d", "day" : Return "d"
            Case "ff", "ft", "fft", "forfait", "ens", "lump" : Return "lump"
            Case "u", "un", "unit", "unite", "unité", "pce", "pc" : Return Translator.GetDefaultUnit
        End Select
        Return Text
    End Function
End Class

''' <summary>
''' Decimals of a unit whose source gives none.
''' </summary>
Public Enum UnitINFO
    Natural = 2
End Enum
Public Enum ReadOnlyDefinition
    Implicate = 2
End Enum
