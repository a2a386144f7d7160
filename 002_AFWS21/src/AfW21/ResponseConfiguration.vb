' Builds a configuration response for a configuration request and converts it to and from a
' response XML element. ProcessRequest checks its arguments, resets, copies the request Guid and
' stores the XmlDocument that the configuration builder produces over the open connection; a
' failure is recorded in Status instead of being thrown. SerializeToXmlElement writes guid, topic,
' status and, when there is a document with a root, a copy of that root under content, which
' DeserializeFromXmlElement imports back into a new XmlDocument.
Namespace AfW21
Partial Friend Class ResponseConfiguration : Implements Response

  'Private Members
  Private m_gd As System.Guid
  Private m_sta As Status
  ''' <summary>
  ''' Nothing until ProcessRequest or DeserializeFromXmlElement fills it; content is serialized only
  ''' when it is filled.
  ''' </summary>
  Private m_xdc As System.Xml.XmlDocument

  'Constructors
  Public Sub New()
    Reset()
  End Sub

  'Properties - Public
#Region "Properties - Public"
  Public ReadOnly Property Guid() As System.Guid Implements Response.Guid
    Get
      Return m_gd
    End Get
  End Property
#End Region

  'Public Methods
  ''' <summary>
  ''' Reads back what SerializeToXmlElement writes: guid and status are required, and the content's
  ''' element becomes the XmlDocument. On any failure the response is left reset.
  ''' </summary>
  Public Sub DeserializeFromXmlElement(ByVal xelMe As System.Xml.XmlElement) Implements Response.DeserializeFromXmlElement
    If xelMe Is Nothing Then Throw New System.ArgumentNullException("XmlElement")
    Reset()
    Try
      Dim xel As System.Xml.XmlElement = xelMe.SelectSingleNode("guid")
      If xel Is Nothing Then Throw New DeserializationException("response/guid")
      m_gd = New System.Guid(xel.InnerText)
      xel = xelMe.SelectSingleNode("status")
      If xel Is Nothing Then Throw New DeserializationException("response/status")
      m_sta.DeserializeFromXmlElement(xel)
      ' Only the first element under content is taken, and a missing or empty content leaves no
      ' document without being an error.
      xel = xelMe.SelectSingleNode("content/*")
      If xel IsNot Nothing Then
        m_xdc = New System.Xml.XmlDocument
        ' ImportNode with deep set to True copies the node and its subtree into the new document,
        ' because a node can only be appended to the document that owns it.
        m_xdc.AppendChild(m_xdc.ImportNode(xel, True))
      End If
    Catch ex As Exception
      Reset()
      Throw
    End Try
  End Sub
  Public Sub ProcessRequest(ByVal rq As Request, ByVal cxn As AFWS21.Lfi.Connection) Implements Response.ProcessRequest
    If rq Is Nothing Then Throw New System.ArgumentNullException("Request")
    ' The checks come before Reset, so an invalid call throws and leaves any earlier result in
    ' place.
    If Not TypeOf rq Is RequestConfiguration Then Throw New System.ArgumentException("Invalid request type.")
    If cxn Is Nothing Then Throw New System.ArgumentNullException("Connection")
    If Not cxn.IsOpen Then Throw New System.InvalidOperationException(ERM_CXN_CLOSED)
    Reset()
    Try
      ' Copied before the build, so an error response still carries the request's Guid.
      m_gd = rq.Guid
      Dim cb As New AFWS21.Affinity.ConfigurationBuilder20
      m_xdc = cb.Build(cxn)
    Catch ex As Exception
      m_xdc = Nothing
      m_sta.Code = Status.StatusCodeEnum.Error
      m_sta.Error.SetException(ex)
    End Try
  End Sub
  Public Sub Reset() Implements Response.Reset
    m_gd = Nothing
    ' After the first call the same Status object is kept and reset, so a reference taken from
    ' Status stays attached to this response.
    If m_sta Is Nothing Then m_sta = New Status Else m_sta.Reset()
    m_xdc = Nothing
  End Sub
  Public Function SerializeToXmlElement(ByVal xdc As System.Xml.XmlDocument) As System.Xml.XmlElement Implements Response.SerializeToXmlElement
    If xdc Is Nothing Then Throw New System.ArgumentNullException("XmlDocument")
    Dim xelMe, xel As System.Xml.XmlElement
    xelMe = xdc.CreateElement("response")
    xel = xelMe.AppendChild(xdc.CreateElement("guid"))
    xel.AppendChild(xdc.CreateTextNode(m_gd.ToString("D")))
    xel = xelMe.AppendChild(xdc.CreateElement("topic"))
    xel.AppendChild(xdc.CreateTextNode(TopicAsString))
    xelMe.AppendChild(m_sta.SerializeToXmlElement(xdc))
    If m_xdc IsNot Nothing AndAlso m_xdc.DocumentElement IsNot Nothing Then
      xel = xelMe.AppendChild(xdc.CreateElement("content"))
      xel.AppendChild(xdc.ImportNode(m_xdc.DocumentElement, True))
    End If
    Return xelMe
  End Function
  Public ReadOnly Property Status() As Status Implements Response.Status
    Get
      Return m_sta
    End Get
  End Property
  Public ReadOnly Property Topic() As TopicsEnum Implements Response.Topic
    Get
      Return TopicsEnum.Configuration
    End Get
  End Property
  Public ReadOnly Property TopicAsString() As String Implements Response.TopicAsString
    Get
      Return "Configuration"
    End Get
  End Property
  Public ReadOnly Property [XmlDocument]() As System.Xml.XmlDocument
    Get
      Return m_xdc
    End Get
  End Property

End Class
End Namespace
