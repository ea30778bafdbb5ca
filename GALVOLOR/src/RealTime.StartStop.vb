' Builds the daily schedule data and handles the run and stop requests for a zone and area
' controller whose state lives in the shared RTData arrays. ComputeThisMonthsDurations scales each
' zone's 24 hourly durations by its area's monthly percentage and rounds the auto and manual
' maxima up into fixed buckets. ComputeStartTimes turns each area's 24 text start entries into
' minutes after midnight, sorts them, and stores them with 1500 marking an unused slot. The run
' and stop handlers set flags and restart snapshots, then call CheckManualControl per zone before
' AdvanceToNextTimeSlot and WaitForEvaluateWaterNow. Most methods record progress in iStep and log
' only the exception message.
Friend Partial Class RealTime

    ''' <summary>
    ''' Both maxima start at 68 and can only rise during the zone loop, so after bucketing they
    ''' never fall below 68; rtiTimePercentage is left holding the factor of the last zone whose
    ''' area was non-negative.
    ''' </summary>
    Sub ComputeThisMonthsDurations()
        Dim iStep As Integer

        Try
            Dim iArea As Short, iTime As Short
            iStep = 20 : RTData.rtiMaxAutoDuration = 68
            iStep = 30 : RTData.rtiMaxManualDuration = 68
            'compute the duration for each day based upon the month that we are in
            'search for the maximum duration for each season
            'make sure that maxduration isn't zero
            iStep = 40
            For ZoneNumber As Short = 0 To RTData.rtiZoneUbound
                iStep = 50 : iArea = RTData.rtiZoneArea(ZoneNumber)
                iStep = 60
                ' Zones with a negative area are skipped, so their month arrays keep whatever
                ' values they held before this call.
                If iArea >= 0 Then
                    iStep = 70
                    ' Now.Month - 1 selects column 0 for January through column 11 for December.
                    RTData.rtiTimePercentage = RTData.rtiAreaTimeFactorPercentage(iArea, Now.Month - 1)

                    iStep = 80
                    Dim Pct As Integer
                    ' Measured and calculated areas ignore the monthly factor and copy durations
                    ' unchanged through a 100 percent multiplier.
                    If RTData.rtiAreaControlStrategy(iArea) = RTData.rtiMEASURED Or RTData.rtiAreaControlStrategy(iArea) = RTData.rtiCALCULATED Then
                        iStep = 90 : Pct = 100
                        iStep = 100
                    Else
                        iStep = 110 : Pct = RTData.rtiTimePercentage
                        iStep = 120
                    End If

                    iStep = 130
                    For iTime = 0 To 23
                        ' Minutes and seconds are scaled by the same percentage, for example a
                        ' duration of 30 with Pct 50 gives 30 * 50 / 100 = 15.
                        iStep = 140 : RTData.rtiZoneDurationMonth(iTime, ZoneNumber) = RTData.rtiZoneDuration(iTime, ZoneNumber) * Pct / 100
                        iStep = 150 : RTData.rtiZoneDurationMonthSeconds(iTime, ZoneNumber) = RTData.rtiZoneDurationSeconds(iTime, ZoneNumber) * Pct / 100

                        iStep = 160
                        If RTData.rtiZoneDurationMonth(iTime, ZoneNumber) > RTData.rtiMaxAutoDuration Then
                            iStep = 170 : RTData.rtiMaxAutoDuration = RTData.rtiZoneDurationMonth(iTime, ZoneNumber)
                            iStep = 180
                        End If
                        iStep = 190
                        ' This test depends only on the zone, so running it once per hour gives
                        ' the same result as running it once.
                        If RTData.rtiZoneManualDuration(ZoneNumber) > RTData.rtiMaxManualDuration Then
                            iStep = 200 : RTData.rtiMaxManualDuration = RTData.rtiZoneManualDuration(ZoneNumber)
                            iStep = 210
                        End If
                        iStep = 220
                        ' A configured duration that scales to zero or below, for example any
                        ' value with a 0 percent factor, is forced to 1 when the zone has no
                        ' seconds part, so the hour keeps a minimal run; when seconds exist the
                        ' minutes stay 0 and the seconds array carries the run.
                        If RTData.rtiZoneDuration(iTime, ZoneNumber) > 0 And RTData.rtiZoneDurationMonth(iTime, ZoneNumber) <= 0 Then
                            iStep = 230
                            If RTData.rtiZoneDurationSeconds(iTime, ZoneNumber) = 0 Then
                                iStep = 240 : RTData.rtiZoneDurationMonth(iTime, ZoneNumber) = 1
                                iStep = 250
                            Else
                                iStep = 260
                                RTData.rtiZoneDurationMonth(iTime, ZoneNumber) = 0
                                iStep = 270
                            End If
                            iStep = 280
                        End If
                        iStep = 290
                    Next iTime
                    iStep = 300
                End If
                iStep = 310
            Next ZoneNumber
            iStep = 320
            ' Rounds the maximum up into fixed buckets: 68 or less gives 68, 69 to 100 gives 100,
            ' 101 to 200 gives 200, and anything above 200, even 300, gives 250.
            If RTData.rtiMaxAutoDuration > 200 Then
                iStep = 330 : RTData.rtiMaxAutoDuration = 250
                iStep = 340
            ElseIf RTData.rtiMaxAutoDuration > 100 Then
                iStep = 350 : RTData.rtiMaxAutoDuration = 200
                iStep = 360
            ElseIf RTData.rtiMaxAutoDuration > 68 Then
                iStep = 370 : RTData.rtiMaxAutoDuration = 100
                iStep = 380
            Else
                iStep = 390 : RTData.rtiMaxAutoDuration = 68
                iStep = 400
            End If
            iStep = 410
            ' Same bucketing for the largest manual duration, for example 150 becomes 200.
            If RTData.rtiMaxManualDuration > 200 Then
                iStep = 420 : RTData.rtiMaxManualDuration = 250
                iStep = 430
            ElseIf RTData.rtiMaxManualDuration > 100 Then
                iStep = 440 : RTData.rtiMaxManualDuration = 200
                iStep = 450
            ElseIf RTData.rtiMaxManualDuration > 68 Then
                iStep = 460 : RTData.rtiMaxManualDuration = 100
                iStep = 470
            Else
                iStep = 480 : RTData.rtiMaxManualDuration = 68
                iStep = 490
            End If
        Catch ex As Exception
            iStep = 510
            ' On an exception the remaining zones are not processed and the maxima are left
            ' unbucketed; the log carries the message but not iStep.
            hsWritelogEx("dalraTo", "ComputeThisMonthsDurations", ex.Message)
        End Try

    End Sub
    '   ComputeStartTimes will load the rtiAreaStartTime array and the rtiTimeBias
    Sub ComputeStartTimes() ' walks through the array in time sequence
        Dim iStep As Integer
        Try
            Dim iArea As Short
            iStep = 20
            ' dToday is midnight of the current day and serves as the origin for every minute
            ' count below.
            Dim sToday As String = CStr(Now.Year) & "/" & CStr(Now.Month) & "/" & CStr(Now.Day)

            iStep = 30
            Dim dToday As Date = CDate(sToday)

            ' Only the clock part of hs.Sunrise and hs.Sunset is kept and joined to today's date,
            ' so the differences below measure minutes after today's midnight.
            RTData.rtdSunriseTime = CDate(sToday & " " & CDate(hs.Sunrise).ToString("HH:mm:ss"))
            RTData.rtdSunsetTime = CDate(sToday & " " & CDate(hs.Sunset).ToString("HH:mm:ss"))

            Dim SunriseMinutes, SunsetMinutes As Integer
            iStep = 60
            ' For example a 06:30 sunrise gives 390 and a 19:45 sunset gives 1185.
            SunriseMinutes = DateDiff(DateInterval.Minute, dToday, RTData.rtdSunriseTime)
            iStep = 70
            SunsetMinutes = DateDiff(DateInterval.Minute, dToday, RTData.rtdSunsetTime)
            iStep = 80
            For iArea = 0 To RTData.rtiAreaUbound
                iStep = 90
                ' Entries stay blank for an unused area, so all 24 of its rows get the 1500 marker
                ' below.
                Dim StartTime() As String = {"", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", ""}
                iStep = 100
                Dim bFound As Boolean = False
                If RTData.rtbAreaIsUsed(iArea) Then
                    iStep = 110
                    For iZone As Short = 0 To 23
                        iStep = 120 : StartTime(iZone) = RTData.rtspAreaStartTime(iArea, iZone)
                        iStep = 130 : bFound = bFound Or (StartTime(iZone) <> "")
                        iStep = 140
                    Next
                End If
                iStep = 150
                ' The area's property is hidden when none of its 24 entries is non-blank, which
                ' also holds for an unused area.
                SetHideProperty(11 + iArea, Not bFound)
                iStep = 160
                Dim iStartValue As Integer
                iStep = 170

                ' The DataSet exists only as a sort buffer: Value is an integer sort key, while
                ' Bias and Duration ride along as strings.
                Dim ds As DataSet = New DataSet("Sorter")

                Dim dt As DataTable = ds.Tables.Add("Items")
                With dt.Columns
                    iStep = 180
                    .Add("Value", System.Type.GetType("System.Int32"))
                    iStep = 190
                    .Add("Bias", System.Type.GetType("System.String"))
                    iStep = 200
                    .Add("Duration", System.Type.GetType("System.String"))
                    iStep = 210

                    Dim dr As DataRow
                    iStep = 220
                    For iZone As Short = 0 To 23
                        iStep = 230 : dr = dt.NewRow

                        Dim sAreaEntry As String, sOffset As String, sBase As String

                        iStep = 240
                        ' StartTime has 26 elements and iZone stops at 23, so this test holds and
                        ' all 24 rows are added.
                        If (StartTime.Length - 1) >= iZone Then
                            sAreaEntry = Trim(StartTime(iZone))
                            If sAreaEntry = "" Then
                                sOffset = "" : sBase = ""
                            Else
                                ' The first character is treated as the offset sign and the rest
                                ' as the base time; an entry not starting with a sign falls
                                ' through to the plain branch and is parsed whole.
                                sOffset = sAreaEntry.Substring(0, 1)
                                sBase = sAreaEntry.Substring(1)
                            End If

                            iStep = 250
                            If sAreaEntry = "" Then
                                iStep = 260 : iStartValue = -1
                                iStep = 270
                            ElseIf sOffset = "-" Then
                                iStep = 280 : iStartValue = -(MinutesInTime(sBase)) ' try fixed time offset
                                iStep = 271


                            ElseIf sOffset = "+" Then ' dynamic offset
                                iStep = 281 : iStartValue = MinutesInTime(sBase)
                                iStep = 300
                            Else
                                iStep = 310 : iStartValue = MinutesInTime(sAreaEntry)
                                iStep = 320
                            End If
                            ' Val turns blank or non-numeric bias text into 0, so CStr always
                            ' yields a numeric string that CInt can read below; 1 means relative
                            ' to sunrise, 2 relative to sunset, anything else absolute.
                            iStep = 330 : dr("Bias") = CStr(Val(RTData.rtspAreaTimeBias(iArea, iZone)))

                            iStep = 340
                            Dim sDuration As String = RTData.rtspAreaDurationTime(iArea, iZone)

                            ' A zero or blank duration becomes 1 so every slot carries a nonzero
                            ' duration.
                            iStep = 350 : If ValNum(sDuration) = 0 Then
                                iStep = 360 : sDuration = "1"
                                iStep = 370
                            End If
                            iStep = 380 : dr("Duration") = CStr(Val(sDuration))

                            ' iStartValue = -1  means that we are not watering, unless it came from a negative offset
                            iStep = 390
                            ' -1 normally means blank, but a "-" entry can also yield -1 (one
                            ' minute before its base), so the offset is checked; 1500 is above the
                            ' 1439 minutes of a day and sorts after same-day times.
                            If iStartValue = -1 AndAlso sOffset <> "-" Then
                                iStep = 400 : dr("Value") = CShort(1500)
                                iStep = 410
                            Else

                                iStep = 420
                                ' For example bias 1 with sunrise at 390 and a "-" entry whose
                                ' MinutesInTime result is 30 gives 390 - 30 = 360.
                                If CInt(dr("Bias")) = 2 Then ' bias from sunset
                                    iStep = 430 : dr("Value") = SunsetMinutes + iStartValue
                                    iStep = 440
                                ElseIf CInt(dr("Bias")) = 1 Then ' bias from sunrise
                                    iStep = 450 : dr("Value") = SunriseMinutes + iStartValue
                                    iStep = 460
                                Else
                                    iStep = 470 : dr("Value") = iStartValue
                                    iStep = 480
                                End If
                                iStep = 490

                            End If
                            iStep = 500 : dt.Rows.Add(dr)
                        End If
                        iStep = 510
                    Next

                    ' Enumerating the default view returns rows in ascending Value order once Sort
                    ' is set.
                    Dim dv As DataView = dt.DefaultView
                    iStep = 520 : dv.Sort = "Value"

                    ' transfer sort array to start time array because we want to ignore the blank entries
                    Dim iFirstTime As Integer = -1
                    iStep = 530 : Dim iTimeIndex As Short = 0
                    Dim drv As DataRowView
                    For Each drv In dv

                        iStep = 540
                        iStep = 550
                        ' For measured or stronger strategies only the earliest sorted row is
                        ' kept; every later slot gets 1500, bias 0 and one duration factor.
                        If iTimeIndex > 0 And RTData.rtiAreaControlStrategy(iArea) >= RTData.rtiMEASURED Then
                            iStep = 560 : RTData.rtiAreaStartTime(iArea, iTimeIndex) = CShort(1500) ' This time slot not usable
                            iStep = 570 : RTData.rtiAreaTimeBias(iArea, iTimeIndex) = CShort(0)
                            iStep = 580 : RTData.rtnAreaDurationTime(iArea, iTimeIndex) = RTData.rtnDurationFactor
                            iStep = 590
                        Else
                            iStartValue = CInt(drv("Value"))
                            ' iFirstTime holds the previously stored value, so a repeat, such as
                            ' the second 1500 marker, fills this slot through slot 23 with 1500
                            ' and the current row's bias and duration, then exits; rows after the
                            ' repeat are not transferred.
                            If iFirstTime = iStartValue Then ' have found a time equal to earlier time
                                For iTimeIndex2 As Short = iTimeIndex To 23
                                    RTData.rtiAreaStartTime(iArea, iTimeIndex2) = 1500
                                    iStep = 611
                                    RTData.rtiAreaTimeBias(iArea, iTimeIndex2) = CShort(Val(drv("Bias").ToString))
                                    iStep = 621
                                    ' Stored durations are the text value multiplied by
                                    ' rtnDurationFactor, for example "5" with a factor of 60 gives
                                    ' 300.
                                    RTData.rtnAreaDurationTime(iArea, iTimeIndex2) = ValNum(drv("Duration").ToString) * RTData.rtnDurationFactor
                                Next
                                Exit For
                            Else


                                iStep = 600
                                RTData.rtiAreaStartTime(iArea, iTimeIndex) = iStartValue
                                iFirstTime = iStartValue
                                iStep = 610
                                RTData.rtiAreaTimeBias(iArea, iTimeIndex) = CShort(Val(drv("Bias").ToString))
                                iStep = 620
                                RTData.rtnAreaDurationTime(iArea, iTimeIndex) = ValNum(drv("Duration").ToString) * RTData.rtnDurationFactor
                                iStep = 630
                            End If
                        End If
                        ' At most 24 rows exist, so the index stays within slots 0 to 23.
                        iTimeIndex = iTimeIndex + 1
                        iStep = 640
                        iStep = 650
                        iStep = 660
                        iStep = 670
                        iStep = 680
                    Next

                    iStep = 690
                    ' When even the earliest sorted value is the 1500 marker, slot 0 is set to 0
                    ' instead of 1500.
                    If RTData.rtiAreaStartTime(iArea, 0) = 1500 Then
                        iStep = 700 : RTData.rtiAreaStartTime(iArea, 0) = 0
                        iStep = 710
                    End If
                    iStep = 720
                End With
                iStep = 730
                dt = Nothing
                iStep = 740
            Next iArea
        Catch ex As Exception
            iStep = 760
            ' An exception skips every remaining area, leaving their arrays from the previous run.
            hsWritelogEx("dalraTo", "ComputeStartTimes", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Clears the stop-tomorrow flag and updates display item 92; StopTomorrow is the counterpart
    ''' that sets it.
    ''' </summary>
    Sub StartTomorrow() ' control has been stopped taht may be restarted tomorrow 

        RTData.rtbZoneStopTomorrow = False
        FormatHTML(92, "", False)

    End Sub
    ''' <summary>
    ''' Takes a zone index; when no override is active it first snapshots every zone's watered flag
    ''' and run time, then either puts a manual-enabled zone into manual mode or flags it to leave
    ''' manual control.
    ''' </summary>
    Sub CheckManualControl(ByVal iZone As Short)
        Dim iStep As Integer
        Try
            Dim iArea As Short
            iStep = 20
            ' The snapshot loop runs over zones, despite its variable name, and the copies are
            ' what StopNow later restores.
            If Not Override() Then ' this is not an override condition
                iStep = 30
                For iArea = 0 To RTData.rtiZoneUbound
                    iStep = 40 : RTData.rtbZoneAutoWateredToday(iArea) = RTData.rtbZoneWateredToday(iArea) ' signal that this is no longer a manual zone
                    iStep = 50 : RTData.rtnZoneAutoRunTime(iArea) = RTData.rtnZoneRunTime(iArea)
                    iStep = 60
                Next iArea
                iStep = 70
            End If
            iStep = 80
            If RTData.rtbZoneManualEnable(iZone) Then
                If RTData.rtbDebugLog Then Common.hsWritelog("dalraTo Debug", "CheckManual Was rtdZoneDeviceLastChange(" & iZone & ")=" & RTData.rtdZoneDeviceLastChange(iZone) & ", NowIs=" & Now)

                ' Resetting the last-change time, watered flag and run time gives the manual run a
                ' fresh start.
                iStep = 90 : RTData.rtdZoneDeviceLastChange(iZone) = Now ' resync the last change
                iStep = 100 : RTData.rtbZoneWateredToday(iZone) = False ' manual duration clears rtbwateredtoday
                iStep = 110 : RTData.rtnZoneRunTime(iZone) = 0 ' reset manual duration
                iStep = 120
                ' The device is switched off and written back through SaveDeviceToDB so the stored
                ' state matches.
                If hs.DeviceStatus(RTData.rtsZoneDeviceCode(iZone)) = 17 Then ' if carryover bit is on, it should not be on
                    iStep = 130 : hs.SetDeviceStatus(RTData.rtsZoneDeviceCode(iZone), DeviceStatus.OFF_)
                    iStep = 140 : SaveDeviceToDB(RTData.rtsZoneDeviceCode(iZone))
                    iStep = 150
                End If
                iStep = 160
                ' Turning the override device on and saving it happens for each manual-enabled
                ' zone processed here.
                hs.SetDeviceStatus(RTData.rtsOverrideDeviceCode, DeviceStatus.ON_)
                iStep = 170 : SaveDeviceToDB(RTData.rtsOverrideDeviceCode)
                iStep = 180
                FormatHTML(91, "", True)
                iStep = 190
            Else
                iStep = 200
                ' Only the exit flag is set; the zone's other state is left untouched.
                RTData.rtbZoneExitManualControl(iZone) = True
                iStep = 210
                iStep = 220
            End If
        Catch ex As Exception
            iStep = 240
            hsWritelogEx("dalraTo", "CheckManualControl", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Enables manual control for the area's zones that have a manual time in minutes plus seconds
    ''' above zero and disables the rest of that area, leaving other areas' zones alone.
    ''' </summary>
    Sub RunAreaNow(ByVal iArea As Short)
        Dim iStep As Integer
        Try
            Dim iZone As Short
            iStep = 20
            For iZone = 0 To RTData.rtiZoneUbound
                iStep = 30
                If RTData.rtiZoneArea(iZone) = iArea Then
                    iStep = 40
                    If ( _
                        RTData.rtiZoneManualDuration(iZone) + RTData.rtiZoneManualDurationSeconds(iZone)) > 0 Then ' if  rtiZoneManualDuration(iZone) then then this zone is used
                        iStep = 50 : RTData.rtbZoneManualEnable(iZone) = True
                        ' Clearing the failed flag allows one new manual attempt.
                        iStep = 60 : RTData.rtbZoneManualFailed(iZone) = False ' this allows the control to come online when time permits one attempt
                        iStep = 70
                    Else
                        iStep = 80 : RTData.rtbZoneManualEnable(iZone) = False
                        iStep = 90
                    End If
                    iStep = 100
                End If
                iStep = 110
            Next
            ' Display item 26 is updated with False here and with True by the stop handlers.
            iStep = 120 : FormatHTML(26, "", False)
            ' Both stop flags are cleared so a previous StopNow or StopAreaNow no longer blocks
            ' running.
            iStep = 130 : RTData.rtbASPStop = False ' ok to restart
            iStep = 140 : RTData.rtbASPManualStop = False ' ok to restart
            iStep = 150
            ' This loop covers every zone, so manual-enabled zones of other areas are processed
            ' again as well.
            For iZone = 0 To RTData.rtiZoneUbound
                iStep = 160
                If RTData.rtbZoneManualEnable(iZone) Then
                    iStep = 170 : CheckManualControl(iZone)
                    iStep = 180
                End If
                iStep = 190
            Next
            ' Runs after all manual setup so the advance sees the new flags; StopNow passes True
            ' instead.
            iStep = 200 : AdvanceToNextTimeSlot(False)
            iStep = 210 : RTData.oRealTimeClass.WaitForEvaluateWaterNow()
        Catch ex As Exception
            iStep = 230
            hsWritelogEx("dalraTo", "RunAreaNow", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Halts one area: the pending start is saved for restart, the next start becomes the 1500
    ''' marker, and the cycle is deactivated.
    ''' </summary>
    Sub StopAreaNow(ByVal iArea As Short)
        Dim iStep As Integer
        Try
            'turn off all the zones of this area
            Dim iZone As Short
            iStep = 20 : FormatHTML(26, "", True)
            ' rtbASPStop is a single flag shared by all areas, set here even though only one area
            ' is stopped.
            iStep = 30 : RTData.rtbASPStop = True
            iStep = 40 : RTData.rtiAreaNextStartTimeRestart(iArea) = RTData.rtiAreaNextStartTime(iArea)
            iStep = 50 : RTData.rtiAreaTimeSlotRestart(iArea) = 0
            iStep = 60 : RTData.rtiAreaNextStartTime(iArea) = 1500
            iStep = 70 : RTData.rtiAreaTimeSlot(iArea) = 0
            ' The restart duration is taken from the area's first sorted slot.
            iStep = 80 : RTData.rtnAreaNextStartDuration(iArea) = RTData.rtnAreaDurationTime(iArea, 0) * RTData.rtnDurationFactor
            iStep = 90 : RTData.rtbAreaCycleActive(iArea) = False
            iStep = 100
            For iZone = 0 To RTData.rtiZoneUbound
                iStep = 110
                If RTData.rtiZoneArea(iZone) = iArea Then
                    iStep = 120 : RTData.rtbZoneWateredToday(iZone) = True
                    iStep = 130 : RTData.rtbZoneCarryover(iZone) = False
                    ' Manual enable is cleared before the call, so CheckManualControl takes its
                    ' exit branch for each zone of this area.
                    iStep = 140 : RTData.rtbZoneManualEnable(iZone) = False : RTData.rtnZoneRunTime(iZone) = 0
                    iStep = 150 : CheckManualControl(iZone)
                    iStep = 160
                End If
                iStep = 170
            Next
            ' Current and next zone names are cleared after the zones are processed.
            iStep = 180 : RTData.rtsAreaCurrentZone(iArea) = ""
            iStep = 190 : RTData.rtsAreaNextZone(iArea) = ""
            iStep = 200 : WaitForEvaluateWaterNow()
        Catch ex As Exception
            iStep = 220
            hsWritelogEx("dalraTo", "StopAreaNow", ex.Message)
        End Try
    End Sub
    Sub StopTomorrow()

        ' Only the flag and display item 92 change here; nothing is switched off now.
        RTData.rtbZoneStopTomorrow = True
        FormatHTML(92, "Tomorrow", True)

    End Sub
    ''' <summary>
    ''' Stops every area at once, switches off zone devices reporting status 17, and restores
    ''' watered flags and run times from the auto copies.
    ''' </summary>
    Sub StopNow()
        Dim iStep As Integer
        Try
            Dim iZone As Short
            iStep = 20
            FormatHTML(26, "", True)
            iStep = 30 : RTData.rtbASPStop = True
            iStep = 40
            If RTData.rtbDebugLog Then
                iStep = 50
                Common.hsWritelog("dalraTo Debug", "Stop Now from Browser Control, rtiAreaNextStartTime(0)=" & RTData.rtiAreaNextStartTime(0))
                iStep = 60
            End If
            iStep = 70
            ' Same per-area reset as StopAreaNow, applied to every area, including clearing the
            ' current and next zone.
            For i As Short = 0 To RTData.rtiAreaUbound
                iStep = 80 : RTData.rtiAreaNextStartTimeRestart(i) = RTData.rtiAreaNextStartTime(i)
                iStep = 90 : RTData.rtiAreaTimeSlotRestart(i) = 0
                iStep = 100 : RTData.rtiAreaNextStartTime(i) = 1500
                iStep = 110 : RTData.rtiAreaTimeSlot(i) = 0
                iStep = 120 : RTData.rtnAreaNextStartDuration(i) = RTData.rtnAreaDurationTime(i, 0) * RTData.rtnDurationFactor
                iStep = 130 : RTData.rtbAreaCycleActive(i) = False
                iStep = 140 : RTData.rtsAreaCurrentZone(i) = ""
                iStep = 150 : RTData.rtsAreaNextZone(i) = ""
                iStep = 160
            Next

            iStep = 170
            For iZone = 0 To RTData.rtiZoneUbound
                iStep = 180
                ' Matching devices get an "OFF" command through hs.ExecX10 rather than a status
                ' change with a save.
                If GlobalData.hs.DeviceStatus(RTData.rtsZoneDeviceCode(iZone)) = 17 Then
                    iStep = 190 : hs.ExecX10(RTData.rtsZoneDeviceCode(iZone), "OFF", 0)
                    iStep = 200
                End If
                iStep = 210
                RTData.rtbZoneCarryover(iZone) = False
                iStep = 220
                RTData.rtbZoneManualEnable(iZone) = False
                ' With manual enable cleared, each call takes the exit branch, and when no
                ' override is active it refreshes the auto snapshot again.
                iStep = 230 : CheckManualControl(iZone)
                iStep = 240 : Dim sZoneDeviceID = RTData.rtsZoneDeviceCode(iZone)

                iStep = 250
            Next iZone
            iStep = 260 : FormatHTML(93, "Stopped", True)
            ' AdvanceToNextTimeSlot is called with True here, the stop variant of the call made by
            ' RunAreaNow.
            iStep = 270 : AdvanceToNextTimeSlot(True)
            iStep = 280
            ' Restoring from the auto copies after the advance replaces any watered flags and run
            ' times the manual run changed.
            For iZone = 0 To RTData.rtiZoneUbound
                iStep = 290 : RTData.rtbZoneWateredToday(iZone) = RTData.rtbZoneAutoWateredToday(iZone) ' signal that this is no longer a manual zone
                iStep = 300 : RTData.rtnZoneRunTime(iZone) = RTData.rtnZoneAutoRunTime(iZone)
                iStep = 310
            Next
            ' The final evaluation wait runs only after all flags and run times have been reset.
            iStep = 320 : WaitForEvaluateWaterNow()
        Catch ex As Exception
            iStep = 340
            hsWritelogEx("dalraTo", "StopNow", ex.Message)
        End Try
    End Sub

End Class
