' Builds the HTML for the Rain8 setup page and handles posts from that page. Rain8Page is the
' entry point and wraps RequestPage. RequestPage first applies any posted form changes. It can
' then hand off to the shared communication test page. Otherwise it assembles the head script, the
' header, the setup form and the footer into one string. The module field sPopup carries the error
' popup onload attribute from the start of RequestPage into the header call.
Imports System.IO.Ports
Imports GALVOLOR.Common
Imports GALVOLOR.Database
Imports GALVOLOR.Configuration
Imports GALVOLOR.Constants
Imports GALVOLOR.GlobalData
Imports GALVOLOR.HTMLLib
Imports GALVOLOR.HTMLIncludes
Imports GALVOLOR.FastComm
Imports GALVOLOR.RTData
Imports GALVOLOR.Headers
Imports GALVOLOR.HardwareRain8
Partial Module Rain8ASP
    ''' <summary>
    ''' Rebuilt on every RequestPage call before the header is built: empty when gPopupIndex is 0,
    ''' otherwise an onload call to PopUpWindow with an error page URL that carries gPopupIndex as
    ''' Number.
    ''' </summary>
    Dim sPopup As String
    Dim bIniCleared As Boolean
    ''' <summary>
    ''' Any exception from building the page is logged under "Rain8Page", and an empty string is
    ''' returned instead of being passed to the caller.
    ''' </summary>
    Public Function Rain8Page(ByVal RequestObject) As String 'This creates complete page.
        'oRequest is only filled in when user clicks page refresh (it calls home seer directly and homeseer 
        'tells this plugin to generate the page).  When this program calls itself (after a button is pushed),
        'then it must call Homeseer to get the oRequest object, which contains a bunch of junk, then this 
        '"RequestPage" is called both times

        Try
40:         Return RequestPage(RequestObject)
        Catch ex As Exception
60:         hsWritelogEx("dalraTo", "Rain8Page", ex.Message)
            ' An empty string means the caller gets a blank page rather than an error.
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Every post of the control form sends clientinput (the hidden field defaults to 'yes', and
    ''' CheckPort sets it to the clicked button's name), so each submit saves state and applies the
    ''' changes before the page is rebuilt.
    ''' </summary>
    Public Function RequestPage(ByVal oRequest) As String 'This creates complete page.

        ' The communication test flags are read only after any posted changes are handled; if any
        ' flag is set, that test page replaces this page entirely.
        Try
20:         If hsForm(oRequest, "clientinput") <> "" Then 'if a button is pressed on GUI (which submits the page to this program)
                ' the page MUST be refreshed before using "hsForm" next time
30:             SaveState()
40:             AcceptRain8Changes(oRequest)
50:         End If
60:         If rtbRain8NetCommTest Or rtbRain8UPBCommTest Or
                  rtbEtherRainCommTest Then
70:             Return CommunicationTest.CommunicationTestPage(oRequest)
                'calling a single page for all communication tests
80:         End If
100:        gLastErrorNumber = ""
110:        If gPopupIndex = 0 Then
120:            sPopup = ""
130:        Else
140:            If rtbParentIsStandAlone Or HS3 Then
150:                sPopup = "onload=PopUpWindow(""" & "/Error?Number=" & gPopupIndex & """);"
160:            Else
                    'relative popup pagepath for both HomeSeer2 and Web Tablet client devices
171:                sPopup = "onload=PopUpWindow(""" & "/dalraTo/dalraTo.asp?Page=" & "Error" & "?Number=" & gPopupIndex & """);"
180:            End If
190:        End If
            ' Return reads stb.Value before End Using disposes the builder, so the finished HTML
            ' survives disposal.
            Using stb As New FastString
200:            stb.Add("<html><head>")
210:            If bHeaderHelp Then
220:                AddPopupHelp(stb)
230:            End If
240:            stb.Add("<SCRIPT LANGUAGE=""JavaScript"">")
250:            stb.Add("function CheckPort(text,button) {")
260:            stb.Add("  if (text.value==")
270:            stb.Add("""")
280:            stb.Add("""")
290:            stb.Add(") {alert(""Comm port must be defined before sending commands"");}")
300:            stb.Add("  else {")
310:            stb.Add("     document.control.clientinput.value = button.name;")
320:            stb.Add("     document.control.submit();}")
330:            stb.Add("}")
340:            stb.Add("var newwindow;")
350:            stb.Add(vbCrLf)
360:            stb.Add("function PopUpWindow(url) {")
370:            If gOnLoad <> "" Then
380:                stb.Add(Replace(Replace(gOnLoad, "onload=""javascript:", "", , , CompareMethod.Text), """", ""))
390:            End If
400:            stb.Add(vbCrLf)
410:            stb.Add("  newwindow=window.open(url,'name','height=120,width=200');")
420:            stb.Add(vbCrLf)
430:            stb.Add("  if(window.focus){newwindow.focus();newwindow.moveTo(50,50);}}")
440:            stb.Add(vbCrLf)
450:            stb.Add("")
460:            stb.Add("</script>")
470:            AddSaveAndWait(stb)
530:            If HS3 Then
                    ' In HS3 mode the sprinkler links replace the custom header, and the title and
                    ' popup attribute are not added.
                    stb.Add(AddSprinklerLinks(oRequest))
201:            Else
                    ' With the header included, the title is "Rain8 Interface Setup" followed by
                    ' gDisplayVersion, and the page stylesheet and colours are passed. The
                    ' excluded case still calls CustomHeader with blank title and style, so that
                    ' sPopup still reaches the page.
                    If Not excludeHeaderAndFooter Then
                        ' This inner builder only composes the header title text; its Value is
                        ' read inside the CustomHeader call.
                        Using sb As New FastString()
                            With sb
550:                            .Add("Rain8 Interface Setup")
560:                            .Add(gDisplayVersion)
570:                            stb.Add(CustomHeader(.Value, sPopup, bca, "x", styleSheet, "", "", "", "", "", "", oRequest))
                                .Dispose()
580:                        End With
                        End Using
590:                Else
600:                    stb.Add(CustomHeader("", sPopup, "", "x", "", "no", "0", "no", "no", "", "yes", oRequest))
610:                End If
                End If
620:            stb.Add("<div id=""overDiv"" style=""position:absolute; visibility:hidden; z-index:1000;""></div>")
630:            stb.Add("<div><center><small>")
640:            stb.Add("<form name='control' method='post'>")
650:            stb.Add("<input type='hidden' name='clientinput' value='yes'>")
660:            stb.Add("<input type='hidden' name='page' value='rain8'>")
670:            If InterviewBoolean("InterviewDone" & 3) Or rtbExpertMode Then
                    ' Guests still see every hardware section but get no Save Changes button, so
                    ' they have no button here that calls SaveAndWait.
                    If Not gGuest Then
680:                    stb.Add("<table><tr><td>")
690:                    stb.Add("<div id=""save""><table><tr><td>")
700:                    stb.Add(FormatCell("<input onClick=""javascript:SaveAndWait();"" " _
                        & "type='button' name ='UpdateButton' value='Save Changes'>", TABLEROWEVEN, "1", "Center"))
710:                    stb.Add("</table></div>")
                    End If
720:                AddInterface(stb)
730:                AddX10Delays(stb)
740:                If Not rtbParentIsStandAlone Then
750:                    AddHomeseerDevices(stb)
760:                End If
770:                AddRain8NetMaster(stb)
780:                AddRain8Net(stb, False)
790:                AddRain8UPB(stb, False)
800:                AddRain8RF(stb)
                    ' Sections render in call order, so moving a call here moves its table on the
                    ' page; the section with household devices is skipped when running standalone.
                    AddEtherRainMaster(stb, False)
810:                AddRain8RFPump(stb)
820:                AddRain8Timers(stb)
830:                stb.Add("</table>")
840:            Else

850:                stb.Add("<table border='0'>&nbsp;</table><Table width='" & gTableWidth &
                        "' border='5' frame='box'><tr>")
860:                stb.Add(FormatCell("To proceed with setup either the Interview must be entred to select hardware" &
                        " being used or ""Expert Mode"" must be selected from the bottom of the ""Other Page"" ",
                        TABLEROWEVEN, "1", "Center"))
870:                stb.Add("</table>")
880:            End If
890:            stb.Add("<IFRAME frameborder=0 scrolling='no' name='hiddenframe' cols='0' rows='0' width='0" &
                        "' height='0' size='0'></IFRAME>")
                ' Posted with every submit of the control form, next to clientinput and page.
                stb.Add("<input type='hidden' name='complete' value='1'>")
900:            stb.Add("</form></small></center></div>")
910:            If Not rtbParentIsStandAlone Then
920:                stb.Add(customfooter)
930:            Else
940:                stb.Add("</body></html>")
950:            End If
960:            Return stb.Value
            End Using
        Catch ex As Exception
1000:       hsWritelogEx("dalraTo", "Rain8ASP", ex.Message)
            ' Failures are logged under "Rain8ASP", and an empty string is returned, as in
            ' Rain8Page.
            Return ""
        End Try

    End Function


End Module
