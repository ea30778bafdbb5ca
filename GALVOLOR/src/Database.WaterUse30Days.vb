' Computes a formatted water-use figure for one area, or for all zones together, and refreshes the
' matching limit-exceeded flag. The area is derived from a status device number, and a date filter
' is appended to the shared query text gWaterSQL. The first row is read from whichever of SQLite,
' SQL Server, MySQL or OleDb the global flags select. Per-zone Q columns belonging to the area are
' summed, divided by 100 and labelled in litres or gallons. The raw sum is then compared against
' either the global limit or the per-area limit.
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports Mono.Data.Sqlite


Partial Module Database

    ''' <summary>
    ''' Returns "0" when the feature is off, gWaterSQL is empty, the area is skipped or anything
    ''' throws. Returns an empty string when the query finds no row. Otherwise it returns a number
    ''' followed by a unit.
    ''' </summary>
    Function WaterUse30Days(ByVal iStatusDevice As Short, ByVal iPeriod As Short) As String

        ' This default survives both early exits below and the case where the area has neither a
        ' meter nor flow calculation.
        WaterUse30Days = "0"

        Try
            ' A zero rtiVersion or an empty base query ends the call before any database work, so
            ' the limit flags are left unchanged.
            If (RTData.rtiVersion = 0) Then Exit Function
            If (gWaterSQL = "") Then Exit Function

            Dim sTitle As String
            Dim sDateFirst As String
            Dim total As Integer
            ' Midnight at the start of today, used as the anchor for the calendar-based periods.
            Dim TodayDate As Date = New Date(Now.Year, Now.Month, Now.Day)

            ' Periods 1 to 3 count from calendar boundaries: today's midnight, the start of the
            ' week and the first of the month. Periods 4 and 5 are rolling 24 hours and 7 days.
            ' Periods 0, 6 and any other value give a rolling 30 days.
            Select Case iPeriod
                Case 0
                    sDateFirst = gWaterSQL & "WHERE " & SQLDateWhereGE(DateAdd("d", -30, Now))
                    sTitle = " in 30 days"
                Case 1
                    sDateFirst = gWaterSQL & "WHERE " & SQLDateWhereGE(TodayDate)
                    sTitle = " today"
                Case 2
                    ' Weekday counts Sunday as 1 by default, so on a Wednesday (4) this steps back
                    ' 3 days to Sunday's midnight.
                    sDateFirst = gWaterSQL & "WHERE " & SQLDateWhereGE(DateAdd("d", -1 * (Weekday(Now) - 1), TodayDate))
                    sTitle = " this week"
                Case 3
                    ' On the 15th this steps back 14 days to midnight on the 1st.
                    sDateFirst = gWaterSQL & "WHERE " & SQLDateWhereGE(DateAdd("d", -1 * (Now.Day - 1), TodayDate))
                    sTitle = " this month"
                Case 4
                    sDateFirst = gWaterSQL & "WHERE " & SQLDateWhereGE(DateAdd("d", -1, Now))
                    sTitle = " in 24 hrs"
                Case 5
                    sDateFirst = gWaterSQL & "WHERE " & SQLDateWhereGE(DateAdd("d", -7, Now))
                    sTitle = " in 7 days"
                Case 6
                    sDateFirst = gWaterSQL & "WHERE " & SQLDateWhereGE(DateAdd("d", -30, Now))
                    sTitle = " in 30 days"
                Case Else
                    sDateFirst = gWaterSQL & "WHERE " & SQLDateWhereGE(DateAdd("d", -30, Now))
                    sTitle = " in 30 days"
            End Select

            ' Status devices map to areas by subtracting 45, so device 48 is area 3. Area 8
            ' (device 53) is treated below as all zones together.
            Dim iArea As Short = iStatusDevice - 45
            ' The query runs only if the area has a named water meter or calculates flow.
            ' Otherwise total stays 0 for the limit check and the result stays "0".
            If (rtsAreaWaterMeter(iArea) = "") And (rtbAreaCalculateFlow(iArea) = False) Then
            Else

                ' The query text that actually runs is rebuilt here with a window starting 30 days
                ' before the current moment, replacing the one chosen above.
                sDateFirst = gWaterSQL & "WHERE " & SQLDateWhereGE(DateAdd(DateInterval.Day, -30, Now))

                If (UseSQLite = True) Then
                    Using cn As New SqliteConnection
                        Using cmd As New SqliteCommand(sDateFirst, cn)
                            ' The SQLite connection string adds the version, pooling and
                            ' full-synchronous settings. The other back ends use only the provider
                            ' prefix and database name.
                            cn.ConnectionString = DBProvider & gTemperatureDatabase & ";Version=3;Pooling=True;Max Pool Size=100;Synchronous=Full"
                            cn.Open()
                            Using dr As SqliteDataReader = cmd.ExecuteReader
                                ' Cleared first so that an empty result set yields an empty string
                                ' instead of "0".
                                WaterUse30Days = ""
                                ' Only the first row is used, because the loop exits after one
                                ' pass.
                                Do While dr.Read
                                    total = 0
                                    Dim value As Integer
                                    iArea = iStatusDevice - 45
                                    ' For area 8 every zone 0..rtiZoneUbound is summed. For any
                                    ' other area, only zones whose rtiZoneArea entry equals that
                                    ' area are summed. Null columns count as 0.
                                    For i As Short = 0 To rtiZoneUbound

                                        If (iArea = 8) Or (rtiZoneArea(i) = iArea) Then
                                            value = IntegerNotNull(dr, "Q" & CStr(i), 0)
                                            ' Column values at or above this threshold are skipped
                                            ' so they cannot overflow the Integer total.
                                            If (value < 268435455) Then
                                                total += value
                                            Else
                                                'do nothing - actual value too high and would have caused overflow
                                            End If
                                        End If

                                    Next

                                    If (rtbMetricRain = True) Then
                                        ' The sum is divided by 100 and shown with no decimals and
                                        ' with group separators. For example, 123456 becomes
                                        ' 1234.56, which appears as "1,235 ltr/month" in an en-US
                                        ' culture.
                                        WaterUse30Days = (total / 100).ToString("N00") & " ltr/month"
                                    Else
                                        WaterUse30Days = (total / 100).ToString("N00") & " gal/month"
                                    End If
                                    Exit Do
                                Loop
                            End Using
                        End Using
                    End Using
                ElseIf (UseSQL = True) Then
                    ' Same row handling as the SQLite branch, run against SQL Server.
                    Using cn As New SqlConnection
                        Using cmd As New SqlCommand(sDateFirst, cn)
                            cn.ConnectionString = DBProvider & gTemperatureDatabase
                            cn.Open()
                            Using dr As SqlDataReader = cmd.ExecuteReader
                                WaterUse30Days = ""
                                Do While dr.Read
                                    total = 0
                                    Dim value As Integer
                                    iArea = iStatusDevice - 45
                                    For i As Short = 0 To rtiZoneUbound
                                        If (iArea = 8) Or (rtiZoneArea(i) = iArea) Then
                                            value = IntegerNotNull(dr, "Q" & CStr(i), 0)
                                            If (value < 268435455) Then
                                                total += value
                                            Else
                                                'do nothing - actual value too high and would have caused overflow
                                            End If
                                        End If
                                    Next

                                    If (rtbMetricRain = True) Then
                                        WaterUse30Days = (total / 100).ToString("N00") & " ltr/month"
                                    Else
                                        WaterUse30Days = (total / 100).ToString("N00") & " gal/month"
                                    End If
                                    Exit Do
                                Loop
                            End Using
                        End Using
                    End Using
                ElseIf (UseMySQL = True) Then
                    ' Same row handling, run against MySQL.
                    Using cn As New MySqlConnection
                        Using cmd As New MySqlCommand(sDateFirst, cn)
                            cn.ConnectionString = DBProvider & gTemperatureDatabase
                            cn.Open()
                            Using dr As MySqlDataReader = cmd.ExecuteReader
                                WaterUse30Days = ""
                                Do While dr.Read
                                    total = 0
                                    Dim value As Integer
                                    iArea = iStatusDevice - 45
                                    For i As Short = 0 To rtiZoneUbound

                                        If (iArea = 8) Or (rtiZoneArea(i) = iArea) Then
                                            value = IntegerNotNull(dr, "Q" & CStr(i), 0)
                                            If (value < 268435455) Then
                                                total += value
                                            Else
                                                'do nothing - actual value too high and would have caused overflow
                                            End If
                                        End If

                                    Next

                                    If (rtbMetricRain = True) Then
                                        WaterUse30Days = (total / 100).ToString("N00") & " ltr/month"
                                    Else
                                        WaterUse30Days = (total / 100).ToString("N00") & " gal/month"
                                    End If
                                    Exit Do
                                Loop
                            End Using
                        End Using
                    End Using
                Else
                    ' Any other configuration falls through to OleDb with the same row handling.
                    Using cn As New OleDb.OleDbConnection
                        Using cmd As New OleDb.OleDbCommand(sDateFirst, cn)
                            cn.ConnectionString = DBProvider & gTemperatureDatabase
                            cn.Open()
                            Using dr As OleDb.OleDbDataReader = cmd.ExecuteReader
                                WaterUse30Days = ""
                                Do While dr.Read
                                    total = 0
                                    Dim value As Integer
                                    iArea = iStatusDevice - 45
                                    For i As Short = 0 To rtiZoneUbound

                                        If (iArea = 8) Or (rtiZoneArea(i) = iArea) Then
                                            value = IntegerNotNull(dr, "Q" & CStr(i), 0)
                                            If (value < 268435455) Then
                                                total += value
                                            Else
                                                'do nothing - actual value too high and would have caused overflow
                                            End If
                                        End If

                                    Next

                                    If (rtbMetricRain = True) Then
                                        WaterUse30Days = (total / 100).ToString("N00") & " ltr/month"
                                    Else
                                        WaterUse30Days = (total / 100).ToString("N00") & " gal/month"
                                    End If
                                    Exit Do
                                Loop
                            End Using
                        End Using
                    End Using
                End If
            End If


            ' Areas above 7, which means the all-zones case 8, set the global flag. Lower areas
            ' set their own entry. Limits are compared with the raw total before the division by
            ' 100. A zero limit option clears the flag.
            If (iArea > 7) Then
                If (rtiWaterUseLimitOption <> 0) Then
                    rtbWaterUseExceeded = (total >= rtiWaterUseLimit)
                Else
                    rtbWaterUseExceeded = False
                End If
            Else
                If (rtiAreaWaterUseLimitOption(iArea) <> 0) Then
                    rtbAreaWaterUseExceeded(iArea) = (total >= rtiAreaWaterUseLimit(iArea))
                Else
                    rtbAreaWaterUseExceeded(iArea) = False
                End If
            End If

        Catch ex As Exception
            ' Any failure, including a bad area index or a database error, logs only when debug
            ' logging is on. It returns "0", and the exceeded flags are not touched.
            If (rtbDebugLog = True) Then hsWritelogEx("dalraTo Debug", "WaterUse30Days " & gWaterSQL, ex.Message)
            WaterUse30Days = "0"
        End Try

        Exit Function

    End Function

End Module
