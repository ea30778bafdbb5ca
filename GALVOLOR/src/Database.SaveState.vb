' Writes device and zone irrigation state to the selected database backend by building SQL text
' with FastString and running it through ExecuteCommand and ExecuteScalar. Each writer does an
' upsert: it either runs an UPDATE and inserts a bare key row when nothing matched, or counts rows
' for the device code first and then picks INSERT or UPDATE. SaveState and SaveStart walk the zone
' arrays up to rtiZoneUbound and call the per-zone writers, reading area values through each
' zone's area index. SetDatabaseType sets gSQL and the Use flags, which the statement builders
' read through arrLEFT, arrRIGHT, arrTRUE and arrFALSE, so the backend must be chosen before any
' save builds a statement. The file also makes a file-copy backup and provides readers that give
' defaults for missing record fields.
Imports System
Imports Microsoft.VisualBasic
Imports MySql.Data.MySqlClient
Imports Mono.Data.Sqlite

Partial Module Database

#Region "Device Writing"
    ' Save Device Info
    Public Sub SaveDeviceToDB(ByVal sDC As String)
        Try
            ' Device rows are written only when rtbParentIsStandAlone is set; otherwise the call
            ' does nothing.
            If Not rtbParentIsStandAlone Then Exit Sub

            ' A result above -1 counts as found, and that value is then used as the index for
            ' hs.GetDevice.
            Dim intDevice As Integer = hs.DeviceExists(sDC)
            Dim dv As Device
            If intDevice > -1 Then
                dv = hs.GetDevice(intDevice)
            Else
                ' The missing device is logged only with debug logging on; rtbHWInitialized picks
                ' the blinking or non-blinking log writer. Either way the method returns without
                ' writing anything.
                If rtbDebugLog Then
                    If rtbHWInitialized Then
                        hsWritelog("dalraTo Debug", "SaveDeviceToDB unable to locate device " & sDC)
                    Else
                        hsWritelogNoBlink("dalraTo", "SaveDeviceToDB unable to locate device " & sDC)
                    End If
                End If
                Exit Sub
            End If

            Dim strSQL As String

            ' Builds a single UPDATE that sets every column from the live device. Each column name
            ' is wrapped in the arrLEFT and arrRIGHT strings for the backend indexed by gSQL. Text
            ' values are quoted with embedded Quote characters doubled, so a device code
            ' containing a quote stays inside its literal.
            Using sb As New FastString
                With sb
                    .Add("UPDATE tblDevice SET ")
                    ' The DC column is set to the same code the WHERE clause matches, so a matched
                    ' row keeps its key.
                    .Add(arrLEFT(gSQL))
                    .Add("DC")
                    .Add(arrRIGHT(gSQL))
                    .Add("=")
                    .Add(Quote)
                    .Add(Replace(sDC, Quote, Quote & Quote))
                    .Add(Quote)
                    .Add(",")

                    .Add(arrLEFT(gSQL))
                    .Add("Location")
                    .Add(arrRIGHT(gSQL))
                    .Add("=")
                    .Add(Quote)
                    .Add(Replace(dv.Location, Quote, Quote & Quote))
                    .Add(Quote)
                    .Add(",")

                    .Add(arrLEFT(gSQL))
                    .Add("Name")
                    .Add(arrRIGHT(gSQL))
                    .Add("=")
                    .Add(Quote)
                    .Add(Replace(dv.name, Quote, Quote & Quote))
                    .Add(Quote)
                    .Add(",")

                    .Add(arrLEFT(gSQL))
                    .Add("Status")
                    .Add(arrRIGHT(gSQL))
                    .Add("=")
                    .Add(dv.DeviceStatus)
                    .Add(",")

                    .Add(arrLEFT(gSQL))
                    .Add("Value")
                    .Add(arrRIGHT(gSQL))
                    .Add("=")
                    .Add(dv.DeviceValue)
                    .Add(",")

                    .Add(arrLEFT(gSQL))
                    .Add("LastChange")
                    .Add(arrRIGHT(gSQL))
                    .Add("=")
                    ' Dates are formatted by StdTime and enclosed in Pound on both sides, the same
                    ' form used for every date in this file.
                    .Add(Pound)
                    .Add(StdTime(dv.DeviceLastChange))
                    .Add(Pound)
                    .Add(",")

                    .Add(arrLEFT(gSQL))
                    .Add("String")
                    .Add(arrRIGHT(gSQL))
                    .Add("=")
                    .Add(Quote)
                    .Add(Replace(dv.DeviceString, Quote, Quote & Quote))
                    .Add(Quote)

                    ' The WHERE clause uses a bare DC column name with no arrLEFT or arrRIGHT
                    ' wrapping, unlike the SET list.
                    .Add(" WHERE (DC=")
                    .Add(Quote)
                    .Add(Replace(sDC, Quote, Quote & Quote))
                    .Add(Quote)
                    .Add(")")
                    strSQL = .Value
                    .Dispose()
                End With
            End Using

            ' Test to see if it existed before
            Dim lIndex As Integer = ExecuteCommand(strSQL)
            ' ExecuteCommand's result is read as the affected-row count. Zero means no row had
            ' this DC, so a row holding only the key is inserted and the same UPDATE is run again
            ' to fill the rest. If the insert does not report exactly 1 row, the data is not
            ' written.
            If lIndex = 0 Then
                ' Insert device DC
                lIndex = ExecuteCommand("INSERT INTO tblDevice(DC) VALUES (" & Quote & Replace(sDC, Quote, Quote & Quote) & Quote & ")")
                If lIndex = 1 Then      ' One record inserted so retry insert of data
                    ExecuteCommand(strSQL)
                End If
            End If

            ' The success message is logged only when debug logging is on and the hardware is
            ' initialized.
            If rtbDebugLog Then
                If rtbHWInitialized Then
                    hsWritelog("dalraTo Debug", "SaveDeviceToDB " & sDC & ", Name=" & dv.name & ", LastChange=" & dv.DeviceLastChange)
                End If
            End If

            dv = Nothing

        Catch ex As Exception
            ' Errors are logged only when debug logging is on. Otherwise a failed save leaves no
            ' trace.
            If rtbDebugLog Then
                If rtbHWInitialized Then
                    hsWritelogNoBlinkEx("dalraTo", "SaveDeviceToDB " & sDC, ex.Message)
                Else
                    hsWritelogNoBlinkEx("dalraTo", "SaveDeviceToDB " & sDC, ex.Message)
                End If
            End If
        End Try
    End Sub
    ' This is done to write the publics to the database on close
    Public Sub SaveStateToDB(ByVal sDC As String, ByVal rtbZoneWateredToday As Boolean, ByVal dZoneAutoTime As Date, _
                            ByVal rtbZoneManualEnable As Boolean, ByVal rtbZoneAutoDisable As Boolean, _
                            ByVal rtiZoneMaxCycles As Short, ByVal rtiZoneRunTime As Short, _
                            ByVal iRoundRobin As Short, ByVal iSyring As Short, ByVal bCarryover As Boolean, _
                            ByVal iZoneWaterReadingHour As Integer, ByVal rtbZoneFlowNotified As Boolean, _
                            ByVal rtiZoneWaterUseToday As Integer, ByVal rtiZoneFertUseToday As Integer, _
                            ByVal iZoneFertReadingHour As Integer, ByVal rtbZoneMinDaysRoundRobin As Boolean, _
                            ByVal rtiZoneWaterUseHour As Integer, ByVal rtbZoneAutoWateredToday As Boolean, _
                            ByVal rtiZoneAutoRunTime As Short, ByVal rtnZoneMoistureIncrement As Single, _
                            ByVal rtiZoneCarryoverTimeSlot As Short, ByVal rtdAreaMasterRoundRobinTime As Date, _
                            ByVal rtdAreaMasterInterZoneTime As Date, ByVal bUnused As Boolean, _
                            ByVal rtiAreaDelayedETStartState As Short)
        ' Errors from any step are logged under SaveStateToDB and are not rethrown. This lets
        ' SaveState move on to the next zone.
        Try
            ' Test to see if it existed before
            Dim obj As Object = ExecuteScalar("SELECT COUNT(*) FROM tblState WHERE DC=" & Quote & Replace(sDC, Quote, Quote & Quote) & Quote)
            Dim lIndex As Integer
            If Not IsDBNull(obj) Then
                lIndex = CInt(obj)
            Else
                lIndex = 0
            End If

            If lIndex = 0 Then
                ' No row exists, so every column is inserted at once. The column list and the
                ' value list match only by position, so adding or reordering a column means
                ' changing both lists in the same order.
                Using sb As New FastString
                    With sb
                        .Add("INSERT INTO ")
                        .Add("tblState")
                        .Add("(")
                        .Add("DC")
                        .Add(",WateredToday")
                        .Add(",AutoTime")
                        .Add(",ManualEnable")
                        .Add(",AutoDisable")
                        .Add(",MaxCycles")
                        .Add(",RunTime")
                        .Add(",RoundRobin")
                        .Add(",Syring")
                        .Add(",Carryover")
                        ' SampleDate takes the current time rather than a parameter, so each save
                        ' stamps the row.
                        .Add(",SampleDate")
                        .Add(",Water")
                        .Add(",FlowMax")
                        .Add(",WaterMeter")
                        .Add(",Fert")
                        .Add(",FertHour")
                        .Add(",MinDaysRoundRobin")
                        .Add(",WaterMeterHour")
                        .Add(",AutoWateredToday")
                        .Add(",AutoRunTime")
                        .Add(",MoistureIncrement")
                        .Add(",CarryoverTimeSlot")
                        .Add(",AreaRoundRobinTime")
                        .Add(",AreaInterZoneTime")
                        .Add(",AreaTimePassed")
                        .Add(",DelayedETState")
                        .Add(") VALUES (")
                        .Add(Quote)
                        .Add(Replace(sDC, Quote, Quote & Quote))
                        .Add(Quote)
                        .Add(",")
                        ' SQLBoolean turns each flag into the backend's own true or false literal
                        ' taken from arrTRUE or arrFALSE.
                        .Add(SQLBoolean(rtbZoneWateredToday))
                        .Add(",")
                        .Add(Pound)
                        .Add(StdTime(dZoneAutoTime))
                        .Add(Pound)
                        .Add(",")
                        .Add(SQLBoolean(rtbZoneManualEnable))
                        .Add(",")
                        .Add(SQLBoolean(rtbZoneAutoDisable))
                        .Add(",")
                        .Add(rtiZoneMaxCycles.ToString)
                        .Add(",")
                        .Add(rtiZoneRunTime.ToString)
                        .Add(",")
                        .Add(iRoundRobin.ToString)
                        .Add(",")
                        .Add(iSyring.ToString)
                        .Add(",")
                        .Add(SQLBoolean(bCarryover))
                        .Add(",")
                        .Add(Pound)
                        .Add(StdTime(Now))
                        .Add(Pound)
                        .Add(",")
                        .Add(iZoneWaterReadingHour.ToString)
                        .Add(",")
                        .Add(SQLBoolean(rtbZoneFlowNotified))
                        .Add(",")
                        .Add(rtiZoneWaterUseToday.ToString)
                        .Add(",")
                        .Add(rtiZoneFertUseToday.ToString)
                        .Add(",")
                        .Add(iZoneFertReadingHour.ToString)
                        .Add(",")
                        .Add(SQLBoolean(rtbZoneMinDaysRoundRobin))
                        .Add(",")
                        .Add(rtiZoneWaterUseHour.ToString)
                        .Add(",")
                        .Add(SQLBoolean(rtbZoneAutoWateredToday))
                        .Add(",")
                        .Add(rtiZoneAutoRunTime.ToString)
                        .Add(",")
                        ' The moisture increment is stored as an integer scaled by 10000. For
                        ' example, 0.25 becomes 2500. Any value above 100 is stored as 1000000
                        ' instead of being scaled, so the multiplied result stays within the range
                        ' CInt can hold.
                        If rtnZoneMoistureIncrement > 100 Then
                            .Add(1000000.ToString)
                        Else
                            .Add(CInt(rtnZoneMoistureIncrement * 10000).ToString)
                        End If
                        .Add(",")
                        .Add(rtiZoneCarryoverTimeSlot.ToString)
                        .Add(",")
                        .Add(Pound)
                        .Add(StdTime(rtdAreaMasterRoundRobinTime))
                        .Add(Pound)
                        .Add(",")
                        .Add(Pound)
                        .Add(StdTime(rtdAreaMasterInterZoneTime))
                        .Add(Pound)
                        .Add(",")
                        ' AreaTimePassed is always written as false, matching the
                        ' SQLBoolean(False) used in the UPDATE branch.
                        .Add(arrFALSE(gSQL))
                        .Add(",")
                        .Add(rtiAreaDelayedETStartState.ToString)
                        .Add(")")

                        ExecuteCommand(.Value)
                        .Dispose()
                    End With
                End Using
            Else
                ' When the row exists, all state columns except DC are overwritten with the same
                ' values and scaling as the INSERT.
                Using sb2 As New FastString
                    With sb2
                        .Add("UPDATE ")
                        .Add("tblState")
                        .Add(" SET ")

                        .Add("WateredToday=")
                        .Add(SQLBoolean(rtbZoneWateredToday))
                        .Add(",AutoTime=")
                        .Add(Pound)
                        .Add(StdTime(dZoneAutoTime))
                        .Add(Pound)

                        .Add(",ManualEnable=")
                        .Add(SQLBoolean(rtbZoneManualEnable))
                        .Add(",AutoDisable=")
                        .Add(SQLBoolean(rtbZoneAutoDisable))
                        .Add(",MaxCycles=")
                        .Add(rtiZoneMaxCycles.ToString)
                        .Add(",RunTime=")
                        .Add(rtiZoneRunTime.ToString)
                        .Add(",RoundRobin=")
                        .Add(iRoundRobin.ToString)
                        .Add(",Syring=")
                        .Add(iSyring.ToString)
                        .Add(",Carryover=")
                        .Add(SQLBoolean(bCarryover))
                        .Add(",SampleDate=")
                        .Add(Pound)
                        .Add(StdTime(Now))
                        .Add(Pound)
                        .Add(",Water=")
                        .Add(iZoneWaterReadingHour.ToString)
                        .Add(",FlowMax=")
                        .Add(SQLBoolean(rtbZoneFlowNotified))
                        .Add(",WaterMeter=")
                        .Add(rtiZoneWaterUseToday.ToString)
                        .Add(",Fert=")
                        .Add(rtiZoneFertUseToday.ToString)
                        .Add(",FertHour=")
                        .Add(iZoneFertReadingHour.ToString)
                        .Add(",MinDaysRoundRobin=")
                        .Add(SQLBoolean(rtbZoneMinDaysRoundRobin))
                        .Add(",WaterMeterHour=")
                        .Add(rtiZoneWaterUseHour.ToString)
                        .Add(",AutoWateredToday=")
                        .Add(SQLBoolean(rtbZoneAutoWateredToday))
                        .Add(",AutoRunTime=")
                        .Add(rtiZoneAutoRunTime.ToString)
                        .Add(",MoistureIncrement=")
                        ' This uses the same clamp and times-10000 scaling as the INSERT branch.
                        ' The two must stay identical so a row reads back the same whichever
                        ' branch wrote it.
                        If rtnZoneMoistureIncrement > 100 Then
                            .Add(1000000.ToString)
                        Else
                            .Add(CInt(rtnZoneMoistureIncrement * 10000).ToString)
                        End If
                        .Add(",CarryoverTimeSlot=")
                        .Add(rtiZoneCarryoverTimeSlot.ToString)

                        .Add(",AreaRoundRobinTime=")
                        .Add(Pound)
                        .Add(StdTime(rtdAreaMasterRoundRobinTime))
                        .Add(Pound)
                        .Add(",AreaInterZoneTime=")
                        .Add(Pound)
                        .Add(StdTime(rtdAreaMasterInterZoneTime))
                        .Add(Pound)
                        .Add(",AreaTimePassed=")
                        .Add(SQLBoolean(False))

                        .Add(",DelayedETState=")
                        .Add(rtiAreaDelayedETStartState.ToString)

                        .Add(" WHERE DC=")
                        .Add(Quote)
                        .Add(Replace(sDC, Quote, Quote & Quote))
                        .Add(Quote)

                        ExecuteCommand(.Value)
                        .Dispose()
                    End With
                End Using
            End If
        Catch ex As Exception
            ' Failures here are always logged, unlike SaveDeviceToDB, which logs only with debug
            ' logging on.
            hsWritelogEx("dalraTo", "SaveStateToDB", ex.Message)
        End Try
    End Sub

#End Region
#Region "Write Start and Saves"
    ' This is done to write the start times to the database; either current or minimum: 
    '   preserving restart status
    Public Sub SaveStart()
        ' Walks every zone and writes only its area's delayed-ET start state. A zone with a
        ' negative area index gets 0. Nothing happens when rtiZoneUbound is -1.
        Try
            Dim iArea As Short
10:         If rtiZoneUbound > -1 Then
20:             For n As Short = 0 To rtiZoneUbound
30:                 iArea = rtiZoneArea(n)
40:                 If iArea >= 0 Then
50:                     SaveStartToDB(rtsZoneDeviceCode(n), rtiAreaDelayedETStartState(iArea))
60:
                    Else
70:                     SaveStartToDB(rtsZoneDeviceCode(n), 0)
80:
                    End If
90:
                Next n
100:
            End If
        Catch ex As Exception
            hsWritelogEx("dalraTo", "SaveStart", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Makes sure a tblState row exists for the device code and records the delayed-ET start state,
    ''' without changing the other saved zone state.
    ''' </summary>
    Public Sub SaveStartToDB(ByVal sDC As String, ByVal rtiAreaDelayedETStartState As Short)
        Try
            ' Test to see if it existed before
            Dim obj As Object = ExecuteScalar("SELECT COUNT(*) FROM tblState WHERE DC=" & Quote & Replace(sDC, Quote, Quote & Quote) & Quote)
            Dim lIndex As Integer
            If Not IsDBNull(obj) Then
                lIndex = CInt(obj)
            Else
                lIndex = 0
            End If

            ' A new row gets only DC, a fixed AutoTime literal and DelayedETState. The other
            ' columns are left to the table's defaults.
            If lIndex = 0 Then
                Using sb As New FastString
                    With sb
                        .Add("INSERT INTO ")
                        .Add("tblState")
                        .Add("(")
                        .Add("DC")
                        .Add(",AutoTime")
                        .Add(",DelayedETState")
                        .Add(") VALUES (")
                        .Add(Quote)
                        .Add(Replace(sDC, Quote, Quote & Quote))
                        .Add(Quote)
                        .Add(",")
                        .Add(Pound)
                        .Add(StdTime(#1/1/2500#))
                        .Add(Pound)
                        .Add(",")
                        .Add(rtiAreaDelayedETStartState.ToString)
                        .Add(")")
                        ExecuteCommand(.Value)
                        .Dispose()
                    End With
                End Using
            Else
                ' For an existing row, only DelayedETState changes, so values saved earlier by
                ' SaveStateToDB are kept.
                Using sb2 As New FastString
                    With sb2
                        .Add("UPDATE ")
                        .Add("tblState")
                        .Add(" SET ")

                        .Add("DelayedETState=")
                        .Add(rtiAreaDelayedETStartState.ToString)
                        .Add(" WHERE DC=")
                        .Add(Quote)
                        .Add(Replace(sDC, Quote, Quote & Quote))
                        .Add(Quote)
                        ExecuteCommand(.Value)
                        .Dispose()
                    End With
                End Using
            End If
        Catch ex As Exception
            hsWritelogEx("dalraTo", "SaveStartToDB", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Reads the saved RunTime for a device as text. When the query gives DBNull or Nothing, the
    ''' result is "0", so callers always get a string to convert.
    ''' </summary>
    Public Function GetRunTimeFromDB(ByVal sDC As String) As String
        Dim obj As Object = ExecuteScalar("Select RunTime FROM tblState WHERE DC=" & Quote & Replace(sDC, Quote, Quote & Quote) & Quote)
        If IsDBNull(obj) Then
            GetRunTimeFromDB = "0"
        ElseIf obj Is Nothing Then
            GetRunTimeFromDB = "0"
        Else
            GetRunTimeFromDB = CStr(obj)
        End If
    End Function
    ' This is done to write the publics to the database
    Public Sub SaveState()
        Dim bTryAgain As Boolean = True

        ' An exception from any zone is logged and the loop ends, so later zones are not saved
        ' by this call.
        ' SaveStateToDB catches its own errors, so an exception here comes from reading the zone
        ' and area arrays.
        While bTryAgain
            Try
                ' When the zone area array is Nothing, the zone arrays are not set up, so there is
                ' nothing to save.
                If rtiZoneArea Is Nothing Then Exit Sub

                Dim iArea As Short

                ' Each zone from 0 to rtiZoneUbound is saved with its own values plus the
                ' round-robin time, inter-zone time and delayed-ET state of its area.
                For n As Short = 0 To rtiZoneUbound
                    iArea = rtiZoneArea(n)
                    ' An area index below 0 or above 7 falls back to area 0 before it is used to
                    ' index the area arrays. For example, a zone with area -1 is saved with area
                    ' 0's times.
                    If iArea < 0 Or iArea > 7 Then iArea = 0
                    SaveStateToDB(rtsZoneDeviceCode(n), rtbZoneWateredToday(n), dZoneAutoTime(n), rtbZoneManualEnable(n), rtbZoneAutoDisable(n), _
                        rtiZoneMaxCycles(n), rtnZoneRunTime(n), rtiZoneRoundRobinCount(n), rtiZoneSyringDone(n), rtbZoneCarryover(n), _
                        rtiZoneWaterMeterReadingHour(n), rtbZoneFlowNotified(n), rtiZoneWaterUseToday(n), rtiZoneFertUseToday(n), _
                        rtiZoneFertMeterReadingHour(n), rtbZoneMinDaysRoundRobin(n), rtiZoneWaterUseHour(n), _
                        rtbZoneAutoWateredToday(n), rtnZoneAutoRunTime(n), rtnZoneMoistureIncrement(n), rtiZoneCarryoverTimeSlot(n), _
                        rtdAreaMasterRoundRobinTime(iArea), rtdAreaMasterInterZoneTime(iArea), False, rtiAreaDelayedETStartState(iArea))
                Next n

                ' A full pass clears the flag, and the catch clears it too, so the loop body runs
                ' once per call.
                bTryAgain = False
            Catch ex As Exception
                hsWritelogEx("dalraTo", "SaveState", ex.Message)
                bTryAgain = False
            End Try
        End While


    End Sub
    ''' <summary>
    ''' Returns the true or false literal for the current backend by indexing arrTRUE or arrFALSE
    ''' with gSQL. The result is only correct after SetDatabaseType has set gSQL.
    ''' </summary>
    Private Function SQLBoolean(ByVal b As Boolean) As String
        If b Then Return arrTRUE(gSQL) Else Return arrFALSE(gSQL)

    End Function
#End Region
#Region "Database Backup"
    ''' <summary>
    ''' Keeps a copy of a file database (Access or SQLite) in the program's Backup folder, made
    ''' again once the copy there is 3 or more days old. With bRename the copy it replaces is kept
    ''' as the same name plus ".bak". The server databases (SQL Server, MySQL) are left to the
    ''' server.
    ''' </summary>
    Public Sub BackupDB(ByVal bRename As Boolean)
        Try
            ' SQL Server and MySQL databases are skipped, and so is a missing database file, so
            ' only a file database that exists is copied.
            If UseSQL Or UseMySQL Then Exit Sub
            If Not IO.File.Exists(gTemperatureDatabase) Then Exit Sub
            Dim sBackup As String = gDataPath & Slash & "Backup" & Slash & IO.Path.GetFileName(gTemperatureDatabase)
            If IO.File.Exists(sBackup) Then
                ' DateDiff counts whole calendar days from the backup's write time. A backup
                ' written 2 days ago is left alone, and one from 3 days ago is replaced.
                If DateDiff(DateInterval.Day, IO.File.GetLastWriteTime(sBackup), Now) < 3 Then Exit Sub
                If bRename Then
                    ' The old .bak is deleted first because File.Move fails when the target
                    ' already exists.
                    If IO.File.Exists(sBackup & ".bak") Then IO.File.Delete(sBackup & ".bak")
                    IO.File.Move(sBackup, sBackup & ".bak")
                End If
            End If
            ' The overwrite flag lets the copy replace the backup when bRename is off and the old
            ' file was not moved aside.
            IO.File.Copy(gTemperatureDatabase, sBackup, True)
            ' The copy takes the source's write time; the backup's own time dates the next one.
            IO.File.SetLastWriteTime(sBackup, Now)
        Catch ex As Exception
            hsWritelogEx("dalraTo", "BackupDB " & gTemperatureDatabase, ex.Message)
        End Try
    End Sub
#End Region
    ''' <summary>
    ''' Maps the setting "3" to SQLite (gSQL 3), "2" to MySQL (gSQL 2) and "1" to SQL Server (gSQL
    ''' 1). Any other value, including an empty string, gives gSQL 0 with all three Use flags false,
    ''' which BackupDB treats as a file database.
    ''' </summary>
    Public Sub SetDatabaseType(ByVal s As String)
        UseSQLite = (s = "3")
        If UseSQLite Then
            ' Under SQLite, the sample-date expression is wrapped in DateTime() for queries that
            ' use gSQLSampleDate. The other backends use the bare column.
            gSQLSampleDate = "DateTime(SampleDate)"
            gSQL = 3
            UseSQL = False
            UseMySQL = False
        Else
            UseSQL = (s = "1")
            UseMySQL = (s = "2")
            gSQLSampleDate = "SampleDate"
            If UseMySQL Then
                gSQL = 2
            ElseIf UseSQL Then
                gSQL = 1
            Else
                gSQL = 0
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns vDefault when the record is Nothing or IsDBEmpty reports the field empty. Otherwise
    ''' the field's text is parsed back with CDate, so it must be text CDate can read under the
    ''' current culture.
    ''' </summary>
    Public Function DateNotNull(ByVal rst As Object, ByVal sField As String, ByVal vDefault As Date) As Date
        If rst Is Nothing Then
            Return vDefault
        ElseIf IsDBEmpty(rst, sField) Then
            Return vDefault
        Else
            Return CDate(rst(sField).ToString)
        End If
    End Function
    ''' <summary>
    ''' Uses the same default rule as DateNotNull. The field's text goes through CBool, so "True" or
    ''' "False" converts, and text CBool cannot parse throws to the caller.
    ''' </summary>
    Public Function BooleanNotNull(ByVal rst As Object, ByVal sField As String, ByVal vDefault As Boolean) As Boolean
        If rst Is Nothing Then
            Return vDefault
        ElseIf IsDBEmpty(rst, sField) Then
            Return vDefault
        Else
            Return CBool(rst(sField).ToString)
        End If
    End Function
    ''' <summary>
    ''' Uses the same default rule, but converts the field value directly with CInt. A fractional
    ''' value is rounded to the nearest even integer, so 2.5 gives 2 and 3.5 gives 4.
    ''' </summary>
    Public Function IntegerNotNull(ByVal rst As Object, ByVal sField As String, ByVal vDefault As Integer) As Integer
        If rst Is Nothing Then
            Return vDefault
        ElseIf IsDBEmpty(rst, sField) Then
            Return vDefault
        Else
            Return CInt(rst(sField))
        End If
    End Function
End Module
