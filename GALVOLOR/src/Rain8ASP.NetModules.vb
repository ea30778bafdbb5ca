Option Strict Off
Option Explicit On

Imports Scheduler
Imports System.Net.Sockets
Imports Microsoft.Win32

Partial Module Rain8ASP
    ''' <summary>
    ''' Builds the HTML for the hardware setup sections of a configuration page and appends it to
    ''' the FastString passed in: Rain8 Net/WiFi masters, EtherRain modules, Rain8 UPB and an
    ''' RF/powerline interface test. Each routine decides what to show from RTData.rtbExpertMode or
    ''' the matching InterviewBoolean answer. The Rain8 Net, UPB and interface-test routines append
    ''' nothing when their hardware is hidden, while the EtherRain routine writes hidden inputs
    ''' instead. Current values come from the RAIN8SETUP section of dalraTo.ini through
    ''' hs.GetIniSetting, and per-module field names come from Rain8Key with the module index.
    ''' RTData.rtiVersion, gGuest and bForInterview decide which action buttons appear, and any
    ''' exception is logged with hsWritelogEx under the routine's name.
    ''' </summary>
    Public Sub AddRain8Net(ByRef fs As FastString, Optional ByVal bForInterview As Boolean = False)
        Dim sExecuteItem As String
        Dim sHeading As String
        Dim sModuleNum As String
        Dim bShowRain8Net As Boolean
        Dim bShowRain8WiFi As Boolean
        Dim i As Short
        Dim nSub As Integer
        Try
            nSub = 20

            ' Expert mode shows both the Net and the WiFi variants whatever the interview says;
            ' otherwise each variant follows its own interview answer.
            If RTData.rtbExpertMode = True Then
                nSub = 30
                bShowRain8Net = True
                nSub = 40
                bShowRain8WiFi = True
                nSub = 50
            Else
                nSub = 60
                bShowRain8Net = InterviewBoolean("Hardware_Rain8Net")
                nSub = 70
                bShowRain8WiFi = InterviewBoolean("Hardware_Rain8WiFi")
                nSub = 80
            End If

            nSub = 90
            ' When neither variant is shown the routine leaves fs untouched.
            If Not bShowRain8Net And Not bShowRain8WiFi Then
                nSub = 100
                Exit Sub
            End If

            nSub = 120
            With fs
                nSub = 130
                ' Heading choice: both flags give "Rain8 Net and WiFi", Net alone gives "Rain8
                ' Net", and the Else can only mean WiFi alone, because the early exit already
                ' ruled out both being false.
                If bShowRain8Net Then
                    nSub = 140
                    If bShowRain8WiFi Then
                        nSub = 150
                        sHeading = "Rain8 Net and WiFi"
                        nSub = 160
                    Else
                        nSub = 170
                        sHeading = "Rain8 Net"
                        nSub = 180
                    End If
                    nSub = 190
                Else
                    nSub = 200
                    sHeading = "Rain8 WiFi"
                    nSub = 210
                End If
                nSub = 220
                ' One table is written per Rain8 Net master, for indexes 0 through
                ' rtiRain8NetMasterUbound inclusive, so an upper bound of 0 still gives one table.
                ' Each pass opens its table here and closes it at the end of the loop body.
                For i = 0 To RTData.rtiRain8NetMasterUbound
                    nSub = 230
                    .Add("<tr>&nbsp;</tr><tr><Table width='" & GlobalData.gTableWidth & "' border='5' frame='box'>")
                    nSub = 240
                    ' Only masters after the first get a number suffix. For i = 2 the heading
                    ' reads "Rain8 Net&nbsp;#&nbsp;3", while the first master keeps the plain
                    ' heading.
                    If i = 0 Then
                        nSub = 250
                        sModuleNum = ""
                        nSub = 260
                    Else
                        nSub = 270
                        sModuleNum = "&nbsp;#&nbsp;" & i + 1
                        nSub = 280
                    End If
                    nSub = 290
                    ' Versions 0 and 1 get only the heading cell, with no command buttons or poll
                    ' frame.
                    If RTData.rtiVersion = 0 Or
                                 RTData.rtiVersion = 1 Then
                        nSub = 300
                        .Add(FormatCell(sHeading & sModuleNum, TABLEHEADER, "3", "Center"))
                        nSub = 320
                        nSub = 330
                    Else
                        nSub = 340
                        ' While a unit poll runs and has not been aborted, a small frame loads the
                        ' poll page, so progress shows inside the table. The frame source is a
                        ' relative ASP URL normally and "\poll" when bTCPServer is set.
                        If gPollingForUnits And Not gAbortPoll Then
                            nSub = 350
                            If bTCPServer = False Then
                                nSub = 360
                                sExecuteItem = "/dalraTo/dalraTo.asp?Page=poll"
                                nSub = 370
                            Else
                                nSub = 380
                                sExecuteItem = "\poll"
                                nSub = 390
                            End If
                            nSub = 400
                            .Add(FormatCell(sHeading & sModuleNum, TABLEHEADER, "3", "Center"))
                            nSub = 410
                            .Add("</tr><tr>")
                            If Not gGuest Then
                                nSub = 420
                                ' Button names come from Rain8Key with the master index, which
                                ' ties each command to its master. CheckPort receives the
                                ' Rain8Port form field together with the button.
                                .Add(FormatCell("<input type='button' onClick='CheckPort(document.control.Rain8Port,this)' name ='" & Rain8Module.Rain8Key("Rain8AllOff", i) & "' value='Send All-Off Command'>", TABLEROWEVEN, "1", "Center"))
                            End If
                            nSub = 430
                            .Add(FormatCell("<IFRAME frameborder=0 scrolling='no' name='" & Rain8Module.Rain8Key("poll", i) & "' width='40' height='30'  src='" & sExecuteItem & "'></IFRAME>", TABLEROWEVEN, "1", "Center"))
                            If Not gGuest Then
                                nSub = 440
                                ' This button reuses the FindRain8Modules key of the search button
                                ' and is labelled as an abort. During a poll, posting it sends the
                                ' same key that started the search.
                                .Add(FormatCell("<input type='button' onClick='CheckPort(document.control.Rain8Port,this)' name='" & Rain8Module.Rain8Key("FindRain8Modules", i) & "' value='Abort Module Search'>", TABLEROWEVEN, "1", "Center"))
                            End If
                            nSub = 450
                        Else

                            nSub = 460
                            .Add(FormatCell(sHeading & sModuleNum, TABLEHEADER, "3", "Center"))
                            nSub = 470
                            .Add("</tr><tr>")
                            nSub = 480
                            ' Interview pages and guests see only the heading. Otherwise the
                            ' All-Off, Communication Test and Find buttons share one row.
                            If Not bForInterview And Not gGuest Then
                                nSub = 490
                                .Add(FormatCell("<input type='button' onClick='CheckPort(document.control.Rain8Port,this)' name ='" & Rain8Module.Rain8Key("Rain8AllOff", i) & "' value='Send All-Off Command'>", TABLEROWEVEN, "1", "Center"))
                                nSub = 500
                                .Add(FormatCell("<input type='button' onClick='CheckPort(document.control.Rain8Port,this)' name ='" & Rain8Module.Rain8Key("CommTest", i) & "' value='Communication Test'>", TABLEROWEVEN, "1", "Center"))
                                nSub = 510
                                .Add(FormatCell("<input type='button' onClick='CheckPort(document.control.Rain8Port,this)' name='" & Rain8Module.Rain8Key("FindRain8Modules", i) & "' value='Find Rain8 Modules'>", TABLEROWEVEN, "1", "Center"))
                                nSub = 520
                            End If
                            nSub = 530
                        End If
                    End If

                    nSub = 540
                    ' The response wait field is left out of interview pages. It shows 5000
                    ' milliseconds when the key is not stored.
                    If Not bForInterview Then
                        nSub = 551
                        .Add("</tr><tr>")
                        nSub = 561
                        .Add(FormatCell("Maximum time to wait for " & sHeading & sModuleNum & " response&nbsp;<input type='text' size='3' name='" & _
                        Rain8Key("Rain8NetDelay", i) & "' value='" & hs.GetIniSetting("RAIN8SETUP", _
                        Rain8Key("Rain8NetDelay", i), "5000", _
                        "dalraTo.ini") & "'>&nbsp;milliseconds", TABLEROWODD, "3", _
                        "Left"))
                        nSub = 580
                    End If

                    nSub = 590
                    .Add("</tr><tr>")
                    nSub = 600
                    ' Double quote characters are removed from the stored module list before it
                    ' goes into the single-quoted value attribute. When the key is absent, the
                    ' default list is gRain8NetUnitsDefault.
                    .Add(FormatCell("Comma-separated " & sHeading & sModuleNum & " Module Numbers&nbsp;<input type='text' size='12' name='" & _
                    Rain8Key("Rain8NetUnits", i) & "' value='" & _
                    Replace(hs.GetIniSetting("RAIN8SETUP", Rain8Key("Rain8NetUnits", i), gRain8NetUnitsDefault, "dalraTo.ini"), _
                    """", "") & "'>", TABLEROWODD, "3", "Left"))
                    ' The reset-device and restart-delay fields appear for every version except 0.
                    ' Both are empty when not stored and are stripped of double quotes like the
                    ' module list.
                    If Not RTData.rtiVersion = 0 Then
                        nSub = 591
                        .Add("</tr><tr>")
                        nSub = 601
                        .Add(FormatCell("Reset on no IP connection device&nbsp;<input type='text' size='30' name='" & _
                    Rain8Key("Rain8ResetDevice", i) & "' value='" & _
                    Replace(hs.GetIniSetting("RAIN8SETUP", Rain8Key("Rain8ResetDevice", i), "", "dalraTo.ini"), _
                    """", "") & "'>" & _
                        "&nbsp;&nbsp;&nbsp;Restart Delay&nbsp;<input type='text' size='2' name='" & _
                    Rain8Key("Rain8ResetDelay", i) & "' value='" & _
                    Replace(hs.GetIniSetting("RAIN8SETUP", Rain8Key("Rain8ResetDelay", i), "", "dalraTo.ini"), _
                    """", "") & "'>&nbsp;sec", TABLEROWODD, "3", "Left"))

            End If
                    ' Closes the per-master table opened at the top of the loop, so each master's
                    ' rows stay in their own bordered box.
                    .Add("</tr></table>")
                    nSub = 610
                Next i
                nSub = 620
            End With

        Catch ex As Exception
            nSub = 650
            ' Only the exception message is logged. Anything already appended to fs stays in the
            ' page.
            hsWritelogEx("dalraTo", "AddRain8Net", ex.Message)
        End Try
    End Sub


    Public Sub AddEtherRainMaster(ByRef fs As FastString, Optional ByVal bForInterview As Boolean = False)
        Dim sName As String
        Dim sPollOption As String
        Dim sChecki As String
        Dim sCheckb As String
        Dim sCheckc As String
        Dim sNetworkUnits As String
        Dim sCheckByIP As String
        Dim sCheckByName As String
        Dim sId As String
        Dim j As Short
        Dim x As Short

        Dim strIdentify As String
        Dim nSub As Integer
        Dim bShowEtherRain As Boolean
        Dim bShowEtherRainHeading As Boolean
        Try
            nSub = 20

            ' EtherRain is shown in expert mode or when the Hardware_EtherRain interview answer is
            ' true.
            If RTData.rtbExpertMode = True Then
                nSub = 30
                bShowEtherRain = True
                nSub = 50
            Else
                nSub = 60
                bShowEtherRain = InterviewBoolean("Hardware_EtherRain")
                nSub = 80
            End If

            nSub = 90
            ' The visible table is drawn only for versions above 1 with EtherRain shown. In every
            ' other case the stored settings are written as hidden inputs.
            If RTData.rtiVersion = 0 Or
                RTData.rtiVersion = 1 Or
                Not bShowEtherRain Then
                bShowEtherRainHeading = False
            Else
                bShowEtherRainHeading = True
            End If

            ' The hidden branch writes each module's name and type, plus the password, module
            ' count, delay and identify-by-IP flag, as hidden inputs holding the stored values.
            ' The settings then stay in the page's form without being displayed.
            If Not bShowEtherRainHeading Then
                nSub = 100

                'Create Hidden Options for hidden Form elements on the web page
                nSub = 230
                nSub = 810
                ' Hidden per-module fields cover indexes 0 through
                ' RTData.rtiEtherRainMasterUbound. The visible rows further down are counted from
                ' the EtherRainModules setting instead.
                For x = 0 To RTData.rtiEtherRainMasterUbound
                    nSub = 910
                    nSub = 91
                    nSub = 111
                    sName = Rain8Key("EtherName", x)
                    nSub = 113
                    fs.Add("<input type='hidden' name='" & sName & "' value='" & Replace(hs.GetIniSetting("RAIN8SETUP", sName, "", "dalraTo.ini"), """", "") & "'>")
                    sName = Rain8Key("EtherType", x)
                    nSub = 114
                    fs.Add("<input type='hidden' name='" & sName & "' value='" & Replace(hs.GetIniSetting("RAIN8SETUP", sName, "", "dalraTo.ini"), """", "") & "'>")
                    nSub = 2120
                Next x
                nSub = 13
                ' The INI default for the password is the CryptVBS result. The stored or default
                ' value passes through KeptPassword before it is written, and the visible password
                ' field uses the same expression.
                fs.Add("<input type='hidden' name= 'EtherPassword' value='" & KeptPassword(hs.GetIniSetting("RAIN8SETUP", "EtherPassword", CryptVBS("pw", "Ether"), "dalraTo.ini")) & "'>")
                nSub = 12
                nSub = 10
                fs.Add("<input type='hidden' name= 'EtherRainModules' value='" & hs.GetIniSetting("RAIN8SETUP", "EtherRainModules", "", "dalraTo.ini") & "'>")
                nSub = 11
                fs.Add("<input type='hidden' name= 'EtherDelay' value='" & hs.GetIniSetting("RAIN8SETUP", "EtherDelay", "", "dalraTo.ini") & "'>")
                nSub = 124
                ' EtherRainByIP defaults to "0" here, matching the check in the visible branch.
                fs.Add("<input type='hidden' name= 'EtherRainByIP' value='" & hs.GetIniSetting("RAIN8SETUP", "EtherRainByIP", "0", "dalraTo.ini") & "'>")
                nSub = 110

            Else
                'Create the table and display options
                nSub = 220
                fs.Add("<tr>&nbsp;</tr><tr><Table width='" & gTableWidth & "' border='5' frame='box'>")
                nSub = 120
                With fs

                    nSub = 170
                    sName = "EtherRain"
                    nSub = 231
                    .Add(FormatCell(sName & " Modules", TABLEHEADER, "3", "Center"))
                    nSub = 290
                    ' Action buttons appear only for versions above 1, outside interview mode, and
                    ' for non-guests.
                    If RTData.rtiVersion = 0 Or RTData.rtiVersion = 1 Or bForInterview Then
                        nSub = 330
                    Else
                        nSub = 470
                        .Add("</tr><tr>")
                        nSub = 480
                        If Not bForInterview And Not gGuest Then
                            ' Communication Test points CheckPort at the EtherIP field when
                            ' modules are identified by IP, and at the EtherName field otherwise.
                            If RTData.rtbEtherRainByIP Then
                                strIdentify = "EtherIP"
                            Else
                                strIdentify = "EtherName"
                            End If
                            nSub = 500
                            .Add(FormatCell("<input type='button' onClick='CheckPort(document.control." & strIdentify & ",this)' name ='CommTestEther' value='Communication Test'>", TABLEROWEVEN, "1", "Center"))
                            nSub = 510
                            .Add(FormatCell("<input type='submit' name='FindEtherModules' value='Find EtherRain Modules'><br>After discovery use Save Changes if found modules are correct", TABLEROWEVEN, "2", "Center"))
                            nSub = 520
                        End If
                        nSub = 530
                    End If
                    nSub = 240
                    .Add("</tr><tr>")
                    ' Poll option mapping: "1", which is also the default, checks "Request status
                    ' after command", and "0" checks "No status request". Any other stored value,
                    ' for example "2", checks "Request status every minute".
                    sPollOption = hs.GetIniSetting("RAIN8SETUP", "EtherPollOption", "1", "dalraTo.ini")
                    If sPollOption = "1" Then
                        sChecki = "checked"
                        sCheckb = ""
                        sCheckc = ""
                    Else
                        If sPollOption = "0" Then
                            sCheckc = "checked"
                            sChecki = ""
                            sCheckb = ""
                        Else
                            sCheckb = "checked"
                            sChecki = ""
                            sCheckc = ""
                        End If
                    End If

                    nSub = 560
                    .Add(FormatCell("Handling of Status from EtherRain" & _
                                 "<br><input type = 'radio' value='0' name='EtherPollOption' " & sCheckc & ">&nbsp; No status request" & _
                                 "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;<input type = 'radio' value='1' name='EtherPollOption' " & sChecki & ">&nbsp; Request status after command" & _
                                 "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;<input type = 'radio' value='2' name='EtherPollOption' " & sCheckb & ">&nbsp; Request status every minute", TABLEROWODD, "3", "Center"))
                    .Add("</tr><tr>")
                    nSub = 250
                    sNetworkUnits = hs.GetIniSetting("RAIN8SETUP", "EtherRainModules", "", "dalraTo.ini")
                    nSub = 260
                    ' Val reads only the leading number, so "" or "0" gives 0, which shows an
                    ' empty field and leaves x = 0. A value of "3" gives x = 2, which draws rows
                    ' for modules 1 to 3. A count outside the Short range makes CShort throw, and
                    ' the Catch logs it.
                    If CShort(Val(sNetworkUnits)) < 1 Then
                        nSub = 270
                        sNetworkUnits = ""
                        x = 0
                        nSub = 280
                    Else
                        nSub = 291
                        ' Storing Val's result back changes the text shown in the field; for
                        ' example "3 units" is displayed as "3".
                        sNetworkUnits = Val(sNetworkUnits)
                        x = CShort(Val(sNetworkUnits)) - 1
                        nSub = 301
                    End If
                    nSub = 310
                    .Add(FormatCell("Number of Modules&nbsp;<input type='text' size='3' name='EtherRainModules' value='" & sNetworkUnits & "'>", TABLEROWODD, "1", "Center"))
                    ' The identify radio buttons reflect the INI EtherRainByIP value, while the
                    ' module rows below are laid out by RTData.rtbEtherRainByIP.
                    If hs.GetIniSetting("RAIN8SETUP", "EtherRainByIP", "0", "dalraTo.ini") = "1" Then
                        sCheckByName = ""
                        sCheckByIP = " checked"
                    Else
                        sCheckByIP = ""
                        sCheckByName = " checked"
                    End If
                    .Add(FormatCell("<input type='radio' name='etherrainbyip' value='0'" & sCheckByName & ">&nbsp;Identify by Module Name" &
                               "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;<input type='radio' name='etherrainbyip' value='1'" & sCheckByIP & ">&nbsp;Identify by Static IP", TABLEROWODD, "2", "Center"))
                    .Add("</tr><tr>")
                    .Add(FormatCell("Password&nbsp;<input type='password' size='6' name='EtherPassword' value='" & KeptPassword(hs.GetIniSetting("RAIN8SETUP", "EtherPassword", _
                    CryptVBS("pw", "Ether"), "dalraTo.ini")) & "'>", TABLEROWODD, "1", "Center"))

                    nSub = 540
                    ' In interview mode a blank single cell takes the delay field's place, so the
                    ' row still fills its columns. The delay defaults to 5000 milliseconds.
                    If Not bForInterview Then
                        nSub = 561
                        .Add(FormatCell("Maximum time to wait for response&nbsp;<input type='text' size='3' name='EtherDelay' value='" & _
                        hs.GetIniSetting("RAIN8SETUP", "EtherDelay", "5000", "dalraTo.ini") & "'>&nbsp;milliseconds", TABLEROWODD, "2", "Center"))
                    Else
                        .Add(FormatCell("&nbsp;", TABLEROWODD, "1", "left"))
                        nSub = 580
                    End If
                    .Add("</tr>")

                    nSub = 221
                    ' At least one module row is drawn even with no modules configured, because x
                    ' stays 0. gEtherRainFound, gEtherIP and gEtherPort are indexed by j, so each
                    ' needs at least x + 1 entries; otherwise the exception stops output at that
                    ' row.
                    For j = 0 To x
                        ' LED image choice: found state 0 shows light blue, 2 shows green, and any
                        ' other value shows red.
                        If gEtherRainFound(j) = 0 Then
                            sId = "ltblue"
                        ElseIf gEtherRainFound(j) = 2 Then
                            sId = "green"
                        Else
                            sId = "red"
                        End If
                        .Add("<tr>")
                        ' When modules are identified by IP, the name is plain text and the IP and
                        ' port are editable. Otherwise the known IP:Port is plain text and the
                        ' name is editable.
                        If RTData.rtbEtherRainByIP Then
                            nSub = 600
                            .Add(FormatCell("<img src = ""/dalraTo/Images/led-" & sId & ".gif"">&nbsp;&nbsp;Module " & j + 1 & " Name&nbsp;" & Replace(hs.GetIniSetting("RAIN8SETUP", Rain8Key("EtherName", j), "", "dalraTo.ini"), """", ""), TABLEROWODD, "1", "Left"))
                            .Add(FormatCell("IP&nbsp;<input type='text' size='40' name='" & Rain8Key("EtherIP", j) & "' value='" & Replace(hs.GetIniSetting("RAIN8SETUP", Rain8Key("EtherIP", j), "", "dalraTo.ini"), """", "") & "'>&nbsp;&nbsp;&nbsp;Port&nbsp;<input type='text' size='3' name='" & Rain8Key("EtherPort", j) & "' value='" & Replace(hs.GetIniSetting("RAIN8SETUP", Rain8Key("EtherPort", j), "", "dalraTo.ini"), """", "") & "'>", TABLEROWODD, "2", "Left"))

                        Else
                            .Add(FormatCell("IP:Port&nbsp;" & gEtherIP(j) & ":" & gEtherPort(j), TABLEROWODD, "1", "Left"))
                            nSub = 601
                            ' Besides dropping double quotes, apostrophes in the name become
                            ' &#39;, so a name containing one cannot end the single-quoted value
                            ' attribute early.
                            .Add(FormatCell("<img src = ""/dalraTo/Images/led-" & sId & ".gif"">&nbsp;&nbsp;Module " & j + 1 & " Name&nbsp;<input type='text' size='12' name='" & Rain8Key("EtherName", j) & "' value='" & Replace(Replace(hs.GetIniSetting("RAIN8SETUP", Rain8Key("EtherName", j), "", "dalraTo.ini"), """", ""), "'", "&#39;") & "'>", TABLEROWODD, "2", "Left"))
                        End If
                        .Add("</tr>")
                        nSub = 610
                    Next
                    .Add("<tr>")
                    ' Rows are numbered from j, so this note sits after the last module row and
                    ' spans all three columns.
                    .Add(FormatCell("Note:  With multiple EtherRain modules the row position is significant as this will identify the module relative to zone definitions.  If the row order is changed then the zone names previously setup will no longer be associated with the same EtherRain module.", TABLEROWEVEN, "3", "Left"))
                    .Add("</tr>")
                    .Add("</table>")
                    nSub = 620
                End With
            End If
        Catch ex As Exception
            nSub = 371
            hsWritelogEx("dalraTo", "AddEtherRainMaster", ex.Message)
        End Try
    End Sub

    Public Sub AddRain8UPB(ByRef fs As FastString, Optional ByVal bForInterview As Boolean = False)
        Dim i As Integer
        Try
            i = 20
            ' The UPB section is shown in expert mode or when the Hardware_Rain8UPB interview
            ' answer is true; otherwise nothing is appended.
            If RTData.rtbExpertMode = False And Not InterviewBoolean("Hardware_Rain8UPB") Then
                i = 30
                Exit Sub
            End If
            i = 50
            With fs
                i = 60
                .Add("<tr>&nbsp;</tr><tr><Table width='" & GlobalData.gTableWidth & "' border='5' frame='box'>")
                i = 70
                .Add(FormatCell("Rain8 UPB", TABLEHEADER, "2", "Center"))
                i = 80
                .Add("</tr><tr>")
                i = 90
                ' Version 0, interview pages and guests get no command buttons. When present, both
                ' buttons pass the Rain8UPBPort field to CheckPort.
                If RTData.rtiVersion = 0 Then
                    i = 100
                Else
                    i = 110
                    If Not bForInterview And Not GlobalData.gGuest Then
                        i = 120
                        .Add(FormatCell("<input type='button' onClick='CheckPort(document.control.Rain8UPBPort,this)' name ='Rain8UPBAllOff' value='Send All-Off Command'>", TABLEROWEVEN, "1", "Center"))
                        i = 130
                        .Add(FormatCell("<input type='button' onClick='CheckPort(document.control.Rain8UPBPort,this)' name ='CommTestUPB' value='Communication Test'>", TABLEROWEVEN, "1", "Center"))
                        i = 140
                        .Add("</tr><tr>")
                        i = 150
                    End If
                    i = 160
                End If
                i = 170
                ' The module list defaults to empty and the UPB network ID to "1". Both fields
                ' share the row after the buttons, matching the two-column header.
                .Add(FormatCell("Comma-separated Rain8UPB Module Numbers&nbsp;<input type='text' size='12' name='Rain8UPBModules' value='" & hs.GetIniSetting("RAIN8SETUP", "Rain8UPBModules", "", "dalraTo.ini") & "'>", TABLEROWODD, "1", "Center"))
                i = 180
                .Add(FormatCell("UPB Network ID&nbsp;<input type='text' size='2' name='UPBNetID' value='" & hs.GetIniSetting("RAIN8SETUP", "UPBNetID", "1", "dalraTo.ini") & "'>", TABLEROWODD, "1", "Center"))
                i = 190
                .Add("</tr></table>")
                i = 200
            End With
        Catch ex As Exception
            i = 220
            hsWritelogEx("dalraTo", "AddRain8UPB", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes a two-column table with RF and powerline test submit buttons, named TestRF and
    ''' TestX10, for the interface hardware selected in the interview.
    ''' </summary>
    Private Sub AddInterfaceTest(ByRef fs As FastString)
        Dim bShowRF As Boolean
        Dim bShowPL As Boolean
        Dim sRFName As String
        Dim sPLName As String
        Dim sColSpan As String
        Dim i As Integer
        Try
            i = 20

            If RTData.rtbExpertMode = True Then
                i = 30
                bShowPL = True
                i = 40
                bShowRF = True
                i = 50
            Else
                i = 60
                ' The powerline test appears when either of the two X10 interview answers is true.
                ' The RF test follows the wireless answer alone.
                bShowPL = InterviewBoolean("Hardware_Rain8X10") Or InterviewBoolean("Hardware_Rain8X102")
                i = 70
                bShowRF = InterviewBoolean("Hardware_Rain8Wireless")
                i = 80
            End If

            i = 90
            If Not bShowPL And Not bShowRF Then
                i = 100
                Exit Sub
            End If

            i = 120
            ' The header spans two columns, so two buttons take one column each and a single
            ' button spans both.
            If bShowRF And bShowPL Then
                i = 130
                sColSpan = "1"
                i = 140
            Else
                i = 150
                sColSpan = "2"
                i = 160
            End If

            i = 170
            With fs
                i = 180
                .Add("<tr>&nbsp;</tr><tr><Table width='" & gTableWidth & "' border='5' frame='box'>")
                i = 190
                .Add(FormatCell("Interface Test", TABLEHEADER, "2", "Center"))
                i = 200
                .Add("</tr><tr>")
                i = 210
                ' Short labels are used on a narrow layout. For example, gTwipsPerPixel of 12 with
                ' a gTableWidth of "650" gives "Send A1 on/off via RF". If either test fails, the
                ' longer "Send Test" labels are used.
                If gTwipsPerPixel < 14.5 And Val(gTableWidth) < 700 Then
                    i = 220
                    sRFName = "Send A1 on/off via RF"
                    i = 230
                    sPLName = "Send A1 on/off via Powerline"
                    i = 240
                Else
                    i = 250
                    sRFName = "Send Test A1 on/off via RF"
                    i = 260
                    sPLName = "Send Test A1 on/off via Powerline"
                    i = 270
                End If
                ' Guests see the header with an empty row and no test buttons.
                If Not gGuest Then
                    i = 280
                    If bShowRF Then
                        i = 290
                        .Add(FormatCell("<input type='submit'  name ='TestRF' value='" & sRFName & "'>", TABLEROWEVEN, sColSpan, "Center"))
                        i = 300
                    End If
                    i = 310
                    If bShowPL Then
                        i = 320
                        .Add(FormatCell("<input type='submit'  name='TestX10' value='" & sPLName & "'>", TABLEROWEVEN, sColSpan, "Center"))
                        i = 330
                    End If
                End If
                i = 340
                ' Closes the table in every case that passed the early exit, including the guest
                ' view.
                .Add("</tr></table>")
                i = 350
            End With
        Catch ex As Exception
            i = 370
            hsWritelogEx("dalraTo", "AddInterfaceTest", ex.Message)
        End Try

    End Sub

End Module
