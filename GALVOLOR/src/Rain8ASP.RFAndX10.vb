' Builds the HTML for a configuration page: Rain8 wireless and X10 bank assignments, the wireless
' valve 8 slave option, X10 command timing and test buttons, and Homeseer device mappings. Each
' Add routine appends table markup to the FastString passed ByRef, so the caller decides the order
' in which the sections appear. Which sections and controls are drawn depends on expert mode,
' interview answers from Common.InterviewBoolean, RTData.rtiVersion and values stored in the
' RAIN8SETUP section of dalraTo.ini. The routines with a Try block log exceptions through
' Common.hsWritelogEx instead of raising them, so a failure leaves a partly written table in the
' buffer.
Partial Module Rain8ASP

    ''' <summary>
    ''' Writes one row for each house code A to P, with two cells for banks 1-8 and 9-16. Each cell
    ''' holds a radio group that assigns the bank to None, Wireless, X10 or X10-2. Expert mode shows
    ''' every interface; otherwise the interview answers choose which buttons are drawn, and if no
    ''' interface is enabled nothing is written.
    ''' </summary>
    Public Sub AddRain8RF(ByRef fs As FastString)
        Dim sBackground As String
        Dim X10Checked As Boolean
        Dim X10_2Checked As Boolean
        Dim WirelessChecked As Boolean
        Dim i As Int16
        Dim j As Int16
        Dim sWirelessChecked As String
        Dim sX10Checked As String
        Dim sX10_2Checked As String
        Dim sSpacer As String
        Dim sSelectBackground As String
        Dim fsBitMask As FastString
        Dim sName As String

        Try

            If RTData.rtbExpertMode = True Then
                X10Checked = True
                X10_2Checked = True
                WirelessChecked = True
            Else
                X10Checked = Common.InterviewBoolean("Hardware_Rain8X10")
                X10_2Checked = Common.InterviewBoolean("Hardware_Rain8X102")
                WirelessChecked = Common.InterviewBoolean("Hardware_Rain8Wireless")
            End If

            If X10Checked = False And X10_2Checked = False And WirelessChecked = False Then Exit Sub

            ' fsBitMask is set to fs and used only for the header rows; it is cleared afterwards
            ' and the per-house rows are written to fs directly.
            fsBitMask = fs

            fsBitMask.Add("<tr>&nbsp;</tr><tr><Table width='" & GlobalData.gTableWidth & "' border='5' frame='box'>")

            ' The caption spans three columns to cover the house column and the two bank columns
            ' below it.
            fsBitMask.Add(HTMLIncludes.FormatCell("Rain8 Wireless and X10 Powerline Interface Module Assignments", GlobalData.TABLEHEADER, "3", "Center"))

            fsBitMask.Add("</tr><tr>")

            fsBitMask.Add(HTMLIncludes.FormatCell("House", GlobalData.TABLEHEADER, "1", "Center"))
            fsBitMask.Add(HTMLIncludes.FormatCell("Bank 1 to 8", GlobalData.TABLEHEADER, "1", "Center"))
            fsBitMask.Add(HTMLIncludes.FormatCell("Bank 9 to 16", GlobalData.TABLEHEADER, "1", "Center"))

            fsBitMask.Add("</tr>")
            fsBitMask = Nothing

            'outer loop by house
            For j = Asc("A") To Asc("P")
                'write cell for house
                If (j Mod 2) = 0 Then
                    ' j runs over the character codes of A to P (65 to 80). Rows therefore
                    ' alternate starting with A (65, odd) on TABLEROWODD, then B (66, even) on
                    ' TABLEROWEVEN.
                    sBackground = GlobalData.TABLEROWEVEN
                Else
                    sBackground = GlobalData.TABLEROWODD
                End If

                fs.Add("<tr>")
                fs.Add(HTMLIncludes.FormatCell(Chr(j), sBackground, "1", "Center"))

                'no spacer on narrow screens
                If (GlobalData.gTwipsPerPixel < 14.5) And (Val(GlobalData.gTableWidth) < 700) Then
                    ' The spacer is dropped only when the density is under 14.5 twips per pixel
                    ' and the numeric table width is also under 700. A width that Val cannot read
                    ' counts as 0, which is under 700.
                    sSpacer = ""
                Else
                    sSpacer = "&nbsp;&nbsp;"
                End If

                'for one house there are two banks/cells
                'inner loop by bank
                For i = 0 To 1
                    'open cell for bank
                    Using fsCell As New FastString

                        With fsCell
                            'start with bank radio button
                            sName = "Rain8HcUc_" & Chr(j) & CStr(i)

                            'read value
                            Dim sTmp As String
                            ' The INI key has no underscore (Rain8HcUcA0) while the form field has
                            ' one (Rain8HcUc_A0). i = 0 is the bank 1-8 cell and i = 1 the bank
                            ' 9-16 cell. A missing key gives 0, which selects None.
                            sTmp = GlobalData.hs.GetIniSetting("RAIN8SETUP", "Rain8HcUc" & Chr(j) & CStr(i), "0", "dalraTo.ini")

                            'set button to which is checked
                            If sTmp = "1" Then
                                ' Stored 1, 2 and 3 mean Wireless, X10 and X10-2. A stored choice
                                ' is shown checked only if that interface is enabled; otherwise
                                ' None is checked, because the matching button is not drawn.
                                ' Example: stored 2 with Hardware_Rain8X10 false gives None
                                ' checked and no X10 button. Any other stored value also falls
                                ' back to None.
                                If WirelessChecked = True Then
                                    sWirelessChecked = " checked"
                                    sSelectBackground = ""
                                Else
                                    sSelectBackground = " checked"
                                    sWirelessChecked = ""
                                End If
                                sX10Checked = ""
                                sX10_2Checked = ""
                            ElseIf sTmp = "2" Then
                                sWirelessChecked = ""
                                If X10Checked = True Then
                                    sX10Checked = " checked"
                                    sSelectBackground = ""
                                Else
                                    sSelectBackground = " checked"
                                    sX10Checked = ""
                                End If
                                sX10_2Checked = ""
                            ElseIf sTmp = "3" Then
                                sWirelessChecked = ""
                                sX10Checked = ""
                                If X10_2Checked = True Then
                                    sX10_2Checked = " checked"
                                    sSelectBackground = ""
                                Else
                                    sSelectBackground = " checked"
                                    sX10_2Checked = ""
                                End If
                            Else
                                sSelectBackground = " checked"
                                sWirelessChecked = ""
                                sX10Checked = ""
                                sX10_2Checked = ""
                            End If

                            ' None (value 0) is always drawn, so each group has a checked option
                            ' even when the stored interface's button is left out.
                            .Add("<input type='radio'" & sSelectBackground & " name='" & sName & "' value='0'>None&nbsp;" & sSpacer)

                            If WirelessChecked = True Then
                                .Add("<input type='radio'" & sWirelessChecked & " name='" & sName & "' value='1'>Wireless&nbsp;" & sSpacer)
                            End If

                            'x10 checkbox
                            If X10Checked Then
                                .Add("<input type='radio'" & sX10Checked & " name='" & sName & "' value='2'>X10" & sSpacer)
                            End If

                            'x10-2 checkbox
                            If X10_2Checked Then
                                ' X10-2 is the last button, so no spacer follows it.
                                .Add("<input type='radio'" & sX10_2Checked & " name='" & sName & "' value='3'>X10-2")
                            End If

                            'we've got the bank html, now write it
                            fs.Add(HTMLIncludes.FormatCell(.Value, sBackground, "1", "Center"))
                            .Dispose()
                        End With

                    End Using

                Next i

                'out of inner loop by bank, all set for next outer loop
                fs.Add("</tr>")
            Next j

            'out of the two loops
            fs.Add("</table>")

        Catch E As Exception
            ' The error is logged and not raised. Any rows added before the failure stay in fs
            ' without a closing table tag.
            Common.hsWritelogEx("dalraTo", "AddRain8RF", E.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Writes a table of wireless module addresses, each with a radio pair that sets valve 8 as
    ''' independent or slaved to the other seven. It writes nothing when the device dictionary is
    ''' empty or when no device has Version equal to RTData.rtsModuleType(1).
    ''' </summary>
    Public Sub AddRain8RFPump(ByRef fs As FastString)
        Dim b1 As Boolean
        Dim sBackground As String
        Dim sOutValue As String
        Dim scheckedValue As String
        Dim uc As Int16
        Dim R As Rain8Device

        Try
            'we're done if there's nothing to do
            If GlobalData.Rain8DeviceDictionary.Count <= 0 Then Exit Sub

            'check to see if we have any devices of this module type, if not, we can exit now
            b1 = False
            ' This first pass only checks whether such a device exists, so the header is written
            ' only when one does. It stops at the first match.
            For Each R In GlobalData.Rain8DeviceDictionary.Values
                If R.Version = RTData.rtsModuleType(1) Then
                    b1 = True
                    Exit For
                End If
            Next

            If b1 = False Then Exit Sub
            Dim fsBitMask As FastString
            fsBitMask = fs

            fsBitMask.Add("<tr>&nbsp;</tr><tr><Table width='" & GlobalData.gTableWidth & "' border='5' frame='box'>")

            fsBitMask.Add(HTMLIncludes.FormatCell("Rain8 Wireless Valve 8 Configuration", GlobalData.TABLEHEADER, "2", "Center"))

            fsBitMask.Add("</tr><tr>")

            fsBitMask.Add(HTMLIncludes.FormatCell("Address", GlobalData.TABLEHEADER, "1", "Center"))
            fsBitMask.Add(HTMLIncludes.FormatCell("Valve 8 in Module ", GlobalData.TABLEHEADER, "1", "Center"))

            fsBitMask.Add("</tr>")

            'we're done writing this part
            fsBitMask = Nothing

            'our loop
            uc = 0
            ' If modules of this type exist but none has Valve 8 or 16, the header is still
            ' written, followed directly by the closing table tag.
            For Each R In GlobalData.Rain8DeviceDictionary.Values
                'only interested in this module type with valve 8 or 16
                If R.Version = RTData.rtsModuleType(1) And (R.Valve = 8 Or R.Valve = 16) Then

                    'change table background color for each device
                    uc += 1
                    ' uc counts only devices that get a row, so the first written row is always
                    ' odd (uc = 1) however many devices were skipped.
                    If (uc Mod 2) = 0 Then
                        sBackground = GlobalData.TABLEROWEVEN
                    Else
                        sBackground = GlobalData.TABLEROWODD
                    End If

                    'value for slave option: independent valve or slaved to the other valves
                    If GlobalData.hs.GetIniSetting("RAIN8SETUP", "Slave" & R.DC.ToUpper, "0", "dalraTo.ini") <> "1" Then
                        ' Only a stored 1 under Slave plus the upper-cased address marks the valve
                        ' slaved. A missing key defaults to 0, and any value other than 1 shows
                        ' Independent.
                        scheckedValue = " Checked"
                        sOutValue = ""
                    Else
                        scheckedValue = ""
                        sOutValue = " Checked"
                    End If

                    'actually write to the config page
                    fs.Add("<tr>")
                    fs.Add(HTMLIncludes.FormatCell(R.DC.ToUpper, sBackground, "1", "Center"))
                    ' Field names use R.DC as stored (Slave_ plus address), while the INI key and
                    ' the displayed address are upper-cased. Value 0 is Independent and 1 is
                    ' Slaved.
                    fs.Add(HTMLIncludes.FormatCell("<input type='radio' name='Slave_" & R.DC & "' value='0'" & scheckedValue & ">&nbsp;Independent Valve&nbsp;&nbsp;&nbsp;" & _
                                                   "<input type='radio' name='Slave_" & R.DC & "' value='1'" & sOutValue & _
                                                   ">&nbsp;Slaved to Other 7 Valves", sBackground, "1", "Center"))
                    fs.Add("</tr>")

                End If
            Next
            R = Nothing

            'basic cleanup
            fs.Add("</table>")
        Catch E As Exception
            ' Logged and not raised, so the caller goes on building the page.
            Common.hsWritelogEx("dalraTo", "AddRain8RFPump", E.Message)
        End Try
    End Sub

    'comment setting name: RAIN8SETUP Ini section, X10CommandDelay
    'comment factory default**: five seconds
    Private Sub AddX10Delays(ByRef fs As FastString)

        ' Writes the X10 timing section, the X10-2 status response option and, for version 2, the
        ' interface test buttons. For RTData.rtiVersion 0 it only emits two hidden fields, a delay
        ' of 5 and Rain8X102ConfigUsed 1, and no table.
        Dim X10Checked As Boolean
        Dim X10_2Checked As Boolean
        Dim WirelessChecked As Boolean

        'Test values - Test A1 On/Off and Test A1 On/Off (Powerline)
        Dim RFTestValue As String
        Dim XTestValue As String
        Dim sCheckedLine As String

        Try
            If RTData.rtiVersion = 0 Then
                'we're telling the .exe that the X10 delay is five seconds
                fs.Add("<input type='hidden' name='X10CommandDelay'value='5'>")

                ' Hidden value 1 is the same value Rain8X102Config uses for Ack on Cmd and Poll.
                fs.Add("<input type='hidden' value='" & 1 & "' name ='Rain8X102ConfigUsed'>")

            Else
                'nothing to do if no X10 and no X10-2

                If RTData.rtbExpertMode = True Then
                    X10Checked = True
                    X10_2Checked = True
                    WirelessChecked = True
                Else
                    X10Checked = Common.InterviewBoolean("Hardware_Rain8X10")
                    X10_2Checked = Common.InterviewBoolean("Hardware_Rain8X102")
                    WirelessChecked = Common.InterviewBoolean("Hardware_Rain8Wireless")
                End If

                ' The wireless interface alone does not produce this section; at least one X10
                ' interface must be enabled.
                If X10Checked = False And X10_2Checked = False Then Exit Sub

                With fs
                    .Add("<tr>&nbsp;</tr><tr><Table width='" & GlobalData.gTableWidth & "' border='5' frame='box'>")

                    .Add(HTMLIncludes.FormatCell("X10/RF Interface", GlobalData.TABLEHEADER, "1", "Center"))

                    .Add("</tr><tr>")

                    'X10 Command Delay
                    If X10Checked = True Or X10_2Checked = True Then

                        .Add(HTMLIncludes.FormatCell("X10 Command Timing", GlobalData.TABLEHEADER, "1", "Center"))

                        .Add("</tr>")

                        ' Version 1 keeps the delay fixed at five seconds in a hidden field. Other
                        ' versions after 0 show an editable box filled from the INI, with 5 as the
                        ' default. The value is HTML-encoded so that quotes or angle brackets in
                        ' the stored text stay inside the value attribute.
                        If RTData.rtiVersion = 1 Then
                            'make sure the .exe is configured for the minimum delay of five seconds.
                            .Add("<input type='hidden' name='X10CommandDelay'value='5'>")
                        Else
                            .Add("<tr>")
                            .Add(HTMLIncludes.FormatCell("Seconds between each command&nbsp;<input type='text' name='X10CommandDelay'" & _
                                                            " size='1' value='" & System.Net.WebUtility.HtmlEncode(GlobalData.hs.GetIniSetting("RAIN8SETUP", "X10CommandDelay", "5", "dalraTo.ini")) & "'>", GlobalData.TABLEROWODD, "1", "Center"))
                            .Add("</tr>")
                        End If

                    End If

                    'X10-2 response configuration
                    If X10_2Checked = True Then
                        'write the HTML for the firmware setting for X10-2
                        .Add("<tr>")

                        .Add(HTMLIncludes.FormatCell("EPROM Configuration for Rain8-X10-2 Status Response", GlobalData.TABLEHEADER, "1", "Center"))

                        .Add("</tr><tr>")
                        ' Rain8X102Config returns a complete formatted cell holding the two
                        ' acknowledgement radios.
                        .Add(Rain8X102Config())
                        .Add("</tr>")
                    End If

                    ' The test buttons appear only for version 2.
                    If RTData.rtiVersion = 2 Then
                        .Add("<tr>")

                        .Add(HTMLIncludes.FormatCell("Interface Test", GlobalData.TABLEHEADER, "1", "Center"))

                        .Add("</tr><tr>")

                        'shorter button captions on narrow screens
                        If GlobalData.gTwipsPerPixel < 14.5 And Val(GlobalData.gTableWidth) < 700 Then
                            RFTestValue = "Send A1 on/off via RF"
                            XTestValue = "Send A1 on/off via Powerline"
                        Else
                            RFTestValue = "Send Test A1 on/off via RF"
                            XTestValue = "Send Test A1 on/off via Powerline"
                        End If

                        'add a test button for the Rain8 interface(s)
                        If GlobalData.gGuest = False Then
                            ' Guests get no test buttons. Otherwise the RF button needs the
                            ' wireless interface, and the powerline button needs either X10
                            ' interface.
                            If WirelessChecked = True Then
                                sCheckedLine = "<input type='submit'  name ='TestRF' value='" & RFTestValue & "'>&nbsp;&nbsp;"
                            Else
                                sCheckedLine = ""
                            End If
                            If X10Checked Or X10_2Checked Then sCheckedLine &= "<input type='submit'  name='TestX10' value='" & XTestValue & "'>"
                        Else
                            sCheckedLine = ""
                        End If

                        'write the test button
                        If sCheckedLine <> "" Then
                            ' When the line is empty the cell is skipped, which leaves an empty
                            ' row between the tr tags.
                            .Add(HTMLIncludes.FormatCell(sCheckedLine, GlobalData.TABLEROWEVEN, "1", "Center"))
                        End If

                        .Add("</tr>")
                    End If

                    .Add("</table>")

                End With
            End If
        Catch E As Exception
            ' Logged and not raised; any section already started stays open in fs.
            Common.hsWritelogEx("dalraTo", "AddX10Delays", E.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Returns a cell with a radio pair for Rain8X102ConfigUsed, where 0 means acknowledge on poll
    ''' only and 1 means on command and poll. The stored value defaults to 1, but 0 is checked
    ''' whenever the stored value is 0 or the parent is not stand-alone. Example: stored 1 with
    ''' rtbParentIsStandAlone False still checks Ack on Poll Only. There is no error handler here,
    ''' so an exception goes back to the caller.
    ''' </summary>
    Public Function Rain8X102Config() As String
        Dim sChecked As String
        Dim sUnChecked As String

        If GlobalData.hs.GetIniSetting("RAIN8SETUP", "Rain8X102ConfigUsed", "1", "dalraTo.ini") = CStr(0) Or RTData.rtbParentIsStandAlone = False Then
            sUnChecked = ""
            sChecked = " checked"
        Else
            sChecked = ""
            sUnChecked = " checked"
        End If

        Rain8X102Config = HTMLIncludes.FormatCell("<input type='radio' value='" & 0 & "' name ='Rain8X102ConfigUsed'" & sChecked & ">Ack on Poll Only" & _
        "&nbsp;&nbsp;&nbsp;<input  type='radio' value='" & 1 & "' name ='Rain8X102ConfigUsed'" & sUnChecked & ">Ack on Cmd and Poll", GlobalData.TABLEROWODD, "1", "Center")
    End Function

    ''' <summary>
    ''' Writes the Homeseer device section in one of two forms. Under HS3 it lists each mapping from
    ''' the HS3DEVICES INI section as a device code box with off and on state controls, followed by
    ''' one blank row for a new entry. Otherwise it shows a single comma-separated HomeseerDevices
    ''' text field. Nothing is written unless the Homeseer interview answer is true or expert mode
    ''' is on.
    ''' </summary>
    Public Sub AddHomeseerDevices(ByRef fs As FastString)
        Dim s2 As String
        Dim S As String
        Dim s3() As String
        Dim s4() As String
        Dim sStates() As String
        Dim x As Integer
        Dim F As FastString
        Dim n As Integer = 0

        Try
            'nothing to do if no homeseer devices
            If Not (Common.InterviewBoolean("Hardware_Homeseer") Or RTData.rtbExpertMode) Then Exit Sub

            If GlobalData.HS3 Then
                F = fs
                F.Add("<tr>&nbsp;</tr><tr><Table width='" & GlobalData.gTableWidth & "' border='5' frame='box'>")
                F.Add(HTMLIncludes.FormatCell("Homeseer X10-IO Devices", GlobalData.TABLEHEADER, "3", "Center"))
                F.Add("</tr><tr>")

                F.Add(HTMLIncludes.FormatCell("Device Code", GlobalData.TABLEHEADER, "1", "Center"))
                F.Add(HTMLIncludes.FormatCell("Off State", GlobalData.TABLEHEADER, "1", "Center"))
                F.Add(HTMLIncludes.FormatCell("On State", GlobalData.TABLEHEADER, "1", "Center"))
                F.Add("</tr>")

                s2 = GlobalData.hs.GetINISection("HS3DEVICES", "dalraTo.ini")

                ' An empty section or a lone = means there are no mappings. The section text is
                ' split on null characters into key=value entries, and any bare =, entry is
                ' skipped.
                If s2 <> "" And s2 <> "=" Then
                    s3 = Split(s2, vbNullChar)
                    For x = 0 To s3.Length - 1
                        If s3(x) <> "=," Then
                            s4 = Split(s3(x), "=")
                            ' Example: entry A5=Off,On gives hsdevice1 = A5, an off control
                            ' preselecting Off and an on control preselecting On. n counts only
                            ' the rows written, so the field suffixes stay consecutive when
                            ' entries are skipped. A value with no comma makes sStates(1) fail,
                            ' and the Catch block then ends the table at that row.
                            If s4.Length > 1 Then
                                n = n + 1
                                F.Add("<tr>")
                                F.Add(HTMLIncludes.FormatCell("<input type='text' name='hsdevice" & n & "' value='" & System.Net.WebUtility.HtmlEncode(s4(0)) & "'>", GlobalData.TABLEROWODD, "1", "Center"))
                                sStates = Split(s4(1), ",")
                                F.Add(HTMLIncludes.FormatCell(CAPIPulldown("hsdeviceOff" & n, s4(0), sStates(0)), GlobalData.TABLEROWODD, "1", "Center"))
                                F.Add(HTMLIncludes.FormatCell(CAPIPulldown("hsdeviceOn" & n, s4(0), sStates(1)), GlobalData.TABLEROWODD, "1", "Center"))
                                F.Add("</tr>")
                            End If
                        End If
                    Next
                End If
                F.Add("<tr>")
                ' The blank row takes the next number, so with three stored mappings it is
                ' hsdevice4, hsdeviceOff4 and hsdeviceOn4. Its state fields are plain text boxes
                ' because there is no device code to look up yet.
                n = n + 1
                F.Add(HTMLIncludes.FormatCell("<input type='text' name='hsdevice" & n & "' value=''>", GlobalData.TABLEROWODD, "1", "Center"))
                F.Add(HTMLIncludes.FormatCell("<input type='text' name='hsdeviceOff" & n & "' value=''>", GlobalData.TABLEROWODD, "1", "Center"))
                F.Add(HTMLIncludes.FormatCell("<input type='text' name='hsdeviceOn" & n & "' value=''>", GlobalData.TABLEROWODD, "1", "Center"))
                F.Add("</tr>")
                F.Add("</table>")
                F = Nothing
            Else
                ' A missing setting gives an empty string, so the text box starts blank.
                S = GlobalData.hs.GetIniSetting("RAIN8SETUP", "HomeseerDevices", "", "dalraTo.ini")

                F = fs
                F.Add("<tr>&nbsp;</tr><tr><Table width='" & GlobalData.gTableWidth & "' border='5' frame='box'>")
                F.Add(HTMLIncludes.FormatCell("Homeseer X10-IO Devices", GlobalData.TABLEHEADER, "1", "Center"))
                F.Add("</tr><tr>")

                F.Add(HTMLIncludes.FormatCell("Comma-separated list of Homeseer Devices to be used for valves or pumps<br><input type='text' name='HomeseerDevices' size='80' value='" & System.Net.WebUtility.HtmlEncode(S) & "'>", GlobalData.TABLEROWODD, "1", "Center"))

                F.Add("</tr>")
                F.Add("</table>")
                F = Nothing
            End If
        Catch E As Exception
            Common.hsWritelogEx("dalraTo", "AddHomeseerDevices", E.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a drop-down of the control labels Homeseer reports for device code sDC, preselecting
    ''' the label equal to sValue. If the device is not found (DeviceExists below 0) or has no
    ''' controls, it returns a four-character text box holding sValue instead. On an exception it
    ''' logs the error and returns an empty string.
    ''' </summary>
    Private Function CAPIPulldown(ByVal sName As String, ByVal sDC As String, ByVal sValue As String) As String
        Dim sTmp As String = ""
        Dim i As Integer
        Dim o() As Object
        Dim C As Object
        Dim V As Object

        Try
            i = GlobalData.hs.DeviceExists(sDC)

            If i > -1 Then
                o = GlobalData.oHS.CAPIGetControl(i)
                If o.Length > 0 Then
                    For Each C In o
                        ' Only an exact label match counts. If there is none, sTmp stays empty and
                        ' the leading blank option is the one marked selected.
                        If C.Label = sValue Then
                            sTmp = C.Label
                            Exit For
                        End If
                    Next
                    Using F As New FastString()
                        With F
                            .Add("<select class='formdropdown' name='" & sName & "' size='1'>")
                            If sTmp = "" Then
                                .Add("<option selected=' '></option>")
                            Else
                                .Add("<option value=' '></option>")
                            End If
                            For Each V In o
                                If V.Label = sTmp Then
                                    .Add("<option selected='")
                                Else
                                    .Add("<option value='")
                                End If
                                ' Each label is HTML-encoded both inside the option's attribute
                                ' and as its visible text.
                                .Add(System.Net.WebUtility.HtmlEncode(CStr(V.Label)))
                                .Add("'>")
                                .Add(System.Net.WebUtility.HtmlEncode(CStr(V.Label)))
                                .Add("</option>")
                            Next
                            .Add("</select>")
                            CAPIPulldown = .Value
                            .Dispose()
                        End With
                    End Using
                    Exit Function
                Else
                    CAPIPulldown = "<input type='text' size='4' name='" & sName & "' value='" & System.Net.WebUtility.HtmlEncode(sValue) & "'>"
                    Exit Function
                End If
            Else
                CAPIPulldown = "<input type='text' size='4' name='" & sName & "' value='" & System.Net.WebUtility.HtmlEncode(sValue) & "'>"

            End If
        Catch E As Exception
            Common.hsWritelogEx("dalraTo", "CAPIPulldown", E.Message)
            CAPIPulldown = ""
        End Try
    End Function

End Module
