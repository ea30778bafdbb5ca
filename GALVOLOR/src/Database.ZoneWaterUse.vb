' Logs a warning when a zone used much more water yesterday than usual. For each configured zone,
' the sub builds SQL against tblWater on one open connection per call. It compares yesterday's
' total with a baseline taken over the area's leak-window days before yesterday, and the baseline
' is raised by the area's leak percentage. Four branches do the same job for SQLite, SQL Server,
' MySQL and OleDb. The first three put the per-day baseline in a view named qryWater, which is
' dropped and rebuilt for each zone before it is averaged. The OleDb branch queries directly and
' divides water by the spread of a cumulative column in tblSprinklers, so it compares rates. Zone,
' area, device and threshold settings all come from the shared RTData arrays.
Imports MySql.Data.MySqlClient
Imports Mono.Data.Sqlite

Imports System.Data.SqlClient
Imports System.Data.OleDb

Partial Module Database

#Region "Check Zone Water Use Exceeds Average"

    ''' <summary>
    ''' Takes no arguments. Its inputs are RTData, the database globals and the clock via Now, and
    ''' its only output is hsWritelog calls, at most one per zone. The locals are shared by all
    ''' zones, and each branch assigns the values a zone needs before reading them.
    ''' </summary>
    Public Sub CheckZoneWaterUse()

        Dim nZone As Short
        Dim nArea As Short
        Dim dtBeginThisPeriod As DateTime
        Dim dtBeginlastPeriod As DateTime
        Dim sDevice As String
        Dim sDatePartsGrp As String
        Dim sCommand As String
        Dim sSQL As String
        Dim sSQLAverage As String
        Dim sQuery As String
        Dim sColumnWaterFlowName As String
        ' In the SQLite, SQL Server and MySQL branches this is the mean of the nonzero daily
        ' totals in the baseline window. In the OleDb branch it first holds the plain total over
        ' that window and is only turned into a rate by dividing by the spread below.
        Dim dWaterAreaThisAverage As Double
        Dim dWaterAreaThisPeriod As Double
        Dim sColumnMinName As String
        ' The Min and Max values, for yesterday (This) and for the baseline window (Last), are the
        ' smallest and largest readings of the cumulative column in tblSprinklers. Only the OleDb
        ' branch reads or writes them.
        Dim dWaterZoneMinThis As Double
        Dim dWaterZoneMaxThis As Double
        Dim dWaterZoneMinLast As Double
        Dim dWaterZoneMaxLast As Double
        ' Holds the largest-minus-smallest spread of the cumulative tblSprinklers column, for the
        ' baseline window first and then for yesterday. Only the OleDb branch uses it.
        Dim dDeltaDays As Double
        Dim dWaterZoneThisAverage As Double
        Dim dWaterZoneThisPeriod As Double
        ' The check runs only when RTData reports version 2. Any other value returns at once,
        ' before a connection is opened.
        If Not RTData.rtiVersion = 2 Then Return
        ' A blank entry at index 8 of rtsAreaWaterMeter also skips the whole check, so no zone is
        ' tested until that entry is filled.
        If RTData.rtsAreaWaterMeter(8) = "" Then Return
        ' Averages column S of the qryWater view. Each row of the view is one day's nonzero total,
        ' so the result is the mean daily use over baseline days that had any flow. An empty view
        ' gives NULL, which the readers below turn into 0.
        sSQLAverage = "SELECT avg(S) FROM qryWater"

        ' Midnight at the start of today. Readings from yesterday's midnight up to this point are
        ' the period tested, and the baseline ends before yesterday.
        dtBeginThisPeriod = DateSerial(Now.Year, Now.Month, Now.Day)
        ' Midnight at the start of yesterday. This is the lower bound of the tested period and the
        ' upper bound of the baseline window.
        dtBeginlastPeriod = DateAdd(DateInterval.Day, -1, dtBeginThisPeriod)
        ' Exactly one branch runs. The flags are checked in this order: UseSQLite, then UseSQL,
        ' then UseMySQL, with OleDb as the fallback. Once a flag is True, the later ones are not
        ' looked at.
        If UseSQLite Then
            ' Groups rows by calendar day with SQLite's DATE function, so readings taken at
            ' different times on one day fall into the same group.
            sDatePartsGrp = "DATE(SampleDate)"
            ' IF EXISTS lets the drop succeed even when no qryWater view exists yet on this
            ' connection, such as for the first zone.
            sCommand = "DROP VIEW IF EXISTS qryWater"
            Using cnn As New SqliteConnection
                ' Joins the shared provider prefix and database path, then adds version, pooling
                ' and full-sync settings. The single connection serves every zone in the loop. The
                ' temporary view needs this, because it is visible only on the connection that
                ' created it.
                cnn.ConnectionString = DBProvider & gTemperatureDatabase & ";Version=3;Pooling=True;Max Pool Size=100;Synchronous=Full"
                cnn.Open()
                Using fstZones As New FastString
                    ' Walks every zone slot from 0 to rtiZoneUbound inclusive. Slots with a
                    ' negative area or a blank device code are skipped without any query.
                    For nZone = 0 To RTData.rtiZoneUbound
                        ' The area index selects the area's leak-day count and leak percentage for
                        ' this zone. A negative value skips the zone.
                        nArea = RTData.rtiZoneArea(nZone)
                        If nArea >= 0 Then
                            sDevice = RTData.rtsZoneDeviceCode(nZone)
                            If Not sDevice = "" Then
                                ' Builds the flow column name. The encoded device is padded with
                                ' WaterFlow and underscores, cut to 16 characters, then prefixed
                                ' with "a" and suffixed with "N", giving 18 characters. For
                                ' example, an encoded value of X1 yields aX1WaterFlow_____N. An
                                ' encoded value of 16 or more characters loses the WaterFlow text
                                ' entirely. The padding alone is 24 characters, so Substring(0,
                                ' 16) always has enough text.
                                sColumnWaterFlowName = "a" & (EncodeDevice(sDevice) & "WaterFlow_______________").Substring(0, 16) & "N"
                                Using fst As New FastString
                                    With fst
                                        ' The baseline query returns one row per day holding that
                                        ' day's total flow for this zone. It is limited to the
                                        ' stretch from the leak window's start up to yesterday's
                                        ' midnight.
                                        .Add("SELECT ")
                                        .Add("Sum(")
                                        .Add(sColumnWaterFlowName)
                                        .Add(") as S")
                                        .Add(" FROM ")
                                        .Add("tblWater")
                                        .Add(" WHERE ((")
                                        ' The upper bound is yesterday's midnight, which keeps
                                        ' yesterday's own readings out of the baseline they are
                                        ' compared with.
                                        .Add(SQLDateWhereLT(dtBeginlastPeriod))
                                        .Add(") AND (")
                                        ' The lower bound is today's midnight moved back by the
                                        ' area's leak-day count. With 7 leak days, the window runs
                                        ' from 7 days before today's midnight up to yesterday's
                                        ' midnight, so it spans about six days of history. A count
                                        ' of 0 puts the lower bound at today's midnight, after the
                                        ' upper bound, which leaves the window empty.
                                        .Add(SQLDateWhereGT(DateAdd(DateInterval.Day, -1 * RTData.rtnAreaWaterLeakDays(nArea), dtBeginThisPeriod)))
                                        ' Grouping by the day expression turns the baseline into
                                        ' daily totals, so the AVG over the view is a per-day mean
                                        ' rather than a per-reading mean.
                                        .Add(")) GROUP BY ")
                                        .Add(sDatePartsGrp)
                                        ' HAVING drops days whose total is zero, so days without
                                        ' watering do not pull the mean down. For example, daily
                                        ' totals of 300, 0 and 100 average to 200, not about 133.
                                        .Add(" HAVING ")
                                        .Add("(Sum(")
                                        .Add(sColumnWaterFlowName)
                                        .Add(")<>0)")
                                        sSQL = .Value
                                        .Dispose()
                                    End With
                                End Using

                                '' Delete
                                Try
                                    ' Removes the qryWater view left by the previous zone so it
                                    ' can be rebuilt with this zone's column. Any error is
                                    ' swallowed, and control still moves on to the CREATE below.
                                    Using SQLCommand As New SqliteCommand(sCommand, cnn)
                                        SQLCommand.ExecuteNonQuery()
                                        SQLCommand.Dispose()
                                    End Using
                                Catch ex As Exception
                                End Try

                                ' Everything from creating the view to writing the log sits in one
                                ' Try. An error in any step, such as a missing column, ends only
                                ' this zone's check, without a log line, and the loop goes on.
                                Try
                                    Using fst As New FastString
                                        With fst
                                            ' A temporary view holds the per-day baseline rows, so
                                            ' the fixed AVG text in sSQLAverage can be reused for
                                            ' every zone without being rebuilt.
                                            .Add("CREATE TEMPORARY VIEW ")
                                            .Add("qryWater")
                                            .Add(" AS ")
                                            .Add(sSQL)
                                            sQuery = .Value
                                            Using SQLCommand As New SqliteCommand(.Value, cnn)
                                                SQLCommand.ExecuteNonQuery()
                                                SQLCommand.Dispose()
                                            End Using
                                            .Dispose()
                                        End With
                                    End Using

                                    ' Must run after the CREATE. Before it, qryWater is missing or
                                    ' still describes the previous zone's column.
                                    Using SQLCommand1 As New SqliteCommand(sSQLAverage, cnn)
                                        Dim v1 As Object = SQLCommand1.ExecuteScalar
                                        ' A NULL average (no nonzero days in the window) and a
                                        ' missing result both become 0. That makes the limit 0, so
                                        ' any positive use yesterday is logged.
                                        If IsDBNull(v1) Then
                                            dWaterAreaThisAverage = 0
                                        ElseIf v1 Is Nothing Then
                                            dWaterAreaThisAverage = 0
                                        Else
                                            dWaterAreaThisAverage = CDbl(v1)
                                        End If
                                        SQLCommand1.Dispose()
                                    End Using


                                    ' Yesterday's query sums the same column from yesterday's
                                    ' midnight to today's midnight. It is grouped by day like the
                                    ' baseline, so the two numbers are alike in kind.
                                    Using fst As New FastString
                                        With fst
                                            .Add("SELECT ")
                                            .Add("Sum(")
                                            .Add(sColumnWaterFlowName)
                                            .Add(") as S")
                                            .Add(" FROM ")
                                            .Add("tblWater")
                                            .Add(" WHERE ((")
                                            .Add(SQLDateWhereGE(dtBeginlastPeriod))
                                            .Add(") AND (")
                                            .Add(SQLDateWhereLT(dtBeginThisPeriod))
                                            .Add(")) GROUP BY ")
                                            .Add(sDatePartsGrp)
                                            sQuery = .Value
                                            .Dispose()
                                        End With
                                    End Using


                                    ' ExecuteScalar reads the first column of the first row. The
                                    ' range covers one calendar day, so there is at most one
                                    ' group, holding yesterday's total. When yesterday has no
                                    ' rows, the result is Nothing, which is why Nothing is tested
                                    ' separately from DBNull.
                                    Using SQLCommand1 As New SqliteCommand(sQuery, cnn)
                                        Dim v1 As Object = SQLCommand1.ExecuteScalar
                                        If IsDBNull(v1) Then
                                            dWaterAreaThisPeriod = 0
                                        ElseIf v1 Is Nothing Then
                                            dWaterAreaThisPeriod = 0
                                        Else
                                            dWaterAreaThisPeriod = CDbl(v1)
                                        End If
                                        SQLCommand1.Dispose()
                                    End Using
                                    ' Alert rule: yesterday's total must exceed the daily mean
                                    ' raised by the area's leak percentage. With a mean of 200 and
                                    ' a percentage of 25, the limit is 200 × 1.25 = 250. The test
                                    ' is strictly greater, so 260 is logged and 250 is not.
                                    If dWaterAreaThisPeriod > dWaterAreaThisAverage * (1 + (RTData.rtnAreaWaterLeakPercentage(nArea) * 0.01)) Then
                                        ' Eleven pieces are joined into one message. It names the
                                        ' zone's device code, the area, yesterday's total, the
                                        ' mean and the length of the leak window.
                                        Dim strResults(0 To 10) As String
                                        Dim nValue As Integer
                                        strResults(0) = "Water use for zone "
                                        strResults(1) = RTData.rtsZoneDeviceCode(nZone)
                                        strResults(2) = " in Area "
                                        ' The area is shown counting from 1, so internal area 0
                                        ' appears as Area 1.
                                        nValue = nArea + 1
                                        strResults(3) = nValue.ToString
                                        strResults(4) = " was "
                                        strResults(5) = dWaterAreaThisPeriod.ToString
                                        strResults(6) = " and Average has been "
                                        strResults(7) = dWaterAreaThisAverage
                                        strResults(8) = " over past "
                                        strResults(9) = RTData.rtnAreaWaterLeakDays(nArea).ToString
                                        strResults(10) = " days"
                                        ' Passes the fixed tag dalraTo and the message to
                                        ' hsWritelog. No state is kept between calls, so while
                                        ' yesterday's data stays the same, each call logs the same
                                        ' zone again.
                                        Call hsWritelog("dalraTo", String.Concat(strResults))
                                    End If
                                Catch ex As Exception
                                End Try
                            End If
                        End If
                    Next
                End Using
            End Using
        ElseIf UseSQL Then
            ' SQL Server's day key is text in YYYYMMDD order: four year characters, then month and
            ' day padded to two digits. The padding adds 100 and keeps the last two characters, so
            ' month 3 becomes 103 and then 03.
            sDatePartsGrp = "CAST(DATEPART(YYYY, SampleDate) AS Char(4))" & _
                  "  + RIGHT(CAST(100 + DATEPART(MM, SampleDate) AS Char(3)), 2)" & _
                  "  + RIGHT(CAST(100 + DATEPART(DD, SampleDate) AS Char(3)), 2)"

            ' This DROP has no IF EXISTS, so it fails whenever qryWater is absent, for example the
            ' first time it runs against a database. The Catch around it absorbs that error.
            sCommand = "DROP VIEW qryWater"
            ' One SQL Server connection is opened for all zones and closed by the Using after the
            ' loop.
            Using cnn As New SqlConnection
                cnn.ConnectionString = DBProvider & gTemperatureDatabase
                cnn.Open()
                Using fstZones As New FastString
                    For nZone = 0 To RTData.rtiZoneUbound
                        nArea = RTData.rtiZoneArea(nZone)
                        If nArea >= 0 Then
                            sDevice = RTData.rtsZoneDeviceCode(nZone)
                            If Not sDevice = "" Then
                                ' Same 18-character column name as in the SQLite branch. The steps
                                ' below mirror that branch except for the command classes and the
                                ' kind of view.
                                sColumnWaterFlowName = "a" & (EncodeDevice(sDevice) & "WaterFlow_______________").Substring(0, 16) & "N"
                                Using fst As New FastString
                                    With fst
                                        .Add("SELECT ")
                                        .Add("Sum(")
                                        .Add(sColumnWaterFlowName)
                                        .Add(") as S")
                                        .Add(" FROM ")
                                        .Add("tblWater")
                                        .Add(" WHERE ((")
                                        .Add(SQLDateWhereLT(dtBeginlastPeriod))
                                        .Add(") AND (")
                                        .Add(SQLDateWhereGT(DateAdd(DateInterval.Day, -1 * RTData.rtnAreaWaterLeakDays(nArea), dtBeginThisPeriod)))
                                        .Add(")) GROUP BY ")
                                        .Add(sDatePartsGrp)
                                        .Add(" HAVING ")
                                        .Add("(Sum(")
                                        .Add(sColumnWaterFlowName)
                                        .Add(")<>0)")
                                        sSQL = .Value
                                        .Dispose()
                                    End With
                                End Using

                                '' Delete
                                Try
                                    ' Drops whichever qryWater exists, including one left in the
                                    ' database by an earlier call, because this view is not
                                    ' temporary.
                                    Using SQLCommand As New SqlCommand(sCommand, cnn)
                                        SQLCommand.ExecuteNonQuery()
                                        SQLCommand.Dispose()
                                    End Using
                                Catch ex As Exception
                                End Try

                                Try
                                    Using fst As New FastString
                                        With fst
                                            ' CREATE VIEW without TEMPORARY stores qryWater in the
                                            ' database itself. It remains after the sub returns
                                            ' and is replaced at the next zone or call.
                                            .Add("CREATE VIEW ")
                                            .Add("qryWater")
                                            .Add(" AS ")
                                            .Add(sSQL)
                                            sQuery = .Value
                                            Using SQLCommand As New SqlCommand(.Value, cnn)
                                                SQLCommand.ExecuteNonQuery()
                                                SQLCommand.Dispose()
                                            End Using
                                            .Dispose()
                                        End With
                                    End Using

                                    ' Reads the mean daily total from the view just created. A
                                    ' NULL or missing result becomes 0, which makes any positive
                                    ' use yesterday exceed the limit.
                                    Using SQLCommand1 As New SqlCommand(sSQLAverage, cnn)
                                        Dim v1 As Object = SQLCommand1.ExecuteScalar
                                        If IsDBNull(v1) Then
                                            dWaterAreaThisAverage = 0
                                        ElseIf v1 Is Nothing Then
                                            dWaterAreaThisAverage = 0
                                        Else
                                            dWaterAreaThisAverage = CDbl(v1)
                                        End If
                                        SQLCommand1.Dispose()
                                    End Using


                                    Using fst As New FastString
                                        With fst
                                            .Add("SELECT ")
                                            .Add("Sum(")
                                            .Add(sColumnWaterFlowName)
                                            .Add(") as S")
                                            .Add(" FROM ")
                                            .Add("tblWater")
                                            .Add(" WHERE ((")
                                            ' Yesterday runs from its midnight up to, but not
                                            ' including, today's midnight, the same bounds the
                                            ' SQLite branch uses.
                                            .Add(SQLDateWhereGE(dtBeginlastPeriod))
                                            .Add(") AND (")
                                            .Add(SQLDateWhereLT(dtBeginThisPeriod))
                                            .Add(")) GROUP BY ")
                                            .Add(sDatePartsGrp)
                                            sQuery = .Value
                                            .Dispose()
                                        End With
                                    End Using

                                    ' The grouped query yields at most one row for the single day.
                                    ' No row gives Nothing and an all-NULL sum gives DBNull, and
                                    ' both become 0.
                                    Using SQLCommand1 As New SqlCommand(sQuery, cnn)
                                        Dim v1 As Object = SQLCommand1.ExecuteScalar
                                        If IsDBNull(v1) Then
                                            dWaterAreaThisPeriod = 0
                                        ElseIf v1 Is Nothing Then
                                            dWaterAreaThisPeriod = 0
                                        Else
                                            dWaterAreaThisPeriod = CDbl(v1)
                                        End If
                                        SQLCommand1.Dispose()
                                    End Using
                                    ' Same strict test as in the SQLite branch: yesterday's total
                                    ' against the mean times one plus the percentage divided by
                                    ' 100.
                                    If dWaterAreaThisPeriod > dWaterAreaThisAverage * (1 + (RTData.rtnAreaWaterLeakPercentage(nArea) * 0.01)) Then
                                        Dim strResults(0 To 10) As String
                                        Dim nValue As Integer
                                        strResults(0) = "Water use for zone "
                                        strResults(1) = RTData.rtsZoneDeviceCode(nZone)
                                        strResults(2) = " in Area "
                                        nValue = nArea + 1
                                        strResults(3) = nValue.ToString
                                        strResults(4) = " was "
                                        strResults(5) = dWaterAreaThisPeriod.ToString
                                        strResults(6) = " and Average has been "
                                        strResults(7) = dWaterAreaThisAverage
                                        strResults(8) = " over past "
                                        strResults(9) = RTData.rtnAreaWaterLeakDays(nArea).ToString
                                        strResults(10) = " days"
                                        ' Same tag and message layout as the SQLite branch, so log
                                        ' entries look alike whatever the database.
                                        Call hsWritelog("dalraTo", String.Concat(strResults))
                                    End If
                                Catch ex As Exception
                                End Try
                            End If
                        End If
                    Next
                End Using
            End Using
        ElseIf UseMySQL Then
            ' MySQL's day key comes from DATE_FORMAT as a year-month-day string, so all readings
            ' of one calendar day share a group. The doubled quotes put literal double quotes into
            ' the SQL text.
            sDatePartsGrp = "DATE_FORMAT(SampleDate,""%Y-%m-%d"")"
            ' No IF EXISTS here either. The Catch after the drop absorbs the error when qryWater
            ' does not exist yet.
            sCommand = "DROP VIEW qryWater"
            Using cnn As New MySqlConnection
                cnn.ConnectionString = DBProvider & gTemperatureDatabase
                ' A single MySQL connection carries the drop, create and both reads for every zone
                ' in turn.
                cnn.Open()
                Using fstZones As New FastString
                    For nZone = 0 To RTData.rtiZoneUbound
                        nArea = RTData.rtiZoneArea(nZone)
                        If nArea >= 0 Then
                            sDevice = RTData.rtsZoneDeviceCode(nZone)
                            If Not sDevice = "" Then
                                ' Same column naming as the other branches, with the 16-character
                                ' cut and the a/N wrapping.
                                sColumnWaterFlowName = "a" & (EncodeDevice(sDevice) & "WaterFlow_______________").Substring(0, 16) & "N"
                                Using fst As New FastString
                                    With fst
                                        .Add("SELECT ")
                                        .Add("Sum(")
                                        .Add(sColumnWaterFlowName)
                                        .Add(") as S")
                                        .Add(" FROM ")
                                        .Add("tblWater")
                                        .Add(" WHERE ((")
                                        .Add(SQLDateWhereLT(dtBeginlastPeriod))
                                        .Add(") AND (")
                                        ' The baseline's lower bound again moves today's midnight
                                        ' back by the area's leak-day count.
                                        .Add(SQLDateWhereGT(DateAdd(DateInterval.Day, -1 * RTData.rtnAreaWaterLeakDays(nArea), dtBeginThisPeriod)))
                                        .Add(")) GROUP BY ")
                                        .Add(sDatePartsGrp)
                                        .Add(" HAVING ")
                                        .Add("(Sum(")
                                        .Add(sColumnWaterFlowName)
                                        .Add(")<>0)")
                                        sSQL = .Value
                                        .Dispose()
                                    End With
                                End Using

                                '' Delete
                                Try
                                    Using SQLCommand As New MySqlCommand(sCommand, cnn)
                                        SQLCommand.ExecuteNonQuery()
                                        SQLCommand.Dispose()
                                    End Using
                                Catch ex As Exception
                                End Try

                                Try
                                    Using fst As New FastString
                                        With fst
                                            ' As with SQL Server, the view is permanent and stays
                                            ' in the database after the sub ends.
                                            .Add("CREATE VIEW ")
                                            .Add("qryWater")
                                            .Add(" AS ")
                                            .Add(sSQL)
                                            sQuery = .Value
                                            Using SQLCommand As New MySqlCommand(.Value, cnn)
                                                SQLCommand.ExecuteNonQuery()
                                                SQLCommand.Dispose()
                                            End Using
                                            .Dispose()
                                        End With
                                    End Using

                                    ' Mean of the nonzero daily totals in the view. A NULL or
                                    ' missing result becomes 0.
                                    Using SQLCommand1 As New MySqlCommand(sSQLAverage, cnn)
                                        Dim v1 As Object = SQLCommand1.ExecuteScalar
                                        If IsDBNull(v1) Then
                                            dWaterAreaThisAverage = 0
                                        ElseIf v1 Is Nothing Then
                                            dWaterAreaThisAverage = 0
                                        Else
                                            dWaterAreaThisAverage = CDbl(v1)
                                        End If
                                        SQLCommand1.Dispose()
                                    End Using


                                    Using fst As New FastString
                                        With fst
                                            .Add("SELECT ")
                                            .Add("Sum(")
                                            .Add(sColumnWaterFlowName)
                                            .Add(") as S")
                                            .Add(" FROM ")
                                            .Add("tblWater")
                                            .Add(" WHERE ((")
                                            .Add(SQLDateWhereGE(dtBeginlastPeriod))
                                            .Add(") AND (")
                                            .Add(SQLDateWhereLT(dtBeginThisPeriod))
                                            .Add(")) GROUP BY ")
                                            .Add(sDatePartsGrp)
                                            sQuery = .Value
                                            .Dispose()
                                        End With
                                    End Using

                                    ' At most one grouped row exists for yesterday. An absent or
                                    ' NULL value becomes 0.
                                    Using SQLCommand1 As New MySqlCommand(sQuery, cnn)
                                        Dim v1 As Object = SQLCommand1.ExecuteScalar
                                        If IsDBNull(v1) Then
                                            dWaterAreaThisPeriod = 0
                                        ElseIf v1 Is Nothing Then
                                            dWaterAreaThisPeriod = 0
                                        Else
                                            dWaterAreaThisPeriod = CDbl(v1)
                                        End If
                                        SQLCommand1.Dispose()
                                    End Using
                                    ' Strict greater-than against the raised mean. A mean of 0
                                    ' means any positive total is logged.
                                    If dWaterAreaThisPeriod > dWaterAreaThisAverage * (1 + (RTData.rtnAreaWaterLeakPercentage(nArea) * 0.01)) Then
                                        Dim strResults(0 To 10) As String
                                        Dim nValue As Integer
                                        strResults(0) = "Water use for zone "
                                        strResults(1) = RTData.rtsZoneDeviceCode(nZone)
                                        strResults(2) = " in Area "
                                        nValue = nArea + 1
                                        strResults(3) = nValue.ToString
                                        strResults(4) = " was "
                                        strResults(5) = dWaterAreaThisPeriod.ToString
                                        strResults(6) = " and Average has been "
                                        strResults(7) = dWaterAreaThisAverage
                                        strResults(8) = " over past "
                                        strResults(9) = RTData.rtnAreaWaterLeakDays(nArea).ToString
                                        strResults(10) = " days"
                                        Call hsWritelog("dalraTo", String.Concat(strResults))
                                    End If
                                Catch ex As Exception
                                End Try
                            End If
                        End If
                    Next
                End Using
            End Using
        Else
            sDatePartsGrp = "Year(SampleDate)  & Month(SampleDate) & Day(SampleDate)"
            sCommand = "DROP VIEW qryWater"
            ' The OleDb branch builds no view. It sums water directly and reads a cumulative
            ' column from tblSprinklers to turn both totals into rates per unit of that column.
            Using cnn As New OleDbConnection
                cnn.ConnectionString = DBProvider & gTemperatureDatabase
                cnn.Open()
                Using fstZones As New FastString
                    ' Same zone walk and skipping rules as the other branches. Every query for a
                    ' zone runs on this one connection.
                    For nZone = 0 To RTData.rtiZoneUbound
                        nArea = RTData.rtiZoneArea(nZone)
                        If nArea >= 0 Then
                            sDevice = RTData.rtsZoneDeviceCode(nZone)
                            If Not sDevice = "" Then
                                ' Flow column name built exactly as in the other branches.
                                sColumnWaterFlowName = "a" & (EncodeDevice(sDevice) & "WaterFlow_______________").Substring(0, 16) & "N"
                                Using fst As New FastString
                                    With fst
                                        ' The baseline total has no GROUP BY, so the value read
                                        ' below is the whole window's sum, not a daily mean. It
                                        ' becomes a rate only after division by the spread.
                                        .Add("SELECT ")
                                        .Add("Sum(")
                                        .Add(sColumnWaterFlowName)
                                        .Add(") as S")
                                        .Add(" FROM ")
                                        .Add("tblWater")
                                        .Add(" WHERE ((")
                                        .Add(SQLDateWhereLT(dtBeginlastPeriod))
                                        .Add(") AND (")
                                        .Add(SQLDateWhereGT(DateAdd(DateInterval.Day, -1 * RTData.rtnAreaWaterLeakDays(nArea), dtBeginThisPeriod)))
                                        .Add("))")
                                        sSQL = .Value
                                        .Dispose()
                                    End With
                                End Using

                                '' Zone Water Flow
                                Using SQLCommand1 As New OleDbCommand(sSQL, cnn)
                                    ' No Try surrounds this branch's queries. A failing query,
                                    ' such as one on a missing column, leaves the sub with the
                                    ' exception instead of going on to the next zone.
                                    Dim v1 As Object = SQLCommand1.ExecuteScalar
                                    If IsDBNull(v1) Then
                                        dWaterAreaThisAverage = 0
                                    ElseIf v1 Is Nothing Then
                                        dWaterAreaThisAverage = 0
                                    Else
                                        dWaterAreaThisAverage = CDbl(v1)
                                    End If
                                    SQLCommand1.Dispose()
                                End Using


                                '' Zone Minutes
                                sColumnMinName = "a" & (EncodeDevice(sDevice) & "MinutesCum_______________").Substring(0, 16) & "I"
                                ' Reads the smallest value of the cumulative column for the same
                                ' device across the baseline window. That column's name is built
                                ' like the flow name but ends in I.
                                Using fst As New FastString
                                    With fst
                                        .Add("SELECT ")
                                        .Add("MIN(")
                                        .Add(sColumnMinName)
                                        .Add(") as S")
                                        .Add(" FROM ")
                                        .Add("tblSprinklers")
                                        .Add(" WHERE ((")
                                        .Add(SQLDateWhereLT(dtBeginlastPeriod))
                                        .Add(") AND (")
                                        .Add(SQLDateWhereGT(DateAdd(DateInterval.Day, -1 * RTData.rtnAreaWaterLeakDays(nArea), dtBeginThisPeriod)))
                                        .Add("))")
                                        sSQL = .Value
                                        .Dispose()
                                    End With
                                End Using
                                ' A NULL or missing minimum becomes 0.
                                Using SQLCommand1 As New OleDbCommand(sSQL, cnn)
                                    Dim v1 As Object = SQLCommand1.ExecuteScalar
                                    If IsDBNull(v1) Then
                                        dWaterZoneMinLast = 0
                                    ElseIf v1 Is Nothing Then
                                        dWaterZoneMinLast = 0
                                    Else
                                        dWaterZoneMinLast = CDbl(v1)
                                    End If
                                    SQLCommand1.Dispose()
                                End Using

                                '' Zone Minutes
                                Using fst As New FastString
                                    ' The largest value over the same window. The difference from
                                    ' the minimum is how far the column advanced during the
                                    ' baseline days.
                                    With fst
                                        .Add("SELECT ")
                                        .Add("MAX(")
                                        .Add(sColumnMinName)
                                        .Add(") as S")
                                        .Add(" FROM ")
                                        .Add("tblSprinklers")
                                        .Add(" WHERE ((")
                                        .Add(SQLDateWhereLT(dtBeginlastPeriod))
                                        .Add(") AND (")
                                        .Add(SQLDateWhereGT(DateAdd(DateInterval.Day, -1 * RTData.rtnAreaWaterLeakDays(nArea), dtBeginThisPeriod)))
                                        .Add("))")
                                        sSQL = .Value
                                        .Dispose()
                                    End With
                                End Using
                                ' A NULL or missing maximum becomes 0. If both bounds are 0, the
                                ' spread below is 0.
                                Using SQLCommand1 As New OleDbCommand(sSQL, cnn)
                                    Dim v1 As Object = SQLCommand1.ExecuteScalar
                                    If IsDBNull(v1) Then
                                        dWaterZoneMaxLast = 0
                                    ElseIf v1 Is Nothing Then
                                        dWaterZoneMaxLast = 0
                                    Else
                                        dWaterZoneMaxLast = CDbl(v1)
                                    End If
                                    SQLCommand1.Dispose()
                                End Using


                                ' Spread of the cumulative column across the baseline window. MAX
                                ' is never below MIN for the same rows, so this is zero or
                                ' positive.
                                dDeltaDays = dWaterZoneMaxLast - dWaterZoneMinLast
                                ' A zero spread is replaced by 1 so the division cannot fail, and
                                ' the baseline rate then equals the raw total.
                                If dDeltaDays = 0 Then dDeltaDays = 1
                                ' Baseline rate is the total divided by the spread. A total of
                                ' 3000 with column readings from 1200 to 1800 gives 3000 / 600 =
                                ' 5.
                                dWaterZoneThisAverage = dWaterAreaThisAverage / dDeltaDays


                                ''  Current Period
                                Using fst As New FastString
                                    ' Yesterday's total flow, ungrouped, from yesterday's midnight
                                    ' up to today's midnight.
                                    With fst
                                        .Add("SELECT ")
                                        .Add("Sum(")
                                        .Add(sColumnWaterFlowName)
                                        .Add(") as S")
                                        .Add(" FROM ")
                                        .Add("tblWater")
                                        .Add(" WHERE ((")
                                        .Add(SQLDateWhereGE(dtBeginlastPeriod))
                                        .Add(") AND (")
                                        .Add(SQLDateWhereLT(dtBeginThisPeriod))
                                        .Add("))")
                                        sQuery = .Value
                                        .Dispose()
                                    End With
                                End Using
                                '' Current Period Water
                                Using SQLCommand1 As New OleDbCommand(sQuery, cnn)
                                    ' A NULL or missing sum becomes 0.
                                    Dim v1 As Object = SQLCommand1.ExecuteScalar
                                    If IsDBNull(v1) Then
                                        dWaterAreaThisPeriod = 0
                                    ElseIf v1 Is Nothing Then
                                        dWaterAreaThisPeriod = 0
                                    Else
                                        dWaterAreaThisPeriod = CDbl(v1)
                                    End If
                                    SQLCommand1.Dispose()
                                End Using
                                '' Current Period
                                Using fst As New FastString
                                    ' The smallest cumulative reading during yesterday. With the
                                    ' maximum below, it gives how far the column advanced
                                    ' yesterday.
                                    With fst
                                        .Add("SELECT ")
                                        .Add("MIN(")
                                        .Add(sColumnMinName)
                                        .Add(") as S")
                                        .Add(" FROM ")
                                        .Add("tblSprinklers")
                                        .Add(" WHERE ((")
                                        .Add(SQLDateWhereGE(dtBeginlastPeriod))
                                        .Add(") AND (")
                                        .Add(SQLDateWhereLT(dtBeginThisPeriod))
                                        .Add("))")
                                        sSQL = .Value
                                        .Dispose()
                                    End With
                                End Using
                                ' A NULL or missing minimum becomes 0.
                                Using SQLCommand1 As New OleDbCommand(sSQL, cnn)
                                    Dim v1 As Object = SQLCommand1.ExecuteScalar
                                    If IsDBNull(v1) Then
                                        dWaterZoneMinThis = 0
                                    ElseIf v1 Is Nothing Then
                                        dWaterZoneMinThis = 0
                                    Else
                                        dWaterZoneMinThis = CDbl(v1)
                                    End If
                                    SQLCommand1.Dispose()
                                End Using
                                '' Zone Minutes
                                Using fst As New FastString
                                    ' The largest cumulative reading during yesterday.
                                    With fst
                                        .Add("SELECT ")
                                        .Add("MAX(")
                                        .Add(sColumnMinName)
                                        .Add(") as S")
                                        .Add(" FROM ")
                                        .Add("tblSprinklers")
                                        .Add(" WHERE ((")
                                        .Add(SQLDateWhereGE(dtBeginlastPeriod))
                                        .Add(") AND (")
                                        .Add(SQLDateWhereLT(dtBeginThisPeriod))
                                        .Add("))")
                                        sSQL = .Value
                                        .Dispose()
                                    End With
                                End Using
                                ' A NULL or missing maximum becomes 0.
                                Using SQLCommand1 As New OleDbCommand(sSQL, cnn)
                                    Dim v1 As Object = SQLCommand1.ExecuteScalar
                                    If IsDBNull(v1) Then
                                        dWaterZoneMaxThis = 0
                                    ElseIf v1 Is Nothing Then
                                        dWaterZoneMaxThis = 0
                                    Else
                                        dWaterZoneMaxThis = CDbl(v1)
                                    End If
                                    SQLCommand1.Dispose()
                                End Using


                                '' Zone Minutes
                                dDeltaDays = dWaterZoneMaxThis - dWaterZoneMinThis
                                ' Unlike the baseline, a zero or negative spread yields a rate of
                                ' 0 rather than dividing by 1. A day with no recorded advance
                                ' therefore never exceeds a limit of 0 or more.
                                If dDeltaDays <= 0 Then
                                    dWaterZoneThisPeriod = 0
                                Else
                                    ' Yesterday's rate. For example, 400 over a spread of 60 gives
                                    ' about 6.67.
                                    dWaterZoneThisPeriod = dWaterAreaThisPeriod / dDeltaDays
                                End If


                                ' Compares rates rather than totals. With a baseline of 5 and a
                                ' leak percentage of 25, the limit is 6.25, so the 6.67 from the
                                ' example above is logged.
                                If dWaterZoneThisPeriod > dWaterZoneThisAverage * (1 + RTData.rtnAreaWaterLeakPercentage(nArea) * 0.01) Then
                                    ' Thirteen pieces: this message adds both rates, each
                                    ' multiplied by 60 and labelled per hour, after yesterday's
                                    ' total.
                                    Dim strResults(0 To 12) As String
                                    Dim nValue As Integer
                                    strResults(0) = "Water use for zone "
                                    strResults(1) = RTData.rtsZoneDeviceCode(nZone)
                                    strResults(2) = " in Area "
                                    nValue = nArea + 1
                                    strResults(3) = nValue.ToString
                                    strResults(4) = " was "
                                    strResults(5) = dWaterAreaThisPeriod.ToString
                                    strResults(6) = " at rate "
                                    ' Multiplies the rate by 60 and rounds to one decimal. About
                                    ' 6.67 becomes 400, and a baseline of 5 becomes 300. The
                                    ' Double is converted to text implicitly.
                                    strResults(7) = Math.Round(dWaterZoneThisPeriod * 60, 1)
                                    strResults(8) = " per hour and Average has been "
                                    strResults(9) = Math.Round(dWaterZoneThisAverage * 60, 1)
                                    strResults(10) = " per hour over past "
                                    strResults(11) = RTData.rtnAreaWaterLeakDays(nArea).ToString
                                    strResults(12) = " days"
                                    ' Uses the same tag as the other branches, so alerts from
                                    ' every database type reach hsWritelog the same way.
                                    Call hsWritelog("dalraTo", String.Concat(strResults))
                                End If
                            End If
                        End If
                    Next
                End Using
            End Using
        End If
    End Sub

#End Region
End Module
