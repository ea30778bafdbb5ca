' Renders the advanced-setup steps of a setup interview as HTML and stores each step's posted
' answers. The step functions share one shape. A step may first skip itself by calling
' NextInterviewStep and returning CurrentInterviewStep for the title at GlobalData.iInterviewStep.
' Otherwise an empty sTitle marks a submitted form: Accept routines copy the request into
' settings, ASPIniSync runs, and an empty string comes back. With a title, a FastString builder
' collects a header, help text keyed by "Advanced Setup_<title>", sections appended by OtherASP or
' Rain8ASP helpers, and a submit button. Errors are logged under the step's name and yield an
' empty string.
#Region "Imports"
Imports System.Math
Imports System.IO.Ports
#End Region

Partial Module InterviewASP

#Region "Variables"
#End Region

    ''' <summary>
    ''' Shown only when the version is neither 0 nor 1, the parent is standalone, and BackupMode is
    ''' 1 or 2. BackupMode is read from branelorXap.ini, with the posted BackupMode field as the
    ''' fallback value. Val turns non-numeric text into 0, so "2" shows the page while "3" or "abc"
    ''' skips it. A number beyond the Short range makes CShort throw, and the Catch logs that.
    ''' </summary>
    Private Function RedundancyConfiguration(ByVal sTitle As String, ByVal oRequest As Object) As String
        Try
            Dim sHTML As String

20:
30:         If RTData.rtiVersion = 0 Or RTData.rtiVersion = 1 Then
40:             NextInterviewStep()
50:             Return CurrentInterviewStep(sInterviewTitle(GlobalData.iInterviewStep), oRequest)
            End If
80:         Dim sMode As Short = CShort(Val(GlobalData.hs.GetIniSetting("Homeseer Devices", "BackupMode", Common.hsForm(oRequest, "BackupMode"), "branelorXap.ini")))

90:         If (sMode <> 2 And sMode <> 1) Or Not RTData.rtbParentIsStandAlone Then
100:            NextInterviewStep()
110:            Return CurrentInterviewStep(sInterviewTitle(GlobalData.iInterviewStep), oRequest)
            End If

140:        If sTitle = "" Then
150:            OtherASP.AcceptBackupSelections(oRequest)
160:            OtherASP.AcceptBackupActions(oRequest)
170:            OtherASP.AcceptMonitoredActions(oRequest)
180:            OtherASP.AcceptXapStartup(oRequest)
190:            OtherASP.AcceptXapModeSelections(oRequest)
200:            ASPInit.ASPIniSync()

                ' ASPIniSync runs only after every Accept call, so the sync covers all sections
                ' posted from this page. The empty return tells the caller that no page was built
                ' on this pass.
                Return ""
            End If

            ' The OtherASP helpers receive this same builder and append their rows to it, so their
            ' output falls between the separator rows in call order.
            Using oFS As New FastString
240:            With oFS
250:                GlobalData.sInterviewLevel(0) = "Advanced Setup"
260:                GlobalData.sInterviewLevel(1) = sTitle
270:                .Add(InterviewHeader(sTitle))
280:                .Add(InterviewText(GlobalData.sInterviewLevel(0) & "_" & sTitle & "_If Redundancy and not HS"))
290:                .Add("</tr><tr>&nbsp;</tr><tr>")
300:                OtherASP.AddRedundancy(oFS)
310:                .Add("</tr><tr>&nbsp;</tr><tr>")
320:                OtherASP.AddStartup(oFS)
330:                .Add("</tr><tr>&nbsp;</tr><tr>")
340:                OtherASP.AddXap(oFS)
350:                .Add("</tr><tr>&nbsp;</tr><tr>")
360:                .Add("<table>")
370:                .Add(HTMLIncludes.FormatCell("<input type='submit' name ='UpdateButton' value='Save Selection and Advance to Next Step'>", GlobalData.TABLEROWEVEN, "1", "Center"))
380:                .Add("</table>")

                    ' The text is taken before the explicit Dispose so it outlives the builder.
                    sHTML = .Value
                    .Dispose()
                End With
            End Using

            Return sHTML

        Catch ex As Exception
430:        Common.hsWritelogEx("dalraTo", "RedundancyConfiguration", ex.Message)
            ' A failure returns the same empty string as a successful postback, so the result
            ' alone cannot tell the two apart.
            Return ""
        End Try


    End Function

    ''' <summary>
    ''' Counterpart of the redundancy step for BackupMode 3. With a version other than 0 or 1 and a
    ''' standalone parent, a value of exactly 3 shows this page, while 1 or 2 skip it. Unlike the
    ''' redundancy step, it neither accepts nor renders the startup section, and it compares the Val
    ''' result directly without converting to Short.
    ''' </summary>
    Private Function MonitoredConfiguration(ByVal sTitle As String, ByVal oRequest As Object) As String
        Try
            Dim sHTML As String

20:
30:         If RTData.rtiVersion = 0 Or RTData.rtiVersion = 1 Then
40:             NextInterviewStep()
50:             Return CurrentInterviewStep(sInterviewTitle(GlobalData.iInterviewStep), oRequest)
            End If
80:         If Val(GlobalData.hs.GetIniSetting("Homeseer Devices", "BackupMode", Common.hsForm(oRequest, "BackupMode"), "branelorXap.ini")) <> 3 Or Not RTData.rtbParentIsStandAlone Then
90:             NextInterviewStep()
100:            Return CurrentInterviewStep(sInterviewTitle(GlobalData.iInterviewStep), oRequest)
            End If

130:        If sTitle = "" Then
140:            OtherASP.AcceptBackupSelections(oRequest)
150:            OtherASP.AcceptBackupActions(oRequest)
160:            OtherASP.AcceptMonitoredActions(oRequest)
170:            OtherASP.AcceptXapModeSelections(oRequest)
180:            ASPInit.ASPIniSync()
                ' Same postback contract as the redundancy step, minus the startup settings.
                Return ""
            End If

            ' The help text key ends in "_If Monitored and not HS", which keeps it apart from the
            ' redundancy page's text.
            Using oFS As New FastString
220:            With oFS
230:                GlobalData.sInterviewLevel(0) = "Advanced Setup"
240:                GlobalData.sInterviewLevel(1) = sTitle
250:                .Add(InterviewHeader(sTitle))
260:                .Add(InterviewText(GlobalData.sInterviewLevel(0) & "_" & sTitle & "_If Monitored and not HS"))
270:                .Add("</tr><tr>&nbsp;</tr><tr>")
280:                OtherASP.AddRedundancy(oFS)
290:                .Add("</tr><tr>&nbsp;</tr><tr>")
300:                OtherASP.AddXap(oFS)
310:                .Add("</tr><tr>&nbsp;</tr><tr>")
320:                .Add("<table>")
330:                .Add(HTMLIncludes.FormatCell("<input type='submit' name ='UpdateButton' value='Save Selection and Advance to Next Step'>", GlobalData.TABLEROWEVEN, "1", "Center"))
340:                .Add("</table>")

                    sHTML = .Value
                    .Dispose()
                End With
            End Using

            Return sHTML

        Catch ex As Exception
390:        Common.hsWritelogEx("dalraTo", "MonitoredConfiguration", ex.Message)
            Return ""
        End Try


    End Function

    ''' <summary>
    ''' Has no skip condition, so it is shown on every pass through the interview; its postback
    ''' stores only the configuration selections.
    ''' </summary>
    Private Function ConfigurationAdministration(ByVal sTitle As String, ByVal oRequest As Object) As String
        Try
            Dim sHTML As String

20:
30:         If sTitle = "" Then
40:             OtherASP.AcceptConfigSelections(oRequest)
50:             ASPInit.ASPIniSync()

                Return ""
            End If

            Using oFS As New FastString
90:             With oFS
100:                GlobalData.sInterviewLevel(0) = "Advanced Setup"
110:                GlobalData.sInterviewLevel(1) = sTitle
120:                .Add(InterviewHeader(sTitle))
130:                .Add(InterviewText(GlobalData.sInterviewLevel(0) & "_" & sTitle))
140:                .Add("</tr><tr>&nbsp;</tr><tr>")
150:                OtherASP.AddConfig(oFS)
160:                .Add("</tr><tr>&nbsp;</tr><tr>")
170:                .Add("<table>")
180:                .Add(HTMLIncludes.FormatCell("<input type='submit' name ='UpdateButton' value='Save Selection and Advance to Next Step'>", GlobalData.TABLEROWEVEN, "1", "Center"))
190:                .Add("</table>")

200:                sHTML = .Value
                    .Dispose()
210:
                End With
220:
            End Using

            Return sHTML

        Catch ex As Exception
240:        Common.hsWritelogEx("dalraTo", "ConfigurationAdministration", ex.Message)
            Return ""
        End Try


    End Function

    ''' <summary>
    ''' Skipped only when the parent is not standalone; version and BackupMode play no part here,
    ''' unlike in the redundancy and monitored steps.
    ''' </summary>
    Private Function InternetSecurity(ByVal sTitle As String, ByVal oRequest As Object) As String
        Try
            Dim sHTML As String

20:
30:         If Not RTData.rtbParentIsStandAlone Then
40:             NextInterviewStep()
50:             Return CurrentInterviewStep(sInterviewTitle(GlobalData.iInterviewStep), oRequest)
            End If

31:         If sTitle = "" Then
41:             OtherASP.AcceptLoginSelections(oRequest)
51:             ASPInit.ASPIniSync()

                ' Only the login selections are stored before the settings sync.
                Return ""
            End If

            ' AddLogin supplies the single section of this page.
            Using oFS As New FastString
90:             With oFS
100:                GlobalData.sInterviewLevel(0) = "Advanced Setup"
110:                GlobalData.sInterviewLevel(1) = sTitle
120:                .Add(InterviewHeader(sTitle))
130:                .Add(InterviewText(GlobalData.sInterviewLevel(0) & "_" & sTitle))
140:                .Add("</tr><tr>&nbsp;</tr><tr>")
150:                OtherASP.AddLogin(oFS)
160:                .Add("</tr><tr>&nbsp;</tr><tr>")
170:                .Add("<table>")
180:                .Add(HTMLIncludes.FormatCell("<input type='submit' name ='UpdateButton' value='Save Selection and Advance to Next Step'>", GlobalData.TABLEROWEVEN, "1", "Center"))
190:                .Add("</table>")

200:                sHTML = .Value
                    .Dispose()
210:
                End With
220:
            End Using

            Return sHTML

        Catch ex As Exception
240:        Common.hsWritelogEx("dalraTo", "InternetSecurity", ex.Message)
            Return ""
        End Try


    End Function

    ''' <summary>
    ''' Serves two layouts chosen by version. For version 0 or 1 it renders only the header and
    ''' buttons and never takes the postback branch, so an empty sTitle still produces a page. For
    ''' any other version it reads three hardware flags, then either handles a postback or renders
    ''' flag-dependent texts plus the Rain8 timer section.
    ''' </summary>
    Private Function Rain8EPROM(ByVal sTitle As String, ByVal oRequest As Object) As String
        Try
            Dim sHTML As String

            ' Hardware flags from the interview answers: bCondA for Rain8Wireless, bCondB for
            ' Rain8X102, bCondC for Rain8UPB. All three stay False in the version 0 or 1 layout.
            Dim bCondA As Boolean
            Dim bCondB As Boolean
            ' Their texts are added in the order UPB, X10-2, Wireless, whatever the read order.
            ' With only bCondB and bCondC true, for example, the UPB text comes first and then the
            ' X10-2 text, each followed by a separator row.
            Dim bCondC As Boolean

20:
            Using oFS As New FastString
30:             With oFS
40:                 If RTData.rtiVersion = 0 Or RTData.rtiVersion = 1 Then
50:                     GlobalData.sInterviewLevel(0) = "Advanced Setup"
60:                     GlobalData.sInterviewLevel(1) = sTitle
70:                     .Add(InterviewHeader(sTitle))
80:                     .Add("</tr><tr>&nbsp;</tr><tr>")
90:
                    Else
100:                    bCondA = Common.InterviewBoolean("Hardware_Rain8Wireless")
110:                    bCondB = Common.InterviewBoolean("Hardware_Rain8X102")
120:                    bCondC = Common.InterviewBoolean("Hardware_Rain8UPB")

130:                    If sTitle = "" Then
140:                        Rain8ASP.AcceptEEPROMSetup(oRequest)
150:                        RTData.oRain8X10Class.InitRain8RFX10()
160:                        Rain8ASP.PerformEPROMActions(oRequest)
170:                        .Dispose()

                            ' On postback the EEPROM setup is accepted first, then InitRain8RFX10
                            ' runs on RTData.oRain8X10Class, then the EPROM actions named in the
                            ' request are performed, in that order.
                            Return ""
                        End If

200:                    GlobalData.sInterviewLevel(0) = "Advanced Setup"
210:                    GlobalData.sInterviewLevel(1) = sTitle
220:                    .Add(InterviewHeader(sTitle))
230:                    .Add(InterviewText(GlobalData.sInterviewLevel(0) & "_" & sTitle))
240:                    .Add("</tr><tr>&nbsp;</tr><tr>")
250:                    If bCondC Then
260:                        .Add(InterviewText(GlobalData.sInterviewLevel(0) & "_" & sTitle & "_If Rain8UPB"))
270:                        .Add("</tr><tr>&nbsp;</tr><tr>")
280:
                        End If
290:                    If bCondB Then
300:                        .Add(InterviewText(GlobalData.sInterviewLevel(0) & "_" & sTitle & "_If Rain8X10-2"))
310:                        .Add("</tr><tr>&nbsp;</tr><tr>")
320:
                        End If
330:                    If bCondA Then
340:                        .Add(InterviewText(GlobalData.sInterviewLevel(0) & "_" & sTitle & "_If Rain8Wireless"))
350:                        .Add("</tr><tr>&nbsp;</tr><tr>")
360:
                        End If
370:                    Rain8ASP.AddRain8Timers(oFS)
380:                    .Add("</tr><tr>&nbsp;</tr><tr>")
390:
                    End If
400:                .Add("<table>")
410:                .Add(HTMLIncludes.FormatCell("<input type='submit' name ='UpdateButton' value='Save Selections'>", GlobalData.TABLEROWEVEN, "1", "Center"))
420:                .Add(HTMLIncludes.FormatCell("<input type='submit' name ='ExitButton' value='Exit Interview'>", GlobalData.TABLEROWEVEN, "1", "Center"))
430:                .Add("</table>")

440:                sHTML = .Value
                    .Dispose()
450:
                End With
460:
            End Using

            ' In either layout the page ends with a Save Selections button and an Exit Interview
            ' button, rather than the advance button the other steps use.
            Return sHTML

        Catch ex As Exception
480:        Common.hsWritelogEx("dalraTo", "Rain8EPROM", ex.Message)
            Return ""
        End Try


    End Function

    ''' <summary>
    ''' Final page of the interview: a fixed "Interview Complete" header and one submit button. It
    ''' takes no title, handles no postback and leaves GlobalData.sInterviewLevel untouched.
    ''' </summary>
    Private Function Banner() As String
        Try
            Dim sHTML As String

            Using oFS As New FastString
20:             With oFS
30:                 .Add(InterviewHeader("Interview Complete"))
40:                 .Add("<table>")
50:                 .Add(HTMLIncludes.FormatCell("<input type='submit' name ='UpdateButton' value='Save Selections and Perform Next Step'>", GlobalData.TABLEROWEVEN, "1", "Center"))
60:                 .Add("</table>")

70:                 sHTML = .Value
                    .Dispose()
80:
                End With
90:
            End Using

            Return sHTML

        Catch ex As Exception
110:        Common.hsWritelogEx("dalraTo", "Banner", ex.Message)
            Return ""
        End Try

    End Function
End Module
