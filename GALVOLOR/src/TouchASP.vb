Option Explicit On

Partial Module TouchASP

    Private Const bHandheld As Boolean = False

    Private sSliderValue As String                  'slider value (literally, "TRUE/FALSE")
    Private iZoneStatus() As Short                  '-2=not scheduled (if live color), 0=no color/no percentage
    Private iLastWind As Integer                    'last wind reading placed into database
    Private iLastTemp As Integer                    'last temperature reading
    Private bPaused As Boolean                      'system is paused
    Private bSkipped As Boolean                     'skip was clicked
    Private bRunning As Boolean                     'irrigation is in process
    Private iPriorZone As Short                     'last zone set to on
    Private iProgramUpdateModulo As Short                'how often we update the current program
    '2.15.5009 (29 May 2018) No longer using dZoneNextTime for reporting, but leaving it here in case we want it
    Private iAreaMinutesRemaining As Integer        'total minutes remaining for run
    Private iEventToggle As Short                        'flag to signal when the next event is either time or water
    Private iZoneMinutesRemaining As Integer        'total minutes remaining for zones 0-7
    Private iPriorZoneFromClient As Short                'when uploading client table (client zone) to server
    Private iNextZoneDuration As Short                   'length of next watering event
    Private sStyleSheet As String                   'CSS style sheet
    Private bKiosk As Boolean                       'no header or side menu
    Private iTimeSlotSum As Short                        'amount of time slot dropdowns
    Private sPriorNotification As String            'prior weather notification
    Private sInhibitList As String                  'last inhibit list
    Private iPriorInhibitCount As Short                  'prior inhibit count (only append new ones)
    Private sButtonPath As String                   'button directory
    Private bZoneChanged As Boolean                 'flag that indicates server zone changed from client
    Private nZoneSoilLevel As Single                'level of soil moisture to show in red on the slider
    Private sPriorUpdate As String                  'prior LED status string
    Private bTimeWaterToggle As Boolean             'set each update to alternate water depth and time of next zone

    Private dFirstMonthGuess As Date                 'first guess for first month (we may change it)
    Private dFirstMonthStart As Date                 'first date we show on the calendar for the first month
    Private iDayOfFirstMonthStart As Short               'same thing as number
    Private iDaysOfFirstWeekOfSecondMonth As Short       'number of days in the first week of the second month
    Private iDayOfLastDate As Short                      'number of days starting with this upcoming sunday
    Private iWeeksEndingMonth As Short                   'number of weeks required to end a month
    Private dDesiredStartDate As Date                'what we want to start with if it turns out we don't need all 5 weeks
    Private iDesiredDaysTotal As Short                   'assuming first week is fully displayed, show the whold amount of days of this first complete week
    Private iDayOfSecondMonthEnd As Short                'if 5 months are not required, this is the end of second month
    Private iDayOfSecondMonthStart As Short              'this is the first day of the second month
    Private dSecondMonthStart As Date                'what we actually use as the first day on the calendar

    Private Const ONLY_CALENDAR_BODY As Boolean = False
    Private Const AUTO_PROGRAM As Boolean = False


    Public Sub InitTouchZone()

        Dim iZone As Short

        iPriorZoneFromClient = 0

        dLastPredictionTime = Now()
        sPriorUpdate = ""

        'get the last used zone from the client
        For iZone = 0 To rtiZoneUbound
            If rtiZoneArea(iZone) >= 0 Then
                iPriorZoneFromClient = iZone
                Exit Sub
            End If
        Next

    End Sub

    Public Function KioskPage(ByVal RequestObject) As String
        ' The style sheet name and kiosk flag are module fields, so they hold for every later
        ' request until the next page call changes them.
        sStyleSheet = "StyleKiosk"
        bKiosk = True
        KioskPage = Touch_ASP(RequestObject)
    End Function

    Public Function TouchPage(ByVal RequestObject) As String
        sStyleSheet = "StyleNoBody"
        bKiosk = False
        TouchPage = Touch_ASP(RequestObject)
    End Function

    Private Function Touch_ASP(ByVal oRequest) As String

        Dim iTrace As Integer
        Dim sName As String
        Dim iCameTable As Short
        Dim sValue, sTable As String
        Dim sizCurrent, sizBlankOut As Size
        Dim PointBlank, PointSlider As Point
        Dim iInhibitCount As Object
        Dim sTrimmedString As String
        Dim sFileData As String
        Dim sText As String
        Dim iToBeNeeded As Short
        Dim iArea, iZone As Short
        Dim iLineCount, iZoneCount As Short
        Dim sDeviceCode As String
        Dim dClickDate As Date
        Dim dDateTest As Date
        Dim iDailyRainfall, iDaysEntered As Short
        Dim tsTimeSpan As TimeSpan
        Dim oStSw As System.IO.StreamReader
        Dim sStyleSheetData As String
        Dim sRequest As String
        Dim sTempString As String

        Try

            iTrace = 20

            ' Set on every request, whatever frame is asked for.
            rtbTouchUpdateNeeded = True

            iTrace = 30

            'route all files through here
            sButtonPath = "/dalraTo/Buttons/"

            iTrace = 40

            sRequest = hsQueryString(oRequest, "Frame")
            ' Frame is taken from the query string first, then from the posted form.
            If sRequest = "" Then sRequest = hsForm(oRequest, "Frame")

            iTrace = 50

            If sRequest = "touchcalendar" Then

                Using fsTemp As New FastString

                    With fsTemp

                        iTrace = 70

                        .Add("<html>")

                        iTrace = 80

                        'get the touch style sheet
                        oStSw = New System.IO.StreamReader(gDataPath & Slash & "HTML" & Slash & "dalraTo" & Slash & sStyleSheet & ".css")

                        iTrace = 90

                        sStyleSheetData = oStSw.ReadToEnd


                        oStSw.Close()
                        oStSw = Nothing


                        iTrace = 100

                        ' iZoneClientUbound is set only when the main touch page is built, so a
                        ' calendar request before that sees 0 and keeps the sheet unchanged.
                        If iZoneClientUbound > 40 Then

                            iTrace = 110

                            sStyleSheetData = Replace(sStyleSheetData, "-219px;", "-214px;")

                            iTrace = 120

                        End If

                        iTrace = 130

                        iTrace = 140

                        iTrace = 150

                        .Add("<style type=" & Chr(34) & "text/css" & Chr(34) & " media=screen>")
                        iTrace = 160
                        .Add(sStyleSheetData)
                        iTrace = 170
                        .Add("</style>")
                        iTrace = 180
                        .Add("</head><body bgcolor='#0093C3'>")
                        iTrace = 190
                        .Add("<table width='533' cellspacing='0' border='0' cellpadding='0' valign='bottom'><td valign='bottom'>")
                        iTrace = 200

                        '9/21/2013
                        If iServerCurrentZone < 0 Then
                            iTrace = 210
                            iArea = 0 'this occurs at the next of a cycle when no zones are active
                            iTrace = 220
                        ElseIf iServerCurrentZone > rtiZoneUbound Then
                            iTrace = 230
                            iArea = 0 'this occurs at the next of a cycle when no zones are active
                            iTrace = 240
                        Else
                            iTrace = 250
                            iArea = iServerCurrentZone
                            iTrace = 260
                        End If


                        iTrace = 270
                        dClickDate = dZoneAutoTime(iArea)

                        iTrace = 280
                        ' The calendar date is the later of the zone's auto time and seven days
                        ' from now. Example: an auto time three days out is replaced by Now plus 7
                        ' days.
                        dDateTest = DateAdd(DateInterval.Day, 7, Now())
                        iTrace = 290
                        If dDateTest > dClickDate Then
                            iTrace = 300
                            dClickDate = dDateTest
                            iTrace = 310
                        End If


                        iTrace = 320
                        iToBeNeeded = 28
                        iTrace = 330

                        gCalendarDetail = 0
                        sDeviceCode = rtsZoneDeviceCode(iArea)

                        If sDeviceCode <> "" Then
                            sDeviceCode = sDeviceCode.ToUpper
                        End If

                        'clickDate must be seven days past the current time

                        iTrace = 340
                        ' CalendarStartingDate yields the days from the first displayed day to
                        ' Now, which tells the script how far to scroll.
                        .Add(CalendarASP(EncodeDevice(sDeviceCode), CalendarStartingDate(dClickDate), False, 0, oRequest))

                        iTrace = 350
                        .Add("</td></table>")
                        iTrace = 360
                        .Add("</body></html>")

                        iTrace = 370
                        ' Value must be read before Dispose, and the page string is returned after
                        ' the Using block.
                        sTrimmedString = .Value
                        .Dispose()

                        iTrace = 380

                    End With

                End Using
                Touch_ASP = sTrimmedString

            ElseIf sRequest = "touchstatus" Then
                iTrace = 400
                Touch_ASP = TouchLEDUpdate(oRequest, "")
                iTrace = 410
            Else
                'hidden refresh
                If sRequest = "hidden" Then
                    iTrace = 420
                    Touch_ASP = ClientRequest(oRequest)
                    iTrace = 430

                Else

                    iTrace = 520

                    iCameTable = -1
                    iTrace = 530
                    ' With no zone in areas 0 to 7, iZoneMapFromClient keeps a single 0 entry and
                    ' the client ubound stays 0, so iZoneMapFromClient(0) below still yields zone
                    ' 0.
                    ReDim iZoneMapFromClient(0)
                    iTrace = 540
                    ReDim iZoneMapFromServer(rtiZoneUbound)
                    iTrace = 550
                    iZoneClientUbound = 0
                    iTrace = 560
                    ' Only zones in areas 0 to 7 appear on the client. Example: areas {3, -1, 0,
                    ' 9, 2} give iZoneMapFromClient = {0, 2, 4}, iZoneMapFromServer = {0, 0, 1, 0,
                    ' 2} and iZoneClientUbound = 2. Zones left out keep the default 0.
                    For iZone = 0 To rtiZoneUbound
                        iTrace = 570
                        iArea = rtiZoneArea(iZone)
                        iTrace = 580
                        If iArea >= 0 And iArea <= 7 Then
                            iTrace = 590
                            iCameTable = iCameTable + 1
                            iTrace = 600
                            ReDim Preserve iZoneMapFromClient(iCameTable)
                            iTrace = 610
                            iZoneMapFromClient(iCameTable) = iZone
                            iTrace = 620
                            iZoneMapFromServer(iZone) = iCameTable
                            iTrace = 630
                            iZoneClientUbound = iCameTable
                            iTrace = 640
                        End If
                        iTrace = 650
                    Next
                    iTrace = 440
                    ' The saved zone is only a fallback. An out-of-range one, or one without an
                    ' area in 0 to 7, is replaced by the first client zone.
                    iServerCurrentZone = Val(hs.GetIniSetting("Touch", "CurrentZone", "0", "dalraTo.ini"))
                    If iServerCurrentZone > rtiZoneUbound Then
                        iServerCurrentZone = iZoneMapFromClient(0)
                    ElseIf rtiZoneArea(iServerCurrentZone) < 0 Or rtiZoneArea(iServerCurrentZone) > 7 Then
                        iServerCurrentZone = iZoneMapFromClient(0)
                    End If
                    iTrace = 450
                    ' Any zone whose device is on overrides the saved zone, and the
                    ' lowest-numbered such zone wins.
                    For iZone = 0 To rtiZoneUbound
                        iTrace = 460
                        If hs.isOn(rtsZoneDeviceCode(iZone)) Then
                            iTrace = 470
                            iServerCurrentZone = iZone
                            iTrace = 480
                            Exit For
                        End If
                        iTrace = 500
                    Next
                    iTrace = 510

                    ' Taken before the final range check, so it holds the server zone number
                    ' exactly as chosen above.
                    iPriorZoneFromClient = iServerCurrentZone
                    iTrace = 660

                    If iServerCurrentZone > rtiZoneUbound Or iServerCurrentZone < 0 Then
                        iTrace = 670
                        iServerCurrentZone = 0
                        iTrace = 680
                    End If

                    iTrace = 690
                    iStartZone = PriorClientZone(iServerCurrentZone)

                    iTrace = 700
                    gLastErrorNumber = ""

                    iTrace = 720
                    ' Every entry starts at 0, which per the field note means no color and no
                    ' percentage.
                    ReDim iZoneStatus(rtiZoneUbound)

                    iTrace = 730
                    Touch_ASP = FormatScreen(oRequest)

                End If

            End If

        Catch ex As Exception
            iTrace = 790
            ' Any failure is logged with the current zone and yields an empty page.
            Call Common.hsWritelogEx("dalraTo", "Touch_ASP CurrentZone=" & iServerCurrentZone, ex.Message)
            Touch_ASP = ""
        End Try

    End Function

    ''' <summary>
    ''' Returns the number of days from the first displayed calendar day to Now, as a Short.
    ''' </summary>
    Private Function CalendarStartingDate(ByVal dEndDate As Date) As Short
        'this routine does very similar things as CalendarRange() EXCEPT it doesn't fetch the actual
        'data to be displayed on the calendar. As before, it tries to put the dEndDate at the end
        'of the horizon. But this horizon is five weeks wide, and must start on a Sunday.
        'The purpose for this routine is then to compute the number of days (in integers) between
        'NOW and the first sunday of the display table
        'This number is used to tell the javascript how far to scroll to the left to show NOW

        'Remember, for Touch_ASP dEndDate is also the currently selected date

        Dim iTrace As Integer
        Dim iMonths As Short
        Dim dTest, dSimpleEnd As Date
        Dim ofMonth As Date
        Dim iWeekDay As Short
        Dim dBeforeEnd As Date
        Dim dFirstSunday As Date
        Dim nPastWeeks As Short

        Try

            iTrace = 10

            iMonths = 0

            iTrace = 20

            dSimpleEnd = dEndDate

            iTrace = 30

            ' Walks back from dEndDate one week per pass, at most five passes in all.
            Do While iMonths < 5

                'we are always assuming here that the end date was successful at coming
                'as close as possible to Now()

                iTrace = 40
                dTest = DateAdd(DateInterval.Day, -7, dSimpleEnd)

                iTrace = 50

                ' Crossing into an earlier month uses up an extra pass, or two if that month does
                ' not begin on a Sunday (Weekday 1 by default). So fewer whole weeks are walked
                ' back when month boundaries fall in the range.
                If Not dTest.Month = dSimpleEnd.Month Then
                    iTrace = 60
                    ofMonth = New Date(dSimpleEnd.Year, dSimpleEnd.Month, 1)

                    If Not Weekday(ofMonth) = 1 Then
                        iTrace = 70
                        iMonths = iMonths + 1
                        iTrace = 80
                    End If

                    iTrace = 90

                    ' Once four passes are used at a month crossing, the walk stops at the 1st of
                    ' the month being left instead of stepping another week back.
                    If iMonths >= 4 Then
                        iTrace = 100
                        'we could start the month
                        dTest = New Date(dSimpleEnd.Year, dSimpleEnd.Month, 1)

                        iTrace = 110
                        Exit Do
                    Else

                        iTrace = 130
                        iMonths = iMonths + 1
                        iTrace = 140
                    End If

                    iTrace = 150

                End If

                iTrace = 160

                dSimpleEnd = dTest

                iTrace = 170

                iMonths = iMonths + 1

                iTrace = 180

            Loop

            iTrace = 190

            iWeekDay = Weekday(dTest)

            iTrace = 200
            ' Snaps back to the Sunday of that week. When that Sunday would fall in the previous
            ' month (day not greater than weekday), the 1st of the month is used instead, so the
            ' table never starts before that month. Example: Wednesday the 10th (weekday 4) moves
            ' back 3 days to Sunday the 7th, while Thursday the 3rd (weekday 5) becomes the 1st.
            If dTest.Day > iWeekDay Then
                iTrace = 210
                dTest = DateAdd(DateInterval.Day, -(Weekday(dTest) - 1), dTest)
                iTrace = 220
            Else
                iTrace = 230
                dTest = New Date(dTest.Year, dTest.Month, 1)
                iTrace = 240
            End If

            iTrace = 250
            ' This is negative when the start lies after Now; 0 is returned on failure.
            CalendarStartingDate = DateDiff(DateInterval.Day, dTest, Now())

        Catch ex As Exception
            iTrace = 790
            Call Common.hsWritelogEx("dalraTo", "Touch_ASP CCalendarStartingDate=" & dEndDate, ex.Message)
            CalendarStartingDate = 0
        End Try

    End Function

End Module
