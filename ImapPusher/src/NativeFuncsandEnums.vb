' Wraps native calls from SSLLib and coredll.dll and lists the device's network connections.
' GetAvailableConnections checks the connection manager through EnsureConnMgrReady, then asks
' enumerateconnections for one description per index until it returns -1.
Imports System.Net.Sockets
Imports System.Text
Imports System.Runtime.InteropServices

Public Class NativeFuncs

    Public Enum CSIDL As Integer
        CSIDL_PROGRAMS = 2
        CSIDL_PERSONAL = 5
        CSIDL_STARTUP = 7
        CSIDL_APPDATA = 26
        CSIDL_FAVORITES_GRYPHON = 6
        CSIDL_DESKTOP = 0
    End Enum
    ''' <summary>
    ''' EnsureConnMgrReady treats -1 from this as failure and logs the text left in the buffer.
    ''' </summary>
    <DllImport("SSLLib")> _
    Public Shared Function ensureconnmgrready(ByVal pErrorString As System.Text.StringBuilder) As Integer
    End Function

    <DllImport("SSLLib")> _
    Public Shared Function enumerateconnections(ByVal pIndex As Integer, ByVal pDestinationInfo As StringBuilder) As Integer
    End Function

    ' Parameter:   pUseSpecific says if use or not the parameter  "pSpecificNetwork"
    '              if pUseSpecific = false, "ensureconnected" will choose any among the site's connections
    '              if pUseSpecific = true, "ensureconnected" will connect to the connection describ. in the parameter "pSpecificNetwork"

    <DllImport("SSLLib")> _
    Public Shared Function ensureconnected(ByVal pErrorString As StringBuilder, ByVal pHostName As String, ByVal pUseSpecific As Boolean, ByVal pSpecificNetwork As Integer) As Integer
    End Function

    ''' <summary>
    ''' Fills lpszPath with the path of the folder that nFolder names.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("coredll.dll")> _
    Public Shared Function SHGetSpecialFolderPath(ByVal hwndOwner As IntPtr, ByVal lpszPath As System.Text.StringBuilder, ByVal nFolder As CSIDL, ByVal fCreate As Boolean) As Boolean
    End Function

End Class


Public Class ConnectionsEnumerator

    Public Shared Function GetAvailableConnections() As List(Of String)
        Dim listofConnections As New List(Of String)
        ' If the manager isn't ready, the list comes back empty.
        If (EnsureConnMgrReady()) Then
            Dim index As Integer = 0
            ' Stops only on exactly -1, so with -1 at index 3, indexes 0, 1 and 2 give three
            ' entries.
            Do While (1 = 1)
                Dim sb As New StringBuilder(1024)
                Dim result As Integer = NativeFuncs.enumerateconnections(index, sb)
                If (result = -1) Then
                    Exit Do
                End If

                listofConnections.Add(sb.ToString())
                index += 1
            Loop
        End If
        Return listofConnections
    End Function

    Public Shared Function EnsureConnMgrReady() As Boolean
        Dim sb As New StringBuilder(1024)
        Try
            Dim flg As Integer = NativeFuncs.ensureconnmgrready(sb)

            If (flg = -1) Then
                System.Diagnostics.Trace.WriteLine("Error on loading System Connection. " + sb.ToString())
                Return False
            End If

            Return True
        Catch ex As Exception
            ' A failed native call, such as a missing SSLLib, warns the user. The function then
            ' ends without Return, so it gives False, the Boolean default.
            MsgBox("!Warning-C21!" & ControlChars.CrLf & "Error on loading System Connection." & ControlChars.CrLf & ex.Message, MsgBoxStyle.Critical, "MailHandler")
            System.Diagnostics.Trace.WriteLine("Error on loading System Connection. " + ex.Message)
        End Try
    End Function
End Class
