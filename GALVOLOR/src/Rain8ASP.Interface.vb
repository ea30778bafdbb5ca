' Builds the HTML for the Rain8 connection settings and appends it to the caller's FastString.
' AddInterface decides which module types to show: all of them in expert mode, otherwise those the
' interview answers report as fitted. For each type shown it reads the stored driver number from
' the RAIN8SETUP section of dalraTo.ini and writes a table row of radio buttons with that choice
' pre-checked, alongside text fields holding the stored port, IP and XAP values. AddRain8NetMaster
' writes a separate table with the Rain8Net master-module count and the status polling choice.
' Both methods read the shared flags rtbExpertMode and rtiVersion, and the form field names mostly
' mirror the INI keys they are filled from. Each method catches any exception and logs its
' message, and whatever HTML was appended before the failure stays in the buffer.
Partial Module Rain8ASP

    ''' <summary>
    ''' Appends a table with one row per fitted module type (Net/WiFi modules, UPB, Wireless, X10),
    ''' each holding the radio choices for how it connects to the PC. The current choices and field
    ''' values come from the RAIN8SETUP section of dalraTo.ini.
    ''' </summary>
    Public Sub AddInterface(ByRef fs As FastString)

        ' Default for every text-field lookup below, so a missing INI key gives this value instead
        ' of raising an error.
        Const Dblank As String = ""
        ' y is set to a new, rising step number before almost every statement, so at any moment it
        ' shows the last step reached.
        Dim y As Integer
        Dim i As Short
        ' Driver number for the section currently being built, parsed with Val and reused by every
        ' section in turn.
        Dim Rain8Driver As Short
        Dim X As String
        ' The four *selected strings each hold either " checked" or nothing and are spliced into
        ' the radio tags, so at most one radio per row is pre-checked from the stored driver
        ' number.
        Dim driverselected As String
        Dim netiomselected As String
        Dim rfxselected As String
        Dim upbOption As String
        Dim rfiselected As String
        Dim haveNet As Boolean
        Dim haveWiFi As Boolean
        Dim haveUPB As Boolean
        Dim haveWireless As Boolean
        Dim haveX10 As Boolean
        Dim haveX102 As Boolean
        Dim Desc As String
        Dim da2 As String
        ' Default driver number for the Wireless and X10 rows when their INI key is missing.
        Dim secondoption As String
        Try

            y = 20
            ' Expert mode shows every module type without consulting the interview.
            If rtbExpertMode Then
                y = 30
                haveNet = True
                y = 40
                haveWiFi = True
                y = 50
                haveX10 = True
                y = 60
                haveUPB = True
                y = 70
                haveWireless = True
                y = 80
                haveX102 = True
                y = 90
            Else
                y = 100
                ' Outside expert mode, each module type appears only if its interview answer is
                ' true.
                haveNet = InterviewBoolean("Hardware_Rain8Net")
                y = 110
                haveWiFi = InterviewBoolean("Hardware_Rain8WiFi")
                y = 120
                haveX10 = InterviewBoolean("Hardware_Rain8X10")
                y = 130
                haveX102 = InterviewBoolean("Hardware_Rain8X102")
                y = 140
                haveWireless = InterviewBoolean("Hardware_Rain8Wireless")
                y = 150
                haveNet = InterviewBoolean("Hardware_Rain8Net")
                y = 160
                haveUPB = InterviewBoolean("Hardware_Rain8UPB")
                y = 170
            End If

            y = 180
            ' Label for the shared Net/WiFi row. When neither module is fitted, this value goes
            ' unused because that row is skipped below.
            If haveNet Then
                y = 190
                If haveWiFi Then
                    y = 200
                    Desc = "Rain8 Net and<br>Rain8 WiFi"
                    y = 210
                Else
                    y = 220
                    Desc = "Rain8 Net"
                    y = 230
                End If
                y = 240
            Else
                y = 250
                Desc = "Rain8 WiFi"
                y = 260
            End If

            y = 270
            ' When the parent is not stand-alone, the Wireless and X10 rows default to option 2
            ' (the Homeseer X10 Interface). Otherwise they default to 0 (internal port). The same
            ' test decides below whether option 2 is offered at all.
            If (vbNullString <> "") Or (rtbParentIsStandAlone = False) Then
                y = 280
                secondoption = "2"
                y = 290
            Else
                y = 300
                secondoption = "0"
                y = 310
            End If

            y = 320
            With fs
                y = 330
                ' Opens the interface table. The header cell spans two columns because each later
                ' row has a description cell and an options cell.
                .Add("<tr>&nbsp;</tr><tr><Table width='" & gTableWidth & "' border='5' frame='box'>")
                y = 340
                .Add(FormatCell("Module PC Interface", TABLEHEADER, "2", "Center"))

                y = 350
                .Add("</tr>")

                y = 360
                ' Net and WiFi modules share one set of per-module rows, so either module alone is
                ' enough to produce them.
                If haveNet Or haveWiFi Then
                    'first row, modules

                    y = 370
                    ' One row per master module, indexed from 0 to rtiRain8NetMasterUbound. A
                    ' negative upper bound writes no rows. Every key for the row is built by
                    ' Rain8Key from the base name and i, so each module keeps its own settings.
                    For i = 0 To rtiRain8NetMasterUbound
                        y = 380
                        .Add("<tr>")

                        y = 390
                        ' The first module row has no number, and later rows show i + 1, so i = 1
                        ' reads "#&nbsp;2".
                        If i = 0 Then
                            y = 400
                            da2 = ""
                            y = 410
                        Else
                            y = 420
                            da2 = "<br>#&nbsp;" & i + 1
                            y = 430
                        End If

                        y = 440
                        .Add(FormatCell(Desc & da2, TABLEROWODD, "1", "Center"))

                        y = 450
                        ' Val turns the stored text into a number and yields 0 for text that is
                        ' empty or not numeric. For example, "abc" gives 0 and selects the
                        ' internal option.
                        Rain8Driver = Val(hs.GetINISetting("RAIN8SETUP", Rain8Key("Rain8Driver", i), "0", "dalraTo.ini"))

                        y = 460
                        ' Driver 1 checks XAP Address and driver 2 checks XAP Serial. Any other
                        ' number, including 0, checks the internal port.
                        If Rain8Driver = 1 Then
                            y = 470
                            rfxselected = " checked"
                            y = 480
                            netiomselected = ""
                            y = 490
                            driverselected = ""
                            y = 500
                        ElseIf Rain8Driver = 2 Then

                            y = 510
                            rfxselected = ""
                            y = 520
                            driverselected = " checked"
                            y = 530
                            netiomselected = ""
                            y = 540
                        Else
                            y = 550
                            driverselected = ""
                            y = 560
                            netiomselected = " checked"
                            y = 570
                            rfxselected = ""
                            y = 580
                        End If

                        y = 590
                        ' For rtiVersion 0 or 1, only the serial port can be edited. The driver is
                        ' fixed at 0 in a hidden field, and the stored IP, XAP and Netiom values
                        ' are carried as hidden fields, so they post back unchanged with the form.
                        If rtiVersion = 0 Or rtiVersion = 1 Then
                            y = 600
                            X = "<input type='hidden' name='" & Rain8Key("Rain8Driver", i) & "' value='0'>" & _
                                "<input type='hidden' name='" & Rain8Key("Rain8IP", i) & "' value='" & _
                                hs.GetINISetting("RAIN8SETUP", Rain8Key("Rain8IP", i), Dblank, "dalraTo.ini") & "'>" & _
                                "<input type='hidden' name='" & Rain8Key("Rain8XapAddress", i) & "' " & _
                                "value='" & hs.GetINISetting("RAIN8SETUP", Rain8Key("Rain8XapAddress", i), Dblank, "dalraTo.ini") & "'>" & _
                                "<input type='hidden' name='" & Rain8Key("NetiomAddress", i) & "' " & _
                                "value='" & hs.GetINISetting("RAIN8SETUP", Rain8Key("NetiomAddress", i), Dblank, "dalraTo.ini") & "'>" & _
                                "Internal via Serial Port&nbsp;&nbsp;&nbsp;" & _
                                "<input type='text' size='3' name='" & Rain8Key("Rain8Port", i) & "' " & _
                                "value='" & hs.GetINISetting("RAIN8SETUP", Rain8Key("Rain8Port", i), Dblank, "dalraTo.ini") & "'>"
                            y = 610
                        Else
                            y = 620
                            ' The three radios share the per-module Rain8Driver name, so the
                            ' browser lets only one be chosen. Each choice sits next to the text
                            ' field it uses: port and IP for 0, XAP address for 1, XAP serial
                            ' address for 2.
                            X = "<input type='radio' name='" & Rain8Key("Rain8Driver", i) & "' value='0'" & _
                                netiomselected & ">Internal via Port&nbsp;&nbsp;&nbsp;" & _
                                "<input type='text' size='3' name='" & Rain8Key("Rain8Port", i) & "' " & _
                                "value='" & hs.GetINISetting("RAIN8SETUP", Rain8Key("Rain8Port", i), Dblank, "dalraTo.ini") & "'>" & _
                                "&nbsp;&nbsp;IP&nbsp;" & _
                                "<input type='text' size='20' name='" & Rain8Key("Rain8IP", i) & "' " & _
                                "value='" & hs.GetINISetting("RAIN8SETUP", Rain8Key("Rain8IP", i), Dblank, "dalraTo.ini") & "'>" & _
                                "<br><input type='radio' name='" & Rain8Key("Rain8Driver", i) & "' value='1'" & _
                                rfxselected & ">External via XAP Address&nbsp;" & _
                                "<input type='text' size='45' name='" & Rain8Key("Rain8XapAddress", i) & "' " & _
                                "value='" & hs.GetINISetting("RAIN8SETUP", Rain8Key("Rain8XapAddress", i), Dblank, "dalraTo.ini") & "'>" & _
                                "<br><input type='radio' name='" & Rain8Key("Rain8Driver", i) & "' value='2'" & _
                                driverselected & ">External via XAP Serial&nbsp;&nbsp;&nbsp;&nbsp;" & _
                                "<input type='text' size='45' name='" & Rain8Key("NetiomAddress", i) & "' " & _
                                "value='" & hs.GetINISetting("RAIN8SETUP", Rain8Key("NetiomAddress", i), Dblank, "dalraTo.ini") & "'>"
                            y = 630
                        End If

                        y = 640
                        ' The options cell completes the row opened for module i.
                        .Add(FormatCell(X, TABLEROWODD, "1", "Left"))
                        y = 650
                        .Add("</tr>")
                        y = 660
                    Next i
                    y = 670
                End If

                y = 680
                ' UPB has a single module, so its row uses fixed key names rather than Rain8Key.
                If haveUPB Then
                    y = 690
                    .Add("<tr>")
                    y = 700
                    .Add(FormatCell("Rain8-UPB", TABLEROWODD, "1", "Center"))
                    y = 710
                    ' Same parsing as the per-module driver: a missing or non-numeric value gives
                    ' 0.
                    Rain8Driver = Val(hs.GetINISetting("RAIN8SETUP", "Rain8UPBDriver", "0", "dalraTo.ini"))

                    y = 720
                    ' UPB adds a fourth choice, 3, for the UPB plugin. Any number outside 1 to 3
                    ' falls back to the internal port.
                    If Rain8Driver = 1 Then
                        y = 730
                        rfxselected = " checked"
                        y = 740
                        netiomselected = ""
                        y = 750
                        driverselected = ""
                        y = 760
                        rfiselected = ""
                        y = 770
                    ElseIf Rain8Driver = 2 Then
                        y = 780
                        rfxselected = ""
                        y = 790
                        driverselected = " checked"
                        y = 800
                        netiomselected = ""
                        y = 810
                        rfiselected = ""
                        y = 820
                    ElseIf Rain8Driver = 3 Then
                        y = 830
                        driverselected = ""
                        y = 840
                        rfiselected = " checked"
                        y = 850
                        rfxselected = ""
                        y = 860
                        netiomselected = ""
                        y = 870
                    Else
                        y = 880
                        driverselected = ""
                        y = 890
                        netiomselected = " checked"
                        y = 900
                        rfxselected = ""
                        y = 910
                        rfiselected = ""
                        y = 920
                    End If

                    y = 930
                    ' The legacy layout mirrors the per-module one: the driver is fixed at 0, the
                    ' other stored values are carried in hidden fields, and only the port can be
                    ' edited.
                    If rtiVersion = 0 Or rtiVersion = 1 Then
                        y = 940
                        X = "<input type='hidden' name='Rain8UPBDriver' value='0'>" & _
                            "<input type='hidden' name='Rain8UPBIP' value='" & hs.GetINISetting("RAIN8SETUP", "Rain8UPBIP", Dblank, "dalraTo.ini") & "'>" & _
                            "<input type='hidden' name='Rain8UPBXapAddress' " & _
                            "value='" & hs.GetINISetting("RAIN8SETUP", "Rain8UPBXapAddress", Dblank, "dalraTo.ini") & "'>" & _
                            "<input type='hidden' name='NetiomAddressUPB' " & _
                            "value='" & hs.GetINISetting("RAIN8SETUP", "NetiomAddressUPB", Dblank, "dalraTo.ini") & "'>" & _
                            "Internal via Serial Port&nbsp;&nbsp;&nbsp;" & _
                            "<input type='text' size='3' name='Rain8UPBPort' " & _
                            "value='" & hs.GetINISetting("RAIN8SETUP", "Rain8UPBPort", Dblank, "dalraTo.ini") & "'>"
                        y = 950
                    Else
                        y = 960
                        ' The plugin radio (value 3) is offered only when the parent is not
                        ' stand-alone. If 3 is stored while stand-alone, rfiselected is set but
                        ' has no radio to land on, so no radio in the row starts checked.
                        If rtbParentIsStandAlone Then
                            y = 970
                            upbOption = ""
                            y = 980
                        Else
                            y = 990
                            upbOption = "<br><input type='radio' name='Rain8UPBDriver' value='3'" & rfiselected & ">" & _
                                "External via Homeseer UPB Plugin"
                            y = 1000
                        End If
                        y = 1010
                        ' upbOption is appended last, so the plugin choice, when present, appears
                        ' after the two XAP choices.
                        X = "<input type='radio' name='Rain8UPBDriver' value='0'" & _
                            netiomselected & ">Internal via Port&nbsp;&nbsp;&nbsp;" & _
                            "<input type='text' size='3' name='Rain8UPBPort' " & _
                            "value='" & hs.GetINISetting("RAIN8SETUP", "Rain8UPBPort", Dblank, "dalraTo.ini") & "'>" & _
                            "&nbsp;&nbsp;IP&nbsp;" & _
                            "<input type='text' size='20' name='Rain8UPBIP' " & _
                            "value='" & hs.GetINISetting("RAIN8SETUP", "Rain8UPBIP", Dblank, "dalraTo.ini") & "'>" & _
                            "<br><input type='radio' name='Rain8UPBDriver' value='1'" & _
                            rfxselected & ">External via XAP Address&nbsp;" & _
                            "<input type='text' size='45' name='Rain8UPBXapAddress' " & _
                            "value='" & hs.GetINISetting("RAIN8SETUP", "Rain8UPBXapAddress", Dblank, "dalraTo.ini") & "'>" & _
                            "<br><input type='radio' name='Rain8UPBDriver' value='2'" & _
                            driverselected & ">External via XAP Serial&nbsp;&nbsp;&nbsp;&nbsp;" & _
                            "<input type='text' size='45' name='NetiomAddressUPB' " & _
                            "value='" & hs.GetINISetting("RAIN8SETUP", "NetiomAddressUPB", Dblank, "dalraTo.ini") & "'>" & upbOption
                        y = 1020
                    End If

                    y = 1030
                    .Add(FormatCell(X, TABLEROWODD, "1", "Left"))
                    y = 1040
                    .Add("</tr>")
                    y = 1050
                End If

                y = 1060
                ' Wireless has one row and stores its choice under RFInterfaceOption instead of a
                ' driver key.
                If haveWireless Then
                    y = 1070
                    .Add("<tr>")
                    y = 1080
                    .Add(FormatCell("Rain8-Wireless", TABLEROWODD, "1", "Center"))
                    y = 1090
                    netiomselected = ""
                    y = 1100
                    rfxselected = ""

                    y = 1110
                    ' A missing key takes secondoption. For a non-stand-alone parent, that makes
                    ' option 2 the starting choice.
                    Rain8Driver = Val(hs.GetINISetting("RAIN8SETUP", "RFInterfaceOption", secondoption, "dalraTo.ini"))
                    y = 1120
                    ' A stored 2 is honoured only when option 2 is offered. Otherwise it falls
                    ' through to the last branch, so a stored 2 on a stand-alone parent checks the
                    ' XAP radio (value 1).
                    If Rain8Driver = 0 Then
                        y = 1130
                        netiomselected = " checked"
                        y = 1140
                        rfxselected = ""
                        y = 1150
                        rfiselected = ""
                        y = 1160
                    ElseIf Rain8Driver = 2 And ((vbNullString <> "") Or (rtbParentIsStandAlone = False)) Then
                        y = 1170
                        rfxselected = ""
                        y = 1180
                        rfiselected = " checked"
                        y = 1190
                        netiomselected = ""
                        y = 1200
                    Else
                        y = 1210
                        rfiselected = ""
                        y = 1220
                        rfxselected = " checked"
                        y = 1230
                        netiomselected = ""
                        y = 1240
                    End If

                    y = 1250
                    ' Under rtiVersion 0 or 1 there is no XAP choice. The row offers either the
                    ' internal port plus the Homeseer X10 Interface, or only a fixed hidden 0 with
                    ' a port field.
                    If rtiVersion = 0 Or rtiVersion = 1 Then
                        y = 1260
                        ' In this layout there is no value-1 radio. A stored 1 sets rfxselected
                        ' with nothing to check, and both radios start unchecked.
                        If (vbNullString <> "") Or (rtbParentIsStandAlone = False) Then
                            y = 1270
                            X = "<input type='radio' name='RFInterfaceOption' value='0'" & netiomselected & ">Internal via Port&nbsp;&nbsp;&nbsp;" & _
                                "<input type='text' size='3' name='Rain8RFPort' " & _
                                "value='" & hs.GetINISetting("RAIN8SETUP", "Rain8RFPort", Dblank, "dalraTo.ini") & "'>"
                            y = 1280
                            X = X & "<br><input type='radio' name='RFInterfaceOption' value='2'" & rfiselected & ">via Homeseer X10 Interface"
                            y = 1290
                        Else
                            y = 1300
                            X = "<input type='hidden' name='RFInterfaceOption' value='0'>" & _
                                "Internal via Serial Port&nbsp;&nbsp;&nbsp;" & _
                                "<input type='text' size='3' name='Rain8RFPort' " & _
                                "value='" & hs.GetINISetting("RAIN8SETUP", "Rain8RFPort", Dblank, "dalraTo.ini") & "'>"
                            y = 1310
                        End If
                        y = 1320
                    Else
                        y = 1330
                        ' The XAP field is posted as X10XapTargetAddress_1 but filled from the INI
                        ' key X10XapTargetAddress1, without the underscore.
                        X = "<input type='radio' name='RFInterfaceOption' value='0'" & _
                            netiomselected & ">Internal via Port&nbsp;&nbsp;&nbsp;" & _
                            "<input type='text' size='3' name='Rain8RFPort' " & _
                            "value='" & hs.GetINISetting("RAIN8SETUP", "Rain8RFPort", Dblank, "dalraTo.ini") & "'>" & _
                            "<br><input type='radio' name='RFInterfaceOption' value='1'" & _
                            rfxselected & ">External via XAP Address&nbsp;" & _
                            "<input type='text' size='45' name='X10XapTargetAddress_1' " & _
                            "value='" & hs.GetINISetting("RAIN8SETUP", "X10XapTargetAddress1", Dblank, "dalraTo.ini") & "'>"
                        y = 1340
                        ' The Homeseer X10 Interface choice is added under the same condition that
                        ' allows a stored 2 to be pre-checked above.
                        If (vbNullString <> "") Or (rtbParentIsStandAlone = False) Then
                            y = 1350
                            X = X & "<br><input type='radio' name='RFInterfaceOption' value='2'" & rfiselected & ">via Homeseer X10 Interface"
                            y = 1360
                        End If
                        y = 1370
                    End If
                    y = 1380
                    .Add(FormatCell(X, TABLEROWODD, "1", "Left"))
                    y = 1390
                    .Add("</tr>")
                    y = 1400
                End If

                y = 1410
                ' X10 and X10-2 share one row and one X10InterfaceOption setting. Desc only
                ' changes the label to show which modules are fitted.
                If haveX10 Or haveX102 Then
                    y = 1420
                    .Add("<tr>")
                    y = 1430
                    If haveX10 Then
                        y = 1440
                        If haveX102 Then
                            y = 1450
                            Desc = "Rain8 X10 and<br>Rain8 X10-2"
                            y = 1460
                        Else
                            y = 1470
                            Desc = "Rain8 X10"
                            y = 1480
                        End If
                        y = 1490
                    Else
                        y = 1500
                        Desc = "Rain8 X10-2"
                        y = 1510
                    End If
                    y = 1520
                    .Add(FormatCell(Desc, TABLEROWODD, "1", "Center"))
                    y = 1530
                    netiomselected = ""
                    y = 1540
                    rfxselected = ""

                    y = 1550
                    ' As with Wireless, a missing key takes secondoption as the starting choice.
                    Rain8Driver = Val(hs.GetINISetting("RAIN8SETUP", "X10InterfaceOption", secondoption, "dalraTo.ini"))
                    y = 1560
                    ' The mapping matches the Wireless row, but option 2 is flagged through
                    ' driverselected. A stored 2 on a stand-alone parent falls to the last branch
                    ' and checks XAP (value 1).
                    If Rain8Driver = 0 Then
                        y = 1570
                        netiomselected = " checked"
                        y = 1580
                        rfxselected = ""
                        y = 1590
                        driverselected = ""
                        y = 1600
                    ElseIf Rain8Driver = 2 And ((vbNullString <> "") Or (rtbParentIsStandAlone = False)) Then
                        y = 1610
                        rfxselected = ""
                        y = 1620
                        driverselected = " checked"
                        y = 1630
                        netiomselected = ""
                        y = 1640
                    Else
                        y = 1650
                        driverselected = ""
                        y = 1660
                        rfxselected = " checked"
                        y = 1670
                        netiomselected = ""
                        y = 1680
                    End If

                    y = 1690
                    ' The legacy X10 layout matches the Wireless one: either port plus the
                    ' Homeseer X10 Interface, or a hidden fixed 0 with a port field.
                    If rtiVersion = 0 Or rtiVersion = 1 Then
                        y = 1700
                        If (vbNullString <> "") Or (rtbParentIsStandAlone = False) Then
                            y = 1710
                            X = "<input type='radio' name='X10InterfaceOption' value='0'" & netiomselected & ">Internal via Port&nbsp;&nbsp;&nbsp;" & _
                                "<input type='text' size='3' name='Rain8X10Port' " & _
                                "value='" & hs.GetINISetting("RAIN8SETUP", "Rain8X10Port", Dblank, "dalraTo.ini") & "'>"
                            y = 1720
                            X = X & "<br><input type='radio' name='X10InterfaceOption' value='2'" & driverselected & ">via Homeseer X10 Interface"
                            y = 1730
                        Else
                            y = 1740
                            X = "<input type='hidden' name='X10InterfaceOption' value='0'>" & _
                                "Internal via Serial Port&nbsp;&nbsp;&nbsp;" & _
                                "<input type='text' size='3' name='Rain8X10Port' " & _
                                "value='" & hs.GetINISetting("RAIN8SETUP", "Rain8X10Port", Dblank, "dalraTo.ini") & "'>"
                            y = 1750
                        End If
                        y = 1760
                    Else
                        y = 1770
                        ' Unlike Wireless, the X10 internal option also carries an IP field. Its
                        ' XAP field is posted as X10XapTargetAddress_0 and filled from the INI key
                        ' X10XapTargetAddress0.
                        X = "<input type='radio' name='X10InterfaceOption' value='0'" & _
                            netiomselected & ">Internal via Port&nbsp;&nbsp;&nbsp;" & _
                            "<input type='text' size='3' name='Rain8X10Port' " & _
                            "value='" & hs.GetINISetting("RAIN8SETUP", "Rain8X10Port", Dblank, "dalraTo.ini") & "'>" & _
                            "&nbsp;&nbsp;IP&nbsp;" & _
                            "<input type='text' size='20' name='Rain8X10IP' " & _
                            "value='" & hs.GetINISetting("RAIN8SETUP", "Rain8X10IP", Dblank, "dalraTo.ini") & "'>" & _
                            "<br><input type='radio' name='X10InterfaceOption' value='1'" & _
                            rfxselected & ">External via XAP Address&nbsp;" & _
                            "<input type='text' size='45' name='X10XapTargetAddress_0' " & _
                            "value='" & hs.GetINISetting("RAIN8SETUP", "X10XapTargetAddress0", Dblank, "dalraTo.ini") & "'>"
                        y = 1780
                        If (vbNullString <> "") Or (rtbParentIsStandAlone = False) Then
                            y = 1790
                            X = X & "<br><input type='radio' name='X10InterfaceOption' value='2'" & driverselected & ">via Homeseer X10 Interface"
                            y = 1800
                        End If
                        y = 1810
                    End If
                    y = 1820
                    .Add(FormatCell(X, TABLEROWODD, "1", "Left"))
                    y = 1830
                    .Add("</tr>")
                    y = 1840
                End If
                y = 1850
                ' Reached only when no exception occurred, because the catch block appends nothing
                ' to fs.
                .Add("</Table>")
                y = 1860
            End With

        Catch ex As Exception
            y = 1880
            ' Only the exception message is logged. The HTML appended before the failure stays in
            ' fs.
            hsWritelogEx("dalraTo", "AddInterface", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Writes a three-column table for Rain8Net. It shows the master-module count, or a hidden
    ''' count of 1 when that count cannot apply, followed by a row of radios choosing how module
    ''' status is polled.
    ''' </summary>
    Public Sub AddRain8NetMaster(ByRef fs As FastString)

        '*******************************************************************************************
        ' Adds the necessary information on who the Rain8net, Rain8WiFi devices are communcating through
        ' The PC... the Master modules..
        '*******************************************************************************************

        Dim X As String
        Dim r8NmodulesNo As String
        Dim Sel1 As String
        Dim sel0 As String
        Dim sel2 As String
        Dim func As String
        Dim haveNet As Boolean
        Dim haveWiFi As Boolean
        Dim IsInvalid As Boolean
        Dim y As Integer
        Try

            y = 20
            ' As in AddInterface, expert mode treats both Net and WiFi as fitted. Otherwise the
            ' interview answers decide.
            If rtbExpertMode Then
                y = 30
                haveNet = True
                y = 40
                haveWiFi = True
                y = 50
            Else
                y = 60
                haveNet = InterviewBoolean("Hardware_Rain8Net")
                y = 70
                haveWiFi = InterviewBoolean("Hardware_Rain8WiFi")
                y = 80
            End If

            y = 90
            ' The count is not offered under rtiVersion 0 or 1, or when neither Net nor WiFi is
            ' fitted. For example, rtiVersion 2 with only WiFi fitted offers it.
            If rtiVersion = 0 Or (rtiVersion = 1) Or (haveNet = False And haveWiFi = False) Then
                IsInvalid = True
            Else
                IsInvalid = False
            End If

            y = 220
            ' The table is opened before the branch, so both branches add their header into the
            ' same table.
            fs.Add("<tr>&nbsp;</tr><tr><Table width='" & gTableWidth & "' border='5' frame='box'>")

            If IsInvalid Then
                y = 100
                ' With the count not offered, a hidden field still posts Rain8NetMasterModules as
                ' 1.
                fs.Add("<input type='hidden' name='Rain8NetMasterModules' value='1'>")
                y = 230
                fs.Add(FormatCell(" Rain8Net Communication", TABLEHEADER, "3", "Center"))
                y = 110
            Else
                y = 120
                With fs
                    y = 130
                    If haveNet Then
                        y = 140
                        If haveWiFi Then
                            y = 150
                            func = "Rain8 Net and Rain8 WiFi"
                            y = 160
                        Else
                            y = 170
                            func = "Rain8 Net"
                            y = 180
                        End If
                        y = 190
                    Else
                        y = 200
                        func = "Rain8 WiFi"
                        y = 210
                    End If
                    y = 231
                    .Add(FormatCell(func & " Master Modules", TABLEHEADER, "3", "Center"))
                    y = 240
                    .Add("</tr><tr>")
                    y = 250
                    ' A missing key gives "1", so a fresh setup shows one master module.
                    r8NmodulesNo = hs.GetINISetting("RAIN8SETUP", "Rain8NetMasterModules", "1", "dalraTo.ini")
                    y = 260
                    ' Val normalises the stored text. "03" displays as 3, while "0", a negative
                    ' number or non-numeric text displays as an empty box.
                    If Val(r8NmodulesNo) < 1 Then
                        y = 270
                        r8NmodulesNo = ""
                        y = 280
                    Else
                        y = 290
                        r8NmodulesNo = Val(r8NmodulesNo)
                        y = 300
                    End If

                    y = 310
                    ' The count box is embedded in a single cell spanning all three columns, with
                    ' a note that each PC port connection has its own master.
                    .Add(FormatCell("Number of " & func & " Master modules&nbsp;<input type='text' size='3' name='Rain8NetMasterModules' value='" _
                        & r8NmodulesNo & "'>&nbsp;(One master per PC port connection)", TABLEROWODD, "3", "Center"))
                End With
            End If

            y = 550
            ' The polling row is written in both branches, so the poll choice is always offered
            ' even when the count is hidden.
            fs.Add("</tr><tr>")
            ' The default is passed as the number 1, so a missing key compares equal to CStr(1)
            ' below and selects "Request status after command".
            X = hs.GetINISetting("RAIN8SETUP", "Rain8NetPollOption", 1, "dalraTo.ini")
            ' "1" checks after-command polling and "0" checks no polling. Any other text,
            ' including "2" or an unreadable value, checks polling every minute.
            If X = CStr(1) Then
                Sel1 = "checked"
                sel2 = ""
                sel0 = ""
            ElseIf X = CStr(0) Then
                sel0 = "checked"
                Sel1 = ""
                sel2 = ""
            Else
                sel2 = "checked"
                Sel1 = ""
                sel0 = ""
            End If
            y = 560
            With fs
                .Add(FormatCell("Handling of Status from Rain8Net<br>" & _
                    "<input type = 'radio' value='0' name='Rain8NetPollOption' " & sel0 & ">&nbsp; No status request&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;" & _
                    "<input type = 'radio' value='1' name='Rain8NetPollOption' " & Sel1 & ">&nbsp; Request status after command&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;" & _
                    "<input type = 'radio' value='2' name='Rain8NetPollOption' " & sel2 & ">&nbsp; Request status every minute", TABLEROWODD, "3", "Center"))
            End With

            y = 320
            ' Closes the last row and the table, in both the valid and invalid cases.
            fs.Add("</tr></table>")
        Catch ex As Exception
            y = 370
            ' As in AddInterface, only the message is logged, and the partly written table stays
            ' in fs.
            hsWritelogEx("dalraTo", "AddRain8NetMaster", ex.Message)
        End Try

    End Sub

End Module
