''' <summary>
''' Settings dialog form holding the port, SSL, status-service port, save-password and scheduler
''' controls, and tracking whether the user cancelled. The port, status port and SSL controls each
''' push their value into a fresh ImapPusher.AppSettings on every change and read it back into the
''' control. Load builds the 14 columns of the time-period list lstTimePeriode. ListViewRefresh
''' appends the same columns and fetches settings for the key in tbUserName through the MailHandler
''' form. Callers read Pressed_Cancel after the form closes: Load resets it and only the Cancel
''' button sets it.
''' </summary>
Public Class Settings
    ''' <summary>
    ''' Reset to False on each Load and set to True only by the Cancel button just before Close, so
    ''' it is meaningful to read once the dialog has closed.
    ''' </summary>
    Public Pressed_Cancel As Boolean

    Sub AddRange(ByVal items As Windows.Forms.ListView.ListViewItemCollection)

    End Sub

    ''' <summary>
    ''' Passes m_TraceFileLoc through unchanged in both directions; because the field is public as
    ''' well, writes can also bypass this property.
    ''' </summary>
    Property TraceFileLoc() As String
        Get
            Return m_TraceFileLoc
        End Get
        Set(ByVal value As String)
            m_TraceFileLoc = value
        End Set
    End Property

    ''' <summary>
    ''' The default is a relative name, so the file resolves against the process's current directory
    ''' when it is opened.
    ''' </summary>
    Public m_TraceFileLoc As String = "MailHandler-Trace.txt"
    Private Sub chkSaveSettings_CheckStateChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkSaveSettings.CheckStateChanged
        ' Skips the warning while the form is not yet shown, so setting the box in code during
        ' setup raises no message box.
        If Not Me.Visible Then
            Exit Sub
        End If

        ' Only a change to checked warns; unchecking does nothing.
        If chkSaveSettings.Checked Then
            MsgBox("!Warning! Your password will be saved (encrypted) on your device.", , "Warning")
        Else
        End If

    End Sub

    Private Sub nudStatusServicePort_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles nudStatusServicePort.ValueChanged
        ' Each change uses a new AppSettings instance. The value goes in through StatusServicePort
        ' and comes back out, so the control shows whatever that property returns after the
        ' assignment.
        Dim objAppSettings As New ImapPusher.AppSettings

        ' ist Einstellung in Datei ungleich Anzeige
        objAppSettings.StatusServicePort = nudStatusServicePort.Value

        ' setze Einstellung auf Anzeige
        nudStatusServicePort.Value = objAppSettings.StatusServicePort

    End Sub

    Private Sub btnSchedulerManager_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSchedulerManager.Click
        ' The location is copied before any move. The test reads X from this copy and Y from the
        ' button, and both still hold the starting position at that point.
        Dim btnLocation As System.Drawing.Point = btnSchedulerManager.Location

        ' Both branches move the button to (3, 179) at 160x18, and only the text changes. The
        ' designer starts it at (3, 210), so the first click also moves it up and turns it [On];
        ' later clicks switch [Off] and [On] by the text.
        If (btnLocation.X = 3 And btnSchedulerManager.Location.Y = 210) Or btnSchedulerManager.Text = "Scheduler Mode - [Off]" Then
            btnSchedulerManager.Location = New Point(3, 179)
            btnSchedulerManager.Size = New Size(160, 18)
            btnSchedulerManager.Text = "Scheduler Mode - [On]"
        Else
            btnSchedulerManager.Location = New Point(3, 179)
            btnSchedulerManager.Size = New Size(160, 18)
            btnSchedulerManager.Text = "Scheduler Mode - [Off]"
        End If
    End Sub

    Private Sub btnSettings_Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSettings_Cancel.Click
        ' Set before Close so the flag is already True when the caller resumes after the dialog.
        Pressed_Cancel = True
        Me.Close()
    End Sub

    Private Sub Settings_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Columns 0 to 6 are the weekday flags Mo to Su, 7 is Start, 8 End, 9 Rerun, 10 to 12 the
        ' short flag columns and 13 the external program. BeginUpdate and EndUpdate hold redraw
        ' until all 14 exist.
        lstTimePeriode.BeginUpdate()
        Pressed_Cancel = False

        lstTimePeriode.Columns.Add("Mo", 20, HorizontalAlignment.Center)
        lstTimePeriode.Columns.Add("Tu", 20, HorizontalAlignment.Center)
        lstTimePeriode.Columns.Add("We", 20, HorizontalAlignment.Center)
        lstTimePeriode.Columns.Add("Th", 20, HorizontalAlignment.Center)
        lstTimePeriode.Columns.Add("Fr", 20, HorizontalAlignment.Center)
        lstTimePeriode.Columns.Add("Sa", 20, HorizontalAlignment.Center)
        lstTimePeriode.Columns.Add("Su", 20, HorizontalAlignment.Center)
        lstTimePeriode.Columns.Add("Start", 35, HorizontalAlignment.Left)
        lstTimePeriode.Columns.Add("End", 35, HorizontalAlignment.Left)
        lstTimePeriode.Columns.Add("Rerun", 35, HorizontalAlignment.Right)
        lstTimePeriode.Columns.Add("MT", 20, HorizontalAlignment.Center)
        lstTimePeriode.Columns.Add("SW", 30, HorizontalAlignment.Center)
        lstTimePeriode.Columns.Add("SM", 30, HorizontalAlignment.Center)
        lstTimePeriode.Columns.Add("External Programm", 60, HorizontalAlignment.Left)
        lstTimePeriode.EndUpdate()
    End Sub

    Private Sub nudPort_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles nudPort.ValueChanged
        ' Same round trip as the status port: the spinner value is written to Port of a new
        ' AppSettings, and the property's result is shown again.
        Dim objAppSettings As New ImapPusher.AppSettings
        ' ist Einstellung in Datei ungleich Anzeige
        objAppSettings.Port = nudPort.Value
        ' setze Einstellung auf Anzeige
        nudPort.Value = objAppSettings.Port

    End Sub


    Private Sub chkSSL_CheckStateChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkSSL.CheckStateChanged
        ' Round trip for the SSL flag through PortSSL of a new AppSettings.
        Dim objAppSettings As New ImapPusher.AppSettings
        ' ist Einstellung in Datei ungleich Anzeige
        objAppSettings.PortSSL = chkSSL.Checked
        ' setze Einstellung auf Anzeige
        chkSSL.Checked = objAppSettings.PortSSL
    End Sub

    ''' <summary>
    ''' Appends the same 14 columns as Settings_Load without clearing them, so after a Load the list
    ''' holds 28. It walks the time periods of a new AppSettingsCollection, then asks the
    ''' MailHandler form for settings keyed by the user-name text. No return value is assigned, so
    ''' VB returns False.
    ''' </summary>
    Private Function ListViewRefresh(ByVal doit As Boolean, ByVal sTextArray As String) As Boolean
        lstTimePeriode.BeginUpdate()
        lstTimePeriode.Columns.Add("Mo", 20, HorizontalAlignment.Center)
        lstTimePeriode.Columns.Add("Tu", 20, HorizontalAlignment.Center)
        lstTimePeriode.Columns.Add("We", 20, HorizontalAlignment.Center)
        lstTimePeriode.Columns.Add("Th", 20, HorizontalAlignment.Center)
        lstTimePeriode.Columns.Add("Fr", 20, HorizontalAlignment.Center)
        lstTimePeriode.Columns.Add("Sa", 20, HorizontalAlignment.Center)
        lstTimePeriode.Columns.Add("Su", 20, HorizontalAlignment.Center)
        lstTimePeriode.Columns.Add("Start", 35, HorizontalAlignment.Left)
        lstTimePeriode.Columns.Add("End", 35, HorizontalAlignment.Left)
        lstTimePeriode.Columns.Add("Rerun", 35, HorizontalAlignment.Right)
        lstTimePeriode.Columns.Add("MT", 20, HorizontalAlignment.Center)
        lstTimePeriode.Columns.Add("SW", 30, HorizontalAlignment.Center)
        lstTimePeriode.Columns.Add("SM", 30, HorizontalAlignment.Center)
        lstTimePeriode.Columns.Add("External Programm", 60, HorizontalAlignment.Left)
        Dim objAppSettings As ImapPusher.AppSettings
        Dim objAppSettingsCollection As New ImapPusher.AppSettingsCollection

        For Each objAppSettingsPeriodList As ImapPusher.AppSettingsTimePeriode In objAppSettingsCollection.SettingsTimePeriode.Values
            Dim sHallo As String = "Hallo"
        Next

        Dim sKey As String = tbUserName.Text
        objAppSettings = My.Forms.MailHandler.GatherSettingsPeriodeTimePeriode(sKey)
        Try

        Catch ex As Exception

        End Try
        lstTimePeriode.BeginUpdate()
    End Function
    Private Sub lstTimePeriode_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lstTimePeriode.MouseUp
        ' Position mit Focus
        Dim iPosFocus As Integer
        ' Without a focused item there is no index to report, so a click that leaves no item
        ' focused does nothing.
        If lstTimePeriode.FocusedItem Is Nothing Then
            Exit Sub
        End If
        iPosFocus = lstTimePeriode.FocusedItem.Index
        If e.Button = Windows.Forms.MouseButtons.Right Then
            MsgBox("Mousepressing: RIGHT -" & sender.ToString & "- You are in Line " & (iPosFocus + 1))
        End If

    End Sub

    Private Sub lstTimePeriode_ColumnClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ColumnClickEventArgs) Handles lstTimePeriode.ColumnClick
        Dim iColSort As Short

        ' Column 0 (Mo) maps to 1 and any other column keeps its index, so clicking Mo or Tu both
        ' give 1, and clicking Start gives 7.
        If e.Column = 0 Then
            iColSort = 1
        Else
            iColSort = e.Column
        End If

    End Sub

    ''' <summary>
    ''' Selection changes need no action here; right-click reporting happens in
    ''' lstTimePeriode_MouseUp.
    ''' </summary>
    Private Sub lstTimePeriode_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstTimePeriode.SelectedIndexChanged


    End Sub

End Class
