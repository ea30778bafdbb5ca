' Keeps the shared real-time watering state in RTData consistent and drives devices through
' GlobalData.hs. AddAction appends device requests to four parallel action arrays, and CheckAction
' later removes duplicates, re-sends any request a device has not followed while switching the
' valve protect device around it, and drops entries older than 90 seconds. ResetTimers clears
' per-zone daily flags, rewinds each area's schedule to its first time slot and saves state.
' FindLastZone, AreaInhibit and CheckIfManualModeDone read the same arrays to pick each area's
' last zone, block start times and detect the end of manual control. The four action arrays must
' always be resized together, and both processing loops in CheckAction start at index 1.
Partial Friend Class RealTime


    ''' <summary>
    ''' Also rewinds areas 0 to 7 to start-time and duration slot 0, with the next duration scaled
    ''' by rtnDurationFactor, and leaves every area cycle inactive before Database.SaveState
    ''' persists the result. An exception is only logged, so a failure partway leaves some zones
    ''' reset and skips SaveState.
    ''' </summary>
    Public Sub ResetTimers()
        Dim i As Short
        Dim iArea As Short
        Dim sDeviceCode As String

        Try

            For i = 0 To RTData.rtiZoneUbound
                RTData.rtbZoneWateredToday(i) = False

                sDeviceCode = RTData.rtsZoneDeviceCode(i)
                ' A device left DISABLED is set back to OFF_ and saved, so no zone stays disabled
                ' after a reset.
                If GlobalData.hs.DeviceStatus(sDeviceCode) = DeviceStatus.DISABLED Then
                    ' *** Changed 2.11.8
                    GlobalData.hs.SetDeviceStatus(sDeviceCode, DeviceStatus.OFF_)
                    Database.SaveDeviceToDB(sDeviceCode)
                End If

                RTData.rtbZoneCarryover(i) = False
                RTData.rtnZoneRunTime(i) = 0
                RTData.rtbZoneMinDaysRoundRobin(i) = False
                RTData.rtbZoneFlowNotified(i) = False
                RTData.rtbZoneTurnOn(i) = False
                RTData.rtbZoneToBeWatered(i) = False

                iArea = RTData.rtiZoneArea(i)
                ' A zone whose area index falls outside 0 to 7 gets a round robin count of 1 and
                ' touches no area arrays.
                If iArea >= 0 And iArea < 8 Then
                    ' *** 2.1.0.0 *** start
                    RTData.rtiZoneRoundRobinCount(i) = RTData.rtiAreaRoundRobinCount(iArea)
                    ' Every zone in an area rewrites these area times with Now, so repeated writes
                    ' within one reset are harmless.
                    RTData.rtdAreaMasterRoundRobinTime(iArea) = Now
                    RTData.rtiAreaInterZoneDelay(iArea) = 0
                    RTData.rtdAreaMasterInterZoneTime(iArea) = Now
                Else
                    RTData.rtiZoneRoundRobinCount(i) = 1
                    ' *** 2.1.0.0 *** end
                End If


                'ADDED FOR BRANELOR-130
                RTData.rtiZoneSyringDone(i) = 0 'Reset counter on PWR reset
                '****************


            Next

            ' *** 2.1.0.0 *** start
            For iArea = 0 To 7
                ' *** 3/07/08 Set next starttimes = starttimes
                RTData.rtiAreaNextStartTime(iArea) = RTData.rtiAreaStartTime(iArea, 0)
                '*** 3/07/08 Set timeslot to 0
                RTData.rtiAreaTimeSlot(iArea) = 0
                ' *** 3/07/08 Set next durations = durations
                RTData.rtnAreaNextStartDuration(iArea) = RTData.rtnAreaDurationTime(iArea, 0) * RTData.rtnDurationFactor
                ' *** 3/07/08 Set restarts to start times
                RTData.rtiAreaNextStartTimeRestart(iArea) = RTData.rtiAreaNextStartTime(iArea)
                ' *** 3/07/08 Set timeslotrestart to 0
                RTData.rtiAreaTimeSlotRestart(iArea) = 0
                ' *** 3/07/08 Make sure area cycle is not active
                RTData.rtbAreaCycleActive(iArea) = False
            Next
            ' *** 2.1.0.0 *** end

            ' *** 2.1.0.0 *** start
            RTData.rtbNotificationOfAreaStarting = False
            ' This sentinel date is far in the past, so any elapsed-time test against it reads as
            ' long expired.
            RTData.rtdNotificationTime = #1/1/2000#
            ' *** 2.1.0.0 *** end


            Database.SaveState()

        Catch ex As Exception
            ' *** 2.1.0.0 *** start
            Common.hsWritelogEx("dalraTo", "ResetTimers", ex.Message)
            ' *** 2.1.0.0 *** end
        End Try


    End Sub

    ''' <summary>
    ''' Runs in three passes over the action arrays: removing duplicates, re-sending requests the
    ''' device ignored, and purging entries older than 90 seconds. k tracks the current upper bound,
    ''' and each ReDim Preserve shrinks all four arrays together.
    ''' </summary>
    Public Sub CheckAction()
        Try

            Dim i, j, k, m As Integer
            Dim remove As Short
            Dim currentState As Boolean
            Dim requestState As String
            Dim bChangeNeeded As Boolean ' *** 2.1.0.0 
            Dim bWithZone As Boolean
            Dim dLastChangeTime As Date
            ' *** 2.1.2.0 *** start
            k = RTData.rtsActionListDeviceCode.Length - 1

            ' Counts only entries blanked as duplicates; blanks already present are not counted,
            ' so the removal loop never deletes more entries than this.
            remove = 0

            ' Processing starts at index 1, so k > 0 means at least one entry to examine.
            If k > 0 Then
                For i = k To 0 Step -1
                    For j = i - 1 To 0 Step -1
                        ' Scanning down from the highest index keeps the newest request for each
                        ' device and blanks the older ones. For example, codes [x, A, B, A] blank
                        ' index 1, and after shifting the list becomes [x, B, A] with k = 2.
                        If RTData.rtsActionListDeviceCode(i) <> "" AndAlso RTData.rtsActionListDeviceCode(j) = RTData.rtsActionListDeviceCode(i) Then
                            RTData.rtsActionListDeviceCode(j) = ""
                            remove = remove + 1
                        End If
                    Next
                Next

            End If

            If remove > 0 Then

                ' Each pass removes the first blank entry after slot 0 by shifting the later entries
                ' left and shrinking the arrays by one.
                For i = 1 To remove
                    For j = 1 To RTData.rtsActionListDeviceCode.Length - 1
                        If RTData.rtsActionListDeviceCode(j) = "" Then
                            ' If the blank is already the last slot, there is nothing to shift;
                            ' shrinking the arrays alone drops it.
                            If j < RTData.rtsActionListDeviceCode.Length - 1 Then
                                For m = j + 1 To RTData.rtsActionListDeviceCode.Length - 1
                                    RTData.rtsActionListDeviceCode(m - 1) = RTData.rtsActionListDeviceCode(m)
                                    RTData.rtsActionListAction(m - 1) = RTData.rtsActionListAction(m)
                                    RTData.rtdActionListTime(m - 1) = RTData.rtdActionListTime(m)
                                    RTData.rtiActionDuration(m - 1) = RTData.rtiActionDuration(m)
                                Next
                            End If
                            k = k - 1
                            ReDim Preserve RTData.rtsActionListDeviceCode(k)
                            ReDim Preserve RTData.rtsActionListAction(k)
                            ReDim Preserve RTData.rtdActionListTime(k)
                            ReDim Preserve RTData.rtiActionDuration(k)
                            Exit For
                        End If
                    Next
                Next
            End If


            If k > 0 Then
                For i = 1 To k
                    ' Only "on" and "off", in any case, can require a change. Any other action
                    ' string leaves bChangeNeeded False and is not re-sent.
                    currentState = GlobalData.hs.isOn(RTData.rtsActionListDeviceCode(i))
                    If RTData.rtsActionListAction(i) = "" Then
                        requestState = ""
                    Else
                        requestState = RTData.rtsActionListAction(i).ToLower
                    End If


                    ' A change is needed only where the device did not follow the request.
                    bChangeNeeded = False
                    ' A device that already matches its request needs nothing. An on device asked
                    ' for "off", or an off device asked for "on", gets the command again.
                    If currentState Then
                        If requestState = "off" Then
                            bChangeNeeded = True
                            ' *** 2.1.2.0 *** end
                        End If
                    ElseIf requestState = "on" Then
                        bChangeNeeded = True
                    End If

                    ' *** 2.1.0.0 *** start
                    If Not bChangeNeeded Then
                        ' *** 2.1.1.0 *** end
                        ' action's off and no need to change zone or valve protect
                        RTData.rtdActionListTime(i) = #1/1/2000#
                        ' The sentinel time makes the entry more than 90 seconds old, so the purge
                        ' pass below removes it on this same call.
                        GoTo NextAction
                    End If

                    ' if not, all off then first turn off the valve protect device
                    dLastChangeTime = GlobalData.hs.DeviceLastChange(RTData.rtsActionListDeviceCode(i))
                    ' The valve protect device is switched off before the zone command unless it
                    ' is the device being commanded. The zone command then runs with the stored
                    ' duration.
                    If RTData.rtsValveProtectDevice <> "" And RTData.rtsValveProtectDevice <> RTData.rtsActionListDeviceCode(i) Then
                        If GlobalData.hs.isOn(RTData.rtsValveProtectDevice) Then
                            GlobalData.hs.ExecX10NoLog(RTData.rtsValveProtectDevice, "OFF", 0)
                            ' *** 2.2.3.2 ***
                            Database.SaveDeviceToDB(RTData.rtsValveProtectDevice)
                            ' *** 2.2.3.2 ***
                        End If
                    End If

                    ' then execute the action on the zone
                    GlobalData.hs.ExecX10NoLog(RTData.rtsActionListDeviceCode(i), RTData.rtsActionListAction(i), RTData.rtiActionDuration(i))

                    ' then turn the valve protect device back on if a zone is active
                    bWithZone = False
                    ' The valve protect device is switched back on only if some area still reports
                    ' a current zone.
                    For j = 0 To RTData.rtiAreaUbound
                        If RTData.rtsAreaCurrentZone(j) <> "" Then
                            bWithZone = True
                            Exit For
                        End If
                    Next

                    If bWithZone Then
                        If RTData.rtsValveProtectDevice <> "" And RTData.rtsValveProtectDevice <> RTData.rtsActionListDeviceCode(i) Then
                            GlobalData.hs.ExecX10NoLog(RTData.rtsValveProtectDevice, "ON", 0)
                            ' *** 2.2.3.2 ***
                            Database.SaveDeviceToDB(RTData.rtsValveProtectDevice)
                            ' *** 2.2.3.2 ***
                        End If
                    End If

                    ' Restores the change time captured before the commands, so these re-sent
                    ' commands do not move the device's recorded last change. Entries that needed
                    ' a change keep their queue time and are checked again on each call until they
                    ' age out.
                    GlobalData.hs.SetDeviceLastChange(RTData.rtsActionListDeviceCode(i), dLastChangeTime)

                    ' *** 2.1.0.7 ***
                    Database.SaveDeviceToDB(RTData.rtsActionListDeviceCode(i))
                    ' *** 2.1.0.7 ***
NextAction:
                Next

                ' The index advances only when an entry is kept. After a removal, the next entry
                ' has shifted into slot i and must be tested too.
                i = 1
                Do While i <= RTData.rtdActionListTime.Length - 1
                    ' An entry is dropped once more than 90 seconds have passed since it was
                    ' queued or marked with the sentinel time.
                    If DateDiff(DateInterval.Second, RTData.rtdActionListTime(i), Now) > 90 Then
                        ' When i equals k, the stale entry is last, so shrinking the arrays
                        ' removes it without shifting.
                        If i < k Then
                            For j = i + 1 To k
                                RTData.rtsActionListDeviceCode(j - 1) = RTData.rtsActionListDeviceCode(j)
                                RTData.rtsActionListAction(j - 1) = RTData.rtsActionListAction(j)
                                RTData.rtdActionListTime(j - 1) = RTData.rtdActionListTime(j)
                                RTData.rtiActionDuration(j - 1) = RTData.rtiActionDuration(j)
                            Next
                        End If

                        k = k - 1
                        ReDim Preserve RTData.rtsActionListDeviceCode(k)
                        ReDim Preserve RTData.rtsActionListAction(k)
                        ReDim Preserve RTData.rtdActionListTime(k)
                        ReDim Preserve RTData.rtiActionDuration(k)
                    Else
                        i = i + 1
                    End If
                Loop
            End If

        Catch ex As Exception
            ' *** 2.1.0.0 *** start
            Common.hsWritelogEx("dalraTo", "CheckAction", ex.Message)
            ' *** 2.1.0.0 *** end
        End Try

    End Sub


    ''' <summary>
    ''' Appends one request to the end of the parallel action arrays, stamped with Now, for
    ''' CheckAction to enforce. iPath is used only in the debug log line.
    ''' </summary>
    Public Sub AddAction(ByVal sDeviceCode As String, ByVal sState As String, ByVal iDuration As Short, ByVal iPath As Short)
        Try


            Dim i As Integer
            If RTData.rtbDebugLog Then Common.hsWritelog("dalraTo Debug", "AddAction " & sDeviceCode & "=" & sState & ", Dur=" & iDuration & ", Path=" & iPath)

            ' The valve action is logged before either filter, so requests that are never queued
            ' are still logged.
            Rain8Module.LogValveAction(sDeviceCode, sState, 2)

            ' With rtbActionSafety off, nothing is queued and CheckAction has no entries to
            ' re-send.
            If Not RTData.rtbActionSafety Then

                Exit Sub
            End If

            i = Rain8Module.GetModuleType(sDeviceCode)
            ' Only devices whose module type is 1, 2 or 4 are queued.
            If Not (i = 1 Or i = 2 Or i = 4) Then
                Exit Sub
            End If

            ' The current length is the index of the new last slot, so ReDim Preserve to that
            ' bound grows each array by exactly one.
            i = RTData.rtsActionListDeviceCode.Length

            ReDim Preserve RTData.rtsActionListDeviceCode(i)
            ReDim Preserve RTData.rtsActionListAction(i)
            ReDim Preserve RTData.rtdActionListTime(i)
            ' *** 2.1.0.2 ***
            ReDim Preserve RTData.rtiActionDuration(i)
            ' *** 2.1.0.2 ***

            RTData.rtsActionListDeviceCode(i) = sDeviceCode
            RTData.rtsActionListAction(i) = sState
            RTData.rtiActionDuration(i) = iDuration
            RTData.rtdActionListTime(i) = Now


        Catch ex As Exception
            Common.hsWritelogEx("dalraTo", "AddAction", ex.Message)
        End Try


    End Sub

    ''' <summary>
    ''' Zones are visited in ascending order and each qualifying zone overwrites the area's entry,
    ''' so the last one that passes wins. The value is not cleared first, so an area with no
    ''' qualifying zone keeps its previous last zone.
    ''' </summary>
    Public Sub FindLastZone()
        'New for 2.2.3.2
        Dim iArea, iTS, iZone As Short


        '*****************************************************
        'New for 2.2.3.2
        'This is to track the last zone for every area
        '*****************************************************

        For iArea = 0 To RTData.rtiAreaUbound
            For iZone = 0 To RTData.rtiZoneUbound
                ' LastValidTimeSlot is recomputed for every zone of the area, and its result
                ' indexes the zone's duration tables.
                If RTData.rtiZoneArea(iZone) = iArea Then
                    iTS = Rain8Module.LastValidTimeSlot(iArea)
                    ' A zone qualifies only if it is not auto-disabled and its duration for that
                    ' slot, minutes plus seconds, times the area's slot 0 duration is above zero.
                    If Not RTData.rtbZoneAutoDisable(iZone) And (RTData.rtiZoneDurationMonth(iTS, iZone) + RTData.rtiZoneDurationMonthSeconds(iTS, iZone)) * RTData.rtnAreaDurationTime(iArea, 0) > 0 Then
                        ' Strategies below rtiMEASURED accept every qualifying zone. Higher
                        ' strategies fall through the following tests in order.
                        If RTData.rtiAreaControlStrategy(iArea) < RTData.rtiMEASURED Then
                            ' *** Added in 2.3.0.3 ***
                            ' If zone outside of minmax or operational hours (valid timeslot)
                            ' then all bets are off
                            RTData.rtiAreaLastZone(iArea) = iZone
                        ElseIf OtherConsideration(iZone, iArea) = 1 Then
                            ' When OtherConsideration returns 1, the zone is accepted regardless
                            ' of strategy.
                            RTData.rtiAreaLastZone(iArea) = iZone
                        ElseIf RTData.rtiAreaControlStrategy(iArea) = RTData.rtiMEASURED Then
                            ' This test is reached only when the strategy is at least rtiMEASURED,
                            ' so here it means exactly rtiMEASURED.
                            RTData.rtiAreaLastZone(iArea) = iZone
                        ElseIf iZone > RTData.rtiAreaLastZone(iArea) And GlobalData.hs.isOn(RTData.rtsZoneDeviceCode(iZone)) Then
                            ' Above rtiMEASURED, a zone is accepted if it comes after the current
                            ' last zone and its device is on.
                            RTData.rtiAreaLastZone(iArea) = iZone
                        ElseIf RTData.rtnZoneCalculatedMoistureLevel(iZone) <= RTData.rtnAreaCalcMoistureLevel(iArea) Then
                            ' Otherwise, a zone is accepted when its calculated moisture is at or
                            ' below the area's calculated level.
                            RTData.rtiAreaLastZone(iArea) = iZone
                        End If
                    End If
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Returns how many minutes the candidate start is blocked, or 0 if it may start. The checks
    ''' run in order: exemptions for a continue-started area, the next-start-time rule, even/odd day
    ''' bans, then the weekday inhibit windows.
    ''' </summary>
    Public Function AreaInhibit(ByVal iArea As Short, ByVal dCandidateTime As Date, ByVal bETStartInhibitActive As Boolean, Optional ByVal iZone As Short = -1) As Integer
        Dim i As Short
        Dim bInhibited As Boolean
        Dim iInhibitStartTime, iInhibitStopTime As Integer
        Dim iInhibitMinutes, iCandidateTime, iStartWeekDay As Integer

        Dim j As Short

        Try


            AreaInhibit = 0

            ' An area with no inhibit configured is never blocked.
            If Not RTData.rtbAreaAnyInhibit(iArea) Then
                Exit Function
            End If

            ' For a continue-started area whose area device is on, a mode of 2 exempts the whole
            ' area. Otherwise the exemption applies only when the given zone's own device is on.
            If RTData.rtiAreaContinueStartedArea(iArea) <> 0 Then
                ''****************************
                ''*** Check only the area not the zone if started using continue starting
                ''****************************
                If GlobalData.hs.isOn(RTData.rtsHouseCode & CStr(45S + iArea)) Then
                    If RTData.rtiAreaContinueStartedArea(iArea) = 2 Then
                        Exit Function
                    End If
                    If iZone >= 0 Then
                        If GlobalData.hs.isOn(RTData.rtsZoneDeviceCode(iZone)) Then
                            Exit Function
                        End If
                    End If
                End If

            End If


            'time formula
            iCandidateTime = DatePart(DateInterval.Hour, dCandidateTime) * 60 + DatePart(DateInterval.Minute, dCandidateTime)

            ' The candidate is turned into minutes after midnight, so 06:30 gives 390. This test
            ' compares only the day of month with today's.
            If dCandidateTime.Day = Now.Day Then
                If RTData.rtiAreaControlStrategy(iArea) >= RTData.rtiMEASURED Then
                    If RTData.rtbAreaStartNextTimeOption(iArea) Then
                        If bETStartInhibitActive Then
                            ' With next-start-time on, a measured-or-higher strategy and the ET
                            ' inhibit active, the wait runs to start slot 0. For start 300 and
                            ' candidate 390, it wraps to the next day: 300 + 1440 - 390 = 1350.
                            If iCandidateTime < RTData.rtiAreaStartTime(iArea, 0) Then
                                Return RTData.rtiAreaStartTime(iArea, 0) - iCandidateTime
                            Else
                                Return RTData.rtiAreaStartTime(iArea, 0) + 1440 - iCandidateTime
                            End If
                        End If
                    End If
                End If
            End If

            ' The weekday comes from the candidate (Sunday = 0), and the even/odd test below uses
            ' the candidate's day of month.
            iStartWeekDay = Weekday(dCandidateTime, vbSunday) - 1
            ' A banned even or odd day blocks until midnight; candidate 390 returns 1050.
            If dCandidateTime.Day Mod 2 = 0 Then
                If RTData.rtbAreaDontEvenDays(iArea) Then
                    Return 1440 - iCandidateTime
                End If
            ElseIf RTData.rtbAreaDontOddDays(iArea) Then
                Return 1440 - iCandidateTime
            End If

            bInhibited = False

            ' Up to 12 inhibit windows are checked, and only those flagged for the candidate's
            ' weekday apply.
            For j = 0 To 11
                If RTData.rtbAreaDontWaterDays(iArea, j, iStartWeekDay) Then
                    iInhibitStartTime = RTData.rtiAreaDontWaterHoursStart(iArea, j)
                    iInhibitStopTime = RTData.rtiAreaDontWaterHoursEnd(iArea, j)

                    'An end time of 0 means the end of the day (1440).
                    If iInhibitStopTime = 0 Then
                        iInhibitStopTime = 1440
                    End If

                    ' A window with -1 in either end, or one covering 0 to 1440, ends the whole
                    ' scan rather than skipping just that window.
                    If iInhibitStartTime <> -1 And iInhibitStopTime <> -1 And Not (iInhibitStartTime = 0 And iInhibitStopTime = 1440) Then
                        ' A stop before the start means the window crosses midnight. For 1320 to
                        ' 360, candidate 1380 waits 360 + 1440 - 1380 = 420, and candidate 120
                        ' waits 240.
                        If iInhibitStopTime < iInhibitStartTime Then
                            'time range include zero hour
                            If iCandidateTime < iInhibitStopTime Or iCandidateTime > iInhibitStartTime Then
                                If iCandidateTime < iInhibitStopTime Then
                                    iInhibitMinutes = iInhibitStopTime - iCandidateTime
                                Else
                                    iInhibitMinutes = iInhibitStopTime + 1440 - iCandidateTime
                                End If
                                bInhibited = True
                            End If
                        ElseIf iInhibitStopTime > iInhibitStartTime Then
                            'time range does not include zero hour
                            If iCandidateTime >= iInhibitStartTime And iCandidateTime < iInhibitStopTime Then
                                ' For a window from 600 to 900, candidate 700 is blocked for 200
                                ' minutes.
                                iInhibitMinutes = iInhibitStopTime - iCandidateTime
                                bInhibited = True
                            End If
                        End If
                        If bInhibited Then
                            'inhibitions to the end of a day i.e. those that drop through
                            'need to be extended over all other periods that start at 0 and end
                            'somewhere in the night. When a split inhibition falls over a day
                            'the end of a day portion needs to be appended to the beginning of the
                            'day portion. End of day portion will always end at 1440. If a user enters
                            'end of day as '23:59' then this must be translated to 1440 - 1/2/08 1.4.2.0
                            If iInhibitStopTime = 1440 Then
                                ' A window ending at midnight is chained to any window that starts
                                ' at 0 by adding that window's end time. For windows 1320 to 0 and
                                ' 0 to 360, candidate 1380 gets 60 + 360 = 420.
                                iInhibitStopTime = 0
                            End If

                            For i = 0 To 11
                                ' This search checks all 12 windows, ignoring their weekday flags.
                                If iInhibitStopTime = RTData.rtiAreaDontWaterHoursStart(iArea, i) Then
                                    iInhibitMinutes = iInhibitMinutes + RTData.rtiAreaDontWaterHoursEnd(iArea, i)
                                    Exit For
                                End If
                            Next i
                            Return iInhibitMinutes
                        End If
                    Else

                        ' has -1s or covers the whole day

                        Exit For

                    End If
                End If

            Next
            ' Every path that sets iInhibitMinutes returns earlier, so falling through returns 0.
            Return iInhibitMinutes
        Catch ex As Exception
            Common.hsWritelogEx("dalraTo", "AreaInhibit", ex.Message)
            ' On error the area is treated as not inhibited.
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Returns True only while the override device is on and no zone remains manual-enabled. In
    ''' every other case it returns False.
    ''' </summary>
    Public Function CheckIfManualModeDone() As Boolean
        Dim j As Short

        Try

            CheckIfManualModeDone = False
            ' *** 3.1.3.1
            If GlobalData.hs.isOn(RTData.rtsOverrideDeviceCode) Then
                CheckIfManualModeDone = True
                ' Any single manual-enabled zone means manual control is not finished.
                For j = 0 To RTData.rtiZoneUbound
                    If RTData.rtbZoneManualEnable(j) Then
                        CheckIfManualModeDone = False
                        Exit For
                    End If
                Next

                If CheckIfManualModeDone Then
                    If RTData.rtbDebugLog Then Common.hsWritelog("dalraTo Debug", "CheckIfManualModeDone Manual Control Completed")
                Else
                    ' If any zone device is still on, the function returns False without changing
                    ' the mode flag. Otherwise rtbPreviousModeIsAuto is set while the result stays
                    ' False.
                    For j = 0 To RTData.rtiZoneUbound
                        If GlobalData.hs.isOn(RTData.rtsZoneDeviceCode(j)) Then
                            Exit Function
                        End If
                    Next
                    ' *** 2.3.0.2 ***
                    ' *** Auto disable override at end of Manual
                    RTData.rtbPreviousModeIsAuto = True

                End If
            End If
        Catch ex As Exception
            ' *** 2.1.0.0 *** start
            Common.hsWritelogEx("dalraTo", "CheckIfManualModeDone", ex.Message)
            ' An exception reports manual mode as not finished.
            CheckIfManualModeDone = False
            ' *** 2.1.0.0 *** end
        End Try

    End Function

End Class
