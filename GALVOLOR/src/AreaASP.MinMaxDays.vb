' Renders one area's restrictions and carryover settings as an HTML table and appends it to the
' caller's FastString. The area index is the suffix of every settings key and form field name, and
' plus one it is the displayed area number. Each control is prefilled by reading its key from the
' AREA section of dalraTo.ini. The table is skipped when rtiVersion is 0 or 1, and unit labels
' follow the rtb metric flags and the weather source. Rows alternate between a header row and a
' control row, each separated by "</tr><tr>", so the final "</tr></table>" closes whichever row
' was opened last.
Imports System.Dynamic


Partial Module AreaASP
    ''' <summary>
    ''' Appends this area's restrictions and carryover section to fs, with every field prefilled
    ''' from dalraTo.ini. Nothing is written when rtiVersion is 0 or 1. Exceptions are
    ''' logged and not rethrown, so fs keeps whatever was added before the failure.
    ''' </summary>
    Public Sub AddMinMaxDays(ByRef fs As FastString, ByVal iArea As Short)
        ' sCheckedOdd and sCheckedEven are reused for every checkbox and radio pair below, holding
        ' either " checked" or an empty string. After the even/odd row they just mean the first
        ' and second control of a pair, so each section sets both before use.
        Dim sCheckedOdd As String
        Dim sCheckedEven As String
        Dim sArea As String
        Dim iSource As Short
        ' sResult holds the labels for the two inhibit radio buttons; the code reads indexes 0 and
        ' 1, so DiscreteInputLabel must return at least two entries.
        Dim sResult() As String
        Dim bEnableOptions As Boolean
        Dim sMetric As String
        Dim sMetricRain As String
        Dim sInches As String
        Dim sInches0 As String
        Dim sPoP As String


        Try

            ' iArea is zero-based: for iArea 0 the keys and field names end in "0" while the
            ' header reads "Area 1".
            sArea = CStr(iArea)

            ' Versions 0 and 1 disable the section entirely; any other value, including a negative
            ' one, enables it.
            Select Case (rtiVersion)
                Case 0, 1
                    bEnableOptions = False
                Case Else
                    bEnableOptions = True
            End Select


            If Not bEnableOptions Then
                ' Returning here leaves fs exactly as the caller passed it, with no empty table.
                Exit Sub    'we only use this if options enabled
            End If

            ' The borderless table holding a non-breaking space only adds spacing before the area
            ' table, whose width comes from gTableWidth.
            fs.Add("<table border='0'>&nbsp;</table><Table width='" & gTableWidth & "' border='5' frame='box'><tr>")

            ' The header's colspan of "2" sets a two-column grid; every later row holds either two
            ' single-column cells or one double-column cell.
            fs.Add(FormatCell("Area " & CStr(iArea + 1) & " Restrictions and Carryover", gAreaHeader, "2", "Center"))   'header for area
            fs.Add("</tr><tr>")

            '
            ' Freeze Min and Max Days 
            '
            fs.Add(FormatCell("Minimum Days between Watering&nbsp;<input type='text' size='2' name='MinDaysArea_" & sArea & "' value='" & hs.GetIniSetting("AREA", "MinDaysArea" & sArea, "", "dalraTo.ini") & "'>", TABLEROWODD, "1", "Center"))	'color for area
            ' The form field names carry an underscore ("MaxDaysArea_0") while the ini keys do not
            ' ("MaxDaysArea0"), so anything that maps posted values back to keys must allow for
            ' the difference.
            fs.Add(FormatCell("Maximum Days without Watering&nbsp;<input type='text' size='2' name='MaxDaysArea_" & sArea & "' value='" & hs.GetIniSetting("AREA", "MaxDaysArea" & sArea, "", "dalraTo.ini") & "'>", TABLEROWODD, "1", "Center"))  'color for area

            If rtiVersion <> 0 Then

                'Don't with Wind
                If rtbMetricWind Then
                    ' Only the unit label follows rtbMetricWind; the stored speed is shown as it
                    ' is, with no conversion.
                    sMetric = "kph"
                Else
                    sMetric = "mph"
                End If

                With fs

                    .Add("</tr><tr>")
                    .Add(FormatCell("Don't with Wind", gAreaHeader, "1", "Center"))
                    .Add(FormatCell("Don't with Temperature", gAreaHeader, "1", "Center"))

                    .Add("</tr><tr>")
                    ' The minutes field passes 20 to GetIniNumber in the position where the
                    ' GetIniSetting calls pass their default, so a fresh area shows 20 minutes
                    ' while the speed field stays blank.
                    .Add(FormatCell("Speed Above&nbsp;<input type='text' size='3' name='DontWindSpeedArea" & sArea & "' value='" & hs.GetIniSetting("AREA", "DontWindSpeedArea" & sArea, "", "dalraTo.ini") & "'>&nbsp;" & sMetric & "&nbsp;&nbsp;for&nbsp;<input type='text' size='3' name='DontWindMinutesArea" & sArea & "' value='" & GetIniNumber("DontWindMinutesArea" & sArea, 20, "AREA") & "'>&nbsp;mins", TABLEROWODD, "1", "Center"))	'color for area
                    'Don't with Temperature
                    If rtbMetricTemp Then
                        ' sMetric is reused for the temperature unit, so it must be reassigned
                        ' only after the wind cell has been added, as it is here.
                        sMetric = "C"
                    Else
                        sMetric = "F"
                    End If

                    .Add(FormatCell("Below Average of&nbsp;<input type='text' size='2' name='DontTemperatureArea" & sArea & "' value='" & hs.GetIniSetting("AREA", "DontTemperatureArea" & sArea, "", "dalraTo.ini") & "'>&nbsp;" & sMetric, TABLEROWODD, "1", "Center"))	'color for area

                    'Don't odd even days
                    .Add("</tr><tr>")
                    .Add(FormatCell("Don't Even-Odd Days", gAreaHeader, "1", "Center"))
                    .Add(FormatCell("&nbsp;", gAreaHeader, "1", "Center"))

                    .Add("</tr><tr>")
                    ' Any non-empty stored value checks the box, not only "1".
                    If (hs.GetIniSetting("AREA", "DontOddDaysArea" + sArea, "", "dalraTo.ini") <> "") Then
                        sCheckedOdd = " checked"
                    Else
                        sCheckedOdd = ""
                    End If

                    If (hs.GetIniSetting("AREA", "DontEvenDaysArea" + sArea, "", "dalraTo.ini") <> "") Then
                        sCheckedEven = " checked"
                    Else
                        sCheckedEven = ""
                    End If
                    .Add(FormatCell("Not on Odd Days<input type='checkbox' value='1' name='DontOddDaysArea" & sArea & "'" & sCheckedOdd & ">&nbsp;&nbsp;Not on Even Days&nbsp;<input type='checkbox' value='1' name='DontEvenDaysArea" & sArea & "'" & sCheckedEven & ">", TABLEROWODD, "1", "Center"))
                    .Add(FormatCell("&nbsp;", TABLEROWODD, "1", "Center"))

                    .Add("</tr><tr>")
                    .Add(FormatCell("Don't with External Inhibit", gAreaHeader, "2", "Center"))
                    .Add("</tr><tr>")
                    ' Only an exact "1" selects the second radio; a missing key defaults to "0",
                    ' so the first radio, labelled with sResult(0), is selected by default.
                    If (hs.GetIniSetting("AREA", "VirtualDeviceEnableOption" + sArea, "0", "dalraTo.ini") = "1") Then
                        sCheckedEven = " checked"
                        sCheckedOdd = ""
                    Else
                        sCheckedOdd = " checked"
                        sCheckedEven = ""
                    End If
                    ' Double quotes are stripped before Val parses the number, so a quoted 3
                    ' yields 3, while a missing or non-numeric value yields 0; the Double result
                    ' is narrowed into the Short iSource.
                    iSource = Val(Replace(hs.GetIniSetting("AREA", "DontVirtualDevice" + sArea + "Source", "", "dalraTo.ini"), """", ""))
                    sResult = DiscreteInputLabel(iSource)    'pass serial or 12.1 DI term
                    ' The input selector is built from the source number and the stored device
                    ' value with quotes stripped, followed by the two radios that choose which
                    ' label counts as the inhibit state.
                    .Add(FormatCell(AddInputControlOption("DontVirtualDevice" + sArea, iSource, Replace(hs.GetIniSetting("AREA", "DontVirtualDevice" + sArea, "", "dalraTo.ini"), """", "")) & _
                         "<br><input type='radio' value='0' name='VirtualDeviceEnableOption" & sArea & "'" & sCheckedOdd & ">&nbsp;" & sResult(0) & " = Inhibit&nbsp;&nbsp;&nbsp;&nbsp;" & _
                         "<input type='radio' value='1' name='VirtualDeviceEnableOption" & sArea & "'" & sCheckedEven & ">&nbsp;" & sResult(1) & " = Inhibit", TABLEROWODD, "2", "Center"))
                    .Add("</tr><tr>")


                    .Add(FormatCell("Don't with Precipitation Forecast and Actual", gAreaHeader, "2", "Center"))

                    .Add("</tr><tr>")
                    If (hs.GetIniSetting("AREA", "ForecastWithin0" + sArea, "", "dalraTo.ini") <> "") Then
                        sCheckedOdd = " checked"
                    Else
                        sCheckedOdd = ""
                    End If

                    If (hs.GetIniSetting("AREA", "ForecastFor0" + sArea, "", "dalraTo.ini") <> "") Then
                        sCheckedEven = " checked"
                    Else
                        sCheckedEven = ""
                    End If

                    ' rtbMetricRain picks only the unit word shown after the amount fields; the
                    ' stored amounts are not converted.
                    If rtbMetricRain Then
                        sMetricRain = "Millimeters"
                    Else
                        sMetricRain = "Inches"
                    End If


                    sInches0 = hs.GetIniSetting("AREA", "ForecastForInches0" + sArea, "", "dalraTo.ini")
                    ' With weather source "2" the amounts are stored scaled by 100 and the first
                    ' row is labelled as a forecast amount; otherwise it is labelled as a
                    ' probability percentage and shown unscaled.
                    If rtsWeatherSource = "2" Then
                        sPoP = "Forecast " & sMetricRain
                        If (sInches0 <> "") Then
                            ' For example, a stored "125" becomes 1.25 and "7" becomes 0.07, and
                            ' the rounded Double is converted back to a string implicitly. An
                            ' empty value is left empty, so the field stays blank instead of
                            ' showing 0.
                            sInches0 = Math.Round(Val(sInches0) / 100, 2)
                        End If
                    Else
                        sPoP = "Percent Probability"
                    End If

                    ' The look-ahead row shows a day count (GetIniNumber is passed 1) and the
                    ' amount labelled with sPoP; as elsewhere, the form names put an underscore
                    ' before the index while the ini keys do not.
                    .Add(FormatCell("<input type='checkbox' value='1' name='ForecastWithin_0" & sArea & "'" & sCheckedOdd & ">Within Next&nbsp;<input type='text' size='3' name='ForecastWithinDays_0" & _
                                    sArea & "' value='" & GetIniNumber("ForecastWithinDays0" + sArea, 1, "AREA") & "'>&nbsp;Days&nbsp;&nbsp; With&nbsp;<input type='text' size='3' name='ForecastForInches_0" & _
                                    sArea & "' value='" & sInches0 & "'>&nbsp;" & sPoP, TABLEROWODD, "2", "Left"))

                    .Add("</tr><tr>")
                    If (hs.GetIniSetting("AREA", "ForecastWithin1" + sArea, "", "dalraTo.ini") <> "") Then
                        sCheckedOdd = " checked"
                    Else
                        sCheckedOdd = ""
                    End If

                    If (hs.GetIniSetting("AREA", "ForecastFor1" + sArea, "", "dalraTo.ini") <> "") Then
                        sCheckedEven = " checked"
                    Else
                        sCheckedEven = ""
                    End If
                    ' This amount is rescaled under the same weather-source rule as sInches0, but
                    ' its label is always sMetricRain whatever the source.
                    sInches = hs.GetIniSetting("AREA", "ForecastForInches1" + sArea, "", "dalraTo.ini")
                    If rtsWeatherSource = "2" Then
                        If (sInches <> "") Then
                            sInches = Math.Round(Val(sInches) / 100, 2)
                        End If
                    End If

                    .Add(FormatCell("<input type='checkbox' value='1' name='ForecastWithin_1" & sArea & "'" & sCheckedOdd & ">Within Prior&nbsp;<input type='text' size='3' name='ForecastWithinDays_1" & _
                                    sArea & "' value='" & GetIniNumber("ForecastWithinDays1" + sArea, 1, "AREA") & "'>&nbsp;Days&nbsp;&nbsp; For&nbsp;&nbsp;&nbsp;<input type='text' size='3' name='ForecastForInches_1" & _
                                    sArea & "' value='" & sInches & "'>&nbsp;" & sMetricRain, TABLEROWODD, "2", "Left"))

                    .Add("</tr><tr>")
                    If (hs.GetIniSetting("AREA", "ForecastWithin2" + sArea, "", "dalraTo.ini") <> "") Then
                        sCheckedOdd = " checked"
                    Else
                        sCheckedOdd = ""
                    End If
                    ' sInches is read again here, so the value scaled for the prior-days row never
                    ' carries into the today row.
                    sInches = hs.GetIniSetting("AREA", "ForecastForInches2" + sArea, "", "dalraTo.ini")
                    If rtsWeatherSource = "2" Then
                        If (sInches <> "") Then
                            sInches = Math.Round(Val(sInches) / 100, 2)
                        End If
                    End If
                    .Add(FormatCell("<input type='checkbox' value='1' name='ForecastWithin_2" & sArea & "'" & sCheckedOdd & ">On Today" & _
                                    "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp; For&nbsp;&nbsp;<input type='text' size='3' name='ForecastForInches_2" & _
                                    sArea & "' value='" & sInches & "'>&nbsp;" & sMetricRain, TABLEROWODD, "2", "Left"))

                    .Add("</tr><tr>")
                    .Add(FormatCell("Don't when Water Comsumption Exceeds Limit", gAreaHeader, "2", "Center"))
                    .Add("</tr><tr>")
                    ' This option defaults to "0" when missing, and CStr(iArea) gives the same
                    ' suffix as sArea.
                    iSource = Val(Replace(hs.GetIniSetting("AREA", "WaterUseLimit" + CStr(iArea) + "Option", "0", "dalraTo.ini"), """", ""))
                    .Add(FormatCell(AddWaterUseLimitOption("WaterUseLimit" + CStr(iArea), iSource, Replace(hs.GetIniSetting("AREA", "WaterUseLimit" + CStr(iArea), "", "dalraTo.ini"), """", "")), TABLEROWODD, "2", "Center"))


                    ' Schedule Carryover Next Day
                    '
                    .Add("</tr><tr>")
                    .Add(FormatCell("Scheduling Carryover to Next Day", gAreaHeader, "2", "Center"))
                    .Add("</tr><tr>")
                    ' A missing key defaults to "0", which selects "Do not allow scheduling
                    ' carryover".
                    If (hs.GetIniSetting("AREA", "CarryoverArea" & sArea, "0", "dalraTo.ini") = "1") Then
                        sCheckedEven = " checked"
                        sCheckedOdd = ""
                    Else
                        sCheckedEven = ""
                        sCheckedOdd = " checked"
                    End If
                    .Add(FormatCell("<input type='radio' name='CarryoverArea" & sArea & "' value='0' " & sCheckedOdd & ">&nbsp;Do not allow scheduling carryover&nbsp;&nbsp;&nbsp;" & _
                    "<input type='radio' name='CarryoverArea" & sArea & "' value='1' " & sCheckedEven & ">&nbsp;Schedule zones next day when not completed", TABLEROWODD, "2", _
                                    "Center"))

                    '
                    ' Inhibit Today and Tomorrow Do Not Allow Settings
                    '
                    .Add("</tr><tr>")
                    .Add(FormatCell("Operation of Inhibit Tomorrow and Inhibit Today for this Area", gAreaHeader, "2", "Center"))
                    .Add("</tr><tr>")
                    ' Unlike the other radio pairs, any stored value other than "0" selects "Do
                    ' not run this area when inhibit active"; only "0" or a missing key selects
                    ' running through inhibits.
                    If Not (hs.GetIniSetting("AREA", "AreaAllowTomorrowInhibit" + sArea, "0", "dalraTo.ini") = "0") Then
                        sCheckedEven = " checked"
                        sCheckedOdd = ""
                    Else
                        sCheckedEven = ""
                        sCheckedOdd = " checked"
                    End If
                    .Add(FormatCell("<input type='radio' name='AreaAllowTomorrowInhibit" & sArea & "' value='0' " & sCheckedOdd & ">&nbsp;Run this area even when inhibits active&nbsp;&nbsp;&nbsp;" & _
                    "<input type='radio' name='AreaAllowTomorrowInhibit" & sArea & "' value='1' " & sCheckedEven & ">&nbsp;Do not run this area when inhibit active", TABLEROWODD, "2", _
                                    "Center"))


                    '
                    ' Soil Moisture Oversaturation Accounting
                    ' 
                    .Add("</tr><tr>")
                    .Add(FormatCell("Soil Moisture Accounting when Soil Oversaturates", gAreaHeader, "2", "Center"))
                    .Add("</tr><tr>")
                    ' Only "1" selects the 200% control option; anything else, including a missing
                    ' key, selects the 100% one.
                    If (hs.GetIniSetting("AREA", "AreaOversaturationAccounting" + sArea, "0", "dalraTo.ini") = "1") Then
                        sCheckedEven = " checked"
                        sCheckedOdd = ""
                    Else
                        sCheckedEven = ""
                        sCheckedOdd = " checked"
                    End If
                    .Add(FormatCell("<input type='radio' name='AreaOversaturationAccounting" & sArea & "' value='0' " & sCheckedOdd & ">&nbsp;Increase up to 200%, control 100% to 0%&nbsp;&nbsp;&nbsp;" & _
                                    "<input type='radio' name='AreaOversaturationAccounting" & sArea & "' value='1' " & sCheckedEven & ">&nbsp;Increase up to 200%, control 200% to 0%", TABLEROWODD, "2", _
                                    "Center"))

                End With

            End If

            ' This closes the last opened row and the area table; it is reached only when the
            ' section is enabled and no exception occurred.
            fs.Add("</tr></table>")


        Catch ex As Exception
            ' Errors are logged under "dalraTo" and the method returns normally, so fs may hold a
            ' partly built table without its closing tags.
            hsWritelogEx("dalraTo", "AddMinMaxDays", ex.Message)
        End Try
    End Sub

End Module
