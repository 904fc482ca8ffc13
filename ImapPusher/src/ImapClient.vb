Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Threading

''' <summary>
''' Owns one native socket, either SSL or plain. Running commands are offered each server line, and
''' commands in CmdQueue are sent after each processed line.
''' </summary>
Public Class ImapClient

    Private m_Server As String
    Private m_Port As Integer
    Private m_PortSSL As Boolean
    Private m_Buffer As String
    ''' <summary>
    ''' Commands already sent and waiting for their reply. A command is removed once IsCompleted is
    ''' True.
    ''' </summary>
    Private m_RunningCommands As New List(Of ICommand)
    Private m_CmdQueue As New Queue(Of ICommand)
    Private m_UserName, m_Password As String

    'Refresh timings
    Private m_RefreshSocketReset As Integer
    ''' <summary>
    ''' Seconds to sleep between reads. m_RefreshSocketReset is also seconds, used both as the recv
    ''' timeout and as the idle refresh interval.
    ''' </summary>
    Private m_RefreshSocketRead As Integer
    Private m_RefreshConnection As Integer

    'refresh checks
    ''' <summary>
    ''' The last EXISTS count of this client's mailbox, kept across idle refreshes. Starting at -1
    ''' makes the first count always notify.
    ''' </summary>
    Friend m_Exists As Long = -1

    Public Event NotifyMail()

    Public ReadOnly Property CmdQueue() As Queue(Of ICommand)
        Get
            Return m_CmdQueue
        End Get
    End Property

    Public Sub New(ByVal pServer As String, ByVal pPort As Integer, ByVal pPortSSL As Boolean, ByVal pRefreshSocketReset As Integer, ByVal pRefreshSocketRead As Integer, ByVal pRefreshConnection As Integer)
        m_Server = pServer
        m_Port = pPort
        m_PortSSL = pPortSSL
        m_RefreshSocketReset = pRefreshSocketReset
        m_RefreshSocketRead = pRefreshSocketRead
        m_RefreshConnection = pRefreshConnection

    End Sub

    <DllImport("SSLLib")> _
    Public Shared Function sslsocketclose(ByVal pSocket As Integer, ByRef pError As Integer) As Integer
    End Function

    <DllImport("SSLLib")> _
    Public Shared Function sslsocket(ByVal pHostName As String, ByVal pPort As Integer, ByVal pErrorString As StringBuilder) As Integer
    End Function

    <DllImport("SSLLib")> _
    Public Shared Function sslsend(ByVal pSocket As Integer, ByVal pBuffer As String, ByRef pError As Integer) As Integer
    End Function

    <DllImport("SSLLib")> _
    Public Shared Function sslrecv(ByVal pSocket As Integer, ByVal pBuffer As StringBuilder, ByVal pTimeoutSeconds As Integer, ByRef pError As Integer) As Integer
    End Function

    <DllImport("SSLLib")> _
    Public Shared Function PLAINsocketclose(ByVal pSocket As Integer, ByRef pError As Integer) As Integer
    End Function

    <DllImport("SSLLib")> _
    Public Shared Function PLAINsocket(ByVal pHostName As String, ByVal pPort As Integer, ByVal pErrorString As StringBuilder) As Integer
    End Function

    <DllImport("SSLLib")> _
    Public Shared Function PLAINsend(ByVal pSocket As Integer, ByVal pBuffer As String, ByRef pError As Integer) As Integer
    End Function

    <DllImport("SSLLib")> _
    Public Shared Function PLAINrecv(ByVal pSocket As Integer, ByVal pBuffer As StringBuilder, ByVal pTimeoutSeconds As Integer, ByRef pError As Integer) As Integer
    End Function

    ''' <summary>
    ''' Blocks up to m_RefreshSocketReset seconds. A return of 0 throws TimeoutException, and a
    ''' negative return throws Exception. One call may hold part of a line or several lines, so
    ''' ReadPump joins them.
    ''' </summary>
    Public Function Read() As String
        Dim sb As New StringBuilder(1024)
        Dim retVal As Integer
        Dim pError As Integer = 0
        retVal = -1
        If m_PortSSL Then
            retVal = sslrecv(m_Socket, sb, m_RefreshSocketReset, pError)
        Else
            retVal = PLAINrecv(m_Socket, sb, m_RefreshSocketReset, pError)
        End If

        System.Diagnostics.Trace.WriteLine("Read Socket: " + sb.ToString())

        'throw a timeout exception if needed.
        If retVal = 0 Then
            System.Diagnostics.Trace.WriteLine("Read Socket: timeout")
            Throw New TimeoutException()
        End If

        If retVal < 0 Then
            System.Diagnostics.Trace.WriteLine("Read Socket: error on recv. " + pError.ToString())
            Throw New System.Exception("Read Socket: error on recv. " + pError.ToString())
        End If

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' A negative native return throws. Otherwise the error code is only traced.
    ''' </summary>
    Public Sub Send(ByVal pBuffer As String)
        Dim retVal As Integer
        Dim pError As Integer = 0
        retVal = -1
        If m_PortSSL Then
            retVal = sslsend(m_Socket, pBuffer, pError)
        Else
            retVal = PLAINsend(m_Socket, pBuffer, pError)
        End If

        If retVal < 0 Then
            System.Diagnostics.Trace.WriteLine("socket error on send. " + pError.ToString())
            Throw New Exception("socket error on send. " + pError.ToString())
        End If

        System.Diagnostics.Trace.WriteLine("socket on send: " + pError.ToString())
    End Sub

    Private m_Socket As Integer

    ''' <summary>
    ''' Clears the commands queued or running on the old connection, whose replies can't come on
    ''' the new one. A negative handle throws with the native error text. On success LOGIN is sent
    ''' at once.
    ''' </summary>
    Public Sub SetUpSocket()
        m_Socket = 0
        m_CmdQueue.Clear()
        m_RunningCommands.Clear()
        Dim sb As New StringBuilder(1024)

        If m_PortSSL Then
            m_Socket = sslsocket(m_Server, m_Port, sb)
        Else
            m_Socket = PLAINsocket(m_Server, m_Port, sb)
        End If

        If m_Socket < 0 Then
            System.Diagnostics.Trace.WriteLine(m_UserName + ":Error setting up socket: " + sb.ToString())
            Throw New System.Exception(sb.ToString())
        End If

        If m_PortSSL Then
            System.Diagnostics.Trace.WriteLine(m_UserName + ":SSLSocket: " + sb.ToString())
        Else
            System.Diagnostics.Trace.WriteLine(m_UserName + ":PLAINSocket: " + sb.ToString())
        End If


        Logon()
    End Sub

    Private Sub Logon()
        Dim loginCmd As New LoginCommand(Me, m_UserName, m_Password)
        m_RunningCommands.Add(loginCmd)
        loginCmd.Send()
    End Sub

    Private Sub Logout()
        Dim logoutCmd As New LogoutCommand(Me)
        m_RunningCommands.Add(logoutCmd)
        logoutCmd.Send()
    End Sub

    Public Sub ResetIdle()
        System.Diagnostics.Trace.WriteLine("resetting idle")
        Dim idleCmd As IdleCommand = Nothing
        ' If more than one IdleCommand is running, the last one found is reset.
        For Each aCmd As BaseCommand In m_RunningCommands
            'find the idlecommand
            If (TypeOf (aCmd) Is IdleCommand) Then
                idleCmd = CType(aCmd, IdleCommand)

            End If
        Next

        'reset the thing
        If (idleCmd IsNot Nothing) Then
            idleCmd.RefreshSocketReset()
        End If

        ' The refresh timer restarts even when no IdleCommand was found.
        Touch()
    End Sub

    Public Sub Connect(ByVal pUserName As String, ByVal pPassword As String)
        'prepare for work !
        m_UserName = """" + Replace(Replace(pUserName, "\", "\\"), """", "\""") + """"
        ' Both values go out as IMAP quoted strings, so "user" is sent for user, and a backslash or
        ' double quote inside gets a backslash before it.
        ' Connect never returns normally. It loops until an exception escapes.
        m_Password = """" + Replace(Replace(pPassword, "\", "\\"), """", "\""") + """"
        SetUpSocket()

        'now start the reading loop
        'Start Timing Connection after Login, Reset Socket Connection timer
        Touch()

        'read from the socket. to keep the connection alive.
        'reading is always blocking the thread because we have to wait for the server ok ...
        Dim response As String = Read()

        Dim PumpErr As Boolean
        Dim readerror As Boolean

        Do While (1 = 1)

            PumpErr = True
            readerror = True

            Try
                'content procssings
                ReadPump(response)
                System.Diagnostics.Trace.WriteLine(m_UserName + ":Connect -> ReadPump: " + response)

                'check if the response should trigger a socket reset. (refresh)
                Dim sp As System.TimeSpan = DateTime.Now.Subtract(m_LastRefreshSocketReset)
                ' Triggers when more than m_RefreshSocketReset seconds have passed since the last
                ' Touch. For example, with 600, the reset comes on the first pump after 10
                ' minutes.
                If sp > New TimeSpan(0, 0, m_RefreshSocketReset) Then
                    System.Diagnostics.Trace.WriteLine(m_UserName + ":Normal refresh socket has expired. Reseting ImapIdle")
                    ResetIdle()
                End If

                'loop with new data off socket
                PumpErr = False

            Catch ex As CantContinueException
                System.Diagnostics.Trace.WriteLine(m_UserName + ":Got can't continue exception in the read loop, bubbling up.")
                ' Credential and setup refusals must stop the loop rather than reconnect.
                Throw

            Catch ex As System.Exception
                System.Diagnostics.Trace.WriteLine(m_UserName + ":Error doing a read, trying to reset up connection. " + ex.Message)
                'clean old connection
                Try
                    Logout()
                Catch exLogout As System.Exception
                    ' A connection that the server has already dropped can't take the LOGOUT.
                End Try
                Disconnect()
                SetUpSocket()
            End Try

            Try
                'wait until we have something to read again. we reset the socket  when we never receive anything.
                response = Read()
                readerror = False

            Catch ex As TimeoutException
                System.Diagnostics.Trace.WriteLine(m_UserName + ":Got timeout exception")
                ResetIdle()
                ' Nothing new was read, so the last response must not be pumped again.
                response = ""
            End Try


            If PumpErr = False And readerror = False Then
                System.Diagnostics.Trace.WriteLine(m_UserName + " Connection():Sleep, connection is still OK !!!!")
            Else
                System.Diagnostics.Trace.WriteLine(m_UserName + " Connection():Sleep, but connect problem _readpump_err=" + PumpErr.ToString + " and connect_read_err=" + readerror.ToString)
            End If


            ' The setting is in seconds. For example, 30 sleeps 30000 ms.
            Thread.Sleep(m_RefreshSocketRead * 1000)

        Loop
    End Sub

    ''' <summary>
    ''' Only complete CRLF lines are processed, and the rest waits in m_Buffer for the next read.
    ''' For example, "* 3 EXISTS\r\n* 1 RE" processes the first line and keeps "* 1 RE".
    ''' </summary>
    Public Sub ReadPump(ByVal pStr As String)
        Trace.WriteLine("ReadPump: " + pStr.Replace(m_Password, "MASKED"))

        m_Buffer += pStr

        Do While (m_Buffer.Contains(ControlChars.CrLf))
            Dim i As Integer = m_Buffer.IndexOf(ControlChars.CrLf)

            Dim s As String = m_Buffer.Substring(0, i)
            ' Skips the two CRLF characters.
            m_Buffer = m_Buffer.Substring(i + 2, m_Buffer.Length - (i + 2))
            ProcessLine(s)
        Loop
    End Sub

    Public Sub ProcessLine(ByVal pLine As String)
        'always process BYE to see if the server is there ...
        If (pLine.StartsWith("* BYE")) Then
            System.Diagnostics.Trace.WriteLine("System disconnected unexpectedly. " + pLine)
            Throw New Exception("System disconnected unexpectedly.")
        End If

        'first remove the completed guys
        Dim completed As New List(Of ICommand)
        ' Commands get the line in the order they started, and the first to return True ends the
        ' scan. Completed ones are removed after the loop because For Each forbids changing the
        ' list.
        For Each aCmd As ICommand In m_RunningCommands
            If (aCmd.Process(pLine)) Then
                'if this command returns true on process, it signals
                'that it doesn't want to go down in the chain ...
                If (aCmd.IsCompleted) Then
                    completed.Add(aCmd)
                End If

                Exit For
            Else
                If (aCmd.IsCompleted) Then
                    completed.Add(aCmd)
                End If
            End If
        Next

        For Each cmd As ICommand In completed
            m_RunningCommands.Remove(cmd)
        Next

        'now is there anything in the queue ?
        Do While m_CmdQueue.Count > 0
            Dim newCmd As ICommand = m_CmdQueue.Dequeue()
            m_RunningCommands.Add(newCmd)
            newCmd.Send()
        Loop


    End Sub

    Public Sub Touch()
        m_LastRefreshSocketReset = DateTime.Now
    End Sub

    Private m_LastRefreshSocketReset As DateTime

    ''' <summary>
    ''' Errors are only traced, so this never throws.
    ''' </summary>
    Public Sub Disconnect()
        Try

            Dim pError As Integer = 0
            Dim retVal As Integer
            retVal = -1
            If m_PortSSL Then
                retVal = sslsocketclose(m_Socket, pError)
            Else
                retVal = PLAINsocketclose(m_Socket, pError)
            End If

            If retVal < 0 Then
                System.Diagnostics.Trace.Write("Error on disconnectiong client from service. " + pError.ToString())
            End If
        Catch ex As Exception
            System.Diagnostics.Trace.Write("Disconnect Exception: " + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Called by IdleCommand when the EXISTS count changes.
    ''' </summary>
    Public Sub RaiseNotifyMail()
        RaiseEvent NotifyMail()
    End Sub

    Private oldValidIP As String
    ''' <summary>
    ''' A nonempty server returns whether DNS resolves it. The local address test runs only for an
    ''' empty or Nothing server and returns True when the first local address is not 127.0.0.1.
    ''' </summary>
    Public Function IsConnected(ByVal server As String) As Boolean
        Try
            Try
                If Len(server + "_") > 1 Then
                    Dns.GetHostEntry(server)
                    Return True
                End If
            Catch ex As Exception
                Return False
            End Try

            Dim strHostName As String
            strHostName = Dns.GetHostName()

            ' Find host by name
            Dim hostEntry As IPHostEntry = Dns.GetHostEntry(strHostName)
            Dim localIPAddress As String
            localIPAddress = hostEntry.AddressList(0).ToString()

            Dim LoopbackIP As String = IPAddress.Loopback.ToString()

            If localIPAddress <> LoopbackIP Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            System.Diagnostics.Trace.Write(m_UserName + ":Error in function IsConnected() with Message: " + ex.Message)
            Return False
        End Try
    End Function

End Class
