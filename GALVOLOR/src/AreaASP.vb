' Renders the Area Setup web page as one HTML string, and on a posted form passes the submitted
' values to AcceptAreaChanges before rendering. AreaPage delegates to BuildAreaPage. BuildAreaPage
' writes the head and the save script, rebuilds the in-use Rain8 valve dictionaries, then calls
' the Add* section builders in a fixed order for area 0 and each used area, all appending to one
' shared FastString. Module state ties these together: bCalcEntryError holds per-area flags that
' are shown once and then cleared, gAreaHeader is set per area before its sections read it, and
' SortedRain8InUseDictionary lives only for one render. BuildRain8InUseDictionary must run before
' the sorted copy is made, and the hidden 'complete' field emitted last is what lets the next post
' be accepted.
Option Explicit On 

Imports System.Collections.Generic

Partial Friend Module AreaASP
    Private bTimePassedChanged As Boolean
    ''' <summary>
    ''' Keys are ordered and compared with CurrentCultureIgnoreCase, so keys differing only in
    ''' letter case count as the same entry.
    ''' </summary>
    Private SortedRain8InUseDictionary As SortedDictionary(Of String, String)
    Private Const PULLDOWN_ZONE As Short = 0
    Private Const PULLDOWN_PUMP As Short = 1
    Private Const PULLDOWN_FERT As Short = 2
    ''' <summary>
    ''' Eight flags, one per area index 0 through 7; every flag is reset whenever the page is
    ''' requested without client input.
    ''' </summary>
    Private bCalcEntryError(7) As Boolean

    ''' <summary>
    ''' Returns the finished page, or an empty string after logging under 'dalraTo' if building
    ''' throws; BuildAreaPage also returns an empty string from its own catch, so callers should
    ''' treat an empty result as failure.
    ''' </summary>
    Public Function AreaPage(ByVal RequestObject As Object) As String
        Try
40:         AreaPage = BuildAreaPage(RequestObject)
        Catch ex As Exception
70:         Common.hsWritelogEx("dalraTo", "AreaPage", ex.Message)
            AreaPage = ""
        End Try
    End Function
    ''' <summary>
    ''' With 'clientinput' set and a non-guest user, the post is applied only when 'complete' is
    ''' also present; otherwise the rejection is logged. A request without client input instead
    ''' clears every area's error flag.
    ''' </summary>
    Public Function BuildAreaPage(ByVal oRequest As Object) As String
        Try
            Dim iArea As Short
            Dim bMultipleAreas As Boolean
            Dim sTitle As String
            Dim sHTML As String

            ' fs collects the whole page; its Value is captured into sHTML before Dispose so the
            ' text survives leaving the Using block.
            Using fs As New FastString
                Common.TraceMessage("Area Start")

20:             Dim sClientInput As String = Common.hsForm(oRequest, "clientinput")
30:             If sClientInput <> "" AndAlso Not GlobalData.gGuest Then
40:                 If Common.hsForm(oRequest, "complete") = "" Then
50:                     Common.hsWritelog("dalraTo", "Area Changes not accepted due to detection of error during load of page")
60:                 Else
                        ' Database.SaveState is called before AcceptAreaChanges, so whatever it
                        ' records reflects the state prior to applying the submission.
                        Common.TraceMessage("Area Save State")
70:                     Database.SaveState()
                        'Accept new setup state regardless of format errors
                        Common.TraceMessage("Area AcceptChange")
80:                     AcceptAreaChanges(oRequest)
                        Common.TraceMessage("Area AcceptChange Done")
90:                 End If
100:            Else
110:                For iArea = 0 To RTData.rtiAreaUbound
120:                    bCalcEntryError(iArea) = False
130:                Next
140:            End If
                ' gLastErrorNumber is cleared at the start of every build, after any submitted
                ' changes have been applied.
                Common.TraceMessage("Area Build Start")
150:            GlobalData.gLastErrorNumber = ""
160:            fs.Add("<html><head>")
170:            If bHeaderHelp = True Then
180:                HelpASP.AddPopupHelp(fs)
190:            End If
200:            AddSaveAndWait(fs)
210:            If GlobalData.HS3 Then
                    ' Three header variants: HS3 uses the sprinkler link bar; otherwise a full
                    ' custom header titled with the version is used, unless excludeHeaderAndFooter
                    ' is set, which gives a bare header with the listed options.
                    fs.Add(Headers.AddSprinklerLinks(oRequest))
201:            ElseIf GlobalData.excludeHeaderAndFooter = False Then
                    Using fsVersion As New FastString
220:                    With fsVersion
230:                        .Add("Area Setup")
240:                        .Add(gDisplayVersion)
                            ' The title is 'Area Setup' followed directly by gDisplayVersion, with
                            ' no separator added here.
                            sTitle = .Value
250:                        fs.Add(HTMLIncludes.CustomHeader(sTitle, gOnLoad, bca, "x", styleSheet, "", "", "", "", "", "", oRequest))
                            .Dispose()
260:                    End With
                    End Using
270:            Else
280:                fs.Add(HTMLIncludes.CustomHeader("", gOnLoad, "", "x", "", "no", "0", "no", "no", "", "yes", oRequest))  'no bca, no hooks, no device selected
290:            End If
300:            fs.Add("<div id=""overDiv"" style=""position:absolute; visibility:hidden; z-index:1000;""></div>") 'needed to display popup pictures
            fs.Add(StatusASP.PicturePopup(oRequest))
310:            fs.Add("<div><center><small>")
320:            fs.Add("<form name='control' method='post'>")
330:            fs.Add("<input type='hidden' name='clientinput' value='yes'>")
340:            fs.Add("<input type='hidden' name='page' value='area'>")
                ' Guests get no Save button and no div with id 'save', and their posts are ignored
                ' above, so the page is read-only for them. The button calls SaveAndWait, which
                ' replaces this div with a wait message and submits the form named 'control'.
                If GlobalData.gGuest = False Then
350:                fs.Add("<div id=""save""><table><tr><td>")
360:                fs.Add(HTMLIncludes.FormatCell("<input onClick=""javascript:SaveAndWait();"" type='button' name ='UpdateButton' value='Save Changes'>", GlobalData.TABLEROWEVEN, "1", "Center"))
370:                fs.Add("</table></div>")
                End If
                'Build SortedRain8 Dictionary
380:            BuildRain8InUseDictionary()
                ' Copies every pair from the freshly built dictionary into a sorted one; assigning
                ' by key rather than calling Add cannot throw on a duplicate.
                SortedRain8InUseDictionary = New SortedDictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)
                For Each pair In GlobalData.Rain8InUseDictionary
                    SortedRain8InUseDictionary(pair.Key) = pair.Value
                Next

                Common.TraceMessage("Area ReadMoisture")
390:            Common.TraceMessage("Area ReadMoistureDone")
                ' With more than one used area, each area's header style gets its 1-based number
                ' appended, e.g. area index 1 gives TABLEHEADER & '2'; with one or no used areas
                ' it stays plain TABLEHEADER.
                bMultipleAreas = AreasUsedCount() > 1
400:            For iArea = 0 To RTData.rtiAreaUbound
                    ' gAreaHeader is assigned before the area filter, so it is set even for areas
                    ' that are then skipped; area 0 is always rendered, and the others only when
                    ' rtbAreaIsUsed is True.
                    If bMultipleAreas Then
                        gAreaHeader = TABLEHEADER & (iArea + 1)
                    Else
                        gAreaHeader = TABLEHEADER
                    End If
410:                If (iArea = 0) Or (RTData.rtbAreaIsUsed(iArea) = True) Then
420:                    If iArea <> 0 Then
430:                        fs.Add("<hr>")
440:                    End If
450:                    AddZoneList(fs, iArea)
460:                    AddControlStrategy(fs, iArea)
470:                    If bCalcEntryError(iArea) = True Then
480:                        fs.Add("<table width='" & GlobalData.gTableWidth & "'><tr>") 'show saturation error
490:                        fs.Add(HTMLIncludes.FormatCell("Moisture threshold must be in range +1.0 to -1.0", "tablecellevent", "1", "Center"))
500:                        bCalcEntryError(iArea) = False
510:                        fs.Add("</table>")
520:                    End If
530:                    AddSequence(fs, iArea)
540:                    AddInterZoneDelays(fs, iArea)
550:                    AddPump(fs, iArea)
560:                    AddFert(fs, iArea)
570:                    AddStartTimes(fs, iArea)
580:                    AddInhibitTimes(fs, iArea)
590:                    AddMinMaxDays(fs, iArea)
600:                    AddMonthlyTime(fs, iArea)
610:                    fs.Add(AddErrorFeedback(iArea))
620:                End If
630:            Next
640:            fs.Add("<IFRAME frameborder=0 scrolling='no' name='hiddenframe' cols='0' rows='0' width='0' height='0' size='0'></IFRAME>")
                ' Emitted after all area sections. If rendering stopped early this field is
                ' absent, and the next post is logged and rejected instead of applied.
                fs.Add("<input type='hidden' name='complete' value='1'>")
650:            fs.Add("</form></small></center></div>")
660:            If RTData.rtbParentIsStandAlone = False Then
670:                fs.Add(HTMLIncludes.customfooter())
680:            Else
690:                fs.Add("</body></html>")
700:            End If
                'Clear Dictionaries
                SortedRain8InUseDictionary = Nothing
                Common.TraceMessage("Area Build Done")
                sHTML = fs.Value
                fs.Dispose()
            End Using
710:        Return sHTML
        Catch ex As Exception
            ' Logged under 'AreaASP' rather than the method name; returning an empty string means
            ' the caller gets no partial page.
            Common.hsWritelogEx("dalraTo", "AreaASP", ex.Message)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Emits the SaveAndWait script used by the Save Changes button; it relies on an element with
    ''' id 'save' and a form named 'control' existing in the page.
    ''' </summary>
    Public Sub AddSaveAndWait(ByRef fs As FastString)
        Try
20:         With fs
30:             .Add("<SCRIPT LANGUAGE=""JavaScript"">")
40:             .Add("var Wait = null;" & vbCrLf)
50:             .Add("function SaveAndWait(){" & vbCrLf)
60:             .Add("var waitText=""<center><table cellpadding='10' border='5' frame='box' style='font-family:veranda,Arial,sans-serif'><td class='tablecell' valign='bottom' align='center'><h2><font font-family='Verdana' color='gray'>&nbsp;&nbsp;Please Wait&nbsp;&nbsp;</font></h2></table></center>"";" & vbCrLf)
70:             .Add("document.getElementById(""save"").innerHTML=waitText;" & vbCrLf)
80:             .Add("control.submit();}" & vbCrLf)
90:             .Add("</script>")
100:        End With
        Catch ex As Exception
120:        Common.hsWritelogEx("dalraTo", "AddSaveAndWait", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Counts used areas over the fixed indices 0 through 7, independent of rtiAreaUbound; e.g.
    ''' areas 0 and 2 used gives 2.
    ''' </summary>
    Public Function AreasUsedCount() As Short
        Dim c = 0S
        Dim i As Short
        'count how many areas are used
100:    For i = 0 To 7
110:        If RTData.rtbAreaIsUsed(i) Then c += 1S
120:    Next
130:    Return c
    End Function
    ''' <summary>
    ''' Rebuilds Rain8InUseDictionary from scratch, mapping a display key built from unit, valve and
    ''' device name to the Rain8DeviceDictionary key. Only entries marked InUse whose DC is found
    ''' and whose trimmed device name is non-blank are added; a DeviceExists result of -1 is logged
    ''' and skipped. Add throws on a repeated key, which ends the loop through the catch and leaves
    ''' the dictionary only partly filled.
    ''' </summary>
    Public Sub BuildRain8InUseDictionary()
        Try
            Dim rc As Integer
            Dim r As Rain8Device
            Dim sDevValue As String
            ' Key example: Version 'X', Unit 'a', Valve 3 and name 'Front' give '[X A3] Front'
            ' when Version equals rtsModuleType(4), otherwise '[X A Valve 3] Front'; only the
            ' bracket, version and unit part is upper-cased.
            Dim sUnitKey As String
            'Rain8InUseDictionary key = unit & Valve
20:         Rain8InUseDictionary = New Dictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)
40:         If Rain8DeviceDictionary.Count > 0 Then
70:             For Each pair In Rain8DeviceDictionary
                    r = pair.Value
80:                 With r
90:                     If .InUse Then
100:                        rc = hs.DeviceExists(.DC)
110:                        If rc = -1 Then
120:                            Common.hsWritelog("dalraTo", "BuildRain8InUseDictionary Device not defined for valve " & .Unit & "-" & .Valve & .DC)
130:                        Else
                                Dim dv = hs.GetDevice(rc)
                                ' Under HS3 the name is read through oHS.Device_Name, otherwise
                                ' from the device object's name property; it is then trimmed, and
                                ' a blank result means no entry is added.
                                If HS3 Then
140:                                sDevValue = oHS.Device_Name(dv)
                                Else
141:                                sDevValue = dv.name
                                End If
                                sDevValue = Trim(sDevValue)
150:                            If sDevValue <> "" Then
160:                                If .Version = RTData.rtsModuleType(4) Then
170:                                    sUnitKey = ("[" & .Version & " " & .Unit).ToUpper & .Valve & "]" & " " & sDevValue
180:                                Else
190:                                    sUnitKey = ("[" & .Version & " " & .Unit).ToUpper & " Valve " & .Valve & "]" & " " & sDevValue
200:                                End If
210:                                Rain8InUseDictionary.Add(sUnitKey, pair.Key)
220:                            End If
230:                        End If
240:                    End If
250:                End With
260:            Next
                r = Nothing
270:        End If
        Catch ex As Exception
290:        Common.hsWritelogEx("dalraTo", "BuildRain8InUseDictionary", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Writes the twelve seasonal percentage fields for an area, named
    ''' MonthlyPercentage_{month}_{area}, with stored values read from key
    ''' MonthlyPercentage{month}_{area} defaulting to 100. When HideMonthlyPercentages is False it
    ''' writes twelve hidden fields fixed at 100. When True it writes hidden fields holding the
    ''' stored values if the strategy is at or above CalculatedPercent, otherwise a visible grid of
    ''' text inputs. The flag is False for rtiVersion 0 or 1, True in expert mode, True when the
    ''' UseMonthlyWateringFactors interview flag is False, and otherwise True only if some stored
    ''' month differs from 100.
    ''' </summary>
    Public Sub AddMonthlyTime(ByRef fs As FastString, ByVal iArea As Short)
        Try
            Dim HideMonthlyPercentages As Boolean
            ' In the grid, row i and column j hold month i + 3*j, so the first row shows months 0,
            ' 3, 6 and 9 (Jan, Apr, Jul, Oct in English) and the months run down the columns. Each
            ' name comes from adding that many months to a mid-month base date and formatting it
            ' as 'MMM' in the current culture.
            Dim i As Short
            Dim j As Short
20:         If RTData.rtiVersion = 0 Or RTData.rtiVersion = 1 Then
30:             HideMonthlyPercentages = False
40:         Else
50:             If RTData.rtbExpertMode Then
60:                 HideMonthlyPercentages = True
70:             Else
80:                 If Common.InterviewBoolean("InterviewDone" & eInterviewQuestions.UseMonthlyWateringFactors) = False Then
90:                     HideMonthlyPercentages = True
100:                Else
110:                    HideMonthlyPercentages = False
120:                    For j = 0 To 11
130:                        If RTData.rtiAreaTimeFactorPercentage(iArea, j) <> 100 Then
140:                            HideMonthlyPercentages = True  'at least one value is not set to default of 100
150:                            Exit For
160:                        End If
170:                    Next
180:                End If
190:            End If
200:        End If
            'hide the percentages if seasonal feature not in use
210:        If HideMonthlyPercentages = False Then
220:            For j = 0 To 11
230:                fs.Add("<input type='hidden' name='MonthlyPercentage_" & j & "_" & iArea & "' value='100'>")
240:            Next
250:        Else
260:            With fs
270:                If RTData.rtiAreaControlStrategy(iArea) >= ControlStrategy.CalculatedPercent Then ' make Seasonal Percentages not visible on client
280:                    For j = 0 To 11
290:                        .Add("<input type='hidden' name='MonthlyPercentage_" & j & "_" & iArea & "' value='" & System.Net.WebUtility.HtmlEncode(hs.GetIniSetting("AREA", "MonthlyPercentage" & j & "_" & iArea, "100", "dalraTo.ini")) & "'>")
300:                    Next
310:                Else
                        'Display the month's percentage
320:                    .Add("<table border='0'>&nbsp;</table><Table width='" & GlobalData.gTableWidth & "' border='5' frame='box'><tr>")
330:                    .Add(HTMLIncludes.FormatCell("Area " & iArea + 1 & " Seasonal Percentages - 100 percent nominal for summer", gAreaHeader, "4", "Center"))
340:                    .Add("</tr>")
350:                    For i = 0 To 2
360:                        .Add("<tr>")
370:                        For j = 0 To 3
380:                            .Add(HTMLIncludes.FormatCell((DateAdd(DateInterval.Month, (i + (j * 3)), New Date(2000, 1, 15))).ToString("MMM") & "&nbsp;<input type='text' size='4' name='MonthlyPercentage_" & i + (j * 3) & "_" & iArea & "' value='" & System.Net.WebUtility.HtmlEncode(hs.GetIniSetting("AREA", "MonthlyPercentage" & i + (j * 3) & "_" & iArea, "100", "dalraTo.ini")) & "'>", TABLEROWODD, "1", "Right"))
390:                        Next
400:                    Next
410:                    .Add("</tr>")
420:                    .Add("</table>")
430:                End If
440:            End With
450:        End If
        Catch ex As Exception
480:        Common.hsWritelogEx("dalraTo", "AddMonthlyTime", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Returns the moisture-threshold message table for an area whose flag is set and clears that
    ''' flag, or returns an empty string otherwise.
    ''' </summary>
    Private Function AddErrorFeedback(ByVal iArea As Short) As String
        Using oResultFS As New FastString
            With oResultFS
                If bCalcEntryError(iArea) = True Then
                    .Add("<table width='" & GlobalData.gTableWidth & " && ") 'show saturation error
                    .Add(HTMLIncludes.FormatCell("Moisture threshold must be in range +1.0 to -1.0", "tablecellevent", "1", "Center"))
                    bCalcEntryError(iArea) = False
                    .Add("</table>")
                End If
                AddErrorFeedback = .Value
                .Dispose()
            End With
        End Using
    End Function
    ''' <summary>
    ''' Lists the valves wired to an area, two per row. The first listed valve opens the table with
    ''' the area header and the area name input; nothing is written when rtiVersion is 0 or when no
    ''' zone yields a description.
    ''' </summary>
    Private Sub AddZoneList(ByRef fs As FastString, ByVal iArea As Short) 'relay board info
        ' The zone count comes from GetIniNumber 'MaxZones{area}' in ZONES, default 12, and each
        ' zone's value is looked up under Valve{area}_{zone}. Values longer than three characters
        ' that are keys of Rain8UnitDictionary are replaced by that entry's DC before
        ' ValidateWiringDC describes them, and an empty description skips the zone without using a
        ' cell. lhs refers to the same FastString as fs, so all output goes to the caller's page.
        Try
20:         If RTData.rtiVersion = 0 Then
30:             Exit Sub 'no track
            End If
50:         Dim lhs As FastString = fs
60:         Dim sColor = GlobalData.TABLEROWEVEN
70:         Dim MaxZones As Short = Rain8Module.GetIniNumber("MaxZones" & iArea, 12, "ZONES")
80:         Dim firstzone As Short = 0
90:         Dim lastzone As Short = MaxZones - 1
100:        Dim sValveCriteria = "Valve" & iArea & "_"
110:        Dim iVals As Short = -1
120:        Dim iSum As Short = 0
130:        For i = firstzone To lastzone
140:            Dim sVal = GlobalData.hs.GetIniSetting("ZONES", sValveCriteria & i, "", "dalraTo.ini")
150:            If sVal.Length > 3 Then
160:                If GlobalData.Rain8UnitDictionary.ContainsKey(sVal) Then 'Assume its not dc
170:                    sVal = GlobalData.Rain8UnitDictionary(sVal).DC
180:                End If
190:            End If
200:            Dim sDCDesc = ValidateWiringDC(sVal, True)
210:            If sDCDesc <> "" Then
220:                If iSum = 0 Then
230:                    If iVals = -1 Then
240:                        lhs.Add("<table border='0'>&nbsp;</table><Table width='" & GlobalData.gTableWidth & "' border='5' frame='box'><tr>")
                            'header
600:                        Dim sName = GlobalData.hs.GetIniSetting("AREA", "AreaName" & iArea, "", "dalraTo.ini")
                            ' name holds the HTML-encoded stored area name in parentheses for the
                            ' header, or stays empty when none is stored.
                            Dim name As String
250:                        If sName <> "" Then 'If area name is valid
260:                            name = " (" & System.Net.WebUtility.HtmlEncode(sName) & ")"
270:                        Else
280:                            name = ""
290:                        End If
300:                        lhs.Add(HTMLIncludes.FormatCell("Zones in Area " & iArea + 1 & name, gAreaHeader, "2", "Center"))
340:                        lhs.Add("</tr>")
570:                        If RTData.rtiVersion <> 0 Then
                                ' When no name is stored, 'Area N Status' is used both as the
                                ' PictureDictionary lookup key and as the prefilled value of the
                                ' name input.
                                If sName = "" Then sName = "Area " & iArea + 1 & " Status"
                                ' A matching picture adds a link that calls popup2 with its file
                                ' name ('^' turned into '.'), width and height; no match adds
                                ' nothing.
                                Dim sAreaPicture As PictureInfo
                                Dim sStatusLink As String
610:                            If GlobalData.PictureDictionary.ContainsKey(sName) Then 'show picture
620:                                sAreaPicture = GlobalData.PictureDictionary(sName)
630:                                sStatusLink = "&nbsp;&nbsp;<a href=""#"" onClick=""popup2('/dalraTo/Pictures/" & Replace(sAreaPicture.Filename, "^", ".") _
                                    & "','" & sAreaPicture.WIDTH & "','" & sAreaPicture.HEIGHT & "'); return false;""><img src='/dalraTo/Images/Picture.gif'></a>"
640:                                sAreaPicture = Nothing
650:                            Else
660:                                sStatusLink = "" 'dont show anything
670:                            End If
                                'Area's name input
                                lhs.Add("<tr>")
680:                            lhs.Add(HTMLIncludes.FormatCell("Area " & iArea + 1 & " Name&nbsp;<input type='text' size='25' name='AreaName" & iArea & "' value='" & System.Net.WebUtility.HtmlEncode(sName) & "'>" & sStatusLink, TABLEROWODD, "4", "Center"))
810:                            lhs.Add("</tr>")
820:                        End If
350:                    End If
360:                    iVals += 1S
370:                    If iVals Mod 2 = 0 Then
380:                        sColor = GlobalData.TABLEROWODD
390:                    Else
400:                        sColor = GlobalData.TABLEROWEVEN
410:                    End If
420:                    lhs.Add("<tr>")
430:            End If
440:
450:
460:
470:            lhs.Add(HTMLIncludes.FormatCell(sDCDesc & "  (" & sVal & ")", sColor, "1", "Left"))
480:
710:            iSum = (iSum + 1S) Mod 2
720:            If iSum = 0 Then '2 valves per row
730:                lhs.Add("</tr>")
740:            End If
750:            End If
760:        Next
            ' Row trace: iVals starts at -1 and rises each time a row opens, so rows alternate
            ' TABLEROWODD then TABLEROWEVEN. With three valves, valve one opens row 0, valve two
            ' closes it (iSum back to 0), and valve three opens row 1 and leaves iSum at 1, so one
            ' blank cell fills that row's second slot.
            If iSum = 1 Then lhs.Add(HTMLIncludes.FormatCell("&nbsp;", sColor, "1", "Left"))
770:        If iVals <> -1 Then
780:            lhs.Add("</table>")
790:        End If
800:        lhs = Nothing
        Catch ex As Exception
821:        Common.hsWritelogEx("dalraTo", "AddZoneList", ex.Message)
        End Try
    End Sub
End Module
