' Sends on/off commands to sprinkler zone valves, pumps and fertilizer valves through
' GlobalData.hs. Each sender refreshes a display through a Common formatting routine and saves the
' device with Database.SaveDeviceToDB. SendValveCommand first calls RemoveDCFromQueue to drop
' queued X10 entries for the zone's device code, so a queued command cannot follow and undo the
' direct one. It then records start state in RTData and may arm Timer3. SendFertCommand uses
' per-area request flags so an on or off request is only sent while its flag is clear.
Imports System.Timers

Partial Friend Class RealTime

    Public Sub SendValveCommand(ByVal iZone As Short, ByVal sOnOff As String, ByVal bOverride As Boolean, ByVal iDuration As Short)
        Dim sDC As String
        Dim iSDC As String
        Dim ex As Exception
        Dim oTimer3 As Timers.Timer

        Try
20:         sDC = RTData.rtsZoneDeviceCode(iZone)
30:
40:
50:
60:
70:
80:
90:
100:        RemoveDCFromQueue(sDC) 'Clear the command queue of any X10 events for the device code in question

220:        If RTData.rtiNotifyMinutes <= 0 Then
230:            If sOnOff <> "" AndAlso sOnOff.ToUpper = "ON" Then
240:                iSDC = RTData.rtsHouseCode & (66)
250:                Common.FormatHTML(66, sDC, True)
260:                GlobalData.hs.SetDeviceValue(iSDC, iZone)
270:                Database.SaveDeviceToDB(iSDC)
280:                oTimer3 = Timer3
                    ' Stopping before setting Interval and calling Start restarts the 10-second
                    ' countdown, so repeated ON commands push the firing back.
                    oTimer3.Stop()
290:                oTimer3.Interval = 10000 'Fire Timer 3 in 10 seconds
300:                oTimer3.Start()
310:                oTimer3 = Nothing
320:
                End If
330:
            End If

            If sOnOff.ToUpper() = "ON" Then
                RTData.rtbZoneStartedToday(iZone) = True
                ' This is read before ExecX10 runs, so it holds the device's previous change time.
                RTData.rtdZoneTimeAtTurnOn(iZone) = GlobalData.hs.DeviceLastChange(sDC)
            Else
                RTData.rtbZoneStartedToday(iZone) = False
            End If
340:
350:        GlobalData.hs.ExecX10(sDC, sOnOff, iDuration) 'Send the X10 command
            Dim sTempDA As String
            ' An empty sOnOff maps to an empty string, so the OFF check below cannot match.
            If sOnOff = "" Then sTempDA = "" Else sTempDA = sOnOff.ToUpper
360:        Common.FormatSprinkler(sDC, sTempDA, False)
370:        If bOverride And RTData.rtbUpdateTimeInAutoOnly Then
                ' On an override OFF with rtbUpdateTimeInAutoOnly set, the device's last-change
                ' stamp is set back to the time captured at turn-on.
                If sTempDA = "OFF" Then
390:                GlobalData.hs.SetDeviceLastChange(sDC, RTData.rtdZoneTimeAtTurnOn(iZone))
410:
                End If
            End If
420:        Database.SaveDeviceToDB(sDC)
        Catch ex
440:        Common.hsWritelogEx("dalraTo", "SendValveCommand", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Clones the queue, clears it, then re-enqueues every entry whose DC differs from sDC, keeping
    ''' their order; e.g. A1,B2,A1 with sDC A1 leaves B2. An empty queue is left as is.
    ''' </summary>
    Public Sub RemoveDCFromQueue(ByVal sDC As String)
        Dim oTemp As Queue
        Dim oQueueEntry As X10Command
        Dim ex As Exception
        Try
20:         If RTData.rtoX10Collection.Count > 0 Then
30:             oTemp = New Queue
40:             oTemp = CType(RTData.rtoX10Collection.Clone(), Queue)
50:             RTData.rtoX10Collection.Clear()
60:             For Each oQueueEntry In oTemp
70:                 If oQueueEntry.DC <> sDC Then
80:                     RTData.rtoX10Collection.Enqueue(oQueueEntry)
90:
                    End If
100:
                Next
110:            oTemp = Nothing
120:
            End If
        Catch ex
440:        Common.hsWritelogEx("dalraTo", "RemoveDCFromQueue " & sDC, ex.Message)
        End Try
    End Sub

    Public Sub SendPumpCommand(ByVal sDC As String, ByVal sOnOff As String, ByVal bNormal As Boolean, ByVal dChange As Date, Optional ByVal bNoLog As Boolean = False)
        ' bNoLog chooses ExecX10NoLog instead of ExecX10.
        If bNoLog Then
            GlobalData.hs.ExecX10NoLog(sDC, sOnOff, 0)
        Else
            GlobalData.hs.ExecX10(sDC, sOnOff, 0)
        End If

        Common.FormatPump(sDC, sOnOff, bNormal)

        Database.SaveDeviceToDB(sDC)
    End Sub

    Public Sub SendFertCommand(ByVal sDC As String, ByVal sOnOff As String, ByVal iArea As Short)
        ' The test is case-sensitive, so any value other than exact "ON" takes the OFF path and
        ' sets the off flag.
        If sOnOff = "ON" Then
            If RTData.rtbAreaFertValveRequestedOn(iArea) Then 'We have already asked once
                Exit Sub
            Else
                RTData.rtbAreaFertValveRequestedOn(iArea) = True
            End If
        Else
            If RTData.rtbAreaFertValveRequestedOff(iArea) Then 'We have already asked once
                Exit Sub
            Else
                RTData.rtbAreaFertValveRequestedOff(iArea) = True
            End If
        End If
        ' AddAction gets the area's stored fertilizer device code, while ExecX10 and FormatFert
        ' use sDC as passed.
        AddAction(RTData.rtsAreaFertDeviceCode(iArea), sOnOff, 0, 1)
        GlobalData.hs.ExecX10(sDC, sOnOff, 0)
        Common.FormatFert(sDC, sOnOff)

        Database.SaveDeviceToDB(sDC)
    End Sub


End Class
