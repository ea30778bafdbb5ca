#Region "Imports"
Imports System
Imports System.Data.OleDb
Imports System.Threading
Imports System.Net.Sockets
Imports System.Math
Imports System.Collections.Generic
Imports System.Net.Mime.MediaTypeNames
Imports MySql

#End Region

Partial Friend Class RealTime

    Public Sub StartNow(ByVal bResetTimeSlot As Boolean)

        Try
            Dim iArea As Short
            Dim jZone As Short
            Dim i As Short

            If rtbDebugLog Then
                Dim sRestartTimes As String
                sRestartTimes = ""
                For i = 0 To rtiAreaUbound
                    sRestartTimes += "," & CStr(rtiAreaNextStartTimeRestart(i))
                Next i
                Common.hsWritelog("dalraTo Debug", "StartNow Restart Times=" & sRestartTimes)
            End If

            Common.FormatHTML(26, "", False) ' clear "not configured" message

            rtbASPStop = False
            rtbASPManualStop = False

            ' Start times and time slots are reset to their restart values. Water-level counts and
            ' continuous-use trips are cleared, so the well limit starts fresh.
            For i = 0 To rtiAreaUbound
                rtiAreaNextStartTime(i) = rtiAreaNextStartTimeRestart(i)
                rtiAreaTimeSlot(i) = rtiAreaTimeSlotRestart(i)
                rtiAreaWaterLevel(i) = 0
                rtbAreaContinuousWaterUseExceeded(i) = False
            Next i

            For jZone = 0 To rtiZoneUbound

                iArea = rtiZoneArea(jZone)
                rtiZoneMaxCycles(jZone) = rtiMaxCycles
                rtnZoneRunTime(jZone) = 0.0

                ' Only areas 0 to 7 carry per-area state. Zones outside that range run with a
                ' round-robin count of 1.
                If (iArea >= 0 And iArea < 8) Then
                    ' Watered-today flags are reset only for control strategies 3 and above.
                    If (rtiAreaControlStrategy(iArea) >= rtiMEASURED) Then
                        rtbZoneWateredToday(jZone) = False
                    End If
                    rtiZoneRoundRobinCount(jZone) = rtiAreaRoundRobinCount(iArea)
                    rtdAreaMasterRoundRobinTime(iArea) = Now()
                    rtiAreaInterZoneDelay(iArea) = 0
                    rtdAreaMasterInterZoneTime(iArea) = Now()

                    CheckManualControl(jZone)

                Else
                    rtiZoneRoundRobinCount(jZone) = 1
                End If

            Next jZone

            ' The first evaluation runs on the restored state. The second runs after the time slot
            ' has moved on.
            WaitForEvaluateWaterNow()
            Common.FormatHTML(93, "", False)

            AdvanceToNextTimeSlot(bResetTimeSlot)

            WaitForEvaluateWaterNow()

        Catch ex As Exception
            Common.hsWritelogEx("dalraTo", "StartNow", ex.Message)
        End Try

    End Sub

    '9999999999999999999999999999999999999999999999999999999999999999999999
    Public Sub UpdateZoneFailStatus(ByVal sDC As String)
        '9999999999999999999999999999999999999999999999999999999999999999999999
        ' this sub is called when a valve has not responded to the expected response in the time
        ' specified in FCT_POS, and is called from processtimer subroutine in the RealTime class module

        Dim jZone As Short ' zone of first zone in area of active zone
        Dim iZone As Short ' zones of active zone
        Dim i As Short
        Dim jCount As Short ' array indexes
        Dim bAreaActive() As Boolean
        Dim bZoneActive As Boolean
        Dim bGroupActive As Boolean
        Dim iArea As Short
        Dim tDeviceChange As Date
        Dim jPump As List(Of Short)
        Dim iPump As Short
        Dim aTimer As System.Timers.Timer

        Try

            ReDim bAreaActive(rtiAreaUbound) ' areas with active zones
            For jCount = 0 To rtiAreaUbound
                bAreaActive(jCount) = False
            Next jCount

            bZoneActive = False
            bGroupActive = False
            ' The last-change time is read before the FAIL status is shown and written back
            ' afterwards, so it keeps the value it had before these status updates.
            tDeviceChange = GlobalData.hs.DeviceLastChange(sDC)

            If rtoPumpDictionary.ContainsKey(sDC) Then
                jPump = rtoPumpDictionary.Item(sDC)
                For Each iPump In jPump
                    Common.FormatPump(sDC, "FAIL", rtbAreaPumpNormalLogic(iPump))
                Next
            ElseIf rtoFertDictionary.ContainsKey(sDC) Then
                Common.FormatFert(sDC, "FAIL")
            Else
                If Not GlobalData.hs.DeviceStatus(sDC) = DeviceStatus.DISABLED Then
                    Common.FormatSprinkler(sDC, "FAIL", False)
                    Common.hsWritelog("dalraTo", "Zone " & sDC & " has been declared failed after multiple attempts due to timeout in expected response")
                End If
                For iZone = 0 To rtiZoneUbound
                    If rtsZoneDeviceCode(iZone) = sDC Then
                        jZone = iZone ' from here we have zone and area of active zone
                    End If
                    iArea = rtiZoneArea(iZone)
                    If iArea >= 0 Then
                        If GlobalData.hs.isOn(rtsZoneDeviceCode(iZone)) Then
                            ' reset all active zones in the area
                            bAreaActive(iArea) = True
                            bZoneActive = True
                        End If
                    End If
                Next iZone

                ''''''''''''''''''''''''
                ' Begin Manual Control '
                ''''''''''''''''''''''''
                If rtbZoneManualEnable(jZone) Then

                    rtbZoneManualEnable(jZone) = False ' stop manual control
                    rtbZoneManualFailed(jZone) = True ' but block any further start until user has checked valves

                    ' check if another zone is still active following manual control stopped
                    For i = 0 To rtiZoneUbound
                        ' jZone was already cleared above, so this finds only other zones still
                        ' under manual control.
                        If rtbZoneManualEnable(i) Then
                            bGroupActive = True
                            Exit For
                        End If
                    Next i

                    ' if no other active zones forced off or on, reshow trigger as inactive
                    If Not bGroupActive Then
                        '   set override trigger
                        GlobalData.hs.SetDeviceStatus(rtsOverrideDeviceCode, DeviceStatus.OFF_) ' Inactive
                        Database.SaveDeviceToDB(rtsOverrideDeviceCode)
                        If rtbDebugLog Then
                            Common.hsWritelog("dalraTo Debug", "EvaluteWaterNow Manual Control Completed with Valve Failure")
                        End If
                    End If
                End If
                ''''''''''''''''''''''
                ' End Manual Control '
                ''''''''''''''''''''''
            End If

            GlobalData.hs.SetDeviceLastChange(sDC, tDeviceChange)

            ' The failure list and recovery timer are skipped during the comm test. Each failure
            ' restarts the 40 second wait before recovery runs.
            If Not rtbRain8NetCommTest Then
                ' if zone has not responded to a \\\ command within POS_TIME seconds, then 
                ' has been failed., must be manually re-enabled
                rtsValveFailureList.Add(sDC)
                aTimer = FailRecoveryTimer
                aTimer.Interval = 40000
                aTimer.Start()
                aTimer = Nothing
            End If
        Catch ex As Exception
            Common.hsWritelogEx("dalraTo", "UpdateZoneFailStatus iZone=" & CStr(iZone) & ", jZone=" & CStr(jZone) & ", DC=" & sDC, ex.Message)
        End Try

    End Sub

    '9999999999999999999999999999999999999999999999999999999999999999999999
    Private Sub SyncMoistureInSameArea()
        '9999999999999999999999999999999999999999999999999999999999999999999999
        ' this sub is called by the RealTimeActionW() sub within the RealTime module

        Dim bAreaWateredToday As Boolean
        Dim bZoneWaterDifference As Boolean
        Dim jZone As Short
        Dim iZone As Short ' zones of active zone
        Dim iArea As Short

        Try

            For iArea = 0 To rtiAreaUbound
                ' if multiple valves in area use same water and apply synchronized run times to valves
                If rtbAreaSyncMoisture(iArea) Or
                    (rtiAreaRoundRobinCount(iArea) > 1 And Not RoundRobinActive(iArea, If(rtiAreaRoundRobinDelay(iArea) > 0 Or rtiAreaInterZoneDelay(iArea) > 0, True, False))) Then
                    ' Device 45 + area must be off for the area's sprinklers to be enabled.
                    If GlobalData.hs.isOff(rtsHouseCode & CStr(45 + iArea)) Then ' sprinklers enabled

                        jZone = rtiAreaFirstZone(iArea)
                        bAreaWateredToday = rtbZoneWateredToday(jZone) ' match watered today flag for all zones
                        bZoneWaterDifference = False
                        For iZone = 0 To rtiZoneUbound
                            If rtbZoneWateredToday(iZone) <> bAreaWateredToday Then
                                ' if watered today flags different note it
                                If Not rtbZoneAutoDisable(iZone) And rtiZoneArea(iZone) = iArea Then bZoneWaterDifference = True
                            End If
                        Next iZone
                        ' Moisture is copied from the first zone to every zone in the area only
                        ' when all enabled zones in the area agree with its watered-today flag.
                        ' Auto-disabled zones are ignored for the check but still receive the
                        ' copy.
                        If Not bZoneWaterDifference Then
                            For iZone = 0 To rtiZoneUbound
                                If rtiZoneArea(iZone) = iArea Then
                                    rtnZoneCalculatedMoistureLevel(iZone) = rtnZoneCalculatedMoistureLevel(jZone)
                                End If
                            Next iZone
                        End If

                    End If
                End If
            Next iArea
        Catch ex As Exception
            Common.hsWritelogEx("dalraTo", "SyncMoistureInSameArea", ex.Message)
        End Try

    End Sub

    '8888888888888888888888888888888888888888888888888888888888888888888888
    Public Sub TurnOffNow(ByVal sDCIn As String)
        '8888888888888888888888888888888888888888888888888888888888888888888888
        ' force off all zones of an area, or a single zone

        Dim sDC As String
        Dim iArea As Int16
        Dim jCount As Int16

        Try
            ' With no house code set, nothing is turned off. An empty sDCIn makes Substring throw,
            ' and the error is logged.
            If (rtsHouseCode <> "") Then
                ' A code starting with the house code addresses an area control device: number 45
                ' maps to area 0, up to 52 for area 7. Any higher number forces off every zone.
                If (sDCIn.Substring(0, 1) = rtsHouseCode) Then
                    iArea = CShort(Val(sDCIn.Substring(1))) - 45
                    For jCount = 0 To rtiZoneUbound
                        If ((iArea > 7) Or (rtiZoneArea(jCount) = iArea)) Then
                            sDC = rtsZoneDeviceCode(jCount)
                            ' Zones already off are skipped, so only real changes are logged.
                            If Not (GlobalData.hs.isOff(sDC)) Then
                                GlobalData.hs.ExecX10NoLog(sDC, "OFF", 0)

                                ' log operation
                                Database.Log_Discrete("d" & EncodeDevice(sDC), 0)
                                Database.LogAction(sDC, "Forced OFF")
                            End If
                        End If
                    Next jCount
                Else
                    If Not (GlobalData.hs.isOff(sDCIn)) Then
                        GlobalData.hs.ExecX10NoLog(sDCIn, "OFF", 0)

                        ' log operation
                        Database.Log_Discrete("d" & EncodeDevice(sDCIn), 0)
                        Database.LogAction(sDCIn, "Forced OFF")
                    End If
                End If
            End If

        Catch ex As Exception
            Common.hsWritelogEx("dalraTo", "TurnOffNow", ex.Message)
        End Try

    End Sub

    Private Function WellEmpty(ByVal iArea As Int16) As Boolean

        ' track shut down due to continuous maximum run time exceeded

        Try
            If Not GlobalData.hs.isOff(rtsHouseCode & CStr(45 + iArea)) Then

                ' area is ON, count continuous water use in the area
                If rtiAreaWaterLevel(iArea) >= CShort(Val(rtsAreaMaxOnDuration(iArea))) Then

                    WellEmpty = True '   continuous water use limit exceeded shut down water and track
                    rtbAreaContinuousWaterUseExceeded(iArea) = True

                Else

                    WellEmpty = False ' no continuous water use limit exceeded
                    rtiAreaWaterLevel(iArea) = rtiAreaWaterLevel(iArea) + 1

                End If

            Else

                ' area is OFF, let the well recharge
                rtiAreaWaterLevel(iArea) = rtiAreaWaterLevel(iArea) - 1
                If rtbAreaContinuousWaterUseExceeded(iArea) Then
                    ' After a trip, watering resumes only when the level drops below max minus
                    ' recharge. For example, with max 30 and recharge 10, a trip at 30 needs 11
                    ' off calls (30 down to 19) before it clears.
                    If rtiAreaWaterLevel(iArea) < (CShort(Val(rtsAreaMaxOnDuration(iArea))) - CShort(Val(rtsAreaMinRechargeTime(iArea)))) Then
                        '   shut down continuous water use mode
                        rtbAreaContinuousWaterUseExceeded(iArea) = False
                        WellEmpty = False ' allow next area to be attempted.
                        rtiAreaWaterLevel(iArea) = 0
                    Else
                        WellEmpty = True ' still recharging, well remains empty
                    End If
                Else
                    ' The level is clamped at 0 only when no trip is pending. While recharging, it
                    ' keeps falling until the threshold is passed and it is reset to 0.
                    If rtiAreaWaterLevel(iArea) < 0 Then
                        rtiAreaWaterLevel(iArea) = 0
                    End If
                    WellEmpty = False ' no pending area control restrictions turn well on
                End If
            End If
        Catch ex As Exception
            Common.hsWritelogEx("dalraTo", "WellEmpty", ex.Message)
            ' On error, the area is reported as not empty, so watering is not blocked.
            WellEmpty = False
        End Try

    End Function

    Private Sub ManageRedundancy()

        ' called from TimeInterval() to check for multiple computers and ensure that only one is active in control, and all others mirror the active computer

        Dim sReportMsg As String
        Try
            ' Modes 0 and 3 run without a partner computer.
            If rtiBackupMode = rtiNO_BACKUP Or rtiBackupMode = rtiMONITORED_BACKUP Then Exit Sub ' no redundancy defined

            ' DateDiff counts minute boundaries crossed, so the timeout can fire up to a minute
            ' early. When the partner stops reporting, this computer takes control, and the
            ' message is logged only on the change from standby.
            If DateDiff(DateInterval.Minute, GlobalData.gRoleTime, Now) > (GlobalData.gRedundancyTimeout) Then

                Common.FormatHTML(90, "Backup Failed", False)

                ' check for multiple computers and ensure that only one is active in control, and all others mirror the active computer

                If Not (GlobalData.gMaster) Then
                    Dim sMsg As String = rtsThisComputer + " dalraTo computer assumes Active control because other computer not reporting for " + CStr(GlobalData.gRedundancyTimeout) + " minutes"
                    Dim bLogTimestamp As Boolean = True
                    Dim bLogFile As Boolean = False
                    Common.TraceMessage(sMsg, bLogTimestamp, bLogFile)
                End If
                GlobalData.gMaster = True ' computer is assuming active role, will change to standby when receives reports from partner
            End If

            ' set status flag    ' Set the Paths sub message status field
            If GlobalData.gPrimaryPath = "" Then
                If GlobalData.gMaster Then
                    sReportMsg = "irrigation active"
                Else
                    If rtiBackupMode = rtiSTANDBY_BACKUP Then ' standby computer, master still reporting
                        sReportMsg = "irrigation standby"
                    Else
                        sReportMsg = "irrigation active"
                    End If
                End If
            Else
                If GlobalData.gMaster Or rtiBackupMode = rtiACTIVE_BACKUP Then
                    sReportMsg = "irrigation active"
                Else
                    sReportMsg = "irrigation standby"
                End If
            End If

            Common.FormatHTML(89, sReportMsg, True)

        Catch ex As Exception
            Common.hsWritelogEx("dalraTo", "ManageRedundancy", ex.Message)
        End Try

    End Sub
    Private Sub ListenErrorTimer_Tick(sender As Object, eventArgs As System.EventArgs) Handles ListenErrorTimer.Elapsed

        ListenErrorTimer.Stop()

    End Sub
    Public Sub WaitForEvaluateWaterNow()

        ' If an evaluation is already running, a rerun is flagged instead of waiting. Callers that
        ' both pass this check are serialized by the SyncLock.
        If Not rtbEvaluateWaterNowActive Then
            SyncLock GlobalData.gSetupSync.SyncRoot
                EvaluateWaterNow()
            End SyncLock
        Else
            rtbReEvaluateWaterNow = True
        End If

    End Sub

    '6666666666666666666666666666666666666666666666666666666666666666666666
    Public Function MeasureWater(ByVal iArea As Short) As Integer
        '6666666666666666666666666666666666666666666666666666666666666666666666

        Try
            ' A configured water meter takes precedence over calculated flow. With neither, or on
            ' error, the result is 0.
            If rtsAreaWaterMeter(iArea) <> "" Then
                MeasureWater = rtoAreaWaterSensor(iArea).Current
                Exit Function
            End If

            If rtbAreaCalculateFlow(iArea) Then
                MeasureWater = rtiAreaFlow(iArea)
                Exit Function
            End If

            MeasureWater = 0 ' no water sensor attached to area

        Catch ex As Exception
            Common.hsWritelogEx("dalraTo", "MeasureWater , Area=" + CStr(iArea), ex.Message)
            MeasureWater = 0
        End Try

    End Function

    Private Function SharedMeterUtilization(ByVal jZone As Short, ByVal iWater As Integer) As Integer

        Dim iZone As Short
        Dim iZoneUse As Integer
        Dim iArea As Short

        Dim kCount As Short
        Dim sSource As String

        '   shared water meter is special case

        iArea = rtiZoneArea(jZone)

        sSource = CStr(rtoAreaWaterSensor(iArea).Source)

        ' A first sequence entry of 0 or a meter with no source means the meter is not shared, so
        ' the raw reading is returned unchanged.
        If rtiAreaSequence(0) = 0 Or sSource = "" Then ' no water shared with other valves

            SharedMeterUtilization = iWater

            If rtbDebugLog Then
                Dim alist2(13) As String
                alist2(0) = "WaterUse(" & jZone & ")=" & iWater & ", Source=" & sSource
                alist2(1) = ", PriorZone=" & rtiZoneWaterMeterReading(jZone)
                alist2(2) = ", ZoneHourUse=" & rtiZoneWaterUseHour(jZone)
                alist2(3) = ", ZoneWaterUseToday=" & rtiZoneWaterUseToday(jZone)
                alist2(4) = ", WaterMeterReadingHour=" & rtiZoneWaterMeterReadingHour(jZone)
                Common.hsWritelog("dalraTo Debug", String.Concat(alist2))
            End If

            Exit Function
        End If

        kCount = 0
        For iZone = 0 To rtiZoneUbound
            iArea = rtiZoneArea(iZone)
            ' Only zones in areas 0 to 7 are counted as sharing the meter.
            If iArea >= 0 And iArea < 8 Then
                If rtoAreaWaterSensor(iArea).Source = sSource Then
                    If GlobalData.hs.isOff(rtsZoneDeviceCode(iZone)) Then
                        ' nop
                    Else
                        kCount = kCount + 1
                    End If
                End If
            End If
        Next iZone

        If kCount > 1 Then
            ' Splits only the part of the reading above this zone's hourly baseline among the
            ' zones running on the same meter source. For example, with a baseline of 100, a
            ' reading of 160 and 3 active zones, the result is 100 + 60 / 3 = 120. CInt rounds
            ' halves to even.
            iZoneUse = CInt(rtiZoneWaterMeterReadingHour(jZone) + (iWater - rtiZoneWaterMeterReadingHour(jZone)) / CDbl(kCount))
            ' A reading below the baseline would give a negative share, so it is floored at 0.
            If iZoneUse < 0 Then iZoneUse = 0
        Else
            ' With one or no active zone on this source, that zone is charged the whole reading.
            iZoneUse = iWater
        End If

        If rtbDebugLog Then
            Dim alist2(11) As String
            alist2(0) = "WaterUse2(" & jZone & ")=" & iZoneUse
            alist2(1) = ", WaterReading=" & iWater
            alist2(2) = ", Source=" & sSource
            alist2(3) = ", ActiveZones=" & kCount
            alist2(4) = ", MeterReadingHour=" & rtiZoneWaterMeterReadingHour(jZone)
            Common.hsWritelog("dalraTo Debug", String.Concat(alist2))
        End If

        SharedMeterUtilization = iZoneUse

    End Function

End Class
