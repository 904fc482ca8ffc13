''' <summary>
''' Base for every IMAP command: each instance gets its own tag, writes tagged command lines through
''' the client, and sorts each reply line it is handed. Process sends untagged and continuation
''' lines to overridable hooks, and strips the tag from this command's own tagged lines before
''' choosing the OK, BAD, NO or other-response hook. A hook returns True when it consumes a line,
''' and the client's ProcessLine then stops offering that line to later running commands.
''' IsCompleted lets ProcessLine drop the command.
''' </summary>
Public MustInherit Class BaseCommand
    Implements ICommand

    Protected m_Prefix As String
    Protected m_Client As ImapClient
    Protected m_IsCompleted As Boolean

    Public Sub New(ByVal pClient As ImapClient)
        m_Client = pClient
        ' The tag is the next index with a literal IMAP and four padded digits, so index 7 gives
        ' IMAP0007.
        m_Prefix = CommandIndex.GetNextIndex().ToString("IMAP0000")
    End Sub

    Public Overridable ReadOnly Property IsCompleted() As Boolean Implements ICommand.IsCompleted
        Get
            Return m_IsCompleted
        End Get
    End Property

    Public MustOverride Sub Send() Implements ICommand.Send

    Public Function Process(ByVal pLine As String) As Boolean Implements ICommand.Process

        ' Untagged and continuation lines are tested before the tag, so any running command can
        ' claim them through its hooks.
        If (pLine.StartsWith("*")) Then
            Return ProcessUntagged(pLine)
        End If

        If (pLine.StartsWith("+")) Then
            Return ProcessContinuation(pLine)
        End If

        If (pLine.StartsWith(m_Prefix)) Then
            ' Drops the tag and the space after it, so IMAP0007 OK done becomes OK done. A line
            ' that is only the tag makes Substring throw.
            pLine = pLine.Substring(m_Prefix.Length + 1, pLine.Length - (m_Prefix.Length + 1))

            If (pLine.StartsWith("OK")) Then
                System.Diagnostics.Trace.WriteLine("processing ok")
                Return ProcessOK(pLine)
            End If

            If (pLine.StartsWith("BAD")) Then
                System.Diagnostics.Trace.WriteLine("processing bad")
                Return ProcessBAD(pLine)
            End If
            If (pLine.StartsWith("NO")) Then
                System.Diagnostics.Trace.WriteLine("processing no")
                Return ProcessNO(pLine)
            End If

            System.Diagnostics.Trace.WriteLine("processing response")
            Return ProcessResponse(pLine)
        End If

        ' Lines tagged for another command are left for the next running command.
        Return False
    End Function

    Public Overridable Function ProcessOK(ByVal pLine As String) As Boolean
        m_IsCompleted = True
        Return True
    End Function

    Public Overridable Function ProcessBAD(ByVal pLine As String) As Boolean
        m_IsCompleted = True
        Return True
    End Function

    Public Overridable Function ProcessNO(ByVal pLine As String) As Boolean
        m_IsCompleted = True
        Return True
    End Function

    Public Overridable Function ProcessResponse(ByVal pLine As String) As Boolean
        Return False
    End Function

    Public Overridable Function ProcessUntagged(ByVal pLine As String) As Boolean
        Return False
    End Function

    Public Overridable Function ProcessContinuation(ByVal pLine As String) As Boolean
        Return False
    End Function

    Public Overridable Sub Trace(ByVal pCmd As String)
        System.Diagnostics.Trace.WriteLine("Sending: " + pCmd)
    End Sub

    Public Overridable Sub Debugger(ByVal pCmd As String)
        MsgBox("Sending: " + pCmd, MsgBoxStyle.Information, "Debugger")
    End Sub

    Public Sub SendCore(ByVal pCmd As String)
        ' Example: IMAP0007 CAPABILITY followed by CRLF.
        Dim cmdText As String = m_Prefix + " " + pCmd + ControlChars.CrLf
        Trace(cmdText)
        m_Client.Send(cmdText)
    End Sub
End Class
