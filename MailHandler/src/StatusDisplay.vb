''' <summary>
''' Shows a service's error count, last healthy time, last error and process ID on a form; callers
''' set StatusInfo and PID first, and the Load handler copies them into its controls only once.
''' </summary>
Public Class StatusDisplay

    Public Property StatusInfo() As StatusInfo
        Set(ByVal value As StatusInfo)
            m_StatusInfo = value
        End Set
        Get
            Return m_StatusInfo
        End Get
    End Property
    Private m_StatusInfo As StatusInfo

    Public Property PID() As Integer
        Set(ByVal value As Integer)
            m_PID = value
        End Set
        Get
            Return m_PID
        End Get
    End Property
    Private m_PID As Integer


    ''' <summary>
    ''' StatusInfo must be assigned before the form loads, because this handler reads its members.
    ''' </summary>
    Private Sub StatusDisplay_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        lblNumErrors.Text = "Num Errors: " & Me.StatusInfo.NumErrors
        lblHealth.Text = "Last Healthy: " & Me.StatusInfo.LastHealthy
        txtLastError.Text = "Last Error: " & Me.StatusInfo.LastError
        ' PID shows 0 if it was never set.
        lblServicePID.Text = "Service PID: " & PID.ToString()
    End Sub

    Private Sub txtLastError_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtLastError.TextChanged

    End Sub
End Class
