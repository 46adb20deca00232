' Holds a Boolean that XML serialization writes as the text "1" or "0" and reads back only from
' those two strings, through IXmlSerializable. A default-constructed instance holds False.
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Xml.Schema

Public Class MsProjectBoolean
    Implements IXmlSerializable
    Public Const TRUE_XML_VALUE As String = "1"
    Public Const FALSE_XML_VALUE As String = "0"

    Private _Value As Boolean

    Public Sub New(ByVal initialValue As Boolean)
        MyClass.New()

        Value = initialValue
    End Sub
    Public Sub New()
    End Sub

    Public Property Value As Boolean
        Get
            Return _Value
        End Get
        Set(value As Boolean)
            _Value = value
        End Set
    End Property

    Public Sub ReadXml(reader As System.Xml.XmlReader) Implements System.Xml.Serialization.IXmlSerializable.ReadXml
        ' Reads the element's text, consuming its tags so the reader ends past this element.
        Dim xmlValue As String = reader.ReadElementContentAsString()

        ' The match is exact: "true", "false" or " 1" with spaces all fall to Case Else and throw.
        Select Case xmlValue
            Case TRUE_XML_VALUE
                Me.Value = True
            Case FALSE_XML_VALUE
                Me.Value = False
            Case Else
                Throw New NotImplementedException("Value " & xmlValue & " not implemented.")
        End Select
    End Sub

    Public Sub WriteXml(writer As System.Xml.XmlWriter) Implements System.Xml.Serialization.IXmlSerializable.WriteXml
        ' Writes only the text; the enclosing element is written by the serializer around this
        ' call.
        writer.WriteString(If(Me.Value, TRUE_XML_VALUE, FALSE_XML_VALUE))
    End Sub

    Public Function GetSchema() As System.Xml.Schema.XmlSchema Implements System.Xml.Serialization.IXmlSerializable.GetSchema
        Return Nothing
    End Function
End Class
