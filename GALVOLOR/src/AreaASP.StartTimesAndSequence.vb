Option Strict Off
Option Explicit On
Partial Module AreaASP

    Public Sub AddStartTimes(ByRef fs As FastString, ByVal iArea As Short)

        Dim AreaStartNextTimeOption As Short
        Dim TimeBias As Short
        Dim jj As Short
        Dim StartTime As Short
        Dim TimeString As String
        Dim LastTimeString As String
        Dim AreaStartNextTimeOptionChecked0 As String
        Dim AreaStartNextTimeOptionChecked1 As String
        Dim TimeBiasChecked0 As String
        Dim TimeBiasChecked1 As String
        Dim TimeBiasChecked2 As String
        Dim StartString As String
        Dim DurationFactorString As String
        Dim AbsString As String
        Dim SunriseString As String
        Dim SunsetString As String
        Dim TimeReferenceParameter As String
        Dim StartTimeText As String
        Dim StartTimeSpan As String
        Dim D As DateTime

        Try
            AbsString = "Absolute Time"
            SunriseString = "From Sunrise"
            SunsetString = "From Sunset"

            LastTimeString = ""

            ' Versions 0 and 1 have no duration factor column, so the start time cell spans 2
            ' columns and is centred; later versions give it 1 column, right aligned.
            If RTData.rtiVersion = 0 Or RTData.rtiVersion = 1 Then
                TimeReferenceParameter = "2"
                StartString = " Start Times"
                StartTimeText = "Center"
            Else
                TimeReferenceParameter = "1"
                StartString = " Start Times and Duration Factors"
                StartTimeText = "Right"
            End If

            Using sbTR As New FastString

                With sbTR


                    fs.add("<table border='0'>&nbsp;</table><Table width='" & GlobalData.gTableWidth & "' border='5' frame='box'><tr>")

                    'Area #__ Start Times and Duration Factors
                    fs.add(FormatCell("Area " & CStr(iArea + 1) & StartString, gAreaHeader, "4", "Center"))


                    fs.add("</tr>")

                    ' Strategies 3 and above show the start option radios and only the first start
                    ' time (jj = 0); other strategies allow up to 24 start rows.
                    If RTData.rtiAreaControlStrategy(iArea) >= RTData.rtiMEASURED Then

                        jj = 0

                        AreaStartNextTimeOption = CShort(Val(hs.GetIniSetting("AREA", _
                                    "AreaStartNextTimeOption" & CStr(iArea), "0", "dalraTo.ini")))
                        If AreaStartNextTimeOption = 0 Then
                            AreaStartNextTimeOptionChecked0 = " checked"
                            AreaStartNextTimeOptionChecked1 = ""
                        Else
                            AreaStartNextTimeOptionChecked0 = ""
                            AreaStartNextTimeOptionChecked1 = " checked"
                        End If

                        'Area Option: "Start immediately when threshold reached when possible or wait for next start time that comes after threshold"

                        Using sb As New FastString
                            With sb


                                .add("<input type='radio' name='AreaStartNextTimeOption" & CStr(iArea) & "'" & " value='0'" & _
                                        AreaStartNextTimeOptionChecked0 & ">Start immediately when threshold reached&nbsp;&nbsp;")

                                .add("<input type='radio' name='AreaStartNextTimeOption" & CStr(iArea) & "'" & " value='1'" & _
                                        AreaStartNextTimeOptionChecked1 & ">Start when time reached after threshold reached")

                                fs.add(FormatCell(.Value, TABLEROWODD, "4", "Center"))
                                .Dispose()
                            End With
                        End Using
                        fs.add("</tr><tr>")

                    Else
                        fs.add("<input type='hidden' name='AreaStartNextTimeOption" & CStr(iArea) & "'" & " value='" & CStr(AreaStartNextTimeOption) & "'>")
                        ' Rows run from 0 to jj inclusive, so 23 gives 24 start times.
                        jj = 23
                    End If

                    If RTData.rtiVersion = 0 Or RTData.rtiVersion = 1 Then 'No time-reference option for Legacy 2xBail code or 1.8 code 
                        'so omit time-reference radio button option, and set TimeReferenceParamter=0
                        'which corresponds to absolute times.
                    Else
                        fs.add(FormatCell("Time Reference", gAreaHeader, "2", "Center"))

                        fs.add(FormatCell("Program Time", gAreaHeader, "1", "Center"))
                        fs.add(FormatCell("Dur Factor", gAreaHeader, "1", "Center"))
                    End If

                    fs.add("</tr>")


                    For StartTime = 0 To jj
                        ' sbTR is reused for every row, so it has to be cleared before the next
                        ' row's time reference cell is built.
                        .Reset_Renamed()

                        ' Field and setting names use a 1-based start number followed by the area
                        ' index, e.g. start 0 of area 2 reads key StartTime12 and posts field
                        ' StartTime1_2.
                        StartTimeSpan = CStr(StartTime + 1)

                        If RTData.rtiVersion = 0 Or RTData.rtiVersion = 1 Then 'No time-reference option for Legacy 2xBail code or 1.8 code 
                            'so omit time-reference radio button option, and set TimeReferenceParamter=0
                            'which corresponds to absolute times.
                            If StartTime = 0 Then
                                ' The first row gets blank padding instead of an ordinal; only
                                ' rows 2 and 3 get special suffixes.
                                .add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
                            ElseIf StartTime = 1 Then
                                .add("2nd")
                            ElseIf StartTime = 2 Then
                                .add("3rd")
                            Else
                                .add(CStr(StartTime + 1) & "th")
                            End If

                            .add(" Start time for day (00:00 to 23:59)&nbsp;")

                            ' Legacy versions post 0, meaning absolute time, so the saved bias
                            ' matches the only mode they support.
                            .add("<input type='hidden' name='AreaTimeBias" & StartTimeSpan & CStr(iArea) & "' value='0'>")
                        Else
                            ' 0 selects absolute time, 1 sunrise, and any other value, including
                            ' out-of-range ones, selects sunset.
                            TimeBias = CShort(Val(hs.GetIniSetting("AREA", "AreaTimeBias" & StartTimeSpan & CStr(iArea), "0", "dalraTo.ini")))
                            If TimeBias = 0 Then
                                TimeBiasChecked0 = " checked" : TimeBiasChecked1 = "" : TimeBiasChecked2 = ""
                            ElseIf TimeBias = 1 Then
                                TimeBiasChecked1 = " checked" : TimeBiasChecked0 = "" : TimeBiasChecked2 = ""
                            Else
                                TimeBiasChecked0 = "" : TimeBiasChecked1 = "" : TimeBiasChecked2 = " checked"
                            End If

                            .add("<input type='radio' name='AreaTimeBias" & StartTimeSpan & CStr(iArea) & "'" & " value='0'" & TimeBiasChecked0 & ">" & AbsString & "&nbsp;&nbsp;")
                            .add("<input type='radio' name='AreaTimeBias" & StartTimeSpan & CStr(iArea) & "'" & " value='1'" & TimeBiasChecked1 & ">" & SunriseString & "&nbsp;&nbsp;")
                            .add("<input type='radio' name='AreaTimeBias" & StartTimeSpan & CStr(iArea) & "'" & " value='2'" & TimeBiasChecked2 & ">" & SunsetString)
                        End If


                        fs.add("<tr>")
                        fs.add(FormatCell(.Value, TABLEROWODD, "2", "Center"))
                        '-----------------------------------------------  Show Start Time Row  ---------------
                        '---------------------------------------- Leave blank if no valid start time for this line

                        StartString = hs.GetIniSetting("AREA", "StartTime" & StartTimeSpan & CStr(iArea), "", "dalraTo.ini")

                        ' A "0:00" equal to the previous row's time counts as blank, so repeated
                        ' midnight entries end the list; a first "0:00" still shows because
                        ' LastTimeString starts empty.
                        If StartString = "0:00" And LastTimeString = StartString Then
                            StartString = ""
                        End If

                        If Not StartString = "" Then

                            If RTData.rtiVersion = 0 Or RTData.rtiVersion = 1 Then 'No time-reference option for Legacy 2xBail code or 1.8 code 
                                'so omit time-reference radio button option, and set TimeReferenceParamter=0
                                'which corresponds to absolute times.
                                TimeString = ""
                            Else
                                ' rtiAreaStartTime holds minutes after midnight, added to OA date
                                ' 0 so only the clock part is shown, e.g. 390 gives [06:30]; 1500
                                ' wraps to [01:00] because HH:mm drops the day.
                                D = DateAdd(Microsoft.VisualBasic.DateInterval.Minute, CDbl(RTData.rtiAreaStartTime(iArea, StartTime)), System.DateTime.FromOADate(0))
                                TimeString = "[" & D.ToString("HH:mm") & "]"
                            End If


                        Else
                            TimeString = ""
                        End If

                        ' The column span comes from TimeReferenceParameter so each row matches
                        ' the header width chosen above.
                        fs.add(FormatCell(TimeString & "&nbsp;<input type='text' size='3' name='StartTime" & StartTimeSpan & "_" & CStr(iArea) & _
                            "' value='" & StartString & _
                             "'>&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;", TABLEROWODD, TimeReferenceParameter, StartTimeText))

                        '-----------------------------------------------  Show Duration Factor (or hidden value of 1.0)  ---------------

                        DurationFactorString = hs.GetIniSetting("AREA", "DurationTime" & StartTimeSpan & CStr(iArea), "1.0", "dalraTo.ini")

                        If RTData.rtiVersion = 0 Or RTData.rtiVersion = 1 Then 'No time-reference option for Legacy 2xBail code or 1.8 code 
                            'Set the Duration Factor to 1.0 if the legacy .ini file is being used or if backwards compatible with 1.8xx code
                            fs.add("<input type='hidden' name='DurationTime" & StartTimeSpan & "_" & CStr(iArea) & "' value='1.0'>")
                        Else
                            ' Val returns 0 for empty or non-numeric text as well as for zero, so
                            ' all of these are shown as 1.0; a factor of 0 cannot be displayed.
                            If Val(DurationFactorString) = 0.0 Then
                                DurationFactorString = "1.0"
                            End If

                            fs.add(FormatCell("<input type='text' size='1' name='DurationTime" & StartTimeSpan & "_" & CStr(iArea) & "' value='" & DurationFactorString & "'>", TABLEROWODD, "1", "Center"))

                        End If
                        fs.add("</tr>")
                        ' ---------------------------------------- Leave when this line has no valid start time
                        If StartString = "" Then
                            ' The blank row has already been written above, so the page always
                            ' offers one empty start time for a new entry before stopping.
                            Exit For 'no reason to show more start times for
                            'a single program time in this area if at one time had no start time.
                        End If
                        '----------------------------------------- Remember last start time

                        LastTimeString = StartString

                    Next StartTime

                    fs.add("</tr></table>")

                End With
                sbTR.Dispose()
            End Using

        Catch ex As Exception
            ' Anything already appended to fs before the failure stays on the page.
            Common.hsWritelogEx("dalraTo", "AddStartTimes", ex.Message)
        End Try

    End Sub
    Public Sub AddSequence(ByRef fs As FastString, ByVal iArea As Short)
        Dim AreaSequence As Short
        Dim SequenceSelected(3) As String

        Dim HeadArray() As String

        Dim MaxZonesOnChecked0 As String
        Dim SeqString1 As String

        Dim MaxZonesString As String
        Dim ColSpanString As String
        Dim bByArea As Boolean

        Try

            If RTData.rtiVersion = 0 Or RTData.rtiVersion = 1 Then 'No area scheduling or sequence control in the legacy
                'versions 0 and 1 of SprinklersReleaseNumber.asp
                bByArea = False
            Else
                bByArea = Not RTData.rtbEtherInMultipleAreas 'if not multiple areas running, then
                'show entire site's zone number as one sequence
            End If
            Dim OptionString() As String

            ' Without per-area sequencing the area always posts sequence 0, the single site
            ' sequence.
            If Not bByArea Then
                fs.add("<input type='hidden' name='rtSEQUENCE_" & CStr(iArea) & "' value='0'>")

            Else

                ' Indexed by sequence option; entry 2 is never shown because option 2 is skipped,
                ' and entry 3 is blank because option 3 has no limit cell.
                HeadArray = {"by Site", "by Area", "byArea", ""}

                OptionString = {"Zones part of single master sequence", _
                                "Zones independently run within each area", _
                                "Zones in area parallel", _
                                "Zones in area by user (Zone controlled by external automation controller)"}

                'Select the proper radio boxes for each condition

                For AreaSequence = 0 To 3
                    SequenceSelected(AreaSequence) = ""
                Next AreaSequence

                ' The stored sequence indexes SequenceSelected directly; a value outside 0 to 3
                ' throws before any table HTML is added, so the whole section is skipped and the
                ' error logged.
                SequenceSelected(CInt(Val(hs.GetIniSetting("AREA", "Sequence" & CStr(iArea),
                                                                  "0", "dalraTo.ini")))) = " checked"

                With fs

                    'Select Zone Sequential Control
                    '---------------------------------
                    .add("<table border='0'>&nbsp;</table><Table width='" & GlobalData.gTableWidth & "' border='5' frame='box'><tr>")

                    'Area #__ zone Sequence Control
                    .add(FormatCell("Area " & CStr(iArea + 1) & " Zone Sequence Control", gAreaHeader, "2", "Center"))

                    .add("</tr><tr>")

                    ColSpanString = "1"

                    ' Only options 0, 1 and 3 are rendered; option 2 is left out.
                    For AreaSequence = 0 To 3

                        If Not AreaSequence = 2 Then 'no area parallel available to Area by itself
                            If AreaSequence = 3 Then
                                ' Option 3 has no limit cell beside it, so it spans both columns.
                                ColSpanString = "2" 'Span both columns for the last (Zones in area by user (Zone controlled by external automation controller)) option.
                            End If

                            .add(FormatCell("<input type='radio' name='rtSEQUENCE_" & CStr(iArea) & "' value='" & CStr(AreaSequence) & "'" & SequenceSelected(AreaSequence) & ">" & OptionString(AreaSequence), TABLEROWODD, ColSpanString, "Left"))

                            If AreaSequence <> 3 Then
                                ' Only "1" selects the flow limit; any other stored value selects
                                ' the zone count.
                                If hs.GetIniSetting("AREA", "CountOrVolume_" & CStr(iArea) & CStr(AreaSequence), "0", "dalraTo.ini") = "1" Then
                                    MaxZonesOnChecked0 = ""
                                    SeqString1 = " checked"
                                Else
                                    SeqString1 = ""
                                    MaxZonesOnChecked0 = " checked"
                                End If

                                ' And binds tighter than Or, so this reads (count > 1 And sequence
                                ' > 0) Or multiple areas. This branch only runs when bByArea is
                                ' True, which needs rtbEtherInMultipleAreas False, so only the
                                ' first part can select the fixed limit here.
                                If RTData.rtiEtherInAreaCount(iArea) > 1 And AreaSequence > 0 Or RTData.rtbEtherInMultipleAreas Then 'if more than one area running
                                    'Show default one MaxZonesOn per area, and more than 1 flowing zones are started.


                                    MaxZonesString = "Maximum Simultaneous Zones&nbsp;" & HeadArray(AreaSequence) & _
                                                                             ":&nbsp;1" & _
                                        "<input type='hidden'  name='AreaMaxZonesOn_" & CStr(iArea) & CStr(AreaSequence) & _
                                        "' value='1'>" & _
                                        "<input type='hidden' name='CountOrVolume_" & CStr(iArea) & CStr(AreaSequence) & "' value='0'>" & _
                                        "<input type='hidden' name='AreaMaxFlow_" & CStr(iArea) & CStr(AreaSequence) & "' value='" & _
                                         hs.GetIniSetting("AREA", "AreaMaxFlow_" & CStr(iArea) & CStr(AreaSequence), "40", "dalraTo.ini") & "'>"

                                Else 'Show choice of MaxZonesOn per area or Flow volume per area for all areas allowing many more
                                    'than one flowing zones to be started in each of the areas.

                                    MaxZonesString = "<input type='radio' name='CountOrVolume_" & CStr(iArea) & CStr(AreaSequence) & "' value='0'" & MaxZonesOnChecked0 & _
                                        ">&nbsp;Maximum Simultaneous Zones" & "&nbsp;" & HeadArray(AreaSequence) & _
                                                                          "&nbsp;<input type='text' size='1' name='AreaMaxZonesOn_" & CStr(iArea) & CStr(AreaSequence) & "' value='" & _
                                         hs.GetIniSetting("AREA", "AreaMaxZonesOn_" & CStr(iArea) & CStr(AreaSequence), "1", "dalraTo.ini") & "'><br>" & _
                                        "<input type='radio' name='CountOrVolume_" & CStr(iArea) & CStr(AreaSequence) & "' value='1'" & SeqString1 & _
                                            ">&nbsp;Maximum Gallon per Minute Flow" & _
                                        "&nbsp;" & HeadArray(AreaSequence) & _
                                        "&nbsp;<input type='text' size='1' name='AreaMaxFlow_" & CStr(iArea) & CStr(AreaSequence) & "' value='" & _
                                        hs.GetIniSetting("AREA", "AreaMaxFlow_" & CStr(iArea) & CStr(AreaSequence), "40", "dalraTo.ini") & "'><br>"
                                End If
                                ' The row break follows only the limit cell of options 0 and 1;
                                ' the row of option 3 is closed by the table end.
                                .add(FormatCell(MaxZonesString, TABLEROWODD, "1", "Left"))
                                'only change right column if needed for the first two lines, not last line
                                .add("</tr><tr>")
                            End If
                        End If
                    Next AreaSequence

                    .add("</tr></table>")
                End With
            End If

        Catch ex As Exception
            Common.hsWritelogEx("dalraTo", "AddSequence", ex.Message)
        End Try
    End Sub
    Public Sub AddInterZoneDelays(ByRef fs As FastString, ByVal iArea As Short)

        Dim bDisplaySchedulingDelays As Boolean
        Dim DelayComment As String
        'InterZone Delays
        '----------------------------
        Try

            If RTData.rtiVersion = 0 Or RTData.rtiVersion = 1 Then 'For Legacy release code, keep the round robin cycle at 1
                'and delay of 0 minutes and do not display the inputs on the page.
                bDisplaySchedulingDelays = False
            Else
                ' For versions other than 0 and 1 every branch below sets True, so the delay
                ' inputs are always shown there.
                If RTData.rtbExpertMode Then 'If in Expert Mode, then display the Scheduling Delays
                    bDisplaySchedulingDelays = True
                Else
                    If InterviewBoolean("InterviewDone" & 14) = False Then
                        bDisplaySchedulingDelays = True 'if not done with Expert Mode interview question, then display InterZone Delays
                    Else
                        bDisplaySchedulingDelays = True 'go with the saved value which is either the default round robin value of 1 and no additional delay
                        'or an additional delay created by a prior version of code for a previous setting.
                    End If
                End If
            End If

            ' These hidden values give one round-robin cycle, no delay between cycles and no delay
            ' between zones.
            If bDisplaySchedulingDelays = False Then
                'Round Robin Cycle of 1 and start next zone immediately with
                'no InterZone delay.

                fs.add("<input type='hidden' name='RoundRobin_" & CStr(iArea) & "' size='1' value='1'>")
                fs.add("<input type='hidden' name='RoundRobinDelay_" & CStr(iArea) & "' size='1' value='0'>")
                fs.add("<input type='hidden' name='InterZoneDelay_" & CStr(iArea) & "' size='2' value='0'>")
            Else
                'show current ini file settings for Round Robin Cycle with 1 or more cycles with each
                'round robin cycle delayed after the previous cycle by the round robin delay time. Any additional
                'interzone delay is then added before starting the next zone in the sequence.

                '----------------------------------------------------------  Begin InterZone Delay Web Interface Section
                With fs

                    .add("<table border='0'>&nbsp;</table><Table width='" & gTableWidth & "' border='5' frame='box'><tr>")

                    'Area #__ InterZone Scheduling Delays
                    .add(FormatCell("Area " & CStr(iArea + 1) & " InterZone Scheduling Delays", gAreaHeader, "4", "Center"))

                    'Round Robin Cycles Cycle with Delay between Cycle Starts (minutes)
                    .add("</tr><tr>")

                    ' The note follows the running round-robin count, not the value in the
                    ' settings file shown in the input, so it changes only after that count
                    ' changes.
                    If RTData.rtiAreaRoundRobinCount(iArea) > 1 Then
                        DelayComment = "<br>&nbsp;<br>Note soil moisture level in all zones of " & "Area " & CStr(iArea + 1) & " will be synchronized"
                    Else
                        DelayComment = ""
                    End If

                    ' Setting keys have no underscore while form fields do. The cycle delay
                    ' defaults to 1 minute here, whereas the hidden path posts 0.
                    .add(FormatCell("Run zones of area in round-robin style with duration distributed over&nbsp;" & _
                    "<input type='text' name='RoundRobin_" & CStr(iArea) & "' size='1' value='" & _
                       hs.GetIniSetting("AREA", "RoundRobin" & CStr(iArea), "1", "dalraTo.ini") & _
                       "'>&nbsp;round-robin cycles<br>" & "and delay of &nbsp;" & _
                    "<input type='text' name='RoundRobinDelay_" & CStr(iArea) & "' size='1' value='" & _
                       hs.GetIniSetting("AREA", "RoundRobinDelay" & CStr(iArea), "1", "dalraTo.ini") & _
                           "'>&nbsp;minutes between each cycle" & DelayComment, TABLEROWODD, "4", "Center"))


                    'InterZone delay between zone start times to allow previous zone to recover
                    .add("</tr><tr>")

                    ' Defaults to 0 minutes when the key is missing.
                    .add(FormatCell("Add delay of&nbsp;" & _
                    "<input type='text' name='InterZoneDelay_" & CStr(iArea) & "' size='2' value='" & _
                        hs.GetIniSetting("AREA", "InterZoneDelay" & CStr(iArea), "0", "dalraTo.ini") & _
                         "'>&nbsp;minutes between each zone", TABLEROWODD, "4", "Center"))

                    .add("</tr></table>")
                End With
            End If

        Catch ex As Exception
            Common.hsWritelogEx("dalraTo", "AddInterZoneDelays", ex.Message)
        End Try


    End Sub
    Public Function ShowPumpOption(ByVal iArea As Short) As String

        Dim PumpEnabled As Boolean
        Dim PumpName As String
        Dim PumpString As String
        'Set Area's Pump Options
        '-------------------------------------

        Try

            ' The stored value is inverted: 0, a missing key or non-numeric text all mean enabled,
            ' which the radio posts back as value 0 under Enable=On.
            PumpEnabled = Val(hs.GetIniSetting("AREA", "PumpOption" & CStr(iArea), "0", "dalraTo.ini")) = 0

            'Use a fastString for performance.
            PumpName = "PumpOption_" & CStr(iArea)
            Using ASPPumpOption As New FastString
                With ASPPumpOption
                    .add("<input type='radio' name='")
                    .add(PumpName)
                    .add("' value='0'")
                    If PumpEnabled Then
                        .add(" checked")
                    End If
                    .add(">Enable=On<br><input type='radio' name='")
                    .add(PumpName)
                    .add("' value='1'")
                    If Not PumpEnabled Then
                        .add(" checked")
                    End If
                    .add(">Enable=Off")
                    PumpString = .Value
                    .Dispose()
                    ' Returning inside Using still disposes the buffer; the HTML was copied to
                    ' PumpString first.
                    Return PumpString
                End With
            End Using

        Catch ex As Exception
            Common.hsWritelogEx("dalraTo", "ShowPumpOption", ex.Message)
            ' On failure the caller gets an empty string, so no pump radios appear.
            ShowPumpOption = ""
        End Try

    End Function
End Module
