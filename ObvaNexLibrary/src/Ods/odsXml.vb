''' <summary>
''' Names and helpers shared by the OpenDocument spreadsheet classes: namespaces, repeated rows and
''' cells, paragraph text and automatic styles.
''' </summary>
Friend Module odsXml

    ''' <summary>
    ''' Elements and attributes are matched by these namespace URIs, never by prefix, so a document
    ''' that binds other prefixes to the same namespaces still matches; the prefixes given when
    ''' creating elements only shape the written XML.
    ''' </summary>
    Friend Const NsOffice As String = "urn:oasis:names:tc:opendocument:xmlns:office:1.0"
    Friend Const NsStyle As String = "urn:oasis:names:tc:opendocument:xmlns:style:1.0"
    Friend Const NsText As String = "urn:oasis:names:tc:opendocument:xmlns:text:1.0"
    Friend Const NsTable As String = "urn:oasis:names:tc:opendocument:xmlns:table:1.0"
    Friend Const NsFo As String = "urn:oasis:names:tc:opendocument:xmlns:xsl-fo-compatible:1.0"
    Friend Const NsCalcExt As String = "urn:org:documentfoundation:names:experimental:calc:xmlns:calcext:1.0"

    ''' <summary>
    ''' Local names of attributes in the table namespace. An element with one of them set to n
    ''' stands for n identical rows or columns, and the helpers below count it that many times.
    ''' </summary>
    Friend Const RowsRepeated As String = "number-rows-repeated"
    Friend Const ColumnsRepeated As String = "number-columns-repeated"

    ''' <summary> The child nodes of Parent, as a list that stays whole while they are removed. </summary>
    Friend Function Children(ByVal Parent As System.Xml.XmlNode) As List(Of System.Xml.XmlNode)
        ' The nodes are copied out first because the live ChildNodes list changes as nodes are
        ' removed, which would disturb a caller such as SetText that removes children while
        ' walking them.
        Dim Result As New List(Of System.Xml.XmlNode)
        For Each Node As System.Xml.XmlNode In Parent.ChildNodes
            Result.Add(Node)
        Next
        Return Result
    End Function

    Friend Function IsElement(ByVal Node As System.Xml.XmlNode, ByVal Ns As String, ByVal ParamArray Names As String()) As Boolean
        ' Namespace and local name must both match. Names is a ParamArray so one call can test
        ' several names, and a non-element node such as text or a comment never matches.
        Return Node.NodeType = System.Xml.XmlNodeType.Element AndAlso Node.NamespaceURI = Ns AndAlso Array.IndexOf(Names, Node.LocalName) >= 0
    End Function

    ''' <summary>
    ''' Rows of a sheet in order, also those inside header rows and row groups.
    ''' </summary>
    Friend Function RowElements(ByVal Table As System.Xml.XmlElement) As List(Of System.Xml.XmlElement)
        Dim Result As New List(Of System.Xml.XmlElement)
        ' The list holds the row elements themselves, wherever they sit. Callers such as
        ' odsRows.RowAt can therefore insert a new row beside the last one inside its own group.
        AddChildren(Table, Result, "table-row", "table-header-rows", "table-rows", "table-row-group")
        Return Result
    End Function

    ''' <summary>
    ''' Column declarations of a sheet in order, also those inside header columns and column groups.
    ''' </summary>
    Friend Function ColumnElements(ByVal Table As System.Xml.XmlElement) As List(Of System.Xml.XmlElement)
        Dim Result As New List(Of System.Xml.XmlElement)
        AddChildren(Table, Result, "table-column", "table-header-columns", "table-columns", "table-column-group")
        Return Result
    End Function

    ''' <summary>
    ''' Walks depth first in document order: elements named Item are collected, group elements are
    ''' descended into with the same Groups, and anything else is skipped.
    ''' </summary>
    Private Sub AddChildren(ByVal Parent As System.Xml.XmlElement, ByVal Into As List(Of System.Xml.XmlElement), ByVal Item As String, ByVal ParamArray Groups As String())
        For Each Node As System.Xml.XmlNode In Parent.ChildNodes
            If IsElement(Node, NsTable, Item) Then
                Into.Add(CType(Node, System.Xml.XmlElement))
            ElseIf IsElement(Node, NsTable, Groups) Then
                AddChildren(CType(Node, System.Xml.XmlElement), Into, Item, Groups)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Cells of a row in order; a covered cell takes its column like any other.
    ''' </summary>
    Friend Function CellElements(ByVal Row As System.Xml.XmlElement) As List(Of System.Xml.XmlElement)
        Dim Result As New List(Of System.Xml.XmlElement)
        For Each Node As System.Xml.XmlNode In Row.ChildNodes
            ' Covered cells, which lie under a merged cell, are kept so that list positions match
            ' column positions.
            If IsElement(Node, NsTable, "table-cell", "covered-table-cell") Then Result.Add(CType(Node, System.Xml.XmlElement))
        Next
        Return Result
    End Function

    ''' <summary>
    ''' A missing attribute means one, and zero or a negative value is read as one: "3" gives 3, "0"
    ''' gives 1. Text that is not a number makes CInt throw.
    ''' </summary>
    Friend Function GetRepeat(ByVal Element As System.Xml.XmlElement, ByVal Attribute As String) As Integer
        Dim Value As String = Element.GetAttribute(Attribute, NsTable)
        If Value.Length = 0 Then Return 1
        Return Math.Max(1, CInt(Value))
    End Function

    Friend Sub SetRepeat(ByVal Element As System.Xml.XmlElement, ByVal Attribute As String, ByVal Count As Integer)
        ' GetRepeat already reads a missing attribute as one, so the attribute is removed rather
        ' than written as 1.
        If Count <= 1 Then
            Element.RemoveAttribute(Attribute, NsTable)
        Else
            Element.SetAttribute(Attribute, NsTable, CStr(Count))
        End If
    End Sub

    ''' <summary>
    ''' Returns the element standing at Index in the list, counting repeats. An element repeated
    ''' several times is split so that the returned one stands alone. Nothing past the end.
    ''' </summary>
    Friend Function ElementAt(ByVal Elements As List(Of System.Xml.XmlElement), ByVal Attribute As String, ByVal Index As Integer) As System.Xml.XmlElement
        ' Example: repeats 2 and 5, Index 4. The first element covers 0 to 1. The second covers 2
        ' to 6, so Offset is 2. A clone repeated 2 goes before it, a clone repeated 5-2-1=2 goes
        ' after, and the element itself drops to 1. The total stays 7. The clones are not added to
        ' Elements, so that list no longer adds up after a split; RowAt only counts it again when
        ' nothing was found.
        Dim Position As Integer = 0
        For Each Element As System.Xml.XmlElement In Elements
            Dim Count As Integer = GetRepeat(Element, Attribute)
            If Index < Position + Count Then
                Dim Offset As Integer = Index - Position
                If Offset > 0 Then
                    ' The clone is deep, so the split-off copies keep the cells and content that
                    ' every repeat shares.
                    Dim Before As System.Xml.XmlElement = CType(Element.CloneNode(True), System.Xml.XmlElement)
                    SetRepeat(Before, Attribute, Offset)
                    Element.ParentNode.InsertBefore(Before, Element)
                End If
                If Count - Offset - 1 > 0 Then
                    Dim After As System.Xml.XmlElement = CType(Element.CloneNode(True), System.Xml.XmlElement)
                    SetRepeat(After, Attribute, Count - Offset - 1)
                    Element.ParentNode.InsertAfter(After, Element)
                End If
                ' The returned element now stands for exactly one index, so changes to it touch
                ' only that row or column.
                SetRepeat(Element, Attribute, 1)
                Return Element
            End If
            Position += Count
        Next
        ' Index is at or past the total (7 in the example above), and nothing has been changed.
        Return Nothing
    End Function

    Friend Function CountOf(ByVal Elements As List(Of System.Xml.XmlElement), ByVal Attribute As String) As Integer
        ' Sum of the repeats: elements repeated 1, 3 and 1 give 5, and an empty list gives 0.
        Dim Count As Integer = 0
        For Each Element As System.Xml.XmlElement In Elements
            Count += GetRepeat(Element, Attribute)
        Next
        Return Count
    End Function

    ''' <summary>
    ''' Index of the first column or row the element stands for, counting repeats; -1 if absent.
    ''' </summary>
    Friend Function IndexOfElement(ByVal Elements As List(Of System.Xml.XmlElement), ByVal Attribute As String, ByVal Element As System.Xml.XmlElement) As Integer
        ' Compares by reference, so an equal clone gives -1. With repeats 2 and 5 before it, an
        ' element gets position 7.
        Dim Position As Integer = 0
        For Each Item As System.Xml.XmlElement In Elements
            If Item Is Element Then Return Position
            Position += GetRepeat(Item, Attribute)
        Next
        Return -1
    End Function

    Friend Function NewRow(ByVal Doc As System.Xml.XmlDocument) As System.Xml.XmlElement
        ' The one empty cell gives the new row content. Callers such as RowAt and AddAtEnd set any
        ' repeat afterwards.
        Dim Row As System.Xml.XmlElement = Doc.CreateElement("table", "table-row", NsTable)
        Row.AppendChild(Doc.CreateElement("table", "table-cell", NsTable))
        Return Row
    End Function

    ''' <summary>
    ''' Text of a cell: its paragraphs joined by line breaks, spaces, tabs and spans expanded.
    ''' </summary>
    Friend Function GetText(ByVal Cell As System.Xml.XmlElement) As String
        Dim Text As New System.Text.StringBuilder
        For Each Node As System.Xml.XmlNode In Cell.ChildNodes
            If IsElement(Node, NsText, "p", "h") Then
                ' Paragraphs are joined with vbCrLf, with no break before the first. Children of
                ' the cell other than p and h add nothing.
                If Text.Length > 0 Then Text.Append(vbCrLf)
                AppendText(Node, Text)
            End If
        Next
        Return Text.ToString
    End Function

    ''' <summary>
    ''' Recursive. Text nodes add their value. text:s adds c spaces ("3" gives three, missing gives
    ''' one). text:tab adds a tab. text:line-break adds vbLf, unlike the vbCrLf between paragraphs.
    ''' Any other text-namespace element, such as a span, is descended into, and elements of other
    ''' namespaces are dropped.
    ''' </summary>
    Private Sub AppendText(ByVal Parent As System.Xml.XmlNode, ByVal Text As System.Text.StringBuilder)
        For Each Node As System.Xml.XmlNode In Parent.ChildNodes
            Select Case Node.NodeType
                Case System.Xml.XmlNodeType.Text, System.Xml.XmlNodeType.Whitespace, System.Xml.XmlNodeType.SignificantWhitespace
                    Text.Append(Node.Value)
                Case System.Xml.XmlNodeType.Element
                    If IsElement(Node, NsText, "s") Then
                        Dim Count As String = CType(Node, System.Xml.XmlElement).GetAttribute("c", NsText)
                        Text.Append(" "c, If(Count.Length = 0, 1, CInt(Count)))
                    ElseIf IsElement(Node, NsText, "tab") Then
                        Text.Append(vbTab)
                    ElseIf IsElement(Node, NsText, "line-break") Then
                        Text.Append(vbLf)
                    ElseIf Node.NamespaceURI = NsText Then
                        AppendText(Node, Text)
                    End If
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Replaces the paragraphs of a cell by one paragraph per line of Value.
    ''' </summary>
    Friend Sub SetText(ByVal Cell As System.Xml.XmlElement, ByVal Value As String)
        ' Only p and h are removed, so other children of the cell stay. A Nothing or empty Value
        ' leaves the cell without any paragraph.
        For Each Node As System.Xml.XmlNode In Children(Cell)
            If IsElement(Node, NsText, "p", "h") Then Cell.RemoveChild(Node)
        Next
        If String.IsNullOrEmpty(Value) Then Exit Sub
        Dim First As System.Xml.XmlNode = Cell.FirstChild
        ' Every line ending is first turned into vbLf, so "a" & vbCrLf & "b" & vbCr & "c" gives
        ' three paragraphs. A trailing line break gives a last empty paragraph. Spaces and tabs
        ' are stored as plain text, not as text:s or text:tab.
        For Each Line As String In Value.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(CChar(vbLf))
            Dim P As System.Xml.XmlElement = Cell.OwnerDocument.CreateElement("text", "p", NsText)
            P.InnerText = Line
            ' Each paragraph goes before the same First node, which keeps the lines in order and
            ' ahead of the remaining children. When the cell had no children left, First is
            ' Nothing and InsertBefore appends.
            Cell.InsertBefore(P, First)
        Next
    End Sub

    ''' <summary>
    ''' Automatic styles of content.xml (office:automatic-styles), made if missing.
    ''' </summary>
    Friend Function AutomaticStyles(ByVal Doc As System.Xml.XmlDocument) As System.Xml.XmlElement
        ' Only direct children of the root are searched. A new element goes right before
        ' office:body; when there is no body, Body stays Nothing and InsertBefore appends it at
        ' the end.
        Dim Root As System.Xml.XmlElement = Doc.DocumentElement
        For Each Node As System.Xml.XmlNode In Root.ChildNodes
            If IsElement(Node, NsOffice, "automatic-styles") Then Return CType(Node, System.Xml.XmlElement)
        Next
        Dim Styles As System.Xml.XmlElement = Doc.CreateElement("office", "automatic-styles", NsOffice)
        Dim Body As System.Xml.XmlNode = Nothing
        For Each Node As System.Xml.XmlNode In Root.ChildNodes
            If IsElement(Node, NsOffice, "body") Then Body = Node
        Next
        Root.InsertBefore(Styles, Body)
        Return Styles
    End Function

    Friend Function FindStyle(ByVal Styles As System.Xml.XmlElement, ByVal Family As String, ByVal Name As String) As System.Xml.XmlElement
        ' An empty name finds nothing. Family and name must both match, so a style of that name in
        ' another family is not returned. Only direct style:style children are searched.
        If Styles Is Nothing OrElse String.IsNullOrEmpty(Name) Then Return Nothing
        For Each Node As System.Xml.XmlNode In Styles.ChildNodes
            If IsElement(Node, NsStyle, "style") Then
                Dim Style As System.Xml.XmlElement = CType(Node, System.Xml.XmlElement)
                If Style.GetAttribute("family", NsStyle) = Family AndAlso Style.GetAttribute("name", NsStyle) = Name Then Return Style
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Makes a new automatic style of the family: a copy of the automatic style Source when there is
    ''' one, else an empty style. Its name is Prefix followed by the first free number.
    ''' </summary>
    Friend Function NewAutomaticStyle(ByVal Doc As System.Xml.XmlDocument, ByVal Family As String, ByVal Prefix As String, ByVal Source As String) As System.Xml.XmlElement
        Dim Styles As System.Xml.XmlElement = AutomaticStyles(Doc)
        Dim Copy As System.Xml.XmlElement = FindStyle(Styles, Family, Source)
        Dim Style As System.Xml.XmlElement
        ' Source is missing, empty, or names no automatic style of this family, so the new style
        ' starts with only its family. A copy keeps all of its properties, and its name is
        ' replaced below.
        If Copy Is Nothing Then
            Style = Doc.CreateElement("style", "style", NsStyle)
            Style.SetAttribute("family", NsStyle, Family)
        Else
            Style = CType(Copy.CloneNode(True), System.Xml.XmlElement)
        End If
        ' The first number tried is the child count plus one: with 4 automatic styles and Prefix
        ' "ta", "ta5" comes first. The loop only skips names already taken within the same family.
        Dim Number As Integer = Styles.ChildNodes.Count + 1
        Do While FindStyle(Styles, Family, Prefix & Number) IsNot Nothing
            Number += 1
        Loop
        Style.SetAttribute("name", NsStyle, Prefix & Number)
        Styles.AppendChild(Style)
        Return Style
    End Function

    ''' <summary>
    ''' Child element of properties (e.g. style:text-properties) of a style, made if missing.
    ''' </summary>
    Friend Function StyleProperties(ByVal Style As System.Xml.XmlElement, ByVal Kind As String) As System.Xml.XmlElement
        ' The first matching child is returned. Otherwise an empty one is appended, so a setter
        ' can always call SetAttribute on the result.
        For Each Node As System.Xml.XmlNode In Style.ChildNodes
            If IsElement(Node, NsStyle, Kind) Then Return CType(Node, System.Xml.XmlElement)
        Next
        Return CType(Style.AppendChild(Style.OwnerDocument.CreateElement("style", Kind, NsStyle)), System.Xml.XmlElement)
    End Function

    Friend Function GetStyleProperty(ByVal Style As System.Xml.XmlElement, ByVal Kind As String, ByVal Ns As String, ByVal Name As String) As String
        ' A Nothing style, a missing properties element and a missing attribute all give "", which
        ' Visible reads as shown.
        If Style Is Nothing Then Return ""
        For Each Node As System.Xml.XmlNode In Style.ChildNodes
            If IsElement(Node, NsStyle, Kind) Then Return CType(Node, System.Xml.XmlElement).GetAttribute(Name, Ns)
        Next
        Return ""
    End Function

End Module
