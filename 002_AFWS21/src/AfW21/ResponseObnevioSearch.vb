' Runs a paged search for a search request over an open connection and carries the result as a
' response that can be written to XML and read back. ProcessRequest copies the request's
' parameters, asks the search for a name-sorted listing, works out which rows make up the
' requested page, loads them into a column-by-row string array and then has
' ProcessRequestHyperlinks rewrite the last column into web-client links. Any failure after the
' argument checks is recorded in Status, with the request's Guid kept. SerializeToXmlElement
' writes the parameters, counts, column headers and rows, DeserializeFromXmlElement rebuilds the
' same fields, and both ProcessRequest and DeserializeFromXmlElement start from Reset.
Imports AFWS21.AfW21, LFSO80Lib
Namespace AfW21
Partial Friend Class ResponseObnevioSearch : Implements Response

  'Private Members
  Private m_gd As System.Guid
  Private m_sta As Status
  Private m_nPageIndex As Integer
  Private m_nPageSize As Integer
  Private m_sQuery As String
  Private m_nTargetClient As TargetClientEnum
  Private m_sWebClientProfile As String
  Private m_sWebClientUrl As String
  Private m_nWebLinkDatabaseId As Integer
  ''' <summary>
  ''' Header names in listing order; position 2 is Entry Type and the last is URL, the indexes
  ''' passed to ProcessRequestHyperlinks.
  ''' </summary>
  Private m_sColumns() As String
  ''' <summary>
  ''' True when the returned page reaches or passes the last row of the result, including when the
  ''' page starts past it.
  ''' </summary>
  Private m_bNoMoreRows As Boolean
  ''' <summary>
  ''' Cells indexed (column, row): the first dimension follows Columns and the second covers only
  ''' this page's rows. Nothing when no rows were returned.
  ''' </summary>
  Private m_sRows(,) As String
  ''' <summary>
  ''' Row count of the whole result, not just this page.
  ''' </summary>
  Private m_nRowsTotal As Integer
  Private m_nRowsReturned As Integer
  ''' <summary>
  ''' Holds the Timer reading at the start and is then replaced by the elapsed seconds. It is not
  ''' serialized, so a deserialized response reports 0.
  ''' </summary>
  Private m_dTimeElapsed As Double

  'Constructors
  Public Sub New()
    Reset()
  End Sub

  'Properties - Public
  Public ReadOnly Property Columns() As String()
    Get
      Return m_sColumns
    End Get
  End Property
  Public ReadOnly Property [Guid]() As System.Guid Implements Response.Guid
    Get
      Return m_gd
    End Get
  End Property
  Public ReadOnly Property NoMoreRows() As Boolean
    Get
      Return m_bNoMoreRows
    End Get
  End Property
  Public ReadOnly Property PageIndex() As Integer
    Get
      Return m_nPageIndex
    End Get
  End Property
  Public ReadOnly Property PageSize() As Integer
    Get
      Return m_nPageSize
    End Get
  End Property
  ''' <summary>
  ''' Reads back what SerializeToXmlElement writes: guid, status and content are required. On any
  ''' failure the response is left reset.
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
      xelMe = xelMe.SelectSingleNode("content")
      If xelMe Is Nothing Then Throw New DeserializationException("response/content")
      Dim xn As System.Xml.XmlNode
      Dim xnl As System.Xml.XmlNodeList
      Dim i, j As Integer
      ' Fields are assigned directly, bypassing the request's rules, so values stay as written and
      ' page_size 600 remains 600. Only target_client is validated, through the protected setter.
      For Each xn In xelMe.ChildNodes
        Select Case xn.Name
          Case "query" : m_sQuery = xn.InnerText
          Case "target_client" : TargetClientAsString = xn.InnerText
          Case "web_client_profile" : m_sWebClientProfile = xn.InnerText
          Case "web_client_url" : m_sWebClientUrl = xn.InnerText
          Case "weblink_database_id" : m_nWebLinkDatabaseId = CInt(xn.InnerText)
          Case "page_index" : m_nPageIndex = CInt(xn.InnerText)
          Case "page_size" : m_nPageSize = CInt(xn.InnerText)
          Case "rows_total" : m_nRowsTotal = CInt(xn.InnerText)
          Case "rows_returned" : m_nRowsReturned = CInt(xn.InnerText)
          ' CBool reads the "True" or "False" text that Boolean.ToString writes in
          ' SerializeToXmlElement.
          Case "rows_nmr" : m_bNoMoreRows = CBool(xn.InnerText)
          Case "columns"
            ' Each column goes back to the position its index attribute names.
            xnl = xn.SelectNodes("column")
            ' With no column elements, Columns stays Nothing from Reset. An index attribute
            ' outside 0 to count - 1, or a missing one, makes the assignment throw, and the
            ' response is reset.
            If xnl.Count > 0 Then ReDim m_sColumns(xnl.Count - 1)
            For i = 0 To xnl.Count - 1
              m_sColumns(CInt(xnl(i).Attributes("index").Value)) = xnl(i).InnerText
            Next
          Case "rows"
            ' Attribute cj of the i-th row is cell (j, i); no row leaves Rows as Nothing.
            xnl = xn.SelectNodes("row")
            ' The array width comes from the first row's attribute count, so every row is expected
            ' to have as many c attributes as the first.
            If xnl.Count > 0 Then ReDim m_sRows(xnl(0).Attributes.Count - 1, xnl.Count - 1)
            For i = 0 To xnl.Count - 1
              For j = 0 To xnl(i).Attributes.Count - 1
                m_sRows(j, i) = xnl(i).Attributes("c" & j.ToString).Value
              Next
            Next
        End Select
      Next
    Catch ex As Exception
      Reset()
      Throw
    End Try
  End Sub
  Public Sub ProcessRequest(ByVal rq As Request, ByVal cxn As AFWS21.Lfi.Connection) Implements Response.ProcessRequest
    If rq Is Nothing Then Throw New System.ArgumentNullException("Request")
    ' These checks sit outside the Try, so they throw to the caller instead of becoming an error
    ' status.
    If Not TypeOf rq Is RequestObnevioSearch Then Throw New System.ArgumentException("Invalid request type.")
    If cxn Is Nothing Then Throw New System.ArgumentNullException("Connection")
    If Not cxn.IsOpen Then Throw New System.InvalidOperationException(ERM_CXN_CLOSED)
    Dim lfsr As LFSearchResultListing
    Dim lfss As LFSearch
    Try
      Reset()
      m_dTimeElapsed = Microsoft.VisualBasic.Timer
      Dim rql As RequestObnevioSearch = CType(rq, RequestObnevioSearch)
      m_gd = rql.Guid
      m_nPageIndex = rql.PageIndex
      m_nPageSize = rql.PageSize
      m_sQuery = rql.Query
      m_nTargetClient = rql.TargetClient
      m_sWebClientProfile = rql.WebClientProfile
      m_sWebClientUrl = rql.WebClientUrl
      m_nWebLinkDatabaseId = rql.WebLinkDatabaseId
      lfss = CType(cxn.Database.CreateSearch(), LFSO80Lib.LFSearch)
      lfss.Command = m_sQuery
      lfss.IncludeShortcut = False
      lfss.BeginSearch(True)
      Dim sp As New LFSearchListingParamsClass
      ' Paging counts rows in ascending name order.
      sp.set_ColumnTypeToSortBy(Column_Type.COLUMN_TYPE_NAME, Sort_Direction.SORT_DIRECTION_ASCENDING)
      sp.AddStandardColumn(Column_Type.COLUMN_TYPE_ID)                      'Id
      sp.AddStandardColumn(Column_Type.COLUMN_TYPE_ENTRY_TYPE)              'Entry Type
      sp.AddStandardColumn(Column_Type.COLUMN_TYPE_EXTENSION)               'Extension
      sp.AddStandardColumn(Column_Type.COLUMN_TYPE_CREATION_DATE)           'Date Created
      sp.AddStandardColumn(Column_Type.COLUMN_TYPE_LAST_MODIFIED)           'Date Modified
      sp.AddStandardColumn(Column_Type.COLUMN_TYPE_PAGE_COUNT)              'Page Count
      sp.AddStandardColumn(Column_Type.COLUMN_TYPE_PARENT_ID)               'Parent Id
      sp.AddStandardColumn(Column_Type.COLUMN_TYPE_PATH)                    'Path
      sp.AddStandardColumn(Column_Type.COLUMN_TYPE_TEMPLATE_ID)             'Template Id
      sp.AddStandardColumn(Column_Type.COLUMN_TYPE_TEMPLATE_NAME)           'Template Name
      sp.AddStandardColumn(Column_Type.COLUMN_TYPE_VOLUME_ID)               'Volume Id
      sp.AddStandardColumn(Column_Type.COLUMN_TYPE_VOLUME_NAME)             'Volume Name
      ' Id is requested a second time to seed the URL column with each entry's id, which
      ' ProcessRequestHyperlinks then appends to a link base.
      sp.AddStandardColumn(Column_Type.COLUMN_TYPE_ID)                      'URL
      ' The second argument is the last row number of the requested page: page 3 with a page size
      ' of 50 gives 150.
      lfsr = CType(lfss.GetSearchResultListing(sp, (m_nPageIndex * m_nPageSize)), LFSO80Lib.LFSearchResultListing)
      ' The headers start with Name and then follow the AddStandardColumn order. Inserting a
      ' column above must therefore also shift the Entry Type index 2 passed below.
      m_sColumns = {
        "Name",
        "Id",
        "Entry Type",
        "Extension",
        "Date Created",
        "Date Modified",
        "Page Count",
        "Parent Id",
        "Path",
        "Template Id",
        "Template Name",
        "Volume Id",
        "Volume Name",
        "URL"
      }
      m_nRowsTotal = lfsr.RowCount
      ' 1-based first row of the page: page 3 with a page size of 50 starts at (3 - 1) * 50 + 1 =
      ' 101.
      Dim nRowStart As Integer = (((m_nPageIndex - 1) * m_nPageSize) + 1)
      ' Example: with 100 rows in total, row 101 lies past the end, so the page is empty, Rows
      ' stays Nothing and no links are built. An empty result with page 1 takes this path too.
      If nRowStart > m_nRowsTotal Then
        m_bNoMoreRows = True
        m_nRowsReturned = 0
        m_dTimeElapsed = (Microsoft.VisualBasic.Timer - m_dTimeElapsed + 86400) Mod 86400
        Return
      Else
        ' The page's last row is nRowStart + PageSize - 1. With 120 rows, 101 + 49 = 150 >= 120,
        ' so 120 - 101 + 1 = 20 rows come back and NoMoreRows is set. With 300 rows a full 50 come
        ' back and more remain, and a total of exactly 150 also ends the result.
        If (nRowStart + (m_nPageSize - 1)) >= m_nRowsTotal Then
          m_nRowsReturned = (m_nRowsTotal - nRowStart + 1)
          m_bNoMoreRows = True
        Else
          m_nRowsReturned = m_nPageSize
          m_bNoMoreRows = False
        End If
      End If
      lfsr.GetRowData(nRowStart, m_nRowsReturned, Nothing, m_sRows)
      ' Index 13 is the URL column, the upper bound of the 14 headers, and 2 is Entry Type. The
      ' rows must already be loaded when this runs.
      ProcessRequestHyperlinks(m_sColumns.GetUpperBound(0), 2, cxn)
      ' Timer restarts at midnight, so a search that runs past it adds the day's 86400 seconds.
      m_dTimeElapsed = (Microsoft.VisualBasic.Timer - m_dTimeElapsed + 86400) Mod 86400
    Catch ex As Exception
      ' Reset clears every field; the request's Guid is copied again so that Responses can key the
      ' error response by it.
      Reset()
      m_gd = rq.Guid
      m_sta.Code = Status.StatusCodeEnum.Error
      m_sta.Error.SetException(ex)
    Finally
      ' lfss is still Nothing if the failure came before CreateSearch returned, hence the check.
      If lfss IsNot Nothing Then lfss.Dispose()
    End Try
  End Sub
  Private Sub ProcessRequestHyperlinks(ByVal nColUrlIdx As Integer, _
                                       ByVal nColEntryTypeIdx As Integer, _
                                       ByVal cxn As AFWS21.Lfi.Connection)
    ' This runs inside ProcessRequest's Try, so a missing URL turns the whole response into an
    ' error response with no rows.
    If String.IsNullOrEmpty(m_sWebClientUrl) Then Throw New System.InvalidOperationException("A web client URL has not been defined in the web service settings.")
    Dim s As String
    Dim sBase As String = m_sWebClientUrl
    'Guarantee accurate relative paths with correct joining for a following preceding slash
    If sBase.EndsWith("/") = False Then sBase &= "/"
    ' Copied after the slash is added, so the WebLink browse links share the same base.
    Dim sBaseBrowse As String = sBase
    Select Case m_nTargetClient
      Case TargetClientEnum.WebAccess
        ' The database name and the profile are percent-escaped because they go into query text;
        ' the id after #id= is appended exactly as the row holds it.
        sBase &= "index.aspx?db=" & System.Uri.EscapeDataString(cxn.Database.Name)
        If String.IsNullOrEmpty(m_sWebClientProfile) = False Then sBase &= "&profile=" & System.Uri.EscapeDataString(m_sWebClientProfile)
        sBase &= "#id="
        Dim i As Integer
        For i = 0 To m_sRows.GetUpperBound(1)
          s = sBase & m_sRows(nColUrlIdx, i) 'if WA and entrytype = document add ";view=pages" Or if entrytype = Folder ";view=browser"
          ' Entry types are compared ignoring case. A Folder row with id 42 ends in
          ' #id=42;view=browser, and every other type gets ;view=pages.
          If String.Compare(m_sRows(nColEntryTypeIdx, i), "Folder", True) = 0 Then
            m_sRows(nColUrlIdx, i) = s & ";view=browser"
          Else
            m_sRows(nColUrlIdx, i) = s & ";view=pages"
          End If
        Next
      Case TargetClientEnum.WebLink
        ' WebLink links use the configured WebLink database id instead of the database name.
        ' Non-folders go to docview.aspx with id=, and folders go to browse.aspx with startid=.
        sBase &= "docview.aspx?dbid=" & m_nWebLinkDatabaseId.ToString
        sBase &= "&id="
        sBaseBrowse &= "browse.aspx?dbid=" & m_nWebLinkDatabaseId.ToString
        sBaseBrowse &= "&startid="
        Dim i As Integer
        For i = 0 To m_sRows.GetUpperBound(1)
          If String.Compare(m_sRows(nColEntryTypeIdx, i), "Folder", True) = 0 Then
            'if wl and entrytype = folder basebrowse 
            m_sRows(nColUrlIdx, i) = sBaseBrowse & m_sRows(nColUrlIdx, i)
          Else
            m_sRows(nColUrlIdx, i) = sBase & m_sRows(nColUrlIdx, i)
          End If
        Next
    End Select
  End Sub
  Public ReadOnly Property Query() As String
    Get
      Return m_sQuery
    End Get
  End Property
  Public Sub Reset() Implements Response.Reset
    m_gd = Nothing
    ' After the first call the same Status object is reused, so the catch in ProcessRequest can
    ' set its code right after Reset.
    If m_sta Is Nothing Then m_sta = New Status Else m_sta.Reset()
    ' Defaults match a fresh request: page 1, the request's default page size and the WebLink
    ' client.
    m_nPageIndex = 1
    m_nPageSize = RequestObnevioSearch.PageSizeDefault
    m_sQuery = Nothing
    m_nTargetClient = TargetClientEnum.WebLink
    m_sWebClientProfile = Nothing
    m_sWebClientUrl = Nothing
    m_nWebLinkDatabaseId = 0
    m_sColumns = Nothing
    m_bNoMoreRows = False
    m_sRows = Nothing
    m_nRowsTotal = 0
    m_nRowsReturned = 0
    m_dTimeElapsed = 0
  End Sub
  Public ReadOnly Property Rows() As String(,)
    Get
      Return m_sRows
    End Get
  End Property
  Public ReadOnly Property RowsTotal() As Integer
    Get
      Return m_nRowsTotal
    End Get
  End Property
  Public ReadOnly Property RowsReturned() As Integer
    Get
      Return m_nRowsReturned
    End Get
  End Property
  Public Function SerializeToXmlElement(ByVal xdc As System.Xml.XmlDocument) As System.Xml.XmlElement Implements Response.SerializeToXmlElement
    If xdc Is Nothing Then Throw New System.ArgumentNullException("XmlDocument")
    Dim xelMe, xel As System.Xml.XmlElement
    xelMe = xdc.CreateElement("response")
    xel = xelMe.AppendChild(xdc.CreateElement("guid"))
    xel.AppendChild(xdc.CreateTextNode(m_gd.ToString("D")))
    xel = xelMe.AppendChild(xdc.CreateElement("topic"))
    xel.AppendChild(xdc.CreateTextNode(TopicAsString))
    xelMe.AppendChild(m_sta.SerializeToXmlElement(xdc))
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
    xel = xelMe.AppendChild(xdc.CreateElement("rows_total"))
    xel.AppendChild(xdc.CreateTextNode(m_nRowsTotal.ToString))
    xel = xelMe.AppendChild(xdc.CreateElement("rows_returned"))
    xel.AppendChild(xdc.CreateTextNode(m_nRowsReturned.ToString))
    xel = xelMe.AppendChild(xdc.CreateElement("rows_nmr"))
    xel.AppendChild(xdc.CreateTextNode(m_bNoMoreRows.ToString))
    xelMe = xelMe.AppendChild(xdc.CreateElement("columns"))
    ' Each column carries its position in an index attribute, which DeserializeFromXmlElement uses
    ' to put it back in place.
    If m_sColumns Is Nothing Then
      xelMe.SetAttribute("count", "0")
    Else
      xelMe.SetAttribute("count", m_sColumns.GetLength(0).ToString)
      Dim nColIdx As Integer = 0
      Dim sColumn As String
      For Each sColumn In m_sColumns
        xel = xelMe.AppendChild(xdc.CreateElement("column"))
        xel.AppendChild(xdc.CreateTextNode(sColumn))
        xel.SetAttribute("index", nColIdx.ToString)
        nColIdx += 1
      Next
    End If
    xelMe = xelMe.ParentNode
    xelMe = xelMe.AppendChild(xdc.CreateElement("rows"))
    ' The count is RowsReturned, while the row elements come from m_sRows. Each row's cells become
    ' attributes c0, c1 and so on, in column order.
    xelMe.SetAttribute("count", m_nRowsReturned.ToString)
    If m_sRows IsNot Nothing Then
      Dim i, j As Integer
      For i = 0 To m_sRows.GetUpperBound(1)
        xel = CType(xelMe.AppendChild(xdc.CreateElement("row")), System.Xml.XmlElement)
        For j = 0 To m_sRows.GetUpperBound(0)
          xel.SetAttribute("c" & j.ToString, m_sRows(j, i))
        Next
      Next
    End If
    xelMe = xelMe.ParentNode
    ' Two steps up lead from rows through content back to the response element, which is returned.
    xelMe = xelMe.ParentNode
    Return xelMe
  End Function
  Public ReadOnly Property Status() As Status Implements Response.Status
    Get
      Return m_sta
    End Get
  End Property

  Public ReadOnly Property TargetClient() As TargetClientEnum
    Get
      Return m_nTargetClient
    End Get
  End Property
  Public Property TargetClientAsString() As String
    Get
      Select Case m_nTargetClient
        Case TargetClientEnum.WebAccess : Return "Web Access"
        Case TargetClientEnum.WebLink : Return "WebLink"
        Case Else : Return Nothing
      End Select
    End Get
    Protected Set(ByVal value As String)
      ' Protected, so only deserialization or a derived class can set the client from text.
      ' Matching ignores case, does not trim, and throws on unknown names.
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
  Public ReadOnly Property TimeElapsed() As Double
    Get
      Return m_dTimeElapsed
    End Get
  End Property
  Public ReadOnly Property Topic() As TopicsEnum Implements Response.Topic
    Get
      Return TopicsEnum.ObnevioSearch
    End Get
  End Property
  Public ReadOnly Property TopicAsString() As String Implements Response.TopicAsString
    Get
      Return "Obnevio Search"
    End Get
  End Property
  Public ReadOnly Property WebClientProfile() As String
    Get
      Return m_sWebClientProfile
    End Get
  End Property
  Public ReadOnly Property WebClientUrl() As String
    Get
      Return m_sWebClientUrl
    End Get
  End Property
  Public ReadOnly Property WebLinkDatabaseId() As Integer
    Get
      Return m_nWebLinkDatabaseId
    End Get
  End Property

End Class
End Namespace
