' Copies the settings posted from the irrigation areas web form into the "AREA" section of
' dalraTo.ini, and builds the device dropdowns that form uses. AcceptAreaChanges drives the save:
' it clears the section, calls the per-area Accept routines for each area, forces master
' sequencing when master and individual areas are mixed, writes hourly times for measured-strategy
' areas, flushes the ini cache, then saves state and resyncs. AddPulldown works alone, turning the
' in-use device table into an HTML select element.
Option Strict Off
Option Explicit On

Imports System.Math


Partial Module AreaASP

	''' <summary>
	''' Returns a select element named sIniName_iArea whose preselected entry comes from the ini key
	''' sIniName &amp; iArea after ValidateWiringDC. The current selection is always listed. For
	''' iPurpose 1 or 2, other devices are listed only if they have no area (InArea &lt; 0), are not
	''' of module type rtsModuleType(6), and are not already in the fertigation (1) or pump (2)
	''' dictionary. Any other iPurpose lists every device.
	''' </summary>
	Private Function AddPulldown(ByVal iArea As Short, ByVal sIniName As String, ByVal iPurpose As Short) As String

		Dim ix As Integer
		Dim bLocalSorted As Boolean


		Try
			Dim sValue As String
			Dim sSelected As String
			Dim bShow As Boolean
			Dim sResult As String

			' A temporary sorted copy is built only when none exists. bLocalSorted ensures only a
			' copy made here is dropped, on success and in the catch, so a copy built by the
			' caller is reused and kept. Case-insensitive ordering lists options alphabetically;
			' keys differing only by case collapse to one, and the last one wins.
			If SortedRain8InUseDictionary Is Nothing Then
				bLocalSorted = True
				SortedRain8InUseDictionary = New SortedDictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)
				For Each kvpInUse As KeyValuePair(Of String, String) In Rain8InUseDictionary
					SortedRain8InUseDictionary(kvpInUse.Key) = kvpInUse.Value
				Next
			End If

			ix = 20
			sSelected = ""
			ix = 30
			sValue = hs.GetIniSetting("AREA", sIniName & iArea, "", "dalraTo.ini")
			ix = 40
			sSelected = ValidateWiringDC(sValue, True)

			Using sbHTML As New FastString
				ix = 70
				With sbHTML
					ix = 80
					.Add("<select class='formdropdown' name='" & sIniName & "_" & iArea & "' size='1'>")
					ix = 90
					' With nothing saved, a blank option is marked selected so the list does not
					' default to the first device.
					If sSelected = "" Then
						ix = 100
						.Add("<option selected=' '></option>")
						ix = 110
					Else
						ix = 120
						.Add("<option value=' '></option>")
						ix = 130
					End If

					ix = 140
					For Each kvpDevice As KeyValuePair(Of String, String) In SortedRain8InUseDictionary
						ix = 150
						sValue = kvpDevice.Value
						ix = 160
						If kvpDevice.Key = sSelected Then
							ix = 170
							bShow = True
							ix = 180
						Else
							ix = 190
							If iPurpose = 1 Then
								ix = 200
								' Example: a device with InArea = 2 is hidden here unless it is
								' already this field's saved selection.
								bShow = Rain8DeviceDictionary(sValue).InArea < 0 And Not rtoFertDictionary.ContainsKey(sValue) And Not (Rain8DeviceDictionary(sValue).Version = rtsModuleType(6))
								ix = 210
							ElseIf iPurpose = 2 Then
								ix = 220
								bShow = Rain8DeviceDictionary(sValue).InArea < 0 And Not rtoPumpDictionary.ContainsKey(sValue) And Not (Rain8DeviceDictionary(sValue).Version = rtsModuleType(6))
								ix = 230
							Else
								ix = 240
								bShow = True
								ix = 250
							End If
							ix = 260
						End If

						ix = 270
						If bShow Then
							ix = 280
							If kvpDevice.Key = sSelected Then
								ix = 290
								.Add("<option selected='")
								ix = 300
							Else
								ix = 310
								.Add("<option value='")
								ix = 320
							End If
							ix = 330
							' The device key serves as both the attribute value and the visible
							' text.
							.Add(kvpDevice.Key)
							ix = 340
							.Add("'>")
							ix = 350
							.Add(kvpDevice.Key)
							ix = 360
							.Add("</option>")
							ix = 370
						End If
						ix = 380
					Next

					ix = 390
					.Add("</select>")
					If bLocalSorted Then SortedRain8InUseDictionary = Nothing
					sResult = .Value
					.Dispose()
					ix = 400
					Return sResult
				End With
			End Using

		Catch ex As Exception
			' On any failure the page gets an empty string, so the dropdown is simply missing
			' rather than half built.
			ix = 440
			hsWritelogEx("dalraTo", "Area AddPulldown", ex.Message)
			If bLocalSorted Then SortedRain8InUseDictionary = Nothing
			Return ""
		End Try
	End Function

	''' <summary>
	''' Saves the trimmed name exactly as typed, even when empty, then renames the matching device.
	''' The device code is rtsHouseCode followed by 45 + iArea, because + binds tighter than &amp;.
	''' Area 0 uses "45" and area 2 uses "47". Version 0 devices get only the 1-based label ("Area
	''' 3"). Other versions add the name, as in "Area 3 (Front Lawn)". When the name is empty, the
	''' label repeats in the brackets.
	''' </summary>
	Public Sub AcceptAreaName(ByVal oRequest As Object, ByVal iArea As Short)

		Dim ix As Integer


		Try
			Dim sAreaName As String
			Dim sKey As String

			ix = 220

			sKey = "AreaName" & CStr(iArea)
			sAreaName = Trim(hsForm(oRequest, sKey))

			ix = 230
			hs.SaveIniSetting("AREA", "AreaName" & iArea, sAreaName, "dalraTo.ini")

			ix = 250
			If sAreaName = "" Then
				ix = 260
				sAreaName = "Area " & iArea + 1
				ix = 270
			End If

			ix = 280
			Dim iIndex As Integer = hs.DeviceExists(rtsHouseCode & 45 + iArea)
			ix = 290
			If iIndex > -1 Then
				Dim o As Object = hs.GetDevice(iIndex)
				ix = 300
				If rtiVersion = 0 Then
					If HS3 Then
						ix = 310
						'   setting name to one level lower than it really is so that updates later on will
						'   stick the zone name back into the name property.  (crome web UI bug?)
						oHS.Device_Name(o) = "Area " & iArea + 1
					Else
						ix = 311
						o.name = "Area " & iArea + 1
					End If

					ix = 320
				Else
					If HS3 Then
						ix = 330
						oHS.Device_Name(o) = "Area " & iArea + 1 & " (" & sAreaName & ")"
					Else
						ix = 331
						o.name = "Area " & iArea + 1 & " (" & sAreaName & ")"
					End If
					ix = 340
				End If

				ix = 350
			End If

			ix = 360

			ix = 370

			ix = 380
			ix = 390

		Catch ex As Exception
			ix = 470
			hsWritelogEx("dalraTo", "AcceptAreaName", ex.Message)
		End Try
	End Sub

	''' <summary>
	''' The order is fixed. Clearing comes first, then every per-area write, then the
	''' master-sequence override, which must follow the loop because it overwrites Sequence keys the
	''' loop saved. The flush comes before SaveState and ASPIniSync.
	''' </summary>
	Private Sub AcceptAreaChanges(ByVal oRequest As Object)

		Dim ix As Integer


		Try
			Dim bMasterSequence(7) As Boolean
			Dim iA2, iA As Short
			Dim sSeq As String
			Dim bMySeq As Boolean
			Dim bOtherSeq As Boolean
			Dim sTimeZone As String

			ix = 20

			bMySeq = False
			ix = 30
			bOtherSeq = False
			ix = 40
			bTimePassedChanged = False

			ix = 50
			' Clearing the whole section means any AREA key not rewritten during this pass is
			' lost.
			hs.ClearINISection("AREA", "dalraTo.ini")

			ix = 60
			' Sequence values: empty is ignored, "0" means master sequence, "3" stays out of both
			' groups, and anything else counts as individual.
			For iA = 0 To rtiAreaUbound
				ix = 70
				sSeq = hsForm(oRequest, "rtSEQUENCE_" & iA)
				ix = 80
				If sSeq = "" Then
					ix = 90
				ElseIf sSeq = "0" Then
					ix = 100
					bMySeq = True
					ix = 110
				ElseIf sSeq <> "3" Then
					'   Area is using Individual
					ix = 120
					bOtherSeq = True
					ix = 130
				End If

				' An exception thrown by a callee without its own handler lands in this method's
				' catch, which skips the remaining areas, the flush and the sync.
				AcceptAreaName(oRequest, iA)

				ix = 140
				AcceptWaterSupplySelections(oRequest, iA)

				'   Get Schedule Times
				ix = 150
				AcceptCalendarSelections(oRequest, iA)

				ix = 160
				AcceptFertigationSelections(oRequest, iA)

				ix = 170
				AcceptSequenceSelections(oRequest, iA)

				ix = 180
				AcceptSchedulingTimes(oRequest, iA)

				ix = 190
				AcceptControlStrategy(oRequest, iA)

				ix = 200
				AcceptAreaDailyLimits(oRequest, iA)

				ix = 210
				AcceptInterZoneDelays(oRequest, iA)

				ix = 220
			Next iA

			ix = 230
			' Example: area 0 posts "0" and area 1 posts "1". Both then save Sequence 0, while an
			' area posting "3" keeps its value.
			If bMySeq And bOtherSeq Then
				ix = 240
				hsWritelogNoBlink("dalraTo", "All Areas set to use master sequence because at least one area is part of master sequence")
				ix = 250
				For iA = 0 To rtiAreaUbound
					ix = 260
					If hsForm(oRequest, "rtSEQUENCE_" & iA) <> "3" Then
						ix = 270
						hs.SaveIniSetting("AREA", "Sequence" & iA, CStr(0), "dalraTo.ini")
						ix = 280
					End If
					ix = 290
				Next iA
				ix = 300
			End If

			ix = 310
			' These hourly values come from the in-memory arrays, not from the form. Indexes 1 to
			' 23 are saved under the suffix (iA2 + 1) & area. Example: iA2 = 1 in area 0 gives
			' "20", and iA2 = 23 in area 4 gives "244".
			For iA = 0 To rtiAreaUbound
				ix = 320
				If rtiAreaControlStrategy(iA) >= rtiMEASURED Then
					ix = 330
					For iA2 = 1 To 23
						ix = 340
						sTimeZone = CStr(iA2 + 1) & CStr(iA)
						ix = 350
						hs.SaveIniSetting("AREA", "startTime" & sTimeZone, rtspAreaStartTime(iA, iA2), "dalraTo.ini")
						ix = 360
						hs.SaveIniSetting("AREA", "DurationTime" & sTimeZone, rtspAreaDurationTime(iA, iA2), "dalraTo.ini")
						ix = 370
						hs.SaveIniSetting("AREA", "AreaTimeBias" & sTimeZone, rtspAreaTimeBias(iA, iA2), "dalraTo.ini")
						ix = 380
					Next iA2
					ix = 390
				End If
				ix = 400
			Next iA

			ix = 410
			Call hs.FlushIniCache()

			ix = 420
			' The flag is reset to False at the start, so SaveState runs only if something during
			' this pass set it.
			If bTimePassedChanged Then
				ix = 430
				Call SaveState()
				ix = 440
			End If

			ix = 450
			'   Sync up HomeSeer and ASP data
			Call ASPIniSync()

		Catch ex As Exception
			ix = 470
			hsWritelogEx("dalraTo", "AcceptAreaChanges", ex.Message)
		End Try
	End Sub

	''' <summary>
	''' Copies the control-strategy fields for one area straight from the form. Version 2 adds the
	''' measured-mode settings. Hysteresis, moisture-by-zone and soil sensor IDs are wrapped in
	''' double quotes. Sensor IDs are saved only for zones whose rtiZoneArea equals iArea.
	''' </summary>
	Public Sub AcceptControlStrategy(ByVal oRequest As Object, ByVal iArea As Short)

		Dim ix As Integer


		Try
			Dim iDay As Short
			Dim sngLevel As Single
			Dim iZone As Short

			ix = 20
			hs.SaveIniSetting("AREA", "ControlStrategy" & iArea, hsForm(oRequest, "ControlStrategy_" & iArea), "dalraTo.ini")
			ix = 30
			hs.SaveIniSetting("AREA", "OddEvenOption" & iArea, hsForm(oRequest, "OddEvenOption_" & iArea), "dalraTo.ini")
			ix = 40
			hs.SaveIniSetting("AREA", "IntervalDays" & iArea, hsForm(oRequest, "IntervalDays_" & iArea), "dalraTo.ini")
			ix = 50
			hs.SaveIniSetting("AREA", "IntervalStart" & iArea, hsForm(oRequest, "IntervalStart_" & iArea), "dalraTo.ini")

			ix = 60
			If rtiVersion = 2 Then
				ix = 70
				hs.SaveIniSetting("AREA", "MeasuredThreshold" & iArea, hsForm(oRequest, "MeasuredThreshold_" & iArea), "dalraTo.ini")
				ix = 80
				hs.SaveIniSetting("AREA", "Measured100Percent" & iArea, hsForm(oRequest, "Measured100Percent_" & iArea), "dalraTo.ini")
				ix = 90
				hs.SaveIniSetting("AREA", "Measured0Percent" & iArea, hsForm(oRequest, "Measured0Percent_" & iArea), "dalraTo.ini")
				ix = 100
				hs.SaveIniSetting("AREA", "MeasuredDevice" & iArea, hsForm(oRequest, "MeasuredDevice" & iArea), "dalraTo.ini")
				ix = 110
				hs.SaveIniSetting("AREA", "MeasuredDevice" & iArea & "Source", hsForm(oRequest, "MeasuredDevice" & iArea & "Source"), "dalraTo.ini")
				ix = 120
				hs.SaveIniSetting("AREA", "MeasuredDevice" & iArea & "Option", hsForm(oRequest, "MeasuredDevice" & iArea & "Option"), "dalraTo.ini")
				ix = 130
				hs.SaveIniSetting("AREA", "MeasuredHysteresis" & iArea, """" & hsForm(oRequest, "MeasuredHysteresis_" & iArea) & """", "dalraTo.ini")
				ix = 131
				hs.SaveIniSetting("AREA", "MoistureByZone" & iArea, """" & hsForm(oRequest, "MoistureByZone" & iArea) & """", "dalraTo.ini")
				For iZone = 0 To rtiZoneUbound
					If rtiZoneArea(iZone) = iArea Then
						ix = 132
						hs.SaveIniSetting("AREA", "ZoneSoilSensorID" & iZone, """" & hsForm(oRequest, "ZoneSoilSensorID" & iZone) & """", "dalraTo.ini")
					End If
				Next iZone
				ix = 140
			End If

			ix = 150
			' Day flags are indexed flat as iArea * 7 + iDay. Area 2 covers 14 to 20, so iDay 3 is
			' "DayOfWeek17".
			For iDay = 0 To 6
				ix = 160
				hs.SaveIniSetting("AREA", "DayOfWeek" & (iArea * 7 + iDay), hsForm(oRequest, "DayOfWeek_" & (iArea * 7 + iDay)), "dalraTo.ini")
				ix = 170
			Next iDay

			ix = 180
			If rtiVersion <> 0 Then
				ix = 190
				' The posted percentage is stored as a fraction: 45 becomes 0.45. Values of 110 or
				' more, or below -110, set bCalcEntryError for the area and store 0. Exactly -110
				' is accepted and stored as -1.1.
				sngLevel = CSng(MakeNumber(hsForm(oRequest, "CalcMoistureLevel_" & iArea)))
				ix = 200
				If sngLevel >= 110 Or sngLevel < -110 Then
					ix = 210
					bCalcEntryError(iArea) = True
					ix = 220
					sngLevel = 0
					ix = 230
				Else
					ix = 240
					sngLevel = sngLevel / 100
					ix = 250
				End If
				ix = 260
				hs.SaveIniSetting("AREA", "CalcMoistureLevel" & iArea, CStr(sngLevel), "dalraTo.ini")
				ix = 270
				hs.SaveIniSetting("AREA", "AddDeltaMoistureForCycle" & iArea, hsForm(oRequest, "AddDeltaMoistureForCycle" & iArea), "dalraTo.ini")
				ix = 280
			End If

		Catch ex As Exception
			ix = 300
			hsWritelogEx("dalraTo", "AcceptControlStrategy", ex.Message)
		End Try
	End Sub

	''' <summary>
	''' Saves the sequence choice and two limit sets (iSet 0 and 1). The keys concatenate area and
	''' set, so area 1, set 0 gives "AreaMaxZonesOn_10". There is no handler here, so a failure goes
	''' to the caller's catch.
	''' </summary>
	Public Sub AcceptSequenceSelections(ByVal oRequest As Object, ByVal iArea As Short)

		Dim iSet As Short

		hs.SaveIniSetting("AREA", "Sequence" & iArea, hsForm(oRequest, "rtSEQUENCE_" & iArea), "dalraTo.ini")

		For iSet = 0 To 1
			hs.SaveIniSetting("AREA", "AreaMaxZonesOn_" & iArea & iSet, hsForm(oRequest, "AreaMaxZonesOn_" & iArea & iSet), "dalraTo.ini")
			hs.SaveIniSetting("AREA", "AreaMaxFlow_" & iArea & iSet, hsForm(oRequest, "AreaMaxFlow_" & iArea & iSet), "dalraTo.ini")
			hs.SaveIniSetting("AREA", "CountOrVolume_" & iArea & iSet, hsForm(oRequest, "CountOrVolume_" & iArea & iSet), "dalraTo.ini")
		Next iSet
	End Sub

	''' <summary>
	''' Stores the round-robin and inter-zone delay fields unvalidated, as posted. Like
	''' AcceptSequenceSelections, this has no handler of its own.
	''' </summary>
	Public Sub AcceptInterZoneDelays(ByVal oRequest As Object, ByVal iArea As Short)

		hs.SaveIniSetting("AREA", "RoundRobin" & iArea, hsForm(oRequest, "RoundRobin_" & iArea), "dalraTo.ini")
		hs.SaveIniSetting("AREA", "RoundRobinDelay" & iArea, hsForm(oRequest, "RoundRobinDelay_" & iArea), "dalraTo.ini")
		hs.SaveIniSetting("AREA", "InterZoneDelay" & iArea, hsForm(oRequest, "InterZoneDelay_" & iArea), "dalraTo.ini")
	End Sub

End Module
