''' <summary>
''' Builds and processes the wiring setup page, where each harness is a numbered bank of wires whose
''' colour, assigned valve and location name are stored in the WIRING section of dalraTo.ini.
''' WiringASP first applies a posted form through AcceptHarnessChanges, but only when the hidden
''' "complete" field came back, which shows the whole page had loaded. It then renders one table per
''' harness through AddHarness, which fills each valve drop-down through AddPulldown and
''' ValidateWiringDC. GlobalData.SortedRain8DeviceDictionary is built lazily by the first AddHarness
''' call and cleared before and after the harness loop, so each render gets freshly built labels.
''' Valve labels look like "[VERSION UNIT Valve N]", and AcceptHarnessChanges turns the chosen label
''' back into a colon-separated key of Rain8UnitDictionary.
''' </summary>
Module WiringASP
    ''' <summary>
    ''' Creates the page that Wires a Rain Harness
    ''' </summary>
    ''' <returns>A string containing the HTML data</returns>
    Public Function WiringPage(ByVal RequestObject) As String
        ' Delegates entirely to WiringASP and passes the request object through unchanged.
        WiringPage = WiringASP(RequestObject)
    End Function


    ''' <summary>
    ''' Processes any submission first and then emits the page, so the rendered values already
    ''' reflect a save made by the same request; any exception makes it return an empty string
    ''' instead of partial HTML.
    ''' </summary>
    Public Function WiringASP(ByVal oRequest) As String
        Dim i As Short
        Dim nMaxBanks As Short
        Dim sResp As String

        Try
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            '
            ' check to see if we are doing an update
            '
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            sResp = hsForm(oRequest, "clientinput")
            ' Changes are applied only when the form was posted back, since clientinput is the
            ' hidden field this page writes, and only for non-guests, who also get no Save button
            ' below.
            If sResp <> "" AndAlso Not gGuest Then
                ' The hidden "complete" field is written at the very end of the form; if it is
                ' missing, the browser posted a partly loaded page, and saving it would clear the
                ' WIRING section and rebuild it from incomplete fields.
                If hsForm(oRequest, "complete") = "" Then
                    hsWritelog("dalraTo", "Rain8/Devices Changes not accepted due to detection of error during load of page")
                Else
                    Call SaveState()
                    Call AcceptHarnessChanges(oRequest)
                End If
            End If

            GlobalData.gLastErrorNumber = ""

            Using fsHTML As New FastString
                Call fsHTML.Add("<html><head>")
                fsHTML.Add(StatusASP.PicturePopup(oRequest))


                If bHeaderHelp Then
                    Call AddPopupHelp(fsHTML)
                End If

                Call AddSaveAndWait(fsHTML)
                ' Three header layouts: HS3 gets the sprinkler links, otherwise a full "Wiring
                ' Setup" header with the version, unless header and footer are excluded, in which
                ' case a bare header is used.
                If HS3 Then
                    fsHTML.Add(Headers.AddSprinklerLinks(oRequest))
                ElseIf Not excludeHeaderAndFooter Then
                    Using fs As New FastString
                        With fs
                            .Add("Wiring Setup")
                            .Add(gDisplayVersion)
                            fsHTML.Add(CustomHeader(.Value, gOnLoad, bca, "x", styleSheet, "", "", "", "", "", "", oRequest))
                            .Dispose()
                        End With
                    End Using
                Else
                    fsHTML.Add(CustomHeader("", gOnLoad, "", "x", "", "no", "0", "no", "no", "", "yes", oRequest))
                End If

                Call fsHTML.Add("<div id=""overDiv"" style=""position:absolute; visibility:hidden; z-index:1000;""></div>")

                Call fsHTML.Add("<div><center><small>")

                Call fsHTML.Add("<form name='control' method='post'>")
                ' WiringASP checks this field on the next request to tell a post-back from a plain
                ' page view.
                Call fsHTML.Add("<input type='hidden' name='clientinput' value='yes'>")

                Call fsHTML.Add("<input type='hidden' name='page' value='wiring'>")

                If Not gGuest Then
                    Call fsHTML.Add("<div id=""save""><table><tr><td>")
                    Call fsHTML.Add(FormatCell("<input onClick=""javascript:SaveAndWait();"" type='button' name ='UpdateButton' value='Save Changes'>", TABLEROWEVEN, "1", "Center"))
                    Call fsHTML.Add("</table></div>")
                End If

                ' Reset on each render so that AddHarness shows at most one empty harness after
                ' the defined ones.
                gEmptyHarnessDisplayed = False
                ' rtiVersion 0 gives banks 0 to 2 (three harnesses), otherwise 0 to 31 (32
                ' harnesses); AcceptHarnessChanges uses the same bounds, so the posted field names
                ' match.
                If rtiVersion = 0 Then
                    nMaxBanks = 2
                Else
                    nMaxBanks = 31
                End If
                ' Clearing makes AddHarness rebuild the sorted label dictionary from the current
                ' Rain8DeviceDictionary; the second clear after the loop stops the labels from
                ' being reused by a later render.
                GlobalData.SortedRain8DeviceDictionary = Nothing

                For i = 0 To nMaxBanks
                    Call AddHarness(fsHTML, i)
                Next
                GlobalData.SortedRain8DeviceDictionary = Nothing

                Call fsHTML.Add("<IFRAME frameborder=0 scrolling='no' name='hiddenframe' cols='0' rows='0' width='0' height='0' size='0'></IFRAME>")

                ' Must stay the last field in the form, because its presence on post is the proof
                ' that the page loaded fully.
                Call fsHTML.Add("<input type='hidden' name='complete' value='1'>")


                Call fsHTML.Add("</form></small></center></div>")

                ' add footer if required
                If Not rtbParentIsStandAlone Then
                    fsHTML.Add(customfooter())
                Else
                    ' Standalone mode closes the document itself instead of adding the shared
                    ' footer.
                    fsHTML.Add("</body></html>")
                End If

                ' send HTML in response 
                WiringASP = fsHTML.Value
                fsHTML.Dispose()
            End Using

        Catch ex As Exception
            ' Only the method name is logged here, and the caller receives an empty page.
            hsWritelog("dalraTo", "WiringASP")
            WiringASP = ""

        End Try
    End Function

    ''' <summary>
    ''' Appends one harness table to fs: a title, then for rtiVersion other than 0 an editable
    ''' harness name, picture link and wire count, and then one row per wire with its colour, valve
    ''' drop-down and location name. It appends nothing when the harness is skipped as an extra
    ''' empty harness.
    ''' </summary>
    Public Sub AddHarness(ByRef fs As FastString, ByVal iHarness As Short)
        Dim i As Short
        Dim j As Short
        Dim nMaxWires As Short
        Dim nEndIndex As Short
        Dim sColor As String
        Dim sName As String
        Dim sIndex As String
        Dim bInterviewDone As Boolean
        Dim bValveDefined As Boolean
        Dim defColors() As String
        Dim sBGColor As String
        Dim sHarnessName As String
        Dim v As PictureInfo
        Dim sPicture As String

        Try
            ' Keys are display labels sorted case-insensitively, so the drop-downs list valves
            ' alphabetically. Example: Version "ab", Unit "2", Valve "5" gives "[AB 2 Valve 5]",
            ' and only the version and unit are uppercased. For rtsModuleType(4) the " Valve "
            ' text is dropped, giving "[AB 25]". Devices with the same label overwrite each other.
            If GlobalData.SortedRain8DeviceDictionary Is Nothing Then
                GlobalData.SortedRain8DeviceDictionary = New System.Collections.Generic.SortedDictionary(Of String, Rain8Device)(StringComparer.CurrentCultureIgnoreCase)
                For Each kvPair As KeyValuePair(Of String, Rain8Device) In GlobalData.Rain8DeviceDictionary
                    Dim s As Rain8Device = kvPair.Value
                    If s.Version = rtsModuleType(4) Then
                        sName = "[" & (s.Version & " " & s.Unit).ToUpper & s.Valve & "]"
                    Else
                        sName = "[" & (s.Version & " " & s.Unit).ToUpper & " Valve " & s.Valve & "]"
                    End If
                    GlobalData.SortedRain8DeviceDictionary(sName) = kvPair.Value
                    s = Nothing
                Next
            End If
            If rtiVersion = 0 Then
                nMaxWires = 8
            Else
                ' Each harness's wire count comes from the ini key MaxWires<n> with a default of
                ' 8; rtiVersion 0 fixes the count at 8.
                nMaxWires = GetIniNumber("MaxWires" & iHarness, 8, "WIRING")

            End If
            i = 0
            nEndIndex = nMaxWires - 1

            ' With the "n_" prefix, wire j of harness n uses keys such as Valve3_5, WireColor3_5
            ' and WireName3_5, both in the ini file and as form field names.
            sIndex = iHarness & "_"

            bInterviewDone = InterviewBoolean("InterviewDone" & ValveType.Rain8Valve)
            bValveDefined = False
            ' After the interview or in expert mode, a harness counts as defined only if one of
            ' its wires has a Valve entry; otherwise any harness with a positive wire count is
            ' treated as defined.
            If bInterviewDone Or rtbExpertMode Then
                For j = i To nEndIndex
                    If hs.GetIniSetting("WIRING", "Valve" & sIndex & j, "", "dalraTo.ini") <> "" Then
                        bValveDefined = True
                        Exit For
                    End If
                Next j
            Else
                bValveDefined = (nMaxWires > 0)
            End If

            If bValveDefined = False Then
                ' Only the first undefined harness is shown, giving the user one blank harness to
                ' fill in; later undefined harnesses return without output. Outside expert or
                ' interview mode this return is reached only when the wire count is not positive.
                If gEmptyHarnessDisplayed Or Not (rtbExpertMode Or bInterviewDone) Then
                    Return
                End If

                If rtbExpertMode Or bInterviewDone Then
                    gEmptyHarnessDisplayed = True
                End If
            End If

            ' Default colour names repeat every 8 wires.
            defColors = Split("Red,Green,Blue,Brown,Yellow,Orange,White,Other", ",")

            With fs
                Call .Add("<table border='0'>&nbsp;</table>" & _
                          "<Table width='" & gTableWidth & "' border='5' frame='box'><tr>")
                Call .Add(FormatCell("Harness " & iHarness + 1 & " Wiring", TABLEHEADER, "6", "Center"))
                Call .Add("</tr><tr>")
                If rtiVersion = 0 Then
                    ' With rtiVersion 0 the wire count cannot be edited, so a hidden field posts
                    ' the fixed value of 8.
                    Call .Add("<input type='hidden' name='MaxWires" & iHarness & "' value='8'>")
                Else

                    sHarnessName = hs.GetIniSetting("WIRING", "HarnessName" & iHarness, "", "dalraTo.ini")
                    ' The picture link appears only when the harness name matches a
                    ' PictureDictionary key; a '^' in the stored filename is turned into '.' for
                    ' the URL.
                    If GlobalData.PictureDictionary.ContainsKey(sHarnessName) Then
                        v = GlobalData.PictureDictionary(sHarnessName)
                        sPicture = "&nbsp;&nbsp;<a href=""#"" onClick=""popup2('/dalraTo/Pictures/" & Replace(v.Filename, "^", ".") & "','" & v.WIDTH & "','" & v.HEIGHT & "'); return false;""><img src='/dalraTo/Images/Picture.gif'></a>"
                        v = Nothing
                    Else
                        sPicture = ""
                    End If
                    ' The name is HTML-encoded because it sits inside a single-quoted attribute
                    ' value.
                    .Add(FormatCell("Wire Harness " & iHarness + 1 & " Name&nbsp;" & _
                                    "<input type='text' size='20' name='HarnessName" & iHarness & "' value='" & System.Net.WebUtility.HtmlEncode(sHarnessName) & "'>" & sPicture, TABLEROWODD, "3", "Center"))
                    .Add(FormatCell("Max number of Wires in Harness&nbsp;" & iHarness + 1 & "&nbsp;" & _
                                    "<input size='1' type='text' name='MaxWires" & iHarness & "' value='" & nMaxWires & "'>", TABLEROWODD, "3", "Center"))

                    .Add("</tr><tr>")
                End If
                Call .Add(FormatCell("Wire Color", "TABLEHEADER", "2", "Center"))
                Call .Add(FormatCell("Control Valve", "TABLEHEADER", "2", "Center"))
                Call .Add(FormatCell("Location", "TABLEHEADER", "2", "Center"))

                Call .Add("</tr>")
            End With
            For j = i To nEndIndex
                If j Mod 2 = 0 Then
                    sBGColor = TABLEROWODD
                Else
                    sBGColor = TABLEROWEVEN
                End If

                fs.Add("<tr>")

                ' Wires 0 to 7 use the plain default names, and later wires add a cycle number:
                ' for j = 10, defColors(2) is "Blue" and Int(10/8)+1 is 2, giving "Blue-2". A
                ' WireColor entry in the ini file overrides this default.
                If j < 8 Then
                    sColor = defColors(j Mod 8)
                Else
                    sColor = defColors(j Mod 8) & "-" & Int(j / 8) + 1
                End If


                ''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                '
                ' display wire colors
                '
                ''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                fs.Add(FormatCell("<input type='text' size='20' name='WireColor" & sIndex & j & "' value='" & System.Net.WebUtility.HtmlEncode(hs.GetIniSetting("WIRING", "WireColor" & sIndex & j, sColor, "dalraTo.ini")) & "'>", _
                    sBGColor, "2", "Center"))
                ' The select is named Valve<n>_<j>, which is the field AcceptHarnessChanges reads
                ' back.
                fs.Add(FormatCell(AddPulldown(sIndex & j), sBGColor, "2", "Center"))

                ' The location name is shown only when a valve is assigned, so wires with no valve
                ' show an empty box even though AcceptHarnessChanges stores a default name for
                ' them.
                If hs.GetIniSetting("WIRING", "Valve" & sIndex & j, "", "dalraTo.ini") = "" Then
                    sName = ""
                Else
                    sName = hs.GetIniSetting("WIRING", "WireName" & sIndex & j, "", "dalraTo.ini")
                End If
                fs.Add(FormatCell("<input type='text' size='30' name='WireName" & sIndex & j & "' value='" & System.Net.WebUtility.HtmlEncode(sName) & "'>", sBGColor, "2", "Center"))
                fs.Add("</tr>")

            Next j

            With fs
                Call .Add("</table>")
            End With

        Catch ex As Exception
            hsWritelogEx("dalraTo", "AddHarness", ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Builds the valve select for one wire. It returns an empty string, meaning no control at all,
    ''' when no Rain8 devices are known or an exception occurs.
    ''' </summary>
    Private Function AddPulldown(ByVal sIndex As String) As String
        Dim sValveName As String
        Dim sDC As String = ""
        Dim sValue As String
        Try
            If GlobalData.Rain8DeviceDictionary.Count = 0 Then
                AddPulldown = ""
                Exit Function
            End If

            sValue = ""

            ' The stored value is the colon key that AcceptHarnessChanges writes. If it is longer
            ' than 3 characters and found in Rain8UnitDictionary, it is mapped to that unit's
            ' device code, which ValidateWiringDC turns into the label to preselect.
            sDC = hs.GetIniSetting("WIRING", "Valve" & sIndex, "", "dalraTo.ini")
            If sDC.Length > 3 Then
                If GlobalData.Rain8UnitDictionary.ContainsKey(sDC) Then
                    sDC = GlobalData.Rain8UnitDictionary(sDC).DC
                End If
            End If
            sValue = ValidateWiringDC(sDC, False)

            Using fs As New FastString
                With fs
                    Call .Add("<select class='formdropdown' name='Valve" & sIndex & "' size='1'>")

                    ' The blank first option is selected when there is no current valve; its
                    ' posted value is a single space, which AcceptHarnessChanges trims to empty.
                    If sValue = "" Then
                        Call .Add("<option selected=' '></option>")
                    Else
                        Call .Add("<option value=' '></option>")
                    End If

                    If GlobalData.SortedRain8DeviceDictionary IsNot Nothing Then
                        For Each kvPair As KeyValuePair(Of String, Rain8Device) In GlobalData.SortedRain8DeviceDictionary
                            ' Pumps of module type rtsModuleType(6) are not offered as valves.
                            If kvPair.Value.Version = rtsModuleType(6) AndAlso kvPair.Value.Pump Then Continue For
                            sValveName = kvPair.Key
                            ' Selection is an exact match against the ValidateWiringDC label,
                            ' which is built in the same format as the dictionary keys.
                            If sValveName = sValue Then
                                Call .Add("<option selected='")
                            Else
                                Call .Add("<option value='")
                            End If
                            Call .Add(sValveName)
                            Call .Add("'>")
                            Call .Add(sValveName)
                            Call .Add("</option>")
                        Next

                    End If

                    Call .Add("</select>")
                    AddPulldown = .Value()
                    .Dispose()
                End With
            End Using

        Catch ex As Exception
            hsWritelogEx("dalraTo", "Wiring AddPulldown Index=" & sIndex & ", DC=" & sDC, ex.Message)
            AddPulldown = ""

        End Try
    End Function

    ''' <summary>
    ''' Returns the bracketed label for device code sDC, or an empty string when sDC is empty,
    ''' unknown to both the host and Rain8DeviceDictionary, or names a host device whose name is
    ''' empty. If only the dictionary knows the code, it creates a virtual device through
    ''' UseNextVirtualDevice and still returns the label. bIncludeName appends the device name after
    ''' a space.
    ''' </summary>
    Public Function ValidateWiringDC(ByVal sDC As String, ByVal bIncludeName As Boolean) As String
        Dim nDeviceRef As Integer
        Dim rSensor As Rain8Device
        Dim sGroup As String
        Dim sNewUnit As String
        Dim sName As String
        Dim sValveName As String = ""

        Try
            sName = ""
            If sDC <> "" Then
                ' A result of -1 means the host has no device with this code.
                nDeviceRef = hs.DeviceExists(sDC)
                If nDeviceRef = -1 Then
                    ' may be on a different browser
                    If Not GlobalData.Rain8DeviceDictionary.ContainsKey(sDC) Then
                        hsWritelog("dalraTo", "ValidateWiringDC Device not defined for " & sDC & " in Dictionary and Devices")
                        Return sValveName
                    End If
                    rSensor = GlobalData.Rain8DeviceDictionary(sDC)

                    Dim r As Rain8Device = rSensor
                    ' The "Rain8" group is passed only for module types 0, 5 and 6.
                    If r.Version = rtsModuleType(0) Or r.Version = rtsModuleType(5) Or r.Version = rtsModuleType(6) Then
                        sGroup = "Rain8"
                    Else
                        sGroup = ""
                    End If
                    ' Val(sDC.Substring(1)) takes the leading number after the first character of
                    ' the code, for example 12 from "X12".
                    sNewUnit = UseNextVirtualDevice(RTData.rtsRain8HouseCode, "Rain8", "Rain8Net_Unit_" & r.Unit & "_Valve " & r.Valve, Val(sDC.Substring(1)), 99, sGroup)
                    If r.Version = rtsModuleType(4) Then
                        sValveName = ("[" & r.Version & " " & r.Unit).ToUpper + r.Valve & "]"
                    Else
                        sValveName = ("[" & r.Version & " " & r.Unit).ToUpper + " Valve " & r.Valve & "]"
                    End If

                    ' On this path sName is still empty, so with bIncludeName the label only gains
                    ' a trailing space.
                    If bIncludeName Then
                        sValveName = sValveName & " " & sName
                    End If
                    r = Nothing
                    rSensor = Nothing
                    hsWritelog("dalraTo", "ValidateWiringDC Device not defined for valve, it is now being created " & sNewUnit)
                Else
                    Dim oDevice As Object = hs.GetDevice(nDeviceRef)

                    If HS3 Then
                        sName = oHS.Device_name(oDevice)
                    Else
                        sName = oDevice.name
                    End If
                    ' A host device with an empty name yields an empty label, so its drop-down
                    ' shows no selection.
                    If sName <> "" Then
                        If Not GlobalData.Rain8DeviceDictionary.ContainsKey(sDC) Then
                            hsWritelog("dalraTo", "WiringASP Rain8 Device not defined for " & sDC)
                        Else
                            rSensor = GlobalData.Rain8DeviceDictionary(sDC)

                            Dim r As Rain8Device = rSensor
                            If r.Version = rtsModuleType(4) Then
                                sValveName = ("[" & r.Version & " " & r.Unit).ToUpper + r.Valve & "]"
                            Else
                                sValveName = ("[" & r.Version & " " & r.Unit).ToUpper + " Valve " & r.Valve & "]"
                            End If

                            If bIncludeName Then
                                sValveName = sValveName & " " & sName
                            End If
                            r = Nothing
                            rSensor = Nothing
                        End If
                    End If
                End If
            End If
            ValidateWiringDC = sValveName
        Catch ex As Exception
            hsWritelogEx("dalraTo", "ValidateWiringDC", ex.Message)
            ValidateWiringDC = ""
        End Try

    End Function

    ''' <summary>
    ''' Copies the file at sPath into HTML/dalraTo/Pictures under gDataPath as &lt;name&gt;.jpg,
    ''' replacing any existing file of that name. It does nothing when sPath is empty or the file
    ''' does not exist, or when the path has neither a Slash nor a colon.
    ''' </summary>
    Public Sub MovePicture(ByVal sPath As String, ByVal sName As String)
        Dim i As Integer
        Dim sPictureName As String
        Dim sNewPath As String

        Try
            If sPath = "" Then
                Exit Sub
            End If

            ''''''''''''''''''''''''''''''''''''''''''''''''''''
            '
            ' this file exists on your drive
            '
            ''''''''''''''''''''''''''''''''''''''''''''''''''''
            If IO.File.Exists(sPath) Then
                ' InStrRev gives a 1-based position, so Substring(i), which is 0-based, starts
                ' just after the separator.
                i = InStrRev(sPath, Slash)
                If i = 0 Then
                    i = InStrRev(sPath, ":")
                    If i = 0 Then
                        Exit Sub
                    End If
                End If
                If sName = "" Then
                    sPictureName = sPath.Substring(i)
                    ' Keeps the text before the first dot: "yard.front.png" becomes "yard".
                    i = InStr(sPictureName, ".")
                    If i > 0 Then
                        sPictureName = sPictureName.Substring(0, i - 1)
                    End If
                Else
                    sPictureName = sName
                End If
                ' The extension is always .jpg, whatever the source file type.
                sNewPath = gDataPath & Slash & "HTML" & Slash & "dalraTo" & Slash & "Pictures" & Slash & sPictureName & ".jpg"
                ''''''''''''''''''''''''''''''''''''''''''''''''''''''
                '
                ' if there is already a file with the same name, delete it
                '
                ''''''''''''''''''''''''''''''''''''''''''''''''''''''
                If IO.File.Exists(sNewPath) Then
                    Call IO.File.Delete(sNewPath)
                End If

                Call IO.File.Copy(sPath, sNewPath)
            End If
        Catch ex As Exception
            hsWritelogEx("dalraTo", "MovePicture", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Counts wires that have a valve assigned, checking only keys Valve0_0 to Valve2_7 (three
    ''' harnesses of 8 wires), whatever rtiVersion or MaxWires say.
    ''' </summary>
    Public Function CountDefinedWiringValves() As Short
        Dim sKey As String
        Dim sName As String
        Dim i As Short
        Dim j As Short
        Dim cCount As Short

        cCount = 0
        For i = 0 To 2
            For j = 0 To 7
                sKey = i & "_" & j
                sName = hs.GetIniSetting("WIRING", "Valve" & sKey, "", "dalraTo.ini")
                If sName <> "" Then
                    cCount = cCount + 1
                End If
            Next
        Next
        Return cCount

    End Function

    ''' <summary>
    ''' Rewrites the WIRING section from the posted form. It saves the old wire counts and per-wire
    ''' picture entries, clears the section, restores PicturePath and the picture entries, and then
    ''' writes each harness name and wire count and each wire's valve, colour and name. For each
    ''' wire whose valve is in Rain8UnitDictionary, it marks the unit in use, sets its colour tag
    ''' and renames the host device.
    ''' </summary>
    Public Sub AcceptHarnessChanges(ByVal oRequest)
        Dim i, j As Short
        Dim dev As Integer
        Dim sValve As String = ""
        Dim sKey As String
        Dim sColor As String
        Dim sName As String
        Dim sIni As String
        Dim nBanks As Short
        Dim s As Rain8Device
        Dim sDC As String
        Dim nMaxBanks As Short
        Dim nMaxWires(31) As Short
        Dim dic As Dictionary(Of String, String)
        Dim oDevice As Object


        Try
            If rtiVersion = 0 Then
                nMaxBanks = 2
            Else
                nMaxBanks = 31
            End If
            ' The old counts are read before the section is cleared, and they bound the per-wire
            ' loops below, so a wire count raised in this post only affects which fields exist on
            ' the next render.
            For i = 0 To nMaxBanks
                nMaxWires(i) = GetIniNumber("MaxWires" & i, 8, "WIRING")
            Next
            dic = New Dictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)
            For i = 0 To nMaxBanks
                For j = 0 To nMaxWires(i)
                    sKey = i & "_" & j
                    dic.Add(sKey, hs.GetIniSetting("WIRING", "WiringPicture" & sKey, "", "dalraTo.ini"))
                Next
            Next

            sIni = hs.GetIniSetting("WIRING", "PicturePath", "", "dalraTo.ini")
            ' Every key in WIRING is removed here, so any value not written back below is lost;
            ' this is why WiringASP checks "complete" before calling this method.
            Call hs.ClearINISection("WIRING", "dalraTo.ini")
            sDC = ""
            ' The picture settings are not on the form, so they are written back as they were.
            If sIni <> "" Then hs.SaveIniSetting("WIRING", "PicturePath", sIni, "dalraTo.ini")
            For i = 0 To nMaxBanks

                hs.SaveIniSetting("WIRING", "HarnessName" & i, hsForm(oRequest, "HarnessName" & i), "dalraTo.ini")

                sName = "MaxWires" & i
                nBanks = Val(hsForm(oRequest, sName))
                ' Only counts from 1 to 64 are accepted; anything else, including a blank or
                ' non-numeric value that Val turns into 0, keeps the previous count.
                If nBanks > 0 And nBanks < 65 Then
                    hs.SaveIniSetting("WIRING", sName, nBanks, "dalraTo.ini")
                Else
                    hs.SaveIniSetting("WIRING", sName, nMaxWires(i), "dalraTo.ini")
                End If
                For j = 0 To nMaxWires(i)
                    sKey = i & "_" & j
                    If dic(sKey) <> "" Then hs.SaveIniSetting("WIRING", "WiringPicture" & sKey, dic(sKey), "dalraTo.ini")

                    sValve = Trim(hsForm(oRequest, "Valve" & sKey))
                    If sValve <> "" Then
                        ' nBanks is reused here to count the non-space characters; a label with
                        ' exactly one space is the rtsModuleType(4) form.
                        nBanks = Replace(sValve, " ", "").Length
                        If sValve.Length = nBanks + 1 Then
                            ' Fixed offsets assume a 2-character version and a 1-character unit:
                            ' "[AB 37]" gives "AB" + ":" + "3" + ":" + "7", which is "AB:3:7".
                            sValve = sValve.Substring(1, 2) & ":" & sValve.Substring(4, 1) & ":" & sValve.Substring(5, sValve.Length - 6)
                        Else
                            ' The bracketed "Valve" form is stripped and then has its spaces
                            ' turned into colons: "[AB 3 Valve 7]" becomes "AB 3 7", then
                            ' "AB:3:7", the same key shape as the branch above.
                            sValve = Replace(Replace(sValve.Substring(1, sValve.Length - 2), "Valve ", ""), " ", ":")
                        End If


                    End If
                    ' An empty valve is saved as well, so clearing a drop-down removes the
                    ' assignment.
                    hs.SaveIniSetting("WIRING", "Valve" & sKey, sValve, "dalraTo.ini")
                    sColor = hsForm(oRequest, "WireColor" & sKey)

                    hs.SaveIniSetting("WIRING", "WireColor" & sKey, sColor, "dalraTo.ini")

                    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    '
                    ' accept changes by replacing data in .ini file
                    '
                    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    sName = RemoveConsecutiveSpaces(hsForm(oRequest, "WireName" & sKey))
                    If sName = "" Then
                        ' Blank names get a default, for example harness index 1 and wire index 2
                        ' give "Harness2 Wire 3".
                        sName = "Harness" & i + 1 & " Wire " & j + 1
                    End If
                    hs.SaveIniSetting("WIRING", "WireName" & sKey, sName, "dalraTo.ini")

                    ' Wires with no valve stop here, after their settings have been saved.
                    If sValve = "" Then
                        Continue For
                    End If

                    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    '
                    ' see if the wired valve is in our list of defined
                    ' valves in the plugin
                    '
                    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    If Not GlobalData.Rain8UnitDictionary.ContainsKey(sValve) Then
                        hsWritelog("dalraTo", "AcceptHarnessChanges WIRING GROUP Device " & sDC & " is not considered valid")
                        Continue For
                    End If
                    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    '
                    ' mark the valve as in use and change the name
                    '
                    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    s = GlobalData.Rain8UnitDictionary(sValve)
                    With s
                        .InUse = True
                        ' Tags the unit with its harness and colour, for example "H1-Red" for
                        ' harness index 0 with colour "Red".
                        .Color = "H" & i + 1 & "-" & sColor
                        sDC = .DC
                    End With
                    ' The host device is renamed to the wire's location name; wires whose device
                    ' the host lacks are logged and skipped.
                    dev = hs.DeviceExists(sDC)
                    If dev = -1 Then
                        hsWritelog("dalraTo", "AcceptHarnessChanges Device " & sDC & " does not exist")
                        Continue For
                    Else
                        oDevice = hs.GetDevice(dev)
                        If HS3 Then
                            oHS.Device_Name(oDevice) = Trim(sName)
                        Else
                            oDevice.name = Trim(sName)
                        End If
                        ' The device is copied only when hs.Devices has no entry for this code and
                        ' the parent is not standalone.
                        If Not hs.Devices.ContainsKey(sDC) Then
                            If Not RTData.rtbParentIsStandAlone Then
                                hs.CopyDevice(oDevice)
                            End If
                        End If
                    End If

                Next j
            Next i
            s = Nothing
            dic = Nothing
            ' The flush and ASPIniSync run once, after all writes; an exception earlier skips
            ' both.
            hs.FlushIniCache()
            ASPIniSync()
        Catch ex As Exception
            hsWritelogEx("dalraTo", "AcceptHarnessChanges " & sValve, ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Collapses runs of spaces by repeated replacement, for example "a    b" becomes "a  b" and
    ''' then "a b"; leading and trailing spaces are not trimmed here.
    ''' </summary>
    Private Function RemoveConsecutiveSpaces(ByVal sName As String) As String
        Dim sTemp As String
        Dim i As Integer

        sTemp = sName
        Do While True
            i = InStr(sTemp, "  ")
            If i = 0 Then
                Exit Do
            End If
            sTemp = Replace(sTemp, "  ", " ")
        Loop
        Return sTemp
    End Function

End Module
