Imports System.Web.Services
Imports System.Xml

''' <summary>
''' The web service that ASP.NET calls (Service.asmx): a client posts a correspondence holding
''' requests and gets it back with one response per request.
''' </summary>
<WebService(Namespace:="http://tempuri.org/AFWS21")>
Public Class Service

    ''' <summary>
    ''' Reads the correspondence, hands each search request the web client settings, answers every
    ''' request over one connection to the repository, and returns the correspondence serialized.
    ''' </summary>
    <WebMethod()>
    Public Function ProcessCorrespondence(ByVal sXml As String) As String
        If g_ Is Nothing Then g_ = New MyGlobals()
        Dim xdc As New XmlDocument()
        xdc.LoadXml(sXml)
        Dim cor As New AfW21.Correspondence()
        cor.DeserializeFromXmlElement(xdc.DocumentElement)
        For Each rq As AfW21.Request In cor.Requests.Values
            Dim rqs As AfW21.RequestObnevioSearch = TryCast(rq, AfW21.RequestObnevioSearch)
            If rqs IsNot Nothing Then
                rqs.TargetClientAsString = g_.TargetClient
                rqs.WebClientUrl = g_.WebClientUrl
                rqs.WebClientProfile = g_.WebClientProfile
                rqs.WebLinkDatabaseId = g_.WebLinkDatabaseId
            End If
        Next
        Using cxn As New Lfi.Connection()
            cxn.Server = g_.Server
            cxn.Port = g_.Port
            cxn.Repository = g_.Repository
            cxn.Credentials = g_.Credentials
            cxn.Open()
            cor.Responses.ProcessRequests(cor.Requests, cxn)
        End Using
        Return cor.SerializeToXmlElement(New XmlDocument()).OuterXml
    End Function
End Class
