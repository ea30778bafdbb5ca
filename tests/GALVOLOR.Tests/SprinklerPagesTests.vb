Imports Mono.Data.Sqlite

''' <summary>
''' The pages that show and operate the sprinklers. Each test runs on the shipped sample
''' Scenario 1 (zones R1 and R2 in areas Front and Back), loaded through the host call
''' LoadSettings as the program loads any alternate configuration, kept on this run's database and
''' port, set to the Professional version the trial allows (the Hide/Touch columns and the
''' schedule exist only there), with the site's virtual inhibit device set and the HTML annual
''' chart. History rows come from the engine itself.
''' Without a Rain8 module answering at the sample's 127.0.0.1:4001 the engine still switches a
''' zone's device on and logs it, then marks the manual run failed; each switch waits out the
''' driver's connect attempts (about 8 s).
''' </summary>
<Collection("Program")>
Public Class SprinklerPagesTests
    Private Const CONFIG As String = "SprinklerPages"
    Private ReadOnly oProgram As ProgramFixture
    ' The sample's Rain8Net module, answering on this machine (its unit 1 holds R1 and R2).
    Private Shared oRain8 As Global.Rain8Net.Rain8NetModule

    Public Sub New(ByVal fixture As ProgramFixture)
        oProgram = fixture
        oProgram.StartTrial()
        UseSampleConfiguration()
    End Sub

    ' ---------------------------------------------------------------- helpers

    Private Sub UseSampleConfiguration()
        If Not (GALVOLOR.RTData.rtiVersion = 2 AndAlso Setting("ConfigFolder").StartsWith(CONFIG) AndAlso GALVOLOR.RTData.rtiZoneUbound = 1) Then
            If oRain8 Is Nothing Then oRain8 = New Global.Rain8Net.Rain8NetModule(0, {1})
            WriteConfiguration(CONFIG)
            Assert.True(oProgram.Plugin.LoadSettings(CONFIG))
            Assert.Equal(2, CInt(GALVOLOR.RTData.rtiVersion))
            ' The engine's minute tick sets each area's next start; this is that step.
            GALVOLOR.RTData.oRealTimeClass.AdvanceToNextTimeSlot()
        End If
        ' The module's port is opened here, as the engine's first send would (as in the engine
        ' tests), also after a test loaded a configuration of its own: no send can meet the poll's
        ' background reopen half way.
        If Not GALVOLOR.RTData.oRain8Class.Rain8NetPortIsOpen(0) Then GALVOLOR.RTData.oRain8Class.OpenRain8NetPort(0)
        WaitFor(Function() GALVOLOR.RTData.oRain8Class.Rain8NetPortIsOpen(0))
    End Sub

    Private Sub WriteConfiguration(ByVal sName As String)
        Dim sAlternate As String = Path.Combine(oProgram.DataPath, "Config", "Alternate")
        Dim sIni As String = File.ReadAllText(Path.Combine(sAlternate, "Scenario1_OneZoneSetup.ini"))
        ' The sample names its SQLite file (Database=dalraTo.db): the whole line becomes this run's
        ' database, so that every configuration written here keeps the fixture's file.
        sIni = Text.RegularExpressions.Regex.Replace(sIni, "(?m)^Database=[^\r\n]*", "Database=" & Path.Combine(oProgram.DataPath, "Data", "dalraTo", "dalraTo.db")).Replace("Version=1", "Version=2" & vbCrLf & "ServerPort=" & oProgram.Port & vbCrLf & "UseFlash=0").Replace("[RAIN8SETUP]", "[RAIN8SETUP]" & vbCrLf & "X10CommandDelay=2").Replace("Rain8Port=4001", "Rain8Port=" & oRain8.Port)
        File.WriteAllText(Path.Combine(sAlternate, sName & ".ini"), sIni & "[DONTS]" & vbCrLf & "DontVirtualDevice=S86" & vbCrLf)
    End Sub

    Private Shared Function Setting(ByVal sKey As String) As String
        Return GALVOLOR.GlobalData.hs.GetIniSetting("Homeseer Devices", sKey, "", "dalraTo.ini")
    End Function

    Private Shared Function Zone(ByVal sDC As String) As Integer
        Return Array.IndexOf(GALVOLOR.RTData.rtsZoneDeviceCode, sDC)
    End Function

    ''' <summary>Posts a form as a browser does (escapes in upper-case hex, which the program reads).</summary>
    Private Function Send(ByVal sPage As String, ParamArray aFields() As String) As String
        Dim sBody As New Text.StringBuilder
        For i As Integer = 0 To aFields.Length - 2 Step 2
            sBody.Append(If(i = 0, "", "&") & Uri.EscapeDataString(aFields(i)) & "=" & Uri.EscapeDataString(aFields(i + 1)))
        Next
        Using oClient As New Net.WebClient()
            oClient.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
            Return oClient.UploadString("http://localhost:" & oProgram.Port & sPage, sBody.ToString())
        End Using
    End Function

    ''' <summary>
    ''' Presses a device's ON or OFF button on the General Status page and waits (20 s at most) for
    ''' the device to follow: a press made while the engine's own evaluation runs is carried out by
    ''' that evaluation's rerun, after the page has answered.
    ''' </summary>
    Private Sub Press(ByVal sDC As String, ByVal sValue As String)
        Send("/status", "clientinput", "V" & Asc(sDC) & sDC.Substring(1), "clientvalue", sValue, "complete", "1")
        WaitFor(Function() GALVOLOR.GlobalData.hs.isOn(sDC) = (sValue = "ON"))
    End Sub

    ''' <summary>
    ''' Waits for the engine's evaluation that carries the last command. A WaitForEvaluateWaterNow
    ''' (a page's or a test's) made while a pass runs (the minute tick's, or one under gSetupSync)
    ''' only flags a rerun and returns at once, and the running pass does the rerun at its end: so
    ''' this waits for the lock, then until no pass runs and none is flagged.
    ''' </summary>
    Private Shared Sub Settle()
        SyncLock GALVOLOR.GlobalData.gSetupSync.SyncRoot
        End SyncLock
        WaitFor(Function() Not GALVOLOR.RTData.rtbEvaluateWaterNowActive AndAlso Not GALVOLOR.RTData.rtbReEvaluateWaterNow)
    End Sub

    ''' <summary>Runs the engine's evaluation as the program does and waits for it (see Settle).</summary>
    Private Shared Sub Evaluate()
        GALVOLOR.RTData.oRealTimeClass.WaitForEvaluateWaterNow()
        Settle()
    End Sub

    Private Shared Sub WaitFor(ByVal bDone As Func(Of Boolean))
        Dim dUntil As Date = Now.AddSeconds(20)
        While Not bDone() AndAlso Now < dUntil
            Threading.Thread.Sleep(100)
        End While
    End Sub

    ''' <summary>The status cell the General Status page shows for a device (its div).</summary>
    Private Shared Function StatusCell(ByVal sPage As String, ByVal sDC As String) As String
        Dim iAt As Integer = sPage.IndexOf("<div id='div" & Asc(sDC) & sDC.Substring(1) & "'>")
        Return sPage.Substring(iAt, sPage.IndexOf("</div>", iAt) - iAt)
    End Function

    Private Function LogRows() As Integer
        Using oConnection As New SqliteConnection("Data Source=" & GALVOLOR.GlobalData.gTemperatureDatabase)
            oConnection.Open()
            Using oCommand As New SqliteCommand("SELECT COUNT(*) FROM Log", oConnection)
                Return CInt(oCommand.ExecuteScalar())
            End Using
        End Using
    End Function

    ' ---------------------------------------------------------------- jobs

    <Fact>
    Public Sub StatusButtonsRunZonesAndInhibitAndSaveTheSelections()
        Press("R1", "ON")
        ' The minutes are the manual or the scheduled duration, whichever the engine runs R1 for.
        WaitFor(Function() Text.RegularExpressions.Regex.IsMatch(StatusCell(oProgram.GetPage("/status"), "R1"), ">\d+ Minutes Left<"))
        Assert.Matches(">\d+ Minutes Left<", StatusCell(oProgram.GetPage("/status"), "R1"))
        Press("R1", "OFF")
        Assert.False(GALVOLOR.GlobalData.hs.isOn("R1"))

        ' S9 switches the virtual inhibit device (S86 when standalone) through the X10 queue.
        Send("/status", "clientinput", "V839", "clientvalue", "ON", "complete", "1")
        WaitFor(Function() GALVOLOR.GlobalData.hs.isOn("S86"))
        Evaluate()
        Assert.Contains(">External</font>", StatusCell(oProgram.GetPage("/status"), "S9"))
        Send("/status", "clientinput", "V839", "clientvalue", "OFF", "complete", "1")
        WaitFor(Function() GALVOLOR.GlobalData.hs.isOff("S86"))
        Evaluate()
        Assert.DoesNotContain(">External</font>", StatusCell(oProgram.GetPage("/status"), "S9"))

        Dim sHide As String = GALVOLOR.GlobalData.hs.GetIniSetting("HIDE", "Hide", "", "dalraTo.ini")
        Dim sTouch As String = GALVOLOR.GlobalData.hs.GetIniSetting("HIDE", "Touch", "", "dalraTo.ini")
        Send("/status", "clientinput", "yes", "save", "Save Selections", "H821", "on", "T822", "on", "complete", "1")
        Dim sIni As String = oProgram.Ini("dalraTo.ini").ToUpper
        Dim sView As String = Send("/status", "clientinput", "yes", "View", "Hide Selected", "complete", "1")
        Send("/status", "clientinput", "yes", "View", "View All", "complete", "1")
        GALVOLOR.GlobalData.hs.SaveIniSetting("HIDE", "Hide", sHide, "dalraTo.ini")
        GALVOLOR.GlobalData.hs.SaveIniSetting("HIDE", "Touch", sTouch, "dalraTo.ini")
        Assert.Contains("HIDE=,R1," & vbCrLf, sIni)
        Assert.Contains("TOUCH=,R2," & vbCrLf, sIni)
        Assert.DoesNotContain("div821'", sView)
        Assert.Contains("div822'", sView)

        Dim sSorted As String = Send("/status", "clientinput", "yes", "Name", "Name", "complete", "1")
        Send("/status", "clientinput", "yes", "ID", "ID", "complete", "1")
        Assert.True(sSorted.IndexOf(">Actual Rain Prior 1 Day<") < sSorted.IndexOf(">Back Lawn<"))
    End Sub

    <Fact>
    Public Sub SprinklerSavesTheZonesManualDurationAndEnable()
        Dim sPage As String = Send("/sprinkler", "clientinput", "yes", "manualduration0", "7", "enable0", "on", "manualduration1", "5", "complete", "1")
        Dim sIni As String = oProgram.Ini("dalraTo.ini").ToUpper
        Dim bEnabled As Boolean = GALVOLOR.RTData.rtbZoneManualEnable(0)
        Send("/sprinkler", "clientinput", "yes", "manualduration0", "5", "manualduration1", "5", "complete", "1")
        Assert.True(bEnabled)
        Assert.Contains("name='manualduration0' value='7'", sPage)
        Assert.Contains("MANUALMINS0_0=7:0" & vbCrLf, sIni)
    End Sub

    <Fact>
    Public Sub RunListPredictsEachZonesNextWatering()
        ' Reset to Allow Cycle Today, so that neither zone counts as watered by an earlier test.
        Send("/sprinkler", "clientinput", "yes", "manualduration0", "5", "wateredtoday0", "on", "manualduration1", "5", "wateredtoday1", "on", "complete", "1")
        Dim sPage As String = oProgram.GetPage("/runlist")
        For Each sZone As String In {"R1 :&nbsp;&nbsp;Front Lawn", "R2 :&nbsp;&nbsp;Back Lawn"}
            Dim iAt As Integer = sPage.IndexOf(sZone)
            Assert.True(iAt > 0, sZone)
            Dim sRow As String = sPage.Substring(iAt, sPage.IndexOf("</tr>", iAt) - iAt)
            Assert.Contains(GALVOLOR.GlobalData.dZoneAutoTime(Zone(sZone.Substring(0, 2))).ToString(GALVOLOR.GlobalData.gTimeFormat) & "&nbsp;for ", sRow)
        Next
    End Sub

    <Fact>
    Public Sub LogShowsTheEnginesRowsAndClearLogEmptiesIt()
        Press("R2", "ON")
        Press("R2", "OFF")
        Assert.Contains(">Back Lawn<", oProgram.GetPage("/log"))
        Assert.DoesNotContain(">Back Lawn<", Send("/log", "LogSince", "Log Since", "LogDate", Now.AddMinutes(1).ToString()))
        Send("/log", "ClearLog", "Clear Log")
        Assert.Equal(0, LogRows())
    End Sub

    <Fact>
    Public Sub MessagesShowNoticesAndClearTheTrayNotice()
        ' A clear left pending (a weather "updates have resumed" notice asks for one) is taken by a
        ' poll first, as the tray's own 30 s poll would.
        oProgram.GetPage("/tray?Acknowledge=False")
        GALVOLOR.Common.TraceMessage("Test notice", True, False)
        GALVOLOR.Common.TraceMessage("Test plain trace")
        Assert.Contains("Message=Test notice", oProgram.GetPage("/tray?Acknowledge=False"))
        Dim sPage As String = oProgram.GetPage("/messages")
        Assert.Contains("Test notice", sPage)
        Assert.DoesNotContain("Test plain trace", sPage)
        Assert.EndsWith("Message=", oProgram.GetPage("/tray?Acknowledge=False"))
    End Sub

    <Fact>
    Public Sub IOWindowShowsTheIOLogAndClearLogEmptiesIt()
        GALVOLOR.Common.EchoText("Test echo")
        Assert.Contains("Test echo", oProgram.GetPage("/iowindow"))
        Assert.DoesNotContain("Test echo", Send("/iowindow", "ClearLog", "Clear Log"))
    End Sub

    <Fact>
    Public Sub ErrorAndHelpPagesShowTheirTexts()
        Assert.Contains("Timeout when reading EPROM", oProgram.GetPage("/error?Number=3"))
        Assert.Contains("Getting started", oProgram.GetPage("/help"))
        ' the pages' style sheet goes out as one
        Using oClient As New Net.WebClient()
            oClient.DownloadString("http://localhost:" & oProgram.Port & "/dalraTo/StyleNoBody.css")
            Assert.Equal("text/css", oClient.ResponseHeaders("Content-Type"))
        End Using
    End Sub

    ''' <summary>
    ''' The day's configuration loads at the engine's new-day step; that step also runs the daily
    ''' version check, whose download slot waits out its 45 s timer unless the update server answers.
    ''' </summary>
    <Fact>
    Public Sub ScheduledConfigurationLoadsOnItsDay()
        Dim sDay As String = Now.ToString("MMdd")
        WriteConfiguration(CONFIG & "Day")
        Assert.Contains("window.close", Send("/config_" & sDay, "clientinput", "yes", "day", sDay, "LoadConfig", CONFIG & "Day", "complete", "1"))
        Assert.Contains("/config_" & sDay & "'); return false;""><font color='white'>" & Now.Day & "</font><img width='8' alt=' ' src='/dalraTo/Images/Sensors/blank3.gif'><img width='16' alt=' ' src='/dalraTo/Images/Calendar", oProgram.GetPage("/schedule"))
        GALVOLOR.RTData.rtiPriorDay = 0
        GALVOLOR.RTData.oRealTimeClass.PeriodicSprinkler()
        Send("/config_" & sDay, "clientinput", "yes", "day", sDay, "LoadConfig", "Remove From Schedule", "complete", "1")
        Assert.Equal(CONFIG & "Day", Setting("ConfigFolder"))
        Assert.Contains(sDay & "=""""", oProgram.Ini("dalraTo_Config.ini").ToUpper)
    End Sub

    <Fact>
    Public Sub CalendarDetailZoneTimeAndPicturesShowTheZone()
        Press("R1", "ON")
        Press("R1", "OFF")
        Dim sToday As String = Now.ToString("yyyy-MM-dd")
        Dim sCalendar As String = Send("/calendarR1", "clientinput", "yes", "CalendarMode", "0", "ChartYear", "0")
        Assert.Contains("popup('/detail0R1_" & sToday & "'); return false;""><img src=""/dalraTo/Images/Sprinkler", sCalendar)
        Dim sDetail As String = oProgram.GetPage("/detail0R1_" & sToday)
        Assert.Contains("Front Lawn", sDetail)
        Assert.Matches(">ON<[\s\S]*>OFF<", sDetail)
        Assert.Contains("Annual Trend by Week", oProgram.GetPage("/CalendarR1_A"))

        Send("/zonetime0_0", "clientinput", "yes", "AutoTime0_0_0", "12", "complete", "1")
        Dim iDuration As Integer = GALVOLOR.RTData.rtiZoneDuration(0, Zone("R1"))
        Dim sIni As String = oProgram.Ini("dalraTo.ini").ToUpper
        Send("/zonetime0_0", "clientinput", "yes", "AutoTime0_0_0", "10", "complete", "1")
        Assert.Equal(12, iDuration)
        Assert.Contains("AUTOMINS0_0=12;12;", sIni)
        Assert.Contains("src='/dalraTo/Pictures/Front_Lawn.jpg'", oProgram.GetPage("/picturesFront_Lawn^jpg"))
    End Sub

    <Fact>
    Public Sub TouchCommandsRunAndStopZonesAndAreas()
        oProgram.GetPage("/touch")
        Assert.Contains("Stop_Zone_R1", Send("/touch?frame=hidden", "Frame", "hidden", "zone", CStr(Zone("R1")), "clientinput", "command", "clientvalue", "Run_Zone_R1"))
        ' As with Press: a command made while the engine's minute tick evaluates runs in its rerun.
        WaitFor(Function() GALVOLOR.GlobalData.hs.isOn("R1"))
        Assert.True(GALVOLOR.GlobalData.hs.isOn("R1"))
        Send("/touch?frame=hidden", "Frame", "hidden", "zone", CStr(Zone("R1")), "clientinput", "command", "clientvalue", "Stop_Zone_R1")
        ' The stop backdates the zone's start; the engine's next evaluation turns it off.
        Evaluate()
        WaitFor(Function() Not GALVOLOR.GlobalData.hs.isOn("R1"))
        Assert.False(GALVOLOR.GlobalData.hs.isOn("R1"))
        oProgram.GetPage("/kioskarea")
        Assert.Contains("Stop_Area_2", Send("/kioskarea?frame=hidden", "Frame", "hidden", "area", "1", "clientinput", "command", "clientvalue", "Run_Area_2"))
        WaitFor(Function() GALVOLOR.GlobalData.hs.isOn("R2"))
        Assert.True(GALVOLOR.GlobalData.hs.isOn("R2"))
        Send("/kioskarea?frame=hidden", "Frame", "hidden", "area", "1", "clientinput", "command", "clientvalue", "Stop_Area_2")
        Settle()
        WaitFor(Function() Not GALVOLOR.GlobalData.hs.isOn("R2"))
        Assert.False(GALVOLOR.GlobalData.hs.isOn("R2"))
        Assert.Contains("font-size: small; color: #FFFFFF", oProgram.GetPage("/kioskarea?frame=touchcalendar"))
    End Sub

    <Fact>
    Public Sub PollAndHeartbeatAnswer()
        Assert.Contains("ACTION='\poll'", oProgram.GetPage("/poll"))
        Assert.Equal("hbeat", oProgram.GetPage("/hbeat"))
    End Sub

    ' ---------------------------------------------------------------- faults

    ''' <summary>
    ''' A zone of a measured-moisture area offers Reset to Allow Cycle Today unchecked, also when the
    ''' zone is disabled: a save of the page does not reset it.
    ''' </summary>
    <Fact>
    Public Sub SprinklerLeavesMeasuredResetUncheckedForADisabledZone()
        Dim iZone As Integer = Zone("R1")
        Dim iArea As Integer = GALVOLOR.RTData.rtiZoneArea(iZone)
        Dim iStrategy = GALVOLOR.RTData.rtiAreaControlStrategy(iArea)
        Dim sPage As String
        Try
            Send("/sprinkler", "clientinput", "yes", "manualduration0", "5", "disable" & iZone, "on", "manualduration1", "5", "complete", "1")
            GALVOLOR.RTData.rtiAreaControlStrategy(iArea) = 3
            sPage = oProgram.GetPage("/sprinkler")
        Finally
            GALVOLOR.RTData.rtiAreaControlStrategy(iArea) = iStrategy
            Send("/sprinkler", "clientinput", "yes", "manualduration0", "5", "manualduration1", "5", "complete", "1")
        End Try
        Assert.Contains("name='measuredreset" & iZone & "' value='on'>", sPage)
    End Sub

    ''' <summary>
    ''' Stopping an area whose zone waters under the schedule (no manual override) leaves the zones
    ''' of other areas later in index order to water today.
    ''' </summary>
    <Fact>
    Public Sub StoppingAnAreaLeavesTheOtherAreasZonesToWater()
        oProgram.GetPage("/kioskarea")
        GALVOLOR.RTData.rtbZoneWateredToday(Zone("R2")) = False
        GALVOLOR.GlobalData.hs.SetDeviceStatus("R1", 2)
        Try
            Assert.False(GALVOLOR.Rain8Module.Override())
            Send("/kioskarea?frame=hidden", "Frame", "hidden", "area", "0", "clientinput", "command", "clientvalue", "Stop_Area_1")
            Assert.False(GALVOLOR.RTData.rtbZoneWateredToday(Zone("R2")))
        Finally
            GALVOLOR.GlobalData.hs.SetDeviceStatus("R1", 3)
            Settle()
        End Try
    End Sub

    <Fact>
    Public Sub SprinklerKeepsTheSecondsOfAManualDuration()
        Dim sPage As String = Send("/sprinkler", "clientinput", "yes", "manualduration0", "2:30", "manualduration1", "5", "complete", "1")
        Dim sIni As String = oProgram.Ini("dalraTo.ini").ToUpper
        Send("/sprinkler", "clientinput", "yes", "manualduration0", "5", "manualduration1", "5", "complete", "1")
        Assert.Contains("name='manualduration0' value='2:30'", sPage)
        Assert.Contains("MANUALMINS0_0=2:30" & vbCrLf, sIni)
    End Sub
End Class
