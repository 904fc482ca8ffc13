''' <summary>
''' Ends an IDLE by sending a bare, untagged DONE line straight to the client, bypassing SendCore's
''' tag.
''' </summary>
Public Class DoneCommand
    Inherits BaseCommand

    Public Sub New(ByVal pClient As ImapClient)
        MyBase.New(pClient)
    End Sub

    Public Overrides Sub Send()
        Trace("DONE" + ControlChars.CrLf)
        m_Client.Send("DONE" + ControlChars.CrLf)
    End Sub
End Class
