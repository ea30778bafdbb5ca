' Serves a touch-screen page for irrigation areas and the small frame pages that keep it current.
' KioskAreaPage and TouchAreaPage set the stylesheet and kiosk flag, then Touch_ASP routes on the
' Frame value: FormatScreen with TouchArea builds the full page, CalendarASP the calendar frame
' and AreaLEDUpdate the self-reposting status frame, while ClientRequest handles posted buttons.
' Module fields carry the current area, the area bound, cached LED statuses, start times and
' button states between requests, so each poll sends script only for changes. The full page must
' be served first, since it sizes the arrays the other paths index.
#If _Not_HS_ Then
#Else
Module TouchAreaASP
    Const bHandheld As Boolean = False
    ''' <summary>
    ''' iStartArea is the area shown left of the selected one, taken from PriorClientArea;
    ''' iAreaStatus caches each area device's last status so AreaLEDUpdate emits LED script only
    ''' when a status differs from its entry.
    ''' </summary>
    Dim sSliderValue As String, iStartArea As Short, iCurrentArea As Short, iAreaStatus() As Short
    ''' <summary>
    ''' bPaused, bSkipped and bRunning remember which pause, skip and run/stop buttons the page
    ''' currently shows, so a poll rewrites a button only when its device state no longer matches
    ''' the cached flag.
    ''' </summary>
    Dim iLastWind As Integer, iLastTemp As Integer, bPaused As Boolean, bSkipped As Boolean, bRunning As Boolean
    ''' <summary>
    ''' iPriorArea is the running area last adopted by a poll, and dAreaNextTime holds each area's
    ''' next auto start as last sent to the page; a poll resends an area's start and moisture only
    ''' when AreaAutoTime differs from its entry.
    ''' </summary>
    Dim iPriorArea As Short, iNextScheduledArea As Short, dNextScheduledTime As Date, iProgramUpdateModulo As Short, dAreaNextTime() As Date
    ''' <summary>
    ''' iAreaMinutesRemaining and iAreaOneAreaMinutesRemaining hold the site and running-area
    ''' minutes last shown; setting the first to -1 forces the next poll to rewrite the notification
    ''' panel. iPriorAreaFromClient is the last valid area the status frame reported, and
    ''' iEventToggle picks Blank0 or Blank1 for the eventTrigger image.
    ''' </summary>
    Dim iAreaMinutesRemaining As Integer, iEventToggle As Short, iAreaOneAreaMinutesRemaining As Integer, iPriorAreaFromClient As Short, iNextAreaDuration As Short
    ''' <summary>
    ''' iTimeSlotSum is the sum of all area time slots at the last poll, sCurrentRunlist the
    ''' run-list markup last sent, and iAreaUbound the highest area index that has zones, which
    ''' bounds every area loop here and the client's wrap-around arithmetic.
    ''' </summary>
    Dim sStyleSheet As String, bKiosk As Boolean, iTimeSlotSum As Short, sCurrentRunlist As String, iAreaUbound As Short
    ''' <summary>
    ''' sPriorNotification and sInhibitList keep the inhibit text and its image source so the image
    ''' is rebuilt only when the text changes; sPriorZoneDisplayed is the area number or zone device
    ''' code whose picture the centre image shows; sButtonPath prefixes area and zone picture names.
    ''' </summary>
    Dim sPriorMoisture As String, sPriorNotification As String, sInhibitList As String, iPriorInhibitCount As Short, sPriorZoneDisplayed As String, sButtonPath As String
    ''' <summary>
    ''' iZoneChangeUpdateCount counts polls before a new zone picture is adopted, bZoneChanged makes
    ''' the poll after a running-area switch skip the run/stop resync, and sPriorUpdate holds the
    ''' last change script built.
    ''' </summary>
    Dim iZoneChangeUpdateCount As Short, bZoneChanged As Boolean, sPriorUpdate As String
    Dim dFirstMonthStart As Date, iDayOfFirstMonthStart As Short, iDaysOfFirstWeekOfSecondMonth As Short
    Dim iDayOfLastDate As Short, iWeeksEndingMonth As Short, dDesiredStartDate As Date, iDesiredDaysTotal As Short
    Dim iDayOfSecondMonthEnd As Short, iDayOfSecondMonthStart As Short, dSecondMonthStart As Date, dFirstMonthGuess As Date
    Const ONLY_CALENDAR_BODY As Boolean = False, AUTO_PROGRAM As Boolean = False

    ''' <summary>
    ''' Resets the last reported area, so a status poll without a valid update value falls back to
    ''' area 0.
    ''' </summary>
    Public Sub InitTouchArea()
        iPriorAreaFromClient = 0
    End Sub
    ''' <summary>
    ''' Kiosk variant: the kiosk flag shifts the layout by the KioskLeft and KioskTop INI offsets
    ''' and points the refresh and forward forms at the kiosk targets.
    ''' </summary>
    Public Function KioskAreaPage(ByVal RequestObject As Object) As String
        sStyleSheet = "StyleKiosk"
        bKiosk = True
        Return (Touch_ASP(RequestObject))
    End Function
    ''' <summary>
    ''' Normal variant of the touch page; both entry points must set sStyleSheet first, since the
    ''' calendar frame and TouchIncludes read it.
    ''' </summary>
    Public Function TouchAreaPage(ByVal RequestObject As Object) As String
        sStyleSheet = "StyleNoBody"
        bKiosk = False
        Return (Touch_ASP(RequestObject))
    End Function

    ''' <summary>
    ''' Routes one request. The calendar, status and hidden frames return early and rely on module
    ''' state left by an earlier full-page request; any other Frame value, including empty and the
    ''' touch value HiddenArea posts, rebuilds the whole page and resets that state. Any exception
    ''' is logged with the current area and yields an empty page.
    ''' </summary>
    Private Function Touch_ASP(ByVal oRequest As Object) As String
        Dim frameValue As String
        Dim iLastAreaDisplay As Short
        Dim dNextAreaStart As Date, dLastAreaStart As Date
        Dim iArea As Short, i As Short
        Dim iIndexArea As Short

        Try
            ' Find values, or defaults if no value
            RTData.rtbTouchUpdateNeeded = True
            ' Set on every request before branching, because the calendar, status and full-page
            ' builders all form picture URLs from it.
            sButtonPath = "/dalraTo/Buttons/"

            ' frameValue should only be populated if it's the area IFRAME
            frameValue = hsQueryString(oRequest, "Frame")
            ' The query-string value wins and the form field is read only when the query has none,
            ' so the HiddenCalendar form, whose Frame field is spelled differently, still reaches
            ' the calendar branch through its action query. Matching below is exact and
            ' case-sensitive.
            If frameValue = "" Then frameValue = hsForm(oRequest, "Frame")
            If frameValue = "touchcalendar" Then ' Update Calendar only
                Dim sPage As String = "", sS As String
                Using fsPage As New FastString
                    With fsPage
                        .Add("<html>")
                        ' The stylesheet is read from the data folder on disk and inlined into the
                        ' frame; a missing file throws and the catch returns an empty string.
                        sS = IO.File.ReadAllText(GlobalData.gDataPath & GlobalData.Slash & "HTML" & GlobalData.Slash & "dalraTo" & GlobalData.Slash & sStyleSheet & ".css")
                        .Add("<style type=""text/css"" media=screen>") : .Add(sS) : .Add("</style>")
                        .Add("</head><body bgcolor='#0093C3'>")
                        .Add("<table width='533' cellspacing='0' border='0' cellpadding='0' valign='bottom'><td valign='bottom'>")
                        Dim dStart As Date, dNow As Date
                        ' A negative current area uses area 0 to look up the start time.
                        If iCurrentArea < 0 Then
                            iIndexArea = 0
                        Else
                            iIndexArea = iCurrentArea
                        End If
                        ' The calendar reaches the later of the area's next auto start and one
                        ' week from now. Example: with the next start three days away, dNow at
                        ' seven days wins; with it ten days away, that start is kept.
                        dStart = AreaAutoTime(iIndexArea)
                        dNow = DateAdd(DateInterval.Day, 7.0, Now())
                        If dNow > dStart Then dStart = dNow
                        Dim iDaysWideNarrow As Short = 28
                        GlobalData.gCalendarDetail = 0
                        ' CalendarASP gets the device code for unit 45 plus the current area,
                        ' encoded and upper-cased, and the day offset from CalendarStartingDate;
                        ' gCalendarDetail is zeroed right before the call.
                        .Add(CalendarASP(EncodeDevice((RTData.rtsHouseCode & CStr(CShort(45 + iCurrentArea))).ToUpper()), CalendarStartingDate(dStart), False, 0, oRequest))
                        .Add("</td></table>")
                        .Add("</body>")
                        .Add("</html>")
                        sPage = .Value
                        Touch_ASP = sPage
                    End With
                End Using
                ' Touch_ASP already holds the page, so Exit Function returns it.
                Exit Function
            ElseIf frameValue = "touchstatus" Then ' Update AreaLEDs only
                ' Status frame: returns the update page with no payload, which keeps reposting
                ' itself.
                Return (AreaLEDUpdate(oRequest))
            ElseIf frameValue = "hidden" Then ' Update hidden form only
                ' Hidden frame: runs a posted area choice or command and returns its reply.
                Return (ClientRequest(oRequest))
            End If

            ' Find values, or defaults if no value
            For i = 0 To RTData.rtiAreaUbound
                ' iAreaUbound ends as the highest index whose zone count is positive; empty areas
                ' below it stay in range, and if no area has zones it keeps its earlier value.
                If RTData.rtiAreaZonesPerArea(i) > 0 Then
                    iAreaUbound = i
                End If
            Next

            ' Restore values
            iCurrentArea = CShort(Val(hs.GetINISetting("Touch", "CurrentArea", "0", "dalraTo.ini")))
            ' The saved area is overridden by the lowest-index area whose device is on, so a
            ' running area is shown first.
            For i = 0 To iAreaUbound
                If hs.isOn(RTData.rtsHouseCode & CStr(CShort(45 + i))) Then
                    iCurrentArea = i
                    Exit For
                End If
            Next
            ' Records the starting area as the last client report, so AreaLEDUpdate falls back to
            ' it until the status frame posts a valid one.
            iPriorAreaFromClient = iCurrentArea
            iLastAreaDisplay = -1
            ' A saved area below 0 or beyond iAreaUbound shows area 0. Example: saved 5 with
            ' iAreaUbound 3 and no area on gives 0.
            If iCurrentArea > iAreaUbound Or iCurrentArea < 0 Then iCurrentArea = 0
            ' TouchArea starts its three picture columns at this area, the one before the current
            ' area.
            iStartArea = PriorClientArea(iCurrentArea)
            GlobalData.gLastErrorNumber = ""
            ' Resizes and zeroes the status cache; AreaLEDRow, reached through FormatScreen, then
            ' stores each area's current status in it, so the first poll reports only later
            ' changes.
            ReDim iAreaStatus(iAreaUbound)
            Return (FormatScreen(oRequest))
        Catch ex As Exception
            hsWritelogEx("dalraTo", "Touch_ASP" & " CurrentArea=" & CStr(iCurrentArea), ex.Message)
            Touch_ASP = ""
        End Try
    End Function

    ''' <summary>
    ''' Returns how many days before today the calendar's first Sunday falls, given the date the
    ''' calendar should reach. Each week stepped back adds 1 to iMonthCount; a step into another
    ''' month adds 1 more, or 2 when the month being left did not begin on a Sunday. If the count
    ''' reaches 4 after that first extra increment, the walk stops at the first of the month being
    ''' left.
    ''' </summary>
    Private Function CalendarStartingDate(ByVal dEndDate As Date) As Short
        Dim dCalendarStart As Date, dOneWeekAgo As Date, iStartDayOfWeek As Short
        Dim dFirstDateShown As Date, iMonthCount As Short
        Dim iDayShift As Single
        Dim fDayShift() As Single = New Single(1) {}
        ' iStartWeekday = first sunday in last month
        Try
            ' Example: from day 20, steps reach day 13 (count 1) and day 6 (count 2); the next
            ' lands near the prior month's end, adding 1 for a month not starting on Sunday (3), 1
            ' more (4) and 1 for the step (5), which ends the walk there.
            iMonthCount = 0
            dFirstDateShown = dEndDate
            Do Until iMonthCount >= 5
                dOneWeekAgo = DateAdd(DateInterval.Day, -7.0, dFirstDateShown)
                If dOneWeekAgo.Month <> dFirstDateShown.Month Then
                    Dim dFirstOfMonth As New Date(dFirstDateShown.Year, dFirstDateShown.Month, 1)
                    If Weekday(dFirstOfMonth, FirstDayOfWeek.Sunday) <> 1 Then
                        iMonthCount = iMonthCount + 1
                    End If
                    If iMonthCount >= 4 Then  ' first month will be wrong
                        dOneWeekAgo = New Date(dFirstDateShown.Year, dFirstDateShown.Month, 1)
                        Exit Do
                    End If
                    iMonthCount = iMonthCount + 1
                End If
                dFirstDateShown = dOneWeekAgo
                iMonthCount = iMonthCount + 1
            Loop
            ' From the final date, the calendar starts on the Sunday on or before it when that
            ' Sunday stays in its month, else on the first of its month. Example: day 29 on
            ' weekday 4, with Sunday as 1, starts on day 26; day 2 on weekday 4 starts on day 1.
            iStartDayOfWeek = Weekday(dOneWeekAgo, FirstDayOfWeek.Sunday)
            If dOneWeekAgo.Day > iStartDayOfWeek Then
                dCalendarStart = DateAdd(DateInterval.Day, CDbl(0 - Weekday(dOneWeekAgo, FirstDayOfWeek.Sunday) + 1), dOneWeekAgo)
            Else
                dCalendarStart = New Date(dOneWeekAgo.Year, dOneWeekAgo.Month, 1)
            End If
            ' ?? should I overlap prior month by a week to detect watering in prior week.
            CalendarStartingDate = DateDiff(DateInterval.Day, dCalendarStart, Now(), FirstDayOfWeek.Sunday)
            Exit Function
        Catch ex As Exception
            hsWritelogEx("dalraTo", "Touch_ASP" & " CalendarStartingDate " & dEndDate, ex.Message)
            CalendarStartingDate = 0
        End Try
    End Function

    ''' <summary>
    ''' Builds the full page: hidden and status frames, shared includes, per-area script arrays and
    ''' hidden forms, the client scripts that scroll areas and post commands, then TouchArea's body.
    ''' The element and form names here are the ones AreaLEDUpdate's scripts and ClientRequest's
    ''' fields use, so renaming one means changing both sides.
    ''' </summary>
    Private Function FormatScreen(ByVal oRequest As Object) As String
        Dim iArea As Short, i As Short, iIndex As Integer
        Dim sAreaDeviceName As String, sButtonName As String
        Dim sMoisture As String
        Dim fMoisture() As Single = New Single(1) {}
        Dim sPath As String, sTitle As String, sHRef As String, dStart As Date, sAreaHref As String
        Dim sAreaLabel As String, sReleaseFunction As String
        Dim visibility As String
        Dim oDevice As Object
        Try
            ' Keeps existing entries while matching the current area bound; the loop below
            ' overwrites every entry anyway.
            ReDim Preserve dAreaNextTime(iAreaUbound)
            Using fsPage As New FastString
                With fsPage
                    .Add("<html><head>")
                    .Add("<meta HTTP-EQUIV=""EXPIRES"" CONTENT=""Wed, 26 Feb 2000 08:21:57 GMT"">" & _
                        "<meta HTTP-EQUIV=""Pragma"" CONTENT=""no-cache"">")
                    ' Zero-size frame that HiddenForm posts commands into; the reply is
                    ' ClientRequest's script, which reaches back into this page through parent.
                    .Add("<IFRAME frameborder=0 scrolling='no' name='HiddenFrame' width='0' height='0' size='0'></IFRAME>")
                    ' The status frame loads the touchstatus page, which reposts itself every 15
                    ' seconds; the standalone or HS3 route passes Page and Frame as fields, the
                    ' other uses dalraTo.asp query parameters.
                    If RTData.rtbParentIsStandAlone Or GlobalData.HS3 Then
                        .Add("<IFRAME frameborder=0 scrolling='no' name='StatusFrame' width='0' height='0' size='0' src='/toucharea?frame=touchstatus'>" & _
                             "<input type='hidden' name='Page' value='toucharea'><input type='hidden' name='Frame' value='touchstatus'></IFRAME>")
                    Else
                        .Add("<IFRAME frameborder=0 scrolling='no' name='StatusFrame' width='0' height='0' size='0' src='/dalraTo/dalraTo.asp?page=toucharea&frame=touchstatus'></IFRAME>")
                    End If
                    .Add(TouchIncludes) ' common javascript and css styles
                    .Add(vbCrLf)
                    .Add("<SCRIPT LANGUAGE=""JavaScript"">" & vbCrLf)
                    ' Written as a number here, but the LED links call scrollto with a quoted
                    ' index, so area may later hold a string.
                    .Add("var area=" & CStr(iCurrentArea) & ";" & vbCrLf)                 ' this variable holds the area currently displayed in the main area
                    .Add("var loaded=false;" & vbCrLf)
                    .Add("var names=new Array();" & vbCrLf)
                    .Add("var narea=new Array();" & vbCrLf)
                    .Add("var nstart=new Array();" & vbCrLf)
                    For i = 0 To iAreaUbound
                        If RTData.rtbDebugLog Then hsWritelog("dalraTo Debug", "AreaTouch FormatScreenJava iAreaClient=" & CStr(i))
                        ' names holds each area's picture path, which scrolling uses to swap the
                        ' side and centre images.
                        .Add("names[" & CStr(i) & _
                             "]=""" & sButtonPath & "A" & CStr(i) & ".jpg"";" & vbCrLf)
                        ' DeviceExists gives -1 for a missing area device, which shows as Unknown;
                        ' otherwise the name comes from the device object.
                        iIndex = hs.DeviceExists(RTData.rtsHouseCode & CStr(CShort(45 + i)))
                        If iIndex > -1 Then
                            oDevice = hs.GetDevice(iIndex)
                            If HS3 Then
                                sAreaDeviceName = oHS.Device_Name(oDevice)
                            Else
                                sAreaDeviceName = oDevice.name
                            End If
                        Else
                            sAreaDeviceName = "Unknown"
                        End If
                        ' nstart here holds area device names; the HiddenNext fields with the same
                        ' stem hold start times.
                        .Add("nstart[" & CStr(i) & _
                             "]=""&nbsp;&nbsp;&nbsp;&nbsp;" & sAreaDeviceName & """;" & vbCrLf)
                    Next i
                    .Add("</Script>")
                    .Add("<SCRIPT LANGUAGE=""JavaScript"">" & vbCrLf)
                    .Add("function popupA(url){" & vbCrLf)
                    ' Flash mode opens a larger popup window.
                    If GlobalData.gUseFlash Then
                        .Add("  settings=""toolbar=no,location=no,directories=no,status=no,menubar=no,scrollbars=no,resizable=yes,width=550,height=450"";" & vbCrLf)
                    Else
                        .Add("  settings=""toolbar=no,location=no,directories=no,status=no,menubar=no,scrollbars=no,resizable=yes,width=500,height=400"";" & vbCrLf)
                    End If
                    If Not (bTCPServer Or GlobalData.HS3) Then
                        Dim sServerIP() As String = Headers.GetServerIP(oRequest)
                        Dim sLocalIP As String = "http://" & sServerIP(0) & ":" & sServerIP(1) & "/dalraTo/dalraTo.asp?Page="
                        .Add("rExp = new RegExp(""^/"");" & vbCrLf)
                        .Add("surl = new String(""" & sLocalIP & """);" & vbCrLf)
                        .Add("urlhs = url.replace(rExp,surl);" & vbCrLf)
                        .Add("  MyNewWindow=window.open(urlhs,""Annual"",settings);}" & vbCrLf)
                    Else
                        .Add("  MyNewWindow=window.open(url,""Annual"",settings);}" & vbCrLf)
                    End If
                    .Add("</Script>")
                    .Add(vbCrLf)
                    .Add("</head><body bgcolor='#0093C3'>")
                    ' HiddenNext holds the shown area and per-area start and moisture strings;
                    ' setNext copies the current area's pair into the visible divs, and
                    ' AreaLEDUpdate rewrites the fields when a start time changes.
                    .Add("<form name='HiddenNext'>")             ' hidden form which stores the values for the next countdown time
                    .Add("<input type='hidden' name='area' value='" & CStr(iCurrentArea) & "'>")
                    For i = 0 To iAreaUbound
                        ' Seeds the cache AreaLEDUpdate compares against, so no start or moisture
                        ' update is sent until an area's auto time moves.
                        dAreaNextTime(i) = AreaAutoTime(CShort(i))
                        Dim vDate() As String = FormatDate(AreaAutoTime(CShort(i)), CShort(i), AreaManualEnable(CShort(i)))
                        .Add("<input type='hidden' name='nstart" & i & "' value='&nbsp;&nbsp;&nbsp;&nbsp;" & SeasonalTime(vDate) & "'>")
                        ' Calculated moisture for all the zones in the area
                        fMoisture = AreaCalculatedMoistureLevel(CShort(i))
                        ' Fractions become whole percents, with Math.Round taking halves to even.
                        ' Example: 0.354 and 0.61 give '35% to 61%'.
                        sMoisture = CStr(Math.Round(fMoisture(0) * 100)) & "% to " & CStr(Math.Round(fMoisture(1) * 100)) & "%"
                        .Add("<input type='hidden' name='nsoil" & i & "' value='&nbsp;&nbsp;&nbsp;&nbsp;" & sMoisture & "'>")
                    Next i
                    .Add("</form>")
                    .Add("</form>")
                    If RTData.rtbParentIsStandAlone Or GlobalData.HS3 Then
                        .Add("<form name='HiddenArea' method = 'post' target='toucharea' action='/toucharea?frame=touch'>" & _
                        "<input type='hidden' name='Page' value='toucharea'><input type='hidden' name='Frame' value='touchstatus'>")
                    Else
                        .Add("<form name='HiddenArea' method = 'post' target='toucharea' action='/dalraTo/dalraTo.asp?Page=toucharea&frame=touch'>")
                    End If
                    .Add("<input type='hidden' name='clientinput' value='w'>")
                    .Add("<input type='hidden' name='clientvalue' value='z'></form>")
                    If RTData.rtbParentIsStandAlone Or GlobalData.HS3 Then
                        ' HiddenCalendar posts into the calendar frame; redraw submits it so the
                        ' calendar is redrawn for the area the server now holds.
                        .Add("<form name='HiddenCalendar' method = 'post' target='touchcalendar' action='/toucharea?frame=touchcalendar'>" & _
                        "<input type='hidden' name='Page' value='toucharea'><input type='hidden' name='Frame' value='touchscalendar'>")
                    Else
                        .Add("<form name='HiddenCalendar' method = 'post' target='touchcalendar' action='/dalraTo/dalraTo.asp?Page=toucharea&frame=touchcalendar'>")
                    End If
                    .Add("<input type='hidden' name='clientinput' value='m'>")
                    .Add("<input type='hidden' name='clientvalue' value='n'></form>")
                    If RTData.rtbParentIsStandAlone Or GlobalData.HS3 Then
                        ' HiddenForm is the command channel: submitArea and sendCommand fill area,
                        ' clientinput and clientvalue, which ClientRequest reads.
                        .Add("<form name='HiddenForm' method = 'post' target='HiddenFrame' action='/toucharea?frame=hidden'>" & _
                        "<input type='hidden' name='Page' value='toucharea'><input type='hidden' name='Frame' value='hidden'>")
                    Else
                        .Add("<form name='HiddenForm' method = 'post' target='HiddenFrame' action='/dalraTo/dalraTo.asp?Page=toucharea&frame=hidden'>")
                    End If
                    .Add("<input type='hidden' name='area' value=''>")
                    .Add("<input type='hidden' name='clientinput' value='x'>")
                    .Add("<input type='hidden' name='clientvalue' value='y'></form>")
                    ' touchRefresh reloads the whole page through the kiosk or normal entry point
                    ' on the matching route.
                    If RTData.rtbParentIsStandAlone Or GlobalData.HS3 Then
                        If bKiosk Then
                            .Add("<form name='touchRefresh' method='post' action='/kioskarea'>")
                        Else
                            .Add("<form name='touchRefresh' method='post' action='/toucharea'>")
                        End If
                    Else
                        If bKiosk Then
                            .Add("<form name='touchRefresh' method='post' action='/dalraTo/dalraTo.asp?Page=kioskarea'>")
                        Else
                            .Add("<form name='touchRefresh' method='post' action='/dalraTo/dalraTo.asp?Page=toucharea'>")
                        End If
                    End If
                    .Add("<input type='hidden' name='refresh' value=''></form>")
                    ' touchBack and touchOther go to the configured left and right pages; the
                    ' kiosk uses its own right-hand target.
                    .Add("<form name='touchBack' method='post' action='" & gTouchLeftURL & "'>")
                    .Add("<input type='hidden' name='back' value=''></form>")
                    If bKiosk Then
                        .Add("<form name='touchOther' method='post' action='" & gKioskRightURL & "'>")
                    Else
                        .Add("<form name='touchOther' method='post' action='" & gTouchRightURL & "'>")
                    End If
                    .Add("<center><small>")
                    .Add("<form name='control' method='post'>")
                    .Add("<input type='hidden' name='clientinput' value='yes'>")
                    .Add("<input type='hidden' name='clientvalue' value='yes'>")
                    .Add(vbCrLf)

                    ' Runs before TouchArea reads the schedule data for its panels and run list;
                    ' AreaLEDUpdate makes the same call before rebuilding the run list.
                    LimitedPrediction("TouchAreaFormatScreen")
                    .Add("<SCRIPT LANGUAGE=""JavaScript"">")
                    .Add("function showStatus(s) {" & vbCrLf)
                    .Add("  window.status=s;" & vbCrLf)
                    .Add("}" & vbCrLf)
                    ' setNext reads the current area's nstart and nsoil fields from HiddenNext; a
                    ' missing div is skipped, as happens in version 0, which draws a clock instead
                    ' of the moisture panel.
                    .Add("function setNext(){" & vbCrLf)
                    .Add("  var iarea=""nstart""+area;" & vbCrLf)
                    .Add("  var isoil=""nsoil""+area;" & vbCrLf)
                    .Add("  if (document.getElementById(""nextstart2"")) document.getElementById(""nextstart2"").innerHTML=document.HiddenNext.elements[iarea].value;")
                    .Add("  if (document.getElementById(""moisture2"")) document.getElementById(""moisture2"").innerHTML=document.HiddenNext.elements[isoil].value;")
                    .Add("}" & vbCrLf)
                    ' submitArea posts only the area choice; ClientRequest saves it and recomputes
                    ' the start column, returning nothing.
                    .Add("function submitArea(){" & vbCrLf)
                    .Add("  document.HiddenForm.clientinput.value='area';" & vbCrLf)
                    .Add("  document.HiddenForm.clientvalue.value=area;" & vbCrLf)
                    .Add("  document.HiddenForm.submit();" & vbCrLf)
                    .Add("}" & vbCrLf)
                    ' selectArea runs from the eventTrigger image's onLoad. Once the page has
                    ' loaded it scrolls to the lowest-index area whose LED is green, unless that
                    ' area is already shown; with no green LED it does nothing.
                    .Add("function selectArea(it){" & vbCrLf)
                    .Add("  var iArea;" & vbCrLf)
                    .Add("  if (loaded) {" & vbCrLf)
                    .Add("    for (iArea=0;iArea<=" & CStr(iAreaUbound) & ";iArea=iArea+1){" & vbCrLf)
                    .Add("      if (isGreen(iArea)){" & vbCrLf)
                    .Add("        if (iArea!=area) scrollto(iArea);" & vbCrLf)
                    .Add("        break;" & vbCrLf)
                    .Add("}}" & vbCrLf)
                    .Add("}}" & vbCrLf)
                    ' An LED counts as green when its src holds 'green' past the first character;
                    ' a missing image is not green.
                    .Add("function isGreen(iArea){" & vbCrLf)
                    .Add("      if (document.images['Y'+iArea]){" & vbCrLf)
                    .Add("        var s=document.images['Y'+iArea].src;" & vbCrLf)
                    .Add("        return (s.indexOf(""green"") > 0)}" & vbCrLf)
                    .Add("      else return false;" & vbCrLf)
                    .Add("}" & vbCrLf)
                    ' The run/stop button follows the shown area's LED: green offers Stop_Area_N,
                    ' otherwise Run_Area_N, with N one-based; the alt text is what sendCommand
                    ' posts.
                    .Add("function setRunStop(){" & vbCrLf)
                    .Add("  var sCmd='Run_Area_';" & vbCrLf)
                    .Add("  if (isGreen(area)) sCmd='Stop_Area_';" & vbCrLf)
                    .Add("  if (document.images['arearun'])document.images['arearun'].src=""/dalraTo/Buttons/Control_""+sCmd+(parseInt(area)+1)+"".jpg"";" & vbCrLf)
                    .Add("  if (document.images['arearun']) document.images['arearun'].alt=sCmd+(parseInt(area)+1);" & vbCrLf)
                    .Add("}" & vbCrLf)
                    ' Submits HiddenForm with its current values, then clears area and clientinput
                    ' so they are not carried into a later submit.
                    .Add("function submitAndClear() {" & vbCrLf)
                    .Add("    if (document.HiddenForm) document.HiddenForm.submit();" & vbCrLf)
                    .Add("    if (document.HiddenForm) document.HiddenForm.area.value='';" & vbCrLf)
                    .Add("    if (document.HiddenForm) document.HiddenForm.clientinput.value='';" & vbCrLf)
                    .Add("}" & vbCrLf)

                    ' re-write calendar client side after a change has been made
                    .Add("function submitReDraw(){" & vbCrLf)
                    ' The area at scroll time is baked into the delayed call. Example: tapping
                    ' right twice within a second makes the first timer see a different area and
                    ' do nothing, so only the last tap reposts and reloads the calendar. The delay
                    ' also puts the calendar request after the area post from scrollto, and the
                    ' calendar frame draws the server's iCurrentArea.
                    .Add("  var s1=""redraw(""+area+"")"";" & vbCrLf)
                    .Add("  setTimeout(s1,1000);" & vbCrLf)
                    .Add("}" & vbCrLf)
                    .Add("function redraw(sArea) {" & vbCrLf)
                    .Add("  if (sArea==area) {" & vbCrLf)
                    .Add("    submitAndClear();" & vbCrLf)
                    .Add("    if (document.HiddenCalendar) document.HiddenCalendar.submit();" & vbCrLf)
                    .Add("  }" & vbCrLf)
                    .Add("}" & vbCrLf)

                    ' scrollleft wraps from area 0 to the last area.
                    .Add("function scrollleft() {" & vbCrLf)
                    .Add("  var iarea=area-1;" & vbCrLf)
                    .Add("  if (iarea<0) iarea=" & CStr(iAreaUbound) & ";" & vbCrLf)
                    .Add("  scrollto(iarea);" & vbCrLf)
                    .Add("}" & vbCrLf)
                    .Add("function scrollright() {" & vbCrLf)
                    ' parseInt keeps + numeric when area holds a string. Example: with iAreaUbound
                    ' 3, area 3 gives (3+1)%4 = 0.
                    .Add("  var iarea=(parseInt(area)+1) % " & CStr(iAreaUbound + 1) & ";" & vbCrLf)
                    .Add("  scrollto(iarea);" & vbCrLf)
                    .Add("}" & vbCrLf)
                    .Add("function scrollto(iarea) {" & vbCrLf)
                    .Add("  area=iarea;" & vbCrLf)
                    .Add("  if (HiddenNext && HiddenNext.area) HiddenNext.area.value=iarea;" & vbCrLf)
                    ' Subtracting -1 forces numeric addition even when iarea is a string such as
                    ' '3' from an LED link: '3'-(-1) is 4, while '3'+1 would be '31'. Example:
                    ' with iAreaUbound 3 and iarea 3, next is 0 and previous is 2.
                    .Add("  var iNextArea = ((iarea-(-1*1)) % " & CStr(iAreaUbound + 1) & ");" & vbCrLf)
                    .Add("  var iPrevArea = area-1;" & vbCrLf)
                    .Add("  if (iPrevArea<0) iPrevArea=" & CStr(iAreaUbound) & ";" & vbCrLf)
                    ' Version 2 swaps the arrow overlay pictures J and K instead of side pictures
                    ' I0 and I2; the centre I1 is set just below.
                    If RTData.rtiVersion = 2 Then
                        .Add("  if (document.images['J0']) document.images['J0'].src=names[iPrevArea];" & vbCrLf)
                        .Add("  if (document.images['K0']) document.images['K0'].src=names[iPrevArea];" & vbCrLf)
                    Else
                        .Add("  if (document.images['I0']) document.images['I0'].src=names[iPrevArea];" & vbCrLf)
                    End If
                    .Add("  if (document.images['I1']) document.images['I1'].src=names[area];" & vbCrLf)
                    If RTData.rtiVersion = 2 Then
                        .Add("  if (document.images['J2']) document.images['J2'].src=names[iNextArea];" & vbCrLf)
                        .Add("  if (document.images['K2']) document.images['K2'].src=names[iNextArea];" & vbCrLf)
                    Else
                        .Add("  if (document.images['I2']) document.images['I2'].src=names[iNextArea];" & vbCrLf)
                    End If
                    ' Order: update the panels and button locally, post the area to the server,
                    ' then schedule the delayed repost and calendar reload.
                    .Add("  setNext();" & vbCrLf)
                    .Add("  setRunStop();" & vbCrLf)
                    .Add("  submitArea();" & vbCrLf)
                    .Add("  submitReDraw();" & vbCrLf)
                    .Add("}" & vbCrLf)
                    ' Posts the clicked button's alt text as the command together with the shown
                    ' area; ClientRequest ignores a Run or Stop whose number differs from that
                    ' area.
                    .Add("function sendCommand(command) {" & vbCrLf)
                    .Add("  if (document.HiddenForm && document.HiddenForm.area)document.HiddenForm.area.value=area;" & vbCrLf)
                    .Add("  if (document.HiddenForm && document.HiddenForm.clientinput) document.HiddenForm.clientinput.value='command';" & vbCrLf)
                    .Add("  if (document.HiddenForm && document.HiddenForm.clientvalue) document.HiddenForm.clientvalue.value=command;" & vbCrLf)
                    .Add("  if (document.HiddenForm) document.HiddenForm.submit();" & vbCrLf)
                    .Add("}" & vbCrLf)
                    ' TouchArea receives the module's current area, and its markup defines the
                    ' elements the scripts above address.
                    .Add("</SCRIPT>") : .Add(TouchArea(iCurrentArea))
                    .Add("<SCRIPT LANGUAGE=""JavaScript"">")
                    ' Set only after the body markup, so an eventTrigger onLoad during the first
                    ' parse does not scroll.
                    .Add("  loaded=true;" & vbCrLf)
                    .Add("</SCRIPT>")
                    .Add("</form></small></center>")
                    .Add("</body></html>")
                    FormatScreen = .Value
                End With
            End Using
            Exit Function
        Catch ex As Exception
            hsWritelogEx("dalraTo", "Touch FormatScreen", ex.Message)
            FormatScreen = ""
        End Try
    End Function

    ''' <summary>
    ''' Returns the area before the given one, wrapping below 0 to iAreaUbound. Example: with
    ''' iAreaUbound 3, 0 gives 3 and 2 gives 1.
    ''' </summary>
    Private Function PriorClientArea(ByVal iAreaFromServer As Short) As Short
        Dim iTouchArea As Short
        Try
            iTouchArea = CShort(iAreaFromServer - 1)
            If iTouchArea < 0 Then iTouchArea = iAreaUbound
            If RTData.rtbDebugLog Then hsWritelog("dalraTo Debug", "PriorClientArea iAreaFromServer " & CStr(iAreaFromServer) & _
                                        ",iTouchArea=" & CStr(iTouchArea))
            PriorClientArea = iTouchArea
        Catch ex As Exception
            hsWritelogEx("dalraTo", "PriorClientArea " & CStr(iAreaFromServer), ex.Message)
            PriorClientArea = 0
        End Try
    End Function

    ''' <summary>
    ''' Builds the page body: refresh and scroll controls, three picture columns, the LED row, clock
    ''' or moisture, schedule and notification panels, the skip, pause and run/stop buttons, the
    ''' calendar frame and the run list. It also sets module fields the status poll compares
    ''' against, among them sCurrentRunlist, sPriorZoneDisplayed, the minutes and inhibit caches,
    ''' iEventToggle, bSkipped, bPaused, bRunning and iPriorArea. The parameter hides the module's
    ''' iCurrentArea.
    ''' </summary>
    Public Function TouchArea(ByVal iCurrentArea As Short) As String
        Dim bCalibratedEnable() As Boolean
        Dim vCurrentArea() As String, vDate() As String, dLastRefresh As Date, dStartDate As Date, dEndDate As Date
        Dim iIndex As Short, iColumn As Short, iLastAreaDisplay As Short, iNextScheduledAreaTimeSlot As Short
        Dim vNextScheduledArea() As String
        Dim i As Short, j As Short, iArea As Short, iAreaClient As Short, iAreaUbounded As Short, iDayCount As Short
        Dim iAreaClientNext As Short, iAreaClientPrior As Short
        Dim sSeasonalAdjust As String, iTest As Integer, sAreaDeviceName As String, oDevice As Object
        Dim fMoisture() As Single = New Single(1) {}, iAreaNextStartDuration(7) As Short, vInhibitsColl As List(Of String)
        Dim sMoisture As String, sInhibitsList As String, sNotification As String, sPriorUpdateButton As String
        Dim sButtonName As String, sStatusCode As String, sNextScheduledAreaStart As String, sNextScheduledAreaAttribute As String
        Dim sPath As String, sClass As String, sCol1 As String, sControlButtonPath As String
        Dim dCalenderMonth As Date
        Dim tr As String, td As String, w1 As String, w2 As String, w3 As String, w4 As String

        Try
            ReDim bCalibratedEnable(iAreaUbound)
            sNextScheduledAreaStart = ""
            sNextScheduledAreaAttribute = ""
            ' NextScheduledArea gives -1 when no zone is scheduled; otherwise its area is stored
            ' in the module field and its start formatted.
            If NextScheduledArea() < 0 Then
                sNextScheduledAreaStart = "Unknown"
                sNextScheduledAreaAttribute = "&nbsp;"
            Else
                iNextScheduledArea = NextScheduledArea()
                iIndex = iNextScheduledArea
                dStartDate = AreaAutoTime(iIndex)
                iTest = hs.DeviceExists(RTData.rtsHouseCode & CStr(CShort(45 + iIndex)))
                If iTest > -1 Then
                    oDevice = hs.GetDevice(iTest)
                    If HS3 Then
                        sAreaDeviceName = oHS.Device_Name(oDevice)
                    Else
                        sAreaDeviceName = oDevice.name
                    End If
                Else
                    sAreaDeviceName = "Unknown"
                End If
                vDate = FormatDate(dStartDate, iIndex, False)
                sNextScheduledAreaStart = SeasonalTime(vDate)
            End If
            iNextScheduledAreaTimeSlot = LastValidTimeSlot(iCurrentArea)
            ' The schedule panel shows the current area's next start; if any zone of that area has
            ' manual enabled, the finish uses manual minutes instead of the scaled auto duration.
            vDate = FormatDate(AreaAutoTime(iCurrentArea), iCurrentArea, AreaManualEnable(iCurrentArea))
            ' Cached so the status poll resends the run list only when its text changes.
            sCurrentRunlist = AreaRunList()

            Using fsPage As New FastString
                With fsPage
                    ' The kiosk layout shifts the whole page by the KioskLeft and KioskTop INI
                    ' values, defaulting to -10 and 10.
                    If Not bKiosk Then
                        .Add("<div style='position: absolute; width: 800; height: 600;'><table border='0' cellpadding='0' cellspacing='0' width='800'>")
                    Else
                        .Add("<div style='position: absolute; left: " & hs.GetIniSetting("Homeseer Devices", "KioskLeft", "-10", "dalraTo.ini") &
                            "; top: " & hs.GetIniSetting("Homeseer Devices", "KioskTop", "10", "dalraTo.ini") & "; width: 800; height: 600;'><table border='0' cellpadding='0' cellspacing='0' width='800'>")
                    End If
                    .Add("  <div style='position: absolute; width: 800;'>")
                    .Add("  <td align='center'><table border='0' cellpadding='0' cellspacing='0' width='800'>")
                    .Add("    <td>&nbsp;&nbsp;</td>")
                    .Add("    <td align='right' valign='top'>")
                    .Add("      <a href='javascript:touchRefresh.submit()'><img alt='Refresh' border='0' height='24' src='/dalraTo/Buttons/Refresh.jpg'></a><br>")

                    ' Columns start at the area before the current one and advance with
                    ' wrap-around, so they show previous, current and next. Example: with
                    ' iAreaUbound 3 and current area 0, the columns show 3, 0 and 1.
                    iAreaClient = iStartArea
                    ' Get picture source information.
                    If RTData.rtiVersion = 2 Then
                        ' For version 2 the arrow overlays get the start area and the two after
                        ' it, which are the previous, current and next areas. Example: iAreaUbound
                        ' 3 and current area 1 give 0, 1 and 2.
                        iArea = iAreaClient
                        iAreaClientNext = ((iAreaClient - (-1 * 1)) Mod (iAreaUbound + 1))
                        iAreaClientPrior = ((iAreaClient - (-2 * 1)) Mod (iAreaUbound + 1))
                        .Add(ScrollAreaArrowLeft(iArea, iAreaClientNext, iAreaClientPrior))
                    Else
                        .Add("  <a href='javascript:scrollleft()'><img border='0' src='/dalraTo/Buttons/Prev.jpg' width='40'></a>")
                    End If

                    .Add("     </td>")
                    .Add("    <td align='center' valign='center'>")

                    .Add("<Table class='picborder' cellpadding='0' cellspacing='0'>")

                    ' Column 0 is the clock in version 2, column 1 the selected area picture,
                    ' column 2 the sensor table in version 2; versions 0 and 1 draw plain pictures
                    ' in columns 0 and 2 further down.
                    For iColumn = 0 To 2
                        If RTData.rtbDebugLog Then hsWritelog("dalraTo Debug", "TouchArea iAreaClient " & CStr(iAreaClient))
                        sPath = ""
                        If iColumn = 0 And RTData.rtiVersion = 2 Then

                            .Add("        <td align='center' valign='center' colspan='1'>")
                            .Add("           <table  width='210' height='150' border='0'" & sPath & " frame='box'><td align='center'>")
                            .Add("              <script type=""text/javascript"">")
                            .Add("              var clocksize;")
                            .Add("              clocksize='150';")
                            .Add("              document.write('<OBJECT CLASSID=""clsid:D27CDB6E-AE6D-11cf-96B8-444553540000"" CODEBASE=""http://download.macromedia.com/pub/shockwave/cabs/flash/swflash.cab#version=6,0,0,0"" WIDTH=""'+clocksize+'"" HEIGHT=""'+clocksize+'"">');")

                            .Add("              document.write('<PARAM NAME=""movie"" VALUE=""/dalraTo/Buttons/clock2.swf"">');")
                            .Add("              document.write('<PARAM NAME=""quality"" VALUE=""high"">');")
                            .Add("              document.write('<PARAM NAME=""wmode"" VALUE=""transparent"">');")
                            .Add("              document.write('<PARAM NAME=""menu"" VALUE=""false"">');")
                            .Add("              document.write('</OBJECT>');")
                            .Add("              </script>" & vbCrLf)
                            .Add("           </td></table>")
                            .Add("        </td>")

                        ElseIf iColumn = 1 Then
                            ' Records that the centre shows an area and arms the zone-picture
                            ' countdown that AreaLEDUpdate uses.
                            sPriorZoneDisplayed = CStr(iAreaClient)
                            iZoneChangeUpdateCount = 2
                            .Add("    <td><table width='200' height='150' border='0'" & sPath & " frame='box'>")
                            .Add("      <td align='center'>")
                            .Add("        <div STYLE='z-index: 1' id='pic'><a class='p1' href='#' title='Selected Area'>")
                            .Add("          <img name='I1' src='" & sButtonPath & "A" & CStr(iAreaClient) & ".jpg' alt='Selected Area' width='200' height='150'  title='Selected Area' />")
                            .Add("    </a></div></td></table></td>")

                        ElseIf iColumn = 2 Then
                            If RTData.rtiVersion = 2 Then

                                .Add("      <td align='Center'><Table width = '210' cellpadding='0' border='0' cellspacing='0'>")
                                .Add("      <td colspan='2' align='center'><b><font size='3' color='white'>Measurements<br><small>&nbsp;</small></font></b></td>")

                                .Add("      </tr><tr>")
                                Dim iV1 As Short
                                Dim index As Short
                                Dim iK As Short
                                iV1 = 0
                                ' Lists up to six user sensors, two per row. iV1 indexes both the
                                ' sensor slot and the div id and advances only past a configured
                                ' slot, so a slot holding index 0 keeps any later sensors from
                                ' showing.
                                For iK = 0 To 5
                                    index = gUserSensorIndex(iV1)
                                    If index > 0 Then
                                        .Add("          <td><Table cellpadding='0' border='0' cellspacing='0'>")
                                        .Add("            <td align='center' valign='center'><table align='center' width='84' height='20'  background='/dalraTo/Buttons/Oval.png' cellpadding='0' border='0' cellspacing='0'>")
                                        Dim sURL As String = "Calendar" & EncodeDevice(RTData.rtsHouseCode & index) & "_A"
                                        ' Registers the calendar URL that this value's popup link
                                        ' opens through popupA.
                                        Common.RegisterURL(sURL)
                                        .Add("              <td align='center'><a href=""javascript:popupA('/" & sURL & "');"">")
                                        ' Caches the raw value so the status poll sends a sensor
                                        ' update only when it changes.
                                        gUserSensorLast(iV1) = hs.DeviceValue(RTData.rtsHouseCode & index)
                                        ' The value is divided by 100, rounded to the
                                        ' measurement's digits and given its suffix. Example: 2350
                                        ' with one digit shows 23.5.
                                        .Add("                  <div id='sensor" & CStr(iV1) & "'><font size='2' color='white'><b>" & _
                                             CStr(Math.Round(gUserSensorLast(iV1) / 100, MeasurementRound(index - 1))) & MeasurementSuffix(index - 1) & "</b></font></div></a></td>")
                                        .Add("            </table></td>")
                                        .Add("            </tr><tr>")
                                        .Add("            <td class='sensorLabel'>" & gUserSensorName(index - 1) & "</td>")
                                        .Add("          </table></td>")
                                        ' A spacer row after the second and fourth sensor puts two
                                        ' sensors on each row.
                                        If iV1 = 1 Or iV1 = 3 Then
                                            .Add("</tr><tr><td><font size='1'><small>&nbsp;</small></font></td></tr><tr>")
                                        End If
                                        iV1 = iV1 + 1
                                    End If
                                Next
                                .Add("        </table></td>")
                            End If

                        End If

                        ' Versions 0 and 1 draw side pictures named I0 and I2, which scrollto
                        ' swaps.
                        If (RTData.rtiVersion = 0 Or RTData.rtiVersion = 1) And iColumn <> 1 Then
                            .Add("    <td><table border='0'" & sPath & " frame='box'><td align='center'>")
                            .Add("      <img name='I" & CStr(iColumn) & "' src='" & sButtonPath & "A" & CStr(iAreaClient) & ".jpg' width='200'>")
                            .Add("    </td></table></td>")
                        End If
                        ' Same wrap as the client script. Example: with iAreaUbound 3, area 3
                        ' advances to 0.
                        iAreaClient = ((iAreaClient - (-1 * 1)) Mod (iAreaUbound + 1))
                    Next
                    .Add("  </table></td>")
                    .Add("    <td align='left' valign='top'>")
                    .Add("      <a href='javascript:touchBack.submit()'><img alt='" & gTouchLeftURL & "' border='0' width='20' height='24' src='/dalraTo/Buttons/Back.jpg'></a>")
                    ' Version 0 has no forward button, only a spacer of the same width.
                    If RTData.rtiVersion <> 0 Then
                        .Add("      <a href='javascript:touchOther.submit()'><img alt='" & gTouchRightURL & "' border='0' width='20' height='24' src='/dalraTo/Buttons/Fwd.jpg'></a><br>")
                    Else
                        .Add("<img alt = ' ' src='/dalraTo/Images/Sensors/blank1.gif' width='20'><br>")
                    End If
                    If RTData.rtiVersion = 2 Then
                        .Add(ScrollAreaArrowRight(iArea, iAreaClientNext, iAreaClientPrior))
                    Else
                        .Add("  <a href='javascript:scrollright()'><img border='0' src='/dalraTo/Buttons/Next.jpg' width='40'></a>")
                    End If
                    .Add("    </td>")

                    .Add("    <td>&nbsp;&nbsp;</td>")

                    .Add("  </table></td>")
                    .Add("  </tr><tr>" & vbCrLf)
                    ' LED indicators
                    .Add("  <td align='center'>")
                    .Add(AreaLEDRow())
                    .Add("  </td></tr></div><tr><td><font size='1'><small>&nbsp;</small></font></td></tr><tr>" & vbCrLf)
                    .Add("  <td><font size='1'><small>&nbsp;</small></font></td></tr><tr>" & vbCrLf)

                    .Add("  <td><table border='0'  cellpadding='0' cellspacing='0'>")
                    .Add("    <td><table align='center' border='0' cellpadding='0' cellspacing='0'>")
                    .Add("        <tr><td><img alt = ' ' src='/dalraTo/Images/Sensors/blank1.gif' height='14'></td><tr>")
                    ' Version 0 shows a clock where other versions show the current area's
                    ' moisture range.
                    If RTData.rtiVersion = 0 Then
                        .Add("        <td align='center' valign='center' colspan='1'>")
                        .Add("           <table  width='256' height='100' border='0'><td align='center'>")
                        .Add("              <script type=""text/javascript"">")
                        .Add("              var clocksize;")
                        .Add("              clocksize='100';")
                        .Add("              document.write('<OBJECT CLASSID=""clsid:D27CDB6E-AE6D-11cf-96B8-444553540000"" CODEBASE=""http://download.macromedia.com/pub/shockwave/cabs/flash/swflash.cab#version=6,0,0,0"" WIDTH=""'+clocksize+'"" HEIGHT=""'+clocksize+'"">');")

                        .Add("              document.write('<PARAM NAME=""movie"" VALUE=""/dalraTo/Buttons/clock2.swf"">');")
                        .Add("              document.write('<PARAM NAME=""quality"" VALUE=""high"">');")
                        .Add("              document.write('<PARAM NAME=""wmode"" VALUE=""transparent"">');")
                        .Add("              document.write('<PARAM NAME=""menu"" VALUE=""false"">');")
                        .Add("              document.write('</OBJECT>');")
                        .Add("              </script>" & vbCrLf)
                        .Add("           </td></table>")
                        .Add("        </td>")
                    Else
                        ' Moisture %
                        .Add("      <td valign='center' align='center'><table width='256' cellpadding='0' cellspacing='0'>")
                        .Add("        <td valign='center' align='center'>")
                        .Add("          <td  valign='center' align='Center'>")
                        .Add("            <table background='/dalraTo/Buttons/Window.png' width='250' height='75' cellspacing='0' cellpadding='0' border='0'>")
                        .Add("              <td align='left'>&nbsp;</td></tr><tr><td><font color='white' size='2'><b><center>Selected Area Moisture</center></b></font></td>")
                        .Add("              </tr><tr><td><font color='white' size='1'><b><div id='moisture1'>&nbsp;&nbsp;&nbsp;&nbsp;</div></b></font></td>")
                        fMoisture = AreaCalculatedMoistureLevel(iCurrentArea)
                        sMoisture = CStr(Math.Round(fMoisture(0) * 100)) & "% to " & CStr(Math.Round(fMoisture(1) * 100)) & "%"
                        .Add("              </tr><tr><td><font color='white' size='1'><b><center><div id='moisture2'>" & sMoisture & "</div></center></b></font></td>")

                        .Add("              </tr><tr><td>&nbsp;</td>")
                        .Add("          </table></td>")
                        .Add("      </table></td>")
                    End If
                    ' Projected next area irrigation date
                    .Add("      <td valign='center' align='center'><table width='256' cellpadding='0' cellspacing='0'>")
                    .Add("        <td valign='center' align='center'>")
                    .Add("          <td  valign='center' align='Center'>")
                    .Add("            <table background='/dalraTo/Buttons/Window.png' width='250' height='75' cellspacing='0' cellpadding='0' border='0'>")
                    .Add("              <td align='left'>&nbsp;</td></tr><tr><td><font color='white' size='2'><b><center>Selected Area Schedule</center></b></font></td>")
                    .Add("              </tr><tr><td><font color='white' size='1'><b><div id='nextstart1'>&nbsp;&nbsp;&nbsp;&nbsp;</div></b></font></td>")
                    ' nextstart2 starts with the current area's start text; setNext and the status
                    ' poll replace it.
                    .Add("              </tr><tr><td><font color='white' size='1'><b><div id='nextstart2'>&nbsp;&nbsp;&nbsp;&nbsp;" & SeasonalTime(vDate) & "</div></b></font></td>")
                    .Add("              </tr><tr><td>&nbsp;</td>")
                    .Add("          </table></td>")
                    .Add("      </table></td>")
                    ' Notifications
                    .Add("      <td valign='center' align='center'><table border='0' width='266' cellpadding='0' cellspacing='0'>")
                    .Add("        <td valign='center' align='center'>")
                    .Add("          <td align='center'><Table cellpadding='0' border='0' cellspacing='0'>")
                    .Add("            <td valign='center' align='center'><div id='inhibitlist'><table background='/dalraTo/Buttons/Window.png' width='250' height='75' cellspacing='0' cellpadding='0' border='0'>")
                    .Add("              <td><img alt = ' ' src='/dalraTo/Images/Sensors/blank1.gif' height='12'></td>")
                    ' Index 8 holds the site-wide minutes remaining, shown as Site; the value is
                    ' also cached for the status poll.
                    iAreaMinutesRemaining = RTData.rtiAreaMinutesRemaining(8)
                    ' With no site minutes left the panel shows the inhibit summary: the count
                    ' with an image from MakeInhibitList, or 'No Active Areas' when none are
                    ' active. Otherwise it shows minutes left for the current area and for the
                    ' site.
                    If iAreaMinutesRemaining = 0 Then
                        vInhibitsColl = ActiveInhibitsCollection(-1) ' save in string before iAreaMinutesRemaining changes
                        iPriorInhibitCount = CShort(vInhibitsColl.Count)
                        If iPriorInhibitCount = 0 Then
                            sButtonName = "&nbsp;"
                            sPriorNotification = "No Active Areas"
                            sNotification = "<a class='p4' href='#' title='Inhibits'>" & sPriorNotification & "</a>"
                        Else
                            If iPriorInhibitCount = 1 Then
                                sPriorNotification = "1 Inhibit Now Active"
                            Else
                                sPriorNotification = CStr(iPriorInhibitCount) & " Inhibits Now Active"
                            End If
                            sInhibitList = MakeInhibitList(vInhibitsColl)
                            sPriorNotification = sPriorNotification
                            sNotification = "<a class='p4' href=""#"" title='Inhibits'>" & sPriorNotification &
                                "<img style='border:3px solid white' name='inhibitlistjpg' src='" & sInhibitList & "' class='large' title='Inhibits' /></a>"
                        End If
                        vInhibitsColl = Nothing
                    Else
                        ' Cleared so that, once watering ends, the status poll finds new inhibit
                        ' text and rebuilds the inhibit image.
                        sPriorNotification = ""     ' not used anymore
                        sButtonName = "Time&nbsp;Remaining"
                        sNotification = "Area " & CStr(iCurrentArea + 1) & ": " & CStr(RTData.rtiAreaMinutesRemaining(iCurrentArea)) & " mins&nbsp;&nbsp;&nbsp;Site: " & CStr(RTData.rtiAreaMinutesRemaining(8)) & "&nbsp;mins"

                    End If
                    .Add("              </tr><tr><td><font color='white' size='2'><center><b>Notifications</center></b></td>")
                    .Add("              </tr><tr><td><font color='white' size='2'><center><b><div id='remaining1'>" & sButtonName & "</div></center></b></td>")
                    .Add("              </tr><tr><td><font color='white' size='1'><center><b><div id='remaining2'>" & sNotification & "</div></b></center></font></td>")
                    .Add("              </tr><tr><td><img alt = ' ' src='/dalraTo/Images/Sensors/blank1.gif' height='14'></td>")
                    .Add("            </table></div></td>")
                    .Add("          </table></td>")
                    .Add("      </table></td>")
                    .Add("    </table></td>")
                    .Add("  </table></td>")
                    .Add("  </tr><tr>")
                    .Add("  <td>&nbsp;</td></tr><tr>")
                    .Add("  <td><table width='800' cellpadding='0' border='0' cellspacing='0'>")
                    .Add("    <td align='center'><table width='533' cellpadding='0' border='0' cellspacing='0'>")
                    .Add("      <td>&nbsp;&nbsp;&nbsp;&nbsp;")
                    ' The status poll swaps this image between Blank0 and Blank1; each new src
                    ' reloads it and its onLoad calls selectArea, which scrolls to the running
                    ' area.
                    .Add("      <img onLoad=javascript:selectArea(this) name='eventTrigger' src='/dalraTo/Buttons/Blank0.gif' width='1'></td>")
                    ' Starts at 0 to match Blank0, so the first toggle switches to Blank1 and the
                    ' image really reloads.
                    iEventToggle = 0
                    .Add("      <td align='center'><Table cellpadding='0' border='0' cellspacing='0'>")
                    ' Device 92 on makes the button offer Allow Tomorrow; bSkipped records what
                    ' the button shows so the status poll can flip it when the device changes.
                    If hs.isOn(RTData.rtsHouseCode & CStr(92)) Then
                        sStatusCode = "Allow Tomorrow"
                        bSkipped = True
                    Else
                        sStatusCode = "Skip Tomorrow"
                        bSkipped = False
                    End If
                    .Add("        <td valign='center' align='center'><a href=""javascript:sendCommand(document.images['all0'].alt)""><img  name='all0' alt='" & sStatusCode & "' border='0' src='" & _
                         MakeTouchControl(sStatusCode) & "'></a></td>")
                    ' Device 26 chooses Resume or Pause the same way, recorded in bPaused.
                    If hs.isOn(RTData.rtsHouseCode & CStr(26)) Then
                        sStatusCode = "Resume Program"     ' programstop control
                        bPaused = True
                    Else
                        sStatusCode = "Pause Program"
                        bPaused = False
                    End If

                    .Add("        <td>&nbsp;&nbsp;&nbsp;&nbsp;</td>")
                    .Add("        <td valign='center' align='center'><a href=""javascript:sendCommand(document.images['all1'].alt)""><img  name='all1' alt='" & sStatusCode & "' border='0' src='" & _
                         MakeTouchControl(sStatusCode) & "'></a></td>")
                    ' The current area's own device picks Stop or Run; the alt uses underscores,
                    ' which ClientRequest parses, while the picture comes from the spaced label.
                    If hs.isOn(RTData.rtsHouseCode & CStr(CShort(45 + iCurrentArea))) Then
                        sControlButtonPath = "Stop_Area_" & CStr(iCurrentArea + 1)
                        sStatusCode = "Stop Area " & CStr(iCurrentArea + 1)
                        bRunning = True
                    Else
                        sControlButtonPath = "Run_Area_" & CStr(iCurrentArea + 1)
                        sStatusCode = "Run Area " & CStr(iCurrentArea + 1)
                        bRunning = False
                    End If
                    ' The shown area becomes the running area the status poll compares against.
                    iPriorArea = iCurrentArea
                    .Add("        <td>&nbsp;&nbsp;&nbsp;&nbsp;</td>")
                    .Add("        <td valign='center' align='center'><a href=""javascript:sendCommand(document.images['arearun'].alt)""><img  name='arearun' alt='" & sControlButtonPath & "' border='0' src='" & _
                        MakeTouchControl(sStatusCode) & "'></a>")
                    .Add("      </table></td>")
                    .Add("    </table><td align='center'><table width='267' cellpadding='0' border='0' cellspacing='0'>")
                    .Add("      <td valign='center' align='center'><Table cellpadding='0' border='0' cellspacing='0'>")
                    .Add("        <td valign='center' align='center'><table  width='200' height='46' cellspacing='0' cellpadding='0' border='0'>")
                    .Add("        <td valign='bottom' align='center'><b><font size='4' color='white'>&nbsp;&nbsp;&nbsp;&nbsp;Next Scheduled</font></b></td>")
                    .Add("        </table></td>")
                    .Add("      </table>")
                    .Add("    </td>")
                    .Add("    </table></td>")
                    .Add("  </table></td>")
                    .Add("  </tr><tr>")
                    .Add("  <td ><table border='0' align='center'  cellpadding='0' cellspacing='0'>")

                    .Add("    <td valign='top' align='left'>")
                    ' The calendar frame loads separately through Touch_ASP's touchcalendar
                    ' branch.
                    If RTData.rtbParentIsStandAlone Or GlobalData.HS3 Then
                        .Add("  <IFRAME name='touchcalendar' width='533' height='220' scrolling='no' frameborder='0' src='/toucharea?frame=touchcalendar'>" & _
                        "<input type='hidden' name='Page' value='toucharea'><input type='hidden' name='Frame' value='touchcalendar'></IFRAME>")
                    Else
                        .Add("  <IFRAME name='touchcalendar' width='533' height='220' scrolling='no' frameborder='0' src='/dalraTo/dalraTo.asp?Page=toucharea&frame=touchcalendar'></IFRAME>")
                    End If
                    .Add("    </td>")
                    .Add("    <td valign='top' align='center'>")
                    .Add("      <table align='center' valign='top' border = '0' frame='box'>")
                    .Add("        <td colspan='2'>&nbsp;</td></tr><tr>")
                    .Add("          <td></td><td valign='center' align='center'><div id='runlist'><table background='/dalraTo/Buttons/LargeWindow.png' width='260' height='206' cellspacing='0' cellpadding='0' border='0'>")
                    .Add("          <td  align='left'>&nbsp;</tr><tr><td><font color='white' size='2'><center><b>Projected Area Irrigation</center></b></td>")
                    .Add("          <td  align='left'>&nbsp;</tr><tr><td><font color='white' size='1'>&nbsp;</td>")
                    .Add("          <td  align='left'>&nbsp;</tr><tr><td><font color='white' size='2'><b>&nbsp;&nbsp;&nbsp;Area&nbsp;&nbsp;&nbsp;Date&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;Start&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;Finish</b></td>")
                    ' nextarea1 holds the run list; the status poll replaces it when AreaRunList's
                    ' text changes.
                    .Add("          </tr><tr><td colspan='2'><font color='white' size='1'><b><div id='nextarea1'>" & sCurrentRunlist & "</div></b></font></td>")
                    .Add("          </tr><tr><td colspan='2'>&nbsp;</td>")
                    .Add("          </table></div>")
                    .Add("        </td>")
                    .Add("        </tr><tr><td>&nbsp;</td></tr><tr>")
                    ' This two line space if not used 
                    .Add("        </tr><tr><td>&nbsp;</td></tr><tr>")
                    .Add("    </table></td>")
                    .Add("  </tr></table>")
                    .Add("</table></div></td>")

                    TouchArea = .Value
                End With
            End Using
            Exit Function
        Catch ex As Exception
            ' Failures are logged without the exception text and yield an empty body.
            hsWritelog("dalraTo", "TouchArea CurrentArea=" & CStr(iCurrentArea))
            TouchArea = ""
        End Try
    End Function

    ''' <summary>
    ''' Returns three strings: the day label, the start time and the finish time, the finish being
    ''' the start plus the area's manual or scaled auto minutes. Times use 24-hour form with padding
    ''' when the culture reads dates day-first, otherwise 12-hour form with AM or PM.
    ''' </summary>
    Private Function FormatDate(ByVal dDate As Date, ByVal iArea As Short, ByVal bManualMode As Boolean) As String()
        Dim sDay As String
        Dim iTimeSlot As Short, iDurationAdjust As Short, iDuration As Short, b24HourTime As Boolean
        Dim rVal(2) As String

        Try
            ' Only the calendar date is compared, and the Tomorrow case is tested before Today.
            ' Other dates show a three-letter weekday and the formatted day, with rtsDayOfWeek
            ' indexed from Sunday as 0.
            Select Case dDate.Date
                Case DateAdd(DateInterval.Day, 1.0, Now).Date
                    sDay = "Tomorrow"
                Case Now.Date ' Today
                    sDay = "Today"
                Case Else
                    sDay = RTData.rtsDayOfWeek(Weekday(dDate, FirstDayOfWeek.Sunday) - 1).Substring(0, 3) & "-" & FormattedDay(dDate)

            End Select
            rVal(0) = sDay
            ' IsDate accepts the probe string only under a culture that reads the day before the
            ' month, and that result sets both the start and finish formats.
            If IsDate("13/1/2000") Then
                b24HourTime = True
                rVal(1) = dDate.ToString("HH:mm") & "&nbsp;&nbsp;&nbsp;"
            Else
                rVal(1) = dDate.ToString("hh:mm tt")
                b24HourTime = False
            End If
            If bManualMode Then
                ' Manual enabled and display because it will run before a condition changes.
                iDuration = AreaManualDuration(iArea)
            Else
                ' Every area uses its last valid slot and the next-start factor; a negative
                ' index uses time slot 0 and its unscaled duration.
                If iArea >= 0 Then
                    iTimeSlot = LastValidTimeSlot(iArea)
                Else
                    iTimeSlot = 0
                End If
                ' Duration Adjustment for optimize since start time was last computed
                If iArea >= 0 Then
                    ' Scales the slot's summed zone minutes by the area's next-start factor;
                    ' storing in a Short rounds halves to even. Example: 30 minutes times 1.25
                    ' gives 37.5, stored as 38.
                    iDuration = AreaDurationMonth(iTimeSlot, iArea) * RTData.rtnAreaNextStartDuration(iArea)
                Else
                    ' A negative area sums the zones whose area value equals that negative index,
                    ' unscaled.
                    iDuration = AreaDurationMonth(iTimeSlot, iArea)
                End If
            End If

            If b24HourTime Then
                ' Example: a start at 18:00 with 45 minutes finishes at 18:45, or 06:45 PM in
                ' 12-hour form.
                rVal(2) = DateAdd("n", iDuration, dDate).ToString("HH:mm") & "&nbsp;&nbsp;&nbsp;"
            Else
                rVal(2) = DateAdd("n", iDuration, dDate).ToString("hh:mm tt")

            End If
            Return (rVal)
        Catch ex As Exception
            hsWritelogEx("dalraTo", "FormatDate", ex.Message)
            ' Any error yields three empty strings, so callers can still index all three.
            rVal(0) = ""
            rVal(1) = ""
            rVal(2) = ""
            FormatDate = rVal
        End Try
    End Function

    ''' <summary>
    ''' Returns the link for the current sStyleSheet plus the slider stylesheet and scripts; the
    ''' entry points must set sStyleSheet first.
    ''' </summary>
    Private Function TouchIncludes() As String
        Using fsPage As New FastString
            With fsPage
                .Add("<link rel=""stylesheet"" type=""text/css"" href=""/dalraTo/" & sStyleSheet & ".css"">")
                .Add("<link type=""text/css"" rel=""StyleSheet"" href=""/dalraTo/Buttons/slider/slider.css"" />")
                .Add("<script type=""text/javascript"" src=""/dalraTo/Buttons/slider/range.js""></script>")
                .Add("<script type=""text/javascript"" src=""/dalraTo/Buttons/slider/timer.js""></script>")
                .Add("<script type=""text/javascript"" src=""/dalraTo/Buttons/slider/slider.js""></script>")
                TouchIncludes = .Value
            End With
        End Using
    End Function

    ''' <summary>
    ''' Returns a small page whose onload runs ButtonCommand's script against an image in the parent
    ''' page.
    ''' </summary>
    Private Function ChangeButton(ByVal sName As String, ByVal sAlt As String, ByVal sPath As String) As String
        Using fsPage As New FastString
            With fsPage
                .Add("<HTML><Head>")
                .Add("<script type=""text/javascript"">")
                .Add("  function changeButton() {" & vbCrLf)
                .Add(ButtonCommand(sName, sAlt, sPath))
                .Add("  };" & vbCrLf)
                .Add("  </script>" & vbCrLf)
                .Add("<Body onload='changeButton()'></body></html>")
            End With
            ChangeButton = fsPage.Value
        End Using
    End Function

    ''' <summary>
    ''' Reads the text as a one-based area, so "3" gives 2. Any
    ''' result outside 0..7 returns iDefaultArea, and an empty or non-numeric text counts as -1.
    ''' </summary>
    Private Function GetAreaIndex(ByVal sAreaNumber As String, ByVal iDefaultArea As Short) As Short
        Dim iArea As Short
        ' Val reads only leading digits, so '12a' gives 11, which is out of range and becomes
        ' iDefaultArea.
        iArea = CShort(Val(sAreaNumber)) - 1
        If iArea < 0 Or iArea > 7 Then iArea = iDefaultArea
        GetAreaIndex = iArea
    End Function

    ''' <summary>
    ''' Returns script that sets the alt text and picture of a named image in the parent page,
    ''' skipping it when the image is absent. The alt is what sendCommand later posts, so it must be
    ''' a command string ClientRequest recognises.
    ''' </summary>
    Private Function ButtonCommand(ByVal sName As String, ByVal sAlt As String, ByVal sPath As String) As String
        Using fsPage As New FastString
            With fsPage
                .Add("if (parent.document.images['" & sName & "']){")
                .Add("    parent.document.images['" & sName & "'].alt='" & sAlt & "';")
                .Add("    parent.document.images['" & sName & "'].src='" & sPath & "';}")
                ButtonCommand = .Value
            End With
        End Using
    End Function

    ' Turn off all the fert and water
    Public Sub StopAutoModeArea(ByVal iAreaClient As Short)
        ' Ends the area's automatic watering by making its running zone look finished: the
        ' lowest-index zone of the area that is on gets its last change moved back past its
        ' duration, later zones of the area are marked watered today, and an area fertiliser
        ' device that is not off is sent OFF. Areas outside 0 to 7 are ignored.
        Dim i As Short, iIndexZone As Short, iTimeSlot As Short
        Try
            ' Manual operation disable should stop system and area pumps and all zones
            Select Case iAreaClient
                Case 0 To 7     ' Enabled, else ignore it.
                    iIndexZone = -1
                    For i = 0 To RTData.rtiZoneUbound
                        If RTData.rtiZoneArea(i) = iAreaClient Then
                            If hs.isOn(RTData.rtsZoneDeviceCode(i)) Then
                                iIndexZone = i
                                Exit For
                            End If
                        End If
                    Next
                    iTimeSlot = LastValidTimeSlot(iAreaClient)
                    ' Disable any manual control delays if isOn
                    If iIndexZone > -1 Then
                        ' With Override true the zone's manual minutes plus 2 are used; otherwise
                        ' its auto minutes for the area's last valid slot plus 2, scaled by the
                        ' next-start factor. Example: 20 minutes and factor 1.5 move the change
                        ' back (20+2)×1.5 = 33 minutes.
                        If Override() Then
                            RTData.rtdZoneDeviceLastChange(iIndexZone) = DateAdd(DateInterval.Minute,
                                CDbl(-RTData.rtiZoneManualDuration(iIndexZone) - 2), Now())
                        Else
                            RTData.rtdZoneDeviceLastChange(iIndexZone) = DateAdd(DateInterval.Minute, CDbl((-RTData.rtiZoneDurationMonth(iTimeSlot,
                                iIndexZone) - 2) * RTData.rtnAreaNextStartDuration(iAreaClient)), Now())
                        End If
                        ' Every zone of the area after the running one in index order is
                        ' flagged as watered today.
                        For i = iIndexZone + 1 To RTData.rtiZoneUbound
                            If RTData.rtiZoneArea(i) = iAreaClient Then RTData.rtbZoneWateredToday(i) = True
                        Next
                    End If
                    ' An empty fertiliser code means the area has no fertiliser device.
                    If RTData.rtsAreaFertDeviceCode(iAreaClient) <> "" Then
                        If Not hs.isOff(RTData.rtsAreaFertDeviceCode(iAreaClient)) Then
                            RTData.oRealTimeClass.SendFertCommand(RTData.rtsAreaFertDeviceCode(iAreaClient), "OFF", iAreaClient)
                        End If
                    End If
                    ' Called last, after the zone times and flags change, on every in-range call
                    ' even when no zone was on.
                    RTData.oRealTimeClass.WaitForEvaluateWaterNow()
            End Select
        Catch ex As Exception
            hsWritelogEx("dalraTo", "StopAutoModeArea", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the left scroll link with area pictures J0, J1 and J2 for the three given areas;
    ''' scrollto later swaps J0 and J2. Any error yields an empty string and so no left arrow.
    ''' </summary>
    Private Function ScrollAreaArrowLeft(ByVal iAreaClientLeft As Short, ByVal iAreaClientCenter As Short, ByVal iAreaClientRight As Short) As String
        Try
            If RTData.rtbDebugLog Then
                hsWritelog("dalraTo Debug", "ScrollArrowLeft iAreaClientLeft=" & CStr(iAreaClientLeft) & ", iAreaClientCenter=" &
                  CStr(iAreaClientCenter) & ", iAreaClientRight=" & CStr(iAreaClientRight))
            End If
            Using fsPage As New FastString
                With fsPage
                    .Add("<div id='left_arrow'><div>")
                    .Add("<a class='p5' href='javascript:scrollleft()'><img  border='0' src='/dalraTo/Buttons/Prev.jpg'>")
                    .Add("<img class='col1L' name='J0' src='" & sButtonPath & "A" & CStr(iAreaClientLeft) & ".jpg'>")
                    .Add("<img class='col2L' name='J1' src='" & sButtonPath & "A" & CStr(iAreaClientCenter) & ".jpg'>")
                    .Add("<img class='col3L' name='J2' src='" & sButtonPath & "A" & CStr(iAreaClientRight) & ".jpg'>")
                    .Add("</a></div></div>")
                    ScrollAreaArrowLeft = .Value
                End With
            End Using
        Catch ex As Exception
            hsWritelogEx("dalraTo", "ScrollAreaArrowLeft", ex.Message)
            ScrollAreaArrowLeft = ""
        End Try
    End Function

    ''' <summary>
    ''' Mirror of the left arrow, with pictures K0, K1 and K2 and the scrollright link.
    ''' </summary>
    Private Function ScrollAreaArrowRight(ByVal iAreaClientLeft As Short, ByVal iAreaClientCenter As Short, ByVal iAreaClientRight As Short) As String
        Try
            If RTData.rtbDebugLog Then
                hsWritelog("dalraTo Debug", "ScrollArrowRight iAreaClientLeft=" & CStr(iAreaClientLeft) & ", iAreaClientCenter=" &
                  CStr(iAreaClientCenter) & ", iAreaClientRight=" & CStr(iAreaClientRight))
            End If
            Using fsPage As New FastString
                With fsPage
                    .Add("<div id='right_arrow'><div><a class='p4' href='javascript:scrollright()'><img border='0' src='/dalraTo/Buttons/Next.jpg' width='40'>")
                    .Add("<img  class='col1R' name='K0' src='" & sButtonPath & "A" & CStr(iAreaClientLeft) & ".jpg' >")
                    .Add("<img  class='col2R' name='K1' src='" & sButtonPath & "A" & CStr(iAreaClientCenter) & ".jpg' >")
                    .Add("<img  class='col3R' name='K2' src='" & sButtonPath & "A" & CStr(iAreaClientRight) & ".jpg' ></a>")
                    .Add("</div></div>")
                    ScrollAreaArrowRight = .Value
                End With
            End Using
        Catch ex As Exception
            hsWritelogEx("dalraTo", "ScrollAreaArrowRight", ex.Message)
            ScrollAreaArrowRight = ""
        End Try
    End Function

    ''' <summary>
    ''' Builds one LED per area with a link that scrolls to it, a large hover picture and, in
    ''' version 2, a setup summary. Each area's status is stored in iAreaStatus, which the status
    ''' poll compares against.
    ''' </summary>
    Private Function AreaLEDRow() As String
        Dim iIndex As Short, sButtonSuffix As String, sColor As String, sHouseCodeUnit As String, iStatus As Short
        Dim sAreaName As String, sOnMouseOver As String, sOnMouseOut As String, iAreaDeviceCodeIndex As Integer
        Dim sAreaDeviceName As String, i As Short, oDevice As Object
        Dim sImage As String, sLED As String, sImgTopStyle As String

        Try
            sImage = "<img  border='0' src = '/dalraTo/Images/led-"
            sImgTopStyle = "175"
            Using fsPage As New FastString
                With fsPage
                    ' is a little below the area picture.
                    .Add("<div id='led' style='position: absolute; top:" & sImgTopStyle & "px; width: 800;'><table align='center' border='0' cellpadding='0' cellspacing='0'>")
                    .Add("<td height='13 align='center'>")
                    .Add("<img src='/dalraTo/Images/Sensors/blank1.gif' width='21' height='13'>")
                    .Add("</td>")
                    For iIndex = 0 To iAreaUbound
                        i = i + 1
                        sHouseCodeUnit = RTData.rtsHouseCode & CStr(CShort(45 + iIndex))
                        iStatus = hs.DeviceStatus(sHouseCodeUnit)
                        iAreaStatus(iIndex) = iStatus
                        ' Status 17 shows red and 2 green; any other status shows yellow when all
                        ' the area's zones are auto-disabled or it has none, and blue otherwise.
                        ' AreaLEDUpdate uses the same mapping.
                        Select Case iStatus
                            Case 17
                                sColor = "red"
                            Case 2 : sColor = "green"
                            Case Else
                                If AreaAutoDisable(iIndex) Then
                                    sColor = "yellow"
                                Else
                                    sColor = "blue"
                                End If
                        End Select
                        iAreaDeviceCodeIndex = hs.DeviceExists(sHouseCodeUnit)
                        If iAreaDeviceCodeIndex > -1 Then
                            oDevice = hs.GetDevice(iAreaDeviceCodeIndex)
                            If HS3 Then
                                sAreaDeviceName = oHS.Device_Name(oDevice)
                            Else
                                sAreaDeviceName = oDevice.name
                            End If
                        Else
                            sAreaDeviceName = "Unknown"
                        End If

                        sOnMouseOver = " onMouseOver=""return showStatus('" & sAreaDeviceName & "');"""
                        sOnMouseOut = " onMouseOut=""return showStatus(' ');"""
                        .Add("<td height='13 align='center'>")
                        ' The index is passed quoted, so scrollto receives a string; the client
                        ' scripts cope through parseInt and subtraction.
                        .Add("<div><a class='p2' href=""javascript:scrollto('" & CStr(iIndex) & "')"" title='" & sAreaDeviceName & "'>")
                        .Add(sImage & sColor & ".gif' alt='" & sAreaDeviceName & "' name='Y" & CStr(iIndex) & _
                             "' width='13' height='13' title='" & sAreaDeviceName & "' />")
                        If RTData.rtbDebugLog Then hsWritelog("dalraTo Debug", "LED Row iAreaClient=" & CStr(iIndex))
                        .Add("<img src='" & sButtonPath & "A" & CStr(iIndex) & ".jpg' alt='" & sAreaDeviceName & "' width='200' height='150' class='large' title='" & sAreaDeviceName & "' />")

                        If RTData.rtiVersion = 2 Then
                            ' Version 2 adds the area's setup table as a hover comment.
                            .Add("<span class='comment'>" & AreaSetupInfo(CShort(iIndex)) & "</span>")
                        End If
                        .Add("</a></div></td>")

                    Next iIndex

                    .Add("</table></div>")
                    AreaLEDRow = .Value
                End With
            End Using
        Catch ex As Exception
            hsWritelogEx("dalraTo", "AreaLEDRow", ex.Message)
            AreaLEDRow = ""
        End Try
    End Function

    ''' <summary>
    ''' Builds a small table for one area: device code and name, auto minutes for its last valid
    ''' slot, manual minutes, moisture range, last run and projected start. Areas outside 0 to 7 use
    ''' time slot 0.
    ''' </summary>
    Private Function AreaSetupInfo(ByVal iAreaClient As Short) As String
        Dim iTimeSlot As Short, sMoisture As String, fMoisture() As Single
        Dim sTitle As String, iIndex As Integer, sAreaDeviceName As String, oDevice As Object
        Dim vDates() As String
        Try
            Using fsPage As New FastString
                With fsPage
                    If iAreaClient >= 0 And iAreaClient <= 7 Then
                        iTimeSlot = LastValidTimeSlot(iAreaClient)
                    Else
                        iTimeSlot = 0
                    End If
                    .Add("<table width='200' border='5'>")
                    sTitle = RTData.rtsHouseCode & CStr(CShort(45 + iAreaClient))
                    iIndex = hs.DeviceExists(sTitle)
                    If iIndex = -1 Then
                        sAreaDeviceName = "Unknown"
                    Else
                        oDevice = hs.GetDevice(iIndex)
                        If HS3 Then
                            sAreaDeviceName = oHS.Device_Name(oDevice)
                        Else
                            sAreaDeviceName = oDevice.name
                        End If
                    End If
                    .Add(FormatCell(sTitle & "&nbsp;&nbsp;" & sAreaDeviceName, TABLEHEADER, "2", "Center"))
                    .Add("</tr><tr>")
                    .Add(FormatCell("Auto Time", TABLEROWODD, "1", "Left"))
                    ' Auto minutes are the unscaled sum of the area's zone durations for that
                    ' slot; manual minutes count only zones with manual enabled.
                    .Add(FormatCell(CStr(AreaDurationMonth(iTimeSlot, iAreaClient)) & " minutes", TABLEROWODD, "1", "left"))
                    .Add("</tr><tr>")
                    .Add(FormatCell("Manual Time", TABLEROWODD, "1", "Left"))
                    .Add(FormatCell(CStr(AreaManualDuration(iAreaClient)) & " minutes", TABLEROWODD, "1", "left"))
                    .Add("</tr><tr>")
                    .Add(FormatCell("Soil Mositure", TABLEROWODD, "1", "Left"))
                    fMoisture = AreaCalculatedMoistureLevel(iAreaClient)
                    sMoisture = CStr(Math.Round(fMoisture(0) * 100)) & "% to " & CStr(Math.Round(fMoisture(1) * 100)) & "%"
                    .Add(FormatCell(sMoisture, TABLEROWODD, "1", "left"))
                    .Add("</tr><tr>")
                    ' Last Run comes from the area device's last change time; only FormatDate's
                    ' day and start strings are shown.
                    vDates = FormatDate(hs.DeviceLastChange(sTitle), iAreaClient, False)
                    .Add(FormatCell("Last Run", TABLEROWODD, "1", "Left"))
                    .Add(FormatCell(vDates(0) & "<br>" & vDates(1), TABLEROWODD, "1", "left"))
                    .Add("</tr><tr>")
                    vDates = FormatDate(AreaAutoTime(iAreaClient), iAreaClient, False)
                    .Add(FormatCell("Projected", TABLEROWODD, "1", "Left"))
                    .Add(FormatCell(vDates(0) & "<br>" & vDates(1), TABLEROWODD, "1", "left"))
                    .Add("</tr></table>")
                    AreaSetupInfo = .Value
                End With
            End Using
            Exit Function
        Catch ex As Exception
            hsWritelogEx("dalraTo", "AreaSetupInfo", ex.Message)
            AreaSetupInfo = ""
        End Try
    End Function

    ''' <summary>
    ''' Builds the projected run list: one line per area with its day, earliest zone start and
    ''' latest zone finish, sorted by start and separated by &lt;br&gt;. Only zones that are
    ''' auto-enabled and have positive scaled minutes count, and areas without such a zone are left
    ''' out.
    ''' </summary>
    Public Function AreaRunList() As String

        Dim slProgramList As New SortedList(Of Date, SortString)
        Dim dStarts() As Date = New Date(7) {}
        Dim dFinals() As Date = New Date(7) {}
        Dim area() As String = New String(3) {}
        Dim i As Short
        Dim dAreaAutoTime As Date, h As Boolean
        Dim ACase As SortString

        Try
            Dim day As String
            Dim start As String
            Dim fin As String
            ' Same day-first culture probe as FormatDate, choosing the date and time formats.
            h = IsDate("13/1/2000")
            For i = 0 To iAreaUbound
                ' Finish starts at the OLE automation base date and start at a far-future
                ' sentinel, so the first qualifying zone sets both, and areas still at the
                ' sentinel are skipped.
                dFinals(i) = Date.FromOADate(0)
                dStarts(i) = #1/1/2050#
            Next
            For j As Short = 0 To RTData.rtiZoneUbound
                ' Zones with a negative area belong to no area and are skipped.
                i = RTData.rtiZoneArea(j)
                If i >= 0 Then
                    Dim timeslot As Short = RTData.rtiAreaTimeSlot(i)
                    ' The area's time slot is kept within 0 to 23, otherwise slot 0 is used.
                    If timeslot < 0 Or timeslot > 23 Then
                        timeslot = 0
                    End If
                    ' Adding 0.1 before the Short conversion makes exact halves round up instead
                    ' of to even. Example: 10 minutes times 1.25 is 12.5, plus 0.1 is 12.6, stored
                    ' as 13; without it, 12.
                    Dim iMin As Short = CShort((RTData.rtiZoneDurationMonth(timeslot, j) * RTData.rtnAreaNextStartDuration(i)) + 0.1)
                    If Not RTData.rtbZoneAutoDisable(j) And iMin > 0 Then
                        ' Example: zones starting at 06:00 for 20 minutes and at 06:20 for 15 give
                        ' start 06:00 and finish 06:35.
                        If dStarts(i) > GlobalData.dZoneAutoTime(j) Then dStarts(i) = GlobalData.dZoneAutoTime(j)
                        Dim dFinal As Date = DateAdd(DateInterval.Minute, CDbl(iMin), GlobalData.dZoneAutoTime(j))
                        If dFinals(i) < dFinal Then dFinals(i) = dFinal
                    End If
                End If
            Next
            With slProgramList
                For i = 0 To iAreaUbound
                    If dStarts(i) < #1/1/2050# Then
                        ' programs not ending yet.
                        If h Then
                            ' Day-first cultures get d/MM/yy with 24-hour times; others get
                            ' MM/d/yy with 12-hour times.
                            day = dStarts(i).ToString("d/MM/yy")
                            start = dStarts(i).ToString("HH:mm") & "&nbsp;&nbsp;&nbsp;"
                            fin = dFinals(i).ToString("HH:mm") & "&nbsp;&nbsp;&nbsp;"
                        Else
                            day = dStarts(i).ToString("MM/d/yy")
                            start = dStarts(i).ToString("hh:mm tt")
                            fin = dFinals(i).ToString("hh:mm tt")
                        End If

                        ACase = New SortString
                        ACase.Area = CStr(i + 1)
                        ACase.Day = day
                        ACase.Start = start
                        ACase.Finish = fin
                        ' Keys must be unique, so an equal start moves on one second at a time;
                        ' the shown times are already formatted and do not change. Example: two
                        ' areas both starting at 06:00:00 get keys 06:00:00 and 06:00:01 and are
                        ' listed in area order.
                        While .ContainsKey(dStarts(i))
                            dStarts(i) = DateAdd("s", 1, dStarts(i))
                        End While
                        .Add(dStarts(i), ACase)
                    End If
                Next
                ACase = Nothing
            End With
            Dim stmp As String
            Using fsPage As New FastString
                With fsPage
                    For Each pair As KeyValuePair(Of DateTime, SortString) In slProgramList
                        .Add("<br>")
                        .Add("&nbsp;&nbsp;&nbsp;" & pair.Value.Area & ")&nbsp;&nbsp;" & pair.Value.Day &
                                           "&nbsp;&nbsp;" & pair.Value.Start & "&nbsp;-&nbsp;" & pair.Value.Finish)
                    Next
                    slProgramList = Nothing
                    ' Drops the leading four-character <br>. With no area listed the text is
                    ' empty, Substring throws, and the catch returns an empty string.
                    stmp = .Value.Substring(4)
                End With
            End Using
            Return stmp
        Catch ex As Exception
            hsWritelog("dalraTo", "AreaRunList")
            slProgramList = Nothing
            AreaRunList = ""
        End Try
    End Function

    ' Refreshed from javascript by the status frame
    Private Function AreaLEDUpdate(ByVal oRequest As Object, Optional sPayload As String = "") As String
        ' Builds the status-frame page. Its update() script copies the parent's shown area into
        ' theForm, then runs lines for only what changed since the last call: LED colours, sensor
        ' values, run list, per-area start and moisture, pause, skip and run/stop buttons, the
        ' centre picture, eventTrigger and the notification panel. ClientRequest passes its Run or
        ' Stop script as sPayload, and a reply with a payload omits the 15-second resubmit.
        Dim rVal As String, bPauseChange As Boolean, iIdleMinutes As Short
        Dim bLongWater As Boolean, bAreaChange As Boolean, sAreaNumber As String, iAreaNumber As Short
        Dim iAreaControl As Short, bSkipChange As Boolean, iArea As Short, i As Short, iAreaSetForOpening As Short, h As Boolean
        Dim sMoisture As String, fMoisture() As Single
        Dim iIndex As Short, iZone As Short, sButtonName As String, iStatus As Short, sString As String, bControlChange As Boolean
        Dim iControl As Integer, iNextTime As Integer, bZoneChange As Boolean, sColor As String, sNotificationList As String
        Dim iSlot As Short, iCurrentTimeSlot As Short, iNewTimeSlotSum As Short, dAreaAutoTime As Date, iThisAreaMinutesRemaining As Integer
        Dim bCommand As Boolean, sNoticationsList As String
        Dim sPriorMoistureLocal As String, sNotificationsLocal As String, iSensorIndex As Short, iAreaDisplayed As Short
        Dim sUpdate As String, vInhibitsColl As List(Of String)
        Dim sImageDisplayed As String
        Dim iMeasurement As Integer
        Dim sImageStart As String, sImageFinish As String, iFinish As Short
        Dim sImage As String
        Dim vMoiture() As Single = New Single(1) {}
        Try
            sImage = "'/dalraTo/Images/led-"
            ' If a button was pushed, then get the button message
            sAreaNumber = hsForm(oRequest, "update")
            bAreaChange = False

            ' A valid area becomes current, and a change from the last report forces the
            ' notification panel to be rewritten. Anything else, such as the empty value on the
            ' frame's first GET load, falls back to the last reported area.
            If IsNumeric(sAreaNumber) AndAlso Val(sAreaNumber) >= 0 AndAlso Val(sAreaNumber) <= iAreaUbound Then
                iCurrentArea = CShort(Val(sAreaNumber))
                If iCurrentArea <> iPriorAreaFromClient Then
                    iPriorAreaFromClient = iCurrentArea
                    iAreaMinutesRemaining = -1
                End If
            Else
                iCurrentArea = iPriorAreaFromClient
            End If
            Using fsPage As New FastString
                With fsPage
                    .Add("<HTML><Head>")
                    .Add("<script type=""text/javascript"">")
                    .Add("function delaysubmit(){")
                    .Add("if (theForm) theForm.submit();")
                    .Add("}")
                    .Add("  function update() {" & vbCrLf)
                    .Add("  if(theForm && parent.document.HiddenNext && parent.document.HiddenNext.area) theForm.update.value=parent.document.HiddenNext.area.value;" & vbCrLf)
                    .Add(sPayload)
                    iAreaNumber = -1
                    Using fsTemp As New FastString
                        ' LED status
                        For iZone = 0 To iAreaUbound
                            sString = RTData.rtsHouseCode & CStr(CShort(45 + iZone))
                            iStatus = hs.DeviceStatus(sString)
                            ' iAreaNumber becomes the lowest area with status 2, the running area,
                            ' or stays -1 when none has it.
                            If iStatus = 2 Then
                                If iAreaNumber < 0 Then iAreaNumber = iZone
                            End If
                            ' Only a status that differs from the cache is sent; an area newly at
                            ' status 2 also becomes current.
                            If iStatus <> iAreaStatus(iZone) Then
                                iAreaStatus(iZone) = iStatus
                                Select Case iAreaStatus(iZone)
                                    Case 17 : sColor = "red"
                                    Case 2 : sColor = "green" : iCurrentArea = iZone
                                    Case Else
                                        If AreaAutoDisable(iZone) Then
                                            sColor = "yellow"
                                        Else
                                            sColor = "blue"
                                        End If
                                End Select
                                fsTemp.Add("if (parent.document.images['Y" & CStr(iZone) & "'])parent.document.images['Y" & CStr(iZone) & "'].src=" & sImage & sColor & ".gif';" & vbCrLf)
                                iProgramUpdateModulo = 3
                                bAreaChange = True
                            End If
                            ' The sensor check sits inside the area loop and so runs once per
                            ' area, but after the first pass each value matches its cache and
                            ' nothing more is sent.
                            If RTData.rtiVersion = 2 Then
                                For iSensorIndex = 0 To 5
                                    iIndex = gUserSensorIndex(iSensorIndex)
                                    If iIndex > 0 Then
                                        iMeasurement = hs.DeviceValue(RTData.rtsHouseCode & CStr(iIndex))
                                        If iMeasurement <> gUserSensorLast(iSensorIndex) Then
                                            gUserSensorLast(iSensorIndex) = iMeasurement
                                            fsTemp.Add("if (parent.document.getElementById('sensor" & CStr(iSensorIndex) & "'))parent.document.getElementById('sensor" & _
                                               CStr(iSensorIndex) & "').innerHTML=""<font size='2' color='white'><b>" & CStr(Math.Round(gUserSensorLast(iSensorIndex) / 100, MeasurementRound(iIndex - 1))) & _
                                               MeasurementSuffix(iIndex - 1) & "</b></font>"";" & vbCrLf)
                                        End If
                                    End If
                                Next
                            End If
                        Next
                        ' The sum of all area time slots serves as a change signal. Example: slots
                        ' 2, 3 and 0 sum to 5; moving the first to 4 gives 7, which sets
                        ' bControlChange and lets the running-area switch below fire again.
                        iNewTimeSlotSum = 0
                        For iIndex = 0 To RTData.rtiAreaUbound
                            iNewTimeSlotSum = iNewTimeSlotSum + RTData.rtiAreaTimeSlot(iIndex)
                        Next
                        If iNewTimeSlotSum <> iTimeSlotSum Then
                            bControlChange = True
                            iTimeSlotSum = iNewTimeSlotSum
                        Else
                            bControlChange = False
                        End If
                        ' Resetting the counter just before the test means the prediction,
                        ' run-list and start-time block runs on every poll.
                        iProgramUpdateModulo = 0
                        If iProgramUpdateModulo = 0 Then
                            LimitedPrediction("LEDUpdate")
                            sString = AreaRunList()
                            ' The run list is resent only while a next scheduled zone exists and
                            ' its text differs from the last one sent.
                            If NextScheduledArea() >= 0 Then
                                iArea = NextScheduledArea()
                                If iArea >= 0 And iArea <= 7 Then
                                    iFinish = LastValidTimeSlot(iArea)
                                Else : iFinish = 0
                                End If
                                If sString <> sCurrentRunlist Then
                                    sCurrentRunlist = sString
                                    ' The run list is placed inside a double-quoted script string.
                                    ' AreaRunList builds it only from &nbsp;, <br> and formatted
                                    ' numbers and dates.
                                    fsTemp.Add("if (parent.document.getElementById('nextarea1')) parent.document.getElementById('nextarea1').innerHTML=""" & sCurrentRunlist & """;" & vbCrLf)
                                    bAreaChange = True
                                End If
                            End If
                            ' An area whose auto time differs from the cache gets new hidden start
                            ' and moisture strings; for the current area the visible divs change
                            ' too, so the shown panels update without a scroll.
                            For iIndex = 0 To iAreaUbound
                                If dAreaNextTime(iIndex) <> AreaAutoTime(CShort(iIndex)) Then
                                    Dim vDate() As String
                                    dAreaNextTime(iIndex) = AreaAutoTime(CShort(iIndex))
                                    vDate = FormatDate(AreaAutoTime(CShort(iIndex)), iIndex, AreaManualEnable(CShort(iIndex)))
                                    fsTemp.Add("if(parent.document.HiddenNext && parent.document.HiddenNext.nstart" & CStr(iIndex) &
                                            ")parent.document.HiddenNext.nstart" & CStr(iIndex) & ".value=""&nbsp;&nbsp;&nbsp;&nbsp;" & SeasonalTime(vDate) & """;" & vbCrLf)
                                    fMoisture = AreaCalculatedMoistureLevel(CShort(iIndex))
                                    sMoisture = CStr(Math.Round(fMoisture(0) * 100)) & "% to " & CStr(Math.Round(fMoisture(1) * 100)) & "%"
                                    fsTemp.Add("if(parent.document.HiddenNext && parent.document.HiddenNext.nsoil" & CStr(iIndex) &
                                            ")parent.document.HiddenNext.nsoil" & CStr(iIndex) & ".value=""&nbsp;&nbsp;&nbsp;&nbsp;" & sMoisture & """;" & vbCrLf)
                                    If iIndex = iCurrentArea Then
                                        fsTemp.Add("if (parent.document.getElementById('nextstart2'))parent.document.getElementById('nextstart2').innerHTML=""&nbsp;&nbsp;&nbsp;&nbsp;" & SeasonalTime(vDate) & """;" & vbCrLf)
                                        fsTemp.Add("if (parent.document.getElementById('moisture2'))parent.document.getElementById('moisture2').innerHTML=""&nbsp;&nbsp;&nbsp;&nbsp;" & sMoisture & """;" & vbCrLf)

                                    End If
                                End If

                            Next iIndex
                        End If
                        ' When device 26 no longer matches bPaused the pause button flips: if it
                        ' showed Resume it now shows Pause, and the reverse; the cache then takes
                        ' the device state.
                        If bPaused <> hs.isOn(RTData.rtsHouseCode & CStr(26)) Then
                            If bPaused Then
                                fsTemp.Add(ButtonCommand("all1", "Pause Program", MakeTouchControl("Pause Program")) & vbCrLf)
                            Else
                                fsTemp.Add(ButtonCommand("all1", "Resume Program", MakeTouchControl("Resume Program")) & vbCrLf)
                            End If
                            bPaused = hs.isOn(RTData.rtsHouseCode & CStr(26))
                        End If
                        ' Same flip for the skip button against device 92.
                        If bSkipped <> hs.isOn(RTData.rtsHouseCode & CStr(92)) Then
                            If bSkipped Then
                                fsTemp.Add(ButtonCommand("all0", "Skip Tomorrow", MakeTouchControl("Skip Tomorrow")) & vbCrLf)
                            Else
                                fsTemp.Add(ButtonCommand("all0", "Allow Tomorrow", MakeTouchControl("Allow Tomorrow")) & vbCrLf)
                            End If
                            bSkipped = hs.isOn(RTData.rtsHouseCode & CStr(92))
                        End If
                        bZoneChange = False
                        ' A running area other than the last one seen, or a time-slot change while
                        ' an area runs, becomes current and marks a switch. Otherwise, unless the
                        ' previous poll made a switch, the run/stop button is resynchronised: Run
                        ' when the current area's device is off but Stop was shown, Stop in the
                        ' reverse case. bZoneChanged makes exactly one poll after a switch skip
                        ' that resync.
                        If (iAreaNumber <> iPriorArea Or bControlChange) And iAreaNumber <> -1 Then
                            bZoneChange = True
                            iPriorArea = iAreaNumber
                            iCurrentArea = iAreaNumber
                            bZoneChanged = True
                        Else
                            If Not bZoneChanged Then
                                sString = RTData.rtsHouseCode & CStr(CShort(45 + iCurrentArea))
                                bCommand = hs.isOn(sString)
                                If Not bCommand Then
                                    If bRunning Then
                                        fsTemp.Add(ButtonCommand("arearun", "Run_Area_" & CStr(iCurrentArea + 1), MakeTouchControl("Run Area " & CStr(iCurrentArea + 1))) & vbCrLf)
                                    End If
                                Else
                                    ' Running and not displayed.
                                    If Not bRunning And Not bZoneChanged Then
                                        fsTemp.Add(ButtonCommand("arearun", "Stop_Area_" & CStr(iCurrentArea + 1), MakeTouchControl("Stop Area " & CStr(iCurrentArea + 1))) & vbCrLf)
                                    End If
                                End If
                            End If
                            bRunning = bCommand
                            bZoneChanged = False
                        End If

                        ' While device 53 is on, the centre shows a zone picture chosen by device
                        ' 66's text, HTML removed, matched against the zone device codes. A new
                        ' code is adopted only on the third poll reporting it. Example: with the
                        ' count at 2, polls take it to 1, 0 and -1; at -1 the code is adopted, the
                        ' count returns to 2, and that zone's Z picture is sent.
                        If hs.isOn(RTData.rtsHouseCode & CStr(53)) Then
                            sImageDisplayed = StripHTML(hs.DeviceString(RTData.rtsHouseCode & CStr(66)))
                            If sPriorZoneDisplayed <> sImageDisplayed Then
                                iZoneChangeUpdateCount = CShort(iZoneChangeUpdateCount - 1)
                                If iZoneChangeUpdateCount < 0 Then
                                    sPriorZoneDisplayed = sImageDisplayed
                                    iZoneChangeUpdateCount = 2
                                End If
                                For iIndex = 0 To RTData.rtiZoneUbound
                                    If RTData.rtsZoneDeviceCode(iIndex) = sPriorZoneDisplayed Then
                                        fsTemp.Add("if (parent.document.images['I1'])parent.document.images['I1'].src='" & sButtonPath & "Z" & CStr(iIndex) & ".jpg';" & vbCrLf)
                                        Exit For
                                    End If
                                Next
                            End If
                        Else
                            ' not displaying zone, go back to displaying area
                            If sPriorZoneDisplayed <> CStr(iCurrentArea) Then
                                ' Without zone display, the centre goes back to the current area's
                                ' picture once, when the stored display is not already that area.
                                sPriorZoneDisplayed = CStr(iCurrentArea)            ' update this also when side arrows are clicked.
                                If RTData.rtbDebugLog Then hsWritelog("dalraTo Debug", "ScrollArrowLeft iCurrentArea=" & CStr(iCurrentArea))
                                fsTemp.Add("if (parent.document.images['I1'])parent.document.images['I1'].src='" & sButtonPath & "A" & CStr(iCurrentArea) & ".jpg';" & vbCrLf)
                            End If

                        End If

                        ' A switch toggles the eventTrigger source between Blank0 and Blank1,
                        ' reloading it so its onLoad scrolls the page to the running area.
                        If bZoneChange Then
                            iEventToggle = (iEventToggle + 1) Mod 2
                            fsTemp.Add("if (parent.document.images['eventTrigger'])parent.document.images['eventTrigger'].src='/dalraTo/Buttons/Blank" & CStr(iEventToggle) & ".gif';" & vbCrLf)
                        End If
                        If iAreaNumber < 0 Then
                            iThisAreaMinutesRemaining = 0
                        Else
                            iThisAreaMinutesRemaining = RTData.rtiAreaMinutesRemaining(iAreaNumber)
                        End If
                        vInhibitsColl = ActiveInhibitsCollection(-1)
                        ' The notification panel is rewritten only when the site total, the
                        ' running area's minutes or the inhibit count change. With nothing running,
                        ' that area's minutes count as 0.
                        If (iAreaMinutesRemaining <> RTData.rtiAreaMinutesRemaining(8)) Or (iThisAreaMinutesRemaining <> iAreaOneAreaMinutesRemaining) Or vInhibitsColl.Count <> iPriorInhibitCount Then
                            iAreaOneAreaMinutesRemaining = iThisAreaMinutesRemaining
                            iAreaMinutesRemaining = RTData.rtiAreaMinutesRemaining(8)
                            iPriorInhibitCount = CShort(vInhibitsColl.Count)
                            ' The inhibit summary shows when the site has no minutes left or no
                            ' area is running; otherwise the running area's and the site's
                            ' minutes.
                            If iAreaMinutesRemaining = 0 Or iAreaNumber < 0 Then

                                sButtonName = "&nbsp;"
                                ' The inhibit image is rebuilt only when the count text changes.
                                If iPriorInhibitCount = 0 Then
                                    sButtonName = "&nbsp;"
                                    sString = "No Active Areas"
                                    sPriorNotification = sString
                                    sString = "<a class='p4' href='#' title='Inhibits'>" & sString & "</a>"
                                Else
                                    If iPriorInhibitCount = 1 Then
                                        sString = "1 Inhibit Now Active"
                                    Else
                                        sString = CStr(iPriorInhibitCount) & " Inhibits Now Active"
                                    End If
                                    If sPriorNotification <> sString Then
                                        sInhibitList = MakeInhibitList(vInhibitsColl)
                                        sPriorNotification = sString
                                    End If
                                    sString = "<a class='p4' href='#' title='Inhibits'>" & sString &
                                        "<img style='border:3px solid white' name='inhibitlistjpg' src='" & sInhibitList & "' class='large' title='Inhibits' /></a>"

                                End If
                            Else
                                sPriorNotification = ""
                                sButtonName = "Time&nbsp;Remaining"
                                sString = "Area " & CStr(iAreaNumber + 1) & ": " & CStr(iAreaOneAreaMinutesRemaining) & " mins&nbsp;&nbsp;&nbsp;Site: " & CStr(RTData.rtiAreaMinutesRemaining(8)) & "&nbsp;mins"
                            End If
                            fsTemp.Add("if (parent.document.getElementById('remaining1')) parent.document.getElementById('remaining1').innerHTML=""" & sButtonName & """;" & vbCrLf)
                            fsTemp.Add("if (parent.document.getElementById('remaining2')) parent.document.getElementById('remaining2').innerHTML=""" & sString & """;" & vbCrLf)
                        End If

                        ' The change script is kept in sPriorUpdate and placed after any payload
                        ' inside update().
                        sPriorUpdate = fsTemp.Value
                    End Using
                    .Add(sPriorUpdate)
                    vInhibitsColl = Nothing
                    ' A non-empty payload, carried only by Run replies and Stop replies under
                    ' Override, leaves out the 15-second resubmit; every other reply, including
                    ' those for other commands, schedules it.
                    If sPayload = "" Then
                        .Add("setTimeout('delaysubmit()',15000);")
                    End If
                    .Add("}")
                    .Add("</script>" & vbCrLf)
                    .Add("<Body onload='update()'>")
                    ' theForm reposts to the status-frame route with the update field, which
                    ' update() fills before the delayed submit.
                    If RTData.rtbParentIsStandAlone Or GlobalData.HS3 Then
                        .Add("<form name='theForm' method='post' action='/toucharea?frame=touchstatus'>" & _
                             "<input type='hidden' name='Page' value='toucharea'><input type='hidden' name='Frame' value='touchstatus'>" & _
                             "<input type='hidden' name='update' value='x'></form>")
                    Else
                        .Add("<form name='theForm' method='post' action='/dalraTo/dalraTo.asp?Page=toucharea&frame=touchstatus'><input type='hidden' name='update' value='x'></form>")
                    End If
                    .Add("</body></html>")
                    AreaLEDUpdate = .Value
                End With
            End Using
            Exit Function
        Catch ex As Exception
            hsWritelogEx("dalraTo", "AreaLEDUpdate", ex.Message)
            AreaLEDUpdate = ""
        End Try
    End Function

    ''' <summary>
    ''' Handles HiddenForm posts. An area choice is saved and gets an empty reply; any other input
    ''' is refused for guests. A command must come with a valid area: Run and Stop change the area's
    ''' zones, while pause, resume, skip and allow call the program controls, and the reply is
    ''' AreaLEDUpdate's page with any button and LED script as payload.
    ''' </summary>
    Private Function ClientRequest(ByVal oRequest As Object) As String
        Dim sButtonPath As String
        Dim iAreaNumber As Short, sAreaDeviceName As String, iZoneIndex As Short, sAreaControl As String
        Dim iActionIndex As Short, i As Short, sTemp As String, sClientInput As String, sClientValue As String
        Dim sAreaDisplayed As String, iIndex As Short

        Try
            ' This local LED picture prefix hides the module's picture path inside this method.
            sButtonPath = "'/dalraTo/Images/led-"
            sClientInput = hsForm(oRequest, "ClientInput")
            sClientValue = hsForm(oRequest, "ClientValue")
            sTemp = hsForm(oRequest, "area")
            Select Case sClientInput
                Case "area"
                    If IsNumeric(sClientValue) Then
                        iAreaNumber = CShort(Val(sClientValue))
                        ' Values wrap like the client scroll: below 0 becomes iAreaUbound, above
                        ' it becomes 0. The area is saved in the INI file and the start column
                        ' recomputed only when it changes.
                        If iAreaNumber < 0 Then
                            iAreaNumber = iAreaUbound
                        ElseIf iAreaNumber > iAreaUbound Then ' For Touch Area does not exist
                            iAreaNumber = 0
                        End If
                        If iAreaNumber <> iCurrentArea Then
                            iCurrentArea = iAreaNumber
                            hs.SaveIniSetting("Touch", "CurrentArea", CStr(iCurrentArea), "dalraTo.ini")
                            iStartArea = PriorClientArea(iAreaNumber)
                        End If
                    End If
                    Return ("")
                Case Else
                    If gGuest Then Return ("")
                    Select Case sClientInput
                        Case "command"
                            ' The posted area must be a number from 0 to iAreaUbound and becomes
                            ' current; otherwise the reply is empty.
                            If IsNumeric(sTemp) AndAlso Val(sTemp) >= 0 AndAlso Val(sTemp) <= iAreaUbound Then
                                sAreaControl = ""
                                iCurrentArea = CShort(Val(sTemp))
                                If sClientValue <> "" AndAlso sClientValue.Substring(0, 9) = "Run_Area_" Then
                                    ' The number after 'Run_Area_' is one-based and must equal the
                                    ' posted area. Example: area '2' with 'Run_Area_3' gives index
                                    ' 2, a match, so every zone of area 2 gets manual enabled, its
                                    ' failed flag cleared and its manual control checked; the
                                    ' reply turns Y2 green and the button to Stop_Area_3.
                                    iAreaNumber = GetAreaIndex(sClientValue.Substring(9), iCurrentArea)
                                    If iAreaNumber <> iCurrentArea Then
                                        If RTData.rtbDebugLog Then hsWritelog("dalraTo Debug", "Area Touch" &
                                                            " Button " & sClientValue & " area " & CStr(iAreaNumber) & " does not match return area " &
                                                            CStr(iCurrentArea) & ", command ignored")
                                    Else
                                        ' sTemp now turns to script that makes the posted area's
                                        ' LED green; iAreaStatus is not touched here, so the poll
                                        ' resends that LED only when the device status itself
                                        ' changes.
                                        sTemp = "parent.document.images['Y" & sTemp & "'].src=" & sButtonPath & "green.gif';"
                                        For iZoneIndex = 0 To RTData.rtiZoneUbound
                                            If RTData.rtiZoneArea(iZoneIndex) = iAreaNumber Then
                                                RTData.rtbZoneManualEnable(iZoneIndex) = True
                                                RTData.rtbZoneManualFailed(iZoneIndex) = False
                                                RTData.oRealTimeClass.CheckManualControl(iZoneIndex)
                                            End If
                                        Next
                                        sAreaControl = ButtonCommand("arearun", "Stop_Area_" & CStr(iCurrentArea + 1),
                                                        MakeTouchControl("Stop Area " & CStr(iCurrentArea + 1))) & sTemp
                                        RTData.oRealTimeClass.WaitForEvaluateWaterNow()
                                    End If
                                ElseIf sClientValue <> "" AndAlso sClientValue.Substring(0, 10) = "Stop_Area_" Then
                                    ' A matching Stop under Override clears manual enable on the
                                    ' area's zones and returns a Run button and a blue LED;
                                    ' without Override, StopAutoModeArea ends the automatic run
                                    ' and no button or LED script is added, leaving those to the
                                    ' poll comparisons.
                                    iAreaNumber = GetAreaIndex(sClientValue.Substring(10), iCurrentArea)
                                    If iAreaNumber <> iCurrentArea Then
                                        If RTData.rtbDebugLog Then hsWritelog("dalraTo Debug", "Area Touch" &
                                                            " Button " & sClientValue & " area " & CStr(iAreaNumber) & " does not match return area " &
                                                            CStr(iCurrentArea) & ", command ignored")
                                    ElseIf Override() Then
                                        sTemp = "parent.document.images['Y" & sTemp & "'].src=" & sButtonPath & "blue.gif';"
                                        For iZoneIndex = 0 To RTData.rtiZoneUbound
                                            If RTData.rtiZoneArea(iZoneIndex) = iCurrentArea Then
                                                ' change status of zone
                                                RTData.rtbZoneManualEnable(iZoneIndex) = False
                                                RTData.oRealTimeClass.CheckManualControl(iZoneIndex)
                                            End If
                                        Next
                                        sAreaControl = ButtonCommand("arearun", "Run_Area_" & CStr(iCurrentArea + 1),
                                                        MakeTouchControl("Run Area " & CStr(iCurrentArea + 1))) & sTemp
                                        RTData.oRealTimeClass.WaitForEvaluateWaterNow()
                                    Else
                                        StopAutoModeArea(iCurrentArea)
                                        RTData.oRealTimeClass.WaitForEvaluateWaterNow()
                                    End If
                                ElseIf sClientValue = "Pause Program" Then
                                    ' Pause stops everything, updates device 26 through FormatHTML
                                    ' and sets the ASP stop flag; the reply's AreaLEDUpdate script
                                    ' flips the pause and skip buttons when their devices no
                                    ' longer match the cached flags.
                                    StatusASP.StopAllNow(False)
                                    ChangeButton("all1", "Resume Program", MakeTouchControl("Resume Program"))
                                    FormatHTML(26, "", True)
                                    RTData.rtbASPStop = True
                                ElseIf sClientValue = "Skip Tomorrow" Then
                                    RTData.oRealTimeClass.StopTomorrow()
                                    ChangeButton("all0", "Allow Tomorrow", MakeTouchControl("Allow Tomorrow"))
                                ElseIf sClientValue = "Resume Program" Then
                                    StatusASP.ResumeNow()
                                    ChangeButton("all1", "Pause Program", MakeTouchControl("Pause Program"))
                                ElseIf sClientValue = "Allow Tomorrow" Then
                                    RTData.oRealTimeClass.StartTomorrow()
                                    ChangeButton("all0", "Skip Tomorrow", MakeTouchControl("Skip Tomorrow"))
                                End If
                                ' the area status for this area is only displayed by the status update
                                ClientRequest = AreaLEDUpdate(oRequest, sAreaControl)
                            Else : Return ("")
                            End If
                        ' Any other input gets an empty reply.
                        Case Else : Return ("")
                    End Select
            End Select
        Catch ex As Exception
            hsWritelogEx("dalraTo", "Touch ClientRequest", ex.Message)
            ClientRequest = ""
        End Try
    End Function

    ''' <summary>
    ''' Returns the auto start of the area's lowest-index zone, which stands for the whole area; an
    ''' area with no zones gets the current time.
    ''' </summary>
    Private Function AreaAutoTime(ByVal iAreaClient As Short) As Date
        Dim i As Short
        For i = 0 To RTData.rtiZoneUbound
            If RTData.rtiZoneArea(i) = iAreaClient Then
                Return GlobalData.dZoneAutoTime(i)
            End If
        Next
        Return Now()
    End Function

    ''' <summary>
    ''' Sums the slot's monthly minutes over every zone of the area, auto-disabled zones included.
    ''' Example: zones of 10 and 15 minutes give 25.
    ''' </summary>
    Private Function AreaDurationMonth(ByVal iTimeSlot As Short, ByVal iAreaClient As Short) As Short
        Dim i As Short
        Dim iDurationMonth As Short
        iDurationMonth = 0
        For i = 0 To RTData.rtiZoneUbound
            If RTData.rtiZoneArea(i) = iAreaClient Then
                iDurationMonth = iDurationMonth + RTData.rtiZoneDurationMonth(iTimeSlot, i)
            End If
        Next
        Return iDurationMonth
    End Function

    ''' <summary>
    ''' Returns the lowest and highest calculated moisture over the area's auto-enabled zones. With
    ''' none, both entries are 1, which displays as '100% to 100%'. Example: zones at 0.42 and 0.55
    ''' give 0.42 and 0.55.
    ''' </summary>
    Private Function AreaCalculatedMoistureLevel(ByVal iAreaClient As Short) As Single()

        Dim i As Short, bEnabled As Boolean
        Dim iMoistureMinimum As Single, iMoistureMaximum As Single
        Dim fMoisture As Single() = New Single(1) {}
        bEnabled = False
        iMoistureMinimum = 1.0
        iMoistureMaximum = 0.0
        For i = 0 To RTData.rtiZoneUbound
            If RTData.rtiZoneArea(i) = iAreaClient And Not RTData.rtbZoneAutoDisable(i) Then
                bEnabled = True
                If iMoistureMinimum > RTData.rtnZoneCalculatedMoistureLevel(i) Then
                    iMoistureMinimum = RTData.rtnZoneCalculatedMoistureLevel(i)
                End If
                If iMoistureMaximum < RTData.rtnZoneCalculatedMoistureLevel(i) Then
                    iMoistureMaximum = RTData.rtnZoneCalculatedMoistureLevel(i)
                End If
            End If
        Next
        If bEnabled Then
            fMoisture(0) = iMoistureMinimum
            fMoisture(1) = iMoistureMaximum
        Else
            fMoisture(0) = iMoistureMinimum
            fMoisture(1) = iMoistureMinimum
        End If
        Return (fMoisture)
    End Function

    ''' <summary>
    ''' Maps the next scheduled zone to its area, or gives -1 when no zone is scheduled.
    ''' </summary>
    Private Function NextScheduledArea() As Short
        If RTData.rtiNextScheduledZone < 0 Then Return (-1)
        Return (RTData.rtiZoneArea(RTData.rtiNextScheduledZone))
    End Function

    ' Returns true if any zone of the area has manual enabled
    Private Function AreaManualEnable(ByVal iAreaClient As Short) As Boolean
        Dim i As Short
        For i = 0 To RTData.rtiZoneUbound
            If RTData.rtbZoneManualEnable(i) And RTData.rtiZoneArea(i) = iAreaClient Then ' = Active
                Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Sums manual minutes over the area's zones that have manual enabled; 0 when none do.
    ''' </summary>
    Private Function AreaManualDuration(ByVal iAreaClient As Short) As Short
        Dim i As Short
        Dim iManualDuration As Short
        iManualDuration = 0
        For i = 0 To RTData.rtiZoneUbound
            If RTData.rtiZoneArea(i) = iAreaClient And RTData.rtbZoneManualEnable(i) Then
                iManualDuration = iManualDuration + RTData.rtiZoneManualDuration(i)
            End If
        Next
        Return iManualDuration
    End Function

    ''' <summary>
    ''' True when every zone of the area is auto-disabled, and also when the area has no zones; one
    ''' enabled zone makes it false.
    ''' </summary>
    Private Function AreaAutoDisable(ByVal iAreaClient As Short) As Boolean
        Dim i As Short
        For i = 0 To RTData.rtiZoneUbound
            If RTData.rtiZoneArea(i) = iAreaClient Then
                If Not RTData.rtbZoneAutoDisable(i) Then Return False
            End If
        Next
        Return (True)
    End Function

End Module
#End If
