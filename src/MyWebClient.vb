''' <summary>
''' Wraps the framework web client so that each request it creates carries a per-instance timeout in
''' milliseconds, 60000 by default. The value is set through the constructor or the Timeout property
''' and applied in GetWebRequest.
''' </summary>
Public Class MyWebClient
    Inherits System.Net.WebClient

    Private m_timeout As Integer = 60000

    Public Property Timeout() As Integer
        Get
            Return m_timeout
        End Get
        Set(ByVal value As Integer)
            m_timeout = value
        End Set
    End Property

    Public Sub New()
    End Sub
    Public Sub New(ByVal timeout As Integer)
        m_timeout = timeout
    End Sub

    Protected Overrides Function GetWebRequest(ByVal address As System.Uri) As System.Net.WebRequest
        Dim wr As System.Net.WebRequest = MyBase.GetWebRequest(address)
        wr.Timeout = m_timeout
        Return wr
    End Function
End Class
