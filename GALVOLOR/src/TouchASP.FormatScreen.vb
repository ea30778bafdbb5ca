' ReSharper disable once CheckNamespace
Partial Module TouchASP
#Region "Dynamic Screen Format"

    ''' <summary>
    ''' Builds the whole touch-screen HTML page as one string and returns it. If any step throws, it
    ''' logs the error and returns an empty string instead. Zone data from the server arrays is
    ''' written into script arrays indexed by client zone. Hidden forms carry the next-start times,
    ''' soil levels and time slots. The emitted script functions read those forms and post back
    ''' through HiddenForm, HiddenZone and HiddenCalendar. Form actions point at /touch when the
    ''' parent runs stand alone or under HS3, and at /dalraTo/dalraTo.asp otherwise. oRequest is
    ''' only passed on, to Headers.GetServerIP and to TouchZone.
    ''' </summary>
    Private Function FormatScreen(oRequest As Object) As String
        ' Area index of the zone, read from rtiZoneArea. A negative value means the zone has no
        ' area: its area image becomes "A0", its 24 auto durations become 0, and its moisture is
        ' the calculated level.
        Dim iStrand As Short
        ' Holds the finished page text, so it can still be returned after the Using block has
        ' released the buffer.
        Dim s As String
        ' Area number used in the areanames image path. It is set to "0" when iStrand is negative,
        ' so a zone with no area gets an image name ending in "A0.jpg".
        Dim sArea As String
        ' Device name written after the display code in nstart. It is "Unknown" when
        ' hs.DeviceExists finds no device for the zone's code.
        Dim x As String
        ' Device index returned by hs.DeviceExists. Only a value above -1 leads to the
        ' hs.GetDevice call.
        Dim i As Integer
        ' Client-side zone index, from 0 to iZoneClientUbound. It indexes every script array and
        ' is the suffix of the nstart and soil hidden fields; the script variable zone holds the
        ' same kind of index. scrollright wraps with modulo iZoneClientUbound + 1, because & binds
        ' looser than +. scrollleft wraps below 0 to iZoneClientUbound. With an upper bound of 7,
        ' moving right from 7 gives (8 % 8) = 0, and moving left from 0 gives 7.
        Dim iZone As Short
        ' Server-side zone index from iZoneMapFromClient, used to read every rtiZone, rtnZone and
        ' dZone array. The page's starting zone goes the other way, through iZoneMapFromServer.
        ' Later the same variable is the loop counter over all server zones, 0 to rtiZoneUbound.
        Dim iZoneActual As Short
        ' Time-slot index, 0 to 23, giving the 24 entries of each zoneauto row. In the script,
        ' timeslot() splits the hidden timeslot field (filled from GetTimeSlots) on ";". It uses
        ' that entry only when the list is longer than iZoneClientUbound, and otherwise returns 0.
        ' setSliders shows zoneauto times (1 + durationFactor/100), so a rtnDurationFactor of 1.2
        ' gives durationFactor 20, and a stored 10 shows as 12.
        Dim iSlot As Short
        ' Declared with two elements but replaced by the array from Headers.GetServerIP. Element 0
        ' is written as the host and element 1 as the port of the popup URL prefix.
        Dim MyParts(1) As String
        ' Result of FormatDate for one zone's next automatic start. It is passed whole to
        ' SeasonalTime, which gives the text of that zone's nstart hidden field.
        Dim MyNextParts() As String
        Dim MyUrl As String
        ' Late-bound device object returned by hs.GetDevice. It is read only for its name.
        Dim oMyDevice As Object
20:     ReDim Preserve dZoneNextTime(rtiZoneUbound)
        ' Everything from the first Add to the return value sits inside this block, so an
        ' exception anywhere, including an index outside any array, blanks the whole page. The
        ' ReDim Preserve above runs before this block. It sizes dZoneNextTime to rtiZoneUbound + 1
        ' entries and keeps the existing values, which both dZoneNextTime loops below need because
        ' they index it by server zone.
        Try
            ' Single buffer that receives the page in document order: the head and data script,
            ' the popup script, the body with its hidden forms, the control script, TouchZone's
            ' markup, and finally the script that sets loaded to true. selectZone does nothing
            ' until that last step. After it, selectZone scrolls to the first zone whose 'Y' image
            ' source contains "green" past its first character, as tested by isGreen.
            Using myFastString As New FastString
30:             myFastString.Add("<html><head>")
                ' Not working in all browsers ??
40:             myFastString.Add("<meta HTTP-EQUIV=""EXPIRES"" CONTENT=""Wed, 26 Feb 2000 08:21:57 GMT""><meta HTTP-EQUIV=""Pragma"" CONTENT=""no-cache"">")
50:             myFastString.Add("<IFRAME frameborder=0 scrolling='no' name='HiddenFrame' width='0' height='0' size='0'></IFRAME>")
60:             If rtbParentIsStandAlone Or HS3 Then
70:                 ' remain vanilla and be compatible with most other plugins when running stand alone
71:                 myFastString.Add("<IFRAME frameborder=0 scrolling='no' name='StatusFrame' width='0' height='0' size='0' src='/touch?frame=touchstatus'><input type='hidden' name='Frame' value='touchstatus'><input type='hidden' name='Page' value='touch'></IFRAME>")
80:
                Else
                    ' otherwise remain compatible with Custom Pages if running inside another plugin
90:                 myFastString.Add("<IFRAME frameborder=0 scrolling='no' name='StatusFrame' width='0' height='0' size='0' src='/dalraTo/dalraTo.asp?page=touch&frame=touchstatus'></IFRAME>")
100:
                End If
110:            myFastString.Add(TouchIncludes())
120:            myFastString.Add(vbCrLf)

130:            myFastString.Add("<SCRIPT LANGUAGE=""JavaScript"">")
140:            myFastString.Add("var zone=" & (iZoneMapFromServer(iServerCurrentZone)) & ";" & vbCrLf)
150:            myFastString.Add("var durationFactor=" & Math.Round((rtnDurationFactor - 1) * 100) & ";" & vbCrLf)

160:            myFastString.Add("var loaded=false;")

170:            myFastString.Add("handleImage= new Image(217,21);" & vbCrLf)
180:            myFastString.Add("handleImage.src =""" & "/dalraTo/Buttons/Slider.png"";" & vbCrLf)
190:            myFastString.Add("handleImage= new Image(24,24);" & vbCrLf)
200:            myFastString.Add("handleImage.src =""" & "/dalraTo/Buttons/Handle_Horr.gif"";" & vbCrLf)

210:            myFastString.Add("var names=new Array();" & vbCrLf)
220:            myFastString.Add("var areanames=new Array();" & vbCrLf)
230:            myFastString.Add("var nzone=new Array();" & vbCrLf)
240:            myFastString.Add("var nstart=new Array();" & vbCrLf)
250:            myFastString.Add("var zonedc=new Array();" & vbCrLf)
260:            myFastString.Add("var zoneauto=new Array();" & vbCrLf)
270:            myFastString.Add("var zonemoisture=new Array();" & vbCrLf)
280:            myFastString.Add("var zonemanual=new Array();" & vbCrLf)

290:            For iZone = 0 To iZoneClientUbound
300:                iZoneActual = iZoneMapFromClient(iZone)
310:                iStrand = rtiZoneArea(iZoneActual)
                    ' Zones whose area index is negative still get entries in names, nstart,
                    ' zoneauto and the other script arrays, since scrollleft and scrollright
                    ' step through every index from 0 to iZoneClientUbound. Their auto times
                    ' are zero and their moisture is the calculated level.
320:                    myFastString.Add("names[" & iZone & "]=""" & sButtonPath & "Z" & iZoneActual & ".jpg"";" & vbCrLf)
330:                    If (iStrand >= 0) Then
340:                        sArea = CStr(iStrand)
350:
                        Else
                            ' need at least fake entry to avoid pop up that cannot be blocked
360:                        sArea = "0"
370:
                        End If
380:                    myFastString.Add("areanames[" & iZone & "]=""" & sButtonPath & "A" & sArea & ".jpg"";" & vbCrLf) ' HS will send down the request for the gif
390:                    i = hs.DeviceExists(rtsZoneDeviceCode(iZoneActual))
400:                    If i > -1 Then
                            ' Reached only when DeviceExists returned an index above -1, so the
                            ' index passed here always comes from a successful lookup.
                            oMyDevice = hs.GetDevice(i)
                            ' HS3 reads the name through oHS.Device_Name, while other hosts read
                            ' the late-bound name member. The name follows the display code and a
                            ' non-breaking space, and Left cuts the whole to 35 characters, so
                            ' long names are truncated. The entity &nbsp; uses six of those
                            ' characters.
                            If HS3 Then
                                x = oHS.Device_Name(oMyDevice)
                            Else
                                ' This member is resolved at run time on the Object. If the lookup
                                ' fails, the exception reaches the Catch below and ends the whole
                                ' page, not just this zone's name.
                                x = oMyDevice.name
                            End If
420:
                        Else
430:                        x = "Unknown"
440:
                        End If
450:                    myFastString.Add("nstart[" & iZone & "]=""&nbsp;&nbsp;&nbsp;&nbsp;" & Left(DisplayDC(rtsZoneDeviceCode(iZoneActual)) & "&nbsp;" & x, 35) & """;" & vbCrLf)
460:                    myFastString.Add("zonedc[" & iZone & "]=""" & Rain8Module.EncodeDevice(rtsZoneDeviceCode(iZoneActual)) & """;" & vbCrLf)
                        ' Builds the 24 per-slot durations as one comma list. Each entry is the
                        ' month duration times the area slot time, or 0 for a zone with no area. Every
                        ' entry is prefixed with a comma and the first comma is cut by
                        ' Substring(1), so ",10,0,5" becomes "10,0,5". The script reads the result
                        ' as zoneauto[zone][timeslot(zone)].
                        Using objFastStringDP = New FastString
                            ' The buffer's Value is read before it is disposed. Substring(1) never
                            ' sees an empty string, because the loop always adds 24 entries. For
                            ' example, a month duration of 10 and an area slot time of 2 give "20"
                            ' for that slot.
                            With objFastStringDP
480:                            For iSlot = 0 To 23
490:                                .Add(",")
                                    ' The duration factor is applied by the page script.
500:                                .Add(CStr(If(iStrand >= 0, rtiZoneDurationMonth(iSlot, iZoneActual) * rtnAreaDurationTime(iStrand, iSlot), 0)))
510:
                                Next iSlot
520:                            myFastString.Add("zoneauto[" & iZone & "]=new Array(" & .Value.Substring(1) & ");" & vbCrLf)
                                ' Runs after Value has been read on the line before. The enclosing
                                ' Using disposes the buffer again at End Using.
                                .Dispose()
530:
                            End With
                        End Using
540:                    If iStrand >= 0 AndAlso rtiAreaControlStrategy(iStrand) = rtiMEASURED Then ' soil
                            ' Soil zones take a measured level: per zone when
                            ' rtbAreaMoistureByZone is set, per area otherwise. The level is
                            ' scaled to a whole percent, so 0.437 becomes 44. The soil hidden
                            ' field below makes the same choice with the same formula. That
                            ' matters because checkSoil copies the field into zonemoisture and
                            ' calls setSliders whenever the two differ.
                            If rtbAreaMoistureByZone(iStrand) Then
550:                            myFastString.Add("zonemoisture[" & iZone & "]=""" & Math.Round(rtnZoneMeasuredMoistureLevel(iZoneActual) * 100) & """;" & vbCrLf)
                            Else
551:                            myFastString.Add("zonemoisture[" & iZone & "]=""" & Math.Round(rtnAreaMeasuredMoistureLevel(iStrand) * 100) & """;" & vbCrLf)
                            End If
560:
                        Else ' not soil
570:                        myFastString.Add("zonemoisture[" & iZone & "]=""" & Math.Round(rtnZoneCalculatedMoistureLevel(iZoneActual) * 100) & """;" & vbCrLf) ' always calculated
580:
                        End If
590:                    myFastString.Add("zonemanual[" & iZone & "]=""" & rtiZoneManualDuration(iZoneActual) & """;" & vbCrLf)
600:
                Next iZone
610:            myFastString.Add("function checkSoil(){" & vbCrLf)
620:            myFastString.Add("  var soilMoisture=""soil""+zone;" & vbCrLf)
630:            myFastString.Add("  if (document.HiddenNext && document.HiddenNext.elements[soilMoisture] && document.HiddenNext.elements[soilMoisture].value != zonemoisture[zone]) {" & vbCrLf)
640:            myFastString.Add("    zonemoisture[zone]=document.HiddenNext.elements[soilMoisture].value; setSliders();}" & vbCrLf)
650:            myFastString.Add("  setTimeout('checkSoil()',10000);" & vbCrLf)
660:            myFastString.Add("}" & vbCrLf)

670:            myFastString.Add("function reloadTimers(){" & vbCrLf)
680:            myFastString.Add("  setTimeout('setSliders()',250);")
690:            myFastString.Add("  setTimeout('setSliders()',500);")
700:            myFastString.Add("  setTimeout('setSliders()',750);")
710:            myFastString.Add("  setTimeout('checkSoil()',10000);" & vbCrLf)
720:            myFastString.Add("}" & vbCrLf)

730:            myFastString.Add("function timeslot(izone){" & vbCrLf)
740:            myFastString.Add("  var itime = 0;" & vbCrLf) ' default
750:            myFastString.Add("  var arr = new Array();" & vbCrLf) ' supply default landscape times
760:            myFastString.Add("  if (document.HiddenNext && document.HiddenNext.timeslot){" & vbCrLf)
770:            myFastString.Add("    arr = document.HiddenNext.timeslot.value.split("";"");" & vbCrLf)
780:            myFastString.Add("    if (" & iZoneClientUbound & " < arr.length) itime = parseInt(arr[izone]);" & vbCrLf)
790:            myFastString.Add("  }" & vbCrLf)
800:            myFastString.Add("  return itime;" & vbCrLf)
810:            myFastString.Add("}" & vbCrLf)

820:            myFastString.Add("</Script>")
830:            myFastString.Add("<SCRIPT LANGUAGE=""JavaScript"">" & vbCrLf)
840:            myFastString.Add("function popupA(url){" & vbCrLf)
850:            If gUseFlash Then
860:                myFastString.Add("  settings=""toolbar=no,location=no,directories=no,status=no,menubar=no,scrollbars=no,resizable=yes,width=550,height=450"";" & vbCrLf)
870:
                Else
880:                myFastString.Add("  settings=""toolbar=no,location=no,directories=no,status=no,menubar=no,scrollbars=no,resizable=yes,width=500,height=400"";" & vbCrLf)
890:
                End If
900:            If Not (bTCPServer Or HS3) Then ' for plugin hack since caching in HS does not allow relative comparision in javascript
                    ' Reached only when the page is served neither by the TCP server nor under
                    ' HS3. popupA then turns a URL such as "/annual" into MyUrl followed by
                    ' "annual", because its regular expression replaces only a leading slash. URLs
                    ' without a leading slash open unchanged.
                    MyParts = Headers.GetServerIP(oRequest)
910:                MyUrl = "http://" & MyParts(0) & ":" & MyParts(1) & "/dalraTo/dalraTo.asp?Page="
920:                myFastString.Add("rExp = new RegExp(""^/"");" & vbCrLf)
930:                myFastString.Add("surl = new String(""" & MyUrl & """);" & vbCrLf)
940:                myFastString.Add("urlhs = url.replace(rExp,surl);" & vbCrLf)
950:                myFastString.Add("  MyNewWindow=window.open(urlhs,""Annual"",settings);}" & vbCrLf)
960:
                Else
970:                myFastString.Add("  MyNewWindow=window.open(url,""Annual"",settings);}" & vbCrLf)
980:
                End If
990:            myFastString.Add("</Script>")

1000:           myFastString.Add(vbCrLf)
1010:           myFastString.Add("</head><body bgcolor='#0093C3' onload=""reloadTimers()"">")

1020:           myFastString.Add("<form name='HiddenNext'>")
1030:           myFastString.Add("<input type='hidden' name='zone' value='" & iServerCurrentZone & "'>")
1040:               For iZone = 0 To iZoneClientUbound   ' For Each what we might want to display
1050:                   iZoneActual = iZoneMapFromClient(iZone)
                        ' Read again for the hidden-form loop, which writes next-start and soil
                        ' fields keyed by client index. That keying lets setNext and checkSoil
                        ' look up "nstart"+zone and "soil"+zone. This loop also sets dZoneNextTime
                        ' for the displayed zones. The loop after it repeats that for every server
                        ' zone from 0 to rtiZoneUbound, so zones that no client index maps to are
                        ' covered as well.
                        iStrand = rtiZoneArea(iZoneActual)
1060:                   dZoneNextTime(iZoneActual) = dZoneAutoTime(iZoneActual)
1070:                   MyNextParts = FormatDate(dZoneAutoTime(iZoneActual), iZoneActual, rtbZoneManualEnable(iZoneActual))
1080:                   myFastString.Add("<input type='hidden' name='" & "nstart" & iZone & "' value='" & "&nbsp;&nbsp;&nbsp;&nbsp;" & SeasonalTime(MyNextParts) & "'>")
1090:                   If iStrand >= 0 AndAlso rtiAreaControlStrategy(iStrand) = rtiMEASURED Then ' soil
                            ' Same choice and formula as the zonemoisture entries above. If the
                            ' two ever differ, checkSoil's ten-second poll, first started by
                            ' reloadTimers on load, overwrites zonemoisture[zone] with this
                            ' field's value.
                            If rtbAreaMoistureByZone(iStrand) Then
1100:                           myFastString.Add("<input type='hidden' name='" & "soil" & iZone & "' value='" & Math.Round(rtnZoneMeasuredMoistureLevel(iZoneActual) * 100) & "'>")
                            Else
1101:                           myFastString.Add("<input type='hidden' name='" & "soil" & iZone & "' value='" & Math.Round(rtnAreaMeasuredMoistureLevel(iStrand) * 100) & "'>")
                            End If
1110:
                        Else ' not soil
1120:                       myFastString.Add("<input type='hidden' name='" & "soil" & iZone & "' value='" & Math.Round(rtnZoneCalculatedMoistureLevel(iZoneActual) * 100) & "'>") '  always calculated
1130:
                        End If
1140:
                    Next iZone
1150:           myFastString.Add("<input type='hidden' name='timeslot' value='" & GetTimeSlots() & "'>")

                'Decouple plugin
1160:           For iZoneActual = 0 To rtiZoneUbound   'Needs to be bounded beyond the available displayed slots
1170:               dZoneNextTime(iZoneActual) = dZoneAutoTime(iZoneActual)
1180:
                Next

1190:           myFastString.Add("</form>")

1200:           myFastString.Add("</form>")
1210:           If rtbParentIsStandAlone Or HS3 Then
1220:               ' remain vanilla and be compatible with most other plugins when running stand alone
1221:               myFastString.Add("<form name='HiddenZone' method = 'post' target='touchzone' action='/touch?frame=touchzone&Page=touch'><input type='hidden' name='Page' value='touch'><input type='hidden' name='Frame' value='touchzone'>")
1230:
                Else
                    ' otherwise remain compatible with Custom Pages if running inside another plugin
1240:               myFastString.Add("<form name='HiddenZone' method = 'post' target='touchzone' action='/dalraTo/dalraTo.asp?Page=touch&frame=touchzone'>")
1250:
                End If
1260:           myFastString.Add("<input type='hidden' name='clientinput' value='w'>")
1270:           myFastString.Add("<input type='hidden' name='clientvalue' value='z'></form>")
1280:           If rtbParentIsStandAlone Or HS3 Then
1290:               ' remain vanilla and be compatible with most other plugins when running stand alone
1291:               myFastString.Add("<form name='HiddenCalendar' method = 'post' target='touchcalendar' action='/touch?frame=touchcalendar&Page=touch'><input type='hidden' name='Page' value='touch'><input type='hidden' name='Frame' value='touchcalendar'>")
1300:
                Else
                    ' otherwise remain compatible with Custom Pages if running inside another plugin
1310:               myFastString.Add("<form name='HiddenCalendar' method = 'post' target='touchcalendar' action='/dalraTo/dalraTo.asp?Page=touch&frame=touchcalendar'>")
1320:
                End If
1330:           myFastString.Add("<input type='hidden' name='clientinput' value='m'>")
1340:           myFastString.Add("<input type='hidden' name='clientvalue' value='n'></form>")
1350:           If rtbParentIsStandAlone Or HS3 Then
1360:               ' remain vanilla and be compatible with most other plugins when running stand alone
1361:               myFastString.Add("<form name='HiddenForm' method = 'post' target='HiddenFrame' action='/touch?frame=hidden&Page=touch'><input type='hidden' name='Page' value='touch'><input type='hidden' name='Frame' value='hidden'>")
1370:
                Else
                    ' otherwise remain compatible with Custom Pages if running inside another plugin
1380:               myFastString.Add("<form name='HiddenForm' method = 'post' target='HiddenFrame' action='/dalraTo/dalraTo.asp?Page=touch&frame=hidden'>")
1390:
                End If
1400:           myFastString.Add("<input type='hidden' name='moisture' value=''>")
1410:           myFastString.Add("<input type='hidden' name='manual' value=''>")
1420:           myFastString.Add("<input type='hidden' name='autotime' value=''>")
1430:           myFastString.Add("<input type='hidden' name='zone' value=''>")
1440:           myFastString.Add("<input type='hidden' name='clientinput' value='x'>")
1450:           myFastString.Add("<input type='hidden' name='clientvalue' value='y'></form>")
1460:           If rtbParentIsStandAlone Or HS3 Then
                    ' remain vanilla and be compatible with most other plugins when running stand alone
1470:               If bKiosk Then
1480:                   myFastString.Add("<form name='touchRefresh' method='post' action='/kiosk?Page=kiosk'><input type='hidden' name='Page' value='kiosk'>")
1490:
                    Else
1500:                   myFastString.Add("<form name='touchRefresh' method='post' action='/touch?Page=touch'><input type='hidden' name='Page' value='touch'>")
1510:
                    End If
1471:
1481:
1491:
1501:
1511:
1520:
                Else
                    ' otherwise remain compatible with Custom Pages if running inside another plugin
1530:               If bKiosk Then
1540:                   myFastString.Add("<form name='touchRefresh' method='post' action='/dalraTo/dalraTo.asp?Page=kiosk'><input type='hidden' name='Page' value='kiosk'>")
1550:
                    Else
1560:                   myFastString.Add("<form name='touchRefresh' method='post' action='/dalraTo/dalraTo.asp?Page=touch'><input type='hidden' name='Page' value='touch'>")
1570:
                    End If
1580:
                End If
1590:           myFastString.Add("<input type='hidden' name='refresh' value=''></form>")
1600:

1610:           myFastString.Add("<form name='touchBack' method='post' action='" & gTouchLeftURL & "'><input type='hidden' name='Page' value='" & gTouchLeftURL & "'>")
1620:
1630:
1640:
1650:           myFastString.Add("<input type='hidden' name='back' value=''></form>")
1660:

1670:           If bKiosk Then
1680:               myFastString.Add("<form name='touchOther' method='post' action='" & gKioskRightURL & "'><input type='hidden' name='Page' value='" & gKioskRightURL & "'>")
1690:
                Else
1700:               myFastString.Add("<form name='touchOther' method='post' action='" & gTouchRightURL & "'><input type='hidden' name='Page' value='" & gTouchRightURL & "'>")
1710:
                End If
1720:
1730:
1740:
1750:
1760:
1770:
1780:

1790:           myFastString.Add("<center><small>")
1800:           myFastString.Add("<form name='control' method='post'>")
1810:           myFastString.Add("<input type='hidden' name='clientinput' value='yes'>")
1820:           myFastString.Add("<input type='hidden' name='clientvalue' value='yes'>")
1830:           myFastString.Add(vbCrLf)
1840:           LimitedPrediction("TouchFormatScreen")

1850:           myFastString.Add("<SCRIPT LANGUAGE=""JavaScript"">")
1860:           myFastString.Add("function showStatus(s) {" & vbCrLf)
1870:           myFastString.Add("  window.status=s;" & vbCrLf)
1880:           myFastString.Add("}" & vbCrLf)

1890:           myFastString.Add("function setNext(){" & vbCrLf)

1900:           myFastString.Add("  var izone=""nstart""+zone;" & vbCrLf)

1910:           myFastString.Add("  if (document.getElementById(""nextstart1"")) document.getElementById(""nextstart1"").innerHTML=nstart[zone];" & vbCrLf)
1920:           myFastString.Add("  if (document.getElementById(""nextstart2"")) document.getElementById(""nextstart2"").innerHTML=document.HiddenNext.elements[izone].value;")
1930:           myFastString.Add("}" & vbCrLf)

1940:           myFastString.Add("function setSliders(){" & vbCrLf)
1950:           myFastString.Add("  var itimeslot=timeslot(zone);" & vbCrLf)

                'Enhancement
1960:           myFastString.Add("  if (document.getElementById('automins'))document.getElementById('automins').innerHTML=""<b><font size='2' color='black' face='veranda'>""+Math.round(zoneauto[zone][itimeslot]*(1+durationFactor/100))+""</font></b>"";" & vbCrLf)
1970:           myFastString.Add("  if (document.getElementById('manualmins')) document.getElementById('manualmins').innerHTML=""<b><font size='2' color='black' face='veranda'>""+zonemanual[zone]+""</font></b>"";" & vbCrLf)
1980:           myFastString.Add("  setProgram();" & vbCrLf)
1990:           myFastString.Add("  sAutoTime.setMinimum(0);" & vbCrLf)
2000:           myFastString.Add("  sAutoTime.setMaximum(" & rtiMaxAutoDuration & ");" & vbCrLf)
2010:           myFastString.Add("  sAutoTime.setValue(zoneauto[zone][itimeslot]*(1+durationFactor/100));" & vbCrLf)
                'End Enhancement
2020:           If rtiVersion <> 0 And rtbDisplaySoilMoisture Then 'intellisoil & landscape
2030:               myFastString.Add("  sMoisture.setMinimum(0);" & vbCrLf)
2040:               myFastString.Add("  sMoisture.setMaximum(100);" & vbCrLf)
2050:

2060:               myFastString.Add("  sMoisture.setValue(zonemoisture[zone]);" & vbCrLf)
2070:
2080:               myFastString.Add("  if (document.getElementById('soilpercent')) document.getElementById('soilpercent').innerHTML=""<b><font size='2' color='black' face='veranda'>""+zonemoisture[zone]+""</font></b>"";" & vbCrLf)
2090:
                End If
2100:           myFastString.Add("  sManual.setMaximum(" & rtiMaxManualDuration & ");" & vbCrLf)
2110:           myFastString.Add("  sManual.setMinimum(0);" & vbCrLf)
2120:           myFastString.Add("  sManual.setValue(zonemanual[zone]);" & vbCrLf)
2130:           myFastString.Add("}" & vbCrLf)

2140:           myFastString.Add("function submitZone(){" & vbCrLf)
2150:           myFastString.Add("  document.HiddenForm.clientinput.value='zone';" & vbCrLf)
2160:           myFastString.Add("  document.HiddenForm.clientvalue.value=zone;" & vbCrLf)
2170:           myFastString.Add("  document.HiddenForm.submit();" & vbCrLf)
2180:           myFastString.Add("}" & vbCrLf)
2190:           myFastString.Add("function selectZone(it){" & vbCrLf)
2200:           myFastString.Add("  var iZone;" & vbCrLf)
2210:           myFastString.Add("  if (loaded) {" & vbCrLf)
2220:           myFastString.Add("    for (iZone=0;iZone<=" & iZoneClientUbound & ";iZone=iZone+1){" & vbCrLf) ' only one cycle !!
2230:           myFastString.Add("      if (isGreen(iZone)){" & vbCrLf)
2240:           myFastString.Add("        if (iZone!=zone) scrollto(iZone);" & vbCrLf)
2250:           myFastString.Add("        break;" & vbCrLf)
2260:           myFastString.Add("}}" & vbCrLf)
2270:           myFastString.Add("  setProgram();" & vbCrLf)
2280:           myFastString.Add("}}" & vbCrLf)

2290:           myFastString.Add("function isGreen(iZone){" & vbCrLf)
2300:           myFastString.Add("      if (document.images['Y'+iZone]){" & vbCrLf) ' may not be loaded yet when called recursively
2310:           myFastString.Add("        var s=document.images['Y'+iZone].src;" & vbCrLf)
2320:           myFastString.Add("        return (s.indexOf(""green"") > 0)}" & vbCrLf)
2330:           myFastString.Add("      else return false;" & vbCrLf)
2340:           myFastString.Add("}" & vbCrLf)

2350:           myFastString.Add("function setRunStop(){" & vbCrLf)
2360:           myFastString.Add("  var sCmd='Run_Zone_';" & vbCrLf)
2370:           myFastString.Add("  if (isGreen(zone)) sCmd='Stop_Zone_';" & vbCrLf)
2380:           myFastString.Add("  if (document.images['zonerun'])document.images['zonerun'].src=""/dalraTo/Buttons/Control_""+sCmd+zonedc[zone]+"".jpg"";" & vbCrLf)
2390:           myFastString.Add("  if (document.images['zonerun']) document.images['zonerun'].alt=sCmd+zonedc[zone];" & vbCrLf)
2400:           myFastString.Add("}" & vbCrLf)

2410:           myFastString.Add("function submitSlider(){" & vbCrLf)
                'Enhancement
2420:           myFastString.Add("  var itimeslot=timeslot(zone);" & vbCrLf)

2430:           myFastString.Add("  var soilmoisture =""soil""+zone;" & vbCrLf)

2440:           myFastString.Add("  if (document.HiddenForm && document.HiddenForm.autotime) document.HiddenForm.autotime.value=zoneauto[zone][itimeslot];" & vbCrLf)
2450:           If rtiVersion <> 0 And rtbDisplaySoilMoisture Then 'intellisoil & landscape
2460:               myFastString.Add("  if (document.HiddenForm && document.HiddenForm.moisture) document.HiddenForm.moisture.value=zonemoisture[zone];" & vbCrLf)
2470:
2480:
                End If
2490:           myFastString.Add("  if (document.HiddenForm && document.HiddenForm.manual)document.HiddenForm.manual.value=zonemanual[zone];" & vbCrLf)
2500:           myFastString.Add("  submitAndClear();" & vbCrLf)
2510:           myFastString.Add("}" & vbCrLf)

2520:           myFastString.Add("function submitAndClear() {" & vbCrLf)
2530:           myFastString.Add("    if (document.HiddenForm) document.HiddenForm.submit();" & vbCrLf)
2540:           myFastString.Add("    if (document.HiddenForm) document.HiddenForm.zone.value='';" & vbCrLf)
2550:           myFastString.Add("    if (document.HiddenForm) document.HiddenForm.clientinput.value='';" & vbCrLf)
2560:           myFastString.Add("}" & vbCrLf)

2570:           myFastString.Add("function submitReDraw(){" & vbCrLf)
2580:           myFastString.Add("  var s1=""redraw(""+zone+"")"";" & vbCrLf)
2590:           myFastString.Add("  setTimeout(s1,1000);" & vbCrLf)
2600:           myFastString.Add("}" & vbCrLf)

2610:           myFastString.Add("function redraw(sZone) {" & vbCrLf)
2620:           myFastString.Add("  if (sZone==zone) {" & vbCrLf)
2630:           myFastString.Add("    submitAndClear();" & vbCrLf)
2640:           myFastString.Add("    if (document.HiddenCalendar) document.HiddenCalendar.submit();" & vbCrLf)
2650:           myFastString.Add("  }" & vbCrLf)
2660:           myFastString.Add("}" & vbCrLf)

2670:           myFastString.Add("function scrollleft() {" & vbCrLf)
2680:           myFastString.Add("  var izone=zone-1;" & vbCrLf)
2690:           myFastString.Add("  if (izone<0) izone=" & iZoneClientUbound & ";" & vbCrLf)
2700:           myFastString.Add("  scrollto(izone);" & vbCrLf)
2710:           myFastString.Add("}" & vbCrLf)

2720:           myFastString.Add("function scrollright() {" & vbCrLf)
2730:           myFastString.Add("  var izone=(zone+1) % " & iZoneClientUbound + 1 & ";" & vbCrLf)
2740:           myFastString.Add("  scrollto(izone);" & vbCrLf)
2750:           myFastString.Add("}" & vbCrLf)
2760:           myFastString.Add("function scrollto(izone) {" & vbCrLf)

2770:           myFastString.Add("  zone=izone;" & vbCrLf)

2780:           myFastString.Add("  if (HiddenNext && HiddenNext.zone) HiddenNext.zone.value=izone;" & vbCrLf)
2790:           myFastString.Add("  var iNextZone = ((izone-(-1*1)) % " & iZoneClientUbound + 1 & ");" & vbCrLf)
2800:           myFastString.Add("  var iPrevZone = zone-1;" & vbCrLf)
2810:           myFastString.Add("  if (iPrevZone<0) iPrevZone=" & iZoneClientUbound & ";" & vbCrLf)
2820:           If rtiVersion = 2 Then
2830:               myFastString.Add("  if (document.images['J0']) document.images['J0'].src=names[iPrevZone];" & vbCrLf)
2840:               myFastString.Add("  if (document.images['K0']) document.images['K0'].src=names[iPrevZone];" & vbCrLf)
2850:
                Else
2860:               myFastString.Add("  if (document.images['I0']) document.images['I0'].src=names[iPrevZone];" & vbCrLf)
2870:
                End If
2880:           myFastString.Add("  if (document.images['I1']) document.images['I1'].src=names[zone];" & vbCrLf)
2890:           If rtiVersion <> 0 Then   'intsellisoil & landscape
                    'display area image 
2900:               myFastString.Add("  if (document.images['A1']) document.images['A1'].src=areanames[zone];" & vbCrLf)
2910:               'Waterflow remove completely, gets cropped by landscape ?
                End If
2920:           If rtiVersion = 2 Then
2930:               myFastString.Add("  if (document.images['J2']) document.images['J2'].src=names[iNextZone];" & vbCrLf)
2940:               myFastString.Add("  if (document.images['K2']) document.images['K2'].src=names[iNextZone];" & vbCrLf)
2950:
                Else
2960:               myFastString.Add("  if (document.images['I2']) document.images['I2'].src=names[iNextZone];" & vbCrLf)
2970:
                End If
2980:           myFastString.Add("  setNext();" & vbCrLf)
2990:           myFastString.Add("  setSliders();" & vbCrLf)
3000:           myFastString.Add("  setRunStop();" & vbCrLf)
3010:           myFastString.Add("  setProgram();" & vbCrLf)
3020:           myFastString.Add("  submitZone();" & vbCrLf)
3030:           myFastString.Add("  submitReDraw();" & vbCrLf)
3040:           myFastString.Add("}" & vbCrLf)

3050:           myFastString.Add("function setProgram(){" & vbCrLf)
3060:           myFastString.Add("  var itimeslot=timeslot(zone);" & vbCrLf)
3070:           myFastString.Add("  if (document.getElementById('program')) document.getElementById('program').innerHTML=""<b><font size='4' color='white'>Auto Program # ""+(itimeslot+1)+""</font></b>"";" & vbCrLf)
3080:           myFastString.Add("}" & vbCrLf)

3090:           myFastString.Add("function sendCommand(command) {" & vbCrLf)
3100:           myFastString.Add("  if (document.HiddenForm && document.HiddenForm.zone)document.HiddenForm.zone.value=zone;" & vbCrLf)
3110:           myFastString.Add("  if (document.HiddenForm && document.HiddenForm.clientinput) document.HiddenForm.clientinput.value='command';" & vbCrLf)
3120:           myFastString.Add("  if (document.HiddenForm && document.HiddenForm.clientvalue) document.HiddenForm.clientvalue.value=command;" & vbCrLf)
3130:           myFastString.Add("  if (document.HiddenForm) document.HiddenForm.submit();" & vbCrLf)
3140:           myFastString.Add("}" & vbCrLf)

3150:           myFastString.Add("</SCRIPT>")
3160:           myFastString.Add(TouchZone(iServerCurrentZone, oRequest))

3170:           myFastString.Add("<SCRIPT LANGUAGE=""JavaScript"">")
3180:           myFastString.Add("  loaded=true;" & vbCrLf)
3190:           myFastString.Add("</SCRIPT>")

3200:           myFastString.Add("</form></small></center>")
3210:           myFastString.Add("</body></html>")

                ' Read while the buffer is still alive. Nothing is added after TouchZone's markup
                ' and the closing tags.
                s = myFastString.Value

                ' The End Using that follows disposes the buffer as well; s keeps the text taken
                ' on the line above.
                myFastString.Dispose()
            End Using
            ' Assigned after the Using block, so the return value comes from the local copy rather
            ' than from the disposed buffer.
            FormatScreen = s
        Catch ex As Exception
3230:       hsWritelogEx("dalraTo", "Touch FormatScreen", ex.Message)
            ' Any failure returns an empty page rather than partial markup, because the buffer's
            ' content is dropped. Only the exception message is logged, under "Touch
            ' FormatScreen".
            FormatScreen = ""
        End Try
    End Function
#End Region
End Module
