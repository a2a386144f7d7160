''' <summary>
''' The jobs, through the web method as ASP.NET calls it.
''' </summary>
Public Class ServiceTests
    ''' <summary>
    ''' Posts the G1 configuration request through the web method and finds its response by guid,
    ''' where status code 0 means success.
    ''' </summary>
    <Fact>
    Public Sub ConfigurationRequestGetsTheConfigurationDocument()
        Dim xel As XmlNode = Post(ConfigurationRequest()).SelectSingleNode("/correspondence/responses/response[guid='" & G1 & "']")
        Assert.Equal("0", xel.SelectSingleNode("status/code").InnerText)
        ' The document sits under content/configuration, with the session, global_config and
        ' data_profiles sections.
        Dim xcf As XmlNode = xel.SelectSingleNode("content/configuration")
        Assert.Equal("Test Co", xcf.SelectSingleNode("session/server/company").InnerText)
        Assert.Equal("Test", xcf.SelectSingleNode("session/server/repository/name").InnerText)
        Assert.Equal("7", xcf.SelectSingleNode("session/server/connection/user_id").InnerText)
        Assert.Equal("True", xcf.SelectSingleNode("session/server/connection/feature_rights/search").InnerText)
        Assert.Equal("False", xcf.SelectSingleNode("session/server/connection/feature_rights/delete").InnerText)
        Assert.Equal("42", xcf.SelectSingleNode("global_config/global/answer").InnerText)
        Dim xsp As XmlNode = xcf.SelectSingleNode("data_profiles/data_profile/root[@id='Good']/search_parameters")
        ' The lfid attributes carry repository entry IDs next to the names.
        Assert.Equal("7", xsp.SelectSingleNode("s_folder/@lfid").Value)
        Assert.Equal("1", xsp.SelectSingleNode("template/template_id").InnerText)
        Assert.Equal("T", xsp.SelectSingleNode("template/template_name").InnerText)
        Assert.Equal("2", xsp.SelectSingleNode("template/template_fields/f/tf_id").InnerText)
        Assert.Equal("F2", xsp.SelectSingleNode("template/template_fields/f/tf_name").InnerText)
        ' The logical volume LV gives way to its source volume V1.
        Assert.Equal("V1", xsp.SelectSingleNode("s_volume").InnerText)
        Assert.Equal("1", xsp.SelectSingleNode("s_volume/@lfid").Value)
    End Sub

    ''' <summary>
    ''' Page 2 at two rows per page returns the third and fourth hits, and rows_nmr stays False
    ''' because two hits remain.
    ''' </summary>
    <Fact>
    Public Sub SearchRequestGetsOnePageWithLinks()
        Dim xct As XmlNode = Post(SearchRequest(2)).SelectSingleNode("/correspondence/responses/response[guid='" & G2 & "']/content")
        Assert.Equal("6", xct.SelectSingleNode("rows_total").InnerText)
        Assert.Equal("2", xct.SelectSingleNode("rows_returned").InnerText)
        Assert.Equal("False", xct.SelectSingleNode("rows_nmr").InnerText)
        Dim xnl As XmlNodeList = xct.SelectNodes("rows/row")
        ' Column c0 holds the name, c2 the entry type and c13 the WebLink docview link for a
        ' document.
        Assert.Equal({"D3", "D4"}, {xnl(0).Attributes("c0").Value, xnl(1).Attributes("c0").Value})
        Assert.Equal("Document", xnl(0).Attributes("c2").Value)
        Assert.Equal("http://127.0.0.1/weblink/docview.aspx?dbid=3&id=10", xnl(0).Attributes("c13").Value)
    End Sub

    ''' <summary>
    ''' Reading the returned correspondence back restores both requests and typed responses.
    ''' </summary>
    <Fact>
    Public Sub CorrespondenceReadsBackWhatItWrites()
        Dim sXml As String = Post(ConfigurationRequest() & SearchRequest(2)).DocumentElement.OuterXml
        Dim xdc As New XmlDocument()
        xdc.LoadXml(sXml)
        Dim cor As New AfW21.Correspondence()
        cor.DeserializeFromXmlElement(xdc.DocumentElement)
        Assert.Equal(2, cor.Requests.Count)
        ' Rows(0, 1) is column 0 of the second row, the name D4.
        Assert.Equal("D4", CType(cor.Responses(G2), AfW21.ResponseObnevioSearch).Rows(0, 1))
        Assert.Equal("42", CType(cor.Responses(G1), AfW21.ResponseConfiguration).XmlDocument.SelectSingleNode("//answer").InnerText)
        ' Written again, it holds the same values (an empty element may come back as <e />).
        Assert.Equal(xdc.DocumentElement.InnerText, cor.SerializeToXmlElement(New XmlDocument()).InnerText)
    End Sub
End Class
