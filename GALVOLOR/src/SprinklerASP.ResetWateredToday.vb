' Starts a new watering day by rewinding each of the eight areas to its first start-time slot and
' clearing each zone's daily flags, run time, cycle limit and round-robin count. Disabled zone
' devices are switched off and saved to the database. The scheduler then advances from this reset
' state.
Option Strict Off
Option Explicit On

Imports System.Math

Imports Scheduler
Imports HomeSeerAPI


Partial Module SprinklerASP

    Public Sub ResetWateredToday()

        Dim h As Int16
        Dim i As Int16
        Dim sDeviceCode As String

        Try

            ' Set next start time to the first start time in each area
            For h = 0 To 7

                rtiAreaNextStartTime(h) = rtiAreaStartTime(h, 0)
                rtiAreaDelayedETStartState(h) = 0
                rtiAreaTimeSlot(h) = 0
                ' The first slot's duration is scaled by the global factor, so 10 with a factor of
                ' 2 gives 20.
                rtnAreaNextStartDuration(h) = rtnAreaDurationTime(h, 0) * rtnDurationFactor
                rtiAreaNextStartTimeRestart(h) = rtiAreaNextStartTime(h)

                rtiAreaTimeSlotRestart(h) = 0

            Next h

            ' The bound is inclusive, so the zone at index rtiZoneUbound is reset too.
            For i = 0 To rtiZoneUbound

                rtbZoneWateredToday(i) = False
                rtbZoneAutoWateredToday(i) = False
                rtbZoneCarryover(i) = False
                rtbZoneStartedToday(i) = False

                rtnZoneRunTime(i) = 0
                rtbZoneMinDaysRoundRobin(i) = False
                rtiZoneMaxCycles(i) = rtiMaxCycles

                h = rtiZoneArea(i)

                ' A zone whose area falls outside 0 to 7 gets a count of 1 and leaves every area
                ' timer untouched.
                If h >= 0 And h < 8 Then
                    rtiZoneRoundRobinCount(i) = rtiAreaRoundRobinCount(h)
                    rtdAreaMasterRoundRobinTime(h) = Now

                    rtiAreaInterZoneDelay(h) = 0
                    rtdAreaMasterInterZoneTime(h) = Now
                Else
                    rtiZoneRoundRobinCount(i) = 1
                End If

                rtiZoneSyringDone(i) = 0

                sDeviceCode = rtsZoneDeviceCode(i)

                ' Return zones in status 17 to status 3
                If GlobalData.hs.DeviceStatus(sDeviceCode) = DeviceStatus.DISABLED Then
                    GlobalData.hs.SetDeviceStatus(sDeviceCode, DeviceStatus.OFF_)

                    ' Update the device value in the Database for the device
                    Database.SaveDeviceToDB(sDeviceCode)
                End If

            Next i

            ' This runs only after every area and zone has been reset.
            oRealTimeClass.AdvanceToNextTimeSlot(True)

        Catch ex As Exception

            ' An exception ends the loop, so later zones keep their previous state.
            Common.hsWritelogEx("dalraTo", "SprinklerASP ClientRequest", ex.Message)

        End Try

    End Sub

End Module
