' Builds the pages of a step-by-step web setup interview and tracks which steps are done.
' CurrentInterviewStep picks a page builder from the shared counter GlobalData.iInterviewStep,
' while NextInterviewStep, GetInterviewStep and SetInterviewProgress move that counter and keep
' the done flags InterviewDone0 to InterviewDone50 in the Interview section of
' dalraTo_Interview.ini. A page builder starts with InterviewHeader, which opens the posted form
' and embeds the progress checkboxes from AddProgressBoxes, so each submit sends back every
' applicable flag for SetInterviewProgress to save. Smaller helpers render checkboxes, text boxes
' and a pulldown from ini values and write posted values back. A step applies only when
' RTData.rtiVersion reaches iApplicableVersion for that step.
Option Explicit On
Partial Module InterviewASP

    '====================================================================================================
    '   Function to return the current interview step.  This function uses the current step number
    '   and then uses the different calls to build the appropriate screen for this step
    '   A string is returned to the calling form that contains a complete HTML string for the display of
    '   the requested step
    '====================================================================================================
    Private Function CurrentInterviewStep(ByVal sTitle As String, ByVal oRequest As Object) As String
        Dim LineNumber As Integer

        Try
            LineNumber = 20
            ' Steps 0 to 50 each map to one page builder. Step 0 alone gets no request, because
            ' the scenario page only renders choices. Any other counter value, such as a negative
            ' number or one above 50, falls through to Banner.
            Select Case GlobalData.iInterviewStep
                Case 0
                    LineNumber = 30
                    CurrentInterviewStep = LoadScenario(sTitle)
                Case 1
                    LineNumber = 50
                    CurrentInterviewStep = VersionConfiguration(sTitle, oRequest)
                Case 2
                    LineNumber = 70
                    CurrentInterviewStep = SiteLocation(sTitle, oRequest)
                Case 3
                    LineNumber = 90
                    CurrentInterviewStep = SprinklerValveControlHardware(sTitle, oRequest)
                Case 4
                    LineNumber = 110
                    CurrentInterviewStep = ValveControlModuleAddresses(sTitle, oRequest)
                Case 5
                    LineNumber = 130
                    CurrentInterviewStep = ModuleOptions(sTitle, oRequest)
                Case 6
                    LineNumber = 150
                    CurrentInterviewStep = PCControlInterface(sTitle, oRequest)
                Case 7
                    LineNumber = 170
                    CurrentInterviewStep = Setup2Wiring(sTitle, oRequest)
                Case 8
                    LineNumber = 190
                    CurrentInterviewStep = WiretoValveAssociations(sTitle, oRequest)
                Case 9
                    LineNumber = 210
                    CurrentInterviewStep = PictureEntry(sTitle, oRequest)
                Case 10
                    LineNumber = 211
                    CurrentInterviewStep = AreaAssignments(sTitle, oRequest)
                Case 11
                    LineNumber = 230
                    CurrentInterviewStep = ZonetoAreaAssignments(sTitle, oRequest)
                Case 12
                    LineNumber = 250
                    CurrentInterviewStep = AutomaticandManualControlDurations(sTitle, oRequest)
                Case 13
                    LineNumber = 270
                    CurrentInterviewStep = AreaControlStrategy(sTitle, oRequest)
                Case 14
                    LineNumber = 290
                    CurrentInterviewStep = AreaandZoneSequenceControl(sTitle, oRequest)
                Case 15
                    LineNumber = 310
                    CurrentInterviewStep = InterZoneDelayScheduling(sTitle, oRequest)
                Case 16
                    LineNumber = 330
                    CurrentInterviewStep = TimeofDaySchedulingControl(sTitle, oRequest)
                Case 17
                    LineNumber = 350
                    CurrentInterviewStep = CalendarbasedSchedulingAdjustments(sTitle, oRequest)
                Case 18
                    LineNumber = 370
                    CurrentInterviewStep = ProgramTimeTailoring(sTitle, oRequest)
                Case 19
                    LineNumber = 390
                    CurrentInterviewStep = AreaDailyLimits(sTitle, oRequest)
                Case 20
                    LineNumber = 410
                    CurrentInterviewStep = WaterSupply(sTitle, oRequest)
                Case 21
                    LineNumber = 430
                    CurrentInterviewStep = Fertigation(sTitle, oRequest)
                Case 22
                    LineNumber = 450
                    CurrentInterviewStep = FertigationFactors(sTitle, oRequest)
                Case 23
                    LineNumber = 470
                    CurrentInterviewStep = Setup5Restrictions(sTitle, oRequest)
                Case 24
                    LineNumber = 490
                    CurrentInterviewStep = WeatherInformationSource(sTitle, oRequest)
                Case 25
                    LineNumber = 510
                    CurrentInterviewStep = ForecastInformationSource(sTitle, oRequest)
                Case 26
                    LineNumber = 530
                    CurrentInterviewStep = LocalInformationSource(sTitle, oRequest)
                Case 27
                    LineNumber = 550
                    CurrentInterviewStep = SensorSource(sTitle, oRequest)
                Case 28
                    LineNumber = 570
                    CurrentInterviewStep = InternetAccessMethod(sTitle, oRequest)
                Case 29
                    LineNumber = 590
                    CurrentInterviewStep = SensorMeasurementUnits(sTitle, oRequest)
                Case 30
                    LineNumber = 610
                    CurrentInterviewStep = EmailNotification(sTitle, oRequest)
                Case 31
                    LineNumber = 630
                    CurrentInterviewStep = Help(sTitle, oRequest)
                Case 32
                    LineNumber = 650
                    CurrentInterviewStep = Setup6Remote(sTitle, oRequest)
                Case 33
                    LineNumber = 670
                    CurrentInterviewStep = RemoteDeviceMapping(sTitle, oRequest)
                Case 34
                    LineNumber = 690
                    CurrentInterviewStep = CropandDrainage(sTitle, oRequest)
                Case 35
                    LineNumber = 710
                    CurrentInterviewStep = CalculatedWaterUtilization(sTitle, oRequest)
                Case 36
                    LineNumber = 730
                    CurrentInterviewStep = ETComputation(sTitle, oRequest)
                Case 37
                    LineNumber = 750
                    CurrentInterviewStep = SyringingControl(sTitle, oRequest)
                Case 38
                    LineNumber = 770
                    CurrentInterviewStep = SoilMoistureUpdateonManualControl(sTitle, oRequest)
                Case 39
                    LineNumber = 790
                    CurrentInterviewStep = GlobalDurationAdjustments(sTitle, oRequest)
                Case 40
                    LineNumber = 810
                    CurrentInterviewStep = MiscellaneousOptions(sTitle, oRequest)
                Case 41
                    LineNumber = 830
                    CurrentInterviewStep = BrowserDisplayPreferences(sTitle, oRequest)
                Case 42
                    LineNumber = 850
                    CurrentInterviewStep = xAPInterface(sTitle, oRequest)
                Case 43
                    LineNumber = 870
                    CurrentInterviewStep = DatabaseSetup(sTitle, oRequest)
                Case 44
                    LineNumber = 890
                    CurrentInterviewStep = HomeseerOptions(sTitle, oRequest)
                Case 45
                    LineNumber = 910
                    CurrentInterviewStep = RedundancyandBackup(sTitle, oRequest)
                Case 46
                    LineNumber = 930
                    CurrentInterviewStep = RedundancyConfiguration(sTitle, oRequest)
                Case 47
                    LineNumber = 950
                    CurrentInterviewStep = MonitoredConfiguration(sTitle, oRequest)
                Case 48
                    LineNumber = 970
                    CurrentInterviewStep = ConfigurationAdministration(sTitle, oRequest)
                Case 49
                    LineNumber = 990
                    CurrentInterviewStep = InternetSecurity(sTitle, oRequest)
                Case 50
                    LineNumber = 1010
                    CurrentInterviewStep = Rain8EPROM(sTitle, oRequest)
                Case Else
                    LineNumber = 1030
                    CurrentInterviewStep = Banner()
            End Select
        Catch Exception As Exception
            ' Any exception from a page builder is logged and turned into an empty page, so the
            ' caller receives an empty string rather than an exception.
            LineNumber = 1060
            hsWritelogEx("dalraTo", "CurrentInterviewStep", Exception.Message)
            CurrentInterviewStep = ""
        End Try


    End Function

    '====================================================================================================
    '   Subroutine to write the next step to the ini file and then move the counter to the next step
    '====================================================================================================
    Private Sub NextInterviewStep()
        Dim LineNumber As Integer

        Try
            LineNumber = 20
            ' The flag is keyed by the counter before the increment, so the step just shown is the
            ' one marked done. Example: at step 7 this writes InterviewDone7 = "1" and the counter
            ' then becomes 8.
            GlobalData.hs.SaveIniSetting("Interview", "InterviewDone" & GlobalData.iInterviewStep, "1", "dalraTo_Interview.ini")
            LineNumber = 30
            ' At step 50, repeated calls keep rewriting InterviewDone50 and leave the counter at
            ' 50. The Short counter plus the Integer literal gives an Integer, hence the CShort
            ' conversion back.
            If GlobalData.iInterviewStep < 50 Then         ' don't increment one past the end
                LineNumber = 40
                GlobalData.iInterviewStep = CShort(GlobalData.iInterviewStep + 1)
            End If
        Catch Exception As Exception
            LineNumber = 70
            hsWritelogEx("dalraTo", "NextInterviewStep", Exception.Message)
        End Try
    End Sub

    '====================================================================================================
    '   Function to return the next interview step that needs to be updated
    '   this function reads through the ini file and returns the next item that is not currently set to checked
    '====================================================================================================
    Private Function GetInterviewStep() As Short
        Dim i As Short

        ' 50 is both the last step and the all-done answer, so the return value alone cannot show
        ' whether step 50 is still pending; gInterviewComplete tells the two cases apart.
        GetInterviewStep = 50      ' if all are done return the end
        For i = 0 To 50 Step 1
            ' A step is pending only if its flag is not set and the running version reaches the
            ' step's minimum. Example: at version 2 with steps 0 to 3 done and step 4 needing
            ' version 3, step 4 is skipped and step 5 is returned if it is undone. And evaluates
            ' both sides, so the ini flag is read even for inapplicable steps.
            If Not InterviewBoolean("InterviewDone" & i) And RTData.rtiVersion >= iApplicableVersion(i) Then
                gInterviewComplete = False
                GetInterviewStep = i
                Exit Function
            End If
        Next i
        gInterviewComplete = True
    End Function

    '====================================================================================================
    '   Function to set the incoming string for the current step to a completed state
    '====================================================================================================
    Private Function SetInterviewProgress(ByVal sCompletedTitle As String, ByVal oRequest As Object) As Short
        Dim i As Short
        Dim sKey As String
        Dim sValue As String

        ' The result stays 0 when no title matches, which looks the same as a match on step 0.
        SetInterviewProgress = 0
        ' All 51 done flags are rewritten on every post. A step without a checkbox on the posted
        ' page reads as unchecked and is saved as "0". That covers steps above the version.
        For i = 0 To 50 Step 1
            sKey = "InterviewDone" & i
            ' The step whose title equals the posted title is forced to done even if its box was
            ' unchecked on the page. If several titles matched, each would be saved as done and
            ' the highest index returned.
            If sCompletedTitle = sInterviewTitle(i) Then
                sValue = "1"
                SetInterviewProgress = i    'set this step as done
            Else
                ' Browsers leave unchecked boxes out of a post, so any value other than "1",
                ' including an absent field, is saved as "0".
                If hsForm(oRequest, sKey) <> "1" Then
                    sValue = "0"
                Else
                    sValue = "1"
                End If
            End If

            GlobalData.hs.SaveIniSetting("Interview", sKey, sValue, "dalraTo_Interview.ini")
        Next i
    End Function

    ''' <summary>
    ''' Returns the opening part of every interview page. That part covers the head, the form, the
    ''' progress table and the step title. It is left unclosed, so the caller must append the step's
    ''' own inputs and then close the table, div and form.
    ''' </summary>
    Private Function InterviewHeader(ByVal sName As String) As String

        Using fs As New FastString
            With fs
                .Add("<html><head>")
                .Add("<title>")
                .Add(sName)
                ' Seven runs of 16 non-breaking spaces pad the browser title after the name, 112
                ' in all.
                .Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
                .Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
                .Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
                .Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
                .Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
                .Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
                .Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
                .Add("</title><link rel=""stylesheet"" type=""text/css"" href=""/" & styleSheet & " "">")
                ' The expiry and no-cache headers make the browser fetch each step again rather
                ' than show a stored page with old checkbox states.
                .Add("<meta HTTP-EQUIV=""EXPIRES"" CONTENT=""0""><meta HTTP-EQUIV=""Pragma"" CONTENT=""no-cache"">")
                .Add("<script type=""text/javascript"" src=""/dalraTo/OverLib/overlib.js""><!-- overLIB (c) Erik Bosrup --></script>")
                .Add("</head><body  style="" background-color: " & bca & "; "">")
                ' overlib shows the step-title popups in this hidden element, which the
                ' onmouseover handlers in AddProgressBoxes call.
                .Add("<div id=""overDiv"" style=""position:absolute; visibility:hidden; z-index:9000;""></div>")
                ' The progress checkboxes added below sit inside this form, so every submit posts
                ' them together with the step's own inputs.
                .Add("<form name='control' method='post'>")
                .Add("<input type='hidden' name='clientinput' value='yes'>")
                ' The page title is inserted unencoded into a single-quoted attribute and travels
                ' back with the post.
                .Add("<input type='hidden' name='interview' value='" & sName & "'>")
                .Add("<input type='hidden' name='page' value='Interview'><center>")
                .Add("<div style='width: " & gTableWidth & ";  background-color: " & bca & ";'>")
                .Add("<table>")
                .Add(AddProgressBoxes())
                .Add("</tr><tr>&nbsp;</tr><tr>")
                .Add("<table><td class='interview' align='left'>")
                .Add(sName)
                .Add("</td></table>")
                .Add("</tr><tr>&nbsp;</tr><tr>")
                InterviewHeader = .Value
            End With
        End Using
    End Function

    '====================================================================================================
    ' Sub to add the progress bar boxes to the page
    '====================================================================================================
    Private Function AddProgressBoxes() As String
        Dim i As Short
        Dim lRowCount As Short
        Dim sKey As String
        Dim sOut As String

        Try
            ' lRowCount starts at 1 and becomes 2 after the row break, so the break is written at
            ' most once.
            lRowCount = 1

            Using fs1 As New FastString
                With fs1
                    For i = 0 To 50 Step 1
                        ' A step above the running version gets no box and no tooltip at all.
                        If RTData.rtiVersion >= iApplicableVersion(i) Then      ' write only applicable steps
                            sKey = "InterviewDone" & i
                            ' The tooltip text is the step title, placed inside a single-quoted
                            ' JavaScript string.
                            .Add("<a href=""javascript:void(0);"" onmouseover=""return overlib('" & sInterviewTitle(i) & "');"" onmouseout=""return nd();"">")
                            ' The checkbox name equals the ini key, so a posted value maps
                            ' straight back to that step's done flag.
                            .Add("<input type='checkbox' value='1' name='" & sKey & "'" & InterviewCheckbox(sKey) & "></a>")
                            ' The box for step i is already written before this check. So when the
                            ' later boxes are hidden, the first box from step 25 on is still shown.
                            If i >= 25 Then     ' move to second row of progress
                                ' Only for version 2: the first applicable step from 25 on starts
                                ' a second row, shown only if step i - 1 is done. Otherwise the
                                ' later boxes are hidden but still posted, so they keep their state.
                                ' Example: step 24 undone shows boxes 0 to 25 and hides the rest.
                                If lRowCount = 1 And RTData.rtiVersion = 2 Then
                                    If Not InterviewBoolean("InterviewDone" & (i - 1)) Then .Add("<span style='display:none'>")
                                    .Add("<br>")
                                    lRowCount = 2
                                End If
                            End If
                        End If
                    Next i
                    ' sOut first holds the row of boxes, then is reused for the finished table
                    ' that wraps them.
                    sOut = .Value
                    .Dispose()
                End With
            End Using

            Using fs As New FastString
                With fs
                    .Add("<Table width='" & gTableWidth & "' border='5' frame='box'><tr>")
                    ' The header cell tells the user that unchecking a box makes that step count
                    ' as undone again after the next save.
                    .Add(FormatCell("Interview Progress - Uncheck Boxes to Redo Step", TABLEHEADER, "1", "Center"))
                    .Add("</tr><tr>")
                    .Add(FormatCell(sOut, TABLEROWODD, "1", "Center"))
                    .Add("</table>")
                    sOut = .Value
                    .Dispose()
                End With
            End Using
            AddProgressBoxes = sOut
        Catch EX As Exception
            Call hsWritelogEx("dalraTo", "AddProgressBoxes", EX.Message)
            ' On failure the header gets an empty string in place of the progress table, and the
            ' rest of the page still renders.
            AddProgressBoxes = ""
        End Try

    End Function

    '====================================================================================================
    ' function to display the current status of a checkbox and place a checked entry
    '====================================================================================================
    Private Function InterviewCheckbox(ByVal sKey As String) As String

        ' The leading space lets the result be appended right after an input tag's last attribute.
        ' Anything ToBoolean treats as false adds no attribute.
        If ToBoolean(hs.GetIniSetting("Interview", sKey, , "dalraTo_Interview.ini")) Then
            InterviewCheckbox = " checked"
        Else
            InterviewCheckbox = ""
        End If
    End Function


    Private Function InterviewTextBox(ByVal sKey As String) As String

        ' Every double quote is removed from the stored value, so the result holds none.
        InterviewTextBox = Replace(hs.GetIniSetting("Interview", sKey, , "dalraTo_Interview.ini"), """", "")
    End Function
    '====================================================================================================
    ' function to display the current status of a checkbox input string with label
    '====================================================================================================
    Private Function InterviewCheckboxInput(ByVal sKey As String, ByVal sLabel As String) As String

        ' The checkbox value '1' pairs with the "1" test in InterviewCheckboxOutput when the page
        ' is posted back.
        InterviewCheckboxInput = FormatCell("<input type='checkbox' value='1' name='" & sKey & "'" & InterviewCheckbox(sKey) & ">&nbsp;" & sLabel, TABLEROWODD, "1", "Left")
    End Function

    '====================================================================================================
    ' function to display the current status of a Textbox input string with label
    '====================================================================================================
    Private Function InterviewTextBoxInput(ByVal sKey As String, ByVal sLabel As String) As String

        ' The stored value is HTML-encoded, so quotes or angle brackets in it show as text inside
        ' the single-quoted value attribute instead of ending it.
        InterviewTextBoxInput = FormatCell("<input type='text' value='" & System.Net.WebUtility.HtmlEncode(hs.GetIniSetting("Interview", sKey, , "dalraTo_Interview.ini")) & "' name='" & sKey & "' size='4'>&nbsp;" & sLabel, TABLEROWODD, "1", "Left")
    End Function

    '====================================================================================================
    ' Sub to write the html checkbox value to the ini file
    '====================================================================================================
    Private Sub InterviewCheckboxOutput(ByVal sKey As String, ByVal oRequest As Object)
        Dim sValue As String

        ' An unchecked box is absent from the post, and anything not exactly "1" is normalized to
        ' "0", so the ini only ever holds "0" or "1" for this key.
        sValue = hsForm(oRequest, sKey)
        If sValue <> "1" Then
            sValue = "0"
        End If
        hs.SaveIniSetting("Interview", sKey, sValue, "dalraTo_Interview.ini")
    End Sub
    Private Function AddHarnessCountPulldown() As String
        Dim i As Short
        Dim sCurrent As String
        Dim sValue As String

        Try
            ' The default "1" applies when the key is missing; the range check then also catches
            ' non-numeric text, because Val gives 0 for it.
            sValue = hs.GetIniSetting("Interview", "WireHarnessCount", "1", "dalraTo_Interview.ini")
            ' Example: a stored "40" gives Val 40, which is above 32, so "1" is preselected
            ' instead.
            If Val(sValue) < 1 Or Val(sValue) > 32 Then
                sValue = "1"
            End If
            Using fs As New FastString
                With fs
                    .Add("<select class='formdropdown' name='AreaCount' size='1'>")
                    If sValue = "" Then
                        .Add("<option selected=' '></option>")
                    Else
                        .Add("<option value=' '></option>")
                    End If
                    For i = 1 To 32 Step 1
                        sCurrent = CStr(i)
                        ' Matching is by string, so a stored value is preselected only when it is
                        ' written exactly as CStr gives it. For example "7" matches, "07" does
                        ' not.
                        If sCurrent = sValue Then
                            .Add("<option selected='")
                        Else
                            .Add("<option value='")
                        End If
                        .Add(sCurrent)
                        .Add("'>")
                        .Add(sCurrent)
                        .Add("</option>")
                    Next i
                    .Add("</select>")
                    sValue = .Value
                    .Dispose()
                End With
            End Using
            AddHarnessCountPulldown = sValue
        Catch EX As Exception
            Call hsWritelogEx("dalraTo", "AddHarnessCountPulldown", EX.Message)
            AddHarnessCountPulldown = ""
        End Try

    End Function
    '====================================================================================================
    ' Sub to write the html textbox value to the ini file
    '====================================================================================================
    Private Sub InterviewTextBoxOutput(ByVal sKey As String, ByVal oRequest As Object)
        Dim sValue As String

        ' The posted value is saved verbatim, with no trimming or range check; whatever hsForm
        ' returns for an absent field is written as well.
        sValue = hsForm(oRequest, sKey)
        hs.SaveIniSetting("Interview", sKey, sValue, "dalraTo_Interview.ini")
    End Sub

    Private Function InterviewText(ByVal sKey As String) As String
        Try
            Using fs As New FastString
                With fs
                    .Add("<table><td class='interview' align='left'>")
                    ' The body text comes from InterviewDictionary by key. If the lookup throws,
                    ' the key is added to the log entry and the step shows no text.
                    .Add(InterviewDictionary(sKey))
                    .Add("</td></table></tr><tr>&nbsp;</tr><tr>")
                    InterviewText = .Value
                    .Dispose()
                End With
            End Using
        Catch EX As Exception
            Call hsWritelogEx("dalraTo", "InterviewText " & sKey, EX.Message)
            InterviewText = ""
        End Try

    End Function
    '====================================================================================================
    '   Subroutine to process the scenario sequence
    '====================================================================================================
    Private Function LoadScenario(ByVal sTitle As String) As String

        Try

            ' An empty title returns an empty page before any header or ini-based content is
            ' built.
            If sTitle = "" Then Return ""
            Using fs As New FastString
                With fs
                    ' Level 0's name is set here and then used as the dictionary key for the
                    ' step's explanatory text.
                    sInterviewLevel(0) = "Load Sample Configuration"
                    .Add(InterviewHeader(sTitle))
                    .Add(InterviewText(sInterviewLevel(0)))
                    .Add("</tr><tr>&nbsp;</tr><tr>")
                    ' The scenario table is appended straight into this builder, not returned as a
                    ' string.
                    AddScenarios(fs)
                    ' This closes the outer table that InterviewHeader opened.
                    .Add("</tr></table>")
                    .Add("</tr><tr>&nbsp;</tr><tr>")
                    .Add("<table>")
                    ' Submitting posts the chosen Scenario radio value together with the progress
                    ' checkboxes from the header.
                    .Add(FormatCell("<input type='submit' name ='UpdateButton' value='Save Selection and Advance to Next Step'>", TABLEROWEVEN, "1", "Center"))
                    .Add("</table>")
                    LoadScenario = .Value
                    .Dispose()
                End With
            End Using
        Catch EX As Exception
            Call hsWritelogEx("dalraTo", "LoadScenario", EX.Message)
            LoadScenario = ""
        End Try

    End Function


    '====================================================================================================
    '   Subroutine to process the scenario sequence
    '====================================================================================================
    Private Sub AddScenarios(ByVal fs As FastString)

        Try
            Using ftable As New FastString
                With ftable

                    ' Option 1 is checked by default, so every submit posts a Scenario value, and
                    ' the default continues the interview rather than loading a sample.
                    .Add("<input type='radio' name='Scenario' value='1' checked>&nbsp;Continue with Interview using currently loaded configuration")
                    .Add("<br><input type='radio' name='Scenario' value='2'>&nbsp;Bypass Interview now and Load Sample Scenario 1 - One Zone Setup")
                    .Add("<br><input type='radio' name='Scenario' value='3'>&nbsp;Bypass Interview now and Load Sample Scenario 3 - Replacement for Standalone Timer")
                    .Add("<br><input type='radio' name='Scenario' value='4'>&nbsp;Bypass Interview now and Load Sample Scenario 4 - Typical Use of Features")
                    .Add("<br><input type='radio' name='Scenario' value='5'>&nbsp;Bypass Interview now and Load Sample four Zone X10 Configuration")
                    .Add("<br><input type='radio' name='Scenario' value='6'>&nbsp;Bypass Interview now and Load Sample four Zone X10-2 Configuration")
                    .Add("<br><input type='radio' name='Scenario' value='7'>&nbsp;Bypass Interview now and Load Sample four Zone Wireless Configuration")
                    .Add("<br><input type='radio' name='Scenario' value='8'>&nbsp;Bypass Interview now and Load Sample four Zone Net/Wifi Configuration")
                    .Add("<br><input type='radio' name='Scenario' value='9'>&nbsp;Bypass Interview now and Load Sample four Zone UPB Configuration")

                    ' The wrapping table goes into the caller's builder; ftable holds only the
                    ' radio list, which becomes the body cell.
                    fs.Add("<table border='0'>&nbsp;</table><Table width='" & gTableWidth & "' border='5' frame='box'><tr>")
                    fs.Add(FormatCell("Load a Preconfigured Sample or Conduct Interview Setup", TABLEHEADER, "1", "Center"))
                    fs.Add("</tr><tr>")
                    fs.Add(FormatCell(.Value, TABLEROWODD, "1", "Left"))
                    fs.Add("</tr></table>")

                    .Dispose()
                End With
            End Using

        Catch EX As Exception
            ' On failure the error is logged, and the caller's builder keeps whatever was appended
            ' before the exception.
            Call hsWritelogEx("dalraTo", "AddScenarios", EX.Message)

        End Try

    End Sub
End Module
