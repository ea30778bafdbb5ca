' Fetches the hourly UV forecast for the configured zip code from the EPA Envirofacts CSV service
' and publishes a UV reading to the UV sensor and the HTML page. GetEPA calls WeatherEPA, which
' builds the request and calls GetURL, then parses the CSV into an array indexed by hour. GetURL
' returns only what is already held in rtsINET_Data(6), clearing that slot once taken. If the slot
' is empty, it asks oTCPClient to fetch the address into slot 6 and returns empty text on that
' call. GetAvailableEPAData calls WeatherEPA only when data is already waiting, and otherwise
' returns two empty strings.
Imports System.IO

Module WeatherEPAModule


    ''' <summary>
    ''' Last non-empty response seen by GetURL; it is compared with each new response to tell
    ''' changed data from repeated data.
    ''' </summary>
    Private pResponse As String
    Private iPID As Integer
    Private loctime As String

    ''' <summary>
    ''' Returns two empty strings whenever nothing is ready or an error occurs, so callers can test
    ''' element 1 for emptiness in every case.
    ''' </summary>
    Public Function GetAvailableEPAData() As String()

        Dim mStep As Integer = 20
        Dim EpaW(1) As String
        mStep = 30
        EpaW(0) = ""
        mStep = 40
        EpaW(1) = ""

        Try
            mStep = 60
            ' In mode 0 the check is on the network slot, so no new request is issued from here
            ' when it is empty; in other modes a temp file must exist.
            If rtiUseIEMode = 0 Then
                mStep = 70
                If rtsINET_Data(6) <> "" Then
                    mStep = 80

                    GetAvailableEPAData = WeatherEPA()
                Else
                    GetAvailableEPAData = EpaW
                End If
            Else
                mStep = 110

                Dim UV_FileName As String = gDataPath + Slash + "Data" + Slash + "dalraTo" + Slash + "~TempEPA.txt"
                mStep = 120
                If System.IO.File.Exists(UV_FileName) Then
                    mStep = 130
                    GetAvailableEPAData = WeatherEPA()
                Else
                    GetAvailableEPAData = EpaW
                End If
            End If

        Catch ex As Exception
            mStep = 170
            If rtbDebugLog Then
                mStep = 180
                hsWritelogEx("dalraTo", "GetAvailableEPAData", ex.Message)
                mStep = 190
            End If
            GetAvailableEPAData = EpaW

        End Try
    End Function

    Public Function GetURL(ByVal href As String) As String

        Dim mStep As Integer = 20

        Try
            mStep = 30
            ' Slot 6 is shared with the oTCPClient request below, and the same index ties the
            ' request to this buffer.
            Dim Response As String = rtsINET_Data(6)
            mStep = 40
            GetURL = Response

            mStep = 50
            If Response = "" Then
                mStep = 60
                oTCPClient.GetURL(6, href)
                mStep = 90
            Else
                mStep = 100
                Dim UV_FileName As String = gDataPath + Slash + "Data" + Slash + "dalraTo" + Slash + "~TempEPA.txt"
                mStep = 120
                ' The buffer is emptied once read, so the same payload is returned only once and a
                ' later empty slot triggers a new request.
                rtsINET_Data(6) = ""
                mStep = 130
            End If

            mStep = 420
            GetURL = Response
            mStep = 440
            If Response <> "" Then
                mStep = 450
                ' The timestamp in HTML slot 87 moves only when the content differs from the
                ' previous response, so repeated payloads leave the last-changed time as it was.
                If Response <> pResponse Then
                    mStep = 460
                    FormatHTML(87, (TextualDay(Now)) & " " & Now.ToString(gTimeFormat), True)
                    mStep = 470
                End If
                mStep = 480
                If rtbDebugLog Then
                    mStep = 490
                    If pResponse = Response Then
                        mStep = 500
                        hsWritelog("dalraTo Debug", "Internet data has not changed from EPA site " + href)
                        mStep = 510
                    End If
                    mStep = 520
                End If
                mStep = 530
            Else
                ' A missing response is logged only while no reply has arrived yet.
                If pResponse = "" Then
                    mStep = 540
                    If rtbDebugLog Then
                        mStep = 550
                        hsWritelog("dalraTo Debug", "No internet data returned from EPA site " + href)
                        mStep = 560
                    End If
                    mStep = 570
                End If
            End If
            mStep = 580
            ' Empty results never overwrite pResponse, so the change test above always compares
            ' against the last real payload.
            If Response <> "" Then pResponse = Response
        Catch ex As Exception
            mStep = 600
            If rtbDebugLog Then
                mStep = 610
                hsWritelogEx("dalraTo", "EPA GetURL:", ex.Message)
                mStep = 620
            End If
            GetURL = ""
        End Try
    End Function


    Public Sub GetEPA()

        Dim mStep As Integer = 20

        Try
            Dim UV() As String
            Dim sDateUV As String
            Dim sUV As String = ""
            Dim dMidDay As Date
            Dim iDeltaNow As Long
            Dim nUV As Double
            Dim nUVSlope As Double
            Dim nHour As Integer
            mStep = 20
            If rtsZipCode <> "" Then
                mStep = 30

                UV = WeatherEPA()
                mStep = 40
                ' WeatherEPA leaves element 1 empty only when no usable response was parsed; a
                ' parsed response always has at least "0" there.
                If UV(1) <> "" Then
                    mStep = 50

                    rtdLastEPABackupDate = Now

                    ' A 26-element hourly array takes the Else branch; a shorter array is treated
                    ' as a single daily peak value and interpolated from sun position.
                    If UV.Length < 25 Then
                        mStep = 60

                        rtsLastEPAUV = UV(1)

                        Dim dSunset As Date = CType(hs.Sunset, Date)
                        Dim dEnd As Date = CType(dSunset.ToString("HH:mm:ss"), Date)

                        Dim dSunrise As Date = CType(hs.Sunrise, Date)
                        Dim dStart As Date = CType(dSunrise.ToString("HH:mm:ss"), Date)
                        mStep = 180

                        ' Midday is sunrise plus half the daylight minutes; for example sunrise
                        ' 06:00 and sunset 20:00 give 840 minutes, so midday is 13:00.
                        dMidDay = DateAdd(DateInterval.Minute, (DateDiff(DateInterval.Minute, dStart, dEnd) / 2), dStart)

                        iDeltaNow = Math.Abs(DateDiff(DateInterval.Minute, New Date(dStart.Year, dStart.Month, dStart.Day, TimeOfDay.Hour, TimeOfDay.Minute, TimeOfDay.Second), dMidDay))
                        ' The UV falls linearly from the peak at midday and reaches zero 90
                        ' minutes short of sunrise's distance from midday. With a peak of 8 and
                        ' 420 minutes to midday, the slope is 8/330; at 10:00 the gap is 180
                        ' minutes, so nUV is about 3.64 and is shown as 3.6.
                        nUVSlope = (Val(rtsLastEPAUV) / (DateDiff(DateInterval.Minute, dStart, dMidDay) - 90))
                        nUV = Val(rtsLastEPAUV) - (iDeltaNow * nUVSlope)
                        If nUV < 0 Then
                            sUV = "0"
                        Else
                            sUV = Math.Round(nUV, 1)
                        End If

                        mStep = 71
                        If rtbDebugLog Then
                            mStep = 81
                            hsWritelog("dalraTo Debug", "UV EPA nUV=" & CStr(nUV) & ",rtsLastEPAUV=" & rtsLastEPAUV & ", " & "Sunrise=" & CStr(dStart) & ", Sunset=" & CStr(dEnd) & ",UVDate= " & UV(0) & ",nUVSlope=" & CStr(nUVSlope) & ", iDeltaNow=" & CStr(iDeltaNow) & ", dMidDay=" & CStr(dMidDay))
                            mStep = 91
                        End If
                    Else
                        nHour = CType(Now.Hour, Integer)
                        mStep = 61

                        ' Now.Hour runs from 0 to 23, and WeatherEPA stores hour h at index h+1,
                        ' so index 0 stays the date.
                        rtsLastEPAUV = UV(nHour + 1)
                        sUV = rtsLastEPAUV

                    End If
                    mStep = 70
                    If rtbDebugLog Then
                        mStep = 80
                        hsWritelog("dalraTo Debug", "UV EPA Source=>" & rtoUVSensor.SourceDC & "<, UVDate=" & UV(0) & ", UV Index=" & UV(1))
                        mStep = 90
                    End If
                    mStep = 100

                ElseIf rtsLastEPAUV = "" Then
                    mStep = 110
                    Return
                Else
                    sUV = rtsLastEPAUV
                End If
                mStep = 590
                mStep = 600
                With rtoUVSensor
                    mStep = 610

                    If .Source = SourceType.EPA_UV Then 'EPA

                        ' UV(0) holds the measurement date from WeatherEPA, or is empty when
                        ' nothing was parsed, which shows as "Unknown".
                        If IsDate(UV(0)) Then
                            sDateUV = FormatDateTime(CDate(UV(0)), DateFormat.ShortDate)
                        Else
                            sDateUV = "Unknown"
                        End If

                        mStep = 620
                        FormatHTML(78, sUV & " <small><font color='gray'>" & "(EPA)" & "</font></small><br>" & "<small>" & "for " & sDateUV & "</small>", False)
                        mStep = 630
                        If .Change(sUV) Then
                            mStep = 640
                            ' The reading is scaled by 100 before it is stored, and only when the
                            ' sensor reports a change.
                            UpdateSensorReading(rtoUVSensor.Field, CStr(ValNum(sUV) * 100.0F))
                            mStep = 650
                        End If

                        mStep = 660
                    End If
                    mStep = 670
                End With

                mStep = 680
                mStep = 690
            End If
        Catch ex As Exception
            mStep = 710
            hsWritelogNoBlinkEx("dalraTo", "GetEPA", ex.Message)
        End Try
    End Sub

    Public Function WeatherEPA() As String()
        Dim EpaW(1) As String
        Dim mStep As Integer = 20
        EpaW(0) = ""
        mStep = 30
        EpaW(1) = ""

        Try
            mStep = 40
            ' The zip code is inserted unencoded, and the service is asked for CSV rows.
            Dim sUrl As String = "http://iaspub.epa.gov/enviro/efservice/getEnvirofactsUVHOURLY/ZIP/" & rtsZipCode & "/CSV"
            Dim Response As String
            mStep = 60

            Response = GetURL(sUrl)
            mStep = 70
            If rtbDebugLog Then
                mStep = 80
                hsWritelog("dalraTo Debug", "WeatherEPA Data=" & Left(Response, 100))
                mStep = 90
            End If
            ' GetURL returns empty text on the call that only starts a request, so an empty result
            ' here is the normal first-call outcome.
            If Response Is Nothing Then
                Return EpaW
            End If

            If Response = "" Then
                Return EpaW
            End If

            Dim lines() As String = Response.Split(Chr(10))

            ' Fewer than two lines means a header with no data rows, so the two-element empty
            ' result is kept.
            If lines.Length < 2 Then
                Return EpaW
            End If

            'lines(0) = column headers 

            ReDim EpaW(25)
            ' Index 0 holds the date and indexes 1 to 25 hold hourly values, each defaulting to
            ' "0" for hours with no row.
            For i = 1 To 25
                EpaW(i) = "0"
            Next

            Dim nHour As Integer

            For i As Integer = 1 To lines.Length - 1
                Dim Cols() As String

                Cols = lines(i).Split(","c)
                ' Only rows with exactly four comma-separated fields are used, with the timestamp
                ' in column 2 and the UV value in column 3.
                If Cols.Length = 4 Then
                    Dim sMeasureDate As String = Cols(2)
                    If IsDate(sMeasureDate) Then
                        Dim sMeasureDateParts() As String = sMeasureDate.Split(" "c)
                        EpaW(0) = sMeasureDateParts(0)
                        ' Taking the text before the first space and converting it gives midnight,
                        ' so the hour difference is the hour of day. For example, "10/05/2020
                        ' 01:00 PM" gives 13 and is stored at index 14.
                        nHour = CInt(DateDiff("h", CDate(EpaW(0)), CDate(sMeasureDate)))
                        EpaW(nHour + 1) = Cols(3)
                    End If
                End If
            Next

            Return EpaW

        Catch ex As Exception
            mStep = 290
            hsWritelogNoBlinkEx("dalraTo", "WeatherEPA", ex.Message)
            Return EpaW
        End Try
    End Function

    ''' <summary>
    ''' Returns the trimmed text between the first comma and the last "is", compared
    ''' case-insensitively. For example, "A, May 5 is 7" has the comma at 2 and "is" at 10, so
    ''' Substring(2, 7) trimmed gives "May 5". If either marker is missing, the result is empty.
    ''' </summary>
    Private Function GetEPADate(ByVal sDate As String) As String
        Dim nComma As Integer = InStr(sDate, ",")
        If nComma > 0 Then
            Dim nIs As Integer = InStrRev(sDate, "is", , CompareMethod.Text)
            If nIs > 0 Then
                GetEPADate = Trim(sDate.Substring(nComma, nIs - (nComma + 1)))
            Else
                GetEPADate = ""
            End If
        Else
            GetEPADate = ""
        End If
    End Function

End Module
