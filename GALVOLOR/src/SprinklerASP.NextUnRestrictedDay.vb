Option Strict Off
Option Explicit On

Imports System.Math

Partial Module SprinklerASP

    ''' <summary>
    ''' Returns how many days after dTime1 the zone may next water. A candidate date is moved later
    ''' by weekday, even/odd, forecast, same-day, past-rain and tomorrow checks in that order, and
    ''' no earlier check is re-run after a later one moves it.
    ''' </summary>
    Private Function NextUnRestrictedDay(ByVal dTime1 As Date, ByVal iZone As Short) As Short

        Try

            Dim sOffset As Short = 0
            ' A negative area skips the per-area even/odd rules.
            Dim sArea As Short = RTData.rtiZoneArea(iZone)
            Dim sTemp As Short
            sTemp = -1

            sTemp = sOffset

            Dim dTime2 As Date
            Dim sDayOffset As Short = sOffset
            ' The offset is zero here, so dTime2 equals dTime1 and is the base the result is
            ' measured from.
            dTime2 = DateAdd(DateInterval.Day, sDayOffset, dTime1)

            'Weekday begins at 1 for Sunday.

            'Weekday begins at 0 for Sunday.
            Dim sWeekDay As Short
            sWeekDay = Weekday(dTime2, FirstDayOfWeek.Sunday) - 1
            ' Steps past consecutive blocked weekdays and stops after seven, so a week with every
            ' day blocked cannot loop forever; with Saturday (6) blocked, sWeekDay wraps to 0 and
            ' the offset becomes 1.
            While (RTData.rtbAreaDontDayofWeek(sWeekDay) = True) And (sDayOffset < 7)
                sWeekDay = (sWeekDay + 1) Mod 7
                sDayOffset = sDayOffset + 1
            End While

            Dim dNewStart As Date
            ' Moving to a later day starts at midnight, while staying on the same day keeps
            ' dTime1's time of day.
            If sDayOffset > 0 Then
                dNewStart = DateAdd(DateInterval.Day, sDayOffset, New Date(dTime2.Year, dTime2.Month, dTime2.Day))
            Else
                dNewStart = dTime2
            End If


            ' Each even/odd rule moves the date at most one day; the 14th with even days blocked
            ' becomes the 15th, which the area rule may then move to the 16th.
            If (dNewStart.Day Mod 2) = 0 Then
                'even day
                If (RTData.rtbDontEvenDays = True) Then
                    dNewStart = DateAdd(DateInterval.Day, 1, New Date(dNewStart.Year, dNewStart.Month, dNewStart.Day))
                End If

            Else
                ' odd day
                If (RTData.rtbDontOddDays = True) Then
                    dNewStart = DateAdd(DateInterval.Day, 1, New Date(dNewStart.Year, dNewStart.Month, dNewStart.Day))
                End If
            End If

            If (sArea >= 0) Then
                If (dNewStart.Day Mod 2) = 0 Then
                    'even day
                    If (RTData.rtbAreaDontEvenDays(sArea) = True) Then
                        dNewStart = DateAdd(DateInterval.Day, 1, New Date(dNewStart.Year, dNewStart.Month, dNewStart.Day))
                    End If

                Else
                    ' odd day
                    If (RTData.rtbAreaDontOddDays(sArea) = True) Then
                        dNewStart = DateAdd(DateInterval.Day, 1, New Date(dNewStart.Year, dNewStart.Month, dNewStart.Day))
                    End If
                End If
            End If

            'START WEATHER SECTION
            If RTData.rtbForecastWithin = True Then
                Dim dSkipPeriodStartDate As Date
                dSkipPeriodStartDate = New Date(dNewStart.Year, dNewStart.Month, dNewStart.Day)
                Dim sForecastDaysAway As Short
                sForecastDaysAway = DaysBetween(Now, dNewStart)
                ' Only candidates fewer than five days away are checked against the forecast.
                If (sForecastDaysAway < 5) Then
                    If (Database.ForecastedRainProbability(sForecastDaysAway, RTData.rtiForecastWithinDays) > RTData.rtnForecastForInchesNext) Then
                        ' Jumps past the whole forecast window from the candidate's midnight; with
                        ' a window of 2, the 10th becomes the 13th.
                        dNewStart = DateAdd(DateInterval.Day, RTData.rtiForecastWithinDays + 1, dSkipPeriodStartDate)
                    End If
                End If

            End If

            ' Compares only the day of the month. Only the first enabled branch applies, so with
            ' the ET flag on, the rain-today and cycle checks are not reached.
            If Now.Day = dNewStart.Day Then
                If (hs.isOn(RTData.rtsHouseCode & 22)) And RTData.rtbAreaAllowTomorrowInhibit(sArea) Then
                    dNewStart = DateAdd(DateInterval.Day, 1, New Date(dNewStart.Year, dNewStart.Month, dNewStart.Day))
                ElseIf RTData.rtbETDont = True Then
                    If RTData.rtnMaxDailyET < RTData.rtnETDontLevel Then
                        dNewStart = DateAdd(DateInterval.Day, 1, New Date(dNewStart.Year, dNewStart.Month, dNewStart.Day))
                    End If
                ElseIf RTData.rtbForecastWithinToday = True Then      'Forecast for rain this afternoon
                    ' The device text is stripped of HTML and made numeric before comparing with
                    ' the inches limit.
                    If CSng(MakeNumber(StripHTML(hs.DeviceString(RTData.rtsHouseCode & 68)))) > RTData.rtnForecastForInchesToday Then
                        dNewStart = DateAdd(DateInterval.Day, 1, New Date(dNewStart.Year, dNewStart.Month, dNewStart.Day))
                    End If
                ElseIf RTData.rtiZoneMaxCycles(iZone) <= 0 Then
                    dNewStart = DateAdd(DateInterval.Day, 1, New Date(dNewStart.Year, dNewStart.Month, dNewStart.Day))
                End If
            End If


            Dim sDaysBack As Short
            If RTData.rtbForecastWithinLast = True Then
                ' DateDiff is negative for a future candidate, so a window of 3 with a candidate
                ' one day ahead gives 2.
                sDaysBack = RTData.rtiForecastWithinLastDays + DateDiff(DateInterval.Day, dNewStart, Now)
                ' Walks from the oldest day toward the newest, adding a day for each day whose
                ' rain exceeds the limit and stopping at the first day at or below it.
                While sDaysBack > 0
                    If Database.ForecastedOldRain(sDaysBack) <= RTData.rtnForecastForInchesPrior Then
                        Exit While
                    Else
                        dNewStart = DateAdd(DateInterval.Day, 1, New Date(dNewStart.Year, dNewStart.Month, dNewStart.Day))
                    End If
                    sDaysBack = sDaysBack - 1
                End While

            End If

            'END WEATHER SECTION

            If Now.Date.AddDays(1) = dNewStart.Date Then    '~~~~~~~~ Wait until news rain amount is known before looking at watering for tomorrow.
                If hs.isOn(RTData.rtsHouseCode & 92) Then
                    dNewStart = DateAdd(DateInterval.Day, 1, New Date(dNewStart.Year, dNewStart.Month, dNewStart.Day))
                End If
            End If
            sOffset = DaysBetween(dTime2, dNewStart)
            NextUnRestrictedDay = sOffset

        Catch ex As Exception
            Common.hsWritelogEx("dalraTo", "NextUnRestrictedDay", ex.Message)
            ' Any error is logged and returns 0, meaning no delay.
            NextUnRestrictedDay = 0
        End Try

    End Function
    
End Module 'SprinklerASP
