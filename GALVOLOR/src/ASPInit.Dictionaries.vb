#Region "Imports"
Imports System.Text.RegularExpressions
Imports System.IO
Imports Scheduler
#End Region

Partial Module ASPInit

    Private Sub AppendCollection(ByRef oHoldingCollection As Dictionary(Of String, List(Of Sensor)), sKey As String, oSensor As Sensor)
        Dim oList As New List(Of Sensor)
        Try
            If oHoldingCollection.ContainsKey(sKey) Then
                ' The stored list is extended in place and re-added under the same key; the new
                ' list is only used for a key's first sensor.
                oList = oHoldingCollection.Item(sKey)
                oList.Add(oSensor)
                oHoldingCollection.Remove(sKey)
            Else
                oList.Add(oSensor)
            End If
            oHoldingCollection.Add(sKey, oList)
        Catch ex As Exception
            hsWritelogEx("dalraTo", "AppendCollection " & sKey, ex.Message)
        End Try
    End Sub

    Public Sub BuildPictureDictionary()
		Dim asFilenames() As String							'should be names like: filename.jpg
		Dim sFilename As String							'loop thru the above list
		Dim nDotPos As Integer
		Dim nSlashPos As Integer
		Dim oInfo As ImageInfo

        Dim sPictureTitle As String = ""

        Dim oPI As PictureInfo                              'populate & use this below
        Dim WebPath As String       'path to pictures on web, not file system
		Dim sTempFilename As String			'populate with filename of picture
		Dim sKey As String					'temp

		Dim oDeviceDictionary As Dictionary(Of String, String)
		Try
			' Exits before the Clear so the pictures already loaded are kept when the settings
			' were not read.
			If RTData.rtiVersion = 0 Then Exit Sub					'oh oh ini file is not found or error
			GlobalData.PictureDictionary.Clear()
			If RTData.rtiVersion = 0 Then Exit Sub					'oh oh ini file is not found or error


			WebPath = gDataPath & Slash & "HTML" & Slash & "dalraTo" & Slash & "Pictures"

			'get the filenames for all of the picture files in the user defined /pictures directory
            asFilenames = IO.Directory.GetFiles(WebPath, "*.*")
			If asFilenames.Length > 0 Then
                'cache the data for use below so we do not call this all of the time
                'make sure we do not do anything time consuming inside this loop
                oDeviceDictionary = GlobalData.oMe.ListOfHSDevices()

                For Each sFilename In asFilenames
                    'look for a dot then find the last slash then back one and use up to that as the key for the dictionary
                    nDotPos = InStrRev(sFilename, ".")
                    If nDotPos > 0 Then
                        nSlashPos = InStrRev(sFilename, Slash)
                        If nSlashPos > 0 Then
                            sTempFilename = sFilename.Substring(nSlashPos)
                        Else
                            sTempFilename = sFilename
                        End If

                        ' Takes the text between the last slash and the last dot, upper-cased with
                        ' spaces as underscores, e.g. "Pictures\Pump 2.jpg" gives slash at 9, dot
                        ' at 16, Substring(9, 6) = "Pump 2", key "PUMP_2".
                        sKey = Replace$(sFilename.Substring(nSlashPos, nDotPos - nSlashPos - 1).ToUpper, " ", "_")
                        'see if we can match like sprinkler pictures in pictures folder to areas, zones, pumps, or stations
                        'if found then add to collection for use in edit device later.
                        'if not found then skip bc we do not need it

                        If oDeviceDictionary.ContainsKey(sKey) Then
                            'the picture list will be stored.

                            oInfo = New ImageInfo
                            oInfo.ReadImageInfo(sFilename)

                            oPI = New PictureInfo
                            With oPI
                                .Filename = Replace$(sTempFilename, ".", "^")
                                ' Sizes are padded, e.g. a 400x300 image gives HEIGHT "400" and
                                ' WIDTH "450".
                                .HEIGHT = CStr(oInfo.HEIGHT + 100)
                                .WIDTH = CStr(oInfo.WIDTH + 50)
                            End With
                            ' Each device holds one picture; a second file for the same device
                            ' is skipped and the first one found is kept.
                            If Not PictureDictionary.ContainsKey(oDeviceDictionary.Item(sKey)) Then
                                PictureDictionary.Add(oDeviceDictionary.Item(sKey), oPI)
                            End If

                            oPI = Nothing
                            oInfo = Nothing

                        End If

                    End If
                Next

                oDeviceDictionary = Nothing
            End If

            ' Only reached when nothing threw; a missing Pictures folder makes GetFiles throw and
            ' leaves this flag unchanged.
            GlobalData.gPictureMismatchReported = True

        Catch ex As Exception
            hsWritelogEx("dalraTo", "BuildPictureDictionary", ex.Message)
        End Try
    End Sub

	Private Sub BuildStationDictionary()
		Dim sINISection As String
		Dim asRecords() As String
		Dim asFields() As String
		Dim sName As String
		Dim sAddress As String
		Dim nMinIndex As Integer

		'building a list of stations, for easier look ups
		Try
			sINISection = hs.GetINISection("Station", "dalraTo.ini")
			If sINISection <> "" Then
				asRecords = Split(sINISection, vbNullChar)
				For nMinIndex = 0 To CInt(asRecords.Length) - 1
					asFields = Split(asRecords(nMinIndex), "=")
					If (asFields.Length - 1) > 0 Then
						sAddress = Trim(asFields(1))
						If sAddress <> "" Then
							sName = asFields(0)
							' Entries are only added here, never removed; the first name seen for
							' an address wins.
							If Not RTData.rtoStationDictionary.ContainsKey(sAddress) Then
								RTData.rtoStationDictionary.Add(sAddress, sName)
							End If
						End If
					End If
				Next
			End If
		Catch ex As Exception
			hsWritelogEx("dalraTo", "BuildStationDictionary", ex.Message)
		End Try
	End Sub

	Public Function GetSingle(sKey As String, nDefault As Single, Optional sGroup As String = "Sprinklers") As Single
		Dim sValue As String
		' Quotes are stripped first, so "2.5" in quotes reads as 2.5; a missing or non-numeric
		' value returns nDefault.
		sValue = Replace(hs.GetIniSetting(sGroup, sKey, "", "dalraTo.ini"), """", "")
		If IsNumeric(sValue) Then
			Return CSng(sValue)
		Else
			Return nDefault
		End If
	End Function

    Sub BuildDictionaryOfHSDevices()

        Dim oHSDeviceList() As String
        Dim nPumpDevice As Integer
        Dim nZone01ToNN As Short

		Dim sTemp As String
		Dim nDefaultDict As Integer			'loop thru the default list

		Try
			'build a string array of all possible distinct hs devices
			ReDim Preserve oHSDeviceList(0)
			' Index 0 is filled first so the array is never empty; each ReDim Preserve below grows
			' it by one and fills the new last slot.
			oHSDeviceList(0) = RTData.rtsDontVirtualDevice
			'we do the above to always have something in the array

			'area devices
            For nPumpDevice = 0 To 7
                If RTData.rtoAreaDiscreteSensor(nPumpDevice).Source = 2 Then
                    ReDim Preserve oHSDeviceList(oHSDeviceList.Length)
                    oHSDeviceList(oHSDeviceList.Length - 1) = RTData.rtoAreaDiscreteSensor(nPumpDevice).SourceDC
                End If

                If RTData.rtoAreaSoilSensor(nPumpDevice).Source = 2 Then
                    ReDim Preserve oHSDeviceList(oHSDeviceList.Length)
                    oHSDeviceList(oHSDeviceList.Length - 1) = RTData.rtoAreaSoilSensor(nPumpDevice).SourceDC
                End If

                If RTData.rtoAreaWaterSensor(nPumpDevice).Source = 2 Then
                    ReDim Preserve oHSDeviceList(oHSDeviceList.Length)
                    oHSDeviceList(oHSDeviceList.Length - 1) = RTData.rtoAreaWaterSensor(nPumpDevice).SourceDC
                End If
            Next

            If RTData.rtbZoneMoistureSensorsUsed Then
                For nZone01ToNN = 0 To RTData.rtiZoneUbound
                    If RTData.rtoZoneSoilSensor(nZone01ToNN).Source = 2 Then
                        ReDim Preserve oHSDeviceList(oHSDeviceList.Length)
                        oHSDeviceList(oHSDeviceList.Length - 1) = RTData.rtoZoneSoilSensor(nZone01ToNN).SourceDC
                    End If
                Next
            End If

			' Cleared only after the list is built, so a failure while reading sensors leaves the
			' previous dictionary in place.
			RTData.rtoHomeseerDeviceDictionary.Clear()

            For nDefaultDict = 0 To oHSDeviceList.Length - 1
				sTemp = oHSDeviceList(nDefaultDict)
				' Only codes of two or three characters are kept, e.g. "A12" is kept, "A" and
				' "A1234" are dropped; duplicates are stored once with the code as both key and
				' value.
				If sTemp.Length > 1 Then
					If sTemp.Length < 4 Then
						If Not RTData.rtoHomeseerDeviceDictionary.ContainsKey(sTemp) Then
							RTData.rtoHomeseerDeviceDictionary.Add(sTemp, sTemp)
						End If
					End If
				End If
            Next

        Catch ex As Exception
            hsWritelogEx("dalraTo", "BuildDictionaryOfHSDevices", ex.Message)
        End Try
    End Sub

End Module
