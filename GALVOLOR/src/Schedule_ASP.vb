' Builds the HTML for two browser pages that share the SCHEDULE section of dalraTo_Config.ini,
' keyed by a four-digit MMDD day. ScheduleASP draws a calendar of the current year; each day is a
' link that opens a popup and shows a different icon when that day's entry is non-empty. The popup
' comes from ScheduleConfigPage. On a posted form it validates the day and either stores the
' chosen configuration name in quotes or stores an empty quoted pair, then returns a page that
' closes itself; otherwise ScheduleConfigASP renders a dropdown of the .ini files in the Alternate
' config folder. Each builder collects its markup in a FastString, sets TextLine before each step,
' and on any exception logs the message and returns an empty string.
Option Explicit On
Imports System.IO
Module Schedule_ASP

    ' HTML page to schedule a sprinkler configuration, browser version
    Public Function SchedulePage(ByVal RequestObject As Object) As String
        ' Delegates straight to ScheduleASP, so an empty string comes back both for the version
        ' guard and for any caught exception.
        SchedulePage = ScheduleASP(RequestObject)
    End Function
    ''' <summary>
    ''' Returns one HTML document with a month-by-month grid of every day of the current year. Each
    ''' day cell carries its MMDD key in a popup link and calls RegisterURL for that key.
    ''' </summary>
    Function ScheduleASP(ByVal oRequest As Object) As String
        Dim iDOW As Short
        Dim sDays() As String
        Dim iToday As Date
        Dim sMonths() As String
        Dim sCurrentDay As Short
        Dim iCurrentMonth As Short
        Dim sDOM As Short
        Dim j As Short
        Dim sLine(1) As String
        Dim sValue As String
        Dim Suffix As String
        Dim TempDate As Date
        Dim BgColor As String
        Dim FgColor As String
        Dim ConfigSet As String
        Dim TableCell As String
        Dim tableColor As String
        Dim iStartDate As Date
        Dim iEndDate As Date
        Dim Icon As String
        Dim Fldrow As String
        Dim AttributeText As String
        Dim sla As String
        Dim po As String
        Dim TextLine As Integer
        Try

            TextLine = 30

            ' For these two version values no calendar is produced and the caller gets an empty
            ' page.
            If RTData.rtiVersion = 0 Or RTData.rtiVersion = 1 Then
                ScheduleASP = ""
                Exit Function
            End If

            TextLine = 60

            ' build the number for the number of days
            iStartDate = New Date((Now.Year), 1, 1)
            ' The loop below runs from 0 to sCurrentDay inclusive, so one is subtracted here. A
            ' non-leap year gives 365 - 1 = 364, which is 365 iterations; a leap year gives 365,
            ' which is 366 iterations.
            iEndDate = New Date((Now.Year + 1), 1, 1)
            sCurrentDay = DateDiff(DateInterval.Day, iStartDate, iEndDate) - 1

            TextLine = 70


            ' Split yields zero-based arrays: sDays(0) is Sunday, matching column 1, and a month
            ' number m is read as sMonths(m - 1).
            sDays = Split("Sun,Mon,Tue,Wed,Thu,Fri,Sat", ",")
            TextLine = 80
            sMonths = Split("January,February,March,April,May,June,July,August,September,October,November,December", ",")

            TextLine = 90
            ' Despite their names, ConfigSet, FgColor, TableCell and tableColor are fixed
            ' fragments of one day cell. The loop joins them as ConfigSet & key & FgColor & day &
            ' TableCell & icon & tableColor. For key 0315 and a scheduled day this gives a link
            ' calling popup('/config_0315') with a white "15", a spacer, and the image
            ' /dalraTo/Images/Calendar.gif.
            ConfigSet = "<td class=""tablecellmisc""><Table border='0' width = '50' height='20'>" & _
                        "<td class=""tablecellmisc"" colspan='1' align='Left' valign='top'>" & _
                        "<a href='#' onClick=""popup('/config_"
            TextLine = 100
            FgColor = "'); return false;""><font color='white'>"
            TextLine = 110
            TableCell = "</font><img width='8' alt=' ' src='/dalraTo/Images/Sensors/blank3.gif'>" & _
                        "<img width='16' alt=' ' src='/dalraTo/Images/"
            TextLine = 120
            tableColor = ".gif'></a></td></table></td>"

            TextLine = 130
            ' used icon set anytime to insert a blank icon
            Icon = "<img alt=' ' src='/dalraTo/Images/Sensors/blank3.gif'>"

            TextLine = 140
            ' iToday is always January 1 of the current year, not today. Each loop index i is
            ' added to it as a day offset, so i = 0 is January 1.
            iToday = New Date((Now.Year), 1, 1)
            ' start the html

            Using line As New FastString
                With line
                    TextLine = 160
                    .Add("<html><head>")
                    TextLine = 170
                    .Add("<title>Configuration Schedule")

                    TextLine = 180
                    .Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
                    TextLine = 190
                    .Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
                    TextLine = 200
                    .Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
                    TextLine = 210
                    .Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
                    TextLine = 220
                    .Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
                    TextLine = 230
                    .Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
                    TextLine = 240
                    .Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
                    TextLine = 250
                    .Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
                    TextLine = 260
                    .Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
                    TextLine = 270
                    .Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
                    TextLine = 280
                    .Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
                    TextLine = 290
                    .Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
                    TextLine = 300
                    .Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
                    TextLine = 310
                    .Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
                    TextLine = 320
                    .Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
                    TextLine = 330
                    .Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
                    TextLine = 340
                    .Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
                    TextLine = 350
                    .Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
                    TextLine = 360
                    .Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
                    TextLine = 370
                    .Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
                    TextLine = 380
                    .Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
                    TextLine = 390
                    .Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
                    TextLine = 400
                    .Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
                    TextLine = 410
                    .Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
                    TextLine = 420
                    .Add("</title><link rel=""stylesheet"" type=""text/css"" href=""/" & GlobalData.styleSheet & " "">")
                    TextLine = 430
                    ' Both meta tags ask the browser not to cache the page, so Refresh shows
                    ' schedule marks written by the popup.
                    .Add("<meta HTTP-EQUIV=""EXPIRES"" CONTENT=""0""><meta HTTP-EQUIV=""Pragma"" CONTENT=""no-cache"">")

                    ' Pop up script
                    TextLine = 440
                    .Add("<SCRIPT LANGUAGE=""JavaScript"">" & vbCrLf)
                    TextLine = 450
                    .Add("function popup(url){" & vbCrLf)

                    TextLine = 460
                    ' The popup is offset 40 pixels right and down from the stored browser
                    ' position only when both coordinates are non-empty. Val turns a non-numeric
                    ' coordinate into 0, so such a value places the popup at 40.
                    If GlobalData.gBrowserX <> "" And GlobalData.gBrowserY <> "" Then
                        TextLine = 470
                        po = ",left=" & (Val(GlobalData.gBrowserX) + 40) & ",top=" & (Val(GlobalData.gBrowserY) + 40)
                        TextLine = 480
                    Else
                        TextLine = 490
                        po = ""
                        TextLine = 500
                    End If

                    TextLine = 510
                    .Add("  settings=""toolbar=no,location=no,directories=no,status=no,menubar=no,scrollbars=no,resizable=yes" & po & ",width=600,height=150"";" & vbCrLf)

                    TextLine = 520
                    sla = "/"
                    TextLine = 530

                    If bTCPServer = False And GlobalData.HS3 = False Then
                        ' in tcp server mode we build the url correctly so do not change.
                        sLine = Headers.GetServerIP(oRequest)
                        TextLine = 540
                        sla = "http://" & sLine(0) & ":" & sLine(1) & "/dalraTo/dalraTo.asp?Page="
                        TextLine = 550
                        .Add("rExp = new RegExp(""^/"");" & vbCrLf)
                        TextLine = 560
                        .Add("surl = new String(""" & sla & """);" & vbCrLf)
                        TextLine = 570
                        .Add("urlhs = url.replace(rExp,surl);" & vbCrLf)

                        TextLine = 580
                        ' The window name "Schedule" is fixed, so each day clicked reuses the same
                        ' popup window instead of opening another.
                        .Add("  MyNewWindow=window.open(urlhs,""Schedule"",settings);}" & vbCrLf)
                        TextLine = 590
                    Else
                        TextLine = 600
                        .Add("  MyNewWindow=window.open(url,""Schedule"",settings);}" & vbCrLf)
                        TextLine = 610
                    End If

                    TextLine = 620
                    .Add("</" + "script>")
                    TextLine = 630
                    .Add("</head><body  style="" background-color: " & GlobalData.bca & "; "">")

                    TextLine = 640
                    .Add("<div><center><small>")
                    TextLine = 650
                    ' -1 can never equal a month number, so the first day always starts a month
                    ' header. The guard at the month change also uses it to skip trailing filler
                    ' before the first month.
                    iCurrentMonth = -1


                    TextLine = 660
                    .Add("<form name='control' method='post'>")

                    TextLine = 670
                    .Add("<table border='0'><td align='center'>")
                    TextLine = 680
                    .Add("<input type='button' name='Close' value='Close' onclick='javascript:window.close();'>")
                    TextLine = 690
                    .Add("<img width='32' alt=' ' src='/dalraTo/Images/Sensors/blank3.gif'>")
                    TextLine = 700
                    .Add("<input type='button' name='Refresh' value='Refresh' onclick='JavaScript:location.reload(true);'>")
                    TextLine = 710
                    .Add("</td></tr><tr>")
                    TextLine = 720
                    .Add("<td><img height='8' alt=' ' src='/dalraTo/Images/Sensors/blank3.gif'></td></tr><tr><td align='center'>")

                    TextLine = 730
                    .Add("<table border='3' frame='box'>") ' inside table

                    TextLine = 740


                    ' iDOW holds the weekday column (1 = Sunday … 7 = Saturday) of the most
                    ' recently written day. Each branch below keeps that true before the day's
                    ' cell is added.
                    For i As Short = 0 To sCurrentDay ' one entry per day
                        TextLine = 750
                        TempDate = DateAdd(DateInterval.Day, i, iToday)
                        TextLine = 760
                        sDOM = CShort(TempDate.Day)

                        TextLine = 770
                        If iCurrentMonth <> CShort(TempDate.Month) Then
                            ' starting a new month
                            TextLine = 780
                            ' Pads the last row of the previous month to seven columns. If that
                            ' month ended on a Wednesday (iDOW = 4), one gray cell spanning 7 - 4
                            ' = 3 columns is written; ending on Saturday (7) needs none.
                            If iCurrentMonth <> -1 And iDOW <> 7 Then
                                TextLine = 790
                                .Add("<td bgcolor='#C0C0C0' colspan='" & (7 - iDOW) & "'>&nbsp;</td>") ' finishup the filler days

                                TextLine = 800
                            End If

                            TextLine = 810
                            iCurrentMonth = CShort(TempDate.Month)
                            TextLine = 820
                            .Add("</tr><tr>")
                            TextLine = 830
                            ' The month name cell spans all seven weekday columns.
                            .Add(FormatCell((sMonths(iCurrentMonth - 1)), "calendarheader", "7", "Center"))
                            TextLine = 840
                            .Add("</tr><tr>")
                            TextLine = 850
                            For j = 0 To 6 ' Set the days of the week in this month
                                TextLine = 860
                                ' Blank icons on both sides of each weekday name widen the columns
                                ' evenly.
                                .Add(FormatCell(Icon & sDays(j) & Icon, TABLEROWEVEN, "1", "Center"))
                                TextLine = 870
                            Next
                            TextLine = 880
                            .Add("</tr><tr>")
                            TextLine = 890
                            ' With Sunday as the first day, Weekday returns 1 to 7. A month
                            ' starting on a Tuesday gets 3, so one gray cell spanning 2 columns
                            ' fills Sunday and Monday.
                            iDOW = CShort(Weekday(TempDate, FirstDayOfWeek.Sunday))
                            TextLine = 900
                            If iDOW <> 1 Then

                                TextLine = 910
                                .Add("<td bgcolor='#C0C0C0' colspan='" & (iDOW - 1) & "'>&nbsp;</td>") ' filler days
                                TextLine = 920
                            End If

                            TextLine = 930
                        Else
                            TextLine = 940
                            ' After a Saturday the row is closed and the next day goes into column
                            ' 1. Otherwise the column just advances by one.
                            If iDOW = 7 Then
                                TextLine = 950
                                .Add("</tr><tr>")
                                TextLine = 960
                                iDOW = 1
                                TextLine = 970
                            Else
                                TextLine = 980
                                iDOW += 1
                                TextLine = 990
                            End If
                            TextLine = 1000
                        End If
                        ' Prefixing "0" and keeping the last two characters zero-pads month and
                        ' day. Month 3, day 5 gives "03" and "05", so the key is "0305"; month 12
                        ' gives "012", and its last two characters are "12". This four-digit key
                        ' is the form ScheduleConfigPage requires and stores under.
                        Suffix = "0" & iCurrentMonth
                        BgColor = "0" & sDOM
                        TextLine = 1010
                        ' Check for scheduled configs for that day.
                        AttributeText = Suffix.Substring(Suffix.Length - 2) & BgColor.Substring((BgColor.Length) - 2)
                        TextLine = 1020
                        ' Stored values are wrapped in Chr(34), so the quotes are stripped first.
                        ' A day never set and a day removed, which is stored as two quote
                        ' characters, both become empty and get the blank icon.
                        If Replace(hs.GetIniSetting("SCHEDULE", AttributeText, "", "dalraTo_Config.ini"), Chr(34), "") = "" Then
                            TextLine = 1030
                            Fldrow = "Sensors/blank3"
                            TextLine = 1040
                        Else
                            TextLine = 1050
                            Fldrow = "Calendar"
                            TextLine = 1060
                        End If
                        TextLine = 1070
                        .Add(ConfigSet)
                        TextLine = 1080
                        .Add(AttributeText)
                        TextLine = 1090
                        .Add(FgColor)
                        TextLine = 1100
                        ' sDOM is the day number without padding, so the visible label is "5"
                        ' while the key holds "05".
                        .Add(sDOM)
                        TextLine = 1110
                        .Add(TableCell)
                        TextLine = 1120
                        .Add(Fldrow)
                        TextLine = 1130
                        .Add(tableColor)
                        ' This runs once per day, 365 or 366 times per page, registering config_
                        ' plus the MMDD key that the cell's link points to.
                        RegisterURL("config_" & AttributeText)   ' have to put this here for performace as doing in a function seems to cost a lot
                        TextLine = 1140
                    Next i

                    'close the table
                    TextLine = 1150
                    ' Pads the final December row after the loop. If the year ends on a Monday
                    ' (iDOW = 2), a gray cell spanning 5 columns completes the week.
                    If (iDOW <> 7) Then
                        TextLine = 1160
                        .Add("<td bgcolor='#C0C0C0' colspan='" & (7 - iDOW) & "'>&nbsp;</td>") ' filler last days of week
                        TextLine = 1170
                    End If

                    TextLine = 1180
                    .Add("</tr></table></td></tr><tr>")
                    TextLine = 1190
                    .Add("<td><img height='8' alt=' ' src='/dalraTo/Images/Sensors/blank3.gif'></td></tr><tr><td align='center'>")
                    TextLine = 1200
                    .Add("<input type='button' name='Close' value='Close' onclick='javascript:window.close();'>")
                    TextLine = 1210
                    .Add("<img width='32' alt=' ' src='/dalraTo/Images/Sensors/blank3.gif'>")
                    TextLine = 1220
                    .Add("<input type='button' name='Refresh' value='Refresh' onclick='JavaScript:location.reload(true);'>")
                    TextLine = 1230
                    .Add("</td></tr></table></form>")
                    TextLine = 1240
                    .Add("</small></center></div>")
                    TextLine = 1250
                    ' The markup is copied out before Dispose; the Using block disposes line again
                    ' on exit.
                    sValue = .Value
                    .Dispose()
                    TextLine = 1260
                End With
                TextLine = 1270
            End Using
            ScheduleASP = sValue
        Catch ex As Exception
            TextLine = 1290
            ' Any failure while building the calendar yields an empty page, with only the
            ' exception message logged.
            hsWritelogEx("dalraTo", "ScheduleASP", ex.Message)
            ScheduleASP = ""
        End Try
    End Function

    ' HTML page to schedule a configuration load for a day, browser
    Public Function ScheduleConfigPage(ByVal oRequest As Object, ByVal sDay As String) As String
        Dim TextLine As Integer
        Try
            TextLine = 40
            If hsForm(oRequest, "clientinput") <> "" Then
                TextLine = 60
                gLastErrorNumber = ""

                ' do not allow edits if initialization did not complete successfully
                TextLine = 50
                ' When the complete field is absent, the change is only logged and not saved, and
                ' the picker is rendered again below.
                If hsForm(oRequest, "complete") = "" Then
                    TextLine = 70
                    hsWritelog("dalraTo", "Schedule Configurtion Changes not accepted due to detection of error during load of page")
                    TextLine = 80

                    ' get data from config detail form.  
                Else
                    TextLine = 90
                    Dim sScheduledDay As String = hsForm(oRequest, "day")
                    TextLine = 100
                    Dim sConfigToLoad As String = hsForm(oRequest, "loadConfig")

                    TextLine = 110
                    ' The day must be exactly four characters and numeric, as in the MMDD keys the
                    ' calendar builds. For example, "0315" is accepted but "315" is logged and
                    ' ignored, and control falls to re-rendering the picker.
                    If sScheduledDay.Length <> 4 Or Not (IsNumeric(sScheduledDay)) Then
                        TextLine = 120
                        hsWritelogNoBlink("dalraTo", "Attempt to scheduled configuration load for day " & sScheduledDay & " which is not valid")
                        TextLine = 130
                    Else
                        TextLine = 140
                        ' "Remove From Schedule" is the fixed option value the dropdown offers.
                        ' Removal writes two quote characters rather than deleting the key; both
                        ' pages read this back as empty once the quotes are stripped.
                        If sConfigToLoad = "Remove From Schedule" Then
                            TextLine = 150
                            hs.SaveIniSetting("SCHEDULE", sScheduledDay, Chr(34) & Chr(34), "dalraTo_Config.ini")
                            TextLine = 160
                        Else
                            TextLine = 170
                            hs.SaveIniSetting("SCHEDULE", sScheduledDay, Chr(34) & sConfigToLoad & Chr(34), "dalraTo_Config.ini")
                            TextLine = 180
                        End If
                        TextLine = 190
                        ' After a save the popup closes itself via onload. Exit Function skips
                        ' rendering the picker again.
                        ScheduleConfigPage = "<HTML><Body onload='javascript:window.close();'></body></html>"
                        Exit Function
                    End If
                    TextLine = 220
                End If
                TextLine = 230
            End If
            TextLine = 240
            ' Reached for a plain request, a missing complete field, or an invalid day; all of
            ' these show the picker for the sDay argument.
            ScheduleConfigPage = ScheduleConfigASP(sDay)
        Catch ex As Exception
            TextLine = 260
            hsWritelogEx("dalraTo", "DetailPage", ex.Message)
            ScheduleConfigPage = ""
        End Try
    End Function


    ''' <summary>
    ''' Builds the picker page for one day. It shows the name currently stored for sDay, then a
    ''' dropdown with a blank entry, a removal entry and each .ini file in the Alternate folder
    ''' sorted by name, which posts itself when changed.
    ''' </summary>
    Public Function ScheduleConfigASP(ByVal sDay As String) As String
        Dim TextLine As Integer
        Dim Dataset As DataSet
        Dim Items As DataTable
        Dim Cols As DataColumnCollection
        Dim NewRow As DataRow
        Dim View As DataView
        Dim Item As DataRowView
        Dim sConfigToLoad As String
        Dim iSlash As Integer
        Try

            ' HTML header
            Using line As New FastString
                With line
                    TextLine = 30
                    .Add("<html><head>")
                    TextLine = 40
                    .Add("<title>Load Configuration")
                    TextLine = 50
                    .Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
                    TextLine = 60
                    .Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
                    TextLine = 70
                    .Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
                    TextLine = 80
                    .Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
                    TextLine = 90
                    .Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
                    TextLine = 100
                    .Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
                    TextLine = 110
                    .Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
                    TextLine = 120
                    .Add("</title><link rel=""stylesheet"" type=""text/css"" href=""/" & GlobalData.styleSheet & " "">")
                    TextLine = 130
                    .Add("<meta HTTP-EQUIV=""EXPIRES"" CONTENT=""0""><meta HTTP-EQUIV=""Pragma"" CONTENT=""no-cache"">")
                    TextLine = 140
                    .Add("</head><body  style="" background-color: " & GlobalData.bca & "; "">")
                    TextLine = 150
                    .Add("<div><center><small>")
                    TextLine = 160
                    .Add("<Table border='0'><tr>")
                    TextLine = 170
                    .Add("<form name='branelor' method='post'>")
                    TextLine = 180
                    .Add("<input type='hidden' name='clientinput' value='yes'>")
                    TextLine = 190
                    .Add("<input type='hidden' name='page' value='config_'>")
                    TextLine = 200
                    ' The day is HTML-encoded so quotes or angle brackets in the request value
                    ' cannot end the value attribute.
                    .Add("<input type='hidden' name='day' value='" & System.Net.WebUtility.HtmlEncode(sDay) & "'>")
                    TextLine = 210
                End With

                ' Build list of available configurations

                ' Get list of files from config directory
                Dim sPath As String = GlobalData.gDataPath & GlobalData.Slash & "Config" & GlobalData.Slash & "Alternate"
                ' If the Alternate folder does not exist, GetFiles throws; the Catch then returns
                ' an empty page.
                Dim fn() As String = Directory.GetFiles(sPath)
                TextLine = 220

                TextLine = 230
                ' Create dataset to sort files by name
                Dataset = New DataSet("Sorter")
                Items = Dataset.Tables.Add("Items")
                Cols = Items.Columns


                TextLine = 240
                Cols.Add("Name", Type.GetType("System.String"))
                TextLine = 250
                Cols.Add("Date", Type.GetType("System.String"))
                TextLine = 260
                Dim TempFile As String
                Dim sFileName As String

                TextLine = 270
                ' Add files to dataset
                TextLine = 280
                TextLine = 290
                For Each TempFile In fn
                    ' InStrRev gives a 1-based position while Substring takes a 0-based index, so
                    ' Substring(iSlash) starts just after the last separator. For example,
                    ' "x/Summer.ini" gives iSlash = 2 and the name "Summer.ini".
                    iSlash = InStrRev(TempFile, GlobalData.Slash)
                    If iSlash > 0 Then
                        sFileName = TempFile.Substring(iSlash)
                    Else
                        sFileName = TempFile
                    End If
                    TextLine = 300
                    TextLine = 310
                    ' include only .ini files
                    If sFileName.Length > 3 AndAlso sFileName.Substring(sFileName.Length - 4).ToLower() = ".ini" Then
                        TextLine = 320
                        NewRow = Items.NewRow
                        TextLine = 330
                        NewRow.Item("Name") = sFileName.Substring(0, (sFileName.Length - 4))
                        TextLine = 340
                        ' The modification time is stored as text in the current culture's format.
                        ' It is only displayed beside the name and plays no part in sorting.
                        NewRow.Item("Date") = CStr(File.GetLastWriteTime(sPath & GlobalData.Slash & sFileName))
                        TextLine = 350
                        Items.Rows.Add(NewRow)
                        TextLine = 360
                    End If
                    TextLine = 370
                Next


                ' give the name of the config to load (actualy a link to the schedule page
                TextLine = 380
                ' The stored value for this day is stripped of its surrounding quotes so that an
                ' entry saved as two quote characters counts as unscheduled.
                sConfigToLoad = Replace(hs.GetIniSetting("SCHEDULE", sDay, "", "dalraTo_Config.ini"), Chr(34), "")
                TextLine = 390
                If sConfigToLoad = "" Then
                    TextLine = 400
                    sConfigToLoad = "No Configuration Load Yet Scheduled"
                    TextLine = 410
                Else
                    TextLine = 420
                    ' The stored name is encoded before it is placed inside the bold tag, because
                    ' it comes from the ini file.
                    sConfigToLoad = "Configuration to be loaded:&nbsp;<b>" & System.Net.WebUtility.HtmlEncode(sConfigToLoad) & "</b>"
                    TextLine = 430
                End If
                TextLine = 440
                line.Add(FormatCell(sConfigToLoad, TABLEROWODD, "1", "Center"))
                TextLine = 450
                line.Add("</tr><tr><td>&nbsp;</td></tr><tr>")
                TextLine = 460

                ' Build drop down list of available ini files sorted by name
                Using data As New FastString
                    With data
                        ' first entry is a blank selection
                        TextLine = 480
                        ' Changing the selection submits the form at once, so the chosen option
                        ' value is posted as LoadConfig with no separate Save button.
                        .Add("<select class='formdropdown' name='LoadConfig' size='1' onChange=""javascript:document.branelor.submit();"">")
                        TextLine = 490
                        ' The blank option stays selected first, so choosing any real entry,
                        ' including the removal entry, counts as a change and triggers the submit.
                        .Add("<option selected='")
                        TextLine = 500
                        .Add(" ")
                        TextLine = 510
                        .Add("'>")
                        TextLine = 520
                        .Add(" ")
                        TextLine = 530
                        .Add("</option>")
                        TextLine = 540
                        .Add("<option value='")
                        TextLine = 550
                        .Add("Remove From Schedule")
                        TextLine = 560
                        .Add("'>")
                        TextLine = 570
                        .Add("Remove From Schedule")
                        TextLine = 580
                        .Add("</option>")


                        TextLine = 590

                        View = Items.DefaultView

                        TextLine = 201
                        ' Sorting on the string column orders the options by name in text order,
                        ' not by modification time.
                        View.Sort = "Name"
                        For Each Item In View
                            TextLine = 610
                            TextLine = 620
                            sConfigToLoad = (Item("Name").ToString)
                            TextLine = 630
                            .Add("<option value='")
                            TextLine = 640
                            ' The same encoded name is used for both the posted value and the
                            ' label, so the value saved for the day is the file name without
                            ' ".ini".
                            .Add(System.Net.WebUtility.HtmlEncode(sConfigToLoad))
                            TextLine = 650
                            .Add("'>")
                            TextLine = 660
                            .Add(System.Net.WebUtility.HtmlEncode(sConfigToLoad))
                            TextLine = 670
                            .Add(" - ")
                            TextLine = 680
                            .Add(Item("Date").ToString)
                            TextLine = 690
                            .Add("</option>")
                            TextLine = 700
                            TextLine = 710
                        Next
                        TextLine = 720
                        TextLine = 730
                        .Add("</select>")
                        TextLine = 740
                        ' The finished dropdown is wrapped in one table cell of the outer page;
                        ' data's text is read before it is disposed.
                        line.Add(FormatCell(data.Value, TABLEROWODD, "1", "Center"))
                        data.Dispose()
                        TextLine = 750
                    End With
                End Using
                TextLine = 760
                With line
                    TextLine = 770
                    .Add("</tr></table>")
                    TextLine = 780
                    .Add("<br>")
                    TextLine = 790
                    .Add("<img alt=' ' src='/dalraTo/Images/Sensors/blank3.gif'>")
                    TextLine = 800
                    .Add("<br>")
                    TextLine = 810
                    .Add("<form><input type='button' name='Close' value='Close' onclick='javascript:window.close();'>")
                    .Add("<input type='hidden' name='complete' value='1'>")
                    TextLine = 820
                    .Add("</form>")
                    TextLine = 830
                    ' sConfigToLoad is reused here to hold the finished page's HTML, which is
                    ' returned after the Using block.
                    sConfigToLoad = .Value
                    .Dispose()
                    TextLine = 840
                End With
            End Using
            ScheduleConfigASP = sConfigToLoad
        Catch ex As Exception
            TextLine = 870
            ' As with the calendar, any exception returns an empty page with only the message
            ' logged.
            hsWritelogEx("dalraTo", "ScheduleConfigASP", ex.Message)
            ScheduleConfigASP = ""
        End Try
    End Function
End Module
