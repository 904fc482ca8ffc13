' Runs a mail push service. Main optionally sets up file tracing, then starts one thread that
' waits for a single local status client and one endless worker thread for each configured
' mailbox. Each worker keeps an ImapClient connected and rebuilds it after errors. When no
' specific connection is configured, it tries the available network connections one by one. A
' NotifyMail event from the client triggers a mail sync through cemapi.dll. All status output goes
' through the shared ServerManager, which writes ASCII lines with fields joined by "@S@" to the
' client that connected last, under one lock.
Imports ImapPusher
Imports System
Imports System.Net
Imports System.Text
Imports System.Threading
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.Diagnostics

Module Module1

    Sub Main()

        ' Settings are read once and the same collection is handed to every ThreadManager, which
        ' looks up its own mailbox by name.
        Dim settingsCollection As New AppSettingsCollection

        ' With tracing off no listener is added, so Trace calls write nothing and trace lines are
        ' not forwarded to the status client as LOG messages.
        If settingsCollection.DoTracing Then

            Dim traceListener As New TimeTextWriterTraceListener(settingsCollection.TraceFileLocationBasic)
            Trace.Listeners.Add(traceListener)
            Trace.AutoFlush = True
            ' The listener sends lines on through ServerManager, which traces under its own lock,
            ' so Trace must not hold a lock of its own around the listener.
            Trace.UseGlobalLock = False

        End If

        ' No status client can be connected yet, so this call only caches the process id;
        ' SendString returns at once because ServerManager has no client.
        ServerManager.SendPID()

        ' The result goes to every mailbox worker; when it is False the workers never call
        ' NativeFuncs.ensureconnected.
        Dim ConnMgrReady As Boolean = ConnectionsEnumerator.EnsureConnMgrReady

        '-- listener service for http-pushmail.

        Dim listenmanager As New ListenerManager(settingsCollection.StatusPortBasic)
        ' New threads are foreground threads by default, so the process keeps running after Main
        ' returns while these threads loop.
        Dim listenerthr As New Thread(AddressOf listenmanager.WorkerThread)
        Trace.WriteLine("Creating thread for Listener Service on Port: " & settingsCollection.StatusPortBasic.ToString)
        listenerthr.Start()

        '-- Pusher services for each enabled pushmail-account processing

        For Each mailboxSettings As AppSettings In settingsCollection.Settings.Values
            ' The mailbox name passed here must be the dictionary key, because WorkerThread
            ' fetches its settings with Settings.Item(name).
            Dim mgr As New ThreadManager(settingsCollection, mailboxSettings.MailboxName, ConnMgrReady)
            Dim thr As New Thread(AddressOf mgr.WorkerThread)
            Trace.WriteLine("Creating thread for every mailbox: *" & mailboxSettings.MailboxName & "*. Full line: " & thr.ToString)
            thr.Start()
        Next

    End Sub


    Public Class ThreadManager

        Private m_Thread As Thread
        Private m_AppSettingsCollection As AppSettingsCollection
        Private m_AppSettings As AppSettings
        Private m_AppSettingsTimePeriode As AppSettingsTimePeriode
        Private m_MailboxName As String
        Private m_RefreshConnection As Integer
        Private m_ConnMgrReady As Boolean
        ''' <summary>
        ''' WithEvents ties the NotifyMail handler to whatever instance this field holds, so
        ''' assigning a new ImapClient after an error moves the handler to the new client.
        ''' </summary>
        Private WithEvents m_Client As ImapClient

        Property Thread() As Thread
            Get
                Return m_Thread
            End Get
            Set(ByVal Value As Thread)
                m_Thread = Value
            End Set
        End Property
        Property AppSettingsCollection() As AppSettingsCollection
            Get
                Return m_AppSettingsCollection
            End Get
            Set(ByVal Value As AppSettingsCollection)
                m_AppSettingsCollection = Value
            End Set
        End Property
        Property AppSettings() As AppSettings
            Get
                Return m_AppSettings
            End Get
            Set(ByVal Value As AppSettings)
                m_AppSettings = Value
            End Set
        End Property
        Property AppSettingsTimePeriode() As AppSettingsTimePeriode
            Get
                Return m_AppSettingsTimePeriode
            End Get
            Set(ByVal Value As AppSettingsTimePeriode)
                m_AppSettingsTimePeriode = Value
            End Set
        End Property
        Property MailboxName() As String
            Get
                Return m_MailboxName
            End Get
            Set(ByVal Value As String)
                m_MailboxName = Value
            End Set
        End Property
        Property RefreshConnection() As Integer
            Get
                Return m_RefreshConnection
            End Get
            Set(ByVal Value As Integer)
                m_RefreshConnection = Value
            End Set
        End Property
        Property ConnMgrReady() As Boolean
            Get
                Return m_ConnMgrReady
            End Get
            Set(ByVal Value As Boolean)
                m_ConnMgrReady = Value
            End Set
        End Property
        Property Client() As ImapClient
            Get
                Return m_Client
            End Get
            Set(ByVal Value As ImapClient)
                m_Client = Value
            End Set
        End Property

        ''' <summary>
        ''' Reports the mailbox as healthy, then asks cemapi.dll to sync messages for the account
        ''' named MailboxName; the sync call's return value is ignored.
        ''' </summary>
        Private Sub m_client_NotifyMail() Handles m_Client.NotifyMail
            Trace.WriteLine("Sending NotifyMail of Mailbox: " & m_MailboxName & " - getting new messages")
            ServerManager.SendHealthy(m_MailboxName)
            MailSyncMessages(MailboxName, 9UI)
        End Sub

        Public Sub New(ByVal pAppSettingsCollection As AppSettingsCollection, ByVal pMailboxName As String, ByVal pConnMgrReady As Boolean)
            m_AppSettingsCollection = pAppSettingsCollection
            m_MailboxName = pMailboxName
            m_ConnMgrReady = pConnMgrReady
        End Sub


        ''' <summary>
        ''' Never returns: it prepares the network once and then loops forever over connect,
        ''' recover, recheck and sleep for this one mailbox.
        ''' </summary>
        Public Sub WorkerThread()

            Dim mailboxSettings As AppSettings = m_AppSettingsCollection.Settings.Item(m_MailboxName)
            Dim ServerAddress As String

            If mailboxSettings.Server.Contains("http://") = False Then
                ServerAddress = "http://" & mailboxSettings.Server
            Else
                ServerAddress = mailboxSettings.Server
            End If

            ' Receives error text from NativeFuncs.ensureconnected, and every call in this method
            ' reuses the same buffer.
            Dim strError As New StringBuilder(1024)

            m_Client = New ImapClient(mailboxSettings.Server, mailboxSettings.Port, mailboxSettings.PortSSL, mailboxSettings.RefreshSocketReset, mailboxSettings.RefreshSocketRead, mailboxSettings.RefreshConnection)

            Dim request As HttpWebRequest = HttpWebRequest.Create(ServerAddress)

            ' The HTTP request is sent only when the fresh client reports no connection; a failure
            ' is traced and startup continues.
            If m_Client.IsConnected("") = False Then
                Try
                    Dim response As HttpWebResponse = request.GetResponse
                    response.Close()
                Catch ex As Exception
                    Trace.WriteLine("Http request error:" & ex.ToString)
                End Try
            End If

            If m_ConnMgrReady Then
                ' A result of -1 means failure, but both outcomes only trace and the worker
                ' carries on.
                If NativeFuncs.ensureconnected(strError, ServerAddress, mailboxSettings.UseSpecific, mailboxSettings.SpecificConnection) = -1 Then
                    Trace.WriteLine(Me.MailboxName & "can't ensure connected-continuing anyway." & strError.ToString)
                Else
                    Trace.WriteLine(Me.MailboxName & "Connection Manager is ready and seems to be working.")
                End If
            Else
                Trace.WriteLine(Me.MailboxName & ":Connection Manager not ready.")
            End If

            ' Each pass calls Connect. On any exception it disconnects and replaces the client,
            ' then rechecks and sleeps RefreshConnection seconds, so a setting of 60 waits 60000
            ' ms before the next attempt.
            Do
                Try
                    m_Client.Connect(mailboxSettings.Username, mailboxSettings.Password)
                Catch ex As CantContinueException
                    ServerManager.SendError(Me.MailboxName, ex.Message)
                    Trace.WriteLine(Me.MailboxName & ":can't continue, exiting thread worker.")
                    m_Client.Disconnect()
                    m_Client = New ImapClient(mailboxSettings.Server, mailboxSettings.Port, mailboxSettings.PortSSL, mailboxSettings.RefreshSocketReset, mailboxSettings.RefreshSocketRead, mailboxSettings.RefreshConnection)
                Catch ex As Exception
                    ServerManager.SendError(Me.MailboxName, ex.Message)
                    Trace.WriteLine(Me.MailboxName & ":socket errored out." & ControlChars.CrLf & ex.ToString)
                    Trace.WriteLine("Reset client")
                    ' With a specific connection configured, recovery is a single HTTP probe;
                    ' otherwise every available connection is tried in turn.
                    If mailboxSettings.UseSpecific Then
                        Try
                            Dim request0 As HttpWebRequest = HttpWebRequest.Create(ServerAddress)

                            Dim response0 As HttpWebResponse = request0.GetResponse
                            response0.Close()
                        Catch ex0 As Exception
                            Trace.WriteLine("Http request error:" & ex0.ToString)
                        End Try
                    Else
                        Dim myConnectionList As List(Of String) = ConnectionsEnumerator.GetAvailableConnections
                        Dim runnerIndex As Integer
                        Dim runnerCount As Integer = myConnectionList.Count

                        If m_ConnMgrReady Then

                            ' runnerIndex starts at 0 and is passed to ensureconnected as the
                            ' connection index; with three connections where only the second
                            ' works, indices 0 and 1 are tried and the loop stops at 1.
                            While runnerIndex < runnerCount

                                Dim myConnection As String = myConnectionList(runnerIndex)
                                If NativeFuncs.ensureconnected(strError, ServerAddress, True, runnerIndex) = -1 Then
                                    Trace.WriteLine(Me.MailboxName & "Can't connect with connection *" & myConnection & "*.")
                                Else
                                    Try
                                        Dim request1 As HttpWebRequest = HttpWebRequest.Create(ServerAddress)

                                        Dim response1 As HttpWebResponse = request1.GetResponse
                                        response1.Close()
                                    Catch ex1 As Exception
                                        Trace.WriteLine("Http request error:" & ex1.ToString)
                                    End Try
                                End If
                                ' This checks the old client, which is only replaced after the
                                ' loop.
                                If Me.m_Client.IsConnected(mailboxSettings.Server) Then
                                    Trace.WriteLine(Me.MailboxName & "Connection now working with *" & myConnection & "*.")
                                    Exit While
                                End If
                                runnerIndex += 1
                            End While

                        Else
                            Trace.WriteLine(Me.MailboxName & ":Connection Manager not ready.")
                        End If


                    End If

                    ' Both recovery paths end here, so the failed client is always discarded and a
                    ' new one built from the same settings.
                    m_Client.Disconnect()
                    m_Client = New ImapClient(mailboxSettings.Server, mailboxSettings.Port, mailboxSettings.PortSSL, mailboxSettings.RefreshSocketReset, mailboxSettings.RefreshSocketRead, mailboxSettings.RefreshConnection)
                End Try

                ' The recheck only traces; nothing below depends on its result.
                If m_Client.IsConnected(mailboxSettings.Server) Then
                    Trace.WriteLine("Workerthread: Connection rechecked - seems to be, that connection now established again.")
                Else
                    Trace.WriteLine("Workerthread: Connection rechecked - seems to be, that connection couldn't established.")
                End If
                Thread.Sleep(mailboxSettings.RefreshConnection * 1000)

            Loop
        End Sub

    End Class

    Public Class StatusChecker

        Public Shared Sub CheckStatus()
            Trace.WriteLine("Timer Due")
        End Sub
    End Class

    ''' <summary>
    ''' Listens on the loopback address only, so just processes on this machine can attach as status
    ''' client.
    ''' </summary>
    Public Class ListenerManager

        Private m_Listener As TcpListener

        Sub New(ByVal pPort As Integer)
            m_Listener = New TcpListener(System.Net.IPAddress.Loopback, pPort)
            Trace.WriteLine("New.m_Listener= " & m_Listener.ToString)
        End Sub

        ''' <summary>
        ''' Accepts exactly one client and ends after handing it to ServerManager; later clients are
        ''' never accepted. If Start fails, a message box is shown, AcceptTcpClient then throws, and
        ''' that error is traced. The counter i stays 1.
        ''' </summary>
        Public Sub WorkerThread()
            ' Start listening for client requests.
            Dim i As Integer = 1

            Try
                m_Listener.Start()
            Catch ex As Exception
                Trace.Write("Critical Error. Can't start Listener Service." & vbLf & "Error-Message:#" & ex.Message)
                MsgBox("Critical Error. Can't start Listener Service." & vbLf & "Error-Message:#" & ex.Message)
            End Try

            Try

                Dim client As TcpClient = m_Listener.AcceptTcpClient()
                Try
                    ServerManager.ProvideClient(client)

                    Exit Sub
                Catch ex As Exception
                    Trace.Write("Error-WorkerThread-ProvideClient(_Client)-No:#" & i & "# Err:" & ex.Message)
                End Try

            Catch ex As Exception
                Trace.Write("Error-WorkerThread-m_Listener.AcceptTcpClient()-No:#" & i & "# Err:" & ex.Message)
            End Try
        End Sub


    End Class


    ''' <summary>
    ''' Holds at most one status client in shared fields, and every read or write of those fields
    ''' happens under m_Lock. A newly provided client replaces the old one.
    ''' </summary>
    Public Class ServerManager

        Private Shared m_NS As NetworkStream
        Private Shared m_Client As TcpClient
        Private Shared m_Lock As Object = New Object
        Private Shared m_PID As Integer = -1
        Private Shared m_LastFailedOnServer As DateTime = Date.MinValue

        ''' <summary>
        ''' SendPID takes m_Lock again on the same thread, which works because SyncLock is
        ''' reentrant.
        ''' </summary>
        Public Shared Sub ProvideClient(ByVal pClient As TcpClient)
            SyncLock m_Lock
                Trace.WriteLine("DSDS Client connected to me.")
                m_Client = pClient
                ' Clearing the cached stream makes the next SendString open the stream of the new
                ' client.
                m_NS = Nothing
                Trace.WriteLine("DSDS Sending new client PID.")
                SendPID()
                Trace.WriteLine("DSDS New client PID sent.")
            End SyncLock
        End Sub

        ''' <summary>
        ''' Drops the message silently when no client is set. On a write error it clears both
        ''' fields, so every later message is dropped until ProvideClient supplies a new client.
        ''' Characters outside ASCII are encoded as "?".
        ''' </summary>
        Public Shared Sub SendString(ByVal pString As String)

            SyncLock m_Lock

                If m_Client Is Nothing Then Exit Sub
                Try
                    If m_NS Is Nothing Then m_NS = m_Client.GetStream()
                    Trace.WriteLine("DSDS m_Client.GetStream.m_NS= " & m_NS.ToString)
                    Dim _bytes As Byte() = System.Text.Encoding.ASCII.GetBytes(pString & vbCrLf)
                    Trace.WriteLine("DSDS m_Client.GetStream._bytes= " & m_NS.ToString)
                    m_NS.Write(_bytes, 0, _bytes.Length)
                Catch ex As Exception

                    Trace.WriteLine("DSDS Error writing back to status, there may be no client connected: " & ex.Message)
                    m_NS = Nothing
                    m_Client = Nothing
                End Try
            End SyncLock


        End Sub

        Public Shared Sub SendPID()

            Dim myString As String
            SyncLock m_Lock
                ' The id is looked up once and cached, giving lines such as "PID@S@1234".
                If m_PID = -1 Then m_PID = System.Diagnostics.Process.GetCurrentProcess.Id
                myString = "PID@S@" & m_PID.ToString
            End SyncLock

            SendString(myString)

        End Sub

        ''' <summary>
        ''' Each status message is preceded by a PID line. SendPID and SendString lock separately,
        ''' so lines from other threads can land between the two.
        ''' </summary>
        Public Shared Sub SendHealthy(ByVal pMailbox As String)

            Dim myString As String = "HEALTH@S@" & pMailbox

            SendPID()
            SendString(myString)

        End Sub

        Public Shared Sub SendLog(ByVal pInfo As String)

            Dim myString As String = "LOG@S@" & pInfo

            SendPID()
            SendString(myString)

        End Sub

        Public Shared Sub SendError(ByVal pMailbox As String, ByVal pError As String)

            Dim myString As String = "ERROR@S@" & pMailbox & "@S@" & pError
            SendPID()
            SendString(myString)

        End Sub

    End Class

    Public Class TimeTextWriterTraceListener
        Inherits TextWriterTraceListener

        Private m_LastSentPID As DateTime = DateTime.MinValue
        Private m_Lock As Object = New Object

        Sub New(ByVal pFileName As String)
            MyBase.New(pFileName)
            ' Trace takes no lock around this listener, so the file's writer locks each call.
            If Writer IsNot Nothing Then Writer = IO.TextWriter.Synchronized(Writer)
        End Sub

        Public Overrides ReadOnly Property IsThreadSafe() As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' The line is forwarded before it reaches the file. The "DSDS" lines that SendString
        ''' traces come back here and go only to the file, so they appear in the file ahead of the
        ''' line that caused them.
        ''' </summary>
        Public Overrides Sub WriteLine(ByVal message As String)

            ' Lines starting with "DSDS " are written only to the trace file and are not forwarded
            ' to the monitoring client. ServerManager uses this prefix for lines it traces while
            ' holding its lock, so a traced line never sends itself again.
            If message.StartsWith("DSDS ") = False Then
                ServerManager.SendLog(message)
            End If
            ' Each file line starts with a local timestamp in year-month-day/hour:minute:second
            ' form, followed by a space.
            MyBase.WriteLine(Date.Now.ToString("yyyy-MM-dd/HH:mm:ss ") & message)

        End Sub


    End Class

    ''' <summary>
    ''' A VB Declare without a charset keyword marshals String arguments as ANSI.
    ''' </summary>
    Public Declare Function MailSyncMessages Lib "cemapi.dll" (ByVal pAccountName As String, _
                                                           ByVal pFlags As UInteger) As Integer
    Public Declare Function MailSwitchToAccount Lib "cemapi.dll" (ByVal pAccountName As String, _
                                                               ByVal pFlags As UInteger) As Integer


End Module
