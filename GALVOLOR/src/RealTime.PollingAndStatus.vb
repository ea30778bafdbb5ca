' Polls irrigation controllers for valve status, keeps their TCP ports open in the background, and
' works out per-area watering state: soil triggers, rain inhibits, status HTML and round-robin
' cycle bookkeeping. Status polling drains queues of expected devices under their SyncRoot locks
' and asks each valve at most once per pass. When nothing is queued, a single background thread,
' guarded by the oOpenBusy flag, reopens closed ports. SetActiveCycles recomputes each area's
' active flag and, when an area's cycle ends with its eligible zones watered, counts down zone
' round-robin counters and resets zones for the next cycle. Area routines log any exception and
' return False.
Imports System.IO.Ports
Imports System.Threading
Imports System.Math
Partial Friend Class RealTime

    ''' <summary>
    ''' Option 1 polls only the valves queued in Rain8StatusCollection, and any other nonzero option
    ''' polls every entry in rtoRain8NetIndexDictionary. Option 1 also uses an idle moment to start
    ''' the port-reopen thread.
    ''' </summary>
    Private Sub PollRain8NetStatus()
        'we may need to periodically poll the controller to find out if a zone is on (even though we are the one who turned it on).  
        'If we dont there is no guarantee that we will ever discover the fact that someone manually turned off the zone.  
        'Note that if there are 32 devices in our system there are 32 devices out there so this should be comfortably fast enough
        'Accounts for polling all master valves
        Dim SendCode As Byte()
        Dim SendStatusInfo As Byte()

        If rtiRain8NetPollOption = 0 Then Exit Sub 'don't even send messages
        If rtbDebugLog Then
            hsWritelog("dalraTo Debug", "PollRain8NetStatus StatusCount=" & GlobalData.Rain8StatusCollection.Count.ToString & ",IndexCount=" & rtoRain8NetIndexDictionary.Count.ToString)
        End If
        If rtiRain8NetPollOption = 1 Then
            ' Holds the valve numbers already asked during this pass, so several queued zones on
            ' one valve produce a single request.
            Dim SendStatusList As New List(Of Short)
            ' The status queue stays locked for the whole drain, so no producer can enqueue while
            ' it is being emptied.
            SyncLock GlobalData.Rain8StatusCollection.SyncRoot
                If GlobalData.Rain8StatusCollection.Count = 0 Then
                    ' The reopen thread starts only when both the status and send queues are
                    ' empty, so it never competes with pending traffic.
                    If GlobalData.Rain8SendCollection.Count = 0 Then
                        ' The Busy check and set happen under one lock, so two polls cannot both
                        ' start a reopen thread. The thread clears Busy when it finishes.
                        SyncLock oOpenBusy.SyncRoot
                            If oOpenBusy.Busy = False Then
                                oOpenBusy.Busy = True
                                InitializeOpenThread()
                            End If
                        End SyncLock
                    End If
                Else
                    While GlobalData.Rain8StatusCollection.Count > 0
                        Dim jZone As Integer = GlobalData.Rain8StatusCollection.Dequeue
                        ' Each queued value packs a valve and an argument as valve*100+arg. For
                        ' example, 1203 gives valve 12 here and argument 3 from the Mod below.
                        Dim jValve As Short = Int(jZone / 100)
                        If SendStatusList.Contains(jValve) = False Then
                            SendStatusList.Add(jValve)
                            Dim jArgNbr As Short = jZone Mod 100
                            SendStatusInfo = {64, jValve, 240}
                            ' Option 1 sends with 32, while the index loop below sends with 31, so
                            ' the two polling modes stay distinguishable to Rain8NetSend.
                            oRain8Class.Rain8NetSend(jArgNbr, SendStatusInfo, 32, "")
                        End If
                    End While
                End If
            End SyncLock
        Else   'send on an index loop
            If rtoRain8NetIndexDictionary.Count > 0 Then
                For Each jRain8 As KeyValuePair(Of String, Short) In rtoRain8NetIndexDictionary
                    ' Each dictionary key is text, and Val turns it into the valve byte. The
                    ' dictionary value supplies the send argument.
                    SendCode = {64, Val(jRain8.Key), 240}
                    oRain8Class.Rain8NetSend(jRain8.Value, SendCode, 31, "")
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' If creating or starting the thread throws, Busy is cleared here, because OpenClosedIPPorts
    ''' will never run to clear it and later polls could otherwise never retry.
    ''' </summary>
    Private Sub InitializeOpenThread()
        Try
            OpenThread = New System.Threading.Thread(AddressOf OpenClosedIPPorts)
            OpenThread.Start()
        Catch ex As Exception
            SyncLock oOpenBusy.SyncRoot
                oOpenBusy.Busy = False
            End SyncLock
        End Try
    End Sub

    Private Sub OpenClosedIPPorts()
        Try
            ' Only indexes flagged True in gTCPPortNet are TCP links. A port is opened only when
            ' it reports closed, so open ports are left alone.
            For jZone = 0 To gTCPPortNet.Length - 1
                If gTCPPortNet(jZone) = True Then
                    If rtoRain8Net(jZone).Rain8NetPortIsOpen = False Then
                        rtoRain8Net(jZone).OpenRain8NetPort()
                    End If
                End If
            Next
        Catch ex As Exception
        Finally
            ' Finally clears Busy whether or not an open threw, so the next idle poll can start
            ' another reopen attempt.
            SyncLock oOpenBusy.SyncRoot
                oOpenBusy.Busy = False
            End SyncLock
        End Try
    End Sub

    ''' <summary>
    ''' Nothing is polled when the first EtherRain port is empty. Option 2 asks every controller
    ''' from 0 to rtiEtherRainMasterUbound, and any other nonzero option asks only the queued ones.
    ''' </summary>
    Private Sub PollEtherRainStatus()
        If gEtherPort(0) = "" Then Exit Sub  'disabled
        If rtiEtherPollOption = 0 Then   'disabled
            Exit Sub
        ElseIf rtiEtherPollOption = 2 Then  'send status of all
            For jValve = 0 To rtiEtherRainMasterUbound
                rtoEtherRain(jValve).EtherRainSend("Status", "", "0")
            Next
        Else  'status of what is expected
            Dim SendStatusList As New List(Of Short)
            ' The EtherRain queue is drained under its lock, and duplicate valve indexes are
            ' skipped so each controller gets one Status request per pass.
            SyncLock GlobalData.EtherStatusCollection.SyncRoot
                While GlobalData.EtherStatusCollection.Count > 0
                    Dim jValve As Short = GlobalData.EtherStatusCollection.Dequeue
                    If SendStatusList.Contains(jValve) = False Then
                        SendStatusList.Add(jValve)
                        rtoEtherRain(jValve).EtherRainSend("Status", "", "0")
                    End If
                End While
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' Returns True as soon as any qualifying reading says the area needs water. Under the measured
    ''' strategy, a moisture sensor qualifies at or below rtnAreaMeasuredThreshold and a dryness
    ''' sensor at or above it. For example, a moisture reading of 25 with a threshold of 30 gives
    ''' True. Under any other strategy, the calculated moisture of a zone in the area is compared
    ''' with rtnAreaCalcMoistureLevel.
    ''' </summary>
    Private Function SoilTriggerThresholdReached(iArea As Short) As Boolean
        Try
            Dim jZone As Short
            Dim bReached As Boolean
20:         If rtiAreaControlStrategy(iArea) = rtiMEASURED Then    'soil measured
                ' When moisture is tracked by zone, each zone of the area has its own sensor, and
                ' one zone crossing the threshold is enough. Otherwise the single area sensor
                ' decides.
                If rtbAreaMoistureByZone(iArea) = True Then  'zone specific
                    For jZone = 0 To rtiZoneUbound
                        If rtiZoneArea(jZone) = iArea Then
10971:                      If rtbAreaDrynessSensor(iArea) = False Then   'moisture sensor
10981:                          bReached = (InternationalDecimal(rtoZoneSoilSensor(jZone).Current) <= rtnAreaMeasuredThreshold(iArea))
10991:
                            Else  'actually a drynessensor
11001:                          bReached = (InternationalDecimal(rtoZoneSoilSensor(jZone).Current) >= rtnAreaMeasuredThreshold(iArea))
11011:
                            End If
                            ' The loop stops at the first zone that crosses, so later zones are
                            ' not read.
                            If bReached = True Then Exit For
                        End If
                    Next
                Else  'all zones in the area
30:                 If rtbAreaDrynessSensor(iArea) = False Then  'moisture sensor
40:                     bReached = (InternationalDecimal(rtoAreaSoilSensor(iArea).Current) <= rtnAreaMeasuredThreshold(iArea))
50:
                    Else  'dryness sensor
60:                     bReached = (InternationalDecimal(rtoAreaSoilSensor(iArea).Current) >= rtnAreaMeasuredThreshold(iArea))
70:
                    End If
                End If
80:
            Else
90:             For jZone = 0 To rtiZoneUbound
100:                If rtiZoneArea(jZone) = iArea Then
110:                    If (rtnZoneCalculatedMoistureLevel(jZone) <= rtnAreaCalcMoistureLevel(iArea)) Then
120:                        bReached = True
130:                        Exit For
                        Else
150:
                        End If
                    End If
160:
                Next
170:
            End If
180:        Return bReached
        Catch ex As Exception
200:        hsWritelogEx("dalraTo", "SoilTriggerThresholdReached Area=" & iArea, ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Area status slots are numbered area+45, and the whole site uses slot 53. An area is flagged
    ''' when any of its zones is on. The site flag is set when a zone of any area from 0 to
    ''' rtiAreaUbound is on.
    ''' </summary>
    Public Sub UpdateAreaAndSiteStatus()
        Dim iArea As Short
        Dim jZone As Short
        ' Any exception stops the remaining areas and the site update. The log entry records the
        ' zone and area indexes reached at that point.
        Try
20:         Dim bReimFound As Boolean = False
30:         For iArea = 0 To rtiAreaUbound
40:             Dim bReim As Boolean = False
50:             For jZone = 0 To rtiZoneUbound
60:                 If rtiZoneArea(jZone) = iArea Then
70:                     If GlobalData.hs.isOn(rtsZoneDeviceCode(jZone)) Then
80:                         bReim = True
90:                         bReimFound = True
100:                        Exit For
                        End If
120:
                    End If
130:
                Next
140:

150:            Dim sTotal As String = WaterUse30Days(iArea + 45, rtiAreaWaterUseLimitOption(iArea))
160:
170:
180:
190:            FormatHTML(iArea + 45, sTotal, bReim)
200:
            Next
210:        Dim sOverhd As String = WaterUse30Days(53, rtiWaterUseLimitOption) 'not one of the normal three areas
220:        FormatHTML(53, sOverhd, bReimFound)
        Catch ex As Exception
240:        hsWritelogEx("dalraTo", "UpdateAreaAndSiteStatus " & jZone & ", Area=" & iArea, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Three independent checks run in order, and the first one that passes inhibits the area. The
    ''' first compares the forecast probability over the area's look-ahead days with
    ''' rtnAreaForecastForInchesNext. The second compares rain over the shared
    ''' rtiForecastWithinLastDays with the area's prior limit. The third compares the rain sensor's
    ''' current reading with today's limit. Each comparison is strictly greater than, so a value
    ''' equal to its limit does not inhibit.
    ''' </summary>
    Private Function AreaRainInhibit(iArea As Short) As Boolean
        Try
20:         If rtbAreaForecastWithin(iArea) Then
30:             Dim MesasureProbability As Single = ForecastedRainProbability(0, rtiAreaForecastWithinDays(iArea))
40:             If MesasureProbability > rtnAreaForecastForInchesNext(iArea) Then
50:                 Return True
                End If
80:
            End If
90:         If rtbAreaForecastWithinLast(iArea) Then
100:            If ForecastedOldRain(rtiForecastWithinLastDays) > rtnAreaForecastForInchesPrior(iArea) Then
110:                Return True
                End If
130:
            End If
140:        If rtbAreaForecastWithinToday(iArea) Then
150:            If InternationalDecimal(rtoRainSensor.Current) > rtnAreaForecastForInchesToday(iArea) Then
160:                Return True
                End If
190:
            End If
200:        Return False
        Catch ex As Exception
220:        hsWritelogEx("dalraTo", "AreaRainInhibit, Area = " & iArea, ex.Message)
            ' A failed check is logged and treated as no inhibit, so watering is not blocked by an
            ' error.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Without a fertilizer meter device code, the area's configured amount is returned. When a
    ''' meter code is set, the result is 0.
    ''' </summary>
    Public Function MeasureFert(ByVal iArea As Short) As Integer
        If rtsAreaFertMeter(iArea) = "" Then
            Return rtiAreaFert(iArea)
        End If
        Return 0 'not yet implemented
    End Function

    ''' <summary>
    ''' Returns True when, among simultaneous areas, the running zone count reaches
    ''' rtiAreaMaxZonesOn or the summed zone flow reaches rtiAreaMaxFlow. When bOverride is False,
    ''' it also performs the end-of-cycle round-robin bookkeeping.
    ''' </summary>
    Private Function SetActiveCycles(bOverride As Boolean) As Boolean
        Dim jZone As Short
        Dim jArea As Short
        ' Eight entries, for areas 0 to 7. This matches the range check applied to each zone's
        ' area below.
        Dim bWasActive(7) As Boolean
        Dim ThisDayStart As DateTime = Now
        ' ThisDay is midnight at the start of today. A last change later than it means the zone's
        ' device changed today.
        Dim ThisDay As New DateTime(ThisDayStart.Year, ThisDayStart.Month, ThisDayStart.Day)
        ' Filled only for zones of an area that has just gone inactive, and then read again by the
        ' countdown loop for that same area.
        Dim IsSortable(rtiZoneUbound) As Boolean
        Try
            Dim bNextStartDay As Boolean
20:         Dim bActive As Boolean = False
30:         Dim CountZones As Short = 0
            Dim UsedFlow As Short = 0
40:         For jArea = 0 To rtiAreaUbound
50:             bWasActive(jArea) = rtbAreaCycleActive(jArea)
60:             rtbAreaCycleActive(jArea) = False
70:
            Next
80:         Dim ZoneRRCount As String = ""
90:         Dim WateredToday As String = ""
100:        Dim Disable As String = ""
            Dim ChangeDate As String = ""
            Dim OffDays As String = ""
110:        For jZone = 0 To rtiZoneUbound
                ' The comma lists are built only for the debug line written per area below.
                If rtbDebugLog = True Then
120:                ZoneRRCount &= "," & rtiZoneRoundRobinCount(jZone)
130:                WateredToday &= "," & rtbZoneWateredToday(jZone)
140:                Disable &= "," & rtbZoneAutoDisable(jZone)
                    ChangeDate &= "," & rtdZoneDeviceLastChange(jZone)
                    OffDays &= "," & DaysBetween(rtdZoneDeviceLastChange(jZone), ThisDayStart)
                End If
150:            If Not (hs.isOff(rtsZoneDeviceCode(jZone))) Then
160:                jArea = rtiZoneArea(jZone)
170:                If jArea >= 0 And jArea <= 7 Then
                        ' An area stays active while any of its zones is not off and the area was
                        ' already active, or as soon as one of its zones is on.
                        If bWasActive(jArea) Or hs.isOn(rtsZoneDeviceCode(jZone)) Then
180:                        rtbAreaCycleActive(jArea) = True
190:                        If rtiAreaSequence(jArea) = 0 Then   'simultaneous
                                ' rtbCountOrVolume chooses the limit: False counts zones against
                                ' rtiAreaMaxZonesOn, and True sums rtiZoneFlow against
                                ' rtiAreaMaxFlow.
                                If Not rtbCountOrVolume(jArea) Then
200:                                CountZones = CountZones + 1
210:                                If (CountZones >= rtiAreaMaxZonesOn(jArea)) Then
220:                                    bActive = True
240:
                                    End If
                                Else
                                    UsedFlow = UsedFlow + rtiZoneFlow(jZone)
                                    If UsedFlow >= rtiAreaMaxFlow(jArea) Then bActive = True
230:
                                End If
250:
                            End If
260:
                        End If
                    End If
                End If
270:
            Next
280:        If Not bOverride Then
290:            For jArea = 0 To rtiAreaUbound
300:                If rtbDebugLog = True Then
310:                    hsWritelog("dalraTo Debug", "Area " & jArea & ", EndingZone=" & rtsAreaLastZone(jArea) & ",WasActive=" & bWasActive(jArea) & ",IsActive=" & rtbAreaCycleActive(jArea) & ", rtiAreaRoundRobinCount(" & jArea & ")=" & rtiAreaRoundRobinCount(jArea) & ", ZoneRRCount=" & ZoneRRCount & ", WateredToday=" & WateredToday & ", Disable=" & Disable & ",LastChange=" & ChangeDate & ", OffDays=" & OffDays & ", MinDays=" & rtsAreaMinDays(jArea) & ", bActive=" & bActive & ", Flow=" & UsedFlow)
320:
                    End If
330:                If bWasActive(jArea) And (Not rtbAreaCycleActive(jArea)) And rtiAreaRoundRobinCount(jArea) > 1 Then  'going inactive
340:                    bNextStartDay = True
350:                    For jZone = 0 To rtiZoneUbound
360:                        If rtiZoneArea(jZone) = jArea Then
                                ' A zone takes part in the round robin only if it is not
                                ' auto-disabled and either changed today or has been off for at
                                ' least the area's minimum days. For example, with a minimum of 2
                                ' days and a last change 3 days ago, the zone is sortable.
                                IsSortable(jZone) = ((Not rtbZoneAutoDisable(jZone)) And ((rtdZoneDeviceLastChange(jZone) > ThisDay) Or (DaysBetween(rtdZoneDeviceLastChange(jZone), ThisDayStart) >= CInt(Val(rtsAreaMinDays(jArea))))))
370:                            If (Not rtbZoneWateredToday(jZone)) And IsSortable(jZone) Then
380:                                bNextStartDay = False
390:                                Exit For
                                Else
410:
                                End If
                            End If
420:
                        Next
430:                    If bNextStartDay = True Then
440:                        For jZone = 0 To rtiZoneUbound
450:                            If rtiZoneArea(jZone) = jArea Then
460:                                If rtbDebugLog = True Then
470:                                    hsWritelog("dalraTo Debug", "SetActiveCycles RR Complete rtiZoneRoundRobinCount(" & jZone & ")=" & rtiZoneRoundRobinCount(jZone) & ", rtnZoneMoistureWhenCycleDone(jZone)=" & rtnZoneMoistureWhenCycleDone(jZone))
480:
                                    End If
                                    ' When bNextStartDay is True, the earlier loop ran without an
                                    ' early exit, so IsSortable has been set for every zone of
                                    ' this area. Only sortable zones count down.
                                    If IsSortable(jZone) Then   'it was in the sort list on the midnight before yesterday
490:                                    rtiZoneRoundRobinCount(jZone) = rtiZoneRoundRobinCount(jZone) - 1
                                    End If
500:                                If rtiZoneRoundRobinCount(jZone) <= 0 Then  'yesterdy was the last day - time to start the loop tomorrow
510:                                    If rtnZoneMoistureWhenCycleDone(jZone) < 0.2 Then  'was not very dry after the cycle had completed
520:                                        If rtbDebugLog Then
530:                                            hsWritelog("dalraTo Debug", "SetActiveCycles Moisture forced to 100% when cycle done " & rtnZoneMoistureWhenCycleDone(jZone))
540:
                                            End If
550:                                        rtnZoneCalculatedMoistureLevel(jZone) = rtnSaturationInches100Percent  'full
560:
                                        Else
570:                                        rtnZoneCalculatedMoistureLevel(jZone) = rtnZoneMoistureWhenCycleDone(jZone) 'measured at the end of yesterdays cycle
580:
                                        End If
590:
                                    End If
600:                                If rtiZoneRoundRobinCount(jZone) > 0 Then
610:                                    rtbZoneWateredToday(jZone) = False
620:                                    Dim sDevice As String = rtsZoneDeviceCode(jZone)
630:                                    If GlobalData.hs.DeviceStatus(sDevice) = DeviceStatus.DISABLED Then
640:                                        GlobalData.hs.SetDeviceStatus(sDevice, DeviceStatus.OFF_)  'only if required.  Other types were handled by the controler!!!
650:                                        SaveDeviceToDB(sDevice)
660:
                                        End If
670:                                    rtnZoneRunTime(jZone) = 0
680:                                    rtiAreaRoundRobinDelay(jArea) = rtiAreaMasterRoundRobinDelay(jArea)
690:                                    rtdAreaMasterRoundRobinTime(jArea) = DateAdd(DateInterval.Minute, rtiAreaMasterRoundRobinDelay(jArea), ThisDayStart)
700:                                    rtbZoneMinDaysRoundRobin(jZone) = False   'we have now started a new cycle so any zones that were previously disabled are now eligible
710:
                                    Else   'this is the original start from the setup so rtiZoneRoundRobinCount() has not yet been set
                                        ' Reached when the count is 0 or less after the countdown.
                                        ' Under the measured or calculated strategies, the zone is
                                        ' reset and its counter reloaded from the area's
                                        ' round-robin count. For example, with an area count of 3,
                                        ' a zone that drops from 1 to 0 gets its moisture reset
                                        ' and its counter set back to 3, and a zone that drops
                                        ' from 2 to 1 takes the branch above instead.
                                        If rtiAreaControlStrategy(jArea) >= rtiMEASURED Then
720:                                        If rtiAreaControlStrategy(jArea) = rtiCALCULATED Then   'SeasonalAjust not consecutive
730:                                            rtbZoneWateredToday(jZone) = False
740:
                                            End If
750:                                        Dim sDevice As String = rtsZoneDeviceCode(jZone)
760:                                        If GlobalData.hs.DeviceStatus(sDevice) = DeviceStatus.DISABLED Then
770:                                            GlobalData.hs.SetDeviceStatus(sDevice, DeviceStatus.OFF_)  'only if required.  Other types were handled by the controler!!!
780:                                            SaveDeviceToDB(sDevice)
790:
                                            End If
800:                                        rtnZoneRunTime(jZone) = 0
810:                                        rtiZoneRoundRobinCount(jZone) = rtiAreaRoundRobinCount(jArea)
820:
                                        End If
                                    End If
830:
840:
850:
                                End If
860:
                            Next
870:
                        End If
880:
                    End If
890:
                Next
900:
            End If
910:        Return bActive
        Catch ex As Exception
930:        hsWritelogEx("dalraTo", "SetActiveCycles " & jZone & "/" & jArea, ex.Message)
            ' On any exception the error is logged with the zone and area reached, and False is
            ' returned. Area active flags may then be only partly recomputed.
            Return False
        End Try
    End Function

End Class 'RealTime
