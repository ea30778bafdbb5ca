' Loads sprinkler zone settings from the zone table and INI settings into shared module-level
' per-zone arrays and lookup dictionaries, and holds the xAP startup, role notification, sensor
' refresh, weather fallback and emergency stop routines that act on that shared state.
' ReadZoneInfo sets rtiZoneUbound and sizes every per-zone array to it, so it must run before code
' that indexes those arrays, such as AreaIsUsed, EmergencyShutdown and TemporaryRestriction.
' SetupXAP decides gXapMode and calls xAPStartup to create the xAP object, and NotifyBackup sends
' only while gXapMode is on. Many routines catch exceptions and log or trace them instead of
' rethrowing.
Imports BRANELORXapControl3
Imports System.IO
Imports BRANELORWebSocketClient
Module Sprinklers
    ''' <summary>
    ''' Counts NotifyBackup calls modulo 5 across calls; a notification goes out only when the count
    ''' reaches 1.
    ''' </summary>
    Private iBackupNotifyCount As Int16
    Private iForecastUpdateCounter As Int16
    ''' <summary>
    ''' Rebuilds all zone state from ReadSprinklerZones. Rows are taken in SortOrder, and rows whose
    ''' device code is blank or belongs to the fertiliser or pump dictionaries are skipped; each
    ''' accepted row becomes index k in every per-zone array. Afterwards rtiZoneUbound is k (-1 when
    ''' nothing was accepted), the runtime per-zone arrays are resized to match, and the valve,
    ''' alias and reverse-alias dictionaries and the per-area zone counts are rebuilt from the new
    ''' arrays. An exception stops the rebuild where it happened and is logged with the current k
    ''' and time slot.
    ''' </summary>
    Public Sub ReadZoneInfo()
        Dim i As Integer
        Dim j, k As Int16
        Dim oTimeSlot() As String = New String(1) {}
        Dim iIndex As Integer
        Dim iArea As Int16
        Dim GetZoneAttributes As System.Collections.IEnumerator
        Dim oTime() As Integer
        Dim sString() As String
        Dim dBackupTime As Date
        Dim kZone As Int16
        Dim iTimeSlot As Integer
        Dim iZoneFieldsUsed As Integer
        Dim sTime As String
        Dim sDeviceCode As String
        Dim sIndex As String

        Try
            iZoneFieldsUsed = 20

            ' Floor for device last-change times: a zone whose device is missing, or whose device
            ' last changed more than 365 days before this call, gets this value in the loop near
            ' the end.
            dBackupTime = DateAdd(DateInterval.Day, -365, Now)

            iZoneFieldsUsed = 560

            ' k is the index of the last accepted zone; it stays -1 when no row qualifies, which
            ' selects the single-element reset branch further down.
            k = -1


            iZoneFieldsUsed = 570
            ' Indexes 0 to 7 are per-area flags; index 8 is cleared here too and later becomes the
            ' OR of the eight area flags.
            For iArea = 0 To 8
                iZoneFieldsUsed = 580
                rtbAreaCalculateFlow(iArea) = False
                iZoneFieldsUsed = 590
            Next

            iZoneFieldsUsed = 600
            Dim oZones As DataTable
            oZones = ReadSprinklerZones()

            Dim oView As DataView

            oView = oZones.DefaultView
            iZoneFieldsUsed = 201
            ' Sorting the DefaultView by SortOrder fixes the order in which zones receive their
            ' indexes, so a change to SortOrder renumbers the zones.
            oView.Sort = "SortOrder"

            For Each drv As DataRowView In oView

                iZoneFieldsUsed = 670

                sDeviceCode = drv("DC").ToString

                iZoneFieldsUsed = 680
                ' A blank device code is skipped without using up an index.
                If Not sDeviceCode = "" Then
                    iZoneFieldsUsed = 690
                    ' Device codes registered in the fertiliser or pump dictionaries are skipped
                    ' here and never get a zone index.
                    If Not rtoFertDictionary.ContainsKey(sDeviceCode) And Not rtoPumpDictionary.ContainsKey(sDeviceCode) Then
                        iZoneFieldsUsed = 700
                        k = k + 1
                        iZoneFieldsUsed = 810
                        ' Each per-zone array grows by one with Preserve so earlier zones keep
                        ' their values; every array written at index k below must have upper bound
                        ' k first.
                        ReDim Preserve rtsZoneDeviceCode(k)
                        iZoneFieldsUsed = 930
                        ReDim Preserve rtsZoneAlias(k)
                        iZoneFieldsUsed = 910
                        ReDim Preserve rtiZoneArea(k)
                        iZoneFieldsUsed = 830
                        ReDim Preserve rtiZoneManualDuration(k)
                        iZoneFieldsUsed = 840
                        ReDim Preserve rtiZoneManualDurationSeconds(k)
                        iZoneFieldsUsed = 850
                        ReDim Preserve rtiZoneManualDurationDefault(k)
                        iZoneFieldsUsed = 960
                        ReDim Preserve rtiZoneManualDurationDefaultSeconds(k)
                        iZoneFieldsUsed = 820
                        ' With Preserve only the last dimension may change, so the first dimension
                        ' has to stay 23 (slots 0 to 23) on every resize of these two-dimensional
                        ' arrays.
                        ReDim Preserve rtiZoneDuration(23, k)
                        iZoneFieldsUsed = 870
                        ReDim Preserve rtiZoneDurationSeconds(23, k)
                        iZoneFieldsUsed = 940
                        ReDim Preserve rtiZoneSyringDuration(k)
                        iZoneFieldsUsed = 950
                        ReDim Preserve rtiZoneSyringDurationSeconds(k)
                        iZoneFieldsUsed = 890
                        ReDim Preserve rtnZoneRainFactor(k)
                        iZoneFieldsUsed = 900
                        ReDim Preserve rtnZoneFertFactor(k)
                        iZoneFieldsUsed = 920
                        ReDim Preserve rtnZoneDrainFactor(k)
                        iZoneFieldsUsed = 1010
                        ReDim Preserve rtiZoneFlow(k)
                        ReDim Preserve rtdZoneTimeAtTurnOn(k)
                        iZoneFieldsUsed = 1020
                        ReDim Preserve rtiZoneFlowMax(k)

                        iZoneFieldsUsed = 1050
                        iZoneFieldsUsed = 1060
                        rtsZoneDeviceCode(k) = sDeviceCode
                        iZoneFieldsUsed = 1070
                        ' Mins holds per-slot run times as a semicolon list of "minutes" or
                        ' "minutes:seconds" entries; empty text is replaced by "0" so every slot
                        ' gets zero.
                        sTime = drv("Mins").ToString
                        iZoneFieldsUsed = 1080
                        If sTime = "" Then
                            iZoneFieldsUsed = 1090
                            sTime = "0"
                            iZoneFieldsUsed = 1100
                        End If
                        iZoneFieldsUsed = 1110
                        sString = Split(sTime, ";")
                        iZoneFieldsUsed = 1120
                        ' A list longer than 24 entries is cut to its first 24 so slot indexes
                        ' stay within 0 to 23.
                        If sString.Length - 1 > 23 Then
                            iZoneFieldsUsed = 1130
                            ReDim Preserve sString(23)
                            iZoneFieldsUsed = 1140
                        End If
                        iZoneFieldsUsed = 1150
                        ' Worked example: "10;;5:30" gives slot 0 = 10 min 0 s, slot 1 is empty
                        ' and copies "10", slot 2 = 5 min 30 s, and slots 3 to 23 are filled from
                        ' slot 0 by the next loop. An empty first entry copies itself and so
                        ' parses as 0 min 0 s.
                        For iTimeSlot = 0 To sString.Length - 1
                            iZoneFieldsUsed = 1160
                            If sString(iTimeSlot) = "" Then
                                iZoneFieldsUsed = 1170
                                sString(iTimeSlot) = sString(0)
                                iZoneFieldsUsed = 1180
                            End If
                            iZoneFieldsUsed = 1190
                            oTime = MinutesAndSeconds(sString(iTimeSlot))
                            iZoneFieldsUsed = 1200
                            rtiZoneDuration(iTimeSlot, k) = oTime(0)
                            iZoneFieldsUsed = 1210
                            rtiZoneDurationSeconds(iTimeSlot, k) = oTime(1)
                            iZoneFieldsUsed = 1220
                        Next
                        iZoneFieldsUsed = 1240
                        ' Slots after the supplied list repeat slot 0, so a single value such as
                        ' "15" applies to all 24 slots.
                        For iTimeSlot = sString.Length To 23
                            iZoneFieldsUsed = 1250
                            rtiZoneDuration(iTimeSlot, k) = rtiZoneDuration(0, k)
                            iZoneFieldsUsed = 1260
                            rtiZoneDurationSeconds(iTimeSlot, k) = rtiZoneDurationSeconds(0, k)
                            iZoneFieldsUsed = 1270
                        Next

                        iZoneFieldsUsed = 1290
                        ' Manual and syringe durations use the same text format as the slot times;
                        ' the parsed manual value is also copied into the two Default arrays.
                        oTime = MinutesAndSeconds(drv("ManualMins").ToString)
                        iZoneFieldsUsed = 1300
                        rtiZoneManualDuration(k) = oTime(0)
                        iZoneFieldsUsed = 1310
                        rtiZoneManualDurationSeconds(k) = oTime(1)
                        iZoneFieldsUsed = 1320
                        rtiZoneManualDurationDefault(k) = rtiZoneManualDuration(k)
                        iZoneFieldsUsed = 1330
                        rtiZoneManualDurationDefaultSeconds(k) = rtiZoneManualDurationSeconds(k)
                        iZoneFieldsUsed = 1340
                        oTime = MinutesAndSeconds(drv("SyringMins").ToString)
                        iZoneFieldsUsed = 1350
                        rtiZoneSyringDuration(k) = oTime(0)
                        iZoneFieldsUsed = 1360
                        rtiZoneSyringDurationSeconds(k) = oTime(1)
                        iZoneFieldsUsed = 1370
                        ' Val reads the leading number of the text and gives 0 for blank or
                        ' non-numeric flow values.
                        rtiZoneFlow(k) = Val(drv("Flow").ToString)
                        iZoneFieldsUsed = 1380
                        rtiZoneFlowMax(k) = Val(drv("FlowMax").ToString)
                        iZoneFieldsUsed = 1390
                        ' Factors that are not numeric get defaults: the rain (Evap) and drain
                        ' factors default to 1 and the fertiliser factor to 0. Numeric text is
                        ' converted with InternationalDecimal rather than Val.
                        If IsNumeric(drv("Evap").ToString) Then
                            iZoneFieldsUsed = 1400
                            rtnZoneRainFactor(k) = InternationalDecimal(drv("Evap").ToString)
                            iZoneFieldsUsed = 1410
                        Else
                            iZoneFieldsUsed = 1420
                            rtnZoneRainFactor(k) = 1
                            iZoneFieldsUsed = 1430
                        End If
                        iZoneFieldsUsed = 1440
                        ' Area is compared as text against "0" and "7". A row that passes gets its
                        ' numeric area from Val; any other row gets area -1, which the zone count
                        ' at the end and TemporaryRestriction treat as having no area.
                        If drv("Area").ToString >= "0" And drv("Area").ToString <= "7" Then
                            iZoneFieldsUsed = 1450
                            iArea = Val(drv("Area").ToString)
                            iZoneFieldsUsed = 1460
                            rtiZoneArea(k) = iArea
                            iZoneFieldsUsed = 1470
                            ' The OR keeps the area's flag true once any of its zones has positive
                            ' flow; a later zero-flow zone in the same area cannot clear it.
                            rtbAreaCalculateFlow(iArea) = rtbAreaCalculateFlow(iArea) Or rtiZoneFlow(k) > 0
                            iZoneFieldsUsed = 1480
                        Else
                            iZoneFieldsUsed = 1490
                            rtiZoneArea(k) = -1
                            iZoneFieldsUsed = 1500
                        End If
                        iZoneFieldsUsed = 1510
                        If IsNumeric(drv("Drain").ToString) Then
                            iZoneFieldsUsed = 1520
                            rtnZoneDrainFactor(k) = InternationalDecimal(drv("Drain").ToString)
                            iZoneFieldsUsed = 1530
                        Else
                            iZoneFieldsUsed = 1540
                            rtnZoneDrainFactor(k) = 1
                            iZoneFieldsUsed = 1550
                        End If
                        iZoneFieldsUsed = 1560
                        If IsNumeric(drv("Fert").ToString) Then
                            iZoneFieldsUsed = 1570
                            rtnZoneFertFactor(k) = InternationalDecimal(drv("Fert").ToString)
                            iZoneFieldsUsed = 1580
                        Else
                            iZoneFieldsUsed = 1590
                            rtnZoneFertFactor(k) = 0
                            iZoneFieldsUsed = 1600
                        End If
                        iZoneFieldsUsed = 1610
                        rtsZoneAlias(k) = drv("Alias").ToString
                        iZoneFieldsUsed = 1620
                    End If
                    iZoneFieldsUsed = 1630
                End If
                iZoneFieldsUsed = 1650
            Next

            iZoneFieldsUsed = 1690
            ' From here on rtiZoneUbound is the upper bound for every per-zone loop; -1 makes
            ' loops such as For kZone = 0 To rtiZoneUbound run zero times.
            rtiZoneUbound = k

            ' sString is reused as an accumulator. The row loop assigned it whenever k >= 0, and
            ' its first element collects all soil sensor IDs, so a non-empty result means at least
            ' one zone has a sensor configured.
            If k >= 0 Then
                sString(0) = ""
                ReDim Preserve rtsZoneSoilSensorID(rtiZoneUbound)
                For j = 0 To rtiZoneUbound
                    ' IDs are read from the AREA section of dalraTo.ini under ZoneSoilSensorID0,
                    ' ZoneSoilSensorID1 and so on by zone index, with double quotes removed; a
                    ' missing key reads as empty.
                    rtsZoneSoilSensorID(j) = Replace(hs.GetIniSetting("AREA", "ZoneSoilSensorID" & CStr(j), "", "dalraTo.ini"), Chr(34), "")
                    sString(0) = sString(0) + rtsZoneSoilSensorID(j)

                Next

                rtbZoneMoistureSensorsUsed = sString(0) <> ""

                If rtbZoneMoistureSensorsUsed Then
                    ' With zone sensors in use the sensor range grows by one entry per zone (29 +
                    ' k); without them it stays at 28. Example: three zones (k = 2) give 31.
                    rtiSensorLast = 29 + k

                    ' Zone moisture sensor names are stored at rtsStatusDevices(100 + j), so the
                    ' array must reach index 100 + k.
                    ReDim Preserve rtsStatusDevices(100 + k)

                    ' If ZoneSoilSensor keys exist from an earlier call, iArea becomes the index
                    ' just before the first of them, so they are overwritten rather than appended
                    ' again; otherwise new keys start after the current last element. Example:
                    ' upper bound 40 with ZoneSoilSensor1 at 35 gives iArea = 34, and three zones
                    ' resize both arrays to 37 and fill 35 to 37.
                    iArea = UBound(arrWeatherSensorKey)
                    i = Array.IndexOf(arrWeatherSensorKey, "ZoneSoilSensor1")
                    If i > 0 Then iArea = i - 1
                    ReDim Preserve arrWeatherSensorKey(iArea + rtiZoneUbound + 1)
                    ReDim Preserve arrWeatherSensorType(iArea + rtiZoneUbound + 1)
                    For j = 0 To rtiZoneUbound
                        rtsStatusDevices(100 + j) = "Zone " & rtsZoneDeviceCode(j) & " moisture sensor"
                        arrWeatherSensorKey(iArea + 1 + j) = "ZoneSoilSensor" & CStr(j + 1)
                        ' Key ZoneSoilSensor(j + 1) and type 101 + j are paired by position in the
                        ' two parallel arrays.
                        arrWeatherSensorType(iArea + 1 + j) = 101 + j
                        ' A negative result means the device was not found. UseNextVirtualDevice
                        ' is then called to add it and the lookup is repeated; the rename below is
                        ' skipped if the result is still negative.
                        iIndex = hs.DeviceExists(rtsHouseCode2 & CStr(j + 1))
                        If iIndex < 0 Then
                            UseNextVirtualDevice(rtsHouseCode2, "Sprinklers", rtsStatusDevices(100 + j), j + 1, 99, "moisture")
                            iIndex = hs.DeviceExists(rtsHouseCode2 & CStr(j + 1))
                        End If
                        If iIndex > -1 Then
                            Dim hsDevice As Object

                            hsDevice = hs.GetDevice(iIndex)
                            ' Under HS3 the name is set through oHS.Device_Name; otherwise the
                            ' device object is late bound and its name property is assigned
                            ' directly.
                            If HS3 Then
                                oHS.Device_Name(hsDevice) = rtsStatusDevices(100 + j)
                            Else
                                hsDevice.name = rtsStatusDevices(100 + j)
                            End If
                        End If
                    Next
                    ' AddZoneMoistureSensors runs only after the key, type and status-name arrays
                    ' above have been extended for every zone.
                    AddZoneMoistureSensors()
                Else
                    rtiSensorLast = 28
                End If
            Else
                rtbZoneMoistureSensorsUsed = False
                rtiSensorLast = 28
            End If
            ' With no zones, every per-zone array, including the runtime arrays that the other
            ' branch only resizes, is reset to a single default element, dropping any entries from
            ' an earlier run.
            If k < 0 Then
                iZoneFieldsUsed = 40
                ReDim rtiZoneDuration(23, 0)
                iZoneFieldsUsed = 50
                ReDim rtiZoneDurationSeconds(23, 0)
                iZoneFieldsUsed = 60
                ReDim rtiZoneDurationMonthSeconds(23, 0)
                iZoneFieldsUsed = 70
                ReDim rtbZoneMinDaysRoundRobin(0)
                iZoneFieldsUsed = 80
                ReDim rtiZoneManualDuration(0)
                iZoneFieldsUsed = 90
                ReDim rtiZoneManualDurationSeconds(0)
                iZoneFieldsUsed = 100
                ReDim rtiZoneDurationMonth(23, 0)
                iZoneFieldsUsed = 110
                ReDim rtsZoneDeviceCode(0)
                iZoneFieldsUsed = 120
                ReDim rtbZoneExitManualControl(0)
                iZoneFieldsUsed = 130
                ReDim rtnZoneRunTime(0)
                iZoneFieldsUsed = 140
                ReDim rtnZoneMoistureIncrement(0)
                ReDim rtnZoneWaterRate(0)
                iZoneFieldsUsed = 150
                ReDim rtnZoneRainFactor(0)
                iZoneFieldsUsed = 160
                ReDim rtiZoneManualDurationDefault(0)
                iZoneFieldsUsed = 170
                ReDim rtiZoneWeekMinutes(0)
                iZoneFieldsUsed = 180
                ReDim rtiZoneCumMinutes(0)
                iZoneFieldsUsed = 190
                ReDim rtiZoneMaxCycles(0)
                ReDim rtoZoneSoilSensor(0)
                iZoneFieldsUsed = 200
                ReDim rtnZoneCalculatedMoistureLevel(0)
                ReDim rtnZoneMeasuredMoistureLevel(0)
                ReDim rtbZoneMeasuredThresholdReached(0)
                iZoneFieldsUsed = 210
                ReDim rtnZonePreviousCalculatedMoistureLevel(0)
                iZoneFieldsUsed = 230
                ReDim nZoneMoistureRate(0)
                iZoneFieldsUsed = 240
                ReDim dZoneAutoTime(0)
                iZoneFieldsUsed = 250
                ReDim rtbZoneManualEnable(0)
                iZoneFieldsUsed = 260
                ReDim rtbZoneManualFailed(0)
                iZoneFieldsUsed = 270
                ReDim rtbZoneWateredToday(0)
                iZoneFieldsUsed = 280
                ReDim rtbZoneAutoWateredToday(0)
                iZoneFieldsUsed = 290
                ReDim rtnZoneAutoRunTime(0)
                iZoneFieldsUsed = 300
                ReDim rtbZoneCarryover(0)
                ReDim rtbZoneStartedToday(0)
                iZoneFieldsUsed = 310
                ReDim rtiZoneCarryoverTimeSlot(0)
                iZoneFieldsUsed = 320
                ReDim bZoneStartupWateredToday(0)
                iZoneFieldsUsed = 330
                ReDim rtbZoneAutoDisable(0)
                iZoneFieldsUsed = 340
                ReDim rtiZoneArea(0)
                iZoneFieldsUsed = 350
                ReDim rtdZoneDeviceLastChange(0)
                iZoneFieldsUsed = 360
                ReDim rtnZoneDrainFactor(0)
                iZoneFieldsUsed = 370
                ReDim rtsZoneAlias(0)
                iZoneFieldsUsed = 390
                ReDim rtiZoneSyringDone(0)
                iZoneFieldsUsed = 400
                ReDim rtiZoneRoundRobinDelay(0)
                iZoneFieldsUsed = 410
                ReDim rtiZoneWaterUseToday(0)
                iZoneFieldsUsed = 420
                ReDim rtiZoneWaterUseHour(0)
                iZoneFieldsUsed = 430
                ReDim rtiZoneFertUseToday(0)
                iZoneFieldsUsed = 440
                ReDim rtiZoneSyringDuration(0)
                iZoneFieldsUsed = 450
                ReDim rtiZoneSyringDurationSeconds(0)
                iZoneFieldsUsed = 460
                ReDim rtiZoneManualDurationDefaultSeconds(0)
                iZoneFieldsUsed = 470
                ReDim rtiZoneWaterMeterReading(0)
                iZoneFieldsUsed = 480
                ReDim rtiZoneFertMeterReading(0)
                iZoneFieldsUsed = 490
                ReDim rtiZoneWaterMeterReadingHour(0)
                iZoneFieldsUsed = 500
                ReDim rtiZoneFertMeterReadingHour(0)
                iZoneFieldsUsed = 510
                ReDim rtiZoneFlow(0)
                ReDim rtdZoneTimeAtTurnOn(0)
                iZoneFieldsUsed = 520
                ReDim rtnZoneFertFactor(0)
                iZoneFieldsUsed = 530
                ReDim rtiZoneFlowMax(0)
                iZoneFieldsUsed = 30
                ReDim rtbZoneToBeWatered(0)
                iZoneFieldsUsed = 380
                ReDim rtiZoneRoundRobinCount(0)
                iZoneFieldsUsed = 540
                ReDim rtnZoneMoistureWhenCycleDone(0)
                iZoneFieldsUsed = 550
                ReDim rtbZoneFlowNotified(0)
                ReDim rtdZoneDeviceLastChange(0)
            Else
                ' ReDim Preserve keeps existing values by index position, so runtime state such as
                ' watered-today flags and meter readings stays with the index, not with the device
                ' code; new indexes start at the element type's default value.
                iZoneFieldsUsed = 710
                ReDim Preserve rtbZoneToBeWatered(k)
                iZoneFieldsUsed = 720
                ReDim Preserve rtiZoneRoundRobinCount(k)
                iZoneFieldsUsed = 730
                ReDim Preserve rtiZoneSyringDone(k)
                iZoneFieldsUsed = 740
                ReDim Preserve rtiZoneRoundRobinDelay(k)
                iZoneFieldsUsed = 750
                ReDim Preserve rtiZoneWaterUseToday(k)
                iZoneFieldsUsed = 760
                ReDim Preserve rtiZoneWaterUseHour(k)
                iZoneFieldsUsed = 770
                ReDim Preserve rtiZoneFertUseToday(k)
                iZoneFieldsUsed = 780
                ReDim Preserve rtnZoneRunTime(k)
                iZoneFieldsUsed = 790
                ReDim Preserve rtnZoneMoistureIncrement(k)
                ReDim Preserve rtnZoneWaterRate(k)
                iZoneFieldsUsed = 800
                ReDim Preserve rtbZoneMinDaysRoundRobin(k)
                iZoneFieldsUsed = 860
                ReDim Preserve rtiZoneDurationMonth(23, k)
                iZoneFieldsUsed = 880
                ReDim Preserve rtiZoneDurationMonthSeconds(23, k)
                iZoneFieldsUsed = 970
                ReDim Preserve rtiZoneWaterMeterReading(k)
                iZoneFieldsUsed = 980
                ReDim Preserve rtiZoneFertMeterReading(k)
                iZoneFieldsUsed = 990
                ReDim Preserve rtiZoneWaterMeterReadingHour(k)
                iZoneFieldsUsed = 1000
                ReDim Preserve rtiZoneFertMeterReadingHour(k)
                iZoneFieldsUsed = 1030
                ReDim Preserve rtnZoneMoistureWhenCycleDone(k)
                iZoneFieldsUsed = 1040
                ReDim Preserve rtbZoneFlowNotified(k)
                iZoneFieldsUsed = 1911
                ReDim Preserve rtbZoneExitManualControl(k)

                ReDim Preserve nZoneMoistureRate(k)
                iZoneFieldsUsed = 1730
                ReDim Preserve rtiZoneMaxCycles(k)
                ReDim Preserve rtoZoneSoilSensor(k)
                iZoneFieldsUsed = 1710
                ReDim Preserve rtiZoneWeekMinutes(k)
                iZoneFieldsUsed = 1720
                ReDim Preserve rtiZoneCumMinutes(k)
                iZoneFieldsUsed = 1740
                ReDim Preserve rtnZoneCalculatedMoistureLevel(k)
                ReDim Preserve rtnZoneMeasuredMoistureLevel(k)
                ReDim Preserve rtbZoneMeasuredThresholdReached(k)
                iZoneFieldsUsed = 1750
                ReDim Preserve rtnZonePreviousCalculatedMoistureLevel(k)
                iZoneFieldsUsed = 1770
                ReDim Preserve nZoneMoistureRate(k)
                iZoneFieldsUsed = 1780
                ReDim Preserve dZoneAutoTime(k)
                iZoneFieldsUsed = 1790
                ReDim Preserve bZoneStartupWateredToday(k)
                iZoneFieldsUsed = 1800
                ReDim Preserve rtbZoneWateredToday(k)
                iZoneFieldsUsed = 1810
                ReDim Preserve rtbZoneAutoWateredToday(k)
                iZoneFieldsUsed = 1820
                ReDim Preserve rtnZoneAutoRunTime(k)
                iZoneFieldsUsed = 1830
                ReDim Preserve rtbZoneCarryover(k)
                ReDim Preserve rtbZoneStartedToday(k)
                iZoneFieldsUsed = 1840
                ReDim Preserve rtiZoneCarryoverTimeSlot(k)
                iZoneFieldsUsed = 1850
                ReDim Preserve rtbZoneManualEnable(k)
                iZoneFieldsUsed = 1860
                ReDim Preserve rtbZoneManualFailed(k)
                iZoneFieldsUsed = 1870
                ReDim Preserve rtbZoneAutoDisable(k)
                iZoneFieldsUsed = 1890
                ' These two arrays are sized with rtiZoneUbound, which equals k at this point.
                ReDim Preserve rtbZoneTurnOn(rtiZoneUbound)
                iZoneFieldsUsed = 1900
                ReDim Preserve rtbZoneToBeWateredCheck(rtiZoneUbound)
                iZoneFieldsUsed = 1880
                ' These two arrays are re-created without Preserve, so every entry starts at
                ' Date.MinValue; the loop below therefore gives each zone a turn-on time equal to
                ' its last-change time.
                ReDim rtdZoneDeviceLastChange(k)
                ReDim rtdZoneTimeAtTurnOn(k)
                iZoneFieldsUsed = 1920
                For kZone = 0 To rtiZoneUbound
                    iZoneFieldsUsed = 1930
                    iZoneFieldsUsed = 1940
                    ' A non-negative result means the device exists. Its last-change time is
                    ' clamped so it is never earlier than dBackupTime; for example, a device
                    ' unchanged for two years gets the time exactly 365 days before this call.
                    If hs.DeviceExists(rtsZoneDeviceCode(kZone)) > -1 Then
                        iZoneFieldsUsed = 1950
                        rtdZoneDeviceLastChange(kZone) = hs.DeviceLastChange(rtsZoneDeviceCode(kZone))
                        iZoneFieldsUsed = 1960
                        If rtdZoneDeviceLastChange(kZone) < dBackupTime Then
                            iZoneFieldsUsed = 1970
                            rtdZoneDeviceLastChange(kZone) = dBackupTime
                            iZoneFieldsUsed = 1980
                        End If
                        iZoneFieldsUsed = 1990
                    Else
                        iZoneFieldsUsed = 2000
                        rtdZoneDeviceLastChange(kZone) = dBackupTime
                        iZoneFieldsUsed = 2010
                    End If
                    If rtdZoneTimeAtTurnOn(kZone) = Date.MinValue Then rtdZoneTimeAtTurnOn(kZone) = rtdZoneDeviceLastChange(kZone)
                    iZoneFieldsUsed = 2020
                Next
            End If
            iZoneFieldsUsed = 2040
            ' All three dictionaries are cleared and rebuilt so they match the zone indexes
            ' assigned in this call.
            rtoAliasDictionary.Clear()
            iZoneFieldsUsed = 2050
            ReversertoAliasDictionary.Clear()
            iZoneFieldsUsed = 2060
            rtoValveDictionary.Clear()
            iZoneFieldsUsed = 2070
            For kZone = 0 To rtiZoneUbound
                iZoneFieldsUsed = 2080
                sDeviceCode = rtsZoneDeviceCode(kZone)
                ' Valve keys are upper-cased. When two zones share a device code, only the first
                ' zone is registered, and only that zone's alias is considered.
                If sDeviceCode <> "" Then sDeviceCode = sDeviceCode.ToUpper
                iZoneFieldsUsed = 2090
                If Not rtoValveDictionary.ContainsKey(sDeviceCode) Then
                    iZoneFieldsUsed = 2100
                    rtoValveDictionary.Add(sDeviceCode, kZone)
                    iZoneFieldsUsed = 2110
                    'Load Alias Dictionary
                    If Not rtsZoneAlias(kZone) = "" Then
                        iZoneFieldsUsed = 2120
                        ' An alias already present is logged and not added, so the first zone
                        ' keeps it. Stored alias keys are upper-cased and map to the zone index as
                        ' a Short.
                        If rtoAliasDictionary.ContainsKey(rtsZoneAlias(kZone)) Then
                            iZoneFieldsUsed = 2130
                            hsWritelog("dalraTo", "Same Zone Alias " & rtsZoneAlias(kZone) & " used for more than one zone")
                            iZoneFieldsUsed = 2140
                        Else
                            iZoneFieldsUsed = 2150
                            rtoAliasDictionary.Add(rtsZoneAlias(kZone).ToUpper, CShort(kZone))
                            iZoneFieldsUsed = 2160
                            ' The reverse dictionary maps the upper-cased device code back to the
                            ' alias as it was written.
                            If Not ReversertoAliasDictionary.ContainsKey(sDeviceCode) Then
                                iZoneFieldsUsed = 2170
                                ReversertoAliasDictionary.Add(sDeviceCode, rtsZoneAlias(kZone))
                                iZoneFieldsUsed = 2180
                            End If
                            iZoneFieldsUsed = 2190
                            If rtbDebugLog Then
                                iZoneFieldsUsed = 2200
                                hsWritelog("dalraTo Debug", "Add to Alias Dictionary " & sDeviceCode & "=" & rtsZoneAlias(kZone))
                                iZoneFieldsUsed = 2210
                            End If
                            iZoneFieldsUsed = 2220
                        End If
                        iZoneFieldsUsed = 2230
                    End If
                    iZoneFieldsUsed = 2240
                End If
                iZoneFieldsUsed = 2250
            Next
            iZoneFieldsUsed = 2260
            ' rtbAreaCalculateFlow(8) ends up true when any of areas 0 to 7 needs flow
            ' calculation. rtbAreaIsUsed is derived from rtiZoneArea by AreaIsUsed; this test uses
            ' whatever values it holds when this runs.
            For iArea = 0 To 7
                iZoneFieldsUsed = 2270
                rtbAreaCalculateFlow(8) = rtbAreaCalculateFlow(8) Or rtbAreaCalculateFlow(iArea)
                iZoneFieldsUsed = 2280
                If rtbAreaIsUsed(iArea) Then
                    iZoneFieldsUsed = 2290
                    ' Area remote aliases are read from the REMOTE section under "A_" plus the
                    ' house code plus (45 + area); for example, area 3 reads A_ followed by the
                    ' house code and 48.
                    sDeviceCode = hs.GetIniSetting("REMOTE", "A_" & rtsHouseCode & CStr(45 + iArea), "", "dalraTo.ini")
                    iZoneFieldsUsed = 2300
                    If sDeviceCode <> "" Then
                        iZoneFieldsUsed = 2310
                        If rtoAliasDictionary.ContainsKey(sDeviceCode.ToUpper) Then
                            iZoneFieldsUsed = 2320
                            hsWritelog("dalraTo", "Same Zone Alias " & sDeviceCode & " used for more than one zone")
                            iZoneFieldsUsed = 2330
                        Else
                            iZoneFieldsUsed = 2340
                            ' Area aliases are stored as area - 10 (-10 to -3), which keeps them
                            ' apart from zone indexes (0 and up) and control entries (1000 and up)
                            ' in the same dictionary.
                            rtoAliasDictionary.Add(sDeviceCode.ToUpper, CShort(iArea - 10))
                            iZoneFieldsUsed = 2350
                            If Not ReversertoAliasDictionary.ContainsKey(rtsHouseCode & CStr(45 + iArea)) Then
                                iZoneFieldsUsed = 2360
                                ReversertoAliasDictionary.Add(rtsHouseCode & CStr(45 + iArea), sDeviceCode)
                                iZoneFieldsUsed = 2370
                            End If
                            iZoneFieldsUsed = 2380
                            If rtbDebugLog Then
                                iZoneFieldsUsed = 2390
                                hsWritelog("dalraTo Debug", "Add to Alias Dictionary " & rtsHouseCode & CStr(45 + iArea) & "=" & sDeviceCode)
                                iZoneFieldsUsed = 2400
                            End If
                            iZoneFieldsUsed = 2410
                        End If
                        iZoneFieldsUsed = 2420
                    End If
                    iZoneFieldsUsed = 2430
                End If
                iZoneFieldsUsed = 2440
            Next
            iZoneFieldsUsed = 2450
            ' Control aliases are read under "A_" plus the control alias with spaces removed; for
            ' example, "Rain Delay" reads A_RainDelay. Each is stored as 1000 plus its position in
            ' rtsControlAlias.
            For kZone = 0 To rtsControlAlias.Length - 1
                iZoneFieldsUsed = 2460
                sIndex = "A_" & Replace(rtsControlAlias(kZone), " ", "")
                iZoneFieldsUsed = 2470
                sDeviceCode = hs.GetIniSetting("REMOTE", sIndex, "", "dalraTo.ini")
                iZoneFieldsUsed = 2480
                If sDeviceCode <> "" Then
                    iZoneFieldsUsed = 2490
                    If rtoAliasDictionary.ContainsKey(sDeviceCode.ToUpper) Then
                        iZoneFieldsUsed = 2500
                        hsWritelog("dalraTo", "Same Alias " & sDeviceCode & " used for more than one control")
                        iZoneFieldsUsed = 2510
                    Else
                        iZoneFieldsUsed = 2520
                        rtoAliasDictionary.Add(sDeviceCode.ToUpper, CShort(kZone + 1000))
                        iZoneFieldsUsed = 2530
                        If rtbDebugLog Then
                            iZoneFieldsUsed = 2540
                            hsWritelog("dalraTo Debug", "Add to Alias Dictionary " & kZone + 1000 & "=" & sDeviceCode)
                            iZoneFieldsUsed = 2550
                        End If
                        iZoneFieldsUsed = 2560
                    End If
                    iZoneFieldsUsed = 2570
                End If
                iZoneFieldsUsed = 2580
            Next

            iZoneFieldsUsed = 2590
            ' ComputeHistoricalET and Compute30DayMoistureRate run only when the version is not
            ' Lawn; rtnETHistory is recomputed from the current time.
            If rtiVersion = ProgramType.Lawn Then
                iZoneFieldsUsed = 2600
            Else
                iZoneFieldsUsed = 2610
                rtnETHistory = ComputeHistoricalET(Now)
                iZoneFieldsUsed = 2620
                Compute30DayMoistureRate()
                iZoneFieldsUsed = 2630
            End If
            iZoneFieldsUsed = 2640
            iArea = 0
            ' The per-area zone counts are rebuilt from zero; zones with area -1 are not counted.
            Do
                iZoneFieldsUsed = 2650
                rtiAreaZonesDefined(iArea) = 0
                iZoneFieldsUsed = 2660
                iArea = iArea + 1
            Loop While iArea <= 7
            iZoneFieldsUsed = 2670
            For kZone = 0 To rtiZoneUbound
                iZoneFieldsUsed = 2680
                iArea = rtiZoneArea(kZone)
                iZoneFieldsUsed = 2690
                If iArea >= 0 Then
                    iZoneFieldsUsed = 2700
                    rtiAreaZonesDefined(iArea) = rtiAreaZonesDefined(iArea) + 1
                    iZoneFieldsUsed = 2710
                End If
                iZoneFieldsUsed = 2720
            Next
        Catch exn As Exception
            iZoneFieldsUsed = 2740
            hsWritelogEx("dalraTo", "ReadZoneInfo iZones=" & CStr(k) & ",iTimeSlot=" & CStr(iTimeSlot), exn.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Parses "m" or "m:s" text into {minutes, seconds}. InStr is 1-based, so the minutes are the
    ''' iSlash - 1 characters before the colon and Substring(iSlash) is everything after it; for
    ''' example, "5:30" gives iSlash 2, minutes "5" and seconds "30". Text without a colon sets only
    ''' minutes, empty text returns {0, 0}, and Val turns any non-numeric part into 0.
    ''' </summary>
    Public Function MinutesAndSeconds(ByVal v As String) As Integer()
        Dim iSlash As Integer
        Dim sTime As String
        Dim iResult() As Integer = New Integer() {0, 0}
        If v <> "" Then
            sTime = v
            iSlash = InStr(sTime, ":")
            If iSlash > 0 Then
                iResult(0) = Val(sTime.Substring(0, iSlash - 1))
                iResult(1) = Val(sTime.Substring(iSlash))
            Else
                iResult(0) = Val(sTime)
            End If
        End If
        Return iResult
    End Function
    ''' <summary>
    ''' Reads the xAP settings from branelorXap.ini and dalraTo.ini and decides gXapMode, which is
    ''' true when any Rain8 master uses driver 1 or 2 or any other xAP feature or backup mode is
    ''' enabled. It then starts xAP: gXapAttempted takes the result of xAPStartup, so a failed start
    ''' leaves it false and a later call tries again.
    ''' </summary>
    Public Sub SetupXAP()
        Dim iMaster As Int16
        Dim sMsg As String
        Dim iSetupXAPFieldsUsed As Integer

        Try
            iSetupXAPFieldsUsed = 20
            ' RedundancyTimeout defaults to 15 when the setting is absent; Val gives 0 for
            ' non-numeric text.
            gRedundancyTimeout = Val(Replace(hs.GetIniSetting("Homeseer Devices", "RedundancyTimeout", "15", "branelorXap.ini"), Chr(34), ""))
            iSetupXAPFieldsUsed = 30
            If rtbParentIsStandAlone Then
                iSetupXAPFieldsUsed = 40
                ' Backup mode is read only for a stand-alone parent; otherwise it is forced to
                ' rtiNO_BACKUP, which also keeps it out of the gXapMode test below.
                rtiBackupMode = CShort(Val(Replace(hs.GetIniSetting("Homeseer Devices", "BackupMode", "0", "branelorXap.ini"), Chr(34), "")))
                iSetupXAPFieldsUsed = 50
            Else
                iSetupXAPFieldsUsed = 60
                rtiBackupMode = rtiNO_BACKUP
                iSetupXAPFieldsUsed = 70
            End If
            iSetupXAPFieldsUsed = 80
            gPrimaryPath = Replace(hs.GetIniSetting("Homeseer Devices", "PrimaryPath", gDefaultPrimaryPath, "branelorXap.ini"), Chr(34), "")
            iSetupXAPFieldsUsed = 241
            Dim sDefaultPrimaryPath As String
            sDefaultPrimaryPath = SetPrimaryPath()
            iSetupXAPFieldsUsed = 251
            ' The UID setting defaults to the value from SetPrimaryPath, and ValidateUID receives
            ' that same value as its second argument.
            gXapUID = ValidateUID(Replace(hs.GetIniSetting("Homeseer Devices", "UID", sDefaultPrimaryPath, "branelorXap.ini"), Chr(34), ""), sDefaultPrimaryPath)
            iSetupXAPFieldsUsed = 100
            ' Each of these flags is true only when its setting is exactly "1" after double quotes
            ' are removed.
            rtbXapBSC = Replace(hs.GetIniSetting("Homeseer Devices", "XAPBSC", "", "dalraTo.ini"), Chr(34), "") = "1"
            iSetupXAPFieldsUsed = 110
            gXapVoice = Replace(hs.GetIniSetting("Homeseer Devices", "XapVoice", "", "dalraTo.ini"), Chr(34), "") = "1"
            iSetupXAPFieldsUsed = 120
            rtbXapWritelog = Replace(hs.GetIniSetting("Homeseer Devices", "XapWritelog", "", "dalraTo.ini"), Chr(34), "") = "1"
            iSetupXAPFieldsUsed = 130
            gXapVoice = Replace(hs.GetIniSetting("Homeseer Devices", "XapVoice", "", "dalraTo.ini"), Chr(34), "") = "1"
            iSetupXAPFieldsUsed = 140
            rtbXapWeather = Replace(hs.GetIniSetting("Homeseer Devices", "XapWeather", "", "dalraTo.ini"), Chr(34), "") = "1"
            iSetupXAPFieldsUsed = 150
            rtiX10InterfaceOption = Val(hs.GetIniSetting("RAIN8SETUP", "X10InterfaceOption", "0", "dalraTo.ini"))
            iSetupXAPFieldsUsed = 160
            rtiRFInterfaceOption = Val(hs.GetIniSetting("RAIN8SETUP", "RFInterfaceOption", "0", "dalraTo.ini"))
            iSetupXAPFieldsUsed = 170
            gRain8UPBDriver = Val(hs.GetIniSetting("RAIN8SETUP", "Rain8UPBDriver", "0", "dalraTo.ini"))
            iSetupXAPFieldsUsed = 180
            gXapMode = False
            iSetupXAPFieldsUsed = 190
            ' Each master's driver setting is read under the key that Rain8Key builds for that
            ' master index; drivers 1 and 2 switch xAP mode on.
            For iMaster = 0 To rtiRain8NetMasterUbound
                iSetupXAPFieldsUsed = 200
                gRain8Driver(iMaster) = Val(hs.GetIniSetting("RAIN8SETUP", Rain8Key("Rain8Driver", iMaster), "0", "dalraTo.ini"))
                iSetupXAPFieldsUsed = 210
                If gRain8Driver(iMaster) = 1 Or gRain8Driver(iMaster) = 2 Then
                    iSetupXAPFieldsUsed = 220
                    gXapMode = True
                    ' As in InitXap, driver 1 (xAP BSC) needs BSC on for the module's replies.
                    If gRain8Driver(iMaster) = 1 Then rtbXapBSC = True
                    iSetupXAPFieldsUsed = 230
                End If
                iSetupXAPFieldsUsed = 240
            Next
            iSetupXAPFieldsUsed = 250
            ' UPB driver value 1 also forces BSC on; the combined test below then switches xAP
            ' mode on for any feature that needs xAP.
            If gRain8UPBDriver = 1 Then rtbXapBSC = True
            gXapMode = gXapMode Or rtbXapBSC Or rtbXapWritelog Or gXapVoice Or rtbXapWeather Or rtiBackupMode <> rtiNO_BACKUP _
                Or rtiRFInterfaceOption = 1 Or rtiX10InterfaceOption = rtiX10_INTERFACE_XAP Or gRain8UPBDriver = 1 Or gRain8UPBDriver = 2
            iSetupXAPFieldsUsed = 260
            ' Skipped once xAP is ready or an earlier start succeeded.
            If Not gXAPReady And Not gXapAttempted Then
                iSetupXAPFieldsUsed = 270
                gXapAttempted = xAPStartup()
                iSetupXAPFieldsUsed = 560
            End If
        Catch exn As Exception
            iSetupXAPFieldsUsed = 580
            ' Without oHS the error is passed to TraceMessage instead of the log writer.
            If oHS Is Nothing Then
                iSetupXAPFieldsUsed = 590
                Dim message As String = "SetupXAP " & CStr(Erl()) & " " & exn.Message
                Dim lerror As Boolean = False
                Dim bError As Boolean = False
                TraceMessage(message, lerror, bError)
                iSetupXAPFieldsUsed = 600
            Else
                iSetupXAPFieldsUsed = 610
                hsWritelogEx("dalraTo", "SetupXAP", exn.Message)
                iSetupXAPFieldsUsed = 620
            End If
        End Try

    End Sub
    ''' <summary>
    ''' Creates and initialises the xAP object only when gXapMode is set and no instance exists; in
    ''' every other case it returns False without doing anything. On success gXAPReady is set and
    ''' the heartbeat started; on failure a message is logged or traced and the instance is
    ''' released. The result is true only when Init returned a positive port.
    ''' </summary>
    Public Function xAPStartup() As Boolean

        Dim iError As Integer = 0        ' @advanced_tutorial
        Dim oXapDevice As xAP3
        Dim asSoftwares() As String
        Dim iMsgType As Boolean
        Dim xAPStartupFieldsUsed As Integer

        Try
            xAPStartupFieldsUsed = 280
            If gXapMode And oxAP Is Nothing Then     ' only create an instance of the BRANELORXapControl3 object if not already instantiated
                xAPStartupFieldsUsed = 290
                ' oxAP is released again when Init fails below, so a later call retries Init.
                oxAP = New xAP3
                ' Timers are set up, and the source, UID, broadcast and interface addresses are
                ' assigned, before Init is called.
                oxAP.SetupTimers()
                iError = 0
                xAPStartupFieldsUsed = 300
                oXapDevice = oxAP     ' @advanced_tutorial
                xAPStartupFieldsUsed = 320
                oXapDevice.XapSource = "branelor.dalraTo." & rtsThisComputer

                xAPStartupFieldsUsed = 90
                Dim sDefaultPrimaryPath As String
                sDefaultPrimaryPath = SetPrimaryPath()
                xAPStartupFieldsUsed = 330
                oXapDevice.XapUID = gXapUID
                xAPStartupFieldsUsed = 340
                oXapDevice.BroadcastAddress = gBroadcastAddress
                xAPStartupFieldsUsed = 350
                oXapDevice.InterfaceAddress = gInterfaceAddress
                xAPStartupFieldsUsed = 360
                iError = oXapDevice.Init()
                xAPStartupFieldsUsed = 370
                If iError > 0 Then ' Returns the port it bound to
                    xAPStartupFieldsUsed = 380
                    gXAPReady = True
                    oxAP.StartHeartbeat()
                    xAPStartupFieldsUsed = 410
                    gXAPStartupMessage = "Using xAP port " & Str(iError) & " for Source " & oXapDevice.XapSource & _
                        ", Interface=" & gInterfaceAddress & ", Broadcast=" & gBroadcastAddress
                    xAPStartupFieldsUsed = 420
                Else
                    xAPStartupFieldsUsed = 430
                    If oHS Is Nothing Then
                        xAPStartupFieldsUsed = 440
                        Dim message As String = "Load XAP xAP Init Error " & Str(iError)
                        Dim lError As Boolean = True
                        Dim bError As Boolean = False
                        TraceMessage(message, lError, bError)
                        xAPStartupFieldsUsed = 450
                    Else
                        xAPStartupFieldsUsed = 460
                        If iError = -1 Then ' no available UDP port
                            xAPStartupFieldsUsed = 470
                            oHS.WriteLog("dalraTo", "Load XAP Unable to Locate an available UDP port in range 32768 to 32968 for xAP operations")
                            xAPStartupFieldsUsed = 480
                        Else
                            xAPStartupFieldsUsed = 490
                            oHS.WriteLog("dalraTo", "Load XAP xAP Init Error " & Str(iError))
                            xAPStartupFieldsUsed = 500
                        End If
                        xAPStartupFieldsUsed = 510
                    End If
                    xAPStartupFieldsUsed = 520
                    ' A failure keeps an error message and drops the instance, so the next call
                    ' with gXapMode set creates a new one.
                    gXAPStartupMessage = "xAP Init Error " & Str(iError) & " occurred"
                    oxAP = Nothing
                    xAPStartupFieldsUsed = 530
                End If
                xAPStartupFieldsUsed = 540
                oXapDevice = Nothing
                xAPStartupFieldsUsed = 550
            End If
            ' When no start was attempted iError is still 0, so the result is False even if an
            ' instance already exists.
            Return iError > 0
        Catch exn As Exception
            xAPStartupFieldsUsed = 580
            If oHS Is Nothing Then
                xAPStartupFieldsUsed = 590
                Dim message As String = "xAPStartup " & CStr(Erl()) & " " & exn.Message
                Dim bError As Boolean = False
                Dim lError As Boolean = False
                TraceMessage(message, bError, lError)
                Return iError > 0
            Else
                xAPStartupFieldsUsed = 610
                hsWritelogEx("dalraTo", "xAPStartup", exn.Message)
                Return iError > 0
            End If
        End Try
    End Function

    ''' <summary>
    ''' Sends a Homeseer.Role notification on every fifth call while gXapMode is on: the counter
    ''' runs 1, 2, 3, 4, 0, 1 and so on, and only 1 sends, so calls 1, 6, 11 and so on send. The
    ''' role is Standby when this instance is not master and backup mode is standby, and Active
    ''' otherwise.
    ''' </summary>
    Public Sub NotifyBackup()
        Dim message As String
        Dim PackedString() As String

        Dim iBackupFieldsUsed As Integer

        Try
            iBackupFieldsUsed = 20
            If gXapMode Then
                iBackupFieldsUsed = 30
                iBackupNotifyCount = (iBackupNotifyCount + 1) Mod 5
                iBackupFieldsUsed = 40
                If iBackupNotifyCount = 1 Then
                    iBackupFieldsUsed = 50
                    If gMaster = False And rtiBackupMode = rtiSTANDBY_BACKUP Then
                        iBackupFieldsUsed = 60
                        message = "Irrigation Standby"
                        iBackupFieldsUsed = 70
                    Else
                        iBackupFieldsUsed = 80
                        message = "Irrigation Active"
                        iBackupFieldsUsed = 90
                    End If
                    iBackupFieldsUsed = 100
                    ' gTestMonitor 0 allows every scheduled send; any other value below 2 allows
                    ' one send and is then set to 2, after which sending stops until it is set
                    ' below 2 again.
                    If gTestMonitor < 2 Then
                        iBackupFieldsUsed = 110
                        If gTestMonitor <> 0 Then
                            iBackupFieldsUsed = 120
                            gTestMonitor = 2
                            iBackupFieldsUsed = 130
                        End If
                        iBackupFieldsUsed = 140
                        ' The body is packed as name Chr(1) value pairs separated by Chr(0), for
                        ' Role, Path, Exe, Server, Port and Form.
                        SendXapBuffered("", "Homeseer.Role", "Role.Notification", "Role" & Chr(1) & message & Chr(0) & "Path" & Chr(1) & _
                            gDataPath & Chr(0) & "Exe" & Chr(1) & "dalraTo.exe" & Chr(0) & "Server" & Chr(1) & rtsThisComputer & _
                            Chr(0) & "Port" & Chr(1) & gServerPort & Chr(0) & "Form" & Chr(1) & "EchoWindow", "", "")
                        iBackupFieldsUsed = 150
                    End If
                    iBackupFieldsUsed = 160
                End If
                iBackupFieldsUsed = 170
            End If
        Catch exn As Exception
            iBackupFieldsUsed = 190
            hsWritelogEx("dalraTo", "NotifyBackup", exn.Message)

        End Try
    End Sub
    ''' <summary>
    ''' Applies a device value along one of three paths: stand-alone sets the value and saves the
    ''' device with SaveDeviceToDB, HS3 only sets the value, and the remaining case passes the
    ''' change to callback.ValueChangeEvent. Stand-alone is tested first, so it wins when HS3 is
    ''' also true.
    ''' </summary>
    Public Sub ValueChangeEvent(ByVal sDC As String, ByVal iValue As Integer)
        If rtbParentIsStandAlone Then
            hs.SetDeviceValue(sDC, iValue)
            SaveDeviceToDB(sDC)
        ElseIf HS3 Then
            hs.SetDeviceValue(sDC, iValue)
        Else
            callback.ValueChangeEvent(sDC, iValue)
        End If
    End Sub
    ''' <summary>
    ''' Builds a local string of each zone device's on state for zones 0 to rtiZoneUbound, each
    ''' entry preceded by a comma.
    ''' </summary>
    Private Sub kon()
        Dim r As String
        Dim kZone As Int16
        r = ""
        For kZone = 0 To rtiZoneUbound
            r = r & "," & hs.isOn(rtsZoneDeviceCode(kZone))

        Next
    End Sub


    ''' <summary>
    ''' Opens a new timestamped debug file when rtbDebugLog is on, and closes the current writer
    ''' when it is off. An open writer is flushed and closed first, with errors from closing
    ''' ignored, so switching on again always starts a new file. If the file cannot be created,
    ''' Debugtso is left as Nothing and the failure is logged.
    ''' </summary>
    Public Sub OpenDebugLogFile()
        Dim sFile As String
        Dim iDebugFieldsUsed As Integer
        Dim exn As Exception

        Try
            iDebugFieldsUsed = 20
            iDebugFieldsUsed = 30
            If rtbDebugLog Then
                iDebugFieldsUsed = 40
                ' The name ends with CStr(Now), with slashes, colons and spaces turned into
                ' underscores and commas removed so no path or drive separators remain; its exact
                ' form follows the current culture's date format.
                sFile = gDataPath & Slash & "HTML" & Slash & "dalraTo" & Slash & "Data" & Slash & "dalraTo_GeneralDebug" & _
                    Replace(Replace(Replace(Replace(CStr(Now), "/", "_"), ":", "_"), ",", ""), " ", "_") & ".txt"   ' @MultiUser
                Try
                    If Not Debugtso Is Nothing Then
                        Debugtso.Flush()
                        Debugtso.Close()
                        Debugtso.Dispose()
                        Debugtso = Nothing
                    End If
                Catch
                End Try
                iDebugFieldsUsed = 50
                Try
                    iDebugFieldsUsed = 70
                    ' TextWriter.Synchronized wraps the writer so that calls from several threads
                    ' are serialised.
                    Debugtso = System.IO.TextWriter.Synchronized(System.IO.File.CreateText(sFile))
                Catch exn
                    hsWritelog("dalraTo", "Unable to open debug ouput file")
                    Debugtso = Nothing
                End Try
            Else
                ' Turning debug logging off flushes and releases the writer so that no file stays
                ' open.
                If Not Debugtso Is Nothing Then
                    Debugtso.Flush()
                    Debugtso.Close()
                    Debugtso.Dispose()
                    Debugtso = Nothing
                End If
                iDebugFieldsUsed = 90
            End If

        Catch exn
            iDebugFieldsUsed = 110
            hsWritelogEx("dalraTo", "OpenDebugLogFile", exn.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Returns an empty string when the device code is not found. Otherwise it returns location and
    ''' name joined by a space, with a leading space when the location is empty. When the name is
    ''' empty it uses the location, or "Undefined" when that is also empty, followed by the
    ''' character code of the first character and the rest of the code; for example, unnamed device
    ''' "A5" with no location gives "Undefined 655".
    ''' </summary>
    Public Function GetDeviceName(ByVal sDeviceCode As String) As String
        Dim Device As Object
        Dim sName As String = ""
        Dim sCodeName As String = ""
        Dim sDevice As Integer
        Dim ToReturn As String
        Dim iDeviceFieldsUsed As Integer

        Try
            iDeviceFieldsUsed = 20
            sDevice = hs.DeviceExists(sDeviceCode)
            iDeviceFieldsUsed = 30
            ToReturn = ""

            iDeviceFieldsUsed = 40
            If sDevice > -1 Then
                iDeviceFieldsUsed = 50
                Device = hs.GetDevice(sDevice)
                ' HS3 reads name and location through oHS; otherwise the late-bound device
                ' object's properties are read directly.
                If HS3 Then
                    sName = oHS.Device_Name(Device)
                    sCodeName = oHS.Device_Location(Device)

                Else
                    sName = Device.name
                    sCodeName = Device.Location
                End If

                iDeviceFieldsUsed = 60
                If sName = "" Then
                    iDeviceFieldsUsed = 70
                    If sCodeName = "" Then
                        iDeviceFieldsUsed = 80
                        ToReturn = "Undefined " & Asc(sDeviceCode.Substring(0, 1)) & sDeviceCode.Substring(1)
                        iDeviceFieldsUsed = 90
                    Else
                        iDeviceFieldsUsed = 100
                        ToReturn = sCodeName & " " & Asc(sDeviceCode.Substring(0, 1)) & sDeviceCode.Substring(1)
                        iDeviceFieldsUsed = 110
                    End If
                    iDeviceFieldsUsed = 120
                Else
                    iDeviceFieldsUsed = 130
                    ToReturn = sCodeName & " " & sName
                    iDeviceFieldsUsed = 140
                End If
                iDeviceFieldsUsed = 150
                Device = Nothing
                iDeviceFieldsUsed = 160
            End If
            iDeviceFieldsUsed = 170
            Return ToReturn

        Catch exn As Exception
            iDeviceFieldsUsed = 190
            hsWritelogEx("dalraTo", "GetDeviceName", exn.Message)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Refreshes every internal sensor whose ChangeDC is true: it redraws the display text with a
    ''' gray (HS) suffix and passes the sensor's field and scaled value to UpdateSensorReading. Wind
    ''' is then saved from its HomeSeer device text, solar is derived from UV and temperature when
    ''' it has no source of its own, and the meter and switch collections are refreshed through
    ''' UpdateHSSensorCollection.
    ''' </summary>
    Public Sub UpdateInternalSensors()
        Dim sMsg As String = ""
        Dim AWS As String = ""
        Dim PreviousUVReading As Boolean = False
        Dim bChanged As Boolean = False
        Dim sTitle As String
        Dim iSensorIndex As Integer
        Dim exn As Exception

        Try
            For Each kvpInternalSensors As KeyValuePair(Of String, Sensor) In InternalSensorCollection
                Dim oSensor As Sensor = kvpInternalSensors.Value
                iSensorIndex = 30
                iSensorIndex = 40
                With oSensor
                    If rtbDebugLog Then hsWritelog("dalraTo Debug", "UpdateInternalSensors Was=" & .Current & _
                        ", Source=" & CStr(.Source) & _
                        ", DC=" & .SourceDC & _
                        ", Type=" & .FunctionType.ToString() & _
                        ", Index=" & .index.ToString() & _
                        ", Scaled=" & .CurrentScaled & _
                        ", Field=" & .Field)
                    iSensorIndex = 180
                    If .ChangeDC Then
                        iSensorIndex = 190
                        sTitle = "<small><font color='gray'>(HS)</font></small>"
                        iSensorIndex = 200
                        ' Sensor indexes 69 and 70 join the suffix with an underscore; every other
                        ' index uses a space.
                        If .index = 69 Or .index = 70 Then
                            iSensorIndex = 210
                            sTitle = "_" & sTitle
                            iSensorIndex = 220
                        Else
                            iSensorIndex = 230
                            sTitle = " " & sTitle
                            iSensorIndex = 240
                        End If
                        iSensorIndex = 250
                        Dim bEnable As Boolean = False
                        iSensorIndex = 260
                        ' Only Current-type sensors can pass a true enable flag, which is true for
                        ' any non-zero numeric reading; all other types pass false.
                        If .FunctionType = SensorFunction.Current Then
                            iSensorIndex = 270
                            bEnable = Val(.Current) <> 0
                            iSensorIndex = 280
                        End If
                        iSensorIndex = 290
                        FormatHTML(.index, .Current & sTitle, bEnable)
                        iSensorIndex = 300
                        UpdateSensorReading(.Field, .CurrentScaled)
                        iSensorIndex = 320
                    End If
                    iSensorIndex = 330
                End With
                iSensorIndex = 340
            Next
            iSensorIndex = 350
            If rtoWindSensor.Source = SensorSource.HomeSeerDevice Then
                iSensorIndex = 360
                ' The device text is stripped of HTML and converted to a number before SaveWind
                ' stores it.
                SaveWind(MakeNumber(StripHTML(hs.DeviceString(rtoWindSensor.SourceDC))))
                iSensorIndex = 370
            End If
            iSensorIndex = 380
            With rtoSolarSensor
                iSensorIndex = 390
                ' Solar is computed when its source is CumulusUVTemperature or no source device is
                ' set, from SunForUV of the UV reading combined with the temperature reading. The
                ' display is redrawn every time, but the reading is passed on only when .Change
                ' reports a change.
                If .Source = SensorSource.CumulusUVTemperature Or .SourceDC = "" Then
                    iSensorIndex = 400
                    AWS = rtoTemperatureSensor.Current

                    iSensorIndex = 410
                    sMsg = SunForUV(rtoUVSensor.Current) + ValNum(AWS)
                    iSensorIndex = 420
                    FormatHTML(.index, sMsg & "_<small><font color='gray'>(from UV)</font></small>", False)
                    iSensorIndex = 430
                    If .Change(sMsg) Then
                        bChanged = True
                        iSensorIndex = 440
                        UpdateSensorReading(.Field, .CurrentScaled)
                        iSensorIndex = 450
                    End If
                    iSensorIndex = 460
                End If
                iSensorIndex = 411
                If rtbDebugLog Then
                    iSensorIndex = 421
                    hsWritelog("dalraTo Debug", "Solar UV=" & rtoUVSensor.Current & _
                        ", Source=" & CStr(.Source) & _
                        ", DC=" & .SourceDC & _
                        ", Temp=" & AWS & _
                        ", Max=" & sMsg & _
                        ", Scaled=" & .CurrentScaled & _
                        ", Change=" & CStr(bChanged) & _
                        ", Field=" & .Field)
                    iSensorIndex = 431
                End If

                iSensorIndex = 470
            End With
            ' Meter sensors are refreshed before switch sensors.
            UpdateHSSensorCollection(HSMeterCollection)
            UpdateHSSensorCollection(HSSwitchCollection)
        Catch exn
            iSensorIndex = 490
            hsWritelogEx("dalraTo", "UpdateInternalSensors", exn.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Applies the same per-sensor refresh as the internal loop to every sensor in every list of
    ''' the dictionary. The inner Try skips a failing sensor without stopping the rest. Here the
    ''' (HS) suffix follows the reading directly and ends with a space, and indexes 69 and 70 get no
    ''' special treatment.
    ''' </summary>
    Private Sub UpdateHSSensorCollection(ByVal oDictionary As Dictionary(Of String, List(Of Sensor)))
        Dim bChanged As Boolean
        Dim sTitle As String
        Dim iSensorIndex As Integer
        Dim exn As Exception

        Try
            For Each KvpHSSensors As KeyValuePair(Of String, List(Of Sensor)) In oDictionary
                iSensorIndex = 241
                For Each osensor As Sensor In KvpHSSensors.Value
                    Try
                        With osensor
                            iSensorIndex = 181
                            If .ChangeDC Then
                                iSensorIndex = 191
                                sTitle = "<small><font color='gray'>(HS)</font></small> "
                                iSensorIndex = 251
                                bChanged = False
                                iSensorIndex = 261
                                If .FunctionType = SensorFunction.Current Then
                                    iSensorIndex = 271
                                    bChanged = Val(.Current) <> 0      ' @METRIC_UNITS
                                    iSensorIndex = 281
                                End If
                                iSensorIndex = 291
                                FormatHTML(.index, .Current & sTitle, bChanged)
                                iSensorIndex = 301
                                UpdateSensorReading(.Field, .CurrentScaled)
                            End If
                        End With
                    Catch exn
                    End Try
                    iSensorIndex = 411
                Next
            Next
        Catch exn
            iSensorIndex = 490
            hsWritelogEx("dalraTo", "UpdateHSSensorCollection", exn.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Sends stop commands to every area pump and fertiliser device, to the valve-protect device
    ''' and to every zone valve, then repeats the whole sequence a second time. Pumps with normal
    ''' logic get "off" and the others get "on", and the logic flag is passed to SendPumpCommand as
    ''' well. Each zone is also either queued as a manual-recovery off action when there is no
    ''' valve-protect device, or logged as an emergency-shutdown valve action.
    ''' </summary>
    Public Sub EmergencyShutdown()
        Dim iKiller As Int16
        Dim iArea As Int16
        Dim iZone As Int16
        Dim iKillerFieldsUsed As Integer

        Try
            iKillerFieldsUsed = 410
            If rtbDebugLog Then
                iKillerFieldsUsed = 420
                hsWritelog("dalraTo Debug", "Emergency Shutdown")
                iKillerFieldsUsed = 430
            End If
            iKillerFieldsUsed = 20
            For iKiller = 1 To 2
                iKillerFieldsUsed = 30
                For iArea = 0 To 7
                    iKillerFieldsUsed = 40
                    If rtsAreaPumpDeviceCode(iArea) <> "" Then
                        iKillerFieldsUsed = 50
                        If rtbAreaPumpNormalLogic(iArea) Then
                            iKillerFieldsUsed = 60
                            oRealTimeClass.SendPumpCommand(rtsAreaPumpDeviceCode(iArea), "off", rtbAreaPumpNormalLogic(iArea), Now, False)
                            iKillerFieldsUsed = 70
                        Else
                            iKillerFieldsUsed = 80
                            oRealTimeClass.SendPumpCommand(rtsAreaPumpDeviceCode(iArea), "on", rtbAreaPumpNormalLogic(iArea), Now, False)
                            iKillerFieldsUsed = 90
                        End If
                        iKillerFieldsUsed = 100
                    End If
                    iKillerFieldsUsed = 110
                    If rtsAreaFertDeviceCode(iArea) <> "" Then
                        iKillerFieldsUsed = 120
                        ' Fertiliser devices get "OFF" together with their area index.
                        oRealTimeClass.SendFertCommand(rtsAreaFertDeviceCode(iArea), "OFF", iArea)
                        iKillerFieldsUsed = 130
                    End If
                    iKillerFieldsUsed = 140
                Next
                iKillerFieldsUsed = 150
                If rtsValveProtectDevice <> "" Then
                    iKillerFieldsUsed = 160
                    ' The valve-protect device is switched off only if it is currently on, and is
                    ' then saved with SaveDeviceToDB.
                    If hs.isOn(rtsValveProtectDevice) Then
                        iKillerFieldsUsed = 170
                        hs.ExecX10NoLog(rtsValveProtectDevice, "off", 0)
                        iKillerFieldsUsed = 180
                        SaveDeviceToDB(rtsValveProtectDevice)
                        iKillerFieldsUsed = 190
                    End If
                    iKillerFieldsUsed = 200
                End If
                iKillerFieldsUsed = 210
                For iZone = 0 To rtiZoneUbound
                    iKillerFieldsUsed = 220
                    ' Every zone from 0 to rtiZoneUbound is sent off, whether or not it is
                    ' currently on.
                    oRealTimeClass.SendValveCommand(iZone, "off", False, 0)
                    iKillerFieldsUsed = 230
                    If rtsValveProtectDevice = "" Then
                        iKillerFieldsUsed = 240
                        oRealTimeClass.AddAction(rtsZoneDeviceCode(iZone), "off", 0, Recovery.Manual)
                        iKillerFieldsUsed = 250
                    Else
                        iKillerFieldsUsed = 260
                        LogValveAction(rtsZoneDeviceCode(iZone), "off", ValveRemark.EmergencyShutdown)
                        iKillerFieldsUsed = 270
                    End If
                    iKillerFieldsUsed = 280
                Next
                iKillerFieldsUsed = 290
            Next
        Catch exn As Exception
            iKillerFieldsUsed = 310
            hsWritelogEx("dalraTo", "Emergency Shutdown", exn.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Polls fallback weather sources when the normal feeds are stale, and does nothing for Lawn or
    ''' while rtbWeatherASPActive is set. Each source has a staleness limit in minutes plus a second
    ''' test on the time of its last backup fetch. The local station readers GetCSVWeather and
    ''' GetWeatherHawk run on every call that passes the first check.
    ''' </summary>
    Public Sub BackupWeather()
        Dim i As Int16
        Dim sx As String
        Dim message As String
        Dim bError As Boolean
        Dim bAlert As Boolean

        If rtiVersion = ProgramType.Lawn Or rtbWeatherASPActive Then Exit Sub
        If rtbDebugLog Then hsWritelog("dalraTo Debug", "BackupWeather AWS Time=" & CStr(gAWSTime) & _
            ", InternalAWS(0)=" & rtdLastInternalAWSDate(0) & _
            ", InternalAWS(3)=" & rtdLastInternalAWSDate(3) & _
            ", LastAWSDate=" & rtdLastAWSDate & _
            ",  rtdLastNWSDate=" & rtdLastNWSDate & _
            ", rtdLastWeatherXMLBackupDate=" & rtdLastWeatherXMLBackupDate)
        ' Internal AWS channels 0 and 3 (Step 3 visits only those two) are refreshed when the main
        ' AWS data is over 30 minutes old and that channel's own data is at least gAWSTime minutes
        ' old. Source "0" or "3" uses GetAWS, "1" uses GetWU, and any other value fetches nothing.
        If DateDiff(DateInterval.Minute, rtdLastAWSDate, Now) > 30 Then
            For i = 0 To 3 Step 3
                If DateDiff(DateInterval.Minute, rtdLastInternalAWSDate(i), Now) >= gAWSTime Then
                    If rtsCurrentWeatherSource = "0" Or rtsCurrentWeatherSource = "3" Then
                        GetAWS(i)
                    ElseIf rtsCurrentWeatherSource = "1" Then
                        GetWU(i)
                    End If

                End If
            Next
        End If
        ' Forecast fallback needs the last NWS date to be over 120 minutes old; sources "2" and
        ' "1" then also need more than 30 minutes since the last XML backup, and source "0" more
        ' than 10 minutes since the last NWS backup. Example: NWS data 3 hours old with the last
        ' XML backup 20 minutes ago means source "2" fetches nothing on this call.
        If rtsWeatherSource = "2" Then
            If DateDiff(DateInterval.Minute, rtdLastNWSDate, Now) > 120 Then
                If DateDiff(DateInterval.Minute, rtdLastWeatherXMLBackupDate, Now) > 30 Then
                    GetWeatherACCUWEATHER()
                End If
            End If
        ElseIf rtsWeatherSource = "1" Then
            If DateDiff(DateInterval.Minute, rtdLastNWSDate, Now) > 120 Then
                If DateDiff(DateInterval.Minute, rtdLastWeatherXMLBackupDate, Now) > 30 Then
                    GetWeatherWUFORECAST()
                End If
            End If
        ElseIf rtsWeatherSource = "0" Then
            If DateDiff(DateInterval.Minute, rtdLastNWSDate, Now) > 120 Then
                If DateDiff(DateInterval.Minute, rtdLastNWSBackupDate, Now) > 10 Then
                    GetNWS()
                End If
            End If
        End If
        ' EPA UV is fetched only when enabled, when its data is over 120 minutes old and when the
        ' last EPA backup fetch is over 60 minutes old.
        If rtbEPAUV Then
            If DateDiff(DateInterval.Minute, rtdLastEPADate, Now) > 120 Then
                If DateDiff(DateInterval.Minute, rtdLastEPABackupDate, Now) > 60 Then
                    'Get EPA Reading
                    GetEPA()
                End If
            End If
        End If

        sx = rtsHouseCode & CStr(87)
        ' When the forecast (device 87) or the weather (device 88) has not arrived within its
        ' timeout and the matching device is on, its display is redrawn from the device text
        ' without HTML and a trace message is raised.
        If DateDiff(DateInterval.Minute, gLastForecast, Now) > gForecastTimeout Then
            If hs.isOn(sx) Then
                FormatHTML(87, StripHTML(hs.DeviceString(sx)), False)
                message = "Internet Forecast has not been received for " & CStr(gForecastTimeout) & " minutes"
                TraceMessage(message, True, False)
            End If
        End If

        sx = rtsHouseCode & CStr(88)
        If DateDiff(DateInterval.Minute, gLastWeather, Now) > gWeatherTimeout Then
            If hs.isOn(sx) Then
                FormatHTML(88, StripHTML(hs.DeviceString(sx)), False)
                message = "Internet Weather has not been received for " & CStr(gWeatherTimeout) & " minutes"
                TraceMessage(message, True, False)
            End If
        End If

        'Read Local Weather Station
        GetCSVWeather()
        GetWeatherHawk()

    End Sub
    ''' <summary>
    ''' Sets rtbAreaIsUsed for areas 0 to 7: an area counts as used when at least one zone in
    ''' rtiZoneArea is assigned to it. Lawn versions consider only area 0 and leave areas 1 to 7
    ''' false. The result depends on rtiZoneArea and rtiZoneUbound as last set by ReadZoneInfo.
    ''' </summary>
    Public Sub AreaIsUsed()

        Dim iArea As Int16
        Dim kZone As Int16

        For iArea = 0 To 7
            rtbAreaIsUsed(iArea) = False

            If rtiVersion = ProgramType.Lawn And iArea > 0 Then
            Else
                For kZone = 0 To rtiZoneUbound
                    If rtiZoneArea(kZone) = iArea Then
                        rtbAreaIsUsed(iArea) = True
                        Exit For
                    End If
                Next
            End If
        Next
    End Sub
    ''' <summary>
    ''' Maps one character to its hexadecimal value: numeric text through CInt, A to F in either
    ''' case to 10 to 15, and empty or any other text to 0.
    ''' </summary>
    Private Function FromHexDigit(ByVal sText As String) As Integer

        Dim ToReturn As String
        If IsNumeric(sText) Then

            FromHexDigit = CInt(sText)

        ElseIf sText = "" Then
            FromHexDigit = 0
        Else
            ToReturn = sText.ToUpper
            If ToReturn = "A" Then
                FromHexDigit = 10
            ElseIf ToReturn = "B" Then
                FromHexDigit = 11
            ElseIf ToReturn = "C" Then
                FromHexDigit = 12
            ElseIf ToReturn = "D" Then
                FromHexDigit = 13
            ElseIf ToReturn = "E" Then
                FromHexDigit = 14
            ElseIf ToReturn = "F" Then
                FromHexDigit = 15
            Else
                FromHexDigit = 0
            End If
        End If

    End Function
    ''' <summary>
    ''' Combines only the first and last characters as the high and low digits; for example, "1F"
    ''' gives 1 * 16 + 15 = 31. A one-character input uses the same character for both digits, so
    ''' "A" gives 170, and empty text gives 0.
    ''' </summary>
    Public Function FromHex(ByVal sText As String) As Integer
        If sText = "" Then
            FromHex = 0
        Else
            FromHex = FromHexDigit(sText.Substring(0, 1)) * 16 + FromHexDigit(sText.Substring(sText.Length - 1))
        End If
    End Function
    ''' <summary>
    ''' Clamps rtiVersion to the licensed version first, then maps version 3 to Lawn, and sets
    ''' rtiAreaUbound to 0 for Lawn or 7 otherwise. Because the clamp comes first, a licensed
    ''' version below 3 reduces a requested 3 before the mapping is checked.
    ''' </summary>
    Public Sub SetupVersion()
        If rtiVersion > gLicensedVersion Then rtiVersion = gLicensedVersion
        If rtiVersion = 3 Then
            rtiVersion = ProgramType.Lawn
        End If
        If rtiVersion = ProgramType.Lawn Then rtiAreaUbound = 0 Else rtiAreaUbound = 7
    End Sub
    ''' <summary>
    ''' Returns the name of the restriction that applies to a zone, or "" when none applies or the
    ''' zone has no area. A global restriction takes priority over the zone's area restriction. Each
    ''' value is a 1-based status device number, so the name is read at number - 1 with "Inhibit "
    ''' removed; for example, rtiTemporaryRestriction = 5 reads rtsStatusDevices(4), turning
    ''' "Inhibit X" into "X".
    ''' </summary>
    Public Function TemporaryRestriction(ByVal iZone As Int16) As String
        Dim iArea As Int16
        Dim tiFieldsUsed As Integer
        Dim exn As Exception

        Try

            tiFieldsUsed = 30
            ' A zone index outside 0 to rtiZoneUbound throws here, and the catch then logs the
            ' error and returns "".
            iArea = rtiZoneArea(iZone)
            tiFieldsUsed = 40
            If iArea >= 0 Then
                tiFieldsUsed = 50
                If rtiTemporaryRestriction > -1 Then
                    tiFieldsUsed = 60
                    Return Replace(rtsStatusDevices(rtiTemporaryRestriction - 1), "Inhibit ", "")
                ElseIf rtiAreaTemporaryRestriction(iArea) > -1 Then
                    tiFieldsUsed = 80
                    Return Replace(rtsStatusDevices(rtiAreaTemporaryRestriction(iArea) - 1), "Inhibit ", "")
                Else
                    Return ""
                End If
            Else
                Return ""
            End If
        Catch exn
            tiFieldsUsed = 120
            hsWritelogEx("dalraTo", "TemporaryRestriction " & CStr(rtiAreaTemporaryRestriction(iArea)), exn.Message)
            Return ""
        End Try

    End Function

End Module
