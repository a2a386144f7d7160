Option Explicit On
Option Strict On

Imports System.Xml

Namespace AfW21

  ''' <summary>
  ''' Serialization manager for all correspondence types (requests and responses).
  ''' </summary>
  ''' <remarks>It's not easy to impose good encpsulation on a client that already
  ''' has its own data structures. So we allow direct access to member objects
  ''' (rather than doing lengthy but unnecessary redundant copies), but provide leverage to
  ''' access member properties via shortcuts.
  ''' However, since our content is often mirrored on a client, and sometimes on a server,
  ''' it can be confusing to know who "owns" the data content. See commentary about ALLOWED data paths.
  ''' </remarks>
  Friend Class Correspondence


#Region "Private Methods"


#Region "Private Members"
  Private m_rqs As Requests
  Private m_rsps As Responses
#End Region

#End Region

#Region "Public Interfaces"


#Region "Public Methods"

    Public Sub DeserializeFromXmlElement(ByVal xelMe As XmlElement)

      ' Parameter checks

      If xelMe Is Nothing Then Throw (New ArgumentNullException("XmlElement"))

      ' Clearing first means a section absent from the element comes back empty instead of keeping
      ' earlier contents.
      Me.Reset()

      ' A failure partway through clears both collections again before rethrowing, so callers
      ' never see a half-read state.
      Try

        Dim xn As XmlNode
        For Each xn In xelMe.ChildNodes
          ' Text, comment and whitespace nodes are skipped.
          If xn.NodeType = XmlNodeType.Element Then
            ' Child elements with other names are ignored without error.
            Select Case xn.Name

              Case "requests"

                m_rqs.DeserializeFromXmlElement(CType(xn, XmlElement))

              Case "responses"

                m_rsps.DeserializeFromXmlElement(CType(xn, XmlElement))

            End Select
          End If
        Next

      Catch ex As Exception

        ' Return state
        Me.Reset()

        ' Re-throw exception
        Throw

      End Try

    End Sub

    Public Sub New()

      ' Both collections exist from construction on, so the properties never return Nothing.
      Reset()

    End Sub


    Public ReadOnly Property Requests() As Requests
      Get
        Return (m_rqs)
      End Get
    End Property

    Public Sub Reset()

      ' Reset counters in all our sub components.
      ' Note that this resets counts, it does not release
      ' other object references.

      If m_rqs Is Nothing Then
        m_rqs = New Requests()
      Else
        ' The instance is reset in place, so references already taken through Requests stay
        ' attached to this object.
        m_rqs.Reset()
      End If

      If m_rsps Is Nothing Then
        m_rsps = New Responses()
      Else
        m_rsps.Reset()
      End If

    End Sub

    Public ReadOnly Property Responses() As Responses
      Get
        Return (m_rsps)
      End Get
    End Property

    Public Function SerializeToXmlElement(ByVal xdc As XmlDocument) As XmlElement

      ' Parameter checks

      If xdc Is Nothing Then Throw (New ArgumentNullException("XmlDocument"))

      Dim xelMe As XmlElement = xdc.CreateElement("correspondence")
      ' Empty collections write no child; reading the result back still gives empty collections
      ' through the initial Reset.
      If m_rqs.Count <> 0 Then xelMe.AppendChild(m_rqs.SerializeToXmlElement(xdc))
      If m_rsps.Count <> 0 Then xelMe.AppendChild(m_rsps.SerializeToXmlElement(xdc))

      Return xelMe

    End Function

#End Region

#End Region

  End Class
End Namespace
