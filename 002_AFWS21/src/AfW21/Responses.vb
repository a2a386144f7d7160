' Holds topic-specific responses keyed by Guid. They are built either by reading a "responses" XML
' element or by running each request of a Requests set against an open connection, and they are
' written back as one "responses" element with a count attribute. In both paths the topic decides
' which concrete response class is created. Reading clears the collection on any failure, so no
' partial set remains.
Imports System.Xml

Namespace AfW21
Friend Class Responses
    Inherits Dictionary(Of String, Response)

    ''' <summary>
    ''' Keys by the Guid in "D" form (hyphenated, no braces); an empty Guid is refused, and a Guid
    ''' already present makes the base Add throw.
    ''' </summary>
    Public Sub Add(ByVal rsp As Response)
        If (rsp Is Nothing) Then
            Throw New ArgumentNullException("Response")
        End If

        If (rsp.Guid = Guid.Empty) Then
            Throw New ArgumentOutOfRangeException("Response.Guid")
        End If

        MyBase.Add(rsp.Guid.ToString("D"), rsp)
    End Sub

    Public Sub DeserializeFromXmlElement(ByVal xelMe As XmlElement)
        If (xelMe Is Nothing) Then
            Throw New ArgumentNullException("XmlElement")
        End If

        Me.Reset()

        Try
            Dim sTopic As String
            Dim xelTopic As XmlElement
            Dim rsp As Response

            For Each xn As XmlNode In xelMe.ChildNodes
                ' Only direct "response" child elements count; text, comments and other elements
                ' are skipped.
                If (xn.NodeType <> XmlNodeType.Element OrElse xn.Name <> "response") Then Continue For

                xelTopic = CType(xn.SelectSingleNode("topic"), XmlElement)
                If (xelTopic Is Nothing) Then Throw New DeserializationException("response/topic")

                ' The topic text is trimmed and lower-cased, so " Obnevio Search " selects the
                ' search response, while the error message quotes the untrimmed text.
                sTopic = xelTopic.InnerText.Trim()
                sTopic = sTopic.ToLower()

                Select Case sTopic
                    Case "configuration"
                        rsp = New ResponseConfiguration()
                    Case "obnevio search"
                        rsp = New ResponseObnevioSearch()
                    Case Else
                        Throw New DeserializationException("Invalid or unsupported topic: " + xelTopic.InnerText, Nothing)
                End Select

                rsp.DeserializeFromXmlElement(CType(xn, XmlElement))
                Me.Add(rsp)
            Next xn
        Catch ex As Exception
            Me.Reset()
            Throw
        End Try
    End Sub

    Public Sub ProcessRequests(ByVal rqs As Requests, ByVal cxn As Lfi.Connection)
        If (rqs Is Nothing) Then
            Throw New ArgumentNullException("Requests")
        End If

        If (cxn Is Nothing) Then
            Throw New ArgumentNullException("Connection")
        End If

        If (Not cxn.IsOpen) Then
            Throw New System.InvalidOperationException(ERM_CXN_CLOSED)
        End If

        ' Responses are appended to whatever the collection already holds, since no Reset is done
        ' here.
        Dim rsp As Response
        For Each rq As Request In rqs.Values
            Select Case rq.Topic
                Case TopicsEnum.Configuration
                    rsp = New ResponseConfiguration()
                Case TopicsEnum.ObnevioSearch
                    rsp = New ResponseObnevioSearch()
            End Select

            rsp.ProcessRequest(rq, cxn)
            Me.Add(rsp)
        Next rq
    End Sub

    Public Sub Reset()
        Me.Clear()
    End Sub

    Public Function SerializeToXmlElement(ByVal xdc As XmlDocument) As XmlElement
        If (xdc Is Nothing) Then
            Throw New ArgumentNullException("XmlDocument")
        End If

        Dim xe As XmlElement = xdc.CreateElement("responses")
        xe.SetAttribute("count", Me.Count.ToString())
        For Each rsp As Response In Me.Values
            xe.AppendChild(rsp.SerializeToXmlElement(xdc))
        Next

        Return xe
    End Function
End Class
End Namespace
