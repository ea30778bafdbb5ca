''' <summary>
''' Builds the run list, which shows each watering zone ordered by the time it is next due to run
''' automatically. It produces either an HTML table page or, when bTouch is set, fixed-width plain
''' text lines. The public entry goes through RunList_ASP, which calls PredictNextWaterTime before
''' FormatRunList so that dZoneAutoTime holds fresh predictions. FormatRunList collects the eligible
''' zones into a temporary DataTable and sorts them by scheduled time. For each zone it then writes
''' a status LED colour, the device label, the area, the soil moisture percentage and the projected
''' day, time and minutes. In text mode the header layout depends on LongestName and on the
''' module-level column counter iColumn, which CenterText advances; FormatRunList resets that
''' counter to 0 before building the header.
''' </summary>
Module RunList
    Private Const MANUAL_CYCLE As Boolean = True
    Private Const AUTO_CYCLE As Boolean = False
    Private dStartDate As DateTime ' start of list for counting cycles in ASP form
    Private iZoneStop As Short     ' Last zone allocated (1 base)
    Private bAreaSort As Boolean
    Private iMinutesUsed(7, 30) As Integer ' Minutes of water used by area and days from start date (0..30)
    Private iMinutesUsed2(7, 30) As Integer  ' secondary cycle minutes used
    Private minuteCount As Integer  ' temp as T-RxC
    Private startDate2 As DateTime
    Private bFirstZoneOfArea As Boolean ' first zone of area to get water
    ''' <summary>
    ''' Running column position of the plain-text header line. Each CenterText call advances it by
    ''' the length of the text it returns, so it must be set to 0 before the first call on a new
    ''' line.
    ''' </summary>
    Private iColumn As Short
    Private points As Object
#Region "Run List ASP"
    ''' <summary>
    ''' Public entry for the page request; it only delegates to RunList_ASP with the same request
    ''' object.
    ''' </summary>
    Function RunListPage(ByVal RequestObject As Object) As String
        Return RunList_ASP(RequestObject)
    End Function

    ''' <summary>
    ''' Refreshes the predicted next run times first, because FormatRunList sorts and labels rows
    ''' entirely from dZoneAutoTime. It then renders the HTML form (bTouch False), never the text
    ''' layout.
    ''' </summary>
    Private Function RunList_ASP(ByVal oRequest As Object) As String
        Try
30:         If rtbDebugLog Then
40:             hsWritelog("dalraTo Debug", "RunList PredictNextWaterTime")
50:
            End If
60:         PredictNextWaterTime()
70:         RunList_ASP = FormatRunList(False, oRequest)
        Catch ex As Exception
100:        hsWritelog("dalraTo", "RunListASP")
            ' Any exception is logged and turned into an empty page string, so the caller never
            ' sees an exception from here.
            RunList_ASP = ""
        End Try
    End Function

    ''' <summary>
    ''' Renders the run list as HTML when bTouch is False and as padded text lines when it is True.
    ''' Rows come only from zones that pass the eligibility filter and are shown in ascending
    ''' scheduled time. The whole result is built in one FastString; any exception yields "".
    ''' </summary>
    Function FormatRunList(ByVal bTouch As Boolean, ByVal oRequest As Object) As String
        Dim dDaterun As DateTime = DateAdd(DateInterval.Day, 6, Now)    ' Start search at today plus forcast days
        Dim ID As Object
        Dim ZoneStartTime As Short
        Dim ZoneID As Short
        Dim AreaID As Short
        Dim iDuration As Short
        Dim iLongest As Short
        ' Declared locally, so the module-level field of the same name is not touched by this
        ' method.
        Dim bFirstZoneOfArea As Boolean
        ' Moisture as a percentage: measured (per zone or per area) or calculated, then clamped to
        ' the range -100..200 before display.
        Dim f As Single

        Dim drvArray As Data.DataRow
        Dim drv As Data.DataView
        Dim Sorter As Data.DataSet
        Dim PictureInformation As PictureInfo
        Dim nTable As DataTable

        ' Toggled before every row, so starting at TABLEROWODD makes the first row TABLEROWEVEN,
        ' the second TABLEROWODD, and so on.
        Dim strOneParity As String = ""
        Dim strArea As String = ""
        Dim sSplit As String()
        Dim drvCurrent As System.Data.DataRowView
        Dim scurrentColor As String
        Dim sCalculated As String = ""
        Dim sDeviceName As String = ""
        Dim DevID As String = ""
        Dim sHTMLtemp As String = ""
        Dim sLocation As String
        Dim iDeviceIndex As Integer
        Dim status As Short
        Dim sCalculation As String
        Dim sDay As String = ""
        Dim DeviceCode As String
        Dim sMoisture2 As String = ""
        Dim zone As String = ""
        Dim itt As String = ""
        Dim data As String = ""
        Dim temp2 As String = ""
        Dim iTemp As Short
        Dim sOutput As String
        Try
20:         sSplit = Split("Day of Week,Odd-Even,Interval,Measured,Calculated ET", ",")
            ' 167 hours is one hour short of a full week. If Now is Monday 10:00, MaxTime is the
            ' next Monday 09:00, and any zone due later is shown as "Over 1 Week".
            Dim MaxTime As DateTime = DateAdd(DateInterval.Hour, 167, Now)
30:         strOneParity = TABLEROWODD  ' default
            ' The FastString's Value is copied into temp2 before Dispose, because the text is
            ' needed after the Using block ends.
            Using fsScreen As New FastString
40:             With fsScreen
50:                 If bTouch = False Then
60:                     If IsNumeric(gStatusRefresh) Then
70:                         sCalculation = gStatusRefresh
80:
                        Else
90:                         sCalculation = "0"
100:
                        End If
110:                    .Add("<html><head>")
120:                    .Add(CalendarPopup(oRequest, False))
130:                    .Add(PicturePopup(oRequest))
140:                    If bHeaderHelp Then
150:                        AddPopupHelp(fsScreen)
160:
                        End If
170:                    If HS3 Then
                            ' With HS3 the page header is only the sprinkler links, and no
                            ' CustomHeader is added.
                            fsScreen.Add(AddSprinklerLinks(oRequest))
201:
                        Else
                            ' When header and footer are excluded, CustomHeader still runs but
                            ' with empty title and style arguments.
                            If Not excludeHeaderAndFooter Then
                                ' A separate FastString builds the title text, "Run List" followed
                                ' by the display version, which is passed to CustomHeader.
                                Using fs As New FastString
180:                                fs.Add("Run List")
190:                                fs.Add(gDisplayVersion)
200:                                .Add(CustomHeader(fs.Value, gOnLoad, bca, "x", styleSheet, "", sCalculation, "", "", "", "", oRequest))
210:                                fs.Dispose()
                                End Using
220:
                            Else
230:                            .Add(CustomHeader("", gOnLoad, "", "x", "", "no", sCalculation, "no", "no", "", "yes", oRequest))
240:
                            End If
                        End If
250:                    .Add("<center><small>")
260:                    .Add("<form name='sprinklers' method='post'>")
270:                    .Add("<input type='hidden' name='clientinput' value='yes'>")
280:                    .Add("<input type='hidden' name='page' value='runlist'>")
290:                    .Add("<Table width='" & gTableWidth & "' border='5' frame='box'><tr>")
300:                    .Add(FormatCell("Stat", TABLEHEADER, "1", "Center"))
310:                    .Add(FormatCell("Zone", TABLEHEADER, "1", "Center"))
320:                    .Add(FormatCell("Area", TABLEHEADER, "1", "Center"))
330:                    .Add(FormatCell("Soil", TABLEHEADER, "1", "Center"))
340:                    .Add(FormatCell("Projected", TABLEHEADER, "1", "Center"))
350:                    .Add("</tr>")
360:
                    Else
370:                    iLongest = LongestName()
380:                    iColumn = 0
390:                    .Add(CenterText("Zone", iLongest / 2) & CenterText("Soil", iLongest + 6) & CenterText("Minutes", iLongest + 6 + 6) & CenterText("Projected", iLongest + 6 + 6 + 9) & vbCrLf)
400:
                    End If
410:
420:                Sorter = New Data.DataSet("Sorter")

                    ' Two columns: the zone index and its predicted auto time. A zone is added
                    ' only if it has an area (AreaID >= 0) and is not auto-disabled. Its monthly
                    ' minutes plus seconds at the area's time slot, multiplied by the area's
                    ' next-start duration factor, must also be above zero. A time slot outside
                    ' 0..23 is treated as slot 0.
                    nTable = Sorter.Tables.Add("Items")
                    With nTable.Columns
430:                    .Add("Index", Type.GetType("System.Int32"))
440:                    .Add("Scheduled", Type.GetType("System.DateTime"))
450:
                    End With
460:
470:
                    ' Order the zones by the projected time they will run
480:                For ZoneID = 0 To rtiZoneUbound  ' weeding out zones that won't run currently
490:                    AreaID = rtiZoneArea(ZoneID)
500:                    If AreaID >= 0 Then
510:                        ZoneStartTime = rtiAreaTimeSlot(AreaID)
520:                        If ZoneStartTime < 0 Or ZoneStartTime > 23 Then
530:                            ZoneStartTime = 0
540:
                            End If
550:                        If rtbZoneAutoDisable(ZoneID) = False And (rtiZoneDurationMonth(ZoneStartTime, ZoneID) + rtiZoneDurationMonthSeconds(ZoneStartTime, ZoneID)) * rtnAreaNextStartDuration(AreaID) > 0.0F Then
                                ' is in the list for auto to turn on
560:                            drvArray = nTable.NewRow
570:                            drvArray("Index") = ZoneID
580:                            drvArray("Scheduled") = dZoneAutoTime(ZoneID)
590:                            nTable.Rows.Add(drvArray)
600:
                            End If
610:
                        End If
620:
                    Next
                    ' Sorting the DataView on Scheduled makes the loop below visit zones from the
                    ' earliest predicted run to the latest.
                    drv = nTable.DefaultView
202:                drv.Sort = "Scheduled"

                    ' For each sorted zone, an AreaID outside 0..7 falls back to area 0. Durations
                    ' here use LastValidTimeSlot(AreaID), while the eligibility filter above used
                    ' rtiAreaTimeSlot.
                    For Each drvCurrent In drv
650:
660:                    If strOneParity = TABLEROWEVEN Then
670:                        strOneParity = TABLEROWODD
680:
                        Else
690:                        strOneParity = TABLEROWEVEN
700:
                        End If
710:                    ZoneID = drvCurrent("Index")
720:                    AreaID = rtiZoneArea(ZoneID)
730:                    If AreaID < 0 Or AreaID > 7 Then
740:                        AreaID = 0
750:
                        End If
760:                    ZoneStartTime = LastValidTimeSlot(AreaID)
770:                    DeviceCode = rtsZoneDeviceCode(ZoneID)
                        ' The label later keeps only the first three characters of the display
                        ' code plus a space; for example, "A12" gives "A12:" followed by the name.
                        DevID = DisplayDC((DeviceCode))
780:                    iDeviceIndex = hs.DeviceExists((rtsZoneDeviceCode(ZoneID)))
790:                    If iDeviceIndex = -1 Then
800:                        data = "Unknown"
810:                        zone = "&nbsp;"
820:
                        Else
                            ' With HS3 the name and location come through the oHS accessors;
                            ' otherwise they are read as late-bound properties of the device
                            ' object.
                            ID = hs.GetDevice(iDeviceIndex)
                            If HS3 Then
                                sDeviceName = oHS.Device_Name(ID)
                                sLocation = oHS.Device_Location(ID)
                            Else
                                sDeviceName = ID.name
                                sLocation = ID.location
                            End If
850:                        zone = "<a href=""#"" onClick=""popup('/calendar" & EncodeDevice(DeviceCode) & "'); return false;""><img alt='Calendar View of Zone History ' src='/dalraTo/Images/Calendar.gif'height='16' width='16'></a>"
860:                        If PictureDictionary.ContainsKey(sDeviceName) Then
870:                            PictureInformation = PictureDictionary.Item(sDeviceName)
880:                            zone = zone & "&nbsp;&nbsp;<a href=""#"" onClick=""popup2('/dalraTo/Pictures/" & Replace(PictureInformation.Filename, "^", ".") & "','" & PictureInformation.WIDTH & "','" & PictureInformation.HEIGHT & "'); return false;""><img src='/dalraTo/Images/Picture.gif'></a>&nbsp;&nbsp;"
890:
                            End If
900:                        If rtbParentIsStandAlone Then
910:                            data = ((DevID & " ").Substring(0, 3) & ":&nbsp;&nbsp;" & sDeviceName)
920:
                            Else
930:                            data = ((DevID & " ").Substring(0, 3) & ":&nbsp;&nbsp;" & sLocation & " " & sDeviceName)
940:
                            End If
950:                        ID = Nothing
960:
                        End If
970:                    status = hs.DeviceStatus(DeviceCode)
980:                    If rtbNotInSeason = True Then
990:                        scurrentColor = "red"
1000:
                        Else
                            ' Colour precedence, first match wins: out of season gives red, then
                            ' status 17 red, then zero scheduled duration without manual enable
                            ' red. After that: on gives green, manual enable yellow, auto-disabled
                            ' red, watered today light blue. Finally: due within 24 hours yellow,
                            ' device changed within the last 24 hours light blue, otherwise
                            ' yellow.
                            If status = 17 Then
1010:                           scurrentColor = "red"
1020:
                            Else
                                ' This is the same duration product as the eligibility filter, but
                                ' at the last valid time slot. A pending manual run keeps the zone
                                ' from being marked red on this test.
                                If (rtiZoneDurationMonth(ZoneStartTime, ZoneID) + rtiZoneDurationMonthSeconds(ZoneStartTime, ZoneID)) * rtnAreaNextStartDuration(AreaID) <= 0.0F And Not rtbZoneManualEnable(ZoneID) Then
1030:                               scurrentColor = "red"
1040:
                                Else
                                    Const CONST_DEVICE_STATUS_ON As Integer = 2
                                    If status = CONST_DEVICE_STATUS_ON Then
1050:                                   scurrentColor = "green"
1060:
                                    Else
                                        If rtbZoneManualEnable(ZoneID) Then
1070:                                       scurrentColor = "yellow"
1080:
                                        Else
                                            If rtbZoneAutoDisable(ZoneID) Then
1090:                                           scurrentColor = "red"
1100:
                                            Else
                                                If rtbZoneWateredToday(ZoneID) Then
1110:                                               scurrentColor = "ltblue"
1120:
                                                Else
                                                    ' DateDiff in hours counts hour boundaries crossed.
                                                    ' For example, Now at 08:00 and a next run at 07:00
                                                    ' tomorrow gives 23, so the zone shows yellow.
                                                    If DateDiff(DateInterval.Hour, Now, dZoneAutoTime(ZoneID)) < 24 Then
1130:                                                   scurrentColor = "yellow"
1140:
                                                    Else
                                                        ' Light blue is chosen when the device's last change
                                                        ' was under 24 hour boundaries ago, which counts as
                                                        ' recently watered.
                                                        If DateDiff(DateInterval.Hour, hs.DeviceLastChange(rtsZoneDeviceCode(ZoneID)), Now) < 24 Then
1150:                                                       scurrentColor = "ltblue"
1160:
                                                        Else
1170:                                                       scurrentColor = "yellow"
1180:
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
1190:                   If bTouch Then
1200:                       .Add(vbCrLf)
1260:                       .Add(LeftText(Replace(data, "&nbsp;", " "), iLongest + 6))
1270:
                        Else
1280:                       .Add(FormatCell("<img src = ""/dalraTo/Images/led-" & scurrentColor & ".gif"">", strOneParity, "1", "Center"))
1290:                       .Add(FormatCell(zone & "&nbsp;&nbsp;" & data, strOneParity, "1", "Left"))
1300:
                        End If
1310:                   If gAreaName(AreaID) <> "" Then
1320:                       strArea = "A" & AreaID + 1 & ": " & gAreaName(AreaID)
1330:
                        Else
1340:                       strArea = "Area " & AreaID + 1
1350:
                        End If
1360:                   If bTouch Then
1370:
                        Else
1380:                       .Add(FormatCell(strArea, strOneParity, "1", "Left"))
1390:
                        End If
1400:                   If rtiAreaControlStrategy(AreaID) = rtiMEASURED Then
1410:                       If rtbAreaMoistureByZone(AreaID) Then
1420:                           f = Math.Round(rtnZoneMeasuredMoistureLevel(ZoneID) * 100)    ' sensor rulz
                            Else
1421:                           f = Math.Round(rtnAreaMeasuredMoistureLevel(AreaID) * 100)    ' sensor/driver rulz
                            End If
1430:
                        Else
1440:                       f = rtnZoneCalculatedMoistureLevel(ZoneID) * 100
1450:
                        End If
1460:                   If f < -100 Then
1470:                       f = -100
1480:
                        ElseIf f > 200 Then
1490:                       f = 200
1500:
                        End If
1510:                   If bTouch Then
                            ' Text mode: the clamped value is right-aligned to three characters
                            ' and then padded to five; for example, 45.6 becomes " 46% ". The HTML
                            ' branch instead shows "zone% -> area%" for the calculated strategy.
                            sHTMLtemp = CStr(Math.Round((f))).PadLeft(3)
1520:                       .Add(LeftText(sHTMLtemp & "%", 5))
1530:
                        Else
1540:                       If rtiAreaControlStrategy(AreaID) = rtiCALCULATED Then
1550:                           sMoisture2 = "% -> " & Math.Round(rtnAreaCalcMoistureLevel(AreaID) * 100)
1560:
                            Else
1570:                           sMoisture2 = ""
1580:
                            End If
1590:                       .Add(FormatCell(Math.Round(f) & sMoisture2 & "%", strOneParity, "1", "Center"))
1600:
                        End If
1610:                   bFirstZoneOfArea = False
1620:                   sCalculated = Math.Round(rtiZoneDurationMonth(ZoneStartTime, ZoneID) * rtnAreaDurationTime(AreaID, 0) * rtnDurationFactor)
1630:                   If dZoneAutoTime(ZoneID).Date = DateAdd(DateInterval.Day, 1, Now.Date) Then
1640:                       sDay = "Tomorrow"
1650:
                        ElseIf dZoneAutoTime(ZoneID).Date = Now.Date Then
1660:                       sDay = "Today"
1670:                       bFirstZoneOfArea = True
1680:                       iDuration = rtiZoneDurationMonth(ZoneStartTime, ZoneID) * rtnAreaNextStartDuration(AreaID) - CInt(rtnZoneRunTime(ZoneID) / 60) ' in mintutes to show
1690:                       If rtnZoneRunTime(ZoneID) <> 0 Then
1700:                           iDuration = iDuration + 1
1710:
                            End If
1720:                       sCalculated = iDuration
1730:
                        Else
1740:                       sDay = rtsDayOfWeek(Weekday(dZoneAutoTime(ZoneID)) - 1).Substring(0, 3) & "-" & FormattedDay(dZoneAutoTime(ZoneID))
1750:
                        End If

                        ' Here sDay holds Today, Tomorrow or "Ddd-" plus the day. sCalculated
                        ' holds monthly minutes × area duration time × rtnDurationFactor, or for
                        ' Today the remaining minutes. For example, 10 minutes × a factor of 1.0
                        ' with 150 seconds already run gives CInt(2.5) = 2, so 10 − 2 = 8, plus 1
                        ' because run time is nonzero, giving 9.
                        If dZoneAutoTime(ZoneID) > MaxTime Then
                            sDay = "Over 1 Week"
                        Else
1760:                       sDay = sDay & "&nbsp;" & dZoneAutoTime(ZoneID).ToString(gTimeFormat)
                        End If
1770:                   If rtbZoneManualEnable(ZoneID) Then
1780:                       sCalculated = Math.Round(rtiZoneManualDuration(ZoneID))
1790:                       If rtiZoneManualDurationSeconds(ZoneID) > 0 Then
                                ' The seconds are padded to two digits by taking the last two
                                ' characters of "00" & seconds. For example, 10 minutes and 5
                                ' seconds gives "005", then "05", shown as "10:05".
                                Dim y3 As String = "00" & rtiZoneManualDurationSeconds(ZoneID)
1800:                           sCalculated = sCalculated & ":" & y3.Substring(y3.Length - 2)
1810:
                            End If
1820:
                        End If
1830:                   sOutput = TemporaryRestriction(ZoneID)
1840:                   If sOutput <> "" And (bFirstZoneOfArea = True And DateDiff(DateInterval.Minute, dZoneAutoTime(ZoneID), Now) < 5) Then
1850:                       sDay = "Delayed due to&nbsp;" & sOutput
1860:
                        Else
1870:                       sDay = sDay & "&nbsp;for " & sCalculated & "&nbsp;mins"
1880:
                        End If
1890:                   If bTouch Then
                            ' sDay reads "Delayed due to …" only when TemporaryRestriction returns
                            ' text, the run is Today, and the scheduled time is less than 5
                            ' minutes past; any future time counts. Otherwise it ends in " for N
                            ' mins". Text mode shows the minutes in a 6-wide column, turns &nbsp;
                            ' into spaces and cuts sDay before " for ". For example, "Today 06:00
                            ' for 9 mins" becomes "Today 06:00".
                            itt = sCalculated.PadLeft(3)
1900:                       .Add(LeftText(itt, 6))
1910:                       sDay = Replace(sDay, "&nbsp;", " ")
1920:                       iTemp = InStr(sDay, " for ")
1930:                       If iTemp > 0 Then
1940:                           sDay = sDay.Substring(0, iTemp - 1)
1950:
                            End If
1960:                       .Add(LeftText(sDay, 30))
1970:
1980:
                        Else
1990:                       .Add(FormatCell(sDay, strOneParity, "1", "Left"))
2000:                       .Add("</tr>")
2010:
                        End If
2020:
2030:
                    Next
2040:               nTable = Nothing
2060:               If bTouch Then
2070:
2080:
2090:
2100:
                    Else
2110:                   .Add("</table></form></small></center>")
2120:                   If rtbParentIsStandAlone = False Then
2130:                       .Add(customfooter)
2140:
                        End If
2150:
                    End If
2160:               temp2 = .Value
                    ' Value was already copied into temp2; the Using block would also dispose this
                    ' object on exit.
                    .Dispose()
2170:
                End With
            End Using
            ' On any exception the message is logged and an empty string is returned instead.
            FormatRunList = temp2
        Catch ex As Exception
2190:       hsWritelogEx("dalraTo", "RunList FormatScreen", ex.Message)
            FormatRunList = ""
        End Try
    End Function

    ''' <summary>
    ''' Pads sText with spaces so that it begins at column iPosition, measured from the current
    ''' iColumn, and then advances iColumn by the returned length. If iColumn is already at or past
    ''' iPosition, the text is returned unpadded. For example, with iLongest = 20, "Zone" gets 10
    ''' spaces (iColumn becomes 14) and "Soil" at 26 gets 12 spaces (iColumn becomes 30).
    ''' </summary>
    Private Function CenterText(ByVal sText As String, ByVal iPosition As Short) As String
        Dim iTemp As Short
        iTemp = (iPosition - iColumn)
        If iTemp <= 0 Then
            CenterText = sText
        Else
            CenterText = ("                                        ").Substring(0, (iTemp)) & sText
        End If
        ' Later calls on the same line depend on this running total.
        iColumn = iColumn + CenterText.Length
    End Function

    ''' <summary>
    ''' Pads with spaces and truncates to exactly iSize characters; for example, "Zone A" with size
    ''' 10 gives "Zone A    ". Longer text is cut at iSize.
    ''' </summary>
    Private Function LeftText(ByVal sText As String, ByVal iSize As Short) As String
        Return (sText & ("                                        ")).Substring(0, (iSize))
    End Function

    ''' <summary>
    ''' Finds the widest zone label for the text layout, built like FormatRunList's label with two
    ''' plain spaces. The prefix here is the first three characters of the raw device code, not
    ''' DisplayDC's form. Zones whose device does not exist are skipped. The result is 0 when no
    ''' device exists or an error occurs, and it is capped at 35.
    ''' </summary>
    Private Function LongestName() As Short
        Try
            Dim dev As Object
            Dim iBestLen As Short
            Dim iResult As Integer
            Dim i1 As Short
            Dim sName As String
            Dim sData3 As String
            Dim sDevCode1 As String
            Dim sLocation1 As String

20:         iBestLen = 0
30:         For i1 = 0 To rtiZoneUbound
40:             sDevCode1 = rtsZoneDeviceCode(i1)
50:             iResult = hs.DeviceExists((rtsZoneDeviceCode(i1)))
60:             If iResult <> -1 Then
                    dev = hs.GetDevice(iResult)
                    If HS3 Then
                        sName = oHS.Device_Name(dev)
                        sLocation1 = oHS.Device_Location(dev)
                    Else
                        sName = dev.name
                        sLocation1 = dev.location
                    End If
90:                 If rtbParentIsStandAlone Then
100:                    sData3 = (sDevCode1 & " ").Substring(0, 3) & ":  " & sName
110:
                    Else
120:                    sData3 = (sDevCode1 & " ").Substring(0, 3) & ":  " & sLocation1 & " " & sName
130:
                    End If
140:                dev = Nothing
150:                If iBestLen < sData3.Length Then
160:                    iBestLen = sData3.Length
170:
                    End If
180:
                End If
190:
            Next

            ' The cap keeps header positions and name columns within 35 characters, even for long
            ' location and name pairs.
            If iBestLen > 35 Then
                iBestLen = 35
            End If
200:        LongestName = iBestLen

        Catch ex1 As Exception
220:        hsWritelog("dalraTo", "LongestName")
            ' A failure gives width 0, so the text header positions are then computed from 0.
            LongestName = 0
        End Try
    End Function
#End Region

End Module
