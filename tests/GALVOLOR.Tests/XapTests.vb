Imports System.Net
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' Issue 9: the xAP network (through the xapmcsHub stand-in on 127.0.0.1:3639) and the CommandFusion
''' panel. Each test is an xAP application of its own on the hub; the program's xAP side is brought
''' up as its start does (StartupLaunch, InitXap, GetIP, xAPStartup) with BroadcastAddress=127.0.0.1.
''' </summary>
<Collection("Program")>
Public Class XapTests
    Implements IDisposable, IClassFixture(Of XapTests.HelperCleanup)

    Private Shared ReadOnly sHost As String = Dns.GetHostName()
    Private Shared sDataPath As String
    Private ReadOnly oProgram As ProgramFixture
    Private ReadOnly oXap As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
    Private ReadOnly oHub As New IPEndPoint(IPAddress.Loopback, 3639)
    Private sSavedIni As String = Nothing

    Public Sub New(ByVal fixture As ProgramFixture, ByVal cleanup As HelperCleanup)
        oProgram = fixture
        oProgram.StartTrial()
        oXap.Client.ReceiveTimeout = 200
        SyncLock GetType(XapTests)
            If GALVOLOR.RTData.oxAP Is Nothing OrElse GALVOLOR.GlobalData.gBroadcastAddress <> "127.0.0.1" Then
                Ini("branelorXap.ini", "Interface", "BroadcastAddress", "127.0.0.1")
                Ini("branelorXap.ini", "Homeseer Devices", "xAPStartHub", "1")
                Ini("dalraTo.ini", "Homeseer Devices", "XAPBSC", "1")
                sDataPath = oProgram.DataPath
                GALVOLOR.ProcessLauncher.StartupLaunch()
                Announce()
                RestartXap()
            End If
        End SyncLock
        Announce()
    End Sub

    ' ---------------------------------------------------------------------------------------------
    ' jobs

    <Fact>
    Public Sub HeartbeatGoesOutInTheFormSetAndRelayedMessagesAreRead()
        Try
            Ini("branelorXap.ini", "Homeseer Devices", "XapV13", "0")
            RestartXap()
            Dim sBeat As String = WaitFor(Function(m) m.StartsWith("xap-hbeat") AndAlso m.Contains("source=branelor.dalraTo." & sHost & vbLf))
            Assert.Contains("v=12" & vbLf, sBeat)
            Assert.Contains("uid=FF000800" & vbLf, sBeat)
            Assert.Contains("port=" & PortOf(GALVOLOR.RTData.oxAP) & vbLf, sBeat)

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
        oProgram.Post("/xap", New Specialized.NameValueCollection From {{"clientinput", "yes"}, {"complete", "1"}, {"BSC_R1", "1"}})
        Dim oReport As GALVOLOR.xAPReport = GALVOLOR.RTData.rtoXapReportingDictionary("R1")
        Dim sDevice As String = "branelor.dalraTo." & sHost & ":" & oReport.name & "." & oReport.SerialNumber & "." & oReport.FunctionType

        Send("xAPBSC.cmd", sDevice, "output.state.1", "ID=*", "State=on")
        Dim sEvent As String = WaitFor(Function(m) m.Contains("source=" & sDevice & vbLf) AndAlso m.ToLower.Contains("class=xapbsc.event"))
        Assert.Contains("State=ON", sEvent)
        Assert.True(GALVOLOR.RTData.rtbZoneManualEnable(0))
        Assert.True(GALVOLOR.GlobalData.hs.isOn("R1"))

        Send("xAPBSC.cmd", sDevice, "output.state.1", "ID=*", "State=off")
        WaitFor(Function(m) m.Contains("source=" & sDevice & vbLf) AndAlso m.Contains("State=OFF"))
        Assert.False(GALVOLOR.RTData.rtbZoneManualEnable(0))
    End Sub

    <Fact>
    Public Sub Rain8ValveCommandGoesOutOverXapAndItsEventComesBack()
        UseXapZone("")
        oProgram.Post("/status", New Specialized.NameValueCollection From {{"clientinput", "V" & Asc("R") & "1"}, {"clientvalue", "ON"}, {"complete", "1"}})
        Dim sCommand As String = WaitFor(Function(m) m.Contains("target=test.rain8." & sHost & ":>" & vbLf))
        Assert.Contains("class=xapbsc.cmd", sCommand)
        Assert.Contains("ID=0101" & vbLf & "State=on", sCommand)
        Assert.True(GALVOLOR.GlobalData.Rain8NetXapResponseDictionary.ContainsKey("01"))

        SendFrom("test.rain8." & sHost & ":valve.1", "FF.7778:01", "xAPBSC.event", "output.state.1", "State=on")
        Dim dEnd As Date = Now.AddSeconds(5)
        Do While GALVOLOR.GlobalData.Rain8NetXapResponseDictionary.ContainsKey("01") AndAlso Now < dEnd
            Threading.Thread.Sleep(50)
        Loop
        Assert.False(GALVOLOR.GlobalData.Rain8NetXapResponseDictionary.ContainsKey("01"))
        Assert.True(GALVOLOR.GlobalData.hs.isOn("R1"))

        oProgram.Post("/status", New Specialized.NameValueCollection From {{"clientinput", "V" & Asc("R") & "1"}, {"clientvalue", "OFF"}, {"complete", "1"}})
        WaitFor(Function(m) m.Contains("target=test.rain8." & sHost & ":>" & vbLf) AndAlso m.Contains("State=off"))
        SendFrom("test.rain8." & sHost & ":valve.1", "FF.7778:01", "xAPBSC.event", "output.state.1", "State=off")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If sSavedIni IsNot Nothing Then RestoreIni()
        oXap.Close()
    End Sub

    ' ---------------------------------------------------------------------------------------------
    ' helpers: the test's own xAP application, ini settings, the program's xAP restart

    ''' <summary>The program's own xAP (re)start: its steps 13-15 after a page's RestoreConfig reset.</summary>
    Private Shared Sub RestartXap()
        If GALVOLOR.RTData.oxAP IsNot Nothing Then
            GALVOLOR.RTData.oxAP.ShutdownXAP()
            GALVOLOR.RTData.oxAP = Nothing
        End If
        GALVOLOR.GlobalData.gXAPReady = False
        GALVOLOR.GlobalData.gXapAttempted = False
        GALVOLOR.XapAppModule.InitXap()
        GALVOLOR.GlobalData.gHostIP = GALVOLOR.Common.GetIP()
        GALVOLOR.Sprinklers.xAPStartup()
    End Sub

    Private Shared Function PortOf(ByVal oXap As GALVOLOR.xAP3) As Integer
        Return CInt(GetType(GALVOLOR.xAP3).GetField("iUDPPort", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(oXap))
    End Function

    Private Shared Sub Ini(ByVal sFile As String, ByVal sSection As String, ByVal sKey As String, ByVal sValue As String)
        GALVOLOR.GlobalData.hs.SaveIniSetting(sSection, sKey, sValue, sFile)
        GALVOLOR.GlobalData.hs.FlushIniCache()
    End Sub

    ''' <summary>Announces this test's port to the hub, and waits until the hub relays it back.</summary>
    Private Sub Announce()
        Dim iPort As Integer = CType(oXap.Client.LocalEndPoint, IPEndPoint).Port
        Dim sBeat As String = "xap-hbeat" & vbLf & "{" & vbLf & "v=12" & vbLf & "hop=1" & vbLf & "uid=FF.7777:00" & vbLf &
            "class=xap-hbeat.alive" & vbLf & "source=test.xap." & sHost & vbLf & "interval=60" & vbLf & "port=" & iPort & vbLf & "}" & vbLf
        For i As Integer = 1 To 25
            SendRaw(sBeat)
            If WaitFor(Function(m) m = sBeat, 0.2, False) IsNot Nothing Then Exit Sub
        Next
        Throw New Exception("no xAP hub relays on 127.0.0.1:3639")
    End Sub

    Private Sub SendRaw(ByVal sMessage As String)
        Dim abData() As Byte = Encoding.ASCII.GetBytes(sMessage)
        oXap.Send(abData, abData.Length, oHub)
    End Sub

    ''' <summary>Sends an xAP message from this test's application (source test.xap.host).</summary>
    Private Sub Send(ByVal sClass As String, ByVal sTarget As String, ByVal sSection As String, ByVal ParamArray asItems() As String)
        Dim sMessage As String = "xap-header" & vbLf & "{" & vbLf & "v=12" & vbLf & "hop=1" & vbLf & "uid=FF.7777:00" & vbLf &
            "class=" & sClass & vbLf & "source=test.xap." & sHost & vbLf
        If sTarget <> "" Then sMessage &= "target=" & sTarget & vbLf
        sMessage &= "}" & vbLf & sSection & vbLf & "{" & vbLf & String.Join(vbLf, asItems) & vbLf & "}" & vbLf
        SendRaw(sMessage)
    End Sub

    ''' <summary>Sends an xAP message as another application (source, uid as given).</summary>
    Private Sub SendFrom(ByVal sSource As String, ByVal sUID As String, ByVal sClass As String, ByVal sSection As String, ByVal ParamArray asItems() As String)
        SendRaw("xap-header" & vbLf & "{" & vbLf & "v=13" & vbLf & "hop=1" & vbLf & "uid=" & sUID & vbLf & "class=" & sClass & vbLf &
                "source=" & sSource & vbLf & "}" & vbLf & sSection & vbLf & "{" & vbLf & String.Join(vbLf, asItems) & vbLf & "}" & vbLf)
    End Sub

    ''' <summary>The first message relayed to this test that fits, or Nothing (or a failure) on time-out.</summary>
    Private Function WaitFor(ByVal fits As Func(Of String, Boolean), Optional ByVal dSeconds As Double = 5, Optional ByVal bMust As Boolean = True) As String
        Dim dEnd As Date = Now.AddSeconds(dSeconds)
        Dim sSeen As String = ""
        Do While Now < dEnd
            Try
                Dim oFrom As New IPEndPoint(IPAddress.Any, 0)
                Dim sMessage As String = Encoding.ASCII.GetString(oXap.Receive(oFrom))
                If fits(sMessage) Then Return sMessage
                sSeen &= " | " & sMessage.Replace(vbLf, " ")
            Catch ex As SocketException
            End Try
        Loop
        If bMust Then Assert.Fail("no such xAP message crossed the hub: " & sDataPath & sSeen)
        Return Nothing
    End Function

    ''' <summary>
    ''' A zone for the xAP tests: Rain8Net module 1 driven over xAP (Rain8Driver=1) at
    ''' test.rain8.host, valve 1 (R1) as zone 0 of area 1; XAPBSC as given. The ini is put back after.
    ''' </summary>
    Private Sub UseXapZone(Optional ByVal sXapBsc As String = "1")
        GALVOLOR.GlobalData.hs.FlushIniCache()
        sSavedIni = Path.GetTempFileName()
        File.Copy(Path.Combine(oProgram.DataPath, "Config", "dalraTo.ini"), sSavedIni, True)
        Ini("dalraTo.ini", "Homeseer Devices", "XAPBSC", sXapBsc)
        Ini("dalraTo.ini", "RAIN8SETUP", "Rain8NetMasterModules", "1")
        Ini("dalraTo.ini", "RAIN8SETUP", "Rain8Driver", "1")
        Ini("dalraTo.ini", "RAIN8SETUP", "Rain8XapAddress", "test.rain8." & sHost)
        Ini("dalraTo.ini", "Rain8Units", "NET:1:1", "R1,60,false")
        Ini("dalraTo.ini", "Rain8Units", "NET:1:2", "R2,60,false")
        Ini("dalraTo.ini", "WIRING", "Valve0_0", "R1")
        Ini("dalraTo.ini", "WIRING", "WireName0_0", "Front Lawn")
        Ini("dalraTo.ini", "ZONES", "MaxZones0", "1")
        Ini("dalraTo.ini", "ZONES", "Valve0_0", "NET:1:1")
        Ini("dalraTo.ini", "ZONES", "AutoMins0_0", "10")
        Ini("dalraTo.ini", "ZONES", "ManualMins0_0", "5")
        Ini("dalraTo.ini", "AREA", "AreaName0", "Front")
        GALVOLOR.Common.InitHW2(0)
        Assert.Equal("R1", GALVOLOR.RTData.rtsZoneDeviceCode(0))
    End Sub

    Private Sub RestoreIni()
        GALVOLOR.GlobalData.hs.ReplaceIniFile("dalraTo.ini", sSavedIni)
        GALVOLOR.GlobalData.hs.FlushIniCache()
        GALVOLOR.Common.InitHW2(0)
        File.Delete(sSavedIni)
    End Sub

    ''' <summary>After this class's tests, ends the helper programs (the hub among them) they started.</summary>
    Public Class HelperCleanup
        Implements IDisposable
        Public Sub Dispose() Implements IDisposable.Dispose
            If sDataPath IsNot Nothing Then StopHelpers("")
        End Sub
    End Class

    ''' <summary>Ends the helper programs the program started from this run's data folder (by id).</summary>
    Private Shared Sub StopHelpers(ByVal sName As String)
        For Each sProc As String In Directory.GetDirectories("/proc")
            Dim iPid As Integer
            If Not Integer.TryParse(Path.GetFileName(sProc), iPid) Then Continue For
            Try
                Dim sCmd As String = File.ReadAllText(Path.Combine(sProc, "cmdline")).Replace(ChrW(0), " ")
                If sCmd.Contains(Path.Combine("Bin", "dalraTo", "xapmcs" & sName)) AndAlso sCmd.Contains(sDataPath) Then
                    Process.GetProcessById(iPid).Kill()
                End If
            Catch
            End Try
        Next
    End Sub
End Class
