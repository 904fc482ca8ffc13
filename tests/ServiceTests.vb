Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports System.Threading
Imports ImapPusher
Imports ImapPusherService

''' <summary>
''' An IMAP server played by the test on 127.0.0.1: it greets the client, hands over each line the
''' client sends and writes the answers the test gives.
''' </summary>
Friend Class ScriptedPeer
    Private m_Listener As New TcpListener(IPAddress.Loopback, 0)
    Private m_Connection As TcpClient
    Private m_Reader As StreamReader
    Private m_Writer As StreamWriter

    Public Sub New()
        m_Listener.Start()
    End Sub

    Public ReadOnly Property Port() As Integer
        Get
            Return CType(m_Listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Public Sub Accept()
        Dim accepting As Tasks.Task(Of TcpClient) = m_Listener.AcceptTcpClientAsync()
        Assert.True(accepting.Wait(10000), "the client opened no connection")
        m_Connection = accepting.Result
        Dim stream As NetworkStream = m_Connection.GetStream()
        stream.ReadTimeout = 10000
        m_Reader = New StreamReader(stream)
        m_Writer = New StreamWriter(stream) With {.AutoFlush = True, .NewLine = ControlChars.CrLf}
        Send("* OK test server ready")
    End Sub

    ''' <summary>Reads the next line, checks its command text and returns its tag.</summary>
    Public Function Expect(ByVal pCommand As String) As String
        Dim line As String = m_Reader.ReadLine()
        Assert.Matches("^\S+ " & Regex.Escape(pCommand) & "$", line)
        Return line.Split(" "c)(0)
    End Function

    Public Function NextLine() As String
        Return m_Reader.ReadLine()
    End Function

    ''' <summary>Writes the lines at once, so that the client reads them together.</summary>
    Public Sub Send(ByVal ParamArray pLines() As String)
        m_Writer.Write(String.Join(ControlChars.CrLf, pLines) & ControlChars.CrLf)
    End Sub

    ''' <summary>Drops the connection with a reset, as a server that goes away may.</summary>
    Public Sub Drop()
        m_Connection.Client.LingerState = New LingerOption(True, 0)
        m_Connection.Client.Close()
    End Sub

    ''' <summary>Answers LOGIN, CAPABILITY and SELECT INBOX, takes the client into IDLE and returns its tag.</summary>
    Public Function LoginToIdle() As String
        Accept()
        Send(Expect("LOGIN ""user"" ""pw""") & " OK logged in")
        Send("* CAPABILITY IMAP4rev1 IDLE", Expect("CAPABILITY") & " OK done")
        Send("* 1 EXISTS", Expect("SELECT INBOX") & " OK selected")
        LoginToIdle = Expect("IDLE")
        Send("+ idling")
    End Function
End Class

Public Class ServiceTests

    ''' <summary>Runs Connect on its own thread, as the service's worker does, and keeps what ends it.</summary>
    Private Shared Function StartConnect(ByVal pClient As ImapClient, ByVal pEnded As Exception()) As Thread
        Dim worker As New Thread(Sub()
                                     Try
                                         pClient.Connect("user", "pw")
                                     Catch ex As Exception
                                         pEnded(0) = ex
                                     End Try
                                 End Sub)
        worker.IsBackground = True
        worker.Start()
        Return worker
    End Function

    <Fact>
    Public Sub S3_EachMailboxReportsItsNewExistsCount()
        ' One client a mailbox, as the service runs them: the same count on the second is news too.
        For Each peer As ScriptedPeer In {New ScriptedPeer, New ScriptedPeer}
            Dim client As New ImapClient("127.0.0.1", peer.Port, False, 10, 0, 1)
            Dim notified As New ManualResetEventSlim
            AddHandler client.NotifyMail, Sub() notified.Set()
            StartConnect(client, New Exception(0) {})

            peer.LoginToIdle()
            Assert.False(notified.Wait(500))
            peer.Send("* 1 EXISTS")
            Assert.True(notified.Wait(10000))
        Next
    End Sub

    <Fact>
    Public Sub S4_RefusedLoginEndsConnect()
        Dim peer As New ScriptedPeer
        Dim ended(0) As Exception
        Dim worker As Thread = StartConnect(New ImapClient("127.0.0.1", peer.Port, False, 10, 0, 1), ended)

        peer.Accept()
        peer.Send(peer.Expect("LOGIN ""user"" ""pw""") & " NO wrong password")
        Assert.True(worker.Join(10000))
        Assert.IsType(Of CantContinueException)(ended(0))
    End Sub

    <Fact>
    Public Sub S4_ReadTimeoutRenewsIdleAndPumpsNoLineTwice()
        Dim peer As New ScriptedPeer
        Dim client As New ImapClient("127.0.0.1", peer.Port, False, 2, 0, 1)
        Dim notified As Integer
        AddHandler client.NotifyMail, Sub() Interlocked.Increment(notified)
        StartConnect(client, New Exception(0) {})

        Dim idle As String = peer.LoginToIdle()
        ' Two counts in one read notify twice; the timeout after them brings neither back.
        peer.Send("* 2 EXISTS", "* 3 EXISTS")
        Assert.Equal("DONE", peer.NextLine())
        peer.Send(idle & " OK idle done")
        Dim line As String = peer.NextLine()
        Do While line = "DONE"
            line = peer.NextLine()
        Loop
        Assert.Matches("^IMAP\d{4} IDLE$", line)
        Assert.Equal(2, notified)
    End Sub

    <Fact>
    Public Sub S4_ByeLogsOutAndIdlesAgainOnANewSocket()
        Dim peer As New ScriptedPeer
        Dim ended(0) As Exception
        StartConnect(New ImapClient("127.0.0.1", peer.Port, False, 60, 1, 1), ended)

        peer.LoginToIdle()
        ' The old socket takes the LOGOUT and is closed.
        peer.Send("* BYE going away")
        peer.Expect("LOGOUT")
        Assert.Null(peer.NextLine())
        ' The IDLE of the old socket claims no line of the new one.
        peer.LoginToIdle()
        ' The client pauses a second after each read, so the reset has come when it takes the BYE:
        ' its LOGOUT fails, and the new socket comes all the same.
        peer.Send("* BYE going away")
        peer.Drop()
        peer.Accept()
        Assert.Null(ended(0))
    End Sub

    <Fact>
    Public Sub S2_StatusClientGetsPidThenError()
        Dim port As Integer = FreePort()
        Dim listener As New Thread(AddressOf New ListenerManager(port).WorkerThread)
        listener.Start()
        ' Tracing on, as Main sets it up: every trace line is sent on as a LOG line too.
        Dim tracing As New TimeTextWriterTraceListener(Path.Combine(NewSettingsFolder(), "trace.txt"))
        Trace.Listeners.Add(tracing)

        Using status As New TcpClient()
            Dim deadline As DateTime = DateTime.Now.AddSeconds(10)
            Do Until status.Connected
                Try
                    status.Connect(IPAddress.Loopback, port)
                Catch ex As SocketException When DateTime.Now < deadline
                    Thread.Sleep(100)
                End Try
            Loop
            status.GetStream().ReadTimeout = 10000
            Dim reader As New StreamReader(status.GetStream())
            Dim pidLine As String = "PID@S@" & Process.GetCurrentProcess().Id
            Assert.Equal(pidLine, reader.ReadLine())

            ServerManager.SendError("box", "broken")
            Dim lines As New List(Of String)
            Do
                lines.Add(reader.ReadLine())
            Loop Until lines(lines.Count - 1).StartsWith("ERROR")
            ' Trace lines of other threads may come between, each as PID and LOG.
            Assert.Equal({pidLine, "ERROR@S@box@S@broken"}, lines.Skip(lines.Count - 2).ToArray())
        End Using
        Trace.Listeners.Remove(tracing)
    End Sub

    <Fact>
    Public Sub S1_TraceLinesGoToTheFileWithATimeStamp()
        Dim file As String = Path.Combine(NewSettingsFolder(), "trace.txt")
        Dim listener As New TimeTextWriterTraceListener(file)
        listener.WriteLine("first line")
        listener.WriteLine("second line")
        listener.Close()

        Dim lines() As String = IO.File.ReadAllLines(file)
        Assert.Equal(2, lines.Length)
        Assert.Matches("^\d{4}-\d{2}-\d{2}/\d{2}:\d{2}:\d{2} first line$", lines(0))
        Assert.Matches("^\d{4}-\d{2}-\d{2}/\d{2}:\d{2}:\d{2} second line$", lines(1))
    End Sub
End Class
