' Loads the plug-in's runtime settings from the INI files into module-level globals, turning each
' raw string into a number, flag, clamped value or cleaned text. The work is split over three Try
' blocks, so an exception stops only the rest of its own block. It is logged through hsWritelogEx,
' and the later blocks still run. Some steps write back to dalraTo.ini: out-of-range timeouts are
' reset and saved, and a pending seasonal-average action rewrites the monthly percentage table
' once and is then cleared. The debug-log flag and the IE mode are compared with their earlier
' values, so their follow-up work runs only when they change.
Partial Module ASPInit
    Private Sub OthersIni()
        Dim bOldDebugLog As Boolean
        Dim i As Short, k As Short, m As Short, j As Short
        Dim f As Single
        Dim sEvap As String = ""
        Dim EvapE() As String
        Dim jIEMode As Short
        Dim sWeatherSensorBaseLine() As String
        Try
            ' The interface options and xAP target addresses are all set before SetupXAP is called
            ' below.
            rtiX10InterfaceOption = Val(hs.GetINISetting("RAIN8SETUP", "X10InterfaceOption", "0", "dalraTo.ini"))
            rtiRFInterfaceOption = Val(hs.GetINISetting("RAIN8SETUP", "RFInterfaceOption", "0", "dalraTo.ini"))
            rtsX10XapTargetAddress = hs.GetINISetting("RAIN8SETUP", "X10XapTargetAddress0", "", "dalraTo.ini")
            rtsRFXapTargetAddress = hs.GetINISetting("RAIN8SETUP", "X10XapTargetAddress1", "", "dalraTo.ini")
            ' Each Rain8 master from 0 through rtiRain8NetMasterUbound gets its own driver setting
            ' under a key built by Rain8Key; a missing key gives 0.
            For k = 0 To rtiRain8NetMasterUbound
                gRain8Driver(k) = Val(hs.GetINISetting("RAIN8SETUP", Rain8Key("Rain8Driver", k), "0", "dalraTo.ini"))
            Next
            gRain8UPBDriver = Val(hs.GetINISetting("RAIN8SETUP", "Rain8UPBDriver", "0", "dalraTo.ini"))
            SetupXAP()
            For m = 0 To 3
                ' The four station IDs are stored upper-cased; an absent key gives an empty
                ' string.
                rtsStationID(m) = UCase(hs.GetINISetting("Homeseer Devices", "StationID" & m, "", "dalraTo.ini"))
            Next
            ' TouchDefault supplies the fallback values for the three URL keys at indexes 0 to 2,
            ' and double quotes are stripped from whatever is read.
            sWeatherSensorBaseLine = TouchDefault()
            gTouchLeftURL = Replace(hs.GetINISetting("Homeseer Devices", "TouchLeftURL", sWeatherSensorBaseLine(0), "dalraTo.ini"), Chr(34), "")
            gTouchRightURL = Replace(hs.GetINISetting("Homeseer Devices", "TouchRightURL", sWeatherSensorBaseLine(1), "dalraTo.ini"), Chr(34), "")
            gKioskRightURL = Replace(hs.GetINISetting("Homeseer Devices", "KioskRightURL", sWeatherSensorBaseLine(2), "dalraTo.ini"), Chr(34), "")
            ' Demo is on only when the value parses to exactly 1; a missing key gives Val 0, which
            ' leaves it off.
            gDemo = (Val(hs.GetINISetting("Homeseer Devices", "Demo", "", "dalraTo.ini")) = 1)
            rtsWeatherHawkIP = hs.GetINISetting("Homeseer Devices", "WeatherHawkIP", "", "dalraTo.ini")
            ' Optional weathersensor 
            gCSVPath = Replace(hs.GetINISetting("Homeseer Devices", "CSVPath", "", "dalraTo.ini"), Chr(34), "")
            gUseCSVLastRecord = (Val(hs.GetINISetting("Homeseer Devices", "UseCSVLastRecord", "0", "dalraTo.ini")) = 1)
            gUseCSVFixedColumn = (Val(hs.GetINISetting("Homeseer Devices", "UseCSVFixedColumn", "0", "dalraTo.ini")) = 1)
            gCSVDelimiter = hs.GetINISetting("Homeseer Devices", "CSVDelimiter", ",", "dalraTo.ini")
            ' The words TAB and SPACE, in any letter case, become the real characters; any other
            ' text is used as the delimiter as it stands.
            If UCase(gCSVDelimiter) = "TAB" Then
                gCSVDelimiter = Chr(9)
            ElseIf UCase(gCSVDelimiter) = "SPACE" Then
                gCSVDelimiter = Chr(32)
            End If
            ' End Weathersensor
            For j = 0 To 12
                ' Each of the 13 sources gets a floor by index: 6 and 8 to 12 are raised to at
                ' least 1. Sources 2 and 7 are raised to 3 when standalone; otherwise a value
                ' below 3 jumps to 4, not 3. Example: j = 2 with a stored 0 and no standalone
                ' parent gives 4, while a stored 5 stays 5.
                i = Val(hs.GetINISetting("Homeseer Devices", "WeatherSensorSource" & j, WeatherSensorDefault(j), "dalraTo.ini"))
                If ((j >= 8) Or (j = 6)) Then
                    If i < 1 Then
                        i = 1
                    End If
                ElseIf ((j = 7) Or (j = 7) Or (j = 2)) Then
                    If (rtbParentIsStandAlone) Then
                        If (i < 3) Then
                            i = 3
                        End If
                    Else
                        If (i < 3) Then
                            i = 4
                        End If
                    End If
                End If
                rtiWeatherSensorSource(j) = i
            Next
            ' The previous IE mode is kept so the check after the second Try block can react only
            ' to a change into mode 1.
            jIEMode = rtiUseIEMode
            rtiUseIEMode = Val(hs.GetINISetting("Homeseer Devices", "UseIE", "0", "dalraTo.ini"))
            rtbMetricRain = (Val(hs.GetINISetting("Homeseer Devices", "rtbMetricRain", "", "dalraTo.ini")) = 1)
            rtbMetricWind = (Val(hs.GetINISetting("Homeseer Devices", "rtbMetricWind", "", "dalraTo.ini")) = 1)
            rtbMetricTemp = (Val(hs.GetINISetting("Homeseer Devices", "rtbMetricTemp", "", "dalraTo.ini")) = 1)
            ' Unlike the numeric flags above, these are on for any non-empty value, so even "0"
            ' turns them on.
            gLogRain8Net = (hs.GetINISetting("Homeseer Devices", "LogRain8Net", "", "dalraTo.ini") <> "")
            gLogActionToHS = (hs.GetINISetting("Homeseer Devices", "LogActionToHS", "", "dalraTo.ini") <> "")
            rtsZipCode = hs.GetINISetting("Homeseer Devices", "zipcode", "", "dalraTo.ini")
            rtbUpdateTimeInAutoOnly = (Val(hs.GetINISetting("Homeseer Devices", "ManualTime", "0", "dalraTo.ini")) = 1)
            rtbManualSoil = (Val(hs.GetINISetting("Homeseer Devices", "ManualSoil", "0", "dalraTo.ini")) = 1)
            rtnLatitude = MakeNumber(hs.GetINISetting("Homeseer Devices", "Latitude", "", "dalraTo.ini"))
            rtnLongitude = MakeNumber(hs.GetINISetting("Homeseer Devices", "Longitude", "", "dalraTo.ini"))
            ' The twelve default values are loaded first and kept when the stored list is empty or
            ' does not split into exactly 12 entries.
            EvapE = Split("0.6,0.9,2.5,4.5,6.8,8.1,6.3,5.3,3.6,2.2,1.1,0.6", ",")
            sEvap = hs.GetINISetting("Homeseer Devices", "Evap", "0.6,0.9,2.5,4.5,6.8,8.1,6.3,5.3,3.6,2.2,1.1,0.6", "dalraTo.ini")
            If sEvap <> "" Then
                EvapE = Split(sEvap, ",")
                If (EvapE.Length - 1) <> 11 Then
                    EvapE = Split("0.6,0.9,2.5,4.5,6.8,8.1,6.3,5.3,3.6,2.2,1.1,0.6", ",")
                End If
            End If
            rtnETMax = 0
            ' Entry j lands in slot (j + 1) Mod 12, so the first entry goes to slot 1 and the
            ' twelfth to slot 0. With metric rain on, each value is scaled by 25.4 before rtnETMax
            ' is updated, so the maximum is in the same units as the months.
            For j = 0 To 11
                m = (j + 1) Mod 12
                rtnMonthET0(m) = InternationalDecimal(EvapE(j))
                If rtbMetricRain Then
                    rtnMonthET0(m) *= 25.4F
                End If
                If rtnMonthET0(m) > rtnETMax Then
                    rtnETMax = rtnMonthET0(m)
                End If
            Next j

            sEvap = hs.GetINISetting("Homeseer Devices", "DurationFactor", "0", "dalraTo.ini")
            ' The value is clamped to -22..22 and turned into a multiplier: 10 gives 1.10, and -30
            ' is clamped to -22 and gives 0.78.
            f = InternationalDecimal(sEvap)
            If (f < -22) Then
                f = -22
            ElseIf (f > 22) Then
                f = 22
            End If

            rtnDurationFactor = CSng(1 + (f * 0.01))
            ' Action "1" writes each month's rounded percentage of rtnETMax, the same for all 8 k
            ' slots, reading rtnMonthET0(j) directly without the shift used above. Example: 4.5
            ' against a peak of 8.1 gives 56. Action "2" writes a flat 100.
            If (sSeasonalAverageAction = "1") Then
                For j = 0 To 11
                    m = j
                    For k = 0 To 7
                        hs.SaveINISetting("AREA", "MonthlyPercentage" & j & "_" & k, Math.Round(rtnMonthET0(m) / rtnETMax * 100), "dalraTo.ini")
                    Next
                Next
            ElseIf (sSeasonalAverageAction = "2") Then
                For j = 0 To 11
                    For k = 0 To 7
                        hs.SaveINISetting("AREA", "MonthlyPercentage" & j & "_" & k, "100", "dalraTo.ini")
                    Next
                Next
            End If
            ' Reset after either branch, so the table is rewritten on a later call only if the
            ' action is set again.
            sSeasonalAverageAction = "0"
            ' Sunrise and sunset are recomputed from the latitude and longitude just read.
            hs.ComputeSunriseAndSunset(rtnLatitude, rtnLongitude, rtiGMToffset, IsDaylightSavingsTime())
            bHeaderHelp = (Val(Replace(hs.GetINISetting("Homeseer Devices", "HeaderHelp", "1", "dalraTo.ini"), "~", "")) = 1)
            rtbExpertMode = Val(hs.GetINISetting("Homeseer Devices", "ExpertMode", rtbExpertModeDefault, "dalraTo.ini")) = 1
            rtbUseDeviceValue = (Val(hs.GetINISetting("Homeseer Devices", "UseDeviceValue", "", "dalraTo.ini")) = 1)
            ' Under HS3, device value mode is forced off and the house codes are read, with empty
            ' values falling back to R and S. The second status code is the next character, so S
            ' gives T.
            If HS3 Then ' Monitor made obsolete in Homeseer 3
                rtbUseDeviceValue = False
                rtsRain8HouseCode = UCase(hs.GetINISetting("Homeseer Devices", "Rain8HC", "R", "dalraTo.ini"))
                If rtsRain8HouseCode = "" Then rtsRain8HouseCode = "R"
                rtsHouseCode = UCase(hs.GetINISetting("Homeseer Devices", "StatusHC", "S", "dalraTo.ini"))
                If rtsHouseCode = "" Then rtsHouseCode = "S"
                rtsHouseCode2 = Chr(Asc(rtsHouseCode) + 1)
            End If
            gSMTPPort = hs.GetINISetting("Homeseer Devices", "SMTPPort", "25", "dalraTo.ini")
            ' The old debug flag is saved so the log file is reopened after this block only when
            ' the setting actually changes.
            bOldDebugLog = rtbDebugLog
            rtbDebugLog = (Val(hs.GetINISetting("Homeseer Devices", "LogicDebug", "0", "dalraTo.ini")) = 1)
            rtsDebugFolder = gDataPath & Slash & "HTML" & Slash & "dalraTo" & Slash & "Data"
            ' The size is configured in megabytes and stored in bytes: the default 100 gives
            ' 104,857,600.
            rtnMaxDebugSize = (Val(hs.GetINISetting("Homeseer Devices", "maxdebugsize", "100", "dalraTo.ini")) * 1024) * 1024

            HTTPServerSetup()
        Catch ex As Exception
            hsWritelogEx("dalraTo", "OthersIni2", ex.Message)
        End Try
        If (rtbDebugLog <> bOldDebugLog) Then OpenDebugLogFile()

        Try
            rtbNonX10Alias = (Val(Replace(hs.GetINISetting("Homeseer Devices", "NonX10Alias", "0", "dalraTo.ini"), Chr(34), "")) = 1)
            rtsValveProtectDevice = UCase(Replace(hs.GetINISetting("Homeseer Devices", "ValveProtectDevice", "", "dalraTo.ini"), Chr(34), ""))
            ' When standalone, the inhibit device name is the status house code followed by 86,
            ' for example S86; otherwise both devices are passed to CheckHSDevice.
            If (rtbParentIsStandAlone) Then
                rtsDontVirtualDevice = rtsHouseCode & 86
            Else
                CheckHSDevice(rtsDontVirtualDevice, "Sprinkler Inhibit", "")
                CheckHSDevice(rtsValveProtectDevice, "Sprinkler Valve Protect", "")
            End If
            rtsSolarIntensity = Replace(hs.GetINISetting("Homeseer Devices", "SolarFactor", "1", "dalraTo.ini"), Chr(34), "")
            ' A non-numeric solar factor falls back to 1.
            If IsNumeric(rtsSolarIntensity) Then
                rtnSolarIntensity = rtsSolarIntensity
            Else
                rtnSolarIntensity = 1
            End If
            gForecastTimeout = Val(hs.GetINISetting("Homeseer Devices", "forecasttimeout", "150", "dalraTo.ini"))
            ' Timeouts below their minimums of 90 and 15 are replaced with 150 and 60, and the
            ' corrected value is saved back to the INI.
            If (gForecastTimeout < 90) Then
                gForecastTimeout = 150
                hs.SaveINISetting("Homeseer Devices", "Forecasttimeout", "150", "dalraTo.ini")
            End If
            gWeatherTimeout = Val(hs.GetINISetting("Homeseer Devices", "Weathertimeout", "60", "dalraTo.ini"))
            If (gWeatherTimeout < 15) Then
                gWeatherTimeout = 60
                hs.SaveINISetting("Homeseer Devices", "Weathertimeout", "60", "dalraTo.ini")
            End If

            rtiNotifyMinutes = GetIniNumber("NotifyMinutes", 0, "Homeseer Devices")

            gSMTPServer = Replace(hs.GetINISetting("Homeseer Devices", "SMTPServer", "", "dalraTo.ini"), Chr(34), "")
            gUserName = Replace(hs.GetINISetting("Homeseer Devices", "UserName", "", "dalraTo.ini"), Chr(34), "")
            ' Quotes are stripped and the stored password is passed through DeCryptVBS with the
            ' "Email" argument before use.
            gPassword = DeCryptVBS(Replace(hs.GetINISetting("Homeseer Devices", "Password", "", "dalraTo.ini"), Chr(34), ""), "Email")
            gPopServer = Replace(hs.GetINISetting("Homeseer Devices", "PopServer", "", "dalraTo.ini"), Chr(34), "")
            gEmailAddress = Replace(hs.GetINISetting("Homeseer Devices", "EmailAddress", "", "dalraTo.ini"), Chr(34), "")
            gAuthRequired = (hs.GetINISetting("Homeseer Devices", "AuthRequired", "", "dalraTo.ini") <> "")
            gSSLRequired = (hs.GetINISetting("Homeseer Devices", "SSLRequired", "", "dalraTo.ini") <> "")
            gPopLogin = (hs.GetINISetting("Homeseer Devices", "PopLogin", "", "dalraTo.ini") <> "")
            bCompleteAtSunrise = False

            rtbRepeatRain8NetON = (hs.GetINISetting("Homeseer Devices", "RepeatRain8NetON", "", "dalraTo.ini") <> "")
            rtbSafety = (hs.GetINISetting("Homeseer Devices", "Safety", "", "dalraTo.ini") <> "")
            rtbDailySafety = (hs.GetINISetting("Homeseer Devices", "DailySafety", "", "dalraTo.ini") <> "")
            rtbActionSafety = (hs.GetINISetting("Homeseer Devices", "ActionSafety", "", "dalraTo.ini") <> "")
            rtbPumpSafety = (hs.GetINISetting("Homeseer Devices", "PumpSafety", "", "dalraTo.ini") <> "")
            gLogStatus = (hs.GetINISetting("Homeseer Devices", "logstatus", "", "dalraTo.ini") <> "")
            ' These two compare the raw text with "1", so a value such as "01" counts as off,
            ' unlike the Val-based flags.
            rtbSyncMoisture = (hs.GetINISetting("Homeseer Devices", "syncmoisture", "1", "dalraTo.ini") = "1")
            rtbFinishStatedZone = (hs.GetINISetting("Homeseer Devices", "keepon", "0", "dalraTo.ini") = "1")

            ' Calendar days below 20 become 90, which differs from the default of 60 and is not
            ' saved back.
            gCalendarDays = Val(hs.GetINISetting("Homeseer Devices", "CalendarDays", "60", "dalraTo.ini"))
            If (gCalendarDays < 20) Then gCalendarDays = 90

            If (hs.GetINISetting("Homeseer Devices", "CalendarScroll", "", "dalraTo.ini") <> "") Then
                gCalendarScroll = "yes"
            Else
                gCalendarScroll = "no"
            End If

            strCodeArea = Replace(hs.GetINISetting("Homeseer Devices", "strCodeArea", "", "dalraTo.ini"), Chr(34), "")
            strPartnerID = Replace(hs.GetINISetting("Homeseer Devices", "strPartnerID", "", "dalraTo.ini"), Chr(34), "")
            strLicense = Replace(hs.GetINISetting("Homeseer Devices", "strLicense", "", "dalraTo.ini"), Chr(34), "")
            rtiUseETHistoryMode = Val(Replace(hs.GetINISetting("Homeseer Devices", "UseETHistory", 0, "dalraTo.ini"), Chr(34), ""))
            ' The limit is stored as a percent and kept as a fraction: 50 gives 0.5.
            rtnETLimit = InternationalDecimal(Replace(hs.GetINISetting("Homeseer Devices", "ETLimit", "50", "dalraTo.ini"), Chr(34), "")) / 100
            rtsWeatherSource = Replace(hs.GetINISetting("Homeseer Devices", "WeatherSource", "0", "dalraTo.ini"), Chr(34), "")
            ' The UV flag depends on rtiVersion: version 2 needs weather source 6 stored exactly
            ' as "10", version 1 needs only a zip code, and any other version leaves it off.
            If (rtiVersion = 2) Then
                rtbEPAUV = (hs.GetINISetting("Homeseer Devices", "WEATHERSENSORSOURCE" & 6, "0", "dalraTo.ini") = CStr(10))
            ElseIf (rtiVersion = 1) Then
                rtbEPAUV = (rtsZipCode <> "")
            Else
                rtbEPAUV = False
            End If
            rtsCurrentWeatherSource = Replace(hs.GetINISetting("Homeseer Devices", "CurrentWeatherSource", "0", "dalraTo.ini"), Chr(34), "")
        Catch ex As Exception
            hsWritelogEx("dalraTo", "OthersIni1", ex.Message)
        End Try
        ' gUseWSH is cleared only on a change into IE mode 1, not when mode 1 was already active
        ' before this call.
        If ((jIEMode <> 1) And (rtiUseIEMode = 1)) Then
            Try
                gUseWSH = False
            Catch ex As Exception
            End Try
        End If
        Try
            rtiSyringMode = Val(Replace(hs.GetINISetting("Homeseer Devices", "Syring", "0", "dalraTo.ini"), Chr(34), ""))
            ' SyringET is scaled by 0.01, so 80 gives 0.8; an empty value gives 0.
            rtnSyringET = Val(Replace(hs.GetINISetting("Homeseer Devices", "SyringET", "", "dalraTo.ini"), Chr(34), "")) * 0.01
            rtiSyringTemp = Val(Replace(hs.GetINISetting("Homeseer Devices", "SyringTemp", "", "dalraTo.ini"), Chr(34), ""))
            rtsSringTime = hs.GetINISetting("Homeseer Devices", "SyringTime", "", "dalraTo.ini")
            ' The time text goes through SunriseOffset, and the resulting minutes are added to
            ' today's midnight.
            rtdSyringTime = DateAdd(DateInterval.Minute, SunriseOffset(rtsSringTime, 0), New Date(Now.Year, Now.Month, Now.Day))
            If (rtbParentIsStandAlone) Then
                ' sEvap is reused here only to hold the UseFlash default, which is on when
                ' standalone and off otherwise.
                sEvap = "1"
            Else
                sEvap = "0"
            End If
            gUseFlash = (Val(Replace(hs.GetINISetting("Homeseer Devices", "UseFlash", sEvap, "dalraTo.ini"), Chr(34), "")) = 1)
            ' FormatHTML for 19 gets "0" and False once expert mode is on or InterviewDone50 is
            ' true, and "1" and True otherwise.
            If (rtbExpertMode Or InterviewBoolean("InterviewDone" & 50)) Then
                FormatHTML(19, "0", False)
            Else
                FormatHTML(19, "1", True)
            End If
            ' These two flags come from branelorXap.ini. Any value other than "0", including
            ' empty, turns them on.
            rtbXapV13 = (hs.GetINISetting("Homeseer Devices", "XapV13", "1", "branelorXap.ini") <> "0")
            rtbPort3639 = (hs.GetINISetting("Homeseer Devices", "port3639", "1", "branelorXap.ini") <> "0")
            ' SetXapUID is called only after both xAP flags above are set.
            SetXapUID()

        Catch ex As Exception
            hsWritelogEx("dalraTo", "OthersIni2", ex.Message)
        End Try
    End Sub

End Module
