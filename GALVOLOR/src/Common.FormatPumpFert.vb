' Builds the HTML status strings shown for sprinkler zones, pumps and fertilizer injectors, and
' derives the minutes and water figures those strings show from the shared zone and area tables
' (the rt* arrays and rtoValveDictionary). Each Format routine assembles markup in a FastString
' and compares it and the ON/OFF status with what the device already holds. It writes, notifies
' through SendXapBSC and saves only when something differs. Zones are looked up by device code;
' area codes (the house code followed by 45 to 53) add up or look up figures across zones.
' FormatSprinklerZoneOnly calls RemainingMinutes2 and RemainingWater2 with "ON" before it writes
' the new status, so those figures are computed for a zone that is only now turning on.
Partial Module Common
    '*******************************************************************************************
    '* 
    '*  FormatSprinklerZoneOnly
    '*  ScheduledMinutes2
    '*  RemainingMinutes2
    '*  RemainingWater2
    '*  FormatPump
    '*  FormatPumpFert
    '*  FormatFert

    '*******************************************************************************************

    Public Sub FormatSprinklerZoneOnly(ByVal sDeviceCode As String, ByVal sOnOff As String, Optional ByVal bDontUpdateAliasTime As Boolean = False)
        ' Renders one zone's status cell and writes its string and status to the zone device only
        ' where they differ. When anything changed, it stamps the time, notifies and saves. If the
        ' parent is not standalone, it then pushes the same HTML and status to the alias mapped to
        ' this code in ReversertoAliasDictionary.
        Try
            Dim x As Integer = 20
            Dim bChanged As Boolean
            Dim sCurrentString As String
            Dim sCurrentAliasString As String
            Dim sCode As String
            Dim iStatus As Short
            Dim iRemainingTime As Integer
            Dim iRemainingWater As Integer
            Dim sWaterSuffix As String
            Dim bStatusChanged As Boolean
            sCode = sDeviceCode
            x = 30
            bStatusChanged = False

            x = 40
            Using sSB As New FastString
                x = 50
                With sSB
                    x = 60
                    .Add("<table><td>")
                End With
                x = 70
                If RTData.rtiVersion = 0 Or Not RTData.rtbDisplaySoilMoisture Then
                    x = 80
                    sSB.Add("<img alt = ' ' src='/dalraTo/Images/Sensors/blank3.gif' height='12' width='12'>")
                    x = 90
                Else
                    x = 100
                    sSB.Add("<a href=""#"" onClick=""popup('/calendar" & EncodeDevice(sCode) & "'); return false;""><img alt='Calendar View of Zone History ")
                    x = 110
                    sSB.Add("' src='/dalraTo/Images/")
                    x = 120
                    sSB.Add("Calendar.gif'height='16' width='16'></a>")
                    x = 130
                End If
                x = 140
                sSB.Add("<img alt = ' ' src='/dalraTo/Images/Sensors/blank3.gif'>")
                x = 150
                sSB.Add("<img alt='Sprinkler ")
                x = 160
                ' The alt text carries the raw sOnOff. The image name is "Sprinkler" plus
                ' IconOnOff's mixed-case word plus GlobalData.iconSize, so "ON" yields SprinklerOn
                ' followed by iconSize.
                sSB.Add(sOnOff)
                x = 170
                sSB.Add("' src='/dalraTo/Images/")
                x = 180
                sSB.Add("Sprinkler")
                x = 190
                sSB.Add(IconOnOff(sOnOff))
                x = 200
                sSB.Add(GlobalData.iconSize)
                x = 210
                ' Defaults to True, so codes missing from Rain8DeviceDictionary take the
                ' minutes/soil path below; only an entry with a negative InArea falls back to
                ' plain ON/OFF text.
                Dim bIsArea As Boolean = True
                x = 220
                If Rain8DeviceDictionary.ContainsKey(sCode) Then
                    x = 230
                    If Rain8DeviceDictionary(sCode).InArea < 0 Then
                        x = 240
                        bIsArea = False

                        x = 250
                    End If

                    x = 260
                End If
                x = 270
                If Not bIsArea Then
                    x = 280
                    sSB.Add(sOnOff)
                    x = 290
                Else
                    x = 300
                    If sOnOff = "ON" Then
                        RTData.rtsLastZoneOn = sCode
                        iRemainingTime = RemainingMinutes2(sCode, sOnOff)
                        sSB.Add(iRemainingTime)
                        sWaterSuffix = ""
                        x = 320
                        sSB.Add(" Minutes")
                        ' Water is shown only while minutes remain. For example, 12 minutes and 5
                        ' units of water in imperial mode gives "12 Minutes<br>5 gals Left", 1
                        ' unit gives "1 gal", and 0 minutes gives "0 Minutes Left".
                        If iRemainingTime > 0 Then
                            iRemainingWater = RemainingWater2(sCode, sOnOff)
                            If iRemainingWater > 0 Then
                                Dim sSuffix As String
                                If iRemainingWater > 1 Then
                                    sSuffix = "s"
                                Else
                                    sSuffix = ""
                                End If
                                sWaterSuffix = "<br>" & iRemainingWater
                                If RTData.rtbMetricRain Then
                                    sWaterSuffix = sWaterSuffix & " ltr"
                                Else
                                    sWaterSuffix = sWaterSuffix & " gal"
                                End If
                                sWaterSuffix = sWaterSuffix & sSuffix
                            Else
                                sWaterSuffix = ""
                            End If
                        End If

                        sSB.Add(sWaterSuffix)
                        sSB.Add(" Left")
                        x = 330
                    Else
                        x = 340
                        sSB.Add(sOnOff)
                        x = 350
                        If RTData.rtiVersion <> 0 And RTData.rtbDisplaySoilMoisture Then
                            x = 360
                            sSB.Add(" Soil ")
                            x = 370
                            sSB.Add(GetSoilMoisturePercentage(sCode))
                            x = 380
                            sSB.Add("%")
                            x = 390
                        End If
                        x = 400

                    End If

                    x = 410
                End If
                x = 420
                sSB.Add("</font></td></table>")

                x = 430
                ' The text is captured before Dispose, because the later comparisons and the alias
                ' update both reuse sCurrentString.
                sCurrentString = sSB.Value
                sSB.Dispose()
                x = 440
                x = 990
            End Using

            x = 450
            sCurrentAliasString = hs.DeviceString(sCode)
            x = 460
            bChanged = False
            x = 470
            ' Writing only on a difference means an unchanged poll triggers no notification or
            ' database save.
            If sCurrentAliasString <> sCurrentString Then
                x = 480
                bChanged = True
                x = 490
                hs.SetDeviceString(sCode, sCurrentString)
                x = 500
            End If
            x = 510
            iStatus = hs.DeviceStatus(sCode)
            x = 520
            ' The status is compared through OnOffToStatus, so any sOnOff that maps to the stored
            ' status counts as unchanged.
            If OnOffToStatus(sOnOff) <> iStatus Then
                x = 530
                bChanged = True
                x = 540
                bStatusChanged = True
                If Not (HS3 AndAlso HS3DeviceControlDictionary.ContainsKey(sCode)) Then
                    '******************************************************************************
                    ' If this is an HS3 sprinker alias, don't set the Polling category
                    ' to kCommFailed since the device can never be ON in a failed state.
                    ' HS3 can maintain its own failed state which it sets automatically. 
                    ' When a device is in HS3 failed state, it too is failed.
                    ' Setting ALSO to Failed HERE could result in a permanent failure!
                    '******************************************************************************
                    x = 550
                    hs.SetDeviceStatus(sCode, OnOffToStatus(sOnOff))
                End If

                x = 560
            End If

            x = 570
            If bChanged Then
                x = 580
                If bStatusChanged Then
                    x = 590
                    ' The last-change time is stamped only for a real status change, and it is
                    ' skipped when both rtbUpdateTimeInAutoOnly and Override are True; a
                    ' string-only change never moves it.
                    If Not (RTData.rtbUpdateTimeInAutoOnly And Override) Then

                        x = 610
                        hs.SetDeviceLastChange(sCode, Now)
                        x = 620
                    End If

                    x = 660
                End If
                x = 670
                ' bStatusChanged tells the notification whether the status itself changed or only
                ' the display text.
                SendXapBSC(sCode, bStatusChanged)
                x = 680
                SaveDeviceToDB(sCode)
                x = 690
            End If

            x = 700
            If Not RTData.rtbParentIsStandAlone Then

                '****************************************************************************************
                ' *
                ' * Now that that is done, update the Alias to be ON/OFF with Minutes left for the
                ' * corresponding PARENT and any other aliases to the same zone.
                ' * 
                ' * This is for aliases to a zone, IE: deck is an alias to Zone 3.
                ' * If deck is on, parent deck will also show On and the time remaining.
                ' * 
                ' *****************************************************************************************
                x = 710
                ' The reverse alias map is keyed by the upper-cased code, and the empty-code guard
                ' avoids a lookup on "". From here sCode names the alias, which receives the
                ' identical HTML built for the zone.
                If sDeviceCode <> "" AndAlso GlobalData.ReversertoAliasDictionary.ContainsKey(sDeviceCode.ToUpper) Then
                    x = 720
                    sCode = GlobalData.ReversertoAliasDictionary(sDeviceCode.ToUpper)
                    x = 730
                    bChanged = False
                    x = 740
                    sCurrentAliasString = hs.DeviceString(sCode)
                    x = 750
                    If sCurrentAliasString <> sCurrentString Then
                        x = 760
                        bChanged = True
                        x = 770
                        hs.SetDeviceString(sCode, sCurrentString)
                        x = 780
                    End If

                    x = 790
                    iStatus = hs.DeviceStatus(sCode)
                    x = 800
                    If OnOffToStatus(sOnOff) <> iStatus Then
                        x = 810
                        bChanged = True
                        x = 820
                        bStatusChanged = True
                        If Not (HS3 AndAlso HS3DeviceControlDictionary.ContainsKey(sCode)) Then
                            '******************************************************************************
                            ' If this is an HS3 sprinker alias, don't set the Polling category
                            ' to kCommFailed since the device can never be ON in a failed state.
                            ' HS3 can maintain its own failed state which it sets automatically. 
                            ' When a device is in HS3 failed state, it too is failed.
                            ' Setting ALSO to Failed HERE could result in a permanent failure!
                            '******************************************************************************

                            x = 830
                            hs.SetDeviceStatus(sCode, OnOffToStatus(sOnOff))

                        End If
                        x = 840
                    Else
                        x = 850
                        ' This reset is required because bStatusChanged may still be True from the
                        ' primary device. Without it, an alias whose status already matches would
                        ' be notified as if its status had changed.
                        bStatusChanged = False
                        x = 860
                    End If

                    x = 870
                    If bChanged Then
                        x = 880
                        SendXapBSC(sCode, bStatusChanged)
                        x = 890
                    End If

                    x = 900
                    ' Unlike the primary device, the alias's last-change time is stamped on every
                    ' call, changed or not, unless the caller sets bDontUpdateAliasTime. The alias
                    ' is not saved to the database here.
                    If Not bDontUpdateAliasTime Then
                        x = 910
                        hs.SetDeviceLastChange(sCode, Now)
                        x = 920
                    End If

                    x = 930

                End If
                x = 940
            End If

        Catch ex As Exception
            ' Exceptions are logged and swallowed; any device writes made before the failure stay
            ' in place.
            hsWritelogEx("dalraTo", "FormatSprinklerZoneOnly", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Maps the upper-case states to the mixed-case suffix used in image file names; any other
    ''' value is returned unchanged and becomes part of the name as is.
    ''' </summary>
    Private Function IconOnOff(ByVal sOnOff As String) As String
        If sOnOff = "ON" Then
            Return "On"
        ElseIf sOnOff = "OFF" Then
            Return "Off"
        ElseIf sOnOff = "FAIL" Then
            Return "Fail"
        Else
            Return sOnOff
        End If
    End Function


    ''' <summary>
    ''' Returns a zone's planned run length in minutes, or, for an area code, the sum over its
    ''' zones. Manual mode uses the manual duration; otherwise the monthly duration for the area's
    ''' last valid time slot is multiplied by the area's next-start factor.
    ''' </summary>
    Public Function ScheduledMinutes2(ByVal sDC As String) As Integer
        Try
            Dim iScheduledMinutes As Integer
            Dim iAreaRef As Short
            Dim iTimeSlot As Short
            Dim iOffset As Integer
            Dim iZoneRef As Short
            Dim iZoneArrayRef As Short

            Dim x As Integer = 20
            If rtoValveDictionary.ContainsKey(sDC) Then
                x = 30
                iZoneRef = rtoValveDictionary(sDC)
                x = 40
                iAreaRef = rtiZoneArea(iZoneRef)
                x = 50
                ' Areas outside 0..7 fall back to time slot 0 rather than aborting.
                If iAreaRef >= 0 And iAreaRef <= 7 Then
                    x = 60
                    iTimeSlot = LastValidTimeSlot(iAreaRef)
                    x = 70
                Else
                    x = 80
                    iTimeSlot = 0
                    x = 90
                End If
                x = 100
                ' Manual enable overrides the schedule. For example, a monthly duration of 10 with
                ' a next-start factor of 2 gives 20 minutes.
                If rtbZoneManualEnable(iZoneRef) Then
                    x = 110
                    iScheduledMinutes = rtiZoneManualDuration(iZoneRef)
                Else
                    x = 130
                    iScheduledMinutes = (rtiZoneDurationMonth(iTimeSlot, iZoneRef) * rtnAreaNextStartDuration(rtiZoneArea(iZoneRef)))
                End If
                Return iScheduledMinutes
            Else
                x = 170
                iOffset = 0
                If sDC <> "" Then
                    x = 160
                    ' Val reads the digits after the first character. With house code "A", the
                    ' code "A47" gives 47, which maps to area index 2 below.
                    iAreaRef = Val(sDC.Substring(1))
                    x = 180
                    If sDC.Substring(0, 1) = rtsHouseCode Then
                        x = 190
                        If iAreaRef >= 45 And iAreaRef <= 53 Then
                            x = 200
                            iZoneArrayRef = iAreaRef - 45
                            x = 210
                            For i As Short = 0 To rtiZoneUbound
                                x = 220
                                ' Index 8 (code 53) selects every zone. The figure for each zone
                                ' comes from a recursive call on that zone's device code, which
                                ' resolves through the valve branch.
                                If iZoneArrayRef = 8 Or iZoneArrayRef = rtiZoneArea(i) Then
                                    x = 230
                                    iOffset = iOffset + ScheduledMinutes2(rtsZoneDeviceCode(i))
                                    x = 240
                                End If
                                x = 250
                            Next
                            x = 260
                        End If
                        x = 270
                    End If
                End If
                x = 280
                Return iOffset
            End If

        Catch ex As Exception
            hsWritelogEx("dalraTo", "ScheduledMinutes2", ex.Message)
            ' Any exception counts as no scheduled time.
            Return 0
        End Try

    End Function


    ''' <summary>
    ''' Returns the whole minutes left for a running zone, or an area's stored figure for an area
    ''' code, never below zero. A zone that is off per hs.isOn counts as zero unless the caller
    ''' passes sOnOff "ON".
    ''' </summary>
    Public Function RemainingMinutes2(ByVal sDC As String, Optional ByVal sOnOff As String = "") As Integer
        Dim iRemainingMinutes As Integer = 0
        Dim iZoneRef As Short = 0
        Dim iAreaRef As Short = 0
        Dim iOffset As Integer
        Dim iZoneArrayRef As Short
        Dim iTimeslot As Short
        Try
            If rtbDebugLog Then hsWritelog("dalraTo Debug", "Remaining Minutes " & sDC & ",sOnOff=" & sOnOff)
            Dim x As Integer = 20
            If rtoValveDictionary.ContainsKey(sDC) Then
                If rtbDebugLog Then hsWritelog("dalraTo Debug", "Remaining Minutes2 " & sDC & ",hs.isOn(sDC)=" & hs.isOn(sDC).ToString)
                x = 30
                If Not hs.isOn(sDC) And sOnOff <> "ON" Then
                    x = 40
                    Return 0
                Else
                    x = 60
                    iZoneRef = rtoValveDictionary(sDC)
                    x = 70
                    iAreaRef = rtiZoneArea(iZoneRef)
                    x = 80
                    ' Unlike ScheduledMinutes2, an out-of-range area returns 0 here instead of
                    ' using slot 0.
                    If iAreaRef >= 0 And iAreaRef <= 7 Then
                        x = 90
                        iTimeslot = LastValidTimeSlot(iAreaRef)
                        x = 100
                    Else
                        Return 0
                    End If
                    x = 130
                    If rtbZoneManualEnable(iZoneRef) Then
                        x = 140
                        ' Run time is held in seconds. For example, a manual duration of 10 with
                        ' 150 seconds run gives CInt(2.5), which is 2 under VB's
                        ' round-half-to-even, so 8 minutes remain.
                        iRemainingMinutes = rtiZoneManualDuration(iZoneRef) - CInt(rtnZoneRunTime(iZoneRef) / 60)
                        x = 150
                    Else
                        If rtbDebugLog Then hsWritelog("dalraTo Debug", "Remaining Minutes3  AreaOn=" & hs.isOn(rtsHouseCode & CShort(45 + iAreaRef)).ToString & ",RR=" & rtiAreaRoundRobinCount(iAreaRef).ToString & ", Dur=" & rtiZoneDurationMonth(iTimeslot, iZoneRef).ToString & ",NextDur=" & rtnAreaNextStartDuration(iAreaRef).ToString & ",ZoneRunTime=" & rtnZoneRunTime(iZoneRef).ToString & "RRArea=" & rtiAreaRoundRobinCount(iAreaRef).ToString)
                        x = 160
                        ' Since + binds tighter than &, area 2 tests the code rtsHouseCode & "47".
                        ' In round-robin, the remaining seconds are scaled by zone/area cycle
                        ' counts: duration 10:00, factor 1, 120 s run, counts 1/2 gives
                        ' Int((600-120)*0.5/60) = 4.
                        If hs.isOn(rtsHouseCode & 45 + iAreaRef) And rtiAreaRoundRobinCount(iAreaRef) > 1 Then
                            x = 170
                            iRemainingMinutes = Int(((rtiZoneDurationMonth(iTimeslot, iZoneRef) * 60 + rtiZoneDurationMonthSeconds(iTimeslot, iZoneRef)) * rtnAreaNextStartDuration(iAreaRef) - CInt(rtnZoneRunTime(iZoneRef))) * (rtiZoneRoundRobinCount(iZoneRef) / rtiAreaRoundRobinCount(iAreaRef)) / 60)
                            x = 180

                        ElseIf rtnZoneRunTime(iZoneRef) > 0 OrElse hs.isOn(sDC) Then
                            x = 190
                            iRemainingMinutes = rtiZoneDurationMonth(iTimeslot, iZoneRef) * rtnAreaNextStartDuration(rtiZoneArea(iZoneRef)) - CInt(rtnZoneRunTime(iZoneRef) / 60)
                        Else
                            Return 0
                        End If
                    End If
                    x = 210
                End If
                If rtbDebugLog Then hsWritelog("dalraTo Debug", "Remaining Minutes4  iRemainingMinutes2=" & iRemainingMinutes.ToString)
                x = 220
                ' An overrun would go negative, so it is clamped to zero.
                If iRemainingMinutes < 0 Then
                    x = 230
                    Return 0
                Else
                    x = 250
                    Return iRemainingMinutes
                End If
            ElseIf sDC <> "" Then

                x = 290
                iZoneArrayRef = Val(sDC.Substring(1))
                x = 300
                If sDC.Substring(0, 1) = rtsHouseCode Then
                    x = 310
                    If iZoneArrayRef >= 45 And iZoneArrayRef <= 53 Then
                        x = 320
                        Return rtiAreaMinutesRemaining(iZoneArrayRef - 45)
                    Else
                        x = 340
                        Return 0
                    End If
                Else
                    x = 370
                    Return 0
                End If
            End If


        Catch ex As Exception
            hsWritelogEx("dalraTo", "RemainingMinutes2 " & sDC & ", Area=" & iAreaRef & ", Zone=" & iZoneRef, ex.Message)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Estimates the water left for a zone as remaining seconds times the zone's per-minute rate.
    ''' For an area code, it sums rate times RemainingMinutes2 over the area's zones, or over every
    ''' zone for code 53.
    ''' </summary>
    Public Function RemainingWater2(ByVal sDC As String, Optional ByVal sOnOff As String = "") As Integer
        Try
            Dim iZoneRef As Short
            Dim iAreaRef As Short
            Dim iRemainingSeconds As Long
            Dim iTimeslot As Integer
            Dim x As Integer = 20
            If rtoValveDictionary.ContainsKey(sDC) Then
                x = 30
                If Not hs.isOn(sDC) And sOnOff <> "ON" Then
                    x = 40
                    Return 0
                Else
                    x = 60
                    iZoneRef = rtoValveDictionary(sDC)
                    x = 70
                    iAreaRef = rtiZoneArea(iZoneRef)
                    x = 80
                    ' As in ScheduledMinutes2, an area outside 0..7 uses slot 0.
                    If iAreaRef >= 0 And iAreaRef <= 7 Then
                        x = 90
                        iTimeslot = LastValidTimeSlot(iAreaRef)
                        x = 100
                    Else
                        x = 110
                        iTimeslot = 0
                        x = 120
                    End If
                    x = 130
                    If rtbZoneManualEnable(iZoneRef) Then
                        x = 140
                        ' Works in seconds: manual minutes times 60, minus seconds already run.
                        iRemainingSeconds = (rtiZoneManualDuration(iZoneRef) * 60 - CInt(rtnZoneRunTime(iZoneRef)))
                        x = 150
                    Else
                        x = 160
                        If hs.isOn(rtsHouseCode & 45 + iAreaRef) And rtiAreaRoundRobinCount(iAreaRef) > 1 Then
                            x = 170
                            ' This is the same round-robin formula as RemainingMinutes2 without
                            ' the final division by 60, so the result stays in seconds.
                            iRemainingSeconds = Int(((rtiZoneDurationMonth(iTimeslot, iZoneRef) * 60 + rtiZoneDurationMonthSeconds(iTimeslot, iZoneRef)) * rtnAreaNextStartDuration(iAreaRef) - CInt(rtnZoneRunTime(iZoneRef))) * (rtiZoneRoundRobinCount(iZoneRef) / rtiAreaRoundRobinCount(iAreaRef)))
                            x = 180
                        Else
                            x = 190
                            ' Unlike the minute version, this branch includes the extra duration
                            ' seconds and does not require the zone to be running.
                            iRemainingSeconds = ((rtiZoneDurationMonth(iTimeslot, iZoneRef) * 60 + rtiZoneDurationMonthSeconds(iTimeslot, iZoneRef)) * rtnAreaNextStartDuration(rtiZoneArea(iZoneRef)) - CInt(rtnZoneRunTime(iZoneRef)))
                            x = 200
                        End If
                        x = 210
                    End If
                    x = 220
                    If iRemainingSeconds < 0 Then
                        x = 230
                        Return 0
                    Else
                        x = 250
                        ' Dividing by 60 treats rtnZoneWaterRate as a per-minute rate. For
                        ' example, 300 seconds at a rate of 2 gives 10.
                        Return iRemainingSeconds * rtnZoneWaterRate(iZoneRef) / 60
                    End If
                End If
            ElseIf sDC <> "" Then
                Dim iAreaMinutesRemaining As Single = 0
                x = 290
                ' Subtracting 45 turns code numbers 45..53 into area index 0..8, where 8 means all
                ' zones.
                iAreaRef = Val(sDC.Substring(1)) - 45
                x = 300
                If sDC.Substring(0, 1) = rtsHouseCode Then
                    x = 310
                    If iAreaRef >= 0 And iAreaRef <= 8 Then

                        For i As Short = 0 To rtiZoneUbound
                            ' Despite its name, iAreaMinutesRemaining accumulates water.
                            ' RemainingMinutes2 is called without sOnOff, so only zones that are
                            ' on contribute.
                            If rtiZoneArea(i) = iAreaRef Or iAreaRef = 8 Then
                                iAreaMinutesRemaining = iAreaMinutesRemaining + (rtnZoneWaterRate(i) * RemainingMinutes2(rtsZoneDeviceCode(i)))
                            End If
                        Next

                        x = 350
                    End If
                    x = 380
                End If
                ' The Single total is converted to Integer on return, so fractions are rounded.
                Return iAreaMinutesRemaining

            End If
        Catch ex As Exception
            hsWritelogEx("dalraTo", "RemainingWater2", ex.Message)
            Return 0
        End Try
    End Function

    Public Sub FormatPump(ByVal sDeviceCode As String, ByVal sOnOff As String, ByVal bNormalPolarity As Boolean)
        ' Pumps reuse the shared formatter with the caller's polarity and the "Pump" image prefix.
        FormatPumpFert(sDeviceCode, sOnOff, bNormalPolarity, "Pump")
    End Sub

    Public Sub FormatFert(ByVal sDeviceCode As String, ByVal sOnOff As String)
        ' Fertilizer devices are always treated as normal polarity.
        FormatPumpFert(sDeviceCode, sOnOff, True, "Fert")
    End Sub
    ''' <summary>
    ''' Renders the pump or fertilizer status cell, writes string and status only when they differ,
    ''' and notifies and saves on change. Unlike zones, nothing is mirrored to an alias.
    ''' </summary>
    Public Sub FormatPumpFert(ByVal sDeviceCode As String, ByVal sOnOff As String, ByVal bNormalPolarity As Boolean, ByVal sIcon As String)
        Try
            Dim sCurrentString As String
            Dim bChanged As Boolean
            Dim sCurrentAliasString As String
            Dim sCode As String
            Dim iStatus As Short
            Dim bStatusChanged As Boolean
            Dim x As Integer
            Dim sChangedStatus As String
            ' An empty device code is shown as FAIL. Otherwise "fail" in any case wins. Reversed
            ' polarity shows "on" as OFF and any other text as ON.
            If sDeviceCode <> "" Then
                Dim sText As String = sOnOff.ToLower
                x = 20
                If sText = "fail" Then
                    x = 30
                    sChangedStatus = "FAIL"
                    x = 40
                Else
                    If Not bNormalPolarity Then
                        x = 50
                        If sText = "on" Then
                            x = 60
                            sChangedStatus = "OFF"
                            x = 70
                        Else
                            x = 80
                            sChangedStatus = "ON"
                            x = 90
                        End If
                        x = 100
                    Else
                        x = 110
                        ' Normal polarity keeps the lower-cased text, so "ON" becomes "on" in the
                        ' alt text and in the image name, such as "Pumpon".
                        sChangedStatus = sText
                        x = 120
                    End If
                End If
            Else
                'Failed
                sChangedStatus = "FAIL"
            End If
            x = 130
            Dim sStatusHtml As String
            Dim sPumpFailValue As String

            Using sSB As New FastString
                With sSB
                    x = 140
                    .Add("<table><td>")
                    x = 150
                    ' The fertilizer branch adds the calendar link and the 30-day usage, and it
                    ' pushes that usage into the device value.
                    If sIcon = "Fert" Then
                        x = 160
                        sCode = sDeviceCode
                        x = 170
                        x = 180
                        .Add("<a href=""#"" onClick=""popup('/calendar" & EncodeDevice(sCode) & "'); return false;""><img alt='Calendar View of Zone History ")
                        x = 190
                        .Add("' src='/dalraTo/Images/")
                        x = 200
                        .Add("Calendar.gif'height='16' width='16'></a>")
                        x = 210
                        .Add("<img alt = ' ' src='/dalraTo/Images/Sensors/blank3.gif'>")
                        x = 220
                        sPumpFailValue = Database.FertUse30Days(sDeviceCode)
                        x = 230


                        ' The text is converted with Val and then to Integer. For example, "12.5"
                        ' becomes 12 under round-half-to-even, while the displayed suffix keeps
                        ' "12.5/month".
                        Dim iValue As Integer = Val(sPumpFailValue)
                        x = 240

                        ' ValueChangeEvent fires only when the stored value differs, so repeated
                        ' renders with the same usage raise nothing.
                        If hs.DeviceValue(sDeviceCode) <> iValue Then
                            x = 250

                            Sprinklers.ValueChangeEvent(sDeviceCode, iValue)
                            x = 260
                        End If

                        x = 270
                        sPumpFailValue = "<br>" & sPumpFailValue & "/month"
                        x = 280
                    Else
                        x = 290 'not Fert
                        ' A pump gets a blank spacer two pixels wider than the icon; for example,
                        ' an iconPixels of "16" gives a width of 18.
                        .Add("<img alt = ' ' src='/")
                        x = 300
                        .Add("dalraTo")
                        x = 310
                        .Add("/Images/Sensors/blank1.gif' width='")
                        x = 320
                        .Add(Val(GlobalData.iconPixels) + 2)
                        x = 330
                        .Add("'>")
                        x = 340
                        sPumpFailValue = ""
                        x = 350
                    End If
                    x = 360
                    ' The alt text is "Pump ON" or "Fert on". The image name is the prefix, the
                    ' status and iconSize, followed by the prefix and status as visible text.
                    .Add("<img alt='")
                    x = 370
                    .Add(sIcon)
                    x = 380
                    .Add(" ")
                    x = 390
                    .Add(sChangedStatus)
                    x = 400
                    .Add("' src='/dalraTo/Images/")
                    x = 410
                    .Add(sIcon)
                    x = 420
                    .Add(sChangedStatus)
                    x = 430
                    .Add(GlobalData.iconSize)
                    x = 440
                    .Add(sIcon)
                    x = 450
                    .Add("&nbsp;")
                    x = 460
                    .Add(sChangedStatus)
                    x = 470
                    .Add(sPumpFailValue)
                    x = 480
                    .Add("</font></td></table>")

                    x = 490
                    ' The stored string is read and the built HTML is captured before Dispose, so
                    ' the comparison uses both.
                    sCurrentAliasString = hs.DeviceString(sDeviceCode)
                    x = 500
                    bChanged = False
                    sStatusHtml = .Value
                    .Dispose()
                    x = 510
                    If sCurrentAliasString <> sStatusHtml Then
                        x = 520
                        bChanged = True
                        x = 530
                        hs.SetDeviceString(sDeviceCode, sStatusHtml)

                        x = 540
                    End If
                    x = 550
                    iStatus = hs.DeviceStatus(sDeviceCode)
                    x = 560
                    ' The status is compared against the raw sOnOff, not the polarity-adjusted
                    ' text, so with reversed polarity the displayed word and the stored status are
                    ' opposite.
                    If OnOffToStatus(sOnOff) <> iStatus Then
                        x = 570
                        bChanged = True
                        x = 580
                        bStatusChanged = True
                        x = 590
                        hs.SetDeviceStatus(sDeviceCode, OnOffToStatus(sOnOff))
                        x = 600
                    Else
                        x = 610
                        bStatusChanged = False
                        x = 620
                    End If
                    x = 630
                    ' Notification and database save happen only when the text or the status
                    ' changed.
                    If bChanged Then
                        x = 640
                        SendXapBSC(sDeviceCode, bStatusChanged)
                        x = 650
                        SaveDeviceToDB(sDeviceCode)
                        x = 660
                    End If
                    x = 670
                End With
            End Using
        Catch ex As Exception
            ' Errors are logged and not rethrown; partial device updates remain.
            hsWritelogEx("dalraTo", "FormatPumpFert", ex.Message)
        End Try
    End Sub

End Module
