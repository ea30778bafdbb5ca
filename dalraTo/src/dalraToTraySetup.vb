' Runs a tray monitor for a plug-in loaded from GALVOLOR.dll and for a web server reached at
' sIP:sPort. Form1_Load reads Config\dalraToTray.ini, may launch the plug-in, and starts a
' 30-second heartbeat. Each heartbeat runs GetTrayData on a new thread to read key=value lines
' from /tray, and re-arms a 15-second DownloadTimer that warns once no reply has been processed
' for over 180 seconds. The acknowledge flags carry "error seen" from the reply lines and the
' balloon events into the next request. Menu items open server pages, toggle and save the setup
' form, launch the plug-in or exit.
Imports System.Timers

Public Class dalraToTraySetup

    Public Const Slash As String = "\"
    ' ********************************************************************************************************
    ' ********************************************************************************************************
    Private m_off_icon As Icon                 ' H = Off
    Private m_on_icon As Icon                  ' H = On
    Private m_blink_icon As Icon               ' H = Blinking
    ' ********************************************************************************************************
    ' ********************************************************************************************************
    Private Const q As String = """"
    Private Const IE As String = "Iexplore"

    ''' <summary>
    ''' Settings from the ini file. GetIniData sets their defaults and reads them; SaveIniData takes
    ''' the first three from the text boxes. iLaunch holds one of the LAUNCH_* values.
    ''' </summary>
    Private sIP As String
    Private sPort As String
    Private sSocketTimeout As String
    Private iLaunch As Int16

    ''' <summary>
    ''' System.Timers.Timer raises Elapsed on a thread-pool thread, not the UI thread. WithEvents
    ''' keeps the Handles clauses bound when Form1_Load assigns new timers.
    ''' </summary>
    Private WithEvents DownloadTimer As System.Timers.Timer
    Private WithEvents HeartbeatTimer As System.Timers.Timer
    ''' <summary>
    ''' Each heartbeat replaces this with a new GetTrayData thread. The old thread is not joined, so
    ''' two downloads can overlap.
    ''' </summary>
    Private thread0 As System.Threading.Thread
    Private sTrayData As String
    Private sZone As String
    Private sNext As String
    Private sError As String
    ''' <summary>
    ''' dLastStatusResponse is set at load and on every processed reply, and DownloadTimer_Tick
    ''' measures from it. dNotifyShowTime marks when an error balloon was shown, for
    ''' notifyIcon1_BalloonTipClosed.
    ''' </summary>
    Private dLastStatusResponse As Date
    Private dNotifyShowTime As Date
    Private bAcknowledge As Boolean      ' received and displayed error response
    Private bStartupFailure As Boolean
    Private bMessageDisplayed As Boolean ' an error message is still displayed
    Private bOn As Boolean               ' are we currently in ON state
    Private bSelfMonitoring As Boolean   ' are we going to start automatic minitoring
    Private bAcknowledgeLocal As Boolean ' the error message is read locally in tray
    ''' <summary>
    ''' Stays Nothing until Launch reaches the constructor. The launch menu is enabled only while
    ''' this is Nothing or the last launch failed.
    ''' </summary>
    Private obj As GALVOLOR.HSPI

    Public sMyPath As String = My.Application.Info.DirectoryPath
    ''' <summary>
    ''' Ends with a separator so that folder and file names can be appended directly.
    ''' </summary>
    Private sAppPath As String = My.Application.Info.DirectoryPath & Slash
    Private Event BalloonTipClicked As EventHandler
    Private Event BalloonTipClosed As EventHandler
    ''' <summary>
    ''' Set when GetTrayData starts an exit or restart, so an overlapping download thread that also
    ''' sees the request does not repeat the shutdown.
    ''' </summary>
    Private bRestarting As Boolean = False

    ''' <summary>
    ''' These values are stored under the ini key Launch. GetIniData treats any other value as
    ''' manual.
    ''' </summary>
    Private Const LAUNCH_AUTO As Short = 0
    Private Const LAUNCH_INHIBIT As Short = 1
    Private Const LAUNCH_MANUAL As Short = 2

#Region " Main "
    '*****************************************************************************************************
    ' Main()
    ' 
    ' Here we start
    '*****************************************************************************************************
    Public Shared Sub Main()
        ' Passes the form's default instance, so the message loop runs until one of the End
        ' statements ends the process.
        Application.Run(dalraToTraySetup)
    End Sub
#End Region

#Region " Form_Load "
    '*****************************************************************************************************
    ' Form_Load
    '
    '*****************************************************************************************************
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Any exception while loading ends the process at once, with no message.
        Try

            ' Resource names include the root namespace. GetManifestResourceStream returns Nothing
            ' for an unknown name, the Icon constructor then throws, and the Catch ends the
            ' application.
            m_off_icon = GetEmbeddedIcon("dalraTo.SprinklerOff_Blue.ICO")
            m_on_icon = GetEmbeddedIcon("dalraTo.SprinklerOn.ICO")
            m_blink_icon = GetEmbeddedIcon("dalraTo.SprinklerBlink.ICO")
            bAcknowledge = False
            bAcknowledgeLocal = False
            bStartupFailure = False
            bMessageDisplayed = False


            ' Backup receives the replaced plug-in DLL in RenameDLL, and Config holds
            ' dalraToTray.ini.
            If IO.Directory.Exists(sAppPath & "Backup") = False Then
                IO.Directory.CreateDirectory(sAppPath & "Backup")
            End If
240:        If IO.Directory.Exists(sAppPath & "Config") = False Then
250:            IO.Directory.CreateDirectory(sAppPath & "Config")
260:
            End If

            ' Must run before Launch, which passes sSocketTimeout to the plug-in and tests
            ' iLaunch.
            GetIniData()
            NotifyIcon1.Icon = m_off_icon

            ' Only automatic mode starts the plug-in here. Manual mode waits for mnuLaunch, and
            ' inhibit mode has that menu disabled.
            If iLaunch = LAUNCH_AUTO Then Launch()

            ' Created stopped. HeartbeatTimer_Tick starts it, and GetTrayData or its own tick
            ' stops it, so it fires only when a download has not finished within 15 seconds.
            DownloadTimer = New System.Timers.Timer

            DownloadTimer.Interval = 15000
            DownloadTimer.Stop()

            HeartbeatTimer = New System.Timers.Timer
            HeartbeatTimer.Interval = 30000
            HeartbeatTimer.AutoReset = True
            HeartbeatTimer.Start()
            ' Starting the clock at load gives the server 180 seconds before the first "Stopped
            ' responding" warning.
            dLastStatusResponse = Now

        Catch ex As Exception
            End
        End Try
    End Sub
#End Region

#Region " GetIniData "
    ''' <summary>
    ''' Sets defaults first (localhost, 8008, -1, manual), then overrides them with each ini line of
    ''' the form key=value. Keys are case-insensitive and unknown keys are ignored.
    ''' </summary>
    Private Sub GetIniData()

        Dim sLine() As String, sSplit() As String
        Dim i As Integer, sIniData As String
        Dim IO As TrayIO

        Try
            sIP = "localhost"
            sPort = "8008"
            sSocketTimeout = "-1"
            iLaunch = 2
            IO = New TrayIO(sAppPath & "Config\dalraToTray.ini")
            sIniData = IO.ReadAll
            If sIniData = "" Then
                ' file not existing first run
            Else
                sLine = Split(sIniData, vbCrLf)
                For i = 0 To UBound(sLine)
                    If sLine(i) <> "" Then
                        ' A recognised key with no "=" makes sSplit(1) throw. The Catch then skips
                        ' the remaining lines and the control updates. Text after a second "=" is
                        ' dropped.
                        sSplit = Split(sLine(i), "=")
                        If LCase(sSplit(0)) = "ip" Then
                            sIP = sSplit(1)
                        ElseIf LCase(sSplit(0)) = "port" Then
                            sPort = sSplit(1)
                        ElseIf LCase(sSplit(0)) = "sockettimeout" Then
                            sSocketTimeout = sSplit(1)
                        ElseIf LCase(sSplit(0)) = "launch" Then
                            ' Val reads leading digits: "Launch=1x" gives 1 (inhibit), while
                            ' "Launch=abc" gives 0 (auto).
                            iLaunch = Val(sSplit(1))
                        End If
                    End If
                Next i

            End If
            IO.Close()
            IO = Nothing
            ' Setting Checked raises the radio handlers below, which set iLaunch and
            ' mnuLaunch.Enabled to these same values.
            If iLaunch = LAUNCH_AUTO Then
                aLaunchAuto.Checked = True
                mnuLaunch.Enabled = (obj Is Nothing OrElse bStartupFailure)
            ElseIf iLaunch = LAUNCH_INHIBIT Then
                aLaunchInhibit.Checked = True
                mnuLaunch.Enabled = False
            Else
                aLaunchManual.Checked = True
                mnuLaunch.Enabled = (obj Is Nothing OrElse bStartupFailure)
            End If
            aIP.Text = sIP
            aPort.Text = sPort
            aSocketTimeout.Text = sSocketTimeout

        Catch ex As Exception
            MsgBox("GetIniData " & ex.Message)
        End Try
    End Sub
#End Region

#Region " SaveIniData "
    ''' <summary>
    ''' The IP, port and timeout come from the text boxes, and iLaunch comes from the radio
    ''' handlers. There is no Try, so a write error reaches mnuTraySetup_Click.
    ''' </summary>
    Private Sub SaveIniData()
        Dim IO As TrayIO
        IO = New TrayIO(sAppPath & "Config\dalraToTray.ini")
        sIP = aIP.Text
        sSocketTimeout = aSocketTimeout.Text
        sPort = aPort.Text

        IO.Writeline("IP=" & sIP)
        IO.Writeline("Port=" & sPort)
        IO.Writeline("Launch=" & iLaunch)
        IO.Writeline("SocketTimeout=" & sSocketTimeout)
        IO.Close()
        IO = Nothing

    End Sub
#End Region

#Region " GetEmbeddedIcon/etListOfEmbeddedResources "
    Function GetEmbeddedIcon(ByVal strName As String) As Icon
        Return New Icon(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(strName))
    End Function
    ''' <summary>
    ''' Lists the exact manifest names that GetEmbeddedIcon expects.
    ''' </summary>
    Function GetListOfEmbeddedResources() As Array
        Return System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceNames
    End Function
#End Region

#Region " Menu Events "
    Private Sub mnuZoneStatus_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuZoneStatus.Click
        LaunchBrowser("http://" & sIP & ":" & sPort & "\sprinkler")

    End Sub
    Private Sub mnuGeneralStatus_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuGeneralStatus.Click
        LaunchBrowser("http://" & sIP & ":" & sPort & "\status")

    End Sub

    Private Sub mnuRunList_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRunList.Click
        LaunchBrowser("http://" & sIP & ":" & sPort & "\runlist")

    End Sub

    Private Sub mnuRunLog_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRunLog.Click
        LaunchBrowser("http://" & sIP & ":" & sPort & "\log")

    End Sub

    Private Sub mnuMessages_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuMessages.Click
        LaunchBrowser("http://" & sIP & ":" & sPort & "\messages")

    End Sub

    Private Sub mnuTraySetup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuTraySetup.Click
        ' The form's Enabled state doubles as its shown/hidden flag. Hiding saves the settings,
        ' and showing reloads the ini so the boxes match what was saved.
        If Me.Enabled Then
            Me.Opacity = 0
            Me.Enabled = False
            SaveIniData()
        Else
            Me.Opacity = 100
            Me.Enabled = True
            GetIniData()
        End If

    End Sub
    Private Sub mnuLaunch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuLaunch.Click
        Launch()
    End Sub
    ''' <summary>
    ''' Order matters. Other instances are killed first, then a pending update is applied and the
    ''' process restarts, then the watchdog is started, and only then is the plug-in created,
    ''' configured, given this form as callback and initialised.
    ''' </summary>
    Private Sub Launch()

        Try
            Dim tName As Integer = System.Diagnostics.Process.GetCurrentProcess().Id
            ' Other processes named dalraTo, excluding this one, are killed so only one instance
            ' drives the plug-in.
            Dim p As Process() = System.Diagnostics.Process.GetProcessesByName("dalraTo")
            For Each proc As Process In p
                If proc.Id <> tName Then proc.Kill()
            Next
            ' The new DLL is swapped in before anything loads it. RESTART.exe gets this process
            ' name and the current process ends, so the new DLL is loaded in a fresh process.
            If System.IO.File.Exists(sAppPath & "~update") Then
                RenameDLL(sAppPath)
                If System.Diagnostics.Process.GetProcessesByName("RESTART").Length = 0 Then
                    Shell(My.Application.Info.DirectoryPath & "\RESTART.exe " & Process.GetCurrentProcess().ProcessName, AppWinStyle.MinimizedFocus)
                End If
                End
            End If
            If bSelfMonitoring Then
                If System.Diagnostics.Process.GetProcessesByName("RESTART").Length = 0 Then
                    Shell(My.Application.Info.DirectoryPath & "\RESTART.exe " & Process.GetCurrentProcess().ProcessName, AppWinStyle.MinimizedFocus)
                End If
            End If
1080:       obj = New GALVOLOR.HSPI
1370:       obj.VideoAsp(sMyPath, sSocketTimeout)
1400:       obj.RegisterCallback(Me)
1420:       obj.InitIO(0)
            ' Reached only if every plug-in call succeeded.
            mnuLaunch.Enabled = False
            bStartupFailure = False
        Catch ex As Exception
            ' Erl identifies the last labelled statement, and the labels mark the plug-in calls.
            ' bStartupFailure lets GetIniData and the radio handlers keep the launch menu enabled
            ' even though obj is already set.
            NotifyIcon1.BalloonTipText = Erl() & " " & Err.Description()
            NotifyIcon1.ShowBalloonTip(20000)
            bStartupFailure = True
        End Try

    End Sub
    Private Sub RenameDLL(ByVal sPath As String)
        Try
            Dim sOriginal As String = sPath & "GALVOLOR.dll"
            Dim sVersion As String = System.Diagnostics.FileVersionInfo.GetVersionInfo(sOriginal).FileVersion
            Dim sNew As String = ""
            Dim bTest As Boolean = True
            Dim j As String = ""
            Dim i As Int16 = 0

            ' The first pass tries the name with no suffix and deletes an existing backup. Only
            ' when Delete throws does the loop go on to V1_2_3_4(1).dll, (2) and so on.
            Do While bTest
                sNew = sPath & "\Backup\V" & Replace(sVersion, ".", "_") & j & ".dll"
                i = i + 1
                j = "(" & i & ")"
                Try
                    If IO.File.Exists(sNew) Then
                        IO.File.Delete(sNew)
                        bTest = False
                    Else
                        bTest = False
                    End If
                Catch
                End Try
            Loop
            ' If the first move fails, the second is skipped and the balloon shows the error.
            IO.File.Move(sOriginal, sNew)
            IO.File.Move(sPath & "~update", sOriginal)
        Catch ex As Exception
            NotifyIcon1.BalloonTipText = "RenameDLL " & ex.Message()
            NotifyIcon1.ShowBalloonTip(20000)
        End Try

    End Sub
#End Region

#Region " LaunchBrowser "
    '*****************************************************************************************************
    ' LaunchBrowser
    ' Launch html site with (possibly) command
    '*****************************************************************************************************
    Private Sub LaunchBrowser(ByVal sCommand As String)
        ' The menus write the page after a backslash, which only a Windows browser turns into "/".
        sCommand = Replace(sCommand, "\", "/")
        ' Either branch starts a new Iexplore process with the URL. When one is already running,
        ' its Process object's StartInfo is filled and started, and the loop exits after the first
        ' match.
        Dim p As Process() = System.Diagnostics.Process.GetProcessesByName(IE)


        Dim startInfo As System.Diagnostics.ProcessStartInfo
        For Each proc As Process In p
            proc.EnableRaisingEvents = False
            proc.StartInfo.FileName = IE
            proc.StartInfo.WindowStyle = System.Diagnostics.ProcessWindowStyle.Normal
            proc.StartInfo.Arguments = sCommand
            proc.Start()
            p = Nothing
            proc = Nothing
            Exit Sub
        Next
        startInfo = New System.Diagnostics.ProcessStartInfo

        With startInfo
            .WindowStyle = System.Diagnostics.ProcessWindowStyle.Normal
            .Arguments = sCommand
            .FileName = IE
        End With
        System.Diagnostics.Process.Start(startInfo)
        startInfo = Nothing

    End Sub
#End Region

#Region " Exit "
    '*****************************************************************************************************
    ' mnuexit_Click
    ' Exit
    '*****************************************************************************************************
    Private Sub mnuExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuExit.Click
        ' Kills every RESTART process, waiting up to 5 seconds for each, before End stops the
        ' tray.
        If System.Diagnostics.Process.GetProcessesByName("RESTART").Length > 0 Then
            Dim p As Process
            For Each p In System.Diagnostics.Process.GetProcessesByName("RESTART")
                p.Kill()
                p.WaitForExit(5000)
                p.Close()
            Next
        End If
        End
    End Sub
#End Region

#Region " Get Tray Status "
    '*****************************************************************************************************
    ' GetTrayData
    ' Try to get messages from server
    '*****************************************************************************************************
    Public Sub GetTrayData()

        ' Runs on the worker thread started by HeartbeatTimer_Tick, not on the UI thread.
        Dim i As Integer
        Dim sSplit() As String
        Dim sLine() As String
        Dim bChanged As Boolean
        Dim icoZone As Icon
        Dim bExit, bRestart As Boolean


        Dim webClient As New System.Net.WebClient()
        Dim sKey As String
        Try
20:         sTrayData = ""

            ' Download the Web resource and save it into a data buffer.
            Dim bSentLocal As Boolean = bAcknowledgeLocal
            ' The flag is sent as True when the server's blank-message handshake or a local
            ' balloon dismissal calls for it. The local flag is cleared only after the request
            ' succeeds, so a failed download keeps it for the next try.
            Dim bytes As Byte() = webClient.DownloadData("http://" & sIP & ":" & sPort & "/tray?Acknowledge=" & (bAcknowledge Or bSentLocal))
            If bSentLocal Then bAcknowledgeLocal = False
            ' Convert the downloaded data buffer to a string and display it.
            sTrayData = System.Text.Encoding.ASCII.GetString(bytes)
            ' A successful download stops the staleness check armed by HeartbeatTimer_Tick. On a
            ' failure the Catch skips this, and DownloadTimer fires.
            DownloadTimer.Stop()
            ' process information here ...
            If sTrayData <> "" Then
                ' Matches anywhere in the reply, case-sensitively.
                bExit = InStr(sTrayData, "Exit=True") > 0 ' somebody wants us down (server will come back when it finishes starup)
                bRestart = InStr(sTrayData, "Restart=True") > 0 ' somebody wants us down (server will come back when it finishes starup)
                ' Timers, then the plug-in, are shut down before the process ends. An exception
                ' from a timer skips the later steps and is swallowed by the outer Catch.
                If (bExit Or bRestart) And Not bRestarting Then
                    sTrayData = ""
                    bRestarting = True
                    Try
                        HeartbeatTimer.Stop()
                        HeartbeatTimer = Nothing
                    Finally
                    End Try
                    Try
                        DownloadTimer.Stop()
                        DownloadTimer = Nothing
                    Finally
                    End Try
                    Try
                        obj.ShutdownIO()
                        obj = Nothing
                    Catch
                    End Try
                    If bExit Then
                        End
                    Else
                        ' restart
                        If System.Diagnostics.Process.GetProcessesByName("RESTART").Length = 0 Then
                            Shell(My.Application.Info.DirectoryPath & "\RESTART.exe " & Process.GetCurrentProcess().ProcessName, AppWinStyle.MinimizedFocus)
                        End If
                        End
                        bRestarting = False
                    End If
                Else
                    ' Any non-empty reply without Exit or Restart counts as a response for the
                    ' 180-second check.
                    dLastStatusResponse = Now

                    sLine = Split(sTrayData, vbCrLf)
                    ' Starting from the current icon means a reply without status or message lines
                    ' leaves it unchanged.
                    icoZone = NotifyIcon1.Icon
                    bChanged = False
                    ' Order of lines matters. A status line after a non-empty message cannot
                    ' replace the blinking icon, but a message after a status line can.
                    ' "Status=On", "Message=Valve fault" gives the blink icon, bOn True and the
                    ' tooltip "Now: <zone>".
                    For i = 0 To UBound(sLine)
                        If sLine(i) <> "" Then
                            ' A line without "=" reads as an empty value. Text after a second "="
                            ' is lost.
                            sSplit = Split(sLine(i) & "=", "=")
                            sKey = LCase(sSplit(0))
                            If sKey = "zone" Then
                                sZone = sSplit(1)
                            ElseIf sKey = "status" Then
                                ' mind current error icon
                                If Not bChanged Then
                                    If LCase(sSplit(1)) = "on" Then
                                        icoZone = m_on_icon
                                        bOn = True
                                    Else
                                        icoZone = m_off_icon
                                        bOn = False
                                    End If
                                End If
                            ElseIf sKey = "message" Then
                                sError = sSplit(1)
                                ' Handshake: a non-empty message blinks and clears the
                                ' acknowledgement. The first blank message after a balloon was
                                ' shown sets bAcknowledge, so the next request reports
                                ' Acknowledge=True.
                                If sError <> "" Then
                                    icoZone = m_blink_icon
                                    bChanged = True
                                    bAcknowledge = False ' need to tell main server we acknowledged (when we get a blank message)
                                Else
                                    ' a blank message was just retrieved by the tray, so the master server can stop sending errors
                                    If bMessageDisplayed Then
                                        bAcknowledge = True
                                        bMessageDisplayed = False
                                    Else
                                        bAcknowledge = False
                                    End If
                                End If
                            ElseIf sKey = "next" Then
                                sNext = sSplit(1)
                            End If
                        End If
                    Next
                    NotifyIcon1.Icon = icoZone
                    If bOn Then
                        ' NotifyIcon.Text accepts at most 63 characters, so longer text is cut.
                        NotifyIcon1.Text = Mid("Now: " & sZone, 1, 63)
                    Else
                        NotifyIcon1.Text = Mid("Next: " & sNext, 1, 63)
                    End If
                    ' The balloon stays for 20000 ms. dNotifyShowTime lets the close handler tell
                    ' a user dismissal from the timeout.
                    If bChanged Then
                        NotifyIcon1.BalloonTipText = sError
                        NotifyIcon1.ShowBalloonTip(20000)
                        dNotifyShowTime = Now
                        bMessageDisplayed = True
                    Else
                        ' A single space keeps BalloonTipText non-empty, because ShowBalloonTip
                        ' throws on empty text and DownloadTimer_Tick can show the balloon later.
                        NotifyIcon1.BalloonTipText = " "
                    End If
                End If
            End If

        Catch ex As Exception

        Finally


        End Try

    End Sub
#End Region

#Region " Timer Events "
    '*****************************************************************************************************
    ' Tasks that need to be periodically executed, such as downloading data
    '*****************************************************************************************************

    Private Sub HeartbeatTimer_Tick(ByVal sender As Object, ByVal eventArgs As EventArgs) Handles HeartbeatTimer.Elapsed
        ' Every 30 seconds a new download thread is started without waiting for it. Stop followed
        ' by Start restarts DownloadTimer's 15-second countdown.
        Try
            DownloadTimer.Stop()
            thread0 = Nothing
            thread0 = New System.Threading.Thread(AddressOf GetTrayData)
            thread0.Start()
            DownloadTimer.Start()
        Catch ex As Exception
            End
        End Try

    End Sub
    ''' <summary>
    ''' Stops itself, so each heartbeat gets at most one check.
    ''' </summary>
    Private Sub DownloadTimer_Tick(ByVal sender As Object, ByVal eventArgs As EventArgs) Handles DownloadTimer.Elapsed
        Try
            DownloadTimer.Stop()
            thread0 = Nothing

            ' Heartbeats come every 30 seconds and checks 15 seconds later. With no reply from
            ' t=0, the check at 165 s passes and the one at 195 s is the first to warn.
            If DateDiff("s", dLastStatusResponse, Now) > 180 Then
                NotifyIcon1.Icon = m_blink_icon
                ' After a failed launch, the balloon keeps Launch's error text.
                If Not bStartupFailure Then NotifyIcon1.BalloonTipText = "Stopped responding at " & FormatDateTime(dLastStatusResponse)
                NotifyIcon1.ShowBalloonTip(20000)
            End If

        Catch ex As Exception
            End
        End Try

    End Sub

    ''' <summary>
    ''' Clicking restores the plain icon and opens the messages page, without setting an
    ''' acknowledgement flag.
    ''' </summary>
    Private Sub NotifyIcon1_BalloonTipClicked(ByVal sender As Object, ByVal e As System.EventArgs) Handles NotifyIcon1.BalloonTipClicked
        ResetIcon()
        LaunchBrowser("http://" & sIP & ":" & sPort & "\messages")
    End Sub

    Sub notifyIcon1_BalloonTipClosed(ByVal [sender] As Object, ByVal e As System.EventArgs) Handles NotifyIcon1.BalloonTipClosed
        ' The BalloonTipClosed event is no longer useful for our purposes because it is raised when the user clicks the "X"
        ' or uses the context menu to close the balloon tip even when the mouse button is clicked somewhere other than the balloon tip.
        If DateDiff("s", dNotifyShowTime, Now) < 19 Then
            bAcknowledgeLocal = True
            ResetIcon()
        End If


    End Sub

    ''' <summary>
    ''' Restores the icon for the last status GetTrayData read.
    ''' </summary>
    Private Sub ResetIcon()
        If bOn Then
            NotifyIcon1.Icon = m_on_icon
        Else
            NotifyIcon1.Icon = m_off_icon
        End If
    End Sub


#End Region

#Region " Radio Button Events "

    ''' <summary>
    ''' These handlers do not test Checked, so they run whenever a button is checked or unchecked.
    ''' The chosen mode is saved to disk only by SaveIniData.
    ''' </summary>
    Private Sub aLaunchAuto_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles aLaunchAuto.CheckedChanged
        iLaunch = LAUNCH_AUTO
        mnuLaunch.Enabled = (obj Is Nothing OrElse bStartupFailure)
    End Sub

    Private Sub aLaunchManual_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles aLaunchManual.CheckedChanged
        iLaunch = LAUNCH_MANUAL
        mnuLaunch.Enabled = (obj Is Nothing OrElse bStartupFailure)
    End Sub

    Private Sub aLaunchInhibit_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles aLaunchInhibit.CheckedChanged
        iLaunch = LAUNCH_INHIBIT
        mnuLaunch.Enabled = False
    End Sub

#End Region

End Class
