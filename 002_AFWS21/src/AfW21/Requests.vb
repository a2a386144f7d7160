' Collects requests keyed by the "D" string of each request's Guid and converts the whole set to
' and from a requests XML element, creating each request's class from its topic element.
' Deserialization is all or nothing: any failure clears the collection before rethrowing.
Namespace AfW21
Friend Class Requests : Inherits System.Collections.Generic.Dictionary(Of String, Request)
  'Public Methods
  Public Shadows Sub Add(ByVal rq As Request)
    If rq Is Nothing Then Throw New System.ArgumentNullException("Request")
    If rq.Guid = System.Guid.Empty Then Throw New System.ArgumentOutOfRangeException("Request.Guid")
    ' The base Add throws on a duplicate key, so two requests with the same Guid cannot both be
    ' held.
    MyBase.Add(rq.Guid.ToString("D"), rq)
  End Sub
  Public Sub DeserializeFromXmlElement(ByVal xelMe As System.Xml.XmlElement)
    If xelMe Is Nothing Then Throw New System.ArgumentNullException("XmlElement")
    Reset()
    Dim rq As Request
    Dim sTopic As String
    Dim xel As System.Xml.XmlElement
    Try
      Dim xn As System.Xml.XmlNode
      For Each xn In xelMe.ChildNodes
        ' Text, comments and elements other than request are skipped without error.
        If xn.NodeType <> System.Xml.XmlNodeType.Element Then Continue For
        If xn.Name <> "request" Then Continue For
        xel = xn.SelectSingleNode("topic")
        If xel Is Nothing Then Throw New DeserializationException("request/topic")
        ' The topic is matched after trimming and lowercasing, so " Obnevio Search " selects
        ' the search request.
        sTopic = xel.InnerText.Trim
        sTopic = sTopic.ToLower
        Select Case sTopic
          Case "configuration" : rq = New RequestConfiguration
          Case "obnevio search" : rq = New RequestObnevioSearch
          Case Else : Throw New DeserializationException("Invalid or unsupported topic: " & xel.InnerText)
        End Select
        ' The request reads its own guid and content from this element before it is added, so its
        ' key is the deserialized Guid.
        rq.DeserializeFromXmlElement(xn)
        Add(rq)
      Next
    Catch ex As System.Exception
      Reset()
      Throw
    End Try
  End Sub
  Public Sub Reset()
    Clear()
  End Sub
  Public Function SerializeToXmlElement(ByVal xdc As System.Xml.XmlDocument) As System.Xml.XmlElement
    If xdc Is Nothing Then Throw New System.ArgumentNullException("XmlDocument")
    Dim xelMe As System.Xml.XmlElement = xdc.CreateElement("requests")
    xelMe.SetAttribute("count", Count.ToString)
    Dim rq As Request
    For Each rq In Values
      xelMe.AppendChild(rq.SerializeToXmlElement(xdc))
    Next
    Return xelMe
  End Function

End Class
End Namespace
