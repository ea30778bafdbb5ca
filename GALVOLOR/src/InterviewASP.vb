' Builds the configuration interview web pages: a fixed table of 51 step titles with a version tag
' for each, a help-text dictionary parsed from an HTML file, a popup script fragment, and the page
' entry points. InterviewPage receives the request first; it handles the exit button and the
' sample-scenario choice, and otherwise hands off to InterviewASP. InterviewASP calls
' ParseInterviewDoc on every request and then renders the current step. Titles live in module
' arrays and help text in GlobalData.InterviewDictionary, while progress and level choices persist
' in dalraTo_Interview.ini between requests.
Option Strict Off
Option Explicit On
Partial Module InterviewASP
    ''' <summary>
    ''' Highest step index, not a count: arrays declared with it hold indices 0 to 50, so there are
    ''' 51 steps. Adding a step means raising this value and filling both arrays at the new index.
    ''' </summary>
    Private Const INTERVIEW_STEPS As Short = 50
    ''' <summary>
    ''' Step titles indexed by step number. InterviewASP renders by index and also finds the Picture
    ''' Entry step by its exact title text, so renaming that title changes that lookup.
    ''' </summary>
    Private sInterviewTitle(INTERVIEW_STEPS) As String
    ''' <summary>
    ''' Runs parallel to sInterviewTitle, one entry per step at the same index. 0 marks steps shared
    ''' by all versions, and 1 and 2 are as the inline comments state.
    ''' </summary>
    Private iApplicableVersion(INTERVIEW_STEPS) As Short

    ''' <summary>
    ''' Fills both step arrays, then, only while the dictionary is still Nothing, reads
    ''' Interview.htm. Each h1, h2 and h3 heading becomes a dictionary key whose value is the
    ''' section's text with HTML stripped.
    ''' </summary>
    Public Sub ParseInterviewDoc()
        Dim page As String
        Dim tmp() As String
        Dim i1, i3 As Integer
        Dim content As String
        Dim level1, level2 As String
        Try
            ' The titles are set on every call, so step 50 follows the current rtiVersion. The
            ' help dictionary is parsed only on the first call.
            sInterviewTitle(0) = "Load Sample Configuration"
            iApplicableVersion(0) = 0 'global - all versions
            sInterviewTitle(1) = "Version Configuration"
            iApplicableVersion(1) = 0 'global - all versions
            sInterviewTitle(2) = "Site Location"
            iApplicableVersion(2) = 1 'version 1 or higher
            sInterviewTitle(3) = "Sprinkler Valve Control Hardware"
            iApplicableVersion(3) = 0 'global - all versions
            sInterviewTitle(4) = "Valve Control Module Addresses"
            iApplicableVersion(4) = 0 'global - all versions
            sInterviewTitle(5) = "Module Options"
            iApplicableVersion(5) = 0 'global - all versions
            sInterviewTitle(6) = "PC Control Interface"
            iApplicableVersion(6) = 0 'global - all versions
            sInterviewTitle(7) = "Setup-2 Wiring"
            iApplicableVersion(7) = 1 'version 1 or higher
            sInterviewTitle(8) = "Wire to Valve Associations"
            iApplicableVersion(8) = 0 'global - all versions
            sInterviewTitle(9) = "Picture Entry"
            iApplicableVersion(9) = 1 'version 1 or higher
            sInterviewTitle(10) = "Area Assignments"
            iApplicableVersion(10) = 1 'version 1 or higher
            sInterviewTitle(11) = "Zone to Area Assignments"
            iApplicableVersion(11) = 0 'global - all versions
            sInterviewTitle(12) = "Automatic and Manual Control Durations"
            iApplicableVersion(12) = 0 'global - all versions
            sInterviewTitle(13) = "Area Control Strategy"
            iApplicableVersion(13) = 0 'global - all versions
            sInterviewTitle(14) = "Area and Zone Sequence Control"
            iApplicableVersion(14) = 2 'version 2
            sInterviewTitle(15) = "Inter-Zone Delay Scheduling"
            iApplicableVersion(15) = 2 'version 2
            sInterviewTitle(16) = "Time of Day Scheduling Control"
            iApplicableVersion(16) = 0 'global - all versions
            sInterviewTitle(17) = "Calendar-based Scheduling Adjustments"
            iApplicableVersion(17) = 2 'version 2
            sInterviewTitle(18) = "Program Time Tailoring"
            iApplicableVersion(18) = 0 'global - all versions
            sInterviewTitle(19) = "Area Daily Limits"
            iApplicableVersion(19) = 2 'version 2
            sInterviewTitle(20) = "Water Supply"
            iApplicableVersion(20) = 0 'global - all versions
            sInterviewTitle(21) = "Fertigation"
            iApplicableVersion(21) = 2 'version 2
            sInterviewTitle(22) = "Fertigation Factors"
            iApplicableVersion(22) = 2 'version 2
            sInterviewTitle(23) = "Setup-5 Restrictions"
            iApplicableVersion(23) = 0 'global - all versions
            sInterviewTitle(24) = "Weather Information Source"
            iApplicableVersion(24) = 1 'version 1 or higher
            sInterviewTitle(25) = "Forecast Information Source"
            iApplicableVersion(25) = 1 'version 1 or higher
            sInterviewTitle(26) = "Local Information Source"
            iApplicableVersion(26) = 2 'version 2
            sInterviewTitle(27) = "Sensor Source"
            iApplicableVersion(27) = 2 'version 2
            sInterviewTitle(28) = "Internet Access Method"
            iApplicableVersion(28) = 2 'version 2
            sInterviewTitle(29) = "Sensor Measurement Units"
            iApplicableVersion(29) = 1 'version 1 or higher
            sInterviewTitle(30) = "Email Notification"
            iApplicableVersion(30) = 2 'version 2
            sInterviewTitle(31) = "Help"
            iApplicableVersion(31) = 0 'global - all versions
            sInterviewTitle(32) = "Setup-6 Remote"
            iApplicableVersion(32) = 1 'version 1
            sInterviewTitle(33) = "Remote Device Mapping"
            iApplicableVersion(33) = 1 'version 1
            sInterviewTitle(34) = "Crop and Drainage"
            iApplicableVersion(34) = 2 'version 2
            sInterviewTitle(35) = "Calculated Water Utilization"
            iApplicableVersion(35) = 2 'version 2
            sInterviewTitle(36) = "ET Computation"
            iApplicableVersion(36) = 2 'version 2
            sInterviewTitle(37) = "Syringing Control"
            iApplicableVersion(37) = 2 'version 2
            sInterviewTitle(38) = "Soil Moisture Update on Manual Control"
            iApplicableVersion(38) = 2 'version 2
            sInterviewTitle(39) = "Global Duration Adjustments"
            iApplicableVersion(39) = 2 'version 2
            sInterviewTitle(40) = "Miscellaneous Options"
            iApplicableVersion(40) = 1 'version 1 or higher
            sInterviewTitle(41) = "Browser Display Preferences"
            iApplicableVersion(41) = 2 'version 2
            sInterviewTitle(42) = "xAP Interface"
            iApplicableVersion(42) = 2 'version 2
            sInterviewTitle(43) = "Database"
            iApplicableVersion(43) = 2 'version 2
            sInterviewTitle(44) = "Homeseer Options"
            iApplicableVersion(44) = 1 'version 1
            sInterviewTitle(45) = "Redundancy and Backup"
            iApplicableVersion(45) = 2 'version 2
            sInterviewTitle(46) = "Redundancy Configuration"
            iApplicableVersion(46) = 2 'version 2
            sInterviewTitle(47) = "Monitored Configuration"
            iApplicableVersion(47) = 2 'version 2
            sInterviewTitle(48) = "Configuration Administration"
            iApplicableVersion(48) = 0 'downup to version
            iApplicableVersion(49) = 0
            sInterviewTitle(49) = "Internet Security"
            ' The title of the final step follows rtiVersion.
            If (rtiVersion = 0) Or (rtiVersion = 1) Then
                ' rtiVersion 0 or 1 ends at Interview Complete; any other value, such as 2, gives
                ' the last step the Rain8 EPROM title instead.
                sInterviewTitle(50) = "Interview Complete"
            Else
                sInterviewTitle(50) = "Rain8 EPROM"
            End If
            iApplicableVersion(50) = 0
            ' The dictionary is assigned before the file is read. If an earlier parse stopped
            ' partway on an exception, this check still returns, and the partial dictionary is
            ' kept for the life of the process.
            If (Not GlobalData.InterviewDictionary Is Nothing) Then Exit Sub
            ' Keys compare case-insensitively under the current culture, so headings differing
            ' only in case map to the same key.
            GlobalData.InterviewDictionary = New Generic.Dictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)
            ' Line breaks become spaces so a heading and its text split over several lines are
            ' still matched. The help file is read from the Bin\dalraTo folder under
            ' gDataPath.
            page = Replace(New System.IO.StreamReader(GlobalData.gDataPath & GlobalData.Slash & "Bin" & GlobalData.Slash & "dalraTo" & GlobalData.Slash & "Interview.htm").ReadToEnd, vbCrLf, " ")
            ' Element 0 is the text before the first h1 and is skipped by starting the loop at 1.
            ' Each later element starts with one h1 heading.
            tmp = Split(page, "<h1>")
            For i1 = 1 To tmp.Length - 1
                i3 = InStr(tmp(i1), "</h1>")
                If (i3 > 0) Then
                    ' InStr is 1-based, so the heading is the first i3-1 characters and the body
                    ' starts at i3+4, just past the five-character closing tag. For
                    ' "Help</h1>body", i3 is 5, giving "Help" and "body".
                    level1 = Trim(StripHTML(tmp(i1).Substring(0, i3 - 1)))
                    content = tmp(i1).Substring(i3 + 4)
                    Dim t2() As String
                    t2 = Split(content, "<h2>")
                    ' Text between the h1 heading and its first h2 is stored under the bare h1
                    ' key. It is empty, and nothing is added, when an h2 follows the h1
                    ' immediately.
                    If (t2(0) <> "") Then
                        content = Trim(StripHTML(t2(0)))
                        ' "|" becomes a double line break, and ~1 and ~2 open and close red large
                        ' text. Add throws on a key already present, and the Catch then ends
                        ' parsing with later headings unread.
                        GlobalData.InterviewDictionary.Add(level1, Replace(Replace(Replace(Replace(content, "|", "<br><br>"), "~1", "<font color='red' size='4'>"), "~2", "</font>"), "�", ""))
                    End If
                    For i0 = 1 To t2.Length - 1
                        i3 = InStr(t2(i0), "</h2>")
                        If (i3 > 0) Then
                            level2 = Trim(StripHTML(t2(i0).Substring(0, i3 - 1)))
                            content = t2(i0).Substring(i3 + 4)
                            Dim t3() As String
                            t3 = Split(content, "<h3>")
                            If (t3(0) <> "") Then
                                content = Trim(StripHTML(t3(0)))
                                ' Second-level text is keyed "h1_h2". For example, heading Help
                                ' with subheading Start gives "Help_Start".
                                GlobalData.InterviewDictionary.Add(level1 & "_" & level2, Replace(Replace(Replace(Replace(content, "|", "<br><br>"), "~1", "<font color='red' size='4'>"), "~2", "</font>"), "�", ""))
                            End If
                            ' This loop starts at 0, unlike the outer ones, but an element is
                            ' stored only if it contains a closing h3 tag. Its body runs to the
                            ' next h3, or to the end of the h2 section, under the key "h1_h2_h3".
                            For i5 = 0 To t3.Length - 1
                                i3 = InStr(t3(i5), "</h3>")
                                If (i3 > 0) Then
                                    Dim level3 As String = Trim(StripHTML(t3(i5).Substring(0, i3 - 1)))
                                    content = Trim(StripHTML(t3(i5).Substring(i3 + 4)))
                                    GlobalData.InterviewDictionary.Add(level1 & "_" & level2 & "_" & level3, Replace(Replace(Replace(Replace(content, "|", "<br><br>"), "~1", "<font color='red' size='4'>"), "~2", "</font>"), "�", ""))
                                End If
                            Next
                        End If
                    Next
                End If
            Next
        Catch ex As Exception
            ' A missing file or duplicate heading is only logged. The method returns normally, and
            ' callers go on with whatever the dictionary holds.
            Common.hsWritelogEx("dalraTo", "ParseInterviewDoc", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns a script fragment that opens a resizable window named Interview. The fragment
    ''' references a url variable it does not declare and ends with a brace that it does not open.
    ''' Any exception yields an empty string.
    ''' </summary>
    Public Function InterviewPopup(ByVal oRequest As Object) As String
        Dim sRet As String = ""
        Try
            Dim pagename As String
            Dim ipport(1) As String
            Dim output As String
            Using builder = New FastString
                With builder
                    sRet = ""
                    .Add("<SCRIPT LANGUAGE=""JavaScript"">" & vbCrLf)
                    .Add("  settings=""toolbar=no,location=no,directories=no,status=no,menubar=no,scrollbars=no,resizable=yes,width=""w"",height=""h"";""" & vbCrLf)
                    ' Only when the parent is neither standalone nor HS3 is the relative url
                    ' rewritten to an absolute address on the server's own IP and port.
                    If (Not (rtbParentIsStandAlone Or GlobalData.HS3)) Then
                        ipport = Headers.GetServerIP(oRequest)
                        pagename = "http://" & ipport(0) & ":" & ipport(1) & "/dalraTo/dalraTo.asp?Page="
                        .Add("rExp = new RegExp(""^/"");" & vbCrLf)
                        .Add("surl = new String(""" & pagename & """);" & vbCrLf)
                        .Add("urlhs = url.replace(rExp,surl);" & vbCrLf)
                        .Add("  MyNewWindow=window.open(urlhs,""Interview"",settings);}" & vbCrLf)
                    Else
                        .Add("  MyNewWindow=window.open(url,""Interview"",settings);}" & vbCrLf)
                    End If
                    .Add("</Script>")
                    output = .Value
                    .Dispose()
                End With
            End Using
            sRet = output
        Catch ex As Exception
            Common.hsWritelogEx("dalraTo", "InterviewPopup", ex.Message)
            sRet = ""
        End Try
        Return sRet
    End Function

    ''' <summary>
    ''' Entry point for the interview page. The Scenario and ExitButton form fields either reset or
    ''' load a configuration and leave for the sprinkler page, or fall through to render the
    ''' interview via InterviewASP.
    ''' </summary>
    Public Function InterviewPage(ByVal RequestObject As Object) As String
        Dim bCpExit As Boolean
        Dim LabelExitButton As String
        Dim v As String = ""
        Dim LabelVersion As String
        Dim sPopup As String = ""
        Try
            bCpExit = False

            Dim bFormWasSubmitted As Boolean = True

            LabelExitButton = hsForm(RequestObject, "ExitButton")

            LabelVersion = hsForm(RequestObject, "Scenario")

            Dim strConfig As String = ""

            'Cpanel exit button presssed?
            If ((Not LabelExitButton = "") Or (Not LabelVersion = "")) Then
                bCpExit = True
                If Not LabelVersion = "" Then
                    Dim sTemp As String = LabelVersion
                    Select Case sTemp
                        Case "0"
                            ' Scenario 0 resets to a blank configuration: ports and ini files are
                            ' closed, dalraTo.ini is replaced by an empty file, and the hardware
                            ' is reinitialised. The interview then continues rather than exiting.
                            CloseAllPorts()
                            GlobalData.hs.FlushIniCache()
                            GlobalData.hs.CloseIniFiles()
                            System.IO.File.Delete(GlobalData.gDataPath & GlobalData.Slash & "Config" & GlobalData.Slash & "dalraTo.ini")
                            System.IO.File.Create(GlobalData.gDataPath & GlobalData.Slash & "Config" & GlobalData.Slash & "dalraTo.ini").Close()

                            InitHW2(0)
                            bCpExit = False
                            bFormWasSubmitted = False
                        ' Scenario 1 and any unknown value change nothing and simply show the
                        ' interview.
                        Case "1"
                            bCpExit = False
                            bFormWasSubmitted = False
                            'No Op (No Operation), skip
                        Case "2"
                            ' Scenarios 2 to 9 each select a named sample configuration. These are
                            ' the only cases that keep bFormWasSubmitted True and so reach
                            ' LoadAlternateIni.
                            strConfig = "Scenario1_OneZoneSetup"
                        Case "3"
                            strConfig = "Scenario3_ReplacementForStandaloneTimer"
                        Case "4"
                            strConfig = "Scenario4_TypicalUseOfFeatures"
                        Case "5"
                            strConfig = "Sample_X10"
                        Case "6"
                            strConfig = "Sample_X10-2"
                        Case "7"
                            strConfig = "Sample_Wireless"
                        Case "8"
                            strConfig = "Sample_NetWifi"
                        Case "9"
                            strConfig = "Sample_UPB"
                        Case Else
                            bCpExit = False
                            bFormWasSubmitted = False
                    End Select


                    If (bFormWasSubmitted = True) Then
                        ' Marks step 0 as not done before the sample is loaded, so the interview's
                        ' first step is not recorded as finished.
                        GlobalData.hs.SaveIniSetting("Interview", "InterviewDone" & 0, "0", "dalraTo_Interview.ini")
                        LoadAlternateIni(strConfig)
                    End If
                Else
                    ' The exit button without a scenario records the final step, 50, as done.
                    GlobalData.hs.SaveIniSetting("Interview", "InterviewDone" & 50, "1", "dalraTo_Interview.ini")
                End If

                ' Standalone parents get the sprinkler page rendered in place; otherwise a
                ' self-submitting GET form makes the browser request page=sprinkler.
                If (rtbParentIsStandAlone) Then
                    v = SprinklerASP.SprinklerPage(RequestObject)
                Else
                    v = "<HTML><Body onload='c.submit()'><form name='c' method='get'><input type='hidden' name='page' value='sprinkler'></form></html>"
                End If
            End If

            'getbaseline options to see if interview is done
            If bCpExit Then
                ' FormatHTML(19, ...) is given "0" on leaving and "1" on entering the interview.
                FormatHTML(19, "0", False)
                Return v
            End If

            ' Entering the interview always switches expert mode off, both in dalraTo.ini and in
            ' memory.
            GlobalData.hs.SaveIniSetting("Homeseer Devices", "ExpertMode", "0", "dalraTo.ini")
            rtbExpertMode = False
            FormatHTML(19, "1", False)
            Return InterviewASP(RequestObject)
        Catch ex As Exception
            ' On an exception the caller receives an empty string.
            hsWritelogEx("dalraTo", "InterviewPage", ex.Message)
            sPopup = ""
        End Try
        Return sPopup
    End Function

    ''' <summary>
    ''' Renders one interview step. It first processes any submitted step, then asks
    ''' GetInterviewStep which step to show, and saves progress and both level choices back to
    ''' dalraTo_Interview.ini.
    ''' </summary>
    Public Function InterviewASP(oRequest As Object) As String
        Dim sRet As String = ""
        Try
            Dim bsubmitclicked As String
            Dim output As String
            ' Called per request so the last step's title tracks rtiVersion; the help file itself
            ' is read only once.
            ParseInterviewDoc()
            ' The defaults apply only when the ini has no stored level yet.
            GlobalData.sInterviewLevel(0) = GlobalData.hs.GetIniSetting("Interview", "InterviewLevel0", "Version Configuration", "dalraTo_Interview.ini")
            GlobalData.sInterviewLevel(1) = GlobalData.hs.GetIniSetting("Interview", "InterviewLevel1", "Sprinkler Valve Control Hardware", "dalraTo_Interview.ini")
            'Create a FastString object to render the output
            Using builder = New FastString
                With builder
                    bsubmitclicked = hsForm(oRequest, "Interview")
                    ' A submitted step whose StayButton is empty advances progress through
                    ' SetInterviewProgress. The empty-title call lets the step handle the posted
                    ' values before anything is rendered.
                    If Not bsubmitclicked = "" Then
                        If (hsForm(oRequest, "StayButton") = "") Then
                            GlobalData.iInterviewStep = SetInterviewProgress(bsubmitclicked, oRequest)
                            CurrentInterviewStep("", oRequest)
                        End If

                    End If

                    Dim sClientInput As String = hsForm(oRequest, "ClientInput")
                    If Not sClientInput = "" Then
                        ' Any ClientInput other than "yes" is a picture row's upload: it is handled
                        ' by the Picture Entry step, and the progress flags are left as they were.
                        If Not sClientInput = "yes" Then
                            ' This resolves to 9, the Picture Entry index, so a renamed title
                            ' would make IndexOf return -1.
                            GlobalData.iInterviewStep = Array.IndexOf(sInterviewTitle, "Picture Entry")
                            CurrentInterviewStep("", oRequest)
                        End If
                    End If

                    ' This overrides any step chosen above, so the rendered step always comes from
                    ' GetInterviewStep.
                    GlobalData.iInterviewStep = GetInterviewStep()
                    ' Saved after the submission handling above so that it records any completion
                    ' state set there.
                    GlobalData.hs.SaveIniSetting("Interview", "InterviewComplete", GlobalData.gInterviewComplete, "dalraTo_Interview.ini")
                    .Add(CurrentInterviewStep(sInterviewTitle(GlobalData.iInterviewStep), oRequest))

                    GlobalData.hs.SaveIniSetting("Interview", "InterviewLevel0", GlobalData.sInterviewLevel(0), "dalraTo_Interview.ini")
                    GlobalData.hs.SaveIniSetting("Interview", "InterviewLevel1", GlobalData.sInterviewLevel(1), "dalraTo_Interview.ini")

                    ' The closing tags end table, div, center, form, body and html elements that
                    ' this function never opens.
                    .Add("<IFRAME frameborder=0 scrolling='no' name='hiddenframe' cols='0' rows='0' width='0' height='0' size='0'></IFRAME>")
                    .Add("</table></div></center></form></body></html>")
                    output = .Value
                    .Dispose()
                End With
            End Using
            ' Flushed after the builder is done so the level and progress settings saved above
            ' reach disk.
            GlobalData.hs.FlushIniCache()

            sRet = output
        Catch ex As Exception
            Common.hsWritelogEx("dalraTo", "InterviewASP", ex.Message)
            sRet = ""
        End Try
        Return sRet
    End Function

End Module
