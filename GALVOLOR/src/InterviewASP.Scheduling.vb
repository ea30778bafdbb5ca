' Builds the area-scheduling steps of the setup interview: strategy, sequence, inter-zone delays,
' time of day, calendar adjustments and program times. Each step function is called with a title
' and the request. An empty title means the step's form is being accepted: values are read area by
' area through AreaASP or ProgramASP, ASPIniSync runs once, and an empty string is returned. A
' non-empty title renders the step's HTML page into a FastString. All steps share
' GlobalData.sInterviewLevel and gAreaHeader, and read RTData. Steps that do not apply to the
' current version or configuration skip ahead by advancing GlobalData.iInterviewStep and rendering
' the following step instead.
Option Strict Off
Option Explicit On
Imports Microsoft.VisualBasic
Partial Module InterviewASP
#Region "Area Specific"
#End Region


    ''' <summary>
    ''' Control-strategy step, shown for every version. Areas are visited from 0 to
    ''' RTData.rtiAreaUbound, and only those with a positive MaxZones setting take part, both when
    ''' accepting and when rendering.
    ''' </summary>
    Private Function AreaControlStrategy(ByVal sTitle As String, ByVal oRequest As Object) As String
        Dim yo As Integer
        Dim I As Short
        Dim sData As String
        Try


            yo = 20
            yo = 30
            ' An empty title selects the accept path. Here gAreaHeader is not set before each
            ' AcceptControlStrategy call, unlike the accept loops of the later steps.
            If sTitle = "" Then
                yo = 40
                For I = 0 To RTData.rtiAreaUbound
                    yo = 50
                    ' The setting is read from the ZONES section under a key such as "MaxZones2"
                    ' for I = 2, with 0 passed as the default. Under Option Strict Off the CStr
                    ' result is compared with 0 by late binding, so an area whose value is 0 is
                    ' skipped.
                    If CStr(GetIniNumber("MaxZones" & I, 0, "ZONES")) > 0 Then
                        yo = 60
                        AreaASP.AcceptControlStrategy(oRequest, I)
                        yo = 70
                    End If
                    yo = 80
                Next
                yo = 90
                ' Runs once, after every area has been accepted, and only on the accept path; the
                ' rendering path never calls it.
                ASPInit.ASPIniSync()
                Return ""
            End If

            Using sb As New FastString
                yo = 130
                With sb

                    yo = 140
                    ' These two levels must be set before InterviewHeader and InterviewText run,
                    ' because every text key below is built from them. For example, a title "X"
                    ' gives the key "Setup-4 Areas_X_If Basic Version".
                    GlobalData.sInterviewLevel(0) = "Setup-4 Areas"
                    yo = 150
                    GlobalData.sInterviewLevel(1) = sTitle
                    yo = 160
                    .Add(InterviewHeader(sTitle))

                    yo = 170
                    ' Version 0 gets only the basic text. Version 1 gets only the "not Basic"
                    ' text. Any other value gets both the "not Basic" text and the Pro text,
                    ' because the inner Else catches everything that is neither 0 nor 1.
                    If RTData.rtiVersion = 0 Then
                        yo = 180
                        .Add(InterviewText(GlobalData.sInterviewLevel(0) & "_" & sTitle & "_If Basic Version"))
                        yo = 190
                    Else
                        yo = 200
                        .Add(InterviewText(GlobalData.sInterviewLevel(0) & "_" & sTitle & "_If not Basic Version"))
                        yo = 210
                        If RTData.rtiVersion = 1 Then
                            yo = 220
                        Else
                            yo = 230
                            .Add(InterviewText(GlobalData.sInterviewLevel(0) & "_" & sTitle & "_If Pro Version"))
                            yo = 240
                        End If
                        yo = 250

                    End If
                    yo = 260
                    ' This markup closes the current row, emits a spacer row and reopens a row, so
                    ' it expects a row to be open already.
                    .Add("</tr><tr>&nbsp;</tr><tr>")

                    yo = 270
                    For I = 0 To RTData.rtiAreaUbound
                        ' With more than one area in use, the header carries a 1-based area
                        ' number; for I = 0 it becomes TABLEHEADER & "1". The + binds tighter than
                        ' &, so I + 1 is computed first. With a single area, the bare TABLEHEADER
                        ' is used.
                        If AreaASP.AreasUsedCount() > 1 Then
                            GlobalData.gAreaHeader = GlobalData.TABLEHEADER & I + 1
                        Else
                            GlobalData.gAreaHeader = GlobalData.TABLEHEADER
                        End If


                        yo = 280
                        If CStr(GetIniNumber("MaxZones" & I, 0, "ZONES")) > 0 Then
                            yo = 290
                            ' AddControlStrategy writes the area's table directly into sb and
                            ' reads gAreaHeader, which was set just above.
                            AreaASP.AddControlStrategy(sb, I)
                            yo = 300
                        End If
                        yo = 310
                    Next
                    yo = 320
                    .Add("</tr><tr>&nbsp;</tr><tr>")

                    yo = 330
                    .Add("<table>")

                    yo = 340
                    ' UpdateButton is the only submit control on this page.
                    .Add(FormatCell("<input type='submit' name ='UpdateButton' value='Save Selection and Advance to Next Step'>", GlobalData.TABLEROWEVEN, "1", "Center"))

                    yo = 350
                    .Add("</table>")

                    sData = .Value
                    .Dispose()
                End With
            End Using

            Return sData

        Catch ex As Exception

            yo = 390
            ' A failure is logged and returns the same empty string as a successful accept, so the
            ' two cases can only be told apart through the log.
            hsWritelogEx("dalraTo", "AreaControlStrategy", ex.Message)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Sequence step. It applies only when RTData.rtiVersion is neither 0 nor 1; otherwise it hands
    ''' off to the following step.
    ''' </summary>
    Private Function AreaandZoneSequenceControl(ByVal sTitle As String, ByVal oRequest As Object) As String
        Dim yo As Integer
        Dim I As Short
        Dim sData As String
        Try


            yo = 20
            yo = 30
            ' This check comes before the empty-title test. On versions 0 and 1 even a form
            ' submission advances the step and returns the next step's rendered page rather than
            ' an empty string.
            If RTData.rtiVersion = 0 Or RTData.rtiVersion = 1 Then
                yo = 40
                NextInterviewStep()
                yo = 50
                sData = CurrentInterviewStep(sInterviewTitle(GlobalData.iInterviewStep), oRequest)
                Return sData
            End If

            yo = 80
            If sTitle = "" Then
                yo = 90
                For I = 0 To RTData.rtiAreaUbound
                    ' Unlike the accept loop of the control-strategy step, this one sets
                    ' gAreaHeader before each AcceptSequenceSelections call.
                    If AreaASP.AreasUsedCount() > 1 Then
                        GlobalData.gAreaHeader = GlobalData.TABLEHEADER & I + 1
                    Else
                        GlobalData.gAreaHeader = GlobalData.TABLEHEADER
                    End If


                    yo = 100

                    If CStr(GetIniNumber("MaxZones" & I, 0, "ZONES")) > 0 Then
                        yo = 110
                        AreaASP.AcceptSequenceSelections(oRequest, I)
                        yo = 120
                    End If
                    yo = 130
                Next
                yo = 140
                ASPInit.ASPIniSync()
                Return ""
            End If

            Using sb As New FastString
                yo = 170
                With sb

                    yo = 180
                    GlobalData.sInterviewLevel(0) = "Setup-4 Areas"
                    yo = 190
                    GlobalData.sInterviewLevel(1) = sTitle
                    yo = 200
                    .Add(InterviewHeader(sTitle))
                    yo = 210
                    ' The "_If MultipleAreas" text is added whatever the number of areas in use.
                    .Add(InterviewText(GlobalData.sInterviewLevel(0) & "_" & sTitle & "_If MultipleAreas"))
                    yo = 220
                    .Add("</tr><tr>&nbsp;</tr><tr>")

                    yo = 230
                    For I = 0 To RTData.rtiAreaUbound
                        If AreaASP.AreasUsedCount() > 1 Then
                            GlobalData.gAreaHeader = GlobalData.TABLEHEADER & I + 1
                        Else
                            GlobalData.gAreaHeader = GlobalData.TABLEHEADER
                        End If

                        yo = 240

                        If CStr(GetIniNumber("MaxZones" & I, 0, "ZONES")) > 0 Then
                            yo = 250
                            AreaASP.AddSequence(sb, I)
                            yo = 260
                        End If
                        yo = 270
                    Next
                    yo = 280
                    .Add("</tr><tr>&nbsp;</tr><tr>")

                    yo = 290
                    .Add("<table>")

                    yo = 300
                    .Add(FormatCell("<input type='submit' name ='UpdateButton' value='Save Selection and Advance to Next Step'>", GlobalData.TABLEROWEVEN, "1", "Center"))

                    yo = 310
                    .Add("</table>")

                    sData = .Value
                    .Dispose()
                End With
            End Using

            Return sData

        Catch ex As Exception

            yo = 350
            hsWritelogEx("dalraTo", "AreaandZoneSequenceControl", ex.Message)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Inter-zone delay step. It has the same version skip and the same accept/render split as the
    ''' sequence step, with the per-area work delegated to AcceptInterZoneDelays and
    ''' AddInterZoneDelays.
    ''' </summary>
    Private Function InterZoneDelayScheduling(ByVal sTitle As String, ByVal oRequest As Object) As String
        Dim yo As Integer
        Dim I As Short
        Dim sData As String
        Try


            yo = 20
            yo = 30
            If RTData.rtiVersion = 0 Or RTData.rtiVersion = 1 Then
                yo = 40
                NextInterviewStep()
                yo = 50
                sData = CurrentInterviewStep(sInterviewTitle(GlobalData.iInterviewStep), oRequest)
                Return sData
            End If

            yo = 80
            If sTitle = "" Then
                yo = 90
                For I = 0 To RTData.rtiAreaUbound
                    If AreaASP.AreasUsedCount() > 1 Then
                        GlobalData.gAreaHeader = GlobalData.TABLEHEADER & I + 1
                    Else
                        GlobalData.gAreaHeader = GlobalData.TABLEHEADER
                    End If


                    yo = 100
                    If CStr(GetIniNumber("MaxZones" & I, 0, "ZONES")) > 0 Then
                        yo = 110
                        AreaASP.AcceptInterZoneDelays(oRequest, I)
                        yo = 120
                    End If
                    yo = 130
                Next
                yo = 140
                ASPInit.ASPIniSync()
                Return ""
            End If

            Using sb As New FastString
                yo = 180
                With sb

                    yo = 190
                    GlobalData.sInterviewLevel(0) = "Setup-4 Areas"
                    yo = 200
                    GlobalData.sInterviewLevel(1) = sTitle
                    yo = 210
                    .Add(InterviewHeader(sTitle))
                    yo = 220
                    ' The text key has no suffix here, e.g. "Setup-4 Areas_X" for title "X".
                    .Add(InterviewText(GlobalData.sInterviewLevel(0) & "_" & sTitle))
                    yo = 230
                    .Add("</tr><tr>&nbsp;</tr><tr>")

                    yo = 240
                    For I = 0 To RTData.rtiAreaUbound
                        If AreaASP.AreasUsedCount() > 1 Then
                            GlobalData.gAreaHeader = GlobalData.TABLEHEADER & I + 1
                        Else
                            GlobalData.gAreaHeader = GlobalData.TABLEHEADER
                        End If


                        yo = 250
                        If CStr(GetIniNumber("MaxZones" & I, 0, "ZONES")) > 0 Then
                            yo = 260
                            AreaASP.AddInterZoneDelays(sb, I)
                            yo = 270
                        End If
                        yo = 280
                    Next
                    yo = 290
                    .Add("</tr><tr>&nbsp;</tr><tr>")

                    yo = 300
                    .Add("<table>")

                    yo = 310
                    .Add(FormatCell("<input type='submit' name ='UpdateButton' value='Save Selection and Advance to Next Step'>", GlobalData.TABLEROWEVEN, "1", "Center"))

                    yo = 320
                    .Add("</table>")

                    sData = .Value
                    .Dispose()
                End With
            End Using

            Return sData

        Catch ex As Exception

            yo = 360
            hsWritelogEx("dalraTo", "InterZoneDelayScheduling", ex.Message)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Time-of-day step, shown for every version. A StayButton submit saves the values and redraws
    ''' this same page. That lets the user enter several start times one after another before
    ''' advancing.
    ''' </summary>
    Private Function TimeofDaySchedulingControl(ByVal sTitle As String, ByVal oRequest As Object) As String
        Dim yo As Integer
        Dim bStay As Boolean
        Dim I As Short
        Dim bWithTimes As Boolean
        Dim sData As String
        Try


            yo = 20
            yo = 30
            ' bStay is True when the request carries a non-empty StayButton value, meaning the
            ' stay button was used for this submission.
            bStay = (hsForm(oRequest, "StayButton") <> "")
            yo = 40
            ' When bStay is set, areas are accepted even though the title is non-empty, and
            ' control then falls through to rendering.
            If sTitle = "" Or bStay Then
                yo = 50
                For I = 0 To RTData.rtiAreaUbound
                    yo = 60

                    If CStr(GetIniNumber("MaxZones" & I, 0, "ZONES")) > 0 Then
                        yo = 70
                        AreaASP.AcceptSchedulingTimes(oRequest, I)
                        yo = 80
                    End If
                    yo = 90
                Next

                yo = 100
                ' ASPIniSync and the empty return happen only when advancing. A stay submission
                ' skips the sync and goes on to redraw the page.
                If Not bStay Then
                    yo = 110
                    ASPInit.ASPIniSync()
                    Return ""
                End If

                yo = 150
            End If

            Using sb As New FastString
                yo = 160
                With sb
                    yo = 170
                    GlobalData.sInterviewLevel(0) = "Setup-4 Areas"
                    yo = 180
                    GlobalData.sInterviewLevel(1) = sTitle
                    yo = 190
                    .Add(InterviewHeader(sTitle))

                    yo = 200
                    If RTData.rtiVersion = 0 Then
                        yo = 210
                        .Add(InterviewText(GlobalData.sInterviewLevel(0) & "_" & sTitle & "_If Basic Version"))
                        yo = 220
                        .Add("</tr><tr>&nbsp;</tr><tr>")
                        yo = 230
                    Else
                        yo = 240
                        .Add(InterviewText(GlobalData.sInterviewLevel(0) & "_" & sTitle & "_If not Basic Version"))
                        yo = 250
                        .Add("</tr><tr>&nbsp;</tr><tr>")
                        yo = 260
                    End If

                    yo = 270
                    For I = 0 To RTData.rtiAreaUbound
                        yo = 280
                        ' This loop adds the timed-strategy explanation at most once, for the
                        ' first area whose strategy is at or below rtiINTERVAL. It checks neither
                        ' MaxZones nor whether the area is used. The Pro addition appears only
                        ' when rtiVersion is exactly 2.
                        If RTData.rtiAreaControlStrategy(I) <= RTData.rtiINTERVAL Then 'Timed Strategy
                            yo = 290
                            .Add(InterviewText(GlobalData.sInterviewLevel(0) & "_" & sTitle & "_If TimedStrategy"))
                            yo = 300
                            If RTData.rtiVersion = 2 Then
                                yo = 310
                                .Add(InterviewText(GlobalData.sInterviewLevel(0) & "_" & sTitle & "_If TimedStrategy and Pro Version"))
                                yo = 320
                            End If
                            yo = 330
                            .Add("</tr><tr>&nbsp;</tr><tr>")

                            yo = 340
                            Exit For
                        End If
                        yo = 360
                    Next

                    ' bWithTimes becomes True only if at least one area with zones also has a
                    ' timed strategy. It decides whether the stay button is offered.
                    bWithTimes = False
                    yo = 370
                    For I = 0 To RTData.rtiAreaUbound
                        If AreaASP.AreasUsedCount() > 1 Then
                            GlobalData.gAreaHeader = GlobalData.TABLEHEADER & I + 1
                        Else
                            GlobalData.gAreaHeader = GlobalData.TABLEHEADER
                        End If


                        yo = 380
                        If CStr(GetIniNumber("MaxZones" & I, 0, "ZONES")) > 0 Then
                            yo = 390
                            ' Inhibit times are added for every area that has zones. Start times
                            ' are added only for areas at or below rtiINTERVAL.
                            AreaASP.AddInhibitTimes(sb, I)
                            yo = 400
                            If RTData.rtiAreaControlStrategy(I) <= RTData.rtiINTERVAL Then 'Timed Strategy
                                yo = 410
                                AreaASP.AddStartTimes(sb, I)
                                bWithTimes = True
                                yo = 420
                            End If
                            yo = 430
                        End If
                        yo = 440
                    Next

                    yo = 450
                    .Add("</tr><tr>&nbsp;</tr><tr>")

                    yo = 460
                    .Add("<table>")

                    If bWithTimes Then
                        yo = 470
                        ' The stay button is offered only when start times were rendered, because
                        ' without them there is no next time to enter.
                        .Add("<td align='center'><input type='submit' name ='StayButton' value='Save Selection and Enter Next Time'>")

                        yo = 480
                        .Add("</tr><tr>")
                    End If
                    yo = 490
                    ' These buttons are written as raw cells rather than through FormatCell, so
                    ' they get no row styling.
                    .Add("<td align='center'><input type='submit' name ='UpdateButton' value='Save Selection and Advance to Next Step'>")

                    yo = 500
                    .Add("</table>")

                    sData = .Value
                    .Dispose()
                End With
            End Using

            Return sData

        Catch ex As Exception

            yo = 540
            hsWritelogEx("dalraTo", "TimeofDaySchedulingControl", ex.Message)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Calendar adjustment step. It is skipped on versions 0 and 1 in the same way as the sequence
    ''' step. Otherwise each area with zones is accepted through AcceptCalendarSelections or
    ''' rendered through AddMonthlyTime.
    ''' </summary>
    Private Function CalendarbasedSchedulingAdjustments(ByVal sTitle As String, ByVal oRequest As Object) As String
        Dim yo As Integer
        Dim I As Short
        Dim sData As String
        Try


            yo = 20
            yo = 30
            If RTData.rtiVersion = 0 Or RTData.rtiVersion = 1 Then
                yo = 40
                NextInterviewStep()
                yo = 50
                sData = CurrentInterviewStep(sInterviewTitle(GlobalData.iInterviewStep), oRequest)
                Return sData
            End If

            yo = 80
            If sTitle = "" Then
                yo = 90
                For I = 0 To RTData.rtiAreaUbound
                    yo = 100
                    If CStr(GetIniNumber("MaxZones" & I, 0, "ZONES")) > 0 Then
                        yo = 110
                        AreaASP.AcceptCalendarSelections(oRequest, I)
                        yo = 120
                    End If
                    yo = 130
                Next

                yo = 140
                ASPInit.ASPIniSync()
                Return ""
            End If

            Using sb As New FastString
                yo = 180
                With sb

                    yo = 190
                    GlobalData.sInterviewLevel(0) = "Setup-4 Areas"
                    yo = 200
                    GlobalData.sInterviewLevel(1) = sTitle
                    yo = 210
                    .Add(InterviewHeader(sTitle))

                    yo = 220
                    .Add(InterviewText(GlobalData.sInterviewLevel(0) & "_" & sTitle))
                    yo = 230
                    .Add("</tr><tr>&nbsp;</tr><tr>")

                    yo = 240
                    For I = 0 To RTData.rtiAreaUbound
                        If AreaASP.AreasUsedCount() > 1 Then
                            GlobalData.gAreaHeader = GlobalData.TABLEHEADER & I + 1
                        Else
                            GlobalData.gAreaHeader = GlobalData.TABLEHEADER
                        End If


                        yo = 250
                        If CStr(GetIniNumber("MaxZones" & I, 0, "ZONES")) > 0 Then
                            yo = 260
                            ' AddMonthlyTime appends the area's table to sb and uses the
                            ' gAreaHeader set just above.
                            AreaASP.AddMonthlyTime(sb, I)
                            yo = 270
                        End If
                        yo = 280
                    Next
                    yo = 290
                    .Add("</tr><tr>&nbsp;</tr><tr>")

                    yo = 300
                    .Add("<table>")

                    yo = 310
                    .Add(FormatCell("<input type='submit' name ='UpdateButton' value='Save Selection and Advance to Next Step'>", GlobalData.TABLEROWEVEN, "1", "Center"))

                    yo = 320
                    .Add("</table>")

                    sData = .Value
                    .Dispose()
                End With
            End Using

            Return sData

        Catch ex As Exception

            yo = 360
            hsWritelogEx("dalraTo", "CalendarbasedSchedulingAdjustments", ex.Message)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Program-time step. It is shown only when some used area has a timed strategy with a real
    ''' first start time. Programs are handled as a whole by ProgramASP, with no per-area loop.
    ''' </summary>
    Private Function ProgramTimeTailoring(ByVal sTitle As String, ByVal oRequest As Object) As String
        Dim yo As Integer
        Dim bWithTimes As Boolean
        Dim I As Short
        Dim sData As String
        Try


            yo = 20
            yo = 30
            bWithTimes = False
            yo = 40
            ' Unlike the other steps, this check visits the fixed indices 0 through 7 and tests
            ' rtbAreaIsUsed instead of MaxZones. It counts strategies strictly below rtiMEASURED
            ' as timed, where the time-of-day step uses at most rtiINTERVAL. The loop stops at the
            ' first qualifying area.
            For I = 0 To 7
                yo = 50
                If RTData.rtbAreaIsUsed(I) Then
                    yo = 60
                    If RTData.rtiAreaControlStrategy(I) < RTData.rtiMEASURED Then 'Timed Strategy
                        yo = 70
                        ' 1500 is 25 × 60 minutes, the 25:00 named in the comment. A first start
                        ' time at that value lies past the end of the day and is treated as no
                        ' start, so such an area does not qualify.
                        If RTData.rtiAreaStartTime(I, 1) <> 1500 Then 'Not Start at 25:00
                            yo = 80
                            bWithTimes = True
                            yo = 90
                            Exit For
                        End If
                        yo = 110
                    End If
                    yo = 120
                End If
                yo = 130
            Next

            yo = 140
            ' With no qualifying area the step is skipped. As in the version skips, this also
            ' happens on the accept path, before the title is checked.
            If bWithTimes = False Then
                yo = 150
                NextInterviewStep()
                yo = 160
                sData = CurrentInterviewStep(sInterviewTitle(GlobalData.iInterviewStep), oRequest)
                Return sData
            End If

            yo = 190
            If sTitle = "" Then
                yo = 200
                ' Accepting is a single call for all programs, followed by one ASPIniSync.
                ProgramASP.AcceptTimedProgramSelections(oRequest)
                yo = 210
                ASPInit.ASPIniSync()
                Return ""
            End If

            Using sb As New FastString
                yo = 250
                With sb

                    yo = 260
                    GlobalData.sInterviewLevel(0) = "Setup-4 Areas"
                    yo = 270
                    GlobalData.sInterviewLevel(1) = sTitle
                    yo = 280
                    .Add(InterviewHeader(sTitle))

                    yo = 290
                    ' The "_If MultiplePrograms" text is added unconditionally once this page is
                    ' shown.
                    .Add(InterviewText(GlobalData.sInterviewLevel(0) & "_" & sTitle & "_If MultiplePrograms"))
                    yo = 300
                    .Add("</tr><tr>&nbsp;</tr><tr>")

                    yo = 310
                    ' AddTimedProgram appends all program rows to sb in one call. gAreaHeader is
                    ' not set here, so it keeps whatever value an earlier step left behind.
                    ProgramASP.AddTimedProgram(sb)

                    yo = 320
                    .Add("</tr><tr>&nbsp;</tr><tr>")
                    yo = 330
                    .Add("<table>")

                    yo = 340
                    .Add(FormatCell("<input type='submit' name ='UpdateButton' value='Save Selection and Advance to Next Step'>", GlobalData.TABLEROWEVEN, "1", "Center"))

                    yo = 350
                    .Add("</table>")

                    sData = .Value
                    .Dispose()
                End With
            End Using

            Return sData

        Catch ex As Exception

            yo = 390
            ' Errors are logged under this function's name and return an empty string, the same
            ' result as a successful accept.
            hsWritelogEx("dalraTo", "ProgramTimeTailoring", ex.Message)
            Return ""
        End Try
    End Function
End Module
