''' <summary>
''' First command on each new socket: sends LOGIN with the credentials, hides the password in trace
''' and error lines, and queues CAPABILITY on OK.
''' </summary>
Public Class LoginCommand
    Inherits BaseCommand

    Private Const CMD_NAME As String = "LOGIN"
    Private m_UserName As String
    Private m_Password As String

    Public Sub New(ByVal pClient As ImapClient, ByVal pUserName As String, ByVal pPassword As String)
        MyBase.New(pClient)
        m_UserName = pUserName
        m_Password = pPassword
    End Sub

    ''' <summary>
    ''' The password here already carries the quotes Connect added, so the whole quoted value
    ''' becomes MASKED.
    ''' </summary>
    Public Overrides Sub Trace(ByVal pCmd As String)
        System.Diagnostics.Trace.WriteLine(pCmd.Replace(m_Password, "MASKED"))
    End Sub

    Public Overrides Sub Send()
        ' Credentials go out as given. Connect has already made both IMAP quoted strings.
        Dim cmd As String = CMD_NAME + " " + m_UserName + " " + m_Password
        SendCore(cmd)
    End Sub

    Public Overrides Function ProcessOK(ByVal pLine As String) As Boolean
        'Queue up the next command
        m_Client.CmdQueue.Enqueue(New CapabilitiesCommand(m_Client))
        System.Diagnostics.Trace.WriteLine("Login ok, proceeding to capabilities.")

        Return MyBase.ProcessOK(pLine)
    End Function

    ''' <summary>
    ''' Connect's loop rethrows CantContinueException, so a rejected login ends Connect rather than
    ''' reconnecting.
    ''' </summary>
    Public Overrides Function ProcessBAD(ByVal pLine As String) As Boolean
        Throw New CantContinueException("Error on login, please check credentials.", pLine.Replace(m_Password, "MASKED"))
    End Function

    Public Overrides Function ProcessNO(ByVal pLine As String) As Boolean
        Throw New CantContinueException("Login refused, please check credentials.", pLine.Replace(m_Password, "MASKED"))
    End Function
End Class
