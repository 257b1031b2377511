''' <summary>
''' One row (table:table-row) of a sheet.
''' </summary>
Public Class odsRow
    Implements IDisposable

    Friend Sheet As odsWorkSheet
    Friend Element As System.Xml.XmlElement

    Friend Sub New(ByVal Sheet As odsWorkSheet, ByVal Element As System.Xml.XmlElement)
        Me.Sheet = Sheet
        Me.Element = Element
    End Sub

    Public ReadOnly Property Cellules() As odsCellules
        Get
            Return New odsCellules(Me)
        End Get
    End Property

    ''' <summary> Index of this row in its sheet, from 0 (-1 once removed). </summary>
    Public Function GetIndex() As Integer
        SyncLock Sheet.Document.Lock
            Return IndexOfElement(RowElements(Sheet.Element), RowsRepeated, Element)
        End SyncLock
    End Function

    ''' <summary> Position of this row in its sheet, from 1. </summary>
    Public Function GetPosition() As Integer
        Return GetIndex() + 1
    End Function

    ''' <summary> The row Delta rows below this one, or Nothing past the last row. </summary>
    Public Function GetRow(ByVal Delta As Integer) As odsRow
        Return Sheet.Rows.Row(GetIndex() + Delta)
    End Function

    ''' <summary>
    ''' Whether a page break follows this row (fo:break-after of its row style).
    ''' </summary>
    Public Property PageBreakAfter() As Boolean
        Get
            Dim Style As System.Xml.XmlElement = FindStyle(AutomaticStyles(Sheet.Document.Content), "table-row", Element.GetAttribute("style-name", NsTable))
            Return GetStyleProperty(Style, "table-row-properties", NsFo, "break-after") = "page"
        End Get
        Set(ByVal value As Boolean)
            SyncLock Sheet.Document.Lock
                Dim Style As System.Xml.XmlElement = NewAutomaticStyle(Sheet.Document.Content, "table-row", "ro", Element.GetAttribute("style-name", NsTable))
                StyleProperties(Style, "table-row-properties").SetAttribute("break-after", NsFo, If(value, "page", "auto"))
                Element.SetAttribute("style-name", NsTable, Style.GetAttribute("name", NsStyle))
            End SyncLock
        End Set
    End Property

    ''' <summary> Removes this row from its sheet. </summary>
    Public Sub Remove()
        Sheet.Rows.Remove(Me)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        GC.SuppressFinalize(Me)
    End Sub

End Class
