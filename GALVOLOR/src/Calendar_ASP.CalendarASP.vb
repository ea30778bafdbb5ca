Partial Module Calendar_ASP
    ''' <summary>
    ''' Builds one calendar page for a device as an HTML string, or returns an empty string if any
    ''' step throws. Mode 0 shows a per-day irrigation status icon. The other modes show one number
    ''' per day: run minutes, water, fertigation minutes, soil moisture or a weather reading, with a
    ''' per-month figure in each month header. A device code ending in "_A" switches to a weekly
    ''' summary whose chart comes from WeekGraph. bFullPage adds the html/head wrapper, larger cells
    ''' and the mode buttons. oRequest is only passed to GetServerIP.
    ''' </summary>
    Public Function CalendarASP(ByVal sDevice As String, ByVal iCalendarDays As Short, ByVal bFullPage As Boolean, ByVal iCalendarMode As Short, ByVal oRequest As Object) As String
        Dim sHTML As String
        Dim sHouseCode As String
        Dim bWeeklySummary As Boolean
        Dim iRainZone8Relay As Short
        Dim bRain8 As Boolean
        Dim bRain8Multi As Boolean
        Dim bFertigate As Boolean
        Dim bControlInfo As Boolean
        Dim bRain8Relay As Boolean
        Dim bAveraged As Boolean
        Dim sFlowField As String
        Dim sFlowDevice As String
        Dim sFlowDevice2 As String
        Dim sZoneField As String
        Dim sNonNull As String
        Dim sText As String
        Dim i As Integer
        Dim iIndex As Integer
        Dim iI As Short
        Dim dHSStart As Date
        Dim sDays() As String
        Dim sMonths() As String
        Dim aValue() As String
        Dim iMonth As Integer
        Dim iCurDay As Integer
        Dim dDate As Date
        Dim dDate2 As Date
        Dim iAreaCode As Short
        Dim iArea As Short
        ' Per-day figure for the value modes, indexed by whole days since dHSStart. Depending on
        ' iRow it holds a sum, a maximum, an average or a counter difference, and it is read back
        ' when each day cell is drawn.
        Dim iTotalMoisture() As Integer
        ' Per-month reading counts used to average iTotalHours when iRow is 4. Months index 1 to
        ' 12 directly from Date.Month, so slot 0 of this 13-slot array is never filled and stays
        ' zero.
        Dim iMonthCount(12) As Integer
        ' Per-month figure printed in each month header, built the same way as iTotalMoisture but
        ' keyed by the sample's month rather than its day.
        Dim iTotalHours(12) As Integer
        ' Number of readings per day, used only to turn the day sums into averages when iRow is 4.
        Dim iCount() As Integer
        ' Count of valve-on samples (Discrete = 1) per day in status mode. Any count of one or
        ' more makes that past day a watering day.
        Dim iValveCount() As Short
        ' Marks days whose largest Rain reading in the Sensors table exceeded 1. Set only for
        ' irrigation zones, never for fertigation valves.
        Dim bRainDay() As Boolean
        Dim iDeviceRef As Integer
        Dim deviceValue As Object
        Dim oValves As List(Of Short)
        Dim iLastDate As Short
        Dim iLastMonth As Short
        Dim iLastTotal As Integer
        Dim iTotal As Integer
        Dim iTotal2 As Integer
        Dim iCycleDateRec As Short
        Dim iRow As Short
        Dim iRound As Short
        ' Divisor applied to every stored value before display, because values are kept as scaled
        ' integers. With 100 and iRound 2, a stored 1234 is shown as 12.34.
        Dim iMultiplier As Integer
        ' Days from today to the next automatic run, clamped to 0..7. iMaxSecondaryRow is how many
        ' days past today the grid runs; both are added to iCalendarDays to give column indexes.
        Dim iMinSecondaryRow As Short
        Dim iMaxSecondaryRow As Short
        Dim iMinSecondaryCol As Short
        Dim iMaxSecondaryCol As Short
        Dim iCurDayOfWeek As Integer
        Dim iMaxNonZero As Integer
        Dim iWeatherIcon As Integer
        ' Year offset chosen for the weekly summary, 0 for the current year down to -4 for four
        ' years back.
        Dim dChartYearSelected As Short
        Dim iChartYear As Short
        Dim sValue As String
        Dim sHouseLetter As String
        Dim sVal As String
        Dim sBG As String
        Dim sAverage As String
        ' Holds the numeric status code of one day as text. It is compared with and incremented by
        ' plain numbers, which the language converts on each use.
        Dim sDayStatus As String
        Dim sSQLTemplate As String
        Dim sZoneDevice As String
        Dim sWindowPos As String
        Dim sCellHeight As String
        Dim sCellWidth As String
        Dim sDirectory As String
        Dim sSpace As String
        Dim sCellTag As String
        Dim sLinkEnd As String
        Dim sToolTip As String
        Dim sDetail As String
        Dim sWeatherImage As String
        Dim sHumid As String
        Dim sClosingImage As String
        Dim sOff As String
        Dim sOff2 As String
        Dim sOff3 As String
        Dim sOn As String
        Dim sOn2 As String
        Dim sOn3 As String
        Dim sStatus As String
        Dim sDP As String
        Dim sSQL As String = ""
        ' Up to five forecast icon tags for the days after today. Each stays an empty string when
        ' the forecast device string does not split into the expected shape.
        Dim aZoneProductIcon(4) As String
        ' Receives the address (element 0) and port (element 1) from GetServerIP when popup links
        ' must be made absolute.
        Dim saryValue(1) As String
        Try
            sFlowField = ""
            sFlowDevice = ""
            sZoneField = ""
            sBG = ""
            sHumid = ""
            sStatus = ""
            sOff = ""
            sOff3 = ""
            sOff2 = ""
            sOn = ""
            sOn2 = ""
            sClosingImage = ""
            sOn3 = ""

            ' bFlash picks between long single-line labels and short labels stacked with <br> for
            ' the column heading kept in sBG. It also sets the size of the Annual popup window.
            bFlash = gUseFlash

            ' Turning 0.5 into text uses the current culture, giving "0.5" or "0,5". The second
            ' character is therefore the local decimal separator, which the value cells later
            ' search for when padding decimals.
            Dim sPoint5 As String = 0.5
            sDP = sPoint5.Substring(1, 1)

            ' Day arrays are sized ten slots beyond iCalendarDays. That covers today (index
            ' iCalendarDays), tomorrow (iCalendarDays + 1, the highest index the queries fill) and
            ' the up to seven future cells the grid draws. With iCalendarDays = 30 each array has
            ' indexes 0 to 40, and the grid reads at most index 37.
            Dim iValveMax As Short = iCalendarDays + 10

            ReDim iValveCount(iValveMax)
            ReDim bRainDay(iValveMax)
            ReDim iTotalMoisture(iValveMax)
            ReDim iCount(iValveMax)

            ' Full pages use 32x16 cells and embedded views 28x14. Most icon fragments below use
            ' the height for both width and height, so the status images stay square.
            If bFullPage Then
                sCellHeight = "16"
                sCellWidth = "32"
            Else
                sCellHeight = "14"
                sCellWidth = "28"
            End If
            ' Starts as a relative root. sToolTip below captures this value, so the later
            ' reassignment inside the script section changes only the JavaScript URL prefix, not
            ' the links already built.
            sDirectory = "/"

            ' Day names follow Weekday numbering, where Sunday is 1 and maps to index 0. Month
            ' names are read with Month - 1.
            sDays = Split("Sun,Mon,Tue,Wed,Thu,Fri,Sat", ",")
            sMonths = Split("January,February,March,April,May,June,July,August,September,October,November,December", ",")

            ' A blank image used as horizontal padding beside day numbers, day names and values.
            sSpace = "<img alt=' ' src='/dalraTo/Images/Sensors/blank3.gif'>"
            sCellTag = "<td class=""tablecellmisc"" colspan=""1"" align=""Left"" valign=""bottom"">"
            ' Closes the JavaScript string, ends the onClick handler and closes the anchor's start
            ' tag. It is appended after the date in value-mode cells.
            sLinkEnd = "'); return false;"">"

            ' Opens a day anchor whose onClick calls popup with a page name of "detail" + mode +
            ' device + "_". The caller appends the day as yyyy-MM-dd and then one closing fragment
            ' (sDetail, sHumid, sOff and so on). Each closing fragment begins with the same "');
            ' return false;" text to end the string and the tag. For mode 2 and device D the page
            ' becomes "detail2D_" followed by the date, the same name later passed to
            ' Common.RegisterURL.
            sToolTip = "<a href=""#"" onClick=""popup('" & sDirectory & "detail" & iCalendarMode & sDevice & "_"
            sDetail = "'); return false;"">" & "<img src=""/dalraTo/Images/Sensors/blank3" & ".gif"" height='" & sCellHeight & "' border=0 width='" & sCellWidth & "' alt=""Zone Detail""></a>"

            ' Default display scale. Only the ET sensor case raises it to 10000.
            iMultiplier = 100
            iMaxSecondaryCol = 0
            iMinSecondaryCol = 0

            ' rtiVersion 0 takes a reduced path with no database reads. The grid still runs seven
            ' days past today, every status cell is drawn as status 0, and the value arrays keep
            ' their initial zeros.
            If rtiVersion = 0 Then 'rtBasic
                LimitedPrediction("CalendarBasic")
                iMinSecondaryRow = 7
                iMaxSecondaryRow = 7
                bWeeklySummary = False

                ' Midnight today minus iCalendarDays. Index i in every day array is therefore the
                ' date dHSStart + i, and today is always index iCalendarDays.
                dHSStart = DateAdd(DateInterval.Day, -1 * iCalendarDays, New Date(Now.Year, Now.Month, Now.Day))

            Else 'rtDaily

                ' A device ending in "_A" selects the weekly summary, and the suffix is removed
                ' before decoding so both views use the same house code. Empty or one-character
                ' codes skip the Substring and are decoded unchanged.
                If Not (sDevice = "" OrElse sDevice.Length <= 1 OrElse sDevice.Substring(sDevice.Length - 2) <> "_A") Then
                    bWeeklySummary = True
                    sHouseCode = DecodeDevice(sDevice.Substring(0, sDevice.Length - 2))
                Else
                    bWeeklySummary = False
                    sHouseCode = DecodeDevice(sDevice)
                End If

                ' The first character of the house code is its letter. The remainder, read with
                ' Val, is the unit number. A letter equal to rtsHouseCode or rtsHouseCode2 marks a
                ' Rain8 device, whose unit number then picks an area, the site or a sensor.
                sHouseLetter = Left(sHouseCode, 1)
                bRain8 = sHouseLetter = rtsHouseCode Or sHouseLetter = rtsHouseCode2

                iRainZone8Relay = CShort(Val(Mid(sHouseCode, 2)))
                If Not bWeeklySummary Then
                    ' The device string for unit 73 on rtsHouseCode should hold a run of img tags.
                    ' Splitting on "<img" must give exactly seven parts, the text before the first
                    ' tag plus six tags, and parts 2 to 6 become the five forecast icons. For
                    ' "x<imgA<imgB<imgC<imgD<imgE<imgF" the icons are rebuilt from B to F, with
                    ' their alt text swapped and a zero border added. Any other part count leaves
                    ' all five empty.
                    sValue = hs.DeviceString(rtsHouseCode & 73)

                    For iIndex = 0 To 4
                        aZoneProductIcon(iIndex) = ""
                    Next

                    If sValue <> "" Then
                        aValue = Split(sValue, "<img")
                        If aValue.Length = 7 Then
                            For iIndex = 0 To 4
                                aZoneProductIcon(iIndex) = Replace("<img" & aValue(iIndex + 2), "Forecast Icon'", "Zone Detail' border='0'")
                            Next
                        End If
                    End If

                    ' These fragments close the anchor opened by sToolTip and draw two square
                    ' images side by side. The left image shows watering state: SprinklerOff,
                    ' SprinklerFuture, FertOff or FertFuture, or blank when there was no run. The
                    ' right image is a blank spacer, a humidity image for rain days, or a "~" that
                    ' the drawing code replaces with a weather or forecast icon. sHumid is the
                    ' no-run-but-rain case.
                    sHumid = "'); return false;"">" &
                        "<img src=""/dalraTo/Images/Sensors/blank3" & ".gif"" height='" & sCellHeight & "' border=0 width='" & sCellHeight & "' alt=""Zone Detail"">" &
                        "<img src=""/dalraTo/Images/Sensors/humidity" & ".gif"" height='" & sCellHeight & "' border=0 width='" & sCellHeight & "' alt=""Zone Detail""></a>"

                    ' Blank left image with a "~" placeholder on the right, filled later with a
                    ' weather icon (status 0) or a forecast icon (status 6).
                    sClosingImage = "'); return false;"">" & "<img src=""/dalraTo/Images/Sensors/blank3" & ".gif"" height='" & sCellHeight & "' border=0 width='" & sCellHeight & "' alt=""Zone Detail"">~</a>"

                    ' Past watering day without rain: off-sprinkler image plus blank spacer.
                    sOff = "'); return false;"">" &
                        "<img src=""/dalraTo/Images/SprinklerOff" & ".gif"" height='" & sCellHeight & "' border=0 width='" & sCellHeight & "' alt=""Zone Detail"">" &
                        "<img src=""/dalraTo/Images/Sensors/blank3" & ".gif"" height='" & sCellHeight & "' border=0 width='" & sCellHeight & "' alt=""Zone Detail""></a>"

                    ' Past watering day that also had rain: off-sprinkler image plus humidity
                    ' image.
                    sOff3 = "'); return false;"">" &
                        "<img src=""/dalraTo/Images/SprinklerOff" & ".gif"" height='" & sCellHeight & "' border=0 width='" & sCellHeight & "' alt=""Zone Detail"">" &
                        "<img src=""/dalraTo/Images/Sensors/humidity" & ".gif"" height='" & sCellHeight & "' border=0 width='" & sCellHeight & "' alt=""Zone Detail""></a>"

                    ' Planned run with no icon beside it, used when no weather icon is available
                    ' for a planned or today's run.
                    sOn = "'); return false;"">" &
                        "<img src=""/dalraTo/Images/SprinklerFuture" & ".gif"" height='" & sCellHeight & "' border=0 width='" & sCellHeight & "' alt=""Zone Detail"">" &
                        "<img src=""/dalraTo/Images/Sensors/blank3" & ".gif"" height='" & sCellHeight & "' border=0 width='" & sCellHeight & "' alt=""Zone Detail""></a>"

                    ' Planned run with a "~" placeholder. Replacing "Future" with "Off" turns
                    ' SprinklerFuture into SprinklerOff, so the drawing code also reuses this
                    ' fragment for days that pair an off-sprinkler image with a weather icon.
                    sOn2 = "'); return false;"">" &
                        "<img src=""/dalraTo/Images/SprinklerFuture" & ".gif"" height='" & sCellHeight & "' border=0 width='" & sCellHeight & "' alt=""Zone Detail"">~</a>"

                    ' Planned run on a day already marked as rainy: future-sprinkler image plus
                    ' humidity image.
                    sOn3 = "'); return false;"">" &
                        "<img src=""/dalraTo/Images/SprinklerFuture" & ".gif"" height='" & sCellHeight & "' border=0 width='" & sCellHeight & "' alt=""Zone Detail"">" &
                        "<img src=""/dalraTo/Images/Sensors/humidity" & ".gif"" height='" & sCellHeight & "' border=0 width='" & sCellHeight & "' alt=""Zone Detail""></a>"

                    ' Fertigation valve on a past watering day: FertOff image plus blank spacer.
                    sStatus = "'); return false;"">" &
                        "<img src=""/dalraTo/Images/FertOff" & ".gif"" height='" & sCellHeight & "' border=0 width='" & sCellHeight & "' alt=""Zone Detail"">" &
                        "<img src=""/dalraTo/Images/Sensors/blank3" & ".gif"" height='" & sCellHeight & "' border=0 width='" & sCellHeight & "' alt=""Zone Detail""></a>"

                    ' Fertigation valve on the next run day: FertFuture image plus blank spacer.
                    sOff2 = "'); return false;"">" &
                        "<img src=""/dalraTo/Images/FertFuture" & ".gif"" height='" & sCellHeight & "' border=0 width='" & sCellHeight & "' alt=""Zone Detail"">" &
                        "<img src=""/dalraTo/Images/Sensors/blank3" & ".gif"" height='" & sCellHeight & "' border=0 width='" & sCellHeight & "' alt=""Zone Detail""></a>"

                    ' The start date is set only for the daily view. The weekly summary hands its
                    ' work to WeekGraph and does not use the day grid.
                    dHSStart = DateAdd(DateInterval.Day, -1 * iCalendarDays, New Date(Now.Year, Now.Month, Now.Day))
                End If

                ' DeviceExists gives -1 for an unknown house code, and the name is then left
                ' empty. Otherwise the name is read through the HS3 helper or through the device
                ' object's name property.
                iDeviceRef = hs.DeviceExists(sHouseCode)
                If iDeviceRef > -1 Then
                    deviceValue = hs.GetDevice(iDeviceRef)
                    If HS3 Then
                        sName = oHS.Device_Name(deviceValue)
                    Else
                        sName = deviceValue.name
                    End If
                Else
                    sName = ""
                End If

                If Not bRain8 Then
                    ' A house code listed in rtoFertDictionary is a fertigation valve, and its
                    ' area list goes into the title. With valves 2 and 5, sText becomes ",2,5",
                    ' and Substring(1) drops the leading comma to give "Area 2,5 Valve " followed
                    ' by the code and name.
                    If rtoFertDictionary.ContainsKey(sHouseCode) Then

                        bFertigate = True
                        oValves = rtoFertDictionary.Item(sHouseCode)

                        For Each iValve As Short In oValves
                            sText &= "," & CStr(iValve)
                        Next

                        sName = "Area " & sText.Substring(1) & " Valve " & sHouseCode & " " & sName
                    Else
                        bFertigate = False
                        sName = "Zone " & sHouseCode & " " & sName
                    End If

                    bRain8Multi = False

                Else
                    ' Rain8 units 45 to 52 are areas 0 to 7, and unit 53 is the whole site, coded
                    ' as area 8. Both are shown like an irrigation zone aggregated over every zone
                    ' whose rtiZoneArea matches, or over all zones for area 8. Other Rain8 units
                    ' leave bRain8Multi False and are treated as sensors in the value branch.
                    If iRainZone8Relay >= 45 And iRainZone8Relay <= 52 Then
                        iAreaCode = iRainZone8Relay - 45
                        bFertigate = False
                        bRain8Multi = True
                    ElseIf iRainZone8Relay = 53 Then
                        iAreaCode = 8
                        sName = "Site " & sName
                        bFertigate = False
                        bRain8Multi = True
                    End If
                End If

                ' The irrigation status calendar covers ordinary zones, fertigation valves, areas
                ' and the site in mode 0. Every other combination goes to the value branch.
                If (Not bRain8 Or bRain8Multi) And iCalendarMode = 0 Then
                    If bFertigate Then
                        sName &= " Fertigation"
                    Else
                        sName &= " Irrigation"
                    End If

                    ' The daily status grid needs three inputs before drawing: watering counts per
                    ' day, rain days, and the next automatic run. The weekly summary skips all of
                    ' them.
                    If Not bWeeklySummary Then

                        For i = 0 To iValveMax
                            iValveCount(i) = 0
                        Next

                        ' Four provider blocks follow, for SQLite, SQL Server, MySQL and OleDb.
                        ' They run the same valve query, rain query and next-run search and differ
                        ' only in connection, command and reader types. SQLite is the only one
                        ' that adds version, pooling and synchronous options to the connection
                        ' string.
                        If UseSQLite Then
                            Using dbconn2 As New Mono.Data.Sqlite.SqliteConnection
                                dbconn2.ConnectionString = DBProvider & gTemperatureDatabase & ";Version=3;Pooling=True;Max Pool Size=100;Synchronous=Full"
                                dbconn2.Open()

                                ' For an area or the site the loop visits every configured zone
                                ' and queries those in the area. For a single zone it queries the
                                ' zone's own table once and leaves through the Exit For at the
                                ' bottom of the loop.
                                For iI = 0 To RTData.rtiZoneUbound
                                    If bRain8Multi Then
                                        sZoneDevice = EncodeDevice(rtsZoneDeviceCode(iI))
                                        bRain8Relay = iAreaCode = 8 Or rtiZoneArea(iI) = iAreaCode
                                    Else
                                        sZoneDevice = sDevice
                                        bRain8Relay = True
                                    End If

                                    If bRain8Relay Then

                                        ' Each zone has its own table named "d" plus the encoded
                                        ' device code. Every Discrete = 1 row after dHSStart adds
                                        ' one to its day's count, so several on-samples on one day
                                        ' only raise that day's count.
                                        sSQL = "SELECT SampleDate from d" & sZoneDevice & " WHERE (" & SQLDateWhereGT(dHSStart) & " And (Discrete = 1)) ORDER BY " & gSQLSampleDate & ";"

                                        Using dbcomm2 As New Mono.Data.Sqlite.SqliteCommand(sSQL, dbconn2)
                                            Using dbread2 As Mono.Data.Sqlite.SqliteDataReader = dbcomm2.ExecuteReader
                                                While dbread2.Read
                                                    ' The day index is whole days from dHSStart to the
                                                    ' sample, and only 1 to iCalendarDays + 1 is
                                                    ' counted. With iCalendarDays = 30, yesterday's
                                                    ' sample gives 29 and tomorrow's gives 31, while a
                                                    ' sample from 31 days ago gives -1 and is only
                                                    ' written to the debug log when rtbDebugLog is set.
                                                    i = CShort(DateDiff(DateInterval.Day, dHSStart, DateNotNull(dbread2, "SampleDate", Now)))
                                                    If i > 0 And i <= iCalendarDays + 1 Then
                                                        iValveCount(i) = iValveCount(i) + 1
                                                    Else
                                                        If rtbDebugLog Then
                                                            hsWritelog("dalraTo Debug", "CalendarASP Day from Valve Database out of range " & i & ", " & dbread2("SampleDate").ToString())
                                                        End If
                                                    End If
                                                End While
                                            End Using
                                        End Using
                                    End If

                                    ' The non-area case stops after the first pass, so sDevice's
                                    ' table is read exactly once.
                                    If Not bRain8Multi Then Exit For
                                Next

                                For i = 0 To iValveMax
                                    bRainDay(i) = False
                                Next

                                ' Rain days are looked up only for irrigation valves, so
                                ' fertigation calendars never show the rain variants of the icons.
                                If Not bFertigate Then
                                    ' sVal is a per-dialect expression that reduces SampleDate to
                                    ' one key per calendar day. It is used both as the selected
                                    ' column and as the GROUP BY key.
                                    If UseMySQL Then
                                        sVal = "DATE_FORMAT(SampleDate,""%Y/%m/%d"")"
                                    ElseIf UseSQL Then
                                        ' Builds a "YYYY/MM/DD" key in T-SQL. Adding 100 before
                                        ' taking the right two characters keeps the leading zero:
                                        ' month 3 becomes 103, then "103", then "03".
                                        sVal = "CAST(DATEPART(YYYY, SampleDate) AS Char(4)) + '/' + RIGHT(CAST(100 + DATEPART(MM,SampleDate) AS Char(3)), 2) + '/' + RIGHT(CAST(100 + DATEPART(DD, SampleDate) AS Char(3)), 2)"
                                    ElseIf UseSQLite Then
                                        sVal = "DATE(SampleDate,'start of day')"
                                    Else
                                        sVal = "Format([sampledate],""yyyy-MM-dd"")"
                                    End If

                                    ' Groups Sensors rows after dHSStart by day and keeps days
                                    ' whose largest Rain value exceeds 1. Each returned day key is
                                    ' turned back into an index exactly like the valve samples.
                                    sSQL = "SELECT " & sVal & " AS DateField from Sensors Where (" & SQLDateWhereGT(dHSStart) & ") GROUP BY " & sVal & " HAVING (((max(Rain))>1));"

                                    Using dbcomm3 As New Mono.Data.Sqlite.SqliteCommand(sSQL, dbconn2)
                                        Using dbread3 As Mono.Data.Sqlite.SqliteDataReader = dbcomm3.ExecuteReader
                                            While dbread3.Read
                                                i = CShort(DateDiff(DateInterval.Day, dHSStart, DateNotNull(dbread3, "DateField", Now)))
                                                If i > 0 And i <= iCalendarDays + 1 Then
                                                    bRainDay(i) = True
                                                Else
                                                    If rtbDebugLog Then
                                                        hsWritelog("dalraTo Debug", "CalendarASP Day from Sensor Database out of range " & i & ", " & CStr(DateNotNull(dbread3, "DateField", Now)))
                                                    End If
                                                End If
                                            End While
                                        End Using
                                    End Using
                                End If

                                LimitedPrediction("Calendar")

                                ' Starts from a far-future sentinel so the scan keeps the earliest
                                ' dZoneAutoTime among the area's zones, or among all zones for the
                                ' site. If no zone matches, the sentinel survives and the clamp
                                ' below gives 7. A single valve uses its zone index from
                                ' rtoValveDictionary, and any other code falls back to zone 0.
                                dDate2 = #1/1/2050#

                                If bRain8Multi Then
                                    For iI = 0 To RTData.rtiZoneUbound
                                        If rtiZoneArea(iI) = iAreaCode Or iAreaCode = 8 Then
                                            If dZoneAutoTime(iI) < dDate2 Then
                                                dDate2 = dZoneAutoTime(iI)
                                            End If
                                        End If
                                    Next
                                ElseIf rtoValveDictionary.ContainsKey(sHouseCode) Then
                                    dDate2 = dZoneAutoTime(rtoValveDictionary(sHouseCode))
                                Else
                                    dDate2 = dZoneAutoTime(0)
                                End If

                                ' Days from dHSStart to the next run, minus iCalendarDays, gives
                                ' days from today. With iCalendarDays = 30 and a run in three
                                ' days, DateDiff returns 33 and the result is 3, so cell 33 gets
                                ' the next-run icon. Past runs clamp to 0 (today) and runs more
                                ' than a week away clamp to 7.
                                iMinSecondaryRow = CShort(DateDiff("d", dHSStart, dDate2) - iCalendarDays)
                                If iMinSecondaryRow < 0 Then
                                    iMinSecondaryRow = 0
                                ElseIf iMinSecondaryRow > 7 Then
                                    iMinSecondaryRow = 7
                                End If
                                iMaxSecondaryRow = 7
                            End Using

                        ElseIf UseSQL Then
                            ' SQL Server version of the same three steps, using the bare
                            ' DBProvider + database connection string.
                            Using dbconnMS As New SqlClient.SqlConnection
                                dbconnMS.ConnectionString = DBProvider & gTemperatureDatabase
                                dbconnMS.Open()

                                ' As in the other blocks, area units visit every zone while a
                                ' single zone is queried once.
                                For iI = 0 To RTData.rtiZoneUbound
                                    If bRain8Multi Then
                                        sZoneDevice = EncodeDevice(rtsZoneDeviceCode(iI))
                                        bRain8Relay = iAreaCode = 8 Or rtiZoneArea(iI) = iAreaCode
                                    Else
                                        sZoneDevice = sDevice
                                        bRain8Relay = True
                                    End If

                                    If bRain8Relay Then

                                        sSQL = "SELECT SampleDate from d" & sZoneDevice & " WHERE (" & SQLDateWhereGT(dHSStart) & " And (Discrete = 1)) ORDER BY " & gSQLSampleDate & ";"

                                        Using dbcommMS As New SqlClient.SqlCommand(sSQL, dbconnMS)
                                            Using dbreadMS As SqlClient.SqlDataReader = dbcommMS.ExecuteReader
                                                While dbreadMS.Read
                                                    ' Day indexes outside 1..iCalendarDays + 1 are
                                                    ' dropped here too. Only the index rule decides, not
                                                    ' the ORDER BY, so samples can arrive in any order.
                                                    i = CShort(DateDiff(DateInterval.Day, dHSStart, DateNotNull(dbreadMS, "SampleDate", Now)))
                                                    If i > 0 And i <= iCalendarDays + 1 Then
                                                        iValveCount(i) = iValveCount(i) + 1
                                                    Else
                                                        If rtbDebugLog Then
                                                            hsWritelog("dalraTo Debug", "CalendarASP Day from Valve Database out of range " & i & ", " & dbreadMS("SampleDate").ToString())
                                                        End If
                                                    End If
                                                End While
                                            End Using
                                        End Using
                                    End If

                                    If Not bRain8Multi Then Exit For
                                Next

                                For i = 0 To iValveMax
                                    bRainDay(i) = False
                                Next

                                ' The rain query runs on the same open connection and is skipped
                                ' for fertigation valves.
                                If Not bFertigate Then
                                    If UseMySQL Then
                                        sVal = "DATE_FORMAT(SampleDate,""%Y/%m/%d"")"
                                    ElseIf UseSQL Then
                                        sVal = "CAST(DATEPART(YYYY, SampleDate) AS Char(4)) + '/' + RIGHT(CAST(100 + DATEPART(MM,SampleDate) AS Char(3)), 2) + '/' + RIGHT(CAST(100 + DATEPART(DD, SampleDate) AS Char(3)), 2)"
                                    ElseIf UseSQLite Then
                                        sVal = "DATE(SampleDate,'start of day')"
                                    Else
                                        sVal = "Format([sampledate],""yyyy-MM-dd"")"
                                    End If

                                    sSQL = "SELECT " & sVal & " AS DateField from Sensors Where (" & SQLDateWhereGT(dHSStart) & ") GROUP BY " & sVal & " HAVING (((max(Rain))>1));"

                                    Using dbcommMS2 As New SqlClient.SqlCommand(sSQL, dbconnMS)
                                        Using dbreadMS2 As SqlClient.SqlDataReader = dbcommMS2.ExecuteReader
                                            While dbreadMS2.Read
                                                i = CShort(DateDiff(DateInterval.Day, dHSStart, DateNotNull(dbreadMS2, "DateField", Now)))
                                                If i > 0 And i <= iCalendarDays + 1 Then
                                                    bRainDay(i) = True
                                                Else
                                                    If rtbDebugLog Then
                                                        hsWritelog("dalraTo Debug", "CalendarASP Day from Sensor Database out of range " & i & ", " & CStr(DateNotNull(dbreadMS2, "DateField", Now)))
                                                    End If
                                                End If
                                            End While
                                        End Using
                                    End Using
                                End If

                                LimitedPrediction("Calendar")

                                dDate2 = #1/1/2050#

                                If bRain8Multi Then
                                    For iI = 0 To RTData.rtiZoneUbound
                                        If rtiZoneArea(iI) = iAreaCode Or iAreaCode = 8 Then
                                            If dZoneAutoTime(iI) < dDate2 Then
                                                dDate2 = dZoneAutoTime(iI)
                                            End If
                                        End If
                                    Next
                                ElseIf rtoValveDictionary.ContainsKey(sHouseCode) Then
                                    dDate2 = dZoneAutoTime(rtoValveDictionary(sHouseCode))
                                Else
                                    dDate2 = dZoneAutoTime(0)
                                End If

                                ' Same clamp of the next-run offset to 0..7. The maximum row is
                                ' fixed at 7 days past today.
                                iMinSecondaryRow = CShort(DateDiff("d", dHSStart, dDate2) - iCalendarDays)
                                If iMinSecondaryRow < 0 Then
                                    iMinSecondaryRow = 0
                                ElseIf iMinSecondaryRow > 7 Then
                                    iMinSecondaryRow = 7
                                End If
                                iMaxSecondaryRow = 7
                            End Using

                        ElseIf UseMySQL Then
                            ' MySQL version of the same three steps. Its day key uses DATE_FORMAT
                            ' with "%Y/%m/%d".
                            Using dbconnMy As New MySql.Data.MySqlClient.MySqlConnection
                                dbconnMy.ConnectionString = DBProvider & gTemperatureDatabase
                                dbconnMy.Open()

                                ' Zone selection for the valve counts is identical to the other
                                ' providers.
                                For iI = 0 To RTData.rtiZoneUbound
                                    If bRain8Multi Then
                                        sZoneDevice = EncodeDevice(rtsZoneDeviceCode(iI))
                                        bRain8Relay = iAreaCode = 8 Or rtiZoneArea(iI) = iAreaCode
                                    Else
                                        sZoneDevice = sDevice
                                        bRain8Relay = True
                                    End If

                                    If bRain8Relay Then

                                        sSQL = "SELECT SampleDate from d" & sZoneDevice & " WHERE (" & SQLDateWhereGT(dHSStart) & " And (Discrete = 1)) ORDER BY " & gSQLSampleDate & ";"

                                        Using dbcommMy As New MySql.Data.MySqlClient.MySqlCommand(sSQL, dbconnMy)
                                            Using dbreadMy As MySql.Data.MySqlClient.MySqlDataReader = dbcommMy.ExecuteReader
                                                While dbreadMy.Read
                                                    i = CShort(DateDiff(DateInterval.Day, dHSStart, DateNotNull(dbreadMy, "SampleDate", Now)))
                                                    If i > 0 And i <= iCalendarDays + 1 Then
                                                        iValveCount(i) = iValveCount(i) + 1
                                                    Else
                                                        If rtbDebugLog Then
                                                            hsWritelog("dalraTo Debug", "CalendarASP Day from Valve Database out of range " & i & ", " & dbreadMy("SampleDate").ToString())
                                                        End If
                                                    End If
                                                End While
                                            End Using
                                        End Using
                                    End If

                                    If Not bRain8Multi Then Exit For
                                Next

                                For i = 0 To iValveMax
                                    bRainDay(i) = False
                                Next

                                ' Because UseMySQL is tested first in this chain, the DATE_FORMAT
                                ' key is the one used in this block.
                                If Not bFertigate Then
                                    If UseMySQL Then
                                        sVal = "DATE_FORMAT(SampleDate,""%Y/%m/%d"")"
                                    ElseIf UseSQL Then
                                        sVal = "CAST(DATEPART(YYYY, SampleDate) AS Char(4)) + '/' + RIGHT(CAST(100 + DATEPART(MM,SampleDate) AS Char(3)), 2) + '/' + RIGHT(CAST(100 + DATEPART(DD, SampleDate) AS Char(3)), 2)"
                                    ElseIf UseSQLite Then
                                        sVal = "DATE(SampleDate,'start of day')"
                                    Else
                                        sVal = "Format([sampledate],""yyyy-MM-dd"")"
                                    End If

                                    sSQL = "SELECT " & sVal & " AS DateField from Sensors Where (" & SQLDateWhereGT(dHSStart) & ") GROUP BY " & sVal & " HAVING (((max(Rain))>1));"

                                    Using dbcommMy2 As New MySql.Data.MySqlClient.MySqlCommand(sSQL, dbconnMy)
                                        Using dbreadMy2 As MySql.Data.MySqlClient.MySqlDataReader = dbcommMy2.ExecuteReader
                                            While dbreadMy2.Read
                                                i = CShort(DateDiff(DateInterval.Day, dHSStart, DateNotNull(dbreadMy2, "DateField", Now)))
                                                If i > 0 And i <= iCalendarDays + 1 Then
                                                    bRainDay(i) = True
                                                Else
                                                    If rtbDebugLog Then
                                                        hsWritelog("dalraTo Debug", "CalendarASP Day from Sensor Database out of range " & i & ", " & CStr(DateNotNull(dbreadMy2, "DateField", Now)))
                                                    End If
                                                End If
                                            End While
                                        End Using
                                    End Using
                                End If

                                LimitedPrediction("Calendar")

                                dDate2 = #1/1/2050#

                                If bRain8Multi Then
                                    For iI = 0 To RTData.rtiZoneUbound
                                        If rtiZoneArea(iI) = iAreaCode Or iAreaCode = 8 Then
                                            If dZoneAutoTime(iI) < dDate2 Then
                                                dDate2 = dZoneAutoTime(iI)
                                            End If
                                        End If
                                    Next
                                ElseIf rtoValveDictionary.ContainsKey(sHouseCode) Then
                                    dDate2 = dZoneAutoTime(rtoValveDictionary(sHouseCode))
                                Else
                                    dDate2 = dZoneAutoTime(0)
                                End If

                                ' Same next-run offset. A zone whose automatic time is already
                                ' past clamps to today.
                                iMinSecondaryRow = CShort(DateDiff("d", dHSStart, dDate2) - iCalendarDays)
                                If iMinSecondaryRow < 0 Then
                                    iMinSecondaryRow = 0
                                ElseIf iMinSecondaryRow > 7 Then
                                    iMinSecondaryRow = 7
                                End If
                                iMaxSecondaryRow = 7
                            End Using

                        Else 'access
                            ' OleDb (Access) fallback used when no other provider flag is set. The
                            ' last branch of the day-key chain, Format(...,"yyyy-MM-dd"), is
                            ' written for this engine.
                            Using dbconnOL As New OleDb.OleDbConnection
                                dbconnOL.ConnectionString = DBProvider & gTemperatureDatabase
                                dbconnOL.Open()

                                ' Area and single-zone handling is unchanged from the other
                                ' providers.
                                For iI = 0 To RTData.rtiZoneUbound
                                    If bRain8Multi Then
                                        sZoneDevice = EncodeDevice(rtsZoneDeviceCode(iI))
                                        bRain8Relay = iAreaCode = 8 Or rtiZoneArea(iI) = iAreaCode
                                    Else
                                        sZoneDevice = sDevice
                                        bRain8Relay = True
                                    End If

                                    If bRain8Relay Then

                                        sSQL = "SELECT SampleDate from d" & sZoneDevice & " WHERE (" & SQLDateWhereGT(dHSStart) & " And (Discrete = 1)) ORDER BY " & gSQLSampleDate & ";"

                                        Using dbcommOL As New OleDb.OleDbCommand(sSQL, dbconnOL)
                                            Using dbreadOL As OleDb.OleDbDataReader = dbcommOL.ExecuteReader
                                                While dbreadOL.Read
                                                    i = CShort(DateDiff(DateInterval.Day, dHSStart, DateNotNull(dbreadOL, "SampleDate", Now)))
                                                    If i > 0 And i <= iCalendarDays + 1 Then
                                                        iValveCount(i) = iValveCount(i) + 1
                                                    Else
                                                        If rtbDebugLog Then
                                                            hsWritelog("dalraTo Debug", "CalendarASP Day from Valve Database out of range " & i & ", " & dbreadOL("SampleDate").ToString())
                                                        End If
                                                    End If
                                                End While
                                            End Using
                                        End Using
                                    End If

                                    If Not bRain8Multi Then Exit For
                                Next

                                For i = 0 To iValveMax
                                    bRainDay(i) = False
                                Next

                                ' Rain days are again limited to non-fertigation valves.
                                If Not bFertigate Then
                                    If UseMySQL Then
                                        sVal = "DATE_FORMAT(SampleDate,""%Y/%m/%d"")"
                                    ElseIf UseSQL Then
                                        sVal = "CAST(DATEPART(YYYY, SampleDate) AS Char(4)) + '/' + RIGHT(CAST(100 + DATEPART(MM,SampleDate) AS Char(3)), 2) + '/' + RIGHT(CAST(100 + DATEPART(DD, SampleDate) AS Char(3)), 2)"
                                    ElseIf UseSQLite Then
                                        sVal = "DATE(SampleDate,'start of day')"
                                    Else
                                        sVal = "Format([sampledate],""yyyy-MM-dd"")"
                                    End If

                                    sSQL = "SELECT " & sVal & " AS DateField from Sensors Where (" & SQLDateWhereGT(dHSStart) & ") GROUP BY " & sVal & " HAVING (((max(Rain))>1));"

                                    Using dbcommOL2 As New OleDb.OleDbCommand(sSQL, dbconnOL)
                                        Using dbreadOL2 As OleDb.OleDbDataReader = dbcommOL2.ExecuteReader
                                            While dbreadOL2.Read
                                                i = CShort(DateDiff(DateInterval.Day, dHSStart, DateNotNull(dbreadOL2, "DateField", Now)))
                                                If i > 0 And i <= iCalendarDays + 1 Then
                                                    bRainDay(i) = True
                                                Else
                                                    If rtbDebugLog Then
                                                        hsWritelog("dalraTo Debug", "CalendarASP Day from Sensor Database out of range " & i & ", " & CStr(DateNotNull(dbreadOL2, "DateField", Now)))
                                                    End If
                                                End If
                                            End While
                                        End Using
                                    End Using
                                End If

                                LimitedPrediction("Calendar")

                                dDate2 = #1/1/2050#

                                If bRain8Multi Then
                                    For iI = 0 To RTData.rtiZoneUbound
                                        If rtiZoneArea(iI) = iAreaCode Or iAreaCode = 8 Then
                                            If dZoneAutoTime(iI) < dDate2 Then
                                                dDate2 = dZoneAutoTime(iI)
                                            End If
                                        End If
                                    Next
                                ElseIf rtoValveDictionary.ContainsKey(sHouseCode) Then
                                    dDate2 = dZoneAutoTime(rtoValveDictionary(sHouseCode))
                                Else
                                    dDate2 = dZoneAutoTime(0)
                                End If

                                ' The OleDb branch produces the same offset range, 0 to 7.
                                iMinSecondaryRow = CShort(DateDiff("d", dHSStart, dDate2) - iCalendarDays)
                                If iMinSecondaryRow < 0 Then
                                    iMinSecondaryRow = 0
                                ElseIf iMinSecondaryRow > 7 Then
                                    iMinSecondaryRow = 7
                                End If
                                iMaxSecondaryRow = 7
                            End Using
                        End If

                    End If

                    ' These column settings are read only by WeekGraph in the weekly summary. The
                    ' daily status grid does not query run-time values. For an area, "~" and
                    ' "MinutesCum" let the chart substitute each zone's column.
                    If bRain8Multi Then
                        sZoneField = "~"
                        sFlowField = "MinutesCum"
                    Else
                        ' Column names are "a" + encoded code + field word, padded with
                        ' underscores and cut to 17 characters, then given a type letter. For an
                        ' encoded code "Q1", "aQ1MinutesCum" has 13 characters and becomes
                        ' "aQ1MinutesCum____I". A code longer than six characters cuts into the
                        ' field word.
                        sZoneField = ("a" & EncodeDevice(sHouseCode) & "MinutesCum_______________").Substring(0, 17) & "I"
                    End If

                    sFlowDevice = "tblSprinklers"

                    ' iRow 3 selects the cumulative-counter handling used for run minutes.
                    iRow = 3
                    If bFlash Then
                        sBG = "Minutes ON per Week"
                    Else
                        sBG = "Mins<br>ON"
                    End If

                Else 'Not irrigation

                    ' Value calendars: any mode other than 0, or Rain8 sensor units in any mode.
                    ' Each case fixes the table (sFlowDevice), column (sZoneField), aggregation
                    ' (iRow), decimals (iRound), title and heading.
                    bAveraged = False

                    If iCalendarMode = 4 Then
                        If bFlash Then
                            sBG = "Average Soil Moisture %"
                        Else
                            sBG = "Soil<br>%"
                        End If
                    ElseIf bFlash Then
                        sBG = "Minutes ON per Week"
                    Else
                        sBG = "Mins<br>ON"
                    End If

                    ' Stays Nothing unless an area or the site needs one column per zone. When
                    ' set, the query stage runs the "~" query once per listed zone.
                    Dim SensorList As List(Of String) = Nothing

                    If Not bRain8 Then
                        ' Fertigation run time (mode 2) on a fertigation valve reads the zone's
                        ' Fertigation column from tblFertigation as a cumulative counter.
                        If bFertigate And iCalendarMode = 2 Then
                            iRow = 3
                            iRound = 0
                            sZoneField = ("a" & EncodeDevice(sHouseCode) & "Fertigation_______________").Substring(0, 17) & "I"
                            sFlowDevice = "tblFertigation"
                            sName &= " Fertigation Run Time Calendar"

                        ElseIf iCalendarMode = 1 Then ' Water Use
                            ' Water use (mode 1) sums every WaterFlow reading of the day. "a" is
                            ' added outside the 16-character cut and "N" after it, so the name
                            ' still has 18 characters.
                            iRow = 1
                            iRound = 0
                            bAveraged = True
                            sFlowDevice = "tblWater"
                            sZoneField = "a" & (EncodeDevice(sHouseCode) & "WaterFlow_______________").Substring(0, 16) & "N"
                            sName &= " Water Consumption Calendar"
                            If rtbMetricRain Then
                                sBG = "Ltrs"
                            Else
                                sBG = "Gals"
                            End If

                        ElseIf iCalendarMode = 3 Then
                            iRow = 1
                            iRound = 0
                            bAveraged = True
                            sFlowDevice = "tblFertigation"
                            sZoneField = "a" & (EncodeDevice(sHouseCode) & "Fertigation_______________").Substring(0, 16) & "I"
                            sName &= " Fertigation Minutes Calendar"

                        ElseIf iCalendarMode = 4 Then
                            iRow = 4
                            iRound = 0
                            sZoneField = ("a" & EncodeDevice(sHouseCode) & "Moisture_______________").Substring(0, 17) & "I"
                            sName &= " Average Soil Moisture Calendar"
                            sFlowDevice = "tblSprinklers"
                        Else
                            iRow = 3
                            iRound = 0
                            sZoneField = ("a" & EncodeDevice(sHouseCode) & "MinutesCum_______________").Substring(0, 17) & "I"
                            sName &= " Run Time Calendar"
                            sFlowDevice = "tblSprinklers"
                        End If

                    Else
                        ' Rain8 sensor values all come from the Sensors table. A unit on
                        ' rtsHouseCode2 is a moisture sensor whose number is the unit number,
                        ' averaged per day with two decimals.
                        sFlowDevice = "Sensors"
                        If sHouseLetter = rtsHouseCode2 Then 'secondary

                            sZoneField = "ZoneMoistureSensor" & iRainZone8Relay
                            iRow = 4
                            iRound = 2
                            sName = "Average Soil Sensor " & sHouseCode
                            sBG = ""
                            If bFlash Then
                                sBG = "Average Soil Sensor"
                            Else
                                sBG = "Week<br>Avg<br>"
                            End If

                        Else
                            ' The unit number picks the sensor column. Sensors in cases with iRow
                            ' 0 show the day's largest reading, and iRow 1 sums the readings.
                            Select Case iRainZone8Relay
                                ' ET is stored with a larger scale, so the divisor becomes 10000.
                                ' A stored 1234 is shown as 0.1234 rounded to two decimals, 0.12.
                                Case 82 ' Soil Sensor ET
                                    sZoneField = "EThour"
                                    iRow = 1
                                    iRound = 2
                                    iMultiplier = 10000
                                    sName = "Moisture Loss (ET) Calendar"
                                    If bFlash Then
                                        sBG = "Weekly ET"
                                    Else
                                        sBG = "Week<br>ET<br>x<br>100"
                                    End If

                                Case 67 ' Wind
                                    sZoneField = "Wind"
                                    iRow = 0
                                    iRound = 0
                                    sName = "Maximum Wind Speed Sensor Calendar"
                                    If rtbMetricWind Then
                                        sBG = "KPH"
                                    Else
                                        sBG = "MPH"
                                    End If
                                    If bFlash Then
                                        sBG = "Maximum Wind Speed (" & sBG & ")"
                                    Else
                                        sBG = "Week<br>Max<br>" & sBG
                                    End If

                                Case 68 ' Rain Sensor
                                    sZoneField = "Rain"
                                    iRow = 0
                                    iRound = 2
                                    sName = "Maximum Rainfall Sensor Calendar"
                                    If rtbMetricRain Then
                                        sBG = "cm"
                                    Else
                                        sBG = "in"
                                    End If
                                    If bFlash Then
                                        sBG = "Week Total " & sBG
                                        sBG = "Cumulative Rainfall (" & sBG & ")"
                                    Else
                                        sBG = "Week<br>Total<br>" & sBG
                                        sBG = "Week<br>Cum<br>" & sBG
                                    End If

                                Case 71 ' Humidity
                                    sZoneField = "Humidity"
                                    iRow = 0
                                    iRound = 0
                                    sName = "Average Humidity Sensor Calendar"
                                    If bFlash Then
                                        sBG = "Average Humidity Percentage"
                                    Else
                                        sBG = "Week<br>Max<br>" & sBG
                                    End If

                                Case 69 ' Temperature
                                    sZoneField = "Temperature"
                                    iRow = 0
                                    iRound = 0
                                    sName = "Maximum Temperature Sensor Calendar"
                                    If rtbMetricTemp Then
                                        sBG = "C"
                                    Else
                                        sBG = "F"
                                    End If
                                    If bFlash Then
                                        sBG = "High Temperature (" & sBG & ")"
                                    Else
                                        sBG = "Week<br>High<br>" & sBG
                                    End If

                                Case 70 ' Solar
                                    sZoneField = "Solar"
                                    iRow = 0
                                    iRound = 0
                                    sName = "Maximum Solar Sensor Calendar"
                                    If rtbMetricTemp Then
                                        sBG = "C"
                                    Else
                                        sBG = "F"
                                    End If
                                    If bFlash Then
                                        sBG = "Max Solar (" & sBG & ")"
                                    Else
                                        sBG = "Week<br>Max<br>" & sBG
                                    End If

                                Case 78 ' UV
                                    sZoneField = "UV"
                                    iRow = 0
                                    iRound = 0
                                    sName = "Maximum UV Sensor Calendar"
                                    sBG = "UV"
                                    If bFlash Then
                                        sBG = "Max UV (" & sBG & ")"
                                    Else
                                        sBG = "Week<br>Max<br>" & sBG
                                    End If

                                Case 79 ' Radiation
                                    sZoneField = "Radiation"
                                    iRow = 0
                                    iRound = 0
                                    sName = "Maximum Solar Radiation Sensor Calendar"
                                    sBG = "W/M2"
                                    If bFlash Then
                                        sBG = "Max Radiation(" & sBG & ")"
                                    Else
                                        sBG = "Week<br>High<br>" & sBG
                                    End If

                                ' Units 37 to 44 map to SoilSensor1 to SoilSensor8. Unit 40, for
                                ' example, gives SoilSensor4.
                                Case 37 To 44 ' Soil Temperature
                                    sZoneField = "SoilSensor" & (iRainZone8Relay - 37 + 1)
                                    iRow = 4
                                    iRound = 0
                                    sName = "Average Soil Sensor"
                                    sBG = ""

                                    If bFlash Then
                                        sBG = "Average Soil Sensor (" & sBG & ")"
                                    Else
                                        sBG = "Week<br>Avg<br>"
                                    End If

                                ' Flow is treated as a cumulative counter (iRow 3) and shown with
                                ' one decimal.
                                Case 85 'Flow
                                    sZoneField = "Flow"
                                    iRow = 3
                                    iRound = 1
                                    sName = "Calculated Water Use Calendar"
                                    If rtbMetricRain Then
                                        sBG = "Ltrs"
                                    Else
                                        sBG = "Gals"
                                    End If
                                    If bFlash Then
                                        sBG = "Water Consumption (" & sBG & ")"
                                    Else
                                        sBG = "Week<br>Total<br>" & sBG
                                    End If

                                ' Units 54 to 61 map to WaterMeter1 to WaterMeter8, showing the
                                ' day's highest reading.
                                Case 54 To 61 'Water Meter
                                    sZoneField = "WaterMeter" & ((iRainZone8Relay - 54) + 1)
                                    iRow = 0
                                    iRound = 0
                                    sName = "Water Meter Reading Calendar"
                                    If rtbMetricRain Then
                                        sBG = "Ltrs"
                                    Else
                                        sBG = "Gals"
                                    End If
                                    If bFlash Then
                                        sBG = "Max Meter Reading (" & sBG & ")"
                                    Else
                                        sBG = "Week<br>Max<br>" & sBG
                                    End If

                                ' Area and site units reach this case only in modes other than 0,
                                ' since mode 0 is drawn as the irrigation grid. iArea is 0 to 7
                                ' for areas and 8 for the site.
                                Case 45 To 53

                                    iArea = iRainZone8Relay - 45
                                    If bFertigate And iCalendarMode = 2 Then
                                        iRow = 3
                                        iRound = 0
                                        sZoneField = Left("a" & EncodeDevice(sHouseCode) & "Fertigation_______________", 17) & "I"
                                        sFlowDevice = "tblFertigation"
                                        sName &= " Fertigation Run Time Calendar"

                                    ElseIf iCalendarMode = 1 Then ' Water Use
                                        ' Area water use reads whole tblWater rows (iRow 2). The
                                        ' aggregation step then sums the WaterFlow column of every
                                        ' zone in the area for each row.
                                        iRow = 2
                                        iRound = 0
                                        sFlowDevice = "tblWater"
                                        bAveraged = True
                                        sZoneField = "*"
                                        If iArea = 8 Then
                                            sName = "Water Use for Site Calendar"
                                        Else
                                            sName = "Water Use for Area " & (iArea + 1) & " Calendar"
                                        End If

                                        If rtbMetricRain Then
                                            sBG = "Ltrs"
                                        Else
                                            sBG = "Gals"
                                        End If

                                        If bFlash Then
                                            sBG = "Water Consumption (" & sBG & ")"
                                        Else
                                            sBG = "Week<br>Total<br>" & sBG
                                        End If

                                    ElseIf iCalendarMode = 3 Then
                                        iRow = 1
                                        iRound = 0
                                        bAveraged = True
                                        sFlowDevice = "tblFertigation"
                                        sZoneField = "a" & Left(EncodeDevice(sHouseCode) & "Fertigation_______________", 16) & "I"
                                        sName &= " Fertigation Minutes Calendar"

                                    ElseIf iCalendarMode = 4 Then
                                        ' Area soil moisture queries each zone's Moisture column
                                        ' separately. Because iCount is shared across zones, the
                                        ' day average pools all readings of all listed zones.
                                        iRow = 4
                                        iRound = 0

                                        If bRain8Multi Then
                                            SensorList = New List(Of String)
                                            For iI = 0 To RTData.rtiZoneUbound
                                                If rtiZoneArea(iI) = iAreaCode Or iAreaCode = 8 Then
                                                    SensorList.Add(EncodeDevice(rtsZoneDeviceCode(iI)))
                                                End If
                                            Next
                                            sZoneField = "~"
                                            sFlowField = "Moisture"
                                        Else
                                            sZoneField = Left("a" & EncodeDevice(sHouseCode) & "Moisture_______________", 17) & "I"
                                        End If
                                        sName &= " Soil Moisture Calendar"
                                        sFlowDevice = "tblSprinklers"
                                        sBG = "Soil Moisture %"

                                    Else
                                        ' Area run time queries each zone's MinutesCum counter
                                        ' separately and adds every zone's daily difference into
                                        ' the same day slot.
                                        iRow = 3
                                        iRound = 0
                                        If bRain8Multi Then
                                            SensorList = New List(Of String)
                                            For iI = 0 To RTData.rtiZoneUbound
                                                If rtiZoneArea(iI) = iAreaCode Or iAreaCode = 8 Then
                                                    SensorList.Add(EncodeDevice(rtsZoneDeviceCode(iI)))
                                                End If
                                            Next
                                            sZoneField = "~"
                                            sFlowField = "MinutesCum"
                                        Else
                                            sZoneField = Left("a" & EncodeDevice(sHouseCode) & "MinutesCum_______________", 17) & "I"
                                        End If
                                        sName &= " Run Time Calendar"
                                        sFlowDevice = "tblSprinklers"
                                        sBG = "Minutes ON (Week Total)"
                                    End If

                                ' An unrecognised sensor unit falls back to the ET column with the
                                ' default divisor.
                                Case Else
                                    sZoneField = "EThour"
                                    iRow = 1
                                    iRound = 0
                                    sName = "Maximum Unknown Calendar"
                                    sBG = "?"

                            End Select
                        End If
                    End If

                    ' The weekly summary only prefixes the title. The daily view prefixes it and
                    ' then builds and runs the query.
                    If bWeeklySummary Then
                        sName = "Weekly " & sName
                    Else
                        sName = "Daily " & sName
                        ' sFlowDevice2 is the column read from each row. For areas it is replaced
                        ' per zone inside the SensorList loop.
                        sFlowDevice2 = sZoneField
                        If UseSQL Then
                            ' Null filter in each dialect. The SQLite form also drops negative
                            ' values, because nulls are mapped to -1 before the >= 0 test.
                            sNonNull = sZoneField & " IS NOT NULL"
                        ElseIf UseSQLite Then
                            sNonNull = "ifNull(" & sZoneField & ",-1) >= 0"
                        Else
                            sNonNull = "not isNull(" & sZoneField & ")"
                        End If

                        ' Summed modes read the one column from their own table, while summed
                        ' Rain8 modes read whole rows so each zone's WaterFlow column is
                        ' available. Modes 2 and 4 for zones and areas read their own table.
                        ' Everything else, including all weather sensors, reads the Sensors table.
                        If bAveraged Then
                            If Not bRain8 Then
                                sSQL = "SELECT SampleDate," & sZoneField & " FROM " & sFlowDevice & " Where (" & SQLDateWhereGT(dHSStart) & " AND " & sNonNull & ") ORDER BY " & gSQLSampleDate & ";"
                            Else
                                sSQL = "SELECT * FROM " & sFlowDevice & " Where (" & SQLDateWhereGT(dHSStart) & ") ORDER BY " & gSQLSampleDate & ";"
                                sFlowDevice2 = "Discrete"
                            End If
                        Else
                            If (iCalendarMode = 2 Or iCalendarMode = 4) And (Not bRain8 Or bRain8Multi) Then
                                sSQL = "SELECT SampleDate," & sZoneField & " from " & sFlowDevice & " Where (" & SQLDateWhereGT(dHSStart) & " AND (" & sNonNull & ")) ORDER BY " & gSQLSampleDate & ";"
                            Else
                                sSQL = "SELECT SampleDate," & sZoneField & " from Sensors Where (" & SQLDateWhereGT(dHSStart) & " AND (" & sNonNull & ")) ORDER BY " & gSQLSampleDate & ";"
                            End If
                        End If

                        ' iRow decides the aggregation: 0 is the daily maximum, 1 the daily sum, 2
                        ' the sum over the area's WaterFlow columns, 3 the difference of a
                        ' cumulative counter, and 4 the average. Maxima start at -999999 so
                        ' negative readings still register, and a day that keeps this value is
                        ' drawn blank.
                        If iRow = 0 Then 'wind rain
                            iMaxNonZero = -999999
                        Else
                            iMaxNonZero = 0
                        End If

                        ' Every day slot and month slot starts at the same baseline before any
                        ' rows are read.
                        For i = 0 To iValveMax
                            iTotalMoisture(i) = iMaxNonZero
                            iCount(i) = iMaxNonZero
                        Next
                        For iMonth = 1 To 12
                            iTotalHours(iMonth) = iMaxNonZero
                            iMonthCount(iMonth) = iMaxNonZero
                        Next

                        ' Each provider block repeats one aggregation loop over the rows, with the
                        ' single-column case first and the per-zone case second.
                        If UseSQLite Then
                            Using dbconn2b As New Mono.Data.Sqlite.SqliteConnection
                                dbconn2b.ConnectionString = DBProvider & gTemperatureDatabase & ";Version=3;Pooling=True;Max Pool Size=100;Synchronous=Full"
                                dbconn2b.Open()

                                ' A single query covers ordinary zones and sensors. Area modes
                                ' with a SensorList take the per-zone loop below.
                                If SensorList Is Nothing Then
                                    bControlInfo = True
                                    Using dbcomm2b As New Mono.Data.Sqlite.SqliteCommand(sSQL, dbconn2b)
                                        Using dbread2b As Mono.Data.Sqlite.SqliteDataReader = dbcomm2b.ExecuteReader
                                            While dbread2b.Read
                                                ' The first row sets the counter baseline for iRow
                                                ' 3: its value becomes both the previous and current
                                                ' total, and its day and month become the slot the
                                                ' first difference is credited to.
                                                If bControlInfo Then
                                                    If iRow = 3 Then
                                                        iLastTotal = IntegerNotNull(dbread2b, sFlowDevice2, 0)
                                                        iTotal2 = iLastTotal
                                                        iCycleDateRec = CShort(DateDiff(DateInterval.Day, dHSStart, DateNotNull(dbread2b, "SampleDate", Now)))
                                                        iLastMonth = CShort(DateNotNull(dbread2b, "SampleDate", Now).Month)
                                                    End If
                                                End If
                                                bControlInfo = False
                                                i = CShort(DateDiff(DateInterval.Day, dHSStart, DateNotNull(dbread2b, "SampleDate", Now)))

                                                iMonth = CShort(DateNotNull(dbread2b, "SampleDate", Now).Month)
                                                ' Unlike the status counts, this range accepts day
                                                ' 0, the first day shown.
                                                If i >= 0 And i <= iCalendarDays + 1 Then
                                                    ' Summed modes add each reading to both its day and
                                                    ' its month.
                                                    If iRow = 1 Then
                                                        iTotal = IntegerNotNull(dbread2b, sFlowDevice2, 0)
                                                        iTotalMoisture(i) += iTotal
                                                        iTotalHours(iMonth) += iTotal

                                                    ElseIf iRow = 0 Then 'wind
                                                        ' Maximum modes keep the largest reading per day and
                                                        ' per month.
                                                        iTotal = IntegerNotNull(dbread2b, sFlowDevice2, 0)
                                                        If iTotalMoisture(i) < iTotal Then
                                                            iTotalMoisture(i) = iTotal
                                                        End If
                                                        If iTotalHours(iMonth) < iTotal Then
                                                            iTotalHours(iMonth) = iTotal
                                                        End If

                                                    ElseIf iRow = 4 Then
                                                        ' Average modes keep a running sum and count per day
                                                        ' and per month, divided after all rows are read.
                                                        iCycleDateRec = CShort(i)
                                                        iTotal = IntegerNotNull(dbread2b, sFlowDevice2, 0)
                                                        iTotalMoisture(i) = iTotalMoisture(i) + iTotal
                                                        iCount(i) = iCount(i) + 1

                                                        iTotalHours(iMonth) = iTotalHours(iMonth) + iTotal
                                                        iMonthCount(iMonth) = iMonthCount(iMonth) + 1

                                                    ElseIf iRow = 2 Then 'waterflow
                                                        ' One tblWater row holds a WaterFlow column for each
                                                        ' zone. Only the columns of zones in the area, or
                                                        ' all zones for the site, are added.
                                                        For iI = 0 To RTData.rtiZoneUbound
                                                            If rtiZoneArea(iI) = iArea Or iArea = 8 Then
                                                                sValue = "a" & (EncodeDevice(rtsZoneDeviceCode(iI)) & "WaterFlow_______________").Substring(0, 16) & "N"
                                                                iTotal = IntegerNotNull(dbread2b, sValue, 0)
                                                                iTotalMoisture(i) += iTotal
                                                                iTotalHours(iMonth) += iTotal
                                                            End If
                                                        Next
                                                    ElseIf iRow = 3 Then 'cum minutes

                                                        ' Cumulative mode credits each day with its last
                                                        ' reading minus the previous day's last reading.
                                                        ' With rows day 2 = 100, day 2 = 130, day 3 = 150
                                                        ' and day 4 = 200: day 2 opens with 0, day 3's first
                                                        ' row credits 130 - 100 = 30 to day 2, day 4's row
                                                        ' credits 150 - 130 = 20 to day 3, and the step
                                                        ' after the loop gives day 4 200 - 150 = 50. A drop
                                                        ' in the counter credits 0 instead of a negative
                                                        ' number.
                                                        If iLastDate <> i Then
                                                            iLastDate = CShort(i)
                                                            iTotal = iTotal2 - iLastTotal
                                                            If iTotal < 0 Then iTotal = 0
                                                            iTotalMoisture(iCycleDateRec) = iTotal
                                                            iTotalHours(iLastMonth) += iTotal
                                                            iLastMonth = CShort(iMonth)

                                                            iCycleDateRec = CShort(i)
                                                            iLastTotal = iTotal2
                                                            iTotal2 = IntegerNotNull(dbread2b, sFlowDevice2, 0)
                                                        Else
                                                            iTotal2 = IntegerNotNull(dbread2b, sFlowDevice2, 0)
                                                        End If
                                                    End If
                                                Else
                                                    If rtbDebugLog Then
                                                        hsWritelog("dalraTo Debug", "CalendarASP Day from Database " & sZoneField & " out of range " & i & ", " & dbread2b("SampleDate").ToString())
                                                    End If
                                                End If
                                            End While
                                        End Using
                                    End Using

                                    ' The last day has no following row to trigger its credit, so
                                    ' it is added here. This only happens when the counter rose.
                                    If iRow = 3 Then
                                        If iTotal2 > iLastTotal Then
                                            iTotal = iTotal2 - iLastTotal
                                            iTotalMoisture(iCycleDateRec) = iTotal
                                            iTotalHours(iLastMonth) += iTotal
                                        End If
                                    End If

                                    ' Sums become averages. In soil moisture mode the sum is first
                                    ' multiplied by 100 so two implied decimals survive the
                                    ' integer division and the display divisor of 100. Readings 45
                                    ' and 46 give 9100 / 2 = 4550, shown as 45.5 and then rounded
                                    ' to 0 decimals. The quotient is rounded when stored back into
                                    ' the Integer slot.
                                    If iRow = 4 Then
                                        For i = 0 To iCount.Length - 1
                                            If iCount(i) <> 0 Then
                                                If iCalendarMode = 4 Then
                                                    iTotalMoisture(i) = iTotalMoisture(i) * 100
                                                End If
                                                iTotalMoisture(i) = iTotalMoisture(i) / iCount(i)
                                            End If
                                        Next
                                        ' Month averages are formed the same way. Slot 0 has a
                                        ' zero count and is skipped.
                                        For iMonth = 0 To iMonthCount.Length - 1
                                            If iMonthCount(iMonth) <> 0 Then
                                                If iCalendarMode = 4 Then
                                                    iTotalHours(iMonth) = iTotalHours(iMonth) * 100
                                                End If
                                                iTotalHours(iMonth) = iTotalHours(iMonth) / iMonthCount(iMonth)
                                            End If
                                        Next
                                    End If
                                Else

                                    ' The query keeps "~" where the column name goes, so each
                                    ' zone's column can be substituted into a copy of it.
                                    sSQLTemplate = sSQL

                                    For Each sI As String In SensorList
                                        ' Builds the zone's column name, for example "a" + code +
                                        ' "MinutesCum" padded to 17 characters plus "I". The name
                                        ' is used both in the SQL and as the field read from each
                                        ' row.
                                        sFlowDevice2 = ("a" & sI & sFlowField & "_______________").Substring(0, 17) & "I"
                                        sSQL = Replace(sSQLTemplate, "~", sFlowDevice2)

                                        ' Each zone gets its own counter baseline, so one zone's
                                        ' totals never become another's starting point.
                                        bControlInfo = True
                                        Using dbcomm3b As New Mono.Data.Sqlite.SqliteCommand(sSQL, dbconn2b)
                                            Using dbread3b As Mono.Data.Sqlite.SqliteDataReader = dbcomm3b.ExecuteReader
                                                While dbread3b.Read
                                                    If bControlInfo Then
                                                        bControlInfo = False
                                                        If iRow = 3 Then
                                                            iLastTotal = IntegerNotNull(dbread3b, sFlowDevice2, 0)
                                                            iTotal2 = iLastTotal
                                                            iCycleDateRec = CShort(DateDiff(DateInterval.Day, dHSStart, DateNotNull(dbread3b, "SampleDate", Now)))
                                                            iLastMonth = CShort(DateNotNull(dbread3b, "SampleDate", Now).Month)
                                                        End If
                                                    End If

                                                    i = CInt(DateDiff(DateInterval.Day, dHSStart, DateNotNull(dbread3b, "SampleDate", Now)))
                                                    iMonth = DateNotNull(dbread3b, "SampleDate", Now).Month
                                                    If i >= 0 And i <= iCalendarDays + 1 Then
                                                        If iRow = 1 Then
                                                            iTotal = IntegerNotNull(dbread3b, sFlowDevice2, 0)
                                                            iTotalMoisture(i) += iTotal
                                                            iTotalHours(iMonth) += iTotal
                                                        ElseIf iRow = 0 Then 'wind
                                                            iTotal = IntegerNotNull(dbread3b, sFlowDevice2, 0)
                                                            If iTotalMoisture(i) < iTotal Then
                                                                iTotalMoisture(i) = iTotal
                                                            End If
                                                            If iTotalHours(iMonth) < iTotal Then
                                                                iTotalHours(iMonth) = iTotal
                                                            End If
                                                        ElseIf iRow = 4 Then
                                                            iCycleDateRec = CShort(i)
                                                            iTotal = IntegerNotNull(dbread3b, sFlowDevice2, 0)
                                                            iTotalMoisture(i) = iTotalMoisture(i) + iTotal
                                                            iCount(i) = iCount(i) + 1

                                                            iTotalHours(iMonth) = iTotalHours(iMonth) + iTotal
                                                            iMonthCount(iMonth) = iMonthCount(iMonth) + 1

                                                        ElseIf iRow = 2 Then 'waterflow
                                                            For iI = 0 To RTData.rtiZoneUbound
                                                                If rtiZoneArea(iI) = iArea Or iArea = 8 Then
                                                                    sValue = "a" & (EncodeDevice(rtsZoneDeviceCode(iI)) & "WaterFlow_______________").Substring(0, 16) & "N"
                                                                    iTotal = IntegerNotNull(dbread3b, sValue, 0)
                                                                    iTotalMoisture(i) += iTotal
                                                                    iTotalHours(iMonth) += iTotal
                                                                End If
                                                            Next
                                                        ElseIf iRow = 3 Then 'cum minutes
                                                            If iLastDate <> i Then
                                                                iLastDate = CShort(i)
                                                                iTotal = iTotal2 - iLastTotal
                                                                If iTotal < 0 Then iTotal = 0
                                                                ' Unlike the single-column case, the difference is
                                                                ' added to the day slot, so an area day holds the
                                                                ' sum over its zones.
                                                                iTotalMoisture(iCycleDateRec) = iTotal + iTotalMoisture(iCycleDateRec)
                                                                iTotalHours(iLastMonth) += iTotal
                                                                iLastMonth = CShort(iMonth)

                                                                iCycleDateRec = CShort(i)
                                                                iLastTotal = iTotal2
                                                                iTotal2 = IntegerNotNull(dbread3b, sFlowDevice2, 0)
                                                            Else
                                                                iTotal2 = IntegerNotNull(dbread3b, sFlowDevice2, 0)
                                                            End If
                                                        End If
                                                    Else
                                                        If rtbDebugLog Then
                                                            hsWritelog("dalraTo Debug", "CalendarASP Day from Database " & sZoneField & " out of range " & i & ", " & dbread3b("SampleDate").ToString())
                                                        End If
                                                    End If
                                                End While
                                            End Using
                                        End Using
                                        ' Flushes each zone's final day before the next zone's
                                        ' query begins.
                                        If iRow = 3 Then
                                            If iTotal2 > iLastTotal Then
                                                iTotal = iTotal2 - iLastTotal
                                                iTotalMoisture(iCycleDateRec) = iTotal + iTotalMoisture(iCycleDateRec)
                                                iTotalHours(iLastMonth) += iTotal
                                            End If
                                        End If
                                    Next

                                    If iRow = 4 Then
                                        For i = 0 To iCount.Length - 1
                                            If iCount(i) <> 0 Then
                                                If iCalendarMode = 4 Then
                                                    iTotalMoisture(i) = iTotalMoisture(i) * 100
                                                End If
                                                iTotalMoisture(i) = iTotalMoisture(i) / iCount(i)
                                            End If
                                        Next
                                        For iMonth = 0 To iMonthCount.Length - 1
                                            If iMonthCount(iMonth) <> 0 Then
                                                If iCalendarMode = 4 Then
                                                    iTotalHours(iMonth) = iTotalHours(iMonth) * 100
                                                End If
                                                iTotalHours(iMonth) = iTotalHours(iMonth) / iMonthCount(iMonth)
                                            End If
                                        Next
                                    End If
                                End If
                            End Using

                        ElseIf UseSQL Then
                            ' SQL Server version of the value aggregation, with the same per-row
                            ' rules and the same end-of-data flush and averaging.
                            Using dbconnMSb As New SqlClient.SqlConnection
                                dbconnMSb.ConnectionString = DBProvider & gTemperatureDatabase
                                dbconnMSb.Open()

                                ' Single-column query, for ordinary zones and sensors.
                                If SensorList Is Nothing Then
                                    bControlInfo = True
                                    Using dbcommMSb As New SqlClient.SqlCommand(sSQL, dbconnMSb)
                                        Using dbreadMSb As SqlClient.SqlDataReader = dbcommMSb.ExecuteReader
                                            While dbreadMSb.Read
                                                If bControlInfo Then
                                                    If iRow = 3 Then
                                                        iLastTotal = IntegerNotNull(dbreadMSb, sFlowDevice2, 0)
                                                        iTotal2 = iLastTotal
                                                        iCycleDateRec = CShort(DateDiff(DateInterval.Day, dHSStart, DateNotNull(dbreadMSb, "SampleDate", Now)))
                                                        iLastMonth = CShort(DateNotNull(dbreadMSb, "SampleDate", Now).Month)
                                                    End If
                                                End If
                                                bControlInfo = False
                                                i = CShort(DateDiff(DateInterval.Day, dHSStart, DateNotNull(dbreadMSb, "SampleDate", Now)))

                                                iMonth = CShort(DateNotNull(dbreadMSb, "SampleDate", Now).Month)
                                                If i >= 0 And i <= iCalendarDays + 1 Then
                                                    If iRow = 1 Then
                                                        iTotal = IntegerNotNull(dbreadMSb, sFlowDevice2, 0)
                                                        iTotalMoisture(i) += iTotal
                                                        iTotalHours(iMonth) += iTotal

                                                    ElseIf iRow = 0 Then 'wind
                                                        iTotal = IntegerNotNull(dbreadMSb, sFlowDevice2, 0)
                                                        If iTotalMoisture(i) < iTotal Then
                                                            iTotalMoisture(i) = iTotal
                                                        End If
                                                        If iTotalHours(iMonth) < iTotal Then
                                                            iTotalHours(iMonth) = iTotal
                                                        End If

                                                    ElseIf iRow = 4 Then
                                                        iCycleDateRec = CShort(i)
                                                        iTotal = IntegerNotNull(dbreadMSb, sFlowDevice2, 0)
                                                        iTotalMoisture(i) = iTotalMoisture(i) + iTotal
                                                        iCount(i) = iCount(i) + 1

                                                        iTotalHours(iMonth) = iTotalHours(iMonth) + iTotal
                                                        iMonthCount(iMonth) = iMonthCount(iMonth) + 1

                                                    ElseIf iRow = 2 Then 'waterflow
                                                        For iI = 0 To RTData.rtiZoneUbound
                                                            If rtiZoneArea(iI) = iArea Or iArea = 8 Then
                                                                sValue = "a" & (EncodeDevice(rtsZoneDeviceCode(iI)) & "WaterFlow_______________").Substring(0, 16) & "N"
                                                                iTotal = IntegerNotNull(dbreadMSb, sValue, 0)
                                                                iTotalMoisture(i) += iTotal
                                                                iTotalHours(iMonth) += iTotal
                                                            End If
                                                        Next
                                                    ElseIf iRow = 3 Then 'cum minutes

                                                        ' A day change credits the previous day with the
                                                        ' counter increase and starts tracking the new day.
                                                        If iLastDate <> i Then
                                                            iLastDate = CShort(i)
                                                            iTotal = iTotal2 - iLastTotal
                                                            If iTotal < 0 Then iTotal = 0
                                                            iTotalMoisture(iCycleDateRec) = iTotal
                                                            iTotalHours(iLastMonth) += iTotal
                                                            iLastMonth = CShort(iMonth)

                                                            iCycleDateRec = CShort(i)
                                                            iLastTotal = iTotal2
                                                            iTotal2 = IntegerNotNull(dbreadMSb, sFlowDevice2, 0)
                                                        Else
                                                            iTotal2 = IntegerNotNull(dbreadMSb, sFlowDevice2, 0)
                                                        End If
                                                    End If
                                                Else
                                                    If rtbDebugLog Then
                                                        hsWritelog("dalraTo Debug", "CalendarASP Day from Database " & sZoneField & " out of range " & i & ", " & dbreadMSb("SampleDate").ToString())
                                                    End If
                                                End If
                                            End While
                                        End Using
                                    End Using

                                    ' The final day's increase is credited after the reader
                                    ' closes.
                                    If iRow = 3 Then
                                        If iTotal2 > iLastTotal Then
                                            iTotal = iTotal2 - iLastTotal
                                            iTotalMoisture(iCycleDateRec) = iTotal
                                            iTotalHours(iLastMonth) += iTotal
                                        End If
                                    End If

                                    If iRow = 4 Then
                                        For i = 0 To iCount.Length - 1
                                            If iCount(i) <> 0 Then
                                                If iCalendarMode = 4 Then
                                                    iTotalMoisture(i) = iTotalMoisture(i) * 100
                                                End If
                                                iTotalMoisture(i) = iTotalMoisture(i) / iCount(i)
                                            End If
                                        Next
                                        For iMonth = 0 To iMonthCount.Length - 1
                                            If iMonthCount(iMonth) <> 0 Then
                                                If iCalendarMode = 4 Then
                                                    iTotalHours(iMonth) = iTotalHours(iMonth) * 100
                                                End If
                                                iTotalHours(iMonth) = iTotalHours(iMonth) / iMonthCount(iMonth)
                                            End If
                                        Next
                                    End If
                                Else
                                    ' Per-zone queries for areas on SQL Server, each built from
                                    ' the "~" template.
                                    sSQLTemplate = sSQL

                                    For Each sI As String In SensorList

                                        sFlowDevice2 = ("a" & sI & sFlowField & "_______________").Substring(0, 17) & "I"
                                        sSQL = Replace(sSQLTemplate, "~", sFlowDevice2)

                                        bControlInfo = True
                                        Using dbcommMS2b As New SqlClient.SqlCommand(sSQL, dbconnMSb)
                                            Using dbreadMS2b As SqlClient.SqlDataReader = dbcommMS2b.ExecuteReader
                                                While dbreadMS2b.Read
                                                    If bControlInfo Then
                                                        bControlInfo = False
                                                        If iRow = 3 Then
                                                            iLastTotal = IntegerNotNull(dbreadMS2b, sFlowDevice2, 0)
                                                            iTotal2 = iLastTotal
                                                            iCycleDateRec = CShort(DateDiff(DateInterval.Day, dHSStart, DateNotNull(dbreadMS2b, "SampleDate", Now)))
                                                            iLastMonth = CShort(DateNotNull(dbreadMS2b, "SampleDate", Now).Month)
                                                        End If
                                                    End If

                                                    i = CInt(DateDiff(DateInterval.Day, dHSStart, DateNotNull(dbreadMS2b, "SampleDate", Now)))
                                                    iMonth = DateNotNull(dbreadMS2b, "SampleDate", Now).Month
                                                    If i >= 0 And i <= iCalendarDays + 1 Then
                                                        If iRow = 1 Then
                                                            iTotal = IntegerNotNull(dbreadMS2b, sFlowDevice2, 0)
                                                            iTotalMoisture(i) += iTotal
                                                            iTotalHours(iMonth) += iTotal
                                                        ElseIf iRow = 0 Then 'wind
                                                            iTotal = IntegerNotNull(dbreadMS2b, sFlowDevice2, 0)
                                                            If iTotalMoisture(i) < iTotal Then
                                                                iTotalMoisture(i) = iTotal
                                                            End If
                                                            If iTotalHours(iMonth) < iTotal Then
                                                                iTotalHours(iMonth) = iTotal
                                                            End If
                                                        ElseIf iRow = 4 Then
                                                            iCycleDateRec = CShort(i)
                                                            iTotal = IntegerNotNull(dbreadMS2b, sFlowDevice2, 0)
                                                            iTotalMoisture(i) = iTotalMoisture(i) + iTotal
                                                            iCount(i) = iCount(i) + 1

                                                            iTotalHours(iMonth) = iTotalHours(iMonth) + iTotal
                                                            iMonthCount(iMonth) = iMonthCount(iMonth) + 1

                                                        ElseIf iRow = 2 Then 'waterflow
                                                            For iI = 0 To RTData.rtiZoneUbound
                                                                If rtiZoneArea(iI) = iArea Or iArea = 8 Then
                                                                    sValue = "a" & (EncodeDevice(rtsZoneDeviceCode(iI)) & "WaterFlow_______________").Substring(0, 16) & "N"
                                                                    iTotal = IntegerNotNull(dbreadMS2b, sValue, 0)
                                                                    iTotalMoisture(i) += iTotal
                                                                    iTotalHours(iMonth) += iTotal
                                                                End If
                                                            Next
                                                        ElseIf iRow = 3 Then 'cum minutes

                                                            If iLastDate <> i Then
                                                                iLastDate = CShort(i)
                                                                iTotal = iTotal2 - iLastTotal
                                                                If iTotal < 0 Then iTotal = 0
                                                                ' Per-zone differences accumulate into the shared
                                                                ' day slot.
                                                                iTotalMoisture(iCycleDateRec) = iTotal + iTotalMoisture(iCycleDateRec)
                                                                iTotalHours(iLastMonth) += iTotal
                                                                iLastMonth = CShort(iMonth)

                                                                iCycleDateRec = CShort(i)
                                                                iLastTotal = iTotal2
                                                                iTotal2 = IntegerNotNull(dbreadMS2b, sFlowDevice2, 0)
                                                            Else
                                                                iTotal2 = IntegerNotNull(dbreadMS2b, sFlowDevice2, 0)
                                                            End If

                                                        End If
                                                    Else
                                                        If rtbDebugLog Then
                                                            hsWritelog("dalraTo Debug", "CalendarASP Day from Database " & sZoneField & " out of range " & i & ", " & dbreadMS2b("SampleDate").ToString())
                                                        End If
                                                    End If
                                                End While
                                            End Using
                                        End Using

                                        If iRow = 3 Then
                                            If iTotal2 > iLastTotal Then
                                                iTotal = iTotal2 - iLastTotal
                                                iTotalMoisture(iCycleDateRec) = iTotal + iTotalMoisture(iCycleDateRec)
                                                iTotalHours(iLastMonth) += iTotal
                                            End If
                                        End If
                                    Next

                                    If iRow = 4 Then
                                        For i = 0 To iCount.Length - 1
                                            If iCount(i) <> 0 Then
                                                If iCalendarMode = 4 Then
                                                    iTotalMoisture(i) = iTotalMoisture(i) * 100
                                                End If
                                                iTotalMoisture(i) = iTotalMoisture(i) / iCount(i)
                                            End If
                                        Next
                                        For iMonth = 0 To iMonthCount.Length - 1
                                            If iMonthCount(iMonth) <> 0 Then
                                                If iCalendarMode = 4 Then
                                                    iTotalHours(iMonth) = iTotalHours(iMonth) * 100
                                                End If
                                                iTotalHours(iMonth) = iTotalHours(iMonth) / iMonthCount(iMonth)
                                            End If
                                        Next
                                    End If
                                End If
                            End Using

                        ElseIf UseMySQL Then
                            ' MySQL version of the value aggregation.
                            Using dbconnMyb As New MySql.Data.MySqlClient.MySqlConnection
                                dbconnMyb.ConnectionString = DBProvider & gTemperatureDatabase
                                dbconnMyb.Open()

                                If SensorList Is Nothing Then
                                    bControlInfo = True
                                    Using dbcommMyb As New MySql.Data.MySqlClient.MySqlCommand(sSQL, dbconnMyb)
                                        Using dbreadMyb As MySql.Data.MySqlClient.MySqlDataReader = dbcommMyb.ExecuteReader
                                            While dbreadMyb.Read
                                                If bControlInfo Then
                                                    If iRow = 3 Then
                                                        iLastTotal = IntegerNotNull(dbreadMyb, sFlowDevice2, 0)
                                                        iTotal2 = iLastTotal
                                                        iCycleDateRec = CShort(DateDiff(DateInterval.Day, dHSStart, DateNotNull(dbreadMyb, "SampleDate", Now)))
                                                        iLastMonth = CShort(DateNotNull(dbreadMyb, "SampleDate", Now).Month)
                                                    End If
                                                End If
                                                bControlInfo = False
                                                i = CShort(DateDiff(DateInterval.Day, dHSStart, DateNotNull(dbreadMyb, "SampleDate", Now)))

                                                iMonth = CShort(DateNotNull(dbreadMyb, "SampleDate", Now).Month)
                                                If i >= 0 And i <= iCalendarDays + 1 Then
                                                    If iRow = 1 Then
                                                        iTotal = IntegerNotNull(dbreadMyb, sFlowDevice2, 0)
                                                        iTotalMoisture(i) += iTotal
                                                        iTotalHours(iMonth) += iTotal

                                                    ElseIf iRow = 0 Then 'wind
                                                        iTotal = IntegerNotNull(dbreadMyb, sFlowDevice2, 0)
                                                        If iTotalMoisture(i) < iTotal Then
                                                            iTotalMoisture(i) = iTotal
                                                        End If
                                                        If iTotalHours(iMonth) < iTotal Then
                                                            iTotalHours(iMonth) = iTotal
                                                        End If

                                                    ElseIf iRow = 4 Then
                                                        iCycleDateRec = CShort(i)
                                                        iTotal = IntegerNotNull(dbreadMyb, sFlowDevice2, 0)
                                                        iTotalMoisture(i) = iTotalMoisture(i) + iTotal
                                                        iCount(i) = iCount(i) + 1

                                                        iTotalHours(iMonth) = iTotalHours(iMonth) + iTotal
                                                        iMonthCount(iMonth) = iMonthCount(iMonth) + 1

                                                    ElseIf iRow = 2 Then 'waterflow
                                                        For iI = 0 To RTData.rtiZoneUbound
                                                            If rtiZoneArea(iI) = iArea Or iArea = 8 Then
                                                                sValue = "a" & (EncodeDevice(rtsZoneDeviceCode(iI)) & "WaterFlow_______________").Substring(0, 16) & "N"
                                                                iTotal = IntegerNotNull(dbreadMyb, sValue, 0)
                                                                iTotalMoisture(i) += iTotal
                                                                iTotalHours(iMonth) += iTotal
                                                            End If
                                                        Next
                                                    ElseIf iRow = 3 Then 'cum minutes
                                                        ' Counter differencing as in the other providers. A
                                                        ' counter that went down credits zero.
                                                        If iLastDate <> i Then
                                                            iLastDate = CShort(i)
                                                            iTotal = iTotal2 - iLastTotal
                                                            If iTotal < 0 Then iTotal = 0
                                                            iTotalMoisture(iCycleDateRec) = iTotal
                                                            iTotalHours(iLastMonth) += iTotal
                                                            iLastMonth = CShort(iMonth)

                                                            iCycleDateRec = CShort(i)
                                                            iLastTotal = iTotal2
                                                            iTotal2 = IntegerNotNull(dbreadMyb, sFlowDevice2, 0)
                                                        Else
                                                            iTotal2 = IntegerNotNull(dbreadMyb, sFlowDevice2, 0)
                                                        End If
                                                    End If
                                                Else
                                                    If rtbDebugLog Then
                                                        hsWritelog("dalraTo Debug", "CalendarASP Day from Database " & sZoneField & " out of range " & i & ", " & dbreadMyb("SampleDate").ToString())
                                                    End If
                                                End If
                                            End While
                                        End Using
                                    End Using

                                    ' Credit for the last day, applied only when the counter rose.
                                    If iRow = 3 Then
                                        If iTotal2 > iLastTotal Then
                                            iTotal = iTotal2 - iLastTotal
                                            iTotalMoisture(iCycleDateRec) = iTotal
                                            iTotalHours(iLastMonth) += iTotal
                                        End If
                                    End If

                                    If iRow = 4 Then
                                        For i = 0 To iCount.Length - 1
                                            If iCount(i) <> 0 Then
                                                If iCalendarMode = 4 Then
                                                    iTotalMoisture(i) = iTotalMoisture(i) * 100
                                                End If
                                                iTotalMoisture(i) = iTotalMoisture(i) / iCount(i)
                                            End If
                                        Next
                                        For iMonth = 0 To iMonthCount.Length - 1
                                            If iMonthCount(iMonth) <> 0 Then
                                                If iCalendarMode = 4 Then
                                                    iTotalHours(iMonth) = iTotalHours(iMonth) * 100
                                                End If
                                                iTotalHours(iMonth) = iTotalHours(iMonth) / iMonthCount(iMonth)
                                            End If
                                        Next
                                    End If
                                Else

                                    ' Template reuse for each zone in the area on MySQL.
                                    sSQLTemplate = sSQL

                                    For Each sI As String In SensorList

                                        sFlowDevice2 = ("a" & sI & sFlowField & "_______________").Substring(0, 17) & "I"
                                        sSQL = Replace(sSQLTemplate, "~", sFlowDevice2)

                                        bControlInfo = True
                                        Using dbcommMy2b As New MySql.Data.MySqlClient.MySqlCommand(sSQL, dbconnMyb)
                                            Using dbreadMy2b As MySql.Data.MySqlClient.MySqlDataReader = dbcommMy2b.ExecuteReader
                                                While dbreadMy2b.Read
                                                    If bControlInfo Then
                                                        bControlInfo = False
                                                        If iRow = 3 Then
                                                            iLastTotal = IntegerNotNull(dbreadMy2b, sFlowDevice2, 0)
                                                            iTotal2 = iLastTotal
                                                            iCycleDateRec = CShort(DateDiff(DateInterval.Day, dHSStart, DateNotNull(dbreadMy2b, "SampleDate", Now)))
                                                            iLastMonth = CShort(DateNotNull(dbreadMy2b, "SampleDate", Now).Month)
                                                        End If
                                                    End If

                                                    i = CInt(DateDiff(DateInterval.Day, dHSStart, DateNotNull(dbreadMy2b, "SampleDate", Now)))
                                                    iMonth = DateNotNull(dbreadMy2b, "SampleDate", Now).Month
                                                    If i >= 0 And i <= iCalendarDays + 1 Then
                                                        If iRow = 1 Then
                                                            iTotal = IntegerNotNull(dbreadMy2b, sFlowDevice2, 0)
                                                            iTotalMoisture(i) += iTotal
                                                            iTotalHours(iMonth) += iTotal
                                                        ElseIf iRow = 0 Then 'wind
                                                            iTotal = IntegerNotNull(dbreadMy2b, sFlowDevice2, 0)
                                                            If iTotalMoisture(i) < iTotal Then
                                                                iTotalMoisture(i) = iTotal
                                                            End If
                                                            If iTotalHours(iMonth) < iTotal Then
                                                                iTotalHours(iMonth) = iTotal
                                                            End If
                                                        ElseIf iRow = 4 Then
                                                            iCycleDateRec = CShort(i)
                                                            iTotal = IntegerNotNull(dbreadMy2b, sFlowDevice2, 0)
                                                            iTotalMoisture(i) = iTotalMoisture(i) + iTotal
                                                            iCount(i) = iCount(i) + 1

                                                            iTotalHours(iMonth) = iTotalHours(iMonth) + iTotal
                                                            iMonthCount(iMonth) = iMonthCount(iMonth) + 1

                                                        ElseIf iRow = 2 Then 'waterflow
                                                            For iI = 0 To RTData.rtiZoneUbound
                                                                If rtiZoneArea(iI) = iArea Or iArea = 8 Then
                                                                    sValue = "a" & (EncodeDevice(rtsZoneDeviceCode(iI)) & "WaterFlow_______________").Substring(0, 16) & "N"
                                                                    iTotal = IntegerNotNull(dbreadMy2b, sValue, 0)
                                                                    iTotalMoisture(i) += iTotal
                                                                    iTotalHours(iMonth) += iTotal
                                                                End If
                                                            Next
                                                        ElseIf iRow = 3 Then 'cum minutes
                                                            If iLastDate <> i Then
                                                                iLastDate = CShort(i)
                                                                iTotal = iTotal2 - iLastTotal
                                                                If iTotal < 0 Then iTotal = 0
                                                                ' Area days sum the run-time differences of every
                                                                ' zone.
                                                                iTotalMoisture(iCycleDateRec) = iTotal + iTotalMoisture(iCycleDateRec)
                                                                iTotalHours(iLastMonth) += iTotal
                                                                iLastMonth = CShort(iMonth)

                                                                iCycleDateRec = CShort(i)
                                                                iLastTotal = iTotal2
                                                                iTotal2 = IntegerNotNull(dbreadMy2b, sFlowDevice2, 0)
                                                            Else
                                                                iTotal2 = IntegerNotNull(dbreadMy2b, sFlowDevice2, 0)
                                                            End If
                                                        End If
                                                    Else
                                                        If rtbDebugLog Then
                                                            hsWritelog("dalraTo Debug", "CalendarASP Day from Database " & sZoneField & " out of range " & i & ", " & dbreadMy2b("SampleDate").ToString())
                                                        End If
                                                    End If
                                                End While
                                            End Using
                                        End Using
                                        If iRow = 3 Then
                                            If iTotal2 > iLastTotal Then
                                                iTotal = iTotal2 - iLastTotal
                                                iTotalMoisture(iCycleDateRec) = iTotal + iTotalMoisture(iCycleDateRec)
                                                iTotalHours(iLastMonth) += iTotal
                                            End If
                                        End If
                                    Next

                                    If iRow = 4 Then
                                        For i = 0 To iCount.Length - 1
                                            If iCount(i) <> 0 Then
                                                If iCalendarMode = 4 Then
                                                    iTotalMoisture(i) = iTotalMoisture(i) * 100
                                                End If
                                                iTotalMoisture(i) = iTotalMoisture(i) / iCount(i)
                                            End If
                                        Next
                                        For iMonth = 0 To iMonthCount.Length - 1
                                            If iMonthCount(iMonth) <> 0 Then
                                                If iCalendarMode = 4 Then
                                                    iTotalHours(iMonth) = iTotalHours(iMonth) * 100
                                                End If
                                                iTotalHours(iMonth) = iTotalHours(iMonth) / iMonthCount(iMonth)
                                            End If
                                        Next
                                    End If

                                End If
                            End Using

                        Else
                            ' OleDb version of the value aggregation.
                            Using dbconnOLb As New OleDb.OleDbConnection
                                dbconnOLb.ConnectionString = DBProvider & gTemperatureDatabase
                                dbconnOLb.Open()

                                If SensorList Is Nothing Then
                                    bControlInfo = True
                                    Using dbcommOLb As New OleDb.OleDbCommand(sSQL, dbconnOLb)
                                        Using dbreadOLb As OleDb.OleDbDataReader = dbcommOLb.ExecuteReader
                                            While dbreadOLb.Read
                                                If bControlInfo Then
                                                    If iRow = 3 Then
                                                        iLastTotal = IntegerNotNull(dbreadOLb, sFlowDevice2, 0)
                                                        iTotal2 = iLastTotal
                                                        iCycleDateRec = CShort(DateDiff(DateInterval.Day, dHSStart, DateNotNull(dbreadOLb, "SampleDate", Now)))
                                                        iLastMonth = CShort(DateNotNull(dbreadOLb, "SampleDate", Now).Month)
                                                    End If
                                                End If
                                                bControlInfo = False
                                                i = CShort(DateDiff(DateInterval.Day, dHSStart, DateNotNull(dbreadOLb, "SampleDate", Now)))

                                                iMonth = CShort(DateNotNull(dbreadOLb, "SampleDate", Now).Month)
                                                If i >= 0 And i <= iCalendarDays + 1 Then
                                                    If iRow = 1 Then
                                                        iTotal = IntegerNotNull(dbreadOLb, sFlowDevice2, 0)
                                                        iTotalMoisture(i) += iTotal
                                                        iTotalHours(iMonth) += iTotal

                                                    ElseIf iRow = 0 Then 'wind
                                                        iTotal = IntegerNotNull(dbreadOLb, sFlowDevice2, 0)
                                                        If iTotalMoisture(i) < iTotal Then
                                                            iTotalMoisture(i) = iTotal
                                                        End If
                                                        If iTotalHours(iMonth) < iTotal Then
                                                            iTotalHours(iMonth) = iTotal
                                                        End If

                                                    ElseIf iRow = 4 Then
                                                        iCycleDateRec = CShort(i)
                                                        iTotal = IntegerNotNull(dbreadOLb, sFlowDevice2, 0)
                                                        iTotalMoisture(i) = iTotalMoisture(i) + iTotal
                                                        iCount(i) = iCount(i) + 1

                                                        iTotalHours(iMonth) = iTotalHours(iMonth) + iTotal
                                                        iMonthCount(iMonth) = iMonthCount(iMonth) + 1

                                                    ElseIf iRow = 2 Then 'waterflow
                                                        For iI = 0 To RTData.rtiZoneUbound
                                                            If rtiZoneArea(iI) = iArea Or iArea = 8 Then
                                                                sValue = "a" & (EncodeDevice(rtsZoneDeviceCode(iI)) & "WaterFlow_______________").Substring(0, 16) & "N"
                                                                iTotal = IntegerNotNull(dbreadOLb, sValue, 0)
                                                                iTotalMoisture(i) += iTotal
                                                                iTotalHours(iMonth) += iTotal
                                                            End If
                                                        Next
                                                    ElseIf iRow = 3 Then 'cum minutes

                                                        ' Cumulative handling: a new day index closes out
                                                        ' the previous day.
                                                        If iLastDate <> i Then
                                                            iLastDate = CShort(i)
                                                            iTotal = iTotal2 - iLastTotal
                                                            If iTotal < 0 Then iTotal = 0
                                                            iTotalMoisture(iCycleDateRec) = iTotal
                                                            iTotalHours(iLastMonth) += iTotal
                                                            iLastMonth = CShort(iMonth)

                                                            iCycleDateRec = CShort(i)
                                                            iLastTotal = iTotal2
                                                            iTotal2 = IntegerNotNull(dbreadOLb, sFlowDevice2, 0)
                                                        Else
                                                            iTotal2 = IntegerNotNull(dbreadOLb, sFlowDevice2, 0)
                                                        End If
                                                    End If
                                                Else
                                                    If rtbDebugLog Then
                                                        hsWritelog("dalraTo Debug", "CalendarASP Day from Database " & sZoneField & " out of range " & i & ", " & dbreadOLb("SampleDate").ToString())
                                                    End If
                                                End If
                                            End While
                                        End Using
                                    End Using

                                    ' The last day is credited once all rows are read.
                                    If iRow = 3 Then
                                        If iTotal2 > iLastTotal Then
                                            iTotal = iTotal2 - iLastTotal
                                            iTotalMoisture(iCycleDateRec) = iTotal
                                            iTotalHours(iLastMonth) += iTotal
                                        End If
                                    End If

                                    If iRow = 4 Then
                                        For i = 0 To iCount.Length - 1
                                            If iCount(i) <> 0 Then
                                                If iCalendarMode = 4 Then
                                                    iTotalMoisture(i) = iTotalMoisture(i) * 100
                                                End If
                                                iTotalMoisture(i) = iTotalMoisture(i) / iCount(i)
                                            End If
                                        Next
                                        For iMonth = 0 To iMonthCount.Length - 1
                                            If iMonthCount(iMonth) <> 0 Then
                                                If iCalendarMode = 4 Then
                                                    iTotalHours(iMonth) = iTotalHours(iMonth) * 100
                                                End If
                                                iTotalHours(iMonth) = iTotalHours(iMonth) / iMonthCount(iMonth)
                                            End If
                                        Next
                                    End If
                                Else
                                    ' Per-zone queries for areas through OleDb.
                                    sSQLTemplate = sSQL

                                    For Each sI As String In SensorList

                                        sFlowDevice2 = ("a" & sI & sFlowField & "_______________").Substring(0, 17) & "I"
                                        sSQL = Replace(sSQLTemplate, "~", sFlowDevice2)
                                        bControlInfo = True
                                        Using dbcommOL2b As New OleDb.OleDbCommand(sSQL, dbconnOLb)
                                            Using dbreadOL2b As OleDb.OleDbDataReader = dbcommOL2b.ExecuteReader
                                                While dbreadOL2b.Read
                                                    If bControlInfo Then
                                                        bControlInfo = False
                                                        If iRow = 3 Then
                                                            iLastTotal = IntegerNotNull(dbreadOL2b, sFlowDevice2, 0)
                                                            iTotal2 = iLastTotal
                                                            iCycleDateRec = CShort(DateDiff(DateInterval.Day, dHSStart, DateNotNull(dbreadOL2b, "SampleDate", Now)))
                                                            iLastMonth = CShort(DateNotNull(dbreadOL2b, "SampleDate", Now).Month)
                                                        End If
                                                    End If

                                                    i = CInt(DateDiff(DateInterval.Day, dHSStart, DateNotNull(dbreadOL2b, "SampleDate", Now)))
                                                    iMonth = DateNotNull(dbreadOL2b, "SampleDate", Now).Month
                                                    If i >= 0 And i <= iCalendarDays + 1 Then
                                                        If iRow = 1 Then
                                                            iTotal = IntegerNotNull(dbreadOL2b, sFlowDevice2, 0)
                                                            iTotalMoisture(i) += iTotal
                                                            iTotalHours(iMonth) += iTotal
                                                        ElseIf iRow = 0 Then 'wind
                                                            iTotal = IntegerNotNull(dbreadOL2b, sFlowDevice2, 0)
                                                            If iTotalMoisture(i) < iTotal Then
                                                                iTotalMoisture(i) = iTotal
                                                            End If
                                                            If iTotalHours(iMonth) < iTotal Then
                                                                iTotalHours(iMonth) = iTotal
                                                            End If
                                                        ElseIf iRow = 4 Then
                                                            iCycleDateRec = CShort(i)
                                                            iTotal = IntegerNotNull(dbreadOL2b, sFlowDevice2, 0)
                                                            iTotalMoisture(i) = iTotalMoisture(i) + iTotal
                                                            iCount(i) = iCount(i) + 1

                                                            iTotalHours(iMonth) = iTotalHours(iMonth) + iTotal
                                                            iMonthCount(iMonth) = iMonthCount(iMonth) + 1

                                                        ElseIf iRow = 2 Then 'waterflow
                                                            For iI = 0 To RTData.rtiZoneUbound
                                                                If rtiZoneArea(iI) = iArea Or iArea = 8 Then
                                                                    sValue = "a" & (EncodeDevice(rtsZoneDeviceCode(iI)) & "WaterFlow_______________").Substring(0, 16) & "N"
                                                                    iTotal = IntegerNotNull(dbreadOL2b, sValue, 0)
                                                                    iTotalMoisture(i) += iTotal
                                                                    iTotalHours(iMonth) += iTotal
                                                                End If
                                                            Next
                                                        ElseIf iRow = 3 Then 'cum minutes

                                                            If iLastDate <> i Then
                                                                iLastDate = CShort(i)
                                                                iTotal = iTotal2 - iLastTotal
                                                                If iTotal < 0 Then iTotal = 0
                                                                ' The zone's daily increase is added to any amount
                                                                ' already credited by earlier zones.
                                                                iTotalMoisture(iCycleDateRec) = iTotal + iTotalMoisture(iCycleDateRec)
                                                                iTotalHours(iLastMonth) += iTotal
                                                                iLastMonth = CShort(iMonth)

                                                                iCycleDateRec = CShort(i)
                                                                iLastTotal = iTotal2
                                                                iTotal2 = IntegerNotNull(dbreadOL2b, sFlowDevice2, 0)
                                                            Else
                                                                iTotal2 = IntegerNotNull(dbreadOL2b, sFlowDevice2, 0)
                                                            End If
                                                        End If
                                                    Else
                                                        If rtbDebugLog Then
                                                            hsWritelog("dalraTo Debug", "CalendarASP Day from Database " & sZoneField & " out of range " & i & ", " & dbreadOL2b("SampleDate").ToString())
                                                        End If
                                                    End If
                                                End While
                                            End Using
                                        End Using
                                        If iRow = 3 Then
                                            If iTotal2 > iLastTotal Then
                                                iTotal = iTotal2 - iLastTotal
                                                iTotalMoisture(iCycleDateRec) = iTotal + iTotalMoisture(iCycleDateRec)
                                                iTotalHours(iLastMonth) += iTotal
                                            End If
                                        End If
                                    Next

                                    If iRow = 4 Then
                                        For i = 0 To iCount.Length - 1
                                            If iCount(i) <> 0 Then
                                                If iCalendarMode = 4 Then
                                                    iTotalMoisture(i) = iTotalMoisture(i) * 100
                                                End If
                                                iTotalMoisture(i) = iTotalMoisture(i) / iCount(i)
                                            End If
                                        Next
                                        For iMonth = 0 To iMonthCount.Length - 1
                                            If iMonthCount(iMonth) <> 0 Then
                                                If iCalendarMode = 4 Then
                                                    iTotalHours(iMonth) = iTotalHours(iMonth) * 100
                                                End If
                                                iTotalHours(iMonth) = iTotalHours(iMonth) / iMonthCount(iMonth)
                                            End If
                                        Next
                                    End If
                                End If
                            End Using

                        End If
                    End If

                End If

                ' The weekly title drops the word "Calendar". For example, "Weekly Zone 5 Run Time
                ' Calendar" loses its last word.
                If bWeeklySummary Then
                    sName = Replace(sName, "Calendar", "")
                End If

            End If

            ' All markup is appended to a FastString, and its Value becomes the result.
            Using lCalendarASP As FastString = New FastString()
                With lCalendarASP
                    If bFullPage Then
                        .Add("<html><head>")
                        .Add("<title>")

                        .Add(sName)

                        ' The title is followed by a long run of non-breaking space entities.
                        .Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
                        .Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
                        .Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
                        .Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
                        .Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
                        .Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
                        .Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
                        .Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
                        .Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
                        .Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
                        .Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
                        .Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
                        .Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
                        .Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
                        .Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
                        .Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
                        .Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
                        .Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
                        .Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
                        .Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
                        .Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
                        .Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")

                        ' Full pages link the configured stylesheet and send no-cache headers so
                        ' the grid is rebuilt on every visit.
                        .Add("</title><link rel=""stylesheet"" type=""text/css"" href=""/" & styleSheet & " "">")
                        .Add("<meta HTTP-EQUIV=""EXPIRES"" CONTENT=""0""><meta HTTP-EQUIV=""Pragma"" CONTENT=""no-cache"">")

                    End If
                    ' The popup scripts and the page body tag are emitted only outside the basic
                    ' version.
                    If Not rtiVersion = 0 Then

                        ' popup opens a day detail window and popupA opens the Annual view. The
                        ' weekly summary has no day links, so both are skipped there.
                        If Not bWeeklySummary Then
                            .Add("<SCRIPT LANGUAGE=""JavaScript"">" & vbCrLf)
                            .Add("function popup(url){" & vbCrLf)

                            ' When a browser position is known, the popup opens 40 pixels right of
                            ' and below it.
                            If gBrowserX <> "" And gBrowserY <> "" Then
                                sWindowPos = ",left=" & CStr(Val(gBrowserX) + 40) & ",top=" & CStr(Val(gBrowserY) + 40)
                            Else
                                sWindowPos = ""
                            End If

                            .Add("  settings=""toolbar=no,location=no,directories=no,status=no,menubar=no,scrollbars=no,resizable=yes" & sWindowPos & ",width=250,height=580"";" & vbCrLf)

                            ' Outside the TCP server and HS3 setups, the script replaces the
                            ' leading "/" of each link with an absolute prefix built from the
                            ' server address and port. The page name then becomes the Page query
                            ' value of the dalraTo page.
                            If Not (bTCPServer Or HS3) Then
                                saryValue = GetServerIP(oRequest)
                                sDirectory = "http://" & saryValue(0) & ":" & saryValue(1) & "/dalraTo/dalraTo.asp?Page="

                                .Add("rExp = new RegExp(""^/"");" & vbCrLf)
                                .Add("surl = new String(""" & sDirectory & """);" & vbCrLf)

                                .Add("urlhs = url.replace(rExp,surl);" & vbCrLf)

                                .Add("  MyNewWindow=window.open(urlhs,""Detail"",settings);}" & vbCrLf)
                            Else
                                .Add("  MyNewWindow=window.open(url,""Detail"",settings);}" & vbCrLf)
                            End If

                            .Add("</script>")

                            ' popupA opens the Annual window, which is larger when bFlash is set.
                            .Add("<SCRIPT LANGUAGE=""JavaScript"">" & vbCrLf)
                            .Add("function popupA(url){" & vbCrLf)
                            If bFlash Then
                                .Add("  settings=""toolbar=no,location=no,directories=no,status=no,menubar=no,scrollbars=no,resizable=yes,width=550,height=450"";" & vbCrLf)
                            Else
                                .Add("  settings=""toolbar=no,location=no,directories=no,status=no,menubar=no,scrollbars=no,resizable=yes,width=500,height=400"";" & vbCrLf)
                            End If
                            If Not (bTCPServer Or HS3) Then
                                saryValue = GetServerIP(oRequest)
                                sDirectory = "http://" & saryValue(0) & ":" & saryValue(1) & "/dalraTo/dalraTo.asp?Page="

                                .Add("rExp = new RegExp(""^/"");" & vbCrLf)
                                .Add("surl = new String(""" & sDirectory & """);" & vbCrLf)

                                .Add("urlhs = url.replace(rExp,surl);" & vbCrLf)

                                .Add("  MyNewWindow=window.open(urlhs,""Annual"",settings);}" & vbCrLf)
                            Else
                                .Add("  MyNewWindow=window.open(url,""Annual"",settings);}" & vbCrLf)
                            End If

                            .Add("</Script>")

                        End If
                        If bFullPage Then
                            .Add("</head><body  style="" background-color: " & bca & "; "">")
                        End If
                    End If
                    .Add("<div><center><small>")

                    ' Tracks the month currently being drawn. -1 means no month has been opened
                    ' yet, which suppresses padding before the first month.
                    iCurDay = -1

                    .Add("<form name='control' method='post'>")

                    If bWeeklySummary Then

                        ' The chart year comes from the ini file. Anything outside 0 to -4 falls
                        ' back to the current year.
                        dChartYearSelected = CShort(Val(hs.GetIniSetting("CALENDAR", "ChartYear", "0", "dalraTo.ini")))

                        If dChartYearSelected > 0 Or dChartYearSelected < -4 Then
                            dChartYearSelected = 0
                        End If

                        iChartYear = dChartYearSelected

                        ' The weekly chart markup comes entirely from WeekGraph, driven by the
                        ' table, column, aggregation, heading, area and field chosen above.
                        .Add(WeekGraph(sFlowDevice, sZoneField, iRow, sBG, iArea, sFlowField, iCalendarMode))

                        .Add("<form id='control' name='control' method='post' action='/calendar" & sDevice & "'>")
                        .Add("<input type='hidden' name='clientinput' value='yes'>")
                        .Add("<input type='hidden' name='calendarmode' value='" & iCalendarMode & "'>")

                        .Add("<input type='hidden' name='page' value='calendar" & sDevice & "'>")

                        .Add("<br><center><font color='white'>")

                        'Year
                        For iChartYear = -4 To 0
                            ' Shows one radio button per year from four years back to the current
                            ' year. Each button submits the form with its offset (-4 to 0), and
                            ' the stored offset is pre-checked.
                            .Add(Now.Year + iChartYear)

                            If dChartYearSelected = iChartYear Then
                                sValue = "checked"
                            Else
                                sValue = ""
                            End If

                            .Add("<input type='radio' name='chartyear' value='" & iChartYear & "' " & sValue & " onclick='javascript:control.submit();'>&nbsp;&nbsp;&nbsp;")

                        Next
                        .Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;<input type='button' name='Close' value='Close' onclick='javascript:window.close();'></font></center></form>")

                    Else

                        If bFullPage Then
                            .Add("<table border='3' frame='box'>")
                        Else
                            .Add("<table vspace='0' border='2' cellspacing='1' bordercolor='#FFFFFF' bordercolordark='#FFFFFF' bordercolorlight='#FFFFFF' frame='box'>")
                        End If

                        ' Column indexes of the next-run cell and of the last cell drawn. With
                        ' iCalendarDays = 30 and a run in 3 days they are 33 and 37.
                        iMinSecondaryCol = iCalendarDays + iMinSecondaryRow

                        iMaxSecondaryCol = iCalendarDays + iMaxSecondaryRow

                        ' The month header label follows the aggregation: maximum for iRow 0,
                        ' average for iRow 4, total otherwise.
                        If iRow = 0 Then
                            sAverage = "Maximum = "
                        ElseIf iRow = 4 Then
                            sAverage = "Average = "
                        Else
                            sAverage = "Total = "
                        End If

                        ' Draws one cell per day from dHSStart through iMaxSecondaryCol, so 38
                        ' cells when iCalendarDays is 30.
                        For i = 0 To iMaxSecondaryCol
                            dDate = DateAdd(DateInterval.Day, i, dHSStart)

                            ' A new month closes the previous one and starts a header row with the
                            ' month name, then a row of day names, then grey padding up to the
                            ' month's first weekday.
                            If iCurDay <> dDate.Month Then

                                ' Fills the rest of the last week with grey. A month ending on
                                ' Tuesday (3) adds a 4-column cell, and one ending on Saturday
                                ' adds none.
                                If iCurDay <> -1 And iCurDayOfWeek <> 7 Then
                                    .Add("<td bgcolor='#C0C0C0' colspan='" & (7 - iCurDayOfWeek) & "'>&nbsp;</td>")
                                End If
                                iCurDay = dDate.Month

                                .Add("</tr><tr>")

                                ' The month figure is shown only for value calendars and Rain8
                                ' devices. It is scaled and rounded like the day values.
                                If bRain8 Or iCalendarMode <> 0 Then
                                    sValue = "&nbsp;" & sAverage & CStr(Math.Round((CDbl(iTotalHours(iCurDay))) / iMultiplier, iRound))
                                Else
                                    sValue = ""
                                End If

                                .Add(HTMLIncludes.FormatCell(sMonths(iCurDay - 1) & sValue, "calendarheader", "7", "Center"))
                                .Add("</tr><tr>")

                                For iIndex = 0 To 6
                                    .Add(HTMLIncludes.FormatCell(sSpace & sDays(iIndex) & sSpace, TABLEROWEVEN, "1", "Center"))
                                Next

                                .Add("</tr><tr>")
                                ' Weekday returns 1 for Sunday. A month starting on Wednesday (4)
                                ' gets a 3-column grey cell before its first day.
                                iCurDayOfWeek = Weekday(dDate)
                                If iCurDayOfWeek <> 1 Then
                                    .Add("<td bgcolor='#C0C0C0' colspan='" & iCurDayOfWeek - 1 & "'>&nbsp;</td>")
                                End If
                            Else
                                ' After a Saturday cell a new table row starts with Sunday.
                                If iCurDayOfWeek = 7 And i > 0 Then
                                    iCurDayOfWeek = 1
                                    .Add("</tr><tr>")
                                Else
                                    iCurDayOfWeek = iCurDayOfWeek + 1
                                End If
                            End If

                            '*** show rainperiod forecast icons
                            If (bRain8Multi Or Not bRain8) And iCalendarMode = 0 Then

                                ' Status codes: 0 no run, 1 no run with rain, 2 past run, 3 past
                                ' run with rain, 4 next run more than five days away, 5 next run
                                ' within the forecast days, 6 other forecast day, 7 next run
                                ' today, 8 next run today with rain. The basic version always
                                ' draws 0.
                                If rtiVersion = 0 Then 'Basic
                                    sDayStatus = 0

                                Else
                                    If i = iMinSecondaryCol Then

                                        ' The next-run cell becomes 4 when it is six or seven days
                                        ' out and 7 when it is today. Otherwise it is 5, one to
                                        ' five days out, which has a matching forecast icon.
                                        If i > iCalendarDays + 5 Then
                                            sDayStatus = 4
                                        ElseIf i = iCalendarDays Then
                                            sDayStatus = 7
                                        Else
                                            sDayStatus = 5
                                        End If

                                    ElseIf i > iCalendarDays Then
                                        If i > iCalendarDays + 5 Then
                                            sDayStatus = 0
                                        Else
                                            sDayStatus = 6
                                        End If

                                    Else
                                        ' Past days and today become 2 when any valve-on sample
                                        ' fell on them.
                                        If iValveCount(i) >= 1 Then
                                            sDayStatus = 2
                                        Else
                                            sDayStatus = 0 'sprinkler unknown state
                                        End If
                                    End If

                                    ' A rain day moves each code to its rain variant by adding
                                    ' one, for example 0 to 1 and 2 to 3.
                                    If bRainDay(i) Then
                                        sDayStatus = sDayStatus + 1
                                    End If
                                End If

                                If bFullPage Then
                                    .Add("<td class=""tablecellmisc""><Table width = '50' height='20'>" &
                                        "<td class=""tablecellmisc"" colspan=""1"" align=""Left"" valign=""top"">")
                                    .Add("<font color='white'>")

                                Else
                                    .Add("<td class=""tablecellmisc""><Table width = '46' height='20'>" &
                                        "<td class=""tablecellmisc"" colspan=""1"" align=""Left"" valign=""top"">")
                                    .Add("<font color='white'>")
                                End If

                                .Add(dDate.Day &
                                    "</font></td><td class=""tablecellmisc"" colspan=""1"" align=""Right"" valign=""bottom"">")

                                ' Status 0 shows the day's weather icon when GetWeatherIcon
                                ' returns a positive number. Otherwise it shows a blank link.
                                If sDayStatus = 0 Then
                                    iWeatherIcon = Database.GetWeatherIcon(dDate)
                                    If iWeatherIcon > 0 Then
                                        sWeatherImage = "<img src=""/dalraTo/Images/Weather/" & iWeatherIcon.ToString & ".gif"" height='" & sCellHeight & "' border=0 width='" & sCellHeight & "' alt=""Zone Detail"">"
                                        .Add(sSpace & sToolTip & dDate.ToString("yyyy-MM-dd") & Replace(sClosingImage, "~", sWeatherImage))
                                    Else
                                        .Add(sSpace & sToolTip & dDate.ToString("yyyy-MM-dd") & sDetail)
                                    End If
                                ElseIf sDayStatus = 1 Then
                                    .Add(sSpace & sToolTip & dDate.ToString("yyyy-MM-dd") & sHumid)
                                ElseIf sDayStatus = 2 Then
                                    If bFertigate Then
                                        .Add(sSpace & sToolTip & dDate.ToString("yyyy-MM-dd") & sStatus)
                                    Else
                                        iWeatherIcon = Database.GetWeatherIcon(dDate)
                                        If iWeatherIcon > 0 Then
                                            sWeatherImage = "<img src=""/dalraTo/Images/Weather/" & iWeatherIcon.ToString & ".gif"" height='" & sCellHeight & "' border=0 width='" & sCellHeight & "' alt=""Zone Detail"">"
                                            ' With a weather icon, the planned-run fragment gets
                                            ' the icon in its "~" slot, and "Future" is replaced
                                            ' by "Off". The result is an off-sprinkler image next
                                            ' to the weather icon.
                                            .Add(sSpace & sToolTip & dDate.ToString("yyyy-MM-dd") & Replace(Replace(sOn2, "~", sWeatherImage), "Future", "Off"))
                                        Else
                                            .Add(sSpace & sToolTip & dDate.ToString("yyyy-MM-dd") & sOff)
                                        End If
                                    End If
                                ElseIf sDayStatus = 3 Then
                                    .Add(sSpace & sToolTip & dDate.ToString("yyyy-MM-dd") & sOff3)
                                ElseIf sDayStatus = 4 Then
                                    If bFertigate Then
                                        .Add(sSpace & sToolTip & dDate.ToString("yyyy-MM-dd") & sOff2)
                                    Else
                                        iWeatherIcon = Database.GetWeatherIcon(dDate)
                                        If iWeatherIcon > 0 Then
                                            sWeatherImage = "<img src=""/dalraTo/Images/Weather/" & iWeatherIcon.ToString & ".gif"" height='" & sCellHeight & "' border=0 width='" & sCellHeight & "' alt=""Zone Detail"">"
                                            .Add(sSpace & sToolTip & dDate.ToString("yyyy-MM-dd") & Replace(Replace(sOn2, "~", sWeatherImage), "Future", "Off"))
                                        Else
                                            .Add(sSpace & sToolTip & dDate.ToString("yyyy-MM-dd") & sOn)
                                        End If
                                    End If
                                ElseIf sDayStatus = 5 Then
                                    ' Forecast days i run from iCalendarDays + 1 to iCalendarDays
                                    ' + 5, so i - iCalendarDays - 1 is 0 to 4, exactly the five
                                    ' forecast icon slots. Any "</font></td></table>" text inside
                                    ' the icon markup is removed so it cannot close the cell
                                    ' early.
                                    .Add(sSpace & sToolTip & dDate.ToString("yyyy-MM-dd") & Replace(Replace(sOn2, "~", aZoneProductIcon(i - iCalendarDays - 1)), "</font></td></table>", ""))
                                ElseIf sDayStatus = 6 Then
                                    .Add(sSpace & sToolTip & dDate.ToString("yyyy-MM-dd") & Replace(Replace(sClosingImage, "~", aZoneProductIcon(i - iCalendarDays - 1)), "</font></td></table>", ""))
                                ElseIf sDayStatus = 7 Then
                                    If bFertigate Then
                                        .Add(sSpace & sToolTip & dDate.ToString("yyyy-MM-dd") & sOff2)
                                    Else
                                        iWeatherIcon = Database.GetWeatherIcon(dDate)
                                        If iWeatherIcon > 0 Then
                                            sWeatherImage = "<img src=""/dalraTo/Images/Weather/" & iWeatherIcon.ToString & ".gif"" height='" & sCellHeight & "' border=0 width='" & sCellHeight & "' alt=""Zone Detail"">"
                                            .Add(sSpace & sToolTip & dDate.ToString("yyyy-MM-dd") & Replace(Replace(sOn2, "~", sWeatherImage), "Future", "Off"))
                                        Else
                                            .Add(sSpace & sToolTip & dDate.ToString("yyyy-MM-dd") & sOn)
                                        End If
                                    End If
                                ElseIf sDayStatus = 8 Then
                                    .Add(sSpace & sToolTip & dDate.ToString("yyyy-MM-dd") & sOn3)

                                End If
                                ' Closes the inner table and the day cell opened for the status
                                ' layout.
                                .Add("</td></table></td>")

                            Else

                                ' Value cells show the day number as the detail link on the left
                                ' and the figure on the right.
                                .Add("<td class=""tablecellmisc""><Table width='50' height='20'>" &
                                          "<td class=""tablecellmisc"" colspan=""1"" align=""Left"" valign=""bottom"">")

                                sValue = CStr(dDate.Day)

                                ' One-digit day numbers get two non-breaking spaces so they line
                                ' up with two-digit ones.
                                If sValue.Length < 2 Then
                                    sValue = sValue & "&nbsp;&nbsp;"
                                End If

                                .Add(sToolTip)
                                .Add(dDate.ToString("yyyy-MM-dd"))
                                .Add(sLinkEnd)
                                .Add("<small><font color='gray'>" & sValue & "</font></small></a>")

                                .Add("</td><td class=""tablecellmisc"" colspan=""1"" align=""Right"" valign=""bottom"">")

                                ' A maximum that never saw a reading keeps the -999999 baseline
                                ' and is shown as an empty cell.
                                If iTotalMoisture(i) = -999999 Then
                                    sValue = ""
                                Else
                                    ' The value is divided by iMultiplier and rounded to iRound
                                    ' decimals, then padded to exactly iRound decimals using the
                                    ' local separator. With iRound 2, "12.3" becomes "12.30" and
                                    ' "12" becomes "12.00".
                                    sValue = CStr(Math.Round(CDbl(iTotalMoisture(i)) / iMultiplier, iRound))

                                    If iRound > 0 Then
                                        iIndex = InStr(sValue, sDP)
                                        If iIndex = 0 Then
                                            If iRound > 0 Then
                                                sValue = sValue & sDP & "0000".Substring(0, iRound)
                                            End If
                                        Else
                                            sValue = (sValue & "0000").Substring(0, iIndex + iRound)
                                        End If

                                    End If
                                End If

                                .Add(sSpace)
                                .Add("<font color='white'>")
                                .Add(sValue)
                                .Add("</font></td></Table></td>")

                            End If

                            ' Registers each day's detail page name, the same name the day link
                            ' passes to popup, so the popup request can be served.
                            Common.RegisterURL("detail" & iCalendarMode & sDevice & "_" & dDate.ToString("yyyy-MM-dd"))
                        Next

                        If iCurDay <> -1 And iCurDayOfWeek <> 7 Then
                            .Add("<td bgcolor='#C0C0C0' colspan='" & (7 - iCurDayOfWeek) & "'>&nbsp;</td>")
                        End If

                        ' Carries the chart year forward in a hidden field.
                        .Add("<input type='hidden' name='ChartYear' value='" & sChartYear & "'>")

                        .Add("</tr></table>")

                        ' Command Button
                        If bFullPage Then
                            .Add("<br>")
                            .Add(sSpace)
                            .Add("<br>")

                            ' Zone and area pages get a mode selector. The image fragment
                            ' variables are reused as " checked" markers, and exactly one is set
                            ' for the current mode: 0 Status, 1 Water Use, 3 Fertigation, 4 Soil
                            ' and anything else ON Minutes.
                            If Not bRain8 Or bRain8Multi Then

                                If iCalendarMode = 0 Then
                                    sOn = ""
                                    sOff2 = ""
                                    sOn2 = ""
                                    sStatus = " checked"
                                    sOff3 = ""
                                ElseIf iCalendarMode = 1 Then ' Water Use
                                    sStatus = ""
                                    sOff2 = ""
                                    sOn2 = " checked"
                                    sOn = ""
                                    sOff3 = ""
                                ElseIf iCalendarMode = 3 Then
                                    sStatus = ""
                                    sOn2 = ""
                                    sOff2 = ""
                                    sOn = " checked"
                                    sOff3 = ""
                                ElseIf iCalendarMode = 4 Then
                                    sStatus = ""
                                    sOn2 = ""
                                    sOff2 = ""
                                    sOn = ""
                                    sOff3 = " checked"
                                Else
                                    sStatus = ""
                                    sOn2 = ""
                                    sOff2 = " checked"
                                    sOn = ""
                                    sOff3 = ""
                                End If

                                .Add("<Table  border='1' frame='box'><tr>")
                                ' rtiVersion 1 offers only Status and ON Minutes, so water use and
                                ' fertigation modes show Status as checked.
                                If rtiVersion = 1 Then
                                    If sOn2 <> "" Or sOn <> "" Then
                                        sStatus = " checked"
                                    End If

                                    .Add(HTMLIncludes.FormatCell(
                                        "<input type='radio' onclick='javascript:control.submit();' name='CalendarMode' value='0'" & sStatus & ">&nbsp;Status&nbsp;&nbsp;" &
                                        "<input type='radio' onclick='javascript:control.submit();' name='CalendarMode' value='2'" & sOff2 & ">&nbsp;ON Minutes&nbsp;&nbsp;",
                                        "calendarheader", "1", "Center"))
                                Else
                                    .Add(HTMLIncludes.FormatCell(
                                        "<input type='radio' onclick='javascript:control.submit();' name='CalendarMode' value='0'" & sStatus & ">&nbsp;Status&nbsp;&nbsp;" &
                                        "<input type='radio' onclick='javascript:control.submit();' name='CalendarMode' value='1'" & sOn2 & ">&nbsp;Water Use&nbsp;&nbsp;" &
                                        "<input type='radio' onclick='javascript:control.submit();' name='CalendarMode' value='2'" & sOff2 & ">&nbsp;ON Mins&nbsp;&nbsp;" &
                                        "<input type='radio' onclick='javascript:control.submit();' name='CalendarMode' value='3'" & sOn & ">&nbsp;Fertigation Mins&nbsp;&nbsp;" &
                                        "<input type='radio' onclick='javascript:control.submit();' name='CalendarMode' value='4'" & sOff3 & ">&nbsp;Soil %&nbsp;&nbsp;",
                                        "calendarheader", "1", "Center"))
                                End If
                                .Add("</table>")

                                .Add("<br><input type='button' name='Close' value='Close' onclick='javascript:window.close();'>" &
                                    "<input type='hidden' name='clientinput' value='yes'><input type='hidden' name='page' value='calendar" & sDevice & "'>")

                                ' Opens the weekly summary of the same device by adding "_A" to
                                ' its code.
                                .Add("<input type='button' name='Annual' value='Annual' onclick=""javascript:popupA('/Calendar" & sDevice & "_A');"">")

                            Else
                                .Add("<input type='button' name='Close' value='Close' onclick='javascript:window.close();'>")

                                .Add("<input type='button' name='Annual' value='Annual' onclick=""javascript:popupA('/Calendar" & sDevice & "_A');"">")
                            End If
                            ' Registers the calendar page name itself for this device.
                            Common.RegisterURL("Calendar" & sDevice)

                        End If
                    End If

                    .Add("</form>")
                    .Add("</small></center></div>")

                    sHTML = .Value
                    .Dispose()
                End With
            End Using

            ' The built HTML is returned only when every step succeeded.
            CalendarASP = sHTML
        Catch ex As Exception
            ' Any failure is logged with the last day index, device, SQL text and running value,
            ' and the caller gets an empty string.
            hsWritelogEx("dalraTo", "CalendarASP Day=" & i & ", Device=" & sDevice & ", SQL=" & sSQL & ", Value=" & iTotal, ex.Message)
            CalendarASP = ""
        End Try

    End Function

End Module
