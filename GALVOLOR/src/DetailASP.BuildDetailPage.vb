Partial Module DetailASP

    ''' <summary>
    ''' One day of history for the device a calendar cell links to, sized for the calendar's narrow
    ''' popup. sUCDevice is the encoded device code and sDate is yyyy-MM-dd. A zone shows its valve
    ''' ON/OFF times from its d table and the minutes they add up to; for the Water Use (1),
    ''' Fertigation Mins (3) and Soil % (4) calendars it also shows that day's readings from the
    ''' same column the calendar sums. Every device shows the day's weather rows from Sensors.
    ''' Readings are stored times 100.
    ''' </summary>
    Public Function BuildDetailPage(ByVal sUCDevice As String, ByVal sDate As String, ByVal iCalendarMode As Short) As String
        Dim sHouseCode As String
        Dim sName As String
        Dim sZone As String = ""
        Dim sTable As String = ""
        Dim sField As String = ""
        Dim sLabel As String = ""
        Dim iDeviceRef As Integer
        Dim oDevice As Object
        Dim dDay As Date
        Dim dSample As Date
        Dim dOn As Date
        Dim bState As Boolean
        Dim bOn As Boolean = False
        Dim nMinutes As Double = 0
        Try
            dDay = CDate(sDate).Date
            sHouseCode = DecodeDevice(sUCDevice)

            sName = "[" & sHouseCode & "]"
            iDeviceRef = hs.DeviceExists(sHouseCode)
            If iDeviceRef > -1 Then
                oDevice = hs.GetDevice(iDeviceRef)
                If HS3 Then
                    sName &= " " & oHS.Device_Name(oDevice)
                Else
                    sName &= " " & oDevice.name
                End If
            End If
            sName = System.Net.WebUtility.HtmlEncode(sName)

            ' Only a configured zone's own code names the tables and columns, so no text from the
            ' address reaches the SQL.
            For iZone As Short = 0 To RTData.rtiZoneUbound
                If rtsZoneDeviceCode(iZone) <> "" AndAlso EncodeDevice(rtsZoneDeviceCode(iZone)) = sUCDevice Then
                    sZone = EncodeDevice(rtsZoneDeviceCode(iZone))
                    Exit For
                End If
            Next

            ' The same columns the calendar reads for these modes.
            If sZone <> "" Then
                If iCalendarMode = 1 Then
                    sTable = "tblWater"
                    sField = "a" & (sZone & "WaterFlow_______________").Substring(0, 16) & "N"
                    If rtbMetricRain Then
                        sLabel = "Ltrs"
                    Else
                        sLabel = "Gals"
                    End If
                ElseIf iCalendarMode = 3 Then
                    sTable = "tblFertigation"
                    sField = "a" & (sZone & "Fertigation_______________").Substring(0, 16) & "I"
                    sLabel = "Fert Mins"
                ElseIf iCalendarMode = 4 Then
                    sTable = "tblSprinklers"
                    sField = "a" & (sZone & "Moisture_______________").Substring(0, 16) & "I"
                    sLabel = "Soil %"
                End If
            End If

            Using oPage As New FastString
                With oPage
                    .Add("<html><head><title>")
                    .Add(sName)
                    .Add("</title><link rel=""stylesheet"" type=""text/css"" href=""/" & styleSheet & " "">")
                    .Add("<meta HTTP-EQUIV=""EXPIRES"" CONTENT=""0""><meta HTTP-EQUIV=""Pragma"" CONTENT=""no-cache"">")
                    .Add("</head><body  style="" background-color: " & bca & "; "">")
                    .Add("<div><center><small>")
                    .Add("<table border='1' frame='box'><tr>")
                    .Add(FormatCell(sName & "<br>" & dDay.ToString("D"), TABLEHEADER, "4", "Center"))
                    .Add("</tr>")

                    If sZone <> "" Then
                        .Add("<tr>")
                        .Add(FormatCell("Valve", TABLEHEADER, "2", "Center"))
                        .Add(FormatCell("State", TABLEHEADER, "2", "Center"))
                        .Add("</tr>")
                        For Each drRow As DataRow In DayRows("SampleDate,Discrete", "d" & sZone, dDay).Rows
                            dSample = DateNotNull(drRow, "SampleDate", dDay)
                            bState = IntegerNotNull(drRow, "Discrete", 0) = 1
                            .Add("<tr>")
                            .Add(FormatCell(dSample.ToString("HH:mm:ss"), TABLEROWODD, "2", "Center"))
                            If bState Then
                                .Add(FormatCell("ON", TABLEROWODD, "2", "Center"))
                            Else
                                .Add(FormatCell("OFF", TABLEROWODD, "2", "Center"))
                            End If
                            .Add("</tr>")
                            ' Each ON counts until the OFF that follows it.
                            If bState And Not bOn Then dOn = dSample
                            If bOn And Not bState Then nMinutes += (dSample - dOn).TotalMinutes
                            bOn = bState
                        Next
                        ' Still on after the last record: up to now today, or to midnight for a past day.
                        If bOn Then
                            If dDay = Today Then
                                nMinutes += (Now - dOn).TotalMinutes
                            Else
                                nMinutes += (dDay.AddDays(1) - dOn).TotalMinutes
                            End If
                        End If
                        .Add("<tr>")
                        .Add(FormatCell("Minutes ON = " & Math.Round(nMinutes, 1), TABLEHEADER, "4", "Center"))
                        .Add("</tr>")
                    End If

                    If sField <> "" Then
                        .Add("<tr>")
                        .Add(FormatCell("Time", TABLEHEADER, "2", "Center"))
                        .Add(FormatCell(sLabel, TABLEHEADER, "2", "Center"))
                        .Add("</tr>")
                        For Each drRow As DataRow In DayRows("SampleDate," & sField, sTable, dDay).Rows
                            .Add("<tr>")
                            .Add(FormatCell(DateNotNull(drRow, "SampleDate", dDay).ToString("HH:mm"), TABLEROWODD, "2", "Center"))
                            .Add(FormatCell(Math.Round(IntegerNotNull(drRow, sField, 0) / 100.0, 2), TABLEROWODD, "2", "Center"))
                            .Add("</tr>")
                        Next
                    End If

                    .Add("<tr>")
                    .Add(FormatCell("Time", TABLEHEADER, "1", "Center"))
                    If rtbMetricTemp Then
                        .Add(FormatCell("Temp&nbsp;C", TABLEHEADER, "1", "Center"))
                    Else
                        .Add(FormatCell("Temp&nbsp;F", TABLEHEADER, "1", "Center"))
                    End If
                    .Add(FormatCell("Hum&nbsp;%", TABLEHEADER, "1", "Center"))
                    If rtbMetricRain Then
                        .Add(FormatCell("Rain&nbsp;cm", TABLEHEADER, "1", "Center"))
                    Else
                        .Add(FormatCell("Rain&nbsp;in", TABLEHEADER, "1", "Center"))
                    End If
                    .Add("</tr>")
                    For Each drRow As DataRow In DayRows("SampleDate,Temperature,Humidity,Rain", "Sensors", dDay).Rows
                        .Add("<tr>")
                        .Add(FormatCell(DateNotNull(drRow, "SampleDate", dDay).ToString("HH:mm"), TABLEROWODD, "1", "Center"))
                        .Add(FormatCell(Math.Round(IntegerNotNull(drRow, "Temperature", 0) / 100.0, 1), TABLEROWODD, "1", "Center"))
                        .Add(FormatCell(Math.Round(IntegerNotNull(drRow, "Humidity", 0) / 100.0), TABLEROWODD, "1", "Center"))
                        .Add(FormatCell(Math.Round(IntegerNotNull(drRow, "Rain", 0) / 100.0, 2), TABLEROWODD, "1", "Center"))
                        .Add("</tr>")
                    Next

                    .Add("</table><br><input type='button' name='Close' value='Close' onclick='javascript:window.close();'>")
                    .Add("</small></center></div></body></html>")
                    BuildDetailPage = .Value
                    .Dispose()
                End With
            End Using

        Catch ex As Exception
            hsWritelogEx("dalraTo", "BuildDetailPage " & sUCDevice & " " & sDate, ex.Message)
            BuildDetailPage = ""
        End Try
    End Function

    ''' <summary>
    ''' Rows of sTable sampled on dDay, oldest first, with the day's bounds passed as parameters.
    ''' A missing table or column is logged and gives no rows, so the rest of the page still shows.
    ''' </summary>
    Private Function DayRows(ByVal sColumns As String, ByVal sTable As String, ByVal dDay As Date) As DataTable
        Dim dtRows As New DataTable
        Dim sSQL As String = ""
        Try
            Dim dbConn As System.Data.Common.DbConnection
            If UseSQLite Then
                dbConn = New Mono.Data.Sqlite.SqliteConnection(DBProvider & gTemperatureDatabase & ";Version=3;Pooling=True;Max Pool Size=100;Synchronous=Full")
                ' Dates are text in SQLite, so both sides go through julianday, as in SQLDateWhereGE.
                sSQL = "(julianday(" & gSQLSampleDate & ") >= julianday(@DayStart)) AND (julianday(" & gSQLSampleDate & ") < julianday(@DayEnd))"
            Else
                If UseMySQL Then
                    dbConn = New MySql.Data.MySqlClient.MySqlConnection(DBProvider & gTemperatureDatabase)
                ElseIf UseSQL Then
                    dbConn = New SqlClient.SqlConnection(DBProvider & gTemperatureDatabase)
                Else
                    dbConn = New OleDb.OleDbConnection(DBProvider & gTemperatureDatabase)
                End If
                sSQL = "(" & gSQLSampleDate & " >= @DayStart) AND (" & gSQLSampleDate & " < @DayEnd)"
            End If
            sSQL = "SELECT " & sColumns & " FROM " & sTable & " WHERE " & sSQL & " ORDER BY " & gSQLSampleDate
            Using dbConn
                dbConn.Open()
                Using dbComm As System.Data.Common.DbCommand = dbConn.CreateCommand()
                    dbComm.CommandText = sSQL
                    ' OleDb binds by position, so the parameters are added in the order they appear.
                    AddDayParameter(dbComm, "@DayStart", dDay)
                    AddDayParameter(dbComm, "@DayEnd", dDay.AddDays(1))
                    Using dbRead As System.Data.Common.DbDataReader = dbComm.ExecuteReader()
                        dtRows.Load(dbRead)
                    End Using
                End Using
            End Using
        Catch ex As Exception
            hsWritelogEx("dalraTo", "DetailPage " & sSQL, ex.Message)
        End Try
        Return dtRows
    End Function

    Private Sub AddDayParameter(ByVal dbComm As System.Data.Common.DbCommand, ByVal sName As String, ByVal dValue As Date)
        Dim dbParameter As System.Data.Common.DbParameter = dbComm.CreateParameter()
        dbParameter.ParameterName = sName
        ' SQLite compares the StdTime text form that the code stores.
        If UseSQLite Then
            dbParameter.Value = StdTime(dValue)
        Else
            dbParameter.Value = dValue
        End If
        dbComm.Parameters.Add(dbParameter)
    End Sub

End Module
