' Serves an HTML form for editing the per-slot run times of one area row, and applies the values
' when the form is posted back. ZoneTimePage_ handles both cases. A call without the hidden
' "clientinput" field builds the page from the ini settings "Valve" and "AutoMins" plus the
' in-memory start-time table. A post that carries the field is passed to AcceptZoneTimeChanges
' instead. The page names each input AutoTime<row>_<slot>, and the accept routine reads those same
' keys back, so the two must change together. Accepted values go to the zone duration arrays and
' the ini file, and the month's durations are then recomputed.
Option Strict Off
Option Explicit On

Imports System
Imports System.Net

Module ZoneTimeASP

    Dim sSort As String
    Dim bAscending As Boolean

    ''' <summary>
    ''' Swaps the argument order and delegates to ZoneTimePage_.
    ''' </summary>
    Public Function ZoneTimePage(ByVal RequestObject As Object, ByVal sAreaRow As String) As String

        Return ZoneTimePage_(sAreaRow, RequestObject)

    End Function

    ''' <summary>
    ''' Returns one of three things: the form HTML, a small page that closes its own window after a
    ''' post, or an empty string when an exception is caught and logged.
    ''' </summary>
    Public Function ZoneTimePage_(ByVal sAreaRow As String, ByVal oRequest As Object) As String
        Dim sOut As String
        Dim iStep As Integer

        Dim sEvent As String
        Dim sParent, sDevName As String
        Dim oDev
        Dim R As Short
        Dim iDevRef As Integer

        Dim sAreaAutoTimes As String
        Dim aSplitAreaAutoTimes() As String
        Dim sAreaStartTime As String
        Dim iAreaAutoMins As Integer

        Dim C As Short
        Dim oAreaStartTimes(23) As Short

        Dim sDisplayAreaStartTime As String

        Try
            iStep = 20

            sEvent = hsForm(oRequest, "clientinput")

            If sEvent <> "" Then

                iStep = 30
                ' The "complete" hidden input is written as the last field of the form, so a post
                ' without it means the page did not finish loading; such a post is logged and no
                ' changes are applied.
                sEvent = hsForm(oRequest, "complete")
                If sEvent = "" Then
                    iStep = 50
                    hsWritelog("dalraTo", "Zone time changes not accepted due to detection of error during load of page")
                    iStep = 60
                Else
                    iStep = 70
                    SaveState()
                    iStep = 80
                    AcceptZoneTimeChanges(oRequest, sAreaRow)
                    iStep = 90
                End If

                iStep = 100
                ZoneTimePage_ = "<HTML><Body onload='javascript:window.close();'></body></html>"
                iStep = 110
                Exit Function
            End If

            iStep = 130
            gLastErrorNumber = ""

            iStep = 140
            ' Only the first character of the row key becomes the index R, through Val. So "3" and
            ' "3x" both give 3, and a non-digit gives 0. An empty sAreaRow throws here and ends in
            ' the Catch.
            R = CShort(Val(sAreaRow.Substring(0, 1)))

            iStep = 150
            sParent = ""
            iStep = 160
            sEvent = hs.GetIniSetting("ZONES", "Valve" & sAreaRow, "", "dalraTo.ini")
            iStep = 170
            ' A setting longer than 3 characters is a unit key, looked up in Rain8UnitDictionary
            ' for its device code; an unknown key leaves sParent empty. A shorter setting is used
            ' as the device code itself.
            If sEvent.Length > 3 Then
                iStep = 180
                If Rain8UnitDictionary.ContainsKey(sEvent) Then
                    iStep = 190
                    sParent = Rain8UnitDictionary(sEvent).DC
                    iStep = 200
                End If
                iStep = 210
            Else
                iStep = 220
                sParent = CStr(sEvent)
                iStep = 230
            End If

            iStep = 240
            iDevRef = hs.DeviceExists(sParent)

            iStep = 250
            ' DeviceExists returns -1 when no device matches, and the title then falls back to a
            ' fixed text.
            If iDevRef = -1 Then
                iStep = 260
                sDisplayAreaStartTime = "Unknown Zone Auto Times"
                iStep = 270
            Else
                iStep = 280
                oDev = hs.GetDevice(iDevRef)


                iStep = 290
                If rtbParentIsStandAlone Then
                    iStep = 300
                    sDisplayAreaStartTime = "[" & sEvent & "] " & oDev.name & " Auto Times"
                    iStep = 310
                Else
                    ' HS3 selects the accessor calls for location and name. Otherwise they are
                    ' read late-bound from oDev, which Option Strict Off allows.
                    If HS3 Then
                        iStep = 320
                        sDisplayAreaStartTime = "[" & sEvent & "] " & oHS.Device_Location(oDev) & " " & oHS.Device_Name(oDev) & " Auto Times"
                    Else
                        iStep = 321
                        sDisplayAreaStartTime = "[" & sEvent & "] " & oDev.Location & " " & oDev.name & " Auto Times"
                    End If
                    iStep = 330
                End If

                iStep = 340
                oDev = Nothing
                iStep = 350

            End If


            iStep = 360
            Dim oPage As New FastString

            iStep = 370
            oPage.Add("<html><head>")
            iStep = 380
            oPage.Add("<title>")
            iStep = 390
            oPage.Add(sDisplayAreaStartTime)
            iStep = 400
            oPage.Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
            iStep = 410
            oPage.Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
            iStep = 420
            oPage.Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
            iStep = 430
            oPage.Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
            iStep = 440
            oPage.Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
            iStep = 450
            oPage.Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
            iStep = 460
            oPage.Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
            iStep = 470
            oPage.Add("</title><link rel=""stylesheet"" type=""text/css"" href=""/" & styleSheet & " "">")
            iStep = 480
            oPage.Add("<meta HTTP-EQUIV=""EXPIRES"" CONTENT=""0""><meta HTTP-EQUIV=""Pragma"" CONTENT=""no-cache"">")

            iStep = 490
            oPage.Add("<div id=""overDiv"" style=""position:absolute; visibility:hidden; z-index:1000;""></div>")

            iStep = 500
            oPage.Add("</head><body  style="" background-color: " & bca & "; "">")

            iStep = 510
            oPage.Add("<div><center><small>")
            iStep = 520
            oPage.Add("<form name='control' method='post'>")

            iStep = 530
            oPage.Add("<input type='hidden' name='clientinput' value='yes'>")

            iStep = 540
            oPage.Add("<input type='hidden' name='page' value='zonetime" & WebUtility.HtmlEncode(sAreaRow) & "'>")

            iStep = 550
            oPage.Add("<table><tr><td align='center'>")

            iStep = 560
            oPage.Add("<input type='submit' name ='UpdateButton' value='Save Changes'>")
            iStep = 570
            oPage.Add("</tr><tr>&nbsp;</tr>")
            iStep = 580
            oPage.Add("</table>")


            iStep = 590
            oPage.Add("<table border='1' frame='box'>")

            iStep = 600
            oPage.Add(FormatCell("Area Start Time", TABLEHEADER, "1", "Center"))
            iStep = 610
            oPage.Add(FormatCell("Zone Auto Time", TABLEHEADER, "1", "Center"))
            iStep = 620
            oPage.Add("</tr>")

            iStep = 630
            sAreaAutoTimes = hs.GetIniSetting("ZONES", "AutoMins" & sAreaRow, "", "dalraTo.ini")

            iStep = 640
            If sAreaAutoTimes = "" Then
                iStep = 650
                ' With no saved times, a single empty entry stands in, so the padding and slot
                ' filling below still work.
                ReDim aSplitAreaAutoTimes(0)
                aSplitAreaAutoTimes(0) = ""
                iStep = 660
            Else
                iStep = 670
                aSplitAreaAutoTimes = Split(sAreaAutoTimes, ";")
                iStep = 680
            End If

            iStep = 690
            ' Pads or truncates the list to exactly 24 slots. Padded entries are Nothing, which
            ' VB's = treats as equal to "", so the loop fills them from slot 0.
            ReDim Preserve aSplitAreaAutoTimes(23)

            iStep = 700
            For C = 0 To 23

                iStep = 710
                ' A start time of 1500 ends the list, so rows are produced only for the slots
                ' before it.
                If rtiAreaStartTime(R, C) = 1500 Then
                    iStep = 720
                    Exit For
                End If

                If aSplitAreaAutoTimes(C) = "" Then
                    iStep = 740
                    aSplitAreaAutoTimes(C) = aSplitAreaAutoTimes(0)
                    iStep = 750
                End If

                iStep = 760
                oPage.Add("<tr>")
                ' Prefixing "0" and keeping the last two characters gives two-digit labels: C=0
                ' gives "01" and C=11 gives "012", shown as "12".
                sEvent = "0" & CStr(C + 1)
                iStep = 770
                ' The start time in minutes is added to OADate zero (midnight) and formatted; for
                ' example, 390 shows as "06:30".
                oPage.Add(FormatCell(sEvent.Substring(sEvent.Length - 2) & "&nbsp;&nbsp;[" & DateAdd(DateInterval.Minute, rtiAreaStartTime(R, C), Date.FromOADate(0)).ToString("HH:mm") & "]", TABLEROWODD, "1", "Center"))
                iStep = 780
                ' Each input is named AutoTime<row>_<slot>, and AcceptZoneTimeChanges reads it
                ' back under that name.
                oPage.Add(FormatCell("<input type='text' size='2' name='AutoTime" & WebUtility.HtmlEncode(sAreaRow) & "_" & C & "' value='" & WebUtility.HtmlEncode(aSplitAreaAutoTimes(C)) & "'>&nbsp;mins", TABLEROWODD, "1", "Center"))
                iStep = 790
                oPage.Add("</tr>")
                iStep = 800

            Next C

            iStep = 810
            oPage.Add("</table>")

            iStep = 820
            oPage.Add("<table><tr>&nbsp;</tr><tr>")

            iStep = 830
            oPage.Add("<input type='button' name='Close' value='Close' onclick='javascript:window.close();'></tr></table>")
            ' Must stay the last field so its arrival proves the whole form was sent.
            oPage.Add("<input type='hidden' name='complete' value='1'>")


            iStep = 840
            oPage.Add("</form></div></center></small>")

            iStep = 850
            oPage.Add("</body></html>")

            iStep = 860
            ZoneTimePage_ = oPage.Value

        Catch ex As Exception
            iStep = 890
            ' On any failure the error message is logged with the row key, and an empty page is
            ' returned.
            hsWritelogEx("dalraTo", "ZoneTimeASP " & sAreaRow, ex.Message)
            ZoneTimePage_ = ""

        End Try
    End Function



    Public Sub AcceptZoneTimeChanges(ByVal oRequest As Object, ByVal sAreaRow As String)

        Dim aAutoTime(23) As String


        Dim AutoAt As Short

        Dim AckHigh As Short
        Dim iColon As Integer
        Dim sAutoTime As String
        Dim sParent As String
        Dim C As Short
        Dim R As Short

        Dim sEvent As String
        Dim sParent1 As String
        sParent = hs.GetIniSetting("ZONES", "Valve" & sAreaRow, "", "dalraTo.ini")

        Dim sFKey As String

        Dim iZone As Short
        Dim hZone As Short

        ' Resolves the device code the same way the page does, upper-cased so the match below
        ' ignores case. A key missing from the dictionary gives "Unknown". An empty device code
        ' can never match, because zones with empty codes are skipped.
        If sParent.Length > 3 AndAlso Rain8UnitDictionary.ContainsKey(sParent) Then
            sParent1 = Rain8UnitDictionary(sParent).DC
            If sParent1 <> "" Then sParent1 = sParent1.ToUpper
        ElseIf sParent.Length <= 3 Then
            ' Short settings are the device code itself, as when the page is built.
            sParent1 = sParent.ToUpper
        Else
            sParent1 = "Unknown"
        End If

        hZone = -1
        ' The first zone in 0..rtiZoneUbound whose code matches wins.
        For C = 0 To rtiZoneUbound
            If rtsZoneDeviceCode(C) = "" OrElse rtsZoneDeviceCode(C).ToUpper <> sParent1 Then
                Continue For
            End If
            hZone = C
            Exit For
        Next C

        ' When no zone matches, nothing is written to the arrays or the ini file; only a debug
        ' line is logged.
        If hZone = -1 Then
            hsWritelog("dalraTo Debug", "AcceptZoneTimeChanges-Changes not saved, Unable to find Zone for ini Index " & sAreaRow & ", DC=" & sParent1)
            Exit Sub
        End If


        ' Slot 0 starts as "", so an empty first field stays empty. Any later empty or absent
        ' field copies slot 0, including the slots beyond the rows the page showed.
        aAutoTime(0) = ""
        sFKey = "AutoTime" & sAreaRow & "_"
        For AutoAt = 0 To 23

            sEvent = sFKey & CStr(AutoAt)
            sAutoTime = hsForm(oRequest, sEvent)

            If sAutoTime = "" Then
                sAutoTime = aAutoTime(0)
            End If
            aAutoTime(AutoAt) = sAutoTime
            ' For "10:30", InStr gives 3 (it counts from 1), so Substring(3) is "30" and the
            ' seconds are 30. Val("10:30") stops at the colon, so the duration is 10 minutes.
            ' Without a colon, the seconds are 0.
            iColon = InStr(sAutoTime, ":")
            If iColon > 0 Then
                rtiZoneDurationSeconds(AutoAt, hZone) = CInt(Val(sAutoTime.Substring(iColon)))
            Else
                rtiZoneDurationSeconds(AutoAt, hZone) = 0
            End If
            rtiZoneDuration(AutoAt, hZone) = CShort(Val(sAutoTime))



        Next AutoAt
        ' Stored as a ";"-joined list, the same format the page splits when it loads.
        hs.SaveIniSetting("ZONES", "AutoMins" & sAreaRow, Join(aAutoTime, ";"), "dalraTo.ini")

        ' The durations are recomputed after the arrays change, and the ini cache is flushed after
        ' the save.
        oRealTimeClass.ComputeThisMonthsDurations()
        hs.FlushIniCache()

    End Sub


End Module
