' Captures exception details (message, source, stack trace, type names) plus string name/value
' pairs, and moves them to and from an "error" XML element. SetException fills it from a live
' exception, copying only the string entries of its Data dictionary. DeserializeFromXmlElement and
' SerializeToXmlElement use the same element names, with the pairs under "custom_data/item". Reset
' clears every field and empties the list while keeping the same list instance.
Imports System.Xml

Namespace AfW21
Friend Class StatusError
    ''' <summary>
    ''' Each entry is a two-element array, with the name at index 0 and the value at index 1; the
    ''' field's own list is returned, so callers can change it.
    ''' </summary>
    Public ReadOnly Property Data() As List(Of String())
        Get
            Return m_lsData
        End Get
    End Property

    Public Sub DeserializeFromXmlElement(ByVal xelMe As XmlElement)
        If (xelMe Is Nothing) Then
            Throw New ArgumentNullException("XmlElement")
        End If

        Me.Reset()

        Try
            ' Unknown child elements are ignored, and any failure resets the object so no
            ' half-read state remains.
            For Each xn As XmlNode In xelMe.ChildNodes
                If (xn.NodeType <> XmlNodeType.Element) Then Continue For

                Select Case xn.Name
                    Case "message"
                        m_sMessage = xn.InnerText

                    Case "source"
                        m_sSource = xn.InnerText

                    Case "stack_trace"
                        m_sStackTrace = xn.InnerText

                    Case "type"
                        m_sType = xn.InnerText

                    Case "type_qualified"
                        m_sTypeQualified = xn.InnerText

                    Case "custom_data"
                        Me.DeserializeCustomDataFromXmlElement(CType(xn, XmlElement))
                End Select
            Next xn
        Catch ex As Exception
            Me.Reset()
            Throw
        End Try
    End Sub
    Private Sub DeserializeCustomDataFromXmlElement(ByVal xelMe As XmlElement)
        Dim saData() As String

        For Each xn As XmlNode In xelMe.ChildNodes
            If (xn.NodeType <> XmlNodeType.Element OrElse xn.Name <> "item") Then Continue For

            ' A new array per item is required, because the list stores the array reference and
            ' reusing one array would make every entry the same pair.
            ReDim saData(1)

            For Each xnData As XmlNode In xn.ChildNodes
                If (xnData.NodeType <> XmlNodeType.Element) Then Continue For

                Select Case xnData.Name
                    Case "name"
                        saData(0) = xnData.InnerText
                    Case "value"
                        saData(1) = xnData.InnerText
                End Select
            Next xnData

            ' Items with a missing or empty name are dropped; a missing value is kept as Nothing.
            If (Not String.IsNullOrEmpty(saData(0))) Then m_lsData.Add(saData)
        Next xn
    End Sub

    Public Property Message() As String
        Get
            Return m_sMessage
        End Get
        Set(ByVal value As String)
            m_sMessage = value
        End Set
    End Property

    Public Sub New()
        Me.Reset()
    End Sub
    ''' <summary>
    ''' Reset runs before SetException, so the new object holds only this exception's data; a
    ''' Nothing exception gives an empty object.
    ''' </summary>
    Public Sub New(ByVal ex As Exception)
        Me.Reset()
        If (ex IsNot Nothing) Then
            Me.SetException(ex)
        End If
    End Sub

    Public Sub Reset()
        m_sMessage = Nothing
        m_sSource = Nothing
        m_sStackTrace = Nothing
        m_sType = Nothing
        m_sTypeQualified = Nothing
        If (m_lsData Is Nothing) Then
            m_lsData = New List(Of String())()
        Else
            m_lsData.Clear()
        End If
    End Sub

    Public Sub SetException(ByVal ex As Exception)
        If (ex Is Nothing) Then
            Me.Reset()
            Return
        End If

        ' Fields are overwritten but Data pairs are appended, since nothing is cleared here; for
        ' example, a WebServiceException with a Url adds the pair ("URL", url).
        m_sMessage = ex.Message.Trim()
        m_sSource = ex.Source
        m_sStackTrace = ex.StackTrace
        m_sType = ex.GetType().Name
        m_sTypeQualified = ex.GetType().FullName

        For Each de As DictionaryEntry In ex.Data
            ' Non-string keys or values are skipped, so only pairs that fit the string list are
            ' copied.
            If (TypeOf de.Key Is String AndAlso TypeOf de.Value Is String) Then
                m_lsData.Add(New String() {CStr(de.Key), CStr(de.Value)})
            End If
        Next de
    End Sub


    Public Function SerializeToXmlElement(ByVal xdc As XmlDocument) As XmlElement
        If (xdc Is Nothing) Then
            Throw New ArgumentNullException("XmlDocument")
        End If

        Dim xe As XmlElement = xdc.CreateElement("error")

        Dim xel As XmlElement = CType(xe.AppendChild(xdc.CreateElement("message")), XmlElement)
        xel.AppendChild(xdc.CreateTextNode(m_sMessage))

        xel = CType(xe.AppendChild(xdc.CreateElement("source")), XmlElement)
        xel.AppendChild(xdc.CreateTextNode(m_sSource))

        xel = CType(xe.AppendChild(xdc.CreateElement("stack_trace")), XmlElement)
        xel.AppendChild(xdc.CreateTextNode(m_sStackTrace))

        xel = CType(xe.AppendChild(xdc.CreateElement("type")), XmlElement)
        xel.AppendChild(xdc.CreateTextNode(m_sType))

        xel = CType(xe.AppendChild(xdc.CreateElement("type_qualified")), XmlElement)
        xel.AppendChild(xdc.CreateTextNode(m_sTypeQualified))

        ' The "custom_data" element is written only when pairs exist; one pair ("URL", "x")
        ' becomes custom_data count="1" holding an item with name "URL" and value "x".
        If (m_lsData.Count > 0) Then
            ' xe points at custom_data while the items are added and is set back to its parent
            ' afterwards, so the returned element is still "error".
            xe = CType(xe.AppendChild(xdc.CreateElement("custom_data")), XmlElement)
            xe.SetAttribute("count", m_lsData.Count.ToString())
            For Each saData() As String In m_lsData
                xel = CType(xe.AppendChild(xdc.CreateElement("item")), XmlElement)
                xel = CType(xel.AppendChild(xdc.CreateElement("name")), XmlElement)
                xel.AppendChild(xdc.CreateTextNode(saData(0)))
                ' Moves back from "name" to its "item", so "value" becomes a sibling of "name"
                ' rather than its child.
                xel = CType(xel.ParentNode, XmlElement)
                xel = CType(xel.AppendChild(xdc.CreateElement("value")), XmlElement)
                xel.AppendChild(xdc.CreateTextNode(saData(1)))
            Next saData
            xe = CType(xe.ParentNode, XmlElement)
        End If

        Return xe
    End Function
    Public Property Source() As String
        Get
            Return m_sSource
        End Get
        Set(ByVal value As String)
            m_sSource = value
        End Set
    End Property
    Public Property StackTrace() As String
        Get
            Return m_sStackTrace
        End Get
        Set(ByVal value As String)
            m_sStackTrace = value
        End Set
    End Property
    Public Property [Type]() As String
        Get
            Return m_sType
        End Get
        Set(ByVal value As String)
            m_sType = value
        End Set
    End Property
    Public Property TypeQualified() As String
        Get
            Return m_sTypeQualified
        End Get
        Set(ByVal value As String)
            m_sTypeQualified = value
        End Set
    End Property

    Private m_lsData As List(Of String())
    Private m_sMessage As String
    Private m_sSource As String
    Private m_sStackTrace As String
    Private m_sType As String
    Private m_sTypeQualified As String
End Class
End Namespace
