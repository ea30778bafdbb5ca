' Schedules one zone's watering run into TimesCollection, a set of Times lists indexed by sequence
' and day. Each entry holds a start and end minute of the day, how many zones share it
' (OverbookCount) and their summed Flow. AssignNextAvailableTime works out the run's duration and
' end minute from the area and zone settings and minuteCount. It then walks the day's list,
' sharing, extending or splitting existing slots until every part of the run is covered.
' WithinScheduledFlowLimits moves starts past slots the zone's flow would overfill when
' rtbCountOrVolume is set, CheckPumpRecharge appends a recharge pause to long full slots, and
' NotifyDelay reports a notice delay for unchained starts.
Option Strict Off
Option Explicit On

Partial Module SprinklerASP

    ''' <summary>
    ''' Places zone iZone of area jArea on day jDay (0 is today) starting at minuteCount. It returns
    ''' how many minutes the run spills past midnight, 0 if it fits and also 0 on error. It adds the
    ''' run's minutes to iMinutesUsed, sets dZoneAutoTime for the zone, rewrites TimesCollection for
    ''' the chosen sequence and day, and in single-zone areas may move todayStartTime. Slot times
    ''' are minutes from midnight, so 06:30 is 390.
    ''' </summary>
    Private Function AssignNextAvailableTime(ByVal jArea As Short, ByVal iZone As Short, ByVal jDay As Short, ByVal bManualCycle As Boolean) As Short
        Dim iShift As Short

        Dim iTimeSpan As Short
        Dim iArea As Short
        Dim iNewDuration As Short
        Dim iMonth As Short
        Dim dToday As Date
        ' Despite its prefix this holds a Date: today's midnight plus minuteCount minutes, the
        ' run's start moment.
        Dim iAlternateDate As Date
        Dim dNextStartTime As Date
        Dim sDeviceCode As String

        Dim bAddTimeSlot As Boolean
        Dim bFindTimeSlot As Boolean
        Dim bValidateScheduleDay As Boolean
        Dim bSearchAgain As Boolean
        Dim iNewSequence As Short
        Dim iFinalShift As Short
        Dim iNewStartTime As Short
        Dim iNewEndTime As Short

        ' Stays -1 while no split is pending. When a stretch is found to cover a whole existing
        ' slot, it holds the start minute of the part still to be placed before that slot, which
        ' keeps the outer loop going.
        Dim iContinueTime As Short
        Dim oLastTimeSlot As Times


        Try
20:
            iArea = jArea
30:
            ' Only areas 0 to 7 look up their month index; any other value falls back to month 0.
            If iArea >= 0 And iArea <= 7 Then
40:
                iMonth = LastValidTimeSlot(iArea)
50:
            Else
60:
                iMonth = 0
70:
            End If


80:
            sDeviceCode = rtsZoneDeviceCode(iZone)

90:
            If bManualCycle Then
100:
                iNewDuration = rtiZoneManualDuration(iZone)
110:
            Else
120:
                ' Automatic runs scale the month's zone duration and add the master inter-zone
                ' delay and the zone's round-robin delay, e.g. 20 × 1 + 2 + 1 = 23 minutes; with
                ' Option Strict Off the result is converted to Short.
                iNewDuration = (rtiZoneDurationMonth(iMonth, iZone) * rtnAreaNextStartDuration(iArea)) + _
                    rtiAreaMasterInterZoneDelay(iArea) + rtiZoneRoundRobinDelay(iZone)
130:
            End If

140:
            If jDay > 0 Then
150:
                bValidateScheduleDay = False
160:
                ' Areas whose rtiAreaSequence is 0 all share slot list 0, so they are packed
                ' against each other; any other setting gives the area its own list at index
                ' iArea.
                If rtiAreaSequence(iArea) = 0 Then
170:
                    iNewSequence = 0
180:
                Else
190:
                    iNewSequence = iArea
200:
                End If
210:
            Else
220:
                If rtiAreaSequence(iArea) = 0 Then
230:
                    iNewSequence = 0
240:
                    bValidateScheduleDay = rtbZoneWateredToday(iZone) And hs.isOn(rtsHouseCode & 53)
250:
                Else
260:
                    ' + binds tighter than &, so 45 + iArea is summed before being appended to the
                    ' house code, e.g. area 2 queries rtsHouseCode followed by 47.
                    bValidateScheduleDay = rtbZoneWateredToday(iZone) And hs.isOn(rtsHouseCode & 45 + iArea)
270:
                    iNewSequence = iArea
280:
                End If
290:
            End If

300:
            ' Midnight today; slot minutes and dNextStartTime are offsets from it, whatever jDay
            ' is.
            dToday = New Date(Now.Year, Now.Month, Now.Day)

310:
            iAlternateDate = DateAdd(DateInterval.Minute, minuteCount, dToday)

320:
            ' The duration is charged to iMinutesUsed before the jDay > 6 exit below, so days
            ' beyond the week still accumulate minutes.
            iMinutesUsed(iNewSequence, jDay) = iMinutesUsed(iNewSequence, jDay) + iNewDuration

330:
            ' End minute of the run is the start's hour and minute of day plus the duration, e.g.
            ' start 06:00 with 23 minutes gives 360 + 23 = 383.
            iFinalShift = DatePart(DateInterval.Hour, iAlternateDate) * 60 + _
                DatePart(DateInterval.Minute, iAlternateDate) + iNewDuration


340:
            ' A run that passes midnight is cut at 1440 and the overflow is returned: start 23:30
            ' (1410) plus 60 gives 1470, so iShift = 30 and iFinalShift = 1440.
            If iFinalShift > (24 * 60) Then
350:
                iShift = iFinalShift - (24 * 60)
360:
                iFinalShift = 24 * 60
370:
            Else
380:
                iShift = 0
390:
            End If

400:
            ' Records the run's start moment shifted forward by jDay days for this zone.
            dZoneAutoTime(iZone) = DateAdd(DateInterval.Day, jDay, iAlternateDate)
410:


            bAddTimeSlot = False

420:
            ' Only today's runs can move todayStartTime. bAddTimeSlot turns True when the run
            ' would end after the area's current todayStartTime and the zone hasn't watered today;
            ' later branches clear it when the slot still has room for more zones or flow.
            If jDay = 0 Then
430:
                dNextStartTime = DateAdd(DateInterval.Minute, iFinalShift, dToday)
440:
                If dNextStartTime > todayStartTime(iArea) Then
450:
                    If Not rtbZoneWateredToday(iZone) Then
460:
                        bAddTimeSlot = True
470:
                    End If
480:
                End If
490:
            End If


500:
            ' Only days 0 to 6 get slots placed here; later days return the overflow without
            ' touching TimesCollection.
            If jDay > 6 Then
510:
                AssignNextAvailableTime = iShift
                Exit Function
            End If

530:
            ' iTimeSpan is the start minute of the piece still being placed and iFinalShift its
            ' end; the branches below move both as parts of the piece are absorbed into existing
            ' slots.
            iTimeSpan = minuteCount
540:
            iContinueTime = 0

550:
            ' Each pass places one stretch of the run; another pass happens only when a stretch
            ' covers an entire existing slot, leaving a leading piece for the next pass.
            Do While iContinueTime <> -1

560:
                iContinueTime = -1

570:
                bFindTimeSlot = False

580:
                bSearchAgain = True

590:
                ' Rescans the day's list until the piece is fully absorbed (bFindTimeSlot) or a
                ' scan ends without moving it; branches that absorb only part of the piece set
                ' bSearchAgain so the rest is scanned again.
                Do Until bFindTimeSlot = True Or bSearchAgain = False

                    ' For count/volume areas the piece slides later past slots that the zone's
                    ' flow would push over rtiAreaMaxFlow, keeping its length: a 30-minute piece
                    ' at 360 with an overfull slot 360 to 375 becomes 375 to 405.
                    If rtbCountOrVolume(iArea) Then
                        iNewEndTime = iFinalShift - iTimeSpan
                        iTimeSpan = WithinScheduledFlowLimits( _
                            TimesCollection(iNewSequence, jDay), _
                            iTimeSpan, _
                            iFinalShift, _
                            rtiAreaMaxFlow(iArea), _
                            rtiZoneFlow(iZone))
                        iFinalShift = iTimeSpan + iNewEndTime
                    End If

600:
                    bSearchAgain = False
610:

                    ' ToArray takes a snapshot, so slots added during the loop are only seen on
                    ' the next scan; every branch that changes a slot or the list leaves with Exit
                    ' For.
                    For Each oExistingTimes As Times In TimesCollection(iNewSequence, jDay).ToArray
620:
                        ' The piece starts exactly where this slot ends.
                        If iTimeSpan = oExistingTimes.EndTime Then                        'into active
                            If Not rtbCountOrVolume(iArea) Then
630:
                                ' In zone-count mode the piece is merged only into a slot used by
                                ' a single zone, by stretching that slot's end; OverbookCount and
                                ' Flow stay as they are, and CheckPumpRecharge may push the end
                                ' further.
                                If oExistingTimes.OverbookCount = 1 Then
640:
                                    oExistingTimes.EndTime = iFinalShift
650:
                                    iFinalShift = CheckPumpRecharge(iArea, oExistingTimes)
660:
                                    bFindTimeSlot = True

670:
                                    ' When the area allows more than one zone at once, the merge
                                    ' leaves todayStartTime unchanged.
                                    If rtiAreaMaxZonesOn(iArea) > 1 Then
680:
                                        bAddTimeSlot = False
690:
                                    End If
700:

                                    Exit For
                                End If
                            Else
                                ' In count/volume mode the merge needs the slot's flow to equal
                                ' this zone's flow and no overfull slot inside the piece's span,
                                ' which holds when WithinScheduledFlowLimits hands back the start
                                ' unchanged.
                                If oExistingTimes.Flow = rtiZoneFlow(iZone) Then
                                    If WithinScheduledFlowLimits( _
                                        TimesCollection(iNewSequence, jDay), _
                                        iTimeSpan, _
                                        iFinalShift, _
                                        rtiAreaMaxFlow(iArea), _
                                        rtiZoneFlow(iZone)) = iTimeSpan Then
641:
                                        oExistingTimes.EndTime = iFinalShift
651:
                                        iFinalShift = CheckPumpRecharge(iArea, oExistingTimes)
661:
                                        bFindTimeSlot = True

                                        If oExistingTimes.Flow < rtiAreaMaxFlow(iArea) Then
681:
                                            bAddTimeSlot = False
701:

                                        End If
                                        Exit For
                                    End If
                                End If
                            End If
720:
                        ElseIf iTimeSpan = oExistingTimes.StartTime Then
730:
                            ' Piece and slot cover the same minutes, so the zone joins the slot
                            ' instead of creating a new one.
                            If iFinalShift = oExistingTimes.EndTime Then              'existing match
                                If Not rtbCountOrVolume(iArea) Then
                                    'only bump overbook for SLOTs
740:
                                    oExistingTimes.OverbookCount = oExistingTimes.OverbookCount + 1
                                    oExistingTimes.Flow = oExistingTimes.Flow + rtiZoneFlow(iZone)
750:
                                    bFindTimeSlot = True
760:
                                    ' While the slot still has fewer zones than the area allows,
                                    ' todayStartTime is left unchanged.
                                    If rtiAreaMaxZonesOn(iArea) > oExistingTimes.OverbookCount Then
770:
780:
                                        bAddTimeSlot = False
790:
                                    End If
800:

                                    Exit For
                                Else
                                    'for volumes, if the timespan == startTime, they set already. it isn't a match
                                    If oExistingTimes.Flow + rtiZoneFlow(iZone) <= rtiAreaMaxFlow(iArea) Then
741:
                                        ' Count/volume slots are shared while the summed flow
                                        ' stays within rtiAreaMaxFlow, e.g. flow 6 plus zone flow
                                        ' 4 fits a maximum of 10; at exactly the maximum
                                        ' todayStartTime may still move.
                                        oExistingTimes.OverbookCount = oExistingTimes.OverbookCount + 1
                                        oExistingTimes.Flow = oExistingTimes.Flow + rtiZoneFlow(iZone)
751:
                                        bFindTimeSlot = True
                                        If oExistingTimes.Flow < rtiAreaMaxFlow(iArea) Then bAddTimeSlot = False
801:

                                        Exit For
                                    End If
                                End If
810:

                            ElseIf iFinalShift > oExistingTimes.EndTime Then                  'existing start before new start
                                ' Same start but the piece runs past the slot's end: the zone
                                ' joins the slot for its whole length and the rest of the piece is
                                ' moved to begin at the slot's end.
                                If Not rtbCountOrVolume(iArea) Then
                                    If oExistingTimes.OverbookCount < rtiAreaMaxZonesOn(iArea) Then
820:

                                        oExistingTimes.OverbookCount = oExistingTimes.OverbookCount + 1
                                        oExistingTimes.Flow = oExistingTimes.Flow + rtiZoneFlow(iZone)
830:

                                        ' The remaining length is carried past the slot's end,
                                        ' which CheckPumpRecharge may extend by a recharge pause:
                                        ' piece 360 to 420 over slot 360 to 390 leaves 30 minutes,
                                        ' so without recharge the next scan places 390 to 420.
                                        iFinalShift = iFinalShift - oExistingTimes.EndTime + CheckPumpRecharge(iArea, oExistingTimes)
840:
                                        iTimeSpan = oExistingTimes.EndTime
850:
                                        bSearchAgain = True
860:
                                        ' Once the slot is full, the next possible start is its
                                        ' end; otherwise todayStartTime is left unchanged.
                                        If oExistingTimes.OverbookCount >= rtiAreaMaxZonesOn(iArea) Then
870:
                                            dNextStartTime = DateAdd(DateInterval.Minute, oExistingTimes.EndTime, dToday)
880:
                                        Else
890:
                                            bAddTimeSlot = False
900:
                                        End If
910:

                                        Exit For

                                    End If

                                Else
                                    ' Count/volume version: the leftover is also slid past
                                    ' overfull slots, and the slot's Flow and OverbookCount are
                                    ' raised only after CheckPumpRecharge has looked at it.
                                    If oExistingTimes.Flow + rtiZoneFlow(iZone) <= rtiAreaMaxFlow(iArea) Then
831:
                                        iFinalShift = iFinalShift - oExistingTimes.EndTime + CheckPumpRecharge(iArea, oExistingTimes)
841:
                                        iTimeSpan = oExistingTimes.EndTime
                                        iNewEndTime = iFinalShift - iTimeSpan
                                        iTimeSpan = WithinScheduledFlowLimits( _
                                            TimesCollection(iNewSequence, jDay), _
                                            iTimeSpan, _
                                            iFinalShift, _
                                            rtiAreaMaxFlow(iArea), _
                                            rtiZoneFlow(iZone))
                                        iFinalShift = iTimeSpan + iNewEndTime

                                        oExistingTimes.Flow = oExistingTimes.Flow + rtiZoneFlow(iZone)
821:
                                        oExistingTimes.OverbookCount = oExistingTimes.OverbookCount + 1
851:
                                        bSearchAgain = True
861:
                                        If oExistingTimes.Flow >= rtiAreaMaxFlow(iArea) Then
871:
                                            dNextStartTime = DateAdd(DateInterval.Minute, oExistingTimes.EndTime, dToday)
881:
                                        Else
891:
                                            bAddTimeSlot = False
901:
                                        End If
911:

                                        Exit For

                                    End If

                                End If
920:
                            Else                                                'existing starts after new
                                ' Reached when the piece starts with the slot but ends before it:
                                ' the slot is split, the zone joins the front part and a copy
                                ' carrying the old counts keeps the rest.
                                If Not rtbCountOrVolume(iArea) Then
                                    If oExistingTimes.OverbookCount < rtiAreaMaxZonesOn(iArea) Then
930:
                                        ' Example: slot 360 to 420 with one zone and a piece 360
                                        ' to 390 give a copy 390 to 420 with one zone and the
                                        ' original cut to 360 to 390 with two zones.
                                        oLastTimeSlot = New Times()
940:
                                        With oLastTimeSlot
950:
                                            .StartTime = iFinalShift
960:
                                            .EndTime = oExistingTimes.EndTime
970:
                                            .OverbookCount = oExistingTimes.OverbookCount
                                            .Flow = oExistingTimes.Flow
980:
                                        End With
990:
                                        TimesCollection(iNewSequence, jDay).Add(oLastTimeSlot)
1000:
                                        oLastTimeSlot = Nothing
1010:

                                        oExistingTimes.OverbookCount = oExistingTimes.OverbookCount + 1
                                        oExistingTimes.Flow = oExistingTimes.Flow + rtiZoneFlow(iZone)
                                        oExistingTimes.EndTime = iFinalShift
1020:
                                        bFindTimeSlot = True
1030:
                                        ' Now full, so the next start is the end of the joined
                                        ' part.
                                        If oExistingTimes.OverbookCount >= rtiAreaMaxZonesOn(iArea) Then
1040:
                                            dNextStartTime = DateAdd(DateInterval.Minute, iFinalShift, dToday)
1050:
                                        Else
1060:
                                            bAddTimeSlot = False
1070:
                                        End If
1080:

                                        Exit For
                                    End If
                                Else
                                    If oExistingTimes.Flow + rtiZoneFlow(iZone) <= rtiAreaMaxFlow(iArea) Then
931:
                                        oLastTimeSlot = New Times()
941:
                                        With oLastTimeSlot
                                            ' The split-off rest may itself be slid later past
                                            ' overfull slots, keeping its length, while the
                                            ' original is still cut at iFinalShift.
                                            iNewEndTime = oExistingTimes.EndTime - iFinalShift
                                            .StartTime = WithinScheduledFlowLimits( _
                                                TimesCollection(iNewSequence, jDay), _
                                                iFinalShift, _
                                                oExistingTimes.EndTime, _
                                                rtiAreaMaxFlow(iArea), _
                                                rtiZoneFlow(iZone))
                                            .EndTime = .StartTime + iNewEndTime
971:
                                            .OverbookCount = oExistingTimes.OverbookCount
                                            .Flow = oExistingTimes.Flow
981:
                                        End With
991:
                                        TimesCollection(iNewSequence, jDay).Add(oLastTimeSlot)
1001:
                                        oLastTimeSlot = Nothing
1011:

                                        oExistingTimes.OverbookCount = oExistingTimes.OverbookCount + 1
                                        oExistingTimes.Flow = oExistingTimes.Flow + rtiZoneFlow(iZone)
                                        oExistingTimes.EndTime = iFinalShift
1021:
                                        bFindTimeSlot = True
1031:
                                        If oExistingTimes.Flow >= rtiAreaMaxFlow(iArea) Then
1041:
                                            dNextStartTime = DateAdd(DateInterval.Minute, iFinalShift, dToday)
1051:
                                        Else
1061:
                                            bAddTimeSlot = False
1071:
                                        End If
1081:

                                        Exit For

                                    End If

                                End If

                            End If
1100:
                        ElseIf iTimeSpan > oExistingTimes.StartTime Then
                            'iTimeSpan within time slot
1110:
                            ' Piece lies strictly inside the slot, which becomes three: copies
                            ' with the old counts before and after the piece, and the original
                            ' narrowed to the piece with one more zone.
                            If iFinalShift < oExistingTimes.EndTime Then
                                If Not rtbCountOrVolume(iArea) Then
                                    If oExistingTimes.OverbookCount < rtiAreaMaxZonesOn(iArea) Then
1120:
                                        ' Example: slot 300 to 420 and piece 330 to 360 give 300
                                        ' to 330, 360 to 420 and 330 to 360, only the last gaining
                                        ' the zone's flow.
                                        oLastTimeSlot = New Times()
1130:
                                        With oLastTimeSlot
1140:
                                            .StartTime = oExistingTimes.StartTime
1150:
                                            .EndTime = iTimeSpan
1160:
                                            .OverbookCount = oExistingTimes.OverbookCount
                                            .Flow = oExistingTimes.Flow
1170:
                                        End With
1180:
                                        TimesCollection(iNewSequence, jDay).Add(oLastTimeSlot)
1190:
                                        oLastTimeSlot = New Times()
                                        With oLastTimeSlot
1200:
                                            .StartTime = iFinalShift
1210:
                                            .EndTime = oExistingTimes.EndTime
1220:
                                            .OverbookCount = oExistingTimes.OverbookCount
                                            .Flow = oExistingTimes.Flow
1230:
                                        End With
1240:
                                        TimesCollection(iNewSequence, jDay).Add(oLastTimeSlot)
1250:
                                        oLastTimeSlot = Nothing
1260:
                                        oExistingTimes.StartTime = iTimeSpan
                                        oExistingTimes.EndTime = iFinalShift
                                        oExistingTimes.OverbookCount = oExistingTimes.OverbookCount + 1
                                        oExistingTimes.Flow = oExistingTimes.Flow + rtiZoneFlow(iZone)
1270:
                                        bFindTimeSlot = True
1280:

                                        Exit For
                                    End If
                                Else
                                    ' Same three-way split, gated on the summed flow fitting
                                    ' rtiAreaMaxFlow instead of the zone count.
                                    If oExistingTimes.Flow + rtiZoneFlow(iZone) <= rtiAreaMaxFlow(iArea) Then
1121:
                                        oLastTimeSlot = New Times()
1131:
                                        With oLastTimeSlot
1141:
                                            .StartTime = oExistingTimes.StartTime
1151:
                                            .EndTime = iTimeSpan
1161:
                                            .OverbookCount = oExistingTimes.OverbookCount
                                            .Flow = oExistingTimes.Flow
1171:
                                        End With
1181:
                                        TimesCollection(iNewSequence, jDay).Add(oLastTimeSlot)
1191:
                                        oLastTimeSlot = New Times()
                                        With oLastTimeSlot
1201:
                                            .StartTime = iFinalShift
1211:
                                            .EndTime = oExistingTimes.EndTime
1221:
                                            .OverbookCount = oExistingTimes.OverbookCount
                                            .Flow = oExistingTimes.Flow
1231:
                                        End With
1241:
                                        TimesCollection(iNewSequence, jDay).Add(oLastTimeSlot)
1251:
                                        oLastTimeSlot = Nothing
1261:
                                        oExistingTimes.StartTime = iTimeSpan
                                        oExistingTimes.EndTime = iFinalShift
                                        oExistingTimes.OverbookCount = oExistingTimes.OverbookCount + 1
                                        oExistingTimes.Flow = oExistingTimes.Flow + rtiZoneFlow(iZone)
1271:
                                        bFindTimeSlot = True
1281:

                                        Exit For
                                    End If
                                End If
1290:
                            ElseIf iTimeSpan < oExistingTimes.EndTime Then
                                ' Piece starts inside the slot and reaches or passes its end: the
                                ' front part is split off unchanged, the zone joins the rest, and
                                ' whatever lies beyond the slot's end is scanned again.
                                If Not rtbCountOrVolume(iArea) Then
                                    If oExistingTimes.OverbookCount < rtiAreaMaxZonesOn(iArea) Then
1300:
                                        oLastTimeSlot = New Times()
1310:
                                        With oLastTimeSlot
1320:
                                            .StartTime = oExistingTimes.StartTime
1330:
                                            .EndTime = iTimeSpan
1340:
                                            .OverbookCount = oExistingTimes.OverbookCount
                                            .Flow = oExistingTimes.Flow
1350:
                                        End With
1360:
                                        TimesCollection(iNewSequence, jDay).Add(oLastTimeSlot)
1370:
                                        oExistingTimes.StartTime = iTimeSpan
1380:
                                        oExistingTimes.OverbookCount = oExistingTimes.OverbookCount + 1
                                        oExistingTimes.Flow = oExistingTimes.Flow + rtiZoneFlow(iZone)
1390:
                                        ' Example: slot 300 to 360 and piece 330 to 380 give 300
                                        ' to 330, the original as 330 to 360 with one more zone,
                                        ' and a leftover 360 to 380 unless CheckPumpRecharge moves
                                        ' the end.
                                        iFinalShift = iFinalShift - oExistingTimes.EndTime + CheckPumpRecharge(iArea, oExistingTimes)
1400:
                                        iTimeSpan = oExistingTimes.EndTime
1410:
                                        oLastTimeSlot = Nothing
1420:
                                        bSearchAgain = True
1430:
                                        If oExistingTimes.OverbookCount >= rtiAreaMaxZonesOn(iArea) Then
1440:
                                            dNextStartTime = DateAdd(DateInterval.Minute, oExistingTimes.EndTime, dToday)
1450:
                                        Else
1460:
                                            bAddTimeSlot = False
1470:
                                        End If
1480:

                                        Exit For
                                    End If

                                Else
                                    ' Count/volume version of the same split; the leftover is also
                                    ' slid past overfull slots with its length kept.
                                    If oExistingTimes.Flow + rtiZoneFlow(iZone) <= rtiAreaMaxFlow(iArea) Then
1301:
                                        oLastTimeSlot = New Times()
1312:
                                        With oLastTimeSlot
1321:
                                            .StartTime = oExistingTimes.StartTime
1331:
                                            .EndTime = iTimeSpan
1341:
                                            .OverbookCount = oExistingTimes.OverbookCount
                                            .Flow = oExistingTimes.Flow
1351:
                                        End With
1361:
                                        TimesCollection(iNewSequence, jDay).Add(oLastTimeSlot)
1371:
                                        oExistingTimes.StartTime = iTimeSpan
1381:
                                        oExistingTimes.OverbookCount = oExistingTimes.OverbookCount + 1
                                        oExistingTimes.Flow = oExistingTimes.Flow + rtiZoneFlow(iZone)
1391:
                                        iFinalShift = iFinalShift - oExistingTimes.EndTime + CheckPumpRecharge(iArea, oExistingTimes)
1401:
                                        iTimeSpan = oExistingTimes.EndTime
                                        iNewEndTime = iFinalShift - iTimeSpan
                                        iTimeSpan = WithinScheduledFlowLimits( _
                                            TimesCollection(iNewSequence, jDay), _
                                            iTimeSpan, _
                                            iFinalShift, _
                                            rtiAreaMaxFlow(iArea), _
                                            rtiZoneFlow(iZone))
                                        iFinalShift = iTimeSpan + iNewEndTime
8211:
1411:
                                        oLastTimeSlot = Nothing
1421:
                                        bSearchAgain = True
1431:
                                        If oExistingTimes.Flow >= rtiAreaMaxFlow(iArea) Then
1441:
                                            dNextStartTime = DateAdd(DateInterval.Minute, oExistingTimes.EndTime, dToday)
1451:
                                        Else
1461:
                                            bAddTimeSlot = False
1471:
                                        End If
1481:

                                        Exit For
                                    End If

                                End If
1490:
                            End If
1500:

                        ElseIf iFinalShift > oExistingTimes.StartTime Then
                            'iFinaLShift greater than start time
1510:
                            ' Piece starts before the slot and runs past its end, so the slot is
                            ' wholly covered: it gains the zone, and the run splits into the part
                            ' after the slot, scanned now, and the part before it, kept for the
                            ' next outer pass.
                            If iFinalShift > oExistingTimes.EndTime Then
                                'This time slot starts and ends before this new end time.
1520:

                                'if a new time added to slot, run timer over all time slots again, even before end of current outer loop
                                iContinueTime = iTimeSpan
1530:
                                ' Example: slot 400 to 420 and piece 380 to 440: the slot gains
                                ' the zone, 420 to 440 is scanned next, and 380 to 400 is held in
                                ' iContinueTime and iNewStartTime.
                                iNewStartTime = oExistingTimes.StartTime
1540:
                                iTimeSpan = oExistingTimes.EndTime
1550:
                                oExistingTimes.OverbookCount = oExistingTimes.OverbookCount + 1
                                oExistingTimes.Flow = oExistingTimes.Flow + rtiZoneFlow(iZone)
1560:
                                bSearchAgain = True
                                'restart another time search over day
                                'loop is doing an outer while and an inner for statement.
                                'restart the outer while statement.
1570:

                                Exit For
                            End If
1590:
                            ' Piece starts before the slot and ends inside or at its end: a copy
                            ' keeps the slot's tail, the original shrinks to the overlap with one
                            ' more zone, and the piece is cut back to end where the slot starts.
                            oLastTimeSlot = New Times()
1600:
                            With oLastTimeSlot
1610:
                                .StartTime = iFinalShift
1620:
                                .EndTime = oExistingTimes.EndTime
1630:
                                .OverbookCount = oExistingTimes.OverbookCount
                                .Flow = oExistingTimes.Flow
1640:
                            End With
1650:
                            TimesCollection(iNewSequence, jDay).Add(oLastTimeSlot)
1660:
                            oLastTimeSlot = Nothing


1670:
                            oExistingTimes.EndTime = iFinalShift
1680:
                            oExistingTimes.OverbookCount = oExistingTimes.OverbookCount + 1
                            oExistingTimes.Flow = oExistingTimes.Flow + rtiZoneFlow(iZone)
1690:
                            ' Example: slot 400 to 440 and piece 380 to 420 give a copy 420 to
                            ' 440, the original as 400 to 420 with the zone added, and a piece 380
                            ' to 400 left to place.
                            iFinalShift = oExistingTimes.StartTime
1700:
                            bSearchAgain = True
1710:
                            Exit For
                        End If
1740:
                    Next

1750:

                Loop

1760:
                ' With a leading piece pending, the current stretch is stored as a new single-zone
                ' slot if nothing absorbed it, before the outer loop turns to that leading piece.
                If iContinueTime <> -1 Then
                    If Not bFindTimeSlot Then
                        oLastTimeSlot = New Times()
                        With oLastTimeSlot
                            .StartTime = iTimeSpan
                            .EndTime = iFinalShift
                            .OverbookCount = 1
                            .Flow = rtiZoneFlow(iZone)
                        End With
                        ' The end it returns is not used here, but it may still mark the new slot
                        ' and lengthen it by the recharge pause.
                        CheckPumpRecharge(iArea, oLastTimeSlot)
                        TimesCollection(iNewSequence, jDay).Add(oLastTimeSlot)
                        oLastTimeSlot = Nothing
                    End If
1770:
                    ' Switch to the saved leading piece: from the run's earlier start up to the
                    ' covered slot's start.
                    iTimeSpan = iContinueTime
1780:
                    iFinalShift = iNewStartTime
1790:
                End If
1800:
            Loop

1810:


            ' Whatever remains after the last pass and wasn't absorbed becomes a slot of its own
            ' holding just this zone and its flow.
            If Not bFindTimeSlot Then
1820:
                oLastTimeSlot = New Times()
1830:
                With oLastTimeSlot
1840:
                    .StartTime = iTimeSpan
1850:
                    .EndTime = iFinalShift
1860:
                    .OverbookCount = 1
                    .Flow = rtiZoneFlow(iZone)
1870:
                    ' Any recharge pause is applied before the slot is added, and iFinalShift
                    ' takes the possibly later end.
                    iFinalShift = CheckPumpRecharge(iArea, oLastTimeSlot)
1880:
                End With
1890:
                TimesCollection(iNewSequence, jDay).Add(oLastTimeSlot)
1900:
                ' With several zones allowed or in count/volume mode a fresh slot still has room,
                ' so todayStartTime isn't moved.
                If rtiAreaMaxZonesOn(iArea) > 1 Or rtbCountOrVolume(iArea) Then
1910:
                    bAddTimeSlot = False
1920:
                End If
1930:
            End If

1940:
            ' Only single-zone areas adopt dNextStartTime as the area's next start for today.
            If bAddTimeSlot Then
1950:
                If rtiAreaMaxZonesOn(iArea) <= 1 Then
1960:
                    todayStartTime(iArea) = dNextStartTime
1970:
                End If
1980:
            End If

            ' Minutes past midnight that didn't fit, computed before the slot search.
            AssignNextAvailableTime = iShift
        Catch ex As Exception
2000:
            hsWritelogEx("dalraTo", "AssignNextAvailableTime Area=" & jArea & ", Zone=" & iZone & ", Day=" & jDay, ex.Message)
            ' With Option Strict Off, False converts to a Short of 0, the same value as no
            ' overflow.
            AssignNextAvailableTime = False
        End Try
    End Function

    ''' <summary>
    ''' Walks the slot list for the given first index and day and counts its entries into j; in the
    ''' scheduler that first index is the sequence, 0 for areas sharing a list.
    ''' </summary>
    Public Sub ShowTimes(ByVal iArea As Short, ByVal iDay As Short)

        Dim j As Short = 0
        For Each oExistingTime As Times In TimesCollection(iArea, iDay)
            j = j + 1
        Next
    End Sub


    ''' <summary>
    ''' Returns rtiNotifyMinutes as the delay for a run starting at dStart. It returns 0 when
    ''' notification is off (0 or less) or when some slot in the list ends exactly at that minute,
    ''' so a run chained onto an earlier slot gets no delay.
    ''' </summary>
    Private Function NotifyDelay(ByVal dStart As Date, _
        ByVal oTimesCollection As List(Of Times)) As Short

        Dim jFirstTime As Short

        If rtiNotifyMinutes <= 0 Then Return 0

        ' Minute of day for dStart, e.g. 06:15 gives 375, compared with each slot's EndTime.
        jFirstTime = DatePart(DateInterval.Hour, dStart) * 60 + _
            DatePart(DateInterval.Minute, dStart)
        Try
            For Each oExistingTimes As Times In oTimesCollection.ToArray
                If oExistingTimes.EndTime = jFirstTime Then Return 0
            Next oExistingTimes
            Return rtiNotifyMinutes
            'returns the amount of delay for the first zone that starts at a new time and begins in a green periods. subsequent zones will have delay calculated later
        Catch ex As Exception
2000:
            hsWritelogEx("dalraTo", "NotifyDelay", ex.Message)
            NotifyDelay = 0
        End Try

    End Function

    ''' <summary>
    ''' Returns the latest EndTime among slots lying wholly between iStartTime and iEndTime whose
    ''' Flow plus iZoneFlow exceeds iMaxFlow, or iStartTime if there are none; callers use it as the
    ''' piece's new start.
    ''' </summary>
    Private Function WithinScheduledFlowLimits(ByVal oTimesCollection As List(Of Times), _
        ByVal iStartTime As Short, _
        ByVal iEndTime As Short, _
        ByVal iMaxFlow As Short, _
        ByVal iZoneFlow As Short) As Short

        Dim iNewTime As Short
        iNewTime = iStartTime


        Try
            For Each oExistingTimes As Times In oTimesCollection.ToArray
                With oExistingTimes
                    ' Slots that only partly overlap the window are not considered. Example:
                    ' window 360 to 420, max 10, zone flow 4: a slot 370 to 390 with flow 8 gives
                    ' 12 > 10 and moves the result to 390, while a slot 395 to 410 with flow 3
                    ' gives 7 and is passed over.
                    If .StartTime >= iStartTime And .EndTime <= iEndTime Then
                        If .Flow + iZoneFlow > iMaxFlow Then
                            If .EndTime > iNewTime Then iNewTime = .EndTime
                        End If
                    End If
                End With
            Next
            Return iNewTime
        Catch ex As Exception
2000:
            hsWritelogEx("dalraTo", "WithinScheduledFlowLimits", ex.Message)
            ' On an error the latest end found so far is returned.
            WithinScheduledFlowLimits = iNewTime
        End Try

    End Function

    ''' <summary>
    ''' Applies a recharge pause once per slot. It needs the slot to hold at least the area's
    ''' allowed number of zones, the area to have a max-on duration, and the slot to last at least
    ''' that many minutes; the end is then pushed out by the minimum recharge time. Returns the
    ''' slot's end either way.
    ''' </summary>
    Private Function CheckPumpRecharge(ByVal iScheduledArea As Short, ByVal oTimes As Times) As Short
        'returns END TIME
        With oTimes
            If rtiAreaMaxZonesOn(iScheduledArea) <= .OverbookCount Then
                If rtsAreaMaxOnDuration(iScheduledArea) <> "" Then
                    ' 999 marks a slot that already got its pause, so the pause isn't added twice;
                    ' it also makes later OverbookCount < rtiAreaMaxZonesOn tests treat the slot
                    ' as full whenever the area's limit is 999 or less.
                    If .OverbookCount <> 999 Then
                        If .EndTime - .StartTime >= Val(rtsAreaMaxOnDuration(iScheduledArea)) Then
                            .OverbookCount = 999
                            ' Example: max-on "60", recharge "15", one zone allowed, slot 300 to
                            ' 360 holding one zone: 60 ≥ 60, so OverbookCount becomes 999, EndTime
                            ' becomes 375 and 375 is returned.
                            .EndTime = .EndTime + CShort(Val(rtsAreaMinRechargeTime(iScheduledArea)))
                        End If
                    End If
                End If
            End If
            Return .EndTime
        End With
    End Function

End Module
