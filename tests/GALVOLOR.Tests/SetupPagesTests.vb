''' <summary>
''' Each setup page saves what is posted (clientinput + complete), and after its ini
''' write and ASPIniSync the running program holds the new values. Every test puts the ini files
''' back as it found them.
''' </summary>
<Collection("Program")>
Public Class SetupPagesTests
    Private ReadOnly oProgram As ProgramFixture
    ''' <summary>
    ''' Only these four files are snapshotted and restored; a test that changes settings stored
    ''' anywhere else is not undone.
    ''' </summary>
    Private Shared ReadOnly aIniFiles() As String = {"dalraTo.ini", "dalraTo_Interview.ini", "branelorXap.ini", "dalraTo_State.ini"}

    Public Sub New(ByVal fixture As ProgramFixture)
        oProgram = fixture
        oProgram.StartTrial()
    End Sub

    ' ---------------------------------------------------------------- helpers

    ''' <summary>
    ''' Posts a setup form as a browser does: clientinput first, complete last, escapes in upper-case
    ''' hex.
    ''' </summary>
    Private Function Save(ByVal sPage As String, ParamArray aFields() As String) As String
        Dim aAll As New List(Of String)
        ' clientinput is prepended unless the caller already gives it as the first name, so a
        ' caller can post a value other than "yes", for example clientinput=CommTest.
        If aFields.Length = 0 OrElse aFields(0) <> "clientinput" Then aAll.AddRange({"clientinput", "yes"})
        aAll.AddRange(aFields)
        ' complete=1 always goes last, after every caller field.
        aAll.AddRange({"complete", "1"})
        Dim sBody As New Text.StringBuilder
        ' The fields are read as name/value pairs; with an odd count the last lone name is dropped
        ' because i stops at Count-2.
        For i As Integer = 0 To aAll.Count - 2 Step 2
            ' EscapeDataString writes upper-case hex, so "06:15" is sent as "06%3A15"; the first
            ' pair gets no leading "&".
            sBody.Append(If(i = 0, "", "&") & Uri.EscapeDataString(aAll(i)) & "=" & Uri.EscapeDataString(aAll(i + 1)))
        Next
        Using oClient As New Net.WebClient()
            ' UploadString sends a plain string, so the form content type must be set for the page
            ' to parse the fields.
            oClient.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
            Return oClient.UploadString("http://localhost:" & oProgram.Port & sPage, sBody.ToString())
        End Using
    End Function

    ''' <summary>Posts a multipart form (the Other and Picture Entry pages), with one optional file.</summary>
    Private Function SaveMultipart(ByVal sPage As String, ByVal sFileField As String, ByVal sFileName As String, ByVal abFile() As Byte, ParamArray aFields() As String) As String
        Dim sBoundary As String = "----dalraTo" & Guid.NewGuid().ToString("N")
        Using oBody As New MemoryStream()
            ' Each string is written as its UTF-8 bytes, and the byte count passed matches the
            ' bytes written.
            Dim Write As Action(Of String) = Sub(s) oBody.Write(Text.Encoding.UTF8.GetBytes(s), 0, Text.Encoding.UTF8.GetByteCount(s))
            Dim aAll As New List(Of String)
            If aFields.Length = 0 OrElse aFields(0) <> "clientinput" Then aAll.AddRange({"clientinput", "yes"})
            aAll.AddRange(aFields)
            For i As Integer = 0 To aAll.Count - 2 Step 2
                ' Each text field becomes its own part with CRLF line ends, in the same
                ' clientinput-first order that Save uses.
                Write("--" & sBoundary & vbCrLf & "Content-Disposition: form-data; name=""" & aAll(i) & """" & vbCrLf & vbCrLf & aAll(i + 1) & vbCrLf)
            Next
            ' A file part is written only when a field name is given; callers without a file pass
            ' an empty name and Nothing for the bytes.
            If sFileField <> "" Then
                Write("--" & sBoundary & vbCrLf & "Content-Disposition: form-data; name=""" & sFileField & """; filename=""" & sFileName & """" & vbCrLf & "Content-Type: application/octet-stream" & vbCrLf & vbCrLf)
                oBody.Write(abFile, 0, abFile.Length)
                Write(vbCrLf)
            End If
            ' complete=1 is the last part, followed by the closing boundary with its trailing
            ' "--".
            Write("--" & sBoundary & vbCrLf & "Content-Disposition: form-data; name=""complete""" & vbCrLf & vbCrLf & "1" & vbCrLf & "--" & sBoundary & "--" & vbCrLf)
            Using oClient As New Net.WebClient()
                oClient.Headers.Add("Content-Type", "multipart/form-data; boundary=" & sBoundary)
                Return Text.Encoding.UTF8.GetString(oClient.UploadData("http://localhost:" & oProgram.Port & sPage, oBody.ToArray()))
            End Using
        End Using
    End Function

    ''' <summary>The ini files as they are now on disk (flushed first).</summary>
    Private Function KeepIni() As Dictionary(Of String, String)
        ' The cache is flushed first so that the snapshot holds every setting already written
        ' through the program.
        GALVOLOR.GlobalData.hs.FlushIniCache()
        Dim dKept As New Dictionary(Of String, String)
        For Each sFile As String In aIniFiles
            Dim sPath As String = Path.Combine(oProgram.DataPath, "Config", sFile)
            ' A missing file is kept as "", so RestoreIni later writes it back as an empty file.
            dKept(sFile) = If(File.Exists(sPath), File.ReadAllText(sPath), "")
        Next
        Return dKept
    End Function

    ''' <summary>
    ''' Writes the kept ini files back, reloads them and re-initialises as a restored configuration
    ''' does (InitHW2), so valve modules and drivers set up by a test are gone again.
    ''' </summary>
    Private Sub RestoreIni(ByVal dKept As Dictionary(Of String, String))
        ' Each file is overwritten on disk and then reloaded, so the program's in-memory settings
        ' match the restored text.
        GALVOLOR.GlobalData.hs.FlushIniCache()
        For Each kvp As KeyValuePair(Of String, String) In dKept
            File.WriteAllText(Path.Combine(oProgram.DataPath, "Config", kvp.Key), kvp.Value)
            GALVOLOR.GlobalData.hs.ReLoadIniFile(kvp.Key)
        Next
        ' InitHW2(0) sets the hardware up again from the restored settings, which drops the valve
        ' modules and drivers a test defined.
        GALVOLOR.Common.InitHW2(0)
    End Sub

    ''' <summary>A value as the ini file on disk holds it (what the page's flush wrote); "(none)" when absent.</summary>
    Private Function IniValue(ByVal sSection As String, ByVal sKey As String, Optional ByVal sFile As String = "dalraTo.ini") As String
        Dim sText As String = File.ReadAllText(Path.Combine(oProgram.DataPath, "Config", sFile))
        ' The pattern matches the section header at a line start, then any text without "[" (so a
        ' key in a later section is not taken), then the key's line, capturing up to its end
        ' without the CR; for example "[AREA]\r\nstartTime10=06:15\r\n" gives "06:15".
        Dim oMatch = Text.RegularExpressions.Regex.Match(sText, "^\[" & sSection & "\][^\[]*?^" & sKey & "=(.*?)\r?$",
                                                         Text.RegularExpressions.RegexOptions.IgnoreCase Or Text.RegularExpressions.RegexOptions.Multiline Or Text.RegularExpressions.RegexOptions.Singleline)
        ' The "(none)" marker lets callers tell an absent key from an empty value.
        Return If(oMatch.Success, oMatch.Groups(1).Value, "(none)")
    End Function

    ''' <summary>A small picture as a browser uploads it.</summary>
    Private Shared Function Jpeg() As Byte()
        Using oBitmap As New System.Drawing.Bitmap(40, 30), oStream As New MemoryStream()
            ' The 40×30 blank bitmap is encoded as JPEG into memory, giving the bytes a browser
            ' would upload.
            oBitmap.Save(oStream, System.Drawing.Imaging.ImageFormat.Jpeg)
            Return oStream.ToArray()
        End Using
    End Function

    ''' <summary>One Rain8Net master with unit 1 (valves R1..R8) wired to harness 0: the valves the zone pages offer.</summary>
    Private Sub DefineValves()
        Save("/rain8", "Rain8NetMasterModules", "1", "Rain8NetPollOption", "1", "Rain8IP", "127.0.0.1", "Rain8Port", "9", "Rain8NetUnits", "1")
        ' The wiring page takes valve labels such as "[NET 1 Valve 1]" and stores them as
        ' "NET:1:1".
        Save("/wiring", "MaxWires0", "8", "Valve0_0", "[NET 1 Valve 1]", "WireName0_0", "Front Lawn", "Valve0_1", "[NET 1 Valve 2]", "WireName0_1", "Back Lawn")
    End Sub

    ' ---------------------------------------------------------------- one test per page

    <Fact>
    Public Sub SitePageSavesRestrictionsAndEngineUsesThem()
        ' Every page test snapshots the ini files first and restores them in Finally, even when an
        ' assertion fails.
        Dim dKept = KeepIni()
        Try
            Dim sPage As String = Save("/site", "DontDayOfWeek_3", "1", "DontWindSpeed", "12", "DontWindMinutes", "40", "MaxCycles", "30",
                                       "Syring", "1", "SyringTemp", "85", "ManualSoil", "1", "DurationFactor", "10", "SiteName", "Test Site",
                                       "DontWaterHoursStart_0", "22:00", "DontWaterHoursEnd_0", "06:00", "DontWaterHoursStart_1", "06:00", "DontWaterHoursEnd_1", "07:00")
            ' The posted field name DontDayOfWeek_3 is saved under [DONTS] as DontDayOfWeek3,
            ' without the underscore.
            Assert.Equal("1", IniValue("DONTS", "DontDayOfWeek3"))
            Assert.True(GALVOLOR.RTData.rtbAreaDontDayofWeek(3))
            Assert.Equal(40, CInt(GALVOLOR.RTData.rtiDontWindMinutes))
            Assert.Equal(30, CInt(GALVOLOR.RTData.rtiMaxCycles))
            Assert.Equal(1, CInt(GALVOLOR.RTData.rtiSyringMode))
            Assert.Equal(85, CInt(GALVOLOR.RTData.rtiSyringTemp))
            Assert.True(GALVOLOR.RTData.rtbManualSoil)
            ' A posted DurationFactor of 10 is held as 1.1, that is 1 + 10/100, compared to three
            ' decimal places.
            Assert.Equal(1.1F, GALVOLOR.RTData.rtnDurationFactor, 3)
            ' 02:00 inside 22:00 to 06:00 leaves four hours of the window, and one of the window that follows it
            Assert.Equal(300, GALVOLOR.Rain8Module.BetweenHours(Today.AddHours(2)))
            ' The page returned by the save is rendered again with the stored value, so the posted
            ' box shows as checked.
            Assert.Contains("name ='DontDayOfWeek_3' checked", sPage)
        Finally
            RestoreIni(dKept)
        End Try
    End Sub

    <Fact>
    Public Sub AreaPageSavesPerAreaSettingsAndEngineUsesThem()
        Dim dKept = KeepIni()
        Try
            Dim sPage As String = Save("/area", "ControlStrategy_0", "0", "rtSEQUENCE_0", "1", "RoundRobin_0", "3", "InterZoneDelay_0", "15",
                                       "DayOfWeek_2", "on", "MinDaysArea_0", "2", "StartTime1_0", "06:15", "DurationTime1_0", "1.0")
            ' StartTime1 for area 0 is saved under [AREA] as startTime1 followed by the area
            ' number, giving startTime10.
            Assert.Equal("06:15", IniValue("AREA", "startTime10"))
            Assert.Equal(3, CInt(GALVOLOR.RTData.rtiAreaRoundRobinCount(0)))
            Assert.Equal(15, GALVOLOR.RTData.rtiAreaMasterInterZoneDelay(0))
            Assert.True(GALVOLOR.RTData.rtbAreaDayOfWeek(0, 2))
            ' Day 3 was not posted, and an absent checkbox is read as off.
            Assert.False(GALVOLOR.RTData.rtbAreaDayOfWeek(0, 3))
            ' The minimum days value is held as a string, not a number.
            Assert.Equal("2", GALVOLOR.RTData.rtsAreaMinDays(0))
            Assert.Equal("06:15", GALVOLOR.RTData.rtspAreaStartTime(0, 0))
            Assert.Contains("value='06:15'", sPage)
        Finally
            RestoreIni(dKept)
        End Try
    End Sub

    ''' <summary>A form posted with lower-case escapes ("06%3a15"), as Mono's WebClient sends it, is read as sent.</summary>
    <Fact>
    Public Sub AreaPageReadsLowerCaseEscapes()
        Dim dKept = KeepIni()
        Try
            ' This goes through the fixture's Post, so WebClient.UploadValues does the encoding
            ' instead of Save's EscapeDataString.
            oProgram.Post("/area", New Collections.Specialized.NameValueCollection From {{"clientinput", "yes"}, {"ControlStrategy_0", "0"}, {"rtSEQUENCE_0", "1"},
                {"StartTime1_0", "06:15"}, {"DurationTime1_0", "1.0"}, {"complete", "1"}})
            Assert.Equal("06:15", GALVOLOR.RTData.rtspAreaStartTime(0, 0))
        Finally
            RestoreIni(dKept)
        End Try
    End Sub

    <Fact>
    Public Sub WiringAndLayoutPagesAssignValvesToAreas()
        Dim dKept = KeepIni()
        Try
            ' This picture setting is written directly because the wiring form does not carry it;
            ' the assertion below checks that the wiring save keeps it.
            GALVOLOR.GlobalData.hs.SaveIniSetting("WIRING", "WiringPicture0_0", "lawn.jpg", "dalraTo.ini")
            DefineValves()
            Assert.Equal("NET:1:1", IniValue("WIRING", "Valve0_0"))
            ' the picture settings, which the form does not carry, are kept
            Assert.Equal("lawn.jpg", IniValue("WIRING", "WiringPicture0_0"))
            ' Wiring a valve to a harness marks its unit entry as in use.
            Assert.True(GALVOLOR.GlobalData.Rain8UnitDictionary("NET:1:1").InUse)
            Dim sLayout As String = oProgram.GetPage("/layout")
            Assert.Contains("value='NET:1:2'", sLayout)
            ' Layout rows are numbered: key is the valve, assignment the area index, then the
            ' automatic and manual minutes for that row.
            Save("/layout", "key0", "NET:1:1", "assignment0", "0", "Auto0", "12", "ManualMins0", "4",
                            "key1", "NET:1:2", "assignment1", "0", "Auto1", "8", "ManualMins1", "3")
            ' The second valve assigned to area 0 is saved as that area's second zone, Valve0_1.
            Assert.Equal("NET:1:2", IniValue("ZONES", "Valve0_1"))
            Dim sDC As String = GALVOLOR.GlobalData.Rain8UnitDictionary("NET:1:2").DC
            ' The zone index is found by the valve's device code, since the layout save decides
            ' where the zone sits in the zone arrays.
            Dim iZone As Integer = Array.IndexOf(GALVOLOR.RTData.rtsZoneDeviceCode, sDC)
            Assert.True(iZone >= 0)
            Assert.Equal(0, CInt(GALVOLOR.RTData.rtiZoneArea(iZone)))
            ' rtiZoneDuration is indexed by area and then by zone.
            Assert.Equal(8, CInt(GALVOLOR.RTData.rtiZoneDuration(0, iZone)))
            Assert.Equal(3, CInt(GALVOLOR.RTData.rtiZoneManualDuration(iZone)))
        Finally
            RestoreIni(dKept)
        End Try
    End Sub

    <Fact>
    Public Sub ZoneAndProgramPagesSetMinutesAndStartTimes()
        Dim dKept = KeepIni()
        Try
            DefineValves()
            ' The zone page is fetched first, as a browser shows it before its save is posted.
            oProgram.GetPage("/zone")
            ' The valve is posted as its displayed label with the wire name and is stored as
            ' "NET:1:1".
            Save("/zone", "Valve0_0", "[NET 1 Valve 1] Front Lawn", "AutoMins0_0", "9", "ManualMins0_0", "6", "Crop0_0", "0.8")
            Assert.Equal("NET:1:1", IniValue("ZONES", "Valve0_0"))
            Assert.Equal("0.8", IniValue("ZONES", "Crop0_0"))
            Dim iZone As Integer = Array.IndexOf(GALVOLOR.RTData.rtsZoneDeviceCode, GALVOLOR.GlobalData.Rain8UnitDictionary("NET:1:1").DC)
            Assert.True(iZone >= 0)
            Assert.Equal(6, CInt(GALVOLOR.RTData.rtiZoneManualDuration(iZone)))
            Assert.Equal(9, CInt(GALVOLOR.RTData.rtiZoneDuration(0, iZone)))
            Assert.True(GALVOLOR.RTData.rtbAreaIsUsed(0))
            Dim sPage As String = Save("/program", "StartTime1_0", "7:30")
            Assert.Equal("7:30", IniValue("AREA", "startTime10"))
            ' "7:30" becomes 450 minutes after midnight: 7×60 + 30.
            Assert.Equal(450, GALVOLOR.RTData.rtiAreaStartTime(0, 0))
            Assert.Contains("7:30", sPage)
            ' half past twelve in the afternoon is 750 minutes, not past the day's end
            Save("/program", "StartTime1_0", "12:30PM")
            Assert.Equal(750, GALVOLOR.RTData.rtiAreaStartTime(0, 0))
        Finally
            RestoreIni(dKept)
        End Try
    End Sub

    <Fact>
    Public Sub RemotePageSavesCodesAndMakesAliasDevices()
        Dim dKept = KeepIni()
        Try
            DefineValves()
            Dim sDC As String = GALVOLOR.GlobalData.Rain8UnitDictionary("NET:1:1").DC
            ' The remote field name encodes the device code as the character code of its first
            ' character plus the rest; a code "J1" would post as A_74_1 and be saved as A_J1.
            Save("/remote", "DebounceInterval", "500", "A_" & Asc(sDC(0)) & "_" & sDC.Substring(1), "Q7", "A_StopAll", "Q8")
            Assert.Equal("Q7", IniValue("REMOTE", "A_" & sDC))
            Assert.Equal("Q8", IniValue("REMOTE", "A_StopAll"))
            Assert.Equal(500, GALVOLOR.RTData.rtiDebounceInterval)
            ' DeviceExists gives -1 when there is no such device; saving the code made an alias
            ' device Q7.
            Assert.True(GALVOLOR.GlobalData.hs.DeviceExists("Q7") > -1)
        Finally
            RestoreIni(dKept)
        End Try
    End Sub

    <Fact>
    Public Sub Rain8PageSavesModulesReinitialisesAndRunsCommunicationTest()
        Dim dKept = KeepIni()
        ' A loopback port that takes the driver's connection, so its sends do not wait on retries.
        Dim oSink As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        oSink.Start()
        ' The driver is pointed at the sink's port, which the OS assigned.
        Dim aFields() As String = {"Rain8NetMasterModules", "1", "Rain8NetPollOption", "1", "Rain8IP", "127.0.0.1",
                                   "Rain8Port", CStr(CType(oSink.LocalEndpoint, Net.IPEndPoint).Port), "Rain8NetDelay", "700", "Rain8NetUnits", "1"}
        Try
            Save("/rain8", aFields)
            Assert.Equal("700", IniValue("RAIN8SETUP", "Rain8NetDelay"))
            Assert.Equal(700, GALVOLOR.GlobalData.gRain8NetDelay(0))
            Assert.Equal("127.0.0.1", GALVOLOR.GlobalData.gRain8IP(0))
            Assert.Equal(1, CInt(GALVOLOR.RTData.rtiRain8NetPollOption))
            ' A single unit provides eight valves, so its entries run from NET:1:1 to NET:1:8.
            Assert.True(GALVOLOR.GlobalData.Rain8UnitDictionary.ContainsKey("NET:1:8"))
            ' The field list is sent again with clientinput=CommTest in front; Save sees
            ' clientinput first and adds no second one.
            Dim sTest As String = Save("/rain8", {"clientinput", "CommTest"}.Concat(aFields).ToArray())
            Assert.True(GALVOLOR.RTData.rtbRain8NetCommTest)
            Assert.Contains("Communications Test", sTest)
            ' Aborting on the communication test page clears the test flag and returns to the
            ' setup page.
            Dim sBack As String = oProgram.Post("/communicationtest", New Specialized.NameValueCollection From {{"abort", "Abort"}})
            Assert.False(GALVOLOR.RTData.rtbRain8NetCommTest)
            Assert.Contains("Rain8 Interface Setup", sBack)
        Finally
            ' The flag is cleared here as well, so a failed assertion does not leave the
            ' communication test running for later tests.
            GALVOLOR.RTData.rtbRain8NetCommTest = False
            RestoreIni(dKept)
            ' The sink is stopped only after InitHW2 has set the drivers up again from the
            ' restored files.
            oSink.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub SensorPageSavesWeatherSetupAndEngineUsesIt()
        Dim dKept = KeepIni()
        ' The version is saved so that Finally can put it back after the test forces version 2.
        Dim iVersion As Short = GALVOLOR.RTData.rtiVersion
        Try
            ' The download timeouts are on the page (and saved) in the Professional version only.
            GALVOLOR.RTData.rtiVersion = 2
            ' The zip code is posted back unchanged; an absent key gives "(none)", which is sent
            ' as an empty value.
            Save("/sensor", "zipCode", IniValue("Homeseer Devices", "zipcode").Replace("(none)", ""), "Latitude", "40.5", "Longitude", "-75.25",
                            "ETLimit", "60", "UseETHistory", "1", "rtbMetricTemp", "1", "weathertimeout", "30")
            Assert.Equal("40.5", IniValue("Homeseer Devices", "Latitude"))
            Assert.Equal(40.5, GALVOLOR.RTData.rtnLatitude, 3)
            Assert.Equal(-75.25, GALVOLOR.RTData.rtnLongitude, 3)
            ' An ETLimit of 60 is held as the fraction 0.6.
            Assert.Equal(0.6F, GALVOLOR.RTData.rtnETLimit, 3)
            Assert.Equal(1, CInt(GALVOLOR.RTData.rtiUseETHistoryMode))
            Assert.True(GALVOLOR.RTData.rtbMetricTemp)
            ' This passes only because version 2 was set above, so the page reads the timeout.
            Assert.Equal(30, CInt(GALVOLOR.GlobalData.gWeatherTimeout))
        Finally
            GALVOLOR.RTData.rtiVersion = iVersion
            RestoreIni(dKept)
        End Try
    End Sub

    <Fact>
    Public Sub OtherPageMultipartSaveChangesVersionAndDisplay()
        Dim dKept = KeepIni()
        Dim iVersion As Short = GALVOLOR.RTData.rtiVersion
        Dim sDatabase As String = IniValue("Homeseer Devices", "Database")
        Try
            ' Basic and Standard carry the database settings in hidden fields that a save posts back.
            If iVersion < 2 Then Assert.Contains("name ='Database' value='" & sDatabase & "'", oProgram.GetPage("/other"))
            ' An empty file field name means no file part is sent, so Nothing is never read.
            Dim sPage As String = SaveMultipart("/other", "", "", Nothing, "Version", "2", "ServerPort", CStr(oProgram.Port), "UseSQL", "3",
                                                "Database", sDatabase, "CalendarDays", "45", "StatusRefresh", "30", "HeaderHelp", "1",
                                                "LoginUsername", "gardener", "LoginPassword", "Hose-42", "StyleSheet", "ab")
            Assert.Equal("2", IniValue("Homeseer Devices", "Version"))
            ' A style sheet named "ab" (no such file) falls back to the program's own; the setup goes on past it.
            Assert.Equal("dalraTo/StyleNoBody.css", GALVOLOR.GlobalData.styleSheet)
            Assert.Equal(2, CInt(GALVOLOR.RTData.rtiVersion))
            Assert.Equal(45, CInt(GALVOLOR.GlobalData.gCalendarDays))
            Assert.Equal("gardener", GALVOLOR.GlobalData.gLoginUserName)
            Assert.Equal("Hose-42", GALVOLOR.GlobalData.gLoginPassword)
            ' the page holds a placeholder, not the password, and saving it back keeps the password
            Dim sShown As String = Text.RegularExpressions.Regex.Match(oProgram.GetPage("/other"), "value='([^']*)' name='LoginPassword'").Groups(1).Value
            Assert.NotEqual("Hose-42", sShown)
            ' The shown placeholder is posted back as the password, and the stored password must
            ' stay as it was.
            SaveMultipart("/other", "", "", Nothing, "Version", "2", "ServerPort", CStr(oProgram.Port), "UseSQL", "3", "Database", sDatabase, "LoginUsername", "gardener", "LoginPassword", sShown)
            Assert.Equal("Hose-42", GALVOLOR.GlobalData.gLoginPassword)
            Assert.Contains("name='Version' value='2' checked", sPage)
            Assert.Contains("General Status", oProgram.GetPage("/status"))
        Finally
            ' The Other page is saved again with the starting version before the files are
            ' restored, so the running program's version goes back through the page's own save.
            SaveMultipart("/other", "", "", Nothing, "Version", CStr(iVersion), "ServerPort", CStr(oProgram.Port), "UseSQL", "3", "Database", sDatabase)
            RestoreIni(dKept)
        End Try
    End Sub

    <Fact>
    Public Sub OtherPageUploadedConfigurationIsLoaded()
        Dim dKept = KeepIni()
        Try
            ' The upload is the kept dalraTo.ini with a [Touch] section added at the end.
            Dim sUpload As String = dKept("dalraTo.ini") & vbCrLf & "[Touch]" & vbCrLf & "CurrentZone=3" & vbCrLf
            ' The Replace adds CALENDARDAYS=33 right after the header only where the header is
            ' written exactly in upper case.
            sUpload = sUpload.Replace("[HOMESEER DEVICES]", "[HOMESEER DEVICES]" & vbCrLf & "CALENDARDAYS=33")
            SaveMultipart("/other", "IniUpload", "Uploaded.ini", Text.Encoding.ASCII.GetBytes(sUpload))
            ' The uploaded file is stored under Config/Alternate with its own name, and
            ' ConfigFolder is set to that name without .ini.
            Assert.True(File.Exists(Path.Combine(oProgram.DataPath, "Config", "Alternate", "Uploaded.ini")))
            Assert.Equal(33, CInt(GALVOLOR.GlobalData.gCalendarDays))
            Assert.Equal("Uploaded", IniValue("Homeseer Devices", "ConfigFolder"))
        Finally
            RestoreIni(dKept)
        End Try
    End Sub

    <Fact>
    Public Sub OtherPageDownloadsUpdateFromPostedUrl()
        ' Served by the program itself: a file whose version starts with "2." (the xunit core).
        Dim sServed As String = Path.Combine(oProgram.DataPath, "HTML", "dalraTo", "update.jpg")
        ' The downloaded update lands in this file in the data folder.
        Dim sUpdate As String = Path.Combine(oProgram.DataPath, "~update")
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "xunit.core.dll"), sServed, True)
        ' the update the version check offers (as the Other page lists it)
        Dim sUrl As String = "http://localhost:" & oProgram.Port & "/dalraTo/update.jpg"
        GALVOLOR.GlobalData.hs.SetDeviceString(GALVOLOR.RTData.rtsHouseCode & 94, "<font color='red'>2.9.9<br><a href=" & sUrl & ">Update</a><br></font>")
        Try
            ' Posting restart with the offered URL makes the page download the file and flag a
            ' restart.
            Dim sPage As String = SaveMultipart("/other", "", "", Nothing, "restart", sUrl)
            Assert.Contains("Updating and Reinitializing", sPage)
            ' The downloaded file must have the same length as the served file.
            Assert.Equal(New FileInfo(sServed).Length, New FileInfo(sUpdate).Length)
            Assert.True(GALVOLOR.RTData.rtbRestart)
            ' The tray poll reports the restart flag the download set.
            Assert.Contains("Restart=True", oProgram.GetPage("/tray?Acknowledge=False"))
        Finally
            ' The flag and both files are cleared in Finally so that later tests and the tray do
            ' not see a pending restart.
            GALVOLOR.RTData.rtbRestart = False
            File.Delete(sUpdate)
            File.Delete(sServed)
        End Try
    End Sub

    <Fact>
    Public Sub XapPageSavesReportingCheckboxes()
        Dim dKept = KeepIni()
        Try
            ' A save with no fields comes first; the first key of the reporting dictionary then
            ' names the checkbox posted next.
            Dim sPage As String = Save("/xap")
            Dim sDC As String = GALVOLOR.RTData.rtoXapReportingDictionary.Keys.First().ToUpper
            sPage = Save("/xap", "BSC_" & sDC, "1")
            Assert.Equal("1", IniValue("XAP_STATUS", "BSC_" & sDC))
            ' Checking BSC for the first key sets that entry's BSC flag in the running program.
            Assert.True(GALVOLOR.RTData.rtoXapReportingDictionary.First().Value.BSC)
            Assert.Contains("name='BSC_" & sDC & "'", sPage)
        Finally
            RestoreIni(dKept)
        End Try
    End Sub

    <Fact>
    Public Sub PictureEntryUploadLandsInPicturesAndMakesThumbnail()
        Dim dKept = KeepIni()
        Try
            DefineValves()
            oProgram.GetPage("/zone")
            Save("/zone", "Valve0_0", "[NET 1 Valve 1] Front Lawn", "AutoMins0_0", "9")
            Dim sDC As String = GALVOLOR.GlobalData.Rain8UnitDictionary("NET:1:1").DC
            ' clientinput carries "D" plus the encoded device code to name the zone the upload is
            ' for; the picture is saved under the wire name with the space made an underscore.
            SaveMultipart("/pictureentry", "tempfile", "lawn.jpg", Jpeg(), "clientinput", "D" & GALVOLOR.Rain8Module.EncodeDevice(sDC))
            Dim sPicture As String = Path.Combine(oProgram.DataPath, "HTML", "dalraTo", "Pictures", "Front_Lawn.jpg")
            Assert.True(File.Exists(sPicture))
            Assert.Equal(90, CInt(GALVOLOR.GlobalData.PictureDictionary("Front Lawn").WIDTH))
            Dim iZone As Integer = Array.IndexOf(GALVOLOR.RTData.rtsZoneDeviceCode, sDC)
            Dim sThumb As String = Path.Combine(oProgram.DataPath, "HTML", "dalraTo", "Buttons", "Z" & iZone & ".jpg")
            ' The zone's thumbnail, named Z plus the zone index, is deleted so the next plain save
            ' of the page must make it again.
            File.Delete(sThumb)
            Save("/pictureentry")
            Assert.True(File.Exists(sThumb))
        Finally
            RestoreIni(dKept)
        End Try
    End Sub

    <Fact>
    Public Sub RegistrationPageSavesZipCodeItShows()
        Dim dKept = KeepIni()
        Try
            ' A zip that is not five digits gets the "?????" mark without asking the lookup server.
            Dim sPage As String = oProgram.Post("/registration", New Specialized.NameValueCollection From {{"zipcode", "123"}})
            ' GetIniSetting reads back what the registration page saved for the zip code.
            Assert.Equal("?????", GALVOLOR.GlobalData.hs.GetIniSetting("Homeseer Devices", "ZipCode", "", "dalraTo.ini"))
            Assert.Contains("value='?????'", sPage)
        Finally
            RestoreIni(dKept)
        End Try
    End Sub

    ' ---------------------------------------------------------------- the interview

    ''' <summary>Posts the shown interview step back with its progress boxes and Advance button.</summary>
    Private Function InterviewAdvance(ByVal sPage As String, ParamArray aFields() As String) As String
        ' Every InterviewDoneN box shown checked is posted back as 1, because an unchecked box is
        ' absent from a form post and the step's progress would be lost.
        Dim aAll As New List(Of String) From {"clientinput", "yes", "interview", InterviewTitle(sPage), "UpdateButton", "Advance"}
        For Each oMatch As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(sPage, "name='(InterviewDone\d+)' checked")
            aAll.AddRange({oMatch.Groups(1).Value, "1"})
        Next
        aAll.AddRange(aFields)
        Return Save("/interview", aAll.ToArray())
    End Function

    Private Function InterviewTitle(ByVal sPage As String) As String
        ' The step title comes from the hidden interview field; a page without it gives "".
        Return Text.RegularExpressions.Regex.Match(sPage, "name='interview' value='([^']*)'").Groups(1).Value
    End Function

    <Fact>
    Public Sub InterviewRunsFromFirstStepToLastAndStepsSave()
        Dim dKept = KeepIni()
        Dim iVersion As Short = GALVOLOR.RTData.rtiVersion
        Dim sDatabase As String = IniValue("Homeseer Devices", "Database")
        Try
            ' "start again" takes the interview back to its first step.
            Dim sPage As String = Save("/interview", "interview", "start again")
            Dim lTitles As New List(Of String)
            Do
                Dim sTitle As String = InterviewTitle(sPage)
                ' The walk stops when a title comes back, which happens at the last step, or after
                ' 61 steps as a guard against a loop.
                If lTitles.Contains(sTitle) OrElse lTitles.Count > 60 Then Exit Do
                lTitles.Add(sTitle)
                Select Case sTitle
                    ' The steps that need answers get them here; every other step is advanced as
                    ' shown.
                    Case "Version Configuration" : sPage = InterviewAdvance(sPage, "Version", "2")
                    Case "Sprinkler Valve Control Hardware" : sPage = InterviewAdvance(sPage, "Hardware_Rain8Net", "1", "Hardware_Rain8NetMasters", "1")
                    Case "ET Computation" : sPage = InterviewAdvance(sPage, "ETLimit", "70", "UseETHistory", "1")
                    Case "Database" : sPage = InterviewAdvance(sPage, "UseSQL", "3", "Database", sDatabase)
                    Case Else : sPage = InterviewAdvance(sPage)
                End Select
            Loop
            Assert.Equal("Load Sample Configuration", lTitles.First())
            Assert.Contains("Syringing Control", lTitles)
            Assert.Contains("Redundancy and Backup", lTitles)
            Assert.Equal("Rain8 EPROM", lTitles.Last())
            Assert.True(GALVOLOR.GlobalData.gInterviewComplete)
            Assert.Equal(0.7F, GALVOLOR.RTData.rtnETLimit, 3)
            Assert.Contains("value='70' name='ETLimit'", oProgram.GetPage("/sensor"))
            ' step 24 unchecked and done again: the steps after it keep their done state
            sPage = InterviewAdvance(InterviewAdvance(sPage.Replace("name='InterviewDone24' checked", "name='InterviewDone24'")))
            ' Redoing step 24 left the done mark of the later step 30 in place.
            Assert.Equal("1", IniValue("Interview", "InterviewDone30", "dalraTo_Interview.ini"))
        Finally
            SaveMultipart("/other", "", "", Nothing, "Version", CStr(iVersion), "ServerPort", CStr(oProgram.Port), "UseSQL", "3", "Database", sDatabase)
            RestoreIni(dKept)
        End Try
    End Sub

    <Fact>
    Public Sub InterviewStayKeepsTheStepAndExitEndsIt()
        Dim dKept = KeepIni()
        Try
            Dim sPage As String = Save("/interview", "interview", "start again")
            Assert.Equal("Load Sample Configuration", InterviewTitle(sPage))
            ' Stay posts the current title back and shows the same step again.
            sPage = Save("/interview", "interview", "Load Sample Configuration", "StayButton", "Stay")
            Assert.Equal("Load Sample Configuration", InterviewTitle(sPage))
            Assert.Equal("Version Configuration", InterviewTitle(InterviewAdvance(sPage)))
            Assert.Contains("Zone Status", Save("/interview", "ExitButton", "Exit Interview"))
            ' Exiting the interview sets the done mark 50.
            Assert.Equal("1", GALVOLOR.GlobalData.hs.GetIniSetting("Interview", "InterviewDone50", "", "dalraTo_Interview.ini"))
        Finally
            RestoreIni(dKept)
        End Try
    End Sub

    <Fact>
    Public Sub InterviewPictureUploadKeepsTheProgressOfEarlierSteps()
        Dim dKept = KeepIni()
        Dim iVersion As Short = GALVOLOR.RTData.rtiVersion
        Dim sDatabase As String = IniValue("Homeseer Devices", "Database")
        Try
            Dim sPage As String = Save("/interview", "interview", "start again")
            ' At most eleven advances are made to reach Picture Entry; every pass posts the
            ' version and hardware answers, and steps that do not use them ignore them.
            For i As Integer = 0 To 10
                If InterviewTitle(sPage) = "Picture Entry" Then Exit For
                sPage = InterviewAdvance(sPage, "Version", "2", "Hardware_Rain8Net", "1", "Hardware_Rain8NetMasters", "1")
            Next
            Assert.Equal("Picture Entry", InterviewTitle(sPage))
            DefineValves()
            Save("/zone", "Valve0_0", "[NET 1 Valve 1] Front Lawn", "AutoMins0_0", "9")
            ' The done marks 0 to 50 are read before the upload so that they can be compared
            ' afterwards.
            Dim aDone = Enumerable.Range(0, 51).Select(Function(i) IniValue("Interview", "InterviewDone" & i, "dalraTo_Interview.ini")).ToArray()
            Dim sPicture As String = Path.Combine(oProgram.DataPath, "HTML", "dalraTo", "Pictures", "Front_Lawn.jpg")
            File.Delete(sPicture)
            ' The picture is posted to the interview page itself, with page=Interview, instead of
            ' to the Picture Entry page.
            SaveMultipart("/interview", "tempfile", "lawn.jpg", Jpeg(), "clientinput", "D" & GALVOLOR.Rain8Module.EncodeDevice(GALVOLOR.GlobalData.Rain8UnitDictionary("NET:1:1").DC), "page", "Interview")
            Assert.True(File.Exists(sPicture))
            Assert.Equal("1", aDone(1))
            ' The upload must leave every done mark exactly as it was.
            Assert.Equal(aDone, Enumerable.Range(0, 51).Select(Function(i) IniValue("Interview", "InterviewDone" & i, "dalraTo_Interview.ini")).ToArray())
            Assert.Equal("Picture Entry", InterviewTitle(oProgram.GetPage("/interview")))
        Finally
            SaveMultipart("/other", "", "", Nothing, "Version", CStr(iVersion), "ServerPort", CStr(oProgram.Port), "UseSQL", "3", "Database", sDatabase)
            RestoreIni(dKept)
        End Try
    End Sub

    <Fact>
    Public Sub InterviewLoadsSampleScenario()
        Dim dKept = KeepIni()
        ' The sample has no ServerPort: keep clear of the engine's whole-minute check of the web
        ' server, which would move it to the default port while the sample is loaded.
        If Now.Second >= 55 Then Threading.Thread.Sleep((62 - Now.Second) * 1000)
        Try
            Dim sPage As String = Save("/interview", "Scenario", "2")
            Assert.Contains("Zone Status", sPage)
            Assert.Equal("Front", IniValue("AREA", "AreaName0"))
            Assert.Equal("Front", GALVOLOR.GlobalData.gAreaName(0))
            Assert.Equal("0", IniValue("Interview", "InterviewDone0", "dalraTo_Interview.ini"))
        Finally
            ' Restore on the Other page puts back the configuration that was in use before the
            ' sample was loaded, before the files are restored.
            SaveMultipart("/other", "", "", Nothing, "RestoreConfig", "Restore")
            RestoreIni(dKept)
        End Try
    End Sub
End Class
