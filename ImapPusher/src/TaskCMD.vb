''' <summary>
''' Finds or kills running processes by exact executable name through OpenNETCF.ToolHelp. Both
''' functions walk the whole process snapshot, count the matches, and wrap any error in a new
''' exception carrying Err.Number and Err.Description.
''' </summary>
Public Class TaskCMD  'Support Only via OPENNETCF

    '*******************************************************************************
    '*  This TaskCMD Class is designed for Windows Mobile and the .NET Compact Framework
    '*  Using the OpenNETCF.ToolHelp library to scan and kill applications
    '*  This TaskCMD.KillTask - ("name of application, module ...  as string")
    '*  sample: TaskCMD.KillTask("GPSinSymbianGSM.exe")

    Public Shared Function KillTask(ByVal killtaskname As String) As Integer

        Dim loopcount As Integer
        Dim killedtasks As Integer

        ' Any runtime error below, including the Throw after the loop, jumps to ErrorHandler,
        ' which rethrows it with its number and text.
        On Error GoTo ErrorHandler

        Dim Amount As Integer
        Dim processItems() As OpenNETCF.ToolHelp.ProcessEntry = OpenNETCF.ToolHelp.ProcessEntry.GetProcesses()
        ' UBound is the last index, so five processes give 4 and the loop visits 0 through 4.
        Amount = UBound(processItems)

        Do While loopcount < Amount + 1

            Dim myExe As String

            myExe = processItems(loopcount).ExeFile

            If myExe = killtaskname Then

                processItems(loopcount).Kill()
                killedtasks += 1
            End If

            loopcount += 1
        Loop


        ' An Amount below 1 means one process or none in the snapshot. This check runs after any
        ' kills are already done.
        If Amount < 1 Then Throw New System.Exception("Error no applications found - Seems to be, that  Task Commands not working.")
        Return killedtasks

ErrorHandler:
        Throw New System.Exception("Error on KillTask #" & Err.Number & "# with Message: " & Err.Description)
    End Function


    Public Shared Function SearchTask(ByVal searchtaskname As String) As Integer

        Dim loopcount As Integer
        Dim foundtasks As Integer

        ' Same error rule as KillTask: the Throw below also lands in ErrorHandler.
        On Error GoTo ErrorHandler

        Dim Amount As Integer
        Dim processItems() As OpenNETCF.ToolHelp.ProcessEntry = OpenNETCF.ToolHelp.ProcessEntry.GetProcesses()
        Amount = UBound(processItems)

        Do While loopcount < Amount + 1

            Dim myExe As String

            myExe = processItems(loopcount).ExeFile

            If myExe = searchtaskname Then

                ' Only logs each match and changes nothing.
                System.Diagnostics.Trace.Write("Found Application: " & processItems(loopcount).ExeFile & " / with ProcessID: " & processItems(loopcount).ProcessID.ToString & " / with Threads: " & processItems(loopcount).ThreadCount.ToString & " / on BaseAddress: " & processItems(loopcount).BaseAddress.ToString)

                foundtasks += 1
            End If

            loopcount += 1
        Loop

        If Amount < 1 Then Throw New System.Exception("Error no applications found - Seems to be, that  Task Commands not working.")
        Return foundtasks

ErrorHandler:
        Throw New System.Exception("Error on SearchTask #" & Err.Number & "# with Message: " & Err.Description)
    End Function

End Class
