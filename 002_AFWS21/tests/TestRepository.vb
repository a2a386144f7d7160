' The tests share the process-wide LFSO80_DATA and the builder's cached global configuration ID.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Points the stand-in repository server at the tests' own repositories (TestData, or a folder a
''' test writes) and opens connections and correspondence against them.
''' </summary>
Friend Module TestRepository
    Public Const G1 As String = "11111111-1111-1111-1111-111111111111"
    Public Const G2 As String = "22222222-2222-2222-2222-222222222222"

    Public ReadOnly Property Folder As String
        Get
            Return IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TestData")
        End Get
    End Property

    Public Function Open(Optional ByVal sRepository As String = "Test", Optional ByVal sFolder As String = Nothing) As Lfi.Connection
        Environment.SetEnvironmentVariable("LFSO80_DATA", If(sFolder, Folder))
        Affinity.Session.GlobalConfigurationEntryId = 0
        Dim cxn As New Lfi.Connection()
        cxn.Server = "localhost"
        cxn.Repository = sRepository
        cxn.Open()
        Return cxn
    End Function

    ''' <summary>Posts the correspondence to the web method, with the settings of App.config.</summary>
    Public Function Post(ByVal sRequests As String) As XmlDocument
        Environment.SetEnvironmentVariable("LFSO80_DATA", Folder)
        Affinity.Session.GlobalConfigurationEntryId = 0
        Dim xdc As New XmlDocument()
        xdc.LoadXml(New Service().ProcessCorrespondence("<correspondence><requests>" & sRequests & "</requests></correspondence>"))
        Return xdc
    End Function

    Public Function ConfigurationRequest() As String
        Return "<request><guid>" & G1 & "</guid><topic>Configuration</topic></request>"
    End Function

    Public Function SearchRequest(ByVal nPage As Integer) As String
        Return "<request><guid>" & G2 & "</guid><topic>Obnevio Search</topic><content><query>{LF:Lookin=""\Docs"", Subfolders=Y}</query>" &
            "<page_index>" & nPage & "</page_index><page_size>2</page_size></content></request>"
    End Function
End Module
