Imports System.Xml
Imports System.IO
Imports System.Xml.Serialization

Namespace Util

  ''' <summary>
  ''' Converts objects to and from XmlElement through XmlSerializer.
  ''' </summary>
  Public Class SimpleXmlSerializer

    Public Shared Function Serialize(Of EType)(ByVal value As EType) As XmlElement

      Dim stream As New MemoryStream()
      Dim serializer As New XmlSerializer(GetType(EType))
      serializer.Serialize(stream, value)
      ' The stream is rewound so Load reads from the start of the serialized output.
      stream.Position = 0
      Dim doc As New XmlDocument()
      doc.Load(stream)
      ' The element belongs to a new XmlDocument; inserting it into another document requires
      ' ImportNode.
      Return doc.DocumentElement

    End Function

    Public Shared Function Deserialize(Of EType)(ByVal data As XmlElement) As EType

      ' Deserialization reads starting from the given element.
      Dim reader As New XmlNodeReader(data)
      Dim deserializer As New XmlSerializer(GetType(EType))
      Return CType(deserializer.Deserialize(reader), EType)

    End Function
  End Class

End Namespace
