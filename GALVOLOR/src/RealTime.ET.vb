Imports System.IO

Partial Friend Class RealTime

    '****************************************************************************
    ' This function is called hourly. It will calculate the evaporation over the last 
    ' hour given average temp,humidity, etc. It returns the ET in Inches
    '****************************************************************************
    Public Function ComputeLastHourEvaporation() As Single
        Dim Temperature As Single
        Dim Retval As Single
        Try
20:         If rtiVersion = 0 Then
30:             ComputeLastHourEvaporation = 0 : Exit Function
            End If
60:         Retval = 0

70:         Dim WeatherValues() As Single = GetPeriodAverages(1)
            ' If no averages are returned, the function returns 0 and leaves rtiTemperature and
            ' both display fields unchanged.
            If WeatherValues IsNot Nothing Then
80:             Temperature = WeatherValues(0)
90:             rtiTemperature = Math.Round(Temperature)
100:            Dim RH As Single = WeatherValues(1)
110:            Dim Wind As Single = WeatherValues(2)
120:            If Wind < 1 Then
130:                Wind = 1.0
140:
                ElseIf Wind > 50 Then
150:                Wind = 50.0 'spec is 0 to 50
160:
                End If
170:            If RH > 100 Then
180:                RH = 100
190:
                ElseIf RH < 0 Then   ' New 8/16/2008 for Davis Weatherlink which can have negative humidity when it loses weather station comm
200:                RH = 0
210:
                End If
                ' Wind and RH are already limited to 1..50 and 0..100 here. This light value is
                ' shown rounded to 2 places and is passed to ComputeET as Light.
                Dim LightFactor As Single
220:            LightFactor = SolarIndex("Avg", 1)
230:            FormatHTML(80, CStr(Math.Round(CDbl(CStr(LightFactor)), 2)), False)

240:            Dim SourceSuffix As String
                Select Case rtoETSensor.Source
                    Case 3
250:                    SourceSuffix = "xAP"
260:
                    Case 4
270:                    SourceSuffix = "HS"
280:
                    Case 5
290:                    SourceSuffix = "WH"
300:
                    Case 6
310:                    SourceSuffix = "csv"
320:
                    ' Sources 7 and 8 both show "calc". These are also the two sources that
                    ' compute ET locally even when SourceDC is set.
                    Case 7
330:                    SourceSuffix = "calc"
321:
                    Case 8
331:                    SourceSuffix = "calc"
340:
                    Case Else
350:                    SourceSuffix = "?"
360:
                End Select
                Dim CurrentTime As DateTime = Now
                ' Only the time of day is kept, so the sunrise and sunset comparisons below ignore
                ' the date. For example, 05:59:00 before a 06:12:00 sunrise counts as night and
                ' gives 0 ET.
                Dim TimeOfDayNow As DateTime = CurrentTime.ToString("HH:mm:ss")
370:            If rtoETSensor.SourceDC <> "" And rtoETSensor.Source <> 7 And rtoETSensor.Source <> 8 Then
                    'Assume we can get it from the devices.csv file or by http command to another machine
380:                Dim LastHourET As Single = GetLastHourET()
390:                Retval = LastHourET 'inches evaporation
400:
                Else
                    If rtbDebugLog Then
                        hsWritelog("dalraTo Debug", "ComputeLastHourEvaporation1 " & TimeOfDay & ",SourceDC=" & rtoETSensor.SourceDC & ",Source=" & rtoETSensor.Source & ",Time=" & TimeOfDayNow & ",Sunrise=" & hs.Sunrise & ",Sunset=" & hs.Sunset & ",beforeSunrise=" & (TimeOfDayNow < hs.Sunrise) & ",afterSunset=" & (TimeOfDay > hs.Sunset) & ",HistoryMode=" & rtiUseETHistoryMode & ", nSolarIndex=" & LightFactor)
                    End If
                    ' Outside sunrise to sunset the locally calculated ET is 0. This path is taken
                    ' when SourceDC is empty or Source is 7 or 8. Values read through
                    ' GetLastHourET are not affected by this check.
                    If TimeOfDayNow < CDate(hs.Sunrise).ToString("HH:mm:ss") Or TimeOfDayNow > CDate(hs.Sunset).ToString("HH:mm:ss") Then
420:                    Retval = 0
430:
                    Else
                        ' When ValidWeatherSensors is False, AverageETNow replaces the calculation
                        ' and the label becomes "Hist".
                        If Not ValidWeatherSensors() Then
440:                        Retval = AverageETNow()
450:                        SourceSuffix = "Hist"
460:
                        Else
                            If rtoETSensor.Source = 8 Then
                                ' Val returns 0 for text that does not start with a number, so a
                                ' non-numeric radiation reading is treated as zero radiation.
                                Retval = ComputeET0(Val(rtoRadiationSensor.Current), Temperature, RH, Wind)
                            Else
470:                            Retval = ComputeET(LightFactor, Temperature, RH, Wind)
480:
                            End If
                            If rtiUseETHistoryMode = rtiET_LIMITED AndAlso rtsETSuffix.Contains("(limited)") Then SourceSuffix = "limited"
                        End If
                    End If
490:
                End If
500:            rtsETSuffix = " <small><font color='gray'>(" & SourceSuffix & ")</font></small>"
510:            FormatHTML(83, CStr(Math.Round(CDbl(Retval * 100), 2)) & rtsETSuffix, CBool(Retval <> 0))

520:            If rtbDebugLog Then
530:                hsWritelog("dalraTo Debug", "ComputeLastHourEvaporation " & Retval & ",SourceDC=" & rtoETSensor.SourceDC & ",Source=" & rtoETSensor.Source & ",Sunrise=" & hs.Sunrise & ",Sunset=" & hs.Sunset & ",beforeSunrise=" & (TimeOfDayNow < hs.Sunrise) & ",afterSunset=" & (TimeOfDayNow > hs.Sunset) & ",HistoryMode=" & rtiUseETHistoryMode & ", nSolarIndex=" & LightFactor)
540:
                End If
            End If
550:        ComputeLastHourEvaporation = Retval
        Catch ex As Exception
570:        hsWritelogEx("dalraTo", "ComputeLastHourEvaporation", ex.Message)
            ' Any exception is logged and the hour reports 0 ET.
            ComputeLastHourEvaporation = 0
        End Try
    End Function

    '****************************************************************************
    ' This function will return true if Weather Sensors are on or they are not enabled
    '****************************************************************************
    Private Function ValidWeatherSensors() As Boolean
        ' The default is False, so an exception also returns False and the caller falls back to
        ' history ET.
        ValidWeatherSensors = False
        ' Temperature source 0 requires device 88 to be on, and source 1 requires device 87 to be
        ' on. When UV source is 1 or 10, device 87 must also not be off.
        Try
30:         If rtoTemperatureSensor.Source = 0 Then


40:             If hs.isOn(rtsHouseCode & 88) Then ' 88=Temperature
50:                 ValidWeatherSensors = True
60:

                End If
70:
            ElseIf rtoTemperatureSensor.Source = 1 Then
80:             If hs.isOn(rtsHouseCode & 87) Then ' 87=RelativeHumidity
90:                 ValidWeatherSensors = True
100:

                End If
110:
            Else
120:            'XAP Connection
                ' Other sources have no on/off device to test, so they always count as valid here.
                ValidWeatherSensors = True
130:
            End If
140:        If ValidWeatherSensors Then 'Only check if rest of sensors are off if Temp and Humidity are active
150:            If rtoUVSensor.Source = 10 Or rtoUVSensor.Source = 1 Then ' If using Weather Underground for UV - set to check for On/Off
                    'Not needed, leave out for NOAA and AccuWeather since they don't provide UV data
160:                If hs.isOff(rtsHouseCode & 87) Then
170:                    ValidWeatherSensors = False
180:

                    End If
190:
                End If
200:
            End If
210:
        Catch ex As Exception
230:        hsWritelogEx("dalraTo", "ValidWeatherSensors", ex.Message)
        End Try
    End Function

    '****************************************************************************
    ' This function returns the Evaporation Coefficient (in Inches) for the 
    ' given values for Temprature (F), Relative Humidity (%), Light and Wind (MPH)
    '****************************************************************************
    Public Function ComputeET(ByVal Light As Single, ByVal Temp As Single, ByVal RH As Single, ByVal Wind As Single) As Single
        Dim nElev As Single
        ' For example, 68 F becomes 20 C, TempCheck is 257.3 and es = 0.6108 * 2.718^1.3424, about
        ' 2.34 kPa. The slope is 4099 * 2.34 / 257.3^2, about 0.145 kPa/C.
        Dim nEs As Single 'kPa saturated vapor pressure
        Dim nEa As Single '  kPa actual vapor pressure
        Dim nDel As Single ' kPa/C slop of the saturation vapor pressure
        Dim nRn As Single ' W/(M^2 * d) Net Radiation
        ' At 20 C this is 0.000646 * 1.0189 * 101.1, about 0.0666 kPa/C.
        Dim nGam As Single 'Psychrometric Constant
        ' 10 mph becomes 4.47 m/s. When rtbMetricWind is set, the input is taken as m/s already.
        Dim nWind As Single 'Wind Speed in M/s
        ' With both terms positive this stays between 0 and 1. At 20 C it is 0.145 / (0.145 +
        ' 0.0666), about 0.685. It is set to 0 when the denominator is near zero.
        Dim nw As Single ' Proportion of Radiation on Water Body
        ' The day or night formula is chosen by Light > 0, not by clock time.
        Dim nFu2 As Single
        Dim nR As Single 'Rh extraterrestial radiation
        Dim nTC As Single 'Normalized value of Temp in Celsius
        ' RH 100 gives a deficit of 0, leaving only the radiation term.
        Dim nVPD As Single 'Vapor Pressure Deficient (Es-Ea)
        Dim Tolerance As Single

        ' With history mode 1, rtnETHistory is returned as it is. With mode 2, the result is
        ' clamped to history plus or minus history * rtnETLimit. For example, history 0.02 and
        ' limit 0.5 give a range of 0.01 to 0.03, and the lower bound never drops below 0.
        Try
20:         If rtiVersion = 0 Then ComputeET = 0 : Exit Function

50:         If rtiUseETHistoryMode = rtiET_HISTORY Then
60:             ComputeET = rtnETHistory
                ' This exit also skips the debug log and leaves rtsETSuffix unchanged.
                Exit Function
            End If

            'Convert to Meters/second for computation
100:        If rtbMetricWind Then 'Metric wind is already in Meters/second
110:            nWind = Wind
120:
            Else
130:            nWind = CSng(Wind * 0.447) ' 0.447 Meter/second = 1 MPH
140:
            End If
150:        nElev = 101.1 'Kpa Elevation of 1020 ft based on SPA station elevation of Ft Pierce of 1000 ft (Incorrectly used SPA elev 0f 11 ft to compute it)
160:        If rtbMetricTemp Then
                'Metric already in Celsius
170:            nTC = CSng(Temp)
180:            nR = CSng(Light * 1.8)
190:
            Else
200:            nTC = CSng((Temp - 32.0) / 1.8)
210:            nR = Light    'in becquerel so no conversion as rad is in langleys
220:
            End If
230:        Dim TempCheck As Single = nTC + 237.3
240:        If Math.Abs(TempCheck) < 0.0000001F Then
250:            nEs = 0
260:            nDel = 0                                  ' Slope of the saturation vapor pressure at 100%RH Pa/C (kPa)
270:
            Else
280:            nEs = (0.6108 * 2.718 ^ ((17.27 * nTC) / (TempCheck)))        ' Saturation vapor @100% RH Pa/C (kPa)
290:            nDel = 4099 * nEs / TempCheck / TempCheck        ' Slope of the saturation vapor pressure at 100%RH Pa/C (kPa)
300:
            End If
310:        nEa = nEs * RH * 0.01                        ' Relative Humidity adjusted vapor @100% RH Pa/C (kPa)
320:        nVPD = nEs - nEa                            ' Vapor pressure (kPa) deficit
330:        nGam = 0.000646 * (1 + 0.000946 * nTC) * nElev ' Psychrometric Constant (KPa/C) Elevation based.
340:        If Math.Abs(nDel + nGam) < 0.0000001F Then
350:            nw = 0
360:
            Else
370:            nw = nDel / (nDel + nGam)                 ' Proportion of radiation on a water body
380:
            End If

390:        If Light > 0 Then
400:            nFu2 = 0.03 + 0.0576 * nWind           'Wind function for daytime
410:
            Else
420:            nFu2 = 0.125 + 0.0439 * nWind           'Wind function for nighttime
430:
            End If

440:        nR = Light * 100 * rtnSolarIntensity / (694.5 * (1 - 0.000946 * nTC)) ' Langly to w/m^2/d Light factor in w/m^2/d (784.5 is max abs in miami )

450:        nRn = nw * nR / 55 + (1 - nw) * nVPD * nFu2 / 15 '  Net radiation in W/m^2/d Denom. conversion to in/D

            'ETsz M/D mm/D conversion. Denom. conversion from KJ to inches/d
460:        If rtbMetricTemp = False Then
470:            nRn = nRn / 2.54                     ' Result of W/m^2/d conversions to in/day to mm/day
480:
            Else
490:
500:
            End If

510:        rtsETSuffix = " <small><font color='gray'>(calc)</font></small>"
520:        If rtiUseETHistoryMode = rtiET_LIMITED Then
                ' Local history dependent mode, compute a tolerance
530:            Tolerance = rtnETHistory * rtnETLimit
540:            If nRn < (rtnETHistory - Tolerance) Then
550:                rtsETSuffix = " <small><font color='gray'>(limited)</font></small>"
560:                nRn = rtnETHistory - Tolerance
570:                If nRn < 0 Then
580:                    nRn = 0.0
590:
                    End If
600:
                ElseIf nRn > (rtnETHistory + Tolerance) Then
610:                nRn = rtnETHistory + Tolerance
620:                rtsETSuffix = " <small><font color='gray'>(limited)</font></small>"
630:
                End If
640:
            End If

660:        If rtbDebugLog Then
670:            hsWritelog("dalraTo Debug", "ET=" & CStr(nRn) & " for T=" & CStr(Temp) & ",Light=" & CStr(Light) & ", RH=" & CStr(RH) & ", Wind=" & CStr(Wind) & ", es=" & CStr(nEs) & ",, ea=" & CStr(nEa) & ", vpd=" & CStr(nVPD) & ", del=" & CStr(nDel) & ", rn=" & CStr(Light) & ", gam=" & CStr(nGam) & ", w=" & CStr(nw) & ", fu2=" & CStr(nFu2) & ", nr=" & CStr(nR) & ",Tolerance=" & CStr(Tolerance) & ", Metric=" & CStr(rtbMetricTemp) & ", History=" & CStr(rtnETHistory) & ", Mode=" & CStr(rtiUseETHistoryMode))
680:
            End If
            ComputeET = nRn
        Catch ex As Exception
700:        hsWritelogEx("dalraTo", "ComputeET", ex.Message)
            ComputeET = 0
        End Try
    End Function

    Private Function Daytime() As Boolean
        Try

            ' Only whole hours are compared, with both ends inclusive. For example, a 06:45
            ' sunrise counts from 06:00, and a 19:10 sunset counts through 19:59.
            Daytime = (Now.Hour >= CDate(hs.Sunrise()).Hour And Now.Hour <= CDate(hs.Sunset()).Hour)
        Catch
            ' If sunrise or sunset cannot be read as a date, the result is treated as daytime.
            Daytime = True
        End Try
    End Function

    '****************************************************************************
    ' This function returns the Evaporation Coefficient (in Inches) for the 
    ' given values for Temprature (F), Relative Humidity (%), Radiation and Wind (MPH)
    ' From: http://www.plantmanagementnetwork.org/pub/mg/symposium/reference/Jensen.pdf
    ' and http://www.weather.gov/oh/hic/calc/GPET/GPET.htm
    '****************************************************************************
    Public Function ComputeET0(ByVal Radiation As Single, ByVal Temp As Single, ByVal RH As Single, ByVal Wind As Single) As Single
        'Radiation is W/m^2 (NOTE: not MJ/day which is 24 hours unless converted with *1.44)
        Dim nElev As Single
        Dim nET As Single
        Dim nEs As Single 'kPa saturated vapor pressure
        Dim nEa As Single '  kPa actual vapor pressure
        Dim nDel As Single ' kPa/C slop of the saturation vapor pressure
        Dim nG As Single ' Net Ground Heat Flux
        Dim nGam As Single 'Psychrometric Constant
        ' nu2 below scales this by 0.92.
        Dim nWind As Single 'Wind Speed in M/s at 2 meters
        Dim nw As Single ' Proportion of Radiation on Water Body
        Dim nu2 As Single
        Dim nTC As Single 'Normalized value of Temp in Celsius
        Dim nVPD As Single 'Vapor Pressure Deficient (Es-Ea)
        Dim Tolerance As Single

        Try
20:         If rtiVersion = 0 Then ComputeET0 = 0 : Exit Function

50:         If rtiUseETHistoryMode = rtiET_HISTORY Then
60:             ComputeET0 = rtnETHistory
                Exit Function
            End If

            'Convert to Meters/second for computation
100:        If rtbMetricWind Then 'Metric wind is already in Meters/second
110:            nWind = Wind
120:
            Else
130:            nWind = CSng(Wind * 0.447) ' 0.447 Meter/second = 1 MPH
140:
            End If
150:        nElev = 101.1 ' kPa(at GPET viewpoint) 'Kpa Elevation of 1020 ft based on SPA station elevation of Ft Pierce of 1000 ft (Incorrectly used SPA elev 0f 11 ft to compute it)
160:        If rtbMetricTemp Then
                'Metric already in Celsius
170:            nTC = CSng(Temp)
180:
190:
            Else
200:            nTC = CSng((Temp - 32.0) / 1.8)
210:
220:
            End If
            ' Radiation is in W/m^2. For example, 500 W/m^2 gives 0.0036 * 341.5, about 1.23
            ' MJ/m^2. Readings below about 50.7 W/m^2 make this negative.
            Dim nR As Single = 0.0036 * (0.76 * Radiation - 38.5) 'Output in MJ/m^2/d
            ' Ground heat flux is 10% of net radiation by day and 50% at night.
            If Daytime() Then 'Daytime
                nG = 0.1 * nR
            Else 'Night, when average of rad over 2 hours (120 minutes) of night is less than 5 W/m^2
                nG = 0.5 * nR
            End If
230:        Dim TempCheck As Single = nTC + 237.3
240:        If Math.Abs(TempCheck) < 0.0000001F Then
250:            nEs = 0
260:            nDel = 0                                  ' Slope of the saturation vapor pressure at 100%RH Pa/C (kPa)
270:
            Else
280:            nEs = (0.6108 * 2.718 ^ ((17.269 * nTC) / (TempCheck)))        ' Saturation vapor @100% RH Pa/C (kPa)
                ' 17.269 / (T+237.3) * (1 - T/(T+237.3)) equals 17.269 * 237.3 / (T+237.3)^2,
                ' which is about 4098 * es / (T+237.3)^2. This is the same slope form ComputeET
                ' uses.
                nDel = (17.269 / TempCheck) * (1.0 - nTC / TempCheck) * nEs    ' Slope of the saturation vapor pressure at 100%RH Pa/C (kPa)
290:
300:
            End If
310:        nEa = nEs * RH * 0.01                        ' Relative Humidity adjusted vapor @100% RH Pa/C (kPa)
320:        nVPD = nEs - nEa                            ' Vapor pressure (kPa) deficit
330:        nGam = 0.000646 * nElev    ' Psychrometric Constant (KPa/C) Elevation based
340:
350:
360:
370:
380:

390:
400:        nu2 = nWind * 0.92

410:
420:
430:        nET = (0.408 * nDel * (nR - nG) + nGam * 37.0 / (nTC + 273.0) * nu2 * nVPD) / (nDel + nGam * (1.0 + 0.34 * nu2))
440:
            'ETsz M/D mm/D conversion. Denom. conversion from KJ to inches/d
450:
460:        If rtbMetricTemp = False Then 'Imperial
470:            nET = nET * 0.0393700787 'Convert mm to inches
480:
            Else
490:            nET = nET * 0.1 'Convert mm to cm
500:
            End If

510:        rtsETSuffix = " <small><font color='gray'>(calc)</font></small>"
520:        If rtiUseETHistoryMode = rtiET_LIMITED Then
                ' Local history dependent mode, compute a tolerance
530:            Tolerance = rtnETHistory * rtnETLimit
540:            If nET < (rtnETHistory - Tolerance) Then
550:                rtsETSuffix = " <small><font color='gray'>(limited)</font></small>"
560:                nET = rtnETHistory - Tolerance
570:                If nET < 0 Then
580:                    nET = 0.0
590:
                    End If
600:
                ElseIf nET > (rtnETHistory + Tolerance) Then
610:                nET = rtnETHistory + Tolerance
620:                rtsETSuffix = " <small><font color='gray'>(limited)</font></small>"
630:
                End If
640:
            End If

660:        If rtbDebugLog Then
670:            hsWritelog("dalraTo Debug", "ET0=" & CStr(nET) & " for T=" & CStr(Temp) & ",Rad=" & CStr(Radiation) & ", RH=" & CStr(RH) & ", Wind=" & CStr(Wind) & ", es=" & CStr(nEs) & ",, ea=" & CStr(nEa) & ", vpd=" & CStr(nVPD) & ", del=" & CStr(nDel) & ", rn=" & CStr(nR) & ", gam=" & CStr(nGam) & ", w=" & CStr(nw) & ", fu2=" & CStr(nu2) & ", nG=" & CStr(nG) & ",Tolerance=" & CStr(Tolerance) & ", Metric=" & CStr(rtbMetricTemp) & ", History=" & CStr(rtnETHistory) & ", Mode=" & CStr(rtiUseETHistoryMode))
680:
            End If
            ' In imperial units this is inches, and with rtbMetricTemp it is centimetres. Mode 2
            ' clamping has already been applied.
            ComputeET0 = nET
        Catch ex As Exception
700:        hsWritelogEx("dalraTo", "ComputeET0", ex.Message)
            ComputeET0 = 0
        End Try
    End Function

    ' This function is called every N interval (currently 15 min) and stores the master moisture 
    ' level based on the ET and Rain values provided.
    ' Returns nothing
    Private Sub ComputeMoistureLevel()
        Dim i As Short
        Dim RainFall As Single
        ' A positive value means evaporation exceeded rain, and the level falls by this amount.
        ' For example, ET 0.02, drain 0.5, rain 0.1 and rain factor 1 give 0.04 - 0.1 = -0.06, so
        ' the level rises by 0.06.
        Dim Delta As Single
        ' After the update, a level above 100% saturation is capped at 100% when drying and
        ' oversaturation accounting is off. Otherwise it is capped at rtnSaturationInches. A level
        ' below -100% saturation is raised to -100%.
        Dim Current As Short
        ' The loop is inside the Try, so an exception ends the pass and later zones keep their old
        ' levels. The log message uses i to name the failing zone.
        Try
20:         RainFall = RainLastHour()
30:         For i = 0 To rtiZoneUbound
                ' Area numbers outside 0..7 are forced to area 0 before they index the area
                ' arrays.
                Current = rtiZoneArea(i)
                If Current < 0 Or Current > 7 Then Current = 0
                ' Zones in an area with an active round robin keep their level unchanged for this
                ' pass.
                If RoundRobinActive(Current, CBool(rtiAreaRoundRobinDelay(Current) > 0 Or rtiAreaInterZoneDelay(Current) > 0)) Then
                    ' If we are actively doing RoundRobin, then skip this
4780:               If rtbDebugLog Then
4790:                   hsWritelog("dalraTo Debug", "ComputeMoistureLevel(" & CStr(i) & ") Skipped because Round Robin Active, OldMoisture=" & CStr(rtnZoneCalculatedMoistureLevel(i)))
4800:
                    End If
                Else
40:                 If rtnZoneDrainFactor(i) <> 0 Then
50:                     Delta = (rtnET / rtnZoneDrainFactor(i)) - (RainFall * rtnZoneRainFactor(i))
4781:                   If rtbDebugLog Then
4791:                       hsWritelog("dalraTo Debug", "ComputeMoistureLevel(" & CStr(i) & ") ET=" & CStr(rtnET) & ", Rain=" & CStr(RainFall) & ", Delta=" & CStr(Delta) & ", OldMoisture=" & CStr(rtnZoneCalculatedMoistureLevel(i)))
4801:
                        End If
60:
70:                     'compute static numbers
80:                     If rtbMetricRain Then Delta = (Delta / 25.4) ' Convert from mm to inches
90:                     rtnZoneCalculatedMoistureLevel(i) = rtnZoneCalculatedMoistureLevel(i) - Delta
100:
110:
                    Else
120:                    ' If drain is 0, all water runs off instantly so there is
                        ' no moisture in the soil
                        rtnZoneCalculatedMoistureLevel(i) = rtnSaturationInches100Percent
130:
                    End If
140:                If rtnZoneCalculatedMoistureLevel(i) > rtnSaturationInches100Percent Then
150:                    If Delta > 0 And rtbAreaOversaturationAccounting(Current) = False Then
160:                        rtnZoneCalculatedMoistureLevel(i) = rtnSaturationInches100Percent
170:
                        ElseIf rtnZoneCalculatedMoistureLevel(i) > rtnSaturationInches Then
180:                        rtnZoneCalculatedMoistureLevel(i) = rtnSaturationInches
190:
                        End If
200:
                    ElseIf rtnZoneCalculatedMoistureLevel(i) < (-rtnSaturationInches100Percent) Then
210:                    rtnZoneCalculatedMoistureLevel(i) = (-rtnSaturationInches100Percent)
220:

                    End If
                End If
230:
            Next i
        Catch ex As Exception
250:        hsWritelogEx("dalraTo", "ComputeMoistureLevel: Calc(" & CStr(i) & ")=" & CStr(rtnZoneCalculatedMoistureLevel(i)) & ", ET=" & CStr(rtnET) & ", Evap=" & CStr(rtnZoneRainFactor(i)) & ", Drain=" & CStr(rtnZoneDrainFactor(i)), ex.Message)
        End Try
    End Sub
End Class
