' Partial class holding the irrigation controller's timed checks and guards: an emergency
' all-zones shutdown, a daylight evapotranspiration estimate, per-zone minimum/maximum-day gating
' with restriction notices, syring triggering and completion, round-robin and start-time tests,
' overnight carryover detection, and a rewrite of relative day words in device strings. The
' methods share state through the RTData arrays, indexed by zone (0 to rtiZoneUbound) and by area,
' and several write flags there that other methods read. Most methods catch any exception, log it
' through Common.hsWritelogEx, and then fall back to a neutral result such as 0 or False.
Partial Friend Class RealTime



	''' <summary>
	''' Runs the shutdown when the device at rtsHouseCode &amp; 53 is off, or unconditionally when
	''' bConditional is True; otherwise it does nothing.
	''' </summary>
	Private Sub Safety(Optional ByVal bConditional As Boolean = False)
		'called if sprinklers not turned on extenally via branelorRST, meaning not operated manually
		Try
			Dim iStep As Integer = 20
			Dim iArea As Short
			Dim iZone As Short
			Dim tmVirtualDeviceChange As Date

			If GlobalData.hs.isOn(RTData.rtsHouseCode & 53) = False Or bConditional = True Then

				iStep = 30
				For iZone = 0 To RTData.rtiZoneUbound 'set all items off
					iStep = 40

					tmVirtualDeviceChange = GlobalData.hs.DeviceLastChange(RTData.rtsZoneDeviceCode(iZone))

					iStep = 50
					' Switched off and saved on every zone iteration, not just once.
					If RTData.rtsValveProtectDevice <> "" Then
						iStep = 60
						GlobalData.hs.ExecX10NoLog(RTData.rtsValveProtectDevice, "OFF", 0)
						iStep = 70
						Database.SaveDeviceToDB(RTData.rtsValveProtectDevice)
						iStep = 80
					End If

					iStep = 90
					GlobalData.hs.ExecX10NoLog(RTData.rtsZoneDeviceCode(iZone), "off", 0)

					iStep = 100
					' Clears every area's current-zone marker, so no area is left pointing at a
					' zone that has just been turned off.
					For iArea = 0 To RTData.rtiAreaUbound
						iStep = 110
						RTData.rtsAreaCurrentZone(iArea) = ""
						iStep = 120
					Next iArea

					iStep = 130
					' FormatSprinkler is called only when both codes are set and the zone's first
					' character differs from the Rain8 house code, case-insensitively; e.g. house
					' code "B" with zone "A5" calls it, while zone "b3" does not.
					If RTData.rtsRain8HouseCode = "" OrElse RTData.rtsZoneDeviceCode(iZone) = "" OrElse RTData.rtsRain8HouseCode.ToUpper = RTData.rtsZoneDeviceCode(iZone).Substring(0, 1).ToUpper Then

					Else
						iStep = 140
						Common.FormatSprinkler(RTData.rtsZoneDeviceCode(iZone), "OFF", False)
						iStep = 150
					End If

					iStep = 160
					GlobalData.hs.SetDeviceLastChange(RTData.rtsZoneDeviceCode(iZone), tmVirtualDeviceChange)
					iStep = 170
					Database.SaveDeviceToDB(RTData.rtsZoneDeviceCode(iZone))
					iStep = 180

				Next iZone

				iStep = 190
			End If

		Catch ex As Exception
			Common.hsWritelogEx("dalraTo", "Safety", ex.Message)
		End Try
	End Sub

	''' <summary>
	''' Returns 0 outside daylight and otherwise a triangular profile that peaks at solar noon and
	''' falls to 0 at sunrise and sunset; any exception also yields 0.
	''' </summary>
	Private Function AverageETNow() As Single
		Try
			Dim iStep As Integer
			Dim tmCompute, tmSunrise, tmSunset, tmNow As Date
			Dim IPETPeriod As Short
			Dim iPeriod As Short
			Dim nETcd As Single

			'HH:MM:SS for comparisons
			tmSunrise = CDate(CDate(GlobalData.hs.Sunrise()).ToString("HH:mm:ss"))
			tmSunset = CDate(CDate(GlobalData.hs.Sunset()).ToString("HH:mm:ss"))
			tmNow = CDate(Now.ToString("HH:mm:ss"))

			iStep = 50
			If tmNow < tmSunrise Or tmNow > tmSunset Then
				iStep = 60
				AverageETNow = 0

				Exit Function
			End If

			iStep = 80
			IPETPeriod = DateDiff(DateInterval.Minute, tmSunrise, tmSunset)
			iStep = 90
			tmCompute = DateAdd(DateInterval.Minute, IPETPeriod / 2, tmSunrise) 'mid-point between dawn and dusk
			iStep = 100
			' Distance from the midpoint in either direction; e.g. sunrise 06:00 and sunset 18:00
			' give a period of 720 and a midpoint of 12:00, so at 09:00 iPeriod is 180.
			iPeriod = Math.Abs(DateDiff(DateInterval.Minute, tmCompute, tmNow)) 'minutes to be averaged for now
			iStep = 110
			' The month index is zero-based. The monthly figure is divided by 30 for a daily
			' value, then by half the daylight minutes, then multiplied by 60; e.g. 6.0 gives
			' 6/30/360*60 ≈ 0.0333.
			nETcd = RTData.rtnMonthET0(Now.Month - 1) / 30 / (IPETPeriod * 0.5) * 60 'historical avg ETcd per minute this month
			iStep = 120
			' Scale factor is (P - 2d)/P: with P=720 and d=180 it is 0.5, so the example gives
			' about 0.0167; it is 1 at the midpoint and 0 at sunrise or sunset.
			AverageETNow = nETcd * ((IPETPeriod - (iPeriod * 2)) / IPETPeriod)

		Catch ex As Exception
			Common.hsWritelogEx("dalraTo", "AverageETNow", ex.Message)
			AverageETNow = 0
		End Try
	End Function

	''' <summary>
	''' Writes the inhibit reason to the debug log when enabled, then either through TraceMessage
	''' with notify and log both on (stand-alone parent) or to the normal log.
	''' </summary>
	Private Sub NotifyRestriction(ByVal s1 As String)
		Dim s2 As String
		Dim bNotifyDirly As Boolean
		Dim bLogDirectly As Boolean

		s2 = "Sprinklers now inhibited due to: " & s1

		If RTData.rtbDebugLog = True Then
			Common.hsWritelog("dalraTo Debug", "NotifyRestriction " & s2)
		End If
		If RTData.rtbParentIsStandAlone = True Then
			bNotifyDirly = True
			bLogDirectly = True
			Common.TraceMessage(s2, bNotifyDirly, bLogDirectly)
		Else
			Common.hsWritelog("dalraTo", s2)
		End If

	End Sub

	''' <summary>
	''' Returns 2 when the minimum-day rule blocks the zone, which takes precedence over the 1 from
	''' the maximum-day rule; a non-numeric setting (e.g. empty) skips that rule, and an exception
	''' returns 0.
	''' </summary>
	Public Function OtherConsideration(ByVal iZone As Short, ByVal iArea As Short) As Short

		Try

			Dim iStep As Integer = 20
			Dim atnRecord As Date

			' 0 = Pass
			' 1 = Hold Zone, but allow sibling to pass
			' 2 = Hold Area As whole

			OtherConsideration = 0

			iStep = 30
			atnRecord = Now

			iStep = 40
			If IsNumeric(RTData.rstAreaMaxDays(iArea)) = True Then
				iStep = 50
				' Gives 1 when the zone's round-robin flag is set or the days since its last
				' change exceed the area maximum; e.g. a maximum of "5" with the last change 6
				' days ago.
				If RTData.rtbZoneMinDaysRoundRobin(iZone) = True Or Common.DaysBetween(RTData.rtdZoneDeviceLastChange(iZone), atnRecord) > CInt(Val(RTData.rstAreaMaxDays(iArea))) Then
					iStep = 60
					OtherConsideration = 1
					iStep = 70
				End If
				iStep = 80
			End If

			iStep = 90
			If IsNumeric(RTData.rtsAreaMinDays(iArea)) = True Then

				' The minimum-day rule only applies when it is this zone's round-robin turn, or
				' when the area has a round-robin count of 1.
				If RTData.rtiZoneRoundRobinCount(iZone) = RTData.rtiAreaRoundRobinCount(iArea) Or RTData.rtiAreaRoundRobinCount(iArea) = 1 Then

					iStep = 100
					' e.g. a minimum of "3" with the zone last changed 1 day ago blocks the whole
					' area.
					If Common.DaysBetween(RTData.rtdZoneDeviceLastChange(iZone), atnRecord) < CInt(Val(RTData.rtsAreaMinDays(iArea))) Then
						iStep = 110
						' This method only ever sets this shared flag to True; it never clears it.
						RTData.rtbMinDaysBetweenWater = True
						iStep = 120
						If RTData.rtbLogRestrictions = True Then
							iStep = 130
							' The notice is skipped while a site inhibit is active, so only one
							' restriction reason gets reported.
							If bSiteInhibitActive = False Then
								iStep = 140
								RTData.rtiLastRestriction = 10
								iStep = 150
								NotifyRestriction(RTData.rtsStatusDevices(9))
								iStep = 160
								bMinDaysInhibitLastIteration = True
								iStep = 170
							End If
							iStep = 180
						End If
						iStep = 190
						OtherConsideration = 2
						iStep = 200

					End If
					iStep = 210

				End If

			End If
			iStep = 220

		Catch ex As Exception
			Common.hsWritelogEx("dalraTo", "OtherConsideration", ex.Message)
			OtherConsideration = 0
		End Try
	End Function


	''' <summary>
	''' Closes a syring in progress: state 1 becomes 2 (completed), and the manual duration goes
	''' back to the zone default; states 0, 2 and 3 are left untouched.
	''' </summary>
	Private Sub SyringOff(ByVal iZone As Short)
		Dim iStep As Integer

		Try
			iStep = 20
			If RTData.rtiZoneSyringDone(iZone) = 1 Then
				iStep = 30
				If RTData.rtbDebugLog = True Then
					iStep = 40
					Common.hsWritelog("dalraTo Debug", "SyringOff Zone=" & iZone)
					iStep = 50
				End If

				iStep = 60
				RTData.rtiZoneSyringDone(iZone) = 2 'mark as completed
				iStep = 70
				RTData.rtiZoneManualDuration(iZone) = RTData.rtiZoneManualDurationDefault(iZone) 'go back to sprinkler default value
				iStep = 80
			End If

		Catch ex As Exception
			Common.hsWritelogEx("dalraTo", "SyringOff", ex.Message)
		End Try
	End Sub

	''' <summary>
	''' Decides from the mode (time, temperature or ET) whether syring should fire, then starts it
	''' once per zone: only zones still at state 0 are acted on, so repeated calls while the
	''' condition stays true do not restart a zone.
	''' </summary>
	Private Sub SetSyring()
		Dim iStep As Integer
		Dim bSyringTrigger As Boolean
		Dim iZone As Short
		Dim sSyringState As String

		Try

			iStep = 20
			bSyringTrigger = False
			iStep = 30
			If RTData.rtiSyringMode = RTData.rtiSYRING_DISABLE Then 'mode is off
				iStep = 40
				Exit Sub
			End If

			iStep = 60
			If RTData.rtiSyringMode = RTData.rtiSYRING_TIME Then 'time
				iStep = 70
				' With the time mode, the trigger stays true for every call after rtdSyringTime
				' has passed.
				If Now > RTData.rtdSyringTime Then 'time has arrived
					iStep = 80
					bSyringTrigger = True
					iStep = 90
				End If
				iStep = 100
			ElseIf RTData.rtiSyringMode = RTData.rtiSYRING_TEMP Then 'Temperature
				iStep = 110
				If RTData.rtiTemperature > RTData.rtiSyringTemp Then
					iStep = 120
					bSyringTrigger = True
					iStep = 130
				End If
				iStep = 140
			ElseIf RTData.rtiSyringMode = RTData.rtiSYRING_ET Then 'ET
				iStep = 150
				If RTData.rtnET > RTData.rtnSyringET Then
					iStep = 160
					bSyringTrigger = True
					iStep = 170
				End If
				iStep = 180
			End If

			iStep = 190
			sSyringState = "" 'for debugging
			iStep = 200
			If bSyringTrigger = True Then
				iStep = 210
				For iZone = 0 To RTData.rtiZoneUbound

					iStep = 220
					' Collects the states from before this pass, comma-prefixed, and only for the
					' debug line at the end.
					sSyringState = sSyringState & "," & RTData.rtiZoneSyringDone(iZone)

					iStep = 230
					If RTData.rtiZoneSyringDone(iZone) = 0 Then 'zone has not syringed since trigger
						iStep = 240
						' Minutes plus seconds must be positive and the zone must not be
						' auto-disabled; otherwise the zone is marked 3 so it is never picked up
						' again.
						If RTData.rtiZoneSyringDuration(iZone) + RTData.rtiZoneSyringDurationSeconds(iZone) > 0 And RTData.rtbZoneAutoDisable(iZone) = False Then 'this zone wants to syring today
							iStep = 250
							If RTData.rtbZoneManualEnable(iZone) = True Then 'manual is already running
								iStep = 260
								RTData.rtiZoneSyringDone(iZone) = 3 'flag it as not required because it is already running as a manual
								iStep = 270
							Else
								iStep = 280
								' Set to 1 before starting, so SyringOff can later move it to 2
								' and restore the default duration.
								RTData.rtiZoneSyringDone(iZone) = 1 'in process (By marking it done now.  This avoids MCSRTRSE from completely ending it, too soon, if resources not available in a group.)
								iStep = 290
								' Syring durations are placed in the manual fields, and enabling
								' manual then hands the run to CheckManualControl.
								RTData.rtiZoneManualDuration(iZone) = RTData.rtiZoneSyringDuration(iZone) 'set sprinklers duration
								iStep = 300
								RTData.rtiZoneManualDurationSeconds(iZone) = RTData.rtiZoneSyringDurationSeconds(iZone)
								iStep = 310
								RTData.rtbZoneManualEnable(iZone) = True 'turn it on
								iStep = 320
								RTData.rtbZoneManualFailed(iZone) = False
								iStep = 330
								CheckManualControl(iZone)
								iStep = 340
							End If
							iStep = 350
						Else
							iStep = 360
							RTData.rtiZoneSyringDone(iZone) = 3 'flag it as done so branelorRTST does not attempt to end it.
							iStep = 370
						End If
						iStep = 380

					End If
					iStep = 390

				Next iZone

				iStep = 400

			End If
			iStep = 410
			If RTData.rtbDebugLog = True Then
				iStep = 420
				Common.hsWritelog("dalraTo Debug", "SetSyringing Trigger= " & bSyringTrigger & ",State=" & sSyringState & ", Temp=" & RTData.rtiTemperature & " .vs " & RTData.rtiSyringTemp & ", Time=" & RTData.rtdSyringTime)
				iStep = 430
			End If

		Catch ex As Exception
			Common.hsWritelogEx("dalraTo", "SetSyring", ex.Message)
		End Try
	End Sub


	''' <summary>
	''' True only for areas whose round-robin count exceeds 1: immediately when bDelay is set, or
	''' otherwise when some enabled zone of the area, at a positive count other than the area's
	''' current one, has a nonzero duration in the last valid time slot.
	''' </summary>
	Private Function RoundRobinActive(ByVal iArea As Short, ByVal bDelay As Boolean) As Boolean
		'does BRANELOR or RR actually have plans to run today?

		'also applies to Drop to Zero

		Try
			Dim iStep As Integer = 20
			Dim iZone As Short
			Dim iTimeSlot As Integer
			Dim bX As Boolean

			RoundRobinActive = False

			iStep = 30
			' A count of 0 or 1 means the area is not rotating, so False is returned.
			If RTData.rtiAreaRoundRobinCount(iArea) > 1 Then 'RR must be active

				If bDelay = True Then
					RoundRobinActive = True
				Else
					iStep = 40
					For iZone = 0 To RTData.rtiZoneUbound

						iStep = 50
						If RTData.rtiZoneArea(iZone) = iArea Then
							iStep = 60
							If RTData.rtbZoneAutoDisable(iZone) = False Then
								iStep = 70
								If RTData.rtiZoneRoundRobinCount(iZone) > 0 Then
									iStep = 80
									If RTData.rtiZoneRoundRobinCount(iZone) <> RTData.rtiAreaRoundRobinCount(iArea) Then
										'not my turn, is my sibling water today

										'test for carryover to next day instead of current days defaults
										iTimeSlot = Rain8Module.LastValidTimeSlot(iArea)
										iStep = 90
										' Minutes plus seconds for that slot, scaled by the area's
										' next-start duration factor; a zero factor or a zero
										' duration makes bX False.
										bX = (RTData.rtiZoneDurationMonth(iTimeSlot, iZone) + RTData.rtiZoneDurationMonthSeconds(iTimeSlot, iZone)) * RTData.rtnAreaNextStartDuration(iArea) > 0
										If bX = True Then
											iStep = 100
											RoundRobinActive = True
											iStep = 110
											Exit For
										End If
										iStep = 130
									End If
									iStep = 140
								End If
								iStep = 150

							End If
							iStep = 160
						End If
						iStep = 170

					Next iZone

				End If
				iStep = 180
			End If

			iStep = 190

		Catch ex As Exception
			Common.hsWritelogEx("dalraTo", "RoundRobinActive", ex.Message)
			RoundRobinActive = False
		End Try
	End Function

	''' <summary>
	''' Compares the area's next start, in minutes since midnight, with the current minute and
	''' returns True once that start is reached.
	''' </summary>
	Public Function ValidStartTime(ByVal iArea As Short, Optional ByVal bEndOfDayIsValid As Boolean = False) As Boolean

		Dim iStartHereTonight As Integer

		If RTData.rtbNotificationOfAreaStarting = False Then
			' When area-start notification is off, the start is moved earlier by rtiNotifyMinutes;
			' e.g. 1320 (22:00) with 15 gives 1305, so at 21:50 (1310) the result is True.
			iStartHereTonight = RTData.rtiAreaNextStartTime(iArea) - RTData.rtiNotifyMinutes
		Else
			iStartHereTonight = RTData.rtiAreaNextStartTime(iArea)
		End If

		' A start past 1440 lies beyond today, and it is treated as valid only when the caller
		' passes bEndOfDayIsValid.
		If iStartHereTonight > 1440 And bEndOfDayIsValid = True Then
			ValidStartTime = True
		Else
			ValidStartTime = (iStartHereTonight <= (Now.Hour * 60) + Now.Minute)
			If ValidStartTime = False Then
				' For the calculated or measured strategies, a start not yet reached can still be
				' valid unless the next-time option holds it back.
				If RTData.rtiAreaControlStrategy(iArea) = RTData.rtiCALCULATED Or RTData.rtiAreaControlStrategy(iArea) = RTData.rtiMEASURED Then 'BRANELOR4 or BRANELOR3
					If RTData.rtbAreaStartNextTimeOption(iArea) = True And RTData.rtiAreaDelayedETStartState(iArea) <> 2 And RoundRobinActive(iArea, bAreaDelay(iArea)) = False Then
						ValidStartTime = False
					Else
						' Valid as long as the area's first configured start time falls inside the
						' day.
						ValidStartTime = RTData.rtiAreaStartTime(iArea, 0) < 1440
					End If
				End If
			End If
		End If

	End Function

	''' <summary>
	''' Writes the message once, and only if at least one zone with a device code belongs to the
	''' area.
	''' </summary>
	Private Sub DebugFilter(ByVal iArea As Short, ByVal sMessage As String)
		Dim iZone As Short

		For iZone = 0 To RTData.rtiZoneUbound
			If RTData.rtsZoneDeviceCode(iZone) <> "" And RTData.rtiZoneArea(iZone) = iArea Then
				Common.hsWritelog("dalraTo Debug", sMessage)
				Exit Sub
			End If
		Next iZone

	End Sub

	''' <summary>
	''' Marks zones whose missed watering should be carried over, judged against yesterday's date,
	''' and ORs them into rtbCarryover; any restriction or forecast bypass leaves every flag False.
	''' </summary>
	Private Sub FindCarryoverZones()

		Try
			Dim iStep As Integer = 20
			Dim bBypass As Boolean
			Dim iArea, iZone, iTimeSlot As Short
			Dim nForecast As Single
			Dim s1 As String
			Dim atnRecord As Date
			Dim iWeekday As Short

			bBypass = False
			iStep = 30
			s1 = ""

			iStep = 40
			atnRecord = DateAdd(DateInterval.Day, -1, Now) 'this code is run after midnight still working on the evening of the day before.
			iStep = 50
			' Sunday-based weekday minus 1 gives 0 for Sunday to 6 for Saturday, which indexes
			' rtbAreaDontDayofWeek and rtbAreaDayOfWeek.
			iWeekday = Weekday(atnRecord, FirstDayOfWeek.Sunday) - 1
			iStep = 60
			If RTData.rtbAreaDontDayofWeek(iWeekday) = True Then 'Don't water on (Day of the Week) Restriction
				iStep = 70
				bBypass = True
				iStep = 80
			End If
			iStep = 90
			If atnRecord.Day Mod 2 = 0 Then 'day is even
				iStep = 100
				If RTData.rtbDontEvenDays = True Then
					iStep = 110
					bBypass = True
					iStep = 120
				End If
				iStep = 130
			Else
				iStep = 140
				If RTData.rtbDontOddDays = True Then
					iStep = 150
					bBypass = True
					iStep = 160
				End If
				iStep = 170
			End If
			iStep = 180
			If RTData.rtbForecastWithin = True Then
				iStep = 190
				' The forecast value is compared against the rtnForecastForInchesNext threshold,
				' and exceeding it bypasses every carryover.
				nForecast = Database.ForecastedRainProbability(0, RTData.rtiForecastWithinDays)
				iStep = 200
				If nForecast > RTData.rtnForecastForInchesNext Then
					iStep = 210
					bBypass = True
					iStep = 220
				End If
				iStep = 230
			End If
			iStep = 240
			If RTData.rtbForecastWithinLast = True Then
				iStep = 250
				If Database.ForecastedOldRain(RTData.rtiForecastWithinLastDays) > RTData.rtnForecastForInchesPrior Then
					'the goal is to estimate the rain that fell after yesterday
					'"rain in the last 2 days measured at midnight" - "rain in the last 3 days measured at midnight" that is within the first day
					iStep = 260
					bBypass = True
					iStep = 270
				End If
				iStep = 280
			End If
			iStep = 290
			If RTData.rtbForecastWithinToday = True Then 'todays rain
				iStep = 300
				' The rain sensor's current reading goes through ASPInit.InternationalDecimal
				' before it is compared with today's threshold.
				If ASPInit.InternationalDecimal(RTData.rtoRainSensor.Current) > RTData.rtnForecastForInchesToday Then
					iStep = 310
					bBypass = True
					iStep = 320
				End If
				iStep = 330
			End If
			iStep = 340
			If RTData.rtbNotInSeason = True Then
				iStep = 350
				bBypass = True
				iStep = 360
			End If
			iStep = 370
			RTData.rtbCarryover = False
			iStep = 380
			For iZone = 0 To RTData.rtiZoneUbound
				iStep = 390
				RTData.rtbZoneCarryover(iZone) = False
				iStep = 400
				' Only version 2 evaluates carryover; for other versions, and when bypassed, every
				' zone flag stays False and the time slot is not reset.
				If RTData.rtiVersion = 2 Then
					iStep = 410
					If bBypass = False Then
						iStep = 420
						iArea = RTData.rtiZoneArea(iZone)
						iStep = 430
						RTData.rtbZoneCarryover(iZone) = False
						iStep = 440
						RTData.rtiZoneCarryoverTimeSlot(iZone) = 0
						iStep = 450
						' Only areas 0 to 7 are considered; zones with another area value are
						' skipped.
						If iArea >= 0 And iArea <= 7 Then
							iStep = 460
							' Carryover is blocked while the device at rtsHouseCode & 22 is on,
							' unless the area allows the tomorrow inhibit.
							If GlobalData.hs.isOn(RTData.rtsHouseCode & 22) = False Or RTData.rtbAreaAllowTomorrowInhibit(iArea) = True Then
								iStep = 470
								If RTData.rtbAreaCarryover(iArea) = True Then
									iStep = 480
									iTimeSlot = Rain8Module.LastValidTimeSlot(iArea)
									iStep = 490
									RTData.rtiZoneCarryoverTimeSlot(iZone) = iTimeSlot
									iStep = 500
									If RTData.rtbDebugLog = True Then
										iStep = 510
										Common.hsWritelog("dalraTo Debug", "Carryover Detail iTimeSlot= " & iTimeSlot & ", rtiZoneRoundRobinCount(" & iZone & ")=" & RTData.rtiZoneRoundRobinCount(iZone) & ", rtiAreaRoundRobinCount(" & iArea & ")=" & RTData.rtiAreaRoundRobinCount(iArea) & ", rtiZoneDurationMonth(" & iTimeSlot & ", iZone)=" & RTData.rtiZoneDurationMonth(iTimeSlot, iZone) & ", rtnAreaNextStartDuration(iArea)=" & RTData.rtnAreaNextStartDuration(iArea))
										iStep = 520
									End If

									iStep = 530
									' A zone whose round-robin count is below the area's qualifies
									' on duration and enabled state alone, with no strategy or
									' watered-today check; e.g. zone count 1 in an area at 2.
									If RTData.rtiZoneRoundRobinCount(iZone) < RTData.rtiAreaRoundRobinCount(iArea) Then 'lowest count has precedence, even if others are carryover urgent
										iStep = 540
										RTData.rtbZoneCarryover(iZone) = (RTData.rtbZoneAutoDisable(iZone) = False) And ((RTData.rtiZoneDurationMonth(iTimeSlot, iZone) + RTData.rtiZoneDurationMonthSeconds(iTimeSlot, iZone)) * RTData.rtnAreaNextStartDuration(iArea)) > 0
										iStep = 550
									ElseIf RTData.rtiAreaControlStrategy(iArea) = RTData.rtiDAYOFWEEK Then 'day of week
										iStep = 560
										' The day-of-week strategy also requires the area to be
										' scheduled on yesterday's weekday and the zone not to
										' have watered today.
										RTData.rtbZoneCarryover(iZone) = RTData.rtbAreaDayOfWeek(iArea, iWeekday) And (RTData.rtbZoneAutoDisable(iZone) = False) And (RTData.rtbZoneWateredToday(iZone) = False) And ((RTData.rtiZoneDurationMonth(iTimeSlot, iZone) + RTData.rtiZoneDurationMonthSeconds(iTimeSlot, iZone)) * RTData.rtnAreaNextStartDuration(iArea)) > 0
										iStep = 570
									ElseIf RTData.rtiAreaControlStrategy(iArea) = RTData.rtiEVENODD Then ' Even/Odd
										iStep = 580
										' Yesterday's day parity must match the area's even/odd
										' setting; e.g. on the 14th only areas set to even days
										' qualify.
										If atnRecord.Day Mod 2 = 0 Then

											iStep = 590
											If RTData.rtbAreaEvenDays(iArea) = True Then
												iStep = 600
												RTData.rtbZoneCarryover(iZone) = (RTData.rtbZoneAutoDisable(iZone) = False) And (RTData.rtbZoneWateredToday(iZone) = False) And ((RTData.rtiZoneDurationMonth(iTimeSlot, iZone) + RTData.rtiZoneDurationMonthSeconds(iTimeSlot, iZone)) * RTData.rtnAreaNextStartDuration(iArea)) > 0
												iStep = 610
											End If
											iStep = 620
										Else
											iStep = 630
											If RTData.rtbAreaEvenDays(iArea) = False Then
												iStep = 640
												RTData.rtbZoneCarryover(iZone) = (RTData.rtbZoneAutoDisable(iZone) = False) And (RTData.rtbZoneWateredToday(iZone) = False) And ((RTData.rtiZoneDurationMonth(iTimeSlot, iZone) + RTData.rtiZoneDurationMonthSeconds(iTimeSlot, iZone)) * RTData.rtnAreaNextStartDuration(iArea)) > 0
												iStep = 650
											End If
											iStep = 660
										End If
										iStep = 670
									ElseIf RTData.rtiAreaControlStrategy(iArea) = RTData.rtiINTERVAL Then 'interval days
										iStep = 680
										' The interval strategy qualifies only when the area's
										' interval day count is 0.
										If RTData.rtiAreaIntervalDaysCount(iArea) = 0 Then 'interval day
											iStep = 690
											RTData.rtbZoneCarryover(iZone) = (RTData.rtbZoneAutoDisable(iZone) = False) And (RTData.rtbZoneWateredToday(iZone) = False) And ((RTData.rtiZoneDurationMonth(iTimeSlot, iZone) + RTData.rtiZoneDurationMonthSeconds(iTimeSlot, iZone)) * RTData.rtnAreaNextStartDuration(iArea)) > 0
											iStep = 700
										End If
										iStep = 710
									End If
									iStep = 720
									RTData.rtbCarryover = RTData.rtbCarryover Or RTData.rtbZoneCarryover(iZone)
									iStep = 730
									' Zones skipped by the earlier gates add no entry, so the
									' debug list can be shorter than the zone count.
									s1 = s1 & "," & RTData.rtbZoneCarryover(iZone)
									iStep = 740
								End If
								iStep = 750
							End If
							iStep = 760
						End If
						iStep = 770
					End If
					iStep = 780
				End If
				iStep = 790
			Next iZone

			iStep = 800
			If RTData.rtbDebugLog = True Then
				iStep = 810
				Common.hsWritelog("dalraTo Debug", "Carryover= " & s1)
				iStep = 820

			End If

		Catch ex As Exception
			Common.hsWritelogEx("dalraTo", "FindCarryoverZones", ex.Message)
		End Try
	End Sub

	''' <summary>
	''' Rolls a device string's leading relative day back by one day: "Today" becomes "Yesterday",
	''' and "Yesterday" becomes the textual day from two days ago.
	''' </summary>
	Private Sub FixRelativeDate(ByVal sDevice As String)
		Dim iFirstWord As Integer
		Dim s1, s2, s3, s4 As String

		Try
			Dim iStep As Integer = 20
			s1 = Common.StripHTML(GlobalData.hs.DeviceString(RTData.rtsHouseCode & sDevice))
			iStep = 30
			iFirstWord = InStr(s1, " ")
			iStep = 40
			' A string without a space is left untouched and is not saved.
			If iFirstWord > 0 Then
				iStep = 50
				s3 = Trim(s1.Substring(0, iFirstWord - 1))
				iStep = 60
				s2 = s3
				If s3 > "" Then
					s4 = s3.ToUpper
				Else
					s4 = ""
				End If
				iStep = 70
				' Matching is case-insensitive through s4; any other first word keeps s2 equal to
				' s3, so the string is written back unchanged but still saved.
				If s4 = "TODAY" Then
					iStep = 80
					s2 = "Yesterday"
					iStep = 90
				ElseIf s4 = "YESTERDAY" Then
					iStep = 100
					s2 = Rain8Module.TextualDay(DateAdd(DateInterval.Day, -2, Now))
					iStep = 110
				End If
				iStep = 120
				' Replace substitutes every occurrence of the first word in the device string, not
				' just the leading one.
				GlobalData.hs.SetDeviceString(RTData.rtsHouseCode & sDevice, Replace(GlobalData.hs.DeviceString(RTData.rtsHouseCode & sDevice), s3, s2))
				iStep = 130
				Database.SaveDeviceToDB(RTData.rtsHouseCode & sDevice)
				iStep = 140
			End If

		Catch ex As Exception
			Common.hsWritelogEx("dalraTo", "FixRelativeDate", ex.Message)
		End Try
	End Sub

End Class
