Imports System.Collections.Specialized

''' <summary>
''' The CM11A and W800 stand-ins, run in this process on loopback ports while X10DevicesTests runs,
''' and the ini files as they were before its first test, written back afterwards.
''' </summary>
Public Class X10DeviceStandIns
    Implements IDisposable

    Public ReadOnly CM11A As New CM11AStub.CM11AInterface(0)
    Public ReadOnly W800 As New W800Stub.W800Receiver(0)
    Private ReadOnly dKept As New Dictionary(Of String, String)
    Private sConfigPath As String

    Public Sub New()
        CM11A.Start()
        W800.Start()
    End Sub

    Public Sub Keep(ByVal sDataPath As String)
        If sConfigPath IsNot Nothing Then Exit Sub
        sConfigPath = Path.Combine(sDataPath, "Config")
        GALVOLOR.GlobalData.hs.FlushIniCache()
        For Each sFile As String In {"dalraTo.ini", "dalraTo_Interview.ini"}
            dKept(sFile) = If(File.Exists(Path.Combine(sConfigPath, sFile)), File.ReadAllText(Path.Combine(sConfigPath, sFile)), "")
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If sConfigPath Is Nothing Then Exit Sub
        GALVOLOR.GlobalData.hs.FlushIniCache()
        For Each kvp As KeyValuePair(Of String, String) In dKept
            File.WriteAllText(Path.Combine(sConfigPath, kvp.Key), kvp.Value)
            GALVOLOR.GlobalData.hs.ReLoadIniFile(kvp.Key)
        Next
        GALVOLOR.Common.InitHW2(0)
    End Sub
End Class

''' <summary>
''' X10, RF and remote-control devices. Each test points the program at the stand-ins
''' through its own pages (Rain8 setup, Remote setup): house A units 1-8 are X10 (CM11A), zone 0 is
''' A1, house B units 9-16 are RF (CM17A on COM7), W800 code B5 is the alias of zone A1, P2 of
''' Inhibit Tomorrow, P3 of Inhibit Today.
''' </summary>
<Collection("Program")>
Public Class X10DevicesTests
    Implements IClassFixture(Of X10DeviceStandIns)

    Private ReadOnly oCM11A As CM11AStub.CM11AInterface
    Private ReadOnly oW800 As W800Stub.W800Receiver
    Private ReadOnly oProgram As ProgramFixture

    Public Sub New(ByVal fixture As ProgramFixture, ByVal oStandIns As X10DeviceStandIns)
        oProgram = fixture
        oProgram.StartTrial()
        oStandIns.Keep(oProgram.DataPath)
        oCM11A = oStandIns.CM11A
        oW800 = oStandIns.W800
        Dim hs = GALVOLOR.GlobalData.hs
        hs.SaveIniSetting("Interview", "Hardware_Rain8X10", "1", "dalraTo_Interview.ini")
        hs.SaveIniSetting("Interview", "Hardware_Rain8Wireless", "1", "dalraTo_Interview.ini")
        hs.SaveIniSetting("WIRING", "Valve0_0", "A1", "dalraTo.ini")
        hs.SaveIniSetting("ZONES", "MaxZones0", "1", "dalraTo.ini")
        hs.SaveIniSetting("ZONES", "Valve0_0", "A1", "dalraTo.ini")
        hs.SaveIniSetting("ZONES", "ManualMins0_0", "5", "dalraTo.ini")
        oProgram.Post("/rain8", New NameValueCollection From {{"clientinput", "Save"}, {"complete", "1"},
            {"X10InterfaceOption", "0"}, {"Rain8X10IP", "127.0.0.1"}, {"Rain8X10Port", CStr(oCM11A.Port)}, {"X10CommandDelay", "2"},
            {"RFInterfaceOption", "0"}, {"Rain8RFPort", "7"}, {"Rain8HcUc_A0", "2"}, {"Rain8HcUc_B1", "1"}})
        oProgram.Post("/remote", New NameValueCollection From {{"clientinput", "yes"}, {"complete", "1"},
            {"W800IP", "127.0.0.1"}, {"W800Port", CStr(oW800.Port)}, {"A_65_1", "B5"}, {"A_InhibitTomorrow", "P2"}, {"A_InhibitToday", "P3"}})
        oCM11A.ClearTransmitted()
    End Sub

    Private Shared Function WaitFor(ByVal fCondition As Func(Of Boolean)) As Boolean
        Dim dEnd As Date = Now.AddSeconds(60)
        While Not fCondition()
            If Now > dEnd Then Return False
            Threading.Thread.Sleep(50)
        End While
        Return True
    End Function

    ''' <summary>
    ''' Waits until the program has finished handling the last X10 event. A cleanup made while its
    ''' handler still runs writes the same device at the same time, and the state kept in memory and
    ''' the one saved for the next configuration load can then differ.
    ''' </summary>
    Private Shared Sub WaitForEventHandled()
        Dim oBusy As Reflection.FieldInfo = GetType(GALVOLOR.HomeseerApp).GetField("bHSEventBusy", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        WaitFor(Function() Not CBool(oBusy.GetValue(GALVOLOR.RTData.oCommAndTimer)))
    End Sub

    ' The engine runs zone A1 from the Status page and stops it; both valve commands go out through
    ' the CM11A handshake (header, checksum, &H00, &H55), which the stand-in completes before it
    ' puts a code on the powerline.
    <Fact>
    Public Sub CM11ACarriesTheEnginesValveCommands()
        oProgram.Post("/status", New NameValueCollection From {{"clientinput", "V651"}, {"clientvalue", "ON"}, {"complete", "1"}})
        Assert.True(oCM11A.WaitForTransmission("A1 ON", 60000))
        oProgram.Post("/status", New NameValueCollection From {{"clientinput", "V651"}, {"clientvalue", "OFF"}, {"complete", "1"}})
        Assert.True(oCM11A.WaitForTransmission("A1 OFF", 60000))
    End Sub

    <Fact>
    Public Sub Rain8PageTestX10SendsOnThenOff()
        oProgram.Post("/rain8", New NameValueCollection From {{"clientinput", "x"}, {"TestX10", "Test"}})
        Assert.True(oCM11A.WaitForTransmission("A1 OFF", 60000))
        Assert.InRange(oCM11A.Transmitted.IndexOf("A1 ON"), 0, oCM11A.Transmitted.IndexOf("A1 OFF") - 1)
    End Sub

    ' A power failure makes the interface ask for the clock before it polls; the X10 it then
    ' uploads (P2 ON, the Inhibit Tomorrow alias) reaches the program as an event.
    <Fact>
    Public Sub CM11AReceivedX10ReachesTheProgram()
        GALVOLOR.RTData.oRealTimeClass.StartTomorrow()
        Try
            oCM11A.PowerFail()
            oCM11A.Hear("P2", "ON")
            Assert.True(WaitFor(Function() GALVOLOR.GlobalData.hs.DeviceStatus("S92") = 2))
        Finally
            WaitForEventHandled()
            GALVOLOR.RTData.oRealTimeClass.StartTomorrow()
        End Try
    End Sub

    ' An RF command for an RF valve drives the CM17A: Mono's SerialPort cannot open a port here, so
    ' the opened-port flag stands in for it, and the bytes whose bits go out on DTR/RTS are read
    ' from the Serial IO page.
    <Fact>
    Public Sub CM17ABitsForAnRFValve()
        oProgram.Post("/iowindow", New NameValueCollection From {{"ClearLog", "Clear Log"}})
        GALVOLOR.GlobalData.gRain8RFPortOpened = True
        Try
            GALVOLOR.GlobalData.hs.ExecX10("B10", "ON", 0)
            Assert.True(WaitFor(Function() String.Join(" ", Text.RegularExpressions.Regex.Matches(oProgram.GetPage("/iowindow"), "RF OUT \| (..)") _
                .Cast(Of Text.RegularExpressions.Match).Select(Function(m) m.Groups(1).Value)) = "D5 AA 74 10 AD"))
        Finally
            GALVOLOR.GlobalData.gRain8RFPortOpened = False
        End Try
    End Sub

    ' A W800 frame for B5, the alias of zone A1, runs the zone and a second frame stops it: the
    ' engine's valve commands reach the CM11A.
    <Fact>
    Public Sub W800FrameRunsAndStopsAZone()
        Assert.True(WaitFor(Function() oW800.Connected))
        Assert.True(oW800.Receive("B5", True))
        Assert.True(oCM11A.WaitForTransmission("A1 ON", 60000))
        Assert.True(GALVOLOR.RTData.rtbZoneManualEnable(0))
        Assert.True(oW800.Receive("B5", False))
        Assert.True(oCM11A.WaitForTransmission("A1 OFF", 60000))
        Assert.False(GALVOLOR.RTData.rtbZoneManualEnable(0))
    End Sub

    ' A frame whose house byte fails its complement (B5 OFF, garbled) is dropped whole, and the good
    ' B5 ON behind it in the same read still runs zone A1.
    <Fact>
    Public Sub W800BadFrameIsDroppedAndTheNextFrameActs()
        Assert.True(WaitFor(Function() oW800.Connected))
        Assert.True(oW800.Receive("B5", True, {&H70, &H8E, &H60, &H9F}))
        Assert.True(oCM11A.WaitForTransmission("A1 ON", 60000))
        Assert.Contains("| Discarding 70 | B5=ON", oProgram.GetPage("/iowindow"))
        Assert.True(oW800.Receive("B5", False))
        Assert.True(oCM11A.WaitForTransmission("A1 OFF", 60000))
    End Sub

    ' The second command waits X10CommandDelay (2 s) behind the first.
    <Fact>
    Public Sub X10QueueSpacesCommands()
        GALVOLOR.GlobalData.hs.ExecX10("A2", "ON", 0)
        Assert.True(oCM11A.WaitForTransmission("A2 ON", 60000))
        Dim oWatch As Stopwatch = Stopwatch.StartNew()
        GALVOLOR.GlobalData.hs.ExecX10("A3", "ON", 0)
        Assert.True(oCM11A.WaitForTransmission("A3 ON", 60000))
        Assert.InRange(oWatch.ElapsedMilliseconds, 1500, 60000)
    End Sub

    ' Fault: RemoveDCFromQueue looked for the device code itself in a queue of X10Command entries,
    ' so a queued command for a device was never replaced by a newer one.
    <Fact>
    Public Sub X10QueueKeepsOnlyTheNewestCommandOfADevice()
        GALVOLOR.GlobalData.hs.ExecX10("A2", "OFF", 0)
        Assert.True(oCM11A.WaitForTransmission("A2 OFF", 60000))
        GALVOLOR.GlobalData.hs.ExecX10("A3", "ON", 0)
        GALVOLOR.GlobalData.hs.ExecX10("A3", "OFF", 0)
        Assert.True(oCM11A.WaitForTransmission("A3 OFF", 60000))
        Assert.DoesNotContain("A3 ON", oCM11A.Transmitted)
    End Sub

    ' With action safety on, the action check sends again each queued command that its device did
    ' not follow, the newest one of each device: A2 ON as well as the second A3 command.
    <Fact>
    Public Sub ActionCheckSendsEveryQueuedDevicesNewestCommand()
        Dim hs = GALVOLOR.GlobalData.hs
        Dim oEngine = GALVOLOR.RTData.oRealTimeClass
        Dim bSafety As Boolean = GALVOLOR.RTData.rtbActionSafety
        hs.ExecX10("A2", "OFF", 0)
        hs.ExecX10("A3", "OFF", 0)
        Assert.True(oCM11A.WaitForTransmission("A3 OFF", 60000))
        oCM11A.ClearTransmitted()
        Try
            GALVOLOR.RTData.rtbActionSafety = True
            oEngine.AddAction("A2", "on", 0, 0)
            oEngine.AddAction("A3", "off", 0, 0)
            oEngine.AddAction("A3", "on", 0, 0)
            oEngine.CheckAction()
            Assert.True(oCM11A.WaitForTransmission("A3 ON", 60000))
            Assert.True(oCM11A.WaitForTransmission("A2 ON", 60000))
        Finally
            GALVOLOR.RTData.rtbActionSafety = bSafety
            ReDim GALVOLOR.RTData.rtsActionListDeviceCode(0), GALVOLOR.RTData.rtsActionListAction(0), GALVOLOR.RTData.rtdActionListTime(0), GALVOLOR.RTData.rtiActionDuration(0)
            hs.ExecX10("A2", "OFF", 0)
            hs.ExecX10("A3", "OFF", 0)
        End Try
    End Sub

    ' Fault: when the W800 dropped its TCP connection the read worker read the closed stream in a
    ' loop and never connected again.
    <Fact>
    Public Sub W800ConnectsAgainAfterTheConnectionDrops()
        Assert.True(WaitFor(Function() oW800.Connected))
        oW800.DropConnection()
        Assert.True(WaitFor(Function() oW800.Connected))
        Try
            Assert.True(oW800.Receive("P3", True))
            Assert.True(WaitFor(Function() GALVOLOR.GlobalData.hs.DeviceStatus("S22") = 2))
        Finally
            WaitForEventHandled()
            GALVOLOR.StatusASP.StartToday()
        End Try
    End Sub

    ' Fault: the Remote settings opened the W800 but did not set the flag the Serial IO page (and the
    ' programming port's check) reads, so it never showed as open.
    <Fact>
    Public Sub SerialIOPageListsTheOpenW800()
        Assert.Contains("W800 RF Port opened on 127.0.0.1:" & oW800.Port, oProgram.GetPage("/iowindow"))
    End Sub
End Class
