Imports System.Xml
Imports System.Xml.Serialization

''' <summary>
''' A Dictionary that fills itself from XML: one item element per entry, holding a key element and
''' a value element, each with the XmlSerializer form of the key or value.
''' </summary>
Public Class SerializableDictionary(Of TKey, TValue)
    Inherits Dictionary(Of TKey, TValue)

    Public Sub ReadXml(reader As XmlReader)
        Dim keySerializer As New XmlSerializer(GetType(TKey))
        Dim valueSerializer As New XmlSerializer(GetType(TValue))

        reader.MoveToContent()
        Dim isEmpty As Boolean = reader.IsEmptyElement
        reader.Read()
        If isEmpty Then Return

        reader.MoveToContent()
        While reader.NodeType <> XmlNodeType.EndElement AndAlso Not reader.EOF
            reader.ReadStartElement("item")
            reader.ReadStartElement("key")
            Dim key = DirectCast(keySerializer.Deserialize(reader), TKey)
            reader.ReadEndElement()
            reader.ReadStartElement("value")
            Dim value = DirectCast(valueSerializer.Deserialize(reader), TValue)
            reader.ReadEndElement()
            Me.Add(key, value)
            reader.ReadEndElement()
            reader.MoveToContent()
        End While
        reader.ReadEndElement()
    End Sub

End Class
