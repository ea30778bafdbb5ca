' Reads and writes the sensor database that lives in gTemperatureDatabase. It derives a solar
' index from the gap between the solar and temperature readings, averages the wind readings, maps
' forecast icons to rain values, creates per-sensor tables, logs discrete samples and totals each
' sprinkler zone's minutes over the past week. Every public routine returns or does nothing while
' rtiVersion is 0. Shared flags (gSQL, UseSQLite, UseSQL, UseMySQL) pick the SQL wording and the
' provider class. Failures are written through hsWritelogEx, and the routine then returns a
' neutral value instead of throwing. Log_Discrete writes a Discrete column, so its table must
' first have been created by NewTable with isDiscreteTable True.
Option Strict Off
Option Explicit On

Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Drawing.Color
Imports Mono.Data.Sqlite
Imports MySql.Data.MySqlClient
Imports MySql.Data.Types

Partial Module Database

    ''' <summary>
    ''' Aggregate is placed directly before the parenthesised expression, so it must be an SQL
    ''' aggregate function name such as Max or Avg. It is applied to (solar field - temperature
    ''' field) over the last iHours of Sensors rows.
    ''' </summary>
    Public Function SolarIndex(ByVal Aggregate As String, ByVal iHours As Short) As Single
        'Return Total Solar Light Over iHours
        Const sProcName = "SolarIndex"
        ' With rtiVersion at 0 no query runs and the index is 0, the same guard the other database
        ' routines use.
        If rtiVersion = 0 Then Return 0.0F
        Dim SQL As String = ""
        Dim nOptionIndex As Single
        Dim nIntensityFactor As Single
        Dim results As Object
        Try
            ' The factor only applies when rtsSolarIntensity is non-empty. Otherwise the raw
            ' aggregate is used unscaled (factor 1).
            If rtsSolarIntensity <> "" Then nIntensityFactor = rtnSolarIntensity Else nIntensityFactor = 1.0F

            Using cm As New FastString
                cm.Add("SELECT ")
                cm.Add(Aggregate)
                cm.Add("(")
                ' The arrLEFT and arrRIGHT entries chosen by gSQL are put around each column name.
                ' The same pair is used for every column the module builds.
                cm.Add(arrLEFT(gSQL))
                cm.Add(rtsSolarField)
                cm.Add(arrRIGHT(gSQL))
                cm.Add("-")
                cm.Add(arrLEFT(gSQL))
                cm.Add(rtsTemperatureField)
                cm.Add(arrRIGHT(gSQL))
                cm.Add(")")
                cm.Add(" AS Delta")
                cm.Add(" From ")
                cm.Add("Sensors")
                cm.Add(" WHERE ")
                ' The window starts iHours before Now. For example, iHours = 6 at 14:00 gives rows
                ' after 08:00 of the same day.
                cm.Add(SQLDateWhereGT(DateAdd(DateInterval.Hour, -1 * iHours, Now)))
                SQL = cm.Value
                cm.Dispose()
            End Using

            results = ExecuteScalar(SQL)
            ' An aggregate over an empty window comes back as DBNull, and that case yields an
            ' index of 0 rather than a cast failure.
            If Not IsDBNull(results) Then
                nOptionIndex = CType(results, Single) / 100.0F  'convert to percent
            Else
                nOptionIndex = 0.0F
            End If
2530:
            If rtbDebugLog Then
2540:
                hsWritelog("dalraTo Debug", "SolarIndex maxIndex= " & nOptionIndex & ", nIntensityFactor=" & nIntensityFactor & ", SQL=" & SQL & ", rtsSolarIntensity=" & rtsSolarIntensity)
2550:
            End If

            ' Worked example: an aggregate of 450 gives 4.5, an intensity factor of 2 gives 9.0,
            ' and metric temperatures then scale it by 1.8 to 16.2.
            nOptionIndex = nIntensityFactor * nOptionIndex
            If rtbMetricTemp Then nOptionIndex = nOptionIndex * 1.8F
            ' A negative delta, where temperature exceeds the solar reading, is floored at 0, so
            ' callers never see a negative index.
            If nOptionIndex < 0 Then nOptionIndex = 0.0F

            Return nOptionIndex
        Catch ex As Exception
            ' Any failure, including a bad Aggregate name or a missing column, is logged with the
            ' SQL text and then falls through to return 0.
            hsWritelogEx("dalraTo", sProcName & ": " & SQL, ex.Message)
        End Try
        Return 0.0F
    End Function

    ''' <summary>
    ''' Averages sWindField over the Wind rows of the last iMinutes and returns that average divided
    ''' by 100 as a Short. It returns 0 when disabled, unconfigured, empty or failing.
    ''' </summary>
    Public Function AverageWind(ByVal iMinutes As Int32) As Short
        Const sProcName = "AverageWind"
        If rtiVersion = 0 Then Return 0S

        Dim SQL As String = ""
        Dim results As Object
        Dim rv As Integer = 0

        Try
            ' With no wind field configured no query is built, rv stays 0 and the function returns
            ' 0.
            If sWindField <> "" Then
                Using cm As New FastString
                    With cm
                        .Add("SELECT Avg(")
                        .Add(sWindField)
                        .Add(") AS AvgWind")
                        .Add(" From ")
                        .Add("Wind")
                        .Add(" WHERE ")
                        .Add(SQLDateWhereGT(DateAdd(DateInterval.Minute, -1 * iMinutes, Now())))
                        SQL = .Value
                        .Dispose()
                    End With
                End Using
                results = ExecuteScalar(SQL)

                If Not IsDBNull(results) Then
                    ' Converting the average to Integer rounds it to the nearest whole number,
                    ' with ties going to the even value, before the division below.
                    rv = CType(results, Integer)
                End If
            End If
            ' rv / 100 is a Double, and CShort rounds it with ties going to even. For example,
            ' 1350 gives 13.5, which becomes 14. An average above about 3,276,749 overflows Short,
            ' so the exception is caught and 0 is returned.
            Return CShort(rv / 100)
        Catch ex As Exception
            hsWritelogEx("dalraTo", sProcName & ": " & SQL & ", " & iMinutes, ex.Message)
        End Try
        Return 0S
    End Function

    ''' <summary>
    ''' Reads the icon value array from the forecast icon device's string and converts one entry to
    ''' a rain value with RainForIcon. Exceptions are not caught here, so they reach the caller.
    ''' </summary>
    Private Function RainForFutureDay(ByVal iDay As Short) As Single
        Dim iValues() As Short
        iValues = GetIconValueArray(hs.DeviceString(rtoForecastIconSensor.TargetDC), "Weather/")
        ' Only days 0 to 4 index the array directly. Any other iDay, negative or too large, falls
        ' back to entry 0, so the array must have at least as many entries as the day requested.
        If iDay < 0 Or iDay > 4 Then
            Return RainForIcon(iValues(0))
        Else
            Return RainForIcon(iValues(iDay))
        End If

    End Function

    Public Sub Future()

    End Sub

#Region "CreateTable"
    ''' <summary>
    ''' Creates TableName when TableExists reports it absent. The table gets an ID column and a
    ''' non-null SampleDate column, plus either an integer Discrete column or a Value column of up
    ''' to 12 characters. The name is recorded in SchemaList and returned, or "" is returned on
    ''' failure.
    ''' </summary>
    Public Function NewTable(ByVal TableName As String, ByVal isDiscreteTable As Boolean) As String
        Try
            ' A blank name is only logged. Execution continues, so the CREATE TABLE below is still
            ' attempted and will normally fail into the Catch.
            If Trim(TableName) = "" Then hsWritelog("dalraTo", "Attempt to create database table with no name")

            NewTable = TableName
            If Not TableExists(TableName) Then
                If rtbDebugLog Then hsWritelog("dalraTo Debug", "Creating database table for Discrete Sensor " & TableName & " in " & gTemperatureDatabase)
                Using cm As New FastString
                    With cm
                        .Add("CREATE TABLE ")
                        .Add(NewTable)
                        .Add(" (")
                        ' The ID, date and integer column types all come from per-dialect arrays
                        ' indexed by gSQL, so one statement shape serves every provider.
                        .Add(arrID(gSQL))
                        .Add(",")
                        .Add(arrLEFT(gSQL))
                        .Add("SampleDate")
                        .Add(arrRIGHT(gSQL))
                        .Add(arrDATE(gSQL))
                        .Add(" NOT NULL, ")
                        ' The discrete form is the one Log_Discrete expects, because its INSERT
                        ' names the Discrete column.
                        If isDiscreteTable Then
                            .Add(arrLEFT(gSQL))
                            .Add("Discrete")
                            .Add(arrRIGHT(gSQL))
                            .Add(arrINT(gSQL))
                        Else
                            .Add(arrLEFT(gSQL))
                            .Add("Value")
                            .Add(arrRIGHT(gSQL))
                            .Add(" varchar(12) NULL")
                        End If
                        .Add(")")
                        ExecuteCommand(.Value)
                        .Dispose()
                    End With
                End Using

                Using cm As New FastString
                    With cm
                        ' The named primary key PK_<table> is added by a separate ALTER only when
                        ' neither MySQL nor SQLite is in use. For those two providers any key must
                        ' come from the arrID column definition.
                        If Not UseMySQL And Not UseSQLite Then
                            .Add("ALTER TABLE ")
                            .Add(NewTable)
                            .Add(" ADD CONSTRAINT ")
                            .Add(arrLEFT(gSQL))
                            .Add("PK_")
                            .Add(NewTable)
                            .Add(arrRIGHT(gSQL))
                            .Add(" PRIMARY KEY NONCLUSTERED (ID)")
                            ExecuteCommand(.Value)
                            .Dispose()
                        End If
                    End With
                End Using
            End If

            ' The name is added whether the table was just created or already existed, so repeated
            ' calls add it again.
            SchemaList.Add(NewTable)
            Return NewTable

        Catch ex As Exception
            hsWritelogEx("dalraTo", "NewTable", ex.Message)
        End Try
        Return ""
    End Function


    ''' <summary>
    ''' Inserts one row holding the current time and Value into a table created as discrete. While
    ''' bDatabaseReady is False, the sample is dropped and a log line is written instead.
    ''' </summary>
    Public Sub Log_Discrete(ByVal TableName As String, ByVal Value As Short)
        Const sProcName As String = "Log_Discrete"
        Dim SQL As String = ""
        Try
            If rtiVersion = 0 Then Exit Sub

            ' bDatabaseReady is False while the schema is being changed. Samples arriving in that
            ' period are lost rather than queued.
            If bDatabaseReady Then
                Using cm As New FastString
                    With cm
                        .Add("INSERT INTO ")
                        .Add(TableName)
                        .Add(" (")
                        .Add("SampleDate")
                        .Add(",Discrete) ")
                        .Add("VALUES(")
                        ' The timestamp from StdTime(Now) is enclosed in Pound on both sides to
                        ' form the date literal. Value is appended as a bare number.
                        .Add(Pound)
                        .Add(StdTime(Now))
                        .Add(Pound)
                        .Add(",")
                        .Add(Value)
                        .Add(")")
                        SQL = .Value
                        .Dispose()
                    End With
                End Using
                If rtbDebugLog Then hsWritelog("dalraTo Debug", "Log Discrete " & SQL)
                ExecuteCommand(SQL)
            Else
                hsWritelog("dalraTo", " Discrete Data sample " & TableName & " discarded because database schema is being adjusted")
            End If
        Catch ex As Exception
            hsWritelogEx("dalraTo", " " & sProcName & ": " & SQL, ex.Message)
        End Try
    End Sub
#End Region
    ''' <summary>
    ''' Fills rtiZoneWeekMinutes for each zone from tblSprinklers. It reads a baseline from the
    ''' newest row older than seven days and the current value from the newest row within the last
    ''' seven days, and stores their difference divided by 100. The four provider branches run the
    ''' same two queries on one connection.
    ''' </summary>
    Public Sub MinutesForWeek()
        Const sProcName As String = "MinutesForWeek"
        Dim SQL As String = ""
        Dim srel As String = ""
        Dim bPast As Boolean
        Dim baseMinutes() As Int32

        Dim i As Short
        Try
            If rtiVersion = 0 Then Exit Sub

            ' If rtiZoneUbound is negative there are no zones, and rtiZoneWeekMinutes is left
            ' untouched.
            If rtiZoneUbound >= 0 Then
                ReDim baseMinutes(rtiZoneUbound)
                Using cm As New FastString
                    With cm
                        .Add("SELECT * FROM ")
                        .Add("tblSprinklers")
                        .Add(" WHERE ")
                        ' The rows older than seven days are sorted newest first, so the first row
                        ' read is the last sample taken before the week began and serves as the
                        ' baseline.
                        .Add(SQLDateWhereLT(DateAdd(DateInterval.Day, -7, Now())))

                        .Add(" ORDER BY ")
                        .Add("SampleDate")
                        .Add(" DESC")
                        SQL = .Value
                        .Dispose()
                    End With
                End Using

                If UseSQLite Then
                    Using cn As New SqliteConnection
                        Using cmd As New SqliteCommand(SQL, cn)
                            ' SQLite builds its own connection string with fixed pooling and sync
                            ' options. The other providers append only the database path to
                            ' DBProvider.
                            cn.ConnectionString = DBProvider & gTemperatureDatabase & ";Version=3;Pooling=True;Max Pool Size=100;Synchronous=Full"
                            cn.Open()
                            Using reader As SqliteDataReader = cmd.ExecuteReader
                                ' With no row older than a week every baseline is 0, so the week
                                ' total becomes the newest value divided by 100. For example,
                                ' 12345 gives 123.45, which becomes 123.
                                If reader.Read Then
                                    For i = 0 To rtiZoneUbound
                                        baseMinutes(i) = 0
                                        ' The column name is "a", then the encoded device plus
                                        ' SprinklerFields(1) cut or padded with underscores to
                                        ' exactly 16 characters, then "I". A 5-character prefix
                                        ' gains 11 underscores, giving an 18-character name.
                                        srel = "a" & (EncodeDevice(rtsZoneDeviceCode(i)) & SprinklerFields(1) & "_______________").Substring(0, 16) & "I"
                                        baseMinutes(i) = IntegerNotNull(reader, srel, 0)
                                    Next
                                Else
                                    For i = 0 To rtiZoneUbound
                                        baseMinutes(i) = 0
                                    Next
                                End If
                                ' The first reader is closed before the second command runs on the
                                ' same open connection.
                                reader.Close()
                                reader.Dispose()
                            End Using
                        End Using

                        Using cm As New FastString
                            With cm
                                .Add("SELECT * FROM ")
                                .Add("tblSprinklers")
                                .Add(" WHERE ")
                                ' Same query with the date test reversed, so the first row
                                ' returned is the newest sample inside the past week.
                                .Add(SQLDateWhereGT(DateAdd(DateInterval.Day, -7, Now())))
                                .Add(" ORDER BY ")
                                .Add("SampleDate")
                                .Add(" DESC")
                                SQL = .Value
                                .Dispose()
                            End With
                        End Using

                        Using cmd2 As New SqliteCommand(SQL, cn)
                            Using reader2 As SqliteDataReader = cmd2.ExecuteReader()
                                ' bPast stays True unless a row from the past week exists. In that
                                ' case every zone is reset to 0 after the provider branch.
                                bPast = True
                                If reader2.Read Then
                                    bPast = False
                                    For i = 0 To rtiZoneUbound
                                        srel = "a" & (EncodeDevice(rtsZoneDeviceCode(i)) & SprinklerFields(1) & "_______________").Substring(0, 16) & "I"
                                        ' Rows arrive newest first, and only the first row read
                                        ' sets the zone totals. A missing value falls back to
                                        ' baseMinutes(i), which gives 0. Example: 12345 against a
                                        ' baseline of 11095 is 1250, divided by 100 is 12.5, and
                                        ' CInt rounds to even, giving 12.
                                        rtiZoneWeekMinutes(i) = CInt((IntegerNotNull(reader2, srel, baseMinutes(i)) - baseMinutes(i)) / 100)
                                        ' A current value below the baseline would give a negative
                                        ' total, so it is floored at 0.
                                        If rtiZoneWeekMinutes(i) < 0 Then rtiZoneWeekMinutes(i) = 0
                                    Next
                                End If
                            End Using
                        End Using
                    End Using


                ElseIf UseSQL Then

                    ' Same two-query sequence as the SQLite branch, using the SqlClient classes.
                    Using cn As New SqlConnection
                        Using cmd As New SqlCommand(SQL, cn)
                            cn.ConnectionString = DBProvider & gTemperatureDatabase

                            cn.Open()
                            Using reader As SqlDataReader = cmd.ExecuteReader
                                If reader.Read Then
                                    For i = 0 To rtiZoneUbound
                                        baseMinutes(i) = 0
                                        srel = "a" & (EncodeDevice(rtsZoneDeviceCode(i)) & SprinklerFields(1) & "_______________").Substring(0, 16) & "I"
                                        baseMinutes(i) = IntegerNotNull(reader, srel, 0)
                                    Next
                                Else
                                    For i = 0 To rtiZoneUbound
                                        baseMinutes(i) = 0
                                    Next
                                End If
                                reader.Close()
                                reader.Dispose()
                            End Using
                        End Using

                        Using cm As New FastString
                            With cm
                                .Add("SELECT * FROM ")
                                .Add("tblSprinklers")
                                .Add(" WHERE ")
                                .Add(SQLDateWhereGT(DateAdd(DateInterval.Day, -7, Now())))
                                .Add(" ORDER BY ")
                                .Add("SampleDate")
                                .Add(" DESC")
                                SQL = .Value
                                .Dispose()
                            End With
                        End Using

                        Using cmd2 As New SqlCommand(SQL, cn)
                            Using reader2 As SqlDataReader = cmd2.ExecuteReader()
                                bPast = True
                                If reader2.Read Then
                                    bPast = False
                                    For i = 0 To rtiZoneUbound
                                        srel = "a" & (EncodeDevice(rtsZoneDeviceCode(i)) & SprinklerFields(1) & "_______________").Substring(0, 16) & "I"
                                        rtiZoneWeekMinutes(i) = CInt((IntegerNotNull(reader2, srel, baseMinutes(i)) - baseMinutes(i)) / 100)
                                        If rtiZoneWeekMinutes(i) < 0 Then rtiZoneWeekMinutes(i) = 0
                                    Next
                                End If
                            End Using
                        End Using
                    End Using
                ElseIf UseMySQL Then
                    ' Same two-query sequence, using the MySQL client classes.
                    Using cn As New MySqlConnection
                        Using cmd As New MySqlCommand(SQL, cn)
                            cn.ConnectionString = DBProvider & gTemperatureDatabase
                            cn.Open()
                            Using reader As MySqlDataReader = cmd.ExecuteReader
                                If reader.Read Then
                                    For i = 0 To rtiZoneUbound
                                        baseMinutes(i) = 0
                                        srel = "a" & (EncodeDevice(rtsZoneDeviceCode(i)) & SprinklerFields(1) & "_______________").Substring(0, 16) & "I"
                                        baseMinutes(i) = IntegerNotNull(reader, srel, 0)
                                    Next
                                Else
                                    For i = 0 To rtiZoneUbound
                                        baseMinutes(i) = 0
                                    Next
                                End If
                                reader.Close()
                                reader.Dispose()
                            End Using
                        End Using

                        Using cm As New FastString
                            With cm
                                .Add("SELECT * FROM ")
                                .Add("tblSprinklers")
                                .Add(" WHERE ")
                                .Add(SQLDateWhereGT(DateAdd(DateInterval.Day, -7, Now())))
                                .Add(" ORDER BY ")
                                .Add("SampleDate")
                                .Add(" DESC")
                                SQL = .Value
                                .Dispose()
                            End With
                        End Using

                        Using cmd2 As New MySqlCommand(SQL, cn)
                            Using reader2 As MySqlDataReader = cmd2.ExecuteReader()
                                bPast = True
                                If reader2.Read Then
                                    bPast = False
                                    For i = 0 To rtiZoneUbound
                                        srel = "a" & (EncodeDevice(rtsZoneDeviceCode(i)) & SprinklerFields(1) & "_______________").Substring(0, 16) & "I"
                                        rtiZoneWeekMinutes(i) = CInt((IntegerNotNull(reader2, srel, baseMinutes(i)) - baseMinutes(i)) / 100)
                                        If rtiZoneWeekMinutes(i) < 0 Then rtiZoneWeekMinutes(i) = 0
                                    Next
                                End If
                            End Using
                        End Using
                    End Using


                Else
                    ' Used when no other provider flag is set. It runs the same two-query sequence
                    ' through OleDb.
                    Using cn As New OleDbConnection
                        Using cmd As New OleDbCommand(SQL, cn)
                            cn.ConnectionString = DBProvider & gTemperatureDatabase
                            cn.Open()
                            Using reader As OleDbDataReader = cmd.ExecuteReader
                                If reader.Read Then
                                    For i = 0 To rtiZoneUbound
                                        baseMinutes(i) = 0
                                        srel = "a" & (EncodeDevice(rtsZoneDeviceCode(i)) & SprinklerFields(1) & "_______________").Substring(0, 16) & "I"
                                        baseMinutes(i) = IntegerNotNull(reader, srel, 0)
                                    Next
                                Else
                                    For i = 0 To rtiZoneUbound
                                        baseMinutes(i) = 0
                                    Next
                                End If
                                reader.Close()
                                reader.Dispose()
                            End Using
                        End Using

                        Using cm As New FastString
                            With cm
                                .Add("SELECT * FROM ")
                                .Add("tblSprinklers")
                                .Add(" WHERE ")
                                .Add(SQLDateWhereGT(DateAdd(DateInterval.Day, -7, Now())))
                                .Add(" ORDER BY ")
                                .Add("SampleDate")
                                .Add(" DESC")
                                SQL = .Value
                                .Dispose()
                            End With
                        End Using

                        Using cmd2 As New OleDbCommand(SQL, cn)
                            Using reader2 As OleDbDataReader = cmd2.ExecuteReader()
                                bPast = True
                                If reader2.Read Then
                                    bPast = False
                                    For i = 0 To rtiZoneUbound
                                        srel = "a" & (EncodeDevice(rtsZoneDeviceCode(i)) & SprinklerFields(1) & "_______________").Substring(0, 16) & "I"
                                        rtiZoneWeekMinutes(i) = CInt((IntegerNotNull(reader2, srel, baseMinutes(i)) - baseMinutes(i)) / 100)
                                        If rtiZoneWeekMinutes(i) < 0 Then rtiZoneWeekMinutes(i) = 0
                                    Next
                                End If
                            End Using
                        End Using
                    End Using

                End If
                ' With no sample in the past week, every zone total is set to 0 rather than
                ' keeping its previous value.
                If bPast Then
                    For i = 0 To rtiZoneUbound
                        rtiZoneWeekMinutes(i) = 0
                    Next
                End If


            End If
        Catch ex As Exception
            ' The log line carries the last SQL, the last column name tried and the database path,
            ' which identify the zone and query that failed.
            hsWritelogEx("dalraTo", sProcName & ": " & SQL & " " & srel & " " & gTemperatureDatabase, ex.Message)
        End Try
    End Sub

End Module
