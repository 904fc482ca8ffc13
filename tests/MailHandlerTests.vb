Imports System.Threading
Imports ImapPusher

''' <summary>MailHandler's form, shown under the test display (xvfb-run) as the program shows it.</summary>
Public Class MailHandlerTests

    ''' <summary>
    ''' Once a window titled pTitle shows, the form's thread hands it to pAct, as a user acts on a
    ''' dialog while it is open.
    ''' </summary>
    Private Shared Sub WhenShown(ByVal pTitle As String, ByVal pAct As Action(Of Windows.Forms.Form))
        ' A Windows.Forms.Timer ticks on the thread that handles the form's messages. So it still
        ' fires while the click that opened the dialog is waiting in that dialog's message loop.
        Dim timer As New Windows.Forms.Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   For Each shown As Windows.Forms.Form In Windows.Forms.Application.OpenForms
                                       If shown.Visible AndAlso shown.Text = pTitle Then
                                           ' The timer stops before pAct runs, so each WhenShown
                                           ' acts once. A WhenShown nested inside pAct starts its
                                           ' own timer.
                                           timer.Stop()
                                           pAct(shown)
                                           ' pAct may close the form, which changes OpenForms, so
                                           ' going on with the loop could fail.
                                           Exit For
                                       End If
                                   Next
                               End Sub
        timer.Start()
    End Sub

    ''' <summary>Waits up to 20 seconds for pDone while the form's thread keeps handling its messages.</summary>
    Private Shared Sub WaitUntil(ByVal pDone As Func(Of Boolean))
        ' DoEvents lets timer ticks and calls posted by other threads run. On timeout the method
        ' just returns, and the caller's next Assert reports the failure.
        Dim deadline As DateTime = DateTime.Now.AddSeconds(20)
        Do Until pDone() OrElse DateTime.Now > deadline
            Windows.Forms.Application.DoEvents()
            Thread.Sleep(50)
        Loop
    End Sub

    ''' <summary>
    ''' The steps share one form and one settings folder, and each step starts from what the one
    ''' before saved.
    ''' </summary>
    <Fact>
    Public Sub M2_NewSavesM3_EditRenamesM4_DeleteRemovesM11_SchedulerToggles()
        NewSettingsFolder()
        Dim form As New Global.MailHandler.MailHandler
        form.Show()
        Dim modes As New List(Of String)
        ' The handler is set up before the click, because the click returns only once the dialog
        ' is closed.
        WhenShown("Settings", Sub(f)
                                  Dim dialog As Global.MailHandler.Settings = f
                                  dialog.btnSchedulerManager.PerformClick()
                                  modes.Add(dialog.btnSchedulerManager.Text)
                                  dialog.btnSchedulerManager.PerformClick()
                                  modes.Add(dialog.btnSchedulerManager.Text)
                                  ' Cancel saves nothing, so no mailbox is stored.
                                  dialog.btnSettings_Cancel.PerformClick()
                              End Sub)
        form.btnNew.PerformClick()
        Assert.Equal({"Scheduler Mode - [On]", "Scheduler Mode - [Off]"}, modes)
        Assert.Empty(New AppSettingsCollection().Settings)

        ' Ticking Save Password warns; the dialog's own close saves.
        Dim warned As Boolean
        WhenShown("Settings", Sub(f)
                                  Dim dialog As Global.MailHandler.Settings = f
                                  dialog.tbBoxName.Text = "box"
                                  dialog.tbPassword.Text = "s3cret"
                                  dialog.cbDestinations.SelectedIndex = dialog.cbDestinations.Items.Count - 1
                                  ' This is registered inside the first handler, so its timer
                                  ' starts only once Settings is open and the warning can show
                                  ' over it.
                                  WhenShown("Warning", Sub(w)
                                                           warned = True
                                                           w.Close()
                                                       End Sub)
                                  ' A click sets CheckState; under Mono, setting Checked in code raises no CheckStateChanged.
                                  dialog.chkSaveSettings.CheckState = Windows.Forms.CheckState.Checked
                                  dialog.Close()
                              End Sub)
        form.btnNew.PerformClick()
        Assert.True(warned)
        Assert.DoesNotContain("s3cret", File.ReadAllText(New AppSettingsCollection().GetFileName()))
        Dim box As AppSettings = New AppSettingsCollection().Settings("box")
        Assert.Equal("s3cret", box.Password)
        ' The destination list has one entry more than the available connections, and list index i
        ' is stored as connection i-1. For example, with 3 connections the list holds 4 entries,
        ' and picking the last one (index 3) stores 2.
        Assert.Equal(ConnectionsEnumerator.GetAvailableConnections().Count - 1, box.SpecificConnection)

        ' The time-period dialog opens filled from the same mailbox, its destination included.
        Dim shownBox As String = Nothing
        Dim shownDestination As Integer
        WhenShown("Settings", Sub(f)
                                  Dim dialog As Global.MailHandler.Settings = f
                                  shownBox = dialog.tbBoxName.Text
                                  shownDestination = dialog.cbDestinations.SelectedIndex
                                  dialog.Close()
                              End Sub)
        ' This is called with just the mailbox name, so the dialog must fill itself from the saved
        ' settings.
        form.GatherSettingsPeriodeTimePeriode("box")
        Assert.Equal("box", shownBox)
        Assert.Equal(box.SpecificConnection + 1, shownDestination)
        ' Opening that dialog must leave the stored destination as it was.
        Assert.Equal(box.SpecificConnection, New AppSettingsCollection().Settings("box").SpecificConnection)

        ' Edit under another name, Save Password unticked.
        form.lstMailboxes.SelectedIndex = 0
        WhenShown("Settings", Sub(f)
                                  Dim dialog As Global.MailHandler.Settings = f
                                  dialog.tbBoxName.Text = "renamed"
                                  dialog.chkSaveSettings.Checked = False
                                  dialog.Close()
                              End Sub)
        form.btnEdit.PerformClick()
        ' Cast turns the item objects into strings so they can be compared with the expected
        ' array.
        Assert.Equal({"renamed"}, form.lstMailboxes.Items.Cast(Of String)())
        Dim saved As Dictionary(Of String, AppSettings) = New AppSettingsCollection().Settings
        ' The old key "box" is gone, so an edit with a new name replaces the entry rather than
        ' adding a second one.
        Assert.Equal({"renamed"}, saved.Keys)
        ' With Save Password unticked, the password is stored empty.
        Assert.Equal("", saved("renamed").Password)
        Assert.Equal(box.SpecificConnection, saved("renamed").SpecificConnection)

        form.lstMailboxes.SelectedIndex = 0
        form.btnDelete.PerformClick()
        Assert.Empty(form.lstMailboxes.Items)
        Assert.Empty(New AppSettingsCollection().Settings)
        form.Close()
    End Sub

    <Fact>
    Public Sub M1_SavedStatusPortSurvivesTheNextStart()
        NewSettingsFolder()
        Dim first As New Global.MailHandler.MailHandler
        first.Show()
        ' Closing the first form stores the port, and the second form then reads it at start-up.
        first.nudPort.Value = 52000
        first.Close()

        Dim second As New Global.MailHandler.MailHandler
        second.Show()
        ' NumericUpDown.Value is a Decimal, hence the D suffix.
        Assert.Equal(52000D, second.nudPort.Value)
        second.Close()
        Assert.Equal(52000, New AppSettingsCollection().StatusPortBasic)
    End Sub

    <Fact>
    Public Sub M8_AutoUpdShowsTheLogAndLogButtonResizesIt()
        NewSettingsFolder()
        Dim form As New Global.MailHandler.MailHandler
        form.Show()
        ' AutoUpd is ticked before AddLog, so the log thread is already running when the line
        ' comes in.
        form.chktbLogUpdate.Checked = True
        form.AddLog("a line for the log box")
        ' The log thread fills the box through the form's thread.
        WaitUntil(Function() form.tbLog.Text.Contains("a line for the log box"))
        Assert.Contains("a line for the log box", form.tbLog.Text)
        ' Unticked and ticked again, AutoUpd runs the log thread anew.
        form.chktbLogUpdate.Checked = False
        form.chktbLogUpdate.Checked = True
        form.AddLog("a line once AutoUpd is back")
        WaitUntil(Function() form.tbLog.Text.Contains("a line once AutoUpd is back"))
        Assert.Contains("a line once AutoUpd is back", form.tbLog.Text)

        ' The first click gives the tall log box and the label "Log[max]". The second click
        ' shrinks it again.
        form.btnLog.PerformClick()
        Dim maxHeight As Integer = form.tbLog.Height
        Assert.Equal("Log[max]", form.btnLog.Text)
        form.btnLog.PerformClick()
        Assert.Equal("Log[min]", form.btnLog.Text)
        Assert.True(form.tbLog.Height < maxHeight)
        form.Close()
    End Sub

    <Fact>
    Public Sub M5_StartConnectsToTheServiceM7_StatusShowsItsErrorM6_StopEndsIt()
        Dim folder As String = NewSettingsFolder()
        Dim peer As New ScriptedPeer
        Dim all As New AppSettingsCollection
        ' An unused port for the status connection, and a trace file kept inside the test's
        ' folder.
        all.StatusPortBasic = FreePort()
        all.TraceFileLocationBasic = Path.Combine(folder, "trace.txt")
        ' Port points the service's IMAP connection at the scripted peer. RefreshSocketRead is 1
        ' second.
        all.Settings.Add("box", New AppSettings With {.MailboxName = "box", .Username = "user", .Password = "pw", .Server = "127.0.0.1", .Port = peer.Port, .SpecificConnection = -1, .RefreshSocketReset = 600, .RefreshSocketRead = 1, .RefreshConnection = 600})
        all.Save()
        ' No service may be left from earlier, or the Single lookup below would find two
        ' processes.
        Assert.Equal(0, TaskCMD.SearchTask("ImapPusherService.exe"))

        Dim form As New Global.MailHandler.MailHandler
        form.Show()
        form.btnStart.PerformClick()
        Try
            peer.Accept()
            Dim login As String = peer.Expect("LOGIN ""user"" ""pw""")
            ' ProcessEntry gives the name from the command line, so the service's .exe name finds
            ' it under Mono. Single requires exactly one.
            Dim pid As Integer = OpenNETCF.ToolHelp.ProcessEntry.GetProcesses().Single(Function(p) p.ExeFile = "ImapPusherService.exe").ProcessID
            ' The PID line is the first thing the service sends on the status port, and logging it
            ' shows the form has connected.
            WaitUntil(Function() String.Join(vbLf, form.m_Log.ToArray()).Contains("PID changed to " & pid))
            ' Once MailHandler listens, the refused login comes through as the mailbox's one error.
            peer.Send(login & " NO wrong password")
            ' The service traces after it reports the error, and both come in that order.
            WaitUntil(Function() String.Join(vbLf, form.m_Log.ToArray()).Contains("box:can't continue"))

            Dim shown As New List(Of String)
            ' Both handlers run at once. Each timer stops only on its own title, so the service
            ' window is closed whichever shows first.
            WhenShown("MailHandler-Service", Sub(f) f.Close())
            WhenShown("Status Display", Sub(f)
                                            Dim display As Global.MailHandler.StatusDisplay = f
                                            shown.AddRange({display.lblNumErrors.Text, display.txtLastError.Text, display.lblServicePID.Text})
                                            f.Close()
                                        End Sub)
            form.lstMailboxes.SelectedIndex = 0
            form.btnStatus.PerformClick()
            ' The NO reply appears as one counted error with the service's own wording, next to
            ' the PID found above.
            Assert.Equal({"Num Errors: 1", "Last Error: Login refused, please check credentials.", "Service PID: " & pid}, shown)
        Finally
            ' Stop runs even after a failed assertion, so no service stays running for the next
            ' test.
            form.btnStop.PerformClick()
        End Try
        Assert.Contains("is now stopped", String.Join(vbLf, form.m_Log.ToArray()))
        Assert.Equal(0, TaskCMD.SearchTask("ImapPusherService.exe"))
        form.Close()
    End Sub

    <Fact>
    Public Sub M5_AStatusConnectionResetEndsTheReaderWithNoLineTwice()
        NewSettingsFolder()
        Dim service As New ScriptedPeer
        Dim form As New Global.MailHandler.MailHandler
        form.Show()
        ' The reader that Start or Connect hands the status port, here the test's own port.
        Dim readerType As Type = GetType(Global.MailHandler.MailHandler).GetNestedType("ClientThread", Reflection.BindingFlags.NonPublic)
        Dim reader As Object = Activator.CreateInstance(readerType, service.Port)
        ' Setting the form's m_ClientThread makes the form treat this reader as its own.
        GetType(Global.MailHandler.MailHandler).GetProperty("m_ClientThread", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(form, reader)
        ' WorkThread blocks on socket reads, so it gets its own thread, off the form's.
        Dim work As New Thread(Sub() readerType.GetMethod("WorkThread").Invoke(reader, Nothing))
        work.Start()
        service.Accept()
        ' The text after "LOG@S@" becomes a log entry, which is why the check is on the line's
        ' end.
        service.Send("LOG@S@one status line")
        WaitUntil(Function() form.m_Log.ToArray().Any(Function(entry) entry.EndsWith("one status line")))
        ' A reset rather than a plain close. The reader must end within 10 seconds.
        service.Drop()
        Assert.True(work.Join(10000))
        ' The reset must not log the last status line a second time.
        Assert.Single(form.m_Log.Where(Function(entry) entry.EndsWith("one status line")))
        form.Close()
    End Sub
End Class
