' Defines two exception types: one for deserialization failures, which carries a fixed HRESULT and
' can name the missing item in its message and in its Data dictionary, and a plain one for
' rejected input.
Option Strict On
Option Explicit On

Friend Class DeserializationException
    Inherits System.Exception
    Private Const MY_MSG As String = "Deserialization failure."
    Private Const MY_HRESULT As Integer = &H80040898
    Private m_sMissingItem As String
    Public Property MissingItem() As String
        Get
            Return m_sMissingItem
        End Get
        Set(ByVal value As String)
            m_sMissingItem = value
            ' The setter re-runs UpdateMyBaseData so the Data entry follows the new value; a null
            ' or empty value leaves any earlier entry unchanged.
            UpdateMyBaseData()
        End Set
    End Property

    Public Sub New()
        MyBase.New(MY_MSG)
        MyBase.HResult = MY_HRESULT
        ' No item is known here, so this call adds no Data entry.
        UpdateMyBaseData()
    End Sub

    Public Sub New(ByVal sMissingItem As String)
        MyBase.New("Invalid or missing item: " & sMissingItem)
        MyBase.HResult = MY_HRESULT
        m_sMissingItem = sMissingItem
        UpdateMyBaseData()
    End Sub

    Public Sub New(ByVal sMessage As String, ByVal exInner As System.Exception)
        MyBase.New(sMessage, exInner)
        MyBase.HResult = MY_HRESULT
        UpdateMyBaseData()
    End Sub

    Private Sub UpdateMyBaseData()
        Try
            Dim MyD As System.Collections.IDictionary = MyBase.Data
            ' The item is stored under the key "Missing item" only when it is non-empty, and any
            ' error from the dictionary is swallowed by the empty Catch.
            If Not String.IsNullOrEmpty(m_sMissingItem) Then MyD.Item("Missing item") = m_sMissingItem
            MyD = Nothing
        Catch
        End Try
    End Sub
End Class

''' <summary>
''' Holds no extra state, and each constructor passes its arguments straight to System.Exception.
''' </summary>
Friend Class InputValidationException
    Inherits System.Exception

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal sMessage As String)
        MyBase.New(sMessage)
    End Sub

    Public Sub New(ByVal sMessage As String, ByVal exInner As System.Exception)
        MyBase.New(sMessage, exInner)
    End Sub
End Class
