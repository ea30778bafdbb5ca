' Switches pump and fertilizer outputs on and off according to the on/off states of irrigation
' zones, read through hs and the RTData tables. ManagePump and ManageFert walk every area and
' decide from zone states whether the area's pump or fertilizer device should be on. They then
' issue commands through SendPumpCommand, SendFertCommand or Rain8Module.SetRain8Zone and record
' each one with AddAction. Lists local to each call stop one device from being commanded twice in
' a pass when several areas share it. ManagePumpOff is a separate safety pass that turns off pumps
' whose zones have all stayed off for a grace period, and Pump only rewrites the stored status of
' slave-valve pump devices.
Partial Friend Class RealTime

#Region "Pump Handling"

    '''<summary>
    '''Manage pumps when nothing running
    '''</summary>
    Private Sub ManagePumpOff()
        Try
            Dim rtiArea As Short

            If Not RTData.rtbPumpSafety Then
                'If pump safety is not enabled, don't run...
                Return
            End If

            ' Keys are pump device codes; each value is the collection of area numbers served by
            ' that pump.
            If RTData.rtoPumpDictionary.Count = 0 Then
                'No pump areas, don't run...
                Return
            End If

            'Loop through all the areas that are not in the rainout to see if we need to turn off the pumps
            For Each rtSKey As String In RTData.rtoPumpDictionary.Keys
                Dim rtsDeviceCode As String = rtSKey
                ' Stays True only if every zone in every area of this pump reads off; one zone
                ' that is not off clears it.
                Dim rtbNoZonesOn As Boolean = True
                ' Starting value for a running maximum, so a pump with no matching zones keeps an
                ' old date and passes the 90-second test at once.
                Dim rtPumpDate As DateTime = #1/1/2000#
                For Each rtiArea In RTData.rtoPumpDictionary(rtsDeviceCode)
                    For rtiZone As Short = 0 To RTData.rtiZoneUbound
                        If RTData.rtiZoneArea(rtiZone) = rtiArea Then
                            Dim rtsZoneDevice As String = RTData.rtsZoneDeviceCode(rtiZone)
                            ' isOff is tested rather than isOn, so a zone in any state other than
                            ' off counts as running.
                            If Not (hs.isOff(rtsZoneDevice)) Then
                                'there is a zone on, don't do anything
                                rtbNoZonesOn = False
                                Exit For
                            Else
                                'get last on-time for pump
                                If hs.DeviceLastChange(rtsZoneDevice) > rtPumpDate Then
                                    ' Keeps the latest change time among the off zones, which is
                                    ' taken as the moment the pump was last needed.
                                    rtPumpDate = hs.DeviceLastChange(rtsZoneDevice)
                                End If
                            End If
                        End If
                    Next
                    If Not (rtbNoZonesOn) Then
                        Exit For
                    End If
                Next

                ' Both delays must pass. If the last zone turned off 60 s ago, DateDiff gives 60,
                ' which is not above 90, so the pump waits; a pass 100 s after that zone stopped
                ' turns it off, provided the pump itself has not changed in the last 30 s.
                If rtbNoZonesOn And (DateDiff(DateInterval.Second, rtPumpDate, Now) > 90) And _
                              (DateDiff(DateInterval.Second, hs.DeviceLastChange(rtsDeviceCode), Now) > 30) Then
                    Dim rtbAreaPumpNormalLogic As Boolean = RTData.rtbAreaPumpNormalLogic(rtiArea)
                    ' Sent even if the pump already reads off; only the zone timing and the pump's
                    ' own last change guard this call.
                    SendPumpCommand(rtsDeviceCode, "off", rtbAreaPumpNormalLogic, Now, True)
                    FormatPump(rtsDeviceCode, "OFF", rtbAreaPumpNormalLogic)
                End If
            Next

        Catch ex As Exception
            ' Any exception ends the whole pass for every remaining pump and is only logged.
            hsWritelogEx("dalraTo", "ManagePumpOff", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Each call starts with empty command lists, so duplicate suppression lasts for one pass only.
    ''' </summary>
    Public Sub ManagePump()
        'Manage pumps - to be called by timer and after a manual stop and init was completed.
        'Manage pump
        'Begin by finding which areas can be managed at this time
        Dim rtsPumpPreActionList As New List(Of String)   'Holds the pump devices already commanded on during the pump logic
        Dim rtsPumpActionList As New List(Of String)   'Holds the pump devices already commanded off during the pump logic
        Try

            ' With no pump entries there is nothing to manage, and the area loop is skipped.
            If RTData.rtoPumpDictionary.Count = 0 Then Return

            ' Declared outside the area loop, so the debug text keeps whatever an earlier area
            ' last wrote when the current area finds no running zone.
            Dim rtsActionMessage As String = ""
            For rtiArea As Short = 0 To RTData.rtiAreaUbound
                If RTData.rtsAreaPumpDeviceCode(rtiArea) <> "" Then
                    Dim rtbAreaHasAction As Boolean = False
                    Dim rtbPumpProtect As Boolean
                    Dim PumpProtectionZone As Integer
                    ' Zones are grouped by pump device code rather than by area number, so a zone
                    ' in another area that shares the same pump counts as activity here.
                    For rtiZone As Short = 0 To RTData.rtiZoneUbound
                        Dim rtiZoneAreaNumber As Short = RTData.rtiZoneArea(rtiZone)
                        ' A negative area number marks a zone with no area; it is skipped before
                        ' being used as an index.
                        If rtiZoneAreaNumber >= 0 Then
                            If (RTData.rtsAreaPumpDeviceCode(rtiZoneAreaNumber) = RTData.rtsAreaPumpDeviceCode(rtiArea)) _
                                        And hs.isOn(RTData.rtsZoneDeviceCode(rtiZone)) Then
                                rtbAreaHasAction = True
                                rtsActionMessage = "Zone " & rtiZone & ", rtbZoneToBeWatered(iZone)=" & RTData.rtbZoneToBeWatered(rtiZone) & _
                                    ", hs.isOn(rtsZoneDeviceCode(iZone))=" & hs.isOn(RTData.rtsZoneDeviceCode(rtiZone))
                                ' Derived from a second read of the same zone that was just found
                                ' on.
                                rtbPumpProtect = Not (hs.isOn(RTData.rtsZoneDeviceCode(rtiZone)))
                                PumpProtectionZone = rtiZone
                                If rtbPumpProtect Then
                                    'check to see if another zone having the pump on is watered too.
                                    'if so, then pump protection should not be activated
                                    For rtiOtherZone As Short = 0 To RTData.rtiZoneUbound
                                        ' Scans every zone again and clears the protect flag as
                                        ' soon as any zone on the same pump device reads on.
                                        Dim iAreaNumber As Short = RTData.rtiZoneArea(rtiOtherZone)
                                        If iAreaNumber >= 0 Then
                                            If RTData.rtsAreaPumpDeviceCode(iAreaNumber) = RTData.rtsAreaPumpDeviceCode(rtiArea) Then
                                                If hs.isOn(RTData.rtsZoneDeviceCode(rtiOtherZone)) Then
                                                    rtbPumpProtect = False
                                                    Exit For
                                                End If
                                            End If
                                        End If
                                    Next
                                End If
                                ' Only the first running zone found on this pump is used for the
                                ' message and the protection zone.
                                Exit For
                            End If
                        End If
                    Next

                    ' Forces the chosen zone on through an override so the pump keeps a running
                    ' zone, and records and logs the action.
                    If rtbPumpProtect And rtbAreaHasAction Then
                        SendValveCommand(CShort(PumpProtectionZone), "on", Rain8Module.Override, 0)
                        AddAction(RTData.rtsZoneDeviceCode(PumpProtectionZone), "on", 0, 6)
                        hsWritelog("dalraTo", "ManagePump - Zone " & RTData.rtsZoneDeviceCode(PumpProtectionZone) & " is being turned on to protect pump on " & RTData.rtsAreaPumpDeviceCode(rtiArea))
                    End If
                    If RTData.rtbAreaPumpNormalLogic(rtiArea) Then
                        If rtbAreaHasAction Then
                            'Something is on in the area
                            If Not (hs.isOn(RTData.rtsAreaPumpDeviceCode(rtiArea))) Then 'this area's pump is off
                                ' Several areas can share one pump; the list keeps the on command
                                ' to one per pump per pass.
                                If Not (rtsPumpPreActionList.Contains(RTData.rtsAreaPumpDeviceCode(rtiArea))) Then
                                    rtsPumpPreActionList.Add(RTData.rtsAreaPumpDeviceCode(rtiArea))
                                    If RTData.rtbDebugLog Then hsWritelog("dalraTo Debug", "ManagePump Area " & rtiArea & " turned pump on when zone needs to be on, but pump is now off " & rtsActionMessage)
                                    SendPumpCommand(RTData.rtsAreaPumpDeviceCode(rtiArea), "on", RTData.rtbAreaPumpNormalLogic(rtiArea), Now, False)
                                    AddAction(RTData.rtsAreaPumpDeviceCode(rtiArea), "on", 0, 7)
                                End If
                            Else
                                Dim sPump As String = RTData.rtsAreaPumpDeviceCode(rtiArea)
                                If Rain8DeviceDictionary.ContainsKey(sPump) Then
                                    ' Only Rain8 devices whose version matches the first module
                                    ' type are re-asserted while already on.
                                    If Rain8DeviceDictionary(sPump).Version = RTData.rtsModuleType(0) Then
                                        If Not (rtsPumpPreActionList.Contains(RTData.rtsAreaPumpDeviceCode(rtiArea))) Then
                                            rtsPumpPreActionList.Add(RTData.rtsAreaPumpDeviceCode(rtiArea))
                                            ' The zone number is the device code without its first
                                            ' character, parsed with Val, so trailing non-digits
                                            ' are ignored and a non-numeric remainder gives 0.
                                            Rain8Module.SetRain8Zone(CShort(Val(RTData.rtsAreaPumpDeviceCode(rtiArea).Substring(1))), True, True, 0, 2)
                                        End If
                                    End If
                                End If
                            End If
                        Else
                            'nothing is on in the area. Make sure the pump is off
                            If Not (hs.isOff(RTData.rtsAreaPumpDeviceCode(rtiArea))) Then
                                ' Off commands are deduplicated in their own list, apart from the
                                ' on commands.
                                If Not (rtsPumpActionList.Contains(RTData.rtsAreaPumpDeviceCode(rtiArea))) Then
                                    rtsPumpActionList.Add(RTData.rtsAreaPumpDeviceCode(rtiArea))
                                    SendPumpCommand(RTData.rtsAreaPumpDeviceCode(rtiArea), "off", RTData.rtbAreaPumpNormalLogic(rtiArea), Now, False)
                                    AddAction(RTData.rtsAreaPumpDeviceCode(rtiArea), "off", 0, 8)
                                End If
                            End If
                        End If
                    Else
                        If rtbAreaHasAction Then
                            ' Under inverted logic a running zone means the pump device must read
                            ' off, so anything other than off is commanded off.
                            If Not (hs.isOff(RTData.rtsAreaPumpDeviceCode(rtiArea))) Then
                                If Not (rtsPumpActionList.Contains(RTData.rtsAreaPumpDeviceCode(rtiArea))) Then
                                    rtsPumpActionList.Add(RTData.rtsAreaPumpDeviceCode(rtiArea))
                                    SendPumpCommand(RTData.rtsAreaPumpDeviceCode(rtiArea), "off", RTData.rtbAreaPumpNormalLogic(rtiArea), Now, False)
                                    AddAction(RTData.rtsAreaPumpDeviceCode(rtiArea), "off", 0, 9)
                                End If
                            Else
                                Dim sPump As String = RTData.rtsAreaPumpDeviceCode(rtiArea)
                                If Rain8DeviceDictionary.ContainsKey(sPump) Then
                                    If Rain8DeviceDictionary(sPump).Version = RTData.rtsModuleType(0) Then
                                        If Not (rtsPumpActionList.Contains(RTData.rtsAreaPumpDeviceCode(rtiArea))) Then
                                            rtsPumpActionList.Add(RTData.rtsAreaPumpDeviceCode(rtiArea))
                                            ' Re-asserts the inverted (off) state on first-type
                                            ' Rain8 devices that already read off.
                                            Rain8Module.SetRain8Zone(CShort(Val(RTData.rtsAreaPumpDeviceCode(rtiArea).Substring(1))), False, True, 0, 3)
                                        End If
                                    End If
                                End If
                            End If
                        Else
                            ' No running zone under inverted logic means the pump device should be
                            ' on.
                            If Not (hs.isOn(RTData.rtsAreaPumpDeviceCode(rtiArea))) Then 'this area's pump is off
                                If Not (rtsPumpPreActionList.Contains(RTData.rtsAreaPumpDeviceCode(rtiArea))) Then
                                    rtsPumpPreActionList.Add(RTData.rtsAreaPumpDeviceCode(rtiArea))
                                    If RTData.rtbDebugLog Then hsWritelog("dalraTo Debug", "ManagePump Area " & rtiArea & " turned pump on when zone needs to be on, but pump is now off " & rtsActionMessage)
                                    SendPumpCommand(RTData.rtsAreaPumpDeviceCode(rtiArea), "on", RTData.rtbAreaPumpNormalLogic(rtiArea), Now, False)
                                    AddAction(RTData.rtsAreaPumpDeviceCode(rtiArea), "on", 0, 10)
                                End If
                            End If
                        End If
                    End If
                End If
            Next

        Catch ex As Exception
            ' An exception stops the rest of the areas for this pass; the next timer call starts
            ' over.
            hsWritelogEx("dalraTo", "ManagePump", ex.Message)
        End Try
    End Sub
#End Region

#Region "Fert Handling"
    ''' <summary>
    ''' Unlike ManagePump, zones count only when their own area number matches, and planned watering
    ''' counts as well as a zone that is on.
    ''' </summary>
    Public Sub ManageFert()
        'Manage fert - to be called by timer and after a manual stop and init was completed.
        'Begin by finding which areas can be managed at this time
        Dim rtsFertName As String = ""
        Dim rtsFertPreActionList As New List(Of String)   'Holds the fert devices already commanded on
        Dim rtsFertActionList As New List(Of String)   'Holds the fert devices already commanded off
        Try

            For rtiArea As Short = 0 To RTData.rtiAreaUbound
                If RTData.rtsAreaFertDeviceCode(rtiArea) <> "" Then
                    ' Every area with a fertilizer device is processed in this pass, so a valve
                    ' that is off is turned on when a zone needs it.
                        Dim rtbAreaHasAction As Boolean = False
                        For rtiZone As Short = 0 To RTData.rtiZoneUbound
                            If RTData.rtiZoneArea(rtiZone) = rtiArea Then
                                ' Zones with a fertilizer factor of zero or less never ask for
                                ' fertilizer, even while watering.
                                If RTData.rtnZoneFertFactor(rtiZone) > 0 Then
                                    If (hs.isOn(RTData.rtsZoneDeviceCode(rtiZone))) Or (RTData.rtbZoneToBeWatered(rtiZone)) Then
                                        rtbAreaHasAction = True
                                    End If
                                End If
                                If RTData.rtbDebugLog Then
                                    ' Diagnostic only: logs zones whose on state disagrees with
                                    ' the plan to water them, without changing any outcome.
                                    If hs.isOn(RTData.rtsZoneDeviceCode(rtiZone)) <> RTData.rtbZoneToBeWatered(rtiZone) Then
                                        hsWritelog("dalraTo Debug", "ManageFert Zone " & rtiZone & "/" & RTData.rtsZoneDeviceCode(rtiZone) & " status is different than rtbZoneToBeWatered status of " & RTData.rtbZoneToBeWatered(rtiZone))
                                    End If
                                End If
                            End If
                        Next
                        rtsFertName = RTData.rtsAreaFertDeviceCode(rtiArea)
                        ' Devices missing from the Rain8 dictionary receive no command at all.
                        If Rain8DeviceDictionary.ContainsKey(rtsFertName) Then
                            ' Rain8 devices of the first module type are set on directly on every
                            ' pass, and off while they are on; they bypass the duplicate-command lists.
                            If Rain8DeviceDictionary(rtsFertName).Version = RTData.rtsModuleType(0) Then
                                If rtbAreaHasAction Then
                                    Rain8Module.SetRain8Zone(CShort(Val(rtsFertName.Substring(1))), True, True, 0, 4)
                                ElseIf hs.isOn(rtsFertName) Then
                                    Rain8Module.SetRain8Zone(CShort(Val(rtsFertName.Substring(1))), False, True, 0, 5)
                                End If
                            Else
                                ' Other Rain8 versions follow the usual on/off path, with one
                                ' command of each kind per device per pass.
                                If rtbAreaHasAction Then
                                    'Something is on in the area
                                    If Not (hs.isOn(rtsFertName)) Then 'this area's valve is off
                                        If Not (rtsFertPreActionList.Contains(rtsFertName)) Then 'the command has NOT already been issued
                                            rtsFertPreActionList.Add(rtsFertName)
                                            ' The area index is passed along with the device name
                                            ' and uppercase command.
                                            SendFertCommand(rtsFertName, "ON", rtiArea)
                                            AddAction(rtsFertName, "on", 0, 11)
                                        End If
                                    End If
                                Else
                                    'nothing is on in the area. Make sure the valve is off
                                    If Not (hs.isOff(rtsFertName)) Then
                                        If Not (rtsFertActionList.Contains(rtsFertName)) Then
                                            rtsFertActionList.Add(rtsFertName)
                                            SendFertCommand(rtsFertName, "OFF", rtiArea)
                                            AddAction(rtsFertName, "off", 0, 12)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                End If
            Next

        Catch ex As Exception
            ' The log line carries the last fertilizer device name reached, or an empty name if
            ' the failure came before any.
            hsWritelogEx("dalraTo", "ManageFert " & rtsFertName, ex.Message)
        End Try
    End Sub


#End Region

#Region "Pump Status Management"
    '''<summary>
    '''Command used to change pump status
    '''</summary>
    Public Sub Pump(ByVal sOffOn As String, ByVal iArea As Short)
        Try
            ' Throws if iArea is outside the area table; the Catch below logs it.
            Dim sDevice As String = RTData.rtsAreaPumpDeviceCode(iArea)
            If sDevice = "" Then Return
            Dim sMessage As String
            ' A Nothing argument compares equal to an empty string in Visual Basic, so this branch
            ' also keeps ToUpper from being called on Nothing.
            If sOffOn = "" Then
                sMessage = ""
            Else
                sMessage = sOffOn.ToUpper
            End If
            ' Only slave-valve areas are affected, and no hardware command is sent: the stored
            ' status and last-change time are written directly.
            If RTData.rtbAreaSlaveValve(iArea) Then
                'This is really a slave valve of the pump and is activated at the same time
                If Not (hs.isOn(sDevice)) And sMessage = "ON" Then
                    ' Written only when the stored state differs, so repeated ON calls leave the
                    ' last-change time unchanged.
                    hs.SetDeviceStatus(sDevice, DeviceStatus.ON_)
                    ' If this device is also a key of the pump dictionary, stamping Now holds off
                    ' ManagePumpOff for it for the next 30 seconds.
                    hs.SetDeviceLastChange(sDevice, Now)
                    FormatPump(sDevice, sOffOn, RTData.rtbAreaPumpNormalLogic(iArea))
                ElseIf Not (hs.isOff(sDevice)) And sMessage = "OFF" Then
                    ' Messages other than ON or OFF, including an empty one, fall through both
                    ' branches and change nothing.
                    hs.SetDeviceStatus(sDevice, DeviceStatus.OFF_)
                    hs.SetDeviceLastChange(sDevice, Now)
                    FormatPump(sDevice, sOffOn, RTData.rtbAreaPumpNormalLogic(iArea))
                End If
            End If
        Catch ex As Exception
            ' Errors are logged and not rethrown, so callers cannot tell whether the status
            ' changed.
            hsWritelogEx("dalraTo", "Pump", ex.Message)
        End Try
    End Sub

#End Region


End Class
