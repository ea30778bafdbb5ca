' Builds the setup-interview pages for hardware interfaces, wiring harnesses, wire-to-valve links,
' pictures, zones per area and zone layout, one function per page, each taking a title and the
' request. A non-empty title renders that page's HTML into a FastString, with explanatory text
' looked up by keys joined from sInterviewLevel and the title. An empty title treats the call as a
' form submission: the posted values go to an Accept routine or into ini settings, and an empty
' string comes back. A page that does not apply to the selected hardware or rtiVersion calls
' NextInterviewStep and returns CurrentInterviewStep's page instead, and any exception is logged
' through hsWritelogEx and also yields an empty string.
Partial Module InterviewASP

#Region "Interview Pages"
    ''' <summary>
    ''' Works out from the hardware answers whether the interface page applies, then skips it,
    ''' stores and initialises the drivers for each selected device family, or renders the selection
    ''' page.
    ''' </summary>
    Private Function PCControlInterface(ByVal sTitle As String, ByVal oRequest As Object) As String
        Dim iErrNo As Integer
        Try
            iErrNo = 20
            Dim bXAP_INSTALLED As Boolean
            Dim bRADIONODE_INSTALLED As Boolean
            Dim bRAIN8RF_INSTALLED As Boolean
            Dim bRAIN8NET_INSTALLED As Boolean
            Dim bRAIN8UPB_INSTALLED As Boolean
            Dim bETHERRAIN_INSTALLED As Boolean
            Dim bPHYSICAL_INSTALLED As Boolean
            iErrNo = 30
            bXAP_INSTALLED = InterviewBoolean("Hardware_Xap")
            iErrNo = 40
            bRADIONODE_INSTALLED = InterviewBoolean("Hardware_Rain8Wireless")
            iErrNo = 50
            ' Rain8X10 and Rain8X102 both set the same RF flag, so either one alone counts as that
            ' family.
            bRAIN8RF_INSTALLED = InterviewBoolean("Hardware_Rain8X10") Or InterviewBoolean("Hardware_Rain8X102")
            iErrNo = 60
            ' Rain8Net and Rain8WiFi share one flag and so share the Rain8Net accept and init path
            ' below.
            bRAIN8NET_INSTALLED = InterviewBoolean("Hardware_Rain8Net") Or InterviewBoolean("Hardware_Rain8WiFi")
            iErrNo = 70
            bRAIN8UPB_INSTALLED = InterviewBoolean("Hardware_Rain8UPB")
            iErrNo = 71
            bETHERRAIN_INSTALLED = InterviewBoolean("Hardware_EtherRain")
            iErrNo = 80
            ' EtherRain and Xap are left out of the physical flag. With EtherRain alone the check
            ' below treats nothing as installed, and no interface table is ever drawn for it.
            bPHYSICAL_INSTALLED = bRADIONODE_INSTALLED Or bRAIN8RF_INSTALLED Or bRAIN8NET_INSTALLED Or bRAIN8UPB_INSTALLED
            iErrNo = 90
            ' This test runs before the empty-title test, so a submission with neither Xap nor a
            ' physical device also just advances. InitEtherRain below is therefore reached only
            ' when one of those is selected as well.
            If bXAP_INSTALLED = False And bPHYSICAL_INSTALLED = False Then
                iErrNo = 100
                ' The page is skipped by advancing the step and returning what
                ' CurrentInterviewStep builds for the title at the current iInterviewStep.
                NextInterviewStep()
                iErrNo = 110
                PCControlInterface = CurrentInterviewStep(sInterviewTitle(iInterviewStep), oRequest)
                Exit Function
            End If
            iErrNo = 140
            ' An empty title is this page's submission. For each selected family the posted driver
            ' fields are accepted before that family's Init call runs.
            If sTitle = "" Then
                iErrNo = 150
                If bRAIN8NET_INSTALLED Then
                    iErrNo = 160
                    AcceptRain8NetDriver(oRequest)
                    iErrNo = 170
                    ' InitRain8Net runs only after AcceptRain8NetDriver has taken the posted
                    ' fields, and the same Accept-then-Init order holds for UPB below.
                    oRain8Class.InitRain8Net()
                    iErrNo = 180
                End If
                iErrNo = 190
                If bRAIN8UPB_INSTALLED Then
                    iErrNo = 200
                    AcceptRain8UPBDriver(oRequest)
                    iErrNo = 210
                    oRain8UPBClass.InitRain8UPB()
                    iErrNo = 220
                End If
                iErrNo = 191
                ' EtherRain has no Accept call on this page; only its Init runs.
                If bETHERRAIN_INSTALLED Then
                    iErrNo = 211
                    oEtherClass.InitEtherRain()
                    iErrNo = 221
                End If

                iErrNo = 230
                ' Both RF-style families have their fields accepted first. A single InitRain8RFX10
                ' call further down then covers either or both, so it runs once even when both are
                ' selected.
                If bRAIN8RF_INSTALLED Then
                    iErrNo = 240
                    AcceptRain8X10Driver(oRequest)
                    iErrNo = 250
                End If

                iErrNo = 260
                If bRADIONODE_INSTALLED Then
                    iErrNo = 270
                    AcceptRain8RFDriver(oRequest)
                    iErrNo = 280
                End If

                iErrNo = 290
                If bRADIONODE_INSTALLED Or bRAIN8RF_INSTALLED Then
                    iErrNo = 300
                    oRain8X10Class.InitRain8RFX10()
                    iErrNo = 310
                End If

                iErrNo = 320
                ' ASPIniSync runs only after every selected driver has been accepted and
                ' initialised.
                ASPInit.ASPIniSync()
                PCControlInterface = ""
                Exit Function
            End If

            Dim oBuf As FastString
            Dim sSetup As String

            Using wOutput As New FastString
                With wOutput
                    iErrNo = 360
                    ' oBuf refers to the same buffer as wOutput, so AddInterface below appends
                    ' straight into this page.
                    oBuf = wOutput
                    iErrNo = 370
                    ' Both levels must be set before the text keys are joined. For a title T the
                    ' X102 key becomes "Setup-1 Rain8 and Devices_T_If Rain8X102".
                    sInterviewLevel(0) = "Setup-1 Rain8 and Devices"
                    iErrNo = 380
                    sInterviewLevel(1) = sTitle

                    iErrNo = 390
                    .Add(Interviewheader(sTitle))

                    iErrNo = 400
                    ' rtiVersion 0 or 1 gets only the "If not Pro Version" text, and higher values
                    ' get the device texts. A Rain8X102 also sets the physical flag, so it shows
                    ' both device texts.
                    If rtiVersion = 0 Or rtiVersion = 1 Then
                        iErrNo = 410
                        .Add(Interviewtext(sInterviewLevel(0) & "_" & sTitle & "_" & "If not Pro Version"))
                        iErrNo = 420
                    Else
                        iErrNo = 430
                        If bPHYSICAL_INSTALLED Then
                            iErrNo = 440
                            .Add(Interviewtext(sInterviewLevel(0) & "_" & sTitle & "_" & "If Rain8Net, Rain8UPB, Rain8Wifi, Rain8Wireless, Rain8X10, Rain8X102"))
                            iErrNo = 450
                        End If
                        iErrNo = 460
                        If InterviewBoolean("Hardware_Rain8X102") Then
                            iErrNo = 470
                            .Add(Interviewtext(sInterviewLevel(0) & "_" & sTitle & "_" & "If Rain8X102"))
                            iErrNo = 480
                        End If
                        iErrNo = 490
                    End If
                    iErrNo = 500
                    ' Only physical devices get the interface table. With only Xap selected, the
                    ' page is header, text and the button.
                    If bPHYSICAL_INSTALLED Then
                        iErrNo = 510
                        AddInterface(oBuf)
                        iErrNo = 520
                    End If

                    iErrNo = 530
                    .Add("</tr><tr>&nbsp;</tr><tr>")
                    iErrNo = 540
                    .Add("<table>")
                    iErrNo = 550
                    ' The advance button is a plain submit input named UpdateButton, so the whole
                    ' enclosing form is posted back.
                    .Add(FormatCell("<input type='submit' name ='UpdateButton' value='Save Selection and Advance to Next Step'>", TABLEROWEVEN, "1", "Center"))
                    iErrNo = 560
                    .Add("</table>")
                    iErrNo = 570
                    .Add("</tr></table>")
                    iErrNo = 580
                    ' The page text is copied into sSetup before the buffer is disposed, and
                    ' sSetup is what the function returns after the Using block.
                    sSetup = .Value
                    .Dispose()
                    iErrNo = 590
                    oBuf = Nothing
                    iErrNo = 600
                End With
            End Using

            PCControlInterface = sSetup
            Exit Function
        Catch ex As Exception
            iErrNo = 620
            ' Only the exception message is logged. The function then returns an empty string, the
            ' same value a successful submission returns.
            hsWritelogEx("dalraTo", "PCControlInterface", ex.Message)
        End Try
        PCControlInterface = ""
    End Function

    ''' <summary>
    ''' Collects the wire count for each of 32 harnesses and keeps it as MaxWires0 to MaxWires31 in
    ''' the WIRING section of dalraTo.ini.
    ''' </summary>
    Private Function Setup2Wiring(ByVal sTitle As String, ByVal oRequest As Object) As String
        Dim iErrNo As Integer
        Try
            iErrNo = 20
            Dim iHarness As Int16
            Dim iDefault As Int16
            Dim iloop As Int16
            iErrNo = 30
            ' rtiVersion 0 never shows this page. Harness indices 0 to 2 are fixed at 8 wires,
            ' which are the same three harnesses WiretoValveAssociations renders for that version.
            If rtiVersion = 0 Then
                iErrNo = 40
                hs.SaveIniSetting("WIRING", "MaxWires0", "8", "dalraTo.ini")
                iErrNo = 50
                hs.SaveIniSetting("WIRING", "MaxWires1", "8", "dalraTo.ini")
                iErrNo = 60
                hs.SaveIniSetting("WIRING", "MaxWires2", "8", "dalraTo.ini")
                iErrNo = 70
                NextInterviewStep()
                iErrNo = 80
                Setup2Wiring = CurrentInterviewStep(sInterviewTitle(iInterviewStep), oRequest)
                Exit Function
            End If
            iErrNo = 110
            If sTitle = "" Then
                iErrNo = 120
                ' The form posts one field per harness index 0 to 31, and each value is saved as
                ' posted with no range check.
                For iHarness = 0 To 31
                    iErrNo = 130
                    hs.SaveIniSetting("WIRING", "MaxWires" & iHarness, hsForm(oRequest, "MaxWires" & iHarness), "dalraTo.ini")
                    iErrNo = 140
                Next iHarness

                Setup2Wiring = ""
                Exit Function
            End If

            Dim oBuf As FastString
            Dim sSetup As String
            Using wOutput As New FastString
                With wOutput
                    iErrNo = 180
                    oBuf = wOutput
                    iErrNo = 190
                    ' Here the text key is the title alone, while the other pages join a level
                    ' name and the title.
                    sInterviewLevel(0) = sTitle
                    iErrNo = 200
                    .Add(Interviewheader(sTitle))
                    iErrNo = 210
                    .Add(Interviewtext(sInterviewLevel(0)))
                    iErrNo = 220
                    .Add("<td><Table border='5' frame='box'>")
                    iErrNo = 230
                    ' The header spans 2 columns because each row holds two harness cells.
                    .Add(FormatCell("Wires per Wiring Harness", TABLEHEADER, "2", "Center"))

                    iErrNo = 240
                    ' The 16 rows put harness iloop+1 on the left and harness iloop+17 on the
                    ' right, covering all 32. For iloop = 3 the cells are harness 4 (field
                    ' MaxWires3) and harness 20 (field MaxWires19).
                    For iloop = 0 To 15
                        iErrNo = 250
                        ' Only harness 1 falls back to 8 wires when no value is stored. Every
                        ' other harness falls back to 0, and the right-hand column passes 0
                        ' directly.
                        If iloop = 0 Then
                            iErrNo = 260
                            iDefault = 8
                            iErrNo = 270
                        Else
                            iErrNo = 280
                            iDefault = 0
                            iErrNo = 290
                        End If
                        iErrNo = 300
                        .Add("<tr>")
                        iErrNo = 310
                        ' In VB, + binds tighter than &, so iloop + 1 is added as a number before
                        ' it is joined into the label.
                        .Add(FormatCell("Max number of Wires in Harness&nbsp;" & iloop + 1 & "&nbsp;<input size='1' type='text' name='MaxWires" & iloop & "' value='" & GetIniNumber("MaxWires" & iloop, iDefault, "WIRING") & "'>", TABLEROWODD, "1", "Left"))
                        iErrNo = 320
                        .Add(FormatCell("Max number of Wires in Harness&nbsp;" & iloop + 17 & "&nbsp;<input size='1' type='text' name='MaxWires" & iloop + 16 & "' value='" & GetIniNumber("MaxWires" & iloop + 16, 0, "WIRING") & "'>", TABLEROWODD, "1", "Left"))
                        iErrNo = 330
                        .Add("</tr>")
                        iErrNo = 340
                    Next iloop

                    iErrNo = 350
                    .Add("</table></td></tr><tr>&nbsp;</tr><tr>")
                    iErrNo = 360
                    .Add("<table>")
                    iErrNo = 370
                    .Add(FormatCell("<input type='submit' name ='UpdateButton' value='Save Selection and Advance to Next Step'>", TABLEROWEVEN, "1", "Center"))
                    iErrNo = 380
                    .Add("</table>")
                    iErrNo = 390
                    .Add("</tr></table>")
                    iErrNo = 400
                    sSetup = .Value
                    .Dispose()
                    iErrNo = 410
                    oBuf = Nothing
                    iErrNo = 420
                End With
            End Using

            Setup2Wiring = sSetup
            Exit Function
        Catch ex As Exception
            iErrNo = 440
            hsWritelogEx("dalraTo", "Setup2Wiring", ex.Message)
        End Try
        Setup2Wiring = ""
    End Function

    ''' <summary>
    ''' Renders one block per wiring harness for linking wires to valves. On submission it hands the
    ''' posted harness settings to AcceptHarnessChanges.
    ''' </summary>
    Private Function WiretoValveAssociations(ByVal sTitle As String, ByVal oRequest As Object) As String
        Dim iErrNo As Integer
        Try
            iErrNo = 20
            Dim iHarness As Int16
            Dim iMaxHarness As Int16
            iErrNo = 30
            If sTitle = "" Then
                iErrNo = 40
                AcceptHarnessChanges(oRequest)
                iErrNo = 50
                ASPInit.ASPIniSync()
                iErrNo = 60
                ' For rtiVersion 0 the zone counts are derived rather than asked. The Interview
                ' MaxZones0 gets the number of Rain8 units, and the ZONES MaxZones0 gets
                ' CountDefinedWiringValves, both written after the submission has been accepted
                ' and synced.
                If rtiVersion = 0 Then
                    iErrNo = 70
                    hs.SaveIniSetting("Interview", "MaxZones0", GlobalData.Rain8UnitDictionary.Count, "dalraTo_Interview.ini")
                    iErrNo = 80
                    hs.SaveIniSetting("ZONES", "MaxZones0", CountDefinedWiringValves(), "dalraTo.ini")
                    iErrNo = 90
                End If
                WiretoValveAssociations = ""
                Exit Function
            End If

            Dim oBuf As FastString
            Dim sSetup As String
            Using wOutput As New FastString
                With wOutput
                    iErrNo = 130
                    oBuf = wOutput
                    iErrNo = 140
                    sInterviewLevel(0) = "Setup-2 Wiring"
                    iErrNo = 150
                    sInterviewLevel(1) = sTitle
                    iErrNo = 160
                    .Add(Interviewheader(sTitle))
                    iErrNo = 170
                    .Add(Interviewtext(sInterviewLevel(0) & "_" & sTitle))
                    iErrNo = 180
                    ' gEmptyHarnessDisplayed is reset before any harness is drawn, so each render
                    ' of this page starts from False.
                    gEmptyHarnessDisplayed = False
                    iErrNo = 190
                    ' Harness indices 0 to iMaxHarness are drawn: 3 harnesses for rtiVersion 0 and
                    ' 32 otherwise, matching the ranges Setup2Wiring stores MaxWires values for.
                    If rtiVersion = 0 Then
                        iErrNo = 200
                        iMaxHarness = 2
                        iErrNo = 210
                    Else
                        iErrNo = 220
                        iMaxHarness = 31
                        iErrNo = 230
                        iErrNo = 240
                    End If
                    ' SortedRain8DeviceDictionary is cleared before and after the loop, so
                    ' AddHarness never starts from one left by earlier code and this page leaves
                    ' none behind.
                    GlobalData.SortedRain8DeviceDictionary = Nothing
                    iErrNo = 250
                    For iHarness = 0 To iMaxHarness
                        iErrNo = 260
                        ' AddHarness writes its block into the shared buffer through oBuf.
                        AddHarness(oBuf, iHarness)
                        iErrNo = 270
                    Next iHarness
                    GlobalData.SortedRain8DeviceDictionary = Nothing
                    iErrNo = 280
                    .Add("</tr><tr>&nbsp;</tr><tr>")
                    iErrNo = 290
                    .Add("<table>")
                    iErrNo = 300
                    .Add(FormatCell("<input type='submit' name ='UpdateButton' value='Save Selection and Advance to Next Step'>", TABLEROWEVEN, "1", "Center"))
                    iErrNo = 310
                    .Add("</table>")
                    iErrNo = 320
                    .Add("</tr></table>")
                    iErrNo = 330
                    sSetup = .Value
                    .Dispose()
                    iErrNo = 340
                    oBuf = Nothing
                    iErrNo = 350
                End With
            End Using
            WiretoValveAssociations = sSetup
            Exit Function
        Catch ex As Exception
            iErrNo = 370
            hsWritelogEx("dalraTo", "WiretoValveAssociations", ex.Message)
        End Try
        WiretoValveAssociations = ""
    End Function

    ''' <summary>
    ''' Renders the picture page. On submission it calls MakeZoneThumbnails or AcceptPictureEntry,
    ''' depending on the posted clientinput value.
    ''' </summary>
    Private Function PictureEntry(ByVal sTitle As String, ByVal oRequest As Object) As String
        Dim iErrNo As Integer
        Try
            iErrNo = 30
            Dim sSetup As String
            ' rtiVersion 0 skips this page outright, which is why the "If not Basic Version" text
            ' below is added without a version test.
            If rtiVersion = 0 Then
                iErrNo = 40
                NextInterviewStep()
                iErrNo = 50
                PictureEntry = CurrentInterviewStep(sInterviewTitle(iInterviewStep), oRequest)
                Exit Function
            End If
            iErrNo = 31
            If sTitle = "" Then
                iErrNo = 21
                Dim sType = hsForm(oRequest, "clientinput")
                iErrNo = 61
                ' "yes" runs MakeZoneThumbnails(False) and nothing else. Any other non-empty value
                ' goes to AcceptPictureEntry.
                If sType = "yes" Then
                    MakeZoneThumbnails(False)
                    PictureEntry = ""
                    Exit Function
                End If
                iErrNo = 32
                If sType <> "" Then
                    AcceptPictureEntry(oRequest)
                    PictureEntry = ""
                    Exit Function
                End If
                ' An empty clientinput falls through and renders the page with the empty title as
                ' its header and text key.
                iErrNo = 100
            End If

            Dim oBuf As FastString
            Using wOutput As New FastString
                With wOutput
                    iErrNo = 130
                    oBuf = wOutput
                    ' The output opens by closing a table and form, so the popup and pictures sit
                    ' outside the enclosing form. That is why the advance button below lives in
                    ' its own form and submits the form named control through script.
                    .Add("</table></form>")

                    iErrNo = 140
                    sInterviewLevel(0) = "Setup-2 Wiring"
                    iErrNo = 150
                    sInterviewLevel(1) = sTitle
                    iErrNo = 160
                    .Add(Interviewheader(sTitle))
                    iErrNo = 170
                    .Add(Interviewtext(sInterviewLevel(0) & "_" & sTitle))
                    iErrNo = 230
                    .Add(Interviewtext(sInterviewLevel(0) & "_" & sTitle & "_" & "If not Basic Version"))
                    iErrNo = 131
                    ' The popup markup goes in before the pictures, and AddPictures appends
                    ' through oBuf into this same buffer.
                    .Add(PictureEntryPopup(oRequest))

                    iErrNo = 480
                    AddPictures(oBuf, "interview")

                    .Add("<table>")

                    iErrNo = 280

                    .Add("</tr><tr>&nbsp;</tr><tr>")
                    iErrNo = 290
                    .Add("<form name='x'>")
                    iErrNo = 300
                    ' The button has type button, not submit, so clicking it only runs the script
                    ' that submits document.control; form x itself is never posted.
                    .Add(FormatCell("<input type='button' onclick='javascript:document.control.submit();' name ='UpdateButton' value='Save Selection and Advance to Next Step'>", TABLEROWEVEN, "1", "Center"))
                    iErrNo = 310
                    .Add("</form></table>")
                    iErrNo = 320
                    .Add("</tr></table>")
                    iErrNo = 330
                    sSetup = .Value
                    .Dispose()
                    iErrNo = 340
                    oBuf = Nothing
                    iErrNo = 350
                End With
            End Using

            PictureEntry = sSetup
            Exit Function
        Catch ex As Exception
            iErrNo = 370
            hsWritelogEx("dalraTo", "PictureEntry", ex.Message)
        End Try
        PictureEntry = ""
    End Function

    ''' <summary>
    ''' Sets the number of zones per area, kept as MaxZones followed by the area index.
    ''' </summary>
    Private Function AreaAssignments(ByVal sTitle As String, ByVal oRequest As Object) As String
        Dim iErrNo As Integer
        Try
            iErrNo = 20
            Dim iArea As Int16
            Dim iAreaMaxZone As Int16
            Dim oR8 As KeyValuePair(Of String, Rain8Device)
            Dim iAreaZoneCount As Int16
            Dim sZoneCount As String
            Dim iMaxZones As Short
            Dim sDefaultCount As Int16
            iErrNo = 30
            If True = True Then
                iErrNo = 40
                NextInterviewStep()
                iErrNo = 50
                AreaAssignments = CurrentInterviewStep(sInterviewTitle(iInterviewStep), oRequest)
                Exit Function
            End If

            iErrNo = 80
            If sTitle = "" Then
                iErrNo = 90
                ' Each area index from 0 to rtiAreaUbound reads its own posted MaxZones field.
                For iArea = 0 To rtiAreaUbound
                    iErrNo = 100
                    iErrNo = 110
                    sZoneCount = "MaxZones" & iArea
                    iErrNo = 120
                    ' Val keeps a leading number, so "12x" gives 12 and "abc" gives 0. A result
                    ' too large for CShort, such as 70000, throws, is logged, and leaves the
                    ' remaining areas unsaved.
                    iMaxZones = CShort(Val(hsForm(oRequest, sZoneCount)))
                    iErrNo = 130
                    ' Counts outside 0 to 64 are stored as 0 rather than clamped, so 65 becomes 0.
                    If iMaxZones < 0 Or iMaxZones > 64 Then
                        iErrNo = 140
                        iMaxZones = 0
                        iErrNo = 150
                    End If
                    iErrNo = 160
                    ' Submitted counts go to the Interview section of dalraTo_Interview.ini, then
                    ' ASPIniSync runs once after all areas.
                    hs.SaveIniSetting("Interview", sZoneCount, iMaxZones, "dalraTo_Interview.ini")
                    iErrNo = 170
                Next iArea

                iErrNo = 180
                ASPInit.ASPIniSync()
                AreaAssignments = ""
                Exit Function
            End If
            iErrNo = 210
            Dim oBuf As FastString
            Dim sSetup As String
            Using wOutput As New FastString
                With wOutput
                    iErrNo = 220
                    oBuf = wOutput
                    sInterviewLevel(0) = "Setup-3 Zones"
                    iErrNo = 230
                    sInterviewLevel(1) = sTitle

                    iErrNo = 240
                    .Add(Interviewheader(sTitle))
                    iErrNo = 250
                    .Add(Interviewtext(sInterviewLevel(0) & "_" & sTitle))
                    iErrNo = 260
                    .Add("</tr><tr>&nbsp;</tr><tr>")

                    iErrNo = 270
                    .Add("<Table border='5' frame='box'><tr>")
                    iErrNo = 280
                    .Add(FormatCell("Zones per Area", TABLEHEADER, "1", "Center"))
                    iErrNo = 290
                    .Add("</tr>")

                    iErrNo = 300
                    iAreaZoneCount = MaxWiresTotal()
                    iErrNo = 320
                    For iArea = 0 To rtiAreaUbound
                        iErrNo = 330
                        iAreaMaxZone = 0

                        iErrNo = 340
                        ' Counts the Rain8 units whose InArea equals this area, scanning the whole
                        ' dictionary once per area.
                        For Each oR8 In GlobalData.Rain8UnitDictionary
                            iErrNo = 350
                            If oR8.Value.InArea = iArea Then
                                iErrNo = 360
                                iAreaMaxZone += 1
                                iErrNo = 370
                            End If
                            iErrNo = 380
                        Next oR8

                        iErrNo = 390
                        ' The stored ZONES value falls back to that unit count when missing, and
                        ' it is then raised to at least the unit count. For example, stored 3 with
                        ' 5 units in the area shows 5.
                        sDefaultCount = GetIniNumber("MaxZones" & iArea, iAreaMaxZone, "ZONES")
                        iErrNo = 400
                        If sDefaultCount < iAreaMaxZone Then
                            iErrNo = 410
                            sDefaultCount = iAreaMaxZone
                            iErrNo = 420
                        End If
                        iErrNo = 430
                        ' Only area 0 falls back to MaxWiresTotal when the count is still 0. With
                        ' nothing stored and no units, area 0 shows MaxWiresTotal() while the
                        ' other areas show 0.
                        If sDefaultCount = 0 And iArea = 0 Then
                            iErrNo = 440
                            sDefaultCount = MaxWiresTotal()
                            iErrNo = 450
                        End If

                        iErrNo = 490
                        .Add("<tr>")
                        iErrNo = 500
                        ' The field name MaxZones plus the area index matches what the submission
                        ' branch reads back, and the label shows the index plus 1.
                        .Add(FormatCell("Max number of Zones in Area&nbsp;" & iArea + 1 & "&nbsp;<input size='1' type='text' name='MaxZones" & iArea & "' value='" & sDefaultCount & "'>", TABLEROWODD, "1", "Left"))
                        iErrNo = 510
                        .Add("</tr>")
                        iErrNo = 520
                    Next iArea

                    iErrNo = 530
                    .Add("</table></tr><tr>&nbsp;</tr><tr>")
                    iErrNo = 540
                    .Add("<table>")
                    iErrNo = 550
                    .Add(FormatCell("<input type='submit' name ='UpdateButton' value='Save Selection and Advance to Next Step'>", TABLEROWEVEN, "1", "Center"))
                    iErrNo = 560
                    .Add("</table>")

                    iErrNo = 570
                    sSetup = .Value
                    .Dispose()
                    iErrNo = 580
                    oBuf = Nothing
                End With
            End Using
            AreaAssignments = sSetup
            Exit Function
        Catch ex As Exception
            iErrNo = 600
            hsWritelogEx("dalraTo", "AreaAssignments", ex.Message)
        End Try

        AreaAssignments = ""
    End Function

    ''' <summary>
    ''' Renders the zone layout with AddMatrix and LayoutZones, and stores a submission through
    ''' AcceptLayoutChanges with True.
    ''' </summary>
    Private Function ZonetoAreaAssignments(ByVal sTitle As String, ByVal oRequest As Object) As String
        Dim iErrNo As Integer
        Try
            iErrNo = 20
            iErrNo = 30
            Dim sSetup As String
            If sTitle = "" Then
                iErrNo = 40
                ' The submission is handed over whole to AcceptLayoutChanges; nothing else is
                ' saved or synced here.
                AcceptLayoutChanges(oRequest, True)

                iErrNo = 50
                iErrNo = 60
                iErrNo = 70
                iErrNo = 80
                ZonetoAreaAssignments = ""
                Exit Function
            End If
            iErrNo = 110
            Dim oBuf As FastString
            Using wOutput As New FastString
                With wOutput
                    iErrNo = 120
                    oBuf = wOutput
                    sInterviewLevel(0) = "Setup-3 Zones"
                    iErrNo = 130
                    sInterviewLevel(1) = sTitle

                    iErrNo = 140
                    .Add(Interviewheader(sTitle))
                    iErrNo = 150
                    .Add(Interviewtext(sInterviewLevel(0) & "_" & sTitle))
                    iErrNo = 160
                    ' rtiVersion 0 gets only the base text. Any other version also gets the "If
                    ' not Basic Version" text.
                    If rtiVersion = 0 Then
                        iErrNo = 170
                    Else
                        iErrNo = 180
                        .Add(Interviewtext(sInterviewLevel(0) & "_" & sTitle & "_" & "If not Basic Version"))
                        iErrNo = 190
                    End If
                    iErrNo = 200
                    .Add("</tr><tr>&nbsp;</tr><tr>")

                    iErrNo = 210
                    ' The time popup, the matrix and then the layout are added in that order after
                    ' the spacer row, so the popup markup comes first on the page.
                    .Add(ZoneTimePopup(oRequest))

                    iErrNo = 220
                    .Add(AddMatrix("branelor"))
                    iErrNo = 230
                    .Add(LayoutZones(True))

                    iErrNo = 240

                    iErrNo = 250
                    .Add("</tr><tr>&nbsp;</tr><tr>")
                    iErrNo = 260
                    .Add("<table>")
                    iErrNo = 270
                    .Add(FormatCell("<input type='submit' name ='UpdateButton' value='Save Selection and Advance to Next Step'>", TABLEROWEVEN, "1", "Center"))
                    iErrNo = 280
                    .Add("</table>")

                    sSetup = .Value
                    .Dispose()
                    oBuf = Nothing
                End With
            End Using
            ZonetoAreaAssignments = sSetup
            Exit Function
        Catch ex As Exception
            iErrNo = 320
            hsWritelogEx("dalraTo", "ZonetoAreaAssignments", ex.Message)
        End Try
        ZonetoAreaAssignments = ""
    End Function

    ''' <summary>
    ''' Uses the same submission call and layout rendering as ZonetoAreaAssignments,
    ''' AcceptLayoutChanges(oRequest, True) and LayoutZones(True); only the explanatory texts
    ''' differ.
    ''' </summary>
    Private Function AutomaticandManualControlDurations(ByVal sTitle As String, ByVal oRequest As Object) As String
        Dim iErrNo As Integer
        Try
            iErrNo = 20
            iErrNo = 30
            Dim sSetup As String
            If sTitle = "" Then
                iErrNo = 40
                AcceptLayoutChanges(oRequest, True)
                iErrNo = 50
                AutomaticandManualControlDurations = ""
                Exit Function
            End If
            iErrNo = 80
            Dim oBuf As FastString
            Using wOutput As New FastString
                With wOutput
                    iErrNo = 90
                    oBuf = wOutput
                    sInterviewLevel(0) = "Setup-3 Zones"
                    iErrNo = 100
                    sInterviewLevel(1) = sTitle

                    iErrNo = 110
                    .Add(Interviewheader(sTitle))
                    iErrNo = 120
                    .Add(Interviewtext(sInterviewLevel(0) & "_" & sTitle))
                    iErrNo = 130
                    ' The "If Pro Version" text appears only when rtiVersion is neither 0 nor 1.
                    If rtiVersion = 0 Or rtiVersion = 1 Then
                        iErrNo = 140
                    Else
                        iErrNo = 150
                        .Add(Interviewtext(sInterviewLevel(0) & "_" & sTitle & "_" & "If Pro Version"))
                        iErrNo = 160
                    End If

                    iErrNo = 170
                    .Add("</tr><tr>&nbsp;</tr><tr>")

                    iErrNo = 180
                    .Add(ZoneTimePopup(oRequest))

                    iErrNo = 190
                    ' The matrix and layout come after the popup, as on the previous page, so both
                    ' pages post back the same layout fields.
                    .Add(AddMatrix("branelor"))
                    iErrNo = 200
                    .Add(LayoutZones(True))

                    iErrNo = 210
                    iErrNo = 220
                    .Add("</tr><tr>&nbsp;</tr><tr>")
                    iErrNo = 230
                    .Add("<Table>")
                    iErrNo = 240
                    .Add(FormatCell("<input type='submit' name ='UpdateButton' value='Save Selection and Advance to Next Step'>", TABLEROWEVEN, "1", "Center"))
                    iErrNo = 250
                    .Add("</table>")

                    sSetup = .Value
                    .Dispose()
                    oBuf = Nothing
                End With
            End Using
            AutomaticandManualControlDurations = sSetup
            Exit Function
        Catch ex As Exception
            iErrNo = 290
            hsWritelogEx("dalraTo", "AutomaticandManualControlDurations", ex.Message)
        End Try
        AutomaticandManualControlDurations = ""
    End Function

#End Region

End Module
