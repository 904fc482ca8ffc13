' Runs a form that manages mail profiles, starts and stops a separate service process, and shows
' that service's log and status. Profiles are edited in a modal Settings dialog and written with
' ImapPusher.AppSettingsCollection.Save, while the status port and the tracing choice are saved
' from their own controls. After btnStart_Click launches the service, it connects a ClientThread
' to the status port on loopback. That object's worker thread parses CRLF-ended statements and
' raises events that fill m_Status, m_Id and the log under m_Lock. AddLog appends to m_Log under
' m_LockWriter, and update_tblog, running on mTh while automatic updating is ticked, copies the
' queue into tbLog through Invoke.
Imports System.IO
Imports System.Text
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Threading
Imports System.Runtime.InteropServices
Partial Public Class MailHandler
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Executable name used to find and kill running copies through TaskCMD, and to launch the
    ''' service from the application's own directory.
    ''' </summary>
    Public ServicePrg As String = "ImapPusherService.exe"
    Private m_Locktblog As New Object
    Private m_update_tblog_process As Process
    Public m_AutoStartService As Boolean
    Public m_AutoStartCheckConfig As Boolean
    Public m_AutoLogUpdate As Boolean
    Public m_AutoLogUpdateTimer As Int32
    Public InitStartDone As Boolean = False
    ''' <summary>
    ''' Status entry for the selected mailbox, looked up under m_Lock by btnStatus_Click and handed
    ''' to the StatusDisplay dialog.
    ''' </summary>
    Private m_StatusInfo As StatusInfo
    ''' <summary>
    ''' Set by AddLog and cleared by update_tblog, so the text box is rewritten only after something
    ''' new was logged.
    ''' </summary>
    Public gotnewitem As Boolean
    ''' <summary>
    ''' Global trace-file location. Both settings dialogs write it back to the collection when they
    ''' save, and chkTracingBasic_CheckStateChanged offers it as the save dialog's preset.
    ''' </summary>
    Dim m_TraceFileLocationBasic As String
    ' True until Load has set the controls, so the designer's values are not saved either.
    Private m_DisablePopup As Boolean = True
    <DllImport("coredll.dll")> _
    Private Shared Sub SHCreateShortcut(ByVal shortcut As String, ByVal target As String)
    End Sub
#Region " Windows Form Designer generated code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call	   
    End Sub

#End Region


    ''' <summary>
    ''' Shows the default form instance, which is also the instance ClientThread reaches through
    ''' My.Forms.MailHandler to log connection warnings.
    ''' </summary>
    Public Shared Sub Main()
        Application.Run(My.Forms.MailHandler)
    End Sub

    ''' <summary>
    ''' Body of the mTh thread started by chktbLogUpdate_CheckedChanged. doit lets a caller enter
    ''' without the saved flag, but the loop continues only while m_AutoLogUpdate is True, so
    ''' clearing that flag ends it after the current sleep.
    ''' </summary>
    Public Sub update_tblog(Optional ByVal doit As Boolean = False)
        If doit Or m_AutoLogUpdate Then
            ' mRunning tells chktbLogUpdate_CheckedChanged that a loop is active, so ticking the
            ' box again does not start a second one.
            mRunning = True
            m_update_tblog_process = Process.GetCurrentProcess

            Thread.Sleep(1000)
            Do While m_AutoLogUpdate
                Dim i As Int32 = 0
                If gotnewitem Then
                    Dim logText As New StringBuilder
                    Try
                        ' The flag is cleared and the queue copied under the writers' lock, so an
                        ' item added after the copy sets it again and causes another pass.
                        SyncLock (m_LockWriter)
                            gotnewitem = False
                            ' Each pass rebuilds the whole text from the queue rather than
                            ' appending, so entries dropped from the front of m_Log also disappear
                            ' from tbLog.
                            For Each itm As String In m_Log
                                ' i ends equal to the built text's length, which puts the caret at
                                ' the very end. For example, two 30-character entries with a
                                ' two-character newline give 2 × 32 = 64.
                                i += itm.Length + Environment.NewLine.Length
                                logText.AppendLine(itm)
                            Next
                        End SyncLock

                    Catch ex As Exception
                    End Try
                    ' The three calls each marshal to the UI thread through Invoke, which waits
                    ' for the UI thread, so this loop stalls while the form is busy.
                    Try
                        AddText(logText.ToString())
                        SelectionEnd(i)
                        ScrollBottom()
                    Catch ex As Exception
                    End Try
                End If
                ' A value below 1 would make the sleep zero or negative. Load already raises such
                ' values to 1; this fallback uses 5 seconds if the field is changed later.
                If m_AutoLogUpdateTimer < 1 Then
                    m_AutoLogUpdateTimer = 5
                End If
                Thread.Sleep(m_AutoLogUpdateTimer * 1000)
            Loop
            mRunning = False
        End If
    End Sub
    ''' <summary>
    ''' AddText, SelectionEnd and ScrollBottom share one pattern: off the UI thread each re-invokes
    ''' itself through Invoke, and the second call, now on the UI thread, touches tbLog.
    ''' </summary>
    Private Function AddText(ByVal pText As String) As Int32
        If Me.tbLog.InvokeRequired Then
            Dim delg_a_text As New DelgAddText(AddressOf AddText)
            Me.Invoke(delg_a_text, New Object() {pText})
        Else
            ' Replaces the whole content, matching update_tblog, which passes the full queue each
            ' time.
            tbLog.Text = pText
        End If
    End Function

    Private Function SelectionEnd(ByVal Cnt As Int32) As Int32
        If Me.tbLog.InvokeRequired Then
            Dim delg_selectionstart As New DelgSelectionStart(AddressOf SelectionEnd)
            Me.Invoke(delg_selectionstart, New Object() {Cnt})
        Else
            tbLog.SelectionStart = Cnt
        End If
    End Function

    Private Function ScrollBottom() As Int32
        If Me.tbLog.InvokeRequired Then
            Dim delg_scrolltocaret As New DelgScrollToCaret(AddressOf ScrollBottom)
            Me.Invoke(delg_scrolltocaret)
        Else
            tbLog.ScrollToCaret()
        End If
    End Function

    ''' <summary>
    ''' Both settings dialogs put "Auto" in front of this list, so a stored SpecificConnection is a
    ''' position in it.
    ''' </summary>
    Public Function GetAvailableDestinations() As List(Of String)
        Return ImapPusher.ConnectionsEnumerator.GetAvailableConnections()
    End Function

    ''' <summary>
    ''' Callable from any thread, since the queue is guarded by m_LockWriter. The doit parameter is
    ''' not read here.
    ''' </summary>
    Public Sub AddLog(ByVal pLog As String, Optional ByVal doit As Boolean = False)
        SyncLock (m_LockWriter)
            Try
                ' "CLEARLOG" empties the queue and adds a "Clear log" entry, then is itself
                ' enqueued like any other text, so afterwards the queue holds two entries.
                If pLog = "CLEARLOG" Then
                    m_Log.Clear()
                    m_Log.Enqueue(DateTime.Now.ToString("yyyy-MM-dd/HH:mm:ss ") & "Clear log")
                End If
                m_Log.Enqueue(DateTime.Now.ToString("yyyy-MM-dd/HH:mm:ss ") & pLog)
                ' The cap holds because a call adds one entry, or two only right after a clear.
                ' For example, the 3001st entry pushes out the oldest and leaves 3000.
                If m_Log.Count > 3000 Then
                    m_Log.Dequeue()
                End If
            Catch ex As Exception
                ' Only failures in the queue steps reach this box, and it is shown on whichever
                ' thread called AddLog.
                MsgBox(DateTime.Now.ToString("yyyy-MM-dd/HH:mm:ss ") & vbLf & "Error on writing logging with item:" & pLog & vbLf & "Exception message: " & ex.Message)
            End Try
        End SyncLock
        ' Set once the entry is in the queue, so the pass that clears it shows the entry.
        gotnewitem = True
    End Sub

    ''' <summary>
    ''' Shows the Settings dialog for the profile named pMailboxName, or an empty one when it is
    ''' Nothing or unknown. On OK it stores the edited profile and saves the collection. Callers
    ''' tell cancel from OK by MailboxName being Nothing.
    ''' </summary>
    Public Function GatherSettings(ByVal pMailboxName As String) As ImapPusher.AppSettings
        Dim ret As ImapPusher.AppSettings
        Dim all As New ImapPusher.AppSettingsCollection
        ' Read here so the global trace location is written back unchanged when the profile is
        ' saved.
        m_TraceFileLocationBasic = all.TraceFileLocationBasic

        Dim frmSettings As New Settings
        ret = New ImapPusher.AppSettings
        Dim destination As String

        frmSettings.cbDestinations.Items.Add("Auto")

        For Each destination In GetAvailableDestinations()
            frmSettings.cbDestinations.Items.Add(destination)
        Next

        If pMailboxName IsNot Nothing AndAlso all.Settings.ContainsKey(pMailboxName) Then
            Dim iSettings As ImapPusher.AppSettings
            iSettings = all.Settings(pMailboxName)

            frmSettings.tbServer.Text = iSettings.Server
            frmSettings.nudPort.Value = iSettings.Port
            frmSettings.chkSSL.Checked = iSettings.PortSSL
            frmSettings.tbUserName.Text = iSettings.Username
            frmSettings.tbPassword.Text = iSettings.Password
            frmSettings.tbBoxName.Text = iSettings.MailboxName
            frmSettings.TraceFileLoc = iSettings.TraceFileLocationBasic
            frmSettings.nudRefreshSocketReset.Value = iSettings.RefreshSocketReset
            frmSettings.nudRefreshSocketRead.Value = iSettings.RefreshSocketRead
            frmSettings.nudRefreshConnection.Value = iSettings.RefreshConnection
            frmSettings.nudStatusServicePort.Value = iSettings.StatusServicePort

            ' The stored SpecificConnection is the position in GetAvailableDestinations, and -1
            ' means "Auto". A number past the last destination makes SelectedIndex throw
            ' ArgumentOutOfRangeException.
            If iSettings.SpecificConnection <> -1 Then
                frmSettings.cbDestinations.SelectedIndex = iSettings.SpecificConnection + 1
            Else
                frmSettings.cbDestinations.SelectedIndex = 0
            End If

            ' A saved password means the user chose to keep it, so the box is ticked and the next
            ' OK keeps it again.
            If Not String.IsNullOrEmpty(iSettings.Password) Then
                frmSettings.chkSaveSettings.Checked = True
            End If
        End If
        frmSettings.ShowDialog()
        If Not frmSettings.Pressed_Cancel Then
            ret.Server = frmSettings.tbServer.Text
            ret.Port = frmSettings.nudPort.Value
            ret.PortSSL = frmSettings.chkSSL.Checked
            ret.Username = frmSettings.tbUserName.Text
            ' When unticked, the password is stored as an empty string, which also leaves the box
            ' unticked the next time.
            If frmSettings.chkSaveSettings.Checked Then
                ret.Password = frmSettings.tbPassword.Text
            Else
                ret.Password = ""
            End If
            ret.MailboxName = frmSettings.tbBoxName.Text
            ret.TraceFileLocationBasic = frmSettings.TraceFileLoc
            ret.RefreshSocketReset = frmSettings.nudRefreshSocketReset.Value
            ret.RefreshSocketRead = frmSettings.nudRefreshSocketRead.Value
            ret.RefreshConnection = frmSettings.nudRefreshConnection.Value
            ret.StatusServicePort = frmSettings.nudStatusServicePort.Value


            Dim idx As Int32
            Dim doit As Boolean = False

            ' SelectedIndex 0 is "Auto" and -1 is no selection, as in a new profile where nothing
            ' was picked; both are stored as -1.
            If Not (frmSettings.cbDestinations.SelectedIndex = 0) And Not (frmSettings.cbDestinations.SelectedIndex = -1) Then
                idx = frmSettings.cbDestinations.SelectedIndex - 1
                doit = True
            End If

            If doit Then
                ' idx is the position that the service hands to ensureconnected. For example, the
                ' second destination is at combo index 2 and is stored as 1.
                ret.SpecificConnection = idx
            Else
                ret.SpecificConnection = -1
            End If

            ' Remove first because Dictionary.Add throws on a key that already exists. A profile
            ' with the same mailbox name is replaced, and an edited one leaves under its old name.
            If pMailboxName IsNot Nothing Then all.Settings.Remove(pMailboxName)
            If all.Settings.ContainsKey(ret.MailboxName) Then
                all.Settings.Remove(ret.MailboxName)
            End If
            all.Settings.Add(ret.MailboxName, ret)
            all.TraceFileLocationBasic = m_TraceFileLocationBasic
            all.Save()
        Else
            ' The returned object is the fresh AppSettings, untouched except for this field.
            ' Nothing here is the cancel signal that btnNew_Click and btnEdit_Click test.
            ret.MailboxName = Nothing
        End If
        ' Disposed only after its controls have been read, since the values above come straight
        ' from them.
        frmSettings.Dispose()
        Return ret
    End Function

    ''' <summary>
    ''' Same flow as GatherSettings, with three differences. StatusServicePort is neither shown nor
    ''' stored. The combo is not set to "Auto" when SpecificConnection is -1. Only the new mailbox
    ''' name is replaced, so a profile renamed here also stays under its old name.
    ''' </summary>
    Public Function GatherSettingsPeriodeTimePeriode(ByVal pMailboxName As String) As ImapPusher.AppSettings
        Dim ret As ImapPusher.AppSettings
        Dim all As New ImapPusher.AppSettingsCollection
        Dim alltp As ImapPusher.AppSettingsTimePeriode


        Dim frmSettings As New Settings
        ret = New ImapPusher.AppSettings
        alltp = New ImapPusher.AppSettingsTimePeriode

        ' The destinations stand as in GatherSettings, "Auto" first.
        frmSettings.cbDestinations.Items.Add("Auto")
        For Each destination As String In GetAvailableDestinations()
            frmSettings.cbDestinations.Items.Add(destination)
        Next

        'first - check if the pMailboxName exist as a connection/profile
        '- if yes - fill-out the screen elements with the values
        '   the user may only change the values not the profile/connection-selection
        If pMailboxName IsNot Nothing AndAlso all.Settings.ContainsKey(pMailboxName) Then
            '- if yes - fill-out the screen elements with the values
            Dim iSettings As ImapPusher.AppSettings
            iSettings = all.Settings(pMailboxName)

            frmSettings.tbServer.Text = iSettings.Server
            frmSettings.nudPort.Value = iSettings.Port
            frmSettings.chkSSL.Checked = iSettings.PortSSL
            frmSettings.tbUserName.Text = iSettings.Username
            frmSettings.tbPassword.Text = iSettings.Password
            frmSettings.tbBoxName.Text = iSettings.MailboxName
            frmSettings.TraceFileLoc = iSettings.TraceFileLocationBasic
            frmSettings.nudRefreshSocketReset.Value = iSettings.RefreshSocketReset
            frmSettings.nudRefreshSocketRead.Value = iSettings.RefreshSocketRead
            frmSettings.nudRefreshConnection.Value = iSettings.RefreshConnection
            If iSettings.SpecificConnection <> -1 Then
                frmSettings.cbDestinations.SelectedIndex = iSettings.SpecificConnection + 1
            End If
            If Not String.IsNullOrEmpty(iSettings.Password) Then
                frmSettings.chkSaveSettings.Checked = True
            End If
        End If
        frmSettings.ShowDialog()
        'last - also check cancle or save
        '- if save - check if the pMailboxName exist as a connection/profile
        '  - if yes - overwrite the values in the profile
        '  - if no - add a new profile
        If Not frmSettings.Pressed_Cancel Then
            ret.Server = frmSettings.tbServer.Text
            ret.Port = frmSettings.nudPort.Value
            ret.PortSSL = frmSettings.chkSSL.Checked
            ret.Username = frmSettings.tbUserName.Text
            If frmSettings.chkSaveSettings.Checked Then
                ret.Password = frmSettings.tbPassword.Text
            Else
                ret.Password = ""
            End If
            ret.MailboxName = frmSettings.tbBoxName.Text
            ret.TraceFileLocationBasic = frmSettings.TraceFileLoc
            ret.RefreshSocketReset = frmSettings.nudRefreshSocketReset.Value
            ret.RefreshSocketRead = frmSettings.nudRefreshSocketRead.Value
            ret.RefreshConnection = frmSettings.nudRefreshConnection.Value


            Dim idx As Int32
            Dim doit As Boolean = False
            ' Unlike in GatherSettings, one comparison covers both "Auto" at 0 and no selection at
            ' -1.
            If frmSettings.cbDestinations.SelectedIndex > 0 Then
                idx = frmSettings.cbDestinations.SelectedIndex - 1
                doit = True
            Else
                idx = -1
            End If

            If doit Then
                ret.SpecificConnection = idx
            Else
                ret.SpecificConnection = -1
            End If

            If all.Settings.ContainsKey(ret.MailboxName) Then
                all.Settings.Remove(ret.MailboxName)
            End If
            all.Settings.Add(ret.MailboxName, ret)
            ' m_TraceFileLocationBasic is not read from the collection here, so it carries
            ' whatever Load, GatherSettings or the tracing checkbox last set.
            all.TraceFileLocationBasic = m_TraceFileLocationBasic
            all.Save()
        Else
            ret.MailboxName = Nothing
        End If
        frmSettings.Dispose()
        Return ret

    End Function

    ''' <summary>
    ''' Creates a profile; the list gains the name only when the dialog was confirmed.
    ''' </summary>
    Private Sub btnNew_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNew.Click

        Dim sett As ImapPusher.AppSettings

        sett = GatherSettings(Nothing)

        If sett.MailboxName IsNot Nothing Then
            lstMailboxes.Items.Add(sett.MailboxName)
        End If
    End Sub

    ''' <summary>
    ''' On a confirmed edit the list entry is removed and added again under the confirmed name, even
    ''' when the name is unchanged.
    ''' </summary>
    Private Sub btnEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnEdit.Click
        Dim old As String
        Dim sett As ImapPusher.AppSettings

        If lstMailboxes.SelectedIndex < 0 Then
            Exit Sub
        End If
        old = lstMailboxes.Text
        sett = GatherSettings(old)

        If sett.MailboxName IsNot Nothing Then
            lstMailboxes.Items.Remove(old)
            lstMailboxes.Items.Add(sett.MailboxName)
        End If
    End Sub

    ''' <summary>
    ''' Deletes the profile from the saved collection first, then from the list, keyed by the
    ''' selected text.
    ''' </summary>
    Private Sub btnDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDelete.Click
        If lstMailboxes.SelectedIndex < 0 Then
            Exit Sub
        End If

        Dim item As String = lstMailboxes.Text
        Dim all As New ImapPusher.AppSettingsCollection
        all.Settings.Remove(item)
        all.Save()

        lstMailboxes.Items.Remove(item)

    End Sub
    ''' <summary>
    ''' Stays -1 until the service reports its process id through m_ClientThread_PID.
    ''' btnStatus_Click passes it to the status dialog.
    ''' </summary>
    Dim m_Id As Int32 = -1
    ''' <summary>
    ''' Set by ClientThread's constructor when it cannot connect to the status port.
    ''' </summary>
    Public StartServiceError As Boolean

    Private Function GetApplicationDirectory() As String
        Dim uriAppCodeBase As String
        uriAppCodeBase = Assembly.GetExecutingAssembly.GetName.CodeBase
        Return System.IO.Path.GetDirectoryName(uriAppCodeBase.Replace("file:\", "").Replace("file://", ""))
    End Function

    Private Sub btnStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStart.Click
        AddLog("CLEARLOG")
        Try

            ' Number of running copies of ServicePrg. Any copy makes the user choose between
            ' killing them all and not starting.
            Dim runs As Int32 = ImapPusher.TaskCMD.SearchTask(ServicePrg)
            Dim doit As Boolean
            If runs > 0 Then
                'There is already ImapPusher in RAM 
                Dim answer As MsgBoxResult
                answer = MsgBox("Service *" & ServicePrg & "* seems to be running " & runs & " times." & vbLf & _
                                "I will kill all running services." & vbLf & _
                                "Do you like this ?", MsgBoxStyle.YesNo, "MailHandler-Service")

                Select Case answer
                    Case MsgBoxResult.Yes
                        Dim killed As Int32
                        killed = ImapPusher.TaskCMD.KillTask(ServicePrg)
                        ' If KillTask reports none killed, doit stays False and nothing is
                        ' started, with no log entry.
                        If killed > 0 Then
                            doit = True
                        End If
                    Case Else
                        AddLog("Service *" & ServicePrg & "* not started, because canceled by user")
                        Exit Sub
                End Select

            Else
                doit = True
            End If
            If doit Then
                Dim folderexe As String
                Dim fileexe As String

                folderexe = GetApplicationDirectory()
                fileexe = System.IO.Path.Combine(folderexe, ServicePrg)
                ' The path is quoted so folders containing spaces work; m_Id waits for the
                ' service's own PID statement, which is then logged.
                m_Id = -1
                ' Launched hidden. Shell returns without waiting for the service, which is why the
                ' status connection is tried only after the pause below.
                Shell(ControlChars.Quote & fileexe & ControlChars.Quote, AppWinStyle.Hide)
                Me.Focus()
                AddLog("Service *" & ServicePrg & "* successfully started.")
                ' The service needs a moment to open its status port.
                Thread.Sleep(1500)
                ' Assigning the WithEvents field moves the Health, Error, Log and PID handlers to
                ' the new instance. A failed connect is already logged by the constructor, so no
                ' worker thread is started then.
                m_ClientThread = New ClientThread(nudPort.Value)
                If m_ClientThread.m_ConnectionProblem = False Then
                    m_ClientThread.Thread = New Thread(AddressOf m_ClientThread.WorkThread)
                    m_ClientThread.Thread.Start()
                End If
            End If
        Catch ex As Exception
            AddLog("Error:" & ex.Message)
            Trace.Write("Error:" & ex.Message)
            MsgBox("Error:" & ex.Message, MsgBoxStyle.Information, "MailHandler-Service")
        End Try

    End Sub

    ''' <summary>
    ''' Kills every running copy of ServicePrg by name and logs the outcome; the status connection
    ''' and m_Id are left as they are.
    ''' </summary>
    Private Sub btnStop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStop.Click
        Try

            Dim runs As Int32 = ImapPusher.TaskCMD.SearchTask(ServicePrg)
            If runs > 0 Then
                'There is already ImapPusher in RAM 
                AddLog("Service *" & ServicePrg & "* seems to be running " & runs.ToString() & " times.")
                AddLog("I will stop(kill) service *" & ServicePrg & "* now.")
                Dim killed As Int32
                killed = ImapPusher.TaskCMD.KillTask(ServicePrg)
                If killed > 0 Then
                    AddLog("Service *" & ServicePrg & "* is now stopped.")
                Else
                    AddLog("Tried to kill Service *" & ServicePrg & "*, but it seems to be, that it can't be killed")
                End If
            Else
                AddLog("Service *" & ServicePrg & "* is not running.")
            End If

        Catch ex As Exception
            AddLog("Error:" & ex.Message)
            Trace.Write("Error:" & ex.Message)
            MsgBox("Error:" & ex.Message, MsgBoxStyle.Information, "MailHandler-Service")
        End Try


    End Sub

    Private Sub btnStatus_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStatus.Click
        Try

            Dim runs As Int32 = ImapPusher.TaskCMD.SearchTask(ServicePrg)
            If runs > 0 Then
                'There is already ImapPusher in RAM 
                AddLog("Service *" & ServicePrg & "* seems to be running: " & runs.ToString() & " times.")
                Trace.Write("Service *" & ServicePrg & "* seems to be running: " & runs.ToString() & " times.")
                MsgBox("Service *" & ServicePrg & "* seems to be running: " & runs.ToString() & " times.", _
                       MsgBoxStyle.Information, _
                       "MailHandler-Service")
            Else
                AddLog("Service *" & ServicePrg & "* is not running.")
                Trace.Write("Service *" & ServicePrg & "* is not running.")
                MsgBox("Service *" & ServicePrg & "* is not running.", MsgBoxStyle.Information, "MailHandler-Service")
            End If
            ' m_Status is written by the ClientThread worker through the event handlers, so the
            ' lookup takes the same lock.
            SyncLock m_Lock
                m_StatusInfo = Nothing
                If lstMailboxes.SelectedIndex >= 0 AndAlso m_Status.ContainsKey(lstMailboxes.Text) Then
                    m_StatusInfo = m_Status.Item(lstMailboxes.Text)
                End If
            End SyncLock
            If m_StatusInfo IsNot Nothing Then
                Dim frmStatus As New StatusDisplay
                frmStatus.StatusInfo = m_StatusInfo
                frmStatus.PID = m_Id
                frmStatus.ShowDialog()
                frmStatus.Dispose()
            End If
        Catch ex As Exception
            AddLog("Error:" & ex.Message)
            Trace.Write("Error:" & ex.Message)
            MsgBox("Error:" & ex.Message, MsgBoxStyle.Information, "MailHandler-Service")
        End Try
    End Sub

    ''' <summary>
    ''' Declared WithEvents so the Handles clauses below receive its events. Those handlers run on
    ''' the ClientThread worker thread, not the UI thread.
    ''' </summary>
    Private WithEvents m_ClientThread As ClientThread
    ''' <summary>
    ''' Guards m_Status and m_Id. m_ClientThread_Log and m_ClientThread_PID call AddLog while
    ''' holding it, so it is taken before m_LockWriter.
    ''' </summary>
    Private m_Lock As New Object
    Private mUnloadFlag As Boolean
    Private mRunning As Boolean
    Private mTh As Threading.Thread
    ''' <summary>
    ''' Keyed by the mailbox name the service sends. btnStatus_Click shows an entry only when the
    ''' selected list name is present here.
    ''' </summary>
    Private m_Status As New Dictionary(Of String, StatusInfo)
    ''' <summary>
    ''' Bounded to 3000 entries by AddLog and read as a whole by update_tblog; both sides use
    ''' m_LockWriter.
    ''' </summary>
    Public m_Log As New Queue(Of String)
    Private m_LockWriter As New Object

    ''' <summary>
    ''' On Error with Resume Next traces each failing step and goes on to the next, so a missing mTh
    ''' or update process does not stop the rest of the shutdown.
    ''' </summary>
    Private Sub MailHandler_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        On Error GoTo OnError
        ' Clearing the flag first lets update_tblog leave its loop even if Abort does not reach
        ' it.
        Me.m_AutoLogUpdate = False
        mTh.Abort()
        Thread.Sleep(1000)
        m_update_tblog_process.Close()
        Dim me_proc As Process
        me_proc = Process.GetCurrentProcess
        me_proc.Close()

        Me.Close()
        Exit Sub
OnError:
        Trace.Write("Error-CLosing #" & Err.Number & "# with Message: " & Err.Description)
        Resume Next
    End Sub

    Private Sub MailHandler_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        m_AutoStartCheckConfig = False
        m_AutoStartService = False

        Dim all As New ImapPusher.AppSettingsCollection
        m_AutoLogUpdate = all.AutoLogUpdate
        ' update_tblog rereads this field on every pass, so a later change takes effect at the
        ' next sleep.
        m_AutoLogUpdateTimer = all.AutoLogUpdateTimer
        If m_AutoLogUpdateTimer < 1 Then
            m_AutoLogUpdateTimer = 1
        End If

        Dim setting As ImapPusher.AppSettings
        ' Fills the list from the collection's values, one MailboxName per stored profile.
        For Each setting In all.Settings.Values
            lstMailboxes.Items.Add(setting.MailboxName)
        Next
        m_TraceFileLocationBasic = all.TraceFileLocationBasic

        ' Suppresses the save-file dialog in chkTracingBasic_CheckStateChanged, and the save in
        ' nudPort_ValueChanged, while the controls are set from saved values.
        m_DisablePopup = True
        ' chktbLogUpdate_CheckedChanged does not check m_DisablePopup. If the saved value differs
        ' from the designer's, this line saves it again and, when ticked, starts the update
        ' thread.
        chktbLogUpdate.Checked = all.AutoLogUpdate
        chkTracingBasic.Checked = all.DoTracing
        If all.StatusPortBasic <> -1 Then
            nudPort.Value = all.StatusPortBasic
        End If

        m_DisablePopup = False
        ' With no port saved yet, the shown one is saved for the service.
        If all.StatusPortBasic = -1 Then nudPort_ValueChanged(nudPort, e)

        If m_AutoStartCheckConfig Then
            Me.InitStartDone = True
            AddLog("Starting verifying connection (set via autostart option)")
        End If

        If m_AutoStartService Then
            btnStart_Click(0, e)
            AddLog("Starting mail service (set via autostart option)")

        End If
    End Sub

    ''' <summary>
    ''' Tracing is on while a location is saved, so ticking saves the chosen location and
    ''' unticking saves none; the location chosen stays the dialog's preset.
    ''' </summary>
    Private Sub chkTracingBasic_CheckStateChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkTracingBasic.CheckStateChanged
        If m_DisablePopup Then
            Exit Sub
        End If

        ' ShowDialog's result is not checked, so the FileName read next is taken whether the user
        ' confirmed or cancelled.
        If chkTracingBasic.Checked Then
            Dim sfd As New SaveFileDialog
            If m_TraceFileLocationBasic IsNot Nothing Then
                sfd.FileName = m_TraceFileLocationBasic
            End If

            sfd.ShowDialog()
            m_TraceFileLocationBasic = sfd.FileName
        End If

        Dim all As New ImapPusher.AppSettingsCollection
        If chkTracingBasic.Checked Then
            all.TraceFileLocationBasic = m_TraceFileLocationBasic
        Else
            all.TraceFileLocationBasic = ""
        End If
        all.Save()
    End Sub

    ''' <summary>
    ''' Saves the shown status port as StatusPortBasic, which Load restores into nudPort.
    ''' btnStart_Click connects to nudPort.Value directly.
    ''' </summary>
    Private Sub nudPort_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles nudPort.ValueChanged
        If m_DisablePopup Then
            Exit Sub
        End If
        Dim all As New ImapPusher.AppSettingsCollection
        all.StatusPortBasic = nudPort.Value
        all.Save()
    End Sub
    ''' <summary>
    ''' Creates the mailbox's StatusInfo on its first report, which may be either an error or a
    ''' health statement.
    ''' </summary>
    Private Sub m_ClientThread_Error(ByVal pMailbox As String, ByVal pInfo As String) Handles m_ClientThread.Error
        SyncLock m_Lock
            If Not m_Status.ContainsKey(pMailbox) Then
                m_Status.Add(pMailbox, New StatusInfo)
            End If
            m_Status.Item(pMailbox).AddError(pInfo)
        End SyncLock
    End Sub
    Private Sub m_ClientThread_Health(ByVal pMailbox As String, ByVal pInfo As String) Handles m_ClientThread.Health
        SyncLock m_Lock
            If Not m_Status.ContainsKey(pMailbox) Then
                m_Status.Add(pMailbox, New StatusInfo)
            End If
            m_Status.Item(pMailbox).AddHealthy()
        End SyncLock
    End Sub
    ''' <summary>
    ''' AddLog takes m_LockWriter inside m_Lock here. Keep this order, m_Lock then m_LockWriter,
    ''' when nesting the two locks elsewhere.
    ''' </summary>
    Private Sub m_ClientThread_Log(ByVal pInfo As String) Handles m_ClientThread.Log
        SyncLock m_Lock
            AddLog(pInfo)
        End SyncLock
    End Sub
    ''' <summary>
    ''' "PID changed" is logged only while m_Id is still -1, as btnStart leaves it, until the
    ''' first PID statement sets it.
    ''' </summary>
    Private Sub m_ClientThread_PID(ByVal pValue As Integer) Handles m_ClientThread.PID
        SyncLock m_Lock
            If m_Id = -1 Then
                AddLog("PID changed to " & pValue)
            End If
            m_Id = pValue
        End SyncLock
    End Sub

    Private Sub btnLog_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLog.Click
        Dim ScreenHeight As Int32
        Dim ScreenWidth As Int32
        With Screen.PrimaryScreen.Bounds
            ScreenWidth = .Width
            ScreenHeight = .Height
        End With
        Dim factw As Single
        Dim facth As Single
        ' Scale factors come from the primary screen. A 480 × 640 screen gives factw = facth = 2,
        ' so the box sits at (16, 144) and is 448 wide. The position and the short height use
        ' factw; only the tall height uses facth.
        factw = CSng(ScreenWidth / 240)
        facth = CSng(ScreenHeight / 320)

        tbLog.Location = New Drawing.Point(CInt(8 * factw), CInt(72 * factw))

        ' The caption names the current size. "Log[max]" means the box is tall, so this branch
        ' shrinks it to 83 × factw and relabels it "Log[min]".
        If btnLog.Text = "Log[max]" Then
            AddLog("Log windows minimized.")
            btnLog.Text = "Log[min]"
            tbLog.Size = New Drawing.Size(CInt(224 * factw), CInt(83 * factw))
            tbLog.Font = New Font("Tahoma", 8, FontStyle.Regular)
        Else
            AddLog("Log windows maximized.")
            btnLog.Text = "Log[max]"
            tbLog.Size = New Drawing.Size(CInt(224 * factw), CInt(196 * facth))
            tbLog.Font = New Font("Tahoma", 8, FontStyle.Regular)
        End If

    End Sub




    ''' <summary>
    ''' Saves the choice at once and starts or stops the update thread. It runs whenever Checked
    ''' changes, including when Load sets it.
    ''' </summary>
    Private Sub chktbLogUpdate_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chktbLogUpdate.CheckedChanged
        Dim all As New ImapPusher.AppSettingsCollection
        m_AutoLogUpdate = chktbLogUpdate.Checked
        all.AutoLogUpdate = chktbLogUpdate.Checked
        all.Save()
        If chktbLogUpdate.Checked Then
            If mRunning = False Then
                Try
                    ' Any earlier thread is ended before a new one starts. While mTh is still
                    ' Nothing, the call fails and is ignored.
                    mTh.Abort()
                Catch ex As Exception
                End Try
                AddLog("Automatically updating enabled.")
                System.Threading.Thread.Sleep(1500)
                mTh = New Threading.Thread(AddressOf update_tblog)
                Try
                    mTh.Start()
                Catch ex As Exception
                End Try
            End If
        Else
            If mRunning = True Then
                mUnloadFlag = True
            End If
            AddLog("Automatically updating disabled.")
            Try
                ' Abort ends the loop even while it sleeps, instead of waiting out the rest of its
                ' interval.
                mTh.Abort()
            Catch ex As Exception
            End Try
            ' The aborted loop never reaches its own reset, so ticking again can start a new one.
            mRunning = False
            Try
                mTh = Nothing

            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Connects to the service's status port on loopback. Its WorkThread turns the byte stream into
    ''' statements of the form HEAD@S@rest, each ended by CRLF, and raises one event per recognised
    ''' head.
    ''' </summary>
    Private Class ClientThread
        Private m_Client As TcpClient
        Public m_ConnectionProblem As Boolean = False
        ''' <summary>
        ''' A failed connect is not thrown. Instead it sets m_ConnectionProblem, which
        ''' btnStart_Click checks before starting a worker.
        ''' </summary>
        Public Sub New(ByVal pPort As Integer)
            Try
                m_Client = New TcpClient()
                m_Client.Connect(New IPEndPoint(IPAddress.Loopback, pPort))
            Catch ex As Exception
                m_ConnectionProblem = True
                ' Reaches the form through its default instance, the one Main runs, since this
                ' class holds no reference to it.
                My.Forms.MailHandler.AddLog("!Warning-A02! It was not possible to start the service." & vbNewLine & ex.Message)
                My.Forms.MailHandler.StartServiceError = True
            End Try
        End Sub
        Public Event Health(ByVal pMailbox As String, ByVal pInfo As String)
        Public Event [Error](ByVal pMailbox As String, ByVal pInfo As String)
        Public Event Log(ByVal pInfo As String)
        Public Event PID(ByVal pValue As Integer)
        Protected Sub GetHeadTail(ByVal pString As String, ByRef pHead As String, ByRef pTail As String)
            Dim index As Integer
            index = pString.IndexOf("@S@")

            pHead = pString.Substring(0, index)
            pTail = pString.Substring(index + 3)
        End Sub
        Protected Sub ProcessHealth(ByVal pStatement As String)
            Dim head As String = Nothing
            Dim tail As String = Nothing
            GetHeadTail(pStatement, head, tail)
            If head IsNot Nothing Then
                If head = "HEALTH" Then
                    RaiseEvent Health(tail, "")
                End If
            End If
        End Sub
        Protected Sub ProcessError(ByVal pStatement As String)
            Dim head As String = Nothing
            Dim tail As String = Nothing

            GetHeadTail(pStatement, head, tail)
            If head IsNot Nothing Then
                If head = "ERROR" Then
                    ' The tail is split again into mailbox and message, so an ERROR statement
                    ' needs two separators; head and tail are reused as the outputs.
                    GetHeadTail(tail, head, tail)

                    RaiseEvent [Error](head, tail)
                End If
            End If
        End Sub
        Protected Sub ProcessLog(ByVal pStatement As String)
            Dim head As String = Nothing
            Dim tail As String = Nothing

            GetHeadTail(pStatement, head, tail)
            If head IsNot Nothing Then
                If head = "LOG" Then
                    RaiseEvent Log(tail)
                End If
            End If
        End Sub
        Protected Sub ProcessPID(ByVal pStatement As String)
            Dim head As String = Nothing
            Dim tail As String = Nothing

            GetHeadTail(pStatement, head, tail)
            If head IsNot Nothing Then
                If head = "PID" Then
                    ' tail is converted implicitly to Integer for the event, so "PID@S@42" reports
                    ' 42, and a non-numeric tail throws InvalidCastException.
                    RaiseEvent PID(tail)
                End If
            End If
        End Sub
        ''' <summary>
        ''' The prefix tests are independent and only pick a parser. Each parser then requires the
        ''' exact head, so "LOGX@S@a" reaches ProcessLog but raises nothing.
        ''' </summary>
        Protected Sub ProcessStatement(ByVal pStatement As String)
            If pStatement.StartsWith("HEALTH") Then
                ProcessHealth(pStatement)
            End If

            If pStatement.StartsWith("ERROR") Then
                ProcessError(pStatement)
            End If

            If pStatement.StartsWith("LOG") Then
                ProcessLog(pStatement)
            End If

            If pStatement.StartsWith("PID") Then
                ProcessPID(pStatement)
            End If
        End Sub
        ''' <summary>
        ''' Takes the text before the first CRLF as one statement and moves the ByRef buffer past
        ''' it. For example, "PID@S@7" + CRLF + "LOG@S" leaves "LOG@S" waiting for the rest of its
        ''' line.
        ''' </summary>
        Protected Sub ProcessLine(ByRef pLine As String)
            ' The caller loops only while a CRLF is present. Without one, IndexOf would be -1 and
            ' Substring would throw.
            Dim statement As String = pLine.Substring(0, pLine.IndexOf(vbNewLine))
            pLine = pLine.Substring(pLine.IndexOf(vbNewLine) + 2)

            ProcessStatement(statement)
        End Sub
        ''' <summary>
        ''' Reads up to 1024 bytes at a time as ASCII into bag and processes every complete line
        ''' before reading again. A statement split across reads, even between its CR and LF, stays
        ''' in bag until it is complete.
        ''' </summary>
        Public Sub WorkThread()
            Dim s As String
            Dim stream As NetworkStream
            Dim array(1023) As Byte
            Dim count As Int32

            stream = m_Client.GetStream()

            Try
                ' If the first read fails, count keeps its default of 0 and the loop below is
                ' skipped.
                count = stream.Read(array, 0, array.Length)
            Catch ex As Exception
            End Try
            Dim bag As String = ""
            ' count is used as a Boolean: any non-zero byte count continues the loop. A count of
            ' 0, which Read returns when the service closes the connection, ends the thread.
            Do While (count)
                s = Encoding.ASCII.GetString(array, 0, count)
                bag &= s
                Do While bag.IndexOf(vbNewLine) >= 0
                    ProcessLine(bag)
                Loop
                Try
                    count = stream.Read(array, 0, array.Length)
                Catch ex As Exception
                    ' A broken connection ends the loop as a closed one does.
                    count = 0
                End Try
            Loop
        End Sub
        ''' <summary>
        ''' Same loop as WorkThread, except that a failed first read is not caught and a failed
        ''' later read is logged as a warning. btnStart_Click starts WorkThread, not this one.
        ''' </summary>
        Public Sub WorkThread1()
            Dim s As String
            Dim stream As NetworkStream
            Dim array(1023) As Byte
            Dim count As Int32

            stream = m_Client.GetStream()
            count = stream.Read(array, 0, array.Length)

            Dim bag As String = ""
            Do While (count)
                s = Encoding.ASCII.GetString(array, 0, count)
                bag &= s
                Do While bag.IndexOf(vbNewLine) >= 0
                    ProcessLine(bag)
                Loop
                Try
                    count = stream.Read(array, 0, array.Length)
                Catch ex As Exception
                    My.Forms.MailHandler.AddLog("!Warning-A04!" & vbNewLine & ex.Message)
                    count = 0
                End Try
            Loop
        End Sub
        Private m_Thread As Thread
        Public Property Thread() As Thread
            Get
                Return m_Thread
            End Get
            Set(ByVal value As Thread)
                m_Thread = value
            End Set
        End Property

        ''' <summary>
        ''' Closes the TcpClient; a Read then pending in WorkThread fails, its catch sets count to
        ''' 0, and the loop ends.
        ''' </summary>
        Public Sub Close()
            m_Client.Close()
        End Sub
    End Class

    ''' <summary>
    ''' Delegate types for the Invoke calls in AddText, SelectionEnd and ScrollBottom; each matches
    ''' its target's parameters.
    ''' </summary>
    Public Delegate Function DelgAddText(ByVal pText As String) As Integer
    Public Delegate Sub DelgScrollToCaret()
    Public Delegate Sub DelgSelectionStart(ByVal Cnt As Integer)
End Class
