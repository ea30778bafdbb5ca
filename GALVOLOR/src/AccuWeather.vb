' Fetches a weather feed over the network, parses its XML into current conditions and a five-day
' forecast, and pushes changed values to sensors and FormatHTML. GetWeatherACCUWEATHER drives each
' cycle: it calls WeatherAccuweather, which gets the raw text from GetURL, fills the shared xml*
' globals and returns 0, 1 or 2 to say how much was parsed. GetURL works in two passes over
' rtsINET_Data(1): a call that finds the slot empty asks oTCPClient for the URL and returns "",
' and a later call that finds text returns it and clears the slot. So at most every other cycle
' yields data, and the module fields keep the last reply and the parse results between calls.
Imports System.IO

Module AccuWeather
    '###############################################################################
    '###############################################################################
    ' WEATHER FROM ACCUWEATHER
    ' * http://www.AccuWeather.com
    ' * XML http://forecastfox.accuweather.com/adcbin/forecastfox/weather_data.asp
    ' * Resource for icons,weather data. Accuweather also provides an interface to allows aquisition of the 5 day forecast
    '  http://www.AccuWeather.com/dynamic/forecastfox/api.asp
    '###############################################################################
    '###############################################################################


    'Define Accuweather weather data
    Dim strUnit As String
    ''' <summary>
    ''' Set to today's StdDate whenever the local block has a gmtdiff node; the node's own text is
    ''' not read.
    ''' </summary>
    Dim xmlDate As String
    ''' <summary>
    ''' Copy of the update time from the last reply's local block.
    ''' </summary>
    Dim xmlTime As String
    ''' <summary>
    ''' These three hold the first forecast day's high and icon and the current icon, written at the
    ''' end of a parse that found day nodes.
    ''' </summary>
    Dim pMax As String
    Dim pCond As String
    Dim pIcon As String


    ''' <summary>
    ''' Last non-empty reply seen by GetURL, compared with each new one to spot changes; it starts
    ''' empty, so the first reply always counts as changed.
    ''' </summary>
    Dim pResponse As String

    ''' <summary>
    ''' Reports whether data is ready without fetching anything: with rtiUseIEMode 0 it checks that
    ''' the download slot is non-empty, otherwise that the temp XML file exists under gDataPath. Any
    ''' exception gives False.
    ''' </summary>
    Function GetAvailableAccuweatherData() As Boolean

        Try


            'Are we reading the acurate data from Internet Explorer or local web site
            If rtiUseIEMode = 0 Then
                'Using Internet Explorer and COM interop mode. Set a flag indicating we have data
                GetAvailableAccuweatherData = rtsINET_Data(1) <> ""
            Else
                'No download, lets see if the file is available
                GetAvailableAccuweatherData = (File.Exists(gDataPath & Slash & "Data" & Slash & "dalraTo" & Slash & "~TempWeatherXML.txt"))
            End If

        Catch e As Exception
            If rtbDebugLog Then hsWritelogEx("dalraTo", "GetAvailableXMLData", e.Message)
            GetAvailableAccuweatherData = False
        End Try

    End Function

    ''' <summary>
    ''' Returns the reply currently in rtsINET_Data(1) and schedules the next download; href is used
    ''' only for the request and the log lines. Example: the first call finds "" and requests href,
    ''' returning ""; the next finds the reply, returns it and clears the slot without requesting,
    ''' so the third call requests again.
    ''' </summary>
    Function GetURL(ByVal href As String) As String

        Try

            Dim webResponse As String

            'Checks previous response against the current
            'If response is the same, writes to log
            webResponse = rtsINET_Data(1)

            ' The result is the slot as read on entry, before any clearing below.
            GetURL = webResponse

            'Request new data only once the previous response is cleared
            If webResponse = "" Then

                ' Requests only when the slot is empty, so a reply sitting in the slot is read
                ' before another request is made.
                oTCPClient.GetURL(1, href)

            Else

                ' Clearing the slot makes the next call issue a fresh request.
                rtsINET_Data(1) = ""

            End If

            'did the xml data change?
            If webResponse <> "" Then
                ' A reply that differs from the stored one stamps the current day and time,
                ' formatted with gTimeFormat, through FormatHTML.
                If webResponse <> pResponse Then
                    FormatHTML(87, Rain8Module.TextualDay(Now) & " " & Now.ToString(gTimeFormat), True)
                End If
                If rtbDebugLog Then
                    If pResponse = webResponse Then hsWritelog("dalraTo Debug", "Internet data has not changed from WeatherXML site " & href)
                End If
            Else
                ' Logs only while no reply has arrived yet.
                If pResponse = "" Then
                    If rtbDebugLog Then hsWritelog("dalraTo Debug", "No internet data returned from WeatherXML site " & href)
                End If
            End If
            'store the latest response
            If webResponse <> "" Then pResponse = webResponse

        Catch e As Exception
            ' On any error the caller sees "", which WeatherAccuweather treats as no data.
            Common.hsWritelogNoBlinkEx("dalraTo", "WeatherXML GetURL", e.Message)
            GetURL = ""
        End Try

    End Function

    '#############################################################################
    ' GET WEATHER DATA FROM ACCUWEATHER
    '#############################################################################
    Sub GetWeatherACCUWEATHER()

        ' Only slots 2, 4 and 10 are filled below for SendAWSWeather; the other entries of the 23
        ' stay Nothing.
        Dim aDay(22) As String

        ' Becomes True once any slot is filled, so SendAWSWeather is called only when there is
        ' something to send.
        Dim bExtendedForecast As Boolean

        Dim iContent As Short
        Dim sCity As String
        Dim oSensor As Sensor


        Try

            ' An empty strCodeArea skips the whole cycle, since the location code is part of the
            ' request URL.
            If strCodeArea = "" Then
                'No Accuweather code. Ignore
            Else

                ' 0 means no reply or a parse error, 1 current conditions, 2 forecast days found;
                ' 2 also passes the iContent > 0 test below.
                iContent = WeatherAccuweather()

                If rtbDebugLog Then hsWritelog("dalraTo Debug", "GetWeatherAccuweather iContent=" & iContent)
                If iContent = 2 Then
                    'Weather Forecast
                    sCity = Join(xmlForeicond, "|")
                    ' Each forecast array is joined with "|", e.g. highs 18, 20, 17, 19, 21 give
                    ' "18|20|17|19|21". A sensor is updated only when its Source is 1 and Change
                    ' returns True; Future() follows icon, high and rain updates but not the low.
                    oSensor = rtoForecastIconSensor
                    If oSensor.Source = 1 Then
                        FormatHTML(73, sCity, False)
                        If oSensor.Change(sCity) Then
                            UpdateSensorReading(rtoForecastIconSensor.Field, sCity)
                            Future()
                        End If
                    End If
                    oSensor = Nothing

                    sCity = Join(xmlForeHightemp, "|")
                    oSensor = rtoForecastMaxSensor
                    If oSensor.Source = 1 Then

                        FormatHTML(74, sCity, False)

                        If oSensor.Change(sCity) Then
                            UpdateSensorReading(rtoForecastMaxSensor.Field, sCity)
                            Future()
                        End If
                    End If
                    oSensor = Nothing


                    sCity = Join(xmlForeLowtemp, "|")
                    oSensor = rtoForecastMinSensor
                    If oSensor.Source = 1 Then

                        FormatHTML(75, sCity, False)

                        If oSensor.Change(sCity) Then
                            UpdateSensorReading(rtoForecastMinSensor.Field, sCity)
                        End If
                    End If
                    oSensor = Nothing

                    sCity = Join(xmlForeprcip, "|")
                    oSensor = rtoForecastRainSensor
                    If oSensor.Source = 1 Then

                        FormatHTML(76, sCity, False)

                        If oSensor.Change(sCity) Then
                            UpdateSensorReading(rtoForecastRainSensor.Field, sCity)
                            Future()
                        End If
                    End If
                    oSensor = Nothing

                End If

                ' Current readings are pushed whenever anything was parsed, using whatever xml*
                ' values the last parse left.
                If iContent > 0 Then

                    'SET LAST BACKUP DATE
                    rtdLastWeatherXMLBackupDate = Now()

                    ' A missing icon falls back to "29"; values of three or more characters are
                    ' not sent.
                    If xmlCurrentIcon = "" Then
                        xmlCurrentIcon = "29"
                    End If

                    If Len(xmlCurrentIcon) < 3 Then

                        oSensor = rtoCurrentIconSensor
                        If oSensor.Source = 1 Then

                            FormatHTML(72, xmlCurrentIcon, False)

                            If oSensor.Change(xmlCurrentIcon) Then
                                UpdateSensorReading(rtoCurrentIconSensor.Field, xmlCurrentIcon)
                            End If
                        End If
                        oSensor = Nothing
                    End If

                    oSensor = rtoTemperatureSensor
                    If oSensor.Source = 1 Then

                        FormatHTML(69, xmlCurrentTemp, False)

                        If oSensor.Change(xmlCurrentTemp) Then
                            ' Numeric readings are stored times 100, so a temperature of "21.5" is
                            ' written as 2150.
                            UpdateSensorReading(oSensor.Field, Database.ValNum(xmlCurrentTemp) * 100)
                        End If
                    End If
                    oSensor = Nothing

                    oSensor = rtoHumiditySensor
                    If oSensor.Source = 1 Then

                        FormatHTML(71, xmlHumidity, False)

                        If oSensor.Change(xmlHumidity) Then
                            UpdateSensorReading(oSensor.Field, Database.ValNum(xmlHumidity) * 100)
                        End If
                    End If
                    oSensor = Nothing


                    oSensor = rtoWindSensor
                    If oSensor.Source = 1 Then

                        FormatHTML(67, xmlWindSpeed, False)

                        If oSensor.Change(xmlWindSpeed) Then
                            UpdateSensorReading(oSensor.Field, Database.ValNum(xmlWindSpeed) * 100)
                        End If
                    End If
                    oSensor = Nothing

                    If rtbDebugLog Then hsWritelog("dalraTo Debug", "UV SourceDC=>" & rtoUVSensor.SourceDC & "<, UV Source=" & CShort(rtoUVSensor.Source) & ", UV Index=" & xmlUVIndex)

                    ' Only one- or two-character UV values go on; an empty index is skipped.
                    If Len(xmlUVIndex) = 1 Or Len(xmlUVIndex) = 2 Then
                        oSensor = rtoUVSensor

                        If oSensor.Source = 1 Then

                            FormatHTML(78, xmlUVIndex & " <small><font color='gray'>(AccuWeather)</font></small><br><small>@ " & xmlLastUpdateTime & "</small>", False)

                            If oSensor.Change(xmlUVIndex) Then
                                ' Change sees the raw value, while the stored reading is what
                                ' ValidateUV returns, times 100.
                                xmlUVIndex = Rain8Module.ValidateUV(xmlUVIndex)
                                UpdateSensorReading(rtoUVSensor.Field, Database.ValNum(xmlUVIndex) * 100)
                            End If

                        End If
                        oSensor = Nothing
                    End If


                    ' When hs.isOn for rtsHouseCode & 88 is False, readings whose
                    ' rtiWeatherSensorSource entry is 0 go to SendAWSWeather: entry 0 puts
                    ' temperature in slot 2, entry 3 wind in slot 4, entry 1 humidity in slot 10.
                    If Not hs.isOn(rtsHouseCode & 88) Then
                        bExtendedForecast = False
                        If rtiWeatherSensorSource(0) = 0 Then
                            aDay(2) = xmlCurrentTemp
                            bExtendedForecast = True
                        End If
                        If rtiWeatherSensorSource(3) = 0 Then
                            aDay(4) = xmlWindSpeed
                            bExtendedForecast = True
                        End If
                        If rtiWeatherSensorSource(1) = 0 Then
                            aDay(10) = xmlHumidity
                            bExtendedForecast = True
                        End If
                        If bExtendedForecast Then WeatherAWS.SendAWSWeather(aDay, 2, "AccuWeather")
                    End If

                End If

            End If

        Catch e As Exception
            ' Any error ends the cycle after logging; sensor updates made before it stay in place.
            Common.hsWritelogNoBlinkEx("dalraTo", "GetWeatherAccuweather", e.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Maps a feed icon number to an entry of ACCUWEATHER_ICON. Val gives 0 for non-numeric text,
    ''' so "abc" picks entry 0; negative or too-large numbers return "0".
    ''' </summary>
    Private Function AccuWeatherIcon(ByVal sIcon As String) As String

        Dim iIcon As Integer

        ' CInt rounds Val's double, e.g. "7.6" gives 8, with halves going to even ("2.5" gives 2).
        iIcon = CInt(Val(sIcon))

        If iIcon < 0 Or iIcon >= ACCUWEATHER_ICON.Length Then
            AccuWeatherIcon = "0"
        Else
            AccuWeatherIcon = ACCUWEATHER_ICON(iIcon)
        End If
    End Function

    ''' <summary>
    ''' Downloads and parses one reply: units first, then local time, current conditions and the day
    ''' list. Each section is optional, and the result says how far it got: 0 for no reply or any
    ''' exception, 1 when currentconditions exists, 2 when day nodes exist.
    ''' </summary>
    Function WeatherAccuweather() As Short
        'Purpose: Gets xml data from http://www.Accuweather.com

        Dim oNode As Xml.XmlNode
        Dim oNode2 As Xml.XmlNode
        Dim oNode3 As Xml.XmlNode

        Dim oItemList As Xml.XmlNodeList

        Dim sTemp As String
        Dim sCity As String
        Dim urlAddress As String
        Dim webResponse As String

        Dim xmlDoc As Xml.XmlDocument

        Dim iContent As Short = 0

        ' These stay False when the units block or a child is missing, so values are then read as
        ' Celsius, m/s and cm.
        Dim bTempF As Boolean
        Dim bRainF As Boolean
        Dim bWindSpeedF As Boolean

        Dim iNode As Integer

        ' Rnd() appends a random number so repeated requests use a different URL.
        urlAddress = "http://forecastfox.accuweather.com/adcbin/forecastfox/weather_data.asp?metric=1&location=" & strCodeArea & "&cachebust=" & Rnd()

        webResponse = GetURL(urlAddress)

        If rtbDebugLog Then hsWritelog("dalraTo Debug", "AccuWeather Data=" & Left(webResponse, 100))

        ' An empty reply returns 0 before any global is touched.
        If webResponse = "" Then
            WeatherAccuweather = iContent
            Exit Function
        End If

        xmlDoc = New Xml.XmlDocument

        Try

            xmlDoc.LoadXml(webResponse)

            oItemList = xmlDoc.GetElementsByTagName("units")
            ' Only the first units element is read; any unit text other than "C", "m/s" or "cm"
            ' sets the flag, so "F" marks Fahrenheit.
            If oItemList.Count > 0 Then
                For Each oNode In oItemList(0).ChildNodes
                    If oNode Is Nothing Then Exit For

                    Select Case oNode.Name
                        Case "temp"
                            bTempF = oNode.InnerText <> "C"

                        Case "speed"
                            bWindSpeedF = oNode.InnerText <> "m/s"

                        Case "prec"
                            bRainF = oNode.InnerText <> "cm"
                    End Select
                Next
            End If

            Dim Precipconv As Double

            ' Scales forecast precipitation: non-cm amounts times 100, e.g. 0.25 gives 25; cm
            ' amounts times 10, e.g. 1.2 gives 12.
            If bRainF Then
                Precipconv = 100
            Else
                Precipconv = 10
            End If


            oItemList = xmlDoc.GetElementsByTagName("local")


            If oItemList.Count > 0 Then
                For Each oNode In oItemList(0).ChildNodes
                    If oNode Is Nothing Then Exit For

                    Select Case oNode.Name
                        Case "city"
                            sCity = oNode.InnerText

                        Case "time"
                            xmlLastUpdateTime = oNode.InnerText
                            sTemp = xmlLastUpdateTime

                            xmlTime = sTemp

                        Case "gmtdiff"
                            xmlDate = StdDate(Now)

                    End Select
                Next

                oNode = Nothing
            End If


            oItemList = xmlDoc.GetElementsByTagName("currentconditions")

            If oItemList.Count > 0 Then

                ' Set before the children are read, so a currentconditions element with no usable
                ' children still returns 1.
                iContent = 1

                For Each oNode In oItemList(0).ChildNodes
                    If oNode Is Nothing Then Exit For

                    Select Case oNode.Name
                        Case "temperature"
                            xmlCurrentTemp = CStr(Val(oNode.InnerText))

                            If bTempF And rtbMetricTemp Then ' F=>C
                                ' Relies on implicit string-to-number conversion; e.g. 77 F gives
                                ' (77-32)/1.8 = 25 C. Math.Round rounds halves to even.
                                xmlCurrentTemp = CStr(Math.Round(CDbl(CStr(Val(CStr(xmlCurrentTemp - 32)) / 1.8))))

                            ElseIf Not bTempF And Not rtbMetricTemp Then 'C=>F
                                ' Example: 20 C gives 20*1.8+32 = 68 F.
                                xmlCurrentTemp = CStr(Math.Round(CDbl(CStr(Val(xmlCurrentTemp) * 1.8 + 32))))
                            End If

                        Case "precip"
                            xmlCurrentRain = CStr(Val(oNode.InnerText))

                            If bRainF And rtbMetricRain Then ' I=>M
                                ' Inches to mm rounded to a whole number, e.g. 0.5 gives 12.7,
                                ' stored as "13".
                                xmlCurrentRain = CStr(Math.Round(xmlCurrentRain * 25.4))

                            ElseIf Not bRainF And Not rtbMetricRain Then 'cm=>I
                                ' Example: 1.27 cm gives 0.5 in.
                                xmlCurrentRain = CStr(Math.Round(xmlCurrentRain / 2.54, 2))

                            ElseIf Not bRainF And rtbMetricRain Then 'cm=>M
                                ' cm to mm, e.g. 1.3 gives 13.
                                xmlCurrentRain = CStr(Math.Round(xmlCurrentRain * 10))

                            End If

                        Case "weathericon"
                            ' Stored already mapped through ACCUWEATHER_ICON.
                            xmlCurrentIcon = AccuWeatherIcon(oNode.InnerText)

                        Case "windspeed"
                            xmlWindSpeed = CStr(Val(oNode.InnerText))

                            If bWindSpeedF And rtbMetricWind Then
                                ' Non-m/s speeds are scaled by 1.609 to km/h, e.g. 10 gives 16.
                                xmlWindSpeed = CStr(Math.Round(CDbl(CStr(Val(xmlWindSpeed) * 1.60934398))))

                            ElseIf rtbMetricWind And Not bWindSpeedF Then
                                ' m/s to km/h, e.g. 5 gives 18.
                                xmlWindSpeed = CStr(Math.Round(CDbl(CStr(Val(xmlWindSpeed) * 3.6))))

                            ElseIf Not bWindSpeedF And Not rtbMetricWind Then
                                ' Example: 10 gives 22.37, which rounds to 22.
                                xmlWindSpeed = CStr(Math.Round(CDbl(CStr(Val(xmlWindSpeed) * 2.23693629))))
                            End If

                        Case "humidity"
                            xmlHumidity = CStr(Val(oNode.InnerText))

                        Case "uvindex"
                            ' The UV value comes from the first attribute of uvindex, not its
                            ' text; a node without attributes raises an error and the whole parse
                            ' returns 0.
                            xmlUVIndex = CStr(Val(oNode.Attributes(0).Value)) 'Changed in 2.9.1.40

                    End Select
                Next
            End If


            oItemList = xmlDoc.GetElementsByTagName("day")

            If oItemList.Count > 0 Then

                ' Forecast presence sets iContent to 2 and stamps glastran, whether or not
                ' currentconditions was seen.
                iContent = 2

                glastran = Now

                For Each oNode In oItemList
                    If oNode Is Nothing Then Exit For

                    ' The first attribute must be numeric; days 1 to 5 map to indexes 0 to 4, e.g.
                    ' "3" gives index 2, and any other number is skipped.
                    If IsNumeric(oNode.Attributes(0).Value) Then ' -Check to fix error in Weather process... v3.0.0.04
                        iNode = CInt(Val(oNode.Attributes(0).Value)) - 1
                        If iNode >= 0 And iNode <= 4 Then

                            'Initialize values
                            xmlForeprcip(iNode) = "0"
                            ' Rain restarts at "0" and the icon at "" for each day, so amounts
                            ' don't build up across parses; highs and lows are not reset and keep
                            ' earlier values if missing.
                            xmlForeicond(iNode) = ""

                            'Find the greatest temperature, lowest
                            'temp, total precipitation and one icon
                            'day or nighttime to represent the day
                            For Each oNode2 In oNode.ChildNodes
                                If oNode2 Is Nothing Then Exit For

                                Select Case oNode2.Name
                                    Case "daytime"
                                        For Each oNode3 In oNode2.ChildNodes
                                            If oNode3 Is Nothing Then Exit For

                                            Select Case oNode3.Name
                                                Case "precipamount"
                                                    ' Daytime and nighttime amounts are each scaled by
                                                    ' Precipconv, rounded and summed, e.g. 0.1 and 0.2
                                                    ' inches give 10 + 20 = 30.
                                                    xmlForeprcip(iNode) = CStr(Val(xmlForeprcip(iNode)) + Math.Round(Val(oNode3.InnerText) * Precipconv))

                                                Case "weathericon"
                                                    ' The day's icon comes only from the daytime block.
                                                    xmlForeicond(iNode) = AccuWeatherIcon(oNode3.InnerText)

                                                Case "hightemperature"
                                                    xmlForeHightemp(iNode) = CStr(Val(oNode3.InnerText))
                                            End Select
                                        Next
                                    Case "nighttime"
                                        For Each oNode3 In oNode2.ChildNodes
                                            If oNode3 Is Nothing Then Exit For

                                            Select Case oNode3.Name
                                                Case "precipamount"
                                                    xmlForeprcip(iNode) = CStr(Val(xmlForeprcip(iNode)) + Math.Round(Val(oNode3.InnerText) * Precipconv))

                                                Case "lowtemperature"
                                                    xmlForeLowtemp(iNode) = CStr(Val(oNode3.InnerText))
                                            End Select
                                        Next
                                End Select
                            Next

                            'convert to desired units
                            If bTempF And rtbMetricTemp Then ' F=>C
                                ' Forecast temperatures use the same conversions as the current
                                ' temperature, e.g. a high of 59 F becomes 15 C.
                                xmlForeHightemp(iNode) = CStr(Math.Round(CDbl(CStr(Val(CStr(xmlForeHightemp(iNode) - 32)) / 1.8))))
                                xmlForeLowtemp(iNode) = CStr(Math.Round(CDbl(CStr(Val(CStr(xmlForeLowtemp(iNode) - 32)) / 1.8))))
                                xmlForeprcip(iNode) = CStr(Math.Round(xmlForeprcip(iNode) * 25.4))
                            ElseIf Not bTempF And Not rtbMetricTemp Then 'C=>F
                                xmlForeHightemp(iNode) = CStr(Math.Round(CDbl(CStr(Val(xmlForeHightemp(iNode)) * 1.8 + 32))))
                                xmlForeLowtemp(iNode) = CStr(Math.Round(CDbl(CStr(Val(xmlForeLowtemp(iNode)) * 1.8 + 32))))
                                xmlForeprcip(iNode) = CStr(Math.Round(xmlForeprcip(iNode) / 25.4))
                            End If
                        End If
                    End If

                Next

                ' Read after every day node is processed, so they reflect index 0 whatever order
                ' the days arrived in.
                pMax = xmlForeHightemp(0)
                pCond = xmlForeicond(0)
                pIcon = xmlCurrentIcon

            End If

            oItemList = Nothing
            oNode = Nothing
            oNode2 = Nothing
            oNode3 = Nothing
            xmlDoc = Nothing

            WeatherAccuweather = iContent

        Catch ex As Exception
            If rtbDebugLog Then hsWritelog("dalraTo Debug", "AccuWeather ParseError " & ex.Message)
            oItemList = Nothing
            oNode = Nothing
            oNode2 = Nothing
            oNode3 = Nothing
            xmlDoc = Nothing
            ' Any exception, such as malformed XML in LoadXml, returns 0; globals assigned before
            ' the error keep their new values.
            WeatherAccuweather = 0

        End Try

    End Function


End Module
