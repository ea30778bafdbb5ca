' Builds HTML fragments for one irrigation area's settings page. Two routines each append a
' bordered table to the shared FastString: one for the pump, water meter and leak settings, and
' one for fertigation. Each reads current values from the AREA section of dalraTo.ini, keyed by
' setting name plus the area index. Which rows appear depends on RTData.rtiVersion, expert mode
' and whether the matching interview step is done. Field names carry the same area index, so
' posted values line up with the ini keys. Exceptions are logged, not raised, so a failure part
' way through can leave an unfinished table in fs.
Partial Module AreaASP

    Public Sub AddPump(ByRef fs As FastString, ByVal iArea As Short)
        Dim EnablePump As Boolean
        Dim strUnits As String
        Try

            If RTData.rtbExpertMode Then
                EnablePump = True
            Else
                ' Outside expert mode, the pump section shows if a pump name or water meter is set
                ' for this area, or if interview 20 is not done. Otherwise only hidden fields are
                ' written. With Or, all three conditions are evaluated.
                EnablePump = GlobalData.hs.GetIniSetting("AREA", "PumpName" & iArea, , "dalraTo.ini") <> "" Or GlobalData.hs.GetIniSetting("AREA", "WaterMeter" & iArea, , "dalraTo.ini") <> "" Or Not InterviewBoolean("InterviewDone" & 20)
            End If
            If EnablePump = False Then
                ' When the section is hidden, the stored meter and max-flow values still go out as
                ' hidden inputs, so the form carries them back unchanged. The names match the
                ' visible fields written further down.
                fs.Add("<input type='hidden' name='WaterMeter" & iArea & "' value='" & System.Net.WebUtility.HtmlEncode(GlobalData.hs.GetIniSetting("AREA", "WaterMeter" & iArea, , "dalraTo.ini")) & "'>")
                fs.Add("<input type='hidden' name='WaterMeterMax_" & iArea & "' value='" & System.Net.WebUtility.HtmlEncode(GlobalData.hs.GetIniSetting("AREA", "WaterMeterMax" & iArea, , "dalraTo.ini")) & "'>")
            Else
                ' Only the label text changes here. Stored numbers are shown as entered and are
                ' not converted.
                If RTData.rtbMetricRain Then
                    strUnits = "liters"
                Else
                    strUnits = "gallons"
                End If
                fs.Add("<table border='0'>&nbsp;</table><Table width='" & GlobalData.gTableWidth & "' border='5' frame='box'><tr>")
                ' Versions 0 and 1 get a single pump-valve header. Later versions get a
                ' four-column "Water Supply" header above valve and max-flow headings. Labels are
                ' one-based, so iArea 0 shows "Area 1".
                If RTData.rtiVersion = 0 Or RTData.rtiVersion = 1 Then
                    fs.Add(FormatCell("Area " & iArea + 1 & " Pump Control Valve", GlobalData.gAreaHeader, "1", "Center"))
                Else
                    fs.Add(FormatCell("Area " & iArea + 1 & " Water Supply", GlobalData.gAreaHeader, "4", "Center"))
                    fs.Add("</tr><tr>")
                    fs.Add(FormatCell("Area " & iArea + 1 & " Pump Control Valve", GlobalData.gAreaHeader, "2", "Center"))
                    fs.Add(FormatCell("Max Flow per Day", GlobalData.gAreaHeader, "2", "Center"))
                End If
                fs.Add("</tr><tr>")

                ' The pump pulldown is followed by the slave-valve display in the same cell.
                fs.Add(FormatCell(AddPulldown(iArea, "PumpName", 1) & ShowSlaveValve(iArea), GlobalData.TABLEROWODD, "1", "Center"))
                If RTData.rtiVersion = 0 Or RTData.rtiVersion = 1 Then
                    fs.Add("<input type='hidden' name='PumpOption_0' value='0'>")
                Else
                    fs.Add(FormatCell(ShowPumpOption(iArea), GlobalData.TABLEROWODD, "1", "Left"))
                    If RTData.rtiVersion = 1 Then
                        fs.Add(FormatCell("&nbsp;", GlobalData.TABLEROWODD, "1", "Left"))
                    Else
                        ' The max-flow input spans two columns, which fills out the four-column
                        ' row after the pulldown and pump-option cells.
                        fs.Add(FormatCell("<input type='text' size='4' name='WaterMeterMax_" & iArea & "' value='" & System.Net.WebUtility.HtmlEncode(GlobalData.hs.GetIniSetting("AREA", "WaterMeterMax" & iArea, , "dalraTo.ini")) & "'>&nbsp;" & strUnits, GlobalData.TABLEROWODD, "2", "Center"))
                        fs.Add("</tr><tr>")
                        fs.Add(FormatCell("Well or Water Storage Discharge and Recharge Times", GlobalData.gAreaHeader, "4", "Center"))
                        fs.Add("</tr><tr>")
                        fs.Add(FormatCell("Maximum continuous ON duration&nbsp;<input type='text' size='2' name='MaxOnDuration" & iArea & "' value='" & System.Net.WebUtility.HtmlEncode(GlobalData.hs.GetIniSetting("AREA", "MaxOnDuration" & iArea, , "dalraTo.ini")) & "'>&nbsp;minutes", GlobalData.TABLEROWODD, "1", "Center"))
                        fs.Add(FormatCell("Minimum recharge time&nbsp;<input type='text' size='2' name='MinRechargeTime" & iArea & "' value='" & System.Net.WebUtility.HtmlEncode(GlobalData.hs.GetIniSetting("AREA", "MinRechargeTime" & iArea, , "dalraTo.ini")) & "'>&nbsp;minutes", GlobalData.TABLEROWODD, "3", "Center"))
                        fs.Add("</tr><tr>")
                        fs.Add(FormatCell("Area " & iArea + 1 & " Flow Volume Meter Source", GlobalData.gAreaHeader, "4", "Center"))
                        fs.Add("</tr><tr>")
                        ' Double quotes are stripped from the stored source setting. Val then
                        ' reads its leading number, which is 0 for an empty or non-numeric string,
                        ' and CShort narrows it. For example, "3" becomes 3. The meter name is
                        ' stripped of quotes the same way.
                        fs.Add(FormatCell(AddInputControlOption("WaterMeter" & iArea, CShort(Val(Replace(GlobalData.hs.GetIniSetting("AREA", "WaterMeter" & iArea & "Source", , "dalraTo.ini"), Chr(34), ""))), Replace(GlobalData.hs.GetIniSetting("AREA", "WaterMeter" & iArea, , "dalraTo.ini"), Chr(34), "")) & "<br>" & strUnits & " per Count&nbsp;<input type='text' size='2' name='GallonsPerCount" & iArea & "' value='" & System.Net.WebUtility.HtmlEncode(GlobalData.hs.GetIniSetting("AREA", "GallonsPerCount" & iArea, , "dalraTo.ini")) & "'>", GlobalData.TABLEROWODD, "4", "Center"))
                        fs.Add("</tr><tr>")
                        fs.Add(FormatCell("Area " & iArea + 1 & " Water Leak Monitoring", GlobalData.gAreaHeader, "4", "Center"))
                        fs.Add("</tr><tr>")
                        ' If the keys are missing, leak monitoring defaults to a 90-day averaging
                        ' period and a 30 percent overage threshold.
                        fs.Add(FormatCell("Period to establish average use&nbsp;<input type='text' size='1' name='LeakDays" & iArea & "' value='" & System.Net.WebUtility.HtmlEncode(GlobalData.hs.GetIniSetting("AREA", "LeakDays" & iArea, "90", "dalraTo.ini")) & "'>&nbsp;days", GlobalData.TABLEROWODD, "1", "Center"))
                        fs.Add(FormatCell("Overage percentage for notification&nbsp;<input type='text' size='1' name='LeakPercentage" & iArea & "' value='" & System.Net.WebUtility.HtmlEncode(GlobalData.hs.GetIniSetting("AREA", "LeakPercentage" & iArea, "30", "dalraTo.ini")) & "'>&nbsp;%", GlobalData.TABLEROWODD, "3", "Center"))
                    End If
                End If

                ' This closes the last open row and the table for every version branch.
                fs.Add("</tr></table>")
            End If
        Catch ex As Exception
            ' Only the exception message is logged. Any HTML already added to fs stays there.
            hsWritelogEx("dalraTo", "AddPump", ex.Message)
        End Try
    End Sub

    Public Sub AddFert(ByRef fs As FastString, ByVal iArea As Short)
        Dim EnableFert As Boolean
        Dim strNoDisplay, strDisplay As String
        Try

            ' Fertigation is never shown for versions 0 and 1. Otherwise, expert mode or an
            ' unfinished interview 21 forces it on. After that, it shows only when a fertigation
            ' valve name is stored for the area. Exiting early leaves fs untouched.
            If RTData.rtiVersion = 0 Or RTData.rtiVersion = 1 Then
                EnableFert = False
            ElseIf RTData.rtbExpertMode Then
                EnableFert = True
            ElseIf InterviewBoolean("InterviewDone" & 21) = False Then
                EnableFert = True
            Else
                EnableFert = GlobalData.hs.GetIniSetting("AREA", "FertName" & iArea, , "dalraTo.ini") <> ""
            End If
            If Not EnableFert Then
                Exit Sub
            End If
            With fs
                .Add("<table border='0'>&nbsp;</table><Table width='" & GlobalData.gTableWidth & "' border='5' frame='box'><tr>")
                .Add(FormatCell("Area " & iArea + 1 & " Fertigation", GlobalData.gAreaHeader, "2", "Center"))
                .Add("</tr><tr>")
                .Add(FormatCell("Area " & iArea + 1 & " Fertigation Control Valve", GlobalData.gAreaHeader, "1", "Center"))
                .Add(FormatCell("Area " & iArea + 1 & " Fertigation Control", GlobalData.gAreaHeader, "1", "Center"))
                .Add("</tr><tr>")
                .Add(FormatCell(AddPulldown(iArea, "FertName", 2), GlobalData.TABLEROWODD, "1", "Center"))
                ' The radio buttons are preselected from FertControl. Only "1" checks Variable
                ' Rate; any other value, including the missing-key default "0", checks Fixed Rate.
                If GlobalData.hs.GetIniSetting("AREA", "FertControl" & iArea, "0", "dalraTo.ini") = "1" Then
                    strNoDisplay = ""
                    strDisplay = " checked"
                Else
                    strNoDisplay = " checked"
                    strDisplay = ""
                End If
                .Add(FormatCell("<input type='radio' value='0' name='FertControl_" & iArea & "'" & strNoDisplay & ">&nbsp;Fixed Rate&nbsp;&nbsp;&nbsp;<input type='radio' value='1' name='FertControl_" & iArea & "'" & strDisplay & ">&nbsp;Variable Rate", GlobalData.TABLEROWODD, "1", "Center"))
                .Add("</tr><tr>")
                .Add(FormatCell("Area " & iArea + 1 & " Fertigation Instrumentation Source", GlobalData.gAreaHeader, "2", "Center"))
                .Add("</tr><tr>")
                ' The instrumentation source is parsed the same way as the pump's flow meter
                ' source: quotes are stripped, Val reads the number, and CShort narrows it.
                .Add(FormatCell(AddInputControlOption("FertMeter" & iArea, CShort(Val(Replace(GlobalData.hs.GetIniSetting("AREA", "FertMeter" & iArea & "Source", , "dalraTo.ini"), Chr(34), ""))), Replace(GlobalData.hs.GetIniSetting("AREA", "FertMeter" & iArea, , "dalraTo.ini"), Chr(34), "")) & "<br>", GlobalData.TABLEROWODD, "2", "Center"))
                .Add("</tr><tr>")
                .Add("</tr></table>")
            End With
        Catch ex As Exception
            ' Errors are logged under this routine's name and are not rethrown to the page
            ' builder.
            hsWritelogEx("dalraTo", "AddFert", ex.Message)
        End Try
    End Sub

End Module
