' Polls Weather Underground station XML and feeds the readings into the program's wind,
' temperature, humidity, radiation, UV and rain sensors. GetWU drives each poll: it calls
' GetWUWeather, which builds a cache-busting URL and hands it to GetURL; GetWUData turns the reply
' into a 16-slot array; SendWUWeather range-checks each slot and publishes it. GetURL returns only
' what a station's buffer slot (2 to 5 of RTData.rtsINET_Data) held on entry, starting a request
' when the slot is empty and consuming and clearing it when it is filled. Stations 0 to 3 index
' every per-station array, with 3 reserved for a backyard station that supplies only rain.
' pResponse and rtsPriorWeather keep the last reply per station, so repeated text is neither
' re-timestamped nor re-parsed.
Imports System.Math

Module WeatherUnderground
    Private iPID(3) As Integer
    ''' <summary>
    ''' Copy of the text GetURL last read for each station index 0 to 3, empty results included;
    ''' GetAvailableWUData returns it when rtiUseIEMode is not 0.
    ''' </summary>
    Private sLastInternetData(3) As String
    ''' <summary>
    ''' Reset to 0 whenever station 0 yields new data and raised on each poll that does not; GetWU
    ''' also tries stations 1 and 2 once it exceeds 1, that is from the second miss in a row.
    ''' </summary>
    Private iTryPrimary As Integer 'The number of times we have tries the Primary WU stiation.  If it fails X numbers of times, we try backup sites
    Private iTryStation As Int16
    ''' <summary>
    ''' Last non-empty reply per station; GetURL compares new text against it to decide whether to
    ''' stamp the update time and which debug line to write.
    ''' </summary>
    Private pResponse(3) As String
    Private Const Stopped As Int16 = 1
    Private Const Running As Int16 = 0

    'Retieves the last pulled raw weather data from the site
    Public Function GetAvailableWUData(ByVal id As String) As String
        Dim ival As Int16
        Dim i As Integer
        Try
            i = 20
            ' Val gives 0 for non-numeric text, so a bad id reads station 0; in the IE-mode branch
            ' an id above 3 falls outside sLastInternetData and the Catch turns the error into an
            ' empty string.
            ival = Val(id)
            i = 30
            If RTData.rtiUseIEMode = 0 Then
                i = 40
                ' Station n's buffer is slot 2 + n, the same slot GetURL passes to
                ' oTCPClient.GetURL and clears; e.g. id "1" reads slot 3.
                GetAvailableWUData = RTData.rtsINET_Data(2 + ival)
            Else
                i = 60
                GetAvailableWUData = sLastInternetData(ival)
            End If
        Catch ex As Exception
            i = 90
            If RTData.rtbDebugLog = True Then
                i = 100
                hsWritelogEx("dalraTo", "GetAvailableWUData" & id, ex.Message)
                i = 110
            End If
            GetAvailableWUData = ""
        End Try
    End Function
    'Returns the specific date from the internet
    Public Function GetURL(ByVal href As String, ByVal id As String) As String
        Dim sHTML As String
        Dim ival As Int16
        Dim i As Integer
        Dim sInternetData As String
        Try
            i = 20
            ival = Val(id)
            i = 30
            'Copy off the existing last data so we know if we use it again to retrieve
            i = 40
            ' The slot is read once here and that value drives the rest of the call, so text
            ' stored in the slot after this line is left for the next call.
            sInternetData = RTData.rtsINET_Data(2 + ival)
            i = 50
            sHTML = sInternetData
            i = 60
            ' Empty slot: a request is issued and this call returns empty; the reply is picked up
            ' on a later call if it has been stored in the slot by then.
            If sInternetData = "" Then
                i = 70
                'Tell the internet to start a request.  So we should avoid waiting for it to return before being called again for the same URL.
                RTData.oTCPClient.GetURL(2 + ival, href)
                i = 100
            Else
                ' Filled slot: its text is returned by this call, and clearing it makes the next
                ' call issue a fresh request, so a station polled repeatedly gets data on at most
                ' every other call.
                i = 130
                'We clear it so that there is less of a chance of getting cached data
                RTData.rtsINET_Data(2 + ival) = ""
                i = 140
            End If
            i = 430
            'We are using the now known returned data (either current or from the cache)
            sHTML = sInternetData
            i = 450
            ' Stored even when empty, so in IE mode GetAvailableWUData returns empty after a poll
            ' that only started a request.
            sLastInternetData(ival) = sInternetData
            i = 460
            If sInternetData <> "" Then
                i = 470
                ' New text for this station refreshes HTML field 88 with TextualDay(Now) and the
                ' time in gTimeFormat; a repeat of the previous reply leaves it alone.
                If sInternetData <> pResponse(ival) Then
                    i = 480
                    FormatHTML(88, TextualDay(Now) & " " & Now.ToString(gTimeFormat), True)
                    i = 490
                End If
                i = 500
                If RTData.rtbDebugLog = True Then
                    i = 510
                    If pResponse(ival) = sInternetData Then
                        i = 520
                        hsWritelog("dalraTo Debug", "Internet data has not changed from WU site " & href)
                        i = 530
                    End If
                    i = 540
                End If
                i = 550
            Else
                ' The "no data" line is logged only while no reply has arrived yet.
                If pResponse(ival) = "" Then
                    i = 560
                    If RTData.rtbDebugLog = True Then
                        i = 570
                        hsWritelog("dalraTo Debug", "No internet data returned from WU site " & href)
                        i = 580
                    End If
                    i = 590
                End If
            End If
            i = 600
            ' Only a reply is stored, so the next reply is compared with the last one.
            If sInternetData <> "" Then pResponse(ival) = sInternetData
            GetURL = sHTML
        Catch ex As Exception
            ' Any failure returns an empty string, which GetWU handles like a poll with no data.
            i = 620
            If RTData.rtbDebugLog = True Then
                i = 630
                hsWritelog("dalraTo", "WU GetURL" & id)
                i = 640
            End If
            GetURL = ""
        End Try
    End Function
    'Pull the weather from www.wunderground.com
    Public Function GetWUWeather(ByVal strStationID As String) As String
        Dim strUrl As String
        Dim strCacheCutOut As String
        Dim i As Integer
        Try
            i = 20
            'The date and a random value are added so the request is treated differently to avoid any internet cache
            strCacheCutOut = "&day=" & Now.Day & "&year=" & Now.Year & "&month=" & Now.Month
            i = 30
            ' Indices 0 to 3 select that station's ID; any other value builds the URL from station
            ' 0's ID, but strStationID itself still reaches GetURL and chooses the buffer slot.
            If Database.ValNum(strStationID) >= 0 And Database.ValNum(strStationID) <= 3 Then
                ' Rnd() is in [0, 1), so the Cache value is a rounded number from 0 to 1000; e.g.
                ' 0.4567 gives "Cache=fmiI457". The date fields change only daily, so this number
                ' is what varies between polls on the same day.
                strUrl = "http://www.wunderground.com/weatherstation/WXCurrentObXML.asp?format=XML&ID=" & RTData.rtsWUStationID(Val(strStationID)) & strCacheCutOut & "&Cache=fmiI" & CStr(Round(CStr(Rnd()) * 1000))
                GetWUWeather = GetURL(strUrl, strStationID)
            Else
                strUrl = "http://www.wunderground.com/weatherstation/WXCurrentObXML.asp?format=XML&ID=" & RTData.rtsWUStationID(0) & strCacheCutOut & "&Cache=fmiI" & CStr(Round(CStr(Rnd()) * 1000))
                GetWUWeather = GetURL(strUrl, strStationID)
            End If
        Catch ex As Exception
            ' Unlike the other handlers this logs whether or not debug logging is on.
            i = 90
            hsWritelog("dalraTo", "WU_GetWUWeather")
            GetWUWeather = ""
        End Try
    End Function
    'Parse out the XML of currnet weather.
    Public Function GetWUData(ByVal s As String) As String()
        Dim nendtag As Integer
        Dim i As Integer = 20
        Dim iField As Integer
        Dim istart As Integer
        Dim aFields() As String
        Dim aWUFields() As String
        Dim aFieldKey() As Int16

        ' Set before Try so the Catch always has an array to return; a failure before the full
        ' ReDim yields one element, which callers reject with their Length - 1 >= 12 check.
        ReDim aFields(0)
        Try
            aWUFields = {"<observation_time>", "<temp_f>", "<relative_humidity>", "<wind_mph>", "<solar_radiation>", "<UV>", "<precip_today_in>"}
            If RTData.rtbMetricTemp = True Then
                ' The metric names carry no angle brackets, so the search matches the first
                ' occurrence of the bare name and the value is then taken after the next '>' as
                ' for the other tags.
                aWUFields(1) = "temp_c"
            End If
            If RTData.rtbMetricRain = True Then
                aWUFields(6) = "precip_today_metric"
            End If
            ' Each tag is paired by position with this key, which places its value in the layout
            ' SendWUWeather reads: time 0, temperature 1, wind 6, humidity 8, rain 12, solar
            ' radiation 13, UV 14.
            aFieldKey = {0, 1, 8, 6, 13, 14, 12}
            ' Slots not named in aFieldKey stay Nothing; the size of 16 elements is exactly what
            ' SendWUWeather requires.
            ReDim aFields(15)
            For iField = 0 To aWUFields.Length - 1
                aFields(aFieldKey(iField)) = ""
                ' The value is the text between the first '>' after the tag and the next '<'. For
                ' "<temp_f>72.5</temp_f>" the tag is found at 1, '>' at 8, istart becomes 9, '<'
                ' is at 13, so Substring(8, 4) gives "72.5". A missing tag or delimiter leaves the
                ' slot empty.
                istart = InStr(s, aWUFields(iField))
                If istart > 0 Then
                    istart = InStr(istart, s, ">")
                    If istart > 0 Then
                        istart += 1
                        nendtag = InStr(istart, s, "<")
                        If nendtag > 0 Then
                            If iField = 0 Then
                                'Removing non needed text from the date
                                aFields(aFieldKey(iField)) = Replace(s.Substring(istart - 1, nendtag - istart), "Last Updated on ", "")
                            Else
                                ' Numeric fields are stored as the text of ValNum's result; only
                                ' the observation time keeps its raw text.
                                aFields(aFieldKey(iField)) = CStr(ValNum(s.Substring(istart - 1, nendtag - istart)))
                            End If
                        End If
                    End If
                End If
            Next
            i = 160
            ' Negative daily rain is stored as "0" so that SendWUWeather's rain range check, which
            ' starts at 0, accepts it.
            If ValNum(aFields(12)) < 0 Then '12 is rain
                i = 170
                aFields(12) = "0"
                i = 180
            End If
            i = 250
            i = 260
            i = 290
            i = 300
            If RTData.rtbMetricWind = True Then
                i = 310
                ' Converts mph to km/h and rounds to a whole number, e.g. 10 mph becomes
                ' Round(16.09) = 16.
                aFields(6) = CStr(Round(ValNum(aFields(6)) * 1.60934398#))
                i = 340
            End If
            i = 350
            i = 360
            i = 400
            GetWUData = aFields
        Catch ex As Exception
            ' Returns whatever was filled before the failure; the callers' Length checks decide
            ' whether it is used.
            i = 450
            hsWritelog("dalraTo", "GetWUData")
            GetWUData = aFields
        End Try
    End Function
    'Takes the raw text of hourly rainfall form (www.wunderground.com) and converts it into daily rain.
    Private Function AccumulateHourlyRainfall(ByVal s As String) As String
        Dim accum As Single = 0
        Dim lastHour As Int16
        Dim i As Integer
        Dim sRow() As String
        Dim sCurrentFields() As String
        Dim iRow As Int16
        Try
            i = 30
            ' Starting at -1 means the first valid row's hour always differs and is counted.
            lastHour = -1
            i = 40
            If s <> "" Then
                i = 50
                Dim iToday As Int16 = Now.Day
                i = 60
                ' Input is comma-separated rows joined by "<br>"; only rows with exactly 16 fields
                ' and a date in field 0 are read, and field 9 is the amount added.
                sRow = Split(s, "<br>")
                i = 70
                'Counting backwards
                For iRow = sRow.Length - 1 - 1 To 1 Step -1
                    i = 80
                    sCurrentFields = Split(sRow(iRow), ",")
                    i = 90
                    If sCurrentFields.Length - 1 = 15 Then
                        i = 100
                        If IsDate(sCurrentFields(0)) = True Then
                            i = 110
                            ' Only the day of the month is compared with today's, not the month or
                            ' year.
                            If iToday <> CDate(sCurrentFields(0)).Day Then
                                i = 120
                                Exit For
                            End If
                            i = 140
                            ' A row is added only when its hour differs from the last counted
                            ' row's, so consecutive rows within one hour count once. E.g. walking
                            ' back over 14:55 (0.02), 14:30 (0.01), 13:55 (0.05) adds 0.02 and
                            ' 0.05 for 0.07.
                            If CDate(sCurrentFields(0)).Hour <> lastHour Then
                                i = 150
                                If IsNumeric(sCurrentFields(9)) = True Then
                                    i = 160
                                    accum += CSng(sCurrentFields(9))
                                    i = 170
                                End If
                                i = 180
                                lastHour = CDate(sCurrentFields(0)).Hour
                                i = 190
                            End If
                            i = 200
                        End If
                        i = 210
                    End If
                    i = 220
                Next
                i = 230
            End If
            i = 240
            ' The Single total is converted to text on return; a failure returns what was summed
            ' before it.
            AccumulateHourlyRainfall = accum
        Catch ex As Exception
            i = 260
            hsWritelogEx("dalraTo", "AccumulateHourlyRainfall", ex.Message)
            AccumulateHourlyRainfall = accum
        End Try
    End Function
    'Pull the weather from www.wunderground.com
    Public Sub GetWU(ByVal iSite As Int16)
        Dim strWeather As String
        Dim i As Integer
        Dim aWeather() As String
        Dim bFound As Boolean
        Dim iStation As Short
        Dim iStartStation As Int16
        Try
            i = 20
            'This condition is for using the Backyard station
            If iSite = 3 Then
                i = 30
                If RTData.rtsWUStationID(3) <> "" Then
                    i = 40
                    ' Station 3 is sent with rain selection 1, which makes SendWUWeather skip
                    ' every reading except rain.
                    strWeather = GetWUWeather(CStr(3))
                    i = 50
                    ' Only non-empty text that differs from the last parsed reply for this station
                    ' is parsed and sent.
                    If rtsPriorWeather(3) <> strWeather And strWeather <> "" Then
                        i = 60
                        rtsPriorWeather(3) = strWeather
                        i = 70
                        aWeather = GetWUData(strWeather)
                        i = 80
                        If aWeather.Length - 1 >= 12 Then
                            i = 90
                            SendWUWeather(aWeather, 1, 3)
                            i = 100
                        End If
                        i = 110
                    End If
                    i = 120
                End If
                i = 130
            Else
                i = 140
                bFound = False
                i = 150
                ' With none of stations 0 to 2 configured there is nothing to poll; station 3 is
                ' read only when iSite is 3.
                If RTData.rtsWUStationID(0) = "" And RTData.rtsWUStationID(1) = "" And RTData.rtsWUStationID(2) = "" Then
                    i = 160
                    Exit Sub
                End If
                i = 180

                If RTData.rtsWUStationID(3) <> "" Then 'Check for a backup station
                    i = 190
                    ' This value becomes the rain selection: 2 makes SendWUWeather skip rain
                    ' because station 3 supplies it, 0 sends all readings.
                    iStartStation = 2
                    i = 200
                Else
                    i = 210
                    iStartStation = 0
                    i = 220
                End If
                i = 230
                ' Station 0 is polled on every call, even while the backups are being used.
                strWeather = GetWUWeather(CStr(0))
                i = 240
                If strWeather = "" And RTData.rtbDebugLog = True Then
                    i = 250
                    hsWritelog("dalraTo Debug", "GetWU No data returned for First WU Station")
                    i = 260
                End If
                i = 270
                If rtsPriorWeather(0) <> strWeather And strWeather <> "" Then
                    i = 280
                    rtsPriorWeather(0) = strWeather
                    i = 290
                    aWeather = GetWUData(strWeather)
                    i = 300
                    If aWeather.Length - 1 >= 12 Then
                        i = 310
                        SendWUWeather(aWeather, iStartStation, 0)
                        i = 320
                    End If
                    i = 330
                    ' New primary data resets the miss count, so the next single miss does not
                    ' bring in the backups.
                    iTryPrimary = 0
                    i = 340
                Else
                    i = 350
                    ' Empty and unchanged replies both count as misses, and GetURL returns empty
                    ' on the call after each reply it delivers.
                    iTryPrimary += 1
                    i = 360
                    If iTryPrimary > 1 Then
                        i = 370
                        'We have tried the main station more then once, we will try the main and backup stations
                        For iStation = 1 To 2
                            i = 380
                            If RTData.rtsWUStationID(iStation) <> "" Then
                                i = 390
                                strWeather = GetWUWeather(CStr(iStation))
                                i = 400
                                ' The first backup with new, non-empty text is used and the loop
                                ' stops; bFound is set even if its parsed array proves too short
                                ' to send.
                                If strWeather <> rtsPriorWeather(iStation) And strWeather <> "" Then
                                    i = 410
                                    rtsPriorWeather(iStation) = strWeather
                                    i = 420
                                    aWeather = GetWUData(strWeather)
                                    i = 430
                                    If aWeather.Length - 1 >= 12 Then
                                        i = 440
                                        SendWUWeather(aWeather, iStartStation, iStation)
                                        i = 450
                                    End If
                                    i = 460
                                    bFound = True
                                    i = 470
                                    Exit For
                                End If
                                i = 490
                            End If
                            i = 500
                        Next
                        i = 510
                        ' When neither backup gave new data and xAP mode is on, a Weather.Status
                        ' of Not Available is sent; Chr(1) joins the key "Status" and its value in
                        ' one argument.
                        If bFound = False And gXapMode = True Then
                            i = 520
                            xapGlobal.SendXapBuffered("", "Weather.Report", "Weather.Status", "Status" & Chr(1) & "Not Available", "", "")
                            i = 530
                        End If
                        i = 540
                    End If
                    i = 550
                End If
                i = 560
            End If
        Catch ex As Exception
            i = 580
            ' Any failure is logged without a debug check, and the next call starts again from the
            ' same module state.
            hsWritelogNoBlinkEx("dalraTo", "GetWU", ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Publishes one parsed array from station iStation. iRainSelection 1 sends only rain, 2 sends
    ''' everything except rain, any other value sends all. A reading is shown and updated only when
    ''' its sensor's Source is 0 and the value passes its range check; values go to
    ''' UpdateSensorReading scaled by 100.
    ''' </summary>
    Public Sub SendWUWeather(ByVal strWeather() As String, ByVal iRainSelection As Int16, ByVal iStation As Int16)
        Dim nTemp As Int16
        Dim nWind As Int16
        Dim sRain As String
        Dim nRain As Single
        Dim i As Integer
        Dim sTemp As String
        Dim sUV As String
        Dim sHumid As String
        Dim sRadiation As String
        Dim sStationName As String
        Dim bFwsReports As Boolean = False
        Dim oSensor As GALVOLOR.Sensor
        Try
            i = 20
            sStationName = RTData.rtsWUStationID(iStation)
            i = 30
            ' Arrays that do not have exactly 16 elements, such as GetWUData's one-element failure
            ' result, are logged in debug mode and ignored.
            If strWeather.Length - 1 <> 15 Then
                i = 40
                If RTData.rtbDebugLog = True Then
                    i = 50
                    hsWritelog("dalraTo Debug", "WeatherUnderground Data does not contain 14 fields " & Join(strWeather, ","))
                    i = 60
                End If
                i = 70
                Exit Sub
            End If
            i = 90
            ' The station's receive time is stamped before any range check, so it is updated even
            ' if every reading is then rejected.
            RTData.rtdLastInternalAWSDate(iStation) = Now
            i = 100
            If iRainSelection <> 1 Then
                i = 110
                ' sRain holds the wind text here and is reused for the rain text further down.
                sRain = strWeather(6) '6 is wind
                i = 120
                ' Val's result is converted to Int16 for the 0 to below 150 check, so the check
                ' works on a whole number while the text shown and sent keeps its decimals.
                nWind = Val(sRain)
                i = 130
                If nWind >= 0 And nWind < 150 Then
                    i = 140
                    i = 150
                    i = 160
                    i = 170
                    i = 180
                    i = 190
                    oSensor = RTData.rtoWindSensor
                    i = 200
                    If oSensor.Source = 0 Then
                        i = 210
                        FormatHTML(67, sRain & " <small><font color='gray'>(" & sStationName & ")</font></small>", False)
                        i = 220
                        ' Only a reading that Change reports as new is sent, times 100, e.g. 12.3
                        ' becomes 1230, and marks bFwsReports.
                        If oSensor.Change(sRain) = True Then
                            i = 230
                            UpdateSensorReading(RTData.rtoWindSensor.Field, 100 * ValNum(sRain))
                            i = 240
                            bFwsReports = True
                            i = 250
                        End If
                        i = 260
                        ' SaveWind runs for every in-range wind reading on a Source 0 sensor,
                        ' whether or not it changed.
                        SaveWind(sRain)
                        i = 270
                    End If
                    i = 280
                    oSensor = Nothing
                    i = 290
                End If
                i = 300
                sTemp = strWeather(1) '1 is temperature
                i = 310
                oSensor = RTData.rtoTemperatureSensor
                i = 320
                If oSensor.Source = 0 Then
                    i = 330
                    ' Commas become dots so a decimal comma still parses; the whole-number value
                    ' must lie strictly between -50 and 150.
                    nTemp = Val(Replace(sTemp, ",", "."))
                    i = 340
                    If nTemp > -50 And nTemp < 150 Then
                        i = 400
                        FormatHTML(69, sTemp & "_<small><font color='gray'>(" & sStationName & ")</font></small>", False)
                        i = 410
                        If oSensor.Change(sTemp) = True Then
                            i = 420
                            UpdateSensorReading(RTData.rtoTemperatureSensor.Field, 100 * ValNum(Replace(sTemp, ",", ".")))
                            i = 430
                            bFwsReports = True
                            i = 440
                        End If
                        i = 450
                    End If
                    i = 460
                End If
                i = 470
                oSensor = Nothing
                i = 480
                sHumid = CStr(ValNum(strWeather(8))) '8 is humidity
                i = 490
                oSensor = RTData.rtoHumiditySensor
                i = 500
                If oSensor.Source = 0 Then
                    i = 510
                    ' Humidity is accepted from 0 to 100 inclusive; radiation below allows 0 to
                    ' 2000 and UV 0 to 15.
                    If ValNum(sHumid) >= 0 And ValNum(sHumid) <= 100 Then
                        i = 520
                        FormatHTML(71, sHumid & " <small><font color='gray'>(" & sStationName & ")</font></small>", False)
                        i = 530
                        If oSensor.Change(sHumid) = True Then
                            i = 540
                            UpdateSensorReading(RTData.rtoHumiditySensor.Field, 100 * ValNum(sHumid))
                            i = 550
                            bFwsReports = True
                            i = 560
                        End If
                        i = 570
                    End If
                    i = 580
                End If
                i = 590
                oSensor = Nothing
                i = 481
                sRadiation = CStr(ValNum(strWeather(13))) '13 is solar radiation
                i = 491
                oSensor = RTData.rtoRadiationSensor
                i = 501
                If oSensor.Source = 0 Then
                    i = 511
                    If ValNum(sRadiation) >= 0 And ValNum(sRadiation) <= 2000 Then
                        i = 521
                        FormatHTML(79, sRadiation & " <small><font color='gray'>(" & sStationName & ")</font></small>", False)
                        i = 531
                        If oSensor.Change(sRadiation) = True Then
                            i = 541
                            UpdateSensorReading(RTData.rtoRadiationSensor.Field, 100 * ValNum(sRadiation))
                            i = 551
                            bFwsReports = True
                            i = 561
                        End If
                        i = 571
                    End If
                    i = 581
                End If
                i = 591
                oSensor = Nothing
                i = 482
                sUV = CStr(ValNum(strWeather(14))) '14 is UV
                i = 492
                oSensor = RTData.rtoUVSensor
                i = 502
                If oSensor.Source = 0 Then
                    i = 512
                    If ValNum(sUV) >= 0 And ValNum(sUV) <= 15 Then
                        i = 522
                        FormatHTML(78, sUV & " <small><font color='gray'>(" & sStationName & ")</font></small>", False)
                        i = 532
                        If oSensor.Change(sUV) = True Then
                            i = 542
                            UpdateSensorReading(RTData.rtoUVSensor.Field, 100 * ValNum(sUV))
                            i = 552
                            bFwsReports = True
                            i = 562
                        End If
                        i = 572
                    End If
                    i = 582
                End If
                i = 592
                oSensor = Nothing
                i = 601
            End If
            i = 610
            If RTData.rtbDebugLog = True Then
                i = 620
                hsWritelog("dalraTo Debug", "SendWUWeather RainCode=" & CStr(iRainSelection) & " Value=" & strWeather(12))
                i = 630
            End If
            i = 640
            ' Rain is sent unless the selection is 2, so with a backyard station set, station 3
            ' supplies rain and the main stations supply everything else.
            If iRainSelection <> 2 Then
                i = 650
                sRain = strWeather(12) '12 is daily rain
                i = 660
                nRain = ValNum(Replace(sRain, ",", "."))
                i = 670
                If RTData.rtbDebugLog = True Then
                    i = 680
                    hsWritelog("dalraTo Debug", "SendWUWeather sRain=" & sRain & ", nRain=" & nRain)
                    i = 690
                End If
                i = 700
                ' Daily rain from 0 up to but not including 10 is accepted; GetWUData already
                ' turns negative rain into "0".
                If nRain >= 0 And nRain < 10 Then
                    i = 710
                    oSensor = RTData.rtoRainSensor
                    i = 720
                    If RTData.rtbDebugLog = True Then
                        i = 730
                        hsWritelog("dalraTo Debug", "SendWUWeather Source=" & oSensor.Source & ", FunctionType=" & oSensor.FunctionType & ", Interval=" & oSensor.Interval & ", Current=" & oSensor.Current)
                        i = 740
                    End If
                    i = 750
                    If oSensor.Source = 0 Then
                        i = 760
                        i = 770
                        i = 780
                        i = 790
                        i = 800
                        i = 810
                        FormatHTML(68, sRain & " <small><font color='gray'>(" & sStationName & ")</font></small>", False)
                        i = 820
                        If oSensor.Change(sRain) = True Then
                            i = 830
                            If RTData.rtbDebugLog = True Then
                                i = 840
                                hsWritelog("dalraTo Debug", "SendWUWeather Change=" & sRain)
                                i = 850
                            End If
                            i = 860
                            ' The comma-corrected number is scaled, not the raw text, e.g. a
                            ' parsed 0.25 is sent as 25.
                            UpdateSensorReading(RTData.rtoRainSensor.Field, 100 * nRain)
                            i = 870
                            bFwsReports = True
                            i = 880
                        End If
                        i = 890
                    End If
                    i = 900
                    oSensor = Nothing
                    i = 910
                End If
                i = 920
            End If
            i = 930
            ' If any sensor reported a change, the station ID is sent as the readings' Source.
            If bFwsReports = True Then
                i = 940
                UpdateSensorReading("Source", sStationName)
                i = 950
            End If
        Catch ex As Exception
            i = 980
            hsWritelogNoBlinkEx("dalraTo", "SendWUWeather", ex.Message)
        End Try
    End Sub
End Module
