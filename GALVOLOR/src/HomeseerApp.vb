' Receives HomeSeer device-change and X10 events, turns each into a device code and a value, and
' applies it to the shared irrigation state in RTData. The target is a single zone, every zone of
' an area, or one of twelve remote alias functions numbered from 1000. HSEvent and X10Event both
' feed HSEvent2, which discards events during setup initialization and queues them while
' DoHSEventInner is busy. DoHSEvent handles one event and then drains one queued event by
' recursion. A repeated identical external command is ignored until RepeatedExternalCommandTimer2
' clears the remembered zone and value five seconds later. InitHomeseerApp separately rebuilds the
' Rain8 unit and device dictionaries from dalraTo.ini, creating each unit through AddHomeseerUnit.
#Region "Imports"
Option Explicit On

Imports System
Imports System.Diagnostics
Imports System.Data.OleDb
Imports System.Collections
Imports System.Collections.Generic
Imports Microsoft.VisualBasic
Imports System.Threading
Imports System.Math

Imports MySql
Imports MySql.Data
Imports MySql.Data.Common
Imports MySql.Data.MySqlClient
Imports MySql.Data.MySqlClient.MySqlException
#End Region

Class HomeseerApp
    Private Retry As Short
    Private sFromEmailServer As String
    Private sMailTo As String
    Private sMailBody As String
    Private sMailSubject As String

    Private iConnectionMade As Short
    Private sMXIP As String
    Private iEmailMinutes As Short
    ''' <summary>
    ''' Zone or area index and value of the last external command acted on. A new event with the
    ''' same pair is skipped until the timer resets both to -1.
    ''' </summary>
    Private iX10CommandedStatus As Integer
    Private iX10CommandedZone As Short

    ''' <summary>
    ''' Used as a one-shot: each accepted external command restarts it with a 5000 ms interval, and
    ''' its Elapsed handler stops it.
    ''' </summary>
    Private WithEvents RepeatedExternalCommandTimer2 As Timers.Timer
    ''' <summary>
    ''' True while DoHSEventInner runs. HSEvent2 checks it to decide between queuing an event and
    ''' handling it at once.
    ''' </summary>
    Private bHSEventBusy As Boolean
    ''' <summary>
    ''' Holds events that arrived while busy. DoHSEvent drains them in arrival order, one per
    ''' handled event.
    ''' </summary>
    Private HSEventCollection As Queue(Of String())

    Sub New()
        Try
            RepeatedExternalCommandTimer2 = New Timers.Timer
            RepeatedExternalCommandTimer2.Stop()
            HSEventCollection = New Queue(Of String())
            bHSEventBusy = False

            Retry = 0

            ' The event mask passed depends on the non-X10 alias option: 21 or 17, the same values
            ' that DoHSEvent and the zone lookup AND against the event type.
            If RTData.rtbNonX10Alias Then
                GlobalData.hs.RegisterEventCB(21, Me)
            Else
                GlobalData.hs.RegisterEventCB(17, Me)
            End If

        Catch ex As Exception
            hsWritelogEx("dalraTo", "HomeseerAppLoad", ex.Message)
        End Try
    End Sub

    Public Function Name() As String
        Return "HomeseerApp"
    End Function

    Private Sub RepeatedExternalCommandTimer2_Tick(ByVal sender As Object, ByVal eventArgs As System.EventArgs) Handles RepeatedExternalCommandTimer2.Elapsed
        ' Clearing both to -1 lets the next command for the same zone and value pass the duplicate
        ' test in DoHSEventInner. Stopping keeps the timer from firing again, since a Timers.Timer
        ' repeats by default.
        iX10CommandedStatus = -1
        iX10CommandedZone = -1
        RepeatedExternalCommandTimer2.Stop()
    End Sub

    Sub HSEvent(ByVal parms As Object)
        Dim oParams() As String

        ' The late-bound parms array is copied element by element into strings, so the rest of the
        ' chain works on a String array.
        ReDim oParams(parms.Length - 1)
        For i As Integer = 0 To parms.Length - 1
            oParams(i) = CStr(parms(i))
        Next
        HSEvent2(oParams)
    End Sub

    ''' <summary>
    ''' Single entry point for every event, choosing between discarding, queuing and handling it
    ''' immediately.
    ''' </summary>
    Sub HSEvent2(ByVal ParamArray parms() As String)
        Dim sEvent As String

        Try
            ' While setup initialization runs, events are only logged and discarded, never queued.
            ' The log text depends on how many parameters exist: an X10 event {"1","3","a","2"} is
            ' logged as A3=2.
            If GlobalData.bInitBusy Then
                If parms.Length - 1 > 2 Then
                    sEvent = parms(2).ToUpper & parms(1) & "=" & parms(3)
                ElseIf parms.Length - 1 > 1 Then
                    sEvent = parms(1) & " " & parms(2)
                Else
                    sEvent = parms(1)
                End If
                hsWritelogNoBlink("dalraTo", "Event " & parms(0) & " " & sEvent & " Discarded because setup change initialization not complete")
            ElseIf bHSEventBusy Then
                HSEventCollection.Enqueue(parms)
                If RTData.rtbDebugLog Then hsWritelog("dalraTo Debug", "HSEvent Collection size now " & HSEventCollection.Count)
            Else
                DoHSEvent(parms)
            End If
        Catch ex As Exception
            hsWritelogEx("dalraTo", "HSEvent", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing until rtbControlSystemSetupComplete is set; events arriving earlier are dropped
    ''' without logging.
    ''' </summary>
    Sub DoHSEvent(ByVal parms() As String)
        Dim iReason As Short
        Dim oParams() As String

        Try
            If RTData.rtbControlSystemSetupComplete Then
                ' VB evaluates this as (type And 21) Or HS3. An event passes if its type shares a
                ' bit with 21, and every event passes under HS3. An X10Event call carries type 1,
                ' and 1 And 21 = 1.
                If CShort(Val(parms(0))) And 21 Or GlobalData.HS3 Then
                    ' Only events with at least four parameters are handled; shorter ones are
                    ' neither processed nor used to drain the queue.
                    If parms.Length - 1 > 2 Then
                        If GlobalData.HS3 Then
                            ' The internal valve command flag works once: the first HS3 event for
                            ' a controlled device after the flag is set is skipped and clears the
                            ' flag.
                            If RTData.rtbInternalValveCommand And RTData.HS3DeviceControlDictionary.ContainsKey(parms(1)) Then
                                RTData.rtbInternalValveCommand = False
                            Else
                                DoHSEventInner(parms)
                            End If
                        Else
                            ' Non-HS3 events carrying 15 in the fourth parameter are not
                            ' processed, but the queue is still drained afterwards.
                            iReason = CShort(Val(parms(3)))
                            If iReason <> 15 Then
                                DoHSEventInner(parms)
                            End If
                        End If

                        ' Takes one queued event and handles it by recursion, so each handled
                        ' event pulls in the next until the queue is empty.
                        If HSEventCollection.Count > 0 Then
                            oParams = HSEventCollection.Dequeue()
                            If RTData.rtbDebugLog Then hsWritelog("dalraTo Debug", "DoHSEvent Collection size now " & HSEventCollection.Count)
                            DoHSEvent(oParams)
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            hsWritelogEx("dalraTo", "DoHSEvent", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Maps the event to a target in iTemp: -1 for none, 0 to rtiZoneUbound for a zone index, below
    ''' -1 for an area (area = iTemp + 10), and above 999 for a remote function (number = iTemp -
    ''' 1000). bHSEventBusy is set on entry and cleared on every exit path, including the early Exit
    ''' Subs and the Catch.
    ''' </summary>
    Sub DoHSEventInner(ByVal parms() As String)
        Dim sDevice As String = ""
        Dim bTempVar As Boolean
        Dim iReason As Short
        Dim iValue As Integer = 0
        Dim iTemp As Short
        Dim iStatus As Short
        Dim bCommandedNow As Boolean
        Dim bStatusResponse As Boolean
        Dim bRespond As Boolean
        Dim iMatch As Integer
        Dim colDevices As Dictionary(Of String, Device)
        Dim oHSDevice As Device
        Dim oDevice As Object
        Dim bCrestron As Boolean
        Dim sTemp As String
        Dim iTempInt() As Integer
        Dim iTemp2 As Integer
        Dim iNext As Short
        Dim oRepeatedExternalCommandTimerTemp As Timers.Timer

        Try
            bHSEventBusy = True
            iStatus = 0
            iTemp = -1

            bCommandedNow = False
            bStatusResponse = False
            bRespond = True
            iReason = CShort(Val(parms(0)))

            ' Parsed as (iReason And 21) Or (HS3 And iReason = 1024). An event passes if its type
            ' shares a bit with 21, or, under HS3, if its type is exactly 1024.
            If iReason And 21 Or GlobalData.HS3 And iReason = 1024 Then
                If parms.Length - 1 > 2 Then
                    If GlobalData.HS3 Then
                        ' Under HS3, parms(4) holds a device reference and parms(2) the new value.
                        ' Events for devices whose interface name contains dalraTo are dropped
                        ' here entirely.
                        iTemp2 = CInt(parms(4))
                        oDevice = GlobalData.hs.GetDevice(iTemp2)
                        If InStr(CStr(GlobalData.oHS.Device_Interface(oDevice)), "dalraTo", CompareMethod.Text) > 0 Then
                            bHSEventBusy = False
                            Exit Sub
                        End If
                        iValue = CInt(Val(parms(2)))
                        sDevice = CStr(GlobalData.oHS.Device_Code(oDevice).toUpper)
                    Else
                        ' Non-HS3 layout is parms(1) unit, parms(2) house code, parms(3) value. A
                        ' numeric unit builds an X10 code, so unit "5" with house "b" gives "B5".
                        ' A non-numeric unit is upper-cased and used as a device name.
                        iValue = CInt(Val(parms(3)))
                        If IsNumeric(parms(1)) Then
                            sDevice = parms(2).ToUpper & parms(1)
                        Else
                            sDevice = CStr(parms(1)).ToUpper
                        End If
                    End If
                End If

                ' An empty code means the event had too few parameters to identify a device.
                If sDevice = "" Then
                    bHSEventBusy = False
                    Exit Sub
                End If

                If RTData.rtbDebugLog Then
                    hsWritelog("dalraTo Debug", "Commanding " & sDevice & " to " & iValue & ", is an Ailias=" & RTData.rtoAliasDictionary.ContainsKey(sDevice) & _
                    ",LastChange=" & GlobalData.hs.DeviceLastChange(sDevice) & ", Status=" & CInt(GlobalData.hs.DeviceStatus(sDevice)))
                End If

                ' Out of season nothing is acted on, though the busy flag is still cleared at the
                ' end.
                If Not RTData.rtbNotInSeason Then
                    Dim bIsAnAlias As Boolean = False

                    If RTData.rtoAliasDictionary.ContainsKey(sDevice) Then
                        If RTData.rtbDebugLog Then hsWritelog("dalraTo Debug", "Alias Zone=" & CStr(RTData.rtoAliasDictionary(sDevice)))
                        ' Alias 1011 is the remote function that toggles rtbDisableAlias, so it
                        ' stays active even while aliases are disabled.
                        If Not RTData.rtbDisableAlias Or RTData.rtoAliasDictionary(sDevice) = 1011 Then bIsAnAlias = True
                    End If

                    If bIsAnAlias Then
                        ' Alias values come straight from the dictionary and may be a zone index,
                        ' an area (below -1) or a remote function (above 999). bCommandedNow lets
                        ' an alias act even when the event looks like a status reply.
                        iTemp = RTData.rtoAliasDictionary(sDevice)
                        bCommandedNow = True
                        If RTData.rtbDebugLog Then hsWritelog("dalraTo Debug", "Alias for zone/control=" & CStr(iTemp) & ", Act Immediately=" & GlobalData.bActImmediatelyOnAlias)
                    Else
                        ' A direct Rain8 device maps to the first zone with the same device code.
                        ' The match is skipped when No Direct Control is set, or when this code
                        ' and value equal gInternallyCommandedDevice and
                        ' gInternallyCommandedStatus.
                        If GlobalData.Rain8DeviceDictionary.ContainsKey(sDevice) Then
                            If Not RTData.rtbNoDirectControl Then
                                For iNext = 0 To RTData.rtiZoneUbound
                                    If sDevice = RTData.rtsZoneDeviceCode(iNext) Then
                                        If GlobalData.gInternallyCommandedDevice <> sDevice Or GlobalData.gInternallyCommandedStatus <> CShort(iValue) Then
                                            ' For the X10Event type 1, 1 And 17 = 1, so the zone
                                            ' is taken; under HS3 it always is.
                                            If CShort(Val(parms(0))) And 17 Or GlobalData.HS3 Then
                                                iTemp = iNext
                                            End If
                                        End If
                                        Exit For
                                    End If
                                Next iNext
                            End If

                            ' On X10-2 devices, values 13 and 14 are status replies. They are
                            ' rewritten to 2 (on) and 3 (off) and flagged, which limits them to
                            ' syncing the HomeSeer status instead of commanding the zone. When
                            ' status logging is on, iStatus becomes 2, which suppresses the
                            ' generic External ON/OFF log at the end.
                            If GlobalData.X102Dictionary.ContainsKey(sDevice) Then
                                If CShort(iValue) = 13 Then
                                    If GlobalData.gLogStatus Then
                                        LogAction(sDevice, "STATUS_ON")
                                        iStatus = 2
                                    End If
                                    iValue = 2
                                    bStatusResponse = True
                                ElseIf iValue = 14 Then
                                    If GlobalData.gLogStatus Then
                                        LogAction(sDevice, "STATUS_OFF")
                                        iStatus = 2
                                    End If
                                    iValue = 3
                                    bStatusResponse = True
                                End If
                            End If
                        End If

                        bCrestron = False
                        ' A sixth parameter equal to Crestron marks the event's source and skips
                        ' the status sync below.
                        If parms.Length > 5 Then bCrestron = (parms(5) = "Crestron")

                        ' Syncs HomeSeer's stored status with a zone's on/off value. A stored 17
                        ' is first overwritten with the new value, so it never counts as a change.
                        ' iMatch keeps HomeSeer's reported status for the stop-for-cycle check
                        ' further down, and stays 0 when this block is skipped.
                        If iTemp <> -1 And (iValue = 2 Or iValue = 3) And Not bCrestron Then
                            colDevices = GlobalData.hs.Devices
                            If colDevices.ContainsKey(sDevice) Then
                                iMatch = GlobalData.hs.DeviceStatus(sDevice)
                                oHSDevice = colDevices(sDevice)
                                If RTData.rtbDebugLog Then hsWritelog("dalraTo Debug", "Rain8 X10-2 status check Current=" & CStr(oHSDevice.DeviceStatus) & ", new=" & CStr(iValue))
                                If oHSDevice.DeviceStatus = 17 Then
                                    oHSDevice.DeviceStatus = CShort(iValue)
                                End If
                                If oHSDevice.DeviceStatus <> iValue Then
                                    ' iStatus 1 requests the External ON/OFF log after the main
                                    ' dispatch, and is set only for Rain8 devices not already
                                    ' logged as a status reply.
                                    If iStatus = 0 And GlobalData.Rain8DeviceDictionary.ContainsKey(sDevice) Then iStatus = 1
                                    If iValue = 2 Then
                                        FormatSprinkler(sDevice, "ON", False)
                                    Else
                                        FormatSprinkler(sDevice, "OFF", False)
                                    End If
                                    ' In auto-only mode, the last-change time moves only for
                                    ' status replies while no override is active. Otherwise every
                                    ' change updates it.
                                    If RTData.rtbUpdateTimeInAutoOnly Then
                                        If Not Override() And bStatusResponse Then GlobalData.hs.SetDeviceLastChange(sDevice, Now)
                                    Else
                                        GlobalData.hs.SetDeviceLastChange(sDevice, Now)
                                    End If
                                End If
                                oHSDevice = Nothing
                            End If

                        End If
                    End If

                    If RTData.rtbDebugLog Then
                        If GlobalData.HS3 Then
                            sTemp = CStr(parms(2))
                        Else
                            sTemp = CStr(parms(3))
                        End If

                        hsWritelog("dalraTo Debug", "Zone Manual On=" & CStr(sTemp = CStr(2)) & ", zones ubound=" & CStr(RTData.rtiZoneUbound) & ", alias zone=" & CStr(iTemp) & _
                         ", StatusRespone=" & CStr(bStatusResponse) & ", iX10CommandedZone=" & CStr(iX10CommandedZone) & ", iX10CommandedStatus=" & CStr(iX10CommandedStatus) & ", iStatus=" & CStr(iValue) & ", iZone=" & CStr(iTemp))
                    End If

                    ' Duplicate suppression skips the same target and value within five seconds of
                    ' the last accepted command. For example, zone 3 ON at 0 s runs, again at 2 s
                    ' is skipped, and again at 6 s runs because the timer has reset both fields to
                    ' -1.
                    If iX10CommandedZone <> iTemp Or iX10CommandedStatus <> iValue Then
                        If iTemp < -1 Then
                            ' Areas arrive as negative aliases offset by 10 and are logged under
                            ' the house code with unit 45 plus the area, so alias -8 gives area 2
                            ' and unit 47. Any value other than 2 is forced to 3 (off).
                            iTemp2 = CShort(iTemp + 10)
                            If iValue = 2 Then
                                LogAction(RTData.rtsHouseCode & CStr(CShort(45 + iTemp2)), "External ON")
                            Else
                                iValue = 3
                                LogAction(RTData.rtsHouseCode & CStr(CShort(45 + iTemp2)), "External OFF")
                            End If
                            iStatus = 2
                            ' Stopping before starting restarts the five-second window from this
                            ' command rather than from an earlier one.
                            oRepeatedExternalCommandTimerTemp = RepeatedExternalCommandTimer2
                            oRepeatedExternalCommandTimerTemp.Stop()
                            oRepeatedExternalCommandTimerTemp.Interval = 5000
                            oRepeatedExternalCommandTimerTemp.Start()
                            oRepeatedExternalCommandTimerTemp = Nothing
                            iX10CommandedStatus = iValue
                            iX10CommandedZone = iTemp
                            RTData.rtiX10CommandedZone = iTemp
                            ' Every zone in the matching area gets the command. Manual enable
                            ' follows ON, and an OFF for a device HomeSeer already reports off is
                            ' turned off now. A rtiZoneSyringDone of 1 becomes 3, manual durations
                            ' reset to defaults, and CheckManualControl re-evaluates the zone.
                            For iNext = 0 To RTData.rtiZoneUbound
                                If RTData.rtiZoneArea(iNext) = iTemp2 Then
                                    If iValue = 3 And GlobalData.hs.isOff(RTData.rtsZoneDeviceCode(iNext)) Then RTData.oRealTimeClass.TurnOffNow(RTData.rtsZoneDeviceCode(iNext))
                                    RTData.rtbZoneManualEnable(iNext) = (iValue = 2)
                                    If iValue = 2 Then RTData.rtbZoneManualFailed(iNext) = False
                                    If RTData.rtiZoneSyringDone(iNext) = 1 Then RTData.rtiZoneSyringDone(iNext) = 3
                                    RTData.rtiZoneManualDuration(iNext) = RTData.rtiZoneManualDurationDefault(iNext)
                                    RTData.rtiZoneManualDurationSeconds(iNext) = CShort(RTData.rtiZoneManualDurationDefaultSeconds(iNext))
                                    RTData.oRealTimeClass.CheckManualControl(iNext)
                                End If
                            Next
                        ElseIf iTemp >= 0 And iTemp <= RTData.rtiZoneUbound Then
                            ' A zone is commanded only by an alias or a non-status event; X10-2
                            ' status replies stop at the HomeSeer status sync above.
                            If bCommandedNow Or Not bStatusResponse Then
                                If GlobalData.HS3 Then
                                    ' HS3 values are mapped through the device's control pair: a
                                    ' match on element 0 becomes 3 (off), a match on element 1
                                    ' becomes 2 (on), and anything else becomes 17. For example,
                                    ' with a pair {0, 255}, a value of 255 becomes 2.
                                    If RTData.HS3DeviceControlDictionary.ContainsKey(RTData.rtsZoneDeviceCode(iTemp)) Then
                                        iTempInt = RTData.HS3DeviceControlDictionary(RTData.rtsZoneDeviceCode(iTemp))
                                        If iValue = iTempInt(0) Then
                                            iValue = 3
                                        ElseIf iValue = iTempInt(1) Then
                                            iValue = 2
                                        Else
                                            iValue = 17
                                        End If
                                    End If
                                End If
                                If iValue = 2 Then
                                    LogAction(RTData.rtsZoneDeviceCode(iTemp), "External ON")
                                ElseIf iValue = 3 Then
                                    LogAction(RTData.rtsZoneDeviceCode(iTemp), "External OFF")
                                End If
                                iStatus = 2
                                oRepeatedExternalCommandTimerTemp = RepeatedExternalCommandTimer2
                                oRepeatedExternalCommandTimerTemp.Stop()
                                oRepeatedExternalCommandTimerTemp.Interval = 5000
                                oRepeatedExternalCommandTimerTemp.Start()
                                oRepeatedExternalCommandTimerTemp = Nothing
                                iX10CommandedStatus = iValue
                                iX10CommandedZone = iTemp
                                RTData.rtiX10CommandedZone = iTemp
                                ' An external OFF for a valve that HomeSeer showed as on (iMatch
                                ' 2) stops that zone for the current cycle, unless an override is
                                ' active.
                                If Not Override() Then
                                    If iMatch = 2 And iValue = 3 Then
                                        hsWritelogNoBlink("dalraTo", "Valve " & RTData.rtsZoneDeviceCode(iTemp) & " stopped for cycle because external OFF control of this device code")
                                        StopAutoModeZone(iTemp)
                                    End If
                                End If
                                RTData.rtbZoneManualEnable(iTemp) = (iValue = 2)
                                If iValue = 2 Then RTData.rtbZoneManualFailed(iTemp) = False
                                If RTData.rtiZoneSyringDone(iTemp) = 1 Then RTData.rtiZoneSyringDone(iTemp) = 3
                                ' On OFF, a valve HomeSeer no longer reports as on has its run
                                ' time zeroed and is turned off at once. A valve still on is
                                ' stopped through the auto-mode path instead.
                                If iValue = 3 Then
                                    If Not GlobalData.hs.isOn(RTData.rtsZoneDeviceCode(iTemp)) Then
                                        RTData.rtnZoneRunTime(iTemp) = 0
                                        RTData.oRealTimeClass.TurnOffNow(RTData.rtsZoneDeviceCode(iTemp))
                                    Else
                                        StopAutoModeZone(iTemp)
                                    End If
                                End If
                                ' The manual duration resets to the defaults on both ON and OFF,
                                ' so the next manual run starts from the configured length.
                                RTData.rtiZoneManualDuration(iTemp) = RTData.rtiZoneManualDurationDefault(iTemp)
                                RTData.rtiZoneManualDurationSeconds(iTemp) = CShort(RTData.rtiZoneManualDurationDefaultSeconds(iTemp))
                                RTData.oRealTimeClass.CheckManualControl(iTemp)
                            End If
                        ElseIf iTemp > 999 Then
                            ' Remote alias functions 1000 to 1011 map to cases 0 to 11; higher
                            ' numbers do nothing.
                            Select Case iTemp - 1000 'Remote Alias Function
                                Case 0
                                    If RTData.rtbDebugLog Then hsWritelog("dalraTo Debug", "Skip Cycle from Remote Alias")
                                    SkipCycle()
                                Case 1
                                    If RTData.rtbDebugLog Then hsWritelog("dalraTo Debug", "ReEnable Today from Remote Alias")
                                    RTData.oRealTimeClass.AdvanceToNextTimeSlot(False)
                                    RTData.oRealTimeClass.WaitForEvaluateWaterNow()
                                Case 2
                                    If RTData.rtbDebugLog Then hsWritelog("dalraTo Debug", "Stop Tomorrow from Remote Alias")
                                    RTData.oRealTimeClass.StopTomorrow()
                                Case 3
                                    If RTData.rtbDebugLog Then hsWritelog("dalraTo Debug", "Allow Today from Remote Alias")
                                    RTData.oRealTimeClass.StartTomorrow()
                                Case 4
                                    If RTData.rtbDebugLog Then hsWritelog("dalraTo Debug", "Inhibit Today from Remote Alias")
                                    StopToday()
                                Case 5
                                    If RTData.rtbDebugLog Then hsWritelog("dalraTo Debug", "unInhibit Today from Remote Alias")
                                    StartToday()
                                Case 6
                                    If RTData.rtbDebugLog Then hsWritelog("dalraTo Debug", "Manual Start from Remote Alias")
                                    StartAllManual()
                                Case 7
                                    StopAllNow(False)
                                Case 8
                                    RTData.oRealTimeClass.StartNow(True)
                                    If RTData.rtbDebugLog Then hsWritelog("dalraTo Debug", "Start Now from Remote Alias")
                                Case 9
                                    If RTData.rtbDebugLog Then hsWritelog("dalraTo Debug", "Resume from Remote Alias")
                                    ResumeNow()
                                Case 10
                                    If RTData.rtbDebugLog Then hsWritelog("dalraTo Debug", "Stop Now from Remote Alias")
                                    ' Stop Now sets rtbASPStop and calls FormatHTML(26) with True,
                                    ' while StartAllManual clears the flag and passes False.
                                    FormatHTML(26, "", True)
                                    RTData.rtbASPStop = True
                                    RTData.oRealTimeClass.StopNow()
                                Case 11
                                    If RTData.rtbDebugLog Then hsWritelog("dalraTo Debug", "Disable Remote Alias from Remote Alias")
                                    Dim sTemp2 As String
                                    ' Starts from the current setting, so any value other than 2
                                    ' or 3 simply re-saves the existing state. A value of 2
                                    ' disables aliases and 3 enables them, and the result is
                                    ' persisted in dalraTo.ini.
                                    If RTData.rtbDisableAlias Then
                                        sTemp2 = "1"
                                    Else
                                        sTemp2 = "0"
                                    End If
                                    If iValue = 2 Then
                                        sTemp2 = "1"
                                        RTData.rtbDisableAlias = True
                                    ElseIf iValue = 3 Then
                                        sTemp2 = "0"
                                        RTData.rtbDisableAlias = False
                                    End If
                                    GlobalData.hs.SaveIniSetting("REMOTE", "DisableAlias", sTemp2, "dalraTo.ini")
                                Case Else
                            End Select
                        End If
                        ' Water evaluation is scheduled for the override and rtsDontVirtualDevice
                        ' codes, and for any alias or zone target that was not a status reply.
                        If sDevice = RTData.rtsOverrideDeviceCode Or sDevice = RTData.rtsDontVirtualDevice Or (iTemp <> -1 And Not bStatusResponse) Then
                            RTData.oRealTimeClass.WaitForEvaluateWaterNow()
                            If RTData.rtbDebugLog Then hsWritelog("dalraTo Debug", "Scheduling Manual Control from HSEvent")
                        End If
                    End If

                    ' Runs after the dispatch. The area and zone branches set iStatus to 2, so
                    ' their commands are not logged a second time here.
                    If iStatus = 1 Then
                        If iValue = 2 Then
                            LogAction(sDevice, "External ON")
                        ElseIf iValue = 3 Then
                            LogAction(sDevice, "External OFF")
                        End If
                    End If

                    ' The seasonal device code controls season handling: ON runs
                    ' EmergencyShutdown, any other value starts readiness polling, and
                    ' FormatHTML(20) gets the matching flag.
                    If sDevice = RTData.rtsSeasonalDeviceCode Then
                        bTempVar = False
                        If iValue = 2 Then
                            bTempVar = True
                            EmergencyShutdown()
                        Else
                            RTData.oRealTimeClass.StartEvaluateReadyPolling()
                        End If
                        FormatHTML(20, "", bTempVar)
                    End If
                End If
            End If
            bHSEventBusy = False

        Catch ex As Exception
            hsWritelogEx("dalraTo", "DoHSEventInner", ex.Message)
            bHSEventBusy = False
        End Try
    End Sub

    ''' <summary>
    ''' Marks every zone as watered and auto-watered today and resets rtiZoneSyringDone to 0.
    ''' </summary>
    Private Sub SkipCycle()
        Dim i As Short

        For i = 0 To RTData.rtiZoneUbound
            RTData.rtbZoneWateredToday(i) = True
            RTData.rtbZoneAutoWateredToday(i) = True
            RTData.rtiZoneSyringDone(i) = 0
        Next
    End Sub

    ''' <summary>
    ''' Enables manual watering only for zones whose default duration plus default seconds is above
    ''' 0. A zone with 0 and 30 qualifies, while 0 and 0 is disabled. It then schedules evaluation,
    ''' clears both stop flags and starts with StartNow(False).
    ''' </summary>
    Private Sub StartAllManual()
        Dim i As Short

        Try
            For i = 0 To RTData.rtiZoneUbound
                If RTData.rtiZoneManualDurationDefault(i) + RTData.rtiZoneManualDurationDefaultSeconds(i) > 0 Then
                    RTData.rtbZoneManualEnable(i) = True
                    RTData.rtbZoneManualFailed(i) = False
                    RTData.rtiZoneManualDuration(i) = RTData.rtiZoneManualDurationDefault(i)
                    RTData.rtiZoneManualDurationSeconds(i) = CShort(RTData.rtiZoneManualDurationDefaultSeconds(i))
                Else
                    RTData.rtbZoneManualEnable(i) = False
                End If
            Next
            RTData.oRealTimeClass.WaitForEvaluateWaterNow()

            FormatHTML(26, "", False)
            RTData.rtbASPStop = False
            RTData.rtbASPManualStop = False
            RTData.oRealTimeClass.StartNow(False)
        Catch ex As Exception
            hsWritelogEx("dalraTo", "StartAllManual", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Each call returns a new W800hs instance.
    ''' </summary>
    Function GetHSIface() As Object
        Return New W800hs

    End Function
    Sub WriteSplash(ByVal sText As String)
        hsWritelog("W800", sText)
    End Sub

    ''' <summary>
    ''' Wraps an X10 callback as a type-1 event {"1", unit, house code, command, extra, data2}, the
    ''' layout DoHSEventInner reads for non-HS3. For example, unit 3, house A, command 2 becomes
    ''' device A3 with value 2.
    ''' </summary>
    Public Sub X10Event(ByVal Devices As String, ByVal housecode As String, ByVal Command_Renamed As Short, ByVal extra As String, ByVal data2 As String)
        If RTData.rtbDebugLog Then hsWritelog("dalraTo Debug", "X10Event " & housecode & Devices & "=" & CStr(Command_Renamed))

        HSEvent(New Object() {CStr(1), Devices, housecode, CStr(Command_Renamed), extra, data2})

    End Sub

    Sub ValueChangeEvent(ByVal device As String, ByVal Value As Integer)
    End Sub

    Public Function GetNextFreeIOCode() As Short
        Return 94
    End Function

    ''' <summary>
    ''' Rebuilds Rain8 state only when the parent is not stand-alone. Entries of module type
    ''' rtsModuleType(4) are removed and the HomeSeer device list is re-added. Wiring and zone
    ''' settings then mark units in use and assign their areas.
    ''' </summary>
    Public Sub InitHomeseerApp()

        Dim bTempVar As Boolean
        Dim sHouseCodes As String
        Dim iLow As Short
        Dim iNext As Short
        Dim iCount3 As Short
        Dim iCount4 As Short
        Dim iTemp1 As Short
        Dim iTemp2 As Short
        Dim iDevice As Integer
        Dim sTemp As String
        Dim aDevices() As String
        Dim sIniKey As String
        Dim sOut As String
        Dim oRain8UnitEnumerator As System.Collections.Generic.Dictionary(Of String, Rain8Device).Enumerator
        Dim oRain8UnitKVP As System.Collections.Generic.KeyValuePair(Of String, Rain8Device)
        Dim oRain8DeviceEnumerator As System.Collections.Generic.Dictionary(Of String, Rain8Device).Enumerator
        Dim oRain8DeviceKVP As System.Collections.Generic.KeyValuePair(Of String, Rain8Device)

        Try

            If Not RTData.rtbParentIsStandAlone Or 0 Then
                bTempVar = False
                ' A Dictionary enumerator is invalid after Remove, so each removal ends the scan
                ' and a new pass begins. The loop finishes after a full pass removes nothing.
                Do Until bTempVar
                    bTempVar = True
                    If GlobalData.Rain8DeviceDictionary.Count > 0 Then
                        Try
                            oRain8DeviceEnumerator = GlobalData.Rain8DeviceDictionary.GetEnumerator
                            While oRain8DeviceEnumerator.MoveNext
                                oRain8DeviceKVP = oRain8DeviceEnumerator.Current
                                If oRain8DeviceKVP.Value.Version = RTData.rtsModuleType(4) Then
                                    GlobalData.Rain8DeviceDictionary.Remove(oRain8DeviceKVP.Key)
                                    bTempVar = False
                                    Exit While
                                End If
                            End While
                        Finally
                            oRain8DeviceEnumerator.Dispose()
                        End Try
                    End If
                Loop
                bTempVar = False
                Do Until bTempVar
                    bTempVar = True
                    If GlobalData.Rain8UnitDictionary.Count > 0 Then
                        Try
                            oRain8UnitEnumerator = GlobalData.Rain8UnitDictionary.GetEnumerator
                            While oRain8UnitEnumerator.MoveNext
                                oRain8UnitKVP = oRain8UnitEnumerator.Current()
                                If oRain8UnitKVP.Value.Version = RTData.rtsModuleType(4) Then
                                    GlobalData.Rain8UnitDictionary.Remove(oRain8UnitKVP.Key)
                                    bTempVar = False
                                    Exit While
                                End If
                            End While
                        Finally
                            oRain8UnitEnumerator.Dispose()
                        End Try
                    End If
                Loop
                ' Wrapping the list in delimiters lets every code, including the first and last,
                ' be matched as delimiter-code-delimiter.
                sHouseCodes = GlobalData.gHSDelimiter & GlobalData.hs.GetIniSetting("RAIN8SETUP", "HomeseerDevices", "", "dalraTo.ini") & GlobalData.gHSDelimiter

                If RTData.rtiX10InterfaceOption = RTData.rtiX10_INTERFACE_HOMESEER Or RTData.rtiRFInterfaceOption = 2 Then
                    ' Codes already claimed by a Rain8 mapping are dropped from the list.
                    ' gRain8HcUc is indexed by house letter A to P and by block 0 or 1, covering
                    ' units 1 to 8 and 9 to 16, so house C block 1 removes C9 through C16. Value 1
                    ' applies with RF option 2, and values 2 and 3 apply with the HomeSeer X10
                    ' interface.
                    For iCount3 = Asc("A") To Asc("P")
                        For iCount4 = 0 To 1
                            iLow = GlobalData.gRain8HcUc(iCount3 - Asc("A"), iCount4)
                            If iLow = 1 Or iLow = 2 Or iLow = 3 Then
                                If (iLow = 1 And RTData.rtiRFInterfaceOption = 2) Or ((iLow = 2 Or iLow = 3) And RTData.rtiX10InterfaceOption = RTData.rtiX10_INTERFACE_HOMESEER) Then
                                    For iNext = 1 To 8
                                        sTemp = Chr(iCount3) & CStr(iCount4 * 8 + iNext)
                                        If InStr(1, sHouseCodes, GlobalData.gHSDelimiter & sTemp & GlobalData.gHSDelimiter, CompareMethod.Text) <> 0 Then
                                            sHouseCodes = Replace(sHouseCodes, sTemp & GlobalData.gHSDelimiter, "", 1, -1, CompareMethod.Text)
                                        End If
                                    Next iNext
                                End If
                            End If
                        Next iCount4
                    Next iCount3
                End If

                ' Strips the wrapping delimiters again. A stored list A1,A2 (with comma as
                ' delimiter) became ,A1,A2, and ends as A1,A2. An empty setting became two
                ' delimiters, which the first two steps reduce to empty.
                If sHouseCodes <> "" AndAlso sHouseCodes.StartsWith(GlobalData.gHSDelimiter & GlobalData.gHSDelimiter, StringComparison.Ordinal) Then sHouseCodes = sHouseCodes.Substring(1)
                If sHouseCodes <> "" Then sHouseCodes = sHouseCodes.Substring(0, sHouseCodes.Length - 1)
                If sHouseCodes <> "" Then sHouseCodes = sHouseCodes.Substring(1)

                If sHouseCodes <> "" Then
                    aDevices = Split(sHouseCodes, GlobalData.gHSDelimiter)
                    For iDevice = 0 To aDevices.Length - 1
                        If aDevices(iDevice) <> "" Then
                            ' Each entry is trimmed, has \[ turned into [, and is upper-cased
                            ' before being added as a Rain8 unit.
                            AddHomeseerUnit(CStr(Trim(Replace(aDevices(iDevice), "\[", "["))).ToUpper)
                        End If
                    Next iDevice
                End If

                ' Wiring keys ValveN_M for N from 0 to 31 name unit keys in the version:unit:valve
                ' form built by AddHomeseerUnit, and each matching unit is marked in use. The
                ' inner bound comes from GetIniNumber with 8 as the default and is inclusive, so M
                ' runs from 0 to the bound.
                For iTemp1 = 0 To 31
                    sIniKey = "Valve" & CStr(iTemp1) & "_"
                    For iTemp2 = 0 To GetIniNumber("MaxWires" & CStr(iTemp1), 8, "WIRING")
                        sOut = GlobalData.hs.GetIniSetting("WIRING", sIniKey & CStr(iTemp2), "", "dalraTo.ini")
                        If GlobalData.Rain8UnitDictionary.ContainsKey(sOut) Then

                            GlobalData.Rain8UnitDictionary(sOut).InUse = True
                        End If
                    Next iTemp2
                Next iTemp1

                ' Zone keys for areas 0 to 7 assign each matching unit to that area through
                ' InArea, with 12 as the default bound.
                For iTemp1 = 0 To 7

                    sIniKey = "Valve" & CStr(iTemp1) & "_"

                    For iTemp2 = 0 To GetIniNumber("MaxZones" & CStr(iTemp1), 12, "ZONES")
                        sOut = GlobalData.hs.GetIniSetting("ZONES", sIniKey & CStr(iTemp2), "", "dalraTo.ini")

                        If GlobalData.Rain8UnitDictionary.ContainsKey(sOut) Then

                            GlobalData.Rain8UnitDictionary(sOut).InArea = iTemp1
                        End If
                    Next iTemp2

                Next iTemp1

            End If


        Catch ex As Exception
            hsWritelogEx("dalraTo", "InitHomeseerApp", ex.Message)
        End Try


    End Sub

    ''' <summary>
    ''' Returns the device code saved under sIniKey, or house code plus iDCOffset when none is
    ''' saved, and makes sure a HomeSeer status device exists for it. When the configured code
    ''' differs from the default one, any device at the default code is deleted so that only the
    ''' configured one remains. The chosen code is written back to the INI, and any exception
    ''' returns an empty string.
    ''' </summary>
    Private Function ManageSpecialHSDevice(ByVal iDCOffset As Short, ByVal sIniKey As String, ByVal sName As String) As String
        Dim iRef As Integer
        Dim oStatusDevice As Object
        Dim sTemp As String

        Try
            ' Double quotes are removed from the stored value before use.
            sTemp = Replace(GlobalData.hs.GetIniSetting("Homeseer Devices", sIniKey, "", "dalraTo.ini"), Chr(34), "")
            If sTemp = "" Then
                sTemp = RTData.rtsHouseCode & CStr(iDCOffset)
                oStatusDevice = NewStatusDevice(sTemp, sName)
                If Not oStatusDevice Is Nothing Then
                    With oStatusDevice
                        .Dev_type_string = "Sprinkler Control"
                        .Misc = 0
                    End With
                End If
            End If

            iRef = GlobalData.hs.DeviceExists(sTemp)

            If iRef > -1 Then
                If sTemp <> RTData.rtsHouseCode & CStr(iDCOffset) Then
                    iRef = GlobalData.hs.DeviceExists(RTData.rtsHouseCode & CStr(iDCOffset))
                    If iRef > -1 Then
                        GlobalData.hs.DeleteDevice(GlobalData.hs.GetDevice(iRef).ref)
                    End If
                End If
            Else
                oStatusDevice = NewStatusDevice(sTemp, sName)
                If Not oStatusDevice Is Nothing Then
                    With oStatusDevice
                        .Dev_type_string = "Sprinkler Control"
                        .Misc = 0
                    End With
                End If
            End If

            GlobalData.hs.SaveIniSetting("Homeseer Devices", sIniKey, sTemp, "dalraTo.ini")
            Return sTemp

        Catch ex As Exception
            hsWritelogEx("dalraTo", "ManageSpecialHSDevice", ex.Message)
            oStatusDevice = Nothing
            Return ""

        End Try


    End Function
    ''' <summary>
    ''' Registers a HomeSeer device code such as B12 as a Rain8 unit: the first character becomes
    ''' the unit letter B, the rest becomes the valve 12, and the key is &lt;module type&gt;:B:12.
    ''' If HomeSeer has no device at that code, UseNextVirtualDevice supplies one, and its code
    ''' replaces sDC for everything that follows.
    ''' </summary>
    Public Sub AddHomeseerUnit(ByVal sDC As String)
        Dim sDCSub As String
        Dim sUnit As String
        Dim sValue As String
        Dim oTempDevice As Rain8Device

        Try

            oTempDevice = Nothing
            If RTData.rtbDebugLog Then hsWritelog("dalraTo Debug", "AddHomeseerUnit at " & sDC)

            If sDC <> "" Then
                sDCSub = sDC.Substring(0, 1).ToUpper
                sUnit = sDC.Substring(1)
            Else
                sDCSub = ""
                sUnit = ""
            End If

            sValue = RTData.rtsModuleType(4) & ":" & sDCSub & ":" & sUnit

            If GlobalData.hs.DeviceExists(sDC) = -1 Then
                sDC = UseNextVirtualDevice(sDCSub, "Rain8", "Rain8_Unit_" & sDCSub & "_Valve " & sUnit, CShort(Val(sUnit)), 99, "")
            End If

            ' An existing unit with the same key is reused, so a repeat call keeps its settings
            ' and only ensures the device mapping and INI entry.
            If Not GlobalData.Rain8UnitDictionary.ContainsKey(sValue) Then
                oTempDevice = New Rain8Device
                With oTempDevice
                    .DC = sDC
                    .TimeOut = 60
                    .DisplayDC = NextZoneInSequence(sDC)
                    .Version = RTData.rtsModuleType(4)
                    .Unit = sDCSub
                    .Valve = sUnit
                    .Pump = False
                End With
                GlobalData.Rain8UnitDictionary.Add(sValue, oTempDevice)
            Else
                oTempDevice = GlobalData.Rain8UnitDictionary(sValue)
            End If

            ' The device dictionary is keyed by the final device code, so both dictionaries point
            ' at the same Rain8Device.
            If Not GlobalData.Rain8DeviceDictionary.ContainsKey(sDC) Then
                GlobalData.Rain8DeviceDictionary.Add(sDC, oTempDevice)
            End If

            GlobalData.hs.AddHSDevice(sDC)

            ' Saved as code,timeout,pump, for example B12,60,False for a new unit, after which the
            ' INI cache is flushed.
            GlobalData.hs.SaveIniSetting("Rain8Units", sValue, sDC & "," & CStr(oTempDevice.TimeOut) & "," & CStr(oTempDevice.Pump), "dalraTo.ini")
            GlobalData.hs.FlushIniCache()
            oTempDevice = Nothing

        Catch ex As Exception
            hsWritelogEx("dalraTo", "AddHomeseerUnit", ex.Message)
            oTempDevice = Nothing

        End Try


    End Sub
End Class
