Imports System.Security.Cryptography

''' <summary>
''' The rules and error paths that the jobs rest on.
''' </summary>
Public Class RulesTests
    ''' <summary>
    ''' Builds the configuration from the Test repository and expects two different outcomes: a data
    ''' profile whose template cannot be resolved is left out entirely, while one whose volume
    ''' cannot be resolved keeps its root and folder and loses only s_volume.
    ''' </summary>
    <Fact>
    Public Sub ProfileWithUnresolvableTemplateIsLeftOutAndUnresolvableVolumeDropped()
        Using cxn As Lfi.Connection = Open()
            Dim xdc As XmlDocument = New Affinity.ConfigurationBuilder20().Build(cxn)
            ' Checking for the whole root, rather than only its template, proves the profile is
            ' dropped rather than written half-filled.
            Assert.Null(xdc.SelectSingleNode("//root[@id='BadTemplate']"))
            Dim xsp As XmlNode = xdc.SelectSingleNode("//root[@id='BadVolume']/search_parameters")
            Assert.Null(xsp.SelectSingleNode("s_volume"))
            Assert.Equal("\Docs\D1", xsp.SelectSingleNode("s_folder").InnerText)
        End Using
    End Sub

    ''' <summary>
    ''' Each case writes a repository G into a new folder: the first has no global configuration
    ''' document, and the second has two whose names and extensions differ only in case, so both
    ''' count as the same file.
    ''' </summary>
    <Theory>
    <InlineData("<folder name='Cfg'/>", "could not be found")>
    <InlineData("<document name='__DNA_GLOBAL_CFG_20' ext='dna_cfg'/><folder name='X'><document name='__dna_global_cfg_20' ext='DNA_CFG'/></folder>", "Multiple global configuration files")>
    Public Sub GlobalConfigurationMustBeThereOnce(ByVal sEntries As String, ByVal sMessage As String)
        ' A random folder name gives each case its own repository, so entries from an earlier case
        ' cannot carry over.
        Dim sFolder As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        IO.Directory.CreateDirectory(sFolder)
        IO.File.WriteAllText(IO.Path.Combine(sFolder, "G.xml"), "<repository name='G'>" & sEntries & "</repository>")
        ' Open points LFSO80_DATA at this folder and clears the cached global configuration ID, so
        ' the lookup really runs against G.
        Using cxn As Lfi.Connection = Open("G", sFolder)
            Dim rsp As New AfW21.ResponseConfiguration()
            ' The failure is expected to come back in the response status, not as an exception,
            ' and no document is kept.
            rsp.ProcessRequest(New AfW21.RequestConfiguration(), cxn)
            Assert.Equal(AfW21.Status.StatusCodeEnum.Error, rsp.Status.Code)
            Assert.Contains(sMessage, rsp.Status.Error.Message)
            Assert.Null(rsp.XmlDocument)
        End Using
    End Sub

    ''' <summary>
    ''' Six hits at two rows per page make three pages, and page indexes start at 1.
    ''' </summary>
    <Fact>
    Public Sub PagingEndsAtTheLastPage()
        Using cxn As Lfi.Connection = Open()
            ' Page 3 of 2 rows holds D5 and the folder Sub, the last two of the six hits.
            Dim rsp As AfW21.ResponseObnevioSearch = Search(cxn, 3)
            Assert.True(rsp.NoMoreRows)
            Assert.Equal(2, rsp.RowsReturned)
            ' Rows is indexed column first: column 13 of row 1 is the link, and the folder Sub
            ' gets browse.aspx with startid, while dbid=3 comes from WebLinkDatabaseId.
            Assert.Equal("http://127.0.0.1/weblink/browse.aspx?dbid=3&startid=12", rsp.Rows(13, 1))
            ' Page 4 lies past the end, but it still reports NoMoreRows and the total of 6; Rows
            ' is Nothing rather than empty.
            rsp = Search(cxn, 4)
            Assert.True(rsp.NoMoreRows)
            Assert.Equal(0, rsp.RowsReturned)
            Assert.Equal(6, rsp.RowsTotal)
            Assert.Null(rsp.Rows)
        End Using
    End Sub

    ''' <summary>
    ''' WebAccess links go to index.aspx with db set to the repository name and the profile
    ''' URL-encoded (a space becomes %20), and documents open with view=pages while folders open
    ''' with view=browser.
    ''' </summary>
    <Fact>
    Public Sub WebAccessLinksNameTheProfileWhenThereIsOne()
        Using cxn As Lfi.Connection = Open()
            Dim rsp As AfW21.ResponseObnevioSearch = Search(cxn, 3, AfW21.TargetClientEnum.WebAccess, "P 1")
            Assert.Equal("http://127.0.0.1/weblink/index.aspx?db=Test&profile=P%201#id=13;view=pages", rsp.Rows(13, 0))
            Assert.Equal("http://127.0.0.1/weblink/index.aspx?db=Test&profile=P%201#id=12;view=browser", rsp.Rows(13, 1))
            ' With an empty profile, the profile parameter is left out altogether.
            rsp = Search(cxn, 3, AfW21.TargetClientEnum.WebAccess, "")
            Assert.Equal("http://127.0.0.1/weblink/index.aspx?db=Test#id=13;view=pages", rsp.Rows(13, 0))
        End Using
    End Sub

    <Fact>
    Public Sub SearchFailuresComeBackAsStatusError()
        Using cxn As Lfi.Connection = Open()
            ' With no web client URL, the response carries a status error with this message and no
            ' rows.
            Dim rsp As AfW21.ResponseObnevioSearch = Search(cxn, 1, AfW21.TargetClientEnum.WebLink, "", "")
            Assert.Equal(AfW21.Status.StatusCodeEnum.Error, rsp.Status.Code)
            Assert.Equal("A web client URL has not been defined in the web service settings.", rsp.Status.Error.Message)
            Assert.Null(rsp.Rows)
            ' A query the repository cannot run also comes back as a status error.
            rsp = Search(cxn, 1, AfW21.TargetClientEnum.WebLink, "", "http://127.0.0.1/weblink", "{LF:Nonsense}")
            Assert.Equal(AfW21.Status.StatusCodeEnum.Error, rsp.Status.Code)
        End Using
    End Sub

    ''' <summary>
    ''' Runs one search request, with two rows per page and database ID 3, through
    ''' Responses.ProcessRequests as the web method does, then finds the response under the
    ''' request's Guid in "D" format.
    ''' </summary>
    Private Function Search(ByVal cxn As Lfi.Connection, ByVal nPage As Integer,
                            Optional ByVal nClient As AfW21.TargetClientEnum = AfW21.TargetClientEnum.WebLink,
                            Optional ByVal sProfile As String = "", Optional ByVal sUrl As String = "http://127.0.0.1/weblink",
                            Optional ByVal sQuery As String = "{LF:Lookin=""\Docs"", Subfolders=Y}") As AfW21.ResponseObnevioSearch
        Dim rq As New AfW21.RequestObnevioSearch()
        rq.Query = sQuery
        rq.PageIndex = nPage
        rq.PageSize = 2
        rq.TargetClient = nClient
        rq.WebClientProfile = sProfile
        rq.WebClientUrl = sUrl
        rq.WebLinkDatabaseId = 3
        Dim rqs As New AfW21.Requests()
        rqs.Add(rq)
        Dim rsps As New AfW21.Responses()
        rsps.ProcessRequests(rqs, cxn)
        Return CType(rsps(rq.Guid.ToString("D")), AfW21.ResponseObnevioSearch)
    End Function

    <Fact>
    Public Sub ConnectionNeedsServerAndRepository()
        Dim cxn As New Lfi.Connection()
        ' Open checks Server before Repository, names the missing setting in ParamName, and leaves
        ' the connection closed.
        Assert.Equal("Server", Assert.Throws(Of ArgumentNullException)(Sub() cxn.Open()).ParamName)
        cxn.Server = "localhost"
        Assert.Equal("Repository", Assert.Throws(Of ArgumentNullException)(Sub() cxn.Open()).ParamName)
        Assert.False(cxn.IsOpen)
    End Sub

    <Fact>
    Public Sub CredentialsAreProtectedUserAndPassword()
        Environment.SetEnvironmentVariable("LFSO80_DATA", Folder)
        Using cxn As New Lfi.Connection()
            cxn.Server = "localhost"
            cxn.Repository = "Test"
            ' Credentials are the protected user name and password, in that order, joined by a
            ' semicolon.
            cxn.Credentials = Protect("alice") & ";" & Protect("secret")
            cxn.Open()
            Assert.Equal("alice", cxn.Database.CurrentConnection.UserName)
            Assert.Equal("secret", cxn.Database.CurrentConnection.Password)
        End Using
    End Sub

    ''' <summary>
    ''' Encodes the text as UTF-16, protects it with LocalMachine scope so any account on this
    ''' machine can unprotect it, and returns Base64 so it fits in a settings string.
    ''' </summary>
    Private Shared Function Protect(ByVal s As String) As String
        Return Convert.ToBase64String(ProtectedData.Protect(Text.Encoding.Unicode.GetBytes(s), New Byte(14) {}, DataProtectionScope.LocalMachine))
    End Function

    ''' <summary>
    ''' Each bad request, with an unknown topic, no topic or no guid, follows a valid configuration
    ''' request, and the whole correspondence must fail without keeping that earlier request or any
    ''' response.
    ''' </summary>
    <Theory>
    <InlineData("<request><guid>" & G2 & "</guid><topic>Nope</topic></request>")>
    <InlineData("<request><guid>" & G2 & "</guid></request>")>
    <InlineData("<request><topic>Configuration</topic></request>")>
    Public Sub RequestWithoutKnownTopicOrGuidIsRefused(ByVal sRequest As String)
        Dim xdc As New XmlDocument()
        xdc.LoadXml("<correspondence><requests>" & ConfigurationRequest() & sRequest & "</requests></correspondence>")
        Dim cor As New AfW21.Correspondence()
        Assert.Throws(Of AfW21.DeserializationException)(Sub() cor.DeserializeFromXmlElement(xdc.DocumentElement))
        Assert.Empty(cor.Requests)
        Assert.Empty(cor.Responses)
    End Sub

    ''' <summary>
    ''' A WebServiceException keeps its URL in Data, and a cloned status is expected to hold the
    ''' message, the bare type name and that single key and value pair.
    ''' </summary>
    <Fact>
    Public Sub StatusErrorKeepsCustomDataThroughXml()
        Dim sta As New AfW21.Status()
        sta.Code = AfW21.Status.StatusCodeEnum.Error
        sta.Error.SetException(New AfW21.WebServiceException("Lost", "http://127.0.0.1/x"))
        Dim sta2 As AfW21.Status = sta.Clone()
        Assert.Equal("Lost", sta2.Error.Message)
        Assert.Equal("WebServiceException", sta2.Error.Type)
        Assert.Equal({"URL", "http://127.0.0.1/x"}, sta2.Error.Data.Single())
    End Sub
End Class
