''' <summary>
''' Turns incoming xAP messages into irrigation and host-device actions, and publishes device state
''' back out as xAP BSC messages. ReadMessage is the entry point. It parses one raw message, drops
''' our own traffic and traffic aimed elsewhere, and then branches on message class. Weather reports
''' feed sensor displays and readings, X10 and BSC traffic feed the host device table, and role and
''' echo traffic feed the backup-role logic. PopulateXapReportingDictionary must fill
''' rtoXapReportingDictionary before BSCQuery, BSCCmd or SendXapBSC can report anything, and it uses
''' MakeUID to derive each entry's UIDindex. Outgoing messages all go through
''' xapGlobal.SendXapBuffered, with bodies written as name Chr(1) value pairs separated by Chr(0).
''' </summary>
Module xAPModule
''' <summary>
''' Every branch relies on GetItem returning the text "Unknown" for a missing section or key, so
''' comparisons with "Unknown" (or "unknown" after lowercasing) mean "not present". The weather
''' block and the class chain after it are separate If statements, so a weather message still runs
''' through the later CompareClass tests, which find no match. Any exception ends processing of the
''' whole message and is only logged, so a failure in one reading skips every reading handled after
''' it.
''' </summary>
Public Sub ReadMessage(ByVal sMessage As String)
	' Reads message and processes accordingly
	Dim sTemp As String
	Dim bTemp As Boolean
	Dim oMsg As XapMessage
	Dim sChannel As String
	Dim sCommand As String
    Dim iFound As Short
    Dim sTempArray() As String
    Dim sUID As String
    Dim sSetToState As String
    Dim sDevice As String
    Dim bResponses As Boolean
    Dim oQueue As X10Queue
    Dim dRetry As Byte
    Dim sClass As String
    Dim sAddress As String
    Dim sForecastDay As String
    Dim sCurrentIcon As String
    Dim sForecastHigh As String
    Dim sForecastLow As String
    Dim sForecastPrecipitation As String
    Dim sForecastHumidity As String
    Dim sWind As String
    Dim sTemperature As String
    Dim sUV As String
    Dim sSolarRadiation As String
    Dim sETValue As String
    Dim sRain As String
    Dim sRadiation As String
    Dim sStationID As String
    Dim iProfileItem As Integer
    Try
        ' Nothing is processed until the xAP connection object exists, because its XapSource is
        ' needed for the target check below.
        If oxAP Is Nothing Then
            Return
        End If
        iProfileItem = 20
        oMsg = New XapMessage
        iProfileItem = 30
        ' FromXap parses the raw text into sections, and every CompareClass, CompareSource and
        ' GetItem call below reads from this parsed form.
        oMsg.FromXap(sMessage)
        If oMsg.CompareSource(sXapSource) Then 'we are the source
            Return
        End If
        iProfileItem = 40
        ' A message is accepted when its target matches our XapSource, or when CompareTarget
        ' matches "Unknown", the value used throughout for an absent item. Anything addressed to
        ' another device is dropped here.
        If Not (oMsg.CompareTarget(oxAP.XapSource) Or oMsg.CompareTarget("Unknown")) Then 'not destined for our Source UID
            iProfileItem = 50
            Return
        End If

        iProfileItem = 70
        sSetToState = "" 'reuse variable
        iProfileItem = 80
        sClass = ""
        iProfileItem = 90
        ' Weather handling is skipped entirely unless rtbXapWeather is set, so promo and report
        ' messages are then ignored.
        If rtbXapWeather Then
            iProfileItem = 100
            If oMsg.CompareClass("Weather.Promo") Then  'promotion bar
                iProfileItem = 110
                ' Up to four promo links are read as Link1 to Link4 into zero-based slots 0 to 3
                ' of xmlLink and xmlLinkTitle. A missing link leaves its slot unchanged, so older
                ' links persist until a later message overwrites them.
                For iFound = 1 To 4
                    iProfileItem = 120
                    sTemp = oMsg.GetItem("weather.promo", "Link" & iFound)
                    iProfileItem = 130
                    If sTemp <> "Unknown" Then
                        iProfileItem = 140
                        xmlLink(iFound - 1) = sTemp
                        iProfileItem = 150
                        xmlLinkTitle(iFound - 1) = oMsg.GetItem("weather.promo", "LinkTitle" & iFound)
                        iProfileItem = 160
                    End If
                    iProfileItem = 170
                Next iFound
                iProfileItem = 180
            ElseIf oMsg.CompareClass("weather.report") Then
                iProfileItem = 190
                sForecastDay = "Unknown"
                iProfileItem = 200
                sCurrentIcon = "Unknown"
                iProfileItem = 210
                sForecastHigh = "Unknown"
                iProfileItem = 220
                sForecastLow = "Unknown"
                iProfileItem = 230
                sForecastPrecipitation = "Unknown"
                iProfileItem = 240
                sForecastHumidity = "Unknown"
                iProfileItem = 250
                sWind = "Unknown"
                iProfileItem = 260
                sTemperature = "Unknown"
                iProfileItem = 270
                sUV = "Unknown"
                iProfileItem = 280
                sSolarRadiation = "Unknown"
                iProfileItem = 290
                sETValue = "Unknown"
                iProfileItem = 300
                sRain = "Unknown"
                iProfileItem = 310
                sRadiation = "Unknown"
                iProfileItem = 320
                ' Station is read first because every block below compares it with the sensor's
                ' configured Station and shows it in gray beside the displayed value.
                sStationID = oMsg.GetItem("weather.report", "Station")
                iProfileItem = 330
                sRadiation = oMsg.GetItem("weather.report", "SolarRadiation")
                iProfileItem = 340
                sUV = oMsg.GetItem("weather.report", "UVindex")
                iProfileItem = 350
                sETValue = oMsg.GetItem("weather.report", "ET")
                iProfileItem = 360
                sForecastDay = oMsg.GetItem("weather.report", "ForecastDay")
                iProfileItem = 370
                sCurrentIcon = oMsg.GetItem("weather.report", "Icon")
                iProfileItem = 380
                sForecastHumidity = oMsg.GetItem("weather.report", "Humidity")
                iProfileItem = 390
                sForecastPrecipitation = oMsg.GetItem("weather.report", "ForecastPrecipitation")
                iProfileItem = 400
                ' rtbMetricTemp picks one unit family for temperature, rain, solar and both
                ' forecast temperatures together: the C and RainM keys when set, the F and RainI
                ' keys otherwise.
                If rtbMetricTemp Then
                    iProfileItem = 410
                    sTemperature = oMsg.GetItem("weather.report", "TempC")
                    iProfileItem = 420
                    sRain = oMsg.GetItem("weather.report", "RainM")
                    iProfileItem = 430
                    sSolarRadiation = oMsg.GetItem("weather.report", "SolarC")
                    iProfileItem = 440
                    sForecastLow = oMsg.GetItem("weather.report", "ForecastLowTempC")
                    iProfileItem = 450
                    sForecastHigh = oMsg.GetItem("weather.report", "ForecastHighTempC")
                    iProfileItem = 460
                Else
                    iProfileItem = 470
                    sTemperature = oMsg.GetItem("weather.report", "TempF")
                    iProfileItem = 480
                    sRain = oMsg.GetItem("weather.report", "RainI")
                    iProfileItem = 490
                    sSolarRadiation = oMsg.GetItem("weather.report", "SolarF")
                    iProfileItem = 500
                    sForecastLow = oMsg.GetItem("weather.report", "ForecastLowTempF")
                    iProfileItem = 510
                    sForecastHigh = oMsg.GetItem("weather.report", "ForecastHighTempF")
                    iProfileItem = 520
                End If
                ' When the unit-specific rain key is absent, the unitless Rain key is used
                ' instead, so a station that reports only Rain still reaches the rain sensor.
                If sRain = "Unknown" Then
                    sRain = oMsg.GetItem("weather.report", "Rain")
                End If
                iProfileItem = 530
                ' Wind units are chosen by rtbMetricWind, independently of the temperature units,
                ' as WindK or WindM.
                If rtbMetricWind Then
                    iProfileItem = 540
                    sWind = oMsg.GetItem("weather.report", "WindK")
                    iProfileItem = 550
                Else
                    iProfileItem = 560
                    sWind = oMsg.GetItem("weather.report", "WindM")
                    iProfileItem = 570
                End If

                bResponses = False
                iProfileItem = 590
                ' Each reading below passes the same gate. The value must be present and its
                ' sensor's Source must be 2. The sensor's SourceDC must be empty or equal the
                ' message source, and its Station must be empty or equal the report's station,
                ' both compared case-insensitively. For example, a sensor with an empty SourceDC
                ' and Station "north" accepts a report from any source whose Station is "NORTH",
                ' but ignores one whose Station is "south".
                If sWind <> "Unknown" Then
                    iProfileItem = 600
                    If rtoWindSensor.Source = 2 Then 'xap can control wind
                        iProfileItem = 610
                        If (LCase(rtoWindSensor.SourceDC) = LCase(oMsg.msgSource)) Or (rtoWindSensor.SourceDC = "") Then 'either matched source name or no source name was assigned
                            iProfileItem = 620
                            If (rtoWindSensor.Station = "") Or (LCase(rtoWindSensor.Station) = LCase(sStationID)) Then
                                iProfileItem = 630
                                ' The value and the station ID both pass through HtmlEncode before
                                ' being wrapped in the gray station label, so characters such as <
                                ' or & in report text appear literally in the page.
                                FormatHTML(67, System.Net.WebUtility.HtmlEncode(sWind) & " <small><font color='gray'>(" & System.Net.WebUtility.HtmlEncode(sStationID) & ")</font></small>", False)
                                iProfileItem = 640
                                ' Change decides whether the sensor's reading differs, and only
                                ' then is the stored reading rewritten. It is stored as 100 times
                                ' ValNum of the text, so a value ValNum reads as 12.5 is stored as
                                ' 1250.
                                If rtoWindSensor.Change(sWind) Then
                                    iProfileItem = 650
                                    UpdateSensorReading(rtoWindSensor.Field, CStr(100 * ValNum(sWind)))
                                    iProfileItem = 660
                                End If
                                iProfileItem = 670
                                ' rtdLastAWSDate is stamped on every accepted wind report, changed
                                ' or not, so it records when wind data last arrived rather than
                                ' when it last changed.
                                rtdLastAWSDate = Now
                                iProfileItem = 680
                                gXapUsingWeatherXML = bResponses Or gXapUsingWeatherXML
                                iProfileItem = 690
                                ' SaveWind receives every accepted wind value, not only changed
                                ' ones.
                                SaveWind(sWind)

                                iProfileItem = 700
                            End If
                            iProfileItem = 710
                        End If
                        iProfileItem = 720
                    End If

                    iProfileItem = 730
                End If
                iProfileItem = 740
                If sETValue <> "Unknown" Then
                    iProfileItem = 750
                    If rtoETSensor.Source = 2 Then 'xap can control ET
                        iProfileItem = 760
                        If (LCase(rtoETSensor.SourceDC) = LCase(oMsg.msgSource)) Or (rtoETSensor.SourceDC = "") Then 'either matched source name or no source name was assigned
                            iProfileItem = 770
                            If (rtoETSensor.Station = "") Or (LCase(rtoETSensor.Station) = LCase(sStationID)) Then
                                iProfileItem = 780
                                ' rtbReportETStatus is raised for every accepted ET value, before
                                ' the change test.
                                rtbReportETStatus = True
                                iProfileItem = 790
                                gXapUsingWeatherXML = bResponses Or gXapUsingWeatherXML
                                ' ET is rounded to two decimals before display and change
                                ' detection, e.g. "0.1875" becomes "0.19", so differences below
                                ' the rounding step do not count as changes. CDbl throws on
                                ' non-numeric text, which ends the whole message through the outer
                                ' Catch.
                                sETValue = CStr(System.Math.Round(CDbl(sETValue), 2))
                                iProfileItem = 800
                                FormatHTML(77, System.Net.WebUtility.HtmlEncode(sETValue) & " <small><font color='gray'>(" & System.Net.WebUtility.HtmlEncode(sStationID) & ")</font></small>", False)
                                iProfileItem = 810
                                ' ET here, and rain further down, store the sensor's Current value
                                ' rather than the local text, so whatever Change left in Current
                                ' is what gets scaled by 100.
                                If rtoETSensor.Change(sETValue) Then
                                    iProfileItem = 820
                                    UpdateSensorReading(rtoETSensor.Field, CStr(100 * ValNum(rtoETSensor.Current)))
                                    iProfileItem = 830
                                End If

                                iProfileItem = 840
                            End If
                            iProfileItem = 850
                        End If

                        iProfileItem = 860
                    End If

                    iProfileItem = 870
                End If

                iProfileItem = 880
                If sUV <> "Unknown" Then
                    iProfileItem = 890
                    If rtoUVSensor.Source = 2 Then 'xap can control uv
                        iProfileItem = 900
                        If (LCase(rtoUVSensor.SourceDC) = LCase(oMsg.msgSource)) Or (rtoUVSensor.SourceDC = "") Then 'either matched source name or no source name was assigned
                            iProfileItem = 910
                            If (rtoUVSensor.Station = "") Or (LCase(rtoUVSensor.Station) = LCase(sStationID)) Then
                                iProfileItem = 920
                                ' rtdLastEPADate is stamped whenever a UV value is accepted, even
                                ' when it has not changed.
                                rtdLastEPADate = Now
                                iProfileItem = 930
                                gXapUsingWeatherXML = bResponses Or gXapUsingWeatherXML
                                iProfileItem = 940
                                FormatHTML(78, System.Net.WebUtility.HtmlEncode(sUV) & " <small><font color='gray'>(" & System.Net.WebUtility.HtmlEncode(sStationID) & ")</font></small>", False)
                                iProfileItem = 950
                                If rtoUVSensor.Change(sUV) Then
                                    iProfileItem = 960
                                    ' ValidateUV runs only after Change has accepted the raw text.
                                    ' The display above therefore shows the raw value, while the
                                    ' stored reading uses the validated one.
                                    sUV = ValidateUV(sUV)
                                    iProfileItem = 970
                                    UpdateSensorReading(rtoUVSensor.Field, CStr(100 * ValNum(sUV)))
                                    iProfileItem = 980
                                End If
                                iProfileItem = 990
                            End If
                            iProfileItem = 1000
                        End If

                        iProfileItem = 1010
                    End If

                    iProfileItem = 1020
                End If

                iProfileItem = 1030
                ' Radiation comes from the unitless SolarRadiation key and has its own sensor,
                ' separate from the unit-specific SolarC or SolarF value handled further down.
                If sRadiation <> "Unknown" Then
                    iProfileItem = 1040
                    If rtoRadiationSensor.Source = 2 Then 'xap can control wund radiation
                        iProfileItem = 1050
                        If (LCase(rtoRadiationSensor.SourceDC) = LCase(oMsg.msgSource)) Or (rtoRadiationSensor.SourceDC = "") Then 'either matched source name or no source name was assigned
                            iProfileItem = 1060
                            If (rtoRadiationSensor.Station = "") Or (LCase(rtoRadiationSensor.Station) = LCase(sStationID)) Then
                                iProfileItem = 1070
                                gXapUsingWeatherXML = bResponses Or gXapUsingWeatherXML
                                iProfileItem = 1080
                                FormatHTML(78, System.Net.WebUtility.HtmlEncode(sRadiation) & " <small><font color='gray'>(" & System.Net.WebUtility.HtmlEncode(sStationID) & ")</font></small>", False)
                                iProfileItem = 1090
                                If rtoRadiationSensor.Change(sRadiation) Then
                                    iProfileItem = 1100
                                    UpdateSensorReading(rtoRadiationSensor.Field, CStr(100 * ValNum(sRadiation)))
                                    iProfileItem = 1110
                                End If
                                iProfileItem = 1120
                            End If
                            iProfileItem = 1130
                        End If

                        iProfileItem = 1140
                    End If

                    iProfileItem = 1150
                End If
                iProfileItem = 1160
                If sTemperature <> "Unknown" Then
                    iProfileItem = 1170
                    If rtoTemperatureSensor.Source = 2 Then 'xap can control weatherunderground
                        iProfileItem = 1180
                        If (LCase(rtoTemperatureSensor.SourceDC) = LCase(oMsg.msgSource)) Or (rtoTemperatureSensor.SourceDC = "") Then 'either matched source name or no source name was assigned
                            iProfileItem = 1190
                            If (rtoTemperatureSensor.Station = "") Or (LCase(rtoTemperatureSensor.Station) = LCase(sStationID)) Then
                                iProfileItem = 1200
                                gXapUsingWeatherXML = bResponses Or gXapUsingWeatherXML
                                iProfileItem = 1210
                                ' Temperature puts "_" rather than a space before the station
                                ' label. UpdateBSCInfo applies the same rule to display indexes 69
                                ' and 70, the temperature and solar displays written here.
                                FormatHTML(69, System.Net.WebUtility.HtmlEncode(sTemperature) & "_<small><font color='gray'>(" & System.Net.WebUtility.HtmlEncode(sStationID) & ")</font></small>", False)
                                iProfileItem = 1220
                                If rtoTemperatureSensor.Change(sTemperature) Then
                                    iProfileItem = 1230
                                    UpdateSensorReading(rtoTemperatureSensor.Field, CStr(100 * ValNum(sTemperature)))
                                    iProfileItem = 1240
                                End If
                                iProfileItem = 1250
                            End If
                            iProfileItem = 1260
                        End If

                        iProfileItem = 1270
                    End If

                    iProfileItem = 1280
                End If
                iProfileItem = 1290
                If sForecastHumidity <> "Unknown" Then
                    iProfileItem = 1300
                    If rtoHumiditySensor.Source = 2 Then 'xap can control weatherunderground
                        iProfileItem = 1310
                        If (LCase(rtoHumiditySensor.SourceDC) = LCase(oMsg.msgSource)) Or (rtoHumiditySensor.SourceDC = "") Then 'either matched source name or no source name was assigned
                            iProfileItem = 1320
                            If (rtoHumiditySensor.Station = "") Or (LCase(rtoHumiditySensor.Station) = LCase(sStationID)) Then
                                iProfileItem = 1330
                                gXapUsingWeatherXML = bResponses Or gXapUsingWeatherXML
                                iProfileItem = 1340
                                FormatHTML(71, System.Net.WebUtility.HtmlEncode(sForecastHumidity) & " <small><font color='gray'>(" & System.Net.WebUtility.HtmlEncode(sStationID) & ")</font></small>", False)
                                iProfileItem = 1350
                                If rtoHumiditySensor.Change(sForecastHumidity) Then
                                    iProfileItem = 1360
                                    UpdateSensorReading(rtoHumiditySensor.Field, CStr(100 * ValNum(sForecastHumidity)))
                                    iProfileItem = 1370
                                End If
                                iProfileItem = 1380
                            End If
                            iProfileItem = 1390
                        End If

                        iProfileItem = 1400
                    End If
                    iProfileItem = 1410
                End If

                iProfileItem = 1420
                If sSolarRadiation <> "Unknown" Then
                    iProfileItem = 1430
                    If rtoSolarSensor.Source = 2 Then 'xap can control weatherunderground
                        iProfileItem = 1440
                        If (LCase(rtoSolarSensor.SourceDC) = LCase(oMsg.msgSource)) Or (rtoSolarSensor.SourceDC = "") Then 'either matched source name or no source name was assigned
                            iProfileItem = 1450
                            If (rtoSolarSensor.Station = "") Or (LCase(rtoSolarSensor.Station) = LCase(sStationID)) Then
                                iProfileItem = 1460
                                gXapUsingWeatherXML = bResponses Or gXapUsingWeatherXML
                                iProfileItem = 1470
                                FormatHTML(70, System.Net.WebUtility.HtmlEncode(sSolarRadiation) & "_<small><font color='gray'>(" & System.Net.WebUtility.HtmlEncode(sStationID) & ")</font></small>", False)
                                iProfileItem = 1480
                                If rtoSolarSensor.Change(sSolarRadiation) Then
                                    iProfileItem = 1490
                                    UpdateSensorReading(rtoSolarSensor.Field, CStr(100 * ValNum(sSolarRadiation)))
                                    iProfileItem = 1500
                                End If
                                iProfileItem = 1510
                            End If
                            iProfileItem = 1520
                        End If

                        iProfileItem = 1530
                    End If

                    iProfileItem = 1540
                End If
                iProfileItem = 1550
                If sRain <> "Unknown" Then
                    iProfileItem = 1560
                    If rtoRainSensor.Source = 2 Then 'xap can control weatherunderground
                        iProfileItem = 1570
                        If (LCase(rtoRainSensor.SourceDC) = LCase(oMsg.msgSource)) Or (rtoRainSensor.SourceDC = "") Then 'either matched source name or no source name was assigned
                            iProfileItem = 1580
                            If (rtoRainSensor.Station = "") Or (LCase(rtoRainSensor.Station) = LCase(sStationID)) Then
                                iProfileItem = 1590
                                gXapUsingWeatherXML = bResponses Or gXapUsingWeatherXML
                                iProfileItem = 1600
                                FormatHTML(68, System.Net.WebUtility.HtmlEncode(sRain) & " <small><font color='gray'>(" & System.Net.WebUtility.HtmlEncode(sStationID) & ")</font></small>", False)
                                iProfileItem = 1610
                                If rtoRainSensor.Change(sRain) Then
                                    iProfileItem = 1620
                                    UpdateSensorReading(rtoRainSensor.Field, CStr(100 * ValNum(rtoRainSensor.Current)))
                                    iProfileItem = 1630
                                End If
                                iProfileItem = 1640
                            End If

                            iProfileItem = 1650
                        End If

                        iProfileItem = 1660
                    End If
                    iProfileItem = 1670
                    ' The timestamp at display 88 is refreshed whenever any rain value is present,
                    ' even when no rain sensor accepted it. It is TextualDay(Now) followed by the
                    ' time in gTimeFormat.
                    FormatHTML(88, TextualDay(Now) & " " & Now.ToString(gTimeFormat), True)
                    iProfileItem = 1680
                End If
                iProfileItem = 1690
                If sCurrentIcon <> "Unknown" Then
                    iProfileItem = 1700
                    If rtoCurrentIconSensor.Source = 2 Then 'xap can control icon
                        iProfileItem = 1710
                        If (LCase(rtoCurrentIconSensor.SourceDC) = LCase(oMsg.msgSource)) Or (rtoCurrentIconSensor.SourceDC = "") Then 'either matched source name or no source name was assigned
                            iProfileItem = 1720
                            If (rtoCurrentIconSensor.Station = "") Or (LCase(rtoCurrentIconSensor.Station) = LCase(sStationID)) Then
                                iProfileItem = 1730
                                gXapUsingWeatherXML = bResponses Or gXapUsingWeatherXML
                                iProfileItem = 1740
                                FormatHTML(72, System.Net.WebUtility.HtmlEncode(sCurrentIcon), False)
                                iProfileItem = 1750
                                If rtoCurrentIconSensor.Change(sCurrentIcon) Then
                                    iProfileItem = 1760
                                    ' The icon text is stored as it is, without the 100 scaling
                                    ' used for numeric readings.
                                    UpdateSensorReading(rtoCurrentIconSensor.Field, sCurrentIcon)
                                    iProfileItem = 1770
                                End If
                                iProfileItem = 1780
                            End If

                            iProfileItem = 1790
                        End If

                        iProfileItem = 1800
                    End If

                    iProfileItem = 1810
                End If

                iProfileItem = 1820
                If sForecastDay <> "Unknown" Then
                    iProfileItem = 1830
                    If rtoForecastIconSensor.Source = 2 Then 'xap can control weatherunderground
                        iProfileItem = 1840
                        If (LCase(rtoForecastIconSensor.SourceDC) = LCase(oMsg.msgSource)) Or (rtoForecastIconSensor.SourceDC = "") Then 'either matched source name or no source name was assigned
                            iProfileItem = 1850
                            If (rtoForecastIconSensor.Station = "") Or (LCase(rtoForecastIconSensor.Station) = LCase(sStationID)) Then
                                iProfileItem = 1860
                                ' Forecast lists may use ; or | as separators. They are normalised
                                ' to | and forced to exactly five entries. For example, "Sun;Mon"
                                ' splits into two items, ReDim Preserve pads the array to five
                                ' with Nothing, and Join yields "Sun|Mon|||". A seven-item list is
                                ' cut to its first five.
                                sTemp = Replace(sForecastDay, ";", "|")
                                iProfileItem = 1870
                                sTempArray = Split(sTemp, "|", -1)
                                iProfileItem = 1880
                                ReDim Preserve sTempArray(4)
                                iProfileItem = 1890
                                sTemp = Join(sTempArray, "|")
                                iProfileItem = 1900
                                gXapUsingWeatherXML = bResponses Or gXapUsingWeatherXML
                                iProfileItem = 1910
                                FormatHTML(73, System.Net.WebUtility.HtmlEncode(sTemp), False)
                                iProfileItem = 1920
                                If rtoForecastIconSensor.Change(sTemp) Then
                                    iProfileItem = 1930
                                    UpdateSensorReading(rtoForecastIconSensor.Field, sTemp)
                                    iProfileItem = 1940
                                    ' Future is called after a changed forecast icon list, and
                                    ' likewise after changed high and precipitation lists, but not
                                    ' after a changed low list.
                                    Call Future()
                                    iProfileItem = 1950
                                End If
                                iProfileItem = 1960
                            End If
                            iProfileItem = 9210
                            ' This check sits inside the SourceDC match but outside the Station
                            ' match. The forecast timestamp at display 87 and rtdLastNWSDate
                            ' therefore update for a report from any station, provided
                            ' rtoUVSensor.Source is not 1.
                            If rtoUVSensor.Source <> 1 Then
                                iProfileItem = 1970
                                rtdLastNWSDate = Now
                                iProfileItem = 1980
                                FormatHTML(87, TextualDay(Now) & " " & Now.ToString(gTimeFormat), True)
                            End If

                            iProfileItem = 1990
                        End If

                        iProfileItem = 2000
                    End If

                    iProfileItem = 2010
                End If
                iProfileItem = 2020
                ' High, low and precipitation forecasts are skipped when empty as well as when
                ' "Unknown", so an empty list never overwrites a stored one.
                If sForecastHigh <> "Unknown" And sForecastHigh <> "" Then
                    iProfileItem = 2030
                    If rtoForecastMaxSensor.Source = 2 Then 'xap can control weatherunderground
                        iProfileItem = 2040
                        If (LCase(rtoForecastMaxSensor.SourceDC) = LCase(oMsg.msgSource)) Or (rtoForecastMaxSensor.SourceDC = "") Then 'either matched source name or no source name was assigned
                            iProfileItem = 2050
                            If (rtoForecastMaxSensor.Station = "") Or (LCase(rtoForecastMaxSensor.Station) = LCase(sStationID)) Then
                                iProfileItem = 2060
                                sTemp = Replace(sForecastHigh, ";", "|")
                                iProfileItem = 2070
                                sTempArray = Split(sTemp, "|", -1)
                                iProfileItem = 2080
                                ReDim Preserve sTempArray(4)
                                iProfileItem = 2090
                                sTemp = Join(sTempArray, "|")
                                iProfileItem = 2100
                                gXapUsingWeatherXML = bResponses Or gXapUsingWeatherXML
                                iProfileItem = 2110
                                FormatHTML(74, System.Net.WebUtility.HtmlEncode(sTemp), False)
                                iProfileItem = 2120
                                If rtoForecastMaxSensor.Change(sTemp) Then
                                    iProfileItem = 2130
                                    UpdateSensorReading(rtoForecastMaxSensor.Field, sTemp)
                                    iProfileItem = 2140
                                    Call Future()
                                    iProfileItem = 2150
                                End If
                                iProfileItem = 2160
                            End If

                            iProfileItem = 2170
                        End If

                        iProfileItem = 2180
                    End If
                    iProfileItem = 2190
                End If

                iProfileItem = 2200
                If sForecastLow <> "Unknown" And sForecastLow <> "" Then
                    iProfileItem = 2210
                    If rtoForecastMinSensor.Source = 2 Then 'xap can control weatherunderground
                        iProfileItem = 2220
                        If (LCase(rtoForecastMinSensor.SourceDC) = LCase(oMsg.msgSource)) Or (rtoForecastMinSensor.SourceDC = "") Then 'either matched source name or no source name was assigned
                            iProfileItem = 2230
                            If (rtoForecastMinSensor.Station = "") Or (LCase(rtoForecastMinSensor.Station) = LCase(sStationID)) Then
                                iProfileItem = 2240
                                sTemp = Replace(sForecastLow, ";", "|")
                                iProfileItem = 2250
                                sTempArray = Split(sTemp, "|", -1)
                                iProfileItem = 2260
                                ReDim Preserve sTempArray(4)
                                iProfileItem = 2270
                                sTemp = Join(sTempArray, "|")
                                iProfileItem = 2280
                                gXapUsingWeatherXML = bResponses Or gXapUsingWeatherXML
                                iProfileItem = 2290
                                FormatHTML(75, System.Net.WebUtility.HtmlEncode(sTemp), False)
                                iProfileItem = 2300
                                If rtoForecastMinSensor.Change(sTemp) Then
                                    iProfileItem = 2310
                                    UpdateSensorReading(rtoForecastMinSensor.Field, sTemp)
                                    iProfileItem = 2320
                                End If
                                iProfileItem = 2330
                            End If

                            iProfileItem = 2340
                        End If

                        iProfileItem = 2350
                    End If

                    iProfileItem = 2360
                End If

                iProfileItem = 2370
                If sForecastPrecipitation <> "Unknown" And sForecastPrecipitation <> "" Then
                    iProfileItem = 2380
                    If rtoForecastRainSensor.Source = 2 Then 'xap can control weatherunderground
                        iProfileItem = 2390
                        If (LCase(rtoForecastRainSensor.SourceDC) = LCase(oMsg.msgSource)) Or (rtoForecastRainSensor.SourceDC = "") Then 'either matched source name or no source name was assigned
                            iProfileItem = 2400
                            If (rtoForecastRainSensor.Station = "") Or (LCase(rtoForecastRainSensor.Station) = LCase(sStationID)) Then
                                iProfileItem = 2410
                                sTemp = Replace(sForecastPrecipitation, ";", "|")
                                iProfileItem = 2420
                                sTempArray = Split(sTemp, "|", -1)
                                iProfileItem = 2430
                                ReDim Preserve sTempArray(4)
                                iProfileItem = 2440
                                sTemp = Join(sTempArray, "|")
                                iProfileItem = 2450
                                gXapUsingWeatherXML = bResponses Or gXapUsingWeatherXML
                                iProfileItem = 2460
                                FormatHTML(76, System.Net.WebUtility.HtmlEncode(sTemp), False)
                                iProfileItem = 2470
                                If rtoForecastRainSensor.Change(sTemp) Then
                                    iProfileItem = 2480
                                    UpdateSensorReading(rtoForecastRainSensor.Field, sTemp)
                                    iProfileItem = 2490
                                    Call Future()
                                    iProfileItem = 2500
                                End If
                                iProfileItem = 2510
                            End If
                            iProfileItem = 2520
                        End If

                        iProfileItem = 2530
                    End If
                    iProfileItem = 2540
                End If
                iProfileItem = 2550
            End If

            iProfileItem = 2560
        End If

        iProfileItem = 2570
        ' An xAP-X10.event carries a device code and an event word. The steps below forward known
        ' devices to HSEvent2, settle queued entries in CM11AStatusResponseCollection, and then
        ' reconcile the host's on/off status.
        If oMsg.CompareClass("xAP-X10.event") Then 'we got an event from an unknown X10 device
            iProfileItem = 2580
            sDevice = oMsg.GetItem("xAP-X10.event", "Device")
            iProfileItem = 2590
            sCommand = LCase(oMsg.GetItem("xAP-X10.event", "event"))

            iProfileItem = 2600
            ' Only devices already in rtoControlDeviceDictionary, and only when
            ' rtbParentIsStandAlone is set, raise an HSEvent2. The status bookkeeping after this
            ' block runs for any device code.
            If rtoControlDeviceDictionary.ContainsKey(sDevice) Then 'already defined, just update status
                iProfileItem = 2610
                If rtbParentIsStandAlone Then
                    iProfileItem = 2620
                    If rtbDebugLog Then
                        iProfileItem = 2630
                        hsWritelog("dalraTo Debug", "xAP X10 Event " & sDevice & "=" & sCommand)
                        iProfileItem = 2640
                    End If

                    ' The first character of the device code is the channel and the rest is the
                    ' address, so "A12" gives channel "A" and address "12". An empty code sends
                    ' both as blanks.
                    If sDevice = "" Then
                        sAddress = ""
                        sChannel = "" 'no channel
                    Else
                        sAddress = sDevice.Substring(1)
                        sChannel = sDevice.Substring(0, 1)
                    End If
                    iProfileItem = 2650
                    ' Each recognised event word maps to a fixed code in the last HSEvent2 slot:
                    ' on 2, off 3, status_on 13, status_off 14. Any other word raises nothing.
                    If sCommand = "on" Then
                        iProfileItem = 2660
                        RTData.oCommAndTimer.HSEvent2(New String() {CStr(1), sAddress, sChannel, CStr(2)})
                        iProfileItem = 2670
                    ElseIf sCommand = "off" Then ' Send off event
                        iProfileItem = 2680
                        RTData.oCommAndTimer.HSEvent2(New String() {CStr(1), sAddress, sChannel, CStr(3)})
                        iProfileItem = 2671
                    ElseIf sCommand = "status_on" Then ' Send status on event
                        iProfileItem = 2681
                        RTData.oCommAndTimer.HSEvent2(New String() {CStr(1), sAddress, sChannel, CStr(13)})
                        iProfileItem = 2672
                    ElseIf sCommand = "status_off" Then ' Send status off event
                        iProfileItem = 2682
                        RTData.oCommAndTimer.HSEvent2(New String() {CStr(1), sAddress, sChannel, CStr(14)})
                        iProfileItem = 2690
                    End If
                    iProfileItem = 2700
                End If
                iProfileItem = 2710
            End If

            iProfileItem = 2720
            ' Any of the four state words also settles queued status requests for this device. The
            ' code is uppercased first, and the queue is looked up by that uppercase form.
            If sCommand = "status_on" Or sCommand = "status_off" Or sCommand = "on" Or sCommand = "off" Then 'a state change of something
                If sDevice <> "" Then
                    iProfileItem = 2730
                    sDevice = sDevice.ToUpper
                End If
                If CM11AStatusResponseCollection IsNot Nothing Then
                    ' Every lookup and removal for the device happens inside one lock on SyncRoot,
                    ' so the check-then-remove sequence cannot interleave with other code that
                    ' takes the same lock.
                    SyncLock CM11AStatusResponseCollection.SyncRoot 'lock out other threads
                        iProfileItem = 2750
                        If CM11AStatusResponseCollection.Count > 0 Then
                            bResponses = False
                            ' Entries for the device are removed as long as the key is present.
                            ' bResponses becomes True if any removed entry had Status set, and
                            ' dRetry keeps the RetryCommand of the last such entry. A single
                            ' SendCM11A_Status with code 15 and that retry value is issued
                            ' afterwards, and only when bResponses is True.
                            While CM11AStatusResponseCollection.ContainsKey(sDevice)
                                oQueue = CM11AStatusResponseCollection.Item(sDevice)
                                bResponses = oQueue.Status Or bResponses
                                If oQueue.Status Then
                                    dRetry = oQueue.RetryCommand
                                End If
                                CM11AStatusResponseCollection.Remove(sDevice)
                            End While
                            If bResponses Then
                                oCM11AClass.SendCM11A_Status(sDevice, 15, dRetry)
                            End If
                            iProfileItem = 2840
                        End If
                    End SyncLock
                End If
                iProfileItem = 2850
            End If
            iProfileItem = 2860
            ' The host status is corrected only when a status report disagrees with it: status_off
            ' on a device the host does not consider off sets OFF_, and status_on is the mirror
            ' case below. Plain on and off events never change the status here.
            If Not hs.isOff(sDevice) And sCommand = "status_off" Then 'set iostatus to off if it disagrees
                iProfileItem = 2870
                hs.SetDeviceStatus(sDevice, DeviceStatus.OFF_)
                iProfileItem = 2880
                ' The last-change time is skipped only when rtbUpdateTimeInAutoOnly is set and
                ' Override() returns True; otherwise it is set to now. Because Or does not
                ' short-circuit, Override() is called even when the flag is False. SaveDeviceToDB
                ' runs in either case.
                If (rtbUpdateTimeInAutoOnly = False) Or (Override() = False) Then 'only update if not in manual or demo override
                    iProfileItem = 2900
                    hs.SetDeviceLastChange(sDevice, Now)
                    iProfileItem = 2910
                End If
                iProfileItem = 2950
                SaveDeviceToDB(sDevice)
                iProfileItem = 2960
            ElseIf Not hs.isOn(sDevice) And sCommand = "status_on" Then 'set iostatus to on if it disagrees
                iProfileItem = 2970
                hs.SetDeviceStatus(sDevice, DeviceStatus.ON_)
                iProfileItem = 2980
                If (rtbUpdateTimeInAutoOnly = False) Or (Override() = False) Then 'only update if not in manual or demo override
                    iProfileItem = 3000
                    hs.SetDeviceLastChange(sDevice, Now)
                    iProfileItem = 3010
                End If
                iProfileItem = 3050
                SaveDeviceToDB(sDevice)
                iProfileItem = 3060
            End If
            iProfileItem = 3070
        ElseIf oMsg.CompareClass("xAPBSC.query") Then
            iProfileItem = 3080
            ' BSC queries are answered only while rtbXapBSC is enabled, and BSCQuery filters the
            ' reply set by the message's target address.
            If rtbXapBSC Then
                iProfileItem = 3090
                BSCQuery(oMsg.MsgTarget)
                iProfileItem = 3100
            End If
            iProfileItem = 3110
        ElseIf oMsg.CompareClass("xAPBSC.cmd") Then
            iProfileItem = 3120
            If rtbXapBSC Then
                iProfileItem = 3130
                bTemp = False
                iProfileItem = 3140
                ' A command whose source is one of the serial-port addresses in gNetiomAddress,
                ' indexes 0 to rtiRain8NetMasterUbound, is treated as raw serial input. iFound
                ' keeps the matching index after Exit For and is passed to ProcessCommData as its
                ' first argument.
                For iFound = 0 To rtiRain8NetMasterUbound
                    iProfileItem = 3150
                    If oMsg.CompareSource(gNetiomAddress(iFound) & ":SerialPort.In") Then
                        iProfileItem = 3160
                        bTemp = True
                        iProfileItem = 3170
                        Exit For
                    End If
                    iProfileItem = 3180
                Next iFound
                iProfileItem = 3190
                If bTemp Then 'Rain8Net, make Rain8 like sMessage to be sent to module, first
                    iProfileItem = 3200
                    ' The text may sit in input.state or in input.state.1. The first one present
                    ' is decoded by DemuxBinary and handed to oRain8Class.ProcessCommData with 2
                    ' as its last argument; nothing happens if neither is present.
                    sTemp = oMsg.GetItem("input.state", "Text")
                    iProfileItem = 3210
                    If sTemp = "Unknown" Then
                        iProfileItem = 3220
                        sTemp = oMsg.GetItem("input.state.1", "Text")
                        iProfileItem = 3230
                        If sTemp <> "Unknown" Then
                            iProfileItem = 3240
                            Call oRain8Class.ProcessCommData(iFound, DemuxBinary(sTemp), 2)
                            iProfileItem = 3250
                        End If
                        iProfileItem = 3260
                    Else
                        iProfileItem = 3270
                        Call oRain8Class.ProcessCommData(iFound, DemuxBinary(sTemp), 2)
                        iProfileItem = 3280
                    End If
                    iProfileItem = 3290
                ElseIf oMsg.CompareTarget(oxAP.XapSource) Then
                    iProfileItem = 3300
                    sChannel = oMsg.GetItem("output.state.1", "ID")
                    iProfileItem = 3310
                    If sChannel <> "Unknown" Then
                        iProfileItem = 3320
                        sCommand = oMsg.GetItem("output.state.1", "State")
                        iProfileItem = 3330
                    Else
                        iProfileItem = 3340
                        sChannel = oMsg.GetItem("output.state", "ID")
                        iProfileItem = 3350
                        sCommand = oMsg.GetItem("output.state", "State")
                        iProfileItem = 3360
                    End If
                    iProfileItem = 3370
                    BSCCmd(oMsg.MsgTarget, sChannel, sCommand)
                    iProfileItem = 3380
                End If
                iProfileItem = 3390
            End If
            iProfileItem = 3400
        ElseIf oMsg.CompareClass("xAPBSC.event") Or oMsg.CompareClass("xAPBSC.info") Then
            iProfileItem = 3410
            If rtbXapBSC Then
                iProfileItem = 3420
                bTemp = False
                iProfileItem = 3430
                ' A source counts as known when rtoBSCDeviceDictionary already holds it. Otherwise
                ' it qualifies when it matches one of the gRain8XapAddress entries followed by
                ' ":>".
                bTemp = rtoBSCDeviceDictionary.ContainsKey(oMsg.msgSource) 'already defined
                iProfileItem = 3440
                If Not bTemp Then
                    iProfileItem = 3450
                    For iFound = 0 To rtiRain8NetMasterUbound
                        iProfileItem = 3460
                        If oMsg.CompareSource(gRain8XapAddress(iFound) & ":>") Then
                            iProfileItem = 3470
                            bTemp = True
                            iProfileItem = 3480
                            Exit For
                        End If
                        iProfileItem = 3500
                    Next iFound
                    iProfileItem = 3510
                End If
                iProfileItem = 3520
                If bTemp Then 'Rain8 device
                    iProfileItem = 3530
                    ' Sections are probed in a fixed order: input.state.1, input.state,
                    ' output.state.1, output.state. sChannel ends up naming the first section that
                    ' carries a State. If none does, sCommand stays "Unknown" and the message is
                    ' ignored.
                    sChannel = "input.state.1"
                    iProfileItem = 3540
                    sCommand = oMsg.GetItem("input.state.1", "State")
                    iProfileItem = 3550
                    If sCommand = "Unknown" Then
                        iProfileItem = 3560
                        sCommand = oMsg.GetItem("input.state", "State")
                        iProfileItem = 3570
                        If sCommand <> "Unknown" Then
                            iProfileItem = 3580
                            sChannel = "input.state"
                            iProfileItem = 3590
                        Else
                            iProfileItem = 3600
                            sCommand = oMsg.GetItem("output.state.1", "State")
                            iProfileItem = 3610
                            If sCommand <> "Unknown" Then
                                iProfileItem = 3620
                                sChannel = "output.state.1"
                                iProfileItem = 3630
                            Else
                                iProfileItem = 3640
                                sCommand = oMsg.GetItem("output.state", "State")
                                iProfileItem = 3650
                                If sCommand <> "Unknown" Then
                                    iProfileItem = 3660
                                    sChannel = "output.state"
                                    iProfileItem = 3670
                                End If
                                iProfileItem = 3680
                            End If
                            iProfileItem = 3690
                        End If
                        iProfileItem = 3700
                    End If
                    iProfileItem = 3710
                    If sCommand <> "Unknown" Then 'we have a valid command
                        iProfileItem = 3720
                        ' The accompanying value is the section's Text, or failing that Val of its
                        ' Level, so a missing or non-numeric Level gives "0".
                        sTemp = oMsg.GetItem(sChannel, "Text")
                        iProfileItem = 3730
                        If sTemp = "Unknown" Then
                            iProfileItem = 3740
                            sTemp = CStr(Val(oMsg.GetItem(sChannel, "Level")))
                            iProfileItem = 3750
                        End If
                        iProfileItem = 3760
                        ' Dictionary members go to UpdateBSCInfo. Any other source reaching here
                        ' matched a gRain8XapAddress, and its state is keyed by the last two
                        ' characters of the message UID.
                        If rtoBSCDeviceDictionary.ContainsKey(oMsg.msgSource) Then 'already defined
                            iProfileItem = 3770
                            UpdateBSCInfo(oMsg.msgSource, sCommand, sTemp)
                            iProfileItem = 3780
                        Else
                            If sCommand = "" Then
                                sSetToState = ""
                            Else
                                sSetToState = sCommand.ToLower()
                            End If
                            iProfileItem = 3790
                            ' "on" is recorded as status 2, and any other state, including "off"
                            ' or an empty value, as status 3.
                            If sSetToState = "on" Then
                                iProfileItem = 3800
                                iFound = 2
                                iProfileItem = 3810
                            Else
                                iProfileItem = 3820
                                iFound = 3
                                iProfileItem = 3830
                            End If
                            iProfileItem = 3840
                            ' The last two UID characters are the key into
                            ' Rain8NetXapResponseDictionary and, through Sprinklers.FromHex, the
                            ' device number under rtsRain8HouseCode. A UID shorter than two
                            ' characters makes Substring throw.
                            sUID = oMsg.MsgUID.Substring(oMsg.MsgUID.Length - 2)
                            iProfileItem = 3850
                            If Rain8NetXapResponseDictionary.ContainsKey(sUID) Then
                                iProfileItem = 3860
                                ' A pending response is cleared only when its expected State
                                ' matches the reported one case-insensitively, and
                                ' xAPResponseTimer stops once none remain. The host status below
                                ' is set whether or not anything was pending.
                                If Rain8NetXapResponseDictionary.Item(sUID).State <> "" AndAlso Rain8NetXapResponseDictionary.Item(sUID).State.ToLower() = sSetToState Then 'matched
                                    iProfileItem = 3870
                                    Rain8NetXapResponseDictionary.Remove(sUID) 'remove response message
                                    iProfileItem = 3880
                                    If Rain8NetXapResponseDictionary.Count = 0 Then
                                        iProfileItem = 3890
                                        oxAP.xAPResponseTimer.Stop()
                                        iProfileItem = 3900
                                    End If
                                    iProfileItem = 3910
                                End If
                                iProfileItem = 3920
                            End If
                            iProfileItem = 3930
                            hs.SetDeviceStatus(rtsRain8HouseCode & CStr(Sprinklers.FromHex(sUID)), iFound)
                            iProfileItem = 3940
                        End If
                        iProfileItem = 3950
                    End If
                ElseIf rtoControlDeviceDictionary.ContainsKey(oMsg.msgSource) Then 'X10 device
                    ' For a known control device the state is read from input.state.1 first. Only
                    ' when that reads "unknown" is input.state read, and then "on" or "off" raises
                    ' HSEvent2 with the message source as the address and an empty channel.
                    sCommand = oMsg.GetItem("input.state.1", "State")
                    ' VB's string = treats Nothing as equal to "", so this guard also keeps
                    ' ToLower from being called on a Nothing result.
                    If sCommand <> "" Then sCommand = sCommand.ToLower() Else sCommand = ""
                    If sCommand = "unknown" Then
                        sCommand = oMsg.GetItem("input.state", "State")
                        If sCommand <> "" Then sCommand = sCommand.ToLower()
                        iProfileItem = 2651
                        If sCommand = "on" Then
                            iProfileItem = 2661
                            RTData.oCommAndTimer.HSEvent2(New String() {CStr(1), oMsg.msgSource, "", CStr(2)})
                            iProfileItem = 2673
                        ElseIf sCommand = "off" Then
                            iProfileItem = 2683
                            RTData.oCommAndTimer.HSEvent2(New String() {CStr(1), oMsg.msgSource, "", CStr(3)})
                            iProfileItem = 3960
                        End If
                    End If
                    iProfileItem = 3970
                End If
            End If
            iProfileItem = 3980
        ElseIf oMsg.CompareClass("xap.voice") Then
            iProfileItem = 4070
        ElseIf oMsg.CompareClass("Homeseer.Role") Then 'Stand Alone Mode active, reply if any or active
            iProfileItem = 4080
            ' A role query asks who holds a given role. "any", or our current role name compared
            ' case-insensitively, earns a reply.
            sCommand = oMsg.GetItem("Role.Query", "Role")
            If sCommand <> "" Then
                sCommand = sCommand.ToLower()
            End If
            iProfileItem = 4090
            sTemp = ""
            iProfileItem = 4100
            ' Our role is "Irrigation Active" when there is no gPrimaryPath, or when the backup
            ' mode is neither rtiNO_BACKUP nor rtiMONITORED_BACKUP. In standby-backup mode with a
            ' path, it follows gMaster. In the remaining cases sTemp stays empty, so only "any" or
            ' an empty role value is answered.
            If gPrimaryPath = "" Or (rtiBackupMode <> rtiNO_BACKUP And rtiBackupMode <> rtiMONITORED_BACKUP) Then 'no backup or using backup role as an active
                iProfileItem = 4110
                sTemp = "Irrigation Active"
                iProfileItem = 4120
            ElseIf rtiBackupMode = rtiSTANDBY_BACKUP And gPrimaryPath <> "" Then
                iProfileItem = 4130
                If gMaster Then
                    iProfileItem = 4140
                    sTemp = "Irrigation Active"
                    iProfileItem = 4150
                Else
                    iProfileItem = 4160
                    sTemp = "Irrigation Standby"
                    iProfileItem = 4170
                End If
                iProfileItem = 4180
            End If
            iProfileItem = 4190
            If sCommand = "any" Or sCommand = sTemp.ToLower Then
                iProfileItem = 4200
                ' The role actually announced is recomputed from gMaster and rtiACTIVE_BACKUP
                ' alone, so it can differ from the role used to decide whether to answer.
                If gMaster Or rtiBackupMode = rtiACTIVE_BACKUP Then
                    iProfileItem = 4210
                    sTemp = "Irrigation Active"
                    iProfileItem = 4220
                Else
                    iProfileItem = 4230
                    sTemp = "Irrigation Standby" 'waiting, unless we are not detected
                    iProfileItem = 4240
                End If
                iProfileItem = 4250
                ' gTestMonitor gates replies. At 0 every query is answered; at 1 one reply is sent
                ' and the value becomes 2; at 2 or more replies are suppressed.
                If gTestMonitor < 2 Then 'is monitor testing or not tested ever
                    iProfileItem = 4260
                    If gTestMonitor <> 0 Then
                        iProfileItem = 4270
                        gTestMonitor = 2
                        iProfileItem = 4280
                    End If
                    iProfileItem = 4290
                    ' The notification is broadcast with an empty target and carries Role, Path,
                    ' Exe, Server and Port, each written as name Chr(1) value and ended by Chr(0).
                    xapGlobal.SendXapBuffered("", "Homeseer.Role", "Role.Notification", "Role" & Chr(1) & sTemp & Chr(0) _
                     & "Path" & Chr(1) & gHomeseerPath & Chr(0) _
                      & "Exe" & Chr(1) & "dalraTo.exe" & Chr(0) _
                      & "Server" & Chr(1) & rtsThisComputer & Chr(0) _
                      & "Port" & Chr(1) & gServerPort & Chr(0), "", "")
                    iProfileItem = 4300
                End If
                iProfileItem = 4310
            End If
            iProfileItem = 4320
            ' The same message may also carry a Role.Notification section, and it is read
            ' independently of the query handling above.
            sCommand = oMsg.GetItem("Role.Notification", "Role")
            If sCommand <> "" Then
                sCommand = sCommand.ToLower()
            End If
            iProfileItem = 4330
            If sCommand <> "unknown" Then
                iProfileItem = 4340
                ' Notifications from a source matching the wildcard pattern refresh gRoleTime and
                ' the role display at index 90. In standby-backup mode they also drive the
                ' hand-over of gMaster.
                If oMsg.CompareSource("branelor.dalraTo.*") Then
                    iProfileItem = 4350
                    gRoleTime = Now
                    iProfileItem = 4360
                    FormatHTML(90, System.Net.WebUtility.HtmlEncode(sCommand), True)
                    iProfileItem = 4370
                    If rtiBackupMode = rtiSTANDBY_BACKUP Then
                        iProfileItem = 4380
                        If gMaster Then
                            iProfileItem = 4390
                            If sCommand = "irrigation active" Then
                                iProfileItem = 4400
                                ' A master steps down on the second "irrigation active" report it
                                ' counts, and a standby takes over on the third "irrigation
                                ' standby" report. Here the counters reset only when they trigger,
                                ' so counted reports need not be consecutive.
                                gPrimaryCount += 1
                                iProfileItem = 4410
                                If gPrimaryCount > 1 Then
                                    iProfileItem = 4420
                                    gMaster = False
                                    iProfileItem = 4430
                                    gPrimaryCount = 0
                                    iProfileItem = 4440
                                    TraceMessage(rtsThisComputer & " dalraTo reverted to Standby because other computer reporting Active", True, False)
                                    iProfileItem = 4450
                                End If
                                iProfileItem = 4460
                            End If
                            iProfileItem = 4470
                        Else
                            iProfileItem = 4480
                            If sCommand = "irrigation standby" Then
                                iProfileItem = 4490
                                gSecondaryCount += 1
                                iProfileItem = 4500
                                If gSecondaryCount > 2 Then
                                    iProfileItem = 4510
                                    gMaster = True
                                    iProfileItem = 4520
                                    gSecondaryCount = 0
                                    iProfileItem = 4530
                                    TraceMessage(rtsThisComputer & " dalraTo now Active because other computer reporting Standby", True, False)
                                    iProfileItem = 4540
                                End If
                                iProfileItem = 4550
                            End If
                            iProfileItem = 4560
                        End If
                        iProfileItem = 4570
                    End If
                    iProfileItem = 4580
                ElseIf rtiBackupMode = rtiMONITORED_BACKUP And rtiMonitorDetectedState <> rtMONITOR_DETECTED Then 'monitoring command from our computer monitor
                    iProfileItem = 4590
                    If oMsg.CompareSource("branelor.MonitorRole." & rtsThisComputer) Then
                        iProfileItem = 4600
                        If rtiMonitorDetectedState = rtMONITOR_REPORTED Then
                            iProfileItem = 4610
                            hsWritelogNoBlink("dalraTo", "Backup monitor has now been detected")
                            iProfileItem = 4620
                        End If
                        iProfileItem = 4630
                        rtiMonitorDetectedState = rtMONITOR_DETECTED
                        iProfileItem = 4640
                    End If
                    iProfileItem = 4650
                End If
                iProfileItem = 4660
            End If
            iProfileItem = 4670
        ElseIf oMsg.CompareClass("WDT.Echo") Then
            iProfileItem = 4680
            ' An echo query is answered directly to its sender, with the same text returned as
            ' Response. A missing query, read as "Unknown" in any letter case, gets no reply.
            sCommand = oMsg.GetItem("Echo.Query", "Query")
            If sCommand <> "" Then
                iProfileItem = 4690
                If sCommand.ToLower <> "unknown" Then
                    iProfileItem = 4700
                    xapGlobal.SendXapBuffered(oMsg.msgSource, "WDT.Echo", "Echo.Response", "Response" & Chr(1) & sCommand, "", "")
                    iProfileItem = 4710
                End If
                iProfileItem = 4720
            End If
        End If

        iProfileItem = 4730
        oMsg = Nothing
    Catch ex As Exception
        iProfileItem = 4760
        ' Only the exception message is logged, and any updates made before the failure stay in
        ' place.
        hsWritelogEx("dalraTo", "Readmessage", ex.Message)
    End Try
End Sub

''' <summary>
''' Turns serial text into bytes. Text without a leading "!" is UTF-8 encoded; otherwise the
''' characters after the marker are read as hex pairs. For example, "!4142" has four digits, so a
''' takes the values 1 ("41") and 3 ("42"), and each pair goes through Sprinklers.FromHex, Chr and
''' Asc to one byte. An odd digit count adds nothing and yields an empty array, and an empty input
''' makes Substring throw.
''' </summary>
Private Function DemuxBinary(ByVal s As String) As Byte()
    Dim i As Short
    Dim a As Short

    If s.Substring(0, 1) <> "!" Then
        Return System.Text.Encoding.UTF8.GetBytes(s)
    End If

    i = CShort(s.Length - 1)
    Using oBuilder As New FastString()

        With oBuilder
            If (i Mod 2) = 0 Then
                For a = 1 To i Step 2
                    .Add(Chr(Sprinklers.FromHex(s.Substring(a, 2))))
                Next
            End If
            Return Array.ConvertAll(Of Char, Byte)(.Value.ToCharArray(), Function(c) CByte(Asc(c)))
        End With
    End Using
End Function
''' <summary>
''' The dictionary entry for sSource is a Collection of either Sensor objects or device-code
''' strings. Its first item (index 1, since Collection is one-based) decides which kind all items
''' are treated as. An empty collection throws, and the exception is logged in the Catch.
''' </summary>
Private Sub UpdateBSCInfo(ByVal sSource As String, ByVal sState As String, ByVal sText As String)
  'Device is in the dictionary, update status and text and value
    Dim sNewText As String
    Dim sTemp As String
    Dim sDevice As String
    Dim oRec As Sensor
    Dim oColl As Collection
    Dim iProfileItem As Integer

    Try
        iProfileItem = 20
        If TypeOf rtoBSCDeviceDictionary.Item(sSource).Item(1) Is Sensor Then   'is a collection of epa sensors
            iProfileItem = 30
            oColl = CType(rtoBSCDeviceDictionary.Item(sSource), Collection)
            iProfileItem = 40
            iProfileItem = 50
            iProfileItem = 60
            iProfileItem = 70
            iProfileItem = 80
            iProfileItem = 90
            iProfileItem = 100
            iProfileItem = 110
            iProfileItem = 120
            iProfileItem = 130
            iProfileItem = 140
            iProfileItem = 160
            iProfileItem = 170
            iProfileItem = 180
            iProfileItem = 190
            ' Every sensor receives the same text. For a changed sensor, Current is stripped of
            ' HTML and parsed with Val, so "21.37" is displayed as 21.37 and stored as CInt(21.37
            ' * 100) = 2137. Text that Val cannot read shows and stores 0.
            For Each oRec In oColl
                iProfileItem = 200
                With oRec
                    iProfileItem = 210
                    If .Change(sText) Then
                        iProfileItem = 220
                        sTemp = CStr(Val(StripHTML(.Current)))
                        iProfileItem = 230
                        sNewText = "<small><font color='gray'>(XAP)</font></small>"
                        iProfileItem = 240
                        ' Display indexes 69 and 70 get "_" before the gray label and all others
                        ' get a space, matching the formatting ReadMessage uses for those
                        ' displays.
                        If .index = 69 Or .index = 70 Then
                            iProfileItem = 250
                            sNewText = "_" & sNewText
                            iProfileItem = 260
                        Else
                            iProfileItem = 270
                            sNewText = " " & sNewText
                            iProfileItem = 280
                        End If
                        iProfileItem = 290
                        FormatHTML(.index, sTemp & sNewText, False)
                        iProfileItem = 300
                        UpdateSensorReading(.Field, CStr(CInt(Val(sTemp) * 100)))
                        iProfileItem = 310
                    End If
                    iProfileItem = 320
                End With
                iProfileItem = 330
            Next oRec
            iProfileItem = 340
            iProfileItem = 350
            oColl = Nothing
            iProfileItem = 360
        Else
            iProfileItem = 370
            oColl = CType(rtoBSCDeviceDictionary.Item(sSource), Collection)
            ' Device-code collections forward the state, and Val of the text as a Short, to every
            ' listed device. The rtsDontVirtualDevice display is refreshed when that device is
            ' among them, and each device is saved.
            For Each sDevice In oColl 'get devices
                iProfileItem = 380
                Call hs.ExecX10NoLog(sDevice, sState, CType(Val(sText), Short))
                iProfileItem = 390
                If sDevice = rtsDontVirtualDevice Then 'check special device don't virtualize homeseer
                    iProfileItem = 400
                    FormatDontVirtualDevice()
                    iProfileItem = 410
                End If

                iProfileItem = 420
                SaveDeviceToDB(sDevice)
            Next sDevice

            iProfileItem = 430
        End If
    Catch ex As Exception
        iProfileItem = 450
        hsWritelogEx("dalraTo", "UpdateBSCInfo", ex.Message)
    End Try
End Sub

''' <summary>
''' Broadcasts sData as the Echo value of a OneWire.Receive feedback message with no target.
''' </summary>
Public Sub FormatEcho(ByVal sData As String)
	xapGlobal.SendXapBuffered("", "OneWire.Receive", "Receive.Feedback", "Echo" & Chr(1) & sData, "", "")
End Sub
''' <summary>
''' Speech is broadcast as a voice.speak Say item only while gXapVoice is set; otherwise the call
''' does nothing.
''' </summary>
Public Sub XapSpeak(ByVal txt As String)
    If gXapVoice Then xapGlobal.SendXapBuffered("", "xap.voice", "voice.speak", "Say" & Chr(1) & txt, "", "")
End Sub

''' <summary>
''' IsNumeric of an Integer is True, so this returns True for any array that is not Nothing. A
''' Nothing array throws on Length and yields False.
''' </summary>
Public Function isBounded(ByVal arrTemp() As String) As Boolean
    Dim iProfileItem As Integer = 10

    Try
        iProfileItem = 20
        Return IsNumeric(arrTemp.Length - 1)
    Catch ex As System.Exception
        Return False
    End Try
End Function
Public Sub UpdateConfiguration(ByVal sID As String, ByVal sChannel As String, ByVal sType As String)
End Sub
Public Sub GetAWSSettings()
End Sub
''' <summary>
''' Announces an on or off change of one device as an xAPBSC.event, only when BSC is enabled and
''' iStatus is 2 or 3. The subaddress joins the host device name without spaces, a serial of
''' "sprinklers" plus six characters derived from the device code, and Relay or Switch depending on
''' membership in Rain8DeviceDictionary.
''' </summary>
Public Sub SendXAPEvent(ByVal sDevice As String, ByVal iIndex As Integer, ByVal iStatus As Short)
    Dim iRef As Integer
    Dim sName As String
    Dim sDC As String
    Dim sInstance As String
    Dim sDeviceName As String
    Dim oDevice As Object
    Dim iProfileItem As Integer

    Try
        iProfileItem = 20
        If rtbXapBSC And (iStatus = 2 Or iStatus = 3) Then
            ' Six underscores are prefixed so the last-six Substring always has enough characters.
            ' An encoded code of "X7" becomes "______X7", whose last six characters are "____X7".
            sDC = "______" & EncodeDevice(sDevice.ToUpper)
            iProfileItem = 30
            sName = "sprinklers" & sDC.Substring(sDC.Length - 6)
            iProfileItem = 40
            ' The instance wraps at 256: index 256 or 512 gives "FF", and index 300 gives
            ' ToHex(44). MakeUID uses this instance only when rtbXapV13 is off.
            If iIndex Mod 256 = 0 Then
                iProfileItem = 50
                sInstance = "FF"
                iProfileItem = 60
            Else
                iProfileItem = 70
                sInstance = ToHex(CShort(iIndex Mod 256)) 'only 32 devices on each box, so hex wrap at 256 for uniqueness
                iProfileItem = 80
            End If
            iProfileItem = 90
            iRef = hs.DeviceExists(sDevice)
            iProfileItem = 100
            If iRef > -1 Then
                oDevice = hs.GetDevice(iRef)
                ' With HS3 the name comes from oHS.Device_Name, otherwise from the late-bound name
                ' property. A device the host does not know falls back to a fixed name.
                If HS3 Then
                    sDeviceName = CStr(oHS.Device_Name(oDevice))
                Else
                    sDeviceName = CStr(oDevice.name)
                End If
                iProfileItem = 110
                sDeviceName = Replace(sDeviceName, " ", "")
                iProfileItem = 120
            Else
                iProfileItem = 130
                sDeviceName = "dalraTo"
                iProfileItem = 140
            End If
            iProfileItem = 150
            If GlobalData.Rain8DeviceDictionary.ContainsKey(sDevice) Then 'output
                iProfileItem = 160
                ' Outputs send only State under output.state. Sensors also send DisplayText from
                ' hs.DeviceString under input.state.
                xapGlobal.SendXapBuffered("", "xAPBSC.event", "output.state", "State" & Chr(1) & StatusToOffOn(iStatus), sDeviceName & "." & sName & ".Relay", MakeUID(sDevice, sInstance))
                iProfileItem = 170
            Else 'sensor
                iProfileItem = 180
                xapGlobal.SendXapBuffered("", "xAPBSC.event", "input.state", "State" & Chr(1) & StatusToOffOn(iStatus) & Chr(0) & "DisplayText" & Chr(1) & hs.DeviceString(sDevice), sDeviceName & "." & sName & ".Switch", MakeUID(sDevice, sInstance))
                iProfileItem = 190
            End If
            iProfileItem = 200
        End If
    Catch ex As Exception
        iProfileItem = 220
        hsWritelogEx("dalraTo", "SendXAPEvent " & sDevice, ex.Message)
    End Try
End Sub
''' <summary>
''' Sends the current host state of one reporting-dictionary device, as xapBSC.Event when bEvent is
''' True and xapBSC.Info otherwise. Nothing is sent unless rtbXapBSC is on and the entry's BSC flag
''' is set. The section is the entry's State and the subaddress is name.serial.function.
''' </summary>
Public Sub SendXapBSC(ByVal DeviceCode As String, ByVal bEvent As Boolean)
    Dim sClass As String
    Dim iProfileItem As Integer

    Try
        iProfileItem = 20
        If rtbXapBSC Then
            iProfileItem = 30
            If rtoXapReportingDictionary.ContainsKey(DeviceCode) Then
                iProfileItem = 40
                With rtoXapReportingDictionary.Item(DeviceCode)
                    iProfileItem = 50
                    If .BSC Then
                        Using oBuffer As New FastString
                            iProfileItem = 60
                            oBuffer.Add("State")
                            iProfileItem = 70
                            oBuffer.Add(Chr(1))
                            iProfileItem = 80
                            ' State is Common.StatusToOnOff of the host status, and DisplayText is
                            ' the host device string.
                            oBuffer.Add(Common.StatusToOnOff(hs.DeviceStatus(DeviceCode)))
                            iProfileItem = 90
                            oBuffer.Add(Chr(0))
                            iProfileItem = 100
                            oBuffer.Add("DisplayText")
                            iProfileItem = 110
                            oBuffer.Add(Chr(1))
                            iProfileItem = 120
                            If bEvent Then
                                iProfileItem = 130
                                sClass = "xapBSC.Event"
                                iProfileItem = 140
                            Else
                                iProfileItem = 150
                                sClass = "xapBSC.Info"
                                iProfileItem = 160
                            End If
                            iProfileItem = 170
                            oBuffer.Add(hs.DeviceString(DeviceCode))
                            iProfileItem = 180
                            ' Function types other than relay and switch also get a Text value
                            ' equal to DeviceValue divided by 100, e.g. 2150 becomes "21.5".
                            ' PopulateXapReportingDictionary stores FunctionType in lowercase,
                            ' which is why these lowercase comparisons match.
                            If .FunctionType <> "relay" And .FunctionType <> "switch" Then
                                iProfileItem = 190
                                oBuffer.Add(Chr(0))
                                iProfileItem = 200
                                oBuffer.Add("Text")
                                iProfileItem = 210
                                oBuffer.Add(Chr(1))
                                iProfileItem = 220
                                oBuffer.Add(CStr(hs.DeviceValue(DeviceCode) / 100))
                                iProfileItem = 230
                            End If
                            iProfileItem = 240
                            xapGlobal.SendXapBuffered("", sClass, .State, oBuffer.Value, .name & "." & .SerialNumber & "." & .FunctionType, MakeUID(DeviceCode, .UIDindex))
                            oBuffer.Dispose()
                        End Using
                        iProfileItem = 250
                    End If
                    iProfileItem = 260
                End With
                iProfileItem = 270
            End If
            iProfileItem = 280
        End If
    Catch ex As System.Exception
        iProfileItem = 310
        hsWritelogEx("dalraTo", "SendXapBSC " & DeviceCode, ex.Message)
    End Try
End Sub

''' <summary>
''' Status 2 gives "On". Every other value gives "Off", including but not limited to 3.
''' </summary>
Private Function StatusToOffOn(ByVal iStatus As Short) As String
    If iStatus = 2 Then
        Return "On"
    Else
        Return "Off"
    End If
End Function
''' <summary>
''' Answers an xAPBSC query for every BSC-enabled reporting device whose name, serial and function
''' match the target. The part after the first ":" is split on "." into up to three filters, each
''' defaulting to "*", and a "&gt;" part ends the list. For example, "a.b.c:garden.&gt;" filters on
''' name "garden" with any serial and function. A target with no ":" gets no reply.
''' </summary>
Private Sub BSCQuery(ByVal sTarget As String)
    Dim sArray(2) As String
    Dim sValidArray() As String
    Dim sMyArray() As String
    Dim bMatch As Boolean
    Dim oQueue As xapQueuedMessage
    Dim iLoop As Integer
    Dim iPos As Integer
    Dim sDeviceCode As String
    Dim sTemp As String
    Dim oRPD As xAPReport
    Dim oEnum As KeyValuePair(Of String, xAPReport)
    Dim iProfileItem As Integer

    Try
        iProfileItem = 20
        sValidArray = Split("* * *", " ", -1)
        iProfileItem = 30
        iPos = InStr(sTarget, ":")
        iProfileItem = 40
        If iPos > 0 Then
            iProfileItem = 50
            sTemp = sTarget.Substring(iPos)
            iProfileItem = 60
            If sTemp <> "" Then
                iProfileItem = 70
                sMyArray = Split(sTemp, ".")
                iProfileItem = 80
                ' Parts beyond the third are dropped so they cannot index past the three-element
                ' filter array.
                If sMyArray.Length - 1 > sValidArray.Length - 1 Then
                    iProfileItem = 90
                    ReDim Preserve sMyArray(sValidArray.Length - 1)
                    iProfileItem = 100
                End If
                iProfileItem = 110
                For iLoop = 0 To sMyArray.Length - 1
                    iProfileItem = 120
                    If sMyArray(iLoop) = ">" Then
                        iProfileItem = 130
                        Exit For
                    End If
                    iProfileItem = 150
                    sValidArray(iLoop) = sMyArray(iLoop).ToLower
                    iProfileItem = 160
                    iProfileItem = 170
                Next iLoop
                iProfileItem = 180
            End If
            iProfileItem = 190
        Else
            iProfileItem = 200
            Exit Sub
        End If
        iProfileItem = 240
        ' Every dictionary entry is tested, so one query can produce a reply for each matching
        ' device.
        For Each oEnum In rtoXapReportingDictionary
            iProfileItem = 250
            oRPD = oEnum.Value
            iProfileItem = 260
            If oRPD.BSC Then
                iProfileItem = 270
                sDeviceCode = oEnum.Key
                iProfileItem = 280
                sArray(0) = oRPD.name.ToLower
                iProfileItem = 290
                sArray(1) = oRPD.SerialNumber.ToLower
                iProfileItem = 300
                sArray(2) = oRPD.FunctionType.ToLower
                iProfileItem = 310
                bMatch = True
                iProfileItem = 320
                For iLoop = 0 To 2
                    iProfileItem = 330
                    ' Names, serials and function types are compared in lowercase. A "*" filter
                    ' matches anything, and one mismatch rejects the device.
                    If sValidArray(iLoop) <> "*" And sArray(iLoop) <> sValidArray(iLoop) Then 'not a match
                        iProfileItem = 340
                        bMatch = False
                        iProfileItem = 350
                        Exit For
                    End If
                    iProfileItem = 370
                Next iLoop
                iProfileItem = 380
                If bMatch Then
                    Using oBuffer As New FastString
                        With oBuffer
                            iProfileItem = 400
                            .Add("State")
                            iProfileItem = 410
                            .Add(Chr(1))
                            iProfileItem = 420
                            .Add(Common.StatusToOnOff(hs.DeviceStatus(sDeviceCode)))
                            iProfileItem = 430
                            .Add(Chr(0))
                            iProfileItem = 440
                            .Add("DisplayText")
                            iProfileItem = 450
                            .Add(Chr(1))
                            iProfileItem = 460
                            .Add(hs.DeviceString(sDeviceCode))
                            iProfileItem = 470
                            If oRPD.FunctionType <> "relay" And oRPD.FunctionType <> "switch" Then
                                iProfileItem = 480
                                .Add(Chr(0))
                                iProfileItem = 490
                                .Add("Text")
                                iProfileItem = 500
                                .Add(Chr(1))
                                iProfileItem = 510
                                .Add(CStr(hs.DeviceValue(sDeviceCode) / 100))
                                iProfileItem = 520
                            End If
                            iProfileItem = 530
                            ' If BSCTimer is idle, this reply is sent at once and the timer is
                            ' restarted with an interval of 200. While the timer stays enabled,
                            ' later matches are queued on gBSCCollection instead of sent, so one
                            ' query matching several devices usually sends the first reply now and
                            ' queues the rest.
                            If RTData.oxAP.BSCTimer.Enabled Then
                                iProfileItem = 540
                                oQueue = New xapQueuedMessage
                                iProfileItem = 550
                                oQueue.MsgTarget = ""
                                iProfileItem = 560
                                oQueue.MsgClass = "xAPBSC.info"
                                iProfileItem = 570
                                oQueue.MsgSection = oRPD.State
                                iProfileItem = 580
                                oQueue.MsgData = .Value
                                iProfileItem = 590
                                oQueue.MsgUID = MakeUID(sDeviceCode, oRPD.UIDindex)
                                iProfileItem = 600
                                oQueue.MsgSubAddress = oRPD.name & "." & oRPD.SerialNumber & "." & oRPD.FunctionType
                                iProfileItem = 610
                                gBSCCollection.Enqueue(oQueue)
                                iProfileItem = 620
                                oQueue = Nothing
                                iProfileItem = 630
                            Else
                                RTData.oxAP.BSCTimer.Stop()
                                iProfileItem = 640
                                RTData.oxAP.BSCTimer.Interval = 200
                                iProfileItem = 650
                                RTData.oxAP.BSCTimer.Start()
                                iProfileItem = 660
                                xapGlobal.SendXapBuffered("", "xAPBSC.info", oRPD.State, .Value, oRPD.name & "." & oRPD.SerialNumber & "." & oRPD.FunctionType, MakeUID(sDeviceCode, oRPD.UIDindex))

                                iProfileItem = 670
                            End If
                            .Dispose()
                        End With
                    End Using
                    iProfileItem = 680
                End If
                iProfileItem = 690
            End If
            iProfileItem = 700
            oRPD = Nothing
            iProfileItem = 710
        Next oEnum
    Catch ex As System.Exception
        iProfileItem = 740
        hsWritelogEx("dalraTo", "BSCQuery", ex.Message)
    End Try
End Sub
''' <summary>
''' Broadcasts an analog reading for host device sDC as an xAPBSC.info input.state with State ON and
''' Text sValue, and does nothing if the host does not know the device. The channel is "Moisture__"
''' for a moisture type in any letter case and "CumMinutes" otherwise, followed by the last six
''' characters of the underscore-padded encoded code. The instance follows the same mod-256 rule as
''' SendXAPEvent.
''' </summary>
Public Sub SendAnalog(ByVal sDC As String, ByVal sType As String, ByVal sValue As String)
    Dim iRef As Integer
    Dim oDevice As Object
    Dim sInstance As String
    Dim sEquipment As String
    Dim sChannel As String
    Dim iProfileItem As Integer

    Try
        iProfileItem = 20
        iRef = hs.DeviceExists(sDC)
        iProfileItem = 30
        If iRef > -1 Then
            iProfileItem = 40
            oDevice = hs.GetDevice(iRef)
            iProfileItem = 50
            If oDevice.index Mod 256 = 0 Then
                iProfileItem = 60
                sInstance = "FF"
                iProfileItem = 70
            Else
                iProfileItem = 80
                sInstance = ToHex(CShort(oDevice.index Mod 256)) 'only 32 devices on each box, so hex wrap at 256 for uniqueness
                iProfileItem = 90
            End If
            iProfileItem = 100
            If sType.ToLower = "moisture" Then
                iProfileItem = 110
                sChannel = "Moisture__"
                iProfileItem = 120
            Else
                iProfileItem = 130
                sChannel = "CumMinutes"
                iProfileItem = 140
            End If
            sEquipment = "________________" & EncodeDevice(sDC)
            iProfileItem = 150
            xapGlobal.SendXapBuffered("", "xAPBSC.info", "input.state", "State" & Chr(1) & "ON" & Chr(0) & "Text" & Chr(1) & sValue, Replace(CStr(oDevice.name), " ", "") & "." & sChannel & sEquipment.Substring(sEquipment.Length - 6) & "." & sType, MakeUID(sDC, sInstance))

            iProfileItem = 160
            oDevice = Nothing
            iProfileItem = 170
        End If

        iProfileItem = 180
        oDevice = Nothing
    Catch ex As Exception
        iProfileItem = 200
        ' On error only the method name is logged, without the exception text.
        hsWritelog("dalraTo", "SendAnalog")
        oDevice = Nothing
    End Try
End Sub

''' <summary>
''' Applies a BSC command to reporting devices that are BSC-enabled, whose UIDindex equals sUID (or
''' sUID is "*"), and whose name, serial and function match the target filters, which are parsed as
''' in BSCQuery. Only matching devices that are also in rtoControlDeviceDictionary are acted on.
''' </summary>
Private Sub BSCCmd(ByVal sTarget As String, ByVal sUID As String, ByVal sState As String)
    Dim sArray(2) As String
    Dim sValidArray() As String
    Dim sMyArray() As String
    Dim bMatch As Boolean
    Dim oEnum As KeyValuePair(Of String, xAPReport)
    Dim sChannel As String
    Dim sTemp As String
    Dim sDeviceCode As String
    Dim iLoop As Integer
    Dim iPos As Integer
	Dim iOnOff As Short
    Dim iProfileItem As Integer

    Try
        iProfileItem = 20
        sValidArray = Split("* * *", " ", -1)
        iProfileItem = 30
        iPos = InStr(sTarget, ":")
        iProfileItem = 40
        If iPos > 0 Then
            iProfileItem = 50
            sTemp = sTarget.Substring(iPos)
            iProfileItem = 60
            If sTemp <> "" Then
                iProfileItem = 70
                sMyArray = Split(sTemp, ".")
                iProfileItem = 80
                For iLoop = 0 To sMyArray.Length - 1
                    iProfileItem = 90
                    If sMyArray(iLoop) = ">" Then
                        iProfileItem = 100
                        Exit For
                    End If
                    iProfileItem = 120
                    sValidArray(iLoop) = sMyArray(iLoop).ToLower
                    iProfileItem = 130
                    iProfileItem = 140
                Next iLoop
                iProfileItem = 150
            End If
            iProfileItem = 160
        Else
            iProfileItem = 170
            Return
        End If
        iProfileItem = 210
        For Each oEnum In rtoXapReportingDictionary
            iProfileItem = 220
            With oEnum.Value
                iProfileItem = 230
                If .BSC Then
                    iProfileItem = 240
                    If sUID = "*" Or sUID = .UIDindex Then
                        iProfileItem = 250
                        sDeviceCode = oEnum.Key
                        iProfileItem = 260
                        sArray(0) = .name
                        iProfileItem = 270
                        sArray(1) = .SerialNumber
                        iProfileItem = 280
                        sArray(2) = .FunctionType
                        iProfileItem = 290
                        bMatch = True
                        iProfileItem = 300
                        For iLoop = 0 To 2
                            iProfileItem = 310
                            ' Filters are lowercased, while the stored name, serial and function
                            ' are already lowercase from PopulateXapReportingDictionary, so the
                            ' match is effectively case-insensitive.
                            If sValidArray(iLoop) <> "*" And sArray(iLoop) <> sValidArray(iLoop) Then 'not a match
                                iProfileItem = 320
                                bMatch = False
                                iProfileItem = 330
                                Exit For
                            End If
                            iProfileItem = 350
                        Next iLoop
                        iProfileItem = 360
                        If bMatch Then
                            iProfileItem = 370
                            If rtoControlDeviceDictionary.ContainsKey(sDeviceCode) Then 'x10 device
                                iProfileItem = 380
                                ' The first character decides the route. The sprinkler house codes
                                ' rtsRain8HouseCode and rtsHouseCode go straight to
                                ' SprinklerSetIO. Any other code becomes an HSEvent2 with code 17,
                                ' the address, the channel and OnOffToStatus of the state.
                                sChannel = sDeviceCode.Substring(0, 1)
                                iProfileItem = 390
                                'don't trigger something with itself
                                If (sChannel = rtsRain8HouseCode) Or (sChannel = rtsHouseCode) Then
                                    iProfileItem = 400
                                    SprinklerSetIO(sChannel, sDeviceCode.Substring(1), OnOffToStatus(sState))
                                    iProfileItem = 410
                                Else
                                    iProfileItem = 420
                                    If rtbDebugLog Then
                                        iProfileItem = 430
                                        hsWritelog("dalraTo Debug", "BSCCmd " & sDeviceCode & "=" & sState)
                                        iProfileItem = 440
                                    End If
                                    iProfileItem = 450
                                    RTData.oCommAndTimer.HSEvent2(New String() {CStr(17), sDeviceCode.Substring(1), sChannel, CStr(OnOffToStatus(sState))})
                                    iProfileItem = 460
                                End If
                                iProfileItem = 470
                            End If
                            iProfileItem = 480
                            If iOnOff <> -1 Then
                                iProfileItem = 490
                                Exit For
                            End If
                            iProfileItem = 510
                        End If
                        iProfileItem = 520
                    End If
                    iProfileItem = 530
                End If
                iProfileItem = 540
            End With
            iProfileItem = 550
        Next oEnum
    Catch ex As System.Exception
        iProfileItem = 580
        hsWritelogEx("dalraTo", "BSCCmd", ex.Message)
    End Try
End Sub
''' <summary>
''' Builds the UID sent with BSC messages. Without rtbXapV13 it is the first six characters of
''' gXapUID followed by sIndex. With rtbXapV13, sIndex is ignored and the first eight characters are
''' followed by a code derived from the device. Any exception returns "00000000".
''' </summary>
Public Function MakeUID(ByVal sDC As String, ByVal sIndex As String) As String
    Dim sString As String
    Dim iUnit As Short
    Dim udtDevice As Rain8Device
    Dim i As Integer
    Dim iProfileItem As Integer

    Try
        iProfileItem = 20
        If Not rtbXapV13 Then
            iProfileItem = 30
            Return gXapUID.Substring(0, 6) & sIndex
        End If
        iProfileItem = 50
        ' Devices under the sprinkler house code give "00" followed by ToHex of the device number,
        ' so a code ending in 12 gives "00" and ToHex(12).
        If sDC.Substring(0, 1) = CStr(rtsHouseCode) Then 'sprinklers X10 HouseCode
            iProfileItem = 60
            sString = "00" & ToHex(CShort(sDC.Substring(1)))
            iProfileItem = 70
        ElseIf GlobalData.Rain8DeviceDictionary.ContainsKey(sDC) Then
            iProfileItem = 80
            udtDevice = GlobalData.Rain8DeviceDictionary.Item(sDC)
            iProfileItem = 90
            ' A module with a numeric Unit has the unit offset by 32 for each position of its
            ' Version in rtsModuleType. For example, Unit 3 of the type at index 2 becomes 3 + 64
            ' = 67, and then ToHex of that unit and ToHex of Valve are joined. A Version not in
            ' the list keeps the plain unit.
            If IsNumeric(udtDevice.Unit) Then
                iUnit = CShort(udtDevice.Unit)
                For i = 0 To RTData.rtsModuleType.Length - 1
                    If udtDevice.Version = RTData.rtsModuleType(i) Then
                        iUnit = CShort(udtDevice.Unit) + CShort(i * 32)
                        Exit For
                    End If
                Next i
                iProfileItem = 100
                sString = ToHex(iUnit) & ToHex(CShort(udtDevice.Valve))
                iProfileItem = 110
            Else
                iProfileItem = 120
                ' Otherwise the character code of the first letter and the numeric remainder are
                ' each hex-encoded. A remainder that is not a number makes CShort throw, which
                ' returns the fallback UID.
                sString = ToHex(CShort(Asc(sDC.Substring(0, 1)))) & ToHex(CShort(sDC.Substring(1)))
                iProfileItem = 130
            End If
            iProfileItem = 140
            udtDevice = Nothing
            iProfileItem = 150
        Else
            iProfileItem = 160
            sString = ToHex(CShort(Asc(sDC.Substring(0, 1)))) & ToHex(CShort(sDC.Substring(1)))
            iProfileItem = 170
        End If
        iProfileItem = 180
        Return gXapUID.Substring(0, 8) & sString
    Catch ex As System.Exception
        Return "00000000"
    End Try
End Function
''' <summary>
''' Adds one xAPReport per row of oDataView, keyed by its DC column, for rows passing the filter
''' below. Each entry gets a UIDindex, a BSC flag, a section name and a lowercase, space-free name,
''' serial and function type for the BSC routines. A duplicate device code makes Add throw, which
''' logs that code and stops the remaining rows.
''' </summary>
Public Sub PopulateXapReportingDictionary(ByVal oDataView As DataView)
    Dim sDeviceCode As String = ""
    Dim oRPD As xAPReport
    Dim iPtr As Short
    Dim iStatusIndex As Short
    Dim oDataRow As DataRowView
    Dim sFunctionType As String
    Dim sSerialNumber As String
    Dim sChannel As String
    Dim iProfileItem As Integer

    Try
        iProfileItem = 20
        ' iPtr continues from the current dictionary size and advances for every row, kept or
        ' skipped. Without rtbXapV13 the UIDindex ToHex(iPtr) therefore follows row position: with
        ' 5 existing entries, the first row gets ToHex(6).
        iPtr = CShort(rtoXapReportingDictionary.Count)
        iProfileItem = 30
        For Each oDataRow In oDataView
            iProfileItem = 40
            iPtr += 1
            iProfileItem = 50
            oRPD = New xAPReport
            iProfileItem = 60
            sDeviceCode = oDataRow.Item("DC").ToString
            iProfileItem = 70
            If rtbXapV13 Then
                ' With rtbXapV13, the UIDindex is the last four characters of the device's full
                ' MakeUID result.
                sFunctionType = MakeUID(sDeviceCode, "")
                iProfileItem = 80
                oRPD.UIDindex = sFunctionType.Substring(sFunctionType.Length - 4)
                iProfileItem = 90
            Else
                iProfileItem = 100
                oRPD.UIDindex = ToHex(iPtr)
                iProfileItem = 110
            End If
            iProfileItem = 120
            sChannel = sDeviceCode.Substring(0, 1).ToUpper
            iProfileItem = 130
            ' And binds tighter than Or, so when not stand-alone every row is kept. In stand-alone
            ' mode only codes starting with a letter from A to T, other than Q, are kept.
            If Not rtbParentIsStandAlone Or sChannel <> "Q" And sChannel >= "A" And sChannel <= "T" Then  'allow HomeSeer and X10 devices
                iProfileItem = 140
                ' BSC reporting defaults to off. Only an ini value of exactly "1" under the key
                ' BSC_ plus the device code enables it.
                oRPD.BSC = (hs.GetIniSetting("XAP_STATUS", "BSC_" & sDeviceCode, "", "dalraTo.ini") = "1") 'enabled or not, default to no
                iProfileItem = 150
                ' Devices in Rain8DeviceDictionary are relays reported under output.state, while
                ' other devices start with input.state.
                If Rain8DeviceDictionary.ContainsKey(sDeviceCode) Then
                    iProfileItem = 160
                    oRPD.State = "output.state"
                    iProfileItem = 170
                    sFunctionType = "Relay"
                    iProfileItem = 180
                Else
                    iProfileItem = 190
                    oRPD.State = "input.state"
                    iProfileItem = 200
                    sFunctionType = "Unknown"
                    iProfileItem = 210
                    If sDeviceCode.Substring(0, 1) = rtsHouseCode Then 'an X10 device
                        iProfileItem = 220
                        ' House-code devices take their function type from rtsStatusType at the
                        ' device number minus one, so a code ending in 3 uses index 2.
                        ' Out-of-range numbers stay "Unknown", a "Relay" type switches the section
                        ' to output.state, and codes under any other house code become "Moisture".
                        iStatusIndex = CShort(Val(sDeviceCode.Substring(1)) - 1)
                        iProfileItem = 230
                        If iStatusIndex >= 0 And iStatusIndex <= rtsStatusType.Length - 1 Then
                            iProfileItem = 240
                            sFunctionType = rtsStatusType(iStatusIndex)
                            iProfileItem = 250
                            If sFunctionType = "Relay" Then
                                iProfileItem = 260
                                oRPD.State = "output.state"
                                iProfileItem = 270
                            End If
                            iProfileItem = 280
                        End If
                    Else
                        sFunctionType = "Moisture"
                        iProfileItem = 290
                    End If
                    iProfileItem = 300
                End If
                iProfileItem = 310
                oRPD.name = Replace(oDataRow.Item("Name").ToString, " ", "").ToLower
                ' The serial is "sprinklers" plus the last six characters of the underscore-padded
                ' encoded code, built like SendXAPEvent's serial but in lowercase.
                sSerialNumber = "______" & EncodeDevice(sDeviceCode.ToUpper).ToLower
                iProfileItem = 320
                oRPD.SerialNumber = "sprinklers" & sSerialNumber.Substring(sSerialNumber.Length - 6)
                iProfileItem = 330
                oRPD.FunctionType = Replace(sFunctionType, " ", "").ToLower
                iProfileItem = 340
                rtoXapReportingDictionary.Add(sDeviceCode, oRPD)
                iProfileItem = 350
            End If
            iProfileItem = 360
            oRPD = Nothing
            iProfileItem = 370
            iProfileItem = 380
        Next oDataRow
    Catch ex As System.Exception
        iProfileItem = 400
        hsWritelogEx("dalraTo", "PopulateXapReportingDictionary " & sDeviceCode, ex.Message)
    End Try
End Sub
''' <summary>
''' Carries out an on (2) or off (3) command for a sprinkler device, and only while
''' rtbHSLicenseVerified is set. Codes under rtsRain8HouseCode drive a single zone or an area zone's
''' manual control. Codes under rtsHouseCode address fixed control numbers for areas, the tomorrow
''' and now run controls, and rtsDontVirtualDevice.
''' </summary>
Public Sub SprinklerSetIO(ByVal housecode As String, ByVal DeviceCode As String, ByVal Command_Renamed As Short)
    Dim sDC As String
    Dim iTemp As Integer
    Dim iZone As Short
    Dim iOffset As Short
    Dim iProfileItem As Integer

    Try
        iProfileItem = 20
        Dim bFound As Boolean = False
        iProfileItem = 30
        If rtbHSLicenseVerified Then
            iProfileItem = 40
            If housecode = rtsRain8HouseCode Then
                iProfileItem = 50
                If rtbDebugLog Then
                    iProfileItem = 60
                    hsWritelog("dalraTo Debug", "SetIO for Rain8Net/UPB Device=" & DeviceCode & ", Command=" & Command_Renamed)
                    iProfileItem = 70
                End If
                iProfileItem = 80
                ' The lookup key is the uppercased house code joined to the device code, and a
                ' device not in the dictionary ends the call without action.
                sDC = housecode.ToUpper & DeviceCode
                iProfileItem = 90
                If Not GlobalData.Rain8DeviceDictionary.ContainsKey(sDC) Then
                    iProfileItem = 100
                    Exit Sub
                End If
                With GlobalData.Rain8DeviceDictionary.Item(sDC)
                    iProfileItem = 120
                    ' A device not assigned to an area (InArea -1) is switched directly, and any
                    ' command other than 2 or 3 does nothing. On uses the zone's manual duration
                    ' when Version equals rtsModuleType(6), otherwise 0. DeviceCode is read with
                    ' Val, so "12" addresses zone 12.
                    If .InArea = -1 Then 'not assigned to an area, single device control
                        iProfileItem = 130
                        If Command_Renamed = 2 Then
                            If .Version = RTData.rtsModuleType(6) Then
                                ' Only the first zone whose device code equals sDC supplies the
                                ' duration. If none matches, nothing is switched or displayed.
                                For iTemp = 0 To RTData.rtsZoneDeviceCode.Length - 1
                                    If RTData.rtsZoneDeviceCode(iTemp) = sDC Then
                                        SetRain8Zone(CShort(Val(DeviceCode)), True, False, RTData.rtiZoneManualDuration(iTemp), 7)
                                        FormatSprinkler(sDC, "ON", False) 'show it on the screen
                                        Exit For
                                    End If
                                Next iTemp
                            Else
                                iProfileItem = 140
                                SetRain8Zone(CShort(Val(DeviceCode)), True, False, 0, 8)
                                FormatSprinkler(sDC, "ON", False) 'show it on the screen
                            End If
                            iProfileItem = 150
                        ElseIf Command_Renamed = 3 Then
                            iProfileItem = 160
                            SetRain8Zone(CShort(Val(DeviceCode)), False, False, 0, 9)
                            FormatSprinkler(sDC, "OFF", False) 'show it on the screen
                            iProfileItem = 170
                        End If
                        iProfileItem = 180
                    Else 'area manual control or off
                        iProfileItem = 190
                        ' For area devices, only the first zone whose uppercased device code
                        ' matches is changed. Manual enable follows the command, an on also clears
                        ' the failed flag, and the real-time class re-checks manual control and
                        ' then waits for water evaluation.
                        For iZone = 0 To RTData.rtiZoneUbound
                            iProfileItem = 200
                            If RTData.rtsZoneDeviceCode(iZone).ToUpper = sDC Then 'turn on / off zones that match device code
                                iProfileItem = 210
                                RTData.rtbZoneManualEnable(iZone) = (Command_Renamed = 2)
                                iProfileItem = 220
                                If Command_Renamed = 2 Then
                                    iProfileItem = 230
                                    RTData.rtbZoneManualFailed(iZone) = False
                                    iProfileItem = 240
                                End If
                                iProfileItem = 250
                                RTData.oRealTimeClass.CheckManualControl(iZone)
                                iProfileItem = 260
                                RTData.oRealTimeClass.WaitForEvaluateWaterNow()
                                iProfileItem = 270
                                Exit For 'stop checking
                            End If
                            iProfileItem = 290
                        Next iZone
                        iProfileItem = 300
                    End If
                End With
                iProfileItem = 310
            ElseIf housecode = rtsHouseCode Then
                iProfileItem = 320
                Select Case DeviceCode
                    ' Device numbers 45 to 52 map to area offsets 0 to 7, e.g. 47 gives 2. On runs
                    ' the area and off stops it.
                    Case 45, 46, 47, 48, 49, 50, 51, 52
                        iProfileItem = 330
                        iOffset = CShort(DeviceCode) - 45
                        iProfileItem = 340
                        If Command_Renamed = 2 Then
                            iProfileItem = 350
                            RTData.oRealTimeClass.RunAreaNow(iOffset)
                            iProfileItem = 360
                        ElseIf Command_Renamed = 3 Then
                            iProfileItem = 370
                            RTData.oRealTimeClass.StopAreaNow(iOffset)
                            iProfileItem = 380
                        End If
                        iProfileItem = 390
                    ' For 92, on calls StopTomorrow and off calls StartTomorrow. Number 93 follows
                    ' the same pattern, with on calling StopNow and off calling StartNow(False).
                    Case 92
                        iProfileItem = 400
                        If Command_Renamed = 2 Then
                            iProfileItem = 410
                            RTData.oRealTimeClass.StopTomorrow()
                            iProfileItem = 420
                        ElseIf Command_Renamed = 3 Then
                            iProfileItem = 430
                            RTData.oRealTimeClass.StartTomorrow()
                            iProfileItem = 440
                        End If
                        iProfileItem = 450
                    Case 93
                        iProfileItem = 460
                        If Command_Renamed = 2 Then
                            iProfileItem = 470
                            RTData.oRealTimeClass.StopNow()
                            iProfileItem = 480
                        ElseIf Command_Renamed = 3 Then
                            iProfileItem = 490
                            RTData.oRealTimeClass.StartNow(False)
                            iProfileItem = 500
                        End If
                        iProfileItem = 510
                    ' Number 9 passes the raw command value, not only 2 or 3, to
                    ' rtsDontVirtualDevice if that device still exists, and then refreshes its
                    ' display.
                    Case 9
                        iProfileItem = 520
                        If hs.DeviceExists(rtsDontVirtualDevice) > -1 Then 'make sure it still exists
                            iProfileItem = 530
                            hs.SetDeviceStatus(rtsDontVirtualDevice, Command_Renamed)
                            iProfileItem = 540
                            FormatDontVirtualDevice()
                            iProfileItem = 550
                        End If
                        iProfileItem = 560
                    Case Else
                        iProfileItem = 570
                End Select
                iProfileItem = 580
            End If
            iProfileItem = 590
        End If
    Catch ex As System.Exception
        iProfileItem = 610
        hsWritelogEx("dalraTo", "SprinklerSetIO", ex.Message)
    End Try
End Sub
End Module
