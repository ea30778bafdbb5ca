' Builds the HTML form section where an area's control strategy is chosen and set up, reading
' every stored setting from the AREA section of dalraTo.ini through hs. AddControlStrategy appends
' one whole table to the caller's FastString. It calls ShowStrategyOption for the radio row,
' ShowOddEvenOption for the odd/even cell and, in the soil-measured or interview case,
' AddSoilMeasureOption for the sensor rows. rtiVersion decides whether three, four or five
' strategy columns appear and which detail cells follow. Settings with no visible field in the
' current layout are still written as hidden inputs, so the form carries them. Stored strings
' placed in attribute values pass through EncodeAttributeValue, and the other routines catch their
' own exceptions, log them and return an empty string or stop appending.
Partial Module AreaASP

    ''' <summary>
    ''' Appends the table for area iArea, which is zero-based, so the header shows iArea + 1. Only
    ''' fs.Add is used, so the caller keeps everything appended before any failure.
    ''' </summary>
    Public Sub AddControlStrategy(ByRef fs As FastString, ByVal iArea As Short)
        Dim arrStrategy(4) As Short
        Dim bExpertInterview As Boolean
        Dim i As Short
        Dim iActualy As Short
        Dim iStart As Short
        Dim iStop As Short
        Dim iStrategySize As Short
        Dim lal As Short
        Dim sAlign As String
        Dim sChecked As String
        Dim sDefault As String
        Dim w1 As FastString
        Dim l As Integer
        Try

            ' arrStrategy maps each displayed column to the strategy id written as its radio
            ' value. The mapping starts as identity and is changed for version 1, so a column
            ' position and a stored id can differ.
            l = 20

            '0=dow, 1=even/odd, 2=interval, 3=soil, 4=ET
            arrStrategy(0) = 0
            l = 30
            arrStrategy(1) = 1
            l = 40
            arrStrategy(2) = 2
            l = 50
            arrStrategy(3) = 3
            l = 60
            arrStrategy(4) = 4
            l = 70
            ' Despite its name, iStrategySize holds the area's stored strategy id. It is read here
            ' only to find ids that the current version has no radio for.
            iStrategySize = Val(hs.GetIniSetting("AREA", "ControlStrategy" & iArea, "", "dalraTo.ini"))
            l = 80
            ' Version 0 shows only ids 0 to 2, so a stored id above 2 is rewritten to 0.
            ' ShowStrategyOption rereads the ini, so the rewritten value is the one that gets
            ' checked in this same call.
            If rtiVersion = 0 Then
                l = 90
                iStop = 2
                l = 100
                sAlign = "Center"
                l = 110
                If iStrategySize > 2 Then
                    l = 120
                    hs.SaveIniSetting("AREA", "ControlStrategy" & iArea, "0", "dalraTo.ini")
                    l = 130
                End If
                l = 140
            ElseIf rtiVersion = 1 Then
                l = 150
                ' Version 1 shows four columns with ET in the fourth slot (arrStrategy(3) becomes
                ' 4). The measured id 3 has no radio, so a stored 3 is reset to 0.
                iStop = 3
                l = 160
                sAlign = "Right"
                l = 170
                arrStrategy(3) = 4
                l = 180
                If iStrategySize = 3 Then
                    l = 190
                    hs.SaveIniSetting("AREA", "ControlStrategy" & iArea, "0", "dalraTo.ini")
                    l = 200
                End If
                l = 210
            Else
                l = 220
                ' Any other version shows all five strategies, and the odd/even cell is
                ' right-aligned like in version 1.
                iStop = 4
                l = 230
                sAlign = "Right"
                l = 240
            End If

            l = 250
            ' True when the area runs the soil-measured strategy, or on version 2 when expert mode
            ' is off and the InterviewDone12 flag is false. It decides whether the sensor source
            ' controls are visible below or only carried as hidden inputs.
            bExpertInterview = (rtiAreaControlStrategy(iArea) = ControlStrategy.SoilMeasured Or (rtiVersion = 2 And (rtbExpertMode = False And InterviewBoolean("InterviewDone" & 12) = False)))
            l = 260
            With fs
                l = 270
                .Add("<table border='0'>&nbsp;</table><Table width='" & gTableWidth & "' border='5' frame='box'><tr>")
                l = 280
                ' The header spans iStop + 1 columns, matching the radio cells in the next row;
                ' for example, version 1 gives iStop 3 and a span of 4.
                .Add(FormatCell("Area " & iArea + 1 & " Control Strategy", gAreaHeader, iStop + 1, "Center"))
                l = 290
                .Add("</tr><tr>")

                l = 300
                ' One radio per visible column; arrStrategy turns the column index into the
                ' strategy id, so in version 1 column 3 offers id 4.
                For i = 0 To iStop

                    l = 310
                    .Add(FormatCell(ShowStrategyOption(iArea, arrStrategy(i)), TABLEROWODD, "1", "Center"))
                    l = 320

                Next i

                l = 330
                .Add("</tr><tr>")

                l = 340
                ' Each area owns seven consecutive DayOfWeek keys. For example, area 0 uses
                ' DayOfWeek0 to DayOfWeek6 and area 2 uses DayOfWeek14 to DayOfWeek20. iStop is
                ' reused from here on, so the column count is no longer held in it.
                iStart = iArea * 7
                l = 350
                iStop = iStart + 6
                l = 360
                iActualy = 0
                w1 = New FastString
                Try
                    l = 370
                    For lal = iStart To iStop
                        l = 380
                        iActualy = iActualy + 1
                        l = 390
                        ' Any non-empty stored value counts as checked. The label comes from
                        ' rtsDayOfWeek by the position within the week, not by the key number.
                        If hs.GetIniSetting("AREA", "DayOfWeek" & lal, "", "dalraTo.ini") <> "" Then
                            l = 400
                            sChecked = " checked"
                            l = 410
                        Else
                            l = 420
                            sChecked = ""
                            l = 430
                        End If
                        l = 440
                        w1.Add(rtsDayOfWeek(lal - iStart))
                        l = 450
                        w1.Add("<input type='checkbox' name ='DayOfWeek_" & lal & "'" & sChecked & "><br>")
                        l = 460
                    Next
                    l = 470
                    ' Outside version 2 the soil scale and hysteresis values have no visible
                    ' fields, so they travel as hidden inputs in this cell. Double quotes are
                    ' removed from the stored text before encoding.
                    If rtiVersion <> 2 Then
                        l = 480
                        w1.Add("<input type='hidden' name='Measured100Percent_" & iArea & "' value='" & EncodeAttributeValue(Replace(hs.GetIniSetting("AREA", "Measured100Percent" & iArea, "100", "dalraTo.ini"), Chr(34), "")) & "'>")
                        l = 490
                        w1.Add("<input type='hidden' name='MeasuredThreshold_" & iArea & "' value='" & EncodeAttributeValue(Replace(hs.GetIniSetting("AREA", "MeasuredThreshold" & iArea, "0", "dalraTo.ini"), Chr(34), "")) & "'>")
                        l = 500
                        w1.Add("<input type='hidden' name='Measured0Percent_" & iArea & "' value='" & EncodeAttributeValue(Replace(hs.GetIniSetting("AREA", "Measured0Percent" & iArea, "0", "dalraTo.ini"), Chr(34), "")) & "'>")
                        l = 510
                        w1.Add("<input type='hidden' name='MeasuredHysteresis_" & iArea & "' value='" & EncodeAttributeValue(Replace(hs.GetIniSetting("AREA", "MeasuredHysteresis" & iArea, "60", "dalraTo.ini"), Chr(34), "")) & "'>")
                        l = 520
                    End If

                    l = 530
                    ' The measured device source and option are visible only through the
                    ' expert/interview block below; otherwise they are kept in the form as hidden
                    ' inputs.
                    If Not bExpertInterview Then
                        l = 540
                        w1.Add("<input type='hidden' name='MeasuredDevice" & iArea & "Source' value='" & EncodeAttributeValue(Replace(hs.GetIniSetting("AREA", "MeasuredDevice" & iArea & "Source", "", "dalraTo.ini"), Chr(34), "")) & "'>")
                        l = 550
                        w1.Add("<input type='hidden' name='MeasuredDevice" & iArea & "Option' value='" & EncodeAttributeValue(Replace(hs.GetIniSetting("AREA", "MeasuredDevice" & iArea & "Option", "", "dalraTo.ini"), Chr(34), "")) & "'>")

                        l = 560


                    End If

                    l = 570
                    ' w1 gathers the checkboxes and hidden inputs so they all land in one cell,
                    ' under the day-of-week radio. The Finally disposes w1 even when building the
                    ' cell throws.
                    .Add(FormatCell(w1.Value, TABLEROWODD, "1", "Right"))
                    w1.Dispose()
                Finally
                    If w1 IsNot Nothing Then
                        w1.Dispose()
                    End If
                End Try
                l = 580
                ' sAlign centers this cell only in the three-column version 0 layout.
                .Add(FormatCell(ShowOddEvenOption(iArea), TABLEROWODD, "1", sAlign))
                l = 590
                ' The interval cell holds a day count and a start date, each falling back to a
                ' default when nothing is stored. Both field names end in the area index.
                .Add(FormatCell("Every <br><input type='text' size='1' name='IntervalDays_" & iArea & "' value='" & EncodeAttributeValue(hs.GetIniSetting("AREA", "IntervalDays" & iArea, "", "dalraTo.ini")) & "'><br>days<br>&nbsp;<br>Starting<br>Date<br><input type='text' size='6', name='IntervalStart_" & iArea & "' value='" & EncodeAttributeValue(hs.GetIniSetting("AREA", "IntervalStart" & iArea, "1/1/2011", "dalraTo.ini")) & "'>", TABLEROWODD, "1", "Center"))



                ' show soil sensor options
                l = 600
                ' Version 0 stops after the interval cell. Version 1 adds only the minimum
                ' moisture cell, and version 2 adds the soil scale cell before it, so the second
                ' row has four or five cells like the radio row.
                If rtiVersion = 0 Then
                    l = 610
                Else
                    l = 620
                    If rtiVersion = 2 Then
                        l = 630

                        .Add(FormatCell("Soil Sensor Scale<br>&nbsp;<br>100% (wet)<br><input type='text' name='Measured100Percent_" & iArea & "' size='3' value='" & EncodeAttributeValue(hs.GetIniSetting("AREA", "Measured100Percent" & iArea, "100", "dalraTo.ini")) & "'><br>&nbsp;<br>Trigger<br><input type='text' name='MeasuredThreshold_" & iArea & "' size='3' value='" & EncodeAttributeValue(hs.GetIniSetting("AREA", "MeasuredThreshold" & iArea, "0", "dalraTo.ini")) & "'><br>&nbsp;<br>0% (dry)<br><input type='text' name='Measured0Percent_" & iArea & "' size='3' value='" & EncodeAttributeValue(hs.GetIniSetting("AREA", "Measured0Percent" & iArea, "0", "dalraTo.ini")) & "'>", TABLEROWODD, "1", "Center"))

                        l = 640


                    End If
                    l = 650
                    ' A stored "1" checks the second radio (value 1, add during cycle), and any
                    ' other value checks the first. sChecked and sDefault hold the markers for the
                    ' value 0 and value 1 radios.
                    If hs.GetIniSetting("AREA", "AddDeltaMoistureForCycle" & iArea, "", "dalraTo.ini") = "1" Then
                        l = 660
                        sDefault = " checked"
                        l = 670
                        sChecked = ""
                        l = 680
                    Else
                        l = 690
                        sDefault = ""
                        l = 700
                        sChecked = " checked"
                        l = 710
                    End If
                    l = 720

                    ' CalcMoistureLevel is stored as a fraction and shown as a percentage rounded
                    ' to one decimal. The add label shows the unrounded remainder up to 100: a
                    ' stored 0.35 displays 35% and "Add 65%".
                    .Add(FormatCell("Min Moisture<br>&nbsp;<br>When soil<br>moisture goes<br>below this<br>level a new<br>cycle will start<br><input type='text' size='6' name='CalcMoistureLevel_" & iArea & "' value='" & Math.Round(InternationalDecimal(hs.GetIniSetting("AREA", "CalcMoistureLevel" & iArea, "", "dalraTo.ini")) * 100, 1) & "%'><br><input type='radio' value='0'" & sChecked & " name='AddDeltaMoistureForCycle" & iArea & "'>&nbsp;Set to 100% after cycle<br><input type='radio' value='1'" & sDefault & " name='AddDeltaMoistureForCycle" & iArea & "'>&nbsp;Add " & ((1 - InternationalDecimal(hs.GetIniSetting("AREA", "CalcMoistureLevel" & iArea, "", "dalraTo.ini"))) * 100) & "% during cycle", TABLEROWODD, "1", "Center"))

                    l = 730
                    ' The expert/interview block adds two rows whose cell spans 5 columns. The
                    ' first holds the delay in minutes after a cycle, and the second the source
                    ' picker from AddSoilMeasureOption.
                    If bExpertInterview Then

                        l = 740
                        .Add("</tr><tr>")

                        l = 750
                        .Add(FormatCell("Time delay after cycle to allow moisture sensor to register moisture&nbsp;<input type='text' name='MeasuredHysteresis_" & iArea & "' size='2' value='" & EncodeAttributeValue(Replace(hs.GetIniSetting("AREA", "MeasuredHysteresis" & iArea, "60", "dalraTo.ini"), Chr(34), "")) & "'>&nbsp;minutes", TABLEROWODD, "5", "Center"))

                        l = 741
                        .Add("</tr><tr>")


                        l = 751
                        ' The stored source index is parsed, rounded and passed as iSelected. It
                        ' picks the checked source radio and also decides which sensor ID fields
                        ' AddSoilMeasureOption writes.
                        .Add(FormatCell(AddSoilMeasureOption("MeasuredDevice" & iArea, Math.Round(InternationalDecimal(Replace(hs.GetIniSetting("AREA", "MeasuredDevice" & iArea & "Source", "", "dalraTo.ini"), Chr(34), ""))), iArea) & "<br>", TABLEROWODD, "5", "Center"))
                        l = 760

                    End If
                    l = 770

                End If
                l = 780
                .Add("</tr></table>")
                l = 790
            End With

        Catch ex As Exception
            l = 820
            ' On any exception the message is logged and the method ends. HTML already appended to
            ' fs stays there, without the closing row and table tags.
            hsWritelogEx("dalraTo", "AddConrolStrategy", ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Returns the soil measurement controls for one area. sName is the base form name: the source
    ''' radios are named sName &amp; "Source" and the area device field is named sName itself.
    ''' Returns an empty string if anything throws.
    ''' </summary>
    Public Function AddSoilMeasureOption(ByVal sName As String, ByVal iSelected As Short, ByVal iArea As Short) As String
        Dim sResult, sZoneChecked, sChecked As String
        Dim w As FastString
        Dim sZoneName, sAreaChecked As String
        Dim lal As Short
        Dim sSize As String
        Dim z1, z2 As String
        Dim z3 As Short
        Dim l2 As Integer
        Try
            w = New FastString
            Try
                l2 = 20
                With w
                    ' The by-area/by-zone radio reflects the stored MoistureByZone value, read
                    ' with CBool after quotes are stripped. The default "0" selects by area, and
                    ' text CBool cannot convert throws, making the whole result empty.
                    Dim MoistureByZone As Boolean = CBool(Replace(hs.GetIniSetting("AREA", "MoistureByZone" & iArea, "0", "dalraTo.ini"), Chr(34), ""))


                    If MoistureByZone = True Then
                        sAreaChecked = ""
                        sZoneChecked = " checked"

                    Else
                        sAreaChecked = " checked"
                        sZoneChecked = ""
                    End If


                    .Add("Measure soil moisture by Area&nbsp;<input type ='radio' name='MoistureByZone" & iArea & "' value='0'" & sAreaChecked & ">&nbsp;&nbsp;&nbsp;")
                    .Add("Measure soil moisture by Zone&nbsp;<input type ='radio' name='MoistureByZone" & iArea & "' value='1'" & sZoneChecked & "><br>")


                    l2 = 30
                    .Add("Measured Input Source:&nbsp;&nbsp;")
                    l2 = 40
                    ' Only sources 0, 1, 2 and 6 are offered, labelled from arrInputSource; the
                    ' radio whose index equals iSelected is checked.
                    For lal = 0 To 6
                        ' skip #3-5, drop wb, a1, a2, etc.
                        If lal <> 3 And lal <> 4 And lal <> 5 Then
                            l2 = 50
                            If lal = iSelected Then
                                l2 = 60
                                sChecked = " checked"
                                l2 = 70
                            Else
                                l2 = 80
                                sChecked = ""
                                l2 = 90
                            End If
                            l2 = 100
                            ' Source 2 is left out when rtbParentIsStandAlone is true, even if it
                            ' is the selected one.
                            If lal <> 2 Or rtbParentIsStandAlone = False Then
                                l2 = 110
                                .Add("<input type='radio' value='" & lal & "' name='" & sName & "Source'" & sChecked & ">&nbsp;" & arrInputSource(lal) & "&nbsp;&nbsp;&nbsp;&nbsp;")
                            End If
                            l2 = 120
                        End If
                        l2 = 130
                    Next lal

                    .Add("(CSV file on Weather Page)")

                    l2 = 140
                    ' The sensor ID fields are skipped only when the CSV file source is selected
                    ' and expert mode is on. In every other case, one of the two layouts below is
                    ' written.
                    If iSelected <> InputSource.Local_Data_File_CSV_File Or rtbExpertMode = False Then


                        ' The layout follows rtbAreaMoistureByZone, not the MoistureByZone value
                        ' read above, so the radio shown and the field layout come from two
                        ' separate sources.
                        If rtbAreaMoistureByZone(iArea) Then
                            ' By zone, each zone whose rtiZoneArea entry equals iArea gets its own
                            ' visible ZoneSoilSensorID text box, labelled with its device code and
                            ' the source label.
                            For z3 = 0 To rtiZoneUbound
                                If rtiZoneArea(z3) = iArea Then
                                    l2 = 151
                                    .Add("<br>")


                                    l2 = 161
                                    .Add(rtsZoneDeviceCode(z3) & " Soil Sensor Source " & arrInputSourceLabel(iSelected))


                                    l2 = 171


                                    ' A Weather Underground ID gets a 90-wide field on a new line;
                                    ' any other source gets a three-character field on the same
                                    ' line.
                                    If iSelected = InputSource.Weather_Underground_Web Then
                                        l2 = 181
                                        .Add("<br>")


                                        l2 = 191
                                        sSize = "90"


                                        l2 = 201
                                    Else
                                        l2 = 211
                                        .Add("&nbsp;")


                                        l2 = 221
                                        sSize = "3"

                                        l2 = 231
                                    End If

                                    sZoneName = "ZoneSoilSensorID" & z3
                                    l2 = 311
                                    .Add("&nbsp;<input type='text' value='" & EncodeAttributeValue(Replace(hs.GetIniSetting("AREA", sZoneName, "", "dalraTo.ini"), Chr(34), "")) & "' size='" & sSize & "' name='" & sZoneName & "'>")

                                End If
                            Next z3

                            l2 = 310


                            ' The area-level device value is kept as a hidden field so it survives
                            ' while zones are edited. CR, LF, double quotes and null characters
                            ' are stripped first.
                            z2 = Replace(Replace(Replace(Replace(hs.GetIniSetting("AREA", "MeasuredDevice" & iArea, "", "dalraTo.ini"), Chr(13), ""), Chr(10), ""), Chr(34), ""), vbNullChar, "")
                            .Add("<input type='hidden' value='" & EncodeAttributeValue(z2) & "' name='" & sName & "'>")

                        Else

                            l2 = 150
                            .Add("<br>")


                            l2 = 160
                            .Add("Soil Sensor Source " & arrInputSourceLabel(iSelected))


                            l2 = 170


                            If iSelected = InputSource.Weather_Underground_Web Then
                                l2 = 180
                                .Add("<br>")


                                l2 = 190
                                sSize = "90"


                                l2 = 200
                            Else
                                l2 = 210
                                .Add("&nbsp;")


                                l2 = 220
                                sSize = "3"

                                l2 = 230
                            End If

                            ' By area, the area device gets the visible field, and each zone of
                            ' this area with a non-empty stored sensor ID is carried as a hidden
                            ' input. Zones with nothing stored write nothing.
                            z1 = ""
                            For z3 = 0 To rtiZoneUbound
                                If rtiZoneArea(z3) = iArea Then

                                    sZoneName = "ZoneSoilSensorID" & z3
                                    z2 = Replace(hs.GetIniSetting("AREA", sZoneName, "", "dalraTo.ini"), Chr(34), "")
                                    If z2 <> "" Then
                                        z1 = z1 & "<input type='hidden' name='" & sZoneName & "' value='" & EncodeAttributeValue(z2) & "'>"
                                    End If

                                End If
                            Next z3
                            l2 = 310
                            .Add(z1)

                            .Add("&nbsp;<input type='text' value='" & EncodeAttributeValue(Replace(hs.GetIniSetting("AREA", "MeasuredDevice" & iArea, "", "dalraTo.ini"), Chr(34), "")) & "' size='" & sSize & "' name='" & sName & "'>")

                            l2 = 320

                        End If

                    End If

                    l2 = 330

                    ' sResult is taken before the Finally disposes w, so the returned text does
                    ' not depend on w afterwards.
                    sResult = .Value
                End With
            Finally
                If w IsNot Nothing Then
                    w.Dispose()
                End If
            End Try
            l2 = 360
            AddSoilMeasureOption = sResult
        Catch ex As Exception
            l2 = 390
            hsWritelogEx("dalraTo", "AddSoilMeasureOption", ex.Message)
            AddSoilMeasureOption = ""
        End Try
    End Function


    ''' <summary>
    ''' Builds one strategy radio. sDays is indexed by strategy id, so iStrategy outside 0 to 4
    ''' makes the index throw, and the empty string is returned after logging. The radio is checked
    ''' when the stored ControlStrategy value equals iStrategy, and all radios of an area share one
    ''' name.
    ''' </summary>
    Private Function ShowStrategyOption(ByVal iArea As Short, ByVal iStrategy As Short) As String
        Dim sChecked As String
        Dim sDays() As String
        Dim sName As String
        Dim bSelected As Boolean
        Dim l2 As Integer
        Try
            l2 = 20


            sDays = Split("Day-Of-Week,Even-Odd,Interval,Measured,ET (Calculated)", ",")

            l2 = 30
            sName = "ControlStrategy_" & iArea
            l2 = 40
            bSelected = (Val(hs.GetIniSetting("AREA", "ControlStrategy" & iArea, "", "dalraTo.ini")) = iStrategy)
            l2 = 50
            If bSelected Then
                l2 = 60
                sChecked = " checked"
                l2 = 70
            Else
                l2 = 80
                sChecked = ""
                l2 = 90
            End If
            l2 = 100
            ShowStrategyOption = "<input type='radio' name='" & sName & "' value='" & iStrategy & "'" & sChecked & ">" & sDays(iStrategy)

        Catch ex As Exception
            l2 = 120
            hsWritelogEx("dalraTo", "ShowStrategyOption", ex.Message)
            ShowStrategyOption = ""
        End Try
    End Function

    ''' <summary>
    ''' WebUtility.HtmlEncode escapes &amp;, &lt;, &gt; and both quote characters. This keeps stored
    ''' text from ending the single-quoted attribute values used throughout this module.
    ''' </summary>
    Private Function EncodeAttributeValue(ByVal sValue As String) As String
        Return System.Net.WebUtility.HtmlEncode(sValue)
    End Function

    ''' <summary>
    ''' Returns "Slaved Valve" only when the area's PumpName names a device in Rain8DeviceDictionary
    ''' whose Pump flag is set. An unknown name or a device without the flag gives an empty string.
    ''' </summary>
    Private Function ShowSlaveValve(ByVal iArea As Short) As String
        Dim sSource As String
        Dim l As Integer
        Try
            l = 30
            sSource = hs.GetIniSetting("AREA", "PumpName" & iArea, "", "dalraTo.ini")
            l = 40
            If Rain8DeviceDictionary.ContainsKey(sSource) Then
                l = 50
                If Rain8DeviceDictionary(sSource).Pump Then
                    l = 60
                    ShowSlaveValve = "Slaved Valve"
                    Exit Function
                Else
                    l = 80
                End If
            End If
            ShowSlaveValve = ""
        Catch ex As Exception
            l = 100
            hsWritelogEx("dalraTo", "ShowSlaveValve", ex.Message)
            ShowSlaveValve = ""
        End Try
    End Function

    ''' <summary>
    ''' The two radios share the name OddEvenOption_ plus the area index. A stored 0, the default
    ''' "0", or text Val reads as 0 checks Odd (value 0); any other number checks Even (value 1).
    ''' </summary>
    Public Function ShowOddEvenOption(ByVal iArea As Short) As String
        Dim sResult, sName As String
        Dim z1 As FastString
        Dim bOdd As Boolean
        Dim l2 As Integer
        Try
            l2 = 20
            sName = "OddEvenOption_" & iArea

            l2 = 30
            bOdd = (Val(hs.GetIniSetting("AREA", "OddEvenOption" & iArea, "0", "dalraTo.ini")) = 0)


            z1 = New FastString

            Try
                l2 = 40
                With z1
                    l2 = 50
                    .Add("<input type='radio' name='")

                    l2 = 60
                    .Add(sName)

                    l2 = 70
                    .Add("' value='0'")

                    l2 = 80
                    If bOdd Then
                        l2 = 90
                        .Add(" checked")
                        l2 = 100
                    End If
                    l2 = 110
                    .Add(">Odd Days<br><input type='radio' name='")

                    l2 = 120
                    .Add(sName)

                    l2 = 130
                    .Add("' value='1'")

                    l2 = 140
                    If Not bOdd Then
                        l2 = 150
                        .Add(" checked")
                        l2 = 160
                    End If
                    l2 = 170
                    .Add(">Even Days")

                    ' The result is taken before the explicit Dispose, and the Finally disposes z1
                    ' again.
                    sResult = .Value

                    .Dispose()
                    l2 = 190
                End With
                l2 = 200
            Finally
                If z1 IsNot Nothing Then
                    z1.Dispose()
                End If
            End Try
            l2 = 180
            ShowOddEvenOption = sResult

        Catch ex As Exception
            l2 = 220
            hsWritelogEx("dalraTo", "ShowOddEvenOption", ex.Message)
            ShowOddEvenOption = ""
        End Try
    End Function


End Module
