' Loads xAP settings from INI files into shared globals at startup and serves a web page that
' lists xAP reporting devices with a BSC checkbox each and sortable columns. InitXap sets
' rtbXapV13, gDefaultPrimaryPath and rtiBackupMode before it calls SetPrimaryPath and ValidateUID,
' because both read those globals. On the page side, xAPPage goes to xAP_ASP, which applies a post
' through ClientRequest and then renders with FormatScreen. Both page paths iterate
' rtoXapReportingDictionary. The sort column and direction travel between requests through
' dalraTo_State.ini, and the previous sort key is kept in module fields.
Imports Scheduler
Imports System.IO
Imports System.Collections.Generic
Imports System.Data.Odbc
Imports System.Data
Imports System.Net.Sockets
Imports System.Drawing
Imports System.Drawing.Drawing2D


Module XapAppModule

    ''' <summary>
    ''' Reads branelorXap.ini. If no xAP feature is enabled there, it falls back to the sprinkler
    ''' driver settings. Errors are logged with the last step label reached.
    ''' </summary>
    Sub InitXap()
        Dim badress As Integer
        Dim tb As IniTool = New IniTool
        Dim sFile As String
        Dim sRain8Driver As String
        Dim sRain8UPBDriver As String

        ' Erl() reports the last numeric label passed, so the catch block can log which step
        ' failed.
        Try
20:
            rtsThisComputer = GetThisComputerName()
30:
            With tb
40:
                sFile = gDataPath & Slash & "Config" & Slash & "branelorXap.ini"
50:
                CreateFolders(sFile)
60:
                .Load(sFile)
70:
                gInterfaceAddress = .Read("Interface", "InterfaceAddress", "Default")
80:
                gBroadcastAddress = .Read("Interface", "BroadcastAddress", "Default")
90:
                gXapStartHub = (Replace(.Read("Homeseer Devices", "XapStartHub", ""), """", "") = "1")
100:
                ' Unlike the other flags, V13 is on by default and is turned off only by an
                ' explicit "0".
                rtbXapV13 = Not (.Read("Homeseer Devices", "XapV13", "1") = "0")
110:
                SetXapUID()

120:
                ' The backup mode from the INI file is used only when the parent is standalone;
                ' otherwise it is forced to no backup.
                If rtbParentIsStandAlone Then
130:
                    rtiBackupMode = Val(Replace(.Read("Homeseer Devices", "BackupMode", "0"), """", ""))
140:
                Else
150:
                    rtiBackupMode = rtiNO_BACKUP
160:
                End If

170:
                ' InStr is 1-based and returns 0 when there is no colon. Example: computer "PC1"
                ' with path "C:\HS" gives "\\PC1\C\HS", because every colon is removed.
                badress = InStr(gHomeseerPath, ":")
180:
                If badress = 0 Then
190:
                    gDefaultPrimaryPath = ""
200:
                Else
210:
                    gDefaultPrimaryPath = "\\" & rtsThisComputer & "\" & Replace(gHomeseerPath, ":", "")
220:
                End If
230:
                gPrimaryPath = .Read("Homeseer Devices", "PrimaryPath", gDefaultPrimaryPath)
                Dim sDefaultUID As String
240:
                ' SetPrimaryPath may clear gPrimaryPath, reset rtiBackupMode and set gMaster. It
                ' returns the secondary UID only when a usable primary path remains.
                sDefaultUID = SetPrimaryPath()
250:
                ' A stored UID is used if ValidateUID accepts it; otherwise the default UID from
                ' SetPrimaryPath is used.
                gXapUID = ValidateUID(Replace(.Read("Homeseer Devices", "UID", sDefaultUID), """", ""), sDefaultUID)
                ' The Other page saves these three in dalraTo.ini, where SetupXAP reads them too.
                .Load(gDataPath & Slash & "Config" & Slash & "dalraTo.ini")
260:
                rtbXapBSC = (Replace(.Read("Homeseer Devices", "XAPBSC", ""), """", "") = "1")
270:
                rtbXapWritelog = (Replace(.Read("Homeseer Devices", "XapWritelog", ""), """", "") = "1")
280:
                gXapVoice = (Replace(.Read("Homeseer Devices", "XapVoice", ""), """", "") = "1")
290:
                ' xAP mode is on if any of the three flags is set or any backup mode is active.
                gXapMode = rtbXapBSC Or rtbXapWritelog Or gXapVoice Or rtiBackupMode <> rtiNO_BACKUP
300:
                gXapUsingWeatherXML = False

310:
                ' In the fallback, rtbXapBSC is overwritten from the Rain8 driver values. xAP mode
                ' turns on when the RF or X10 option is "1", or when either driver value is "1" or
                ' "2".
                If Not gXapMode Then
320:
                    sFile = gDataPath & Slash & "Config" & Slash & "dalraTo.ini"
330:
                    .Load(sFile)
340:
                    sRain8Driver = Replace(.Read("RAIN8SETUP", "Rain8Driver", "0"), """", "")
350:
                    sRain8UPBDriver = Replace(.Read("RAIN8SETUP", "Rain8UPBDriver", "0"), """", "")
360:
                    rtbXapBSC = (sRain8Driver = CStr(1)) Or (sRain8UPBDriver = CStr(1))
370:
                    gXapMode = (Replace(.Read("RAIN8SETUP", "RFInterfaceOption", "0"), """", "") = CStr(1)) _
                        Or (Replace(.Read("RAIN8SETUP", "X10InterfaceOption", "0"), """", "") = CStr(1)) _
                        Or (sRain8Driver = CStr(1)) Or (sRain8Driver = CStr(2)) Or (sRain8UPBDriver = CStr(1)) Or (sRain8UPBDriver = CStr(2))
380:
                End If
390:
            End With
            tb.Close()
400:
            tb = Nothing
        Catch ex As Exception
420:
            ' oHS may not exist yet during startup, so the error goes to the trace log instead of
            ' the host log.
            If oHS Is Nothing Then
430:
                Common.TraceMessage("InitXap " & CStr(Erl()) & " " & ex.Message, True, False)
440:
            Else
450:
                oHS.WriteLog("dalraTo", "InitXap " & CStr(Erl()) & " " & ex.Message)
460:
            End If
        End Try


    End Sub

    ''' <summary>
    ''' An empty input gives the default. In V13 form, a key with no colon must be exactly eight
    ''' characters. Example: "FF123456" gives "FF.1234:5600".
    ''' </summary>
    Function ValidateUID(ByVal sUID As String, ByVal sUIDDefault As String) As String
        Dim iPos As Integer
        If sUID = "" Then Return sUIDDefault
        If rtbXapV13 = False Then
            ' Example: "FF.1234:5600" gives "FF123456". Fewer than eight characters returns the
            ' default.
            Dim sPlain As String = Replace(Replace(sUID, ".", ""), ":", "")
            If sPlain.Length < 8 Then Return sUIDDefault
            Return sPlain.Substring(0, 8)
        End If
        iPos = InStrRev(sUID, ":")
        If iPos = 0 Then
            If sUID.Length = 8 Then
                Return sUID.Substring(0, 2) & "." & sUID.Substring(2, 4) & ":" & sUID.Substring(sUID.Length - 2) & "00"
            Else
                Return sUIDDefault
            End If
        ElseIf iPos + 2 = sUID.Length Then
            Return sUID & "00"
        Else
            Return sUID
        End If
    End Function

    ''' <summary>
    ''' Returns the primary UID unless a primary path survives every check below and the folder
    ''' exists. In that case gMaster becomes False and the secondary UID is returned. Any exception
    ''' also returns the primary UID.
    ''' </summary>
    Function SetPrimaryPath() As String
        Try
20:
            SetPrimaryPath = Plugin_XAP_UID
            If gPrimaryPath <> "" Then
30:
                ' Only UNC paths are accepted. The path is dropped if it is this machine's own
                ' default path (compared without case), or if the backup mode is none or
                ' monitored.
                If Not gPrimaryPath.StartsWith("\\", StringComparison.Ordinal) Then
40:
                    Common.TraceMessage("Path " & gPrimaryPath & " to Primary dalraTo does not start with \\", True, False)
50:
                    gPrimaryPath = ""
60:
                ElseIf gPrimaryPath.ToLower = gDefaultPrimaryPath.ToLower Or rtiBackupMode = rtiNO_BACKUP Or rtiBackupMode = rtiMONITORED_BACKUP Then
70:
                    gPrimaryPath = ""
80:
                End If
            End If
90:
            gMaster = True
100:
            If gPrimaryPath <> "" Then
110:
                ' A missing folder drops the path and also turns backup off, so later code sees
                ' this instance as the master.
                If Not Directory.Exists(gPrimaryPath) Then
120:
                    Common.TraceMessage("Path " & gPrimaryPath & " to Primary dalraTo does not exist", True, False)
130:
                    gPrimaryPath = ""
140:
                    rtiBackupMode = rtiNO_BACKUP
                    SetPrimaryPath = Plugin_XAP_UID
                Else
170:
                    gMaster = False
160:
                    SetPrimaryPath = Plugin_XAP_SECONDARY_UID
                End If
            Else
                SetPrimaryPath = Plugin_XAP_UID
            End If
        Catch ex As Exception
210:
            If oHS Is Nothing Then
220:
                Common.TraceMessage("SetPrimaryPath " & CStr(Erl()) & " " & ex.Message, True, False)
230:
            Else
240:
                oHS.WriteLog("dalraTo", "SetPrimaryPath " & CStr(Erl()) & " " & ex.Message)
250:
            End If
            SetPrimaryPath = Plugin_XAP_UID
        End Try

    End Function

End Module

Module xapASP
    Private dStartDate As Date
    Private iZoneStop As Short
    ''' <summary>
    ''' sSort holds a DataView column name and sDirection holds "" or "DESC". pSort keeps the last
    ''' clicked key in memory only, so a second click on the same header toggles the direction.
    ''' </summary>
    Private sSort As String
    Private pSort As String
    Private sDirection As String
    Private dToday, dYesterday As Date

    Const SEASONAL_SHUTDOWN_ON As String = "Seasonal or Emergency Shutdown"
    Const SEASONAL_SHUTDOWN_OFF As String = "Activate For Season"
    Const MANUAL_OFF As String = "Exit Manual Mode"
    Const MANUAL_ON As String = "Enter Manual Mode"

    ''' <summary>
    ''' Public entry point for the xAP page. It passes the request on unchanged.
    ''' </summary>
    Public Function xAPPage(ByVal RequestObject) As String
        Return xAP_ASP(RequestObject)
    End Function
    ''' <summary>
    ''' The saved sort column and direction are read first, so a restart keeps the sort. A post
    ''' is applied only when the form loaded completely, then the page is rendered.
    ''' </summary>
    Private Function xAP_ASP(ByVal oRequest) As String
        Try
            ' Quotes are stripped because ClientRequest saves both values wrapped in quotes.
            sSort = Replace(hs.GetIniSetting("Sprinklers", "XAPSortKey", "", "dalraTo_State.ini"), """", "")
            sDirection = Replace(hs.GetIniSetting("Sprinklers", "XAPSortDirection", "", "dalraTo_State.ini"), """", "")

            If hsForm(oRequest, "clientinput") <> "" Then
                If hsForm(oRequest, "complete") = "" Then
                    hsWritelog("dalraTo", "xAP Changes not accepted due to detection of error during load of page")
                Else
                    ClientRequest(oRequest)
                End If
            End If
            ' The last error number is cleared before rendering.
            gLastErrorNumber = ""
            Return FormatScreen(oRequest)
        Catch ex As Exception
            hsWritelogEx("dalraTo", "xAP_ASP", ex.Message)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Copies the dictionary into a DataTable so that a DataView can sort the rows by the saved
    ''' key. The rows are then emitted as table cells inside one post form. Any exception logs and
    ''' returns an empty page.
    ''' </summary>
    Private Function FormatScreen(ByVal oRequest) As String
        Dim CurrentRow As DataRow
        Dim dv As DataView
        Dim dset As DataSet
        Dim DataT As DataTable

        Try
            Using htm As New FastString
20:
                htm.Add("<html><head>")
30:
                If bHeaderHelp Then
40:
                    HelpASP.AddPopupHelp(htm)
50:
                End If

60:
                htm.Add("<SCRIPT LANGUAGE=""JavaScript"">")
120:
                ' ClearSubmit copies a button's name and value into the hidden clientinput and
                ' clientvalue fields, then submits the form.
                htm.Add("function ClearSubmit(button) {")
130:
                htm.Add("  document.control.clientvalue.value = button.value;")
140:
                htm.Add("  document.control.clientinput.value = button.name;")
150:
                htm.Add("  document.control.submit();}")
160:
                htm.Add("</script>")
170:
                AddSaveAndWait(htm)

230:
                ' Under HS3 the sprinkler links replace the custom header.
                If HS3 Then
                    htm.Add(AddSprinklerLinks(oRequest))
201:
                Else
                    If Not excludeHeaderAndFooter Then

                        Using sheading As New FastString
250:
                            sheading.Add("xAP Reporting")
260:
                            sheading.Add(gDisplayVersion)
270:
                            htm.Add(CustomHeader(sheading.Value, gOnLoad, bca, "x", styleSheet, "", "", "", "", "", "", oRequest))
                            sheading.Dispose()
280:
                        End Using
290:
                    Else
300:
                        htm.Add(CustomHeader("", gOnLoad, "", "x", "", "no", "0", "no", "no", "", "yes", oRequest))
310:
                    End If
                End If

320:
                htm.Add(vbCrLf)

330:
                htm.Add("<div><center><small>")
340:
                htm.Add("<form name='control' method='post'>")
350:
                htm.Add("<input type='hidden' name='clientinput' value='yes'>")
360:
                htm.Add("<input type='hidden' name='page' value='xap'>")

370:
                htm.Add("<input type='hidden' name='clientvalue' value='yes'>")
                ' Guests get no Save button.
                If Not gGuest Then
380:
                    htm.Add("<div id=""save""><table><tr><td>")
390:
                    htm.Add(FormatCell("<input onClick=""javascript:SaveAndWait();"" type='button' name ='UpdateButton' value='Save Changes'>", TABLEROWEVEN, "1", "Center"))
400:
410:
                    htm.Add("</table></div>")
                End If
420:
                ' Each header is a submit button. Only the clicked one posts its name, which
                ' ClientRequest turns into the sort key.
                htm.Add("<table  border='5' frame='box'><tr>")
430:
                htm.Add(FormatCell("<input type='submit' name='ID' value='ID'>", TABLEHEADER, "1", "Center"))
440:
                htm.Add(FormatCell("<input type='submit' name='UID' value='UID'>", TABLEHEADER, "1", "Center"))
450:
                htm.Add(FormatCell("<input type='submit' name='Name' value='Name'>", TABLEHEADER, "1", "Center"))
460:
                htm.Add(FormatCell("<input type='submit' name='BSC' value='BSC'>", TABLEHEADER, "1", "Center"))

470:
                htm.Add("</tr><tr>")
480:
490:
                dset = New DataSet("Sorter")
                DataT = dset.Tables.Add("Items")
                Dim columns As DataColumnCollection = DataT.Columns

500:
                columns.Add("DC", Type.GetType("System.String"))
510:
520:
                columns.Add("Name", Type.GetType("System.String"))
530:
                columns.Add("BSC", Type.GetType("System.Boolean"))
540:
                columns.Add("UID", Type.GetType("System.String"))
550:
                ' DCSort is a padded copy of the device code, so codes sort by number within a
                ' letter.
                columns.Add("DCSort", Type.GetType("System.String"))
560:
                columns.Add("Index", Type.GetType("System.Int32"))

570:
                columns = Nothing


580:
                Dim iIndexCount As Short = 0
                Dim DeviceCode As String

610:
                For Each cur As KeyValuePair(Of String, xAPReport) In rtoXapReportingDictionary
620:
                    Dim report As xAPReport = cur.Value
630:
                    DeviceCode = cur.Key.ToUpper
640:
                    CurrentRow = DataT.NewRow
650:
                    CurrentRow("DC") = DeviceCode
660:
                    CurrentRow("Name") = sXapSource & ":" & report.name & "." & report.SerialNumber & "." & report.FunctionType
680:
                    CurrentRow("UID") = report.UIDindex
690:
                    ' A box is checked only when the saved value is "1". ClientRequest saves "1"
                    ' for a checked box and "" for an unchecked one.
                    CurrentRow("BSC") = (hs.GetIniSetting("XAP_STATUS", "BSC_" & DeviceCode, "", "dalraTo.ini") = "1")
                    ' Example: "A5" gives dc "05" and DCSort "A05"; "A12" gives "012" and then
                    ' "A12". A one-character key makes Substring throw, and the catch returns an
                    ' empty page.
                    Dim dc As String = "0" & DeviceCode.Substring(1)
700:
                    CurrentRow("DCSort") = DeviceCode.Substring(0, 1) & dc.Substring(dc.Length - 2)
710:
                    ' Index records the dictionary order as rows are added.
                    CurrentRow("Index") = iIndexCount
                    DataT.Rows.Add(CurrentRow)
720:
                    report = Nothing
                    iIndexCount += 1
730:
                Next

                Dim sBackColor As String
740:
750:
760:
770:
780:
                sBackColor = TABLEROWEVEN

790:
                dv = DataT.DefaultView
202:
                ' Trim keeps the sort string valid when either part is empty. When both are empty,
                ' rows stay in dictionary order.
                dv.Sort = Trim(sSort & " " & sDirection)

                Dim checked As String
                For Each drv As DataRowView In dv
800:
                    DeviceCode = drv("DC").ToString.ToUpper
810:
                    htm.Add(FormatCell(DeviceCode, sBackColor, "1", "Left"))
820:
                    htm.Add(FormatCell(drv("UID").ToString, sBackColor, "1", "Left"))

830:
                    htm.Add(FormatCell(drv("Name").ToString, sBackColor, "1", "Left"))
840:
                    If CType(drv("BSC"), Boolean) Then
850:
                        checked = " checked"
860:
                    Else
870:
                        checked = ""
880:
                    End If

890:
                    htm.Add(FormatCell("<input type='checkbox' value='1' name='BSC_" & DeviceCode & "'" & checked & ">", sBackColor, "1", "Center"))

900:
                    htm.Add("</tr><tr>")
910:
                    ' Row colours alternate between the even and odd styles.
                    If sBackColor = TABLEROWEVEN Then
920:
                        sBackColor = TABLEROWODD
930:
                    Else
940:
                        sBackColor = TABLEROWEVEN
950:
                    End If
960:
970:
                Next

980:
                htm.Add("<IFRAME frameborder=0 scrolling='no' name='hiddenframe' cols='0' rows='0' width='0' height='0' size='0'>")
990:
                htm.Add("</IFRAME>")
                ' The complete marker is the last field in the form. If it is absent from a post,
                ' xAP_ASP rejects the changes.
                htm.Add("<input type='hidden' name='complete' value='1'>")

1000:
                htm.Add("</tr></table></form></small></center></div>")
1010:
                ' A standalone parent closes the page itself; otherwise the host footer is
                ' appended.
                If Not rtbParentIsStandAlone Then
1020:
                    htm.Add(customfooter())
1030:
                Else
1040:
                    htm.Add("</body></html>")
1050:
                End If
                dset = Nothing
                DataT = Nothing
                CurrentRow = Nothing
                dv = Nothing

                FormatScreen = htm.Value
                htm.Dispose()
            End Using

        Catch ex As Exception
1090:
            hsWritelogEx("dalraTo", "xap FormatScreen", ex.Message)
            dset = Nothing
            DataT = Nothing
            CurrentRow = Nothing
            dv = Nothing
            FormatScreen = ""
        End Try
    End Function

    ''' <summary>
    ''' Any post rewrites every device's BSC flag and INI value, then updates the sort key from the
    ''' clicked header.
    ''' </summary>
    Public Sub ClientRequest(ByVal oRequest)
        Try
            Dim sInput As String = hsForm(oRequest, "clientinput")
20:
            If sInput <> "" Then
50:
                ' An unchecked checkbox posts nothing, so its value is "" and both the in-memory
                ' flag and the saved setting become off.
                For Each cur As KeyValuePair(Of String, xAPReport) In rtoXapReportingDictionary
60:
                    Dim DeviceCode As String = cur.Key.ToUpper
70:
                    sInput = hsForm(oRequest, "BSC_" & DeviceCode)
80:
                    cur.Value.BSC = (sInput <> "")
90:
                    hs.SaveIniSetting("XAP_STATUS", "BSC_" & DeviceCode, sInput, "dalraTo.ini")
100:
                Next
110:
            End If

120:
            ' The ID header sorts on the padded DCSort column. For the other headers, only the
            ' clicked button posts, so the concatenation yields that column's name.
            If hsForm(oRequest, "ID") <> "" Then
130:
                sInput = "DCSort"
140:
            Else
150:
                sInput = hsForm(oRequest, "Location") & hsForm(oRequest, "Name") & hsForm(oRequest, "BSC") & hsForm(oRequest, "UID")
160:
            End If
170:
            If sInput <> "" Then
180:
                sSort = sInput
190:
                ' Clicking the same column again flips between ascending and DESC. A new column
                ' starts ascending.
                If sSort = pSort Then
200:
                    If sDirection = "" Then
210:
                        sDirection = "DESC"
220:
                    Else
230:
                        sDirection = ""
240:
                    End If
250:
                Else
260:
                    pSort = sSort
270:
                    sDirection = ""
280:
                End If
290:
                ' Values are saved in quotes, which xAP_ASP strips when it reads them back.
                hs.SaveIniSetting("Sprinklers", "XAPSortKey", """" & sSort & """", "dalraTo_State.ini")
300:
                hs.SaveIniSetting("Sprinklers", "XAPSortDirection", """" & sDirection & """", "dalraTo_State.ini")
310:
            End If

320:
            ' The cache flush and sync run after every save above, including posts that change no
            ' sort.
            hs.FlushIniCache()
330:
            ASPIniSync()

        Catch ex As Exception
350:
            hsWritelogEx("dalraTo", "xap ClientRequest ", ex.Message)
        End Try
    End Sub


End Module
