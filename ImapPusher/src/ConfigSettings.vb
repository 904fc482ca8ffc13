' Holds the mail pusher's configuration and stores it as one XML file in the user's application
' data folder. AppSettingsCollection drives the process. Its constructor reads the file, builds
' one AppSettings per mailbox element, and builds AppSettingsTimePeriode objects from that
' element's children. Its Save rebuilds the whole file from the two dictionaries. Each settings
' class reads and writes its own attributes on an element the collection hands it, and AppSettings
' sends the password through its Rijndael encrypt/decrypt pair on save and load. A time period is
' linked to its mailbox only by mailbox name. The file ends with an exception that writes a trace
' line when created and a lock-guarded running counter.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Settings for one mailbox connection. Save writes them as attributes on one XML element, and Load
''' reads them back from that element.
''' </summary>
Public Class AppSettings
    Private m_Server As String
    Private m_Port, m_StatusServicePort As Integer
    Private m_PortSSL As Boolean
    Private m_SpecificConnection As Integer
    Private m_Username As String
    Private m_Password As String
    Private m_MailboxName As String
    Private m_DoTracing As Boolean
    Private m_TraceFileLocationBasic As String
    Private m_RefreshSocketReset, m_RefreshSocketRead, m_RefreshConnection As Integer
    Private m_AutoStartCheckConfig, m_AutoStartService As Boolean
    ' Placeholder: set the 16-byte IV here
    Private m_IV() As Byte = New Byte(15) {}
    ' Placeholder: set the 32-byte key here
    Private m_Key() As Byte = New Byte(31) {}

    Public Property Server() As String
        Get
            Return m_Server
        End Get
        Set(ByVal Value As String)
            m_Server = Value
        End Set
    End Property
    Public Property Port() As Integer
        Get
            Return m_Port
        End Get
        Set(ByVal Value As Integer)
            m_Port = Value
        End Set
    End Property
    Public Property PortSSL() As Boolean
        Get
            Return m_PortSSL
        End Get
        Set(ByVal Value As Boolean)
            m_PortSSL = Value
        End Set
    End Property
    Public Property StatusServicePort() As Integer
        Get
            Return m_StatusServicePort
        End Get
        Set(ByVal Value As Integer)
            m_StatusServicePort = Value
        End Set
    End Property
    Public Property Username() As String
        Get
            Return m_Username
        End Get
        Set(ByVal Value As String)
            m_Username = Value
        End Set
    End Property
    Public Property Password() As String
        Get
            Return m_Password
        End Get
        Set(ByVal Value As String)
            m_Password = Value
        End Set
    End Property
    Public Property MailboxName() As String
        Get
            Return m_MailboxName
        End Get
        Set(ByVal Value As String)
            m_MailboxName = Value
        End Set
    End Property
    Public Property DoTracing() As Boolean
        Get
            Return m_DoTracing
        End Get
        Set(ByVal Value As Boolean)
            m_DoTracing = Value
        End Set
    End Property
    Public Property TraceFileLocationBasic() As String
        Get
            Return m_TraceFileLocationBasic
        End Get
        Set(ByVal Value As String)
            m_TraceFileLocationBasic = Value
        End Set
    End Property
    Public Property RefreshSocketReset() As Integer
        Get
            Return m_RefreshSocketReset
        End Get
        Set(ByVal Value As Integer)
            m_RefreshSocketReset = Value
        End Set
    End Property
    Public Property RefreshSocketRead() As Integer
        Get
            Return m_RefreshSocketRead
        End Get
        Set(ByVal Value As Integer)
            m_RefreshSocketRead = Value
        End Set
    End Property
    Public Property RefreshConnection() As Integer
        Get
            Return m_RefreshConnection
        End Get
        Set(ByVal Value As Integer)
            m_RefreshConnection = Value
        End Set
    End Property
    Public Property AutoStartCheckConfig() As Boolean
        Get
            Return m_AutoStartCheckConfig
        End Get
        Set(ByVal Value As Boolean)
            m_AutoStartCheckConfig = Value
        End Set
    End Property
    Public Property SpecificConnection() As Integer
        Get
            Return m_SpecificConnection
        End Get
        Set(ByVal Value As Integer)
            m_SpecificConnection = Value
        End Set
    End Property
    ''' <summary>
    ''' SpecificConnection uses -1 to mean "no specific connection". Any other value, including 0,
    ''' makes this True.
    ''' </summary>
    Public ReadOnly Property UseSpecific() As Boolean
        Get
            Return (SpecificConnection <> -1)
        End Get
    End Property
    ''' <summary>
    ''' Turns each ASCII byte of the password into hex text separated by spaces, encrypts that text
    ''' with Rijndael using the class's m_Key and m_IV arrays, and returns Base64. DecryptPassword
    ''' reverses every step, so it must use the same key and IV bytes.
    ''' </summary>
    Public Function EncryptPassword(ByVal pPass As String) As String
        ' Prepending "0" makes Nothing and "" both give length 1, so an empty or missing password
        ' is returned as is rather than encrypted.
        If Len("0" & pPass) = 1 Then
            Return pPass
        End If

        Dim encstr() As Byte
        Dim encode As CryptoStream
        Dim outputByte() As Byte
        Dim mryOutput As MemoryStream
        Dim mySecretKey As Rijndael = Rijndael.Create
        Dim myEncryptor As ICryptoTransform
        mySecretKey.IV = m_IV
        mySecretKey.Key = m_Key
        ' With default settings Rijndael.Create uses CBC mode with PKCS7 padding, so the output is
        ' the input rounded up to whole 16-byte blocks.
        myEncryptor = mySecretKey.CreateEncryptor(m_Key, m_IV)
        mryOutput = New MemoryStream
        encode = New CryptoStream(mryOutput, myEncryptor, CryptoStreamMode.Write)
        With New ASCIIEncoding
            Dim hexBuilder As New System.Text.StringBuilder
            ' Encoding.ASCII turns any character outside ASCII into "?", so such characters come
            ' back from DecryptPassword as "?".
            For Each by As Byte In System.Text.Encoding.ASCII.GetBytes(pPass)
                ' Hex writes no leading zero. For example, "ab" gives bytes 97 and 98, which
                ' become "61 62 " with a trailing space; a tab (9) becomes "9 ".
                hexBuilder.Append(Hex(by) & " ")
            Next
            pPass = hexBuilder.ToString
            encstr = .GetBytes(pPass)
        End With
        encode.Write(encstr, 0, encstr.Length)
        ' FlushFinalBlock writes the padded last block. Without it the last partial block would
        ' never reach mryOutput.
        encode.FlushFinalBlock()
        outputByte = mryOutput.ToArray()
        Return Convert.ToBase64String(outputByte)
    End Function
    ''' <summary>
    ''' Reverses EncryptPassword: Base64 decode, Rijndael decrypt with the same key and IV, then
    ''' read the space-separated hex tokens back as characters.
    ''' </summary>
    Public Function DecryptPassword(ByVal pPassword As String) As String
        ' Same empty/Nothing test as in EncryptPassword, so an empty Password attribute loads as
        ' an empty string.
        If Len("0" & pPassword) = 1 Then
            Return pPassword
        End If

        Dim decstr() As Byte
        Dim decstream As CryptoStream
        Dim decryptedbytes As Integer
        Dim inputByte() As Byte
        Dim mryInput As MemoryStream
        Dim mySecretKey As Rijndael = Rijndael.Create
        Dim myDecryptor As ICryptoTransform
        mySecretKey.IV = m_IV
        mySecretKey.Key = m_Key
        myDecryptor = mySecretKey.CreateDecryptor(m_Key, m_IV)
        ' Throws FormatException when the stored text is not Base64. Load catches that, and the
        ' mailbox then falls into its message-box path.
        inputByte = Convert.FromBase64String(pPassword)
        mryInput = New MemoryStream(inputByte)
        decstream = New CryptoStream(mryInput, myDecryptor, CryptoStreamMode.Read)
        Dim lngth As Integer = inputByte.Length
        ' ReDim with an upper bound of lngth gives lngth + 1 bytes. The padded ciphertext is
        ' always at least as long as the plaintext, so the buffer is large enough.
        ReDim decstr(lngth)
        ' Reads once. decryptedbytes is the count actually filled, and only that many bytes are
        ' decoded below.
        decryptedbytes = decstream.Read(decstr, 0, decstr.Length)
        Dim decstring As String

        With New ASCIIEncoding
            decstring = .GetString(decstr, 0, decryptedbytes)
            ' The trailing space that EncryptPassword adds leaves an empty last token, which the
            ' length test below skips.
            Dim strList() As String = Split(decstring, " ")
            Dim strOut As Text.StringBuilder
            strOut = New Text.StringBuilder
            Dim strSplit2 As String
            For Each strSplit2 In strList
                If Len("0" & strSplit2) > 1 Then
                    ' Each token is parsed as a hex literal. For example, "61" becomes &H61 = 97 =
                    ' "a", so "61 62 " decodes to "ab".
                    strOut.Append(ChrW(CLng("&H" & strSplit2)))
                End If
            Next
            decstring = strOut.ToString

            Return decstring
        End With
    End Function
    ''' <summary>
    ''' Writes every setting as a string attribute. The password is encrypted here, so the in-memory
    ''' m_Password stays in plain text.
    ''' </summary>
    Public Sub Save(ByVal pEle As System.Xml.XmlElement)
        pEle.SetAttribute("MailboxName", m_MailboxName)
        pEle.SetAttribute("Username", m_Username)
        pEle.SetAttribute("Password", EncryptPassword(m_Password))
        pEle.SetAttribute("Server", m_Server)
        pEle.SetAttribute("Port", m_Port.ToString)
        pEle.SetAttribute("PortSSL", m_PortSSL.ToString)
        pEle.SetAttribute("StatusServicePort", m_StatusServicePort.ToString)
        pEle.SetAttribute("SpecificConnection", m_SpecificConnection.ToString)
        pEle.SetAttribute("RefreshSocketReset", m_RefreshSocketReset.ToString)
        pEle.SetAttribute("RefreshSocketRead", m_RefreshSocketRead.ToString)
        pEle.SetAttribute("RefreshConnection", m_RefreshConnection.ToString)
        pEle.SetAttribute("DoTracing", m_DoTracing.ToString)
        pEle.SetAttribute("TraceFileLocationBasic", m_TraceFileLocationBasic)
        ' The Boolean converts implicitly to "True" or "False", the same text the other Booleans
        ' get from ToString, so Boolean.Parse in Load reads it back.
        pEle.SetAttribute("AutoStartCheckConfig", m_AutoStartCheckConfig)
    End Sub
    ''' <summary>
    ''' Reads the attributes in order. GetAttribute returns "" for a missing attribute, which makes
    ''' Integer.Parse or Boolean.Parse throw, so a missing or bad attribute stops the reads there.
    ''' Fields after it keep their earlier values.
    ''' </summary>
    Public Sub Load(ByVal pEle As System.Xml.XmlElement)
        Try
            m_MailboxName = pEle.GetAttribute("MailboxName")
            m_Username = pEle.GetAttribute("Username")
            ' The password is decrypted before the server and port are read, so a decryption
            ' failure also leaves every later field unread.
            m_Password = DecryptPassword(pEle.GetAttribute("Password"))
            m_Server = pEle.GetAttribute("Server")
            m_Port = Integer.Parse(pEle.GetAttribute("Port"))
            m_PortSSL = Boolean.Parse(pEle.GetAttribute("PortSSL"))
            m_StatusServicePort = Integer.Parse(pEle.GetAttribute("StatusServicePort"))
            m_SpecificConnection = Integer.Parse(pEle.GetAttribute("SpecificConnection"))
            m_RefreshSocketReset = Integer.Parse(pEle.GetAttribute("RefreshSocketReset"))
            m_RefreshSocketRead = Integer.Parse(pEle.GetAttribute("RefreshSocketRead"))
            m_RefreshConnection = Integer.Parse(pEle.GetAttribute("RefreshConnection"))
            m_DoTracing = Boolean.Parse(pEle.GetAttribute("DoTracing"))
            m_TraceFileLocationBasic = pEle.GetAttribute("TraceFileLocationBasic")
            m_AutoStartCheckConfig = Boolean.Parse(pEle.GetAttribute("AutoStartCheckConfig"))
        Catch ex As Exception
            ' MailboxName is read first, so the message can still name the mailbox. The object is
            ' not thrown away, and the collection stores it with whatever fields were loaded.
            MsgBox("It seems to be, that some parameter on Mailbox: " & m_MailboxName & " are new or changed." & vbLf & "Please recheck all your parameter again.", MsgBoxStyle.Information, "MailHandler - Loading Parameter")
        End Try
    End Sub
End Class
''' <summary>
''' One scheduled time window for a mailbox: weekday flags, start and end time of day, and action
''' strings. PeriodeMailboxName is not saved as an attribute; the collection sets it from the parent
''' element when loading.
''' </summary>
Public Class AppSettingsTimePeriode
    Private m_PeriodeMailboxName As String
    Private m_PeriodeDayMo, m_PeriodeDayTu, m_PeriodeDayWe, m_PeriodeDayTh, m_PeriodeDayFr, m_PeriodeDaySa, m_PeriodeDaySo As Boolean
    Private m_PeriodeStartTime, m_PeriodeEndTime As Date
    ''' <summary>
    ''' These initial values stay in place when Load fails before reaching the matching attributes.
    ''' </summary>
    Private m_PeriodeRerunTime As Integer = 0
    Private m_PeriodeMailMethode As String = "-"
    Private m_PeriodeSwitchInterface As String = "-"
    Private m_PeriodeSwitchMode As String = "Off"
    Private m_PeriodeExternalCommand As String
    Public Property PeriodeMailboxName() As String
        Get
            Return m_PeriodeMailboxName
        End Get
        Set(ByVal Value As String)
            m_PeriodeMailboxName = Value
        End Set
    End Property
    Public Property PeriodeDayMo() As Boolean
        Get
            Return m_PeriodeDayMo
        End Get
        Set(ByVal Value As Boolean)
            m_PeriodeDayMo = Value
        End Set
    End Property
    Public Property PeriodeDayTu() As Boolean
        Get
            Return m_PeriodeDayTu
        End Get
        Set(ByVal Value As Boolean)
            m_PeriodeDayTu = Value
        End Set
    End Property
    Public Property PeriodeDayWe() As Boolean
        Get
            Return m_PeriodeDayWe
        End Get
        Set(ByVal Value As Boolean)
            m_PeriodeDayWe = Value
        End Set
    End Property
    Public Property PeriodeDayTh() As Boolean
        Get
            Return m_PeriodeDayTh
        End Get
        Set(ByVal Value As Boolean)
            m_PeriodeDayTh = Value
        End Set
    End Property
    Public Property PeriodeDayFr() As Boolean
        Get
            Return m_PeriodeDayFr
        End Get
        Set(ByVal Value As Boolean)
            m_PeriodeDayFr = Value
        End Set
    End Property
    Public Property PeriodeDaySa() As Boolean
        Get
            Return m_PeriodeDaySa
        End Get
        Set(ByVal Value As Boolean)
            m_PeriodeDaySa = Value
        End Set
    End Property
    Public Property PeriodeDaySo() As Boolean
        Get
            Return m_PeriodeDaySo
        End Get
        Set(ByVal Value As Boolean)
            m_PeriodeDaySo = Value
        End Set
    End Property
    Public Property PeriodeStartTime() As Date
        Get
            Return m_PeriodeStartTime
        End Get
        Set(ByVal Value As Date)
            m_PeriodeStartTime = Value
        End Set
    End Property
    Public Property PeriodeEndTime() As Date
        Get
            Return m_PeriodeEndTime
        End Get
        Set(ByVal Value As Date)
            m_PeriodeEndTime = Value
        End Set
    End Property
    Public Property PeriodeRerunTime() As Integer
        Get
            Return m_PeriodeRerunTime
        End Get
        Set(ByVal Value As Integer)
            m_PeriodeRerunTime = Value
        End Set
    End Property
    Public Property PeriodeMailMethode() As String
        Get
            Return m_PeriodeMailMethode
        End Get
        Set(ByVal Value As String)
            m_PeriodeMailMethode = Value
        End Set
    End Property
    Public Property PeriodeSwitchInterface() As String
        Get
            Return m_PeriodeSwitchInterface
        End Get
        Set(ByVal Value As String)
            m_PeriodeSwitchInterface = Value
        End Set
    End Property
    Public Property PeriodeSwitchMode() As String
        Get
            Return m_PeriodeSwitchMode
        End Get
        Set(ByVal Value As String)
            m_PeriodeSwitchMode = Value
        End Set
    End Property
    Public Property PeriodeExternalCommand() As String
        Get
            Return m_PeriodeExternalCommand
        End Get
        Set(ByVal Value As String)
            m_PeriodeExternalCommand = Value
        End Set
    End Property
    Public Sub Save(ByVal pEle As System.Xml.XmlElement)
        Try
            pEle.SetAttribute("DayMo", m_PeriodeDayMo.ToString)
            pEle.SetAttribute("DayTu", m_PeriodeDayTu.ToString)
            pEle.SetAttribute("DayWe", m_PeriodeDayWe.ToString)
            pEle.SetAttribute("DayTh", m_PeriodeDayTh.ToString)
            pEle.SetAttribute("DayFr", m_PeriodeDayFr.ToString)
            pEle.SetAttribute("DaySa", m_PeriodeDaySa.ToString)
            pEle.SetAttribute("DaySo", m_PeriodeDaySo.ToString)
            ' Only the time of day is stored. The date part of both values is dropped on save.
            pEle.SetAttribute("StartTime", Format(m_PeriodeStartTime, "HH:mm:ss"))
            pEle.SetAttribute("EndTime", Format(m_PeriodeEndTime, "HH:mm:ss"))
            pEle.SetAttribute("RerunTime", m_PeriodeRerunTime.ToString)
            pEle.SetAttribute("MailMethode", m_PeriodeMailMethode)
            pEle.SetAttribute("SwitchInterface", m_PeriodeSwitchInterface)
            pEle.SetAttribute("SwitchMode", m_PeriodeSwitchMode)
            pEle.SetAttribute("ExternalCommand", m_PeriodeExternalCommand)
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' A missing or unparsable Boolean, time or integer attribute throws, and the empty Catch
    ''' swallows it. Fields from that point on keep their current values.
    ''' </summary>
    Public Sub Load(ByVal pEle As System.Xml.XmlElement)
        Try
            m_PeriodeDayMo = Boolean.Parse(pEle.GetAttribute("DayMo"))
            m_PeriodeDayTu = Boolean.Parse(pEle.GetAttribute("DayTu"))
            m_PeriodeDayWe = Boolean.Parse(pEle.GetAttribute("DayWe"))
            m_PeriodeDayTh = Boolean.Parse(pEle.GetAttribute("DayTh"))
            m_PeriodeDayFr = Boolean.Parse(pEle.GetAttribute("DayFr"))
            m_PeriodeDaySa = Boolean.Parse(pEle.GetAttribute("DaySa"))
            m_PeriodeDaySo = Boolean.Parse(pEle.GetAttribute("DaySo"))
            ' Date.Parse of a time-only string such as "08:30:00" gives that time on the current
            ' date, so the loaded date part is the load day.
            m_PeriodeStartTime = Date.Parse(pEle.GetAttribute("StartTime"))
            m_PeriodeEndTime = Date.Parse(pEle.GetAttribute("EndTime"))
            m_PeriodeRerunTime = Integer.Parse(pEle.GetAttribute("RerunTime"))
            m_PeriodeMailMethode = pEle.GetAttribute("MailMethode")
            m_PeriodeSwitchInterface = pEle.GetAttribute("SwitchInterface")
            m_PeriodeSwitchMode = pEle.GetAttribute("SwitchMode")
            m_PeriodeExternalCommand = pEle.GetAttribute("ExternalCommand")
        Catch ex As Exception

        End Try
    End Sub
End Class
''' <summary>
''' Owns all mailbox settings, keyed by mailbox name, their time periods, and the global options
''' held as attributes on the root element. It loads the file when constructed and rewrites the file
''' in Save.
''' </summary>
Public Class AppSettingsCollection
    Private m_AppSettings As New Generic.Dictionary(Of String, AppSettings)
    ''' <summary>
    ''' Keyed by mailbox name like m_AppSettings, so it can hold at most one period per mailbox.
    ''' </summary>
    Private m_AppSettingsTimePeriode As New Generic.Dictionary(Of String, AppSettingsTimePeriode)
    Private m_TraceFileLocationBasic As String
    ''' <summary>
    ''' -1 means "not set". Save omits the attribute in that case, and the constructor leaves -1 in
    ''' place when the attribute is absent.
    ''' </summary>
    Private m_StatusPortBasic As Integer = -1
    Private m_AutoStartService As Boolean
    Private m_AutoStartCheckConfig As Boolean
    Private m_AutoLogUpdate As Boolean
    Private m_AutoLogUpdateTimer As Integer
    ''' <summary>
    ''' Tracing is on exactly when a trace path is set. It has no stored flag of its own.
    ''' </summary>
    Public ReadOnly Property DoTracing() As Boolean
        Get
            Return Not String.IsNullOrEmpty(m_TraceFileLocationBasic)
        End Get
    End Property
    Public Property TraceFileLocationBasic() As String
        Get
            Return m_TraceFileLocationBasic
        End Get
        Set(ByVal Value As String)
            m_TraceFileLocationBasic = Value
        End Set
    End Property
    Public Property StatusPortBasic() As Integer
        Get
            Return m_StatusPortBasic
        End Get
        Set(ByVal Value As Integer)
            m_StatusPortBasic = Value
        End Set
    End Property
    Public Property AutoStartService() As Boolean
        Get
            Return m_AutoStartService
        End Get
        Set(ByVal Value As Boolean)
            m_AutoStartService = Value
        End Set
    End Property
    Public Property AutoStartCheckConfig() As Boolean
        Get
            Return m_AutoStartCheckConfig
        End Get
        Set(ByVal Value As Boolean)
            m_AutoStartCheckConfig = Value
        End Set
    End Property
    Public Property AutoLogUpdate() As Boolean
        Get
            Return m_AutoLogUpdate
        End Get
        Set(ByVal Value As Boolean)
            m_AutoLogUpdate = Value
        End Set
    End Property
    Public Property AutoLogUpdateTimer() As Integer
        Get
            Return m_AutoLogUpdateTimer
        End Get
        Set(ByVal Value As Integer)
            m_AutoLogUpdateTimer = Value
        End Set
    End Property
    ''' <summary>
    ''' The setter replaces the whole dictionary. Save then writes whatever the new dictionary
    ''' holds.
    ''' </summary>
    Public Property Settings() As Generic.Dictionary(Of String, AppSettings)
        Get
            Return m_AppSettings
        End Get
        Set(ByVal value As Generic.Dictionary(Of String, AppSettings))
            m_AppSettings = value
        End Set
    End Property
    Public Property SettingsTimePeriode() As Generic.Dictionary(Of String, AppSettingsTimePeriode)
        Get
            Return m_AppSettingsTimePeriode
        End Get
        Set(ByVal value As Generic.Dictionary(Of String, AppSettingsTimePeriode))
            m_AppSettingsTimePeriode = value
        End Set
    End Property
    ''' <summary>
    ''' Besides building the path, this creates the MailHandler folder if it is missing, so both the
    ''' constructor and Save can write there.
    ''' </summary>
    Public Function GetFileName() As String
        Dim strFolder As String
        strFolder = (Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData))
        strFolder = IO.Path.Combine(strFolder, "MailHandler")
        If IO.Directory.Exists(strFolder) = False Then IO.Directory.CreateDirectory(strFolder)
        strFolder = IO.Path.Combine(strFolder, "MailHandler.xml")
        Return strFolder
    End Function
    ''' <summary>
    ''' Loads the file if it exists; otherwise every setting keeps its field default. Errors while
    ''' reading the root attributes are not caught and reach the caller.
    ''' </summary>
    Public Sub New()
        Dim strFileName As String = GetFileName()
        If IO.File.Exists(strFileName) = False Then Return

        Dim doc As New Xml.XmlDocument
        doc.Load(strFileName)

        Dim strAutoLogUpdate As String
        Dim strAutoLogUpdateTimer As String
        Dim strAutoStartService As String
        Dim strAutoStartCheckConfig As String
        Dim strStatusPortBasic As String
        ' Expects the root element to be the first node, which is how Save writes the file.
        Dim settingsElement As Xml.XmlElement = CType(doc.FirstChild, Xml.XmlElement)
        m_TraceFileLocationBasic = settingsElement.GetAttribute("TraceFileLocationBasic")
        strStatusPortBasic = settingsElement.GetAttribute("StatusPortBasic")
        ' StatusPortBasic and AutoLogUpdateTimer are optional, matching Save, which can omit them.
        ' The three Booleans are not optional: an empty value makes Boolean.Parse throw.
        If Not String.IsNullOrEmpty(strStatusPortBasic) Then
            m_StatusPortBasic = Integer.Parse(strStatusPortBasic)
        End If
        strAutoStartService = settingsElement.GetAttribute("AutoStartService")
        m_AutoStartService = Boolean.Parse(strAutoStartService)
        strAutoStartCheckConfig = settingsElement.GetAttribute("AutoStartCheckConfig")
        m_AutoStartCheckConfig = Boolean.Parse(strAutoStartCheckConfig)
        strAutoLogUpdate = settingsElement.GetAttribute("AutoLogUpdate")
        m_AutoLogUpdate = Boolean.Parse(strAutoLogUpdate)
        strAutoLogUpdateTimer = settingsElement.GetAttribute("AutoLogUpdateTimer")
        If Not String.IsNullOrEmpty(strAutoLogUpdateTimer) Then
            m_AutoLogUpdateTimer = Integer.Parse(strAutoLogUpdateTimer)
        End If
        ' Mailbox elements are read only under a root named "Settings". Each child is treated as
        ' one mailbox element whose own children are its periods.
        If settingsElement.Name = "Settings" Then
            For Each ele As Xml.XmlElement In settingsElement.ChildNodes
                Dim c As New AppSettings
                c.Load(ele)
                ' A second mailbox with the same name makes Add throw. This is outside any Try, so
                ' the constructor fails.
                m_AppSettings.Add(c.MailboxName, c)
                Try
                    ' Add throws on a second period for the same mailbox. The surrounding Catch
                    ' then ends that mailbox's loop, so only its first period element is kept.
                    For Each elePeriode As Xml.XmlElement In ele.ChildNodes
                        Dim cPeriode As New AppSettingsTimePeriode
                        cPeriode.Load(elePeriode)
                        cPeriode.PeriodeMailboxName = c.MailboxName
                        m_AppSettingsTimePeriode.Add(c.MailboxName, cPeriode)
                    Next
                Catch ex As Exception

                End Try
            Next
        End If
    End Sub
    ''' <summary>
    ''' Deletes the old file and writes a new document from memory. Unsaved periods or mailboxes
    ''' removed from the dictionaries are gone afterwards.
    ''' </summary>
    Public Sub Save()
        Dim fileName As String = GetFileName()
        If IO.File.Exists(fileName) Then IO.File.Delete(fileName)
        Dim doc As New Xml.XmlDocument
        Dim settingsElement As Xml.XmlElement = doc.CreateElement("Settings")
        If Not String.IsNullOrEmpty(m_TraceFileLocationBasic) Then
            settingsElement.SetAttribute("TraceFileLocationBasic", m_TraceFileLocationBasic)
        End If
        If m_StatusPortBasic <> -1 Then
            settingsElement.SetAttribute("StatusPortBasic", m_StatusPortBasic.ToString)
        End If
        settingsElement.SetAttribute("AutoStartService", m_AutoStartService.ToString)
        settingsElement.SetAttribute("AutoStartCheckConfig", m_AutoStartCheckConfig.ToString)
        settingsElement.SetAttribute("AutoLogUpdate", m_AutoLogUpdate.ToString)
        ' A timer of 0 or less is saved as 5, and the field is set to 5 too, so the object matches
        ' the file.
        If m_AutoLogUpdateTimer > 0 Then
            settingsElement.SetAttribute("AutoLogUpdateTimer", m_AutoLogUpdateTimer.ToString)
        Else
            settingsElement.SetAttribute("AutoLogUpdateTimer", "5")
            m_AutoLogUpdateTimer = 5
        End If
        doc.AppendChild(settingsElement)
        For Each c As AppSettings In Me.m_AppSettings.Values
            Dim ele As Xml.XmlElement = doc.CreateElement("AppSettings")
            c.Save(ele)
            ' Periods are placed under their mailbox by name. A period whose PeriodeMailboxName
            ' matches no mailbox is not written.
            For Each d As AppSettingsTimePeriode In Me.m_AppSettingsTimePeriode.Values
                If d.PeriodeMailboxName = c.MailboxName Then
                    Dim eleStart As Xml.XmlElement = doc.CreateElement("AppSettingsTimePeriode")
                    d.Save(eleStart)
                    ele.AppendChild(eleStart)
                End If
            Next
            settingsElement.AppendChild(ele)
        Next
        doc.Save(fileName)
    End Sub
End Class
''' <summary>
''' An exception that also writes its message and optional detail to Trace as soon as it is
''' constructed, even if it is never thrown.
''' </summary>
Public Class CantContinueException
    Inherits Exception
    Public Sub New(ByVal pMessage As String, Optional ByVal pDetail As String = "")
        MyBase.New(pMessage)
        Trace.WriteLine("Can't continue: " & pMessage & ControlChars.CrLf & pDetail)

    End Sub
End Class
''' <summary>
''' Hands out 0, 1, 2 and so on across the whole process. The shared lock ensures that concurrent
''' callers never get the same number.
''' </summary>
Public Class CommandIndex
    Private Shared m_Lock As New Object
    Private Shared m_Index As Integer = 0
    Public Shared Function GetNextIndex() As Integer
        Dim retValue As Integer
        ' Reading and incrementing inside one lock makes the two steps act as one. Without the
        ' lock, two threads could read the same m_Index.
        SyncLock (m_Lock)
            retValue = m_Index
            m_Index += 1
        End SyncLock
        Return retValue
    End Function
End Class
