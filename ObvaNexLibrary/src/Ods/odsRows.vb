''' <summary>
''' The rows of a sheet. Indexes count from 0, positions from 1; a repeated row counts once per
''' repeat.
''' </summary>
Public Class odsRows

    Private mSheet As odsWorkSheet

    Friend Sub New(ByVal Sheet As odsWorkSheet)
        mSheet = Sheet
    End Sub

    Private ReadOnly Property Doc() As System.Xml.XmlDocument
        Get
            Return mSheet.Document.Content
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            SyncLock mSheet.Document.Lock
                Return CountOf(RowElements(mSheet.Element), RowsRepeated)
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' The row at Index; when Create is set, empty rows are added up to it, else Nothing past the
    ''' last row.
    ''' </summary>
    Friend Function RowAt(ByVal Index As Integer, ByVal Create As Boolean) As odsRow
        If Index < 0 Then Return Nothing
        SyncLock mSheet.Document.Lock
            Dim Elements As List(Of System.Xml.XmlElement) = RowElements(mSheet.Element)
            Dim Element As System.Xml.XmlElement = ElementAt(Elements, RowsRepeated, Index)
            If Element Is Nothing AndAlso Create Then
                Dim Missing As Integer = Index - CountOf(Elements, RowsRepeated)
                If Missing > 0 Then
                    Dim Gap As System.Xml.XmlElement = NewRow(Doc)
                    SetRepeat(Gap, RowsRepeated, Missing)
                    Append(Gap, Elements)
                    Elements.Add(Gap)
                End If
                Element = NewRow(Doc)
                Append(Element, Elements)
            End If
            If Element Is Nothing Then Return Nothing
            Return New odsRow(mSheet, Element)
        End SyncLock
    End Function

    Private Sub Append(ByVal Element As System.Xml.XmlElement, ByVal Elements As List(Of System.Xml.XmlElement))
        If Elements.Count > 0 Then
            Elements(Elements.Count - 1).ParentNode.InsertAfter(Element, Elements(Elements.Count - 1))
        Else
            mSheet.Element.AppendChild(Element)
        End If
    End Sub

    ''' <summary> The row at Index (from 0), or Nothing past the last row. </summary>
    Public Function Row(ByVal Index As Integer) As odsRow
        Return RowAt(Index, False)
    End Function

    ''' <summary> The row at Position (from 1), or Nothing past the last row. </summary>
    Public Function RowPosition(ByVal Position As Integer) As odsRow
        Return RowAt(Position - 1, False)
    End Function

    ''' <summary>
    ''' Inserts rows after After (at the end when Nothing): a copy of each of Rows, else a copy of
    ''' Model, else an empty row. Returns the last row inserted.
    ''' </summary>
    Public Function Add(Optional ByVal After As odsRow = Nothing, Optional ByVal Rows As odsRow() = Nothing, Optional ByVal Model As odsRow = Nothing) As odsRow
        SyncLock mSheet.Document.Lock
            Dim Sources As New List(Of System.Xml.XmlElement)
            If Rows IsNot Nothing Then
                For Each Source As odsRow In Rows
                    Sources.Add(Source.Element)
                Next
            ElseIf Model IsNot Nothing Then
                Sources.Add(Model.Element)
            Else
                Sources.Add(Nothing)
            End If
            Dim Previous As System.Xml.XmlElement = Nothing
            If After IsNot Nothing Then Previous = After.Element
            Dim Elements As List(Of System.Xml.XmlElement) = If(Previous Is Nothing, RowElements(mSheet.Element), Nothing)
            For Each Source As System.Xml.XmlElement In Sources
                Dim Element As System.Xml.XmlElement
                If Source Is Nothing Then
                    Element = NewRow(Doc)
                ElseIf Source.OwnerDocument Is Doc Then
                    Element = CType(Source.CloneNode(True), System.Xml.XmlElement)
                Else
                    Element = CType(Doc.ImportNode(Source, True), System.Xml.XmlElement)
                End If
                If Previous IsNot Nothing Then
                    Previous.ParentNode.InsertAfter(Element, Previous)
                Else
                    Append(Element, Elements)
                End If
                If Previous Is Nothing Then Elements.Add(Element)
                Previous = Element
            Next
            Return New odsRow(mSheet, Previous)
        End SyncLock
    End Function

    ''' <summary> Adds Count empty rows after the last row. </summary>
    Public Sub AddAtEnd(ByVal Count As Integer)
        If Count <= 0 Then Exit Sub
        SyncLock mSheet.Document.Lock
            Dim Element As System.Xml.XmlElement = NewRow(Doc)
            SetRepeat(Element, RowsRepeated, Count)
            Append(Element, RowElements(mSheet.Element))
        End SyncLock
    End Sub

    ''' <summary> Removes Row, or else the row at Index (from 0). </summary>
    Public Sub Remove(Optional ByVal Row As odsRow = Nothing, Optional ByVal Index As Integer = -1)
        SyncLock mSheet.Document.Lock
            If Row Is Nothing Then Row = RowAt(Index, False)
            If Row IsNot Nothing AndAlso Row.Element.ParentNode IsNot Nothing Then Row.Element.ParentNode.RemoveChild(Row.Element)
        End SyncLock
    End Sub

    ''' <summary> Every row of the sheet, a repeated row once. </summary>
    Public Function ToArray() As odsRow()
        SyncLock mSheet.Document.Lock
            Dim Result As New List(Of odsRow)
            For Each Element As System.Xml.XmlElement In RowElements(mSheet.Element)
                Result.Add(New odsRow(mSheet, Element))
            Next
            Return Result.ToArray
        End SyncLock
    End Function

End Class
