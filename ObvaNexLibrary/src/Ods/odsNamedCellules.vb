''' <summary>
''' The named cells and ranges of a spreadsheet document (table:named-range), read and changed in
''' the document itself.
''' </summary>
Public Class odsNamedCellules
    Implements IDisposable

    Private mDocument As odsDocument

    Friend Sub New(ByVal Document As odsDocument)
        mDocument = Document
    End Sub

    ''' <summary> Every named range of the document, those of the whole document and those of a sheet. </summary>
    Friend Shared Function Ranges(ByVal Document As odsDocument) As List(Of System.Xml.XmlElement)
        Dim Result As New List(Of System.Xml.XmlElement)
        For Each Node As System.Xml.XmlNode In Document.Content.SelectNodes("//*[local-name()='named-expressions']/*[local-name()='named-range']")
            Result.Add(CType(Node, System.Xml.XmlElement))
        Next
        Return Result
    End Function

    Private Function Find(ByVal Name As String) As System.Xml.XmlElement
        SyncLock mDocument.Lock
            For Each Range As System.Xml.XmlElement In Ranges(mDocument)
                If Range.GetAttribute("name", NsTable) = Name Then Return Range
            Next
            Return Nothing
        End SyncLock
    End Function

    ''' <summary> The names, in the document's order. </summary>
    Public ReadOnly Property Keys() As String()
        Get
            SyncLock mDocument.Lock
                Dim Result As New List(Of String)
                For Each Range As System.Xml.XmlElement In Ranges(mDocument)
                    Result.Add(Range.GetAttribute("name", NsTable))
                Next
                Return Result.ToArray
            End SyncLock
        End Get
    End Property

    ''' <summary> Index of the name in Keys, or -1. </summary>
    Public Function IndexOf(ByVal Name As String) As Integer
        Return Array.IndexOf(Keys, Name)
    End Function

    Public Function Contains(ByVal Name As String) As Boolean
        Return Find(Name) IsNot Nothing
    End Function

    ''' <summary> The place the name points to, or Nothing when the document has no such name. </summary>
    Public Function NamedCellule(ByVal Name As String) As odsAddress
        Dim Range As System.Xml.XmlElement = Find(Name)
        If Range Is Nothing Then Return Nothing
        Return New odsAddress(Range)
    End Function

    Public Sub Remove(ByVal Name As String)
        SyncLock mDocument.Lock
            Dim Range As System.Xml.XmlElement = Find(Name)
            If Range IsNot Nothing Then Range.ParentNode.RemoveChild(Range)
        End SyncLock
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        GC.SuppressFinalize(Me)
    End Sub

End Class
