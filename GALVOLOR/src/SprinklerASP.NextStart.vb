' Predicts when irrigation zones will next start, as minutes past midnight, from per-area
' start-time tables and per-day lists of booked slots. NextTimeToday does the core work: it builds
' a start for one day from the module-level startDate2, applies the restriction, inhibit and
' notify delays, then walks that day's TimesCollection entries and pushes the start past
' overbooked slots. It returns -1 when the day cannot hold the run. SetManualPrediction must set
' startDate2 and minuteCount before it tries days 0 to 6 in order, and it passes the first day
' that fits to AssignNextAvailableTime.
Imports Scheduler

Partial Module SprinklerASP

    ''' <summary>
    ''' Gives True only for a zone already watered today whose area is still busy, either because
    ''' the area switch is on or because another zone of that area is still to run; an unwatered
    ''' zone always gives False.
    ''' </summary>
    Private Function AreaActiveOrPending(ByVal iArea As Short, ByVal iZone As Short) As Boolean
        Const PROC As String = "AreaActiveOrPending"

        Dim bReply As Boolean
        Dim jZone As Short
        Try
            bReply = False

            'added 23/5/14
            If rtbZoneWateredToday(iZone) Then
                ' Sequence 0 checks the shared switch code 53, and other areas check 45 plus the
                ' area number, so area 2 checks code 47.
                If rtiAreaSequence(iArea) = 0 Then
                    'P2 compatability
                    bReply = hs.isOn(rtsHouseCode & "53")
                Else
                    bReply = hs.isOn(rtsHouseCode & (45 + iArea))
                End If

                ' Only zones after iZone in zone order are scanned, and a single unwatered zone of
                ' the same area is enough to report pending.
                If Not bReply Then
                    'there may be another zone that has an outstanding cycles today
                    'zone(s) can be later in the zone order but watered earlier
                    For jZone = iZone + 1 To rtiZoneUbound
                        If rtiZoneArea(jZone) = iArea Then
                            'same area
                            If Not rtbZoneWateredToday(jZone) Then
                                bReply = True
                                Exit For
                            End If
                        End If
                    Next jZone
                End If
            End If

            AreaActiveOrPending = bReply

        Catch ex As Exception
            hsWritelog("dalraTo", "AreaActiveOrPending " & iArea & "," & iZone)
            ' Any exception is logged and reported as False, so the area is treated as idle.
            Return False
        End Try
    End Function


    Private Function SetManualPrediction(ByVal iArea As Short, ByVal iZone As Short, ByVal startDate As Date) As Short
        Const PROC As String = "SetManualPrediction"

        Dim bTimeFound As Boolean
        Dim jDay As Short
        Dim iReply As Short
        Dim iNextTimeToday As Short

        Try

            ' A running zone is predicted from its last device change so that minutes already run
            ' are counted; otherwise the prediction starts from now.
            If hs.isOn(rtsZoneDeviceCode(iZone)) Then
                'we are starting from when it started OK
                startDate2 = hs.DeviceLastChange(rtsZoneDeviceCode(iZone))
            Else
                startDate2 = Now()
            End If
            minuteCount = 0

            bTimeFound = False
            ' Days are tried in order, and Exit For keeps the earliest day that fits; minuteCount
            ' carries that day's minute into the assignment call.
            For jDay = 0 To 6
                iNextTimeToday = NextTimeToday(iArea, iZone, jDay, True)
                If iNextTimeToday <> -1 Then
                    minuteCount = iNextTimeToday
                    iReply = AssignNextAvailableTime(iArea, iZone, jDay, True)
                    bTimeFound = True
                    Exit For
                Else
                    ' After a day fails, the next days are measured from the startDate argument
                    ' instead of the running device time.
                    startDate2 = startDate
                End If
            Next jDay

            ' If no day fits, day 6 is assigned with minuteCount reset to 0.
            If Not bTimeFound Then
                'try today again now as master schedule may be off
                minuteCount = 0
                iReply = AssignNextAvailableTime(iArea, iZone, 6, True)
            End If

            SetManualPrediction = iReply

        Catch ex As Exception
            hsWritelogEx("dalraTo", PROC & iArea & "," & iZone, ex.Message())
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' The fallback choice depends on the watered flag, but the loop below replaces it with the
    ''' first table start later than now. For example, with slots 360 and 1200 at 07:30 (450) the
    ''' result is 1200.
    ''' </summary>
    Private Function GetNextStartMinuteForZone(ByVal iZone As Short) As Short
        Const PROC As String = "GetNextStartMinuteForZone"

        Dim iReply As Short
        Dim iArea As Short
        Dim iTest As Short
        Dim iHour As Short
        Dim jEntry As Integer

        Try
            iArea = rtiZoneArea(iZone)
            ' Minutes since midnight, so 07:30 gives 450.
            iHour = CShort((Now.Hour * 60) + Now.Minute)

            If Not rtbZoneWateredToday(iZone) Then
                ' If today's first start has passed and the area is not measured-strategy, or
                ' start-next-time is set, the first start is used; otherwise the current minute is
                ' used.
                If iHour > rtiAreaStartTime(iArea, 0) And (rtiAreaControlStrategy(iArea) < rtiMEASURED Or rtbAreaStartNextTimeOption(iArea)) Then
                    'try today
                    iReply = CShort(rtiAreaStartTime(iArea, 0))
                Else
                    'we have already passed todays start time or we did not complete
                    'so start tomorrow
                    iReply = iHour
                End If
            Else
                'we have already watered the zone so start tomorrow
                iReply = 1440
            End If
            For jEntry = 0 To UBound(rtiAreaStartTime, 2)
                If rtiAreaStartTime(iArea, jEntry) > iHour Then
                    iReply = CShort(rtiAreaStartTime(iArea, jEntry))
                    Exit For
                End If
            Next jEntry
            GetNextStartMinuteForZone = iReply

        Catch ex As Exception
            hsWritelog("dalraTo", PROC & " " & iZone)
            ' An error returns minute 0.
            Return 0
        End Try
    End Function


    ''' <summary>
    ''' Returns the earliest start minute on day jDay that fits the zone's run, or -1 so the caller
    ''' can try the next day.
    ''' </summary>
    Private Function NextTimeToday(ByVal jArea As Short, ByVal iZone As Short, ByVal jDay As Short, ByVal bManualCycle As Boolean) As Short
        Const PROC As String = "NextTimeToday"

        Dim bWateredToday As Boolean
        Dim bOverbookCount As Boolean
        Dim bWaterNow, bZoneOn As Boolean
        Dim testDate, inhibitTestDate As Date
        Dim iArea As Short
        Dim iDay As Short
        Dim iStartDay As Short
        Dim iDuration As Short
        Dim iStartMinute As Short
        Dim iTest As Short
        Dim iTestStart As Short
        Dim iTestEnd As Short
        Dim iReplyStart As Short
        Dim iMasterDay As Integer
        Dim index As Integer
        Dim testTime As Times
        Dim sDevice As String
        Dim testDateValue, months, Days As Integer
        Dim iSwitchIndex As Short

        Try

            iArea = jArea

            ' iSwitchIndex selects the TimesCollection row, so sequence-0 areas share row 0.
            If rtiAreaSequence(iArea) = 0 Then
                'P2 compatability
                iSwitchIndex = 0
                bWateredToday = rtbZoneWateredToday(iZone) And hs.isOn(rtsHouseCode & 53)
            Else
                iSwitchIndex = iArea
                bWateredToday = rtbZoneWateredToday(iZone) And hs.isOn(rtsHouseCode & (45 + iArea))
            End If

            If jDay > 0 Then
                bWateredToday = False
            End If

            ' Only areas 0 to 7 look up a slot, and the result becomes the first index into
            ' rtiZoneDurationMonth.
            If iArea >= 0 And iArea <= 7 Then
                months = LastValidTimeSlot(iArea)
            Else
                months = 0
            End If

            sDevice = rtsZoneDeviceCode(iZone)
            bZoneOn = hs.isOn(sDevice)
            ' A manual run uses its own duration minus the minutes already run, so 30 minutes
            ' running for 12 leaves 18. A running automatic zone keeps its last-change time and
            ' its remaining scaled duration plus delays. An idle zone goes through the day checks
            ' below.
            If bManualCycle Then
                'is the bManualCycle so the actual water mins will be different 
                iStartDay = 0
                testDate = startDate2
                If bZoneOn Then
                    iDuration = CShort(rtiZoneManualDuration(iZone) - DateDiff(DateInterval.Minute, rtdZoneDeviceLastChange(iZone), Now()))
                Else
                    iDuration = rtiZoneManualDuration(iZone)
                End If
                iDay = jDay
            ElseIf bZoneOn Then
                'the zone is already on
                iStartDay = 0
                'a cycle cannot start yesterday adjust remaining to finish today 
                testDate = hs.DeviceLastChange(sDevice)
                'run for the rest of master schedule
                iDuration = CShort(rtiZoneDurationMonth(months, iZone) * rtnAreaNextStartDuration(iArea) - DateDiff(DateInterval.Minute, rtdZoneDeviceLastChange(iZone), Now()) + rtiAreaMasterInterZoneDelay(iArea) + rtiZoneRoundRobinDelay(iZone))
                iDay = 0
            Else
                ' The full run length includes the inter-zone and round-robin delays, so later
                ' entries are not booked into those gaps.
                iDuration = CShort(rtiZoneDurationMonth(months, iZone) * rtnAreaNextStartDuration(iArea) + rtiAreaMasterInterZoneDelay(iArea) + rtiZoneRoundRobinDelay(iZone))
                'watering is not automatic when in overide so set bManualCycle for that night 
                'is the proposed day restricted
                iTest = NextUnRestrictedDay(DateAdd(DateInterval.Day, jDay, Now()), iZone)
                ' A restricted day stops here with -1.
                If iTest <> 0 Then
                    'not this one, try next week
                    Return -1
                Else
                    testDate = DateAdd(DateInterval.Day, jDay, startDate2)
                    'is the proposed water today restricted
                    'adusted 6/5/08 20080719A to include jDay = 0
                    testDate = DateAdd(DateInterval.Minute, BetweenHours(startDate2), testDate)
                    ' The between-hours, inhibit and notify delays are each added in turn as
                    ' minutes to the candidate time.
                    testDate = DateAdd(DateInterval.Minute, oRealTimeClass.AreaInhibit(iArea, testDate, False, iZone), testDate)

                    'new 11/12/09 20091105A
                    testDate = DateAdd(DateInterval.Minute, NotifyDelay(testDate, TimesCollection(iSwitchIndex, jDay)), testDate)

                    ' Whole-day difference from startDate2, so 22:00 pushed by 150 minutes lands
                    ' at 00:30 next day, gives 1, and fails a jDay of 0.
                    testDateValue = CInt(New Date(testDate.Year, testDate.Month, testDate.Day).ToOADate - New Date(startDate2.Year, startDate2.Month, startDate2.Day).ToOADate)
                    iStartDay = CShort(testDateValue)

                    If iStartDay <> jDay Then
                        'the world has moved on
                        Return -1
                    End If
                End If
            End If

            'is start time before the master schedule today
            iStartMinute = CShort((DatePart(DateInterval.Hour, testDate) * 60) + DatePart(DateInterval.Minute, testDate))
            ' iTestEnd is the proposed end minute, checked for overlaps and for passing midnight.
            iTestEnd = CShort(iStartMinute + iDuration)

            bWaterNow = True
            iReplyStart = -1
            ' Entries are scanned again only while a move leaves the candidate start after the
            ' adjusted start.
            Do While bWaterNow
                bWaterNow = False
                ' The range covers the single row chosen above.
                For index = iSwitchIndex To iSwitchIndex

                    'or can we sneak in before an existing start
                    For Each testTime In TimesCollection(index, jDay).ToArray
                        'do not skip any entries
                        'no this day so try next
                        iReplyStart = iStartMinute

                        ' Count mode limits zones on together, and flow mode limits the summed
                        ' flow.
                        If Not rtbCountOrVolume(iArea) Then

                            'new 9/4/16
                            'further check
                            bOverbookCount = testTime.OverbookCount >= rtiAreaMaxZonesOn(iArea) And ((testTime.StartTime <= iStartMinute And testTime.EndTime > iStartMinute) Or (testTime.StartTime < iTestEnd And testTime.EndTime > iTestEnd))
                            iTestStart = testTime.EndTime

                        Else

                            ' The zone's flow plus the entry's flow at or above the area maximum
                            ' counts as overbooked, and WithinScheduledFlowLimits supplies the
                            ' next start to try.
                            bOverbookCount = (testTime.Flow + rtiZoneFlow(iZone)) >= rtiAreaMaxFlow(iArea)
                            If bOverbookCount Then
                                iTestStart = CShort(WithinScheduledFlowLimits(TimesCollection(index, jDay), iStartMinute, CShort(iStartMinute + iDuration), rtiAreaMaxFlow(iArea), rtiZoneFlow(iZone)))

                            End If

                        End If
                        If bOverbookCount Then
                            'lets try after this one 
                            iStartMinute = iTestStart
                            iTestEnd = CShort(iStartMinute + iDuration)

                            ' The date is rebuilt from today's midnight plus jDay and the new
                            ' minute so the inhibit checks see the moved start.
                            testDate = DateAdd(DateInterval.Day, jDay, DateAdd(DateInterval.Minute, iStartMinute, New Date(Now.Year, Now.Month, Now.Day)))

                            ' Manual runs skip the between-hours and inhibit adjustments.
                            If Not bManualCycle Then
                                'do not restrict zero valued zone
                                inhibitTestDate = DateAdd(DateInterval.Minute, BetweenHours(testDate), testDate)

                                inhibitTestDate = DateAdd(DateInterval.Minute, oRealTimeClass.AreaInhibit(iArea, inhibitTestDate, False, -1), inhibitTestDate)

                                ' An inhibit that pushes the start into another day makes this day
                                ' unusable.
                                If inhibitTestDate.Day <> testDate.Day Then
                                    'the world has moved on
                                    Return -1
                                End If
                                iStartMinute = CShort((DatePart(DateInterval.Hour, inhibitTestDate) * 60) + DatePart(DateInterval.Minute, inhibitTestDate))
                                iTestEnd = CShort(iStartMinute + iDuration)

                            End If

                            ' A run ending at or past 1440 minutes does not fit in the day.
                            If iTestEnd >= 1440 Then
                                'the world has moved on
                                Return -1

                            Else
                                bWaterNow = iTestStart > iStartMinute
                            End If
                        End If

                        ' A start that moved earlier than before this entry means there is no
                        ' room, so -1 is returned.
                        If iStartMinute < iReplyStart Then
                            'too late no room - try tomorrow
                            Return -1
                        End If
                    Next testTime

                Next index
            Loop

            ' The start that survived every entry is the answer.
            NextTimeToday = iStartMinute

        Catch ex As Exception
            hsWritelogEx("dalraTo", PROC, ex.Message)
            ' Any error is logged and reported as no slot, -1.
            Return -1

        End Try
    End Function


End Module
