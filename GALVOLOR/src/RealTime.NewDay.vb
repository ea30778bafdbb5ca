' Handles the daily rollover and the choice of each area's next start slot for autonomous
' watering. EvaluateNewDay does its work only when the day of month changes from rtiPriorDay. It
' then saves the new day, loads an optional MMDD-keyed alternate ini, clears the per-zone and
' per-area daily counters, and recomputes durations and start times. It then calls
' AdvanceToNextTimeSlot(True). AdvanceToNextTimeSlot walks each area's 24 start slots, measured in
' minutes since midnight, and sets rtiAreaNextStartTime, rtiAreaTimeSlot and
' rtnAreaNextStartDuration. Both methods work on the class's shared rt* arrays, and each logs an
' exception's message and returns instead of rethrowing.
Option Strict Off
Option Explicit On
Partial Friend Class RealTime
	
#Region "   Evaluate New Day"
	
	''' <summary>
	''' Order matters here. FindCarryoverZones runs before the zone loop that reads
	''' rtbZoneCarryover. ComputeStartTimes runs before the area loop that copies slot 0.
	''' rtiZoneMaxCycles is reset before AdvanceToNextTimeSlot(True), which compares it against
	''' rtiMaxCycles.
	''' </summary>
	Private Sub EvaluateNewDay()
		
		'   Purpose:    To evaluate things that happen once per day
		
		'   Input:      None
		
		'   Output:     Fields that control autonomous watering
		
		Dim iTest As Integer
		Dim dSunrise As DateTime
		Dim iMinutes As Integer
		Dim iToday As Short
		Dim Z As Short, iArea As Short
		Dim sZoneDone As String
		Dim sAltIniName As String
		Dim sMonth As String
		Dim sDay As String
		Dim sDevice As String
		Dim nWater As Double
		Dim sSyringText As String
		
		Try
			
			' iTest is stepped before each call as a progress marker.
			iTest = 20
			' Despite its name, dSunrise is midnight of the current date.
			dSunrise = New DateTime(Now.Year, Now.Month, Now.Day)
			
			iTest = 30
			
			iTest = 40
			iMinutes = DateDiff(DateInterval.Minute, dSunrise, rtdSunriseTime)
			iTest = 50
			iToday = dToday.Day
			iTest = 60
			' Only the day number is compared. Because rtiPriorDay is saved to the state ini
			' below, a restart later on the same day does not repeat the rollover.
			If iToday <> rtiPriorDay Then
				If tsoEcho Is Nothing Then
				Else
					tsoEcho.Clear()
					EchoText("New Day")
				End If
				'           Check whether a new speciality control file is indicated
				sMonth = "0" & dToday.Month
				sDay = "0" & iToday
				iTest = 70
				' The default "" means no alternate file is scheduled for today, and any double
				' quotes around the file name are stripped.
				sAltIniName = Replace(hs.GetIniSetting("SCHEDULE", sMonth.Substring(sMonth.Length - 2) & sDay.Substring(sDay.Length - 2), "", "dalraTo_Config.ini"), Chr(34), "")
				iTest = 80
				If sAltIniName <> "" Then
					iTest = 90
					LoadAlternateIni(sAltIniName)
					iTest = 100
				End If
				iTest = 110
				' A new debug log is opened once per day here.
				OpenDebugLogFile() ' start new log once per day
				iTest = 120
				rtiPriorDay = iToday
				iTest = 130
				' The day is stored quoted and the cache is flushed, so the value survives a
				' restart.
				hs.SaveIniSetting("Sprinklers", "PriorDay", Chr(34) & iToday & Chr(34), "dalraTo_State.ini")
				hs.FlushIniCache()
				iTest = 140
				' Sunrise and sunset are recomputed for the new date, passing the current
				' daylight-saving flag.
				hs.ComputeSunriseAndSunset(rtnLatitude, rtnLongitude, rtiGMToffset, TimeZoneNet.IsDaylightSavingsTime())
				iTest = 150
				FindCarryoverZones()
				iTest = 160
				bPreviousCarryover = rtbCarryover
				iTest = 170
				' With rtiVersion 0, the wind, prior-rain and 30-day moisture steps are skipped.
				If rtiVersion = 0 Then
					iTest = 180
				Else
					iTest = 190
					DeleteOldWind()
					iTest = 200
					PopulatePriorRain()
					iTest = 210
					Compute30DayMoistureRate()
					iTest = 220
				End If
				iTest = 230
				' sZoneDone collects a comma-prefixed list of carryover zone device codes.
				' Substring(1) later drops the leading comma, so ",A1,A3" is logged as "A1,A3".
				sZoneDone = ""
				iTest = 240
				For Z = 0 To rtiZoneUbound
					iTest = 250
					If rtbZoneCarryover(Z) Then
						iTest = 260
						sZoneDone = sZoneDone & "," & rtsZoneDeviceCode(Z)
						iTest = 270
					End If
					iTest = 280
					rtbZoneWateredToday(Z) = False
					iTest = 290
					sDevice = rtsZoneDeviceCode(Z)
					iTest = 300
					' A zone device left DISABLED is returned to OFF and saved, so it can run
					' today.
					If hs.DeviceStatus(sDevice) = DeviceStatus.DISABLED Then
						iTest = 310
						hs.SetDeviceStatus(sDevice, DeviceStatus.OFF_)
						iTest = 320
						SaveDeviceToDB(sDevice)
						iTest = 330
					End If
					iTest = 340
					rtnZoneRunTime(Z) = 0
					iTest = 350
					rtbZoneFlowNotified(Z) = False
					iTest = 360
					rtbZoneMinDaysRoundRobin(Z) = False
					rtbZoneStartedToday(Z) = False
					iTest = 370
				Next Z
				iTest = 380
				If sZoneDone <> "" Then
					iTest = 390
					hsWritelog("dalraTo", "Zones " & sZoneDone.Substring(1) & " could not be completed yesterday and will be run at first avaialble time today")
					iTest = 400
				End If
				iTest = 410
				ComputeThisMonthsDurations()
				iTest = 420
				' 12 * 60 = 720 minutes, which is noon.
				rtnMaxLightIndex = SolarIndex("Max", 12 * 60)
				iTest = 430
				iTest = 440
				FormatHTML(22, "", hs.isOn(rtsHouseCode & 92))
				iTest = 450
				rtnMaxDailyET = ETMaxDailyET(rtiETDontDays)
				iTest = 460
				ComputeStartTimes()
				iTest = 470
				For iArea = 0 To rtiAreaUbound
					iTest = 480
					rtiAreaNextStartTime(iArea) = rtiAreaStartTime(iArea, 0)
					iTest = 490
					rtiAreaTimeSlot(iArea) = 0
					iTest = 500
					' Each area starts at slot 0, with its duration scaled by rtnDurationFactor.
					rtnAreaNextStartDuration(iArea) = rtnAreaDurationTime(iArea, 0) * rtnDurationFactor
					iTest = 510
					rtbAreaCycleActive(iArea) = False
					iTest = 520
					rtiAreaDelayedETStartState(iArea) = 0
					iTest = 530
				Next iArea
				iTest = 540
				sZoneDone = ""
				iTest = 550
				sSyringText = ""
				iTest = 560
				For Z = 0 To rtiZoneUbound
					iTest = 570
					iArea = rtiZoneArea(Z)
					iTest = 580
					rtiZoneSyringDone(Z) = 0
					iTest = 590
					' Zones in areas 0 to 7 take the area's round-robin count, except carryover
					' zones, which keep theirs. Any other area value, for example -1, gets a count
					' of 1.
					If iArea >= 0 And iArea < 8 Then
						iTest = 600
						If rtbZoneCarryover(Z) = False Then
							iTest = 610
							rtiZoneRoundRobinCount(Z) = rtiAreaRoundRobinCount(iArea)
							iTest = 620
							rtdAreaMasterRoundRobinTime(iArea) = Now
							iTest = 630
							rtdAreaMasterInterZoneTime(iArea) = Now
							iTest = 640
						End If
						iTest = 650
					Else
						iTest = 660
						rtiZoneRoundRobinCount(Z) = 1
						iTest = 670
					End If
					iTest = 680
					' sZoneDone is reused here as a debug list of rtiZoneSyringDone values, each
					' just set to 0.
					sZoneDone = sZoneDone & "," & rtiZoneSyringDone(Z)
					iTest = 690
					sSyringText = sSyringText & "," & rtiZoneSyringDuration(Z)
					iTest = 700
				Next Z
				iTest = 710
				' The syringe time is midnight today plus the number of minutes SunriseOffset
				' returns for rtsSringTime.
				rtdSyringTime = DateAdd(DateInterval.Minute, SunriseOffset(rtsSringTime, 0), New DateTime(Now.Year, Now.Month, Now.Day))
				iTest = 720
				If rtbDebugLog Then
					iTest = 730
					hsWritelog("dalraTo Debug", "Syringing New Day, Time=" & rtdSyringTime & sZoneDone)
					iTest = 740
					hsWritelog("dalraTo Debug", "Syringing Durations=" & sSyringText.Substring(1))
					iTest = 750
				End If
				iTest = 760
				' Cycle limits are restored before the slot search, which treats rtiZoneMaxCycles
				' = rtiMaxCycles as a zone not yet started.
				For Z = 0 To rtiZoneUbound
					iTest = 790
					rtiZoneMaxCycles(Z) = rtiMaxCycles
					iTest = 800
				Next Z
				' True selects first-available-time mode and skips the per-zone "still needs
				' water" check.
				AdvanceToNextTimeSlot(True)
				iTest = 770
				StartTomorrow()
				iTest = 780
				iTest = 810
				If rtbDailySafety Then
					iTest = 820
					Safety(True)
					iTest = 830
				End If
				iTest = 840
				ExpectedRain()
				iTest = 850
				For iArea = 0 To rtiAreaUbound
					iTest = 860
					' Every area's pump is switched off at rollover.
					Pump("off", iArea)
					iTest = 870
					If rtiAreaIntervalDays(iArea) = 1 Then
						iTest = 880
						rtiAreaIntervalDaysCount(iArea) = 0
						iTest = 890
					Else
						iTest = 900
						' This gives the days left until the area's next interval day. With an
						' interval of 3 and a start 10 days ago, 10 Mod 3 = 1 and (3 - 1) Mod 3 =
						' 2. With a start 9 days ago the result is (3 - 0) Mod 3 = 0, a watering
						' day. The outer Mod turns a full interval into 0.
						rtiAreaIntervalDaysCount(iArea) = (rtiAreaIntervalDays(iArea) - (Math.Abs(DateDiff(DateInterval.Day, rtdAreaIntervalStart(iArea), Now)) Mod rtiAreaIntervalDays(iArea))) Mod rtiAreaIntervalDays(iArea)
						iTest = 910
					End If
					iTest = 920
				Next iArea
				iTest = 930
				If rtiVersion = 0 Then
					iTest = 940
				Else
					iTest = 950
					FormatHTML(82, "0.00", False)
					iTest = 960
					FixRelativeDate(87)
					iTest = 970
					FixRelativeDate(88)
					iTest = 980
				End If
				iTest = 990
				' The daily use accumulators are cleared after the scheduling steps above.
				For Z = 0 To rtiZoneUbound
					iTest = 1000
					rtiZoneFertUseToday(Z) = 0
					iTest = 1010
					rtiZoneWaterUseToday(Z) = 0
					iTest = 1020
					rtiZoneWaterUseHour(Z) = 0
					iTest = 1030
					rtbZoneFlowNotified(Z) = False
					iTest = 1040
				Next Z
				iTest = 1050
				For iArea = 0 To rtiAreaUbound
					iTest = 1060
					rtbAreaWaterMeterNotified(iArea) = False
					iTest = 1070
					' The meter reading taken now becomes the midnight baseline for measuring
					' today's water use.
					rtiAreaWaterMeterAtMidnight(iArea) = MeasureWater(iArea)
					rtiAreaFert(iArea) = 0
					iTest = 1080
				Next iArea
				iTest = 1090
				rtbSiteWaterMeterNotified = False
				CheckZoneWaterUse()
				SaveState()
				' A maximum of 0 or less disables trimming. Otherwise trimming brings the folder
				' down to 75% of the maximum: with a maximum of 100 and a size of 130, it asks
				' DeleteDebugByAge to remove 130 - 75 = 55.
				nWater = GetFolderSize(rtsDebugFolder)
				If rtnMaxDebugSize < nWater And rtnMaxDebugSize > 0 Then
					DeleteDebugByAge(nWater - rtnMaxDebugSize * 0.75)
				End If
				AvailableVersion()
				' This happens only when stand-alone, with daily restart set, and at exactly
				' 00:00. The method spawns a restart, sets rtbExit and then sleeps forever, so
				' this call never returns.
				If rtbParentIsStandAlone And rtbDailyRestart And Now.Hour = 0 And Now.Minute = 0 Then
					StopRestart()
					SpawnRestart()
					rtbExit = True
					While True
						Threading.Thread.Sleep(100)
					End While
				End If
				iTest = 1120
			End If
			
		Catch excep As Exception
			' If an exception occurs, the remaining steps are skipped for the day. rtiPriorDay may
			' already hold today, so the rollover is not retried.
			iTest = 1140
			hsWritelogEx("dalraTo", "EvaluateNewDay", excep.Message)
		End Try
		
	End Sub
	
#End Region
	
#Region "   Advance to Next Time Slot"
	
	''' <summary>
	''' Does nothing while Override is set. For each area it first decides whether the area is
	''' finished. In non-first mode, an area is finished only if none of its enabled zones still
	''' needs water. A finished area is reset to slot 0, and its slots 0 to 23 are scanned for the
	''' first start time not yet past. Each slot already past is recorded as it goes, so if none
	''' remain, slot 23 stays selected.
	''' </summary>
	Public Sub AdvanceToNextTimeSlot(Optional ByVal bSetFirstAvailableTime As Boolean = False)
		
		'   Purpose:    To advance autonomous watering to next time slot
		
		'   Inputs:     bSetFirstAvailableTime      True if first call following daily update
		'                                           False if after previous zone OFF
		'   Outputs:    Fields that control autonomous watering
		
		Dim bDone As Boolean
		Dim bAreaDone As Boolean
		Dim bAllZones As Boolean
		Dim iTest As Integer
		Dim iStartTime As Integer
		Dim iTimeNow As Integer
		Dim iArea As Short, iZone As Short, iSlot As Short
		Dim bZoneDone As Boolean
		Dim sZeroRequest As String
		
		Try
			
			iTest = 20
			If Override = False Then
				
				iTest = 30
				bDone = False
				iTest = 40
				' The time is taken as minutes since midnight, so 14:35 gives 875.
				iTimeNow = Val(DatePart(DateInterval.Hour, Now)) * 60 + Val(DatePart(DateInterval.Minute, Now))
				iTest = 50
				For iArea = 0 To rtiAreaUbound
					' bFirstCall seeds the slot-0 duration only on the first pass, and is cleared
					' at the end.
					If bFirstCall Then rtnAreaNextStartDuration(iArea) = rtnAreaDurationTime(iArea, 0) * rtnDurationFactor
					iTest = 60
					bAreaDone = True
					iTest = 70
					bAllZones = False
					iTest = 80
					If bSetFirstAvailableTime = False Then
						iTest = 90
						For iZone = 0 To rtiZoneUbound
							iTest = 100
							' A zone keeps its area unfinished if it is not auto-disabled and
							' either has not watered today or has a positive round-robin count
							' that differs from the area's count, when that count exceeds 1.
							If (rtiZoneArea(iZone) = iArea And ((rtbZoneWateredToday(iZone) = False Or ((rtiZoneRoundRobinCount(iZone) > 0 And rtiZoneRoundRobinCount(iZone) <> rtiAreaRoundRobinCount(iArea) And rtiAreaRoundRobinCount(iArea) > 1)))) And rtbZoneAutoDisable(iZone) = False) Then
								iTest = 110
								' bSetFirstAvailableTime is always False in this branch, so this
								' marks the area unfinished.
								bAreaDone = bSetFirstAvailableTime
								iTest = 120
								Exit For
							End If
							iTest = 140
						Next iZone
						iTest = 150
					End If
					iTest = 160
					If rtbDebugLog Then
						iTest = 170
						hsWritelog("dalraTo Debug", "AdvanceToNextTimeSlot " & bSetFirstAvailableTime & ", Area=" & CStr(iArea) & ", bDone=" & bAreaDone)
						iTest = 180
					End If
					iTest = 190
					If bAreaDone Then
						iTest = 200
						bDone = True
						iTest = 210
						' A finished area restarts from slot 0, and its zones' round-robin and
						' inter-zone timers restart from now.
						rtiAreaNextStartTime(iArea) = rtiAreaStartTime(iArea, 0)
						iTest = 220
						rtiAreaTimeSlot(iArea) = 0
						iTest = 230
						rtnAreaNextStartDuration(iArea) = rtnAreaDurationTime(iArea, 0) * rtnDurationFactor
						iTest = 240
						rtiAreaDelayedETStartState(iArea) = 0
						iTest = 250
						For iZone = 0 To rtiZoneUbound
							iTest = 260
							If rtiZoneArea(iZone) = iArea Then
								iTest = 270
								rtiZoneRoundRobinCount(iZone) = rtiAreaRoundRobinCount(iArea)
								iTest = 280
								rtdAreaMasterRoundRobinTime(iArea) = Now
								iTest = 290
								rtiAreaInterZoneDelay(iArea) = 0
								iTest = 300
								rtdAreaMasterInterZoneTime(iArea) = Now
								iTest = 310
								rtbZoneMinDaysRoundRobin(iZone) = False
								iTest = 320
							End If
							iTest = 330
						Next iZone
						iTest = 340
						For iSlot = 0 To 23
							iTest = 350
							' For a measured strategy without the start-next-time option, slot 0
							' starts now, so the scan stops at slot 0 immediately.
							If (rtiAreaControlStrategy(iArea) >= rtiMEASURED And rtbAreaStartNextTimeOption(iArea) = False And iSlot = 0) Then
								iTest = 360
								iStartTime = iTimeNow
								iTest = 370
							Else
								iTest = 380
								iStartTime = rtiAreaStartTime(iArea, iSlot)
								iTest = 390
							End If
							iTest = 400
							' The first slot not yet past ends the scan, via Exit For below.
							If iTimeNow <= iStartTime Then
								iTest = 410
								bAreaDone = True
								iTest = 420
								If rtiAreaControlStrategy(iArea) >= rtiMEASURED And rtbAreaStartNextTimeOption(iArea) = False Then
									iTest = 430
								Else
									iTest = 440
									bAllZones = True
									iTest = 450
									For iZone = 0 To rtiZoneUbound
										iTest = 460
										If rtiZoneArea(iZone) = iArea Then
											iTest = 470
											' A zone counts as done unless this is first-available
											' mode, the slot is in the future, and the zone either
											' still has its full cycles or has run time.
											' Auto-disabled zones always count as done, and
											' bAllZones requires every zone in the area to be
											' done.
											bZoneDone = rtbZoneAutoDisable(iZone) Or Not (bSetFirstAvailableTime And iStartTime > iTimeNow And (rtiMaxCycles = rtiZoneMaxCycles(iZone) Or rtnZoneRunTime(iZone) <> 0))
											iTest = 480
											bAllZones = bAllZones And bZoneDone
											iTest = 490
										End If
										iTest = 500
									Next iZone
									iTest = 510
									' Zones are scanned in reverse, and the slot is committed only
									' when every zone in the area is done.
									For iZone = rtiZoneUbound To 0 Step -1
										iTest = 520
										If rtiZoneArea(iZone) = iArea Then
											iTest = 530
											If rtbDebugLog Then
												iTest = 540
												hsWritelog("dalraTo Debug", "AdvanceToNextTimeSlot Zone=" & iZone & ", iStartTime=" & iStartTime & ", iTimeNow=" & iTimeNow & ",  rtiAreaNextStartTime(iArea)=" & rtiAreaNextStartTime(iArea))
												iTest = 550
											End If
											iTest = 560
											bZoneDone = Not (bSetFirstAvailableTime And iStartTime > iTimeNow And (rtiMaxCycles = rtiZoneMaxCycles(iZone) Or rtnZoneRunTime(iZone) <> 0))
											iTest = 570
											If bZoneDone And bAllZones Then
												iTest = 580
												rtiAreaNextStartTime(iArea) = iStartTime
												iTest = 590
												rtiAreaTimeSlot(iArea) = iSlot
												iTest = 600
												rtnAreaNextStartDuration(iArea) = rtnAreaDurationTime(iArea, iSlot) * rtnDurationFactor
												iTest = 610
												rtiZoneRoundRobinCount(iZone) = rtiAreaRoundRobinCount(iArea)
												iTest = 620
												rtdAreaMasterRoundRobinTime(iArea) = Now
												iTest = 630
												rtiAreaInterZoneDelay(iArea) = 0
												iTest = 640
												rtdAreaMasterInterZoneTime(iArea) = Now
												iTest = 650
												rtbZoneMinDaysRoundRobin(iZone) = False
												iTest = 660
											End If
											iTest = 670
											If rtbDebugLog Then
												iTest = 680
												hsWritelog("dalraTo Debug", "AdvanceToNextTimeSlot rtiAreaNextStartTime(iArea)=" & rtiAreaNextStartTime(iArea) & ", bZoneDoneToday=" & bZoneDone)
												iTest = 690
											End If
											If bSetFirstAvailableTime = False Then
												iTest = 700
												' A next start time of 1500 or more, beyond the 1439
												' minutes of a day's clock, marks the zone as
												' watered today.
												rtbZoneWateredToday(iZone) = rtiAreaNextStartTime(iArea) >= 1500 Or (bZoneDone And iStartTime = 1500)
											End If
											iTest = 710
											' A watered zone has its run time cleared. A zone not
											' yet watered has a DISABLED device returned to OFF so
											' it can still run.
											If rtbZoneWateredToday(iZone) Then
												iTest = 720
												rtnZoneRunTime(iZone) = 0
												iTest = 730
											Else
												iTest = 740
												sZeroRequest = rtsZoneDeviceCode(iZone)
												iTest = 750
												If hs.DeviceStatus(sZeroRequest) = DeviceStatus.DISABLED Then
													iTest = 760
													hs.SetDeviceStatus(sZeroRequest, DeviceStatus.OFF_)
													iTest = 770
													SaveDeviceToDB(sZeroRequest)
													iTest = 780
												End If
												iTest = 790
											End If
											iTest = 800
										End If
										iTest = 810
									Next iZone
									iTest = 820
								End If
								iTest = 830
								Exit For
							End If
							iTest = 850
							' This slot is already past, so it is recorded provisionally and the
							' round-robin and inter-zone delays are reset before trying the next
							' slot.
							rtiAreaNextStartTime(iArea) = iStartTime
							iTest = 860
							rtiAreaTimeSlot(iArea) = iSlot
							iTest = 870
							rtnAreaNextStartDuration(iArea) = rtnAreaDurationTime(iArea, iSlot) * rtnDurationFactor
							iTest = 880
							For iZone = 0 To rtiZoneUbound
								iTest = 890
								If rtiZoneArea(iZone) = iArea Then
									iTest = 900
									rtiZoneRoundRobinCount(iZone) = rtiAreaRoundRobinCount(iArea)
									iTest = 910
									rtiAreaRoundRobinDelay(iArea) = 0
									iTest = 920
									rtdAreaMasterRoundRobinTime(iArea) = Now
									iTest = 930
									rtiAreaInterZoneDelay(iArea) = 0
									iTest = 940
									rtdAreaMasterInterZoneTime(iArea) = Now
									iTest = 950
								End If
								iTest = 960
							Next iZone
							iTest = 970
							iTest = 980
						Next iSlot
						iTest = 990
					End If
					iTest = 1000
				Next iArea
				
				bFirstCall = False
				
				iTest = 1010
			End If
			
		Catch excep As Exception
			iTest = 1030
			' The failure is logged and the rest of the pass is skipped. bFirstCall is not cleared
			' in that case.
			hsWritelogEx("dalraTo", "AdvanceToNextTimeSlot", excep.Message)
			
		End Try
		
	End Sub
	
#End Region
End Class
