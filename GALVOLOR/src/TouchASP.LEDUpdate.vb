' Builds the HTML page that a touch-screen status frame keeps reloading, and sends the parent page
' only what has changed since the last call. It reads the zone the client selected from the form
' field "update". It then compares live device status, sensor values, time slots, the next
' scheduled zone, pause and skip states, remaining minutes, inhibits and soil level with
' module-level values saved on the previous call. For each difference it writes a JavaScript
' statement that updates an image, element or hidden field in the parent document. Those
' statements are saved in sPriorUpdate, so each page also replays the previous call's changes
' before its own. Unless a payload is passed, the page posts its hidden form again after 15
' seconds, which starts the next call.
Imports MySql.Data.MySqlClient

Partial Module TouchASP

    ' This routine is called by the client web browser to
    ' update the status of the watering system on touch screens
    Private Function TouchLEDUpdate(ByVal oRequest As Object, Optional ByVal sPayload As String = "") As String
        ' Name written to the log when an exception is caught below.
        Const SUBNAME As String = "TouchLEDUpdate"
        Dim bRunListChanged As Boolean
        Dim bSoilChanged As Boolean
        Dim tReturnMS As String
        Dim tFileInfo() As String
        Dim tRemaining As String
        Dim tPreMenuList As String
        Dim iZoneServer As Short
        Dim iRunningZone As Short
        Dim iArea As Short
        Dim iZoneClient As Short
        Dim iZone As Short
        Dim iNextZone As Short
        Dim i As Short
        Dim iDeviceValue As Integer
        Dim iMinutesRemaining As Integer
        Dim iNewZoneStatus As Short
        Dim iSlots As Short
        Dim nDX As Integer
        Dim nSoilLevel As Single
        Dim bZoneOn As Boolean
        Dim aPayload As List(Of String)
        Dim iReturn As String
        Dim tTodayReason As String
        Dim bForceRedrawToday As Boolean
        Dim bForceRedrawLists As Boolean

        Try
            ' Name of the posted form field that carries the client's zone index; the generated
            ' update() function fills that same field before each resubmit.
            Dim refreshnow As String = "update"
            Dim sCurrentZone As String
20:
            ' The leading apostrophe opens the JavaScript string literal, which the ".gif';"
            ' suffix closes later; for example client zone 3 turning red gives
            ' images['Y3'].src='/dalraTo/Images/led-red.gif'.
            Dim sTreePath As String = "'/dalraTo/Images/led-"
30:
            ' sCurrentZone is reused three ways: first the posted zone index, then the LED colour
            ' name in the status loop, and finally the whole page text that is returned.
            sCurrentZone = hsForm(oRequest, refreshnow)
40:
            bRunListChanged = False
50:
            If IsNumeric(sCurrentZone) Then
60:
                ' The posted value is a client-side index, so it is mapped to the server zone
                ' index before use.
                iServerCurrentZone = iZoneMapFromClient(CShort(Val(sCurrentZone)))
70:
                ' When the client picks a different zone, the remembered minutes are reset to -1
                ' so the remaining-time comparison further down normally differs and the text is
                ' sent again for the new zone.
                If iServerCurrentZone <> iPriorZoneFromClient Then
80:
                    iPriorZoneFromClient = iServerCurrentZone
90:
                    iZoneMinutesRemaining = -1
100:
                End If
110:
            Else
                ' With no numeric value posted, the previous zone is kept only if it lies in
                ' 0..rtiZoneUbound; otherwise the server zone mapped to client index 0 is used.
                If iPriorZoneFromClient <= rtiZoneUbound And iPriorZoneFromClient >= 0 Then
120:
                    iServerCurrentZone = iPriorZoneFromClient
                Else
                    iServerCurrentZone = iZoneMapFromClient(0)
130:
                End If
            End If

            Using sbReturn As New FastString
                With sbReturn
                    Using sbReturn2 As New FastString
150:
                        .Add("<HTML><Head>")
160:
                        .Add("<script type=""text/javascript"">")
170:
                        .Add("function delaysubmit(){")
180:
                        .Add("if (theForm) theForm.submit();")
190:
                        .Add("}")
200:
                        .Add("  function update() {" & vbCrLf)
210:
                        ' Copies the zone the parent page is showing into the form's update field,
                        ' so the next automatic post reports it and the hsForm read above picks it
                        ' up.
                        .Add("  if(theForm && parent.document.HiddenNext && parent.document.HiddenNext.zone) theForm.update.value=parent.document.HiddenNext.zone.value;" & vbCrLf)
220:
                        ' Replays the statements produced on the previous call before this call's
                        ' new ones are added.
                        .Add(sPriorUpdate)
230:
                        ' The payload goes into the statement buffer, so it is also saved in
                        ' sPriorUpdate and replayed on the next call.
                        sbReturn2.Add(sPayload)
240:
                        ' -1 means no zone is running; the loop keeps the first zone, in client
                        ' order, whose status is 2.
                        iRunningZone = -1
250:
                        For iZoneClient = 0 To iZoneClientUbound
260:
                            iZoneServer = iZoneMapFromClient(iZoneClient)
270:
                            iArea = rtiZoneArea(iZoneServer)
280:
                            iNewZoneStatus = hs.DeviceStatus(rtsZoneDeviceCode(iZoneServer))
290:
                            If iNewZoneStatus = 2 Then
300:
                                If iRunningZone < 0 Then
310:
                                    iRunningZone = iZoneServer
320:
                                End If
330:
                            End If
340:
                            ' An LED statement is written only when a zone's status differs from
                            ' the value stored in iZoneStatus. The checks run in order: 17 gives
                            ' red, 2 gives green and makes that zone current, auto-disabled gives
                            ' yellow, and anything else gives blue.
                            If iNewZoneStatus <> iZoneStatus(iZoneServer) Then
350:
                                iZoneStatus(iZoneServer) = iNewZoneStatus
360:
                                If iNewZoneStatus = 17 Then
370:
                                    sCurrentZone = "red"
380:
                                ElseIf iNewZoneStatus = 2 Then
390:
                                    sCurrentZone = "green"
400:
                                    iServerCurrentZone = iZoneServer
410:
                                ElseIf rtbZoneAutoDisable(iZoneServer) Then
420:
                                    sCurrentZone = "yellow"
430:
                                Else
440:
                                    sCurrentZone = "blue"
450:
                                End If
460:
                                sbReturn2.Add("if (parent.document.images['Y" & iZoneClient & "'])parent.document.images['Y" & iZoneClient & "'].src=" & sTreePath & sCurrentZone & ".gif';" & vbCrLf)
470:
                                iProgramUpdateModulo = 3
480:
                                bRunListChanged = True
490:
                            End If
500:
                            ' The sensor check sits inside the zone loop, so it runs once per
                            ' client zone. After the first pass gUserSensorLast already holds each
                            ' value, so later passes write nothing unless a reading changes
                            ' partway through the loop.
                            If rtiVersion = 2 Then
510:
                                For i = 0 To 5
520:
                                    iNextZone = gUserSensorIndex(i)
530:
                                    ' Sensor indexes are 1-based and 0 marks an unused slot, which
                                    ' is why the measurement tables are read at iNextZone - 1.
                                    If iNextZone > 0 Then
540:
                                        iDeviceValue = hs.DeviceValue(rtsHouseCode & iNextZone)
550:
                                        If iDeviceValue <> gUserSensorLast(i) Then
560:
                                            gUserSensorLast(i) = iDeviceValue
570:
                                            ' The raw value is divided by 100 and rounded to the
                                            ' sensor's digit count; for example 2346 with one
                                            ' digit shows as 23.5 followed by the sensor's suffix.
                                            sbReturn2.Add("if (parent.document.getElementById('sensor" & i & "'))parent.document.getElementById('sensor" & i & "').innerHTML=""<font size='2' color='white'><b>" & Math.Round(gUserSensorLast(i) / 100, MeasurementRound(iNextZone - 1)) & MeasurementSuffix(iNextZone - 1) & "</b></font>"";" & vbCrLf)
580:
                                        End If
590:
                                    End If
600:
                                Next
610:
                            End If
620:
                        Next
630:
                        ' The sum of all area time slots is a quick change signal. A different sum
                        ' forces the "today" redraw and sends the current GetTimeSlots text to the
                        ' parent's hidden timeslot field.
                        iSlots = 0
640:
                        For iArea = 0 To rtiAreaUbound
650:
                            iSlots += rtiAreaTimeSlot(iArea)
660:
                        Next
670:
                        If iSlots <> iTimeSlotSum Then
680:
                            bForceRedrawToday = True
690:
                            iTimeSlotSum = iSlots
700:
                            sbReturn2.Add("  if(parent.document.HiddenNext && parent.document.HiddenNext.timeslot) parent.document.HiddenNext.timeslot.value='" & GetTimeSlots() & "';" & vbCrLf)
710:
                        Else
720:
                            bForceRedrawToday = False
730:
                        End If
740:
                        If iRunningZone <> iPriorZone And iRunningZone <> -1 Then
750:
                            If hs.isOn(rtsZoneDeviceCode(iServerCurrentZone)) = False Then
760:
                                iProgramUpdateModulo = 3
770:
                            End If
780:
                        End If

                        ' Update the NEXT/NOW program graphics & text
790:
                        iProgramUpdateModulo = (iProgramUpdateModulo + 1) Mod 1
800:
                        ' The next-scheduled-zone text and the per-zone start times are refreshed
                        ' only when the counter is 0.
                        If iProgramUpdateModulo = 0 Then
810:
                            ' Called before rtiNextScheduledZone is read; a negative value there
                            ' means nothing is scheduled and the NEXT text is left unchanged.
                            LimitedPrediction("LEDUpdate")
820:
                            If rtiNextScheduledZone >= 0 Then
830:
                                iArea = rtiZoneArea(rtiNextScheduledZone)
840:
                                ' Only areas 0 to 7 have a time slot lookup here; any other area
                                ' reads durations from slot 0.
                                If iArea >= 0 And iArea <= 7 Then
850:
                                    iSlots = LastValidTimeSlot(iArea)
860:
                                Else
870:
                                    iSlots = 0
880:
                                End If
890:
                                ' The NEXT text is rebuilt when the scheduled zone, its duration
                                ' for the slot, or its start time differs from the values kept
                                ' from the last rebuild, and those values are stored again below.
                                If rtiNextScheduledZone <> iNextScheduledZone _
                                    Or iNextZoneDuration <> rtiZoneDurationMonth(iSlots, rtiNextScheduledZone) _
                                    Or dZoneAutoTime(rtiNextScheduledZone) <> dNextScheduledTime Then
900:
                                    iNextZoneDuration = rtiZoneDurationMonth(iSlots, rtiNextScheduledZone)
910:
                                    iZone = rtiNextScheduledZone
920:
                                    iNextScheduledZone = rtiNextScheduledZone
930:
                                    dNextScheduledTime = dZoneAutoTime(rtiNextScheduledZone)
940:
                                    nDX = hs.DeviceExists(rtsZoneDeviceCode(iZone))
950:
                                    ' DeviceExists returns -1 for an unknown device code.
                                    ' Otherwise the name comes from the HS3 API or the device
                                    ' object's name property, and it is shown as "Unknown" if the
                                    ' device is missing.
                                    If nDX > -1 Then
                                        Dim oDev As Object = hs.GetDevice(nDX)
                                        If HS3 Then
                                            tPreMenuList = oHS.Device_Name(oDev)
                                        Else
                                            tPreMenuList = oDev.name
                                        End If
970:
                                    Else
980:
                                        tPreMenuList = "Unknown"
990:
                                    End If
1000:
                                    tPreMenuList = DisplayDC(rtsZoneDeviceCode(iZone)) & "&nbsp;" & tPreMenuList
1010:
                                    tFileInfo = FormatDate(dZoneAutoTime(iZone), iZone, False)
1020:
                                    tTodayReason = SeasonalTime(tFileInfo)        ' When the zone will be run, showing seasonal only if necessary
1030:
                                    ' The label is cut to 35 characters to fit the touch-screen
                                    ' line.
                                    sbReturn2.Add("if (parent.document.getElementById('nextzone1')) parent.document.getElementById('nextzone1').innerHTML=""&nbsp;&nbsp;&nbsp;&nbsp;" & Left(tPreMenuList, 35) & """;" & vbCrLf)
1040:
                                    sbReturn2.Add("if (parent.document.getElementById('nextzone2')) parent.document.getElementById('nextzone2').innerHTML=""&nbsp;&nbsp;&nbsp;&nbsp;" & tTodayReason & """;" & vbCrLf)
1050:
                                    bRunListChanged = True
1060:
                                End If
1070:
                            End If
1080:
                            ' dZoneNextTime holds the start time last sent for each zone, so only
                            ' zones whose automatic time changed get a new nstart value.
                            For iZoneClient = 0 To iZoneClientUbound
1090:
                                iZoneServer = iZoneMapFromClient(iZoneClient)
1100:
                                If dZoneNextTime(iZoneServer) <> dZoneAutoTime(iZoneServer) Then
1110:
                                    dZoneNextTime(iZoneServer) = dZoneAutoTime(iZoneServer)
1120:
                                    tFileInfo = FormatDate(dZoneAutoTime(iZoneServer), iZoneServer, rtbZoneManualEnable(iZoneServer))
1130:
                                    sbReturn2.Add("if(parent.document.HiddenNext && parent.document.HiddenNext.nstart" & iZoneClient & ")parent.document.HiddenNext.nstart" & iZoneClient & ".value=""&nbsp;&nbsp;&nbsp;&nbsp;" & SeasonalTime(tFileInfo) & """;" & vbCrLf)
1140:
                                    ' If the changed zone is the one being viewed, the NOW lines
                                    ' are also rewritten with its name and seasonal start time.
                                    If iZoneServer = iServerCurrentZone Then
1150:
                                        nDX = hs.DeviceExists(rtsZoneDeviceCode(iServerCurrentZone))
1160:
                                        If nDX > -1 Then
                                            Dim oDev As Object = hs.GetDevice(nDX)
                                            If HS3 Then
                                                tPreMenuList = oHS.Device_Name(oDev)
                                            Else
                                                tPreMenuList = oDev.name
                                            End If
1180:
                                        Else
1190:
                                            tPreMenuList = "Unknown"
1200:
                                        End If
1210:
                                        tPreMenuList = DisplayDC(rtsZoneDeviceCode(iServerCurrentZone)) & "&nbsp;" & tPreMenuList
1220:
                                        sbReturn2.Add("if (parent.document.getElementById('nextstart1'))parent.document.getElementById('nextstart1').innerHTML=""&nbsp;&nbsp;&nbsp;&nbsp;" & Left(tPreMenuList, 35) & """;" & vbCrLf)
1230:
                                        sbReturn2.Add("if (parent.document.getElementById('nextstart2'))parent.document.getElementById('nextstart2').innerHTML=""&nbsp;&nbsp;&nbsp;&nbsp;" & SeasonalTime(tFileInfo) & """;" & vbCrLf)
1240:
                                    End If
1250:
                                End If
1260:
                            Next
1270:
                        End If
1280:
                        ' The run list image is regenerated only when an LED changed or the NEXT
                        ' zone was rebuilt on this call, and the parent then receives the image
                        ' address returned by MakeRunlist.
                        If bRunListChanged Then
1290:
                            tReturnMS = Graphics.MakeRunlist(FormatRunList(True, oRequest))
1300:
                            sbReturn2.Add("if (parent.document.getElementById('runlistjpg')) parent.document.getElementById('runlistjpg').src=""" & tReturnMS & """;" & vbCrLf)
1310:
                        End If
1320:
                        ' bPaused keeps the last seen state of the house-code device 26. When the
                        ' live state differs, the button shows the opposite action: a formerly
                        ' paused program gets "Pause Program" and otherwise "Resume Program".
                        If bPaused <> hs.isOn(rtsHouseCode & 26) Then
1330:
                            If bPaused Then
1340:
                                sbReturn2.Add(ButtonCommand("all1", "Pause Program", MakeTouchControl("Pause Program")) & vbCrLf)
1350:
                            Else
1360:
                                sbReturn2.Add(ButtonCommand("all1", "Resume Program", MakeTouchControl("Resume Program")) & vbCrLf)
1370:
                            End If
1380:
                            bPaused = hs.isOn(rtsHouseCode & 26)
1390:
                        End If
1400:
                        ' Works the same way as the pause button, using device 92 with the Skip
                        ' Tomorrow and Allow Tomorrow labels.
                        If bSkipped <> hs.isOn(rtsHouseCode & 92) Then
1410:
                            If bSkipped Then
1420:
                                sbReturn2.Add(ButtonCommand("all0", "Skip Tomorrow", MakeTouchControl("Skip Tomorrow")) & vbCrLf)
1430:
                            Else
1440:
                                sbReturn2.Add(ButtonCommand("all0", "Allow Tomorrow", MakeTouchControl("Allow Tomorrow")) & vbCrLf)
1450:
                            End If
1460:
                            bSkipped = hs.isOn(rtsHouseCode & 92)
1470:
                        End If
1480:
                        ' Either a different zone has started running or the time slots changed.
                        ' The eventTrigger image alternates between Blank0.gif and Blank1.gif, so
                        ' its src always differs from the previous one.
                        If (iRunningZone <> iPriorZone And iRunningZone <> -1) Or bForceRedrawToday Then
1490:
1500:
                            iPriorZone = iRunningZone
1510:
                            iEventToggle = (iEventToggle + 1) Mod 2
1520:
                            sbReturn2.Add("if (parent.document.images['eventTrigger'])parent.document.images['eventTrigger'].src='/dalraTo/Buttons/Blank" & iEventToggle & ".gif';" & vbCrLf)
1530:
                            ' If this branch is taken only because of the time slots, iRunningZone
                            ' is -1, so the current zone becomes -1 and the soil and water-rate
                            ' block below is skipped.
                            iServerCurrentZone = iRunningZone
1540:
                            ' Tells the next call to skip the run/stop button update once, because
                            ' the zone has only just changed.
                            bZoneChanged = True
1550:
                        Else
1560:
                            ' bRunning holds the current zone's on-state from the previous call. A
                            ' zone that was on and is now off gets a Run Zone button, and a zone
                            ' that was off and is now on gets a Stop Zone button.
                            bZoneOn = hs.isOn(rtsZoneDeviceCode(iServerCurrentZone))
1570:
1580:
                            If Not bZoneChanged Then
1590:
                                If bZoneOn = False Then
1600:
                                    If bRunning Then
1610:
                                        sbReturn2.Add(ButtonCommand("zonerun", "Run_Zone_" & EncodeDevice(rtsZoneDeviceCode(iServerCurrentZone)), MakeTouchControl("Run Zone " & rtsZoneDeviceCode(iServerCurrentZone))) & vbCrLf)
1620:
                                    End If
1630:
                                Else
                                    If Not bRunning And Not bZoneChanged Then
1640:
                                        sbReturn2.Add(ButtonCommand("zonerun", "Stop_Zone_" & EncodeDevice(rtsZoneDeviceCode(iServerCurrentZone)), MakeTouchControl("Stop Zone " & rtsZoneDeviceCode(iServerCurrentZone))) & vbCrLf)
1650:
                                    End If
                                End If
1660:
                            End If
1670:
                            bRunning = bZoneOn
1680:
                            bZoneChanged = False
1690:
                        End If
1700:
                        If iRunningZone < 0 Then
1710:
                            iMinutesRemaining = 0
1720:
                            bSoilChanged = False
1730:
                        Else
1740:
                            ' Minutes left are counted only for the running zone; with nothing
                            ' running the value is 0.
                            iMinutesRemaining = RemainingMinutes2(rtsZoneDeviceCode(iRunningZone), "")
1750:
                        End If
1760:
                        If iServerCurrentZone >= 0 Then
1770:
                            iArea = rtiZoneArea(iServerCurrentZone)
1780:
                            If iArea >= 0 And iArea <= 7 Then
1790:
                                ' Measured areas read moisture either per zone or per area,
                                ' depending on rtbAreaMoistureByZone; all other strategies use the
                                ' calculated zone level.
                                If rtiAreaControlStrategy(iArea) = rtiMEASURED Then
                                    If rtbAreaMoistureByZone(iArea) Then
1800:
                                        nSoilLevel = rtnZoneMeasuredMoistureLevel(iServerCurrentZone)
                                    Else
1801:
                                        nSoilLevel = rtnAreaMeasuredMoistureLevel(iArea)
                                    End If
1810:
                                Else
1820:
                                    nSoilLevel = rtnZoneCalculatedMoistureLevel(iServerCurrentZone)
1830:
                                End If
1840:
                                ' Zero or negative levels are ignored, so the soil field keeps its
                                ' last positive value.
                                If nSoilLevel <> nZoneSoilLevel And nSoilLevel > 0 Then
1850:
                                    nZoneSoilLevel = nSoilLevel
1860:
                                    bSoilChanged = True
1870:
                                End If
1880:
                            Else
1890:
                                bSoilChanged = False
1900:
                            End If

                            ' With a positive water rate, bTimeWaterToggle flips on every call, so
                            ' the remaining-time text alternates between a volume reading and the
                            ' site minutes.
                            If rtnZoneWaterRate(iServerCurrentZone) > 0 Then
                                bTimeWaterToggle = Not bTimeWaterToggle
                                bForceRedrawLists = True
                            Else
                                bTimeWaterToggle = False
                            End If
                        Else
                            bTimeWaterToggle = False
1910:
                        End If
1920:
                        ' The number of active inhibits, together with the zone and site minutes,
                        ' decides whether the remaining-time text must be sent again.
                        aPayload = ActiveInhibitsCollection(-1)
1930:
                        If iAreaMinutesRemaining <> rtiAreaMinutesRemaining(8) Or iMinutesRemaining <> iZoneMinutesRemaining Or aPayload.Count <> iPriorInhibitCount Then
1940:
                            iZoneMinutesRemaining = iMinutesRemaining
1950:
                            iAreaMinutesRemaining = rtiAreaMinutesRemaining(8)
1960:
                            iPriorInhibitCount = aPayload.Count
1970:
                            ' When no zone is running or no site minutes are left, the text shows
                            ' the inhibit state: 0 gives "No Active Zones", 1 gives "1 Inhibit Now
                            ' Active", and 3 gives "3 Inhibits Now Active".
                            If iAreaMinutesRemaining = 0 Or iRunningZone < 0 Then
1980:
                                tRemaining = "&nbsp;"
1990:
                                If iPriorInhibitCount = 0 Then
2000:
                                    tTodayReason = "No Active Zones"
2010:
                                    sPriorNotification = tTodayReason
2020:
                                    tTodayReason = "<a class='p4' href='#' title='Inhibits'>" & tTodayReason & "</a>"
2030:
                                Else
2040:
                                    If iPriorInhibitCount = 1 Then
2050:
                                        tTodayReason = "1 Inhibit Now Active"
2060:
                                    Else
2070:
                                        tTodayReason = iPriorInhibitCount & " Inhibits Now Active"
2080:
                                    End If
2090:
                                    ' The inhibit list image is rebuilt only when the message text
                                    ' changes, and sInhibitList keeps the last image between
                                    ' calls.
                                    If sPriorNotification <> tTodayReason Then
2100:
                                        sInhibitList = Graphics.MakeInhibitList(aPayload)
2110:
                                        sPriorNotification = tTodayReason
2120:
                                    End If
2130:
                                    tTodayReason = "<a class='p4' href='#' title='Inhibits'>" & tTodayReason & "<img style='border:3px solid white' name='inhibitlistjpg' src='" & sInhibitList & "' class='large' title='Inhibits' /></a>"
2140:
                                End If
2150:
                            Else
2160:
                                ' Cleared so that the inhibit image is rebuilt as soon as the
                                ' system goes idle again.
                                sPriorNotification = ""
2170:
                                tRemaining = "Time&nbsp;Remaining"
                                If bTimeWaterToggle Then
                                    Dim tUnits As String
                                    If rtbMetricRain Then tUnits = "ltrs" Else tUnits = "gals"
2181:
                                    ' The volume is minutes times the zone's rate, rounded; for
                                    ' example 12 minutes at 2.5 gives 30 gals, or ltrs when
                                    ' rtbMetricRain is set.
                                    tTodayReason = "<a class='p4' href='#' title='Inhibits'>" & DisplayDC(rtsZoneDeviceCode(iRunningZone)) & ":&nbsp;" & iZoneMinutesRemaining & "&nbsp;min&nbsp;&nbsp;&nbsp;" & Math.Round(iZoneMinutesRemaining * rtnZoneWaterRate(iRunningZone)) & "&nbsp;" & tUnits & "</a>"
                                Else
2180:
                                    ' Index 8 of rtiAreaMinutesRemaining is the value labelled as
                                    ' the site total.
                                    tTodayReason = "<a class='p4' href='#' title='Inhibits'>" & DisplayDC(rtsZoneDeviceCode(iRunningZone)) & ":&nbsp;" & iZoneMinutesRemaining & "&nbsp;min&nbsp;&nbsp;&nbsp;Site:&nbsp;" & rtiAreaMinutesRemaining(8) & "&nbsp;min</a>"
                                End If
2190:
                            End If
2200:
                            sbReturn2.Add("if (parent.document.getElementById('remaining1')) parent.document.getElementById('remaining1').innerHTML=""" & tRemaining & """;" & vbCrLf)
2210:
                            sbReturn2.Add("if (parent.document.getElementById('remaining2')) parent.document.getElementById('remaining2').innerHTML=""" & tTodayReason & """;" & vbCrLf)
2220:
                        End If
2230:
                        If bSoilChanged Then
2240:
2250:
                            ' The level is sent as a whole percentage; for example 0.437 becomes
                            ' 43.
                            sbReturn2.Add("  if (parent.document.HiddenNext && parent.document.HiddenNext.soil" & iServerCurrentZone & ") parent.document.HiddenNext.soil" & iServerCurrentZone & ".value='" & Int(nSoilLevel * 100) & "';" & vbCrLf)
2260:
                        End If
2270:
                        ' Saved so that the next call can replay these statements first.
                        sPriorUpdate = sbReturn2.Value
                        sbReturn2.Dispose()
                    End Using
2290:
                    .Add(sPriorUpdate)
2300:
                    aPayload = Nothing
2310:
                    ' Automatic resubmission after 15 seconds is scheduled only for a normal poll
                    ' without a payload.
                    If sPayload = "" Then
2320:
                        .Add("setTimeout('delaysubmit()',15000);")
2330:
                    End If
2340:
                    .Add("}")
2350:
                    .Add("</script>" & vbCrLf)
2360:
                    .Add("<Body onload='update()'>")
2370:
                    ' Stand-alone or HS3 hosting posts to /touch with Page and Frame as hidden
                    ' fields; otherwise the form posts to the ASP page with them in the query
                    ' string.
                    If rtbParentIsStandAlone Or HS3 Then
2380:
2381:
                        .Add("<form name='theForm' method='post' action='/touch?frame=touchstatus'><input type='hidden' name='Page' value='touch'><input type='hidden' name='Frame' value='touchstatus'><input type='hidden' name='update' value='x'></form>")
2390:
                    Else
2400:
                        .Add("<form name='theForm' method='post' action='/dalraTo/dalraTo.asp?Page=touch&frame=touchstatus'><input type='hidden' name='update' value='x'></form>")
2410:
                    End If
2420:
                    .Add("</body></html>")
2430:
2440:
                    ' The finished page text is returned through sCurrentZone.
                    sCurrentZone = .Value
                    .Dispose()
2450:
                End With
            End Using
            iReturn = sCurrentZone

        Catch ex As Exception
2470:
            ' The log line records the zone and area indexes reached when the failure happened,
            ' and the caller receives an empty string.
            Common.hsWritelogEx("dalraTo", SUBNAME & " Current=" & iServerCurrentZone & ", ZoneServer=" & iZoneServer & ", ZoneClient=" & iZoneClient & ", Area=" & iArea, ex.Message)
            iReturn = ""
        End Try

        Return iReturn

    End Function

End Module
