''' <summary>
''' Adds XML serialization to a generic dictionary. WriteXml writes each entry as an item element
''' holding a key element and a value element, each filled by an XmlSerializer created for TKey or
''' TValue. ReadXml reads that same layout back in the same order and adds each pair with Add, so a
''' duplicate key in the input throws. It loops until the reader sits on an end element, using
''' MoveToContent after each item to skip whitespace. GetSchema returns Nothing, so no schema is
''' supplied.
''' </summary>
<System.Xml.Serialization.XmlRoot("dictionary")>
Public Class SerializableDictionary(Of TKey, TValue)
    Inherits Dictionary(Of TKey, TValue)
    Implements System.Xml.Serialization.IXmlSerializable

#Region "IXmlSerializable Members"
    Public Function GetSchema() As System.Xml.Schema.XmlSchema Implements System.Xml.Serialization.IXmlSerializable.GetSchema
        Return Nothing
    End Function

    Public Sub ReadXml(ByVal reader As System.Xml.XmlReader) Implements System.Xml.Serialization.IXmlSerializable.ReadXml
        Dim keySerializer As New System.Xml.Serialization.XmlSerializer(GetType(TKey))
        Dim valueSerializer As New System.Xml.Serialization.XmlSerializer(GetType(TValue))

        While reader.NodeType <> System.Xml.XmlNodeType.EndElement
            reader.ReadStartElement("item")

            reader.ReadStartElement("key")
            Dim key As TKey = CType(keySerializer.Deserialize(reader), TKey)
            reader.ReadEndElement()

            reader.ReadStartElement("value")
            Dim value As TValue = CType(valueSerializer.Deserialize(reader), TValue)
            reader.ReadEndElement()

            Me.Add(key, value)

            reader.ReadEndElement()
            reader.MoveToContent()
        End While

    End Sub

    Public Sub WriteXml(ByVal writer As System.Xml.XmlWriter) Implements System.Xml.Serialization.IXmlSerializable.WriteXml
        Dim keySerializer As New System.Xml.Serialization.XmlSerializer(GetType(TKey))
        Dim valueSerializer As New System.Xml.Serialization.XmlSerializer(GetType(TValue))

        For Each key As TKey In Me.Keys
            writer.WriteStartElement("item")

            writer.WriteStartElement("key")
            keySerializer.Serialize(writer, key)
            writer.WriteEndElement()

            writer.WriteStartElement("value")
            Dim value As TValue = Me.Item(key)
            valueSerializer.Serialize(writer, value)
            writer.WriteEndElement()

            writer.WriteEndElement()
        Next
    End Sub
#End Region

End Class
