' Exception type for service failures that always carries one fixed HResult. When given a URL, it
' copies the URL into Exception.Data under the key "URL", so the URL travels with the standard
' Data dictionary.
Namespace AfW21
Friend Class WebServiceException
    Inherits Exception

    Private Const MY_MSG As String = "General service error."
    Private Const MY_HRESULT As Int32 = &H800408A0

    Public Sub New()
        MyBase.New(MY_MSG)
        Me.HResult = MY_HRESULT

        UpdateMyBaseData()
    End Sub
    Public Sub New(ByVal sMessage As String)
        MyBase.New(sMessage)
        Me.HResult = MY_HRESULT

        UpdateMyBaseData()
    End Sub
    ''' <summary>
    ''' The URL must be stored before UpdateMyBaseData runs, or no "URL" entry is written.
    ''' </summary>
    Public Sub New(ByVal sMessage As String, ByVal sUrl As String)
        MyBase.New(sMessage)
        Me.HResult = MY_HRESULT

        m_sUrl = sUrl
        UpdateMyBaseData()
    End Sub
    Public Sub New(ByVal sMessage As String, ByVal exInner As Exception)
        MyBase.New(sMessage, exInner)
        Me.HResult = MY_HRESULT

        UpdateMyBaseData()
    End Sub
    Public Sub New(ByVal sMessage As String, ByVal sUrl As String, ByVal exInner As Exception)
        MyBase.New(sMessage, exInner)
        Me.HResult = MY_HRESULT

        m_sUrl = sUrl
        UpdateMyBaseData()
    End Sub

    ''' <summary>
    ''' Any error while writing Data is swallowed; setting Url after construction does not update
    ''' Data, since this runs only from the constructors.
    ''' </summary>
    Private Sub UpdateMyBaseData()
        Try
            With MyBase.Data
                If (Not String.IsNullOrEmpty(m_sUrl)) Then
                    .Item("URL") = m_sUrl
                End If
            End With
        Catch ex As Exception
        End Try
    End Sub

    Public Property Url() As String
        Get
            Return m_sUrl
        End Get
        Set(ByVal value As String)
            m_sUrl = value
        End Set
    End Property
    Private m_sUrl As String
End Class
End Namespace
