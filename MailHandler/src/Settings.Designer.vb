<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Settings
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    Private mainMenu1 As System.Windows.Forms.MainMenu
    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.mainMenu1 = New System.Windows.Forms.MainMenu
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.tbUserName = New System.Windows.Forms.TextBox
        Me.tbPassword = New System.Windows.Forms.TextBox
        Me.tbServer = New System.Windows.Forms.TextBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.Label5 = New System.Windows.Forms.Label
        Me.nudPort = New System.Windows.Forms.NumericUpDown
        Me.nudRefreshSocketReset = New System.Windows.Forms.NumericUpDown
        Me.tbBoxName = New System.Windows.Forms.TextBox
        Me.Label6 = New System.Windows.Forms.Label
        Me.Label8 = New System.Windows.Forms.Label
        Me.cbDestinations = New System.Windows.Forms.ComboBox
        Me.chkSaveSettings = New System.Windows.Forms.CheckBox
        Me.Label9 = New System.Windows.Forms.Label
        Me.Label7 = New System.Windows.Forms.Label
        Me.chkSSL = New System.Windows.Forms.CheckBox
        Me.CheckBox1 = New System.Windows.Forms.CheckBox
        Me.chkTLS = New System.Windows.Forms.Label
        Me.nudStatusServicePort = New System.Windows.Forms.NumericUpDown
        Me.btnSchedulerManager = New System.Windows.Forms.Button
        Me.btnSettings_Cancel = New System.Windows.Forms.Button
        Me.lstTimePeriode = New System.Windows.Forms.ListView
        Me.Label11 = New System.Windows.Forms.Label
        Me.nudRefreshConnection = New System.Windows.Forms.NumericUpDown
        Me.Label10 = New System.Windows.Forms.Label
        Me.nudRefreshSocketRead = New System.Windows.Forms.NumericUpDown
        Me.Label12 = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(5, 29)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(68, 20)
        Me.Label1.Text = "Username"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(5, 52)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(68, 20)
        Me.Label2.Text = "Password"
        '
        'tbUserName
        '
        Me.tbUserName.Location = New System.Drawing.Point(74, 26)
        Me.tbUserName.Name = "tbUserName"
        Me.tbUserName.Size = New System.Drawing.Size(154, 21)
        Me.tbUserName.TabIndex = 2
        Me.tbUserName.Text = "@.com"
        '
        'tbPassword
        '
        Me.tbPassword.Location = New System.Drawing.Point(74, 48)
        Me.tbPassword.Name = "tbPassword"
        Me.tbPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.tbPassword.Size = New System.Drawing.Size(154, 21)
        Me.tbPassword.TabIndex = 3
        '
        'tbServer
        '
        Me.tbServer.Location = New System.Drawing.Point(74, 86)
        Me.tbServer.Name = "tbServer"
        Me.tbServer.Size = New System.Drawing.Size(154, 21)
        Me.tbServer.TabIndex = 5
        Me.tbServer.Text = "mail.xxx.com"
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(5, 89)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(68, 20)
        Me.Label3.Text = "Server"
        '
        'Label4
        '
        Me.Label4.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Regular)
        Me.Label4.Location = New System.Drawing.Point(5, 113)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(28, 20)
        Me.Label4.Text = "Port"
        '
        'Label5
        '
        Me.Label5.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Regular)
        Me.Label5.Location = New System.Drawing.Point(5, 139)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(68, 22)
        Me.Label5.Text = "Reset Socket"
        '
        'nudPort
        '
        Me.nudPort.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Regular)
        Me.nudPort.Location = New System.Drawing.Point(74, 110)
        Me.nudPort.Maximum = New Decimal(New Integer() {65535, 0, 0, 0})
        Me.nudPort.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudPort.Name = "nudPort"
        Me.nudPort.Size = New System.Drawing.Size(62, 20)
        Me.nudPort.TabIndex = 6
        Me.nudPort.Value = New Decimal(New Integer() {993, 0, 0, 0})
        '
        'nudRefreshSocketReset
        '
        Me.nudRefreshSocketReset.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Regular)
        Me.nudRefreshSocketReset.Location = New System.Drawing.Point(74, 135)
        Me.nudRefreshSocketReset.Maximum = New Decimal(New Integer() {86400, 0, 0, 0})
        Me.nudRefreshSocketReset.Name = "nudRefreshSocketReset"
        Me.nudRefreshSocketReset.Size = New System.Drawing.Size(62, 20)
        Me.nudRefreshSocketReset.TabIndex = 11
        Me.nudRefreshSocketReset.Value = New Decimal(New Integer() {600, 0, 0, 0})
        '
        'tbBoxName
        '
        Me.tbBoxName.Location = New System.Drawing.Point(74, 4)
        Me.tbBoxName.Name = "tbBoxName"
        Me.tbBoxName.Size = New System.Drawing.Size(139, 21)
        Me.tbBoxName.TabIndex = 1
        Me.tbBoxName.Text = "Mobil"
        '
        'Label6
        '
        Me.Label6.Location = New System.Drawing.Point(5, 7)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(64, 20)
        Me.Label6.Text = "Box Name"
        '
        'Label8
        '
        Me.Label8.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Regular)
        Me.Label8.Location = New System.Drawing.Point(5, 161)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(64, 16)
        Me.Label8.Text = "Connection"
        '
        'cbDestinations
        '
        Me.cbDestinations.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Regular)
        Me.cbDestinations.Location = New System.Drawing.Point(74, 159)
        Me.cbDestinations.Name = "cbDestinations"
        Me.cbDestinations.Size = New System.Drawing.Size(154, 20)
        Me.cbDestinations.TabIndex = 10
        '
        'chkSaveSettings
        '
        Me.chkSaveSettings.Location = New System.Drawing.Point(213, 68)
        Me.chkSaveSettings.Name = "chkSaveSettings"
        Me.chkSaveSettings.Size = New System.Drawing.Size(19, 19)
        Me.chkSaveSettings.TabIndex = 4
        '
        'Label9
        '
        Me.Label9.Location = New System.Drawing.Point(120, 70)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(93, 19)
        Me.Label9.Text = "Save Password"
        Me.Label9.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Label7
        '
        Me.Label7.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label7.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Regular)
        Me.Label7.Location = New System.Drawing.Point(189, 112)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(23, 18)
        Me.Label7.Text = "SSL"
        Me.Label7.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'chkSSL
        '
        Me.chkSSL.Checked = True
        Me.chkSSL.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkSSL.Location = New System.Drawing.Point(213, 110)
        Me.chkSSL.Name = "chkSSL"
        Me.chkSSL.Size = New System.Drawing.Size(19, 19)
        Me.chkSSL.TabIndex = 7
        '
        'CheckBox1
        '
        Me.CheckBox1.Enabled = False
        Me.CheckBox1.Location = New System.Drawing.Point(74, 68)
        Me.CheckBox1.Name = "CheckBox1"
        Me.CheckBox1.Size = New System.Drawing.Size(19, 19)
        Me.CheckBox1.TabIndex = 8
        Me.CheckBox1.Visible = False
        '
        'chkTLS
        '
        Me.chkTLS.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chkTLS.Enabled = False
        Me.chkTLS.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Regular)
        Me.chkTLS.Location = New System.Drawing.Point(51, 70)
        Me.chkTLS.Name = "chkTLS"
        Me.chkTLS.Size = New System.Drawing.Size(22, 18)
        Me.chkTLS.Text = "TLS"
        Me.chkTLS.TextAlign = System.Drawing.ContentAlignment.TopRight
        Me.chkTLS.Visible = False
        '
        'nudStatusServicePort
        '
        Me.nudStatusServicePort.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Regular)
        Me.nudStatusServicePort.Location = New System.Drawing.Point(133, 159)
        Me.nudStatusServicePort.Maximum = New Decimal(New Integer() {65535, 0, 0, 0})
        Me.nudStatusServicePort.Name = "nudStatusServicePort"
        Me.nudStatusServicePort.Size = New System.Drawing.Size(62, 20)
        Me.nudStatusServicePort.TabIndex = 9
        Me.nudStatusServicePort.Value = New Decimal(New Integer() {51982, 0, 0, 0})
        Me.nudStatusServicePort.Visible = False
        '
        'btnSchedulerManager
        '
        Me.btnSchedulerManager.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Bold)
        Me.btnSchedulerManager.Location = New System.Drawing.Point(3, 210)
        Me.btnSchedulerManager.Name = "btnSchedulerManager"
        Me.btnSchedulerManager.Size = New System.Drawing.Size(160, 18)
        Me.btnSchedulerManager.TabIndex = 12
        Me.btnSchedulerManager.Text = "Scheduler Mode - [Off]"
        '
        'btnSettings_Cancel
        '
        Me.btnSettings_Cancel.Location = New System.Drawing.Point(218, 0)
        Me.btnSettings_Cancel.Name = "btnSettings_Cancel"
        Me.btnSettings_Cancel.Size = New System.Drawing.Size(22, 22)
        Me.btnSettings_Cancel.TabIndex = 109
        Me.btnSettings_Cancel.TabStop = False
        Me.btnSettings_Cancel.Text = "X"
        '
        'lstTimePeriode
        '
        Me.lstTimePeriode.Location = New System.Drawing.Point(3, 227)
        Me.lstTimePeriode.Name = "lstTimePeriode"
        Me.lstTimePeriode.Size = New System.Drawing.Size(225, 41)
        Me.lstTimePeriode.TabIndex = 121
        '
        'Label11
        '
        Me.Label11.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Regular)
        Me.Label11.Location = New System.Drawing.Point(87, 159)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(44, 20)
        Me.Label11.Text = "Status Port"
        Me.Label11.Visible = False
        '
        'nudRefreshConnection
        '
        Me.nudRefreshConnection.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Regular)
        Me.nudRefreshConnection.Location = New System.Drawing.Point(175, 187)
        Me.nudRefreshConnection.Maximum = New Decimal(New Integer() {86400, 0, 0, 0})
        Me.nudRefreshConnection.Name = "nudRefreshConnection"
        Me.nudRefreshConnection.Size = New System.Drawing.Size(53, 20)
        Me.nudRefreshConnection.TabIndex = 132
        Me.nudRefreshConnection.Value = New Decimal(New Integer() {60, 0, 0, 0})
        '
        'Label10
        '
        Me.Label10.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Regular)
        Me.Label10.Location = New System.Drawing.Point(137, 133)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(43, 32)
        Me.Label10.Text = "Read Socket"
        '
        'nudRefreshSocketRead
        '
        Me.nudRefreshSocketRead.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Regular)
        Me.nudRefreshSocketRead.Location = New System.Drawing.Point(175, 135)
        Me.nudRefreshSocketRead.Maximum = New Decimal(New Integer() {86400, 0, 0, 0})
        Me.nudRefreshSocketRead.Name = "nudRefreshSocketRead"
        Me.nudRefreshSocketRead.Size = New System.Drawing.Size(53, 20)
        Me.nudRefreshSocketRead.TabIndex = 145
        Me.nudRefreshSocketRead.Value = New Decimal(New Integer() {5, 0, 0, 0})
        '
        'Label12
        '
        Me.Label12.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Regular)
        Me.Label12.Location = New System.Drawing.Point(5, 187)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(152, 20)
        Me.Label12.Text = "Connection valid recheck"
        '
        'Settings
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.ClientSize = New System.Drawing.Size(240, 268)
        Me.Controls.Add(Me.nudStatusServicePort)
        Me.Controls.Add(Me.Label11)
        Me.Controls.Add(Me.cbDestinations)
        Me.Controls.Add(Me.nudRefreshSocketRead)
        Me.Controls.Add(Me.Label12)
        Me.Controls.Add(Me.nudRefreshConnection)
        Me.Controls.Add(Me.nudRefreshSocketReset)
        Me.Controls.Add(Me.btnSchedulerManager)
        Me.Controls.Add(Me.Label10)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.nudPort)
        Me.Controls.Add(Me.tbUserName)
        Me.Controls.Add(Me.lstTimePeriode)
        Me.Controls.Add(Me.btnSettings_Cancel)
        Me.Controls.Add(Me.tbPassword)
        Me.Controls.Add(Me.tbServer)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.chkSaveSettings)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.chkTLS)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.chkSSL)
        Me.Controls.Add(Me.CheckBox1)
        Me.Controls.Add(Me.tbBoxName)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Menu = Me.mainMenu1
        Me.MinimizeBox = False
        Me.Name = "Settings"
        Me.Text = "Settings"
        Me.TopMost = True
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents tbUserName As System.Windows.Forms.TextBox
    Friend WithEvents tbPassword As System.Windows.Forms.TextBox
    Friend WithEvents tbServer As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents nudPort As System.Windows.Forms.NumericUpDown
    Friend WithEvents nudRefreshSocketReset As System.Windows.Forms.NumericUpDown
    Friend WithEvents tbBoxName As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents cbDestinations As System.Windows.Forms.ComboBox
    Friend WithEvents chkSaveSettings As System.Windows.Forms.CheckBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents chkSSL As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox1 As System.Windows.Forms.CheckBox
    Friend WithEvents chkTLS As System.Windows.Forms.Label
    Friend WithEvents nudStatusServicePort As System.Windows.Forms.NumericUpDown
    Friend WithEvents btnSchedulerManager As System.Windows.Forms.Button
    Friend WithEvents btnSettings_Cancel As System.Windows.Forms.Button
    Friend WithEvents lstTimePeriode As System.Windows.Forms.ListView
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents nudRefreshConnection As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents nudRefreshSocketRead As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label12 As System.Windows.Forms.Label
End Class
