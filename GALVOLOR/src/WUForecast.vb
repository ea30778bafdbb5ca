' Fetches current conditions and a forecast as JSON from the weather service, parses them with
' plain string searches, and pushes the values into sensors, HTML output fields and
' SendAWSWeather. GetWeatherWUForecast drives one poll. It calls WUJson, which builds the request,
' gets the body through GetURL, and fills the module's current-condition strings and the four
' forecast arrays indexed by days from today. GetURL works in two phases over the shared slot
' rtsINET_Data(1): an empty slot sends a request and returns nothing, and a later call returns the
' reply and clears the slot. InitWeatherWUForecast must run first so the arrays exist with indexes
' 0 to 4.
Imports System
Imports Microsoft.VisualBasic
Imports System.IO
Imports System.Math
Imports System.Reflection
Imports System.xml
Imports Microsoft.Win32

Module WUForecast
    Private strUnit As String
    ''' <summary>
    ''' Date of the latest observation in StdDate form, or today's date when the observation date
    ''' does not parse.
    ''' </summary>
    Private xmlDate As String
    ''' <summary>
    ''' Observation date plus its clock token, taken from the reply's timestamp.
    ''' </summary>
    Private xmlTime As String
    Private pMax As String
    Private pCond As String
    Private pIcon As String
    ''' <summary>
    ''' Last non-empty reply from GetURL; each new reply is compared with it to tell changed data
    ''' from a repeat.
    ''' </summary>
    Private pResponse As String

    ''' <summary>
    ''' Reports whether a reply is waiting. When rtiUseIEMode is 0 that means a non-empty
    ''' rtsINET_Data(1); otherwise it means the temporary forecast file exists under the data path.
    ''' Any exception gives False, and it is logged only when debug logging is on.
    ''' </summary>
    Public Function GetAvailableWUForecast() As Boolean
        Dim iLogSection As Integer
        Try
            iLogSection = 20
            If rtiUseIEMode = 0 Then
                iLogSection = 30
                Return rtsINET_Data(1) <> ""
            Else
                iLogSection = 60

                Return File.Exists(gDataPath & Slash & "Data" & Slash & "dalraTo" & Slash & "~TempWeatherWUForecast.txt")
            End If
        Catch ex As Exception
            iLogSection = 90
            If rtbDebugLog Then
                iLogSection = 100
                hsWritelogEx("dalraTo", "GetAvailableWUForecast", ex.Message)
                iLogSection = 110
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the reply body for href, or an empty string when no reply is waiting yet. With the
    ''' slot empty it sends the request with index 1, the same index as the slot, and returns empty,
    ''' so a caller gets data only on a later call.
    ''' </summary>
    Public Function GetURL(ByVal href As String) As String
        Dim sTempName As String
        Dim sData As String
        Dim iLogSection As Integer
        Try
            iLogSection = 20
            iLogSection = 30
            sData = rtsINET_Data(1)
            iLogSection = 40
            sTempName = sData
            iLogSection = 50
            If sData = "" Then
                iLogSection = 60
                oTCPClient.GetURL(1, href)
                iLogSection = 90
            Else
                iLogSection = 120
                ' Clearing the slot hands each reply out once, so the next call sends a fresh
                ' request.
                rtsINET_Data(1) = ""
                iLogSection = 130
            End If
            iLogSection = 470
            sTempName = sData
            iLogSection = 490
            If sData <> "" Then
                iLogSection = 500
                ' A reply that differs from the previous one stamps output 87 with the current day
                ' and time, so that field shows when new data last arrived.
                If sData <> pResponse Then
                    iLogSection = 510
                    FormatHTML(87, TextualDay(Now) & " " & Now.ToString(gTimeFormat), True)
                    iLogSection = 520
                End If
                iLogSection = 530
                If rtbDebugLog Then
                    iLogSection = 540
                    If pResponse = sData Then
                        iLogSection = 550
                        ' The license key is masked before the URL goes to the log.
                        hsWritelog("dalraTo Debug", "Internet data has not changed from WU Forecast site " & Replace(href, strLicense, "****"))
                        iLogSection = 560
                    End If
                    iLogSection = 570
                End If
                iLogSection = 580
            Else
                ' This is logged only until a first reply arrives. Later empty calls are just the
                ' request half of the fetch.
                If pResponse = "" Then
                    iLogSection = 590
                    If rtbDebugLog Then
                        iLogSection = 600
                        hsWritelog("dalraTo Debug", "No internet data returned from WU Forecast site " & Replace(href, strLicense, "****"))
                        iLogSection = 610
                    End If
                    iLogSection = 620
                End If
            End If
            iLogSection = 630
            ' Only a reply is kept, so the next reply is compared with the last one.
            If sData <> "" Then pResponse = sData
            Return sTempName
        Catch ex As Exception
            ' Any failure is logged and treated as no data, so the caller sees an empty reply.
            iLogSection = 650
            hsWritelogNoBlinkEx("dalraTo", "WUForecast GetURL", ex.Message)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Sizes the four forecast arrays to indexes 0 to 4, today and the next four days, because
    ''' WUJson writes into them by day offset. This must run before the first parse, and because the
    ''' ReDim has no Preserve it also discards any earlier forecast values.
    ''' </summary>
    Public Sub InitWeatherWUForecast()
        ReDim xmlForeicond(4)
        ReDim xmlForeprcip(4)
        ReDim xmlForeLowtemp(4)
        ReDim xmlForeHightemp(4)
        pMax = "-999"
    End Sub

    ''' <summary>
    ''' Runs one poll, only when both strCodeArea and strLicense are set. For each sensor whose
    ''' Source is 1, it writes the value to that sensor's HTML output and then updates the stored
    ''' reading only when the sensor's Change reports a new value. Sensors with any other Source are
    ''' left alone.
    ''' </summary>
    Public Sub GetWeatherWUForecast()
        ' Array handed to SendAWSWeather; only slots 2, 4 and 10 are filled here, and the rest
        ' stay Nothing.
        Dim sTemp(22) As String
        Dim bChanged As Boolean
        Dim iRetVal As Short
        Dim sValue As String
        Dim iLogSection As Integer
        Dim xmlForecastIconSensor As Sensor
        Dim xmlForecastMaxSensor As Sensor
        Dim xmlForecastMinSensor As Sensor
        Dim xmlForecastRainSensor As Sensor
        Dim xmlCurrentIconSensor As Sensor
        Dim xmlTemperatureSensor As Sensor
        Dim xmlHumiditySensor As Sensor
        Dim xmlWindSensor As Sensor
        Dim xmlUVSensor As Sensor
        Try
            iLogSection = 20
            If strCodeArea <> "" And strLicense <> "" Then
                iLogSection = 30
                iRetVal = WUJson()
                iLogSection = 40
                If rtbDebugLog Then
                    iLogSection = 50
                    hsWritelog("dalraTo Debug", "GetWUForecast iContent=" & iRetVal)
                    iLogSection = 60
                End If
                iLogSection = 70
                ' WUJson returns only 0 or 2, so this block and the current-conditions block below
                ' run together on any parsed reply.
                If iRetVal = 2 Then
                    'fix forecastdata
                    iLogSection = 80
                    ' Each forecast array becomes one pipe-joined string with today first; for
                    ' example, icons 32, 28, 11, 11, 11 give "32|28|11|11|11".
                    sValue = Join(xmlForeicond, "|")
                    iLogSection = 90
                    xmlForecastIconSensor = rtoForecastIconSensor
                    iLogSection = 100
                    If xmlForecastIconSensor.Source = 1 Then
                        iLogSection = 110
                        FormatHTML(73, sValue, False)
                        iLogSection = 120
                        If xmlForecastIconSensor.Change(sValue) Then
                            iLogSection = 130
                            UpdateSensorReading(rtoForecastIconSensor.Field, sValue)
                            iLogSection = 140
                            ' Future is called after a changed icon, high or rain forecast.
                            Call Future()
                            iLogSection = 150
                        End If
                        iLogSection = 160
                    End If
                    iLogSection = 170
                    xmlForecastIconSensor = Nothing
                    iLogSection = 180
                    sValue = Join(xmlForeHightemp, "|")
                    iLogSection = 190
                    xmlForecastMaxSensor = rtoForecastMaxSensor
                    iLogSection = 200
                    If xmlForecastMaxSensor.Source = 1 Then
                        iLogSection = 210
                        FormatHTML(74, sValue, False)
                        iLogSection = 220
                        If xmlForecastMaxSensor.Change(sValue) Then
                            iLogSection = 230
                            UpdateSensorReading(rtoForecastMaxSensor.Field, sValue)
                            iLogSection = 240
                            Call Future()
                            iLogSection = 250
                        End If
                        iLogSection = 260
                    End If
                    iLogSection = 270
                    xmlForecastMaxSensor = Nothing
                    iLogSection = 280
                    sValue = Join(xmlForeLowtemp, "|")
                    iLogSection = 290
                    xmlForecastMinSensor = rtoForecastMinSensor
                    iLogSection = 300
                    If xmlForecastMinSensor.Source = 1 Then
                        iLogSection = 310
                        FormatHTML(75, sValue, False)
                        iLogSection = 320
                        If xmlForecastMinSensor.Change(sValue) Then
                            iLogSection = 330
                            UpdateSensorReading(rtoForecastMinSensor.Field, sValue)
                            iLogSection = 340
                        End If
                        iLogSection = 350
                    End If
                    iLogSection = 360
                    xmlForecastMinSensor = Nothing
                    iLogSection = 370
                    sValue = Join(xmlForeprcip, "|")
                    iLogSection = 380
                    xmlForecastRainSensor = rtoForecastRainSensor
                    iLogSection = 390
                    If xmlForecastRainSensor.Source = 1 Then
                        iLogSection = 400
                        FormatHTML(76, sValue, False)
                        iLogSection = 410
                        If xmlForecastRainSensor.Change(sValue) Then
                            iLogSection = 420
                            UpdateSensorReading(rtoForecastRainSensor.Field, sValue)
                            iLogSection = 430
                            Call Future()
                            iLogSection = 440
                        End If
                        iLogSection = 450
                    End If
                    iLogSection = 460
                    xmlForecastRainSensor = Nothing

                    iLogSection = 470
                End If
                iLogSection = 480
                If iRetVal > 0 Then
                    iLogSection = 490
                    ' The backup timestamp is refreshed on every successful parse, whether or not
                    ' any value changed.
                    rtdLastWeatherXMLBackupDate = Now
                    iLogSection = 500
                    ' An empty icon falls back to code 29 so the icon sensor still gets a value.
                    If xmlCurrentIcon = "" Then
                        iLogSection = 510
                        xmlCurrentIcon = "29"
                        iLogSection = 520
                    End If
                    'allow other source eg wind temp & humidty
                    iLogSection = 530
                    ' WUIcon yields codes of at most two characters, and the fallback is also two,
                    ' so this check passes for every value set above.
                    If xmlCurrentIcon.Length < 3 Then
                        iLogSection = 540
                        xmlCurrentIconSensor = rtoCurrentIconSensor
                        iLogSection = 550
                        If xmlCurrentIconSensor.Source = 1 Then
                            iLogSection = 560
                            FormatHTML(72, xmlCurrentIcon, False)
                            iLogSection = 570
                            If xmlCurrentIconSensor.Change(xmlCurrentIcon) Then
                                iLogSection = 580
                                UpdateSensorReading(rtoCurrentIconSensor.Field, xmlCurrentIcon)
                                iLogSection = 590
                            End If
                            iLogSection = 600
                        End If
                        iLogSection = 610
                        xmlCurrentIconSensor = Nothing
                        iLogSection = 620
                    End If
                    iLogSection = 630
                    xmlTemperatureSensor = rtoTemperatureSensor
                    iLogSection = 640
                    If xmlTemperatureSensor.Source = 1 Then
                        iLogSection = 650
                        FormatHTML(69, xmlCurrentTemp, False)
                        iLogSection = 660
                        If xmlTemperatureSensor.Change(xmlCurrentTemp) Then
                            iLogSection = 670
                            ' Readings are stored as hundredths, so a temperature of 21.5 is
                            ' stored as 2150; humidity, wind and UV are scaled the same way.
                            UpdateSensorReading(xmlTemperatureSensor.Field, ValNum(xmlCurrentTemp) * 100)
                            iLogSection = 680
                        End If
                        iLogSection = 690
                    End If
                    iLogSection = 700
                    xmlTemperatureSensor = Nothing
                    iLogSection = 710
                    xmlHumiditySensor = rtoHumiditySensor
                    iLogSection = 720
                    If xmlHumiditySensor.Source = 1 Then
                        iLogSection = 730
                        FormatHTML(71, xmlHumidity, False)
                        iLogSection = 740
                        If xmlHumiditySensor.Change(xmlHumidity) Then
                            iLogSection = 750
                            UpdateSensorReading(xmlHumiditySensor.Field, ValNum(xmlHumidity) * 100)
                            iLogSection = 760
                        End If
                        iLogSection = 770
                    End If
                    iLogSection = 780
                    xmlHumiditySensor = Nothing
                    iLogSection = 790
                    xmlWindSensor = rtoWindSensor
                    iLogSection = 800
                    If xmlWindSensor.Source = 1 Then
                        iLogSection = 810
                        FormatHTML(67, xmlWindSpeed, False)
                        iLogSection = 820
                        If xmlWindSensor.Change(xmlWindSpeed) Then
                            iLogSection = 830
                            UpdateSensorReading(xmlWindSensor.Field, ValNum(xmlWindSpeed) * 100)
                            iLogSection = 840
                        End If
                        iLogSection = 850
                    End If
                    iLogSection = 860
                    xmlWindSensor = Nothing
                    iLogSection = 870
                    If rtbDebugLog Then
                        iLogSection = 880
                        hsWritelog("dalraTo Debug", "UV SourceDC=>" & rtoUVSensor.SourceDC & "<, UV Source=" & rtoUVSensor.Source & ", UV Index=" & xmlUVIndex)
                        iLogSection = 890
                    End If
                    iLogSection = 900
                    ' The UV value is used only when it is shorter than five characters and
                    ' numeric, so a missing UV field, which gives an empty string, leaves the
                    ' sensor untouched.
                    If xmlUVIndex.Length < 5 Then
                        If IsNumeric(xmlUVIndex) Then
                            iLogSection = 910
                            xmlUVSensor = rtoUVSensor
                            iLogSection = 920
                            If xmlUVSensor.Source = 1 Then
                                iLogSection = 930
                                ' The UV output carries a gray source tag and the observation time
                                ' parsed by WUJson.
                                FormatHTML(78, xmlUVIndex & " <small><font color='gray'>(WU Fcst)</font></small><br><small>@ " & xmlLastUpdateTime & "</small>", False)
                                iLogSection = 940
                                If xmlUVSensor.Change(xmlUVIndex) Then
                                    iLogSection = 950
                                    ' Change compares the raw value, and ValidateUV is applied
                                    ' only to what gets stored; the validated value also replaces
                                    ' xmlUVIndex.
                                    xmlUVIndex = ValidateUV(xmlUVIndex)
                                    iLogSection = 960
                                    UpdateSensorReading(rtoUVSensor.Field, ValNum(xmlUVIndex) * 100)
                                    iLogSection = 970
                                End If
                                iLogSection = 980
                            End If
                            iLogSection = 990
                            xmlUVSensor = Nothing
                        End If
                        iLogSection = 1000
                    End If
                    iLogSection = 1010
                    ' While device 88 of rtsHouseCode is off, the parsed temperature, wind and
                    ' humidity are also sent to SendAWSWeather. Each one is sent only when its
                    ' entry in rtiWeatherSensorSource is 0.
                    If Not hs.isOn(rtsHouseCode & 88) Then
                        iLogSection = 1020
                        bChanged = False
                        iLogSection = 1030
                        If rtiWeatherSensorSource(0) = 0 Then
                            iLogSection = 1040
                            ' Slot 2 holds temperature, slot 4 wind speed and slot 10 humidity,
                            ' matching source indexes 0, 3 and 1.
                            sTemp(2) = xmlCurrentTemp
                            iLogSection = 1050
                            bChanged = True
                            iLogSection = 1060
                        End If
                        iLogSection = 1070
                        If rtiWeatherSensorSource(3) = 0 Then
                            iLogSection = 1080
                            sTemp(4) = xmlWindSpeed
                            iLogSection = 1090
                            bChanged = True
                            iLogSection = 1100
                        End If
                        iLogSection = 1110
                        If rtiWeatherSensorSource(1) = 0 Then
                            iLogSection = 1120
                            sTemp(10) = xmlHumidity
                            iLogSection = 1130
                            bChanged = True
                            iLogSection = 1140
                        End If
                        iLogSection = 1150
                        If bChanged Then
                            iLogSection = 1160
                            SendAWSWeather(sTemp, 2, "WU Fcst")
                            iLogSection = 1170
                        End If
                        iLogSection = 1180
                    End If
                    iLogSection = 1190
                End If
                iLogSection = 1200
            End If
        Catch ex As Exception
            iLogSection = 1220
            ' An error ends the poll, and values already pushed to sensors stay as they are.
            hsWritelogNoBlinkEx("dalraTo", "GetWUForecast", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the value after the first occurrence of sPattern up to the next comma, with quotes
    ''' removed. For "temp_c":12.3, the start lands on the 1 and the result is 12.3; for
    ''' "relative_humidity":"65%", it is 65%. A missing pattern or no following comma gives an empty
    ''' string, and the first match wins, even inside an earlier key or value.
    ''' </summary>
    Private Function GetItem(ByVal sData As String, ByVal sPattern As String) As String
        Dim ix As Integer
        Dim ix1 As Integer

        ix = InStr(sData, sPattern)
        If ix = 0 Then Return ""
        ' The +2 steps over the closing quote and the colon after the key.
        ix = ix + sPattern.Length + 2
        ix1 = InStr(ix, sData, ",")
        If ix1 = 0 Then Return ""
        Return Replace(sData.Substring(ix - 1, ix1 - ix), Chr(34), "")
    End Function

    ''' <summary>
    ''' Maps a condition word to an icon code and a chance-of-rain figure, both as strings. Chance
    ''' conditions give 30; rain, sleet, snow, flurries and thunderstorms give 70; cloud types give
    ''' 10; clear, sunny, fog and haze give 0. Any unlisted word, including an empty one, gives 0
    ''' and 0.
    ''' </summary>
    Private Function WUIcon(ByVal sIcon As String) As WUItem
        Select Case sIcon
            Case "chanceflurries" : Return New WUItem("42", "30")
            Case "chancerain" : Return New WUItem("11", "30")
            Case "chancesleet" : Return New WUItem("7", "30")
            Case "chancesnow" : Return New WUItem("41", "30")
            Case "chancetstorms" : Return New WUItem("17", "30")
            Case "clear" : Return New WUItem("32", "0")
            Case "cloudy" : Return New WUItem("26", "10")
            Case "flurries" : Return New WUItem("16", "70")
            Case "fog" : Return New WUItem("20", "0")
            Case "hazy" : Return New WUItem("21", "0")
            Case "mostlycloudy" : Return New WUItem("30", "10")
            Case "partlycloudy" : Return New WUItem("28", "10")
            Case "partlysunny" : Return New WUItem("30", "10")
            Case "sleet" : Return New WUItem("10", "70")
            Case "rain" : Return New WUItem("12", "70")
            Case "snow" : Return New WUItem("41", "70")
            Case "sunny" : Return New WUItem("34", "0")
            Case "tstorms" : Return New WUItem("17", "70")
            Case "unknown" : Return New WUItem("0", "0")
            Case Else : Return New WUItem("0", "0")
        End Select
    End Function

    'json & icons
    Public Function WUJson() As Short
        ' Requests conditions and forecast for strCodeArea, then parses current values and up to
        ' five forecast days into module fields. Returns 0 when no reply is waiting, when the
        ' observation timestamp is missing, or when any step throws. Otherwise it returns 2, even
        ' if the forecast part stops early, and forecast slots not reached keep their earlier
        ' values.
        Dim iRetVal As Short
        Dim xmlIconStr As String
        Dim iIconLen As Integer
        Dim iOffset As Integer
        Dim iStart As Integer
        Dim sData As String
        Dim xmlDateTime As String
        Dim s() As String
        Dim xmlAMPM As String
        Dim WUItem As WUItem
        Dim day As String
        Dim month As String
        Dim year As String
        Dim icon As String
        Dim foreday As Date
        Dim today As Date
        Dim dayno As Short
        ' Day offset of the last forecast entry stored; it starts at 0 so the fill-in below copies
        ' today's slot when no entry is found.
        Dim xmldayno As Integer = 0
        Dim iLogSection As Integer

        Try
            iLogSection = 20

            iRetVal = 0
            ' The license key is part of the request path, which is why GetURL masks it in the
            ' log.
            Dim sKey As String = "http://api.wunderground.com/api/" & strLicense & "/conditions/forecast7day/q/" & strCodeArea & ".json"
            iLogSection = 90
            sData = GetURL(sKey)
            iLogSection = 100
            If rtbDebugLog Then
                iLogSection = 110
                hsWritelog("dalraTo Debug", "WUJson Data=" & Left(sData, 100))
                iLogSection = 120
            End If
            iLogSection = 130
            ' On the request half of a fetch GetURL returns empty, and the poll ends with 0.
            If sData = "" Then
                Return iRetVal
            End If
            iLogSection = 30
            iOffset = InStr(sData, "observation_time_rfc822"":")
            If iOffset = 0 Then
                Return 0
            End If
            ' The +26 skips the 25-character key with its quote and colon, plus the value's
            ' opening quote, so iStart sits on the first timestamp character and iOffset on its
            ' closing quote.
            iStart = iOffset + 26
            iOffset = InStr(iStart, sData, """")
            xmlLastUpdateTime = sData.Substring(iStart - 1, iOffset - iStart)
            ' In the form "Day, DD Mon YYYY HH:MM:SS zone", tokens 1 to 3 give the date. Fewer
            ' than five tokens throws and the call returns 0, and an unparsable date falls back to
            ' today.
            s = Split(xmlLastUpdateTime)
            xmlDateTime = s(1) & " " & s(2) & " " & s(3)
            If IsDate(xmlDateTime) Then
                xmlDate = StdDate(CDate(xmlDateTime))
            Else
                xmlDate = StdDate(CDate(FormatDateTime(Now, DateFormat.ShortDate)))
            End If
            ' Tokens 1 to 4, the date plus the clock time, become xmlTime; the zone token is
            ' dropped.
            xmlAMPM = xmlDateTime & " " & s(4)
            iLogSection = 880
            iLogSection = 890
            iLogSection = 900
            iLogSection = 910
            xmlTime = xmlAMPM
            ' Cutting from the closing quote means the GetItem searches below see only text after
            ' the observation timestamp.
            sData = sData.Substring(iOffset - 1)

            If rtbMetricTemp Then
                xmlCurrentTemp = GetItem(sData, "temp_c")
            Else
                xmlCurrentTemp = GetItem(sData, "temp_f")
            End If
            xmlUVIndex = GetItem(sData, "UV")
            xmlCurrentIcon = GetItem(sData, "icon")
            WUItem = WUIcon(xmlCurrentIcon)
            xmlCurrentIcon = WUItem.Icon
            xmlWindSpeed = GetItem(sData, "wind_mph")
            If rtbMetricWind Then
                iLogSection = 1010
                ' Converts mph to km/h and rounds; for example, 10 mph gives 16.09, stored as 16.
                xmlWindSpeed = Round(CDbl(CStr(Val(xmlWindSpeed) * 1.60934398)))
            End If
            xmlHumidity = Replace(GetItem(sData, "relative_humidity"), "%", "")
            iLogSection = 31
            ' Current values are in place, so from here on the result is 2 unless an exception is
            ' thrown.
            iRetVal = 2

            iLogSection = 160
            ' Records the time of this successful parse of current conditions.
            glastran = Now

            ' Forecast parsing starts at the first "epoch" in the cut text; without it the
            ' forecast arrays keep their earlier values.
            iOffset = InStr(sData, "epoch")
            If iOffset = 0 Then
                GoTo vExit
            End If
            If rtbMetricTemp Then
                xmlIconStr = "celsius" & Chr(34) & ":"
            Else
                xmlIconStr = "fahrenheit" & Chr(34) & ":"
            End If
            ' The extra 1 skips the quote before the temperature value; for celsius the key is 9
            ' characters, so iStart lands 10 past the match.
            iIconLen = xmlIconStr.Length + 1
            ' Scans up to ten "day" entries in order, each search resuming after the previous
            ' match. The parse ends at the first entry dated outside today plus four days.
            For dayno = 1 To 10
                iOffset = InStr(iOffset, sData, """day"":")
                If iOffset = 0 Then
                    ' fill the remaining days with the last forecast found
                    For iOffset = xmldayno + 1 To 4
                        ' If entries stop after day 2, days 3 and 4 copy day 2's values; if none
                        ' were stored, xmldayno is 0 and all later days copy index 0.
                        xmlForeHightemp(iOffset) = xmlForeHightemp(xmldayno)
                        xmlForeLowtemp(iOffset) = xmlForeLowtemp(xmldayno)
                        xmlForeprcip(iOffset) = xmlForeprcip(xmldayno)
                        xmlForeicond(iOffset) = xmlForeicond(xmldayno)
                    Next
                    GoTo vExit
                End If
                ' The offsets +6, +8 and +7 are the lengths of the quoted day, month and year keys
                ' with their colons, so each value runs from there to the next comma.
                iStart = iOffset + 6
                iOffset = InStr(iStart, sData, ",")
                day = sData.Substring(iStart - 1, iOffset - iStart)
                iOffset = InStr(iOffset, sData, """month"":")
                If iOffset = 0 Then
                    GoTo vExit
                End If
                iStart = iOffset + 8
                iOffset = InStr(iStart, sData, ",")
                month = sData.Substring(iStart - 1, iOffset - iStart)
                iOffset = InStr(iOffset, sData, """year"":")
                If iOffset = 0 Then
                    GoTo vExit
                End If
                iStart = iOffset + 7
                iOffset = InStr(iStart, sData, ",")
                year = sData.Substring(iStart - 1, iOffset - iStart)
                foreday = DateSerial(year, month, day)
                today = DateSerial(Now.Year, Now.Month, Now.Day)
                ' Offset in whole days from today's date: an entry for tomorrow gives 1, and one
                ' for yesterday gives -1, which ends the parse.
                xmldayno = DateDiff(DateInterval.Day, today, foreday)
                If xmldayno < 0 Or xmldayno > 4 Then
                    GoTo vExit
                End If
                ' The first temperature key after the date is taken as the high and the next one
                ' as the low.
                iOffset = InStr(iOffset, sData, xmlIconStr)
                If iOffset = 0 Then
                    GoTo vExit
                End If
                iStart = iOffset + iIconLen
                iOffset = InStr(iStart, sData, Chr(34))
                If iOffset = 0 Then
                    GoTo vExit
                End If
                xmlForeHightemp(xmldayno) = sData.Substring(iStart - 1, iOffset - iStart)
                iOffset = InStr(iOffset, sData, xmlIconStr)
                If iOffset = 0 Then
                    GoTo vExit
                End If
                iStart = iOffset + iIconLen
                iOffset = InStr(iStart, sData, Chr(34))
                If iOffset = 0 Then
                    GoTo vExit
                End If
                xmlForeLowtemp(xmldayno) = sData.Substring(iStart - 1, iOffset - iStart)
                iOffset = InStr(iOffset, sData, "icon"":")
                If iOffset = 0 Then
                    GoTo vExit
                End If
                ' The +7 skips the 6-character key and the opening quote of the condition word.
                iStart = iOffset + 7
                iOffset = InStr(iStart, sData, Chr(34))
                icon = sData.Substring(iStart - 1, iOffset - iStart)
                WUItem = WUIcon(icon)
                xmlForeicond(xmldayno) = WUItem.Icon
                ' The rain chance is the fixed figure WUIcon gives for the condition, not a value
                ' read from the reply.
                xmlForeprcip(xmldayno) = WUItem.ChanceRain
                WUItem = Nothing
            Next
        Catch ex As Exception
            iLogSection = 1690
            If rtbDebugLog Then
                iLogSection = 1700
                hsWritelog("dalraTo Debug", "WUJson ParseError " & ex.Message)
                iLogSection = 1720
            End If
            ' A throw anywhere makes the result 0, including one in the forecast loop after
            ' current values were set.
            Return 0
        End Try

vExit:
        Return iRetVal

    End Function

End Module

''' <summary>
''' Immutable pair of an icon code and a chance-of-rain figure, produced by WUIcon.
''' </summary>
Public Class WUItem
    Private sIcon As String
    Private sPrecip As String
    Public Sub New(ByVal sI As String, ByVal sP As String)
        sIcon = sI
        sPrecip = sP
    End Sub

    Public ReadOnly Property Icon() As String
        Get
            Return sIcon
        End Get
    End Property

    Public ReadOnly Property ChanceRain() As String
        Get
            Return sPrecip
        End Get
    End Property
End Class
