' Builds the HTML for one area's inhibit-times section of a settings page and appends it to the
' caller's FastString. Saved choices are read from dalraTo.ini through hs.GetIniSetting, and the
' matching radio buttons and checkboxes are marked checked. It writes a header, an action selector
' for an area that is already running, and up to twelve inhibit rows. The day checkboxes, bias
' selectors and computed times appear only when RTData.rtiVersion is 2. Versions 0 and 1 write
' nothing, and any exception is logged instead of being passed to the caller.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic.DateAndTime
Partial Module AreaASP

    ''' <summary>
    ''' Output accumulates in fs, which the caller passes in. iArea is zero-based, because the
    ''' header shows iArea + 1.
    ''' </summary>
    Sub AddInhibitTimes(ByRef fs As FastString, ByVal iArea As Short)
        Dim sDays() As String
        Dim bEvenRow As Boolean
        Dim s As Short
        Dim sStartHrs As String
        Dim sEndHrs As String
        Dim sAlwaysEnforce As String
        Dim sFinishAllZones As String
        Dim sFinishStartedZone As String
        Dim sReg As String
        Dim sAdjAllDay As String
        Dim sAdjAbsTime As String
        Dim sAdjFromSunrise As String
        Dim sAdjFromSunset As String
        Dim sChecked As String
        Dim iInhibitAdjust As Short
        Dim sUIAreaString As String
        Dim sStartAdjChecked As String
        Dim sEndAdjChecked As String
        Dim sIdx As String
        Dim ZK As Short
        Dim sStartedAreaAction As Short

        Try

            sAdjAbsTime = "Absolute Time"
            sAdjFromSunrise = "From Sunrise"
            sAdjFromSunset = "From Sunset"

            ' bEvenRow first acts as a gate: for version 0 or 1 the sub exits before fs is
            ' touched. From the row loop onward it is reused as a different flag.
            If RTData.rtiVersion = 0 Or RTData.rtiVersion = 1 Then
                bEvenRow = False
            Else
                bEvenRow = True
            End If

            If bEvenRow = False Then
                Exit Sub
            End If

            ' Indexed by ZK from 0 to 6, so checkbox suffix _0 is Sunday.
            sDays = Split("Sun,Mon,Tue,Wed,Thu,Fri,Sat", ",")

            fs.Add("<table border='0'>&nbsp;</table><Table width='" & gTableWidth & "' border='5' frame='box'><tr>")
            fs.Add(HTMLIncludes.FormatCell("Area " & iArea + 1 & " Inhibit Times", gAreaHeader, "3", "Center"))
            fs.Add("</tr><tr>")

            ' Val turns a missing or non-numeric setting into 0. A value of 1 selects finish
            ' started zone, 2 selects finish all zones, and anything else selects always enforce.
            sStartedAreaAction = Val(hs.GetIniSetting("AREA", "ContinueStartedArea" & iArea, CStr(0), "dalraTo.ini"))

            If sStartedAreaAction = 1 Then
                sAlwaysEnforce = ""
                sFinishStartedZone = " checked"
                sFinishAllZones = ""
            ElseIf sStartedAreaAction = 2 Then
                sAlwaysEnforce = ""
                sFinishAllZones = " checked"
                sFinishStartedZone = ""
            Else
                sFinishStartedZone = ""
                sAlwaysEnforce = " checked"
                sFinishAllZones = ""
            End If


            ' The radio group's name is the same string as the INI key read above, so the posted
            ' value carries that key name.
            sUIAreaString = "ContinueStartedArea" & iArea
            fs.Add(HTMLIncludes.FormatCell("<input type='radio' value='" & 0 & "' name='" & sUIAreaString & "'" & sAlwaysEnforce & ">&nbsp;" & _
                "Always enforce inhibit&nbsp;&nbsp;&nbsp;" & _
                "<input type='radio' value='" & 1 & "' name='" & sUIAreaString & "'" & sFinishStartedZone & ">&nbsp;" & _
                "Finish started zone&nbsp;&nbsp;&nbsp;" & _
                "<input type='radio' value='" & 2 & "' name='" & sUIAreaString & "'" & sFinishAllZones & ">&nbsp;" & _
                "Finish all zones in started area", TABLEROWODD, "1", "Center"))


            fs.Add("</tr>")

            Using DispOverView As New FastString
                With DispOverView

                    ' bEvenRow now records whether a blank slot has already been shown. The first
                    ' slot with an empty start is still drawn so a new entry can be typed. The
                    ' second empty start ends the loop. Example: slots 0 and 1 filled, 2 and 3
                    ' empty gives rows 0 to 2, and the loop stops at 3.
                    bEvenRow = False

                    For s = 0 To 11

                        ' Area and slot are joined with no separator. For example, area 1 slot 3
                        ' gives "13", and this index is used in every key and field name for the
                        ' row.
                        sIdx = iArea & CStr(s)
                        sStartHrs = hs.GetIniSetting("AREA", "DontWaterHoursStartArea" & sIdx, "", "dalraTo.ini")
                        sEndHrs = hs.GetIniSetting("AREA", "DontWaterHoursEndArea" & sIdx, "", "dalraTo.ini")

                        If sStartHrs = "" Then
                            If bEvenRow = True Then Exit For
                            bEvenRow = True
                        End If


                        fs.Add("<tr>")

                        ' The same buffer is reused for every row, so it must be cleared before
                        ' each row's cell is built.
                        .Reset_Renamed()

                        If RTData.rtiVersion = 2 Then
                            .Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")

                            For ZK = 0 To 6
                                sReg = iArea & CStr(s) & "_" & CStr(ZK)
                                ' The default of "1" means a day with no stored setting is shown
                                ' as checked. For area 1 slot 3, the Sunday key is
                                ' DontWaterDaysArea_13_0.
                                If hs.GetIniSetting("AREA", "DontWaterDaysArea_" & sReg, CStr(1), "dalraTo.ini") = "1" Then sChecked = " checked" Else sChecked = ""
                                .Add("&nbsp;&nbsp;" & "<input type='checkbox' value='" & 1 & "' name='DontWaterDaysArea_" & sReg & "'" & sChecked & ">&nbsp;" & sDays(ZK))
                            Next
                            .Add("<br>&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
                            iInhibitAdjust = Val(hs.GetIniSetting("AREA", "DontAreaTimeBias" & sIdx, CStr(0), "dalraTo.ini"))
                            ' Despite the variable names, 0 checks Absolute Time, 1 checks From
                            ' Sunrise, and any other value checks From Sunset.
                            If iInhibitAdjust = 0 Then
                                sStartAdjChecked = " checked"
                                sEndAdjChecked = ""
                                sAdjAllDay = ""
                            ElseIf iInhibitAdjust = 1 Then
                                sEndAdjChecked = " checked"
                                sStartAdjChecked = ""
                                sAdjAllDay = ""
                            Else
                                sStartAdjChecked = ""
                                sEndAdjChecked = ""
                                sAdjAllDay = " checked"
                            End If

                            .Add("<input type='radio' name='DontAreaTimeBias" & sIdx & "' value='" & 0 & "'" & sStartAdjChecked & ">" & sAdjAbsTime & "&nbsp;&nbsp;")
                            .Add("<input type='radio' name='DontAreaTimeBias" & sIdx & "' value='" & 1 & "'" & sEndAdjChecked & ">" & sAdjFromSunrise & "&nbsp;&nbsp;")
                            .Add("<input type='radio' name='DontAreaTimeBias" & sIdx & "' value='" & 2 & "'" & sAdjAllDay & ">" & sAdjFromSunset)
                            .Add("&nbsp;&nbsp;&nbsp;&nbsp;")
                            If sStartHrs <> "" Then
                                ' The computed start is stored in minutes and added to midnight of
                                ' the OLE base date, then formatted as a clock time. For example,
                                ' 390 shows as [06:30]. The time is shown only when the start text
                                ' is not empty.
                                .Add("[" & DateAdd(DateInterval.Minute, RTData.rtiAreaDontWaterHoursStart(iArea, s), Date.FromOADate(0)).ToString("HH:mm"))
                                .Add("]")
                                .Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
                            Else
                                .Add("&nbsp;&nbsp;&nbsp;&nbsp;")
                            End If
                        Else
                            ' On other versions the bias controls are replaced by a hidden field
                            ' fixed at 0. The form therefore still posts an absolute-time bias.
                            .Add("<input type='hidden' name='DontAreaTimeBias" & sIdx & "' value='" & 0 & "'>")
                        End If

                        .Add("From&nbsp;<input type='text' size='3' name='DontWaterHoursStartArea_")
                        .Add(sIdx)
                        .Add("' value='")
                        ' The stored text is HTML-encoded, so a quote or angle bracket in it stays
                        ' inside the value attribute.
                        .Add(System.Net.WebUtility.HtmlEncode(sStartHrs))
                        .Add("'>")
                        If RTData.rtiVersion = 2 Then
                            .Add("&nbsp;(+/- delta or time)")
                            .Add("<br>&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
                            ' The default here is the start bias just read. So when no end bias is
                            ' stored, the end selector shows the same choice as the start.
                            iInhibitAdjust = Val(hs.GetIniSetting("AREA", "DontAreaTimeBiasEnd" & sIdx, CStr(iInhibitAdjust), "dalraTo.ini"))
                            If iInhibitAdjust = 0 Then
                                sStartAdjChecked = " checked"
                                sEndAdjChecked = ""
                                sAdjAllDay = ""
                            ElseIf iInhibitAdjust = 1 Then
                                sEndAdjChecked = " checked"
                                sStartAdjChecked = ""
                                sAdjAllDay = ""
                            Else
                                sStartAdjChecked = ""
                                sEndAdjChecked = ""
                                sAdjAllDay = " checked"
                            End If

                            .Add("<input type='radio' name='DontAreaTimeBiasEnd" & sIdx & "' value='" & 0 & "'" & sStartAdjChecked & ">" & sAdjAbsTime & "&nbsp;&nbsp;")
                            .Add("<input type='radio' name='DontAreaTimeBiasEnd" & sIdx & "' value='" & 1 & "'" & sEndAdjChecked & ">" & sAdjFromSunrise & "&nbsp;&nbsp;")
                            .Add("<input type='radio' name='DontAreaTimeBiasEnd" & sIdx & "' value='" & 2 & "'" & sAdjAllDay & ">" & sAdjFromSunset)

                            .Add("&nbsp;&nbsp;&nbsp;&nbsp;")
                            ' The computed end time appears only when both the start and end texts
                            ' are filled in. The different runs of spaces keep the following To
                            ' field roughly aligned.
                            If sStartHrs <> "" Then
                                If sEndHrs <> "" Then
                                    .Add("[")
                                    .Add(DateAdd(DateInterval.Minute, RTData.rtiAreaDontWaterHoursEnd(iArea, s), Date.FromOADate(0)).ToString("HH:mm"))
                                    .Add("]")
                                End If
                                .Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
                            Else
                                .Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
                            End If
                        Else
                            ' This is the hidden counterpart of the end bias, posted as 0 on non-2
                            ' versions.
                            .Add("<input type='hidden' name='DontAreaTimeBiasEnd" & sIdx & "' value='0'>")
                        End If


                        .Add("&nbsp;&nbsp;To&nbsp;&nbsp;<input type='text' size='3' name='DontWaterHoursEndArea_")
                        .Add(sIdx)
                        .Add("' value='")
                        .Add(System.Net.WebUtility.HtmlEncode(sEndHrs))
                        .Add("'>")
                        If RTData.rtiVersion = 2 Then .Add("&nbsp;(+/- delta or time)")

                        ' All of the row's controls go into a single left-aligned cell of the
                        ' outer table.
                        fs.Add(HTMLIncludes.FormatCell(.Value, TABLEROWODD, "1", "Left"))

                        fs.Add("</tr>")


                    Next

                End With

                ' This closes the table opened before the header. It runs after the last row,
                ' whether the loop finished all twelve slots or stopped at a second blank slot.
                fs.Add("</tr></table>")
                DispOverView.Dispose()

            End Using


        Catch ex As Exception

            ' Only the message is logged. Any HTML already appended to fs before the failure stays
            ' in place.
            hsWritelogEx("dalraTo", "AddInhibitTimes", ex.Message)
        End Try


    End Sub

End Module
