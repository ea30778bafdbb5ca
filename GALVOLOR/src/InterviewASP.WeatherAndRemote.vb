' Builds and handles a run of pages in a step-by-step setup interview, one Private Function per
' page, all taking a title and the request object. When sTitle is empty the call is a form post:
' the posted values go to the page's Accept routine, ASPInit.ASPIniSync runs, and an empty string
' is returned. Otherwise the page is assembled as an HTML fragment in a FastString and returned.
' Several pages first test RTData.rtiVersion and, when it excludes them, call NextInterviewStep
' and then CurrentInterviewStep with the new step's title, so the caller gets the following page
' instead. Each page sets GlobalData.sInterviewLevel before InterviewText builds its text key, and
' each method logs any exception through Common.hsWritelogEx and returns an empty string.
Partial Module InterviewASP

    ''' <summary>
    ''' Skipped only when rtiVersion is 0. Otherwise a post goes to AcceptForecastSourceSelections,
    ''' and a display renders the header, the text for key 'Setup-7 Other_' plus the title, the
    ''' AddForecastSource block and one UpdateButton. For a title T the key is 'Setup-7 Other_T'.
    ''' </summary>
    Private Function ForecastInformationSource(ByVal sTitle As String, _
                                               ByVal oRequest As Object) As String

        ' The version test comes before the sTitle test. At version 0 a post is therefore not
        ' saved either: the step is advanced and the next page's HTML comes back in place of the
        ' empty string a post would normally return.
        Try
20:
30:         If RTData.rtiVersion = 0 Then
40:             NextInterviewStep()                                                 'point to next step in interview
50:             Return CurrentInterviewStep(sInterviewTitle(GlobalData.iInterviewStep), oRequest)
            Else
80:             If sTitle = "" Then                                                 'receiving web variables
90:                 AcceptForecastSourceSelections(oRequest)
100:                ASPInit.ASPIniSync()                                            'recalculate values for other functions
                    ' The empty string is the post result, and no HTML is produced for this
                    ' request. The caller, not this function, decides what is drawn next.
                    Return ""
                Else                                                                'displaying page
                    ' Return .Value inside the Using block is evaluated before the FastString is
                    ' disposed at End Using, so the assembled HTML is captured first. Every page
                    ' in this file relies on that order.
                    Using fs As New FastString
140:                    With fs
150:                        GlobalData.sInterviewLevel(0) = "Setup-7 Other"
160:                        GlobalData.sInterviewLevel(1) = sTitle
170:                        .Add(InterviewHeader(sTitle))
180:                        .Add(InterviewText(GlobalData.sInterviewLevel(0) & "_" & sTitle))
190:                        .Add("</tr><tr>&nbsp;</tr><tr>")
200:                        AddForecastSource(fs)
210:
220:                        .Add("</tr><tr>&nbsp;</tr><tr>")
230:                        .Add("<table>")
240:                        .Add(FormatCell("<input type='submit' name ='UpdateButton' value='Save Selection and Advance to Next Step'>", TABLEROWEVEN, "1", "Center"))
250:                        .Add("</table>")
                            ' The fragment opens and closes table rows but contains no form
                            ' element. The UpdateButton submit only posts back if the caller
                            ' places this output inside its own form.
                            Return .Value
                        End With
                    End Using
                End If
            End If
        Catch ex As Exception
300:        Common.hsWritelogEx("dalraTo", "ForecastInformationSource", ex.Message)
            ' Only the message is logged, under the 'dalraTo' source with the method name. The
            ' empty return matches a successful post, so the caller cannot tell a failure from a
            ' save.
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Has no version check, so this page is offered at every rtiVersion. Unlike the forecast page,
    ''' AddLocalSource is written inside a bordered table of width GlobalData.gTableWidth with a row
    ''' already opened. That table is closed before the button table begins.
    ''' </summary>
    Private Function LocalInformationSource(ByVal sTitle As String, _
                                               ByVal oRequest As Object) As String
        Try
20:
30:         If sTitle = "" Then                                                 'receiving web variables
40:             AcceptLocalSourceSelections(oRequest)
50:             ASPInit.ASPIniSync()                                            'recalculate values for other functions
                Return ""
            Else                                                                'displaying page
                ' Both sInterviewLevel entries must be set before InterviewText is called, because
                ' its key is built from them. Any other code reading sInterviewLevel afterwards
                ' sees this page's group and title.
                Using fs As New FastString
90:                 With fs
100:                    GlobalData.sInterviewLevel(0) = "Setup-7 Other"
110:                    GlobalData.sInterviewLevel(1) = sTitle
120:                    .Add(InterviewHeader(sTitle))
130:                    .Add(InterviewText(GlobalData.sInterviewLevel(0) & "_" & sTitle))
140:                    .Add("</tr><tr>&nbsp;</tr><tr>")
150:                    .Add("<Table width='" & GlobalData.gTableWidth & "' border='5' frame='box'><tr>")
160:                    AddLocalSource(fs)
170:                    .Add("</table>")
180:                    .Add("</tr><tr>&nbsp;</tr><tr>")
190:                    .Add("<table>")
200:                    .Add(FormatCell("<input type='submit' name ='UpdateButton' value='Save Selection and Advance to Next Step'>", TABLEROWEVEN, "1", "Center"))
210:                    .Add("</table>")
                        Return .Value
                    End With
                End Using
            End If

        Catch ex As Exception
260:        Common.hsWritelogEx("dalraTo", "LocalInformationSource", ex.Message)
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' This is the only page here with two submit buttons. StayButton saves and redraws this page,
    ''' and UpdateButton saves and advances. Either submit, or any call with an empty title, is
    ''' saved through AcceptXapSensorSelections.
    ''' </summary>
    Private Function SensorSource(ByVal sTitle As String, _
                               ByVal oRequest As Object) As String
        ' Or evaluates both operands, so hsForm is read from the request on every call, plain page
        ' displays included.
        Try
20:
30:         Dim StayButton As Boolean = hsForm(oRequest, "StayButton") <> ""
40:         If (sTitle = "") Or StayButton Then
50:             AcceptXapSensorSelections(oRequest)
60:             If Not StayButton Then
70:                 ASPInit.ASPIniSync()                                            'recalculate values for other functions
                    ' Only the advance button gets here. A StayButton submit saves without calling
                    ' ASPIniSync and falls through to redraw this page. When that redraw follows a
                    ' post with an empty title, the current step's title is used instead.
                    Return ""
                End If
110:
                If sTitle = "" Then sTitle = sInterviewTitle(GlobalData.iInterviewStep)
            End If
            ' Rendering is reached for a plain display and after a StayButton save. In the second
            ' case the title comes from sTitle, or from the current step when the post carried
            ' none.
            Using fs As New FastString
120:            With fs
130:                GlobalData.sInterviewLevel(0) = "Setup-7 Other"
140:                GlobalData.sInterviewLevel(1) = sTitle
150:                .Add(InterviewHeader(sTitle))
160:                .Add(InterviewText(GlobalData.sInterviewLevel(0) & "_" & sTitle))
170:                .Add("</tr><tr>&nbsp;</tr><tr>")
180:                .Add("<Table width='" & GlobalData.gTableWidth & "' border='5' frame='box'><tr>")
190:                AddWeatherSensors(fs)
200:                .Add("</table>")
210:                .Add("</tr><tr>&nbsp;</tr><tr>")
220:                .Add("<table>")
230:                .Add("<td align='center'><input type='submit' name ='StayButton' value='Save and Complete Source Identification'></td>")
240:                .Add("</tr><tr>")
250:                .Add("<td align='center'><input type='submit' name ='UpdateButton' value='Save Selection and Advance to Next Step'></td>")
260:                .Add("</table>")
                    ' Both button cells are raw td elements, one per row, rather than FormatCell
                    ' output as on the other pages. The names StayButton and UpdateButton must
                    ' match what hsForm looks for above.
                    Return .Value
                End With
            End Using


        Catch ex As Exception
310:        Common.hsWritelogEx("dalraTo", "SensorSource", ex.Message)
            Return ""
        End Try

    End Function

  
    ''' <summary>
    ''' Skipped when rtiVersion is 0 or 1, so the page appears only for other versions. The bordered
    ''' table around AddDownloadMethod opens no row first, unlike LocalInformationSource and
    ''' SensorSource, so that helper's output starts its own rows.
    ''' </summary>
    Private Function InternetAccessMethod(ByVal sTitle As String, _
                                            ByVal oRequest As Object) As String

        Try
20:
30:         If RTData.rtiVersion = 0 Or _
                RTData.rtiVersion = 1 Then
40:             NextInterviewStep()                                                 'point to next step in interview
50:             Return CurrentInterviewStep(sInterviewTitle(GlobalData.iInterviewStep), oRequest)
            Else
80:             If sTitle = "" Then                                                 'receiving web variables
90:                 AcceptInternetDownloadMethodSelections(oRequest)
100:                ASPInit.ASPIniSync()                                            'recalculate values for other functions
                    ' AcceptInternetDownloadMethodSelections reads only oRequest; sTitle is not
                    ' passed to it.
                    Return ""
                Else                                                                'displaying page
                    Using fs As New FastString
130:                    With fs
140:                        GlobalData.sInterviewLevel(0) = "Setup-7 Other"
150:                        GlobalData.sInterviewLevel(1) = sTitle
160:                        .Add(InterviewHeader(sTitle))
170:                        .Add(InterviewText(GlobalData.sInterviewLevel(0) & "_" & sTitle))
180:                        .Add("</tr><tr>&nbsp;</tr><tr>")
190:                        .Add("<Table width='" & GlobalData.gTableWidth & "' border='5' frame='box'>")
200:                        AddDownloadMethod(fs)
210:                        .Add("</table>")
220:                        .Add("</tr><tr>&nbsp;</tr><tr>")
230:                        .Add("<table>")
240:                        .Add(FormatCell("<input type='submit' name ='UpdateButton' value='Save Selection and Advance to Next Step'>", TABLEROWEVEN, "1", "Center"))
250:                        .Add("</table>")
                            ' The bordered table opened above is closed before the button table
                            ' starts, so the submit button sits outside it.
                            Return .Value
                        End With
                    End Using
                End If
            End If

        Catch ex As Exception
300:        Common.hsWritelogEx("dalraTo", "InternetAccessMethod", ex.Message)
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Skipped only at rtiVersion 0, the same rule as the forecast page. AddMetricUnits is written
    ''' with no surrounding bordered table, so any table structure for the unit choices comes from
    ''' that helper.
    ''' </summary>
    Private Function SensorMeasurementUnits(ByVal sTitle As String, _
                                            ByVal oRequest As Object) As String

        Try
20:
30:         If RTData.rtiVersion = 0 Then
40:             NextInterviewStep()                                                 'point to next step in interview
50:             Return CurrentInterviewStep(sInterviewTitle(GlobalData.iInterviewStep), oRequest)
            Else
80:             If sTitle = "" Then                                                 'receiving web variables
90:                 AcceptMetricSelections(oRequest)
100:                ASPInit.ASPIniSync()                                            'recalculate values for other functions
                    Return ""
                Else                                                                'displaying page
                    Using fs As New FastString
140:                    With fs
150:                        GlobalData.sInterviewLevel(0) = "Setup-7 Other"
160:                        GlobalData.sInterviewLevel(1) = sTitle
170:                        .Add(InterviewHeader(sTitle))
180:                        .Add(InterviewText(GlobalData.sInterviewLevel(0) & "_" & sTitle))
190:                        .Add("</tr><tr>&nbsp;</tr><tr>")
200:                        AddMetricUnits(fs)
210:                        .Add("</tr><tr>&nbsp;</tr><tr>")
220:                        .Add("<table>")
230:                        .Add(FormatCell("<input type='submit' name ='UpdateButton' value='Save Selection and Advance to Next Step'>", TABLEROWEVEN, "1", "Center"))
240:                        .Add("</table>")
                            Return .Value
                        End With
                    End Using
                End If
            End If

        Catch ex As Exception
290:        Common.hsWritelogEx("dalraTo", "SensorMeasurementUnits", ex.Message)
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Skipped at rtiVersion 0 or 1. The text key carries an extra suffix: for a title T,
    ''' InterviewText receives 'Setup-7 Other_T_If Not HS' rather than the plain key the other
    ''' Setup-7 pages use.
    ''' </summary>
    Private Function EmailNotification(ByVal sTitle As String, _
                                        ByVal oRequest As Object) As String

        Try
20:
30:         If RTData.rtiVersion = 0 Or _
                RTData.rtiVersion = 1 Then
40:             NextInterviewStep()                                                 'point to next step in interview
50:             Return CurrentInterviewStep(sInterviewTitle(GlobalData.iInterviewStep), oRequest)
            Else
80:
90:
100:
110:
120:
130:            If sTitle = "" Then                                                 'receiving web variables
140:                AcceptEmailSelections(oRequest)
150:                ASPInit.ASPIniSync()                                            'recalculate values for other functions
                    Return ""
                Else                                                                'displaying page
                    ' Apart from the suffixed text key, the layout matches SensorMeasurementUnits:
                    ' the helper writes directly between two spacer rows, then one UpdateButton
                    ' follows.
                    Using fs As New FastString
190:                    With fs
200:                        GlobalData.sInterviewLevel(0) = "Setup-7 Other"
210:                        GlobalData.sInterviewLevel(1) = sTitle
220:                        .Add(InterviewHeader(sTitle))
230:                        .Add(InterviewText(GlobalData.sInterviewLevel(0) & "_" & sTitle & "_If Not HS"))
240:                        .Add("</tr><tr>&nbsp;</tr><tr>")
250:                        AddNotifications(fs)
260:                        .Add("</tr><tr>&nbsp;</tr><tr>")
270:                        .Add("<table>")
280:                        .Add(FormatCell("<input type='submit' name ='UpdateButton' value='Save Selection and Advance to Next Step'>", TABLEROWEVEN, "1", "Center"))
290:                        .Add("</table>")
                            Return .Value
                        End With
                    End Using
                End If
            End If

        Catch ex As Exception
340:        Common.hsWritelogEx("dalraTo", "EmailNotification", ex.Message)
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Has no version check. It saves through AcceptHelpSelections and renders its body with
    ''' AddDebug, so what this page shows and stores depends entirely on those two routines.
    ''' </summary>
    Private Function Help(ByVal sTitle As String, _
                               ByVal oRequest As Object) As String
        Try
20:
30:         If sTitle = "" Then                                                 'receiving web variables
40:             AcceptHelpSelections(oRequest)
50:             ASPInit.ASPIniSync()                                            'recalculate values for other functions
                Return ""
            Else                                                                'displaying page
                ' The group is 'Setup-7 Other', as on the source pages, so the text key follows
                ' the same 'Setup-7 Other_T' pattern.
                Using fs As New FastString
90:                 With fs
100:                    GlobalData.sInterviewLevel(0) = "Setup-7 Other"
110:                    GlobalData.sInterviewLevel(1) = sTitle
120:                    .Add(InterviewHeader(sTitle))
130:                    .Add(InterviewText(GlobalData.sInterviewLevel(0) & "_" & sTitle))
140:                    .Add("</tr><tr>&nbsp;</tr><tr>")
150:                    AddDebug(fs)
160:                    .Add("</tr><tr>&nbsp;</tr><tr>")
170:                    .Add("<table>")
180:                    .Add(FormatCell("<input type='submit' name ='UpdateButton' value='Save Selection and Advance to Next Step'>", TABLEROWEVEN, "1", "Center"))
190:                    .Add("</table>")
                        Return .Value
                    End With
                End Using
            End If

        Catch ex As Exception
240:        Common.hsWritelogEx("dalraTo", "Help", ex.Message)
            Return ""
        End Try

    End Function
    ''' <summary>
    ''' Builds its text from up to three InterviewText keys: 'Setup-6 Remote' always; '_If Pro'
    ''' appended only when rtiVersion is 2; and either '_If not HS' or '_If HS', chosen by
    ''' rtbParentIsStandAlone. For example, at rtiVersion 1 with a standalone parent, the keys are
    ''' 'Setup-6 Remote' and 'Setup-6 Remote_If not HS'.
    ''' </summary>
    Private Function Setup6Remote(ByVal sTitle As String, _
                         ByVal oRequest As Object) As String
        Try
20:
30:         If RTData.rtiVersion = 0 Then
40:             NextInterviewStep()                                                 'point to next step in interview
50:             Return CurrentInterviewStep(sInterviewTitle(GlobalData.iInterviewStep), oRequest)
            Else
80:             If sTitle = "" Then                                                 'receiving web variables
90:                 AcceptRemoteSelections(oRequest)
100:                ASPInit.ASPIniSync()                                            'recalculate values for other functions
                    ' AcceptRemoteSelections is the only save routine for this page. The text
                    ' choices made on display play no part in a post.
                    Return ""
                Else                                                                'displaying page
                    ' Only sInterviewLevel(0) is set here. sInterviewLevel(1) keeps whatever
                    ' earlier code stored, and none of the text keys include the title.
                    Using fs As New FastString
140:                    With fs
150:                        GlobalData.sInterviewLevel(0) = "Setup-6 Remote"
160:                        .Add(InterviewHeader(sTitle))
170:                        .Add(InterviewText(GlobalData.sInterviewLevel(0)))
180:                        If RTData.rtiVersion = 2 Then
190:                            .Add(InterviewText(GlobalData.sInterviewLevel(0) & "_If Pro"))
200:
                            End If
210:                        If RTData.rtbParentIsStandAlone = True Then
220:                            .Add(InterviewText(GlobalData.sInterviewLevel(0) & "_If not HS"))
230:
                            Else
240:                            .Add(InterviewText(GlobalData.sInterviewLevel(0) & "_If HS"))
250:
                            End If
260:                        .Add("</tr><tr>&nbsp;</tr><tr>")
270:                        AddRemoteSelections(fs)
280:                        .Add("</tr><tr>&nbsp;</tr><tr>")
290:                        .Add("<table>")
300:                        .Add(FormatCell("<input type='submit' name ='UpdateButton' value='Save Selection and Advance to Next Step'>", TABLEROWEVEN, "1", "Center"))
310:                        .Add("</table>")
                            Return .Value
                        End With
                    End Using
                End If
            End If

        Catch ex As Exception
360:        Common.hsWritelogEx("dalraTo", "Setup6Remote", ex.Message)
            Return ""
        End Try

    End Function
    ''' <summary>
    ''' Belongs to the 'Setup-6 Remote' group like Setup6Remote, but is keyed by title like the
    ''' Setup-7 pages. Its body is AddRemoteMappings followed directly by AddDirectControl, yet a
    ''' post is saved only through AcceptRemoteMappingSelections.
    ''' </summary>
    Private Function RemoteDeviceMapping(ByVal sTitle As String, _
                         ByVal oRequest As Object) As String
        Try
20:
30:         If RTData.rtiVersion = 0 Then
40:             NextInterviewStep()                                                 'point to next step in interview
50:             Return CurrentInterviewStep(sInterviewTitle(GlobalData.iInterviewStep), oRequest)
            Else
80:             If sTitle = "" Then                                                 'receiving web variables
90:                 AcceptRemoteMappingSelections(oRequest)
100:                ASPInit.ASPIniSync()                                            'recalculate values for other functions
                    Return ""
                Else                                                                'displaying page
                    ' Both sInterviewLevel entries are set here, so for title T the text key is
                    ' 'Setup-6 Remote_T'.
                    Using fs As New FastString
130:                    With fs
140:                        GlobalData.sInterviewLevel(0) = "Setup-6 Remote"
150:                        GlobalData.sInterviewLevel(1) = sTitle
160:                        .Add(InterviewHeader(sTitle))
170:                        .Add(InterviewText(GlobalData.sInterviewLevel(0) & "_" & sTitle))
180:                        .Add("</tr><tr>&nbsp;</tr><tr>")
190:                        AddRemoteMappings(fs)
200:                        AddDirectControl(fs)
210:                        .Add("</tr><tr>&nbsp;</tr><tr>")
220:                        .Add("<table>")
230:                        .Add(FormatCell("<input type='submit' name ='UpdateButton' value='Save Selection and Advance to Next Step'>", TABLEROWEVEN, "1", "Center"))
240:                        .Add("</table>")
                            Return .Value
                        End With
                    End Using
                End If
            End If

        Catch ex As Exception
290:        Common.hsWritelogEx("dalraTo", "RemoteDeviceMapping", ex.Message)
            Return ""
        End Try

    End Function
    ''' <summary>
    ''' Skipped at rtiVersion 0 or 1. Posts go to AcceptZoneChanges with True. The page shows
    ''' PicturePopup built from the request, followed by ZonesToAreas(True).
    ''' </summary>
    Private Function CropandDrainage(ByVal sTitle As String, _
                                    ByVal oRequest As Object) As String

        Try
20:
30:         If RTData.rtiVersion = 0 Or _
                RTData.rtiVersion = 1 Then
40:             NextInterviewStep()                                                 'point to next step in interview
50:             Return CurrentInterviewStep(sInterviewTitle(GlobalData.iInterviewStep), oRequest)
            Else
80:             If sTitle = "" Then                                                 'receiving web variables
90:                 AcceptZoneChanges(oRequest, True)                               'get zone labels
100:                ASPInit.ASPIniSync()                                            'recalculate values for other functions
                    ' CalculatedWaterUtilization makes the same AcceptZoneChanges(oRequest, True)
                    ' call, so both pages save zone data through one path.
                    Return ""
                Else                                                                'displaying page
130:                Using fs As New FastString
140:                    With fs
                            ' The group switches to 'Advanced Setup', so for title T the text key
                            ' becomes 'Advanced Setup_T'.
                            GlobalData.sInterviewLevel(0) = "Advanced Setup"
150:                        GlobalData.sInterviewLevel(1) = sTitle

160:                        .Add(InterviewHeader(sTitle))
170:                        .Add(InterviewText(GlobalData.sInterviewLevel(0) & "_" & sTitle))

180:                        .Add("</tr><tr>&nbsp;</tr><tr>")
131:                        .Add(PicturePopup(oRequest))

190:                        .Add(ZonesToAreas(True))
200:                        .Add("</tr><tr>&nbsp;</tr><tr>")

210:                        .Add("<Table>")

220:                        .Add(FormatCell("<input type='submit' name ='UpdateButton' value='Save Selection and Advance to Next Step'>", TABLEROWEVEN, "1", "Center"))
230:                        .Add("</table>")

                            ' PicturePopup is the only page builder in this file that receives
                            ' oRequest; ZonesToAreas gets only the flag.
                            Return .Value
                        End With
                    End Using
                End If
            End If

        Catch ex As Exception
270:        Common.hsWritelogEx("dalraTo", "CropandDrainage", ex.Message)
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Shares its save call and page body with CropandDrainage, but adds a second skip rule. If any
    ''' area has a non-empty WaterMeter entry in dalraTo.ini, the step is passed over. The page
    ''' therefore appears only when rtiVersion is neither 0 nor 1 and no meter is configured.
    ''' </summary>
    Private Function CalculatedWaterUtilization(ByVal sTitle As String, _
                                    ByVal oRequest As Object) As String

        ' For example, with rtiAreaUbound 3 and only WaterMeter2 set: keys 0, 1 and 2 are read,
        ' the loop exits at 2, and NextInterviewStep runs, so nothing below the scan is reached.
        Try
20:
            ' Walks areas 0 through rtiAreaUbound inclusive. With rtiAreaUbound 3, the keys
            ' WaterMeter0 to WaterMeter3 in dalraTo.ini are read.
            Dim zi As Short
            ' Set only inside the loop. It stays False when every key is empty, or when
            ' rtiAreaUbound is below 0, because For zi = 0 To -1 runs no iterations.
            Dim bMeterFound As Boolean

30:         If RTData.rtiVersion = 0 Or _
               RTData.rtiVersion = 1 Then
40:             NextInterviewStep()                                                 'point to next step in interview
50:             Return CurrentInterviewStep(sInterviewTitle(GlobalData.iInterviewStep), oRequest)
            Else
80:             bMeterFound = False

90:             For zi = 0 To RTData.rtiAreaUbound
100:                If GlobalData.hs.GetIniSetting("AREA", "WaterMeter" & zi, "", "dalraTo.ini") <> "" Then

110:                    bMeterFound = True
120:                    Exit For
                    End If
140:
                Next
150:            If bMeterFound = True Then
160:                NextInterviewStep()                                                 'point to next step in interview
170:                Return CurrentInterviewStep(sInterviewTitle(GlobalData.iInterviewStep), oRequest)
                End If

200:            If sTitle = "" Then                                                 'receiving web variables
210:                AcceptZoneChanges(oRequest, True)                               'get zone labels
220:                ASPInit.ASPIniSync()                                            'recalculate values for other functions
                    ' The meter scan runs before the sTitle test. Once a meter is configured, a
                    ' post to this step is not saved here; the step is advanced just as on
                    ' display.
                    Return ""
                Else                                                                'displaying page
250:                Using fs As New FastString
260:                    With fs
                            ' Because rendering happens only when no meter was found, the text key
                            ' carries the suffix: 'Advanced Setup_T_If NoMeter' for title T.
                            GlobalData.sInterviewLevel(0) = "Advanced Setup"
270:                        GlobalData.sInterviewLevel(1) = sTitle

280:                        .Add(InterviewHeader(sTitle))
290:                        .Add(InterviewText(GlobalData.sInterviewLevel(0) & "_" & sTitle & "_If NoMeter"))

300:                        .Add("</tr><tr>&nbsp;</tr><tr>")
131:                        .Add(PicturePopup(oRequest))
310:                        .Add(ZonesToAreas(True))
320:                        .Add("</tr><tr>&nbsp;</tr><tr>")

330:                        .Add("<table>")

340:                        .Add(FormatCell("<input type='submit' name ='UpdateButton' value='Save Selection and Advance to Next Step'>", TABLEROWEVEN, "1", "Center"))
350:                        .Add("</table>")
                            ' The page body matches CropandDrainage apart from the text key, so a
                            ' change to one layout usually needs the same change in the other.
                            Return .Value
                        End With
                    End Using
                End If
            End If

        Catch ex As Exception
390:        Common.hsWritelogEx("dalraTo", "CalculatedWaterUtilization", ex.Message)
            ' As in the other pages, the caller gets an empty string. An exception during the
            ' meter scan is indistinguishable from a successful post.
            Return ""
        End Try

    End Function


End Module
