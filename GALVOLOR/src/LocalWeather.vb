' Reads weather readings from two kinds of source and feeds them into sensor objects, the HTML
' status display and the database. GetWeatherHawk polls a gateway over HTTP through GetURL. GetURL
' only returns a reply on a later call, so the gateway must be polled repeatedly. GetWeatherHawk
' fills sensors whose Source is 5 from fixed fields of the comma-separated reply, converting units
' where needed. GetCSVWeather starts a thread running GetCSVWeather2, which fills sensors whose
' Source is 6 from a delimited or fixed-column file, read locally or fetched over http: or ftp: by
' GetRemoteFile. That record is the first line (GetLine), the last line (ReadLastLine) or an
' hourly total built by SumLastHour. Both paths run only when WeatherSensorObjectCollection holds
' rtiSensorLast + 1 sensors, and both write to the database only when a sensor's Change returns
' True.
Imports System.IO
Imports System.Net
Imports System.Text

Module LocalWeather
    ''' <summary>
    ''' Section and ini file under which GetWeatherHawk saves the gateway's rain baseline.
    ''' </summary>
    Private Const DEV_SECTION As String = RTData.OTHERS_GROUP
    Private Const INI_NAME As String = RTData.dalraToIniFile
    Private pResponse As String, iPID As Integer
    ''' <summary>
    ''' Day of month (1 to 31) of the last gateway rain baseline reset; it starts at 0, so the first
    ''' GetWeatherHawk call after loading always takes a new baseline.
    ''' </summary>
    Private iLastWeatherHawkRainDay As Int16
    ''' <summary>
    ''' iLastCSVAccumulationHour is compared with the current hour in GetCSVWeather2; when they
    ''' match, the plain last line is read instead of an hourly sum.
    ''' </summary>
    Private iLastCSVRainDay, iLastCSVAccumulationHour As Int16
    Private sPreviousRainAccumulation, sPreviousETAccumulation As String
    ''' <summary>
    ''' Holds the thread most recently started by GetCSVWeather; earlier threads are neither tracked
    ''' nor joined.
    ''' </summary>
    Private CSVThread As System.Threading.Thread
    <VBFixedString(1000)> Private sBinaryData As String

    ''' <summary>
    ''' Works as a two-call handshake on slot 7 of rtsINET_Data, which oTCPClient.GetURL fills
    ''' asynchronously. A call that finds the slot empty starts a request and returns an empty
    ''' string. A later call that finds a reply returns it and empties the slot, so the next call
    ''' requests again. The reply returned therefore belongs to a request made by an earlier call.
    ''' </summary>
    Public Function GetURL(ByVal href As String) As String
        Dim sData As String
        Dim istep As Integer
        Try
            istep = 20
            istep = 30
            sData = rtsINET_Data(7)
            istep = 50
            If sData = "" Then
                istep = 60
                ' The slot number must match the one read above so the reply lands where the next
                ' call looks for it.
                oTCPClient.GetURL(7, href)
                istep = 90
            Else
                ' Emptying the slot hands each reply out once; the call after this one starts a
                ' fresh request instead of returning the same text again.
                istep = 120
                ' We are already requesting the ini file - lets not request it again
                rtsINET_Data(7) = ""
                istep = 130
            End If

            istep = 420
            Return sData
        Catch ex As Exception
            istep = 450
            ' Errors are logged only with debug logging on, and the caller gets an empty string,
            ' exactly as when no reply is ready yet.
            If rtbDebugLog Then
                istep = 460
                hsWritelogEx(IFACE_NAME, "Local GetURL", ex.Message)
                istep = 470
            End If
        End Try
        Return ""
    End Function
    ''' <summary>
    ''' Returns True only when a reply with exactly 49 comma-separated fields arrived. False covers
    ''' a missing collection, no gateway IP, an incomplete collection, a reply still pending in
    ''' GetURL, a reply of any other length, or an exception. Each of the radiation, temperature,
    ''' humidity, wind, rain and ET sensors is handled only when its Source is 5. The value is taken
    ''' from a fixed field, converted where the gateway's unit field differs from the configured
    ''' unit, shown through FormatHTML, and written to the database when Change returns True.
    ''' </summary>
    Public Function GetWeatherHawk() As Boolean
        Dim bReturn As Boolean = False
        Dim sReply As String
        Dim sArrayInput() As String
        Dim oSensor As Sensor, sValue As String, nRain As Single
        Const sGetIniEvents As String = "get_public_tbl.cgi?A=3"

        Dim istep As Integer

        Try
            If WeatherSensorObjectCollection Is Nothing Then Return False
            istep = 30
            If Not rtsWeatherHawkIP = "" Then
                ' Runs only once every sensor is in the collection, as for the CSV file.
                If WeatherSensorObjectCollection.Count = (rtiSensorLast + 1) Then
                    istep = 40
                    ' On the first poll this is usually empty because GetURL only starts the
                    ' request then; data comes back on a later poll.
                    sReply = GetURL("http://" & rtsWeatherHawkIP & "/" & sGetIniEvents)
                    istep = 50
                    If Not sReply = "" Then
                        istep = 60
                        sArrayInput = Split(sReply, ",")
                        istep = 70
                        ' Forty-nine fields give an upper bound of 48; any other count is not
                        ' treated as gateway data, and nothing is updated.
                        If (sArrayInput.Length - 1) = 48 Then  'We got WeatherHawk data back
                            istep = 80
                            bReturn = True
                            istep = 90
                            oSensor = rtoRadiationSensor
                            istep = 100
                            If oSensor.Source = 5 Then
                                istep = 110
                                sValue = sArrayInput(35)
                                istep = 120
                                FormatHTML(79, (sValue & " <small><font color='gray'>(WH)</font></small>"), False)
                                istep = 130
                                If oSensor.Change(sValue) Then
                                    istep = 140
                                    ' Readings are written scaled by 100, so 512.3 is passed as
                                    ' 51230.
                                    Database.UpdateSensorReading(oSensor.Field, Database.ValNum(sValue) * 100.0F)
                                    istep = 150
                                End If
                                istep = 160
                            End If

                            istep = 170
                            oSensor = Nothing
                            istep = 180
                            oSensor = rtoTemperatureSensor
                            istep = 190
                            If oSensor.Source = 5 Then
                                istep = 200
                                sValue = sArrayInput(36)
                                'if the gateway unit <> homeseer's units then convert
                                istep = 210
                                ' The temperature unit is the last character of field 12; only a
                                ' trailing C (any case) takes the Celsius branch.
                                If sArrayInput(12).Substring(sArrayInput(12).Length - 1).ToUpper = "C" Then

                                    'gw is in metric units
                                    istep = 220
                                    If rtbMetricTemp Then
                                        istep = 230
                                    Else
                                        istep = 240
                                        ' Celsius to Fahrenheit, one decimal place: 20 becomes 20
                                        ' × 9/5 + 32 = 68.
                                        sValue = Math.Round((Database.ValNum(sValue) * (9 / 5)) + 32, 1)
                                        istep = 250
                                    End If
                                    istep = 260
                                Else

                                    'gw is in US units
                                    istep = 270
                                    If rtbMetricTemp Then
                                        istep = 280
                                        ' Fahrenheit to Celsius, one decimal place: 68 becomes (68
                                        ' − 32) / 1.8 = 20.
                                        sValue = Math.Round((Database.ValNum(sValue) - 32) / (9 / 5), 1)
                                        istep = 290
                                    End If
                                    istep = 300
                                End If


                                istep = 310
                                ' The temperature display puts an underscore before the marker,
                                ' unlike the other gateway values.
                                FormatHTML(69, (sValue & "_" & "<small><font color='gray'>(WH)</font></small>"), False)

                                istep = 320
                                If oSensor.Change(sValue) Then
                                    istep = 330
                                    Database.UpdateSensorReading(oSensor.Field, Database.ValNum(sValue) * 100.0F)
                                    istep = 340
                                End If

                                istep = 350
                            End If
                            istep = 360
                            oSensor = Nothing

                            istep = 370
                            oSensor = rtoHumiditySensor
                            istep = 380
                            If oSensor.Source = 5 Then
                                istep = 390
                                sValue = sArrayInput(37)
                                istep = 400
                                FormatHTML(71, (sValue & " <small><font color='gray'>(WH)</font></small>"), False)
                                istep = 410
                                If oSensor.Change(sValue) Then
                                    istep = 420
                                    Database.UpdateSensorReading(oSensor.Field, Database.ValNum(sValue) * 100.0F)
                                    istep = 430
                                End If
                                istep = 440
                            End If
                            istep = 450
                            oSensor = Nothing

                            istep = 460
                            oSensor = rtoWindSensor
                            istep = 470
                            If oSensor.Source = 5 Then
                                istep = 480
                                sValue = sArrayInput(39)
                                'if the gateway unit <> homeseer's units then convert
                                istep = 490
                                ' The last two characters of field 15 decide the wind branch; only
                                ' MS (any case) takes the first branch.
                                If sArrayInput(15).Substring(sArrayInput(15).Length - 2).ToUpper = "MS" Then
                                    'gw is in metric units
                                    istep = 500
                                    If rtbMetricWind Then
                                        istep = 510
                                    Else
                                        'kph to mph
                                        istep = 520
                                        ' Divides by 1.60934398 and rounds to a whole number, so
                                        ' 16 gives 9.94 and then 10.
                                        sValue = Math.Round(CDbl(CStr(Database.ValNum(sValue) / 1.60934398)))
                                        istep = 530
                                    End If
                                    istep = 540
                                Else
                                    'gw is in US units
                                    istep = 550
                                    If rtbMetricWind Then
                                        'mph to kph
                                        istep = 560
                                        ' Multiplies by 1.60934398 and rounds to a whole number,
                                        ' so 10 gives 16.09 and then 16.
                                        sValue = Math.Round(CDbl(CStr(Database.ValNum(sValue) * 1.60934398)))
                                        istep = 570
                                    End If
                                    istep = 580
                                End If

                                istep = 590
                                FormatHTML(67, sValue & " <small><font color='gray'>(WH)</font></small>", False)
                                istep = 600
                                If oSensor.Change(sValue) Then
                                    istep = 610
                                    Database.UpdateSensorReading(oSensor.Field, Database.ValNum(sValue) * 100.0F)
                                    istep = 620
                                End If
                                istep = 630
                            End If
                            istep = 640
                            oSensor = Nothing

                            'GW rain in inches
                            istep = 650
                            oSensor = rtoRainSensor
                            istep = 660
                            If oSensor.Source = 5 Then
                                istep = 670
                                sValue = sArrayInput(41)
                                istep = 680
                                ' The gateway field holds a running rain total. Today's rain is
                                ' that total minus the baseline taken at the last reset, so a
                                ' total of 1.45 over a baseline of 1.20 gives 0.25.
                                nRain = CSng(Val(sValue)) - nWeatherHawkMidnightRain
                                istep = 690
                                ' The baseline resets when the total falls below it or when the
                                ' day of month differs from the last reset day. The current total
                                ' becomes the new baseline, is saved to the ini file, and the
                                ' day's rain restarts at 0.
                                If (nRain < 0) Or Not iLastWeatherHawkRainDay = Now.Day Then
                                    istep = 700
                                    hs.SaveIniSetting(DEV_SECTION, "WeatherHawkMidnightRain", sValue, INI_NAME)
                                    istep = 710
                                    nRain = 0
                                    istep = 720
                                    nWeatherHawkMidnightRain = CSng(Val(sValue))
                                    istep = 730
                                    iLastWeatherHawkRainDay = Now.Day
                                    istep = 740
                                End If
                                istep = 750
                                ' Rounded to two places before any unit conversion, so a converted
                                ' value is computed from the rounded amount.
                                sValue = Math.Round(nRain, 2)
                                istep = 760
                                ' The rain unit is the last two characters of field 17; MM (any
                                ' case) takes the millimetre branch.
                                If sArrayInput(17).Substring(sArrayInput(17).Length - 2).ToUpper = "MM" Then
                                    'gw is in metric units
                                    istep = 770
                                    If rtbMetricRain Then
                                        istep = 780
                                    Else
                                        'mm to in
                                        istep = 790
                                        ' Millimetres to inches, two places: 6.35 becomes 0.25.
                                        sValue = Math.Round(Database.ValNum(sValue) / 25.4, 2)
                                        istep = 800
                                    End If
                                    istep = 810
                                Else
                                    'gw is in US units
                                    istep = 820
                                    If rtbMetricRain Then
                                        istep = 830
                                        ' Inches to millimetres, two places: 0.25 becomes 6.35.
                                        sValue = Math.Round(Database.ValNum(sValue) * 25.4, 2)
                                        istep = 840
                                    End If
                                    istep = 850
                                End If

                                istep = 860
                                If oSensor.Change(sValue) Then
                                    istep = 870
                                    Database.UpdateSensorReading(oSensor.Field, Database.ValNum(sValue) * 100.0F)
                                    istep = 880
                                End If
                                istep = 890
                                ' Rain and ET display oSensor.Current after Change, whereas the
                                ' earlier sensors display the value just computed.
                                FormatHTML(68, (oSensor.Current & " <small><font color='gray'>(WH)</font></small>"), False)
                                istep = 900

                            End If
                            istep = 910
                            oSensor = Nothing

                            istep = 920
                            oSensor = rtoETSensor
                            istep = 930
                            If oSensor.Source = 5 Then
                                istep = 940
                                sValue = sArrayInput(42)
                                'if the gateway unit <> homeseer's units then convert
                                istep = 950
                                ' ET has its own unit field (18) but shares the rtbMetricRain
                                ' setting with rain.
                                If sArrayInput(18).Substring(sArrayInput(18).Length - 2).ToUpper = "MM" Then
                                    'gw is in metric units
                                    istep = 960
                                    If rtbMetricRain Then
                                        istep = 970
                                    Else
                                        'mm to in
                                        istep = 980
                                        sValue = Math.Round(Database.ValNum(sValue) / 25.4, 2)
                                        istep = 990
                                    End If
                                    istep = 1000
                                Else
                                    'gw is in US units
                                    istep = 1010
                                    If rtbMetricRain Then
                                        istep = 1020
                                        sValue = Math.Round(Database.ValNum(sValue) * 25.4, 2)
                                        istep = 1030
                                    End If
                                    istep = 1040
                                End If

                                istep = 1050
                                If oSensor.Change(sValue) Then
                                    istep = 1060
                                    ' ET is scaled by 10000 instead of 100, so 0.15 is written as
                                    ' 1500; GetCSVWeather2 uses the same factor for ET.
                                    Database.UpdateSensorReading(oSensor.Field, Database.ValNum(sValue) * 100.0F * 100.0F)
                                    istep = 1070
                                End If

                                istep = 1080
                                FormatHTML(77, (oSensor.Current & " <small><font color='gray'>(WH)</font></small>"), False)
                                istep = 1090
                            End If
                            istep = 1100
                            oSensor = Nothing
                            istep = 1110
                        End If
                        istep = 1120
                    End If
                End If
                istep = 1130
            End If
            Return bReturn
        Catch ex As Exception
            istep = 1150
            ' Unlike GetURL, errors here are always logged; the caller sees False, the same as for
            ' an unusable reply.
            hsWritelogNoBlinkEx(IFACE_NAME, "GetWeatherHawk", ex.Message)

            Return False
        End Try
    End Function
    ''' <summary>
    ''' Starts GetCSVWeather2 on a new thread and returns at once, so the caller never waits for
    ''' file reads, downloads or the 10-second retry sleep. Each call starts its own thread and
    ''' replaces CSVThread; nothing here waits for or stops an earlier one.
    ''' </summary>
    Public Sub GetCSVWeather()
        Try

            CSVThread = New System.Threading.Thread(AddressOf GetCSVWeather2)
            CSVThread.Start()
        Catch ex As Exception
            hsWritelogNoBlinkEx(IFACE_NAME, "GetCSVWeatherThread", ex.Message)

        End Try

    End Sub
    ''' <summary>
    ''' Makes up to two attempts to load one record and apply it to every sensor whose Source is 6,
    ''' sleeping 10 seconds after each pass. The record is the first line from GetLine, the last
    ''' line from ReadLastLine, or an hourly total from SumLastHour, depending on gUseCSVLastRecord,
    ''' the queued accumulation columns and the time. Each sensor's SourceDC gives its 1-based
    ''' column, read either from the delimiter split or by character position in fixed-column files.
    ''' </summary>
    Public Sub GetCSVWeather2()
        Dim nSensorValue(rtiSensorLast) As Single
        Dim iStringStart As Int16
        Dim bEmptyString As Boolean
        Dim sFields(), sValue As String
        Dim nSensorNumber As Int16
        ' Number of read attempts; it drops after each 10-second sleep, and the loop ends early
        ' once a non-empty record has been applied.
        Dim nettempReload As Int16 = 2
        Dim bNewValuesAvailable, bDataAvailable, bRecordFound As Boolean
        Dim sPrevLine As String
        Dim nColumnLast As Integer
        Dim oSensorStruct As Sensor
        Dim sLastItem As String
        Dim oColumnCollection As Collection
        Dim nColumn As Int16
        Dim nSensorType As Short

        Dim istep As Integer
        Try
            If Not WeatherSensorObjectCollection Is Nothing Then
                Do While nettempReload > 0
                    'start reading the weather data file
                    bDataAvailable = False
                    bEmptyString = False
                    If rtbDebugLog Then hsWritelog(IFACE_NAME & " Debug", "GetCSVWeather Count=" & WeatherSensorObjectCollection.Count)
                    istep = 30
                    If Not gCSVPath = "" Then
                        ' Runs only when every sensor is present, because the loops below fetch
                        ' each sensor by key through arrWeatherSensorKey.
                        If WeatherSensorObjectCollection.Count = (rtiSensorLast + 1) Then
                            istep = 40
                            ' A path starting with http: or ftp: is accepted without further
                            ' checks; any other path must be an existing local file.
                            If (gCSVPath.Substring(0, 5).ToLower = "http:") Or (gCSVPath.Substring(0, 4).ToLower = "ftp:") OrElse (File.Exists(gCSVPath)) Then
                                'This sensor source appears valid
                                bNewValuesAvailable = False

                                'Rainfall and ET
                                oColumnCollection = New Collection
                                istep = 1011
                                ' Only sensors 0 to 12 are checked for accumulation columns. For
                                ' each Source 6 sensor named ET or Rain whose dictionary key (2
                                ' for ET, 4 for Rain) exists, the mapped column start is queued in
                                ' oColumnCollection for SumLastHour, in sensor order.
                                For nSensorNumber = 0 To 12
                                    istep = 1021
                                    With WeatherSensorObjectCollection(arrWeatherSensorKey(nSensorNumber))
                                        istep = 1031
                                        If .Source = 6 Then
                                            istep = 1191
                                            If .Field = "ET" And gCSVColumnDictionary.ContainsKey(2) Then
                                                'ET column (1,2,3) ' change the current value to match the device value
                                                bNewValuesAvailable = True
                                                oColumnCollection.Add(gCSVColumnDictionary(2))
                                                istep = 1251

                                            ElseIf .Field = "Rain" And gCSVColumnDictionary.ContainsKey(4) Then
                                                bNewValuesAvailable = True
                                                oColumnCollection.Add(gCSVColumnDictionary(4))
                                                ' rain must add only updated amounts

                                            End If
                                        End If
                                    End With
                                Next

                                sFields = Nothing
                                istep = 41
                                ' Last-record mode reads the plain last line when an hourly sum is
                                ' impossible or unwanted. That is the case when no accumulation
                                ' columns are configured or queued, when the hour equals
                                ' iLastCSVAccumulationHour, or when the minute is 0 or 1. Example:
                                ' at 14:01 the last line is used; at 14:05 with a Rain column
                                ' queued, SumLastHour runs instead.
                                If gUseCSVLastRecord And (gCSVColumnDictionary.Count = 0 Or Now.Hour = iLastCSVAccumulationHour Or Now.Minute <= 1 Or Not bNewValuesAvailable) Then
                                    'Get last line of file
                                    sLastItem = ReadLastLine(gCSVPath)

                                    istep = 181
                                    ' Delimited files are split once here; fixed-column files keep
                                    ' the whole line and use its length as the last usable column.
                                    If Not gUseCSVFixedColumn Then
                                        istep = 191
                                        sFields = Split(sLastItem, gCSVDelimiter)
                                        istep = 201
                                        nColumnLast = sFields.Length - 1
                                        istep = 211
                                    Else
                                        istep = 221
                                        nColumnLast = sLastItem.Length
                                        istep = 231
                                    End If

                                    bRecordFound = True

                                ElseIf Not gUseCSVLastRecord Then
                                    'Get next record
                                    sLastItem = GetLine()
                                    ' GetLine gives the first line of a local file, or the whole
                                    ' downloaded text for http: and ftp: paths; an empty result
                                    ' skips all parsing.
                                    If sLastItem = "" Then bEmptyString = True
                                    If Not bEmptyString Then
                                        istep = 180
                                        If Not gUseCSVFixedColumn Then
                                            istep = 190
                                            sFields = Split(sLastItem, gCSVDelimiter)
                                            istep = 200
                                            nColumnLast = sFields.Length - 1
                                            istep = 210

                                        Else
                                            'must find startpoint and endpoint for each field
                                            istep = 220
                                            ' sFields is not indexed in fixed-column mode; values
                                            ' are cut directly from sLastItem below.
                                            sFields = Split("", ",")
                                            istep = 230
                                            nColumnLast = sLastItem.Length
                                            istep = 240

                                        End If

                                    End If
                                Else
                                    'Sum the last  records of file for last hour.
                                    sLastItem = SumLastHour(gCSVPath, oColumnCollection)

                                    ' The summed line is read like the last record: split into
                                    ' fields unless the file has fixed columns.
                                    If Not gUseCSVFixedColumn Then
                                        ' The summed line has the same layout as a file row, so it
                                        ' is parsed like the last record.
                                        sFields = Split(sLastItem, gCSVDelimiter)
                                        nColumnLast = sFields.Length - 1
                                    Else
                                        nColumnLast = sLastItem.Length
                                    End If

                                End If

                                If Not bEmptyString Then
                                    istep = 250
                                    sPrevLine = sLastItem
                                End If

                                istep = 1000
                                ' An empty record (missing file, failed download, blank line)
                                ' leaves bDataAvailable False, so the outer loop sleeps and tries
                                ' once more.
                                If Not sLastItem = "" Then
                                    istep = 1010
                                    bDataAvailable = True
                                    'build new input line

                                    istep = 1020
                                    For nSensorNumber = 0 To rtiSensorLast
                                        oSensorStruct = WeatherSensorObjectCollection(arrWeatherSensorKey(nSensorNumber))
                                        istep = 1030
                                        With oSensorStruct
                                            istep = 1040
                                            If .Source = 6 Then
                                                istep = 1050
                                                ' SourceDC holds a 1-based column number. Val turns
                                                ' non-numeric text into 0, which becomes -1 and
                                                ' fails the range check, so such sensors are
                                                ' skipped.
                                                nColumn = CShort(Val(.SourceDC)) - 1
                                                istep = 1060
                                                ' In delimited mode nColumnLast is the last field
                                                ' index; in fixed mode it is the line length, so the
                                                ' test only bounds the starting character.
                                                If nColumn >= 0 And nColumn <= nColumnLast Then
                                                    istep = 1070
                                                    If gUseCSVFixedColumn Then
                                                        istep = 1080
                                                        ' Back to a 1-based character position for InStr.
                                                        nColumn += 1
                                                        istep = 1090
                                                        ' Skips leading spaces. Each pass finds the next
                                                        ' space at or after nColumn: a space right at
                                                        ' nColumn moves the start on, no space means the
                                                        ' value runs to the end of the line, and a later
                                                        ' space marks its end. Example: in '  12.5  3' with
                                                        ' SourceDC 1, the start moves from 1 to 3 and the
                                                        ' next space is at 7.
                                                        Do While nColumn < nColumnLast
                                                            istep = 1100
                                                            iStringStart = InStr(nColumn, sLastItem, " ")
                                                            istep = 1110
                                                            If iStringStart = nColumn Then
                                                                istep = 1120
                                                                nColumn += 1
                                                                istep = 1130
                                                            ElseIf iStringStart = 0 Then
                                                                istep = 1140
                                                                iStringStart = nColumnLast + 1
                                                                istep = 1150
                                                                Exit Do
                                                            Else
                                                                istep = 1170
                                                                Exit Do

                                                            End If
                                                            istep = 1190
                                                        Loop
                                                        istep = 1330
                                                        ' The start is 1-based, so nColumn − 1 is the
                                                        ' zero-based index, and the length stops just before
                                                        ' the ending space: Substring(2, 4) gives 12.5 in
                                                        ' the example above.
                                                        sValue = sLastItem.Substring(nColumn - 1, (iStringStart - nColumn))
                                                        istep = 1350

                                                    Else
                                                        istep = 1360
                                                        ' A SourceDC of 3 reads sFields(2).
                                                        sValue = sFields(nColumn)
                                                        istep = 1370

                                                    End If
                                                    If rtbDebugLog And .Field = "Rain" Then hsWritelog(IFACE_NAME & " Debug", "Rainfall Sensor = " & sValue)
                                                    ' Wind goes to SaveWind before the sign check below,
                                                    ' so a negative wind value still reaches it.
                                                    If .Field = "Wind" Then Database.SaveWind(sValue)
                                                    ' Negative values are dropped for every sensor
                                                    ' except number 0, which is recorded whatever its
                                                    ' value. Val reads only a leading number, so text
                                                    ' such as 'abc' counts as 0 and passes. CDbl on
                                                    ' non-numeric Rain or ET text throws and ends the
                                                    ' whole update through the outer Catch.
                                                    If (Val(sValue) >= 0) Or (nSensorNumber = 0) Then
                                                        'Always record the rainfall, even if None
                                                        If .Field = "ET" Or .Field = "Rain" Then sValue = Math.Round(CDbl(sValue), 2) 'Only two places to help with odd rounding issues
                                                        istep = 1380
                                                        ' The database gets .Current, the value Change kept,
                                                        ' rather than sValue; ET is scaled by 10000 and
                                                        ' everything else by 100, matching GetWeatherHawk.
                                                        If .Change(sValue) Then
                                                            istep = 1390
                                                            If .Field = "ET" Then
                                                                istep = 1400
                                                                Database.UpdateSensorReading(.Field, Database.ValNum(.Current) * 100.0F * 100.0F)
                                                                istep = 1410
                                                            Else
                                                                istep = 1420
                                                                Database.UpdateSensorReading(.Field, Database.ValNum(.Current) * 100.0F)
                                                                If rtbDebugLog And .Field = "Rain" Then hsWritelog(IFACE_NAME & " Debug", "Rainfall Recorded = " & .Current)
                                                                istep = 1430
                                                            End If
                                                            istep = 1440
                                                        End If
                                                        ' arrWeatherSensorType supplies the first FormatHTML
                                                        ' argument for this sensor number.
                                                        nSensorType = arrWeatherSensorType(nSensorNumber)
                                                        ' Sensor 0 puts an underscore before the marker.
                                                        ' Sensors 21 to 28 pass True as the last argument
                                                        ' only when the value is nonzero, and all others
                                                        ' pass False.
                                                        If nSensorNumber = 0 Then
                                                            FormatHTML(nSensorType, .Current & "_<small><font color='gray'>(csv)</font></small>", False)
                                                        ElseIf nSensorNumber >= 21 And nSensorNumber <= 28 Then 'To avoid displaying when no input
                                                            FormatHTML(nSensorType, .Current & " <small><font color='gray'>(csv)</font></small>", (Val(sValue) <> 0))
                                                        Else
                                                            FormatHTML(nSensorType, .Current & " <small><font color='gray'>(csv)</font></small>", False)

                                                        End If
                                                        istep = 1500
                                                    End If
                                                    istep = 1510
                                                End If
                                            End If
                                            istep = 1520
                                        End With
                                        istep = 1530

                                    Next
                                    istep = 1540
                                End If

                            Else
                                If rtbDebugLog Then hsWritelog(IFACE_NAME & " Debug", "CSV File " & gCSVPath & " does not exist for reading")
                                istep = 1550
                            End If

                            istep = 1560
                        End If
                        ' A record was applied, so the retry sleep is skipped; otherwise the
                        ' thread sleeps 10 seconds, even after the final attempt.
                        If bDataAvailable Then Exit Do
                    End If
                    System.Threading.Thread.Sleep(10000)
                    nettempReload -= 1
                Loop
            End If
        Catch ex As Exception
            istep = 1580
            ' Any exception ends both attempts at once and is logged with the path.
            hsWritelogNoBlinkEx(IFACE_NAME, "GetCSVWeather " & gCSVPath, ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Returns the first line of a local file, or an empty string when the file is missing. For
    ''' http: and ftp: paths it returns the entire downloaded text from GetRemoteFile.
    ''' </summary>
    Private Function GetLine() As String
        Dim fStream As FileStream
        Dim sr As StreamReader
        Dim sFileData As String

        Dim istep As Integer = 50
        Try
            If (gCSVPath.Substring(0, 5).ToLower = "http:") Or (gCSVPath.Substring(0, 4).ToLower = "ftp:") Then
                Return (GetRemoteFile(gCSVPath))
            Else


                'file exists
                If File.Exists(gCSVPath) Then
                    ' FileShare.ReadWrite lets another program keep the file open for writing
                    ' while this line is read.
                    fStream = New FileStream(gCSVPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                    Using fStream
                        istep = 60
                        sr = New StreamReader(fStream)
                        Using sr
                            istep = 70
                            sFileData = sr.ReadLine
                            sr.Close()

                        End Using
                        fStream.Close()
                    End Using
                    Return (sFileData)

                Else
                    Return ("")

                End If

            End If
        Catch ex As Exception
            istep = 90
            ' The end-of-file message is not logged while every other error is; all errors return
            ' an empty string, which GetCSVWeather2 treats as no data.
            If Not ex.Message = "Input past end of file" Then
                'Reading a file whild writing it does not throw this exception.
                istep = 1580
                hsWritelogNoBlinkEx(IFACE_NAME, "GetCSVWeather GetLine" & gCSVPath, ex.Message)
                istep = 160
            End If
            Return ""
        End Try

    End Function
    ''' <summary>
    ''' Downloads the whole resource with WebClient and decodes it as ASCII, so any byte above 127
    ''' becomes a question mark. Any failure returns an empty string, which every caller treats as
    ''' no data; it is logged only with debug logging on.
    ''' </summary>
    Private Function GetRemoteFile(ByVal sURL As String) As String
        Dim ByteArray As Byte()
        Dim sData As String
        Dim myWebClient As WebClient

        Try
            myWebClient = New WebClient
            Using myWebClient
                ByteArray = myWebClient.DownloadData(sURL)
                sData = Encoding.ASCII.GetString(ByteArray)
                ByteArray = Nothing
                myWebClient.Dispose()
                Return sData
            End Using
        Catch ex As Exception
            If rtbDebugLog Then hsWritelogEx(IFACE_NAME & " Debug", "GetRemoteFile " & sURL, ex.Message)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Returns the last non-blank line of a local file, or of a remote file first saved to
    ''' Data/LastTemp.txt under gDataPath. The file is read as raw bytes in 1000-byte windows from
    ''' the end. Trailing spaces and control characters are skipped, and the text after the last
    ''' line feed (or carriage return) up to the last printable character is the result. A window
    ''' without a break is kept, and the window before it is read and put in front.
    ''' </summary>
    Private Function ReadLastLine(ByVal sSourcePath As String) As String
        Dim nFileNumber As Integer
        Dim nRecordLen As Long = 1000
        Dim lNumberOfRecs As Long = 0
        Dim sFilePath As String = ""
        Dim lRecordNumber As Long = 0
        Dim sNewLine As String = ""
        Dim iStepLoopCounter As Integer
        Dim iStringStart, iStringEnd As Long
        Dim sBuffer As String
        Dim sSourceFile As String
        Dim iStep As Integer

        Try
            If sSourcePath.Substring(0, 5).ToLower = "http:" _
            Or sSourcePath.Substring(0, 4).ToLower = "ftp:" Then
                sSourceFile = GetRemoteFile(gCSVPath)
                If Not sSourceFile = "" Then
                    ' The downloaded text goes to a fixed temporary file, deleting any earlier
                    ' copy, so the same binary reading below serves remote and local sources.
                    sFilePath = gDataPath & Slash & "Data" & Slash & "LastTemp.txt"
                    If File.Exists(sFilePath) Then File.Delete(sFilePath)
                    Dim MyStream As FileStream
                    Dim enc As ASCIIEncoding
                    MyStream = New FileStream(sFilePath, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite)
                    enc = New System.Text.ASCIIEncoding
                    Dim b() As Byte
                    b = enc.GetBytes(sSourceFile)
                    MyStream.Write(b, 0, b.Length)

                    MyStream.Flush()
                    MyStream.Close()
                    enc = Nothing
                    b = Nothing
                    MyStream = Nothing

                Else
                    Return ""

                End If

            Else
                sFilePath = sSourcePath
            End If
            iStepLoopCounter = 0
            ' Runs at most twice. Finding a line adds an extra count, so one pass ends it. A read
            ' error inside the scan exits the inner loop, so the file is opened again for the
            ' second try.
            Do While iStepLoopCounter < 2 'This loop is only used once if a line is found. If rarely used if the data is CRLF but not this process does not find it.
                iStepLoopCounter += 1

                ' A 1000-character buffer of nulls that FileGet fills from the file, one byte per
                ' character.
                sBuffer = New String(Chr(0), 1000)
                iStep = 20
                nFileNumber = FreeFile()
                iStep = 30
                ' In Binary mode the record number passed to FileGet is a 1-based byte position.
                FileOpen(nFileNumber, sFilePath, OpenMode.Binary, OpenAccess.Read, OpenShare.Shared, sBuffer.Length)
                iStep = 40
                lNumberOfRecs = LOF(nFileNumber)
                If lNumberOfRecs > 0 Then
                    iStep = 50
                    ' The first window starts 1000 bytes before the end: a 5000-byte file is read
                    ' from position 4000, and a file shorter than 1000 bytes from position 1.
                    lRecordNumber = lNumberOfRecs - nRecordLen
                    iStep = 60
                    If lRecordNumber < 1 Then lRecordNumber = 1
                    iStep = 70
                    FileGet(nFileNumber, sBuffer, lRecordNumber, True)
                    iStep = 80
                    ' For a short file only its first lNumberOfRecs characters are scanned;
                    ' otherwise the whole buffer is.
                    If lNumberOfRecs < nRecordLen Then
                        iStep = 90
                        iStringEnd = lNumberOfRecs
                    Else
                        iStep = 100
                        iStringEnd = sBuffer.Length
                    End If

                    'Find end of line
                    iStep = 1110

                    Do
                        iStep = 2110
                        ' Trailing blanks are trimmed only while no text has been gathered; once
                        ' text is carried over from a later window, the scan goes straight to
                        ' looking for a break.
                        If sNewLine = "" Then
                            iStep = 3110
                            While iStringEnd > 2
                                Try
                                    If sBuffer.Length >= iStringEnd Then
                                        iStep = 4110
                                        ' Any character at or below a space, including CR, LF and
                                        ' nulls, counts as a trailing blank. Example: in 'a,b' LF
                                        ' '1,2' LF (8 characters) the end moves from 8 to 7, the
                                        ' final 2.
                                        If sBuffer.Substring(iStringEnd - 1, 1) > " " Then
                                            iStep = 5110

                                            Exit While

                                        Else
                                            iStep = 7110
                                            iStringEnd -= 1
                                            iStep = 8110
                                        End If
                                    Else
                                        iStringEnd = sBuffer.Length
                                    End If
                                Catch ex As Exception
                                    ' A failure here is logged, the file is closed, and after a
                                    ' one-second wait the scan of this window is abandoned,
                                    ' leaving the retry to the outer loop.
                                    If rtbDebugLog Then hsWritelog(IFACE_NAME & " Debug", "ReadLastLine Length=" & sBuffer.Length.ToString _
                                    & ", iEnd=" & iStringEnd.ToString _
                                    & ", lNumberOfRecs=" & lNumberOfRecs.ToString _
                                    & ", RecLen=" & nRecordLen.ToString _
                                    & ", iRecord=" & lRecordNumber.ToString)
                                    FileClose(nFileNumber)
                                    System.Threading.Thread.Sleep(1000)
                                    Exit Do
                                End Try
                                iStep = 9110
                            End While
                            iStep = 1210
                        End If

                        iStep = 1310
                        If iStringEnd > 2 Then
                            iStepLoopCounter += 1

                            'CRLF Found
                            iStep = 1410
                            ' InStrRev gives the 1-based position of the last line feed at or
                            ' before the end; used as a zero-based index, it points just after
                            ' that break. In the example above it finds 4, and Substring(4, 3)
                            ' gives 1,2.
                            iStringStart = InStrRev(sBuffer, vbLf, iStringEnd)
                            If iStringStart = 0 Then
                                iStep = 1510
                                ' Without a line feed, the last carriage return anywhere in the
                                ' buffer is used instead.
                                iStringStart = InStrRev(sBuffer, vbCr)
                                iStep = 1610
                            End If
                            If iStringStart > 0 Then
                                'fnd a CRLF. this is the last one.
                                iStep = 1710
                                sNewLine = sBuffer.Substring(iStringStart, iStringEnd - iStringStart) & sNewLine
                                iStep = 1810
                                Exit Do

                            Else
                                ' No break in this window: the whole text up to the end is carried
                                ' over, and the scan continues in the window before it.
                                sNewLine = sBuffer.Substring(0, iStringEnd) & sNewLine ' find the end of the file. Should never get here.
                                iStep = 1180
                            End If
                        End If
                        iStep = 1120
                        ' Steps back one window; the loop stops at the start of the file or when
                        ' EOF reports the end, and whatever text was gathered becomes the result.
                        lRecordNumber -= nRecordLen
                        iStep = 1130
                        If EOF(nFileNumber) Or (lRecordNumber < 1) Then Exit Do

                        iStep = 1140
                        FileGet(nFileNumber, sBuffer, lRecordNumber, True)
                        iStep = 1150
                        iStringEnd = sBuffer.Length
                    Loop
                End If
            Loop
            iStep = 1160
            FileClose(nFileNumber)
            iStep = 1170
            Return sNewLine
        Catch ex As Exception
            iStep = 120
            ' Any error closes the file and returns an empty string, which GetCSVWeather2 treats
            ' as no data.
            hsWritelogEx(IFACE_NAME, "ReadLastLine from File " & sFilePath & ", Record#=" & lRecordNumber & ", Length=" & lNumberOfRecs, ex.Message)
            FileClose(nFileNumber)
            iStep = 130
            Return ""
        End Try

    End Function
    ''' <summary>
    ''' Builds one record whose accumulation columns hold the total of that column over the rows
    ''' stamped with the current hour. The file is read backwards in 41000-byte blocks; for http:
    ''' and ftp: paths it is first downloaded to Data/SumTemp.txt. Rows are scanned newest first,
    ''' and the newest row containing a colon becomes the template. When the first row from another
    ''' hour is met, each total is written into the template at its column and the template is
    ''' returned. oColumnCollection holds 1-based character positions, one per summed column.
    ''' </summary>
    Function SumLastHour(ByVal sSourcePath As String, ByVal oColumnCollection As Collection) As String
        Dim sNewLine As String = ""
        Dim sSourceFile As String
        Dim nValue() As Double
        Dim sTime, sToken, sCurrentHour As String

        Try
            If sSourcePath.Substring(0, 5).ToLower = "http:" _
            Or sSourcePath.Substring(0, 4).ToLower = "ftp:" Then
                sSourceFile = GetRemoteFile(gCSVPath)
                If Not sSourceFile = "" Then
                    ' sNewLine holds a file path in this method, not a line; after this block it
                    ' names the file to read.
                    sNewLine = gDataPath & Slash & "Data" & Slash & "SumTemp.txt"
                    If File.Exists(sNewLine) Then File.Delete(sNewLine)
                    Dim MyStream As FileStream
                    Dim enc As ASCIIEncoding
                    MyStream = New FileStream(sNewLine, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite)
                    enc = New System.Text.ASCIIEncoding
                    Dim b() As Byte
                    b = enc.GetBytes(sSourceFile)
                    MyStream.Write(b, 0, b.Length)

                    MyStream.Flush()
                    MyStream.Close()
                    enc = Nothing
                    b = Nothing
                    MyStream = Nothing

                Else
                    Return ""

                End If

            Else
                sNewLine = sSourcePath
            End If

            'Read the entire file and get the names and lengths of the sensors
            Dim m_fs As FileStream
            m_fs = File.OpenRead(sNewLine)
            Using m_fs
                m_fs.Seek(0, SeekOrigin.End)
                Dim sLeftOver As String = ""
                Dim sCrLf As String = ""
                Dim iBuffLen As Integer = 41000
                Dim iStart As Integer = 1
                Try
                    ' Each pass reads one block ending at the current position, then seeks back
                    ' again so the position marks the start of the block just read.
                    Do While Not m_fs.Position <= 0
                        ' Near the start of the file the block shrinks to what remains, and iStart
                        ' 0 lets its first piece count as a row. In full blocks the first piece
                        ' may be a partial row and is skipped here.
                        If Not m_fs.Position > iBuffLen Then
                            iBuffLen = m_fs.Position
                            iStart = 0
                        End If
                        Dim myBuffer(iBuffLen - 1) As Byte
                        m_fs.Seek(-iBuffLen, SeekOrigin.Current)
                        m_fs.Read(myBuffer, 0, myBuffer.Length)
                        m_fs.Seek(-iBuffLen, SeekOrigin.Current)

                        ' Only CR LF counts as a row break.
                        Dim split() As String = Strings.Split(Encoding.ASCII.GetString(myBuffer), vbCrLf)
                        ' The partial row left at the top of the previously read, later block is
                        ' the tail of this block's last piece, so it is joined back on.
                        split(split.Length - 1) += sLeftOver
                        Dim nRow As Int32
                        Dim sSumLine As String

                        'Find columns
                        Dim nColumn As Integer
                        Dim nChars As Int32
                        Dim sValue As String
                        sCurrentHour = Now.Hour.ToString()
                        ' One total per queued column, zeroed again for each block.
                        ReDim nValue(oColumnCollection.Count - 1)
                        'set all values to 0
                        For nColumn = 0 To nValue.Length - 1
                            nValue(nColumn) = 0
                        Next
                        'Loop through each line and sum until sCurrentHour is not equal to the end of the next line

                        For nRow = split.GetUpperBound(0) To iStart Step -1  'Sum the array from bottom (newest) to top(oldest)
                            sSumLine = split(nRow)
                            ' The colon marks the time stamp; rows without one are ignored.
                            nColumn = InStr(sSumLine, ":") 'locates the start of hh:mm value for each line
                            If nColumn > 0 Then
                                ' The first timed row met, the newest in the file, becomes the
                                ' template that is returned.
                                If sCrLf = "" Then
                                    'First Loop
                                    sCrLf = sSumLine
                                End If

                                'locate the last space before hh:mm that ends the hour reading.
                                nChars = InStrRev(sSumLine, " ", nColumn)
                                ' The hour is the text between the last space before the colon and
                                ' the colon; in 'x 14:35' that is 14, compared as text with
                                ' Now.Hour.
                                If nChars > 0 Then
                                    sTime = sSumLine.Substring(nChars, nColumn - nChars - 1)
                                    ' The first row from another hour ends the scan and the totals
                                    ' so far go into the template; if the newest row is already
                                    ' from an earlier hour, every total written is 0.
                                    If Not sTime = sCurrentHour Then
                                        'Looked through the hour - validate if sum is required
                                        Dim nColumnMod As Integer = -1
                                        For Each nColumnStart As Integer In oColumnCollection
                                            'get diffence and add to sum variable for each sensor that needs it.
                                            nColumnMod += 1
                                            sValue = Math.Round(nValue(nColumnMod), 2).ToString
                                            ' From each column start, up to 11 positions are
                                            ' searched for the first non-space character, and the
                                            ' value runs to the next space.
                                            For nColumn = nColumnStart To nColumnStart + 10
                                                If Not sCrLf.Substring(nColumn - 1, 1) = " " Then
                                                    'start of number
                                                    nChars = InStr(nColumn, sCrLf, " ")
                                                    If nChars > 0 Then 'end of number
                                                        'Grab increment
                                                        sToken = sCrLf.Substring(nColumn - 1, nChars - nColumn)
                                                        'right justify to align with prior value
                                                        If sValue.Length > sToken.Length Then
                                                            ' Keeps the total right-aligned with the old value.
                                                            ' A longer total starts earlier by the difference,
                                                            ' so 12.35 over 0.02 also covers the character
                                                            ' before it. A shorter one is padded on the left, so
                                                            ' 0.1 over 0.02 becomes ' 0.1'.
                                                            nColumn -= sValue.Length - sToken.Length
                                                        Else
                                                            Do Until sValue.Length >= sToken.Length
                                                                sValue = " " & sValue
                                                            Loop
                                                        End If
                                                        ' Replaces the characters from the value's start up
                                                        ' to the space that ended it, so the rest of the
                                                        ' template keeps its positions.
                                                        sCrLf = sCrLf.Substring(0, nColumn - 1) & sValue & sCrLf.Substring(nChars - 1)
                                                        Exit For
                                                    End If

                                                End If

                                            Next

                                        Next
                                        ' Leaves the block loop; the template with totals is
                                        ' returned below.
                                        Exit Do

                                    Else
                                        ' Rows in the current hour add the numeric value found in
                                        ' each column to its total; a non-numeric token is passed
                                        ' over and the search moves to the next position.
                                        Dim nColumnMod As Integer = -1
                                        For Each nColumnStart As Integer In oColumnCollection
                                            'just start adding to the total for each line
                                            nColumnMod += 1
                                            For nColumn = nColumnStart To nColumnStart + 10
                                                If Not sSumLine.Substring(nColumn - 1, 1) = " " Then
                                                    nChars = InStr(nColumn, sSumLine, " ")
                                                    If nChars > 0 Then
                                                        sToken = sSumLine.Substring(nColumn - 1, nChars - nColumn)
                                                        If IsNumeric(sToken) Then
                                                            'Add the next increment
                                                            nValue(nColumnMod) += CDbl(sToken)
                                                            Exit For
                                                        End If
                                                    End If
                                                End If
                                            Next
                                        Next
                                    End If
                                End If
                            End If
                        Next
                        'Didn't find the process location
                        sLeftOver = split(0) 'hold this for processing the start of the next block
                    Loop
                Catch ex As Exception
                    ' Errors during the scan are logged, and the template found so far, possibly
                    ' empty, is still returned.
                    hsWritelogEx(IFACE_NAME, "SumLastHour " & sNewLine, ex.Message)

                End Try
                m_fs.Close()
                ' If every timed row read is from the current hour, the newest timed row comes
                ' back without totals written into it.
                Return sCrLf
            End Using

        Catch ex As Exception
            ' Failing to open the file returns an empty string.
            hsWritelogEx(IFACE_NAME, "SumLastHour File Not Available " & sNewLine, ex.Message)
            Return ""

        End Try

    End Function

End Module
