' Builds the HTML and inline JavaScript for one zone's touch-screen page as a single string. It
' runs top to bottom in a fixed order. First it works out the next-scheduled-zone text and the
' current zone's time slot, run list and program text. Then it appends, in order, the header with
' scroll arrows, a three-frame picture strip, the auto, manual and moisture sliders, the skip,
' pause and run buttons, a remaining-time or inhibit status box, the calendar iframe, and the
' selected and next-zone boxes. Along the way it reads shared runtime arrays and records page
' state (skip, pause and running flags, the prior zone, inhibit count, notification text,
' next-zone timing) in module-level variables. The generated script expects the enclosing page to
' define zone, zoneauto, zonemanual, zonemoisture, durationFactor, loaded, timeslot(),
' submitSlider() and HiddenForm.
Imports System.Collections.Generic
Imports System.Runtime.CompilerServices
Imports MCSSQLite3Library.MSSQLite3


Partial Module TouchASP
  ''' <summary>
  ''' Returns the page fragment for iCurrentZone, and oRequest is only handed on to FormatRunList.
  ''' Every step sits inside one Try, so any exception is logged and the caller gets an empty
  ''' string, never partial markup.
  ''' </summary>
  Public Function TouchZone(ByVal iCurrentZone As Int16, ByVal oRequest As Object) As String
    Dim errline As Integer = 20
    Dim bZoneInUse(RTData.rtiZoneUbound) As Boolean
    Dim dZoneTime As DateTime
    Dim iArea, iTimeSlot, iNextSlot As Int16
    Dim iDeviceIndex As Integer
    Dim iScrollLeft, iScrollRight As Int16
    Dim idx, iSensor, iZone, iFrameZone, iZoneframe As Int16
    Dim iz As Int16
    Dim sn As Int16
    Dim sSize As String
    Dim sProgram() As String
    Dim sArea, sControl, sNextZone, sOtherText, sNextScheduledZoneName, sRemainingTimeText, sRemaining As String
    Dim sSelectedZoneName As String
    Dim strRunList As String
    Dim sb As FastString
    Dim listmarkup As List(Of String)
    Dim st2 As String
    Try
      errline = 30
      sRemaining = ""
      errline = 40
      ' A negative next-scheduled index means no zone is scheduled, so both display strings get
      ' placeholders instead of indexing the zone arrays with -1.
      If RTData.rtiNextScheduledZone < 0 Then
        errline = 50
        sNextScheduledZoneName = "Unknown"
        errline = 60
        ' A non-breaking space rather than an empty string keeps the nextzone2 cell holding
        ' visible content when there is no next zone.
        sNextZone = "&nbsp;"
        errline = 70
      Else
        errline = 80
        ' Stores the index in the module-level iNextScheduledZone, and iz is a short local copy
        ' used to index the per-zone arrays below.
        iNextScheduledZone = RTData.rtiNextScheduledZone
        errline = 90
        iz = iNextScheduledZone
        errline = 100
        dZoneTime = GlobalData.dZoneAutoTime(iz)
        errline = 110
        ' DeviceExists is treated as returning a non-negative index when the zone's device code is
        ' found, and anything at or below -1 falls back to the "Unknown" name.
        iDeviceIndex = GlobalData.hs.DeviceExists(RTData.rtsZoneDeviceCode(iz))
        errline = 120
        If iDeviceIndex > -1 Then
          Dim odev As Object
          odev = GlobalData.hs.GetDevice(iDeviceIndex)
          ' The HS3 flag chooses how the name is read: through oHS.Device_Name, or through the
          ' late-bound name property of the device object, which is resolved at run time because
          ' odev is declared As Object.
          If GlobalData.HS3 Then
            sNextScheduledZoneName = GlobalData.oHS.Device_Name(odev)
          Else
            sNextScheduledZoneName = odev.name
          End If
          errline = 140
        Else
          errline = 150
          sNextScheduledZoneName = "Unknown"
          errline = 160
        End If
        errline = 170
        ' The displayed device code and a non-breaking space are prefixed in both branches, so
        ' even an unknown device shows its code. The combined text is cut to 35 characters when it
        ' is written into the next-zone box.
        sNextScheduledZoneName = DisplayDC(RTData.rtsZoneDeviceCode(iz)) + "&nbsp;" + sNextScheduledZoneName
        errline = 180
        ' With the manual flag False, FormatDate describes the next zone's automatic start, and
        ' SeasonalTime turns that array into the text shown under the next zone's name.
        sProgram = FormatDate(dZoneTime, iz, False)
        errline = 190
        sNextZone = SeasonalTime(sProgram)
        errline = 200
      End If

      errline = 210
      iArea = RTData.rtiZoneArea(iCurrentZone)
      errline = 220
      ' Area numbers outside 0 to 7 are treated as area 0, so LastValidTimeSlot always gets an
      ' index in range. For example, area 9 or -1 both become 0.
      If iArea < 0 Or iArea > 7 Then
        errline = 230
        iArea = 0
        errline = 240
      End If
      errline = 250
      ' This time slot picks the column of rtiZoneDurationMonth used for the auto minutes and for
      ' the program number shown further down.
      iTimeSlot = Rain8Module.LastValidTimeSlot(iArea)
      errline = 260
      ' sProgram is reused here. The next zone's program was already turned into sNextZone above,
      ' so overwriting it is safe. This value, built with the current zone's manual-enable flag,
      ' feeds the Selected Zone box near the end.
      sProgram = FormatDate(GlobalData.dZoneAutoTime(iCurrentZone), iCurrentZone, RTData.rtbZoneManualEnable(iCurrentZone))
      errline = 270
      ' The run list is built before any markup, and its result is later used as the image source
      ' of the hover picture behind the Auto Program label.
      strRunList = MakeRunlist(FormatRunList(True, oRequest))
      ' The Using block disposes the FastString even when an exception jumps to the Catch, and sb
      ' is only a second reference to the same builder.
      Using oFastString As New FastString()
      sb = oFastString

      errline = 290

      ' Kiosk mode moves the outer div by offsets read from dalraTo.ini, defaulting to left -10
      ' and top 10. The setting text is inserted into the style attribute as it stands, with no
      ' unit added.
      If Not bKiosk Then
        errline = 300
        sb.Add("<div style='position: absolute; width: 800; height: 600;'><table border='0' cellpadding='0' cellspacing='0' width='800'>")
        errline = 310
      Else
        errline = 320
        sb.Add("<div style='position: absolute; left: " + GlobalData.hs.GetIniSetting("Homeseer Devices", "KioskLeft", "-10", "dalraTo.ini") + "; top: " + GlobalData.hs.GetIniSetting("Homeseer Devices", "KioskTop", "10", "dalraTo.ini") + "; width: 800; height: 600;'><table border='0' cellpadding='0' cellspacing='0' width='800'>")
        errline = 330
      End If

      errline = 340
      sb.Add("  <div style='position: absolute; width: 800;'>")
      errline = 350
      sb.Add("  <td align='center'><table border='0' cellpadding='0' cellspacing='0' width='800'>")
      errline = 360

      sb.Add("    <td>&nbsp;&nbsp;</td>")
      errline = 370
      sb.Add("    <td align='right' valign='top'>")
      errline = 380
      sb.Add("      <a href='javascript:touchRefresh.submit()'><img alt='Refresh' border='0' height='24' src='/dalraTo/Buttons/Refresh.jpg'></a><br>")
      errline = 390

      ' The strip of three frames starts from iStartZone, mapped to the client-side index iZone.
      ' The right arrow and the frame loop both advance from that same starting value.
      iZone = iZoneMapFromServer(iStartZone)
      errline = 400
      ' Only version 2 uses ScrollTouchArrowLeft, fed with the mapped zone for iZone and the one
      ' two places on, wrapping at iZoneClientUbound + 1. For example, with iZoneClientUbound = 5
      ' and iZone = 4, (4 + 2) Mod 6 gives 0. Other versions get a plain scrollleft link.
      If RTData.rtiVersion = 2 Then
        errline = 410
        iScrollLeft = iZoneMapFromClient(iZone)
        errline = 420
        iScrollRight = iZoneMapFromClient((iZone + 2) Mod (iZoneClientUbound + 1))
        errline = 430
        sb.Add(ScrollTouchArrowLeft(iScrollLeft, iScrollRight))
        errline = 440
      Else
        errline = 450
        sb.Add("  <a href='javascript:scrollleft()'><img border='0' src='/dalraTo/Buttons/Prev.jpg' width='40'></a>")
        errline = 460
      End If
      errline = 470
      sb.Add("     </td>")
      errline = 480
      sb.Add("    <td align='center' valign='center'><Table class='picborder' cellpadding='0' cellspacing='0'>")
      errline = 490
      ' Frame 0 is the clock and frame 2 the measurements, both only in version 2, and frame 1 is
      ' always the selected zone picture. In versions 0 and 1, frames 0 and 2 instead get a plain
      ' zone picture from the block after the If chain. In any other version, frames 0 and 2 add
      ' nothing.
      For iZoneframe = 0 To 2
        errline = 500
        iFrameZone = iZoneMapFromClient(iZone)
        errline = 510

        ' iArea is overwritten for each frame's zone. The clamped value from above has already
        ' been used for iTimeSlot, and this per-frame value is not clamped, only checked for >= 0
        ' in frame 1.
        iArea = RTData.rtiZoneArea(iFrameZone)
        errline = 520
        ' sOtherText is empty while the frames are built and is appended inside table tags. It is
        ' reused further down for button labels.
        sOtherText = ""
        errline = 530
        If iZoneframe = 0 Then
          errline = 540
          If RTData.rtiVersion = 2 Then
            errline = 550
            sb.Add("        <td align='center' valign='center' colspan='1'>")
            errline = 560
            sb.Add("           <table  width='210' height='150' border='0'" + sOtherText + " frame='box'><td align='center'>")
            errline = 570
            sb.Add("              <script type=""text/javascript"">")
            errline = 580
            sb.Add("              var clocksize;")
            errline = 590
            sb.Add("              clocksize='150';")
            ' document.write inserts the clock object while the page is being parsed, so this
            ' script only has effect when it runs during the initial page load.
            sb.Add("document.write('<object width=""150"" height=""150"" id=""xorAnalogClock"" data=""/dalraTo/xorAnalogClock.swf"" type=""application/x-shockwave-flash"" style=""visibility: visible;""><param name=""scale"" value=""noscale""><param name=""wmode"" value=""transparent""><param name=""flashvars"" value=""clockSkin=/dalraTo/skin020.png&amp;arrowSkin=1&amp;arrowColor=666666""></object>');")
            errline = 660
            sb.Add("              </script>" + vbCrLf)
            errline = 670
            sb.Add("           </td></table>")
            errline = 680
            sb.Add("        </td>")
            errline = 690
          End If
          errline = 700
        ElseIf iZoneframe = 1 Then
          errline = 710
          sb.Add("    <td><table width='200' height='150' border='0'" + sOtherText + " frame='box'>")
          errline = 720
          sb.Add("      <td align='center'>")
          errline = 730
          sb.Add("        <div id='pic'><a class='p1' href='#' title='Selected Zone'>")
          errline = 740
          ' The picture file name comes from sButtonPath plus "Z" and the frame's zone number, so
          ' zone 3 loads Z3.jpg.
          sb.Add("          <img name='I" + CStr(iZoneframe) + "'src='" + sButtonPath + "Z" + CStr(iFrameZone) + ".jpg' alt='Selected Zone' width='200' height='150' title='Selected Zone' />")

          errline = 750
          If iArea >= 0 Then
            errline = 760
            sArea = CStr(iArea)
            errline = 770
            ' An area whose name is a key in PictureDictionary gets the "large" class on its
            ' overlay picture. Any other area, or a negative area, gets "small", and a negative
            ' area also falls back to picture A0.
            If GlobalData.PictureDictionary.ContainsKey(GlobalData.gAreaName(iArea)) Then
              errline = 780
              sSize = "large"
              errline = 790
            Else
              errline = 800
              sSize = "small"
              errline = 810
            End If
            errline = 820
          Else
            errline = 830
            sSize = "small"
            errline = 840
            sArea = "0"
            errline = 850

          End If
          errline = 860
          ' The area overlay picture is skipped in version 0, where frame 1 shows only the zone
          ' picture.
          If Not RTData.rtiVersion = 0 Then
            errline = 870
            sb.Add("          <img name='A" + CStr(iZoneframe) + "'src='" + sButtonPath + "A" + sArea + ".jpg' alt='Selected Area' width='200' height='150' class='" + sSize + "' title='Selected Area' />")
            errline = 880
          End If
          errline = 890
          sb.Add("    </a></div></td></table></td>")
          errline = 900
        ElseIf iZoneframe = 2 Then
          errline = 910
          If RTData.rtiVersion = 2 Then
            errline = 920
            sb.Add("      <td align='Center'><Table width = '210' cellpadding='0' border='0' cellspacing='0'>")
            errline = 930
            sb.Add("      <td colspan='2' align='center'><b><font size='3' color='white'>Measurements<br><small>&nbsp;</small></font></b></td>")
            errline = 940
            sb.Add("      </tr><tr>")
            errline = 950
            ' sn counts the sensors actually written and is also the index read from
            ' gUserSensorIndex, while idx limits the loop to six passes. A sensor number of zero
            ' or less is not shown, and sensor numbers are 1-based, as the iSensor - 1 indexes
            ' show.
            sn = 0
            errline = 960
            For idx = 0 To 5
              errline = 970
              iSensor = GlobalData.gUserSensorIndex(sn)
              errline = 980
              If iSensor > 0 Then
                errline = 990
                sb.Add("          <td><Table cellpadding='0' border='0' cellspacing='0'>")
                errline = 1000
                sb.Add("            <td align='center' valign='center'><table align='center' width='84' height='20'  background='/dalraTo/Buttons/Oval.png' cellpadding='0' border='0' cellspacing='0'>")
                ' The popup address is built from "Calendar", the encoded house-code-plus-sensor
                ' device and "_A". It is passed to Common.RegisterURL before the link that opens
                ' it is written.
                st2 = "Calendar" + Rain8Module.EncodeDevice(RTData.rtsHouseCode + CStr(iSensor)) + "_A"
                Common.RegisterURL(st2)
                errline = 1010
                sb.Add("              <td align='center'><a href=""javascript:popupA('/" + st2 + "');"">")
                errline = 1020
                ' The current device value is stored in gUserSensorLast(sn), so the displayed
                ' reading is also recorded in shared data as a side effect of drawing the page.
                GlobalData.gUserSensorLast(sn) = GlobalData.hs.DeviceValue(RTData.rtsHouseCode + CStr(iSensor))
                errline = 1030
                ' Raw values are divided by 100 and rounded to the sensor's MeasurementRound
                ' places before the suffix is added. For example, 2346 with one place shows 23.5.
                ' The div ids sensor0, sensor1 and so on follow the shown order, not the sensor
                ' number.
                sb.Add("                  <div id='sensor" + CStr(sn) + "'><font size='2' color='white'><b>" + CStr(System.Math.Round(GlobalData.gUserSensorLast(sn) / 100.0F, MeasurementRound(iSensor - 1))) + MeasurementSuffix(iSensor - 1) + "</b></font></div></a></td>")
                errline = 1040
                sb.Add("            </table></td>")

                errline = 1050
                sb.Add("            </tr><tr>")
                errline = 1060
                sb.Add("            <td class='sensorLabel'>" + GlobalData.gUserSensorName(iSensor - 1) + "</td>")
                errline = 1070
                sb.Add("          </table></td>")
                errline = 1080
                ' A row break after the second and fourth shown sensors lays the measurements out
                ' two per row, at most three rows.
                If sn = 1 Or sn = 3 Then
                  errline = 1090
                  sb.Add("</tr><tr><td><font size='1'><small>&nbsp;</small></font></td></tr><tr>")
                  errline = 1100
                End If
                errline = 1110
                sn = sn + 1
                errline = 1120
              End If
              errline = 1130
            Next idx
            errline = 1140
            sb.Add("        </table></td>")
            errline = 1150
          End If
          errline = 1160
        End If
        errline = 1170
        ' Frame 1 is left out because its picture was already written above, so in versions 0 and
        ' 1 only frames 0 and 2 get this plain picture.
        If (RTData.rtiVersion = 0 Or RTData.rtiVersion = 1) And Not iZoneframe = 1 Then
          errline = 1180
          sb.Add("    <td><table border='0'" + sOtherText + " frame='box'><td align='center'>")
          errline = 1190
          sb.Add("      <img name='I" + CStr(iZoneframe) + "'" + " src='" + sButtonPath + "Z" + CStr(iFrameZone) + ".jpg' width='200'>")

          errline = 1200
          sb.Add("    </td></table></td>")
          errline = 1210
        End If
        errline = 1220
        ' Moves to the next client zone, wrapping to 0 after iZoneClientUbound. With
        ' iZoneClientUbound = 7, zone 7 is followed by 0.
        iZone = (iZone + 1) Mod (iZoneClientUbound + 1)
        errline = 1230
      Next iZoneframe
      errline = 1240
      sb.Add("  </table></td>")
      errline = 1250
      sb.Add("    <td align='left' valign='top'>")
      errline = 1260
      ' The back button's alt text comes from gTouchLeftURL, and clicking it submits the touchBack
      ' form.
      sb.Add("      <a href='javascript:touchBack.submit()'><img alt='" + gTouchLeftURL + "' border='0' width = '20' height='24' src='/dalraTo/Buttons/Back.jpg'></a>")
      errline = 1270
      ' Version 0 has no forward button. A 20-pixel blank image keeps the column the same width as
      ' in the other versions.
      If Not RTData.rtiVersion = 0 Then
        errline = 1280
        sb.Add("      <a href='javascript:touchOther.submit()'><img alt='" + gTouchRightURL + "' border='0' width='20' height='24' src='/dalraTo/Buttons/Fwd.jpg'></a><br>")
        errline = 1290
      Else
        errline = 1300
        sb.Add("<img alt = ' ' src='/dalraTo/Images/Sensors/blank1.gif' width='20'><br>")
        errline = 1310
      End If
      errline = 1320
      If RTData.rtiVersion = 2 Then
        errline = 1330
        ' Uses the same iScrollLeft and iScrollRight worked out before the frame loop, which are
        ' only assigned in the version 2 path that reads them.
        sb.Add(ScrollTouchArrowRight(iScrollLeft, iScrollRight))
        errline = 1340
      Else
        errline = 1350
        sb.Add("  <a href='javascript:scrollright()'><img border='0' src='/dalraTo/Buttons/Next.jpg' width='40'></a>")
        errline = 1360
      End If
      errline = 1370
      sb.Add("    </td>")
      errline = 1380
      sb.Add("    <td>&nbsp;&nbsp;</td>")
      errline = 1390
      sb.Add("  </table></td>")
      errline = 1400
      sb.Add("  </tr><tr>" + vbCrLf)
      errline = 1410
      sb.Add("  <td align='center'>")
      errline = 1420
      sb.Add(TouchLEDRow())

      errline = 1430
      sb.Add("  </td></tr></div><tr><td><font size='1'><small>&nbsp;</small></font></td></tr><tr>" + vbCrLf)
      errline = 1440
      sb.Add("  <td><font size='1'><small>&nbsp;</small></font></td></tr><tr>" + vbCrLf)
      errline = 1450
      sb.Add("  <td><table border='0'  cellpadding='0' cellspacing='0'>")
      errline = 1460
      sb.Add("    <td><table align='center' border='0' cellpadding='0' cellspacing='0'>")
      errline = 1470
      sb.Add("      <td valign='top' align='center'><table border='0' width='266' cellpadding='0' cellspacing='0'>")
      errline = 1480
      ' The time slot is zero-based but shown one-based, so slot 0 is labelled "Auto Program # 1".
      st2 = CStr(iTimeSlot + 1)
      errline = 1490
      sb.Add("        <td colspan='2' valign='top' align='center'><div id='program'><b><font size='4' color='white'>Auto Program # " + st2 + "</font></b></div></td>")
      errline = 1500
      sb.Add("        </tr><tr><td>&nbsp;</td></tr><tr>")
      errline = 1510
      sb.Add("        <td colspan='2' valign='bottom' align='center'><font size='1' color='white'>Scheduled Auto Minutes</font></td></tr><tr>")
      errline = 1520
      ' The stored auto minutes for the current zone in the chosen slot are shown through Limited.
      ' The slider below works in minutes scaled by durationFactor.
      sb.Add("        <td align='right' valign='center'><div id='automins'><b><font <size='2' color='black' face='veranda'> " + Limited(RTData.rtiZoneDurationMonth(iTimeSlot, iCurrentZone)) + "</font></b></div></td>")
      errline = 1530
      sb.Add("        <td valign='bottom' align='Left'>")
      errline = 1540
      sb.Add("          <div class=""slider"" id=""slider-AutoTime"" tabIndex=""1""><input class=""slider-input"" id=""slider-input-AutoTime""/></div>")
      errline = 1550
      sb.Add("          <script type=""text/javascript"">" + vbCrLf)
      errline = 1560
      ' On change, once loaded is true, the slider value is divided by (1 + durationFactor / 100)
      ' and rounded before it is stored. For example, durationFactor 20 and slider 30 store
      ' Math.round(30 / 1.2) = 25. Only the first change fills HiddenForm.zone and schedules
      ' submitSlider two seconds later; later changes in that window update the array without
      ' scheduling again.
      sb.Add("          var sAutoTime = new Slider(document.getElementById(""slider-AutoTime""), document.getElementById(""slider-input-AutoTime""));" + vbCrLf)
      errline = 1570
      sb.Add("          sAutoTime.onchange = function () {" + vbCrLf)
      errline = 1580
      sb.Add("            var itimeslot=timeslot(zone);" + vbCrLf)
      errline = 1590
      sb.Add("            if (loaded) {" + vbCrLf)
      errline = 1600
      sb.Add("              var s=sAutoTime.getValue();" + vbCrLf)
      errline = 1610
      sb.Add("              zoneauto[zone][itimeslot]=Math.round(s/(1+durationFactor/100));" + vbCrLf)
      errline = 1620
      sb.Add("              document.getElementById('automins').innerHTML=""<b><font size='2' color='black' face='veranda'>""+s+""</font></b>"";" + vbCrLf)
      errline = 1630
      sb.Add("              if(document.HiddenForm.zone.value==''){")
      errline = 1640
      sb.Add("                document.HiddenForm.zone.value=zone;" + vbCrLf)
      errline = 1650
      sb.Add("                setTimeout('submitSlider()',2000);" + vbCrLf)
      errline = 1660
      sb.Add("          }}};" + vbCrLf)
      errline = 1670
      sb.Add("          var itimeslot=timeslot(zone);" + vbCrLf)
      errline = 1680
      sb.Add("          sAutoTime.setMinimum(-10);" + vbCrLf)
      errline = 1690
      ' The slider's maximum and the scale image both come from rtiMaxAutoDuration. A maximum of
      ' 60 therefore needs the file Scale_0_60.gif.
      sb.Add("          sAutoTime.setMaximum(" + CStr(RTData.rtiMaxAutoDuration) + ");" + vbCrLf)
      errline = 1700
      ' The initial position applies the inverse of the onchange scaling, so a stored 25 with
      ' durationFactor 20 shows as 30.
      sb.Add("          sAutoTime.setValue(zoneauto[zone][itimeslot]*(1+durationFactor/100));" + vbCrLf)
      errline = 1710
      sb.Add("          </script>" + vbCrLf)
      errline = 1720
      sb.Add("        </td></tr><tr>")
      errline = 1730
      sb.Add("        <td align='right' valign='bottom'><img border='0' src='/dalraTo/Buttons/Blue_Blank.jpg' width='20'></td>")
      errline = 1740
      sb.Add("        <td valign='top' align='Left'><img border='0' src='/dalraTo/Buttons/Scale_0_" + CStr(RTData.rtiMaxAutoDuration) + ".gif' width='200'></td></tr>")
      errline = 1750
      sb.Add("      </table></td>")
      errline = 1760
      sb.Add("      <td valign='top' align='center'><table width='256' cellpadding='0' cellspacing='0'>")
      errline = 1770
      sb.Add("        <td colspan='3' valign='top' align='center'><b><font size='4' color='white'>Manual Program</font></b></td>")
      errline = 1780
      sb.Add("        </tr><tr><td>&nbsp;</td></tr><tr>")
      errline = 1790
      sb.Add("        <td colspan='3' valign='bottom' align='center'>")
      errline = 1800
      sb.Add("          <font size='1' color='white'>Maximum Manual Minutes</font>")
      errline = 1810
      sb.Add("        </td></tr><tr>")
      errline = 1820
      ' The manual maximum for the current zone is shown unscaled, since the manual slider stores
      ' its value as it is.
      sb.Add("        <td align='right' valign='center'><div id='manualmins'><b><font <size='2' color='black' face='veranda'> " + Limited(RTData.rtiZoneManualDuration(iCurrentZone)) + "</font></b></div></td>")
      errline = 1830
      sb.Add("        <td valign='bottom' align='Left' colspan='2'>")
      errline = 1840
      sb.Add("          <div class=""slider"" id=""slider-ManualTime"" tabIndex=""3""><input class=""slider-input"" id=""slider-input-ManualTime""/></div>")
      errline = 1850
      sb.Add("          <script type=""text/javascript"">" + vbCrLf)
      errline = 1860
      ' The manual slider writes its value straight into zonemanual[zone], with no duration
      ' factor. It uses the same first-change submit pattern as the auto slider.
      sb.Add("          var sManual = new Slider(document.getElementById(""slider-ManualTime""), document.getElementById(""slider-input-ManualTime""));" + vbCrLf)
      errline = 1870
      sb.Add("          sManual.onchange = function () {" + vbCrLf)
      errline = 1880
      sb.Add("          if (loaded) {" + vbCrLf)
      errline = 1890
      sb.Add("            var s=sManual.getValue();" + vbCrLf)
      errline = 1900
      sb.Add("            zonemanual[zone]=s;" + vbCrLf)
      errline = 1910
      sb.Add("            document.getElementById('manualmins').innerHTML=""<b><font size='2' color='black' face='veranda'>""+s+""</font></b>"";" + vbCrLf)
      errline = 1920
      sb.Add("            if(document.HiddenForm.zone.value==''){" + vbCrLf)
      errline = 1930
      sb.Add("              document.HiddenForm.zone.value=zone;" + vbCrLf)
      errline = 1940
      sb.Add("              setTimeout('submitSlider()',2000);" + vbCrLf)
      errline = 1950
      sb.Add("           }}};" + vbCrLf)
      errline = 1960
      sb.Add("           sManual.setMinimum(-10);" + vbCrLf)
      errline = 1970
      ' The manual maximum sets both the slider limit and the Scale_0_ image name below, so the
      ' two stay in step.
      sb.Add("           sManual.setMaximum(" + CStr(RTData.rtiMaxManualDuration) + ");" + vbCrLf)
      errline = 1980
      sb.Add("           sManual.setValue(zonemanual[zone]);")
      errline = 1990
      sb.Add("          </script>" + vbCrLf)
      errline = 2000
      sb.Add("        </td></tr><tr>")
      errline = 2010
      sb.Add("        <td align='right' valign='bottom'><img  border='0' src='/dalraTo/Buttons/Blue_Blank.jpg' width='20'></td>")
      errline = 2020
      sb.Add("        <td valign='top' align='left' colspan='2'>")
      errline = 2030
      sb.Add("          <img  border='0' src='/dalraTo/Buttons/Scale_0_" + CStr(RTData.rtiMaxManualDuration) + ".gif' width='200'>")
      errline = 2040
      sb.Add("        </td></tr>")
      errline = 2050
      sb.Add("      </table></td>")
      errline = 2060
      sb.Add("      <td valign='top' align='center'><table border='0' width='277' cellpadding='0' cellspacing='0'>")
      errline = 2070
      ' The third column depends on the version. Version 0 shows a clock here instead of the
      ' strip, other versions show the soil moisture slider when rtbDisplaySoilMoisture is set,
      ' and otherwise the column stays empty.
      If RTData.rtiVersion = 0 Then
        errline = 2080
        sb.Add("        <td align='center' valign='center' colspan='1'>")
        errline = 2090
        sb.Add("           <table  width='277' height='100' border='0'><td align='center'>")
        errline = 2100
        sb.Add("              <script type=""text/javascript"">")
        errline = 2110
        sb.Add("              var clocksize;")
        errline = 2120
        sb.Add("              clocksize='100';")
        errline = 2130
        ' The clock object is built with document.write, using clocksize for its width and height,
        ' so changing clocksize resizes it.
        sb.Add("              document.write('<OBJECT CLASSID=""clsid:D27CDB6E-AE6D-11cf-96B8-444553540000"" CODEBASE=""http://download.macromedia.com/pub/shockwave/cabs/flash/swflash.cab#version=6,0,0,0"" WIDTH=""'+clocksize+'"" HEIGHT=""'+clocksize+'"">');")
        errline = 2140
        sb.Add("              document.write('<PARAM NAME=""movie"" VALUE=""/dalraTo/Buttons/clock2.swf"">');")
        errline = 2150
        sb.Add("              document.write('<PARAM NAME=""quality"" VALUE=""high"">');")
        errline = 2160
        sb.Add("              document.write('<PARAM NAME=""wmode"" VALUE=""transparent"">');")
        errline = 2170
        sb.Add("              document.write('<PARAM NAME=""menu"" VALUE=""false"">');")
        errline = 2180
        sb.Add("              document.write('</OBJECT>');")
        errline = 2190
        sb.Add("              </script>" + vbCrLf)
        errline = 2200
        sb.Add("           </td></table>")
        errline = 2210
        sb.Add("        </td>")
        errline = 2220
      Else
        errline = 2230
        If RTData.rtbDisplaySoilMoisture Then
          errline = 2240
          sb.Add("        <td colspan='2' valign='top' align='center'><b><font size='4' color='white'>Current Status</font></b></td>")
          errline = 2250
          sb.Add("        </tr><tr><td>&nbsp;</td></tr><tr>")
          errline = 2260
          sb.Add("        <td colspan='2' valign='bottom' align='center'>")
          errline = 2270
          sb.Add("          <font size='1' color='white'>Current Soil Moisture Percentage</font>")
          errline = 2280
          sb.Add("        </td></tr><tr>")
          errline = 2290
          ' The calculated moisture level is treated as a fraction and shown as a whole
          ' percentage. For example, 0.374 becomes 37.
          sb.Add("        <td align='right' width='30' valign='center'><div id='soilpercent'><b><font <size='2' color='black' face='veranda'> " + Limited(System.Math.Round(RTData.rtnZoneCalculatedMoistureLevel(iCurrentZone) * 100)) + "</font></b></div></td>")
          errline = 2300
          sb.Add("        <td valign='bottom' align='left'>")
          errline = 2310
          sb.Add("          <div class=""slider"" id=""slider-Moisture"" tabIndex=""2""><input class=""slider-input"" id=""slider-input-Moisture""/></div>")
          errline = 2320
          sb.Add("          <script type=""text/javascript"">")
          errline = 2330
          ' The moisture slider runs from -10 to 100 and stores its value in zonemoisture[zone]
          ' once loaded is true.
          sb.Add("          var sMoisture = new Slider(document.getElementById(""slider-Moisture""), document.getElementById(""slider-input-Moisture""));" + vbCrLf)
          errline = 2340
          sb.Add("          sMoisture.onchange = function () {" + vbCrLf)
          errline = 2350
          sb.Add("          if (loaded) {" + vbCrLf)
          errline = 2360
          sb.Add("            var s=sMoisture.getValue();" + vbCrLf)
          errline = 2370
          sb.Add("            zonemoisture[zone]=s;" + vbCrLf)
          errline = 2380
          errline = 2390
          sb.Add("            var sText= s+'';" + vbCrLf)
          errline = 2400
          sb.Add("            var soilMoisture=""soil""+zone;" + vbCrLf)
          errline = 2410
          ' The percentage text is left-padded with non-breaking spaces so one- and two-digit
          ' values line up. "5" gets three spaces, "42" one, and "100" none.
          sb.Add("            if (sText.length==1){sText=""&nbsp;&nbsp;&nbsp;""+s;}" + vbCrLf)
          errline = 2420
          sb.Add("            else if (sText.length==2){sText=""&nbsp;""+s;}" + vbCrLf)
          errline = 2430
          sb.Add("            document.getElementById('soilpercent').innerHTML=""<b><font size='2' color='black' face='veranda'>""+sText+""</font></b>"";")
          errline = 2440
          ' The value is copied into the HiddenNext form's field named soil plus the zone number,
          ' but only when that form and field exist on the page.
          sb.Add("            if (document.HiddenNext && document.HiddenNext.elements[soilMoisture])  {" + vbCrLf)
          errline = 2450
          sb.Add("                document.HiddenNext.elements[soilMoisture].value = zonemoisture[zone];}" + vbCrLf)
          errline = 2460
          sb.Add("            if(document.HiddenForm.zone.value==''){")
          errline = 2470
          sb.Add("            document.HiddenForm.zone.value=zone;" + vbCrLf)
          errline = 2480
          sb.Add("            setTimeout('submitSlider()',2000);" + vbCrLf)
          errline = 2490
          sb.Add("          }}};" + vbCrLf)
          errline = 2500
          sb.Add("          sMoisture.setMinimum(-10);" + vbCrLf)
          errline = 2510
          sb.Add("          sMoisture.setMaximum(100);" + vbCrLf)
          errline = 2520
          errline = 2530
          sb.Add("          sMoisture.setValue(zonemoisture[zone]);" + vbCrLf)
          errline = 2540
          sb.Add("          </script>" + vbCrLf)
          errline = 2550
          sb.Add("        </td></tr><tr>")
          errline = 2560
          sb.Add("        <td width='30' align='right' valign='bottom'><img border='0' src='/dalraTo/Buttons/Blue_Blank.jpg' width='20'></td>")
          errline = 2570
          sb.Add("        <td valign='top' align='left'><img  border='0' src='/dalraTo/Buttons/Scale_0_100.gif' width='200'></td></tr>")
          errline = 2580
        End If
        errline = 2590
      End If
      errline = 2600
      sb.Add("      </table></td>")
      errline = 2610
      sb.Add("    </table></td>")
      errline = 2620
      sb.Add("  </table></td>")

      errline = 2630
      sb.Add("  </tr><tr>")
      errline = 2640
      sb.Add("  <td>&nbsp;</td></tr><tr>")
      errline = 2650
      sb.Add("  <td><table width='800' cellpadding='0' border='0' cellspacing='0'>")
      errline = 2660
      sb.Add("    <td align='center'><table width='533' cellpadding='0' border='0' cellspacing='0'>")
      errline = 2670
      sb.Add("      <td>&nbsp;&nbsp;&nbsp;&nbsp;")
      errline = 2680
      ' The image's onLoad runs selectZone once the image has loaded, which gives the page a hook
      ' that fires after this markup is in place.
      sb.Add("      <img onLoad=javascript:selectZone(this) name='eventTrigger' src='/dalraTo/Buttons/Blank0.gif' width='1'></td>")
      errline = 2690
      iEventToggle = 0
      errline = 2700
      sb.Add("      <td align='center'><Table cellpadding='0' border='0' cellspacing='0'>")
      errline = 2710
      ' Device 92 on the house code being on means tomorrow is already skipped, so the button
      ' offers "Allow Tomorrow". bSkipped records the state shown. Each button's alt text is the
      ' command sendCommand sends, and MakeTouchControl builds the image from the same label.
      If GlobalData.hs.isOn(RTData.rtsHouseCode + CStr(92)) Then
        errline = 2720
        sOtherText = "Allow Tomorrow"
        errline = 2730
        bSkipped = True
        errline = 2740
      Else
        errline = 2750
        sOtherText = "Skip Tomorrow"
        errline = 2760
        bSkipped = False
        errline = 2770
      End If
      errline = 2780
      sb.Add("        <td valign='center' align='center'><a href=""javascript:sendCommand(document.images['all0'].alt)""><img  name='all0' alt='" + sOtherText + "' border='0' src='" + MakeTouchControl(sOtherText) + "'></a></td>")
      errline = 2790
      ' Device 26 being on means the program is paused, so the button offers "Resume Program" and
      ' bPaused is set. Otherwise it offers "Pause Program".
      If GlobalData.hs.isOn(RTData.rtsHouseCode + CStr(26)) Then
        errline = 2800
        sOtherText = "Resume Program"
        errline = 2810
        bPaused = True
        errline = 2820
      Else
        errline = 2830
        sOtherText = "Pause Program"
        errline = 2840
        bPaused = False
        errline = 2850
      End If
      errline = 2860
      sb.Add("        <td>&nbsp;&nbsp;&nbsp;&nbsp;</td>")
      errline = 2870
      sb.Add("        <td valign='center' align='center'><a href=""javascript:sendCommand(document.images['all1'].alt)""><img  name='all1' alt='" + sOtherText + "' border='0' src='" + MakeTouchControl(sOtherText) + "'></a></td>")
      errline = 2880
      ' When the zone's device is on, the button stops the zone, and otherwise it runs it. The
      ' image shows the readable label, but the alt text sent as the command is sControl, built
      ' from the encoded device code.
      If GlobalData.hs.isOn(RTData.rtsZoneDeviceCode(iCurrentZone)) Then
        errline = 2890
        sControl = "Stop_Zone_" + Rain8Module.EncodeDevice(RTData.rtsZoneDeviceCode(iCurrentZone))
        errline = 2900
        sOtherText = "Stop Zone " + RTData.rtsZoneDeviceCode(iCurrentZone)
        errline = 2910
        bRunning = True
        errline = 2920
      Else
        errline = 2930
        sControl = "Run_Zone_" + Rain8Module.EncodeDevice(RTData.rtsZoneDeviceCode(iCurrentZone))
        errline = 2940
        sOtherText = "Run Zone " + RTData.rtsZoneDeviceCode(iCurrentZone)
        errline = 2950
        bRunning = False
        errline = 2960
      End If
      errline = 2970
      ' iPriorZone records which zone this page was drawn for.
      iPriorZone = iCurrentZone
      errline = 2980
      sb.Add("        <td>&nbsp;&nbsp;&nbsp;&nbsp;</td>")
      errline = 2990
      sb.Add("        <td valign='center' align='center'><a href=""javascript:sendCommand(document.images['zonerun'].alt)""><img  name='zonerun' alt='" + sControl + "' border='0' src='" + MakeTouchControl(sOtherText) + "'></a>")
      errline = 3000
      sb.Add("      </table></td>")
      errline = 3010
      sb.Add("    </table><td align='center'><table width='267' cellpadding='0' border='0' cellspacing='0'>")
      errline = 3020
      sb.Add("      <td align='center'><Table cellpadding='0' border='0' cellspacing='0'>")
      errline = 3030
      sb.Add("        <td valign='center' align='center'><div id='inhibitlist'><table background='/dalraTo/Buttons/SmallWindow.png' width='200' height='46' cellspacing='0' cellpadding='0' border='0'>")
      errline = 3040
      sb.Add("          <td><img alt = ' ' src='/dalraTo/Images/Sensors/blank1.gif' height='4'></td>")
      errline = 3050
      ' Index 8 is one past the 0 to 7 area range used above. A value of zero shows inhibit
      ' status, and any other value shows the remaining-time text.
      iAreaMinutesRemaining = RTData.rtiAreaMinutesRemaining(8)
      errline = 3060
      If iAreaMinutesRemaining = 0 Then
        errline = 3070
        ' The inhibit count picks the wording: zero gives "No Active Zones", one gives the
        ' singular, and more give the plural. The plain text is kept in sPriorNotification before
        ' it is wrapped in link markup.
        listmarkup = ActiveInhibitsCollection(-1)
        errline = 3080
        iPriorInhibitCount = listmarkup.Count
        errline = 3090
        If iPriorInhibitCount = 0 Then
          errline = 3100
          sRemainingTimeText = "No Active Zones"
          errline = 3110
          sPriorNotification = sRemainingTimeText
          errline = 3120
          sRemainingTimeText = "<a class='p4' href='#' title='Inhibits'>" + sRemainingTimeText + "</a>"
          errline = 3130
        Else
          errline = 3140
          If iPriorInhibitCount = 1 Then
            errline = 3150
            sRemainingTimeText = "1 Inhibit Now Active"
            errline = 3160
          Else
            errline = 3170
            sRemainingTimeText = CStr(iPriorInhibitCount) + " Inhibits Now Active"
            errline = 3180
          End If
          errline = 3190
          ' MakeInhibitList turns the inhibit entries into the image source shown when the inhibit
          ' link is hovered.
          sInhibitList = MakeInhibitList(listmarkup)
          errline = 3200
          sPriorNotification = sRemainingTimeText
          errline = 3210
          sRemainingTimeText = "<a class='p4' href=""#"" title='Inhibits'>" + sRemainingTimeText + "<img style='border:3px solid white' name='inhibitlistjpg' src='" + sInhibitList + "' class='large' title='Inhibits' /></a>"
          errline = 3220
        End If
        errline = 3230
        ' The list is released once its count and picture source have been taken.
        listmarkup = Nothing
        errline = 3240
      Else
        errline = 3250
        ' While minutes remain, sPriorNotification is cleared and a "Time Remaining" heading
        ' appears above the text.
        sPriorNotification = ""
        errline = 3260
        sRemaining = "Time&nbsp;Remaining"
        errline = 3270
        ' The text shows the current zone's displayed code with iZoneMinutesRemaining, then the
        ' site minutes that Common.RemainingMinutes2 reports for device 53 on the house code.
        sRemainingTimeText = "<a class='p4' href='#' title='Inhibits'>" + DisplayDC(RTData.rtsZoneDeviceCode(iCurrentZone)) + ":&nbsp;" + CStr(iZoneMinutesRemaining) & "&nbsp;min&nbsp;&nbsp;&nbsp;Site:&nbsp;" + CStr(Common.RemainingMinutes2(RTData.rtsHouseCode + CStr(53), "")) + "&nbsp;min</a>"
        errline = 3280
      End If
      errline = 3290
      sb.Add("          </tr><tr><td><font color='white' size='2'><center><b><div id='remaining1'>" + sRemaining + "</div></center></b></td>")
      errline = 3300
      sb.Add("          </tr><tr><td><font color='white' size='1'><center><b><div id='remaining2'>" + sRemainingTimeText + "</div></b></center></font></td>")
      errline = 3310
      sb.Add("          </tr><tr><td><img alt = ' ' src='/dalraTo/Images/Sensors/blank1.gif' height='5'></td>")
      errline = 3320
      sb.Add("        </table></div></td>")
      errline = 3330
      sb.Add("      </table>")
      errline = 3340
      sb.Add("    </td>")
      errline = 3350
      sb.Add("    </table></td>")
      errline = 3360
      sb.Add("  </table></td>")

      errline = 3370
      sb.Add("  </tr><tr>")
      errline = 3380
      sb.Add("  <td ><table border='0' align='center'  cellpadding='0' cellspacing='0'>")
      errline = 3390
      sb.Add("    <td valign='top' align='left'>")
      errline = 3400
      ' A stand-alone parent or HS3 loads the calendar frame through the /touch address with frame
      ' and Page in the query. Otherwise it goes through the dalraTo.asp page.
      If RTData.rtbParentIsStandAlone Or GlobalData.HS3 Then
        errline = 3410
        errline = 3411
        sb.Add("  <IFRAME name='touchcalendar' width='533' height='220' scrolling='no' frameborder='0' src='/touch?frame=touchcalendar&Page=touch'><input type='hidden' name='Page' value='touch'><input type='hidden' name='Frame' value='touchcalendar'></IFRAME>")
      Else
        errline = 3430
        sb.Add("  <IFRAME name='touchcalendar' width='533' height='220' scrolling='no' frameborder='0' src='/dalraTo/dalraTo.asp?Page=touch&frame=touchcalendar'></IFRAME>")
        errline = 3440
      End If
      errline = 3450
      sb.Add("    </td>")
      errline = 3460
      sb.Add("    <td valign='top' align='center'>")
      errline = 3470
      sb.Add("      <table align='center' valign='top' border = '0' frame='box'>")
      errline = 3480
      sb.Add("        <td>&nbsp;</td></tr><tr>")
      errline = 3490
      sb.Add("        <td valign='top' align='center'><b><font size='4' color='white'>Next Scheduled</font></b></td>")
      errline = 3500
      sb.Add("        </tr><tr><td>&nbsp;</td>")
      errline = 3510
      sb.Add("        </tr><tr>")
      errline = 3520
      sb.Add("        <td  valign='center' align='Center'>")
      errline = 3530
      sb.Add("          <table background='/dalraTo/Buttons/Window.png' width='250' height='75' cellspacing='0' cellpadding='0' border='0'>")
      errline = 3540
      sb.Add("            <td align='left'>&nbsp;</td></tr><tr><td><font color='white' size='2'><b><center>Selected Zone</center></b></font></td>")
      errline = 3550
      ' The selected zone's name is looked up the same way as the next zone's name, with "Unknown"
      ' when the device code is not found.
      iDeviceIndex = GlobalData.hs.DeviceExists(RTData.rtsZoneDeviceCode(iCurrentZone))
      errline = 3560
      If iDeviceIndex > -1 Then
        Dim odev As Object

        odev = GlobalData.hs.GetDevice(iDeviceIndex)
        If GlobalData.HS3 Then
          sSelectedZoneName = GlobalData.oHS.Device_Name(odev)
        Else
          sSelectedZoneName = odev.name
        End If
        errline = 3580
      Else
        errline = 3590
        sSelectedZoneName = "Unknown"
        errline = 3600
      End If
      errline = 3610
      sb.Add("            </tr><tr><td><font color='white' size='1'><b><div id='nextstart1'>&nbsp;&nbsp;&nbsp;&nbsp;" + DisplayDC(RTData.rtsZoneDeviceCode(iCurrentZone)) + "&nbsp;" + sSelectedZoneName + "</div></b></font></td>")
      errline = 3620
      ' This is the current zone's program text built from sProgram before the markup started, not
      ' the next zone's.
      sb.Add("            </tr><tr><td><font color='white' size='1'><b><div id='nextstart2'>&nbsp;&nbsp;&nbsp;&nbsp;" + SeasonalTime(sProgram) + "</div></b></font></td>")
      errline = 3630
      sb.Add("            </tr><tr><td>&nbsp;</td>")
      errline = 3640
      sb.Add("          </table></td></tr><tr>")
      errline = 3650
      ' The next zone's duration and start time are kept in module-level variables. They are not
      ' part of the markup built here.
      iNextScheduledZone = RTData.rtiNextScheduledZone
      errline = 3660
      If RTData.rtiNextScheduledZone >= 0 Then
        errline = 3670
        ' The duration uses the time slot of the next scheduled zone's own area, or slot 0 for a
        ' zone outside areas 0 to 7, as the status poll does.
        iNextSlot = RTData.rtiZoneArea(RTData.rtiNextScheduledZone)
        If iNextSlot >= 0 And iNextSlot <= 7 Then
          iNextSlot = Rain8Module.LastValidTimeSlot(iNextSlot)
        Else
          iNextSlot = 0
        End If
        ' For example, if the next zone is 5 and sits in area 2, and area 2's last valid slot is
        ' 1, this reads rtiZoneDurationMonth(1, 5).
        iNextZoneDuration = RTData.rtiZoneDurationMonth(iNextSlot, RTData.rtiNextScheduledZone)
        errline = 3680
        dNextScheduledTime = GlobalData.dZoneAutoTime(RTData.rtiNextScheduledZone)
        errline = 3690
      Else
        errline = 3700
        iNextZoneDuration = 0
        errline = 3710
        ' With no next zone, the duration is 0 and the start time is the current time, so these
        ' variables never keep a stale zone's values.
        dNextScheduledTime = Now()
        errline = 3720
      End If
      errline = 3730
      sb.Add("          <td valign='center' align='center'><div id='runlist'><table background='/dalraTo/Buttons/Window.png' width='250' height='75' cellspacing='0' cellpadding='0' border='0'>")
      errline = 3740
      ' Version 0 shows only the Auto Program label. Other versions wrap it in a link whose hover
      ' shows the run list picture built at the start.
      If RTData.rtiVersion = 0 Then
        errline = 3750
        sb.Add("          <td  align='left'>&nbsp;</tr><tr><td><font color='white' size='2'><center><b>Auto&nbsp;Program</center></b></td>")
        errline = 3760
      Else
        errline = 3770
        sb.Add("          <td  align='left'>&nbsp;</tr><tr><td><font color='white' size='2'><center><b><div><a class='p3' href=""#"" title='Run List'>Auto&nbsp;Program<img style='border:3px solid white' name='runlistjpg' src='" + strRunList + "' width='600' height='400' class='large' title='Run List' /></a></div></center></b></td>")
        errline = 3780
      End If
      errline = 3790
      ' Long names are cut to 35 characters, which include the device code prefix. Shorter names
      ' pass through unchanged.
      sb.Add("          </tr><tr><td><font color='white' size='1'><b><div id='nextzone1'>&nbsp;&nbsp;&nbsp;&nbsp;" + Left(sNextScheduledZoneName, 35) + "</div></b></font></td>")
      errline = 3800
      sb.Add("          </tr><tr><td><font color='white' size='1'><b><div id='nextzone2'>&nbsp;&nbsp;&nbsp;&nbsp;" + sNextZone + "</div></b></font><td>")
      errline = 3810
      sb.Add("          </tr><tr><td>&nbsp;</td>")
      errline = 3820
      sb.Add("          </table></div>")
      errline = 3830
      sb.Add("        </td>")
      errline = 3840
      sb.Add("        </tr><tr><td>&nbsp;</td></tr><tr>")
      errline = 3850
      sb.Add("        </tr><tr><td>&nbsp;</td></tr><tr>")
      errline = 3860
      sb.Add("    </table></td>")
      errline = 3870
      sb.Add("  </tr></table>")
      errline = 3880
      sb.Add("</table></div></td>")
      errline = 3890
      ' The builder's text is read into the return value before it is disposed.
      TouchZone = sb.Value
      sb.Dispose()
      errline = 3900
      sb = Nothing
      End Using
    Catch ex As Exception
      errline = 3920
      ' The log entry carries the zone number and the exception message, and the caller then gets
      ' an empty string.
      hsWritelogEx("dalraTo", "TouchZone CurrentZone=" + CStr(iCurrentZone), ex.Message)
      TouchZone = ""
    End Try
  End Function

End Module
