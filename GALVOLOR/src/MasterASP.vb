' Builds the site-wide settings page as one HTML string and, when that page is posted back, saves
' the submitted fields into dalraTo.ini before the page is rebuilt. HTMLMasterPage checks the
' request first and runs AcceptSiteChanges, which calls the Accept* routines in turn. It then
' renders the header, a series of option tables from the Add* routines, and the footer. Every
' table reads its current values with GetIniSetting from dalraTo.ini, and the matching Accept*
' routine writes them back under the same section and key. RTData.rtiVersion selects how much each
' table shows: 0 (Basic), 1 (Standard) or any higher value (Professional), following the names
' that DisplayVersion uses. Sections hidden from a tier often emit hidden inputs instead, so the
' accept side still receives a value for those fields.
Option Strict Off
Option Explicit On

Imports BRANELOR


Module MasterASP

    ''' <summary>
    ''' Escapes a stored value before it goes inside a single-quoted HTML value attribute, so that a
    ''' quote or an angle bracket in the setting cannot end the attribute early.
    ''' </summary>
    Private Function AttributeText(ByVal sValue As String) As String
        Return System.Net.WebUtility.HtmlEncode(sValue)
    End Function

    ''' <summary>
    ''' Entry point that wraps HTMLMasterPage. Any exception that escapes is logged under
    ''' "MasterPage" and an empty string is returned in place of a partial page.
    ''' </summary>
    Public Function MasterPage(ByVal RequestObject) As String


        Try
            MasterPage = HTMLMasterPage(RequestObject)
        Catch ex As Exception
            hsWritelogEx("dalraTo", "MasterPage", ex.Message)
            MasterPage = ""
        End Try

    End Function

    ''' <summary>
    ''' Handles a postback first and then renders, so the page that comes back already shows the
    ''' values just saved. The output is assembled in one FastString: head, optional help and save
    ''' scripts, header, the save button, six option tables, a hidden completion marker and the
    ''' footer.
    ''' </summary>
    Public Function HTMLMasterPage(ByVal oRequest) As String


        Dim client_input As String

        Try

            ' See if we are called from the client
            client_input = hsForm(oRequest, "clientinput")
            ' The hidden "clientinput" field is only present when this page's own form was
            ' submitted. Guests can view the page, but their posts are never applied.
            If client_input <> "" AndAlso Not gGuest Then
                ' "complete" is the last hidden input written into the form. If it is missing, the
                ' page did not finish rendering before it was posted, so the partial set of fields
                ' is rejected instead of saved. Saving such a set would blank out settings whose
                ' inputs never reached the browser.
                If hsForm(oRequest, "complete") = "" Then
                    hsWritelog("dalraTo", "Restriction Changes not accepted due to detection of error during load of page")
                Else
                    ' SaveState runs before any setting is overwritten by AcceptSiteChanges.
                    SaveState()
                    Call AcceptSiteChanges(oRequest)
                End If
            End If


            ' gLastErrorNumber is cleared before rendering starts.
            gLastErrorNumber = ""

            Using html As New FastString

                html.Add("<html><head>")

                ' The popup help script is only added when bHeaderHelp is set. AddSaveAndWait is
                ' always added because the Save Changes button calls SaveAndWait().
                If bHeaderHelp Then
                    Call AddPopupHelp(html)
                End If
                Call AddSaveAndWait(html)

                ' Three header variants are possible. When HS3 is set, AddSprinklerLinks supplies
                ' the header. Otherwise CustomHeader is called either with a title that carries
                ' gDisplayVersion, or, when excludeHeaderAndFooter is set, with mostly blank or
                ' "no" arguments for a bare header.
                If HS3 Then
                    html.Add(Headers.AddSprinklerLinks(oRequest))
                Else
                    If Not excludeHeaderAndFooter Then
                        'This page is to get around 3 column wide restriction for side menu
                        Using fsVersion As New FastString()
                            With fsVersion
                                .Add("Site Setup&nbsp;&nbsp;" + "<small><font size='1'></b>")
                                .Add(gDisplayVersion)
                                .Add("</font></small>")
                                ' The title built in fsVersion is passed as the first CustomHeader
                                ' argument, together with gOnLoad, bca and styleSheet.
                                html.Add(HTMLIncludes.CustomHeader(.Value, gOnLoad, bca, "x", styleSheet, "", "", "", "", "", "", oRequest))
                                .Dispose()
                            End With
                        End Using
                    Else
                        ' Bare-header variant: an empty title and no style sheet.
                        html.Add(HTMLIncludes.CustomHeader("", gOnLoad, "", "x", "", "no", "0", "no", "no", "", "yes", oRequest))
                    End If
                End If

                ' overDiv is an absolutely positioned, hidden layer at z-index 1000, placed before
                ' the form.
                html.Add("<div id=""overDiv"" style=""position:absolute; visibility:hidden; z-index:1000;""></div>")
                html.Add(StatusASP.PicturePopup(oRequest))

                html.Add("<div><center><small>")
                ' The form has no action attribute, so it posts back to the same page, where
                ' HTMLMasterPage detects the post through "clientinput".
                html.Add("<form name='control' method='post'>")
                ' This marker is what HTMLMasterPage tests on the next request to decide whether
                ' to accept changes.
                html.Add("<input type='hidden' name='clientinput' value='yes'>")
                html.Add("<input type='hidden' name='page' value='site'>")

                ' The save button is left out for guests, which matches the gGuest check that
                ' blocks accepting changes.
                If Not gGuest Then

                    ' Add the update button
                    html.Add("<div id=""save""><table><tr><td>")
                    html.Add(FormatCell("<input onClick=""javascript:SaveAndWait();"" type='button' name ='UpdateButton' value='Save Changes'>", TABLEROWEVEN, "1", "Center"))
                    html.Add("</table></div>")
                End If

                ' The order of these calls sets the order of the tables on the page. Each routine
                ' appends to the same html buffer and catches its own errors, so a failure in one
                ' table does not stop the others.
                AddDonts(html)
                AddTank(html)
                AddSyring(html)
                AddManual(html)
                AddDurations(html)
                AddMisc(html)

                ' A zero-sized iframe named hiddenframe is placed inside the form.
                html.Add("<IFRAME frameborder=0 scrolling='no' name='hiddenframe' cols='0' rows='0' width='0' height='0' size='0'></IFRAME>")

                ' Written after every option table, so it only reaches the browser once the whole
                ' form has rendered (see the "complete" check above).
                html.Add("<input type='hidden' name='complete' value='1'>")

                html.Add("</form></small></center></div>")


                'Display Footer
                If Not RTData.rtbParentIsStandAlone Then
                    ' When RTData.rtbParentIsStandAlone is false, the shared footer closes the
                    ' page. When it is true, the body and html tags are closed directly.
                    html.Add(HTMLIncludes.customfooter())
                Else
                    html.Add("</body></html>")
                End If

                ' The result is captured before the buffer is disposed.
                HTMLMasterPage = html.Value
                html.Dispose()

            End Using

        Catch ex As Exception
            ' Errors are logged under the name "MasterASP", not the function name, and the caller
            ' receives an empty page.
            hsWritelogEx("dalraTo", "MasterASP", ex.Message)
            HTMLMasterPage = ""
        End Try

    End Function

    ''' <summary>
    ''' Miscellaneous Options table: site name with an optional picture link, then, above tier 1,
    ''' the safety checkboxes, status logging, notify minutes and two radio groups. Tier 0 gets no
    ''' output at all.
    ''' </summary>
    Public Sub AddMisc(ByRef fs As FastString)

        Try
            Dim sCheckBoxSetting, sCheckBoxSetting2 As String
            Dim sSiteName As String
            Dim pInfo As PictureInfo


            ' Tier 0 returns before anything is written, so no SiteName or logstatus input is
            ' posted.
            If RTData.rtiVersion = 0 Then
                Exit Sub
            End If

            With fs

                ' Each table starts with an empty borderless table that acts as a spacer, followed
                ' by the framed table sized to gTableWidth.
                .Add("<table border='0'>&nbsp;</table><Table width='" & gTableWidth & "' border='5' frame='box'><tr>")

                .Add(FormatCell("Miscellaneous Options", TABLEHEADER, "3", "Center"))
                .Add("</tr><tr>")

                .Add(FormatCell("Site Name", TABLEHEADER, "3", "Center"))
                .Add("</tr><tr>")
                .Add("</tr><tr>")

                ' An empty stored name falls back to "Site Status". That fallback is both what the
                ' text box shows and the key used for the picture lookup.
                sSiteName = hs.GetIniSetting("Homeseer Devices", "SiteName", "", "dalraTo.ini")
                If sSiteName = "" Then sSiteName = "Site Status"

                ' If PictureDictionary has an entry under the site name, a small icon opens that
                ' picture via popup2 with its stored width and height. The "^" characters in the
                ' stored file name are replaced by "." to form the URL path.
                If PictureDictionary.ContainsKey(sSiteName) Then

                    pInfo = PictureDictionary.Item(sSiteName)

                    sCheckBoxSetting2 = "&nbsp;&nbsp;<a href=""#"" onClick=""popup2('/dalraTo/Pictures/" & Replace(pInfo.Filename, "^", ".") & "','" & pInfo.WIDTH & "','" & pInfo.HEIGHT & "'); return false;""><img src='/dalraTo/Images/Picture.gif'></a>&nbsp;&nbsp;"
                Else
                    sCheckBoxSetting2 = ""
                End If

                pInfo = Nothing

                ' The SiteName text box is posted back and saved by AcceptSiteName.
                fs.Add(FormatCell("Name for Site (Composite of All Zones)" & _
                                "&nbsp;<input type='text' name='SiteName' size='40' value='" & AttributeText(sSiteName) & "'>" & sCheckBoxSetting2, _
                                TABLEROWODD, "3", "Left"))

                .Add("</tr>")


                ' Tier 1 shows none of the following rows, but it still posts logstatus=1, so
                ' AcceptMiscSelections stores "1" for it.
                If RTData.rtiVersion = 1 Then
                    .Add("<input type='hidden' name='logstatus' value ='1'>")

                Else
                    .Add("<tr>")
                    .Add(FormatCell("Valve Safety", TABLEHEADER, "1", "Center"))
                    .Add(FormatCell("Pump Safety", TABLEHEADER, "1", "Center"))
                    .Add(FormatCell("Control Log", TABLEHEADER, "1", "Center"))
                    .Add("</tr><tr>")

                    ' The checkbox states come from whether the stored key is non-empty. A checked
                    ' box posts "1" and an unchecked one posts nothing, so saving and re-reading
                    ' round-trips.
                    If hs.GetIniSetting("Homeseer Devices", "DailySafety", "", "dalraTo.ini") <> "" Then
                        sCheckBoxSetting2 = " checked"
                    Else
                        sCheckBoxSetting2 = ""
                    End If

                    ' Posted as DailySafety, which AcceptMiscSelections saves under the same key.
                    .Add(FormatCell("<input type='checkbox' value='1' name='DailySafety'" & sCheckBoxSetting2 & ">Daily Off Safety", TABLEROWODD, "1", "Left"))

                    If hs.GetIniSetting("Homeseer Devices", "PumpSafety", "", "dalraTo.ini") <> "" Then
                        sCheckBoxSetting = " checked"
                    Else
                        sCheckBoxSetting = ""
                    End If

                    .Add(FormatCell("<input type='checkbox' value='1' name='Pumpsafety'" & sCheckBoxSetting & ">Repeat<br>" & "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;Pump OFF<br>" & "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;every minute", TABLEROWODD, "1", "Left"))

                    If hs.GetIniSetting("Homeseer Devices", "logstatus", "", "dalraTo.ini") <> "" Then
                        sCheckBoxSetting = " checked"
                    Else
                        sCheckBoxSetting = ""
                    End If

                    .Add(FormatCell("<input type='checkbox' name='logstatus' value ='1'" & sCheckBoxSetting & ">" & "&nbsp;Include Status in Valve Log", TABLEROWODD, "1", "Left"))
                    .Add("</tr><tr>")

                    .Add(FormatCell("Zone Starting Notification", TABLEHEADER, "3", "Center"))
                    .Add("</tr><tr>")
                    ' Literal double-quote characters (Chr(34)) are removed from the stored value
                    ' before it is escaped and shown.
                    .Add(FormatCell("Notify&nbsp;<input type='text' size='2' value='" & AttributeText(Replace(hs.GetIniSetting("Homeseer Devices", "NotifyMinutes", "", "dalraTo.ini"), Chr(34), "")) & "' name='NotifyMinutes'>&nbspMinutes before zone starts via Starting Zone Device", TABLEROWODD, "3", "Center"))
                    .Add("</tr>")

                    ' Default "1": only a stored "0" selects "Do Not Synchronize", and any other
                    ' value, including a missing key, selects the synchronize option.
                    If hs.GetIniSetting("Homeseer Devices", "syncMoisture", "1", "dalraTo.ini") = "0" Then
                        sCheckBoxSetting = " checked"
                        sCheckBoxSetting2 = ""
                    Else
                        sCheckBoxSetting2 = " checked"
                        sCheckBoxSetting = ""
                    End If

                    .Add(FormatCell("Soil Moisture Calculation Synchronization", TABLEHEADER, "3", "Center"))
                    .Add("</tr><tr>")
                    .Add(FormatCell("<input type='radio' name='syncmoisture' value='0' " & sCheckBoxSetting & _
                                    ">&nbsp;Do Not Synchronize&nbsp;&nbsp;&nbsp;&nbsp;" & _
                                    "<input type='radio' name='syncmoisture' value='1' " & sCheckBoxSetting2 & _
                                    ">&nbsp;Synchronize zones in area if factors are the same", TABLEROWODD, "3", "Center"))
                    .Add("</tr><tr>")

                    ' Default "0": only a stored "0" selects stopping the zone, and any other
                    ' value selects letting the started zone finish.
                    If hs.GetIniSetting("Homeseer Devices", "KeepOn", "0", "dalraTo.ini") = "0" Then
                        sCheckBoxSetting = " checked"
                        sCheckBoxSetting2 = ""
                    Else
                        sCheckBoxSetting2 = " checked"
                        sCheckBoxSetting = ""
                    End If

                    .Add(FormatCell("Rules for Inhibits when Zone is ON", TABLEHEADER, "3", "Center"))
                    .Add("</tr><tr>")
                    .Add(FormatCell("<input type='radio' name='keepon' value='0' " & sCheckBoxSetting & _
                                    ">&nbsp;Stop running zone when inhibit becomes active&nbsp;&nbsp;&nbsp;&nbsp;" & _
                                    "<input type='radio' name='keepon' value='1' " & sCheckBoxSetting2 & _
                                    ">&nbsp;Allow started zone to finish run time", TABLEROWODD, "3", "Center"))
                    .Add("</tr>")

                End If

                .Add("</table>")

            End With

        Catch ex As Exception
            hsWritelogEx("dalraTo", "AddMisc", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' All-zones duration table, shown only above tier 1. One radio chooses a one-shot seasonal
    ''' action and a text box holds a percentage adjustment.
    ''' </summary>
    Public Sub AddDurations(ByRef fs As FastString)
        Try
            Dim sTemp As String

            ' For tiers 0 and 1, a hidden SeasonalAverageAction of 0 ("Do Not Change") is posted
            ' instead of the table.
            If RTData.rtiVersion = 0 Or _
               RTData.rtiVersion = 1 Then
                fs.Add("<input type='hidden' name='SeasonalAverageAction' value='0'>")
            Else
                With fs

                    .Add("<table border='0'>&nbsp;</table><Table width='" & gTableWidth & "' border='5' frame='box'><tr>")

                    .Add(FormatCell("All Zones Watering Duration Adjustments", TABLEHEADER, "2", "Center"))
                    .Add("</tr><tr>")
                    .Add(FormatCell("Seasonal Percentages", TABLEHEADER, "1", "Center"))
                    .Add(FormatCell("All Zones Adjustment Percentage", TABLEHEADER, "1", "Center"))
                    .Add("</tr><tr>")
                    ' "Do Not Change" is always pre-checked, whatever was chosen on the previous
                    ' save. The radio therefore acts per submission and does not reflect a stored
                    ' value.
                    .Add(FormatCell("<input type='radio' name='SeasonalAverageAction' value='0' checked>&nbsp;Do Not Change" & _
                                    "<br><input type='radio' name='SeasonalAverageAction' value='1'>&nbsp;Set All to Historical Average" & _
                                    "<br><input type='radio' name='SeasonalAverageAction' value='2'>&nbsp;Set All to 100%", TABLEROWODD, "1", "Left"))

                    ' Default "0" when the key is absent.
                    sTemp = hs.GetIniSetting("Homeseer Devices", "DurationFactor", "0", "dalraTo.ini")

                    ' The displayed value is clamped to the range -22 to 22, for example a stored
                    ' "30" shows as "22" and "-40" as "-22". Val reads only the leading number, so
                    ' non-numeric text evaluates as 0 and is shown unchanged. The stored value is
                    ' not altered here.
                    If Val(sTemp) < -22.0 Then
                        sTemp = "-22"
                    ElseIf Val(sTemp) > 22.0 Then
                        sTemp = "22"
                    End If

                    .Add(FormatCell("Duration adjust in range -20 to +20 percent<br>" & _
                                    "<input type='text' name='DurationFactor' size='3' value='" & AttributeText(sTemp) & "'>", TABLEROWODD, "1", "Center"))

                    .Add("</tr></table>")
                End With

            End If

        Catch ex As Exception
            hsWritelogEx("dalraTo", "AddDurations", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Syringing table, shown only above tier 1. One radio group chooses the trigger (disabled, at
    ''' a time, on temperature, or on hourly ET), each with its own text box.
    ''' </summary>
    Public Sub AddSyring(ByRef fs As FastString)
        Try
            Dim sTemp, sTemp2, sTemp3, sTemp4 As String
            Dim Syring As Short

            ' Tiers 0 and 1 post Syring=0, so saving the page from those tiers stores the disabled
            ' option.
            If RTData.rtiVersion = 0 Or _
               RTData.rtiVersion = 1 Then
                fs.Add("<input type='hidden' value='0' name='Syring'>")
            Else
                With fs

                    .Add("<table border='0'>&nbsp;</table><Table width='" & gTableWidth & "' border='5' frame='box'><tr>")
                    .Add(FormatCell("Syringing Options", TABLEHEADER, "4", "Center"))
                    .Add("</tr><tr>")

                    ' Val then CShort turns the stored text into a number. Non-numeric or missing
                    ' text gives 0.
                    Syring = CShort(Val(hs.GetIniSetting("Homeseer Devices", "Syring", "0", "dalraTo.ini")))

                    sTemp = ""
                    sTemp2 = ""
                    sTemp3 = ""
                    sTemp4 = ""

                    ' Maps the stored number to the one radio that is checked. For example, 3
                    ' checks the temperature option (sTemp3) and 2 checks the ET option (sTemp4).
                    ' Any value other than 1, 2 or 3 checks "Disable".
                    If Syring = 2 Then
                        sTemp4 = " checked"
                    ElseIf Syring = 3 Then
                        sTemp3 = " checked"
                    ElseIf Syring = 1 Then
                        sTemp2 = " checked"
                    Else
                        sTemp = " checked"
                    End If

                    ' Values 0 and 1 go in the first cell. Value 3 (temperature) comes before
                    ' value 2 (ET) in the second cell, so the on-page order does not follow the
                    ' numbers.
                    .Add(FormatCell("<input type='radio' value='0' name='Syring'" & sTemp & ">&nbsp;Disable Syringing<br>" & _
                                    "<input type='radio' value='" & 1 & "' name='Syring'" & sTemp2 & ">&nbsp;Run Once Starting at Time&nbsp;<input type='text' name='SyringTime' value='" & _
                                    AttributeText(hs.GetIniSetting("Homeseer Devices", "SyringTime", "", "dalraTo.ini")) & "' size='4'>", TABLEROWODD, "2", "Left"))


                    .Add(FormatCell("<input type='radio' value='" & 3 & "' name='Syring'" & sTemp3 & ">&nbsp;Run Once when Temperature goes above&nbsp;<input type='text' name='SyringTemp' value='" & _
                                    AttributeText(hs.GetIniSetting("Homeseer Devices", "SyringTemp", "", "dalraTo.ini")) & "' size='4'><br>" & _
                                    "<input type='radio' value='" & 2 & "' name='Syring'" & sTemp4 & ">&nbsp;Run Once when Hourly ETx100 goes over&nbsp;<input type='text' name='SyringET' value='" & _
                                    AttributeText(hs.GetIniSetting("Homeseer Devices", "SyringET", "", "dalraTo.ini")) & "' size='4'>", TABLEROWODD, "2", "Left"))

                    .Add("</tr></table>")

                End With
            End If

        Catch ex As Exception
            hsWritelogEx("dalraTo", "AddSyring", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Water tank levels and recharge rate. The units follow RTData.rtbMetricRain, either liters or
    ''' gallons.
    ''' </summary>
    Public Sub AddTank(ByVal fs As FastString)
        Try
            Dim WaterTankMax, WaterTankMin, WaterTankRate As String

            ' All three values are read before the tier check, because both branches write them
            ' out.
            WaterTankMax = hs.GetIniSetting("Homeseer Devices", "WaterTankMax", "", "dalraTo.ini")
            WaterTankMin = hs.GetIniSetting("Homeseer Devices", "WaterTankMin", "", "dalraTo.ini")
            WaterTankRate = hs.GetIniSetting("Homeseer Devices", "WaterTankRate", "", "dalraTo.ini")

            ' For tiers 0 and 1, the current values are sent back as hidden inputs.
            ' AcceptTankChanges then rewrites the same values, so the settings are kept even
            ' though the table is not shown.
            If RTData.rtiVersion = 0 Or _
               RTData.rtiVersion = 1 Then
                fs.Add("<input type='hidden' name='WaterTankMax' value='" & AttributeText(WaterTankMax) & "'>")
                fs.Add("<input type='hidden' name='WaterTankMin' value='" & AttributeText(WaterTankMin) & "'>")
                fs.Add("<input type='hidden' name='WaterTankRate' value='" & AttributeText(WaterTankRate) & "'>")
            Else
                With fs

                    .Add("<table border='0'>&nbsp;</table><Table width='" & gTableWidth & "' border='5' frame='box'><tr>")
                    .Add(FormatCell("Water Holding / Pressure Tank", TABLEHEADER, "3", "Center"))
                    .Add("</tr><tr>")

                    Dim units As String
                    ' The units label is the only place metric affects this table. The stored
                    ' numbers are shown as they are, without conversion.
                    If RTData.rtbMetricRain Then
                        units = "liters"
                    Else
                        units = "gallons"
                    End If

                    .Add(FormatCell("Full Level&nbsp;<input type='text' size='3' name='WaterTankMax' value='" & AttributeText(WaterTankMax) & "'>&nbsp;" & units, TABLEROWODD, "1", "Center"))
                    .Add(FormatCell("Low Level&nbsp;<input type='text' size='3' name='WaterTankMin' value='" & AttributeText(WaterTankMin) & "'>&nbsp;" & units, TABLEROWODD, "1", "Center"))
                    .Add(FormatCell("Recharge Rate&nbsp;<input type='text' size='3' name='WaterTankRate' value='" & AttributeText(WaterTankRate) & "'>&nbsp;" & units & "/hour", TABLEROWODD, "1", "Center"))
                    .Add("</tr></table>")

                End With
            End If

        Catch ex As Exception
            hsWritelogEx("dalraTo", "AddTank", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Manual-mode update table, shown only above tier 1. Two radio pairs choose whether valve
    ''' change times and soil % update in Auto and Manual, or in Auto only.
    ''' </summary>
    Public Sub AddManual(ByVal fs As FastString)
        Try
            Dim sTemp, sTemp2, sTemp3, sTemp4 As String

            ' Tiers 0 and 1 post 0 for both fields, which AcceptManualModeSoilSelections saves as
            ' the "Auto and Manual" choice.
            If RTData.rtiVersion = 0 Or _
               RTData.rtiVersion = 1 Then
                fs.Add("<input type='hidden' value='0' name='ManualTime'>")
                fs.Add("<input type='hidden' value='0' name='ManualSoil'>")
            Else
                With fs

                    .Add("<table border='0'>&nbsp;</table><Table width='" & gTableWidth & "' border='5' frame='box'><tr>")
                    .Add(FormatCell("Manual Mode Update Options", TABLEHEADER, "4", "Center"))
                    .Add("</tr><tr>")

                    Dim ManualSoil As String = hs.GetIniSetting("Homeseer Devices", "ManualSoil", "0", "dalraTo.ini")
                    Dim ManualTime As String = hs.GetIniSetting("Homeseer Devices", "ManualTime", "0", "dalraTo.ini")

                    sTemp = ""
                    sTemp2 = ""
                    sTemp3 = ""
                    sTemp4 = ""

                    ' Only the exact text "0" selects the first option, and any other stored value
                    ' selects the second. The default of "0" makes a missing key select the first
                    ' option.
                    If ManualSoil = "0" Then
                        sTemp3 = " checked"
                        sTemp4 = ""
                    Else
                        sTemp4 = " checked"
                        sTemp3 = ""
                    End If

                    ' Same rule as ManualSoil: "0" checks value 0, and anything else checks value
                    ' 1.
                    If ManualTime = "0" Then
                        sTemp = " checked"
                        sTemp2 = ""
                    Else
                        sTemp2 = " checked"
                        sTemp = ""
                    End If

                    .Add(FormatCell("<input type='radio' value='0' name='ManualTime'" & sTemp & ">&nbsp;Update Valve Change Times in Auto and Manual" & _
                                    "<br><input type='radio' value='1' name='ManualTime'" & sTemp2 & ">&nbsp;Update Valve Change Times in Auto Only", TABLEROWODD, "2", "Left"))

                    .Add(FormatCell("<input type='radio' value='0' name='ManualSoil'" & sTemp3 & ">&nbsp;Update Soil % in Auto and Manual" & _
                                    "<br><input type='radio' value='1' name='ManualSoil'" & sTemp4 & ">&nbsp;Update Soil % in Auto Only", TABLEROWODD, "2", "Left"))

                    .Add("</tr></table>")

                End With
            End If

        Catch ex As Exception
            hsWritelogEx("dalraTo", "AddManual", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Watering Restrictions ("DONTS" section) table, the largest one, with rows that depend on the
    ''' tier. Tier 0 gets day-of-week and even/odd days only. Tier 1 adds hour windows, wind,
    ''' temperature and three precipitation rows. Higher tiers add max cycles, ET, external inhibit,
    ''' water-use limit and, when standalone, restriction logging.
    ''' </summary>
    Public Sub AddDonts(ByRef fs As FastString)

        Try
            Dim i As Short
            Dim iOption As Integer
            Dim colspan, Units, WindUnits, TempUnits As String
            Dim sCheckBoxSetting, sCheckBoxSetting2 As String

            ' The rain units label the precipitation amounts. The wind units label DontWindSpeed.
            ' Neither converts the stored numbers.
            If RTData.rtbMetricRain Then
                Units = "Millimeters"
            Else
                Units = "Inches"
            End If

            If RTData.rtbMetricWind Then
                WindUnits = "kph"
            Else
                WindUnits = "mph"
            End If

            With fs

                .Add("<table border='0'>&nbsp;</table><Table width='" & gTableWidth & "' border='5' frame='box'><tr>")
                .Add(FormatCell("Watering Restrictions", TABLEHEADER, "2", "Center"))
                .Add("</tr><tr>")

                ' Tier 0 has no hour-window column, so the day-of-week header spans both columns.
                If RTData.rtiVersion = 0 Then
                    .Add(FormatCell("Don't on Day of Week", TABLEHEADER, "2", "Center"))
                Else
                    .Add(FormatCell("Don't on Day of Week", TABLEHEADER, "1", "Center"))
                    .Add(FormatCell("Don't Between Hours", TABLEHEADER, "1", "Center"))
                End If

                .Add("</tr><tr>")

                Using fsStrings As New FastString()

                    ' One checkbox per day, 0 to 6. Each is labelled with RTData.rtsDayOfWeek(i)
                    ' and posted as DontDayOfWeek_i, which AcceptMasterChanges saves under
                    ' DontDayOfWeeki.
                    For i = 0 To 6

                        ' A non-empty stored value means the day is blocked, and a checked box
                        ' posts "1".
                        If hs.GetIniSetting("DONTS", "DontDayOfWeek" & CStr(i), "", "dalraTo.ini") <> "" Then
                            sCheckBoxSetting2 = " checked"

                        Else

                            sCheckBoxSetting2 = ""

                        End If

                        fsStrings.Add(RTData.rtsDayOfWeek(i))
                        fsStrings.Add("<input type='checkbox' value = '1' name ='DontDayOfWeek_" & CStr(i) & "'" & sCheckBoxSetting2 & ">&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;<br>")

                    Next

                    .Add(FormatCell(fsStrings.Value, TABLEROWODD, "1", "Right"))
                    fsStrings.Dispose()

                End Using

                ' Three hour windows, indexes 0 to 2, with start and end text boxes. This is
                ' followed by the ContinueStartedAreas checkbox, all in the second column of the
                ' row.
                If RTData.rtiVersion <> 0 Then

                    Using fsStrings As New FastString()

                        For i = 0 To 2

                            ' Field names carry an underscore and the index, for example
                            ' DontWaterHoursStart_1. AcceptMasterChanges maps them back to keys
                            ' without the underscore, such as DontWaterHoursStart1.
                            fsStrings.Add("Between&nbsp;<input type='text' size='3' name='DontWaterHoursStart_")
                            fsStrings.Add(CStr(i))
                            fsStrings.Add("' value='")
                            fsStrings.Add(AttributeText(hs.GetIniSetting("DONTS", "DontWaterHoursStart" & CStr(i), "", "dalraTo.ini")))
                            fsStrings.Add("'>")
                            fsStrings.Add("&nbsp;&nbsp;and&nbsp;&nbsp;<input type='text' size='3' name='DontWaterHoursEnd_")
                            fsStrings.Add(CStr(i))
                            fsStrings.Add("' value='")
                            fsStrings.Add(AttributeText(hs.GetIniSetting("DONTS", "DontWaterHoursEnd" & CStr(i), "", "dalraTo.ini")))
                            fsStrings.Add("'&nbsp;&nbsp;>")
                            ' A line break goes between windows but not after the last one.
                            If i < 2 Then fsStrings.Add("<br>")
                        Next
                        If hs.GetIniSetting("DONTS", "ContinueStartedAreas", "", "dalraTo.ini") <> "" Then
                            sCheckBoxSetting2 = " checked"

                        Else

                            sCheckBoxSetting2 = ""

                        End If

                        fsStrings.Add("<br><input type='checkbox' value = '1' name ='ContinueStartedAreas'" & sCheckBoxSetting2 & ">&nbsp;Allow areas started before time inhibit<br>&nbsp;&nbsp;to finish during inhibited times<br>")

                        .Add(FormatCell(fsStrings.Value, TABLEROWODD, "1", "Center"))
                        fsStrings.Dispose()

                    End Using


                End If

                .Add("</tr><tr>")

                ' Tiers 0 and 1 have no Max Cycles column, so the even/odd header and cell span
                ' both columns to fill the row.
                If RTData.rtiVersion = 0 Or _
                   RTData.rtiVersion = 1 Then
                    colspan = "2"
                Else
                    colspan = "1"
                End If

                .Add(FormatCell("Don't Even-Odd Days", TABLEHEADER, colspan, "Center"))

                If RTData.rtiVersion = 0 Or _
                   RTData.rtiVersion = 1 Then
                    'do nothing
                Else
                    .Add(FormatCell("Max Cycles Per Day", TABLEHEADER, "1", "Center"))
                End If

                .Add("</tr><tr>")

                ' Two independent checkboxes, so both odd and even days can be blocked at once.
                If hs.GetIniSetting("DONTS", "DontOddDays", "", "dalraTo.ini") <> "" Then
                    sCheckBoxSetting = " checked"

                Else

                    sCheckBoxSetting = ""

                End If

                If hs.GetIniSetting("DONTS", "DontEvenDays", "", "dalraTo.ini") <> "" Then
                    sCheckBoxSetting2 = " checked"

                Else

                    sCheckBoxSetting2 = ""

                End If

                .Add(FormatCell("Not on Odd Days<input type='checkbox' value='1' name='DontOddDays'" & sCheckBoxSetting & ">&nbsp;&nbsp;" & "Not on Even Days&nbsp;<input type='checkbox' value='1' name='DontEvenDays'" & sCheckBoxSetting2 & ">", TABLEROWODD, colspan, "Center"))

                ' Tier 0 stops here apart from posting LogRestrictions=0. Everything in the Else
                ' branch applies to tier 1 and above, with further checks for tier 1.
                If RTData.rtiVersion = 0 Then

                    .Add("<input type='hidden' value = '0' name ='LogRestrictions'>")

                Else

                    If RTData.rtiVersion = 1 Then
                        'do nothing
                    Else
                        ' GetIniNumber is called with a default of 24. AcceptMasterChanges writes
                        ' MaxCycles wrapped in double quotes.
                        .Add(FormatCell("Max Cycles&nbsp;" & _
                                        "<input type='text' size='3' name='MaxCycles' value='" & GetIniNumber("MaxCycles", 24, "DONTS") & "'>&nbsp;per day", _
                                        TABLEROWODD, "1", "Center"))
                    End If

                    .Add("</tr><tr>")

                    .Add(FormatCell("Don't with Wind", TABLEHEADER, "1", "Center"))
                    .Add(FormatCell("Don't with Temperature", TABLEHEADER, "1", "Center"))

                    .Add("</tr><tr>")

                    ' Wind speed is shown as stored. The minutes field is read through
                    ' GetIniNumber with a default of 20.
                    .Add(FormatCell("Speed Above&nbsp;<input type='text' size='3' name='DontWindSpeed' value='" & AttributeText(hs.GetIniSetting("DONTS", "DontWindSpeed", "", "dalraTo.ini")) & "'>&nbsp;" & _
                                    WindUnits & "&nbsp;&nbsp;for&nbsp;<input type='text' size='3' name='DontWindMinutes' value='" & GetIniNumber("DontWindMinutes", 20, "DONTS") & "'>&nbsp;mins", TABLEROWODD, "1", "Center"))


                    If RTData.rtbMetricTemp Then
                        TempUnits = "C"
                    Else
                        TempUnits = "F"
                    End If

                    .Add(FormatCell("Below Average of&nbsp;<input type='text' size='2' name='DontTemperature' value='" & AttributeText(hs.GetIniSetting("DONTS", "DontTemperature", "", "dalraTo.ini")) & "'>&nbsp;" & TempUnits, TABLEROWODD, "1", "Center"))

                    .Add("</tr><tr>")

                    .Add(FormatCell("Don't with Precipitation Forecast and Actual", TABLEHEADER, "2", "Center"))


                    .Add("</tr><tr>")

                    If hs.GetIniSetting("DONTS", "ForecastWithin0", "", "dalraTo.ini") <> "" Then
                        sCheckBoxSetting = " checked"
                    Else
                        sCheckBoxSetting = ""
                    End If

                    Dim forecastAmount As String = hs.GetIniSetting("DONTS", "ForecastForInches0", "", "dalraTo.ini")

                    If forecastAmount <> "" Then
                        sCheckBoxSetting2 = " checked"
                    Else
                        sCheckBoxSetting2 = ""
                    End If

                    Dim tip As String

                    ' In one case the first forecast row works in rain amounts, not probability:
                    ' RTData.rtsWeatherSource is "2" and the forecast rain sensor Source is 1.
                    ' There the stored value is in hundredths and is divided by 100 and rounded to
                    ' 2 places for display. For example, a stored "25" shows as 0.25 with the rain
                    ' units label. In every other case the field is labelled as a percent
                    ' probability and shown as stored.
                    If RTData.rtsWeatherSource = "2" And _
                       RTData.rtoForecastRainSensor.Source = 1 Then
                        tip = "Forecast " & Units
                        If forecastAmount <> "" Then
                            forecastAmount = CStr(Math.Round(Val(forecastAmount) / 100, 2))
                        End If
                    Else
                        tip = "Percent Probability"
                    End If


                    ' Row 0 looks ahead "Within Next" N days. Its fields are posted with the
                    ' suffix _0, and ForecastWithinDays0 defaults to 1.
                    .Add(FormatCell("<input type='checkbox' value='1' name='ForecastWithin_0'" & sCheckBoxSetting & ">Within Next&nbsp;" & "<input type='text' size='3' name='ForecastWithinDays_0' value='" & GetIniNumber("ForecastWithinDays0", 1, "DONTS") & "'>&nbsp;Days&nbsp;&nbsp; With&nbsp;" & _
                                    "<input type='text' size='3' name='ForecastForInches_0' value='" & AttributeText(forecastAmount) & "'>&nbsp;" & tip, TABLEROWODD, "2", "Left"))

                    .Add("</tr><tr>")

                    If hs.GetIniSetting("DONTS", "ForecastWithin1", "", "dalraTo.ini") <> "" Then
                        sCheckBoxSetting = " checked"
                    Else
                        sCheckBoxSetting = ""
                    End If

                    If hs.GetIniSetting("DONTS", "ForecastFor1", "", "dalraTo.ini") <> "" Then
                        sCheckBoxSetting2 = " checked"
                    Else
                        sCheckBoxSetting2 = ""
                    End If

                    ' Row 1 looks back "Within Prior" N days at an actual amount, always labelled
                    ' in rain units and never scaled.
                    .Add(FormatCell("<input type='checkbox' value='1' name='ForecastWithin_1'" & sCheckBoxSetting & ">Within Prior&nbsp;" & "<input type='text' size='3' name='ForecastWithinDays_1' value='" & GetIniNumber("ForecastWithinDays1", 1, "DONTS") & "'>&nbsp;Days&nbsp;&nbsp; For&nbsp;&nbsp;&nbsp;" & _
                                     "<input type='text' size='3' name='ForecastForInches_1' value='" & AttributeText(hs.GetIniSetting("DONTS", "ForecastForInches1", "", "dalraTo.ini")) & "'>&nbsp;" & Units, TABLEROWODD, "2", "Left"))

                    .Add("</tr><tr>")

                    If hs.GetIniSetting("DONTS", "ForecastWithin2", "", "dalraTo.ini") <> "" Then
                        sCheckBoxSetting = " checked"
                    Else
                        sCheckBoxSetting = ""
                    End If


                    ' Row 2 has no day count, only a checkbox and an amount. AcceptMasterChanges
                    ' skips ForecastWithinDays for this index.
                    .Add(FormatCell("<input type='checkbox' value='1' name='ForecastWithin_2'" & sCheckBoxSetting & _
                                    ">On Today&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp; For&nbsp;&nbsp;" & _
                                    "<input type='text' size='3' name='ForecastForInches_2' value='" & AttributeText(hs.GetIniSetting("DONTS", "ForecastForInches2", "", "dalraTo.ini")) & "'>&nbsp;" & Units, TABLEROWODD, "2", "Left"))

                    ' The ET row appears only above tier 1. ETDontLevel is read through GetSingle
                    ' with a default of 0.1, and ETDontDays through GetIniNumber with a default of
                    ' 1.
                    If RTData.rtiVersion = 1 Then
                        'nothing to do here
                    Else

                        .Add("</tr><tr>")
                        .Add(FormatCell("Don't with Evaptranspiration", TABLEHEADER, "2", "Center"))
                        .Add("</tr><tr>")

                        If hs.GetIniSetting("DONTS", "ETDont", "", "dalraTo.ini") <> "" Then
                            sCheckBoxSetting = " checked"

                        Else

                            sCheckBoxSetting = ""

                        End If

                        .Add(FormatCell("<input type='checkbox' value='1' name='ETDont'" & sCheckBoxSetting & ">Daily ET Below&nbsp;" & "<input type='text' size='3' name='ETDontLevel' value='" & GetSingle("ETDontLevel", 0.1F, "DONTS") & "'>&nbsp;&nbsp;&nbsp;for&nbsp;" & _
                                         "<input type='text' size='3' name='ETDontDays' value='" & GetIniNumber("ETDontDays", 1, "DONTS") & "'>&nbsp;Days&nbsp;&nbsp;", TABLEROWODD, "2", "Center"))
                    End If

                    .Add("</tr>")

                    ' External inhibit and water-use limit rows appear only above tier 1.
                    If RTData.rtiVersion = 0 Or _
                       RTData.rtiVersion = 1 Then
                        'nothing to do here
                    Else

                        .Add("<tr>")

                        If Not RTData.rtbParentIsStandAlone Then

                            colspan = "2"

                        ElseIf RTData.rtbXapBSC Then

                            colspan = gMaxTextBoxSize

                        Else

                            colspan = "2"

                        End If

                        .Add(FormatCell("Don't with External Inhibit", TABLEHEADER, "2", "Center"))
                        .Add("</tr><tr>")

                        ' Only a stored "1" selects the second polarity radio. The default of "0"
                        ' selects the first.
                        If hs.GetIniSetting("DONTS", "VirtualDeviceEnableOption", "0", "dalraTo.ini") = "1" Then

                            sCheckBoxSetting2 = " checked"
                            sCheckBoxSetting = ""

                        Else

                            sCheckBoxSetting = " checked"
                            sCheckBoxSetting2 = ""

                        End If

                        ' Double quotes are removed and Val parses the source number. A missing or
                        ' non-numeric value gives 0, which selects the first source radio.
                        iOption = Val(Replace(hs.GetIniSetting("DONTS", "DontVirtualDeviceSource", "", "dalraTo.ini"), Chr(34), ""))

                        ' Gets the two state names for the chosen source. They label which input
                        ' state counts as an inhibit, for example "Not 0" and "0" for source 6.
                        Dim sLabel() As String = DiscreteInputLabel(iOption)

                        ' AddInputControlOption builds the source radios (posted as
                        ' DontVirtualDeviceSource) and the device text box (posted as
                        ' DontVirtualDevice). The two polarity radios, posted as
                        ' VirtualDeviceEnableOption, follow it in the same cell.
                        .Add(FormatCell(AddInputControlOption("DontVirtualDevice", iOption, Replace(hs.GetIniSetting("DONTS", "DontVirtualDevice", "", "dalraTo.ini"), Chr(34), "")) & _
                                        "<br><input type='radio' value='0' name='VirtualDeviceEnableOption'" & sCheckBoxSetting & _
                                        ">&nbsp;" & sLabel(0) & " = Inhibit&nbsp;&nbsp;&nbsp;&nbsp;" & _
                                        "<input type='radio' value='1' name='VirtualDeviceEnableOption'" & sCheckBoxSetting2 & _
                                        ">&nbsp;" & sLabel(1) & " = Inhibit", TABLEROWODD, "2", "Center"))
                        .Add("</tr>")

                        .Add("<tr>")

                        .Add(FormatCell("Don't when Water Comsumption Exceeds Limit", TABLEHEADER, "2", "Center"))
                        .Add("</tr><tr>")

                        ' Default "0" when unset. The value selects which interval radio
                        ' AddWaterUseLimitOption checks.
                        iOption = Val(Replace(hs.GetIniSetting("DONTS", "WaterUseLimitOption", "0", "dalraTo.ini"), Chr(34), ""))

                        ' Produces WaterUseLimitOption radios and a WaterUseLimit text box,
                        ' matching the keys AcceptMasterChanges saves.
                        .Add(FormatCell(AddWaterUseLimitOption("WaterUseLimit", iOption, Replace(hs.GetIniSetting("DONTS", "WaterUseLimit", "", "dalraTo.ini"), Chr(34), "")), TABLEROWODD, "2", "Center"))

                        .Add("</tr>")

                    End If

                    ' Tier 1 always posts LogRestrictions=0. Above tier 1, the checkbox is
                    ' rendered only in standalone mode, and AcceptMasterChanges only saves
                    ' LogRestrictions in standalone mode. The key is therefore left alone when
                    ' neither applies.
                    If RTData.rtiVersion = 1 Then

                        'Version is 1, so don't log restrictions
                        .Add("<input type='hidden' value = '0' name ='LogRestrictions'>")

                    Else

                        ' A non-empty stored value checks the box. The key is read from the
                        ' "Homeseer Devices" section, not from "DONTS".
                        If RTData.rtbParentIsStandAlone Then
                            If hs.GetIniSetting("Homeseer Devices", "LogRestrictions", "", "dalraTo.ini") <> "" Then
                                sCheckBoxSetting = " checked"
                            Else

                                sCheckBoxSetting = ""

                            End If

                            .Add("<tr>")
                            .Add(FormatCell("Record Inhibit Reason in Message Log", TABLEHEADER, "2", "Center"))
                            .Add("</tr><tr>")
                            .Add(FormatCell("<input type='checkbox' value = '1' name ='LogRestrictions'" & sCheckBoxSetting & ">&nbsp;Log Inhibit Reason", TABLEROWODD, "2", "Center"))
                            .Add("</tr>")

                        End If


                    End If

                End If

                .Add("</table>")
                .Add("</table>")

            End With

        Catch ex As Exception
            hsWritelogEx("dalraTo", "AddDonts", ex.Message)
        End Try

    End Sub


    ''' <summary>
    ''' Builds a radio group named sName &amp; "Option" with seven intervals, indexes 0 to 6, taken
    ''' from arrWaterUseInterval, then a six-wide text box named sName for the limit. The units
    ''' label is liters or gallons following RTData.rtbMetricRain. Errors are logged and give an
    ''' empty string.
    ''' </summary>
    Public Function AddWaterUseLimitOption(ByVal sName As String, ByVal iSelected As Integer, ByVal sValue As String) As String


        Try

            Using oSB As New FastString


                Dim i As Integer
                Dim sTemp, sSize As String

                With oSB

                    ' Exactly one radio is checked when iSelected is 0 to 6. Any other value
                    ' leaves all seven unchecked.
                    For i = 0 To 6

                        If i = iSelected Then
                            sTemp = " checked"
                        Else
                            sTemp = ""
                        End If

                        ' The radio value is the index, so the posted option is the interval's
                        ' position in arrWaterUseInterval.
                        .Add("<input type='radio' value='" & i & "' name='" & sName & "Option'" & sTemp & ">&nbsp;" & arrWaterUseInterval(i) & "&nbsp;&nbsp;&nbsp;&nbsp;")
                    Next

                    .Add("<br>")

                    sSize = "6"

                    ' The stored limit is escaped and shown as it is.
                    .Add("&nbsp;<input type='text' value='" & AttributeText(sValue) & "' size='" & sSize & "' name='" & sName & "'>&nbsp;")
                    If RTData.rtbMetricRain Then
                        .Add("liters")
                    Else
                        .Add("gallons")
                    End If

                    AddWaterUseLimitOption = .Value
                    .Dispose()

                End With

            End Using

        Catch ex As Exception
            hsWritelogEx("dalraTo", "AddWaterUseLimitOption", ex.Message)
            AddWaterUseLimitOption = ""
        End Try


    End Function

    ''' <summary>
    ''' Builds the "Input Source" radio group, named sName &amp; "Source", from arrInputSource.
    ''' Below it go the label for the selected source, taken from arrInputSourceLabel, and a text
    ''' box named sName for the device or value.
    ''' </summary>
    Public Function AddInputControlOption(ByVal sName As String, ByVal iSelected As Short, ByVal sValue As String) As String

        Try

            Using oSB As New FastString

                Dim i As Short
                Dim sTemp, sSize As String

                With oSB

                    .Add("Input Source:&nbsp;&nbsp;")

                    ' Indexes 0 to 6 are considered. Index 5 is never offered, and index 2 is
                    ' dropped when RTData.rtbParentIsStandAlone is set.
                    For i = 0 To 6

                        If i <> 5 Then

                            If i = iSelected Then
                                sTemp = " checked"
                            Else
                                sTemp = ""
                            End If

                            With oSB
                                'Do not add the virtual device here.
                                If i <> 2 Or Not RTData.rtbParentIsStandAlone Then

                                    ' Any source whose radio was not rendered, for example a
                                    ' stored 5, leaves no radio checked. The label and text box
                                    ' are still shown for it.
                                    .Add("<input type='radio' value='" & i & "' name='" & sName & "Source'" & sTemp & ">&nbsp;" & arrInputSource(i) & "&nbsp;&nbsp;&nbsp;&nbsp;")

                                End If
                            End With


                        End If

                    Next

                    .Add("<br>")
                    ' arrInputSourceLabel is indexed by the stored selection. An index outside the
                    ' array throws, which is caught below and returns an empty string, so the
                    ' whole inhibit cell loses its controls.
                    .Add(arrInputSourceLabel(iSelected))

                    ' Source 1 gets an 80-character text box and every other source gets a
                    ' 3-character one.
                    If iSelected = 1 Then
                        sSize = "80"
                    Else
                        sSize = "3"
                    End If

                    .Add("&nbsp;<input type='text' value='" & AttributeText(sValue) & "' size='" & sSize & "' name='" & sName & "'>")

                    AddInputControlOption = .Value
                    .Dispose()

                End With

            End Using

        Catch ex As Exception
            hsWritelogEx("dalraTo", "AddInputControlOption", ex.Message)
            AddInputControlOption = ""
        End Try

    End Function

    ''' <summary>
    ''' Applies a posted settings page. It calls each section's Accept* routine in turn, then
    ''' flushes the INI cache, and only after that calls ASPIniSync. Unlike the other Accept*
    ''' routines, AcceptMiscSelections, AcceptSiteName, AcceptTankChanges, AcceptSyringSelections
    ''' and AcceptManualModeSoilSelections have no exception handler of their own. An error in any
    ''' of them therefore propagates into HTMLMasterPage's catch, and the remaining steps are
    ''' skipped.
    ''' </summary>
    Public Sub AcceptSiteChanges(ByVal oRequest)


        'There are changes to accept
        'Accept the selections
        Call AcceptMiscSelections(oRequest)

        Call AcceptMasterChanges(oRequest)

        Call AcceptDurationAdjustmentSelections(oRequest)
        Call AcceptSyringSelections(oRequest)
        Call AcceptManualModeSoilSelections(oRequest)
        Call AcceptSiteName(oRequest)
        Call AcceptTankChanges(oRequest)

        ' The flush runs after every save and before ASPIniSync, so the sync step runs only once
        ' all keys have been written.
        hs.FlushIniCache()

        ASPIniSync()

    End Sub

    ''' <summary>
    ''' Writes every Watering Restrictions field back to the "DONTS" section. It turns indexed field
    ''' names such as DontDayOfWeek_3 into keys such as DontDayOfWeek3. Unchecked checkboxes are not
    ''' posted, so they are saved as whatever hsForm returns for a missing field.
    ''' </summary>
    Public Sub AcceptMasterChanges(ByVal oRequest)


        Try
            Dim i As Short
            Dim sForecastInches As String


            ' Seven day-of-week keys, 0 to 6, matching the checkboxes in AddDonts.
            For i = 0 To 6
                hs.SaveIniSetting("DONTS", "DontDayOfWeek" & i, hsForm(oRequest, "DontDayOfWeek_" & i), "dalraTo.ini")
            Next

            ' Three hour windows, matching the 0 to 2 loop that renders them.
            For i = 0 To 2
                hs.SaveIniSetting("DONTS", "DontWaterHoursStart" & i, hsForm(oRequest, "DontWaterHoursStart_" & i), "dalraTo.ini")
                hs.SaveIniSetting("DONTS", "DontWaterHoursEnd" & i, hsForm(oRequest, "DontWaterHoursEnd_" & i), "dalraTo.ini")
            Next

            ' The three precipitation rows. Row 2 has no day-count field, so ForecastWithinDays is
            ' only written for rows 0 and 1.
            For i = 0 To 2
                If i <> 2 Then hs.SaveIniSetting("DONTS", "ForecastWithinDays" & i, hsForm(oRequest, "ForecastWithinDays_" & i), "dalraTo.ini")
                sForecastInches = hsForm(oRequest, "ForecastForInches_" & i)
                ' This reverses the display scaling in AddDonts. It applies only to row 0, with
                ' weather source "2" and forecast sensor Source 1, and only when a value was
                ' entered.
                If RTData.rtsWeatherSource = "2" And _
                   RTData.rtoForecastRainSensor.Source = 1 And _
                   sForecastInches <> "" And _
                   i = 0 Then
                    ' The entered amount is multiplied by 100 and rounded to a whole number before
                    ' saving, for example 0.25 is stored as 25. AddDonts divides by 100 on the
                    ' next render.
                    sForecastInches = CStr(Math.Round(Val(sForecastInches) * 100))
                End If
                hs.SaveIniSetting("DONTS", "ForecastForInches" & i, sForecastInches, "dalraTo.ini")
                hs.SaveIniSetting("DONTS", "ForecastWithin" & i, hsForm(oRequest, "ForecastWithin_" & i), "dalraTo.ini")
            Next

            hs.SaveIniSetting("DONTS", "DontWindSpeed", hsForm(oRequest, "DontWindSpeed"), "dalraTo.ini")
            hs.SaveIniSetting("DONTS", "DontTemperature", hsForm(oRequest, "DontTemperature"), "dalraTo.ini")
            hs.SaveIniSetting("DONTS", "DontWindMinutes", hsForm(oRequest, "DontWindMinutes"), "dalraTo.ini")

            hs.SaveIniSetting("DONTS", "VirtualDeviceEnableOption", hsForm(oRequest, "VirtualDeviceEnableOption"), "dalraTo.ini")
            hs.SaveIniSetting("DONTS", "DontVirtualDevice", hsForm(oRequest, "DontVirtualDevice"), "dalraTo.ini")
            hs.SaveIniSetting("DONTS", "DontVirtualDeviceSource", hsForm(oRequest, "DontVirtualDeviceSource"), "dalraTo.ini")

            hs.SaveIniSetting("DONTS", "WaterUseLimitOption", hsForm(oRequest, "WaterUseLimitOption"), "dalraTo.ini")
            hs.SaveIniSetting("DONTS", "WaterUseLimit", hsForm(oRequest, "WaterUseLimit"), "dalraTo.ini")


            hs.SaveIniSetting("DONTS", "DontOddDays", hsForm(oRequest, "DontOddDays"), "dalraTo.ini")
            hs.SaveIniSetting("DONTS", "DontEvenDays", hsForm(oRequest, "DontEvenDays"), "dalraTo.ini")

            ' MaxCycles is stored wrapped in literal double quotes, for example an entry of 4 is
            ' written as "4" including the quote characters.
            hs.SaveIniSetting("DONTS", "MaxCycles", """" & hsForm(oRequest, "MaxCycles") & """", "dalraTo.ini")

            hs.SaveIniSetting("DONTS", "ETDont", hsForm(oRequest, "ETDont"), "dalraTo.ini")
            hs.SaveIniSetting("DONTS", "ETDontLevel", hsForm(oRequest, "ETDontLevel"), "dalraTo.ini")
            hs.SaveIniSetting("DONTS", "ETDontDays", hsForm(oRequest, "ETDontDays"), "dalraTo.ini")

            hs.SaveIniSetting("DONTS", "ContinueStartedAreas", hsForm(oRequest, "ContinueStartedAreas"), "dalraTo.ini")

            ' LogRestrictions is only written in standalone mode, which is the only mode where
            ' AddDonts shows the checkbox above tier 1.
            If RTData.rtbParentIsStandAlone Then
                hs.SaveIniSetting("Homeseer Devices", "LogRestrictions", hsForm(oRequest, "LogRestrictions"), "dalraTo.ini")

            End If

        Catch ex As Exception
            hsWritelogEx("dalraTo", "AcceptMasterChanges", ex.Message)
        End Try

    End Sub

    Public Function DisplayVersion() As String


        Dim sTemp As String


        ' Show Version
        Try

            Using fs As New FastString()

                With fs

                    .Add("&nbsp;&nbsp;" + "<small><font size='1'></b>")
                    .Add(" V")

                    Dim oAssembly As System.Reflection.Assembly

                    oAssembly = System.Reflection.Assembly.GetExecutingAssembly()

                    ' The assembly version goes first, after " V". The file version of the DLL is
                    ' appended after a slash.
                    .Add(oAssembly.GetName().Version.ToString())

                    'Add Revision
                    Dim oVersion As FileVersionInfo

                    ' The DLL path is built from gHomeseerPath, Slash and the fixed file name.
                    ' GetVersionInfo throws if that file is absent, and the catch below then
                    ' returns an empty string.
                    oVersion = FileVersionInfo.GetVersionInfo(gHomeseerPath & Slash & "GALVOLOR.dll")

                    .Add("/" & oVersion.FileMajorPart & "." & oVersion.FileMinorPart & "." & oVersion.FileBuildPart & "." & oVersion.FilePrivatePart)

                    'Add the version designation
                    If (RTData.rtiVersion = 0) Then
                        ' The tier names match RTData.rtiVersion: 0 is Basic, 1 is Standard and
                        ' anything else is Professional.
                        sTemp = " (Basic) "
                    ElseIf (RTData.rtiVersion = 1) Then
                        sTemp = " (Standard) "
                    Else
                        sTemp = " (Professional) "
                    End If

                    .Add(sTemp)

                    Dim copyright As System.Reflection.AssemblyCopyrightAttribute
                    ' The first AssemblyCopyrightAttribute is taken. If the assembly has none,
                    ' indexing the empty array throws and the whole version line becomes an empty
                    ' string.
                    copyright = CType(oAssembly.GetCustomAttributes(GetType(System.Reflection.AssemblyCopyrightAttribute), False)(0), System.Reflection.AssemblyCopyrightAttribute)

                    .Add(" ")
                    .Add(copyright.Copyright.ToString())

                    oAssembly = Nothing

                    .Add("</font></small>")

                    DisplayVersion = .Value
                    .Dispose()

                End With

            End Using

        Catch ex As Exception
            hsWritelogEx("dalraTo", "DisplayVersion", ex.Message)
            DisplayVersion = ""
        End Try

    End Function

    ''' <summary>
    ''' Returns the two display names of a discrete input's states for a source number. Element 0 is
    ''' the "active" state label and element 1 the "inactive" one, and AddDonts uses both to label
    ''' the inhibit polarity radios.
    ''' </summary>
    Public Function DiscreteInputLabel(ByVal iSource As Integer) As String()

        Dim sLabel() As String

        ' ReDim sLabel(1) gives a two-element array, indexes 0 and 1, which the caller always
        ' reads.
        ReDim sLabel(1)

        ' Sources 1, 2 and any unlisted value, including 0 and 5, all give ON and OFF. Only 3, 4
        ' and 6 have their own wording.
        Select Case iSource

            Case 1

                sLabel(0) = "ON"
                sLabel(1) = "OFF"

            Case 2

                sLabel(0) = "ON"
                sLabel(1) = "OFF"

            Case 3, 4

                sLabel(0) = "ON (Closed)"
                sLabel(1) = "OFF (Open)"

            ' Source 6 is described by numeric value: "Not 0" against "0".
            Case 6

                sLabel(0) = "Not 0"
                sLabel(1) = "0"

            Case Else

                sLabel(0) = "ON"
                sLabel(1) = "OFF"

        End Select

        Return sLabel

    End Function


    ''' <summary>
    ''' Saves the posted site name and, when it is non-empty, also renames the matching device to
    ''' the trimmed name.
    ''' </summary>
    Public Sub AcceptSiteName(ByVal oRequest)

        'There are changes to accept
        'Accept the selections
        Dim iDevice As Integer

        ' The name is saved untrimmed, including an empty value. Only the device rename trims it.
        Dim sSiteName As String = hsForm(oRequest, "SiteName")

        hs.SaveIniSetting("Homeseer Devices", "SiteName", sSiteName, "dalraTo.ini")

        ' An empty name clears the setting, which makes AddMisc fall back to "Site Status", and
        ' leaves the device name unchanged.
        If sSiteName <> "" Then

            ' The device address is RTData.rtsHouseCode with 53 appended. A result below 0 means
            ' no device was found, and the rename is skipped.
            iDevice = hs.DeviceExists(RTData.rtsHouseCode & 53)
            If iDevice > -1 Then
                Dim oTempDevice As Object = hs.GetDevice(iDevice)

                ' In HS3 mode the name is set through oHS.Device_Name. Otherwise it is set on the
                ' device object's name property.
                If HS3 Then
                    oHS.Device_Name(oTempDevice) = Trim(sSiteName)
                Else
                    oTempDevice.name = Trim(sSiteName)
                End If
            End If

        End If

    End Sub

    ''' <summary>
    ''' Tank values are saved exactly as posted. For tiers 0 and 1 they arrive from the hidden
    ''' inputs in AddTank, so the stored values are kept.
    ''' </summary>
    Public Sub AcceptTankChanges(ByVal oRequest)

        'There are changes to accept
        'Accept the selections
        hs.SaveIniSetting("Homeseer Devices", "WaterTankMax", hsForm(oRequest, "WaterTankMax"), "dalraTo.ini")
        hs.SaveIniSetting("Homeseer Devices", "WaterTankMin", hsForm(oRequest, "WaterTankMin"), "dalraTo.ini")
        hs.SaveIniSetting("Homeseer Devices", "WaterTankRate", hsForm(oRequest, "WaterTankRate"), "dalraTo.ini")

    End Sub

    ''' <summary>
    ''' Saves the two manual-mode radios. Tiers 0 and 1 always post 0 for both.
    ''' </summary>
    Public Sub AcceptManualModeSoilSelections(ByVal oRequest)

        'There are changes to accept
        'Accept the selections
        hs.SaveIniSetting("Homeseer Devices", "ManualTime", hsForm(oRequest, "ManualTime"), "dalraTo.ini")
        hs.SaveIniSetting("Homeseer Devices", "ManualSoil", hsForm(oRequest, "ManualSoil"), "dalraTo.ini")

    End Sub

    ''' <summary>
    ''' Saves the trigger choice and all three trigger values, whichever option is selected. Tiers 0
    ''' and 1 post only Syring=0.
    ''' </summary>
    Public Sub AcceptSyringSelections(ByVal oRequest)

        'There are changes to accept
        'Accept the selections
        hs.SaveIniSetting("Homeseer Devices", "Syring", hsForm(oRequest, "Syring"), "dalraTo.ini")
        hs.SaveIniSetting("Homeseer Devices", "SyringET", hsForm(oRequest, "SyringET"), "dalraTo.ini")
        hs.SaveIniSetting("Homeseer Devices", "SyringTemp", hsForm(oRequest, "SyringTemp"), "dalraTo.ini")
        hs.SaveIniSetting("Homeseer Devices", "SyringTime", hsForm(oRequest, "SyringTime"), "dalraTo.ini")

    End Sub

    ''' <summary>
    ''' Saves the miscellaneous options. Each posted field is written to the "Homeseer Devices" key
    ''' of the same name, and the syncmoisture and keepon keys are written in lower case.
    ''' </summary>
    Public Sub AcceptMiscSelections(ByVal oRequest)


        ' On tier 1, logstatus arrives as the hidden value 1. Above tier 1 it comes from the
        ' checkbox.
        hs.SaveIniSetting("Homeseer Devices", "logstatus", hsForm(oRequest, "logstatus"), "dalraTo.ini")
        hs.SaveIniSetting("Homeseer Devices", "ActionSafety", hsForm(oRequest, "ActionSafety"), "dalraTo.ini")
        hs.SaveIniSetting("Homeseer Devices", "PumpSafety", hsForm(oRequest, "PumpSafety"), "dalraTo.ini")
        hs.SaveIniSetting("Homeseer Devices", "RepeatRain8NetON", hsForm(oRequest, "RepeatRain8NetON"), "dalraTo.ini")
        hs.SaveIniSetting("Homeseer Devices", "Safety", hsForm(oRequest, "Safety"), "dalraTo.ini")
        hs.SaveIniSetting("Homeseer Devices", "DailySafety", hsForm(oRequest, "DailySafety"), "dalraTo.ini")
        hs.SaveIniSetting("Homeseer Devices", "NotifyMinutes", hsForm(oRequest, "NotifyMinutes"), "dalraTo.ini")

        hs.SaveIniSetting("Homeseer Devices", "syncmoisture", hsForm(oRequest, "syncmoisture"), "dalraTo.ini")
        hs.SaveIniSetting("Homeseer Devices", "keepon", hsForm(oRequest, "keepon"), "dalraTo.ini")

    End Sub

End Module
