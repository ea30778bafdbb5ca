''' <summary>
''' Builds and processes the remote-control setup web page. BuildRemotePage first applies a posted
''' form, then renders the page HTML into a FastString. Settings live in the REMOTE section of
''' dalraTo.ini: the Add* renderers read them and the Accept* handlers write them, so each form
''' field name must stay paired with its ini key on both sides. Each mapping row ties a Rain8
''' device, a used area or a control alias to a code the user types. Saving rewrites the section,
''' creates any missing alias devices through hs and records refused codes in sNotAvailableMessage.
''' Accepting runs before rendering in the same call, so the page that answers a save shows the
''' refused codes once and clears them.
''' </summary>
Module RemoteASP
#Region "Constants"
    ''' <summary>
    ''' Holds the codes refused by AcceptRemoteMappingSelections, each prefixed by a comma (for
    ''' example ",A5,B7"). AddRemoteSelections reads it, shows it once and then empties it.
    ''' </summary>
    Private sNotAvailableMessage As String
#End Region

    ''' <summary>
    ''' Entry point that only forwards to BuildRemotePage.
    ''' </summary>
    Public Function RemotePage(ByVal RequestObject As Object) As String
        Return BuildRemotePage(RequestObject)
    End Function

    Public Function BuildRemotePage(ByVal RequestObject As Object) As String
        Try
            Dim s As String = ""
            ' A posted form is applied only when the request carries the hidden clientinput field
            ' and the user is not a guest. A plain page load has no clientinput, so it renders the
            ' page without saving anything.
            If hsForm(RequestObject, "clientinput") <> "" AndAlso Not gGuest Then
                ' The hidden complete field is written last in the form, just before it closes. If
                ' it is missing, the page did not fully load before it was submitted, so the
                ' changes are logged and dropped rather than applied from partial data.
                If hsForm(RequestObject, "complete") = "" Then
                    hsWritelog("dalraTo", "Rain8/Devices Changes not accepted due to detection of error during load of page")
                Else
                    ' The state is saved before any ini or device changes are applied.
                    Database.SaveState()
                    ' Accepting happens before rendering, so the page built below already shows
                    ' the new values and any refusal message.
                    AcceptRemoteChanges(RequestObject)
                End If
            End If
            gLastErrorNumber = ""
            Using fs As New FastString
                fs.Add("<html><head>")
                If bHeaderHelp Then AddPopupHelp(fs)
                AddSaveAndWait(fs)
                ' Under HS3 the sprinkler link bar is used in place of the custom header.
                ' Otherwise the header is either titled or stripped down, depending on
                ' excludeHeaderAndFooter.
                If HS3 Then
                    fs.Add(AddSprinklerLinks(RequestObject))
                Else
                    If Not excludeHeaderAndFooter Then
                        Using sbTitle As New FastString
                            With sbTitle
                                .Add("Remote Control Setup")
                                ' The display version is appended directly after the title text,
                                ' with no separator.
                                .Add(gDisplayVersion)
                                fs.Add(CustomHeader(.Value, gOnLoad, bca, "x", styleSheet, "", "", "", "", "", "", RequestObject))
                                .Dispose()
                            End With
                        End Using
                    Else
                        fs.Add(CustomHeader("", gOnLoad, "", "x", "", "no", "0", "no", "no", "", "yes", RequestObject))
                    End If
                End If
                fs.Add("<div id=""overDiv"" style=""position:absolute; visibility:hidden; z-index:1000;""></div>")
                fs.Add("<div><center><small>")
                fs.Add("<form name='control' method='post' >")
                fs.Add("<input type='hidden' name='clientinput' value='yes'>")
                fs.Add("<input type='hidden' name='page' value='remote'>")
                ' Guests get no Save button. Even if they post, the guest check above keeps their
                ' changes from being applied.
                If Not gGuest Then
                    fs.Add("<div id=""save""><table><tr><td>")
                    fs.Add(FormatCell("<input onClick=""javascript:SaveAndWait();"" type='button' name ='UpdateButton' value='Save Changes'>", TABLEROWEVEN, "1", "Center"))
                    fs.Add("</table></div>")
                End If
                ' The order of these three calls sets the order of the tables on the page:
                ' selections, then direct-control switches, then the mapping table.
                AddRemoteSelections(fs)
                AddDirectControl(fs)
                AddRemoteMappings(fs)
                fs.Add("<IFRAME frameborder=0 scrolling='no' name='hiddenframe' cols='0' rows='0' width='0' height='0' size='0'></IFRAME>")
                ' Keep this field as the last input in the form, because BuildRemotePage uses its
                ' presence to tell that the whole page loaded.
                fs.Add("<input type='hidden' name='complete' value='1'>")
                fs.Add("</form></small></center></div>")
                ' A stand-alone parent closes the document itself instead of adding customfooter.
                If Not rtbParentIsStandAlone Then
                    fs.Add(customfooter)
                Else
                    fs.Add("</body></html>")
                End If
                s = fs.Value
                fs.Dispose()
            End Using
            Return s
        Catch ex As Exception
            hsWritelogEx("dalraTo", "RemoteASP", ex.Message)
            Return ""
        End Try
    End Function
    Public Sub AddRemoteSelections(ByRef fs As FastString)
        ' The W800 and Crestron tables appear only when the parent is stand-alone.
        ' AcceptRemoteSelections saves those fields under the same condition.
        If rtbParentIsStandAlone Then
            AddW800(fs)
            AddCrestron(fs)
        End If
        AddVoice(fs)
        ' Substring(1) drops the leading comma from the first refused code. The value is
        ' HTML-encoded because it is text the user typed. The field is cleared afterwards, so the
        ' message appears only on the page that answers the save.
        If sNotAvailableMessage <> "" Then
            fs.Add("<table width='" & gTableWidth & "'><tr>")
            fs.Add(FormatCell("Valve devices cannot also be used for remote control of the valve.<br>Select RF device codes that are not also used for valves.<br>The following could not be accepted:" & System.Net.WebUtility.HtmlEncode(sNotAvailableMessage.Substring(1)), "tablecellevent", "1", "Center"))
            sNotAvailableMessage = ""
            fs.Add("</table>")
        End If
    End Sub
    Private Sub AddVoice(ByRef fs As FastString)
        Try
            ' Voice is hidden when rtiVersion is 0 or 1. AcceptRemoteSelections skips saving Voice
            ' for the same versions, so the stored value stays unchanged there.
            If rtiVersion = 0 Or rtiVersion = 1 Then
                Exit Sub
            End If
            With fs
                .Add("<table border='0'>&nbsp;</table><Table width='" & gTableWidth & "' border='5' frame='box'><tr>")
                .Add(FormatCell("Voice Recognition and Reporting", TABLEHEADER, "1", "Center"))
                .Add("</tr><tr>")
                Dim Arguments As String
                ' An unset Voice key defaults to "0", so the box starts unchecked. The checkbox
                ' posts value '1', which is the value compared here and in AddRemoteMappings.
                If hs.GetIniSetting("REMOTE", "Voice", "0", "dalraTo.ini") = "1" Then
                    Arguments = " checked"
                Else
                    Arguments = ""
                End If
                .Add(FormatCell("<input type='checkbox' value='1' name='Voice'" & Arguments & ">&nbsp;Enable Voice Recognition and Reporting", TABLEROWODD, "1", "Center"))
                .Add("</tr></table>")
            End With
        Catch ex As Exception
            hsWritelogEx("dalraTo", "AddVoice", ex.Message)
        End Try
    End Sub
    Private Sub AddCrestron(ByRef fs As FastString)
        Try
            ' Uses the same rtiVersion gate as AddVoice. AcceptRemoteSelections saves CrestronPort
            ' only under this condition together with the stand-alone check.
            If rtiVersion = 0 Or rtiVersion = 1 Then
                Exit Sub
            End If
            With fs
                .Add("<table border='0'>&nbsp;</table><Table width='" & gTableWidth & "' border='5' frame='box'><tr>")
                .Add(FormatCell("Crestron Serial", TABLEHEADER, "1", "Center"))
                .Add("</tr><tr>")
                Dim CrestronEntry As String = hs.GetIniSetting("REMOTE", "CrestronPort", "", "dalraTo.ini")
                ' The stored port is HTML-encoded so that quotes in it cannot end the value
                ' attribute.
                .Add(FormatCell("Crestron Serial COM Port&nbsp;<input type='text' size = '1' value='" & System.Net.WebUtility.HtmlEncode(CrestronEntry) & "' name='CrestronPort'>", TABLEROWODD, "1", "Center"))
                .Add("</tr></table>")
            End With
        Catch ex As Exception
            hsWritelogEx("dalraTo", "AddCrestron", ex.Message)
        End Try
    End Sub
    Public Sub AddDirectControl(ByRef fs As FastString)
        Try
            ' Uses rtiVersion <= 1 rather than the equality test in AddVoice, so negative versions
            ' are also excluded here.
            If rtiVersion <= 1 Then
                Exit Sub
            End If
            With fs
                .Add("<table border='0'>&nbsp;</table><Table width='" & gTableWidth & "' border='5' frame='box'><tr>")
                .Add(FormatCell("Disable Direct Valve Control", TABLEHEADER, "1", "Center"))
                .Add(FormatCell("Disable Alias Valve Control", TABLEHEADER, "1", "Center"))
                .Add("</tr><tr>")
                Dim Arguments As String
                ' These two checkboxes are posted back and saved at the end of
                ' AcceptRemoteMappingSelections. That method also keeps them through its clearing
                ' of the REMOTE section.
                If hs.GetIniSetting("REMOTE", "NoDirectControl", "0", "dalraTo.ini") = "1" Then
                    Arguments = " checked"
                Else
                    Arguments = ""
                End If
                .Add(FormatCell("<input type='checkbox' value='1' name='NoDirectControl'" & Arguments & ">&nbsp;Disable Remote Direct Valve Control", TABLEROWODD, "1", "Center"))
                If hs.GetIniSetting("REMOTE", "DisableAlias", "0", "dalraTo.ini") = "1" Then
                    Arguments = " checked"
                Else
                    Arguments = ""
                End If
                .Add(FormatCell("<input type='checkbox' value='1' name='DisableAlias'" & Arguments & ">&nbsp;Disable Remote Valve Control via Alias", TABLEROWODD, "1", "Center"))
                .Add("</tr></table>")
            End With
        Catch ex As Exception
            hsWritelogEx("dalraTo", "AddDirectControl", ex.Message)
        End Try
    End Sub
    Public Sub AddRemoteMappings(ByRef fs As FastString)
        ' Declared outside Try so the Catch block can also release the reference.
        Dim rd As Rain8Device = Nothing
        Try

            Dim X As String
            Dim Descrip As String
            Dim ClassX As String
            Dim Voice As String
            Dim ValveList(7) As String

            ' bVoice is read from the ini after any save in this request, so a just-changed Voice
            ' setting is reflected at once. It adds a fourth column, and cols keeps the title cell
            ' spanning every column (4 with voice, 3 without).
            Dim bVoice As Boolean = (hs.GetIniSetting("REMOTE", "Voice", "0", "dalraTo.ini") = "1")
            Dim cols As String
            If bVoice Then
                cols = "4"
            Else
                cols = "3"
            End If
            With fs
                .Add("<table border='0'>&nbsp;</table><Table width='" & gTableWidth & "' border='5' frame='box'><tr>")
                .Add(FormatCell("Remote Control Activation Setup", TABLEHEADER, cols, "Center"))
                .Add("</tr><tr>")
                .Add(FormatCell("Zone / Control", TABLEHEADER, "1", "Center"))
                .Add(FormatCell("Valve", TABLEHEADER, "1", "Center"))
                If bVoice Then
                    .Add(FormatCell("Voice", TABLEHEADER, "1", "Center"))
                End If
                .Add(FormatCell("RF Code", TABLEHEADER, "1", "Center"))
                .Add("</tr>")
                ' ValveList is indexed by area 0 to 7. It collects ",DC" for each in-use device,
                ' so area 2 with devices A5 and A6 becomes ",A5,A6".
                For i As Int16 = 0 To 7
                    ValveList(i) = ""
                Next
                ' iShade starts at -1 and is negated before each drawn row. The first row
                ' therefore gets 1 (odd class), the next -1 (even class), and the count carries on
                ' through all three loops.
                Dim iShade As Int16 = -1

                For Each kvp As KeyValuePair(Of String, Rain8Device) In Rain8DeviceDictionary
                    rd = kvp.Value
                    If rd.InUse Then
                        Dim valveNo As Int16 = rd.InArea
                        ' Devices whose InArea is outside 0 to 7 are still listed but are not
                        ' added to any area's valve list.
                        If valveNo >= 0 And valveNo < 8 Then
                            ValveList(valveNo) &= "," & rd.DC
                        End If
                        Dim HSDevice As Int32 = hs.DeviceExists(rd.DC)
                        ' A device unknown to hs is logged and skipped before iShade flips, so
                        ' skipped rows do not disturb the alternating shading.
                        If HSDevice = -1 Then
                            hsWritelog("dalraTo", "AreaASP Device not defined for valve " & rd.Unit & "-" & rd.Valve & rd.DC)
                            Continue For
                        End If
                        ' The suggested voice phrase alternates with the shading: odd rows get the
                        ' on/off form and even rows the timed form.
                        iShade = -iShade
                        Dim d As Object = hs.GetDevice(HSDevice)
                        If HS3 Then
                            Descrip = oHS.Device_Name(d)
                        Else
                            Descrip = d.name
                        End If
                        If iShade > 0 Then
                            ClassX = TABLEROWODD
                            Voice = "Turn OFF/ON " & Descrip
                        Else
                            ClassX = TABLEROWEVEN
                            Voice = "Turn " & Descrip & " ON for # minutes"
                        End If
                        fs.Add("<tr>")
                        fs.Add(FormatCell(Descrip, ClassX, "1", "Center"))
                        ' When Version equals rtsModuleType(4), unit and valve are printed joined.
                        ' For other versions they are separated by "- Valve ".
                        If rd.Version = rtsModuleType(4) Then
                            fs.Add(FormatCell(rd.Version & " " & rd.Unit & rd.Valve, ClassX, "1", "Center"))
                        Else
                            fs.Add(FormatCell(rd.Version & " " & rd.Unit & "- Valve " & rd.Valve, ClassX, "1", "Center"))
                        End If
                        If bVoice Then fs.Add(FormatCell(Voice, ClassX, "1", "Center"))
                        ' The form field name uses the character code of the first letter of DC,
                        ' for example DC "A5" gives field A_65_5. The ini key keeps the letter,
                        ' giving A_A5. AcceptRemoteMappingSelections rebuilds the same field name
                        ' to read the value back.
                        fs.Add(FormatCell("<input type='text' size='60' name='A_" & Asc(rd.DC.Substring(0, 1)) & "_" & rd.DC.Substring(1) & "' value='" & System.Net.WebUtility.HtmlEncode(hs.GetIniSetting("REMOTE", "A_" & rd.DC, "", "dalraTo.ini")) & "'>", ClassX, "1", "Center"))
                        fs.Add("</tr>")
                    End If
                Next
                ' There is one row per used area. The area device code is the house code followed
                ' by 45 + i, so with house code R, area 0 is R45 and area 7 is R52.
                For i As Int16 = 0 To 7
                    If rtbAreaIsUsed(i) Then
                        Dim HSDevice As Int32 = hs.DeviceExists(rtsHouseCode & CStr(45 + i))
                        If HSDevice = -1 Then
                            hsWritelog("dalraTo", "AreaASP Device not defined for area " & i & " " & rtsHouseCode & CStr(45 + i))
                            Continue For
                        End If
                        Dim d As Object = hs.GetDevice(HSDevice)
                        If HS3 Then
                            Descrip = oHS.Device_Name(d)
                        Else
                            Descrip = d.name
                        End If
                        iShade = -iShade
                        If iShade > 0 Then
                            ClassX = TABLEROWODD
                            Voice = "Turn OFF/ON " & Descrip
                        Else
                            ClassX = TABLEROWEVEN
                            Voice = "Turn " & Descrip & " ON for # minutes"
                        End If
                        fs.Add("<tr>")
                        fs.Add(FormatCell(Descrip, ClassX, "1", "Center"))
                        ' Substring(1) strips the leading comma that ValveList entries carry, so
                        ' ",A5,A6" is shown as "A5,A6".
                        fs.Add(FormatCell(ValveList(i).Substring(1), ClassX, "1", "Center"))
                        If bVoice Then fs.Add(FormatCell(Voice, ClassX, "1", "Center"))
                        ' The same naming scheme is used as for devices: house code R with area 0
                        ' gives field A_82_45 and ini key A_R45.
                        fs.Add(FormatCell("<input type='text' size='60' name='A_" & Asc(rtsHouseCode) & "_" & CStr(45 + i) & "' value='" & System.Net.WebUtility.HtmlEncode(hs.GetIniSetting("REMOTE", "A_" & rtsHouseCode & CStr(45 + i), "", "dalraTo.ini")) & "'>", ClassX, "1", "Center"))
                        fs.Add("</tr>")
                    End If
                Next
                ' Alias rows use the alias text with all spaces removed, for example "All Off"
                ' becomes A_AllOff. That string serves as both the form field name and the ini
                ' key.
                For i As Integer = 0 To rtsControlAlias.Length - 1
                    Descrip = rtsControlAlias(i)
                    X = "A_" & Replace(Descrip, " ", "")
                    iShade = -iShade
                    If iShade > 0 Then
                        ClassX = TABLEROWODD
                        Voice = "Turn OFF/ON " & Descrip
                    Else
                        ClassX = TABLEROWEVEN
                        ' Both branches produce the same phrase for aliases; only the row class
                        ' alternates.
                        Voice = "Turn OFF/ON " & Descrip
                    End If
                    fs.Add("<tr>")
                    fs.Add(FormatCell(Descrip, ClassX, "1", "Center"))
                    fs.Add(FormatCell("&nbsp;", ClassX, "1", "Center"))
                    If bVoice Then fs.Add(FormatCell(Voice, ClassX, "1", "Center"))
                    fs.Add(FormatCell("<input type='text' size='60' name='" & X & "' value='" & System.Net.WebUtility.HtmlEncode(hs.GetIniSetting("REMOTE", X, "", "dalraTo.ini")) & "'>", ClassX, "1", "Center"))
                    fs.Add("</tr>")
                Next
                fs.Add("</table>")
            End With
            rd = Nothing
        Catch ex As Exception
            ' Rows added before the exception stay in fs, so the page can show a partly built
            ' table.
            hsWritelogEx("dalraTo", "AddRemoteMappings", ex.Message)
            rd = Nothing
        End Try
    End Sub
    Private Sub AddW800(ByRef fs As FastString)
        Try
            With fs
                .Add("<table border='0'>&nbsp;</table><Table width='" & gTableWidth & "' border='5' frame='box'><tr>")
                .Add(FormatCell("W800 for Handheld Wireless Input", TABLEHEADER, "3", "Center"))
                .Add("</tr><tr>")
                Dim cols As String
                Dim ipaddress As String
                ' Only rtiVersion 2 shows an editable IP box. Otherwise the stored IP travels in a
                ' hidden field inside the port cell, and that cell spans 2 columns. Either way the
                ' row fills the 3 header columns: 1+1+1 or 2+1.
                If rtiVersion <> 2 Then
                    cols = CStr(2)
                    ipaddress = "<input type='hidden' name='W800IP' value='" & System.Net.WebUtility.HtmlEncode(hs.GetIniSetting("REMOTE", "W800IP", "", "dalraTo.ini")) & "'>"
                Else
                    cols = CStr(1)
                    ipaddress = ""
                    .Add(FormatCell("W800 IP&nbsp;<input type='text' size='12' name='W800IP' value='" & System.Net.WebUtility.HtmlEncode(hs.GetIniSetting("REMOTE", "W800IP", "", "dalraTo.ini")) & "'>", TABLEROWODD, "1", "Center"))
                End If
                .Add(FormatCell(ipaddress & "W800 Port&nbsp;<input type='text' size='3' name='W800Port' value='" & System.Net.WebUtility.HtmlEncode(hs.GetIniSetting("REMOTE", "W800Port", "", "dalraTo.ini")) & "'>", TABLEROWODD, cols, "Center"))
                ' Debounce defaults to 1000 milliseconds when the key is unset.
                .Add(FormatCell("Debounce Period&nbsp;<input type='text' size='3' name='DebounceInterval' value='" & System.Net.WebUtility.HtmlEncode(hs.GetIniSetting("REMOTE", "DebounceInterval", "1000", "dalraTo.ini")) & "'>&nbsp;milliseconds", TABLEROWODD, "1", "Center"))
                .Add("</tr></table>")
            End With
        Catch ex As Exception
            hsWritelogEx("dalraTo", "AddW800", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Order matters here. The mapping handler clears the REMOTE section but first preserves the
    ''' general keys, so those values must already have been saved by AcceptRemoteSelections.
    ''' </summary>
    Private Sub AcceptRemoteChanges(ByVal oRequest As Object)
        AcceptRemoteSelections(oRequest)
        AcceptRemoteMappingSelections(oRequest)
    End Sub
    Public Sub AcceptRemoteSelections(ByVal oRequest As Object)
        ' These fields are saved only under the conditions that rendered them, so a field that was
        ' never shown is not overwritten with an empty post.
        If rtbParentIsStandAlone Then
            If Not (rtiVersion = 0 Or rtiVersion = 1) Then
                hs.SaveIniSetting("REMOTE", "CrestronPort", hsForm(oRequest, "CrestronPort"), "dalraTo.ini")
            End If
            hs.SaveIniSetting("REMOTE", "W800IP", hsForm(oRequest, "W800IP"), "dalraTo.ini")
            hs.SaveIniSetting("REMOTE", "W800Port", hsForm(oRequest, "W800Port"), "dalraTo.ini")
            hs.SaveIniSetting("REMOTE", "DebounceInterval", hsForm(oRequest, "DebounceInterval"), "dalraTo.ini")
        End If
        If Not (rtiVersion = 0 Or rtiVersion = 1) Then hs.SaveIniSetting("REMOTE", "Voice", hsForm(oRequest, "Voice"), "dalraTo.ini")
        ' Flushes so that the values just written are the ones AcceptRemoteMappingSelections reads
        ' back before it clears the section.
        hs.FlushIniCache()
    End Sub
    Public Sub AcceptRemoteMappingSelections(ByVal oRequest As Object)
        Dim LastTag() As String
        ' There are seven slots (indices 0 to 6), one for each name in LastTag.
        Dim LastTagValue(6) As String
        Dim rd As Rain8Device = Nothing
        Try
            LastTag = Split("W800IP,W800Port,DebounceInterval,Voice,NoDirectControl,DisableAlias,CrestronPort", ",")

            For j As Int32 = 0 To LastTag.Length - 1
                LastTagValue(j) = hs.GetIniSetting("REMOTE", LastTag(j), "", "dalraTo.ini")
            Next

            ' Clearing the section removes every A_ mapping key. Only mappings posted with this
            ' form are written back, so a mapping left blank disappears, while the seven general
            ' keys are restored from their saved copies.
            hs.ClearINISection("REMOTE", "dalraTo.ini")
            For j As Int32 = 0 To LastTag.Length - 1
                hs.SaveIniSetting("REMOTE", LastTag(j), LastTagValue(j), "dalraTo.ini")
            Next
            For Each kvp As KeyValuePair(Of String, Rain8Device) In Rain8DeviceDictionary
                rd = kvp.Value
                If rd.InUse Then
                    ' Rebuilds the field name that AddRemoteMappings rendered, for example DC "A5"
                    ' gives A_65_5.
                    Dim X As String = "A_" & Asc(rd.DC.Substring(0, 1)) & "_" & rd.DC.Substring(1)
                    Dim Y As String = hsForm(oRequest, X)
                    If Y <> "" Then
                        ' A code that is itself a key of Rain8DeviceDictionary is refused. It is
                        ' added to sNotAvailableMessage for the next render and is not saved.
                        If Rain8DeviceDictionary.ContainsKey(Y) Then
                            sNotAvailableMessage &= "," & Y
                            Continue For
                        End If
                        ' The ini keeps the text as typed. Only the alias device created below
                        ' gets the upper-cased code.
                        hs.SaveIniSetting("REMOTE", "A_" & rd.DC, Y, "dalraTo.ini")
                        Dim HSDevice As Int32 = hs.DeviceExists(Y)
                        ' A new alias device is created only when hs has no device with that code.
                        ' Without HS3, the first character becomes the house code and the rest
                        ' becomes the device code, for example "b12" becomes HC "B" and DC "12".
                        If HSDevice = -1 Then
                            Y = Y.ToUpper
                            Dim i As Int32 = hs.NewDevice("Remote Alias for " & rd.DC, Y)
                            Dim d As Object = hs.GetDevice(i)
                            If HS3 Then
                                oHS.Device_Code(d) = Y
                                oHS.Device_TypeString(d) = "Remote"
                                oHS.Device_Location(d) = "Rain8"
                            Else
                                With d
                                    .HC = Y.Substring(0, 1)
                                    .DC = Y.Substring(1)
                                    .Location = "Rain8"
                                    .Dev_type_string = "Remote"
                                End With
                            End If
                        End If
                    End If
                End If
            Next
            For i As Int16 = 0 To 7
                If rtbAreaIsUsed(i) Then
                    Dim X As String = "A_" & Asc(rtsHouseCode) & "_" & 45 + i
                    Dim Y As String = hsForm(oRequest, X)
                    If Y <> "" Then
                        hs.SaveIniSetting("REMOTE", "A_" & rtsHouseCode & CStr(45 + i), Y, "dalraTo.ini")
                        Dim HSDevice As Int32 = hs.DeviceExists(Y)
                        If HSDevice = -1 Then
                            Y = Y.ToUpper
                            ' After the loop above, rd still holds the last dictionary entry. Area
                            ' alias devices are therefore created only when Rain8DeviceDictionary
                            ' had at least one entry.
                            If rd IsNot Nothing Then
                                Dim j As Int32 = hs.NewDevice("Remote Alias for " & rtsHouseCode & CStr(45 + i), Y)
                                Dim d As Object = hs.GetDevice(j)
                                If HS3 Then
                                    oHS.Device_Code(d) = Y
                                    oHS.Device_TypeString(d) = "Remote"
                                    oHS.Device_Location(d) = "Rain8"
                                Else
                                    With d
                                        .HC = Y.Substring(0, 1)
                                        .DC = Y.Substring(1)
                                        .Location = "Rain8"
                                        .Dev_type_string = "Remote"
                                    End With
                                End If
                            End If
                        End If
                    End If
                End If
            Next
            ' Alias values are saved even when empty, unlike device and area mappings, which are
            ' skipped when blank.
            For i As Integer = 0 To rtsControlAlias.Length - 1
                Dim X As String = "A_" & Replace(rtsControlAlias(i), " ", "")
                hs.SaveIniSetting("REMOTE", X, hsForm(oRequest, X), "dalraTo.ini")
            Next
            ' An unchecked box posts nothing, so these keys receive whatever hsForm returns for a
            ' missing field. Being written last, they override the copies restored earlier.
            hs.SaveIniSetting("REMOTE", "NoDirectControl", hsForm(oRequest, "NoDirectControl"), "dalraTo.ini")
            hs.SaveIniSetting("REMOTE", "DisableAlias", hsForm(oRequest, "DisableAlias"), "dalraTo.ini")
            hs.FlushIniCache()
            ' Runs only after the flush, so it sees the final state of the REMOTE section.
            ASPIniSync()

            rd = Nothing
        Catch ex As Exception
            ' Only the method name is logged, not the exception text, and any changes made before
            ' the failure remain in the ini.
            hsWritelog("dalraTo", "AcceptRemoteMappingSelections")
            rd = Nothing
        End Try
    End Sub

End Module
