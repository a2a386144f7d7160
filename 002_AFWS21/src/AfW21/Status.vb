' Result status of a response: a numeric code, a message derived from that code, and error details
' that are written to XML only when the code is Error. Reset puts it back to Success with an
' emptied StatusError, and both the constructor and deserialization start from it.
Imports System.Xml

Namespace AfW21
Friend Class Status
    Public Enum StatusCodeEnum
        Success = 0
        [Error] = 1
    End Enum

    Private m_nCode As StatusCodeEnum
    Private m_se As StatusError

    ''' <summary>
    ''' Copies by a round trip through XML, so the clone keeps the error details only when the code
    ''' is Error.
    ''' </summary>
    Public Function Clone() As Status
        Dim stat As New Status()
        Dim xdc As New XmlDocument()
        Call stat.DeserializeFromXmlElement(Me.SerializeToXmlElement(xdc))
        Return stat
    End Function
    Public Property Code() As StatusCodeEnum
        Get
            Return m_nCode
        End Get
        Set(ByVal value As StatusCodeEnum)
            m_nCode = value
        End Set
    End Property

    Public Sub DeserializeFromXmlElement(ByVal xelMe As XmlElement)
        If (xelMe Is Nothing) Then
            Throw New ArgumentNullException("XmlElement")
        End If

        Me.Reset()

        Try
            For Each xn As XmlNode In xelMe.ChildNodes
                If (xn.NodeType <> XmlNodeType.Element) Then Continue For

                Select Case xn.Name
                    Case "code"
                        ' A code that doesn't parse as an integer leaves the code at 0, Success;
                        ' the "message" element is ignored because Message is computed from the
                        ' code.
                        Integer.TryParse(xn.InnerText, m_nCode)
                    Case "error"
                        m_se.DeserializeFromXmlElement(CType(xn, XmlElement))
                End Select
            Next xn
        Catch ex As Exception
            Me.Reset()
            Throw
        End Try
    End Sub
    Public ReadOnly Property [Error]() As StatusError
        Get
            Return m_se
        End Get
    End Property
    ''' <summary>
    ''' Derived from the code: 0 gives "Success", 1 gives "Error", and any other number read from
    ''' XML gives Nothing.
    ''' </summary>
    Public ReadOnly Property Message() As String
        Get
            Select Case m_nCode
                Case StatusCodeEnum.Success
                    Return "Success"
                Case StatusCodeEnum.Error
                    Return "Error"
                Case Else
                    Return Nothing
            End Select
        End Get
    End Property

    Public Sub New()
        Me.Reset()
    End Sub

    Public Sub Reset()
        m_nCode = StatusCodeEnum.Success
        ' The StatusError instance is kept and cleared rather than replaced, so a reference taken
        ' from Error stays valid across resets.
        If (m_se Is Nothing) Then
            m_se = New StatusError()
        Else
            m_se.Reset()
        End If
    End Sub

    Public Function SerializeToXmlElement(ByVal xdc As XmlDocument) As XmlElement
        If (xdc Is Nothing) Then
            Throw New ArgumentNullException("XmlDocument")
        End If

        Dim xe As XmlElement = xdc.CreateElement("status")

        Dim xel As XmlElement = CType(xe.AppendChild(xdc.CreateElement("code")), XmlElement)
        xel.AppendChild(xdc.CreateTextNode(CInt(m_nCode).ToString()))

        xel = CType(xe.AppendChild(xdc.CreateElement("message")), XmlElement)
        xel.AppendChild(xdc.CreateTextNode(Me.Message))

        If (m_nCode = StatusCodeEnum.Error) Then
            xe.AppendChild(m_se.SerializeToXmlElement(xdc))
        End If

        Return xe
    End Function
End Class
End Namespace
