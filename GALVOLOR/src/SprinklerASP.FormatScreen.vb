Partial Module SprinklerASP
#Region "Status Screen"

    ''' <summary>
    ''' Builds the full status page as one HTML form. Submit names such as disable&lt;k&gt;,
    ''' enable&lt;k&gt; and soil&lt;k&gt; carry the zone index k, and area fields carry the area
    ''' index i.
    ''' </summary>
    Private Function FormatScreen(ByVal oRequest As Object) As String
        ' sInfo is reused for unrelated jobs in turn. It holds the refresh value for the header,
        ' then scratch text while zone-sort keys are built, then picture and link HTML for the
        ' current site, area or zone, then the temporary restriction reason, then the moisture
        ' percentage, and finally the finished page. Each use overwrites the last, so the header
        ' has to be emitted before the sort keys are built, and no step may expect an earlier
        ' value to survive.
        Dim tmp As String, sInfo As String
        ' i walks areas and k walks zones. j changes role several times: it is the area counter
        ' when the per-area arrays are filled and when strategies are scanned, the suffix counter
        ' for duplicate zone-sort keys, and, inside the zone loop, the area index of the zone
        ' being drawn.
        Dim i As Short, j As Short, k As Short
        Dim b As Boolean
        Dim bSeasonHalt As Boolean
        Dim aSort As SortedList(Of String, Short)
        Dim x As Date = DateAdd(DateInterval.Day, 6, Now)
        ' Both arrays hold eight entries indexed by area 0 to 7, so the area loops need
        ' rtiAreaUbound to be 7 or less. minutes holds the Program # shown for each area, and
        ' duration2 holds each area's round-robin factor. Both are filled before the area loop and
        ' then changed as zones are met.
        Dim minutes(7) As Int16
        Dim duration2(7) As Int16
        Dim P As Int32
        Dim dow() As String, dc() As String
        Dim sArea As String, sTmp As String, sGray As String
        Dim aLastTime As String
        Dim sZoneCode As String, sDeviceName As String, timecode As String
        Dim bLinkRTF As Boolean, IsRoundRobin As Boolean, Duration1finished As Boolean
        Dim iMonth As Short
        Dim iDevRef As Integer
        Dim oDev As Object
        Dim openclose As Short
        Dim sLed As String, sStatusText As String
        Dim sSeconds As String, sSeconds2 As String, sTime As String, sTimeDay As String
        Dim tmp2 As String, projectedText As String, statcolor As String
        Dim pos As Short
        Dim nDuration As Short
        ' Seconds handed to VolumeRemaining for each zone. It starts as the full scaled duration.
        ' It is replaced by the remaining seconds when the run is due today, when manual mode is
        ' on, or when the zone is in round robin.
        Dim iSecondsLeft As Integer
        Dim sSinceMidnightStart As Single
        ' Holds the picture entry found most recently. Its Filename, WIDTH and HEIGHT are written
        ' into the popup2 call for the site, the area or the zone.
        Dim PI As PictureInfo
        Try
            ' Cutoff 167 hours from now, taken once so every zone on the page is compared with the
            ' same moment. A zone whose next auto time lies past it is shown as a week or more
            ' away. A zone due exactly 167 hours ahead is not past the cutoff and still shows its
            ' day and time.
            Dim dm As DateTime = CDate(DateAdd(DateInterval.Hour, 167, Now))
            P = 391
            ' Called inside the Try and before the builder exists, so an exception from it also
            ' ends in the empty-page result.
            ReadWeeksMoisture()

            ' Every part of the page is appended to sb in display order. Helpers return their HTML
            ' as strings to be appended, except AddPopupHelp, which is given sb and writes into it
            ' directly.
            Using sb As New FastString
                P = 20
                ' Labels are indexed by each area's control strategy, 0 to 4, in the same order as
                ' the Select Case branches below. Every area header looks up its label here, so in
                ' area-sort mode a strategy outside 0 to 4 throws and the page comes back empty.
                dow = {"Day of Week", "Odd-Even", "Interval", "Measured", "Calculated ET"}
                P = 30
                ' Index 0 is shown as Sunday. An area watering Monday, Wednesday and Friday is
                ' rendered "(_M_W_F_)".
                dc = {"S", "M", "T", "W", "T", "F", "S"}

                '--------------------------------------------------------------------
                P = 40
                ' The device whose code is rtsHouseCode followed by 26 is read once per page. Its
                ' on state drives the master controls: Restart and Resume when it is on, Stop All
                ' and Pause when it is off. While it is on, the manual-mode cell is left blank.
                RTData.rtbASPStop = hs.isOn(RTData.rtsHouseCode & 26)
                P = 50

                ' A non-numeric refresh setting is passed to the header as "0".
                If IsNumeric(gStatusRefresh) Then
                    P = 60
                    ' Only the two CustomHeader calls below read this value. The HS3 path never
                    ' passes it on.
                    sInfo = gStatusRefresh
                    P = 70
                Else
                    P = 80
                    sInfo = "0"
                    P = 90
                End If
                P = 100
                sb.Add("<html><head>")
                P = 110
                ' Version 0 leaves out the calendar and picture popups. The same test hides
                ' calendar, picture and zone-time links further down.
                If RTData.rtiVersion = 0 Then
                    P = 120
                Else
                    P = 130
                    sb.Add(CalendarPopup(oRequest, False))
                    P = 140
                    sb.Add(PicturePopup(oRequest))
                    P = 150
                End If
                P = 160
                ' Unlike the calendar and picture popups, the zone-time popup is added for every
                ' version, including version 0.
                sb.Add(ZoneTimePopup(oRequest))
                P = 170
                ' AddPopupHelp writes into sb itself instead of returning a string like the other
                ' popup helpers.
                If bHeaderHelp Then
                    P = 180
                    AddPopupHelp(sb)
                    P = 190
                End If
                sb.Add(ConfirmPopup())
                ' The HS3 path takes its header from AddSprinklerLinks and never calls
                ' CustomHeader. The other path uses the full custom header unless
                ' excludeHeaderAndFooter selects the reduced one.
                If HS3 Then
                    sb.Add(AddSprinklerLinks(oRequest))
                    P = 200
                Else
                    If excludeHeaderAndFooter = False Then
                        Using hs2 As New FastString
                            P = 210
                            ' The title is "Zone Status" followed directly by gDisplayVersion. No
                            ' separator is added here, so any spacing must come from
                            ' gDisplayVersion itself.
                            hs2.Add("Zone Status")
                            P = 220
                            hs2.Add(gDisplayVersion)
                            P = 230
                            sb.Add(HTMLIncludes.CustomHeader(hs2.Value, gOnLoad, bca, "x", styleSheet, "", sInfo, "", "", "", "", oRequest))
                            hs2.Dispose()
                        End Using

                        P = 250
                    Else
                        P = 260
                        ' The reduced header keeps gOnLoad, the refresh value and the request, and
                        ' passes blanks or "no"/"yes" for the remaining arguments.
                        sb.Add(HTMLIncludes.CustomHeader("", gOnLoad, "", "x", "", "no", sInfo, "no", "no", "", "yes", oRequest))
                        P = 270
                    End If
                End If

                ' aSort maps a sort key to a zone index. SortedList keeps its keys ordered, so its
                ' Values list fixes the order in which zone rows are drawn in every area pass.
                ' Which of the two key schemes below is used depends only on bAreaSort.
                aSort = New SortedList(Of String, Short)
                P = 280
                If bAreaSort Then
                    P = 1681
                    ' Loop bounds include rtiZoneUbound, so it is the last zone index and not the
                    ' zone count. Every zone loop on this page uses the same bound.
                    For k = 0 To CShort(RTData.rtiZoneUbound)
                        tmp = "000" & k
                        ' Area-sort keys are the zone index padded to three digits, so zone 7
                        ' gives "007" and the order follows the index. Keys stay unique only for
                        ' indices 0 to 999. A duplicate key makes Add throw, and the whole page
                        ' then comes back empty.
                        aSort.Add(tmp.Substring(tmp.Length - 3), k)
                    Next
                    P = 290
                    ' sArea is the label of the sort button, and it names the other mode.
                    ' Area-sort mode shows "Zone Sort" and zone-sort mode shows "Area Sort". The
                    ' button is always submitted under the name areasort.
                    sArea = "Zone Sort"
                    P = 300
                Else
                    P = 1682
                    For k = 0 To CShort(RTData.rtiZoneUbound)
                        ' Zone-sort key is the first character of the device code plus the rest of
                        ' the code padded or cut to three digits. "A5" gives "A005" and "B12"
                        ' gives "B012", so zones sort by that letter and then numerically. An
                        ' empty device code makes Substring throw.
                        sInfo = "000" & RTData.rtsZoneDeviceCode(k).Substring(1)
                        tmp = RTData.rtsZoneDeviceCode(k).Substring(0, 1) & sInfo.Substring(sInfo.Length - 3)
                        j = 0
                        ' A repeated key gets the counter appended until it is unique, so "A005"
                        ' becomes "A0050" and then "A00501". Add therefore never sees a duplicate
                        ' in this branch.
                        Do While aSort.ContainsKey(tmp)
                            tmp &= j
                            j += 1
                        Loop
                        aSort.Add(tmp, CShort(k))
                    Next
                    P = 310
                    sArea = "Area Sort"
                    P = 320
                End If
                ' A key-ordered view of the zone indexes. In area-sort mode it is walked once per
                ' area pass. In zone-sort mode it is walked in the single pass that draws every
                ' zone.
                Dim v As IList(Of Short) = aSort.Values

                P = 330
                sb.Add("<div><center><small>")
                P = 340
                ' With no action attribute, the form posts back to the page's own address. Every
                ' button and field on the page sits inside this one form. A post therefore carries
                ' all text values, the boxes that are checked, and the name and value of the one
                ' submit button that was pressed.
                sb.Add("<form name='sprinklers' method='post'>")
                P = 350
                ' Hidden fields sent with every post: clientinput and exitbutton as "yes", exit as
                ' an empty value and page as "sprinkler".
                sb.Add("<input type='hidden' name='clientinput' value='yes'>")
                P = 360
                sb.Add("<input type='hidden' name='exitbutton' value='yes'>")
                sb.Add("<input type='hidden' name='exit' value=''>")
                P = 370
                sb.Add("<input type='hidden' name='page' value='sprinkler'>")

                ' Guests get no master controls. The area and zone rows follow either way.
                If gGuest = False Then

                    ' Start / Stop All
                    P = 660

                    ' First row of the master area: the Seasonal button and, in stand-alone mode,
                    ' a spacer cell and the Terminate button.
                    sb.Add("<table width='" & gTableWidth & "'><tr>")
                    P = 760
                    ' When the seasonal device is on, the button offers the opposite action.
                    If hs.isOn(RTData.rtsSeasonalDeviceCode) Then
                        P = 770
                        sTmp = SEASONAL_SHUTDOWN_OFF
                        P = 780
                    Else
                        P = 790
                        sTmp = SEASONAL_SHUTDOWN_ON
                        P = 800
                    End If
                    P = 810
                    ' The input is named Seasonal in both states and only its value text differs,
                    ' so the post carries whichever label was shown at the time.
                    sb.Add("<td align='center'><input type='submit' name ='Seasonal' value='" & sTmp & "'></td>")
                    If RTData.rtbParentIsStandAlone Then
                        sb.Add("<td>&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;</td>")
                        P = 811
                        ' type='button' does not submit the form by itself. A click only runs the
                        ' page's verify() script.
                        sb.Add("<td align='center'><input onclick='{verify();}' type='button' name ='terminate' value='Terminate dalraTo'></td>")
                    End If
                    P = 820

                    sb.Add("</table>")

                    P = 830
                    ' A spacer table separates the Seasonal row from the bordered table that holds
                    ' the master controls.
                    sb.Add("<table border='0'>&nbsp;</table><table width='" & gTableWidth & "' border='5' frame='box'><tr>")
                    P = 380
                    sb.Add("<Table width='" & gTableWidth & "' border='5' frame='box'><tr>")

                    ' Master Controls
                    P = 390
                    ' Spans three columns to sit above the Both Modes, Auto Mode and Manual Mode
                    ' headings. Each heading is matched by one of the three cells built below.
                    sb.Add(HTMLIncludes.FormatCell("Master Controls", TABLEHEADER, "3", "Center"))
                    P = 400
                    sb.Add("</tr><tr>")
                    P = 410
                    sb.Add(HTMLIncludes.FormatCell("Both Modes", TABLEHEADER, "1", "Center"))
                    P = 420
                    sb.Add(HTMLIncludes.FormatCell("Auto Mode", TABLEHEADER, "1", "Center"))
                    P = 430
                    sb.Add(HTMLIncludes.FormatCell("Manual Mode", TABLEHEADER, "1", "Center"))
                    P = 440
                    sb.Add("</tr><tr>")
                    P = 450
                    Using hs2 As New FastString
                        P = 460
                        ' First cell, for both modes: the sort toggle (left out in version 0), the
                        ' stop or restart pair, and Save Changes, in that order.
                        With hs2
                            If RTData.rtiVersion = 0 Then
                                P = 470
                            Else
                                P = 480
                                .Add("<input type='submit' name='areasort' value='" & sArea & " '>" & "<br>")
                                P = 490
                            End If
                            P = 500
                            ' Restart and Resume replace Stop All and Pause while rtbASPStop is
                            ' set. The four buttons have different names, so the post shows which
                            ' one was pressed.
                            If RTData.rtbASPStop Then
                                P = 510
                                .Add("<input type='submit' name='startnow' value='Restart'>")
                                P = 520
                                .Add("<input type='submit' name='resume' value='Resume'>")
                                P = 530
                            Else
                                P = 540
                                .Add("<input type='submit' name='stopnow' value='Stop All'>")
                                P = 550
                                .Add("<input type='submit' name='pause' value='Pause'>")
                                P = 560
                            End If
                            P = 570
                            .Add("<br><input type='submit' name='update' value='Save Changes'>")
                            P = 580
                            sb.Add(HTMLIncludes.FormatCell(.Value, TABLEROWODD, "1", "Center"))
                            .Dispose()
                            P = 590
                        End With
                    End Using
                    P = 600
                    ' Second cell, for auto mode: skip or reset for today's cycle, then the
                    ' tomorrow toggle, then the today toggle.
                    Using hs2 As New FastString
                        With hs2
                            P = 610
                            ' Skip Cycle is offered while at least one enabled zone has not
                            ' watered today. If none qualifies, Reset Watered Today is shown
                            ' instead. bSeasonHalt is still False here from its default.
                            For k = 0 To RTData.rtiZoneUbound
                                P = 620
                                If RTData.rtbZoneWateredToday(k) = False And RTData.rtbZoneAutoDisable(k) = False Then
                                    P = 630
                                    .Add("<input type='submit' name='skipcycle' value='Skip Cycle'>" & "<br>")
                                    P = 640
                                    bSeasonHalt = True
                                    P = 650
                                    Exit For
                                End If
                                P = 670
                            Next
                            P = 680
                            If bSeasonHalt = False Then
                                P = 690
                                .Add("<input type='submit' name='restarttoday' value='Reset Watered Today'>" & "<br>")
                                P = 700
                            End If
                            P = 710
                            ' The tomorrow pair follows the on state of the device named
                            ' rtsHouseCode followed by 92. When it is on, Allow Tomorrow (posted
                            ' as allowtoday) is offered, otherwise Inhibit Tomorrow. The today
                            ' pair below works the same way with 22.
                            If hs.isOn(RTData.rtsHouseCode & 92) Then
                                P = 720
                                .Add("<input type='submit' name='allowtoday' value='Allow Tomorrow'>")
                                P = 730
                            Else
                                P = 740
                                .Add("<input type='submit' name='stoptomorrow' value='Inhibit Tomorrow'>")
                                P = 750
                            End If
                            P = 761
                            .Add("<br>")
                            P = 771
                            If hs.isOn(RTData.rtsHouseCode & 22) Then
                                P = 781
                                .Add("<input type='submit' name='uninhibitToday' value='Allow Today'>")
                                P = 791
                            Else
                                P = 801
                                .Add("<input type='submit' name='inhibitToday' value='Inhibit Today'>")
                                P = 812
                            End If
                            P = 821
                            sb.Add(HTMLIncludes.FormatCell(.Value, TABLEROWODD, "1", "Center"))
                            .Dispose()
                            P = 831
                        End With
                    End Using
                    P = 840
                    ' Third cell, for manual mode. While rtbASPStop is set it holds only a blank,
                    ' so the row still has three cells under three headings.
                    Using hs2 As New FastString
                        P = 850
                        With hs2
                            If RTData.rtbASPStop Then
                                P = 860
                                .Add("&nbsp;")
                                P = 870
                            Else
                                ' While the override device is on, only Stop Manual is offered.
                                ' Otherwise both start buttons are offered: selected zones, or all
                                ' zones.
                                If hs.isOn(RTData.rtsOverrideDeviceCode) Then
                                    P = 880
                                    .Add("<input type='submit' name='manualstop' value='Stop Manual'>")
                                    P = 890
                                Else
                                    P = 900
                                    .Add("<input type='submit' name='manualstart' value='Start Selected Manual'>" & "<br>")
                                    P = 910
                                    .Add("<input type='submit' name='manualstartall' value='Start All Manual'>")
                                    P = 920
                                End If
                            End If
                            P = 930
                            sb.Add(HTMLIncludes.FormatCell(.Value, TABLEROWODD, "1", "Center"))
                            .Dispose()
                            P = 940
                        End With
                    End Using
                    P = 950
                    sb.Add("</tr></table><p>")

                End If
                P = 960
                ' In area-sort mode this bordered table is closed and replaced at the top of each
                ' area's header. In zone-sort mode there are no area headers, so every zone row
                ' lands in this table.
                sb.Add("<Table width='" & gTableWidth & "' border='5' frame='box'><tr>")

                P = 970
                ' Runs over areas 0 to rtiAreaUbound before any zone row is drawn. A duration2
                ' value of -1 marks that no zone of the area has set its factor yet. minutes
                ' starts at the area's last valid slot plus one, which is the Program # shown
                ' unless a zone lowers it.
                For j = 0 To CShort(RTData.rtiAreaUbound)
                    P = 980
                    duration2(j) = -1
                    P = 990
                    minutes(j) = LastValidTimeSlot(j) + 1
                    P = 1000
                Next
                ' Distinct header colours per area are used only when more than one area is in
                ' use. Area i gets TABLEHEADER followed by i + 1, and the site row gets
                ' TABLEHEADER followed by "0".
                Dim bMoreThanOneAreaUsed As Boolean = AreasUsedCount() > 1
                P = 1010
                ' In area-sort mode each used area gets a header, an action row and its own zone
                ' rows. In zone-sort mode the first pass draws every zone and then leaves the
                ' loop.
                For i = 0 To CShort(RTData.rtiAreaUbound)
                    If bMoreThanOneAreaUsed Then
                        ' Because + binds tighter than &, i + 1 is added before concatenation, so
                        ' area 0 gets TABLEHEADER followed by "1". The same order applies in "Area
                        ' " & i + 1 and in the Manual Run Area button text.
                        gAreaHeader = TABLEHEADER & i + 1
                        sGray = TABLEHEADER & "0"
                    Else
                        gAreaHeader = TABLEHEADER
                        sGray = TABLEHEADER
                    End If
                    P = 1020
                    ' Area 0 is always drawn, even if it is unused, because the site row and the
                    ' single zone-sort list are emitted in its pass.
                    If i = 0 Or RTData.rtbAreaIsUsed(i) Then
                        P = 1030
                        aLastTime = "Unknown"
                        P = 1040
                        ' The site and area headers exist only in area-sort mode. Zone-sort mode
                        ' goes straight to the zone rows.
                        If bAreaSort Then
                            ' sb2 gathers the short strategy detail, such as "(even)" or "(3
                            ' Trigger)", that follows the strategy label in the area header.
                            Using sb2 As New FastString
                                P = 1050
                                P = 1220
                                ' The site header and site-wide row are drawn once, ahead of area
                                ' 0's own header.
                                If i = 0 Then
                                    P = 1230
                                    sInfo = ""
                                    P = 1240
                                    If RTData.rtiVersion = 0 Then
                                        P = 1250
                                    Else
                                        ' The site picture is looked up only when gSiteName is
                                        ' set. Version 0 never shows one.
                                        If gSiteName Is Nothing = False Then
                                            P = 1260
                                            If PictureDictionary.ContainsKey(gSiteName) Then
                                                P = 1270
                                                PI = PictureDictionary(gSiteName)
                                                P = 1280
                                                ' Stored picture names hold "^" where the URL needs
                                                ' ".", so "front^jpg" is requested as "front.jpg".
                                                sInfo = "<a href=""#"" onClick=""popup2('/dalraTo/Pictures/" & Replace(PI.Filename, "^", ".") & "','" & PI.WIDTH & "','" & PI.HEIGHT & "'); return false;""><img src='/dalraTo/Images/Picture.gif'></a>&nbsp;&nbsp;"
                                                P = 1290
                                            End If
                                            P = 1300
                                        End If
                                    End If
                                    P = 1310
                                    ' The site header spans five columns. Both rows under it add
                                    ' up to five: an action cell of two, then either picture plus
                                    ' button or a wider button.
                                    sb.Add(HTMLIncludes.FormatCell("Site&nbsp;&nbsp;" & gSiteName, sGray, "5", "Center"))
                                    P = 1320
                                    sb.Add("</tr><tr>")
                                    P = 1330
                                    b = False
                                    P = 1340
                                    ' The loop covers areas 0 to 7 whatever rtiAreaUbound is, so
                                    ' the strategy array must hold at least eight entries. If any
                                    ' area uses strategy 4, the site row offers soil moisture
                                    ' instead of skip or reset.
                                    For j = 0 To CShort(7)
                                        P = 1350
                                        If RTData.rtiAreaControlStrategy(j) = RTData.rtiCALCULATED Then
                                            P = 1360
                                            b = True
                                            P = 1370
                                            Exit For
                                        End If
                                        P = 1390
                                    Next
                                    P = 1400
                                    If b Then
                                        'moisture
                                        P = 1410
                                        ' With soil display off, a blank two-column cell keeps the
                                        ' site row at five columns.
                                        If RTData.rtbDisplaySoilMoisture Then
                                            P = 1420
                                            ' These names carry no index, unlike the area and zone
                                            ' soil inputs, which add the area or zone number. The
                                            ' row offers two checkboxes, for 0% and 100%, and a
                                            ' text box for a chosen percentage.
                                            sb.Add((HTMLIncludes.FormatCell("<input type='checkbox' name='sitesoil0' value='on'>&nbsp;0%&nbsp;&nbsp;<input type='checkbox' name='sitesoil100' value='on'>100%&nbsp;&nbsp;<input type='text' name='sitesoilxx' size='2' value = ''>%&nbsp;&nbsp;&nbsp;Set Soil Moisture", TABLEROWEVEN, "2", "Left")))
                                            P = 1430
                                        Else
                                            P = 1440
                                            sb.Add(HTMLIncludes.FormatCell("&nbsp;", TABLEROWEVEN, "2", "Left"))
                                            P = 1450
                                        End If
                                        P = 1460
                                    Else
                                        P = 1470
                                        ' bSeasonHalt is reused here to mean "some zone was
                                        ' watered today", which picks reset over skip for the
                                        ' whole site.
                                        bSeasonHalt = False
                                        P = 1480
                                        For k = 0 To CShort(RTData.rtiZoneUbound)
                                            P = 1490
                                            If RTData.rtbZoneWateredToday(k) Then
                                                P = 1500
                                                bSeasonHalt = True
                                                P = 1510
                                                Exit For
                                            End If
                                            P = 1530
                                        Next
                                        P = 1540
                                        If bSeasonHalt Then
                                            P = 1550
                                            sb.Add((HTMLIncludes.FormatCell("<input type='checkbox' name='sitewateredtoday' value='on'>&nbsp;Reset to Allow Cycle Today", TABLEROWEVEN, "2", "Left")))
                                            P = 1560
                                        Else
                                            P = 1570
                                            sb.Add((HTMLIncludes.FormatCell("<input type='checkbox' name='sitesetwateredtoday' value='on'>&nbsp;Skip Cycle Today", TABLEROWEVEN, "2", "Left")))
                                            P = 1580
                                        End If
                                        P = 1590
                                    End If
                                    P = 1600
                                    ' The rows must total five columns to match the header's span
                                    ' of 5: 2 + 1 + 2 with a picture, or 2 + 3 without.
                                    If Not (sInfo = "") Then
                                        P = 1610
                                        ' The picture link and the Run Site button take the site
                                        ' colour sGray, not an area colour.
                                        sb.Add(HTMLIncludes.FormatCell(sInfo, sGray, "1", "Left"))
                                        P = 1620
                                        sb.Add(HTMLIncludes.FormatCell("<input type='submit' name='RunSiteNow' value='Manual Run Site Now'>", sGray, "2", "Center"))
                                        P = 1630
                                    Else
                                        P = 1640
                                        sb.Add(HTMLIncludes.FormatCell("<input type='submit' name='RunSiteNow' value='Manual Run Site Now'>", sGray, "3", "Center"))
                                        P = 1650
                                    End If
                                    P = 1660
                                    sb.Add("</tr><tr>                      ")
                                    P = 1670
                                End If
                                P = 1680
                                ' Builds the header detail for area i from its strategy. A
                                ' strategy outside 0 to 4 adds nothing here.
                                Select Case RTData.rtiAreaControlStrategy(i)
                                    Case 0 ' dow
                                        P = 1690
                                        sb2.Add("(")
                                        P = 1700
                                        ' k is borrowed as a weekday index 0 to 6, so
                                        ' rtbAreaDayOfWeek must hold seven days per area. It is
                                        ' set again by the zone loop later.
                                        For k = 0 To 6
                                            P = 1710
                                            If RTData.rtbAreaDayOfWeek(i, k) Then
                                                P = 1720
                                                sb2.Add(dc(k))
                                                P = 1730
                                            Else
                                                P = 1740
                                                sb2.Add("_")
                                                P = 1750
                                            End If
                                            P = 1760
                                        Next
                                        P = 1770
                                        sb2.Add(")")
                                        P = 1780
                                    ' Odd-even: a set rtbAreaEvenDays gives "(even)" and a cleared
                                    ' one gives "(odd)".
                                    Case 1
                                        'even/odd
                                        P = 1790
                                        If RTData.rtbAreaEvenDays(i) Then
                                            P = 1800
                                            sb2.Add("(even)")
                                            P = 1810
                                        Else
                                            P = 1820
                                            sb2.Add("(odd)")
                                            P = 1830
                                        End If
                                        P = 1840
                                    Case 2
                                        'interval
                                        P = 1850
                                        ' Interval: every 3 days from a start date gives "(3-"
                                        ' plus the date in the system short date format, then ")".
                                        sb2.Add("(")
                                        P = 1860
                                        sb2.Add(RTData.rtiAreaIntervalDays(i))
                                        P = 1870
                                        sb2.Add("-")
                                        P = 1880
                                        sb2.Add(FormatDateTime(RTData.rtdAreaIntervalStart(i), DateFormat.ShortDate))
                                        P = 1890
                                        sb2.Add(")")
                                        P = 1900
                                    Case 3
                                        'measured
                                        P = 1910
                                        ' Measured: the threshold as stored, so a value of 40
                                        ' gives "(40 Trigger)".
                                        sb2.Add("(")
                                        P = 1920
                                        sb2.Add(RTData.rtnAreaMeasuredThreshold(i))
                                        P = 1930
                                        sb2.Add(" Trigger)")
                                        P = 1940
                                    Case 4
                                        'calc et
                                        P = 1950
                                        ' Calculated: the stored fraction times 100, so 0.5 gives
                                        ' "(50% Trigger)".
                                        sb2.Add("(")
                                        P = 1960
                                        sb2.Add(100 * RTData.rtnAreaCalcMoistureLevel(i))
                                        P = 1970
                                        sb2.Add("% Trigger)")
                                        P = 1980
                                    Case Else
                                        P = 1990
                                End Select
                                P = 2000
                                ' Each area closes the previous table and opens its own bordered
                                ' table after a spacer.
                                sb.Add("</table><table border='0'>&nbsp;</table><Table width='" & gTableWidth & "' border='5' frame='box'><tr>")
                                P = 2010
                                ' For i = 1 this gives "Area 2". When the area has a name, it
                                ' becomes "Area 2 - " followed by that name.
                                tmp = "Area " & i + 1
                                P = 2020
                                If Not (gAreaName(i) = "") Then
                                    P = 2030
                                    tmp &= " - " & gAreaName(i)
                                    P = 2040
                                End If
                                P = 2050
                                sInfo = ""
                                P = 2060
                                If RTData.rtiVersion = 0 Then
                                    P = 2070
                                Else
                                    P = 2080
                                    ' Area pictures are keyed by the area name, the site picture
                                    ' by gSiteName, and zone pictures by the device name. All
                                    ' three use PictureDictionary.
                                    If PictureDictionary.ContainsKey(gAreaName(i)) Then
                                        P = 2090
                                        PI = PictureDictionary(gAreaName(i))
                                        P = 2100
                                        sInfo = "<a href=""#"" onClick=""popup2('/dalraTo/Pictures/" & Replace(PI.Filename, "^", ".") & "','" & PI.WIDTH & "','" & PI.HEIGHT & "'); return false;""><img src='/dalraTo/Images/Picture.gif'></a>&nbsp;&nbsp;"
                                        P = 2110
                                    End If
                                    P = 2120
                                End If
                                P = 2130
                                ' Header for area i, five columns wide. For example, a second area
                                ' with the odd-even strategy gives "Area 2&nbsp;&nbsp;Odd-Even
                                ' (even)", with the name added when one is set.
                                sb.Add(HTMLIncludes.FormatCell(tmp & "&nbsp;&nbsp;" & dow(RTData.rtiAreaControlStrategy(i)) & " " & sb2.Value, gAreaHeader, "5", "Center"))
                                sb2.Dispose()
                            End Using
                            P = 2140
                            sb.Add("</tr><tr>")
                            P = 2150
                            ' Area action cell. The calculated strategy gets soil inputs, the
                            ' measured strategy gets a reset box, and every other strategy gets
                            ' reset or skip chosen from its zones. All input names end in the area
                            ' index i.
                            If RTData.rtiAreaControlStrategy(i) = RTData.rtiCALCULATED Then
                                'moisture
                                P = 2160
                                If RTData.rtbDisplaySoilMoisture Then
                                    P = 2170
                                    ' The first checkbox is labelled with rtnAreaCalcMoistureLevel
                                    ' times 100 instead of "0%" as on the site row. Names join
                                    ' prefix and index directly, so area 1 posts areasoil01,
                                    ' areasoil1001 and areasoilxx1.
                                    sb.Add(HTMLIncludes.FormatCell("<input type='checkbox' name='areasoil0" & i & "' value='on'>&nbsp;" & 100 * RTData.rtnAreaCalcMoistureLevel(i) & "%&nbsp;&nbsp;<input type='checkbox' name='areasoil100" & i & "' value='on'>100%&nbsp;&nbsp;<input type='text' name='areasoilxx" & i & "' size='2' value = ''>%&nbsp;&nbsp;Set Moisture", TABLEROWEVEN, "2", "Left"))
                                    P = 2180
                                Else
                                    P = 2190
                                    sb.Add(HTMLIncludes.FormatCell("&nbsp;", TABLEROWEVEN, "2", "Left"))
                                    P = 2200
                                End If
                                P = 2210
                            Else
                                If RTData.rtiAreaControlStrategy(i) = RTData.rtiMEASURED Then
                                    'measured moisture
                                    P = 2220
                                    sb.Add((HTMLIncludes.FormatCell("Reset to Allow Cycle Today:&nbsp;&nbsp;<input type='checkbox' name='areameasuredreset" & i & "' value='on'>", TABLEROWEVEN, "2", "Left")))
                                    P = 2230
                                Else
                                    P = 2240
                                    bSeasonHalt = False
                                    P = 2250
                                    For k = 0 To CShort(RTData.rtiZoneUbound)
                                        P = 2260
                                        ' An area offers reset if any of its zones has watered
                                        ' today, and skip otherwise.
                                        If RTData.rtiZoneArea(k) = i And RTData.rtbZoneWateredToday(k) Then
                                            P = 2270
                                            bSeasonHalt = True
                                            P = 2280
                                            Exit For
                                        End If
                                        P = 2300
                                    Next

                                    P = 2310
                                    If bSeasonHalt Then
                                        P = 2320
                                        ' Posted as areawateredtoday followed by the area index,
                                        ' only when checked.
                                        sb.Add((HTMLIncludes.FormatCell("<input type='checkbox' name='areawateredtoday" & i & "' value='on'>&nbsp;Reset to Allow Cycle Today", TABLEROWEVEN, "2", "Left")))
                                        P = 2330
                                    Else
                                        P = 2340
                                        ' Posted as areasetwateredtoday followed by the area
                                        ' index, only when checked.
                                        sb.Add((HTMLIncludes.FormatCell("<input type='checkbox' name='areasetwateredtoday" & i & "' value='on'>&nbsp;Skip Cycle Today", TABLEROWEVEN, "2", "Left")))
                                        P = 2350
                                    End If
                                    P = 2360
                                End If
                            End If

                            P = 2370
                            ' Same five-column split as the site row. A picture cell of one plus a
                            ' button of two, or a button of three, follow the two-column action
                            ' cell.
                            If Not (sInfo = "") Then
                                P = 2380
                                sb.Add(HTMLIncludes.FormatCell(sInfo, gAreaHeader, "1", "Left"))
                                P = 2390
                                sb.Add(HTMLIncludes.FormatCell("<input type='submit' name='RunAreaNow" & i & "' value='Manual Run Area " & i + 1 & " Now'>", gAreaHeader, "2", "Center"))
                                P = 2400
                            Else
                                P = 2410
                                sb.Add(HTMLIncludes.FormatCell("<input type='submit' name='RunAreaNow" & i & "' value='Manual Run Area " & i + 1 & " Now'>", gAreaHeader, "3", "Center"))
                                P = 2420
                            End If
                            P = 2430
                            sb.Add("</tr><tr>")
                            P = 2440
                        End If

                        '-----------------------------------
                        'Area's zones

                        P = 1631
                        If gTwipsPerPixel < 14.5 And Val(gTableWidth) < 700 Then
                            P = 1641
                            sTmp = " "
                            P = 1651
                        Else
                            P = 1661
                            sTmp = " Control "
                            P = 1671
                        End If

                        '---------------------------------------
                        P = 1683
                        ' Each pass walks all zones in aSort order. The test below keeps only
                        ' those that belong on this pass.
                        For Each k In v
                            P = 1691
                            j = RTData.rtiZoneArea(k)
                            P = 1701
                            sZoneCode = RTData.rtsZoneDeviceCode(k)
                            tmp = TouchASP.DisplayDC(sZoneCode)
                            P = 1711
                            ' Zone-sort mode takes every zone with a non-negative area in its
                            ' single pass. Area-sort mode takes only the zones of area i. A zone
                            ' with a negative area appears in neither mode, and the test keeps j a
                            ' valid index for the per-area arrays used below.
                            If (j >= 0 And bAreaSort = False) Or j = i Then
                                P = 1721
                                ' Only the first zone of each area met in sort order sets the
                                ' starting round-robin factor, which is its count minus one.
                                If duration2(j) = -1 Then
                                    P = 1731
                                    duration2(j) = CShort(RTData.rtiZoneRoundRobinCount(k) - 1)
                                    P = 1741
                                End If
                                P = 1751
                                bLinkRTF = False
                                P = 1761
                                ' The slot index from LastValidTimeSlot for the zone's area
                                ' selects the row of the zone duration tables. Status, the
                                ' Duration is 0 test and every duration figure for this zone use
                                ' that row.
                                iMonth = LastValidTimeSlot(j)
                                P = 1771
                                ' A result of -1 is taken as no device for this code. Any other
                                ' value is the reference passed to GetDevice.
                                iDevRef = hs.DeviceExists(RTData.rtsZoneDeviceCode(k))
                                P = 1781
                                ' A missing device leaves the label "Unknown" and the link cell a
                                ' blank space. Status and timing are still read by device code.
                                If iDevRef = -1 Then
                                    P = 1791
                                    aLastTime = "Unknown"
                                    P = 1801
                                    sInfo = "&nbsp;"
                                    P = 1811
                                Else
                                    P = 1821
                                    oDev = hs.GetDevice(iDevRef)
                                    ' HS3 reads name and location through oHS. Otherwise they are
                                    ' read late-bound from the device object.
                                    If HS3 Then
                                        sDeviceName = oHS.Device_Name(oDev)
                                        ' The location is held in aLastTime for a moment and
                                        ' folded into the row label further down.
                                        aLastTime = oHS.Device_Location(oDev)
                                    Else
                                        sDeviceName = oDev.name
                                        aLastTime = oDev.location
                                    End If
                                    P = 1841
                                    If RTData.rtiVersion = 0 Then
                                        P = 1851
                                        sInfo = ""
                                        P = 1861
                                    Else
                                        P = 1871
                                        ' The calendar link puts the encoded device code after
                                        ' "/calendar" in the popup path.
                                        sInfo = "<a href=""#"" onClick=""popup('/calendar" & EncodeDevice(sZoneCode) & "'); return false;""><img alt='Calendar View of Zone History ' src='/dalraTo/Images/Calendar.gif'height='16' width='16'></a>"
                                        P = 1881
                                        ' When a picture is stored under the device name, a
                                        ' picture link is appended after the calendar link.
                                        If PictureDictionary.ContainsKey(sDeviceName) Then
                                            P = 1891
                                            PI = PictureDictionary(sDeviceName)
                                            P = 1901
                                            sInfo = sInfo & "&nbsp;&nbsp;<a href=""#"" onClick=""popup2('/dalraTo/Pictures/" & Replace(PI.Filename, "^", ".") & "','" & PI.WIDTH & "','" & PI.HEIGHT & "'); return false;""><img src='/dalraTo/Images/Picture.gif'></a>&nbsp;&nbsp;"
                                            P = 1911
                                        End If
                                        P = 1921
                                    End If
                                    P = 1931
                                    ' The zone-time clock link appears only for day-of-week,
                                    ' odd-even and interval areas whose first slot start is not
                                    ' 1500, and only for zones in the Rain8 dictionary. Its key
                                    ' has the form Version:Unit:Valve.
                                    If Not (RTData.rtiAreaStartTime(j, 1) = 1500) And RTData.rtiAreaControlStrategy(j) < RTData.rtiMEASURED Then
                                        If Rain8DeviceDictionary.ContainsKey(sZoneCode) Then
                                            Dim device As Rain8Device = Rain8DeviceDictionary(sZoneCode)
                                            P = 1941
                                            With device
                                                P = 1951
                                                ' rtoZoneKeyDictionary turns the Version:Unit:Valve
                                                ' key into the code placed after "/zonetime" in the
                                                ' popup path.
                                                timecode = RTData.rtoZoneKeyDictionary((.Version & ":" & .Unit & ":" & .Valve))
                                                P = 1961
                                            End With
                                            device = Nothing
                                            P = 1971
                                            sInfo = sInfo & "&nbsp;" & "<a href=""#"" onClick=""popup3('/zonetime" & timecode & "'); return false;""><img alt='Zone Time Variation by Time Slot ' src='/dalraTo/clock.gif'height='12' width='12'></a>&nbsp;"
                                            P = 1981
                                            ' Marks that the link cell holds a clock link. In
                                            ' version 0 this keeps the link cell in the row.
                                            bLinkRTF = True
                                        End If
                                        P = 1991
                                    Else
                                        P = 2001
                                    End If
                                    P = 2011
                                    ' Stand-alone mode leaves the device location out of the
                                    ' label.
                                    If RTData.rtbParentIsStandAlone = False Then
                                        P = 2021
                                        ' The label starts with the display form of the code from
                                        ' TouchASP.DisplayDC, followed by two spaces, the location
                                        ' and the device name.
                                        aLastTime = tmp & ":&nbsp;&nbsp;" & aLastTime & " " & sDeviceName
                                        P = 2031
                                    Else
                                        P = 2041
                                        aLastTime = tmp & ":&nbsp;&nbsp;" & sDeviceName
                                        P = 2051
                                    End If
                                    P = 2061
                                    oDev = Nothing                      'added 9-20-09
                                    P = 2071
                                End If
                                P = 2081
                                ' Read once per zone. Every later test on openclose sees the same
                                ' value, even if the device changes while the page is being built.
                                openclose = hs.DeviceStatus(sZoneCode)
                                P = 2091
                                ' Status 2 is what the page treats as the valve open: "Watering
                                ' Now", a start time and a "left" count. Status 17 is shown as a
                                ' valve failure.
                                If openclose = 2 Then
                                    P = 2101
                                    ' Once any zone of the area is open, the area's factor becomes
                                    ' that zone's full round-robin count. The value stays for
                                    ' every later zone of the same area, so sort order affects the
                                    ' figures.
                                    duration2(j) = CShort(RTData.rtiZoneRoundRobinCount(k))
                                    P = 2111
                                End If
                                P = 2121
                                ' Round robin needs three things: area j's own device, named
                                ' rtsHouseCode followed by 45 + j (area 2 uses 47), must be on;
                                ' the area count must be above 1; and no override may be active.
                                IsRoundRobin = hs.isOn(RTData.rtsHouseCode & (45 + j)) And RTData.rtiAreaRoundRobinCount(j) > 1 And Override() = False
                                P = 2131
                                ' Program # drops to the last slot minus one, but not below 1,
                                ' when the area is in round robin or the zone has run time. A last
                                ' slot of 3 normally shows "Program # 4" and here "Program # 2".
                                ' minutes(j) is never raised again, so later zones of the same
                                ' area keep the lower figure.
                                If IsRoundRobin Or RTData.rtnZoneRunTime(k) > 0 Then
                                    P = 2141
                                    minutes(j) = LastValidTimeSlot(j) - 1
                                    P = 2151
                                    If minutes(j) < 1 Then
                                        P = 2161
                                        minutes(j) = 1
                                        P = 2171
                                    End If
                                    P = 2181
                                End If
                                P = 2191
                                ' Status checks are ordered and the first match wins. Seasonal
                                ' shutdown outranks a valve failure, which outranks zero duration,
                                ' which outranks watering now. Reordering changes which label a
                                ' zone shows.
                                If RTData.rtbNotInSeason Then
                                    P = 2201
                                    sLed = "red"
                                    P = 2211
                                    sStatusText = "Seasonal Shutdown"
                                    P = 2221
                                ElseIf openclose = 17 Then
                                    P = 2231
                                    sLed = "red"
                                    P = 2241
                                    sStatusText = "Valve Failure"
                                    P = 2251
                                ElseIf RTData.rtiZoneDurationMonth(iMonth, k) * RTData.rtnAreaNextStartDuration(j) <= 0 And RTData.rtiZoneDurationMonthSeconds(iMonth, k) = 0 And RTData.rtbZoneManualEnable(k) = False Then
                                    P = 2261
                                    sLed = "yellow"
                                    P = 2271
                                    sStatusText = "Duration is 0"
                                    P = 2281
                                ElseIf openclose = 2 Then
                                    P = 2291
                                    sLed = "green"
                                    P = 2301
                                    sStatusText = "Watering Now"
                                    P = 2311
                                ElseIf RTData.rtbZoneManualEnable(k) Then
                                    P = 2321
                                    sLed = "yellow"
                                    P = 2331
                                    sStatusText = "Manual Control"
                                    P = 2341
                                ElseIf RTData.rtbZoneAutoDisable(k) Then
                                    P = 2351
                                    sLed = "red"
                                    P = 2361
                                    sStatusText = "Zone Disabled"
                                    P = 2371
                                ElseIf IsRoundRobin Then
                                    P = 2381
                                    sLed = "yellow"
                                    P = 2391
                                    sStatusText = "Round Robin"
                                    P = 2401
                                ElseIf RTData.rtbZoneWateredToday(k) Then
                                    P = 2411
                                    sLed = "ltblue"
                                    P = 2421
                                    sStatusText = "Watered Today"
                                    P = 2431
                                ElseIf DateDiff(DateInterval.Hour, Now, dZoneAutoTime(k)) < 24 Then
                                    P = 2441
                                    sLed = "yellow"
                                    P = 2450
                                    sStatusText = "Within Next 24 Hrs"
                                    P = 2460
                                ElseIf DateDiff(DateInterval.Hour, hs.DeviceLastChange(RTData.rtsZoneDeviceCode(k)), Now) < 24 Then
                                    P = 2470
                                    sLed = "ltblue"
                                    P = 2480
                                    sStatusText = "Within Last 24 Hrs"
                                    P = 2490
                                Else
                                    P = 2500
                                    sLed = "yellow"
                                    P = 2510
                                    sStatusText = "Future Over 24 Hrs"
                                    P = 2520
                                End If
                                P = 2530
                                sb.Add("<tr>")
                                P = 2540
                                ' The zone label spans two columns, matching the two-column cells
                                ' in the rows below it.
                                sb.Add(HTMLIncludes.FormatCell(aLastTime, gAreaHeader, "2", "Left"))
                                P = 2550
                                ' Without a link cell, the status cell spans 3 columns instead of
                                ' 2 so the row keeps the same width.
                                If RTData.rtiVersion = 0 And bLinkRTF = False Then
                                    P = 2560
                                    sTmp = "3"
                                    P = 2570
                                Else
                                    P = 2580
                                    sTmp = "2"
                                    P = 2590
                                    sb.Add(HTMLIncludes.FormatCell(sInfo, gAreaHeader, "1", "Left"))
                                    P = 2600
                                End If
                                P = 2610
                                ' sLed picks the image file, for example led-green.gif for
                                ' Watering Now and led-ltblue.gif for Watered Today.
                                sb.Add(HTMLIncludes.FormatCell("<img src = ""/dalraTo/Images/led-" & sLed & ".gif"">&nbsp;Status: " & sStatusText, gAreaHeader, sTmp, "Left"))
                                P = 2620
                                sb.Add("</tr><tr>")
                                P = 2630
                                Duration1finished = False
                                P = 2640
                                ' Whole minutes scaled by the area's first duration factor and the
                                ' global factor, rounded. A ":ss" part is added only when scaled
                                ' seconds exist, so 10 min and 5 s at factor 1 gives "10:05".
                                sSeconds = Math.Round(RTData.rtiZoneDurationMonth(iMonth, k) * RTData.rtnAreaDurationTime(j, 0) * RTData.rtnDurationFactor)
                                P = 2650
                                If RTData.rtiZoneDurationMonthSeconds(iMonth, k) * RTData.rtnAreaDurationTime(j, 0) * RTData.rtnDurationFactor > 0 Then
                                    sTime = "00" & RTData.rtiZoneDurationMonthSeconds(iMonth, k) * RTData.rtnAreaDurationTime(j, 0) * RTData.rtnDurationFactor
                                    P = 2660
                                    sSeconds &= ":" & sTime.Substring(sTime.Length - 2)
                                    P = 2670
                                End If
                                ' Total scaled seconds. 10 min 30 s with an area factor of 1.5 and
                                ' a global factor of 1 gives (600 + 30) × 1.5 = 945.
                                iSecondsLeft = CInt((RTData.rtiZoneDurationMonth(iMonth, k) * RTData.rtnAreaDurationTime(j, 0) * 60 + RTData.rtiZoneDurationMonthSeconds(iMonth, k) * RTData.rtnAreaDurationTime(j, 0)) * RTData.rtnDurationFactor)
                                P = 2680
                                ' Day text for the next auto time. A run tomorrow gives
                                ' "Tomorrow". A run today gives "Today", or a blank while the zone
                                ' is open. Any other day gives a weekday and date.
                                If dZoneAutoTime(k).Date = DateAdd(DateInterval.Day, 1, Now.Date) Then
                                    P = 2690
                                    sTimeDay = "Tomorrow"
                                    P = 2700
                                ElseIf dZoneAutoTime(k).Date = Now.Date Then
                                    P = 2710
                                    If openclose = 2 Then
                                        P = 2720
                                        sTimeDay = ""
                                        P = 2730
                                    Else
                                        P = 2740
                                        sTimeDay = "Today"
                                        P = 2750
                                    End If
                                    P = 2760
                                    ' Marks a run due today. The restriction note further down is
                                    ' shown only when this is set.
                                    Duration1finished = True
                                    P = 2770
                                    If IsRoundRobin Then
                                        P = 2780
                                        ' Same remaining-seconds formula, but weighted by this
                                        ' zone's own round-robin count. For 10 min, a factor of 1,
                                        ' 120 s already run and counts 2 of 4, the result is 480 ×
                                        ' 0.5 = 240 s, shown as "4".
                                        nDuration = CShort(((RTData.rtiZoneDurationMonth(iMonth, k) * 60 + RTData.rtiZoneDurationMonthSeconds(iMonth, k)) * RTData.rtnAreaNextStartDuration(j) - CInt(RTData.rtnZoneRunTime(k))) * (RTData.rtiZoneRoundRobinCount(k) / RTData.rtiAreaRoundRobinCount(j)))            'fix 8/8/09
                                        ' Clamped so an overrun shows 0 minutes instead of a
                                        ' negative count.
                                        If nDuration < 0 Then nDuration = 0
                                        P = 2790
                                        ' Round robin keeps whole minutes only, so the unit chosen
                                        ' below is " mins". 240 s shows as "4 mins".
                                        sSeconds = Int(nDuration / 60)
                                        P = 2800
                                    Else
                                        P = 2810
                                        ' Run time is subtracted from a seconds total, so it is
                                        ' taken in seconds here. An area with
                                        ' rtiAreaRoundRobinCount of 0 would divide by zero in the
                                        ' round-robin branches. Those branches run only when the
                                        ' count is above 1.
                                        nDuration = CShort((RTData.rtiZoneDurationMonth(iMonth, k) * 60 + RTData.rtiZoneDurationMonthSeconds(iMonth, k)) * RTData.rtnAreaNextStartDuration(j) - CInt(RTData.rtnZoneRunTime(k)))
                                        P = 2820
                                        If RTData.rtnZoneRunTime(k) > 0 Then
                                            P = 2830
                                            ' Adds one displayed minute once the zone has
                                            ' accumulated run time. 600 s minus 130 s run gives
                                            ' 470 s, which becomes 530 s and shows as "8:50".
                                            nDuration += 60
                                            P = 2840
                                        End If
                                        ' "00" plus the value, keeping the last two characters,
                                        ' pads seconds to two digits, so 5 gives "05".
                                        sTime = "00" & (nDuration Mod 60)
                                        P = 2850
                                        sSeconds = Int(nDuration / 60) & ":" & sTime.Substring(sTime.Length - 2)
                                        P = 2860
                                    End If
                                    ' For a run due today, the remaining seconds replace the full
                                    ' scaled total that VolumeRemaining would otherwise get.
                                    iSecondsLeft = nDuration
                                    P = 2870
                                Else
                                    P = 2880
                                    ' Weekday counts Sunday as 1 by default, so subtracting 1
                                    ' gives a 0-based index into rtsDayOfWeek, and only the first
                                    ' three characters are kept. A Thursday run uses entry 4, then
                                    ' a dash and FormattedDay's text.
                                    sTimeDay = RTData.rtsDayOfWeek(Weekday(dZoneAutoTime(k)) - 1).Substring(0, 3) & "-" & FormattedDay(dZoneAutoTime(k))
                                    P = 2890
                                End If

                                P = 2900
                                ' An open zone shows the time its device last changed, which the
                                ' page treats as the start time.
                                If openclose = 2 Then
                                    P = 2910
                                    ' The start shown is the device's last change time in
                                    ' gTimeFormat. It replaces whatever day text was set above.
                                    sTimeDay = "at " & hs.DeviceLastChange(sZoneCode).ToString(gTimeFormat)
                                    P = 2920
                                Else
                                    If dZoneAutoTime(k) > dm Then
                                        sTimeDay = "for at least 1 week in future "
                                    Else
                                        P = 2930
                                        ' For example "for Tomorrow &nbsp;" followed by the auto
                                        ' time in gTimeFormat.
                                        sTimeDay = "for " & sTimeDay & " &nbsp;" & dZoneAutoTime(k).ToString(gTimeFormat)
                                    End If
                                    P = 2940
                                End If

                                P = 2950
                                If RTData.rtbZoneManualEnable(k) Then
                                    P = 2960
                                    ' The manual duration replaces the automatic figure and always
                                    ' carries the extra 60 s. 5 min 0 s with 100 s run gives 300 -
                                    ' 100 + 60 = 260 s, shown as "4:20".
                                    nDuration = CShort(RTData.rtiZoneManualDuration(k) * 60 + RTData.rtiZoneManualDurationSeconds(k) - CInt(RTData.rtnZoneRunTime(k)) + 60)
                                    ' Manual mode replaces both the seconds for VolumeRemaining
                                    ' and the duration text worked out above.
                                    iSecondsLeft = nDuration
                                    sTime = "00" & (nDuration Mod 60)
                                    P = 2970
                                    sSeconds = Int(nDuration / 60) & ":" & sTime.Substring(sTime.Length - 2)
                                    P = 2980
                                End If
                                P = 2990
                                ' The disable checkbox is pre-checked from this flag. A disabled
                                ' zone projects "Never" unless manual mode is on.
                                If RTData.rtbZoneAutoDisable(k) Then
                                    P = 3000
                                    tmp2 = " checked"
                                    P = 3010
                                    If RTData.rtbZoneManualEnable(k) Then
                                        P = 3020
                                        projectedText = sTimeDay
                                        P = 3030
                                    Else
                                        P = 3040
                                        projectedText = "Never"
                                        P = 3050
                                    End If
                                    P = 3060
                                Else
                                    P = 3070
                                    tmp2 = ""
                                    P = 3080
                                    projectedText = sTimeDay
                                    P = 3090
                                End If

                                P = 3100
                                ' Posted as disable followed by the zone index. A checkbox sends
                                ' its name only when checked, so a post lists only the boxes left
                                ' checked.
                                sb.Add((HTMLIncludes.FormatCell("<input type='checkbox' name='disable" & k & "' value='on'" & tmp2 & ">Disable Automatic Control", TABLEROWEVEN, "2", "Left")))
                                P = 3110
                                ' An empty string means no restriction. Any other text is the
                                ' reason shown in the delay note.
                                sInfo = Sprinklers.TemporaryRestriction(k) 'temporary restriction reason
                                P = 3120
                                If Not (sInfo = "") Then
                                    P = 3130
                                    ' The delay note is shown only for a run due today whose auto
                                    ' time is less than five minutes past or still ahead.
                                    ' Otherwise the restriction is ignored and the text matches
                                    ' the unrestricted branch.
                                    If Duration1finished And DateDiff(DateInterval.Minute, dZoneAutoTime(k), Now) < 5 Then
                                        P = 3140
                                        ' For example "[Delayed due to&nbsp;" plus the reason, a
                                        ' line break, then "Projected&nbsp;for Today &nbsp;" and
                                        ' the time.
                                        projectedText = "[Delayed due to&nbsp;" & sInfo & "]<br>Projected&nbsp;" & projectedText
                                        P = 3150
                                    Else
                                        P = 3160
                                        If openclose = 2 Then
                                            P = 3170
                                            projectedText = "Started&nbsp;" & projectedText
                                            P = 3180
                                        ElseIf IsRoundRobin Then
                                            P = 3190
                                            ' Round robin drops the day and time entirely. Only
                                            ' the remaining minutes and the "left" wording follow
                                            ' in the duration cell.
                                            projectedText = "Round Robin&nbsp;"
                                            P = 3200
                                            ' Round-robin remaining seconds are the scaled
                                            ' duration minus run time, times duration2 divided by
                                            ' the area's round-robin count. For 600 s remaining,
                                            ' duration2 = 2 and an area count of 3, the result is
                                            ' 400 s, shown as "6". CShort throws above 32767, and
                                            ' the page comes back empty.
                                            nDuration = CShort(((RTData.rtiZoneDurationMonth(iMonth, k) * 60 + RTData.rtiZoneDurationMonthSeconds(iMonth, k)) * (RTData.rtnAreaNextStartDuration(j)) - CInt(RTData.rtnZoneRunTime(k))) * (duration2(j) / RTData.rtiAreaRoundRobinCount(j)))
                                            ' Clamped at 0, the same as in the unrestricted branch
                                            ' below.
                                            If nDuration < 0 Then
                                                nDuration = 0
                                            End If
                                            iSecondsLeft = nDuration
                                            P = 3210
                                            sSeconds = Int(nDuration / 60)
                                            P = 3220
                                        Else
                                            P = 3230
                                            projectedText = "Projected&nbsp;" & projectedText
                                            P = 3240
                                        End If
                                        P = 3250
                                    End If
                                    P = 3260
                                Else
                                    P = 3270
                                    ' This branch repeats the Started, Round Robin and Projected
                                    ' cases of the restricted branch above. A change to one needs
                                    ' the same change in the other, or restricted and unrestricted
                                    ' zones will differ.
                                    If openclose = 2 Then
                                        P = 3280
                                        projectedText = "Started&nbsp;" & projectedText
                                        P = 3290
                                    ElseIf IsRoundRobin Then
                                        P = 3300
                                        projectedText = "Round Robin&nbsp;"
                                        P = 3310
                                        nDuration = CShort(((RTData.rtiZoneDurationMonth(iMonth, k) * 60 + RTData.rtiZoneDurationMonthSeconds(iMonth, k)) * (RTData.rtnAreaNextStartDuration(j)) - CInt(RTData.rtnZoneRunTime(k))) * (duration2(j) / RTData.rtiAreaRoundRobinCount(j)))
                                        P = 3320
                                        ' Run time beyond the scheduled duration would give a
                                        ' negative remainder, so it is held at 0.
                                        If nDuration < 0 Then
                                            P = 3330
                                            nDuration = 0
                                            P = 3340
                                        End If
                                        iSecondsLeft = nDuration
                                        P = 3350
                                        ' Whole minutes only, so the unit below becomes " mins".
                                        sSeconds = Int(nDuration / 60)
                                        P = 3360
                                    Else
                                        P = 3370
                                        projectedText = "Projected&nbsp;" & projectedText
                                        P = 3380
                                    End If
                                    P = 3390
                                End If

                                P = 3400
                                ' No colon means minutes. A ":00" ending is cut off and still
                                ' shown as minutes. Any other seconds part is shown as secs.
                                ' "10:00" gives "10 mins" and "8:50" gives "8:50 secs". Despite
                                ' its name, statcolor holds this unit text.
                                pos = CShort(InStr(sSeconds, ":"))
                                P = 3410
                                If pos = 0 Then
                                    P = 3420
                                    statcolor = " mins"
                                    P = 3430
                                Else
                                    P = 3440
                                    If sSeconds.Substring(sSeconds.Length - 2) = "00" Then
                                        P = 3450
                                        sSeconds = sSeconds.Substring(0, pos - 1)
                                        P = 3460
                                        statcolor = " mins"
                                        P = 3470
                                    Else
                                        P = 3480
                                        statcolor = " secs"
                                        P = 3490
                                    End If
                                    P = 3500
                                End If
                                ' VolumeRemaining's text is appended right after the unit in the
                                ' duration cell, with no space added here.
                                sSeconds2 = VolumeRemaining(k, iSecondsLeft)
                                P = 3510
                                ' Duration cell, first match wins: disabled, then zero duration,
                                ' then open or round robin with "left", then the default "for"
                                ' wording. A watering zone reads "Started&nbsp;at " plus the time,
                                ' then " with 8:50 secs left".
                                If InStr(projectedText, "Never") > 0 Then
                                    P = 3520
                                    ' Reached when projectedText carries "Never", which happens
                                    ' only for a zone that is disabled and not in manual mode.
                                    sb.Add((HTMLIncludes.FormatCell("Will never run (disabled)", TABLEROWEVEN, "3", "Left")))
                                    P = 3530
                                ElseIf sStatusText = "Duration is 0" Then
                                    P = 3540
                                    ' Matched on the status text, so renaming "Duration is 0" in
                                    ' the status chain needs the same change here.
                                    sb.Add((HTMLIncludes.FormatCell("Will not run during this program (duration=0)", TABLEROWEVEN, "3", "Left")))
                                    P = 3550
                                ElseIf openclose = 2 Or IsRoundRobin Then
                                    P = 3560
                                    sb.Add((HTMLIncludes.FormatCell(projectedText & " with " & sSeconds & statcolor & sSeconds2 & " left", TABLEROWEVEN, "3", "Left")))
                                    P = 3570
                                Else
                                    P = 3580
                                    ' For example "Projected&nbsp;for Tomorrow &nbsp;" plus the
                                    ' time, then " for 10 mins".
                                    sb.Add((HTMLIncludes.FormatCell(projectedText & " for " & sSeconds & statcolor & sSeconds2, TABLEROWEVEN, "3", "Left")))
                                    P = 3590
                                End If
                                P = 3600
                                sb.Add("</tr><tr>")

                                P = 3820
                                ' Zone action cell with the same choices as the area row. Names
                                ' end in the zone index k, and reset or skip follows this zone's
                                ' own watered-today flag.
                                If RTData.rtiAreaControlStrategy(j) = RTData.rtiCALCULATED Then
                                    'moisture
                                    P = 3830
                                    If RTData.rtbDisplaySoilMoisture Then
                                        P = 3840
                                        sb.Add(HTMLIncludes.FormatCell("<input type='checkbox' name='soil0" & k & "' value='on'>&nbsp;" & 100 * RTData.rtnAreaCalcMoistureLevel(j) & "%&nbsp;&nbsp;<input type='checkbox' name='soil100" & k & "' value='on'>100%&nbsp;&nbsp;<input type='text' name='soilxx" & k & "' size='2' value = ''>%&nbsp;&nbsp;Set Moisture", TABLEROWEVEN, "2", "Left"))
                                        P = 3850
                                    Else
                                        P = 3860
                                        sb.Add(HTMLIncludes.FormatCell("&nbsp;", TABLEROWEVEN, "2", "Left"))
                                        P = 3870
                                    End If
                                    P = 3880
                                ElseIf RTData.rtiAreaControlStrategy(j) = RTData.rtiMEASURED Then
                                    'measured moisture
                                    P = 3890
                                    ' Posted as measuredreset followed by the zone index, only
                                    ' when checked.
                                    sb.Add((HTMLIncludes.FormatCell("Reset to Allow Cycle Today:&nbsp;&nbsp;<input type='checkbox' name='measuredreset" & k & "' value='on'>", TABLEROWEVEN, "2", "Left")))
                                    P = 3900
                                Else
                                    P = 3910
                                    If RTData.rtbZoneWateredToday(k) Then
                                        P = 3920
                                        ' Posted as wateredtoday followed by the zone index, only
                                        ' when checked.
                                        sb.Add((HTMLIncludes.FormatCell("<input type='checkbox' name='wateredtoday" & k & "' value='on'>&nbsp;Reset to Allow Cycle Today", TABLEROWEVEN, "2", "Left")))
                                        P = 3930
                                    Else
                                        P = 3940
                                        ' Posted as setwateredtoday followed by the zone index,
                                        ' only when checked.
                                        sb.Add((HTMLIncludes.FormatCell("<input type='checkbox' name='setwateredtoday" & k & "' value='on'>&nbsp;Skip Cycle Today", TABLEROWEVEN, "2", "Left")))
                                        P = 3950
                                    End If
                                    P = 3960
                                End If

                                ' Versions other than 0 put a three-column moisture cell here and
                                ' move the manual controls to an extra row. Version 0 puts the
                                ' two-column manual control here instead.
                                If RTData.rtiVersion <> 0 Then
                                    P = 601
                                    If RTData.rtiAreaControlStrategy(j) = RTData.rtiMEASURED Then
                                        P = 611
                                        If j >= 0 Then
                                            If RTData.rtbAreaMoistureByZone(j) Then
                                                P = 621
                                                ' Measured level per zone or per area, chosen by
                                                ' rtbAreaMoistureByZone. Math.Round rounds halves to
                                                ' even by default, so 0.625 becomes 62.5 and then
                                                ' 62.
                                                sInfo = Math.Round(RTData.rtnZoneMeasuredMoistureLevel(k) * 100)
                                            Else
                                                P = 6211
                                                sInfo = Math.Round(RTData.rtnAreaMeasuredMoistureLevel(j) * 100)
                                            End If
                                            P = 631
                                        Else
                                            P = 641
                                            sInfo = "Unknown"
                                            P = 651
                                        End If
                                        P = 662
                                    Else
                                        P = 671
                                        ' Calculated and all other strategies show this zone's
                                        ' calculated level, scaled and rounded the same way.
                                        sInfo = Math.Round(RTData.rtnZoneCalculatedMoistureLevel(k) * 100)
                                        P = 681
                                    End If
                                    P = 691
                                    ' DrawZoneMoistureGraph's HTML sits between the word Moisture
                                    ' and the current percentage.
                                    sb.Add((HTMLIncludes.FormatCell("Moisture&nbsp;" & DrawZoneMoistureGraph(k) & "&nbsp;Now:" & sInfo & "%", TABLEROWEVEN, "3", "Center")))
                                Else
                                    P = 3610
                                    ' The enable box is pre-checked from the zone's manual flag.
                                    ' The text box shows the current manual duration, so an
                                    ' unchanged post sends the same value back.
                                    If RTData.rtbZoneManualEnable(k) Then
                                        P = 3620
                                        tmp2 = " checked"
                                        P = 3630
                                    Else
                                        P = 3640
                                        tmp2 = ""
                                        P = 3650
                                    End If
                                    P = 3660
                                    ' With no manual seconds, only minutes are shown. Otherwise
                                    ' minutes are followed by two-digit seconds, so 3 min 7 s
                                    ' shows "3:07".
                                    If RTData.rtiZoneManualDurationSeconds(k) = 0 Then
                                        P = 3670
                                        sSeconds = RTData.rtiZoneManualDuration(k)
                                        P = 3680
                                        statcolor = " mins"
                                        P = 3690
                                    Else
                                        sTime = "00" & RTData.rtiZoneManualDurationSeconds(k)
                                        P = 3700
                                        sSeconds = RTData.rtiZoneManualDuration(k) & ":" & sTime.Substring(sTime.Length - 2)
                                        P = 3710
                                        statcolor = " secs"
                                        P = 3720
                                    End If
                                    P = 3730
                                    ' Posted as enable followed by the zone index (only when
                                    ' checked) and manualduration followed by the zone index. The
                                    ' unit text follows the box.
                                    sb.Add((HTMLIncludes.FormatCell("<input type='checkbox' name='enable" & k & "' value='on'" & tmp2 & ">Enable&nbsp;Manual&nbsp;for&nbsp;<input type='text' size='2' name='manualduration" & k & "' value='" & sSeconds & "'>" & statcolor, TABLEROWEVEN, "2", "Left")))
                                End If

                                ' Extra row for versions other than 0: manual control (two
                                ' columns), cycles, week minutes and last-on (one each), five
                                ' columns in all.
                                If RTData.rtiVersion <> 0 Then
                                    P = 3810
                                    sb.Add("</tr><tr>")
                                    P = 3611
                                    If RTData.rtbZoneManualEnable(k) Then
                                        P = 3621
                                        tmp2 = " checked"
                                        P = 3631
                                    Else
                                        P = 3641
                                        tmp2 = ""
                                        P = 3651
                                    End If
                                    P = 3661
                                    ' Same minutes or minutes:seconds formatting as the version 0
                                    ' manual cell above.
                                    If RTData.rtiZoneManualDurationSeconds(k) = 0 Then
                                        P = 3671
                                        sSeconds = RTData.rtiZoneManualDuration(k)
                                        P = 3681
                                        statcolor = " mins"
                                        P = 3691
                                    Else
                                        sTime = "00" & RTData.rtiZoneManualDurationSeconds(k)
                                        P = 3701
                                        sSeconds = RTData.rtiZoneManualDuration(k) & ":" & sTime.Substring(sTime.Length - 2)
                                        P = 3711
                                        statcolor = " secs"
                                        P = 3721
                                    End If
                                    P = 3731
                                    ' Same enable and manualduration names as in the version 0
                                    ' cell, so one handler reads either layout.
                                    sb.Add((HTMLIncludes.FormatCell("<input type='checkbox' name='enable" & k & "' value='on'" & tmp2 & ">Enable&nbsp;Manual&nbsp;for&nbsp;<input type='text' size='2' name='manualduration" & k & "' value='" & sSeconds & "'>" & statcolor, TABLEROWEVEN, "2", "Left")))
                                    P = 3970
                                    P = 3980
                                    P = 3990
                                    P = 4000
                                    ' Shows rtiMaxCycles minus this zone's rtiZoneMaxCycles value.
                                    sb.Add((HTMLIncludes.FormatCell("Cycles:&nbsp;" & (RTData.rtiMaxCycles - RTData.rtiZoneMaxCycles(k)), TABLEROWEVEN, "1", "Left")))
                                    P = 4010
                                    If RTData.rtbDisplaySoilMoisture Then
                                        P = 4020
                                        ' Week minutes appear in the same one-column cell whether
                                        ' soil display is on or off.
                                        sb.Add((HTMLIncludes.FormatCell("Wk Mins:&nbsp;" & RTData.rtiZoneWeekMinutes(k), TABLEROWEVEN, "1", "Center")))
                                        P = 4030
                                        If RTData.rtiAreaControlStrategy(j) = RTData.rtiMEASURED Then
                                            P = 4040
                                            If RTData.rtbAreaMoistureByZone(j) Then
                                                P = 4051
                                                sSinceMidnightStart = Math.Round(RTData.rtnZoneMeasuredMoistureLevel(k) * 100)
                                            Else
                                                P = 4050
                                                sSinceMidnightStart = Math.Round(RTData.rtnAreaMeasuredMoistureLevel(j) * 100)
                                            End If
                                            P = 4060
                                        Else
                                            P = 4070
                                            sSinceMidnightStart = RTData.rtnZoneCalculatedMoistureLevel(k) * 100
                                            P = 4080
                                        End If
                                        P = 4090
                                        If sSinceMidnightStart < -100 Then
                                            P = 4100
                                            sSinceMidnightStart = -100
                                            P = 4110
                                        ElseIf sSinceMidnightStart > 200 Then
                                            P = 4120
                                            sSinceMidnightStart = 200
                                            P = 4130
                                        End If
                                        P = 4140
                                        P = 4150
                                    Else
                                        P = 4160
                                        sb.Add((HTMLIncludes.FormatCell("Wk Mins:&nbsp;" & RTData.rtiZoneWeekMinutes(k), TABLEROWEVEN, "1", "Center")))
                                        P = 4170
                                    End If

                                    '--------------------------------------------------------
                                    'Done with this zone
                                    P = 3740
                                    ' TextualDay turns the date of the device's last change into
                                    ' the day text. The time is added after it in gTimeFormat.
                                    projectedText = TextualDay(hs.DeviceLastChange(RTData.rtsZoneDeviceCode(k)))
                                    P = 3750
                                    ' "Program #" is added only when area j's first slot start is
                                    ' not 1500, the same test that gates the clock link.
                                    If Not (RTData.rtiAreaStartTime(j, 1) = 1500) Then
                                        P = 3760
                                        ' For example "Last on " plus the day text and time, then
                                        ' "&nbsp;Program # 4" using the area's minutes value at
                                        ' this point in the pass.
                                        sb.Add((HTMLIncludes.FormatCell("Last on " & projectedText & "&nbsp;" & hs.DeviceLastChange(RTData.rtsZoneDeviceCode(k)).ToString(gTimeFormat) & "&nbsp;Program # " & minutes(j), TABLEROWEVEN, "1", "Left")))
                                        P = 3780
                                    Else
                                        P = 3790
                                        ' Without the program number, the last-on cell still fills
                                        ' the row's fifth column.
                                        sb.Add((HTMLIncludes.FormatCell("Last on " & projectedText & "&nbsp;" & hs.DeviceLastChange(RTData.rtsZoneDeviceCode(k)).ToString(gTimeFormat), TABLEROWEVEN, "1", "Left")))
                                        P = 3800
                                    End If
                                    P = 4180
                                End If
                                P = 4190
                                ' Ends the zone's last row. The next zone's rows follow in the
                                ' same table.
                                sb.Add("</tr>")
                                P = 4200
                            End If
                            P = 4210
                        Next
                        P = 4220
                        ' Zone-sort mode shows one flat list. The first pass already emitted every
                        ' zone, so a second area pass would repeat them all.
                        If bAreaSort = False Then
                            P = 4230
                            Exit For
                        End If
                        P = 4250
                    End If
                    P = 4260
                Next
                aSort = Nothing
                v = Nothing

                P = 4280
                PI = Nothing
                sb.Add("<input type='hidden' name='complete' value='1'>")
                P = 4290
                ' Closes the last bordered table, the form and the wrappers opened before the
                ' form.
                sb.Add("</table></form></small></center></div>")
                P = 4300
                ' Stand-alone mode ends without the custom footer, as it had no custom header.
                If RTData.rtbParentIsStandAlone = False Then
                    P = 4310
                    ' customfooter is added as a value, not called with the request like
                    ' CustomHeader.
                    sb.Add(HTMLIncludes.customfooter)
                    P = 4320
                End If
                ' The value is copied out before Dispose, because the builder must not be read
                ' once disposed.
                sInfo = sb.Value
                sb.Dispose()
            End Using
            ' sInfo now holds the whole page.
            Return sInfo
        Catch ex As Exception
            P = 4340
            ' Any exception anywhere, including an index or CShort overflow in a single zone,
            ' yields an empty page rather than a partial one.
            hsWritelogEx("dalraTo", "FormatScreen", ex.Message)
            Return ""
        End Try
    End Function
#End Region


End Module
