''' <summary>
''' The web service's settings, read once from the appSettings of Web.config: the repository that
''' Lfi.Connection opens, and the web client that the search links point into. A missing setting
''' reads as an empty string (Port and WebLinkDatabaseId as 0, TargetClient as WebLink).
''' </summary>
Friend Class MyGlobals
    Public ReadOnly Property Server As String
    Public ReadOnly Property Port As Integer
    Public ReadOnly Property Repository As String
    Public ReadOnly Property Credentials As String
    Public ReadOnly Property TargetClient As String
    Public ReadOnly Property WebClientUrl As String
    Public ReadOnly Property WebClientProfile As String
    Public ReadOnly Property WebLinkDatabaseId As Integer

    Public Sub New()
        Dim nvc As System.Collections.Specialized.NameValueCollection = System.Configuration.ConfigurationManager.AppSettings
        Server = If(nvc("Server"), "")
        Integer.TryParse(nvc("Port"), Port)
        Repository = If(nvc("Repository"), "")
        Credentials = If(nvc("Credentials"), "")
        TargetClient = If(nvc("TargetClient"), "WebLink")
        WebClientUrl = If(nvc("WebClientUrl"), "")
        WebClientProfile = If(nvc("WebClientProfile"), "")
        Integer.TryParse(nvc("WebLinkDatabaseId"), WebLinkDatabaseId)
    End Sub
End Class
