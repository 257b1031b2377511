''' <summary>
''' One sheet (table:table) of a spreadsheet document.
''' </summary>
Public Class odsWorkSheet
    Implements IDisposable

    Friend Document As odsDocument
    Friend Element As System.Xml.XmlElement

    Friend Sub New(ByVal Document As odsDocument, ByVal Element As System.Xml.XmlElement)
        Me.Document = Document
        Me.Element = Element
    End Sub

    ''' <summary>
    ''' Name of the sheet. Renaming it moves the named cells that point into it.
    ''' </summary>
    Public Property Name() As String
        Get
            Return Element.GetAttribute("name", NsTable)
        End Get
        Set(ByVal value As String)
            SyncLock Document.Lock
                Dim Previous As String = Name
                Element.SetAttribute("name", NsTable, value)
                For Each Range As System.Xml.XmlElement In odsNamedCellules.Ranges(Document)
                    For Each Attribute As String In New String() {"cell-range-address", "base-cell-address"}
                        Dim Address As String = Range.GetAttribute(Attribute, NsTable)
                        If Address.Length = 0 Then Continue For
                        Address = Address.Replace("$'" & Previous.Replace("'", "''") & "'.", "$" & odsAddress.QuoteSheet(value) & ".").Replace("$" & Previous & ".", "$" & odsAddress.QuoteSheet(value) & ".")
                        Range.SetAttribute(Attribute, NsTable, Address)
                    Next
                Next
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Whether the sheet is shown (table:display of its table style).
    ''' </summary>
    Public Property Visible() As Boolean
        Get
            Dim Style As System.Xml.XmlElement = FindStyle(AutomaticStyles(Document.Content), "table", Element.GetAttribute("style-name", NsTable))
            Return GetStyleProperty(Style, "table-properties", NsTable, "display") <> "false"
        End Get
        Set(ByVal value As Boolean)
            SyncLock Document.Lock
                Dim Style As System.Xml.XmlElement = NewAutomaticStyle(Document.Content, "table", "ta", Element.GetAttribute("style-name", NsTable))
                If Not Style.HasAttribute("master-page-name", NsStyle) Then Style.SetAttribute("master-page-name", NsStyle, "Default")
                StyleProperties(Style, "table-properties").SetAttribute("display", NsTable, If(value, "true", "false"))
                Element.SetAttribute("style-name", NsTable, Style.GetAttribute("name", NsStyle))
            End SyncLock
        End Set
    End Property

    Public ReadOnly Property Rows() As odsRows
        Get
            Return New odsRows(Me)
        End Get
    End Property

    ''' <summary>
    ''' The cell at row Row and column Column, both counted from 1 (A1 is 1, 1); the sheet grows to
    ''' hold it.
    ''' </summary>
    Public Function Cellule(ByVal Row As Integer, ByVal Column As Integer) As odsCellule
        If Row < 1 Then Throw New ArgumentOutOfRangeException("Row")
        If Column < 1 Then Throw New ArgumentOutOfRangeException("Column")
        SyncLock Document.Lock
            Return Rows.RowAt(Row - 1, True).Cellules.Cellule(Column - 1)
        End SyncLock
    End Function

    ''' <summary> Removes this sheet from its document. </summary>
    Public Sub Remove()
        SyncLock Document.Lock
            If Element.ParentNode IsNot Nothing Then Element.ParentNode.RemoveChild(Element)
        End SyncLock
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        GC.SuppressFinalize(Me)
    End Sub

End Class
