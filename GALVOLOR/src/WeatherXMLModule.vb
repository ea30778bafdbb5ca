' Polls a weather web service for current conditions and, on every eighth reply, a five-day
' forecast, parses the XML reply, and pushes the values to sensors, the HTML display and the local
' weather station feed. GetWeatherXML is the timer entry point. Once the code area, partner ID and
' license are set and more than 30 minutes have passed since glastran, it calls WeatherXML, which
' builds the request URL and calls GetURL. GetURL works in two steps: when the shared buffer
' rtsINET_Data(1) is empty it starts a request and returns "", and a later call takes and clears
' whatever reply is then in the buffer. WeatherXML fills the shared xml* values and arrays and
' returns 0, 1 or 2, and GetWeatherXML uses that number to pick which sensors to update; module
' fields keep the last reply, update time and good high temperature between calls.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic
Imports VB = Microsoft.VisualBasic
Imports System.IO
Imports System.Xml

Module WeatherXMLModule

    '*******************************************************************************************************
    '    Internal Shared Variables
    '*******************************************************************************************************
    Private strUnit As String

    ' DateTime value for xml read
    Private xmlDate, xmlTime As String

    'used for conditions in xml
    Dim pCond, pIcon, pResponse As String
    ''' <summary>
    ''' WeatherXML reads Val(pMax) = -999 as meaning no saved high exists. Until a forecast with a
    ''' real day-0 high has been read, a missing high is filled from day 1 instead of from pCond,
    ''' pIcon and pMax.
    ''' </summary>
    Dim pMax As String = "-999"

    '*******************************************************************************************************
    '    This function determines if there is any xml data returned from TCP/IP
    '*******************************************************************************************************
    Public Function GetAvailableXMLData() As Boolean
        Dim i As Integer

        Try

            i = 20
            ' When rtiUseIEMode is 0, data is ready as soon as the reply buffer is non-empty. In
            ' any other mode, it is ready as soon as the temp file exists under gDataPath, Data,
            ' dalraTo.
            If rtiUseIEMode = 0 Then
                i = 30
                Return (rtsINET_Data(1) <> "")
            End If
            i = 60
            Return (System.IO.File.Exists(gDataPath & Slash & "Data" & Slash & "dalraTo" & Slash & "~TempWeatherXML.txt"))
        Catch ex As Exception
            ' Any exception, such as a bad path, reports no data. It is logged only when debug
            ' logging is on.
            i = 90
            If rtbDebugLog = True Then
                i = 100
                hsWritelogEx("dalraTo", "GetAvailableXMLData", ex.Message)
                i = 110
            End If
            Return (False)
        End Try

    End Function
    '********************************************************************************************
    '    Processes weather data from TCP/IP
    '********************************************************************************************

    Public Function GetURL(ByVal href As String) As String
        Dim sResult As String
        Dim i As Integer

        Try

            i = 20
            i = 30


            ' The reply buffer is read first, so this call returns the reply to a request started
            ' by an earlier call, not to href itself.
            sResult = rtsINET_Data(1)
            i = 40
            GetURL = sResult

            i = 50
            ' An empty buffer means no reply is waiting. A request is started and "" is returned,
            ' so the caller gets this request's answer on a later call.
            If sResult = "" Then
                i = 60
                oTCPClient.GetURL(1, href)
                i = 90
            Else
                i = 120
                ' Clearing the buffer after taking a reply keeps the same text from being returned
                ' twice. It also makes the next call start a fresh request.
                rtsINET_Data(1) = ""
                i = 130
            End If

            i = 470
            GetURL = sResult
            i = 490
            If sResult <> "" Then
                i = 500
                ' The display is stamped with the current day and time in gTimeFormat only when
                ' the reply text differs from the last remembered reply. An identical reply leaves
                ' the stamp unchanged.
                If sResult <> pResponse Then
                    i = 510
                    FormatHTML(87, TextualDay(Now) & " " & Now.ToString(gTimeFormat), True)
                    i = 520
                End If
                i = 530
                If rtbDebugLog = True Then
                    i = 540
                    ' An identical reply is still returned and parsed. It is only noted in the
                    ' debug log.
                    If pResponse = sResult Then
                        i = 550
                        hsWritelog("dalraTo Debug", "Internet data has not changed from WeatherXML site " & href)
                        i = 560
                    End If
                    i = 570
                End If
                i = 580
            Else

                ' pResponse is "" until a first reply arrives, and the no-data message is logged
                ' only then.
                If pResponse = "" Then
                    i = 590
                    If rtbDebugLog = True Then
                        i = 600
                        hsWritelog("dalraTo Debug", "No internet data returned from WeatherXML site " & href)
                        i = 610
                    End If
                    i = 620
                End If
            End If

            i = 630
            ' Only a reply is remembered, so the next reply is compared with the last one.
            If sResult <> "" Then pResponse = sResult

        Catch ex As Exception

            i = 650
            ' On any exception the caller gets "". WeatherXML treats this the same as no reply, so
            ' glastran is not moved and the next timer tick retries.
            hsWritelogNoBlinkEx("dalraTo", "WeatherXML GetURL", ex.Message)
            GetURL = "" 'Return nothing for error
        End Try
    End Function


    '*******************************************************************************************************
    '   This gets called from a timer event
    '*******************************************************************************************************

    Public Sub GetWeatherXML()

        Dim i As Integer

        Dim rCurrentSensor As Sensor
        Dim rForecastSensor As Sensor
        Dim rWindSensor As Sensor
        Dim rHumiditySensor As Sensor
        Dim rUvSensor As Sensor
        Dim value As String
        Dim iContent As Short
        ' The array has slots 0 to 22, but only slots 2, 4 and 10 are ever filled here. The other
        ' slots stay Nothing when the array is passed to SendAWSWeather.
        Dim newStations(22) As String
        Dim awsDeviceOn As Boolean

        Try

            i = 20
            ' All three settings must be non-empty, and more than 30 minutes must have passed
            ' since glastran. glastran only moves when WeatherXML receives a non-empty reply, so
            ' while GetURL waits for a reply, every tick tries again. Example: with a reply stored
            ' at 10:00, a tick at 10:31 runs and a tick at 10:20 does not.
            If ((strCodeArea <> "") And (strPartnerID <> "") And (strLicense <> "")) And _
            (DateDiff(DateInterval.Minute, glastran, Now) > 30) Then

                i = 30
                iContent = WeatherXML() ' will return a value above 0 if we have fresh data

                i = 40
                If rtbDebugLog = True Then
                    i = 50
                    hsWritelog("dalraTo Debug", "GetWeatherXML iContent=" & iContent)
                    i = 60
                End If

                'Set sensor values
                i = 70
                ' Forecast sensors change only when WeatherXML read day nodes. Each array is
                ' joined with "|", for example highs 25, 27, 24, 22, 23 become "25|27|24|22|23".
                If iContent = 2 Then ' this is the forecast being updated
                    i = 80
                    value = Join(xmlForeicond, "|")
                    i = 90
                    rForecastSensor = rtoForecastIconSensor
                    i = 100
                    ' Only sensors whose Source is 1 are fed from this data. The display is
                    ' refreshed on every pass, while the sensor reading and Future() run only when
                    ' Change returns True.
                    If rForecastSensor.Source = 1 Then

                        i = 110
                        FormatHTML(73, value, False)
                        i = 120
                        If rForecastSensor.Change(value) Then
                            i = 130
                            UpdateSensorReading(rtoForecastIconSensor.Field, value)
                            i = 140
                            Future()
                            i = 150
                        End If

                        i = 160
                    End If
                    i = 170
                    rForecastSensor = Nothing

                    i = 180
                    value = Join(xmlForeHightemp, "|")
                    i = 190
                    rForecastSensor = rtoForecastMaxSensor
                    i = 200
                    If rForecastSensor.Source = 1 Then

                        i = 210
                        FormatHTML(74, value, False)
                        i = 220
                        If rForecastSensor.Change(value) Then
                            i = 230
                            UpdateSensorReading(rtoForecastMaxSensor.Field, value)
                            i = 240
                            Future()
                            i = 250
                        End If

                        i = 260
                    End If
                    i = 270
                    rForecastSensor = Nothing

                    i = 280
                    value = Join(xmlForeLowtemp, "|")
                    i = 290
                    rForecastSensor = rtoForecastMinSensor
                    i = 300
                    If rForecastSensor.Source = 1 Then

                        i = 310
                        FormatHTML(75, value, False)
                        i = 320
                        ' Unlike the icon, high and rain forecasts, a changed low forecast updates
                        ' the sensor without calling Future().
                        If rForecastSensor.Change(value) Then
                            i = 330
                            UpdateSensorReading(rtoForecastMinSensor.Field, value)
                            i = 340
                        End If

                        i = 350
                    End If
                    i = 360
                    rForecastSensor = Nothing

                    i = 370
                    value = Join(xmlForeprcip, "|")
                    i = 380
                    rForecastSensor = rtoForecastRainSensor
                    i = 390
                    If rForecastSensor.Source = 1 Then

                        i = 400
                        FormatHTML(76, value, False)
                        i = 410
                        If rForecastSensor.Change(value) Then
                            i = 420
                            UpdateSensorReading(rtoForecastRainSensor.Field, value)
                            i = 430
                            Future()
                            i = 440
                        End If

                        i = 450
                    End If
                    i = 460
                    rForecastSensor = Nothing

                    i = 470
                End If

                i = 480
                ' A return of 1 or 2 means current conditions were read from the reply. The backup
                ' date is stamped before any sensor is touched.
                If iContent > 0 Then
                    i = 490
                    rtdLastWeatherXMLBackupDate = Now()

                    i = 500
                    ' An empty icon is replaced by a fixed default before display, so the icon
                    ' sensor never receives an empty string.
                    If xmlCurrentIcon = "" Then
                        i = 510
                        xmlCurrentIcon = "29"
                        i = 520
                    End If

                    'current icon status
                    i = 530
                    ' Only icon values of one or two characters are shown or stored. Longer text
                    ' is skipped.
                    If xmlCurrentIcon.Length < 3 Then
                        i = 540
                        rCurrentSensor = rtoCurrentIconSensor
                        i = 550
                        If rCurrentSensor.Source = 1 Then

                            i = 560
                            FormatHTML(72, xmlCurrentIcon, False)
                            i = 570
                            If rCurrentSensor.Change(xmlCurrentIcon) Then
                                i = 580
                                UpdateSensorReading(rtoCurrentIconSensor.Field, xmlCurrentIcon)
                                i = 590
                            End If

                            i = 600
                        End If
                        i = 610
                        rCurrentSensor = Nothing
                        i = 620
                    End If

                    i = 630
                    rCurrentSensor = rtoTemperatureSensor
                    i = 640
                    If rCurrentSensor.Source = 1 Then

                        i = 650
                        FormatHTML(69, xmlCurrentTemp, False)
                        i = 660
                        If rCurrentSensor.Change(xmlCurrentTemp) Then
                            i = 670
                            ' The reading is stored scaled by 100, for example "21" becomes 2100,
                            ' while the display gets the unscaled text. Humidity and wind speed
                            ' below follow the same pattern.
                            UpdateSensorReading(rCurrentSensor.Field, ValNum(xmlCurrentTemp) * 100)
                            i = 680
                        End If

                        i = 690
                    End If
                    i = 700
                    rCurrentSensor = Nothing

                    i = 710
                    rHumiditySensor = rtoHumiditySensor
                    i = 720
                    If rHumiditySensor.Source = 1 Then

                        i = 730
                        FormatHTML(71, xmlHumidity, False)
                        i = 740
                        If rHumiditySensor.Change(xmlHumidity) Then
                            i = 750
                            UpdateSensorReading(rHumiditySensor.Field, ValNum(xmlHumidity) * 100)
                            i = 760
                        End If

                        i = 770
                    End If
                    i = 780
                    rHumiditySensor = Nothing

                    i = 790
                    rWindSensor = rtoWindSensor
                    i = 800
                    If rWindSensor.Source = 1 Then

                        i = 810
                        FormatHTML(67, xmlWindSpeed, False)
                        i = 820
                        If rWindSensor.Change(xmlWindSpeed) Then
                            i = 830
                            UpdateSensorReading(rWindSensor.Field, ValNum(xmlWindSpeed) * 100)
                            i = 840
                        End If

                        i = 850
                    End If
                    i = 860
                    rWindSensor = Nothing

                    i = 870
                    If rtbDebugLog = True Then
                        i = 880
                        hsWritelog("dalraTo Debug", "UV SourceDC=>" & rtoUVSensor.SourceDC & _
                                   "<, UV Source=" & rtoUVSensor.Source & ", UV Index=" & xmlUVIndex)
                        i = 890
                    End If

                    i = 900
                    ' Only a single-character index is used, so values from 0 to 9 pass. "10" or
                    ' an empty string is skipped entirely.
                    If xmlUVIndex.Length = 1 Then
                        i = 910

                        rUvSensor = rtoUVSensor

                        i = 920
                        If rUvSensor.Source = 1 Then

                            i = 930
                            FormatHTML(78, xmlUVIndex & " <small><font color='gray'>(WEATHER.COM)</font></small><br><small>@ " & xmlLastUpdateTime & "</small>", False)
                            'forces display to update, often times the xmlUVIndex and xmlLastDataTime is the same as previous
                            i = 940
                            ' ValidateUV runs only after Change returns True and before the value
                            ' is stored. The display line above therefore shows the value before
                            ' validation.
                            If rUvSensor.Change(xmlUVIndex) Then
                                i = 950
                                xmlUVIndex = ValidateUV(xmlUVIndex)
                                i = 960
                                UpdateSensorReading(rtoUVSensor.Field, ValNum(xmlUVIndex) * 100)
                                i = 970
                            End If
                            i = 980

                        End If

                        i = 990
                        rUvSensor = Nothing
                        i = 1000

                    End If

                    'while the virtual device is off, send the temperature, wind speed and humidity
                    'values that come from the internet to homeseer

                    i = 1010
                    ' The internet values go to the station feed only while that device is off.
                    ' Each value is sent only when its matching rtiWeatherSensorSource entry is 0.
                    If hs.isOn(rtsHouseCode & 88) = False Then
                        i = 1020
                        awsDeviceOn = False

                        'temp from internet
                        i = 1030
                        ' Source slot 0 maps to feed slot 2 (temperature), source slot 3 maps to
                        ' feed slot 4 (wind speed), and source slot 1 maps to feed slot 10
                        ' (humidity).
                        If rtiWeatherSensorSource(0) = 0 Then
                            i = 1040
                            newStations(2) = xmlCurrentTemp
                            i = 1050
                            awsDeviceOn = True
                            i = 1060
                        End If

                        'wind speed from internet
                        i = 1070
                        If rtiWeatherSensorSource(3) = 0 Then
                            i = 1080
                            newStations(4) = xmlWindSpeed
                            i = 1090
                            awsDeviceOn = True
                            i = 1100
                        End If

                        'humidity from internet
                        i = 1110
                        If rtiWeatherSensorSource(1) = 0 Then
                            i = 1120
                            newStations(10) = xmlHumidity
                            i = 1130
                            awsDeviceOn = True
                            i = 1140
                        End If

                        i = 1150
                        ' SendAWSWeather is called only when at least one of the three values was
                        ' placed in the array.
                        If awsDeviceOn = True Then ' we got one or more value from the internet so send them.
                            i = 1160
                            SendAWSWeather(newStations, 2, "WEATHER.COM")
                            i = 1170

                        End If

                        i = 1180

                    End If
                    i = 1190

                End If


                i = 1200
            End If

        Catch ex As Exception

            i = 1220
            ' This catch also receives any non-XML exception thrown inside WeatherXML, because
            ' WeatherXML handles only XmlException itself.
            hsWritelogNoBlinkEx("dalraTo", "GetWeatherXML", ex.Message)

        End Try

    End Sub


    '********************************************************************************************
    '    Processes weather data from TCP/IP
    '********************************************************************************************
    Public Function WeatherXML() As Short

        Dim lHigh As Boolean
        Dim cTime As String
        Dim i As Integer
        Dim icontent As Short
        Dim lastLink As Short
        Dim xPath, xTemp() As String
        Dim xmldoc As Xml.XmlDocument
        Dim head, links, currentdate, dayf, navitem As Xml.XmlNode
        Dim nodes As XmlNodeList
        Dim childnode As XmlNode
        Dim item As Xml.XmlNode
        Dim xmlItem As Integer
        Dim xmlLocation As String
        Dim dayfcount As String
        Dim xmlUrl As String
        Dim xmlresponse As String


        Dim metricTemp As Boolean
        Dim metricSpeed As Boolean

        ' Initialize variables.
        i = 20
        icontent = 0

        i = 30
        ' The forecast days parameter is added only when the counter is 0. Because the counter
        ' cycles through 0 to 7 on each non-empty reply, one request in eight asks for the
        ' forecast.
        If rtiForecastModulo = 0 Then  'check if forecast day equals 0, asking for the high temp
            i = 40
            dayfcount = "&dayf=6"
            i = 50
        Else
            i = 60
            dayfcount = ""
            i = 70
        End If

        'try get from weather.com
        i = 80
        ' Rnd() is appended so each request URL differs from the one before. strUnit is passed
        ' through as the unit parameter.
        xmlUrl = "http://xoap.weather.com/weather/local/" & strCodeArea & _
        "?cc=*&prod=xoap&link=xoap&par=" & strPartnerID & _
        "&key=" & strLicense & dayfcount & _
        "&unit=" & strUnit & "&cachebust=" & Rnd()


        i = 90

        xmlresponse = GetURL(xmlUrl)

        i = 100
        If rtbDebugLog = True Then
            i = 110
            hsWritelog("dalraTo Debug", "WeatherXML Data=" & Left(xmlresponse, 100))
            i = 120
        End If

        i = 130
        ' An empty reply covers both a request that is still waiting and a GetURL failure. In both
        ' cases 0 is returned, and glastran and the forecast counter stay unchanged.
        If xmlresponse = "" Then

            'no internet - nothing to update
            Return icontent
        End If

        i = 160
        ' From here the 30-minute wait in GetWeatherXML restarts, even if the reply later fails to
        ' parse.
        glastran = Now() 'save time of last time data is brought in

        i = 170
        ' Example: after a reply with the counter at 7, it becomes 0, so the next request asks for
        ' the forecast; after that reply it becomes 1.
        rtiForecastModulo = (rtiForecastModulo + 1) Mod 8

        i = 180
        xmldoc = New Xml.XmlDocument()
        i = 190

        Try

            'Load the string into the xml document
            i = 200
            ' Malformed XML throws XmlException, which is caught below and returns 0. By then
            ' glastran and the counter have already advanced.
            xmldoc.LoadXml(xmlresponse)

            ' Add nodes to intermediate collection.
            i = 220
            nodes = xmldoc.GetElementsByTagName("head")


            'get met or english units
            i = 230
            ' Only the first head element is read. Its ut and us children set the two unit flags,
            ' which stay False when they are missing.
            If nodes.Count > 0 Then
                For Each head In nodes(0).ChildNodes
                    If head Is Nothing Then Exit For
                    If head.Name = "ut" Then
                        i = 250
                        ' metricTemp is True only when the feed unit is exactly "F", and
                        ' metricSpeed is True only when it is exactly "mph". The conversions below
                        ' use these flags.
                        metricTemp = (head.InnerText = "F")
                    ElseIf head.Name = "us" Then
                        metricSpeed = (head.InnerText = "mph")
                    End If
                Next
                i = 270
            End If

            'get town location name
            i = 280
            ' Only the first dnam child of the first loc element is taken as the location name.
            nodes = xmldoc.GetElementsByTagName("loc")
            i = 290
            If nodes.Count > 0 Then
                i = 300
                For Each navitem In nodes(0).ChildNodes
                    If navitem Is Nothing Then Exit For
                    If navitem.Name = "dnam" Then
                        i = 310
                        xmlLocation = navitem.InnerText
                        Exit For
                    End If
                Next

                i = 320

                i = 330
                head = Nothing
                i = 340
            End If

            'get the weather link string and link title for the world map.
            'only updates when watch or warnings on the weather.com website.

            'clear the array strings.
            i = 350
            ' Up to four alert link slots are kept in xmlLink and xmlLinkTitle. When fewer than
            ' four link elements arrive, the higher slots are cleared first, so stale alerts do
            ' not remain.
            nodes = xmldoc.GetElementsByTagName("link")
            i = 360
            If nodes.Count > 0 Then
                i = 370
                lastLink = nodes.Count - 1
                i = 380
                ' Example: with 2 link elements, lastLink is 1 and slots 1 to 3 are cleared, while
                ' slot 0 keeps its value until a link with pos="1" overwrites it.
                If lastLink > 3 Then
                    i = 390
                    lastLink = 3
                    i = 400
                ElseIf lastLink < 0 Then
                    i = 410
                    For xmlItem = 0 To 3
                        i = 420
                        xmlLink(xmlItem) = ""
                        i = 430
                        xmlLinkTitle(xmlItem) = ""
                        i = 440
                    Next
                    i = 450
                ElseIf lastLink < 3 Then
                    i = 460
                    For xmlItem = lastLink To 3
                        i = 470
                        xmlLink(xmlItem) = ""
                        i = 480
                        xmlLinkTitle(xmlItem) = ""
                        i = 490
                    Next
                    i = 500

                End If

                For Each links In nodes ' 3 watches old, cold, warnings. 
                    If links Is Nothing Then Exit For
                    xmlItem = -1
                    For Each item In links.Attributes
                        If item.Name = "pos" Then
                            ' pos is 1-based, so pos="2" fills slot 1. A missing pos, or a pos
                            ' outside 1 to 4, leaves xmlItem outside 0 to 3, and that link is
                            ' skipped.
                            xmlItem = CInt(Val(item.Value)) - 1
                        End If
                    Next
                    If xmlItem < 0 Or xmlItem > 3 Then Continue For
                    For Each childnode In links.ChildNodes
                        If childnode Is Nothing Then Exit For
                        If childnode.Name = "l" Then
                            ' The link is stored as InnerXml, so any markup inside l is kept. The
                            ' title is stored as plain InnerText.
                            xmlLink(xmlItem) = childnode.InnerXml
                        ElseIf childnode.Name = "t" Then
                            xmlLinkTitle(xmlItem) = childnode.InnerText
                        End If
                    Next
                Next
                i = 560
                ' END of hurricane watch
            End If

            i = 570
            nodes = xmldoc.GetElementsByTagName("cc")
            i = 580
            If nodes.Count > 0 Then
                For Each currentdate In nodes(0).ChildNodes
                    If currentdate Is Nothing Then Exit For
                    If currentdate.Name = "lsup" Then       'recent update time 8/16/09 9:02 PM
                        i = 590

                        ' Finding the update time is what marks current conditions as read, so a
                        ' cc element without lsup leaves the return value at 0 unless day nodes
                        ' follow.
                        icontent = 1
                        i = 610
                        xmlLastUpdateTime = currentdate.InnerText
                        i = 620
                        xTemp = Split(xmlLastUpdateTime, " ")
                        i = 630
                        ' Splitting on spaces and padding to four parts gives date, time, AM/PM
                        ' and zone. Example: "8/20/09 4:38 PM EDT" gives xPath "8/20/09 4:38 PM".
                        ' ReDim Preserve also drops any parts past the fourth.
                        ReDim Preserve xTemp(3)
                        i = 640
                        xPath = xTemp(0) & " " & xTemp(1) & " " & xTemp(2)
                        i = 650
                        If IsDate(xPath) Then
                            i = 660
                            If xTemp(3) = "GMT" Then
                                i = 670
                                ' A GMT time is shifted by rtiGMToffset hours. The resulting date
                                ' is converted back to text in the current culture's format.
                                xmlLastUpdateTime = DateAdd(DateInterval.Hour, rtiGMToffset, CDate(xPath))
                                i = 680
                            Else
                                i = 690
                                xmlLastUpdateTime = xPath
                                i = 700
                            End If
                            i = 710
                        End If

                        i = 720
                        ' The time is split again so the date part and the AM/PM part can be read.
                        ' The IsDate test below checks xPath, not this new text.
                        xTemp = Split(xmlLastUpdateTime, " ") ' 8/20/2009 4:38 PM
                        If IsDate(xPath) Then
                            i = 730
                            xmlDate = StdDate(CDate(xTemp(0)))
                        Else
                            ' When the update text is not a date, today's short date is used
                            ' instead.
                            xmlDate = StdDate(CDate(FormatDateTime(Now, DateFormat.ShortDate)))
                        End If

                        i = 740
                        If xTemp.Length - 1 > 1 Then
                            i = 750
                            ' For PM the hour gets 12 added, so "4:38" becomes "16:38". For AM or
                            ' a missing marker, the hour and minute are kept as they are.
                            If xTemp(2) <> "" AndAlso xTemp(2).ToUpper = "PM" Then
                                i = 760
                                xTemp = Split(xTemp(1), ":")
                                i = 770
                                xTemp(0) = Val(xTemp(0)) + 12
                                i = 780
                                cTime = xTemp(0) & ":" & xTemp(1)
                                i = 790
                            Else
                                i = 800
                                xTemp = Split(xTemp(1), ":")
                                i = 810
                                cTime = xTemp(0) & ":" & xTemp(1)
                                i = 820
                            End If
                            i = 830
                        ElseIf xTemp.Length - 1 = 1 AndAlso IsDate(xmlLastUpdateTime) Then  ' "UPDATE" IS NOT AVAILABLE
                            i = 840
                            cTime = xmlLastUpdateTime
                            i = 850
                        Else
                            i = 860
                            cTime = xmlTime
                            i = 870
                        End If


                        i = 880
                        ' A time equal to the last stored one means this reply repeats data
                        ' already read. The method returns 1 at once, leaving the remaining cc
                        ' children and the forecast unread.
                        If cTime = xmlTime Then ' we already got this data
                            Return icontent
                        End If

                        i = 910
                        ' The new time is stored only after the repeat check, so the next reply is
                        ' compared against this one.
                        xmlTime = cTime
                    ElseIf currentdate.Name = "tmp" Then
                        i = 920
                        ' A non-numeric temperature becomes 0 through Val, before any unit
                        ' conversion.
                        xmlCurrentTemp = Val(currentdate.InnerText)
                        i = 930
                        If metricTemp And rtbMetricTemp Then
                            i = 940
                            ' A Fahrenheit feed is converted when metric is wanted, for example 68
                            ' gives (68-32)/1.8 = 20. Math.Round rounds halves to even, so 2.5
                            ' gives 2.
                            xmlCurrentTemp = Math.Round(CDbl(CStr(Val(CStr(CDbl(xmlCurrentTemp) - 32)) / 1.8)))
                            i = 950
                        ElseIf Not metricTemp And Not rtbMetricTemp Then 'F and F
                            i = 960
                            ' When the feed is not Fahrenheit and metric is not wanted, Celsius is
                            ' converted up, for example 20 gives 20*1.8+32 = 68. When the feed
                            ' unit already matches the wanted unit, the value is kept unchanged.
                            xmlCurrentTemp = Math.Round(CDbl(CStr((Val(xmlCurrentTemp) * 1.8) + 32)))
                            i = 970
                        End If

                    ElseIf currentdate.Name = "icon" Then               'CURR
                        i = 980
                        xmlCurrentIcon = Val(currentdate.InnerText)
                    ElseIf currentdate.Name = "wind" Then               'CURR
                        For Each head In currentdate.ChildNodes
                            If head.Name = "s" Then
                                i = 990
                                xmlWindSpeed = Val(head.InnerText)
                                i = 1000
                                If metricSpeed And rtbMetricWind Then
                                    i = 1010
                                    ' A mph feed is converted when metric wind is wanted, for
                                    ' example 10 gives 16.09 and rounds to 16. A non-mph feed with
                                    ' metric not wanted is divided, so 16 gives 9.94 and rounds to
                                    ' 10.
                                    xmlWindSpeed = Math.Round(CDbl(CStr(Val(xmlWindSpeed) * 1.60934398)))
                                    i = 1020
                                ElseIf Not metricSpeed And Not rtbMetricWind Then
                                    i = 1030
                                    xmlWindSpeed = Math.Round(CDbl(CStr(Val(xmlWindSpeed) / 1.60934398)))
                                    i = 1040
                                End If
                                Exit For
                            End If
                        Next
                    ElseIf currentdate.Name = "hmid" Then               'CURR
                        i = 1050
                        ' Humidity and UV are stored as read, with no unit handling. Val turns
                        ' text such as "N/A" into 0.
                        xmlHumidity = Val(currentdate.InnerText)
                    ElseIf currentdate.Name = "uv" Then               'CURR
                        For Each head In currentdate.ChildNodes
                            If head.Name = "i" Then
                                i = 1060
                                xmlUVIndex = Val(head.InnerText)
                                Exit For
                            End If
                        Next
                    End If
                Next
                i = 1080
            End If

            'READ FORECAST
            i = 1090
            nodes = xmldoc.GetElementsByTagName("day")
            i = 1100
            If nodes.Count > 0 Then
                i = 1130
                ' Any day element marks the reply as a forecast, even when no cc element was
                ' found.
                icontent = 2
                For Each dayf In nodes
                    If dayf Is Nothing Then Exit For
                    ' Only days whose first attribute is a number from 0 to 4 are read. Other days
                    ' leave their array slots untouched.
                    If IsNumeric(dayf.Attributes(0).Value) Then
                        xmlItem = Val(dayf.Attributes(0).Value)
                        If xmlItem >= 0 And xmlItem <= 4 Then
                            'xml day "0" is today's high temp will be blank, if under 5pm will give high temp for tomorrow.

                            i = 1320
                            ' Rain and icon are reset for each day before its parts are read, so a
                            ' day with no part data shows 0 rain and no icon.
                            xmlForeprcip(xmlItem) = "0"
                            xmlForeicond(xmlItem) = ""

                            For Each head In dayf.ChildNodes
                                If head Is Nothing Then Exit For
                                If head.Name = "hi" Then 'CURR
                                    ' Only day 0 sets lHigh. Its high reading "N/A", in any case,
                                    ' marks today's high as unavailable, and Val then stores 0 for
                                    ' it.
                                    If xmlItem <> 0 Then
                                        ' Only day 0 decides whether today's high is available.
                                    ElseIf head.InnerText = "" Then
                                        lHigh = False
                                    Else
                                        i = 1190
                                        lHigh = (head.InnerText.ToUpper = "N/A")
                                    End If
                                    i = 1200
                                    xmlForeHightemp(xmlItem) = Val(head.InnerText)

                                ElseIf head.Name = "low" Then
                                    i = 1210
                                    xmlForeLowtemp(xmlItem) = Val(head.InnerText)

                                ElseIf head.Name = "part" Then  'CURR
                                    For Each oneday As XmlNode In head.ChildNodes
                                        If oneday Is Nothing Then Exit For
                                        If oneday.Name = "ppcp" Then
                                            ' The day's rain chance is the largest ppcp over all
                                            ' its parts, for example parts of 20 and 60 give 60.
                                            If Val(xmlForeprcip(xmlItem)) < Val(oneday.InnerText) Then
                                                i = 1211
                                                xmlForeprcip(xmlItem) = Val(oneday.InnerText)
                                            End If
                                        ElseIf oneday.Name = "icon" Then
                                            ' The icon is taken only from the part whose first
                                            ' attribute is "d". Any other part's icon is ignored.
                                            If head.Attributes(0).Value = "d" Then
                                                xmlForeicond(xmlItem) = oneday.InnerText
                                            End If
                                        End If
                                    Next
                                End If
                            Next

                            i = 1220
                            ' The high and low get the same unit rules as the current temperature,
                            ' so 68 becomes 20 when a Fahrenheit feed meets a metric setting.
                            If metricTemp And rtbMetricTemp Then
                                i = 1230
                                xmlForeHightemp(xmlItem) = Math.Round(CDbl(CStr(Val(CStr(CDbl(xmlForeHightemp(xmlItem)) - 32)) / 1.8)))
                                i = 1240
                            ElseIf Not metricTemp And Not rtbMetricTemp Then ' f to f
                                i = 1250
                                xmlForeHightemp(xmlItem) = Math.Round(CDbl(CStr((Val(xmlForeHightemp(xmlItem)) * 1.8) + 32)))
                                i = 1260
                            End If

                            i = 1270
                            If metricTemp And rtbMetricTemp Then
                                i = 1280
                                xmlForeLowtemp(xmlItem) = Math.Round(CDbl(CStr(Val(CStr(CDbl(xmlForeLowtemp(xmlItem)) - 32)) / 1.8)))
                                i = 1290
                            ElseIf Not metricTemp And Not rtbMetricTemp Then
                                i = 1300
                                xmlForeLowtemp(xmlItem) = Math.Round(CDbl(CStr((Val(xmlForeLowtemp(xmlItem)) * 1.8) + 32)))
                                i = 1310
                            End If
                        End If
                    End If
                    i = 1490
                Next

                i = 1500
                ' When today's high was N/A, the high, icon and current icon saved from the last
                ' good forecast are used. Without a saved high, day 1's values are copied in
                ' instead.
                If lHigh Then   ' today's high is not available, use the saved or next day's values
                    i = 1510
                    If Val(pMax) <> -999 Then
                        i = 1520
                        xmlForeHightemp(0) = pMax
                        i = 1530
                        xmlForeicond(0) = pCond
                        i = 1540
                        xmlCurrentIcon = pIcon
                        i = 1550
                    Else
                        i = 1560
                        xmlForeHightemp(0) = xmlForeHightemp(1)
                        i = 1570
                        xmlForeicond(0) = xmlForeicond(1)
                        i = 1580
                        xmlCurrentIcon = xmlForeicond(1)
                        i = 1590
                    End If
                    i = 1600
                Else
                    i = 1610
                    ' A forecast with a real day-0 high becomes the saved fallback for later
                    ' replies where the high is N/A.
                    pMax = xmlForeHightemp(0)
                    i = 1620
                    pCond = xmlForeicond(0)
                    i = 1630
                    pIcon = xmlCurrentIcon
                    i = 1640
                End If
            End If

            nodes = Nothing
            head = Nothing
            links = Nothing
            item = Nothing
            xmldoc = Nothing


            i = 1730
            xmldoc = Nothing
            Return icontent

        Catch ex As XmlException

            ' A parse error returns 0, so GetWeatherXML updates nothing. The error is logged only
            ' when debug logging is on.
            i = 1690
            If rtbDebugLog = True Then
                i = 1700
                hsWritelog("dalraTo Debug", "WeatherXML ParseError " & ex.Message)
                i = 1720
            End If
            nodes = Nothing
            head = Nothing
            links = Nothing
            item = Nothing
            xmldoc = Nothing
            Return 0

        End Try

    End Function

End Module
