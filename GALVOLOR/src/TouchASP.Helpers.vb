' Helpers for a touch-screen web page: they pick unit suffixes and rounding for status values,
' format a zone's start and end times, build thumbnail images for zones and areas, list active
' inhibits, and emit HTML or JavaScript snippets. All of them read shared state in the RTData and
' GlobalData arrays, indexed by zone, area or status number. MakeZoneThumbnails writes images
' named Z plus a zone number and A plus an area number. The scroll-arrow markup points at images
' with that same Z naming. The button helpers produce pages whose onload script swaps an image in
' the parent document.
Imports System.IO

Partial Module TouchASP

    ''' <summary>
    ''' Looks up the status type name at iStatusIndex and maps it to a unit, choosing metric or
    ''' imperial from the RTData flags. For example, "RainToday" with rtbMetricRain False gives "
    ''' in". Switch, Text, Relay, Index, unknown types and an index at or past the array length all
    ''' give an empty string.
    ''' </summary>
    Public Function MeasurementSuffix(ByVal iStatusIndex As Short) As String
        Dim sAns As String
        Dim sControlType As String

        sAns = ""

        ' Only the upper bound is checked here.
        If iStatusIndex < RTData.rtsStatusType.Length Then
            sControlType = RTData.rtsStatusType(iStatusIndex)
            Select Case sControlType
                Case "Switch"
                Case "RainToday"
                    If RTData.rtbMetricRain Then sAns = " mm" Else sAns = " in"
                Case "Text"
                Case "Moisture"
                    sAns = "%"
                Case "Relay"
                Case "WaterFlow"
                    ' Water flow follows the rain metric flag, not a flag of its own.
                    If RTData.rtbMetricRain Then sAns = " ltr" Else sAns = " gal"
                Case "WindSpeed"
                    If RTData.rtbMetricWind Then sAns = " kph" Else sAns = " mph"
                Case "Index" ' nothing
                Case "Temperature"
                    If RTData.rtbMetricTemp Then sAns = " C" Else sAns = " F"
                Case "Humidity"
                    sAns = "%"
                Case Else
            End Select
        Else
            sAns = ""
        End If

        Return sAns
    End Function

    ''' <summary>
    ''' Returns the number of decimal places to show. Rain in inches gets 2 while metric rain gets
    ''' 0. The RuntimeFactor slot gets 2, and everything else gets 0.
    ''' </summary>
    Public Function MeasurementRound(ByVal iStatusIndex As Short) As Short
        Dim iRound As Short

        iRound = 0

        If iStatusIndex < RTData.rtsStatusType.Length Then
            If RTData.rtsStatusType(iStatusIndex) = "RainToday" Then
                If Not RTData.rtbMetricRain Then iRound = 2
            ElseIf iStatusIndex = GlobalData.eStatusType.RuntimeFactor Then
                iRound = 2
            End If
        End If

        Return iRound
    End Function

    ''' <summary>
    ''' Returns three strings: a day label, the start time, and the end time, which is the start
    ''' plus the zone's duration in minutes. Callers can rely on all three slots being filled, even
    ''' on error.
    ''' </summary>
    Public Function FormatDate(ByVal dDate As Date, ByVal iZone As Short, ByVal bManualMode As Boolean) As String()
        Dim sDates(2) As String
        Dim iDuration As Short
        Dim slevel As String
        Dim HSServerDate, DeviceDate As String
        Dim bDevice As Boolean
        Dim iArea As Short
        Dim iTSlot As Short
        Dim ex As Exception

        Try

            ' IsDate on "13/1/2000" succeeds only when the current culture reads day-first dates.
            ' That result picks 24-hour times padded with non-breaking spaces over 12-hour times
            ' with AM/PM.
            bDevice = IsDate("13/1/2000")

20:
            If dDate.Date = DateAdd(DateInterval.Day, 1, Now.Date) Then
30:
                slevel = "Tomorrow"
40:
            ElseIf dDate.Date = Now.Date Then
50:
                slevel = "Today"
60:
            Else ' use day name
70:
                ' Weekday with Sunday first gives 1 to 7, so subtracting 1 indexes rtsDayOfWeek
                ' from 0 to 6. The first three letters are then joined to the formatted day, for
                ' example a "Mon" prefix plus "-".
                slevel = RTData.rtsDayOfWeek(Weekday(dDate, FirstDayOfWeek.Sunday) - 1).Substring(0, 3) & "-" & Rain8Module.FormattedDay(dDate)
80:
            End If

110:
            If bManualMode Then
120:
                ' Manual runs use the zone's fixed manual duration with no time-slot lookup.
                iDuration = RTData.rtiZoneManualDuration(iZone)
130:
            Else
140:
                iArea = RTData.rtiZoneArea(iZone)

150:
                If iArea >= 0 Then
160:
                    iTSlot = Rain8Module.LastValidTimeSlot(iArea)
170:
                Else
180:
                    ' A zone with no area (negative index) falls back to slot 0, and its duration
                    ' is not scaled below.
                    iTSlot = 0 ' default to the last day slot, to keep this setting from crashing
190:
                End If

200:
                If iArea >= 0 Then
210:
                    ' The monthly duration for the slot is multiplied by the area's next-start
                    ' factor. For example, 10 minutes with a factor of 2 gives 20.
                    iDuration = RTData.rtiZoneDurationMonth(iTSlot, iZone) * RTData.rtnAreaNextStartDuration(RTData.rtiZoneArea(iZone))
220:
                Else
230:
                    iDuration = RTData.rtiZoneDurationMonth(iTSlot, iZone)
240:
                End If
250:
            End If

            If bDevice Then
                HSServerDate = dDate.ToString("HH:mm") & "&nbsp;&nbsp;&nbsp;"
                ' DateAdd with "n" adds minutes. A 06:00 start with a 20-minute duration ends at
                ' 06:20, or "06:00 AM" to "06:20 AM" in 12-hour form.
                DeviceDate = DateAdd("n", iDuration, dDate).ToString("HH:mm") & "&nbsp;&nbsp;&nbsp;"
            Else
                HSServerDate = dDate.ToString("hh:mm tt")
                DeviceDate = DateAdd("n", iDuration, dDate).ToString("hh:mm tt")
            End If
90:
            sDates(0) = slevel
100:
            sDates(1) = HSServerDate
251:
            sDates(2) = DeviceDate
270:
            FormatDate = sDates
        Catch ex
290:
            ' Any failure is logged and yields three empty strings.
            Call hsWritelog("dalraTo", "FormatDate")
            sDates(0) = ""
            sDates(1) = ""
            sDates(2) = ""
            FormatDate = sDates
        End Try
    End Function

    ''' <summary>
    ''' For each zone whose device exists, picks a source picture and writes a labelled thumbnail as
    ''' Z plus the zone number, then does the same for areas 0 to 7 as A plus the area number. The
    ''' lookup order is: a PictureDictionary entry keyed by the device or area name, then a .jpg of
    ''' that name in Pictures, then the blank button image. bDoOnlyNewFiles suppresses only
    ''' dictionary-mapped pictures; the fallback cases are regenerated on every call. An exception
    ''' is logged and ends the remaining work.
    ''' </summary>
    Public Sub MakeZoneThumbnails(ByVal bDoOnlyNewFiles As Boolean)
        Dim i As Short
        Dim z As Short
        Dim iFile As Integer
        Dim sOutputName As String
        Dim sInfo As String
        Dim sInputName As String
        Dim sImagePath As String
        Dim sZonePath As String
        Dim doit As Boolean
        Dim sConfigPicture As String
        Dim oPictures As Object
        Dim ex As Exception

        Try
20:
            sZonePath = gDataPath & Slash & "HTML" & Slash & "dalraTo" & Slash & "Buttons" & Slash
30:
            sImagePath = gDataPath & Slash & "HTML" & Slash & "dalraTo" & Slash & "Pictures" & Slash

40:
            For z = 0 To RTData.rtiZoneUbound
50:
                iFile = GlobalData.hs.DeviceExists(RTData.rtsZoneDeviceCode(z))
60:
                ' A lookup result below 0 means the zone device was not found, and the zone is
                ' skipped.
                If iFile > -1 Then
                    oPictures = GlobalData.hs.GetDevice(iFile)

                    ' The device name is read through the HS3 interface or from the device
                    ' object's name property, depending on the HS3 flag.
                    If HS3 Then
                        sInfo = GlobalData.oHS.Device_Name(oPictures)
                    Else
                        sInfo = oPictures.name
                    End If
80:
                    ' Version 0 uses the blank image for every zone regardless of any picture
                    ' mapping.
                    If RTData.rtiVersion = 0 Then
90:
                        sInputName = sZonePath & "Blue_Blank.jpg"
100:
                        doit = True
110:
                    Else
120:
                        If GlobalData.PictureDictionary.ContainsKey(sInfo) Then
130:
                            ' The stored filename has "^" in place of ".", so it is converted back
                            ' before use.
                            sInputName = sImagePath & Replace(GlobalData.PictureDictionary.Item(sInfo).Filename, "^", ".")
140:
                            doit = Not bDoOnlyNewFiles
150:
                        ElseIf System.IO.File.Exists(sImagePath & sInfo & ".jpg") Then
160:
                            sInputName = sImagePath & sInfo & ".jpg"
170:
                            doit = True
180:
                        Else
190:
                            sInputName = sZonePath & "Blue_Blank.jpg"
200:
                            doit = True
210:
                        End If
220:
                    End If
230:
                    If doit Then
240:
                        sOutputName = sZonePath & "Z" & z & ".jpg"
                        ' With gPictureLabel set, the label is the device name alone; otherwise
                        ' the decoded display code is placed in front of the name.
                        If GlobalData.gPictureLabel Then
                            sConfigPicture = sInfo
                        Else
                            sConfigPicture = DecodeHTML(DisplayDC(RTData.rtsZoneDeviceCode(z))) & " " & sInfo
                        End If
250:
                        Call MakeThumbnail(sInputName, sOutputName, sConfigPicture)
260:
                    End If
270:
                End If
280:
            Next z

290:
            For i = 0 To 7
300:
                sInfo = GlobalData.gAreaName(i)

310:
                If GlobalData.PictureDictionary.ContainsKey(sInfo) Then
320:
                    sInputName = sImagePath & Replace(GlobalData.PictureDictionary.Item(sInfo).Filename, "^", ".")
330:
                    doit = Not bDoOnlyNewFiles
340:
                ElseIf System.IO.File.Exists(sImagePath & sInfo & ".jpg") Then
350:
                    sInputName = sImagePath & sInfo & ".jpg"
360:
                    doit = True
370:
                Else
380:
                    sInputName = sZonePath & "Blue_Blank.jpg"
390:
                    doit = True
400:
                End If
410:
                If doit Then
420:
                    sOutputName = sZonePath & "A" & i & ".jpg"
430:
                    ' Labels are 1-based, so i = 0 is written as "Area 1" followed by the area
                    ' name.
                    Call MakeThumbnail(sInputName, sOutputName, "Area " & (i + 1) & " " & sInfo)
440:
                End If
450:
            Next i

        Catch ex
470:
            Call hsWritelogEx("dalraTo", "MakeZoneThumbnails", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Returns the tags for the stylesheet named by sStyleSheet and the slider's CSS and three
    ''' scripts.
    ''' </summary>
    Private Function TouchIncludes() As String
        Dim s As String

        Using s7 As New FastString
            With s7
                .Add("<link rel=""stylesheet"" type=""text/css"" href=""/dalraTo/" & sStyleSheet & ".css"">")
                .Add("<link type=""text/css"" rel=""StyleSheet"" href=""/dalraTo/Buttons/slider/slider.css"" />")
                .Add("<script type=""text/javascript"" src=""/dalraTo/Buttons/slider/range.js""></script>")
                .Add("<script type=""text/javascript"" src=""/dalraTo/Buttons/slider/timer.js""></script>")
                .Add("<script type=""text/javascript"" src=""/dalraTo/Buttons/slider/slider.js""></script>")
                s = .Value
                .Dispose() : End With : End Using

        TouchIncludes = s
    End Function
    ''' <summary>
    ''' Collects the reason texts of inhibit devices that are on, where each device is addressed as
    ''' the house code plus a number. Numbers 2 to 10 and 19 to 27 are checked for every call.
    ''' Numbers 11 to 18 are per area: a negative iArea checks all eight, otherwise only iArea + 11,
    ''' so area 3 checks device 14.
    ''' </summary>
    Public Function ActiveInhibitsCollection(ByVal iArea As Short) As List(Of String)
        Dim i As Short
        Dim iStatus As Short
        Dim lsAns As New List(Of String)
        Dim ex As Exception

        Try

            For i = 2 To 10
30:
                If hs.isOn(RTData.rtsHouseCode & i) Then
40:
                    lsAns.Add(gInhibitReasonText(i))
50:
                End If
            Next i

20:

            For i = 19 To 27
31:
                If hs.isOn(RTData.rtsHouseCode & i) Then
41:
                    lsAns.Add(gInhibitReasonText(i))
51:
                End If
            Next i

            If iArea < 0 Then
22:
                For i = 11 To 18
32:
                    If hs.isOn(RTData.rtsHouseCode & i) Then
42:
                        lsAns.Add(gInhibitReasonText(i))
52:
                    End If
                Next i
            Else
                i = iArea + 11
33:
                If hs.isOn(RTData.rtsHouseCode & i) Then
43:
                    lsAns.Add(gInhibitReasonText(i))
53:
                End If
            End If
70:

            ActiveInhibitsCollection = lsAns

        Catch ex
90:
            Call hsWritelogEx("dalraTo", "ActiveInhibitsCollection", ex.Message)
            ' On error, the reasons gathered before the failure are still returned.
            ActiveInhibitsCollection = lsAns
        End Try
    End Function
    ''' <summary>
    ''' Wraps ButtonCommand in a page whose body onload runs the image swap, so loading it in a
    ''' child frame updates the parent page.
    ''' </summary>
    Private Function ChangeButton(ByVal sName As String, ByVal sAlt As String, ByVal sPath As String) As String
        Dim s As String

        Using s7 As New FastString
            With s7
                .Add("<HTML><Head>")
                .Add("<script type=""text/javascript"">")
                .Add("  function changeButton() {" & vbNewLine)

                .Add(ButtonCommand(sName, sAlt, sPath))

                .Add("  };" & vbNewLine)
                .Add("  </script>" & vbNewLine)
                .Add("<Body onload='changeButton()'></body></html>")
                s = .Value
                .Dispose() : End With : End Using

        ChangeButton = s
    End Function
    ''' <summary>
    ''' Decodes the device code and returns the first zone whose code matches. An empty input or no
    ''' match returns iDefaultZone.
    ''' </summary>
    Private Function GetZoneIndex(ByVal sEncodedDC As String, ByVal iDefaultZone As Short) As Short
        Dim i As Short

        If sEncodedDC <> "" Then
            Dim sDC As String
            sDC = DecodeDevice(sEncodedDC)

            For i = 0 To rtiZoneUbound
                If rtsZoneDeviceCode(i) = sDC Then
                    Return i
                End If
            Next
        End If

        Return iDefaultZone
    End Function
    ''' <summary>
    ''' Builds JavaScript that, only if the parent document has an image named sName, sets that
    ''' image's alt text and source.
    ''' </summary>
    Private Function ButtonCommand(ByVal sName As String, ByVal sAlt As String, ByVal sPath As String) As String
        Dim s As String

        Using s7 As New FastString
            With s7
                .Add("if (parent.document.images['" & sName & "']){")
                .Add("    parent.document.images['" & sName & "'].alt='" & sAlt & "';")
                .Add("    parent.document.images['" & sName & "'].src='" & sPath & "';}")
                s = .Value
                .Dispose() : End With : End Using

        ButtonCommand = s
    End Function

    ''' <summary>
    ''' Same page as ChangeButton, but the caller's sOther script runs inside changeButton before
    ''' the image swap.
    ''' </summary>
    Private Function ChangeZoneButton(ByVal sName As String, ByVal sAlt As String, ByVal sPath As String, ByVal sOther As String) As String
        Dim s As String

        Using s7 As New FastString
            With s7
                .Add("<HTML><Head>")
                .Add("<script type=""text/javascript"">")
                .Add("  function changeButton() {" & vbNewLine)
                .Add(sOther)
                .Add(ButtonCommand(sName, sAlt, sPath))

                .Add("  };" & vbNewLine)
                .Add("  </script>" & vbNewLine)
                .Add("<Body onload='changeButton()'></body></html>")
                s = .Value
                .Dispose() : End With : End Using

        ChangeZoneButton = s

    End Function

    ''' <summary>
    ''' Ends a zone's automatic run for areas 0 to 7 and does nothing for any other area value. It
    ''' backdates the zone's last change so its run time plus 2 minutes already lies in the past. It
    ''' also turns off the area's fertigation device if it is not off, marks the run time 9999, and
    ''' then waits for the watering evaluation.
    ''' </summary>
    Public Sub StopAutoModeZone(ByVal iZoneServer As Short)
        Dim iArea As Short
        Dim iTSlot As Short
        Dim ex As Exception

        Try
20:
            iArea = RTData.rtiZoneArea(iZoneServer)
30:
            If iArea >= 0 And iArea < 8 Then
40:
                iTSlot = Rain8Module.LastValidTimeSlot(iArea)

50:
                If Rain8Module.Override Then
60:
                    ' With override active, a 15-minute manual duration sets the last change to 17
                    ' minutes before now.
                    RTData.rtdZoneDeviceLastChange(iZoneServer) = DateAdd(DateInterval.Minute, (-RTData.rtiZoneManualDuration(iZoneServer) - 2), Now)
70:
                Else
80:
                    ' The extra 2 minutes sit inside the scaled term, so a duration of 10 with a
                    ' factor of 2 moves the time back (10 + 2) × 2 = 24 minutes.
                    RTData.rtdZoneDeviceLastChange(iZoneServer) = DateAdd(DateInterval.Minute, (-(RTData.rtiZoneDurationMonth(iTSlot, iZoneServer)) - 2) * RTData.rtnAreaNextStartDuration(iArea), Now)
90:
                End If

                ' shut off fertigation
100:
                If RTData.rtsAreaFertDeviceCode(iArea) <> "" Then
110:
                    If Not hs.isOff(RTData.rtsAreaFertDeviceCode(iArea)) Then
120:
                        RTData.oRealTimeClass.SendFertCommand(RTData.rtsAreaFertDeviceCode(iArea), "OFF", iArea)
130:
                    End If
140:
                End If

                RTData.rtnZoneRunTime(iZoneServer) = 9999

150:
                RTData.oRealTimeClass.WaitForEvaluateWaterNow()
160:
            End If
        Catch ex
180:
            Call hsWritelogEx("dalraTo", "StopAutoModeZone", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Expects at least three entries, as returned by FormatDate. In 12-hour form this gives "Today
    ''' 06:00 AM&amp;nbsp;to&amp;nbsp;06:20 AM", and during the off season it gives the shutdown
    ''' text instead.
    ''' </summary>
    Public Function SeasonalTime(ByVal sStartTime() As String) As String
        If rtbNotInSeason Then
            Return "Seasonal Shutdown"
        Else
            Return sStartTime(0) & " " & sStartTime(1) & "&nbsp;to&nbsp;" & sStartTime(2)
        End If
    End Function
    ''' <summary>
    ''' Passes each character of sName through EncodeCharacter and builds the control image path
    ''' from the joined result.
    ''' </summary>
    Public Function MakeTouchControl(ByVal sName As String) As String
        Dim i As Integer
        Using s As New FastString
            With s
                For i = 1 To sName.Length
                    .Add(EncodeCharacter(sName.Substring(i - 1, 1)))
                Next i
                MakeTouchControl = "/dalraTo/Buttons/Control_" & .Value & ".jpg"
                .Dispose() : End With : End Using
    End Function
    ''' <summary>
    ''' Builds the left scroll link that calls scrollleft(), showing the Prev arrow with two zone
    ''' thumbnails named J0 and J2. Any error returns an empty string.
    ''' </summary>
    Private Function ScrollTouchArrowLeft(ByVal iZoneServerLeft As Short, ByVal iZoneServerRight As Short) As String
        Dim s As String
        Dim ex As Exception

        Try
            Using s7 As New FastString
                With s7
30:
                    .Add("<div id='left_arrow'><div>")
40:
                    .Add("<a class='p5' href='javascript:scrollleft()'><img  border='0' src='/dalraTo/Buttons/Prev.jpg'>")

50:
                    .Add("<img class='col1L' name='J0' src='" & sButtonPath & "Z" & iZoneServerLeft & ".jpg'>")
60:
                    .Add("<img class='col3L' name='J2' src='" & sButtonPath & "Z" & iZoneServerRight & ".jpg'>")
70:
                    .Add("</a></div></div>")
80:
                    s = .Value
                    .Dispose() : End With : End Using
90:
            ScrollTouchArrowLeft = s
        Catch ex
110:
            Call hsWritelog("dalraTo", "ScrollTouchArrowLeft")
            ScrollTouchArrowLeft = ""
        End Try
    End Function
    ''' <summary>
    ''' Mirrors the left arrow: it calls scrollright() with the Next arrow and thumbnails named K0
    ''' and K2, and returns an empty string on error.
    ''' </summary>
    Private Function ScrollTouchArrowRight(ByVal iZoneServerLeft As Short, ByVal iZoneServerRight As Short) As String
        Dim s As String
        Dim ex As Exception

        Try
            Using s7 As New FastString
                With s7
30:
                    .Add("<div id='right_arrow'><div><a class='p4' href='javascript:scrollright()'><img border='0' src='/dalraTo/Buttons/Next.jpg' width='40'>")
40:
                    .Add("<img  class='col1R' name='K0' src='" & sButtonPath & "Z" & iZoneServerLeft & ".jpg' >")
50:
                    .Add("<img  class='col3R' name='K2' src='" & sButtonPath & "Z" & iZoneServerRight & ".jpg' ></a>")
60:
                    .Add("</div></div>")
70:
                    s = .Value
                    .Dispose() : End With : End Using
80:
            ScrollTouchArrowRight = s
        Catch ex
100:
            Call hsWritelog("dalraTo", "ScrollTouchArrowRight")
            ScrollTouchArrowRight = ""
        End Try
    End Function
End Module
