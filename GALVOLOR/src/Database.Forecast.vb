' Reads the Sensors table to derive rain figures: rain over roughly the last hour, the largest
' forecast rain across a run of forecast-day columns, an expected-rain figure kept in
' RTData.rtnForecastInches, and a midday weather icon. Each routine that opens its own connection
' picks a provider from GlobalData flags: SQLite, then SQL Server, then MySQL, otherwise OleDb. It
' builds a fresh connection from GlobalData.DBProvider plus gTemperatureDatabase, so the four
' near-identical branches of a routine must be changed together. Rain values are read as integer
' hundredths and divided by 100 where inches are produced, while ForecastRain returns its column
' values unscaled. Errors are logged through hsWritelogEx and turned into a default result instead
' of being thrown.
Imports System.Data.SqlClient
Imports System.Data.SqlDbType
Imports System.Data.OleDb
Imports System.Data.OleDb.OleDbType
Imports MySql.Data.MySqlClient
Imports Mono.Data

Partial Module Database

#Region "SELECT * FROM Sensors"

    ''' <summary>
    ''' Returns rain in inches as the rise of the running rain total between the newest sample in a
    ''' window 30 to 150 minutes back and the first older sample at least 30 minutes before it. It
    ''' returns 0 when rtiVersion is 0, when no rain field is configured, when no row is found, or
    ''' on any error.
    ''' </summary>
    Public Function RainLastHour() As Single ' New Jan 29, 2008 11:14 AM Retrieves the amount of rainfall for the past hour

        Try
            ' A zero rtiVersion ends the call before any database access; ForecastRain and
            ' ExpectedRain use the same gate.
            If RTData.rtiVersion = 0 Then Return 0
            Dim iRainLastHour As Integer = 0
            If GlobalData.sRainField <> "" Then
                ' Rows from the last 30 minutes are left out, and the two-hour span leaves room to
                ' find a comparison row 30 or more minutes older than the newest one.
                Dim dStartTimeframe As DateTime = DateAdd(DateInterval.Minute, -150, Now) ' 150 minutes is 2.5 hours
                Dim dStopTimeframe As DateTime = DateAdd(DateInterval.Minute, -30, Now) ' Sometimes the database updates closer to 30 minutes than the hour
                ' The descending order makes the first row read the newest in the window, which
                ' the loops below depend on. The configured rain column name is concatenated into
                ' the SQL as is.
                Dim sSQL As String = "SELECT " & GlobalData.sRainField & ",SampleDate FROM Sensors WHERE (" & _
                    SQLDateWhereLT(dStopTimeframe) & " AND " & SQLDateWhereGE(dStartTimeframe) & ") ORDER BY SampleDate DESC"

                ' The flags are tested in this order, so if more than one is set SQLite wins, then
                ' SQL Server, then MySQL, and OleDb is used only when none is set.
                If GlobalData.UseSQLite Then
                    Using connection As New Sqlite.SqliteConnection, command As New Sqlite.SqliteCommand(sSQL, connection)
                        ' Only the SQLite branches add the Version, pooling and synchronous
                        ' options; the other providers use DBProvider plus the database path
                        ' unchanged.
                        connection.ConnectionString = GlobalData.DBProvider & GlobalData.gTemperatureDatabase & ";Version=3;Pooling=True;Max Pool Size=100;Synchronous=Full"
                        connection.Open()
                        Using reader = command.ExecuteReader()
                            Do While reader.Read
                                ' A null rain value reads as 0. A null date on the newest row
                                ' falls back to Now, which is at least 30 minutes after every row
                                ' in the window, so the first older row is then always used.
                                Dim iRain As Integer = IntegerNotNull(reader, GlobalData.sRainField, 0)
                                Dim dCurrentDate As DateTime = DateNotNull(reader, "SampleDate", Now)
                                ' The outer loop takes the newest row, and the inner loop reads on
                                ' through older rows until one is at least 30 minutes older. The
                                ' outer loop then ends, so the figure returned comes from the
                                ' newest row and the first row at least 30 minutes older.
                                iRainLastHour = iRain ' Every time we hit a newer date, assume the last hour is only what we slept through and check again
                                Dim dLastHourDate As DateTime
                                While reader.Read
                                    ' A null date on an older row falls back to two hours before
                                    ' the newest one, which passes the 30-minute test, so that row
                                    ' becomes the comparison row.
                                    dLastHourDate = DateNotNull(reader, "SampleDate", DateAdd(DateInterval.Hour, -2, dCurrentDate))
                                    ' Example: newest row 10:50 with 75, then 10:35 with 60 and
                                    ' 10:15 with 50. The 10:35 row is only 15 minutes older and is
                                    ' skipped, while 10:15 is 35 minutes older, giving 75 - 50 =
                                    ' 25, returned as 0.25.
                                    If DateDiff(DateInterval.Minute, dLastHourDate, dCurrentDate) >= 30 Then
                                        iRainLastHour = iRain - IntegerNotNull(reader, GlobalData.sRainField, 0)
                                        ' A negative difference means the total went down. If the
                                        ' newest row is on a later calendar day, the newest value
                                        ' alone is used: 00:20 with 10 against 23:40 with 120
                                        ' gives -110, replaced by 10, so 0.10. On the same day the
                                        ' drop gives 0.
                                        If iRainLastHour < 0 Then
                                            If dCurrentDate.Date > dLastHourDate.Date Then
                                                iRainLastHour = iRain
                                            Else
                                                iRainLastHour = 0
                                            End If
                                        End If
                                        Exit While
                                    End If
                                End While
                                ' Only the newest row starts a comparison. If no older row at
                                ' least 30 minutes back exists, iRainLastHour keeps that row's
                                ' whole total.
                                Exit Do
                            Loop
                        End Using
                    End Using
                ElseIf GlobalData.UseSQL Then
                    ' This branch runs the same two-loop logic as the SQLite branch through
                    ' SqlClient; the MySQL and OleDb branches below repeat it again.
                    Using connection As New SqlConnection, command As New SqlCommand(sSQL, connection)
                        connection.ConnectionString = GlobalData.DBProvider & GlobalData.gTemperatureDatabase
                        connection.Open()
                        Using reader = command.ExecuteReader()
                            Do While reader.Read
                                Dim iRain As Integer = IntegerNotNull(reader, GlobalData.sRainField, 0)
                                Dim dCurrentDate As DateTime = DateNotNull(reader, "SampleDate", Now)
                                iRainLastHour = iRain ' Every time we hit a newer date, assume the last hour is only what we slept through and check again
                                Dim dLastHourDate As DateTime
                                While reader.Read
                                    dLastHourDate = DateNotNull(reader, "SampleDate", DateAdd(DateInterval.Hour, -2, dCurrentDate))
                                    If DateDiff(DateInterval.Minute, dLastHourDate, dCurrentDate) >= 30 Then
                                        iRainLastHour = iRain - IntegerNotNull(reader, GlobalData.sRainField, 0)
                                        If iRainLastHour < 0 Then
                                            If dCurrentDate.Date > dLastHourDate.Date Then
                                                iRainLastHour = iRain
                                            Else
                                                iRainLastHour = 0
                                            End If
                                        End If
                                        Exit While
                                    End If
                                End While
                                Exit Do
                            Loop
                        End Using
                    End Using
                ElseIf GlobalData.UseMySQL Then
                    Using connection As New MySqlConnection, command As New MySqlCommand(sSQL, connection)
                        connection.ConnectionString = GlobalData.DBProvider & GlobalData.gTemperatureDatabase
                        connection.Open()
                        Using reader = command.ExecuteReader()
                            Do While reader.Read
                                Dim iRain As Integer = IntegerNotNull(reader, GlobalData.sRainField, 0)
                                Dim dCurrentDate As DateTime = DateNotNull(reader, "SampleDate", Now)
                                iRainLastHour = iRain ' Every time we hit a newer date, assume the last hour is only what we slept through and check again
                                Dim dLastHourDate As DateTime
                                While reader.Read
                                    dLastHourDate = DateNotNull(reader, "SampleDate", DateAdd(DateInterval.Hour, -2, dCurrentDate))
                                    If DateDiff(DateInterval.Minute, dLastHourDate, dCurrentDate) >= 30 Then
                                        iRainLastHour = iRain - IntegerNotNull(reader, GlobalData.sRainField, 0)
                                        If iRainLastHour < 0 Then
                                            If dCurrentDate.Date > dLastHourDate.Date Then
                                                iRainLastHour = iRain
                                            Else
                                                iRainLastHour = 0
                                            End If
                                        End If
                                        Exit While
                                    End If
                                End While
                                Exit Do
                            Loop
                        End Using
                    End Using

                Else ' Old-style Access database using OleDb
                    Using connection As New OleDbConnection, command As New OleDbCommand(sSQL, connection)
                        connection.ConnectionString = GlobalData.DBProvider & GlobalData.gTemperatureDatabase
                        connection.Open()
                        Using reader = command.ExecuteReader()
                            Do While reader.Read
                                Dim iRain As Integer = IntegerNotNull(reader, GlobalData.sRainField, 0)
                                Dim dCurrentDate As DateTime = DateNotNull(reader, "SampleDate", Now)
                                iRainLastHour = iRain ' Every time we hit a newer date, assume the last hour is only what we slept through and check again
                                Dim dLastHourDate As DateTime
                                While reader.Read
                                    dLastHourDate = DateNotNull(reader, "SampleDate", DateAdd(DateInterval.Hour, -2, dCurrentDate))
                                    If DateDiff(DateInterval.Minute, dLastHourDate, dCurrentDate) >= 30 Then
                                        iRainLastHour = iRain - IntegerNotNull(reader, GlobalData.sRainField, 0)
                                        If iRainLastHour < 0 Then
                                            If dCurrentDate.Date > dLastHourDate.Date Then
                                                iRainLastHour = iRain
                                            Else
                                                iRainLastHour = 0
                                            End If
                                        End If
                                        Exit While
                                    End If
                                End While
                                Exit Do
                            Loop
                        End Using
                    End Using
                End If

            End If
            ' A negative stored total can still leave a negative figure here, so it is clamped to
            ' 0 before scaling.
            If iRainLastHour < 0 Then
                iRainLastHour = 0
            End If
            If RTData.rtbDebugLog Then hsWritelog("dalraTo Debug", "RainLastHour=" & CType(iRainLastHour, String))
            ' The value is converted to Single before dividing, so 25 becomes 0.25 rather than
            ' being truncated.
            Return CType(iRainLastHour, Single) / 100
        Catch ex As Exception
            ' Any database or conversion error is reported as 0, the same result as a dry hour.
            hsWritelogEx("dalraTo", "RainLastHour", ex.Message)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Returns the largest value among a consecutive run of the F1Rain to F4Rain columns in the
    ''' newest Sensors row from the last two hours, unscaled. iStartDay is a zero-based column
    ''' position (0 is F1Rain) and iForecastWithinDays is the number of columns; for 1 and 2 the
    ''' columns read are F2Rain and F3Rain. A count of 0 or less leaves the loop empty and returns
    ''' 0.
    ''' </summary>
    Public Function ForecastRain(ByVal iStartDay As Short, ByVal iForecastWithinDays As Short) As Integer

        Dim iForecast As Integer = 0
        Dim sSQL As String = ""
        Dim iRain As Integer

        Try

            If RTData.rtiVersion = 0 Then Return 0

            ' This calculates the expected rain.

            ' Going to do a range of dates instead of the current date in the future, so I can account for multipe days of ZCs.
            Using tmpfast As New FastString
                tmpfast.Add("SELECT F1Rain,F2Rain,F3Rain,F4Rain FROM ")
                tmpfast.Add("Sensors")
                tmpfast.Add(" WHERE (")
                ' Only rows newer than two hours ago qualify, so when no recent sample exists the
                ' query returns no row and the result is 0.
                tmpfast.Add(SQLDateWhereGT(DateAdd(DateInterval.Hour, -2, Now)))
                tmpfast.Add(") ORDER BY SampleDate DESC")
                sSQL = tmpfast.Value
                tmpfast.Dispose()
            End Using

            ' Changed to "ORDER BY SampleDate DESC' because in the small sample that I did it appears the Rain and CRain database fields were 
            ' reset at the same time the new day was rolled over and the rain totals were cleared before the total rain from today was created.  // 2006-06-20

            Try

                ' This is the last column position read. With iStartDay 2 and iForecastWithinDays
                ' 3 it is 4, past F4Rain at position 3, and reading it throws; the Catch below
                ' then returns the maximum of the columns read before it.
                Dim iEndOfForecast As Short = CType(iStartDay + iForecastWithinDays - 1, Short) ' Changed to be the total days to 

                If GlobalData.UseSQLite Then
                    Using connection As New Sqlite.SqliteConnection, command As New Sqlite.SqliteCommand(sSQL, connection)
                        connection.ConnectionString = GlobalData.DBProvider & GlobalData.gTemperatureDatabase & ";Version=3;Pooling=True;Max Pool Size=100;Synchronous=Full"
                        connection.Open()
                        Using reader = command.ExecuteReader()
                            ' Only the first, newest row is used; older rows from the two-hour
                            ' window are ignored.
                            If reader.Read Then
                                For iDay As Short = iStartDay To iEndOfForecast ' Added iForecastWithinDays because the current day will have already been accounted for
                                    ' Columns are addressed by position in the SELECT list, so
                                    ' reordering or adding columns there changes which forecast
                                    ' day each iDay reads.
                                    If Not IsDBEmpty(reader, iDay) Then
                                        iRain = CType(reader.Item(iDay), Integer)
                                        ' iForecast starts at 0, so negative values never raise it
                                        ' and the result is never below 0.
                                        If iRain > iForecast Then iForecast = iRain
                                    End If
                                Next
                            End If
                        End Using
                    End Using
                ElseIf GlobalData.UseSQL Then
                    Using connection As New SqlConnection, command As New SqlCommand(sSQL, connection)
                        connection.ConnectionString = GlobalData.DBProvider & GlobalData.gTemperatureDatabase
                        connection.Open()
                        Using reader = command.ExecuteReader()
                            If reader.Read Then
                                For iDay As Short = iStartDay To iEndOfForecast ' Added iForecastWithinDays because the current day will have already been accounted for
                                    If Not IsDBEmpty(reader, iDay) Then
                                        iRain = CType(reader.Item(iDay), Integer)
                                        If iRain > iForecast Then iForecast = iRain
                                    End If
                                Next
                            End If
                        End Using
                    End Using
                ElseIf GlobalData.UseMySQL Then
                    Using connection As New MySqlConnection, command As New MySqlCommand(sSQL, connection)
                        connection.ConnectionString = GlobalData.DBProvider & GlobalData.gTemperatureDatabase
                        connection.Open()
                        Using reader = command.ExecuteReader()
                            If reader.Read Then
                                For iDay As Short = iStartDay To iEndOfForecast ' Added iForecastWithinDays because the current day will have already been accounted for
                                    If Not IsDBEmpty(reader, iDay) Then
                                        iRain = CType(reader.Item(iDay), Integer)
                                        If iRain > iForecast Then iForecast = iRain
                                    End If
                                Next
                            End If
                        End Using
                    End Using

                Else ' Old-style Access database using OleDb
                    Using connection As New OleDbConnection, command As New OleDbCommand(sSQL, connection)
                        connection.ConnectionString = GlobalData.DBProvider & GlobalData.gTemperatureDatabase
                        connection.Open()
                        Using reader = command.ExecuteReader()
                            If reader.Read Then
                                For iDay As Short = iStartDay To iEndOfForecast ' Added iForecastWithinDays because the current day will have already been accounted for
                                    If Not IsDBEmpty(reader, iDay) Then
                                        iRain = CType(reader.Item(iDay), Integer)
                                        If iRain > iForecast Then iForecast = iRain
                                    End If
                                Next
                            End If
                        End Using
                    End Using
                End If
                Return iForecast
            Catch ex As Exception
                ' Errors during the query, including an out-of-range column, are not logged here;
                ' the maximum found so far is returned.
                Return iForecast
            End Try

        Catch ex As Exception
            ' Only errors outside the inner Try reach this point, such as while building the SQL,
            ' and they are logged with the query text.
            hsWritelogEx("dalraTo", "ForecastRain: " & sSQL, ex.Message)
        End Try

        Return iForecast ' returns 0 to EndOfToday or the largest amount of rain it will rain to EndOfToday

    End Function

    ''' <summary>
    ''' Sets RTData.rtnForecastInches to the largest non-zero rain total logged in the last 60 days,
    ''' in hundredths divided by 100, and passes it to FormatHTML. bSuccess is False when no
    ''' rain field is set and the saved ini value is used instead, or when the query fails; the ini
    ''' path skips the 0.2 floor.
    ''' </summary>
    Public Sub ExpectedRain()

        Dim sSQL As String = ""
        Dim bSuccess As Boolean = False
        Try

            If RTData.rtiVersion = 0 Then Exit Sub
            bSuccess = False
            If GlobalData.sRainField = "" Then
                ' The SaveIniSetting calls below store the value wrapped in double quotes, so the
                ' quotes are stripped before CSng. With no saved setting, the default "0.5" gives
                ' 0.5. A value CSng cannot parse goes to the outer Catch, which logs it and skips
                ' FormatHTML.
                RTData.rtnForecastInches = CSng(Replace(GlobalData.hs.GetIniSetting("Sprinklers", "ForecastInches", "0.5", "dalraTo_State.ini"), """", ""))
            Else

                bSuccess = True
                Using tmpfast As New FastString
                    ' MAX over rows with a positive rain value in the last 60 days; without GROUP
                    ' BY the aggregate yields one row even when nothing matches, holding null in
                    ' that case.
                    tmpfast.Add("SELECT max(")
                    tmpfast.Add(GlobalData.sRainField)
                    tmpfast.Add(") AS MaxOfRainToday From ")
                    tmpfast.Add("Sensors")
                    tmpfast.Add(" WHERE ((")
                    tmpfast.Add(SQLDateWhereGT(DateAdd(DateInterval.Day, -60, Now)))
                    tmpfast.Add(") AND ")
                    tmpfast.Add(GlobalData.sRainField)
                    tmpfast.Add(">0)")
                    sSQL = tmpfast.Value
                    tmpfast.Dispose()
                End Using
                Try

                    ' This is set before the query, so a failure before the read leaves 0.5. The
                    ' Catch below logs query errors and sets bSuccess to False.
                    RTData.rtnForecastInches = 0.5
                    If GlobalData.UseSQLite Then
                        Using connection As New Sqlite.SqliteConnection, command As New Sqlite.SqliteCommand(sSQL, connection)
                            connection.ConnectionString = GlobalData.DBProvider & GlobalData.gTemperatureDatabase & ";Version=3;Pooling=True;Max Pool Size=100;Synchronous=Full"
                            connection.Open()
                            Using reader = command.ExecuteReader()
                                If reader.Read Then
                                    ' A null maximum, as when no rain was logged in 60 days, reads
                                    ' as the default 50 and so gives 0.5.
                                    RTData.rtnForecastInches = CType(IntegerNotNull(reader, "MaxOfRainToday", 50), Single) / 100
                                    ' The value is saved before the 0.2 floor, so a maximum of 12
                                    ' saves "0.12" while rtnForecastInches becomes 0.2; the ini
                                    ' path at the top would later read 0.12 without the floor.
                                    GlobalData.hs.SaveIniSetting("Sprinklers", "ForecastInches", """" & CStr(Math.Round(RTData.rtnForecastInches, 2)) & """", "dalraTo_State.ini")
                                    If RTData.rtnForecastInches < 0.2 Then RTData.rtnForecastInches = 0.2
                                End If
                            End Using
                        End Using
                    ElseIf GlobalData.UseSQL Then
                        Using connection As New SqlConnection, command As New SqlCommand(sSQL, connection)
                            connection.ConnectionString = GlobalData.DBProvider & GlobalData.gTemperatureDatabase
                            connection.Open()
                            Using reader = command.ExecuteReader()
                                If reader.Read Then
                                    RTData.rtnForecastInches = CType(IntegerNotNull(reader, "MaxOfRainToday", 50), Single) / 100
                                    GlobalData.hs.SaveIniSetting("Sprinklers", "ForecastInches", """" & CStr(Math.Round(RTData.rtnForecastInches, 2)) & """", "dalraTo_State.ini")
                                    If RTData.rtnForecastInches < 0.2 Then RTData.rtnForecastInches = 0.2
                                End If
                            End Using
                        End Using
                    ElseIf GlobalData.UseMySQL Then
                        Using connection As New MySqlConnection, command As New MySqlCommand(sSQL, connection)
                            connection.ConnectionString = GlobalData.DBProvider & GlobalData.gTemperatureDatabase
                            connection.Open()
                            Using reader = command.ExecuteReader()
                                If reader.Read Then
                                    RTData.rtnForecastInches = CType(IntegerNotNull(reader, "MaxOfRainToday", 50), Single) / 100
                                    GlobalData.hs.SaveIniSetting("Sprinklers", "ForecastInches", """" & CStr(Math.Round(RTData.rtnForecastInches, 2)) & """", "dalraTo_State.ini")
                                    If RTData.rtnForecastInches < 0.2 Then RTData.rtnForecastInches = 0.2
                                End If
                            End Using
                        End Using

                    Else ' Old-style Access database using OleDb
                        Using connection As New OleDbConnection, command As New OleDbCommand(sSQL, connection)
                            connection.ConnectionString = GlobalData.DBProvider & GlobalData.gTemperatureDatabase
                            connection.Open()
                            Using reader = command.ExecuteReader()
                                If reader.Read Then
                                    RTData.rtnForecastInches = CType(IntegerNotNull(reader, "MaxOfRainToday", 50), Single) / 100
                                    GlobalData.hs.SaveIniSetting("Sprinklers", "ForecastInches", """" & CStr(Math.Round(RTData.rtnForecastInches, 2)) & """", "dalraTo_State.ini")
                                    If RTData.rtnForecastInches < 0.2 Then RTData.rtnForecastInches = 0.2
                                End If
                            End Using
                        End Using
                    End If
                Catch ex As Exception
                    hsWritelogEx("dalraTo", "ExpectedRain: " & sSQL, ex.Message)
                    bSuccess = False
                End Try
            End If
            ' This runs on both the ini and query paths with the value rounded to two places, and
            ' bSuccess tells FormatHTML whether the figure came from a successful query.
            FormatHTML(64, CStr(Math.Round(RTData.rtnForecastInches, 2)), bSuccess)
        Catch ex As Exception
            hsWritelogEx("dalraTo", "ExpectedRain: " & sSQL, ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the CIcon value of a Sensors row timed between 10 and 14 hours after dStart, or -1
    ''' when there is no such row, the value is null, or an error occurs. With dStart at midnight
    ''' the window is 10:00 to 14:00 that day. The query has no ORDER BY, so if several rows fall in
    ''' the window the database decides their order.
    ''' </summary>
    Public Function GetWeatherIcon(ByVal dStart As Date) As Integer

        Dim sSQL As String = ""

        Try

            ' The SQL is built by concatenating the date clauses from SQLDateWhereGT and
            ' SQLDateWhereLT and is passed to ExecuteScalar rather than opening a connection here.
            sSQL = "SELECT CIcon AS Icon from Sensors Where (" & _
                SQLDateWhereGT(DateAdd("h", 10, dStart)) & " AND " & _
                SQLDateWhereLT(DateAdd("h", 14, dStart)) & ");"
            Dim oReturn As Object = ExecuteScalar(sSQL)
            If oReturn Is Nothing Then Return -1
            ' A non-null value that CInt cannot convert throws and ends in the Catch, which
            ' returns the same -1.
            If Not IsDBNull(oReturn) Then Return CInt(oReturn)
            Return -1

        Catch ex As Exception
            ' After a logged exception the caller gets the -1 used for no data.
            hsWritelogEx("dalraTo", "GetWeatherIcon: " & dStart.ToString & " | " & sSQL, ex.Message)
            Return -1
        End Try
    End Function
#End Region

End Module
