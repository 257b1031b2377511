''' <summary>
''' A named cell style of a spreadsheet document.
''' </summary>
Public Class odsStyle

    Private mDocument As odsDocument
    Private mElement As System.Xml.XmlElement

    Friend Sub New(ByVal Document As odsDocument, ByVal Element As System.Xml.XmlElement)
        mDocument = Document
        mElement = Element
    End Sub

    Friend Shared Function ShownName(ByVal Style As System.Xml.XmlElement) As String
        If Style.HasAttribute("display-name", NsStyle) Then Return Style.GetAttribute("display-name", NsStyle)
        Return Style.GetAttribute("name", NsStyle)
    End Function

    ''' <summary> The name cells and styles refer to (style:name). </summary>
    Friend ReadOnly Property InternalName() As String
        Get
            Return mElement.GetAttribute("name", NsStyle)
        End Get
    End Property

    ''' <summary>
    ''' The name of the style as the user sees it. Renaming it also renames it where cells, columns
    ''' and other cell styles refer to it.
    ''' </summary>
    Public Property Name() As String
        Get
            Return ShownName(mElement)
        End Get
        Set(ByVal value As String)
            SyncLock mDocument.Lock
                Dim Previous As String = InternalName
                Dim NewName As String = Encode(value)
                mElement.SetAttribute("name", NsStyle, NewName)
                If NewName = value Then mElement.RemoveAttribute("display-name", NsStyle) Else mElement.SetAttribute("display-name", NsStyle, value)
                For Each Doc As System.Xml.XmlDocument In New System.Xml.XmlDocument() {mDocument.Content, mDocument.StylesXml}
                    For Each Node As System.Xml.XmlNode In Doc.SelectNodes("//@*[local-name()='style-name' or local-name()='parent-style-name' or local-name()='default-cell-style-name']")
                        Dim Owner As System.Xml.XmlElement = CType(Node, System.Xml.XmlAttribute).OwnerElement
                        Dim IsCellStyle As Boolean = IsElement(Owner, NsTable, "table-cell", "covered-table-cell") OrElse
                            (IsElement(Owner, NsTable, "table-column") AndAlso Node.LocalName = "default-cell-style-name") OrElse
                            (IsElement(Owner, NsStyle, "style") AndAlso Owner.GetAttribute("family", NsStyle) = "table-cell" AndAlso Node.LocalName = "parent-style-name")
                        If IsCellStyle AndAlso Node.Value = Previous Then Node.Value = NewName
                    Next
                Next
                mDocument.StyleCache.Clear()
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Style name as OpenDocument stores it: a character that may not stand in an XML name, and
    ''' the underscore, become _xx_ with its hexadecimal code ("Total_1" gives "Total_5f_1").
    ''' </summary>
    Private Shared Function Encode(ByVal Name As String) As String
        Dim Result As New System.Text.StringBuilder
        For i As Integer = 0 To Name.Length - 1
            Dim C As Char = Name(i)
            If C <> "_"c AndAlso (Char.IsLetter(C) OrElse (i > 0 AndAlso (Char.IsDigit(C) OrElse C = "-"c OrElse C = "."c))) Then
                Result.Append(C)
            Else
                Result.Append("_" & Hex(AscW(C)).ToLowerInvariant & "_")
            End If
        Next
        Return Result.ToString
    End Function

End Class
