' Works out evapotranspiration, rain and weather averages from the Sensors table in the
' temperature database and from hs devices. The functions that query SQL first check
' RTData.rtiVersion and return a fallback when it is 0. Otherwise they build the SQL with the
' module's date-clause helpers. Most then run it through SQLite, SQL Server, MySQL or OleDb,
' chosen by the UseSQLite, UseSQL and UseMySQL flags, repeating the same read loop in each branch.
' ET values are stored scaled by 10000, and rain and averages by 100, so results are divided back
' before they are returned. PopulatePriorRain writes past days' rain into devices 32 down to 28,
' the same numbers ForecastedOldRain sums, and every method catches its own errors and returns 0,
' Nothing or nothing at all instead of throwing.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports Mono.Data.Sqlite
Imports MySql.Data.MySqlClient
Imports System.Data.OleDb
Imports Scheduler

Partial Module Database

    '=====================================================================
    ' Total up ET for each day since iDays days ago and return the largest
    ' daily total found
    '=====================================================================
    Public Function ETMaxDailyET(ByVal iDays As Short) As Single
        Dim dStart As Date
        Dim sSQL As String = ""
        Try

            ' A zero rtiVersion returns 0 without opening the database.
            If RTData.rtiVersion = 0 Then
                Return 0
            End If
            ' dStart is midnight today minus iDays, so iDays = 2 starts at midnight two days back
            ' and spans three calendar days, today included.
            dStart = DateAdd(DateInterval.Day, -1 * iDays, New Date(Now.Year, Now.Month, Now.Day))
            ' Rows with a null ETHour are left out. Ordering by sample date matters because the
            ' loop below treats each day's rows as one consecutive run, and an unordered result
            ' would split a day into several smaller totals.
            sSQL = "SELECT SampleDate,ETHour " & _
                   " from Sensors Where ((" & SQLDateWhereGE(dStart) & ") AND" & _
                   " (" & SQLNotNull("ETHour") & ")) ORDER BY " & gSQLSampleDate & ";"

            ' iMax and iHourTotal hold raw ETHour sums. iHour and iLastHour hold a day offset from
            ' dStart, and iLastHour starts at 0 so the rows of dStart's own day accumulate without
            ' a reset.
            Dim iMax As Integer = 0
            Dim iHourTotal As Integer = 0
            Dim iHour As Short
            Dim iLastHour As Short = 0

            ' The four branches run the same grouping loop and differ only in provider classes and
            ' in the extra SQLite connection options.
            If UseSQLite Then
                Using cnT As New SqliteConnection
                    Using cmd As New SqliteCommand(sSQL, cnT)
                        cnT.ConnectionString = DBProvider & gTemperatureDatabase & ";Version=3;Pooling=True;Max Pool Size=100;Synchronous=Full"
                        cnT.Open()
                        Using rs As SqliteDataReader = cmd.ExecuteReader
                            Do While rs.Read
                                ' This is the sample's day offset from dStart. A null SampleDate
                                ' falls back to Now, so that row counts toward today's group.
                                iHour = DateDiff(DateInterval.Day, dStart, DateNotNull(rs, "SampleDate", Now))
                                ' While the offset matches, the row adds to the running day total.
                                ' On a new offset, the finished day is compared with the maximum
                                ' and the new day starts from this row. Example: rows of 300 and
                                ' 200 on day 0, then 400 on day 1, give 500 when day 1 begins and
                                ' 400 at the end, so iMax = 500.
                                If iHour = iLastHour Then
                                    iHourTotal += IntegerNotNull(rs, "ETHour", 0)
                                Else
                                    If iHourTotal > iMax Then iMax = iHourTotal
                                    iHourTotal = IntegerNotNull(rs, "ETHour", 0)
                                    iLastHour = iHour
                                End If
                            Loop
                            ' The last day's total is never followed by a change of offset, so it
                            ' has to be compared here, after the loop.
                            If iHourTotal > iMax Then iMax = iHourTotal
                        End Using
                    End Using
                End Using
            ElseIf UseSQL Then
                Using cnT As New SqlConnection
                    Using cmd As New SqlCommand(sSQL, cnT)
                        cnT.ConnectionString = DBProvider & gTemperatureDatabase
                        cnT.Open()
                        Using rs As SqlDataReader = cmd.ExecuteReader
                            Do While rs.Read
                                iHour = DateDiff(DateInterval.Day, dStart, DateNotNull(rs, "SampleDate", Now))
                                If iHour = iLastHour Then
                                    iHourTotal += IntegerNotNull(rs, "ETHour", 0)
                                Else
                                    If iHourTotal > iMax Then iMax = iHourTotal
                                    iHourTotal = IntegerNotNull(rs, "ETHour", 0)
                                    iLastHour = iHour
                                End If
                            Loop
                            If iHourTotal > iMax Then iMax = iHourTotal
                        End Using
                    End Using
                End Using
            ElseIf UseMySQL Then
                Using cnT As New MySqlConnection
                    Using cmd As New MySqlCommand(sSQL, cnT)
                        cnT.ConnectionString = DBProvider & gTemperatureDatabase
                        cnT.Open()
                        Using rs As MySqlDataReader = cmd.ExecuteReader
                            Do While rs.Read
                                iHour = DateDiff(DateInterval.Day, dStart, DateNotNull(rs, "SampleDate", Now))
                                If iHour = iLastHour Then
                                    iHourTotal += IntegerNotNull(rs, "ETHour", 0)
                                Else
                                    If iHourTotal > iMax Then iMax = iHourTotal
                                    iHourTotal = IntegerNotNull(rs, "ETHour", 0)
                                    iLastHour = iHour
                                End If
                            Loop
                            If iHourTotal > iMax Then iMax = iHourTotal
                        End Using
                    End Using
                End Using
            Else
                Using cnT As New OleDbConnection
                    Using cmd As New OleDbCommand(sSQL, cnT)
                        cnT.ConnectionString = DBProvider & gTemperatureDatabase
                        cnT.Open()
                        Using rs As OleDbDataReader = cmd.ExecuteReader()
                            Do While rs.Read
                                iHour = DateDiff(DateInterval.Day, dStart, DateNotNull(rs, "SampleDate", Now))
                                If iHour = iLastHour Then
                                    iHourTotal += IntegerNotNull(rs, "ETHour", 0)
                                Else
                                    If iHourTotal > iMax Then iMax = iHourTotal
                                    iHourTotal = IntegerNotNull(rs, "ETHour", 0)
                                    iLastHour = iHour
                                End If
                            Loop
                            If iHourTotal > iMax Then iMax = iHourTotal
                        End Using
                    End Using
                End Using
            End If
            ' Day totals are scaled by 10000, so a best day of 2500 returns 0.25. An empty result
            ' returns 0.
            Return iMax / 100 / 100
        Catch ex As Exception
            ' The SQL text is logged with the message so a failing query can be reproduced.
            hsWritelogEx("dalraTo", "ETMaxDailyET " & sSQL, ex.Message)
            Return 0
        End Try
    End Function

    '=====================================================================
    ' Asking for icon forecast over next jDays
    ' We add those forecasts and return them
    '=====================================================================
    Public Function ForecastedRain(ByVal jDays As Short) As Single
        Dim i As Short
        Try
            Dim iDays As Short
            ' At most five forecast days are summed. Zero or negative jDays leaves the loop empty
            ' and returns 0.
            If jDays > 5 Then iDays = 5 Else iDays = jDays
            Dim rFR As Single = 0
            'If we dont have a forecast source dont try to see how much rain is forecasted
            If RTData.rtoForecastIconSensor.SourceDC <> "" And _
                RTData.rtoForecastIconSensor.Source = enumObjects.eDeviceVal Then
                ' The array is read from index 0 upward, one entry per forecast day, and
                ' RainForIcon maps each icon code to a rain amount. An array shorter than iDays
                ' raises an index error, which the Catch turns into 0.
                Dim bVals() As Short = Database.GetIconValueArray(hs.DeviceString(RTData.rtoForecastIconSensor.TargetDC), "Weather/")
                For i = 1 To iDays
                    rFR += RainForIcon(CStr(bVals(i - 1)))
                Next i
            End If
            ForecastedRain = rFR
        Catch ex As Exception
            hsWritelogEx("dalraTo", "ForecastedRain", ex.Message)
            ForecastedRain = 0
        End Try
    End Function

    '=====================================================================
    ' Asking for the forecast from jDays if we've lost power and dont have
    ' any data we look for the old virtual values that we used to use
    ' this is only done for the first day out.
    '=====================================================================
    Public Function ForecastedOldRain(ByVal jDays As Short) As Single
        Dim i As Short
        Try

            Dim iDays As Short
            ' iDays is the last loop index, so the number of devices read is min(jDays, 5). For
            ' example, jDays 3 reads devices 32, 31 and 30, jDays 7 reads 32 down to 28, and jDays
            ' 0 reads none.
            If jDays > 4 Then iDays = 4 Else iDays = jDays - 1
            Dim iRain As Integer = 0
            For i = 0 To iDays
                ' These are the device numbers PopulatePriorRain fills, counting down from 32.
                iRain += hs.DeviceValue(RTData.rtsHouseCode & CStr(32 - i))
            Next i
            ' Device values are hundredths, so a sum of 45 returns 0.45.
            ForecastedOldRain = iRain / 100
        Catch ex As Exception
            hsWritelogEx("dalraTo", "ForecastedRain", ex.Message)
            ForecastedOldRain = 0
        End Try
    End Function

    '=====================================================================
    ' Populate prior days rain from the past five days
    '=====================================================================
    Public Sub PopulatePriorRain()
        Dim dStart, dEnd As Date
        Dim c As Short
        Dim rRain As Single
        Dim sDC As String
        Dim sSQL As String = ""
        Try
            ' A zero rtiVersion leaves the prior-rain devices untouched.
            If RTData.rtiVersion = 0 Then Exit Sub
            ' c = -1 is yesterday and c = -5 is five days ago, and each pass writes one device.
            For c = -1 To -5 Step -1
                ' The window is 24 hours ending at the current time of day c + 1 days ago, not a
                ' calendar day. For example, run at 14:00 with c = -1, it covers yesterday 14:00
                ' up to today 14:00.
                dStart = DateAdd(DateInterval.Day, c, Now)
                dEnd = DateAdd(DateInterval.Day, 1, dStart)
                ' Sorting newest first means ExecuteScalar returns the rain field of the latest
                ' sample in the window, not a sum over it.
                sSQL = "SELECT " & sRainField & _
                       " FROM Sensors " & _
                       "WHERE " & Database.SQLDateWhereGE(dStart) & " AND " & Database.SQLDateWhereLT(dEnd) & _
                       " ORDER BY SampleDate DESC"
                Dim dbObj As Object = Database.ExecuteScalar(sSQL)
                ' A missing row and a null field both count as no rain.
                If IsDBNull(dbObj) Then
                    rRain = 0
                ElseIf dbObj Is Nothing Then
                    rRain = 0
                Else
                    rRain = CSng(dbObj) / 100
                End If
                ' 32 + c + 1 maps c = -1 to device 32 and c = -5 to device 28.
                sDC = RTData.rtsHouseCode & CStr(32 + c + 1)
                ' The string is captured before FormatHTML so the last-change time is set only
                ' when the device text actually changes.
                Dim sCurrent As String = hs.DeviceString(sDC)
                ' FormatHTML receives the device number, the rain rounded to two places, and
                ' whether at least 0.01 fell.
                FormatHTML(CShort(32 + c + 1), CStr(System.Math.Round(rRain, 2)), rRain >= 0.01)
                If sCurrent <> hs.DeviceString(sDC) Then
                    hs.SetDeviceLastChange(sDC, Now)
                End If
                ' The device is saved on every pass, whether or not its text changed.
                Database.SaveDeviceToDB(sDC)
            Next c
        Catch ex As Exception
            ' Errors are logged only with debug logging on. A failure ends the loop, so the
            ' remaining older days keep their previous values.
            If RTData.rtbDebugLog Then
                hsWritelogEx("dalraTo Debug", "PopulatePriorRain " & sSQL, ex.Message)
            End If
        End Try
    End Sub

    '=====================================================================
    ' Return an array of averages for the last three H/H/W
    '=====================================================================
    Public Function GetPeriodAverages(ByVal iHours As Short) As Single()
        ' Index 0 is the temperature average (AyT), 1 humidity (AyH) and 2 wind (AyW). They are
        ' preloaded from devices 69, 71 and 67, whose values are in hundredths.
        Dim rVal(2) As Single
        Try
            'preload our values incase we miss data
            rVal(0) = hs.DeviceValue(RTData.rtsHouseCode & CStr(69)) / 100
            rVal(1) = hs.DeviceValue(RTData.rtsHouseCode & CStr(71)) / 100
            rVal(2) = hs.DeviceValue(RTData.rtsHouseCode & CStr(67)) / 100
            ' With rtiVersion 0, the device values are the whole result.
            If RTData.rtiVersion = 0 Then Return rVal
            Dim sSQL As String
            Using fString As New FastString
                fString.Add("SELECT ")
                ' A blank field name puts a constant in place of an average. After the division by
                ' 100, the three constants give 60, 50 and 1.
                If RTData.rtsTemperatureField <> "" Then
                    fString.Add("Avg(")
                    fString.Add(RTData.rtsTemperatureField)
                    fString.Add(") AS AyT")
                Else
                    fString.Add("6000 as AyT")
                End If
                If sHumidityField <> "" Then
                    fString.Add(", Avg(")
                    fString.Add(sHumidityField)
                    fString.Add(") AS AyH")
                Else
                    fString.Add(", 5000 as AyH")
                End If
                If sWindField <> "" Then
                    fString.Add(", Avg(")
                    fString.Add(sWindField)
                    fString.Add(") AS AyW")
                Else
                    fString.Add(", 100 as AyW")
                End If
                fString.Add(" From ")
                fString.Add("Sensors")
                fString.Add(" WHERE ((")
                ' Samples must be strictly later than iHours + 1 hours ago. For example, iHours =
                ' 3 at 10:30 keeps samples after 06:30.
                fString.Add(SQLDateWhereGT(DateAdd(DateInterval.Hour, -iHours - 1, Now)))
                fString.Add(")")
                ' When the humidity and temperature fields are set, rows where either is zero are
                ' excluded. Zero wind readings are kept.
                If sHumidityField <> "" Then
                    fString.Add(" AND ((")
                    fString.Add(sHumidityField)
                    fString.Add(")<>0)")
                End If
                If RTData.rtsTemperatureField <> "" Then
                    fString.Add(" AND ((")
                    fString.Add(RTData.rtsTemperatureField)
                    fString.Add(")<>0)")
                End If
                fString.Add(")") 'end where
                ' The finished SQL is copied out here because it is used after the builder's block
                ' ends.
                sSQL = fString.Value
                fString.Dispose()
            End Using
            ' An aggregate query always returns one row. If no samples match, Avg is null, and the
            ' preloaded value is kept as IntegerNotNull's default.
            If UseSQLite Then
                Using cnT As New SqliteConnection
                    Using cmd As New SqliteCommand(sSQL, cnT)
                        cnT.ConnectionString = DBProvider & gTemperatureDatabase & ";Version=3;Pooling=True;Max Pool Size=100;Synchronous=Full"
                        cnT.Open()
                        Using rs As SqliteDataReader = cmd.ExecuteReader
                            Do While rs.Read
                                ' Only the first row is read. Each value falls back to its
                                ' preload, multiplied by 100 for IntegerNotNull and divided again
                                ' afterward.
                                rVal(0) = IntegerNotNull(rs, "AyT", CInt(rVal(0) * 100)) / 100
                                rVal(1) = IntegerNotNull(rs, "AyH", CInt(rVal(1) * 100)) / 100
                                rVal(2) = IntegerNotNull(rs, "AyW", CInt(rVal(2) * 100)) / 100
                                Exit Do
                            Loop
                        End Using
                    End Using
                End Using
            ElseIf UseSQL Then
                Using cnT As New SqlConnection
                    Using cmd As New SqlCommand(sSQL, cnT)
                        cnT.ConnectionString = DBProvider & gTemperatureDatabase
                        cnT.Open()
                        Using rs As SqlDataReader = cmd.ExecuteReader
                            Do While rs.Read
                                rVal(0) = IntegerNotNull(rs, "AyT", CInt(rVal(0) * 100)) / 100
                                rVal(1) = IntegerNotNull(rs, "AyH", CInt(rVal(1) * 100)) / 100
                                rVal(2) = IntegerNotNull(rs, "AyW", CInt(rVal(2) * 100)) / 100
                                Exit Do
                            Loop
                        End Using
                    End Using
                End Using
            ElseIf UseMySQL Then
                Using cnT As New MySqlConnection
                    Using cmd As New MySqlCommand(sSQL, cnT)
                        cnT.ConnectionString = DBProvider & gTemperatureDatabase
                        cnT.Open()
                        Using rs As MySqlDataReader = cmd.ExecuteReader
                            Do While rs.Read
                                rVal(0) = IntegerNotNull(rs, "AyT", CInt(rVal(0) * 100)) / 100
                                rVal(1) = IntegerNotNull(rs, "AyH", CInt(rVal(1) * 100)) / 100
                                rVal(2) = IntegerNotNull(rs, "AyW", CInt(rVal(2) * 100)) / 100
                                Exit Do
                            Loop
                        End Using
                    End Using
                End Using
            Else
                Using cnT As New OleDbConnection
                    Using cmd As New OleDbCommand(sSQL, cnT)
                        cnT.ConnectionString = DBProvider & gTemperatureDatabase
                        cnT.Open()
                        Using rs As OleDbDataReader = cmd.ExecuteReader
                            Do While rs.Read
                                rVal(0) = IntegerNotNull(rs, "AyT", CInt(rVal(0) * 100)) / 100
                                rVal(1) = IntegerNotNull(rs, "AyH", CInt(rVal(1) * 100)) / 100
                                rVal(2) = IntegerNotNull(rs, "AyW", CInt(rVal(2) * 100)) / 100
                                Exit Do
                            Loop
                        End Using
                    End Using
                End Using
            End If
            ' The same array instance holds either the query results or the untouched preloads.
            GetPeriodAverages = rVal
        Catch ex As Exception
            Common.hsWritelogEx("dalraTo", "GetPeriodAverages:", ex.Message)
            ' On error the caller gets Nothing rather than an array, so it must check before
            ' indexing.
            GetPeriodAverages = Nothing
        End Try
    End Function

    '=====================================================================
    'Find out how much ET we had during the last hour.
    'If we have no record of the last hour we can return 0
    '=====================================================================
    Public Function GetLastHourET() As Single
        Dim rET As Single
        Try
            ' A zero rtiVersion returns 0 without a query.
            If RTData.rtiVersion = 0 Then Return 0
            rET = 0
            ' With no ET field configured, no query runs and 0 is returned.
            If sETField <> "" Then
                Dim sSQL As String
                Using fString As New FastString
                    fString.Add("SELECT ")
                    fString.Add(sETField)
                    fString.Add(" From ")
                    fString.Add("Sensors")
                    fString.Add(" WHERE (")
                    ' The cutoff is the start of the previous clock hour. For example, at 10:25 it
                    ' is 09:00, so samples from just after 09:00 up to now qualify.
                    fString.Add(SQLDateWhereGT(DateAdd(DateInterval.Hour, -1, New Date(Now.Year, Now.Month, Now.Day, Now.Hour, 0, 0))))
                    fString.Add(")")
                    ' Newest first, so the loop's single read takes the latest sample in that
                    ' range.
                    fString.Add(" ORDER By ")
                    fString.Add("SampleDate")
                    fString.Add(" DESC")
                    sSQL = fString.Value
                    fString.Dispose()
                End Using
                ' All four branches read one row and differ only in provider classes and SQLite
                ' connection options.
                If UseSQLite Then
                    Using cnT As New SqliteConnection
                        Using cmd As New SqliteCommand(sSQL, cnT)
                            cnT.ConnectionString = DBProvider & gTemperatureDatabase & ";Version=3;Pooling=True;Max Pool Size=100;Synchronous=Full"
                            cnT.Open()
                            Using rs As SqliteDataReader = cmd.ExecuteReader
                                Do While rs.Read
                                    ' This uses the same 10000 scaling as ETMaxDailyET, so a
                                    ' stored 1500 returns 0.15. With no rows, rET stays 0.
                                    rET = IntegerNotNull(rs, sETField, 0) / 100 / 100
                                    Exit Do
                                Loop
                            End Using
                        End Using
                    End Using
                ElseIf UseSQL Then
                    Using cnT As New SqlConnection
                        Using cmd As New SqlCommand(sSQL, cnT)
                            cnT.ConnectionString = DBProvider & gTemperatureDatabase
                            cnT.Open()
                            Using rs As SqlDataReader = cmd.ExecuteReader
                                Do While rs.Read
                                    rET = IntegerNotNull(rs, sETField, 0) / 100 / 100
                                    Exit Do
                                Loop
                            End Using
                        End Using
                    End Using
                ElseIf UseMySQL Then
                    Using cnT As New MySqlConnection
                        Using cmd As New MySqlCommand(sSQL, cnT)
                            cnT.ConnectionString = DBProvider & gTemperatureDatabase
                            cnT.Open()
                            Using rs As MySqlDataReader = cmd.ExecuteReader
                                Do While rs.Read
                                    rET = IntegerNotNull(rs, sETField, 0) / 100 / 100
                                    Exit Do
                                Loop
                            End Using
                        End Using
                    End Using
                Else
                    Using cnT As New OleDbConnection
                        Using cmd As New OleDbCommand(sSQL, cnT)
                            cnT.ConnectionString = DBProvider & gTemperatureDatabase
                            cnT.Open()
                            Using rs As OleDbDataReader = cmd.ExecuteReader
                                Do While rs.Read
                                    rET = IntegerNotNull(rs, sETField, 0) / 100 / 100
                                    Exit Do
                                Loop
                            End Using
                        End Using
                    End Using
                End If
            End If
            Return rET
        Catch ex As Exception
            ' Any failure, including a connection error, is logged and reported as 0 ET.
            Common.hsWritelogEx("dalraTo", "GetLastHourET", ex.Message)
            Return 0
        End Try
    End Function

End Module
