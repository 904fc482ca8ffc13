<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class StatusDisplay
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer
    Private mainMenu1 As System.Windows.Forms.MainMenu

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.mainMenu1 = New System.Windows.Forms.MainMenu()
        Me.lblHealth = New System.Windows.Forms.Label()
        Me.lblNumErrors = New System.Windows.Forms.Label()
        Me.txtLastError = New System.Windows.Forms.TextBox()
        Me.lblServicePID = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'lblHealth
        '
        Me.lblHealth.Font = New System.Drawing.Font("Tahoma", 6.0!, System.Drawing.FontStyle.Regular)
        Me.lblHealth.Location = New System.Drawing.Point(4, 4)
        Me.lblHealth.Name = "lblHealth"
        Me.lblHealth.Size = New System.Drawing.Size(233, 52)
        Me.lblHealth.Text = "Last Healthy: "
        '
        'lblNumErrors
        '
        Me.lblNumErrors.Font = New System.Drawing.Font("Tahoma", 6.0!, System.Drawing.FontStyle.Regular)
        Me.lblNumErrors.Location = New System.Drawing.Point(4, 56)
        Me.lblNumErrors.Name = "lblNumErrors"
        Me.lblNumErrors.Size = New System.Drawing.Size(233, 35)
        Me.lblNumErrors.Text = "Num Errors: "
        '
        'txtLastError
        '
        Me.txtLastError.Font = New System.Drawing.Font("Tahoma", 6.0!, System.Drawing.FontStyle.Regular)
        Me.txtLastError.Location = New System.Drawing.Point(4, 94)
        Me.txtLastError.Multiline = True
        Me.txtLastError.Name = "txtLastError"
        Me.txtLastError.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtLastError.Size = New System.Drawing.Size(233, 158)
        Me.txtLastError.TabIndex = 6
        Me.txtLastError.Text = "Last Error:"
        '
        'lblServicePID
        '
        Me.lblServicePID.Font = New System.Drawing.Font("Tahoma", 6.0!, System.Drawing.FontStyle.Regular)
        Me.lblServicePID.Location = New System.Drawing.Point(4, 255)
        Me.lblServicePID.Name = "lblServicePID"
        Me.lblServicePID.Size = New System.Drawing.Size(233, 10)
        Me.lblServicePID.Text = "Service PID: "
        '
        'StatusDisplay
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(240, 268)
        Me.Controls.Add(Me.lblServicePID)
        Me.Controls.Add(Me.txtLastError)
        Me.Controls.Add(Me.lblNumErrors)
        Me.Controls.Add(Me.lblHealth)
        Me.Menu = Me.mainMenu1
        Me.MinimizeBox = False
        Me.Name = "DisplayLog"
        Me.Text = "Status Display"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lblHealth As System.Windows.Forms.Label
    Friend WithEvents lblNumErrors As System.Windows.Forms.Label
    Friend WithEvents txtLastError As System.Windows.Forms.TextBox
    Friend WithEvents lblServicePID As System.Windows.Forms.Label
End Class
