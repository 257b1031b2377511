''' <summary>
''' Helpers shared by every part: the codes of the tables, conversions of values, the places of
''' the suite (registry key, plug-in folder) and its translator.
''' A code is a path of parts joined by the table's delimiter, e.g. "01.002.003": "01" is the level
''' 0 folder, "01.002" the level 1 folder, "003" the end code. The table's format gives the width
''' of each level by its parts ("##.###" or "00.000"): a numeric part is padded with zeros to that
''' width; a part wider than its width is kept only when the table resizes its format
''' automatically.
''' </summary>
Public Module Generals

    ''' <summary>
    ''' Key of the suite under HKEY_CURRENT_USER; each part keeps its settings in a sub key named
    ''' after its assembly.
    ''' </summary>
    Public Const PathInRegistry As String = "Software\ObvaNex"

    Public ReadOnly Translator As New Translation

    ''' <summary>
    ''' The folder the library runs from, where the plug-in assemblies are looked for.
    ''' </summary>
    Public ReadOnly Property PathOfPlugin() As String
        Get
            Return IO.Path.GetDirectoryName(GetType(Generals).Assembly.Location)
        End Get
    End Property

    ''' <summary>
    ''' Which lines a renumbering of the estimate keeps: the batches (codes of level 0), the
    ''' folders, every line, or the lines inside their own folder.
    ''' </summary>
    Public Enum RecodifyType As Integer
        All = 0
        Batch = 1
        Level1_Details = 1
        Folder = 2
        Level0_Folders = 2
        Local = 3
        Tree_Folders = 3
    End Enum

    ''' <summary>
    ''' How a link table is written beside its table: from the table's side (Default), from the
    ''' linked side, every link, or turned into columns.
    ''' </summary>
    Public Enum LinkDirection As Integer
        [Default] = 0
        HorizontalUp = 0
        FromDestToSource = 1
        HorizontalDown = 1
        HorizontalAll = 2
        TransposedAll = 3
        TransposedHorizontal = 4
        TransposedVertical = 5
    End Enum

#Region "Codes"
    ''' <summary>
    ''' The code without its last part ("01.002.003" gives "01.002"); a code of level 0 has none ("").
    ''' </summary>
    Public Function GetParentCode(ByVal Code As String, ByVal CodeDelimitation As String) As String
        If Len(Code) = 0 OrElse Len(CodeDelimitation) = 0 Then Return ""
        Dim Pos As Integer = Code.LastIndexOf(CodeDelimitation, StringComparison.Ordinal)
        If Pos < 0 Then Return ""
        Return Code.Substring(0, Pos)
    End Function

    ''' <summary>
    ''' The last part of the code ("01.002.003" gives "003").
    ''' </summary>
    Public Function GetEndCode(ByVal Code As String, ByVal CodeDelimitation As String) As String
        If Len(Code) = 0 Then Return ""
        If Len(CodeDelimitation) = 0 Then Return Code
        Dim Pos As Integer = Code.LastIndexOf(CodeDelimitation, StringComparison.Ordinal)
        If Pos < 0 Then Return Code
        Return Code.Substring(Pos + CodeDelimitation.Length)
    End Function

    ''' <summary>
    ''' The last part of the code, cut at the delimiter of the table.
    ''' </summary>
    Public Function GetEndCode(ByVal Code As String, ByVal Table As ITable) As String
        Return GetEndCode(Code, Table.CodeDelimitation)
    End Function

    ''' <summary>
    ''' The level of the code: the count of its delimiters ("01" is 0, "01.002.003" is 2).
    ''' </summary>
    Public Function GetLevelCode(ByVal Code As String, ByVal CodeDelimitation As String) As Integer
        If Len(Code) = 0 OrElse Len(CodeDelimitation) = 0 Then Return 0
        Return Split(Code, CodeDelimitation).Length - 1
    End Function

    ''' <summary>
    ''' True when another key lies under this key (starts with it and the delimiter).
    ''' </summary>
    Public Function IsFolder(ByVal Keys As IList, ByVal Key As String, ByVal CodeDelimitation As String) As Boolean
        If Keys Is Nothing OrElse Len(Key) = 0 Then Return False
        Dim Start As String = Key & CodeDelimitation
        For Each Other As Object In Keys
            If Other IsNot Nothing AndAlso CStr(Other).StartsWith(Start, StringComparison.Ordinal) Then Return True
        Next
        Return False
    End Function
    ''' <summary>
    ''' True when another key lies under the key at this index.
    ''' </summary>
    Public Function IsFolder(ByVal Keys As IList, ByVal Index As Integer, ByVal CodeDelimitation As String) As Boolean
        If Keys Is Nothing OrElse Index < 0 OrElse Index >= Keys.Count Then Return False
        Return IsFolder(Keys, CStr(Keys(Index)), CodeDelimitation)
    End Function

    ''' <summary>
    ''' Each part of the code at the width its level has in the format. An empty format leaves the
    ''' code as it is; parts beyond the levels of the format are kept as they are.
    ''' </summary>
    Public Function MakeFormatCode(ByVal Code As String, ByVal CodeDelimitation As String, ByVal CodeFormat As String, ByVal AutoResizeCodeFormat As Boolean) As String
        If Len(Code) = 0 OrElse Len(CodeFormat) = 0 OrElse Len(CodeDelimitation) = 0 Then Return Code
        Return Join(MakeFormatCode(Split(Code, CodeDelimitation), CodeDelimitation, CodeFormat, AutoResizeCodeFormat), CodeDelimitation)
    End Function
    ''' <summary>
    ''' The code at the widths of the format of the table it belongs to.
    ''' </summary>
    Public Function MakeFormatCode(ByVal Code As String, ByVal Table As ITable) As String
        Return MakeFormatCode(Code, Table.CodeDelimitation, Table.CodeFormat, Table.AutoResizeCodeFormat)
    End Function
    ''' <summary>
    ''' The parts of a code (one a level) each at the width of its level.
    ''' </summary>
    Public Function MakeFormatCode(ByVal Parts() As String, ByVal CodeDelimitation As String, ByVal CodeFormat As String, ByVal AutoResizeCodeFormat As Boolean) As String()
        If Parts Is Nothing OrElse Len(CodeFormat) = 0 OrElse Len(CodeDelimitation) = 0 Then Return Parts
        Dim Widths() As String = Split(CodeFormat, CodeDelimitation)
        Dim Result(Parts.Length - 1) As String
        For i As Integer = 0 To Parts.Length - 1
            Dim Part As String = If(Parts(i), "")
            If i < Widths.Length AndAlso Part.Length > 0 AndAlso IsDigits(Part) Then
                Dim Width As Integer = Widths(i).Length
                Part = Part.TrimStart("0"c)
                If Part.Length > Width AndAlso Not AutoResizeCodeFormat Then
                    Throw New ExceptionTranslated(Translation.Message.M52353_ErrorInCodeFormat_VAT, Join(Parts, CodeDelimitation))
                End If
                Part = Part.PadLeft(Width, "0"c)
            End If
            Result(i) = Part
        Next
        Return Result
    End Function

    ''' <summary>
    ''' The parts of a code at the widths of the format of the table it belongs to.
    ''' </summary>
    Public Function MakeFormatCode(ByVal Parts() As String, ByVal Table As ITable) As String()
        Return MakeFormatCode(Parts, Table.CodeDelimitation, Table.CodeFormat, Table.AutoResizeCodeFormat)
    End Function

    ''' <summary>
    ''' The code that follows this one at its level, formatted ("01.002" gives "01.003"; the seed
    ''' "01.0" gives the first child "01.001", "99" gives "100" where the format may grow). With
    ''' Numeric, the end code is read as a number.
    ''' </summary>
    Public Function GetNextCode(ByVal Code As String, ByVal CodeDelimitation As String, ByVal CodeFormat As String, ByVal AutoResizeCodeFormat As Boolean, Optional ByVal Numeric As Boolean = False) As String
        Dim Parent As String = GetParentCode(Code, CodeDelimitation)
        Dim EndCode As String = GetNextValeur(GetEndCode(Code, CodeDelimitation), True, Numeric, True)
        If Parent.Length > 0 Then EndCode = Parent & CodeDelimitation & EndCode
        Return MakeFormatCode(EndCode, CodeDelimitation, CodeFormat, AutoResizeCodeFormat)
    End Function

    ''' <summary>
    ''' The code that follows this one at its level, in the format of the table.
    ''' </summary>
    Public Function GetNextCode(ByVal Code As String, ByVal Table As ITable) As String
        Return GetNextCode(Code, Table.CodeDelimitation, Table.CodeFormat, Table.AutoResizeCodeFormat)
    End Function

    ''' <summary>
    ''' The value one step on (or back). A Numeric value counts as a number ("9" gives "10", "05"
    ''' keeps its width and gives "06"). Otherwise its last run of digits and letters steps like a
    ''' counter, each character in its own range ("01" gives "02", "A9" gives "B0", "001.002" gives
    ''' "001.003"); when the whole run is full, Extend adds a character ("99" gives "100", "Z" gives
    ''' "AA"), else the run starts again at the same length ("99" gives "00"). A value without
    ''' digits or letters gets a "1" added.
    ''' </summary>
    Public Function GetNextValeur(ByVal Value As String, Optional ByVal Increase As Boolean = True, Optional ByVal Numeric As Boolean = False, Optional ByVal Extend As Boolean = False) As String
        If Value Is Nothing Then Value = ""
        If Numeric Then
            Dim Number As Long = CLng(Val(Value)) + If(Increase, 1, -1)
            Return Number.ToString.PadLeft(Value.Trim.Length, "0"c)
        End If
        Dim Chars() As Char = Value.ToCharArray
        Dim i As Integer = Chars.Length - 1
        Do While i >= 0 AndAlso Not IsDigitOrLetter(Chars(i))
            i -= 1
        Loop
        If i < 0 Then Return Value & "1"
        Do While i >= 0 AndAlso IsDigitOrLetter(Chars(i))
            Dim First As Char = "0"c, Final As Char = "9"c
            If Chars(i) >= "A"c AndAlso Chars(i) <= "Z"c Then First = "A"c : Final = "Z"c
            If Chars(i) >= "a"c AndAlso Chars(i) <= "z"c Then First = "a"c : Final = "z"c
            If Increase AndAlso Chars(i) <> Final Then
                Chars(i) = ChrW(AscW(Chars(i)) + 1) : Return New String(Chars)
            ElseIf Not Increase AndAlso Chars(i) <> First Then
                Chars(i) = ChrW(AscW(Chars(i)) - 1) : Return New String(Chars)
            End If
            ' Carried over to the character on the left.
            Chars(i) = If(Increase, First, Final)
            i -= 1
        Loop
        If Not (Extend AndAlso Increase) Then Return New String(Chars)
        ' The run is full: it grows by one character of the range of its first one.
        Dim Grown As String = If(Char.IsDigit(Chars(i + 1)), "1", CStr(Chars(i + 1)))
        Return New String(Chars, 0, i + 1) & Grown & New String(Chars, i + 1, Chars.Length - i - 1)
    End Function

    Private Function IsDigits(ByVal Text As String) As Boolean
        For Each c As Char In Text
            If c < "0"c OrElse c > "9"c Then Return False
        Next
        Return True
    End Function
    Private Function IsDigitOrLetter(ByVal c As Char) As Boolean
        Return (c >= "0"c AndAlso c <= "9"c) OrElse (c >= "A"c AndAlso c <= "Z"c) OrElse (c >= "a"c AndAlso c <= "z"c)
    End Function
#End Region

#Region "Values"
    ''' <summary>
    ''' The part at this position of a delimited text ("m;Metre;1", 1, ";" gives "Metre"); "" when
    ''' there is none.
    ''' </summary>
    Public Function GetValPos(ByVal Text As String, ByVal Position As Integer, ByVal Delimiter As String) As String
        If Len(Text) = 0 OrElse Position < 0 Then Return ""
        Dim Parts() As String = Split(Text, Delimiter)
        If Position >= Parts.Length Then Return ""
        Return Parts(Position)
    End Function

    ''' <summary>
    ''' The quantity raised to the next multiple (23 by 10 gives 30); without a multiple (0) the
    ''' quantity is kept.
    ''' </summary>
    Public Function GetMultiple(ByVal Value As Double, ByVal Multiple As Double) As Double
        If Multiple = 0 Then Return Value
        ' Rounded first, so that 0.3 by 0.1 stays 0.3.
        Return System.Math.Ceiling(System.Math.Round(Value / Multiple, 9)) * Multiple
    End Function

    ''' <summary>
    ''' The value as a Double: Nothing, DBNull and a text that is no number give 0. A text is read
    ''' with the culture given, else with the user's.
    ''' </summary>
    Public Function GetDouble(ByVal Value As Object, Optional ByVal Culture As IFormatProvider = Nothing) As Double
        If Value Is Nothing OrElse IsDBNull(Value) Then Return 0
        If TypeOf Value Is String Then
            Dim Result As Double
            If Double.TryParse(CStr(Value).Trim, NumberStyles.Float Or NumberStyles.AllowThousands, If(Culture, CultureInfo.CurrentCulture), Result) Then Return Result
            Return 0
        End If
        If TypeOf Value Is Boolean Then Return If(CBool(Value), 1, 0)
        Try
            Return Convert.ToDouble(Value, If(Culture, CultureInfo.CurrentCulture))
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' The value as an Integer, rounded; what is no number gives 0.
    ''' </summary>
    Public Function GetInteger(ByVal Value As Object) As Integer
        Return CInt(System.Math.Round(GetDouble(Value)))
    End Function

    ''' <summary>
    ''' The value as a Boolean: "True"/"False", or a number (not 0 is True); anything else is False.
    ''' </summary>
    Public Function GetBoolean(ByVal Value As Object) As Boolean
        If Value Is Nothing OrElse IsDBNull(Value) Then Return False
        If TypeOf Value Is Boolean Then Return CBool(Value)
        Dim Result As Boolean
        If Boolean.TryParse(CStr(Value).Trim, Result) Then Return Result
        Return GetDouble(Value) <> 0
    End Function
#End Region

End Module
