' Fetches weather readings from online stations and turns them into sensor updates and display
' fields. GetAWS drives each poll. GetAWSWeather builds a station's request and hands it to
' GetURL, which returns whatever the shared result slot holds and asks the TCP client for more
' when the slot is empty. New text is split into lines or picked apart by GetAWSItem, and
' SendAWSWeather then validates, converts and publishes wind, temperature, humidity and rain.
' Per-slot arrays indexed 0 to 3 keep the last responses, and rtsPriorWeather stops an unchanged
' response from being sent twice. FindNearestStations, SaveStation and LoadrtoStationDictionary
' keep a name-to-station-ID dictionary in step with an INI section.
Imports System.Net
Imports System.Text

Module WeatherAWS

  ''' <summary>
  ''' Counts consecutive polls in which station 0 gave no new data. Only a delivery from station 0
  ''' resets it, so once it passes 1 the fallback stations are tried on every poll until then.
  ''' </summary>
  Private iTryPrimary As Integer
  Private iTryStation As Short

  Private Const Stopped As Short = 1
  Private Const Running As Short = 0
  ''' <summary>
  ''' Last non-empty response for each AWS number 0 to 3, which GetURL uses to tell new data from
  ''' repeated data.
  ''' </summary>
  Private pResponse(3) As String
  ''' <summary>
  ''' Last response for each AWS number, empty ones included, returned by GetAvailableAWSData when
  ''' rtiUseIEMode is not 0.
  ''' </summary>
  Private sLastInternetData(3) As String
  Private iPID(3) As Integer

  Public Function GetAvailableAWSData(ByVal id As String) As String
    Dim iError As Integer
    Try
      iError = 20
      Dim iAwsNumber As Short
      ' Val yields 0 for non-numeric text, so such an id reads AWS 0.
      iAwsNumber = CShort(Val(id))
      iError = 30
      ' AWS number n maps to slot 2 + n of rtsINET_Data, so id "1" reads slot 3; the other branch
      ' returns the copy GetURL kept in sLastInternetData.
      If rtiUseIEMode = 0 Then iError = 40 : Return rtsINET_Data(2 + iAwsNumber) Else iError = 60 : Return sLastInternetData(iAwsNumber)
    Catch ex As Exception
      iError = 90
      If rtbDebugLog Then iError = 100 : hsWritelogEx("dalraTo", "GetAvailableAWSData" & id, ex.Message) : iError = 110
      Return ""
    End Try
  End Function

  Public Function GetURL(ByVal href As String, ByVal id As String) As String
    Dim iError As Integer
    Try
      iError = 20
      Dim iAwsNumber As Short
      iAwsNumber = CShort(Val(id))

      iError = 30
      iError = 40

      Dim response As String
      ' The slot is read before any new request is made, so this call returns only what was
      ' already waiting.
      response = rtsINET_Data(2 + iAwsNumber)
      iError = 50
      Dim returner As String
      returner = response
      iError = 60
      ' An empty slot hands a request for href to the TCP client under the same slot index, and
      ' this call returns an empty string; only a later call that finds the slot filled returns
      ' text.
      If response = "" Then
        iError = 70
        oTCPClient.GetURL(2 + iAwsNumber, href)
        iError = 130
      Else
        iError = 160
        ' Clearing the consumed slot makes the next call issue a fresh request rather than return
        ' the same text again.
        rtsINET_Data(2 + iAwsNumber) = ""
        iError = 170
      End If
      iError = 460
      returner = response
      iError = 480
      ' Stored even when empty, so GetAvailableAWSData in IE mode reflects this call exactly.
      sLastInternetData(iAwsNumber) = response
      iError = 490
      If response <> "" Then
        iError = 500
        ' Only a changed response refreshes display field 88 with the current day and time, so
        ' that field shows when data last changed.
        If response <> pResponse(iAwsNumber) Then
          iError = 510
          FormatHTML(88, TextualDay(Now) & " " & Now.ToString(gTimeFormat), True)
          iError = 520
        ElseIf rtbDebugLog Then
          iError = 530
          hsWritelog("dalraTo Debug", "Internet data has not changed from AWS site " & href)
          iError = 540
          hsWritelog("dalraTo Debug", "Data=" & Replace(Replace(response, vbCr, "|"), vbLf, "~"))
          iError = 550
        End If
        iError = 560
      ElseIf pResponse(iAwsNumber) = "" Then
        iError = 570
        If rtbDebugLog Then iError = 580 : hsWritelog("dalraTo Debug", "No internet data returned from AWS site " & href) : iError = 590
        iError = 600
      End If
      iError = 610
      ' This is stored only when not empty, so the comparison above is always against the last
      ' delivered data and the no-data log check fires only until data first arrives.
      If response <> "" Then pResponse(iAwsNumber) = response
      Return returner
    Catch ex As Exception
      iError = 630
      If rtbDebugLog Then iError = 640 : hsWritelog("dalraTo", "AWS GetURL" & id) : iError = 650
      Return ""
    End Try
  End Function

  ''' <summary>
  ''' Downloads href synchronously, unlike GetURL, and decodes the bytes as ASCII, so any non-ASCII
  ''' byte becomes '?'. Any failure is logged and gives an empty string.
  ''' </summary>
  Public Function GetURLNow(ByVal href As String) As String
    Dim iError As Integer
    Try
      Dim bResponse As Byte()
      Using webclient As New System.Net.WebClient
        Dim uriAddress As New System.Uri(href)
        bResponse = webclient.DownloadData(uriAddress)
        uriAddress = Nothing
        webclient.Dispose()
      End Using

      Return System.Text.ASCIIEncoding.ASCII.GetString(bResponse)
    Catch ex As Exception
      iError = 160
      hsWritelogNoBlinkEx("dalraTo", " GetURLNow", ex.Message)
      Return ""
    End Try
  End Function

  ''' <summary>
  ''' Builds the station request and passes strStationID on as the GetURL slot id, so each station
  ''' uses its own result slot.
  ''' </summary>
  Public Function GetAWSWeather(ByVal strStationID As String) As String
    Dim iError As Integer
    ' With weather source "3", a feed keyed by rtsZipCode is used instead, always in slot 0,
    ' whatever station is asked for.
    If rtsCurrentWeatherSource = "3" Then Return GetURL("http://feeds.weatherbug.com/rss.aspx?feed=currtxt&zcode=z4641&zipcode=" & rtsZipCode, "0")
    ' IDs 0 to 3 select the rtsStationID entry at that index. Any other value falls back to
    ' station 0's ID but still uses strStationID as the slot id.
    If ValNum(strStationID) >= 0 And ValNum(strStationID) <= 3 Then
      ' Rnd gives a value in [0, 1), so a number from 0 to 1000 is appended to the Units
      ' parameter, making successive requests differ.
      Return GetURL("http://wisapidata.weatherbug.com/WxDataISAPI/WxDataISAPI.dll?GetJavaData&StationID=" & rtsStationID(CInt(Val(strStationID))) & "&Units=fmiI" & CStr(Math.Round(CDbl(CStr(Rnd())) * 1000)), strStationID)
    Else
      Return GetURL("http://wisapidata.weatherbug.com/WxDataISAPI/WxDataISAPI.dll?GetJavaData&StationID=" & rtsStationID(0) & "&Units=fmiI" & CStr(Math.Round(CDbl(CStr(Rnd())) * 1000)), strStationID)
    End If
  End Function

  ''' <summary>
  ''' Returns the value that follows sKey in sText, using 1-based InStr positions. With "Temperature
  ''' 72 F", the key ends at 11, the next space is at 12, and the value runs from 13 to just before
  ''' the space at 15, giving "72". A missing key or delimiter gives an empty string.
  ''' </summary>
  Public Function GetAWSItem(ByVal sText As String, ByVal sKey As String) As String
    Dim iError As Integer
    Try
      Dim current, current_end As Integer
      current = InStr(sText, sKey)
      If current = 0 Then Return ""
      current += sKey.Length
      current = InStr(current, sText, " ")
      If current = 0 Then Return ""
      current += 1
      ' For lastBuildDate the value may contain spaces, so it runs to the next '<' and any leading
      ' spaces are kept.
      If sKey = "lastBuildDate" Then
        current_end = InStr(current, sText, "<")
        If current_end = 0 Then Return ""
      Else
        Do While current < sText.Length
          If sText.Substring(current - 1, 1) = " " Then current += 1 Else Exit Do
        Loop
        ' The value must be followed by a space, so one at the very end of sText gives an empty
        ' string.
        current_end = InStr(current, sText, " ")
        If current_end = 0 Then Return ""
      End If
      Return sText.Substring(current - 1, current_end - current)
    Catch ex As Exception
      iError = 160
      hsWritelogNoBlinkEx("dalraTo", "GetAWSItem " & sKey, ex.Message)
      Return ""
    End Try
  End Function

  ''' <summary>
  ''' Polls one source and forwards new data to SendAWSWeather. iSite 3 handles the rain station
  ''' alone; any other value handles stations 0 to 2.
  ''' </summary>
  Public Sub GetAWS(ByVal iSite As Short)
    Dim iError As Integer
    Try
      Dim sAwsText As String    'The entire AWS string
      Dim strWeatherArray() As String    'The AWS string parsed into an array

      If rtsCurrentWeatherSource = "3" Then
        iError = 40
        sAwsText = GetAWSWeather("0")       'get the aws weather string
        If sAwsText = "" Then Exit Sub
        ' Bounds 0 to 22 give exactly the 23 entries SendAWSWeather requires. Items go at the
        ' indexes it reads: 2 temperature, 4 wind, 7 rain and 10 humidity; index 1 is not read
        ' there.
        ReDim strWeatherArray(22)
        iError = 50
        If rtsPriorWeather(0) <> sAwsText Then
          iError = 60
          'New data recieved
          rtsPriorWeather(0) = sAwsText
          strWeatherArray(2) = GetAWSItem(sAwsText, "Temperature")
          strWeatherArray(10) = GetAWSItem(sAwsText, "Humidity")
          strWeatherArray(4) = GetAWSItem(sAwsText, "Wind Speed")
          strWeatherArray(7) = GetAWSItem(sAwsText, "Rain Today")
          strWeatherArray(1) = GetAWSItem(sAwsText, "lastBuildDate")
          iError = 90
          ' Rain selection 0 sends every reading, and station "0" makes rtsStationID(0) the source
          ' label.
          SendAWSWeather(strWeatherArray, 0, "0")
          iError = 100
        End If
      Else
        iError = 20
        If iSite = 3 Then
          iError = 30
          If rtsStationID(3) <> "" Then
            iError = 41
            sAwsText = GetAWSWeather(3)
            iError = 51
            If rtsPriorWeather(3) <> sAwsText And sAwsText <> "" Then
              iError = 61
              'New data recieved
              rtsPriorWeather(3) = sAwsText
              iError = 70
              ' CR characters are removed before splitting on LF, so each array entry is one clean
              ' line; rain selection 1 then sends only the rain reading.
              sAwsText = Replace(sAwsText, vbCr, Nothing)
              iError = 80
              strWeatherArray = Split(sAwsText, vbLf)
              iError = 91
              SendAWSWeather(strWeatherArray, 1, "3")
              iError = 101
            End If
            iError = 110
          End If
          iError = 120
        Else
          iError = 130
          Dim iSent As Boolean = False
          iError = 140
          ' With none of stations 0 to 2 configured, nothing is fetched.
          If rtsStationID(0) = "" And rtsStationID(1) = "" And rtsStationID(2) = "" Then iError = 150 : Exit Sub
          Dim iStartingStation As Short
          iError = 170
          ' When rain station 3 is configured, rain selection 2 is passed so stations 0 to 2
          ' supply everything but rain; otherwise 0 sends all readings.
          If rtsStationID(3) <> "" Then
            iError = 180
            iStartingStation = 2
            iError = 190
          Else
            iError = 200
            iStartingStation = 0
            iError = 210
          End If

          Dim response As String
          iError = 220
          ' Unchanged or empty text from station 0 counts as a miss, including the empty return of
          ' a call that has just issued its request.
          response = GetAWSWeather(0)
          iError = 230
          If rtsPriorWeather(0) <> response And response <> "" Then
            iError = 240
            rtsPriorWeather(0) = response
            iError = 250
            response = Replace(response, vbCr, Nothing)
            iError = 260
            strWeatherArray = Split(response, vbLf)
            iError = 270
            SendAWSWeather(strWeatherArray, iStartingStation, "0")
            iError = 280
            iTryPrimary = 0
            iError = 290
          Else
            iError = 300
            iTryPrimary = iTryPrimary + 1
            iError = 310
            ' From the second consecutive miss, stations 1 and 2 are tried in order and the first
            ' with new non-empty text is sent. iTryPrimary is not reset here, so this repeats each
            ' poll until station 0 delivers.
            If iTryPrimary > 1 Then
              iError = 320
              For iTryStation As Short = 1 To 2
                iError = 330
                If rtsStationID(iTryStation) <> "" Then
                  iError = 340
                  response = GetAWSWeather(iTryStation)
                  iError = 350
                  If response <> rtsPriorWeather(iTryStation) And response <> "" Then
                    iError = 360
                    rtsPriorWeather(iTryStation) = response
                    iError = 370
                    response = Replace(response, vbCr, Nothing)
                    iError = 380
                    strWeatherArray = Split(response, vbLf)
                    iError = 390
                    ' iTryStation converts to the text "1" or "2", so SendAWSWeather records the
                    ' time and label for that station.
                    SendAWSWeather(strWeatherArray, iStartingStation, iTryStation)
                    iError = 400
                    iSent = True
                    iError = 410
                    Exit For
                  End If
                  iError = 430
                End If
                iError = 440
              Next
              iError = 450
              ' If no fallback sent data and gXapMode is on, a Weather.Status message reporting
              ' Not Available is queued through xapGlobal.
              If Not iSent And gXapMode Then iError = 460 : xapGlobal.SendXapBuffered("", "Weather.Report", "Weather.Status", "Status" & Chr(1) & "Not Available", "", "") : iError = 470
              iError = 480
            End If
            iError = 490
          End If
          iError = 500
        End If
      End If
    Catch ex As Exception
      iError = 520
      hsWritelogNoBlinkEx("dalraTo", "GetAWS", ex.Message)
    End Try
  End Sub

  Public Sub FindNearestStations(ByVal sZip As String)
    Dim iError As Integer
    Try
      iError = 20
      ' The page text after the heading phrase is split on "&id=". Each piece after the first
      ' starts with a station ID, then a quote and '>', then the station name up to the next '<'.
      Dim strWeather As String = GetURLNow("http://www.instaweather.com/KNBC/default.asp?CID=9&zip_code=" & sZip & "&srch.x=21&srch.y=12")
      iError = 30
      Dim iStart As Integer = InStr(1, strWeather, "The closest sites to the center of", vbTextCompare)
      iError = 40
      If iStart > 0 Then
        Dim arrStations() As String
        iError = 50
        arrStations = Split(strWeather.Substring(iStart - 1), "&id=")
        iError = 60
        For iStart = 1 To arrStations.Length - 1
          Dim iStop As Integer
          Dim sStation As String
          Dim sName As String
          iError = 70
          iStop = InStr(arrStations(iStart), """>")
          iError = 80
          If iStop > 0 Then
            Dim iEnd As Integer
            iError = 90
            iEnd = InStr(iStop, arrStations(iStart), "<")
            iError = 100
            If iEnd > 0 Then
              iError = 110
              ' For the piece AB">Town<, iStop is 3 and iEnd is 9, giving station "AB" and name
              ' Substring(4, 4) = "Town".
              sStation = arrStations(iStart).Substring(0, iStop - 1)
              iError = 120
              sName = arrStations(iStart).Substring(iStop + 1, iEnd - iStop - 2)
              iError = 130
              SaveStation(sStation, sName)
              iError = 140
            End If
            iError = 150
          End If
          iError = 160
        Next
        iError = 170
      End If
    Catch ex As Exception
      iError = 190
      hsWritelogNoBlinkEx("dalraTo", "FindNearest", ex.Message)
    End Try
  End Sub

  ''' <summary>
  ''' Adds the station under its name and writes it to the Station section of dalraTo.ini, with the
  ''' station ID as key and the name as value. A name already present is ignored, so the first
  ''' station seen with a name is kept.
  ''' </summary>
  Public Sub SaveStation(ByVal sStation As String, ByVal sName As String)
    Dim iError As Integer
    Try
      iError = 20
      If Not rtoStationDictionary.ContainsKey(sName) Then
        iError = 30
        rtoStationDictionary.Add(sName, sStation)
        iError = 40
        hs.SaveIniSetting("Station", sStation, sName, "dalraTo.ini")
        iError = 50
        iError = 60
      End If
    Catch ex As Exception
      iError = 80
      hsWritelogNoBlinkEx("dalraTo", "SaveStation", ex.Message)
    End Try
  End Sub

  Public Sub LoadrtoStationDictionary()
    Dim iError As Integer
    Try
      Dim iStart As Integer
      iError = 20
      ' The section arrives as key=value entries separated by NUL characters, the same layout
      ' SaveStation writes.
      Dim sStations As String = hs.GetINISection("Station", "dalraTo.ini")
      iError = 30
      If sStations <> "" Then
        iError = 40
        Dim arrStations() As String = Split(sStations, vbNullChar)
        iError = 50
        For iStart = 0 To arrStations.Length - 1
          Dim iEqual As Integer
          Dim name, sStation As String
          iError = 60
          If arrStations(iStart) <> "" Then
            iError = 70
            iEqual = InStr(arrStations(iStart), "=")
            iError = 80
            ' The '=' must be at position 3 or later, so station IDs shorter than two characters
            ' are skipped; "AB=Town" gives station "AB" and name "Town".
            If iEqual > 2 Then
              iError = 90
              sStation = arrStations(iStart).Substring(0, iEqual - 1)
              iError = 100
              name = arrStations(iStart).Substring(iEqual)
              iError = 110
              If sStation <> "" Then
                iError = 120
                ' Names already in the dictionary keep their existing station.
                If Not rtoStationDictionary.ContainsKey(name) Then
                  iError = 130
                  rtoStationDictionary.Add(name, sStation)
                  iError = 140
                End If
                iError = 150
              End If
              iError = 160
            End If
            iError = 170
          End If
          iError = 180
        Next
        iError = 190
      End If
    Catch ex As Exception
      iError = 210
      hsWritelogNoBlinkEx("dalraTo", "LoadrtoStationDictionary", ex.Message)
    End Try
  End Sub

  ''' <summary>
  ''' Publishes the readings of a station response given as lines. iRainSelection 1 sends only rain,
  ''' 2 sends all but rain, and any other value sends everything; vStation names the source.
  ''' </summary>
  Public Sub SendAWSWeather(ByVal strWeather() As String, ByVal iRainSelection As Short, ByVal vStation As String)
    Dim iError As Integer
    Try
      iError = 20
      ' Fewer than 23 lines means a partial download, which is dropped whole.
      If strWeather.Length - 1 < 22 Then
        If rtbDebugLog Then hsWritelog("dalraTo Debug", "Incomplete WeatherAWS download bound=" & CStr(strWeather.Length - 1) & " : " & Join(strWeather, ","))
        iError = 30
        Exit Sub
      End If
      Dim iCurrentValue As Short
      Dim sCurrentValue As String
      Dim fCurrentValue As Single
      Dim swSource As String
      Dim iStation As Short

      ' A numeric vStation is a station index: its receipt time is stored and its configured ID
      ' labels the readings. Any other text is used as the label directly.
      If IsNumeric(vStation) Then
        iStation = CShort(vStation)
        iError = 50
        rtdLastInternalAWSDate(iStation) = Now
        iError = 70
        swSource = rtsStationID(iStation)
      Else
        iError = 71
        swSource = vStation
      End If
      iError = 60
      Dim bFlag As Boolean = False
      iError = 80
      If iRainSelection <> 1 Then
        iError = 90
        sCurrentValue = strWeather(4)
        iError = 100
        ' CShort raises for a number outside the Short range, and the catch then skips every later
        ' reading of this call.
        iCurrentValue = CShort(Val(sCurrentValue))
        iError = 110
        ' Wind is accepted from 0 to 149 mph. Metric converts to km/h, so 10 mph becomes 16.09 and
        ' rounds to 16.
        If iCurrentValue >= 0 And iCurrentValue < 150 Then
          iError = 120
          If rtbMetricWind Then
            iError = 130
            sCurrentValue = CStr(Math.Round(CSng(iCurrentValue) * 1.60934398))
            iError = 140
          Else
            iError = 150
            sCurrentValue = CStr(CInt(iCurrentValue))
            iError = 160
          End If
          iError = 170
          With rtoWindSensor
            iError = 180
            If .Source = SensorSource.WEBPAGE Then
              iError = 190
              FormatHTML(67, sCurrentValue & " <small><font color='gray'>(" & swSource & ")</font></small>", False)
              iError = 200
              If .Change(sCurrentValue) Then
                iError = 210
                ' Sensor values are sent multiplied by 100, so 16 becomes "1600".
                UpdateSensorReading(rtoWindSensor.Field, CStr(100.0F * ValNum(sCurrentValue)))
                iError = 220
                bFlag = True
                iError = 230
              End If
              iError = 240
              ' SaveWind runs for every accepted reading, changed or not, while the sensor is
              ' updated only on a change.
              SaveWind(sCurrentValue)
              iError = 250
            End If
            iError = 260
          End With
          iError = 270
        End If
        iError = 280
        sCurrentValue = strWeather(2)
        iError = 290
        With rtoTemperatureSensor
          iError = 300
          If .Source = SensorSource.WEBPAGE Then
            iError = 310
            iCurrentValue = CShort(Val(sCurrentValue))
            iError = 320
            ' Temperature is accepted from -49 to 149 °F. Metric gives (72 - 32) / 1.8 = 22.2,
            ' rounded to 22. This check runs only when the sensor's source is the web page.
            If iCurrentValue > -50 And iCurrentValue < 150 Then
              iError = 330
              If rtbMetricTemp Then
                iError = 340
                sCurrentValue = CStr(Math.Round(CSng(iCurrentValue - 32) / 1.8))
                iError = 350
              Else
                iError = 360
                sCurrentValue = CStr(CInt(iCurrentValue))
                iError = 370
              End If
              iError = 380
              FormatHTML(69, sCurrentValue & "_<small><font color='gray'>(" & swSource & ")</font></small>", False)
              iError = 390
              If .Change(sCurrentValue) Then
                iError = 400
                UpdateSensorReading(rtoTemperatureSensor.Field, CStr(100.0F * ValNum(sCurrentValue)))
                iError = 410
                bFlag = True
                iError = 420
              End If
              iError = 430
            End If
            iError = 440
          End If
          iError = 450
        End With
        iError = 460
        sCurrentValue = CStr(ValNum(strWeather(10)))
        iError = 470
        With rtoHumiditySensor
          iError = 480
          If .Source = SensorSource.WEBPAGE Then
            iError = 490
            ' Humidity is accepted from 0 to 100 inclusive.
            If ValNum(sCurrentValue) >= 0 And ValNum(sCurrentValue) <= 100 Then
              iError = 500
              FormatHTML(71, sCurrentValue & " <small><font color='gray'>(" & swSource & ")</font></small>", False)
              iError = 510
              If .Change(sCurrentValue) Then
                iError = 520
                UpdateSensorReading(rtoHumiditySensor.Field, CStr(100.0F * ValNum(sCurrentValue)))
                iError = 530
                bFlag = True
                iError = 540
              End If
              iError = 550
            End If
            iError = 560
          End If
          iError = 570
        End With
        iError = 580
      End If
      iError = 590
      If iRainSelection <> 2 Then
        iError = 600
        'RainDay
        sCurrentValue = CStr(ValNum(strWeather(7)))
        iError = 610
        fCurrentValue = ValNum(sCurrentValue)
        iError = 620
        ' Daily rain is accepted from 0 up to, but not including, 10 inches. Metric multiplies by
        ' 25.4, so 0.5 becomes 12.7 mm, and both forms keep two decimals.
        If fCurrentValue >= 0 And fCurrentValue < 10 Then
          iError = 630
          With rtoRainSensor
            iError = 640
            If .Source = SensorSource.WEBPAGE Then
              iError = 650
              If rtbMetricRain Then
                iError = 660
                sCurrentValue = CStr(Math.Round(fCurrentValue * 25.4, 2))
                iError = 670
              Else
                iError = 680
                sCurrentValue = CStr(Math.Round(CDbl(fCurrentValue), 2))
                iError = 690
              End If
              iError = 700
              FormatHTML(68, sCurrentValue & " <small><font color='gray'>(" & swSource & ")</font></small>", False)
              iError = 710
              If .Change(sCurrentValue) Then
                iError = 720
                UpdateSensorReading(rtoRainSensor.Field, CStr(100.0F * ValNum(sCurrentValue)))
                iError = 730
                bFlag = True
                iError = 740
              End If
              iError = 750
            End If
            iError = 760
          End With
          iError = 770
        End If
        iError = 780
      End If
      iError = 790
      ' The source label is sent once, and only when at least one sensor value changed in this
      ' call.
      If bFlag Then
        iError = 800
        UpdateSensorReading("Source", swSource)
        iError = 810
      End If
    Catch ex As Exception
      iError = 840
      hsWritelogNoBlinkEx("dalraTo", "SendAWSWeather", ex.Message)
    End Try
  End Sub

End Module
