' Builds and handles the "Timed Programs" web page for sprinkler areas. ProgramPage wraps
' Program_ASP, which reads the sort setting and, when a full form has been posted by a non-guest,
' saves state and applies the posted start times and zone minutes through
' AcceptTimedProgramSelections. It then predicts the next water time and renders the page: header,
' Save button, the table from AddTimedProgram, and footer. AddTimedProgram and
' AcceptTimedProgramSelections pick areas by the same test (area used, control strategy below
' rtiMEASURED) and map zones to keys the same way, so the form field names one writes are the ones
' the other reads.
Imports System.Globalization

Module ProgramASP
    ''' <summary>
    ''' True only when the SortKey setting, with its quotes removed, equals "true" ignoring case; it
    ''' is set again on every page build.
    ''' </summary>
    Dim bAreaSort As Boolean

    ''' <summary>
    ''' Any exception from building the page is logged, and an empty string is returned instead of
    ''' HTML.
    ''' </summary>
    Function ProgramPage(ByVal RequestObject) As String
        Dim iCount As Integer
        Try

            iCount = 40
            ProgramPage = Program_ASP(RequestObject)

        Catch ex As Exception
            iCount = 70
            Common.hsWritelogEx("dalraTo", "ProgramPage", ex.Message)
            ProgramPage = ""
        End Try
    End Function

    Private Function Program_ASP(ByVal oRequest) As String
        Dim sTempS As String
        Dim iCount As Integer
        Try

            ' Quote characters are stripped so that a value stored as "true" in quotes still
            ' compares equal to true below.
            sTempS = Replace(GlobalData.hs.GetIniSetting("Sprinklers", "SortKey", "false", "dalraTo_State.ini"), """", "")
            iCount = 30
            MinutesForWeek()
            iCount = 40
            ' Example: "TRUE" gives True; "" or "yes" gives False.
            bAreaSort = If(sTempS = "" OrElse sTempS.ToLower <> "true", False, True)
            iCount = 50

            sTempS = "clientinput"
            ' The page's own form carries the hidden clientinput field, so a non-empty value means
            ' this is a post-back. Posts from guests are ignored.
            If hsForm(oRequest, sTempS) <> "" AndAlso Not gGuest Then
                iCount = 60
                sTempS = "complete"
                ' The hidden "complete" field is written only after the program table, so a post
                ' without it comes from a page that did not finish loading. Its changes are
                ' rejected and logged.
                If hsForm(oRequest, sTempS) = "" Then
                    iCount = 70
                    hsWritelog("dalraTo", "Program Changes not accepted due to detection of error during load of page")
                    iCount = 80
                Else
                    iCount = 90
                    SaveState()
                    iCount = 100
                    AcceptTimedProgramSelections(oRequest)
                    iCount = 110
                End If
                iCount = 120
            End If

            iCount = 130
            gLastErrorNumber = ""
            iCount = 140
            If rtbDebugLog Then
                iCount = 150
                hsWritelog("dalraTo Debug", "ProgramASP PredictNextWater")
                iCount = 160
            End If


            iCount = 170
            ' Runs after any posted changes have been applied, so the prediction follows the new
            ' settings.
            PredictNextWaterTime()

            Using fs As New FastString

                iCount = 180
                fs.Add("<html><head>")
                iCount = 190
                If bHeaderHelp Then
                    iCount = 200
                    AddPopupHelp(fs)	    'Add in the popup help code and div 
                    iCount = 210
                End If
                iCount = 220

                AddSaveAndWait(fs)

                iCount = 280
                ' There are three header variants: sprinkler links under HS3, a full custom header
                ' titled "Timed Programs" with the version, or a bare header when
                ' excludeHeaderAndFooter is set.
                If HS3 = True Then
                    fs.Add(Headers.AddSprinklerLinks(oRequest))
                    iCount = 201
                ElseIf excludeHeaderAndFooter = False Then
                    Using sb As New FastString
                        With sb
                            iCount = 300
                            .Add("Timed Programs")
                            iCount = 310
                            .Add(gDisplayVersion)
                            iCount = 320
                            fs.Add(HTMLIncludes.CustomHeader(.Value, gOnLoad, bca, "x", styleSheet, "", "", "", "", "", "", oRequest))
                            .Dispose()
                            iCount = 330
                        End With
                    End Using
                    iCount = 340
                Else
                    iCount = 350
                    fs.Add(HTMLIncludes.CustomHeader("", gOnLoad, "", "x", "", "no", "0", "no", "no", "", "yes", oRequest))
                    iCount = 360
                End If
                iCount = 370
                fs.Add("<div id=""overDiv"" style=""position:absolute; visibility:hidden; z-index:1000;""></div>")

                iCount = 380
                fs.Add("<div><center><small>")
                iCount = 390
                fs.Add("<form name='control' method='post'>")
                iCount = 400
                fs.Add("<input type='hidden' name='clientinput' value='yes'>")
                iCount = 410
                fs.Add("<input type='hidden' name='page' value='program'>")
                ' Guests get no Save button, which matches the guest check on post-back above.
                If Not gGuest Then
                    iCount = 420
                    fs.Add("<table><tr><td>")
                    iCount = 430
                    fs.Add("<div id=""save""><table><tr><td>")
                    iCount = 440
                    ' The button calls the SaveAndWait script that AddSaveAndWait placed in the
                    ' head.
                    fs.Add(FormatCell("<input onClick=""javascript:SaveAndWait();"" type='button' name ='UpdateButton' value='Save Changes'>", GlobalData.TABLEROWEVEN, "1", "Center"))
                    iCount = 450

                    iCount = 460
                    fs.Add("</table></div>")
                    iCount = 470
                    fs.Add("<tr><td>&nbsp;</td></tr>")
                    iCount = 480
                    fs.Add("</table>")
                End If
                iCount = 490
                AddTimedProgram(fs)

                ' Must stay after AddTimedProgram: its presence is what tells a later post-back
                ' that the whole form arrived.
                fs.Add("<input type='hidden' name='complete' value='1'>")
                iCount = 500
                fs.Add("</form></small></center></div>")

                iCount = 510
                ' The footer is left out when the parent runs stand-alone.
                If Not rtbParentIsStandAlone Then
                    iCount = 520
                    fs.Add(HTMLIncludes.customfooter())
                    iCount = 530
                End If
                iCount = 540
                sTempS = fs.Value
                iCount = 550
            End Using
            Program_ASP = sTempS
        Catch ex As Exception
            iCount = 580
            Common.hsWritelogEx("dalraTo", "ProgramASP", ex.Message)
            Program_ASP = ""
        End Try
    End Function

    ''' <summary>
    ''' Writes one block per qualifying area among the fixed areas 0 to 7. Each block has a row of
    ''' start-time inputs, then one row of auto-minute inputs per keyed zone in that area. A start
    ''' time of 1500 marks the first unused slot. That slot is shown as an empty input so a new time
    ''' can be entered, and iStartColumn becomes the index of the last filled slot. Example: slots 0
    ''' to 2 filled and slot 3 at 1500 gives inputs StartTime1 to StartTime4, iStartColumn = 2, four
    ''' "Mins" headers, and zone inputs 0 to 2 plus a blank input 3.
    ''' </summary>
    Public Sub AddTimedProgram(ByRef fs As FastString)
        Dim iCount As Integer
        Dim sTemp() As String
        Dim bNoZoneKey As Boolean
        Dim bSemaphoreInx As Boolean
        Dim iStartColumn As Short
        Dim x As Short
        Dim y As Short
        Dim sAutoMinsMode As String
        Dim sAutoMins As String
        Dim iSize As Short
        Dim sDeviceCode As String
        Dim sDeviceCodeString As String = ""
        Dim sPlus As String
        Dim sArea As String
        Dim sSetup As String
        Try

            iCount = 20
            fs.Add("<Table width='" & gTableWidth & "' border='5' frame='box'><tr>")
            iCount = 30
            For area As Short = 0 To 7
                iCount = 40
                If RTData.rtbAreaIsUsed(area) And RTData.rtiAreaControlStrategy(area) < RTData.rtiMEASURED Then
                    iCount = 50
                    If Not gAreaName(area) = "" Then
                        iCount = 60
                        sArea = " (" & gAreaName(area) & ")"
                        iCount = 70
                    Else
                        iCount = 80
                        sArea = ""
                        iCount = 90
                    End If
                    iCount = 100
                    fs.Add(FormatCell("Area " & (area + 1) & sArea & " Program Times", "TABLEHEADERright", "1", "Right"))
                    iCount = 110

                    ' Stays 23 when all 24 slots hold times. The zone rows then get inputs 0 to 23
                    ' plus a blank input 24.
                    iStartColumn = 23
                    iCount = 120
                    For x = 0 To 23
                        iCount = 130
                        If Not (RTData.rtiAreaStartTime(area, x) = 1500) Then
                            ' there is a time here
                            iCount = 140
                            ' Concatenates the one-based slot and the area, e.g. slot 3 of area 0
                            ' gives "30", and slot 12 of area 1 gives "121".
                            sSetup = (x + 1) & CStr(area)
                            iCount = 150
                            ' Bias 2 prefixes "S+" and bias 1 prefixes "R+". The later "++"
                            ' replacement makes a stored "+15" with bias 1 show as "R+15", not
                            ' "R++15".
                            iSize = Val(hs.GetIniSetting("AREA", "AreaTimeBias" & sSetup, "0", "dalraTo.ini")) ' mean no set zone stime
                            iCount = 160
                            If iSize = 2 Then
                                iCount = 170
                                sPlus = "S+"
                                iCount = 180
                            ElseIf iSize = 1 Then
                                iCount = 190
                                sPlus = "R+"
                                iCount = 200
                            Else
                                iCount = 210
                                sPlus = ""
                                iCount = 220
                            End If
                            iCount = 230
                            fs.Add(FormatCell((x + 1) & "<br><input type='text' name='StartTime" & (x + 1) & "_" & area & "' size='3' value='" & System.Net.WebUtility.HtmlEncode(Replace(sPlus & hs.GetIniSetting("AREA", "startTime" & sSetup, "", "dalraTo.ini"), "++", "+")) & "'>", GlobalData.TABLEHEADER, "1", "Center"))
                            iCount = 240
                        Else
                            iCount = 250
                            fs.Add(FormatCell((x + 1) & "<br><input type='text' name='StartTime" & (x + 1) & "_" & area & "' size='3' value=''>", GlobalData.TABLEHEADER, "1", "Center"))
                            iCount = 260
                            ' Becomes -1 when the very first slot is empty. The zone rows then
                            ' hold only the single blank input 0.
                            iStartColumn = x - 1
                            iCount = 270
                            Exit For
                        End If
                        iCount = 290
                    Next
                    iCount = 300
                    fs.Add("</tr>")

                    iCount = 310
                    ' The "Zone Auto Time" header row is written once per area, before its first
                    ' qualifying zone. An area with no such zone gets no header row.
                    bSemaphoreInx = True
                    iCount = 320
                    sAutoMinsMode = ""
                    For iZone As Short = 0 To RTData.rtiZoneUbound
                        iCount = 330
                        iCount = 340
                        sDeviceCode = RTData.rtsZoneDeviceCode(iZone)
                        iCount = 350
                        ' Zones whose device code is not in Rain8DeviceDictionary are left out of
                        ' the table.
                        bNoZoneKey = Not GlobalData.Rain8DeviceDictionary.ContainsKey(sDeviceCode)
                        ' The zone's key comes from its Rain8 entry formatted as
                        ' "Version:Unit:Valve" and looked up in rtoZoneKeyDictionary. A zone
                        ' missing from either dictionary is left out.
                        If Not bNoZoneKey Then
                            With GlobalData.Rain8DeviceDictionary(sDeviceCode)
                                iCount = 360
                                sDeviceCodeString = .Version & ":" & .Unit & ":" & .Valve
                            End With
                        End If
                        iCount = 370
                        If Not bNoZoneKey AndAlso RTData.rtoZoneKeyDictionary.ContainsKey(sDeviceCodeString) Then
                            iCount = 380
                            sAutoMinsMode = RTData.rtoZoneKeyDictionary(sDeviceCodeString)
                            iCount = 390
                            ' AutoMins holds one entry per start slot, separated by semicolons. An
                            ' empty setting is treated as "0".
                            sAutoMins = hs.GetIniSetting("ZONES", "AutoMins" & sAutoMinsMode, "", "dalraTo.ini")
                            iCount = 400
                            If sAutoMins = "" Then
                                iCount = 410
                                sAutoMins = "0"
                                iCount = 420
                            End If
                            sTemp = Split(sAutoMins, ";")
                            iCount = 430
                            ' Pads to 24 entries, or cuts longer lists to 24, so indexing up to
                            ' slot 23 cannot run past the end.
                            ReDim Preserve sTemp(23)
                            bNoZoneKey = False
                        Else
                            bNoZoneKey = True
                        End If
                        iCount = 440
                        ' ensure that it is a valid device
                        If bNoZoneKey = False Then
                            iCount = 450
                            ' Only zones assigned to the area being drawn get a row in its block.
                            If RTData.rtiZoneArea(iZone) = area Then
                                iCount = 460
                                If bSemaphoreInx = True Then

                                    iCount = 470
                                    fs.Add(FormatCell("Zone Auto Time", "TABLEHEADERleft", "1", "Left"))
                                    iCount = 480
                                    ' Runs to iStartColumn + 1 so there is one header for each
                                    ' filled slot plus the blank trailing column.
                                    For y = 0 To iStartColumn + 1
                                        iCount = 490
                                        fs.Add(FormatCell("Mins", GlobalData.TABLEHEADER, "1", "Center"))
                                        iCount = 510
                                    Next
                                    iCount = 520
                                    bSemaphoreInx = False
                                    iCount = 530
                                End If
                                iCount = 540
                                fs.Add("<tr>")
                                iCount = 550
                                fs.Add(FormatCell(WiringASP.ValidateWiringDC(sDeviceCode, True), GlobalData.TABLEROWODD, "1", "Left"))
                                iCount = 560
                                For y = 0 To iStartColumn
                                    iCount = 580
                                    ' A missing entry shows the first slot's value, e.g. "10;;15"
                                    ' shows 10 in the second column.
                                    If sTemp(y) = "" Then
                                        iCount = 590
                                        sTemp(y) = sTemp(0)
                                        iCount = 600
                                    End If
                                    iCount = 610
                                    ' An entry whose part after the colon is zero is shown without
                                    ' it. For "10:0", InStr gives 3, Substring(3) is "0", so "10"
                                    ' is shown. "10:5" is kept as it is.
                                    x = InStr(sTemp(y), ":")
                                    iCount = 620
                                    If x > 0 Then
                                        iCount = 630
                                        If Not (sTemp(y) = "") AndAlso Val(sTemp(y).Substring(x)) = 0.0 Then
                                            iCount = 640
                                            sTemp(y) = sTemp(y).Substring(0, x - 1)
                                            iCount = 650
                                        End If
                                        iCount = 660
                                    End If
                                    iCount = 670
                                    fs.Add(FormatCell("<input type='text' name='AutoTime" & _
                                                      sAutoMinsMode & "_" & y & "' value='" & System.Net.WebUtility.HtmlEncode(sTemp(y)) & _
                                                      "' size='3'>", GlobalData.TABLEROWODD, "1", _
                                                      "Center"))
                                    iCount = 690
                                Next
                                iCount = 700
                                ' After the loop, y equals iStartColumn + 1, so this blank input
                                ' lines up with the empty start-time slot.
                                fs.Add(FormatCell("<input type='text' name='AutoTime" & sAutoMinsMode & "_" & y & _
                                                  "' value='' size='3'>", GlobalData.TABLEROWODD, "1", "Center"))
                                iCount = 705
                                fs.Add("</tr>")
                                iCount = 720
                            End If
                            iCount = 730
                        End If
                        iCount = 740
                    Next
                    iCount = 750
                End If
                iCount = 760
            Next

            iCount = 770
            fs.Add("</table>")
            iCount = 780

        Catch ex As Exception
            iCount = 790
            ' The log names the last zone key string built, which helps locate the zone that
            ' failed.
            Common.hsWritelogEx("dalraTo", "ProgramASP AddTimedProgram " & sDeviceCodeString, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Reads back the page's fields for each qualifying area and zone. Start times are saved slot
    ''' by slot to dalraTo.ini, the zone minutes are passed to ZoneTimeASP by zone key, and the ini
    ''' cache is then flushed and synced.
    ''' </summary>
    Public Sub AcceptTimedProgramSelections(ByVal oRequest)
        Dim iCount As Integer
        Dim area As Short
        Dim iZone As Short
        Dim x As Short
        Dim sTemp As String
        Dim sZoneKey As String
        Dim sDeviceCodeString As String
        Dim v As String
        Try

            iCount = 20
            For area = 0 To RTData.rtiAreaUbound
                iCount = 30
                If RTData.rtiAreaControlStrategy(area) < RTData.rtiMEASURED And _
                        RTData.rtbAreaIsUsed(area) Then
                    iCount = 40
                    For x = 0 To 23
                        iCount = 50
                        sTemp = "StartTime" & x + 1 & "_" & area
                        iCount = 60
                        ' Removes the "R" and "S" letters that AddTimedProgram put in front, so
                        ' "R+15" is saved as "+15". Replace compares case-sensitively by default,
                        ' so lowercase letters stay.
                        v = Replace(Replace(hsForm(oRequest, sTemp), "R", ""), "S", "")
                        iCount = 70
                        hs.SaveIniSetting("AREA", "startTime" & (x + 1) & area, v, "dalraTo.ini")
                        iCount = 80
                        ' Checked after saving, so the blank slot at the first 1500 is saved too
                        ' and a newly typed time is kept.
                        If RTData.rtiAreaStartTime(area, x) = 1500 Then
                            iCount = 100
                            Exit For
                        End If
                        iCount = 110
                    Next
                End If
                iCount = 120
                ' Runs for every area, used or not. It reads the RTData arrays, which this routine
                ' does not update from the posted values.
                RTData.rtiAreaNextStartTime(area) = RTData.rtiAreaStartTime(area, RTData.rtiAreaTimeSlot(area))
                iCount = 130
            Next
            iCount = 140
            For iZone = 0 To RTData.rtiZoneUbound
                iCount = 150
                area = RTData.rtiZoneArea(iZone)
                iCount = 160
                ' Zones with a negative area are skipped before area is used as an index.
                If area >= 0 Then
                    iCount = 170
                    If RTData.rtbAreaIsUsed(area) And RTData.rtiAreaControlStrategy(area) < RTData.rtiMEASURED Then
                        iCount = 180
                        ' Holds the raw device code only for the dictionary lookup; it is then
                        ' replaced by the "Version:Unit:Valve" key string.
                        sDeviceCodeString = RTData.rtsZoneDeviceCode(iZone)
                        iCount = 190
                        ' As in the page builder, zones without a device or key entry are skipped.
                        If GlobalData.Rain8DeviceDictionary.ContainsKey(sDeviceCodeString) Then
                        With GlobalData.Rain8DeviceDictionary(sDeviceCodeString)
                            iCount = 200
                            sDeviceCodeString = .Version & ":" & .Unit & ":" & .Valve
                            iCount = 210
                            If RTData.rtoZoneKeyDictionary.ContainsKey(sDeviceCodeString) Then
                                sZoneKey = RTData.rtoZoneKeyDictionary(sDeviceCodeString)
                                iCount = 220
                                ZoneTimeASP.AcceptZoneTimeChanges(oRequest, sZoneKey)
                            End If
                            iCount = 230
                        End With
                        End If

                        iCount = 240
                    End If

                    iCount = 250
                End If
                iCount = 260
            Next
            iCount = 270
            ' The ini cache is flushed once, after all settings have been saved and before
            ' ASPIniSync runs.
            hs.FlushIniCache()
            iCount = 280
            ASPIniSync()
        Catch ex As Exception
            iCount = 300
            Common.hsWritelogEx("dalraTo", "ProgramASP AcceptTimedProgramSelections", ex.Message)
        End Try
    End Sub

End Module
