' Renders a weather and sensor setup web page as HTML and saves the form back into settings stored
' under section Homeseer Devices of dalraTo.ini. BuildWeatherSetupPage first handles a post: when
' the form's hidden markers are present and the user is not a guest, AcceptWeatherSetupChanges
' runs each Accept* routine to copy posted fields into settings. It then rebuilds the page, so it
' shows the values just saved. Each Add* routine reads current settings, marks the matching radio
' button with " checked" and appends its HTML to one shared FastString. The input names written by
' the Add* routines must match the names the Accept* routines read. The global rtiVersion decides
' which sections appear, and the save side applies the same version tests.
Option Strict Off
Option Explicit On
Module WeatherSetupASP
	
		Public Function WeatherSetupPage(ByVal RequestObject) As String
			
			Return BuildWeatherSetupPage(RequestObject)
		End Function
		
		''' <summary>
		''' Returns the complete page text, or an empty string if anything in the outer block
		''' throws; the section builders catch and log their own errors, so a failing section only
		''' drops its part of the page.
		''' </summary>
		Public Function BuildWeatherSetupPage(ByVal oRequest As Object) As String
			
			Dim sPage As String
			
			Try
				' Only a post from this page carries the hidden clientinput field; a plain request
				' or a guest user skips straight to rendering.
				If hsForm(oRequest, "clientinput") <> "" AndAlso Not gGuest Then
					' The hidden 'complete' input is the last field in the form, so a page that
					' stopped loading before it posts without it; such a post is logged and
					' nothing is saved, rather than storing a half-filled form.
					If hsForm(oRequest, "complete") = "" Then
						hsWritelog("dalraTo", "Weather Setup Changes not accepted due to detection of error during load of page")
					Else
						' Database.SaveState runs before any setting is overwritten by
						' AcceptWeatherSetupChanges.
						Database.SaveState()
						AcceptWeatherSetupChanges(oRequest)
					End If
				End If
				gLastErrorNumber = ""
				Using fs As New FastString
					fs.Add("<html><head>")
					If Not gGuest Then
						fs.Add(StatusASP.DownloadPopup(oRequest))
					End If
					If bHeaderHelp Then
						HelpASP.AddPopupHelp(fs)
					End If
					AreaASP.AddSaveAndWait(fs)
					' Chooses one of three headers: sprinkler links when HS3 is set, a full custom
					' header titled with the display version, or a stripped header when
					' excludeHeaderAndFooter is set.
					If HS3 Then
						fs.Add(Headers.AddSprinklerLinks(oRequest))
					ElseIf Not excludeHeaderAndFooter Then
						Using fsTitle As New FastString
							fsTitle.Add("Weather Setup")
							fsTitle.Add(gDisplayVersion)
							fs.Add(HTMLIncludes.CustomHeader(fsTitle.Value, gOnLoad, bca, "", styleSheet, "", "", "", "", "", "", oRequest))
							fsTitle.Dispose()
						End Using
					Else
						fs.Add(HTMLIncludes.CustomHeader("", gOnLoad, "", "x", "", "no", "0", "no", "no", "", "yes", oRequest))
					End If
					fs.Add("<div id=""overDiv"" style=""position:absolute; visibility:hidden; z-index:1000;""></div>")
					fs.Add("<div><center><small>")
					' No action attribute, so the browser posts back to this same page, and the
					' request returns through the save branch above.
					fs.Add("<form name='control' method='post'>")
					fs.Add("<input type='hidden' name='clientinput' value='yes'>")
					fs.Add("<input type='hidden' name='page' value='sensor'>")
					fs.Add("<Table width='" & gTableWidth & "' border='0'><tr><td align='center'>")
					If Not gGuest Then
						fs.Add("<div id=""save""><table><tr><td>")
						' The button is of type 'button', which does not submit by itself;
						' submission depends on the SaveAndWait script that AreaASP.AddSaveAndWait
						' placed in the head.
						fs.Add(FormatCell("<input onClick=""javascript:SaveAndWait();"" type='button' name ='UpdateButton' value='Save Changes'>", TABLEROWEVEN, "1", "Center"))
						fs.Add("</td></tr></table></div>")
					End If
					' Station and sensor sections come before the unit section; AddStations adds
					' nothing at all when rtiVersion is 0.
					AddStations(fs)
					AddMetricUnits(fs)
					fs.Add("<IFRAME frameborder=0 scrolling='no' name='hiddenframe' cols='0' rows='0' width='0' height='0' size='0'></IFRAME>")
					fs.Add("</small></center></div>")
					' This marker is what the check at the top of the function looks for on the
					' next post.
					fs.Add("<input type='hidden' name='complete' value='1'>")
					fs.Add("</form></table>")
					' Standalone mode closes the document directly instead of using the shared
					' footer.
					If Not rtbParentIsStandAlone Then
						fs.Add(HTMLIncludes.customfooter())
					Else
						fs.Add("</body></html>")
					End If
					sPage = fs.Value
					fs.Dispose()
				End Using
				BuildWeatherSetupPage = sPage
			Catch ex As Exception
				hsWritelogEx("dalraTo", "WeatherSetupASP", ex.Message)
				' An empty page is returned on failure; the exception message goes to the log
				' under this module's name.
				BuildWeatherSetupPage = ""
			End Try
		End Function
		
		''' <summary>
		''' Writes three radio pairs for temperature, wind and rain units, value 0 for the imperial
		''' unit and 1 for the metric one. When rtiVersion is 0 the section is not shown, but hidden
		''' inputs fixed at 0 are still posted, so AcceptMetricSelections stores 0 for all three.
		''' </summary>
		Public Sub AddMetricUnits(ByRef fs As FastString)
			
			Dim GetMethod As String
			Dim OtherMethod As String
			
			Try
				' Hidden fields keep the three unit names present in every post, whatever the
				' version.
				If rtiVersion = 0 Then
					fs.Add("<input type='hidden' value='0' name='rtbMetricTemp'>")
					fs.Add("<input type='hidden' value='0' name='rtbMetricWind'>")
					fs.Add("<input type='hidden' value='0' name='rtbMetricRain'>")
				Else
					fs.Add("<table border='0'>&nbsp;</table><Table width='" & gTableWidth & "' border='5' frame='box'><tr>")
					fs.Add(FormatCell("Sensor Units of Measure", TABLEHEADER, "3", "Center"))
					fs.Add("</tr><tr>")
					' GetMethod flags the imperial radio and OtherMethod the metric one; for
					' example a stored rtbMetricTemp that ToBoolean reads as true checks the C
					' radio.
					If ToBoolean(hs.GetIniSetting("Homeseer Devices", "rtbMetricTemp", "0", "dalraTo.ini")) Then
						OtherMethod = " checked"
						GetMethod = ""
					Else
						GetMethod = " checked"
						OtherMethod = ""
					End If
					fs.Add(FormatCell("<input type='radio' value='0' name='rtbMetricTemp'" & GetMethod & ">&nbsp;F for Temperature<br>" & _
					"<input type='radio' value='1' name='rtbMetricTemp'" & OtherMethod & ">&nbsp;C for Temperature", TABLEROWODD, "1", "Left"))
					If ToBoolean(hs.GetIniSetting("Homeseer Devices", "rtbMetricWind", "0", "dalraTo.ini")) Then
						OtherMethod = " checked"
						GetMethod = ""
					Else
						GetMethod = " checked"
						OtherMethod = ""
					End If
					fs.Add(FormatCell("<input type='radio' value='0' name='rtbMetricWind'" & GetMethod & ">&nbsp;mph for Wind<br>" & _
					"<input type='radio' value='1' name='rtbMetricWind'" & OtherMethod & ">&nbsp;kph for Wind", TABLEROWODD, "1", "Left"))
					If ToBoolean(hs.GetIniSetting("Homeseer Devices", "rtbMetricRain", "0", "dalraTo.ini")) Then
						OtherMethod = " checked"
						GetMethod = ""
					Else
						GetMethod = " checked"
						OtherMethod = ""
					End If
					fs.Add(FormatCell("<input type='radio' value='0' name='rtbMetricRain'" & GetMethod & ">&nbsp;in for Rainfall<br>" & _
					"<input type='radio' value='1' name='rtbMetricRain'" & OtherMethod & ">&nbsp;mm for Rainfall", TABLEROWODD, "1", "Left"))
					fs.Add("</tr></table>")
				End If
			Catch ex As Exception
				hsWritelogEx("dalraTo", "AddMetricUnits", ex.Message)
			End Try
		End Sub
		
		''' <summary>
		''' Builds the top six-column box: header, zip code, ET method, download method and test
		''' button rows, then closes that table; the weather, forecast, local and sensor sections
		''' each open their own table after it. Nothing is written when rtiVersion is 0.
		''' </summary>
		Private Sub AddStations(ByRef fs As FastString)
			
			Try
				If rtiVersion = 0 Then
					Exit Sub
				End If
				
				fs.Add("<table border='0'>&nbsp;</table><Table width='" & gTableWidth & "' border='5' frame='box'><tr>")
				fs.Add(FormatCell("Time and Weather Setup", TABLEHEADER, "6", "Center"))
				fs.Add("</tr><tr>")
				
				AddZipCode(fs)
				
				AddETMethod(fs)
				AddDownloadMethod(fs)
				AddDownloadButton(fs)
				fs.Add("</table>")
				
				AddWeatherSource(fs)
				
				AddForecastSource(fs)
				
				AddLocalSource(fs)
				
				AddWeatherSensors(fs)
			Catch ex As Exception
				hsWritelogEx("dalraTo", "AddStations", ex.Message)
			End Try
		End Sub
		
		
		''' <summary>
		''' When rtiVersion is 1 only a hidden UseETHistory of 0 is posted; otherwise three radios
		''' choose how ET is derived, with an ETLimit percentage box (default 50) and a SolarFactor
		''' box (default empty).
		''' </summary>
		Public Sub AddETMethod(ByRef fs As FastString)
			
			Dim sUseHistory As Short
			
			Dim OtherMethod As String
			Dim GetMethod As String
			Dim CheckBoxString As String
			
			Try
				If rtiVersion = 1 Then
					fs.Add("<input type='hidden' name='UseETHistory' value='0'>")
				Else
					' ET is only a second name for the builder passed in; every Add below lands in
					' fs.
					Dim ET As FastString = fs
					ET.Add("<tr>")
					ET.Add(FormatCell("Method to Determine Hourly and Daily ET", TABLEHEADER, "6", "Center"))
					ET.Add("</tr><tr>")
					sUseHistory = Val(hs.GetIniSetting("Homeseer Devices", "UseETHistory", "0", "dalraTo.ini"))
					' CheckBoxString marks value 0, GetMethod value 1 and OtherMethod value 2; any
					' stored value other than 1 or 2, including text that Val reads as 0, selects
					' Calculate Based on Weather.
					If sUseHistory = 2 Then
						OtherMethod = " checked"
						CheckBoxString = ""
						GetMethod = ""
					ElseIf sUseHistory = 1 Then 
						GetMethod = " checked"
						OtherMethod = ""
						CheckBoxString = ""
					Else
						GetMethod = ""
						OtherMethod = ""
						CheckBoxString = " checked"
					End If
					ET.Add(FormatCell("&nbsp;<input type='radio' name='UseETHistory' value='0'" & CheckBoxString & ">&nbsp;Calculate Based on Weather<br>" & _
					"&nbsp;<input type='radio' name='UseETHistory' value='1'" & GetMethod & ">&nbsp;Use Historical Averages<br>" & _
					"&nbsp;<input type='radio' name='UseETHistory' value='2'" & OtherMethod & ">&nbsp;Calculate Based on Weather and Limit<br>" & _
					"&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;to within&nbsp;<input type='text' size='2' value='" & HtmlValue(hs.GetIniSetting("Homeseer Devices", "ETLimit", "50", "dalraTo.ini")) & "' name='ETLimit'>&nbsp;% of Historical Average", TABLEROWODD, "3", "Left"))
					ET.Add(FormatCell("Solar Intensity Factor&nbsp;<input type='text' size='2' value='" & HtmlValue(hs.GetIniSetting("Homeseer Devices", "SolarFactor", "", "dalraTo.ini")) & "' name='SolarFactor'>", TABLEROWODD, "3", "Center"))
					ET.Add("</tr>")
					ET = Nothing
				End If
			Catch ex As Exception
				hsWritelogEx("dalraTo", "AddETMethod", ex.Message)
			End Try
		End Sub
		''' <summary>
		''' Shows the current-weather source choice and, for each of the four slots named in
		''' MetType, an AWS station dropdown (unless AWS-Zip is in effect) plus a WeatherUnderground
		''' station ID box. The slot numbers 0 to 3 line up with the loop in
		''' AcceptWeatherSourceSelections.
		''' </summary>
		Public Sub AddWeatherSource(ByRef fs As FastString)
			
			Dim Method As String
			Dim OtherMethod As String
			Dim OtherMethod2 As String
			Dim OtherMethod3 As String
			
			Dim iSource As Short
			
			Try
				Dim MetType() As String
				Dim t As Short
				MetType = Split("Primary,Secondary,Tertiary,For Only Rainfall", ",")
				' UBound of the four-name list is 3, so the slot loop below runs 0 to 3.
				t = UBound(MetType)
				
				fs.Add("<table border='0'>&nbsp;</table><Table width='" & gTableWidth & "' border='5' frame='box'><tr>")
				fs.Add(FormatCell("Optional Alternate Weather Source", TABLEHEADER, "6", "Center"))
				fs.Add("</tr><tr>")
				
				' Val turns the stored text into a number, and the String variable receives its
				' text form; stored "1" becomes "1", and text Val cannot read becomes "0" and
				' selects AWS-Station.
				Dim CurrentWeatherSource As String = Val(hs.GetIniSetting("Homeseer Devices", "CurrentWeatherSource", "0", "dalraTo.ini"))
				' Radio values: 3 AWS-Zip, 0 AWS-Station, 1 WeatherUnderground, and any other
				' value falls to None, whose radio posts 2.
				If CurrentWeatherSource = "0" Then
					Method = " checked"
					OtherMethod = ""
					OtherMethod2 = ""
					OtherMethod3 = ""
				ElseIf CurrentWeatherSource = "3" Then 
					OtherMethod3 = " checked"
					Method = ""
					OtherMethod2 = ""
					OtherMethod = ""
				ElseIf CurrentWeatherSource = "1" Then 
					OtherMethod = " checked"
					Method = ""
					OtherMethod2 = ""
					OtherMethod3 = ""
				Else
					OtherMethod2 = " checked"
					Method = ""
					OtherMethod = ""
					OtherMethod3 = ""
				End If
				fs.Add(FormatCell("<input type='radio' name='CurrentWeatherSource' value='3'" & OtherMethod3 & ">&nbsp;Use AWS-Zip&nbsp;&nbsp;&nbsp;&nbsp;<input type='radio' name='CurrentWeatherSource' value='0'" & _
				Method & ">&nbsp;Use AWS-Station&nbsp;&nbsp;&nbsp;&nbsp;<input type='radio' name='CurrentWeatherSource' value='1'" & OtherMethod & ">&nbsp;Use WeatherUnderground&nbsp;&nbsp;&nbsp;&nbsp;<input type='radio' name='CurrentWeatherSource' value='2'" & OtherMethod2 & ">&nbsp;None", TABLEROWODD, "6", "Center"))
				fs.Add("</tr><tr>")
				
				'--> grab list of choices
				Using fsWeather As New FastString
					' This test uses the global rtsCurrentWeatherSource rather than the setting
					' just read; under AWS-Zip the AWS column heading and dropdowns are left out
					' and only the WU boxes appear.
					If rtsCurrentWeatherSource = "3" Then
					Else
						fsWeather.Add("AWS Station&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
					End If
					fsWeather.Add("WeatherUnderground Station ID&nbsp;&nbsp;<br>")
					For iSource = 0 To t
						fsWeather.Add(MetType(iSource))
						fsWeather.Add("&nbsp;")
						
						If rtsCurrentWeatherSource = "3" Then
						Else
							
							'AWS list of stations
							Dim sSelected As String = ""
							Dim StationObj As KeyValuePair(Of String, String)
							' The dictionary maps a display key to a stored station ID; this finds
							' the key whose ID equals the slot's current rtsStationID, upper-cased
							' for the case-insensitive comparison at the options below.
							For Each StationObj In rtoStationDictionary
								If rtsStationID(iSource) = StationObj.Value Then
									sSelected = StationObj.Key.ToUpper
									Exit For
								End If
							Next StationObj
							fsWeather.Add("<select class='formdropdown' name='StationID_" & iSource & "' size='1'>")
							' The leading blank option is preselected when no key matched. Neither
							' blank variant has a value attribute, so the browser posts its text,
							' a single space; AcceptWeatherSourceSelections trims it and, unless
							' the dictionary has an empty key, stores an empty ID for the slot.
							If sSelected = "" Then
								fsWeather.Add("<option selected='")
								fsWeather.Add(" ")
								fsWeather.Add("'>")
								fsWeather.Add(" ")
								fsWeather.Add("</option>")
							Else
								fsWeather.Add("<option value='")
								fsWeather.Add(" ")
								fsWeather.Add("'>")
								fsWeather.Add(" ")
								fsWeather.Add("</option>")
							End If
							If rtoStationDictionary.Count > 0 Then
								For Each StationObj In rtoStationDictionary
									If StationObj.Key.ToUpper = sSelected Then
										' The matched option also lacks a value attribute, so its
										' posted value is its text, which the browser decodes back
										' to the plain key; unmatched options post the same key
										' through value. Either way the save side receives a
										' dictionary key.
										fsWeather.Add("<option selected='")
										fsWeather.Add(HtmlValue(StationObj.Key))
										fsWeather.Add("'>")
										fsWeather.Add(HtmlValue(StationObj.Key))
										fsWeather.Add("</option>")
									Else
										fsWeather.Add("<option value='")
										fsWeather.Add(HtmlValue(StationObj.Key))
										fsWeather.Add("'>")
										fsWeather.Add(HtmlValue(StationObj.Key))
										fsWeather.Add("</option>")
									End If
								Next StationObj
							End If
							fsWeather.Add("</select>&nbsp;&nbsp;&nbsp;")
						End If
						
						' WU IDs are saved wrapped in double quotes by
						' AcceptWeatherSourceSelections, so the quotes are removed before the
						' value is shown in the text box.
						fsWeather.Add("<input type='text' size='30' name='WUStationID_" & iSource & "' Value ='" & HtmlValue(Replace(hs.GetIniSetting("Homeseer Devices", "WUStationID" & iSource, "", "dalraTo.ini"), """", "")) & "'>") 
						' Line breaks go only between slots, not after the last one (slot 3).
						If iSource <> t Then
							fsWeather.Add("<br>")
						End If
					Next iSource
					fsWeather.Add("</tr></table>")
					fs.Add(FormatCell(fsWeather.Value, TABLEROWODD, "6", "Right"))
					fsWeather.Dispose()
				End Using
			Catch ex As Exception
				hsWritelogEx("dalraTo", "AddWeatherSource", ex.Message)
			End Try
		End Sub
		''' <summary>
		''' Shows the forecast provider choice with a Location box and a masked License box. Radio
		''' values: 0 NWS/NOAA, 1 WU, 2 AccuWeather, and any other stored value checks None, which
		''' posts 3.
		''' </summary>
		Public Sub AddForecastSource(ByRef fs As FastString)
			
			Dim Method As String
			Dim OtherMethod As String
			Dim OtherMethod2 As String
			Dim OtherMethod3 As String
			Dim FontColors As String
			
			Dim CurrentForecastSource As String
			
			Try
				fs.Add("<table border='0'>&nbsp;</table><Table width='" & gTableWidth & "' border='5' frame='box'><tr>")
				fs.Add(FormatCell("Optional Alternate Forecast Source", TABLEHEADER, "4", "Center"))
				fs.Add("</tr><tr>")
				
				CurrentForecastSource = hs.GetIniSetting("Homeseer Devices", "WeatherSource", "0", "dalraTo.ini")
				
				If CurrentForecastSource = "0" Then
					Method = " checked"
					OtherMethod = ""
					OtherMethod2 = ""
					OtherMethod3 = ""
					' FontColors only colours the License label: black when the stored source is
					' 1, gray for every other choice.
					FontColors = "<font color='gray'>"
				ElseIf CurrentForecastSource = "1" Then 
					OtherMethod = " checked"
					Method = ""
					OtherMethod2 = ""
					OtherMethod3 = ""
					FontColors = "<font color='black'>"
				ElseIf CurrentForecastSource = "2" Then 
					OtherMethod2 = " checked"
					Method = ""
					OtherMethod = ""
					OtherMethod3 = ""
					FontColors = "<font color='gray'>"
				Else
					OtherMethod3 = " checked"
					OtherMethod = ""
					Method = ""
					OtherMethod2 = ""
					FontColors = "<font color='gray'>"
				End If
				
				fs.Add(FormatCell("<input type='radio' name='WeatherSource' value='0'" & Method & ">&nbsp;NWS/NOAA&nbsp;&nbsp;&nbsp;<input type='radio' name='WeatherSource' value='1'" & _
				OtherMethod & ">&nbsp;WU&nbsp;&nbsp;&nbsp;<input type='radio' name='WeatherSource' value='2'" & OtherMethod2 & ">&nbsp;AccuWeather&nbsp;&nbsp;&nbsp;<input type='radio' name='WeatherSource' value='3'" & _
				OtherMethod3 & ">&nbsp;None", TABLEROWODD, "4", "Center"))
				fs.Add("</tr><tr>")
				
				' The nested GetIniSetting supplies the default: with no strCodeArea stored, the
				' stored zipcode is shown instead.
				fs.Add(FormatCell("Location&nbsp;<input type='text' size='22' name='strCodeArea' value='" & HtmlValue(hs.GetIniSetting("Homeseer Devices", "strCodeArea", hs.GetIniSetting("Homeseer Devices", "zipcode", "", "dalraTo.ini"), "dalraTo.ini")) & "'>", TABLEROWODD, "2", "Center"))
				
				' The password type only masks the box on screen; the stored value is still
				' written into the page, and it is posted back and resaved on each save.
				fs.Add(FormatCell(FontColors & "License&nbsp;</font><input type='password' size='22' name='strLicense' value='" & HtmlValue(hs.GetIniSetting("Homeseer Devices", "strLicense", "", "dalraTo.ini")) & "'>", TABLEROWODD, "2", "Center"))
				
				fs.Add("</tr></table>")
			Catch ex As Exception
				hsWritelogEx("dalraTo", "AddForecastSource", ex.Message)
			End Try
		End Sub
		
		''' <summary>
		''' Shown only when rtiVersion is 2, the same test AcceptLocalSourceSelections uses. It
		''' holds a WeatherHawk IP box and a CSV path. The record and layout radios appear only once
		''' a path is already stored, so a path entered for the first time shows them after that
		''' save.
		''' </summary>
		Public Sub AddLocalSource(ByRef fs As FastString)
			
			Dim UseCSVlines As String
			Dim UseCSVfixedcolumnlayout As String
			Dim sPath As String
			Dim OtherMethod As String
			Dim GetMethod As String
			
			Try
				If rtiVersion <> 2 Then
					Exit Sub
				End If
				fs.Add("<table border='0'>&nbsp;</table><Table width='" & gTableWidth & "' border='5' frame='box'><tr>")
				fs.Add(FormatCell("Optional Local Weather Source", TABLEHEADER, "3", "Center"))
				fs.Add("</tr><tr>")
				fs.Add(FormatCell("WeatherHawk IP&nbsp;<input type='text' size='20' name='WeatherhawkIP' value='" & HtmlValue(hs.GetIniSetting("Homeseer Devices", "WeatherHawkIP", "", "dalraTo.ini")) & "'>", TABLEROWODD, "3", "Center"))
				fs.Add("</tr><tr>")
				' Stored paths may carry double quotes; they are stripped before display.
				sPath = Replace(hs.GetIniSetting("Homeseer Devices", "CSVPath", "", "dalraTo.ini"), """", "")
				fs.Add(FormatCell("CSV File Path&nbsp;<input type='text' value='" & HtmlValue(sPath) & "' size='80' name='CSVPath'>", TABLEROWODD, "3", "Center"))
				If sPath <> "" Then
					fs.Add("</tr><tr>")
					' Only an exact "1" selects the last record; any other stored text checks the
					' first-record radio.
					If hs.GetIniSetting("Homeseer Devices", "UseCSVLastRecord", "0", "dalraTo.ini") = "1" Then
						UseCSVlines = ""
						OtherMethod = " checked"
					Else
						UseCSVlines = " checked"
						OtherMethod = ""
					End If
					fs.Add(FormatCell("<input type='radio' name = 'usecsvlastrecord' value='0' " & UseCSVlines & ">&nbsp;Use first record of file&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;" & "<input type='radio' name='usecsvlastrecord' value='1'" & OtherMethod & ">&nbsp;Use last record of file", TABLEROWODD, "3", "center"))
					
					fs.Add("</tr><tr>")
					' An exact "1" means fixed columns; anything else checks the delimited radio,
					' whose delimiter box defaults to a comma.
					If hs.GetIniSetting("Homeseer Devices", "UseCSVFixedColumn", "0", "dalraTo.ini") = "1" Then
						UseCSVfixedcolumnlayout = ""
						GetMethod = " checked"
					Else
						UseCSVfixedcolumnlayout = " checked"
						GetMethod = ""
					End If
					fs.Add(FormatCell("<input type='radio' name = 'UseCSVFixedColumn' value='1' " & GetMethod & ">&nbsp;Fixed Column Layout&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;" & _
					"<input type='radio' name='UseCSVFixedColumn' value='0'" & UseCSVfixedcolumnlayout & ">&nbsp;Delimited Layout with Delimiter&nbsp;<input type='text' name='CSVDelimiter' size='5' value='" & HtmlValue(hs.GetIniSetting("Homeseer Devices", "CSVDelimiter", ",", "dalraTo.ini")) & "'>", TABLEROWODD, "3", "center"))
				End If
				fs.Add("</tr></table>")
			Catch ex As Exception
				hsWritelogEx("dalraTo", "AddLocalSource", ex.Message)
			End Try
		End Sub
		''' <summary>
		''' Skipped when rtiVersion is 0 or 1, the same test AcceptInternetDownloadMethodSelections
		''' uses. Adds the download radio pair and two timeout boxes, in minutes, with defaults of
		''' 150 for forecasts and 60 for weather.
		''' </summary>
		Public Sub AddDownloadMethod(ByRef fs As FastString)
			
			Dim OtherMethod As String
			Dim GetMethod As String
			Dim iDefault As Short
			
			Try
				If rtiVersion = 0 Or rtiVersion = 1 Then
					Exit Sub
				End If
				
				fs.Add("<tr>")
				fs.Add(FormatCell("Method to Download Internet Data", TABLEHEADER, "6", "Center"))
				fs.Add("</tr><tr>")
				iDefault = Val(hs.GetIniSetting("Homeseer Devices", "UseIE", "0", "dalraTo.ini"))
				' Only a stored 2 checks Dont Download; any other value, including 1, checks the
				' .NET radio, which posts 0.
				If iDefault <> 2 Then
					GetMethod = " checked"
					OtherMethod = ""
				Else
					OtherMethod = " checked"
					GetMethod = ""
				End If
				fs.Add(FormatCell("<input type='radio' name='UseIE' value='0'" & GetMethod & ">&nbsp;Download Using .NET&nbsp;&nbsp;&nbsp;" & _
				"<input type='radio' name='UseIE' value='2'" & OtherMethod & ">&nbsp;Dont Download Weather and Forecast Data", TABLEROWODD, "6", "Center"))
				fs.Add("</tr><tr>")
				fs.Add(FormatCell("Time Before Reporting Loss of Forecast Updates&nbsp;<input type='text' size='3' name='forecasttimeout' value='" & HtmlValue(hs.GetIniSetting("Homeseer Devices", "forecasttimeout", "150", "dalraTo.ini")) & "'>&nbsp;minutes", TABLEROWODD, "6", "Center"))
				fs.Add("</tr><tr>")
				fs.Add(FormatCell("Time Before Reporting Loss of Weather Updates&nbsp;<input type='text' size='3' name='weathertimeout' value='" & HtmlValue(hs.GetIniSetting("Homeseer Devices", "weathertimeout", "60", "dalraTo.ini")) & "'>&nbsp;minutes", TABLEROWODD, "6", "Center"))
				fs.Add("</tr>")
			Catch ex As Exception
				hsWritelogEx("dalraTo", "AddDownloadMethod", ex.Message)
			End Try
		End Sub
		''' <summary>
		''' Adds a button that opens the /weather page through popupDL. It is skipped only when
		''' rtiVersion is 0.
		''' </summary>
		Private Sub AddDownloadButton(ByRef fs As FastString)
			
			Dim sURL As String
			
			Try
				If rtiVersion = 0 Then
					Exit Sub
				End If
				
				fs.Add("<tr>")
				sURL = "/weather"
				' The + is evaluated before the &, so the width is numeric; for example a
				' gTableWidth of "600" gives a popup width of 630, with the height fixed at 550.
				fs.Add(FormatCell("<input type='button' name='TestInternet' value='Evaluate Internet Download from Selected Stations' onClick=""popupDL('" & sURL & "','" & Val(gTableWidth) + 30 & "','550');"">", TABLEROWODD, "6", "Center"))
				fs.Add("</tr>")
			Catch ex As Exception
				hsWritelogEx("dalraTo", "AddDownloadButton", ex.Message)
			End Try
		End Sub
		
		''' <summary>
		''' Builds the rows for one sensor: a header with its name, a cell of radio buttons for each
		''' source allowed for that sensor, an optional detail row for the chosen source, and for
		''' sensors 2 and 4 a reporting-interval row. Returns an empty string if any step throws.
		''' </summary>
		Private Function WeatherSensorLine(ByVal iSensor As Short) As String
			
			Dim iDefault As Short
			Dim Checked(10) As String
			Dim sLine As String ' generic string
			Dim OtherMethod As String
			Dim GetMethod As String
			Dim YearlyMethod As String
			Dim IncrementalMethod As String
			Dim iInterval As Short
			Dim iSource As Short
			Dim bAllowed As Boolean
			
			Try
				' The stored source index, with WeatherSensorDefault supplying the value when none
				' is stored.
				iDefault = Val(hs.GetIniSetting("Homeseer Devices", "WeatherSensorSource" & iSensor, WeatherSensorDefault(iSensor), "dalraTo.ini"))
				' For sensors 8 and up a source below 1 becomes 9; for sensors 2 and 5 a source
				' below 3 becomes 9. Both standalone branches apply the same rule. For example
				' sensor 8, whose default is "0", displays as source 9.
				If iSensor >= 8 Then
					If iDefault < 1 Then iDefault = 9
				ElseIf iSensor = 5 Or iSensor = 2 Then 
					If rtbParentIsStandAlone Then
						If iDefault < 3 Then iDefault = 9
					Else
						If iDefault < 3 Then iDefault = 9
					End If
				End If
				
				For iSource = 0 To 10
					Checked(iSource) = ""
				Next iSource
				' Only indexes 0 to 10 exist, so a stored source outside that range throws here
				' for the sensors not remapped above; the catch logs it and this sensor renders no
				' rows.
				Checked(iDefault) = " checked"
				
				
				'--> load option buttons and source descriptions next to the buttons
				Using fsWeather As New FastString
					' Each of the eleven sources decides bAllowed for this sensor. Cases 0 and 1
					' also write their labels into the global arrWeatherSource, so those labels
					' follow the current weather and forecast choices.
					For iSource = 0 To 10
						Select Case iSource
							Case 0
								' Source 0 is AWS under AWS-Station or AWS-Zip, for sensors 0, 1,
								' 3 and 4. Under WU it also covers sensors 6 and 7, so sensor 6 is
								' offered source 0 only when rtsCurrentWeatherSource is "1".
								If rtsCurrentWeatherSource = "0" Or rtsCurrentWeatherSource = "3" Then
									arrWeatherSource(iSource) = "AWS"
									bAllowed = (iSensor <= 4 And iSensor <> 2)
								ElseIf rtsCurrentWeatherSource = "1" Then 
									arrWeatherSource(iSource) = "WU"
									bAllowed = ((iSensor <= 4 And iSensor <> 2) Or iSensor = 6 Or iSensor = 7)
								Else
									bAllowed = False
								End If
							Case 1
								If rtsWeatherSource = "1" Then
									arrWeatherSource(iSource) = "WU Fcst"
									bAllowed = (iSensor <> 7 And iSensor <> 4 And iSensor <> 2 And iSensor <> 5)
								ElseIf rtsWeatherSource = "2" Then 
									arrWeatherSource(iSource) = "Accuweather"
									bAllowed = (iSensor <> 7 And iSensor <> 4 And iSensor <> 2 And iSensor <> 5)
								ElseIf rtsWeatherSource = "0" Then 
									arrWeatherSource(iSource) = "NWS"
									bAllowed = (iSensor <> 7 And iSensor <> 4 And iSensor <> 2 And iSensor <> 5 And iSensor <> 6 And iSensor <> 0 And iSensor <> 1 And iSensor <> 3 And iSensor <> 8)
								Else
									bAllowed = False
								End If
							Case 10
								' Source 10 appears only for sensor 6 and only when a zip code is
								' set.
								bAllowed = (rtsZipCode <> "" And iSensor = 6)
							Case 2
								If rtbXapWeather Then
									bAllowed = (iSensor <> 7 And iSensor <> 2 And iSensor <> 5 And rtiVersion = 2)
								Else
									bAllowed = False
								End If
							Case 3
								If rtbXapBSC Then
									bAllowed = (rtiVersion = 2)
								Else
									bAllowed = False
								End If
							Case 4
								bAllowed = Not (rtbParentIsStandAlone) ' LOCAL VERSION DOES NOT ALLOW XAP SENSOR SPRINKLER CONTROL
							Case 5
								If rtsWeatherHawkIP <> "" Then
									' Sources 5 and 6 need a WeatherHawk IP or CSV path and
									' rtiVersion 2, and are limited to sensors 0 to 7; source 5
									' also excludes sensors 5 and 6, and source 6 excludes sensor
									' 5.
									bAllowed = (iSensor <= 7 And iSensor <> 5 And iSensor <> 6 And rtiVersion = 2)
								Else
									bAllowed = False
								End If
							Case 6
								If gCSVPath <> "" Then
									bAllowed = (iSensor <= 7 And iSensor <> 5 And rtiVersion = 2)
								Else
									bAllowed = False
								End If
							Case 7
								' Source 7 is offered for sensors 2 and 5, source 8 only for
								' sensor 2, and source 9 for every sensor, so each sensor always
								' has at least one radio.
								bAllowed = (iSensor = 5 Or iSensor = 2)
							Case 8
								bAllowed = (iSensor = 2)
							Case 9
								bAllowed = True
							Case Else
								bAllowed = False
						End Select
						
						' A stored source that is not allowed gets no radio, so the group then
						' shows nothing checked.
						If bAllowed Then
							fsWeather.Add("<input type='radio' name='WeatherSensorSource" & iSensor & "' value='" & iSource & "'" & Checked(iSource) & ">&nbsp;")
							fsWeather.Add(arrWeatherSource(iSource))
							fsWeather.Add("&nbsp;&nbsp;&nbsp;&nbsp;")
						End If
					Next iSource
					sLine = FormatCell(fsWeather.Value, TABLEROWODD, "3", "Center")
					fsWeather.Dispose()
				End Using
				'--> end create list of choices of weather sources
				
				'Add interval setting
				Using fsLine As New FastString
					fsLine.Add("<tr>")
					fsLine.Add(FormatCell(arrWeatherSensorName(iSensor), TABLEHEADER, "3", "center"))
					fsLine.Add("</tr><tr>")
					fsLine.Add(sLine)
					fsLine.Add("</tr>")
					' The detail row depends on the chosen source: 2 asks for an xAP address and
					' station, 3 an xAP address, 4 a device code, 6 a CSV column; the rest add
					' nothing. All of them use the input name arrWeatherSensorKey(iSensor), which
					' AcceptXapSensorSelections saves, so one setting holds whichever detail the
					' source needs.
					Select Case iDefault
						Case 0
						Case 1
						Case 10
						Case 2
							fsLine.Add("<tr>")
							' The address box width is gMaxTextBoxSize less 20 characters.
							fsLine.Add(FormatCell("xAP Address:&nbsp;<input type='text' size='" & gMaxTextBoxSize - 20 & "' name='" & arrWeatherSensorKey(iSensor) & "' value='" & HtmlValue(Replace(hs.GetIniSetting("Homeseer Devices", arrWeatherSensorKey(iSensor), "", "dalraTo.ini"), """", "")) & "'><br>Station:&nbsp;<input type='text' size='10' name='" & arrWeatherSensorKey(iSensor) & _
							"_Station' value='" & HtmlValue(Replace(hs.GetIniSetting("Homeseer Devices", arrWeatherSensorKey(iSensor) & "_Station", "", "dalraTo.ini"), """", "")) & "'>", TABLEROWODD, "3", "Center"))
							fsLine.Add("</tr>")
						Case 3
							fsLine.Add("<tr>")
							fsLine.Add(FormatCell("xAP Address:&nbsp;<input type='text' size='" & gMaxTextBoxSize - 20 & "' name='" & arrWeatherSensorKey(iSensor) & "' value='" & HtmlValue(Replace(hs.GetIniSetting("Homeseer Devices", arrWeatherSensorKey(iSensor), "", "dalraTo.ini"), """", "")) & "'>", TABLEROWODD, "3", "Center"))
							fsLine.Add("</tr>")
						Case 4
							fsLine.Add("<tr>")
							fsLine.Add(FormatCell("Homeseer Device Code:&nbsp;<input type='text' size='3' name='" & arrWeatherSensorKey(iSensor) & "' value='" & HtmlValue(Replace(hs.GetIniSetting("Homeseer Devices", arrWeatherSensorKey(iSensor), "", "dalraTo.ini"), """", "")) & "'>", TABLEROWODD, "3", "Center"))
							fsLine.Add("</tr>")
						Case 5
						Case 6
							fsLine.Add("<tr>")
							' The CSV column box falls back to arrCSVColumn for this sensor when
							' nothing is stored.
							fsLine.Add(FormatCell("CSV File Column/Position:&nbsp;<input type='text' size='3' name='" & arrWeatherSensorKey(iSensor) & "' value='" & HtmlValue(Replace(hs.GetIniSetting("Homeseer Devices", arrWeatherSensorKey(iSensor), arrCSVColumn(iSensor), "dalraTo.ini"), """", "")) & "'>", TABLEROWODD, "3", "Center"))
							fsLine.Add("</tr>")
						Case 7
						Case 8
						Case Else
					End Select
					
					' The interval row appears for sensors 2 and 4, except when sensor 2 uses
					' source 7 or 8, or either sensor uses source 0 or 5.
					If iSensor = 2 Or iSensor = 4 Then
						If Not ((iDefault = 7 Or iDefault = 8) And iSensor = 2) Then
							If Not (iDefault = 0 Or iDefault = 5) Then
								' Default interval is 1 (Daily Total). Radio values are 4
								' Incremental, 0 Hourly, 1 Daily and, for sensor 4 only, 3 Yearly;
								' value 2 is never offered, so a stored 2 leaves no radio checked.
								iInterval = Val(hs.GetIniSetting("Homeseer Devices", "WeatherSensorInterval" & iSensor, "1", "dalraTo.ini"))
								GetMethod = ""
								OtherMethod = ""
								YearlyMethod = ""
								IncrementalMethod = ""
								If iInterval = 0 Then
									GetMethod = " checked"
								ElseIf iInterval = 1 Then 
									OtherMethod = " checked"
								ElseIf iInterval = 3 Then 
									YearlyMethod = " checked"
								ElseIf iInterval = 4 Then 
									IncrementalMethod = " checked"
								End If
								sLine = "<input type='radio' value='4' name='WeatherSensorInterval" & iSensor & "'" & IncrementalMethod & ">&nbsp;Incremental&nbsp;&nbsp;&nbsp;&nbsp;"
								sLine &= "<input type='radio' value='0' name='WeatherSensorInterval" & iSensor & "'" & GetMethod & ">&nbsp;Hourly Total&nbsp;&nbsp;&nbsp;&nbsp;"
								sLine &= "<input type='radio' value='1' name='WeatherSensorInterval" & iSensor & "'" & OtherMethod & ">&nbsp;Daily Total&nbsp;&nbsp;&nbsp;&nbsp;"
								If iSensor = 4 Then
									sLine &= "<input type='radio' value='3' name='WeatherSensorInterval" & iSensor & "'" & YearlyMethod & ">&nbsp;Yearly Total&nbsp;&nbsp;&nbsp;&nbsp;"
								End If
								fsLine.Add("<tr>")
								fsLine.Add(FormatCell("Source data reporting:&nbsp;&nbsp;" & sLine, TABLEROWODD, "3", "Center"))
								fsLine.Add("</tr>")
							End If
						End If
					End If
					' sLine is reused: first the source cell, then the interval radios, and now
					' the whole block returned to AddWeatherSensors.
					sLine = fsLine.Value
					fsLine.Dispose()
				End Using
				WeatherSensorLine = sLine
			Catch ex As Exception
				hsWritelogEx("dalraTo", "WeatherSensorLine", ex.Message)
				WeatherSensorLine = ""
			End Try
		End Function
		''' <summary>
		''' Emits the sensor section for sensors 0 to 12, the same range AcceptXapSensorSelections
		''' saves. Nothing is written when rtiVersion is 0.
		''' </summary>
		Public Sub AddWeatherSensors(ByRef fs As FastString)
			
			Dim j As Short
			
			Try
				If rtiVersion = 0 Then
					Exit Sub
				End If
				
				' In version 1 standalone mode no table is shown; hidden inputs echo each sensor's
				' stored source, key value and _Station value, so the next save writes them back
				' unchanged. No interval field is echoed, and AcceptXapSensorSelections skips
				' intervals in exactly this mode.
				If rtiVersion = 1 And rtbParentIsStandAlone Then
					For j = 0 To 12
						
						' An unset source falls back to WeatherSensorDefault, as in the visible
						' mode.
						fs.Add("<input type='hidden' name='WeatherSensorSource" & j & "' value='" & HtmlValue(hs.GetIniSetting("Homeseer Devices", "WeatherSensorSource" & j, WeatherSensorDefault(j), "dalraTo.ini")) & "'>")
						
						fs.Add("<input type='hidden' name='")
						
						fs.Add(arrWeatherSensorKey(j))
						
						fs.Add("' value='")
						
						' Stored double quotes are stripped, so a resave stores the value without
						' them.
						fs.Add(HtmlValue(Replace(hs.GetIniSetting("Homeseer Devices", arrWeatherSensorKey(j), "", "dalraTo.ini"), """", "")))
						
						fs.Add("'>")
						fs.Add("<input type='hidden' name='")
						fs.Add(arrWeatherSensorKey(j))
						fs.Add("_Station' value='")
						fs.Add(HtmlValue(Replace(hs.GetIniSetting("Homeseer Devices", arrWeatherSensorKey(j) & "_Station", "", "dalraTo.ini"), """", "")))
						fs.Add("'>")
					Next j
					
					Exit Sub
				End If
				
				fs.Add("<table border='0'>&nbsp;</table><Table width='" & gTableWidth & "' border='5' frame='box'><tr>")
				fs.Add(FormatCell("Weather Sensor Source", TABLEHEADER, "3", "Center"))
				fs.Add("</tr>")
				
				
				'--> process each weather sensor
				For j = 0 To 12
					fs.Add(WeatherSensorLine(j))
				Next j
				
				fs.Add("</table>")
			Catch ex As Exception
				hsWritelogEx("dalraTo", "AddWeatherSensors", ex.Message)
			End Try
		End Sub
		
		
		''' <summary>
		''' Default source index per sensor: 7 for sensors 2 and 5, 9 for sensor 7, 10 for sensor 6,
		''' 1 for sensors 9 and up, and 0 for sensors 0, 1, 3, 4 and 8. The result is text because
		''' it is passed as the default to GetIniSetting.
		''' </summary>
		Public Function WeatherSensorDefault(ByVal iSensor As Short) As String
			
			If iSensor = 5 Then
				WeatherSensorDefault = "7"
			ElseIf iSensor = 7 Then 
				WeatherSensorDefault = "9"
			ElseIf iSensor = 2 Then 
				WeatherSensorDefault = "7"
			ElseIf iSensor = 6 Then 
				WeatherSensorDefault = "10"
			ElseIf iSensor >= 9 Then 
				WeatherSensorDefault = "1"
			Else
				WeatherSensorDefault = "0"
			End If
			
		End Function
		
		''' <summary>
		''' WebUtility.HtmlEncode escapes &amp;, &lt;, &gt; and both quote characters, so a quote in
		''' a stored value cannot end the single-quoted value attributes it is placed into.
		''' </summary>
		Private Function HtmlValue(ByVal sValue As String) As String
			
			Return System.Net.WebUtility.HtmlEncode(sValue)
		End Function
		
		
		''' <summary>
		''' Each ReDim without Preserve resizes its array to indexes 0 to 4, five slots, and
		''' discards any earlier contents.
		''' </summary>
		Public Sub InitWeatherXML()
			
			''Initialize arrays
			ReDim xmlForeicond(4)
			
			ReDim xmlForeprcip(4)
			
			ReDim xmlForeLowtemp(4)
			
			ReDim xmlForeHightemp(4)
			
		End Sub
		
		
		
		''' <summary>
		''' Saves nothing unless AcceptConfigSelections returns 0. The section savers then run in
		''' order with the zip code last, and FlushIniCache and ASPIniSync run once after every
		''' setting is written. An exception stops the remaining savers and is logged.
		''' </summary>
		Private Sub AcceptWeatherSetupChanges(ByVal oRequest As Object)
			
			Try
				If AcceptConfigSelections(oRequest) = 0 Then
					AcceptWeatherSourceSelections(oRequest)
					AcceptInternetDownloadMethod(oRequest)
					AcceptInternetDownloadMethodSelections(oRequest)
					AcceptMetricSelections(oRequest)
					AcceptXapSensorSelections(oRequest)
					AcceptETCalculationMethodSelections(oRequest)
					AcceptForecastSourceSelections(oRequest)
					AcceptLocalSourceSelections(oRequest)
					AcceptZipCode(oRequest)
					hs.FlushIniCache()
					ASPIniSync()
				End If
			Catch ex As Exception
				hsWritelogEx("dalraTo", "AcceptWeatherSetupChanges", ex.Message)
			End Try
		End Sub
		
		
		
		''' <summary>
		''' The posted zip is compared with the stored one. When it differs, it is passed through
		''' ASPInit.ZipCode_Change and the result is saved, and the posted latitude and longitude
		''' are ignored in that post. When it matches, both coordinates are saved only if neither is
		''' the literal "per zip code" and at least one differs from the stored value. For example,
		''' latitude "40.1" with longitude "per zip code" saves nothing.
		''' </summary>
		Public Sub AcceptZipCode(ByVal oRequest As Object)
			
			Dim sZipCode, sLatitude, sLongitude As String
			sZipCode = hsForm(oRequest, "zipCode")
			If hs.GetIniSetting("Homeseer Devices", "zipcode", "", "dalraTo.ini") <> sZipCode Then
				sZipCode = ASPInit.ZipCode_Change(sZipCode)
				hs.SaveIniSetting("Homeseer Devices", "ZipCode", sZipCode, "dalraTo.ini")
			Else
				sLatitude = hsForm(oRequest, "Latitude")
				sLongitude = hsForm(oRequest, "Longitude")
				If sLatitude <> "per zip code" And sLongitude <> "per zip code" Then
					If hs.GetIniSetting("Homeseer Devices", "Latitude", "per zip code", "dalraTo.ini") <> sLatitude Or hs.GetIniSetting("Homeseer Devices", "Longitude", "per zip code", "dalraTo.ini") <> sLongitude Then
						hs.SaveIniSetting("Homeseer Devices", "Latitude", sLatitude, "dalraTo.ini")
						hs.SaveIniSetting("Homeseer Devices", "Longitude", sLongitude, "dalraTo.ini")
					End If
				End If
			End If
		End Sub
		
		Public Sub AcceptInternetDownloadMethod(ByVal oRequest As Object)
			
			' The posted radio value is stored as is: 0 for .NET download, 2 for no download.
			hs.SaveIniSetting("Homeseer Devices", "UseIE", hsForm(oRequest, "UseIE"), "dalraTo.ini")
			
		End Sub
		
		
		Public Sub AcceptForecastSourceSelections(ByVal oRequest As Object)
			
			Dim sEpauv As String
			
			hs.SaveIniSetting("Homeseer Devices", "WeatherSource", hsForm(oRequest, "WeatherSource"), "dalraTo.ini")
			hs.SaveIniSetting("Homeseer Devices", "strCodeArea", hsForm(oRequest, "strCodeArea"), "dalraTo.ini")
			hs.SaveIniSetting("Homeseer Devices", "strPartnerID", hsForm(oRequest, "strPartnerID"), "dalraTo.ini")
			hs.SaveIniSetting("Homeseer Devices", "strLicense", hsForm(oRequest, "strLicense"), "dalraTo.ini")
			' epauv is stored as "1" when the field is posted with any text and "0" otherwise.
			If hsForm(oRequest, "epauv") <> "" Then
				sEpauv = "1"
			Else
				sEpauv = "0"
			End If
			hs.SaveIniSetting("Homeseer Devices", "epauv", sEpauv, "dalraTo.ini")
			
		End Sub
		
		Public Sub AcceptLocalSourceSelections(ByVal oRequest As Object)
			
			Dim sPath As String
			
			' Same version test as AddLocalSource.
			If rtiVersion <> 2 Then
				Exit Sub
			End If
			hs.SaveIniSetting("Homeseer Devices", "WeatherHawkIP", hsForm(oRequest, "WeatherHawkIP"), "dalraTo.ini")
			hs.SaveIniSetting("Homeseer Devices", "usecsvlastrecord", hsForm(oRequest, "usecsvlastrecord"), "dalraTo.ini")
			hs.SaveIniSetting("Homeseer Devices", "UseCSVFixedColumn", hsForm(oRequest, "UseCSVFixedColumn"), "dalraTo.ini")
			hs.SaveIniSetting("Homeseer Devices", "CSVDelimiter", hsForm(oRequest, "CSVDelimiter"), "dalraTo.ini")
			sPath = hsForm(oRequest, "CSVPath")
			hs.SaveIniSetting("Homeseer Devices", "CSVPath", sPath, "dalraTo.ini")
			
		End Sub
		
		
		Public Sub AcceptWeatherSourceSelections(ByVal oRequest As Object)
			
			Dim i As Short
			Dim sField As String
			Dim sItem As String
			Dim sQuote As String
			
			' Four slots, matching the 0 to 3 range AddWeatherSource renders.
			For i = 0 To 3
				sField = "StationID_" & i
				sItem = Trim(hsForm(oRequest, sField))
				' Turns the posted display key back into the stored station ID, the reverse of the
				' lookup in AddWeatherSource; a key not in the dictionary saves an empty ID.
				If rtoStationDictionary.ContainsKey(sItem) Then
					sItem = rtoStationDictionary.Item(sItem)
				Else
					sItem = ""
				End If
				' Under AWS-Zip the dropdowns were not rendered, so existing station IDs are left
				' untouched; this checks the same global AddWeatherSource used to make that
				' decision.
				If rtsCurrentWeatherSource <> "3" Then
					hs.SaveIniSetting("Homeseer Devices", "StationID" & i, sItem, "dalraTo.ini")
				End If
				
				sQuote = Chr(34)
				sField = "WUStationID_" & i
				' The trimmed WU ID is stored inside double quotes, for example abc becomes "abc";
				' AddWeatherSource strips them again for display.
				sItem = sQuote & Trim(hsForm(oRequest, sField)) & Chr(34)
				hs.SaveIniSetting("Homeseer Devices", "WUStationID" & i, sItem, "dalraTo.ini")
			Next i
			' Saved after the loop, so the station test above still sees the source that was in
			' effect when the page was built.
			hs.SaveIniSetting("Homeseer Devices", "CurrentWeatherSource", hsForm(oRequest, "CurrentWeatherSource"), "dalraTo.ini")
		End Sub
		
		
		Public Sub AcceptInternetDownloadMethodSelections(ByVal oRequest As Object)
			
			' Same version test as AddDownloadMethod, so timeouts are saved only when their boxes
			' were shown.
			If rtiVersion = 0 Or rtiVersion = 1 Then
				Exit Sub
			End If
			hs.SaveIniSetting("Homeseer Devices", "forecasttimeout", hsForm(oRequest, "forecasttimeout"), "dalraTo.ini")
			hs.SaveIniSetting("Homeseer Devices", "weathertimeout", hsForm(oRequest, "weathertimeout"), "dalraTo.ini")
			
		End Sub
		Public Sub AcceptETCalculationMethodSelections(ByVal oRequest As Object)
			
			hs.SaveIniSetting("Homeseer Devices", "SolarFactor", hsForm(oRequest, "SolarFactor"), "dalraTo.ini")
			hs.SaveIniSetting("Homeseer Devices", "ETLimit", hsForm(oRequest, "ETLimit"), "dalraTo.ini")
			' In version 1 the posted UseETHistory is the hidden 0 written by AddETMethod.
			hs.SaveIniSetting("Homeseer Devices", "UseETHistory", hsForm(oRequest, "UseETHistory"), "dalraTo.ini")
			
		End Sub
		
		''' <summary>
		''' Saves source, interval, key value and _Station value for each of the 13 sensors. The key
		''' setting carries whichever detail the chosen source rendered: xAP address, device code or
		''' CSV column.
		''' </summary>
		Public Sub AcceptXapSensorSelections(ByVal oRequest As Object)
			
			Dim i As Short
			
			For i = 0 To 12
				hs.SaveIniSetting("Homeseer Devices", "WeatherSensorSource" & i, hsForm(oRequest, "WeatherSensorSource" & i), "dalraTo.ini")
				' Version 1 standalone pages post no interval fields, so intervals are not saved
				' in that mode.
				If Not (rtiVersion = 1 And rtbParentIsStandAlone) Then
					hs.SaveIniSetting("Homeseer Devices", "WeatherSensorInterval" & i, hsForm(oRequest, "WeatherSensorInterval" & i), "dalraTo.ini")
				End If
				hs.SaveIniSetting("Homeseer Devices", arrWeatherSensorKey(i), hsForm(oRequest, arrWeatherSensorKey(i)), "dalraTo.ini")
				hs.SaveIniSetting("Homeseer Devices", arrWeatherSensorKey(i) & "_Station", hsForm(oRequest, arrWeatherSensorKey(i) & "_Station"), "dalraTo.ini")
			Next i
		End Sub
		
		Public Sub AcceptMetricSelections(ByVal oRequest As Object)
			
			' Each value is the posted radio value, "0" for imperial and "1" for metric, or the
			' hidden "0" when rtiVersion is 0.
			hs.SaveIniSetting("Homeseer Devices", "rtbMetricRain", hsForm(oRequest, "rtbMetricRain"), "dalraTo.ini")
			hs.SaveIniSetting("Homeseer Devices", "rtbMetricWind", hsForm(oRequest, "rtbMetricWind"), "dalraTo.ini")
			hs.SaveIniSetting("Homeseer Devices", "rtbMetricTemp", hsForm(oRequest, "rtbMetricTemp"), "dalraTo.ini")
			
		End Sub
	End Module
