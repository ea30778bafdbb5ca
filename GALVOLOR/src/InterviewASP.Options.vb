Partial Module InterviewASP

    ''' <summary>
    ''' ET method step, skipped for rtiVersion 0 or 1. AddETMethod writes table rows only, so the
    ''' page opens and closes the table around it, as InternetAccessMethod does for AddDownloadMethod.
    ''' </summary>
    Private Function ETComputation(ByVal sTitle As String, ByVal oRequest As Object) As String
        Try
20:
30:         If RTData.rtiVersion = 0 Or RTData.rtiVersion = 1 Then
40:             NextInterviewStep()                                                 'point to next step in interview
50:             Return CurrentInterviewStep(sInterviewTitle(GlobalData.iInterviewStep), oRequest)
            End If

80:         If sTitle = "" Then                                                     'receiving web variables
90:             WeatherSetupASP.AcceptETCalculationMethodSelections(oRequest)
100:            ASPInit.ASPIniSync()                                            'recalculate values for other functions
                Return ""
            End If

            Using fs As New FastString
200:            With fs
210:                GlobalData.sInterviewLevel(0) = "Advanced Setup"
220:                GlobalData.sInterviewLevel(1) = sTitle
230:                .Add(InterviewHeader(sTitle))
240:                .Add(InterviewText(GlobalData.sInterviewLevel(0) & "_" & sTitle))
250:                .Add("</tr><tr>&nbsp;</tr><tr>")
260:                .Add("<Table width='" & GlobalData.gTableWidth & "' border='5' frame='box'>")
270:                WeatherSetupASP.AddETMethod(fs)
280:                .Add("</table>")
290:                .Add("</tr><tr>&nbsp;</tr><tr>")
300:                .Add("<table>")
310:                .Add(HTMLIncludes.FormatCell("<input type='submit' name ='UpdateButton' value='Save Selection and Advance to Next Step'>", GlobalData.TABLEROWEVEN, "1", "Center"))
320:                .Add("</table>")
                    Return .Value
                End With
            End Using

        Catch ex As Exception
500:        Common.hsWritelogEx("dalraTo", "ETComputation", ex.Message)
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Syringing step, skipped for rtiVersion 0 or 1. Shows and saves the syringing section of the
    ''' site page.
    ''' </summary>
    Private Function SyringingControl(ByVal sTitle As String, ByVal oRequest As Object) As String
        Try
20:
30:         If RTData.rtiVersion = 0 Or RTData.rtiVersion = 1 Then
40:             NextInterviewStep()                                                 'point to next step in interview
50:             Return CurrentInterviewStep(sInterviewTitle(GlobalData.iInterviewStep), oRequest)
            End If

80:         If sTitle = "" Then                                                     'receiving web variables
90:             MasterASP.AcceptSyringSelections(oRequest)
100:            ASPInit.ASPIniSync()                                            'recalculate values for other functions
                Return ""
            End If

            Using fs As New FastString
200:            With fs
210:                GlobalData.sInterviewLevel(0) = "Advanced Setup"
220:                GlobalData.sInterviewLevel(1) = sTitle
230:                .Add(InterviewHeader(sTitle))
240:                .Add(InterviewText(GlobalData.sInterviewLevel(0) & "_" & sTitle))
250:                .Add("</tr><tr>&nbsp;</tr><tr>")
260:                MasterASP.AddSyring(fs)
270:                .Add("</tr><tr>&nbsp;</tr><tr>")
280:                .Add("<table>")
290:                .Add(HTMLIncludes.FormatCell("<input type='submit' name ='UpdateButton' value='Save Selection and Advance to Next Step'>", GlobalData.TABLEROWEVEN, "1", "Center"))
300:                .Add("</table>")
                    Return .Value
                End With
            End Using

        Catch ex As Exception
500:        Common.hsWritelogEx("dalraTo", "SyringingControl", ex.Message)
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Manual mode update step, skipped for rtiVersion 0 or 1. Shows and saves the manual mode
    ''' section of the site page.
    ''' </summary>
    Private Function SoilMoistureUpdateonManualControl(ByVal sTitle As String, ByVal oRequest As Object) As String
        Try
20:
30:         If RTData.rtiVersion = 0 Or RTData.rtiVersion = 1 Then
40:             NextInterviewStep()                                                 'point to next step in interview
50:             Return CurrentInterviewStep(sInterviewTitle(GlobalData.iInterviewStep), oRequest)
            End If

80:         If sTitle = "" Then                                                     'receiving web variables
90:             MasterASP.AcceptManualModeSoilSelections(oRequest)
100:            ASPInit.ASPIniSync()                                            'recalculate values for other functions
                Return ""
            End If

            Using fs As New FastString
200:            With fs
210:                GlobalData.sInterviewLevel(0) = "Advanced Setup"
220:                GlobalData.sInterviewLevel(1) = sTitle
230:                .Add(InterviewHeader(sTitle))
240:                .Add(InterviewText(GlobalData.sInterviewLevel(0) & "_" & sTitle))
250:                .Add("</tr><tr>&nbsp;</tr><tr>")
260:                MasterASP.AddManual(fs)
270:                .Add("</tr><tr>&nbsp;</tr><tr>")
280:                .Add("<table>")
290:                .Add(HTMLIncludes.FormatCell("<input type='submit' name ='UpdateButton' value='Save Selection and Advance to Next Step'>", GlobalData.TABLEROWEVEN, "1", "Center"))
300:                .Add("</table>")
                    Return .Value
                End With
            End Using

        Catch ex As Exception
500:        Common.hsWritelogEx("dalraTo", "SoilMoistureUpdateonManualControl", ex.Message)
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Duration adjustment step, skipped for rtiVersion 0 or 1. The seasonal choice is kept only in
    ''' memory by the accept, and ASPIniSync right after it applies it, as on the site page.
    ''' </summary>
    Private Function GlobalDurationAdjustments(ByVal sTitle As String, ByVal oRequest As Object) As String
        Try
20:
30:         If RTData.rtiVersion = 0 Or RTData.rtiVersion = 1 Then
40:             NextInterviewStep()                                                 'point to next step in interview
50:             Return CurrentInterviewStep(sInterviewTitle(GlobalData.iInterviewStep), oRequest)
            End If

80:         If sTitle = "" Then                                                     'receiving web variables
90:             OtherASP.AcceptDurationAdjustmentSelections(oRequest)
100:            ASPInit.ASPIniSync()                                            'recalculate values for other functions
                Return ""
            End If

            Using fs As New FastString
200:            With fs
210:                GlobalData.sInterviewLevel(0) = "Advanced Setup"
220:                GlobalData.sInterviewLevel(1) = sTitle
230:                .Add(InterviewHeader(sTitle))
240:                .Add(InterviewText(GlobalData.sInterviewLevel(0) & "_" & sTitle))
250:                .Add("</tr><tr>&nbsp;</tr><tr>")
260:                MasterASP.AddDurations(fs)
270:                .Add("</tr><tr>&nbsp;</tr><tr>")
280:                .Add("<table>")
290:                .Add(HTMLIncludes.FormatCell("<input type='submit' name ='UpdateButton' value='Save Selection and Advance to Next Step'>", GlobalData.TABLEROWEVEN, "1", "Center"))
300:                .Add("</table>")
                    Return .Value
                End With
            End Using

        Catch ex As Exception
500:        Common.hsWritelogEx("dalraTo", "GlobalDurationAdjustments", ex.Message)
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Miscellaneous step, skipped when rtiVersion is 0 (AddMisc renders nothing there). AddMisc also
    ''' holds the site name, so the site name is saved with the other options, as on the site page.
    ''' </summary>
    Private Function MiscellaneousOptions(ByVal sTitle As String, ByVal oRequest As Object) As String
        Try
20:
30:         If RTData.rtiVersion = 0 Then
40:             NextInterviewStep()                                                 'point to next step in interview
50:             Return CurrentInterviewStep(sInterviewTitle(GlobalData.iInterviewStep), oRequest)
            End If

80:         If sTitle = "" Then                                                     'receiving web variables
90:             MasterASP.AcceptMiscSelections(oRequest)
100:            MasterASP.AcceptSiteName(oRequest)
110:            ASPInit.ASPIniSync()                                            'recalculate values for other functions
                Return ""
            End If

            Using fs As New FastString
200:            With fs
210:                GlobalData.sInterviewLevel(0) = "Advanced Setup"
220:                GlobalData.sInterviewLevel(1) = sTitle
230:                .Add(InterviewHeader(sTitle))
240:                .Add(InterviewText(GlobalData.sInterviewLevel(0) & "_" & sTitle))
250:                .Add("</tr><tr>&nbsp;</tr><tr>")
260:                MasterASP.AddMisc(fs)
270:                .Add("</tr><tr>&nbsp;</tr><tr>")
280:                .Add("<table>")
290:                .Add(HTMLIncludes.FormatCell("<input type='submit' name ='UpdateButton' value='Save Selection and Advance to Next Step'>", GlobalData.TABLEROWEVEN, "1", "Center"))
300:                .Add("</table>")
                    Return .Value
                End With
            End Using

        Catch ex As Exception
500:        Common.hsWritelogEx("dalraTo", "MiscellaneousOptions", ex.Message)
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Display step, skipped for rtiVersion 0 or 1. AcceptDisplaySelections also saves the calendar
    ''' popup fields, so the calendar section is shown with the display section, as on the other page.
    ''' </summary>
    Private Function BrowserDisplayPreferences(ByVal sTitle As String, ByVal oRequest As Object) As String
        Try
20:
30:         If RTData.rtiVersion = 0 Or RTData.rtiVersion = 1 Then
40:             NextInterviewStep()                                                 'point to next step in interview
50:             Return CurrentInterviewStep(sInterviewTitle(GlobalData.iInterviewStep), oRequest)
            End If

80:         If sTitle = "" Then                                                     'receiving web variables
90:             OtherASP.AcceptDisplaySelections(oRequest)
100:            ASPInit.ASPIniSync()                                            'recalculate values for other functions
                Return ""
            End If

            Using fs As New FastString
200:            With fs
210:                GlobalData.sInterviewLevel(0) = "Advanced Setup"
220:                GlobalData.sInterviewLevel(1) = sTitle
230:                .Add(InterviewHeader(sTitle))
240:                .Add(InterviewText(GlobalData.sInterviewLevel(0) & "_" & sTitle))
250:                .Add("</tr><tr>&nbsp;</tr><tr>")
260:                OtherASP.AddDisplay(fs)
270:                OtherASP.AddCalendar(fs)
280:                .Add("</tr><tr>&nbsp;</tr><tr>")
290:                .Add("<table>")
300:                .Add(HTMLIncludes.FormatCell("<input type='submit' name ='UpdateButton' value='Save Selection and Advance to Next Step'>", GlobalData.TABLEROWEVEN, "1", "Center"))
310:                .Add("</table>")
                    Return .Value
                End With
            End Using

        Catch ex As Exception
500:        Common.hsWritelogEx("dalraTo", "BrowserDisplayPreferences", ex.Message)
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' xAP step, skipped for rtiVersion 0 or 1. Shows and saves the supplemental xAP section.
    ''' </summary>
    Private Function xAPInterface(ByVal sTitle As String, ByVal oRequest As Object) As String
        Try
20:
30:         If RTData.rtiVersion = 0 Or RTData.rtiVersion = 1 Then
40:             NextInterviewStep()                                                 'point to next step in interview
50:             Return CurrentInterviewStep(sInterviewTitle(GlobalData.iInterviewStep), oRequest)
            End If

80:         If sTitle = "" Then                                                     'receiving web variables
90:             OtherASP.AcceptXapModeSelections(oRequest)
100:            ASPInit.ASPIniSync()                                            'recalculate values for other functions
                Return ""
            End If

            Using fs As New FastString
200:            With fs
210:                GlobalData.sInterviewLevel(0) = "Advanced Setup"
220:                GlobalData.sInterviewLevel(1) = sTitle
230:                .Add(InterviewHeader(sTitle))
240:                .Add(InterviewText(GlobalData.sInterviewLevel(0) & "_" & sTitle))
250:                .Add("</tr><tr>&nbsp;</tr><tr>")
260:                OtherASP.AddXap(fs)
270:                .Add("</tr><tr>&nbsp;</tr><tr>")
280:                .Add("<table>")
290:                .Add(HTMLIncludes.FormatCell("<input type='submit' name ='UpdateButton' value='Save Selection and Advance to Next Step'>", GlobalData.TABLEROWEVEN, "1", "Center"))
300:                .Add("</table>")
                    Return .Value
                End With
            End Using

        Catch ex As Exception
500:        Common.hsWritelogEx("dalraTo", "xAPInterface", ex.Message)
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Step 43, titled Database. It cannot be named Database while Module Database exists. Skipped
    ''' for rtiVersion 0 or 1. A database name that does not fit the chosen type is logged by the
    ''' accept and nothing is saved.
    ''' </summary>
    Private Function DatabaseSetup(ByVal sTitle As String, ByVal oRequest As Object) As String
        Try
20:
30:         If RTData.rtiVersion = 0 Or RTData.rtiVersion = 1 Then
40:             NextInterviewStep()                                                 'point to next step in interview
50:             Return CurrentInterviewStep(sInterviewTitle(GlobalData.iInterviewStep), oRequest)
            End If

80:         If sTitle = "" Then                                                     'receiving web variables
90:             OtherASP.AcceptDatabaseSelections(oRequest)
100:            ASPInit.ASPIniSync()                                            'recalculate values for other functions
                Return ""
            End If

            Using fs As New FastString
200:            With fs
210:                GlobalData.sInterviewLevel(0) = "Advanced Setup"
220:                GlobalData.sInterviewLevel(1) = sTitle
230:                .Add(InterviewHeader(sTitle))
240:                .Add(InterviewText(GlobalData.sInterviewLevel(0) & "_" & sTitle))
250:                .Add("</tr><tr>&nbsp;</tr><tr>")
260:                OtherASP.AddDatabase(fs)
270:                .Add("</tr><tr>&nbsp;</tr><tr>")
280:                .Add("<table>")
290:                .Add(HTMLIncludes.FormatCell("<input type='submit' name ='UpdateButton' value='Save Selection and Advance to Next Step'>", GlobalData.TABLEROWEVEN, "1", "Center"))
300:                .Add("</table>")
                    Return .Value
                End With
            End Using

        Catch ex As Exception
500:        Common.hsWritelogEx("dalraTo", "DatabaseSetup", ex.Message)
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Homeseer step, skipped when rtiVersion is 0 or when stand-alone, the case in which the other
    ''' page leaves the Homeseer section out. AcceptHomeseerSelections also saves TCPServerOption, which
    ''' AddServerPort shows, so the server port section is shown and saved with it.
    ''' </summary>
    Private Function HomeseerOptions(ByVal sTitle As String, ByVal oRequest As Object) As String
        Try
20:
30:         If RTData.rtiVersion = 0 Or RTData.rtbParentIsStandAlone Then
40:             NextInterviewStep()                                                 'point to next step in interview
50:             Return CurrentInterviewStep(sInterviewTitle(GlobalData.iInterviewStep), oRequest)
            End If

80:         If sTitle = "" Then                                                     'receiving web variables
90:             OtherASP.AcceptHomeseerSelections(oRequest)
100:            OtherASP.AcceptValveProtectDevice(oRequest)
110:            OtherASP.AcceptHomeseerSpecificSelections(oRequest)
120:            OtherASP.AcceptServerPortSelections(oRequest)
130:            ASPInit.ASPIniSync()                                            'recalculate values for other functions
                Return ""
            End If

            Using fs As New FastString
200:            With fs
210:                GlobalData.sInterviewLevel(0) = "Advanced Setup"
220:                GlobalData.sInterviewLevel(1) = sTitle
230:                .Add(InterviewHeader(sTitle))
240:                .Add(InterviewText(GlobalData.sInterviewLevel(0) & "_" & sTitle))
250:                .Add("</tr><tr>&nbsp;</tr><tr>")
260:                OtherASP.AddHomeseer(fs)
270:                OtherASP.AddServerPort(fs)
280:                .Add("</tr><tr>&nbsp;</tr><tr>")
290:                .Add("<table>")
300:                .Add(HTMLIncludes.FormatCell("<input type='submit' name ='UpdateButton' value='Save Selection and Advance to Next Step'>", GlobalData.TABLEROWEVEN, "1", "Center"))
310:                .Add("</table>")
                    Return .Value
                End With
            End Using

        Catch ex As Exception
500:        Common.hsWritelogEx("dalraTo", "HomeseerOptions", ex.Message)
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Backup mode step, skipped for rtiVersion 0 or 1 and when not stand-alone, like the two
    ''' configuration steps that follow it. The mode saved here picks which of them is shown. The
    ''' redundancy section is saved with the same three accepts those steps use.
    ''' </summary>
    Private Function RedundancyandBackup(ByVal sTitle As String, ByVal oRequest As Object) As String
        Try
20:
30:         If RTData.rtiVersion = 0 Or RTData.rtiVersion = 1 Or Not RTData.rtbParentIsStandAlone Then
40:             NextInterviewStep()                                                 'point to next step in interview
50:             Return CurrentInterviewStep(sInterviewTitle(GlobalData.iInterviewStep), oRequest)
            End If

80:         If sTitle = "" Then                                                     'receiving web variables
90:             OtherASP.AcceptBackupSelections(oRequest)
100:            OtherASP.AcceptBackupActions(oRequest)
110:            OtherASP.AcceptMonitoredActions(oRequest)
120:            ASPInit.ASPIniSync()                                            'recalculate values for other functions
                Return ""
            End If

            Using fs As New FastString
200:            With fs
210:                GlobalData.sInterviewLevel(0) = "Advanced Setup"
220:                GlobalData.sInterviewLevel(1) = sTitle
230:                .Add(InterviewHeader(sTitle))
240:                .Add(InterviewText(GlobalData.sInterviewLevel(0) & "_" & sTitle))
250:                .Add("</tr><tr>&nbsp;</tr><tr>")
260:                OtherASP.AddRedundancy(fs)
270:                .Add("</tr><tr>&nbsp;</tr><tr>")
280:                .Add("<table>")
290:                .Add(HTMLIncludes.FormatCell("<input type='submit' name ='UpdateButton' value='Save Selection and Advance to Next Step'>", GlobalData.TABLEROWEVEN, "1", "Center"))
300:                .Add("</table>")
                    Return .Value
                End With
            End Using

        Catch ex As Exception
500:        Common.hsWritelogEx("dalraTo", "RedundancyandBackup", ex.Message)
            Return ""
        End Try

    End Function

End Module
