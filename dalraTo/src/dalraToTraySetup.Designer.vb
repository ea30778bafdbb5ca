Partial Class dalraToTraySetup
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Private WithEvents NotifyIcon1 As System.Windows.Forms.NotifyIcon
    Friend WithEvents ctxNotify As System.Windows.Forms.ContextMenu
    Friend WithEvents mnuZoneStatus As System.Windows.Forms.MenuItem
    Friend WithEvents mnuRunList As System.Windows.Forms.MenuItem
    Friend WithEvents mnuRunLog As System.Windows.Forms.MenuItem
    Friend WithEvents mnuMessages As System.Windows.Forms.MenuItem
    Friend WithEvents mnuTraySetup As System.Windows.Forms.MenuItem
    Friend WithEvents aIP As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents aPort As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents mnuLaunch As System.Windows.Forms.MenuItem
    Friend WithEvents mnuExit As System.Windows.Forms.MenuItem
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents aLaunchManual As System.Windows.Forms.RadioButton
    Friend WithEvents aLaunchInhibit As System.Windows.Forms.RadioButton
    Friend WithEvents aLaunchAuto As System.Windows.Forms.RadioButton
    Friend WithEvents aSocketTimeout As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(dalraToTraySetup))
        Me.NotifyIcon1 = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.ctxNotify = New System.Windows.Forms.ContextMenu
        Me.mnuZoneStatus = New System.Windows.Forms.MenuItem
        Me.mnuGeneralStatus = New System.Windows.Forms.MenuItem
        Me.mnuRunList = New System.Windows.Forms.MenuItem
        Me.mnuRunLog = New System.Windows.Forms.MenuItem
        Me.mnuMessages = New System.Windows.Forms.MenuItem
        Me.mnuTraySetup = New System.Windows.Forms.MenuItem
        Me.mnuLaunch = New System.Windows.Forms.MenuItem
        Me.mnuExit = New System.Windows.Forms.MenuItem
        Me.aIP = New System.Windows.Forms.TextBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.aPort = New System.Windows.Forms.TextBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.aLaunchManual = New System.Windows.Forms.RadioButton
        Me.aLaunchInhibit = New System.Windows.Forms.RadioButton
        Me.aLaunchAuto = New System.Windows.Forms.RadioButton
        Me.aSocketTimeout = New System.Windows.Forms.TextBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'NotifyIcon1
        '
        Me.NotifyIcon1.BalloonTipTitle = "dalraTo"
        Me.NotifyIcon1.ContextMenu = Me.ctxNotify
        Me.NotifyIcon1.Text = "dalraTo"
        Me.NotifyIcon1.Visible = True
        '
        'ctxNotify
        '
        Me.ctxNotify.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuZoneStatus, Me.mnuGeneralStatus, Me.mnuRunList, Me.mnuRunLog, Me.mnuMessages, Me.mnuTraySetup, Me.mnuLaunch, Me.mnuExit})
        '
        'mnuZoneStatus
        '
        Me.mnuZoneStatus.Index = 0
        Me.mnuZoneStatus.Text = "Zone Status"
        '
        'mnuGeneralStatus
        '
        Me.mnuGeneralStatus.Index = 1
        Me.mnuGeneralStatus.Text = "General Status"
        '
        'mnuRunList
        '
        Me.mnuRunList.Index = 2
        Me.mnuRunList.Text = "Run List"
        '
        'mnuRunLog
        '
        Me.mnuRunLog.Index = 3
        Me.mnuRunLog.Text = "Run Log"
        '
        'mnuMessages
        '
        Me.mnuMessages.Index = 4
        Me.mnuMessages.Text = "Messages"
        '
        'mnuTraySetup
        '
        Me.mnuTraySetup.Index = 5
        Me.mnuTraySetup.Text = "Tray Setup"
        '
        'mnuLaunch
        '
        Me.mnuLaunch.Index = 6
        Me.mnuLaunch.Text = "Launch"
        '
        'mnuExit
        '
        Me.mnuExit.Index = 7
        Me.mnuExit.Text = "Exit"
        '
        'aIP
        '
        Me.aIP.Location = New System.Drawing.Point(15, 25)
        Me.aIP.Name = "aIP"
        Me.aIP.Size = New System.Drawing.Size(168, 20)
        Me.aIP.TabIndex = 0
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(171, 13)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "dalraTo Network Name or IP"
        '
        'aPort
        '
        Me.aPort.Location = New System.Drawing.Point(204, 25)
        Me.aPort.Name = "aPort"
        Me.aPort.Size = New System.Drawing.Size(49, 20)
        Me.aPort.TabIndex = 2
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(212, 9)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(26, 13)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "Port"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.aLaunchManual)
        Me.GroupBox1.Controls.Add(Me.aLaunchInhibit)
        Me.GroupBox1.Controls.Add(Me.aLaunchAuto)
        Me.GroupBox1.Location = New System.Drawing.Point(15, 94)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(235, 40)
        Me.GroupBox1.TabIndex = 4
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "branelorSprinlkers Launch Control"
        '
        'aLaunchManual
        '
        Me.aLaunchManual.AutoSize = True
        Me.aLaunchManual.Location = New System.Drawing.Point(93, 17)
        Me.aLaunchManual.Name = "aLaunchManual"
        Me.aLaunchManual.Size = New System.Drawing.Size(60, 17)
        Me.aLaunchManual.TabIndex = 2
        Me.aLaunchManual.TabStop = True
        Me.aLaunchManual.Text = "Manual"
        Me.aLaunchManual.UseVisualStyleBackColor = True
        '
        'aLaunchInhibit
        '
        Me.aLaunchInhibit.AutoSize = True
        Me.aLaunchInhibit.Location = New System.Drawing.Point(168, 16)
        Me.aLaunchInhibit.Name = "aLaunchInhibit"
        Me.aLaunchInhibit.Size = New System.Drawing.Size(53, 17)
        Me.aLaunchInhibit.TabIndex = 1
        Me.aLaunchInhibit.TabStop = True
        Me.aLaunchInhibit.Text = "Inhibit"
        Me.aLaunchInhibit.UseVisualStyleBackColor = True
        '
        'aLaunchAuto
        '
        Me.aLaunchAuto.AutoSize = True
        Me.aLaunchAuto.Location = New System.Drawing.Point(15, 16)
        Me.aLaunchAuto.Name = "aLaunchAuto"
        Me.aLaunchAuto.Size = New System.Drawing.Size(47, 17)
        Me.aLaunchAuto.TabIndex = 0
        Me.aLaunchAuto.TabStop = True
        Me.aLaunchAuto.Text = "Auto"
        Me.aLaunchAuto.UseVisualStyleBackColor = True
        '
        'aSocketTimeout
        '
        Me.aSocketTimeout.Location = New System.Drawing.Point(100, 51)
        Me.aSocketTimeout.Name = "aSocketTimeout"
        Me.aSocketTimeout.Size = New System.Drawing.Size(33, 20)
        Me.aSocketTimeout.TabIndex = 5
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(139, 54)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(101, 13)
        Me.Label3.TabIndex = 6
        Me.Label3.Text = "Secs (-1 no timeout)"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(12, 54)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(82, 13)
        Me.Label4.TabIndex = 7
        Me.Label4.Text = "Socket Timeout"
        '
        'dalraToTraySetup
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(262, 179)
        Me.ControlBox = False
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.aSocketTimeout)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.aPort)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.aIP)
        Me.Enabled = False
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "dalraToTraySetup"
        Me.Opacity = 0
        Me.ShowInTaskbar = False
        Me.Text = "dalraTo Tray Setup"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents mnuGeneralStatus As System.Windows.Forms.MenuItem

#End Region

End Class
