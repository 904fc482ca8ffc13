''' <summary>
''' Third step: sends SELECT INBOX once CAPABILITY has shown IDLE support. BAD and NO end Connect
''' through CantContinueException.
''' </summary>
Public Class SelectInboxCommand
    Inherits BaseCommand

    Private Const CMD_NAME As String = "SELECT"
    Private Const INBOX As String = "INBOX"

    Public Sub New(ByVal pClient As ImapClient)
        MyBase.New(pClient)
    End Sub

    Public Overrides Sub Send()
        SendCore(CMD_NAME + " " + INBOX)
    End Sub

    ''' <summary>
    ''' Queues IDLE, and ImapClient sends it after this line, once the inbox is selected.
    ''' </summary>
    Public Overrides Function ProcessOK(ByVal pLine As String) As Boolean

        'everything started, time to idle !
        m_Client.CmdQueue.Enqueue(New IdleCommand(m_Client))
        Return MyBase.ProcessOK(pLine)
    End Function

    Public Overrides Function ProcessBAD(ByVal pLine As String) As Boolean
        Throw New CantContinueException("Error selecting inbox.", pLine)
    End Function

    Public Overrides Function ProcessNO(ByVal pLine As String) As Boolean
        Throw New CantContinueException("Selecting inbox refused.", pLine)
    End Function
End Class
