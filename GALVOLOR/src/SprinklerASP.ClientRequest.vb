' Applies one posted web form to the sprinkler controller. Each field that hsForm returns as
' non-empty triggers a change to the shared rt* arrays and flags, an ini write, or a call on
' oRealTimeClass. A seasonal on or off value is handled first and ends the request. Otherwise the
' code makes one pass over every lAreaNdx whose rtiZoneArea group is not negative, applying
' durations and per-entry or per-group actions, then applies site-wide actions, then run controls
' such as stop, start and pause. Ini writes are flushed once near the end, and if any action reset
' watering progress, the schedule is advanced and re-evaluated last.
Option Strict Off
Option Explicit On


Partial Module SprinklerASP
    ''' <summary>
    ''' Option Strict Off lets oRequest arrive as a late-bound Object and lets Integer and Boolean
    ''' values convert implicitly, as in the Short and string assignments below. Any exception is
    ''' caught at the end and only its message is logged. State changed by earlier steps stays
    ''' changed, and the later ini flush and schedule advance do not run for that request.
    ''' </summary>
    Public Sub ClientRequest(ByVal oRequest As Object)

        Dim lZone As Short
        Dim lArea As Integer
        Dim gotSkip As Boolean
        Dim bSkipped As Boolean
        Dim bStartNow As Boolean
        Dim iNewDuration As Short
        Dim bRestart As Boolean
        Dim bBroadcast As Boolean
        Dim bManualStart As Boolean
        Dim iLastValidSlot As Short

        ' Holds one valve-entry count for each group 0 to 7. It is read from the MaxZones<n> keys
        ' of the ZONES section, with 12 as the default, and it bounds the key search for that
        ' group below.
        Dim iZones(7) As Short

        Dim lAreaNdx As Short

        ' Filled by MinutesAndSeconds. Element 0 becomes the area's default manual duration and
        ' element 1 its seconds counterpart.
        Dim iDuration() As Integer

        Dim sValveIniString As String
        Dim sKey As String
        Dim sReply As String
        Dim sBuffer As String
        Dim iStart As Short
        Dim sDeviceCode As String

        Dim sFunc As String

        ' Updated before each step to mark how far the request has got.
        Dim iError As Integer
        Try

            iError = 1170

            ' An Exit field stops restarting and raises rtbExit, but it does not end the request,
            ' so every later field in the same form is still processed.
            sFunc = "Exit"
            sReply = Trim(hsForm(oRequest, sFunc))
            If sReply <> "" Then
                StopRestart()
                rtbExit = True
            End If

            iError = 1172

            ' The trimmed reply must equal one of the two seasonal constants exactly. Any other
            ' value, including an empty one, falls through to the normal form handling below.
            sFunc = "Seasonal"
            sReply = Trim(hsForm(oRequest, sFunc))

            iError = 1180
            If sReply = SEASONAL_SHUTDOWN_ON Then
                iError = 1190
                ' Turning seasonal shutdown on sets the seasonal device ON, passes True to
                ' FormatHTML and raises rtbNotInSeason before asking for a fresh evaluation. Exit
                ' Sub then skips every later field, the ini flush and the schedule advance.
                hs.SetDeviceStatus(rtsSeasonalDeviceCode, DeviceStatus.ON_)
                iError = 1200
                FormatHTML(20, "", True)
                iError = 1210
                rtbNotInSeason = True
                iError = 1220
                oRealTimeClass.WaitForEvaluateWaterNow()
                iError = 1230
                Exit Sub
            ElseIf sReply = SEASONAL_SHUTDOWN_OFF Then
                ' Mirror of the ON branch, using OFF and False. It also returns at once, so any
                ' other fields posted with it are ignored.
                iError = 1250
                hs.SetDeviceStatus(rtsSeasonalDeviceCode, DeviceStatus.OFF_)
                iError = 1260
                FormatHTML(20, "", False)
                iError = 1270
                rtbNotInSeason = False
                iError = 1280
                oRealTimeClass.WaitForEvaluateWaterNow()
                iError = 1290
                Exit Sub
            End If

            iError = 20
            For lZone = 0 To 7
                iError = 30
                ' GetIniNumber's result is narrowed to Short implicitly. Keys MaxZones0 through
                ' MaxZones7 fill the eight elements.
                iZones(lZone) = GetIniNumber("MaxZones" & lZone, 12, "ZONES")
                iError = 40
            Next lZone

            iError = 50
            ' A skipcycle field anywhere in the form marks every area of a valid group as watered
            ' inside the loop, and later every entry on the site.
            gotSkip = (hsForm(oRequest, "skipcycle") <> "")
            iError = 60
            ' bSkipped records whether any action reset watering progress. When it ends True, the
            ' schedule is advanced after the ini flush.
            bSkipped = False
            iError = 70
            ' bBroadcast becomes True once any area is due to start now. It then triggers the same
            ' manual start as a manualstart field near the end.
            bBroadcast = False
            iError = 80
            ' Either site-wide run field forces bStartNow for every area reached in the loop, so
            ' the per-group RunAreaNow fields no longer matter.
            bManualStart = (hsForm(oRequest, "ManualStartAll") <> "") Or (hsForm(oRequest, "RunSiteNow") <> "")
            iError = 90
            ' Each lAreaNdx maps through rtiZoneArea to a group lZone. Fields suffixed with
            ' lAreaNdx act on that one entry, and fields suffixed with lZone act on the whole
            ' group. The group fields are tested inside this loop, so a group field runs once for
            ' each area in its group. For example, a group with 3 areas repeats its inner loop 3
            ' times, with the same end state apart from the Now timestamps.
            For lAreaNdx = 0 To rtiZoneUbound
                iError = 100
                lZone = rtiZoneArea(lAreaNdx)
                iError = 110
                ' A negative group marks an unassigned entry. None of its per-entry fields are
                ' read and none of its durations are saved.
                If lZone >= 0 Then
                    iError = 120
                    iLastValidSlot = LastValidTimeSlot(lZone)

                    iError = 130
                    If bManualStart = False Then
                        iError = 140
                        ' RunAreaNow is keyed by group, so one such field starts every area that
                        ' maps to that group.
                        bStartNow = (hsForm(oRequest, "RunAreaNow" & lZone) <> "")
                        iError = 150
                    Else
                        iError = 160
                        bStartNow = True
                        iError = 170
                    End If
                    iError = 180
                    bBroadcast = bBroadcast Or bStartNow
                    iError = 190
                    ' The manual duration text is parsed on every submit, so the default is
                    ' overwritten even when no start is requested. Empty text still goes through
                    ' MinutesAndSeconds.
                    sBuffer = Trim(hsForm(oRequest, "manualduration" & lAreaNdx))
                    iError = 200
                    iDuration = MinutesAndSeconds(sBuffer)
                    iError = 210
                    rtiZoneManualDurationDefault(lAreaNdx) = iDuration(0)
                    iError = 220
                    rtiZoneManualDurationDefaultSeconds(lAreaNdx) = iDuration(1)
                    iError = 230
                    ' The ini keys for this group are "<lZone>_<n>", with n running from 0 to
                    ' iZones(lZone)-1. A valve entry naming a unit key is read as that unit's
                    ' device code, as the zone time page does. Device codes are compared ignoring
                    ' case, and blank entries never match. Only the first matching valve entry is
                    ' rewritten. If none matches, or iZones is 0, nothing is saved for this slot.
                    sKey = CStr(lZone) & "_"
                    iError = 240
                    For iStart = 0 To iZones(lZone) - 1
                        ' For lZone 2 and iStart 5, this reads Valve2_5, and a match writes
                        ' AutoMins2_5, ManualMins2_5, SyringMins2_5, Flow2_5 and FlowMax2_5.
                        sValveIniString = hs.GetIniSetting("ZONES", "Valve" & sKey & iStart, "", "dalraTo.ini")
                        If Rain8UnitDictionary.ContainsKey(sValveIniString) Then sValveIniString = Rain8UnitDictionary(sValveIniString).DC
                        iError = 250
                        If sValveIniString <> "" AndAlso sValveIniString.ToUpper = rtsZoneDeviceCode(lAreaNdx).ToUpper Then
                            iError = 260
                            ' The Using block owns the FastString that builds this one ini value
                            ' and disposes it when the block ends.
                            Using oSaveDuration As New FastString
                                With oSaveDuration
                                    iError = 270
                                    ' Builds the AutoMins value from all 24 duration slots, 0 to
                                    ' 23, of this area. rtiZoneDuration and rtiZoneDurationSeconds
                                    ' take the slot first and the area second. Each pair is added
                                    ' as ";" followed by the two values joined by ":". For
                                    ' example, slot 0 at 10 and 30 with every other slot at 0 and
                                    ' 0 gives ";10:30;0:0;..." before trimming.
                                    iNewDuration = 0
                                    Do
                                        iError = 280
                                        .Add(";")
                                        iError = 290
                                        .Add(CStr(rtiZoneDuration(iNewDuration, lAreaNdx)))
                                        iError = 300
                                        .Add(":")
                                        iError = 310
                                        .Add(CStr(rtiZoneDurationSeconds(iNewDuration, lAreaNdx)))
                                        iError = 320
                                        iNewDuration = iNewDuration + 1
                                    Loop Until iNewDuration > 23
                                    sValveIniString = .Value
                                    ' Drops only the separator added before the first pair,
                                    ' leaving 24 pairs joined by ";".
                                    If sValveIniString <> "" Then sValveIniString = sValveIniString.Substring(1)
                                    iError = 330
                                    hs.SaveIniSetting("ZONES", "AutoMins" & sKey & CStr(iStart), sValveIniString, "dalraTo.ini")
                                    .Dispose()
                                End With
                            End Using

                            iError = 340
                            ' ManualMins stores the defaults just parsed from the form as
                            ' "value:seconds", for example "5:0". The syring, flow and flow-max
                            ' values are written from the current arrays, because this request
                            ' does not change them.
                            hs.SaveIniSetting("ZONES", "ManualMins" & sKey & CStr(iStart), CStr(rtiZoneManualDurationDefault(lAreaNdx)) & ":" & CStr(rtiZoneManualDurationDefaultSeconds(lAreaNdx)), "dalraTo.ini")
                            iError = 350
                            hs.SaveIniSetting("ZONES", "SyringMins" & sKey & CStr(iStart), CStr(rtiZoneSyringDuration(lAreaNdx)) & ":" & CStr(rtiZoneSyringDurationSeconds(lAreaNdx)), "dalraTo.ini")

                            iError = 360
                            hs.SaveIniSetting("ZONES", "Flow" & sKey & CStr(iStart), CStr(rtiZoneFlow(lAreaNdx)), "dalraTo.ini")
                            iError = 370
                            hs.SaveIniSetting("ZONES", "FlowMax" & sKey & CStr(iStart), CStr(rtiZoneFlowMax(lAreaNdx)), "dalraTo.ini")
                            iError = 380
                            Exit For
                        End If
                        iError = 410
                    Next iStart

                    iError = 420
                    ' And binds tighter than Or, so this reads as (bStartNow And total > 0) Or
                    ' enable field. A start request whose default is 0 and 0 does not enable the
                    ' area, but an enable field enables it even with a zero duration. Enabling
                    ' clears the failed flag and copies the defaults into the active manual
                    ' duration.
                    If bStartNow = True And (rtiZoneManualDurationDefault(lAreaNdx) + rtiZoneManualDurationDefaultSeconds(lAreaNdx)) > 0 Or (hsForm(oRequest, "enable" & lAreaNdx) <> "") Then
                        iError = 430
                        rtbZoneManualEnable(lAreaNdx) = True
                        iError = 440
                        rtbZoneManualFailed(lAreaNdx) = False
                        iError = 450
                        rtiZoneManualDuration(lAreaNdx) = rtiZoneManualDurationDefault(lAreaNdx) : rtiZoneManualDurationSeconds(lAreaNdx) = rtiZoneManualDurationDefaultSeconds(lAreaNdx)
                        iError = 460
                    Else
                        iError = 470
                        ' With neither a start nor an enable, the manual run is switched off. The
                        ' active duration is reset to the defaults unless rtiZoneSyringDone is
                        ' exactly 1, in which case the current active duration is kept.
                        rtbZoneManualEnable(lAreaNdx) = False
                        iError = 480
                        If rtiZoneSyringDone(lAreaNdx) <> 1 Then
                            iError = 490
                            rtiZoneManualDuration(lAreaNdx) = rtiZoneManualDurationDefault(lAreaNdx) : rtiZoneManualDurationSeconds(lAreaNdx) = rtiZoneManualDurationDefaultSeconds(lAreaNdx)
                            iError = 500
                        End If
                        iError = 510
                    End If

                    iError = 520
                    ' The checkbox is re-read on every submit, so an absent disable field clears
                    ' rtbZoneAutoDisable.
                    If hsForm(oRequest, "disable" & lAreaNdx) <> "" Then
                        iError = 530
                        rtbZoneAutoDisable(lAreaNdx) = True
                        iError = 540
                    Else
                        iError = 550
                        rtbZoneAutoDisable(lAreaNdx) = False
                        iError = 560
                    End If

                    iError = 580
                    ' Clears this area's watered-today state, round robin flag and run time, and
                    ' marks progress as reset. It also clears rtiZoneSyringDone and restores
                    ' rtiZoneMaxCycles from rtiMaxCycles.
                    If hsForm(oRequest, "wateredtoday" & lAreaNdx) <> "" Then
                        iError = 590
                        rtbZoneWateredToday(lAreaNdx) = False
                        iError = 600
                        rtbZoneAutoWateredToday(lAreaNdx) = False
                        iError = 610
                        rtbZoneMinDaysRoundRobin(lAreaNdx) = False
                        iError = 620
                        rtnZoneRunTime(lAreaNdx) = 0
                        iError = 630
                        bSkipped = True
                        iError = 710
                        rtiZoneSyringDone(lAreaNdx) = 0
                        iError = 720
                        rtiZoneMaxCycles(lAreaNdx) = rtiMaxCycles
                        iError = 730
                        sDeviceCode = rtsZoneDeviceCode(lAreaNdx)
                        iError = 740
                        ' Only a DISABLED device is changed: it is set OFF and saved with
                        ' SaveDeviceToDB. A device already ON or OFF is left as it is.
                        If hs.DeviceStatus(sDeviceCode) = DeviceStatus.DISABLED Then
                            iError = 750
                            hs.SetDeviceStatus(sDeviceCode, DeviceStatus.OFF_)
                            iError = 760
                            SaveDeviceToDB(sDeviceCode)
                            iError = 770
                        End If
                        iError = 640
                        ' These fields are indexed by lZone, so resetting the schedule here moves
                        ' every area sharing the group back to time slot 0. The next duration
                        ' becomes duration 0 times rtnDurationFactor; for example, 20 with a
                        ' factor of 1.5 gives 30. The restart copies are set to match.
                        rtiAreaNextStartTime(lZone) = rtiAreaStartTime(lZone, 0)
                        iError = 650
                        rtiAreaTimeSlot(lZone) = 0
                        iError = 660
                        rtnAreaNextStartDuration(lZone) = rtnAreaDurationTime(lZone, 0) * rtnDurationFactor
                        iError = 670
                        rtiAreaNextStartTimeRestart(lZone) = rtiAreaNextStartTime(lZone)
                        iError = 680
                        rtiAreaTimeSlotRestart(lZone) = 0
                        iError = 690
                        ' The area's round robin count is reseeded from its group, and the group's
                        ' master round robin time is set to the moment of this request.
                        rtiZoneRoundRobinCount(lAreaNdx) = rtiAreaRoundRobinCount(lZone)
                        iError = 700
                        rtdAreaMasterRoundRobinTime(lZone) = Now
                        iError = 780
                    End If
                    iError = 790
                    ' Applies the same resets as wateredtoday to every entry whose rtiZoneArea
                    ' equals this group. It scans all entries 0 to rtiZoneUbound rather than only
                    ' the current one.
                    If hsForm(oRequest, "areawateredtoday" & lZone) <> "" Then
                        iError = 800
                        For lArea = 0 To rtiZoneUbound
                            iError = 810
                            If rtiZoneArea(lArea) = lZone Then
                                iError = 820
                                rtbZoneWateredToday(lArea) = False
                                iError = 830
                                rtbZoneAutoWateredToday(lArea) = False
                                iError = 840
                                rtbZoneMinDaysRoundRobin(lArea) = False
                                iError = 850
                                rtnZoneRunTime(lArea) = 0
                                iError = 860
                                bSkipped = True
                                iError = 870
                                rtiAreaNextStartTime(lZone) = rtiAreaStartTime(lZone, 0)
                                iError = 880
                                rtiAreaTimeSlot(lZone) = 0
                                iError = 890
                                rtnAreaNextStartDuration(lZone) = rtnAreaDurationTime(lZone, 0) * rtnDurationFactor
                                iError = 900
                                rtiAreaNextStartTimeRestart(lZone) = rtiAreaNextStartTime(lZone)
                                iError = 910
                                rtiAreaTimeSlotRestart(lZone) = 0
                                iError = 920
                                rtiZoneRoundRobinCount(lArea) = rtiAreaRoundRobinCount(lZone)
                                iError = 930
                                rtdAreaMasterRoundRobinTime(lZone) = Now
                                iError = 940
                                rtiZoneSyringDone(lArea) = 0
                                iError = 950
                                rtiZoneMaxCycles(lArea) = rtiMaxCycles
                                iError = 960
                                sDeviceCode = rtsZoneDeviceCode(lArea)
                                iError = 970
                                If hs.DeviceStatus(sDeviceCode) = DeviceStatus.DISABLED Then
                                    iError = 980
                                    hs.SetDeviceStatus(sDeviceCode, DeviceStatus.OFF_)
                                    iError = 990
                                    SaveDeviceToDB(sDeviceCode)
                                    iError = 1000
                                End If
                                iError = 1010
                            End If
                            iError = 1020
                        Next lArea
                        iError = 1030
                    End If
                    iError = 1040
                    ' setwateredtoday and skipcycle mark this area as watered and clear
                    ' rtiZoneSyringDone. They leave the schedule, run time and device status
                    ' untouched.
                    If gotSkip Or (hsForm(oRequest, "setwateredtoday" & lAreaNdx) <> "") Then
                        iError = 1050
                        rtbZoneWateredToday(lAreaNdx) = True
                        iError = 1060
                        rtbZoneAutoWateredToday(lAreaNdx) = True
                        iError = 1070
                        rtiZoneSyringDone(lAreaNdx) = 0
                        iError = 1080
                    End If
                    iError = 1090
                    ' When skipcycle is present, this group branch also fires on every pass. Each
                    ' area of the group is therefore set again once per entry of the group, with
                    ' the same result.
                    If gotSkip Or (hsForm(oRequest, "areasetwateredtoday" & lZone) <> "") Then
                        iError = 1100
                        For lArea = 0 To rtiZoneUbound
                            iError = 1110
                            If rtiZoneArea(lArea) = lZone Then
                                iError = 1120
                                rtbZoneWateredToday(lArea) = True
                                iError = 1130
                                rtbZoneAutoWateredToday(lArea) = True
                                iError = 1140
                                rtiZoneSyringDone(lArea) = 0
                                iError = 1150
                            End If
                            iError = 1160
                        Next lArea
                        iError = 1173
                    End If
                    iError = 1183
                    ' Resets watered-today state, run time and the group schedule as wateredtoday
                    ' does, but leaves the restart copies and rtiZoneMaxCycles unchanged. Only
                    ' under the calculated strategy is the moisture level changed and
                    ' FormatSprinkler rerun with the device's current on or off state.
                    If hsForm(oRequest, "soil0" & lAreaNdx) <> "" Then
                        iError = 1193
                        bSkipped = True
                        iError = 1203
                        rtbZoneWateredToday(lAreaNdx) = False
                        iError = 1213
                        rtbZoneAutoWateredToday(lAreaNdx) = False
                        iError = 1223
                        rtnZoneRunTime(lAreaNdx) = 0
                        iError = 1233
                        rtbZoneMinDaysRoundRobin(lAreaNdx) = False
                        iError = 1243
                        rtiAreaNextStartTime(lZone) = rtiAreaStartTime(lZone, 0)
                        iError = 1253
                        rtiAreaTimeSlot(lZone) = 0
                        iError = 1263
                        rtnAreaNextStartDuration(lZone) = rtnAreaDurationTime(lZone, 0) * rtnDurationFactor
                        iError = 1273
                        If rtiAreaControlStrategy(lZone) = rtiCALCULATED Then
                            iError = 1283
                            ' The level is set 0.001 below the group's calculated level; for
                            ' example, 0.5 becomes 0.499.
                            rtnZoneCalculatedMoistureLevel(lAreaNdx) = rtnAreaCalcMoistureLevel(lZone) - 0.001F
                            iError = 1293
                            FormatSprinkler(rtsZoneDeviceCode(lAreaNdx), StatusToOnOff(hs.DeviceStatus(rtsZoneDeviceCode(lAreaNdx))), True)
                            iError = 1303
                        End If
                        iError = 1310
                        rtiZoneRoundRobinCount(lAreaNdx) = rtiAreaRoundRobinCount(lZone)
                        iError = 1320
                        rtdAreaMasterRoundRobinTime(lZone) = Now
                        iError = 1330
                        rtiZoneSyringDone(lAreaNdx) = 0
                        iError = 1340
                        sDeviceCode = rtsZoneDeviceCode(lAreaNdx)
                        iError = 1350
                        If hs.DeviceStatus(sDeviceCode) = DeviceStatus.DISABLED Then
                            iError = 1360
                            hs.SetDeviceStatus(sDeviceCode, DeviceStatus.OFF_)
                            iError = 1370
                            SaveDeviceToDB(sDeviceCode)
                            iError = 1380
                        End If
                        iError = 1390
                    End If
                    iError = 1400
                    ' Group form of soil0. It runs the same steps for each entry mapped to this
                    ' group and tests the group's control strategy once per entry.
                    If hsForm(oRequest, "areasoil0" & lZone) <> "" Then
                        iError = 1410
                        For lArea = 0 To rtiZoneUbound
                            iError = 1420
                            If rtiZoneArea(lArea) = lZone Then
                                iError = 1430
                                bSkipped = True
                                iError = 1440
                                rtbZoneWateredToday(lArea) = False
                                iError = 1450
                                rtbZoneAutoWateredToday(lArea) = False
                                iError = 1460
                                rtnZoneRunTime(lArea) = 0
                                iError = 1470
                                rtbZoneMinDaysRoundRobin(lArea) = False
                                iError = 1480
                                rtiAreaNextStartTime(lZone) = rtiAreaStartTime(lZone, 0)
                                iError = 1490
                                rtiAreaTimeSlot(lZone) = 0
                                iError = 1500
                                rtnAreaNextStartDuration(lZone) = rtnAreaDurationTime(lZone, 0) * rtnDurationFactor
                                iError = 1510
                                If rtiAreaControlStrategy(lZone) = rtiCALCULATED Then
                                    iError = 1520
                                    rtnZoneCalculatedMoistureLevel(lArea) = rtnAreaCalcMoistureLevel(lZone) - 0.001F
                                    iError = 1530
                                    FormatSprinkler(rtsZoneDeviceCode(lArea), StatusToOnOff(hs.DeviceStatus(rtsZoneDeviceCode(lArea))), True)
                                    iError = 1540
                                End If
                                iError = 1550
                                rtiZoneRoundRobinCount(lArea) = rtiAreaRoundRobinCount(lZone)
                                iError = 1560
                                rtdAreaMasterRoundRobinTime(lZone) = Now
                                iError = 1570
                                rtiZoneSyringDone(lArea) = 0
                                iError = 1580
                                sDeviceCode = rtsZoneDeviceCode(lArea)
                                iError = 1590
                                If hs.DeviceStatus(sDeviceCode) = DeviceStatus.DISABLED Then
                                    iError = 1600
                                    hs.SetDeviceStatus(sDeviceCode, DeviceStatus.OFF_)
                                    iError = 1610
                                    SaveDeviceToDB(sDeviceCode)
                                    iError = 1620
                                End If
                                iError = 1630
                            End If
                            iError = 1640
                        Next lArea
                        iError = 1650
                    End If
                    iError = 1660
                    ' soil100 only changes the calculated moisture level, to
                    ' rtnSaturationInches100Percent. It resets no schedule and does not set
                    ' bSkipped, so it causes no advance on its own.
                    If hsForm(oRequest, "soil100" & lAreaNdx) <> "" Then
                        iError = 1670
                        If rtiAreaControlStrategy(lZone) = rtiCALCULATED Then
                            iError = 1680
                            rtnZoneCalculatedMoistureLevel(lAreaNdx) = rtnSaturationInches100Percent
                            iError = 1690
                            FormatSprinkler(rtsZoneDeviceCode(lAreaNdx), StatusToOnOff(hs.DeviceStatus(rtsZoneDeviceCode(lAreaNdx))), True)
                            iError = 1700
                        End If
                        iError = 1710
                    End If
                    iError = 1720
                    If hsForm(oRequest, "areasoil100" & lZone) <> "" Then
                        iError = 1730
                        For lArea = 0 To rtiZoneUbound
                            iError = 1740
                            If rtiZoneArea(lArea) = lZone Then
                                iError = 1750
                                If rtiAreaControlStrategy(lZone) = rtiCALCULATED Then
                                    iError = 1760
                                    rtnZoneCalculatedMoistureLevel(lArea) = rtnSaturationInches100Percent
                                    iError = 1770
                                    FormatSprinkler(rtsZoneDeviceCode(lArea), StatusToOnOff(hs.DeviceStatus(rtsZoneDeviceCode(lArea))), True)
                                    iError = 1780
                                End If
                                iError = 1790
                            End If
                            iError = 1800
                        Next lArea
                        iError = 1810
                    End If
                    iError = 1820
                    ' The field value is scaled by 0.01, so "75" stores 0.75. Text that IsNumeric
                    ' rejects is ignored. Val then reads the number from the accepted string, and
                    ' CSng narrows it to Single.
                    If hsForm(oRequest, "soilxx" & lAreaNdx) <> "" Then
                        iError = 1830
                        If rtiAreaControlStrategy(lZone) = rtiCALCULATED Then
                            iError = 1840
                            sReply = hsForm(oRequest, "soilxx" & lAreaNdx)
                            iError = 1850
                            If IsNumeric(sReply) = True Then
                                iError = 1860
                                rtnZoneCalculatedMoistureLevel(lAreaNdx) = CSng(Val(sReply)) * 0.01F
                                iError = 1870
                                FormatSprinkler(rtsZoneDeviceCode(lAreaNdx), StatusToOnOff(hs.DeviceStatus(rtsZoneDeviceCode(lAreaNdx))), True)
                                iError = 1880
                            End If
                            iError = 1890
                        End If
                        iError = 1900
                    End If
                    iError = 1910
                    ' Unlike the per-area field, this group field does not check
                    ' rtiAreaControlStrategy. It sets the level for every area of the group under
                    ' any strategy.
                    If hsForm(oRequest, "areasoilxx" & lZone) <> "" Then
                        iError = 1920
                        sReply = hsForm(oRequest, "areasoilxx" & lZone)
                        iError = 1930
                        If IsNumeric(sReply) = True Then
                            iError = 1940
                            For lArea = 0 To rtiZoneUbound
                                iError = 1950
                                If rtiZoneArea(lArea) = lZone Then
                                    iError = 1960
                                    rtnZoneCalculatedMoistureLevel(lArea) = CSng(Val(sReply)) * 0.01F
                                    iError = 1970
                                    FormatSprinkler(rtsZoneDeviceCode(lArea), StatusToOnOff(hs.DeviceStatus(rtsZoneDeviceCode(lArea))), True)
                                    iError = 1980
                                End If
                                iError = 1990
                            Next lArea
                            iError = 2000
                        End If
                        iError = 2010
                    End If
                    iError = 2020
                    ' Applies the same watered-today and schedule reset as soil0, without the
                    ' moisture change. rtiZoneSyringDone, the restart copies and rtiZoneMaxCycles
                    ' are left as they are.
                    If hsForm(oRequest, "measuredreset" & lAreaNdx) <> "" Then
                        iError = 2030
                        bSkipped = True
                        iError = 2040
                        rtbZoneWateredToday(lAreaNdx) = False
                        iError = 2050
                        rtbZoneAutoWateredToday(lAreaNdx) = False
                        iError = 2060
                        rtnZoneRunTime(lAreaNdx) = 0
                        iError = 2070
                        rtbZoneMinDaysRoundRobin(lAreaNdx) = False
                        iError = 2080
                        rtiAreaNextStartTime(lZone) = rtiAreaStartTime(lZone, 0)
                        iError = 2090
                        rtiAreaTimeSlot(lZone) = 0
                        iError = 2100
                        rtnAreaNextStartDuration(lZone) = rtnAreaDurationTime(lZone, 0) * rtnDurationFactor
                        iError = 2110
                        rtiZoneRoundRobinCount(lAreaNdx) = rtiAreaRoundRobinCount(lZone)
                        iError = 2120
                        rtdAreaMasterRoundRobinTime(lZone) = Now
                        iError = 2130
                        sDeviceCode = rtsZoneDeviceCode(lAreaNdx)
                        iError = 2140
                        If hs.DeviceStatus(sDeviceCode) = DeviceStatus.DISABLED Then
                            iError = 2150
                            hs.SetDeviceStatus(sDeviceCode, DeviceStatus.OFF_)
                            iError = 2160
                            SaveDeviceToDB(sDeviceCode)
                            iError = 2170
                        End If
                        iError = 2180
                    End If
                    iError = 2190
                    ' Group form of measuredreset, repeated for each entry mapped to this group.
                    If hsForm(oRequest, "areameasuredreset" & lZone) <> "" Then
                        iError = 2200
                        For lArea = 0 To rtiZoneUbound
                            iError = 2210
                            If rtiZoneArea(lArea) = lZone Then
                                iError = 2220
                                bSkipped = True
                                iError = 2230
                                rtbZoneWateredToday(lArea) = False
                                iError = 2240
                                rtbZoneAutoWateredToday(lArea) = False
                                iError = 2250
                                rtnZoneRunTime(lArea) = 0
                                iError = 2260
                                rtbZoneMinDaysRoundRobin(lArea) = False
                                iError = 2270
                                rtiAreaNextStartTime(lZone) = rtiAreaStartTime(lZone, 0)
                                iError = 2280
                                rtiAreaTimeSlot(lZone) = 0
                                iError = 2290
                                rtnAreaNextStartDuration(lZone) = rtnAreaDurationTime(lZone, 0) * rtnDurationFactor
                                iError = 2300
                                rtiZoneRoundRobinCount(lArea) = rtiAreaRoundRobinCount(lZone)
                                iError = 2310
                                rtdAreaMasterRoundRobinTime(lZone) = Now
                                iError = 2320
                                sDeviceCode = rtsZoneDeviceCode(lArea)
                                iError = 2330
                                If hs.DeviceStatus(sDeviceCode) = DeviceStatus.DISABLED Then
                                    iError = 2340
                                    hs.SetDeviceStatus(sDeviceCode, DeviceStatus.OFF_)
                                    iError = 2350
                                    SaveDeviceToDB(sDeviceCode)
                                    iError = 2360
                                End If
                                iError = 2370
                            End If
                            iError = 2380
                        Next lArea
                        iError = 2390
                    End If
                    iError = 2400
                End If
                iError = 2410
            Next lAreaNdx
            iError = 2420
            ' Site-wide reset over every entry 0 to rtiZoneUbound. Per-entry flags, run time, max
            ' cycles and device status are reset even for entries with no valid group. Group
            ' schedule fields and rtiZoneSyringDone are touched only when the group is 0 to 7, the
            ' same range iZones covers.
            If hsForm(oRequest, "sitewateredtoday") <> "" Then
                iError = 2430
                For lArea = 0 To rtiZoneUbound
                    iError = 2440
                    rtbZoneWateredToday(lArea) = False
                    iError = 2450
                    rtbZoneAutoWateredToday(lArea) = False
                    iError = 2460
                    rtbZoneMinDaysRoundRobin(lArea) = False
                    iError = 2470
                    rtnZoneRunTime(lArea) = 0
                    iError = 2480
                    bSkipped = True
                    iError = 2570
                    rtiZoneMaxCycles(lArea) = rtiMaxCycles
                    iError = 2580
                    sDeviceCode = rtsZoneDeviceCode(lArea)
                    iError = 2590
                    If hs.DeviceStatus(sDeviceCode) = DeviceStatus.DISABLED Then
                        iError = 2600
                        hs.SetDeviceStatus(sDeviceCode, DeviceStatus.OFF_)
                        iError = 2610
                        SaveDeviceToDB(sDeviceCode)
                        iError = 2620
                    End If
                    ' lZone is reused here, so it no longer holds the group from the area loop.
                    lZone = rtiZoneArea(lArea)
                    If lZone >= 0 And lZone < 8 Then
                        iError = 2490
                        rtiAreaNextStartTime(lZone) = rtiAreaStartTime(lZone, 0)
                        iError = 2500
                        rtiAreaTimeSlot(lZone) = 0
                        iError = 2510
                        rtnAreaNextStartDuration(lZone) = rtnAreaDurationTime(lZone, 0) * rtnDurationFactor
                        iError = 2520
                        rtiAreaNextStartTimeRestart(lZone) = rtiAreaNextStartTime(lZone)
                        iError = 2530
                        rtiAreaTimeSlotRestart(lZone) = 0
                        iError = 2540
                        rtiZoneRoundRobinCount(lArea) = rtiAreaRoundRobinCount(lZone)
                        iError = 2550
                        rtdAreaMasterRoundRobinTime(lZone) = Now
                        iError = 2560
                        rtiZoneSyringDone(lArea) = 0
                    End If
                    iError = 2630
                Next lArea
                iError = 2640
            End If
            iError = 2650
            ' Marks every entry as watered, including entries with a negative group, which the
            ' area loop skipped.
            If gotSkip Or (hsForm(oRequest, "sitesetwateredtoday") <> "") Then
                iError = 2660
                For lArea = 0 To rtiZoneUbound
                    iError = 2670
                    rtbZoneWateredToday(lArea) = True
                    iError = 2680
                    rtbZoneAutoWateredToday(lArea) = True
                    iError = 2690
                    rtiZoneSyringDone(lArea) = 0
                    iError = 2700
                Next lArea
                iError = 2710
            End If
            iError = 2720
            ' Unlike the per-area and group forms, the site form sets moisture to exactly 0 under
            ' any control strategy. It also resets watered-today state, the group schedule, syring
            ' state and disabled devices for entries in groups 0 to 7.
            If hsForm(oRequest, "sitesoil0") <> "" Then
                iError = 2730
                For lArea = 0 To rtiZoneUbound
                    lZone = rtiZoneArea(lArea)
                    If lZone >= 0 And lZone < 8 Then
                        iError = 2740
                        bSkipped = True
                        iError = 2750
                        rtbZoneWateredToday(lArea) = False
                        iError = 2760
                        rtbZoneAutoWateredToday(lArea) = False
                        iError = 2770
                        rtnZoneRunTime(lArea) = 0
                        iError = 2780
                        rtbZoneMinDaysRoundRobin(lArea) = False
                        iError = 2790
                        rtiAreaNextStartTime(lZone) = rtiAreaStartTime(lZone, 0)
                        iError = 2800
                        rtiAreaTimeSlot(lZone) = 0
                        iError = 2810
                        rtnAreaNextStartDuration(lZone) = rtnAreaDurationTime(lZone, 0) * rtnDurationFactor
                        iError = 2820
                        iError = 2830
                        rtnZoneCalculatedMoistureLevel(lArea) = 0
                        iError = 2840
                        FormatSprinkler(rtsZoneDeviceCode(lArea), StatusToOnOff(hs.DeviceStatus(rtsZoneDeviceCode(lArea))), True)
                        iError = 2850
                        iError = 2860
                        rtiZoneRoundRobinCount(lArea) = rtiAreaRoundRobinCount(lZone)
                        iError = 2870
                        rtdAreaMasterRoundRobinTime(lZone) = Now
                        iError = 2880
                        rtiZoneSyringDone(lArea) = 0
                        iError = 2890
                        sDeviceCode = rtsZoneDeviceCode(lArea)
                        iError = 2900
                        If hs.DeviceStatus(sDeviceCode) = DeviceStatus.DISABLED Then
                            iError = 2910
                            hs.SetDeviceStatus(sDeviceCode, DeviceStatus.OFF_)
                            iError = 2920
                            SaveDeviceToDB(sDeviceCode)
                            iError = 2930
                        End If
                    End If
                    iError = 2940
                Next lArea
                iError = 2950
            End If
            iError = 2960
            ' Sets every entry in groups 0 to 7 to full saturation, regardless of control
            ' strategy. No schedule is reset.
            If hsForm(oRequest, "sitesoil100") <> "" Then
                iError = 2970
                For lArea = 0 To rtiZoneUbound
                    lZone = rtiZoneArea(lArea)
                    If lZone >= 0 And lZone < 8 Then
                        iError = 2980
                        iError = 2990
                        rtnZoneCalculatedMoistureLevel(lArea) = rtnSaturationInches100Percent
                        iError = 3000
                        FormatSprinkler(rtsZoneDeviceCode(lArea), StatusToOnOff(hs.DeviceStatus(rtsZoneDeviceCode(lArea))), True)
                        iError = 3010
                    End If
                    iError = 3020
                Next lArea
                iError = 3030
            End If
            iError = 3040
            ' Applies the 0.01-scaled value to every entry in groups 0 to 7 under any strategy.
            ' Non-numeric text changes nothing.
            If hsForm(oRequest, "sitesoilxx") <> "" Then
                iError = 3050
                sReply = hsForm(oRequest, "sitesoilxx")
                iError = 3060
                If IsNumeric(sReply) = True Then
                    iError = 3070
                    For lArea = 0 To rtiZoneUbound
                        lZone = rtiZoneArea(lArea)
                        If lZone >= 0 And lZone < 8 Then
                            iError = 3080
                            rtnZoneCalculatedMoistureLevel(lArea) = CSng(Val(sReply)) * 0.01F
                            iError = 3090
                            FormatSprinkler(rtsZoneDeviceCode(lArea), StatusToOnOff(hs.DeviceStatus(rtsZoneDeviceCode(lArea))), True)
                        End If
                        iError = 3100
                    Next lArea
                    iError = 3110
                End If
                iError = 3120
            End If
            iError = 3130
            ' Site form of measuredreset for entries in groups 0 to 7. It leaves moisture, syring
            ' state and restart copies alone.
            If hsForm(oRequest, "sitemeasuredreset") <> "" Then
                iError = 3140
                For lArea = 0 To rtiZoneUbound
                    lZone = rtiZoneArea(lArea)
                    If lZone >= 0 And lZone < 8 Then
                        iError = 3150
                        bSkipped = True
                        iError = 3160
                        rtbZoneWateredToday(lArea) = False
                        iError = 3170
                        rtbZoneAutoWateredToday(lArea) = False
                        iError = 3180
                        rtnZoneRunTime(lArea) = 0
                        iError = 3190
                        rtbZoneMinDaysRoundRobin(lArea) = False
                        iError = 3200
                        rtiAreaNextStartTime(lZone) = rtiAreaStartTime(lZone, 0)
                        iError = 3210
                        rtiAreaTimeSlot(lZone) = 0
                        iError = 3220
                        rtnAreaNextStartDuration(lZone) = rtnAreaDurationTime(lZone, 0) * rtnDurationFactor
                        iError = 3230
                        rtiZoneRoundRobinCount(lArea) = rtiAreaRoundRobinCount(lZone)
                        iError = 3240
                        rtdAreaMasterRoundRobinTime(lZone) = Now
                        iError = 3250
                        sDeviceCode = rtsZoneDeviceCode(lArea)
                        iError = 3260
                        If hs.DeviceStatus(sDeviceCode) = DeviceStatus.DISABLED Then
                            iError = 3270
                            hs.SetDeviceStatus(sDeviceCode, DeviceStatus.OFF_)
                            iError = 3280
                            SaveDeviceToDB(sDeviceCode)
                            iError = 3290
                        End If
                    End If
                    iError = 3300
                Next lArea
                iError = 3310

            End If
            iError = 1411
            ' Toggles the sort flag and saves it to the state ini. Concatenating a Boolean yields
            ' "True" or "False", so the stored value carries those words inside literal quote
            ' marks.
            If hsForm(oRequest, "areasort") <> "" Then
                iError = 1421
                bAreaSort = (Not (bAreaSort))
                iError = 1431
                hs.SaveIniSetting("Sprinklers", "SortKey", """" & bAreaSort & """", "dalraTo_State.ini")
                iError = 1441
            End If
            iError = 1451
            ' Besides calling ResetWateredToday, this sets bSkipped, so the schedule is advanced
            ' and re-evaluated after the ini flush.
            If hsForm(oRequest, "restarttoday") <> "" Then
                iError = 1461
                If rtbDebugLog = True Then
                    iError = 1471
                    hsWritelog("dalraTo Debug", "ReEnable Today from Web Control")
                    iError = 1481
                End If
                iError = 1491
                ResetWateredToday()
                iError = 1501
                bSkipped = True
                iError = 1511
            End If
            iError = 1521
            ' The run-control fields from here on are independent. If several are posted together,
            ' they run in this fixed order, and a later one can undo an earlier one.
            If hsForm(oRequest, "inhibittoday") <> "" Then
                iError = 1531
                If rtbDebugLog = True Then
                    iError = 1541
                    hsWritelog("dalraTo Debug", "Inhibit Today from Web Control")
                    iError = 1551
                End If
                iError = 1561
                StopToday()
                iError = 1571
            End If
            iError = 1581
            If hsForm(oRequest, "uninhibittoday") <> "" Then
                iError = 1591
                If rtbDebugLog = True Then
                    iError = 1601
                    hsWritelog("dalraTo Debug", "unInhibit Today from Web Control")
                    iError = 1611
                End If
                iError = 1621
                StartToday()
                iError = 1631
            End If
            iError = 1641
            If hsForm(oRequest, "stoptomorrow") <> "" Then
                iError = 1651
                If rtbDebugLog = True Then
                    iError = 1661
                    hsWritelog("dalraTo Debug", "Stop Tomorrow from Web Control")
                    iError = 1671
                End If
                iError = 1681
                oRealTimeClass.StopTomorrow()
                iError = 1691
            End If
            iError = 1701
            ' Stop Now passes True to FormatHTML, where manual start passes False. It raises
            ' rtbASPManualStop when Override() returns True and rtbASPStop otherwise, then calls
            ' StopNow.
            If hsForm(oRequest, "stopnow") <> "" Then
                iError = 1711
                FormatHTML(26, "", True)
                iError = 1721
                If Override() = True Then
                    iError = 1731
                    rtbASPManualStop = True
                    iError = 1741
                Else
                    iError = 1751
                    rtbASPStop = True
                    iError = 1761
                End If
                iError = 1771
                If rtbDebugLog = True Then
                    iError = 1781
                    hsWritelog("dalraTo Debug", "Stop Now from Web Control")
                    iError = 1791
                End If
                iError = 1801
                oRealTimeClass.StopNow()
                iError = 1811
            End If
            iError = 1821
            ' Pause calls StopAllNow with False, and resume calls ResumeNow. Neither touches the
            ' stop flags.
            If hsForm(oRequest, "pause") <> "" Then
                iError = 1831
                If rtbDebugLog = True Then
                    iError = 1841
                    hsWritelog("dalraTo Debug", "Pause from Web Control")
                    iError = 1851
                End If
                iError = 1861
                StopAllNow(False)
                iError = 1871
            End If
            iError = 1881
            ' startnow passes True to StartNow, whereas the manual start further down passes
            ' False.
            If hsForm(oRequest, "startnow") <> "" Then
                iError = 1891
                oRealTimeClass.StartNow(True)
                iError = 1901
                If rtbDebugLog = True Then
                    iError = 1911
                    hsWritelog("dalraTo Debug", "Start Now from Web Control")
                    iError = 1921
                End If
                iError = 1931
            End If
            iError = 1941
            If hsForm(oRequest, "resume") <> "" Then
                iError = 1951
                ResumeNow()
                iError = 1961
                If rtbDebugLog = True Then
                    iError = 1971
                    hsWritelog("dalraTo Debug", "Resume from Web Control")
                    iError = 1981
                End If
                iError = 1991
            End If
            iError = 2001
            If hsForm(oRequest, "allowtoday") <> "" Then
                iError = 2011
                If rtbDebugLog = True Then
                    iError = 2021
                    hsWritelog("dalraTo Debug", "Allow Today from Web Control")
                    iError = 2031
                End If
                iError = 2041
                oRealTimeClass.StartTomorrow()
                iError = 2051
            End If
            iError = 2061
            bRestart = False
            iError = 2071
            ' Runs after the stop fields, so a form carrying both stopnow and a start clears both
            ' stop flags again and starts. bBroadcast also leads here, so RunAreaNow,
            ' ManualStartAll or RunSiteNow starts a run without a separate manualstart field,
            ' provided at least one area has a valid group.
            If hsForm(oRequest, "manualstart") <> "" Or bBroadcast = True Then
                iError = 2081
                FormatHTML(26, "", False)
                iError = 2091
                rtbASPStop = False
                iError = 2101
                rtbASPManualStop = False
                iError = 2111
                If rtbDebugLog = True Then
                    iError = 2121
                    hsWritelog("dalraTo Debug", "Manual Start from Web Control")
                    iError = 2131
                End If
                iError = 2141
                oRealTimeClass.StartNow(False)
                iError = 2151
            End If
            iError = 2161
            ' Checked after the manual start, so a form with both ends with the run stopped and
            ' rtbASPManualStop True.
            If hsForm(oRequest, "manualstop") <> "" Then
                iError = 2171
                rtbASPManualStop = True
                iError = 2181
                If rtbDebugLog = True Then
                    iError = 2191
                    hsWritelog("dalraTo Debug", "Manual Stop from Web Control")
                    iError = 2201
                End If
                iError = 2211
                oRealTimeClass.StopNow()
                iError = 2221
            End If
            iError = 2231
            ' One flush covers every SaveIniSetting call above. The seasonal early return and any
            ' exception skip it.
            hs.FlushIniCache()

            iError = 2241
            ' The schedule moves on and is re-evaluated only after every field has been applied,
            ' so several resets in one request cause a single advance.
            If bSkipped = True Then
                iError = 2251
                oRealTimeClass.AdvanceToNextTimeSlot(False)
                iError = 2261
                oRealTimeClass.WaitForEvaluateWaterNow()
                iError = 2271
            End If
        Catch ex As Exception
            iError = 2291
            ' The exception is logged without being rethrown, so the caller sees a normal return.
            hsWritelogEx("dalraTo", "SprinklerASP ClientRequest", ex.Message)

        End Try

    End Sub

End Module
