' Loads the most recent saved moisture level and accumulated minutes for every irrigation zone
' from the temperature database into the module-wide zone and area arrays. A single routine does
' the same work on whichever engine is chosen by UseSQLite, UseSQL or UseMySQL, with OleDb used
' when none is set. Each engine first checks whether the qryMaxID join returns a row; if it does
' not, the routine reads tblSprinklers newest first. Only the first row read is used. For each
' zone, column names are built from the zone's encoded device code, and the shared overload
' IsDBEmpty decides whether each column holds a value or the zone gets a default.
Imports System.Data.SqlClient
Imports Mono.Data.Sqlite
Imports MySql.Data.MySqlClient
Imports System.Data.OleDb
Imports System.Math
Imports System.Net.Mail

Partial Module Database

    ''' <summary>
    ''' Does nothing when rtiVersion is 0 or Rain8DeviceDictionary is empty, so the arrays keep
    ''' their current values. Otherwise it overwrites the calculated, previous-calculated and area
    ''' moisture values and the cumulative minutes for every zone from index 0 through
    ''' rtiZoneUbound. It writes the measured moisture value only when it falls back to defaults.
    ''' Any exception ends the load at the point it was raised, so zones not yet reached keep their
    ''' old values.
    ''' </summary>
    Public Sub GetLastMoistureAndMinutes()
        Dim rst As Boolean
        Dim fldSaturation As Integer
        Dim nArea As Short
        Dim index As Short
        Dim indexDevice As String
        Dim Device As String
        Dim fldName As String = ""
        Dim sSQL As String
        Try
            '2.8.6
            If rtiVersion = 0 Then Exit Sub
            If Rain8DeviceDictionary.Count = 0 Then Exit Sub
            ' This query is run once only to test whether it returns a row. If it does, the same
            ' text is run again for the real read.
            sSQL = "SELECT tblSprinklers.* FROM qryMaxID INNER JOIN tblSprinklers ON qryMaxID.MaxOfID=tblSprinklers.ID"
            If UseSQLite Then
                Using cn As New SqliteConnection()
                    Using drSaturation As SqliteCommand = New SqliteCommand(sSQL, cn)
                        ' SQLite is the only engine that gets extra connection settings appended
                        ' here. The other branches use DBProvider and gTemperatureDatabase as they
                        ' are.
                        cn.ConnectionString = DBProvider & gTemperatureDatabase & ";Version=3;Pooling=True;Max Pool Size=100;Synchronous=Full"
                        cn.Open()
                        Using dr As SqliteDataReader = drSaturation.ExecuteReader
                            ' rst is True when the join produced no row. That is the signal to
                            ' switch to the plain table.
                            rst = Not dr.Read()
                        End Using
                    End Using
                    ' Ordering by the sample-date column descending makes the first row read the
                    ' newest sample in tblSprinklers.
                    If rst Then
                        'Use original Sprinklers table.
                        sSQL = "SELECT * FROM tblSprinklers ORDER BY " & gSQLSampleDate & " DESC"
                    End If
                    ' The first reader has been disposed by this point, so this second command can
                    ' reuse the connection that is still open.
                    Using drSaturation As New SqliteCommand(sSQL, cn)
                        Using dr As SqliteDataReader = drSaturation.ExecuteReader
                            ' The reader is advanced only once. Every zone below reads its columns
                            ' from this single row.
                            rst = Not dr.Read()
                            ' With no row at all, every zone is reset to full saturation and zero
                            ' minutes, so watering starts from a saturated state.
                            If rst Then
                                For index = 0 To rtiZoneUbound
                                    nArea = rtiZoneArea(index)
                                    ' A negative area number is folded into area slot 0, so it
                                    ' never indexes below the start of
                                    ' rtnAreaMeasuredMoistureLevel.
                                    If nArea < 0 Then nArea = 0
                                    rtnZoneCalculatedMoistureLevel(index) = rtnSaturationInches100Percent
                                    rtnZoneMeasuredMoistureLevel(index) = rtnSaturationInches100Percent
                                    rtnAreaMeasuredMoistureLevel(nArea) = rtnSaturationInches100Percent
                                    ' The previous value is set equal to the current one, so the
                                    ' first comparison after loading sees no change.
                                    rtnZonePreviousCalculatedMoistureLevel(index) = rtnZoneCalculatedMoistureLevel(index)
                                    rtiZoneCumMinutes(index) = 0
                                Next
                            Else
                                For index = 0 To rtiZoneUbound
                                    nArea = rtiZoneArea(index)
                                    If nArea < 0 Then nArea = 0
                                    Device = rtsZoneDeviceCode(index)
                                    ' The encoded device string becomes the prefix of both column
                                    ' names read for this zone.
                                    indexDevice = Rain8Module.EncodeDevice(Device)

                                    ' Column names are always 18 characters: "a", then the encoded
                                    ' device and field text padded with underscores and cut to 16,
                                    ' then "I". For example, device "X1" with field "Sat" gives
                                    ' "aX1Sat___________I", where 11 underscores fill the 16
                                    ' characters.
                                    fldName = "a" & (indexDevice & SprinklerFields(0) & "_______________").Substring(0, 16) & "I"
                                    ' A column that is missing from the row is reported as empty
                                    ' in the same way as a NULL. Either case makes the zone take
                                    ' the saturation default.
                                    rst = IsDBEmpty(dr, fldName)
                                    If rst Then
                                        If rtbDebugLog Then hsWritelog("dalraTo Debug", "GetLastMoistureAndMinutes Field " & fldName & " does not have any data yet recorded.")
                                        rtnZoneCalculatedMoistureLevel(index) = rtnSaturationInches100Percent
                                        rtnZoneMeasuredMoistureLevel(index) = rtnSaturationInches100Percent
                                        rtnAreaMeasuredMoistureLevel(nArea) = rtnSaturationInches100Percent
                                    Else
                                        ' The stored value is converted to Integer on assignment.
                                        ' It is a fixed-point number scaled by 100.
                                        fldSaturation = dr.Item(fldName)
                                        ' Integer division by 100 yields a Double, so a stored 250
                                        ' becomes 2.5. On this path the measured moisture array is
                                        ' left as it was.
                                        rtnZoneCalculatedMoistureLevel(index) = fldSaturation / 100
                                    End If
                                    rtnZonePreviousCalculatedMoistureLevel(index) = rtnZoneCalculatedMoistureLevel(index)
                                    ' This runs after both branches, so the area slot always ends
                                    ' up with this zone's calculated value. When several zones
                                    ' share an area, the highest-indexed zone is the one that
                                    ' remains.
                                    rtnAreaMeasuredMoistureLevel(nArea) = rtnZoneCalculatedMoistureLevel(index)

                                    ' The second column is built the same way from
                                    ' SprinklerFields(1) and holds the zone's cumulative minutes,
                                    ' also scaled by 100.
                                    fldName = "a" & (indexDevice & SprinklerFields(1) & "_______________").Substring(0, 16) & "I"
                                    rst = IsDBEmpty(dr, fldName)
                                    If rst Then
                                        If rtbDebugLog Then hsWritelog("dalraTo Debug", "GetLastMoistureAndMinutes Field " & fldName & " does not have any data yet recorded.")
                                        ' A missing or NULL minutes column resets the count for
                                        ' this zone. This happens whatever the moisture column
                                        ' contained.
                                        rtiZoneCumMinutes(index) = 0
                                    Else
                                        fldSaturation = dr.Item(fldName)
                                        ' The stored value is divided by 100, so a stored 1500
                                        ' becomes 15 minutes.
                                        rtiZoneCumMinutes(index) = fldSaturation / 100
                                    End If

                                Next index
                            End If
                        End Using
                    End Using
                End Using

            ElseIf UseSQL Then
                ' The SQL Server branch repeats the SQLite logic step for step, with SqlClient
                ' types.
                Using cn As New SqlConnection
                    Using drSaturation As SqlCommand = New SqlCommand(sSQL, cn)
                        ' Unlike the SQLite branch, no extra settings are appended to the
                        ' connection string here.
                        cn.ConnectionString = DBProvider & gTemperatureDatabase
                        cn.Open()
                        Using dr As SqlDataReader = drSaturation.ExecuteReader
                            rst = Not dr.Read()
                        End Using
                    End Using
                    ' The fallback rule is the same as in the SQLite branch: no row from the join
                    ' means the plain table is read, newest sample first.
                    If rst Then
                        'Use original Sprinklers table.
                        sSQL = "SELECT * FROM tblSprinklers ORDER BY " & gSQLSampleDate & " DESC"
                    End If
                    ' The connection is still open from the row test and is reused for the real
                    ' read.
                    Using drSaturation As New SqlCommand(sSQL, cn)
                        Using dr As SqlDataReader = drSaturation.ExecuteReader
                            rst = Not dr.Read()
                            If rst Then
                                For index = 0 To rtiZoneUbound
                                    nArea = rtiZoneArea(index)
                                    If nArea < 0 Then nArea = 0
                                    rtnZoneCalculatedMoistureLevel(index) = rtnSaturationInches100Percent
                                    rtnZoneMeasuredMoistureLevel(index) = rtnSaturationInches100Percent
                                    rtnAreaMeasuredMoistureLevel(nArea) = rtnSaturationInches100Percent
                                    rtnZonePreviousCalculatedMoistureLevel(index) = rtnZoneCalculatedMoistureLevel(index)
                                    rtiZoneCumMinutes(index) = 0
                                Next
                            Else
                                For index = 0 To rtiZoneUbound
                                    nArea = rtiZoneArea(index)
                                    If nArea < 0 Then nArea = 0
                                    Device = rtsZoneDeviceCode(index)
                                    indexDevice = Rain8Module.EncodeDevice(Device)

                                    ' Column names are built the same way as in the SQLite branch,
                                    ' so all engines must store columns under identical names.
                                    fldName = "a" & (indexDevice & SprinklerFields(0) & "_______________").Substring(0, 16) & "I"
                                    rst = IsDBEmpty(dr, fldName)
                                    If rst Then
                                        If rtbDebugLog Then hsWritelog("dalraTo Debug", "GetLastMoistureAndMinutes Field " & fldName & " does not have any data yet recorded.")
                                        rtnZoneCalculatedMoistureLevel(index) = rtnSaturationInches100Percent
                                        rtnZoneMeasuredMoistureLevel(index) = rtnSaturationInches100Percent
                                        rtnAreaMeasuredMoistureLevel(nArea) = rtnSaturationInches100Percent
                                    Else
                                        fldSaturation = dr.Item(fldName)
                                        rtnZoneCalculatedMoistureLevel(index) = fldSaturation / 100
                                    End If
                                    rtnZonePreviousCalculatedMoistureLevel(index) = rtnZoneCalculatedMoistureLevel(index)
                                    rtnAreaMeasuredMoistureLevel(nArea) = rtnZoneCalculatedMoistureLevel(index)

                                    fldName = "a" & (indexDevice & SprinklerFields(1) & "_______________").Substring(0, 16) & "I"
                                    rst = IsDBEmpty(dr, fldName)
                                    If rst Then
                                        If rtbDebugLog Then hsWritelog("dalraTo Debug", "GetLastMoistureAndMinutes Field " & fldName & " does not have any data yet recorded.")
                                        rtiZoneCumMinutes(index) = 0
                                    Else
                                        fldSaturation = dr.Item(fldName)
                                        ' The cumulative minutes are scaled down by 100 here
                                        ' exactly as in the other branches.
                                        rtiZoneCumMinutes(index) = fldSaturation / 100
                                    End If

                                Next index
                            End If
                        End Using
                    End Using
                End Using

            ElseIf UseMySQL Then
                ' The MySQL branch follows the same two-query pattern, using the MySql.Data client
                ' types.
                Using cn As New MySqlConnection
                    Using drSaturation As MySqlCommand = New MySqlCommand(sSQL, cn)
                        cn.ConnectionString = DBProvider & gTemperatureDatabase
                        cn.Open()
                        Using dr As MySqlDataReader = drSaturation.ExecuteReader
                            rst = Not dr.Read()
                        End Using
                    End Using
                    If rst Then
                        'Use original Sprinklers table.
                        sSQL = "SELECT * FROM tblSprinklers ORDER BY " & gSQLSampleDate & " DESC"
                    End If
                    ' Only the variable name differs from the other branches. It runs the query
                    ' chosen above on the same open connection.
                    Using drDatalogSensor As New MySqlCommand(sSQL, cn)
                        Using dr As MySqlDataReader = drDatalogSensor.ExecuteReader
                            rst = Not dr.Read()
                            If rst Then
                                For index = 0 To rtiZoneUbound
                                    nArea = rtiZoneArea(index)
                                    If nArea < 0 Then nArea = 0
                                    rtnZoneCalculatedMoistureLevel(index) = rtnSaturationInches100Percent
                                    rtnZoneMeasuredMoistureLevel(index) = rtnSaturationInches100Percent
                                    rtnAreaMeasuredMoistureLevel(nArea) = rtnSaturationInches100Percent
                                    rtnZonePreviousCalculatedMoistureLevel(index) = rtnZoneCalculatedMoistureLevel(index)
                                    rtiZoneCumMinutes(index) = 0
                                Next
                            Else
                                For index = 0 To rtiZoneUbound
                                    nArea = rtiZoneArea(index)
                                    If nArea < 0 Then nArea = 0
                                    Device = rtsZoneDeviceCode(index)
                                    indexDevice = Rain8Module.EncodeDevice(Device)

                                    ' The moisture column for the zone is named and decoded
                                    ' exactly as in the other engines.
                                    fldName = "a" & (indexDevice & SprinklerFields(0) & "_______________").Substring(0, 16) & "I"
                                    rst = IsDBEmpty(dr, fldName)
                                    If rst Then
                                        If rtbDebugLog Then hsWritelog("dalraTo Debug", "GetLastMoistureAndMinutes Field " & fldName & " does not have any data yet recorded.")
                                        rtnZoneCalculatedMoistureLevel(index) = rtnSaturationInches100Percent
                                        rtnZoneMeasuredMoistureLevel(index) = rtnSaturationInches100Percent
                                        rtnAreaMeasuredMoistureLevel(nArea) = rtnSaturationInches100Percent
                                    Else
                                        fldSaturation = dr.Item(fldName)
                                        rtnZoneCalculatedMoistureLevel(index) = fldSaturation / 100
                                    End If
                                    rtnZonePreviousCalculatedMoistureLevel(index) = rtnZoneCalculatedMoistureLevel(index)
                                    rtnAreaMeasuredMoistureLevel(nArea) = rtnZoneCalculatedMoistureLevel(index)

                                    fldName = "a" & (indexDevice & SprinklerFields(1) & "_______________").Substring(0, 16) & "I"
                                    rst = IsDBEmpty(dr, fldName)
                                    If rst Then
                                        If rtbDebugLog Then hsWritelog("dalraTo Debug", "GetLastMoistureAndMinutes Field " & fldName & " does not have any data yet recorded.")
                                        rtiZoneCumMinutes(index) = 0
                                    Else
                                        fldSaturation = dr.Item(fldName)
                                        ' Minutes are divided by 100 here as elsewhere, so a
                                        ' stored 4500 becomes 45.
                                        rtiZoneCumMinutes(index) = fldSaturation / 100
                                    End If

                                Next index
                            End If
                        End Using
                    End Using
                End Using

            Else
                ' OleDb is the default when no other engine flag is set. Here DBProvider supplies
                ' the provider part of the connection string.
                Using cn As New OleDbConnection
                    Using drSaturation As OleDbCommand = New OleDbCommand(sSQL, cn)
                        ' The connection string is assigned after the command is built. This works
                        ' because the command holds the same connection object, which is opened
                        ' just below.
                        cn.ConnectionString = DBProvider & gTemperatureDatabase
                        cn.Open()
                        Using dr As OleDbDataReader = drSaturation.ExecuteReader
                            rst = Not dr.Read()
                        End Using
                    End Using
                    If rst Then
                        'Use original Sprinklers table.
                        sSQL = "SELECT * FROM tblSprinklers ORDER BY " & gSQLSampleDate & " DESC"
                    End If
                    Using drSaturation As New OleDbCommand(sSQL, cn)
                        Using dr As OleDbDataReader = drSaturation.ExecuteReader
                            ' If this read finds no row, the reset loop below applies, just as for
                            ' the other engines.
                            rst = Not dr.Read()
                            If rst Then
                                For index = 0 To rtiZoneUbound
                                    nArea = rtiZoneArea(index)
                                    If nArea < 0 Then nArea = 0
                                    rtnZoneCalculatedMoistureLevel(index) = rtnSaturationInches100Percent
                                    rtnZoneMeasuredMoistureLevel(index) = rtnSaturationInches100Percent
                                    rtnAreaMeasuredMoistureLevel(nArea) = rtnSaturationInches100Percent
                                    rtnZonePreviousCalculatedMoistureLevel(index) = rtnZoneCalculatedMoistureLevel(index)
                                    rtiZoneCumMinutes(index) = 0
                                Next
                            Else
                                For index = 0 To rtiZoneUbound
                                    nArea = rtiZoneArea(index)
                                    If nArea < 0 Then nArea = 0
                                    Device = rtsZoneDeviceCode(index)
                                    indexDevice = Rain8Module.EncodeDevice(Device)

                                    fldName = "a" & (indexDevice & SprinklerFields(0) & "_______________").Substring(0, 16) & "I"
                                    rst = IsDBEmpty(dr, fldName)
                                    If rst Then
                                        If rtbDebugLog Then hsWritelog("dalraTo Debug", "GetLastMoistureAndMinutes Field " & fldName & " does not have any data yet recorded.")
                                        rtnZoneCalculatedMoistureLevel(index) = rtnSaturationInches100Percent
                                        rtnZoneMeasuredMoistureLevel(index) = rtnSaturationInches100Percent
                                        rtnAreaMeasuredMoistureLevel(nArea) = rtnSaturationInches100Percent
                                    Else
                                        fldSaturation = dr.Item(fldName)
                                        rtnZoneCalculatedMoistureLevel(index) = fldSaturation / 100
                                    End If
                                    ' The previous value is again set to the freshly loaded one,
                                    ' so later change checks start from zero.
                                    rtnZonePreviousCalculatedMoistureLevel(index) = rtnZoneCalculatedMoistureLevel(index)
                                    rtnAreaMeasuredMoistureLevel(nArea) = rtnZoneCalculatedMoistureLevel(index)

                                    fldName = "a" & (indexDevice & SprinklerFields(1) & "_______________").Substring(0, 16) & "I"
                                    rst = IsDBEmpty(dr, fldName)
                                    If rst Then
                                        If rtbDebugLog Then hsWritelog("dalraTo Debug", "GetLastMoistureAndMinutes Field " & fldName & " does not have any data yet recorded.")
                                        rtiZoneCumMinutes(index) = 0
                                    Else
                                        fldSaturation = dr.Item(fldName)
                                        ' The last column read for the last zone is left in
                                        ' fldName, which the catch handler includes in its log
                                        ' text.
                                        rtiZoneCumMinutes(index) = fldSaturation / 100
                                    End If

                                Next index
                            End If
                        End Using
                    End Using
                End Using
            End If
        Catch ex As Exception
            ' The failure is always logged, whether or not debug logging is on.
            hsWritelogEx("dalraTo Debug", "GetLastMoistureAndMinutes " & fldName, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Accepts any row-like object and looks up the column by name through late binding. This lets
    ''' one overload serve the SQLite, SQL Server, MySQL and OleDb readers alike.
    ''' </summary>
    Public Function IsDBEmpty(ByVal rst As Object, ByVal sField As String) As Boolean
        Try
            ' A DBNull value counts as empty. Any other value, including zero or an empty string,
            ' counts as present.
            If IsDBNull(rst(sField)) Then
                Return True
            Else
                Return False
            End If
        Catch
            ' Any failure of the lookup is swallowed and reported as empty, such as a column name
            ' the row does not have or a reader with no current row. Callers therefore cannot tell
            ' a missing column from a NULL one.
            Return True
        End Try
    End Function

    ''' <summary>
    ''' This overload works the same way but looks up the column by ordinal position instead of by
    ''' name.
    ''' </summary>
    Public Function IsDBEmpty(ByVal rst As Object, ByVal iField As Short) As Boolean
        Try
            If IsDBNull(rst(iField)) Then
                Return True
            Else
                Return False
            End If
        Catch
            ' An ordinal outside the row's column range is also reported as empty rather than
            ' raising an error.
            Return True
        End Try
    End Function

End Module
