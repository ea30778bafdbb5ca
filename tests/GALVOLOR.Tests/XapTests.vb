Imports System.Net
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' The xAP network (through the xapmcsHub stand-in on 127.0.0.1:3639) and the CommandFusion
''' panel. Each test is an xAP application of its own on the hub; the program's xAP side is brought
''' up as its start does (StartupLaunch, InitXap, GetIP, xAPStartup) with BroadcastAddress=127.0.0.1.
''' </summary>
<Collection("Program")>
Public Class XapTests
    Implements IDisposable, IClassFixture(Of XapTests.HelperCleanup)

    ''' <summary>
    ''' The host name is part of every xAP source and target address the tests build, for example
    ''' "branelor.dalraTo." &amp; sHost, so the addresses match what the program sends from this
    ''' machine and do not collide with a run on another host.
    ''' </summary>
    Private Shared ReadOnly sHost As String = Dns.GetHostName()
    ''' <summary>
    ''' Set only by the first constructor that brings up the program's xAP side. StopHelpers matches
    ''' helper command lines against it, WaitFor puts it in its failure text, and HelperCleanup
    ''' stops nothing while it is still Nothing.
    ''' </summary>
    Private Shared sDataPath As String
    Private ReadOnly oProgram As ProgramFixture
    ''' <summary>
    ''' Each test instance gets its own UDP socket on a loopback port chosen by the system. Announce
    ''' tells the hub this port so that relayed messages arrive here.
    ''' </summary>
    Private ReadOnly oXap As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
    ''' <summary>
    ''' Every message the tests send goes to the hub on this endpoint, never straight to the
    ''' program.
    ''' </summary>
    Private ReadOnly oHub As New IPEndPoint(IPAddress.Loopback, 3639)
    ''' <summary>
    ''' Holds the paths of the two temporary ini copies made by Keep. Nothing means this test
    ''' changed nothing that Dispose must put back.
    ''' </summary>
    Private asSaved() As String = Nothing

    Public Sub New(ByVal fixture As ProgramFixture, ByVal cleanup As HelperCleanup)
        oProgram = fixture
        oProgram.StartTrial()
        ' With a 200 ms receive timeout, oXap.Receive throws SocketException when nothing arrives,
        ' so WaitFor and Announce can check their deadlines instead of blocking forever.
        oXap.Client.ReceiveTimeout = 200
        ' The lock lets only one instance bring up the shared xAP side. Later instances find oxAP
        ' set and the broadcast address on loopback, and go straight to Announce.
        SyncLock GetType(XapTests)
            If GALVOLOR.RTData.oxAP Is Nothing OrElse GALVOLOR.GlobalData.gBroadcastAddress <> "127.0.0.1" Then
                ' These settings must be written before StartupLaunch and RestartXap read them: a
                ' loopback broadcast address, a hub start, and XAPBSC on.
                Ini("branelorXap.ini", "Interface", "BroadcastAddress", "127.0.0.1")
                Ini("branelorXap.ini", "Homeseer Devices", "xAPStartHub", "1")
                Ini("dalraTo.ini", "Homeseer Devices", "XAPBSC", "1")
                sDataPath = oProgram.DataPath
                GALVOLOR.ProcessLauncher.StartupLaunch()
                ' The test announces before the program restarts, so the heartbeat awaited below
                ' can be relayed to this socket. The 70 s wait does not fail the test if no
                ' heartbeat arrives.
                Announce()
                RestartXap()
                ' The hub learns the program's port from its heartbeat, which may come only after
                ' its interval: wait until one has crossed the hub.
                WaitFor(Function(m) m.StartsWith("xap-hbeat") AndAlso m.Contains("source=branelor.dalraTo." & sHost & vbLf), 70, False)
            End If
        End SyncLock
        ' Announce runs again for every instance because each test has a new socket on a port the
        ' hub does not know yet.
        Announce()
    End Sub

    ' ---------------------------------------------------------------------------------------------
    ' jobs

    <Fact>
    Public Sub HeartbeatGoesOutInTheFormSetAndRelayedMessagesAreRead()
        ' Reads the port of the xAP object about to be replaced before the restart, so the test
        ' can check afterwards that this port was released.
        Dim iOldPort As Integer = PortOf(GALVOLOR.RTData.oxAP)
        Try
            ' With XapV13 off, the heartbeat is expected with v=12. The Finally block sets XapV13
            ' back to 1 and restarts again, because this test does not use Keep.
            Ini("branelorXap.ini", "Homeseer Devices", "XapV13", "0")
            RestartXap()
            ' the receive port of the xAP object shut down is closed (a new socket can take it)
            Using oOld As New UdpClient(AddressFamily.InterNetwork)
                ' With ReuseAddress off, Bind throws if any socket still holds the old port, and
                ' that exception fails the test.
                oOld.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, False)
                oOld.Client.Bind(New IPEndPoint(IPAddress.Loopback, iOldPort))
            End Using
            ' Only a heartbeat from the program's source counts. Its port line must match the new
            ' object's port, which PortOf reads again.
            Dim sBeat As String = WaitFor(Function(m) m.StartsWith("xap-hbeat") AndAlso m.Contains("source=branelor.dalraTo." & sHost & vbLf))
            Assert.Contains("v=12" & vbLf, sBeat)
            Assert.Contains("uid=FF000800" & vbLf, sBeat)
            Assert.Contains("port=" & PortOf(GALVOLOR.RTData.oxAP) & vbLf, sBeat)

            ' The query text carries the current port, so the response cannot be confused with one
            ' from an earlier run. For example, port 40123 gives "Query=ping-40123" and expects
            ' "Response=ping-40123".
            Send("WDT.Echo", "", "Echo.Query", "Query=ping-" & PortOf(GALVOLOR.RTData.oxAP))
            Dim sEcho As String = WaitFor(Function(m) m.Contains("class=WDT.Echo") AndAlso m.Contains("Echo.Response"))
            Assert.Contains("Response=ping-" & PortOf(GALVOLOR.RTData.oxAP), sEcho)
        Finally
            Ini("branelorXap.ini", "Homeseer Devices", "XapV13", "1")
            RestartXap()
        End Try
    End Sub

    <Fact>
    Public Sub BscCommandRunsAZoneAndItsEventIsSent()
        UseXapZone()
        ' Posting the xAP settings with BSC_R1=1 is what gives rtoXapReportingDictionary the "R1"
        ' entry read on the next line.
        oProgram.Post("/xap", New Specialized.NameValueCollection From {{"clientinput", "yes"}, {"complete", "1"}, {"BSC_R1", "1"}})
        Dim oReport As GALVOLOR.xAPReport = GALVOLOR.RTData.rtoXapReportingDictionary("R1")
        ' The BSC device address is the program's source, then a colon, then name, serial number
        ' and function type joined by dots.
        Dim sDevice As String = "branelor.dalraTo." & sHost & ":" & oReport.name & "." & oReport.SerialNumber & "." & oReport.FunctionType

        Send("xAPBSC.cmd", sDevice, "output.state.1", "ID=*", "State=on")
        ' The class is compared in lower case, so the check does not depend on how the program
        ' spells the event class.
        Dim sEvent As String = WaitFor(Function(m) m.Contains("source=" & sDevice & vbLf) AndAlso m.ToLower.Contains("class=xapbsc.event"))
        Assert.Contains("State=ON", sEvent)
        ' Zone 0 is R1, as UseXapZone asserts, so the on command must both enable zone 0 manually
        ' and switch R1 on.
        Assert.True(GALVOLOR.RTData.rtbZoneManualEnable(0))
        Assert.True(GALVOLOR.GlobalData.hs.isOn("R1"))

        Send("xAPBSC.cmd", sDevice, "output.state.1", "ID=*", "State=off")
        WaitFor(Function(m) m.Contains("source=" & sDevice & vbLf) AndAlso m.Contains("State=OFF"))
        Assert.False(GALVOLOR.RTData.rtbZoneManualEnable(0))

        ' an event of the xAP "don't virtualize" device switches the device it stands for
        Ini("dalraTo.ini", "DONTS", "DontVirtualDevice", "test.dont." & sHost & ":switch")
        ' InitHW2(0) reloads the setup so the new DONTS entry is in force before the event is
        ' sent.
        GALVOLOR.Common.InitHW2(0)
        ' The device switched here is the program's house code followed by "86". WaitUntil polls
        ' because the event reaches the program through the hub on another path than this thread.
        Dim sDont As String = GALVOLOR.RTData.rtsHouseCode & "86"
        SendFrom("test.dont." & sHost & ":switch", "FF.7779:01", "xAPBSC.event", "input.state.1", "State=on")
        WaitUntil(Function() GALVOLOR.GlobalData.hs.isOn(sDont))
        Assert.True(GALVOLOR.GlobalData.hs.isOn(sDont))
    End Sub

    <Fact>
    Public Sub Rain8ValveCommandGoesOutOverXapAndItsEventComesBack()
        ' XAPBSC is set to an empty value here, so only the valve module's xAP driver
        ' (Rain8Driver=1) is involved.
        UseXapZone("")
        ' "V" & Asc("R") & "1" works out to "V821", because Asc("R") is 82. That is the
        ' clientinput the status page is given for valve R1.
        oProgram.Post("/status", New Specialized.NameValueCollection From {{"clientinput", "V" & Asc("R") & "1"}, {"clientvalue", "ON"}, {"complete", "1"}})
        ' The command goes to the module's wildcard subaddress ":>". Its body must put ID=0101
        ' directly before State=on.
        Dim sCommand As String = WaitFor(Function(m) m.Contains("target=test.rain8." & sHost & ":>" & vbLf))
        Assert.Contains("class=xapbsc.cmd", sCommand)
        Assert.Contains("ID=0101" & vbLf & "State=on", sCommand)
        ' Entry "01" marks a command still waiting for an answer. The module's event below must
        ' remove it.
        Assert.True(GALVOLOR.GlobalData.Rain8NetXapResponseDictionary.ContainsKey("01"))

        ' The valve.1 event from the module answers the command: the pending entry must go and R1
        ' must read on.
        SendFrom("test.rain8." & sHost & ":valve.1", "FF.7778:01", "xAPBSC.event", "output.state.1", "State=on")
        WaitUntil(Function() Not GALVOLOR.GlobalData.Rain8NetXapResponseDictionary.ContainsKey("01"))
        Assert.False(GALVOLOR.GlobalData.Rain8NetXapResponseDictionary.ContainsKey("01"))
        Assert.True(GALVOLOR.GlobalData.hs.isOn("R1"))

        oProgram.Post("/status", New Specialized.NameValueCollection From {{"clientinput", "V" & Asc("R") & "1"}, {"clientvalue", "OFF"}, {"complete", "1"}})
        ' The off command is awaited first, so its pending entry exists before the answering event
        ' is sent.
        WaitFor(Function(m) m.Contains("target=test.rain8." & sHost & ":>" & vbLf) AndAlso m.Contains("State=off"))
        ' an event with only the plain output.state section answers the command too
        SendFrom("test.rain8." & sHost & ":valve.1", "FF.7778:01", "xAPBSC.event", "output.state", "State=off")
        WaitUntil(Function() Not GALVOLOR.GlobalData.Rain8NetXapResponseDictionary.ContainsKey("01"))
        Assert.False(GALVOLOR.GlobalData.Rain8NetXapResponseDictionary.ContainsKey("01"))
        Assert.False(GALVOLOR.GlobalData.hs.isOn("R1"))
    End Sub

    <Fact>
    Public Sub WeatherReportBecomesTheTemperatureReading()
        ' Keep runs first, so Dispose restores both ini files and reinitialises after the weather
        ' settings change.
        Keep()
        Ini("dalraTo.ini", "Homeseer Devices", "XapWeather", "1")
        Ini("dalraTo.ini", "Homeseer Devices", "WeatherSensorSource0", "2")
        ' ASPIniSync rereads the settings just written, so they are in force before the report is
        ' sent.
        GALVOLOR.ASPInit.ASPIniSync()
        ' The expected reading follows the program's unit setting: 21.5 from TempC when
        ' rtbMetricTemp is set, otherwise 70.7 from TempF.
        Dim sExpected As String = If(GALVOLOR.RTData.rtbMetricTemp, "21.5", "70.7")

        Send("weather.report", "", "weather.report", "Station=KTEST", "TempF=70.7", "TempC=21.5")
        WaitUntil(Function() GALVOLOR.RTData.rtoTemperatureSensor.Current = sExpected)
        Assert.Equal(sExpected, GALVOLOR.RTData.rtoTemperatureSensor.Current)
        ' The station name from the report must appear in the device string of house code & "69".
        Assert.Contains("KTEST", GALVOLOR.GlobalData.hs.DeviceString(GALVOLOR.RTData.rtsHouseCode & "69"))

        ' a BSC sensor's fractional reading is logged in hundredths (the Professional edition logs)
        If GALVOLOR.RTData.rtiVersion <> 2 Then oProgram.Post("/interview", New Specialized.NameValueCollection From {{"Interview", "Version Configuration"}, {"Version", "2"}})
        ' Humidity source 1 set to 3, with HumidityDC naming a BSC device, makes the event below
        ' the humidity reading.
        Ini("dalraTo.ini", "Homeseer Devices", "WeatherSensorSource1", "3")
        Ini("dalraTo.ini", "Homeseer Devices", "HumidityDC", "test.sensor." & sHost & ":humidity")
        GALVOLOR.ASPInit.ASPIniSync()
        ' The reading travels in Text=47.5. The State=on line alone carries no number.
        SendFrom("test.sensor." & sHost & ":humidity", "FF.7780:01", "xAPBSC.event", "input.state.1", "State=on", "Text=47.5")
        WaitUntil(Function() GALVOLOR.RTData.rtoHumiditySensor.Current = "47.5")
        ' The newest Sensors row must hold humidity 47.5 in hundredths, that is 47.5 × 100 = 4750.
        Using cn As New Mono.Data.Sqlite.SqliteConnection("Data Source=" & GALVOLOR.GlobalData.gTemperatureDatabase)
            cn.Open()
            Using cmd As New Mono.Data.Sqlite.SqliteCommand("SELECT Humidity FROM Sensors ORDER BY ID DESC LIMIT 1", cn)
                Assert.Equal(4750, CInt(cmd.ExecuteScalar()))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub LogGoesOutOverXap()
        Keep()
        Ini("dalraTo.ini", "Homeseer Devices", "XapWritelog", "1")
        GALVOLOR.ASPInit.ASPIniSync()

        ' The log text carries the host name, so the matching message cannot come from another
        ' machine's run.
        GALVOLOR.Common.hsWritelog("dalraTo", "xap log line " & sHost)
        Dim sLog As String = WaitFor(Function(m) m.Contains("class=Homeseer.Event") AndAlso m.Contains("Data=xap log line " & sHost))
        ' The message must carry the Event.Log section and the first argument of hsWritelog as its
        ' Type.
        Assert.Contains("Event.Log" & vbLf, sLog)
        Assert.Contains("Type=dalraTo" & vbLf, sLog)
    End Sub

    <Fact>
    Public Sub PartnerRoleMessagesDecideWhichInstanceIsActive()
        Keep()
        ' BackupMode 1 with RedundancyTimeout 15. After the sync, gMaster must be true, so this
        ' instance starts as the active one.
        Ini("branelorXap.ini", "Homeseer Devices", "BackupMode", "1")
        Ini("branelorXap.ini", "Homeseer Devices", "RedundancyTimeout", "15")
        GALVOLOR.ASPInit.ASPIniSync()
        Assert.True(GALVOLOR.GlobalData.gMaster)
        Dim sPartner As String = "branelor.dalraTo.partner"

        ' a role monitor asks for the role this instance holds, and is answered
        SendFrom("branelor.MonitorRole." & sHost, "FF.7779:00", "Homeseer.Role", "Role.Query", "Role=Irrigation Active")
        ' The notification must come from this instance's own source, which shows it answers the
        ' role monitor's query.
        Assert.Contains("Role=Irrigation Active", WaitFor(Function(m) m.Contains("class=Homeseer.Role") AndAlso m.Contains("Role.Notification") AndAlso m.Contains("source=branelor.dalraTo." & sHost & vbLf)))

        ' the partner reports Active too: this instance goes to standby
        SendFrom(sPartner, "FF.0009:0000", "Homeseer.Role", "Role.Notification", "Role=Irrigation Active")
        ' The same Active notification is sent twice before the test waits for gMaster to turn
        ' false.
        SendFrom(sPartner, "FF.0009:0000", "Homeseer.Role", "Role.Notification", "Role=Irrigation Active")
        WaitUntil(Function() Not GALVOLOR.GlobalData.gMaster)
        Assert.False(GALVOLOR.GlobalData.gMaster)
        ' NotifyBackup is called five times directly. Then a Standby notification from this
        ' instance's source is awaited.
        For i As Integer = 1 To 5
            GALVOLOR.Sprinklers.NotifyBackup()
        Next
        Assert.Contains("Role=Irrigation Standby", WaitFor(Function(m) m.Contains("Role.Notification") AndAlso m.Contains("source=branelor.dalraTo." & sHost & vbLf) AndAlso m.Contains("Standby")))

        ' the partner goes silent for longer than RedundancyTimeout: this instance takes over
        GALVOLOR.GlobalData.gRoleTime = Now.AddMinutes(-20)
        ' gRoleTime set 20 minutes back lies beyond the 15 set as RedundancyTimeout. The private
        ' ManageRedundancy is invoked by reflection on oRealTimeClass, so its effect on gMaster
        ' can be checked at once, without waiting.
        GetType(GALVOLOR.RealTime).GetMethod("ManageRedundancy", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(GALVOLOR.RTData.oRealTimeClass, Nothing)
        Assert.True(GALVOLOR.GlobalData.gMaster)
    End Sub

    <Fact>
    Public Sub StartupSettingsStartTheHelperPrograms()
        Keep()
        ' With AWSStartup=1, StartupLaunch must start the AWSWeather helper. Its heartbeat,
        ' carrying a port line, crossing the hub within 10 s is the proof.
        Ini("branelorXap.ini", "Homeseer Devices", "AWSStartup", "1")
        Try
            GALVOLOR.ProcessLauncher.StartupLaunch()
            Dim sBeat As String = WaitFor(Function(m) m.StartsWith("xap-hbeat") AndAlso m.Contains("source=branelor.AWSWeather." & sHost & vbLf), 10)
            Assert.Contains("port=", sBeat)

            ' BackupMode 3 starts the role monitor
            Ini("branelorXap.ini", "Homeseer Devices", "BackupMode", "3")
            ' Here only ASPIniSync runs, not StartupLaunch, and it must start the role monitor.
            GALVOLOR.ASPInit.ASPIniSync()
            WaitFor(Function(m) m.StartsWith("xap-hbeat") AndAlso m.Contains("source=branelor.MonitorRole." & sHost & vbLf), 10)
        Finally
            ' Both helpers are killed in Finally even when an assert fails, so later tests and
            ' counts start with none of them running.
            StopHelpers("AWSWeather")
            StopHelpers("MonitorRole")
        End Try
    End Sub

    <Fact>
    Public Sub StartupStopsARunningRoleMonitor()
        ' A unique temp folder holds a copy of /bin/sleep named xapmcsMonitorRole, giving a
        ' running process with the monitor's file name.
        Dim sMonitor As String = Path.Combine(Path.GetTempPath(), "dalraTo-" & Guid.NewGuid().ToString("N"), "xapmcsMonitorRole")
        Directory.CreateDirectory(Path.GetDirectoryName(sMonitor))
        File.Copy("/bin/sleep", sMonitor)
        ' "sleep 30" would live 30 s. The test passes only if StartupLaunch ends it within 5 s.
        Dim oMonitor As Process = Process.Start(New ProcessStartInfo(sMonitor, "30") With {.UseShellExecute = False})
        Try
            GALVOLOR.ProcessLauncher.StartupLaunch()
            Assert.True(oMonitor.WaitForExit(5000))
        Finally
            ' The kill and the folder delete sit in Finally, so the sleeping copy never outlives a
            ' failed test.
            If Not oMonitor.HasExited Then oMonitor.Kill()
            Directory.Delete(Path.GetDirectoryName(sMonitor), True)
        End Try
    End Sub

    <Fact>
    Public Sub SettingsSavesLeaveOneRoleMonitorRunning()
        Keep()
        ' BackupMode 3 asks for a role monitor, which the settings save below must start.
        Ini("branelorXap.ini", "Homeseer Devices", "BackupMode", "3")
        Try
            ' The first save starts the monitor and the second must not add another. StopHelpers
            ' with bKill False only counts, and the count must be exactly 1.
            oProgram.Post("/xap", New Specialized.NameValueCollection From {{"clientinput", "yes"}, {"complete", "1"}})
            WaitFor(Function(m) m.StartsWith("xap-hbeat") AndAlso m.Contains("source=branelor.MonitorRole." & sHost & vbLf), 10)
            oProgram.Post("/xap", New Specialized.NameValueCollection From {{"clientinput", "yes"}, {"complete", "1"}})
            Assert.Equal(1, StopHelpers("MonitorRole", False))
            ' as the program's shutdown does
            GALVOLOR.ProcessLauncher.StopRoleMonitor()
            Dim dEnd As Date = Now.AddSeconds(5)
            While StopHelpers("MonitorRole", False) > 0 AndAlso Now < dEnd
                Threading.Thread.Sleep(100)
            End While
            Assert.Equal(0, StopHelpers("MonitorRole", False))
        Finally
            ' Kills any monitor still left, so a failed assert does not leave one running.
            StopHelpers("MonitorRole")
        End Try
    End Sub

    <Fact>
    Public Sub BscInfoForARelayCarriesNoText()
        UseXapZone()
        oProgram.Post("/xap", New Specialized.NameValueCollection From {{"clientinput", "yes"}, {"complete", "1"}, {"BSC_R1", "1"}})
        ' A query to the wildcard subaddress ":>" asks the program's BSC devices for info. The
        ' reply for R1 has a subaddress ending in "sprinklers____r1.relay".
        Send("xAPBSC.query", "branelor.dalraTo." & sHost & ":>", "request")
        Dim sInfo As String = WaitFor(Function(m) m.ToLower.Contains("class=xapbsc.info") AndAlso m.Contains("sprinklers____r1.relay" & vbLf))
        Assert.Contains("State=", sInfo)
        ' DisplayText= is removed first, so the check finds only a separate Text= line.
        Assert.DoesNotContain("Text=", sInfo.Replace("DisplayText=", ""))
    End Sub

    <Fact>
    Public Sub CommandFusionPanelLogsInRunsAZoneAndAnAreaAndGetsStatus()
        UseXapZone()
        ' Binding port 0 and stopping again yields a port the system just had free, which the
        ' panel listener is then set to use.
        Dim oFree As New TcpListener(IPAddress.Loopback, 0)
        oFree.Start()
        Dim iPort As Integer = CType(oFree.LocalEndpoint, IPEndPoint).Port
        oFree.Stop()
        Ini("dalraTo.ini", "Homeseer Devices", "CFPort", CStr(iPort))
        ' The password is stored as CryptVBS("secret", "Login"), while the panel sends the plain
        ' "secret".
        Ini("dalraTo.ini", "Homeseer Devices", "LoginPassword", GALVOLOR.Common.CryptVBS("secret", "Login"))
        GALVOLOR.ASPInit.ASPIniSync()

        ' The panel connects to gHostIP, the address GetIP returned during RestartXap.
        Using oPanel As New System.Net.Sockets.TcpClient(GALVOLOR.GlobalData.gHostIP, iPort)
            Dim oStream As NetworkStream = oPanel.GetStream()
            ' With a 200 ms read timeout, Read throws IOException when nothing arrives. PanelReads
            ' catches it and checks its deadline.
            oStream.ReadTimeout = 200
            ' a wrong password is not accepted: the screen asked for next comes without "p=ok"
            Panel(oStream, "p=wrong")
            ' After the wrong password, the "i=" request must still bring s35, but without p=ok.
            Panel(oStream, "i=")
            Assert.DoesNotContain("p=ok", PanelReads(oStream, "s35="))
            Panel(oStream, "p=secret")
            Assert.Contains("p=ok", PanelReads(oStream, "p=ok"))
            Panel(oStream, "i=")
            ' After a good login, the same "i=" request shows s35=Pause.
            Assert.Contains("s35=Pause", PanelReads(oStream, "s35="))

            ' zone view: the run/stop join runs the zone
            Panel(oStream, "d4=1")
            ' d4=1 opens the zone view, where join s28 is labelled for running zone R1.
            Assert.Contains("s28=Run Zone R1", PanelReads(oStream, "s28="))
            ' The panel's d28=1 must come back as an echo before the zone is checked as manually
            ' enabled.
            Panel(oStream, "d28=1")
            PanelReads(oStream, "d28=1")
            Assert.True(GALVOLOR.RTData.rtbZoneManualEnable(0))
            ' stopped elsewhere, it shows on the panel with the next 5 s refresh
            oProgram.Post("/status", New Specialized.NameValueCollection From {{"clientinput", "V" & Asc("R") & "1"}, {"clientvalue", "OFF"}, {"complete", "1"}})
            ' Seven seconds covers one full 5 s refresh after the zone is stopped through the
            ' status page.
            PanelReads(oStream, "d28=0", 7)
            ' area view: the same join runs the area
            Panel(oStream, "d5=1")
            ' d5=1 switches to the area view, where the same join is labelled for area 1.
            Assert.Contains("s28=Run Area 1", PanelReads(oStream, "s28="))
            Panel(oStream, "d28=1")
            ' WaitUntil is used because no panel read confirms the area start.
            WaitUntil(Function() GALVOLOR.RTData.rtbZoneManualEnable(0))
            Assert.True(GALVOLOR.RTData.rtbZoneManualEnable(0))
            ' R1 is stopped again before the panel closes, so the zone does not stay running after
            ' this test.
            oProgram.Post("/status", New Specialized.NameValueCollection From {{"clientinput", "V" & Asc("R") & "1"}, {"clientvalue", "OFF"}, {"complete", "1"}})
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The ini files are restored only if Keep ran. The socket is closed in every case.
        If asSaved IsNot Nothing Then RestoreIni()
        oXap.Close()
    End Sub

    ' ---------------------------------------------------------------------------------------------
    ' helpers: the test's own xAP application, ini settings, the program's xAP restart

    ''' <summary>The program's own xAP (re)start: its steps 13-15 after a page's RestoreConfig reset.</summary>
    Private Shared Sub RestartXap()
        ' The old object is shut down before InitXap, so its socket and port are released. The
        ' heartbeat test binds that port to check this.
        If GALVOLOR.RTData.oxAP IsNot Nothing Then
            GALVOLOR.RTData.oxAP.ShutdownXAP()
            GALVOLOR.RTData.oxAP = Nothing
        End If
        ' Both flags are cleared, and the steps then run in the program's own start order:
        ' InitXap, GetIP, xAPStartup.
        GALVOLOR.GlobalData.gXAPReady = False
        GALVOLOR.GlobalData.gXapAttempted = False
        GALVOLOR.XapAppModule.InitXap()
        GALVOLOR.GlobalData.gHostIP = GALVOLOR.Common.GetIP()
        GALVOLOR.Sprinklers.xAPStartup()
    End Sub

    Private Shared Function PortOf(ByVal oXap As GALVOLOR.xAP3) As Integer
        ' iUDPPort is a private field of xAP3, so it is read by reflection. If the field is
        ' renamed, GetField returns Nothing and this line throws.
        Return CInt(GetType(GALVOLOR.xAP3).GetField("iUDPPort", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(oXap))
    End Function

    Private Shared Sub Ini(ByVal sFile As String, ByVal sSection As String, ByVal sKey As String, ByVal sValue As String)
        ' FlushIniCache follows every write, so the program's next read sees the new value.
        GALVOLOR.GlobalData.hs.SaveIniSetting(sSection, sKey, sValue, sFile)
        GALVOLOR.GlobalData.hs.FlushIniCache()
    End Sub

    ''' <summary>Announces this test's port to the hub, and waits until the hub relays it back.</summary>
    Private Sub Announce()
        ' The heartbeat advertises oXap's local port, and this is how the hub learns where to
        ' relay.
        Dim iPort As Integer = CType(oXap.Client.LocalEndPoint, IPEndPoint).Port
        Dim sBeat As String = "xap-hbeat" & vbLf & "{" & vbLf & "v=12" & vbLf & "hop=1" & vbLf & "uid=FF.7777:00" & vbLf &
            "class=xap-hbeat.alive" & vbLf & "source=test.xap." & sHost & vbLf & "interval=60" & vbLf & "port=" & iPort & vbLf & "}" & vbLf
        ' Up to 25 tries with 0.2 s each, about 5 s in all. The first exact echo of this heartbeat
        ' ends the loop.
        For i As Integer = 1 To 25
            SendRaw(sBeat)
            If WaitFor(Function(m) m = sBeat, 0.2, False) IsNot Nothing Then Exit Sub
        Next
        Throw New Exception("no xAP hub relays on 127.0.0.1:3639")
    End Sub

    Private Shared Sub Panel(ByVal oStream As NetworkStream, ByVal sMessage As String)
        ' Each panel message is closed with ChrW(3). PanelReads splits on the same character.
        Dim abData() As Byte = Encoding.ASCII.GetBytes(sMessage & ChrW(3))
        oStream.Write(abData, 0, abData.Length)
    End Sub

    ''' <summary>Reads what the panel gets until sWanted has come (or fails on time-out).</summary>
    Private Shared Function PanelReads(ByVal oStream As NetworkStream, ByVal sWanted As String, Optional ByVal dSeconds As Double = 5) As String
        Dim sRead As String = ""
        Dim abData(4095) As Byte
        Dim dEnd As Date = Now.AddSeconds(dSeconds)
        Do While Now < dEnd
            Try
                sRead &= Encoding.ASCII.GetString(abData, 0, oStream.Read(abData, 0, abData.Length))
                ' ChrW(3) is put in front, so sWanted matches only at the start of a message. For
                ' example, "d28=1" matches "s28=Run|d28=1" (with | standing for ChrW(3)) but not
                ' text that merely contains it, such as "xd28=1".
                If (ChrW(3) & sRead).Contains(ChrW(3) & sWanted) Then Return sRead.Replace(ChrW(3), vbLf)
            Catch ex As IOException
            End Try
        Loop
        ' On timeout, the failure lists everything read, with separators shown as "|".
        Assert.Fail("the panel did not get " & sWanted & ": " & sRead.Replace(ChrW(3), "|"))
        Return sRead
    End Function

    Private Sub SendRaw(ByVal sMessage As String)
        Dim abData() As Byte = Encoding.ASCII.GetBytes(sMessage)
        oXap.Send(abData, abData.Length, oHub)
    End Sub

    ''' <summary>Sends an xAP message from this test's application (source test.xap.host).</summary>
    Private Sub Send(ByVal sClass As String, ByVal sTarget As String, ByVal sSection As String, ByVal ParamArray asItems() As String)
        ' Uses a fixed uid, v=12, and the test's own source. A message sent with Send is from the
        ' test application itself.
        Dim sMessage As String = "xap-header" & vbLf & "{" & vbLf & "v=12" & vbLf & "hop=1" & vbLf & "uid=FF.7777:00" & vbLf &
            "class=" & sClass & vbLf & "source=test.xap." & sHost & vbLf
        ' An empty target leaves out the target line, so the message goes out with no target.
        If sTarget <> "" Then sMessage &= "target=" & sTarget & vbLf
        ' The body section lists the items one per line between braces.
        sMessage &= "}" & vbLf & sSection & vbLf & "{" & vbLf & String.Join(vbLf, asItems) & vbLf & "}" & vbLf
        SendRaw(sMessage)
    End Sub

    ''' <summary>Sends an xAP message as another application (source, uid as given).</summary>
    Private Sub SendFrom(ByVal sSource As String, ByVal sUID As String, ByVal sClass As String, ByVal sSection As String, ByVal ParamArray asItems() As String)
        ' Uses a v=13 header with the source and uid given by the caller, so the test can pose as
        ' a partner, module or sensor.
        SendRaw("xap-header" & vbLf & "{" & vbLf & "v=13" & vbLf & "hop=1" & vbLf & "uid=" & sUID & vbLf & "class=" & sClass & vbLf &
                "source=" & sSource & vbLf & "}" & vbLf & sSection & vbLf & "{" & vbLf & String.Join(vbLf, asItems) & vbLf & "}" & vbLf)
    End Sub

    ''' <summary>Waits up to 5 s for bDone.</summary>
    Private Shared Sub WaitUntil(ByVal bDone As Func(Of Boolean))
        ' Returns quietly after 5 s. Callers assert the condition afterwards, so a timeout still
        ' fails there.
        Dim dEnd As Date = Now.AddSeconds(5)
        Do While Not bDone() AndAlso Now < dEnd
            Threading.Thread.Sleep(50)
        Loop
    End Sub

    ''' <summary>The first message relayed to this test that fits, or Nothing (or a failure) on time-out.</summary>
    Private Function WaitFor(ByVal fits As Func(Of String, Boolean), Optional ByVal dSeconds As Double = 5, Optional ByVal bMust As Boolean = True) As String
        Dim dEnd As Date = Now.AddSeconds(dSeconds)
        Dim sSeen As String = ""
        Do While Now < dEnd
            Try
                Dim oFrom As New IPEndPoint(IPAddress.Any, 0)
                ' Receive throws SocketException after the 200 ms timeout. The empty Catch turns
                ' that into another pass of the loop until the deadline.
                Dim sMessage As String = Encoding.ASCII.GetString(oXap.Receive(oFrom))
                If fits(sMessage) Then Return sMessage
                ' Messages that do not fit are kept only for the failure text.
                sSeen &= " | " & sMessage.Replace(vbLf, " ")
            Catch ex As SocketException
            End Try
        Loop
        ' When bMust is False, the function returns Nothing on timeout. Announce and the
        ' constructor rely on this.
        If bMust Then Assert.Fail("no such xAP message crossed the hub: " & sDataPath & sSeen)
        Return Nothing
    End Function

    ''' <summary>
    ''' A zone for the xAP tests: Rain8Net module 1 driven over xAP (Rain8Driver=1) at
    ''' test.rain8.host, valve 1 (R1) as zone 0 of area 1; XAPBSC as given. The ini is put back after.
    ''' </summary>
    Private Sub UseXapZone(Optional ByVal sXapBsc As String = "1")
        ' Keep runs before any write, so Dispose can restore the ini files as they were before
        ' this test.
        Keep()
        Ini("dalraTo.ini", "Homeseer Devices", "XAPBSC", sXapBsc)
        Ini("dalraTo.ini", "RAIN8SETUP", "Rain8NetMasterModules", "1")
        Ini("dalraTo.ini", "RAIN8SETUP", "Rain8Driver", "1")
        Ini("dalraTo.ini", "RAIN8SETUP", "Rain8XapAddress", "test.rain8." & sHost)
        ' Valves 1 and 2 of module 1 are named R1 and R2. Zone 0 uses NET:1:1, which is R1.
        Ini("dalraTo.ini", "Rain8Units", "NET:1:1", "R1,60,false")
        Ini("dalraTo.ini", "Rain8Units", "NET:1:2", "R2,60,false")
        Ini("dalraTo.ini", "WIRING", "Valve0_0", "R1")
        Ini("dalraTo.ini", "WIRING", "WireName0_0", "Front Lawn")
        Ini("dalraTo.ini", "ZONES", "MaxZones0", "1")
        Ini("dalraTo.ini", "ZONES", "Valve0_0", "NET:1:1")
        Ini("dalraTo.ini", "ZONES", "AutoMins0_0", "10")
        Ini("dalraTo.ini", "ZONES", "ManualMins0_0", "5")
        Ini("dalraTo.ini", "AREA", "AreaName0", "Front")
        ' InitHW2 applies the new wiring, after which zone 0 must map to device R1.
        GALVOLOR.Common.InitHW2(0)
        Assert.Equal("R1", GALVOLOR.RTData.rtsZoneDeviceCode(0))
    End Sub

    ''' <summary>Keeps a copy of both ini files; Dispose puts them back and initialises again.</summary>
    Private Sub Keep()
        ' Only the first call copies the files, so later calls do not replace the snapshot with
        ' files the test already changed.
        If asSaved IsNot Nothing Then Exit Sub
        ' FlushIniCache runs before the copy, as it does after every write in Ini.
        GALVOLOR.GlobalData.hs.FlushIniCache()
        asSaved = {Path.GetTempFileName(), Path.GetTempFileName()}
        File.Copy(Path.Combine(oProgram.DataPath, "Config", "dalraTo.ini"), asSaved(0), True)
        File.Copy(Path.Combine(oProgram.DataPath, "Config", "branelorXap.ini"), asSaved(1), True)
    End Sub

    Private Sub RestoreIni()
        ' After both files are replaced, the cache is flushed and InitHW2 runs again, so the
        ' program's state follows the restored settings. The temp copies are deleted afterwards.
        GALVOLOR.GlobalData.hs.ReplaceIniFile("dalraTo.ini", asSaved(0))
        GALVOLOR.GlobalData.hs.ReplaceIniFile("branelorXap.ini", asSaved(1))
        GALVOLOR.GlobalData.hs.FlushIniCache()
        GALVOLOR.Common.InitHW2(0)
        File.Delete(asSaved(0))
        File.Delete(asSaved(1))
    End Sub

    ''' <summary>After this class's tests, ends the helper programs (the hub among them) they started.</summary>
    Public Class HelperCleanup
        Implements IDisposable
        Public Sub Dispose() Implements IDisposable.Dispose
            ' StopHelpers("") matches every xapmcs helper started from this run's data folder, the
            ' hub included.
            If sDataPath IsNot Nothing Then StopHelpers("")
        End Sub
    End Class

    ''' <summary>Ends (or only counts) the helper programs the program started from this run's data folder (by id).</summary>
    Private Shared Function StopHelpers(ByVal sName As String, Optional ByVal bKill As Boolean = True) As Integer
        ' The count builds up in the function's own name, which is its return value.
        StopHelpers = 0
        ' Processes are found by scanning /proc, where each numeric folder is a process id.
        For Each sProc As String In Directory.GetDirectories("/proc")
            Dim iPid As Integer
            If Not Integer.TryParse(Path.GetFileName(sProc), iPid) Then Continue For
            Try
                ' The arguments in cmdline are separated by NUL, which is replaced by spaces so
                ' the whole command line can be searched as one string.
                Dim sCmd As String = File.ReadAllText(Path.Combine(sProc, "cmdline")).Replace(ChrW(0), " ")
                ' Both the helper path and sDataPath must appear, so the temp sleep copy and
                ' helpers of other runs do not match.
                If sCmd.Contains(Path.Combine("Bin", "dalraTo", "xapmcs" & sName)) AndAlso sCmd.Contains(sDataPath) Then
                    StopHelpers += 1
                    ' If a process ends between listing and reading, the read throws and the empty
                    ' Catch skips that process.
                    If bKill Then Process.GetProcessById(iPid).Kill()
                End If
            Catch
            End Try
        Next
    End Function
End Class
