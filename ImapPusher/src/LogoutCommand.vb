''' <summary>
''' Connect sends this on the old socket before it opens a new one after a read error.
''' </summary>
Public Class LogoutCommand
    Inherits BaseCommand

    Private Const CMD_NAME As String = "LOGOUT"

    Public Sub New(ByVal pClient As ImapClient)
        MyBase.New(pClient)
    End Sub

    ''' <summary>
    ''' Traces the full line, since LOGOUT carries no credentials.
    ''' </summary>
    Public Overrides Sub Trace(ByVal pCmd As String)
        System.Diagnostics.Trace.WriteLine(pCmd)
    End Sub

    ''' <summary>
    ''' Connect closes the old socket right after this, and SetUpSocket then clears CmdQueue and the
    ''' running commands, this one included.
    ''' </summary>
    Public Overrides Sub Send()
        SendCore(CMD_NAME)
    End Sub

    Public Overrides Function ProcessOK(ByVal pLine As String) As Boolean
        'Queue up the next command
        m_Client.CmdQueue.Enqueue(New CapabilitiesCommand(m_Client))
        System.Diagnostics.Trace.WriteLine("Logout ok, proceeding closing socket.")

        Return MyBase.ProcessOK(pLine)
    End Function

    Public Overrides Function ProcessBAD(ByVal pLine As String) As Boolean
        Throw New CantContinueException("Error on logout, please check credentials.", pLine)
    End Function

    Public Overrides Function ProcessNO(ByVal pLine As String) As Boolean
        Throw New CantContinueException("Logout refused, please check credentials.", pLine)
    End Function
End Class
