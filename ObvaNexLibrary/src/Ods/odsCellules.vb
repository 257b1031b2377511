''' <summary>
''' The cells of a row. Indexes count from 0, positions from 1; a repeated cell counts once per
''' repeat.
''' </summary>
Public Class odsCellules

    Private mRow As odsRow

    Friend Sub New(ByVal Row As odsRow)
        mRow = Row
    End Sub

    ''' <summary>
    ''' Repeats count here: a row of one plain cell and one cell repeated 3 times has Count 4.
    ''' </summary>
    Public ReadOnly Property Count() As Integer
        Get
            SyncLock mRow.Sheet.Document.Lock
                Return CountOf(CellElements(mRow.Element), ColumnsRepeated)
            End SyncLock
        End Get
    End Property

    ''' <summary> The cell at Index (from 0); empty cells are added up to it. </summary>
    Public Function Cellule(ByVal Index As Integer) As odsCellule
        ' Checked before taking the lock, so a negative index throws without touching the
        ' document.
        If Index < 0 Then Throw New ArgumentOutOfRangeException("Index")
        SyncLock mRow.Sheet.Document.Lock
            Dim Elements As List(Of System.Xml.XmlElement) = CellElements(mRow.Element)
            Dim Element As System.Xml.XmlElement = ElementAt(Elements, ColumnsRepeated, Index)
            If Element Is Nothing Then
                Dim Doc As System.Xml.XmlDocument = mRow.Element.OwnerDocument
                ' Example: the row holds 3 cells and Index is 5, so Missing is 2. One empty cell
                ' repeated twice fills indexes 3 and 4, and the new cell becomes index 5.
                Dim Missing As Integer = Index - CountOf(Elements, ColumnsRepeated)
                If Missing > 0 Then
                    Dim Gap As System.Xml.XmlElement = Doc.CreateElement("table", "table-cell", NsTable)
                    SetRepeat(Gap, ColumnsRepeated, Missing)
                    InsertAfterLast(Gap, Elements)
                    ' Added to the list so the next insert lands after the gap rather than before
                    ' it.
                    Elements.Add(Gap)
                End If
                Element = Doc.CreateElement("table", "table-cell", NsTable)
                InsertAfterLast(Element, Elements)
            End If
            Return New odsCellule(mRow.Sheet.Document, Element)
        End SyncLock
    End Function

    ''' <summary>
    ''' With no cell yet, the element is appended to the row; otherwise it goes right after the last
    ''' cell.
    ''' </summary>
    Private Sub InsertAfterLast(ByVal Element As System.Xml.XmlElement, ByVal Elements As List(Of System.Xml.XmlElement))
        If Elements.Count > 0 Then
            mRow.Element.InsertAfter(Element, Elements(Elements.Count - 1))
        Else
            mRow.Element.AppendChild(Element)
        End If
    End Sub

    ''' <summary> The cell at Position (from 1). </summary>
    Public Function CellulePosition(ByVal Position As Integer) As odsCellule
        ' A Position of 0 or less becomes a negative index, and Cellule throws.
        Return Cellule(Position - 1)
    End Function

End Class
