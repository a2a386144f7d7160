' Contracts shared by the topic-specific requests and responses: each one reads itself from and
' writes itself to an XmlElement and exposes a Guid and a topic, and a response fills itself by
' processing a request over an Lfi.Connection and reports a Status.
Imports System.Xml

Namespace AfW21
Friend Interface Request
    Sub DeserializeFromXmlElement(ByVal xelMe As XmlElement)
    ReadOnly Property Guid() As Guid
    Sub Reset()
    Function SerializeToXmlElement(ByVal xdc As XmlDocument) As XmlElement
    ReadOnly Property Topic() As AfW21.TopicsEnum
    ReadOnly Property TopicAsString() As String
End Interface
Friend Interface Response
    Sub DeserializeFromXmlElement(ByVal xelMe As XmlElement)
    ReadOnly Property Guid() As Guid
    Sub ProcessRequest(ByVal rq As Request, ByVal cxn As Lfi.Connection)
    Sub Reset()
    Function SerializeToXmlElement(ByVal xdc As XmlDocument) As XmlElement
    ReadOnly Property Status() As Status
    ReadOnly Property Topic() As AfW21.TopicsEnum
    ReadOnly Property TopicAsString() As String
End Interface
End Namespace
