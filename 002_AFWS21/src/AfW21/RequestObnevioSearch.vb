' Holds the parameters of a search request and converts them to and from a request XML element.
' Callers fill the properties, and the setters enforce the rules: page index at least 1, page size
' 1 to 500 or the default, a known target client, a non-negative database id and trimmed client
' strings. DeserializeFromXmlElement passes element text through those same setters, so values
' read from XML obey the same rules. Reset sets the defaults and gives each new or reset request a
' fresh Guid, which SerializeToXmlElement writes along with the fixed topic and the content
' elements.
Namespace AfW21
Partial Friend Class RequestObnevioSearch : Implements Request
  ''' <summary>
  ''' Used when a page size outside 1 to PageSizeMaximum is assigned, and by Reset in both the
  ''' request and the response.
  ''' </summary>
  Public Const PageSizeDefault As Integer = 50
  Public Const PageSizeMaximum As Integer = 500

  'Private Members
  Private m_gd As System.Guid
  ''' <summary>
  ''' 1-based page number; the response takes the page's first row as (PageIndex - 1) * PageSize +
  ''' 1.
  ''' </summary>
  Private m_nPageIndex As Integer
  Private m_nPageSize As Integer
  Private m_sQuery As String
  Private m_nTargetClient As TargetClientEnum
  Private m_sWebClientProfile As String
  Private m_sWebClientUrl As String
  Private m_nWebLinkDatabaseId As Integer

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
  Public Property PageIndex() As Integer
    Get
      Return m_nPageIndex
    End Get
    Set(ByVal value As Integer)
      ' Values below 1 are raised to 1 instead of being rejected, so 0 or -5 become page 1; there
      ' is no upper bound.
      If value < 1 Then
        m_nPageIndex = 1
      Else
        m_nPageIndex = value
      End If
    End Set
  End Property
  Public Property PageSize() As Integer
    Get
      Return m_nPageSize
    End Get
    Set(ByVal value As Integer)
      ' A value in 1 to 500 is kept, and anything else, including 0, negatives and 501, silently
      ' becomes 50 instead of throwing.
      Select Case value
        Case 1 To PageSizeMaximum : m_nPageSize = value
        Case Else : m_nPageSize = PageSizeDefault
      End Select
    End Set
  End Property
  Public Property Query() As String
    Get
      Return m_sQuery
    End Get
    Set(ByVal value As String)
      m_sQuery = value
    End Set
  End Property

  'Public Methods
  ''' <summary>
  ''' Reads back what SerializeToXmlElement writes, through the property setters and their rules.
  ''' guid and content are required; on any failure the request is left reset.
  ''' </summary>
  Public Sub DeserializeFromXmlElement(ByVal xelMe As System.Xml.XmlElement) Implements Request.DeserializeFromXmlElement
    If xelMe Is Nothing Then Throw New System.ArgumentNullException("XmlElement")
    Reset()
    Try
      Dim xel As System.Xml.XmlElement = xelMe.SelectSingleNode("guid")
      If xel Is Nothing Then Throw New DeserializationException("request/guid")
      ' Unlike the content values, the Guid is assigned directly, and text that is not a valid
      ' Guid makes the constructor throw.
      m_gd = New System.Guid(xel.InnerText)
      xelMe = xelMe.SelectSingleNode("content")
      If xelMe Is Nothing Then Throw New DeserializationException("request/content")
      Dim xn As System.Xml.XmlNode
      ' Child order does not matter, unknown element names are skipped, and a repeated element
      ' overwrites the earlier value. Non-numeric text for the numeric elements makes CInt throw,
      ' and an unknown target_client makes the setter throw; either way the catch resets.
      For Each xn In xelMe.ChildNodes
        Select Case xn.Name
          Case "query" : Query = xn.InnerText
          Case "target_client" : TargetClientAsString = xn.InnerText
          Case "web_client_profile" : WebClientProfile = xn.InnerText
          Case "web_client_url" : WebClientUrl = xn.InnerText
          Case "weblink_database_id" : WebLinkDatabaseId = CInt(xn.InnerText)
          Case "page_index" : PageIndex = CInt(xn.InnerText)
          Case "page_size" : PageSize = CInt(xn.InnerText)
        End Select
      Next
    Catch ex As System.Exception
      Reset()
      Throw
    End Try
  End Sub
  Public Sub Reset() Implements Request.Reset
    ' Each call draws a new Guid, so the Guid from a failed deserialization or an earlier use is
    ' not kept.
    m_gd = System.Guid.NewGuid
    m_nPageIndex = 1
    m_nPageSize = PageSizeDefault
    m_sQuery = Nothing
    m_nTargetClient = TargetClientEnum.WebLink
    m_sWebClientProfile = Nothing
    m_sWebClientUrl = Nothing
    m_nWebLinkDatabaseId = 0
  End Sub
  Public Function SerializeToXmlElement(ByVal xdc As System.Xml.XmlDocument) As System.Xml.XmlElement Implements Request.SerializeToXmlElement
    If xdc Is Nothing Then Throw New System.ArgumentNullException("XmlDocument")
    Dim xelMe, xel As System.Xml.XmlElement
    xelMe = xdc.CreateElement("request")
    xel = xelMe.AppendChild(xdc.CreateElement("guid"))
    xel.AppendChild(xdc.CreateTextNode(m_gd.ToString("D")))
    ' The topic is written here but not read back by DeserializeFromXmlElement; Requests reads it
    ' to choose which class to build.
    xel = xelMe.AppendChild(xdc.CreateElement("topic"))
    xel.AppendChild(xdc.CreateTextNode(TopicAsString))
    ' From here xelMe points at content, so the following children go under it, and the request
    ' element is returned as content's parent.
    xelMe = xelMe.AppendChild(xdc.CreateElement("content"))
    xel = xelMe.AppendChild(xdc.CreateElement("query"))
    xel.AppendChild(xdc.CreateTextNode(m_sQuery))
    xel = xelMe.AppendChild(xdc.CreateElement("target_client"))
    xel.AppendChild(xdc.CreateTextNode(TargetClientAsString))
    xel = xelMe.AppendChild(xdc.CreateElement("web_client_profile"))
    xel.AppendChild(xdc.CreateTextNode(m_sWebClientProfile))
    xel = xelMe.AppendChild(xdc.CreateElement("web_client_url"))
    xel.AppendChild(xdc.CreateTextNode(m_sWebClientUrl))
    xel = xelMe.AppendChild(xdc.CreateElement("weblink_database_id"))
    xel.AppendChild(xdc.CreateTextNode(m_nWebLinkDatabaseId.ToString))
    xel = xelMe.AppendChild(xdc.CreateElement("page_index"))
    xel.AppendChild(xdc.CreateTextNode(m_nPageIndex.ToString))
    xel = xelMe.AppendChild(xdc.CreateElement("page_size"))
    xel.AppendChild(xdc.CreateTextNode(m_nPageSize.ToString))
    Return xelMe.ParentNode
  End Function
  Public Property TargetClient() As TargetClientEnum
    Get
      Return m_nTargetClient
    End Get
    Set(ByVal value As TargetClientEnum)
      ' Only the two known clients are accepted; any other enum value throws and leaves the
      ' current client unchanged.
      Select Case value
        Case TargetClientEnum.WebAccess, TargetClientEnum.WebLink
          m_nTargetClient = value
        Case Else
          Throw New System.ArgumentOutOfRangeException("RequestObnevioSearch.TargetClient")
      End Select
    End Set
  End Property
  Public Property TargetClientAsString() As String
    Get
      Select Case m_nTargetClient
        Case TargetClientEnum.WebAccess : Return "Web Access"
        Case TargetClientEnum.WebLink : Return "WebLink"
        Case Else : Return Nothing
      End Select
    End Get
    Set(ByVal value As String)
      ' Matching ignores case but does not trim, so "WA" and "Web Access" select the same client
      ' while " wa " throws. The getter's two strings both round-trip through this list.
      Select Case value.ToLower
        Case "weblink", "web link", "wl"
          m_nTargetClient = TargetClientEnum.WebLink
        Case "web access", "webaccess", "wa"
          m_nTargetClient = TargetClientEnum.WebAccess
        Case Else
          Throw New System.ArgumentOutOfRangeException("RequestObnevioSearch.TargetClientAsString")
      End Select
    End Set
  End Property
  Public ReadOnly Property Topic() As TopicsEnum Implements Request.Topic
    Get
      Return TopicsEnum.ObnevioSearch
    End Get
  End Property
  Public ReadOnly Property TopicAsString() As String Implements Request.TopicAsString
    Get
      Return "Obnevio Search"
    End Get
  End Property
  Public Property WebClientProfile() As String
    Get
      Return m_sWebClientProfile
    End Get
    Set(ByVal value As String)
      ' Trimmed on assignment, so XML text with surrounding spaces is stored without them.
      m_sWebClientProfile = value.Trim
    End Set
  End Property
  Public Property WebClientUrl() As String
    Get
      Return m_sWebClientUrl
    End Get
    Set(ByVal value As String)
      m_sWebClientUrl = value.Trim
    End Set
  End Property
  Public Property WebLinkDatabaseId() As Integer
    Get
      Return m_nWebLinkDatabaseId
    End Get
    Set(ByVal value As Integer)
      ' Zero, the reset value, is allowed; negative ids throw.
      If value < 0 Then Throw New System.ArgumentOutOfRangeException("RequestObnevioSearch.WebLinkDatabaseId")
      m_nWebLinkDatabaseId = value
    End Set
  End Property

End Class
End Namespace
