''' <summary>
''' Builds and processes one settings web page. OthersPage and OthersASP first act on any posted
''' form: a debug-file flush, delete or email, or saved settings. They then assemble the page's HTML
''' in a FastString from three script snippets and a chain of Add* section builders. Each builder
''' writes inputs whose names match the keys that a paired Accept* routine stores with
''' hs.SaveIniSetting; for lower rtiVersion values several builders write hidden inputs instead, so
''' those keys are still posted. AcceptOthersChanges routes each post: single actions return 1,
''' configuration loads, restores and version updates return 2 and produce a reinitialising wait
''' page, and 0 lets every Accept* section save. The module field iBackupCount carries the number of
''' rows UpdateVersion last rendered, so that AcceptConfigSelections on the next post knows how many
''' DeleteDLL checkboxes to read.
''' </summary>
Module OtherASP
    ' Changes for v2.2.0.20 begin
    Dim iBackupCount As Int16
    ' Changes for v2.2.0.20 end
    Private Const PROFESSIONAL_VERSION As Short = ProgramType.Professional
    ''' <summary>
    ''' Entry point for the page. Any exception escaping OthersASP is logged under the OthersPage
    ''' tag, and an empty string is returned instead of HTML.
    ''' </summary>
    Public Function OthersPage(ByVal RequestObject) As String
        Try
40:         OthersPage = OthersASP(RequestObject)
        Catch ex As Exception
60:         hsWritelogEx("dalraTo", "OthersPage", ex.Message)
            OthersPage = ""
        End Try
    End Function
    ''' <summary>
    ''' Returns a script block defining emailsubmit(dc), the handler of the Email buttons that
    ''' AddDebug writes beside each debug file. It puts a file name into the hidden 'email' input of
    ''' the form named control and submits that form, and OthersASP's email branch picks the name up
    ''' on the next request.
    ''' </summary>
    Private Function EmailSubmit() As String
        Try
70:         Using fs As New FastString
                ' create the javascript
90:
                Dim fsOut As FastString = fs
                fsOut.Add("<SCRIPT LANGUAGE=""JavaScript"">" & vbCrLf)
100:            fsOut.Add("function emailsubmit(dc){" & vbCrLf)
                ' dc is written into the hidden input exactly as the button passes it. OthersASP
                ' reduces it to a bare file name with Path.GetFileName before building any path
                ' from it.
                fsOut.Add("document.control.email.value=dc;" & vbCrLf)
                fsOut.Add("document.control.submit();}" & vbCrLf)
210:            fsOut.Add("</Script>")
                EmailSubmit = fsOut.Value
                fsOut.Dispose()
                fsOut = Nothing
            End Using ' fs
        Catch ex As Exception
250:        hsWritelogEx("dalraTo", "EmailSubmit", ex.Message)
            EmailSubmit = ""
        End Try
    End Function
    ''' <summary>
    ''' Returns the script for verify(sFile), the onclick handler of the Restore and Update buttons
    ''' that UpdateVersion writes. AcceptConfigSelections later reads the value that verify stores
    ''' in 'restart' and treats it as a Backup file name, or as a web address when it starts with
    ''' http:.
    ''' </summary>
    Private Function ConfirmPopup() As String
        Using fs As New FastString
            Dim fsOut As FastString = fs
            fsOut.Add("<script type='text/javascript'>" & vbCrLf)
            fsOut.Add("function verify(sFile){" & vbCrLf)
            fsOut.Add("if (confirm('Are you certain you wish to Update dalraTo?  If so it will be updated and restarted within 60 seconds.')) {" & vbCrLf)
            ' Only an accepted confirm dialog fills 'restart' and submits. Cancelling leaves the
            ' form unsent and 'restart' empty, so nothing reaches the server.
            fsOut.Add("document.control.restart.value=sFile;" & vbCrLf)
            fsOut.Add("document.control.submit();" & vbCrLf)
            fsOut.Add("}}" & vbCrLf)
            fsOut.Add("</script>" & vbCrLf)
            ConfirmPopup = fsOut.Value
            fsOut.Dispose()
            fsOut = Nothing
        End Using ' fs
    End Function
    'Changes for v2.0.0.2 begin
    Private Function IniSubmit() As String
        ' Builds the script for submitIt(dc). It writes dc into the hidden 'clientinput' input and
        ' submits the control form, and the IniUpload file input in AddConfig calls it from its
        ' onpropertychange handler, so choosing a file posts the form at once without pressing
        ' Save.
        Try
70:         Using fs As New FastString
                ' create the javascript
90:
                Dim fsOut As FastString = fs
                fsOut.Add("<SCRIPT LANGUAGE=""JavaScript"">" & vbCrLf)
100:            fsOut.Add("function submitIt(dc){" & vbCrLf)
                ' Any non-empty clientinput value sends the post down OthersASP's settings branch.
                ' An upload therefore passes through the same 'complete' check and the same
                ' AcceptOthersChanges routing as a Save.
                fsOut.Add("document.control.clientinput.value=dc;" & vbCrLf)
                fsOut.Add("document.control.submit();}" & vbCrLf)
210:            fsOut.Add("</Script>")
                IniSubmit = fsOut.Value
                fsOut.Dispose()
                fsOut = Nothing
            End Using ' fs
        Catch ex As Exception
250:        hsWritelogEx("dalraTo", "IniSubmit", ex.Message)
            IniSubmit = ""
        End Try
    End Function
    'Changes for v2.0.0.2 end
    Public Function OthersASP(ByVal oRequest) As String
        ' Handles the posted form first and renders the page afterwards. The wait-page branch
        ' returns early and skips rendering altogether. bInitZones is never changed inside this
        ' method, so the Redundancy section further down depends only on rtbParentIsStandAlone.
        Dim bInitZones As Boolean = False
        'Changes for v2.1.0.52 begin
        Try
            ' The branches are tested in order, and only the first match runs: flush, debugdelete,
            ' email, then clientinput. Every post from the control form carries clientinput='yes',
            ' so a post made by the flush button or by emailsubmit is handled by its own branch
            ' and saves no other settings on that request.
            If hsForm(oRequest, "flush") <> "" Then
                ' create new debug log
                OpenDebugLogFile()
            ElseIf hsForm(oRequest, "debugdelete") <> "" Then
                ' delete all the general debug files
                Dim sFiles() As String = System.IO.Directory.GetFiles(rtsDebugFolder, "dalraTo_GeneralDebug*.txt")
                ' Each file is deleted inside its own Try with an empty Catch, so a file that
                ' cannot be deleted is skipped and the loop continues with the remaining files.
                For Each sFile As String In sFiles
                    Try
                        System.IO.File.Delete(sFile)
                    Catch ex As Exception
                    End Try
                Next
                ' The same deletion is repeated against RTData.rtsDebugFolder, this time only
                ' after a check that the folder exists.
                Dim sDirectoryInfo As New System.IO.DirectoryInfo(RTData.rtsDebugFolder)
                If sDirectoryInfo.Exists Then
                    sFiles = System.IO.Directory.GetFiles(RTData.rtsDebugFolder, "dalraTo_GeneralDebug*.txt")
                    For Each sFile As String In sFiles
                        Try
                            System.IO.File.Delete(sFile)
                        Catch ex As Exception
                        End Try
                    Next
                End If
            ElseIf hsForm(oRequest, "email") <> "" Then
                Dim sFile As String
                ' Path.GetFileName drops any directory part of the posted value, so the file is
                ' always looked up directly inside rtsDebugFolder.
                sFile = rtsDebugFolder & Slash & System.IO.Path.GetFileName(hsForm(oRequest, "email"))
                ' CacheFile copies the debug file into HTML\Cache and returns the copy's path, or
                ' "" on failure. The compression and mail steps below work on that copy, not on
                ' the live debug file.
                sFile = CacheFile(sFile)
                CompressFile(sFile)
                ' The attachment name is derived by text replacement on the whole path. For
                ' example ...\Cache\dalraTo_GeneralDebug2.txt becomes
                ' ...\Cache\dalraTo_GeneralDebug2.gz, and that .gz name is what gets attached.
                sFile = Replace(sFile, ".txt", ".gz")
71:             If RTData.rtbParentIsStandAlone Then
                    ' In stand-alone mode a single message is sent to gEmailAddress, with a
                    ' Collection of three attachments: the compressed debug file, a cached
                    ' dalraTo.ini and a cached StartupTrace.txt.
                    Dim col As New Collection
                    col.Add(sFile)
                    col.Add(CacheFile(gDataPath & Slash & "Config" & Slash & "dalraTo.ini"))
                    ' StartupTrace.txt is taken from HTML\dalraTo\Data under gDataPath. Like the
                    ' other attachments, it goes through CacheFile so that a fresh copy is sent.
                    col.Add(CacheFile(gDataPath & Slash & "HTML" & Slash & "dalraTo" & Slash & "Data" & Slash & "StartupTrace.txt"))
81:                 SendEmail(gEmailAddress, gEmailAddress, "dalraTo Data Upload", "Debug Data File Upload", col)
                    col = Nothing
91:
                Else
                    Dim sDate As String
                    ' Otherwise two separate messages go through hs.SendEmail: one with the
                    ' compressed debug file and one with the cached dalraTo.ini. Both subjects
                    ' carry the same Now timestamp, taken once here.
                    sDate = Now.ToString
101:                hs.SendEmail(gEmailAddress, gEmailAddress, "dalraTo Data Upload " & sDate, "Debug Data File", sFile)
102:                Call hs.SendEmail(gEmailAddress, gEmailAddress, "dalraTo Data Upload " & sDate, "Settings File", CacheFile(gDataPath & Slash & "Config" & Slash & "dalraTo.ini"))
111:
                End If
20:
            ElseIf hsForm(oRequest, "clientinput") <> "" AndAlso Not gGuest Then
30:
                ' The hidden 'complete' input is written as the last field of the control form. A
                ' post without it comes from a page whose form was not fully written, so the
                ' change is logged as refused and nothing is saved.
                If hsForm(oRequest, "complete") = "" Then
40:                 hsWritelog("dalraTo", "Other Changes not accepted due to detection of error during load of page")
50:
                Else
60:                 Database.SaveState()
70:                 If AcceptOthersChanges(oRequest) = 2 Then
                        ' A result of 2 means a configuration load, restore or version update was
                        ' started. Instead of the settings page, the browser gets a page that
                        ' resubmits the control form with page=other after setTimeout's 70000 ms,
                        ' that is 70 seconds. Results 0 and 1 fall through to normal rendering.
                        OthersASP = "<HTML><HEAD><SCRIPT LANGUAGE=""JavaScript"">" & _
                                "function submitIt(){" & _
                                    "setTimeout('document.control.submit();',70000);" & _
                                "}" & _
                            "</Script></HEAD>" & _
                            "<BODY onload='submitIt();'><Strong><H1><center>Updating and Reinitializing<br>Please Wait</center></H1></Strong><form name='control' method='post'>" & _
                            "<input type='hidden' name='page' value='other'></form></BODY></HTML>"
                        Exit Function
                    End If
80:
                End If
90:
            End If
100:        gLastErrorNumber = ""
            ' From here the page is rebuilt on every request, after the handling above, so the
            ' values that the Add* builders read are the ones just stored or reloaded.
            Using fs As New FastString
                ' create the head including the javascript
110:            fs.Add("<html><head>")
120:            fs.Add(CalendarPopup(oRequest, True))
130:            fs.Add(PicturePopup(oRequest)) ' Changes for v2.0.0.18
                ' The three script helpers define submitIt, emailsubmit and verify in the page
                ' head. The IniUpload input, the Email buttons and the Restore/Update buttons
                ' written further down call these functions by name.
                fs.Add(IniSubmit()) ' Changes for v2.0.0.2
                fs.Add(EmailSubmit())
                fs.Add(ConfirmPopup())

150:            If bHeaderHelp = True Then
160:                AddPopupHelp(fs)
170:
                End If
180:            AddSaveAndWait(fs)

190:            If HS3 Then
                    ' *** HS3 ***
                    fs.Add(AddSprinklerLinks(oRequest))
201:

                ElseIf Not excludeHeaderAndFooter Then
                    ' The title text is assembled in a second FastString and handed to
                    ' CustomHeader. This path is taken only when HS3 is not set and
                    ' excludeHeaderAndFooter is False.
                    Using fs2 As New FastString
200:
                        Dim fs3 As FastString = fs2
210:                    fs3.Add("Other Setup")
220:                    fs3.Add(gDisplayVersion)
230:                    fs.Add(CustomHeader(fs3.Value, gOnLoad, bca, "", styleSheet, "", "", "", "", "", "", oRequest))
                        fs3.Dispose()
240:                    fs3 = Nothing
                    End Using
250:

                Else
260:                fs.Add(CustomHeader("", gOnLoad, "", "x", "", "no", "0", "no", "no", "", "yes", oRequest))
270:

                End If

                ' Changes for v2.1.0.36 begin
280:            fs.Add("<div id=""overDiv"" style=""position:absolute; visibility:hidden; z-index:1000;""></div>")
                ' Changes for v2.1.0.36 end
                ' Changes for v2.1.0.52 begin
346:            fs.Add("<form name='debug' method='post' target='hiddenframe'>")
321:            fs.Add("<input type='hidden' name='page' value='others'>")
352:            fs.Add("<input type='hidden' name='debugdelete' value='yes'>")
                ' The separate 'debug' form posts only page and debugdelete, and it targets the
                ' iframe named hiddenframe, which is written near the end of the page. The Delete
                ' All Debug Data Files button in AddDebug submits this form, so the response loads
                ' into the iframe and the main page is not navigated.
                fs.Add("</form>")
                ' Changes for v2.1.0.52 end
290:            fs.Add("<div><center><small>")
                ' begin form
300:            fs.Add("<form name='control' method='post' enctype=multipart/form-data>")
310:            fs.Add("<input type='hidden' name='clientinput' value='yes'>")  'Changes for v2.0.0.2
311:            fs.Add("<input type='hidden' name='email' value=''>")
                ' The hidden 'email' and 'restart' inputs start empty and are filled only by
                ' emailsubmit and verify. An ordinary Save therefore posts them empty, so neither
                ' the email branch nor the update path in AcceptConfigSelections is taken.
                fs.Add("<input type='hidden' name='restart' value=''>")
320:            fs.Add("<input type='hidden' name='page' value='others'>")
330:            fs.Add("<Table width='" & gTableWidth & "' border='0'><tr><td align='center'>")
                ' Guests get no Save button. The clientinput branch at the top also ignores posts
                ' while gGuest is set.
                If Not gGuest Then
                    ' Changes for v2.0.0.41b begin
340:                fs.Add("<div id=""save""><table><tr><td>")
350:                fs.Add(FormatCell("<input onClick=""javascript:SaveAndWait();"" type='button' name ='UpdateButton' value='Save Changes'>", TABLEROWEVEN, "1", "Center"))
360:
370:                fs.Add("</td></tr></table></div>")
                    ' Changes for v2.0.0.41b end
                End If
380:            AddVersion(fs)
                ' The Configuration Administration section, with its load, upload, save, restore
                ' and version-update controls, is written only for non-guests.
                If Not gGuest Then
390:                AddConfig(fs)
                End If
400:            AddServerPort(fs)
410:

460:            AddDisplay(fs)

470:            AddCalendar(fs)

480:

490:            AddNotifications(fs)
500:            AddLogin(fs) ' Changes for v2.0.0.41
                ' Changes for v2.1.0.55 begin
510:            If rtbParentIsStandAlone Or bInitZones Then
                    AddRedundancy(fs)
530:
                End If
                ' Changes for v2.1.0.55 end
540:            AddStartup(fs) ' Changes for v2.0.0.51
550:            AddXap(fs) ' Changes for v2.0.0.3
560:            If (Not rtbParentIsStandAlone) Then
570:                AddHomeseer(fs) ' Changes for v2.0.0.13
580:
                ElseIf rtbXapBSC Then
590:                AddXapSensors(fs) ' Changes for v2.0.0.3
600:
                End If
610:            AddDatabase(fs) ' Changes for v2.0.0.40
                ' Changes for v2.1.0.52 begin
620:            AddDebug(fs)
                ' Changes for v2.1.0.52 end
                ' Changes for v2.0.0.45c begin
630:            fs.Add("<IFRAME frameborder=0 scrolling='no' name='hiddenframe' cols='0' rows='0' width='0' height='0' size='0'></IFRAME>")
                ' Changes for v2.0.0.45c end
640:            fs.Add("</small></center></div>")
                ' Written after every section, so that its presence on a post shows the whole form
                ' reached the browser before it was submitted.
                fs.Add("<input type='hidden' name='complete' value='1'>") ' Changes for v2.1.0.33
                ' end form
650:            fs.Add("</form></table>")
660:            If Not rtbParentIsStandAlone Then
670:                fs.Add(customfooter())
680:
                Else
690:                fs.Add("</body></html>")
700:
                End If
                OthersASP = fs.Value
                fs.Dispose()
            End Using ' fs
        Catch ex As Exception
740:        hsWritelogEx("dalraTo", "OthersASP", ex.Message)
            ' On any exception the page is replaced by an empty string after logging, whatever
            ' part of it had already been built.
            OthersASP = ""
        End Try
        'Changes for v2.1.0.52 end
    End Function
    ''' <summary>
    ''' Copies sFile into the HTML\Cache folder under the same file name and returns the copy's full
    ''' path. If any step throws, it logs and returns "".
    ''' </summary>
    Private Function CacheFile(ByVal sFile As String) As String
        Dim pos As Integer
        Dim sCacheFolder As String = gDataPath & Slash & "HTML" & Slash & "Cache"
        Dim sNewName As String
        Try
            ' pos is the 1-based position of the last separator, so Substring(pos - 1) keeps that
            ' separator. For C:\d\x.txt, pos is 5 and the tail is \x.txt. A path without a
            ' separator gives pos 0; Substring(-1) then throws and the function returns "".
            pos = InStrRev(sFile, Slash)
            sNewName = sCacheFolder & sFile.Substring(pos - 1)
            ' Any earlier copy is deleted first, because File.Copy without the overwrite argument
            ' throws when the target already exists.
            If System.IO.File.Exists(sNewName) Then
                System.IO.File.Delete(sNewName)
            End If
            System.IO.File.Copy(sFile, sNewName)
            CacheFile = sNewName
        Catch ex As Exception
740:        hsWritelogEx("dalraTo", "CacheFile " & sFile, ex.Message)
            CacheFile = ""
        End Try
    End Function
    ''' <summary>
    ''' Writes the user interface server section. For BASIC_VERSION and STANDARD_VERSION only a
    ''' hidden ServerPort of 8008 is written, so AcceptServerPortSelections still finds a port value
    ''' in the post. Exceptions here are logged without their message.
    ''' </summary>
    Public Sub AddServerPort(ByRef fs As FastString)
        Try
            'Changes for v2.0.0.10 begin
20:         If rtiVersion = BASIC_VERSION Or rtiVersion = STANDARD_VERSION Then
30:             fs.Add("<input type='hidden' name='ServerPort' value='8008'>")
40:             Exit Sub
            End If
50:         With fs
60:             .Add("<table border='0'>&nbsp;</table><Table width='" & gTableWidth & "' border='5' frame='box'><tr>")
70:             .Add(FormatCell("User TCP/IP Interface", TABLEHEADER, "1", "Center"))
80:             .Add("</tr><tr>")
                ' Changes for v2.0.0.37 begin
                Using fs2 As New FastString
                    ' bSelect is True only when Val of the stored TCPServerOption is 1. Any other
                    ' value, including the default "0", checks the value-0 radio. The radios are
                    ' written only when not stand-alone, but the port and address fields always
                    ' appear.
                    Dim bSelect As Boolean
                    Dim sSetting As String
90:                 If Not rtbParentIsStandAlone Then ' Changes for v2.1.0.59
100:                    bSelect = Val(hs.GetIniSetting("Homeseer Devices", "TCPServerOption", "0", "dalraTo.ini")) = 1
110:                    sSetting = "TCPServerOption"
120:                    fs2.Add("<input type='radio' name='")
130:                    fs2.Add(sSetting)
140:                    fs2.Add("' value='0'")
150:                    If Not bSelect Then
160:                        fs2.Add(" checked")
170:
                        End If
180:                    fs2.Add(">Homeseer Server&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;<input type='radio' name='")
190:                    fs2.Add(sSetting)
200:                    fs2.Add("' value='1'")
210:                    If bSelect Then
220:                        fs2.Add(" checked")
230:
                        End If
240:                    fs2.Add(">Internal Server ")
250:
                    End If ' Changes for v2.1.0.59
260:                fs2.Add("Using Server Port&nbsp<input type='text' size='4' name='ServerPort' value='")
270:                fs2.Add(hs.GetIniSetting("Homeseer Devices", "ServerPort", "8008", "dalraTo.ini"))
280:                fs2.Add("'><br>")
                    ' Changes for v2.0.0.37 end
262:                fs2.Add("&nbsp;&nbsp;&nbsp;CommandFusion WAN Address&nbsp<input type='text' size='30' name='CFDomain' value='")
272:                fs2.Add(Replace(hs.GetIniSetting("Homeseer Devices", "CFDomain", "", "dalraTo.ini"), Chr(34), ""))
281:                fs2.Add("'>")
261:                fs2.Add("&nbsp;&nbsp;&nbsp;CommandFusion Port&nbsp<input type='text' size='4' name='CFPort' value='")
271:                fs2.Add(Replace(hs.GetIniSetting("Homeseer Devices", "CFPort", "", "dalraTo.ini"), Chr(34), ""))
282:                fs2.Add("'>")
                    ' Changes for v2.2.0.20 begin
290:                .Add(FormatCell(fs2.Value, TABLEROWODD, "1", "Center"))
                    fs2.Dispose()
                End Using
300:            .Add("</tr></table>")
310:
            End With
320:
        Catch ex As Exception
350:        hsWritelog("dalraTo", "AddServerPort")
        End Try

    End Sub
    ''' <summary>
    ''' Writes the configuration administration section. It contains a drop-down of saved alternates
    ''' from Config\Alternate, the upload input, the Save Configuration controls, an optional
    ''' restore of the last loaded configuration, a drop-down of backups from Config, and the
    ''' version table from UpdateVersion. Both drop-downs submit the control form on change, and
    ''' AcceptConfigSelections acts on the posted names.
    ''' </summary>
    Public Sub AddConfig(ByRef fs As FastString)
        Dim sFiles() As String
        Dim row As System.Data.DataRow
        Dim sName As String
        Dim sDate As String
        ' Changes for v2.0.0.66 begin
        Dim pos As Integer
        ' Changes for v2.0.0.66 end
        Dim dataSet As System.Data.DataSet
        Dim dataTable As System.Data.DataTable
        Dim dataView As System.Data.DataView
        Try
20:         With fs
30:             .Add("<table border='0'>&nbsp;</table><Table width='" & gTableWidth & "' border='5' frame='box'><tr>")
40:             .Add(FormatCell("Configuration Administration", TABLEHEADER, "2", "Center"))
50:             .Add("</tr><tr>")
60:             .Add(FormatCell("Load Configuration", TABLEHEADER, "2", "Center"))
70:             .Add("</tr><tr>")
80:             .Add(FormatCell("Scheduled", TABLEHEADER, "1", "Center"))
90:             .Add(FormatCell("Manual Now From dalraTo Host", TABLEHEADER, "1", "Center"))
100:            .Add("</tr><tr>")
110:
            End With
            ' The Alternate folder must exist. Otherwise GetFiles throws, the outer Catch logs,
            ' and the section stops at the point already reached.
            Dim sFolder As String = gDataPath & Slash & "Config" & Slash & "Alternate"
            sFiles = System.IO.Directory.GetFiles(sFolder)
130:
140:        dataSet = New System.Data.DataSet("Sorter")
            ' The DataSet and DataTable serve only as a sorter. Rows get Name and Date strings and
            ' are read back through a DataView whose Sort property orders them.
            dataTable = dataSet.Tables.Add("Items")
            With dataTable.Columns
                ' Changes for v2.0.0.36 begin
150:            .Add("Name", System.Type.GetType("System.String"))
                ' Changes for v2.0.0.36 end
160:            .Add("Date", System.Type.GetType("System.String"))
170:
            End With
180:        ' Changes for v2.2.0.27
200:
            For Each sName In sFiles
                ' Changes for v2.0.0.66 begin
                pos = InStrRev(sName, Slash)
                ' pos is 1-based, so Substring(pos) starts just after the last separator and
                ' yields the bare file name; here sDate holds a file name, not a date. A name is
                ' listed only if it has more than three characters and ends in .ini in any case,
                ' and the extension is dropped, so Summer.INI is listed as Summer.
                If pos > 0 Then sDate = sName.Substring(pos) Else sDate = sName
                ' Changes for v2.0.0.66 end
210:
220:            If sDate.Length > 3 AndAlso sDate.Substring(sDate.Length - 4).ToLower = ".ini" Then
230:                row = dataTable.NewRow()
                    ' Changes for v2.0.0.36 begin
240:                row("Name") = sDate.Substring(0, sDate.Length - 4)
                    ' Changes for v2.0.0.36 end
250:                row("Date") = CStr(System.IO.File.GetLastWriteTime(sFolder & Slash & sDate))
260:                dataTable.Rows.Add(row)
270:
                End If
280:
            Next
290:        sDate = ""
            Using fs2 As New FastString
300:
                ' sSelect is the same object as fs2, so its lifetime ends with this Using block.
                ' Later it is cleared with Reset_Renamed and reused for the backup drop-down.
                Dim sSelect As FastString = fs2
310:            sSelect.Add("<select class='formdropdown' name='LoadConfig' size='1' onChange=""javascript:document.control.submit();"">") ' Changes for v2.0.0.80
320:            If sDate = "" Then
330:                sSelect.Add("<option selected='")
340:                sSelect.Add(" ")
350:                sSelect.Add("'>")
360:                sSelect.Add(" ")
370:                sSelect.Add("</option>")
380:
                Else
390:                sSelect.Add("<option value='")
400:                sSelect.Add(" ")
410:                sSelect.Add("'>")
420:                sSelect.Add(" ")
430:                sSelect.Add("</option>")
440:
                End If
                ' Sorting by Name lists the alternates alphabetically. Each option value is the
                ' bare name, which AcceptConfigSelections passes to LoadAlternateIni, and that
                ' turns it back into Config\Alternate\<name>.ini.
                dataView = dataTable.DefaultView
201:            dataView.Sort = "Name" ' Changes for v2.2.0.27
                For Each dataRowView As System.Data.DataRowView In dataView
450:
470:
480:                sName = dataRowView.Item("Name").ToString()
490:                If LCase(sName) = sDate Then
500:                    sSelect.Add("<option selected='")
510:                    sSelect.Add(sName)
520:                    sSelect.Add("'>")
530:                    sSelect.Add(sName)
540:                    sSelect.Add(" - ")
550:                    sSelect.Add(dataRowView.Item("Date").ToString())
560:                    sSelect.Add("</option>")
570:
                    Else
580:                    sSelect.Add("<option value='")
590:                    sSelect.Add(sName)
600:                    sSelect.Add("'>")
610:                    sSelect.Add(sName)
620:                    sSelect.Add(" - ")
630:                    sSelect.Add(dataRowView.Item("Date").ToString())
640:                    sSelect.Add("</option>")
650:
                    End If
660:
670:
                Next
                sSelect.Add("&nbsp;From dalraTo Host")
680:
690:            sSelect.Add("</select>")
                'Changes for v2.0.0.70 begin 
700:            fs.Add(FormatCell("<a href=""#"" onClick=""popup('/schedule'); return false;""><img alt='Annual Scheduling Calendar' src='/dalraTo/Images/Calendar.gif'height='16' width='16'></a>", TABLEROWODD, "1", "Right"))
710:            fs.Add(FormatCell(sSelect.Value, TABLEROWODD, "1", "Center"))
                'Changes for v2.0.0.70 end
721:            fs.Add("</tr><tr>")
903:            fs.Add(FormatCell("Manual Now From Browser Client File System", TABLEHEADER, "2", "Center"))
723:            fs.Add("</tr><tr>")
171:            fs.Add(FormatCell("<input type='file' name='IniUpload' size='50' onpropertychange=""{submitIt('filename');}"">", TABLEROWODD, "2", "Right"))
720:            fs.Add("</tr><tr>")
730:            fs.Add(FormatCell("Save Configuration", TABLEHEADER, "2", "Center"))
740:            fs.Add("</tr><tr>")
750:            fs.Add(FormatCell("<input type='text' size='55' name='ConfigName'>&nbsp;&nbsp;<input type='submit' name='SaveConfig' value='Save Configuration'>", TABLEROWODD, "2", "Center"))
                ' Changes for v2.0.0.80 begin
760:            If System.IO.File.Exists(gDataPath & Slash & "Config" & Slash & "dalraTo_Last.ini") Then
770:                fs.Add("</tr><tr>")
780:                fs.Add(FormatCell("Last Loaded Configuration: " & hs.GetIniSetting("Homeseer Devices", "ConfigFolder", "", "dalraTo.ini"), TABLEROWODD, "2", "Center"))
790:                fs.Add("</tr><tr>")
800:                fs.Add(FormatCell("<input type='submit' name='RestoreConfig' value='Restore to Before Last Loaded Configuration'>", TABLEROWODD, "2", "Center"))
810:
                End If
                ' Changes for v2.0.0.80 end
820:            fs.Add("</tr><tr>")
830:            fs.Add(FormatCell("Restore Configuration from Auto Backup", TABLEHEADER, "2", "Center"))
840:            fs.Add("</tr><tr>")
850:
860:

                ' Changes for v2.0.0.36 begin
870:
880:
890:            dataSet = New System.Data.DataSet("Sorter")
                ' A fresh DataSet and table are built for the backup list, so rows from the
                ' alternates list do not mix in.
                dataTable = dataSet.Tables.Add("Items")
                With dataTable.Columns
151:                .Add("Name", System.Type.GetType("System.String"))
161:                .Add("Date", System.Type.GetType("System.String"))
172:
                End With
                sFolder = gDataPath & Slash & "Config"
                ' The backup list scans the Config folder itself, which is also where the live
                ' dalraTo.ini sits.
                sFiles = System.IO.Directory.GetFiles(sFolder)
910:            For Each sName In sFiles
                    pos = InStrRev(sName, Slash)
                    ' A file qualifies when it is longer than 'dalrato.ini' (11 characters) and
                    ' starts with that text in any case. For example, dalraTo.ini.bak1 is listed,
                    ' but dalraTo.ini itself is not, because its length is not greater than 11.
                    ' Name keeps the whole file name, which the RestoreBackup handling joins to
                    ' Config.
                    If pos > 0 Then sDate = sName.Substring(pos) Else sDate = sName
930:                If sDate.Length > "dalrato.ini".Length Then
940:                    If sDate.Substring(0, "dalrato.ini".Length).ToLower = "dalrato.ini" Then
950:                        row = dataTable.NewRow()
960:                        row("Name") = sDate
970:                        row("Date") = CStr(System.IO.File.GetLastWriteTime(sFolder & Slash & sDate))
980:                        dataTable.Rows.Add(row)
990:
                        End If
1000:
                    End If
1010:
                Next
                ' Changes for v2.0.0.36 end

1020:           sSelect.Reset_Renamed()
1030:           sSelect.Add("Date of Backup&nbsp;")
1040:           sSelect.Add("<select class='formdropdown' name='RestoreBackup' size='1' onChange=""javascript:document.control.submit();"">")
1050:           sSelect.Add("<option selected='")
1060:           sSelect.Add(" ")
1070:           sSelect.Add("'>")
1080:           sSelect.Add(" ")
1090:           sSelect.Add("</option>")
1100:           dataView = dataTable.DefaultView
1110:           dataView.Sort = "Date DESC"
                ' Changes for v2.0.0.36 end
                For Each dataRowView As System.Data.DataRowView In dataView
1120:
1130:               sSelect.Add("<option value='")
1140:               sSelect.Add(dataRowView.Item("Name").ToString()) ' Changes for v2.0.0.36
1150:               sSelect.Add("'>")
1160:               sSelect.Add(dataRowView.Item("Date").ToString())
1170:               sSelect.Add("</option>")
1180:
1190:
                Next
1200:
1210:           sSelect.Add("</select>") ' Changes for v2.2.0.8
1220:           fs.Add(FormatCell(sSelect.Value, TABLEROWODD, "2", "Center"))
                sSelect.Dispose()
                ' Changes for v2.0.0.111 begin
                UpdateVersion(fs)
                ' Changes for v2.0.0.111 end
1230:           fs.Add("</tr></table>")
1240:           sSelect = Nothing
            End Using
1280:       dataTable = Nothing
        Catch ex As Exception
1300:       hsWritelogEx("dalraTo", "AddConfig", ex.Message)
1281:       dataTable = Nothing
        End Try
    End Sub
    ' Changes for v2.0.0.111 begin
    Private Sub UpdateVersion(ByVal fs As FastString)
        ' Adds a nested table listing each *.dll in the Backup folder whose details can be read,
        ' plus one row for the update offered on the web. Each row has a Restore or Update button
        ' and a delete checkbox or Refresh button. Nothing is written when the Backup folder does
        ' not exist.
        Dim sPathLocalBackup As String = gDataPath & Slash & "Backup"
        Dim oLocalBackupInfo As New System.IO.DirectoryInfo(sPathLocalBackup)
        Dim oFileInfo As System.IO.FileInfo
        Dim iSize As Integer
        Dim sFiles() As String
        ' sSorted is keyed by date, so rows come out in ascending key order. Each value is a
        ' '~'-separated record: a file name or address, a label starting with Local: or Web:, and
        ' a date text.
        Dim sSorted As SortedList(Of Date, String)
        Dim sVersion As String
        Dim sDate As Date
        Dim sFullPath As String
        Dim iCount As Int16
        Try
            With fs
                If oLocalBackupInfo.Exists Then
                    ' Val(gTableWidth) - 20 makes the nested table 20 narrower than the page
                    ' tables; for example, 605 when gTableWidth is "625".
                    .Add("<tr><td colspan='2'><Table width='" & Val(gTableWidth) - 20 & "' align='center'>")
                    .Add(FormatCell("Update dalraTo Version from Web or Local Backup", TABLEHEADER, "4", "Center"))
                    .Add("</tr><tr>")
                    .Add(FormatCell("Select", TABLEHEADER, "1", "Center"))
                    .Add(FormatCell("Version", TABLEHEADER, "1", "Center"))
                    .Add(FormatCell("File Last Modified Date", TABLEHEADER, "1", "Center"))
                    .Add(FormatCell("Delete", TABLEHEADER, "1", "Center"))
                    .Add("</tr>")
                    ' Only *.dll files directly inside Backup are listed. These are the files that
                    ' AcceptConfigSelections can copy to ~update on Restore, or delete through the
                    ' DeleteDLL checkboxes.
                    sFiles = System.IO.Directory.GetFiles(sPathLocalBackup, "*.dll")
                    sSorted = New SortedList(Of Date, String)
                    For Each sFullPath In sFiles
                        ' A file whose FileInfo or version information cannot be read is skipped
                        ' by the empty Catch and gets no row.
                        Try
                            oFileInfo = New System.IO.FileInfo(sFullPath)
                            sDate = oFileInfo.LastWriteTime
                            ' Files with the same LastWriteTime would collide as keys, so the key
                            ' is pushed forward one second at a time until it is free. The
                            ' displayed date still uses the unadjusted LastWriteTime.
                            Do While sSorted.ContainsKey(sDate)
                                sDate = DateAdd("s", 1, sDate)
                            Loop
                            ' InStrRev returns the 1-based position of the last separator, so
                            ' Substring at that value starts just after it and gives the bare file
                            ' name as the first field.
                            sSorted.Add(sDate, sFullPath.Substring(InStrRev(sFullPath, Slash)) & _
                                    "~Local:" & _
                                    FileVersionInfo.GetVersionInfo(sFullPath).FileVersion & "~" & _
                                    oFileInfo.LastWriteTime.ToString)
                        Catch
                        End Try
                    Next
                    ' The offered update comes from hs.DeviceString for rtsHouseCode & 94. The
                    ' parse below needs text that still contains '</font' and 'color=', with a
                    ' later '>', and whose remainder splits on <br> into exactly three parts.
                    Dim sPath As String = rtsHouseCode & 94
                    sVersion = hs.DeviceString(sPath)
                    iSize = InStr(sVersion, "</font")
                    Dim bWebExists As Boolean = False
                    If iSize > 0 Then
                        ' InStr is 1-based, so Substring(0, iSize - 1) keeps everything before
                        ' '</font'.
                        sVersion = sVersion.Substring(0, iSize - 1)
                        iSize = InStr(sVersion, "color=") ' Changes for v2.2.0.16
                        If iSize > 0 Then
                            iSize = InStr(iSize, sVersion, ">") ' Changes for v2.2.0.16
                            If iSize > 0 Then
                                ' Substring(iSize) uses the 1-based position of '>' as a 0-based
                                ' start index, so the split begins just after that '>'.
                                Dim ary() As String = Split(sVersion.Substring(iSize), "<br>")
                                ' Any part count other than three leaves bWebExists False, and the
                                ' N/A row is added instead.
                                If ary.Length - 1 = 2 Then
                                    sVersion = Replace(ary(1), " ", "")
                                    iSize = InStr(sVersion, "=") ' Changes for v2.2.0.16
                                    If iSize > 0 Then
                                        Dim start As Int32 = InStr(iSize, sVersion, ">") ' Changes for v2.2.0.16
                                        If start > 0 Then
                                            Dim stop_ As Int32 = InStr(start, sVersion, "<")
                                            If stop_ > 0 Then
                                                ' The web row is keyed with the fixed date 1/1/2000,
                                                ' so it sorts ahead of every backup written after
                                                ' that date. Its record is address~Web:version~
                                                ' followed by the device's last change time.
                                                sSorted.Add(#1/1/2000#, sVersion.Substring(iSize, start - iSize - 1) & "~Web:" & _
                                                    sVersion.Substring(start, stop_ - start - 1) & "~" & _
                                                    hs.DeviceLastChange(sPath))
                                                bWebExists = True
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                    ' When any parse step fails, the row is still shown with an empty address and
                    ' N/A. The empty first field later suppresses its Update button.
                    If Not bWebExists Then
                        sSorted.Add(#1/1/2000#, "~Web:N/A~" & hs.DeviceLastChange(sPath))
                    End If
                    ' iCount numbers every row, the web row included. The checkbox names therefore
                    ' skip the index of the web row: with the web row first and two local files,
                    ' the checkboxes are DeleteDLL1 and DeleteDLL2.
                    iCount = 0
                    For Each de As KeyValuePair(Of Date, String) In sSorted
                        ' After the split, ary(0) is the file name or address, ary(1) the
                        ' Local:/Web: label, and ary(2) the date shown in the third column.
                        Dim ary() As String = Split(de.Value, "~")
                        .Add("<tr>")
                        Dim sAction As String
                        'Changes for v2.0.4.5 begin
                        Dim sDeleteVersion As String
                        ' A label starting with 'L' marks a backup file: it gets a Restore button
                        ' and a delete checkbox whose value is the file name. Any other row is the
                        ' web entry, and it gets Update and a Refresh submit button instead of a
                        ' checkbox.
                        If ary(1).Substring(0, 1) = "L" Then
                            sAction = "Restore"
                            sDeleteVersion = "<Input type='checkbox' name='DeleteDLL" & iCount & "' value='" & ary(0) & "'>"
                        Else
                            sAction = "Update"
                            sDeleteVersion = "<input type='submit' name='refresh' value='Refresh'>"
                        End If
                        'Changes for v2.0.4.5 end
                        If ary(0) = "" Then
                            .Add(FormatCell("&nbsp;", TABLEROWODD, "1", "Center"))
                        Else
                            ' verify receives the first field: a backup file name for local rows,
                            ' the offered address for the web row. AcceptConfigSelections tells
                            ' the two apart by an http: prefix.
                            .Add(FormatCell("<Input onclick=""javascript:verify('" & ary(0) & "');"" type='button' name='RestoreDLL' value='" & sAction & "'>", TABLEROWODD, "1", "Center"))
                        End If
                        .Add(FormatCell(ary(1), TABLEROWODD, "1", "Left"))
                        .Add(FormatCell(ary(2), TABLEROWODD, "1", "Left"))
                        .Add(FormatCell(sDeleteVersion, TABLEROWODD, "1", "Center"))
                        .Add("</tr>")
                        iCount += 1
                    Next
                    ' iBackupCount is module state, read by AcceptConfigSelections on a later
                    ' post, which loops over DeleteDLL0 to DeleteDLL(iBackupCount - 1). It
                    ' reflects the table most recently rendered by this module, not necessarily
                    ' the table the posting browser showed.
                    iBackupCount = iCount
                    .Add("</table>")
                End If
            End With
        Catch ex As Exception
1300:       hsWritelogEx("dalraTo", "AddConfig UpdateVersion", ex.Message)
        End Try
    End Sub
    ' Changes for v2.0.0.111 end
    ' Changes for v2.1.0.52 begin
    Public Sub AddDebug(ByRef fs As FastString)
        ' Writes the Help section with the context help and expert mode radios, then the debug
        ' controls and a table of the dalraTo_GeneralDebug*.txt files in rtsDebugFolder. The
        ' radio, checkbox and size field names match the keys that AcceptHelpSelections stores.
        Dim sSelect As String
        Dim sSelect0 As String
        Dim sSelect1 As String
        Try
20:         With fs
30:             .Add("<table border='0'>&nbsp;</table><Table width='" & gTableWidth & "' border='5' frame='box'><tr>")
40:             .Add(FormatCell("Help", TABLEHEADER, "4", "Center"))
50:             .Add("</tr><tr>")
60:             .Add(FormatCell("Context Help", TABLEHEADER, "4", "Center"))

80:             .Add("</tr><tr>")
                ' Changes for v2.1.0.80 begin
90:             If Replace(hs.GetIniSetting("Homeseer Devices", "HeaderHelp", "1", "dalraTo.ini"), "~", "") = "1" Then
100:                sSelect = " checked"
                    ' HeaderHelp is compared after removing every '~', with default "1". A missing
                    ' setting therefore checks the "Show Help with Mouse Over Header" radio.
                    sSelect0 = ""
110:
                Else
120:                sSelect = ""
                    sSelect0 = " checked"
130:
                End If
241:            .Add(FormatCell("<input type='radio' value='1' name='HeaderHelp'" & sSelect & ">&nbsp;Show Help with Mouse Over Header<br><input type='radio' value='0' name='HeaderHelp'" & sSelect0 & ">&nbsp;Context Help is not Needed", TABLEROWODD, "2", "Left"))
                ' Changes for v2.1.0.80 end
140:            If hs.GetIniSetting("Homeseer Devices", "ExpertMode", rtbExpertModeDefault, "dalraTo.ini") = "1" Then
150:                sSelect0 = " checked"
                    ' ExpertMode counts as on only when the stored text is exactly "1". Its
                    ' default comes from rtbExpertModeDefault.
                    sSelect1 = ""
160:
                Else
170:                sSelect0 = ""
                    sSelect1 = " checked"
180:
                End If
190:
                'Changes for v2.1.0.38 begin
200:
210:
220:
230:
240:            .Add(FormatCell("<input type='radio' value='1' name='ExpertMode'" & sSelect0 & ">&nbsp;Expert Mode - Show All Available Setup Settings<br><input type='radio' value='0' name='ExpertMode'" & sSelect1 & ">&nbsp;User Mode - Show Only Settings Enabled in Interview", TABLEROWODD, "2", "Left"))
                'Changes for v2.1.0.38 end
                .Add("</tr><tr>")
                .Add(FormatCell("Debug Data Files", TABLEHEADER, "4", "Center"))
                .Add("</tr><tr>")
                ' Changes for v2.1.0.60 begin
                If hs.GetIniSetting("Homeseer Devices", "LogicDebug", "0", "dalraTo.ini") = "1" Then
                    sSelect0 = " checked"
                Else
                    sSelect0 = ""
                End If
                ' Changes for v2.1.0.60 end
                Dim dblFolder As Double = GetFolderSize(rtsDebugFolder)
                ' The flush submit button makes OthersASP call OpenDebugLogFile on the next
                ' request. The folder size beside it is shown in megabytes rounded to three
                ' places, using the same formula as the per-file size below.
                .Add(FormatCell("<input type='checkbox' value='1' name='LogicDebug'" & sSelect0 & ">&nbsp;Produce Debug Data Files<br><input type='submit' value='Write Current Debug Data File' name='flush'>", TABLEROWODD, "2", "Center"))
                ' Changes for v2.1.0.60
                .Add(FormatCell("Current Debug Size is&nbsp;" & Math.Round(dblFolder / 1024 / 1024, 3) & "&nbsp;Megabytes<br>Max Allowed Size is&nbsp;<input type='text' size='5' name='maxdebugsize' value='" & hs.GetIniSetting("Homeseer Devices", "maxdebugsize", "100", "dalraTo.ini") & "'>&nbsp;Megabytes<br><input type='button' value='Delete All Debug Data Files' name='DeleteDebug' onClick='javascript:document.debug.submit();'>", TABLEROWODD, "2", "Center"))
                ' Changes for v2.1.0.60 end
                .Add("</tr>")
                Dim sFolder As String = rtsDebugFolder
                Dim infoDirectory As New System.IO.DirectoryInfo(sFolder)
                ' The file table is written only when the debug folder exists.
                If infoDirectory.Exists Then
                    .Add("<tr><td colspan='4'><Table align='center'>")
                    .Add(FormatCell("Email", TABLEHEADER, "1", "Center")) ' Changes for v2.1.0.55
                    .Add(FormatCell("&nbsp;&nbsp;&nbsp;Debug Data File (Right-Click to Upload)&nbsp;&nbsp;&nbsp;", TABLEHEADER, "1", "Center")) ' Changes for v2.1.0.85
                    .Add(FormatCell("File Last Modified Date", TABLEHEADER, "1", "Center"))
                    .Add(FormatCell("Size in MBytes", TABLEHEADER, "1", "Center"))
                    .Add("</tr>")
                    Dim sFullPath As String
                    ' Only names matching dalraTo_GeneralDebug*.txt are listed, the same pattern
                    ' that the debugdelete branch of OthersASP removes.
                    Dim sFiles() As String = System.IO.Directory.GetFiles(sFolder, "dalraTo_GeneralDebug*.txt")
                    Dim oFileInfo As System.IO.FileInfo
                    ' Files are ordered by last write time, oldest first, with the same one-second
                    ' bump that UpdateVersion uses to keep keys unique. Each record is
                    ' name~date~length in bytes.
                    Dim sSorted As New SortedList(Of Date, String)
                    Dim sDate As Date
                    For Each sFullPath In sFiles
                        Try
                            oFileInfo = New System.IO.FileInfo(sFullPath)
                            sDate = oFileInfo.LastWriteTime
                            Do While sSorted.ContainsKey(sDate)
                                sDate = DateAdd("s", 1, sDate)
                            Loop
                            sSorted.Add(sDate, sFullPath.Substring(InStrRev(sFullPath, Slash)) & _
                                    "~" & oFileInfo.LastWriteTime.ToString & "~" & oFileInfo.Length.ToString)
                        Catch
                        End Try
                    Next
                    ' Changes for v2.1.0.67
                    Dim bRemote As Boolean = rtsDebugFolder = "" Or rtsDebugFolder = gDataPath & Slash & "HTML" & Slash & "dalraTo" & Slash & "Data"
                    ' bRemote, set just above, is True when rtsDebugFolder is empty or equals
                    ' HTML\dalraTo\Data under gDataPath. Only then are names written as links
                    ' relative to the page, with a dalraTo prefix unless HS2 is set.
                    For Each de As KeyValuePair(Of Date, String) In sSorted
                        Dim ary() As String = Split(de.Value, "~")
                        .Add("<tr>")
                        'Changes for v2.1.0.94 begin
                        Dim sSend As String
                        ' The Email button needs both rtiVersion equal to PROFESSIONAL_VERSION and
                        ' a non-empty gEmailAddress. It passes the bare file name to emailsubmit;
                        ' otherwise the cell shows N/A.
                        If rtiVersion = PROFESSIONAL_VERSION And gEmailAddress <> "" Then
                            sSend = "<input type='button' value='Email' onclick='javascript:emailsubmit(""" & ary(0) & """);'>"
                        Else
                            sSend = "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;N/A&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;"
                        End If
                        'Changes for v2.1.0.94 end
                        .Add(FormatCell(sSend, TABLEROWODD, "1", "Left"))

                        'Changes for v2.1.0.81 begin
                        If bRemote Then
                            Dim sData As String = "<A href='"
                            If Not HS2 Then sData &= "dalraTo" & Slash
                            sData &= "Data" & Slash & ary(0) & "'>"
                            ' Displayed names drop 'dalraTo_', so dalraTo_GeneralDebug3.txt
                            ' appears as GeneralDebug3.txt. The link target keeps the full name.
                            sData &= Replace(ary(0), "dalraTo_", "") & "</A>"
                            .Add(FormatCell(sData, TABLEROWODD, "1", "Left"))
                        Else
                            .Add(FormatCell(Replace(ary(0), "dalraTo_", ""), TABLEROWODD, "1", "Left"))
                        End If
                        'Changes for v2.1.0.81 end
                        .Add(FormatCell(ary(1), TABLEROWODD, "1", "Left"))
                        ' Bytes are shown as megabytes rounded to three places. For example, a
                        ' length of 1572864 divided by 1024 twice gives 1.5.
                        .Add(FormatCell(Math.Round(Val(ary(2)) / 1024 / 1024, 3).ToString, TABLEROWODD, "1", "Right"))
                        .Add("</tr>")
                    Next
                End If
                .Add("</table></td>")
801:            ' Changes for v2.2.0.34
101:            ' Changes for v2.2.0.9
360:            .Add("</tr></table>") ' Changes for v2.0.0.70
370:            ' Changes for v2.0.0.70
            End With
        Catch ex As Exception
390:        hsWritelogEx("dalraTo", "AddDebug", ex.Message)
        End Try
    End Sub
    ' Changes for v2.1.0.52 end
    Public Sub AddVersion(ByRef fs As FastString)
        ' Writes the Version radios. Basic is always offered, Standard when gLicensedVersion is 1
        ' or more, and Professional when it is 2 or 3. AcceptVersion stores whichever value is
        ' posted.
        Try
            ' The default passed for the stored Version is "0" when gLicensedVersion is 3, and
            ' gLicensedVersion itself otherwise.
            Dim sVersion As String
20:         If gLicensedVersion = 3 Then ' Changes for v2.1.0.47
                ' Changes for v2.1.0.19 begin
30:             sVersion = 0 ' Changes for v2.1.0.47
                ' Changes for v2.1.0.19 end
40:
            Else
50:             sVersion = gLicensedVersion
60:
            End If
            ' Checked radio: Basic when either the stored value or gLicensedVersion is 0;
            ' otherwise Standard when either is 1; otherwise Professional. For example,
            ' gLicensedVersion 1 with stored 2 checks Standard, and gLicensedVersion 3 with stored
            ' 1 also checks Standard.
            Dim iNewVersion As Int16
70:         iNewVersion = Val(hs.GetIniSetting("Homeseer Devices", "Version", sVersion, "dalraTo.ini"))
            ' Changes for v2.1.0.19 begin
            Dim sChecked0, sChecked1, sChecked2 As String
80:         If iNewVersion = 0 Or gLicensedVersion = 0 Then
90:             sChecked0 = " checked"
100:            sChecked1 = ""
110:            sChecked2 = ""
120:
            ElseIf iNewVersion = 1 Or gLicensedVersion = 1 Then
130:            sChecked1 = " checked"
140:            sChecked0 = ""
150:            sChecked2 = ""
160:
                ' Changes for v2.1.0.19 end
            Else
170:            sChecked2 = " checked"
180:            sChecked1 = ""
190:            sChecked0 = ""
200:
            End If
210:        Using fs2 As New FastString
220:
                Dim fsOut As FastString = fs2
                fsOut.Add("<input type='radio' name='Version' value='" & 0 & "'" & sChecked0 & ">&nbsp;Basic Version")
230:            If gLicensedVersion >= 1 Then
240:                fsOut.Add("&nbsp;&nbsp;&nbsp;&nbsp;<input type='radio' name='Version' value='" & 1 & "'" & sChecked1 & ">&nbsp;Standard Version")
250:
                End If
260:            If gLicensedVersion = 2 Or gLicensedVersion = 3 Then
270:                fsOut.Add("&nbsp;&nbsp;&nbsp;&nbsp;<input type='radio' name='Version' value='" & 2 & "'" & sChecked2 & ">&nbsp;Professional Version")
280:
                End If
290:            fs.Add("<table border='0'>&nbsp;</table><Table width='" & gTableWidth & "' border='5' frame='box'><tr>")
300:            fs.Add(FormatCell("Version Options Displayed", TABLEHEADER, "1", "Center"))
310:            fs.Add("</tr><tr>")
320:            fs.Add(FormatCell(fsOut.Value, TABLEROWODD, "1", "Center"))
                ' Changes for v2.0.0.3 end
                fsOut.Dispose()
330:            fs.Add("</tr></table>")
340:            fsOut = Nothing
            End Using ' fs2
        Catch ex As Exception
360:        hsWritelogEx("dalraTo", "AddVersion", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Writes the self-monitoring, daily restart and backup mode section. For BASIC_VERSION and
    ''' STANDARD_VERSION it writes hidden zeros for BackupMode, SelfMonitoring and DailyRestart
    ''' instead, so AcceptBackupSelections receives "0" for each.
    ''' </summary>
    Public Sub AddRedundancy(ByRef fs As FastString)
        Try
20:         If rtiVersion = BASIC_VERSION Or rtiVersion = STANDARD_VERSION Then 'Changes for v2.0.0.39 Added error logging
30:             fs.Add("<input type='hidden' name='BackupMode' value='0'>")
                fs.Add("<input type='hidden' name='SelfMonitoring' value='0'>")
                fs.Add("<input type='hidden' name='DailyRestart' value='0'>")

40:             Exit Sub 'Changes for v2.0.0.10
            End If
            ' Changes for v2.1.0.5 begin
60:         With fs
70:             .Add("<table border='0'>&nbsp;</table><Table width='" & gTableWidth & "' border='5' frame='box'><tr>")
                Dim sDaily As String
                If hs.GetIniSetting("Homeseer Devices", "DailyRestart", "0", "dalraTo.ini") = "1" Then
                    sDaily = " checked"
                Else
                    sDaily = ""
                End If
                Dim sChecked As String
                ' DailyRestart and SelfMonitoring are ticked only when the stored value is exactly
                ' "1"; any other value, including the default "0", leaves the box clear.
                If hs.GetIniSetting("Homeseer Devices", "SelfMonitoring", "0", "dalraTo.ini") = "1" Then
                    sChecked = " checked"
                Else
                    sChecked = ""
                End If
50:
                ' bExpert controls two things: whether the Test button is shown, and whether the
                ' mode-dependent header cells span three columns rather than two.
                Dim bExpert As Boolean = rtbExpertMode Or ToBoolean(InterviewBoolean("InterviewDone" & 46))
80:
                ' BackupMode is read from branelorXap.ini with quotes stripped and passed through
                ' Val. A missing or non-numeric value therefore gives 0 and selects the no-backup
                ' layout.
                Dim iMode As Int16 = Val(Replace(hs.GetIniSetting("Homeseer Devices", "BackupMode", "", "branelorXap.ini"), Chr(34), ""))
                Dim bPrimary, bStandby, bActive, bMonitored As String
                ' Changes for v2.0.0.2 end
90:             If iMode = 1 Then
100:                bPrimary = ""
110:                bStandby = " checked"
120:                bActive = ""
130:                bMonitored = ""
140:
                ElseIf iMode = 2 Then
150:                bPrimary = ""
160:                bStandby = ""
170:                bActive = " checked"
180:                bMonitored = ""
190:
                ElseIf iMode = 3 Then
200:                bPrimary = ""
210:                bStandby = ""
220:                bActive = ""
230:                bMonitored = " checked"
240:
                Else
250:                bPrimary = " checked"
260:                bStandby = ""
270:                bActive = ""
280:                bMonitored = ""
290:
                End If
                ' sMonitorRow chooses the cell style from rtiBackupMode, while iMode is the value
                ' stored in branelorXap.ini. The two are separate values, and either can change
                ' without the other.
                Dim sSpace1, sSpace2, sMonitorRow As String
300:            If rtiBackupMode <> rtiNO_BACKUP And rtiBackupMode <> rtiMONITORED_BACKUP Then
310:                sMonitorRow = "tablecellmisc"
320:
                Else
330:                sMonitorRow = TABLEROWODD
340:
                End If
350:            If gTwipsPerPixel < 14.5 And Val(gTableWidth) < 700 Then
360:                sSpace1 = ""
370:                sSpace2 = "<br>"
380:
                Else
390:                sSpace1 = "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;"
400:                sSpace2 = "&nbsp;"
410:
                End If
                ' Changes for v2.1.0.4 begin
                Dim iColspan As String
                ' With iMode 0, the mode-specific inputs are not shown, so PrimaryPath,
                ' redundancytimeout and monitoraction are written as hidden inputs holding their
                ' stored values, and those names are still posted.
                Dim sExtra As String
420:            If iMode = 0 Then
430:                iColspan = 1
440:                sExtra = "<input type='hidden' name='PrimaryPath' value='" & hs.GetIniSetting("Homeseer Devices", "PrimaryPath", gDefaultPrimaryPath, "branelorXap.ini") & "'>" & _
                        "<input type='hidden' name='redundancytimeout' value='" & hs.GetIniSetting("Homeseer Devices", "RedundancyTimeout", "15", "branelorXap.ini") & "'>" & _
                        "<input type='hidden' name='monitoraction' value='" & hs.GetIniSetting("Homeseer Devices", "MonitorAction", "0", "branelorXap.ini") & "'>"
450:
                Else
460:                If bExpert Then
470:                    iColspan = 3
480:
                    Else
490:                    iColspan = 2
500:
                    End If
510:                sExtra = ""
520:
                End If
                'Changes for v2.2.0.34 begin
530:            .Add(FormatCell("Redundancy and Backup Mode", TABLEHEADER, iColspan, "Center")) ' Changes for v2.2.0.29
540:            .Add("</tr><tr>")
531:            .Add(FormatCell("Self Monitoring", TABLEHEADER, iColspan, "Center")) ' Changes for v2.2.0.29
541:            .Add("</tr><tr>")
551:            .Add(FormatCell("&nbsp;&nbsp;<input type='checkbox' name='SelfMonitoring' value='1'" & sChecked & ">&nbsp;Enable Self Monitoring and Restart (change requires restart)", TABLEROWEVEN, iColspan, "Center")) ' Changes for v2.2.0.28
542:            .Add("</tr><tr>")
552:            .Add(FormatCell("&nbsp;&nbsp;<input type='checkbox' name='DailyRestart' value='1'" & sDaily & ">&nbsp;Restart at midnight each day", TABLEROWEVEN, iColspan, "Center")) ' Changes for v2.2.0.28
543:            .Add("</tr><tr>")
533:            .Add(FormatCell("Independent Monitoring", TABLEHEADER, iColspan, "Center")) ' Changes for v2.2.0.29
544:            .Add("</tr><tr>")
                'Changes for v2.2.0.34 end
550:            .Add(FormatCell("&nbsp;&nbsp;<input type='radio' name='BackupMode' value='0' checked>&nbsp;No Backup" & sSpace1 & "<input type='radio' name='BackupMode' value='1'" & bStandby & ">&nbsp;Standby Backup" & sSpace1 & "<br><input type='radio' name='BackupMode' value='3'" & bMonitored & ">&nbsp;Monitored" & sSpace1 & "&nbsp;<input type='radio' name='BackupMode' value='2'" & bActive & ">&nbsp;Active Backup&nbsp;" & sSpace1 & sExtra, sMonitorRow, "1", "Center"))
                ' Changes for v2.1.0.4 end
560:            If iMode <> 0 Then 'Changes for v2.0.0.10
                    ' For Monitored mode (3), the second cell offers the recovery method, checked
                    ' from MonitorAction: 1 checks Restart dalraTo, 2 checks Halt dalraTo, and
                    ' anything else checks Restart PC. Other modes show the takeover timeout
                    ' instead, with MonitorAction kept as a hidden value.
                    Dim iVal As Int16 'Changes for v2.0.0.39 Added error logging
                    ' Changes for v2.2.0.3 begin
570:                iVal = Val(hs.GetIniSetting("Homeseer Devices", "MonitorAction", "0", "branelorXap.ini"))
                    ' Changes for v2.2.0.3 end
580:                If iMode = 3 Then
590:                    If iVal = 1 Then
600:                        bPrimary = ""
610:                        bStandby = " checked"
620:                        bActive = ""
630:
                        ElseIf iVal = 2 Then
640:                        bPrimary = ""
650:                        bStandby = ""
660:                        bActive = " checked"
670:
                        Else
680:                        bPrimary = " checked"
690:                        bStandby = ""
700:                        bActive = ""
710:
                        End If
720:                    .Add(FormatCell("<input type='hidden' name='redundancytimeout' value='" & hs.GetIniSetting("Homeseer Devices", "RedundancyTimeout", "15", "branelorXap.ini") & "'>Monitor Recovery Method:" & _
                                "<br><input type='radio'" & bPrimary & " name='monitoraction' value='" & 0 & "'>&nbsp;Restart PC<br>" & _
                                "<input type='radio'" & bStandby & " name='monitoraction' value='" & 1 & "'>&nbsp;Restart dalraTo<br>" & _
                                "<input type='radio'" & bActive & " name='monitoraction' value='" & 2 & "'>&nbsp;Halt dalraTo", sMonitorRow, "1", "Left")) ' Changes for v2.0.0.20
730:
                    Else
740:                    .Add(FormatCell("<input type='hidden' name='monitoraction' value='" & iVal & "'>" & _
                            "Backup Takeover in" & sSpace2 & _
                            "<input type='text' size='4' name='RedundancyTimeout'value='" & hs.GetIniSetting("Homeseer Devices", "RedundancyTimeout", "15", "branelorXap.ini") & _
                            "'>&nbsp;Minutes", sMonitorRow, "1", "Center"))
750:
                    End If
760:                If bExpert Then ' Changes for v2.1.0.35
                        ' The Test button's caption follows gTestMonitor: any non-zero value shows
                        ' 'No Test'. AcceptOthersChanges toggles gTestMonitor when this button
                        ' posts.
                        Dim sChecked2 As String    'Changes for v2.0.0.39 Added error logging
770:                    If gTestMonitor <> 0 Then
780:                        sChecked2 = "No Test"
790:
                        Else
800:                        sChecked2 = "Test"
810:
                        End If
820:                    .Add(FormatCell("<input type='submit' name='testmonitor' value='" & sChecked2 & "'>", sMonitorRow, "1", "Center"))
830:
                    End If
840:                .Add("</tr><tr>")
850:                .Add(FormatCell("Path to primary dalraTo<br><input type='text' size='" & gMaxTextBoxSize & "' name='PrimaryPath'value='" & hs.GetIniSetting("Homeseer Devices", "PrimaryPath", gDefaultPrimaryPath, "branelorXap.ini") & "'>", sMonitorRow, iColspan, "Center"))
860:
                End If
870:            .Add("</tr></table>")
880:
            End With
890:
        Catch ex As Exception
910:        hsWritelogEx("dalraTo", "AddRedundancy", ex.Message)
        End Try
    End Sub
    ' Changes for v2.1.0.5 end
    Public Sub AddStartup(ByRef fs As FastString)
        ' Writes six startup checkboxes for keys stored in branelorXap.ini. Nothing at all is
        ' written when rtiVersion is 0 or 1. A box is ticked whenever its stored value is
        ' non-empty, and AcceptXapStartup saves whatever is posted for each key.
        Dim sChecked As String
        Dim sChecked1 As String
        Dim sChecked2 As String
        Dim sChecked3 As String
        Dim sChecked4 As String
        Dim sChecked5 As String
        Dim sMonitorRow As String
        Try
20:         If rtiVersion = 0 Or rtiVersion = 1 Then
30:             Exit Try
            End If
50:         If rtiBackupMode <> rtiNO_BACKUP And rtiBackupMode <> rtiMONITORED_BACKUP Then ' Changes for v2.1.0.9 Changes for v2.1.0.5
60:             sMonitorRow = "tablecellmisc"
70:
            Else
80:             sMonitorRow = TABLEROWODD
90:
            End If
            ' Changes for v2.0.0.111 begin
100:        With fs
110:            .Add("<table border='0'>&nbsp;</table><Table width='" & gTableWidth & "' border='5' frame='box'><tr>")
120:            .Add(FormatCell("Launch Redundant Applications on Startup", TABLEHEADER, "3", "Center"))
130:            .Add("</tr><tr>")
140:            .Add(FormatCell("Rain8 Interfaces", TABLEHEADER, "1", "Center")) ' Changes for v2.2.0.29
150:            .Add(FormatCell("Control Interfaces", TABLEHEADER, "1", "Center")) ' Changes for v2.2.0.29
160:            .Add(FormatCell("Data Collection", TABLEHEADER, "1", "Center")) ' Changes for v2.2.0.29
170:            .Add("</tr><tr>")
                'Changes for v2.0.0.111 end
180:            If hs.GetIniSetting("Homeseer Devices", "VoiceStartup", "", "branelorXap.ini") <> "" Then
190:                sChecked = " checked"
200:
                Else
210:                sChecked = ""
220:
                End If
230:            If hs.GetIniSetting("Homeseer Devices", "CM11AStartup", "", "branelorXap.ini") <> "" Then
240:                sChecked2 = " checked"
250:
                Else
260:                sChecked2 = ""
270:
                End If
280:            If hs.GetIniSetting("Homeseer Devices", "CM17AStartup", "", "branelorXap.ini") <> "" Then
290:                sChecked3 = " checked"
300:
                Else
310:                sChecked3 = ""
320:
                End If
                'Changes for v2.0.0.111 begin
330:            If hs.GetIniSetting("Homeseer Devices", "NWSStartup", "", "branelorXap.ini") <> "" Then
340:                sChecked4 = " checked"
350:
                Else
360:                sChecked4 = ""
370:
                End If
380:            If hs.GetIniSetting("Homeseer Devices", "AWSStartup", "", "branelorXap.ini") <> "" Then
390:                sChecked5 = " checked"
400:
                Else
410:                sChecked5 = ""
420:
                End If
430:            If hs.GetIniSetting("Homeseer Devices", "W800Startup", "", "branelorXap.ini") <> "" Then
440:                sChecked1 = " checked"
450:
                Else
460:                sChecked1 = ""
470:
                End If
480:            .Add(FormatCell("<input type='checkbox' value='1' name='CM11AStartup'" & sChecked2 & ">Powerline Interface<br>" & _
                    "<input type='checkbox' value='1' name='CM17AStartup'" & sChecked3 & ">Wireless Interface<br>", sMonitorRow, "1", "Left"))
490:            .Add(FormatCell("<input type='checkbox' value='1' name='VoiceStartup'" & sChecked & ">Voice Control<br>" & _
                    "<input type='checkbox' value='1' name='W800Startup'" & sChecked1 & ">Handheld Remote<br>", sMonitorRow, "1", "Left"))
500:            .Add(FormatCell("<input type='checkbox' value='1' name='AWSStartup'" & sChecked5 & ">Current Weather<br>" & _
                    "<input type='checkbox' value='1' name='NWSStartup'" & sChecked4 & ">Forecast Weather<br>", sMonitorRow, "1", "Left"))
                ' Changes for v2.0.0.111 end
510:            .Add("</tr></table>")
520:
            End With
        Catch ex As Exception
540:        hsWritelogEx("dalraTo", "AddStartup", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Writes the supplemental xAP section, and is skipped for BASIC_VERSION and STANDARD_VERSION.
    ''' AcceptXapModeSelections stores each field in the same file this method reads it from:
    ''' xapBSC, xapWritelog, xapWeather and xapVoice in dalraTo.ini, and UID, xapStartHub, port3639
    ''' and XapV13 in branelorXap.ini.
    ''' </summary>
    Public Sub AddXap(ByRef fs As FastString)
        Dim sChecked As String
        Dim sChecked1 As String
        Dim sChecked2 As String
        Dim sChecked3 As String
        Dim sChecked4 As String
        Dim sChecked5 As String
        Dim sChecked6 As String
        Dim sTableRow As String
        ' The default UID is Plugin_XAP_UID when gPrimaryPath is empty, or when rtiBackupMode is
        ' neither rtiNO_BACKUP nor rtiMONITORED_BACKUP; otherwise it is Plugin_XAP_SECONDARY_UID.
        ' The shown UID has its quotes removed.
        Dim sUID As String
        Try
20:         If rtiVersion = BASIC_VERSION Or rtiVersion = STANDARD_VERSION Then
30:             Exit Try
            End If
50:         With fs ' Changes for v2.0.0.111
60:             .Add("<table border='0'>&nbsp;</table><Table width='" & gTableWidth & "' border='5' frame='box'><tr>")
70:             .Add(FormatCell("Supplemental xAP Interface", TABLEHEADER, "3", "Center"))
80:             .Add("</tr><tr>") ' Changes for v2.0.0.111 end
                ' Changes for v2.2.0.2 begin
90:             If rtiBackupMode <> rtiNO_BACKUP And rtiBackupMode <> rtiMONITORED_BACKUP Then
100:                sTableRow = "tablecellmisc"
110:
                Else
120:                sTableRow = TABLEROWODD
130:
                End If
140:            If gPrimaryPath = "" Or (rtiBackupMode <> rtiNO_BACKUP And rtiBackupMode <> rtiMONITORED_BACKUP) Then ' Changes for v2.2.0.37
150:                sUID = Plugin_XAP_UID
160:
                Else
170:                sUID = Plugin_XAP_SECONDARY_UID
180:
                End If
190:            .Add(FormatCell("xAP UID&nbsp;&nbsp;<input type='text' size='10' value='" & Replace(hs.GetIniSetting("Homeseer Devices", "UID", sUID, "branelorXap.ini"), Chr(34), "") & "' name='UID'>", sTableRow, "1", "Left"))
200:            If hs.GetIniSetting("Homeseer Devices", "xapBSC", "", "dalraTo.ini") <> "" Then
210:                sChecked = " checked"
220:
                Else
230:                sChecked = ""
240:
                End If
250:            If hs.GetIniSetting("Homeseer Devices", "xapWritelog", "", "dalraTo.ini") <> "" Then
260:                sChecked2 = " checked"
270:
                Else
280:                sChecked2 = ""
290:
                End If
300:            If hs.GetIniSetting("Homeseer Devices", "xapWeather", "", "dalraTo.ini") <> "" Then
310:                sChecked3 = " checked"
320:
                Else
330:                sChecked3 = ""
340:
                End If
350:            If hs.GetIniSetting("Homeseer Devices", "xapVoice", "", "dalraTo.ini") <> "" Then
360:                sChecked1 = " checked"
370:
                Else
380:                sChecked1 = ""
390:
                End If
400:            If hs.GetIniSetting("Homeseer Devices", "xapStartHub", "", "branelorXap.ini") <> "" Then
410:                sChecked4 = " checked"
420:
                Else
430:                sChecked4 = ""
440:
                End If
450:            If hs.GetIniSetting("Homeseer Devices", "XapV13", "1", "branelorXap.ini") <> "0" Then ' Changes for v2.2.0.3
460:                sChecked6 = " checked"
470:                sChecked5 = ""
480:
                Else
490:                sChecked6 = ""
500:                sChecked5 = " checked" ' Changes for v2.2.0.2
510:
                End If
520:            .Add(FormatCell("<input type='checkbox' value='1' name='xapWritelog'" & sChecked2 & ">Writelog", TABLEROWODD, "1", "Left"))
                ' Changes for v2.0.0.111
530:            .Add(FormatCell("<input type='checkbox' value='1' name='xapBSC'" & sChecked & ">Basic Status and Control", TABLEROWODD, "1", "Left"))
540:            .Add("</tr><tr>")
550:            .Add(FormatCell("<input type='checkbox' value='1' name='xapStartHub'" & sChecked4 & ">Start Hub", sTableRow, "1", "Left"))
560:            .Add(FormatCell("<input type='checkbox' value='1' name='xapVoice'" & sChecked1 & ">Voice", TABLEROWODD, "1", "Left"))
                ' Changes for v2.0.0.111
570:            .Add(FormatCell("<input type='checkbox' value='1' name='xapWeather'" & sChecked3 & ">Weather Input", TABLEROWODD, "1", "Left"))
                ' sChecked and sChecked2 are reused here for port3639. Any stored value other than
                ' "0", including the default "1", checks the value-1 radio.
                .Add("</tr><tr>")
                'Changes for v2.1.0.10 begin
                If hs.GetIniSetting("Homeseer Devices", "port3639", "1", "branelorXap.ini") <> "0" Then
                    sChecked2 = " checked"
                    sChecked = ""
                Else
                    sChecked = " checked"
                    sChecked2 = ""
                End If
                'Changes for v2.1.0.10 end
                .Add(FormatCell("<input type='radio' value='0' name='port3639'" & sChecked & ">&nbsp;A hub exists on this computer that listens on port 3639 and forwards xAP messages<br>" & _
                    "<input type='radio' value='1' name='port3639'" & sChecked2 & ">&nbsp;No other xAP applications exists on this computer so listen on port 3639<br>" & _
                    "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;Note: A change requires restart", TABLEROWODD, "3", "Left")) 'Changes for v2.0.0.111
580:            .Add("</tr><tr>")
                ' Changes for v2.2.0.2 end
590:            .Add(FormatCell("<input type='radio' value='0' name='XapV13'" & sChecked5 & ">xAP V1.2&nbsp;&nbsp;" & _
                    "<input type='radio' value='1' name='XapV13'" & sChecked6 & ">xAP V1.3&nbsp;&nbsp;&nbsp;&nbsp;(Change Requires Restart)", sTableRow, "2", "Left"))
600:            .Add(FormatCell("&nbsp;", TABLEROWODD, "1", "Left"))
610:            .Add("</tr></table>")
620:
            End With
        Catch ex As Exception
640:        hsWritelogEx("dalraTo", "AddXap", ex.Message)
        End Try
    End Sub
    'Changes for v2.2.0.5 begin
    Public Function TouchDefault() As String()
        ' Returns the three default URLs used by AddDisplay: index 0 for the touch left arrow, 1
        ' for the touch right arrow and 2 for the kiosk right arrow. Stand-alone mode uses
        ' root-relative paths, HS3 uses bare names, and otherwise the paths point at dalraTo.asp
        ' with a Page parameter.
        Dim ary(2) As String
        If rtbParentIsStandAlone Then
            ary(0) = "/status"
            ary(1) = "/toucharea"
            ary(2) = "/kioskarea"
        ElseIf HS3 Then
            ary(0) = "status"
            ary(1) = "toucharea"
            ary(2) = "kioskarea"
        Else
            ary(0) = "/dalraTo/dalraTo.asp?Page=sprinkler"
            ary(1) = "/dalraTo/dalraTo.asp?Page=toucharea"
            ary(2) = "/dalraTo/dalraTo.asp?Page=kioskarea"
        End If
        Return ary
    End Function
    'Changes for v2.2.0.5 end
    Public Sub AddDisplay(ByRef fs As FastString)
        ' Writes the browser display options. BASIC_VERSION and STANDARD_VERSION get only hidden
        ' inputs with fixed values, such as TableWidth 625 and StatusRefresh 60, which
        ' AcceptDisplaySelections then stores. sDefaultHS2Header becomes "1" in stand-alone mode
        ' and "0" otherwise, and serves only as the UseFlash default further down.
        Dim sDefaultHS2Header As String
        Try
            ' Changes for v2.0.0.111 begin
20:         If rtiVersion = BASIC_VERSION Or rtiVersion = STANDARD_VERSION Then
30:             fs.Add("<input type='hidden' name='StyleSheet' value='dalraTo/StyleNoBody.css'>")
40:             fs.Add("<input type='hidden' name='iconPixels' value='16'>")
                ' Changes for v2.0.0.39 end Changes for v2.0.0.111 end
50:             fs.Add("<input type='hidden' name='Background' value='#204060'>")
                'Changes for v2.1.0.20 begin
                If rtbParentIsStandAlone Then
60:                 fs.Add("<input type='hidden' name='branelorLogoURL' value='/status'>")
                Else
61:                 fs.Add("<input type='hidden' name='branelorLogoURL' value='/stat'>") ' Changes for v2.1.0.57
                End If
                'Changes for v2.1.0.20 end
70:             fs.Add("<input type='hidden' name='TableWidth' value='625'>")
80:             fs.Add("<input type='hidden' name='GUIColor' value='#000000'>")
90:             fs.Add("<input type='hidden' name='StatusRefresh' value='60'>")
100:            Exit Sub
            End If
110:        With fs
120:            .Add("<table border='0'>&nbsp;</table><Table width='" & gTableWidth & "' border='5' frame='box'><tr>")
130:            .Add(FormatCell("Browser Display Options", TABLEHEADER, "6", "Center")) ' Changes for v2.0.0.120
140:            .Add("</tr><tr>")
150:            fs.Add("</tr><tr>")
160:            fs.Add(FormatCell("Style Sheet&nbsp;<input type='text' size='30' name='StyleSheet' value='" & hs.GetIniSetting("Homeseer Devices", "StyleSheet", GlobalData.styleSheet, "dalraTo.ini") & "'>", TABLEROWODD, "3", "right")) ' Changes for v2.2.0.29
170:            fs.Add(FormatCell("Icon Size&nbsp;<input type='text' size='1' name='iconPixels' value='" & hs.GetIniSetting("Homeseer Devices", "iconPixels", GlobalData.iconPixels, "dalraTo.ini") & "'>&nbsp;pixels", TABLEROWODD, "3", "right"))
180:            fs.Add("</tr><tr>")
                ' Changes for v2.0.0.111
190:            fs.Add(FormatCell("Background Color&nbsp;<input type='text' size='12' name='Background' value='" & hs.GetIniSetting("Homeseer Devices", "Background", GlobalData.bca, "dalraTo.ini") & "'>", TABLEROWODD, "3", "right"))
200:            fs.Add(FormatCell("Content Width&nbsp;<input type='text' size='3' name='TableWidth' value='" & hs.GetIniSetting("Homeseer Devices", "TableWidth", "625", "dalraTo.ini") & "'>&nbsp;pixels", TABLEROWODD, "3", "right"))
210:            .Add("</tr><tr>")
                'Changes for v2.0.0.39
220:            fs.Add(FormatCell("Foreground Color&nbsp;<input type='text' size='12' name='GUIColor' value='" & hs.GetIniSetting("Homeseer Devices", "GUIColor", GlobalData.GUIColor, "dalraTo.ini") & "'>", TABLEROWODD, "3", "right"))
                ' Changes for v2.0.0.111 begin
230:            fs.Add(FormatCell("Refresh&nbsp;<input type='text' size='2' name='StatusRefresh' value='" & Replace(hs.GetIniSetting("Homeseer Devices", "StatusRefresh", "60", "dalraTo.ini"), Chr(34), "") & "'>&nbsp;Secs&nbsp;&nbsp;", TABLEROWODD, "3", "right")) ' Changes for v2.2.0.29
240:            fs.Add("</tr><tr>")
                'Changes for v2.0.0.111 end
250:            fs.Add(FormatCell("Browser Window Width&nbsp;<input type='text' size='3' name='BrowserWidth' value='" & hs.GetIniSetting("Homeseer Devices", "BrowserWidth", "", "dalraTo.ini") & "'>&nbsp;pixels", TABLEROWODD, "3", "right"))
260:            fs.Add(FormatCell("Browser Window Height&nbsp;<input type='text' size='2' name='BrowserHeight' value='" & Replace(hs.GetIniSetting("Homeseer Devices", "BrowserHeight", "", "dalraTo.ini"), Chr(34), "") & "'>&nbsp;pixels", TABLEROWODD, "3", "right"))
270:            fs.Add("</tr><tr>")
280:            fs.Add(FormatCell("Browser Window X&nbsp;<input type='text' size='3' name='BrowserX' value='" & hs.GetIniSetting("Homeseer Devices", "BrowserX", "", "dalraTo.ini") & "'>&nbsp;pixels", TABLEROWODD, "3", "right"))
290:            fs.Add(FormatCell("Browser Window Y&nbsp;<input type='text' size='2' name='BrowserY' value='" & Replace(hs.GetIniSetting("Homeseer Devices", "BrowserY", "", "dalraTo.ini"), Chr(34), "") & "'>&nbsp;pixels", TABLEROWODD, "3", "right"))
                ' Changes for v2.2.0.29 end
300:            .Add("</tr><tr>")
310:            If rtbParentIsStandAlone Then ' Changes for v2.1.0.57
320:                fs.Add(FormatCell("BRANELOR Logo hyperlink URL&nbsp;<input type='text' size='60' name='branelorLogoURL' value='" & Replace(hs.GetIniSetting("Homeseer Devices", "branelorLogoURL", "/status", "dalraTo.ini"), Chr(34), "") & "'>", TABLEROWODD, "6", "right")) ' Changes for v2.1.0.21 
330:                sDefaultHS2Header = "1"
340:
                Else
                    ' Outside stand-alone mode the logo link defaults to 'status' under HS3 and
                    ' '/stat' otherwise; stand-alone mode uses '/status'.
                    Dim sHSLogo As String
                    If HS3 Then
                        sHSLogo = "status"
                    Else
                        sHSLogo = "/stat"
                    End If
350:                fs.Add(FormatCell("Homeseer Logo hyperlink URL&nbsp;<input type='text' size='60' name='branelorLogoURL' value='" & Replace(hs.GetIniSetting("Homeseer Devices", "branelorLogoURL", sHSLogo, "dalraTo.ini"), Chr(34), "") & "'>", TABLEROWODD, "6", "right")) ' Changes for v2.1.0.21
360:                sDefaultHS2Header = "0"
370:
                    'Changes for v2.2.0.5 begin
                End If
                ' TouchDefault supplies the default arguments for TouchLeftURL, TouchRightURL and
                ' KioskRightURL, in index order 0, 1 and 2.
                Dim aryDefault() As String = TouchDefault()
                'Changes for v2.1.0.58 begin
450:            fs.Add("</tr><tr>")
321:            fs.Add(FormatCell("Touch Left Arrow hyperlink URL&nbsp;<input type='text' size='60' name='TouchLeftURL' value='" & Replace(hs.GetIniSetting("Homeseer Devices", "TouchLeftURL", aryDefault(0), "dalraTo.ini"), Chr(34), "") & "'>", TABLEROWODD, "6", "right"))

452:            fs.Add("</tr><tr>")
322:            fs.Add(FormatCell("Touch Right Arrow hyperlink URL&nbsp;<input type='text' size='60' name='TouchRightURL' value='" & Replace(hs.GetIniSetting("Homeseer Devices", "TouchRightURL", aryDefault(1), "dalraTo.ini"), Chr(34), "") & "'>", TABLEROWODD, "6", "right"))
                'Changes for v2.1.0.58 end
453:            fs.Add("</tr><tr>")
323:            fs.Add(FormatCell("Kiosk Right Arrow hyperlink URL&nbsp;<input type='text' size='60' name='KioskRightURL' value='" & Replace(hs.GetIniSetting("Homeseer Devices", "KioskRightURL", aryDefault(2), "dalraTo.ini"), Chr(34), "") & "'>", TABLEROWODD, "6", "right"))
                'Changes for v2.2.0.5 end
                'Changes for v2.1.0.87 begin
451:            fs.Add("</tr><tr>")
                ' The sLabel pair serves three radio groups in turn: PictureLabel, UseFlash and
                ' HS2Headers, each set just before its cell is written. For UseFlash, sLabel0
                ' marks the value-1 radio, the reverse of the other two groups. In stand-alone
                ' mode ZoneLabel is a hidden 0. The HS2Headers radios appear only when not
                ' stand-alone and HS2 or HS3 is set.
                Dim sLabel0, sLabel1, sZoneLabel0, sZoneLabel1 As String
471:            If hs.GetIniSetting("Homeseer Devices", "PictureLabel", "0", "dalraTo.ini") = "1" Then
                    'Changes for v2.1.0.87 end
                    'Changes for v2.1.0.84 begin
481:                sLabel1 = " checked"
491:                sLabel0 = ""
501:
                Else
511:                sLabel0 = " checked"
521:                sLabel1 = ""
531:
                End If
                'Changes for v2.2.0.16 begin
461:            fs.Add(FormatCell("Touch Pages Picture Identification Overlay<br><input type='radio' value='0' name='PictureLabel'" & sLabel0 & ">&nbsp;Include Device Code&nbsp;&nbsp;<input type='radio' value='1' name='PictureLabel'" & sLabel1 & ">&nbsp;Exclude Device Code", TABLEROWODD, "3", "center")) 'Changes for v2.1.0.87 'Changes for v2.1.0.30
                'Changes for v2.2.0.16 end
                'Changes for v2.1.0.84 end
                'Changes for v2.1.0.57 begin
                If rtbParentIsStandAlone Then
571:                fs.Add(FormatCell("&nbsp;<input type='hidden' name='zonelabel' value='0'>", TABLEROWODD, "3", "center"))
                Else
472:                If hs.GetIniSetting("Homeseer Devices", "ZoneLabel", "0", "dalraTo.ini") = "1" Then
482:                    sZoneLabel1 = " checked"
492:                    sZoneLabel0 = ""
502:
                    Else
512:                    sZoneLabel0 = " checked"
522:                    sZoneLabel1 = ""
532:
                    End If
                    'Changes for v2.1.0.29
462:                fs.Add(FormatCell("Zone Number Identification<br><input type='radio' value='0' name='ZoneLabel'" & sZoneLabel0 & ">&nbsp;HS Device Code&nbsp;&nbsp;<input type='radio' value='1' name='ZoneLabel'" & sZoneLabel1 & ">&nbsp;Hardware Relative<br>(Change Requires Restart)", TABLEROWODD, "3", "center"))
                End If
                'Changes for v2.1.0.57 end
454:            fs.Add("</tr><tr>")
                ' Changes for v2.2.0.7 begin
380:            If hs.GetIniSetting("Homeseer Devices", "UseFlash", sDefaultHS2Header, "dalraTo.ini") = "1" Then
390:                sLabel0 = " checked"
400:                sLabel1 = ""
410:
                Else
420:                sLabel1 = " checked"
430:                sLabel0 = ""
440:
                End If
                ' Changes for v2.2.0.7
460:            fs.Add(FormatCell("Popup Annual Trend Chart<br><input type='radio' value='1' name='UseFlash'" & sLabel0 & ">&nbsp;Use Chart&nbsp;&nbsp;<input type='radio' value='0' name='UseFlash'" & sLabel1 & ">&nbsp;Use HTML", TABLEROWODD, "3", "center")) ' Changes for v2.1.0.30
470:            If hs.GetIniSetting("Homeseer Devices", "HS2Headers", "0", "dalraTo.ini") = "1" Then
480:                sLabel1 = " checked"
490:                sLabel0 = ""
500:
                Else
510:                sLabel0 = " checked"
520:                sLabel1 = ""
530:
                End If
540:            If Not rtbParentIsStandAlone And (HS2 = True Or HS3) Then ' Changes for v2.1.0.29
550:                fs.Add(FormatCell("Page Header Formatting<br><input type='radio' value='0' name='HS2Headers'" & sLabel0 & ">&nbsp;Internal&nbsp;&nbsp;<input type='radio' value='1' name='HS2Headers'" & sLabel1 & ">&nbsp;Homeseer", TABLEROWODD, "3", "center")) ' Changes for v2.1.0.13
560:
                Else
570:                fs.Add(FormatCell("&nbsp;", TABLEROWODD, "3", "center"))
580:
                End If
                ' Changes for v2.2.0.7 end
590:            .Add("</tr></table>")
600:
            End With
610:
        Catch ex As Exception
630:        hsWritelogEx("dalraTo", "AddDisplay", ex.Message)
        End Try
    End Sub
    ' Changes for v2.0.0.111 begin
    Public Sub AddCalendar(ByRef fs As FastString)
        ' Writes the calendar popup settings. BASIC_VERSION and STANDARD_VERSION get hidden
        ' CalendarScroll 0 and CalendarDays 60 instead. The Scroll box is ticked whenever the
        ' stored CalendarScroll is non-empty.
        Dim sChecked As String
        Try
20:         If rtiVersion = BASIC_VERSION Or rtiVersion = STANDARD_VERSION Then 'Changes for v2.0.0.39 Added error logging
30:             With fs ' Changes for v2.2.0.6
40:                 .Add("<input type='hidden' value='0' name='CalendarScroll'>")
50:                 .Add("<input type='hidden' name='CalendarDays' value='60'>")
60:
                End With
70:             Exit Sub
            End If
90:         With fs
100:            .Add("<table border='0'>&nbsp;</table><Table width='" & gTableWidth & "' border='5' frame='box'><tr>")
110:            .Add(FormatCell("Popup Calendar Characteristics", TABLEHEADER, "6", "Center"))
120:            .Add("</tr><tr>")
130:            fs.Add(FormatCell("Number of Days in Calendar Popup &nbsp;<input type='text' size='3' name='CalendarDays' value='" & hs.GetIniSetting("Homeseer Devices", "CalendarDays", "60", "dalraTo.ini") & "'>", TABLEROWODD, "3", "right"))
                'Changes for v2.2.0.6 begin
140:            If hs.GetIniSetting("Homeseer Devices", "CalendarScroll", "", "dalraTo.ini") <> "" Then
150:                sChecked = " checked"
160:
                Else
170:                sChecked = ""
180:
                End If
190:            .Add(FormatCell("Scroll Calendar&nbsp;<input type='checkbox' value='1' name='CalendarScroll'" & sChecked & ">", TABLEROWODD, "3", "Center"))
                'Changes for v2.2.0.6 end
200:            .Add("</tr></table>")
210:
            End With
        Catch ex As Exception
230:        hsWritelogEx("dalraTo", "AddCalendar", ex.Message)
        End Try
    End Sub
    ' Changes for v2.0.0.111 end
    'Changes for v2.0.0.75
    Public Sub AddHomeseer(ByRef fs As FastString)
        ' Writes the device, notification and display options, skipped only for BASIC_VERSION.
        ' OthersASP calls it only when not stand-alone. AcceptHomeseerSelections,
        ' AcceptValveProtectDevice and AcceptHomeseerSpecificSelections store its fields.
        Dim sChecked As String
        ' The valve protect device is shown upper-cased with quotes removed, while
        ' AcceptValveProtectDevice stores the posted text as typed.
        Dim sValveProtect As String
        Try
20:         If rtiVersion = BASIC_VERSION Then
30:             Exit Try
            End If
            'Changes for v2.0.0.75 begin
50:         sValveProtect = UCase(Replace(hs.GetIniSetting("Homeseer Devices", "ValveProtectDevice", "", "dalraTo.ini"), Chr(34), ""))
            ' Changes for v2.0.0.111 begin
60:         With fs
70:             .Add("<table border='0'>&nbsp;</table><Table width='" & gTableWidth & "' border='5' frame='box'><tr>")
80:             .Add(FormatCell("Homeseer Setup Options", TABLEHEADER, "3", "Center"))
90:             .Add("</tr><tr>")
100:            .Add(FormatCell("Devices", TABLEHEADER, "3", "Center"))
110:            .Add("</tr><tr>")
                'Changes for v2.0.0.75 end
120:            .Add(FormatCell("Valve Protect Device<br><input type='text' size='6' value='" & sValveProtect & "' name='ValveProtectDevice'>", TABLEROWODD, "1", "Center")) 'Changes for v2.0.4.12
                ' NonX10Alias and UseDeviceValue are ticked only when Val of the stored text is 1.
                ' The log and display flags below are ticked for any non-empty stored value.
                If Val(Replace(hs.GetIniSetting("Homeseer Devices", "NonX10Alias", "0", "dalraTo.ini"), Chr(34), "")) = 1 Then 'Changes for v2.1.0.43 begin
                    sChecked = " checked"
                Else
                    sChecked = ""
                End If
211:            .Add(FormatCell("Allow non-x10 Alias for Remote Control (HS Restart)&nbsp;<input type='checkbox' value='1' name ='NonX10Alias'" & sChecked & ">", TABLEROWODD, "1", "Center"))
                'Changes for v2.1.0.43 end
                If Val(hs.GetIniSetting("Homeseer Devices", "UseDeviceValue", "0", "dalraTo.ini")) = 1 Then 'Changes for v2.1.0.75 begin
                    sChecked = " checked"
                Else
                    sChecked = ""
                End If
212:            .Add(FormatCell("Use 0/1 rather than OFF/ON to Control HS Device&nbsp;<input type='checkbox' value='1' name ='UseDeviceValue'" & sChecked & ">", TABLEROWODD, "1", "Center"))
                'Changes for v2.1.0.75 end
130:            .Add("</tr><tr>")
                'Changes for v2.1.0.68 begin
140:            .Add(FormatCell("Notification Options", TABLEHEADER, "3", "Center"))
150:            .Add("</tr><tr>")
                'Changes for v2.1.0.63 begin
160:            If hs.GetIniSetting("Homeseer Devices", "LogActionToHS", "", "dalraTo.ini") <> "" Then 'Changes for v2.2.0.30 begin
170:                sChecked = " checked"
180:
                Else
190:                sChecked = ""
200:
                End If
210:            .Add(FormatCell("Send All Valve Actions to Homeseer Log&nbsp;<input type='checkbox' name ='LogActionToHS'" & sChecked & ">", TABLEROWODD, "1", "Center")) 'Changes for v2.2.0.30 'Changes for v2.2.0.6
220:            If hs.GetIniSetting("Homeseer Devices", "LogRain8Net", "", "dalraTo.ini") <> "" Then 'Changes for v2.2.0.30 begin
230:                sChecked = " checked"
240:
                Else
250:                sChecked = ""
260:
                End If
270:            .Add(FormatCell("Log Valve Actions&nbsp;<input type='checkbox' name ='LogRain8Net'" & sChecked & ">", TABLEROWODD, "1", "Center")) 'Changes for v2.2.0.30 'Changes for v2.0.0.41
280:            If hs.GetIniSetting("Homeseer Devices", "LogRestrictions", "", "dalraTo.ini") <> "" Then 'Changes for v2.2.0.30 begin
290:                sChecked = " checked"
300:
                Else
310:                sChecked = ""
320:
                End If
330:            .Add(FormatCell("Log Inhibit Reason&nbsp;<input type='checkbox' value='1' name ='LogRestrictions'" & sChecked & ">", TABLEROWODD, "1", "Center")) 'Changes for v2.2.0.30
                'Changes for v2.1.0.63 end
                'Changes for v2.1.0.68 end
                'Changes for v2.1.0.59 begin
340:            .Add("</tr><tr>")
350:            .Add(FormatCell("Display Options", TABLEHEADER, "3", "Center"))
                'Changes for v2.1.0.59 end
360:            .Add("</tr><tr>")
                'Changes for v2.2.0.6 begin
370:            If hs.GetIniSetting("Homeseer Devices", "CompatibilityMode", "", "dalraTo.ini") <> "" Then
380:                sChecked = " checked"
390:
                Else
400:                sChecked = ""
410:
                End If
420:            .Add(FormatCell("Use External Includes<br><input type='checkbox' name ='CompatibilityMode'" & sChecked & ">", TABLEROWODD, "1", "Center"))
430:            If hs.GetIniSetting("Homeseer Devices", "excludeHeaderAndFooter", "", "dalraTo.ini") <> "" Then
440:                sChecked = " checked"
450:
                Else
460:                sChecked = ""
470:
                End If
                ' Changes for v2.1.0.59
480:            .Add(FormatCell("Exclude Header<br><input type='checkbox' name ='excludeHeaderAndFooter'" & sChecked & ">", TABLEROWODD, "1", "Center")) 'Changes for v2.2.0.1
                'Changes for v2.2.0.6 end
490:            .Add(FormatCell("&nbsp;", TABLEROWODD, "1", "Center"))
500:            .Add("</tr></table>")
510:
            End With ' fs
        Catch ex As Exception
530:        hsWritelogEx("dalraTo", "AddHomeseer", ex.Message)
        End Try
    End Sub
    'Changes for v2.0.0.40            
    Public Sub AddDatabase(ByRef fs As FastString)
        ' Writes the database type and connection fields. BASIC_VERSION and STANDARD_VERSION get
        ' hidden copies of the stored UseSQL, Database, SQLSource, SQLUsername and SQLPassword, so
        ' these names are still posted.
        Try
20:         If rtiVersion = BASIC_VERSION Or rtiVersion = STANDARD_VERSION Then
30:             fs.Add("<input type='hidden' name ='UseSQL' value='" & hs.GetIniSetting("Homeseer Devices", "UseSQL", "0", "dalraTo.ini") & "'>")
40:             fs.Add("<input type='hidden' name ='Database' value='" & hs.GetIniSetting("Homeseer Devices", "Database", gDataPath & Slash & "Data" & Slash & "dalraTo" & Slash & "dalraTo.mdb", "dalraTo.ini") & "'>")
41:             fs.Add("<input type='hidden' name ='SQLSource' value='" & hs.GetIniSetting("Homeseer Devices", "SQLSource", "", "dalraTo.ini") & "'>")
42:             fs.Add("<input type='hidden' name ='SQLUsername' value='" & hs.GetIniSetting("Homeseer Devices", "SQLUsername", "", "dalraTo.ini") & "'>")
43:             fs.Add("<input type='hidden' name ='SQLPassword' value='" & hs.GetIniSetting("Homeseer Devices", "SQLPassword", "", "dalraTo.ini") & "'>")
                'Changes for v2.2.0.24
50:             Exit Try
            End If
60:         With fs ' Changes for v2.2.0.2
70:             .Add("<table border='0'>&nbsp;</table><Table width='" & gTableWidth & "' border='5' frame='box'><tr>")
80:             .Add(FormatCell("Database Options", TABLEHEADER, "3", "Center"))
90:             .Add("</tr><tr>")
100:            .Add(FormatCell("Database Path (Access/SQLite) or Database Name (SQL/MySQL)<br><input type='text' size='" & Val(gMaxTextBoxSize) - 15 & "' value='" & Replace(hs.GetIniSetting("Homeseer Devices", "Database", gDataPath & Slash & "Data" & Slash & "dalraTo" & Slash & "dalraTo.mdb", "dalraTo.ini"), Chr(34), "") & "' name='Database'>", TABLEROWODD, "3", "Center")) ' 2.2.0.25 Changes for v2.0.0.111
91:             .Add("</tr><tr>") ' Changes for v2.0.0.111 end
                Dim bSelect0, bSelect1, bSelect2, bSelect3 As String ' Changes for v2.1.0.72
110:
                ' UseSQL selects the radio: "1" for SQL Server, "2" for MySQL, "3" for SQLite.
                ' Anything else, including a missing value, checks Access, which posts 0.
                Dim sSelect As String = hs.GetIniSetting("Homeseer Devices", "UseSQL", "", "dalraTo.ini")
                ' Changes for v2.1.0.72 begin
                Select Case sSelect
                    Case "2"
                        bSelect2 = " checked"
                        bSelect1 = ""
                        bSelect3 = ""
                        bSelect0 = ""
                    Case "1"
                        bSelect1 = " checked"
                        bSelect2 = ""
                        bSelect0 = ""
                        bSelect3 = ""
                        'Changes for v2.2.0.24 begin
                    Case "3"
                        bSelect3 = " checked"
                        bSelect2 = ""
                        bSelect1 = ""
                        bSelect0 = ""
                        'Changes for v2.2.0.24 end
                    Case Else
                        bSelect0 = " checked"
                        bSelect1 = ""
                        bSelect2 = ""
                        bSelect3 = ""
                End Select
                'Changes for v2.1.0.62
                .Add(FormatCell("<input type='radio' name='usesql' value='0' " & bSelect0 & ">&nbsp;Access&nbsp;&nbsp;&nbsp;<input type='radio' name='usesql' value='3' " & bSelect3 & ">&nbsp;SQLite&nbsp;&nbsp;<input type='radio' name='usesql' value='1' " & bSelect1 & ">&nbsp;SQL Server&nbsp;&nbsp;SQL Source&nbsp;<input type='text' size='12' value='" & Replace(hs.GetIniSetting("Homeseer Devices", "SQLSource", "", "dalraTo.ini"), Chr(34), "") & "' name='SQLSource'>&nbsp;&nbsp;&nbsp;" & _
                "<input type='radio' name='usesql' value='2' " & bSelect2 & ">&nbsp;MySQL" & _
                "<br>SQL/MySQL Username&nbsp;<input type='text' size='12' value='" & Replace(hs.GetIniSetting("Homeseer Devices", "SQLUsername", "", "dalraTo.ini"), Chr(34), "") & "' name='SQLUsername'>&nbsp;&nbsp;&nbsp;" & _
                "SQL/MySQL Password&nbsp;<input type='password' size='12' value='" & Replace(hs.GetIniSetting("Homeseer Devices", "SQLPassword", "", "dalraTo.ini"), Chr(34), "") & "' name='SQLPassword'>" & _
                "<br>Note: for SQL Server Integrated Security leave username and password settings blank<br>" & _
                "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;Change in database requires a restart of dalraTo", TABLEROWODD, "3", "Center")) 'Changes for v2.2.0.25
160:            .Add("</tr></table>")
170:
            End With
180:
        Catch ex As Exception
200:        hsWritelogEx("dalraTo", "AddDatabase", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Writes only the valve protect device field, upper-cased with quotes removed. OthersASP calls
    ''' it in stand-alone mode when rtbXapBSC is set, in place of AddHomeseer. It is skipped for
    ''' BASIC_VERSION and STANDARD_VERSION.
    ''' </summary>
    Public Sub AddXapSensors(ByRef fs As FastString)
        Dim sValveProtect As String
        ' sTableWidth holds gMaxTextBoxSize and is used as the input's size attribute.
        Dim sTableWidth As String
        Try
20:         If rtiVersion = BASIC_VERSION Or rtiVersion = STANDARD_VERSION Then 'Changes for v2.0.0.39 Added error logging
30:             Exit Try
            End If
50:         sValveProtect = UCase(Replace(hs.GetIniSetting("Homeseer Devices", "ValveProtectDevice", "", "dalraTo.ini"), Chr(34), ""))
60:         sTableWidth = gMaxTextBoxSize
70:         With fs
80:             .Add("<table border='0'>&nbsp;</table><Table width='" & gTableWidth & "' border='5' frame='box'><tr>")
90:             .Add(FormatCell("External xAP Source Options", TABLEHEADER, "3", "Center"))
100:            .Add("</tr><tr>")
110:            .Add(FormatCell("Valve Protect Device Code<br><input type='text' size='" & sTableWidth & "' value='" & sValveProtect & "' name='ValveProtectDevice'>", TABLEROWODD, "3", "Center"))
120:            .Add("</tr></table>")
130:
            End With
        Catch ex As Exception
150:        hsWritelogEx("dalraTo", "AddXapSensors", ex.Message)
        End Try
    End Sub
    'Changes for v2.0.0.111 begin
    Public Sub AddNotifications(ByRef fs As FastString)
        ' Writes the email notification section, skipped for BASIC_VERSION and STANDARD_VERSION.
        ' In stand-alone mode the address spans 4 of the 6 columns beside the authentication and
        ' SSL boxes, followed by the SMTP, account and POP fields; otherwise only the address is
        ' shown, across all 6 columns. The test button appears when rtbExpertMode or its interview
        ' flag is set.
        Dim sChecked As String
        Dim sColumns As String
        Dim sWidth As String
        Try
20:         If rtiVersion = BASIC_VERSION Or rtiVersion = STANDARD_VERSION Then
30:             Exit Try
            End If
50:         If rtbParentIsStandAlone Then
60:             sColumns = "4"
70:             sWidth = "45"
80:
            Else
90:             sColumns = "6"
100:            sWidth = "75"
110:
            End If
120:        With fs ' Changes for v2.2.0.2
130:            .Add("<table border='0'>&nbsp;</table><Table width='" & gTableWidth & "' border='5' frame='box'><tr>")
140:            .Add(FormatCell("Email Notification", TABLEHEADER, "6", "Center"))
150:            .Add("</tr><tr>")
160:            .Add(FormatCell("Email address to send notifications of major events<br><input type='text' size='" & sWidth & "' value='" & Replace(hs.GetIniSetting("Homeseer Devices", "EmailAddress", "", "dalraTo.ini"), Chr(34), "") & "' name='EmailAddress'>", TABLEROWODD, sColumns, "Left"))
170:            If rtbParentIsStandAlone Then
                    'Changes for v2.0.0.21 begin
260:                If hs.GetIniSetting("Homeseer Devices", "AuthRequired", "", "dalraTo.ini") <> "" Then
270:                    sChecked = " checked"
280:
                    Else
290:                    sChecked = ""
300:
                    End If
                    ' Changes for v2.1.0.58 begin
                    Dim sChecked2 As String
261:                If hs.GetIniSetting("Homeseer Devices", "SSLRequired", "", "dalraTo.ini") <> "" Then
271:                    sChecked2 = " checked"
281:
                    Else
291:                    sChecked2 = ""
301:
                    End If
                    'Changes for v2.0.0.21 end
310:                .Add(FormatCell("Authentication Required&nbsp;<input type='checkbox' name ='AuthRequired'" & sChecked & "><br>" & _
                        "SSL Required&nbsp;<input type='checkbox' name ='SSLRequired'" & sChecked2 & ">", TABLEROWODD, "2", "Center"))
                    ' Changes for v2.1.0.58 end
240:                fs.Add("</tr><tr>")
250:                fs.Add(FormatCell("SMTP Mail Server<br><input type='text' size='45' value='" & Replace(hs.GetIniSetting("Homeseer Devices", "SMTPServer", "", "dalraTo.ini"), Chr(34), "") & "' name='SMTPServer'>", TABLEROWODD, "4", "Left"))
230:                fs.Add(FormatCell("SMTP Port<br><input type='text' name ='SMTPPort' size='4' value='" & hs.GetIniSetting("Homeseer Devices", "SMTPPort", "25", "dalraTo.ini") & "'>", TABLEROWODD, "2", "Center"))
                    'Changes for v2.0.0.111 end
320:                fs.Add("</tr><tr>")
330:                fs.Add(FormatCell("Account Username<br><input type='text' size='45' value='" & Replace(hs.GetIniSetting("Homeseer Devices", "Username", "", "dalraTo.ini"), Chr(34), "") & "' name='Username'>", TABLEROWODD, "4", "left")) ' Changes for v2.2.0.38
340:                fs.Add(FormatCell("Account Password<br><input type='password' size='15' value='" & KeptPassword(hs.GetIniSetting("Homeseer Devices", "Password", "", "dalraTo.ini")) & "' name='Password'>", TABLEROWODD, "2", "center"))
350:                fs.Add("</tr><tr>")
360:                fs.Add(FormatCell("POP Server<br><input type='text' size='45' value='" & Replace(hs.GetIniSetting("Homeseer Devices", "POPServer", "", "dalraTo.ini"), Chr(34), "") & "' name='POPServer'>", TABLEROWODD, "4", "Left")) ' Changes for v2.2.0.22
370:                If hs.GetIniSetting("Homeseer Devices", "POPLogin", "", "dalraTo.ini") <> "" Then 'Changes for v2.2.0.6 begin
380:                    sChecked = " checked"
390:
                    Else
400:                    sChecked = ""
410:
                    End If
420:                fs.Add(FormatCell("<input type='checkbox' name ='POPLogin'" & sChecked & ">&nbsp;Login via POP", TABLEROWODD, "2", "Center")) 'Changes for v2.2.0.6
430:
                End If
440:            fs.Add("</tr>")
                ' Changes for v2.2.0.38 begin
450:            If rtbExpertMode Or ToBoolean(InterviewBoolean("InterviewDone" & 26)) Then
460:                fs.Add("<tr>")
470:                fs.Add(FormatCell("<input type='submit' name ='TestEmail' value='Send a Test Email'>", TABLEROWODD, "6", "Center"))
480:                fs.Add("</tr>")
490:
                    ' Changes for v2.2.0.38 end
                End If
500:            fs.Add("</table>")
510:
            End With ' fs
        Catch ex As Exception
530:        hsWritelogEx("dalraTo", "AddNotifications", ex.Message)
        End Try
    End Sub
    ' Changes for v2.0.0.111 end
    Public Sub AddLogin(ByRef fs As FastString)
        ' Writes the WAN login username and password fields, and only in stand-alone mode.
        ' AcceptOthersChanges calls AcceptLoginSelections under the same condition.
        Try
20:         If Not rtbParentIsStandAlone Then
30:             Exit Try
            End If
50:         With fs ' Changes for v2.2.0.2
60:             .Add("<table border='0'>&nbsp;</table><Table width='" & gTableWidth & "' border='5' frame='box'><tr>")
70:             .Add(FormatCell("Login Username and Password for Internet (WAN) Access", TABLEHEADER, "6", "Center")) ' Changes for v2.0.0.39
80:             .Add("</tr><tr>")
90:             .Add(FormatCell("Login Username&nbsp;<input type='text' size='15' value='" & Replace(hs.GetIniSetting("Homeseer Devices", "LoginUsername", "", "dalraTo.ini"), Chr(34), "") & "' name='LoginUsername'>", TABLEROWODD, "4", "left")) ' Changes for v2.2.0.38 begin
100:            .Add(FormatCell("Login Password&nbsp;<input type='password' size='15' value='" & KeptPassword(hs.GetIniSetting("Homeseer Devices", "LoginPassword", "", "dalraTo.ini")) & "' name='LoginPassword'>", TABLEROWODD, "2", "center")) ' Changes for v2.2.0.38 end
81:             .Add("</tr><tr>")
                ' Changes for v2.2.0.19 begin
101:            .Add(FormatCell("A change in username or password settings requires dalraTo restart before it becomes effective", TABLEROWODD, "6", "center")) ' Changes for v2.2.0.38
110:            .Add("</tr><tr>")
120:            .Add("</table>")
130:
            End With ' fs
        Catch ex As Exception
150:        hsWritelogEx("dalraTo", "AddLogin", ex.Message)
        End Try
    End Sub
    ' Changes for v2.0.0.111 end
    Public Sub AddZipCode(ByRef fs As FastString)
        ' Writes three cells for zipcode, Latitude and Longitude, with 'per zip code' as the
        ' default text for both coordinates. It has no Try and no table wrapper, so the caller
        ' provides the surrounding table and row.
        With fs
            .Add(FormatCell("Zip Code&nbsp;<input type='text' size='5' name='zipcode' value='" & hs.GetIniSetting("Homeseer Devices", "zipcode", "", "dalraTo.ini") & "'>", TABLEROWODD, "2", "Center"))
            .Add(FormatCell("Latitude&nbsp;<input type='text' size='12' name='Latitude' value='" & hs.GetIniSetting("Homeseer Devices", "Latitude", "per zip code", "dalraTo.ini") & "'>", TABLEROWODD, "2", "Center"))
            .Add(FormatCell("Longitude&nbsp;<input type='text' size='12' name='Longitude' value='" & hs.GetIniSetting("Homeseer Devices", "Longitude", "per zip code", "dalraTo.ini") & "'>", TABLEROWODD, "2", "Center"))
        End With
    End Sub
    ''' <summary>
    ''' Processes a settings post. Returns 1 when a single action ran or an error occurred, 2 when a
    ''' configuration change or update needs the wait page, and 0 after every section was saved.
    ''' TestEmail, testmonitor and Refresh each act alone and return 1 before any other setting is
    ''' stored.
    ''' </summary>
    Private Function AcceptOthersChanges(ByVal oRequest) As Int16
        Try
20:         If hsForm(oRequest, "TestEmail") <> "" Then
30:
                ' The test stores EmailAddress and EmailCC first, then sends through SendEmail in
                ' stand-alone mode or through hs.SendEmail otherwise. An empty address sends
                ' nothing but still returns 1.
                Dim sEmail As String = hsForm(oRequest, "EmailAddress")
40:             If sEmail <> "" Then
50:                 hs.SaveIniSetting("Homeseer Devices", "EmailAddress", sEmail, "dalraTo.ini")
60:                 hs.SaveIniSetting("Homeseer Devices", "EmailCC", hsForm(oRequest, "EmailCC"), "dalraTo.ini")
70:                 If rtbParentIsStandAlone Then
80:                     SendEmail(sEmail, sEmail, "dalraTo Email Test", "dalraTo Test Message", Nothing)
90:
                    Else
100:                    hs.SendEmail(sEmail, sEmail, "dalraTo Email Test", "dalraTo Test Message", "")
110:
                    End If
120:
                End If
                AcceptOthersChanges = 1
                Exit Function
            End If
150:        If hsForm(oRequest, "testmonitor") <> "" Then
160:            If gTestMonitor = 0 Then
170:                gTestMonitor = 1
180:
                Else
190:                gTestMonitor = 0
200:
                End If
                ' gTestMonitor toggles: 0 becomes 1, and any other value becomes 0.
                AcceptOthersChanges = 1
                Exit Function
                'Changes for v2.0.0.4 11begin
            ElseIf hsForm(oRequest, "Refresh") <> "" Then
                AvailableVersion()
                AcceptOthersChanges = 1
                Exit Function
                'Changes for v2.0.0.4 11end
            End If
            Dim iRest As Int16
            ' AcceptConfigSelections always runs first. Only its result 0, meaning no
            ' configuration action was in the post, lets the section routines below save the form,
            ' followed by FlushIniCache and ASPIniSync.
            iRest = AcceptConfigSelections(oRequest)
230:        If iRest = 0 Then
240:            AcceptVersion(oRequest)
290:            AcceptHomeseerSelections(oRequest)
300:            AcceptValveProtectDevice(oRequest)
340:            AcceptEmailSelections(oRequest)
310:            If Not rtbParentIsStandAlone Then
320:                AcceptHomeseerSpecificSelections(oRequest)
330:
350:
                End If
360:            If rtbParentIsStandAlone Then
370:                AcceptLoginSelections(oRequest)
380:
                End If
390:            AcceptServerPortSelections(oRequest)
400:            AcceptHelpSelections(oRequest)
420:            AcceptDatabaseSelections(oRequest)
430:            AcceptXapModeSelections(oRequest)
440:            AcceptXapStartup(oRequest) ' Changes for v2.0.0.51
450:            AcceptBackupSelections(oRequest)
460:            AcceptMonitoredActions(oRequest)
470:            AcceptBackupActions(oRequest)
520:            AcceptDisplaySelections(oRequest)
                'Changes for v2.0.0.111 end
580:            hs.FlushIniCache()
590:            ASPInit.ASPIniSync()
            ElseIf iRest = 2 Then
                ' After a result of 2 in non-stand-alone mode, HS2 tries the plugin names
                ' dalraToP, dalraToS and dalraToB in that order. It calls
                ' RegisterCallback(callback) on the first one that does not throw, then stops.
                ' Under HS3, oHS.RestartPlugin is called instead.
                If Not rtbParentIsStandAlone Then
                    If HS2 Then
                        Dim aryPlugin() As String = Split("dalraToP,dalraToS,dalraToB", ",")
                        For id As Int32 = 0 To aryPlugin.Length - 1
                            Try
                                Dim objReturn As Object = oHS.Plugin(aryPlugin(id))
                                objReturn.RegisterCallback(callback)
                                Exit For
                            Catch ex As Exception
                            End Try
                        Next
                    ElseIf HS3 Then
                        oHS.RestartPlugin()
                    End If
                End If
600:
            End If
            'Changes for v2.0.0.4-11
            AcceptOthersChanges = iRest
        Catch ex As Exception
620:        hsWritelogEx("dalraTo", "AcceptOtherChanges", ex.Message)
            ' Any exception yields 1, so the settings page is rendered rather than the wait page.
            AcceptOthersChanges = 1
        End Try
    End Function
    ' Changes for v2.1.0.22 begin
    Private Function MoveRemoteIni(ByVal sPath As String, ByVal sName As String, ByVal sDestinationPath As String) As String
        ' Moves an uploaded file from HTML\Cache into sDestinationPath as <base>.ini, then deletes
        ' the cached copy. Returns the base name without extension, or "" when sPath is empty or
        ' the cached file is missing. The return value is set before the copy, so a copy failure
        ' still returns the name after logging.
        Dim iPos As Int32
        MoveRemoteIni = ""
        Try
20:         If sPath = "" Then
                Exit Try
            End If
            ' Only an upload saved in the cache folder is moved, under its own file name.
            sPath = gDataPath & Slash & "HTML" & Slash & "Cache" & Slash & System.IO.Path.GetFileName(sPath)
            sName = System.IO.Path.GetFileName(sName)
50:         If System.IO.File.Exists(sPath) Then ' Changes for v2.0.0.111
                iPos = InStrRev(sPath, Slash)
                ' A path without Slash falls back to the last ':'. With neither character present,
                ' the move is abandoned and "" is returned.
                If iPos = 0 Then ' Changes for v2.1.0.56
                    iPos = InStrRev(sPath, ":")
                    If iPos = 0 Then
                        Exit Try
                    End If
                End If
60:             If sName = "" Then ' Changes for v2.0.0.111
70:                 MoveRemoteIni = sPath.Substring(iPos)
80:                 iPos = InStr(MoveRemoteIni, ".")
90:                 If iPos > 0 Then
100:                    MoveRemoteIni = MoveRemoteIni.Substring(0, iPos - 1)
110:
                    End If
                    ' Changes for v2.0.0.111 begin
120:
                Else
130:                MoveRemoteIni = sName
                    ' With no name given, the base is the cached file name cut at its first '.',
                    ' so a.b.ini gives a. A given name is cut at its last '.', so my.conf.ini
                    ' gives my.conf.
                    iPos = InStrRev(sName, ".")
                    If iPos > 0 Then MoveRemoteIni = MoveRemoteIni.Substring(0, iPos - 1)
140:
                End If
                Dim sDestination As String = sDestinationPath & Slash & MoveRemoteIni & ".ini"
                ' An existing destination is deleted first because File.Copy without overwrite
                ' would throw. The copy followed by the delete acts as a move out of the cache.
                If System.IO.File.Exists(sDestination) Then System.IO.File.Delete(sDestination) ' Changes for v2.1.0.49
                ' Changes for v2.0.0.111 end
                System.IO.File.Copy(sPath, sDestination)
                System.IO.File.Delete(sPath)
200:
            End If
        Catch ex As Exception
220:        hsWritelogEx("dalraTo", "MoveRemoteIni", ex.Message)
        End Try
    End Function
    ' Changes for v2.1.0.22 end
    Public Function AcceptConfigSelections(ByVal oRequest) As Int16
        ' Handles every configuration action in a post. Returns 2 when the wait page is needed, 1
        ' when an action was handled or failed, and 0 when the post held no action. DeleteDLL
        ' checkboxes are processed first on every call; after that, only the first of restart,
        ' LoadConfig, IniUpload, SaveConfig, RestoreConfig and RestoreBackup present in the post
        ' is acted on.
        Try
            Dim sDelete As String
            Dim sDeleteVersion As String
            Dim i As Int16
            ' Changes for v2.0.0.111 end
            i = 0
            ' Reads DeleteDLL0 to DeleteDLL(iBackupCount - 1), so with iBackupCount 0 the loop
            ' does not run. Each value is cut to a bare file name and deleted from Backup if it
            ' exists there.
            Do While i <= iBackupCount - 1
                sDeleteVersion = "DeleteDLL" & i
                sDelete = System.IO.Path.GetFileName(hsForm(oRequest, sDeleteVersion))
                If sDelete <> "" Then
                    If System.IO.File.Exists(gDataPath & Slash & "Backup" & Slash & sDelete) Then
                        System.IO.File.Delete(gDataPath & Slash & "Backup" & Slash & sDelete)
                    End If
                End If
                i += 1
            Loop
            Dim sRestart As String
            sRestart = hsForm(oRequest, "restart")
            If sRestart <> "" Then
                ' A restart value starting with http: comes from the web row of UpdateVersion. Any
                ' other value names a file in the Backup folder.
                If sRestart.Substring(0, 5).ToLower = "http:" Then
                    Try
                        ' Only the update address that the version check offers is downloaded.
                        If InStr(Replace(hs.DeviceString(rtsHouseCode & 94), " ", ""), "=" & sRestart & ">") = 0 Then Throw New Exception("not the offered update")
                        ' The test above requires '=' & sRestart & '>' in the space-stripped
                        ' device text, the same shape UpdateVersion extracts the address from.
                        ' When it is missing, the thrown exception is logged by the Catch below,
                        ' and no download happens.
                        Dim VersionURL As String = sRestart
                        Dim objByteArray As Byte()
                        Using objWebClient As New System.Net.WebClient()
                            objByteArray = objWebClient.DownloadData(VersionURL)
                            objWebClient.Dispose()
                        End Using
                        If System.IO.File.Exists(gDataPath & Slash & "~update") Then System.IO.File.Delete(gDataPath & Slash & "~update")
                        ' The downloaded bytes are written to ~update under gDataPath, after any
                        ' earlier ~update has been removed.
                        Dim objFileStream As New System.IO.FileStream(gDataPath & Slash & "~update", System.IO.FileMode.Create)
                        objFileStream.Write(objByteArray, 0, objByteArray.Length)
                        objFileStream.Close()
                        objByteArray = Nothing
                        Try
                            Dim sDownloadVersion As String = FileVersionInfo.GetVersionInfo(gDataPath & Slash & "~update").FileVersion
                            ' The file is kept, and rtbRestart set, only when its FileVersion
                            ' starts with "2.". Any other version, or a file whose version cannot
                            ' be read, is deleted and logged.
                            If sDownloadVersion.Substring(0, 2) = "2." Then
                                rtbRestart = True
                            Else
                                If System.IO.File.Exists(gDataPath & Slash & "~update") Then System.IO.File.Delete(gDataPath & Slash & "~update")
                                Common.hsWritelog("dalraTo", "Update Version " & sRestart & " does not have valid version information " & sDownloadVersion & " after web download")
                            End If
                        Catch ex As Exception
                            If System.IO.File.Exists(gDataPath & Slash & "~update") Then System.IO.File.Delete(gDataPath & Slash & "~update")
                            hsWritelogEx("dalraTo", "Update Version " & sRestart & " does not have valid version information after web download", ex.Message)
                        End Try
                    Catch ex As Exception
                        hsWritelogEx("dalraTo", "Update Version " & sRestart & " download", ex.Message)
                        If System.IO.File.Exists(gDataPath & Slash & "~update") Then System.IO.File.Delete(gDataPath & Slash & "~update")
                    End Try
                Else
                    Try
                        If System.IO.File.Exists(gDataPath & Slash & "~update") Then System.IO.File.Delete(gDataPath & Slash & "~update")
                        sRestart = System.IO.Path.GetFileName(sRestart)
                        If System.IO.File.Exists(gDataPath & Slash & "Backup" & Slash & sRestart) Then
                            ' A backup restore removes any old ~update, copies Backup\<name> to
                            ' ~update and sets rtbRestart. A missing backup file is only logged.
                            System.IO.File.Copy(gDataPath & Slash & "Backup" & Slash & sRestart, gDataPath & Slash & "~update")
                            rtbRestart = True
                        Else
                            Common.hsWritelog("dalraTo", "Backup Version " & sRestart & " could not be found to perform update")
                        End If
                    Catch ex As Exception
                        Common.hsWritelogEx("dalraTo", "Backup Version " & sRestart & " was not restored because ", ex.Message)
                    End Try
                End If
                ' Both update paths return 2 whether or not the download or copy succeeded, so the
                ' browser is sent the wait page in either case.
                AcceptConfigSelections = 2
                Exit Function
            End If
            ' Changes for v2.1.0.22 end
            Dim sLoadConfig As String
            Dim sSaveConfig As String
            Dim sSourceUpload As String
            Dim sFile As String
            Dim sFileLast As String
30:         sLoadConfig = System.IO.Path.GetFileName(Trim(hsForm(oRequest, "LoadConfig")))
40:         sSaveConfig = hsForm(oRequest, "SaveConfig")
            ' IniUpload is split on commas: element 0 is the uploaded file's path, reduced to its
            ' name in the cache, and element 1 the client's file name. A value without a comma is
            ' ignored, and 1 is returned.
            sSourceUpload = hsForm(oRequest, "IniUpload")
50:         If sLoadConfig <> "" Then
60:             If LoadAlternateIni(sLoadConfig) Then
                    AcceptConfigSelections = 2
                Else
                    AcceptConfigSelections = 1
                End If
            ElseIf sSourceUpload <> "" Then
100:            hs.FlushIniCache()
                Dim newStrSeparators() As String
                newStrSeparators = Split(sSourceUpload, ",")
                If newStrSeparators.Length - 1 > 0 Then
                    ' Uploaded names containing 'interview' or 'network' in any case are moved
                    ' into Config and not loaded, returning 1. Any other upload goes to
                    ' Config\Alternate and is loaded at once, giving 2 on success.
                    If InStr(newStrSeparators(1), "interview", vbTextCompare) > 0 Or InStr(newStrSeparators(1), "network", vbTextCompare) > 0 Then ' Changes for v2.1.0.83
                        MoveRemoteIni(newStrSeparators(0), newStrSeparators(1), gDataPath & Slash & "Config")
                        AcceptConfigSelections = 1
                    Else
                        'Changes for v2.0.0.39 Added error logging
                        If LoadAlternateIni(MoveRemoteIni(newStrSeparators(0), newStrSeparators(1), gDataPath & Slash & "Config" & Slash & "Alternate")) Then
                            AcceptConfigSelections = 2
                        Else
                            AcceptConfigSelections = 1
                        End If
                    End If
                Else
                    AcceptConfigSelections = 1
                End If
            ElseIf sSaveConfig <> "" Then
80:             sSaveConfig = System.IO.Path.GetFileName(Trim(hsForm(oRequest, "ConfigName")))
90:             If sSaveConfig <> "" Then
101:                hs.FlushIniCache()
                    ' Save Configuration copies the live dalraTo.ini to
                    ' Config\Alternate\<ConfigName>.ini, replacing a file of that name, and
                    ' records the name as ConfigFolder. An empty ConfigName does nothing except
                    ' return 1.
                    Dim sFileSource As String
                    'Changes for v2.0.0.39 end
111:                sFileSource = gDataPath & Slash & "Config" & Slash & "Alternate" & Slash & sSaveConfig & ".ini"
120:                sFile = gDataPath & Slash & "Config" & Slash & "dalraTo.ini"
130:                If System.IO.File.Exists(sFile) Then
140:                    If System.IO.File.Exists(sFileSource) Then
150:                        System.IO.File.Delete(sFileSource)
160:
                        End If
170:                    System.IO.File.Copy(sFile, sFileSource)
180:
                    End If
190:                hs.SaveIniSetting("Homeseer Devices", "ConfigFolder", sSaveConfig, "dalraTo.ini")
201:                AcceptConfigSelections = 1
                Else
                    AcceptConfigSelections = 1
                End If
                'Changes for v2.2.0.7 end
            ElseIf hsForm(oRequest, "RestoreConfig") <> "" Then
230:            hs.FlushIniCache()
240:            sFileLast = gDataPath & Slash & "Config" & Slash & "dalraTo_Last.ini"
250:            sFile = gDataPath & Slash & "Config" & Slash & "dalraTo.ini"
260:            If System.IO.File.Exists(sFileLast) Then
270:                CloseAllPorts()
280:
290:
300:
310:                hs.ReplaceIniFile(sFile, sFileLast)
320:                hs.ReLoadIniFile("dalraTo.ini")
                    ' RestoreConfig puts dalraTo_Last.ini, written by LoadAlternateIni just before
                    ' its last load, back in place of dalraTo.ini. Ports are closed before the
                    ' swap; xAP is shut down and InitHW2(0) runs after the reload.
                    If Not oxAP Is Nothing Then
                        oxAP.ShutdownXAP()
                        oxAP = Nothing
                    End If
                    gXAPReady = False
                    gXapAttempted = False
330:                Common.InitHW2(0)
340:                AcceptConfigSelections = 2
                Else
                    AcceptConfigSelections = 1
                End If
            ElseIf hsForm(oRequest, "RestoreBackup") <> "" Then
                ' Changes for v2.1.0.48 begin
370:            sFileLast = gDataPath & Slash & "Config" & Slash & System.IO.Path.GetFileName(hsForm(oRequest, "RestoreBackup"))
380:            sFile = gDataPath & Slash & "Config" & Slash & "dalraTo.ini"
390:            If System.IO.File.Exists(sFileLast) Then
400:                CloseAllPorts()
410:
420:
430:                hs.ReplaceIniFile(sFile, sFileLast)
440:
                    ' Changes for v2.1.0.48 end
450:                hs.ReLoadIniFile("dalraTo.ini")
                    ' RestoreBackup follows the same steps with the Config file chosen from
                    ' AddConfig's backup list, but it clears oxAP without calling ShutdownXAP.
                    oxAP = Nothing
                    gXAPReady = False
                    gXapAttempted = False
460:                Common.InitHW2(0)
470:                AcceptConfigSelections = 2
                Else
                    AcceptConfigSelections = 1
                End If
            Else
                ' 0 tells AcceptOthersChanges to go on and save all the other sections.
                AcceptConfigSelections = 0
            End If
        Catch ex As Exception
510:        hsWritelogEx("dalraTo", "AcceptConfigSelections", ex.Message)
            AcceptConfigSelections = 1
        End Try
    End Function
    ''' <summary>
    ''' Makes Config\Alternate\&lt;sLoadFolder&gt;.ini the live dalraTo.ini and reinitialises.
    ''' Returns False when that file does not exist or any step throws.
    ''' </summary>
    Public Function LoadAlternateIni(ByVal sLoadFolder As String) As Boolean
        'Changes for v2.0.0.39 Added error logging
        Try
30:
            Dim sFileSource As String = gDataPath & Slash & "Config" & Slash & "Alternate" & Slash & sLoadFolder & ".ini"
40:         If System.IO.File.Exists(sFileSource) Then
50:             CloseAllPorts()
60:             hs.FlushIniCache()
70:
                ' The current dalraTo.ini is first copied to dalraTo_Last.ini, replacing any older
                ' one; RestoreConfig and AddConfig's restore button depend on that copy. Without a
                ' current dalraTo.ini nothing is copied or replaced, and only the reload below
                ' runs.
                Dim sLastFileSource As String = gDataPath & Slash & "Config" & Slash & "dalraTo_Last.ini"
80:
                Dim sCurrentIniSource As String = gDataPath & Slash & "Config" & Slash & "dalraTo.ini"
90:             If System.IO.File.Exists(sLastFileSource) Then
100:                System.IO.File.Delete(sLastFileSource)
110:
                End If
120:            If System.IO.File.Exists(sCurrentIniSource) Then
130:                System.IO.File.Copy(sCurrentIniSource, sLastFileSource)
131:                hs.ReplaceIniFile(sCurrentIniSource, sFileSource)
160:
                End If
170:            hs.ReLoadIniFile("dalraTo.ini")
180:            hs.SaveIniSetting("Homeseer Devices", "ConfigFolder", sLoadFolder, "dalraTo.ini")
190:            hs.FlushIniCache()
200:            If rtiVersion <> Val(hs.GetIniSetting("Homeseer Devices", "Version", rtiVersion, "dalraTo.ini")) Then
210:                oMe.RegisterCallback2()
220:
                End If
                ' If the reloaded Version differs from rtiVersion, RegisterCallback2 has run just
                ' above. The xAP globals are then cleared and InitHW2(0) runs after the new
                ' settings are loaded.
                oxAP = Nothing
                gXAPReady = False
                gXapAttempted = False
230:            Common.InitHW2(0)
                ' Changes for v2.0.0.111 end
240:            Return True
            Else
                Return False
            End If
        Catch ex As Exception
270:        hsWritelogEx("dalraTo", "LoadAlternateIni", ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Stores the display fields as posted, without checks. StatusRefresh and branelorLogoURL are
    ''' wrapped in double quotes, which AddDisplay strips again with Replace when showing them.
    ''' </summary>
    Public Sub AcceptDisplaySelections(ByVal oRequest)
        hs.SaveIniSetting("Homeseer Devices", "iconPixels", hsForm(oRequest, "iconPixels"), "dalraTo.ini")
        hs.SaveIniSetting("Homeseer Devices", "StatusRefresh", Chr(34) & hsForm(oRequest, "StatusRefresh") & Chr(34), "dalraTo.ini") 'Changes for v2.0.0.112
        hs.SaveIniSetting("Homeseer Devices", "BrowserX", hsForm(oRequest, "BrowserX"), "dalraTo.ini")
        hs.SaveIniSetting("Homeseer Devices", "BrowserY", hsForm(oRequest, "BrowserY"), "dalraTo.ini")
        hs.SaveIniSetting("Homeseer Devices", "branelorLogoURL", Chr(34) & hsForm(oRequest, "branelorLogoURL") & Chr(34), "dalraTo.ini") ' Changes for v2.1.0.21
        hs.SaveIniSetting("Homeseer Devices", "BrowserWidth", hsForm(oRequest, "BrowserWidth"), "dalraTo.ini")
        hs.SaveIniSetting("Homeseer Devices", "BrowserHeight", hsForm(oRequest, "BrowserHeight"), "dalraTo.ini")
        hs.SaveIniSetting("Homeseer Devices", "GUIColor", hsForm(oRequest, "GUIColor"), "dalraTo.ini") 'Changes for v2.2.0.24
        hs.SaveIniSetting("Homeseer Devices", "TableWidth", hsForm(oRequest, "TableWidth"), "dalraTo.ini")
        hs.SaveIniSetting("Homeseer Devices", "Background", hsForm(oRequest, "Background"), "dalraTo.ini")
        hs.SaveIniSetting("Homeseer Devices", "StyleSheet", hsForm(oRequest, "StyleSheet"), "dalraTo.ini")
        hs.SaveIniSetting("Homeseer Devices", "CalendarDays", hsForm(oRequest, "CalendarDays"), "dalraTo.ini")
        hs.SaveIniSetting("Homeseer Devices", "CalendarScroll", hsForm(oRequest, "CalendarScroll"), "dalraTo.ini") ' Changes for v2.2.0.6
        hs.SaveIniSetting("Homeseer Devices", "HS2Headers", hsForm(oRequest, "HS2Headers"), "dalraTo.ini")
        hs.SaveIniSetting("Homeseer Devices", "UseFlash", hsForm(oRequest, "UseFlash"), "dalraTo.ini")
        hs.SaveIniSetting("Homeseer Devices", "TouchLeftURL", hsForm(oRequest, "TouchLeftURL"), "dalraTo.ini")
        hs.SaveIniSetting("Homeseer Devices", "TouchRightURL", hsForm(oRequest, "TouchRightURL"), "dalraTo.ini")
        hs.SaveIniSetting("Homeseer Devices", "KioskRightURL", hsForm(oRequest, "KioskRightURL"), "dalraTo.ini")
        hs.SaveIniSetting("Homeseer Devices", "ZoneLabel", hsForm(oRequest, "ZoneLabel"), "dalraTo.ini")
    End Sub
    ''' <summary>
    ''' BackupMode goes to branelorXap.ini, where AddRedundancy reads it; SelfMonitoring and
    ''' DailyRestart go to dalraTo.ini.
    ''' </summary>
    Public Sub AcceptBackupSelections(ByVal oRequest)
        hs.SaveIniSetting("Homeseer Devices", "BackupMode", hsForm(oRequest, "BackupMode"), "branelorXap.ini")
        hs.SaveIniSetting("Homeseer Devices", "SelfMonitoring", hsForm(oRequest, "SelfMonitoring"), "dalraTo.ini")
        hs.SaveIniSetting("Homeseer Devices", "DailyRestart", hsForm(oRequest, "DailyRestart"), "dalraTo.ini")
    End Sub
    ''' <summary>
    ''' Each key is written to the file that AddXap reads it from, so an unticked box is stored as
    ''' whatever hsForm returns for it.
    ''' </summary>
    Public Sub AcceptXapModeSelections(ByVal oRequest)
        hs.SaveIniSetting("Homeseer Devices", "xapBSC", hsForm(oRequest, "xapBSC"), "dalraTo.ini")
        hs.SaveIniSetting("Homeseer Devices", "xapWritelog", hsForm(oRequest, "xapWritelog"), "dalraTo.ini") 'Changes for v2.0.0.111
        hs.SaveIniSetting("Homeseer Devices", "xapWeather", hsForm(oRequest, "xapWeather"), "dalraTo.ini")
        hs.SaveIniSetting("Homeseer Devices", "xapVoice", hsForm(oRequest, "xapVoice"), "dalraTo.ini") 'Changes for v2.0.0.111
        hs.SaveIniSetting("Homeseer Devices", "XapV13", hsForm(oRequest, "XapV13"), "branelorXap.ini") ' Changes for v2.2.0.2
        hs.SaveIniSetting("Homeseer Devices", "port3639", hsForm(oRequest, "port3639"), "branelorXap.ini") 'Changes for v2.1.0.10
        hs.SaveIniSetting("Homeseer Devices", "xapStartHub", hsForm(oRequest, "xapStartHub"), "branelorXap.ini")
        hs.SaveIniSetting("Homeseer Devices", "UID", hsForm(oRequest, "UID"), "branelorXap.ini")
    End Sub
    ' Changes for v2.0.0.51 begin
    Public Sub AcceptXapStartup(ByVal oRequest)
        ' All six startup flags go to branelorXap.ini, and AddStartup treats any non-empty stored
        ' value as ticked.
        hs.SaveIniSetting("Homeseer Devices", "VoiceStartup", hsForm(oRequest, "VoiceStartup"), "branelorXap.ini")
        hs.SaveIniSetting("Homeseer Devices", "CM11AStartup", hsForm(oRequest, "CM11AStartup"), "branelorXap.ini")
        hs.SaveIniSetting("Homeseer Devices", "CM17AStartup", hsForm(oRequest, "CM17AStartup"), "branelorXap.ini")
        hs.SaveIniSetting("Homeseer Devices", "NWSStartup", hsForm(oRequest, "NWSStartup"), "branelorXap.ini")
        hs.SaveIniSetting("Homeseer Devices", "AWSStartup", hsForm(oRequest, "AWSStartup"), "branelorXap.ini")
        hs.SaveIniSetting("Homeseer Devices", "W800Startup", hsForm(oRequest, "W800Startup"), "branelorXap.ini")
    End Sub
    Public Sub AcceptBackupActions(ByVal oRequest)
        hs.SaveIniSetting("Homeseer Devices", "PrimaryPath", hsForm(oRequest, "PrimaryPath"), "branelorXap.ini")
    End Sub
    Public Sub AcceptMonitoredActions(ByVal oRequest)
        hs.SaveIniSetting("Homeseer Devices", "RedundancyTimeout", hsForm(oRequest, "RedundancyTimeout"), "branelorXap.ini")
        hs.SaveIniSetting("Homeseer Devices", "MonitorAction", hsForm(oRequest, "MonitorAction"), "branelorXap.ini")
    End Sub
    'Changes for v2.0.0.40
    Public Sub AcceptDatabaseSelections(ByVal oRequest)
        ' Saves the database settings only when the name fits the chosen type. Otherwise one
        ' message is logged and nothing at all is stored, including the type.
        Dim sUseSQL As String = hsForm(oRequest, "UseSQL")
        Dim sDatabase As String = hsForm(oRequest, "Database")
        ' expected and sqliteExpected are case-insensitive 1-based positions of .mdb and .db, 0
        ' when absent. Because .mdb does not contain .db, an Access name does not trip the SQLite
        ' test.
        Dim expected As Integer = InStr(1, sDatabase, ".mdb", vbTextCompare)
        Dim sqliteExpected As Integer = InStr(1, sDatabase, ".db", vbTextCompare)
        'Changes for v2.2.0.25
        If sUseSQL = "3" And sqliteExpected = 0 Then ' Changes for v2.2.0.28
            ' The checks run in order, and only the first failing one is logged. For example,
            ' UseSQL "0" with an empty name logs the Access message, not 'No Database name
            ' entered'. UseSQL "1" with MyDb passes and is saved, while UseSQL "2" with data.db is
            ' refused.
            hsWritelog("dalraTo", "Database name for SQLite must be of file type .db")
        ElseIf (sUseSQL = "1" Or sUseSQL = "2") And (sqliteExpected <> 0 Or expected <> 0) Then ' Changes for v2.2.0.28
            hsWritelog("dalraTo", "Database name cannot be .mdb file for MySQL or SQL Server")
        ElseIf sUseSQL = "0" And expected = 0 Then ' Changes for v2.2.0.28
            hsWritelog("dalraTo", "Database name for Access must be of file type .mdb")
        ElseIf sDatabase = "" Then
            hsWritelog("dalraTo", "No Database name entered")
        Else
            hs.SaveIniSetting("Homeseer Devices", "UseSQL", sUseSQL, "dalraTo.ini")
            hs.SaveIniSetting("Homeseer Devices", "SQLSource", hsForm(oRequest, "SQLSource"), "dalraTo.ini")
            hs.SaveIniSetting("Homeseer Devices", "Database", sDatabase, "dalraTo.ini")
            hs.SaveIniSetting("Homeseer Devices", "SQLPassword", hsForm(oRequest, "SQLPassword"), "dalraTo.ini")
            hs.SaveIniSetting("Homeseer Devices", "SQLUsername", hsForm(oRequest, "SQLUsername"), "dalraTo.ini")
        End If
    End Sub
    ''' <summary>
    ''' Every value goes through Val, so an empty or non-numeric entry is stored as 0. For example,
    ''' a maxdebugsize of 'abc' is stored as 0.
    ''' </summary>
    Public Sub AcceptHelpSelections(ByVal oRequest)
        hs.SaveIniSetting("Homeseer Devices", "LogicDebug", Val(hsForm(oRequest, "LogicDebug")), "dalraTo.ini")
        'Changes for v2.1.0.80 begin
        hs.SaveIniSetting("Homeseer Devices", "HeaderHelp", Val(hsForm(oRequest, "HeaderHelp")), "dalraTo.ini")
        'Changes for v2.1.0.80 end
        'Changes for v2.1.0.38 begin
        hs.SaveIniSetting("Homeseer Devices", "ExpertMode", Val(hsForm(oRequest, "ExpertMode")), "dalraTo.ini")
        hs.SaveIniSetting("Homeseer Devices", "maxdebugsize", Val(hsForm(oRequest, "maxdebugsize")), "dalraTo.ini")
        'Changes for v2.1.0.38 end
    End Sub
    ''' <summary>
    ''' TCPServerOption is saved here even in stand-alone mode, where AddServerPort writes no radios
    ''' for it.
    ''' </summary>
    Public Sub AcceptHomeseerSelections(ByVal oRequest)
        hs.SaveIniSetting("Homeseer Devices", "LogRain8Net", hsForm(oRequest, "LogRain8Net"), "dalraTo.ini")
        hs.SaveIniSetting("Homeseer Devices", "TCPServerOption", hsForm(oRequest, "TCPServerOption"), "dalraTo.ini") ' Changes for v2.1.0.59
        hs.SaveIniSetting("Homeseer Devices", "LogActionToHS", hsForm(oRequest, "LogActionToHS"), "dalraTo.ini") 'Changes for v2.2.0.6
        hs.SaveIniSetting("Homeseer Devices", "NonX10Alias", hsForm(oRequest, "NonX10Alias"), "dalraTo.ini") ' Changes for v2.1.0.43
        hs.SaveIniSetting("Homeseer Devices", "UseDeviceValue", hsForm(oRequest, "UseDeviceValue"), "dalraTo.ini")
    End Sub
    ' Changes for v2.1.0.75 end
    Public Sub AcceptValveProtectDevice(ByVal oRequest)
        hs.SaveIniSetting("Homeseer Devices", "ValveProtectDevice", hsForm(oRequest, "ValveProtectDevice"), "dalraTo.ini")
    End Sub
    ''' <summary>
    ''' Called only when not stand-alone, which matches AddHomeseer being rendered only then.
    ''' </summary>
    Public Sub AcceptHomeseerSpecificSelections(ByVal oRequest)
        hs.SaveIniSetting("Homeseer Devices", "LogRestrictions", hsForm(oRequest, "LogRestrictions"), "dalraTo.ini") 'Changes for v2.2.0.6
        hs.SaveIniSetting("Homeseer Devices", "CompatibilityMode", hsForm(oRequest, "CompatibilityMode"), "dalraTo.ini") 'Changes for v2.2.0.6
        hs.SaveIniSetting("Homeseer Devices", "excludeHeaderAndFooter", hsForm(oRequest, "excludeHeaderAndFooter"), "dalraTo.ini") 'Changes for v2.2.0.6
    End Sub
    Public Sub AcceptServerPortSelections(ByVal oRequest)
        hs.SaveIniSetting("Homeseer Devices", "ServerPort", hsForm(oRequest, "ServerPort"), "dalraTo.ini")
        hs.SaveIniSetting("Homeseer Devices", "CFPort", hsForm(oRequest, "CFPort"), "dalraTo.ini")
        hs.SaveIniSetting("Homeseer Devices", "CFDomain", hsForm(oRequest, "CFDomain"), "dalraTo.ini")
    End Sub
    ''' <summary>
    ''' DurationFactor is clamped by its Val to -22..22: "30" is stored as "22" and "-40" as "-22".
    ''' Text whose Val lies in range, such as "5" or "abc" (Val 0), is stored unchanged.
    ''' </summary>
    Public Sub AcceptDurationAdjustmentSelections(ByVal oRequest)
        Dim sAdjust As String
        sAdjust = hsForm(oRequest, "DurationFactor")
        If Val(sAdjust) < -22 Then
            sAdjust = "-22"
        ElseIf Val(sAdjust) > 22 Then
            sAdjust = "22"
        End If
        hs.SaveIniSetting("Homeseer Devices", "DurationFactor", sAdjust, "dalraTo.ini")
        ' SeasonalAverageAction is kept only in the module-level variable, not in the ini file.
        sSeasonalAverageAction = hsForm(oRequest, "SeasonalAverageAction")
    End Sub
    ''' <summary>
    ''' EmailAddress is always stored. The SMTP, authentication, POP, account and CC keys are stored
    ''' only in stand-alone mode, matching the fields AddNotifications shows there.
    ''' </summary>
    Public Sub AcceptEmailSelections(ByVal oRequest)
        hs.SaveIniSetting("Homeseer Devices", "EmailAddress", hsForm(oRequest, "EmailAddress"), "dalraTo.ini")
        If rtbParentIsStandAlone Then
            hs.SaveIniSetting("Homeseer Devices", "SMTPPort", hsForm(oRequest, "SMTPPort"), "dalraTo.ini") 'Changes for v2.0.0.49
            hs.SaveIniSetting("Homeseer Devices", "SMTPServer", hsForm(oRequest, "SMTPServer"), "dalraTo.ini")
            hs.SaveIniSetting("Homeseer Devices", "AuthRequired", hsForm(oRequest, "AuthRequired"), "dalraTo.ini") 'Changes for v2.0.0.41
            'Changes for v2.1.0.58 begin
            hs.SaveIniSetting("Homeseer Devices", "SSLRequired", hsForm(oRequest, "SSLRequired"), "dalraTo.ini")
            'Changes for v2.1.0.58 end
            hs.SaveIniSetting("Homeseer Devices", "PopLogin", hsForm(oRequest, "PopLogin"), "dalraTo.ini") 'Changes for v2.2.0.6
            hs.SaveIniSetting("Homeseer Devices", "UserName", hsForm(oRequest, "UserName"), "dalraTo.ini") 'Changes for v2.2.0.38
            ' The password is rewritten only when the posted value differs from KEPT_PASSWORD. A
            ' new value passes through CryptVBS with 'Email' before it is stored.
            If hsForm(oRequest, "Password") <> KEPT_PASSWORD Then hs.SaveIniSetting("Homeseer Devices", "Password", CryptVBS(hsForm(oRequest, "Password"), "Email"), "dalraTo.ini")
            hs.SaveIniSetting("Homeseer Devices", "EmailCC", hsForm(oRequest, "EmailCC"), "dalraTo.ini")
            hs.SaveIniSetting("Homeseer Devices", "PopServer", hsForm(oRequest, "PopServer"), "dalraTo.ini")
        End If
    End Sub
    Public Sub AcceptLoginSelections(ByVal oRequest)
        hs.SaveIniSetting("Homeseer Devices", "LoginUserName", hsForm(oRequest, "LoginUserName"), "dalraTo.ini") 'Changes for v2.0.0.41
        ' Same rule as the email password, with 'Login' as the CryptVBS argument.
        If hsForm(oRequest, "LoginPassword") <> KEPT_PASSWORD Then hs.SaveIniSetting("Homeseer Devices", "LoginPassword", CryptVBS(hsForm(oRequest, "LoginPassword"), "Login"), "dalraTo.ini") 'Changes for v2.0.0.41
    End Sub
    ''' <summary>
    ''' Stores the chosen Version. Only when it differs from the running rtiVersion are interview
    ''' flags 10 and 12 reset, and 20 as well when the new value is 2. After that, ports are closed,
    ''' the callback re-registered, the xAP state cleared and InitHW2(0) run.
    ''' </summary>
    Public Sub AcceptVersion(ByVal oRequest)
        Dim sVersion As String
        sVersion = hsForm(oRequest, "Version")
        hs.SaveIniSetting("Homeseer Devices", "Version", sVersion, "dalraTo.ini") 'Changes for v2.1.0.19 
        If rtiVersion <> Val(sVersion) Then
            hs.SaveIniSetting("Interview", "InterviewDone" & 10, "0", "dalraTo_Interview.ini") ' Changes for v2.0.0.19
            hs.SaveIniSetting("Interview", "InterviewDone" & 12, "0", "dalraTo_Interview.ini") ' Changes for v2.0.0.19
            ' Changes for v2.1.0.52 begin
            If Val(sVersion) = 2 Then
                hs.SaveIniSetting("Interview", "InterviewDone" & 20, "0", "dalraTo_Interview.ini")
            End If
            'Changes for v2.1.0.52 end
            CloseAllPorts() 'Changes for v2.0.0.39
            hs.FlushIniCache()
            oMe.RegisterCallback2()
            oxAP = Nothing ' Changes for v2.1.0.15
            gXAPReady = False ' Changes for v2.1.0.15
            gXapAttempted = False ' Changes for v2.1.0.15
            InitHW2(0)
        End If
    End Sub
End Module
