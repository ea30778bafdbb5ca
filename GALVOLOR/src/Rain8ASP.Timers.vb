' Builds the HTML for the Rain8 EPROM and timers section of a settings page by appending markup to
' a shared FastString. AddRain8Timers is the entry point; it renders nothing when rtiVersion is 0
' or 1 or gGuest is set. Otherwise it writes a header and calls TimerColumn2 (EPROM buttons and
' valve timeouts) and TimerColumn1 (module settings), and TimerColumn1 in turn calls
' AddModuleTypeOptions. Every field is pre-filled from the RAIN8SETUP section of dalraTo.ini. The
' installed hardware comes from InterviewBoolean flags, or is all assumed present in expert mode.
' When gTwipsPerPixel < 14.5 and gTableWidth < 700 the two columns are stacked with cells spanning
' two columns; otherwise they sit side by side in half-width nested tables.
Partial Module Rain8ASP

    'rain8 eprom and timer code

    Friend Sub AddRain8Timers(ByRef fs As FastString)
        ' In the side-by-side layout each nested table is (gTableWidth - 10) / 2 wide, so a width
        ' of 800 gives 395. In the stacked layout the timer column comes first and the settings
        ' column follows it. Any exception is logged with this method's name, and whatever markup
        ' was already appended stays in fs.
        Try
20:         If (rtiVersion = 0) Or (rtiVersion = 1) Or gGuest Then
30:             Exit Sub
            End If
50:         With fs
60:             .Add("<tr>&nbsp;</tr><tr><Table width='" & gTableWidth & "' border='5' frame='box'>")
70:             .Add(FormatCell("Rain8 EPROM and Timers", TABLEHEADER, "2", "Center"))
80:             If gTwipsPerPixel < 14.5 And Val(gTableWidth) < 700 Then
90:                 .Add("</tr><tr>")
100:                TimerColumn2(fs)
110:                .Add("</tr><tr>")
120:                TimerColumn1(fs)
130:            Else
140:                .Add("</tr><tr><td valign='bottom'><Table width = '" & (Val(gTableWidth) - 10) / 2 & "' valign='bottom'><tr>")
150:                TimerColumn1(fs)
160:                .Add("</table></td><td valign='bottom'><Table width='" & (Val(gTableWidth) - 10) / 2 & "' valign='bottom'>")
170:                TimerColumn2(fs)
180:                .Add("</table></td></tr></table>")
190:            End If
200:        End With
        Catch ex As Exception
220:        hsWritelogEx("dalraTo", "AddRain8Timers", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes rows for the programming port, module type, address or house code, bank, timer enable
    ''' and the per-hardware options. Rows are always shown for installed hardware, but RainType
    ''' decides whether each row gets the tablerowgrayed class or the normal odd-row class. The
    ''' ColSpan test repeats the narrow-layout condition in AddRain8Timers, so the cells fill both
    ''' columns when the layout is stacked.
    ''' </summary>
    Private Sub TimerColumn1(ByRef fs As FastString)

        ' Rain8ModuleType is passed through Val with a default of "0", so a missing or non-numeric
        ' setting counts as type 0. The address and bank rows are grayed for types 0, 5 and 6. The
        ' timer-enable row is normal only for 0, 3 and 5. The UPB rows are normal only for 5, the
        ' wireless row only for 1, and the X10-2 row only for 3.
        Dim RainType As Short
        Dim RowClass As String
        ' This is "2" when stacked so that the single column spans both cells of the outer header
        ' row, and "1" when it sits beside the timer column.
        Dim ColSpan As String  '1 or 2
        ' Any of X10, X10-2 or Wireless together with any of Net, UPB or WiFi gives the combined
        ' label. X10-type hardware alone gives "X10 House Code", and none of it gives "Module
        ' Address". Every variant posts the same Rain8EPROMHouseCode field.
        Dim HCHeading As String
        ' Checked and CheckedNot are reused across several radio groups and are reassigned before
        ' each use. Checked marks the second option and CheckedNot the first, except for the
        ' TimerEnable checkbox, where CheckedNot alone carries the checked state.
        Dim Checked As String
        ' For the TimerEnable checkbox, any non-empty TimerEnable setting makes CheckedNot "
        ' checked". An empty or missing setting leaves the box unticked.
        Dim CheckedNot As String
        ' The bank radios (units 1..8 or 9..16) are written only when Rain8X10, X10_2Installed or
        ' WirelessInstalled is set. A Rain8BankOption of exactly 1 selects 9..16, and any other
        ' value selects 1..8.
        Dim Rain8X10 As Boolean
        Dim UPBInstalled As Boolean
        Dim WiFiInstalled As Boolean
        Dim X10_2Installed As Boolean
        Dim WirelessInstalled As Boolean
        ' In expert mode all six hardware flags are forced True, so every optional row and every
        ' module type is rendered.
        Dim Rain8NetInstalled As Boolean
        ' The timers label joins the installed names in a fixed order, Rain8-Net/X10-2/WiFi/UPB,
        ' with slashes only between names; Net plus UPB gives "Rain8-Net/UPB Timers". When only
        ' Rain8X10 or Wireless is installed, Chars stays empty and the header reads just "
        ' Timers". The UPB input-signal header rebuilds Chars from Net and UPB only.
        Dim Chars As String
        ' This is the third state of the EPROM_UPBSwitchInput group. A setting of "2" selects
        ' Switch and "1" selects Counter; anything else, including a missing key with its default
        ' "0", selects Input Unused.
        Dim checkedSwitch As String
        ' The UPB resolution radios select Seconds only when TimerSeconds is exactly "1"; every
        ' other value shows Minutes.
        Try
20:         If RTData.rtbExpertMode Then
30:             Rain8X10 = True
40:             X10_2Installed = True
50:             WirelessInstalled = True
60:             Rain8NetInstalled = True
70:             UPBInstalled = True
80:             WiFiInstalled = True
90:         Else
100:            Rain8X10 = InterviewBoolean("Hardware_Rain8X10")
110:            X10_2Installed = InterviewBoolean("Hardware_Rain8X102")
120:            WirelessInstalled = InterviewBoolean("Hardware_Rain8Wireless")
130:            Rain8NetInstalled = InterviewBoolean("Hardware_Rain8Net")
140:            WiFiInstalled = InterviewBoolean("Hardware_Rain8WiFi")
150:            UPBInstalled = InterviewBoolean("Hardware_Rain8UPB")
160:        End If
170:        If gTwipsPerPixel < 14.5 And Val(gTableWidth) < 700 Then
180:            ColSpan = "2"
190:        Else
200:            ColSpan = "1"
210:        End If
220:        RainType = CShort(Val(hs.GetIniSetting("RAIN8SETUP", "Rain8ModuleType", "0", "dalraTo.ini")))
            'TABLE1
230:        With fs
240:            .Add("<tr>")
250:            .Add(FormatCell("Programming Port", TABLEHEADER, ColSpan, "Center"))
260:            .Add("</tr><tr>")
270:            .Add(FormatCell("Programming Port" & "&nbsp;<input type='text' size='3' name='Rain8ProgrammingPort' value='" & hs.GetIniSetting("RAIN8SETUP", "Rain8ProgrammingPort", "", "dalraTo.ini") & "'>", TABLEROWODD, ColSpan, "Center"))
280:            .Add("</tr><tr>")
290:            AddModuleTypeOptions(fs)
300:            .Add("</tr><tr>")
310:            .Add(FormatCell("Module Address", TABLEHEADER, ColSpan, "Center"))
320:            .Add("</tr><tr>")
330:            If RainType = 0 Or RainType = 5 Or RainType = 6 Then
340:                RowClass = "tablerowgrayed"
350:            Else
360:                RowClass = TABLEROWODD
370:            End If
380:            If Val(hs.GetIniSetting("RAIN8SETUP", "Rain8BankOption", "0", "dalraTo.ini")) = 1 Then
390:                Checked = " checked"
400:                CheckedNot = ""
410:            Else
420:                Checked = ""
430:                CheckedNot = " checked"
440:            End If
450:            If Rain8X10 Or X10_2Installed Or WirelessInstalled Then
460:                If Rain8NetInstalled Or UPBInstalled Or WiFiInstalled Then
470:                    HCHeading = "Module Address / X10 House Code"
480:                Else
490:                    HCHeading = "X10 House Code"
500:                End If
510:            Else
520:                HCHeading = "Module Address"
530:            End If
540:            .Add(FormatCell(HCHeading & "&nbsp;<input type='text' size='2' name='Rain8EPROMHouseCode' value='" & hs.GetIniSetting("RAIN8SETUP", "Rain8EPROMHouseCode", "", "dalraTo.ini") & "'>", TABLEROWODD, ColSpan, "Center"))
550:            .Add("</tr>")
560:            If Rain8X10 Or X10_2Installed Or WirelessInstalled Then
570:                .Add("<tr>")
580:                .Add(FormatCell("Unit 1..8<input type='radio' name ='Rain8BankOption' value='0'" & CheckedNot & ">&nbsp;&nbsp;Unit 9..16<input  type='radio' name ='Rain8BankOption' value='1'" & Checked & ">", RowClass, ColSpan, "Center"))
590:                .Add("</tr>")
600:            End If
                'timers
610:            If Rain8X10 Or X10_2Installed Or WirelessInstalled Or Rain8NetInstalled Or UPBInstalled Or WiFiInstalled Then
620:                .Add("<tr>")
630:                If Rain8NetInstalled Then
640:                    Chars = "Rain8-Net"
650:                Else
660:                    Chars = ""
670:                End If
680:                If X10_2Installed Then
690:                    If Chars <> "" Then
700:                        Chars = Chars & "/X10-2"
710:                    Else
720:                        Chars = "X10-2"
730:                    End If
740:                End If
750:                If WiFiInstalled Then
760:                    If Chars <> "" Then
770:                        Chars = Chars & "/WiFi"
780:                    Else
790:                        Chars = "WiFi"
800:                    End If
810:                End If
820:                If UPBInstalled Then
830:                    If Chars <> "" Then
840:                        Chars = Chars & "/UPB"
850:                    Else
860:                        Chars = "UPB"
870:                    End If
880:                End If
890:                .Add(FormatCell(Chars & " Timers", TABLEHEADER, ColSpan, "Center"))
900:                .Add("</tr><tr>")
910:                If hs.GetIniSetting("RAIN8SETUP", "TimerEnable", "", "dalraTo.ini") <> "" Then
920:                    CheckedNot = " checked"
930:                Else
940:                    CheckedNot = ""
950:                End If
960:                If RainType <> 0 And RainType <> 3 And RainType <> 5 Then
970:                    RowClass = "tablerowgrayed"
980:                Else
990:                    RowClass = TABLEROWODD
1000:               End If
1010:               .Add(FormatCell("<input type='checkbox' value='1' name ='TimerEnable'" & CheckedNot & ">Enable " & Chars & " Timers", RowClass, ColSpan, "Center"))
1020:               .Add("</tr>")
1030:           End If
                'UPB Network Information
1040:           If UPBInstalled Then
1050:               .Add("<tr>")
1060:               If hs.GetIniSetting("RAIN8SETUP", "TimerSeconds", "0", "dalraTo.ini") <> "1" Then
1070:                   CheckedNot = " checked"
1080:                   Checked = ""
1090:               Else
1100:                   Checked = " checked"
1110:                   CheckedNot = ""
1120:               End If
1130:               If RainType <> 5 Then
1140:                   RowClass = "tablerowgrayed"
1150:               Else
1160:                   RowClass = TABLEROWODD
1170:               End If
1180:               .Add(FormatCell("Rain8UPB Resolution&nbsp;&nbsp;<input type='radio' value='0' name ='TimerSeconds'" & CheckedNot & ">&nbsp;Minutes&nbsp;&nbsp;<input type='radio' value='1' name ='TimerSeconds'" & Checked & ">&nbsp;Seconds", RowClass, ColSpan, "Center"))
1190:               .Add("</tr><tr>")
1200:               .Add(FormatCell("Rain8-UPB Network", TABLEHEADER, ColSpan, "Center"))
1210:               .Add("</tr><tr>")
1220:               If RainType <> 5 Then
1230:                   RowClass = "tablerowgrayed"
1240:               Else
1250:                   RowClass = TABLEROWODD
1260:               End If
1270:               .Add(FormatCell("PIM NID&nbsp;<input type='text' name ='EPROM_UPBNID' size='2' value='" & hs.GetIniSetting("RAIN8SETUP", "EPROM_UPBNID", "", "dalraTo.ini") & "'>" & "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;Input DID&nbsp;<input type='text' name ='EPROM_UPBInputDID' size='2' value='" & hs.GetIniSetting("RAIN8SETUP", "EPROM_UPBInputDID", "", "dalraTo.ini") & "'>", RowClass, ColSpan, "Center"))
1280:               .Add("</tr><tr>")
1290:               If Rain8NetInstalled Then
1300:                   Chars = "Rain8-Net"
1310:               Else
1320:                   Chars = ""
1330:               End If
1340:               If UPBInstalled Then
1350:                   If Chars <> "" Then
1360:                       Chars = Chars & "/UPB"
1370:                   Else
1380:                       Chars = "UPB"
1390:                   End If
1400:               End If
1410:               .Add(FormatCell(Chars & " Input Signal", TABLEHEADER, ColSpan, "Center"))
1420:               .Add("</tr><tr>")
1430:               If hs.GetIniSetting("RAIN8SETUP", "EPROM_UPBSwitchInput", "0", "dalraTo.ini") = "2" Then
1440:                   checkedSwitch = " checked"
1450:                   Checked = ""
1460:                   CheckedNot = ""
1470:               ElseIf hs.GetIniSetting("RAIN8SETUP", "EPROM_UPBSwitchInput", "0", "dalraTo.ini") = "1" Then
1480:                   checkedSwitch = ""
1490:                   Checked = " checked"
1500:                   CheckedNot = ""
1510:               Else
1520:                   checkedSwitch = ""
1530:                   CheckedNot = " checked"
1540:                   Checked = ""
1550:               End If
1560:               .Add(FormatCell("<input type='radio' name ='EPROM_UPBSwitchInput' value='0'" & CheckedNot & ">&nbsp;Input Unused&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;" & "<input type='radio' name ='EPROM_UPBSwitchInput' value='1'" & Checked & ">&nbsp;Counter&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;<input type='radio' name ='EPROM_UPBSwitchInput' value='2'" & checkedSwitch & ">&nbsp;Switch", RowClass, ColSpan, "Center"))
1570:               .Add("</tr>")
1580:           End If
1590:           If WirelessInstalled Then
1600:               .Add("<tr>")
1610:               .Add(FormatCell("Rain8-Wireless Valve 8 Use", TABLEHEADER, ColSpan, "Center"))
1620:               .Add("</tr><tr>")
1630:               If RainType <> 1 Then
1640:                   RowClass = "tablerowgrayed"
1650:               Else
1660:                   RowClass = TABLEROWODD
1670:               End If
1680:               If hs.GetIniSetting("RAIN8SETUP", "RFValve8Pump", "0", "dalraTo.ini") = "0" Then
1690:                   Checked = ""
1700:                   CheckedNot = " checked"
1710:               Else
1720:                   CheckedNot = ""
1730:                   Checked = " checked"
1740:               End If
1750:               .Add(FormatCell("<input type='radio' value='0' name ='RFValve8Pump'" & CheckedNot & ">Use as a Valve" & "&nbsp;&nbsp;&nbsp;" & "<input  type='radio' value='1' name ='RFValve8Pump'" & Checked & ">Use as a Pump", RowClass, ColSpan, "Center"))
1760:               .Add("</tr>")
1770:           End If
1780:           If X10_2Installed Then
1790:               .Add("<tr>")
                    ' An Rain8X102Config setting of "0", or a missing one, selects Ack on Poll
                    ' Only, and any other value selects Ack on Cmd and Poll. The row is shown
                    ' normally only when RainType is 3.
                    .Add(FormatCell("Rain8-X10-2 Status Response", TABLEHEADER, ColSpan, "Center"))
1800:               .Add("</tr><tr>")
1810:               If RainType <> 3 Then
1820:                   RowClass = "tablerowgrayed"
1830:               Else
1840:                   RowClass = TABLEROWODD
1850:               End If
1860:               If hs.GetIniSetting("RAIN8SETUP", "Rain8X102Config", "0", "dalraTo.ini") = CStr(0) Then
1870:                   Checked = ""
1880:                   CheckedNot = " checked"
1890:               Else
1900:                   CheckedNot = ""
1910:                   Checked = " checked"
1920:               End If
1930:               .Add(FormatCell("<input type='radio' value='" & CStr(0) & "' name ='Rain8X102Config'" & CheckedNot & ">Ack on Poll Only" & "&nbsp;&nbsp;&nbsp;" & "<input  type='radio' value='" & CStr(1) & "' name ='Rain8X102Config'" & Checked & ">Ack on Cmd and Poll", RowClass, ColSpan, "Center"))
1940:               .Add("</tr>")
1950:           End If
1960:       End With
        Catch ex As Exception
1980:       hsWritelogEx("dalraTo", "TimerColumn1", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Emits a "Module Type" header and one radio button per rtsModuleType index whose hardware is
    ''' present. Index 0 needs Net or WiFi, 1 needs Wireless, 2 needs X10, 3 needs X10-2 and 5 needs
    ''' UPB, so no other index is ever offered. The markup is written inside the row that
    ''' TimerColumn1 opened. If no index qualifies, no header is written, but an empty cell is still
    ''' added.
    ''' </summary>
    Private Sub AddModuleTypeOptions(ByRef fs As FastString)
        Try
            Dim Rain8X10 As Boolean
            Dim UPBInstalled As Boolean
            Dim WiFiInstalled As Boolean
            Dim X10_2Installed As Boolean
            Dim WirelessInstalled As Boolean
            Dim Rain8NetInstalled As Boolean
            Dim ColSpan As String
            Dim Checked As String
            ' This counts whether the saved module type matches an offered option. When it stays
            ' 0, the first offered radio is checked instead, and values is set to 1 so that no
            ' later radio is checked. For example, with the saved type 5, UPB absent and only X10
            ' present, values is 0, so index 2 becomes checked. With the saved type 3 and X10-2
            ' present, values is 1, index 0 stays unchecked and index 3 is checked.
            Dim values As Short
            ' This makes sure the header and its row break are written once, just before the first
            ' qualifying radio.
            Dim Functionality As Boolean
            ' The loop index doubles as the posted radio value. For index 0 the label is "WiFi"
            ' when Net is absent, and the rtsModuleType entry otherwise. A non-breaking spacer
            ' follows every radio except index 5.
            Dim n As Short
20:         If RTData.rtbExpertMode Then
30:             Rain8X10 = True
40:             X10_2Installed = True
50:             WirelessInstalled = True
60:             Rain8NetInstalled = True
70:             UPBInstalled = True
80:             WiFiInstalled = True
90:         Else
100:            Rain8X10 = InterviewBoolean("Hardware_Rain8X10")
110:            X10_2Installed = InterviewBoolean("Hardware_Rain8X102")
120:            WirelessInstalled = InterviewBoolean("Hardware_Rain8Wireless")
130:            Rain8NetInstalled = InterviewBoolean("Hardware_Rain8Net")
140:            WiFiInstalled = InterviewBoolean("Hardware_Rain8WiFi")
150:            UPBInstalled = InterviewBoolean("Hardware_Rain8UPB")
160:        End If
170:        values = 0
180:        If Rain8X10 And Val(hs.GetIniSetting("RAIN8SETUP", "Rain8ModuleType", "0", "dalraTo.ini")) = 2 Then
190:            values = 1
200:        End If
210:        If X10_2Installed And Val(hs.GetIniSetting("RAIN8SETUP", "Rain8ModuleType", "0", "dalraTo.ini")) = 3 Then
220:            values = values + 1
230:        End If
240:        If WirelessInstalled And Val(hs.GetIniSetting("RAIN8SETUP", "Rain8ModuleType", "0", "dalraTo.ini")) = 1 Then
250:            values = values + 1
260:        End If
270:        If (Rain8NetInstalled Or WiFiInstalled) And Val(hs.GetIniSetting("RAIN8SETUP", "Rain8ModuleType", "0", "dalraTo.ini")) = 0 Then
280:            values = values + 1
290:        End If
300:        If UPBInstalled And Val(hs.GetIniSetting("RAIN8SETUP", "Rain8ModuleType", "0", "dalraTo.ini")) = 5 Then
310:            values = values + 1
320:        End If
330:        If gTwipsPerPixel < 14.5 And Val(gTableWidth) < 700 Then
340:            ColSpan = "2"
350:        Else
360:            ColSpan = "1"
370:        End If
380:        With fs
                ' The radios are collected in a separate buffer, while the header goes straight
                ' into fs. This lets all the radios be wrapped in a single cell after the header.
                Using ModuleTypes As New FastString
390:                Functionality = False
400:                For n = 0 To rtsModuleType.Length - 1
410:                    If (n = 0 And (Rain8NetInstalled Or WiFiInstalled)) Or (n = 1 And WirelessInstalled) Or (n = 2 And Rain8X10) Or (n = 3 And X10_2Installed) Or (n = 5 And UPBInstalled) Then
420:                        If Not Functionality Then
430:                            Functionality = True
440:                            .Add(FormatCell("Module Type", TABLEHEADER, ColSpan, "Center"))
450:                            .Add("</tr><tr>")
460:                        End If
470:                        If Val(hs.GetIniSetting("RAIN8SETUP", "Rain8ModuleType", "0", "dalraTo.ini")) = n Or values = 0 Then
480:                            values = 1
490:                            Checked = " checked"
500:                        Else
510:                            Checked = ""
520:                        End If
530:                        ModuleTypes.Add("<input type='radio' name='Rain8ModuleType' value='")
540:                        ModuleTypes.Add(n)
550:                        ModuleTypes.Add("'")
560:                        ModuleTypes.Add(Checked)
570:                        ModuleTypes.Add(">")
580:                        If n = 0 And Rain8NetInstalled = False Then
590:                            ModuleTypes.Add("WiFi")
600:                        Else
610:                            ModuleTypes.Add(rtsModuleType(n))
620:                        End If
630:                        If n <> 5 Then
640:                            ModuleTypes.Add("&nbsp;&nbsp;&nbsp;")
650:                        End If
660:                    End If
670:                Next
680:                .Add(FormatCell(ModuleTypes.Value, TABLEROWODD, ColSpan, "Center"))
                    ModuleTypes.Dispose()
                End Using
690:        End With
        Catch ex As Exception
720:        hsWritelogEx("dalraTo", "AddModuleTypeOptions", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the Read EPROM and Write EPROM submit buttons, then a "Rain8 Timers" header and eight
    ''' valve rows, each with a text input pre-filled from the matching Rain8Timeout ini key. In
    ''' expert mode five extra filler rows are inserted between the buttons and the header.
    ''' </summary>
    Private Sub TimerColumn2(ByRef fs As FastString)
        ' Row styling alternates by parity, so valves 1, 3, 5 and 7 use TABLEROWODD and valves 2,
        ' 4, 6 and 8 use TABLEROWEVEN.
        Dim RowClass As String
        ' The loop runs 0..7. The posted name uses the raw index while the label adds one; because
        ' + binds tighter than & in VB, index 3 gives "Valve 4", field Rain8Timeout_3 and ini key
        ' Rain8Timeout3.
        Dim HCCount As Short
        ' The inputs get the class tablecellunknown when the module type is 0 and TimerEnable is
        ' empty, and tablecellphone otherwise. This changes only the CSS class; the inputs stay
        ' editable either way.
        Dim RowClass1 As String
        ' Any exception is logged under TimerColumn2, and the rows already appended stay in fs.
        Try
20:         With fs
30:             .Add("<td colspan='2'><center><input type='submit' name ='ReadTimers' value='Read EPROM'>&nbsp;&nbsp;<input type='submit' name='WriteTimers' value='Write EPROM'></center></td>")
40:             If RTData.rtbExpertMode Then
50:                 .Add("</tr><tr>")
60:                 .Add("&nbsp;")
70:                 .Add("</tr><tr>")
80:                 .Add("&nbsp;")
90:                 .Add("</tr><tr>")
100:                .Add("&nbsp;")
110:                .Add("</tr><tr>")
120:                .Add("&nbsp;")
130:                .Add("</tr><tr>")
140:                .Add("&nbsp;")
150:            End If
160:            .Add("</tr><tr>")
170:            If Val(hs.GetIniSetting("RAIN8SETUP", "Rain8ModuleType", "0", "dalraTo.ini")) = 0 And hs.GetIniSetting("RAIN8SETUP", "TimerEnable", "", "dalraTo.ini") = "" Then
180:                RowClass1 = "tablecellunknown"
190:            Else
200:                RowClass1 = "tablecellphone"
210:            End If
220:            .Add(FormatCell("Rain8 Timers", TABLEHEADER, "2", "Center"))
230:            For HCCount = 0 To 7
240:                If HCCount Mod 2 = 0 Then
250:                    RowClass = TABLEROWODD
260:                Else
270:                    RowClass = TABLEROWEVEN
280:                End If
290:                .Add("<tr>")
300:                .Add(FormatCell("Valve " & HCCount + 1, RowClass, "1", "Center"))
310:                .Add(FormatCell("<input class='" & RowClass1 & "' type='text' size = '3' name='Rain8Timeout_" & HCCount & "' value='" & hs.GetIniSetting("RAIN8SETUP", "Rain8Timeout" & HCCount, "", "dalraTo.ini") & "'>&nbsp;Minutes", RowClass, "1", "Center"))
320:                .Add("</tr>")
330:            Next
340:        End With
        Catch ex As Exception
360:        hsWritelogEx("dalraTo", "TimerColumn2", ex.Message)
        End Try
    End Sub
End Module
