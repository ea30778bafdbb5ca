''' <summary>
''' Builds a two-step weather diagnostic page that downloads from each configured internet weather
''' source and shows the results side by side. On the first request the page has an onload script
''' that posts a hidden form back with feedbackshowing=1, so the visitor sees a waiting message. On
''' the second request GetAllWeather runs and the results table is drawn. GetAllWeather fills the
''' shared rtsWeatherData grid: rows 0 to 5 hold the default source, the four station slots and EPA
''' UV, and columns 0 to 13 hold readings. FormatScreen reads that grid back through a list that
''' maps each table column to a grid row. rtbWeatherASPActive is set True whenever a page starts
''' building and is cleared only in the second step, after GetAllWeather returns.
''' </summary>
Module WeatherASP
    ' Exposed functions

    ' HTML/ASP pages
    Private fsg As FastString

    ''' <summary>
    ''' Public entry point. It passes the request object through unchanged and returns an empty
    ''' string if page building fails.
    ''' </summary>
    Public Function WeatherTestPage(ByVal RequestObject) As String
        Return (WeatherTest_ASP(RequestObject))
    End Function

    ' *****************************************************************************
    ' Weather Test page Page
    ' *****************************************************************************
    Private Function WeatherTest_ASP(ByVal oRequest) As String
        ' A single delegation: all page logic and error handling are in FormatScreen.
        Return (FormatScreen(oRequest))
    End Function

    ''' <summary>
    ''' Returns the full HTML for one request. Which step runs depends only on whether the posted
    ''' field feedbackshowing is empty. Any exception is logged and the result is an empty page.
    ''' </summary>
    Private Function FormatScreen(ByVal oRequest) As String
        FormatScreen = ""
        Dim TempString() As String
        Dim x As Short
        Dim i As Integer
        Dim ColHdr As List(Of Short)
        Dim tScreen As String
        Dim source As String
        Dim theform As String
        Dim vendor As Short

        Try
20:
            ' Set on both steps. Only the download branch sets it back, so after the first step it
            ' stays True until the auto-posted second request has finished downloading.
            rtbWeatherASPActive = True
            Using fs As FastString = New FastString
30:
                fs.Add("<html><head>")
40:
                ' An empty feedbackshowing marks the first visit. The body then gets an onload
                ' handler that submits the hidden form below, and that form carries
                ' feedbackshowing=1, which selects the download branch on the next request.
                If hsForm(oRequest, "feedbackshowing") = "" Then
50:
                    theform = "onload='javascript:theform.submit();'"
60:
                Else
70:
                    theform = ""
80:
                End If
                Using fsx As FastString = New FastString
                    With fsx
100:
                        .Add("Weather Site Download Test")
110:
                        .Add(gDisplayVersion)
120:
                        ' The title text (the fixed caption plus gDisplayVersion) and the onload
                        ' attribute are passed to CustomHeader. On the second step theform is
                        ' empty, so the auto-submit is not emitted again and the page does not
                        ' loop.
                        fs.Add(CustomHeader(.Value, theform, bca, "x", styleSheet, "", "0", "", "", "", "", oRequest))
                        .Dispose()
130:
                    End With
                End Using

                ' If it gets here, then we are good.
140:
                ' First step: only the hidden postback form and a waiting message are emitted,
                ' with no download. The browser can show feedback while the second request blocks
                ' in GetAllWeather.
                If theform <> "" Then
150:
                    ' The post target depends on hosting: the plain /weather path when standalone
                    ' or under HS3, otherwise the dalraTo.asp page with Page=weather in the query
                    ' string.
                    If rtbParentIsStandAlone Or HS3 Then
160:
                        source = "/weather"
170:
                    Else
180:
                        source = "/dalraTo/dalraTo.asp?Page=weather"
190:
                    End If
200:
                    fs.Add("<form name='theform' method='post' action='" & source & "'>")
210:
                    fs.Add("<input type='hidden' name='feedbackshowing' value='1'>")
211:
                    ' The hidden Page field also sends the page name in the posted body.
                    fs.Add("<input type='hidden' name='Page' value='weather'></form>")
220:
                    fs.Add("<H1 align='center'><P>&nbsp;<P><font color='gray' size='Large'> Internet Data now being downloaded.  This can take up to 30 seconds</font></H2>")
230:
                    fs.Add("</body></html>")
                    tScreen = fs.Value
                    fs.Dispose()
                Else

                    ' Update outside data
260:
                    ' Blocks this request until every source reports or GetAllWeather runs out of
                    ' retries. It fills rtsWeatherData, which the table below reads.
                    GetAllWeather()

270:
                    rtbWeatherASPActive = False

                    ' Form web page
280:
                    ' & binds looser than -, so the width is Val(gTableWidth) minus 20; for
                    ' example, "800" gives 780. The six-column span covers the most columns
                    ' possible: one default, one EPA and up to four stations.
                    fs.Add("<P>&nbsp;<P><Table width='" & Val(gTableWidth) - 20 & "' border='5' frame='box'><tr>")
290:
                    fs.Add(FormatCell("Sensor", TABLEHEADER, "1", "Center"))
300:
                    fs.Add(FormatCell("Internet Site", TABLEHEADER, "6", "Center"))
310:
                    fs.Add("</tr><tr>")
320:
                    fs.Add(FormatCell("&nbsp;", TABLEHEADER, "1", "Center"))
330:

                    ' For each table column, in display order, ColHdr holds a 1-based source code,
                    ' and row code-1 of rtsWeatherData supplies that column. Code 1 is the default
                    ' source (row 0), 2 to 5 are station slots 0 to 3 (rows 1 to 4), and 6 is EPA
                    ' UV (row 5).
                    ColHdr = New List(Of Short) ' Data Start in column

                    ' are we using a local weather station
340:
                    ' Default-source header. WU needs both a code area and a license, the same
                    ' test GetAllWeather uses before fetching. The Accu and NWS columns are added
                    ' with no further test.
                    If rtsWeatherSource = "1" Then
350:
                        If strCodeArea <> "" And strLicense <> "" Then
360:
                            fs.Add(FormatCell("WU " & strCodeArea, TABLEHEADER, "1", "Center"))
370:
                            ColHdr.Add(1)
380:
                        End If
390:
                    ElseIf rtsWeatherSource = "2" Then
400:
410:
                        fs.Add(FormatCell("Accu " & strCodeArea, TABLEHEADER, "1", "Center"))
420:
                        ColHdr.Add(1)
430:
391:
                    ElseIf rtsWeatherSource = "0" Then
401:
411:
                        ' NWS is labelled by its coordinates rounded to two decimals; for example,
                        ' 41.87654 becomes 41.88.
                        fs.Add(FormatCell("NWS " & Math.Round(rtnLatitude, 2) & "/" & Math.Round(rtnLongitude, 2), TABLEHEADER, "1", "Center"))
421:
                        ColHdr.Add(1)
431:
440:
                    End If

                    ' Are we using EPA UV
450:
                    ' Same condition as the EPA fetch in GetAllWeather, so this column appears
                    ' exactly when EPA data was requested.
                    If rtbEPAUV And rtsZipCode <> "" Then
460:
                        fs.Add(FormatCell("EPA " & rtsZipCode, TABLEHEADER, "1", "Center"))
470:
                        ColHdr.Add(6)
480:
                    End If

                    ' What is our current source
490:
                    ' Source 3 has a single column keyed by zip code in slot 0 (row 1). Source 0
                    ' adds one column for each non-empty rtsStationID entry. x runs from 2 to 5 so
                    ' that x-2 indexes the ID array and x is the code stored in ColHdr.
                    If rtsCurrentWeatherSource = "0" Or rtsCurrentWeatherSource = "3" Then
                        If rtsCurrentWeatherSource = "3" Then
521:
                            fs.Add(FormatCell("AWS " & rtsZipCode, TABLEHEADER, "1", "Center"))
531:
                            ColHdr.Add(2)
                        Else
500:
                            For x = 2 To 5
510:
                                If rtsStationID(x - 2) <> "" Then
520:
                                    fs.Add(FormatCell("AWS " & rtsStationID(x - 2), TABLEHEADER, "1", "Center"))
530:
                                    ColHdr.Add(x)
540:
                                End If
550:
                            Next
                        End If
560:
                    ElseIf rtsCurrentWeatherSource = "1" Then
570:
                        ' Same slot layout for WU stations, with the IDs taken from
                        ' rtsWUStationID.
                        For x = 2 To 5
580:
                            If rtsWUStationID(x - 2) <> "" Then
590:
                                fs.Add(FormatCell("WU " & rtsWUStationID(x - 2), TABLEHEADER, "1", "Center"))
600:
                                ColHdr.Add(x)
610:
                            End If
620:
                        Next
630:
                    End If

640:
                    fs.Add("</tr>")

650:
                    ' Each label's index matches the second dimension of rtsWeatherData, from 0
                    ' (Temperature) to 13 (Date). No source writes columns 2 and 5, so their
                    ' labels are empty and the row loop skips them.
                    TempString = Split("Temperature,Humidity,,Wind,Rain,,UV,Radiation,Current,Max,Min,Rain %,Forecast,Date", ",")
                    If rtsWeatherSource = "2" Then
                        ' Only for source 2 does the label of column 11 change. The stored value
                        ' is printed unchanged either way.
                        TempString(11) = "Rain x 100"
                    End If

660:
                    ' One row is emitted per non-empty label, 12 rows in all. Each row has the
                    ' label and then one cell per ColHdr entry, so the cell order always matches
                    ' the header order. Example: ColHdr {1,6,2} makes the Temperature row read
                    ' rtsWeatherData(0,0), (5,0) and (1,0).
                    For i = 0 To (TempString.Length - 1)
670:
                        ' should we do a row
                        If TempString(i) <> "" Then
680:
                            ' print row
                            fs.Add("<tr>")
690:
                            fs.Add(FormatCell(TempString(i), TABLEROWODD, "1", "Left"))
700:
                            For Each vendor In ColHdr
710:
                                ' vendor - 1 turns the 1-based column code into the 0-based data
                                ' row. A source that failed leaves an empty string here, because
                                ' GetAllWeather blanks the grid first.
                                fs.Add(FormatCell(rtsWeatherData(vendor - 1, i), TABLEROWODD, "1", "Center"))
720:
                            Next
730:
                            fs.Add("</tr>")
740:
                        End If
750:
                    Next
760:
                    fs.Add("</table>")
770:
                    fs.Add("<P><center><form name='control' method='post'>")
780:
                    fs.Add("<input type='button' name='Close' value='Close' onclick='javascript:window.close();'></form></center>")
790:
                    fs.Add("</body></html>")
                    tScreen = fs.Value
                    fs.Dispose()
800:
                    ColHdr = Nothing
                End If
            End Using
            FormatScreen = tScreen

        Catch ex As Exception
820:
            ' Any failure while building drops the partial HTML. The function returns an empty
            ' string after logging.
            hsWritelogEx("dalraTo", "WeatherTest FormatScreen", ex.Message)
            ' Release the memory
            fsg = Nothing
            FormatScreen = ""
        End Try
    End Function

    ''' <summary>
    ''' Downloads from every configured source into rtsWeatherData and records completion in
    ''' iWeather: index 1 is the default source, 2 to 5 are station slots 0 to 3, and 6 is EPA UV.
    ''' Each of up to two passes first calls the sources directly, then polls GetAvailable*
    ''' functions up to 15 times for results that were not ready. A pass ends as soon as all six
    ''' flags are set. Flags are not reset between passes, so the second pass repeats the EPA call
    ''' and otherwise retries only what is still missing. Errors are logged and not rethrown.
    ''' </summary>
    Private Sub GetAllWeather()
        Dim x As Short = 0
        Dim counter As Short
        Dim WUUVData() As String
        Dim tstring As String
        Dim rtn As Boolean
        Dim wuResult As Short
        ' Seven elements, so the flags can be indexed 1 to 6 directly; index 0 is never read.
        Dim iWeather As Boolean() = New Boolean(6) {}
        Dim retries As Short
        Dim waitLoops As Short
        Dim y As Short

        Dim awsstring As String
        ' 23 elements (0 to 22). The named-item path for source 3 writes fixed positions into this
        ' array and then passes the same 10-or-more length check as line-split data.
        Dim awswork(22) As String
        Dim wusplitter() As String
        Dim hour As Integer

        awsstring = ""
        Try

            ' Allow us to download again
20:
            ' All flags start False, so every configured source is tried on each call.
            For x = 1 To 6
30:
                iWeather(x) = False
40:
            Next

            ' Make sure our current list is clean
50:
            ' Rows 0 to 5 and columns 0 to 13 are blanked, so a source that fails this time shows
            ' an empty cell rather than an earlier reading.
            For y = 0 To 13
60:
                For x = 0 To 5
70:
                    rtsWeatherData(x, y) = ""
80:
                Next
90:
            Next

100:
            rtn = False
110:
            ' At most two passes. rtn becomes True only when the wait loop sees all six flags set.
            For retries = 0 To 1
                ' Now try to get EPA UV
120:
                ' EPA is called at the start of each pass, whatever iWeather(6) holds. When EPA is
                ' not configured, the flag is simply set so it never holds up completion.
                If rtbEPAUV And rtsZipCode <> "" Then
130:
                    WUUVData = WeatherEPA()
140:
                    ' Element 1 decides success. An empty value leaves the flag False, and the
                    ' wait loop then polls EPA again.
                    tstring = WUUVData(1)
150:
                    If tstring <> "" Then
160:
                        iWeather(6) = True
                        ' With 25 or more elements the array holds hourly values after element 0,
                        ' so hour h selects element h+1; at 14:30 that is element 15. A shorter
                        ' array supplies its single value in element 1.
                        If WUUVData.Length < 25 Then
170:
                            rtsWeatherData(5, 6) = tstring
                        Else
                            Dim nwstime As Date = Now
                            hour = nwstime.Hour
171:
                            rtsWeatherData(5, 6) = WUUVData(hour + 1)
                        End If

180:
                        ' Element 0 fills the Date column of the EPA row.
                        rtsWeatherData(5, 13) = WUUVData(0)
190:

                    End If

200:
                Else
210:
                    iWeather(6) = True
220:
                End If

                ' Do we have default weather information
230:
                ' The default source fills row 0 from the shared xml* globals that the source call
                ' leaves behind. Flag 1 is set only when that call succeeds.
                If rtsWeatherSource = "1" Then
240:
                    ' WU without both a code area and a license is marked done, so it does not
                    ' block completion.
                    If strCodeArea <> "" And strLicense <> "" Then
250:

                        ' Have we done the Weather Underground?
                        If iWeather(1) = False Then
270:
                            ' No, so we need this information and put it in the list
                            wuResult = WUJson()

280:
                            ' WUJson signals success with a positive value. Zero or less leaves
                            ' flag 1 False.
                            If wuResult > 0 Then
290:
                                iWeather(1) = True
300:
                                rtsWeatherData(0, 0) = xmlCurrentTemp
310:
                                rtsWeatherData(0, 1) = xmlHumidity
320:
                                rtsWeatherData(0, 3) = xmlWindSpeed
330:
                                rtsWeatherData(0, 6) = xmlUVIndex
340:
                                rtsWeatherData(0, 8) = xmlCurrentIcon
360:
                                ' The five forecast days are joined with "; ", so highs 70, 72,
                                ' 68, 65 and 66 become "70; 72; 68; 65; 66". Columns 10 to 12 are
                                ' built the same way.
                                rtsWeatherData(0, 9) = xmlForeHightemp(0) & "; " & xmlForeHightemp(1) & "; " & xmlForeHightemp(2) & "; " & xmlForeHightemp(3) & "; " & xmlForeHightemp(4)
370:
                                rtsWeatherData(0, 10) = xmlForeLowtemp(0) & "; " & xmlForeLowtemp(1) & "; " & xmlForeLowtemp(2) & "; " & xmlForeLowtemp(3) & "; " & xmlForeLowtemp(4)
380:
                                rtsWeatherData(0, 11) = xmlForeprcip(0) & "; " & xmlForeprcip(1) & "; " & xmlForeprcip(2) & "; " & xmlForeprcip(3) & "; " & xmlForeprcip(4)

390:
                                rtsWeatherData(0, 12) = xmlForeicond(0) & "; " & xmlForeicond(1) & "; " & xmlForeicond(2) & "; " & xmlForeicond(3) & "; " & xmlForeicond(4)
460:
                                rtsWeatherData(0, 13) = xmlLastUpdateTime

450:

                            End If

480:

                        End If

490:
                    Else
500:
                        iWeather(1) = True
510:
                    End If
520:

                ElseIf rtsWeatherSource = "2" Then
530:

                    ' Have we done our forecast?
                    If iWeather(1) = False Then
540:
                        ' Accuweather also fills the Rain column (4), which the WU and NWS
                        ' branches here do not.
                        If WeatherAccuweather() <> 0 Then
550:
                            iWeather(1) = True
302:
                            rtsWeatherData(0, 0) = xmlCurrentTemp
312:
                            rtsWeatherData(0, 1) = xmlHumidity
322:
                            rtsWeatherData(0, 3) = xmlWindSpeed
332:
                            rtsWeatherData(0, 6) = xmlUVIndex
342:
                            rtsWeatherData(0, 4) = xmlCurrentRain
560:
                            rtsWeatherData(0, 8) = xmlCurrentIcon
570:
                            rtsWeatherData(0, 9) = xmlForeHightemp(0) & "; " & xmlForeHightemp(1) & "; " & xmlForeHightemp(2) & "; " & xmlForeHightemp(3) & "; " & xmlForeHightemp(4)
580:
                            rtsWeatherData(0, 10) = xmlForeLowtemp(0) & "; " & xmlForeLowtemp(1) & "; " & xmlForeLowtemp(2) & "; " & xmlForeLowtemp(3) & "; " & xmlForeLowtemp(4)
590:
                            rtsWeatherData(0, 11) = xmlForeprcip(0) & "; " & xmlForeprcip(1) & "; " & xmlForeprcip(2) & "; " & xmlForeprcip(3) & "; " & xmlForeprcip(4)
600:
                            rtsWeatherData(0, 12) = xmlForeicond(0) & "; " & xmlForeicond(1) & "; " & xmlForeicond(2) & "; " & xmlForeicond(3) & "; " & xmlForeicond(4)
610:
                            rtsWeatherData(0, 13) = xmlLastUpdateTime
620:
                        End If
630:
                    End If
522:
                ElseIf rtsWeatherSource = "0" Then
532:

                    ' Have we done our forecast?
                    If iWeather(1) = False Then
542:

                        ' No, so we need this information and put it in the list
                        If WeatherNWS() Then
552:
                            ' NWS fills only the icon, forecast and date columns. Its Temperature
                            ' through Radiation cells stay blank.
                            iWeather(1) = True
562:
                            rtsWeatherData(0, 8) = xmlCurrentIcon
572:
                            rtsWeatherData(0, 9) = xmlForeHightemp(0) & "; " & xmlForeHightemp(1) & "; " & xmlForeHightemp(2) & "; " & xmlForeHightemp(3) & "; " & xmlForeHightemp(4)
582:
                            rtsWeatherData(0, 10) = xmlForeLowtemp(0) & "; " & xmlForeLowtemp(1) & "; " & xmlForeLowtemp(2) & "; " & xmlForeLowtemp(3) & "; " & xmlForeLowtemp(4)
592:
                            rtsWeatherData(0, 11) = xmlForeprcip(0) & "; " & xmlForeprcip(1) & "; " & xmlForeprcip(2) & "; " & xmlForeprcip(3) & "; " & xmlForeprcip(4)
602:
                            rtsWeatherData(0, 12) = xmlForeicond(0) & "; " & xmlForeicond(1) & "; " & xmlForeicond(2) & "; " & xmlForeicond(3) & "; " & xmlForeicond(4)
612:
                            rtsWeatherData(0, 13) = xmlLastUpdateTime
622:
                        End If
632:
                    End If
640:
                Else
650:
                    ' An unrecognised default source has nothing to fetch, so it is marked done.
                    iWeather(1) = True
660:
                End If

                ' Source 3 uses station slot 0 only, so slots 1 to 3 count as done. Other sources
                ' check slots 0 to 3.
                If rtsCurrentWeatherSource = "3" Then
                    ' counter is the last station slot that both station loops visit.
                    counter = 0
                    iWeather(3) = True : iWeather(4) = True : iWeather(5) = True
                Else
                    counter = 3
                End If

670:
                For x = 0 To counter
680:
                    ' Sources 0 and 3 use the AWS calls. For source 3, slot 0 is fetched even when
                    ' it has no station ID.
                    If rtsCurrentWeatherSource = "0" Or rtsCurrentWeatherSource = "3" Then
690:
                        If (rtsStationID(x) <> "") Or (rtsCurrentWeatherSource = "3") Then
700:
                            If iWeather(2 + x) = False Then
710:
                                ' An empty result leaves the slot's flag False, so the wait loop
                                ' polls it again.
                                awsstring = GetAWSWeather(x)
720:
                                If awsstring <> "" Then
730:
                                    iWeather(2 + x) = True
                                    If rtsCurrentWeatherSource = "3" Then
                                        ' Source 3 text is read by item name into the positions
                                        ' the line-split layout uses, so one mapping below serves
                                        ' both formats. Position 0 is not filled here, so the date
                                        ' cell ends with a space.
                                        awswork(2) = GetAWSItem(awsstring, "Temperature") '147.5
                                        awswork(10) = GetAWSItem(awsstring, "Humidity") ' 3%
                                        awswork(4) = GetAWSItem(awsstring, "Wind Speed") ' "0"
                                        awswork(7) = GetAWSItem(awsstring, "Rain Today")  ' 0.0
                                        awswork(1) = GetAWSItem(awsstring, "lastBuildDate")
                                    Else
740:
                                        awsstring = Replace(awsstring, vbCr, Nothing)
750:
                                        ' Other AWS data has one value per line. Split replaces
                                        ' the 23-element array with one sized to the line count.
                                        awswork = Split(awsstring, vbLf)
                                    End If
760:
                                    ' Fewer than 11 lines cannot supply index 10, so the row gets
                                    ' NA instead; for example, 8 lines gives Length-1 = 7, which
                                    ' is less than 10.
                                    If awswork.Length - 1 < 10 Then
770:
                                        rtsWeatherData(1 + x, 0) = "NA"
780:
                                        rtsWeatherData(1 + x, 3) = "NA"
790:
                                        rtsWeatherData(1 + x, 4) = "NA"
800:
                                        rtsWeatherData(1 + x, 1) = "NA"
810:
                                        rtsWeatherData(1 + x, 13) = "NA"
820:
                                    Else
830:
                                        rtsWeatherData(1 + x, 0) = awswork(2) ' temp
840:
                                        rtsWeatherData(1 + x, 3) = awswork(4) ' wind
850:
                                        rtsWeatherData(1 + x, 4) = awswork(7)
860:
                                        rtsWeatherData(1 + x, 1) = awswork(10)
870:
                                        rtsWeatherData(1 + x, 13) = awswork(1) & " " & awswork(0)
880:
                                    End If

890:

                                End If

900:

                            End If


910:

                        Else
920:
                            ' A slot with an empty station ID has nothing to fetch, so it counts
                            ' as done.
                            iWeather(2 + x) = True
930:
                        End If

940:


                    ElseIf rtsCurrentWeatherSource = "1" Then
950:
                        ' WU stations are fetched only for slots that have an ID.
                        If rtsWUStationID(x) <> "" Then
960:
                            If iWeather(2 + x) = False Then
970:
                                awsstring = GetWUWeather(x)
980:
                                If awsstring <> "" Then
990:
                                    iWeather(2 + x) = True
1000:
                                    awsstring = Replace(awsstring, vbCr, Nothing)
1010:
                                    wusplitter = GetWUData(awsstring)
1020:
                                    wusplitter = GetWUData(awsstring)
1030:
                                    ' The parsed WU fields map by position: 1 is temperature, 6
                                    ' wind, 12 rain, 8 humidity, 14 UV, 13 radiation and 0 date.
                                    If wusplitter.Length - 1 >= 12 Then
1040:
                                        rtsWeatherData(1 + x, 0) = wusplitter(1) ' temp
1050:
                                        rtsWeatherData(1 + x, 3) = wusplitter(6) ' wind
1060:
                                        rtsWeatherData(1 + x, 4) = wusplitter(12)
1070:
                                        rtsWeatherData(1 + x, 1) = wusplitter(8)
8601:
                                        rtsWeatherData(1 + x, 6) = wusplitter(14)
8602:
                                        rtsWeatherData(1 + x, 7) = wusplitter(13)
1080:
                                        rtsWeatherData(1 + x, 13) = wusplitter(0)
1090:
                                    End If

1100:
                                End If

1110:
                            End If

1120:
                        Else
1130:
                            iWeather(2 + x) = True
1140:
                        End If

1150:

                    Else
1160:
                        ' A current source other than 0, 1 or 3 has no stations, so every slot is
                        ' marked done.
                        iWeather(2 + x) = True
1170:
                    End If

1180:
                Next

1200:
                ' Now loop to do the rest
                waitLoops = 0
1210:
                ' Up to 15 polls per pass. Each poll sleeps 300 ms before and 1000 ms after, about
                ' 19.5 s of sleep per pass and 39 s over both passes, on top of the time the fetch
                ' calls take.
                Do While waitLoops < 15
1220:
                    ' Make sure we provide time for the other processes to complete
                    Threading.Thread.Sleep(300)

                    ' Have we done the EPA
1230:
                    ' EPA is polled only while its flag is still False.
                    If iWeather(6) = False Then
1240:

                        ' No so do
                        WUUVData = GetAvailableEPAData()
1250:

                        tstring = WUUVData(1)
1260:

                        If tstring <> "" Then
1270:
                            iWeather(6) = True
                            If WUUVData.Length < 25 Then
1280:
                                rtsWeatherData(5, 6) = tstring
                            Else
                                Dim nwstime As Date = Now
                                hour = nwstime.Hour
1281:
                                rtsWeatherData(5, 6) = WUUVData(hour + 1)
                            End If

1290:
                            rtsWeatherData(5, 13) = WUUVData(0)
1300:
                        End If

1310:

                    End If

                    ' Have we done the local weather underground
1320:
                    ' For WU (source 1) nothing is polled here. A failed WUJson leaves flag 1
                    ' False until the next pass calls WUJson again.
                    If iWeather(1) = False Then
1330:
                        ' No, so we need this information and put it in the list
                        If rtsWeatherSource = "1" Then
1560:

                        ElseIf rtsWeatherSource = "2" Then
1570:
                            ' Once data is reported available, WeatherAccuweather is called again
                            ' before row 0 is copied from the xml* globals.
                            If GetAvailableAccuweatherData() Then
1580:
                                WeatherAccuweather()
1380:
                                rtsWeatherData(0, 0) = xmlCurrentTemp
1390:
                                rtsWeatherData(0, 1) = xmlHumidity
1402:
                                rtsWeatherData(0, 3) = xmlWindSpeed
1412:
                                rtsWeatherData(0, 6) = xmlUVIndex
1422:
                                rtsWeatherData(0, 8) = xmlCurrentIcon
1590:
                                iWeather(1) = True
1600:
                                rtsWeatherData(0, 8) = xmlCurrentIcon
1610:
                                rtsWeatherData(0, 9) = xmlForeHightemp(0) & "; " & xmlForeHightemp(1) & "; " & xmlForeHightemp(2) & "; " & xmlForeHightemp(3) & "; " & xmlForeHightemp(4)
1620:
                                rtsWeatherData(0, 10) = xmlForeLowtemp(0) & "; " & xmlForeLowtemp(1) & "; " & xmlForeLowtemp(2) & "; " & xmlForeLowtemp(3) & "; " & xmlForeLowtemp(4)
1630:
                                rtsWeatherData(0, 11) = xmlForeprcip(0) & "; " & xmlForeprcip(1) & "; " & xmlForeprcip(2) & "; " & xmlForeprcip(3) & "; " & xmlForeprcip(4)
1640:
                                rtsWeatherData(0, 12) = xmlForeicond(0) & "; " & xmlForeicond(1) & "; " & xmlForeicond(2) & "; " & xmlForeicond(3) & "; " & xmlForeicond(4)
1650:
                                rtsWeatherData(0, 13) = xmlLastUpdateTime
1660:
                            End If
1562:
                        ElseIf rtsWeatherSource = "0" Then
1572:
                            ' NWS follows the same pattern: check availability, call WeatherNWS
                            ' again, then copy the forecast columns.
                            If GetAvailableNWSData() Then
1582:
                                WeatherNWS()
1592:
                                iWeather(1) = True
1602:
                                rtsWeatherData(0, 8) = xmlCurrentIcon
1612:
                                rtsWeatherData(0, 9) = xmlForeHightemp(0) & "; " & xmlForeHightemp(1) & "; " & xmlForeHightemp(2) & "; " & xmlForeHightemp(3) & "; " & xmlForeHightemp(4)
1622:
                                rtsWeatherData(0, 10) = xmlForeLowtemp(0) & "; " & xmlForeLowtemp(1) & "; " & xmlForeLowtemp(2) & "; " & xmlForeLowtemp(3) & "; " & xmlForeLowtemp(4)
1632:
                                rtsWeatherData(0, 11) = xmlForeprcip(0) & "; " & xmlForeprcip(1) & "; " & xmlForeprcip(2) & "; " & xmlForeprcip(3) & "; " & xmlForeprcip(4)
1642:
                                rtsWeatherData(0, 12) = xmlForeicond(0) & "; " & xmlForeicond(1) & "; " & xmlForeicond(2) & "; " & xmlForeicond(3) & "; " & xmlForeicond(4)
1652:
                                rtsWeatherData(0, 13) = xmlLastUpdateTime
1662:
                            End If
1670:
                        Else
1680:
                            iWeather(1) = True
1690:
                        End If
1700:
                    End If

1710:
                    ' Only slots whose flag is still False are polled. Empty-ID slots and unused
                    ' sources were marked done in the first loop, so only configured slots that
                    ' failed reach the fetch below.
                    For x = 0 To counter
1720:
                        If iWeather(2 + x) = False Then
1730:
                            ' Only source 1 can reach the else branch, because every slot of the
                            ' other non-AWS sources was already marked done.
                            If rtsCurrentWeatherSource = "0" Or rtsCurrentWeatherSource = "3" Then
1740:
                                awsstring = GetAvailableAWSData(x)
1750:
                                If awsstring <> "" Then
1760:
                                    iWeather(2 + x) = True
                                    If rtsCurrentWeatherSource = "3" Then
                                        awswork(2) = GetAWSItem(awsstring, "Temperature") '147.5
                                        awswork(10) = GetAWSItem(awsstring, "Humidity") ' 3%
                                        awswork(4) = GetAWSItem(awsstring, "Wind Speed") ' "0"
                                        awswork(7) = GetAWSItem(awsstring, "Rain Today")  ' 0.0
                                        awswork(1) = GetAWSItem(awsstring, "lastBuildDate")
                                    Else
1770:
                                        awsstring = Replace(awsstring, vbCr, Nothing)
1780:
                                        awswork = Split(awsstring, vbLf)
                                    End If
1790:
                                    ' Same length rule and field mapping as the direct AWS path.
                                    If awswork.Length - 1 < 10 Then
1800:
                                        rtsWeatherData(1 + x, 0) = "NA"
1810:
                                        rtsWeatherData(1 + x, 3) = "NA"
1820:
                                        rtsWeatherData(1 + x, 4) = "NA"
1830:
                                        rtsWeatherData(1 + x, 1) = "NA"
1840:
                                        rtsWeatherData(1 + x, 13) = "NA"
1850:
                                    Else
1860:
                                        rtsWeatherData(1 + x, 0) = awswork(2) ' temp
1870:
                                        rtsWeatherData(1 + x, 3) = awswork(4) ' wind
1880:
                                        rtsWeatherData(1 + x, 4) = awswork(7)
1890:
                                        rtsWeatherData(1 + x, 1) = awswork(10)
1900:
                                        rtsWeatherData(1 + x, 13) = awswork(1) & " " & awswork(0)
1910:
                                    End If
1920:
                                End If
1930:
                            Else
1940:
                                awsstring = GetAvailableWUData(x)
1950:
                                If awsstring <> "" Then
1960:
                                    iWeather(2 + x) = True
1970:
                                    awsstring = Replace(awsstring, vbCr, Nothing)
1980:
                                    wusplitter = GetWUData(awsstring)
1990:
                                    ' Same WU field mapping as the direct path.
                                    If wusplitter.Length - 1 >= 12 Then
2000:
                                        rtsWeatherData(1 + x, 0) = wusplitter(1) ' temp
2010:
                                        rtsWeatherData(1 + x, 3) = wusplitter(6) ' wind
2020:
                                        rtsWeatherData(1 + x, 4) = wusplitter(12)
2030:
                                        rtsWeatherData(1 + x, 1) = wusplitter(8)
8603:
                                        rtsWeatherData(1 + x, 6) = wusplitter(14)
8604:
                                        rtsWeatherData(1 + x, 7) = wusplitter(13)
2040:
                                        rtsWeatherData(1 + x, 13) = wusplitter(0)
2050:
                                    End If
2060:
                                End If
2070:
                            End If
2080:
                        End If
2090:
                    Next

2100:

                    ' Have we downloaded everything
                    If iWeather(1) And iWeather(6) And iWeather(2) And iWeather(3) And iWeather(4) And iWeather(5) Then
2110:
                        ' With all six flags set, polling stops, and through rtn the retry loop
                        ' stops too.
                        rtn = True
2120:
                        Exit Do
                    End If

2140:
                    ' Counted only for incomplete polls. It then waits a further second before the
                    ' next poll.
                    waitLoops += 1
2150:
                    Threading.Thread.Sleep(1000)
2160:
                Loop

2170:
                ' A second pass runs only when the first pass's polling ended with some flag still
                ' unset.
                If rtn Then
2180:
                    Exit For
                End If

2200:
            Next

        Catch ex As Exception
2230:
            ' x and awsstring are logged as they stood at the failure, giving the station slot and
            ' the raw text being handled.
            hsWritelogEx("dalraTo", "GetAllWeather Station " & x & ":" & awsstring, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Reduces each of the five forecast icon paths in xmlForeicond to the name between its last
    ''' slash and the next dot, joined with ";". Example: "a/b/rain.gif" gives slash 4 and dot 9
    ''' (1-based), and Substring(4, 4) returns "rain".
    ''' </summary>
    Private Function StripIconPath() As String
        StripIconPath = ""

        Dim tString As String = ""
        Dim x As Short
        Dim slash As Integer
        Dim dot As Integer
        For x = 0 To 4
            ' A separator is added for every index after the first even when that entry yields
            ' nothing. The result always has four semicolons and each name keeps its day position,
            ' for example "rain;;sun;;".
            If x <> 0 Then
                tString &= ";"
            End If
            slash = InStrRev(xmlForeicond(x), "/")
            If slash > 0 Then
                ' InStr returns a 1-based position. Searching from the last slash finds the first
                ' dot after it, so dots in directory names are ignored.
                dot = InStr(slash, xmlForeicond(x), ".")
                If dot > 0 Then
                    ' The 1-based slash position equals the 0-based index of the character after
                    ' the slash. dot - slash - 1 is the count of characters before the dot.
                    tString &= xmlForeicond(x).Substring(slash, dot - slash - 1)
                End If
            End If
        Next
        Return (tString)

    End Function

End Module
