' Computes a water rate for each zone from data logged over the last iDays days and writes it into
' the module-level array rtnZoneWaterRate. That array is indexed in step with rtsZoneDeviceCode
' and rtiZoneFlow, from 0 to rtiZoneUbound. Two aggregate queries are built as text: one takes MAX
' minus MIN of each zone's cumulative minutes column in tblSprinklers, and the other sums each
' zone's flow column in tblWater. The minutes query must run first, because its per-zone totals
' become the divisors for the flow sums. The same two-query sequence is repeated for SQLite, SQL
' Server, MySQL and OleDb, chosen by module flags.
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports MySql.Data.MySqlClient
Imports GALVOLOR.Common
Imports Microsoft.VisualBasic
Imports System.Data.OleDb
Imports System.Data.SqlClient

Partial Module Database

    ''' <summary>
    ''' Only zones that have a device code and a zero configured flow get their rate from the
    ''' database. Every other zone takes rtiZoneFlow(z) as its rate. Errors are logged rather than
    ''' thrown, so callers see whatever rates were written before the error.
    ''' </summary>
    Public Sub AverageWater(ByVal iDays As Integer)
        Dim sSQL As String, sSQLSel As String, sWhere As String
        Dim strZone As String
        Dim strDate As String

        ' Holds each zone's minutes over the window. The first query fills it and the second query
        ' uses it as the divisor; entries for zones the first query skips stay at the zero that
        ' ReDim gives them.
        Dim lMinutesTot() As Int64 'total minutes for each zone
        Dim i As Int64
        Dim z As Integer

        Dim s As String = ""

        ' Sized before the Try so the array exists on every path. With rtiZoneUbound of -1, ReDim
        ' yields an empty array rather than failing.
        ReDim lMinutesTot(rtiZoneUbound)
        Try
            ' With no zones there is nothing to compute, and rtnZoneWaterRate is left untouched.
            If rtiZoneUbound < 0 Then
                Exit Sub
            End If
            ' A version of zero sets every rate to zero, including zones with a configured flow,
            ' unlike the later fallbacks that copy rtiZoneFlow.
            If rtiVersion = 0 Then 'not tracking data for this type
                For z = 0 To rtiZoneUbound
                    rtnZoneWaterRate(z) = 0
                Next
                Exit Sub
            End If

            s = ""

            ' starting with some number of days ago till right now
            sWhere = " WHERE " & SQLDateWhereGT(DateAdd("d", iDays * -1, Now))

            ' Builds the flow query's column list: one SUM per zone with a device code, aliased Q
            ' plus the zone index so the reader can look it up by zone number. sWhere keeps only
            ' rows after a cutoff of iDays before Now, e.g. iDays = 7 keeps the last week, and the
            ' same clause is reused for both tables.
            Using sbSel As New FastString
                sbSel.Add("SELECT ")
                For z = 0 To rtiZoneUbound
                    strZone = rtsZoneDeviceCode(z)
                    If strZone <> "" Then
                        sbSel.Add("SUM(")
                        ' The underscore padding guarantees at least 16 characters, so Substring
                        ' cannot throw on a short encoded code; if EncodeDevice returned "AB" the
                        ' column would be aABWaterFlow_____N. A longer encoding cuts off part or
                        ' all of the WaterFlow text, so the column name depends on the encoded
                        ' length.
                        sbSel.Add("a" & (EncodeDevice(strZone) & "WaterFlow_______________").Substring(0, 16) & "N")
                        sbSel.Add(") AS Q")
                        sbSel.Add(CStr(z))
                        sbSel.Add(",")
                    End If
                Next
                sSQLSel = sbSel.Value
                sbSel.Dispose()
            End Using
            ' When no zone has a device code there is nothing to query, so every zone takes its
            ' configured flow. Otherwise this drops the trailing comma.
            If sSQLSel = "SELECT " Then
                For z = 0 To rtiZoneUbound
                    rtnZoneWaterRate(z) = rtiZoneFlow(z) 'flow / time
                Next
                Exit Sub
            End If
            ' Drops the trailing comma left after the last SUM term.
            sSQLSel = sSQLSel.Substring(0, sSQLSel.Length - 1)

            ' sSQL becomes the flow query against tblWater; it runs second, after the minutes
            ' totals exist.
            Using sbTot As New FastString
                sbTot.Add(sSQLSel)
                sbTot.Add(" FROM ")
                sbTot.Add("tblWater")
                sbTot.Add(sWhere)
                sSQL = sbTot.Value
                sbTot.Dispose()
            End Using

            ' Builds the minutes query with the same zone filter as the flow query. The earlier
            ' "SELECT " check therefore also guarantees at least one term here, so the comma trim
            ' below cannot cut into the SELECT keyword. Each zone contributes its MAX as Q plus
            ' the index and its MIN as R plus the index.
            Using sbSel = New FastString
                sbSel.Add("SELECT ")
                For z = 0 To rtiZoneUbound
                    strZone = rtsZoneDeviceCode(z)
                    If strZone <> "" Then

                        ' Same 16-character padding rule as the flow column, with suffix I; "AB"
                        ' would give aABMinutesCum____I.
                        strDate = "a" & (EncodeDevice(strZone) & "MinutesCum_______________").Substring(0, 16) & "I"

                        sbSel.Add("MAX(")
                        sbSel.Add(strDate)
                        sbSel.Add(") AS Q")
                        sbSel.Add(CStr(z))
                        sbSel.Add(",")
                        sbSel.Add("MIN(")
                        sbSel.Add(strDate)
                        sbSel.Add(") AS R")
                        sbSel.Add(CStr(z))
                        sbSel.Add(",")
                    End If
                Next
                sSQLSel = sbSel.Value
                sbSel.Dispose()
            End Using
            sSQLSel = sSQLSel.Substring(0, sSQLSel.Length - 1)

            ' sSQLSel is reused to hold the finished minutes query against tblSprinklers, which
            ' runs first.
            Using sbSel As New FastString
                sbSel.Add(sSQLSel)
                sbSel.Add(" FROM ")
                sbSel.Add("tblSprinklers")
                sbSel.Add(sWhere)
                sSQLSel = sbSel.Value
                sbSel.Dispose()
            End Using

            ' The four backend branches do identical work; only the provider classes and
            ' connection string differ, so a change to the rate logic has to be made in all four.
            If UseSQLite = True Then
                Using cn As New Mono.Data.Sqlite.SqliteConnection
                    Using cmd As New Mono.Data.Sqlite.SqliteCommand(sSQLSel, cn)
                        ' Only SQLite gets extra connection options appended; the other providers
                        ' use DBProvider & gTemperatureDatabase as is. The string is set after the
                        ' command is created but before Open, which is when it is needed.
                        cn.ConnectionString = DBProvider & gTemperatureDatabase & ";Version=3;Pooling=True;Max Pool Size=100;Synchronous=Full"
                        cn.Open()
                        Using rs As Mono.Data.Sqlite.SqliteDataReader = cmd.ExecuteReader()
                            ' If the minutes query returns no row, every zone falls back to its
                            ' configured flow and the flow query never runs. Exit Sub inside the
                            ' Using blocks still disposes the reader, command and connection.
                            If Not rs.Read() Then 'no data at all
                                For z = 0 To rtiZoneUbound
                                    rtnZoneWaterRate(z) = rtiZoneFlow(z) 'flow / time
                                Next
                                Exit Sub
                            End If

                            ' Only zones with a device code and zero configured flow get a minutes
                            ' total; the others are settled by rtiZoneFlow in the second loop.
                            ' When IsDBEmpty reports either aggregate empty, the total is 0, which
                            ' later forces a rate of 0.
                            For z = 0 To rtiZoneUbound
                                If rtsZoneDeviceCode(z) = "" Then
                                    'nothing
                                ElseIf rtiZoneFlow(z) <> 0 Then
                                    'nothing
                                ElseIf IsDBEmpty(rs, "R" & z) Or IsDBEmpty(rs, "Q" & z) Then
                                    lMinutesTot(z) = 0
                                Else
                                    ' The growth of the cumulative counter over the window is the
                                    ' minutes run, e.g. MAX 1530 and MIN 1500 give 30. CInt
                                    ' converts to Int32, so a value beyond that range raises and
                                    ' ends in the log.
                                    lMinutesTot(z) = CInt(rs("Q" & z)) - CInt(rs("R" & z))
                                End If
                            Next
                        End Using
                    End Using
                    ' Reuses the still-open connection for the flow query once the minutes reader
                    ' has been disposed.
                    Using cmd As New Mono.Data.Sqlite.SqliteCommand(sSQL, cn)
                        Using rs As Mono.Data.Sqlite.SqliteDataReader = cmd.ExecuteReader()
                            If Not rs.Read() Then 'no data at all
                                For z = 0 To rtiZoneUbound
                                    rtnZoneWaterRate(z) = rtiZoneFlow(z) 'flow / time
                                Next
                                Exit Sub
                            End If

                            ' Branch order decides each zone. No device code or a nonzero
                            ' configured flow copies rtiZoneFlow. No minutes or an empty flow sum
                            ' gives 0. Otherwise the rate is flow sum / (minutes * 100); with a
                            ' sum of 6000 and 30 minutes that is 6000 / 3000 = 2.
                            For z = 0 To rtiZoneUbound
                                If rtsZoneDeviceCode(z) = "" Then
                                    rtnZoneWaterRate(z) = rtiZoneFlow(z) 'flow / time
                                ElseIf rtiZoneFlow(z) <> 0 Then
                                    rtnZoneWaterRate(z) = rtiZoneFlow(z) 'flow / time
                                ElseIf lMinutesTot(z) <= 0 Then 'no time in database
                                    rtnZoneWaterRate(z) = 0
                                ElseIf IsDBEmpty(rs, "Q" & z) Then 'no flow in database
                                    rtnZoneWaterRate(z) = 0
                                Else
                                    i = CInt(rs("Q" & z))
                                    If lMinutesTot(z) > 0 Then
                                        ' The product is formed in Int64 before conversion to
                                        ' Single, so multiplying an Int32-sized minutes total by
                                        ' 100 cannot overflow.
                                        rtnZoneWaterRate(z) = CSng(i) / CSng(lMinutesTot(z) * 100)
                                    Else 'no data
                                        rtnZoneWaterRate(z) = 0
                                    End If
                                End If
                            Next
                        End Using
                    End Using
                End Using
            ElseIf UseSQL = True Then
                ' SQL Server path; same two queries in the same order as the SQLite branch.
                Using cn As New SqlConnection
                    Using cmd As New SqlCommand(sSQLSel, cn)
                        cn.ConnectionString = DBProvider & gTemperatureDatabase
                        cn.Open()
                        Using rs As SqlDataReader = cmd.ExecuteReader()
                            If Not rs.Read() Then 'no data at all
                                For z = 0 To rtiZoneUbound
                                    rtnZoneWaterRate(z) = rtiZoneFlow(z) 'flow / time
                                Next
                                Exit Sub
                            End If

                            For z = 0 To rtiZoneUbound
                                If rtsZoneDeviceCode(z) = "" Then
                                    'nothing
                                ElseIf rtiZoneFlow(z) <> 0 Then
                                    'nothing
                                ElseIf IsDBEmpty(rs, "R" & z) Or IsDBEmpty(rs, "Q" & z) Then
                                    lMinutesTot(z) = 0
                                Else
                                    lMinutesTot(z) = CInt(rs("Q" & z)) - CInt(rs("R" & z))
                                End If
                            Next
                        End Using
                    End Using
                    ' Flow query on the same connection, run after the minutes reader closes.
                    Using cmd As New SqlCommand(sSQL, cn)
                        Using rs As SqlDataReader = cmd.ExecuteReader()
                            If Not rs.Read() Then 'no data at all
                                For z = 0 To rtiZoneUbound
                                    rtnZoneWaterRate(z) = rtiZoneFlow(z) 'flow / time
                                Next
                                Exit Sub
                            End If

                            For z = 0 To rtiZoneUbound
                                If rtsZoneDeviceCode(z) = "" Then
                                    rtnZoneWaterRate(z) = rtiZoneFlow(z) 'flow / time
                                ElseIf rtiZoneFlow(z) <> 0 Then
                                    rtnZoneWaterRate(z) = rtiZoneFlow(z) 'flow / time
                                ElseIf lMinutesTot(z) <= 0 Then 'no time in database
                                    rtnZoneWaterRate(z) = 0
                                ElseIf IsDBEmpty(rs, "Q" & z) Then 'no flow in database
                                    rtnZoneWaterRate(z) = 0
                                Else
                                    i = CInt(rs("Q" & z))
                                    If lMinutesTot(z) > 0 Then
                                        ' Same formula as the SQLite branch: flow sum over minutes
                                        ' times 100.
                                        rtnZoneWaterRate(z) = CSng(i) / CSng(lMinutesTot(z) * 100)
                                    Else 'no data
                                        rtnZoneWaterRate(z) = 0
                                    End If
                                End If
                            Next
                        End Using
                    End Using
                End Using
            ElseIf UseMySQL = True Then
                ' MySQL path; same two queries in the same order as the SQLite branch.
                Using cn As New MySqlConnection
                    Using cmd As New MySqlCommand(sSQLSel, cn)
                        cn.ConnectionString = DBProvider & gTemperatureDatabase
                        cn.Open()
                        Using rs As MySqlDataReader = cmd.ExecuteReader()
                            If Not rs.Read() Then 'no data at all
                                For z = 0 To rtiZoneUbound
                                    rtnZoneWaterRate(z) = rtiZoneFlow(z) 'flow / time
                                Next
                                Exit Sub
                            End If

                            For z = 0 To rtiZoneUbound
                                If rtsZoneDeviceCode(z) = "" Then
                                    'nothing
                                ElseIf rtiZoneFlow(z) <> 0 Then
                                    'nothing
                                ElseIf IsDBEmpty(rs, "R" & z) Or IsDBEmpty(rs, "Q" & z) Then
                                    lMinutesTot(z) = 0
                                Else
                                    lMinutesTot(z) = CInt(rs("Q" & z)) - CInt(rs("R" & z))
                                End If
                            Next
                        End Using
                    End Using
                    ' Flow query on the same MySQL connection, after the minutes totals are
                    ' filled.
                    Using cmd As New MySqlCommand(sSQL, cn)
                        Using rs As MySqlDataReader = cmd.ExecuteReader()
                            If Not rs.Read() Then 'no data at all
                                For z = 0 To rtiZoneUbound
                                    rtnZoneWaterRate(z) = rtiZoneFlow(z) 'flow / time
                                Next
                                Exit Sub
                            End If

                            For z = 0 To rtiZoneUbound
                                If rtsZoneDeviceCode(z) = "" Then
                                    rtnZoneWaterRate(z) = rtiZoneFlow(z) 'flow / time
                                ElseIf rtiZoneFlow(z) <> 0 Then
                                    rtnZoneWaterRate(z) = rtiZoneFlow(z) 'flow / time
                                ElseIf lMinutesTot(z) <= 0 Then 'no time in database
                                    rtnZoneWaterRate(z) = 0
                                ElseIf IsDBEmpty(rs, "Q" & z) Then 'no flow in database
                                    rtnZoneWaterRate(z) = 0
                                Else
                                    i = CInt(rs("Q" & z))
                                    If lMinutesTot(z) > 0 Then
                                        rtnZoneWaterRate(z) = CSng(i) / CSng(lMinutesTot(z) * 100)
                                    Else 'no data
                                        rtnZoneWaterRate(z) = 0
                                    End If
                                End If
                            Next
                        End Using
                    End Using
                End Using
            Else
                ' Any other setting falls through to OleDb, with the same two-query sequence.
                Using cn As New OleDbConnection
                    Using cmd As New OleDbCommand(sSQLSel, cn)
                        cn.ConnectionString = DBProvider & gTemperatureDatabase
                        cn.Open()
                        Using rs As OleDbDataReader = cmd.ExecuteReader()
                            If Not rs.Read() Then 'no data at all
                                For z = 0 To rtiZoneUbound
                                    rtnZoneWaterRate(z) = rtiZoneFlow(z) 'flow / time
                                Next
                                Exit Sub
                            End If

                            For z = 0 To rtiZoneUbound
                                If rtsZoneDeviceCode(z) = "" Then
                                    'nothing
                                ElseIf rtiZoneFlow(z) <> 0 Then
                                    'nothing
                                ElseIf IsDBEmpty(rs, "R" & z) Or IsDBEmpty(rs, "Q" & z) Then
                                    lMinutesTot(z) = 0
                                Else
                                    lMinutesTot(z) = CInt(rs("Q" & z)) - CInt(rs("R" & z))
                                End If
                            Next
                        End Using
                    End Using
                    ' Flow query on the same OleDb connection, after the minutes reader closes.
                    Using cmd As New OleDbCommand(sSQL, cn)
                        Using rs As OleDbDataReader = cmd.ExecuteReader()
                            If Not rs.Read() Then 'no data at all
                                For z = 0 To rtiZoneUbound
                                    rtnZoneWaterRate(z) = rtiZoneFlow(z) 'flow / time
                                Next
                                Exit Sub
                            End If

                            For z = 0 To rtiZoneUbound
                                If rtsZoneDeviceCode(z) = "" Then
                                    rtnZoneWaterRate(z) = rtiZoneFlow(z) 'flow / time
                                ElseIf rtiZoneFlow(z) <> 0 Then
                                    rtnZoneWaterRate(z) = rtiZoneFlow(z) 'flow / time
                                ElseIf lMinutesTot(z) <= 0 Then 'no time in database
                                    rtnZoneWaterRate(z) = 0
                                ElseIf IsDBEmpty(rs, "Q" & z) Then 'no flow in database
                                    rtnZoneWaterRate(z) = 0
                                Else
                                    i = CInt(rs("Q" & z))
                                    If lMinutesTot(z) > 0 Then
                                        rtnZoneWaterRate(z) = CSng(i) / CSng(lMinutesTot(z) * 100)
                                    Else 'no data
                                        rtnZoneWaterRate(z) = 0
                                    End If
                                End If
                            Next
                        End Using
                    End Using
                End Using
            End If

        Catch ex As System.Exception
            ' The log line carries only the exception message. rtnZoneWaterRate keeps any values
            ' the loops wrote before the error, so it can hold a mix of new and earlier rates.
            hsWritelogEx("dalraTo", "AverageWater " & s, ex.Message)
        End Try
    End Sub

End Module
