' Turns a week of hourly moisture readings into an HTML bar strip for each zone. ReadWeeksMoisture
' queries tblSprinklers for rows newer than 168 hours ago through whichever provider is selected
' (SQLite, SQL Server, MySQL or OleDb). It converts each zone's reading into a level from 1 to 20
' and stores it in the module-level SoilLevel grid by zone and hour offset. DrawZoneMoistureGraph
' then reads one zone's row of that grid, fills hours that had no sample, and emits image tags
' whose widths are run lengths and whose heights are levels, with spacers at midnight.
' ReadWeeksMoisture must run first, because until then SoilLevel is a 1x1 array and drawing falls
' into its error handler and returns an empty string.
Option Explicit On

Imports System.Data.SqlClient
Imports Mono.Data.Sqlite

Module BarHTML

    ''' <summary>
    ''' One week in hours. Column HOURS_IN_WEEK of SoilLevel is the current hour, and column
    ''' HOURS_IN_WEEK + 1 collects samples dated later than that; this last column is never drawn.
    ''' </summary>
    Const HOURS_IN_WEEK As Short = 168
    ''' <summary>
    ''' Grid indexed by (zone, hours since one week ago), holding -1 for no sample or a level from 1
    ''' to 20. ReadWeeksMoisture resizes and fills it, and DrawZoneMoistureGraph reads it and writes
    ''' filled-in gap values back into it.
    ''' </summary>
    Dim SoilLevel(,) As Short = New Short(0, 0) {}

    ''' <summary>
    ''' Rebuilds SoilLevel from the database. Each row's hour offset selects a column, and each
    ''' zone's value in that row becomes a 1 to 20 level relative to that zone's area baseline and
    ''' remaining capacity.
    ''' </summary>
    Public Sub ReadWeeksMoisture()
        Dim i As Short
        Dim iArea As Short
        Dim iSatCapacity, iMeasuredSaturation, iMeasuredTotal, iRemainMoisture As Integer
        Dim iSignal As Short
        Dim iZone As Short
        Dim sDBField As String
        Dim sSQLString As String
        Dim sSQLStringDateLimit As String
        Dim DT1 As Date

        Try
            ' Both early exits leave SoilLevel exactly as it was, so a later draw still shows
            ' older data or fails on the initial 1x1 array.
            If RTData.rtiVersion = 0 Then Exit Sub
            If RTData.rtiZoneUbound < 0 Then Exit Sub
            ' ReDim without Preserve discards the previous week's grid; the second dimension runs
            ' from 0 to HOURS_IN_WEEK + 1, which is 0 to 169.
            ReDim SoilLevel(RTData.rtiZoneUbound, HOURS_IN_WEEK + 1)

            Dim sZoneDBField(RTData.rtiZoneUbound) As String

            For iZone = 0 To RTData.rtiZoneUbound
                ' The bound 169 equals HOURS_IN_WEEK + 1, so every cell starts at -1, meaning no
                ' sample, until a row overwrites it.
                For i = 0 To 169
                    SoilLevel(iZone, i) = -1
                Next
            Next
            Using sSQLFields As New FastString
                sSQLFields.Add("SampleDate")
                sSQLFields.Add(" as QDate")
                For iSignal = 0 To RTData.rtiZoneUbound
                    ' The column name is "a", then the device encoding and SprinklerFields(0)
                    ' padded with underscores and cut to exactly 16 characters, then "I", so it is
                    ' always 18 characters long. Each column is aliased Q plus the zone index so
                    ' the reader can look it up by zone number.
                    sDBField = "a" & (Rain8Module.EncodeDevice(RTData.rtsZoneDeviceCode(iSignal)) & SprinklerFields(0) & "_______________").Substring(0, 16) & "I"
                    sZoneDBField(iSignal) = sDBField
                    sSQLFields.Add(",")
                    sSQLFields.Add(sDBField)
                    sSQLFields.Add(" as Q")
                    sSQLFields.Add(CStr(iSignal))
                Next
                ' DT1 is computed a moment after the query's lower bound. A row between those two
                ' instants that falls in an earlier clock hour than DT1 gets offset -1, which is
                ' why negative offsets are logged and skipped below.
                sSQLStringDateLimit = Database.SQLDateWhereGT(DateAdd(Microsoft.VisualBasic.DateInterval.Hour, -HOURS_IN_WEEK, Now))
                DT1 = DateAdd(Microsoft.VisualBasic.DateInterval.Hour, -HOURS_IN_WEEK, Now)
                ' Ascending order matters: several rows in the same clock hour map to the same
                ' cell, and the latest one overwrites the earlier ones.
                sSQLString = "SELECT " & sSQLFields.Value & " FROM tblSprinklers WHERE " & sSQLStringDateLimit & " ORDER BY SampleDate"
                sSQLFields.Dispose()
            End Using

            ' The four provider branches repeat the same per-row conversion, so any change to the
            ' level calculation has to be made in all four.
            If UseSQLite Then
                Using mcnDatabase As New SqliteConnection
                    Using mcmCommand As New SqliteCommand(sSQLString, mcnDatabase)
                        mcnDatabase.ConnectionString = DBProvider & gTemperatureDatabase
                        mcnDatabase.Open()
                        Using r = mcmCommand.ExecuteReader
                            Do While r.Read
                                Try
                                    ' DateDiff by hour counts clock-hour boundaries crossed, not
                                    ' elapsed 60-minute spans. With DT1 at 10:45, a row at 10:50
                                    ' maps to 0, a row at 11:05 maps to 1, and a row at the
                                    ' current time maps to 168.
                                    i = CShort(DateDiff(Microsoft.VisualBasic.DateInterval.Hour, DT1, Database.DateNotNull(r, "QDate", Now)))
                                Catch ex As Exception
                                    ' Only the SQLite branch guards this conversion: a failing row
                                    ' goes to the undrawn overflow column. In the other branches
                                    ' the same failure reaches the outer handler and stops reading
                                    ' the remaining rows.
                                    i = HOURS_IN_WEEK + 1
                                End Try
                                ' Anything dated past the current hour is clamped into column 169,
                                ' so it can never index beyond the array.
                                If i > HOURS_IN_WEEK + 1 Then i = HOURS_IN_WEEK + 1
                                If i < 0 Then
                                    If RTData.rtbDebugLog Then hsWritelog("dalraTo", "ReadWeeksMoisture Unexpected date in moisture database Hour=" & CStr(i) & ", FirstDate=" & CStr(DT1) & ".fields(0)=" & r.Item("SampleDate").ToString)
                                Else
                                    For iZone = 0 To RTData.rtiZoneUbound
                                        iArea = RTData.rtiZoneArea(iZone)
                                        ' Only areas 0 to 7 use per-area settings. Any other area
                                        ' number gets a zero baseline and the full saturation
                                        ' capacity.
                                        If iArea >= 0 And iArea <= 7 Then
                                            ' Measured strategy: the baseline is the threshold's
                                            ' position between the 0% and 100% readings, as a
                                            ' percentage. For example, with threshold 30, 0% at 10
                                            ' and 100% at 50, this gives 100*20/40 = 50; with
                                            ' saturation 2.0 the capacity is 200 - 50 = 150.
                                            If RTData.rtiAreaControlStrategy(iArea) = RTData.rtiMEASURED Then
                                                'Measured % Saturation
                                                iMeasuredSaturation = CInt(100 * (RTData.rtnAreaMeasuredThreshold(iArea) - RTData.rtnAreaMeasured0Percent(iArea)) / (RTData.rtnAreaMeasured100Percent(iArea) - RTData.rtnAreaMeasured0Percent(iArea)))
                                                iSatCapacity = CInt(RTData.rtnSaturationInches100Percent * 100) - iMeasuredSaturation
                                            Else
                                                ' Calculated strategy: both values are hundredths of
                                                ' the stored level. For example, with level 0.5 and
                                                ' saturation 2.0, the baseline is 50 and the
                                                ' capacity is 150.
                                                iMeasuredSaturation = CInt(RTData.rtnAreaCalcMoistureLevel(iArea) * 100)
                                                iSatCapacity = CInt((RTData.rtnSaturationInches100Percent - RTData.rtnAreaCalcMoistureLevel(iArea)) * 100)
                                            End If
                                        Else
                                            iMeasuredSaturation = 0
                                            iSatCapacity = CInt(RTData.rtnSaturationInches100Percent * 100)
                                        End If
                                        ' An empty column leaves the cell at -1, or at the value
                                        ' an earlier row in the same hour put there.
                                        If Not Database.IsDBEmpty(r, "Q" & CStr(iZone)) Then
                                            iMeasuredTotal = CInt(r.Item("Q" & CStr(iZone)))
                                            iRemainMoisture = iMeasuredTotal - iMeasuredSaturation
                                            ' With baseline 50 and capacity 150, a reading of 40
                                            ' leaves -10 and gives level 1, a reading of 250
                                            ' leaves 200 and gives level 20, and a reading of 125
                                            ' leaves 75 and gives Int(20*75/150) = 10.
                                            If iRemainMoisture <= 0 Then
                                                SoilLevel(iZone, i) = 1
                                            ElseIf iRemainMoisture > iSatCapacity Then
                                                SoilLevel(iZone, i) = 20
                                            Else
                                                ' The division is reached only when 0 < remainder <=
                                                ' capacity, so the capacity is positive here and the
                                                ' result lies between 0 and 20; a result of 0 is
                                                ' raised to 1 below.
                                                SoilLevel(iZone, i) = CShort(Int(20 * iRemainMoisture / iSatCapacity))
                                                If SoilLevel(iZone, i) < 1 Then SoilLevel(iZone, i) = 1
                                            End If
                                        End If
                                    Next
                                End If
                            Loop
                        End Using
                    End Using
                End Using
            Else
                ' SQL Server branch: same conversion as above, but without the per-row date guard.
                If UseSQL Then
                    Using mcnDatabase As New SqlClient.SqlConnection
                        Using mcmCommand As New SqlClient.SqlCommand(sSQLString, mcnDatabase)
                            mcnDatabase.ConnectionString = DBProvider & gTemperatureDatabase
                            mcnDatabase.Open()
                            Using r = mcmCommand.ExecuteReader
                                Do While r.Read
                                    ' Unlike the SQLite branch, a failing date conversion here
                                    ' ends the whole read through the outer handler, keeping only
                                    ' the rows processed so far.
                                    i = CShort(DateDiff(Microsoft.VisualBasic.DateInterval.Hour, DT1, Database.DateNotNull(r, "QDate", Now)))
                                    If i > HOURS_IN_WEEK + 1 Then i = HOURS_IN_WEEK + 1
                                    If i < 0 Then
                                        If RTData.rtbDebugLog Then hsWritelog("dalraTo", "ReadWeeksMoisture Unexpected date in moisture database Hour=" & CStr(i) & ", FirstDate=" & CStr(DT1) & ".fields(0)=" & r.Item("SampleDate").ToString)
                                    Else
                                        For iZone = 0 To RTData.rtiZoneUbound
                                            iArea = RTData.rtiZoneArea(iZone)
                                            If iArea >= 0 And iArea <= 7 Then
                                                If RTData.rtiAreaControlStrategy(iArea) = RTData.rtiMEASURED Then
                                                    'Measured % Saturation
                                                    iMeasuredSaturation = CInt(100 * (RTData.rtnAreaMeasuredThreshold(iArea) - RTData.rtnAreaMeasured0Percent(iArea)) / (RTData.rtnAreaMeasured100Percent(iArea) - RTData.rtnAreaMeasured0Percent(iArea)))
                                                    iSatCapacity = CInt(RTData.rtnSaturationInches100Percent * 100) - iMeasuredSaturation
                                                Else
                                                    iMeasuredSaturation = CInt(RTData.rtnAreaCalcMoistureLevel(iArea) * 100)
                                                    iSatCapacity = CInt(100 * (RTData.rtnSaturationInches100Percent - RTData.rtnAreaCalcMoistureLevel(iArea)))
                                                End If
                                            Else
                                                iMeasuredSaturation = 0
                                                iSatCapacity = CInt(RTData.rtnSaturationInches100Percent * 100)
                                            End If
                                            If Not Database.IsDBEmpty(r, "Q" & CStr(iZone)) Then
                                                iMeasuredTotal = CInt(r.Item("Q" & CStr(iZone)))
                                                iRemainMoisture = iMeasuredTotal - iMeasuredSaturation
                                                If iRemainMoisture <= 0 Then
                                                    SoilLevel(iZone, i) = 1
                                                ElseIf iRemainMoisture > iSatCapacity Then
                                                    SoilLevel(iZone, i) = 20
                                                Else
                                                    SoilLevel(iZone, i) = CShort(Int(20 * iRemainMoisture / iSatCapacity))
                                                    If SoilLevel(iZone, i) < 1 Then SoilLevel(iZone, i) = 1
                                                End If
                                            End If
                                        Next
                                    End If
                                Loop
                            End Using
                        End Using
                    End Using
                Else
                    ' MySQL branch: same conversion, and the same unguarded date conversion as the
                    ' SQL Server branch.
                    If UseMySQL Then
                        Using mcnDatabase As New MySql.Data.MySqlClient.MySqlConnection
                            Using mcmCommand As New MySql.Data.MySqlClient.MySqlCommand(sSQLString, mcnDatabase)
                                mcnDatabase.ConnectionString = DBProvider & gTemperatureDatabase
                                mcnDatabase.Open()
                                Using r = mcmCommand.ExecuteReader
                                    Do While r.Read
                                        i = CShort(DateDiff(Microsoft.VisualBasic.DateInterval.Hour, DT1, Database.DateNotNull(r, "QDate", Now)))
                                        If i > HOURS_IN_WEEK + 1 Then i = HOURS_IN_WEEK + 1
                                        If i < 0 Then
                                            If RTData.rtbDebugLog Then hsWritelog("dalraTo", "ReadWeeksMoisture Unexpected date in moisture database Hour=" & CStr(i) & ", FirstDate=" & CStr(DT1) & ".fields(0)=" & r.Item("SampleDate").ToString)
                                        Else
                                            For iZone = 0 To RTData.rtiZoneUbound
                                                iArea = RTData.rtiZoneArea(iZone)
                                                If iArea >= 0 And iArea <= 7 Then
                                                    If RTData.rtiAreaControlStrategy(iArea) = RTData.rtiMEASURED Then
                                                        'Measured % Saturation
                                                        iMeasuredSaturation = CInt(100 * (RTData.rtnAreaMeasuredThreshold(iArea) - RTData.rtnAreaMeasured0Percent(iArea)) / (RTData.rtnAreaMeasured100Percent(iArea) - RTData.rtnAreaMeasured0Percent(iArea)))
                                                        iSatCapacity = CInt(RTData.rtnSaturationInches100Percent * 100) - iMeasuredSaturation
                                                    Else
                                                        iMeasuredSaturation = CInt(RTData.rtnAreaCalcMoistureLevel(iArea) * 100)
                                                        iSatCapacity = CInt(100 * (RTData.rtnSaturationInches100Percent - RTData.rtnAreaCalcMoistureLevel(iArea)))
                                                    End If
                                                Else
                                                    iMeasuredSaturation = 0
                                                    iSatCapacity = CInt(RTData.rtnSaturationInches100Percent * 100)
                                                End If
                                                If Not Database.IsDBEmpty(r, "Q" & CStr(iZone)) Then
                                                    iMeasuredTotal = CInt(r.Item("Q" & CStr(iZone)))
                                                    iRemainMoisture = iMeasuredTotal - iMeasuredSaturation
                                                    If iRemainMoisture <= 0 Then
                                                        SoilLevel(iZone, i) = 1
                                                    ElseIf iRemainMoisture > iSatCapacity Then
                                                        SoilLevel(iZone, i) = 20
                                                    Else
                                                        SoilLevel(iZone, i) = CShort(Int(20 * iRemainMoisture / iSatCapacity))
                                                        If SoilLevel(iZone, i) < 1 Then SoilLevel(iZone, i) = 1
                                                    End If
                                                End If
                                            Next
                                        End If
                                    Loop
                                End Using
                            End Using
                        End Using
                    Else
                        ' OleDb is used when none of the SQLite, SQL Server or MySQL flags is set.
                        Using mcnDatabase As New OleDb.OleDbConnection
                            Using mcmCommand As New OleDb.OleDbCommand(sSQLString, mcnDatabase)
                                mcnDatabase.ConnectionString = DBProvider & gTemperatureDatabase
                                mcnDatabase.Open()
                                Using r = mcmCommand.ExecuteReader
                                    Do While r.Read
                                        i = CShort(DateDiff(Microsoft.VisualBasic.DateInterval.Hour, DT1, Database.DateNotNull(r, "QDate", Now)))
                                        If i > HOURS_IN_WEEK + 1 Then i = HOURS_IN_WEEK + 1
                                        If i < 0 Then
                                            If RTData.rtbDebugLog Then hsWritelog("dalraTo", "ReadWeeksMoisture Unexpected date in moisture database Hour=" & CStr(i) & ", FirstDate=" & CStr(DT1) & ".fields(0)=" & r.Item("SampleDate").ToString)
                                        Else
                                            For iZone = 0 To RTData.rtiZoneUbound
                                                iArea = RTData.rtiZoneArea(iZone)
                                                If iArea >= 0 And iArea <= 7 Then
                                                    If RTData.rtiAreaControlStrategy(iArea) = RTData.rtiMEASURED Then
                                                        'Measured % Saturation
                                                        iMeasuredSaturation = CInt(100 * (RTData.rtnAreaMeasuredThreshold(iArea) - RTData.rtnAreaMeasured0Percent(iArea)) / (RTData.rtnAreaMeasured100Percent(iArea) - RTData.rtnAreaMeasured0Percent(iArea)))
                                                        iSatCapacity = CInt(RTData.rtnSaturationInches100Percent * 100) - iMeasuredSaturation
                                                    Else
                                                        iMeasuredSaturation = CInt(RTData.rtnAreaCalcMoistureLevel(iArea) * 100)
                                                        iSatCapacity = CInt(100 * (RTData.rtnSaturationInches100Percent - RTData.rtnAreaCalcMoistureLevel(iArea)))
                                                    End If
                                                Else
                                                    iMeasuredSaturation = 0
                                                    iSatCapacity = CInt(RTData.rtnSaturationInches100Percent * 100)
                                                End If
                                                If Not Database.IsDBEmpty(r, "Q" & CStr(iZone)) Then
                                                    iMeasuredTotal = CInt(r.Item("Q" & CStr(iZone)))
                                                    iRemainMoisture = iMeasuredTotal - iMeasuredSaturation
                                                    If iRemainMoisture <= 0 Then
                                                        SoilLevel(iZone, i) = 1
                                                    ElseIf iRemainMoisture > iSatCapacity Then
                                                        SoilLevel(iZone, i) = 20
                                                    Else
                                                        SoilLevel(iZone, i) = CShort(Int(20 * iRemainMoisture / iSatCapacity))
                                                        If SoilLevel(iZone, i) < 1 Then SoilLevel(iZone, i) = 1
                                                    End If
                                                End If
                                            Next
                                        End If
                                    Loop
                                End Using
                            End Using
                        End Using
                    End If
                End If

            End If

        Catch ex As Exception
            ' The logged zone and hour show where processing stopped. SoilLevel keeps whatever
            ' rows were converted before the failure.
            hsWritelogEx("dalraTo", "ReadWeeksMoisture  Zone=" & CStr(iZone) & ", Hour=" & CStr(i) & ", FirstDate=" & CStr(DT1), ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Returns one zone's week as HTML images, one pixel wide per hour for columns 0 to 168.
    ''' Consecutive hours with the same level are merged into a single image whose width is the run
    ''' length and whose height is the level.
    ''' </summary>
    Public Function DrawZoneMoistureGraph(ByVal iZone As Short) As String
        ' i is the level of the current run, and ob is its length in pixels. Starting i at -1 with
        ' ob at 0 makes the first column open a new run.
        Dim i As Short = -1
        Dim ob As Short = 0
        Dim j As Short
        Dim ss1 As String
        Dim ss2 As String
        Dim sXHTML As String

        Try

            ' A negative zone returns empty directly. A zone beyond the grid, or a grid not yet
            ' sized by ReadWeeksMoisture, throws on indexing and returns empty through the
            ' handler.
            If iZone < 0 Then Return ""
            ' The only "1" in this template is the width value, so the Replace calls below set the
            ' width to the run length; the height attribute is left open and completed with the
            ' level and "'>".
            ss1 = "<img src='/dalraTo/Images/green.gif' width='1' valign='bottom' border='0' height='"
            ' Spacer image as tall as the maximum level of 20, used to mark day boundaries and the
            ' end of the strip.
            ss2 = "<img src='/dalraTo/Images/Sensors/blank1.gif' width='1' valign='bottom' border='0' height='" & CStr(20) & "'>"

            Dim dHour As Date = Now
            ' Column 168 is the current hour, so column j falls at hour of day (j + iHour) mod 24.
            Dim iHour As Short = CShort(dHour.Hour)
            Dim iThisLevel As Short
            Dim k As Short
            Using sb As New FastString
                With sb
                    For j = 0 To HOURS_IN_WEEK
                        ' For example, at 15:xx, j = 9 gives 24 mod 24 = 0, which is midnight. The
                        ' open run is flushed before the spacer and then reset, so no image spans
                        ' two days.
                        If ((j + iHour) Mod 24) = 0 Then
                            If ob > 0 Then
                                .Add(Replace(ss1, "1", CStr(ob)))
                                .Add(CStr(i))
                                .Add("'>")
                            End If
                            .Add(ss2)
                            i = -1
                            ob = 0
                        End If
                        iThisLevel = SoilLevel(iZone, j)
                        ' Hours with no sample take the previous column's level. Column 0 takes
                        ' the first later sampled level, or 1 if the whole week is empty.
                        If iThisLevel = -1 Then
                            If j > 0 Then
                                ' The filled value is written back into the shared grid so the
                                ' next column and the comparison below see it; iThisLevel itself
                                ' is not used after this point.
                                SoilLevel(iZone, j) = SoilLevel(iZone, j - 1)
                            Else
                                iThisLevel = 1
                                For k = 1 To HOURS_IN_WEEK
                                    If SoilLevel(iZone, k) <> -1 Then
                                        iThisLevel = SoilLevel(iZone, k)
                                        Exit For
                                    End If
                                Next
                                SoilLevel(iZone, j) = iThisLevel
                            End If
                        End If
                        ' For example, levels 5, 5, 7 give one image of width 2 and height 5, then
                        ' a run of width 1 and height 7 that is flushed later.
                        If i = SoilLevel(iZone, j) Or ob = 0 Then
                            ob = ob + 1
                        Else
                            .Add(Replace(ss1, "1", CStr(ob)))
                            .Add(CStr(i))
                            .Add("'>")
                            ob = 1
                        End If
                        i = SoilLevel(iZone, j)
                    Next j
                    ' Flushes the last run, which otherwise would not be emitted because no level
                    ' change follows it.
                    If ob > 0 Then
                        .Add(Replace(ss1, "1", CStr(ob)))
                        .Add(CStr(i))
                        .Add("'>")
                    End If
                    ' A closing spacer makes the strip end with a full-height mark, like each day
                    ' boundary.
                    .Add(ss2)
                    sXHTML = .Value
                    .Dispose()
                End With
            End Using
            Return sXHTML
        Catch ex As Exception
            hsWritelogEx("dalraTo", "DrawZoneMoistureGraph Zone " & CStr(iZone), ex.Message)
            Return ""
        End Try

    End Function

End Module
