' Keeps one row per hour in tblWater holding each zone's water use for that hour.
' UpdateWaterTableLastRecord first finds the row for the current hour. If there is none, it
' snapshots each zone's meter, resets the zones' hourly use counters, inserts a row stamped with
' the current time and queries again for that row's ID. It then reads that row through the backend
' that the GlobalData flags select, builds one UPDATE that sets SampleDate and one flow column per
' valid zone, and runs it after the reader and connection are closed. All per-zone state lives in
' the RTData arrays, indexed by zone position from 0 to rtiZoneUbound, and errors never leave the
' method.
Option Strict Off
Option Explicit On

Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports Mono.Data.Sqlite
Imports MySql.Data.MySqlClient

Partial Module Database
    '************************************************************************************************
    'Update Water Table
    '************************************************************************************************
    Public Sub UpdateWaterTableLastRecord()
        Dim I As Integer
        Dim rtiZone As Short
        Dim ID As Integer
        Dim rtiTempUse As Integer
        Dim rtbNewDay As Boolean
        Dim rtsZoneCode As String
        Dim Zone As Short
        Dim sSQL As String
        ' Declared as Object because ExecuteScalar can return Nothing, DBNull or a numeric ID, and
        ' each case is tested separately below.
        Dim iValue As Object
        Dim sSeparator As String
        ' Starts as an empty string so the Catch block can put it into its log message even when
        ' the failure happens before any zone has been encoded; otherwise it holds the code of the
        ' last zone processed.
        Dim sCode As String = ""
        Dim sAddress As String
        Dim sString As String

        ' Every exception is caught below and logged only when debug logging is on, so callers
        ' never see a failure and the table may be left without this hour's update.
        Try
            'exit if no zones
            If RTData.rtiVersion = 0 Then
                Exit Sub
            End If

            'exit for demo

            If GlobalData.gDemo = True Then
                Exit Sub
            End If


            ' oSB collects the comma-prefixed hourly meter snapshots only for the debug log
            ' messages; none of its text goes into any SQL statement.
            Using oSB As New FastString

                'find out if we have a record for this hour
                'if not, create it

                If RTData.rtiZoneUbound >= 0 Then
                    ' The filter is built from the top of the current hour. At 14:37, DateSerial
                    ' gives midnight of today and DateAdd adds 14 hours, giving 14:00 today. The
                    ' query text is kept in sAddress so the same lookup can be repeated after an
                    ' insert.
                    sAddress = "SELECT ID FROM tblWater WHERE " & SQLDateWhereGE(DateAdd(DateInterval.Hour, Now.Hour, DateSerial(Now.Year, Now.Month, Now.Day)))
                    iValue = ExecuteScalar(sAddress)

                    ' A non-Nothing result means a row for this hour already exists and its ID is
                    ' reused at the Else branch; only a missing result starts a new hour.
                    If iValue Is Nothing Then
                        'no record for this hour, we need to add one
                        For rtiZone = 0 To RTData.rtiZoneUbound
                            'check for valid area
                            Zone = RTData.rtiZoneArea(rtiZone)
                            ' Only area values 0 to 7 get a meter snapshot. The hourly use counter
                            ' after this If is reset for every zone, including those outside the
                            ' range.
                            If Zone >= 0 And Zone < 8 Then
                                ' The meter is read by area number but stored by zone index, so
                                ' two zones that share an area get the same snapshot.
                                RTData.rtiZoneWaterMeterReadingHour(rtiZone) = RTData.oRealTimeClass.MeasureWater(Zone)
                                'water useage
                                I = RTData.rtiZoneWaterMeterReadingHour(rtiZone) - RTData.rtiZoneWaterMeterReading(rtiZone)
                                If I > 0 And I < 20 Then
                                    RTData.rtiZoneWaterMeterReadingHour(rtiZone) = RTData.rtiZoneWaterMeterReadingHour(rtiZone) - I
                                End If
                                oSB.Add(",")
                                oSB.Add(CStr(RTData.rtiZoneWaterMeterReadingHour(rtiZone)))

                            End If
                            'resest the last hour reading
                            RTData.rtiZoneWaterUseHour(rtiZone) = 0
                        Next
                        ' The new row gets only SampleDate, set to now and wrapped in
                        ' GlobalData.Pound on both sides. The flow columns are filled by the
                        ' UPDATE built later in this method.
                        ExecuteCommand("INSERT INTO tblWater (SampleDate) SELECT " & GlobalData.Pound & Common.StdTime(DateTime.Now) & GlobalData.Pound & " AS e")
                        ' The same hour query runs again to fetch the new row's ID. This works
                        ' only if the time just inserted falls inside the filter built at the
                        ' start.
                        iValue = ExecuteScalar(sAddress)
                        ' Both DBNull and Nothing count as failure here, unlike the first lookup,
                        ' which tests only for Nothing.
                        If Not IsDBNull(iValue) And iValue IsNot Nothing Then
                            ID = CInt(iValue)

                            If RTData.rtbDebugLog = True Then
                                Common.hsWritelog("dalraTo Debug", "UpdateWaterTableLastRecord ZoneWaterMeterReadingHour=" & oSB.Value)
                            End If

                        Else
                            If RTData.rtbDebugLog = True Then
                                Common.hsWritelog("dalraTo Debug", "Unable to Add Water Table Record ZoneWaterMeterReadingHour=" & oSB.Value)
                            End If

                            ' Without an ID there is no row to update, so the method stops after
                            ' the optional log and skips the column update entirely.
                            Exit Sub
                        End If
                    Else
                        ID = CInt(iValue)
                    End If

                    'now we have record, we can update it

                    sString = "SELECT * FROM tblWater WHERE ID=" & ID

                    ' The flags are tested in order, SQLite, SQL Server, MySQL, and OleDb when
                    ' none is set, so the first true flag wins. The four branches are identical
                    ' apart from the provider classes, so any change to the column logic must be
                    ' repeated in each of them.
                    If GlobalData.UseSQLite Then
                        Using connection As New SqliteConnection, command As New SqliteCommand(sString, connection)
                            ' Only the SQLite branch appends version, pooling and synchronous
                            ' settings; the other branches use the provider prefix plus the
                            ' database path alone.
                            connection.ConnectionString = GlobalData.DBProvider & GlobalData.gTemperatureDatabase & ";Version=3;Pooling=True;Max Pool Size=100;Synchronous=Full"
                            connection.Open()
                            ' The reader stays open on the selected row while the UPDATE text is
                            ' built, because IsDBEmpty consults it for the columns handled in the
                            ' over-5000 case.
                            Using dbReader As SqliteDataReader = command.ExecuteReader()
                                'find the next zone that we need to update
                                Using sqlCommand As New FastString
                                    With sqlCommand
                                        ' SampleDate is rewritten to the current time on every
                                        ' call, so the row's timestamp moves forward within the
                                        ' hour as updates arrive.
                                        .Add("UPDATE tblWater SET ")
                                        .Add("SampleDate")
                                        .Add("=")
                                        .Add(GlobalData.Pound)
                                        .Add(Common.StdTime(DateTime.Now))
                                        .Add(GlobalData.Pound)
                                        ' The separator is always a comma, because the SampleDate
                                        ' assignment already occupies the first position in the
                                        ' SET list.
                                        sSeparator = ","
                                        For rtiZone = 0 To RTData.rtiZoneUbound
                                            'check for valid area
                                            Zone = RTData.rtiZoneArea(rtiZone)
                                            rtbNewDay = False
                                            If Zone >= 0 And Zone < 8 Then
                                                'Build water columns
                                                rtsZoneCode = RTData.rtsZoneDeviceCode(rtiZone)
                                                sCode = Rain8Module.EncodeDevice(rtsZoneCode)

                                                ' The column name is "a", then 16 characters of the
                                                ' code followed by the "WaterFlow" filler, then "N".
                                                ' For a code "Z3" this gives "aZ3WaterFlow_____N". A
                                                ' code of 16 or more characters pushes "WaterFlow"
                                                ' out entirely, and the filler is long enough that
                                                ' Substring never runs short.
                                                sString = "a" & (sCode & "WaterFlow_______________").Substring(0, 16) & "N"

                                                rtiTempUse = RTData.rtiZoneWaterUseHour(rtiZone)
                                                ' An hourly use above 5000 is handled as the new-day
                                                ' case and is never written as a value.
                                                If rtiTempUse > 5000 Then
                                                    rtbNewDay = True
                                                End If
                                                If rtbNewDay = True Then

                                                    Common.hsWritelogNoBlink("dalraTo", "UpdateWaterTable Zone " & rtiZone & " has start meter=" & RTData.rtiZoneWaterMeterReadingHour(rtiZone) & ", curent meter=" & RTData.rtiZoneWaterMeterReading(rtiZone) & ", water use=" & RTData.rtiZoneWaterUseHour(rtiZone))
                                                    ' In the over-5000 case the column is set to 0 only
                                                    ' when IsDBEmpty reports it empty, so an existing
                                                    ' value for this hour is left untouched.
                                                    If IsDBEmpty(dbReader, sString) Then
                                                        .Add(sSeparator)
                                                        .Add(sString)
                                                        .Add("=0")
                                                    End If
                                                Else
                                                    .Add(sSeparator)
                                                    .Add(sString)
                                                    .Add("=")
                                                    ' The stored value is the hourly use times 100, so
                                                    ' 37 is written as 3700. With use capped at 5000 on
                                                    ' this path, the product stays at or below 500000
                                                    ' and fits in an Integer; negative use passes
                                                    ' through scaled the same way.
                                                    .Add(CStr(rtiTempUse * 100))
                                                End If
                                            End If
                                        Next

                                        ' The WHERE clause limits the UPDATE to the row that was
                                        ' found or inserted above.
                                        .Add(" WHERE ID=")
                                        .Add(CStr(ID))
                                        ' The text is copied out before the builder is disposed,
                                        ' and it is executed only after the reader and connection
                                        ' for this branch have closed.
                                        sSQL = .Value
                                        .Dispose()
                                    End With
                                End Using
                            End Using
                        End Using
                    ElseIf GlobalData.UseSQL Then
                        ' SQL Server branch, the same logic as the SQLite branch using SqlClient
                        ' classes.
                        Using connection As New SqlConnection, command As New SqlCommand(sString, connection)
                            connection.ConnectionString = GlobalData.DBProvider & GlobalData.gTemperatureDatabase
                            connection.Open()
                            Using dbReader As SqlDataReader = command.ExecuteReader()
                                'find the next zone that we need to update
                                Using sqlCommand As New FastString
                                    With sqlCommand
                                        .Add("UPDATE tblWater SET ")
                                        .Add("SampleDate")
                                        .Add("=")
                                        .Add(GlobalData.Pound)
                                        .Add(Common.StdTime(DateTime.Now))
                                        .Add(GlobalData.Pound)
                                        sSeparator = ","
                                        For rtiZone = 0 To RTData.rtiZoneUbound
                                            'check for valid area
                                            Zone = RTData.rtiZoneArea(rtiZone)
                                            rtbNewDay = False
                                            If Zone >= 0 And Zone < 8 Then
                                                'Build water columns
                                                rtsZoneCode = RTData.rtsZoneDeviceCode(rtiZone)
                                                sCode = Rain8Module.EncodeDevice(rtsZoneCode)

                                                sString = "a" & (sCode & "WaterFlow_______________").Substring(0, 16) & "N"

                                                rtiTempUse = RTData.rtiZoneWaterUseHour(rtiZone)
                                                ' The same over-5000 rule as in the SQLite branch:
                                                ' such use is never written, and only an empty
                                                ' column is set to 0.
                                                If rtiTempUse > 5000 Then
                                                    rtbNewDay = True
                                                End If
                                                If rtbNewDay = True Then

                                                    Common.hsWritelogNoBlink("dalraTo", "UpdateWaterTable Zone " & rtiZone & " has start meter=" & RTData.rtiZoneWaterMeterReadingHour(rtiZone) & ", curent meter=" & RTData.rtiZoneWaterMeterReading(rtiZone) & ", water use=" & RTData.rtiZoneWaterUseHour(rtiZone))
                                                    If IsDBEmpty(dbReader, sString) Then
                                                        .Add(sSeparator)
                                                        .Add(sString)
                                                        .Add("=0")
                                                    End If
                                                Else
                                                    .Add(sSeparator)
                                                    .Add(sString)
                                                    .Add("=")
                                                    .Add(CStr(rtiTempUse * 100))
                                                End If
                                            End If
                                        Next

                                        .Add(" WHERE ID=")
                                        .Add(CStr(ID))
                                        sSQL = .Value
                                        .Dispose()
                                    End With
                                End Using
                            End Using
                        End Using
                    ElseIf GlobalData.UseMySQL Then
                        ' MySQL branch, the same logic using MySqlClient classes.
                        Using connection As New MySqlConnection, command As New MySqlCommand(sString, connection)
                            connection.ConnectionString = GlobalData.DBProvider & GlobalData.gTemperatureDatabase
                            connection.Open()
                            Using dbReader As MySqlDataReader = command.ExecuteReader()
                                'find the next zone that we need to update
                                Using sqlCommand As New FastString
                                    With sqlCommand
                                        .Add("UPDATE tblWater SET ")
                                        .Add("SampleDate")
                                        .Add("=")
                                        .Add(GlobalData.Pound)
                                        .Add(Common.StdTime(DateTime.Now))
                                        .Add(GlobalData.Pound)
                                        sSeparator = ","
                                        For rtiZone = 0 To RTData.rtiZoneUbound
                                            'check for valid area
                                            Zone = RTData.rtiZoneArea(rtiZone)
                                            rtbNewDay = False
                                            If Zone >= 0 And Zone < 8 Then
                                                'Build water columns
                                                rtsZoneCode = RTData.rtsZoneDeviceCode(rtiZone)
                                                sCode = Rain8Module.EncodeDevice(rtsZoneCode)

                                                sString = "a" & (sCode & "WaterFlow_______________").Substring(0, 16) & "N"

                                                rtiTempUse = RTData.rtiZoneWaterUseHour(rtiZone)
                                                ' The same over-5000 rule; the value written
                                                ' otherwise is the hourly use times 100.
                                                If rtiTempUse > 5000 Then
                                                    rtbNewDay = True
                                                End If
                                                If rtbNewDay = True Then

                                                    Common.hsWritelogNoBlink("dalraTo", "UpdateWaterTable Zone " & rtiZone & " has start meter=" & RTData.rtiZoneWaterMeterReadingHour(rtiZone) & ", curent meter=" & RTData.rtiZoneWaterMeterReading(rtiZone) & ", water use=" & RTData.rtiZoneWaterUseHour(rtiZone))
                                                    If IsDBEmpty(dbReader, sString) Then
                                                        .Add(sSeparator)
                                                        .Add(sString)
                                                        .Add("=0")
                                                    End If
                                                Else
                                                    .Add(sSeparator)
                                                    .Add(sString)
                                                    .Add("=")
                                                    .Add(CStr(rtiTempUse * 100))
                                                End If
                                            End If
                                        Next

                                        .Add(" WHERE ID=")
                                        .Add(CStr(ID))
                                        sSQL = .Value
                                        .Dispose()
                                    End With
                                End Using
                            End Using
                        End Using
                    Else
                        ' OleDb branch, used when none of the other backend flags is set.
                        Using connection As New OleDbConnection, command As New OleDbCommand(sString, connection)
                            connection.ConnectionString = GlobalData.DBProvider & GlobalData.gTemperatureDatabase
                            connection.Open()
                            Using dbReader As OleDbDataReader = command.ExecuteReader()
                                'find the next zone that we need to update
                                Using sqlCommand As New FastString
                                    With sqlCommand
                                        .Add("UPDATE tblWater SET ")
                                        .Add("SampleDate")
                                        .Add("=")
                                        .Add(GlobalData.Pound)
                                        .Add(Common.StdTime(DateTime.Now))
                                        .Add(GlobalData.Pound)
                                        sSeparator = ","
                                        For rtiZone = 0 To RTData.rtiZoneUbound
                                            'check for valid area
                                            Zone = RTData.rtiZoneArea(rtiZone)
                                            rtbNewDay = False
                                            If Zone >= 0 And Zone < 8 Then
                                                'Build water columns
                                                rtsZoneCode = RTData.rtsZoneDeviceCode(rtiZone)
                                                sCode = Rain8Module.EncodeDevice(rtsZoneCode)

                                                sString = "a" & (sCode & "WaterFlow_______________").Substring(0, 16) & "N"

                                                rtiTempUse = RTData.rtiZoneWaterUseHour(rtiZone)
                                                ' The same over-5000 rule as in the other three
                                                ' branches.
                                                If rtiTempUse > 5000 Then
                                                    rtbNewDay = True
                                                End If
                                                If rtbNewDay = True Then

                                                    Common.hsWritelogNoBlink("dalraTo", "UpdateWaterTable Zone " & rtiZone & " has start meter=" & RTData.rtiZoneWaterMeterReadingHour(rtiZone) & ", curent meter=" & RTData.rtiZoneWaterMeterReading(rtiZone) & ", water use=" & RTData.rtiZoneWaterUseHour(rtiZone))
                                                    If IsDBEmpty(dbReader, sString) Then
                                                        .Add(sSeparator)
                                                        .Add(sString)
                                                        .Add("=0")
                                                    End If
                                                Else
                                                    .Add(sSeparator)
                                                    .Add(sString)
                                                    .Add("=")
                                                    .Add(CStr(rtiTempUse * 100))
                                                End If
                                            End If
                                        Next

                                        .Add(" WHERE ID=")
                                        .Add(CStr(ID))
                                        sSQL = .Value
                                        .Dispose()
                                    End With
                                End Using
                            End Using
                        End Using

                    End If
                    'save the update to the water table
                    ExecuteCommand(sSQL)
                End If
            End Using

        Catch ex As Exception
            ' Failures are logged with the last encoded zone code to help locate the zone being
            ' processed. When an error occurs after the insert, the new row keeps only its
            ' SampleDate until a later call updates it.
            If RTData.rtbDebugLog = True Then
                Common.hsWritelogEx("dalraTo Debug", "UpdateWaterTableLastRecord " & sCode, ex.Message)
            End If

        End Try
    End Sub

End Module
