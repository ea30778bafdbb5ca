Imports System.IO

Module PictureEntryASP
	''' <summary>
	''' Delegates to the private PictureEntry, which renders the page and handles any posted picture
	''' first.
	''' </summary>
	Public Function PictureEntryPage(ByVal RequestObject) As String
		Return PictureEntry(RequestObject)
		Exit Function
	End Function
	''' <summary>
	''' Returns the PicturePopup markup from StatusASP followed by the submitIt script used by each
	''' picture row; any exception is logged and gives an empty string.
	''' </summary>
	Public Function PictureEntryPopup(ByVal oRequest) As String
		Try
			Using _StringBuilder As New FastString
				Dim sStatus As String

				With _StringBuilder

					.Add(StatusASP.PicturePopup(oRequest))

					' submitIt receives a row's form name, such as "D" plus the encoded device
					' code. It writes that name into the form's clientinput field, swaps the row's
					' image to Picture.gif and posts the form. This is how PictureEntry tells an
					' upload apart from the plain "yes" value.
					.Add("<SCRIPT LANGUAGE=" & Chr(34) & "JavaScript" & Chr(34) & ">" & vbCrLf)
					.Add("function submitIt(dc){" & vbCrLf)
					.Add("document.forms[dc].clientinput.value=dc;" & vbCrLf)
					.Add("document.images[dc].src='/dalraTo/Images/Picture.gif';" & vbCrLf)
					.Add("document.forms[dc].submit();}" & vbCrLf)
					.Add("</Script>")

					sStatus = .Value
					.Dispose()
				End With

				Return sStatus

			End Using
		Catch ex As Exception
			hsWritelogEx("dalraTo", "PictureEntryPopup", ex.Message)
			Return ""
		End Try
	End Function
	Private Function PictureEntry(ByVal oRequest) As String
		Const _ThisFunctionName As String = "PictureEntry"
		Try
			' clientinput is "yes" from the control form or a row posted without the script. Any
			' other non-empty value is a row's form name posted by submitIt.
			Dim _PageCommand As String = hsForm(oRequest, "clientinput")
			If rtbDebugLog = True Then hsWritelog("dalraTo Debug", "PictureEntry Input=" & _PageCommand)
			' An empty command means a plain page load: nothing is processed and the page is
			' simply rendered.
			If _PageCommand <> "" Then
				If _PageCommand = "yes" Then
					MakeZoneThumbnails(False)
				Else
					AcceptPictureEntry(oRequest)
				End If
			End If
			gLastErrorNumber = ""
			Using _StringBuilder As New FastString
				_StringBuilder.Add("<html><head>")
				_StringBuilder.Add(PictureEntryPopup(oRequest))

				' Help and SaveAndWait markup are added before the header, so it follows the popup
				' script in the head section.
				If bHeaderHelp = True Then HelpASP.AddPopupHelp(_StringBuilder)
				AreaASP.AddSaveAndWait(_StringBuilder)
				' HS3 gets the sprinkler links in place of a header. Otherwise the full header is
				' titled "Picture Entry Setup" plus gDisplayVersion, or a bare header is used when
				' excludeHeaderAndFooter is set.
				If HS3 = True Then
					_StringBuilder.Add(Headers.AddSprinklerLinks(oRequest))
				Else
					If excludeHeaderAndFooter = False Then
						Using _StringBuilder2 As New FastString
							With _StringBuilder2
								.Add("Picture Entry Setup")
								.Add(gDisplayVersion)
								_StringBuilder.Add(CustomHeader(.Value, gOnLoad, bca, "x", styleSheet, "", "", "", "", "", "", oRequest))
								.Dispose()
							End With
						End Using
					Else
						_StringBuilder.Add(CustomHeader("", gOnLoad, "", "x", "", "no", "0", "no", "no", "", "yes", oRequest))
					End If
				End If
				_StringBuilder.Add("<div id=" & Chr(34) & "overDiv" & Chr(34) & " style=" & Chr(34) & "position:absolute; visibility:hidden; z-index:1000;" & Chr(34) & "></div>")

				_StringBuilder.Add("<div><center><small>")
				_StringBuilder.Add("<form name='control' method='post'>")

				_StringBuilder.Add("<input type='hidden' name='clientinput' value='yes'>")
				_StringBuilder.Add("<input type='hidden' name='page' value='pictureentry'>")

				' Guests get no Save Changes button, so they cannot post the control form with its
				' "yes" command.
				If gGuest = False Then
					_StringBuilder.Add("<div id=" & Chr(34) & "save" & Chr(34) & "><table><tr><td>")
					_StringBuilder.Add(FormatCell("<input onClick=" & Chr(34) & "javascript:SaveAndWait();" & Chr(34) & " type='button' name ='UpdateButton' value='Save Changes'>", TABLEROWEVEN, "1", "Center"))
					_StringBuilder.Add("</table></div>")
				End If
				_StringBuilder.Add("</form>")

				' Each picture row's form targets this zero-size frame, so an upload posts without
				' replacing the page on screen.
				_StringBuilder.Add("<IFRAME frameborder=0 scrolling='no' name='hiddenframe' cols='0' rows='0' width='0' height='0' size='0'></IFRAME>")

				AddPictures(_StringBuilder, "pictureentry")

				_StringBuilder.Add("</small></center></div>")

				' A stand-alone parent gets bare closing tags in place of the shared footer.
				If rtbParentIsStandAlone = False Then
					_StringBuilder.Add(customfooter())
				Else
					_StringBuilder.Add("</body></html>")
				End If

				Dim sHTML As String = _StringBuilder.Value
				Return sHTML
			End Using
		Catch ex As Exception
			hsWritelogEx("dalraTo", _ThisFunctionName, ex.Message)
			Return ""
		End Try
	End Function
	''' <summary>
	''' Renders one table row per valve, area and site entry. Each row has its own multipart form
	''' that posts sPage and the file field, so the upload reaches AcceptPictureEntry. Failures are
	''' logged and leave fs holding whatever was already appended.
	''' </summary>
	Public Sub AddPictures(ByRef fs As FastString, ByVal sPage As String)
		Const _ThisFunctionName As String = "AddPictures"
		Try

			' The sorted key also becomes the row's Valve column text, leading spaces included.
			' Different counts of leading spaces keep valve, area and site keys from colliding.
			Dim _SortedRainDeviceDictionary As New SortedDictionary(Of String, Rain8device)(StringComparer.CurrentCultureIgnoreCase)

			For Each TempRain8Device As KeyValuePair(Of String, Rain8device) In Rain8DeviceDictionary
				Dim _Rain8DeviceItem As Rain8Device = TempRain8Device.Value

				Dim sKey As String
				' For example, version "Rain8", unit "a" and valve 3 give " [RAIN8 A Valve 3]". A
				' power controller gets no " Valve " text, so the valve value follows the
				' upper-cased unit directly.
				If _Rain8DeviceItem.Version = RTData.rtsModuleType(ModuleType.PowerController) Then
					sKey = "[" & (_Rain8DeviceItem.Version & " " & _Rain8DeviceItem.Unit).ToUpper & _Rain8DeviceItem.Valve & "]"
				Else
					sKey = "[" & (_Rain8DeviceItem.Version & " " & _Rain8DeviceItem.Unit).ToUpper & " Valve " & _Rain8DeviceItem.Valve & "]"
				End If
				' When two devices produce the same key, only the first one met in the enumeration
				' is kept.
				If _SortedRainDeviceDictionary.ContainsKey(" " & sKey) = False Then _SortedRainDeviceDictionary.Add(" " & sKey, TempRain8Device.Value)

			Next

			' The site row is a synthetic entry whose device code is the house code followed by
			' 53. InArea -1 leaves its Area cell blank.
			Dim _Rain8DeviceItem2 As New Rain8Device
			With _Rain8DeviceItem2
				.DC = RTData.rtsHouseCode & 53
				.InArea = -1

			End With

			' Add cannot collide here, because valve keys start with a single space.
			_SortedRainDeviceDictionary.Add("   [Site]", _Rain8DeviceItem2)

			' Each used area from 0 to 7 gets a row. Its device code is the house code plus 45 +
			' Index, so Index 0 gives "45" and Index 7 gives "52". The Area column shows Index +
			' 1.
			For Index As Short = 0 To 7
				If RTData.rtbAreaIsUsed(Index) = True Then
					Dim _Rain8DeviceItem As New Rain8Device
					With _Rain8DeviceItem
						.DC = RTData.rtsHouseCode & (45 + Index)
						.InArea = Index
					End With

					_SortedRainDeviceDictionary.Add("  [Area " & (Index + 1).ToString & "]", _Rain8DeviceItem)
				End If

			Next

			Dim _HSExists As Integer

			fs.Add("<Table width='" & gTableWidth & "' border='5' frame='box'><tr>")
			fs.Add(FormatCell("Valve", TABLEHEADER, "1", "Center"))
			fs.Add(FormatCell("DC", TABLEHEADER, "1", "Center"))
			Dim sArea As String
			fs.Add(FormatCell("Area", TABLEHEADER, "1", "Center"))
			fs.Add(FormatCell("Name", TABLEHEADER, "1", "Center"))
			fs.Add(FormatCell("Picture", TABLEHEADER, "1", "Center"))
			fs.Add("</tr>")
			For Each _TableItem As KeyValuePair(Of String, Rain8device) In _SortedRainDeviceDictionary
				Dim _Rain8DeviceItem As Rain8Device = _TableItem.Value
				' A row is emitted only when this returns more than -1 and the resulting device
				' name is non-empty.
				_HSExists = hs.DeviceExists(_Rain8DeviceItem.DC)
				If _HSExists > -1 Then
					Dim hsDevice As Object = hs.GetDevice(_HSExists)
					Dim sDeviceName As String
					If HS3 = True Then
						sDeviceName = oHS.Device_Name(hsDevice)
					Else
						sDeviceName = hsDevice.name
					End If
					If sDeviceName <> "" Then

						fs.Add("<tr>")
						' The form name, image name and submitIt argument must all be the same "D"
						' + EncodeDevice string. The script finds the form and the image by that
						' name, and AcceptPictureEntry strips the leading "D" to recover the
						' device code.
						fs.Add("<form name='D" & EncodeDevice(_Rain8DeviceItem.DC) & "' method='post' target='hiddenframe' enctype=multipart/form-data>")
						fs.Add("<input type='hidden' name='clientinput' value='yes'>")
						fs.Add("<input type='hidden' name='page' value='" & sPage & "'>")
						fs.Add(FormatCell(_TableItem.Key, TABLEROWODD, "1", "Left"))
						fs.Add(FormatCell(_Rain8DeviceItem.DC, TABLEROWODD, "1", "Center"))
						If _Rain8DeviceItem.InArea >= 0 Then
							sArea = (_Rain8DeviceItem.InArea + 1).ToString
						Else
							sArea = ""
						End If
						fs.Add(FormatCell(sArea, TABLEROWODD, "1", "Center"))
						fs.Add(FormatCell(sDeviceName, TABLEROWODD, "1", "Center"))

						Dim sFront As String
						' The picture lookup uses the device name, which is the key
						' AddPictureToDictionary stores under. The stored '^' is turned back into
						' '.' to build the popup URL, and the stored padded size is passed as the
						' popup's width and height.
						If PictureDictionary.ContainsKey(sDeviceName) = True Then
							Dim _PictureInfoItem As PictureInfo = PictureDictionary.Item(sDeviceName)
							sFront = "<a href=" & Chr(34) & "#" & Chr(34) & " onClick=" & Chr(34) & _
							"popup2('/dalraTo/Pictures/" & Replace(_PictureInfoItem.Filename, "^", ".") & "','" & _
							_PictureInfoItem.WIDTH & "','" & _PictureInfoItem.HEIGHT & "'); return false;" & Chr(34) & _
							"><img name='D" & EncodeDevice(_Rain8DeviceItem.DC) & "' src='/dalraTo/Images/Picture.gif' alt=" & _
							Chr(34) & "Picture" & Chr(34) & "></a>" & "&nbsp;&nbsp;"
						Else
							' A device without a stored picture shows cancel.gif and has no popup
							' link.
							sFront = "<img name='D" & EncodeDevice(_Rain8DeviceItem.DC) & "' src='/dalraTo/Images/cancel.gif'>" & "&nbsp;&nbsp;"
						End If

						' Choosing a file posts the row straight away through submitIt; no
						' separate submit button exists.
						fs.Add(FormatCell(sFront & "<input type='file' name='tempfile' size='20' onchange=" & Chr(34) & "{submitIt('D" & EncodeDevice(_Rain8DeviceItem.DC) & "');}" & Chr(34) & ">", TABLEROWODD, "1", "Center"))
						fs.Add("</form>")

						fs.Add("</tr>")
					End If
				End If
			Next
			fs.Add("</table>")
			Exit Sub
		Catch ex As Exception
			hsWritelogEx("dalraTo", _ThisFunctionName, ex.Message)
			Exit Sub
		End Try
	End Sub
	''' <summary>
	''' Moves an uploaded file into the Pictures folder as a .jpg, deleting the source once it is
	''' copied. An empty or missing path does nothing.
	''' </summary>
	Public Sub MoveEntryPicture(ByVal sPath As String, ByVal sName As String)
		Dim sFileName As String
		Dim sFinal As String
		Try
			If sPath = "" Then
				Exit Sub
			End If
			If File.Exists(sPath) = True Then
				' InStrRev is 1-based, so Substring(iIndex) takes the text after the separator.
				' For example, "a\b.jpg" gives 2 and then "b.jpg". A path with neither Slash nor
				' ":" is ignored.
				Dim iIndex As Integer = InStrRev(sPath, Slash)
				If iIndex = 0 Then
					iIndex = InStrRev(sPath, ":")
					If iIndex = 0 Then
						Exit Sub
					End If
				End If
				' With no name given, the text before the first dot is used: "photo.v1.png"
				' becomes "photo", saved as "photo.jpg".
				If sName = "" Then
					sFileName = sPath.Substring(iIndex)
					iIndex = InStr(sFileName, ".")
					If iIndex > 0 Then
						sFileName = sFileName.Substring(0, iIndex - 1)
					End If
				Else
					sFileName = sName
				End If
				sFinal = gDataPath & Slash & "HTML" & Slash & "dalraTo" & Slash & "Pictures" & Slash & sFileName & ".jpg"

				If rtbDebugLog = True Then hsWritelog("dalraTo Debug", "MoveEntryPicture sPath=" & sPath & ", sName=" & sName & ", Target=" & sFinal)

				' File.Copy without overwrite throws if the target exists, so any earlier picture
				' is deleted first.
				If File.Exists(sFinal) Then
					File.Delete(sFinal)
				End If
				System.IO.File.Copy(sPath, sFinal)
				System.IO.File.Delete(sPath)
			End If

			Exit Sub
		Catch ex As Exception
			hsWritelogEx("dalraTo", "MoveEntryPicture", ex.Message)
			Exit Sub
		End Try
	End Sub
	''' <summary>
	''' Handles one row's upload. It decodes the device from the posted form name, moves the cached
	''' file under a name derived from the device name and records the picture. A device that is not
	''' found is only logged.
	''' </summary>
	Public Sub AcceptPictureEntry(ByVal oRequest)
		Const _ThisFunctionName As String = "AcceptPictureEntry"
		Dim sDCPassed As String = ""
		Try

			Dim _HSExists As Integer
			' Substring(1) drops the "D" prefix that AddPictures puts on each form name.
			sDCPassed = Database.DecodeDevice(hsForm(oRequest, "clientinput").Substring(1))
			Dim sTempFile As String = hsForm(oRequest, "tempfile")
			If rtbDebugLog = True Then hsWritelog("dalraTo Debug", "AcceptPictureEntry DC=" & sDCPassed & ", Tempfile=" & sTempFile & ", Ref=" & hs.DeviceExists(sDCPassed))

			' When the posted value contains commas, only the text before the first comma is kept.
			Dim _Temp() As String = Split(sTempFile, ",")
			If _Temp.Length - 1 > 0 Then
				sTempFile = _Temp(0)
			End If
			' Only an upload saved in the cache folder is moved, under its own file name.
			If sTempFile <> "" Then sTempFile = gDataPath & Slash & "HTML" & Slash & "Cache" & Slash & Path.GetFileName(sTempFile)

			_HSExists = hs.DeviceExists(sDCPassed)
			If _HSExists > -1 Then
				Dim hsDevice As Object = hs.GetDevice(_HSExists)
				Dim sDeviceName, sPictureName As String
				If HS3 = True Then
					sDeviceName = oHS.Device_Name(hsDevice)
				Else
					sDeviceName = hsDevice.name
				End If
				' Spaces and Slash become "_" and apostrophes are removed, so "Front Lawn's"
				' becomes "Front_Lawns".
				sPictureName = Replace(Replace(Replace(sDeviceName, " ", "_"), Slash, "_"), "'", "")

				' With an empty temp file nothing is moved, but the dictionary entry is still
				' rebuilt from whatever sits at the target path.
				MoveEntryPicture(sTempFile, sPictureName)
				AddPictureToDictionary(sDeviceName, sPictureName)

			Else
				hsWritelog("dalraTo", "Accept Picture Entry: Device Code " & sDCPassed & " is not named on Wiring Page")
			End If

			Exit Sub
		Catch ex As Exception
			hsWritelogEx("dalraTo", _ThisFunctionName & " " & sDCPassed, ex.Message)
		End Try
	End Sub
	''' <summary>
	''' The first parameter receives the device name and becomes the PictureDictionary key. sFile is
	''' the file name without ".jpg".
	''' </summary>
	Private Sub AddPictureToDictionary(ByVal sPictureName As String, ByVal sFile As String)
		Const _ThisFunctionName As String = "AddPictureToDictionary"
		Try
			Dim sImage As String = sFile & ".jpg"
			Dim _ImageInfo As New ImageInfo
			_ImageInfo.ReadImageInfo(gDataPath & Slash & "HTML" & Slash & "dalraTo" & Slash & "Pictures" & Slash & sImage)
			Dim _PictureInfoItem As New PictureInfo
			With _PictureInfoItem
				' '.' is stored as '^' and turned back by AddPictures and PicturesPage:
				' "Front_Lawns.jpg" is stored as "Front_Lawns^jpg".
				.Filename = Replace(sImage, ".", "^")
				' The popup size is padded beyond the image, so a 640 by 480 image gives WIDTH 690
				' and HEIGHT 580.
				.HEIGHT = (_ImageInfo.HEIGHT + 100)
				.WIDTH = (_ImageInfo.WIDTH + 50)
			End With
			' Uploading again for the same device replaces its entry instead of adding a
			' duplicate.
			If PictureDictionary.ContainsKey(sPictureName) = True Then
				PictureDictionary.Item(sPictureName) = _PictureInfoItem
			Else
				PictureDictionary.Add(sPictureName, _PictureInfoItem)
			End If

			Exit Sub
		Catch ex As Exception
			hsWritelogEx("dalraTo", _ThisFunctionName & " " & sPictureName, ex.Message)
		End Try
	End Sub
	''' <summary>
	''' Collapses any run of spaces to one space.
	''' </summary>
	Private Function RemoveConsecutiveSpaces(ByVal sName As String) As String
		Dim sNewString As String = sName
		' Each Replace pass halves runs of spaces, so the loop repeats until no double space
		' remains. For example, four spaces become two, then one.
		While True
			Dim Index As Integer = InStr(sNewString, "  ")
			If Index = 0 Then
				Exit While
			End If
			sNewString = Replace(sNewString, "  ", " ")
		End While
		Return sNewString
		Exit Function
	End Function
End Module

''' <summary>
''' Holds what a picture popup needs: the file name with '^' in place of '.', and the padded width
''' and height as strings. The ProgId attribute gives the class a COM ProgId.
''' </summary>
<System.Runtime.InteropServices.ProgId("PictureInfo_NET.PictureInfo")> _
Public Class PictureInfo

	Private sHeight As String			 'Height of Picture
	Private sWidth As String			 'Width of Picture
	Private sFileName As String			' File Name
	Public Overloads Property HEIGHT() As String
		Get
			Return sHeight
			Exit Property
		End Get
		Set(ByVal Value As String)
			sHeight = Value
			Exit Property
		End Set
	End Property

	Public Overloads Property Filename() As String
		Get
			Return sFileName
			Exit Property
		End Get
		Set(ByVal Value As String)
			sFileName = Value
			Exit Property
		End Set
	End Property

	Public Overloads Property WIDTH() As String
		Get
			Return sWidth
			Exit Property
		End Get
		Set(ByVal Value As String)
			sWidth = Value
			Exit Property
		End Set
	End Property
End Class
