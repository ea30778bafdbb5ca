' Works out when each zone will next water and then stores in RTData.rtiNextScheduledZone the
' index of the zone that will start soonest. It first clears the per-area, per-day tables and
' derives each area's start of day from the don't-water window and the area start times. When the
' first area's sequence setting is 0, it orders the areas by that start; otherwise it keeps index
' order. Each area's control strategy then settles a day offset plus the module-level startDate2
' and minuteCount, asks NextTimeToday whether the zone fits that day, and books it with
' AssignNextAvailableTime. A last pass compares GlobalData.dZoneAutoTime across zones, and any
' exception is logged and swallowed, leaving the earlier next-zone value in place.
Imports Scheduler

Partial Module SprinklerASP

    '
    ' This code works up the next watering time for each zone.
    '
    Public Sub PredictNextWaterTime()

        Dim bHadFirstZoneOfArea As Boolean
        Dim bUseThisTime As Boolean
        Dim bPredictedManually As Boolean
        Dim bOverride As Boolean
        Dim dPossibleStartTime As Date
        Dim dNow As Date
        Dim dPossibleStartDay As Date
        Dim dLastDate As Date
        Dim iSlot As Short
        Dim iTSlot As Short
        Dim iArea As Short
        Dim iCounter As Short
        Dim iZone As Short
        Dim iDay As Short
        Dim iStartTime As Short
        Dim iDayCount As Short
        Dim iIrrigationDuration As Short
        Dim iNextStartDay As Short
        Dim bManualPredict As Boolean
        Dim iNextStartMinute As Short
        Dim iDaysSinceLastWater As Int32
        Dim iDayOfWeek As Short
        Dim iNowDay As Short
        Dim iTomorrow As Short
        Dim iNextScheduledZone As Short
        Dim iMinOfSunrise As Int32
        Dim iMinOfDayStart As Int32
        Dim iMinOfDayFinish As Int32
        Dim iAreaStart As Int32
        Dim dNextDayStart() As DateTime
        Dim iSortedArea() As Short
        Dim iTempNextTimeStamp() As Short
        Dim nZoneMoisture As Single
        Dim iProcessingArea As Short
        Dim dr As System.Data.DataRow
        Dim dv As DataRowView
        Dim ds As System.Data.DataSet
        Dim t As DataTable
        Dim cols As DataColumnCollection
        Dim zLastChange As DateTime
        Dim iMinDays As Int32
        Dim midnight As Date
        Dim iOffset As Int32
        ' ReDim with an upper bound of 7 gives eight entries, indices 0 to 7, so the area loops
        ' below that run to RTData.rtiAreaUbound depend on that bound being no more than 7.
        ReDim dNextDayStart(7)
        ReDim iTempNextTimeStamp(7)
        ReDim iSortedArea(7)

        ' Everything runs inside one Try, so an exception at any step stops the whole prediction;
        ' the Catch only logs it, and rtiNextScheduledZone is assigned only as the last step.
        Try
20:
            ' Clears the module-level per-area tables for slots 0 to 6, the same range as the day
            ' offsets 0 to 6 used by the scheduling loops below, so minute totals and time lists
            ' from the previous run start empty; this has to happen before any
            ' AssignNextAvailableTime or NextTimeToday call in this method.
            For iArea = 0 To RTData.rtiAreaUbound
30:
                For iSlot = 0 To 6
40:
                    iMinutesUsed(iArea, iSlot) = 0
50:
                    iMinutesUsed2(iArea, iSlot) = 0
60:
                    ' A fresh List is created for every area and slot rather than clearing the old
                    ' one, so nothing appended during an earlier run is still reachable through
                    ' TimesCollection.
                    TimesCollection(iArea, iSlot) = New List(Of Times)
70:
                Next
80:
                iTempNextTimeStamp(iArea) = 0
90:
            Next
            '
            ' Work out which zones are on or about to be watering. These must be shifted down in time order
            ' before calculating the next water time for all the zones
            '
100:
            For iZone = 0 To RTData.rtiZoneUbound
110:
                ' Every zone's auto time is seeded with the current moment; the strategy branches
                ' below overwrite it with the week-ahead default for zones that belong to the area
                ' being handled.
                GlobalData.dZoneAutoTime(iZone) = Now
120:
                If GlobalData.hs.isOn(RTData.rtsZoneDeviceCode(iZone)) Then
130:
                    If IsDate(RTData.rtdZoneDeviceLastChange(iZone)) Then
140:
                        iArea = RTData.rtiZoneArea(iZone)
150:
                        If iArea < 0 Or iArea > 7 Then
160:
                            iArea = 0
170:
                        End If
180:
                    End If
190:
                End If
200:
            Next
            '
            ' Wait for a State Change to Complete
            '
210:
            ' An empty override device code means no override device is configured, so the flag is
            ' set False without querying the device.
            If RTData.rtsOverrideDeviceCode <> "" Then
220:
                bOverride = GlobalData.hs.isOn(RTData.rtsOverrideDeviceCode)
230:
            Else
240:
                bOverride = False
250:
            End If
260:
            '
            ' Predict Next let's get the date and time now
            ' and set the date time to the day at midnight
            ' so that we can work out the minutes between then
            ' and the time of sunrise/sunset
            '
            dNow = Now()
270:
            ' Midnight at the start of today is the base for every minutes-from-midnight value
            ' below, so a minute count of 390 becomes 06:30 today.
            midnight = New DateTime(dNow.Year, dNow.Month, dNow.Day)
280:
            ' Sunrise as whole minutes after today's midnight, for example a sunrise at 06:12
            ' gives 372.
            iMinOfSunrise = DateDiff(DateInterval.Minute, midnight, RTData.rtdSunriseTime)
290:
            ' Only entry 0 of the don't-water start and end arrays is read; both are minutes after
            ' midnight, and the check below treats -1 in either as "not set".
            iMinOfDayStart = RTData.rtiDontWaterHoursStart(0)
300:
            iMinOfDayFinish = RTData.rtiDontWaterHoursEnd(0)
310:
            If iMinOfDayStart <> -1 And iMinOfDayFinish <> -1 Then
320:
                ' The window counts as crossing midnight when its start is later than its end, or
                ' when it starts at minute 0; then the earliest allowed area start is the end of
                ' the window. Example: start 1320 (22:00) and end 360 (06:00) give an offset of
                ' 360, so no area day starts before 06:00. A window such as 600 to 900 inside one
                ' day gives an offset of 0.
                If iMinOfDayStart > iMinOfDayFinish Or iMinOfDayStart = 0 Then
330:
                    iOffset = iMinOfDayFinish
340:
                Else
350:
                    iOffset = 0
360:
                End If
370:
            Else
380:
                iOffset = 0
390:
            End If
400:
            ' First per-area pass: works out two times for each area, dNextDayStart (the plain
            ' start of the area's day) and todayStartTime (the start used for today, never earlier
            ' than now).
            For iArea = 0 To RTData.rtiAreaUbound
410:
                ' iProcessingArea collapses every area to 0 when the first area's sequence setting
                ' is 0, and otherwise follows the area index.
                If RTData.rtiAreaSequence(0) = 0 Then
420:
                    iProcessingArea = 0
430:
                Else
440:
                    iProcessingArea = iArea
450:
                End If
460:
                ' The area's own first start time is used only when it is later than the offset
                ' and the strategy is numerically below rtiMEASURED or the area's start-next-time
                ' option is set; otherwise the day starts at the offset. Example: offset 360 with
                ' an area start of 300 gives 360, while an area start of 420 gives 420.
                If RTData.rtiAreaStartTime(iArea, 0) > iOffset And (RTData.rtiAreaControlStrategy(iArea) < RTData.rtiMEASURED Or RTData.rtbAreaStartNextTimeOption(iArea)) Then
470:
                    iAreaStart = RTData.rtiAreaStartTime(iArea, 0)
480:
                Else
490:
                    iAreaStart = iOffset
500:
                End If
510:
                ' dNextDayStart holds today's date plus the chosen minutes, not tomorrow's date;
                ' the later branches carry the day distance separately in iDayCount.
                dNextDayStart(iArea) = DateAdd(DateInterval.Minute, iAreaStart, midnight)
520:
                ' The area's next start time takes over for today only when it is later than the
                ' base start, is not the value 1500, and the area is not a measured area without
                ' the start-next-time option. Example: base 360 and next start 480 give a today
                ' start of 08:00.
                If RTData.rtiAreaNextStartTime(iArea) > iAreaStart And RTData.rtiAreaNextStartTime(iArea) <> 1500 And Not (RTData.rtiAreaControlStrategy(iArea) = RTData.rtiMEASURED And Not RTData.rtbAreaStartNextTimeOption(iArea)) Then
530:
                    iAreaStart = RTData.rtiAreaNextStartTime(iArea)
540:
                End If
550:
                todayStartTime(iArea) = DateAdd(DateInterval.Minute, iAreaStart, midnight)
560:
                ' Clamping to now keeps today's start from lying in the past: with a today start
                ' of 08:00 and the clock at 09:15, todayStartTime becomes 09:15.
                If todayStartTime(iArea) < Now() Then
570:
                    todayStartTime(iArea) = Now
580:
                End If
590:
            Next
600:
            ' Weekday with Sunday as the first day returns 1 to 7, so subtracting 1 gives 0 for
            ' Sunday through 6 for Saturday, the index form used with rtbAreaDayOfWeek.
            iNowDay = Weekday(dNow, FirstDayOfWeek.Sunday) - 1
610:
            ' Mod 7 wraps Saturday to Sunday: 6 + 1 = 7 gives 0.
            iTomorrow = (iNowDay + 1) Mod 7
620:
            ' When the first area's sequence setting is 0, the areas are processed in order of
            ' their start of day instead of by index, using a throwaway DataTable and DataView for
            ' the sort.
            If RTData.rtiAreaSequence(0) = 0 Then
630:
                ' sort them in next start time
640:
                ' Create the DataSet.
                ds = New DataSet("Sorter")
                t = ds.Tables.Add("Items")
                ' Get the Columns collection.
                cols = t.Columns
                ' Add the Area column.
650:
                ' Type.GetType with the full type name types the columns, so the DataView compares
                ' Start as a DateTime and Area as an integer rather than as text.
                cols.Add("Area", Type.GetType("System.Int32"))
                ' Add the Start column.
660:
                cols.Add("Start", Type.GetType("System.DateTime"))
                cols = Nothing

                ' Add the 8 rows.
670:
680:
                ' One row per area, holding its index and its dNextDayStart, for areas 0 through
                ' RTData.rtiAreaUbound.
                For iArea = 0 To RTData.rtiAreaUbound
690:
                    ' Get a new DataRow from the NewRow method.
                    dr = t.NewRow()
700:
                    dr("Area") = iArea
710:
                    dr("Start") = dNextDayStart(iArea)

                    ' Add the new DataRow object to the Rows collection.
720:
                    t.Rows.Add(dr)
730:
                Next

                Dim sort As DataView = t.DefaultView
                ' sort according to start and if the same then seq.
740:
                ' Sorting on Start and then Area makes the order deterministic when two areas
                ' start at the same time. Example: area 0 at 06:00, area 1 at 05:00 and area 2 at
                ' 05:00 sort to 1, 2, 0.
                sort.Sort = "Start,Area"
750:
                iCounter = 0
760:
                ' Walking the sorted view fills iSortedArea with area indices in that order;
                ' iCounter is the position in the order, not the area index.
                For Each dv In sort
770:
                    iSortedArea(iCounter) = dv("Area")
780:
790:
                    iCounter = iCounter + 1
800:
                Next
810:
820:
                ' Dropping the references to the table, dataset, row and view leaves them
                ' unreferenced once the sort order has been copied into iSortedArea.
                t = Nothing
                ds = Nothing
                dr = Nothing
                sort = Nothing
830:
            Else
840:
                ' Without the sort, areas are processed in plain index order, so iSortedArea maps
                ' each position to itself.
                For iArea = 0 To RTData.rtiAreaUbound
850:
                    iSortedArea(iArea) = iArea
860:
                Next
870:
            End If
880:
            ' One week from now is the default auto time given to each zone of a handled area
            ' before its scheduling calls; a zone that no branch schedules keeps this default and
            ' so sorts behind any zone given an earlier time.
            dLastDate = DateAdd(DateInterval.Day, 7, Now())
890:
            ' Second pass over the areas in iSortedArea order, so with the sort active the
            ' earliest-starting area is scheduled first and its zones reach the module-level
            ' tables before later areas.
            For iCounter = 0 To RTData.rtiAreaUbound
900:
                iArea = iSortedArea(iCounter)
910:
                If RTData.rtiAreaSequence(0) = 0 Then
920:
                    iProcessingArea = 0
930:
                Else
940:
                    iProcessingArea = iArea
950:
                End If
960:
                ' bFirstZoneOfArea is module-level and reset to True for each area; the branches
                ' below set it False once a zone of this area has been scheduled.
                bFirstZoneOfArea = True
970:
                ' iTSlot selects which column of rtiZoneDurationMonth holds this area's zone
                ' durations.
                iTSlot = RTData.rtiAreaTimeSlot(iArea)
980:
                ' Cases 0 to 4 are handled; any other strategy value falls to Case Else and none
                ' of its zones are scheduled.
                Select Case RTData.rtiAreaControlStrategy(iArea)
                    Case 0
990:
                        '
                        ' Irrigation Start Time Addition
                        '
                        For iZone = 0 To RTData.rtiZoneUbound
1000:
                            ' The zone's run length is its duration for the area's time slot,
                            ' scaled by the area's next-start factor, plus the area's inter-zone
                            ' delay and the zone's round-robin delay. Example: 10 × 1.5 + 2 + 0 =
                            ' 17.
                            iIrrigationDuration = RTData.rtiZoneDurationMonth(iTSlot, iZone) * RTData.rtnAreaNextStartDuration(iArea) + RTData.rtiAreaMasterInterZoneDelay(iArea) + RTData.rtiZoneRoundRobinDelay(iZone)
1010:
                            If RTData.rtiZoneArea(iZone) = iArea Then
1020:
                                ' The week-ahead default is set before any scheduling call for the
                                ' zone, so a zone for which no call is made still carries it.
                                GlobalData.dZoneAutoTime(iZone) = dLastDate
1030:
                                ' A zone that is already on is scheduled from the moment it
                                ' switched on: startDate2 is the device's last change and
                                ' minuteCount is that moment as minutes after midnight, for
                                ' example 07:45 gives 465, booked on day offset 0.
                                If GlobalData.hs.isOn(RTData.rtsZoneDeviceCode(iZone)) Then
1040:
                                    startDate2 = GlobalData.hs.DeviceLastChange(RTData.rtsZoneDeviceCode(iZone))
1050:
                                    minuteCount = startDate2.Hour * 60 + startDate2.Minute
1060:
                                    iNextStartDay = AssignNextAvailableTime(iArea, iZone, 0, RTData.rtbZoneManualEnable(iZone))
1070:
                                Else
1080:
                                    ' A zone is scheduled when it is automatic with a positive run
                                    ' length, or manual with a positive manual duration in minutes
                                    ' plus seconds; a zone that fails both keeps the week-ahead
                                    ' default.
                                    If (iIrrigationDuration > 0 And Not RTData.rtbZoneManualEnable(iZone)) Or (RTData.rtiZoneManualDuration(iZone) + RTData.rtiZoneManualDurationSeconds(iZone) > 0 And RTData.rtbZoneManualEnable(iZone)) Then
1090:
                                        bManualPredict = False
1100:
                                        bUseThisTime = True
1110:
                                        iDayCount = 0
1120:
                                        ' Manual zones are predicted from now with minuteCount 0,
                                        ' and bManualPredict makes the day loop below accept every
                                        ' weekday instead of only the area's watering days.
                                        If RTData.rtbZoneManualEnable(iZone) Then
1130:
                                            bManualPredict = True
1140:
                                            startDate2 = Now()
1150:
                                            minuteCount = 0
1160:
                                            iNextStartMinute = Now.Hour * 60 + Now.Minute
1170:
                                        Else
1180:
                                            ' An auto-disabled zone is skipped entirely:
                                            ' bUseThisTime goes False, so neither the day loop nor
                                            ' the day-6 fallback runs for it.
                                            If Not RTData.rtbZoneAutoDisable(iZone) Then
1190:
                                                ' With processing the external conditions removed as a variable, no longer
                                                ' need the if condition
                                                iNextStartMinute = GetNextStartMinuteForZone(iZone)
1200:
                                                ' A next start inside today (below 1440 minutes) on
                                                ' a day the area may water keeps iDayCount at 0 so
                                                ' today is tried first; otherwise the search starts
                                                ' tomorrow from dNextDayStart.
                                                If iNextStartMinute < 24 * 60 And RTData.rtbAreaDayOfWeek(iArea, iNowDay) Then
                                                    ' check to see if the time that it was supposed to water is past
1210:
                                                    minuteCount = 0
1220:
                                                    If RTData.rtiAreaSequence(iArea) = 0 Then
1230:
                                                        ' With area sequence 0, the test for whether this
                                                        ' area's run has already begun checks that the zone
                                                        ' watered today and that the device named by
                                                        ' rtsHouseCode with 53 appended is on.
                                                        bHadFirstZoneOfArea = RTData.rtbZoneWateredToday(iZone) And (GlobalData.hs.isOn(RTData.rtsHouseCode & 53))
1240:
                                                    Else
1250:
                                                        ' Because + binds tighter than &, 45 + iArea is
                                                        ' summed before being appended to the house code, so
                                                        ' area 2 checks the house code followed by 47.
                                                        bHadFirstZoneOfArea = RTData.rtbZoneWateredToday(iZone) And (GlobalData.hs.isOn(RTData.rtsHouseCode & 45 + iArea))
1260:
                                                    End If ' first zone and area
1270:
                                                    ' Once the area's run has begun, the zone starts at
                                                    ' its own next-start minute after midnight;
                                                    ' otherwise it starts at the area's start for today.
                                                    If bHadFirstZoneOfArea Then
1280:
                                                        startDate2 = DateAdd(DateInterval.Minute, iNextStartMinute, midnight)
1290:
                                                    Else
1300:
                                                        startDate2 = todayStartTime(iArea)
1310:
                                                    End If ' first zone of area
1320:
                                                Else
1330:
                                                    ' iDayCount 1 makes the day loop begin with
                                                    ' tomorrow, starting from dNextDayStart.
                                                    iDayCount = 1
1340:
                                                    minuteCount = 0
1350:
                                                    startDate2 = dNextDayStart(iArea)
1360:
                                                End If ' Next start for area today
1370:
                                                If RTData.oRealTimeClass.OtherConsideration(iZone, iArea) = 2 Then
1380:
                                                    ' When OtherConsideration returns 2, the first day
                                                    ' tried becomes the minimum days between waterings
                                                    ' minus the days since the zone last changed.
                                                    ' Example: a minimum of 3 with a last change 1 day
                                                    ' ago gives 2, so the search begins two days out
                                                    ' regardless of the value chosen above.
                                                    iDayCount = Val(RTData.rtsAreaMinDays(iArea)) - DaysBetween(RTData.rtdZoneDeviceLastChange(iZone), Now)
1390:
                                                End If
1400:
                                            Else
1410:
                                                bUseThisTime = False
1420:
                                            End If ' auto disable
1430:
                                        End If ' manual scheduled enabled
1440:
                                        If bUseThisTime Then
1450:
                                            bPredictedManually = False
1460:
                                            ' Tries each day offset from iDayCount up to 6 and
                                            ' stops at the first that fits. Example: today
                                            ' Wednesday (3), area days Monday and Thursday,
                                            ' iDayCount 0: offset 0 maps to Wednesday and is
                                            ' skipped, offset 1 maps to (1 + 3) Mod 7 = 4,
                                            ' Thursday, and NextTimeToday is asked.
                                            Do While iDayCount < 7
1470:
                                                If RTData.rtbAreaDayOfWeek(iArea, (iDayCount + iNowDay) Mod 7) Or bManualPredict Then
1480:
                                                    ' NextTimeToday returns -1 when the zone cannot be
                                                    ' fitted on that day; any other value is taken as
                                                    ' the start minute and becomes minuteCount before
                                                    ' the booking call.
                                                    iStartTime = NextTimeToday(iArea, iZone, iDayCount, bManualPredict)
1490:
                                                    If iStartTime <> -1 Then
1500:
                                                        minuteCount = iStartTime
1510:
                                                        iNextStartDay = AssignNextAvailableTime(iArea, iZone, iDayCount, bManualPredict)
1520:
                                                        ' The flag marks that some day in the loop produced
                                                        ' a booking, for manual and automatic zones alike,
                                                        ' and it controls whether the day-6 fallback runs.
                                                        bPredictedManually = True
1530:
                                                        Exit Do
                                                    Else
1550:
                                                    End If
                                                End If
1560:
                                                ' After a day without a fit, later days start from
                                                ' the beginning of the day: midnight for manual
                                                ' zones and the area's day start for automatic ones.
                                                iDayCount = iDayCount + 1
1570:
                                                If bManualPredict Then
1580:
                                                    startDate2 = midnight
1590:
                                                Else
1600:
                                                    startDate2 = dNextDayStart(iArea)
1610:
                                                End If
1620:
                                            Loop
1630:
                                            ' If no day up to offset 6 fitted, the zone is still
                                            ' booked on day 6 with minuteCount 0, so every zone
                                            ' that reaches this point gets an
                                            ' AssignNextAvailableTime call.
                                            If Not bPredictedManually Then
1640:
                                                minuteCount = 0
1650:
                                                iNextStartDay = AssignNextAvailableTime(iArea, iZone, 6, bManualPredict)
1660:
                                            End If ' predicted manual
1670:
                                            bFirstZoneOfArea = False
1680:
                                        End If ' use this time
1690:
                                    End If ' irrigation duration
1700:
                                End If ' On
1710:
                            End If
1720:
                        Next iZone
1730:
                    Case 1
                        '
                        ' Odd and Even
                        '
1740:
                        ' Today counts as a watering day when the day of the month matches the
                        ' area's parity: the 14th matches an even-day area and the 15th matches an
                        ' odd-day area.
                        If (dNow.Day Mod 2 = 0 And RTData.rtbAreaEvenDays(iArea)) Or (dNow.Day Mod 2 = 1 And Not RTData.rtbAreaEvenDays(iArea)) Then
1750:
                            For iZone = 0 To RTData.rtiZoneUbound
1760:
                                ' Same run length as the first strategy: time-slot duration times
                                ' the next-start factor plus the two delays.
                                iIrrigationDuration = RTData.rtiZoneDurationMonth(iTSlot, iZone) * RTData.rtnAreaNextStartDuration(iArea) + RTData.rtiAreaMasterInterZoneDelay(iArea) + RTData.rtiZoneRoundRobinDelay(iZone)
1770:
                                If RTData.rtiZoneArea(iZone) = iArea Then
1780:
                                    GlobalData.dZoneAutoTime(iZone) = dLastDate
1790:
                                    ' A running zone is booked on day 0 from the moment it
                                    ' switched on, as in the first strategy.
                                    If GlobalData.hs.isOn(RTData.rtsZoneDeviceCode(iZone)) Then
1800:
                                        startDate2 = GlobalData.hs.DeviceLastChange(RTData.rtsZoneDeviceCode(iZone))
1810:
                                        minuteCount = startDate2.Hour * 60 + startDate2.Minute
1820:
                                        iNextStartDay = AssignNextAvailableTime(iArea, iZone, 0, RTData.rtbZoneManualEnable(iZone))
1830:
                                    Else
1840:
                                        If (iIrrigationDuration > 0 And Not RTData.rtbZoneManualEnable(iZone)) Or (RTData.rtiZoneManualDuration(iZone) + RTData.rtiZoneManualDurationSeconds(iZone) > 0 And RTData.rtbZoneManualEnable(iZone)) Then
1850:
                                            If RTData.rtbZoneManualEnable(iZone) Then
1860:
                                                ' Manual zones under this strategy are handed to
                                                ' SetManualPrediction with today's midnight instead
                                                ' of the day loop.
                                                iNextStartDay = SetManualPrediction(iArea, iZone, midnight)
1870:
                                                bFirstZoneOfArea = False
1880:
                                            Else
1890:
                                                If Not RTData.rtbZoneAutoDisable(iZone) Then
1900:
                                                    iNextStartMinute = GetNextStartMinuteForZone(iZone)
1910:
                                                    ' A next start at or beyond 1440 minutes is not
                                                    ' today, so the search jumps to day offset 2, the
                                                    ' next day with the same parity within a month,
                                                    ' starting from dNextDayStart.
                                                    If iNextStartMinute >= 24 * 60 Then
1920:
                                                        startDate2 = dNextDayStart(iArea)
1930:
                                                        iDayCount = 2
1940:
                                                        minuteCount = 0
1950:
                                                    Else
1960:
                                                        ' The same check as in the first strategy decides
                                                        ' whether the zone's own start minute or the area's
                                                        ' start for today applies.
                                                        If RTData.rtiAreaSequence(iArea) = 0 Then
1970:
                                                            bHadFirstZoneOfArea = RTData.rtbZoneWateredToday(iZone) And (GlobalData.hs.isOn(RTData.rtsHouseCode & 53))
1980:
                                                        Else
1990:
                                                            bHadFirstZoneOfArea = RTData.rtbZoneWateredToday(iZone) And (GlobalData.hs.isOn(RTData.rtsHouseCode & 45 + iArea))
2000:
                                                        End If
2010:
                                                        If bHadFirstZoneOfArea Then
2020:
                                                            startDate2 = DateAdd(DateInterval.Minute, iNextStartMinute, midnight)
2030:
                                                        Else
2040:
                                                            startDate2 = todayStartTime(iArea)
2050:
                                                        End If
2060:
                                                        minuteCount = 0
2070:
                                                        iDayCount = 0
2080:
                                                    End If
2090:
                                                    ' With the minimum-days rule active, the first day
                                                    ' tried is pushed out to the minimum wait and then
                                                    ' rounded up to an even offset, so the step-2 loop
                                                    ' stays on matching-parity days. Example: a minimum
                                                    ' of 3 with 0 days since the last change gives 3,
                                                    ' raised to 4.
                                                    If RTData.oRealTimeClass.OtherConsideration(iZone, iArea) = 2 Then
                                                        iDaysSinceLastWater = DaysBetween(RTData.rtdZoneDeviceLastChange(iZone), Now)
2100:
                                                        If iDayCount < Val(RTData.rtsAreaMinDays(iArea)) - iDaysSinceLastWater Then
2110:
                                                            iDayCount = Val(RTData.rtsAreaMinDays(iArea)) - iDaysSinceLastWater
2120:
                                                            If iDayCount Mod 2 = 1 Then
2130:
                                                                iDayCount = iDayCount + 1
2140:
                                                            End If
2150:
                                                        End If
2160:
                                                    End If
2170:
                                                    iDayOfWeek = DateAdd(DateInterval.Minute, minuteCount, startDate2).Day Mod 2
2180:
                                                    ' Only every second day offset is tried, beginning
                                                    ' with iDayCount, so offsets 0, 2, 4 and 6 are tried
                                                    ' when starting from today.
                                                    For iDay = iDayCount To 6 Step 2
2190:
                                                        iStartTime = NextTimeToday(iArea, iZone, iDay, False)
2200:
                                                        If iStartTime <> -1 Then
2210:
                                                            minuteCount = iStartTime
2220:
                                                            iNextStartDay = AssignNextAvailableTime(iArea, iZone, iDay, False)
2230:
                                                            bFirstZoneOfArea = False
2240:
                                                            Exit For
                                                        Else
2260:
                                                        End If
                                                        ' Each later attempt starts from the area's day
                                                        ' start, not from the zone's own start minute used
                                                        ' on the first day.
                                                        startDate2 = dNextDayStart(iArea)
2270:
                                                    Next iDay
2280:
                                                End If ' Auto Disable
2290:
                                            End If ' manual scheduled enabled
2300:
                                        End If ' irrigation duration
2310:
                                    End If ' On
2320:
                                End If
2330:
                            Next iZone
2340:
                        Else
2350:
                            ' Today has the wrong parity, so tomorrow (offset 1) is the first
                            ' candidate for every zone in this branch.
                            For iZone = 0 To RTData.rtiZoneUbound
2360:
                                minuteCount = 0
2370:
                                startDate2 = dNextDayStart(iArea)
2380:
                                iDayOfWeek = DateAdd(DateInterval.Minute, minuteCount, startDate2).Day Mod 2
2390:
                                iDayCount = 1
2400:
                                ' The minimum-days wait is computed for each zone index before the
                                ' area membership test, and is rounded up to an odd offset to land
                                ' on a matching-parity day. Example: a minimum of 4 with 2 days
                                ' since the last change gives 2, raised to 3.
                                If RTData.oRealTimeClass.OtherConsideration(iZone, iArea) = 2 Then
2410:
                                    iDayCount = Val(RTData.rtsAreaMinDays(iArea)) - DaysBetween(RTData.rtdZoneDeviceLastChange(iZone), Now)
2420:
                                    If iDayCount Mod 2 = 0 Then
2430:
                                        iDayCount = iDayCount + 1
2440:
                                    End If
2450:
                                End If
2460:
                                ' This branch has no check for a zone that is already on; every
                                ' eligible zone goes straight to the manual or odd-offset day
                                ' search.
                                iIrrigationDuration = RTData.rtiZoneDurationMonth(iTSlot, iZone) * RTData.rtnAreaNextStartDuration(iArea) + RTData.rtiAreaMasterInterZoneDelay(iArea) + RTData.rtiZoneRoundRobinDelay(iZone)
2470:
                                If RTData.rtiZoneArea(iZone) = iArea Then
2480:
                                    GlobalData.dZoneAutoTime(iZone) = dLastDate
2490:
                                    If (iIrrigationDuration > 0 And Not RTData.rtbZoneManualEnable(iZone)) Or (RTData.rtiZoneManualDuration(iZone) + RTData.rtiZoneManualDurationSeconds(iZone) > 0 And RTData.rtbZoneManualEnable(iZone)) Then
2500:
                                        If RTData.rtbZoneManualEnable(iZone) Then
2510:
                                            iNextStartDay = SetManualPrediction(iArea, iZone, midnight)
2520:
                                            bFirstZoneOfArea = False
2530:
                                        Else
2540:
                                            If Not RTData.rtbZoneAutoDisable(iZone) Then
2550:
                                                ' Steps through odd offsets from iDayCount, so with
                                                ' 1 it tries 1, 3 and 5.
                                                For iDay = iDayCount To 6 Step 2
2560:
                                                    iStartTime = NextTimeToday(iArea, iZone, iDay, False)
2570:
                                                    If iStartTime <> -1 Then
2580:
                                                        minuteCount = iStartTime
2590:
                                                        iNextStartDay = AssignNextAvailableTime(iArea, iZone, iDay, False)
2600:
                                                        bFirstZoneOfArea = False
2610:
                                                        Exit For
                                                    End If
2630:
                                                Next iDay
2640:
                                            End If ' Auto Disable
2650:
                                        End If ' manual scheduled enabled
2660:
                                    End If ' irrigation duration
2670:
                                End If
2680:
                            Next iZone
2690:
                        End If ' (dNow.Day Mod 2 = 0 And rtbAreaEvenDays(iArea)) Or (dNow.Day Mod 2 = 1 And Not rtbAreaEvenDays(iArea))
2700:
                    Case 2
                        '
                        ' Day Selection
                        '
2710:
                        ' An interval days count of 0 marks the area as due today, so the search
                        ' can begin at offset 0; any other count is used directly as the first
                        ' offset in the Else branch.
                        If RTData.rtiAreaIntervalDaysCount(iArea) = 0 Then
2720:
                            For iZone = 0 To RTData.rtiZoneUbound
2730:
                                If RTData.rtiZoneArea(iZone) = iArea Then
2740:
                                    ' The same run-length formula as the other strategies,
                                    ' evaluated here only for zones of this area.
                                    iIrrigationDuration = RTData.rtiZoneDurationMonth(iTSlot, iZone) * RTData.rtnAreaNextStartDuration(iArea) + RTData.rtiAreaMasterInterZoneDelay(iArea) + RTData.rtiZoneRoundRobinDelay(iZone)
2750:
                                    GlobalData.dZoneAutoTime(iZone) = dLastDate
2760:
                                    If GlobalData.hs.isOn(RTData.rtsZoneDeviceCode(iZone)) Then
2770:
                                        ' A running zone is booked on day 0 from the moment it
                                        ' switched on, as in the other strategies.
                                        startDate2 = GlobalData.hs.DeviceLastChange(RTData.rtsZoneDeviceCode(iZone))
2780:
                                        minuteCount = startDate2.Hour * 60 + startDate2.Minute
2790:
                                        iNextStartDay = AssignNextAvailableTime(iArea, iZone, 0, RTData.rtbZoneManualEnable(iZone))
2800:
                                    Else
2810:
                                        If (iIrrigationDuration > 0 And Not RTData.rtbZoneManualEnable(iZone)) Or (RTData.rtiZoneManualDuration(iZone) + RTData.rtiZoneManualDurationSeconds(iZone) > 0 And RTData.rtbZoneManualEnable(iZone)) Then
2820:
                                            If RTData.rtbZoneManualEnable(iZone) Then
2830:
                                                iNextStartDay = SetManualPrediction(iArea, iZone, midnight)
2840:
                                                bFirstZoneOfArea = False
2850:
                                            Else
2860:
                                                If Not RTData.rtbZoneAutoDisable(iZone) Then
2870:
                                                    If RTData.oRealTimeClass.OtherConsideration(iZone, iArea) = 2 Then
2880:
                                                        ' With the minimum-days rule, the first day is the
                                                        ' minimum minus the days since the last change; a
                                                        ' result of exactly 0 starts from today's start, and
                                                        ' any other result starts from the area's day start.
                                                        iDayCount = Val(RTData.rtsAreaMinDays(iArea)) - DaysBetween(RTData.rtdZoneDeviceLastChange(iZone), Now)
                                                        If iDayCount = 0 Then
                                                            startDate2 = todayStartTime(iArea)
                                                        Else
                                                            startDate2 = dNextDayStart(iArea)
                                                        End If
2890:
                                                        minuteCount = 0
2900:
                                                    Else
2910:
                                                        iNextStartMinute = GetNextStartMinuteForZone(iZone)
2920:
                                                        ' A next start at or beyond 1440 minutes skips today
                                                        ' and starts one full interval ahead; with an
                                                        ' interval of 3 the first day tried is offset 3.
                                                        If iNextStartMinute >= 24 * 60 Then
2930:
                                                            iDayCount = RTData.rtiAreaIntervalDays(iArea)
2940:
                                                            startDate2 = dNextDayStart(iArea)
2950:
                                                            minuteCount = 0
2960:
                                                        Else
2970:
                                                            ' AreaActiveOrPending decides whether the zone
                                                            ' starts at its own next-start minute or at the
                                                            ' area's start for today.
                                                            bHadFirstZoneOfArea = AreaActiveOrPending(iArea, iZone)
2980:
                                                            If bHadFirstZoneOfArea Then
2990:
                                                                startDate2 = DateAdd(DateInterval.Minute, iNextStartMinute, midnight)
3000:
                                                            Else
3010:
                                                                startDate2 = todayStartTime(iArea)
3020:
                                                            End If
3030:
                                                            minuteCount = 0
3040:
                                                            iDayCount = 0
3050:
                                                        End If
3060:
                                                    End If
3070:
                                                    ' Steps through day offsets by the area's interval.
                                                    ' Example: interval 3 from offset 0 tries 0, 3 and
                                                    ' 6; from offset 3 it tries 3 and 6.
                                                    For iDay = iDayCount To 6 Step RTData.rtiAreaIntervalDays(iArea)
3080:
                                                        iStartTime = NextTimeToday(iArea, iZone, iDay, False)
3090:
                                                        If iStartTime <> -1 Then
3100:
                                                            minuteCount = iStartTime
3110:
                                                            iNextStartDay = AssignNextAvailableTime(iArea, iZone, iDay, False)
3120:
                                                            bFirstZoneOfArea = False
3130:
                                                            Exit For
                                                        End If
3150:
                                                        ' Later attempts start from the area's day start
                                                        ' rather than today's start.
                                                        startDate2 = dNextDayStart(iArea)
3160:
                                                    Next iDay
3170:
                                                End If ' Auto disable
3180:
                                            End If ' manual scheduled enabled
3190:
                                        End If ' irrigation duration
3200:
                                    End If ' On
3210:
                                End If
3220:
                            Next iZone
3230:
                        Else
3240:
                            For iZone = 0 To RTData.rtiZoneUbound
3250:
                                If RTData.rtiZoneArea(iZone) = iArea Then
3260:
                                    iIrrigationDuration = RTData.rtiZoneDurationMonth(iTSlot, iZone) * RTData.rtnAreaNextStartDuration(iArea) + RTData.rtiAreaMasterInterZoneDelay(iArea) + RTData.rtiZoneRoundRobinDelay(iZone)
3270:
                                    GlobalData.dZoneAutoTime(iZone) = dLastDate
3280:
                                    If (iIrrigationDuration > 0 And Not RTData.rtbZoneManualEnable(iZone)) Or (RTData.rtiZoneManualDuration(iZone) + RTData.rtiZoneManualDurationSeconds(iZone) > 0 And RTData.rtbZoneManualEnable(iZone)) Then
3290:
                                        ' The remaining interval count becomes the first offset.
                                        ' Example: a count of 2 with an interval of 3 tries
                                        ' offsets 2 and 5.
                                        iDayCount = RTData.rtiAreaIntervalDaysCount(iArea)
3300:
                                        If RTData.rtbZoneManualEnable(iZone) Then
3310:
                                            iNextStartDay = SetManualPrediction(iArea, iZone, midnight)
3320:
                                            bFirstZoneOfArea = False
3330:
                                        Else
3340:
                                            ' Automatic zones start each attempt from the area's
                                            ' day start with minuteCount 0; this branch has no
                                            ' check for a zone that is already on.
                                            If Not RTData.rtbZoneAutoDisable(iZone) Then
3350:
                                                startDate2 = dNextDayStart(iArea)
3360:
                                                minuteCount = 0
3370:
                                                For iDay = iDayCount To 6 Step RTData.rtiAreaIntervalDays(iArea)
3380:
                                                    iStartTime = NextTimeToday(iArea, iZone, iDay, False)
3390:
                                                    If iStartTime <> -1 Then
3400:
                                                        minuteCount = iStartTime
3410:
                                                        iNextStartDay = AssignNextAvailableTime(iArea, iZone, iDay, False)
3420:
                                                        bFirstZoneOfArea = False
3430:
                                                        Exit For
                                                    End If
3450:
                                                Next iDay
3460:
                                            End If ' Auto disable
3470:
                                        End If ' manual scheduled enabled
3480:
                                    End If ' irrigation duration
3490:
                                End If
3500:
                            Next iZone
3510:
                        End If ' RTAreaIntervalDaysCount(iArea) = 0
3520:
                    Case 3
                        '
                        ' Soil Moisture
                        '
3530:
                        ' Soil moisture strategy: the sensor reading decides how many minutes to
                        ' wait, that wait is turned into a day offset, and the day loop then books
                        ' the zone.
                        For iZone = 0 To RTData.rtiZoneUbound
3540:
                            If RTData.rtiZoneArea(iZone) = iArea Then
3550:
                                iIrrigationDuration = RTData.rtiZoneDurationMonth(iTSlot, iZone) * RTData.rtnAreaNextStartDuration(iArea) + RTData.rtiAreaMasterInterZoneDelay(iArea) + RTData.rtiZoneRoundRobinDelay(iZone)
3560:
                                GlobalData.dZoneAutoTime(iZone) = dLastDate
3570:
                                ' A running zone is booked on day 0 from the moment it switched
                                ' on, as in the other strategies.
                                If GlobalData.hs.isOn(RTData.rtsZoneDeviceCode(iZone)) Then
3580:
                                    startDate2 = GlobalData.hs.DeviceLastChange(RTData.rtsZoneDeviceCode(iZone))
3590:
                                    minuteCount = startDate2.Hour * 60 + startDate2.Minute
3600:
                                    iNextStartDay = AssignNextAvailableTime(iArea, iZone, 0, RTData.rtbZoneManualEnable(iZone))
3610:
                                Else
3620:
                                    If (iIrrigationDuration > 0 And Not RTData.rtbZoneManualEnable(iZone)) Or (RTData.rtiZoneManualDuration(iZone) + RTData.rtiZoneManualDurationSeconds(iZone) > 0 And RTData.rtbZoneManualEnable(iZone)) Then
3630:
                                        If RTData.rtbZoneManualEnable(iZone) Then
3640:
                                            iNextStartDay = SetManualPrediction(iArea, iZone, midnight)
3650:
                                            bFirstZoneOfArea = False
3660:
                                        Else
3670:
                                            If Not RTData.rtbZoneAutoDisable(iZone) Then
3680:
                                                If GlobalData.hs.isOn(RTData.rtsZoneDeviceCode(iZone)) Then
3690:
                                                    zLastChange = RTData.rtdPreviousTurnOnTime
3700:
                                                Else
3710:
                                                    zLastChange = RTData.rtdZoneDeviceLastChange(iZone)
3720:
                                                End If
3730:
                                                iDayCount = 0
3740:
                                                ' bAreaDrynessSensor True - Current Reading should be HIGHER than Threshold
                                                ' bAreaDrynessSensor False - Current Reading should be LOWER than Threshold
3750:
                                                If Not RTData.rtbAreaDrynessSensor(iArea) Then
3760:
                                                    ' The reading above the threshold is expressed as a
                                                    ' fraction of the sensor's 0% to 100% span. Example:
                                                    ' 0% at 200, 100% at 800, threshold 400 and a
                                                    ' reading of 550 give 150 / 600 = 0.25.
                                                    nZoneMoisture = ((Val(RTData.rtoAreaSoilSensor(iArea).Current) - RTData.rtnAreaMeasuredThreshold(iArea)) / (RTData.rtnAreaMeasured100Percent(iArea) - RTData.rtnAreaMeasured0Percent(iArea)))
3770:
                                                Else
3780:
                                                    ' For a dryness sensor the subtraction is reversed,
                                                    ' so a wetter reading still gives a positive
                                                    ' fraction. Example: 0% at 800, 100% at 200,
                                                    ' threshold 500 and a reading of 350 give 150 / 600
                                                    ' = 0.25.
                                                    nZoneMoisture = ((RTData.rtnAreaMeasuredThreshold(iArea) - Val(RTData.rtoAreaSoilSensor(iArea).Current)) / (RTData.rtnAreaMeasured0Percent(iArea) - RTData.rtnAreaMeasured100Percent(iArea)))
3790:
                                                End If
3800:
                                                ' A negative fraction means the reading is already
                                                ' past the threshold, so there is no wait; otherwise
                                                ' the fraction times the zone's moisture rate gives
                                                ' the minutes to wait, for example 0.25 × 480 = 120.
                                                If nZoneMoisture < 0 Then
3810:
                                                    minuteCount = 0
3820:
                                                Else
3830:
                                                    minuteCount = nZoneMoisture * GlobalData.nZoneMoistureRate(iZone)
3840:
                                                End If
3850:
                                                ' The area's start for today is the earliest the
                                                ' zone may start, whatever the sensor says.
                                                startDate2 = todayStartTime(iArea)
3860:
                                                ' OtherConsideration result 2 applies the
                                                ' minimum-days wait, 1 starts from now with no wait,
                                                ' and any other value keeps the sensor-based wait.
                                                Dim iWaterDays As Int16 = RTData.oRealTimeClass.OtherConsideration(iZone, iArea)
3870:
                                                If iWaterDays = 2 Then
3880:
                                                    ' The minimum wait in minutes is the minimum days
                                                    ' times 1440 less the minutes since the last change,
                                                    ' and the larger of that and the sensor wait is
                                                    ' kept. Example: a minimum of 2 days with 1800
                                                    ' minutes elapsed gives 2880 - 1800 = 1080.
                                                    iMinDays = Val(RTData.rtsAreaMinDays(iArea)) * 1440 - DateDiff(DateInterval.Minute, RTData.rtdZoneDeviceLastChange(iZone), Now)
3890:
                                                    If iMinDays > minuteCount Then
3900:
                                                        minuteCount = iMinDays
3910:
                                                    End If
3920:
                                                ElseIf iWaterDays = 1 Then
3930:
                                                    startDate2 = Now()
3940:
                                                    minuteCount = 0
3950:
                                                End If
3960:
                                                ' The start becomes whichever is later: now plus the
                                                ' wait, or the start chosen above.
                                                dPossibleStartDay = DateAdd(DateInterval.Minute, minuteCount, Now())
3970:
                                                If dPossibleStartDay > startDate2 Then
3980:
                                                    startDate2 = dPossibleStartDay
3990:
                                                End If
4000:
                                                ' The start is split into a day offset and a
                                                ' same-day time: the day count from now is clamped
                                                ' at 0, and startDate2 is moved back that many days.
                                                ' Example: at Monday 10:00 with a wait of 2000
                                                ' minutes the start is Tuesday 19:20; if DaysBetween
                                                ' gives 1, the loop begins at offset 1 with
                                                ' startDate2 on Monday at 19:20.
                                                iDayCount = DaysBetween(Now(), startDate2)

4010:
                                                If iDayCount < 0 Then
4020:
                                                    iDayCount = 0
4030:
                                                End If
4040:
                                                startDate2 = DateAdd(DateInterval.Day, -iDayCount, startDate2)
4050:
                                                minuteCount = 0
4060:
                                                ' Unlike the first strategy, this loop does not
                                                ' consult the area's weekdays; every offset from
                                                ' iDayCount to 6 is tried.
                                                For iDay = iDayCount To 6
4070:
                                                    iStartTime = NextTimeToday(iArea, iZone, iDay, False)
4080:
                                                    If iStartTime <> -1 Then
4090:
                                                        minuteCount = iStartTime
4100:
                                                        iNextStartDay = AssignNextAvailableTime(iArea, iZone, iDay, False)
4110:
                                                        bFirstZoneOfArea = False
4120:
                                                        Exit For
                                                    Else
4140:
                                                    End If
                                                    startDate2 = dNextDayStart(iArea)
4150:
                                                Next iDay
4160:
                                                ' The flag is cleared after the loop whether or not
                                                ' a day fitted.
                                                bFirstZoneOfArea = False
4170:
                                            End If ' auto disable
4180:
                                        End If ' manual scheduled enabled
4190:
                                    End If ' irrigation duration
4200:
                                End If ' On
4210:
                            End If
4220:
                        Next iZone
4230:
                    Case 4
                        '
                        ' Calculated Moisture
                        '
4240:
                        ' Calculated moisture strategy: the same wait-then-day-offset flow as the
                        ' soil moisture case, using the zone's calculated moisture level instead
                        ' of a sensor.
                        For iZone = 0 To RTData.rtiZoneUbound
4250:
                            If RTData.rtiZoneArea(iZone) = iArea Then
4260:
                                GlobalData.dZoneAutoTime(iZone) = dLastDate
4270:
                                iIrrigationDuration = RTData.rtiZoneDurationMonth(iTSlot, iZone) * RTData.rtnAreaNextStartDuration(iArea) + RTData.rtiAreaMasterInterZoneDelay(iArea) + RTData.rtiZoneRoundRobinDelay(iZone)
4280:
                                If GlobalData.hs.isOn(RTData.rtsZoneDeviceCode(iZone)) Then
4290:
                                    ' A running zone is booked on day 0 from the moment it
                                    ' switched on, as in the other strategies.
                                    startDate2 = GlobalData.hs.DeviceLastChange(RTData.rtsZoneDeviceCode(iZone))
4300:
                                    minuteCount = startDate2.Hour * 60 + startDate2.Minute
4310:
                                    iNextStartDay = AssignNextAvailableTime(iArea, iZone, 0, RTData.rtbZoneManualEnable(iZone))
4320:
                                Else
4330:
                                    If (iIrrigationDuration > 0 And Not RTData.rtbZoneManualEnable(iZone)) Or (RTData.rtiZoneManualDuration(iZone) + RTData.rtiZoneManualDurationSeconds(iZone) > 0 And RTData.rtbZoneManualEnable(iZone)) Then
4340:
                                        If RTData.rtbZoneManualEnable(iZone) Then
4350:
                                            iNextStartDay = SetManualPrediction(iArea, iZone, midnight)
4360:
                                            bFirstZoneOfArea = False
4370:
                                        Else
4380:
                                            If Not RTData.rtbZoneAutoDisable(iZone) Then
4390:
                                                If GlobalData.hs.isOn(RTData.rtsZoneDeviceCode(iZone)) Then
4400:
                                                    zLastChange = RTData.rtdPreviousTurnOnTime
4410:
                                                Else
4420:
                                                    zLastChange = RTData.rtdZoneDeviceLastChange(iZone)
4430:
                                                End If
4440:
                                                iDayCount = 0
4450:
                                                ' The wait in minutes is how far the zone's
                                                ' calculated level is above the area's level, times
                                                ' the zone's moisture rate, with negatives clamped
                                                ' to 0. Example: zone 30, area 20 and rate 12 give
                                                ' 120 minutes.
                                                minuteCount = (RTData.rtnZoneCalculatedMoistureLevel(iZone) - RTData.rtnAreaCalcMoistureLevel(iArea)) * GlobalData.nZoneMoistureRate(iZone)
4460:
                                                If minuteCount < 0 Then
4470:
                                                    minuteCount = 0
4480:
                                                End If
4490:
                                                startDate2 = todayStartTime(iArea)
4500:
                                                Dim iWaterDays As Int16 = RTData.oRealTimeClass.OtherConsideration(iZone, iArea)
4510:
                                                ' Result 2 takes the larger of the moisture wait and
                                                ' the minimum-days wait, as in the soil moisture
                                                ' case; result 1 starts from now with no wait.
                                                If iWaterDays = 2 Then
4520:
                                                    iMinDays = Val(RTData.rtsAreaMinDays(iArea)) * 1440 - DateDiff(DateInterval.Minute, RTData.rtdZoneDeviceLastChange(iZone), Now)
4530:
                                                    If iMinDays > minuteCount Then
4540:
                                                        minuteCount = iMinDays
4550:
                                                    End If
4560:
                                                ElseIf iWaterDays = 1 Then
4570:
                                                    startDate2 = Now()
4580:
                                                    minuteCount = 0
4590:
                                                Else
4600:
                                                    ' Without a minimum-days or immediate result, a zone
                                                    ' already below the area's level gets no wait; both
                                                    ' outcomes are written to the debug log when debug
                                                    ' logging is on.
                                                    If RTData.rtnZoneCalculatedMoistureLevel(iZone) < RTData.rtnAreaCalcMoistureLevel(iArea) Then
4610:
                                                        minuteCount = 0
4620:
                                                        If RTData.rtbDebugLog Then
4630:
                                                            Common.hsWritelog("dalraTo Debug", "Predict Next Time Now Zone " & iZone & " Area Level=" & RTData.rtnAreaCalcMoistureLevel(iArea) & ", Zone Level=" & RTData.rtnZoneCalculatedMoistureLevel(iZone) & ", minutes=" & minuteCount & ", rate=" & GlobalData.nZoneMoistureRate(iZone))
4640:
                                                        End If
4650:
                                                    Else
4660:
                                                        If RTData.rtbDebugLog Then
4670:
                                                            Common.hsWritelog("dalraTo Debug", "Predict Next Time Zone " & iZone & " Area Level=" & RTData.rtnAreaCalcMoistureLevel(iArea) & ", Zone Level=" & RTData.rtnZoneCalculatedMoistureLevel(iZone) & ", minutes=" & minuteCount & ", rate=" & GlobalData.nZoneMoistureRate(iZone))
4680:
                                                        End If
4690:
                                                    End If
4700:
                                                End If
4710:
                                                ' The same later-of step and day-offset split as in
                                                ' the soil moisture case.
                                                dPossibleStartDay = DateAdd(DateInterval.Minute, minuteCount, Now())
4720:
                                                If dPossibleStartDay > startDate2 Then
4730:
                                                    startDate2 = dPossibleStartDay
4740:
                                                End If
4750:
                                                iDayCount = DaysBetween(Now(), startDate2)
4760:
                                                If iDayCount < 0 Then
4770:
                                                    iDayCount = 0
4780:
                                                End If
4790:
                                                startDate2 = DateAdd(DateInterval.Day, -iDayCount, startDate2)
4800:
                                                minuteCount = 0
4810:
                                                ' Offsets from iDayCount to 6 are tried in turn, and
                                                ' the area's weekdays are not consulted.
                                                For iDay = iDayCount To 6
4820:
                                                    iStartTime = NextTimeToday(iArea, iZone, iDay, False)
4830:
                                                    If iStartTime <> -1 Then
4840:
                                                        minuteCount = iStartTime
4850:
                                                        iNextStartDay = AssignNextAvailableTime(iArea, iZone, iDay, False)
4860:
                                                        bFirstZoneOfArea = False
4870:
                                                        Exit For
                                                    Else
4890:
                                                        ' Each failed day moves the next attempt to the
                                                        ' area's day start.
                                                        startDate2 = dNextDayStart(iArea)
4900:
                                                    End If
                                                Next iDay
4910:
                                                ' Cleared after the loop whether or not a day
                                                ' fitted.
                                                bFirstZoneOfArea = False
4920:
                                            End If ' Auto disable
4930:
                                        End If ' manual scheduled enabled
4940:
                                    End If ' irrigation duration
4950:
                                End If
4960:
                            End If
4970:
                        Next iZone
4980:
                    ' Any other strategy value leaves its zones with the auto time of now seeded
                    ' at the start, because the week-ahead default is only assigned inside the
                    ' handled cases.
                    Case Else
4990:
                End Select
5000:
            Next iCounter
            '
            ' Now we need to calculate which Zone is going to be the next scheduled zone that will come on
            '
5010:
            ' The far-future literal is a starting bound that any real auto time is earlier than;
            ' if no zone qualifies, iNextScheduledZone stays -1.
            dPossibleStartTime = #1/1/2040#
5020:
            iNextScheduledZone = -1

5030:
            ' Picks the zone with the earliest auto time among zones that have an area index of 0
            ' or more and are not already on; because the comparison is strictly less, a tie goes
            ' to the lower zone index.
            For iZone = 0 To RTData.rtiZoneUbound
5040:
                If RTData.rtiZoneArea(iZone) >= 0 Then
5050:
                    If GlobalData.dZoneAutoTime(iZone) < dPossibleStartTime Then
5060:
                        If Not GlobalData.hs.isOn(RTData.rtsZoneDeviceCode(iZone)) Then
5070:
                            dPossibleStartTime = GlobalData.dZoneAutoTime(iZone)
5080:
                            iNextScheduledZone = iZone
5090:
                        End If ' not on
5100:
                    End If
5110:
                End If
5120:
            Next iZone
5130:
            ' The result is published only here, after every area has been processed, so an
            ' exception earlier leaves rtiNextScheduledZone at its previous value.
            RTData.rtiNextScheduledZone = iNextScheduledZone
        Catch ex As Exception
5150:
            ' When iZone is a valid zone index, the log entry adds that zone's duration for the
            ' slot in iTSlot and its last change time, from whichever loop was running when the
            ' exception occurred.
            If iZone >= 0 And iZone <= RTData.rtiZoneUbound Then
                Common.hsWritelogEx("dalraTo", "PredictNextWaterTime " & RTData.rtiZoneDurationMonth(iTSlot, iZone) & "," & RTData.rtdZoneDeviceLastChange(iZone), ex.Message)
            Else
                Common.hsWritelogEx("dalraTo", "PredictNextWaterTime", ex.Message)
            End If
        End Try
    End Sub

End Module
