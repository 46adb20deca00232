Imports System.IO
Imports System.Xml.Serialization

''' <summary>
''' Routines for working with serialized xml objects
''' </summary>
Public Module XmlIo

  ''' <summary>
  ''' Deserialises a Serializable Object from file
  ''' </summary>
  ''' <typeparam name="TSerializableType">The type of the serializable type.</typeparam>
  ''' <param name="filename">The filename to import from</param>
  ''' <returns>The object desearisled</returns>
  Public Function DeserialiseObjectFromXml(Of TSerializableType)(ByVal filename As String) As TSerializableType
    ' Opening happens outside the Try, so a missing or unreadable file throws to the caller.
    Using localXMLReader As FileStream = New FileStream(filename, FileMode.Open, FileAccess.Read)
      Try
        Dim serializer As XmlSerializer = New XmlSerializer(GetType(TSerializableType))
        ' Deserialize returns Object, which is converted to TSerializableType. Malformed XML or a
        ' different root element makes XmlSerializer throw InvalidOperationException.
        Return serializer.Deserialize(localXMLReader)
      Finally
        localXMLReader.Close()
      End Try
    End Using
  End Function

End Module
