' Renders the sprinkler status web page and carries out the commands posted back from it.
' StatusPage enters through Status_ASP, which first passes any posted form to ClientRequest, then
' restores the saved sort key and direction, and then calls FormatScreen to build the HTML.
' FormatScreen copies the devices into the module-level DataTable and walks a sorted DataView over
' it. A later "save" post reads that same table back, so ClientRequest depends on an earlier
' FormatScreen call. The sort key, previous key and direction are kept in module fields and in
' dalraTo_State.ini, so clicking the same heading again reverses the order. Each popup helper
' returns a self-contained script block that defines one window-opening function.
#Region "Imports"
Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports System.Data
Imports System.Text.RegularExpressions
#End Region

Module StatusASP

#Region "Variables"
    ''' <summary>
    ''' Current DataView sort column. It is reloaded from dalraTo_State.ini on every page build and
    ''' replaced by a heading click in ClientRequest.
    ''' </summary>
    Dim sSort As String
    ''' <summary>
    ''' Last sort key chosen. It lives in memory across requests, so a second click on the same
    ''' heading toggles the direction instead of restarting it. It is also the fallback when the
    ''' stored key is not recognised.
    ''' </summary>
    Dim pSort As String
    ''' <summary>
    ''' Either empty (ascending) or "DESC". It is appended to sSort to form the DataView.Sort
    ''' expression.
    ''' </summary>
    Dim sDirection As String
    Dim oDS As DataSet
    ''' <summary>
    ''' Table from the most recent FormatScreen call. ClientRequest's save branch iterates it to
    ''' learn which devices had Hide and Touch checkboxes on the page.
    ''' </summary>
    Dim oRS As DataTable
    ''' <summary>
    ''' Also reused as the loop variable in ClientRequest's save branch.
    ''' </summary>
    Dim oDataRow As DataRow
    Dim oDataView As DataView
#End Region

#Region "Constants"
    Const MANUAL_OFF As String = "Exit Manual Mode"
    Const MANUAL_ON As String = "Enter Manual Mode"
#End Region

    ''' <summary>
    ''' Public entry point. The handheld flag is only a request, because Status_ASP overrides it for
    ''' rtiVersion 0 and 1.
    ''' </summary>
    Function StatusPage(ByVal RequestObject As Object, ByVal bHand_held As Boolean) As String
        Return Status_ASP(RequestObject, bHand_held)
    End Function

    Private Function Status_ASP(ByVal oRequest As Object, ByVal bHand_held As Boolean) As String
        Try
            ' Effective layout flag. It is forced to False when RTData.rtiVersion is 0 or 1;
            ' otherwise it takes the caller's value.
            Dim bHandHeld As Boolean

            'Set handheld mode
            If RTData.rtiVersion = 0 Or RTData.rtiVersion = 1 Then
                bHandHeld = False
            Else
                bHandHeld = bHand_held
            End If

            'Service Button
            If hsForm(oRequest, "clientinput") <> "" Then
                ' The hidden 'complete' input is the last element written into the control form. A
                ' post that carries 'clientinput' but not 'complete' therefore came from a page
                ' whose rendering did not finish, and its commands are logged and dropped.
                If hsForm(oRequest, "complete") = "" Then
                    Call hsWritelog("dalraTo", "Control Commands not accepted due to detection of error during load of page")
                Else
                    ' The Boolean result is ignored here. The page is rebuilt after any command,
                    ' handled or not.
                    Call ClientRequest(oRequest)
                End If
            End If

            gLastErrorNumber = ""

            'Get initial sort
            sDirection = UCase(Replace(hs.GetINISetting("Sprinklers", "StatusSortDirection", "", "dalraTo_State.ini"), Chr(34), ""))

            ' Values are saved wrapped in double quotes by ClientRequest, so the quotes are
            ' stripped and the text is uppercased. Anything other than empty or DESC is logged
            ' when debug logging is on and treated as ascending.
            If sDirection <> "" And sDirection <> "DESC" Then
                If rtbDebugLog = True Then Call hsWritelog("dalraTo Debug", "Status Sort Direction  =" & sDirection)
                sDirection = ""
            End If

            sSort = UCase(Replace(hs.GetINISetting("Sprinklers", "StatusSortKey", "DCSort", "dalraTo_State.ini"), Chr(34), ""))
            ' Only the eight known column keys are accepted, compared in uppercase because the
            ' stored value was uppercased above. For an unknown key, the in-memory pSort is reused
            ' if it is itself one of them; otherwise both fall back to DCSort.
            If sSort <> "DCSORT" And sSort <> "STATUS" And sSort <> "LOCATION" And sSort <> "NAME" And sSort <> "CONTROL" And sSort <> "CHANGED" And sSort <> "HIDE" And sSort <> "TOUCH" Then
                If rtbDebugLog = True Then Call hsWritelog("dalraTo Debug", "Status Sort=" & sSort)
                If pSort <> "DCSORT" And pSort <> "STATUS" And pSort <> "LOCATION" And pSort <> "NAME" And pSort <> "CONTROL" And pSort <> "CHANGED" And pSort <> "HIDE" And pSort <> "TOUCH" Then
                    sSort = "DCSort"
                    pSort = sSort
                Else
                    sSort = pSort
                End If
            End If

            'Start unique code for each user interface
            Return FormatScreen(oRequest, bHandHeld)

            'End unique code for each user interface
        Catch ex As Exception
            ' Any failure while handling the post or building the page yields an empty string
            ' instead of an exception.
            Call hsWritelogEx("dalraTo", "Status_ASP", ex.Message)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns a script defining popup(url), which opens the calendar window. Height grows with
    ''' gCalendarDays: 30 days gives 30*6+300 = 480 pixels, and from 90 days on it is fixed at 800.
    ''' Scroll bars are on when the argument is True or gCalendarScroll is "yes".
    ''' </summary>
    Function CalendarPopup(ByVal oRequest As Object, Optional bAddScrollBars As Boolean = False) As String
        Try
            Dim sCalendarHeight As String
            Dim sScrollBars As String
            Dim aMyArray(1) As String
            Dim sAlternateX As String
            Dim sURL As String
            Dim hsReturn As String
            Using oFastString As New FastString
                With oFastString
                    .Add("<SCRIPT LANGUAGE=" & Chr(34) & "JavaScript" & Chr(34) & ">" & vbCrLf)
                    .Add("function popup(url){" & vbCrLf)
                    If gCalendarDays >= 90 Then
                        sCalendarHeight = "800"
                    Else
                        sCalendarHeight = CStr(gCalendarDays * 6 + 300)
                    End If
                    If gBrowserX <> "" And gBrowserY <> "" Then
                        ' Places the popup 20 pixels right of and below the stored browser
                        ' position. For example, gBrowserX "100" and gBrowserY "50" give
                        ' ",left=120,top=70". When either value is empty, no position is sent.
                        sAlternateX = ",left=" & Val(gBrowserX) + 20 & ",top=" & Val(gBrowserY) + 20
                    Else
                        sAlternateX = ""
                    End If
                    If bAddScrollBars = True Or gCalendarScroll = "yes" Then
                        sScrollBars = "yes"
                    Else
                        sScrollBars = "no"
                    End If
                    .Add("  settings=" & Chr(34) & "toolbar=no,location=no,directories=no,status=no,menubar=no,scrollbars=" & sScrollBars & ",resizable=yes,width=" & gTableWidth & ",height=" & sCalendarHeight & sAlternateX & Chr(34) & ";" & vbCrLf)
                    If bTCPServer = False And HS3 = False Then
                        aMyArray = GetServerIP(oRequest)
                        sURL = "http://" & aMyArray(0) & ":" & aMyArray(1) & "/dalraTo/dalraTo.asp?Page="
                        .Add("rExp = new RegExp(" & Chr(34) & "^/" & Chr(34) & ");" & vbCrLf)
                        .Add("surl = new String(" & Chr(34) & sURL & Chr(34) & ");" & vbCrLf)
                        .Add("urlhs = url.replace(rExp,surl);" & vbCrLf)
                        .Add("  MyNewWindow=window.open(urlhs," & Chr(34) & "Calendar" & Chr(34) & ",settings);}" & vbCrLf)
                    Else
                        .Add("  MyNewWindow=window.open(url," & Chr(34) & "Calendar" & Chr(34) & ",settings);}" & vbCrLf)
                    End If
                    .Add("</Script>")
                    hsReturn = .Value
                    .Dispose()
                End With
            End Using
            Return hsReturn
        Catch ex As Exception
            Call hsWritelog("dalraTo", "CalendarPopup")
            Return ""
        End Try
    End Function


    ''' <summary>
    ''' Follows the same pattern as CalendarPopup, but defines popup3 with a fixed 350 by 580
    ''' scrolling window. The window is named 'zonetime', so repeated calls load into the same
    ''' browser window.
    ''' </summary>
    Function ZoneTimePopup(ByVal oRequest As Object) As String
        Try
            Dim aMyArray(1) As String
            Dim sAlternateX As String
            Dim sURL As String
            Dim hsReturn As String
            If gBrowserX <> "" And gBrowserY <> "" Then
                sAlternateX = ",left=" & Val(gBrowserX) + 20 & ",top=" & Val(gBrowserY) + 20
            Else
                sAlternateX = ""
            End If
            Using oFastString As New FastString
                With oFastString
                    'Software Version 2.1.0.0+ changes
                    .Add("<SCRIPT LANGUAGE=" & Chr(34) & "JavaScript" & Chr(34) & ">" & vbCrLf)
                    .Add("function popup3(url){" & vbCrLf)
                    .Add("  settings=" & Chr(34) & "toolbar=no,location=no,directories=no,status=no,menubar=no,scrollbars=yes,resizable=yes" & sAlternateX & ",width=350,height=580" & Chr(34) & ";" & vbCrLf)
                    If bTCPServer = False And HS3 = False Then
                        aMyArray = GetServerIP(oRequest)
                        sURL = "http://" & aMyArray(0) & ":" & aMyArray(1) & "/dalraTo/dalraTo.asp?Page="
                        .Add("rExp = new RegExp(" & Chr(34) & "^/" & Chr(34) & ");" & vbCrLf)
                        .Add("surl = new String(" & Chr(34) & sURL & Chr(34) & ");" & vbCrLf)
                        .Add("urlhs = url.replace(rExp,surl);" & vbCrLf)
                        .Add("  MyNewWindow=window.open(urlhs,'zonetime',settings);}" & vbCrLf)
                    Else
                        .Add("  MyNewWindow=window.open(url,'zonetime',settings);}" & vbCrLf)
                    End If
                    'End of Software Version 2.1.0.0+ changes
                    .Add("</script>")
                    hsReturn = .Value
                    .Dispose()
                End With
            End Using
            Return hsReturn
        Catch ex As Exception
            Call hsWritelogEx("dalraTo", "ZoneTimePopup", ex.Message)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Defines popup2(url,w,h). The settings literal is closed before width and height, so the
    ''' browser concatenates the arguments: w=400 and h=300 give "...,width=400,height=300". No
    ''' address rewriting is done; FormatScreen passes a site-relative /dalraTo/Pictures path.
    ''' </summary>
    Function PicturePopup(ByVal oRequest As Object) As String
        Try
            Dim aMyArray(1) As String
            Dim sAlternateX As String
            Dim hsReturn As String
            If gBrowserX <> "" And gBrowserY <> "" Then
                sAlternateX = ",left=" & Val(gBrowserX) + 20 & ",top=" & Val(gBrowserY) + 20
            Else
                sAlternateX = ""
            End If
            Using oFastString As New FastString
                With oFastString
                    .Add("<SCRIPT LANGUAGE=" & Chr(34) & "JavaScript" & Chr(34) & ">" & vbCrLf)
                    .Add("function popup2(url,w,h){" & vbCrLf)
                    .Add("  settings=" & Chr(34) & "toolbar=no,location=no,directories=no,status=no,menubar=no,scrollbars=yes,resizable=yes" & sAlternateX & ",width=" & Chr(34) & "+w+" & Chr(34) & ",height=" & Chr(34) & "+h;" & vbCrLf)
                    .Add("  MyNewWindow=window.open(url," & Chr(34) & "Picture" & Chr(34) & ",settings);}" & vbCrLf)
                    .Add("</Script>")
                    hsReturn = .Value
                    .Dispose()
                End With
            End Using
            Return hsReturn
        Catch ex As Exception
            Call hsWritelogEx("dalraTo", "PicturePopup", ex.Message)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Defines popupDL(url,w,h) for a window named WeatherDownload, with caller-supplied size and
    ''' the same url rewriting rule as CalendarPopup.
    ''' </summary>
    Function DownloadPopup(ByVal oRequest As Object) As String
        Try
            Dim aMyArray(1) As String
            Dim sURL As String
            Dim sAlternateX As String
            Dim hsReturn As String
            ' The offset here is 10 pixels and is applied without checking for empty coordinates.
            ' Val of an empty string is 0, so empty values give ",left=10,top=10".
            sAlternateX = ",left=" & Val(gBrowserX) + 10 & ",top=" & Val(gBrowserY) + 10
            Using oFastString As New FastString
                With oFastString
                    .Add("<SCRIPT LANGUAGE=" & Chr(34) & "JavaScript" & Chr(34) & ">" & vbCrLf)
                    .Add("function popupDL(url,w,h){" & vbCrLf)
                    .Add("  settings=" & Chr(34) & "toolbar=no,location=no,directories=no,status=no,menubar=no,scrollbars=yes,resizable=yes" & sAlternateX & ",width=" & Chr(34) & "+w+" & Chr(34) & ",height=" & Chr(34) & "+h;" & vbCrLf)
                    If bTCPServer = False And HS3 = False Then
                        aMyArray = GetServerIP(oRequest)
                        sURL = "http://" & aMyArray(0) & ":" & aMyArray(1) & "/dalraTo/dalraTo.asp?Page="
                        .Add("rExp = new RegExp(" & Chr(34) & "^/" & Chr(34) & ");" & vbCrLf)
                        .Add("surl = new String(" & Chr(34) & sURL & Chr(34) & ");" & vbCrLf)
                        .Add("urlhs = url.replace(rExp,surl);" & vbCrLf)
                        .Add("  MyNewWindow=window.open(urlhs," & Chr(34) & "WeatherDownload" & Chr(34) & ",settings);}" & vbCrLf)
                    Else
                        .Add("  MyNewWindow=window.open(url," & Chr(34) & "WeatherDownload" & Chr(34) & ",settings);}" & vbCrLf)
                    End If
                    .Add("</Script>")
                    hsReturn = .Value
                    .Dispose()
                End With
            End Using
            Return hsReturn
        Catch ex As Exception
            Call hsWritelogEx("dalraTo", "DownloadPopup", ex.Message)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Builds the whole page in this order: head and scripts, a header chosen by layout, the
    ''' 'control' form, a row of heading buttons, then one table row per device in DataView order.
    ''' Devices are first copied into oRS so the chosen column can be applied through DataView.Sort.
    ''' </summary>
    Private Function FormatScreen(ByVal oRequest As Object, ByVal bHandheld As Boolean) As String
        Dim pcDeviceArray As PictureInfo
        Dim oDevices As Dictionary(Of String, Device)
        Try
            Dim bDevice_Hand_Held As Boolean
            Dim bDevice_OK As Boolean
            Dim dvWorkDevice As Device
            Dim sRefresh As String
            Dim sHTML_Start As String
            Dim sPicture As String
            Dim sDC As String
            Dim sValveID As String
            Dim sManualLink As String
            Dim sBlank1 As String
            Dim sDCNum As String
            Dim bAreaZone As Boolean
            Dim index As Short
            Dim sDontDeviceList As String
            Dim sPictureName As String
            Dim sTouch As String
            Dim bTouch As Boolean
            Dim bHide As Boolean
            Dim sBackground As String
            Dim sWork As String
            Dim oDataRowView As DataRowView
            Dim sDCCode As String
            Dim sTempString As String
            Dim sTableWidth As String
            Dim hsReturn As String
            Using oFastString As New FastString
                sManualLink = ""
                'Blank1.gif image for table
                sBlank1 = "<img src='/dalraTo/Images/Sensors/blank3.gif' border=0>"
                ' A non-numeric gStatusRefresh becomes "0". The refresh value reaches CustomHeader
                ' only while gViewSelected is set; otherwise "0" is passed.
                If IsNumeric(gStatusRefresh) Then
                    sRefresh = gStatusRefresh
                Else
                    sRefresh = "0"
                End If

                Call oFastString.Add("<html><head>")
                ' The handheld layout omits the calendar popup script.
                If Not bHandheld Then
                    Call oFastString.Add(CalendarPopup(oRequest))
                End If
                Call oFastString.Add(PicturePopup(oRequest))

                ' ClearSubmit handles every device ON/OFF button. It copies the button's name (V
                ' plus the valve id) into clientinput and its value (ON or OFF) into clientvalue,
                ' then posts the form. These two fields are what ClientRequest matches.
                Call oFastString.Add("<SCRIPT LANGUAGE=" & Chr(34) & "JavaScript" & Chr(34) & ">" & vbCrLf)
                Call oFastString.Add("function SubmitSort(){document.sort.submit();}")
                Call oFastString.Add("function SubmitCommand(){document.control.submit();}")
                Call oFastString.Add("function SubmitForm() {")
                Call oFastString.Add("  SubmitCommand;")
                Call oFastString.Add("  setTimeout(" & Chr(34) & "SubmitSort()" & Chr(34) & ",5000);}")
                Call oFastString.Add("function ClearSubmit(button) {")
                Call oFastString.Add("  document.control.clientvalue.value = button.value;")
                Call oFastString.Add("  document.control.clientinput.value = button.name;")
                Call oFastString.Add("  document.control.submit();}")
                Call oFastString.Add("</script>")

                ' Handheld pages get a minimal head with the style sheet, no-cache meta tags and
                ' bca as the background colour. The desktop page takes its header from
                ' AddSprinklerLinks under HS3 and from CustomHeader otherwise.
                If bHandheld Then
                    With oFastString
                        .Add("<HTML><HEAD>")
                        .Add("<link rel=" & Chr(34) & "stylesheet" & Chr(34) & " type=" & Chr(34) & "text/css" & Chr(34) & " href=" & Chr(34))
                        .Add(styleSheet)
                        .Add(Chr(34) & "><meta HTTP-EQUIV=" & Chr(34) & "EXPIRES" & Chr(34) & " CONTENT=" & Chr(34) & "0" & Chr(34) & "><meta HTTP-EQUIV=" & Chr(34) & "Pragma" & Chr(34) & " CONTENT=" & Chr(34) & "no-cache")
                        .Add(Chr(34) & "></head><body  style=" & Chr(34) & "background-color: ")
                        .Add(bca)
                        .Add(";")    'Software version 2.1.3.0
                        .Add(Chr(34))
                        .Add(">")   'End Software version 2.1.3.0
                    End With
                Else
                    If HS3 Then 'headers aren't available for HST
                        Call oFastString.Add(AddSprinklerLinks(oRequest))
                    Else
                        If excludeHeaderAndFooter = False Then
                            sTableWidth = gTableWidth
                            Using oHeader As New FastString
                                With oHeader
                                    .Add("General Status")
                                    .Add(gDisplayVersion)
                                    If gViewSelected Then
                                        sTempString = sRefresh
                                    Else
                                        sTempString = "0"
                                    End If
                                    Call oFastString.Add(CustomHeader(.Value, gOnLoad, bca, "x", styleSheet, "no", sTempString, "", "", "", "", oRequest))
                                    .Dispose()
                                End With
                            End Using
                        Else
                            ' When excludeHeaderAndFooter is set, the top table narrows to 320 and
                            ' CustomHeader is called with mostly empty arguments.
                            sTableWidth = "320"
                            'Software Version 2.1.0.0+ changes
                            If gViewSelected Then
                                sTempString = sRefresh
                            Else
                                sTempString = "0"
                            End If
                            Call oFastString.Add(CustomHeader("", "", "", "x", "", "no", sTempString, "no", "no", "", "yes", oRequest))
                            'End of Software Version 2.1.0.0+ changes
                        End If
                    End If
                End If

                Call oFastString.Add(vbCrLf)
                Call oFastString.Add("<div><center><small>") 'small added Software version 2.1.3.0
                ' Every button on the page sits inside this form. The hidden fields default to
                ' 'yes', so a heading, View or Save click still posts a non-empty clientinput.
                ' That makes Status_ASP hand the post to ClientRequest.
                Call oFastString.Add("<form name='control' method='post'>") 'Software Version 2.1.0.0+
                Call oFastString.Add("<input type='hidden' name='clientinput' value='yes'>")
                Call oFastString.Add("<input type='hidden' name='clientvalue' value='yes'>")
                Call oFastString.Add("<input type='hidden' name='page' value='status'>")

                If bHandheld = False Then
                    'Add Refresh display option
                    Call oFastString.Add("<table width='" & sTableWidth & "'><tr>")
                    ' For rtiVersion 2 this button toggles gViewSelected. In the selected view it
                    ' offers "View All". Otherwise it offers "Hide Selected", next to a Save
                    ' Selections button that posts the Hide and Touch checkboxes.
                    If rtiVersion = 2 Then
                        If gViewSelected = True Then
                            sTempString = "View All"
                        Else
                            Call oFastString.Add(FormatCell("<input type='submit' name ='save' value='Save Selections'>", TABLEROWEVEN, "1", "Center")) 'Software version 2.1.3.0
                            sTempString = "Hide Selected"
                        End If
                        Call oFastString.Add(FormatCell("<input type='submit' name ='View' value='" & sTempString & "'>", TABLEROWEVEN, "1", "Center")) 'Software version 2.1.3.0
                    End If
                    Call oFastString.Add("</table>") 'Software version 2.1.3.0
                    Call oFastString.Add("<table border='0'>&nbsp;</table><table width='" & gTableWidth & "' border='5' frame='box'><tr>")
                Else
                    Call oFastString.Add("<table><tr>")
                End If

                ' Each heading button posts its own name, which ClientRequest turns into the sort
                ' key. The H and T headings appear only in the full desktop view, and Changed only
                ' on the desktop, matching the data cells emitted per row below.
                Call oFastString.Add(FormatCell("<input type='submit' name='Status' value='Status'>", TABLEHEADER, "1", "Center"))
                If rtiVersion = 2 Then
                    If gViewSelected = False And bHandheld = False Then
                        Call oFastString.Add(FormatCell("<input type='submit' name='Hide' value='H'>", TABLEHEADER, "1", "Center"))
                        Call oFastString.Add(FormatCell("<input type='submit' name='Touch' value='T'>", TABLEHEADER, "1", "Center"))
                    End If
                End If
                Call oFastString.Add(FormatCell("<input type='submit' name='ID' value='ID'>", TABLEHEADER, "1", "Center"))
                Call oFastString.Add(FormatCell("<input type='submit' name='Name' value='Name'>", TABLEHEADER, "1", "Center"))
                If bHandheld = False Then
                    Call oFastString.Add(FormatCell("<input type='submit' name='Changed' value='Changed'>", TABLEHEADER, "1", "Center"))
                End If
                Call oFastString.Add(FormatCell("<input type='submit' name='Control' value='Control'>", TABLEHEADER, "1", "Center"))
                Call oFastString.Add("</tr><tr>")

                'Create DataSet and DataTable to display in sorted order
                'Software version 2.1.0.0
                oDS = New DataSet("Sorter")
                ' Rebuilt on every call. DCSort and Status are sort-only columns, and the
                ' module-level oRS keeps this table for the next save post.
                oRS = oDS.Tables.Add("Items")
                With oRS.Columns
                    .Add("DC", System.Type.GetType("System.String"))
                    .Add("DisplayDC", System.Type.GetType("System.String"))
                    .Add("Location", System.Type.GetType("System.String"))
                    .Add("Name", System.Type.GetType("System.String"))
                    .Add("Hide", System.Type.GetType("System.Boolean"))
                    .Add("Touch", System.Type.GetType("System.Boolean"))
                    .Add("Changed", System.Type.GetType("System.DateTime"))
                    .Add("Control", System.Type.GetType("System.Boolean"))
                    .Add("DCSort", System.Type.GetType("System.String"))
                    .Add("Status", System.Type.GetType("System.String"))
                End With

                ' bAreaZone becomes True when any of the eight areas uses moisture by zone. Only
                ' then are devices under rtsHouseCode2 listed.
                bAreaZone = False
                For index = 0 To 7
                    If rtbAreaMoistureByZone(index) = True Then
                        bAreaZone = True
                        Exit For
                    End If
                Next

                'Loop through the Don't Devices, adding just the necessary information
                sDontDeviceList = hs.GetINISetting("HIDE", "Hide", "", "dalraTo.ini")
                ' Default Touch list: house-code devices 69, 67, 68, 71, 78 and 82, comma
                ' separated. With house code A this is "A69,A67,A68,A71,A78,A82".
                sHTML_Start = rtsHouseCode & 69 & "," & rtsHouseCode & 67 & "," & rtsHouseCode & 68 & "," & rtsHouseCode & 71 & "," & rtsHouseCode & 78 & "," & rtsHouseCode & 82
                ' Commas are added at both ends so every code, including the first and last, is
                ' found by searching for ",code,". A saved list ",A5," becomes ",,A5,,", which
                ' still matches.
                sHTML_Start = "," & hs.GetINISetting("HIDE", "Touch", sHTML_Start, "dalraTo.ini") & ","
                'Software Version 2.1.3.0
                oDevices = hs.Devices
                For Each currentPair As KeyValuePair(Of String, Device) In oDevices
                    'Software Version 2.1.3.0
                    dvWorkDevice = currentPair.Value
                    'End Software Version 2.1.3.0
                    sDC = currentPair.Key.ToUpper
                    ' First character of the key, compared with rtsHouseCode and rtsHouseCode2
                    ' below. sDCNum is the display form returned by TouchASP.DisplayDC.
                    sDCCode = sDC.Substring(0, 1)
                    sDCNum = TouchASP.DisplayDC(sDC)
                    ' Searches are case-sensitive against the uppercased key. The Hide list is
                    ' searched without padding and relies on the leading and trailing commas that
                    ' ClientRequest writes when saving.
                    bHide = (InStr(sDontDeviceList, "," & sDC & ",", CompareMethod.Binary) > 0)
                    bTouch = (InStr(sHTML_Start, "," & sDC & ",", CompareMethod.Binary) > 0)
                    ' Devices whose own Hide flag is set never appear. Devices in the user's hide
                    ' list are dropped only while gViewSelected is on, so the full view still
                    ' shows them with a checked H box.
                    If dvWorkDevice.Hide = False And (bHide = False Or gViewSelected = False) Then
                        If sDCCode <> rtsHouseCode2 Or bAreaZone Then
                            bDevice_OK = False
                            bDevice_Hand_Held = False
                            'Exclude seasonal, override, don't virtual, valve protect, alias devices
                            If sDC <> rtsSeasonalDeviceCode And sDC <> rtsOverrideDeviceCode And sDC <> rtsDontVirtualDevice And sDC <> rtsValveProtectDevice And rtoAliasDictionary.ContainsKey(sDC) = False Then
                                bDevice_OK = True
                                ' Numeric part of the code, so "A45" gives 45. It reuses index,
                                ' which the Rain8 branch later uses as the zone loop counter.
                                index = Val(sDC.Substring(1))
                                ' Under no backup or monitored backup, house-code devices 89 and
                                ' 90 are left out.
                                If rtiBackupMode = rtiNO_BACKUP Or rtiBackupMode = rtiMONITORED_BACKUP Then
                                    If sDCCode = rtsHouseCode Then
                                        If index = 89 Or index = 90 Then
                                            bDevice_OK = False
                                        End If
                                    End If
                                End If
                                ' bDevice_Hand_Held decides whether ON/OFF controls are drawn.
                                ' House-code devices 9, 22, 45 to 53, 92 and 93 are controllable
                                ' only while rtbNotInSeason is False. These are the same devices
                                ' ClientRequest acts on.
                                If sDC = rtsHouseCode & 9 Then
                                    bDevice_Hand_Held = (rtbNotInSeason = False)
                                ElseIf sDCCode = rtsHouseCode And ((index >= 45 And index <= 53) Or index = 22 Or (index = 92 Or index = 93)) Then
                                    bDevice_Hand_Held = (rtbNotInSeason = False)
                                ElseIf Rain8DeviceDictionary.ContainsKey(sDC) Then
                                    bDevice_OK = False
                                    'Software Version 2.1.0.0+ changes - use Don't Virtual Device State attribute to determine if the device can return to normal rain 8 operation
                                    If Rain8DeviceDictionary(sDC).InArea > -1 Then
                                        bDevice_OK = True
                                        'If zone received "Don't Virtual Device" ON event is hand-held capable
                                        For index = 0 To rtiZoneUbound
                                            If rtsZoneDeviceCode(index) = sDC Then
                                                If rtiZoneManualDuration(index) + rtiZoneManualDurationSeconds(index) > 0 Then
                                                    bDevice_Hand_Held = (rtbNotInSeason = False)
                                                    Exit For
                                                End If
                                            End If
                                        Next
                                        'End Software Version 2.1.0.0+ changes
                                    ElseIf rtoPumpDictionary.ContainsKey(sDC) Then
                                        bDevice_OK = True
                                        bDevice_Hand_Held = (rtbNotInSeason = False)
                                    ElseIf rtoFertDictionary.ContainsKey(sDC) Then
                                        bDevice_OK = True
                                        bDevice_Hand_Held = (rtbNotInSeason = False)
                                    End If
                                End If
                            End If
                            ' The handheld page lists only controllable devices.
                            If bHandheld = True Then
                                bDevice_OK = bDevice_Hand_Held
                            End If
                            If bDevice_OK = True Then

                                'Add Data
                                oDataRow = oRS.NewRow()
                                oDataRow.Item("DC") = sDC
                                oDataRow.Item("DisplayDC") = sDCNum
                                oDataRow.Item("Location") = dvWorkDevice.Location
                                oDataRow.Item("Name") = dvWorkDevice.name
                                oDataRow.Item("Changed") = hs.DeviceLastChange(sDC)
                                ' Pads the number to two digits: "A5" gives "05" and then "A05",
                                ' while "A15" stays "A15". Text order therefore follows numeric
                                ' order up to 99; "A123" keeps only its last two digits and sorts
                                ' as "A23".
                                sWork = "0" & sDC.Substring(1)
                                oDataRow.Item("DCSort") = sDC.Substring(0, 1) & sWork.Substring(sWork.Length - 2)
                                oDataRow.Item("Control") = bDevice_Hand_Held
                                oDataRow.Item("Hide") = bHide
                                oDataRow.Item("Touch") = bTouch
                                ' Only the first 255 characters are stored. The cells below fetch
                                ' the device string again, so this cut affects ordering only.
                                oDataRow.Item("Status") = Left(hs.DeviceString(sDC), 255)
                                oRS.Rows.Add(oDataRow)

                            End If
                        End If
                    End If
                    dvWorkDevice = Nothing
                Next

                'Use the DataView to control the sort order
                sBackground = TABLEROWEVEN
                'Software Version 2.1.0.0
                oDataView = oRS.DefaultView
                'end 2.1.0.0 change
                oDataView.Sort = Trim(sSort & " " & sDirection)
                For Each oDataRowView In oDataView
                    sDC = oDataRowView.Item("DC").ToString.ToUpper
                    ' Valve id is the character code of the first letter followed by the number:
                    ' "A5" gives "65" & "5" = "655". It names the ON/OFF buttons ("V655") and the
                    ' checkboxes ("H655", "T655"), which ClientRequest rebuilds the same way.
                    sValveID = Asc(sDC.Substring(0, 1)) & sDC.Substring(1)
                    If bHandheld Then
                        ' Handheld rows alternate black-on-yellow and yellow-on-black, driven by
                        ' the same even/odd flip as the desktop rows.
                        If sBackground = TABLEROWEVEN Then
                            Call oFastString.Add("<td colspan='3' bgcolor='yellow' bordercolor='gray'><table><tr>")
                            sWork = "black"
                        Else
                            Call oFastString.Add("<td colspan='3' bgcolor='black'><table><tr>")
                            sWork = "yellow"
                        End If
                        Call oFastString.Add("<td align='left'><font color='" & sWork & "'>" & StripHTML(hs.DeviceString(sDC)) & "</font></td>")
                        Call oFastString.Add("</tr><tr>")
                        Call oFastString.Add("<td align='left'><font color='" & sWork & "'>" & sDC & "</font></td>")
                        Call oFastString.Add("</tr><tr>")
                        sPictureName = oDataRowView.Item("Name").ToString
                        ' Pictures are looked up by device name. '^' in the stored file name
                        ' becomes '.' in the URL, and the stored width and height size the popup2
                        ' window.
                        If GlobalData.PictureDictionary.ContainsKey(sPictureName) Then
                            pcDeviceArray = GlobalData.PictureDictionary(sPictureName)
                            sPicture = "<a href=" & Chr(34) & "#" & Chr(34) & " onClick=" & Chr(34) & "popup2('" & "/dalraTo/Pictures/" & Replace(pcDeviceArray.Filename, "^", ".") & "','" & pcDeviceArray.WIDTH & "','" & pcDeviceArray.HEIGHT & "'); return false;" & Chr(34) & "><img src='/dalraTo/Images/Picture.gif'></a>&nbsp;&nbsp;"
                        Else
                            sPicture = ""
                        End If
                        Call oFastString.Add("<td align='left'><font color='" & sWork & "'>" & sPicture & sPictureName & "</font></td>")
                        Call oFastString.Add("</tr></table></td>")
                        If oDataRowView.Item("Control") Then
                            Using oButtons As New FastString
                                With oButtons
                                    ' The image with the "Active" suffix marks the current state.
                                    ' When the device is on, the ON image is active and the OFF
                                    ' image plain; when it is off, the reverse.
                                    If hs.isOn(sDC) Then
                                        sTouch = ""
                                        sWork = "Active"
                                    Else
                                        sTouch = "Active"
                                        sWork = ""
                                    End If
                                    .Reset_Renamed()
                                    .Add("<input type ='image' src='/dalraTo/Images/HandHeldOff" & sTouch & ".png' width='64' onClick='ClearSubmit(this)' name = 'V")
                                    .Add(sValveID)
                                    .Add("' value =" & Chr(39) & "OFF" & Chr(39) & "><img src='/dalraTo/Images/black.png' width='3' height='64'>")
                                    .Add("<input type ='image' src='/dalraTo/Images/HandHeldOn" & sWork & ".png' width='64' onClick='ClearSubmit(this)' name = 'V")
                                    .Add(sValveID)
                                    .Add("' value=" & Chr(39) & "ON" & Chr(39) & ">")
                                    Call oFastString.Add("<td align='right'>" & .Value & "</td>")
                                    .Dispose()
                                End With
                            End Using
                        End If
                        Call oFastString.Add("</tr><tr>")
                    Else
                        ' Desktop row order: status in a div whose id carries the valve id,
                        ' optional H and T checkboxes, ID, picture link plus name, Changed, then
                        ' the control cell.
                        Call oFastString.Add(FormatCell("<div id='div" & sValveID & "'>" & hs.DeviceString(sDC) & "</div>", sBackground, "1", "Left"))
                        If rtiVersion = 2 Then

                            'Software Version 2.1.0.0
                            'Add Hide Checkbox
                            If oDataRowView.Item("Hide") Then
                                sTempString = " checked"
                            Else
                                sTempString = ""
                            End If
                            ' Checkbox cells are drawn only in the full view, matching the H and T
                            ' headings.
                            If Not gViewSelected Then
                                Call oFastString.Add(FormatCell("<input type='checkbox' name='H" & sValveID & "'" & sTempString & ">", sBackground, "1", "Left"))
                                'Add Touch checkbox
                                If oDataRowView.Item("Touch") Then
                                    sTempString = " checked"
                                Else
                                    sTempString = ""
                                End If
                                Call oFastString.Add(FormatCell("<input type='checkbox' name='T" & sValveID & "'" & sTempString & ">", sBackground, "1", "Left"))
                            End If

                        End If 'rtiVersion = 2
                        Call oFastString.Add(FormatCell(oDataRowView.Item("DisplayDC"), sBackground, "1", "Left"))
                        sPictureName = oDataRowView.Item("Name").ToString
                        If GlobalData.PictureDictionary.ContainsKey(sPictureName) Then
                            pcDeviceArray = GlobalData.PictureDictionary(sPictureName)
                            sPicture = "<a href=" & Chr(34) & "#" & Chr(34) & " onClick=" & Chr(34) & "popup2('" & "/dalraTo/Pictures/" & Replace(pcDeviceArray.Filename, "^", ".") & "','" & pcDeviceArray.WIDTH & "','" & pcDeviceArray.HEIGHT & "'); return false;" & Chr(34) & "><img src='/dalraTo/Images/Picture.gif'></a>&nbsp;&nbsp;"
                        Else
                            sPicture = ""
                        End If
                        Call oFastString.Add(FormatCell(sPicture & sPictureName, sBackground, "1", "Left"))
                        If bHandheld = False Then Call oFastString.Add(FormatCell(ShowDate(oDataRowView.Item("Changed")), sBackground, "1", "Left"))
                        ' Software Version 2.1.3.0 start
                        If oDataRowView.Item("Control") Then
                            Using oButtons As New FastString
                                With oButtons
                                    .Reset_Renamed()
                                    .Add("<input type ='button' onClick='ClearSubmit(this)' name='V")
                                    .Add(sValveID)
                                    .Add("' value =" & Chr(39) & "OFF" & Chr(39) & ">")
                                    .Add("<input type ='button' onClick='ClearSubmit(this)' name='V")
                                    .Add(sValveID)
                                    .Add("' value=" & Chr(39) & "ON" & Chr(39) & ">")
                                    Call oFastString.Add(FormatCell(.Value, sBackground, "1", "Left"))
                                    .Dispose()
                                End With
                            End Using
                        ElseIf sDC = (rtsHouseCode & 74) Then
                            'Software Version 2.1.3.0 end
                            If (rtsWeatherSource = "2") Then
                                ' With weather source "2", device 74 gets a cell spanning three
                                ' rows holding a link image, instead of an empty control cell.
                                Call oFastString.Add("<td class='TABLEROWEVEN' colspan='1' rowspan='3' align='Center' ><a href=" & Chr(34) & "http://www.accuweather.com" & Chr(34) & " target=" & Chr(34) & "_blank" & Chr(34) & "><img src ='/dalraTo/AccuWeather.png'></a></td>")
                            Else
                                Call oFastString.Add(FormatCell("&nbsp;", sBackground, "1", "Center"))
                            End If
                        ElseIf sDC = rtsHouseCode & 94 Then
                            ' Posts refreshVersion, which ClientRequest checks before anything
                            ' else and answers by calling AvailableVersion.
                            Call oFastString.Add(FormatCell("<input type='submit' name='refreshVersion' value='Refresh'>", sBackground, "1", "Center"))
                        Else
                            Call oFastString.Add(FormatCell("&nbsp;", sBackground, "1", "Center")) 'Software Version 2.1.2.0
                        End If
                        'End of Software Version 2.1.0.0+ changes
                    End If
                    Call oFastString.Add("</tr><tr>")
                    ' Flips the row class for the next row.
                    If sBackground = TABLEROWEVEN Then sBackground = TABLEROWODD Else sBackground = TABLEROWEVEN
                Next
                Call oFastString.Add("<IFRAME frameborder=0 scrolling='no' name='hiddenframe' cols='0' rows='0' width='0' height='0' size='0'>")
                Call oFastString.Add("</IFRAME>")
                ' Last element of the form. Status_ASP requires its presence in a post before
                ' running commands.
                Call oFastString.Add("<input type='hidden' name='complete' value='1'>")
                Call oFastString.Add("</tr></table></form></small></center></div>") 'small added Software version 2.1.3.0

                ' A stand-alone parent gets bare closing tags; otherwise customfooter closes the
                ' page.
                If rtbParentIsStandAlone = False Then
                    Call oFastString.Add(customfooter())
                Else
                    Call oFastString.Add("</body></html>")
                End If
                pcDeviceArray = Nothing
                oDevices = Nothing
                hsReturn = oFastString.Value
                oFastString.Dispose()
            End Using
            Return hsReturn
        Catch ex As Exception
            Call hsWritelogEx("dalraTo", "Status FormatScreen", ex.Message)
            pcDeviceArray = Nothing
            oDevices = Nothing
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns a small table holding one image under a fixed alt text. When the device is not on,
    ''' the image path is "no" + iconSize + "Inhibited"; otherwise it is "Sensors/blank1" +
    ''' iconSize.
    ''' </summary>
    Private Function FormatDontDevice(ByVal sDC As String) As String
        Try
            Dim sReturnValue As String = ""
            Dim sBlank1 As String
            Dim sEnd As String
            'Blank1.gif image for table
            sBlank1 = "<img alt = ' ' src='/dalraTo/Images/Sensors/blank1.gif'>"
            sEnd = "' src='/dalraTo/Images/"
            Using oFastString As New FastString
                With oFastString
                    .Add("<table><td><img alt='")
                    .Add("Homeseer Device Inhibit")
                    .Add(sEnd)
                    If Not hs.isOn(sDC) Then
                        .Add("no")
                        .Add(iconSize)
                        .Add("Inhibited")
                    Else
                        .Add("Sensors/blank1")
                        .Add(iconSize)
                    End If
                    .Add("</font></td></table>")
                    sReturnValue = .Value
                    .Dispose()
                End With
            End Using
            Return sReturnValue
        Catch ex As Exception
            Call hsWritelogEx("dalraTo", "FormatDontDevice", ex.Message)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Compares the date with midnight today and midnight yesterday. A change at 14:00 yesterday
    ''' shows "Yesterday " plus the time in gTimeSecondsFormat. Anything before yesterday's midnight
    ''' shows the general date, and any time today or later shows "Today " plus the time.
    ''' </summary>
    Public Function ShowDate(ByVal dDate As Date) As String
        Dim dToday As Date
        Dim dYesterday As Date
        dToday = New DateTime(Now.Year, Now.Month, Now.Day)
        dYesterday = DateAdd(DateInterval.Day, -1, dToday)
        If dDate < dYesterday Then Return FormatDateTime(dDate, DateFormat.GeneralDate)
        If dDate < dToday Then Return "Yesterday " & dDate.ToString(gTimeSecondsFormat)
        Return "Today " & dDate.ToString(gTimeSecondsFormat)
    End Function

    ''' <summary>
    ''' Decodes one post from the status page and acts on the first match in a fixed order: version
    ''' refresh, Hide/Touch save, zone buttons, Run All, area buttons, devices 22, 92, 93 and 9,
    ''' pump buttons, View, then heading clicks. Returns True when a command, save or view change
    ''' was handled; sort changes and unmatched posts return False.
    ''' </summary>
    Function ClientRequest(ByVal oRequest As Object) As Boolean
        Try
            Dim sClientInput As String
            Dim sClientValue As String
            Dim sDCrq As String
            Dim index As Short
            Dim iAreaIndex As Short
            Dim sDevice As String
            Dim sCommand As String
            Dim work As String
            Dim sWork As String
            Dim sView As String
            sDCrq = hsForm(oRequest, "refreshVersion")
            If sDCrq <> "" Then
                AvailableVersion()
                Return True
            End If
            sClientInput = hsForm(oRequest, "clientinput")
            sClientValue = hsForm(oRequest, "clientvalue")
            ' Only devices in oRS, the list drawn by the last FormatScreen, are examined, so a
            ' device not on that page drops out of both lists. Unticked checkboxes are absent from
            ' an HTML post, so an empty form value means not selected.
            If hsForm(oRequest, "save") <> "" Then
                'Saving the Hidden/Touch Device Selection
                Using oFastString As New FastString
                    Using oFastStringT As New FastString
                        For Each oDataRow In oRS.Rows
                            sDCrq = oDataRow.Item("DC").ToString
                            If sDCrq <> "" Then
                                work = Asc(sDCrq.Substring(0, 1)) & sDCrq.Substring(1)
                            Else
                                work = ""
                            End If
                            If hsForm(oRequest, "H" & work) <> "" Then
                                oFastString.Add(",")
                                oFastString.Add(sDCrq)
                            End If
                            If hsForm(oRequest, "T" & work) <> "" Then
                                oFastStringT.Add(",")
                                oFastStringT.Add(sDCrq)
                            End If
                        Next
                        ' Both lists start and end with a comma, for example ",A5,B12,", or are
                        ' just "," when nothing is ticked. This is the shape FormatScreen searches
                        ' with ",code,".
                        oFastString.Add(",")
                        oFastStringT.Add(",")
                        hs.SaveINISetting("HIDE", "Hide", oFastString.Value, "dalraTo.ini")
                        hs.SaveINISetting("HIDE", "Touch", oFastStringT.Value, "dalraTo.ini")
                        oFastStringT.Dispose()
                    End Using
                    oFastString.Dispose()
                End Using
                ' Called only after both lists have been written.
                ASPInit.InitUserTouch()
                Return True
            End If
            'Check for change to Zone manual status
            For index = 0 To rtiZoneUbound
                sDevice = rtsZoneDeviceCode(index)
                If sDevice <> "" Then
                    sDevice = sDevice.ToUpper
                    ' Button names are V plus the character code plus the number, as FormatScreen
                    ' builds them, so zone "A5" is matched by "V655".
                    If sClientInput = "V" & Asc(sDevice.Substring(0, 1)) & sDevice.Substring(1) Then
                        'Found manual click on Zone display
                        If sClientValue <> "" AndAlso sClientValue.ToUpper = "ON" Then
                            rtbZoneManualEnable(index) = True
                            rtbZoneManualFailed(index) = False
                        Else
                            oRealTimeClass.TurnOffNow(rtsZoneDeviceCode(index))
                            rtbZoneManualEnable(index) = False
                            StopAutoModeZone(index)
                        End If
                        oRealTimeClass.CheckManualControl(index)
                        oRealTimeClass.WaitForEvaluateWaterNow()
                        Return True
                    End If
                End If
            Next
            ' House-code device 53. ON calls RunAllNow; any other value turns the device off and
            ' calls StopAllNow with reset.
            If sClientInput = "V" & Asc(rtsHouseCode) & 53 Then
                'Run All Button
                If sClientValue <> "" AndAlso sClientValue.ToUpper = "ON" Then
                    RunAllNow()
                Else
                    oRealTimeClass.TurnOffNow(rtsHouseCode & 53)
                    StopAllNow(True)
                End If
                Return True
            End If
            'Check for change to Area manual status
            For iAreaIndex = 0 To rtiAreaUbound
                ' Area index i is matched by house-code device 45 + i, so area 0 is 45 and area 7
                ' is 52.
                sDevice = rtsHouseCode & (45 + iAreaIndex)
                If sDevice <> "" Then
                    If sClientInput = "V" & Asc(sDevice.Substring(0, 1)) & sDevice.Substring(1) Then
                        If sClientValue <> "" AndAlso sClientValue.ToUpper = "ON" Then
                            oRealTimeClass.RunAreaNow(iAreaIndex)
                        Else
                            oRealTimeClass.TurnOffNow(sDevice)
                            oRealTimeClass.StopAreaNow(iAreaIndex)
                        End If
                        Return True
                    End If
                End If
            Next
            'Pause button
            sDevice = rtsHouseCode & 22
            ' ON passes True to FormatHTML(22), and any other value passes False. StopToday and
            ' StartToday make the same two calls.
            If sDevice <> "" AndAlso sClientInput = "V" & Asc(sDevice.Substring(0, 1)) & sDevice.Substring(1) Then
                If sClientValue <> "" AndAlso sClientValue.ToUpper = "ON" Then
                    FormatHTML(22, "", True)
                Else
                    FormatHTML(22, "", False)
                End If
                Return True
            End If
            'Device 92 - years
            sDevice = rtsHouseCode & 92
            ' For devices 92 and 93, an ON click calls the Stop method and any other value calls
            ' the Start method.
            If sDevice <> "" AndAlso sClientInput = "V" & Asc(sDevice.Substring(0, 1)) & sDevice.Substring(1) Then
                If sClientValue <> "" AndAlso sClientValue.ToUpper = "ON" Then
                    oRealTimeClass.StopTomorrow()
                Else
                    oRealTimeClass.StartTomorrow()
                End If
                Return True
            End If
            'Device 93 - months
            sDevice = rtsHouseCode & 93
            If sDevice <> "" AndAlso sClientInput = "V" & Asc(sDevice.Substring(0, 1)) & sDevice.Substring(1) Then
                If sClientValue <> "" AndAlso sClientValue.ToUpper = "ON" Then
                    oRealTimeClass.StopNow()
                Else
                    oRealTimeClass.StartNow(False)
                End If
                Return True
            End If
            'Device 9 - don't virtual device
            sDevice = rtsHouseCode & 9
            If sDevice <> "" AndAlso sClientInput = "V" & Asc(sDevice.Substring(0, 1)) & sDevice.Substring(1) Then
                ' The posted value is passed on as the command without case conversion or an ON
                ' check, unlike the other buttons.
                hs.ExecX10(rtsDontVirtualDevice, sClientValue, 0)
                FormatDontVirtualDevice()
                oRealTimeClass.WaitForEvaluateWaterNow()
                Return True
            End If
            'Check for change to pump manual status
            For iAreaIndex = 0 To rtiAreaUbound
                'pump
                sDevice = rtsAreaPumpDeviceCode(iAreaIndex)
                If sDevice <> "" Then
                    sDevice = sDevice.ToUpper
                    If sClientInput = "V" & Asc(sDevice.Substring(0, 1)) & sDevice.Substring(1) Then
                        sCommand = sClientValue
                        If sCommand <> "" Then sCommand = sCommand.ToLower
                        ' With inverted pump logic the click is reversed: ON sends "off", and OFF
                        ' or anything else sends "on". With normal logic the lowercased value is
                        ' sent as is.
                        If rtbAreaPumpNormalLogic(iAreaIndex) = True Then
                            oRealTimeClass.SendPumpCommand(sDevice, sCommand, rtbAreaPumpNormalLogic(iAreaIndex), Now, False)
                        Else
                            If sCommand = "on" Then
                                oRealTimeClass.SendPumpCommand(sDevice, "off", rtbAreaPumpNormalLogic(iAreaIndex), Now, False)
                            Else
                                oRealTimeClass.SendPumpCommand(sDevice, "on", rtbAreaPumpNormalLogic(iAreaIndex), Now, False)
                            End If
                        End If
                        Return True
                    End If
                End If
                'No longer have a group for fert
            Next

            'View button
            sView = hsForm(oRequest, "View")
            If sView <> "" Then
                ' gViewSelected becomes False only for the exact text "View All"; any other View
                ' value selects the filtered view. The choice is saved in dalraTo.ini.
                If sView = "View All" Then
                    gViewSelected = False
                Else
                    gViewSelected = True
                End If
                hs.SaveINISetting("HIDE", "ViewSelected", gViewSelected, "dalraTo.ini")
                Return True
            End If

            'Change in sort key - headings
            Dim bReloadNeeded As Boolean = True
            ' The ID heading maps to DCSort. Other headings post their own value, and only the
            ' clicked submit button is sent, so the concatenation yields one key. The one-letter
            ' values of the H and T buttons become Hide and Touch.
            If hsForm(oRequest, "ID") <> "" Then
                sWork = "DCSort"
            Else
                sWork = hsForm(oRequest, "Status") & hsForm(oRequest, "Location") & hsForm(oRequest, "Name") & hsForm(oRequest, "Touch") & hsForm(oRequest, "Hide") & hsForm(oRequest, "Control") & hsForm(oRequest, "Changed")
                If sWork = "H" Then
                    sWork = "Hide"
                ElseIf sWork = "T" Then
                    sWork = "Touch"
                End If
            End If

            If sWork <> "" Then
                sSort = sWork
                ' The same key as last time toggles between ascending and DESC, and a new key
                ' starts ascending. Clicking Name three times gives ascending, DESC, then
                ' ascending.
                If sSort = pSort Then
                    If sDirection = "" Then
                        sDirection = "DESC"
                    Else
                        sDirection = ""
                    End If
                Else
                    pSort = sSort
                    sDirection = ""
                End If
                ' Both values are wrapped in double quotes, which Status_ASP strips when reading
                ' them back.
                hs.SaveINISetting("Sprinklers", "StatusSortKey", Chr(34) & sSort & Chr(34), "dalraTo_State.ini")
                hs.SaveINISetting("Sprinklers", "StatusSortDirection", Chr(34) & sDirection & Chr(34), "dalraTo_State.ini")
            End If
            Return False
        Catch ex As Exception
            Call hsWritelogEx("dalraTo", "Status ClientRequest", ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Enables manual running for every zone whose manual duration plus seconds is above zero,
    ''' provided rtsOverrideDeviceCode is not empty; all other zones are disabled. It then calls
    ''' FormatHTML(26) with False and clears both stop flags. Next it checks manual control for each
    ''' enabled zone, and finally advances the time slot before waiting for evaluation.
    ''' </summary>
    Public Sub RunAllNow()
        Try
            Dim iIndex As Short

            For iIndex = 0 To rtiZoneUbound
                If (rtiZoneManualDuration(iIndex) + rtiZoneManualDurationSeconds(iIndex) > 0) And rtsOverrideDeviceCode <> "" Then
                    rtbZoneManualEnable(iIndex) = True
                    rtbZoneManualFailed(iIndex) = False
                Else
                    rtbZoneManualEnable(iIndex) = False
                End If
            Next
            FormatHTML(26, "", False)
            rtbASPStop = False
            rtbASPManualStop = False
            For iIndex = 0 To rtiZoneUbound
                If rtbZoneManualEnable(iIndex) Then
                    oRealTimeClass.CheckManualControl(iIndex)
                End If
            Next
            oRealTimeClass.AdvanceToNextTimeSlot(False)
            oRealTimeClass.WaitForEvaluateWaterNow()
        Catch ex As Exception
            Call hsWritelogEx("dalraTo", "RunAllNow", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Clears only rtbASPStop. Zone enables, time slots and rtbASPManualStop are left as they are,
    ''' unlike in RunAllNow.
    ''' </summary>
    Public Sub ResumeNow()
        FormatHTML(26, "", False)
        rtbASPStop = False
        oRealTimeClass.WaitForEvaluateWaterNow()
    End Sub

    ''' <summary>
    ''' Calls FormatHTML(26) with True and sets rtbASPStop. With bReset, all eight areas and every
    ''' zone are reset. Each area's next start time is copied to the restart arrays before being
    ''' overwritten with 1500, its time slots go to 0, and its next duration becomes the slot-0
    ''' duration times rtnDurationFactor.
    ''' </summary>
    Public Sub StopAllNow(ByVal bReset As Boolean)
        Try
            Dim iIndex As Short
            Dim iAreaIndex As Short

            FormatHTML(26, "", True)
            rtbASPStop = True
            If bReset Then
                For iAreaIndex = 0 To 7
                    rtiAreaNextStartTimeRestart(iAreaIndex) = rtiAreaNextStartTime(iAreaIndex)
                    rtiAreaTimeSlotRestart(iAreaIndex) = 0
                    rtiAreaNextStartTime(iAreaIndex) = 1500
                    rtiAreaTimeSlot(iAreaIndex) = 0
                    ' For example, a slot-0 duration of 10 with rtnDurationFactor 1.5 gives 15.
                    rtnAreaNextStartDuration(iAreaIndex) = rtnAreaDurationTime(iAreaIndex, 0) * rtnDurationFactor
                    rtbAreaCycleActive(iAreaIndex) = False
                Next
                For iIndex = 0 To rtiZoneUbound
                    rtbZoneCarryover(iIndex) = False
                    rtbZoneManualEnable(iIndex) = False
                    rtnZoneRunTime(iIndex) = 0
                    ' Runs after manual enable has been cleared, so each zone is checked in its
                    ' disabled state.
                    oRealTimeClass.CheckManualControl(iIndex)
                    rtbZoneAutoWateredToday(iIndex) = True
                Next
                For iAreaIndex = 0 To 7
                    rtsAreaCurrentZone(iAreaIndex) = ""
                    rtsAreaNextZone(iAreaIndex) = ""
                Next
            End If
            oRealTimeClass.WaitForEvaluateWaterNow()
        Catch ex As Exception
            Call hsWritelogEx("dalraTo", "StopAllNow", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Makes the same calls as the device 22 button in ClientRequest: FormatHTML(22) with True to
    ''' stop, False to start, then a wait for evaluation.
    ''' </summary>
    Public Sub StopToday()
        FormatHTML(22, "", True)
        oRealTimeClass.WaitForEvaluateWaterNow()
    End Sub
    Public Sub StartToday()
        FormatHTML(22, "", False)
        oRealTimeClass.WaitForEvaluateWaterNow()
    End Sub

End Module
