Imports System.Threading
Imports Mono.Data.Sqlite

''' <summary>
''' The watering engine runs valves on the Rain8Net, EtherRain and UPB modules. Each test
''' starts the module stand-ins it needs, loads a configuration the way the program switches
''' settings (HSPI.LoadSettings: Config/Alternate/&lt;name&gt;.ini, Professional version) and
''' drives the engine's own entry points; afterwards the fixture's settings are loaded back.
''' </summary>
<Collection("Program")>
Public Class WateringEngineTests
    Implements IDisposable

    Private ReadOnly oProgram As ProgramFixture
    Private ReadOnly sOriginal As String
    Private ReadOnly iOriginalVersion As Short
    Private ReadOnly oStandIns As New List(Of IDisposable)
    Private iLogStart As Integer

    Public Sub New(ByVal fixture As ProgramFixture)
        oProgram = fixture
        oProgram.StartTrial()
        sOriginal = oProgram.Ini("dalraTo.ini")
        iOriginalVersion = GALVOLOR.RTData.rtiVersion
    End Sub

    <Fact>
    Public Sub ScheduleWatersZoneAfterZoneOnRain8Net()
        Dim oModule As Global.Rain8Net.Rain8NetModule = StartRain8Net()
        ' 50 % this month of 0:08 gives each zone 4 seconds
        LoadRain8Net(oModule, ScheduleSettings("0:08"), New List(Of String()) From {Setting("AREA", "MonthlyPercentage" & (Now.Month - 1) & "_0", "50")})
        Engine.PeriodicSprinkler()

        WaitFor(Function() oModule.ValveOn(1, 1))
        Dim dOn As DateTime = Now
        Dim sTray As String = oProgram.GetPage("/tray?Acknowledge=False")
        Assert.Contains("Status=on", sTray)
        Assert.Contains("Zone=R1", sTray)
        Assert.Equal("R1", oProgram.Plugin.CurrentSprinklerZone(0))
        Assert.Equal("R2", oProgram.Plugin.NextSprinklerZone(0))
        WaitFor(Function() oModule.ValveOn(1, 2))
        Dim nSeconds As Double = (Now - dOn).TotalSeconds
        Assert.InRange(nSeconds, 3.0, 8.0)
        WaitFor(Function() oModule.Frames().Contains("40 01 42"))
        Assert.Equal({"40 01 31", "40 01 41", "40 01 32", "40 01 42"}, oModule.Frames().FindAll(Function(s) s <> "40 01 F0").ToArray())
        Assert.Equal({"R1=ON", "R1=OFF", "R2=ON", "R2=OFF"}, LogRows())
    End Sub

    <Fact>
    Public Sub DayOfWeekRestrictionStopsTheRunWithANotice()
        Dim oModule As Global.Rain8Net.Rain8NetModule = StartRain8Net()
        LoadRain8Net(oModule, ScheduleSettings("1:00"), New List(Of String()) From {Setting("Homeseer Devices", "LogRestrictions", "1")})
        Engine.PeriodicSprinkler()
        WaitFor(Function() oModule.ValveOn(1, 1))

        ' Today becomes a no-watering day, as the Site setup page saves it.
        GALVOLOR.GlobalData.hs.SaveIniSetting("DONTS", "DontDayOfWeek" & (Weekday(Now) - 1), "on", "dalraTo.ini")
        GALVOLOR.ASPInit.ASPIniSync()
        Engine.PeriodicSprinkler()
        WaitFor(Function() Not oModule.ValveOn(1, 1))
        Engine.PeriodicSprinkler()

        Assert.False(oModule.ValveOn(1, 2))
        Assert.True(GALVOLOR.GlobalData.hs.isOn(GALVOLOR.RTData.rtsHouseCode & "2"))
        Assert.NotEqual("", Notices("Sprinklers now inhibited due to: Inhibit Day of Week"))
    End Sub

    <Fact>
    Public Sub ManualRunStopsAfterItsTimeAndEmergencyShutdownStopsAll()
        Dim oModule As Global.Rain8Net.Rain8NetModule = StartRain8Net()
        LoadRain8Net(oModule, ScheduleSettings("0:08"), New List(Of String()) From {
            Setting("AREA", "startTime10", Now.AddHours(2).ToString("HH:mm"))})

        oProgram.Plugin.SetManualControl("R1", "0:05")
        Engine.PeriodicSprinkler()
        WaitFor(Function() oModule.ValveOn(1, 1))
        Thread.Sleep(1000)
        Engine.PeriodicSprinkler()
        Assert.True(oModule.ValveOn(1, 1))
        Thread.Sleep(4500)
        Engine.PeriodicSprinkler()
        WaitFor(Function() Not oModule.ValveOn(1, 1))
        Assert.False(oModule.ValveOn(1, 2))

        oProgram.Plugin.SetManualControl("R2", "5:00")
        Engine.PeriodicSprinkler()
        WaitFor(Function() oModule.ValveOn(1, 2))
        GALVOLOR.Sprinklers.EmergencyShutdown()
        WaitFor(Function() Not oModule.ValveOn(1, 2))
        Assert.Contains("R2=OFF", LogRows())

        ' The Stop control ends manual control (the override device goes off); Resume lets the
        ' program run again.
        Engine.StopNow()
        Assert.False(GALVOLOR.Rain8Module.Override())
        GALVOLOR.StatusASP.ResumeNow()
    End Sub

    <Fact>
    Public Sub PumpAndFertigationFollowTheZones()
        Dim oModule As Global.Rain8Net.Rain8NetModule = StartRain8Net()
        LoadRain8Net(oModule, ScheduleSettings("0:03"), New List(Of String()) From {
            Setting("AREA", "PumpName0", "R8"), Setting("AREA", "FertName0", "R7")})
        Engine.PeriodicSprinkler()

        WaitFor(Function() oModule.ValveOn(1, 1) And oModule.ValveOn(1, 8) And oModule.ValveOn(1, 7))
        WaitFor(Function() oModule.Frames().Contains("40 01 42"))
        Engine.PeriodicSprinkler()
        WaitFor(Function() Not oModule.ValveOn(1, 8) And Not oModule.ValveOn(1, 7))
        Dim oFrames As List(Of String) = oModule.Frames()
        Assert.True(oFrames.IndexOf("40 01 38") < oFrames.IndexOf("40 01 42"), "pump on while the zones run")
        Assert.True(oFrames.LastIndexOf("40 01 48") > oFrames.IndexOf("40 01 42"), "pump off after the last zone")
    End Sub

    <Fact>
    Public Sub Rain8NetFinderRetriesSilentAddressesAndAddsTheModulesThatAnswer()
        Dim oModule As Global.Rain8Net.Rain8NetModule = StartRain8Net({1, 2})
        LoadRain8Net(oModule, ScheduleSettings("0:08"), New List(Of String()) From {
            Setting("AREA", "startTime10", Now.AddHours(2).ToString("HH:mm"))})

        GALVOLOR.RTData.oRain8Class.FindRain8Modules(0)
        WaitFor(Function() GALVOLOR.GlobalData.Rain8UnitDictionary.ContainsKey("NET:2:8"))
        GALVOLOR.RTData.oRain8Class.WaitForPollAbort()

        ' address 0 answers nothing: the probe is sent four times before the search moves on
        Assert.Equal(4, oModule.Frames().FindAll(Function(s) s = "40 00 F0").Count)
        Assert.Contains("NET:2:1=R9,60,False", oProgram.Ini("dalraTo.ini").Replace(vbCr, ""))
        Assert.Contains("RAIN8NETUNITS="" 1, 2""", oProgram.Ini("dalraTo.ini"))
    End Sub

    <Fact>
    Public Sub AValveCommandNobodyAcknowledgesFailsTheZoneAndTheScheduleGoesOn()
        Dim oModule As Global.Rain8Net.Rain8NetModule = StartRain8Net()
        ' Zone 1 is valve 1 of unit 2, which is not on the line; zone 2 is valve 1 of unit 1.
        Dim oUnit2 As New List(Of String()) From {Setting("RAIN8SETUP", "Rain8NetUnits", "1,2"),
            Setting("WIRING", "Valve0_0", "R9"), Setting("WIRING", "Valve0_1", "R1"),
            Setting("ZONES", "Valve0_0", "R9"), Setting("ZONES", "Valve0_1", "R1")}
        For i As Integer = 1 To 8
            oUnit2.Add(Setting("Rain8Units", "NET:2:" & i, "R" & (8 + i) & ",60,false"))
        Next
        LoadRain8Net(oModule, ScheduleSettings("0:03"), oUnit2)
        Engine.PeriodicSprinkler()

        WaitFor(Function() GALVOLOR.GlobalData.hs.DeviceStatus("R9") = 17)
        Assert.Equal(4, oModule.Frames().FindAll(Function(s) s = "40 02 31").Count)
        WaitFor(Function() Notices("Zone R9 has been declared failed after multiple attempts") <> "")
        WaitFor(Function() oModule.ValveOn(1, 1))
        WaitFor(Function() Not oModule.ValveOn(1, 1))
    End Sub

    <Fact>
    Public Sub CommunicationTestCountsAValveThatStaysOff()
        Dim oModule As Global.Rain8Net.Rain8NetModule = StartRain8Net()
        oModule.BrokenValve = 2
        LoadRain8Net(oModule, ScheduleSettings("0:08"), New List(Of String()) From {
            Setting("AREA", "startTime10", Now.AddHours(2).ToString("HH:mm"))})

        ' as the Devices page's Communication Test button does
        GALVOLOR.GlobalData.gTestValve = 1
        GALVOLOR.RTData.rtbRain8NetCommTest = True
        Try
            GALVOLOR.RTData.oRain8Class.SendRain8NetTestPattern()
            WaitFor(Function() oModule.Frames().Contains("40 01 F0"))
            Thread.Sleep(500)
        Finally
            GALVOLOR.RTData.rtbRain8NetCommTest = False
        End Try
        ' The pattern turns valve 2 on and the others off; the status shows valve 2 off: a
        ' "wrong off" for valve 2, and no "wrong on" for the others.
        Assert.Equal("40 01 32", oModule.Frames().Find(Function(s) s.StartsWith("40 01 3")))
        Assert.True(GALVOLOR.GlobalData.Rain8UnitDictionary("NET:1:2")(0) >= 1)
        Assert.Equal(0, GALVOLOR.GlobalData.Rain8UnitDictionary("NET:1:1")(1))
    End Sub

    <Fact>
    Public Sub EtherRainIsFoundLoggedIntoRunsAValveForItsMinutesAndReportsStatus()
        Dim oModule As New Global.EtherRain.EtherRainModule(0, "pw", "EtherRain1")
        oStandIns.Add(oModule)
        Dim oSettings As New List(Of String()) From {
            Setting("RAIN8SETUP", "EtherRainModules", "1"), Setting("RAIN8SETUP", "EtherIP", "127.0.0.1"),
            Setting("RAIN8SETUP", "EtherPort", CStr(oModule.Port)), Setting("RAIN8SETUP", "EtherName", "EtherRain1"),
            Setting("RAIN8SETUP", "EtherBroadcast", "127.0.0.1"), Setting("RAIN8SETUP", "EtherPollOption", "2")}
        oSettings.AddRange(Units("ETHER"))
        LoadConfiguration(oSettings, ScheduleSettings("0:08"), New List(Of String()) From {
            Setting("AREA", "startTime10", Now.AddHours(2).ToString("HH:mm"))})

        oProgram.Plugin.SetManualControl("R2", "1:00")
        Engine.PeriodicSprinkler()
        WaitFor(Function() oModule.RunningValve() = 2)
        Dim oRequests As List(Of String) = oModule.Requests()
        Assert.Equal("eviro_id_request1", oRequests(0))
        Assert.Contains("/ergetcfg.cgi?lu=admin&lp=pw", oRequests)
        Assert.Contains("/result.cgi?xi=0:0:1:0:0:0:0:0:0", oRequests)
        ' the every-minute poll reads the module's status back
        Engine.PeriodicSprinkler()
        WaitFor(Function() oModule.Requests().Contains("/result.cgi?xs"))
        WaitFor(Function() GALVOLOR.GlobalData.hs.DeviceStatus("R2") = 2)

        Engine.StopNow()
        WaitFor(Function() oModule.RunningValve() = 0)
        GALVOLOR.StatusASP.ResumeNow()
    End Sub

    <Fact>
    Public Sub UPBSetsUpThePIMRunsAValveWithAcknowledgementAndReadsTheMeter()
        Dim oModule As New Global.UPBPIM.UPBPIMModule(0, {1}, 1, 200)
        oStandIns.Add(oModule)
        Dim oSettings As New List(Of String()) From {
            Setting("RAIN8SETUP", "Rain8UPBIP", "127.0.0.1"), Setting("RAIN8SETUP", "Rain8UPBPort", CStr(oModule.Port)),
            Setting("RAIN8SETUP", "Rain8UPBModules", "1"), Setting("RAIN8SETUP", "UPBNetID", "1"),
            Setting("AREA", "WaterMeter0", "200"), Setting("AREA", "WaterMeter0Source", "3")}
        oSettings.AddRange(Units("UPB"))
        LoadConfiguration(oSettings, ScheduleSettings("0:08"), New List(Of String()) From {
            Setting("AREA", "startTime10", Now.AddHours(2).ToString("HH:mm"))})
        WaitFor(Function() oModule.Packets().Contains("17:70038D"))

        oProgram.Plugin.SetManualControl("R1", "1:00")
        Engine.PeriodicSprinkler()
        WaitFor(Function() oModule.ValveOn(1))
        ' Each packet waits for the one before it: the goto is acknowledged, the state request
        ' that follows it is answered by the valve's report, and only then is the meter asked.
        GALVOLOR.RTData.oRain8UPBClass.RequestUPBMeterReading("200")
        WaitFor(Function() Val(GALVOLOR.RTData.rtoAreaWaterSensor(0).Current) > 0, 40)
        Assert.Equal({"14:08000101FF226471", "14:07000101FF30C8", "14:070001C8FF3001"}, oModule.Packets().FindAll(Function(s) s.StartsWith("14:")).ToArray())
        Assert.Equal(2, GALVOLOR.GlobalData.hs.DeviceStatus("R1"))
        ' the status round queues a request for each UPB valve
        ' (beside whatever the valve run still has queued; cleared after, as its answers would
        ' reach the next test's valves of the same names)
        SyncLock GALVOLOR.GlobalData.Rain8UPBSendCollection
            Try
                GALVOLOR.RTData.oRain8UPBClass.RequestRain8UPBStatus()
                Dim aQueued() As String = GALVOLOR.GlobalData.Rain8UPBSendCollection.Select(Function(q) q.DC).ToArray()
                For i As Integer = 1 To 8
                    Assert.Contains("R" & i, aQueued)
                Next
            Finally
                GALVOLOR.GlobalData.Rain8UPBSendCollection.Clear()
            End Try
        End SyncLock

        Engine.StopNow()
        GALVOLOR.StatusASP.ResumeNow()
    End Sub

    ' ----------------------------------------------------------------------------------------

    Private ReadOnly Property Engine As GALVOLOR.RealTime
        Get
            Return GALVOLOR.RTData.oRealTimeClass
        End Get
    End Property

    Private Function StartRain8Net(Optional ByVal aUnits() As Integer = Nothing) As Global.Rain8Net.Rain8NetModule
        Dim oModule As New Global.Rain8Net.Rain8NetModule(0, If(aUnits, {1}))
        oStandIns.Add(oModule)
        Return oModule
    End Function

    ''' <summary>Loads the Rain8Net configuration and opens its port, as the engine's first send would:
    ''' opened here, no send can meet the poll's background reopen half way.</summary>
    Private Sub LoadRain8Net(ByVal oModule As Global.Rain8Net.Rain8NetModule, ByVal oSchedule As List(Of String()), Optional ByVal oMore As List(Of String()) = Nothing)
        LoadConfiguration(Rain8NetSettings(oModule.Port), oSchedule, If(oMore, New List(Of String())))
        GALVOLOR.RTData.oRain8Class.OpenRain8NetPort(0)
        WaitFor(Function() GALVOLOR.RTData.oRain8Class.Rain8NetPortIsOpen(0))
    End Sub

    Private Shared Function Rain8NetSettings(ByVal iPort As Integer) As List(Of String())
        Dim oList As New List(Of String()) From {
            Setting("RAIN8SETUP", "Rain8NetMasterModules", "1"), Setting("RAIN8SETUP", "Rain8IP", "127.0.0.1"),
            Setting("RAIN8SETUP", "Rain8Port", CStr(iPort)), Setting("RAIN8SETUP", "Rain8NetUnits", "1"),
            Setting("RAIN8SETUP", "Rain8NetDelay", "500")}
        oList.AddRange(Units("NET"))
        Return oList
    End Function

    ''' <summary>Valves 1 to 8 of unit 1 of a module type as devices R1 to R8.</summary>
    Private Shared Function Units(ByVal sType As String) As List(Of String())
        Dim oList As New List(Of String())
        For i As Integer = 1 To 8
            oList.Add(Setting("Rain8Units", sType & ":1:" & i, "R" & i & ",60,false"))
        Next
        Return oList
    End Function

    ''' <summary>Area 0 with zones R1 and R2 starting this minute, every day.</summary>
    Private Shared Function ScheduleSettings(ByVal sMinutes As String) As List(Of String())
        Dim oList As New List(Of String()) From {
            Setting("WIRING", "Valve0_0", "R1"), Setting("WIRING", "Valve0_1", "R2"),
            Setting("ZONES", "MaxZones0", "1"), Setting("ZONES", "Valve0_0", "R1"), Setting("ZONES", "AutoMins0_0", sMinutes),
            Setting("ZONES", "Valve0_1", "R2"), Setting("ZONES", "AutoMins0_1", sMinutes),
            Setting("AREA", "AreaName0", "Lawn"), Setting("AREA", "startTime10", Now.ToString("HH:mm"))}
        For i As Integer = 0 To 6
            oList.Add(Setting("AREA", "DayOfWeek" & i, "on"))
        Next
        Return oList
    End Function

    Private Shared Function Setting(ByVal sSection As String, ByVal sKey As String, ByVal sValue As String) As String()
        Return New String() {sSection, sKey, sValue}
    End Function

    ''' <summary>The fixture's settings plus these, as the Professional version, loaded with
    ''' HSPI.LoadSettings; a new day is forced so that the start time is due. The fixture's start
    ''' settings, not the current ones: no other class's weather set-up can hold the schedule back.</summary>
    Private Sub LoadConfiguration(ParamArray aGroups As List(Of String())())
        Dim oIni As GALVOLOR.IniTool = WriteAlternate("EngineSettings", "2", oProgram.StartIni)
        ' A finished set-up: no "Setup Incomplete" inhibit, and the drivers need no interview.
        oIni.WriteKey("Homeseer Devices", "ExpertMode", "1")
        For Each oGroup As List(Of String()) In aGroups
            For Each aSetting As String() In oGroup
                oIni.WriteKey(aSetting(0), aSetting(1), aSetting(2))
            Next
        Next
        oIni.Save()
        oIni.Close()
        ' Today's new-day pass counts as done, as after an earlier start today: that pass asks the
        ' fixed update address (EvaluateNewDay, AvailableVersion), which no test may call.
        GALVOLOR.GlobalData.hs.SaveIniSetting("Sprinklers", "PriorDay", Chr(34) & Now.Day & Chr(34), "dalraTo_State.ini")
        GALVOLOR.GlobalData.hs.FlushIniCache()
        Assert.True(oProgram.Plugin.LoadSettings("EngineSettings"))
        Assert.Equal(2S, GALVOLOR.RTData.rtiVersion)
        oProgram.Plugin.ForceNewDay()
        iLogStart = CInt(Query("SELECT IFNULL(MAX(ID), 0) FROM Log"))
    End Sub

    Private Function WriteAlternate(ByVal sName As String, ByVal sVersion As String, ByVal sSettings As String) As GALVOLOR.IniTool
        Dim sPath As String = Path.Combine(oProgram.DataPath, "Config", "Alternate", sName & ".ini")
        Directory.CreateDirectory(Path.GetDirectoryName(sPath))
        File.WriteAllText(sPath, sSettings)
        Dim oIni As New GALVOLOR.IniTool
        oIni.Load(sPath)
        oIni.WriteKey("Homeseer Devices", "Version", sVersion)
        Return oIni
    End Function

    ''' <summary>Device=Status of the Log rows the engine wrote since the configuration was
    ''' loaded, oldest first.</summary>
    Private Function LogRows() As String()
        Return Query("SELECT Device || '=' || Status FROM Log WHERE ID > @After ORDER BY ID", iLogStart).Split(","c)
    End Function

    ''' <summary>The program's database: the first column of every row, joined by commas.</summary>
    Private Function Query(ByVal sSQL As String, Optional ByVal oAfter As Object = Nothing) As String
        Dim oRows As New List(Of String)
        Using oConnection As New SqliteConnection("Data Source=" & Path.Combine(oProgram.DataPath, "Data", "dalraTo", "dalraTo.db"))
            oConnection.Open()
            Using oCommand As New SqliteCommand(sSQL, oConnection)
                If oAfter IsNot Nothing Then oCommand.Parameters.AddWithValue("@After", oAfter)
                Using oReader As SqliteDataReader = oCommand.ExecuteReader()
                    While oReader.Read()
                        oRows.Add(Convert.ToString(oReader.GetValue(0)))
                    End While
                End Using
            End Using
        End Using
        Return String.Join(",", oRows)
    End Function

    ''' <summary>The notices (the trace lines the Messages page lists) that contain sText.</summary>
    Private Function Notices(ByVal sText As String) As String
        Dim sTrace As String = File.ReadAllText(Path.Combine(oProgram.DataPath, "HTML", "dalraTo", "Data", "StartupTrace.txt"))
        Return String.Join(vbLf, Array.FindAll(sTrace.Split(CChar(vbLf)), Function(s) s.StartsWith("True ") And s.Contains(sText)))
    End Function

    Private Sub WaitFor(ByVal fCondition As Func(Of Boolean), Optional ByVal iSeconds As Integer = 30)
        Dim dEnd As DateTime = Now.AddSeconds(iSeconds)
        While Not fCondition()
            If Now > dEnd Then Assert.Fail("condition not met within " & iSeconds & " s (" & oProgram.DataPath & ")")
            Thread.Sleep(100)
        End While
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Dim oIni As GALVOLOR.IniTool = WriteAlternate("EngineRestore", CStr(iOriginalVersion), sOriginal)
            oIni.Save()
            oIni.Close()
            oProgram.Plugin.LoadSettings("EngineRestore")
        Finally
            For Each oStandIn As IDisposable In oStandIns
                oStandIn.Dispose()
            Next
        End Try
    End Sub
End Class
