' Builds and saves the zone setup web page, which assigns irrigation valves to zones within each
' area and stores per-zone minutes, factors and flow values in the ZONES settings. On a GET,
' ZoneASPX calls ZonesToAreas, which fills the shared valve-label dictionaries and then emits one
' table per area through AddZone and AddPulldown. On a POST, ZoneASPX first calls
' AcceptZoneChanges, which clears the ZONES section and rewrites it from the posted fields. It
' translates each posted valve label back to a unit key through the Rain8InUseDictionary left by
' the previous render. Because of that lookup, a page must have been rendered before its post can
' be saved.
Option Strict Off
Option Explicit On

Module ZoneASP

    ''' <summary>
    ''' Sorted copy of the label-to-unit-key map, used to list pulldown options in label order.
    ''' ZonesToAreas creates it, AddPulldown reads it, and ZoneASPX sets it back to Nothing once the
    ''' page is built or has failed.
    ''' </summary>
    Private SortedRain8InUseDictionary As SortedDictionary(Of String, String)

    ''' <summary>
    ''' Thin entry point that returns whatever ZoneASPX produces, including an empty string when
    ''' rendering fails.
    ''' </summary>
    Function ZonePage(ByVal RequestObject As Object) As String

        ZonePage = ZoneASPX(RequestObject)

    End Function

    ''' <summary>
    ''' Returns the complete HTML for the zone page, or an empty string if anything throws. A posted
    ''' form is applied before the new page is rendered, so the returned page shows the values just
    ''' saved.
    ''' </summary>
    Function ZoneASPX(ByVal oRequest As Object) As String

        Dim s As String
        Dim sClientData As String
        Dim iLockCount As Integer

        Try

            iLockCount = 20

            ' A non-empty clientinput field means this request is a post of the form below; guests
            ' may view the page but their posts are ignored.
            sClientData = hsForm(oRequest, "clientinput")
            If sClientData <> "" AndAlso Not gGuest Then
                iLockCount = 30
                ' The hidden complete field is written only when ZonesToAreas produced table
                ' content, so a post from a page whose render failed lacks it and is rejected
                ' instead of wiping the ZONES section with a partial form.
                sClientData = hsForm(oRequest, "complete")
                If sClientData = "" Then
                    iLockCount = 40
                    hsWritelog("dalraTo", "Zone Changes not accepted due to detection of error during load of page")
                    iLockCount = 50
                Else
                    iLockCount = 60
                    ' SaveState runs before AcceptZoneChanges, ahead of the point where the ZONES
                    ' section is cleared and rewritten.
                    SaveState()
                    iLockCount = 70

                    ' AcceptZoneChanges maps posted labels through Rain8InUseDictionary as it
                    ' stood after the last render; the dictionary is rebuilt by ZonesToAreas
                    ' further down, after the save.
                    AcceptZoneChanges(oRequest, False)

                    iLockCount = 80
                End If

                iLockCount = 90
            End If

            iLockCount = 100
            ' Cleared before rendering so that an earlier error number does not carry into this
            ' page.
            gLastErrorNumber = ""

            Using fs As New FastString

                iLockCount = 110
                fs.Add("<html><head>")
                iLockCount = 120
                fs.Add(PicturePopup(oRequest))
                iLockCount = 130
                fs.Add(ZoneTimePopup(oRequest))
                iLockCount = 140
                If bHeaderHelp Then


                    iLockCount = 150
                    AddPopupHelp(fs)
                    iLockCount = 160


                End If

                iLockCount = 170
                AddSaveAndWait(fs)

                iLockCount = 230

                ' With HS3 the sprinkler link bar takes the place of the custom header; otherwise
                ' the title is "Zone Setup" followed by the display version, or a bare header when
                ' header and footer are excluded.
                If HS3 Then

                    fs.Add(AddSprinklerLinks(oRequest))

                    iLockCount = 201

                Else
                    If Not excludeHeaderAndFooter Then
                        Using fsTitle As New FastString

                            With fsTitle
                                iLockCount = 250
                                .Add("Zone Setup")
                                iLockCount = 260
                                .Add(gDisplayVersion)
                                iLockCount = 270
                                fs.Add(CustomHeader(.Value, gOnLoad, bca, "x", styleSheet, "", "", "", "", "", "", oRequest))
                                .Dispose()
                                iLockCount = 280
                            End With


                        End Using
                        iLockCount = 290
                    Else
                        iLockCount = 300
                        ' Header for the excluded case: no title, no colour scheme and no
                        ' stylesheet are passed, and the remaining flags are fixed literals.
                        fs.Add(CustomHeader("", gOnLoad, "", "x", "", "no", "0", "no", "no", "", "yes", oRequest))
                        iLockCount = 310
                    End If
                End If

                iLockCount = 320
                ' Empty positioned container that the tooltip popups draw into.
                fs.Add("<div id=""overDiv"" style=""position:absolute; visibility:hidden; z-index:1000;""></div>") 'For tooltips
                iLockCount = 330
                fs.Add("<div><center><small>")

                iLockCount = 340
                ' The form posts back to the same URL, so the next request re-enters ZoneASPX and
                ' takes the save path above.
                fs.Add("<form name='control' method='post'>")
                iLockCount = 350
                fs.Add("<input type='hidden' name='clientinput' value='yes'>") 'Tells the server that this page accepts client input

                iLockCount = 360
                ' Identifies this form as the zone page to whatever dispatches posted pages.
                fs.Add("<input type='hidden' name='page' value='zone'>")

                ' The Save Changes button, which submits through the SaveAndWait script, is
                ' omitted for guests, matching the guest check on the save path.
                If Not gGuest Then
                    iLockCount = 370
                    fs.Add("<div id=""save""><table><tr><td>")
                    iLockCount = 380
                    fs.Add(FormatCell("<input onClick=""javascript:SaveAndWait();"" type='button' name ='UpdateButton' value='Save Changes'>", TABLEROWEVEN, "1", "Center"))

                    iLockCount = 390
                    iLockCount = 400


                    fs.Add("</table></div>")

                End If


                iLockCount = 410
                ' ZonesToAreas also rebuilds the label dictionaries that the next post will rely
                ' on; an empty result here means its render failed.
                Dim sZones As String = ZonesToAreas(False)
                fs.Add(sZones)
                iLockCount = 420
                fs.Add("<IFRAME frameborder=0 scrolling='no' name='hiddenframe' cols='0' rows='0' width='0' height='0' size='0'></IFRAME>")


                ' Marks the form as fully rendered; see the complete check on the save path above.
                If sZones <> "" Then
                    fs.Add("<input type='hidden' name='complete' value='1'>")
                End If
                iLockCount = 430

                fs.Add("</form></small></center></div>")
                iLockCount = 440
                ' When the parent is standalone the document is closed directly instead of through
                ' the shared footer.
                If Not rtbParentIsStandAlone Then
                    iLockCount = 450
                    fs.Add(customfooter())
                    iLockCount = 460
                Else
                    iLockCount = 470
                    fs.Add("</body></html>")
                    iLockCount = 480
                End If

                ' The sorted map is needed only while AddPulldown builds the options, so it is
                ' dropped once the HTML has been assembled.
                SortedRain8InUseDictionary = Nothing

                iLockCount = 490
                s = fs.Value
                fs.Dispose()


            End Using

            ZoneASPX = s


        Catch ex As Exception
            iLockCount = 520
            hsWritelogEx("dalraTo", "ZoneASP", ex.Message)
            SortedRain8InUseDictionary = Nothing
            ZoneASPX = ""
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds the label dictionaries from Rain8UnitDictionary and then returns one table per
    ''' displayed area, built by AddZone. On an exception it logs the error and returns an empty
    ''' string, which ZoneASPX uses as its signal to leave out the complete marker.
    ''' </summary>
    Function ZonesToAreas(ByVal bFromInterview As Boolean) As String

        Dim bZoneInUse As Boolean
        Dim bZoneHeader As Boolean
        Dim iZone As Integer
        Dim bFactorColumn As Boolean
        Dim bSoilRainColumns As Boolean
        Dim iArea As Short
        Dim r8Dbuf As Rain8Device
        Dim stemp As String
        Dim iLockDC As Integer
        Dim sLCtemp As String
        Dim iLockCount As Integer

        Try


            iLockCount = 20
            bSoilRainColumns = InterviewBoolean("InterviewDone" & 34) Or (Not bFromInterview)

            iLockCount = 50

            ' Both maps are recreated on every call with case-insensitive keys, so labels that
            ' differ only in letter case count as the same key.
            Rain8InUseDictionary = New Dictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)

            SortedRain8InUseDictionary = New SortedDictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)

            iLockCount = 70

            ' Walks every known unit; only units flagged InUse and having a non-blank display name
            ' end up in the pulldown maps.
            For Each kvp As KeyValuePair(Of String, Rain8Device) In Rain8UnitDictionary


                Dim r8D As Rain8Device
                r8D = kvp.Value
                iLockCount = 80

                r8Dbuf = r8D
                iLockCount = 90


                If rtbDebugLog Then
                    iLockCount = 100
                    hsWritelog("dalraTo Debug", "ZonesToAreas Rain8UnitDictionary " & kvp.Key & ", inUse=" & r8Dbuf.InUse)
                    iLockCount = 110
                End If

                iLockCount = 120
                If r8Dbuf.InUse Then
                    iLockCount = 130
                    ' DeviceExists returns -1 for a DC value that has no matching device. Such a
                    ' unit is logged and still listed, under the name "Unknown".
                    iLockDC = hs.DeviceExists(r8Dbuf.DC)
                    iLockCount = 140


                    If iLockDC = -1 Then
                        iLockCount = 150
                        hsWritelog("dalraTo", "ZonesToAreas Device not defined for unit " & r8Dbuf.Unit & "- Valve " & r8Dbuf.Valve & " DeviceCode " & r8Dbuf.DC)
                        iLockCount = 160
                        sLCtemp = "Unknown"
                        iLockCount = 170
                    Else
                        Dim ob As Object
                        ob = hs.GetDevice(iLockDC)
                        If HS3 Then
                            ' The name is fetched through the oHS helper under HS3 and from the
                            ' device object's name property otherwise.
                            sLCtemp = oHS.Device_Name(ob)
                        Else
                            sLCtemp = ob.name
                        End If
                        iLockCount = 190
                    End If
                    iLockCount = 200
                    ' A unit whose device name is blank is left out of both maps, so it cannot be
                    ' chosen in any pulldown.
                    If sLCtemp <> "" Then
                        iLockCount = 210
                        ' Label format: the bracketed version and unit are upper-cased, but the
                        ' valve and device name are kept as they are. For Version "r8", Unit "a",
                        ' Valve 3 and name Lawn, the non-matching branch gives "[R8 A Valve 3]
                        ' Lawn", while the Rain8Support module type gives "[R8 A3] Lawn" with the
                        ' valve appended directly.
                        If r8Dbuf.Version = rtsModuleType(ModuleType.Rain8Support) Then

                            iLockCount = 220
                            stemp = ("[" & r8Dbuf.Version & " " & r8Dbuf.Unit).ToUpper & r8Dbuf.Valve & "] " & sLCtemp
                            iLockCount = 230
                        Else
                            iLockCount = 240
                            stemp = ("[" & r8Dbuf.Version & " " & r8Dbuf.Unit).ToUpper & " Valve " & r8Dbuf.Valve & "] " & sLCtemp
                            iLockCount = 250
                        End If
                        iLockCount = 260
                        ' The trimmed label is the key the browser posts back and the unit key is
                        ' the value. Dictionary.Add throws on a duplicate label, which sends
                        ' control to the catch below, so the whole page comes back empty.
                        Rain8InUseDictionary.Add(Trim(stemp), kvp.Key)
                        SortedRain8InUseDictionary.Add(Trim(stemp), kvp.Key)

                        iLockCount = 270
                    Else
                        iLockCount = 280
                        If rtbDebugLog Then
                            iLockCount = 290
                            hsWritelog("dalraTo Debug", "ZonesToAreas DeviceName is blank for " & r8Dbuf.DC)
                            iLockCount = 300
                        End If
                        iLockCount = 310
                    End If
                    iLockCount = 320
                End If
                iLockCount = 330


                'remove references that are not passed back
                r8Dbuf = Nothing
                iLockCount = 340

            Next
            r8Dbuf = Nothing
            iLockCount = 350

            iZone = 0

            iLockCount = 360
            bZoneHeader = True
            ' When more than one area is in use, each area gets its own numbered header class, for
            ' example TABLEHEADER & 2 for the second area; otherwise all areas share TABLEHEADER.
            bZoneInUse = AreasUsedCount() > 1

            Using fs As New FastString

                iLockCount = 370
                For iArea = 0 To rtiAreaUbound

                    If bZoneInUse Then
                        gAreaHeader = TABLEHEADER & iArea + 1
                    Else
                        gAreaHeader = TABLEHEADER
                    End If

                    iLockCount = 380
                    ' An area table is shown for area 0, for any area that rtbAreaIsUsed reports
                    ' as used and, outside expert mode, for any area whose interview MaxZones
                    ' setting is above 0.
                    bFactorColumn = rtbAreaIsUsed(iArea) Or iArea = 0
                    iLockCount = 390 'see how many zones are defined. If none then skip the Zone
                    If Not rtbExpertMode Then
                        iLockCount = 400
                        bFactorColumn = bFactorColumn Or (Val(hs.GetIniSetting("Interview", "MaxZones" & iArea, "0", "dalraTo_Interview.ini")) > 0)

                        iLockCount = 410
                    End If

                    iLockCount = 420
                    If bFactorColumn Then
                        iLockCount = 430
                        AddZone(fs, iArea, bFromInterview)

                        iLockCount = 440
                    ElseIf Not bZoneHeader Then
                        iLockCount = 450
                        bZoneHeader = True
                        iLockCount = 460
                        AddZone(fs, iArea, bFromInterview)
                        iLockCount = 470
                    End If
                    iLockCount = 480
                Next

                iLockCount = 490
                ' The accumulated tables from all displayed areas form the return value.
                ZonesToAreas = fs.Value

                fs.Dispose()

                iLockCount = 500


            End Using


        Catch ex As Exception
            ' The failure is logged and the empty return tells ZoneASPX that rendering did not
            ' complete.
            iLockCount = 520
            hsWritelogEx("dalraTo", "ZonesToAreas", ex.Message)
            ZonesToAreas = ""
        End Try

    End Function

    ''' <summary>
    ''' Appends one area's table to fs: a title row, a column header row, a hidden MaxZones field
    ''' and one row per zone slot. Rows whose slot already has a valve are emitted first, followed
    ''' by empty slots. Fields for hidden columns are still posted as hidden inputs carrying their
    ''' stored values, so AcceptZoneChanges, which clears and rewrites the ZONES section, does not
    ''' lose them. Exceptions are logged and rethrown to ZonesToAreas.
    ''' </summary>
    Private Sub AddZone(ByRef fs As FastString, ByVal iArea As Short, ByVal bFromInterview As Boolean)
        Dim iI As Integer
        Dim bFactorColumn As Boolean
        Dim bSystemColumn As Boolean
        Dim bSoilRainColumns As Boolean
        Dim bFertColumn As Boolean
        Dim bFlowColumn As Boolean
        Dim iMaxZones As Short
        Dim iManCtr As Short
        Dim sGroupClass As String
        Dim sRowClass As String
        Dim jS As Integer
        Dim iPos As Integer
        Dim iZoneIdx As Short
        Dim sStemp2 As String
        Dim zone As String
        Dim sFlowAbbrev As String
        Dim sFlowMaxAbbrev As String
        Dim sSoilAbbrev As String
        Dim sCropAbbrev As String
        Dim sFertAbbrev As String
        Dim sAutoMinsAbbrev As String
        Dim sManualMinsAbbrev As String
        Dim sSyringMinsAbbrev As String
        Dim sValveAbbrev As String
        Dim sDeviceCode As String
        Dim sTimeUnits As String
        Dim sFlowUnits As String
        Dim sZoneName As String
        Dim sCtemp As String
        Dim sTimeVariationSite As String
        Dim sTimeVariationPicture As String
        Dim lc1060 As Integer

        Try
            lc1060 = 20

            ' The default slot count comes from the wiring valve count when rtiVersion is 0 and is
            ' 12 otherwise. A stored MaxZones value for the area overrides it, and the result is
            ' raised to at least 1.
            If rtiVersion = 0 Then
                lc1060 = 30
                iMaxZones = CountDefinedWiringValves()
                lc1060 = 40
            Else
                lc1060 = 50
                iMaxZones = 12
                lc1060 = 60
            End If
            lc1060 = 70

            iMaxZones = GetIniNumber("MaxZones" & iArea, iMaxZones, "ZONES")

            lc1060 = 80
            If iMaxZones < 1 Then
                lc1060 = 90
                iMaxZones = 1
                lc1060 = 100
            End If

            lc1060 = 110
            bFlowColumn = True
            lc1060 = 120

            ' Outside the interview, or in expert mode, every column starts enabled.
            If rtbExpertMode Or Not bFromInterview Then
                lc1060 = 130
                bSystemColumn = True
                lc1060 = 140
                bFertColumn = True
                lc1060 = 150
                bSoilRainColumns = True
                lc1060 = 160
                bFactorColumn = True
                lc1060 = 170
                ' After interview step 35 in non-expert mode, the flow column appears only if some
                ' slot of this area already has a Flow or FlowMax value stored; the loop stops at
                ' the first slot that has one.
                If InterviewBoolean("InterviewDone" & 35) And Not rtbExpertMode Then
                    lc1060 = 180
                    bFlowColumn = False
                    lc1060 = 190
                    For iI = 0 To iMaxZones - 1
                        lc1060 = 200
                        sFlowAbbrev = "Flow" & iArea & "_"
                        lc1060 = 210
                        sFlowMaxAbbrev = "FlowMax" & iArea & "_"

                        lc1060 = 220
                        If hs.GetIniSetting("ZONES", sFlowMaxAbbrev & iI, "", "dalraTo.ini") <> "" Then
                            lc1060 = 230
                            bFlowColumn = True
                            lc1060 = 240
                            Exit For
                        End If
                        If hs.GetIniSetting("ZONES", sFlowAbbrev & iI, "", "dalraTo.ini") <> "" Then
                            lc1060 = 260
                            bFlowColumn = True
                            lc1060 = 270
                            Exit For
                        End If
                        lc1060 = 290
                    Next iI
                    lc1060 = 300
                End If
                lc1060 = 310
            Else
                'expert does see all columns interview does not display some columns until they are needed
                lc1060 = 320
                bSystemColumn = True
                lc1060 = 330
                bFertColumn = True
                lc1060 = 340
                ' Inside the interview, the soil/rain and factor columns follow interview steps 33
                ' and 34 respectively.
                bSoilRainColumns = InterviewBoolean("InterviewDone" & 33)
                lc1060 = 350
                bFactorColumn = InterviewBoolean("InterviewDone" & 34)
                lc1060 = 360
            End If

            lc1060 = 370
            Dim bFertDataAvailable As Boolean = rtoFertDictionary.Count > 0

            lc1060 = 380
            ' For rtiVersion 0 or 1 the fertiliser data, soil/rain and factor columns are switched
            ' off regardless of the settings above.
            If rtiVersion = 0 Or rtiVersion = 1 Then
                lc1060 = 390
                bFertDataAvailable = False
                lc1060 = 400
                bSoilRainColumns = False
                lc1060 = 410
                bFactorColumn = False
                lc1060 = 420
            End If
            lc1060 = 430
            ' The factor column (headed Water Flow) requires the flow column as well. For example,
            ' a non-expert page after step 35 with no stored flow values ends up with
            ' bFactorColumn False.
            bFactorColumn = bFactorColumn And bFlowColumn
            lc1060 = 440
            ' sGroupClass is passed as the third FormatCell argument for the Valve header and
            ' cells. It is "1" when every optional column is enabled, "2" without the factor
            ' column, "3" with just the system column and "4" otherwise.
            If bFertColumn = True And bSystemColumn = True And (bFertDataAvailable = True Or bSoilRainColumns = True) And bFactorColumn = True Then
                lc1060 = 450
                sGroupClass = "1"
                lc1060 = 460
            ElseIf bFertColumn = True And bSystemColumn = True And (bFertDataAvailable = True Or bSoilRainColumns = True) Then
                lc1060 = 470
                sGroupClass = "2"
                lc1060 = 480
            ElseIf bSystemColumn = True Then
                lc1060 = 490
                sGroupClass = "3"
                lc1060 = 500
            Else
                lc1060 = 510
                sGroupClass = "4"
                lc1060 = 520
            End If
            lc1060 = 530

            With fs
                lc1060 = 540
                .Add("<table border='0'>&nbsp;</table><Table width='" & gTableWidth & "' border='5' frame='box'><tr>")
                lc1060 = 550

                ' The area title cell, numbered from 1, for example "Area 1 Zones" for iArea 0.
                .Add(FormatCell("Area " & (iArea + 1) & " Zones", gAreaHeader, "4", "Center"))

                lc1060 = 560
                .Add("</tr><tr>")
                'note that maxZones is tracked as a var within each Area
                zone = "<input size='1' type='hidden' name='MaxZones" & iArea & "' value='" & iMaxZones & "'>"
                .Add(zone)

                lc1060 = 830
                .Add(FormatCell("Valve", gAreaHeader, sGroupClass, "Center"))

                lc1060 = 840
                If bSystemColumn Then
                    lc1060 = 850
                    .Add(FormatCell("Minutes", gAreaHeader, "1", "Center"))
                    lc1060 = 860
                    If bFertColumn Then
                        lc1060 = 870
                        ' The Factors header needs either fertiliser data or the soil/rain column;
                        ' the Water Flow header follows bFactorColumn.
                        If bFertDataAvailable Or bSoilRainColumns Then
                            lc1060 = 880
                            .Add(FormatCell("Factors", gAreaHeader, "1", "Center"))
                            lc1060 = 890
                        End If
                        lc1060 = 900
                        If bFactorColumn Then
                            lc1060 = 960
                            .Add(FormatCell("Water Flow", gAreaHeader, "1", "Center"))
                            lc1060 = 970
                        End If
                        lc1060 = 980
                    End If
                    lc1060 = 990

                End If

                lc1060 = 1000

                .Add("</tr>")
            End With
            lc1060 = 1010

            iManCtr = 0
            lc1060 = 1020

            ' Field and setting names share the pattern {prefix}{area}_{slot}; for example, area 1
            ' slot 4 uses Valve1_4 and AutoMins1_4.
            sValveAbbrev = "Valve" & iArea & "_"
            lc1060 = 1030
            sAutoMinsAbbrev = "AutoMins" & iArea & "_"
            lc1060 = 1040
            sManualMinsAbbrev = "ManualMins" & iArea & "_"
            lc1060 = 1050
            sSyringMinsAbbrev = "SyringMins" & iArea & "_"
            lc1060 = 1060
            sFlowAbbrev = "Flow" & iArea & "_"
            lc1060 = 1070
            sFlowMaxAbbrev = "FlowMax" & iArea & "_"
            lc1060 = 1080
            sSoilAbbrev = "Efficiency" & iArea & "_"
            lc1060 = 1090
            sCropAbbrev = "Crop" & iArea & "_"
            lc1060 = 1100
            sFertAbbrev = "Fert" & iArea & "_"
            lc1060 = 910
            ' Unit captions follow the metric setting: ltr and lpm, or gal and gpm.
            If rtbMetricTemp Then
                sTimeUnits = "ltr"
                lc1060 = 920
                sFlowUnits = "lpm"
                lc1060 = 930
            Else
                lc1060 = 940
                sTimeUnits = "gal"
                sFlowUnits = "gpm"
                lc1060 = 950
            End If
            lc1060 = 1110
            jS = 0
            lc1060 = 1120

            lc1060 = 1130
            ' First pass: only slots that already have a Valve setting, so assigned zones are
            ' listed at the top of the table.
            For iI = jS To iMaxZones - 1

                lc1060 = 1140
                'read the zone
                zone = hs.GetIniSetting("ZONES", sValveAbbrev & iI, "", "dalraTo.ini")
                lc1060 = 1150
                If zone <> "" Then

                    lc1060 = 1160
                    ' Rows alternate between odd and even classes by how many rows this pass has
                    ' emitted, not by slot index.
                    If iManCtr Mod 2 = 0 Then
                        lc1060 = 1170
                        sRowClass = TABLEROWODD
                        lc1060 = 1180
                    Else
                        lc1060 = 1190
                        sRowClass = TABLEROWEVEN
                        lc1060 = 1200
                    End If
                    lc1060 = 1210
                    fs.Add("<tr>")
                    lc1060 = 1220
                    ' The stored Valve value is a unit key. When the unit is known, its DC value
                    ' is shown under the pulldown, extended with " : " and the raw value when
                    ' DisplayDC returns something different.
                    If Rain8UnitDictionary.ContainsKey(zone) Then
                        lc1060 = 1230
                        sDeviceCode = Rain8UnitDictionary(zone).DC
                        sTimeVariationSite = DisplayDC(sDeviceCode)

                        If sDeviceCode <> sTimeVariationSite Then
                            sTimeVariationSite = sTimeVariationSite & " : " & sDeviceCode
                        End If

                        sTimeVariationPicture = "<br>" & sTimeVariationSite
                        lc1060 = 1240
                    Else
                        lc1060 = 1250
                        sDeviceCode = ""
                        sTimeVariationPicture = ""
                        lc1060 = 1260
                    End If

                    lc1060 = 1270

                    ' The pulldown receives the setting name, reads the stored selection itself
                    ' and posts under the same name.
                    fs.Add(FormatCell(AddPulldown(sValveAbbrev & iI) & sTimeVariationPicture, sRowClass, sGroupClass, "Center"))
                    lc1060 = 1280
                    If bSystemColumn Then
                        lc1060 = 1290
                        ' The Syring minutes field is added only when rtiVersion is neither 0 nor
                        ' 1.
                        If rtiVersion = 0 Or rtiVersion = 1 Then
                            lc1060 = 1300
                            sCtemp = ""
                            lc1060 = 1310
                        Else
                            lc1060 = 1320
                            sCtemp = "<br>Syring&nbsp;<input type='text' size='3' name='" & sSyringMinsAbbrev & iI & "' value='" & HtmlAttr(hs.GetIniSetting("ZONES", sSyringMinsAbbrev & iI, "", "dalraTo.ini")) & "'>"
                            lc1060 = 1330

                        End If
                        lc1060 = 1340

                        ' A clock link to the per-time-slot popup is added unless
                        ' rtiAreaStartTime(iArea, 1) equals 1500. For area 0 slot 3 the popup
                        ' address is /zonetime0_3. The variable that held the DC text is reused
                        ' here for the link.
                        If rtiAreaStartTime(iArea, 1) <> 1500 Then
                            lc1060 = 1350
                            sZoneName = iArea & "_" & iI

                            lc1060 = 1360
                            sTimeVariationPicture = "<a href=""#"" onClick=""popup3('/zonetime" & sZoneName & "'); return false;""><img alt='Zone Time Variation by Time Slot ' src='/dalraTo/clock.gif'" & "height='12' width='12'></a>&nbsp;"

                            lc1060 = 1370
                        Else
                            lc1060 = 1380
                            sTimeVariationPicture = ""
                            lc1060 = 1390

                        End If
                        lc1060 = 1400

                        ' The stored AutoMins value holds one entry per time slot separated by
                        ' semicolons, and only the first entry is shown. A trailing ":n" part is
                        ' dropped when n evaluates to 0; for example "10:0;12" shows as "10",
                        ' while "10:5;12" shows as "10:5".
                        sStemp2 = hs.GetIniSetting("ZONES", sAutoMinsAbbrev & iI, "", "dalraTo.ini")
                        lc1060 = 1410
                        iPos = InStr(sStemp2, ";")

                        lc1060 = 1420
                        If iPos > 0 Then
                            lc1060 = 1430
                            sStemp2 = sStemp2.Substring(0, iPos - 1)
                            lc1060 = 1440
                        End If
                        lc1060 = 1450

                        iPos = InStr(sStemp2, ":")

                        lc1060 = 1460
                        If iPos > 0 Then
                            lc1060 = 1470
                            If Val(sStemp2.Substring(iPos)) = 0 Then
                                lc1060 = 1480
                                sStemp2 = sStemp2.Substring(0, iPos - 1)
                                lc1060 = 1490
                            End If

                            lc1060 = 1500
                        End If
                        lc1060 = 1510

                        fs.Add(FormatCell(sTimeVariationPicture & "Auto&nbsp;<input type='text' size='3' name='" & sAutoMinsAbbrev & iI & "' value='" & HtmlAttr(sStemp2) & "'><br>Manual&nbsp;<input type='text'" & " size='3' name='" & sManualMinsAbbrev & iI & "' value='" & HtmlAttr(hs.GetIniSetting("ZONES", sManualMinsAbbrev & iI, "", "dalraTo.ini")) & "'>" & sCtemp, sRowClass, "1", "Right"))
                        lc1060 = 1520
                        If bFertColumn Then
                            lc1060 = 1530
                            ' The Fert box is editable only when the area has a fertiliser device
                            ' code; otherwise the value is carried in a hidden field.
                            If rtsAreaFertDeviceCode(iArea) <> "" Then
                                lc1060 = 1540
                                sCtemp = "<br>Fert&nbsp;<input type='text' size='3' name='" & sFertAbbrev & iI & "' value='" & HtmlAttr(hs.GetIniSetting("ZONES", sFertAbbrev & iI, "", "dalraTo.ini")) & "'>"
                                lc1060 = 1550
                            Else
                                lc1060 = 1560
                                sCtemp = "<input type='hidden' name='" & sFertAbbrev & iI & "' value='" & HtmlAttr(hs.GetIniSetting("ZONES", sFertAbbrev & iI, "", "dalraTo.ini")) & "'>"
                                lc1060 = 1570
                            End If
                            lc1060 = 1580
                            ' With the soil/rain column the Soil (Efficiency), Rain (Crop) and
                            ' Fert inputs share one cell; without it all three travel as hidden
                            ' fields.
                            If bSoilRainColumns Then
                                lc1060 = 1590
                                sCtemp = "Soil&nbsp;<input type='text' size='3' name='" & sSoilAbbrev & iI & "' value='" & HtmlAttr(hs.GetIniSetting("ZONES", sSoilAbbrev & iI, "", "dalraTo.ini")) & "'><br>Rain&nbsp;<input type='text' size='3' name='" & sCropAbbrev & iI & "' value='" & HtmlAttr(hs.GetIniSetting("ZONES", sCropAbbrev & iI, "", "dalraTo.ini")) & "'>" & sCtemp
                                lc1060 = 1600
                                fs.Add(FormatCell(sCtemp, sRowClass, "1", "Right"))
                                lc1060 = 1610
                            Else
                                fs.Add("<input type='hidden' name='" & sFertAbbrev & iI & "' value='" & HtmlAttr(hs.GetIniSetting("ZONES", sFertAbbrev & iI, "", "dalraTo.ini")) & "'>" & "<input type='hidden' name='" & sSoilAbbrev & iI & "' value='" & HtmlAttr(hs.GetIniSetting("ZONES", sSoilAbbrev & iI, "", "dalraTo.ini")) & "'>" & "<input type='hidden' name='" & sCropAbbrev & iI & "' value='" & HtmlAttr(hs.GetIniSetting("ZONES", sCropAbbrev & iI, "", "dalraTo.ini")) & "'>")
                            End If
                            lc1060 = 1620
                            If bFactorColumn Then
                                'the 30 day water rate is generated on zonesetup
                                lc1060 = 1630
                                ' With a water meter on the area, an editable daily maximum is
                                ' shown, followed by the 30-day rate, rounded to 2 decimals, of
                                ' the first zone whose device code matches this slot's DC value.
                                If rtsAreaWaterMeter(iArea) <> "" Then
                                    lc1060 = 1640
                                    sCtemp = "<br>Max&nbsp;<input type='text' size='3' name='" & sFlowMaxAbbrev & iI & "' value='" & HtmlAttr(hs.GetIniSetting("ZONES", sFlowMaxAbbrev & iI, "", "dalraTo.ini")) & "'>&nbsp;" & sTimeUnits & "/day"
                                    For iZoneIdx = 0 To rtiZoneUbound
                                        If rtsZoneDeviceCode(iZoneIdx) = sDeviceCode Then
                                            sCtemp = sCtemp & "<br>30Day:" & Math.Round(rtnZoneWaterRate(iZoneIdx), 2) & "&nbsp;" & sFlowUnits
                                            Exit For
                                        End If
                                    Next iZoneIdx
                                    lc1060 = 1650
                                Else
                                    lc1060 = 1660
                                    sCtemp = "<input type='hidden' name='" & sFlowMaxAbbrev & iI & "' value='" & HtmlAttr(hs.GetIniSetting("ZONES", sFlowMaxAbbrev & iI, "", "dalraTo.ini")) & "'>"
                                    lc1060 = 1670
                                End If
                                lc1060 = 1680
                                fs.Add(FormatCell("Calc&nbsp;<input type='text' size='3' name='" & sFlowAbbrev & iI & "' value='" & HtmlAttr(hs.GetIniSetting("ZONES", sFlowAbbrev & iI, "", "dalraTo.ini")) & "'>" & "&nbsp;" & sTimeUnits & "/min" & sCtemp, sRowClass, "1", "Center"))
                                lc1060 = 1690
                            Else
                                ' With the factor column off, Flow and FlowMax are still posted as
                                ' hidden fields with their stored values.
                                fs.Add("<input type='hidden' name='" & sFlowAbbrev & iI & "' value='" & HtmlAttr(hs.GetIniSetting("ZONES", sFlowAbbrev & iI, "", "dalraTo.ini")) & "'>" & "<input type='hidden' name='" & sFlowMaxAbbrev & iI & "' value='" & HtmlAttr(hs.GetIniSetting("ZONES", sFlowMaxAbbrev & iI, "", "dalraTo.ini")) & "'>")
                            End If
                            lc1060 = 1700
                        Else
                            lc1060 = 1710
                            ' With the fertiliser column off, Fert, Efficiency, Crop and FlowMax
                            ' are posted as hidden fields; Flow is not among them.
                            fs.Add("<input type='hidden' name='" & sFertAbbrev & iI & "' value='" & HtmlAttr(hs.GetIniSetting("ZONES", sFertAbbrev & iI, "", "dalraTo.ini")) & "'>" & "<input type='hidden' name='" & sSoilAbbrev & iI & "' value='" & HtmlAttr(hs.GetIniSetting("ZONES", sSoilAbbrev & iI, "", "dalraTo.ini")) & "'>" & "<input type='hidden' name='" & sCropAbbrev & iI & "' value='" & HtmlAttr(hs.GetIniSetting("ZONES", sCropAbbrev & iI, "", "dalraTo.ini")) & "'>" & "<input type='hidden' name='" & sFlowMaxAbbrev & iI & "' value='" & HtmlAttr(hs.GetIniSetting("ZONES", sFlowMaxAbbrev & iI, "", "dalraTo.ini")) & "'>")
                            lc1060 = 1720
                        End If
                        lc1060 = 1730
                    Else
                        lc1060 = 1740
                        ' Without the system column, the minute fields are carried as hidden
                        ' inputs so their stored values post back unchanged.
                        fs.Add("<input type='hidden' name='" & sSyringMinsAbbrev & iI & "' value='" & HtmlAttr(hs.GetIniSetting("ZONES", sSyringMinsAbbrev & iI, "", "dalraTo.ini")) & "'>")
                        lc1060 = 1750
                        fs.Add("<input type='hidden' name='" & sAutoMinsAbbrev & iI & "' value='" & HtmlAttr(hs.GetIniSetting("ZONES", sAutoMinsAbbrev & iI, "", "dalraTo.ini")) & "'>")
                        lc1060 = 1760
                        fs.Add("<input type='hidden' name='" & sManualMinsAbbrev & iI & "' value='" & HtmlAttr(hs.GetIniSetting("ZONES", sManualMinsAbbrev & iI, "", "dalraTo.ini")) & "'>")
                        lc1060 = 1770
                    End If
                    lc1060 = 1780

                    fs.Add("</tr>")
                    lc1060 = 1790
                    iManCtr = iManCtr + 1
                    lc1060 = 1800

                End If
                lc1060 = 1810
            Next iI

            lc1060 = 1820
            iManCtr = 0
            lc1060 = 1830
            ' Second pass: slots with no Valve setting, shown as blank rows after the assigned
            ' ones, with the row striping restarted.
            For iI = jS To iMaxZones - 1
                lc1060 = 1840
                If hs.GetIniSetting("ZONES", sValveAbbrev & iI, "", "dalraTo.ini") = "" Then
                    lc1060 = 1850
                    If iManCtr Mod 2 = 0 Then
                        lc1060 = 1860
                        sRowClass = TABLEROWODD
                        lc1060 = 1870
                    Else
                        lc1060 = 1880
                        sRowClass = TABLEROWEVEN
                        lc1060 = 1890
                    End If
                    lc1060 = 1900

                    fs.Add("<tr>")
                    lc1060 = 1910
                    ' These rows' editable inputs start empty, because there is no valve for them
                    ' yet.
                    fs.Add(FormatCell(AddPulldown(sValveAbbrev & iI), sRowClass, sGroupClass, "Center"))
                    lc1060 = 1920
                    If bSystemColumn Then
                        lc1060 = 1930
                        If rtiVersion = 0 Or rtiVersion = 1 Then
                            lc1060 = 1940
                            sCtemp = ""
                            lc1060 = 1950
                        Else
                            lc1060 = 1960
                            sCtemp = "<br>Syring&nbsp;<input type='text' size='3' name='" & sSyringMinsAbbrev & iI & "' value=''>"
                            lc1060 = 1970
                        End If
                        lc1060 = 1980
                        fs.Add(FormatCell("Auto&nbsp;<input type='text' size='3' name='" & sAutoMinsAbbrev & iI & "' value=''><br>Manual&nbsp;<input type='text' size='3' name='" & sManualMinsAbbrev & iI & "' value=''>" & sCtemp, sRowClass, "1", "Right"))
                        lc1060 = 1990
                        If bFertColumn Then
                            lc1060 = 2000
                            If rtsAreaFertDeviceCode(iArea) <> "" Then
                                lc1060 = 2010
                                sCtemp = "<br>Fert&nbsp;<input type='text' size='3' name='" & sFertAbbrev & iI & "' value=''>"
                                lc1060 = 2020
                            Else
                                lc1060 = 2030
                                sCtemp = "<input type='hidden' name='" & sFertAbbrev & iI & "' value=''>"
                                lc1060 = 2040
                            End If
                            lc1060 = 2050
                            If bSoilRainColumns Then
                                lc1060 = 2060
                                ' The second input in this cell is captioned Crop here and Rain in
                                ' the first pass; both post as the Crop field.
                                sCtemp = "Soil&nbsp;<input type='text' size='3' name='" & sSoilAbbrev & iI & "' value=''><br>Crop&nbsp;<input type='text' size='3' name='" & sCropAbbrev & iI & "' value=''>" & sCtemp
                                lc1060 = 2070
                                fs.Add(FormatCell(sCtemp, sRowClass, "1", "Right"))
                                lc1060 = 2080
                            End If
                            lc1060 = 2090
                            If bFactorColumn Then
                                lc1060 = 2100
                                If rtsAreaWaterMeter(iArea) <> "" Then
                                    lc1060 = 2110
                                    sCtemp = "<br>Max&nbsp;<input type='text' size='3' name='" & sFlowMaxAbbrev & iI & "' value=''>"
                                    lc1060 = 2120
                                Else
                                    lc1060 = 2130
                                    sCtemp = "<input type='hidden' name='" & sFlowMaxAbbrev & iI & "' value=''>"
                                    lc1060 = 2140
                                End If
                                lc1060 = 2150
                                fs.Add(FormatCell("Calc&nbsp;<input type='text' size='3' name='" & sFlowAbbrev & iI & "' value=''>" & sCtemp, sRowClass, "1", "Center"))
                                lc1060 = 2160
                            End If
                            lc1060 = 2170
                        Else
                            lc1060 = 2180
                            ' Hidden fields in this branch still echo the stored settings for the
                            ' empty slot.
                            fs.Add("<input type='hidden' name='" & sFertAbbrev & iI & "' value='" & HtmlAttr(hs.GetIniSetting("ZONES", sFertAbbrev & iI, "", "dalraTo.ini")) & "'>" & "<input type='hidden' name='" & sSoilAbbrev & iI & "' value='" & HtmlAttr(hs.GetIniSetting("ZONES", sSoilAbbrev & iI, "", "dalraTo.ini")) & "'>" & "<input type='hidden' name='" & sCropAbbrev & iI & "' value='" & HtmlAttr(hs.GetIniSetting("ZONES", sCropAbbrev & iI, "", "dalraTo.ini")) & "'>" & "<input type='hidden' name='" & sFlowMaxAbbrev & iI & "' value='" & HtmlAttr(hs.GetIniSetting("ZONES", sFlowMaxAbbrev & iI, "", "dalraTo.ini")) & "'>")
                            lc1060 = 2190
                        End If
                        lc1060 = 2200
                    End If

                    lc1060 = 2210
                    fs.Add("</tr>")
                    lc1060 = 2220
                    iManCtr = iManCtr + 1
                    lc1060 = 2230
                End If
                lc1060 = 2240
            Next iI
            lc1060 = 2250


            fs.Add("</table>")
            lc1060 = 2260

        Catch ex As Exception
            lc1060 = 2280
            hsWritelogEx("dalraTo", "AddZone", ex.Message)
            ' Rethrowing lets ZonesToAreas' handler turn the failure into an empty page.
            Throw

        End Try

    End Sub

    ''' <summary>
    ''' Every attribute in this module is delimited by single quotes, so after HTML-encoding, any
    ''' remaining apostrophe is replaced with &amp;#39; to keep values from closing the attribute
    ''' early.
    ''' </summary>
    Private Function HtmlAttr(ByVal sValue As String) As String
        Return System.Net.WebUtility.HtmlEncode(sValue).Replace("'", "&#39;")
    End Function

    ''' <summary>
    ''' Returns a select element named after the setting, listing the valve labels that may be
    ''' chosen for this slot, or an empty string when no labels exist or an exception occurs.
    ''' </summary>
    Private Function AddPulldown(ByVal sIniName As String) As String

        'this does not add the edit-able element, this just adds the drop down
        Dim bSel As Boolean
        Dim I As Short
        Dim sDisplayName As String
        Dim ok As Boolean = True
        Dim r8D As Rain8Device
        Dim sDC As String
        Dim sValidDC As String
        Dim sStemp As String
        Dim sStemp2 As String
        Dim lockCount As Integer


        Try


            lockCount = 20
            ' With no valid units the slot gets no pulldown at all, and its Valve field is then
            ' missing from the post.
            If Rain8InUseDictionary.Count = 0 Then
                lockCount = 30
                AddPulldown = ""
                lockCount = 40

                Exit Function

            End If

            lockCount = 60

            sDC = hs.GetIniSetting("ZONES", sIniName, "", "dalraTo.ini")
            lockCount = 70

            ' Values longer than 3 characters that are unit keys are replaced by that unit's DC
            ' value before validation; the same length test decides the lookup when names are
            ' displayed below.
            If sDC.Length > 3 Then
                lockCount = 80

                'convert DC to just DC
                If Rain8UnitDictionary.ContainsKey(sDC) Then
                    lockCount = 90

                    sDC = Rain8UnitDictionary.Item(sDC).DC

                    lockCount = 160

                End If
                lockCount = 170

            End If
            lockCount = 180

            ' The validated value is compared with each label key to decide which option is
            ' preselected.
            sValidDC = ValidateWiringDC(sDC, True)

            Using fs As New FastString

                With fs

                    lockCount = 220

                    .Add("<select class='formdropdown' name='" & sIniName & "' size='1'>")
                    lockCount = 230
                    ' A leading blank option is preselected when nothing valid is stored. Its
                    ' posted value is empty or a single space, which AcceptZoneChanges trims to
                    ' empty and skips.
                    If sValidDC = "" Then
                        lockCount = 240
                        .Add("<option selected=' '></option>")
                        lockCount = 250

                    Else
                        lockCount = 260

                        .Add("<option value=' '></option>")
                        lockCount = 270

                    End If


                    lockCount = 280
                    ' Options follow the sorted label order. sStemp becomes the part of the unit's
                    ' Rain8Units setting before the first comma, for example "X1" from "X1,more".
                    For Each key As KeyValuePair(Of String, String) In SortedRain8InUseDictionary

                        lockCount = 300
                        sStemp = hs.GetIniSetting("Rain8Units", key.Value, "", "dalraTo.ini")
                        lockCount = 310

                        I = InStr(sStemp, ",")
                        lockCount = 320

                        If I > 0 Then
                            lockCount = 330
                            sStemp = sStemp.Substring(0, I - 1)
                            lockCount = 340
                        End If

                        lockCount = 350
                        ' A label is offered when it is the current selection, when sStemp is in
                        ' none of the fertiliser, pump and device dictionaries, or when its device
                        ' entry has InArea below 0, meaning AcceptZoneChanges did not assign it to
                        ' an area.
                        bSel = (key.Key = sValidDC)
                        lockCount = 360

                        If Not bSel Then
                            lockCount = 370
                            bSel = Not rtoFertDictionary.ContainsKey(sStemp) And Not rtoPumpDictionary.ContainsKey(sStemp) And Not Rain8DeviceDictionary.ContainsKey(sStemp)

                            If Not bSel Then
                                bSel = Rain8DeviceDictionary.ContainsKey(sStemp) AndAlso (Rain8DeviceDictionary.Item(sStemp).InArea < 0)
                            End If
                            lockCount = 380
                        End If

                        lockCount = 390
                        If bSel Then
                            lockCount = 400
                            If key.Key = sValidDC Then
                                lockCount = 410
                                ' The current option is written with a selected attribute holding
                                ' the name instead of a value attribute; since its text is the
                                ' same name, it posts the same string as the other options.
                                .Add("<option selected='")
                                lockCount = 420
                            Else
                                lockCount = 430
                                .Add("<option value='")
                                lockCount = 440
                            End If

                            lockCount = 450

                            ' Outside standalone mode the displayed name gets the unit's DC value
                            ' in parentheses, for example "[R8 A Valve 3] Lawn (Q5)".
                            ' AcceptZoneChanges strips everything from the last " (" before
                            ' looking the label up.
                            If rtbParentIsStandAlone And ok Then
                                lockCount = 460
                                sDisplayName = key.Key
                                lockCount = 470
                            Else
                                lockCount = 480
                                sStemp2 = key.Value

                                lockCount = 490
                                ' Keys shorter than 4 characters take their DC value from
                                ' Rain8DeviceDictionary, and longer keys from Rain8UnitDictionary.
                                If sStemp2.Length < 4 Then
                                    lockCount = 500
                                    sDisplayName = key.Key & " (" & Rain8DeviceDictionary.Item(key.Value).DC & ")"

                                    lockCount = 510
                                Else
                                    lockCount = 520
                                    sDisplayName = key.Key & " (" & Rain8UnitDictionary.Item(key.Value).DC & ")"

                                    lockCount = 530
                                End If
                                lockCount = 540

                            End If
                            lockCount = 550
                            .Add(HtmlAttr(sDisplayName))
                            lockCount = 560
                            .Add("'>")
                            lockCount = 570
                            .Add(HtmlAttr(sDisplayName))
                            lockCount = 580
                            .Add("</option>")
                            lockCount = 590

                        End If
                        lockCount = 600


                    Next
                    lockCount = 610
                    .Add("</select>")

                    lockCount = 640
                    r8D = Nothing
                    lockCount = 620
                    sDisplayName = .Value
                    .Dispose()
                    lockCount = 630

                End With
                ' The finished select markup was held in sDisplayName once the builder's text was
                ' read out.
                AddPulldown = sDisplayName
            End Using

        Catch ex As Exception
            ' On failure the slot gets no pulldown, and the error is logged under "Zone
            ' AddPulldown".
            lockCount = 660
            hsWritelogEx("dalraTo", "Zone AddPulldown", ex.Message)
            r8D = Nothing
            AddPulldown = ""

        End Try


    End Function

    ''' <summary>
    ''' Saves a posted zone page back to the ZONES section of dalraTo.ini.
    ''' </summary>
    Sub AcceptZoneChanges(ByVal oRequest As Object, ByVal bFromInterview As Boolean)

        Dim AutominsDictionary As Dictionary(Of String, String)
        Dim iCount As Short
        Dim iRecords(7) As Short
        Dim iArea As Short
        Dim iLast As Short
        Dim r8D As Rain8Device
        Dim sDeviceCode As String
        Dim sZoneAbbrev As String
        Dim iZoneNbr As Short
        Dim AutoString As String
        Dim sIndex As String
        Dim sDC As String
        Dim Efficiency As String
        Dim sCrop As String
        Dim Fert As String
        Dim iZ As Integer
        Dim iFirstZone As Short
        Dim iPos As Short
        Dim sPicsDir As String
        Dim lockCount As Integer


        ' Existing AutoMins strings are cached before the section is cleared, so that AutoTime0_23
        ' can keep the other 23 time slots when only slot 0 is posted.
        AutominsDictionary = New Dictionary(Of String, String)


        Try
            lockCount = 20
            For iArea = 0 To rtiAreaUbound
                lockCount = 30
                iRecords(iArea) = GetIniNumber("MaxZones" & iArea, 12, "ZONES")
                ' For each area the cache takes slots 0 through MaxZones inclusive, keyed
                ' "{area}_{slot}"; with MaxZones 12 that is 13 entries per area.
                For iZ = 0 To iRecords(iArea)
                    sDC = iArea & "_" & iZ
                    AutominsDictionary.Add(sDC, hs.GetIniSetting("ZONES", "Automins" & sDC, "", "dalraTo.ini"))
                    lockCount = 40
                Next
            Next
            lockCount = 70

            ' Every device is marked unassigned first; only units posted in a row below get an
            ' area again, and AddPulldown offers devices still at -1.
            For Each kvp As String In Rain8DeviceDictionary.Keys
                lockCount = 80
                Rain8DeviceDictionary.Item(kvp).InArea = -1
                lockCount = 90
            Next
            lockCount = 100

            ' From here the ZONES section holds only what this method writes back. A row with no
            ' valve, or a label that is not recognised, loses all its settings.
            hs.ClearINISection("ZONES", "dalraTo.ini")
            lockCount = 110


            For iArea = 0 To rtiAreaUbound
                lockCount = 120
                ' The MaxZones values read before the clear are restored first, since the clear
                ' removed them too.
                hs.SaveIniSetting("ZONES", "MaxZones" & iArea, iRecords(iArea), "dalraTo.ini")
                lockCount = 130
            Next
            lockCount = 140

            iCount = 0
            sPicsDir = hs.GetIniSetting("WIRING", "PicturePath", "", "dalraTo.ini")


            lockCount = 150
            For iArea = 0 To rtiAreaUbound
                lockCount = 400

                sZoneAbbrev = iArea & "_"
                lockCount = 410

                iFirstZone = 0
                lockCount = 420

                iLast = iRecords(iArea) - 1

                lockCount = 430

                lockCount = 440


                ' When MaxZones is 0 the loop would cover no slots. If slot 0 was nevertheless
                ' posted with a valve, MaxZones is raised to 1 and slot 0 is processed.
                If iLast = -1 Then
                    lockCount = 450
                    sIndex = sZoneAbbrev & "0"
                    lockCount = 460

                    If Trim(hsForm(oRequest, "Valve" & sIndex)) <> "" Then
                        lockCount = 470

                        hs.SaveIniSetting("ZONES", "MaxZones" & iArea, "1", "dalraTo.ini")
                        lockCount = 480

                        iLast = 0
                        lockCount = 490
                    End If

                    lockCount = 500
                End If
                lockCount = 510

                ' Slots 0 through MaxZones-1 of each area are read from the post.
                For iZoneNbr = iFirstZone To iLast
                    lockCount = 520


                    sIndex = sZoneAbbrev & iZoneNbr
                    lockCount = 530

                    sDeviceCode = Trim(hsForm(oRequest, "Valve" & sIndex))
                    lockCount = 540

                    ' Outside standalone mode the option text carries a " (DC)" suffix from
                    ' AddPulldown. InStrRev finds its last occurrence, so "[R8 A3] Lawn (Q5)"
                    ' becomes "[R8 A3] Lawn".
                    If ((Not rtbParentIsStandAlone) = True) Then

                        lockCount = 550
                        iPos = InStrRev(sDeviceCode, " (")
                        lockCount = 560
                        If iPos > 0 Then
                            lockCount = 570
                            sDeviceCode = sDeviceCode.Substring(0, iPos - 1)
                            lockCount = 580
                        End If

                        lockCount = 590
                    End If
                    lockCount = 600

                    If sDeviceCode <> "" Then
                        lockCount = 610

                        ' The label must exist in the map built by the render that produced this
                        ' form; an unknown label is logged and the row is not saved.
                        If Rain8InUseDictionary.ContainsKey(sDeviceCode) = False Then
                            lockCount = 620
                            hsWritelog("dalraTo", "AcceptZoneChanges Valve " & sDeviceCode & " does not exist in inUse Dictionary")
                            lockCount = 630

                        Else
                            lockCount = 640
                            ' The label is swapped for its unit key, which is what the Valve
                            ' setting stores and what AddZone looks up in Rain8UnitDictionary.
                            sDeviceCode = Rain8InUseDictionary.Item(sDeviceCode)

                            lockCount = 650
                            If Rain8UnitDictionary.ContainsKey(sDeviceCode) Then
                                r8D = Rain8UnitDictionary.Item(sDeviceCode)
                                lockCount = 660
                                lockCount = 670
                                ' Records which area the unit belongs to; the matching reset above
                                ' covers the entries of Rain8DeviceDictionary.
                                r8D.InArea = iArea

                                lockCount = 680
                                hs.SaveIniSetting("ZONES", "Valve" & sIndex, sDeviceCode, "dalraTo.ini")

                                lockCount = 690
                                sDC = r8D.DC

                                'Interview does not save the automin wind forecast settings and therefore they become reset to the defaults 
                                'since this is a user interface issue, this can be corrected first the factor may provide a way to preserve data, initially we just store the automins
                                lockCount = 700
                                ' Only time slot 0 is taken from the post. The remaining slots
                                ' come from the cached string or are filled with the posted value,
                                ' so the stored string always has 24 entries.
                                AutoString = AutoTime0_23(0, sIndex, hsForm(oRequest, "AutoMins" & sIndex), AutominsDictionary)
                                lockCount = 710
                                hs.SaveIniSetting("ZONES", "AutoMins" & sIndex, AutoString, "dalraTo.ini")

                                lockCount = 720
                                ' Manual, Syring, Flow and FlowMax are stored exactly as posted,
                                ' blank included.
                                hs.SaveIniSetting("ZONES", "ManualMins" & sIndex, hsForm(oRequest, "ManualMins" & sIndex), "dalraTo.ini")
                                lockCount = 730
                                hs.SaveIniSetting("ZONES", "SyringMins" & sIndex, hsForm(oRequest, "SyringMins" & sIndex), "dalraTo.ini")

                                lockCount = 740
                                hs.SaveIniSetting("ZONES", "Flow" & sIndex, hsForm(oRequest, "Flow" & sIndex), "dalraTo.ini")
                                lockCount = 750
                                hs.SaveIniSetting("ZONES", "FlowMax" & sIndex, hsForm(oRequest, "FlowMax" & sIndex), "dalraTo.ini")
                                lockCount = 760

                                ' Blank posted factors fall back to fixed defaults: Efficiency
                                ' 0.75, Crop 1.0 and Fert 0.0.
                                Efficiency = hsForm(oRequest, "Efficiency" & sIndex)
                                lockCount = 770
                                If Efficiency = "" Then
                                    lockCount = 780
                                    Efficiency = "0.75"
                                    lockCount = 790

                                End If
                                lockCount = 800

                                hs.SaveIniSetting("ZONES", "Efficiency" & sIndex, Efficiency, "dalraTo.ini")
                                lockCount = 810

                                sCrop = hsForm(oRequest, "Crop" & sIndex)
                                lockCount = 820
                                If sCrop = "" Then
                                    lockCount = 830
                                    sCrop = "1.0"
                                    lockCount = 840

                                End If
                                lockCount = 850

                                hs.SaveIniSetting("ZONES", "Crop" & sIndex, sCrop, "dalraTo.ini")
                                lockCount = 860

                                Fert = hsForm(oRequest, "Fert" & sIndex)
                                lockCount = 870
                                If Fert = "" Then
                                    lockCount = 880
                                    Fert = "0.0"
                                    lockCount = 890
                                End If
                                lockCount = 900

                                hs.SaveIniSetting("ZONES", "Fert" & sIndex, Fert, "dalraTo.ini")


                                lockCount = 910
                                r8D = Nothing
                                lockCount = 920

                            End If
                            lockCount = 930
                        End If
                        lockCount = 940


                    End If
                    lockCount = 950

                Next iZoneNbr
                lockCount = 960

            Next iArea
            r8D = Nothing
            lockCount = 970
            ' The cached settings are flushed once after all areas are written, and ASPIniSync
            ' runs last so that it sees the complete new section.
            hs.FlushINICache()
            lockCount = 980


            ASPIniSync()
        Catch ex As Exception
            ' A failure part-way leaves the section holding only the rows written before it; the
            ' error is logged and not rethrown.
            lockCount = 1000
            hsWritelogEx("dalraTo", "AcceptZoneChanges", ex.Message)
            r8D = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Returns the semicolon-separated list of 24 per-slot minute values for one zone, with
    ''' iTimeSlot replaced by sMinutes, or an empty string on error. The current string is taken
    ''' from the cache dictionary when one is given, and otherwise from the stored AutoMins{sIndex}
    ''' setting.
    ''' </summary>
    Public Function AutoTime0_23(ByVal iTimeSlot As Int16, ByVal sIndex As String, ByVal sMinutes As String, Optional ByVal AutominsDictionary As Dictionary(Of String, String) = Nothing) As String
        Dim AutoMins As String
        Dim autoMinsArray() As String
        Dim iI As Int16
        Dim iOldUbound As Int16
        Dim lockCount As Integer
        Try
            If AutominsDictionary Is Nothing Then
                AutoMins = hs.GetIniSetting("ZONES", "AutoMins" & sIndex, "", "dalraTo.ini")
            Else
                lockCount = 20
                ' Indexing the dictionary throws when sIndex was not cached; the catch below then
                ' returns an empty string.
                AutoMins = AutominsDictionary(sIndex)
            End If
            lockCount = 30

            If AutoMins = "" Then
                lockCount = 40
                ' With nothing stored, the posted value fills every slot; for example "10" becomes
                ' 24 copies of "10" joined by semicolons.
                autoMinsArray = New String() {sMinutes}

                lockCount = 50
            Else
                lockCount = 60
                autoMinsArray = Split(AutoMins, ";")
                lockCount = 70
                ' Replacing an entry by index throws if iTimeSlot is past the end of the split
                ' list; callers in this module pass 0, which always exists.
                autoMinsArray(iTimeSlot) = sMinutes
                lockCount = 80
            End If
            lockCount = 90
            ' Short lists are padded with the posted value. For example, stored "10;15" with slot
            ' 0 set to "20" becomes "20;15" followed by 22 further "20" entries.
            If autoMinsArray.Length - 1 < 23 Then
                lockCount = 100
                iOldUbound = CShort(autoMinsArray.Length - 1)
                ReDim Preserve autoMinsArray(23)
                lockCount = 110
                For iI = iOldUbound + 1 To 23

                    lockCount = 120
                    autoMinsArray(iI) = sMinutes

                    lockCount = 130
                Next iI
                lockCount = 140
            Else
                lockCount = 150
                ' Longer lists are cut to exactly 24 entries.
                ReDim Preserve autoMinsArray(23) 'this should never happen but could if a human editted the ini file

                lockCount = 160

            End If
            lockCount = 170
            AutoTime0_23 = Join(autoMinsArray, ";")

        Catch ex As Exception
            lockCount = 190
            ' The error is logged and an empty string is returned, so the caller saves an empty
            ' AutoMins value.
            hsWritelogEx("dalraTo", "AutoTime0_23", ex.Message)
            AutoTime0_23 = ""
        End Try
    End Function
    ''' <summary>
    ''' Saves only the posted MaxZones count for one area. Values from 0 to 64 are stored as given,
    ''' and anything else is stored as 12; non-numeric text evaluates to 0 and is stored as 0.
    ''' </summary>
    Sub AcceptZonesPerArea(ByVal oRequest As Object, ByVal iArea As Short)

        'this handles a specific subset of the data from "hsform"
        Dim iMaxZones As Short
        Dim sform As String

        sform = "MaxZones" & iArea
        ' CShort throws an OverflowException for values outside the Short range, and with no
        ' handler here it propagates to the caller.
        iMaxZones = CShort(Val(hsForm(oRequest, sform)))
        If iMaxZones >= 0 And iMaxZones < 65 Then
            hs.SaveIniSetting("ZONES", sform, CStr(iMaxZones), "dalraTo.ini")
        Else
            hs.SaveIniSetting("ZONES", sform, "12", "dalraTo.ini")
            'note- the calling handler will call aspiniSync
        End If

    End Sub

End Module
