' Represents a configuration request that carries only an identifier. It writes a request element
' with guid and topic children but reads back only the guid. Reset gives a new random guid, so a
' new instance or a failed read never keeps a stale identifier.
Namespace AfW21
''' <summary>
''' The Configuration request: a guid and the topic, with no content. Responses answers it with
''' the configuration document that ConfigurationBuilder20 builds.
''' </summary>
Partial Friend Class RequestConfiguration : Implements Request

  'Private Members
  Private m_gd As System.Guid

  'Constructors
  Public Sub New()
    Reset()
  End Sub

  'Properties - Public
  Public ReadOnly Property Guid() As System.Guid Implements Request.Guid
    Get
      Return m_gd
    End Get
  End Property

  'Public Methods
  Public Sub DeserializeFromXmlElement(ByVal xelMe As System.Xml.XmlElement) Implements Request.DeserializeFromXmlElement
    If xelMe Is Nothing Then Throw New System.ArgumentNullException("XmlElement")
    Reset()
    Try
      ' The relative path matches only a direct child element named guid.
      Dim xel As System.Xml.XmlElement = xelMe.SelectSingleNode("guid")
      If xel Is Nothing Then Throw New DeserializationException("request/guid")
      ' A malformed guid string throws here; the catch resets the identifier and rethrows.
      m_gd = New System.Guid(xel.InnerText)
    Catch ex As System.Exception
      Reset()
      Throw
    End Try
  End Sub
  Public Sub Reset() Implements Request.Reset
    m_gd = System.Guid.NewGuid
  End Sub
  Public Function SerializeToXmlElement(ByVal xdc As System.Xml.XmlDocument) As System.Xml.XmlElement Implements Request.SerializeToXmlElement
    If xdc Is Nothing Then Throw New System.ArgumentNullException("XmlDocument")
    Dim xelMe, xel As System.Xml.XmlElement
    xelMe = xdc.CreateElement("request")
    xel = xelMe.AppendChild(xdc.CreateElement("guid"))
    ' The "D" format gives hyphenated hex digits, which the Guid constructor parses back on
    ' deserialization.
    xel.AppendChild(xdc.CreateTextNode(m_gd.ToString("D")))
    xel = xelMe.AppendChild(xdc.CreateElement("topic"))
    ' The topic text is fixed, so it is written but never read back.
    xel.AppendChild(xdc.CreateTextNode(TopicAsString))
    Return xelMe
  End Function
  Public ReadOnly Property Topic() As TopicsEnum Implements Request.Topic
    Get
      Return TopicsEnum.Configuration
    End Get
  End Property
  Public ReadOnly Property TopicAsString() As String Implements Request.TopicAsString
    Get
      Return "Configuration"
    End Get
  End Property

End Class
End Namespace
