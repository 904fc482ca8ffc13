''' <summary>
''' Second step after login: sends CAPABILITY and records whether the untagged reply lists IDLE. On
''' the tagged OK it either queues SELECT INBOX or stops.
''' </summary>
Public Class CapabilitiesCommand
    Inherits BaseCommand

    Private Const CMD_NAME As String = "CAPABILITY"
    Private m_CanIdle As Boolean = False

    Public Sub New(ByVal pClient As ImapClient)
        MyBase.New(pClient)
    End Sub

    Public Overrides Function ProcessUntagged(ByVal pLine As String) As Boolean
        If (pLine.Contains(CMD_NAME)) Then
            If (pLine.Contains("IDLE")) Then
                m_CanIdle = True
            Else
                System.Diagnostics.Trace.WriteLine("Very interessting. No *IDLE* CAPABILITY in server response. Please check server answer line:" + ControlChars.Lf + pLine)
            End If
        End If

        ' Returns True for every untagged line, matching or not, so the line goes no further down
        ' the client's running list.
        Return True
    End Function

    Public Overrides Sub Send()
        SendCore(CMD_NAME)
    End Sub

    Public Overrides Function ProcessOK(ByVal pLine As String) As Boolean
        If (m_CanIdle) Then
            Dim selectCmd As New SelectInboxCommand(m_Client)
            m_Client.CmdQueue.Enqueue(selectCmd)
        Else
            ' This is a plain Exception, not CantContinueException, so Connect's read loop catches
            ' it, logs out and reconnects instead of rethrowing.
            Throw New Exception("The server doesn't support IMAP IDLE in CAPABILITY command ? Please check this line: " + ControlChars.Lf + pLine)
        End If

        Return MyBase.ProcessOK(pLine)
    End Function

    Public Overrides Function ProcessNO(ByVal pLine As String) As Boolean
        Throw New CantContinueException("Capabilities refused, can't continue", pLine)
    End Function

    Public Overrides Function ProcessBAD(ByVal pLine As String) As Boolean
        Throw New CantContinueException("Capabilities error, can't continue", pLine)
    End Function
End Class
