' Drives the periodic work of an irrigation controller from System.Timers timers. InitTimers
' creates the timers and starts Timer1, whose ticks call PeriodicTimer unless initialization is
' active. PeriodicTimer keeps retrying license verification, and once it is verified refreshes
' season state, sensors and the sprinkler cycle, requests meter and switch readings, and checks
' the local HTTP listener. PeriodicSprinkler does the watering work while holding gSetupSync: the
' day rollover, hourly ET and moisture updates, watering evaluation and backup-monitor queries.
' The flag bTimer1Busy makes a tick that arrives while a cycle is still running return at once.
Imports System.DBNull
Imports System.IO.StringWriter
Imports System.Net
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports Mono.Data.Sqlite
Imports System.Threading

Partial Friend Class RealTime

    ''' <summary>
    ''' Public so other code can start it; its Elapsed handler stops it first, so each start gives
    ''' one resend pass over the running zones.
    ''' </summary>
    Public WithEvents FailRecoveryTimer As Timers.Timer
    Dim WithEvents ListenErrorTimer As Timers.Timer
    ''' <summary>
    ''' Main heartbeat timer; its interval is set in InitTimers and reset to one minute by
    ''' PeriodicSprinkler when out of season.
    ''' </summary>
    Dim WithEvents Timer1 As Timers.Timer
    ''' <summary>
    ''' Timer2 and Timer3 each switch one fixed device off and then disable themselves, so each
    ''' start acts once.
    ''' </summary>
    Dim WithEvents Timer2 As Timers.Timer
    Dim WithEvents Timer3 As Timers.Timer

    Dim bCycleActiveSequential As Boolean
    Dim dToday As DateTime
    Dim bInhibitActive As Boolean
    Dim bSiteInhibitActive As Boolean
    Dim bMinDaysInhibitLastIteration As Boolean
    ''' <summary>
    ''' Eight entries, indexes 0 to 7, matching the bounds of the area arrays below; a far-future
    ''' date means no area delay ends until a real time is stored.
    ''' </summary>
    Dim dAreaTimeDelayIsOver() As DateTime = {#1/1/2050#, #1/1/2050#, #1/1/2050#, #1/1/2050#, #1/1/2050#, #1/1/2050#, #1/1/2050#, #1/1/2050#}
    Dim bAreaDelay(7) As Boolean
    Dim bAreaZoneTurnOff(7) As Boolean
    Dim bAreaZonePriorTurnOff(7) As Boolean

    Dim WithEvents EvaluateWaterNowTimer As Timers.Timer
    ''' <summary>
    ''' Holds rtbCarryover from the previous PeriodicSprinkler pass so a change from True to False
    ''' can be detected.
    ''' </summary>
    Dim bPreviousCarryover As Boolean
    Dim bFirstCall As Boolean = True
    Dim OpenThread As Thread
    Dim oOpenBusy As New Sync
    Dim dTimeLastIteration As DateTime = #1/1/2000#

    ''' <summary>
    ''' Must run before the timers are used, because the handlers and PeriodicSprinkler refer to the
    ''' timer objects created here.
    ''' </summary>
    Public Sub InitTimers()

        FailRecoveryTimer = New Timers.Timer
        Timer1 = New Timers.Timer

        ' Or evaluates both flags; if either is set Timer1 ticks every 60000 ms (one minute),
        ' otherwise every 5000 ms so the license check is retried sooner.
        If RTData.rtbParentIsStandAlone Or RTData.rtbHSLicenseVerified Then
            With Timer1
                .Stop()
                .Interval = 60000
                .Start()
            End With
        Else
            With Timer1
                .Stop()
                .Interval = 5000
                .Start()
            End With

        End If

        ' These timers are created stopped with no interval set; callers must set one before
        ' starting them.
        Timer2 = New Timers.Timer
        Timer2.Stop()
        Timer3 = New Timers.Timer
        Timer3.Stop()
        EvaluateWaterNowTimer = New Timers.Timer
        EvaluateWaterNowTimer.Stop()

    End Sub

    ''' <summary>
    ''' Starts a 100 ms timer; its Elapsed handler disables it, so it fires only once per call.
    ''' </summary>
    Public Sub StartEvaluateReadyPolling()

        With EvaluateWaterNowTimer
            .Stop()
            .Interval = 100
            .Start()
        End With

    End Sub
    ''' <summary>
    ''' Called on each Timer1 tick. iList is updated before each step to record how far the method
    ''' got.
    ''' </summary>
    Public Sub PeriodicTimer()

        Dim nextItem As KeyValuePair(Of String, List(Of Sensor))
        Dim iList As Integer

        Try
            iList = 20
            ' Set before the busy check, so a tick that arrives during initialization leaves the
            ' flag True.
            gPeriodicTimerCyclePending = bInitBusy

            iList = 30
            ' Leaves without touching bTimer1Busy, since it was not set by this call.
            If bTimer1Busy Or bInitBusy Or gShutdown Then

                iList = 40
                Exit Sub

            End If

            iList = 60
            bTimer1Busy = True

            iList = 70
            ' While the license is unverified, a tick only retries verification; on the tick where
            ' it succeeds the xAP state is cleared and hardware is reinitialized, and the
            ' sprinkler work starts on the next tick.
            If Not RTData.rtbHSLicenseVerified Then
                iList = 80
                CheckLicensedVersion()

                iList = 90
                If RTData.rtbHSLicenseVerified Then

                    RTData.oxAP = Nothing
                    gXAPReady = False
                    gXapAttempted = False

                    iList = 100
                    Common.InitHW2(0)

                    iList = 110
                    RTData.rtbHWInitialized = True

                    iList = 120

                End If

                iList = 130

            Else
                iList = 140
                ' With a seasonal device configured, the device being on marks the system as out
                ' of season; with none, it is always in season.
                If RTData.rtsSeasonalDeviceCode <> "" Then
                    iList = 150
                    RTData.rtbNotInSeason = GlobalData.hs.isOn(RTData.rtsSeasonalDeviceCode)
                    iList = 160
                Else
                    iList = 170
                    RTData.rtbNotInSeason = False
                    iList = 180
                End If
                iList = 190
                If RTData.rtbDebugLog Then
                    iList = 200
                    Common.hsWritelog("dalraTo Debug", "Timer Heartbeat IEUse=" & RTData.rtiUseIEMode _
                    & ", offSeason=" & RTData.rtbNotInSeason & ", rtbControlSystemSetupComplete=" & RTData.rtbControlSystemSetupComplete _
                    & ", rtbHSLicenseVerified=" & RTData.rtbHSLicenseVerified & ", rtiZoneUbound=" & RTData.rtiZoneUbound _
                    & ",rtbParentIsStandAlone=" & RTData.rtbParentIsStandAlone)
                    iList = 210
                End If

                iList = 220
                Common.FormatHTML(20, "", RTData.rtbNotInSeason)

                iList = 230
                UpdateInternalSensors()

                iList = 240
                PeriodicSprinkler()
                ' The heartbeat file is overwritten (append is False) after each completed
                ' sprinkler pass.
                My.Computer.FileSystem.WriteAllText(gDalraToIDFile, gHeartBeat, False)

                iList = 250
                If RTData.rtbParentIsStandAlone Then
                    iList = 260
                    ManageRedundancy()
                    iList = 270
                End If
                iList = 280
                If RTData.rtiUseIEMode <> 2 Then
                    iList = 290
                    Call BackupWeather()
                    iList = 300
                End If

                iList = 311
                ' Each collection entry requests one reading, using the SourceDC of the first
                ' sensor in its list; UPB switches use the meter request too, and Net entries pass
                ' SourceDC through Val, so non-numeric text becomes 0.
                For Each nextItem In UPBMeterCollection
                    RTData.oRain8UPBClass.RequestUPBMeterReading(nextItem.Value(0).SourceDC)
                Next

                iList = 312
                For Each nextItem In UPBSwitchCollection
                    RTData.oRain8UPBClass.RequestUPBMeterReading(nextItem.Value(0).SourceDC)
                Next

                iList = 313
                For Each nextItem In NetMeterCollection
                    RTData.oRain8Class.RequestNetMeterReading(Val(nextItem.Value(0).SourceDC))
                Next

                iList = 314
                For Each nextItem In NetSwitchCollection
                    RTData.oRain8Class.RequestNetSwitchReading(Val(nextItem.Value(0).SourceDC))
                Next

                If bTCPServer Then
                    CheckHTTPServer()
                End If

                iList = 470
                RTData.rtbTouchUpdateNeeded = False


                iList = 480
            End If

            iList = 490
            ' Cleared on both the normal path and the exception path so the next tick can run.
            bTimer1Busy = False

        Catch ex As Exception
            iList = 510
            hsWritelogEx("dalraTo", "PeriodicTimer", ex.Message)
            bTimer1Busy = False

        End Try
    End Sub

    ''' <summary>
    ''' Resends a command to every running zone that is not in the failure list, is found in
    ''' Rain8DeviceDictionary and whose Version equals rtsModuleType(0); other zones are skipped.
    ''' </summary>
    Private Sub FailRecoveryTimer_Tick(ByVal sender As Object, ByVal eventArgs As System.EventArgs) Handles FailRecoveryTimer.Elapsed

        Try

            FailRecoveryTimer.Stop()

            Dim id As Byte()
            Dim sFailingZones As String = ""

            For Each FailedCode As String In RTData.rtsValveFailureList
                sFailingZones = sFailingZones & " " & FailedCode
            Next


            Dim oRain8Device As Rain8Device
            Dim iUnit As Int16
            Dim Rain8Type, RelayCode, unit, Valve As String
            For Each RelayCode In RTData.rtsZonesRunningList
                If Not RTData.rtsValveFailureList.Contains(RelayCode) Then
                    If Rain8DeviceDictionary.ContainsKey(RelayCode) Then

                        oRain8Device = Rain8DeviceDictionary(RelayCode)
                        Rain8Type = oRain8Device.Version
                        unit = oRain8Device.Unit
                        Valve = oRain8Device.Valve
                        iUnit = oRain8Device.index
                        oRain8Device = Nothing

                        Dim t(2) As Byte
                        Dim iStart As Int16
                        Dim iName As Int16 = 0

                        ' The three-byte command is &H40, the unit number, then the valve number
                        ' plus &H30; for unit "2" and valve "3" that gives &H40, 2, &H33.
                        If Rain8Type = RTData.rtsModuleType(0) Then
                            '02/05/10 the credit was applied to unit + valve in 8Net Many.  It should be based on channel alone
                            iStart = Val(Valve)
                            iName = Val(unit)

                            t(0) = &H40
                            t(1) = iName
                            ' CByte throws for a sum above 255; the Catch then logs it and the
                            ' remaining zones get no resend.
                            t(2) = CByte(iStart + &H30)

                            id = t

                            RTData.oRain8Class.Rain8NetSend(iUnit, id, 25, RelayCode)

                        End If

                    End If

                End If
            Next
        Catch ex As Exception
            hsWritelogEx("dalraTo", "FailRecoverTimerTick", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' PeriodicTimer has its own bInitBusy and busy checks; this one also skips ticks while
    ''' rtbInitializationActive is set.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As Object, ByVal eventArgs As System.EventArgs) Handles Timer1.Elapsed

        If Not RTData.rtbInitializationActive Then
            PeriodicTimer()
        End If

    End Sub

    Private Sub CheckHTTPServer()

        'this is designed to trigger the creation of the next listener.  
        'It seemed like enough time passed between starting the listner and the first HTTP request to receive the request.
        'Using this function seemed to always work.  I could not get a system that was rock solid with AsyncBeginHTTP was called near the end of 
        'of the first known call to it
        Dim HTTPRequestData As Byte()

        Try
            ' Requests /hbeat from the local server on gServerPort; a successful reply leaves the
            ' listener as it is.
            Using WC As New WebClient
                HTTPRequestData = WC.DownloadData("http://localhost:" & gServerPort & "/hbeat")
                HTTPRequestData = Nothing

                WC.Dispose()
            End Using
        Catch ex As Exception

            ' A 401 or 403 reply means the listener answered, so it is kept; any other failure
            ' disposes and recreates HTTPServer. The test compares the exact message text, so any
            ' other wording counts as a failure.
            If ex.Message <> "The remote server returned an error: (401) Unauthorized." _
            And ex.Message <> "The remote server returned an error: (403) Forbidden." _
            Then

                RTData.oHTTPServer.Dispose()
                RTData.oHTTPServer = New HTTPServer

            End If

        End Try

    End Sub

    Private Sub Timer2_Tick(ByVal sender As Object, ByVal eventArgs As System.EventArgs) Handles Timer2.Elapsed
        ' The device reference is the house code followed by 65; the status is set to off, saved
        ' to the database and the timer disabled so it acts once.
        Dim ref As String = rtsHouseCode & 65

        hs.SetDeviceStatus(ref, DeviceStatus.OFF_)
        SaveDeviceToDB(ref)
        Timer2.Enabled = False
    End Sub

    Private Sub Timer3_Tick(ByVal sender As Object, ByVal eventArgs As System.EventArgs) Handles Timer3.Elapsed
        Dim ref As String = rtsHouseCode & 66
        ' Same as Timer2 but for the house code followed by 66.
        hs.SetDeviceStatus(rtsHouseCode & 66, DeviceStatus.OFF_)
        SaveDeviceToDB(ref)
        Timer3.Enabled = False
    End Sub

    ''' <summary>
    ''' Only disables the timer, so the polling started by StartEvaluateReadyPolling ends after a
    ''' single tick with no further action.
    ''' </summary>
    Public Sub EvaluateWaterNowTimer_Tick(ByVal sender As Object, ByVal eventArgs As System.EventArgs) Handles EvaluateWaterNowTimer.Elapsed
        EvaluateWaterNowTimer.Enabled = False

    End Sub

    ''' <summary>
    ''' Called from PeriodicTimer on each licensed tick; does nothing while any communication test
    ''' is active.
    ''' </summary>
    Public Sub PeriodicSprinkler()

        Dim iThisHour As Int16
        Dim iList As Integer

        Try

            iList = 20
            If RTData.rtbRain8NetCommTest Or RTData.rtbRain8UPBCommTest Or RTData.rtbEtherRainCommTest Then
                iList = 30
                Exit Sub
            End If

            ' All watering work runs while holding gSetupSync.SyncRoot, so it cannot interleave
            ' with other code that locks the same object; the lock is released even when an
            ' exception is thrown.
            SyncLock gSetupSync.SyncRoot
                iList = 50
                ' Work needs setup to be complete and at least one zone (rtiZoneUbound of 0 or
                ' more).
                If RTData.rtbControlSystemSetupComplete And RTData.rtiZoneUbound >= 0 Then

                    iList = 60
                    iThisHour = Now.Hour
                    iList = 70
                    ' Version 0 skips the solar display and the hourly ET and moisture work.
                    If RTData.rtiVersion = 0 Then
                        iList = 80

                    Else
                        iList = 90
                        ' True at minutes 5, 15, 25, 35, 45 and 55; with a one-minute tick the
                        ' solar index shown is refreshed about every ten minutes, rounded to two
                        ' places.
                        If Now.Minute Mod 10 = 5 Then
                            iList = 100
                            FormatHTML(80, Math.Round(CDbl(CStr(SolarIndex("Avg", 1))), 2) & " " & "<small><font color='gray'>(calc)</font></small>")
                            iList = 110


                        End If

                        iList = 120

                    End If
                    iList = 130

                    dToday = Now
                    iList = 140

                    Call EvaluateNewDay()

                    iList = 150
                    ' Watered-today state is reset only when carryover goes from on to off between
                    ' two passes.
                    If bPreviousCarryover And Not RTData.rtbCarryover Then
                        iList = 160
                        ResetWateredToday()
                        iList = 170

                    End If
                    iList = 180
                    bPreviousCarryover = RTData.rtbCarryover
                    iList = 190
                    ' The hourly block runs on the first pass after minute 6 of a new hour: at
                    ' 14:03 it waits, at 14:07 it runs and stores 14, so later passes that hour
                    ' skip it; the hour is also saved to the ini file so this holds across
                    ' restarts.
                    If iThisHour <> RTData.rtiPriorHour And dToday.Minute > 6 Then
                        iList = 200
                        RTData.rtiPriorHour = iThisHour
                        iList = 210
                        hs.SaveIniSetting("Sprinklers", "PriorHour", Chr(34) & CType(iThisHour, String) & Chr(34), "dalraTo_State.ini")
                        iList = 220
                        hs.FlushIniCache()
                        iList = 230

                        If RTData.rtiVersion = 0 Then
                            iList = 240
                        Else

                            AverageWater(30)
                            iList = 250


                            iList = 260
                            RTData.rtnETHistory = ComputeHistoricalET(Now)

                            iList = 270
                            FormatHTML(81, Math.Round(ETDayHistory(), 2))
                            iList = 280
                            RTData.rtnET = ComputeLastHourEvaporation()
                            iList = 290
                            UpdateSensorReading("ETHour", Math.Round(RTData.rtnET * 10000))

                            iList = 300
                            ComputeMoistureLevel()
                            iList = 310

                            SyncMoistureInSameArea()

                            iList = 320
                            RTData.rtnMaxDailyET = ETMaxDailyET(RTData.rtiETDontDays)
                            iList = 330
                            ' rtnMaxDailyET keeps the value for the configured day count, but the
                            ' display always shows the value for a count of 0.
                            If RTData.rtiETDontDays = 0 Then
                                iList = 340
                                FormatHTML(82, Math.Round(RTData.rtnMaxDailyET, 2) & RTData.rtsETSuffix)
                                iList = 350
                            Else
                                iList = 360
                                FormatHTML(82, Math.Round(ETMaxDailyET(0), 2) & RTData.rtsETSuffix)
                                iList = 370
                            End If

                            iList = 380
                            ' Safety runs only when enabled and in season.
                            If RTData.rtbSafety And Not RTData.rtbNotInSeason Then
                                iList = 390
                                Call Safety()
                                iList = 400
                            End If

                            iList = 410


                            Call Log_Sprinkler()

                            iList = 420

                        End If

                        iList = 430

                    End If

                    iList = 440
                    ' Out of season, watering is not evaluated and Timer1 is forced back to one
                    ' minute.
                    If Not RTData.rtbNotInSeason Then
                        iList = 450
                        EvaluateWaterNow()
                        iList = 460
                    Else
                        iList = 470
                        With Timer1
                            iList = 480
                            .Stop()
                            iList = 490
                            .Interval = 60000
                            iList = 500
                            .Start()
                            iList = 510
                        End With
                        iList = 520
                    End If

                    iList = 530
                    ' These two steps run on every pass, whatever the version or season.
                    AdvanceToNextTimeSlot()
                    iList = 540

                    Call CheckAction()
                    iList = 550

                    ' In monitored backup mode a role query is sent on each pass until the monitor
                    ' is detected; once more than 10 minute boundaries have passed since startup,
                    ' the state becomes REPORTED, which logs the warning once and stops further
                    ' queries.
                    If RTData.rtiBackupMode = RTData.rtiMONITORED_BACKUP Then
                        iList = 560
                        If RTData.rtiMonitorDetectedState = RTData.rtMONITOR_UNDETECTED Then
                            iList = 570
                            xapGlobal.SendXapBuffered("branelor.MonitorRole." & RTData.rtsThisComputer, _
                                                      "Homeseer.Role", _
                                                      "Role.Query", _
                                                      "Role" & Chr(1) & "role monitor", _
                                                      "", _
                                                      "")
                            iList = 580
                            If DateDiff(DateInterval.Minute, RTData.rtdStartUpTime, Now) > 10 Then
                                iList = 590
                                hsWritelog("dalraTo", "Backup Monitor function not detected after running for 10 minutes")
                                iList = 600
                                RTData.rtiMonitorDetectedState = RTData.rtMONITOR_REPORTED
                                iList = 610

                            End If
                            iList = 620


                        End If
                        iList = 630

                    End If
                    iList = 640
                End If
            End SyncLock


        Catch ex As Exception
            iList = 660
            hsWritelogEx("dalraTo", "PeriodicSprinkler", ex.Message)
        End Try

    End Sub

End Class
