Imports ImapPusher

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Helpers shared by the test classes in this assembly.
''' </summary>
Public Module TestSetup
    ''' <summary>
    ''' Points the application-data folder, and so MailHandler.xml, at a new empty folder.
    ''' </summary>
    Public Function NewSettingsFolder() As String
        ' A GUID in "N" format gives a new folder name on every call, so each test starts from
        ' settings that nothing has saved yet.
        Dim folder As String = Path.Combine(Path.GetTempPath(), "mh-tests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        ' The variable is set for the whole test process, so every later settings load reads the
        ' folder set last. The assembly attribute above turns off parallel tests so that two tests
        ' don't switch it under each other.
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", folder)
        Return folder
    End Function

    ''' <summary>
    ''' Port 0 lets the system pick an unused port. The listener is stopped right away so the caller
    ''' can bind that port itself.
    ''' </summary>
    Public Function FreePort() As Integer
        Dim free As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        free.Start()
        FreePort = CType(free.LocalEndpoint, Net.IPEndPoint).Port
        free.Stop()
    End Function
End Module

Public Class LibraryTests

    <Fact>
    Public Sub L1_MailboxAndPasswordSurviveSaveAndLoad()
        NewSettingsFolder()
        Dim all As New AppSettingsCollection
        Dim box As New AppSettings With {.MailboxName = "Mobil", .Username = "user", .Password = "s3cret", .Server = "localhost", .Port = 143, .SpecificConnection = -1, .RefreshSocketReset = 600, .RefreshSocketRead = 5, .RefreshConnection = 60}
        all.Settings.Add(box.MailboxName, box)
        all.SettingsTimePeriode.Add(box.MailboxName, New AppSettingsTimePeriode With {.PeriodeMailboxName = "Mobil", .PeriodeRerunTime = 10})
        all.StatusPortBasic = 52000
        all.Save()

        ' The password must not be in the file as plain text, yet it must come back from a fresh
        ' load. Save therefore writes it in a changed form, and loading turns it back.
        Dim stored As String = File.ReadAllText(all.GetFileName())
        Assert.DoesNotContain("s3cret", stored)
        Assert.Contains("Password=""", stored)

        ' A new collection reads the file again, as the next program start would.
        Dim again As New AppSettingsCollection
        Assert.Equal("s3cret", again.Settings("Mobil").Password)
        Assert.Equal(143, again.Settings("Mobil").Port)
        ' SpecificConnection -1 loads back as UseSpecific False.
        Assert.False(again.Settings("Mobil").UseSpecific)
        Assert.Equal(52000, again.StatusPortBasic)
        Assert.Equal(10, again.SettingsTimePeriode("Mobil").PeriodeRerunTime)
    End Sub

    <Fact>
    Public Sub L2_SearchTaskFindsAndKillTaskEndsAProgram()
        Dim folder As String = NewSettingsFolder()
        Dim probe As String = Path.Combine(folder, "TaskProbe.exe")
        ' The copy is started by its .exe path, so ProcessEntry takes "TaskProbe.exe" from /proc
        ' cmdline and not the plain process name.
        File.Copy("/bin/sleep", probe)
        Process.Start("chmod", "+x " & probe).WaitForExit()
        Dim started As Process = Process.Start(probe, "60")
        Try
            Assert.Equal(1, TaskCMD.SearchTask("TaskProbe.exe"))
            Assert.Equal(1, TaskCMD.KillTask("TaskProbe.exe"))
            Assert.Equal(0, TaskCMD.SearchTask("TaskProbe.exe"))
        Finally
            ' This ends the probe only if an assertion failed before KillTask did.
            If Not started.HasExited Then started.Kill()
        End Try
    End Sub
End Class
