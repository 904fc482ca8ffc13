''' <summary>
''' What the service last reported for one mailbox: the errors counted with the last one's text,
''' and when it was last healthy.
''' </summary>
Public Class StatusInfo
    Private m_NumErrors As Integer
    Private m_LastError As String
    Private m_LastHealthy As DateTime

    Public ReadOnly Property NumErrors() As Integer
        Get
            Return m_NumErrors
        End Get
    End Property
    Public ReadOnly Property LastError() As String
        Get
            Return m_LastError
        End Get
    End Property
    Public ReadOnly Property LastHealthy() As DateTime
        Get
            Return m_LastHealthy
        End Get
    End Property

    Public Sub AddError(ByVal pInfo As String)
        m_NumErrors += 1
        m_LastError = pInfo
    End Sub

    Public Sub AddHealthy()
        m_LastHealthy = DateTime.Now
    End Sub
End Class
