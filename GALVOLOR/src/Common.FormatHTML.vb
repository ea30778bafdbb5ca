' Builds the HTML status cell for one numbered status device and pushes it into the device table
' held by hs, together with an on/off status and a scaled numeric value. FormatHTML chooses an
' image path prefix, an optional calendar link and a per-index image and caption. It then compares
' each result with what hs already holds and writes only what differs. Any recorded difference
' stamps the device's last-change time, calls SendXapBSC and saves the device to the database.
' FormatSprinkler chains a single-zone update with an area and site status refresh and, when
' flagged, a limited prediction run.
Option Strict Off
Option Explicit On

Imports System
Imports System.Text
Imports Microsoft.VisualBasic

Partial Module Common

    ''' <summary>
    ''' Renders status device iStatusIndex from strValueIn and bStatus. Indices up to 99 use the
    ''' first house code, and indices above 99 use the second house code at index minus 99. The HTML
    ''' string, the status and the value are each compared with hs before writing. Repeating a call
    ''' with the same input therefore changes nothing and raises no notification.
    ''' </summary>
    Public Sub FormatHTML(ByVal iStatusIndex As Short, Optional ByVal strValueIn As String = "", Optional ByVal bStatus As Boolean = False)

        Dim l_Unit As String
        Dim l_Position As Integer
        Dim l_ZoneNumber As Short
        Dim l_String_In As String
        Dim vArray() As String

        Dim sPointer As String

        Dim iValue As Integer
        Dim sValueIn As String
        Dim sHousecode As String
        Dim iControl As Short
        Dim sOldDevice As String
        Dim sNewDevice As String
        Dim bSendCommand As Boolean
        Dim bEcho As Boolean
        Dim bclearchanges As Boolean
        Dim bPDSensor As Boolean
        Dim bInternet As Boolean
        Dim sNumber As String
        Dim bDeviceChanged As Boolean
        ' Accumulates the markup. It is disposed once its Value has been copied into sNewDevice.
        Dim HTMLString As FastString
        Try

            l_String_In = ""

            ' A narrow 2-pixel spacer that sits between the calendar icon and the status image.
            sPointer = "<img alt = ' ' src='/dalraTo/Images/Sensors/blank1.gif' width='2'>"

            ' Every status image tag is opened as "<img alt='name" and this fragment closes the
            ' alt and starts src, so later cases only append the path. Indices 87 and 88 get the
            ' bare root because their inactive branch adds its own Images folder.
            If iStatusIndex = 87 Or iStatusIndex = 88 Then  'Not rawMode yet
                l_String_In = "' src='/dalraTo/"
            Else
                l_String_In = "' src='/dalraTo/Images/"
            End If

            ' Empty input is treated as "0", so MakeNumber and the numeric cases below always get
            ' a value.
            If strValueIn = "" Then
                sValueIn = "0"
            Else
                ' Indices 60 and 61 always use "0", whatever value is passed.
                If (iStatusIndex > 59 And iStatusIndex < 62) Then
                    sValueIn = "0"
                Else
                    sValueIn = strValueIn
                End If
            End If

            ' Only the zone cases set this True, and that skips the device value update after the
            ' Select.
            bSendCommand = False

            sNumber = MakeNumber(sValueIn)
            bDeviceChanged = False
            bclearchanges = False
            ' When a case sets this False, a change to the string or value alone does not mark the
            ' device changed. A status change still does.
            bEcho = True
            bInternet = False
            HTMLString = New FastString
            ' For the hours-since reports the zone is iStatusIndex minus 45. A zone with a water
            ' meter name or calculated flow gets the calendar link below even when its index is
            ' not in the fixed list.
            If ((iStatusIndex >= ReportTypes.AHrsSince1) And (iStatusIndex <= ReportTypes.AHrsSince9)) Then
                l_ZoneNumber = CShort(iStatusIndex - 45)
                If Not rtsAreaWaterMeter(l_ZoneNumber) = "" Or rtbAreaCalculateFlow(l_ZoneNumber) Then
                    bInternet = True
                End If
            End If
            ' The device name is looked up at iStatusIndex itself here, while the other branches
            ' use iStatusIndex - 1.
            If iStatusIndex > 99 Then  'Just for site example
                HTMLString.Add("<table><td><a href=""#"" onClick=""popup('/calendar" & EncodeDevice(rtsHouseCode2 & CStr(iStatusIndex - 99)) & "'); " &
                               "return false;""><img alt='Calendar " & l_String_In & "Calendar.gif' height='16' width='16'></a>" & sPointer & "<img alt='" & rtsStatusDevices(iStatusIndex) & l_String_In)
            Else
                If rtiVersion <> VersionNumber.Classic Then
                    ' In non-Classic versions these indices get a calendar icon that opens a popup
                    ' for the encoded device code. All others get a spacer iconPixels + 2 wide, so
                    ' their status images line up with those that have the icon.
                    If iStatusIndex = 82 Or (iStatusIndex >= 37 And iStatusIndex <= 44) Or _
                    iStatusIndex = 69 Or iStatusIndex = 70 Or iStatusIndex = 68 Or _
                    iStatusIndex = 67 Or iStatusIndex = 71 Or iStatusIndex = 79 Or _
                    iStatusIndex = 78 Or iStatusIndex = 85 Or bInternet Or (iStatusIndex >= 54 And iStatusIndex <= 61) Then
                        HTMLString.Add("<table><td><a href=""#"" onClick=""popup('/calendar" & EncodeDevice(rtsHouseCode & CStr(iStatusIndex)) & "'); " &
                                       "return false;""><img alt='Calendar " & l_String_In & "Calendar.gif' height='16' width='16'></a>" & sPointer & "<img alt='" & rtsStatusDevices(iStatusIndex - 1) & l_String_In)
                    Else
                        HTMLString.Add("<table><td>" & "<img alt = ' ' src='/dalraTo/Images/Sensors/blank1.gif' width='" & CStr(Val(iconPixels) + 2) & "'><img alt='" & rtsStatusDevices(iStatusIndex - 1) & l_String_In)
                    End If
                Else
                    HTMLString.Add("<table><td>" & "<img alt = ' ' src='/dalraTo/Images/Sensors/blank1.gif' width='" & CStr(Val(iconPixels) + 2) & "'><img alt='" & rtsStatusDevices(iStatusIndex - 1) & l_String_In)
                End If
            End If

            'Don't add anything more (since addresses are fixed) - there should be pointers + images always.
            Select Case iStatusIndex - 1
                ' Cases test iStatusIndex - 1, so each case value is one less than the status
                ' index it handles.
                Case ReportTypes.ETRain, ReportTypes.ETRainArchive, ReportTypes.ETUto, ReportTypes.ETUtoArchive
                    HTMLString.Add("Sensors/evap" & iconSize & sValueIn)

                Case 0  ' 0 is Manual zoneon
                    If bStatus = True Then
                        HTMLString.Add("yes" & iconSize & "Watering Forced")
                    Else
                        HTMLString.Add("Sensors/blank1" & iconSize)
                    End If

                ' Covers status indices 2 to 27, 92 and 93. When active, indices 2 to 27 take
                ' their text from gInhibitReasonText, 92 shows Skip Tomorrow and 93 Manual Stop.
                ' sNumber becomes "0.01" or "0", which the value step turns into 1 or 0.
                Case 1 To 26, 91, 92  'All Program Inhibits and Skip Tomorrow, manual stop

                    If bStatus = True Then
                        HTMLString.Add("no" & iconSize)
                        If iStatusIndex <= 27 Then
                            HTMLString.Add(gInhibitReasonText(iStatusIndex))
                        Else
                            If iStatusIndex = 92 Then
                                HTMLString.Add("Skip Tomorrow")
                            Else
                                HTMLString.Add("Manual Stop")
                            End If
                        End If
                        sNumber = "0.01"

                    Else
                        HTMLString.Add("Sensors/blank1" & iconSize)
                        sNumber = "0"

                    End If

                Case ReportTypes.Rain1To5 To ReportTypes.Rain31To35  '27 to 31

                    If bStatus = True Then
                        l_Unit = CStr(CShort(iStatusIndex - 32) - 1)
                        ' CDbl throws on non-numeric text, and the Catch then logs it before
                        ' anything is written to hs.
                        HTMLString.Add("Sensors/Rain" & l_Unit & iconSize & Math.Round(CDbl(sValueIn), 2))
                    Else
                        HTMLString.Add("Sensors/blank1" & iconSize & Math.Round(CDbl(sValueIn), 2))
                    End If

                Case ReportTypes.UtoMax, ReportTypes.UtoMaxArchive, ReportTypes.UtoMaxSeason, ReportTypes.UtoMaxCrop, ReportTypes.UtoMaxCropDaily, ReportTypes.UtoMaxSeasonDaily, ReportTypes.UtoMaxArchiveDaily, ReportTypes.UtoMaxMoDaily
                    HTMLString.Add("Sensors/evap" & iconSize & sValueIn)

                Case ReportTypes.WaterUsed  '83
                    If bStatus = True Then
                        HTMLString.Add("Sensors/evap" & iconSize & sValueIn)
                    Else
                        HTMLString.Add("Sensors/blank1" & iconSize & sValueIn)
                    End If
                    bSendCommand = False

                ' Status indices 45 to 53 read zones 0 to 8 of rtiAreaMinutesRemaining. Setting
                ' bSendCommand leaves the stored device value untouched for these.
                Case 44 To 52
                    If bStatus = True Then
                        HTMLString.Add("SprinklerOn" & iconSize & rtiAreaMinutesRemaining(iStatusIndex - 45) & "&nbsp;Minutes Left")
                    Else
                        HTMLString.Add("Sensors/blank1" & iconSize)
                        If sValueIn <> "0" Then
                            HTMLString.Add(sValueIn)
                        End If
                    End If
                    bSendCommand = True

                Case ReportTypes.WindAverage, ReportTypes.WindAverageArchive
                    HTMLString.Add("Sensors/AverageWind" & iconSize & sValueIn)
                Case ReportTypes.SolarArchive, ReportTypes.Lux
                    HTMLString.Add("Sensors/light" & iconSize & sValueIn)

                Case ReportTypes.SolarRadiation
                    HTMLString.Add("Sensors/light" & iconSize)
                    ' InStr is 1-based, so the unit goes just before the first "<". For example
                    ' "500<br>" becomes "500w/m2&nbsp;<br>".
                    l_Position = InStr(sValueIn, "<")
                    If l_Position > 0 Then
                        HTMLString.Add(sValueIn.Substring(0, l_Position - 1) & "w/m2&nbsp;" & sValueIn.Substring(l_Position - 1))
                    Else
                        HTMLString.Add(sValueIn & "&nbsp;w/m2")
                    End If

                Case ReportTypes.DailyRain, ReportTypes.DailyRainArchive
                    HTMLString.Add("Sensors/DailyRain" & iconSize & sValueIn)

                Case ReportTypes.ExtHum
                    HTMLString.Add("Sensors/humidity" & iconSize & sValueIn)

                ' Val reads leading digits, so "12abc" selects Weather/12 and plain text selects
                ' Weather/0.
                Case ReportTypes.Forecast
                    HTMLString.Add("Weather/")
                    HTMLString.Add(Val(sValueIn))
                    HTMLString.Add(iconSize)

                Case ReportTypes.Forecast8
                    'manage image size
                    vArray = Split(sValueIn, "|")
                    ' Discards the prefix built above, including any calendar link, and rebuilds
                    ' the cell with one weather image per "|"-separated value. Non-numeric entries
                    ' become image 0. Math.Round rounds halves to even, so 2.5 gives 2.
                    HTMLString.Reset_Renamed()

                    HTMLString.Add("<table><td>")
                    HTMLString.Add("<img alt = ' ' src='/dalraTo/Images/Sensors/blank1.gif' width='" & CStr(Val(iconPixels) + 2) & "'>")
                    For l_Position = 0 To vArray.Length - 1
                        HTMLString.Add("<img alt='" & rtsStatusDevices(iStatusIndex - 1) & l_String_In)
                        HTMLString.Add("Weather/")
                        If IsNumeric(vArray(l_Position)) Then
                            HTMLString.Add(Math.Round(System.Convert.ToDouble(vArray(l_Position))))
                        Else
                            HTMLString.Add("0")
                        End If
                        HTMLString.Add(".gif' height='" & iconPixels & "' width='" & iconPixels & "'>")
                    Next
                Case ReportTypes.ExtTemp, ReportTypes.IntTemp
                    HTMLString.Add("Temperatures/")
                    ' With Option Strict Off the string sNumber is converted for these
                    ' comparisons. Above 169 picks hot and below -59 picks cold; otherwise the
                    ' rounded value is used, so 71.6 gives 72.gif.
                    If (sNumber * 1 > 169) Then
                        HTMLString.Add("hot")
                    ElseIf (sNumber * 1 < -59) Then
                        HTMLString.Add("cold")
                    Else
                        HTMLString.Add(Math.Round(sNumber * 1))
                    End If
                    HTMLString.Add(".gif' height='" & iconPixels & "' width='" & iconPixels & "'>")
                    ' InStr is 1-based, so Substring(l_Position) starts just after the first
                    ' underscore. For example "72_72 F" puts the caption "72 F" in a second cell.
                    l_Position = InStr(sValueIn, "_")
                    If l_Position > 0 Then
                        HTMLString.Add("<img alt=' ' src='/dalraTo/Images/Sensors/blank3.gif'></td><td valign='middle' align='left'>")
                        HTMLString.Add(sValueIn.Substring(l_Position))
                    End If
                Case ReportTypes.Forecast24, ReportTypes.ForecastD2, ReportTypes.ForecastD3
                    ' Same rebuild as Forecast8 but with temperature images, one per "|" value,
                    ' clamped with the same hot and cold limits. Val turns a non-numeric part into
                    ' 0.
                    HTMLString.Reset_Renamed()

                    vArray = Split(sValueIn, "|")
                    HTMLString.Add("<table><td>")
                    HTMLString.Add("<img alt = ' ' src='/dalraTo/Images/Sensors/blank1.gif' width='" & CStr(Val(iconPixels) + 2) & "'>")
                    For l_Position = 0 To vArray.Length - 1
                        HTMLString.Add("<img alt='" & rtsStatusDevices(iStatusIndex - 1) & l_String_In)
                        HTMLString.Add("Temperatures/")
                        If (Val(vArray(l_Position)) > 169) Then
                            HTMLString.Add("hot")
                        ElseIf (Val(vArray(l_Position)) < -59) Then
                            HTMLString.Add("cold")
                        Else
                            HTMLString.Add(Math.Round(CDbl(CStr(Val(vArray(l_Position))))))
                        End If
                        HTMLString.Add(".gif' height='" & iconPixels & "' width='" & iconPixels & "'>")
                    Next

                ' Status indices 54 to 61 and DailyFlow show the flow rounded to a whole number.
                ' rtbMetricRain picks the litre or gallon label.
                Case 53 To 60, ReportTypes.DailyFlow  ' 8 water Meters and Total water used (84)
                    HTMLString.Add("Sensors/Flow" & iconSize & Math.Round(Val(sValueIn), 0))
                    If rtbMetricRain Then
                        HTMLString.Add("&nbsp;ltr")
                    Else
                        HTMLString.Add("&nbsp;gal")
                    End If

                ' Status indices 87 and 88. When active the clock image is used. If the matching
                ' host device is off, a resumed message is traced with a flag telling whether the
                ' last read time is later than that device's last change. gLastForecast or
                ' gLastWeather is then set to Now.
                Case 86, 87
                    If bStatus = True Then
                        HTMLString.Add("clock")
                        Dim l_TestDevice As String  'Need in case value is not a date
                        l_TestDevice = gLastReadTime
                        ' A fixed fallback date keeps CDate from failing on a missing or malformed
                        ' read time.
                        If Not Information.IsDate(l_TestDevice) Then
                            l_TestDevice = "1/1/2000"
                        End If
                        If iStatusIndex = 87 Then
                            '8/6/2010 -  make sure cannot keep trying to get forecast after monthly is finished DB corruption
                            If hs.isOff(rtsHouseCode & CStr(87)) Then
                                bPDSensor = DateTime.Compare(CDate(l_TestDevice), hs.DeviceLastChange(rtsHouseCode & CStr(87))) > 0  'Good trick no error catch needed.
                                gClearNotifyMessage = True
                                TraceMessage("Internet Forecast updates have resumed", True, bPDSensor)
                            End If
                            gLastForecast = Now
                        Else
                            If hs.isOff(rtsHouseCode & CStr(88)) Then
                                bPDSensor = DateTime.Compare(CDate(l_TestDevice), hs.DeviceLastChange(rtsHouseCode & CStr(88))) > 0  'Good trick no error catch needed.
                                gClearNotifyMessage = True
                                TraceMessage("Internet Weather updates have resumed", True, bPDSensor)
                            End If
                            gLastWeather = Now
                        End If
                    Else
                        ' l_String_In for these indices lacks the Images folder, so the path is
                        ' completed here.
                        HTMLString.Add(Slash & "Images" & Slash & "no")
                    End If

                    HTMLString.Add(iconSize & sValueIn)
                    ' A new caption or value for these feeds alone therefore does not stamp a
                    ' change or notify.
                    bEcho = False

                Case ReportTypes.Current, ReportTypes.Weather '88/89
                    ' Inverted compared with most cases: the no image is shown when bStatus is
                    ' False.
                    If bStatus = False Then
                        HTMLString.Add("no" & iconSize & sValueIn)
                    Else
                        HTMLString.Add("Sensors/blank1" & iconSize & sValueIn)
                    End If

                Case 32 To 35, 85, 95 To 98
                    HTMLString.Add("Sensors/blank1" & iconSize & sValueIn)

                Case ReportTypes.Mode
                    HTMLString.Add("Sensors/blank3" & iconSize)
                    If bStatus Then
                        HTMLString.Add("Manual")
                    Else
                        HTMLString.Add("Auto")
                    End If

                Case ReportTypes.NewVer
                    If bStatus Then
                        HTMLString.Add("NewVersion" & iconSize & sValueIn)
                    Else
                        HTMLString.Add("Sensors/blank1" & iconSize & sValueIn)
                    End If

                Case Else
                    ' Any unlisted index shows the wide blank spacer followed by the raw value.
                    HTMLString.Add("Sensors/blank3" & iconSize & sValueIn)
            End Select

            HTMLString.Add("</font></td></table>")
            ' Uses the same mapping as the prefix, so status index 101 addresses the second house
            ' code plus "2".
            If iStatusIndex > 99 Then  'Just for site example
                sHousecode = rtsHouseCode2 & CStr(iStatusIndex - 99)
            Else
                sHousecode = rtsHouseCode & CStr(iStatusIndex)
            End If

            sOldDevice = hs.DeviceString(sHousecode)
            sNewDevice = HTMLString.Value
            ' Writes only when the markup differs. Whether that counts as a change follows bEcho.
            If sNewDevice <> sOldDevice Then
                hs.SetDeviceString(sHousecode, sNewDevice)
                bDeviceChanged = bEcho
            End If
            HTMLString.Dispose()
            HTMLString = Nothing
            ' 2 is written for active and 3 for inactive. A mismatch is always treated as a
            ' change, regardless of bEcho.
            If bStatus = True Then iControl = 2 Else iControl = 3
            If hs.DeviceStatus(sHousecode) <> iControl Then
                hs.SetDeviceStatus(sHousecode, iControl)
                bDeviceChanged = True
                ' Only a status change sets bclearchanges, which is then passed to SendXapBSC.
                bclearchanges = True
            End If

            If Not bSendCommand Then

                ' The value is stored in hundredths: ValNum(sNumber) times 100, so 0.01 gives 1
                ' and 23.45 gives 2345.
                iValue = CInt(ValNum(sNumber) * 100)

                If hs.DeviceValue(sHousecode) <> iValue Then
                    Dim sTemp As String
                    sTemp = sHousecode
                    If sTemp <> "" Then
                        sTemp = sTemp.Substring(0, 1).ToUpper
                    End If
                    ' A differing value is always written. It counts as a change only when the
                    ' device code's first letter, uppercased, equals one of the two house codes
                    ' and bEcho is set.
                    If sTemp = rtsHouseCode Or sTemp = rtsHouseCode2 Then

                        bDeviceChanged = bDeviceChanged Or bEcho
                    End If
                    hs.SetDeviceValue(sHousecode, iValue)
                End If
            End If

            If bDeviceChanged = True Then
                ' The last-change time is set before SaveDeviceToDB, so the saved record includes
                ' the new time.
                hs.SetDeviceLastChange(sHousecode, Now)
                SendXapBSC(sHousecode, bclearchanges)
                SaveDeviceToDB(sHousecode)
            End If
        Catch Ex As Exception

            ' An exception stops processing where it occurs. Writes already made to hs stay, and
            ' the remaining updates and notifications are skipped.
            hsWritelogEx("dalraTo", "FormatHTML", Ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Updates the single zone first, then calls UpdateAreaAndSiteStatus. LimitedPrediction runs
    ''' only when rtbTouchUpdateNeeded is set. An exception in any step skips the later ones and is
    ''' logged under this method's name.
    ''' </summary>
    Public Sub FormatSprinkler(ByVal sDeviceCode As String, ByVal sOnOff As String, Optional ByVal bDontUpdateAliasTime As Boolean = False)
        Try
            FormatSprinklerZoneOnly(sDeviceCode, sOnOff, bDontUpdateAliasTime)
            oRealTimeClass.UpdateAreaAndSiteStatus()

            If rtbTouchUpdateNeeded Then
                LimitedPrediction("FormatSprinkler")
            End If
        Catch Ex As Exception

            hsWritelogEx("dalraTo", "FormatSprinkler", Ex.Message)
        End Try
    End Sub


End Module
