' Keeps the mailbox in IMAP IDLE: sends IDLE, marks idling on the server's continuation, and
' raises a mail notification for each untagged EXISTS count that differs from the client's last
' count. RefreshSocketReset ends the idle with DONE and queues a fresh IdleCommand, which
' ImapClient sends when it next drains its queue.
Imports System.Text.RegularExpressions

Public Class IdleCommand
    Inherits BaseCommand

    Private Const CMD_NAME As String = "IDLE"
    Private m_Idling As Boolean
    ''' <summary>
    ''' Shared by all instances, so an old and a new IdleCommand never run these locked blocks at
    ''' once.
    ''' </summary>
    Private Shared m_Lock As New Object

    Public Sub New(ByVal pClient As ImapClient)
        MyBase.New(pClient)
        m_Idling = False
    End Sub

    Public Overrides Function ProcessContinuation(ByVal pLine As String) As Boolean
        SyncLock m_Lock
            m_Idling = True
            Return True
        End SyncLock
    End Function

    Public Sub RefreshSocketReset()
        System.Diagnostics.Trace.WriteLine("refreshing socket idle")
        Dim doneCmd As New DoneCommand(m_Client)
        doneCmd.Send()
        m_IsCompleted = True

        Dim newidleCmd As New IdleCommand(m_Client)
        m_Client.CmdQueue.Enqueue(newidleCmd)
    End Sub

    Public Overrides Function ProcessUntagged(ByVal pLine As String) As Boolean
        SyncLock m_Lock

            If (pLine.Contains("EXISTS")) Then
                System.Diagnostics.Trace.WriteLine("exist arrived")

                'Materialize we have a new mail, so lets raise the notification.

                'current is the latest returned line
                Dim current As Match = Regex.Match(pLine, "\s+(?<num>\d+)\s+EXISTS")
                ' For * 23 EXISTS, num is 23.
                Dim existCount As Long = CLng(current.Result("${num}"))

                System.Diagnostics.Trace.WriteLine("new mailbox count: " + existCount.ToString())
                ' m_Exists starts at -1, so the first count notifies. A count of 23 followed by 24
                ' notifies, and 24 again does not.
                If (existCount <> m_Client.m_Exists) Then
                    m_Client.RaiseNotifyMail()
                End If

                m_Client.m_Exists = existCount
            End If

            Return True
        End SyncLock
    End Function

    Public Overrides Sub Send()
        SyncLock m_Lock
            SendCore(CMD_NAME)
        End SyncLock
    End Sub
End Class
