' Builds and processes the area, restriction, site and weather pages of a step-by-step setup
' interview as HTML strings. Each function has two roles, chosen by sTitle. With a title, it fills
' a FastString with a header, help text, per-area or site input rows and a submit button. With an
' empty title, it reads the posted oRequest, stores the selections, and in most steps then calls
' ASPIniSync. Steps that RTData.rtiVersion excludes call NextInterviewStep and return the
' following step's output instead, and help text keys come from the shared sInterviewLevel array.
Option Strict Off
Option Explicit On 

Imports System.Windows.Forms

Partial Module InterviewASP

    ''' <summary>
    ''' Daily minimum and maximum limits step. It builds one AddMinMaxDays block for each area that
    ''' has zones.
    ''' </summary>
    Private Function AreaDailyLimits(ByVal sTitle As String, ByVal oRequest As Object) As String

        ' If any runtime error occurs in the skip, postback or render path, control jumps to
        ' ErrorHandler. The error is logged and the caller gets an empty string instead of an
        ' exception.
        On Error GoTo ErrorHandler

        ' Versions 0 and 1 skip this page. The shared step index is advanced, and the next step is
        ' handled with the same oRequest. Because this check runs before the sTitle test, both
        ' render and postback calls are redirected.
        If RTData.rtiVersion = 0 Or RTData.rtiVersion = 1 Then
            NextInterviewStep()
            AreaDailyLimits = CurrentInterviewStep(sInterviewTitle(iInterviewStep), oRequest)
            Exit Function
        End If

        ' An empty title marks a postback. Only areas whose MaxZones is above zero are read, which
        ' matches the areas that got input rows when the page was rendered.
        If sTitle = "" Then
            For x As Short = 0 To RTData.rtiAreaUbound
                If CDbl(GetIniNumber("MaxZones" & CStr(x), , "ZONES")) > 0 Then
                    AcceptAreaDailyLimits(oRequest, x)
                End If

            Next
            ' Sync runs once after every area has been accepted, not once per area. The empty
            ' return tells the caller nothing is to be rendered.
            ASPIniSync()
            AreaDailyLimits = ""
            Exit Function
        End If

        Using fs As New FastString
            With fs

                ' These must be set before InterviewText, because the help key is built from them.
                ' For example, a title "X" looks up "Setup-4 Areas_X".
                sInterviewLevel(0) = "Setup-4 Areas"
                sInterviewLevel(1) = sTitle

                .Add(InterviewHeader(sTitle))
                .Add(InterviewText(sInterviewLevel(0) & "_" & sTitle))
                .Add("</tr><tr>&nbsp;</tr><tr>")

                For x As Short = 0 To RTData.rtiAreaUbound
                    ' When more than one area is in use, the shared gAreaHeader gets the 1-based
                    ' area number: x=0 gives TABLEHEADER & "1". With a single area it stays plain.
                    ' It is set before the per-area call for every area, including those that are
                    ' skipped.
                    If AreaASP.AreasUsedCount > 1 Then
                        gAreaHeader = TABLEHEADER & CStr(x + 1)
                    Else
                        gAreaHeader = TABLEHEADER
                    End If

                    ' The value is read as text and converted with CDbl. A zero or negative count
                    ' leaves the area out of the page.
                    If CDbl(GetIniNumber("MaxZones" & CStr(x), , "ZONES")) > 0 Then

                        AreaASP.AddMinMaxDays(fs, x)

                    End If

                Next

                .Add("</tr><tr>&nbsp;</tr><tr>")
                .Add("<table>")
                ' Every render path ends with the same submit button. The button posts back, and
                ' that postback arrives here with an empty title.
                .Add(FormatCell("<input type='submit' name ='UpdateButton' value='Save Selection and Advance to Next Step'>", TABLEROWEVEN, "1", "Center"))
                .Add("</table>")

                Return .Value
            End With
        End Using

' Reached only through On Error, because every normal path returns before this label.
ErrorHandler:
        hsWritelogEx("dalraTo", "AreaDailyLimits", Err.Description)

        Return ""
    End Function
    ''' <summary>
    ''' Water supply step, which builds one pump block for each area that has zones. Version gating,
    ''' postback handling and page layout follow the same pattern as AreaDailyLimits.
    ''' </summary>
    Private Function WaterSupply(ByVal sTitle As String, ByVal oRequest As Object) As String

        On Error GoTo ErrorHandler

        If RTData.rtiVersion = 0 Or RTData.rtiVersion = 1 Then
            NextInterviewStep()
            WaterSupply = CurrentInterviewStep(sInterviewTitle(iInterviewStep), oRequest)
            Exit Function
        End If

        If sTitle = "" Then
            For x As Short = 0 To RTData.rtiAreaUbound
                If CDbl(GetIniNumber("MaxZones" & CStr(x), , "ZONES")) > 0 Then
                    AcceptWaterSupplySelections(oRequest, x)
                End If

            Next
            ASPIniSync()
            WaterSupply = ""
            Exit Function
        End If

        Using fs As New FastString
            With fs

                sInterviewLevel(0) = "Setup-4 Areas"
                sInterviewLevel(1) = sTitle

                .Add(InterviewHeader(sTitle))
                .Add(InterviewText(sInterviewLevel(0) & "_" & sTitle))
                .Add("</tr><tr>&nbsp;</tr><tr>")

                ' iCB counts the areas with a positive MaxZones. For example, MaxZones0=8,
                ' MaxZones1=0 and MaxZones2=4 give iCB=2, so the multiple-area text is added.
                Dim iCB As Short = 0
                For x As Short = 0 To RTData.rtiAreaUbound
                    If AreaASP.AreasUsedCount > 1 Then
                        gAreaHeader = TABLEHEADER & CStr(x + 1)
                    Else
                        gAreaHeader = TABLEHEADER
                    End If

                    If CDbl(GetIniNumber("MaxZones" & CStr(x), , "ZONES")) > 0 Then
                        iCB += 1
                    End If
                Next

                If iCB > 1 Then

                    .Add(InterviewText(sInterviewLevel(0) & "_" & sTitle & "_If MultipleAreas"))

                    .Add("</tr><tr>&nbsp;</tr><tr>")

                End If

                If RTData.rtiVersion = 0 Or RTData.rtiVersion = 1 Then

                Else
                    .Add(InterviewText(sInterviewLevel(0) & "_" & sTitle & "_If Pro Version"))
                    .Add("</tr><tr>&nbsp;</tr><tr>")
                End If

                ' Extra help paragraphs appear only for hardware the interview has already flagged
                ' as true, and each adds its own spacer row.
                Dim rain8UPB As Boolean = InterviewBoolean("Hardware_Rain8UPB")
                If rain8UPB Then
                    .Add(InterviewText(sInterviewLevel(0) & "_" & sTitle & "_If Rain8UPB"))
                    .Add("</tr><tr>&nbsp;</tr><tr>")
                End If


                Dim rain8Net As Boolean = InterviewBoolean("Hardware_Rain8Net")
                If rain8Net Then
                    .Add(InterviewText(sInterviewLevel(0) & "_" & sTitle & "_If Rain8Net"))
                    .Add("</tr><tr>&nbsp;</tr><tr>")
                End If


                If RTData.rtiVersion = 0 Or RTData.rtiVersion = 1 Then

                Else
                    .Add(InterviewText(sInterviewLevel(0) & "_" & sTitle & "_If xAP"))
                    .Add("</tr><tr>&nbsp;</tr><tr>")
                End If



                'add input boxes

                AreaASP.BuildRain8InUseDictionary()

                ' This runs after BuildRain8InUseDictionary, so that dictionary is built once for
                ' the page before any area's pump rows are added.
                For x As Short = 0 To RTData.rtiAreaUbound
                    If AreaASP.AreasUsedCount > 1 Then
                        gAreaHeader = TABLEHEADER & CStr(x + 1)
                    Else
                        gAreaHeader = TABLEHEADER
                    End If

                    If CDbl(GetIniNumber("MaxZones" & CStr(x), , "ZONES")) > 0 Then

                        AreaASP.AddPump(fs, x)

                    End If

                Next

                .Add("</tr><tr>&nbsp;</tr><tr>")
                .Add("<table>")
                .Add(FormatCell("<input type='submit' name ='UpdateButton' value='Save Selection and Advance to Next Step'>", TABLEROWEVEN, "1", "Center"))
                .Add("</table>")

                Return .Value
            End With
        End Using

ErrorHandler:
        hsWritelogEx("dalraTo", "WaterSupply", Err.Description)

        Return ""
    End Function
    ''' <summary>
    ''' Fertigation step. Like WaterSupply, it builds the Rain8 in-use dictionary once and then adds
    ''' one AddFert block for each area that has zones.
    ''' </summary>
    Private Function Fertigation(ByVal sTitle As String, ByVal oRequest As Object) As String

        On Error GoTo ErrorHandler

        If RTData.rtiVersion = 0 Or RTData.rtiVersion = 1 Then
            NextInterviewStep()
            Fertigation = CurrentInterviewStep(sInterviewTitle(iInterviewStep), oRequest)
            Exit Function
        End If

        If sTitle = "" Then
            For x As Short = 0 To RTData.rtiAreaUbound
                If CDbl(GetIniNumber("MaxZones" & CStr(x), , "ZONES")) > 0 Then
                    AcceptFertigationSelections(oRequest, x)
                End If

            Next
            ASPIniSync()
            Fertigation = ""
            Exit Function
        End If

        Using fs As New FastString


            With fs

                sInterviewLevel(0) = "Setup-4 Areas"
                sInterviewLevel(1) = sTitle

                .Add(InterviewHeader(sTitle))
                .Add(InterviewText(sInterviewLevel(0) & "_" & sTitle))
                .Add("</tr><tr>&nbsp;</tr><tr>")

                ' The dictionary is rebuilt here rather than reused from the water supply page, so
                ' this page also works when it is reached on its own.
                AreaASP.BuildRain8InUseDictionary()

                For x As Short = 0 To RTData.rtiAreaUbound
                    If AreaASP.AreasUsedCount > 1 Then
                        gAreaHeader = TABLEHEADER & CStr(x + 1)
                    Else
                        gAreaHeader = TABLEHEADER
                    End If

                    If CDbl(GetIniNumber("MaxZones" & CStr(x), , "ZONES")) > 0 Then

                        AreaASP.AddFert(fs, x)

                    End If

                Next

                .Add("</tr><tr>&nbsp;</tr><tr>")
                .Add("<table>")
                .Add(FormatCell("<input type='submit' name ='UpdateButton' value='Save Selection and Advance to Next Step'>", TABLEROWEVEN, "1", "Center"))
                .Add("</table>")

                Return .Value
            End With

        End Using

ErrorHandler:
        hsWritelogEx("dalraTo", "Fertigation", Err.Description)

        Return ""
    End Function
    ''' <summary>
    ''' Fertigation factors step. It is shown only when at least one area has a fertilizer name, and
    ''' it edits zone-to-area settings through ZoneASP.
    ''' </summary>
    Private Function FertigationFactors(ByVal sTitle As String, ByVal oRequest As Object) As String

        On Error GoTo ErrorHandler

        If RTData.rtiVersion = 0 Or RTData.rtiVersion = 1 Then
            NextInterviewStep()
            FertigationFactors = CurrentInterviewStep(sInterviewTitle(iInterviewStep), oRequest)
            Exit Function
        End If


        ' The scan stops at the first area whose FertName in the AREA section of dalraTo.ini is
        ' non-empty after double quotes are removed. A value of only quotes counts as empty.
        Dim found As Boolean = False
        For x As Short = 0 To RTData.rtiAreaUbound

            If Replace(hs.GetIniSetting("AREA", "FertName" & CStr(x), "", "dalraTo.ini"), Chr(34), "") <> "" Then
                found = True
                Exit For

            End If
        Next


        ' With no named fertilizer in any area, the step is skipped in the same way as the version
        ' skip. This happens before the postback test, so posted data is also passed on to the
        ' next step.
        If found = False Then
            NextInterviewStep()
            FertigationFactors = CurrentInterviewStep(sInterviewTitle(iInterviewStep), oRequest)
            Exit Function
        End If


        ' The postback hands the whole request to ZoneASP with True, the same flag used when the
        ' page is rendered. No per-area loop or INI sync happens here.
        If sTitle = "" Then

            ZoneASP.AcceptZoneChanges(oRequest, True)
            Return ""

        End If

        Using fs As New FastString

            With fs

                sInterviewLevel(0) = "Setup-4 Areas"
                sInterviewLevel(1) = sTitle

                .Add(InterviewHeader(sTitle))
                .Add(InterviewText(sInterviewLevel(0) & "_" & sTitle & "_If FertigationValveSelected"))
                .Add("</tr><tr>&nbsp;</tr><tr>")

                ' The zone table for all areas is inserted as one pre-built string, not as
                ' per-area calls on fs.
                .Add(ZoneASP.ZonesToAreas(True))
                .Add("</tr><tr>&nbsp;</tr><tr>")


                .Add("<table>")
                .Add(FormatCell("<input type='submit' name ='UpdateButton' value='Save Selection and Advance to Next Step'>", TABLEROWEVEN, "1", "Center"))
                .Add("</table>")

                Return .Value
            End With


        End Using


ErrorHandler:
        hsWritelogEx("dalraTo", "FertigationFactors", Err.Description)

        Return ""
    End Function
    ''' <summary>
    ''' Restrictions step, which every version reaches. Only the help text depends on the version,
    ''' and the restriction inputs come from MasterASP.
    ''' </summary>
    Private Function Setup5Restrictions(ByVal sTitle As String, ByVal oRequest As Object) As String

        On Error GoTo ErrorHandler

        If sTitle = "" Then

            MasterASP.AcceptMasterChanges(oRequest)
            Return ""

        End If


        Using fs As New FastString

            With fs

                sInterviewLevel(0) = "Setup-5 Restrictions"

                .Add(InterviewHeader(sTitle))

                ' Version 0 gets the "Basic" text. Any other version gets the "not Basic" text,
                ' and versions other than 1 also get the "Pro" text, so Pro pages show two
                ' paragraphs.
                If RTData.rtiVersion = 0 Then
                    .Add(InterviewText(sInterviewLevel(0) & "_Restrictions_If Basic Version"))
                Else
                    .Add(InterviewText(sInterviewLevel(0) & "_Restrictions_If not Basic Version"))

                    If RTData.rtiVersion = 1 Then

                    Else
                        .Add(InterviewText(sInterviewLevel(0) & "_Restrictions_If Pro Version"))
                    End If
                End If

                .Add("</tr><tr>&nbsp;</tr><tr>")


                ' MasterASP writes the restriction inputs straight into fs, between the help text
                ' and the submit table.
                MasterASP.AddDonts(fs)

                .Add("</tr><tr>&nbsp;</tr><tr>")
                .Add("<table>")
                .Add(FormatCell("<input type='submit' name ='UpdateButton' value='Save Selection and Advance to Next Step'>", TABLEROWEVEN, "1", "Center"))
                .Add("</table>")

                Return .Value
            End With

        End Using

ErrorHandler:
        hsWritelogEx("dalraTo", "Setup5Restrictions", Err.Description)

        Return ""
    End Function
    ''' <summary>
    ''' Site location step, skipped only for version 0. The postback stores the zip code through
    ''' WeatherSetupASP and then syncs.
    ''' </summary>
    Private Function SiteLocation(ByVal sTitle As String, ByVal oRequest As Object) As String

        On Error GoTo ErrorHandler

        ' Only version 0 skips this step. Versions 1 and above render the page.
        If RTData.rtiVersion = 0 Then
            NextInterviewStep()
            SiteLocation = CurrentInterviewStep(sInterviewTitle(iInterviewStep), oRequest)
            Exit Function
        End If

        If sTitle = "" Then

            WeatherSetupASP.AcceptZipCode(oRequest)
            ASPIniSync()
            Return ""

        End If

        Using fs As New FastString

            With fs

                sInterviewLevel(0) = "Setup-7 Other"
                sInterviewLevel(1) = sTitle
                .Add(InterviewHeader(sTitle))
                .Add(InterviewText(sInterviewLevel(0) & "_" & sTitle))

                ' Version 1 gets the "Standard" paragraph, and every other version that reaches
                ' here gets the "Pro" one.
                If RTData.rtiVersion = 1 Then
                    .Add(InterviewText(sInterviewLevel(0) & "_Site Location_If Standard Version"))
                Else
                    .Add(InterviewText(sInterviewLevel(0) & "_Site Location_If Pro Version"))
                End If

                .Add("</tr><tr>&nbsp;</tr><tr>")


                ' The bordered table is opened here and closed after AddZipCode, so the zip code
                ' rows end up inside it at gTableWidth.
                .Add("<Table width='" & gTableWidth & "' border='5' frame='box'><tr>")

                OtherASP.AddZipCode(fs)

                .Add("</table>")

                .Add("</tr><tr>&nbsp;</tr><tr>")
                .Add("<table>")
                .Add(FormatCell("<input type='submit' name ='UpdateButton' value='Save Selection and Advance to Next Step'>", TABLEROWEVEN, "1", "Center"))
                .Add("</table>")

                Return .Value
            End With
        End Using


ErrorHandler:
        hsWritelogEx("dalraTo", "SiteLocation", Err.Description)

        Return ""
    End Function
    ''' <summary>
    ''' Weather source step, skipped for version 0. The local source section is shown only when the
    ''' version is exactly 2.
    ''' </summary>
    Private Function WeatherInformationSource(ByVal sTitle As String, ByVal oRequest As Object) As String

        On Error GoTo ErrorHandler

        If RTData.rtiVersion = 0 Then
            NextInterviewStep()
            WeatherInformationSource = CurrentInterviewStep(sInterviewTitle(iInterviewStep), oRequest)
            Exit Function
        End If

        If sTitle = "" Then

            WeatherSetupASP.AcceptWeatherSourceSelections(oRequest)

            WeatherSetupASP.AcceptLocalSourceSelections(oRequest)
            ' The completion flag is written as "1" under key "InterviewDone26" in
            ' dalraTo_Interview.ini. This happens after both weather and local selections are
            ' accepted and before the sync.
            hs.SaveIniSetting("Interview", "InterviewDone" & CStr(26), "1", "dalraTo_Interview.ini")
            ASPIniSync()
            Return ""

        End If


        Using fs As New FastString

            With fs

                sInterviewLevel(0) = "Setup-7 Other"
                sInterviewLevel(1) = sTitle

                .Add(InterviewHeader(sTitle))

                ' Version 2 gets the extra "Pro" paragraph before the general text that all
                ' non-basic versions share.
                If RTData.rtiVersion = 2 Then
                    .Add(InterviewText(sInterviewLevel(0) & "_" & sTitle & "_If Pro Version"))
                End If

                .Add(InterviewText(sInterviewLevel(0) & "_" & sTitle & "_If not Basic Version"))

                .Add("</tr><tr>&nbsp;</tr><tr>")


                ' The local source block goes before the weather source block, so on version 2
                ' pages local options come first.
                If RTData.rtiVersion = 2 Then

                    WeatherSetupASP.AddLocalSource(fs)


                End If
                ' AddWeatherSource is added for every version that reaches this page, whatever the
                ' version.
                WeatherSetupASP.AddWeatherSource(fs)

                .Add("<table>")
                .Add("<tr>&nbsp;</tr><tr>")
                .Add(FormatCell("<input type='submit' name ='UpdateButton' value='Save Selection and Advance to Next Step'>", TABLEROWEVEN, "1", "Center"))
                .Add("</table>")

                Return .Value
            End With


        End Using

ErrorHandler:
        hsWritelogEx("dalraTo", "WeatherInformationSource", Err.Description)

        Return ""
    End Function

End Module
