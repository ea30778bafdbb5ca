' Shared helpers for the valve-controller plugin: they resize the per-controller arrays in RTData
' and GlobalData, register eight valves per unit, send zone on/off commands to a driver chosen by
' module type, copy a unit's status bitmask back onto host devices, and convert time strings, sun
' and ET estimates and ini values. AddUnit stores the same Rain8Device object in two places:
' Rain8UnitDictionary, keyed "type:unit:valve", and Rain8DeviceDictionary, keyed by device code.
' SetRain8Zone, GetModuleType, ReadSprinklerZones and UpdateModuleStatus find devices through
' those dictionaries. A device that is not yet registered is logged and skipped. MinutesInTime and
' SunriseOffset return minutes since midnight, the same unit that BetweenHours uses for the
' don't-water windows.
Option Strict Off
Option Explicit On
Module Rain8Module
    ''' <summary>
    ''' Appends the index only when it is positive. Rain8Key("Port", 2) gives "Port2", while
    ''' Rain8Key("Port", 0) or a negative index gives the bare "Port".
    ''' </summary>
    Public Function Rain8Key(ByVal sKey As String, ByVal index As Short) As String

        If index > 0 Then
            Rain8Key = sKey & CStr(index)
        Else
            Rain8Key = sKey
        End If

    End Function
    ''' <summary>
    ''' Grows RTData.rtoRain8Net to rtiRain8NetMasterUbound + 1 entries, creating a Rain8Net only
    ''' for each added slot. It then resizes each GlobalData per-unit array to the same upper bound
    ''' with Preserve, so existing settings stay in place.
    ''' </summary>
    Public Sub ReDimRain8Net()
        Dim i As Integer
        Dim ii As Integer
        Try

            ' The loop starts at the current last index, or -1 when the array is Nothing, so only
            ' missing slots are built. With length 2 and upper bound 4, ii runs from 1 to 3 and
            ' creates entries 2, 3 and 4. If the array is already long enough, the loop does not
            ' run at all.
            For ii = If(RTData.rtoRain8Net Is Nothing, -1, RTData.rtoRain8Net.Length - 1) To RTData.rtiRain8NetMasterUbound - 1
                ReDim Preserve RTData.rtoRain8Net(ii + 1)
                RTData.rtoRain8Net(ii + 1) = New Rain8Net(ii + 1)
            Next

            i = 20
            ' Each of these ReDim Preserve calls sets the upper bound to exactly
            ' rtiRain8NetMasterUbound and keeps the values at indexes that remain.
            ReDim Preserve GlobalData.gRain8Port(RTData.rtiRain8NetMasterUbound)
            i = 30
            ReDim Preserve GlobalData.gRain8IP(RTData.rtiRain8NetMasterUbound)
            i = 31
            ReDim Preserve GlobalData.gRain8ResetDevice(RTData.rtiRain8NetMasterUbound)
            i = 32
            ReDim Preserve GlobalData.gRain8ResetDelay(RTData.rtiRain8NetMasterUbound)
            i = 40
            ReDim Preserve GlobalData.gTCPPortNet(RTData.rtiRain8NetMasterUbound)
            i = 50
            ReDim Preserve GlobalData.gRain8XapAddress(RTData.rtiRain8NetMasterUbound)
            i = 60
            ReDim Preserve GlobalData.gNetiomAddress(RTData.rtiRain8NetMasterUbound)
            i = 70
            ReDim Preserve GlobalData.gRain8Driver(RTData.rtiRain8NetMasterUbound)
            i = 80
            i = 90
            ReDim Preserve GlobalData.bReopenNetPort(RTData.rtiRain8NetMasterUbound)
            i = 110
            ReDim Preserve GlobalData.gRain8NetDelay(RTData.rtiRain8NetMasterUbound)

        Catch ex As Exception
            ' An exception stops the remaining resizes, and only the message text is logged.
            Common.hsWritelogEx("dalraTo", "ReDimRain8Net", ex.Message)

        End Try

    End Sub
    ''' <summary>
    ''' Same pattern as ReDimRain8Net, applied to the EtherRain controllers. It builds EtherIO
    ''' objects for the new slots of RTData.rtoEtherRain, then resizes the GlobalData EtherRain
    ''' arrays to rtiEtherRainMasterUbound.
    ''' </summary>
    Public Sub ReDimEtherRain()
        Dim i As Integer
        Dim ii As Integer
        Try

            ' As above, only slots past the current last index are created. From Nothing with an
            ' upper bound of 2, ii runs from -1 to 1 and creates entries 0, 1 and 2.
            For ii = If(RTData.rtoEtherRain Is Nothing, -1, RTData.rtoEtherRain.Length - 1) To RTData.rtiEtherRainMasterUbound - 1
                ReDim Preserve RTData.rtoEtherRain(ii + 1)
                RTData.rtoEtherRain(ii + 1) = New EtherIO(ii + 1)
            Next

            i = 20
            ReDim Preserve GlobalData.gEtherPort(RTData.rtiEtherRainMasterUbound)
            i = 30
            ReDim Preserve GlobalData.gEtherIP(RTData.rtiEtherRainMasterUbound)
            i = 40
            ReDim Preserve GlobalData.gEtherType(RTData.rtiEtherRainMasterUbound)
            i = 110
            ReDim Preserve GlobalData.gEtherRainDelay(RTData.rtiEtherRainMasterUbound)
            ReDim Preserve GlobalData.gEtherName(RTData.rtiEtherRainMasterUbound)
            ReDim Preserve GlobalData.gEtherRainOperatingStatus(RTData.rtiEtherRainMasterUbound)
            ReDim Preserve GlobalData.gEtherRainFound(RTData.rtiEtherRainMasterUbound)

        Catch ex As Exception
            Common.hsWritelogEx("dalraTo", "ReDimRain8Net", ex.Message)

        End Try

    End Sub
    ''' <summary>
    ''' Calls ShutdownIO on every element. There is no Try here, so a Nothing array or a Nothing
    ''' element throws to the caller. Arrays built by ReDimRain8Net hold an object in every slot.
    ''' </summary>
    Public Sub ShutdownRain8Net()
        For Each OneUnit As Rain8Net In RTData.rtoRain8Net
            OneUnit.ShutdownIO()
        Next
    End Sub
    Public Sub AddRain8NetUnit(ByVal index As Short, _
                               ByVal iAddress As Short)

        ' Type index 0 makes RTData.rtsModuleType(0) the prefix of the eight valve keys.
        AddUnit(index, iAddress, 0)

    End Sub
    Public Sub AddEtherRainUnit(ByVal index As Short, _
                               ByVal iAddress As Short)

        ' Type index 6 is also the only type for which AddUnit checks gEtherType for "ER7" to mark
        ' a pump valve.
        AddUnit(index, iAddress, 6)

    End Sub
    ''' <summary>
    ''' Registers valves 1 to 8 of one unit. Each new valve gets the next free virtual device code
    ''' under the Rain8 house code, a Rain8Device stored in both dictionaries, and a [Rain8Units]
    ''' ini entry of the form "DC,TimeOut,Pump". A valve already in Rain8UnitDictionary is only
    ''' logged, so calling this twice for the same unit adds nothing the second time.
    ''' </summary>
    Public Sub AddUnit(ByVal index As Short, _
                       ByVal iAddress As Short, _
                       ByVal iType As Short)

        Dim i As Short
        Dim uo As Rain8Device
        Dim sDC As String
        Dim sValve As String

        Dim bEtherRainER7 As Boolean = False

        Try

            If RTData.rtbDebugLog Then
                Common.hsWritelog("dalraTo Debug", "AddUnit at " & CStr(iAddress) & " on house code " & RTData.rtsRain8HouseCode)
            End If

            ' A house code is created on first use. If it is still empty afterwards, the check
            ' below skips the whole registration.
            If RTData.rtsRain8HouseCode = "" Then
                Common.CreateRain8HouseCode()
                If RTData.rtbDebugLog Then
                    Common.hsWritelog("dalraTo Debug", "AddUnit New HC at " & CStr(iAddress) & " on house code " & RTData.rtsRain8HouseCode)
                End If
            End If

            If iType = 6 Then
                ' EtherRain unit addresses are 1-based while gEtherType is 0-based, so unit 1
                ' reads gEtherType(0). The bounds test keeps unit 0, or an address past the array,
                ' from indexing it.
                If iAddress > 0 And iAddress - 1 <= GlobalData.gEtherType.Length - 1 Then
                    If GlobalData.gEtherType(iAddress - 1) = "ER7" Then
                        bEtherRainER7 = True
                    End If
                End If
            End If

            If RTData.rtsRain8HouseCode <> "" Then
                For i = 1 To 8

                    ' The valve key joins type, unit and valve with colons, so unit 3, valve 5
                    ' gives rtsModuleType(iType) & ":3:5". This is the key that ReadSprinklerZones
                    ' and UpdateModuleStatus later look up.
                    sValve = RTData.rtsModuleType(iType) & ":" & CStr(iAddress) & ":" & CStr(i)
                    If Not GlobalData.Rain8UnitDictionary.ContainsKey(sValve) Then

                        sDC = Common.UseNextVirtualDevice(RTData.rtsRain8HouseCode, "Rain8", RTData.rtsModuleType(iType) & "_Unit_" & CStr(iAddress) & "_Valve " & CStr(i), 1, 99, "Rain8")
                        ' An empty code means no virtual device could be allocated. The loop
                        ' stops, so this valve and every higher-numbered one stay unregistered,
                        ' and the ini flush below still runs.
                        If sDC = "" Then
                            Exit For
                        End If

                        uo = New Rain8Device()
                        With uo

                            .DC = sDC
                            .DisplayDC = ASPInit.NextZoneInSequence(sDC)

                            .TimeOut = 60
                            .index = index

                            .Version = RTData.rtsModuleType(iType)

                            .Unit = CStr(iAddress)
                            .Valve = CStr(i)

                            ' Only valve 8 of an ER7 unit is marked as the pump; every other valve
                            ' is saved with Pump False.
                            If bEtherRainER7 AndAlso i = 8 Then
                                .Pump = True
                            Else
                                .Pump = False
                            End If

                        End With

                        ' The unit entry is added even when sDC is already present in the device
                        ' dictionary. In that case the device-code entry keeps pointing at the
                        ' earlier device, and only a log line records the clash.
                        GlobalData.Rain8UnitDictionary.Add(sValve, uo)
                        If GlobalData.Rain8DeviceDictionary.ContainsKey(sDC) Then
                            Common.hsWritelog("dalraTo", "Unable to add DC " & sDC & " for " & sValve & " because " & sDC & " already used")
                        Else
                            GlobalData.Rain8DeviceDictionary.Add(sDC, uo)
                        End If

                        ' Stores one ini key per valve under its valve key. The Boolean Pump is
                        ' written as its text form, True or False.
                        GlobalData.hs.SaveIniSetting("Rain8Units", sValve, sDC & "," & CStr(uo.TimeOut) & "," & uo.Pump, "dalraTo.ini")

                        If RTData.rtbDebugLog Then
                            Common.hsWritelog("dalraTo Debug", "AddUnit New Device at " & CStr(iAddress) & " on DC " & sDC)
                        End If

                        uo = Nothing

                    Else
                        If RTData.rtbDebugLog Then
                            Common.hsWritelog("dalraTo Debug", "AddUnit Existing Device at " & CStr(iAddress) & " on DC " & GlobalData.Rain8UnitDictionary(sValve).DC)
                        End If

                    End If

                Next

                ' The flush runs once after the loop, so up to eight ini writes are committed
                ' together. An exception inside the loop jumps to the Catch and skips this flush.
                GlobalData.hs.FlushIniCache()

            End If

        Catch ex As Exception
            Common.hsWritelogEx("dalraTo", "AddUnit", ex.Message)

        End Try

    End Sub
    ''' <summary>
    ''' Forms the device code from the Rain8 house code plus iDC; house code "Q" with 12 gives
    ''' "Q12". It clears any failure mark for that code and hands the command to a driver chosen by
    ''' the device's Version. Types 5 and 6 have their own classes, and every other type goes to the
    ''' Rain8Net class. iDuration reaches only the EtherRain driver, and iPath is only logged.
    ''' </summary>
    Public Sub SetRain8Zone(ByVal iDC As Short, _
                            ByVal bOn As Boolean, _
                            ByVal bNoLog As Boolean, _
                            ByVal iDuration As Short, _
                            ByVal iPath As Short)

        Dim sDC As String
        Dim sVersion As String

        Try

            If RTData.rtbDebugLog Then
                Common.hsWritelog("dalraTo Debug", "SetRain8Zone " & CStr(iDC) & _
                                  ",Level=" & CStr(bOn) & _
                                  ", From " & CStr(iPath))
            End If

            sDC = RTData.rtsRain8HouseCode & CStr(iDC)

            If GlobalData.Rain8DeviceDictionary.ContainsKey(sDC) Then
                sVersion = GlobalData.Rain8DeviceDictionary(sDC).Version
                ' A new command for a device removes it from the valve failure list before the
                ' driver is called.
                If RTData.rtsValveFailureList.Contains(sDC) Then
                    RTData.rtsValveFailureList.Remove(sDC)
                End If
            Else
                Common.hsWritelog("dalraTo", "SetRain8Zone: Unable to associate Device " & sDC & " with a Rain8 valve")
                ' An unknown device code is logged and nothing is sent to any driver.
                Exit Sub
            End If

            If sVersion = RTData.rtsModuleType(5) Then

                RTData.oRain8UPBClass.SetRain8UPBZone(iDC, bOn, bNoLog)

            ElseIf sVersion = RTData.rtsModuleType(6) Then

                RTData.oEtherClass.SetEtherRainZone(iDC, bOn, bNoLog, iDuration)

            Else

                RTData.oRain8Class.SetRain8NetZone(iDC, bOn, bNoLog)

            End If

        Catch ex As Exception
            Common.hsWritelogEx("dalraTo", "SetRain8Zone", ex.Message)

        End Try

    End Sub
    ''' <summary>
    ''' Closes each Rain8Net port from 0 to rtiRain8NetMasterUbound that reports open, then each
    ''' other interface whose flag or query says it is open. An exception ends the method without
    ''' logging, and the closes after it do not run.
    ''' </summary>
    Public Sub CloseAllPorts()

        Dim i As Short

        Try

            For i = 0 To RTData.rtiRain8NetMasterUbound

                If RTData.oRain8Class.Rain8NetPortIsOpen(i) Then
                    RTData.oRain8Class.CloseRain8NetPort(i)
                End If

            Next

            If GlobalData.gRain8RFPortOpened Then
                RTData.oRain8X10Class.CloseRain8RFPort()
            End If

            If RTData.oCM11AClass.Rain8X10PortIsOpen() Then
                RTData.oCM11AClass.CloseRain8X10Port()
            End If

            If GlobalData.gW800PortOpened Then
                RTData.oW800Class.CloseW800Port()
            End If

            If GlobalData.gCrestronPortOpened Then
                RTData.oCrestronClass.CloseCrestronPort()
            End If

            If RTData.oRain8UPBClass.Rain8UPBPortIsOpen Then
                RTData.oRain8UPBClass.CloseRain8UPBPort()
            End If

        Catch ex As Exception

        End Try

    End Sub
    Public Function GetModuleType(ByVal sDC As String) As Short

        'Return:
        '       0=Rain8Net
        '       1=X10RF
        '       2=Ether_X10
        '       3=W800
        '       4=Crestron
        '       5=URC UPB Expander

        Dim ui As Integer
        Dim uj As Integer

        Try

            ' An empty code returns -1 before any Substring call could throw.
            If sDC = "" Then
                GetModuleType = -1
                Exit Function
            End If

            ' A registered device whose Version equals type 4 returns 4, before any house-code
            ' decoding.
            If GlobalData.Rain8DeviceDictionary.ContainsKey(sDC) Then
                If GlobalData.Rain8DeviceDictionary(sDC).Version = RTData.rtsModuleType(4) Then
                    GetModuleType = 4
                    Exit Function
                End If
            End If

            ' The valve-protect device returns 4 only when its first letter differs from the Rain8
            ' house code and it is shorter than 4 characters; otherwise it returns -1.
            If sDC = RTData.rtsValveProtectDevice Then

                If RTData.rtsValveProtectDevice.Substring(0, 1) = RTData.rtsRain8HouseCode Then

                    GetModuleType = -1
                    Exit Function

                ElseIf sDC.Length < 4 Then

                    GetModuleType = 4
                    Exit Function

                Else
                    GetModuleType = -1
                    Exit Function

                End If
            End If

            ' Any other code is mapped through gRain8HcUc by letter and by bank of eight. For
            ' "C10", ui = Asc("C") - 65 = 2 and uj = Int((10 - 1) / 8) = 1, giving gRain8HcUc(2,
            ' 1). "C17" gives uj = 2 and "C0" gives uj = -1, so both return -1, as do letters past
            ' P.
            ui = Asc(sDC.Substring(0, 1).ToUpper) - 65
            If ui < 0 Or ui > 15 Then
                GetModuleType = -1
            Else
                uj = Int((CInt(Val(sDC.Substring(1))) - 1) / 8)
                If uj < 0 Or uj > 1 Then
                    GetModuleType = -1
                    Exit Function
                Else
                    GetModuleType = GlobalData.gRain8HcUc(ui, uj)
                    Exit Function
                End If

            End If

        Catch ex As Exception
            ' Logs only the method name, without the exception message, and returns -1.
            Common.hsWritelog("dalraTo", "GetModuleType")
            GetModuleType = -1
        End Try

    End Function
    Public Function Override() As Boolean

        ' True while the host reports the override device as on. UpdateModuleStatus uses this,
        ' together with rtbUpdateTimeInAutoOnly, to decide whether to stamp the last-change time.
        Return GlobalData.hs.isOn(RTData.rtsOverrideDeviceCode)

    End Function
    ''' <summary>
    ''' Normalises a device code for logging. A letter prefix is upper-cased and kept, and any other
    ''' first character is replaced by its character code. The rest goes through Val, which drops
    ''' leading zeros and anything after the number. "b07" gives "B7", "#5" gives "355" and "A"
    ''' gives "A0". An empty string throws in Substring.
    ''' </summary>
    Public Function EncodeDevice(ByVal sDC As String) As String

        Dim sFlag As String

        sFlag = sDC.Substring(0, 1).ToUpper
        If sFlag >= "A" And sFlag <= "Z" Then
            Return sFlag.Substring(0, 1) & CStr(Val(sDC.Substring(1)))
        Else
            Return CStr(Asc(sFlag)) & CStr(Val(sDC.Substring(1)))
        End If

    End Function
    Public Sub SetHideProperty(ByVal iDeviceIndex As Short, _
                               ByVal bHide As Boolean)

        Dim sDeviceCode As String
        ' Index 5 gives rtsHouseCode & "5". SetHideProperty2 does the same with rtsHouseCode2.
        sDeviceCode = RTData.rtsHouseCode & CStr(iDeviceIndex)

        If sDeviceCode = "R22" Then
            sDeviceCode = sDeviceCode
        End If

        GlobalData.hs.SetHideProperty(sDeviceCode, bHide)

    End Sub
    Public Sub SetHideProperty2(ByVal iDeviceIndex As Short, _
                                ByVal bHide As Boolean)

        Dim sDeviceCode As String
        sDeviceCode = RTData.rtsHouseCode2 & CStr(iDeviceIndex)

        If sDeviceCode = "R22" Then
            sDeviceCode = sDeviceCode
        End If

        GlobalData.hs.SetHideProperty(sDeviceCode, bHide)

    End Sub
    Public Function GetIniNumber(ByVal sKey As String, _
                                 Optional ByVal iDefault As Short = 0, _
                                 Optional ByVal sGroup As String = "") As Short

        Dim s As String

        ' Double quotes are stripped before the numeric test, so "12" in quotes reads as 12. A
        ' missing key comes back empty and returns iDefault. Val with CShort rounds, so "3.7"
        ' gives 4. A value outside the Short range throws to the caller, since there is no Try
        ' here.
        s = Replace(GlobalData.hs.GetIniSetting(sGroup, sKey, "", "dalraTo.ini"), Chr(34), "")
        If IsNumeric(s) Then
            Return CShort(Val(s))
        Else
            Return iDefault
        End If

    End Function
    Public Function GetStateNumber(ByVal sKey As String, _
                                   ByVal iDefault As Short, _
                                   ByVal sGroup As String) As Short


        Dim s As String

        ' Same conversion as GetIniNumber, but it reads dalraTo_State.ini and every argument is
        ' required.
        s = Replace(GlobalData.hs.GetIniSetting(sGroup, sKey, "", "dalraTo_State.ini"), Chr(34), "")
        If IsNumeric(s) Then
            Return CShort(Val(s))
        Else
            Return iDefault
        End If

    End Function
    ''' <summary>
    ''' Finds the first zone whose device code matches without regard to case and returns its
    ''' moisture level times 100. Areas on the measured strategy use the zone's or the area's
    ''' measured level, depending on rtbAreaMoistureByZone; other areas use the zone's calculated
    ''' level. A level of 0.456 gives CInt(45.6) = 46. No match, or an area outside 0 to 7, returns
    ''' 0.
    ''' </summary>
    Public Function GetSoilMoisturePercentage(ByVal sDeviceCode As String) As Integer

        Dim iArea As Short
        Dim iZone As Integer
        Dim i As Short
        Dim sDC As String

        Try

            If sDeviceCode = "" Then
                Return 0
            End If

            iZone = 0
            sDC = sDeviceCode.ToUpper

            For i = 0 To RTData.rtiZoneUbound
                If RTData.rtsZoneDeviceCode(i) <> "" AndAlso _
                    RTData.rtsZoneDeviceCode(i).ToUpper = sDC Then

                    iArea = RTData.rtiZoneArea(i)
                    If iArea >= 0 And iArea < 8 Then
                        If RTData.rtiAreaControlStrategy(iArea) = RTData.rtiMEASURED Then
                            If RTData.rtbAreaMoistureByZone(iArea) Then
                                iZone = CInt(RTData.rtnZoneMeasuredMoistureLevel(i) * 100)
                            Else
                                iZone = CInt(RTData.rtnAreaMeasuredMoistureLevel(iArea) * 100)
                            End If
                        Else
                            iZone = CInt(RTData.rtnZoneCalculatedMoistureLevel(i) * 100)
                        End If

                    End If

                    ' The search stops at the first matching zone even when its area is out of
                    ' range, so a later zone with the same code is never read.
                    Exit For

                End If
            Next

            Return iZone

        Catch ex As Exception
            Common.hsWritelogEx("dalraTo", "GetSoilMoisturePercentage", ex.Message)
            Return 0

        End Try

    End Function
    Public Function LastValidTimeSlot(ByVal iArea As Short) As Short

        ' iArea is not range-checked, so it must be a valid index into rtiAreaTimeSlot and
        ' rtiAreaStartTime.
        LastValidTimeSlot = RTData.rtiAreaTimeSlot(iArea)
        ' A slot outside 0 to 23, or a slot whose start time is 1500, falls back to slot 0.
        If LastValidTimeSlot < 0 Or LastValidTimeSlot > 23 Then
            LastValidTimeSlot = 0
        End If
        If RTData.rtiAreaStartTime(iArea, LastValidTimeSlot) = 1500 Then
            LastValidTimeSlot = 0
        End If

    End Function
    ''' <summary>
    ''' Compares dates only, so any time today gives "Today". Other dates become the first three
    ''' characters of the rtsDayOfWeek entry plus an ordinal day, such as "Mon-21st". Weekday
    ''' returns 1 for Sunday, so index 0 of rtsDayOfWeek is used for Sunday dates.
    ''' </summary>
    Public Function TextualDay(ByVal dDate As DateTime) As String

        If dDate.Date = Now.Date Then
            Return "Today"
        ElseIf dDate.Date = DateAdd(DateInterval.Day, -1, Now.Date) Then
            Return "Yesterday"
        Else
            Return RTData.rtsDayOfWeek(Weekday(dDate) - 1).Substring(0, 3) & "-" & FormattedDay(dDate)
        End If

    End Function
    ''' <summary>
    ''' Parses strings such as "930", "9:30", "9" or "1:30PM" into minutes since midnight. Blank
    ''' input, or an exception, returns 0, and the three spellings of 24:00 return 1440. -1 means
    ''' nothing was left to parse; for example "PM" alone becomes an empty string after stripping.
    ''' </summary>
    Public Function MinutesInTime(ByVal sTimeIn As String) As Integer

        Dim sa() As String
        Dim i As Integer
        Dim j As Integer
        Dim s As String
        Dim ss As Integer

        Try

            If Trim(sTimeIn) = "" Then
                MinutesInTime = 0
                Exit Function
            End If

            j = 0
            s = sTimeIn
            ' PM adds 720 minutes after parsing, so "1:30PM" gives 90 + 720 = 810; the 12 o'clock
            ' hour is already past noon, so "12:30PM" gives 750.
            If InStr(1, s, "PM", CompareMethod.Text) > 0 Then
                j = 720
                s = Replace(s, "PM", "")
            End If
            If InStr(1, s, "AM", CompareMethod.Text) > 0 Then
                s = Replace(s, "AM", "")
            End If

            ss = 20
            If s = "24" Or s = "2400" Or s = "24:00" Then
                ss = 30
                MinutesInTime = 1440
                Exit Function
            End If

            ss = 50
            i = -1
            ss = 60
            If IsNumeric(s) Then
                ss = 70
                ' Numeric text longer than two characters takes the last two digits as minutes and
                ' the rest as hours. "930" gives 9 * 60 + 30 = 570. One or two digits are whole
                ' hours, so "9" gives 540. "2460" works out to 1500 and is capped at 1440 below.
                If s.Length > 2 Then
                    ss = 80
                    i = CInt(Val(s.Substring(0, s.Length - 2)) * 60 + Val(s.Substring(s.Length - 2)))
                    ss = 90
                Else
                    ss = 100
                    i = CInt(Val(s) * 60)
                    ss = 110
                End If
                ss = 120
                If i > 1440 Then
                    ss = 130
                    i = 1440
                    ss = 140
                End If
                ss = 150
            ElseIf s <> "" Then
                ss = 160
                ' With one colon the result is hours * 60 + minutes, so "9:30" gives 570. With two
                ' colons only sa(1) is used as minutes, so "1:02:03" gives 2. Text with no colon
                ' has no sa(1); that throws, and the Catch returns 0.
                sa = Split(s, ":", , CompareMethod.Binary)
                ss = 170
                If sa.Length - 1 = 1 Then
                    ss = 180
                    i = CInt(60 * Val(sa(0)) + Val(sa(1)))
                Else
                    i = CInt(Val(sa(1)))
                    ss = 190
                End If
                ss = 200
            End If

            If i = -1 Then
                MinutesInTime = -1
                Exit Function
            End If
            ' A parsed value of 720 or more drops the PM offset, so "1330PM" stays 810. AM is only
            ' removed, which is why "12:30AM" also gives 750.
            If i >= 720 Then j = 0
            MinutesInTime = i + j

        Catch ex As Exception
            Common.hsWritelogEx("dalraTo", "MinutesInTime", ex.Message)
            MinutesInTime = 0

        End Try

    End Function
    ''' <summary>
    ''' Adds an English ordinal suffix to the day of the month. 1, 21 and 31 take "st"; 2 and 22
    ''' take "nd"; 3 and 23 take "rd". Every other day, including 11 to 13, takes "th".
    ''' </summary>
    Public Function FormattedDay(ByVal dDate As DateTime) As String

        Dim i As Integer

        Try

            i = dDate.Day
            If i = 1 Or i = 21 Or i = 31 Then
                FormattedDay = CStr(i) & "st"
            ElseIf i = 2 Or i = 22 Then
                FormattedDay = CStr(i) & "nd"
            ElseIf i = 3 Or i = 23 Then
                FormattedDay = CStr(i) & "rd"
            Else
                FormattedDay = CStr(i) & "th"
            End If

        Catch ex As Exception
            Common.hsWritelog("dalraTo", "FormattedDay")
            FormattedDay = ""
        End Try

    End Function
    Public Function RainForIcon(ByVal sIcon As String) As Single

        Dim s As String
        ' Wrapping the code in commas makes InStr match whole codes only, so "1" cannot match
        ' inside ",12,". The lists are tested in order, and the first list that contains the code
        ' decides the share.
        s = "," & Trim(sIcon) & ","
        If InStr(",1,2,3,4,5,6,7,12,17,18,35,39,", s) > 0 Then
            ' The first list gets the full forecast, the next three quarters and the last half.
            ' With a forecast of 0.4, code 8 gives 0.2, which the metric line below turns into 0.2
            ' * 25.4 = 5.08.
            RainForIcon = RTData.rtnForecastInches
        ElseIf InStr(",5,10,11,", s) > 0 Then
            RainForIcon = RTData.rtnForecastInches * 0.75
        ElseIf InStr(",8,9,14,15,16,37,38,40,41,42,43,", s) > 0 Then
            RainForIcon = RTData.rtnForecastInches * 0.5
        Else
            RainForIcon = 0
        End If
        If RTData.rtbMetricRain Then RainForIcon = RainForIcon * 25.4

    End Function
    Public Function SunForUV(ByVal sUV As String) As Single

        Dim i As Single
        Dim j As Short
        Dim sa() As String

        ' The integer part of the UV value picks a table entry and the fraction adds up to 6 more,
        ' so "3.5" gives 11 + 6 * 0.5 = 14 and "10.5" gives 54 + 3 = 57. Values below 0 give 0 and
        ' values from 11 up give 60. Non-numeric text reads as 0 and also gives 0.
        i = Val(sUV)
        j = Int(i)
        i = i - j
        If j < 0 Then
            SunForUV = 0
        ElseIf j > 10 Then
            SunForUV = 60
        Else
            sa = Split("0,1,6,11,16,21,27,33,39,46,54", ",")
            SunForUV = CSng(sa(j)) + 6 * i
        End If

    End Function
    Public Function SunForIcon(ByVal sIcon As String) As Single

        Dim s As String

        Try

            s = "," & Trim(sIcon) & ","
            If InStr(",32,34,36,", s) > 0 Then
                ' This month's rtnMonthET0 is scaled against rtnETMax onto 0 to 20, then kept
                ' whole, cut to 65% or cut to 15% depending on the icon list. With ET0 4 and ETMax
                ' 8 the three results are 10, 6.5 and 1.5.
                Return 20 * RTData.rtnMonthET0(Now.Month - 1) / RTData.rtnETMax
            ElseIf InStr(",28,30,44,", s) > 0 Then
                Return 20 * RTData.rtnMonthET0(Now.Month - 1) / RTData.rtnETMax * 0.65
            Else
                Return 20 * RTData.rtnMonthET0(Now.Month - 1) / RTData.rtnETMax * 0.15
            End If

        Catch ex As Exception
            Common.hsWritelogEx("dalraTo", "SunForIcon", ex.Message)
            Return 0

        End Try

    End Function
    Public Function ComputeHistoricalETMonth(ByVal dDate As DateTime) As Single
        Dim iMonth As Integer
        Dim iDay As Integer
        Dim iNext As Integer

        Try
            ' Interpolates linearly from this month's rtnMonthET0 towards next month's, using
            ' today's day of month over a 30-day step. Mod 12 makes December's next month January.
            ' On the 16th, with 3.0 and then 4.5, the result is 3.0 + 1.5 * 15 / 30 = 3.75.
            iMonth = Now.Month - 1
            iDay = Now.Day - 1
            iNext = (iMonth + 1) Mod 12
            Return RTData.rtnMonthET0(iMonth) + (RTData.rtnMonthET0(iNext) - RTData.rtnMonthET0(iMonth)) * iDay / 30

        Catch ex As Exception
            Common.hsWritelogEx("dalraTo", "ComputeHistoricalETMonth", ex.Message)
            Return 0

        End Try

    End Function
    ''' <summary>
    ''' Estimates ET for the hour at dDate's time of day, shaped as a triangle that peaks at solar
    ''' noon and is 0 outside sunrise to sunset. With sunrise 6:00 and sunset 18:00 there are 720
    ''' sun minutes and noon is at 12:00. At 9:00, 180 minutes from noon give a factor of (720 -
    ''' 360) / 720 = 0.5. With a month value of 3.75: 3.75 / 30 / 360 * 60 * 0.5 = 0.0104.
    ''' </summary>
    Public Function ComputeHistoricalET(ByVal dDate As DateTime) As Single

        Dim dSunset As DateTime
        Dim dSunrise As DateTime
        Dim dNow As DateTime
        Dim dMiddaySun As DateTime
        Dim iTotalSunMinutes As Short
        Dim iMinutesIntoSun As Short
        Dim rHistoricalET As Single
        Dim rAdjustedHistoricalET As Single

        Try

            ' Both sun times are cut down to time of day, as is dNow below, so the comparison and
            ' the minute differences ignore which day the host values carry.
            dSunset = CDate(CDate(GlobalData.hs.Sunset).ToString("HH:mm:ss"))
            dSunrise = CDate(CDate(GlobalData.hs.Sunrise).ToString("HH:mm:ss"))

            dNow = CDate(FormatDateTime(dDate, DateFormat.ShortTime))
            If dNow < dSunrise Or dNow > dSunset Then
                Return 0
            End If

            iTotalSunMinutes = DateDiff(DateInterval.Minute, dSunrise, dSunset)
            dMiddaySun = DateAdd(DateInterval.Minute, CDbl(iTotalSunMinutes / 2), dSunrise)
            iMinutesIntoSun = Math.Abs(DateDiff(DateInterval.Minute, dMiddaySun, dNow))

            rHistoricalET = ComputeHistoricalETMonth(dDate)
            rAdjustedHistoricalET = (rHistoricalET / 30) / (iTotalSunMinutes * 0.5) * 60
            Return rAdjustedHistoricalET * ((iTotalSunMinutes - iMinutesIntoSun * 2) / iTotalSunMinutes)

        Catch ex As Exception
            Common.hsWritelogEx("dalraTo", "ComputeHistoricalET", ex.Message)
            Return 0

        End Try

    End Function
    Public Function ETDayHistory() As Single

        Dim i As Integer

        ' Adds up the estimates for whole hours 1 through the current hour, on a fixed base date,
        ' since only the time of day is read. Before 1 a.m. the loop does not run and the result
        ' is 0.
        For i = 1 To Now.Hour
            ETDayHistory += ComputeHistoricalET(DateAdd(DateInterval.Hour, i, #1/1/2000#))
        Next i

    End Function
    ''' <summary>
    ''' Turns an offset string into a time of day in minutes since midnight. A leading + or - sets
    ''' the sign of the MinutesInTime result for the rest of the string. iSunOffset 1 adds it to
    ''' sunrise, with 6:00 AM when the host value is not a date; 2 adds it to sunset, with 8:00 PM
    ''' as the fallback; any other value adds it to midnight. "-0:30" with sunrise 6:15 gives 5:45,
    ''' which is 345.
    ''' </summary>
    Public Function SunriseOffset(ByVal s As String, ByVal iSunOffset As Short) As Short

        Dim i As Integer = 0
        Dim dZero As DateTime
        Dim dSunrise As DateTime
        Dim dNow As DateTime

        Try

            If s = "" Then
                SunriseOffset = 0
                Exit Function
            End If

            If s.Substring(0, 1) = "+" Then
                i = MinutesInTime(s.Substring(1))
            ElseIf s.Substring(0, 1) = "-" Then
                i = -MinutesInTime(s.Substring(1))
            Else
                i = MinutesInTime(s)
            End If
            ' The -1 error value, and a shift of a full day or more from sunrise or sunset, become
            ' 0. A negative shift from midnight wraps to the previous evening: "-1:00" with
            ' iSunOffset 0 gives 23:00, which is 1380.
            If i = -1 Or ((i >= 1440 Or i <= -1440) And iSunOffset <> 0) Then
                Common.hsWritelog("dalraTo", "Sunrise/Sunset Offset time in form HH:MM of " & s & " yields an invalid number of minutes " & i.ToString & ", Offset set to 0")
                i = 0
            End If

            If iSunOffset = 1 Then
                If IsDate(GlobalData.hs.Sunrise) Then
                    dZero = CDate(GlobalData.hs.Sunrise)
                    dSunrise = CDate(dZero.ToString("HH:mm:ss"))
                Else
                    dSunrise = #6:00:00 AM#
                End If
                dNow = DateAdd(DateInterval.Minute, CDbl(i), dSunrise)
            ElseIf iSunOffset = 2 Then
                If IsDate(GlobalData.hs.Sunset) Then
                    dZero = CDate(GlobalData.hs.Sunset)
                    dSunrise = CDate(dZero.ToString("HH:mm:ss"))
                Else
                    dSunrise = #8:00:00 PM#
                End If
                dNow = DateAdd(DateInterval.Minute, CDbl(i), dSunrise)
            Else
                dNow = DateAdd(DateInterval.Minute, CDbl(i), DateTime.FromOADate(0))
            End If

            ' Only the hour and minute are kept, so the result stays between 0 and 1439 whatever
            ' day the addition lands on. If an exception occurs, the Catch only logs and the
            ' function returns 0.
            SunriseOffset = CShort(dNow.Hour * 60 + dNow.Minute)

        Catch ex As Exception
            Common.hsWritelogEx("dalraTo", "SunriseOffset " & s & ", Offset=" & iSunOffset.ToString & ", Minutes=" & i.ToString, ex.Message)

        End Try

    End Function
    ''' <summary>
    ''' Returns the minutes left until the candidate time leaves the first of the three don't-water
    ''' windows that contains it. It returns 0 when the time is in no window, or when device
    ''' rtsHouseCode &amp; 53 is on and rtbContinueStartedAreas is set. Windows hold start and end
    ''' as minutes since midnight. Start and end both 0 leaves a window unused, an end of 0 means
    ''' 1440, and -1 in either field skips the window.
    ''' </summary>
    Public Function BetweenHours(ByVal dCandidateTimeIn As DateTime) As Integer

        Dim i As Short
        Dim ii As Short
        Dim dStart As Integer
        Dim dEnd As Integer
        Dim iCandidateMinutesSinceMidnight As Integer
        Dim iMinutesUsed As Integer = 0
        Dim dCandidateTime As DateTime = dCandidateTimeIn

        Try

            If GlobalData.hs.isOn(RTData.rtsHouseCode & 53) And RTData.rtbContinueStartedAreas Then
                BetweenHours = 0
                Exit Function
            End If

            Dim bInside As Boolean = False

            iCandidateMinutesSinceMidnight = Val(CStr(DatePart(DateInterval.Hour, dCandidateTime))) * 60 + Val(CStr(DatePart(DateInterval.Minute, dCandidateTime)))

            For i = 0 To 2

                dStart = RTData.rtiDontWaterHoursStart(i)
                dEnd = RTData.rtiDontWaterHoursEnd(i)

                If dEnd <> 0 Or dStart <> 0 Then
                    If dEnd = 0 Then
                        dEnd = 1440                                 'Wrap from end of one day to next
                    End If


                    If dStart <> -1 And dEnd <> -1 Then

                        ' In a wrapping window from 1320 (22:00) to 360 (06:00), a candidate at
                        ' 1380 gets (360 + 1440 - 1380) Mod 1440 = 420 minutes. In a same-day
                        ' window from 600 to 900, a candidate at 700 gets 900 - 700 = 200.
                        If dEnd < dStart And (iCandidateMinutesSinceMidnight < dEnd Or iCandidateMinutesSinceMidnight > dStart) Then

                            ' Candidate day checks inside a limit that wraps from one day to the next

                            iMinutesUsed = (dEnd + 1440 - iCandidateMinutesSinceMidnight) Mod 1440
                            bInside = True

                        ElseIf dEnd > dStart And (iCandidateMinutesSinceMidnight >= dStart And iCandidateMinutesSinceMidnight < dEnd) Then

                            ' Candidate day checks inside a limit that ends later in the day

                            iMinutesUsed = dEnd - iCandidateMinutesSinceMidnight
                            bInside = True

                        End If

                        If bInside Then

                            ' If another window starts exactly where this one ends, that window's
                            ' minutes up to its end are added. The search stops at the first window
                            ' whose end is 0.
                            For ii = 0 To 2
                                ' With windows 1320–360 and 360–480, a candidate at 1380 gets 420
                                ' from the first window plus (480 - 360 + 1440) Mod 1440 = 120,
                                ' giving 540. Only one following window is added, even if a third
                                ' continues the chain.
                                If RTData.rtiDontWaterHoursStart(ii) = dEnd Then
                                    iMinutesUsed += (RTData.rtiDontWaterHoursEnd(ii) - dEnd + 1440) Mod 1440
                                    Exit For
                                ElseIf RTData.rtiDontWaterHoursEnd(ii) = 0 Then
                                    Exit For
                                End If
                            Next

                            Exit For

                        End If
                    End If
                End If

            Next

            BetweenHours = iMinutesUsed

        Catch ex As Exception
            Common.hsWritelogEx("dalraTo", "BetweenHours", ex.Message)
            BetweenHours = 0

        End Try

    End Function
    ''' <summary>
    ''' Builds a DataTable with one row per wired valve. It first maps each valve named in the ZONES
    ''' section to its zone key. It then walks the WIRING keys Valve{i}_{ii}, with i from 0 to 31
    ''' and ii from 0 to MaxWires{i}, resolving each to its Rain8Device, marking it in use and
    ''' copying that zone's settings from the ini. It also resets and recounts rtiAreaZonesPerArea,
    ''' and it returns Nothing if any step throws.
    ''' </summary>
    Public Function ReadSprinklerZones() As DataTable

        Dim i As Short
        Dim ii As Integer
        Dim j As Integer
        Dim sZoneKey As String
        Dim iPos As Integer
        Dim iArea As Short
        Dim sArea As String
        Dim sRTD As String
        Dim sDC As String
        Dim sWireKey As String
        Dim oUO As Rain8Device

        Try

            For iArea = 0 To 7
                RTData.rtiAreaZonesPerArea(iArea) = 0
            Next

            RTData.rtoZoneKeyDictionary.Clear()

            Dim sTemp As String
            Dim sa() As String
            Dim ot As DataTable

            sTemp = GlobalData.hs.GetINISection("ZONES", "dalraTo.ini")
            If sTemp <> "" And sTemp <> "=" Then
                ' GetINISection returns the section's entries separated by null characters. A
                ' result of "=" is handled like an empty section.
                sa = Split(sTemp, vbNullChar)
                For j = 0 To sa.Length - 1
                    ' "Valve0_3=B12" gives zone key "0_3", the text from index 5 up to the "=".
                    ' B12 is rewritten to the device's type:unit:valve key when it is a known code
                    ' under 4 characters. An entry shorter than 5 characters throws in Substring
                    ' and ends the whole read through the Catch.
                    If sa(j) <> "" AndAlso sa(j).Substring(0, 5).ToUpper = "VALVE" Then
                        iPos = InStr(6, sa(j), "=")
                        If iPos > 0 Then
                            sRTD = Trim(sa(j).Substring(iPos)).ToUpper
                            If sRTD.Length < 4 Then
                                If GlobalData.Rain8DeviceDictionary.ContainsKey(sRTD) Then
                                    With GlobalData.Rain8DeviceDictionary(sRTD)
                                        sRTD = .Version & ":" & .Unit & ":" & .Valve
                                    End With
                                End If
                            End If
                            ' Only resolved keys, which are longer than 5 characters, are mapped.
                            ' An unknown short code such as "B12" is left out. When a valve
                            ' appears twice, the first zone keeps it and the repeat is logged.
                            If sRTD.Length > 5 Then
                                If Not RTData.rtoZoneKeyDictionary.ContainsKey(sRTD) Then
                                    RTData.rtoZoneKeyDictionary.Add(sRTD, sa(j).Substring(5, iPos - 6))
                                Else
                                    Common.hsWritelogNoBlink("dalraTo", "Valve " & sRTD & " has been used for more than one zone")
                                End If
                            End If
                        End If
                    End If
                Next
            End If

            'Create the datatable
            Dim oDS As New DataSet("Sorter")
            ot = oDS.Tables.Add("Items")
            With ot.Columns

                .Add("DC", Type.GetType("System.String"))
                .Add("Mins", Type.GetType("System.String"))
                .Add("ManualMins", Type.GetType("System.String"))
                .Add("Evap", Type.GetType("System.String"))
                .Add("Area", Type.GetType("System.String"))
                .Add("Drain", Type.GetType("System.String"))
                .Add("Fert", Type.GetType("System.String"))
                .Add("Alias", Type.GetType("System.String"))
                .Add("SyringMins", Type.GetType("System.String"))
                .Add("Flow", Type.GetType("System.String"))
                .Add("FlowMax", Type.GetType("System.String"))
                .Add("SortOrder", Type.GetType("System.String"))
                .Add("RunTime", Type.GetType("System.String"))
                .Add("Location", Type.GetType("System.String"))

            End With
            With ot

                For i = 0 To 31

                    ' ii runs from 0 up to and including the MaxWires value, so the default of 8
                    ' checks nine wire keys, i_0 to i_8.
                    sArea = GetIniNumber("MaxWires" & CStr(i), 8, "WIRING")
                    For ii = 0 To sArea

                        sWireKey = CStr(i) & "_" & CStr(ii)

                        'Find the valve driving this zone
                        sRTD = GlobalData.hs.GetIniSetting("WIRING", "Valve" & sWireKey, "", "dalraTo.ini")
                        If Trim(sRTD) <> "" Then

                            If sRTD.Length < 4 Then
                                If GlobalData.Rain8DeviceDictionary.ContainsKey(sRTD) Then
                                    With GlobalData.Rain8DeviceDictionary(sRTD)
                                        sRTD = .Version & ":" & .Unit & ":" & .Valve
                                    End With
                                End If
                            End If

                            If sRTD.Length > 5 Then

                                If GlobalData.Rain8UnitDictionary.ContainsKey(sRTD) Then

                                    oUO = GlobalData.Rain8UnitDictionary(sRTD)
                                    ' Marking the shared Rain8Device also changes the object that
                                    ' Rain8DeviceDictionary holds, since both dictionaries refer
                                    ' to it.
                                    oUO.InUse = True
                                    oUO.Color = GlobalData.hs.GetIniSetting("WIRING", "WireColor" & sWireKey, "", "dalraTo.ini")

                                    Dim oDRow As DataRow
                                    oDRow = ot.NewRow()

                                    sDC = oUO.DC.ToUpper
                                    oDRow.Item("DC") = sDC
                                    oDRow.Item("Alias") = GlobalData.hs.GetIniSetting("REMOTE", "A_" & sDC, "", "dalraTo.ini")
                                    If RTData.rtoZoneKeyDictionary.ContainsKey(sRTD) Then

                                        sZoneKey = RTData.rtoZoneKeyDictionary(sRTD)
                                        oDRow.Item("Mins") = GlobalData.hs.GetIniSetting("ZONES", "AutoMins" & sZoneKey, "", "dalraTo.ini")
                                        oDRow.Item("ManualMins") = GlobalData.hs.GetIniSetting("ZONES", "ManualMins" & sZoneKey, "", "dalraTo.ini")
                                        ' Crop, Fert and Efficiency default to "1" when missing;
                                        ' the other zone settings default to empty.
                                        oDRow.Item("Evap") = GlobalData.hs.GetIniSetting("ZONES", "Crop" & sZoneKey, "1", "dalraTo.ini")
                                        oDRow.Item("Fert") = GlobalData.hs.GetIniSetting("ZONES", "Fert" & sZoneKey, "1", "dalraTo.ini")
                                        oDRow.Item("SyringMins") = GlobalData.hs.GetIniSetting("ZONES", "SyringMins" & sZoneKey, "", "dalraTo.ini")
                                        oDRow.Item("Flow") = GlobalData.hs.GetIniSetting("ZONES", "Flow" & sZoneKey, "", "dalraTo.ini")
                                        oDRow.Item("FlowMax") = GlobalData.hs.GetIniSetting("ZONES", "FlowMax" & sZoneKey, "", "dalraTo.ini")
                                        oDRow.Item("Drain") = GlobalData.hs.GetIniSetting("ZONES", "Efficiency" & sZoneKey, "1", "dalraTo.ini")

                                        ' The area is only the first character of the zone key, so
                                        ' "2_5" lands in area 2. Only areas 0 to 7 are counted in
                                        ' rtiAreaZonesPerArea.
                                        sArea = sZoneKey.Substring(0, 1)
                                        oDRow.Item("Area") = sArea
                                        oUO.InArea = CShort(Val(sArea))
                                        iArea = CShort(Val(sArea))
                                        If iArea >= 0 And iArea < 8 Then
                                            RTData.rtiAreaZonesPerArea(iArea) += 1
                                        End If

                                        ' Builds a sortable key by padding the part up to and
                                        ' including "_" to three characters and the rest to two.
                                        ' "2_5" becomes "02_05" and "12_5" becomes "12_05", so a
                                        ' string sort orders area before zone.
                                        iPos = InStr(sZoneKey, "_")
                                        If iPos > 0 Then
                                            Dim sPad1 As String = "000" & sZoneKey.Substring(0, iPos)
                                            Dim sPad2 As String = "00" & sZoneKey.Substring(iPos)
                                            sZoneKey = sPad1.Substring(sPad1.Length - 3) & sPad2.Substring(sPad2.Length - 2)
                                        End If

                                        oDRow.Item("RunTime") = Database.GetRunTimeFromDB(sDC)
                                        oDRow.Item("Location") = GlobalData.hs.GetIniSetting("WIRING", "Wirename" & sWireKey, "", "dalraTo.ini")

                                    Else

                                        ' A wired valve with no ZONES entry still gets a row, with
                                        ' placeholder values, area -1 and sort key "0".
                                        oDRow.Item("Evap") = "0"
                                        oDRow.Item("Drain") = "1"
                                        oDRow.Item("Mins") = "0"
                                        oDRow.Item("Fert") = "0"
                                        oDRow.Item("ManualMins") = "0"
                                        oDRow.Item("Area") = "-1"
                                        oDRow.Item("RunTime") = "0"
                                        oDRow.Item("Flow") = ""
                                        oDRow.Item("FlowMax") = "0"
                                        oDRow.Item("SyringMins") = "0"
                                        oDRow.Item("Location") = ""

                                        sZoneKey = "0"

                                    End If

                                    oDRow.Item("SortOrder") = sZoneKey
                                    .Rows.Add(oDRow)

                                Else
                                    Common.hsWritelog("dalraTo", "ReadSprinklerZones valve " & sRTD & " does not exist in Unit dictionary")
                                End If

                            Else
                                If RTData.rtbDebugLog Then
                                    Common.hsWritelog("dalraTo Debug", "ReadSprinklerZones " & sWireKey & ", Key " & sRTD & " is under 5 characters long")
                                End If
                            End If

                        End If

                    Next

                Next

            End With

            oUO = Nothing
            Return ot

        Catch ex As Exception
            Common.hsWritelogEx("dalraTo", "ReadSprinklerZones", ex.Message)
            oUO = Nothing
            Return Nothing

        End Try

    End Function
    ''' <summary>
    ''' Reports whether the don't-water virtual device is active and calls FormatHTML item 9 to
    ''' match. When rtbVirtualDeviceEnableOption is False, device rtsHouseCode &amp; 86 counts as
    ''' active unless it is off; when it is True, active unless it is on. If no virtual device is
    ''' configured, the result is always False.
    ''' </summary>
    Public Function FormatDontVirtualDevice() As Boolean

        Dim bON As Boolean

        Try

            If RTData.rtsDontVirtualDevice <> "" Then
                If RTData.rtbVirtualDeviceEnableOption = False Then
                    bON = Not GlobalData.hs.isOff(RTData.rtsHouseCode & 86)
                Else
                    bON = Not GlobalData.hs.isOn(RTData.rtsHouseCode & 86)
                End If

                If bON Then
                    Common.FormatHTML(9, "", True)
                    FormatDontVirtualDevice = True
                Else
                    Common.FormatHTML(9, "", False)
                    FormatDontVirtualDevice = False
                End If
            Else
                Common.FormatHTML(9, "", False)
                FormatDontVirtualDevice = False
            End If

        Catch ex As Exception
            Common.hsWritelogEx("dalraTo", "FormatDontVirtualDevice", ex.Message)
            FormatDontVirtualDevice = False

        End Try

    End Function
    Public Sub LogValveAction(ByVal sDeviceCode As String, _
                              ByVal sState As String, _
                              ByVal iPath As Short)

        Dim iState As Short

        Try

            ' "on" in any letter case logs 1; everything else, including an empty state, logs 0.
            If sState <> "" AndAlso sState.ToLower = "on" Then
                iState = 1
            Else
                iState = 0
            End If

            If RTData.rtbDebugLog Then
                Common.hsWritelog("dalraTo Debug", "LogValveAction " & sDeviceCode & "=" & sState & ", Path=" & CStr(iPath))
            End If

            ' The series name is "d" plus the encoded code, so "b07" is logged as "dB7".
            Database.Log_Discrete("d" & EncodeDevice(sDeviceCode), iState)

        Catch ex As Exception
            Common.hsWritelogEx("dalraTo", "LogValveAction", ex.Message)
        End Try

    End Sub
    Public Function ValidateUV(ByVal sUV As String) As String

        ' A zero or non-numeric reading returns "0" without reading the sun times.
        If Val(sUV) = 0 Then
            Return CStr(Val(sUV))
        Else
            ' Uses whole hours only; the current hour must be strictly after the sunrise hour and
            ' strictly before the sunset hour. With sunrise 6:40 and sunset 19:10, hours 7 to 18
            ' pass the reading through, and 6:50 gives "0".
            If Now.Hour > CDate(GlobalData.hs.Sunrise).Hour And Now.Hour < CDate(GlobalData.hs.Sunset).Hour Then
                Return CStr(Val(sUV))
            Else
                Return "0"
            End If
        End If

    End Function
    ''' <summary>
    ''' Applies a unit's status bitmask to the host devices of its valves 1 to 8. In comm-test mode,
    ''' each valve's bit is compared with the test valve to count results. Otherwise a set bit turns
    ''' the device on and a clear bit turns it off, but only when the host state differs. A change
    ''' triggers pump, fertiliser or sprinkler formatting, the host status, the last-change time and
    ''' a database save. The first valve missing from the unit dictionary is logged and stops the
    ''' loop.
    ''' </summary>
    Public Sub UpdateModuleStatus(ByVal iUnit As Short, _
                                  ByVal iStatus As Short, _
                                  ByVal iType As Short)

        Dim uo As Rain8Device
        Dim i As Short
        Dim sDC As String
        Dim ii As Short
        Dim sKey As String
        Dim sKeyStem As String

        Try

            If RTData.rtbDebugLog Then
                ' With debug logging on, iUnit must be a valid index into
                ' gLastValveCommandAcknowledged, or the method goes straight to the Catch.
                Common.hsWritelog("dalraTo Debug", "UpdateModuleStatus Unit=" & CStr(iUnit) & ", status=" & CStr(iStatus) & ", LastAcknowledgedCommand=" & CStr(GlobalData.gLastValveCommandAcknowledged(iUnit)))
            End If

            sKeyStem = RTData.rtsModuleType(iType) & ":" & CStr(iUnit) & ":"

            For ii = 1 To 8

                If GlobalData.Rain8UnitDictionary.ContainsKey(sKeyStem & CStr(ii)) Then

                    uo = GlobalData.Rain8UnitDictionary(sKeyStem & CStr(ii))

                    With uo
                        sDC = .DC
                        i = .index
                    End With
                    uo = Nothing

                Else
                    Common.hsWritelog("dalraTo", "UpdateModuleStatus: Unable to associate Module " & RTData.rtsModuleType(iType) & " " & CStr(iUnit) & ":" & CStr(ii) & " with a Device for status update")
                    ' Valves after the first missing one are not updated, even if they exist in
                    ' the dictionary.
                    Exit For
                End If

                If RTData.rtbRain8NetCommTest Or _
                   RTData.rtbEtherRainCommTest Then

                    sKey = sKeyStem & CStr(ii)
                    If GlobalData.Rain8UnitDictionary.ContainsKey(sKey) Then

                        uo = GlobalData.Rain8UnitDictionary(sKeyStem & CStr(ii))

                        With uo
                            ' gArrMask(ii - 1) selects valve ii's bit. A set bit on a valve other
                            ' than the test valve counts IncrementCommTestResult(1). A clear bit
                            ' on the test valve counts IncrementCommTestResult(0). The other two
                            ' cases count nothing.
                            If (iStatus And GlobalData.gArrMask(ii - 1)) <> 0 Then
                                If ii <> GlobalData.gTestValve Then .IncrementCommTestResult(1)
                            Else
                                If ii = GlobalData.gTestValve Then .IncrementCommTestResult(0)
                            End If
                        End With

                        uo = Nothing

                    Else
                        If RTData.rtbDebugLog Then
                            Common.hsWritelog("dalraTo Debug", "UpdateModuleStatus CommTest Valve " & sKey & " not in Unit Dictionary")
                        End If
                    End If

                Else

                    If RTData.rtbDebugLog Then

                        Common.hsWritelog("dalraTo Debug", _
                                          "UpdateModuleStatus: " & _
                                          "Device=" & sDC & _
                                          ", ValveExists=" & CStr(RTData.rtoValveDictionary.ContainsKey(sDC)) & _
                                          ", PumpExists=" & CStr(RTData.rtoPumpDictionary.ContainsKey(sDC)) & _
                                          ", HSStatus=" & CStr(GlobalData.hs.DeviceStatus(sDC)) & _
                                          ", ModuleStatus=" & Common.ToHex(iStatus))

                    End If

                    If (iStatus And GlobalData.gArrMask(ii - 1)) <> 0 Then

                        ' Only a difference from the host state is acted on, so repeated reports
                        ' with the same bits cause no formatting, status change or database write.
                        If Not GlobalData.hs.isOn(sDC) Then

                            If RTData.rtoPumpDictionary.ContainsKey(sDC) Then
                                ' A pump can serve several areas, so it is formatted once for each
                                ' listed area, using that area's pump-logic flag.
                                For Each iArea In RTData.rtoPumpDictionary(sDC)
                                    Common.FormatPump(sDC, "ON", RTData.rtbAreaPumpNormalLogic(CShort(Val(iArea))))
                                Next
                            ElseIf RTData.rtoFertDictionary.ContainsKey(sDC) Then
                                Common.FormatFert(sDC, "ON")
                            ElseIf RTData.rtoValveDictionary.ContainsKey(sDC) Then
                                Common.FormatSprinkler(sDC, "ON", False)
                            End If

                            GlobalData.hs.SetDeviceStatus(sDC, DeviceStatus.ON_)

                            ' Stamps the last-change time unless both rtbUpdateTimeInAutoOnly is
                            ' set and Override is on.
                            If Not RTData.rtbUpdateTimeInAutoOnly Or Not Override() Then
                                GlobalData.hs.SetDeviceLastChange(sDC, Now)
                            End If

                            Database.SaveDeviceToDB(sDC)

                        End If

                    Else

                        ' The off branch checks isOff instead of isOn, so a device whose host
                        ' state is neither on nor off is also turned off here.
                        If Not GlobalData.hs.isOff(sDC) Then

                            If RTData.rtoPumpDictionary.ContainsKey(sDC) Then
                                For Each iArea In RTData.rtoPumpDictionary(sDC)
                                    Common.FormatPump(sDC, "OFF", RTData.rtbAreaPumpNormalLogic(CShort(Val(iArea))))
                                Next
                            ElseIf RTData.rtoFertDictionary.ContainsKey(sDC) Then
                                Common.FormatFert(sDC, "OFF")
                            ElseIf RTData.rtoValveDictionary.ContainsKey(sDC) Then
                                Common.FormatSprinkler(sDC, "OFF", False)
                            End If

                            GlobalData.hs.SetDeviceStatus(sDC, DeviceStatus.OFF_)
                            If Not RTData.rtbUpdateTimeInAutoOnly Or Not Override() Then
                                GlobalData.hs.SetDeviceLastChange(sDC, Now)
                            End If

                            Database.SaveDeviceToDB(sDC)

                        End If

                    End If
                End If

            Next

        Catch ex As Exception
            Common.hsWritelogEx("dalraTo", "UpdateModuleStatus", ex.Message)
        End Try

    End Sub
End Module
