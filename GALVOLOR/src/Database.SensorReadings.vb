' Reads and writes weather and sensor readings in the Sensors and tblSprinklers tables through the
' module's ExecuteScalar and ExecuteCommand helpers. Numeric readings are stored as hundredths and
' divided by 100 on the way out. UpdateSensorReading writes into the newest Sensors row and, when
' the clock hour changes, first copies that row to a new one. SetLastSensorReadings caches the
' newest row's columns in LastSensorReadingDictionary, which GetLastSensorReading and
' GetLastForecastReading read, so it must run before them for their results to be current. Every
' routine except ValNum returns early when RTData.rtiVersion is 0.
Option Strict Off
Option Explicit On
Imports System.Data.OleDb
Imports Mono.Data.Sqlite
Imports MySql.Data.MySqlClient
Partial Module Database



    ''' <summary>
    ''' Returns the largest value of column sField among tblSprinklers rows dated after this moment
    ''' seven days ago; run at noon on the 10th, the cutoff is noon on the 3rd. Errors are logged
    ''' with the SQL and give 0.
    ''' </summary>
    Public Function FindMaxForWeek(ByVal sField As String) As Integer

        Dim sSQL As String = ""
        Try

            If RTData.rtiVersion = 0 Then Return 0

            Using sb1 As New FastString
                With sb1
                    .add("SELECT Max(") : .add(sField) : .add(") AS sMax FROM ") : .add("tblSprinklers") : .add(" WHERE ") : .add(SQLDateWhereGT(DateAdd(DateInterval.Day, -7, Now)))
                    sSQL = .value
                    .Dispose()
                End With
            End Using

            Dim oValue As Object = ExecuteScalar(sSQL)

            ' Max over no matching rows yields DBNull, and a missing result yields Nothing; both
            ' become 0.
            If IsDBNull(oValue) Then
                Return 0
            ElseIf oValue Is Nothing Then
                Return 0
            End If

            ' CInt rounds a fractional maximum to the nearest integer.
            Return CInt(oValue)

        Catch ex As Exception
            Common.hsWritelogEx("dalraTo", "FindMaxForWeek: " & sSQL, ex.Message)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Returns one stored reading for a device and field from the earliest tblSprinklers row after
    ''' dDate, converted from hundredths. Null, missing or failing lookups give 0.
    ''' </summary>
    Public Function HistoricalReading(ByVal sDeviceCode As String, ByVal sField As String, ByVal dDate As Date) As Single
        Dim sSQL As String = ""
        Try
            If RTData.rtiVersion = 0 Then Return 0

            'Historical readings are retrieved by a special code in the current readings field name
            ' so we have to create that code...
            Dim sSensorFieldName As String = "a" & (Rain8Module.EncodeDevice(sDeviceCode) & sField & "_______________").Substring(0, 16) & "I"

            ' The name is "a", then the encoded device code and field padded with underscores and
            ' cut to exactly 16 characters, then "I". For example, a 10-character code-plus-field
            ' gets six underscores, giving an 18-character column name. Longer input is truncated.
            Using sb1 As New FastString
                With sb1
                    ' Ordering by SampleDate puts the earliest reading after dDate first in the
                    ' result.
                    .add("SELECT ") : .add(sSensorFieldName) : .add(" From ") : .add("tblSprinklers") : .add(" WHERE ") : .add(SQLDateWhereGT(dDate)) _
                : .add(" ORDER BY ") : .add("SampleDate")
                    sSQL = .value
                    .Dispose()
                End With
            End Using

            Dim oValue As Object = ExecuteScalar(sSQL)

            If IsDBNull(oValue) Then
                Return 0.0
            ElseIf oValue Is Nothing Then
                Return 0.0
            End If

            ' Values are kept as hundredths, so a stored 2150 returns 21.5.
            Return CSng(oValue) / 100.0F

        Catch ex As Exception
            Common.hsWritelogEx("dalraTo", "HistoricalReading " & sDeviceCode & ":" & sSQL, ex.Message)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Writes one named reading into the newest Sensors row. Nothing is written in demo mode. Any
    ''' failure is logged with the field, the value and whatever SQL had been built.
    ''' </summary>
    Public Sub UpdateSensorReading(ByVal sField As String, ByVal sValue As String)
        Dim Parms() As String
        Dim sSQL As String = ""
        Try
            If GlobalData.gDemo Then Exit Sub
            If RTData.rtiVersion = 0 Then Exit Sub

            If RTData.rtbDebugLog Then Common.hsWritelog("dalraTo Debug", "UpdateSensorReading Field=" & sField & ", Value=" & sValue)

            Dim SensorID As String
            ' An empty table gives DBNull. A seed row holding only SampleDate is then inserted and
            ' its ID read back, falling back to "0". gLastDatabaseUpdate is set so the hour check
            ' below does not clone the row just created.
            Dim SensorRecID As Object = ExecuteScalar("SELECT Max(ID) FROM Sensors")

            If Not IsDBNull(SensorRecID) Then
                SensorID = CStr(SensorRecID)
            Else
                ExecuteCommand("INSERT INTO Sensors (SampleDate) VALUES (" & GlobalData.Pound & Common.StdTime(Now) & GlobalData.Pound & ")")
                SensorRecID = ExecuteScalar("SELECT Max(ID) FROM Sensors")
                If Not IsDBNull(SensorRecID) Then
                    SensorID = CStr(SensorRecID)
                Else
                    SensorID = "0"
                End If
                gLastDatabaseUpdate = Now
            End If

            ' These are the columns carried over when a new hour's row is cloned from the previous
            ' one; each must exist in Sensors or the INSERT fails.
            Dim sList As String = "SampleDate, Forecast, Wind, Rain, Humidity, Temperature, ET, Solar, CIcon, F1Max, F2Max, F3Max, F4Max, F5Max, " _
            & "F1Min, F2Min, F3Min, F4Min, F5Min, F1Rain, F2Rain, F3Rain, F4Rain, F5Rain, UV, ETHour, Source, Flow, WaterMeter1,WaterMeter2,WaterMeter3,WaterMeter4,WaterMeter5,WaterMeter6,WaterMeter7,WaterMeter8,Fert1,Fert2,Fert3,Fert4,Fert5,Fert6,Fert7,Fert8,Radiation,ExternalInhibit, " & _
            "SoilSensor1,SoilSensor2,SoilSensor3,SoilSensor4,SoilSensor5,SoilSensor6,SoilSensor7,SoilSensor8," & _
            "DiscreteSensor1,DiscreteSensor2,DiscreteSensor3,DiscreteSensor4,DiscreteSensor5,DiscreteSensor6,DiscreteSensor7,DiscreteSensor8"

            ' Adds one ZoneMoistureSensor column per zone. With rtiZoneUbound = 3 this appends
            ' ZoneMoistureSensor1 through ZoneMoistureSensor4.
            If RTData.rtbZoneMoistureSensorsUsed Then
                Dim sb3 As New FastString

                For i16 As Int16 = 0 To RTData.rtiZoneUbound
                    ' Addition binds tighter than &, so i16 + 1 is computed first and index 0
                    ' produces "ZoneMoistureSensor1".
                    sb3.add(",ZoneMoistureSensor" & i16 + 1)
                Next

                sList &= sb3.value
                sb3.Dispose()
                sb3 = Nothing
            End If

            ' On a change of clock hour, the newest row is copied into a new row. The old row
            ' stays as that hour's record, and the new row starts with its values. Later updates
            ' then target the new ID, unless the re-read returns DBNull, in which case the old ID
            ' is kept.
            If Now.Hour <> gLastDatabaseUpdate.Hour Then
                gLastDatabaseUpdate = Now
                ExecuteCommand("INSERT INTO Sensors (" & sList & ")SELECT " & sList & " FROM Sensors WHERE (((ID)=" & SensorID & "))")
                SensorRecID = ExecuteScalar("SELECT Max(ID) FROM Sensors")
                If Not IsDBNull(SensorRecID) Then SensorID = CStr(SensorRecID)
            End If

            Using sb As New FastString
                With sb
                    ' SampleDate is refreshed on every update. The trailing comma expects exactly
                    ' one field assignment from the Select below.
                    .add("UPDATE Sensors SET ") : .add("SampleDate=" & GlobalData.Pound & Common.StdTime(Now) & GlobalData.Pound & ",")

                    ' The forecast lists are pipe-separated day values. Each is written ×100 into
                    ' the F1 to F5 columns, so "72|68.5" for ForecastMax becomes
                    ' F1Max=7200,F2Max=6850.
                    Select Case sField
                        Case "ForecastMax"
                            If 1 = 1 Then
                                Parms = Split(sValue, "|")
                                ' More than five values are cut back to the first five, matching
                                ' the five F columns.
                                If Parms.Length > 5 Then ReDim Preserve Parms(0 To 4)
                                Dim sData As String()
                                ReDim sData(0 To Parms.Length - 1)
                                For i As Int32 = 0 To Parms.Length - 1
                                    sData(i) = "F" & CStr(i + 1) & "Max" & "=" & CStr(100.0! * ValNum(Parms(i)))
                                Next
                                .add(Join(sData, ","))
                            End If
                        Case "ForecastMin"
                            If 1 = 1 Then
                                Parms = Split(sValue, "|")
                                If Parms.Length > 5 Then ReDim Preserve Parms(0 To 4)
                                Dim sData As String()
                                ReDim sData(0 To Parms.Length - 1)
                                For i As Int32 = 0 To Parms.Length - 1
                                    sData(i) = "F" & CStr(i + 1) & "Min" & "=" & CStr(100.0! * ValNum(Parms(i)))
                                Next
                                .add(Join(sData, ","))
                            End If
                        Case "ForecastRain"
                            If 1 = 1 Then
                                Parms = Split(sValue, "|")
                                If Parms.Length > 5 Then ReDim Preserve Parms(0 To 4)
                                Dim sData As String()
                                ReDim sData(0 To Parms.Length - 1)
                                For i As Int32 = 0 To Parms.Length - 1
                                    sData(i) = "F" & CStr(i + 1) & "Rain" & "=" & CStr(100.0! * ValNum(Parms(i)))
                                Next
                                .add(Join(sData, ","))
                            End If
                        Case "Forecast"
                            ' Text is written as a quoted literal. Any Quote character inside it
                            ' is doubled, so it stays part of the value.
                            .add(sField & "=" & GlobalData.Quote & Replace(sValue, GlobalData.Quote, GlobalData.Quote & GlobalData.Quote) & GlobalData.Quote)
                        Case "Source"
                            ' An empty source is stored as the text Unknown.
                            If sValue <> "" Then
                                .add(sField & "=" & GlobalData.Quote & Replace(sValue, GlobalData.Quote, GlobalData.Quote & GlobalData.Quote) & GlobalData.Quote)
                            Else
                                .add(sField & "=" & GlobalData.Quote & "Unknown" & GlobalData.Quote)
                            End If
                        Case Else
                            ' Any other field is written as a plain number through ValNum, without
                            ' the ×100 applied to the forecast lists.
                            .add(sField & "=" & ValNum(sValue).ToString)
                    End Select


                    .add(" WHERE(ID=" & SensorID & ")")
                    sSQL = .value
                    .Dispose()
                    ' sSQL was captured before Dispose, so the command still runs on the complete
                    ' statement.
                    ExecuteCommand(sSQL)
                End With
            End Using

        Catch ex As Exception
            Common.hsWritelogEx("dalraTo", "UpdateSensorReading " & sField & "=" & sValue & ", SQL=" & sSQL, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Strings that IsNumeric accepts convert directly; anything else goes through
    ''' Common.MakeNumber.
    ''' </summary>
    Public Function ValNum(ByVal sNum As String) As Single
        If IsNumeric(sNum) Then Return CSng(sNum)
        Return CSng(Common.MakeNumber(sNum))
    End Function

    ''' <summary>
    ''' Returns today's total for the sensor's column, summing every Sensors row from midnight on
    ''' and converting from hundredths. A sensor with no Field instead reads the device string named
    ''' by SourceDC when Source is 4, and otherwise returns 0.
    ''' </summary>
    Public Function GetDailyCumSensorReading(ByVal oSensor As Sensor) As Int32
        Dim sSQL As String = ""

        Try
            If RTData.rtiVersion = 0 Then Return 0

            Select Case oSensor.Field
                Case ""
                    If oSensor.SourceDC <> "" And oSensor.Source = 4 Then
                        ' Device strings have HTML stripped before conversion and are not divided
                        ' by 100.
                        Return Common.MakeNumber(Common.StripHTML(GlobalData.hs.DeviceString(oSensor.SourceDC)))
                    End If

                    Return 0
                Case Else
                    sSQL = "SELECT Sum(" & oSensor.Field & ") AS SumOfET FROM Sensors"
                    ' DateSerial gives today's midnight, and the greater-or-equal comparison
                    ' includes a row stamped exactly then.
                    sSQL &= " WHERE " & SQLDateWhereGE(DateSerial(Now.Year, Now.Month, Now.Day))
            End Select

            Dim oValue As Object = ExecuteScalar(sSQL)

            If IsDBNull(oValue) Then
                Return 0
            ElseIf oValue Is Nothing Then
                Return 0
            End If

            ' A sum of 1250 gives 12.5, and CInt rounds halves to even, returning 12.
            Return CInt(CInt(oValue) / 100.0R)
        Catch ex As Exception
            Common.hsWritelogEx("dalraTo", "GetDailyCumSensorReading " & sSQL, ex.Message)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds LastSensorReadingDictionary from the newest Sensors row, keyed by column name with
    ''' values as strings. If the table is empty, the dictionary is left empty.
    ''' </summary>
    Public Sub SetLastSensorReadings()
        Try
            If RTData.rtiVersion = 0 Then Exit Sub

            LastSensorReadingDictionary.Clear()

            Dim SensorRecID As Object = ExecuteScalar("SELECT Max(ID) FROM Sensors")
            If IsDBNull(SensorRecID) Then Exit Sub

            Dim SensorID As String = CStr(SensorRecID)

            Dim sSql As String = "SELECT * FROM Sensors WHERE ID=" & SensorID
            ' This assignment shares the module array. ReDim Preserve below allocates a new array,
            ' so the zone columns are added only to the local copy.
            Dim arrDatabaseFields() As String = arrDatabaseField
            If RTData.rtbZoneMoistureSensorsUsed Then
                Dim sLen As Int16 = arrDatabaseField.Length
                ' The new length is the base field count plus rtiZoneUbound + 1. With 60 base
                ' fields and rtiZoneUbound = 3, slots 60 to 63 receive ZoneMoistureSensor1 to
                ' ZoneMoistureSensor4.
                ReDim Preserve arrDatabaseFields(0 To arrDatabaseField.Length - 1 + RTData.rtiZoneUbound + 1)
                For i16 As Int16 = 0 To RTData.rtiZoneUbound
                    arrDatabaseFields(sLen + i16) = "ZoneMoistureSensor" & i16 + 1
                Next

            End If

            ' The four provider branches run the same read. Only the client classes and the
            ' connection-string options differ, and OleDb is used when no other provider flag is
            ' set.
            If GlobalData.UseSQLite Then
                Using sqConnection As New SqliteConnection
                    Using sqCommand As New SqliteCommand(sSql, sqConnection)

                        sqConnection.ConnectionString = GlobalData.dbProvider & GlobalData.gTemperatureDatabase & ";Version=3;Pooling=True;Max Pool Size=100;Synchronous=Full"
                        sqConnection.Open()

                        Using sqlRdr As SqliteDataReader = sqCommand.ExecuteReader
                            If sqlRdr.Read Then
                                For Each dbField As String In arrDatabaseFields
                                    ' A NULL column is stored as an empty string. A column absent
                                    ' from the row, or a repeated field name, throws, leaving only
                                    ' the entries added so far and logging the error.
                                    LastSensorReadingDictionary.Add(dbField, sqlRdr(dbField).ToString)
                                Next
                            End If

                        End Using

                    End Using
                End Using
            ElseIf GlobalData.UseSQL Then
                Using sqlConnection As New System.Data.SqlClient.SqlConnection
                    Using sqlCommand As New System.Data.SqlClient.SqlCommand(sSql, sqlConnection)

                        sqlConnection.ConnectionString = GlobalData.dbProvider & GlobalData.gTemperatureDatabase
                        sqlConnection.Open()

                        Using sqlRdr As System.Data.SqlClient.SqlDataReader = sqlCommand.ExecuteReader
                            If sqlRdr.Read Then
                                For Each dbField As String In arrDatabaseFields
                                    LastSensorReadingDictionary.Add(dbField, sqlRdr(dbField).ToString)
                                Next
                            End If

                        End Using

                    End Using
                End Using
            ElseIf GlobalData.UseMySQL Then
                Using myConnection As New MySql.Data.MySqlClient.MySqlConnection
                    Using sqlCommand As New MySql.Data.MySqlClient.MySqlCommand(sSql, myConnection)

                        myConnection.ConnectionString = GlobalData.dbProvider & GlobalData.gTemperatureDatabase
                        myConnection.Open()

                        Using sqlRdr As MySql.Data.MySqlClient.MySqlDataReader = sqlCommand.ExecuteReader
                            If sqlRdr.Read Then
                                For Each dbField As String In arrDatabaseFields
                                    LastSensorReadingDictionary.Add(dbField, sqlRdr(dbField).ToString)
                                Next
                            End If

                        End Using

                    End Using
                End Using
            Else

                Using myConnection As New OleDbConnection
                    Using sqlCommand As New OleDbCommand(sSql, myConnection)

                        myConnection.ConnectionString = GlobalData.dbProvider & GlobalData.gTemperatureDatabase
                        myConnection.Open()

                        Using sqlRdr As OleDbDataReader = sqlCommand.ExecuteReader
                            If sqlRdr.Read Then
                                For Each dbField As String In arrDatabaseFields
                                    LastSensorReadingDictionary.Add(dbField, sqlRdr(dbField).ToString)
                                Next
                            End If

                        End Using

                    End Using
                End Using
            End If

        Catch ex As Exception
            Common.hsWritelogEx("dalraTo", "SetLastSensorReadings", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the cached reading for the sensor's column, divided by 100. The cache is filled by
    ''' SetLastSensorReadings.
    ''' </summary>
    Public Function GetLastSensorReading(ByVal oSensor As Sensor) As Single
        Try
            If RTData.rtiVersion = 0 Then Return 0

            Select Case oSensor.Field
                Case ""
                    If oSensor.SourceDC <> "" And oSensor.Source = 4 Then
                        ' Only sensors with a device code and Source 4 read a live device value.
                        ' Any other sensor with an empty Field falls out of the Select and returns
                        ' 0.
                        Return CSng(Common.MakeNumber(Common.StripHTML(GlobalData.hs.DeviceString(oSensor.SourceDC))))
                    End If
                Case Else
                    If LastSensorReadingDictionary.ContainsKey(oSensor.Field) = False Then
                        Return 0
                    End If

                    ' Val turns an empty cached string into 0, and "2150" becomes 21.5.
                    Return CSng(Val(LastSensorReadingDictionary(oSensor.Field)) / 100.0R)

            End Select

        Catch ex As Exception
            Common.hsWritelogEx("dalraTo", "GetLastSensorReading", ex.Message)
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Returns cached forecast data as a pipe-separated string. Unknown fields and any error give
    ''' "0" or zeros in each slot.
    ''' </summary>
    Public Function GetLastForecastReading(ByVal sField As String) As String
        Dim Parms() As String
        Dim ForecastField As String = ""
        Dim ForecastValue As String = "0"
        Dim sSourceValue As String = ""

        If RTData.rtiVersion = 0 OrElse sField = "" Then Return "0"

        Try
            Select Case True
                ' "Max", "Min" or "Rain" selects the F1 to F5 columns. Rain keeps two decimals, so
                ' 125 becomes 1.25. Max and Min round to whole numbers half to even, so 7250
                ' becomes 72.
                Case sField = "ForecastMax", sField = "ForecastMin", sField = "ForecastRain"
                    Dim sFieldPiece As String = Replace(sField, "Forecast", "", , , CompareMethod.Text)
                    Dim iPrecision As Int16 = 0
                    If sField = "ForecastRain" Then iPrecision = 2

                    Using sb1 As New FastString
                        With sb1
                            For i As Int16 = 0 To 4
                                ForecastField = "F" & CStr(i + 1) & sFieldPiece
                                If LastSensorReadingDictionary.ContainsKey(ForecastField) = False Then
                                    ' A column missing from the cache fills its slot with 0, so
                                    ' the result always has five entries.
                                    .add("|0")
                                Else
                                    .add("|") : .add(CStr(Math.Round(Val(LastSensorReadingDictionary(ForecastField)) / 100.0R, iPrecision)))
                                End If
                            Next
                            ' Each entry was written with a leading pipe, so the first character
                            ' is dropped.
                            ForecastValue = .value.Substring(1)
                            .Dispose()
                        End With
                    End Using

                ' Icon fields are returned exactly as cached. A field shorter than four characters
                ' makes Substring throw, which the handler turns into "0".
                Case sField.Substring(sField.Length - 4) = "Icon"
                    If LastSensorReadingDictionary.ContainsKey(sField) = False Then
                        ForecastValue = "0"
                    Else
                        ForecastValue = LastSensorReadingDictionary(sField)
                    End If

                ' Other fields hold a pipe-separated list. Five entries are taken from
                ' GlobalData.iForecastIconIndex on, so an index of 2 yields entries 2 to 6. A
                ' shorter list throws and returns "0".
                Case Else

                    If LastSensorReadingDictionary.ContainsKey(sField) = False Then
                        ForecastValue = "0|0|0|0|0"
                    Else
                        sSourceValue = LastSensorReadingDictionary(sField)
                        If sSourceValue <> "" Then
                            Parms = Split(LastSensorReadingDictionary(sField), "|")

                            Using sb1 As New FastString
                                With sb1
                                    For i1 As Int16 = GlobalData.iForecastIconIndex To GlobalData.iForecastIconIndex + 4
                                        .add("|") : .add(Parms(i1))
                                    Next
                                    ForecastValue = .value.Substring(1)
                                    .Dispose()
                                End With
                            End Using
                        Else
                            ForecastValue = "0|0|0|0|0"
                        End If
                    End If
            End Select

            ' Only this path returns the built value; every failure path returns "0" from the
            ' handler.
            Return ForecastValue

        Catch ex As Exception
            Common.hsWritelogEx("dalraTo", "GetLastForecastReading " & sField, ex.Message)
            Return "0"
        End Try
    End Function


End Module
