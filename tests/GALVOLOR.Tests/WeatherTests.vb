Imports System.Collections.Specialized
Imports System.Net
Imports System.Text.RegularExpressions

''' <summary>
''' Runs the WebServices stand-in for the weather tests and points the framework's default web
''' proxy at it, which is what http_proxy does for the program under Mono: every outside URL the
''' program downloads goes to the stand-in, loopback addresses go direct.
''' </summary>
Public Class WebServicesStandIn
    Implements IDisposable

    Public ReadOnly Server As WebServices.WebServicesServer
    ''' <summary>
    ''' Each fixture instance gets its own file name, since the "N" GUID format is 32 hex digits
    ''' with no hyphens, so two runs never share a weather file. Dispose deletes it.
    ''' </summary>
    Public ReadOnly WeatherFile As String = Path.Combine(Path.GetTempPath(), "dalraTo-weather-" & Guid.NewGuid().ToString("N") & ".txt")
    ''' <summary>
    ''' Holds every key set so far. SetWeather rewrites the whole file from it, so earlier keys stay
    ''' in the file after later calls. xUnit shares one fixture across the class, so a key set by
    ''' one test (Stations, say) is still there in the next test unless that test overwrites it.
    ''' </summary>
    Private ReadOnly oWeather As New Dictionary(Of String, String)
    ''' <summary>
    ''' Read at construction, before the constructor replaces the default proxy, so Dispose can put
    ''' back whatever proxy was in place when this fixture was made.
    ''' </summary>
    Private ReadOnly oKeptProxy As IWebProxy = WebRequest.DefaultWebProxy

    Public Sub New()
        ' Written before the server is created, so the file already exists with a TemperatureF
        ' line when the server is given its path. Tests that expect a fresh reading set a value
        ' other than this 72.
        SetWeather("TemperatureF", "72")
        Server = New WebServices.WebServicesServer(0, WeatherFile)
        Server.Start()
        ' Must follow Start because the address is built from Server.Port. No port number is fixed
        ' anywhere in these tests.
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:" & Server.Port)
    End Sub

    ''' <summary>Sets one line of the weather file the stand-in computes its answers from.</summary>
    Public Sub SetWeather(ByVal sKey As String, ByVal sValue As String)
        ' The indexer adds or replaces, so setting a key twice leaves one line holding the newer
        ' value.
        oWeather(sKey) = sValue
        ' One Key=Value line per key. For example, SetWeather("Humidity", "47") leaves
        ' TemperatureF=72 and Humidity=47 in the file.
        File.WriteAllLines(WeatherFile, oWeather.Select(Function(kv) kv.Key & "=" & kv.Value))
    End Sub

    ''' <summary>
    ''' The proxy goes back to the one these tests found (the shared fixture's stand-in on this
    ''' machine): the program runs on after these tests with the weather sources they chose, and
    ''' its downloads (the daily update check too) must still reach a stand-in, not go outside nor
    ''' wait out their timers on this stopped one.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' The proxy goes back first and the server stops after, so downloads started from here on
        ' are not aimed at a server that is shutting down.
        WebRequest.DefaultWebProxy = oKeptProxy
        Server.Stop()
        File.Delete(WeatherFile)
    End Sub
End Class

''' <summary>
''' xUnit runs this class in the "Program" collection, which shares the ProgramFixture passed to the
''' constructor. Tests in one collection do not run in parallel with each other, so they can change
''' the program's global state in turn.
''' </summary>
<Collection("Program")>
Public Class WeatherTests
    Implements IClassFixture(Of WebServicesStandIn)

    Private ReadOnly oProgram As ProgramFixture
    Private ReadOnly oStandIn As WebServicesStandIn

    ''' <summary>
    ''' xUnit creates a new instance for each test, so StartTrial and the edition check run before
    ''' every test. The program and the WebServicesStandIn fixtures are shared, not rebuilt.
    ''' </summary>
    Public Sub New(ByVal fixture As ProgramFixture, ByVal standIn As WebServicesStandIn)
        oProgram = fixture
        oStandIn = standIn
        oProgram.StartTrial()
        ' The weather runs in the Professional edition, chosen in the interview's first step.
        If GALVOLOR.RTData.rtiVersion <> 2 Then oProgram.Post("/interview", New NameValueCollection From {{"Interview", "Version Configuration"}, {"Version", "2"}})
    End Sub

    ''' <summary>Saves the Weather Setup page as a browser would, with some fields changed.</summary>
    Private Sub SaveSensorPage(ByVal colChanges As NameValueCollection)
        ' The current page supplies the value of every field the test does not change, so the post
        ' carries the program's present settings plus colChanges.
        Dim sPage As String = oProgram.GetPage("/sensor")
        Dim colForm As New NameValueCollection
        For Each oTag As Match In Regex.Matches(sPage, "<input\b[^>]*>", RegexOptions.IgnoreCase)
            ' Attribute returns an empty string when there is no type attribute, so such an input
            ' is kept and posted like a text field.
            Dim sType As String = Attribute(oTag.Value, "type").ToLower
            If sType = "button" OrElse sType = "submit" Then Continue For
            ' Unchecked radios and checkboxes are left out, as a browser leaves them out. Within a
            ' radio group, only the checked one supplies the name's value. The pattern needs
            ' whitespace before "checked".
            If (sType = "radio" OrElse sType = "checkbox") AndAlso Not Regex.IsMatch(oTag.Value, "\schecked", RegexOptions.IgnoreCase) Then Continue For
            ' Setting by name replaces any earlier input of the same name, so the last one on the
            ' page wins.
            colForm(Attribute(oTag.Value, "name")) = Attribute(oTag.Value, "value")
        Next
        ' Only selects whose name is in single quotes are found. Group 2 is the option list:
        ' Singleline lets it span lines, and the lazy match stops at the first closing tag.
        For Each oSelect As Match In Regex.Matches(sPage, "<select[^>]*name='([^']*)'[^>]*>(.*?)</select>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            ' Only an option tag that begins "<option selected" counts. Its displayed text,
            ' HTML-decoded and trimmed, is posted rather than any value attribute. A select with
            ' no such option is not posted at all.
            Dim oSelected As Match = Regex.Match(oSelect.Groups(2).Value, "<option selected[^>]*>([^<]*)<", RegexOptions.IgnoreCase)
            If oSelected.Success Then colForm(oSelect.Groups(1).Value) = WebUtility.HtmlDecode(oSelected.Groups(1).Value).Trim
        Next
        ' Applied last, so the changes override the page's values. Keys that the page does not
        ' have are added.
        For Each sKey As String In colChanges.AllKeys
            colForm(sKey) = colChanges(sKey)
        Next
        ' Encoded the way a browser does it (upper-case %XX).
        Using oClient As New WebClient()
            oClient.Headers(HttpRequestHeader.ContentType) = "application/x-www-form-urlencoded"
            ' Keys keep colForm's order. EscapeDataString encodes a space as %20, not +. For
            ' example, {"StationID_0", "Weather Station"} becomes StationID_0=Weather%20Station.
            oClient.UploadString("http://localhost:" & oProgram.Port & "/sensor", String.Join("&", colForm.AllKeys.Select(Function(k) Uri.EscapeDataString(k) & "=" & Uri.EscapeDataString(colForm(k)))))
        End Using
    End Sub

    Private Shared Function Attribute(ByVal sTag As String, ByVal sName As String) As String
        ' Requires whitespace before the name and a quoted value. Group 2 catches single quotes
        ' and group 3 double quotes. Only one of them can match, so concatenating them yields that
        ' value, and no match yields an empty string. Unquoted values are not read. For example,
        ' name from <input type='text' name='zipCode'> gives zipCode.
        Dim oValue As Match = Regex.Match(sTag, "\s" & sName & "\s*=\s*('([^']*)'|""([^""]*)"")", RegexOptions.IgnoreCase)
        Return WebUtility.HtmlDecode(oValue.Groups(2).Value & oValue.Groups(3).Value)
    End Function

    ''' <summary>Calls the engine's download step (each call starts a download or parses the one that came back) until bDone.</summary>
    Private Shared Function Polled(ByVal oStep As Action, ByVal bDone As Func(Of Boolean)) As Boolean
        ' At most 50 rounds with 200 ms sleeps, so about 10 s plus the steps' own time. Returning
        ' False lets Assert.True fail instead of the test hanging. The step runs before each
        ' check.
        For i As Integer = 1 To 50
            oStep()
            If bDone() Then Return True
            Threading.Thread.Sleep(200)
        Next
        Return False
    End Function

    Private Shared Function StatusText(ByVal iDevice As Integer) As String
        ' The device key is the house code string with the decimal device number appended.
        Return GALVOLOR.GlobalData.hs.DeviceString(GALVOLOR.RTData.rtsHouseCode & iDevice)
    End Function

    <Fact>
    Public Sub ZipSetupSavesLocationEvapAndStations()
        ' All four values are in the weather file before the save, because the assertions below
        ' expect the saved ini to hold them.
        oStandIn.SetWeather("Latitude", "41.25")
        oStandIn.SetWeather("Longitude", "95.93")
        oStandIn.SetWeather("Evap", "0.5,0.8,2.0,4.0,6.0,7.5,7.0,6.0,4.0,2.0,1.0,0.5")
        oStandIn.SetWeather("Stations", "KOMA;Eppley Airfield,KOFF;Offutt")
        SaveSensorPage(New NameValueCollection From {{"zipCode", "68102"}})
        ' Upper-casing makes the checks ignore case. "KOMA;Eppley Airfield" in the Stations line
        ' is checked as KOMA=EPPLEY AIRFIELD.
        Dim sIni As String = oProgram.Ini("dalraTo.ini").ToUpper
        Assert.Contains("ZIPCODE=68102", sIni)
        Assert.Contains("LATITUDE=41.25", sIni)
        Assert.Contains("LONGITUDE=95.93", sIni)
        Assert.Contains("EVAP=0.5,0.8,2.0,4.0,6.0,7.5,7.0,6.0,4.0,2.0,1.0,0.5", sIni)
        Assert.Contains("KOMA=EPPLEY AIRFIELD", sIni)
        ' Evap holds twelve values. Index 4 returning 4.0, the fourth value rather than the fifth
        ' (6.0), shows that rtnMonthET0 is indexed from 1 by month.
        Assert.Equal(4.0F, GALVOLOR.RTData.rtnMonthET0(4))
    End Sub

    <Fact>
    Public Sub ZipSetupWithoutStationsAsksTheStationFinder()
        oStandIn.SetWeather("Stations", "KFND;Finder Field")
        oStandIn.SetWeather("SetupStations", "")
        SaveSensorPage(New NameValueCollection From {{"zipCode", "30301"}})
        Assert.Contains("KFND=FINDER FIELD", oProgram.Ini("dalraTo.ini").ToUpper)
        ' Maps the station name back to its ID, the reverse of the ini line KFND=Finder Field.
        Assert.Equal("KFND", GALVOLOR.RTData.rtoStationDictionary("Finder Field"))
    End Sub

    <Fact>
    Public Sub AwsStationFeedReachesSensors()
        oStandIn.SetWeather("Stations", "KAWS;Weather Station")
        SaveSensorPage(New NameValueCollection From {{"zipCode", "20010"}})
        ' The first save loads the stations for the zip code. This one selects the station by its
        ' name, not by its ID KAWS.
        SaveSensorPage(New NameValueCollection From {{"CurrentWeatherSource", "0"}, {"StationID_0", "Weather Station"}, {"WeatherSensorSource0", "0"}})
        ' Changed after both saves from the fixture's 72, so the poll succeeds only after a new
        ' download.
        oStandIn.SetWeather("TemperatureF", "81")
        Assert.True(Polled(Sub() GALVOLOR.WeatherAWS.GetAWS(0), Function() GALVOLOR.RTData.rtoTemperatureSensor.Current = "81"))
        Assert.Contains("(KAWS)", StatusText(69))
    End Sub

    <Fact>
    Public Sub AwsZipFeedReachesSensors()
        SaveSensorPage(New NameValueCollection From {{"CurrentWeatherSource", "3"}, {"WeatherSensorSource1", "0"}})
        ' Set after the save, so reaching 47 proves a download made under source 3.
        oStandIn.SetWeather("Humidity", "47")
        Assert.True(Polled(Sub() GALVOLOR.WeatherAWS.GetAWS(0), Function() GALVOLOR.RTData.rtoHumiditySensor.Current = "47"))
        ' the Weather page does not wait for the station slots that AWS-Zip leaves unused
        Dim dAsked As Date = Now
        oProgram.Post("/weather", New NameValueCollection From {{"feedbackshowing", "1"}})
        Assert.InRange((Now - dAsked).TotalSeconds, 0, 15)
        ' The AWS-Zip page shows no station lists; a save of it keeps the stored stations.
        GALVOLOR.GlobalData.hs.SaveIniSetting("Homeseer Devices", "StationID0", "KAWS", "dalraTo.ini")
        ' An empty change set posts only what the page itself shows, so StationID0 survives only
        ' if the save keeps values that the page does not show.
        SaveSensorPage(New NameValueCollection)
        Assert.Contains("STATIONID0=KAWS", oProgram.Ini("dalraTo.ini").ToUpper)
    End Sub

    <Fact>
    Public Sub WeatherUndergroundStationReachesSensors()
        SaveSensorPage(New NameValueCollection From {{"CurrentWeatherSource", "1"}, {"WUStationID_0", "KWUTEST"}, {"WeatherSensorSource7", "0"}, {"WeatherSensorSource6", "0"}})
        oStandIn.SetWeather("SolarWm2", "620")
        oStandIn.SetWeather("UV", "7")
        ' UV is checked once, after radiation shows 620, so it must arrive with the same download.
        Assert.True(Polled(Sub() GALVOLOR.WeatherUnderground.GetWU(0), Function() GALVOLOR.RTData.rtoRadiationSensor.Current = "620"))
        Assert.Equal("7", GALVOLOR.RTData.rtoUVSensor.Current)
        Assert.Contains("(KWUTEST)", StatusText(79))
    End Sub

    <Fact>
    Public Sub NwsForecastReachesForecastSensors()
        SaveSensorPage(New NameValueCollection From {{"WeatherSource", "0"}, {"WeatherSensorSource9", "1"}, {"WeatherSensorSource11", "1"}})
        oStandIn.SetWeather("HighF", "70,71,72,73,74")
        oStandIn.SetWeather("PopPercent", "5,15,25,35,45")
        ' The five comma-separated HighF values come back joined with "|".
        Assert.True(Polled(Sub() GALVOLOR.WeatherNWSModule.GetNWS(), Function() GALVOLOR.RTData.rtoForecastMaxSensor.Current = "70|71|72|73|74"))
        Assert.Equal("5|15|25|35|45", GALVOLOR.RTData.rtoForecastRainSensor.Current)
        ' The forecast inhibit reads the chance of rain back from the status device.
        Assert.Equal(25.0F, GALVOLOR.Database.ForecastedRainProbability(0, 3))
    End Sub

    <Fact>
    Public Sub WeatherUndergroundForecastReachesForecastSensors()
        SaveSensorPage(New NameValueCollection From {{"WeatherSource", "1"}, {"strCodeArea", "20001"}, {"strLicense", "TESTKEY"}, {"WeatherSensorSource10", "1"}, {"WeatherSensorSource12", "1"}})
        oStandIn.SetWeather("LowF", "40,41,42,43,44")
        oStandIn.SetWeather("Conditions", "rain,clear,snow,cloudy,sunny")
        Assert.True(Polled(Sub() GALVOLOR.WUForecast.GetWeatherWUFORECAST(), Function() GALVOLOR.RTData.rtoForecastMinSensor.Current = "40|41|42|43|44"))
        ' By position, the conditions map to icons: rain 12, clear 32, snow 41, cloudy 26, sunny
        ' 34.
        Assert.Equal("12|32|41|26|34", GALVOLOR.RTData.rtoForecastIconSensor.Current)
    End Sub

    <Fact>
    Public Sub AccuWeatherForecastReachesForecastSensors()
        SaveSensorPage(New NameValueCollection From {{"WeatherSource", "2"}, {"strCodeArea", "20001"}, {"WeatherSensorSource9", "1"}, {"WeatherSensorSource11", "1"}, {"WeatherSensorSource3", "1"}})
        oStandIn.SetWeather("HighF", "50,59,68,77,86")
        ' The feed's forecast rain (a quarter inch for a 100% chance) comes back as inches x 100.
        oStandIn.SetWeather("PopPercent", "0,20,40,80,40")
        oStandIn.SetWeather("WindMph", "4")
        Assert.True(Polled(Sub() GALVOLOR.AccuWeather.GetWeatherACCUWEATHER(), Function() GALVOLOR.RTData.rtoForecastMaxSensor.Current = "50|59|68|77|86"))
        Assert.Equal("0|5|10|20|10", GALVOLOR.RTData.rtoForecastRainSensor.Current)
        Assert.Equal("4", GALVOLOR.RTData.rtoWindSensor.Current)
    End Sub

    <Fact>
    Public Sub EpaUvReachesUvSensor()
        SaveSensorPage(New NameValueCollection From {{"zipCode", "20011"}, {"WeatherSensorSource6", "10"}})
        ' Twenty-four hourly values, h Mod 12: 0 to 11 twice. At 13:00 the expected value is 1.
        oStandIn.SetWeather("UVHourly", String.Join(",", Enumerable.Range(0, 24).Select(Function(h) CStr(h Mod 12))))
        ' ShortDate follows the current culture, so the expected date text matches only if the
        ' program formats dates under the same culture.
        Dim sShown As String = ">" & (Now.Hour Mod 12) & " <small><font color='gray'>(EPA)</font></small><br><small>for " & FormatDateTime(Now, DateFormat.ShortDate) & "<"
        Assert.True(Polled(Sub() GALVOLOR.WeatherEPAModule.GetEPA(), Function() StatusText(78).Contains(sShown)), StatusText(78))
    End Sub

    <Fact>
    Public Sub WeatherHawkStationReachesSensors()
        ' The station's address is the WebServicesServer's own port, so the same local server
        ' answers the station queries too.
        SaveSensorPage(New NameValueCollection From {{"WeatherHawkIP", "127.0.0.1:" & oStandIn.Server.Port}, {"WeatherSensorSource1", "5"}, {"WeatherSensorSource3", "5"}, {"WeatherSensorSource2", "5"}, {"rtbMetricWind", "1"}, {"rtbMetricRain", "1"}})
        oStandIn.SetWeather("Humidity", "52")
        oStandIn.SetWeather("WindMph", "10")
        oStandIn.SetWeather("ETTodayIn", "0.05")
        ' Worked numbers for the asserts: 10 mph × 1.609 = 16.09 km/h, shown as 16; 0.05 in × 25.4
        ' = 1.27 mm.
        Try
            Assert.True(Polled(Sub() GALVOLOR.LocalWeather.GetWeatherHawk(), Function() GALVOLOR.RTData.rtoHumiditySensor.Current = "52"))
            Assert.Contains("(WH)", StatusText(71))
            ' the station's 10 mph is shown in km/h
            Assert.Equal("16", GALVOLOR.RTData.rtoWindSensor.Current)
            ' and its 0.05 in of ET in mm
            Assert.Equal("1.27", GALVOLOR.RTData.rtoETSensor.Current)
        Finally
            ' Runs even on failure, so later tests in the shared program do not inherit metric
            ' units or this sensor source.
            SaveSensorPage(New NameValueCollection From {{"rtbMetricWind", "0"}, {"rtbMetricRain", "0"}, {"WeatherSensorSource2", "7"}})
        End Try
    End Sub

    <Fact>
    Public Sub CsvFileLastRecordReachesSensors()
        Dim sCsv As String = Path.Combine(oProgram.DataPath, "Data", "weather.csv")
        ' The header names four columns. Counting from 1, WindDC 3 and RainDC 4 pick 9 and 0.25
        ' from the last record, 10:05, not 4 and 0.1 from the 10:00 record.
        File.WriteAllText(sCsv, "Date,Time,Wind,Rain" & vbCrLf & "2024-05-01,10:00,4,0.1" & vbCrLf & "2024-05-01,10:05,9,0.25" & vbCrLf)
        SaveSensorPage(New NameValueCollection From {{"CSVPath", sCsv}, {"usecsvlastrecord", "1"}, {"CSVDelimiter", ","}, {"WeatherSensorSource3", "6"}, {"WindDC", "3"},
                                                     {"WeatherSensorSource4", "6"}, {"RainDC", "4"}, {"WeatherSensorInterval4", "4"}})
        Try
            ' Called once with no polling: the file is local and the asserts read the result
            ' straight after.
            GALVOLOR.LocalWeather.GetCSVWeather2()
            Assert.Equal("9", GALVOLOR.RTData.rtoWindSensor.Current)
            Assert.Contains("(csv)", StatusText(67))
            ' an incremental rain column is read from the delimited line too
            Assert.Equal("0.25", GALVOLOR.RTData.rtoRainSensor.Current)
        Finally
            ' Puts back the rain source and interval changed above.
            SaveSensorPage(New NameValueCollection From {{"WeatherSensorSource4", "0"}, {"WeatherSensorInterval4", "1"}})
        End Try
    End Sub

    <Fact>
    Public Sub DailyEtIsTheLargestDayOfHourlyReadings()
        ' Hourly ET as the engine logs it (x 10000): two days ago 24 x 0.01, yesterday 0.05 first
        ' and then 23 x 0.01.
        Dim dFirst As Date = Today.AddDays(-2)
        Using cn As New Mono.Data.Sqlite.SqliteConnection("Data Source=" & GALVOLOR.GlobalData.gTemperatureDatabase)
            cn.Open()
            ' Forty-eight hourly rows start at midnight two days ago. Row 24, the first hour of
            ' yesterday, holds 500, which is 0.05, and the rest hold 100, which is 0.01.
            For iHour As Integer = 0 To 47
                Using cmd As New Mono.Data.Sqlite.SqliteCommand("INSERT INTO Sensors (SampleDate, ETHour) VALUES (@d, @e)", cn)
                    ' This text format sorts in time order, which the delete range below depends
                    ' on.
                    cmd.Parameters.AddWithValue("@d", dFirst.AddHours(iHour).ToString("yyyy-MM-dd HH:mm:ss"))
                    cmd.Parameters.AddWithValue("@e", If(iHour = 24, 500, 100))
                    cmd.ExecuteNonQuery()
                End Using
            Next
            Try
                ' The daily sums are 24 × 0.01 = 0.24 and 0.05 + 23 × 0.01 = 0.28. The larger one,
                ' 0.28, is expected, compared to 4 decimal places.
                Assert.Equal(0.28F, GALVOLOR.Database.ETMaxDailyET(2), 4)
            Finally
                ' The range runs from midnight two days ago to today's midnight, so it removes all
                ' 48 inserted rows (the last is yesterday 23:00), along with any other rows in
                ' those two days.
                Using cmd As New Mono.Data.Sqlite.SqliteCommand("DELETE FROM Sensors WHERE SampleDate >= @a AND SampleDate < @b", cn)
                    cmd.Parameters.AddWithValue("@a", dFirst.ToString("yyyy-MM-dd HH:mm:ss"))
                    cmd.Parameters.AddWithValue("@b", Today.ToString("yyyy-MM-dd HH:mm:ss"))
                    cmd.ExecuteNonQuery()
                End Using
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub StaleForecastIsNoticedAfterForecastTimeout()
        SaveSensorPage(New NameValueCollection From {{"WeatherSource", "0"}, {"forecasttimeout", "90"}})
        oStandIn.SetWeather("LowF", "30,31,32,33,34")
        ' First waits until a forecast download has turned the device on.
        Assert.True(Polled(Sub() GALVOLOR.WeatherNWSModule.GetNWS(), Function() GALVOLOR.GlobalData.hs.isOn(GALVOLOR.RTData.rtsHouseCode & 87)))
        ' Moved 91 minutes back, one past the 90-minute timeout, so BackupWeather finds the
        ' forecast stale without the test waiting.
        GALVOLOR.GlobalData.gLastForecast = Now.AddMinutes(-91)
        GALVOLOR.Sprinklers.BackupWeather()
        Assert.False(GALVOLOR.GlobalData.hs.isOn(GALVOLOR.RTData.rtsHouseCode & 87))
        ' The trace lines are joined so that one Contains can search all of them.
        Assert.Contains("Internet Forecast has not been received for 90 minutes", String.Join("|", GALVOLOR.GlobalData.gTrace))
    End Sub

    <Fact>
    Public Sub WeatherPageShowsEachConfiguredSource()
        oStandIn.SetWeather("Latitude", "38.9")
        oStandIn.SetWeather("Longitude", "77.03")
        SaveSensorPage(New NameValueCollection From {{"zipCode", "20012"}, {"CurrentWeatherSource", "1"}, {"WUStationID_0", "KPAGE"}, {"WeatherSource", "0"}, {"WeatherSensorSource6", "10"}})
        oStandIn.SetWeather("TemperatureF", "64")
        oStandIn.SetWeather("HighF", "60,61,62,63,64")
        oStandIn.SetWeather("UVHourly", String.Join(",", Enumerable.Range(0, 24).Select(Function(h) CStr(h Mod 12))))
        Dim sPage As String = oProgram.Post("/weather", New NameValueCollection From {{"feedbackshowing", "1"}})
        ' Only cells with no inner tags are captured, so the indexes count plain-text cells only.
        Dim aCells() As String = Regex.Matches(sPage, "<td[^>]*>([^<]*)</td>").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToArray
        Dim iTemp As Integer = Array.IndexOf(aCells, "Temperature")
        Dim iUV As Integer = Array.IndexOf(aCells, "UV")
        ' Columns: NWS, EPA, WU station.
        Assert.Equal({"NWS 38.9/77.03", "EPA 20012", "WU KPAGE"}, aCells.Skip(Array.IndexOf(aCells, "&nbsp;") + 1).Take(3).ToArray)
        ' With columns NWS, EPA and WU, the offset of 3 from the label lands on the WU station's
        ' 64.
        Assert.Equal("64", aCells(iTemp + 3))
        Assert.Equal("60; 61; 62; 63; 64", aCells(Array.IndexOf(aCells, "Max") + 1))
        ' The offset of 2 is the EPA column: the hourly UV value for the current hour.
        Assert.Equal(CStr(Now.Hour Mod 12), aCells(iUV + 2))
    End Sub

    ''' <summary>
    ''' The ET of the radiation source (ET source 8): 86 F, 50 %, 10 mph and a radiation of no net
    ''' gain (so the time of day does not count) give 0.174 mm, in inches, with 37 / (T + 273).
    ''' </summary>
    <Fact>
    Public Sub RadiationEtUsesKelvinInTheWindTerm()
        ' These globals belong to the shared program, so the Finally puts their old values back
        ' for later tests.
        Dim iVersion As Short = GALVOLOR.RTData.rtiVersion, iMode = GALVOLOR.RTData.rtiUseETHistoryMode
        Dim bTemp As Boolean = GALVOLOR.RTData.rtbMetricTemp, bWind As Boolean = GALVOLOR.RTData.rtbMetricWind
        Try
            GALVOLOR.RTData.rtiVersion = 2 : GALVOLOR.RTData.rtiUseETHistoryMode = 0
            GALVOLOR.RTData.rtbMetricTemp = False : GALVOLOR.RTData.rtbMetricWind = False
            ' The expected result is 0.174 mm / 25.4 ≈ 0.00685 in, inside the 0.0068 to 0.0069
            ' range.
            Assert.InRange(GALVOLOR.RTData.oRealTimeClass.ComputeET0(50.65789F, 86.0F, 50.0F, 10.0F), 0.0068F, 0.0069F)
        Finally
            GALVOLOR.RTData.rtiVersion = iVersion : GALVOLOR.RTData.rtiUseETHistoryMode = iMode
            GALVOLOR.RTData.rtbMetricTemp = bTemp : GALVOLOR.RTData.rtbMetricWind = bWind
        End Try
    End Sub

    <Fact>
    Public Sub UpdateCheckShowsTheAnnouncedVersion()
        oStandIn.SetWeather("Version", "9.8.7")
        oProgram.Post("/status", New NameValueCollection From {{"clientinput", "yes"}, {"complete", "1"}, {"refreshVersion", "Refresh"}})
        ' The version set above appears bold in device 94's status text.
        Assert.Contains("<b>9.8.7</b>", StatusText(94))
        Assert.True(GALVOLOR.GlobalData.hs.isOn(GALVOLOR.RTData.rtsHouseCode & 94))
    End Sub

    <Fact>
    Public Sub RegistrationIsRefused()
        Dim sPage As String = oProgram.Post("/registration", New NameValueCollection From {{"Register", "Register"}, {"serialnumber", "TEST-123"}, {"contactinfo", "tester"}})
        Assert.Contains("Registration refused: serial number TEST-123 is not registered", sPage)
        ' The serial number must not be written to the license ini.
        Assert.DoesNotContain("TEST-123", oProgram.Ini("dalraTo_License.ini"))
    End Sub
End Class
