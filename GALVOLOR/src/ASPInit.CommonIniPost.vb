' Reloads the irrigation runtime state after the settings file has been read. It rebuilds per-area
' and site-wide watering inhibit windows from dalraTo.ini, derives each zone's round-robin delay
' from its area's cycle settings, and restores every zone's daily counters from the tblState row
' keyed by its device code, using whichever of SQLite, SQL Server, MySQL or OleDb is configured.
' It then rebuilds the dictionary of device codes treated as controls, the station lists, the
' per-zone water and fertigation sum queries and the backup monitor process, and finally refreshes
' zone, area and pump displays. All inputs and results live in module-level rt* arrays and
' globals, and rtbHWInitialized separates first startup (moisture and minutes reset, watered flags
' snapshotted) from later reloads. Any exception ends the whole routine and is logged with the
' last area and zone indices reached.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports Mono.Data.Sqlite
Imports MySql.Data.MySqlClient
Imports System.Threading
Imports System.Net.Mail


Partial Module ASPInit
    ''' <summary>
    ''' Takes no arguments and returns nothing. Its inputs come from the INI files, the state table
    ''' and HomeSeer device status, and its results are written into shared module state rather than
    ''' returned. Order inside matters: moisture defaults are set before GetLastMoistureAndMinutes,
    ''' and the watered-today snapshot is taken during the load and reapplied after
    ''' AdvanceToNextTimeSlot.
    ''' </summary>
    Public Sub CommonIniPost()
        Dim DeviceCode As String
        Dim i As Date
        Dim iArea As Short
        Dim iRoundRobin As Short
        Dim iDay As Short
        Dim y As Integer
        Dim iStart As Short
        Dim iCount As Short
        ' Indexed by area 0 to 7. After the first zone pass, each entry holds the highest-numbered
        ' zone assigned to that area, because later zones overwrite earlier ones; an area with no
        ' zones keeps 0.
        Dim iAreaZones(7) As Short
        Dim iZone As Short
        Dim iAreaZoneOnly As Short
        Dim sSQL As String
        ' Device codes of zones that were disabled but not watered today, and so were switched to
        ' OFF while reading tblState. They are saved back only after every zone row has been read.
        Dim vSyringDone As New List(Of String)
        Try
            Dim bAreaSkipAlert As Boolean
            Dim sValue As String
            Dim sSyring As String
            Dim Report0 As String
            Dim SqliteConnection As SqliteConnection
            Dim SqliteCommand As SqliteCommand
            Dim SqliteDataReader As Mono.Data.Sqlite.SqliteDataReader
            Dim SqlConnection As SqlConnection
            Dim SqlCommand As SqlCommand
            Dim SqlDataReader As SqlDataReader
            Dim MySqlConnection As MySqlConnection
            Dim MySqlCommand As MySqlCommand
            Dim MySqlDataReader As MySqlDataReader
            Dim OleDbConnection As System.Data.OleDb.OleDbConnection
            Dim OleDbCommand As System.Data.OleDb.OleDbCommand
            Dim OleDbDataReader As System.Data.OleDb.OleDbDataReader
            Dim oItem As KeyValuePair(Of String, Short)
            Dim fs As FastString
            Dim fsJ As FastString
            Dim iArea100 As Short
            Dim bAnyInhibit As Boolean
10:
            ' Starts false and becomes true if any area or the site has at least one restriction
            ' configured; it later decides whether the restriction property is hidden.
            bAnyInhibit = False
            ' Twelve day slots, 0 to 11, per area, each with its own start and end window and its
            ' own weekday flags.
            For iDay = 0 To 11
                For iArea = 0 To 7
                    ' The key suffix is the area digit followed by the day number: area 3 day 11
                    ' gives "311" and area 3 day 1 gives "31". Because the area is always a single
                    ' digit, no two area/day pairs share a suffix.
                    sValue = CStr(iArea) & CStr(iDay)
                    ' The bias is passed to SunriseOffset together with the configured start time.
                    ' A missing setting reads as "0", and Val turns any non-numeric text into 0.
                    iStart = CShort(Val(hs.GetIniSetting("AREA", "DontAreaTimeBias" & sValue, "0", "dalraTo.ini")))
                    ' The inhibit test below counts a window only when neither its start nor its
                    ' end is -1, so a start of -1 disables this day slot's window whatever the end
                    ' is.
                    rtiAreaDontWaterHoursStart(iArea, iDay) = SunriseOffset(hs.GetIniSetting("AREA", "DontWaterHoursStartArea" & sValue, "", "dalraTo.ini"), iStart)
                    iStart = CShort(Val(hs.GetIniSetting("AREA", "DontAreaTimeBiasEnd" & sValue, "0", "dalraTo.ini")))
                    ' Unlike the start, a missing end time defaults to the end bias text itself,
                    ' so SunriseOffset then receives the bias value as the time as well as the
                    ' offset.
                    rtiAreaDontWaterHoursEnd(iArea, iDay) = SunriseOffset(hs.GetIniSetting("AREA", "DontWaterHoursEndArea" & sValue, CStr(iStart), "dalraTo.ini"), iStart)
                    ' Seven flags per area and day slot, indexed 0 to 6; each key appends the flag
                    ' index, e.g. "DontWaterDaysArea_311_4".
                    For iArea100 = 0 To 7 - 1
                        ' A flag is true only when the setting's numeric value is exactly 1. The
                        ' default "1" makes every flag true when nothing is configured, while "0",
                        ' "2" or plain text yields false.
                        rtbAreaDontWaterDays(iArea, iDay, iArea100) = (Val(hs.GetIniSetting("AREA", "DontWaterDaysArea_" & sValue & "_" & CStr(iArea100), "1", "dalraTo.ini")) = 1)
                    Next iArea100
                    ' This is ORed onto the existing value, so a true value set before this pass
                    ' survives it. It is evaluated for every day slot, so a complete window on any
                    ' one of the twelve slots marks the area. The wind test needs both a speed and
                    ' a minutes setting; the hours test needs both window ends set.
                    rtbAreaAnyInhibit(iArea) = rtbAreaAnyInhibit(iArea) _
                                                Or (rtsAreaDontWindSpeed(iArea) <> "" And rtsAreaDontWindMinutes(iArea) <> "") _
                                                Or rtsAreaDontTemperature(iArea) <> "" _
                                                Or rtbAreaDontOddDays(iArea) _
                                                Or rtbAreaDontEvenDays(iArea) _
                                                Or rtbAreaStartNextTimeOption(iArea) _
                                                Or (rtiAreaDontWaterHoursStart(iArea, iDay) <> -1 And rtiAreaDontWaterHoursEnd(iArea, iDay) <> -1)
                    ' Folds each area into the site-wide flag. Because this runs inside the day
                    ' loop, an area counts as soon as any day slot qualifies.
                    bAnyInhibit = bAnyInhibit Or rtbAreaAnyInhibit(iArea)
                Next iArea
            Next iDay

            'need to know which zones are associated with each area and whether there are multiple cycles per day in any zone.
            'if area R-R = 1 then just copy trunk to zones
            'if area R-R > 1 then set interzone delay on any common zone based on the most future start.  Best to be scheduled in first cycle of day
            'if too late to be scheduled on this day, best to be scheduled on a different day.
            'start around the area to find the most future time.
            'if that zone itself has a smaller R-R, then adjust for less frequent zone cycles
            '1. if area inableRR is one less then iR-R then add interzone delay
            '2. if area inzone delay is >= inR-R then add inzone delay*(iR-R-1)
            '3. if neither, then use area inR-R*(iR-r-2)
20:
            ' Three site-wide windows from the DONTS section, with no bias applied. As with the
            ' area windows, one counts only when both its start and its end differ from -1.
            For iDay = 0 To 2
                rtiDontWaterHoursStart(iDay) = SunriseOffset(hs.GetIniSetting("DONTS", "DontWaterHoursStart" & CStr(iDay), "", "dalraTo.ini"), 0)
                rtiDontWaterHoursEnd(iDay) = SunriseOffset(hs.GetIniSetting("DONTS", "DontWaterHoursEnd" & CStr(iDay), "", "dalraTo.ini"), 0)
                bAnyInhibit = bAnyInhibit Or (rtiDontWaterHoursStart(iDay) <> -1 And rtiDontWaterHoursEnd(iDay) <> -1)
            Next iDay
30:
            ' Passes Not bAnyInhibit, so the property is hidden when no area or site restriction
            ' was found and shown otherwise.
            SetHideProperty(3, Not bAnyInhibit)
            ' Any non-empty value, even "0", turns restriction logging on.
            rtbLogRestrictions = (hs.GetIniSetting("Homeseer Devices", "LogRestrictions", "", "dalraTo.ini") <> "")

40:
            ' The first pass clears every zone's round-robin delay and records, for each valid
            ' area, the last zone that belongs to it. Zones whose area is outside 0 to 7 are
            ' skipped here and in the next pass, so their delay stays 0.
            For iZone = 0 To rtiZoneUbound
                rtiZoneRoundRobinDelay(iZone) = 0
                iArea = rtiZoneArea(iZone)
                If (iArea >= 0) And (iArea <= 7) Then
                    iAreaZones(iArea) = iZone
                End If
            Next iZone

50:
            ' Only zones in areas that run more than one cycle get a delay. Example with
            ' round-robin count 3 and master inter-zone delay 5: every zone except the area's last
            ' gets 5*(3-1) = 10.
            For iZone = 0 To rtiZoneUbound
                iArea = rtiZoneArea(iZone)
                If (iArea >= 0) And (iArea <= 7) Then
                    If rtiAreaRoundRobinCount(iArea) > 1 Then
                        If iZone = iAreaZones(iArea) Then
                            ' The area's last zone follows a different rule, depending on whether
                            ' the area inter-zone delay is at least the master round-robin delay.
                            If rtiAreaInterZoneDelay(iArea) >= rtiAreaMasterRoundRobinDelay(iArea) Then
                                ' With count 3 and master inter-zone delay 5 this gives 10, the
                                ' same as the other zones in the area.
                                rtiZoneRoundRobinDelay(iZone) = rtiAreaMasterInterZoneDelay(iArea) * (rtiAreaRoundRobinCount(iArea) - 1)
                            ElseIf rtiAreaRoundRobinCount(iArea) > 1 Then
                                ' Gives one master round-robin interval per cycle beyond the
                                ' second, plus one inter-zone delay: count 3, master round-robin
                                ' 20 and master inter-zone 5 give 20*1+5 = 25.
                                rtiZoneRoundRobinDelay(iZone) = rtiAreaMasterRoundRobinDelay(iArea) * (rtiAreaRoundRobinCount(iArea) - 2) + rtiAreaMasterInterZoneDelay(iArea)
                            Else
                                rtiZoneRoundRobinDelay(iZone) = 0
                            End If
                        Else
                            ' Applies to every zone in a multi-cycle area that is not the area's
                            ' last zone.
                            rtiZoneRoundRobinDelay(iZone) = rtiAreaMasterInterZoneDelay(iArea) * (rtiAreaRoundRobinCount(iArea) - 1)
                        End If
                    End If
                End If
            Next iZone
60:
            ' Double quotes are stripped before the numeric test; an empty or non-numeric value
            ' falls back to 2.
            sValue = Replace(hs.GetIniSetting("Sprinklers", "SaturationInches", "2", "dalraTo.ini"), Chr(34), "")
            If IsNumeric(sValue) Then rtnSaturationInches = CSng(sValue) Else rtnSaturationInches = 2
            ' Half of saturation is used as the 100 percent moisture level, e.g. a saturation of 3
            ' inches gives 1.5.
            rtnSaturationInches100Percent = rtnSaturationInches / 2
            If Not rtbHWInitialized Then
            End If
70:
            BuildDictionaryOfHSDevices()
            If Not rtbHWInitialized Then
            End If
80:
            oRealTimeClass.ComputeLastHourEvaporation()
            If Not rtbHWInitialized Then
            End If
90:
            ' On first startup only, every zone and area starts at the 100 percent moisture level
            ' with zero cumulative and weekly minutes. These values are in place before
            ' GetLastMoistureAndMinutes runs just below.
            If Not rtbHWInitialized Then
                For iZone = 0 To rtiZoneUbound
                    rtnZoneCalculatedMoistureLevel(iZone) = rtnSaturationInches100Percent
                    rtnZoneMeasuredMoistureLevel(iZone) = rtnSaturationInches100Percent
                    rtnZonePreviousCalculatedMoistureLevel(iZone) = rtnSaturationInches100Percent
                    rtiZoneCumMinutes(iZone) = 0
                    rtiZoneWeekMinutes(iZone) = 0
                Next iZone
                For iArea = 0 To 7
                    rtnAreaMeasuredMoistureLevel(iArea) = rtnSaturationInches100Percent
                Next iArea
            End If
100:
            GetLastMoistureAndMinutes()
110:
            ' The flow array is treated as having indexes 0 to 8 in the loop below, one slot more
            ' than the eight areas.
            rtiAreaFlow = GetLastAreaSensor("Flow")
1101:
            For iArea = 0 To 8
1102:
                ' Scales each stored flow value down by 100, so 1250 becomes 12.5, or is rounded
                ' if the array holds whole numbers.
                rtiAreaFlow(iArea) = rtiAreaFlow(iArea) / 100
1103:
            Next iArea
1104:
            ' Fertigation readings are kept as returned, without the division by 100 applied to
            ' flow.
            rtiAreaFert = GetLastAreaSensor("Fert")
1105:
            ' Cleared here, then set true below if any zone's tblState row has its carryover flag
            ' on.
            rtbCarryover = False

1106:
            ' Collects each zone's stored Syring value as a comma-prefixed list, e.g. ",0,2,1" for
            ' three zones, for the debug log after the load.
            sSyring = ""
            Dim SampleDate As Date
140:
            ' Exactly one of the four branches runs. Each reads the same tblState columns for
            ' every zone and differs only in the connection, command and reader types; OleDb is
            ' the fallback when none of the flags is set.
            If UseSQLite Then
                SqliteConnection = New SqliteConnection()
                Try
                    ' The connection string is the provider prefix joined directly to the database
                    ' path.
                    SqliteConnection.ConnectionString = DBProvider & gTemperatureDatabase
                    SqliteConnection.Open()
120:
                    ' For each zone the defaults below are set first, so a zone with no tblState
                    ' row keeps them: not watered today, the global max cycles, no carryover, and
                    ' an auto time one day from now.
                    For iZone = 0 To rtiZoneUbound
                        DeviceCode = rtsZoneDeviceCode(iZone)
                        iArea = rtiZoneArea(iZone)
                        ' Zones outside areas 0 to 7 borrow area 0 for their default round-robin
                        ' count and their meter readings; the area-level fields further down are
                        ' written only for valid areas.
                        If (iArea < 0) Or (iArea > 7) Then
                            iAreaZoneOnly = 0
                        Else
                            iAreaZoneOnly = iArea
                        End If
                        rtiZoneMaxCycles(iZone) = rtiMaxCycles
                        rtbZoneWateredToday(iZone) = False
                        rtbZoneAutoWateredToday(iZone) = False
                        rtnZoneAutoRunTime(iZone) = 0
                        rtbZoneCarryover(iZone) = False
130:
                        ' The default auto time is this moment tomorrow; it is replaced by the
                        ' stored AutoTime when a row exists.
                        dZoneAutoTime(iZone) = DateAdd(DateInterval.Day, 1, Now)
                        ' Parameterised on the device code, so one row per zone is looked up, and
                        ' only the first returned row is read.
                        sSQL = "Select * FROM tblState WHERE DC=@DC"
                        SqliteCommand = New SqliteCommand(sSQL, SqliteConnection)
                        Try
                            SqliteCommand.Parameters.AddWithValue("@DC", DeviceCode)
                            SqliteDataReader = SqliteCommand.ExecuteReader()
                            Try
                                If SqliteDataReader.Read Then
                                    rtbZoneWateredToday(iZone) = CBool(SqliteDataReader("WateredToday").ToString)
                                    ' A zone not watered today that HomeSeer shows as disabled is
                                    ' switched to OFF and queued in vSyringDone, to be saved once
                                    ' the loop finishes.
                                    If Not rtbZoneWateredToday(iZone) Then
                                        If hs.DeviceStatus(DeviceCode) = DeviceStatus.DISABLED Then
                                            hs.SetDeviceStatus(DeviceCode, DeviceStatus.OFF_)
                                            vSyringDone.Add(DeviceCode)
                                        End If
                                    End If
                                    ' The date is assigned from the column's text through implicit
                                    ' conversion under Option Strict Off; text that does not
                                    ' convert throws and ends the whole routine.
                                    dZoneAutoTime(iZone) = SqliteDataReader("AutoTime").ToString
                                    rtbZoneManualEnable(iZone) = CBool(SqliteDataReader("ManualEnable").ToString)
                                    rtbZoneManualFailed(iZone) = False
                                    rtbZoneAutoDisable(iZone) = CBool(SqliteDataReader("AutoDisable").ToString)
                                    ' MaxCycles, WateredToday, ManualEnable and AutoDisable are
                                    ' converted from text without a null check, unlike the later
                                    ' columns, which are read through the NotNull helpers with
                                    ' defaults.
                                    rtiZoneMaxCycles(iZone) = CShort(SqliteDataReader("MaxCycles").ToString)
                                    rtnZoneRunTime(iZone) = IntegerNotNull(SqliteDataReader, "RunTime", 0)
                                    ' A missing round-robin count falls back to the area's count,
                                    ' using area 0 for zones without a valid area.
                                    rtiZoneRoundRobinCount(iZone) = IntegerNotNull(SqliteDataReader, "RoundRobin", rtiAreaRoundRobinCount(iAreaZoneOnly))
                                    rtiZoneSyringDone(iZone) = IntegerNotNull(SqliteDataReader, "Syring", 0)
                                    sSyring = sSyring & "," & CStr(rtiZoneSyringDone(iZone))
                                    rtbZoneCarryover(iZone) = BooleanNotNull(SqliteDataReader, "Carryover", False)
                                    ' A null sample date becomes 1 Jan 2000, which never matches
                                    ' the current hour, so the meter readings are then taken
                                    ' fresh.
                                    SampleDate = DateNotNull(SqliteDataReader, "SampleDate", #1/1/2000#)
                                    i = New Date(SampleDate.Year, SampleDate.Month, SampleDate.Day)
                                    ' Stored hourly meter readings are reused only when the sample
                                    ' falls in the same calendar day and clock hour as now. A
                                    ' sample at 14:05 reloaded at 14:50 keeps them; a sample at
                                    ' 13:59 reloaded at 14:00 measures afresh.
                                    If i = New Date(Now.Year, Now.Month, Now.Day) And SampleDate.Hour = Now.Hour Then
                                        rtiZoneWaterMeterReadingHour(iZone) = IntegerNotNull(SqliteDataReader, "Water", oRealTimeClass.MeasureWater(iAreaZoneOnly))
                                        rtiZoneFertMeterReadingHour(iZone) = IntegerNotNull(SqliteDataReader, "FertHour", oRealTimeClass.MeasureFert(iAreaZoneOnly))
                                    Else
                                        rtiZoneWaterMeterReadingHour(iZone) = oRealTimeClass.MeasureWater(iAreaZoneOnly)
                                        rtiZoneFertMeterReadingHour(iZone) = oRealTimeClass.MeasureFert(iAreaZoneOnly)
                                    End If
                                    rtbZoneFlowNotified(iZone) = BooleanNotNull(SqliteDataReader, "FlowMax", False)
                                    rtiZoneWaterUseToday(iZone) = IntegerNotNull(SqliteDataReader, "WaterMeter", 0)
                                    rtiZoneFertUseToday(iZone) = IntegerNotNull(SqliteDataReader, "Fert", 0)
                                    rtbZoneMinDaysRoundRobin(iZone) = BooleanNotNull(SqliteDataReader, "MinDaysRoundRobin", False)
                                    rtiZoneWaterUseHour(iZone) = IntegerNotNull(SqliteDataReader, "WaterMeterHour", 0)
                                    rtbZoneAutoWateredToday(iZone) = BooleanNotNull(SqliteDataReader, "AutoWateredToday", False)
                                    rtnZoneAutoRunTime(iZone) = IntegerNotNull(SqliteDataReader, "AutoRunTime", 0)
                                    ' The increment is stored as an integer in ten-thousandths, so
                                    ' 250 gives 0.025, and a null value gives 1, i.e. 0.0001.
                                    rtnZoneMoistureIncrement(iZone) = IntegerNotNull(SqliteDataReader, "MoistureIncrement", 1) / 10000.0F
                                    rtiZoneCarryoverTimeSlot(iZone) = IntegerNotNull(SqliteDataReader, "CarryoverTimeSlot", 0)
                                    ' Area-level times and the delayed ET state are copied from
                                    ' every zone row in the area, so the zone read last for an
                                    ' area decides the values kept.
                                    If iArea >= 0 And iArea < 8 Then
                                        rtdAreaMasterRoundRobinTime(iArea) = DateNotNull(SqliteDataReader, "AreaRoundRobinTime", #1/1/2000#)
                                        rtdAreaMasterInterZoneTime(iArea) = DateNotNull(SqliteDataReader, "AreaInterZoneTime", #1/1/2000#)
                                        rtiAreaDelayedETStartState(iArea) = IntegerNotNull(SqliteDataReader, "DelayedETState", 0)
                                    End If
                                End If
                            Finally
                                If Not SqliteDataReader Is Nothing Then SqliteDataReader.Dispose()
                            End Try
                        Finally
                            If Not SqliteCommand Is Nothing Then SqliteCommand.Dispose()
                        End Try
290:
                        ' On first startup, the loaded watered-today flag is also snapshotted so
                        ' it can be reapplied after the time slot advance further down.
                        If Not rtbHWInitialized Then bZoneStartupWateredToday(iZone) = rtbZoneWateredToday(iZone)
                        ' Any single zone with carryover set turns on the site-wide carryover
                        ' flag.
                        rtbCarryover = rtbCarryover Or rtbZoneCarryover(iZone)
                    Next iZone
                    ' Saves each zone switched to OFF above. This runs after the reader and
                    ' command for the last zone are disposed, while this connection is still open.
                    For Each DeviceCode In vSyringDone
                        SaveDeviceToDB(DeviceCode)
                    Next DeviceCode
                Finally
                    If Not SqliteConnection Is Nothing Then SqliteConnection.Dispose()
                End Try
            ElseIf UseSQL Then
                ' SQL Server branch: the same per-zone load as the SQLite branch, using SqlClient
                ' types and the same named @DC parameter.
                SqlConnection = New SqlConnection()
                Try
                    SqlConnection.ConnectionString = DBProvider & gTemperatureDatabase
                    SqlConnection.Open()
121:
                    For iZone = 0 To rtiZoneUbound
                        DeviceCode = rtsZoneDeviceCode(iZone)
                        iArea = rtiZoneArea(iZone)
                        If (iArea < 0) Or (iArea > 7) Then
                            iAreaZoneOnly = 0
                        Else
                            iAreaZoneOnly = iArea
                        End If

                        rtiZoneMaxCycles(iZone) = rtiMaxCycles
                        rtbZoneWateredToday(iZone) = False
                        rtbZoneAutoWateredToday(iZone) = False
                        rtnZoneAutoRunTime(iZone) = 0
                        rtbZoneCarryover(iZone) = False
131:
                        dZoneAutoTime(iZone) = DateAdd(DateInterval.Day, 1, Now)
                        sSQL = "Select * FROM tblState WHERE DC=@DC"
                        SqlCommand = New SqlCommand(sSQL, SqlConnection)
                        Try
                            SqlCommand.Parameters.AddWithValue("@DC", DeviceCode)
                            SqlDataReader = SqlCommand.ExecuteReader()
                            Try
                                If SqlDataReader.Read Then
                                    rtbZoneWateredToday(iZone) = CBool(SqlDataReader("WateredToday").ToString)
                                    If Not rtbZoneWateredToday(iZone) Then
                                        If hs.DeviceStatus(DeviceCode) = DeviceStatus.DISABLED Then
                                            hs.SetDeviceStatus(DeviceCode, DeviceStatus.OFF_)
                                            vSyringDone.Add(DeviceCode)
                                        End If
                                    End If
                                    dZoneAutoTime(iZone) = SqlDataReader("AutoTime").ToString
                                    rtbZoneManualEnable(iZone) = CBool(SqlDataReader("ManualEnable").ToString)
                                    rtbZoneManualFailed(iZone) = False
                                    rtbZoneAutoDisable(iZone) = CBool(SqlDataReader("AutoDisable").ToString)
                                    rtiZoneMaxCycles(iZone) = CShort(SqlDataReader("MaxCycles").ToString)
                                    rtnZoneRunTime(iZone) = IntegerNotNull(SqlDataReader, "RunTime", 0)
                                    rtiZoneRoundRobinCount(iZone) = IntegerNotNull(SqlDataReader, "RoundRobin", rtiAreaRoundRobinCount(iAreaZoneOnly))
                                    rtiZoneSyringDone(iZone) = IntegerNotNull(SqlDataReader, "Syring", 0)
                                    sSyring = sSyring & "," & CStr(rtiZoneSyringDone(iZone))
                                    rtbZoneCarryover(iZone) = BooleanNotNull(SqlDataReader, "Carryover", False)
                                    SampleDate = DateNotNull(SqlDataReader, "SampleDate", #1/1/2000#)
                                    i = New Date(SampleDate.Year, SampleDate.Month, SampleDate.Day)
                                    If i = New Date(Now.Year, Now.Month, Now.Day) And SampleDate.Hour = Now.Hour Then
                                        rtiZoneWaterMeterReadingHour(iZone) = IntegerNotNull(SqlDataReader, "Water", oRealTimeClass.MeasureWater(iAreaZoneOnly))
                                        rtiZoneFertMeterReadingHour(iZone) = IntegerNotNull(SqlDataReader, "FertHour", oRealTimeClass.MeasureFert(iAreaZoneOnly))
                                    Else
                                        rtiZoneWaterMeterReadingHour(iZone) = oRealTimeClass.MeasureWater(iAreaZoneOnly)
                                        rtiZoneFertMeterReadingHour(iZone) = oRealTimeClass.MeasureFert(iAreaZoneOnly)
                                    End If
                                    rtbZoneFlowNotified(iZone) = BooleanNotNull(SqlDataReader, "FlowMax", False)
                                    rtiZoneWaterUseToday(iZone) = IntegerNotNull(SqlDataReader, "WaterMeter", 0)
                                    rtiZoneFertUseToday(iZone) = IntegerNotNull(SqlDataReader, "Fert", 0)
                                    rtbZoneMinDaysRoundRobin(iZone) = BooleanNotNull(SqlDataReader, "MinDaysRoundRobin", False)
                                    rtiZoneWaterUseHour(iZone) = IntegerNotNull(SqlDataReader, "WaterMeterHour", 0)
                                    rtbZoneAutoWateredToday(iZone) = BooleanNotNull(SqlDataReader, "AutoWateredToday", False)
                                    rtnZoneAutoRunTime(iZone) = IntegerNotNull(SqlDataReader, "AutoRunTime", 0)
                                    rtnZoneMoistureIncrement(iZone) = IntegerNotNull(SqlDataReader, "MoistureIncrement", 1) / 10000.0F
                                    rtiZoneCarryoverTimeSlot(iZone) = IntegerNotNull(SqlDataReader, "CarryoverTimeSlot", 0)
                                    If iArea >= 0 And iArea < 8 Then
                                        rtdAreaMasterRoundRobinTime(iArea) = DateNotNull(SqlDataReader, "AreaRoundRobinTime", #1/1/2000#)
                                        rtdAreaMasterInterZoneTime(iArea) = DateNotNull(SqlDataReader, "AreaInterZoneTime", #1/1/2000#)
                                        rtiAreaDelayedETStartState(iArea) = IntegerNotNull(SqlDataReader, "DelayedETState", 0)
                                    End If
                                End If
                            Finally
                                If Not SqlDataReader Is Nothing Then SqlDataReader.Dispose()
                            End Try
                        Finally
                            If Not SqlCommand Is Nothing Then SqlCommand.Dispose()
                        End Try
291:
                        If Not rtbHWInitialized Then bZoneStartupWateredToday(iZone) = rtbZoneWateredToday(iZone)
                        rtbCarryover = rtbCarryover Or rtbZoneCarryover(iZone)
                    Next iZone
                    For Each DeviceCode In vSyringDone
                        SaveDeviceToDB(DeviceCode)
                    Next DeviceCode
                Finally
                    If Not SqlConnection Is Nothing Then SqlConnection.Dispose()
                End Try
            ElseIf UseMySQL Then
                ' MySQL branch: the identical per-zone load through MySqlClient.
                MySqlConnection = New MySqlConnection()
                Try
                    MySqlConnection.ConnectionString = DBProvider & gTemperatureDatabase
                    MySqlConnection.Open()
122:
                    For iZone = 0 To rtiZoneUbound
                        DeviceCode = rtsZoneDeviceCode(iZone)
                        iArea = rtiZoneArea(iZone)
                        If (iArea < 0) Or (iArea > 7) Then
                            iAreaZoneOnly = 0
                        Else
                            iAreaZoneOnly = iArea
                        End If

                        rtiZoneMaxCycles(iZone) = rtiMaxCycles
                        rtbZoneWateredToday(iZone) = False
                        rtbZoneAutoWateredToday(iZone) = False
                        rtnZoneAutoRunTime(iZone) = 0
                        rtbZoneCarryover(iZone) = False
132:
                        dZoneAutoTime(iZone) = DateAdd(DateInterval.Day, 1, Now)
                        sSQL = "Select * FROM tblState WHERE DC=@DC"
                        MySqlCommand = New MySqlCommand(sSQL, MySqlConnection)
                        Try
                            MySqlCommand.Parameters.AddWithValue("@DC", DeviceCode)
                            MySqlDataReader = MySqlCommand.ExecuteReader()
                            Try
                                If MySqlDataReader.Read Then
                                    rtbZoneWateredToday(iZone) = CBool(MySqlDataReader("WateredToday").ToString)
                                    If Not rtbZoneWateredToday(iZone) Then
                                        If hs.DeviceStatus(DeviceCode) = DeviceStatus.DISABLED Then
                                            hs.SetDeviceStatus(DeviceCode, DeviceStatus.OFF_)
                                            vSyringDone.Add(DeviceCode)
                                        End If
                                    End If
                                    dZoneAutoTime(iZone) = MySqlDataReader("AutoTime").ToString
                                    rtbZoneManualEnable(iZone) = CBool(MySqlDataReader("ManualEnable").ToString)
                                    rtbZoneManualFailed(iZone) = False
                                    rtbZoneAutoDisable(iZone) = CBool(MySqlDataReader("AutoDisable").ToString)
                                    rtiZoneMaxCycles(iZone) = CShort(MySqlDataReader("MaxCycles").ToString)
                                    rtnZoneRunTime(iZone) = IntegerNotNull(MySqlDataReader, "RunTime", 0)
                                    rtiZoneRoundRobinCount(iZone) = IntegerNotNull(MySqlDataReader, "RoundRobin", rtiAreaRoundRobinCount(iAreaZoneOnly))
                                    rtiZoneSyringDone(iZone) = IntegerNotNull(MySqlDataReader, "Syring", 0)
                                    sSyring = sSyring & "," & CStr(rtiZoneSyringDone(iZone))
                                    rtbZoneCarryover(iZone) = BooleanNotNull(MySqlDataReader, "Carryover", False)
                                    SampleDate = DateNotNull(MySqlDataReader, "SampleDate", #1/1/2000#)
                                    i = New Date(SampleDate.Year, SampleDate.Month, SampleDate.Day)
                                    If i = New Date(Now.Year, Now.Month, Now.Day) And SampleDate.Hour = Now.Hour Then
                                        rtiZoneWaterMeterReadingHour(iZone) = IntegerNotNull(MySqlDataReader, "Water", oRealTimeClass.MeasureWater(iAreaZoneOnly))
                                        rtiZoneFertMeterReadingHour(iZone) = IntegerNotNull(MySqlDataReader, "FertHour", oRealTimeClass.MeasureFert(iAreaZoneOnly))
                                    Else
                                        rtiZoneWaterMeterReadingHour(iZone) = oRealTimeClass.MeasureWater(iAreaZoneOnly)
                                        rtiZoneFertMeterReadingHour(iZone) = oRealTimeClass.MeasureFert(iAreaZoneOnly)
                                    End If
                                    rtbZoneFlowNotified(iZone) = BooleanNotNull(MySqlDataReader, "FlowMax", False)
                                    rtiZoneWaterUseToday(iZone) = IntegerNotNull(MySqlDataReader, "WaterMeter", 0)
                                    rtiZoneFertUseToday(iZone) = IntegerNotNull(MySqlDataReader, "Fert", 0)
                                    rtbZoneMinDaysRoundRobin(iZone) = BooleanNotNull(MySqlDataReader, "MinDaysRoundRobin", False)
                                    rtiZoneWaterUseHour(iZone) = IntegerNotNull(MySqlDataReader, "WaterMeterHour", 0)
                                    rtbZoneAutoWateredToday(iZone) = BooleanNotNull(MySqlDataReader, "AutoWateredToday", False)
                                    rtnZoneAutoRunTime(iZone) = IntegerNotNull(MySqlDataReader, "AutoRunTime", 0)
                                    rtnZoneMoistureIncrement(iZone) = IntegerNotNull(MySqlDataReader, "MoistureIncrement", 1) / 10000.0F
                                    rtiZoneCarryoverTimeSlot(iZone) = IntegerNotNull(MySqlDataReader, "CarryoverTimeSlot", 0)
                                    If iArea >= 0 And iArea < 8 Then
                                        rtdAreaMasterRoundRobinTime(iArea) = DateNotNull(MySqlDataReader, "AreaRoundRobinTime", #1/1/2000#)
                                        rtdAreaMasterInterZoneTime(iArea) = DateNotNull(MySqlDataReader, "AreaInterZoneTime", #1/1/2000#)
                                        rtiAreaDelayedETStartState(iArea) = IntegerNotNull(MySqlDataReader, "DelayedETState", 0)
                                    End If
                                End If
                            Finally
                                If Not MySqlDataReader Is Nothing Then MySqlDataReader.Dispose()
                            End Try
                        Finally
                            If Not MySqlCommand Is Nothing Then MySqlCommand.Dispose()
                        End Try
292:
                        If Not rtbHWInitialized Then bZoneStartupWateredToday(iZone) = rtbZoneWateredToday(iZone)
                        rtbCarryover = rtbCarryover Or rtbZoneCarryover(iZone)
                    Next iZone
                    For Each DeviceCode In vSyringDone
                        SaveDeviceToDB(DeviceCode)
                    Next DeviceCode
                Finally
                    If Not MySqlConnection Is Nothing Then MySqlConnection.Dispose()
                End Try
            Else
                ' OleDb fallback: the same per-zone load through System.Data.OleDb.
                OleDbConnection = New System.Data.OleDb.OleDbConnection()
                Try
                    OleDbConnection.ConnectionString = DBProvider & gTemperatureDatabase
                    OleDbConnection.Open()
123:
                    For iZone = 0 To rtiZoneUbound
                        DeviceCode = rtsZoneDeviceCode(iZone)
                        iArea = rtiZoneArea(iZone)
                        If (iArea < 0) Or (iArea > 7) Then
                            iAreaZoneOnly = 0
                        Else
                            iAreaZoneOnly = iArea
                        End If
                        rtiZoneMaxCycles(iZone) = rtiMaxCycles
                        rtbZoneWateredToday(iZone) = False
                        rtbZoneAutoWateredToday(iZone) = False
                        rtnZoneAutoRunTime(iZone) = 0
                        rtbZoneCarryover(iZone) = False
133:
                        dZoneAutoTime(iZone) = DateAdd(DateInterval.Day, 1, Now)
150:
                        ' OleDb binds parameters by position, so the "?" placeholder receives the
                        ' single added value and the "@DC" name plays no part in matching.
                        sSQL = "Select * FROM tblState WHERE DC=?"
                        OleDbCommand = New System.Data.OleDb.OleDbCommand(sSQL, OleDbConnection)
                        Try
                            OleDbCommand.Parameters.AddWithValue("@DC", DeviceCode)
                            OleDbDataReader = OleDbCommand.ExecuteReader()
                            Try
160:
                                If OleDbDataReader.Read Then
                                    rtbZoneWateredToday(iZone) = CBool(OleDbDataReader("WateredToday").ToString)
170:
                                    If Not rtbZoneWateredToday(iZone) Then
                                        If hs.DeviceStatus(DeviceCode) = DeviceStatus.DISABLED Then
                                            hs.SetDeviceStatus(DeviceCode, DeviceStatus.OFF_)
                                            vSyringDone.Add(DeviceCode)
                                        End If
                                    End If
180:
                                    ' Converted explicitly with CDate, which throws on text that
                                    ' is not a date.
                                    dZoneAutoTime(iZone) = CDate(OleDbDataReader("AutoTime").ToString)
190:
                                    rtbZoneManualEnable(iZone) = CBool(OleDbDataReader("ManualEnable").ToString)
                                    rtbZoneManualFailed(iZone) = False
                                    rtbZoneAutoDisable(iZone) = CBool(OleDbDataReader("AutoDisable").ToString)
                                    rtiZoneMaxCycles(iZone) = CShort(OleDbDataReader("MaxCycles").ToString)
                                    rtnZoneRunTime(iZone) = IntegerNotNull(OleDbDataReader, "RunTime", 0)
                                    rtiZoneRoundRobinCount(iZone) = IntegerNotNull(OleDbDataReader, "RoundRobin", rtiAreaRoundRobinCount(iAreaZoneOnly))
200:
                                    rtiZoneSyringDone(iZone) = IntegerNotNull(OleDbDataReader, "Syring", 0)
                                    sSyring = sSyring & "," & CStr(rtiZoneSyringDone(iZone))
                                    rtbZoneCarryover(iZone) = BooleanNotNull(OleDbDataReader, "Carryover", False)
210:
                                    SampleDate = DateNotNull(OleDbDataReader, "SampleDate", #1/1/2000#)
220:
                                    i = New Date(SampleDate.Year, SampleDate.Month, SampleDate.Day)
230:
                                    If i = New Date(Now.Year, Now.Month, Now.Day) And SampleDate.Hour = Now.Hour Then
                                        rtiZoneWaterMeterReadingHour(iZone) = IntegerNotNull(OleDbDataReader, "Water", oRealTimeClass.MeasureWater(iAreaZoneOnly))
                                        rtiZoneFertMeterReadingHour(iZone) = IntegerNotNull(OleDbDataReader, "FertHour", oRealTimeClass.MeasureFert(iAreaZoneOnly))
                                    Else
                                        rtiZoneWaterMeterReadingHour(iZone) = oRealTimeClass.MeasureWater(iAreaZoneOnly)
                                        rtiZoneFertMeterReadingHour(iZone) = oRealTimeClass.MeasureFert(iAreaZoneOnly)
                                    End If
240:
                                    rtbZoneFlowNotified(iZone) = BooleanNotNull(OleDbDataReader, "FlowMax", False)
                                    rtiZoneWaterUseToday(iZone) = IntegerNotNull(OleDbDataReader, "WaterMeter", 0)
250:
                                    rtiZoneFertUseToday(iZone) = IntegerNotNull(OleDbDataReader, "Fert", 0)
                                    rtbZoneMinDaysRoundRobin(iZone) = BooleanNotNull(OleDbDataReader, "MinDaysRoundRobin", False)
                                    rtiZoneWaterUseHour(iZone) = IntegerNotNull(OleDbDataReader, "WaterMeterHour", 0)
                                    rtbZoneAutoWateredToday(iZone) = BooleanNotNull(OleDbDataReader, "AutoWateredToday", False)
260:
                                    rtnZoneAutoRunTime(iZone) = IntegerNotNull(OleDbDataReader, "AutoRunTime", 0)
                                    rtnZoneMoistureIncrement(iZone) = IntegerNotNull(OleDbDataReader, "MoistureIncrement", 1) / 10000.0F
                                    rtiZoneCarryoverTimeSlot(iZone) = IntegerNotNull(OleDbDataReader, "CarryoverTimeSlot", 0)
                                    If iArea >= 0 And iArea < 8 Then
270:
                                        rtdAreaMasterRoundRobinTime(iArea) = DateNotNull(OleDbDataReader, "AreaRoundRobinTime", #1/1/2000#)
280:
                                        rtdAreaMasterInterZoneTime(iArea) = DateNotNull(OleDbDataReader, "AreaInterZoneTime", #1/1/2000#)
                                        rtiAreaDelayedETStartState(iArea) = IntegerNotNull(OleDbDataReader, "DelayedETState", 0)
                                    End If
                                End If
                            Finally
                                If Not OleDbDataReader Is Nothing Then OleDbDataReader.Dispose()
                            End Try
                        Finally
                            If Not OleDbCommand Is Nothing Then OleDbCommand.Dispose()
                        End Try
293:
                        If Not rtbHWInitialized Then bZoneStartupWateredToday(iZone) = rtbZoneWateredToday(iZone)
                        rtbCarryover = rtbCarryover Or rtbZoneCarryover(iZone)
                    Next iZone
                    For Each DeviceCode In vSyringDone
                        SaveDeviceToDB(DeviceCode)
                    Next DeviceCode
                Finally
                    If Not OleDbConnection Is Nothing Then OleDbConnection.Dispose()
                End Try
            End If
            ' Writes the comma list of stored Syring values built during the load, e.g. ",0,2,1".
            If rtbDebugLog Then
                hsWritelog("dalraTo Debug", "CommonIniPost Syring State=" & sSyring)
            End If
300:

            ' Stores the negation of GetLogical's result for the quote-stripped setting, whose
            ' default is "0".
            bMeasurementSensorSourceIsString = Not GetLogical(replace(hs.GetIniSetting("Sprinklers", "MeasurementSensorSource", "0", "dalraTo.ini"), Chr(34), ""))
            ' Seasonal state comes from the live on state of the seasonal device, not from the
            ' INI.
            rtbNotInSeason = hs.isOn(rtsSeasonalDeviceCode)
310:
            sHomeseerIP = replace(hs.GetIniSetting("Sprinklers", "HomeseerIP", "", "dalraTo.ini"), Chr(34), "")
            bActImmediatelyOnAlias = GetLogical(replace(hs.GetIniSetting("Sprinklers", "ActImmediatelyOnAlias", "0", "dalraTo.ini"), Chr(34), ""))
320:
            ' Prior day, hour and absolute hour come from saved state, with 0 when absent; the
            ' prior day is compared below with today's day of month.
            rtiPriorDay = GetStateNumber("PriorDay", 0, "Sprinklers")
330:
            rtiPriorHour = GetStateNumber("PriorHour", 0, "Sprinklers")
340:
            iPriorAbsoluteHour = GetStateNumber("PriorAbsoluteHour", 0, "Sprinklers")
350:
            ' Receives true on first startup.
            oRealTimeClass.AdvanceToNextTimeSlot(Not rtbHWInitialized)
            ' When this is a startup and the saved prior day equals today's day of month, whatever
            ' watered flags the time slot advance left are overwritten by the snapshot taken
            ' during the load, so zones watered earlier today stay marked as watered.
            If bStartupInit And rtiPriorDay = Now.Day Then
                For iZone = 0 To rtiZoneUbound
                    rtbZoneWateredToday(iZone) = bZoneStartupWateredToday(iZone)
                Next iZone
            End If
370:
            If Not rtbHWInitialized Then
            End If
            ' Table fields and the maximum light index are refreshed only when rtiVersion is not
            ' 0.
            If rtiVersion = 0 Then
            Else
380:
390:
                AppendTableFields(True)
                If Not rtbHWInitialized Then
                End If
                rtnMaxLightIndex = SolarIndex("Max", 720)
            End If
400:
            ' Rebuilt from scratch on every call. Entries are added in this order: alias keys, a
            ' set of house-code units, the restriction and valve-protect devices, the override and
            ' seasonal devices, then every zone and its alias. Each is added once with a False
            ' value.
            rtoControlDeviceDictionary.Clear()
            If rtoAliasDictionary.Count > 0 Then
                ' Only the keys of the alias dictionary are used.
                For Each oItem In rtoAliasDictionary
                    DeviceCode = oItem.Key
                    If Not rtoControlDeviceDictionary.ContainsKey(DeviceCode) Then rtoControlDeviceDictionary.Add(DeviceCode, False)
                Next
            End If
410:
            ' Unit codes are the house code followed by the number, e.g. house code "Q" gives
            ' "Q45" to "Q52"; iArea is only borrowed as the counter here.
            For iArea = 45 To 52
                DeviceCode = rtsHouseCode & CStr(iArea)
                If Not rtoControlDeviceDictionary.ContainsKey(DeviceCode) Then rtoControlDeviceDictionary.Add(DeviceCode, False)
            Next iArea

420:
            ' Units 33 to 36 and 96 to 99 follow the same pattern. The ContainsKey checks keep a
            ' code already added, for instance as an alias, from making Dictionary.Add throw on a
            ' duplicate key.
            For iCount = 33 To 36
                DeviceCode = rtsHouseCode & CStr(iCount)
                If Not rtoControlDeviceDictionary.ContainsKey(DeviceCode) Then rtoControlDeviceDictionary.Add(DeviceCode, False)
            Next iCount

430:
            For iCount = 96 To 99
                DeviceCode = rtsHouseCode & CStr(iCount)
                If Not rtoControlDeviceDictionary.ContainsKey(DeviceCode) Then rtoControlDeviceDictionary.Add(DeviceCode, False)
            Next iCount
440:
            ' Appending a number to the house code yields its decimal text, so these three steps
            ' add the house code followed by 92, 93 and 9.
            DeviceCode = rtsHouseCode & 92
            If Not rtoControlDeviceDictionary.ContainsKey(DeviceCode) Then rtoControlDeviceDictionary.Add(DeviceCode, False)

450:
            DeviceCode = rtsHouseCode & 93
            If Not rtoControlDeviceDictionary.ContainsKey(DeviceCode) Then rtoControlDeviceDictionary.Add(DeviceCode, False)

460:
            DeviceCode = rtsHouseCode & 9
            If Not rtoControlDeviceDictionary.ContainsKey(DeviceCode) Then rtoControlDeviceDictionary.Add(DeviceCode, False)

470:
            ' An empty restriction device adds nothing, and a device already present is left
            ' unchanged, including any BSC entry.
            If rtsDontVirtualDevice <> "" Then
                If Not rtoControlDeviceDictionary.ContainsKey(rtsDontVirtualDevice) Then
                    rtoControlDeviceDictionary.Add(rtsDontVirtualDevice, False)
                    ' A device code containing a colon is also registered in the BSC dictionary,
                    ' with a collection holding house-code unit 86. From then on the restriction
                    ' device is referred to by that unit code instead. This happens only if the
                    ' BSC dictionary did not already have the code.
                    If InStr(rtsDontVirtualDevice, ":") > 0 Then
                        If Not rtoBSCDeviceDictionary.ContainsKey(rtsDontVirtualDevice) Then
                            rtoBSCDeviceDictionary.Add(rtsDontVirtualDevice, New Microsoft.VisualBasic.Collection())
                            rtoBSCDeviceDictionary.Item(rtsDontVirtualDevice).Add(rtsHouseCode & 86)
                            rtsDontVirtualDevice = rtsHouseCode & 86
                        End If
                    End If
                End If
            End If
480:
            ' The valve-protect device is added only when it is set and not already present.
            If rtsValveProtectDevice <> "" Then
                If Not rtoControlDeviceDictionary.ContainsKey(rtsValveProtectDevice) Then
                    rtoControlDeviceDictionary.Add(rtsValveProtectDevice, False)
                End If
            End If
490:
            ' Added without an emptiness test, unlike the restriction and valve-protect devices.
            If Not rtoControlDeviceDictionary.ContainsKey(rtsOverrideDeviceCode) Then rtoControlDeviceDictionary.Add(rtsOverrideDeviceCode, False)
            If Not rtoControlDeviceDictionary.ContainsKey(rtsSeasonalDeviceCode) Then rtoControlDeviceDictionary.Add(rtsSeasonalDeviceCode, False)

500:
            ' The first zone with a given device code adds itself and its alias. A later zone
            ' reusing the code adds nothing, not even its own alias, and is reported only when
            ' debug logging is on.
            For iZone = 0 To rtiZoneUbound
                If Not rtoControlDeviceDictionary.ContainsKey(rtsZoneDeviceCode(iZone)) Then
                    rtoControlDeviceDictionary.Add(rtsZoneDeviceCode(iZone), False)
                    If rtsZoneAlias(iZone) <> "" Then
                        If Not rtoControlDeviceDictionary.ContainsKey(rtsZoneAlias(iZone)) Then
                            rtoControlDeviceDictionary.Add(rtsZoneAlias(iZone), False)
                        End If
                    End If
                Else
                    If rtbDebugLog Then
                        hsWritelog("dalraTo Debug", "Zone " & rtsZoneDeviceCode(iZone) & " is defined multiple times and cannot be added a second time in Control Dictionary")
                    End If
                End If
            Next iZone
510:
            ' The four station IDs are upper-cased; the WU station IDs below also have double
            ' quotes stripped.
            rtsStationID(0) = UCase(hs.GetIniSetting("Homeseer Devices", "StationID0", "", "dalraTo.ini"))
            rtsStationID(1) = UCase(hs.GetIniSetting("Homeseer Devices", "StationID1", "", "dalraTo.ini"))
            rtsStationID(2) = UCase(hs.GetIniSetting("Homeseer Devices", "StationID2", "", "dalraTo.ini"))
            rtsStationID(3) = UCase(hs.GetIniSetting("Homeseer Devices", "StationID3", "", "dalraTo.ini"))
            rtsWUStationID(0) = replace(UCase(hs.GetIniSetting("Homeseer Devices", "WUStationID0", "", "dalraTo.ini")), Chr(34), "")
            rtsWUStationID(1) = replace(UCase(hs.GetIniSetting("Homeseer Devices", "WUStationID1", "", "dalraTo.ini")), Chr(34), "")
            rtsWUStationID(2) = replace(UCase(hs.GetIniSetting("Homeseer Devices", "WUStationID2", "", "dalraTo.ini")), Chr(34), "")
            rtsWUStationID(3) = replace(UCase(hs.GetIniSetting("Homeseer Devices", "WUStationID3", "", "dalraTo.ini")), Chr(34), "")
520:
            If Not rtbHWInitialized Then
            End If
            ' Built after the station IDs above are loaded.
            BuildStationDictionary()
530:
            If rtiVersion = 2 Then
            End If

540:
            If Not rtbHWInitialized Then
            End If
            ' The sum queries are built only when at least one zone exists and rtiVersion is not
            ' 0; otherwise gWaterSQL and gFertSQL keep whatever they held.
            If rtiZoneUbound > -1 Then
550:
                If rtiVersion <> 0 Then
                    fs = New FastString
                    Try
                        With fs
                            For iZone = 0 To rtiZoneUbound
                                .Add(",Sum(")
                                ' The column name is "a", then the encoded device code padded with
                                ' "WaterFlow" and 15 underscores and cut to 16 characters, then
                                ' "N". If EncodeDevice gave "Q1", the column would be
                                ' "aQ1WaterFlow_____N". The padded text is always at least 24
                                ' characters, so Substring never runs short, but a code of 16 or
                                ' more characters leaves none of the padding.
                                .Add("a" & (EncodeDevice(rtsZoneDeviceCode(iZone)) & "WaterFlow_______________").Substring(0, 16) & "N")
                                .Add(") as Q")
                                .Add(CStr(iZone))
                            Next iZone
                            ' Each zone adds ",Sum(column) as Q<zone index>", and Substring(1)
                            ' drops the leading comma, giving e.g. "SELECT Sum(aQ1WaterFlow_____N)
                            ' as Q0,Sum(...) as Q1 FROM tblWater ".
                            gWaterSQL = "SELECT " & .Value.Substring(1) & " FROM tblWater "
                            .Dispose()
                        End With
                    Finally
                        If Not fs Is Nothing Then fs.Dispose()
                    End Try
                    fsJ = New FastString
                    Try
                        With fsJ
560:
                            For iZone = 0 To rtiZoneUbound
                                .Add(",Sum(")
                                ' Same scheme for fertigation, with "Fertigation" padding and an
                                ' "I" suffix; the same "Q1" would give "aQ1Fertigation___I", with
                                ' aliases again following zone order.
                                .Add("a" & (EncodeDevice(rtsZoneDeviceCode(iZone)) & "Fertigation_______________").Substring(0, 16) & "I")
                                .Add(") as Q")
                                .Add(CStr(iZone))
                            Next iZone
                            gFertSQL = "SELECT " & .Value.Substring(1) & " FROM tblFertigation "
                            .Dispose()
                        End With
                    Finally
                        If Not fsJ Is Nothing Then fsJ.Dispose()
                    End Try
                End If
            End If
570:
            ' Quotes are stripped and Val is applied, so text that is not a number gives mode 0;
            ' the detail level starts equal to the mode.
            gCalendarMode = CShort(Val(replace(hs.GetIniSetting("CALENDAR", "CalendarMode", "0", "dalraTo.ini"), Chr(34), "")))
            gCalendarDetail = gCalendarMode

580:
            ' Only a stand-alone parent handles the monitor. Backup mode and monitor action come
            ' from branelorXap.ini, not the sprinkler file, and iRoundRobin is reused to hold the
            ' backup mode.
            If rtbParentIsStandAlone Then
                ' Only the exact text "1" turns these on; values such as "true" or "01" leave them
                ' off.
                rtbSelfMonitoring = replace(hs.GetIniSetting("Homeseer Devices", "SelfMonitoring", "0", "dalraTo.ini"), Chr(34), "") = "1"
                rtbDailyRestart = replace(hs.GetIniSetting("Homeseer Devices", "DailyRestart", "0", "dalraTo.ini"), Chr(34), "") = "1"
                iRoundRobin = CShort(Val(replace(hs.GetIniSetting("Homeseer Devices", "BackupMode", "0", "branelorXap.ini"), Chr(34), "")))
                Report0 = replace(hs.GetIniSetting("Homeseer Devices", "MonitorAction", "0", "branelorXap.ini"), Chr(34), "")
                ' The running monitor is stopped whenever the monitor action or backup mode
                ' differs from the values stored on the previous call; both are stored at the end
                ' of this block.
                If Report0 <> gMonitorAction Or rtiBackupMode <> iRoundRobin Then StopRoleMonitor()
590:
                'ok if the monitor is off and not monitoring and the backup is turned on then start the monitor
                If iRoundRobin = 3 Then
                    ' A PID of 0 is the only case that starts a new monitor, so a PID other than 0
                    ' leaves the current one running.
                    y = GetPID("xapmcsMonitorRole.exe")
                    If rtbDebugLog Then
                        hsWritelog("dalraTo Debug", "CommonIniPost Checking for Monitor PID=" & CStr(y))
                    End If
600:
                    If y = 0 Then
                        rtiMonitorDetectedState = rtMONITOR_UNDETECTED
                        ' Launched minimised from the plugin's Bin folder under the data path,
                        ' with one quoted argument "Irrigation Active,600,<action>". Shell returns
                        ' the new process ID, which is only logged.
                        y = Shell(gDataPath & Slash & "Bin" & Slash & "dalraTo" & Slash & "xapmcsMonitorRole.exe """ & "Irrigation Active,600," & Report0 & """", AppWinStyle.MinimizedFocus)
                        If rtbDebugLog Then
                            hsWritelog("dalraTo Debug", "CommonIniPost Starting New Monitor with PID=" & CStr(y))
                        End If
                    End If
                End If
                ' Remembered so the next call can detect a change and stop the monitor first.
                rtiBackupMode = iRoundRobin
                gMonitorAction = Report0
            Else
                ' When the parent is not stand-alone, backup is off and the action resets to "0";
                ' a later stand-alone call that reads different values then stops the monitor
                ' first.
                rtiBackupMode = rtiNO_BACKUP
                gMonitorAction = "0"
            End If

610:
            ' Run and Stop controls are made only for zones whose device code is in the Rain8
            ' dictionary.
            For iZone = 0 To rtiZoneUbound
                If Rain8DeviceDictionary.ContainsKey(rtsZoneDeviceCode(iZone)) Then
                    With Rain8DeviceDictionary.Item(rtsZoneDeviceCode(iZone))
                        MakeControl("Run Zone " & DisplayDC(rtsZoneDeviceCode(iZone)), "Run Zone " & rtsZoneDeviceCode(iZone))
                        MakeControl("Stop Zone " & DisplayDC(rtsZoneDeviceCode(iZone)), "Stop Zone " & rtsZoneDeviceCode(iZone))
                    End With
                End If
            Next iZone

            bAreaSkipAlert = False

620:
            ' Area controls are named with numbers 1 to 8, while the strategy array is 0-based,
            ' hence iArea - 1.
            For iArea = 1 To 8
                MakeControl("Run Area " & CStr(iArea), "")
                MakeControl("Stop Area " & CStr(iArea), "")
                If rtiAreaControlStrategy(iArea - 1) = rtiMEASURED Then bAreaSkipAlert = True
            Next iArea

            ' Soil moisture is displayed when any area uses the measured control strategy or when
            ' either of the two sensor source tests holds; one true term is enough.
            rtbDisplaySoilMoisture = bAreaSkipAlert Or rtiWeatherSensorSource(6) <> 9 Or (rtiWeatherSensorSource(2) <> 7 And rtiWeatherSensorSource(2) <> 8)

630:
            ' Each zone's display is refreshed from its current HomeSeer status before the area
            ' and site status are recomputed.
            For iZone = 0 To rtiZoneUbound
                FormatSprinklerZoneOnly(rtsZoneDeviceCode(iZone), StatusToOnOff(hs.DeviceStatus(rtsZoneDeviceCode(iZone))), True)
            Next iZone
            oRealTimeClass.UpdateAreaAndSiteStatus()

            ' iCount then tracks the largest round-robin count of any area; it stays 0 if no
            ' area's count is above 0.
            iCount = 0
640:
            For iArea = 0 To 7
                If rtiAreaRoundRobinCount(iArea) > iCount Then iCount = rtiAreaRoundRobinCount(iArea)
                ' Pumps are formatted only for areas that have a pump device, using each area's
                ' pump logic flag.
                If rtsAreaPumpDeviceCode(iArea) <> "" Then
                    Report0 = StatusToOnOff(hs.DeviceStatus(rtsAreaPumpDeviceCode(iArea)))
                    FormatPump(rtsAreaPumpDeviceCode(iArea), Report0, rtbAreaPumpNormalLogic(iArea))
                End If
            Next iArea
650:
            ' Only a warning, and nothing is clamped here: areas asking for 4 cycles with a daily
            ' maximum of 3 log "requested 4 cycles but only 3".
            If iCount > rtiMaxCycles Then
                hsWritelog("dalraTo", "Area page requested " & CStr(iCount) & " cycles but only " & CStr(rtiMaxCycles) & " can be done due to max cycles per day restriction")
            End If
        Catch ex As Exception
            ' The area and zone shown are whatever the loop counters held when the exception
            ' occurred; they point near the failing step but can be left over from an earlier
            ' loop.
            Common.hsWritelogEx("dalraTo", "CommonIniPost Area=" & CStr(iArea) & ", Zone=" & CStr(iZone), ex.Message)
        End Try
    End Sub
End Module
