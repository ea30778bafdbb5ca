Option Strict Off
Option Explicit On
Module LayoutASP
    Private oDS As DataSet '
    Private oRS As DataTable '
    Private oDataRow As DataRow '
    Private oDataView As DataView '
    Private Const ASSIGNMENT_AREA1 As Short = 0
    Private Const ASSIGNMENT_AREA2 As Short = 1
    Private Const ASSIGNMENT_AREA3 As Short = 2
    Private Const ASSIGNMENT_AREA4 As Short = 3
    Private Const ASSIGNMENT_AREA5 As Short = 4
    Private Const ASSIGNMENT_AREA6 As Short = 5
    Private Const ASSIGNMENT_AREA7 As Short = 6
    Private Const ASSIGNMENT_AREA8 As Short = 7
    Private Const ASSIGNMENT_PUMP As Short = 8
    Private Const ASSIGNMENT_FERT As Short = 9
    Private Const ASSIGNMENT_NONE As Short = 10
    Private sDirection As String '
    Private sSortKey As String '


    Public Function LayoutPage(ByVal RequestObject As Object) As String
        LayoutPage = LayoutPage_(RequestObject)
    End Function

    Private Function AttrValue(ByVal sValue As String) As String
        Return System.Net.WebUtility.HtmlEncode(sValue)
    End Function
    '/////////////////////////////////////////////////////////////////
    '// Procedure : LayoutPage_
    '// Date : 7/8/2006
    '// Purpose : Main ASP page for building the controllers
    '//
    '/////////////////////////////////////////////////////////////////
    Public Function LayoutPage_(ByVal oRequest As Object) As String
        Dim tsTemp As String
        Try
            Using tiTemp As New FastString
                'do we have something to process
20:
                If (hsForm(oRequest, "clientinput") <> "") Then
30:
                    If (hsForm(oRequest, "complete") = "") Then
40:
                        hsWritelog("dalraTo", "Layout Changes not accepted due to detection of error during load of page")
50:
                    Else
60:
                        Database.SaveState()
70:
                        'have some changes so accept them
                        AcceptLayoutChanges(oRequest, False)
80:
                    End If
90:
                End If

100:
                GlobalData.gLastErrorNumber = ""

                'begin the HTML output
110:
                tiTemp.Add("<html><head>")
111:
                If RTData.rtiVersion = 0 Then
121:
                Else
141:
                    tiTemp.Add(PicturePopup(oRequest))
151:
                End If

120:
                tiTemp.Add(ZoneTimePopup(oRequest))
130:
                If (bHeaderHelp = True) Then
140:
                    AddPopupHelp(tiTemp)
150:
                End If

160:
                AddSaveAndWait(tiTemp)
170:
                tiTemp.Add(AddMatrix("control"))

180:
                If HS3 Then
                    tiTemp.Add(Headers.AddSprinklerLinks(oRequest))
201:
                Else
                    If Not excludeHeaderAndFooter Then
190:
                        Using tiHeader As New FastString
                            With tiHeader
200:
                                .Add("Layout Setup")
210:
                                .Add(gDisplayVersion)
220:
                                tiTemp.Add(CustomHeader(.Value, gOnLoad, bca, "x", styleSheet, "", "", "", "", "", "", oRequest))
                                .Dispose()
230:
                            End With
                        End Using
240:
                    Else
250:
                        tiTemp.Add(CustomHeader("", gOnLoad, "", "x", "", "no", "0", "no", "no", "", "yes", oRequest))
260:
                    End If
                End If
270:
                tiTemp.Add("<div id=""overDiv"" style=""position:absolute; visibility:hidden; z-index:1000;""></div>")
280:
                tiTemp.Add("<div><center><small>")
290:
                tiTemp.Add("<form name='control' method='post'>")
300:
                tiTemp.Add("<input type='hidden' name='clientinput' value='yes'>")
310:
                tiTemp.Add("<input type='hidden' name='page' value='layout'>")
                If Not (gGuest) Then
320:
                    tiTemp.Add("<div id=""save""><table><tr><td>")
330:
                    tiTemp.Add(FormatCell("<input onClick=""javascript:SaveAndWait();"" type='button' name ='UpdateButton' value='Save Changes'>", TABLEROWEVEN, "1", "Center"))
340:
                    tiTemp.Add("</table></div>")
                End If
350:
                tiTemp.Add(LayoutZones(False))
360:
                tiTemp.Add("<IFRAME frameborder=0 scrolling='no' name='hiddenframe' cols='0' rows='0' width='0' height='0' size='0'></IFRAME>")
                tiTemp.Add("<input type='hidden' name='complete' value='1'>")
370:
                tiTemp.Add("</form></small></center></div>")

380:
                If RTData.rtbParentIsStandAlone = False Then
390:
                    tiTemp.Add(customfooter())
400:
                Else
410:
                    tiTemp.Add("</body></html>")
420:
                End If
                '*************************************************
                '* All done so clean up
                '*************************************************
430:
                tsTemp = tiTemp.Value
                tiTemp.Dispose()
440:
            End Using

            LayoutPage_ = tsTemp
        Catch ex As Exception
460:
            Common.hsWritelogEx("dalraTo", "LayoutASP", ex.Message)
470:
            LayoutPage_ = ""
        End Try
    End Function

    Public Function AddMatrix(ByVal sFormName As String) As String
        Using tiTemp As New FastString
            With tiTemp
                .Add("<SCRIPT LANGUAGE=""JavaScript"">" + vbCrLf)
                .Add("function clearPumpAndFert(row){" + vbCrLf)
                .Add("  clearFertCheckboxes(row);" + vbCrLf)
                .Add("  clearPumpCheckboxes(row);" + vbCrLf)
                .Add("}" + vbCrLf)
                .Add("function selectPump(row){" + vbCrLf)
                .Add("  var bEmpty=true;" + vbCrLf)
                .Add("  var iArea;" + vbCrLf)
                .Add("  var assignmentName='assignment'+row;" + vbCrLf)
                .Add("  var oAssignment=document." + sFormName + ".elements[assignmentName];" + vbCrLf)
                .Add("  for (iArea=0;iArea<8;iArea++){" + vbCrLf)
                .Add("    oCheckbox='pumparea'+row+iArea" + vbCrLf)
                .Add("    if (document." + sFormName + ".elements[oCheckbox].checked) {bEmpty=false; break;}" + vbCrLf)
                .Add("  }" + vbCrLf)
                If RTData.rtiVersion = 2 Then
                    .Add("  if (bEmpty){oAssignment[" & ASSIGNMENT_NONE & "].checked=true;}" + vbCrLf)
                ElseIf RTData.rtiVersion = 1 Then
                    .Add("  if (bEmpty){oAssignment[" & ASSIGNMENT_FERT & "].checked=true;}" + vbCrLf)
                Else
                    .Add("  if (bEmpty){oAssignment[" & ASSIGNMENT_AREA3 & "].checked=true;}" + vbCrLf)
                End If
                If (RTData.rtiVersion = 0) Then
                    .Add("  else {oAssignment[" & ASSIGNMENT_AREA2 & "].checked=true;}" + vbCrLf)
                Else
                    .Add("  else {oAssignment[" & ASSIGNMENT_PUMP & "].checked=true;}" + vbCrLf)
                End If
                .Add("  clearFertCheckboxes(row);" + vbCrLf)
                .Add("}" + vbCrLf)
                .Add("function selectFert(row){" + vbCrLf)
                If (RTData.rtiVersion = 2) Then
                    .Add("  var bEmpty=true;" + vbCrLf)
                    .Add("  var iArea;" + vbCrLf)
                    .Add("  var assignmentName='assignment'+row;" + vbCrLf)
                    .Add("  var oAssignment=document." + sFormName + ".elements[assignmentName];" + vbCrLf)
                    .Add("  for (iArea=0;iArea<8;iArea++){" + vbCrLf)
                    .Add("    oCheckbox='fertarea'+row+iArea" + vbCrLf)
                    .Add("    if (document." + sFormName + ".elements[oCheckbox] && document." + sFormName + ".elements[oCheckbox].checked) {bEmpty=false; break;}" + vbCrLf)
                    .Add("  }" + vbCrLf)
                    .Add("  if (bEmpty){oAssignment[" & ASSIGNMENT_NONE & "].checked=true;}" + vbCrLf)
                    .Add("  else {" + vbCrLf)
                    .Add("    if (oAssignment[" & ASSIGNMENT_FERT & "]) {oAssignment[" & ASSIGNMENT_FERT & "].checked=true;}}" + vbCrLf)
                    .Add("  clearPumpCheckboxes(row);" + vbCrLf)
                End If
                .Add("}" + vbCrLf)
                .Add("function clearPumpCheckboxes(row){" + vbCrLf)
                .Add("  var oCheckbox;" + vbCrLf)
                .Add("  var iArea;" + vbCrLf)
                .Add("  for (iArea=0;iArea<8;iArea++){" + vbCrLf)
                .Add("    oCheckbox='pumparea'+row+iArea" + vbCrLf)
                .Add("    document." + sFormName + ".elements[oCheckbox].checked=false;" + vbCrLf)
                .Add("  }" + vbCrLf)
                .Add("  clearTime();" + vbCrLf)
                .Add("}" + vbCrLf)
                .Add("function clearFertCheckboxes(row){" + vbCrLf)
                If Not (RTData.rtiVersion = 2) Then
                Else
                    .Add("  for (iArea=0;iArea<8;iArea++){" + vbCrLf)
                    .Add("    oCheckbox='fertarea'+row+iArea" + vbCrLf)
                    .Add("    if (document." + sFormName + ".elements[oCheckbox]){document." + sFormName + ".elements[oCheckbox].checked=false;}" + vbCrLf)
                    .Add("  }" + vbCrLf)
                    .Add("  clearTime();" + vbCrLf)
                End If
                .Add("}" + vbCrLf)
                .Add("function clearTime(){" + vbCrLf)
                .Add("  var i;" + vbCrLf)
                .Add("  for(i=0;i<document.images.length;i++){" + vbCrLf)
                .Add("if (document.images[i].name=='clock') {document.images[i].src='/dalraTo/Images/Sensors/blank1.gif';}" + vbCrLf)
                .Add("  }" + vbCrLf)
                .Add("}" + vbCrLf)
                .Add("</script>" + vbCrLf)
                AddMatrix = .Value
                .Dispose()
            End With
        End Using
    End Function
    '///////////////////////////////////////////////////////////////////////////////
    '/////////////////////////////////////////////////////////////////
    '// Procedure : LayoutZones
    '// Date : 7/9/2006
    '// Purpose : Displays the Virtual Device Zones in accordance to their pictures
    '//
    '/////////////////////////////////////////////////////////////////
    Public Function LayoutZones(ByVal bFromInterview As Boolean) As String
        '/
        '/  name is original name and determines which picture is displayed
        '/
        Dim bInterviewDone As Boolean
        Dim bOnlyOnce As Boolean
        Dim bFiltered As Boolean
        Dim sPicture As String

        Dim sKeys() As String
        Dim k, x, iArea As Integer

        Dim Valve As Short
        Dim ZoneInfo As String
        Dim sDeviceCode As String
        Dim sDeviceName As String
        Dim iDeviceRef As Integer
        Dim sAutocalc, sAutoMins, sManualMins, sSyringMins, sCrops, sEfficiencies, sFerts, sFlows, sFlowmaxes, sValve As String

        Dim device As Rain8Device = Nothing
        Dim pumpMember(7) As String
        Dim fertMember(7) As String
        Dim szAssignment(10) As String
        Dim head1, head4, head9, rowcolor, Key As String
        Dim sGroup, sLastGroup As String
        Dim pumpdictionaryentry As Collections.Generic.KeyValuePair(Of String, Rain8Device)
        Dim hrou As Object
        Dim dataRow As DataRowView
        Dim areamin, assignment, fertassignment As Dictionary(Of String, String)
        Try
20:
            If RTData.rtbExpertMode Or bFromInterview = False Then
30:
                bInterviewDone = True
40:
            Else
50:
                bInterviewDone = InterviewBoolean("InterviewDone10")
60:
            End If
            sKeys = Split("", ",")
70:
            assignment = New Dictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)
80:
            areamin = New Dictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)
90:
            fertassignment = New Dictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)
            '// Create a DataTable.
100:
110:
            oDS = New DataSet("Sorter")
            oRS = oDS.Tables.Add("Items")

            With oRS.Columns
120:
                .Add("Key", System.Type.GetType("System.String"))
130:
                .Add("Picture", System.Type.GetType("System.String"))
131:
                .Add("PictureWH", System.Type.GetType("System.String"))
140:
                .Add("Zone", System.Type.GetType("System.String"))
150:
                .Add("Minutes_Auto", System.Type.GetType("System.String"))
160:
                .Add("Minutes_Manual", System.Type.GetType("System.String"))
170:
                .Add("Minutes_Syring", System.Type.GetType("System.String"))
180:
                .Add("Assignment", System.Type.GetType("System.String"))
190:
                .Add("AreaMap", System.Type.GetType("System.String"))
200:
                .Add("Crop", System.Type.GetType("System.String"))
210:
                .Add("Efficiency", System.Type.GetType("System.String"))
220:
                .Add("Fert", System.Type.GetType("System.String"))
230:
                .Add("Flow", System.Type.GetType("System.String"))
240:
                .Add("FlowMax", System.Type.GetType("System.String"))
250:
                .Add("Row", System.Type.GetType("System.String"))
260:
                .Add("Minutes_Sort", System.Type.GetType("System.Int32"))
270:
            End With
280:
            '/
            '/  Update zoneinfo
            '/
290:
            For x = 0 To 7
300:
                For Valve = 0 To 100
310:
                    ZoneInfo = hs.GetIniSetting("ZONES", "VALVE" & x & "_" & Valve, "", "dalraTo.ini") '
320:
                    If ZoneInfo = "" Then
330:
                        Exit For
                    End If
350:
                    sValve = x & "_" & Valve
360:
                    sAutoMins = hs.GetIniSetting("ZONES", "AUTOMINS" & sValve, "", "dalraTo.ini")
370:
                    sManualMins = hs.GetIniSetting("ZONES", "MANUALMINS" & sValve, "", "dalraTo.ini")
380:
                    sSyringMins = hs.GetIniSetting("ZONES", "SYRINGMINS" & sValve, "", "dalraTo.ini")
390:
                    sCrops = hs.GetIniSetting("ZONES", "CROP" & sValve, "", "dalraTo.ini")
400:
                    sEfficiencies = hs.GetIniSetting("ZONES", "EFFICIENCY" & sValve, "", "dalraTo.ini")
410:
                    sFerts = hs.GetIniSetting("ZONES", "FERT" & sValve, "", "dalraTo.ini")
420:
                    sFlows = hs.GetIniSetting("ZONES", "FLOW" & sValve, "", "dalraTo.ini")
430:
                    sFlowmaxes = hs.GetIniSetting("ZONES", "FLOWMAX" & sValve, "", "dalraTo.ini")
                    If (assignment.ContainsKey(ZoneInfo) = True) Then
                        hsWritelog("dalraTo", "Valve " + ZoneInfo + " has multiple assignments")
                    Else
440:
                        assignment.Add(ZoneInfo, (x & "|" & sAutoMins & "|" & sManualMins & "|" & sSyringMins & "|" & sCrops & "|" & sEfficiencies & "|" & sFerts & "|" & sFlows & "|" & sFlowmaxes & "|" & sValve))
4:
                    End If
501:
                Next
460:
            Next
            'load all the pumps
470:
            For x = 0 To 7
480:
                sDeviceCode = hs.GetIniSetting("AREA", "PUMPNAME" & x, "", "dalraTo.ini")
490:
                If sDeviceCode = "" Then
500:
510:
                Else
520:
                    If (areamin.ContainsKey(sDeviceCode)) Then
530:
                        head1 = areamin.Item(sDeviceCode) + "|" & x
540:
                        areamin.Remove(sDeviceCode)
550:
                    Else
560:
                        head1 = x
570:
                    End If
580:
                    areamin.Add(sDeviceCode, head1)
                End If
590:
            Next
600:
            For x = 0 To 7
610:
                sDeviceCode = hs.GetIniSetting("AREA", "FERTNAME" & x, "", "dalraTo.ini")
620:
                If sDeviceCode = "" Then
630:
640:
                Else
650:
                    If (fertassignment.ContainsKey(sDeviceCode)) Then
660:
                        head1 = fertassignment.Item(sDeviceCode) + "|" & x
670:
                        fertassignment.Remove(sDeviceCode)
680:
                    Else
690:
                        head1 = x
700:
                    End If
710:
                    fertassignment.Add(sDeviceCode, head1)
                End If
720:
            Next
750:
            For Each pumpdictionaryentry In Rain8UnitDictionary
760:
                Key = pumpdictionaryentry.Key
770:
                If (Key <> "") Then
                    device = Rain8UnitDictionary(Key)
780:
                    With device
                        If ((.Version = RTData.rtsModuleType(6)) And .Pump) Then
                        Else
790:
                            If rtbDebugLog Then
800:
                                Common.hsWritelog("dalraTo Debug", "LayoutZones Rain8UnitDictionary " & Key & ", inUse=" & .InUse)
810:
                            End If

                            '/update the structure
                            '/
820:
                            iDeviceRef = hs.DeviceExists(.DC)
830:
                            sDeviceCode = .DC
840:
                            If (iDeviceRef = -1) Then
850:
                                Common.hsWritelog("dalraTo", "LayoutZones Device not defined for unit " & .Unit & "- Valve " & .Valve & " DeviceCode " & .DC)
860:
                                sDeviceName = "Unknown"
870:
                            Else
                                hrou = hs.GetDevice(iDeviceRef)
                                If HS3 Then
                                    sDeviceName = oHS.Device_Name(hrou)
                                Else
                                    sDeviceName = hrou.name
                                End If
890:
                            End If
900:
                            If (sDeviceName <> "") Then
910:
                                If (.Version = RTData.rtsModuleType(4)) Then
920:
                                    ZoneInfo = ("[" & .Version & " " & .Unit).ToUpper & .Valve & "]&nbsp;&nbsp;" & sDeviceCode & "<br>" & sDeviceName
930:
                                Else
940:
                                    ZoneInfo = ("[" & .Version & " " & .Unit).ToUpper & " Valve " & .Valve & "]&nbsp;&nbsp;" & sDeviceCode & "<br>" & sDeviceName
950:
                                End If
                                oDataRow = oRS.NewRow
960:
                                If PictureDictionary.ContainsKey(sDeviceName) Then
                                    Dim item As PictureInfo = PictureDictionary(sDeviceName)
970:
                                    sPicture = item.Filename
                                    oDataRow("PictureWH") = item.WIDTH & "','" & item.HEIGHT
                                    item = Nothing
980:
                                Else
990:
                                    sPicture = ""
1000:
                                End If
1010:
1020:
                                oDataRow("Picture") = sPicture
1030:
                                oDataRow("Key") = Key
1040:
                                oDataRow("Zone") = ZoneInfo
1050:
                                oDataRow("Minutes_Auto") = ""
1060:
                                oDataRow("Minutes_Manual") = ""
1070:
                                oDataRow("Minutes_Syring") = ""
1080:
                                oDataRow("AreaMap") = ""
1090:
                                If (assignment.ContainsKey(Key) = True) Then
1100:
                                    sKeys = Split(assignment.Item(Key), "|")
1110:
                                    oDataRow("Minutes_Auto") = sKeys(1)
1120:
                                    oDataRow("Minutes_Sort") = Val(sKeys(1))
1130:
                                    oDataRow("Minutes_Manual") = sKeys(2)
1140:
                                    oDataRow("Minutes_Syring") = sKeys(3)
1150:
                                    oDataRow("Crop") = sKeys(4)
1160:
                                    oDataRow("Efficiency") = sKeys(5)
1170:
                                    oDataRow("Fert") = sKeys(6)
1180:
                                    oDataRow("Flow") = sKeys(7)
1190:
                                    oDataRow("FlowMax") = sKeys(8)
1200:
                                    oDataRow("Row") = sKeys(9)
1210:
                                    oDataRow("Assignment") = sKeys(0)
1220:
                                ElseIf (areamin.ContainsKey(sDeviceCode) = True) Then
1230:
                                    oDataRow("AreaMap") = areamin.Item(sDeviceCode)
1240:
                                    oDataRow("Assignment") = CStr(ASSIGNMENT_PUMP)
1250:
                                ElseIf (fertassignment.ContainsKey(sDeviceCode) = True) Then
1260:
                                    oDataRow("AreaMap") = fertassignment.Item(sDeviceCode)
1270:
                                    oDataRow("Assignment") = CStr(ASSIGNMENT_FERT)
1280:
                                Else
1290:
                                    oDataRow("Assignment") = CStr(ASSIGNMENT_NONE)
1300:
                                End If
1310:
                                oRS.Rows.Add(oDataRow)
1320:
                            Else
1330:
                                If rtbDebugLog Then
1340:
                                    Common.hsWritelog("dalraTo Debug", "LayaoutToAreas DeviceName is blank for " & .DC)
1350:
                                End If
1360:
                            End If
                        End If
1370:
                    End With
1380:
                End If
1390:
            Next
            device = Nothing
            Using tiTemp As New FastString
1400:
                tiTemp.Add("<table border='0'>&nbsp;</table><Table width='" & gTableWidth & "' border='5' frame='box'><tr>")

1410:
                If bFromInterview = True Then
1420:
                    tiTemp.Add(FormatCell("Identification", TABLEHEADER, "1", "Center"))
1430:
                    tiTemp.Add(FormatCell("Assigned Use", TABLEHEADER, "1", "Center"))
1440:
                    If bInterviewDone = True Then
1450:
                        tiTemp.Add(FormatCell("Minutes", TABLEHEADER, "1", "Center"))
1460:
                    End If
1470:
                Else
1480:
                    tiTemp.Add(FormatCell("<input type='submit' name='SortPicture' value='Identification'>", TABLEHEADER, "1", "Center"))
1490:
                    tiTemp.Add(FormatCell("<input type='submit' name='SortAssignment' value='Assigned Use'>", TABLEHEADER, "1", "Center"))
1500:
                    If bInterviewDone = True Then
1510:
                        tiTemp.Add(FormatCell("<input type='submit' name='SortMinutes' value='Minutes'>", TABLEHEADER, "1", "Center"))
1520:
                    End If
                    '+--------------------+----------------------------+
                    '|Output              |Allowed input combination   |
                    '+--------------------+----------------------------+
                    '|Area1               |Area1 only                  |
                    '|Area2               |Area2 only                  |
                    '|Area3               |Area3 only                  |
                    '|Area4               |Area4 only                  |
                    '|Area5               |Area5 only                  |
                    '|Area6               |Area6 only                  |
                    '|Area7               |Area7 only                  |
                    '|Area8               |Area8 only                  |
                    '|Pump                |Two or more Areas           |
                    '|Pump&Fertilizer     |One or more Areas           |
                    '|None                |No services (reminder)      |
                    '+--------------------+----------------------------+
1530:
                End If
1540:
                tiTemp.Add("</tr>")
                'need to sort the data
1550:
                head4 = hs.GetIniSetting("ZONES", "LayoutSort", "Key", "dalraTo.ini")
1560:
                If (head4 = "Picture") Then
1570:
                    sSortKey = "Zone"
1580:
                ElseIf (head4 = "Assigned Use") Then
1590:
                    sSortKey = "Assignment"
1600:
                ElseIf (head4 = "Minutes") Then
1610:
                    sSortKey = "Minutes_Sort"
1620:
                Else
1630:
                    sSortKey = "Key"
1640:
                End If
1650:
                rowcolor = TABLEROWODD
1660:
                sLastGroup = "~"
                '//  get dataview from dataset so it can be sorted it
                oDataView = oRS.DefaultView
1670:
                With oDataView
1740:
                    Valve = 0
1750:
                    head9 = Valve
1680:
                    '//  sort key must match column names in the data table
                    .Sort = sSortKey & sDirection
                    For Each dataRow In oDataView
                        bOnlyOnce = False
1760:
1770:
                        'evaluate the sorting
                        Key = dataRow("Key").ToString
1780:
                        'determine if to start a new root
                        If (Rain8UnitDictionary.ContainsKey(Key) = True) Then
                            bFiltered = Rain8UnitDictionary(Key).Version = RTData.rtsModuleType(6)
1790:
                            If Rain8UnitDictionary(Key).InUse = False Then
1800:
                                rowcolor = "TABLECELLMISC"
1810:
                            Else
1820:
                                If sSortKey = "Zone" Then
1830:
                                    sGroup = dataRow("Zone").ToString.Substring(0, 7)
1840:
                                ElseIf (sSortKey = "Assignment") Then
1850:
                                    sGroup = dataRow("Assignment").ToString
1860:
                                ElseIf (sSortKey = "Minutes") Then
1870:
                                    sGroup = dataRow("Minutes_Sort").ToString
1880:
                                Else
1890:
                                    sGroup = ""
1900:
                                End If
1910:
                                If (sGroup <> sLastGroup) Then
1920:
                                    If (sGroup <> "") Then
1930:
                                        sLastGroup = sGroup
1940:
                                    End If
1950:
                                    If (rowcolor = TABLEROWODD) Then
1960:
                                        rowcolor = TABLEROWEVEN
1970:
                                    Else
1980:
                                        rowcolor = TABLEROWODD
1990:
                                    End If
2000:
                                ElseIf (rowcolor <> TABLEROWODD) And (rowcolor <> TABLEROWEVEN) Then
2010:
                                    rowcolor = TABLEROWODD
2020:
                                End If
2030:
                            End If
2040:
                        Else
2050:
                            rowcolor = "TABLECELLMISC"
2060:
                        End If
2070:
                        tiTemp.Add("<tr>")

2080:
                        'add picture if required otherwise just add text of row
                        If (dataRow("Picture").ToString <> "") Then
2081:
                            tiTemp.Add(FormatCell("<a href=""#"" onClick=""popup2('/dalraTo/Pictures/" + Replace(dataRow("Picture").ToString, "^", ".") + "','" + dataRow("PictureWH").ToString + "'); return false;""><img alt='Picture' height='100' src='/dalraTo/Pictures/" & Replace(dataRow("Picture").ToString, "^", ".") & "'></a><br>" & dataRow("Zone").ToString, rowcolor, "1", "center"))
2090:
2100:
                        Else
2110:
                            tiTemp.Add(FormatCell(dataRow("Zone").ToString, rowcolor, "1", "center"))
2120:
                        End If

2130:
                        For k = ASSIGNMENT_AREA1 To ASSIGNMENT_NONE
2140:
                            szAssignment(k) = ""
2150:
                        Next
2160:
                        szAssignment(CInt(dataRow("Assignment").ToString)) = " checked"
2170:
                        For iArea = 0 To 7
2180:
                            pumpMember(iArea) = ""
2190:
                            fertMember(iArea) = ""
2200:
                        Next
2210:
                        If (szAssignment(ASSIGNMENT_PUMP) <> "") Then
2220:
                            'find the pumpAreas
                            sKeys = Split(dataRow("AreaMap").ToString, "|")
2230:
                            For x = 0 To sKeys.Length - 1
2240:
                                pumpMember(Val(sKeys(x))) = " checked"
2250:
                            Next
2260:
                        ElseIf (szAssignment(ASSIGNMENT_FERT) <> "") Then
2270:
                            sKeys = Split(dataRow("AreaMap").ToString, "|")
2280:
                            For x = 0 To sKeys.Length - 1
2290:
                                fertMember(Val(sKeys(x))) = " checked"
2300:
                            Next
2310:
                        End If

2320:
                        sAutocalc = dataRow("Minutes_Auto").ToString
2330:
                        If sAutocalc = "" Then
2340:
                            sAutoMins = ""
2350:
                        Else
2360:
                            sKeys = Split(sAutocalc, ";")
2370:
                            sAutoMins = sKeys(0)
2380:
                        End If
                        Using ftemp As New FastString
2390:
2400:
                            ftemp.Add("<Table border='0' cellspacing='0'><tr><td>")
2410:
                            ftemp.Add("<input type='hidden' name='key" & head9 & "' value='" & AttrValue(dataRow("key").ToString) & "'>")
2420:
                            ftemp.Add("<input type='hidden' name='Crop" & head9 & "' value='" & AttrValue(dataRow("Crop").ToString) & "'>")
2430:
                            ftemp.Add("<input type='hidden' name='Efficiency" & head9 & "' value='" & AttrValue(dataRow("Efficiency").ToString) & "'>")
2440:
                            ftemp.Add("<input type='hidden' name='Fert" & head9 & "' value='" & AttrValue(dataRow("Fert").ToString) & "'>")
2450:
                            ftemp.Add("<input type='hidden' name='Flow" & head9 & "' value='" & AttrValue(dataRow("Flow").ToString) & "'>")
2460:
                            ftemp.Add("<input type='hidden' name='FlowMax" & head9 & "' value='" & AttrValue(dataRow("FlowMax").ToString) & "'>")
2470:
                            ftemp.Add("<input type='hidden' name='Automins" & head9 & "' value='" & AttrValue(dataRow("Minutes_Auto").ToString) & "'>")
2480:
                            If Not bInterviewDone = True Then
2490:
                                ftemp.Add("<input type='hidden' name='Auto" & head9 & "' value='" & AttrValue(sAutoMins) & "'>")
2500:
                                ftemp.Add("<input type='hidden' name='ManualMins" & head9 & "' value='" & AttrValue(dataRow("Minutes_Manual").ToString) & "'>")
2510:
                                ftemp.Add("<input type='hidden' name='Syring" & head9 & "' value='" & AttrValue(dataRow("Minutes_Syring").ToString) & "'>")
2520:
                            End If
2530:
                            ftemp.Add("&nbsp;</td><td>&nbsp;</td>")
2540:
                            For x = 0 To 7
2550:
                                If ((Not RTData.rtiVersion = 0) Or (x = 0)) Then
2560:
                                    ftemp.Add("<td align='center'>" & x + 1 & "</td>")
2570:
                                Else
2580:
                                    ftemp.Add("<td>&nbsp;</td>")
2590:
                                End If
2600:
                            Next
2610:
                            ftemp.Add("</tr><tr>")
2620:
                            ftemp.Add("<td>&nbsp;</td><td align='right'>Area</td>")
2630:
                            For x = 0 To 7
2640:
                                If ((Not RTData.rtiVersion = 0) Or (x = 0)) Then
2650:
                                    ftemp.Add("<td align='center'><input type='radio' onclick='clearPumpAndFert(" & head9 & ");' name='assignment" & head9 & "'" & szAssignment(x) & " value='" & x & "'></td>")
2660:
2670:
                                End If
2680:
                            Next
                            If bFiltered = False Then
2690:
                                ftemp.Add("</tr><tr><td align='left'>Pump</td>")
2700:
                                If Not RTData.rtiVersion = 0 Then
2710:
                                    head1 = ASSIGNMENT_PUMP
2720:
                                Else
2730:
                                    head1 = ASSIGNMENT_AREA2
2740:
                                End If
2750:
                                ftemp.Add("<td align='center'><input type='radio' onclick='clearFert(" & head9 & ");' name='assignment" & head9 & "'" & szAssignment(ASSIGNMENT_PUMP) & " value='" & head1 & "'></td>")
                            Else
                                For x = 0 To 7
                                    If pumpMember(x) = "" Then
                                        head1 = ""
                                    Else
                                        head1 = "1"
                                    End If
                                    ftemp.Add("<input type='hidden' name='pumparea" & head9 & x & "' value='" & head1 & "'></td>")
                                Next
                            End If
2760:
                            For x = 0 To 7
2770:
                                If ((Not RTData.rtiVersion = 0) Or (x = 0)) And (bFiltered = False) Then
2780:
                                    ftemp.Add("<td align='center'><input type='checkbox' onclick='selectPump(" & head9 & ");' name='pumparea" & head9 & x & "'" & pumpMember(x) & " value='1'></td>")
2790:
                                Else
                                    If pumpMember(x) = "" Then
                                        head1 = ""
                                    Else
                                        head1 = "1"
                                    End If
                                    ftemp.Add("<input type='hidden' name='pumparea" & head9 & x & "' value='" & head1 & "'></td>")
2800:
2810:
                                End If
2820:
                            Next
2830:
                            If (RTData.rtiVersion = 2) And (bFiltered = False) Then
2840:
                                ftemp.Add("</tr><tr><td align='left'>Fert</td>")
2850:
                                ftemp.Add("<td align='center'><input type='radio' onclick='clearPump(" & head9 & ");' name='assignment" & head9 & "'" & szAssignment(ASSIGNMENT_FERT) & " value='" & ASSIGNMENT_FERT & "'></td>")
2860:
                                For x = 0 To 7
2870:
                                    ftemp.Add("<td align='center'><input type='checkbox' onclick='selectFert(" & head9 & ");'  name='fertarea" & head9 & x & "'" & fertMember(x) & " value='1'></td>")
2880:
                                Next
2890:
                            End If
2900:
                            ftemp.Add("</tr><tr><td align='left'>None</td>")
2910:
                            If (RTData.rtiVersion = 2) Then
2920:
                                head1 = ASSIGNMENT_NONE
2930:
                            ElseIf (RTData.rtiVersion = 1) Then
2940:
                                head1 = ASSIGNMENT_FERT
2950:
                            Else
2960:
                                head1 = ASSIGNMENT_AREA3
2970:
                            End If
2980:
                            head1 &= "'" & szAssignment(ASSIGNMENT_NONE)
2990:
                            ftemp.Add("<td align='center'><input type='radio' onclick='clearPumpAndFert(" & head9 & ");' name='assignment" & head9 & "' value='" & head1 & "></td>")
3000:
                            ftemp.Add("</tr></table>")
3010:
                            If (rowcolor = "TABLECELLMISC") Then
3020:
                                tiTemp.Add(FormatCell("No location was setup on Wiring Page<input type='hidden' name='assignment" & head9 & "' value='" & head1 & ">", rowcolor, "1", "left"))
3030:
                            Else
3040:
                                tiTemp.Add(FormatCell(ftemp.Value, rowcolor, "1", "left"))
3050:
                            End If
                            ftemp.Dispose()
                        End Using
3060:
                        head4 = ""
3070:
                        head1 = dataRow("Row").ToString
3080:
                        k = InStr(head1, "_")
3090:
                        If (k > 0) Then
3100:
                            k = Val(head1.Substring(0, k - 1))
3110:
                        Else
3120:
                            k = -1
3130:
                        End If
3140:
                        If (k >= 0) Then
3150:
                            If RTData.rtiAreaStartTime(k, 1) <> 1500 Then
3160:
                                head4 = "<a href=""#"" onClick=""popup3('/zonetime" & head1 & "'); return false;""><img alt='Zone Time Variation by Time Slot ' name='clock' src='/dalraTo/clock.gif' height='12' width='12'></a>&nbsp;"
3170:
                            Else
3180:
                                head4 = ""
3190:
                            End If
3200:
                        End If
3210:
                        If (bInterviewDone = True) Then
3220:
                            If rowcolor = "TABLECELLMISC" Then
3230:
                                tiTemp.Add(FormatCell("&nbsp;<input type='hidden' name='Auto" & head9 & "' value='" & AttrValue(sAutoMins) & "'><input type='hidden' name='ManualMins" & head9 & "' value='" & AttrValue(dataRow("Minutes_Manual").ToString) & "'>", rowcolor, "1", "Right"))
3240:
                            Else
3250:
                                If RTData.rtiVersion = 2 Then
3260:
                                    head1 = "<br>Syring&nbsp;<input type='text' size='3' name='Syring" & head9 & "' value='" & AttrValue(dataRow("Minutes_Syring").ToString) & "'>"
3270:
                                Else
3280:
                                    head1 = "<input type='hidden' name='Syring" & head9 & "' value='" & AttrValue(dataRow("Minutes_Syring").ToString) & "'>"
3290:
                                End If
3300:
                                If (Val(dataRow("Assignment").ToString) < 8) Then
3310:
                                    tiTemp.Add(FormatCell(head4 & "Auto&nbsp;<input type='text' size='3' name='Auto" & head9 & "' value='" & AttrValue(sAutoMins) & "'><br>Manual&nbsp;<input type='text' size='3' name='ManualMins" & head9 & "' value='" & AttrValue(dataRow("Minutes_Manual").ToString) & "'>" & head1, rowcolor, "1", "Right"))
3320:
                                Else
3330:
                                    tiTemp.Add(FormatCell("&nbsp;<input type='hidden' name='Auto" & head9 & "' value='" & AttrValue(sAutoMins) & "'><input type='hidden' name='ManualMins" & head9 & "' value='" & AttrValue(dataRow("Minutes_Manual").ToString) & "'><input type='hidden' name='Syring" & head9 & "' value='" & AttrValue(dataRow("Minutes_Syring").ToString) & "'>", rowcolor, "1", "Right"))
3340:
                                End If
3350:
                            End If
3360:
                        End If
3370:
                        tiTemp.Add("</tr>")
3380:
                        'end of row
3390:
                        Valve = Valve + 1
3400:
                        head9 = Valve
3410:
                    Next
3420:
                End With
3430:
                tiTemp.Add("</table>")
3460:
                assignment = Nothing
3470:
                areamin = Nothing
3480:
                fertassignment = Nothing
3440:
                ZoneInfo = tiTemp.Value
                tiTemp.Dispose()
            End Using
            LayoutZones = ZoneInfo
        Catch ex As Exception
3500:
            Common.hsWritelogEx("dalraTo", "LayoutZones", ex.Message)
3461:
            assignment = Nothing
3471:
            areamin = Nothing
3481:
            fertassignment = Nothing
            LayoutZones = ""
        End Try
    End Function

    Public Sub AcceptLayoutChanges(ByVal oRequest As Object, ByVal bFromInterview As Boolean)
        Dim bValve, bFert As Boolean
        Dim valvecnt As Short
        Dim sHead() As String

        Dim piLoop As Short
        Dim poLoop As Short
        Dim selectedType As Short
        Dim pumpAreas(7) As Short
        Dim pumpActive(7) As Boolean
        Dim fertActive(7) As Boolean

        Dim fertNames(7) As String
        Dim pumpNames(7) As String
        Dim areaIndx(7) As Short
        Dim sValve As String
        Dim pumpname As String
        Dim fertname As String

        Dim key As String
        Dim sKey As String
        Dim sAuto As String
        Dim sAutocalc As String
        Dim sName As String

        Try
20:
            If (hsForm(oRequest, "SortPicture") <> "") Then
30:
                sName = "Zone"
40:
                hs.SaveIniSetting("ZONES", "LayoutSort", "Picture", "dalraTo.ini")
50:
            ElseIf (hsForm(oRequest, "SortAssignment") <> "") Then
60:
                sName = "Assignment"
70:
                hs.SaveIniSetting("ZONES", "LayoutSort", "Assigned Use", "dalraTo.ini")
80:
            ElseIf (hsForm(oRequest, "SortMinutes") <> "") Then
90:
                sName = "Minutes_Sort"
100:
                hs.SaveIniSetting("ZONES", "LayoutSort", "Minutes", "dalraTo.ini")
110:
            Else
120:
                sName = ""
130:
            End If

140:
            If (sName <> "") Then
150:
                'do the sort direction
                If (sSortKey = sName) Then
160:
                    If (sDirection = "") Then
170:
                        sDirection = " DESC"
180:
                    Else
190:
                        sDirection = ""
200:
                    End If
210:
                End If
220:
                Return
            End If
240:
            'set the areas to zero
            For piLoop = 0 To 7
250:
                areaIndx(piLoop) = 0
260:
            Next

            '/
            '/  reset the coupling settings for all devices before reseting
            '/
290:
            For Each sKey In Rain8DeviceDictionary.Keys
300:
                Rain8DeviceDictionary(sKey).InArea = -1
310:
            Next
320:
            hs.ClearINISection("ZONES", "dalraTo.ini")
330:
            valvecnt = 0
340:
            'reset the area pointers
350:
            For piLoop = 0 To 7
                pumpActive(piLoop) = False
                fertActive(piLoop) = False
                pumpNames(piLoop) = ""
                fertNames(piLoop) = ""
            Next
            For Each oDataRow In oRS.Rows
360:
370:
                sKey = "key" & (valvecnt)
                key = hsForm(oRequest, sKey)
380:
                If (key <> "") Then
390:
                    sKey = "assignment" & (valvecnt)
                    selectedType = Val(hsForm(oRequest, sKey))
400:
                    If (RTData.rtiVersion = 1) Then
410:
                        If selectedType = ASSIGNMENT_FERT Then
420:
                            selectedType = ASSIGNMENT_NONE
430:
                        End If
440:
                    ElseIf (RTData.rtiVersion = 0) Then
450:
                        If selectedType = ASSIGNMENT_AREA2 Then
460:
                            selectedType = ASSIGNMENT_PUMP
470:
                        ElseIf Not (selectedType = 0) Then
480:
                            selectedType = ASSIGNMENT_NONE
490:
                        End If
500:
                    End If
510:
                    If selectedType = ASSIGNMENT_PUMP Then
520:
                        For piLoop = 0 To 7
530:
                            sKey = "pumparea" & (valvecnt) & piLoop
                            bValve = (hsForm(oRequest, sKey) = "1")
                            If bValve Then
                                pumpActive(piLoop) = True
550:
560:
                                If (Rain8UnitDictionary.ContainsKey(key) = True) Then
570:
                                    pumpNames(piLoop) = Rain8UnitDictionary(key).DC
580:
                                End If
590:
                            End If
600:
                        Next
610:
                    ElseIf (selectedType = ASSIGNMENT_FERT) And (RTData.rtiVersion = 2) Then
620:
                        For piLoop = 0 To 7
630:
                            sKey = "fertarea" & (valvecnt) & piLoop
                            bFert = (hsForm(oRequest, sKey) = "1")
                            If bFert Then
                                fertActive(piLoop) = True
650:
660:
                                If (Rain8UnitDictionary.ContainsKey(key) = True) Then
670:
                                    fertNames(piLoop) = Rain8UnitDictionary(key).DC
680:
                                End If
690:
                            End If
700:
                        Next
710:
                    Else
                        If (selectedType <= ASSIGNMENT_AREA8) Then
720:
                            'we use the zone
                            poLoop = selectedType
730:
                            sValve = poLoop & "_" & areaIndx(poLoop)
740:
                            If (Rain8UnitDictionary.ContainsKey(key) = True) Then
750:
                                Rain8UnitDictionary(key).InArea = poLoop
760:
                                sKey = "Auto" & (valvecnt)
                                sAuto = hsForm(oRequest, sKey)
770:
                                sKey = "AutoMins" & (valvecnt)
                                sAutocalc = hsForm(oRequest, sKey)
780:
                                If (sAutocalc = "") Then
790:
                                    sAutocalc = ";;;;;;;;;;;;;;;;;;;;;;;"
800:
                                End If
810:
                                sHead = Split(sAutocalc, ";")
820:
                                sHead(0) = sAuto
830:
                                sAutocalc = Join(sHead, ";")
840:
                                hs.SaveIniSetting("ZONES", "AUTOMINS" & sValve, sAutocalc, "dalraTo.ini")
850:
                                hs.SaveIniSetting("ZONES", "MANUALMINS" & sValve, hsForm(oRequest, "ManualMins" & (valvecnt)), "dalraTo.ini")
860:
                                hs.SaveIniSetting("ZONES", "SYRINGMINS" & sValve, hsForm(oRequest, "Syring" & (valvecnt)), "dalraTo.ini")
870:
                                hs.SaveIniSetting("ZONES", "CROP" & sValve, hsForm(oRequest, "Crop" & (valvecnt)), "dalraTo.ini")
871:
                                hs.SaveIniSetting("ZONES", "EFFICIENCY" & sValve, hsForm(oRequest, "Efficiency" & (valvecnt)), "dalraTo.ini")
880:
                                hs.SaveIniSetting("ZONES", "FERT" & sValve, hsForm(oRequest, "Fert" & (valvecnt)), "dalraTo.ini")
890:
                                hs.SaveIniSetting("ZONES", "FLOW" & sValve, hsForm(oRequest, "Flow" & (valvecnt)), "dalraTo.ini")
900:
                                hs.SaveIniSetting("ZONES", "FLOWMAX" & sValve, hsForm(oRequest, "Flowmax" & (valvecnt)), "dalraTo.ini")
910:
                                hs.SaveIniSetting("ZONES", "VALVE" & sValve, key, "dalraTo.ini")
920:
                                areaIndx(poLoop) = areaIndx(poLoop) + 1
930:
                            End If
940:
                        End If
                    End If
950:
                End If
960:
                valvecnt = valvecnt + 1
970:
980:
            Next
990:
            For piLoop = 0 To 7
1000:
                hs.SaveIniSetting("ZONES", "MAXZONES" & (piLoop), areaIndx(piLoop), "dalraTo.ini")
1010:
                If pumpActive(piLoop) Then
1020:
                    pumpname = pumpNames(piLoop)
1030:
                Else
1040:
                    pumpname = ""
1050:
                End If
1060:
                hs.SaveIniSetting("AREA", "PUMPNAME" & (piLoop), pumpname, "dalraTo.ini")
1070:
                If fertActive(piLoop) Then
1080:
                    fertname = fertNames(piLoop)
1090:
                Else
1100:
                    fertname = ""
1110:
                End If
1120:
                hs.SaveIniSetting("AREA", "FERTNAME" & (piLoop), fertname, "dalraTo.ini")
1130:
            Next
1140:
            hs.FlushIniCache()
1150:
            ASPIniSync()
        Catch ex As Exception
1170:
            Common.hsWritelogEx("dalraTo", "AcceptLayoutChanges", ex.Message)
        End Try
    End Sub

End Module
