Module ProcessLauncher

    'Given a process name, return a PID (the name is looked up without its ".exe")
    Public Function GetPID(ByVal sProcessName As String) As Integer
        Dim processList As System.Diagnostics.Process() 'Get all running process
        Dim tempProcess As System.Diagnostics.Process 'Un-Named Memory Variable used in for/each Loop
        Dim ret As Integer
        Try
            processList = ProcessesNamed(sProcessName)
            'Go through all instances of the process
            For Each tempProcess In processList
                'If we been here then there are at least one running
                ret = tempProcess.Id
                Return ret
            Next
            'No Processes Found
            Exit Function
        Catch ex As Exception
            ret = 0
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' The running processes of a program, looked up by name without its ".exe". Under Mono a
    ''' managed program's process is named after the runtime (mono-sgen), so when the name finds
    ''' none, the processes whose command line names the .exe are taken.
    ''' </summary>
    Private Function ProcessesNamed(ByVal sProcessName As String) As System.Diagnostics.Process()
        Dim sName As String = System.IO.Path.GetFileNameWithoutExtension(sProcessName)
        ProcessesNamed = System.Diagnostics.Process.GetProcessesByName(sName)
        If ProcessesNamed.Length = 0 Then ProcessesNamed = Array.FindAll(System.Diagnostics.Process.GetProcesses(), Function(p) CommandLineNames(p.Id, sName & ".exe"))
    End Function

    Private Function CommandLineNames(ByVal iPID As Integer, ByVal sExe As String) As Boolean
        Try
            For Each sArg As String In System.IO.File.ReadAllText("/proc/" & iPID & "/cmdline").Split(ChrW(0))
                If String.Equals(System.IO.Path.GetFileName(Replace(sArg, "\", "/")), sExe, StringComparison.OrdinalIgnoreCase) Then Return True
            Next
        Catch
            ' no /proc here, or the process ended meanwhile
        End Try
        Return False
    End Function

    'Start the xAP processes that are marked for startup; running instances are not restarted
    Public Sub StartupLaunch()
        Dim iCount As Integer
        Dim sPath As String
        Dim sFile As String
        Dim sApp() As String
        Dim bLaunch(5) As Boolean
        Dim t As New IniTool
        Dim k As Integer
        Dim bXAPHub As Boolean
        Try

            iCount = 20
            ' Positions here pair with bLaunch(0) to bLaunch(5) read below, so both lists must
            ' keep the same order and length.
            sApp = Split("xapmcsAWSWeather.exe,xapmcsXMLWeather.exe,xapmcsCM17A.exe,xapmcsCM11A.exe,xapmcsW800.exe,xapmcsVoice.exe", ",")

            'This is what launches the Module processes without or without devices
            iCount = 30
            With t
                iCount = 40

                ' sPath is set only in the hub branch. When that branch is skipped, the module
                ' programs are checked and started by bare file name.
                sPath = ""
                iCount = 50
                sFile = GlobalData.gDataPath & GlobalData.Slash & "Config" & GlobalData.Slash & "branelorXap.ini"
                iCount = 60
                xapGlobal.CreateFolders(sFile)
                iCount = 70
                .Load(sFile)
                iCount = 80
                ' Only an exact "1" enables a program; a missing key reads as "" and leaves it
                ' off.
                bLaunch(0) = .[Read]("Homeseer Devices", "AWSStartup", "") = "1"
                iCount = 90
                bLaunch(1) = .[Read]("Homeseer Devices", "NWSStartup", "") = "1"
                iCount = 100
                bLaunch(2) = .[Read]("Homeseer Devices", "CM17AStartup", "") = "1"
                iCount = 110
                bLaunch(3) = .[Read]("Homeseer Devices", "CM11AStartup", "") = "1"
                iCount = 120
                bLaunch(4) = .[Read]("Homeseer Devices", "W800Startup", "") = "1"

                iCount = 130
                bLaunch(5) = .[Read]("Homeseer Devices", "VoiceStartup", "") = "1"

                iCount = 140
                bXAPHub = .[Read]("Homeseer Devices", "xAPStartHub", "") = "1"
                iCount = 150
                GlobalData.gMonitorAction = .[Read]("Homeseer Devices", "monitoraction", "0")
                iCount = 160
                RTData.rtiBackupMode = Val(.[Read]("Homeseer Devices", "BackupMode", "0"))

                iCount = 170
                If bXAPHub = True Or RTData.rtiBackupMode = RTData.rtiMONITORED_BACKUP Then
                    iCount = 180
                    sPath = GlobalData.gHomeseerPath & GlobalData.Slash & "Bin" & GlobalData.Slash & "dalraTo" & GlobalData.Slash

                    iCount = 190
                    If GetPID("xapmcsHub.exe") = 0 Then
                        iCount = 200
                        If System.IO.File.Exists(sPath & "xapmcsHub.exe") = True Then
                            iCount = 210	 'Launch it
                            Shell(sPath & "xapmcsHub.exe", AppWinStyle.Hide) 'Start it
                            iCount = 220
                        End If
                        iCount = 230
                    End If
                    iCount = 240
                End If

                .Close()
                iCount = 250
            End With
            iCount = 260
            t = Nothing

            iCount = 270
            ' The role monitor is stopped on every startup before any module is launched, and it
            ' is not restarted here.
            StopRoleMonitor()

            iCount = 280
            For k = 0 To bLaunch.Length - 1

                iCount = 290
                If bLaunch(k) = True Then
                    iCount = 300
                    ' A running instance is left alone, and a missing executable is skipped
                    ' without logging.
                    If GetPID(sApp(k)) = 0 Then	    'Only one instance
                        iCount = 310
                        If System.IO.File.Exists(sPath & sApp(k)) = True Then
                            iCount = 320	 'Launch it
                            Shell(sPath & sApp(k), AppWinStyle.MinimizedFocus) 'Start it
                            iCount = 330
                        End If
                        iCount = 340
                    End If
                    iCount = 350
                End If

                iCount = 360
            Next

        Catch ex As Exception
            iCount = 380
            ' Any exception stops the remaining launches, so programs later in the list are not
            ' started.
            Common.hsWritelogEx("dalraTo", "StartupLaunch", ex.Message)
        End Try

    End Sub

    Public Sub StopRoleMonitor()
        KillProcess("xapmcsMonitorRole.exe")
    End Sub

    ''' <summary>
    ''' Kills every instance with this name, and does nothing when none is found. An exception from
    ''' Kill is not caught here and reaches the caller.
    ''' </summary>
    Public Sub KillProcess(sProcessName As String)

        Dim processList As System.Diagnostics.Process() = ProcessesNamed(sProcessName)

        Dim tempProcess As System.Diagnostics.Process
        For Each tempProcess In processList
            tempProcess.Kill()
        Next

    End Sub

End Module
