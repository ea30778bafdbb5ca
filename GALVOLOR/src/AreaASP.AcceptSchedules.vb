' Reads one area's settings from a posted form and writes them into the "AREA" section of
' dalraTo.ini, with one method for each group of settings: start times and don't-water windows,
' water supply, monthly percentages, daily limits and fertigation. Each method takes the request
' object and the area index, reads each field through hsForm and stores it with hs.SaveIniSetting
' under a key built from the field name and the area number. Pump and fertigation names are looked
' up in Rain8InUseDictionary, and the dictionary's value is stored instead of the typed name. Each
' method catches its own exceptions and logs the message, so settings written before a failure
' stay saved and the rest of that method is skipped.
Option Strict Off
Option Explicit On


Partial Module AreaASP

    ''' <summary>
    ''' Form field names and INI key names often differ in underscores. For example, with cntr 3 and
    ''' iArea 2, the form field "startTime3_2" is saved as INI key "startTime32".
    ''' </summary>
    Public Sub AcceptSchedulingTimes(ByVal oRequest As Object, ByVal iArea As Short)
        Const cPROCEDURE As String = "AcceptSchedulingTimes"

        'local Variable dimensions
        Dim response As String
        Dim strSelected As String
        Dim szKey As String
        Dim szValue As String
        Dim cntr As Short
        Dim timeCntr As Short
        Dim cntr2 As Short

        Try
            szKey = "ContinueStartedArea" & iArea
            response = hsForm(oRequest, szKey)
            hs.SaveIniSetting("AREA", szKey, response, "dalraTo.ini")

            szKey = "AreaStartNextTimeOption" & iArea
            strSelected = hsForm(oRequest, szKey)
            hs.SaveIniSetting("AREA", szKey, strSelected, "dalraTo.ini")

            ' Areas whose control strategy ranks below rtiMEASURED keep 24 start slots; all other
            ' areas keep a single slot.
            If RTData.rtiAreaControlStrategy(iArea) < RTData.rtiMEASURED Then
                timeCntr = 24
            Else
                timeCntr = 1
            End If

            For cntr = 1 To timeCntr
                szKey = CStr(cntr) & iArea
                hs.SaveIniSetting("AREA", "startTime" & szKey, hsForm(oRequest, "startTime" & cntr & "_" & iArea), "dalraTo.ini")
                hs.SaveIniSetting("AREA", "DurationTime" & szKey, hsForm(oRequest, "DurationTime" & cntr & "_" & iArea), "dalraTo.ini")
                ' The bias field name has no underscore, unlike the start and duration fields, so
                ' for cntr 3 and area 2 it reads "AreaTimeBias32".
                hs.SaveIniSetting("AREA", "AreaTimeBias" & szKey, hsForm(oRequest, "AreaTimeBias" & cntr & iArea), "dalraTo.ini")
            Next cntr

            ' Copies the start time of the area's current time slot from RTData into the
            ' next-start value.
            RTData.rtiAreaNextStartTime(iArea) = RTData.rtiAreaStartTime(iArea, RTData.rtiAreaTimeSlot(iArea))

            'now read in any don't water times
            cntr = 0 'outerloop count
            ' There are twelve don't-water windows, numbered 0 to 11. Each window has start, end
            ' and two bias values, plus seven day flags.
            Do Until cntr > 11
                szKey = CStr(iArea) & CStr(cntr)
                hs.SaveIniSetting("AREA", "DontWaterHoursStartArea" & szKey, hsForm(oRequest, "DontWaterHoursStartArea_" & szKey), "dalraTo.ini")
                hs.SaveIniSetting("AREA", "DontWaterHoursEndArea" & szKey, hsForm(oRequest, "DontWaterHoursEndArea_" & szKey), "dalraTo.ini")
                hs.SaveIniSetting("AREA", "DontAreaTimeBias" & szKey, hsForm(oRequest, "DontAreaTimeBias" & szKey), "dalraTo.ini")
                hs.SaveIniSetting("AREA", "DontAreaTimeBiasEnd" & szKey, hsForm(oRequest, "DontAreaTimeBiasEnd" & szKey), "dalraTo.ini")

                'now the days part
                cntr2 = 0 'reset for days loop
                Do Until cntr2 > 6
                    ' The day key adds an underscore and the day index. For example, area 2,
                    ' window 5, day 3 gives "DontWaterDaysArea_25_3", and the same string is used
                    ' as both the form field and the INI key.
                    szKey = CStr(iArea) & CStr(cntr) & "_" & CStr(cntr2)
                    szValue = "DontWaterDaysArea_" & szKey
                    ' Only an exact "1" counts as checked. An absent or empty field, or any other
                    ' value, is stored as "0".
                    If hsForm(oRequest, szValue) = "1" Then
                        strSelected = "1"
                    Else
                        strSelected = "0"
                    End If
                    hs.SaveIniSetting("AREA", "DontWaterDaysArea_" & szKey, strSelected, "dalraTo.ini")

                    cntr2 = cntr2 + 1
                Loop 'daily loop
                cntr = cntr + 1
            Loop
        Catch ex As Exception
            ' The exception is logged rather than rethrown, so the caller keeps going even if some
            ' settings were not written.
            hsWritelogEx("dalraTo", cPROCEDURE, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' An empty pump field leaves the stored pump and pump option unchanged. The meter, duration,
    ''' recharge and leak fields are saved either way.
    ''' </summary>
    Public Sub AcceptWaterSupplySelections(ByVal oRequest As Object, ByVal iArea As Short)
        Const cPROCEDURE As String = "AcceptWaterSupplySelections"

        'local variable dimensioning
        Dim response As String
        Dim szKey As String

        Try

            szKey = "PumpName_" & iArea
            response = Trim(hsForm(oRequest, szKey))

            If response <> "" Then
                If Not Rain8InUseDictionary.ContainsKey(response) Then
                    hsWritelogNoBlink("dalraTo", "AcceptAreaChanges Pump " & response & " does not exist in inUse Dictionary")
                ElseIf Rain8DeviceDictionary(Rain8InUseDictionary(response)).InArea >= 0 Then
                    hsWritelogNoBlink("dalraTo", "AcceptAreaChanges Pump " & response & " cannot be selected because it is already being used to control zone " & Rain8InUseDictionary(response))
                Else
                    ' Stores the dictionary entry for the typed name, not the name itself.
                    ' PumpOption is saved only when the pump passes both checks.
                    hs.SaveIniSetting("AREA", "PumpName" & iArea, Rain8InUseDictionary(response), "dalraTo.ini")
                    hs.SaveIniSetting("AREA", "PumpOption" & iArea, hsForm(oRequest, "PumpOption_" & iArea), "dalraTo.ini")
                End If
            End If

            ' These fields are saved whatever happened with the pump name above.
            hs.SaveIniSetting("AREA", "WaterMeterMax" & iArea, hsForm(oRequest, "WaterMeterMax_" & iArea), "dalraTo.ini")
            hs.SaveIniSetting("AREA", "WaterMeter" & iArea, hsForm(oRequest, "WaterMeter" & iArea), "dalraTo.ini")
            hs.SaveIniSetting("AREA", "WaterMeter" & iArea & "Source", hsForm(oRequest, "WaterMeter" & iArea & "Source"), "dalraTo.ini")
            hs.SaveIniSetting("AREA", "MaxOnDuration" & iArea, hsForm(oRequest, "MaxOnDuration" & iArea), "dalraTo.ini")
            hs.SaveIniSetting("AREA", "MinRechargeTime" & iArea, hsForm(oRequest, "MinRechargeTime" & iArea), "dalraTo.ini")
            hs.SaveIniSetting("AREA", "GallonsPerCount" & iArea, hsForm(oRequest, "GallonsPerCount" & iArea), "dalraTo.ini")
            hs.SaveIniSetting("AREA", "LeakDays" & iArea, hsForm(oRequest, "LeakDays" & iArea), "dalraTo.ini")
            hs.SaveIniSetting("AREA", "LeakPercentage" & iArea, hsForm(oRequest, "LeakPercentage" & iArea), "dalraTo.ini")
        Catch ex As Exception
            hsWritelogEx("dalraTo", cPROCEDURE, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Reads twelve monthly percentages and limits each one to 0–100 before saving. If the entered
    ''' values add up to zero, every month is set to 100.
    ''' </summary>
    Public Sub AcceptCalendarSelections(ByVal oRequest As Object, ByVal iArea As Short)
        Const cPROCEDURE As String = "AcceptCalendarSelections"

        Dim cntr As Short
        Dim monthlyPercentage(11) As Short
        Dim strValue As String
        Dim szKey As String
        Dim monthlyPercentTotal As Short

        Try
            'set the monthlyPercentTotal to zero since 
            'we'll calculate that next
            monthlyPercentTotal = 0

            'do the percentages first
            For cntr = 0 To 11
                szKey = "MonthlyPercentage_" & cntr & "_" & iArea
                ' InternationalDecimal's result is converted to Short when it is stored, and that
                ' conversion is implicit because Option Strict is Off.
                monthlyPercentage(cntr) = InternationalDecimal(hsForm(oRequest, szKey))
                ' The total is used only to detect the all-zero case. Mixed signs can also reach
                ' zero: 50 and -50 with the other months at 0 give a total of 0, so all twelve
                ' months become 100.
                monthlyPercentTotal = monthlyPercentTotal + monthlyPercentage(cntr)
            Next

            'now if they should be more than 100% we just fix that
            For cntr = 0 To 11
                ' Worked case with a nonzero total: entries of 120, -5 and 60 are saved as "100",
                ' "0" and "60".
                If monthlyPercentTotal = 0 Then
                    'they gotta chose something
                    strValue = "100"
                ElseIf monthlyPercentage(cntr) > 100 Then
                    strValue = "100"
                ElseIf monthlyPercentage(cntr) < 0 Then
                    strValue = "0"
                Else
                    strValue = CStr(monthlyPercentage(cntr))
                End If

                ' The INI key drops the first underscore of the form name, so month 3 of area 2 is
                ' read from "MonthlyPercentage_3_2" and saved as "MonthlyPercentage3_2".
                hs.SaveIniSetting("AREA", "MonthlyPercentage" & cntr & "_" & iArea, strValue, "dalraTo.ini")
            Next cntr

        Catch ex As Exception
            hsWritelogEx("dalraTo", cPROCEDURE, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Saves the per-area day limits, weather inhibits, daily water-use limit, virtual-device
    ''' inhibit and three forecast rule sets.
    ''' </summary>
    Public Sub AcceptAreaDailyLimits(ByVal oRequest As Object, ByVal iArea As Short)
        Const cPROCEDURE As String = "AcceptAreaDailyLimits"

        Dim i As Short
        Dim szIndex As String
        Dim szIndexOne As String
        Dim szValue As String

        Try
            szIndex = CStr(iArea)
            hs.SaveIniSetting("AREA", "MaxDaysArea" & szIndex, hsForm(oRequest, "MaxDaysArea_" & szIndex), "dalraTo.ini")
            hs.SaveIniSetting("AREA", "MinDaysArea" & szIndex, hsForm(oRequest, "MinDaysArea_" & szIndex), "dalraTo.ini")
            hs.SaveIniSetting("AREA", "DontWindSpeedArea" & szIndex, hsForm(oRequest, "DontWindSpeedArea" & szIndex), "dalraTo.ini")
            hs.SaveIniSetting("AREA", "DontWindMinutesArea" & szIndex, hsForm(oRequest, "DontWindMinutesArea" & szIndex), "dalraTo.ini")
            hs.SaveIniSetting("AREA", "DontTemperatureArea" & szIndex, hsForm(oRequest, "DontTemperatureArea" & szIndex), "dalraTo.ini")
            hs.SaveIniSetting("AREA", "DontOddDaysArea" & szIndex, hsForm(oRequest, "DontOddDaysArea" & szIndex), "dalraTo.ini")
            hs.SaveIniSetting("AREA", "DontEvenDaysArea" & szIndex, hsForm(oRequest, "DontEvenDaysArea" & szIndex), "dalraTo.ini")
            hs.SaveIniSetting("AREA", "CarryoverArea" & szIndex, hsForm(oRequest, "CarryoverArea" & szIndex), "dalraTo.ini")
            hs.SaveIniSetting("AREA", "AreaAllowTomorrowInhibit" & szIndex, hsForm(oRequest, "AreaAllowTomorrowInhibit" & szIndex), "dalraTo.ini")
            hs.SaveIniSetting("AREA", "AreaOversaturationAccounting" & szIndex, hsForm(oRequest, "AreaOversaturationAccounting" & szIndex), "dalraTo.ini")

            'now for some Daily Water Limits
            hs.SaveIniSetting("AREA", "WaterUseLimit" & szIndex & "Option", hsForm(oRequest, "WaterUseLimit" & szIndex & "Option"), "dalraTo.ini")
            hs.SaveIniSetting("AREA", "WaterUseLimit" & szIndex, hsForm(oRequest, "WaterUseLimit" & szIndex), "dalraTo.ini")

            'time to save the Virtual device stuff
            hs.SaveIniSetting("AREA", "VirtualDeviceEnableOption" & szIndex, hsForm(oRequest, "VirtualDeviceEnableOption" & szIndex), "dalraTo.ini")
            hs.SaveIniSetting("AREA", "DontVirtualDevice" & szIndex, hsForm(oRequest, "DontVirtualDevice" & szIndex), "dalraTo.ini")
            hs.SaveIniSetting("AREA", "DontVirtualDevice" & szIndex & "Source", hsForm(oRequest, "DontVirtualDevice" & szIndex & "Source"), "dalraTo.ini")

            ' There are three forecast rule sets, indexed 0 to 2. The key puts the set index
            ' before the area number, so set 1 of area 2 becomes "...12".
            For i = 0 To 2
                szIndexOne = CStr(i)

                ' Set 2 has no ForecastWithinDays value. Only sets 0 and 1 store one.
                If i <> 2 Then
                    hs.SaveIniSetting("AREA", "ForecastWithinDays" & szIndexOne & szIndex, hsForm(oRequest, "ForecastWithinDays_" & szIndexOne & szIndex), "dalraTo.ini")
                End If

                szValue = hsForm(oRequest, "ForecastForInches_" & szIndexOne & szIndex)

                ' When rtsWeatherSource is "2", the inches value is scaled by 100 and rounded, so
                ' "0.25" is stored as "25". An empty field is stored empty and is not turned into
                ' "0".
                If rtsWeatherSource = "2" And szValue <> "" Then
                    szValue = CStr(Math.Round(Val(szValue) * 100))
                End If

                hs.SaveIniSetting("AREA", "ForecastForInches" & szIndexOne & szIndex, szValue, "dalraTo.ini")
                hs.SaveIniSetting("AREA", "ForecastWithin" & szIndexOne & szIndex, hsForm(oRequest, "ForecastWithin_" & szIndexOne & szIndex), "dalraTo.ini")
            Next i

        Catch ex As Exception
            hsWritelogEx("dalraTo", cPROCEDURE, ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Follows the same name lookup as the pump in AcceptWaterSupplySelections, but without the
    ''' InArea check, so a device already used elsewhere can still be stored.
    ''' </summary>
    Public Sub AcceptFertigationSelections(ByVal oRequest As Object, ByVal iArea As Short)
        Const cPROCEDURE As String = "AcceptFertigationSelections"

        'local variable dimensioning
        Dim response As String
        Dim szKey As String

        Try
            szKey = "FertName_" & iArea
            response = Trim(hsForm(oRequest, szKey))

            ' An empty fertigation name leaves the stored FertName unchanged. An unknown name is
            ' only logged.
            If response <> "" Then
                If Not Rain8InUseDictionary.ContainsKey(response) Then
                    hsWritelog("dalraTo", "AcceptAreaChanges Fertigation " & response & " does not exist in inUse Dictionary")
                Else
                    hs.SaveIniSetting("AREA", "FertName" & iArea, Rain8InUseDictionary(response), "dalraTo.ini")
                End If
            End If

            ' The control and meter fields are saved regardless of whether the name lookup
            ' succeeded.
            hs.SaveIniSetting("AREA", "FertControl" & iArea, hsForm(oRequest, "FertControl_" & iArea), "dalraTo.ini")
            hs.SaveIniSetting("AREA", "FertMeter" & iArea, hsForm(oRequest, "FertMeter" & iArea), "dalraTo.ini")
            hs.SaveIniSetting("AREA", "FertMeter" & iArea & "Source", hsForm(oRequest, "FertMeter" & iArea & "Source"), "dalraTo.ini")
        Catch ex As Exception
            hsWritelogEx("dalraTo", cPROCEDURE, ex.Message)
        End Try
    End Sub

End Module
