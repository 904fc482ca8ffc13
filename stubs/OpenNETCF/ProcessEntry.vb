''' <summary>
''' Stand-in for OpenNETCF.ToolHelp.ProcessEntry of Windows Mobile: this machine's processes through
''' System.Diagnostics.Process, with only the members that TaskCMD calls.
''' </summary>
Namespace ToolHelp
    Public Class ProcessEntry
        Private m_Process As Process
        Private m_ExeFile As String

        Public Sub New(ByVal pProcess As Process)
            m_Process = pProcess
            m_ExeFile = pProcess.ProcessName
            ' Mono shows every managed program as "mono-sgen", so the .exe named on the command line wins.
            Try
                For Each arg As String In IO.File.ReadAllText("/proc/" & pProcess.Id & "/cmdline").Split(ControlChars.NullChar)
                    If arg.EndsWith(".exe", StringComparison.OrdinalIgnoreCase) Then
                        m_ExeFile = IO.Path.GetFileName(arg)
                        Exit For
                    End If
                Next
            Catch ex As Exception
            End Try
        End Sub

        Public Shared Function GetProcesses() As ProcessEntry()
            Dim entries As New Collections.Generic.List(Of ProcessEntry)
            For Each p As Process In Process.GetProcesses()
                Try
                    entries.Add(New ProcessEntry(p))
                Catch ex As InvalidOperationException
                    ' The process ended while the list was taken.
                End Try
            Next
            Return entries.ToArray()
        End Function

        Public ReadOnly Property ExeFile() As String
            Get
                Return m_ExeFile
            End Get
        End Property

        Public ReadOnly Property ProcessID() As Integer
            Get
                Return m_Process.Id
            End Get
        End Property

        Public ReadOnly Property ThreadCount() As Integer
            Get
                Return m_Process.Threads.Count
            End Get
        End Property

        Public ReadOnly Property BaseAddress() As IntPtr
            Get
                Return m_Process.MainModule.BaseAddress
            End Get
        End Property

        Public Sub Kill()
            m_Process.Kill()
            m_Process.WaitForExit()
        End Sub
    End Class
End Namespace
