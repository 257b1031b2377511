''' <summary>
''' The place a named cell points to: its sheet and its first cell, row and column counted from 1.
''' </summary>
Public Class odsAddress

    Private mRange As System.Xml.XmlElement

    Friend Sub New(ByVal Range As System.Xml.XmlElement)
        mRange = Range
        ' "$Sheet.$B$5:.$D$7" or "$'My sheet'.$B$5": the sheet, then the column letters and the row.
        Dim Address As String = Range.GetAttribute("cell-range-address", NsTable)
        If Address.Length = 0 Then Address = Range.GetAttribute("base-cell-address", NsTable)
        Dim Match As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(Address, "^\$?('(?:[^']|'')*'|[^.]*)\.\$?([A-Za-z]+)\$?([0-9]+)")
        If Not Match.Success Then Throw New FormatException(Address)
        WorkSheet = Match.Groups(1).Value
        If WorkSheet.StartsWith("'") Then WorkSheet = WorkSheet.Substring(1, WorkSheet.Length - 2).Replace("''", "'")
        For Each Letter As Char In Match.Groups(2).Value.ToUpperInvariant
            StartColumn = StartColumn * 26 + (AscW(Letter) - AscW("A"c) + 1)
        Next
        StartRow = CInt(Match.Groups(3).Value)
    End Sub

    ''' <summary> Name of the sheet holding the cell. </summary>
    Public ReadOnly WorkSheet As String
    Public ReadOnly StartRow As Integer
    Public ReadOnly StartColumn As Integer

    ''' <summary> The name; setting it renames the named cell in the document. </summary>
    Public Property Name() As String
        Get
            Return mRange.GetAttribute("name", NsTable)
        End Get
        Set(ByVal value As String)
            mRange.SetAttribute("name", NsTable, value)
        End Set
    End Property

    ''' <summary> A sheet name as an address writes it, quoted unless plain letters, digits and underscores. </summary>
    Friend Shared Function QuoteSheet(ByVal Name As String) As String
        If System.Text.RegularExpressions.Regex.IsMatch(Name, "^[A-Za-z_][A-Za-z0-9_]*$") Then Return Name
        Return "'" & Name.Replace("'", "''") & "'"
    End Function

End Class
