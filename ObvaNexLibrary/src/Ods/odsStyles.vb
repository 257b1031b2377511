''' <summary>
''' The named styles of a spreadsheet document (office:styles of styles.xml).
''' </summary>
Public Class odsStyles

    Private mDocument As odsDocument

    Friend Sub New(ByVal Document As odsDocument)
        mDocument = Document
    End Sub

    Friend Function CellStyles() As List(Of System.Xml.XmlElement)
        Dim Result As New List(Of System.Xml.XmlElement)
        For Each Node As System.Xml.XmlNode In mDocument.StylesXml.SelectNodes("/*/*[local-name()='styles']/*[local-name()='style']")
            If CType(Node, System.Xml.XmlElement).GetAttribute("family", NsStyle) = "table-cell" Then Result.Add(CType(Node, System.Xml.XmlElement))
        Next
        Return Result
    End Function

    ''' <summary> The named cell style whose internal name (style:name) is Name, or Nothing. </summary>
    Friend Function Find(ByVal Name As String) As System.Xml.XmlElement
        For Each Style As System.Xml.XmlElement In CellStyles
            If Style.GetAttribute("name", NsStyle) = Name Then Return Style
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The named cell style called Name as the user sees it (its display name), or Nothing.
    ''' </summary>
    Public ReadOnly Property CelluleStyles(ByVal Name As String) As odsStyle
        Get
            SyncLock mDocument.Lock
                For Each Style As System.Xml.XmlElement In CellStyles
                    If odsStyle.ShownName(Style) = Name Then Return New odsStyle(mDocument, Style)
                Next
                Return Nothing
            End SyncLock
        End Get
    End Property

End Class
