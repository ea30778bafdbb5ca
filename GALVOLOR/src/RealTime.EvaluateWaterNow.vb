' Runs one pass of the sprinkler controller and re-arms Timer1 for the next one. It first folds
' every site-wide restriction into one turn-off flag and works out per-area inhibits. It then
' switches off zones that must stop. For zones still running, it advances run time, estimated
' moisture, water and fertilizer use, and decides whether each has finished its cycle. Next it
' picks zones to start under each area's control strategy and its valve-count or flow limits.
' Finally it publishes remaining minutes, moisture, tank level and status, and saves state; the
' order matters because each stage reads flags the earlier stages set.
Partial Class RealTime

#Region "Methods"

    ''' <summary>
    ''' Takes no arguments and works entirely on class-level arrays indexed by zone (0 to
    ''' rtiZoneUbound) and by area (0 to 7, with slot 8 of some arrays holding site totals). A pass
    ''' already in progress, or an unverified licence, makes the call return at once without
    ''' touching anything. Any exception ends the pass in the Catch block, which logs the zone and
    ''' area being handled at that moment.
    ''' </summary>
    Sub EvaluateWaterNow()

        Dim bOverride As Boolean
        Dim bDoTurnOn As Boolean
        Dim bBetweenHours As Boolean
        Dim bTurnOff As Boolean
        Dim bTransitionToManualMode As Boolean
        Dim bMinDaysBetweenWater As Boolean
        ' The per-area working arrays are declared with upper bound 7, giving eight slots, which
        ' matches the explicit area range checks of 0 to 7 used further down.
        Dim bAreaMinDaysInhibit(7) As Boolean
        Dim bTurnOffArea(7) As Boolean
        Dim bThisAreaInhibited(7) As Boolean
        Dim bRunToCompletion(7) As Boolean
        Dim bDoTurnOnByArea(7) As Boolean
        ' Holds one timestamp per area, captured at the start of the pass. All run-time arithmetic
        ' for zones of that area measures against this fixed instant rather than a moving Now.
        Dim dAreaNow(7) As Date
        Dim iValveOnCount(7) As Short
        Dim iAreaStartFlow(7) As Short
        Dim sAreaReasonText(7) As String
        ' Marks zones switched off during this pass, so the start logic later in the same pass
        ' does not immediately switch them back on.
        Dim bZoneTurnedOff(rtiZoneUbound) As Boolean
        Dim iArea As Short = 0
        Dim iZone As Short = 0
        Dim iZoneTest As Short
        Dim iLoop As Short
        Dim iX As Short
        Dim iIndex As Short
        Dim iSlot As Short
        Dim iValveOnCountTotal As Short
        Dim iFlowTotal As Short
        Dim sDevName As String
        Dim sCurrentZoneDevice As String
        Dim sTrigger As String
        Dim sTmp As String
        Dim sTmp1 As String
        Dim sZones As String
        Dim sReasons As String
        Dim sWrkValue As String
        Dim sDelayMinutes As String
        Dim sStartMinute As String
        Dim sStartTime As String
        Dim sDeviceName As String
        ' iNextTimerInterval stays at 60 seconds; iMinNextTimerInterval is lowered whenever a zone
        ' has fewer than 60 seconds left, and the lower value becomes the next Timer1 interval.
        ' Keeping 60 means the timer is instead aligned to the next minute boundary.
        Dim iNextTimerInterval As Integer
        Dim iMinNextTimerInterval As Integer
        Dim iDayOfWeek As Short
        Dim iAverageWindLast As Short
        Dim iDevRef As Integer
        Dim lDeviceRef As Object
        Dim nForecast As Single
        Dim bAreaInhibitLogged As Boolean
        Dim bAnyAreaInhibited As Boolean
        Dim dNotifyTime As Date
        Dim iAreaInhibitMinutes As Integer
        Dim iAreaInhibit As Integer
        Dim bAreaInDelay As Boolean
        Dim bAreaWeatherInhibit As Boolean
        Dim bMeasuredDelayApplies As Boolean
        Dim bAreaTomorrowInhibit As Boolean
        Dim bAreaDiscreteIsON As Boolean
        Dim bAreaRainInhibit As Boolean
        Dim bWellEmpty As Boolean
        Dim bNotifyPending As Boolean
        Dim bNotValidStart As Boolean
        Dim iStartHour As Integer
        Dim iStartMinute As Integer
        Dim bKeepZoneOn As Boolean
        Dim bSoilDrynessThresholdReached As Boolean
        Dim dNow As Date
        Dim nDelaySeconds As Double
        Dim iTimeSlot As Short
        Dim nStartDuration As Single
        Dim iZoneSeconds As Short
        Dim iZoneNewRunTime As Integer
        Dim bRestartZone As Boolean
        Dim bZoneRunning As Boolean
        Dim dDeviceStartDateTime As Date
        Dim iRunMinutesCurrentCycle As Integer
        Dim iRunSecondsCurrentCycle As Integer
        Dim iRemainingCycles As Integer
        Dim iRemSeconds As Integer
        Dim iMin As Integer
        Dim nMoistureIncrement As Single
        Dim iWater As Integer
        Dim iTmpIndex As Integer
        Dim iFert As Integer
        Dim bDoTurnOnAnyArea As Boolean
        Dim bPriorAreaInDelay As Boolean
        Dim iOtherConsiderations As Short
        Dim bTurnZoneOn As Boolean
        Dim bReRun As Boolean
        Dim bZoneTurnOn As Boolean
        Dim iManageArea As Short
        Dim iNewZoneRunTime As Short
        Dim nMultiplier As Single
        Dim bAreaOn As Boolean
        Dim bBooleanLoop As Boolean
        Dim bLoopItemCalc As Boolean
        Dim iLoopExpression As Short
        Dim iZoneOverrideDuration As Short
        Dim bMoistureReading As Boolean
        Dim nAreaCalcMoistureLevel As Single
        Dim iDownToMinZone As Integer
        Dim iDownToMinArea As Short
        Dim iLastOnZone As Short
        Dim iMoistureLevelPercent As Integer
        Dim iCalcMoistureLevelPercent As Integer
        Dim iVirtualZoneMositureLevelPercent As Integer
        Dim bWaterReserved As Boolean
        Dim bOverrideOK As Boolean
        Dim iAreaWaterUsed As Integer
        Dim bTempTankState As Boolean
        Dim nTankLevel As Single

        ' Re-entry guard: a pass started while another is still running, for example from the
        ' recursive re-evaluation at the end, returns immediately. A request made during a pass is
        ' honoured through rtbReEvaluateWaterNow instead.
        If rtbEvaluateWaterNowActive Or Not rtbHSLicenseVerified Then
            Exit Sub
        End If

        Try

            ' Every normal exit and the Catch block clear this flag again, so a failed pass does
            ' not block the next one.
            rtbEvaluateWaterNowActive = True

            sDevName = ""

            iNextTimerInterval = 60

            iMinNextTimerInterval = 60

            ' bOverride is the manual-mode switch read once per pass. Every later branch uses this
            ' snapshot, so a change during the pass takes effect only on the next call.
            bOverride = Rain8Module.Override

            ' A stop request from this device counts only in automatic mode. It is folded into
            ' bTurnOff only after the turn-off loops, so it both stops running zones and blocks
            ' new starts.
            rtbASPStop = hs.isOn(rtsHouseCode & CStr(26)) And Not bOverride

            bDoTurnOn = False

            ' Records the start time of this evaluation for other members of the class; this
            ' method itself measures elapsed time with dTimeLastIteration.
            rtdLastEvaluationTime = Now

            ' Cleared here and set again by the scan below when the number of zones already on
            ' reaches an area's limit. When it is set, the start logic adds no further valves.
            bCycleActiveSequential = False

            iValveOnCountTotal = 0
            iFlowTotal = 0

            sTrigger = ""

            'clear all earlier restriction indications

            For iArea = 0 To rtiAreaUbound

                ' Converts the stored master times into whole minutes still to wait. For example,
                ' a master round-robin time 10 minute boundaries ahead gives 10 - 1 = 9. A time
                ' already in the past gives a negative value, which the following checks clamp to
                ' 0.
                rtiAreaRoundRobinDelay(iArea) = DateDiff(DateInterval.Minute, Now, rtdAreaMasterRoundRobinTime(iArea)) - 1

                rtiAreaInterZoneDelay(iArea) = DateDiff(DateInterval.Minute, Now, rtdAreaMasterInterZoneTime(iArea)) - 1

                If rtiAreaRoundRobinDelay(iArea) < 0 Then
                    rtiAreaRoundRobinDelay(iArea) = 0
                End If

                If rtiAreaInterZoneDelay(iArea) < 0 Then

                    rtiAreaInterZoneDelay(iArea) = 0

                End If

                ' An area counts as cycling when any of its zone devices is on. For sequential
                ' areas (sequence 0) the same scan also counts valves that are on against the
                ' area's maximum.
                rtbAreaCycleActive(iArea) = False

                For iZoneTest = 0 To rtiZoneUbound

                    If rtiZoneArea(iZoneTest) = iArea Then

                        If hs.isOn(rtsZoneDeviceCode(iZoneTest)) Then

                            rtbAreaCycleActive(iArea) = True

                            ' For sequence 0 the count runs across all areas, because
                            ' iValveOnCountTotal is not reset per area. For example, with two
                            ' valves on in area 0 and rtiAreaMaxZonesOn(1) = 2, the check for area
                            ' 1 is already satisfied on its first on zone. Other sequences stop at
                            ' the first on zone, since only the active flag is needed.
                            If rtiAreaSequence(iArea) = 0 Then

                                If rtbCountOrVolume(iArea) = False Then

                                    iValveOnCountTotal = iValveOnCountTotal + 1

                                    If iValveOnCountTotal >= rtiAreaMaxZonesOn(iArea) Then

                                        bCycleActiveSequential = True

                                        Exit For

                                    End If

                                End If

                            Else

                                Exit For

                            End If

                        End If

                    End If

                Next

                ' dAreaNow is taken per area but within microseconds of each other, so all areas
                ' in one pass share effectively the same reference time.
                dAreaNow(iArea) = Now

                'reset totals
                iValveOnCount(iArea) = 0
                iAreaStartFlow(iArea) = 0

                bAreaMinDaysInhibit(iArea) = False

            Next

            ' Both totals are cleared again because they are recounted after the turn-off stage,
            ' when fewer valves may be on.
            iValveOnCountTotal = 0
            iFlowTotal = 0

            rtbMinDaysBetweenWater = False

            bMinDaysBetweenWater = False

            ' Builds the minimum-days flags. Any zone for which OtherConsideration returns 1 marks
            ' its area, and any marked area sets bMinDaysBetweenWater, which then suspends most
            ' calendar and weather restrictions below. Zones with a negative area are skipped.
            For iZone = 0 To rtiZoneUbound

                bZoneTurnedOff(iZone) = False

                iArea = rtiZoneArea(iZone)

                If iArea >= 0 Then

                    ' VB's Or evaluates both sides, so OtherConsideration is called for every
                    ' assigned zone even after its area is already flagged.
                    bAreaMinDaysInhibit(iArea) = bAreaMinDaysInhibit(iArea) Or OtherConsideration(iZone, iArea) = 1

                    bMinDaysBetweenWater = bMinDaysBetweenWater Or bAreaMinDaysInhibit(iArea)

                End If

            Next

            bTurnOff = False

            iArea = 0

            ' Resets the per-area turn-off and fertilizer request flags before any restriction is
            ' examined, so nothing from the previous pass carries over.
            Do Until iArea > rtiAreaUbound

                bTurnOffArea(iArea) = False

                rtbAreaFertValveRequestedOn(iArea) = False

                rtbAreaFertValveRequestedOff(iArea) = False

                iArea = iArea + 1
            Loop

            ' The override state is displayed before any restriction is checked, so the indicator
            ' is current even if a later step throws.
            FormatHTML(91, "", bOverride)

            ' True only on the first pass after override turns on: the previous mode is still auto
            ' here, and the next statement records the new mode. For example, auto then override
            ' gives True once; on the following pass rtbPreviousModeIsAuto is already False, so it
            ' gives False.
            bTransitionToManualMode = rtbPreviousModeIsAuto And bOverride

            rtbPreviousModeIsAuto = Not bOverride

            ' Debug output lists every zone's manual-enable flag, followed by the mode and stop
            ' flags that drive the transition logic.
            If rtbDebugLog Then

                sTmp = "ManualEnable="

                For iLoop = 0 To rtiZoneUbound
                    sTmp = sTmp & CStr(rtbZoneManualEnable(iLoop)) & ","
                Next

                hsWritelog("dalraTo Debug", sTmp & " Override=" & CStr(bOverride) & ", ASPStop=" & CStr(rtbASPStop) & ", bTransitionToManualMode=" & CStr(bTransitionToManualMode))

            End If

            'test for each zone being turned off (first)

            If Not bOverride Or rtbPreviousModeIsAuto = True Then

                ' Because rtbPreviousModeIsAuto was just set to Not bOverride, both halves of the
                ' enclosing test are equal, and this loop runs only in automatic mode. It clears
                ' every pending turn-on request so the start stage rebuilds them from scratch.
                For iZone = 0 To rtiZoneUbound

                    rtbZoneTurnOn(iZone) = False

                    iArea = rtiZoneArea(iZone)

                    ' A zone without a valid area is indexed as area 0 here, so the time-slot
                    ' lookup cannot go out of range.
                    If iArea < 0 Or iArea > 7 Then

                        iArea = 0

                    End If

                    iTimeSlot = rtiAreaTimeSlot(iArea)

                    ' A zone with no scheduled time for the area's current slot is marked as
                    ' already watered, so it never becomes a start candidate. For example, 0
                    ' minutes and 0 seconds gives 0. Likewise, a next-start duration factor of 0
                    ' gives 0 even for a 20-minute zone.
                    If (rtiZoneDurationMonth(iTimeSlot, iZone) + rtiZoneDurationMonthSeconds(iTimeSlot, iZone)) * rtnAreaNextStartDuration(iArea) <= 0 Then

                        rtbZoneWateredToday(iZone) = True

                    End If

                Next

            End If

            'grow season restriction
            If hs.isOn(rtsHouseCode & CStr(19)) Then

                ' Each site restriction follows the same pattern. In override mode it only updates
                ' the display; in automatic mode it sets bTurnOff and appends a comma-prefixed tag
                ' to sTrigger, which feeds only the debug log.
                If Not bOverride Then

                    If rtbLogRestrictions = True Then

                        ' A notice goes out only when no inhibit was active on the previous pass
                        ' (bInhibitActive is recomputed later in this pass). Later restrictions
                        ' also require that no earlier one fired in this pass, so only the onset
                        ' of the first active restriction is announced.
                        If bInhibitActive = False Then

                            rtiLastRestriction = 19

                            NotifyRestriction(rtsStatusDevices(18))

                        End If

                    End If

                    bTurnOff = True

                    sTrigger = sTrigger & Chr(44) & "Setup"

                End If

            End If

            ' With Visual Basic's default Sunday start, Weekday returns 1 for Sunday through 7 for
            ' Saturday, so iDayOfWeek runs 0 to 6. It is computed from dToday rather than Now.
            iDayOfWeek = Weekday(dToday) - 1

            ' The day-of-week rule, like the other calendar and weather rules below, is ignored
            ' while any area is under a minimum-days consideration.
            If rtbAreaDontDayofWeek(iDayOfWeek) And Not bMinDaysBetweenWater Then

                If Not bOverride Then

                    If rtbLogRestrictions = True And Not bTurnOff Then

                        If bInhibitActive = False Then

                            rtiLastRestriction = 2

                            NotifyRestriction(rtsStatusDevices(1))

                        End If

                    End If

                    bTurnOff = True

                    sTrigger = sTrigger & Chr(44) & "DayOfWeek"

                End If

                ' The indicator reflects whether the rule matches today, even in override mode,
                ' where the rule is not enforced.
                FormatHTML(2, "", True)

            Else

                FormatHTML(2, "", False)

            End If

            ' Even and odd refer to the day of the month. For example, the 14th gives 14 Mod 2 = 0
            ' (even), and the 31st is odd, so the 31st and the 1st of the next month are both odd
            ' days.
            If dToday.Day Mod 2 = 0 Then

                If rtbDontEvenDays And Not bMinDaysBetweenWater Then
                    If Not bOverride Then
                        If rtbLogRestrictions = True And Not bTurnOff Then
                            If bInhibitActive = False Then

                                rtiLastRestriction = 8

                                NotifyRestriction(rtsStatusDevices(7))

                            End If
                        End If
                        bTurnOff = True
                        sTrigger = sTrigger & Chr(44) & "EvenOdd"
                    End If
                    FormatHTML(8, "", True)
                Else
                    FormatHTML(8, "", False)
                End If

            Else

                ' On odd days the same restriction number and status device as the even-day case
                ' are used, so both cases share one notice and one indicator.
                If rtbDontOddDays And Not bMinDaysBetweenWater Then
                    If Not bOverride Then
                        If rtbLogRestrictions = True And Not bTurnOff Then
                            If bInhibitActive = False Then

                                rtiLastRestriction = 8

                                NotifyRestriction(rtsStatusDevices(7))

                            End If
                        End If
                        bTurnOff = True
                    End If
                    FormatHTML(8, "", True)
                Else
                    FormatHTML(8, "", False)
                End If

            End If

            ' -1 means no temporary restriction. The wind check below may set it to 7 and the
            ' temperature check to 21; when both apply, temperature wins because it runs later.
            rtiTemporaryRestriction = -1

            ' A window of 0 minutes falls back to a 20-minute average, so AverageWind always
            ' receives a positive window.
            If rtiDontWindMinutes = 0 Then
                iAverageWindLast = AverageWind(20)
            Else
                iAverageWindLast = AverageWind(rtiDontWindMinutes)
            End If

            ' The averaged wind is shown on every pass. The display is marked enabled only when a
            ' wind source field is configured.
            FormatHTML(63, CStr(iAverageWindLast), sWindField <> "")

            ' When the averaging window setting differs from the stored previous value, the
            ' display device is renamed to show the window. The HS3 API sets the name through oHS;
            ' otherwise the name property of the device object is set directly.
            If rtiDontWindMinutes <> rtiPreviousWindMinutes Then

                iDevRef = hs.DeviceExists(rtsHouseCode & CStr(63))

                If iDevRef <> -1 Then

                    lDeviceRef = hs.GetDevice(iDevRef)

                    If HS3 Then

                        oHS.Device_name(lDeviceRef) = "Average Wind for " & CStr(rtiDontWindMinutes) & " Mins"

                    Else

                        lDeviceRef.name = "Average Wind for " & CStr(rtiDontWindMinutes) & " Mins"

                    End If

                End If

            End If

            ' A non-empty speed string enables the rule, while the numeric rtiDontWindSpeed is the
            ' limit. The average must be strictly greater, so an average equal to the limit still
            ' allows watering.
            If rtsDontWindSpeed <> "" And Not bMinDaysBetweenWater Then
                If iAverageWindLast > rtiDontWindSpeed Then
                    rtiTemporaryRestriction = 7
                    If Not bOverride Then
                        If rtbLogRestrictions = True And Not bTurnOff Then
                            If bInhibitActive = False Then

                                rtiLastRestriction = 7

                                NotifyRestriction(rtsStatusDevices(6))

                            End If
                        End If
                        bTurnOff = True
                        sTrigger = sTrigger & Chr(44) & "Wind"
                    End If
                    FormatHTML(7, "", True)
                Else
                    FormatHTML(7, "", False)
                End If
            Else
                FormatHTML(7, "", False)
            End If

            '***SHOULD ZONE CYCLE? (Manual and Automatic)
            If rtsDontTemperature <> "" And Not bMinDaysBetweenWater Then
                ' Watering is stopped only when the temperature is strictly below the configured
                ' minimum; equal temperatures pass.
                If rtiTemperature < rtiDontTemperature Then
                    rtiTemporaryRestriction = 21
                    If Not bOverride Then
                        If rtbLogRestrictions = True And Not bTurnOff Then
                            If bInhibitActive = False Then

                                rtiLastRestriction = 21

                                NotifyRestriction(rtsStatusDevices(20))

                            End If
                        End If
                        bTurnOff = True
                        sTrigger = sTrigger & Chr(44) & "Temperature"
                    End If
                    FormatHTML(21, "", True)
                Else
                    FormatHTML(21, "", False)
                End If

            Else
                FormatHTML(21, "", False)
            End If

            If rtbForecastWithin And Not bMinDaysBetweenWater Then

                ' The forecast is requested from day 0 across rtiForecastWithinDays days and
                ' compared against rtnForecastForInchesNext; it stops watering only when strictly
                ' greater.
                nForecast = ForecastedRainProbability(0, rtiForecastWithinDays)

                If nForecast > rtnForecastForInchesNext Then
                    If Not bOverride Then
                        If rtbLogRestrictions = True And Not bTurnOff Then
                            If bInhibitActive = False Then

                                rtiLastRestriction = 4

                                NotifyRestriction(rtsStatusDevices(3))

                            End If
                        End If
                        bTurnOff = True
                        sTrigger = sTrigger & Chr(44) & "ForecastWithin"
                    End If
                    FormatHTML(4, "", True)
                Else
                    FormatHTML(4, "", False)
                End If
            Else
                FormatHTML(4, "", False)
            End If

            If rtbForecastWithinLast And Not bMinDaysBetweenWater Then

                ' Rain already recorded over the last rtiForecastWithinLastDays days is compared
                ' with its own threshold; only a strictly greater total stops watering.
                If ForecastedOldRain(rtiForecastWithinLastDays) > rtnForecastForInchesPrior Then
                    If Not bOverride Then
                        If rtbLogRestrictions = True And Not bTurnOff Then
                            If bInhibitActive = False Then

                                rtiLastRestriction = 5

                                NotifyRestriction(rtsStatusDevices(4))

                            End If
                        End If
                        bTurnOff = True
                        sTrigger = sTrigger & Chr(44) & "ForecastLast"
                    End If
                    FormatHTML(5, "", True)
                Else
                    FormatHTML(5, "", False)
                End If
            Else
                FormatHTML(5, "", False)
            End If

            If rtbETDont And Not bMinDaysBetweenWater Then

                ' Stops watering when the day's maximum evapotranspiration is below the configured
                ' level, meaning the soil is losing little water.
                If rtnMaxDailyET < rtnETDontLevel Then
                    If Not bOverride Then
                        If rtbLogRestrictions = True And Not bTurnOff Then
                            If bInhibitActive = False Then

                                rtiLastRestriction = 24

                                NotifyRestriction(rtsStatusDevices(23))

                            End If
                        End If
                        bTurnOff = True
                        sTrigger = sTrigger & Chr(44) & "ET"
                    End If
                    FormatHTML(24, "", True)

                Else

                    FormatHTML(24, "", False)

                End If
            Else
                FormatHTML(24, "", False)
            End If

            'If rain today is above threshold, prevent schedules from being started
            If rtbForecastWithinToday And Not bMinDaysBetweenWater Then

                ' The rain sensor's current string is converted with InternationalDecimal before
                ' the comparison, so today's rain must strictly exceed the limit to stop new
                ' starts.
                If InternationalDecimal(rtoRainSensor.Current) > rtnForecastForInchesToday Then
                    If Not bOverride Then
                        If rtbLogRestrictions = True And Not bTurnOff Then
                            If bInhibitActive = False Then

                                rtiLastRestriction = 6

                                NotifyRestriction(rtsStatusDevices(5))

                            End If
                        End If

                        sTrigger = sTrigger & Chr(44) & "Rain"

                        bTurnOff = True
                    End If
                    FormatHTML(6, "", True)
                Else
                    FormatHTML(6, "", False)

                End If

            Else

                FormatHTML(6, "", False)

            End If

            ' The water-use limit is not gated by bMinDaysBetweenWater, so it still applies to
            ' areas under a minimum-days rule.
            If rtbWaterUseExceeded Then

                If Not bOverride Then

                    If rtbLogRestrictions = True And Not bTurnOff Then

                        If bInhibitActive = False Then

                            rtiLastRestriction = 27

                            NotifyRestriction(rtsStatusDevices(26))

                        End If

                    End If

                    sTrigger = sTrigger & Chr(44) & "Water"

                    bTurnOff = True

                End If

                FormatHTML(27, "", True)

            Else

                FormatHTML(27, "", False)

            End If

            ' The tank rule applies only when a tank maximum is configured and the enabling device
            ' is off. It shares restriction number 27 and its indicator with the water-use rule
            ' above. The notice and indicator are further gated by a second device, but bTurnOff
            ' is set regardless.
            If rtiWaterTankLevelMax > 0 And Not hs.isOn(rtsHouseCode & CStr(62)) Then
                If Not bOverride Then
                    sTrigger = sTrigger & Chr(44) & "Tank"
                    If Not hs.isOn(rtsHouseCode & CStr(27)) Then

                        FormatHTML(27, "", True)

                        If rtbLogRestrictions = True And Not bTurnOff Then

                            If bInhibitActive = False Then

                                rtiLastRestriction = 27

                                NotifyRestriction(rtsStatusDevices(26))

                            End If

                        End If

                    End If
                    ' Set after the notice, as for every other restriction (set before it, the
                    ' empty tank was never reported).
                    bTurnOff = True
                End If

            Else

                FormatHTML(27, "", False)

            End If

            ' FormatDontVirtualDevice is evaluated on every pass, including in override, because
            ' And does not short-circuit; only the restriction itself is limited to automatic
            ' mode.
            If FormatDontVirtualDevice() And Not bOverride Then
                If rtbLogRestrictions = True And Not bTurnOff Then

                    If bInhibitActive = False Then

                        rtiLastRestriction = 9

                        NotifyRestriction(rtsStatusDevices(8))

                    End If

                End If

                bTurnOff = True

                sTrigger = sTrigger & Chr(44) & "VirtualDevice"
            End If

            ' The seasonal shutdown has no override test, so it blocks watering in manual mode as
            ' well.
            If rtbNotInSeason Then
                'Text Seasonal Shut Down
                If rtbLogRestrictions = True And Not bTurnOff Then

                    If bInhibitActive = False Then

                        rtiLastRestriction = 20

                        NotifyRestriction(rtsStatusDevices(19))

                    End If

                End If

                bTurnOff = True

                sTrigger = sTrigger & Chr(44) & "SeasonalShutdown"

            End If

            ' SetSyring runs only when no site restriction was found so far. The permitted-hours
            ' check comes after it, so hours alone do not suppress it.
            If Not bTurnOff Then

                SetSyring()

            End If

            ' A nonzero result from BetweenHours blocks watering in automatic mode. bBetweenHours
            ' is kept separately because the indicator below must show this rule on its own, not
            ' the combined bTurnOff.
            If BetweenHours(Now) <> 0 And Not bOverride And Not bMinDaysBetweenWater Then

                If rtbLogRestrictions = True And Not bTurnOff Then

                    If bInhibitActive = False Then

                        rtiLastRestriction = 3

                        NotifyRestriction(rtsStatusDevices(2))

                    End If

                End If

                bTurnOff = True

                sTrigger = sTrigger & Chr(44) & "BetweenHours"

                bBetweenHours = True

            Else

                bBetweenHours = False

            End If

            FormatHTML(3, "", bBetweenHours)

            '***
            '*** SECOND PRIORITY - AREA LEVEL
            '***

            bAreaInhibitLogged = False
            bAnyAreaInhibited = False

            ' End of the notification window: rtdNotificationTime plus rtiNotifyMinutes - 1
            ' minutes. For example, a notice at 06:00 with 5 minutes gives 06:04, and areas stay
            ' inhibited until then. The reset value of 1/1/2000 puts the window far in the past,
            ' so nothing is pending.
            dNotifyTime = DateAdd(DateInterval.Minute, rtiNotifyMinutes - 1, rtdNotificationTime)

            For iArea = 0 To rtiAreaUbound

                ' The per-area reason text, run-to-completion flag and inhibit flag are reset for
                ' all eight areas, including unused ones, because later loops read them for every
                ' area.
                sAreaReasonText(iArea) = ""
                bRunToCompletion(iArea) = False
                bThisAreaInhibited(iArea) = False

                If rtbAreaIsUsed(iArea) Then

                    ' The time-based inhibit is skipped only while the area's continue-started
                    ' setting is nonzero and the area's status device is on, so an area already
                    ' running can finish. AreaInhibit returns minutes to wait, and an active round
                    ' robin cancels that delay.
                    If rtiAreaContinueStartedArea(iArea) = 0 Or Not hs.isOn(rtsHouseCode & CStr(45 + iArea)) Then

                        iAreaInhibitMinutes = AreaInhibit(iArea, Now, rtiAreaDelayedETStartState(iArea) <> 2, -1)

                        bAreaInDelay = iAreaInhibitMinutes > 0 And Not RoundRobinActive(iArea, bAreaDelay(iArea))

                    Else

                        bAreaInDelay = False

                    End If

                    sWrkValue = ""

                    bAreaWeatherInhibit = False

                    bMeasuredDelayApplies = False

                    bAreaTomorrowInhibit = False

                    bWellEmpty = False

                    ' A discrete sensor with Source 0 is treated as not configured and never
                    ' inhibits; its display is cleared when the target device is not off. When
                    ' configured, the area is inhibited while the device is not off, or, with the
                    ' virtual-device option set, while it is not on.
                    With rtoAreaDiscreteSensor(iArea)

                        If .Source <> 0 Then

                            'sets on if device turns off
                            If rtbAreaVirtualDeviceEnableOption(iArea) = False Then

                                bAreaDiscreteIsON = Not hs.isOff(.TargetDC)

                            Else

                                bAreaDiscreteIsON = Not hs.isOn(.TargetDC)

                            End If

                        Else

                            bAreaDiscreteIsON = False

                            If Not hs.isOff(.TargetDC) Then

                                FormatHTML(.index, "0", False)

                            End If

                        End If

                    End With

                    ' The per-area checks below are all computed first, then combined into one
                    ' inhibit decision, so the reason text can list every cause that applies.
                    bAreaRainInhibit = AreaRainInhibit(iArea)

                    rtiAreaTemporaryRestriction(iArea) = -1

                    ' Both the per-area wind window and the speed must parse to positive numbers;
                    ' either left blank or zero disables the area wind check.
                    If Database.ValNum(rtsAreaDontWindMinutes(iArea)) > 0 And Database.ValNum(rtsAreaDontWindSpeed(iArea)) > 0 Then

                        If AverageWind(CInt(Val(rtsAreaDontWindMinutes(iArea)))) > CShort(Val(rtsAreaDontWindSpeed(iArea))) Then

                            bAreaWeatherInhibit = True

                            rtiAreaTemporaryRestriction(iArea) = 7

                        End If

                    End If

                    ' The area temperature check runs after the wind check, so when both apply,
                    ' the area's temporary restriction ends as 21.
                    If rtsAreaDontTemperature(iArea) <> "" Then

                        If rtiTemperature < CShort(Val(rtsAreaDontTemperature(iArea))) Then
                            bAreaWeatherInhibit = True
                            rtiAreaTemporaryRestriction(iArea) = 21
                        End If

                    End If

                    ' WellEmpty is consulted only when both the maximum on-duration and the
                    ' minimum recharge time are filled in.
                    If rtsAreaMaxOnDuration(iArea) <> "" And rtsAreaMinRechargeTime(iArea) <> "" Then

                        bWellEmpty = WellEmpty(iArea)

                    End If

                    ' The tomorrow inhibit applies only when the shared device is on and the area
                    ' has opted in through rtbAreaAllowTomorrowInhibit.
                    If hs.isOn(rtsHouseCode & CStr(22)) Then

                        bAreaTomorrowInhibit = rtbAreaAllowTomorrowInhibit(iArea)

                    End If

                    'check for discrete sensor 
                    If rtiAreaControlStrategy(iArea) = rtiMEASURED Then

                        ' For measured-moisture areas that are not running and have no pending
                        ' delay (1/1/2050 is the 'no delay' value), a recent turn-off imposes a
                        ' soaking period. For example, with a 30-minute hysteresis and a last
                        ' change 12 minutes ago, the area is inhibited.
                        If Not (hs.isOn(rtsHouseCode & CStr(45 + iArea)) Or bAreaDelay(iArea) Or dAreaTimeDelayIsOver(iArea) > Now And dAreaTimeDelayIsOver(iArea) <> #1/1/2050#) Then

                            '*** JUST TURNED OFF CODE
                            If DateDiff(DateInterval.Minute, hs.DeviceLastChange(rtsHouseCode & CStr(45 + iArea)), Now) < rtiAreaMeasuredHysteresis(iArea) Then

                                bMeasuredDelayApplies = True

                            End If

                        End If

                    End If

                    bNotifyPending = dNotifyTime > Now

                    ' An invalid start time counts only for areas that have zones defined, so
                    ' empty areas are not reported as inhibited.
                    bNotValidStart = rtiAreaZonesDefined(iArea) > 0 And Not ValidStartTime(iArea, True)

                    ' rtiAreaNextStartTime is minutes after midnight. For example, 425 gives hour
                    ' 7 and minute 5; the minute is zero-padded to "05", and the last two
                    ' characters are kept, producing "7:05".
                    iStartHour = rtiAreaNextStartTime(iArea) \ 60
                    iStartMinute = rtiAreaNextStartTime(iArea) - iStartHour * 60
                    sStartMinute = "0" & iStartMinute.ToString()
                    sStartTime = CStr(iStartHour) & ":" & sStartMinute.Substring(sStartMinute.Length - 2)

                    ' A zone still owed a carried-over run overrides the invalid start time for
                    ' its whole area, so that run can proceed outside the normal start window.
                    If rtbCarryover Then

                        If bNotValidStart Then

                            For iZone = 0 To rtiZoneUbound

                                If rtiZoneArea(iZone) = iArea Then

                                    If rtbZoneCarryover(iZone) Then

                                        bNotValidStart = False

                                        Exit For

                                    End If

                                End If

                            Next

                        End If

                    End If

                    ' A minimum-days consideration on the area cancels every area inhibit at once.
                    ' Otherwise any single cause inhibits the area.
                    If (bNotifyPending Or bAreaTomorrowInhibit Or bNotValidStart Or bAreaWeatherInhibit Or bAreaInDelay Or bWellEmpty Or bAreaDelay(iArea) Or bMeasuredDelayApplies Or bAreaRainInhibit Or bAreaDiscreteIsON) And Not bAreaMinDaysInhibit(iArea) Then

                        sTmp = ""

                        bThisAreaInhibited(iArea) = True

                        ' Weather goes into sWrkValue as a prefix without a comma. The other
                        ' causes are each appended with a leading comma, which is removed once all
                        ' are collected.
                        If bAreaWeatherInhibit Then
                            sWrkValue = "Weather "
                        End If

                        If bAreaRainInhibit Then
                            sTmp = sTmp & ",Rain"
                        End If

                        If bNotValidStart Then
                            sTmp = sTmp & ",Start " & sStartTime & " "
                        End If

                        If bNotifyPending Then
                            sTmp = sTmp & ",Notify "
                        End If

                        If bAreaInDelay Then
                            sTmp = sTmp & ",Time " & CStr(iAreaInhibitMinutes) & " mins "
                        End If

                        If bWellEmpty Then
                            sTmp = sTmp & ",Water "
                        End If

                        If bMeasuredDelayApplies Then
                            sTmp = sTmp & ",Soaking "
                        End If

                        If bAreaTomorrowInhibit Then
                            sTmp = sTmp & ",Today "
                        End If

                        If bAreaDiscreteIsON Then
                            sTmp = sTmp & ",Discrete "
                        End If

                        ' The delay shown is the larger of the two master delays.
                        ' dAreaTimeDelayIsOver is set that many minutes plus 30 seconds ahead; for
                        ' example, 10 minutes gives 630 seconds from now.
                        If bAreaDelay(iArea) Then

                            If rtiAreaMasterRoundRobinDelay(iArea) >= rtiAreaMasterInterZoneDelay(iArea) Then
                                sDelayMinutes = CStr(rtiAreaMasterRoundRobinDelay(iArea))
                            Else
                                sDelayMinutes = CStr(rtiAreaMasterInterZoneDelay(iArea))
                            End If

                            sTmp = sTmp & ",Delay " & sDelayMinutes & " mins "

                            dAreaTimeDelayIsOver(iArea) = DateAdd(DateInterval.Second, CDbl(sDelayMinutes) * 60 + 30, Now)

                        End If

                        If sTmp <> "" AndAlso sTmp.Substring(0, 1) = "," Then
                            sTmp = sTmp.Substring(1)
                        End If

                        ' bAreaDelay is consumed here and is set again only by the start stage
                        ' when the area is still waiting. This way a delay inhibits the area for
                        ' one pass at a time.
                        bAreaDelay(iArea) = False

                        ' In override mode the area is reported as inhibited but its zones are not
                        ' forced off.
                        If Not bOverride Then
                            bTurnOffArea(iArea) = True
                        End If

                        ' Reason text slots 11 to 18 hold areas 0 to 7; the displayed area number
                        ' is one-based.
                        gInhibitReasonText(11 + iArea) = "Area " & CStr(iArea + 1) & " " & sWrkValue & sTmp

                        sAreaReasonText(iArea) = sWrkValue & sTmp

                        ' Only the first inhibited area in a pass can raise a notice, and only if
                        ' it is not already the last restriction reported. A site restriction in
                        ' this pass suppresses area notices entirely.
                        If rtbLogRestrictions = True And Not bTurnOff Then

                            If Not bAreaInhibitLogged Then

                                If bInhibitActive = False And rtiLastRestriction <> 11 + iArea Then

                                    rtiLastRestriction = 11 + iArea

                                    NotifyRestriction("Inhibit " & sWrkValue & sTmp & "Area " & CStr(iArea + 1))

                                End If

                            End If

                            ' Set even when no notice went out, which stops later areas from
                            ' notifying in this pass and keeps rtiLastRestriction from being
                            ' cleared below.
                            bAreaInhibitLogged = True

                        End If

                        FormatHTML(11 + iArea, "", True)

                        bAnyAreaInhibited = True

                    Else

                        FormatHTML(11 + iArea, "", False)

                    End If

                End If

            Next

            ' Finishing a started zone is honoured only in automatic mode; it lets a running zone
            ' complete despite a restriction.
            bKeepZoneOn = rtbFinishStatedZone And Not bOverride

            Dim bAreaKeepZoneOn(7) As Boolean

            iArea = 0

            ' Per-area keep-on uses the option before it is narrowed below: the area must be
            ' inhibited and its status device on. Such areas are skipped by the start stage.
            Do While iArea < 8
                bAreaKeepZoneOn(iArea) = bKeepZoneOn And bThisAreaInhibited(iArea) And hs.isOn(rtsHouseCode & CStr(45 + iArea))
                iArea = iArea + 1
            Loop

            bSoilDrynessThresholdReached = hs.isOn(rtsHouseCode & CStr(53))

            ' At site level a running zone is kept on only when a site restriction exists and the
            ' shared threshold device is on; otherwise site restrictions switch zones off.
            bKeepZoneOn = bKeepZoneOn And bTurnOff And bSoilDrynessThresholdReached

            bSiteInhibitActive = bTurnOff

            ' bInhibitActive carries into the next pass, where it stops repeated notices for a
            ' restriction that is still in force.
            bInhibitActive = bAnyAreaInhibited Or bSiteInhibitActive

            ' Clearing the last restriction when nothing is inhibited lets the next restriction
            ' that appears raise a fresh notice.
            If Not bTurnOff And Not bAreaInhibitLogged And Not bMinDaysInhibitLastIteration Then

                rtiLastRestriction = -1

            End If

            bMinDaysInhibitLastIteration = False

            For iZone = 0 To rtiZoneUbound

                ' In override mode the cycle target moisture is full saturation. With the
                ' manual-soil option it stays at the zone's current calculated level instead, so
                ' manual runs do not raise the moisture estimate.
                If bOverride Then

                    If Not rtbManualSoil Then

                        rtnZoneMoistureWhenCycleDone(iZone) = rtnSaturationInches100Percent

                    Else

                        rtnZoneMoistureWhenCycleDone(iZone) = rtnZoneCalculatedMoistureLevel(iZone)

                    End If
                End If

                If rtiZoneArea(iZone) >= 0 Then

                    iArea = rtiZoneArea(iZone)

                    ' The previous value is kept because the run-time stage treats a zone of an
                    ' area switched off last pass as not running.
                    bAreaZonePriorTurnOff(iArea) = bAreaZoneTurnOff(iArea)

                    ' And binds tighter than Or, so this reads (not keeping zones on and a site or
                    ' area turn-off) or the zone is leaving manual control. The exit-manual case
                    ' applies even when keep-on is set.
                    If Not bKeepZoneOn And (bTurnOff Or bTurnOffArea(iArea)) Or rtbZoneExitManualControl(iZone) Then

                        If rtbDebugLog Then
                            hsWritelog("dalraTo Debug", "Transition out of Manual Zone " & CStr(iZone) & ", Area=" & CStr(iArea) & ", OnStatus=" & CStr(hs.isOn(rtsZoneDeviceCode(iZone))) & ", ExitManual=" & CStr(rtbZoneExitManualControl(iZone)) & ", bTurnoff=" & CStr(bTurnOff) & ", AreaInhibitText=" & sAreaReasonText(iArea) & ", SiteInhibitText=" & sTrigger & ", bKeepZoneOn=" & CStr(bKeepZoneOn))
                        End If

                        bAreaZoneTurnOff(iArea) = True

                        ' The area's fertilizer device is turned off for any zone that meets the
                        ' turn-off condition, whether or not that zone is currently on.
                        If iArea >= 0 And iArea < 8 Then

                            If rtsAreaFertDeviceCode(iArea) <> "" Then

                                If Not hs.isOff(rtsAreaFertDeviceCode(iArea)) Then

                                    SendFertCommand(rtsAreaFertDeviceCode(iArea), "OFF", iArea)

                                End If

                            End If

                        End If

                        If hs.isOn(rtsZoneDeviceCode(iZone)) Then

                            ' A zone leaving manual control gets its automatic watered-today state
                            ' back and its run time cleared, so automatic scheduling resumes from
                            ' where it stood.
                            If rtbZoneExitManualControl(iZone) Then

                                SyringOff(iZone)

                                rtbZoneWateredToday(iZone) = rtbZoneAutoWateredToday(iZone)
                                rtnZoneRunTime(iZone) = 0

                            End If

                            ' The valve-protect device is switched off before the zone valve,
                            ' unless it is the zone's own device.
                            If rtsValveProtectDevice <> "" And rtsValveProtectDevice <> rtsZoneDeviceCode(iZone) And hs.isOn(rtsValveProtectDevice) Then

                                hs.ExecX10NoLog(rtsValveProtectDevice, "OFF", 0)

                                SaveDeviceToDB(rtsValveProtectDevice)

                            End If

                            bZoneTurnedOff(iZone) = True

                            SendValveCommand(iZone, "off", bOverride, 0)

                            If iArea >= 0 And iArea < 8 Then

                                ' The inter-zone delay is armed from this moment. The next pass
                                ' derives the remaining wait from rtdAreaMasterInterZoneTime.
                                rtiAreaInterZoneDelay(iArea) = rtiAreaMasterInterZoneDelay(iArea)

                                rtdAreaMasterInterZoneTime(iArea) = Now

                                Pump("off", iArea)

                            End If

                            AddAction(rtsZoneDeviceCode(iZone), "off", 0, 2)

                        End If

                    Else

                        bAreaZoneTurnOff(iArea) = False

                    End If

                End If

            Next

            'manage only all appropriate zones based on control type
            For iZone = 0 To rtiZoneUbound

                ' Second turn-off sweep, for switching into manual mode, an explicit stop request,
                ' or a site or area restriction. The zone in rtiX10CommandedZone is left alone,
                ' and rtiX10CommandedZone is cleared after the sweep, so the exemption lasts one
                ' pass.
                iArea = rtiZoneArea(iZone)

                If iArea >= 0 And iArea < 8 Then

                    If bTransitionToManualMode Or rtbASPStop Or Not bKeepZoneOn And (bTurnOff Or bTurnOffArea(iArea)) Then

                        If rtiX10CommandedZone <> iZone Then

                            If hs.isOn(rtsZoneDeviceCode(iZone)) Then

                                If rtbDebugLog Then
                                    hsWritelog("dalraTo Debug", "Transition out of Auto Zone " & CStr(iZone))
                                End If

                                If rtsValveProtectDevice <> "" And rtsValveProtectDevice <> rtsZoneDeviceCode(iZone) And hs.isOn(rtsValveProtectDevice) Then

                                    hs.ExecX10NoLog(rtsValveProtectDevice, "OFF", 0)

                                    SaveDeviceToDB(rtsValveProtectDevice)

                                End If

                                bZoneTurnedOff(iZone) = True

                                SendValveCommand(iZone, "off", bOverride, 0)

                                ' Unlike the first sweep, the fertilizer device is turned off here
                                ' only for zones that have a fertilizer factor.
                                If rtsAreaFertDeviceCode(iArea) <> "" Then

                                    If Not hs.isOff(rtsAreaFertDeviceCode(iArea)) Then

                                        If rtnZoneFertFactor(iZone) > 0 Then

                                            SendFertCommand(rtsAreaFertDeviceCode(iArea), "OFF", iArea)

                                        End If

                                    End If

                                End If

                                Pump("off", iArea)

                                rtdAreaMasterInterZoneTime(iArea) = Now

                                AddAction(rtsZoneDeviceCode(iZone), "off", 0, 3)

                            End If

                        End If

                    End If

                    ' Runs for every zone with a valid area, so the sequential block is always
                    ' cleared before the run-time stage whenever any zone is assigned.
                    bCycleActiveSequential = False

                End If

            Next

            rtiX10CommandedZone = -1

            ' Folding the stop request in here, after the sweeps, lets it also block the start
            ' stage and the run-time accounting below.
            bTurnOff = bTurnOff Or rtbASPStop

            ' A manual stop holds for one pass only; its flags and indicator are cleared here.
            If rtbASPManualStop Then

                FormatHTML(26, "", False)

                rtbASPStop = False

                rtbASPManualStop = False

            End If

            ' Each per-area list starts with a separator, which Substring(1) removes for the
            ' turn-off flags.
            If rtbDebugLog Then

                sZones = ""
                sReasons = ""
                For iX = 0 To rtiAreaUbound
                    sZones = sZones & "," & CStr(bTurnOffArea(iX))
                    sReasons = sReasons & "|" & sAreaReasonText(iX)
                Next

                hsWritelog("dalraTo Debug", "bKeepZoneOn=" & CStr(bKeepZoneOn) & ", bTurnOff=" & CStr(bTurnOff) & ", bTurnOffArea=" & sZones.Substring(1) & ",dTimeLastIteration=" & CStr(dTimeLastIteration) & ", Transition=" & CStr(bTransitionToManualMode) & ",PrevAutoMode=" & CStr(rtbPreviousModeIsAuto) & ", AverageWind=" & CStr(iAverageWindLast) & ",SiteInhibit=" & sTrigger & ",AreaInhibit=" & sReasons)

            End If

            ' Elapsed seconds since the previous pass: ticks are 100 ns, so dividing by 10,000,000
            ' gives seconds; for example, 615,000,000 ticks give 61.5. The 1/1/2000 value means no
            ' previous pass, and a nominal 60 seconds is used.
            If dTimeLastIteration <> #1/1/2000# Then

                dNow = Now

                nDelaySeconds = (dNow.Ticks - dTimeLastIteration.Ticks) / 10000000L

            Else

                nDelaySeconds = 60

            End If

            dTimeLastIteration = Now

            ' And binds tighter than Or: restrictions without keep-on, or entering manual mode,
            ' skip run-time accounting. Entering manual mode still allows turn-on so manually
            ' enabled zones can start.
            If bTurnOff And Not bKeepZoneOn Or bTransitionToManualMode Then

                For iArea = 0 To rtiAreaUbound

                    rtsAreaCurrentZone(iArea) = ""

                Next

                If bTransitionToManualMode Then

                    bDoTurnOn = True

                    For iArea = 0 To rtiAreaUbound

                        bDoTurnOnByArea(iArea) = True

                    Next

                End If

                For iZone = 0 To rtiZoneUbound

                    rtbZoneToBeWatered(iZone) = False

                Next

            Else

                ' Normal path: turn-on is allowed by default, and each running zone below can
                ' withdraw it until it finishes its cycle.
                bDoTurnOn = True

                For iArea = 0 To rtiAreaUbound

                    bDoTurnOnByArea(iArea) = True

                Next

                ' Snapshot of the pending-zone flags. As zones finish they are struck from it, so
                ' the remaining entries show whether anything is still queued.
                For iZone = 0 To rtiZoneUbound

                    rtbZoneToBeWateredCheck(iZone) = rtbZoneToBeWatered(iZone)

                Next

                For iZone = 0 To rtiZoneUbound

                    iArea = rtiZoneArea(iZone)

                    If iArea >= 0 And iArea <= 7 Then

                        ' A carried-over zone uses the time slot stored with it and the area's
                        ' duration for that slot scaled by rtnDurationFactor, rather than the
                        ' area's current next start.
                        If rtbZoneCarryover(iZone) Then
                            iTimeSlot = rtiZoneCarryoverTimeSlot(iZone)
                            nStartDuration = rtnAreaDurationTime(iArea, iTimeSlot) * rtnDurationFactor
                        Else
                            iTimeSlot = rtiAreaTimeSlot(iArea)
                            nStartDuration = rtnAreaNextStartDuration(iArea)
                        End If

                        ' Both values rely on a round-robin count of at least 1, because the
                        ' scheduled time is split evenly across passes. For example, 12 minutes 30
                        ' seconds, factor 1.0 and 3 passes give 4 minutes and 4*60 + 30/3 = 250
                        ' seconds per pass.
                        iZoneSeconds = CShort(rtiZoneDurationMonth(iTimeSlot, iZone) * nStartDuration / rtiAreaRoundRobinCount(iArea))

                        iZoneNewRunTime = CInt(iZoneSeconds * 60 + CInt(rtiZoneDurationMonthSeconds(iTimeSlot, iZone) * nStartDuration) / rtiAreaRoundRobinCount(iArea))

                        bRestartZone = False

                        dDeviceStartDateTime = rtdZoneDeviceLastChange(iZone)

                        If rtbDebugLog Then

                            hsWritelog("dalraTo Debug", "iZoneDurationHour=" & CStr(iZoneSeconds) & ", Zone=" & CStr(iZone) & "/" & rtsZoneDeviceCode(iZone) & ", iZoneTimeSlot=" & CStr(iTimeSlot) & ", rtiZoneDurationMonth(iZoneTimeSlot, iZone)=" & CStr(rtiZoneDurationMonth(iTimeSlot, iZone)) & ", nAutoDuration=" & CStr(nStartDuration) & ", rtiAreaRoundRobinCount(iArea)=" & CStr(rtiAreaRoundRobinCount(iArea)) & ", rtiZoneRoundRobinCount(iZone)=" & CStr(rtiZoneRoundRobinCount(iZone)) & ", Area=" & CStr(iArea) & ", rtnAreaNextStartDuration(iArea)=" & CStr(rtnAreaNextStartDuration(iArea)) & ", rtiZoneDurationSeconds=" & CStr(iZoneNewRunTime) & ", rtiZoneCumMinutes=" & CStr(rtiZoneCumMinutes(iZone)) & ", rtnZoneCalculatedMoistureLevel(iZone)=" & CStr(rtnZoneCalculatedMoistureLevel(iZone)) & ", rtnZoneRunTime=" & CStr(rtnZoneRunTime(iZone)) & ", DeviceStatus=" & CStr(hs.DeviceStatus(rtsZoneDeviceCode(iZone))) & ", rtbZoneWateredToday(iZone)=" & CStr(rtbZoneWateredToday(iZone)) & ", rtdZoneDeviceLastChange(iZone)=" & CStr(dDeviceStartDateTime) & ", bAreaZonePriorTurnOff(iArea)=" & CStr(bAreaZonePriorTurnOff(iArea)))

                        End If

                        ' A positive accumulated run time means the zone was part-way through a
                        ' cycle. If its area was switched off last pass, it is treated as stopped.
                        If rtnZoneRunTime(iZone) > 0 Then

                            If bAreaZonePriorTurnOff(iArea) Then
                                bZoneRunning = False
                            Else

                                bZoneRunning = True

                                ' A zone that should be running but whose device is off gets its
                                ' start time back-dated by the accumulated run time. For example,
                                ' 300 seconds gives dAreaNow minus 5 minutes. The elapsed time
                                ' then continues from where it stopped.
                                If hs.isOff(rtsZoneDeviceCode(iZone)) Then

                                    ' The elapsed time of this pass is zeroed when the area
                                    ' timestamp lies more than 59 seconds ahead of the clock.
                                    If DateDiff(DateInterval.Second, Now, dAreaNow(iArea)) > 59L Then

                                        nDelaySeconds = 0

                                    End If

                                    dDeviceStartDateTime = DateAdd(DateInterval.Second, -rtnZoneRunTime(iZone), dAreaNow(iArea))
                                    rtdZoneDeviceLastChange(iZone) = dDeviceStartDateTime

                                    ' Comparing two Booleans: a restart is requested when a
                                    ' manually enabled zone is off in override, or a non-manual
                                    ' zone is off in automatic mode.
                                    bRestartZone = hs.isOff(rtsZoneDeviceCode(iZone)) And bOverride = rtbZoneManualEnable(iZone)

                                End If
                            End If

                        ElseIf hs.isOn(rtsZoneDeviceCode(iZone)) Then

                            bZoneRunning = True

                        ElseIf hs.DeviceStatus(rtsZoneDeviceCode(iZone)) = 17 And rtbZoneStartedToday(iZone) And Not rtbZoneWateredToday(iZone) Then

                            ' A device status of 17 on a zone that started today but is not marked
                            ' watered also counts as running.
                            bZoneRunning = True

                        Else

                            bZoneRunning = False

                        End If

                        If bZoneRunning Then

                            iRunMinutesCurrentCycle = DateDiff(DateInterval.Minute, dDeviceStartDateTime, dAreaNow(iArea))

                            iRunSecondsCurrentCycle = DateDiff(DateInterval.Second, dDeviceStartDateTime, dAreaNow(iArea)) 'This is total seconds run in this cycle

                            ' With round robin in automatic mode, the remaining share is
                            ' accumulated run time minus the passes still ahead times the per-pass
                            ' seconds. For example, 600 - (3 - 1) * 250 = 100. When this exceeds
                            ' the time measured from the device start, it is used as the elapsed
                            ' time.
                            If Not bOverride And rtiAreaRoundRobinCount(iArea) > 1 Then

                                iRemainingCycles = CInt(rtnZoneRunTime(iZone)) - (rtiAreaRoundRobinCount(iArea) - rtiZoneRoundRobinCount(iZone)) * iZoneNewRunTime

                            Else

                                iRemainingCycles = CInt(rtnZoneRunTime(iZone))

                            End If

                            If rtbDebugLog Then
                                hsWritelog("dalraTo Debug", "dEffectiveLastChange=" & CStr(dDeviceStartDateTime) & ", dNow(iArea)=" & CStr(dAreaNow(iArea)) & ", rtdZoneDeviceLastChange(iZone)=" & CStr(rtdZoneDeviceLastChange(iZone)) & ", iRunSecondsCurrentCycle=" & CStr(iRemainingCycles))
                            End If

                            If iRemainingCycles > iRunSecondsCurrentCycle Then

                                iRunSecondsCurrentCycle = iRemainingCycles
                                iRunMinutesCurrentCycle = CInt(Int(iRunSecondsCurrentCycle / 60))

                            End If

                            If bOverride Then

                                ' The manual remaining time is the configured minutes and seconds
                                ' minus the elapsed seconds. For example, 10 minutes with 570
                                ' seconds elapsed leaves 30 seconds.
                                iRemSeconds = rtiZoneManualDuration(iZone) * 60 + rtiZoneManualDurationSeconds(iZone) - iRunSecondsCurrentCycle

                                ' Remaining seconds map to minutes rounded up: 1 or less means
                                ' done, under 60 gives 0 minutes and shortens the next timer to
                                ' that many seconds, exactly 60 gives 1, and above 60 gives
                                ' Int(s/60)+1, so 61 gives 2.
                                If iRemSeconds <= 1 Then

                                    iMin = 0

                                    iRemSeconds = 0

                                ElseIf iRemSeconds < 60 Then

                                    iMin = 0

                                    If iNextTimerInterval > iRemSeconds Then

                                        If iRemSeconds < iMinNextTimerInterval Then

                                            iMinNextTimerInterval = iRemSeconds

                                        End If

                                    End If

                                ElseIf iRemSeconds = 60 Then

                                    iMin = 1

                                Else

                                    iMin = Int(iRemSeconds / 60) + 1

                                End If

                                ' Each running zone overwrites both flags, so the zone processed
                                ' last for an area, and last overall for bDoTurnOn, decides
                                ' whether new starts are allowed.
                                bDoTurnOnByArea(iArea) = iRemSeconds <= 0

                                bDoTurnOn = bDoTurnOnByArea(iArea)

                                If rtbDebugLog Then

                                    hsWritelog("dalraTo Debug", "bDoTurnOn=" & CStr(bDoTurnOn) & ", Zone=" & CStr(iZone) & ", override Duration=" & CStr(rtiZoneManualDuration(iZone)) & ", Run Minutes=" & CStr(iRunMinutesCurrentCycle) & ", LastChangeTime=" & CStr(rtdZoneDeviceLastChange(iZone)) & ", iMinutesLeft=" & CStr(iMin) & ", iSecondsLeft=" & CStr(iRemSeconds) & ", iRunSeconds=" & CStr(iRunSecondsCurrentCycle) & ", iRunSecondsCurrentCycle=" & CStr(iRemainingCycles) & ",dNow=" & CStr(dAreaNow(iArea)))

                                End If

                                ' While the fertilizer device is on, the area counter rises by one
                                ' per pass for zones with a factor and is published scaled by 100.
                                ' The device goes off once the minutes run reach duration * factor
                                ' * fertilizer factor; for example, 20 * 1.0 * 0.25 gives 5.
                                If rtsAreaFertDeviceCode(iArea) <> "" Then

                                    If hs.isOn(rtsAreaFertDeviceCode(iArea)) Then

                                        If rtnZoneFertFactor(iZone) > 0 Then

                                            rtiAreaFert(iArea) = rtiAreaFert(iArea) + 1

                                            UpdateSensorReading("Fert" & CStr(iArea + 1), CStr(rtiAreaFert(iArea) * 100))

                                            FormatFert(rtsAreaFertDeviceCode(iArea), "ON")

                                        End If

                                        If iRunMinutesCurrentCycle >= CShort(rtiZoneDurationMonth(iTimeSlot, iZone) * nStartDuration * rtnZoneFertFactor(iZone)) Then

                                            SendFertCommand(rtsAreaFertDeviceCode(iArea), "OFF", iArea)

                                        End If

                                    End If
                                End If

                            Else

                                ' In automatic mode the remaining time is measured against the
                                ' per-pass seconds, not the full monthly duration.
                                iRemSeconds = iZoneNewRunTime - iRunSecondsCurrentCycle

                                If iRemSeconds <= 1 Then

                                    iMin = 0

                                    iRemSeconds = 0

                                ElseIf iRemSeconds < 60 Then

                                    iMin = 0

                                    If iNextTimerInterval > iRemSeconds Then

                                        If iRemSeconds < iMinNextTimerInterval Then

                                            iMinNextTimerInterval = iRemSeconds

                                        End If

                                    End If

                                ElseIf iRemSeconds = 60 Then

                                    iMin = 1

                                Else

                                    iMin = Int(iRemSeconds / 60) + 1

                                End If

                                ' A requested restart also opens the area to turn-on, so the
                                ' restart is carried out in the block below rather than waiting
                                ' for the zone to finish.
                                bDoTurnOnByArea(iArea) = iRemSeconds <= 0 Or bRestartZone

                                bDoTurnOn = bDoTurnOnByArea(iArea)

                                If rtbDebugLog Then
                                    hsWritelog("dalraTo Debug", "bDoTurnOn=" & CStr(bDoTurnOn) & ", Area=" & CStr(iArea) & ", Zone=" & CStr(iZone) & ", Normal Duration=" & CStr(iZoneSeconds) & ", DeltaTime=" & CStr(nDelaySeconds) & ", Run Minutes=" & CStr(iRunMinutesCurrentCycle) & ", Zone RunTime=" & CStr(rtnZoneRunTime(iZone)) & ", bDoTurnOnByArea=" & CStr(bDoTurnOnByArea(iArea)) & ", iRunSeconds=" & CStr(iRunSecondsCurrentCycle) & ", rtiZoneDurationSeconds=" & CStr(iZoneNewRunTime) & ", rtnAreaNextStartDuration(" & CStr(iArea) & ")=" & CStr(rtnAreaNextStartDuration(iArea)) & ",rtiAreaRoundRobinCount(" & CStr(iArea) & ")=" & CStr(rtiAreaRoundRobinCount(iArea)) & ", rtnZoneMoistureIncrement(iZone)=" & CStr(rtnZoneMoistureIncrement(iZone)) & ", iSecondsLeft=" & CStr(iRemSeconds) & ",dNow=" & CStr(dAreaNow(iArea)) & ", rtnZoneCalculatedMoistureLevel(iZone)=" & CStr(rtnZoneCalculatedMoistureLevel(iZone)) & ", rtnZoneMoistureWhenCycleDone(iZone)=" & CStr(rtnZoneMoistureWhenCycleDone(iZone)))
                                End If

                                If rtsAreaFertDeviceCode(iArea) <> "" Then

                                    If hs.isOn(rtsAreaFertDeviceCode(iArea)) Then

                                        If rtnZoneFertFactor(iZone) > 0 Then

                                            rtiAreaFert(iArea) = rtiAreaFert(iArea) + 1

                                            UpdateSensorReading("Fert" & CStr(iArea + 1), CStr(rtiAreaFert(iArea) * 100))

                                            FormatFert(rtsAreaFertDeviceCode(iArea), "ON")

                                        End If

                                        ' In automatic mode the fertilizer also stops when the
                                        ' area is inhibited. The elapsed measure here is
                                        ' accumulated run time in minutes plus 1, not the cycle
                                        ' minutes.
                                        If bThisAreaInhibited(iArea) Or rtnZoneRunTime(iZone) / 60 + 1 >= CShort(rtiZoneDurationMonth(iTimeSlot, iZone) * nStartDuration * rtnZoneFertFactor(iZone)) Then

                                            SendFertCommand(rtsAreaFertDeviceCode(iArea), "OFF", iArea)

                                        End If

                                    End If

                                End If

                                'remaining seconds should be large number
                                If CInt(rtnZoneRunTime(iZone) + nDelaySeconds) + 1 >= iZoneNewRunTime Then

                                    ' The cycle counts as complete when the run time plus this
                                    ' pass's elapsed time plus one second reaches the per-pass
                                    ' seconds. For example, 200 + 60 + 1 is at least 250. The run
                                    ' time is set to minus the elapsed time so the addition below
                                    ' brings it back to exactly 0.
                                    iMin = 0

                                    If rtiZoneRoundRobinCount(iZone) < 2 Then

                                        ' On the last round-robin pass the moisture estimate jumps
                                        ' to the cycle target. A target below 0.2 is treated as
                                        ' full saturation.
                                        If rtnZoneMoistureWhenCycleDone(iZone) < 0.2 Then

                                            If rtbDebugLog Then
                                                hsWritelog("dalraTo Debug", "Moisture forced to 100% when cycle done")
                                            End If

                                            rtnZoneCalculatedMoistureLevel(iZone) = rtnSaturationInches100Percent

                                        Else

                                            rtnZoneCalculatedMoistureLevel(iZone) = rtnZoneMoistureWhenCycleDone(iZone)

                                        End If
                                    End If

                                    bDoTurnOnByArea(iArea) = True

                                    bDoTurnOn = True

                                    rtnZoneRunTime(iZone) = -nDelaySeconds

                                    bRunToCompletion(iArea) = True

                                End If

                            End If

                            If iMin > 0 Then

                                ' While minutes remain, a negative estimate is floored at 0 before
                                ' the increment is added.
                                If rtnZoneCalculatedMoistureLevel(iZone) < 0 Then
                                    If rtbDebugLog Then
                                        hsWritelog("dalraTo Debug", "Moisture goes negative and set to 0")
                                    End If

                                    rtnZoneCalculatedMoistureLevel(iZone) = 0

                                End If

                                If bOverride Then

                                    ' In manual mode each pass adds (1 - area threshold) /
                                    ' scheduled minutes; for example, threshold 0.4 over 20
                                    ' minutes gives 0.03. Nothing is added in the first minute,
                                    ' for zero durations, with manual soil, or when the syringe
                                    ' state is 1 or 2. The slot-0 duration is used.
                                    If iRunMinutesCurrentCycle > 0 And rtiZoneDurationMonth(0, iZone) * nStartDuration > 0 And Not rtbManualSoil And Not rtiZoneSyringDone(iZone) = 1 And Not rtiZoneSyringDone(iZone) = 2 Then
                                        nMoistureIncrement = (1.0F - rtnAreaCalcMoistureLevel(iArea)) / (rtiZoneDurationMonth(0, iZone) * nStartDuration)
                                    Else
                                        nMoistureIncrement = 0
                                    End If

                                Else

                                    ' In automatic mode the increment worked out at turn-on is
                                    ' used, but none is added in the first minute of the cycle.
                                    If iRunMinutesCurrentCycle = 0 Then

                                        nMoistureIncrement = 0

                                    ElseIf iMin <> 0 Then

                                        nMoistureIncrement = rtnZoneMoistureIncrement(iZone)

                                    Else

                                        nMoistureIncrement = 0

                                    End If

                                End If

                                ' A negative increment skips the gradual rise and sets the
                                ' estimate straight to the cycle target, or to saturation if the
                                ' target is below 0.2.
                                If nMoistureIncrement < 0 Then

                                    If rtnZoneMoistureWhenCycleDone(iZone) < 0.2 Then

                                        If rtbDebugLog Then
                                            hsWritelog("dalraTo Debug", "Moisture forced to 100% when delta moisture less than 0% " & CStr(rtnZoneMoistureWhenCycleDone(iZone)))
                                        End If

                                        rtnZoneCalculatedMoistureLevel(iZone) = rtnSaturationInches100Percent

                                    Else

                                        rtnZoneCalculatedMoistureLevel(iZone) = rtnZoneMoistureWhenCycleDone(iZone)

                                    End If

                                Else

                                    rtnZoneCalculatedMoistureLevel(iZone) = rtnZoneCalculatedMoistureLevel(iZone) + nMoistureIncrement

                                End If

                                ' The estimate never exceeds the cycle target. As elsewhere, a
                                ' target below 0.2 is replaced by full saturation.
                                If rtnZoneCalculatedMoistureLevel(iZone) > rtnZoneMoistureWhenCycleDone(iZone) Then

                                    If rtnZoneMoistureWhenCycleDone(iZone) < 0.2 Then

                                        If rtbDebugLog Then
                                            hsWritelog("dalraTo Debug", "Moisture forced to 100% when target moisture less than 20% " & CStr(rtnZoneMoistureWhenCycleDone(iZone)))
                                        End If

                                        rtnZoneCalculatedMoistureLevel(iZone) = rtnSaturationInches100Percent

                                    Else

                                        rtnZoneCalculatedMoistureLevel(iZone) = rtnZoneMoistureWhenCycleDone(iZone)

                                    End If

                                End If

                            Else

                                ' With no whole minutes left, manual mode adds nothing. Automatic
                                ' mode adds one last increment when seconds remain or exactly 60
                                ' seconds have run, capped at the target.
                                If bOverride Then

                                ElseIf iRemSeconds > 0 Or iRunSecondsCurrentCycle = 60 Then

                                    nMoistureIncrement = rtnZoneMoistureIncrement(iZone)

                                    rtnZoneCalculatedMoistureLevel(iZone) = rtnZoneCalculatedMoistureLevel(iZone) + nMoistureIncrement

                                    If rtnZoneCalculatedMoistureLevel(iZone) > rtnZoneMoistureWhenCycleDone(iZone) Then

                                        If rtnZoneMoistureWhenCycleDone(iZone) < 0.2 Then

                                            If rtbDebugLog Then
                                                hsWritelog("dalraTo Debug", "Moisture forced to 100% when target moisture exceeds target " & CStr(rtnZoneMoistureWhenCycleDone(iZone)) & ", nDeltaMoisture=" & CStr(nMoistureIncrement))
                                            End If

                                            rtnZoneCalculatedMoistureLevel(iZone) = rtnSaturationInches100Percent

                                        Else

                                            rtnZoneCalculatedMoistureLevel(iZone) = rtnZoneMoistureWhenCycleDone(iZone)

                                        End If
                                    End If
                                End If

                            End If

                            ' Cumulative minutes round the elapsed time with CInt, which rounds
                            ' halves to even. For example, 61.5 seconds adds 1, 30 seconds (0.5)
                            ' adds 0, and 90 seconds (1.5) adds 2.
                            rtiZoneCumMinutes(iZone) = rtiZoneCumMinutes(iZone) + CInt(nDelaySeconds / 60)

                            rtnZoneRunTime(iZone) = rtnZoneRunTime(iZone) + nDelaySeconds

                            ' Each pass adds the zone's flow rate once to its area total and to
                            ' the site total in slot 8; both are published scaled by 100.
                            If rtiZoneFlow(iZone) > 0 Then

                                rtiAreaFlow(iArea) = rtiAreaFlow(iArea) + rtiZoneFlow(iZone)

                                rtiAreaFlow(8) = rtiAreaFlow(8) + rtiZoneFlow(iZone)

                                If rtsAreaWaterMeter(iArea) <> "" Then

                                    UpdateSensorReading("WaterMeter" & CStr(iArea + 1), CStr(rtiAreaFlow(iArea) * 100))

                                End If

                                UpdateSensorReading("Flow", CStr(rtiAreaFlow(8) * 100))

                                FormatHTML(85, CStr(rtiAreaFlow(8)), False)

                            End If

                            iWater = MeasureWater(iArea)

                            ' At hour 0, a meter reading below the hour baseline is treated as a
                            ' daily wraparound. The baseline becomes minus the usage already
                            ' counted; for example, reading 1000 with baseline 900 becomes -100. A
                            ' new reading of 20 then still yields 120 used.
                            If iWater < rtiZoneWaterMeterReadingHour(iZone) And Now.Hour = 0 Then

                                rtiZoneWaterMeterReadingHour(iZone) = -(rtiZoneWaterMeterReading(iZone) - rtiZoneWaterMeterReadingHour(iZone))

                                If rtbDebugLog Then
                                    hsWritelog("dalraTo Debug", "WaterMeter Day Wraparound to " & CStr(iWater) & " from " & CStr(rtiZoneWaterMeterReadingHour(iZone)))
                                End If

                            End If

                            rtiZoneWaterMeterReading(iZone) = SharedMeterUtilization(iZone, iWater)

                            ' Adds the use since the previous pass: the current use since the
                            ' baseline minus what was already counted this hour. For example, 50 +
                            ' (960 - 900) - 40 = 70 with hour use 60. A negative result, such as
                            ' from a meter going backwards, is ignored.
                            iTmpIndex = rtiZoneWaterUseToday(iZone) + iWater - rtiZoneWaterMeterReadingHour(iZone) - rtiZoneWaterUseHour(iZone)

                            If iTmpIndex >= 0 Then

                                rtiZoneWaterUseToday(iZone) = iTmpIndex

                                rtiZoneWaterUseHour(iZone) = iWater - rtiZoneWaterMeterReadingHour(iZone)

                            End If

                            If rtbDebugLog Then
                                hsWritelog("dalraTo Debug", rtsZoneDeviceCode(iZone) & "/" & CStr(iZone) & ", rtiZoneCumMinutes=" & CStr(rtiZoneCumMinutes(iZone)) & ", iWater=" & CStr(iWater) & ", rtiZoneWaterMeterReading=" & CStr(rtiZoneWaterMeterReading(iZone)) & ", rtiZoneWaterUseToday=" & CStr(rtiZoneWaterUseToday(iZone)) & ", rtiZoneWaterUseHour=" & CStr(rtiZoneWaterUseHour(iZone)) & ", iZoneRunTime=" & CStr(rtnZoneRunTime(iZone)))
                            End If

                            ' The daily maximum is reported once per zone. Once reported, the flag
                            ' also forces the zone off through the continue test below.
                            If Not rtbZoneFlowNotified(iZone) And rtiZoneFlowMax(iZone) > 0 Then
                                If rtiZoneWaterUseToday(iZone) > rtiZoneFlowMax(iZone) Then
                                    hsWritelog("dalraTo", "Zone " & rtsZoneDeviceCode(iZone) & " water consumption exceeded daily maximum of " & CStr(rtiZoneFlowMax(iZone)))
                                    rtbZoneFlowNotified(iZone) = True
                                End If
                            End If

                            ' The day's fertilizer use adds the difference between the current
                            ' meter reading and the reading stored when the zone started.
                            iFert = MeasureFert(iArea)

                            rtiZoneFertMeterReading(iZone) = iFert

                            rtiZoneFertUseToday(iZone) = rtiZoneFertUseToday(iZone) + iFert - rtiZoneFertMeterReadingHour(iZone)

                            If rtbDebugLog Then
                                hsWritelog("dalraTo Debug", "bRestartZone=" & CStr(bRestartZone) & ", rtbZoneFlowNotified(iZone)= " & CStr(rtbZoneFlowNotified(iZone)) & ",bTurnOffArea(iArea)=" & CStr(bTurnOffArea(iArea)) & ", bDoTurnOn=" & CStr(bDoTurnOn) & ",rtiAreaSequence(iArea)=" & CStr(rtiAreaSequence(iArea)) & ", bDoTurnOnByArea(iArea)=" & CStr(bDoTurnOnByArea(iArea)))
                            End If

                            ' The zone keeps running on a restart request, or while it has not
                            ' exceeded its daily water maximum, its area is not being turned off,
                            ' and the area is not open for the next start. Sequence 0 areas use
                            ' the shared bDoTurnOn; sequence 1 areas use their own flag. Anything
                            ' else falls through to turn-off.
                            If bRestartZone Or (Not rtbZoneFlowNotified(iZone) And Not bTurnOffArea(iArea) And Not ((bDoTurnOn And rtiAreaSequence(iArea) = 0) Or (bDoTurnOnByArea(iArea) And rtiAreaSequence(iArea) = 1))) Then

                                ' When the remaining minutes equal the notify lead time plus one,
                                ' the next queued zone that is not yet on is announced through the
                                ' current-zone device. Timer3 is restarted at 10 seconds, and only
                                ' one zone is announced.
                                If rtiNotifyMinutes = iMin - 1 Then

                                    For iZoneTest = iZone + 1 To rtiZoneUbound

                                        If rtbZoneToBeWatered(iZoneTest) And Not hs.isOn(rtsZoneDeviceCode(iZoneTest)) Then

                                            sCurrentZoneDevice = rtsHouseCode & CStr(66)

                                            FormatHTML(66, rtsZoneDeviceCode(iZoneTest), True)

                                            hs.SetDeviceValue(sCurrentZoneDevice, iZoneTest)

                                            SaveDeviceToDB(sCurrentZoneDevice)

                                            With Timer3

                                                .Stop()

                                                .Interval = 10000

                                                .Start()

                                            End With

                                            Exit For

                                        End If

                                    Next

                                End If

                                ' A restart resends the on command with the minutes still owed.
                                ' For a Rain8 zone, the repeat option re-sends on to a valve that
                                ' is already on, using the zone number from the rest of the device
                                ' code.
                                If bRestartZone And hs.isOff(rtsZoneDeviceCode(iZone)) Then

                                    SendValveCommand(iZone, "on", bOverride, CShort(iMin))

                                ElseIf rtsZoneDeviceCode(iZone).Substring(0, 1) = rtsRain8HouseCode And (rtbRepeatRain8NetON And hs.isOn(rtsZoneDeviceCode(iZone))) Then

                                    'added just to ensure on
                                    SetRain8Zone(CShort(Val(rtsZoneDeviceCode(iZone).Substring(1))), True, True, CShort(iMin), 1)

                                End If

                            Else

                                ' Turn-off path. In manual mode one last moisture increment is
                                ' applied, capped at saturation; a zero duration or the
                                ' manual-soil option adds nothing.
                                If bOverride Then

                                    If rtiZoneDurationMonth(0, iZone) * nStartDuration > 0 And Not rtbManualSoil And Not rtiZoneSyringDone(iZone) = 1 Then

                                        nMoistureIncrement = (1.0F - rtnAreaCalcMoistureLevel(iArea)) / (rtiZoneDurationMonth(iTimeSlot, iZone) * nStartDuration)

                                    Else

                                        nMoistureIncrement = 0

                                    End If

                                    rtnZoneCalculatedMoistureLevel(iZone) = rtnZoneCalculatedMoistureLevel(iZone) + nMoistureIncrement

                                    If rtnZoneCalculatedMoistureLevel(iZone) > rtnSaturationInches100Percent Then

                                        rtnZoneCalculatedMoistureLevel(iZone) = rtnSaturationInches100Percent

                                    End If

                                End If

                                If rtbDebugLog Then

                                    hsWritelog("dalraTo Debug", "Sprinkler Valve " & rtsZoneDeviceCode(iZone) & " turned off with moisture at " & CStr(rtnZoneCalculatedMoistureLevel(iZone)) & ", iSecondsLeft=" & CStr(iRemSeconds) & ", rtnZoneRunTime(" & CStr(iZone) & ")=" & CStr(rtnZoneRunTime(iZone)) & ", rtiZoneDurationSeconds=" & CStr(iZoneNewRunTime) & ",RunToCompletion=" & CStr(bRunToCompletion(iArea)))

                                End If

                                ' Reaching zero remaining seconds with run time still recorded
                                ' counts as a completed cycle; the accumulated run time is
                                ' cleared.
                                If iRemSeconds = 0 And rtnZoneRunTime(iZone) <> 0 Then
                                    If rtbDebugLog Then
                                        hsWritelog("dalraTo Debug", "Zone(" & CStr(iZone) & ") Run Time Reset")
                                    End If
                                    bRunToCompletion(iArea) = True
                                    rtnZoneRunTime(iZone) = 0

                                End If

                                ' An interrupted cycle leaves watered-today false, so the zone can
                                ' be picked up again; only a completed cycle marks it done.
                                rtbZoneWateredToday(iZone) = bRunToCompletion(iArea)

                                ' In manual mode a manual enable covers one run: it is cleared
                                ' once the zone turns off.
                                If rtbZoneManualEnable(iZone) And Not rtbPreviousModeIsAuto Then

                                    rtbZoneManualEnable(iZone) = False

                                End If

                                ' The carry-over flag is cleared only on the final round-robin
                                ' pass. The global rtbCarryover is then rebuilt as the Or of all
                                ' zone flags, so it stays set while any zone still owes a run.
                                If rtiZoneRoundRobinCount(iZone) <= 1 Then

                                    rtbZoneCarryover(iZone) = False

                                    If rtbCarryover Then

                                        rtbCarryover = False

                                        For iIndex = 0 To rtiZoneUbound

                                            rtbCarryover = rtbCarryover Or rtbZoneCarryover(iIndex)

                                        Next

                                    End If
                                End If

                                ' Every turn-off uses up one of the zone's allowed cycles. At zero
                                ' or below the start rules skip the zone, and the reserve
                                ' indicator below is lit.
                                rtiZoneMaxCycles(iZone) -= 1

                                If rtsValveProtectDevice <> "" And rtsValveProtectDevice <> rtsZoneDeviceCode(iZone) Then

                                    'send x10 command if on
                                    If hs.isOn(rtsValveProtectDevice) Then

                                        hs.ExecX10NoLog(rtsValveProtectDevice, "OFF", 0)

                                        SaveDeviceToDB(rtsValveProtectDevice)

                                    End If

                                End If

                                SyringOff(iZone)

                                If rtsAreaFertDeviceCode(iArea) <> "" Then

                                    If rtnZoneFertFactor(iZone) > 0 Then

                                        If Not hs.isOff(rtsAreaFertDeviceCode(iArea)) Then

                                            SendFertCommand(rtsAreaFertDeviceCode(iArea), "OFF", iArea)

                                        End If

                                    End If

                                End If

                                bZoneTurnedOff(iZone) = True

                                ' In manual mode the accumulated run time is dropped; in automatic
                                ' mode it was already zeroed on completion or kept for a later
                                ' round-robin pass.
                                If bOverride Then

                                    rtnZoneRunTime(iZone) = 0

                                End If

                                SendValveCommand(iZone, "off", bOverride, 0)

                                ' The master inter-zone time is set to the end of the delay. The
                                ' next pass derives the remaining minutes from it and holds back
                                ' new starts in this area until then.
                                rtiAreaInterZoneDelay(iArea) = rtiAreaMasterInterZoneDelay(iArea)

                                rtdAreaMasterInterZoneTime(iArea) = DateAdd(DateInterval.Minute, rtiAreaMasterInterZoneDelay(iArea), Now)

                                Pump("off", iArea)

                                If rtbDebugLog Then
                                    hsWritelog("dalraTo Debug", "OffCommand 8900 Was rtdZoneDeviceLastChange(" & CStr(iZone) & ")=" & CStr(rtdZoneDeviceLastChange(iZone)) & ", NowIs=" & CStr(dAreaNow(iArea)))
                                End If

                                ' The last-change time is set to the area's pass timestamp, so the
                                ' next run of this zone measures from the same reference as the
                                ' accounting above.
                                rtdZoneDeviceLastChange(iZone) = dAreaNow(iArea)

                                AddAction(rtsZoneDeviceCode(iZone), "off", 0, 4)

                                ' The finished zone is published as the last zone through its
                                ' status device, and Timer2 is restarted at 10 seconds.
                                rtsAreaCurrentZone(iArea) = ""

                                rtsAreaLastZone(iArea) = rtsZoneDeviceCode(iZone)

                                sDevName = rtsHouseCode & CStr(65)

                                FormatHTML(65, rtsZoneDeviceCode(iZone), True)

                                hs.SetDeviceValue(sDevName, iZone)

                                SaveDeviceToDB(sDevName)

                                With Timer2

                                    .Stop()

                                    .Interval = 10000

                                    .Start()

                                End With

                                ' The finished zone is struck from the snapshot. If any other zone
                                ' is still queued, rtiActiveArea is set to the area of the zone
                                ' just turned off.
                                rtbZoneToBeWateredCheck(iZone) = False

                                For iZoneTest = 0 To rtiZoneUbound

                                    If rtbZoneToBeWateredCheck(iZoneTest) Then

                                        rtiActiveArea = rtiZoneArea(iZone)

                                        Exit For

                                    End If

                                Next

                                ' SetActiveCycles recomputes the sequential block after this
                                ' turn-off, so a freed valve slot can be used later in this pass.
                                bCycleActiveSequential = SetActiveCycles(bOverride)

                            End If

                        End If

                    End If

                Next

            End If

            ' Valve counts and flows are rebuilt from the zones still on after both turn-off
            ' stages and the run-time stage, so the start limits see the real current load.
            For iZoneTest = 0 To rtiZoneUbound

                iArea = rtiZoneArea(iZoneTest)

                If iArea >= 0 And iArea <= 7 Then

                    If hs.isOn(rtsZoneDeviceCode(iZoneTest)) Then

                        iValveOnCount(iArea) = iValveOnCount(iArea) + 1

                        iValveOnCountTotal = iValveOnCountTotal + 1

                        iFlowTotal = iFlowTotal + rtiZoneFlow(iZoneTest)

                        iAreaStartFlow(iArea) = iAreaStartFlow(iArea) + rtiZoneFlow(iZoneTest)

                    End If

                End If

            Next

            'DETERMINE IF ZONES TURN ON

            sTmp = ""

            ' bDoTurnOnAnyArea is true when at least one area is open to starts; it gates the
            ' start stage when area 0 is not sequential.
            bDoTurnOnAnyArea = False

            For iArea = 0 To rtiAreaUbound

                bDoTurnOnAnyArea = bDoTurnOnAnyArea Or bDoTurnOnByArea(iArea)

                sTmp = sTmp & "," & CStr(bDoTurnOnByArea(iArea))

            Next

            sTmp = sTmp & ", RR Delay="
            sTmp1 = ", IZ Delay="

            For iArea = 0 To rtiAreaUbound

                sTmp = sTmp & "," & CStr(rtiAreaRoundRobinDelay(iArea))
                sTmp1 = sTmp1 & "," & CStr(rtiAreaInterZoneDelay(iArea))

            Next

            If rtbDebugLog Then
                hsWritelog("dalraTo Debug", "EvaluateNow bDoTurnOn=" & CStr(bDoTurnOn) & ", bTurnOff=" & CStr(bTurnOff) & ", rtbCarryover=" & CStr(rtbCarryover) & ", bOverride=" & CStr(bOverride) & ", bDoTurnOnByArea=" & sTmp & sTmp1)
            End If

            ' Area 0's sequence setting picks the gate: sequence 0 uses the single bDoTurnOn, any
            ' other uses 'any area open'. Any site restriction or stop request closes the start
            ' stage entirely.
            If (bDoTurnOn And rtiAreaSequence(0) = 0 Or bDoTurnOnAnyArea And rtiAreaSequence(0) <> 0) And Not bTurnOff Then

                If bOverride Then

                    For iZone = 0 To rtiZoneUbound

                        ' In override mode a zone is a start candidate only when manually enabled,
                        ' given a nonzero manual duration, and not marked as failed.
                        rtbZoneTurnOn(iZone) = rtbZoneManualEnable(iZone) And (rtiZoneManualDuration(iZone) + rtiZoneManualDurationSeconds(iZone)) > 0 And Not rtbZoneManualFailed(iZone)

                    Next

                Else

                    ' While any carried-over run is owed, only carry-over zones are candidates;
                    ' normal schedules wait until every carried-over run has cleared.
                    If rtbCarryover Then

                        rtbCarryover = False

                        For iZone = 0 To rtiZoneUbound

                            iArea = rtiZoneArea(iZone)

                            If iArea >= 0 And iArea < 8 Then

                                If rtbZoneCarryover(iZone) Then

                                    iTimeSlot = rtiZoneCarryoverTimeSlot(iZone)

                                    nStartDuration = rtnAreaDurationTime(iArea, iTimeSlot) * rtnDurationFactor

                                Else

                                    iTimeSlot = rtiAreaTimeSlot(iArea)

                                    nStartDuration = rtnAreaNextStartDuration(iArea)

                                End If

                                rtbCarryover = rtbCarryover Or rtbZoneCarryover(iZone)

                                ' Carry-over zones start only if their area is not turned off or
                                ' inhibited, they are not watered today, their carried duration is
                                ' positive, and they have cycles left.
                                rtbZoneTurnOn(iZone) = rtbZoneCarryover(iZone) And Not bTurnOffArea(iArea) And Not rtbZoneWateredToday(iZone) And Not bThisAreaInhibited(iArea) And (rtiZoneDurationMonth(iTimeSlot, iZone) + rtiZoneDurationMonthSeconds(iTimeSlot, iZone)) * nStartDuration > 0 And rtiZoneMaxCycles(iZone) > 0

                            Else

                                rtbZoneTurnOn(iZone) = False

                            End If

                        Next

                    Else

                        For iArea = 0 To rtiAreaUbound

                            iTimeSlot = rtiAreaTimeSlot(iArea)

                            If rtbDebugLog Then

                                hsWritelog("dalraTo Debug", "rtiAreaRoundRobinDelay(" & CStr(iArea) & ")=" & CStr(rtiAreaRoundRobinDelay(iArea)) & ", rtiAreaInterZoneDelay(iArea)=" & CStr(rtiAreaInterZoneDelay(iArea)) & ", bPriorAreaInDelay=" & CStr(bPriorAreaInDelay) & ", rtiAreaContinueStartedArea(iArea)=" & CStr(rtiAreaContinueStartedArea(iArea)) & ", iAreaInhibit=" & CStr(iAreaInhibit) & ", rtiAreaDelayedETStartState(iArea)=" & CStr(rtiAreaDelayedETStartState(iArea)) & ", bDoTurnOnByArea(iArea)=" & CStr(bDoTurnOnByArea(iArea)) & "bAreaKeepZoneOn(iArea)=" & CStr(bAreaKeepZoneOn(iArea)))

                            End If

                            ' Areas where keep-on applies, or that are not open to starts, are
                            ' skipped, leaving their zones' requests as cleared at the start of
                            ' the pass.
                            If bDoTurnOnByArea(iArea) And Not bAreaKeepZoneOn(iArea) Then

                                ' Delays chain forward: once any earlier sequence-0 area is
                                ' waiting on a round-robin or inter-zone delay, every later area
                                ' also waits this pass. For example, area 0 with a 3-minute delay
                                ' blocks areas 1 to 7.
                                If iArea = 0 Then
                                    bPriorAreaInDelay = False
                                Else
                                    bPriorAreaInDelay = bPriorAreaInDelay Or (rtiAreaSequence(iArea - 1) = 0 And (rtiAreaRoundRobinDelay(iArea - 1) > 0 Or rtiAreaInterZoneDelay(iArea - 1) > 0))
                                End If

                                iAreaInhibit = AreaInhibit(iArea, Now, rtiAreaDelayedETStartState(iArea) <> 2, -1)

                                If rtiAreaRoundRobinDelay(iArea) <= 0 And rtiAreaInterZoneDelay(iArea) <= 0 And Not bPriorAreaInDelay Then

                                    ' The time inhibit blocks starts unless the area's
                                    ' continue-started setting is 2. A blocked area with no delay
                                    ' skips to the strategy logic only when this inhibit is
                                    ' absent.
                                    If Not ((rtiAreaContinueStartedArea(iArea) <> 2) And iAreaInhibit > 0) Then

                                        ' Strategies 0 to 4 decide per zone. Any other value
                                        ' leaves every zone's request false for this pass.
                                        Select Case rtiAreaControlStrategy(iArea)

                                            Case 0 'day of week

                                                If rtbAreaDayOfWeek(iArea, iDayOfWeek) Then

                                                    For iZone = 0 To rtiZoneUbound

                                                        If rtbDebugLog Then

                                                            hsWritelog("dalraTo Debug", "DayOfWeek WateredToday(" & CStr(iZone) & ")=" & CStr(rtbZoneWateredToday(iZone)) & ", ValidStartTime(" & CStr(iArea) & "),=" & CStr(ValidStartTime(iArea, False)) & ", rtiAreaNextStartTime(" & CStr(iArea) & "),=" & CStr(rtiAreaNextStartTime(iArea)) & ", rtiAreaRoundRobinCount(" & CStr(iArea) & "),=" & CStr(rtiAreaRoundRobinCount(iArea)) & ", ZoneDuration Month=" & CStr(rtiZoneDurationMonth(iTimeSlot, iZone)) & ", NextStartDuration(" & CStr(iArea) & ")=" & CStr(rtnAreaNextStartDuration(iArea)) & ", ZoneMaxCycles=" & CStr(rtiZoneMaxCycles(iZone)) & ", TurnOffArea=" & CStr(bTurnOffArea(iArea)) & ", ZoneArea=" & CStr(rtiZoneArea(iZone)) & ", AutoDisable=" & CStr(rtbZoneAutoDisable(iZone)))

                                                        End If

                                                        ' The zone rules are shared by strategies 0 to 2. A
                                                        ' minimum-days zone (consideration 1) may start when
                                                        ' the area is not turned off or inhibited and, for
                                                        ' round robin, not yet watered today. A normal zone,
                                                        ' or one mid-round-robin, also needs a valid start
                                                        ' time, positive duration and cycles left.
                                                        If iArea = rtiZoneArea(iZone) And Not rtbZoneAutoDisable(iZone) Then

                                                            If Not bZoneTurnedOff(iZone) Then

                                                                ' The cycle target is reset to saturation before
                                                                ' deciding, so a zone started under these strategies
                                                                ' always aims for full moisture.
                                                                rtnZoneMoistureWhenCycleDone(iZone) = rtnSaturationInches100Percent

                                                                iOtherConsiderations = OtherConsideration(iZone, iArea)

                                                                If iOtherConsiderations = 1 Then

                                                                    rtbZoneTurnOn(iZone) = Not bTurnOffArea(iArea) And Not bThisAreaInhibited(iArea) And ((rtiAreaRoundRobinCount(iArea) > 1 And Not rtbZoneWateredToday(iZone)) Or rtiAreaRoundRobinCount(iArea) < 2)

                                                                    ' The minimum-days round-robin flag, once set, stays
                                                                    ' set: it is only ever Or-ed with new values here.
                                                                    rtbZoneMinDaysRoundRobin(iZone) = (rtiAreaRoundRobinCount(iArea) > 1 And rtbZoneTurnOn(iZone)) Or rtbZoneMinDaysRoundRobin(iZone)

                                                                Else

                                                                    If iOtherConsiderations = 0 Or rtiZoneRoundRobinCount(iZone) <> rtiAreaRoundRobinCount(iArea) And rtiAreaRoundRobinCount(iArea) > 1 Then

                                                                        rtbZoneTurnOn(iZone) = Not bTurnOffArea(iArea) And Not rtbZoneWateredToday(iZone) And ValidStartTime(iArea, False) And Not bThisAreaInhibited(iArea) And (rtiZoneDurationMonth(iTimeSlot, iZone) + rtiZoneDurationMonthSeconds(iTimeSlot, iZone)) * rtnAreaNextStartDuration(iArea) > 0 And rtiZoneMaxCycles(iZone) > 0

                                                                    Else

                                                                        rtbZoneTurnOn(iZone) = False

                                                                    End If

                                                                End If

                                                            Else
                                                                rtbZoneTurnOn(iZone) = False
                                                            End If
                                                        End If

                                                    Next

                                                Else

                                                    If rtbDebugLog Then
                                                        DebugFilter(iArea, "Sprinklers not enabled for area " & CStr(iArea + 1) & " because Day of Week Control Strategy for Day " & CStr(iDayOfWeek) & " is not selected")
                                                    End If

                                                End If

                                            Case 1 'even or odd days

                                                ' On even days the area needs its even-day option;
                                                ' on odd days it needs that option off. The same
                                                ' option therefore serves both choices.
                                                If dToday.Day Mod 2 = 0 Then

                                                    If rtbAreaEvenDays(iArea) Then

                                                        For iZone = 0 To rtiZoneUbound

                                                            If iArea = rtiZoneArea(iZone) And Not rtbZoneAutoDisable(iZone) Then

                                                                If rtbDebugLog Then

                                                                    hsWritelog("dalraTo Debug", "EvenDays WateredToday(" & CStr(iZone) & ")=" & CStr(rtbZoneWateredToday(iZone)) & ", ValidStartTime(" & CStr(iArea) & "),=" & CStr(ValidStartTime(iArea, False)) & ", rtiAreaNextStartTime(" & CStr(iArea) & "),=" & CStr(rtiAreaNextStartTime(iArea)) & ", rtiAreaRoundRobinCount(" & CStr(iArea) & "),=" & CStr(rtiAreaRoundRobinCount(iArea)) & ", ZoneDuration Month=" & CStr(rtiZoneDurationMonth(iTimeSlot, iZone)) & ", NextStartDuration=" & CStr(rtnAreaNextStartDuration(iArea)) & ", ZoneMaxCycles=" & CStr(rtiZoneMaxCycles(iZone)) & ", TurnOffArea=" & CStr(bTurnOffArea(iArea)))

                                                                End If

                                                                rtnZoneMoistureWhenCycleDone(iZone) = rtnSaturationInches100Percent

                                                                If Not bZoneTurnedOff(iZone) Then

                                                                    iOtherConsiderations = OtherConsideration(iZone, iArea)

                                                                    If iOtherConsiderations = 1 Then

                                                                        rtbZoneTurnOn(iZone) = Not bTurnOffArea(iArea) And Not bThisAreaInhibited(iArea) And ((rtiAreaRoundRobinCount(iArea) > 1 And Not rtbZoneWateredToday(iZone)) Or rtiAreaRoundRobinCount(iArea) < 2)

                                                                        rtbZoneMinDaysRoundRobin(iZone) = (rtiAreaRoundRobinCount(iArea) > 1 And rtbZoneTurnOn(iZone)) Or rtbZoneMinDaysRoundRobin(iZone)

                                                                    Else

                                                                        If iOtherConsiderations = 0 Or rtiZoneRoundRobinCount(iZone) <> rtiAreaRoundRobinCount(iArea) And rtiAreaRoundRobinCount(iArea) > 1 Then

                                                                            rtbZoneTurnOn(iZone) = Not bTurnOffArea(iArea) And Not rtbZoneWateredToday(iZone) And ValidStartTime(iArea, False) And Not bThisAreaInhibited(iArea) And (rtiZoneDurationMonth(iTimeSlot, iZone) + rtiZoneDurationMonthSeconds(iTimeSlot, iZone)) * rtnAreaNextStartDuration(iArea) > 0 And rtiZoneMaxCycles(iZone) > 0

                                                                        Else

                                                                            rtbZoneTurnOn(iZone) = False

                                                                        End If

                                                                    End If

                                                                Else
                                                                    rtbZoneTurnOn(iZone) = False
                                                                End If
                                                            End If

                                                        Next

                                                    Else

                                                        If rtbDebugLog Then

                                                            DebugFilter(iArea, "Sprinklers not enabled for area " & CStr(iArea + 1) & " because Even-Odd Control Strategy disables control for odd days and this is Day " & CStr(Now.Day))

                                                        End If

                                                    End If

                                                ElseIf rtbAreaEvenDays(iArea) = False Then

                                                    For iZone = 0 To rtiZoneUbound

                                                        If iArea = rtiZoneArea(iZone) And Not rtbZoneAutoDisable(iZone) Then

                                                            iTimeSlot = rtiAreaTimeSlot(iArea)

                                                            If rtbDebugLog Then

                                                                hsWritelog("dalraTo Debug", "OddDays WateredToday(" & CStr(iZone) & ")=" & CStr(rtbZoneWateredToday(iZone)) & ", ValidStartTime(" & CStr(iArea) & "),=" & CStr(ValidStartTime(iArea, False)) & ", rtiAreaNextStartTime(" & CStr(iArea) & "),=" & CStr(rtiAreaNextStartTime(iArea)) & ", rtiAreaRoundRobinCount(" & CStr(iArea) & "),=" & CStr(rtiAreaRoundRobinCount(iArea)) & ", ZoneDuration Month=" & CStr(rtiZoneDurationMonth(iTimeSlot, iZone)) & ", NextStartDuration=" & CStr(rtnAreaNextStartDuration(iArea)) & ", ZoneMaxCycles=" & CStr(rtiZoneMaxCycles(iZone)) & ", TurnOffArea=" & CStr(bTurnOffArea(iArea)))

                                                            End If

                                                            rtnZoneMoistureWhenCycleDone(iZone) = rtnSaturationInches100Percent

                                                            If Not bZoneTurnedOff(iZone) Then

                                                                iOtherConsiderations = OtherConsideration(iZone, iArea)

                                                                If iOtherConsiderations = 1 Then

                                                                    rtbZoneTurnOn(iZone) = Not bTurnOffArea(iArea) And Not bThisAreaInhibited(iArea) And ((rtiAreaRoundRobinCount(iArea) > 1 And Not rtbZoneWateredToday(iZone)) Or rtiAreaRoundRobinCount(iArea) < 2)

                                                                    rtbZoneMinDaysRoundRobin(iZone) = (rtiAreaRoundRobinCount(iArea) > 1 And rtbZoneTurnOn(iZone)) Or rtbZoneMinDaysRoundRobin(iZone)

                                                                Else

                                                                    If iOtherConsiderations = 0 Or rtiZoneRoundRobinCount(iZone) <> rtiAreaRoundRobinCount(iArea) And rtiAreaRoundRobinCount(iArea) > 1 Then

                                                                        rtbZoneTurnOn(iZone) = Not bTurnOffArea(iArea) And Not rtbZoneWateredToday(iZone) And (rtiZoneDurationMonth(iTimeSlot, iZone) + rtiZoneDurationMonthSeconds(iTimeSlot, iZone)) * rtnAreaNextStartDuration(iArea) > 0 And ValidStartTime(iArea, False) And Not bThisAreaInhibited(iArea) And rtiZoneMaxCycles(iZone) > 0

                                                                    Else

                                                                        rtbZoneTurnOn(iZone) = False

                                                                    End If
                                                                End If

                                                            Else

                                                                rtbZoneTurnOn(iZone) = False

                                                            End If

                                                        End If

                                                    Next

                                                Else

                                                    If rtbDebugLog Then
                                                        DebugFilter(iArea, "Sprinklers not enabled for area " & CStr(iArea + 1) & " because Even-Odd Control Strategy disables control for even days and this is Day " & CStr(Now.Day))
                                                    End If

                                                End If

                                            Case 2 'interval

                                                ' The interval strategy starts zones only on the day
                                                ' its countdown reads 0.
                                                If rtiAreaIntervalDaysCount(iArea) = 0 Then

                                                    For iZone = 0 To rtiZoneUbound

                                                        If iArea = rtiZoneArea(iZone) And Not rtbZoneAutoDisable(iZone) Then

                                                            iTimeSlot = rtiAreaTimeSlot(iArea)

                                                            If rtbDebugLog Then

                                                                hsWritelog("dalraTo Debug", "Interval WateredToday(" & CStr(iZone) & ")=" & CStr(rtbZoneWateredToday(iZone)) & ", ValidStartTime(" & CStr(iArea) & "),=" & CStr(ValidStartTime(iArea, False)) & ", rtiAreaNextStartTime(" & CStr(iArea) & "),=" & CStr(rtiAreaNextStartTime(iArea)) & ", rtiAreaRoundRobinCount(" & CStr(iArea) & "),=" & CStr(rtiAreaRoundRobinCount(iArea)) & ", ZoneDuration Month=" & CStr(rtiZoneDurationMonth(iTimeSlot, iZone)) & ", NextStartDuration=" & CStr(rtnAreaNextStartDuration(iArea)) & ", ZoneMaxCycles=" & CStr(rtiZoneMaxCycles(iZone)) & ", TurnOffArea=" & CStr(bTurnOffArea(iArea)))

                                                            End If

                                                            rtnZoneMoistureWhenCycleDone(iZone) = rtnSaturationInches100Percent

                                                            If Not bZoneTurnedOff(iZone) Then

                                                                iOtherConsiderations = OtherConsideration(iZone, iArea)

                                                                If iOtherConsiderations = 1 Then

                                                                    rtbZoneTurnOn(iZone) = Not bTurnOffArea(iArea) And Not bThisAreaInhibited(iArea) And ((rtiAreaRoundRobinCount(iArea) > 1 And Not rtbZoneWateredToday(iZone)) Or rtiAreaRoundRobinCount(iArea) < 2)

                                                                    rtbZoneMinDaysRoundRobin(iZone) = (rtiAreaRoundRobinCount(iArea) > 1 And rtbZoneTurnOn(iZone)) Or rtbZoneMinDaysRoundRobin(iZone)

                                                                Else

                                                                    If iOtherConsiderations = 0 Or rtiZoneRoundRobinCount(iZone) <> rtiAreaRoundRobinCount(iArea) And rtiAreaRoundRobinCount(iArea) > 1 Then

                                                                        rtbZoneTurnOn(iZone) = Not bTurnOffArea(iArea) And Not rtbZoneWateredToday(iZone) And (rtiZoneDurationMonth(iTimeSlot, iZone) + rtiZoneDurationMonthSeconds(iTimeSlot, iZone)) * rtnAreaNextStartDuration(iArea) > 0 And Not bThisAreaInhibited(iArea) And ValidStartTime(iArea, False) And rtiZoneMaxCycles(iZone) > 0

                                                                    Else

                                                                        rtbZoneTurnOn(iZone) = False

                                                                    End If

                                                                End If

                                                            Else

                                                                rtbZoneTurnOn(iZone) = False

                                                            End If
                                                        End If

                                                    Next

                                                Else
                                                    If rtbDebugLog Then
                                                        DebugFilter(iArea, "Sprinklers not enabled for area " & CStr(iArea + 1) & " because Interval Control Strategy disables control because interval count is not 0 but is " & CStr(rtiAreaIntervalDaysCount(iArea)))
                                                    End If
                                                End If

                                            Case 3 'discrete sensor

                                                'Start any zone if it is not run
                                                'hysteresis must be over

                                                If Not rtbAreaMoistureByZone(iArea) Then

                                                    ' The area threshold latch stays set once reached,
                                                    ' because it is Or-ed with itself. A moisture sensor
                                                    ' trips at or below the threshold, a dryness sensor
                                                    ' at or above. The latch is cleared only by the
                                                    ' measurement update while the area is idle.
                                                    If Not rtbAreaDrynessSensor(iArea) Then

                                                        rtbAreaMeasuredThresholdReached(iArea) = rtbAreaMeasuredThresholdReached(iArea) Or InternationalDecimal(rtoAreaSoilSensor(iArea).Current) <= rtnAreaMeasuredThreshold(iArea)

                                                    Else

                                                        rtbAreaMeasuredThresholdReached(iArea) = rtbAreaMeasuredThresholdReached(iArea) Or InternationalDecimal(rtoAreaSoilSensor(iArea).Current) >= rtnAreaMeasuredThreshold(iArea)

                                                    End If

                                                End If

                                                bTurnZoneOn = True

                                                For iZone = 0 To rtiZoneUbound

                                                    ' Zones are considered only when assigned to this
                                                    ' area, not disabled for automatic runs, and with
                                                    ' cycles left.
                                                    If iArea = rtiZoneArea(iZone) And Not rtbZoneAutoDisable(iZone) And rtiZoneMaxCycles(iZone) > 0 Then

                                                        If rtbAreaMoistureByZone(iArea) Then

                                                            If Not rtbAreaDrynessSensor(iArea) Then

                                                                ' With per-zone sensors, a zone is due when its own
                                                                ' reading passes the threshold or the area latch is
                                                                ' already set.
                                                                rtbZoneMeasuredThresholdReached(iZone) = rtbAreaMeasuredThresholdReached(iArea) Or InternationalDecimal(rtoZoneSoilSensor(iZone).Current) <= rtnAreaMeasuredThreshold(iArea)

                                                            Else

                                                                rtbZoneMeasuredThresholdReached(iZone) = rtbAreaMeasuredThresholdReached(iArea) Or InternationalDecimal(rtoZoneSoilSensor(iZone).Current) >= rtnAreaMeasuredThreshold(iArea)

                                                            End If

                                                        End If

                                                        rtnZoneMoistureWhenCycleDone(iZone) = rtnSaturationInches100Percent

                                                        ' Starts are evaluated when the area's status device
                                                        ' is off or the hysteresis is 0, so a running
                                                        ' measured area does not keep re-triggering.
                                                        If Not hs.isOn(rtsHouseCode & CStr(45 + iArea)) Or Not bTurnZoneOn Or rtiAreaMeasuredHysteresis(iArea) = 0 Then

                                                            If Not bZoneTurnedOff(iZone) Then

                                                                iOtherConsiderations = OtherConsideration(iZone, iArea)

                                                                If iOtherConsiderations = 1 And rtiZoneMaxCycles(iZone) > 0 Then

                                                                    rtbZoneTurnOn(iZone) = Not bTurnOffArea(iArea) And Not bThisAreaInhibited(iArea) And ((rtiAreaRoundRobinCount(iArea) > 1 And Not rtbZoneWateredToday(iZone)) Or rtiAreaRoundRobinCount(iArea) < 2)

                                                                    rtbZoneMinDaysRoundRobin(iZone) = (rtiAreaRoundRobinCount(iArea) > 1 And rtbZoneTurnOn(iZone)) Or rtbZoneMinDaysRoundRobin(iZone)

                                                                Else

                                                                    If iOtherConsiderations = 0 Or rtiZoneRoundRobinCount(iZone) <> rtiAreaRoundRobinCount(iArea) Then

                                                                        If rtbAreaMoistureByZone(iArea) Then

                                                                            ' A zone qualifies when its own threshold, or the
                                                                            ' area threshold, is reached, it is already on, or
                                                                            ' it is mid-round-robin; it must also not be watered
                                                                            ' today. If none of these hold, the request keeps
                                                                            ' the false value set at the start of the pass.
                                                                            If rtbZoneMeasuredThresholdReached(iZone) Or hs.isOn(rtsZoneDeviceCode(iZone)) Or rtiZoneRoundRobinCount(iZone) <> rtiAreaRoundRobinCount(iArea) And rtiAreaRoundRobinCount(iArea) > 1 Then

                                                                                rtbZoneTurnOn(iZone) = Not bTurnOffArea(iArea) And Not bThisAreaInhibited(iArea) And ((rtiAreaRoundRobinCount(iArea) > 1 And Not rtbZoneWateredToday(iZone)) Or (rtiAreaRoundRobinCount(iArea) < 2 And Not rtbZoneWateredToday(iZone)))

                                                                            ElseIf rtbAreaMeasuredThresholdReached(iArea) Or hs.isOn(rtsZoneDeviceCode(iZone)) Or rtiZoneRoundRobinCount(iZone) <> rtiAreaRoundRobinCount(iArea) And rtiAreaRoundRobinCount(iArea) > 1 Then

                                                                                rtbZoneTurnOn(iZone) = Not bTurnOffArea(iArea) And Not bThisAreaInhibited(iArea) And ((rtiAreaRoundRobinCount(iArea) > 1 And Not rtbZoneWateredToday(iZone)) Or (rtiAreaRoundRobinCount(iArea) < 2 And Not rtbZoneWateredToday(iZone)))

                                                                            End If

                                                                        ElseIf rtbAreaMeasuredThresholdReached(iArea) Or hs.isOn(rtsZoneDeviceCode(iZone)) Or rtiZoneRoundRobinCount(iZone) <> rtiAreaRoundRobinCount(iArea) And rtiAreaRoundRobinCount(iArea) > 1 Then

                                                                            rtbZoneTurnOn(iZone) = Not bTurnOffArea(iArea) And Not bThisAreaInhibited(iArea) And ((rtiAreaRoundRobinCount(iArea) > 1 And Not rtbZoneWateredToday(iZone)) Or (rtiAreaRoundRobinCount(iArea) < 2 And Not rtbZoneWateredToday(iZone)))

                                                                        End If

                                                                    Else

                                                                        rtbZoneTurnOn(iZone) = False

                                                                    End If

                                                                End If

                                                            Else

                                                                rtbZoneTurnOn(iZone) = False

                                                            End If

                                                            If rtbDebugLog Then

                                                                hsWritelog("dalraTo Debug", "Turn On Zone " & CStr(iZone) & ", Area=" & CStr(iArea) & ", Moisture Level=" & CStr(rtnAreaMeasuredMoistureLevel(iArea)) & "/" & CStr(rtnZoneMeasuredMoistureLevel(iZone)) & ", Is Running' " & CStr(hs.isOn(rtsZoneDeviceCode(iZone))) & ", MaxCycles=" & CStr(rtiZoneMaxCycles(iZone)) & ", Other Considerations=" & CStr(iOtherConsiderations) & ", TurnOff=" & CStr(bTurnOffArea(iArea)) & ", Watered Today=" & CStr(rtbZoneWateredToday(iZone)) & ", DurationMonth=" & CStr(rtiZoneDurationMonth(0, iZone) * rtnAreaNextStartDuration(iArea)) & ", ReachedThreshold-" & CStr(rtbAreaMeasuredThresholdReached(iArea)) & ", DeviceStatus=" & CStr(hs.DeviceStatus(rtsZoneDeviceCode(iZone))))

                                                            End If

                                                        End If

                                                    End If

                                                Next

                                            Case 4 'calculated moisture

                                                ' Calculated-moisture zones start when their
                                                ' estimate is at or below the area threshold, when
                                                ' already on, or when mid-round-robin. The duration
                                                ' test uses time slot 0.
                                                For iZone = 0 To rtiZoneUbound

                                                    If iArea = rtiZoneArea(iZone) And Not rtbZoneAutoDisable(iZone) Then

                                                        iOtherConsiderations = OtherConsideration(iZone, iArea)

                                                        If rtbDebugLog Then
                                                            hsWritelog("dalraTo Debug", "Calc Mode Area=" & CStr(iArea) & ", Zone=" & CStr(iZone) & ", MonthDuration=" & CStr(rtiZoneDurationMonth(0, iZone)) & ", StartDuration=" & CStr(rtnAreaNextStartDuration(iArea)) & ", MaxCycles = " & CStr(rtiZoneMaxCycles(iZone)) & ", TurnAreaOff = " & CStr(bTurnOffArea(iArea)) & ", AreaInhibit = " & CStr(bThisAreaInhibited(iArea)) & ", RoundRobin = " & CStr(rtiAreaRoundRobinCount(iArea)) & "/" & CStr(rtiZoneRoundRobinCount(iZone)) & ", WateredToday = " & CStr(rtbZoneWateredToday(iZone)) & ", Consideration = " & CStr(iOtherConsiderations) & ", ZoneMoisture = " & CStr(rtnZoneCalculatedMoistureLevel(iZone)) & ", Threshold = " & CStr(rtnAreaCalcMoistureLevel(iArea)) & ", isOn = " & CStr(hs.isOn(rtsZoneDeviceCode(iZone))) & ", iZoneJustTurnedOff(iZone)=" & CStr(bZoneTurnedOff(iZone)))
                                                        End If

                                                        If (rtiZoneDurationMonth(0, iZone) + rtiZoneDurationMonthSeconds(0, iZone)) * rtnAreaNextStartDuration(iArea) > 0 And rtiZoneMaxCycles(iZone) > 0 And Not bZoneTurnedOff(iZone) Then

                                                            If iOtherConsiderations = 1 Then
                                                                rtbZoneTurnOn(iZone) = Not bTurnOffArea(iArea) And Not bThisAreaInhibited(iArea) And ((rtiAreaRoundRobinCount(iArea) > 1 And Not rtbZoneWateredToday(iZone)) Or rtiAreaRoundRobinCount(iArea) < 2)

                                                                rtbZoneMinDaysRoundRobin(iZone) = (rtiAreaRoundRobinCount(iArea) > 1 And rtbZoneTurnOn(iZone)) Or rtbZoneMinDaysRoundRobin(iZone)

                                                            Else

                                                                If iOtherConsiderations = 0 Or rtiZoneRoundRobinCount(iZone) <> rtiAreaRoundRobinCount(iArea) Then

                                                                    If rtnZoneCalculatedMoistureLevel(iZone) <= rtnAreaCalcMoistureLevel(iArea) Or hs.isOn(rtsZoneDeviceCode(iZone)) Or (rtiZoneRoundRobinCount(iZone) <> rtiAreaRoundRobinCount(iArea) And rtiAreaRoundRobinCount(iArea) > 1) Then

                                                                        rtbZoneTurnOn(iZone) = Not bTurnOffArea(iArea) And Not bThisAreaInhibited(iArea) And ((rtiAreaRoundRobinCount(iArea) > 1 And Not rtbZoneWateredToday(iZone)) Or rtiAreaRoundRobinCount(iArea) < 2)
                                                                    End If

                                                                Else

                                                                    rtbZoneTurnOn(iZone) = False

                                                                End If

                                                            End If

                                                        Else

                                                            rtbZoneTurnOn(iZone) = False

                                                        End If

                                                        ' For a fresh start (run time 0) on the first or
                                                        ' only pass, the target can be the current level
                                                        ' plus the gap to saturation. For example, 0.35 +
                                                        ' (1.0 - 0.4) = 0.95. Otherwise it is full
                                                        ' saturation.
                                                        If rtbZoneTurnOn(iZone) And rtnZoneRunTime(iZone) = 0 Then
                                                            If rtiAreaRoundRobinCount(iArea) = 1 Or rtiAreaRoundRobinCount(iArea) = rtiZoneRoundRobinCount(iZone) Then
                                                                If rtbAreaAddDeltaMoistureForCycle(iArea) Then

                                                                    rtnZoneMoistureWhenCycleDone(iZone) = rtnZoneCalculatedMoistureLevel(iZone) + (rtnSaturationInches100Percent - rtnAreaCalcMoistureLevel(iArea))
                                                                Else

                                                                    rtnZoneMoistureWhenCycleDone(iZone) = rtnSaturationInches100Percent

                                                                End If

                                                            End If

                                                        End If

                                                        If rtbDebugLog Then
                                                            hsWritelog("dalraTo Debug", "Calc Mode rtbZoneTurnOn(" & CStr(iZone) & ")=" & CStr(rtbZoneTurnOn(iZone)) & ", rtnZoneMoistureWhenCycleDone(iZone)=" & CStr(rtnZoneMoistureWhenCycleDone(iZone)))
                                                        End If

                                                    End If

                                                Next

                                            Case Else
                                        End Select

                                    End If
                                Else

                                    ' A delayed area raises bAreaDelay, which the next pass
                                    ' reports as an area inhibit with the delay minutes and end
                                    ' time.
                                    bAreaDelay(iArea) = True

                                End If

                            End If

                        Next

                    End If

                End If

                '********Current Zone Messaging
                If rtiNotifyMinutes > 0 Then

                    ' Start notices go out only when a lead time is set, no notice or delayed
                    ' start is already in progress, and the shared threshold device is off.
                    ' Otherwise the notice state is reset.
                    If Not (rtbNotificationOfAreaStarting Or rtbDelayedStart) Then

                        If Not bSoilDrynessThresholdReached Then

                            bReRun = False

                            For iArea = 0 To rtiAreaUbound

                                ' An area whose delay has not expired clears any notice. The
                                ' 1/1/2050 value means no delay is set.
                                If dAreaTimeDelayIsOver(iArea) > Now And dAreaTimeDelayIsOver(iArea) <> #1/1/2050# And (rtiAreaMasterInterZoneDelay(iArea) + rtiAreaMasterRoundRobinDelay(iArea)) > 0 Then

                                    rtbNotificationOfAreaStarting = False

                                    rtdNotificationTime = #1/1/2000#

                                Else

                                    iTimeSlot = rtiAreaTimeSlot(iArea)

                                    For iZoneTest = 0 To rtiZoneUbound

                                        If iArea = rtiZoneArea(iZoneTest) Then

                                            If rtbDebugLog Then

                                                hsWritelog("dalraTo Debug", "Start Notification rtbZoneTurnOn(" & CStr(iZoneTest) & ")=" & CStr(rtbZoneTurnOn(iZoneTest)) & ", rtiZoneDurationMonth(izonetimeslot,jZone)=" & CStr(rtiZoneDurationMonth(iTimeSlot, iZoneTest)) & ", rtiActiveArea=" & CStr(rtiActiveArea))

                                            End If

                                            ' The delay end is reset to the 'no delay' value for
                                            ' every zone of the area examined, whether or not it
                                            ' is announced.
                                            dAreaTimeDelayIsOver(iArea) = #1/1/2050#

                                            ' The first zone due to start is announced through the
                                            ' current-zone device. Manual zones start without
                                            ' waiting. Automatic zones open a notice window: later
                                            ' passes inhibit the area through bNotifyPending until
                                            ' it ends, and rtbDelayedStart stays set until the
                                            ' window is cleared.
                                            If rtbZoneTurnOn(iZoneTest) And ((rtbZoneManualEnable(iZoneTest) And (rtiZoneManualDuration(iZoneTest) + rtiZoneManualDurationSeconds(iZoneTest)) > 0) Or (Not rtbZoneManualEnable(iZoneTest) And (rtiZoneDurationMonth(iTimeSlot, iZoneTest) + rtiZoneDurationMonthSeconds(iTimeSlot, iZoneTest)) * rtnAreaNextStartDuration(iArea) > 0)) Then

                                                sCurrentZoneDevice = rtsHouseCode & CStr(66)

                                                FormatHTML(66, rtsZoneDeviceCode(iZoneTest), True)

                                                hs.SetDeviceValue(sCurrentZoneDevice, iZoneTest)

                                                SaveDeviceToDB(sCurrentZoneDevice)

                                                With Timer3

                                                    .Stop()

                                                    .Interval = 10000

                                                    .Start()

                                                End With

                                                If rtbZoneManualEnable(iZoneTest) Then

                                                    rtbNotificationOfAreaStarting = False

                                                    rtdNotificationTime = #1/1/2000#

                                                Else

                                                    rtbNotificationOfAreaStarting = True

                                                    rtdNotificationTime = Now

                                                    rtbDelayedStart = True

                                                End If

                                                ' bReRun ends both loops, so at most one zone is
                                                ' announced per pass.
                                                bReRun = True

                                                Exit For

                                            End If

                                        End If

                                    Next

                                    If bReRun Then

                                        Exit For

                                    End If
                                End If

                            Next

                        Else

                            rtbNotificationOfAreaStarting = False

                            rtdNotificationTime = #1/1/2000#

                        End If

                    Else

                        rtbNotificationOfAreaStarting = False

                    End If

                Else

                    rtbNotificationOfAreaStarting = False

                    rtdNotificationTime = #1/1/2000#

                End If

                If rtbDebugLog Then
                    hsWritelog("dalraTo Debug", "rtbNotificationOfAreaStarting=" & CStr(rtbNotificationOfAreaStarting) & ", rtiNotifyMinutes=" & CStr(rtiNotifyMinutes) & ", rtbAreaCycleActive(0)=" & CStr(rtbAreaCycleActive(0)) & ",rtnAreaNextStartDuration(0)=" & CStr(rtnAreaNextStartDuration(0)))
                End If

                ' Starts are skipped in a pass that has just opened a notice window, so announced
                ' zones wait the full lead time.
                If Not rtbNotificationOfAreaStarting Then

                    For iArea = 0 To rtiAreaUbound

                        iTimeSlot = rtiAreaTimeSlot(iArea)

                        For iZone = 0 To rtiZoneUbound

                            If iArea = rtiZoneArea(iZone) Then

                                If bOverride Then

                                    ' rtbZoneToBeWatered records every zone that is wanted and has
                                    ' time to run. It feeds the queue snapshot, the announcements
                                    ' and the remaining-minutes totals.
                                    rtbZoneToBeWatered(iZone) = rtbZoneTurnOn(iZone) And (rtbZoneManualEnable(iZone) And (rtiZoneManualDuration(iZone) + rtiZoneManualDurationSeconds(iZone)) > 0)

                                Else

                                    rtbZoneToBeWatered(iZone) = rtbZoneTurnOn(iZone) And (rtiZoneDurationMonth(iTimeSlot, iZone) + rtiZoneDurationMonthSeconds(iTimeSlot, iZone)) * rtnAreaNextStartDuration(iArea) > 0

                                End If

                            End If

                        Next

                        For iZone = 0 To rtiZoneUbound

                            If iArea = rtiZoneArea(iZone) Then

                                If rtbDebugLog Then
                                    hsWritelog("dalraTo Debug", "ValveOnLogic, rtbZoneTurnOn(" & CStr(iZone) & ")=" & CStr(rtbZoneTurnOn(iZone)) & ", iValveOnCount(" & CStr(iArea) & ")=" & CStr(iValveOnCount(iArea)) & ", iValveOnCountTotal=" & CStr(iValveOnCountTotal) & ", iFlowTotal=" & CStr(iFlowTotal) & ", rtbZoneCarryover(" & CStr(iZone) & ")=" & CStr(rtbZoneCarryover(iZone)) & ", rtiAreaMaxZonesOn=" & CStr(rtiAreaMaxZonesOn(iArea)) & "rtiAreaMaxFlow=" & CStr(rtiAreaMaxFlow(iArea)) & ", bCycleActiveSequential=" & CStr(bCycleActiveSequential) & ",rtnAreaNextStartDuration(" & CStr(iArea) & ")=" & CStr(rtnAreaNextStartDuration(iArea)) & ",rtiZoneDurationMonth(0," & CStr(iZone) & ")=" & CStr(rtiZoneDurationMonth(0, iZone)))
                                End If

                                bZoneTurnOn = False

                                ' A zone is started only if it is wanted, it is not already on,
                                ' and no earlier start in this pass has filled the sequential
                                ' limit.
                                If rtbZoneTurnOn(iZone) And Not bCycleActiveSequential And Not hs.isOn(rtsZoneDeviceCode(iZone)) Then

                                    'Controlled area turn on process
                                    iManageArea = rtiAreaSequence(iArea)

                                    ' Sequence 0 counts valves across the site. For example, with
                                    ' a limit of 2 and one valve on, the zone starts and the block
                                    ' is set because 1 + 1 >= 2. By flow, the block is lifted if a
                                    ' later wanted zone alone fits beside the current total: 5 + 8
                                    ' <= 20.
                                    If iManageArea = 0 Then

                                        If Not rtbCountOrVolume(iArea) Then

                                            If iValveOnCountTotal < rtiAreaMaxZonesOn(iArea) Then

                                                bZoneTurnOn = True

                                                bCycleActiveSequential = iValveOnCountTotal + 1 >= rtiAreaMaxZonesOn(iArea)

                                            End If
                                        Else

                                            If rtiZoneFlow(iZone) + iFlowTotal <= rtiAreaMaxFlow(iArea) Then

                                                bZoneTurnOn = True

                                                bCycleActiveSequential = True

                                                For iZoneTest = iZone + 1 To rtiZoneUbound

                                                    If rtbZoneTurnOn(iZoneTest) And rtiZoneFlow(iZoneTest) + iFlowTotal <= rtiAreaMaxFlow(iArea) Then

                                                        bCycleActiveSequential = False

                                                        Exit For

                                                    End If

                                                Next

                                            End If

                                        End If

                                    ElseIf iManageArea = 1 Then

                                        ' Sequence 1 applies the limits per area, using only that
                                        ' area's own count or flow. Any other sequence value
                                        ' starts the zone without limits.
                                        If Not rtbCountOrVolume(iArea) Then

                                            If iValveOnCount(iArea) < rtiAreaMaxZonesOn(iArea) Then

                                                bZoneTurnOn = True

                                            End If

                                        Else

                                            If rtiZoneFlow(iZone) + iAreaStartFlow(iArea) <= rtiAreaMaxFlow(iArea) Then

                                                bZoneTurnOn = True

                                            End If

                                        End If

                                    Else

                                        bZoneTurnOn = True

                                    End If

                                End If

                                If bZoneTurnOn Then

                                    ' The duration is checked again before any command is sent.
                                    ' Manual zones need manual time and automatic zones need
                                    ' scheduled time, so a zero-length zone is never switched on.
                                    If rtbZoneManualEnable(iZone) And (rtiZoneManualDuration(iZone) + rtiZoneManualDurationSeconds(iZone)) > 0 Or Not rtbZoneManualEnable(iZone) And (rtiZoneDurationMonth(iTimeSlot, iZone) + rtiZoneDurationMonthSeconds(iTimeSlot, iZone)) * rtnAreaNextStartDuration(iArea) > 0 Then

                                        If rtbDebugLog Then

                                            sZones = CStr(Math.Abs(CShort(rtbZoneTurnOn(0))))

                                            For iLoop = 1 To rtiZoneUbound

                                                sZones = sZones & "." & CStr(Math.Abs(CShort(rtbZoneTurnOn(iLoop))))

                                            Next

                                            hsWritelog("dalraTo Debug", "Sprinkler Valve " & rtsZoneDeviceCode(iZone) & " turned on with moisture at Calc=" & CStr(rtnZoneCalculatedMoistureLevel(iZone)) & "-Meas=" & CStr(rtnAreaMeasuredMoistureLevel(iArea)) & "/" & CStr(rtnZoneMeasuredMoistureLevel(iZone)) & " and ZonesPending=" & sZones)

                                        End If

                                        rtdPreviousTurnOnTime = rtdZoneDeviceLastChange(iZone)

                                        If rtsValveProtectDevice <> "" And rtsValveProtectDevice <> rtsZoneDeviceCode(iZone) Then
                                            'send x10 command if on
                                            If hs.isOn(rtsValveProtectDevice) Then

                                                hs.ExecX10NoLog(rtsValveProtectDevice, "OFF", 0)

                                                SaveDeviceToDB(rtsValveProtectDevice)

                                            End If

                                        End If

                                        If bOverride Then

                                            ' The duration is passed in whole minutes to
                                            ' SendValveCommand: the manual minutes in override,
                                            ' otherwise the monthly minutes scaled by the
                                            ' next-start factor.
                                            iNewZoneRunTime = rtiZoneManualDuration(iZone)

                                        Else

                                            iNewZoneRunTime = CShort(rtiZoneDurationMonth(iTimeSlot, iZone) * rtnAreaNextStartDuration(iArea))

                                        End If

                                        ' The hourly water baseline is set to the reading minus
                                        ' the use already counted this hour, so hourly accounting
                                        ' continues without a jump. The fertilizer baseline is
                                        ' simply the current reading.
                                        rtiZoneWaterMeterReadingHour(iZone) = MeasureWater(iArea) - rtiZoneWaterUseHour(iZone)

                                        rtiZoneFertMeterReadingHour(iZone) = MeasureFert(iArea)

                                        If rtsAreaFertDeviceCode(iArea) <> "" Then

                                            If rtnZoneFertFactor(iZone) > 0 Then

                                                SendFertCommand(rtsAreaFertDeviceCode(iArea), "ON", iArea)

                                            End If

                                        End If

                                        SendValveCommand(iZone, "on", bOverride, iNewZoneRunTime)

                                        ' The per-minute moisture increment is worked out only on
                                        ' the first or only round-robin pass. For example, (1.0 -
                                        ' 0.4) / 20 minutes gives 0.03. A seconds-only duration (0
                                        ' minutes) sets it to 1.0, so one step reaches saturation.
                                        If rtiZoneRoundRobinCount(iZone) = rtiAreaRoundRobinCount(iArea) Or rtiAreaRoundRobinCount(iArea) = 1 Then

                                            nMultiplier = CSng(rtiZoneDurationMonth(iTimeSlot, iZone) * rtnAreaNextStartDuration(iArea))

                                            If nMultiplier > 0.0 Then

                                                If rtbAreaAddDeltaMoistureForCycle(iArea) And rtiAreaControlStrategy(iArea) = rtiCALCULATED Then

                                                    rtnZoneMoistureIncrement(iZone) = (rtnSaturationInches100Percent - rtnAreaCalcMoistureLevel(iArea)) / (rtiZoneDurationMonth(iTimeSlot, iZone) * rtnAreaNextStartDuration(iArea))

                                                Else

                                                    rtnZoneMoistureIncrement(iZone) = (rtnSaturationInches100Percent - rtnZoneCalculatedMoistureLevel(iZone)) / (rtiZoneDurationMonth(iTimeSlot, iZone) * rtnAreaNextStartDuration(iArea))

                                                End If

                                            Else

                                                rtnZoneMoistureIncrement(iZone) = 1.0F

                                            End If

                                        End If

                                        If Not bOverride Then

                                            ' A seconds-only zone lowers the next timer interval
                                            ' to those seconds. For example, 0 minutes 45 seconds
                                            ' gives a 45-second interval, so the zone is turned
                                            ' off on time.
                                            If rtiZoneDurationMonthSeconds(iTimeSlot, iZone) > 0 And rtiZoneDurationMonth(iTimeSlot, iZone) = 0 Then

                                                If iNextTimerInterval > rtiZoneDurationMonthSeconds(iTimeSlot, iZone) Then

                                                    'set the current minimum nonzero seconds remaining 
                                                    'for the rest of the zones in this iteration.
                                                    If rtiZoneDurationMonthSeconds(iTimeSlot, iZone) < iMinNextTimerInterval Then

                                                        iMinNextTimerInterval = rtiZoneDurationMonthSeconds(iTimeSlot, iZone)

                                                    End If

                                                End If

                                            End If
                                        End If

                                        Pump("on", iArea)

                                    End If

                                    ' The area's current zone is recorded whenever the limits
                                    ' allow the zone, even if the duration check above sent no
                                    ' command.
                                    rtsAreaCurrentZone(iArea) = rtsZoneDeviceCode(iZone)

                                    ' The valve-protect device is switched on together with the
                                    ' zone, having been switched off before the zone command.
                                    If rtsValveProtectDevice <> "" And rtsValveProtectDevice <> rtsZoneDeviceCode(iZone) Then

                                        hs.ExecX10NoLog(rtsValveProtectDevice, "ON", 0)

                                        SaveDeviceToDB(rtsValveProtectDevice)

                                    End If

                                    ' Without a protect device the start is queued through
                                    ' AddAction; with one, it is only logged. Either way the
                                    ' last-change time is set to the pass timestamp.
                                    If rtsValveProtectDevice = "" Then

                                        AddAction(rtsZoneDeviceCode(iZone), "on", 0, 5)

                                        If rtbDebugLog Then
                                            hsWritelog("dalraTo Debug", "OnCommand 12930 Was rtdZoneDeviceLastChange(" & CStr(iZone) & ")=" & CStr(rtdZoneDeviceLastChange(iZone)) & ", NowIs=" & CStr(dAreaNow(iArea)))
                                        End If

                                        rtdZoneDeviceLastChange(iZone) = dAreaNow(iArea)

                                    Else

                                        LogValveAction(rtsZoneDeviceCode(iZone), "on", 1)

                                        If rtbDebugLog Then
                                            hsWritelog("dalraTo Debug", "OnCommand 12960 Was rtdZoneDeviceLastChange(" & CStr(iZone) & ")=" & CStr(rtdZoneDeviceLastChange(iZone)) & ", NowIs=" & CStr(dAreaNow(iArea)))
                                        End If

                                        rtdZoneDeviceLastChange(iZone) = dAreaNow(iArea)

                                    End If

                                    ' The counters are updated immediately, so later zones in this
                                    ' pass are checked against the load that includes this start.
                                    iValveOnCount(iArea) = iValveOnCount(iArea) + 1

                                    iValveOnCountTotal = iValveOnCountTotal + 1

                                    iFlowTotal = iFlowTotal + rtiZoneFlow(iZone)

                                    iAreaStartFlow(iArea) = iAreaStartFlow(iArea) + rtiZoneFlow(iZone)

                                    ' When the sequential limit is reached, the rest of this
                                    ' area's zones are skipped; the loop still moves on to the
                                    ' next area.
                                    If bCycleActiveSequential Then

                                        Exit For

                                    End If

                                End If

                            End If

                        Next

                    Next

                End If

            End If

            'reset total Minutes
            bAreaOn = False

            rtiAreaMinutesRemaining(8) = 0

            For iArea = 0 To rtiAreaUbound

                rtiAreaMinutesRemaining(iArea) = 0

                iTimeSlot = rtiAreaTimeSlot(iArea)

                ' bBooleanLoop marks an area that is running a multi-pass round robin. Its
                ' remaining minutes then cover only the passes still to come.
                bBooleanLoop = hs.isOn(rtsHouseCode & CStr(45 + iArea)) And rtiAreaRoundRobinCount(iArea) > 1

                iLoopExpression = -1

                For iZone = 0 To rtiZoneUbound

                    If rtiZoneArea(iZone) = iArea Then

                        ' iLoopExpression starts at one less than the first zone's pass count and
                        ' switches to the pass count of any zone that is on. It is the number of
                        ' passes still owed.
                        If iLoopExpression = -1 Then

                            iLoopExpression = rtiZoneRoundRobinCount(iZone) - 1

                        End If

                        bLoopItemCalc = Not hs.isOff(rtsZoneDeviceCode(iZone)) And hs.isOn(rtsHouseCode & CStr(45 + iArea))

                        If bLoopItemCalc Then

                            iLoopExpression = rtiZoneRoundRobinCount(iZone)

                        End If

                        'Need to show minutes left on start floating line
                        If rtbZoneToBeWatered(iZone) Or bLoopItemCalc Or bBooleanLoop Then

                            If rtbZoneManualEnable(iZone) Then

                                iZoneOverrideDuration = rtiZoneManualDuration(iZone)

                            ElseIf bBooleanLoop Then

                                ' Remaining minutes for a round-robin zone: total scheduled
                                ' seconds minus run time, times the share of passes left, divided
                                ' by 60. For example, (750 - 250) * 2/3 / 60 is about 5.56, which
                                ' CShort rounds to 6.
                                iZoneOverrideDuration = CShort(((rtiZoneDurationMonth(iTimeSlot, iZone) * 60 + rtiZoneDurationMonthSeconds(iTimeSlot, iZone)) * rtnAreaNextStartDuration(iArea) - CInt(rtnZoneRunTime(iZone))) * (iLoopExpression / rtiAreaRoundRobinCount(iArea)) / 60)

                            Else

                                iZoneOverrideDuration = CShort(rtiZoneDurationMonth(iTimeSlot, iZone) * rtnAreaNextStartDuration(iArea))

                            End If

                            ' Minutes already run are subtracted per zone, so the area total
                            ' counts down while zones run.
                            rtiAreaMinutesRemaining(iArea) = rtiAreaMinutesRemaining(iArea) + iZoneOverrideDuration - CInt(rtnZoneRunTime(iZone) / 60)

                        End If

                    End If

                Next

                sDevName = rtsHouseCode & CStr(iArea + 45)

                ' The area's status device is written only when its value changes, which avoids an
                ' event on every pass.
                If hs.DeviceValue(sDevName) <> rtiAreaMinutesRemaining(iArea) Then

                    Sprinklers.ValueChangeEvent(sDevName, rtiAreaMinutesRemaining(iArea))

                End If

                rtiAreaMinutesRemaining(8) = rtiAreaMinutesRemaining(8) + rtiAreaMinutesRemaining(iArea)

                ' bMoistureReading becomes true when any zone of the area is on. It marks the area
                ' as active and blocks sensor updates while watering.
                bMoistureReading = False

                For iZone = 0 To rtiZoneUbound

                    If rtiZoneArea(iZone) = iArea Then

                        If hs.isOn(rtsZoneDeviceCode(iZone)) Then

                            bMoistureReading = True

                            bAreaOn = True

                            Exit For

                        End If

                    End If

                Next

                If rtbDebugLog Then
                    hsWritelog("dalraTo Debug", "AreaOn(" & CStr(iArea) & ")=" & CStr(bMoistureReading))
                End If

                sTmp = Database.WaterUse30Days(45 + iArea, rtiAreaWaterUseLimitOption(iArea))

                FormatHTML(45 + iArea, sTmp, bMoistureReading)

                If rtiAreaControlStrategy(iArea) = rtiMEASURED Then

                    If rtbAreaMoistureByZone(iArea) Then

                        For iZone = 0 To rtiZoneUbound

                            If rtiZoneArea(iZone) = iArea Then

                                ' Readings are normalised between the 0% and 100% calibration
                                ' points. A dryness sensor falls as the soil gets wetter, so the
                                ' subtraction is reversed. For example, with 0% = 800, 100% = 200
                                ' and a reading of 500: (800 - 500) / 600 = 0.5. Results are
                                ' clamped to ±2.
                                If rtbAreaDrynessSensor(iArea) Then

                                    'Moisture level= (sensor at 0% - reading)/(sensor at 0% - sensor at 100) {0% is a moisture sensor reading higher than 100%
                                    nAreaCalcMoistureLevel = (rtnAreaMeasured0Percent(iArea) - CSng(InternationalDecimal(StripHTML(hs.DeviceString(rtsHouseCode2 & CStr(iZone + 1)))))) / (rtnAreaMeasured0Percent(iArea) - rtnAreaMeasured100Percent(iArea))

                                Else

                                    nAreaCalcMoistureLevel = (CSng(InternationalDecimal(StripHTML(hs.DeviceString(rtsHouseCode2 & CStr(iZone + 1))))) - rtnAreaMeasured0Percent(iArea)) / (rtnAreaMeasured100Percent(iArea) - rtnAreaMeasured0Percent(iArea))

                                End If

                                If nAreaCalcMoistureLevel > 2.0 Then

                                    nAreaCalcMoistureLevel = 2.0

                                ElseIf nAreaCalcMoistureLevel < -2.0 Then

                                    nAreaCalcMoistureLevel = -2.0

                                End If

                                ' A zone's measured level is refreshed only while its area is
                                ' idle. The threshold latch and watered-today flag are cleared, so
                                ' a zone with a sensor can be watered again after drying.
                                If Not bMoistureReading Then

                                    rtbZoneMeasuredThresholdReached(iZone) = False

                                    rtnZoneMeasuredMoistureLevel(iZone) = nAreaCalcMoistureLevel

                                    If Not rtsZoneSoilSensorID(iZone) = "" Then

                                        rtbZoneWateredToday(iZone) = False

                                        If rtbDebugLog Then

                                            hsWritelog("dalraTo Debug", "Zone Measurement(" & CStr(iZone) & ")=" & CStr(rtnZoneMeasuredMoistureLevel(iZone)) & ", Max Sensor=" & CStr(rtnAreaMeasured100Percent(iArea)) & ", Threshold=" & CStr(rtnAreaMeasuredThreshold(iArea)) & ", MinSensor=" & CStr(rtnAreaMeasured0Percent(iArea)))

                                        End If

                                    End If

                                End If

                            End If

                        Next

                    Else

                        If rtbAreaDrynessSensor(iArea) Then

                            'Moisture level= (sensor at 0% - reading)/(sensor at 0% - sensor at 100) {0% is a moisture sensor reading higher than 100%
                            nAreaCalcMoistureLevel = (rtnAreaMeasured0Percent(iArea) - CSng(InternationalDecimal(StripHTML(hs.DeviceString(rtsHouseCode & CStr(37 + iArea)))))) / (rtnAreaMeasured0Percent(iArea) - rtnAreaMeasured100Percent(iArea))

                        Else

                            nAreaCalcMoistureLevel = (CSng(InternationalDecimal(StripHTML(hs.DeviceString(rtsHouseCode & CStr(37 + iArea))))) - rtnAreaMeasured0Percent(iArea)) / (rtnAreaMeasured100Percent(iArea) - rtnAreaMeasured0Percent(iArea))

                        End If

                        If nAreaCalcMoistureLevel > 2.0 Then

                            nAreaCalcMoistureLevel = 2.0

                        ElseIf nAreaCalcMoistureLevel < -2.0 Then

                            nAreaCalcMoistureLevel = -2.0

                        End If

                        ' The area-wide reading is refreshed only while no zone runs and no delay
                        ' is pending, so a soaking area keeps its last level.
                        If Not (bMoistureReading Or bAreaDelay(iArea) Or dAreaTimeDelayIsOver(iArea) > Now And dAreaTimeDelayIsOver(iArea) <> #1/1/2050#) Then

                            rtbAreaMeasuredThresholdReached(iArea) = False

                            rtnAreaMeasuredMoistureLevel(iArea) = nAreaCalcMoistureLevel

                            For iZone = 0 To rtiZoneUbound

                                If rtiZoneArea(iZone) = iArea And (rtbAreaMoistureByZone(iArea) Or (Not rtsAreaMeasuredDevice(iArea) = "" And Not rtbAreaMoistureByZone(iArea))) Then

                                    rtbZoneWateredToday(iZone) = False

                                    If rtbDebugLog Then

                                        hsWritelog("dalraTo Debug", "Measurement Calc=" & CStr(rtnAreaMeasuredMoistureLevel(iArea)) & ", Max Sensor=" & CStr(rtnAreaMeasured100Percent(iArea)) & ", Threshold=" & CStr(rtnAreaMeasuredThreshold(iArea)) & ", MinSensor=" & CStr(rtnAreaMeasured0Percent(iArea)))

                                    End If

                                End If

                            Next

                        End If

                    End If

                End If

            Next

            ' The site total of remaining minutes is written only when it changes, just as the
            ' per-area values are.
            sDevName = rtsHouseCode & CStr(53)

            If hs.DeviceValue(sDevName) <> rtiAreaMinutesRemaining(8) Then
                Sprinklers.ValueChangeEvent(sDevName, rtiAreaMinutesRemaining(8))
            End If

            sTmp = Database.WaterUse30Days(53, rtiWaterUseLimitOption)

            FormatHTML(53, sTmp, bAreaOn)

            If rtbDebugLog Then

                hsWritelog("dalraTo Debug", "Cycle Active(0)=" & CStr(rtbAreaCycleActive(0)) & ", Anything On=" & CStr(bAreaOn))

                sZones = "bZoneIsRunning="

                For iZone = 0 To rtiZoneUbound

                    If hs.isOn(rtsZoneDeviceCode(iZone)) Then

                        sZones = sZones & ",1"

                    Else

                        sZones = sZones & ",0"

                    End If

                Next

                hsWritelog("dalraTo Debug", sZones)

                sZones = ""

                For iArea = 0 To 2

                    sZones = sZones & "rtiAreaStartTime(" & CStr(iArea) & ")="

                    For iSlot = 0 To 23

                        sZones = sZones & CStr(rtiAreaStartTime(iArea, iSlot)) & ","

                    Next

                Next

                hsWritelog("dalraTo Debug", sZones)

                sZones = "rtbZoneWateredToday="

                For iZone = 0 To rtiZoneUbound

                    sZones = sZones & CStr(rtbZoneWateredToday(iZone)) & ","

                Next

                hsWritelog("dalraTo Debug", sZones)

                sZones = "rtiAreaNextStartTime="

                For iArea = 0 To 2

                    sZones = sZones & CStr(rtiAreaNextStartTime(iArea)) & ","

                Next

                hsWritelog("dalraTo Debug", sZones)

            End If

            ' The pump and fertilizer managers run after every valve change of this pass, so they
            ' act on the final valve states.
            ManagePump()

            ManagePumpOff()

            ManageFert()

            FormatHTML(1, "", bMinDaysBetweenWater)
            FormatHTML(10, "", rtbMinDaysBetweenWater)

            ' 1000 is above any moisture percentage, so the first zone that is off replaces it. A
            ' value of -1 in iDownToMinArea means no zone that is off was found.
            iDownToMinZone = 1000

            iDownToMinArea = -1

            iLastOnZone = 0

            bWaterReserved = False

            For iZone = 0 To rtiZoneUbound

                ' Syringe state 2 advances to 3 and drops the accumulated run time, so the syringe
                ' run is not counted as watering.
                If rtiZoneSyringDone(iZone) = 2 Then

                    rtiZoneSyringDone(iZone) = 3

                    rtnZoneRunTime(iZone) = 0

                End If

                ' One zone with no cycles left is enough to light the reserve indicator.
                If rtiZoneMaxCycles(iZone) <= 0 Then

                    bWaterReserved = True

                End If

                sDevName = rtsZoneDeviceCode(iZone)
                bOverrideOK = hs.isOn(sDevName)

                ' A zone marked watered that is not on has its accumulated run time cleared, so a
                ' finished cycle cannot resume.
                If rtbZoneWateredToday(iZone) And Not bOverrideOK Then

                    rtnZoneRunTime(iZone) = 0

                End If

                iArea = rtiZoneArea(iZone)

                If iArea >= 0 Then

                    '***Codesection for Moisture based on measurement
                    If rtiAreaControlStrategy(iArea) = rtiMEASURED Then

                        If rtbAreaMoistureByZone(iArea) Then

                            rtnZoneCalculatedMoistureLevel(iZone) = rtnZoneMeasuredMoistureLevel(iZone)

                        Else

                            rtnZoneCalculatedMoistureLevel(iZone) = rtnAreaMeasuredMoistureLevel(iArea)

                        End If

                    End If

                End If

                ' A running zone's display is refreshed, then its last-change time is restored, so
                ' the refresh does not reset the start time used for run-time accounting.
                If bOverrideOK Then

                    dDeviceStartDateTime = hs.DeviceLastChange(sDevName)

                    FormatSprinkler(sDevName, "ON", False)

                    hs.SetDeviceLastChange(sDevName, dDeviceStartDateTime)

                    iLastOnZone = iZone

                    iMoistureLevelPercent = CInt(rtnZoneCalculatedMoistureLevel(iZone) * 100)

                Else

                    ' Moisture is published only when the whole percentage changes. For example,
                    ' 0.423 gives 42 and 0.426 gives 43, so that change is published, while 0.421
                    ' to 0.424 is not.
                    iCalcMoistureLevelPercent = CInt(rtnZoneCalculatedMoistureLevel(iZone) * 100)

                    iVirtualZoneMositureLevelPercent = CInt(rtnZonePreviousCalculatedMoistureLevel(iZone) * 100)

                    If iCalcMoistureLevelPercent <> iVirtualZoneMositureLevelPercent Then

                        rtnZonePreviousCalculatedMoistureLevel(iZone) = rtnZoneCalculatedMoistureLevel(iZone)

                        dDeviceStartDateTime = hs.DeviceLastChange(sDevName)

                        If Not rtbUseDeviceValue Then

                            If rtbDebugLog Then

                                hsWritelog("dalraTo Debug", "EvaluateWaterNow MoistureValueChange Zone " & CStr(iZone) & "/" & CStr(hs.DeviceLastChange(sDevName)) & ",Value=" & CStr(iCalcMoistureLevelPercent) & ",Device=" & sDevName)

                            End If

                            Sprinklers.ValueChangeEvent(sDevName, iCalcMoistureLevelPercent)

                        End If

                        If bOverrideOK Then

                            FormatSprinkler(sDevName, "ON", False)

                        ElseIf hs.isOff(sDevName) Then

                            FormatSprinkler(sDevName, "OFF", False)

                        Else

                            FormatSprinkler(sDevName, "FAIL", False)

                        End If

                        hs.SetDeviceLastChange(sDevName, dDeviceStartDateTime)

                        SaveDeviceToDB(sDevName)

                    End If

                    ' Only zones that are off compete for the lowest moisture. If every zone is
                    ' on, the last one on, with its moisture, is shown instead.
                    If iCalcMoistureLevelPercent < iDownToMinZone Then

                        iDownToMinZone = iCalcMoistureLevelPercent

                        iDownToMinArea = iZone

                    End If

                End If

                ' Exit-manual requests last exactly one pass; they are cleared after both turn-off
                ' stages have used them.
                rtbZoneExitManualControl(iZone) = False

            Next

            FormatHTML(25, "", bWaterReserved)

            If iDownToMinArea = -1 Then

                iDownToMinArea = iLastOnZone

                iDownToMinZone = iMoistureLevelPercent

            End If

            iAreaWaterUsed = 0

            ' Area water use is counted from the meter reading at midnight. The daily maximum
            ' notice is logged once per area, since the notified flag stays set.
            For iArea = 0 To rtiAreaUbound

                iWater = MeasureWater(iArea) - rtiAreaWaterMeterAtMidnight(iArea)
                iAreaWaterUsed = iAreaWaterUsed + iWater

                If rtiAreaWaterMeterMax(iArea) > 0 Then

                    If Not rtbAreaWaterMeterNotified(iArea) Then

                        If iWater > rtiAreaWaterMeterMax(iArea) Then

                            rtbAreaWaterMeterNotified(iArea) = True

                            hsWritelog("dalraTo", "Area " & CStr(iArea + 1) & " water consumption exceeded daily maximum of " & CStr(rtiAreaWaterMeterMax(iArea)))

                        End If

                    End If

                End If

                ' With the next-time option, the start state is decided once, when the minute of
                ' the day reaches the first start time. For example, a start of 360 (06:00) is
                ' reached at 06:00, since 361 >= 361. Without the option it is decided on every
                ' pass. State 2 feeds the AreaInhibit call.
                If rtbAreaStartNextTimeOption(iArea) Then
                    '*** Flag for Delayed ET Start TIME

                    If CInt(Val(CStr(DatePart(DateInterval.Hour, Now))) * 60 + Database.ValNum(CStr(DatePart(DateInterval.Minute, Now))) + 1) >= rtiAreaStartTime(iArea, 0) + 1 Then

                        If rtiAreaDelayedETStartState(iArea) = 0 Then

                            If SoilTriggerThresholdReached(iArea) Then

                                rtiAreaDelayedETStartState(iArea) = 2

                            Else

                                rtiAreaDelayedETStartState(iArea) = 1

                            End If

                        End If

                    End If

                Else

                    If SoilTriggerThresholdReached(iArea) Then

                        rtiAreaDelayedETStartState(iArea) = 2

                    Else

                        rtiAreaDelayedETStartState(iArea) = 1

                    End If

                End If

            Next

            ' The tank gains the fill rate for the elapsed seconds and loses the site water used
            ' since the last pass. For example, 600 seconds at 36 per hour adds 6; with 10 used,
            ' the net is -4. The result is clamped between 0 and the maximum.
            rtiWaterTankLevel = rtiWaterTankLevel + CInt(DateDiff("s", rtdPreviousWaterTankDate, Now) * rtnWaterTankFillRatePerHour / 3600) - (iAreaWaterUsed - rtiPreviousSiteWater)
            rtdPreviousWaterTankDate = Now
            rtiPreviousSiteWater = iAreaWaterUsed

            If rtiWaterTankLevel > rtiWaterTankLevelMax Then

                rtiWaterTankLevel = rtiWaterTankLevelMax

            ElseIf rtiWaterTankLevel < 0 Then

                rtiWaterTankLevel = 0

            End If

            'if not enabled, set on if liquid over half level.
            If hs.isOn(rtsHouseCode & CStr(62)) Then

                ' With the enabling device on, the tank state is on at or above the minimum level.
                ' Otherwise it needs the midpoint between minimum and maximum; for example,
                ' minimum 20 and maximum 100 give 60.
                bTempTankState = rtiWaterTankLevel >= rtiWaterTankLevelMin

            Else

                bTempTankState = rtiWaterTankLevel >= rtiWaterTankLevelMax - CInt(rtiWaterTankLevelMax - rtiWaterTankLevelMin) / 2

            End If

            ' With no maximum configured, the fill fraction is reported as 0 instead of dividing
            ' by zero.
            If rtiWaterTankLevelMax = 0 Then

                nTankLevel = 0

            Else

                nTankLevel = CSng(rtiWaterTankLevel) / CSng(rtiWaterTankLevelMax)

            End If

            If rtbDebugLog Then

                hsWritelog("dalraTo Debug", "rtiWaterTankLevel=" & CStr(rtiWaterTankLevel) & ", rtiPreviousSiteWater=" & CStr(rtiPreviousSiteWater) & ", rtiWaterTankLevelMax=" & CStr(rtiWaterTankLevelMax) & ", rtiWaterTankLevelMin= " & CStr(rtiWaterTankLevelMin) & ", DeviceOn=" & CStr(hs.isOn(rtsHouseCode & CStr(62))) & ", bTankState=" & CStr(bTempTankState) & ", nTankLevel=" & CStr(nTankLevel))

            End If

            FormatWaterTank(bTempTankState, nTankLevel, rtiWaterTankLevel)

            sDevName = rtsHouseCode & CStr(84)

            ' When the value changes, the lowest moisture is published, with the name of that
            ' zone's device (the zone index in iDownToMinArea) if the device exists. Its
            ' last-change time is set to now.
            If iDownToMinZone * 100 <> hs.DeviceValue(sDevName) Then

                Sprinklers.ValueChangeEvent(sDevName, iDownToMinZone)

                iDevRef = hs.DeviceExists(rtsZoneDeviceCode(iDownToMinArea))

                If iDevRef > -1 Then

                    lDeviceRef = hs.GetDevice(iDevRef)

                    sDeviceName = ""

                    If HS3 Then
                        sDeviceName = oHS.Device_Name(lDeviceRef)
                    Else
                        sDeviceName = lDeviceRef.name
                    End If

                    FormatHTML(84, CStr(iDownToMinZone) & "% at <br>" & sDeviceName, True)

                Else

                    FormatHTML(84, CStr(iDownToMinZone) & "%", True)

                End If

                hs.SetDeviceLastChange(sDevName, Now)

            End If

            ' The notice window ends rtiNotifyMinutes after it opened. The 1/1/2000 reset value
            ' always lies in the past, so this also runs on every pass with no notice.
            If DateAdd(DateInterval.Minute, rtiNotifyMinutes, rtdNotificationTime) < Now Then

                rtbNotificationOfAreaStarting = False

                rtdNotificationTime = #1/1/2000#

                rtbDelayedStart = False

            End If

            '***MANUAL CONTROL exit
            If CheckIfManualModeDone() Then

                ' Once manual mode is done, every zone gets its automatic watered flag and run
                ' time back, and the override device is switched off. The next pass therefore runs
                ' in automatic mode.
                For iZoneTest = 0 To rtiZoneUbound

                    rtbZoneWateredToday(iZoneTest) = rtbZoneAutoWateredToday(iZoneTest)

                    rtnZoneRunTime(iZoneTest) = rtnZoneAutoRunTime(iZoneTest)

                Next

                hs.SetDeviceStatus(rtsOverrideDeviceCode, DeviceStatus.OFF_)

                SaveDeviceToDB(rtsOverrideDeviceCode)

            End If

            ' The last records of the sprinkler, water and fertilizer tables are updated on every
            ' pass, after all meter readings above.
            Database.UpdateSprinklerTableLastRecord()

            Database.UpdateWaterTableLastRecord()

            Database.UpdateFertTableLastRecord()

            Sprinklers.NotifyBackup()

            PollRain8NetStatus()

            PollEtherRainStatus()

            ' The flag is cleared before the re-run so the recursive call passes the entry guard.
            ' The re-run sets the timer and saves state itself, and then this call does the same
            ' again.
            rtbEvaluateWaterNowActive = False

            If rtbReEvaluateWaterNow Then

                rtbReEvaluateWaterNow = False

                EvaluateWaterNow()

            End If

            With Timer1

                ' Timer1 is disabled while its interval is changed and enabled again afterwards.
                .Enabled = False

                iNextTimerInterval = iMinNextTimerInterval

                ' With no short zone pending, the next tick is aligned to the next whole minute.
                ' For example, at :12.300 this gives 48*1000 - 300 = 47,700 ms. Under one second
                ' adds a minute, and a non-positive value falls back to 60,000 ms.
                If iNextTimerInterval = 60 Then

                    iNextTimerInterval = (60 - Now.Second) * 1000 - Now.Millisecond

                    If rtbDebugLog Then

                        hsWritelog("dalraTo Debug", "NextTimerInterval=" & CStr(iNextTimerInterval) & ", MinNextTimerInterval=" & CStr(iMinNextTimerInterval))

                    End If

                    If iNextTimerInterval > 0 Then

                        If iNextTimerInterval < 1000 Then

                            iNextTimerInterval = 60000 + iNextTimerInterval

                        End If

                        .Interval = iNextTimerInterval

                    Else

                        .Interval = 60000

                    End If

                Else

                    If rtbDebugLog Then

                        hsWritelog("dalraTo Debug", "NextTimerInterval=" & CStr(iNextTimerInterval))

                    End If

                    ' A short zone sets the timer to its seconds, minus the current milliseconds.
                    ' For example, 30 seconds at .400 gives 29,600 ms.
                    .Interval = iNextTimerInterval * 1000 - Now.Millisecond

                End If

                .Enabled = True

            End With

            ' State is saved after the timer is re-armed, on every pass that reaches this point.
            SaveState()

            rtbEvaluateWaterNowActive = False

        Catch ex As Exception

            ' The zone and area variables hold whatever the failing loop was handling. The flag is
            ' cleared so the next call can run, and Timer1 settings are not changed in this path.
            hsWritelogEx("dalraTo", "EvaluateWaterNow Zone=" & CStr(iZone) & ", Area=" & CStr(iArea), ex.Message)

            rtbEvaluateWaterNowActive = False

        End Try

    End Sub

#End Region

End Class
