''' <summary>
''' The sheets of a spreadsheet document, in their order, and the document's named cells.
''' </summary>
Public Class odsWorkSheets

    Private mDocument As odsDocument

    Friend Sub New(ByVal Document As odsDocument)
        mDocument = Document
    End Sub

    Friend ReadOnly Property Spreadsheet() As System.Xml.XmlElement
        Get
            Return CType(mDocument.Content.SelectSingleNode("/*[local-name()='document-content']/*[local-name()='body']/*[local-name()='spreadsheet']"), System.Xml.XmlElement)
        End Get
    End Property

    Friend Function Tables() As List(Of System.Xml.XmlElement)
        Dim Result As New List(Of System.Xml.XmlElement)
        For Each Node As System.Xml.XmlNode In Spreadsheet.ChildNodes
            If IsElement(Node, NsTable, "table") Then Result.Add(CType(Node, System.Xml.XmlElement))
        Next
        Return Result
    End Function

    Public ReadOnly Property Count() As Integer
        Get
            Return Tables.Count
        End Get
    End Property

    ''' <summary> The sheet at Index (from 0), or Nothing. </summary>
    Public Function WorkSheet(ByVal Index As Integer) As odsWorkSheet
        Dim List As List(Of System.Xml.XmlElement) = Tables()
        If Index < 0 OrElse Index >= List.Count Then Return Nothing
        Return New odsWorkSheet(mDocument, List(Index))
    End Function

    ''' <summary> The sheet named Name, or Nothing. </summary>
    Public Function WorkSheet(ByVal Name As String) As odsWorkSheet
        For Each Table As System.Xml.XmlElement In Tables()
            If Table.GetAttribute("name", NsTable) = Name Then Return New odsWorkSheet(mDocument, Table)
        Next
        Return Nothing
    End Function

    Public Function Contains(ByVal Name As String) As Boolean
        Return WorkSheet(Name) IsNot Nothing
    End Function

    ''' <summary>
    ''' Adds the sheet Name: a copy of Model when given, else an empty sheet. It goes after After,
    ''' else before Before, else after the last sheet.
    ''' </summary>
    Public Function Add(ByVal Name As String, Optional ByVal After As odsWorkSheet = Nothing, Optional ByVal Before As odsWorkSheet = Nothing, Optional ByVal Model As odsWorkSheet = Nothing) As odsWorkSheet
        SyncLock mDocument.Lock
            Dim Table As System.Xml.XmlElement
            If Model IsNot Nothing Then
                Table = CType(Model.Element.CloneNode(True), System.Xml.XmlElement)
                ' Names local to the model sheet stay with the model.
                For Each Node As System.Xml.XmlNode In Children(Table)
                    If IsElement(Node, NsTable, "named-expressions") Then Table.RemoveChild(Node)
                Next
            Else
                Table = mDocument.Content.CreateElement("table", "table", NsTable)
                Table.AppendChild(mDocument.Content.CreateElement("table", "table-column", NsTable))
                Table.AppendChild(NewRow(mDocument.Content))
            End If
            Table.SetAttribute("name", NsTable, Name)
            Dim List As List(Of System.Xml.XmlElement) = Tables()
            If After IsNot Nothing Then
                Spreadsheet.InsertAfter(Table, After.Element)
            ElseIf Before IsNot Nothing Then
                Spreadsheet.InsertBefore(Table, Before.Element)
            ElseIf List.Count > 0 Then
                Spreadsheet.InsertAfter(Table, List(List.Count - 1))
            Else
                Spreadsheet.PrependChild(Table)
            End If
            Return New odsWorkSheet(mDocument, Table)
        End SyncLock
    End Function

    ''' <summary>
    ''' The named cells of the document, or Nothing when it names none (not a template).
    ''' </summary>
    Public ReadOnly Property NamedCellules() As odsNamedCellules
        Get
            Dim Result As New odsNamedCellules(mDocument)
            If Result.Keys.Length = 0 Then Return Nothing
            Return Result
        End Get
    End Property

End Class
