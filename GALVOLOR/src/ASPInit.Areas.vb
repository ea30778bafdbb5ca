' Loads irrigation area settings from the "AREA" section of dalraTo.ini into the module's shared
' per-area arrays and dictionaries, and writes the start-time slots back in text form. AreaIni
' reads every setting first, then hands off to oRealTimeClass.ComputeStartTimes, SetHideProperty
' and SaveStart, so those calls always see the freshly loaded values. InternationalDecimal is the
' common parser for decimal text. SaveStartTimes goes the other way, turning minute counts into
' H:MM text that may be relative to sunrise or sunset. Both routines catch any exception and only
' log it, so a failure partway through leaves the arrays filled up to that point.
Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports System.Runtime.InteropServices.Marshal

Partial Module ASPInit

    ''' <summary>
    ''' Reloads every area setting. Running it again is allowed, because the pump and fertilizer
    ''' maps and the meter summaries are reset before they are rebuilt.
    ''' </summary>
    Private Sub AreaIni()

        Try

            Dim tmp As String
            Dim iAreaID As Short
            Dim iVal As Short
            Dim i As Short
            Dim iDev As Integer
            Dim dStartTimes(7) As Short
            Dim iString As Short
            Dim sName As String, sCode As String
            Dim DevicePumpDC As String, DeviceFertDC As String
            Dim sTmpArea As String = ""

            'get start time and duration time
            For iAreaID = 0 To rtiAreaUbound
                For iVal = 0 To 23
                    ' The key suffix is the 1-based slot number followed by the area index, so
                    ' slot 0 of area 3 reads "startTime13".
                    tmp = CStr(iVal + 1) & CStr(iAreaID)
                    rtspAreaStartTime(iAreaID, iVal) = hs.GetIniSetting("AREA", "startTime" & tmp, "", "dalraTo.ini")
                    rtspAreaDurationTime(iAreaID, iVal) = hs.GetIniSetting("AREA", "DurationTime" & tmp, "1.0", "dalraTo.ini")
                    rtspAreaTimeBias(iAreaID, iVal) = hs.GetIniSetting("AREA", "AreaTimeBias" & tmp, "0", "dalraTo.ini")
                Next iVal
            Next iAreaID

            ' Both maps go from an upper-cased device code to the list of areas using that device.
            ' They are cleared here so a reload does not add an area to a list twice.
            rtoPumpDictionary.Clear()
            rtoFertDictionary.Clear()
            sTmpArea = ""

            ' Index 8 is not a real area. It collects the concatenation of all eight areas' meter
            ' names, so it stays empty only when no area has a meter.
            rtsAreaWaterMeter(8) = ""
            rtsAreaFertMeter(8) = ""

            For iAreaID = 0 To 7

                sCode = CStr(iAreaID)

                ' Each area has a device whose code is the house code plus 45 to 52. The device's
                ' name, or "" when it does not exist, becomes the default AreaName.
                iDev = hs.DeviceExists(rtsHouseCode & CStr(iAreaID + 45))
                If iDev > -1 Then
                    If HS3 = True Then
                        sName = oHS.Device_Name(hs.GetDevice(iDev))
                    Else
                        sName = hs.GetDevice(iDev).name
                    End If
                Else
                    sName = ""
                End If

                gAreaName(iAreaID) = hs.GetIniSetting("AREA", "AreaName" & sCode, sName, "dalraTo.ini")
                ' Val turns unparsable text into 0, so only a value of exactly 1 enables this. The
                ' default "1" leaves it enabled when the key is absent.
                rtbAreaAllowTomorrowInhibit(iAreaID) = CDbl(Val(hs.GetIniSetting("AREA", "AreaAllowTomorrowInhibit" & sCode, "1", "dalraTo.ini"))) = 1

                ' Unlike the neighbouring flags, any non-zero value turns this on.
                rtbAreaOversaturationAccounting(iAreaID) = CDbl(Val(hs.GetIniSetting("AREA", "AreaOversaturationAccounting" & sCode, "0", "dalraTo.ini"))) <> 0

                rtbAreaStartNextTimeOption(iAreaID) = CDbl(Val(hs.GetIniSetting("AREA", "AreaStartNextTimeOption" & sCode, "0", "dalraTo.ini"))) = 1

                rtiAreaContinueStartedArea(iAreaID) = CDbl(Val(hs.GetIniSetting("AREA", "ContinueStartedArea" & sCode, 0, "dalraTo.ini")))

                'get monthly percentages and convert it to decimal
                For i = 0 To 11
                    ' If the month value is not numeric, it falls back to 100. Numeric text is
                    ' parsed with the local decimal separator and rounded by CInt, so "87,5" with
                    ' a comma separator becomes 88.
                    tmp = hs.GetIniSetting("AREA", "MonthlyPercentage" & CStr(i) & "_" & sCode, "100", "dalraTo.ini")
                    If IsNumeric(tmp) Then
                        rtiAreaTimeFactorPercentage(iAreaID, i) = CInt(InternationalDecimal(tmp))
                    Else
                        rtiAreaTimeFactorPercentage(iAreaID, i) = 100
                    End If
                Next i

                rtsAreaPumpDeviceCode(iAreaID) = ""

                tmp = Trim(hs.GetIniSetting("AREA", "PumpName" & sCode, "", "dalraTo.ini"))
                If tmp <> "" Then
                    ' Under HS3 a leading "R" is replaced by the Rain8 house code before lookup.
                    ' The Substring call is reached only when tmp is non-empty.
                    If HS3 = True And tmp.Substring(0, 1) = "R" Then
                        tmp = rtsRain8HouseCode + tmp.Substring(1)
                    End If

                    ' A pump name that is not in Rain8DeviceDictionary leaves the area with the
                    ' empty code set above, and the area is not added to any pump list.
                    If Rain8DeviceDictionary.ContainsKey(tmp) = True Then
                        DevicePumpDC = Rain8DeviceDictionary(tmp).DC
                        If DevicePumpDC <> "" Then DevicePumpDC = DevicePumpDC.ToUpper

                        rtsAreaPumpDeviceCode(iAreaID) = DevicePumpDC
                        If rtsAreaPumpDeviceCode(iAreaID) <> "" Then
                            If rtoPumpDictionary.ContainsKey(rtsAreaPumpDeviceCode(iAreaID)) = False Then
                                rtoPumpDictionary.Add(rtsAreaPumpDeviceCode(iAreaID), New List(Of Short))
                            End If
                            ' Areas sharing one pump end up in the same list. For example, areas 1
                            ' and 4 both pointing at "R3" give one entry, "R3" → {1, 4}.
                            rtoPumpDictionary(rtsAreaPumpDeviceCode(iAreaID)).Add(iAreaID)
                        End If
                    End If

                Else
                    rtsAreaPumpDeviceCode(iAreaID) = ""
                End If

                ' Fertilizer names are looked up as written, without the HS3 "R" prefix mapping
                ' used for pumps.
                tmp = Trim(hs.GetIniSetting("AREA", "FertName" & sCode, "", "dalraTo.ini"))
                If tmp <> "" Then
                    If Rain8DeviceDictionary.ContainsKey(tmp) = True Then
                        DeviceFertDC = Rain8DeviceDictionary(tmp).DC
                        If DeviceFertDC <> "" Then DeviceFertDC = DeviceFertDC.ToUpper

                        rtsAreaFertDeviceCode(iAreaID) = DeviceFertDC
                        If rtsAreaFertDeviceCode(iAreaID) <> "" Then
                            If rtoFertDictionary.ContainsKey(rtsAreaFertDeviceCode(iAreaID)) = False Then
                                rtoFertDictionary.Add(rtsAreaFertDeviceCode(iAreaID), New List(Of Short))
                            End If
                            rtoFertDictionary(rtsAreaFertDeviceCode(iAreaID)).Add(iAreaID)
                        End If
                    End If
                Else
                    rtsAreaFertDeviceCode(iAreaID) = ""
                End If

                ' Any non-empty text marks the area as a slave valve, whatever the value is.
                rtbAreaSlaveValve(iAreaID) = CBool(hs.GetIniSetting("AREA", "Slave" & sCode, "", "dalraTo.ini") <> "")

                'get normal or reverse pump logic
                rtbAreaPumpNormalLogic(iAreaID) = CBool(Val(hs.GetIniSetting("AREA", "PumpOption" & sCode, "0", "dalraTo.ini")) = 0)

                'get even starting days
                rtbAreaEvenDays(iAreaID) = CBool(Val(hs.GetIniSetting("AREA", "OddEvenOption" & sCode, "0", "dalraTo.ini")) = 1)

                'get interval starting days / start date
                rtiAreaIntervalDays(iAreaID) = Val(hs.GetIniSetting("AREA", "IntervalDays" & sCode, "3", "dalraTo.ini"))

                ' Intervals below one day, including unparsable text, become 3.
                If rtiAreaIntervalDays(iAreaID) < 1 Then rtiAreaIntervalDays(iAreaID) = 3

                ' IntervalStart may be a date, or a day number counted from 1 Jan 2005, where "10"
                ' means 10 Jan 2005. Anything else falls back to 1 Jan 2005.
                tmp = hs.GetIniSetting("AREA", "IntervalStart" & sCode, "1/1/2011", "dalraTo.ini")
                If IsDate(tmp) = False Then
                    If IsNumeric(tmp) = True Then
                        tmp = DateAdd(DateInterval.Day, Val(tmp) - 1, New Date(2005, 1, 1))
                    Else
                        tmp = CStr(New Date(2005, 1, 1))
                    End If
                End If
                rtdAreaIntervalStart(iAreaID) = tmp
                If rtiAreaIntervalDays(iAreaID) = 1 Then
                    rtiAreaIntervalDaysCount(iAreaID) = 0
                Else
                    ' Gives the days left until the next interval day: (N − |days since start| mod
                    ' N) mod N. With N=3 and 7 days elapsed, 7 mod 3 = 1 and (3−1) mod 3 = 2. With
                    ' 6 days elapsed the result is 0, meaning today. Because of Abs, a start date
                    ' in the future counts the same as one in the past.
                    rtiAreaIntervalDaysCount(iAreaID) = CShort((rtiAreaIntervalDays(iAreaID) - Math.Abs(DateDiff(DateInterval.Day, rtdAreaIntervalStart(iAreaID), Now, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)) Mod rtiAreaIntervalDays(iAreaID)) Mod rtiAreaIntervalDays(iAreaID))
                End If
                'get control strategy
                dStartTimes(iAreaID) = rtiAreaControlStrategy(iAreaID)
                rtiAreaControlStrategy(iAreaID) = Val(hs.GetIniSetting("AREA", "ControlStrategy" & sCode, "0", "dalraTo.ini"))


                'GET MASTER AREA ROUND ROBIN VALUE
                rtiAreaRoundRobinCount(iAreaID) = Val(hs.GetIniSetting("AREA", "RoundRobin" & sCode, "1", "dalraTo.ini"))

                ' A round robin count below 1, including unparsable text, is raised to 1.
                If rtiAreaRoundRobinCount(iAreaID) < 1 Then rtiAreaRoundRobinCount(iAreaID) = 1

                'get carryover area times after window closes
                rtbAreaCarryover(iAreaID) = CBool(Val(hs.GetIniSetting("AREA", "CarryoverArea" & sCode, "0", "dalraTo.ini")) = 1)

                rtiAreaMasterRoundRobinDelay(iAreaID) = Val(hs.GetIniSetting("AREA", "RoundRobinDelay" & sCode, "1", "dalraTo.ini"))

                'GET MAX/MIN DAYS BETWEEN WATERING
                rstAreaMaxDays(iAreaID) = hs.GetIniSetting("AREA", "MaxDaysArea" & sCode, "", "dalraTo.ini")
                rtsAreaMinDays(iAreaID) = hs.GetIniSetting("AREA", "MinDaysArea" & sCode, "", "dalraTo.ini")

                rtsAreaDontWindSpeed(iAreaID) = hs.GetIniSetting("AREA", "DontWindSpeedArea" & sCode, "", "dalraTo.ini")
                rtsAreaDontWindMinutes(iAreaID) = hs.GetIniSetting("AREA", "DontWindMinutesArea" & sCode, "", "dalraTo.ini")
                rtsAreaDontTemperature(iAreaID) = hs.GetIniSetting("AREA", "DontTemperatureArea" & sCode, "", "dalraTo.ini")
                rtbAreaDontOddDays(iAreaID) = (CDbl(Val(hs.GetIniSetting("AREA", "DontOddDaysArea" & sCode, "0", "dalraTo.ini"))) = 1)
                rtbAreaDontEvenDays(iAreaID) = (CDbl(Val(hs.GetIniSetting("AREA", "DontEvenDaysArea" & sCode, "0", "dalraTo.ini"))) = 1)

                rtiAreaWaterUseLimitOption(iAreaID) = Val(hs.GetIniSetting("AREA", "WaterUseLimit" & sCode & "Option", "0", "dalraTo.ini"))
                rtiAreaWaterUseLimit(iAreaID) = Val(hs.GetIniSetting("AREA", "WaterUseLimit" & sCode, "", "dalraTo.ini"))

                rtbAreaVirtualDeviceEnableOption(iAreaID) = CBool(Val(hs.GetIniSetting("AREA", "VirtualDeviceEnableOption" & sCode, "0", "dalraTo.ini")) = 1)

                ' Collects every area's MaxDays text. This is used later to decide whether the
                ' related setting is hidden.
                sTmpArea = sTmpArea & rstAreaMaxDays(iAreaID)

                'GET WAIT TIME BEFORE NEXT STATION STARTS
                rtiAreaMasterInterZoneDelay(iAreaID) = Val(hs.GetIniSetting("AREA", "InterZoneDelay" & sCode, "0", "dalraTo.ini"))

                rtnAreaCalcMoistureLevel(iAreaID) = InternationalDecimal(hs.GetIniSetting("AREA", "CalcMoistureLevel" & sCode, "0", "dalraTo.ini"))

                rtnAreaMeasuredThreshold(iAreaID) = InternationalDecimal(hs.GetIniSetting("AREA", "MeasuredThreshold" & sCode, "0", "dalraTo.ini"))
                rtnAreaMeasured100Percent(iAreaID) = InternationalDecimal(hs.GetIniSetting("AREA", "Measured100Percent" & sCode, "100", "dalraTo.ini"))
                rtnAreaMeasured0Percent(iAreaID) = InternationalDecimal(hs.GetIniSetting("AREA", "Measured0Percent" & sCode, "0", "dalraTo.ini"))
                ' Quote characters are stripped before parsing, and the default is 60.
                rtiAreaMeasuredHysteresis(iAreaID) = InternationalDecimal(Replace(hs.GetIniSetting("AREA", "MeasuredHysteresis" & sCode, "60", "dalraTo.ini"), """", ""))
                rtsAreaMeasuredDevice(iAreaID) = hs.GetIniSetting("AREA", "MeasuredDevice" & sCode, "", "dalraTo.ini")

                ' A 0% reading above the 100% reading means the sensor's value rises as the soil
                ' dries. For example, 0%=800 and 100%=200 sets the dryness flag.
                If rtnAreaMeasured0Percent(iAreaID) > rtnAreaMeasured100Percent(iAreaID) Then
                    rtbAreaDrynessSensor(iAreaID) = True
                Else
                    rtbAreaDrynessSensor(iAreaID) = False
                End If

                rtsAreaWaterMeter(iAreaID) = hs.GetIniSetting("AREA", "WaterMeter" & sCode, "", "dalraTo.ini")
                rtsAreaWaterMeter(8) = rtsAreaWaterMeter(8) & rtsAreaWaterMeter(iAreaID)

                rtsAreaFertMeter(iAreaID) = hs.GetIniSetting("AREA", "FertMeter" & sCode, "", "dalraTo.ini")
                rtsAreaFertMeter(8) = rtsAreaFertMeter(8) & rtsAreaFertMeter(iAreaID)

                rtiAreaWaterMeterMax(iAreaID) = InternationalDecimal(hs.GetIniSetting("AREA", "WaterMeterMax" & sCode, "0", "dalraTo.ini"))
                rtsAreaMaxOnDuration(iAreaID) = hs.GetIniSetting("AREA", "MaxOnDuration" & sCode, "", "dalraTo.ini")
                rtsAreaMinRechargeTime(iAreaID) = hs.GetIniSetting("AREA", "MinRechargeTime" & sCode, "", "dalraTo.ini")

                rtbAreaAddDeltaMoistureForCycle(iAreaID) = CDbl(Val(hs.GetIniSetting("AREA", "AddDeltaMoistureForCycle" & CStr(iAreaID), "0", "dalraTo.ini"))) = 1

                'get day of week to start
                For iString = 0 To 6
                    ' Day keys are numbered flat across areas as area×7+day, so area 2 on day 3
                    ' reads "DayOfWeek17". Any non-empty value selects that day.
                    rtbAreaDayOfWeek(iAreaID, iString) = CBool(hs.GetIniSetting("AREA", "DayOfWeek" & CStr((iAreaID * 7) + iString), "", "dalraTo.ini") <> "")
                Next

                'get Sequence (plugin, normal, reverse)
                rtiAreaSequence(iAreaID) = Val(hs.GetIniSetting("AREA", "Sequence" & sCode, CStr(0), "dalraTo.ini"))

                ' These keys end with the area index followed by the area's Sequence value. Area 1
                ' with sequence 2 reads "AreaMaxZonesOn_12", so each sequence mode keeps its own
                ' limits.
                rtiAreaMaxZonesOn(iAreaID) = Val(hs.GetIniSetting("AREA", "AreaMaxZonesOn_" & sCode & CStr(rtiAreaSequence(iAreaID)), "1", "dalraTo.ini"))
                rtiAreaMaxFlow(iAreaID) = Val(hs.GetIniSetting("AREA", "AreaMaxFlow_" & sCode & CStr(rtiAreaSequence(iAreaID)), "40", "dalraTo.ini"))

                rtbCountOrVolume(iAreaID) = CBool(CShort(Val(hs.GetIniSetting("AREA", "CountOrVolume_" & sCode & CStr(rtiAreaSequence(iAreaID)), "0", "dalraTo.ini"))) <> 0)
                ' Ensures at least one zone may run at a time.
                If rtiAreaMaxZonesOn(iAreaID) < 1 Then rtiAreaMaxZonesOn(iAreaID) = 1

                ' Read through GetIniNumber from the "DONTS" group with default 1, then capped at
                ' 5 days.
                rtiAreaForecastWithinDays(iAreaID) = GetIniNumber("ForecastWithinDays0" & sCode, 1, "DONTS")

                If rtiAreaForecastWithinDays(iAreaID) > 5 Then rtiAreaForecastWithinDays(iAreaID) = 5

                rtiAreaForecastWithinLastDays(iAreaID) = GetIniNumber("ForecastWithinDays1" & sCode, 1, "DONTS")
                If rtiAreaForecastWithinLastDays(iAreaID) > 5 Then rtiAreaForecastWithinLastDays(iAreaID) = 5

                rtnAreaForecastForInchesNext(iAreaID) = InternationalDecimal(hs.GetIniSetting("AREA", "ForecastForInches0" & sCode, "0", "dalraTo.ini"))
                rtnAreaForecastForInchesPrior(iAreaID) = InternationalDecimal(hs.GetIniSetting("AREA", "ForecastForInches1" & sCode, "0", "dalraTo.ini"))
                rtnAreaForecastForInchesToday(iAreaID) = InternationalDecimal(hs.GetIniSetting("AREA", "ForecastForInches2" & sCode, "0", "dalraTo.ini"))
                rtbAreaForecastWithin(iAreaID) = CBool(hs.GetIniSetting("AREA", "ForecastWithin0" & sCode, "", "dalraTo.ini") <> "")
                rtbAreaForecastWithinLast(iAreaID) = CBool(hs.GetIniSetting("AREA", "ForecastWithin1" & sCode, "", "dalraTo.ini") <> "")
                rtbAreaForecastWithinToday(iAreaID) = CBool(hs.GetIniSetting("AREA", "ForecastWithin2" & sCode, "", "dalraTo.ini") <> "")
                rtnAreaWaterLeakDays(iAreaID) = Val(hs.GetIniSetting("AREA", "LeakDays" & sCode, "90", "dalraTo.ini"))
                rtnAreaWaterLeakPercentage(iAreaID) = Val(hs.GetIniSetting("AREA", "LeakPercentage" & sCode, "30", "dalraTo.ini"))
            Next iAreaID

            ' Zone soil sensor IDs are indexed by zone rather than area, with quotes stripped.
            For i = 0 To rtiZoneUbound
                rtsZoneSoilSensorID(i) = Replace(hs.GetIniSetting("AREA", "ZoneSoilSensorID" & i, "", "dalraTo.ini"), """", "")
            Next

            ' Minutes since midnight are compared with the area's first start slot. For example,
            ' at 05:30 (330) with a first start of 360, the delayed ET state is reset.
            For iAreaID = 0 To rtiAreaUbound

                'if this is nighttime, reset the ET balance for the next day
                If (Val(DatePart(DateInterval.Hour, Now)) * 60 + Val(DatePart(DateInterval.Minute, Now))) <= rtiAreaStartTime(iAreaID, 0) Then
                    rtiAreaDelayedETStartState(iAreaID) = 0
                End If
            Next

            ' Runs only after all area settings above are loaded, because it works from them.
            oRealTimeClass.ComputeStartTimes()

            ' The hide flag is true only when no area has a MaxDays value.
            SetHideProperty(1, sTmpArea = "")

            SaveStart()

        Catch ex As Exception
            hsWritelogEx("dalraTo", "AreaIni", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Swaps the locale decimal separator for "." because Val only understands a period. With
    ''' rtsDecimal "," the text "1,25" gives 1.25. Val stops at the first character it cannot read
    ''' and returns 0 for non-numeric text.
    ''' </summary>
    Public Function InternationalDecimal(ByVal sNumber As String) As Single
        Return Val(Replace(sNumber, rtsDecimal, "."))
    End Function

    ''' <summary>
    ''' Writes each area's 24 start slots back to the ini file as H:MM text. A slot with a sunrise
    ''' or sunset bias is stored as an offset from that event rather than as a clock time.
    ''' </summary>
    Public Sub SaveStartTimes(ByVal iStrategy() As Short)

        Try


            Dim iAreaID As Short, iVal As Short, lStartTime As Long, lTmp As Long, lTmp2 As Long
            Dim sTmp As String
            ' dStart is today at midnight. Sunrise and sunset times are attached to today's date
            ' so the minute differences are measured from the same midnight.
            Dim dSunrise As Date, dSunset As Date, dDate As String = CStr(Now.Year) & "/" & CStr(Now.Month) & "/" & CStr(Now.Day)
            Dim dStart As Date = dDate
            Dim sTmp2 As String, sTmp3 As String

            dSunrise = CStr(dDate & " " & CDate(hs.Sunrise).ToString("HH:mm:ss"))
            dSunset = CStr(dDate & " " & CDate(hs.Sunset).ToString("HH:mm:ss"))
            ' Minutes from midnight to sunrise (lTmp) and to sunset (lTmp2), used to turn absolute
            ' start minutes into offsets.
            lTmp = DateDiff(DateInterval.Minute, dStart, dSunrise)
            lTmp2 = DateDiff(DateInterval.Minute, dStart, dSunset)


            For iAreaID = 0 To 7
                For iVal = 0 To 23
                    'if duration is 0 minutes, don't start this entry
                    If rtiAreaStartTime(iAreaID, iVal) = 15 * 100 Then
                        sTmp = ""
                    Else
                        If rtiAreaTimeBias(iAreaID, iVal) = 2 Then 'sunset bias
                            ' Offsets are signed. A start of 345 with sunrise at 06:15 (375) gives
                            ' −30, meaning 30 minutes before sunrise.
                            lStartTime = rtiAreaStartTime(iAreaID, iVal) - lTmp2
                        ElseIf rtiAreaTimeBias(iAreaID, iVal) = 1 Then 'sunrise bias
                            lStartTime = rtiAreaStartTime(iAreaID, iVal) - lTmp
                        Else
                            lStartTime = rtiAreaStartTime(iAreaID, iVal)
                        End If

                        ' Minutes are padded by prefixing "00" and keeping the last two
                        ' characters. −90 becomes "-1:30", −30 becomes "-0:30", and 605 becomes
                        ' "10:05".
                        If lStartTime < 0 Then
                            sTmp2 = "00" & CStr((-lStartTime) Mod 60)
                            sTmp = "-" & Int(-lStartTime / 60) & ":" & sTmp2.Substring(sTmp2.Length - 2)
                        Else
                            sTmp3 = "00" & CStr(lStartTime Mod 60)
                            sTmp = Int(lStartTime / 60) & ":" & sTmp3.Substring(sTmp3.Length - 2)

                        End If
                    End If
                    ' Nothing is written for areas whose strategy value is 3 or more, or before
                    ' the hardware is initialized.
                    If iStrategy(iAreaID) < 3 And rtbHWInitialized = True Then
                        hs.SaveIniSetting("AREA", "startTime" & CStr(iVal + 1) & CStr(iAreaID), sTmp, "dalraTo.ini")
                        hs.SaveIniSetting("AREA", "AreaTimeBias" & CStr(iVal + 1) & CStr(iAreaID), CStr(rtiAreaTimeBias(iAreaID, iVal)), "dalraTo.ini")
                        ' The saved duration is the stored duration divided by rtnDurationFactor.
                        hs.SaveIniSetting("AREA", "DurationTime" & CStr(iVal + 1) & CStr(iAreaID), CStr(rtnAreaDurationTime(iAreaID, iVal) / rtnDurationFactor), "dalraTo.ini")
                    End If
                Next iVal
            Next iAreaID

        Catch ex As Exception
            ' Errors are only logged, so slots already saved before a failure stay written.
            hsWritelogEx("dalraTo", "SaveStartTimes", ex.Message)
        End Try

    End Sub


End Module
