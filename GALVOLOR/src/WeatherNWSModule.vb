' Fetches a five-day forecast as XML through a shared internet buffer, parses daily high and low
' temperatures, precipitation chances and icon names into four five-element global arrays, and
' publishes each array as a pipe-joined string to its forecast sensor. GetNWS drives the cycle: it
' calls WeatherNWS, which builds the request, takes the reply from GetURL and parses it, using
' StripIconPath and MapIcon to turn icon links into codes. GetURL and GetAvailableNWSData share
' the first slot of RTData.rtsINET_Data as the place where a reply waits. InitNWS must size the
' arrays before WeatherNWS writes into them. Module state keeps the last reply and the last
' creation date so that unchanged data is not processed again.
Option Strict Off
Option Explicit On
Imports System.Xml

Module WeatherNWSModule
    ''' <summary>
    ''' Last non-empty reply seen by GetURL; each new reply is compared with it to decide whether
    ''' the timestamp display item is rewritten and whether to log that nothing changed.
    ''' </summary>
    Private pResponse As String
    Private iPID As Integer
    ''' <summary>
    ''' Creation date of the last forecast WeatherNWS parsed; a reply carrying the same creation
    ''' date makes WeatherNWS return False without touching the arrays.
    ''' </summary>
    Private loctime As String

    ''' <summary>
    ''' Reports whether a reply is waiting. With rtiUseIEMode at 0 that means the shared internet
    ''' slot is non-empty; otherwise it means the temporary NWS text file exists under the data
    ''' path. Any exception gives False, plus a log line when debug logging is on.
    ''' </summary>
    Public Function GetAvailableNWSData() As Boolean
        Dim lPathName As Integer
        Try
            lPathName = 20
            If RTData.rtiUseIEMode = 0 Then
                lPathName = 30
                ' The slot is only read here, not consumed; GetURL is what clears it.
                GetAvailableNWSData = (RTData.rtsINET_Data(1) <> "")
            Else
                Dim sInternetFile As String
                lPathName = 50
                sInternetFile = GlobalData.gDataPath & GlobalData.Slash & "Data" & GlobalData.Slash & "dalraTo" & GlobalData.Slash & "~TempNWS.txt"
                lPathName = 60
                GetAvailableNWSData = System.IO.File.Exists(sInternetFile)
            End If
        Catch ex As Exception
            lPathName = 90
            If RTData.rtbDebugLog = True Then
                lPathName = 100
                hsWritelog("dalraTo", "GetAvailableNWSData")
                lPathName = 110
            End If
            GetAvailableNWSData = False
        End Try
    End Function
    ''' <summary>
    ''' Hands back a waiting reply, or starts a new request when none is waiting; href is used only
    ''' for that request and for the log lines. When the slot is empty, the request is issued and
    ''' the empty string is returned, so a caller gets data only on a call made after a reply has
    ''' landed in the slot. When the slot holds data, it is cleared so the same reply is returned
    ''' once.
    ''' </summary>
    Public Function GetURL(ByVal href As String) As String
        Dim lPathName As Integer
        Try
            Dim HTML As String
            Dim tmp As String
            lPathName = 20
            lPathName = 30
            HTML = RTData.rtsINET_Data(1)
            lPathName = 40
            tmp = HTML
            lPathName = 50
            If HTML = "" Then
                lPathName = 60
                RTData.oTCPClient.GetURL(1, href)
                lPathName = 90
            Else
                lPathName = 120
                ' Clearing the slot marks the reply as consumed, so in mode 0 GetAvailableNWSData
                ' reports nothing waiting until the next reply arrives.
                RTData.rtsINET_Data(1) = ""
                lPathName = 130
            End If
            lPathName = 420
            tmp = HTML
            lPathName = 430
            lPathName = 440
            If HTML <> "" Then
                lPathName = 450
                ' Only a reply that differs from the previous one can refresh the timestamp
                ' display item written below.
                If HTML <> pResponse Then
                    lPathName = 460
                    ' The timestamp item is rewritten when the last EPA backup is no older than
                    ' gForecastTimeout minutes, or whenever the UV sensor's Source is anything but
                    ' 10. With Source 10 and an older backup, it is left alone.
                    If DateDiff(Microsoft.VisualBasic.DateInterval.Minute, RTData.rtdLastEPABackupDate, Now) <= GlobalData.gForecastTimeout Or RTData.rtoUVSensor.Source <> 10 Then
                        lPathName = 470
                        FormatHTML(87, TextualDay(Now) & " " & Now.ToString(GlobalData.gTimeFormat), True)
                        lPathName = 480
                    End If
                    lPathName = 490
                End If
                lPathName = 500
                If RTData.rtbDebugLog = True Then
                    lPathName = 510
                    ' Logged only with debug logging on and only when the reply equals the stored
                    ' one.
                    If pResponse = HTML Then
                        lPathName = 520
                        hsWritelog("dalraTo Debug", "Internet data has not changed from NWS site " & href)
                        lPathName = 530
                    End If
                    lPathName = 540
                End If
                lPathName = 550
            Else
                ' An empty slot is logged as missing data only while no reply has ever been
                ' stored; after the first reply, empty calls stay silent.
                If pResponse = "" Then
                    lPathName = 560
                    If RTData.rtbDebugLog = True Then
                        lPathName = 570
                        hsWritelog("dalraTo Debug", "No internet data returned from NWS site " & href)
                        lPathName = 580
                    End If
                    lPathName = 590
                End If
            End If
            lPathName = 600
            ' Only a reply is recorded, so the next reply is compared with the last one.
            If HTML <> "" Then pResponse = HTML
            ' tmp holds the slot contents read at the start, so the result is either the consumed
            ' reply or the empty string.
            GetURL = tmp

        Catch ex As Exception
            lPathName = 620
            ' On failure the result is empty; the log line tells a missing TCP client apart from
            ' any other error.
            If RTData.rtbDebugLog = True Then
                If RTData.oTCPClient Is Nothing Then
                    lPathName = 630
                    hsWritelogEx("dalraTo", "NWS GetURL TCP Client Null", ex.Message)
                Else
                    lPathName = 631
                    hsWritelogEx("dalraTo", "NWS GetURL:", ex.Message)
                End If
                lPathName = 640
            End If
            GetURL = ""
        End Try
    End Function

    ''' <summary>
    ''' Sizes each forecast array to indices 0 to 4, the five days WeatherNWS fills, and resets
    ''' every element to Nothing. In VB a Nothing string compares equal to the empty string, so
    ''' GetNWS treats those entries as empty. This must run before WeatherNWS writes into the
    ''' arrays.
    ''' </summary>
    Public Sub InitNWS()

        ReDim GlobalData.xmlForeicond(4)
        ReDim GlobalData.xmlForeprcip(4)
        ReDim GlobalData.xmlForeLowtemp(4)
        ReDim GlobalData.xmlForeHightemp(4)
    End Sub

    ''' <summary>
    ''' Runs one forecast cycle: only when WeatherNWS reports newly parsed data does it stamp the
    ''' NWS update time and push the four arrays to their sensors. Each block fills an empty first
    ''' entry from the second, joins the five values with pipes and, when the sensor's Source is 1,
    ''' writes the display item. It then stores the reading if the sensor's Change reports True.
    ''' </summary>
    Public Sub GetNWS()
        Dim s() As String
        ReDim s(22)
        Dim lPathName As Integer
        Dim ws As String
        Try
            lPathName = 20
            If WeatherNWS() Then
                lPathName = 30
                RTData.rtdLastNWSBackupDate = Now
                lPathName = 40
                lPathName = 50
                ' An empty first entry is filled from the second so that the first field of the
                ' joined string is not blank.
                If GlobalData.xmlForeicond(0) = "" Then
                    lPathName = 60
                    GlobalData.xmlForeicond(0) = GlobalData.xmlForeicond(1)
                    lPathName = 70
                End If
                ws = Join(GlobalData.xmlForeicond, "|")
                lPathName = 80
                With RTData.rtoForecastIconSensor
                    lPathName = 90
                    If .Source = 1 Then
                        lPathName = 100
                        Common.FormatHTML(73, ws)
                        lPathName = 110
                        ' The reading is saved and Database.Future is called only when Change
                        ' returns True; otherwise the sensor is left as it is.
                        If .Change(ws) = True Then
                            lPathName = 120
                            UpdateSensorReading(RTData.rtoForecastIconSensor.Field, ws)
                            lPathName = 130
                            Database.Future()
                            lPathName = 140
                        End If
                        lPathName = 150
                    End If
                    lPathName = 160
                End With
                lPathName = 170
                ' Example: high temperatures of empty, 70, 72, 68, 65 become 70, 70, 72, 68, 65
                ' and are joined as 70|70|72|68|65.
                If GlobalData.xmlForeHightemp(0) = "" Then
                    lPathName = 180
                    GlobalData.xmlForeHightemp(0) = GlobalData.xmlForeHightemp(1)
                    lPathName = 190
                End If
                lPathName = 200
                ws = Join(GlobalData.xmlForeHightemp, "|")
                lPathName = 210
                With RTData.rtoForecastMaxSensor
                    lPathName = 220
                    If .Source = 1 Then
                        lPathName = 230
                        Common.FormatHTML(74, ws)
                        lPathName = 240
                        If .Change(ws) = True Then
                            lPathName = 250
                            UpdateSensorReading(RTData.rtoForecastMaxSensor.Field, ws)
                            lPathName = 260
                            Database.Future()
                            lPathName = 270
                        End If
                        lPathName = 280
                    End If
                    lPathName = 290
                End With
                lPathName = 300
                If GlobalData.xmlForeLowtemp(0) = "" Then
                    lPathName = 310
                    GlobalData.xmlForeLowtemp(0) = GlobalData.xmlForeLowtemp(1)
                    lPathName = 320
                End If
                lPathName = 330
                ws = Join(GlobalData.xmlForeLowtemp, "|")
                lPathName = 340
                With RTData.rtoForecastMinSensor
                    lPathName = 350
                    If .Source = 1 Then
                        lPathName = 360
                        Common.FormatHTML(75, ws)
                        lPathName = 370
                        ' Unlike the other three sensors, a change in the low temperatures is
                        ' saved without a call to Database.Future.
                        If .Change(ws) = True Then
                            lPathName = 380
                            UpdateSensorReading(RTData.rtoForecastMinSensor.Field, ws)
                            lPathName = 390
                        End If
                        lPathName = 400
                    End If
                    lPathName = 410
                End With
                lPathName = 420
                If GlobalData.xmlForeprcip(0) = "" Then
                    lPathName = 430
                    GlobalData.xmlForeprcip(0) = GlobalData.xmlForeprcip(1)
                    lPathName = 440
                End If
                lPathName = 450
                ws = Join(GlobalData.xmlForeprcip, "|")
                lPathName = 460
                With RTData.rtoForecastRainSensor
                    lPathName = 470
                    If .Source = 1 Then
                        lPathName = 480
                        Common.FormatHTML(76, ws)
                        lPathName = 490
                        If .Change(ws) = True Then
                            lPathName = 500
                            UpdateSensorReading(RTData.rtoForecastRainSensor.Field, ws)
                            lPathName = 510
                            Database.Future()
                            lPathName = 520
                        End If
                        lPathName = 530
                    End If
                    lPathName = 540
                End With
                lPathName = 550
            End If
        Catch ex As Exception
            lPathName = 570
            ' Exceptions from WeatherNWS other than XmlException, such as a missing attribute,
            ' also land here. They are logged, and the update stamp is not changed because it is
            ' set only after WeatherNWS returns True.
            hsWritelogNoBlinkEx("dalraTo", "GetNWS", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the forecast request, takes a reply from GetURL, parses it and fills the four global
    ''' arrays, returning True only when a new forecast was parsed. False means no reply yet,
    ''' unreadable XML, no product or creation-date element, or a creation date equal to the last
    ''' one parsed. Parsing runs in a second Try that catches only XmlException, so other errors
    ''' reach the caller.
    ''' </summary>
    Public Function WeatherNWS() As Boolean

        Dim lFC As Short
        Dim lFI As Short
        Dim sTemp As String
        Dim bCelsTemp As Boolean
        Dim bMin As Boolean
        Dim htmlNode As XmlNode
        Dim timeNode As XmlNode
        Dim tempNodeList As XmlNodeList
        Dim tempNodeList2 As XmlNodeList
        Dim dStartDate As Date
        Dim fs() As String
        Dim htmString As String
        Dim loctembuf As String
        Dim WeatherDOC As XmlDocument
        Dim lPathName As Integer

        Try
            lPathName = 20
            ' Before 18:00 the forecast starts today; from 18:00 on it starts tomorrow, so a run
            ' at 19:30 asks for the next day onward.
            If Now.Hour < 18 Then
                lPathName = 30
                dStartDate = Now
                lPathName = 40
            Else
                lPathName = 50
                dStartDate = DateAdd(Microsoft.VisualBasic.DateInterval.Day, 1, Now)
                lPathName = 60
            End If
            lPathName = 80
            ' Request parts are the latitude, the longitude with a minus sign put in front, the
            ' start date as yyyy-MM-dd, and five days, all joined with no separator.
            ReDim fs(6)
            fs(0) = "http://www.weather.gov/forecasts/xml/SOAP_server/ndfdSOAPclientByDay.php?lat="
            fs(1) = RTData.rtnLatitude
            fs(2) = "&lon=-"
            fs(3) = RTData.rtnLongitude
            fs(4) = "&format=24+hourly&startDate="
            fs(5) = dStartDate.ToString("yyyy-MM-dd")
            fs(6) = "&numDays=5&Submit=Submit"
            htmString = Join(fs, "")
            lPathName = 90
            ' On the call that issues the request this is empty, and the function ends below with
            ' False.
            loctembuf = GetURL(htmString)
            lPathName = 100
            If RTData.rtbDebugLog = True Then
                lPathName = 110
                hsWritelog("dalraTo Debug", "WeatherNWS Data=" & Left(loctembuf, 100))
                lPathName = 120
            End If
            lPathName = 130
            If loctembuf = "" Then
                WeatherNWS = False
                Exit Function
            End If
            lPathName = 170
            WeatherDOC = New Xml.XmlDocument
            lPathName = 190
            ' Any exception while fetching or loading, not only an XML error, returns False
            ' without logging.
            WeatherDOC.LoadXml(loctembuf)
            'An Error in the download; try again
            'This happens when the connection is slow
        Catch ex As Exception
            WeatherNWS = False
            Exit Function
        End Try
        'Process the XML
        Try
            lPathName = 210
            ' A reply without a product element is not treated as a forecast.
            tempNodeList = WeatherDOC.GetElementsByTagName("product")
            lPathName = 220
            If tempNodeList.Count = 0 Then
                WeatherNWS = False
                Exit Function
            End If
            tempNodeList = WeatherDOC.GetElementsByTagName("creation-date")
            If tempNodeList.Count < 1 Then
                WeatherNWS = False
                Exit Function
            End If
            lPathName = 260
            ' The creation date is kept as raw text, and the comparison below is on that text, not
            ' on a parsed date.
            xmlLastUpdateTime = tempNodeList.Item(0).InnerText 'received in format "2008-05-27T22:34:44Z"
            lPathName = 270
            ' The same creation date as the last parsed forecast means nothing new, so the arrays
            ' and sensors are left as they are.
            If loctime = xmlLastUpdateTime Then
                WeatherNWS = False
                Exit Function
            End If
            lPathName = 310
            loctime = xmlLastUpdateTime
            lPathName = 320
            tempNodeList = WeatherDOC.GetElementsByTagName("temperature")
            lPathName = 330
            If tempNodeList.Count > 0 Then
                lPathName = 340
                For Each htmlNode In tempNodeList
                    lPathName = 380
                    ' bCelsTemp is True when the units attribute lacks the letter C in either
                    ' case; together with rtbMetricTemp, it selects the conversion below.
                    bCelsTemp = (InStr(1, htmlNode.Attributes.GetNamedItem("units").Value, "C", CompareMethod.Text) = 0)
                    lPathName = 390
                    ' bMin is True when the type attribute lacks min; those values go to
                    ' xmlForeHightemp and the rest go to xmlForeLowtemp.
                    bMin = (InStr(1, htmlNode.Attributes.GetNamedItem("type").Value, "min", CompareMethod.Text) = 0)
                    lFC = -1
                    ' Children whose first child is not numeric text, such as a name label, are
                    ' skipped without being counted, and a child with no child node ends the loop.
                    ' lFC counts numeric values from 0, and the loop stops after index 4.
                    For Each timeNode In htmlNode.ChildNodes
                        If timeNode.ChildNodes.Item(0) Is Nothing Then Exit For
                        If IsNumeric(timeNode.ChildNodes.Item(0).Value) Then
                            lFC = lFC + 1
                            lPathName = 510
                            If bCelsTemp And RTData.rtbMetricTemp Then
                                lPathName = 520
                                ' Example: 77 gives (77 - 32) / 1.8 = 25. Math.Round rounds halves
                                ' to the nearest even number, so 24.5 gives 24.
                                sTemp = CStr(System.Math.Round((Val(timeNode.ChildNodes.Item(0).Value) - 32) / 1.8))
                                lPathName = 530
                            ElseIf (Not bCelsTemp) And (Not RTData.rtbMetricTemp) Then
                                lPathName = 540
                                ' Example: 20 gives 20 * 1.8 + 32 = 68.
                                sTemp = CStr(System.Math.Round(Val(timeNode.ChildNodes.Item(0).Value) * 1.8 + 32))
                                lPathName = 550
                            Else
                                lPathName = 560
                                sTemp = CStr(System.Math.Round(Val(timeNode.ChildNodes.Item(0).Value)))
                                lPathName = 570
                            End If
                            lPathName = 580
                            If bMin Then
                                lPathName = 590
                                xmlForeHightemp(lFC) = sTemp
                                lPathName = 600
                            Else
                                lPathName = 610
                                xmlForeLowtemp(lFC) = sTemp
                                lPathName = 620
                            End If
                            If lFC >= 4 Then Exit For
                        End If
                        lPathName = 640
                    Next timeNode
                    lPathName = 660
                Next htmlNode
                lPathName = 670
            End If
            lPathName = 680
            tempNodeList = WeatherDOC.GetElementsByTagName("probability-of-precipitation")
            lPathName = 690
            If tempNodeList.Count > 0 Then
                ' Only the first precipitation element is read; the Exit For at the end of this
                ' loop leaves after it.
                For Each htmlNode In tempNodeList
                    lFC = -1
                    lFI = 1
                    For Each timeNode In htmlNode.ChildNodes
                        If timeNode.ChildNodes.Item(0) Is Nothing Then Exit For
                        If IsNumeric(timeNode.ChildNodes.Item(0).Value) Then
                            ' lFI starts at 1 and flips on each numeric value, so the first, third
                            ' and fifth values each open a new day set to 0, and each day keeps
                            ' the larger of its two values. Example: 10, 30, 20, 5 give day 0 = 30
                            ' and day 1 = 20.
                            lFI = (lFI + 1) Mod 2
                            If lFI = 0 Then
                                ' The check comes before the increment, so a value that would open
                                ' a sixth day ends the loop and lFC stays at most 4.
                                If lFC >= 4 Then Exit For
                                lFC = lFC + 1
                                xmlForeprcip(lFC) = "0"
                            End If
                            ' Val reads the leading number of the text, and CDbl converts the
                            ' stored string back to a number for the comparison.
                            If (Val(timeNode.ChildNodes.Item(0).Value) > CDbl(xmlForeprcip(lFC))) Then
                                xmlForeprcip(lFC) = CStr(Val(timeNode.ChildNodes.Item(0).Value))
                            End If
                        End If
                    Next timeNode
                    Exit For
                Next htmlNode
                lPathName = 970
            End If
            lPathName = 980
            tempNodeList = WeatherDOC.GetElementsByTagName("icon-link")
            lPathName = 990
            ' Each icon link's text is cut to its file name and mapped to a code, for at most five
            ' days. lFC is raised before the Nothing check, so an empty link stops the loop and
            ' leaves that day and later days as they were.
            If tempNodeList.Count > 0 Then
                lFC = -1
                For Each htmlNode In tempNodeList
                    lFC = lFC + 1
                    If htmlNode.ChildNodes.Item(0) Is Nothing Then Exit For
                    xmlForeicond(lFC) = MapIcon(StripIconPath(htmlNode.ChildNodes.Item(0).Value))
                    If lFC >= 4 Then Exit For
                Next htmlNode
                lPathName = 1120
            End If
            lPathName = 1130
            ' The current-condition icon is cleared on every parse that reaches this point.
            xmlCurrentIcon = ""
            lPathName = 1140
            tempNodeList = Nothing
            lPathName = 1150
            htmlNode = Nothing
            lPathName = 1160
            tempNodeList2 = Nothing
            lPathName = 1180
            WeatherDOC = Nothing
            WeatherNWS = True
        Catch xe As XmlException
            ' Only XML errors are caught here; they are logged when debug logging is on and give
            ' False.
            lPathName = 1690
            If RTData.rtbDebugLog = True Then
                lPathName = 1700
                hsWritelog("dalraTo Debug", "WeatherNWS ParseError " & xe.Message)
                lPathName = 1720
            End If
            tempNodeList = Nothing
            htmlNode = Nothing
            tempNodeList2 = Nothing
            WeatherDOC = Nothing
            WeatherNWS = False
        End Try
    End Function
    ''' <summary>
    ''' Returns the text between the last slash and the first dot after it, or 0 when either one is
    ''' missing. Example: in a/b/sct.jpg, InStr positions count from 1, so the last slash is at 4
    ''' and the dot at 8. Substring(4, 3) on the zero-based string then gives sct. A dot right after
    ''' the slash gives the empty string.
    ''' </summary>
    Private Function StripIconPath(ByVal sURL As String) As String
        Dim i As Integer
        Dim j As Integer
        Dim s As String
        s = "0"
        i = InStrRev(sURL, "/", -1)
        If i > 0 Then
            j = InStr(i, sURL, ".")
            If j > 0 Then s = sURL.Substring(i, j - i - 1)
        End If
        StripIconPath = s
    End Function

    ''' <summary>
    ''' Maps an icon name to a code string by testing its lower-cased form, its first one to four
    ''' letters and some contained words in a fixed order. The first matching branch wins, and
    ''' anything unmatched, including empty input, gives 0. Because of that order, a name beginning
    ''' with c returns 27 at the first-letter test unless it is exactly cloudy or ovc. So the later
    ''' clr and cldy tests only see names that do not start with c.
    ''' </summary>
    Private Function MapIcon(ByVal sImage As String) As String
        Dim s0 As String
        Dim s1 As String
        Dim s2 As String
        Dim s3 As String
        Dim s4 As String
        If sImage = "" Then Return "0"
        s0 = sImage.ToLower
        ' Prefixes longer than the name are set to the empty string, so the tests below cannot
        ' match them and Substring is never asked for more characters than exist.
        s1 = s0.Substring(0, 1)
        If s0.Length > 1 Then
            s2 = s0.Substring(0, 2)
            If s0.Length > 2 Then
                s3 = s0.Substring(0, 3)
                If s0.Length > 3 Then
                    s4 = s0.Substring(0, 4)
                Else
                    s4 = ""
                End If
            Else
                s3 = ""
                s4 = ""
            End If
        Else
            s2 = ""
            s3 = ""
            s4 = ""
        End If
        ' Example: sct passes every earlier test and returns 28 at the sct prefix test, while nsct
        ' returns 4 at the nsc prefix test.
        If s1 = "b" Then
            'blizzard
            Return "43"
        ElseIf s0 = "cloudy" Then
            '26 = overcast
            Return "26"
        ElseIf s0 = "ovc" Then
            '26 = overcast
            Return "26"
        ElseIf s1 = "c" Then 'if all else fails
            '27 = clear
            Return "27"
        ElseIf s1 = "d" Then
            '11 = dust, 12=default(smoke), 20 = foggy
            Return "11"
        ElseIf s0 = "fair" Then
            'no precipitation, mostly clear
            Return "30"
        ElseIf InStr(s0, "few") > 0 Then
            'mostly clear
            Return "30"
        ElseIf InStr(s0, "fg") > 0 Then
            'foggy
            Return "20"
        ElseIf s2 = "fl" Then
            'flurries
            Return "13"
        ElseIf s2 = "fo" Then
            'fog & fogger  
            Return "20"
        ElseIf s2 = "fu" Then
            'smokey/haze
            Return "28"
        ElseIf s2 = "fr" Then
            'frost
            Return "8"
        ElseIf s2 = "ha" Then
            'haze
            Return "21"
        ElseIf s4 = "hi_b" Then
            'Haze
            Return "30"
        ElseIf InStr(s0, "clr") > 0 Then
            'clear night
            Return "32"
        ElseIf InStr(s0, "mocldy") > 0 Then
            'part sunny
            Return "28"
        ElseIf InStr(s0, "cldy") > 0 Then
            'Mostly cloudy
            Return "30"
        ElseIf s3 = "sct" Then
            '28 = cloudy
            Return "28"
        ElseIf InStr(s0, "shwrs") > 0 Then
            'shra = scattered showers
            Return "40"
        ElseIf InStr(s0, "tsra") > 0 Then
            'tstorms/thunderstorms
            Return "17"
        ElseIf s2 = "sk" Then
            '(31/32 = clear, 33/34 = mostly clear
            Return "32"
        ElseIf InStr(s0, "clouds") > 0 Then
            '(31/32 = clear, 33/34 = mostly clear
            Return "32"
        ElseIf s2 = "ho" Then
            'hot
            Return "36"
        ElseIf InStr(s0, "lp") > 0 Then
            'partly cloudy
            Return "6"
        ElseIf InStr(s0, "cloudy") > 0 Then
            'part sunny
            Return "28"
        ElseIf s4 = "mist" Then
            'fog
            Return "9"
        ElseIf InStr(s0, "mix") > 0 Then
            'wintry mix
            Return "16"
        ElseIf s2 = "na" Then
            'cloudy/hail/snowfall
            Return "0"
        ElseIf s3 = "nra" Then
            'freezing rain
            Return "40"
        ElseIf s3 = "nsc" Then
            'freezing rain
            Return "4"
        ElseIf s3 = "nsn" Then
            'freezing rain & snow
            Return "16"
        ElseIf s2 = "nt" Then
            'overcast
            Return "4"
        ElseIf InStr(s0, "wind") > 0 Then
            'wind
            Return "23"
        ElseIf s1 = "p" Then 'Partly Cloudy
            '30 = partly cloudy night
            Return "30"
        ElseIf s2 = "ra" Then
            'rain
            Return "40"
        ElseIf s3 = "shs" Then
            'Snow Showers
            Return "16"
        ElseIf s2 = "sh" Then
            'scattered/sctsh = scattered showers & scattered thunderstorms
            Return "11"
        ElseIf s2 = "sl" Then
            'Sleet
            Return "5"
        ElseIf s2 = "sm" Then
            'smokey
            Return "22"
        ElseIf s2 = "sn" Then
            'snow
            Return "16"
        ElseIf s1 = "s" Then 'if all else fails
            '32 = Clear
            Return "32"
        ElseIf s2 = "tc" Then
            'TORNADO/thunderstorms
            Return "30"
        ElseIf s2 = "ts" Then
            'tsra = scattered thunderstorms
            Return "4"
        ElseIf s2 = "wi" Then
            'Windy
            Return "23"
        ElseIf s1 = "w" Then
            'wnd = wind
            Return "7"
        End If
        ' Reached when no branch matched, for example with the 0 that StripIconPath returns for a
        ' name without a slash or a dot.
        Return "0"
    End Function

End Module
