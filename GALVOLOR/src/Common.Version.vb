' Keeps the plugin's home-automation devices in line with its INI settings and provides general
' helpers: version checks, license detection, a reversible XOR text encoding, page registration
' and time formatting. The routines share module-level state, mainly the hs/oHS host objects, the
' Rain8 unit and device dictionaries, and rtiVersion. License detection sets rtiVersion through
' SetLicense and DefineVersion. SyncDeviceToWiring later reads rtiVersion to decide how many units
' to scan. Every failure is caught and written to the host log rather than raised to the caller.
Imports System.Data.SqlClient
Imports MySql.Data
Imports MySql.Data.MySqlClient
Imports System.Runtime.InteropServices
Imports System.Threading

Partial Module Common
#Region "Pump"

	Private Sub SyncDeviceToWiring()
		Try
			Dim iLoop, iUnits, iValves As Int16
			Dim iDevRef As Integer
			Dim iWirPerValve(31) As Int16
			Dim sWiringDeviceName As String
			Dim sValveRecord As String
			Dim sName As String		 'By the time we get this Name is correct
			Dim dev
			Dim parm5 As String

			' Version 0 scans units 0 to 2; any other version scans units 0 to 31, which fills the
			' whole 32-slot iWirPerValve array.
			If rtiVersion = 0 Then
				iUnits = 2
			Else
				iUnits = 31
			End If

			For iLoop = 0 To iUnits
				' MaxWires defaults to 8, and the inner loop runs to that value inclusive, so a
				' default unit checks valves 0 through 8.
				iWirPerValve(iLoop) = GetIniNumber("MaxWires" & iLoop, 8, "WIRING")
			Next

			For iLoop = 0 To iUnits
				For iValves = 0 To iWirPerValve(iLoop)
					sWiringDeviceName = iLoop & "_" & iValves
					' Keys take the form VALVE<unit>_<valve>, so unit 2 valve 5 reads VALVE2_5,
					' and an empty value means that wire is unassigned.
					sValveRecord = hs.GetIniSetting("WIRING", "VALVE" & sWiringDeviceName, "", "dalraTo.ini")
					If sValveRecord <> "" Then
						' The unit dictionary is checked first, so a record found in both
						' dictionaries is renamed only through its unit entry.
						If Rain8UnitDictionary.ContainsKey(sValveRecord) Then
							sName = Trim(hs.GetIniSetting("WIRING", "WIRENAME" & sWiringDeviceName, "", "dalraTo.ini"))
							parm5 = Rain8UnitDictionary.Item(sValveRecord).DC
							iDevRef = hs.DeviceExists(parm5)
							If iDevRef <> -1 Then 	'?Name to a device
								dev = hs.GetDevice(iDevRef)
								If HS3 Then
									' The name is written only when it differs from the WIRENAME
									' setting, so repeated syncs leave unchanged devices alone.
									If oHS.Device_Name(dev) <> sName Then
										oHS.Device_Name(dev) = sName
									End If
								Else
									With dev
										If .name <> sName Then
											.name = sName
										End If
									End With
								End If
							Else
								If rtbDebugLog Then
									hsWritelog("dalraTo", "SyncDeviceToWiring Device " & sValveRecord & "/" & parm5 & " is not a recognized Device")
								End If
							End If
						ElseIf Rain8DeviceDictionary.ContainsKey(sValveRecord) Then
							sName = Trim(hs.GetIniSetting("WIRING", "WIRENAME" & sWiringDeviceName, "", "dalraTo.ini"))
							parm5 = Rain8DeviceDictionary.Item(sValveRecord).DC
							iDevRef = hs.DeviceExists(parm5)
							If iDevRef <> -1 Then 	'?Name to a device
								dev = hs.GetDevice(iDevRef)
								If HS3 Then
									If oHS.Device_Name(dev) <> sName Then
										oHS.Device_Name(dev) = sName
									End If
								Else
									With dev
										If .name <> sName Then
											.name = sName
										End If
									End With
								End If
							Else
								If rtbDebugLog Then
									hsWritelog("dalraTo", "SyncDeviceToWiring Device " & sValveRecord & "/" & parm5 & " is not a recognized Device")
								End If
							End If
						Else
							If rtbDebugLog Then
								hsWritelog("dalraTo", "SyncDeviceToWiring Valve" & sValveRecord & " is not in Unit or Device Dictionary")
							End If
						End If
					End If
				Next iValves
			Next iLoop

		Catch ex As Exception
			hsWritelogEx("dalraTo", "SyncDeviceToWiring", ex.Message)
		End Try
	End Sub

	Private Function ItemizeLegacy(ByVal iModuleType As Int16) As String
		Try
			Dim sIniSectionWhole As String
			Dim sIniSection() As String
			Dim sTextLine() As String
			Dim uLoop As Integer
			Dim sReturn As String = ","

			' The host returns the whole section as entries separated by null characters.
			sIniSectionWhole = hs.GetINISection("Rain8Units", "dalraTo.ini")
			If sIniSectionWhole <> "" Then
				sIniSection = Split(sIniSectionWhole, vbNullChar)
				For uLoop = 0 To sIniSection.Length - 1
					If sIniSection(uLoop) <> "" Then
						sTextLine = Split(sIniSection(uLoop), ":")
						' Only entries with exactly three colon-separated fields count, and the
						' second field is the value collected.
						If sTextLine.Length - 1 = 2 Then
							If sTextLine(0) <> "" AndAlso sTextLine(0).ToUpper = rtsModuleType(iModuleType) Then
								' The list keeps commas at both ends, so a search for ",value,"
								' matches whole entries only; for example, values 1, 1, 2 produce
								' ",1,2," and then "1,2".
								If InStr(sReturn, "," & sTextLine(1) & ",") = 0 Then
									sReturn = sReturn & sTextLine(1) & ","
								End If
							End If
						End If
					End If
				Next uLoop
			End If

			'now get rid of the leading ,
			sReturn = sReturn.Substring(1)
			' With no matches, removing the leading comma leaves "", which is returned as is.
			If sReturn <> "" Then
				If sReturn.Substring(sReturn.Length - 1) = "," Then
					sReturn = sReturn.Substring(0, sReturn.Length - 1)
				End If
			End If
			Return sReturn
		Catch ex As Exception
			hsWritelogNoBlinkEx("dalraTo", "ItemizeLegacy", ex.Message)
			Return ""
		End Try

	End Function

	Public Sub AvailableVersion()
		Dim internet() As String
		Try
			Dim lLocation As Integer
			Dim sSessionValue As String
			Dim iReading As Integer
			Dim iLoop As Integer
			Dim sVersion As String

			If rtbParentIsStandAlone Then
				oTCPClient.GetURL(0, "http://updates.example/Version_V215.asp?Status=Service")
			Else
				oTCPClient.GetURL(0, "http://updates.example/Version_V215.asp?Status=Homeseer")
			End If

			' Polls every 100 ms until the request timer for slot 0 switches off. The reply is
			' then read from rtsINET_Data(0).
			While rtoINET_Timer(0).Enabled
				Thread.Sleep(100)
			End While

			sSessionValue = Replace(Replace(rtsINET_Data(0), "<HTML>", "", 1, -1, CompareMethod.Text), "</HTML>", "", 1, -1, CompareMethod.Text)
			iReading = 0
			If sSessionValue <> "" Then
				lLocation = InStr(sSessionValue, ">")
				If lLocation > 0 Then
					' Takes the text between the first ">" and the next "<" as a dotted version
					' string.
					sVersion = sSessionValue.Substring(lLocation)
					lLocation = InStr(sVersion, "<")
					If lLocation > 0 Then
						sVersion = sVersion.Substring(0, lLocation - 1)
						internet = Split(sVersion, ".")
						For iLoop = 0 To internet.Length - 1
							' Each dotted part becomes two decimal digits, so "2.1.5" gives 20105.
							iReading = iReading * 100 + CInt(internet(iLoop))
						Next
					End If

					' The flag passed on is true when the published number is greater than the
					' running assembly's Major*10000 + Minor*100 + Build.
					FormatHTML(94, sSessionValue, iReading > (Val(CStr(My.Application.Info.Version.Major)) * 10000) + (Val(CStr(My.Application.Info.Version.Minor)) * 100) + Val(CStr(My.Application.Info.Version.Build)))
				End If
			End If
		Catch ex As Exception
			If rtbDebugLog Then
				hsWritelogEx("dalraTo Debug", "AvailableVersion", ex.Message)
			End If
		End Try
	End Sub

	Private Sub CheckSequentialUpdate()
		Dim iLoop As Int16

		' Any stored value other than "0" triggers the reset. "0" is written back, so the
		' reset runs only once.
		Dim sOneZone As String = hs.GetIniSetting("Homeseer Devices", "OneZone", "", "dalraTo.ini")
		If sOneZone <> "" AndAlso sOneZone <> "0" Then
			hs.SaveIniSetting("Homeseer Devices", "OneZone", "0", "dalraTo.ini")
			' Resets eight sequence entries, Sequence0 through Sequence7.
			For iLoop = 0 To 7
				hs.SaveIniSetting("AREA", "Sequence" & iLoop, "0", "dalraTo.ini")
			Next
		End If
	End Sub

	Private Sub ConfirmDevicesExist()
		Dim parm1 As String
		Dim s As String
		Try
			If Rain8DeviceDictionary.Count > 0 Then
				For Each kvp In Rain8DeviceDictionary
					Dim v As Rain8Device = kvp.Value
					Dim vd As Rain8Device = v
					' Only devices whose Version equals module types 0, 5 or 6 are checked for a
					' missing host device.
					If vd.Version = rtsModuleType(0) Or vd.Version = rtsModuleType(5) Or vd.Version = rtsModuleType(6) Then
						parm1 = vd.DC
						If hs.DeviceExists(parm1) = -1 Then
							If rtsRain8HouseCode = "" Then
								' A house code is created the first time a missing device is
								' found, and later devices in the loop reuse it.
								CreateRain8HouseCode()
								If rtbDebugLog Then
									hsWritelog("dalraTo Debug", "ConfirmDevicesExist New HC at " & vd.Unit & " on house code " & rtsRain8HouseCode)
								End If
							End If
							If vd.Version = rtsModuleType(0) Or vd.Version = rtsModuleType(5) Or vd.Version = rtsModuleType(6) Then
								s = "Rain8"
							Else
								s = ""
							End If
							' Allocates the next free virtual device in the range 1 to 99, named
							' after the device's unit and valve.
							parm1 = UseNextVirtualDevice(rtsRain8HouseCode, "Rain8", "Rain8_Unit_" & vd.Unit & "_Valve " & vd.Valve, 1, 99, s)
						End If
					End If
					vd = Nothing
				Next
			End If

		Catch ex As Exception
			hsWritelogEx("dalraTo", "ConfirmDevicesExist", ex.Message)
		End Try
	End Sub

#End Region

#Region "General"

	Public Function CryptVBS(ByVal text As String, ByVal Key As String) As String
		Dim lx As Integer, ly As Integer, lk As Integer
		Dim sx As String, sy As Integer
		Dim cc As Integer, cb As String, [cstr] As String
		If text = "" Then
			Return ""
		End If
		If text Is Nothing Then
			Return ""
		End If
		ly = Len(Key)
		[cstr] = ""
		lk = 0
		For lx = 1 To Len(text)
			' The key index advances before it is used, so with a 3-character key the characters
			' run 2, 3, 1, 2, and so on; an empty key makes Mod divide by zero.
			lk = (lk + 1) Mod ly
			sx = Mid(text, lx, 1)
			cc = Asc(sx)
			sy = Asc(Mid(Key, lk + 1, 1))
			cb = Chr(cc Xor sy)
			' Output is the decimal code of each XOR result, joined by dots, for example "65.66".
			' The leading dot is dropped at return.
			[cstr] = [cstr] & "." & Asc(cb)
		Next
		Return Mid([cstr], 2)
	End Function

	Public Function DeCryptVBS(ByVal sText As String, ByVal Key As String) As String
		Try
			Dim sReturn As String
			Dim cc As Integer, cb, Number As Integer
			Dim ly As Integer, lx As Integer
			Dim sy, sx, cstri As String

			sReturn = ""
			If sText <> "" Then
				Dim Texto() As String
				If InStr(sText, ".") > 0 Then
					Texto = Split(sText, ".")
				Else
					Texto = New String() {sText}
				End If
				For lx = 0 To Texto.Length - 1
					' Parts that are not numeric are skipped, which rebuilds the XOR bytes from
					' the dot-separated codes.
					If IsNumeric(Texto(lx)) Then
						sReturn = sReturn & Chr(CInt(Texto(lx)))
					End If
				Next
				ly = Len(Key)
				cstri = ""
				For lx = 1 To Len(sReturn)
					' Number starts at zero, so the key sequence matches CryptVBS exactly and XOR
					' restores the original text.
					Number = (Number + 1) Mod ly
					sy = Mid(sReturn, lx, 1)
					cb = Asc(sy)
					cc = Asc(Mid(Key, Number + 1, 1))
					sx = Chr(cb Xor cc)
					cstri = cstri & sx
				Next
				Return cstri
			End If
			Return ""
		Catch ex As Exception
			hsWritelogEx("dalraTo", "DeCryptVBS Text=" & sText, ex.Message)
			Return ""
		End Try
	End Function

	''' <summary>The placeholder that a password field shows for a stored password, or empty when none is stored.</summary>
	Public Function KeptPassword(ByVal sStored As String) As String
		' Quote characters are removed first, so a stored value made only of quotes counts as no
		' password.
		Return If(Replace(sStored, Chr(34), "") = "", "", KEPT_PASSWORD)
	End Function

	Public Sub CheckLicensedVersion()
		Try
			Dim item, oInterfaces As Object

			Dim PIName As String
			' A standalone parent has no host plugin list, so the license level is left unchanged.
			If rtbParentIsStandAlone Then
				Exit Sub
			End If
			If HS3 Then
				PIName = oHS.Name
				SetLicense(PIName.ToLower)
			Else
				oInterfaces = Nothing
				If HS2 Then
					oInterfaces = oHS.GetPluginsEX
				ElseIf HS3 Then
					oInterfaces = oHS.GetPluginsList
				End If
				If oInterfaces Is Nothing Then
					Exit Sub
				End If

				For Each item In oInterfaces
					PIName = item.name
					' Names longer than 13 characters that start with "dalrato" in any case are
					' accepted, and only the first such plugin is used.
					If PIName.Length > 13 Then
						PIName = PIName.ToLower
						If PIName.Substring(0, "dalraTo".Length) = "dalrato" Then
							SetLicense(PIName)
							Exit For
						End If
					End If
				Next
				item = Nothing
				oInterfaces = Nothing
			End If
		Catch ex As Exception
			hsWritelogEx("dalraTo", "CheckLicensedVersion", ex.Message)
		End Try
	End Sub

	Private Sub SetLicense(ByVal sName As String)
		' The last letter of the name selects the level: p gives 2, s gives 1, b gives 0. Any
		' other letter only writes a log entry.
		Select Case sName.Substring(sName.Length - 1)
			Case "p" 'pro
				gLicensedVersion = 2
				rtbHSLicenseVerified = True
				DefineVersion()
			Case "s" 'standard
				gLicensedVersion = 1
				rtbHSLicenseVerified = True
				DefineVersion()
			Case "b" 'basic
				gLicensedVersion = 0
				rtbHSLicenseVerified = True
				DefineVersion()
			Case Else
				oHS.WriteLog("dalraTo", "Unexpected dalraTo plugins with name of " & sName)
		End Select
	End Sub

	Private Sub DefineVersion()
		' A stored Version setting overrides the licensed level, which serves only as the default.
		' Text that is not numeric makes Val yield 0.
		rtiVersion = CShort(Val(oHS.GetIniSetting("Homeseer Devices", "Version", CStr(gLicensedVersion), "dalraTo.ini")))
		' SetupVersion runs before InitTimers, so the timers start with the version settings
		' already applied.
		SetupVersion()
		oRealTimeClass.InitTimers()
	End Sub

	Public Sub RegisterURL(ByVal sURL As String)
		If HS3 Then
			' The list prevents the same page from being registered with the host twice.
			' Registration happens only under HS3.
			If Not RegisterURLList.Contains(sURL) Then
				RegisterURLList.Add(sURL)
				callback.RegisterPage(sURL, gParent, "")
			End If
		End If
	End Sub

	Public Function StdTime(ByVal theDate As Date) As String
		' Uses a fixed 24-hour pattern with the year first, so the resulting strings sort in time
		' order.
		Return theDate.ToString("yyyy-MM-dd HH:mm:ss")
	End Function

	Public Function NewDiscreteTable(ByVal TableName As String) As String
		' Note: Only tables with a single, unique, sequential index based on Valve dry-contacts (8 contacts per shift register)
		' are allowed in this function.  All other times, existing MySQL syntax should be used to create tables for 
		' any other purpose.  Tables should only have ValveDCs as the indexing values. 
		Return NewTable(TableName, True)
	End Function

#End Region

End Module
