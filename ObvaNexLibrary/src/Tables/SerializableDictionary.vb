''' <summary>
''' A dictionary that XmlSerializer can write and read (as item elements holding a key and a value).
''' A value that is IXmlSerializable writes and reads its own element (as CreatePDF_Define.Value_Define),
''' so it is given the writer and reader itself, without a serializer's wrapper.
''' </summary>
<Serializable()> _
Public Class SerializableDictionary(Of TKey, TValue)
    Inherits Dictionary(Of TKey, TValue)
    Implements Xml.Serialization.IXmlSerializable

    Public Sub New()
    End Sub
    ''' <summary>
    ''' The Serializable attribute needs this constructor so that the contents of the base
    ''' Dictionary can be rebuilt from SerializationInfo.
    ''' </summary>
    Protected Sub New(ByVal Info As Runtime.Serialization.SerializationInfo, ByVal Context As Runtime.Serialization.StreamingContext)
        MyBase.New(Info, Context)
    End Sub

    Public Function ToKeysArray() As TKey()
        Return New List(Of TKey)(Keys).ToArray
    End Function
    Public Function ToValuesArray() As TValue()
        Return New List(Of TValue)(Values).ToArray
    End Function

    Private Shared Function ValueWritesItsElement() As Boolean
        ' The test is on the type TValue and not on each value, so every item is handled the same
        ' way. Such a TValue needs a public parameterless constructor, because ReadXml creates it
        ' through Activator.
        Return GetType(Xml.Serialization.IXmlSerializable).IsAssignableFrom(GetType(TValue))
    End Function

    Public Function GetSchema() As Xml.Schema.XmlSchema Implements Xml.Serialization.IXmlSerializable.GetSchema
        Return Nothing
    End Function

    Public Sub ReadXml(ByVal Reader As Xml.XmlReader) Implements Xml.Serialization.IXmlSerializable.ReadXml
        Dim KeySerializer As New Xml.Serialization.XmlSerializer(GetType(TKey))
        Dim ValueSerializer As New Xml.Serialization.XmlSerializer(GetType(TValue))
        ' IsEmptyElement is read before Read moves past the start tag. An empty wrapper has no end
        ' element, so the method returns at once.
        Dim IsEmpty As Boolean = Reader.IsEmptyElement
        Reader.Read()
        If IsEmpty Then Return
        ' Each pass reads one item. The MoveToContent at the end of a pass skips whitespace, so
        ' this test sees either the next item or the wrapper's end.
        While Reader.NodeType <> Xml.XmlNodeType.EndElement
            Reader.ReadStartElement("item")
            Reader.ReadStartElement("key")
            Dim Key As TKey = CType(KeySerializer.Deserialize(Reader), TKey)
            Reader.ReadEndElement()
            Reader.ReadStartElement("value")
            Dim Value As TValue
            If ValueWritesItsElement() Then
                ' The value is given a reader on its own element with no serializer wrapper around
                ' it, the same form WriteXml writes it in.
                Value = CType(Activator.CreateInstance(GetType(TValue)), TValue)
                Reader.MoveToContent()
                CType(Value, Xml.Serialization.IXmlSerializable).ReadXml(Reader)
            Else
                Value = CType(ValueSerializer.Deserialize(Reader), TValue)
            End If
            Reader.ReadEndElement()
            ' A key that appears twice in the XML makes Add throw.
            Add(Key, Value)
            Reader.ReadEndElement()
            Reader.MoveToContent()
        End While
        Reader.ReadEndElement()
    End Sub

    Public Sub WriteXml(ByVal Writer As Xml.XmlWriter) Implements Xml.Serialization.IXmlSerializable.WriteXml
        Dim KeySerializer As New Xml.Serialization.XmlSerializer(GetType(TKey))
        Dim ValueSerializer As New Xml.Serialization.XmlSerializer(GetType(TValue))
        ' Only the item elements are written; the element around them is written by the caller's
        ' serializer, and ReadXml consumes it.
        For Each Key As TKey In Keys
            Writer.WriteStartElement("item")
            Writer.WriteStartElement("key")
            KeySerializer.Serialize(Writer, Key)
            Writer.WriteEndElement()
            Writer.WriteStartElement("value")
            If ValueWritesItsElement() Then
                CType(Item(Key), Xml.Serialization.IXmlSerializable).WriteXml(Writer)
            Else
                ValueSerializer.Serialize(Writer, Item(Key))
            End If
            Writer.WriteEndElement()
            Writer.WriteEndElement()
        Next
    End Sub
End Class
