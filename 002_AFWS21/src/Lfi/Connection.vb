' Manages one session to a repository through the LFSO80Lib COM library. Server, Repository, Port
' and Credentials are set while the object is closed. Open resolves the server (by name, or by
' name and port when Port is nonzero), looks up the database, creates a connection named after the
' assembly title, applies the decoded credentials and then creates the session. Close and Dispose
' end the session and drop both COM references; Reset also clears the settings.
Imports System.Security.Cryptography
Imports System.Text

Namespace Lfi
Friend Class Connection
    Implements IDisposable

    Private m_cn As LFSO80Lib.LFConnection
    Private m_db As LFSO80Lib.LFDatabase
    Private m_sCredentials As String
    Private m_nPort As Integer
    Private m_sRepository As String
    Private m_sServer As String
    Private m_bDisposed As Boolean

    ''' <summary>
    ''' Terminates the session only if it is still live; if anything throws, both references are
    ''' dropped anyway, so the object reads as closed.
    ''' </summary>
    Public Sub Close()
        Try
            If (m_db IsNot Nothing) Then
                m_db = Nothing
            End If

            If (m_cn IsNot Nothing) Then
                If (Not m_cn.IsTerminated) Then
                    m_cn.Terminate()
                End If
                m_cn = Nothing
            End If
        Catch ex As Exception
            m_db = Nothing
            m_cn = Nothing
        End Try
    End Sub

    Public Property Credentials() As String
        Get
            Return m_sCredentials
        End Get
        Set(ByVal value As String)
            ' Changing this setting while open throws InvalidOperationException, because the
            ' settings are read only by Open.
            Me.ExceptionObjectOpen()

            m_sCredentials = value
        End Set
    End Property

    Public ReadOnly Property Database() As LFSO80Lib.LFDatabase
        Get
            Return m_db
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    ''' <summary>
    ''' Runs Close at most once; with bDisposing False no COM calls are made and only the flag is
    ''' set.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal bDisposing As Boolean)
        If (m_bDisposed) Then Return

        If (bDisposing) Then
            Me.Close()
        End If

        m_bDisposed = True
    End Sub
    Protected ReadOnly Property Disposed() As Boolean
        Get
            Return m_bDisposed
        End Get
    End Property

    Private Sub ExceptionObjectClosed()
        If (Not Me.IsOpen()) Then
            Throw New System.InvalidOperationException(AfW21.ERM_OBJ_CLOSED)
        End If
    End Sub
    Private Sub ExceptionObjectOpen()
        If (Me.IsOpen()) Then
            Throw New System.InvalidOperationException(AfW21.ERM_OBJ_OPEN)
        End If
    End Sub

    ''' <summary>
    ''' Open means a connection object exists and is not terminated; a missing object or a failing
    ''' COM check yields False.
    ''' </summary>
    Public ReadOnly Property IsOpen() As Boolean
        Get
            Try
                If (m_cn IsNot Nothing) Then
                    Return (Not m_cn.IsTerminated)
                End If
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    Public Sub New()
        Me.Reset()
    End Sub

    Public Sub Open()
        Me.ExceptionObjectOpen()

        If (String.IsNullOrEmpty(m_sServer)) Then Throw New ArgumentNullException("Server")
        If (String.IsNullOrEmpty(m_sRepository)) Then Throw New ArgumentNullException("Repository")

        Try
            Dim lfsoApp As LFSO80Lib.LFApplication = New LFSO80Lib.LFApplicationClass()
            Dim lfsoSv As LFSO80Lib.LFServer
            ' Port 0 means no explicit port, so the server is found by name alone.
            If (m_nPort = 0) Then
                lfsoSv = lfsoApp.GetServerByName(m_sServer)
            Else
                lfsoSv = lfsoApp.GetServerByNameAndPort(m_sServer, m_nPort)
            End If

            m_db = lfsoSv.GetDatabaseByName(m_sRepository)
            m_cn = New LFSO80Lib.LFConnectionClass()

            Dim ai As New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(Me.GetType().Assembly)
            m_cn.ApplicationName = ai.Title

            If (Not String.IsNullOrEmpty(m_sCredentials)) Then
                Me.SetCredentials()
            End If

            ' Credentials are applied before Create, because the user name and password must be on
            ' the connection when the session starts.
            m_cn.Create(m_db)
        Catch ex As Exception
            ' Close discards the database and connection made so far, leaving the object closed
            ' for another attempt.
            Me.Close()
            Throw
        End Try
    End Sub

    Public Property Port() As Integer
        Get
            Return m_nPort
        End Get
        Set(ByVal value As Integer)
            m_nPort = value
        End Set
    End Property
    Public Property Repository() As String
        Get
            Return m_sRepository
        End Get
        Set(ByVal value As String)
            Me.ExceptionObjectOpen()

            ' Trimmed, so surrounding spaces never reach the lookup; an all-space value then fails
            ' the empty check in Open.
            m_sRepository = value.Trim()
        End Set
    End Property

    Public Sub Reset()
        Me.Close()

        m_sCredentials = Nothing
        m_nPort = 0
        m_sRepository = Nothing
        m_sServer = Nothing
    End Sub
    Public Property Server() As String
        Get
            Return m_sServer
        End Get
        Set(ByVal value As String)
            Me.ExceptionObjectOpen()

            m_sServer = value.Trim()
        End Set
    End Property

    ''' <summary>
    ''' Credentials take the form user;password, where each part is Base64 of UTF-16 bytes protected
    ''' with DPAPI at machine scope using the entropy below. Without a semicolon, the whole string
    ''' is the user name and the password is left as it is. A leading semicolon sets nothing, and an
    ''' empty part after the semicolon sets Password to Nothing.
    ''' </summary>
    Private Sub SetCredentials()
        Dim ue As New UnicodeEncoding()
        ' The same 15 entropy bytes must have been used when the credentials were protected, or
        ' Unprotect fails.
        Dim baEntropy(14) As Byte
        Dim baBuffer() As Byte = Nothing
        ' Entropy placeholder: set the deployment's own 15 entropy bytes here.
        baEntropy(0) = 0 : baEntropy(1) = 0 : baEntropy(2) = 0 : baEntropy(3) = 0
        baEntropy(4) = 0 : baEntropy(5) = 0 : baEntropy(6) = 0 : baEntropy(7) = 0
        baEntropy(8) = 0 : baEntropy(9) = 0 : baEntropy(10) = 0 : baEntropy(11) = 0
        baEntropy(12) = 0 : baEntropy(13) = 0 : baEntropy(14) = 0

        Try
            Dim nIndex As Integer

            If (String.IsNullOrEmpty(m_sCredentials)) Then
                m_cn.UserName = Nothing
                m_cn.Password = Nothing
                Return
            End If

            nIndex = m_sCredentials.IndexOf(";")

            Select Case nIndex
                Case 0
                    Return
                Case -1
                    baBuffer =
                        Convert.FromBase64String(m_sCredentials)
                    baBuffer =
                        ProtectedData.Unprotect(baBuffer, baEntropy, DataProtectionScope.LocalMachine)
                    m_cn.UserName =
                        ue.GetString(baBuffer)

                    ' Each decrypted buffer is zeroed once it is read, and Finally zeroes whatever
                    ' is left, plus the entropy.
                    Array.Clear(baBuffer, 0, baBuffer.Length)
                Case Else
                    baBuffer =
                        Convert.FromBase64String(m_sCredentials.Substring(0, nIndex))
                    baBuffer =
                        ProtectedData.Unprotect(baBuffer, baEntropy, DataProtectionScope.LocalMachine)
                    m_cn.UserName =
                        ue.GetString(baBuffer)

                    Array.Clear(baBuffer, 0, baBuffer.Length)

                    baBuffer =
                        Convert.FromBase64String(m_sCredentials.Substring(nIndex + 1))
                    If (baBuffer.Length <> 0) Then
                        baBuffer =
                            ProtectedData.Unprotect(baBuffer, baEntropy, DataProtectionScope.LocalMachine)
                        m_cn.Password =
                            ue.GetString(baBuffer)

                        Array.Clear(baBuffer, 0, baBuffer.Length)
                    Else
                        m_cn.Password = Nothing
                    End If

            End Select
            baBuffer = Nothing
        Catch ex As Exception
            Throw
        Finally
            If (baBuffer IsNot Nothing) Then Array.Clear(baBuffer, 0, baBuffer.Length)
            Array.Clear(baEntropy, 0, baEntropy.Length)
        End Try
    End Sub
End Class
End Namespace
