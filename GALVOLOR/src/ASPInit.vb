Option Strict Off
Option Explicit On

Imports System.Threading

Partial Module ASPInit

    '====================================================================================
    '   Initialization for ASP Homeseer Plugin
    '
    '
    '====================================================================================

    Public gZipDownload As String

    '======================================================================
    ' Synchronize init code
    ' 06/16/2012 rewritten
    '======================================================================

    Sub ASPIniSync()

        ' The flag is raised before taking the lock, so other code sees initialization as active
        ' while this call is still waiting for the lock.
        rtbInitializationActive = True

        ' Holding the shared setup lock serializes this start-up with any other code that locks
        ' the same object. ASPIni catches its own exceptions, so the flag below is always cleared.
        SyncLock gSetupSync.SyncRoot
            ASPIni()
        End SyncLock

        rtbInitializationActive = False


    End Sub


    '======================================================================
    '   Homeseer Plugin Initialization Sub. 
    '   Called by HS when it is ready for it.
    '   Also called by HS anytime a new device is added ?
    '   Also Initialize and make some Device Features in HS
    '   Decision For Calling The Floating Left Bar If Option
    '   Selected.
    ' 06/16/2012 Rewritten
    '======================================================================

    Public Sub ASPIni()
        Dim iTmp As Short

        ' The wait is at most 600 polls of 100 ms, about 60 seconds. After that the evaluate flag
        ' is cleared either way, so start-up goes on even if the check never ends.
        Try
            'wait up to a minute for an evaluate in process to end
            For iTmp = 1 To 600
                If Not rtbEvaluateWaterNowActive Then
                    Exit For
                End If
                Thread.Sleep(100)
            Next
            rtbEvaluateWaterNowActive = False

            bInitBusy = True
            TraceMessage("Init Pre", False, False)
            CommonIniPre()

            TraceMessage("Init Dual", False, False)
            'Read config values for operating decision
            ReadDualIniInfo()

            StartupProgress(32, "Other Init")
            TraceMessage("Init Others", False, False)
            OthersIni()
            TraceMessage("Init FindWeather", False, False)
            ReadZoneInfo()
            FindWeatherDevices()

            TraceMessage("Init Sensors", False, False)
            InitSensors()
            TraceMessage("Init Validate", False, False)
            ValidateRain8UnitsGroup()

            StartupProgress(33, "Area Init")
            TraceMessage("Init Area", False, False)
            AreaIni()

            StartupProgress(34, "Read Zones")
            TraceMessage("Init ZoneInfo", False, False)
            AreaIsUsed()
            oRealTimeClass.ComputeStartTimes()

            StartupProgress(35, "Create Pictures")
            TraceMessage("Init ZoneThumbnails", False, False)
            MakeZoneThumbnails(True)
            TraceMessage("Init Pictures", False, False)
            BuildPictureDictionary()

            TraceMessage("Init Durations", False, False)
            'compute the durations
            oRealTimeClass.ComputeThisMonthsDurations()
            TraceMessage("Init Restrictions", False, False)

            StartupProgress(36, "Site Init")
            TraceMessage("Init Master", False, False)
            MasterIni()

            StartupProgress(37, "Remote Init")
            TraceMessage("Init Remote", False, False)
            RemoteIni()

            StartupProgress(38, "xAP Init")
            TraceMessage("Init xAP", False, False)
            xAPIni()
            TraceMessage("Init Zone", False, False)
            ZoneIni()

            StartupProgress(39, "Common Init")
            TraceMessage("Init Post", False, False)
            CommonIniPost()
            TraceMessage("Init Touch", False, False)
            InitUserTouch()
            TraceMessage("Init Hide", False, False)
            HideUnusedAreas()

            ' Item 19 is hidden whenever the device with the same code is off.
            SetHideProperty(19, Not hs.isOn(rtsHouseCode & 19))

            'channel 77 is the model/EToChannel
            SetHideProperty(77, Not rtbReportETStatus)

            'set up ET sensor if defined
            SetHideProperty(23, Not (rtbRain8NetCommTest Or rtbRain8UPBCommTest Or rtbEtherRainCommTest))

            'hide water cost button if no cost
            SetHideProperty(85, Not rtbAreaCalculateFlow(8))
            ' The tank level item shows only when a tank maximum is set and the version is 2.
            SetHideProperty(62, rtiWaterTankLevelMax = 0 Or Not rtiVersion = 2)
            ' Areas 0 to 7 map to items 11 to 18. An unused area's device is also given status 3.
            For iTmp = 0 To 7
                SetHideProperty(11 + iTmp, Not rtbAreaIsUsed(iTmp))
                If Not rtbAreaIsUsed(iTmp) Then hs.SetDeviceStatus(rtsHouseCode & 11 + iTmp, DeviceStatus.OFF_)
            Next

            'create a backup of the device information if this is HSPro
            '9/22/2006
            'Homeseer 2 wants xml files 
            'PLEASE LEAVE THIS PLUGIN AS .ini
            TraceMessage("Init Backup", False, False)
            If rtbHWInitialized Then hs.BackupIni("dalraTo.ini")

            'restart the timer that may have been in process if a timer cycle was running 
            If gPeriodicTimerCyclePending Then
                ' The busy flag is lowered before a pending timer cycle is resumed, and again
                ' after the start times are checked.
                bInitBusy = False
                TraceMessage("Init Periodic", False, False)
                oRealTimeClass.PeriodicTimer()
            End If

            TraceMessage("Init ValidateTimes", False, False)
            ValidateStartTimes()
            bInitBusy = False
            TraceMessage("Init Done", False, False)

        Catch ex As Exception
            ' Any exception skips the remaining steps, so later devices may stay unset until the
            ' next init.
            hsWritelogEx("dalraTo", "ASPIni", ex.Message)
            bInitBusy = False
        End Try
    End Sub

    '====================================================================================
    '   Initialization for manual start_time
    ' 06/16/2012 Rewritten
    '====================================================================================

    Private Sub ValidateStartTimes()
        Dim i, j As Short
        Dim bAllZonesSkipped As Boolean

        Try
            ' This stays True unless some area without a valid start slot has a zone that is not
            ' auto-disabled. The inner Exit For leaves only the zone loop.
            bAllZonesSkipped = True
            For i = 0 To rtiAreaUbound
                ' if this is not a valid timeslot but there is a manual start time defined
                If Not oRealTimeClass.ValidStartTime(i, False) Then
                    For j = 0 To rtiZoneUbound
                        ' and some zone not disabled, will run
                        If rtiZoneArea(j) = i Then
                            If Not rtbZoneAutoDisable(j) Then
                                bAllZonesSkipped = False
                                Exit For
                            End If
                        End If
                    Next
                End If
            Next
            If bAllZonesSkipped Then Exit Sub

            ' The first zone that is neither watered today nor disabled forces the slot change.
            ' Exit For makes it happen at most once.
            For j = 0 To rtiZoneUbound
                'if some non-skipped zone has not watered yet
                If Not (rtbZoneWateredToday(j) Or rtbZoneAutoDisable(j)) Then
                    'if debuglog logging then write debug message
                    If rtbDebugLog Then hsWritelog("dalraTo Debug", "Timeslot forced to last schedule of day because not all zones have completed yet")
                    'then overide the current time and wait for all to finish
                    oRealTimeClass.AdvanceToNextTimeSlot(True)
                    Exit For
                End If
            Next
            bInitBusy = False
        Catch ex As Exception
            hsWritelogEx("dalraTo", "ValidateStartTimes", ex.Message)
            bInitBusy = False
        End Try
    End Sub

    '====================================================================================
    'Hide All Areas Not Defined (Defined By Open Slots In Ini File)
    '====================================================================================
    Private Sub HideUnusedAreas()
        Dim iCount, iUBound, i As Short
        Dim bHide As Boolean
        Dim sValve As String
        Dim dAreaWaterMeter As New Generic.Dictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)

        Try
            sValve = ""
            'hide zone buttons if zone not used
            'remove moisture sensor if marked as not a valve
            For iCount = 0 To 7
                ' Valve keys 0 through MaxZones are read inclusively, 13 keys with the default of
                ' 12. sValve ends as the first non-empty valve, or "" when the area has none.
                iUBound = GetIniNumber("MaxZones" & iCount, 12, "ZONES")
                For i = 0 To iUBound
                    sValve = hs.GetIniSetting("ZONES", "Valve" & iCount & "_" & i, "", "dalraTo.ini")
                    If sValve <> "" Then Exit For
                Next
                SetHideProperty(45 + iCount, sValve = "")
                ' And binds tighter than Or here. The meter is hidden when the area has no valve,
                ' or when it has no meter and no flow calculation.
                bHide = sValve = "" Or rtsAreaWaterMeter(iCount) = "" And Not rtbAreaCalculateFlow(iCount)
                If Not bHide Then
                    If Not rtsAreaWaterMeter(iCount) = "" Then
                        ' The meter names are compared ignoring case under the current culture. A
                        ' meter shared by several areas is shown only on the lowest-numbered area.
                        If dAreaWaterMeter.ContainsKey(rtsAreaWaterMeter(iCount)) Then bHide = True
                    End If
                End If
                SetHideProperty(54 + iCount, bHide)
                If Not bHide And Not rtsAreaWaterMeter(iCount) = "" Then dAreaWaterMeter.Add(rtsAreaWaterMeter(iCount), rtsAreaWaterMeter(iCount))
                SetHideProperty(37 + iCount, sValve = "" Or rtbAreaMoistureByZone(iCount) Or rtsAreaMeasuredDevice(iCount) = "")
            Next

            'hide remnants of sensor calibration
            If rtbZoneMoistureSensorsUsed Then
                For iCount = 0 To rtiZoneUbound
                    If rtiVersion = 2 Then
                        bHide = rtsZoneSoilSensorID(iCount) = ""
                    Else
                        bHide = True
                    End If
                    ' Calibration items are numbered from 1, so zone n uses item n+1. Outside
                    ' version 2 all of them are hidden.
                    SetHideProperty2(iCount + 1, bHide)
                Next
                ' Items past the last zone, up to 99, are always hidden.
                For iCount = rtiZoneUbound + 2 To 99  'hide most of this URL as camera calibration is not user used
                    SetHideProperty2(iCount, True)
                Next
            End If
        Catch ex As Exception
            hsWritelogEx("dalraTo", "HideUnusedAreas", ex.Message)
        End Try
    End Sub
    '====================================================================================
    '   Initialization for zones
    '
    '   10/25/2008  4.1.36
    '   10/12/2009  2.9.1 changes for multiple trackers per area
    '====================================================================================

    Private Sub ZoneIni()
        Dim iCount, iCount2 As Short
        Dim bFirst As Boolean
        Dim nRainFactor, nDrainFactor As Single
        Try
            For iCount = 0 To 7
                rtbAreaSyncMoisture(iCount) = rtbSyncMoisture
                If rtbSyncMoisture Then
                    bFirst = True
                    For iCount2 = 0 To rtiZoneUbound
                        ' Only enabled zones whose first month has a nonzero duration count. That
                        ' duration is minutes plus seconds.
                        If rtiZoneArea(iCount2) = iCount And Not rtbZoneAutoDisable(iCount2) And _
                            (rtiZoneDurationMonth(0, iCount2) + rtiZoneDurationMonthSeconds(0, iCount2)) > 0 Then
                            If bFirst Then
                                bFirst = False
                                nRainFactor = rtnZoneRainFactor(iCount2)
                                nDrainFactor = rtnZoneDrainFactor(iCount2)
                                rtiAreaFirstZone(iCount) = iCount2
                            Else
                                ' This is an exact Single comparison, so factors must match
                                ' exactly. Example: zones 2 and 5 both at 1.0 rain and 0.5 drain
                                ' keep the area synced, with zone 2 as its first zone.
                                If Not nRainFactor = rtnZoneRainFactor(iCount2) Or Not nDrainFactor = rtnZoneDrainFactor(iCount2) Then
                                    rtbAreaSyncMoisture(iCount) = False
                                    Exit For
                                End If
                            End If
                        End If
                    Next
                    ' An area with no qualifying zone is never synced. Its first-zone entry then
                    ' keeps its old value.
                    If bFirst Then rtbAreaSyncMoisture(iCount) = False
                End If
            Next
            UpdateInAreaDeviceAssociations()
        Catch ex As Exception
            hsWritelogEx("dalraTo", "ZoneIni", ex.Message)
        End Try
    End Sub

End Module
