Imports System.Reflection
Imports System.Threading
Imports ImapPusher

''' <summary>MailHandler's form, shown under the test display (xvfb-run) as the program shows it.</summary>
Public Class MailHandlerTests

    <Fact>
    Public Sub M1_SavedStatusPortSurvivesTheNextStart()
        NewSettingsFolder()
        Dim first As New Global.MailHandler.MailHandler
        first.Show()
        first.nudPort.Value = 52000
        first.Close()

        Dim second As New Global.MailHandler.MailHandler
        second.Show()
        Assert.Equal(52000D, second.nudPort.Value)
        second.Close()
        Assert.Equal(52000, New AppSettingsCollection().StatusPortBasic)
    End Sub

    <Fact>
    Public Sub M5_StartConnectsToTheServiceAndM6_StopEndsIt()
        Dim folder As String = NewSettingsFolder()
        Dim all As New AppSettingsCollection
        all.StatusPortBasic = FreePort()
        all.TraceFileLocationBasic = Path.Combine(folder, "trace.txt")
        ' Nothing listens on this mailbox's port, so the service reports an error for it.
        all.Settings.Add("box", New AppSettings With {.MailboxName = "box", .Username = "user", .Password = "pw", .Server = "127.0.0.1", .Port = FreePort(), .SpecificConnection = -1, .RefreshSocketReset = 600, .RefreshSocketRead = 1, .RefreshConnection = 1})
        all.Save()
        Assert.Equal(0, TaskCMD.SearchTask("ImapPusherService.exe"))

        Dim form As New Global.MailHandler.MailHandler
        form.Show()
        form.btnStart.PerformClick()
        Try
            Dim status = CType(GetType(Global.MailHandler.MailHandler).GetField("m_Status", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form), Dictionary(Of String, Global.MailHandler.StatusInfo))
            Dim deadline As DateTime = DateTime.Now.AddSeconds(20)
            Do Until status.ContainsKey("box") OrElse DateTime.Now > deadline
                Thread.Sleep(200)
            Loop
            Dim pid As Integer = OpenNETCF.ToolHelp.ProcessEntry.GetProcesses().Single(Function(p) p.ExeFile = "ImapPusherService.exe").ProcessID
            Dim log As String = String.Join(vbLf, form.m_Log.ToArray())
            Assert.Contains("PID changed to " & pid, log)
            Assert.Contains("box:socket errored out.", log)
            Assert.True(status("box").NumErrors > 0)
            Assert.Contains("cannot connect to 127.0.0.1", status("box").LastError)
        Finally
            form.btnStop.PerformClick()
        End Try
        Assert.Contains("is now stopped", String.Join(vbLf, form.m_Log.ToArray()))
        Assert.Equal(0, TaskCMD.SearchTask("ImapPusherService.exe"))
        form.Close()
    End Sub
End Class
