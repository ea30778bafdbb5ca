' Builds the hardware pages of the setup interview and stores what the user posts on them. Each
' function takes a title and the request. An empty title means the form was posted: the function
' stores the answers in the interview INI, in dalraTo.ini and in the sized module arrays, then
' returns an empty string. Any other title means the function renders its page into a FastString
' and returns the HTML. The hardware checkboxes are posted to SprinklerValveControlHardware
' through InterviewCheckboxOutput, and the later pages branch on InterviewBoolean for the same
' keys to decide which sections to draw and which posted sections to accept.
Option Explicit On
Partial Module InterviewASP

    ''' <summary>
    ''' On a post, the whole version selection is handed to OtherASP.AcceptVersion and an empty
    ''' string is returned. Otherwise the version page is built around the controls that
    ''' OtherASP.AddVersion writes.
    ''' </summary>
    Private Function VersionConfiguration(ByVal sTitle As String, ByVal oRequest As Object) As String

        Dim iStep As Integer

        Dim sPage As String
        Try
            iStep = 20
            iStep = 30
            ' An empty sTitle marks the submitted form; any other value is used as the heading of
            ' the rendered page.
            Select Case sTitle
                Case ""

                    iStep = 40
                    OtherASP.AcceptVersion(oRequest)

                    VersionConfiguration = ""
                    Exit Function

                Case Else

                    ' HTML Heading
                    iStep = 70
                    ' The Using block disposes the builder even if an Add throws. Inside it,
                    ' .Value is copied to sPage before the explicit Dispose, so the page text
                    ' outlives the builder.
                    Using htmBuilder As New FastString
                        iStep = 80
                        With htmBuilder
                            iStep = 90
                            ' sInterviewLevel(0) has to be set before the InterviewText calls,
                            ' because their keys are built from it, for example "Version
                            ' Configuration_If Trial" and "Version Configuration_If Any".
                            sInterviewLevel(0) = "Version Configuration"

                            iStep = 100
                            .Add(InterviewHeader(sTitle))

                            iStep = 110
                            ' Only when gLicensedVersion equals 3 is the paragraph keyed "_If
                            ' Trial" added; the "_If Any" paragraph follows in every case.
                            If (gLicensedVersion = 3) Then
                                iStep = 120
                                .Add(InterviewText(sInterviewLevel(0) & "_If Trial"))
                                iStep = 130
                            End If

                            iStep = 140
                            .Add(InterviewText(sInterviewLevel(0) & "_If Any"))

                            iStep = 150
                            .Add("</tr><tr>&nbsp;</tr><tr>")

                            iStep = 160
                            iStep = 170
                            iStep = 180
                            ' AddVersion writes its controls straight into this builder, so they
                            ' land between the spacer row and the closing "</tr></table>" added
                            ' next.
                            OtherASP.AddVersion(htmBuilder)

                            iStep = 190
                            .Add("</tr></table>")

                            iStep = 200
                            .Add("</tr><tr>&nbsp;</tr><tr>")

                            iStep = 210
                            .Add("<table>")

                            iStep = 220
                            ' The page has only this one submit control, and it is wrapped in its
                            ' own small table after the main one.
                            .Add(FormatCell("<input type='submit' name ='UpdateButton' value='Save Selection and Advance to Next Step'>", _
                                            TABLEROWEVEN, "1", "Center"))

                            iStep = 230
                            .Add("</table>")

                            iStep = 240
                            sPage = .Value
                            .Dispose()
                            iStep = 250

                        End With

                    End Using
            End Select

            ' sPage is only assigned inside Case Else; the empty-title branch leaves through Exit
            ' Function before reaching here.
            VersionConfiguration = sPage

        Catch ex As Exception
            iStep = 270
            hsWritelogEx("dalraTo", "VersionConfiguration", ex.Message)
            ' A failure is logged with the exception message only, and the function returns an
            ' empty string, which is the same value the accept path returns.
            VersionConfiguration = ""
        End Try
    End Function

    ''' <summary>
    ''' Has no page of its own. It records the title as level 0 and rewinds iInterviewStep to 0,
    ''' then NextInterviewStep moves on and the page for sInterviewTitle(iInterviewStep) is produced
    ''' through CurrentInterviewStep. The reset must come before NextInterviewStep, or the step it
    ''' advances from would be whatever step the interview was last on.
    ''' </summary>
    Private Function Setup1Rain8andDevices(ByVal sTitle As String, ByVal oRequest As Object) As String

        sInterviewLevel(0) = sTitle
        iInterviewStep = 0

        NextInterviewStep()
        Return CurrentInterviewStep(sInterviewTitle(iInterviewStep), oRequest)

    End Function

    ''' <summary>
    ''' Collects which valve hardware families are in use and how many masters of each. On a post it
    ''' saves the checkboxes and counts and resizes the Rain8Net and EtherRain arrays. On render it
    ''' draws a checkbox table that gains a second column of count boxes and filler cells when
    ''' rtiVersion is neither 0 nor 1.
    ''' </summary>
    Private Function SprinklerValveControlHardware(ByVal sTitle As String, ByVal oRequest As Object) As String

        Dim iStep As Integer

        Dim sPage As String
        Dim sForm As String
        ' Despite the m_ prefix, these counts are locals that hold the posted text; they are reset
        ' on every call.
        Dim m_Rain8NetCount As String
        Dim m_Rain8WiFiCount As String
        Dim m_EtherRainCount As String
        Dim m_ModuleCount As Int16
        Dim sSetting As String

        Try
            iStep = 20
            iStep = 30
            Select Case sTitle
                Case ""

                    ' Find EtherRain Modules is a submit button inside the count box label, so its
                    ' click arrives as an ordinary post. On this path none of the posted counts
                    ' are stored. When modules are found, the discovered EtherRain count, the
                    ' EtherRain box and the other posted checkboxes are written and the EtherRain
                    ' arrays are resized, or InterviewDone3 is set to "0" when nothing is found.
                    If (hsForm(oRequest, "FindEtherModules") <> "") Then
                        ' The wait is a fixed five-second sleep on the request thread and does not
                        ' poll. Whatever is under RAIN8SETUP/EtherRainModules in dalraTo.ini when
                        ' the sleep ends is taken as the discovered count.
                        oEtherClass.Init_Find("")
                        System.Threading.Thread.Sleep(5000)
                        'homeseer should have a chance to create all the EtherRain Objects by now
                        iStep = 192
                        m_EtherRainCount = hs.GetIniSetting("RAIN8SETUP", "EtherRainModules", "", "dalraTo.ini")
                        ' Val gives 0 for an empty or non-numeric setting, so a missing key takes
                        ' the not-found path below. For "2", both INI entries are written and the
                        ' upper bound becomes 1.
                        If Val(m_EtherRainCount) > 0 Then
                            iStep = 143
                            hs.SaveIniSetting("Interview", "Hardware_EtherRainMasters", m_EtherRainCount, "dalraTo_Interview.ini")
                            iStep = 144
                            hs.SaveIniSetting("Interview", "Hardware_EtherRain", "1", "dalraTo_Interview.ini")
                            ' On this path the EtherRain checkbox is not read from the post; it is
                            ' forced to "1" above, while the other eight boxes are saved as
                            ' posted.
                            InterviewCheckboxOutput("Hardware_Rain8Net", oRequest)
                            InterviewCheckboxOutput("Hardware_Rain8UPB", oRequest)
                            InterviewCheckboxOutput("Hardware_Rain8Wireless", oRequest)
                            InterviewCheckboxOutput("Hardware_Rain8WiFi", oRequest)
                            InterviewCheckboxOutput("Hardware_Rain8X10", oRequest)
                            InterviewCheckboxOutput("Hardware_Rain8X102", oRequest)
                            InterviewCheckboxOutput("Hardware_xAP", oRequest)
                            InterviewCheckboxOutput("Hardware_Homeseer", oRequest)
                            ' The upper bound is the count minus one: three modules give 0 to 2. A
                            ' count above the Int16 range makes CShort throw, and the Catch turns
                            ' that into an empty result.
                            rtiEtherRainMasterUbound = CShort(Val(m_EtherRainCount) - 1)
                            ReDimEtherRain()
                            SprinklerValveControlHardware = ""
                            Exit Function
                        End If
                        iStep = 290
                        sSetting = "InterviewDone" & 3
                        iStep = 300
                        ' No modules found: the EtherRain settings are left untouched and only the
                        ' InterviewDone3 flag is written.
                        hs.SaveIniSetting("Interview", sSetting, "0", "dalraTo_Interview.ini")
                        SprinklerValveControlHardware = ""
                        Exit Function
                    End If

                    ' The normal save path. All nine checkboxes, including EtherRain, are taken
                    ' from the post in this order before any counts are processed.
                    iStep = 40
                    InterviewCheckboxOutput("Hardware_Rain8Net", oRequest)

                    iStep = 50
                    InterviewCheckboxOutput("Hardware_Rain8UPB", oRequest)

                    iStep = 60
                    InterviewCheckboxOutput("Hardware_Rain8Wireless", oRequest)

                    iStep = 70
                    InterviewCheckboxOutput("Hardware_Rain8WiFi", oRequest)

                    iStep = 80
                    InterviewCheckboxOutput("Hardware_Rain8X10", oRequest)

                    iStep = 90
                    InterviewCheckboxOutput("Hardware_Rain8X102", oRequest)

                    iStep = 100
                    InterviewCheckboxOutput("Hardware_EtherRain", oRequest)

                    iStep = 101
                    InterviewCheckboxOutput("Hardware_xAP", oRequest)

                    iStep = 110
                    InterviewCheckboxOutput("Hardware_Homeseer", oRequest)

                    iStep = 120
                    sForm = "Hardware_Rain8NetMasters"
                    iStep = 130
                    ' The count is saved exactly as posted, empty text included. When the count
                    ' boxes were not drawn (rtiVersion 0 or 1), Val later treats an empty value as
                    ' 0.
                    m_Rain8NetCount = hsForm(oRequest, sForm)
                    iStep = 140
                    hs.SaveIniSetting("Interview", sForm, m_Rain8NetCount, "dalraTo_Interview.ini")

                    iStep = 150
                    sForm = "Hardware_Rain8WiFiMasters"
                    iStep = 160
                    m_Rain8WiFiCount = hsForm(oRequest, sForm)
                    iStep = 170
                    hs.SaveIniSetting("Interview", sForm, m_Rain8WiFiCount, "dalraTo_Interview.ini")

                    iStep = 180
                    ' Rain8-Net and Rain8-WiFi masters share one array, so their counts are added.
                    ' For example, "2" and "1" give 3, which is saved as Rain8NetMasterModules and
                    ' yields an upper bound of 2. A fractional Val result is rounded on assignment
                    ' to the Int16.
                    m_ModuleCount = Val(m_Rain8NetCount) + Val(m_Rain8WiFiCount)

                    iStep = 190
                    hs.SaveIniSetting("RAIN8SETUP", "Rain8NetMasterModules", m_ModuleCount, "dalraTo.ini")

                    iStep = 200
                    ' A total of zero or less sets the bound to 0, the same bound one module gets,
                    ' so the resized arrays always keep at least one slot.
                    If (m_ModuleCount > 0) Then
                        iStep = 210
                        rtiRain8NetMasterUbound = CShort(m_ModuleCount - 1)
                        iStep = 220
                    Else
                        iStep = 230
                        rtiRain8NetMasterUbound = 0
                        iStep = 240
                    End If
                    iStep = 250
                    ' ReDimRain8Net runs after rtiRain8NetMasterUbound is set, so the resize uses
                    ' the new bound.
                    ReDimRain8Net()

                    'redim EtherRain
                    iStep = 121
                    sForm = "Hardware_EtherRainMasters"
                    iStep = 131
                    ' The posted EtherRain count is written to the interview INI and, as the same
                    ' text, to RAIN8SETUP/EtherRainModules. Any value found earlier is replaced by
                    ' what the box held.
                    m_EtherRainCount = hsForm(oRequest, sForm)
                    iStep = 141
                    hs.SaveIniSetting("Interview", sForm, m_EtherRainCount, "dalraTo_Interview.ini")
                    iStep = 202
                    ' This uses the same rule as the Rain8Net bound. For example, "0", "" or "-1"
                    ' all give 0, and "4" gives 3.
                    If Val(m_EtherRainCount) > 0 Then
                        iStep = 212
                        rtiEtherRainMasterUbound = CShort(Val(m_EtherRainCount) - 1)
                        iStep = 222
                    Else
                        iStep = 232
                        rtiEtherRainMasterUbound = 0
                        iStep = 242
                    End If
                    iStep = 196
                    hs.SaveIniSetting("RAIN8SETUP", "EtherRainModules", m_EtherRainCount, "dalraTo.ini")
                    ReDimEtherRain()

                    iStep = 260
                    ' VB's Or does not short-circuit, so all nine settings are read. If any one is
                    ' true the function returns at once; only when none is ticked is
                    ' InterviewDone3 written as "0".
                    If (InterviewBoolean("Hardware_Rain8Net") Or
                        InterviewBoolean("Hardware_Rain8UPB") Or
                        InterviewBoolean("Hardware_Rain8Wireless") Or
                        InterviewBoolean("Hardware_Rain8WiFi") Or
                        InterviewBoolean("Hardware_Rain8X10") Or
                        InterviewBoolean("Hardware_Rain8X102") Or
                        InterviewBoolean("Hardware_EtherRain") Or
                        InterviewBoolean("Hardware_xAP") Or
                        InterviewBoolean("Hardware_Homeseer")) Then
                        SprinklerValveControlHardware = ""
                        Exit Function
                    End If
                    iStep = 296
                    sSetting = "InterviewDone" & 3
                    iStep = 306
                    hs.SaveIniSetting("Interview", sSetting, "0", "dalraTo_Interview.ini")
                    SprinklerValveControlHardware = ""
                    Exit Function

                ' Render path. The two level titles are set first, because the InterviewText keys
                ' below are built from them.
                Case Else
                    ' HTML Heading
                    iStep = 340
                    Using htmBuilder As New FastString
                        iStep = 350
                        With htmBuilder
                            sInterviewLevel(0) = "Setup-1 Rain8 and Devices"
                            iStep = 360
                            sInterviewLevel(1) = sTitle

                            iStep = 370
                            .Add(InterviewHeader(sTitle))

                            iStep = 380
                            ' rtiVersion 0 or 1 selects the "_If not Pro Version" paragraph. Any
                            ' other value selects "_If Pro Version". The general text for the
                            ' title follows either way.
                            If (rtiVersion = 0) Or (rtiVersion = 1) Then
                                iStep = 390
                                .Add(InterviewText(sInterviewLevel(0) & "_" & sTitle & "_If not Pro Version"))
                                iStep = 400

                            Else
                                iStep = 410
                                .Add(InterviewText(sInterviewLevel(0) & "_" & sTitle & "_If Pro Version"))
                                iStep = 420
                            End If
                            iStep = 430
                            .Add(InterviewText(sInterviewLevel(0) & "_" & sTitle))

                            iStep = 440
                            .Add("</tr><tr>&nbsp;</tr><tr>")

                            iStep = 450
                            .Add("<Table border='5' frame='box'><tr>")

                            iStep = 460
                            If (rtiVersion = 0) Or (rtiVersion = 1) Then
                                iStep = 470
                                ' sForm is reused here as the header's column span, "1" or "2", so
                                ' the header matches the one- or two-column body.
                                sForm = "1"
                                iStep = 480
                            Else
                                iStep = 490
                                sForm = "2"
                                iStep = 500
                            End If

                            iStep = 510
                            .Add(FormatCell("Valve Control Hardware", TABLEHEADER, sForm, "Center"))

                            iStep = 520
                            .Add("</tr><tr>")

                            iStep = 530
                            ' Each row starts with a checkbox. In the two-column layout a second
                            ' cell follows: a count box for Rain8-Net and Rain8-WiFi, and a
                            ' non-breaking-space filler cell for the other rows, so the columns
                            ' stay aligned.
                            .Add(InterviewCheckboxInput("Hardware_Rain8Net", "Rain8-Net"))
                            iStep = 540
                            If (rtiVersion = 0) Or (rtiVersion = 1) Then
                                iStep = 550
                            Else
                                iStep = 560
                                .Add(InterviewTextBoxInput("Hardware_Rain8NetMasters", "Number of Rain8 Net Masters"))
                                iStep = 570
                            End If
                            iStep = 580
                            .Add("</tr><tr>")

                            iStep = 590
                            .Add(InterviewCheckboxInput("Hardware_Rain8WiFi", "Rain8-WiFi"))
                            iStep = 600
                            If (rtiVersion = 0) Or (rtiVersion = 1) Then
                                iStep = 610
                            Else
                                iStep = 620
                                .Add(InterviewTextBoxInput("Hardware_Rain8WiFiMasters", "Number of Rain8 WiFi Masters"))
                                iStep = 630
                            End If
                            iStep = 640
                            .Add("</tr><tr>")


                            iStep = 650
                            .Add(InterviewCheckboxInput("Hardware_Rain8UPB", "Rain8-UPB"))
                            iStep = 660
                            If (rtiVersion = 0) Or (rtiVersion = 1) Then
                                iStep = 670
                            Else
                                iStep = 680
                                .Add(FormatCell("&nbsp;", TABLEROWEVEN, "1", "Center"))
                                iStep = 690
                            End If

                            iStep = 700
                            .Add("</tr><tr>")

                            iStep = 710
                            .Add(InterviewCheckboxInput("Hardware_Rain8Wireless", "Rain8-Wireless"))
                            iStep = 720
                            If (rtiVersion = 0) Or (rtiVersion = 1) Then
                                iStep = 730
                            Else
                                iStep = 740
                                .Add(FormatCell("&nbsp;", TABLEROWEVEN, "1", "Center"))
                                iStep = 750
                            End If
                            iStep = 760
                            .Add("</tr><tr>")

                            iStep = 770
                            .Add(InterviewCheckboxInput("Hardware_Rain8X10", "Rain8-X10"))
                            iStep = 780
                            If (rtiVersion = 0) Or (rtiVersion = 1) Then
                                iStep = 790
                            Else
                                iStep = 800
                                .Add(FormatCell("&nbsp;", TABLEROWEVEN, "1", "Center"))
                                iStep = 810
                            End If

                            iStep = 820
                            .Add("</tr><tr>")
                            iStep = 830
                            .Add(InterviewCheckboxInput("Hardware_Rain8X102", "Rain8-X10-II"))
                            iStep = 840
                            If (rtiVersion = 0) Or (rtiVersion = 1) Then
                                iStep = 850
                            Else
                                iStep = 860
                                .Add(FormatCell("&nbsp;", TABLEROWEVEN, "1", "Center"))
                                iStep = 870
                            End If

                            iStep = 880
                            ' The EtherRain and xAP rows, and so the Find EtherRain Modules
                            ' button, appear only in the two-column layout.
                            If (rtiVersion = 0) Or (rtiVersion = 1) Then
                                iStep = 890
                            Else
                                iStep = 900
                                .Add("</tr><tr>")
                                iStep = 910
                                .Add(InterviewCheckboxInput("Hardware_EtherRain", "EtherRain"))
                                iStep = 147
                                ' Every render overwrites Hardware_EtherRainMasters in the
                                ' interview file with EtherRainModules from dalraTo.ini
                                ' before the count box is drawn, keeping the two in step.
                                hs.SaveIniSetting("Interview", "Hardware_EtherRainMasters", hs.GetIniSetting("RAIN8SETUP", "EtherRainModules", "", "dalraTo.ini"), "dalraTo_Interview.ini")
                                iStep = 623
                                ' The label passed here carries a second submit button. The count
                                ' box and that button are therefore posted together, which is what
                                ' the FindEtherModules check above relies on.
                                .Add(InterviewTextBoxInput("Hardware_EtherRainMasters", _
                                                           "Number of EtherRain Modules<br><input type='submit' name ='FindEtherModules' value='Find EtherRain Modules'>"))
                                iStep = 903

                                .Add("</tr><tr>")
                                iStep = 913
                                .Add(InterviewCheckboxInput("Hardware_xAP", "xAP Message"))
                                iStep = 920
                                .Add(FormatCell("&nbsp;", TABLEROWEVEN, "1", "Center"))
                                iStep = 930
                            End If

                            iStep = 940
                            ' The Homeseer Device row is drawn only when rtbParentIsStandAlone is
                            ' False. Its filler cell again depends on the two-column layout.
                            If rtbParentIsStandAlone = False Then
                                iStep = 950
                                .Add("</tr><tr>")
                                iStep = 960
                                .Add(InterviewCheckboxInput("Hardware_Homeseer", "Homeseer Device"))
                                iStep = 970
                                If (rtiVersion = 0) Or (rtiVersion = 1) Then
                                    iStep = 980

                                Else
                                    iStep = 990
                                    .Add(FormatCell("&nbsp;", TABLEROWEVEN, "1", "Center"))
                                    iStep = 1000
                                End If
                                iStep = 1010
                            End If

                            iStep = 1020
                            .Add("</tr></table>")

                            iStep = 1030
                            .Add("</tr><tr>&nbsp;</tr><tr>")

                            iStep = 1040
                            .Add("<table><tr>")

                            iStep = 1050

                            iStep = 1051
                            ' Posting with this button submits every checkbox and count box drawn
                            ' above. The empty-title branch then reads them by the same names.
                            .Add(FormatCell("<input type='submit' name ='UpdateButton' value='Save Selection and Advance to Next Step'>", _
                                            TABLEROWEVEN, "1", "Center"))

                            iStep = 1060
                            .Add("</tr></table>")

                            iStep = 1070
                            sPage = .Value
                            .Dispose()
                            iStep = 1080

                        End With

                    End Using
            End Select
            ' As in VersionConfiguration, sPage is only reached from the render branch; both early
            ' returns above come back with an empty string.
            SprinklerValveControlHardware = sPage

        Catch ex As Exception
            iStep = 1100
            hsWritelogEx("dalraTo", "SprinklerValveControlHardware", ex.Message)
            SprinklerValveControlHardware = ""
        End Try
    End Function

    ''' <summary>
    ''' Gathers the address settings for each hardware family ticked on the previous page. Both
    ''' branches test the same InterviewBoolean keys, so a post is only accepted for sections that
    ''' the render path would have drawn. Rain8-Net and Rain8-WiFi share a single section, and so do
    ''' Rain8-X10, Rain8-X10-II and Rain8-Wireless.
    ''' </summary>
    Private Function ValveControlModuleAddresses(ByVal sTitle As String, ByVal oRequest As Object) As String

        Dim iStep As Integer

        Dim sPage As String

        Try
            iStep = 20
            iStep = 30
            Select Case sTitle
                Case ""

                    iStep = 40
                    If InterviewBoolean("Hardware_Rain8Net") Or _
                        InterviewBoolean("Hardware_Rain8WiFi") Then
                        iStep = 50
                        ' Rain8-Net and Rain8-WiFi masters sit in the array sized from their
                        ' combined count, so a single accept call covers both.
                        Rain8ASP.AcceptRain8NetSelection(oRequest)
                        iStep = 60
                    End If

                    iStep = 41
                    If InterviewBoolean("Hardware_EtherRain") Then
                        iStep = 51
                        ' EtherRain is accepted second here, although its section is drawn after
                        ' the RF section on the page; each accept routine handles its own part of
                        ' the request.
                        Rain8ASP.AcceptEtherMasterCount(oRequest)
                        iStep = 61
                    End If

                    iStep = 70

                    If InterviewBoolean("Hardware_Rain8UPB") Then
                        iStep = 80
                        Rain8ASP.AcceptRain8UPBSelection(oRequest)
                        iStep = 90
                    End If

                    iStep = 100

                    If InterviewBoolean("Hardware_Rain8X10") Or _
                        InterviewBoolean("Hardware_Rain8X102") Or _
                        InterviewBoolean("Hardware_Rain8Wireless") Then

                        iStep = 110
                        ' One call covers all three RF-style families, matching the single
                        ' AddRain8RF section on the page.
                        Rain8ASP.AcceptRain8HcUcSelection(oRequest)
                        iStep = 120
                    End If

                    iStep = 130

                    If InterviewBoolean("Hardware_Homeseer") Then

                        iStep = 140
                        Rain8ASP.AcceptHomeseerDevicesSelection(oRequest)
                        iStep = 150
                    End If
                    iStep = 160
                    ' ASPIniSync runs once on every post, after all accept calls, even when no
                    ' family is ticked and nothing was accepted.
                    ASPInit.ASPIniSync()
                    ValveControlModuleAddresses = ""
                    Exit Function

                Case Else
                    ' HTML Heading
                    Using htmBuilder As New FastString
                        iStep = 200
                        With htmBuilder
                            iStep = 210

                            sInterviewLevel(0) = "Setup-1 Rain8 and Devices"
                            iStep = 220
                            sInterviewLevel(1) = sTitle

                            iStep = 230
                            .Add(InterviewHeader(sTitle))

                            iStep = 240
                            .Add(InterviewText(sInterviewLevel(0) & "_" & sTitle))

                            iStep = 250
                            If InterviewBoolean("Hardware_Rain8Net") Or _
                                InterviewBoolean("Hardware_Rain8WiFi") Then
                                iStep = 260
                                .Add(InterviewText(sInterviewLevel(0) & "_" & sTitle & "_If Rain8Net, Rain8Wifi"))
                                iStep = 270

                                ' AddRain8Net writes the master table straight into htmBuilder, so
                                ' the text paragraph must be added first to appear above it.
                                Rain8ASP.AddRain8Net(htmBuilder, True)

                                iStep = 280

                                .Add("</tr><tr>&nbsp;</tr><tr>")
                                iStep = 290
                            End If

                            iStep = 300
                            If InterviewBoolean("Hardware_Rain8UPB") Then
                                iStep = 310
                                .Add(InterviewText(sInterviewLevel(0) & "_" & sTitle & "_If Rain8UPB"))
                                iStep = 320

                                Rain8ASP.AddRain8UPB(htmBuilder, True)

                                iStep = 330
                                .Add("</tr><tr>")

                                iStep = 340
                                .Add("</tr><tr>&nbsp;</tr><tr>")
                                iStep = 350
                            End If
                            iStep = 360
                            If InterviewBoolean("Hardware_Rain8X10") Or _
                                InterviewBoolean("Hardware_Rain8X102") Or _
                                InterviewBoolean("Hardware_Rain8Wireless") Then
                                iStep = 370
                                .Add(InterviewText(sInterviewLevel(0) & "_" & sTitle & "_If Rain8Wireless, Rain8X10, Rain8X102"))
                                iStep = 380

                                Rain8ASP.AddRain8RF(htmBuilder)

                                iStep = 390
                                .Add("</tr><tr>&nbsp;</tr><tr>")
                                iStep = 400
                            End If

                            iStep = 251
                            If InterviewBoolean("Hardware_EtherRain") Then
                                iStep = 261
                                .Add(InterviewText(sInterviewLevel(0) & "_" & sTitle & "_If EtherRain"))
                                iStep = 271

                                Rain8ASP.AddEtherRainMaster(htmBuilder, True)

                                iStep = 281
                                .Add("</tr><tr>&nbsp;</tr><tr>")
                                iStep = 291
                            End If

                            iStep = 410
                            ' xAP gets only an explanatory paragraph: there is no Add routine here
                            ' and no matching accept call on a post.
                            If InterviewBoolean("Hardware_xAP") Then
                                iStep = 420
                                .Add(InterviewText(sInterviewLevel(0) & "_" & sTitle & "_If xAPHardware"))
                                iStep = 430
                                .Add("</tr><tr>&nbsp;</tr><tr>")
                                iStep = 440
                            End If
                            iStep = 450
                            If InterviewBoolean("Hardware_Homeseer") Then
                                iStep = 460
                                .Add(InterviewText(sInterviewLevel(0) & "_" & sTitle & "_If HomeseerHardware"))
                                iStep = 470

                                ' AddHomeseerDevices also writes into the builder, and its fields
                                ' are the ones AcceptHomeseerDevicesSelection reads when the page
                                ' is posted.
                                Rain8ASP.AddHomeseerDevices(htmBuilder)

                                iStep = 480
                                .Add("</tr><tr>&nbsp;</tr><tr>")
                                iStep = 490
                            End If

                            iStep = 500
                            .Add("</tr><tr>&nbsp;</tr><tr>")

                            iStep = 510
                            .Add("<table>")

                            iStep = 520
                            ' Unlike the other pages, the button table is followed by
                            ' "</tr></table>" rather than preceded by it.
                            .Add(FormatCell("<input type='submit' name ='UpdateButton' value='Save Selection and Advance to Next Step'>", _
                                            TABLEROWEVEN, "1", "Center"))

                            iStep = 530
                            .Add("</table>")

                            iStep = 540
                            .Add("</tr></table>")
                            iStep = 550
                            sPage = .Value
                            .Dispose()
                            iStep = 560

                        End With
                        iStep = 570
                    End Using
            End Select

            ValveControlModuleAddresses = sPage

        Catch ex As Exception
            iStep = 590
            hsWritelogEx("dalraTo", "ValveControlModuleAddresses", ex.Message)
            ValveControlModuleAddresses = ""
        End Try
    End Function

    ''' <summary>
    ''' Options for Rain8-X10-II and Rain8-Wireless only. The two flags are read before the Select,
    ''' so both the post and the render skip this step when neither family is ticked.
    ''' </summary>
    Private Function ModuleOptions(ByVal sTitle As String, ByVal oRequest As Object) As String

        Dim iStep As Integer

        Dim bRain8X102 As Boolean
        Dim bRain8Wireless As Boolean
        Dim sPage As String
        Try
            iStep = 20
            iStep = 30
            bRain8X102 = InterviewBoolean("Hardware_Rain8X102")
            iStep = 40
            bRain8Wireless = InterviewBoolean("Hardware_Rain8Wireless")
            iStep = 50
            ' When skipped, control moves to the next interview step and its page is returned in
            ' place of this one. This also happens on a post, so the result is then the next
            ' step's output rather than an empty string.
            If Not (bRain8X102 Or bRain8Wireless) Then
                iStep = 60
                NextInterviewStep()
                iStep = 70
                ModuleOptions = CurrentInterviewStep(sInterviewTitle(iInterviewStep), oRequest)
                iStep = 80
                Exit Function
            End If

            'Return some HTML

            iStep = 100
            Select Case sTitle
                Case ""
                    iStep = 110
                    ' On a post, both accept routines run whichever of the two families is ticked,
                    ' followed by one ASPIniSync.
                    Rain8ASP.AcceptRain8X102Ack(oRequest)
                    iStep = 120
                    Rain8ASP.AcceptRain8RFPumpSelection(oRequest)
                    iStep = 130
                    ASPInit.ASPIniSync()
                    ModuleOptions = ""
                    Exit Function

                Case Else

                    ' HTML Heading
                    Using htmBuilder As New FastString
                        iStep = 170
                        With htmBuilder
                            iStep = 180

                            sInterviewLevel(0) = "Setup-1 Rain8 and Devices"
                            iStep = 190
                            sInterviewLevel(1) = sTitle

                            iStep = 200
                            .Add(InterviewHeader(sTitle))

                            iStep = 210
                            If bRain8X102 Then
                                iStep = 220
                                .Add(InterviewText(sInterviewLevel(0) & "_" & sTitle & "_If Rain8X102"))
                                iStep = 230
                                ' The X10-II section is wrapped in a table of the global table
                                ' width, because Rain8X102Config returns its markup as a string
                                ' rather than writing into the builder.
                                .Add("<Table width='" & GlobalData.gTableWidth & "' border='5' frame='box'>")

                                iStep = 240
                                .Add(Rain8ASP.Rain8X102Config())

                                iStep = 250
                                .Add("</Table>")

                                iStep = 260
                                .Add("</tr><tr>&nbsp;</tr><tr>")
                                iStep = 270
                            End If

                            iStep = 280
                            If bRain8Wireless Then
                                iStep = 290
                                .Add(InterviewText(sInterviewLevel(0) & "_" & sTitle & "_If Rain8Wireless"))
                                iStep = 300

                                ' AddRain8RFPump writes the pump selection into the builder, and
                                ' AcceptRain8RFPumpSelection reads it back when the page is
                                ' posted.
                                Rain8ASP.AddRain8RFPump(htmBuilder)

                                iStep = 310
                                .Add("</tr><tr>&nbsp;</tr><tr>")
                                iStep = 320
                            End If

                            iStep = 330
                            .Add("<table>")

                            iStep = 340
                            .Add(FormatCell("<input type='submit' name ='UpdateButton' value='Save Selection and Advance to Next Step'>", _
                                            TABLEROWEVEN, "1", "Center"))

                            iStep = 350
                            .Add("</table>")


                            iStep = 360
                            ' The closing "</tr></table>" is added after the button table, as on
                            ' the address page.
                            .Add("</tr></table>")

                            iStep = 370
                            sPage = .Value
                            .Dispose()
                            iStep = 380

                        End With

                    End Using
            End Select

            ModuleOptions = sPage
        Catch ex As Exception
            iStep = 410
            ' Errors in either branch, or in the skip to the next step, are logged under
            ' ModuleOptions, and the function returns an empty string.
            hsWritelogEx("dalraTo", "ModuleOptions", ex.Message)
            ModuleOptions = ""
        End Try
    End Function
End Module
