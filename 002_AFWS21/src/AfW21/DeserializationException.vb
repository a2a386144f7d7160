Option Explicit On
Option Strict On

Namespace AfW21

  ''' <summary>
  ''' Thrown when deserialization of data cannot be completed successfully.
  ''' </summary>
  Friend Class DeserializationException
    Inherits Exception

#Region "Private Members"
    Private Const MY_MSG As String = "Deserialization failure."
    ''' <summary>
    ''' Every constructor sets this same HResult, so callers can recognise the error by code.
    ''' </summary>
    Private Const MY_HRESULT As Integer = &H80040898
    Private m_sMissingItem As String
#End Region

#Region "Properties"
    Public Property MissingItem() As String
      Set(Value As String)
        m_sMissingItem = Value
        ' Keeps the "Missing item" Data entry in step when the property is set after construction.
        UpdateMyBaseData()
      End Set
      Get
        MissingItem = m_sMissingItem
      End Get
    End Property
#End Region

#Region "Public Methods"

#Region "Constructors"
    Public Sub New()
      MyBase.New(MY_MSG)
      MyBase.HResult = MY_HRESULT
      UpdateMyBaseData()
    End Sub
    Public Sub New(sMissingItem As String)
      ' With Nothing the message simply ends after the colon.
      MyBase.New("Invalid or missing item: " & sMissingItem)
      MyBase.HResult = MY_HRESULT
      m_sMissingItem = sMissingItem
      UpdateMyBaseData()
    End Sub

    Public Sub New(sMessage As String, exInner As Exception)
      MyBase.New(sMessage, exInner)
      MyBase.HResult = MY_HRESULT
      UpdateMyBaseData()
    End Sub
#End Region

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Copies MissingItem into Data. Any error is swallowed so building the exception never raises
    ''' another.
    ''' </summary>
    Private Sub UpdateMyBaseData()

      ' please note that we can't log anything here, because EVENTS ARE ASSOCIATED WITH
      ' SERVER CREDENTIALS THAT WE DON'T HAVE.

      Try
        With MyBase.Data
          ' An empty or Nothing item adds no entry and leaves any earlier entry in place.
          If Not String.IsNullOrEmpty(m_sMissingItem) Then .Item("Missing item") = m_sMissingItem
        End With
      Catch ex As Exception
        ' appropriate handling: ignore the data
      End Try

    End Sub

#End Region

  End Class
End Namespace
