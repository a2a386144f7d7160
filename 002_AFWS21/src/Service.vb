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
        If g_Settings Is Nothing Then g_Settings = New MyGlobals()
        Dim xdc As New XmlDocument()
        xdc.LoadXml(sXml)
        Dim cor As New AfW21.Correspondence()
        cor.DeserializeFromXmlElement(xdc.DocumentElement)
        For Each rq As AfW21.Request In cor.Requests.Values
            Dim rqs As AfW21.RequestObnevioSearch = TryCast(rq, AfW21.RequestObnevioSearch)
            If rqs IsNot Nothing Then
                rqs.TargetClientAsString = g_Settings.TargetClient
                rqs.WebClientUrl = g_Settings.WebClientUrl
                rqs.WebClientProfile = g_Settings.WebClientProfile
                rqs.WebLinkDatabaseId = g_Settings.WebLinkDatabaseId
            End If
        Next
        Using cxn As New Lfi.Connection()
            cxn.Server = g_Settings.Server
            cxn.Port = g_Settings.Port
            cxn.Repository = g_Settings.Repository
            cxn.Credentials = g_Settings.Credentials
            cxn.Open()
            cor.Responses.ProcessRequests(cor.Requests, cxn)
        End Using
        Return cor.SerializeToXmlElement(New XmlDocument()).OuterXml
    End Function
End Class
