''' <summary>
''' Serves the communication test web page, either stopping a running test or showing its per-valve
''' results. The public entry passes the request to a private handler, which checks whether the
''' posted form carries an "abort" value. On abort it sends per-valve commands or queue clears for
''' whichever of the three RTData test flags is set, clears all three flags and returns the Rain8
''' page. Otherwise it calls the test routine for the active flag and renders a status table built
''' from per-device error counters. The RTData flags are shared state that decide which branch runs,
''' and any exception is logged and yields an empty string.
''' </summary>
Module CommunicationTest
#Region "Communication Test Page"
    ''' <summary>
    ''' Public entry point; the request is untyped and is only passed on, so all form handling
    ''' happens in the private handler.
    ''' </summary>
    Public Function CommunicationTestPage(ByVal RequestObject) As String
        CommunicationTestPage = CommunicationTest_ASP(RequestObject)
    End Function
    ''' <summary>
    ''' Chooses between stopping and running or refreshing the test from the posted form alone, so
    ''' each page load or refresh comes through here.
    ''' </summary>
    Private Function CommunicationTest_ASP(ByVal oRequest) As String
        Dim sFieldname As String
        ' Holds the Rain8Device of the current dictionary entry while commands are built in the
        ' Rain8Net abort loop.
        Dim w As Rain8Device

        Try
30:         sFieldname = "abort"
            ' The Stop button rendered by FormatScreen is a submit input named "abort", so a
            ' non-empty value means that button was pressed; any other post or a plain refresh
            ' goes to the Else branch.
            If Common.hsForm(oRequest, sFieldname) <> "" Then
                ' figure out which kind of stop it is and stop it
40:             If RTData.rtbRain8NetCommTest = True Then
60:                 For Each d In GlobalData.Rain8UnitDictionary
                        '' d.key is the rmtuaz unique network ID.
                        ' look for the first rain8 valve is unit 1
70:                     If d.Key.Substring(d.Key.Length - 2) = ":1" And d.Key.Substring(0, 3) = RTData.rtsModuleType(ModuleType.Rain8) Then
                            ' Three-byte command sent to each valve of a matching unit.
                            Dim b() As Byte
                            Dim Sn As Short
80:                         For v As Short = 1 To 8 ' assumes 8 valves but is not
                                'checked with rbrtbError = TRUE
                                w = d.Value
90:                             With w
100:                                Sn = Val(.Unit)
                                    ' The middle byte is the unit number from Val(.Unit), and the
                                    ' last byte is 64 plus the valve number, so unit 5 valve 3
                                    ' gives {64, 5, 67}.
                                    b = New Byte() {64, Sn, _
                                    64 + v} ' use the network "numerical" ID - Not d.Key!
                                    'Send with blank for the key because we don't process the response here.  We just reset everything
110:                                RTData.oRain8Class.Rain8NetSend(.index, b, 1, "")
120:
                                End With
130:
                            Next
140:
                        End If
150:
                    Next
                    ' Drops the last device reference once every matching unit has been sent its
                    ' eight commands.
                    w = Nothing
160:
                ElseIf RTData.rtbRain8UPBCommTest = True Then
180:                For Each d In GlobalData.Rain8UnitDictionary
190:                    If d.Key.Substring(0, 3) = RTData.rtsModuleType(ModuleType.Rain8UPB) Then
200:                        RTData.oRain8UPBClass.SetRain8UPBZone(Val(d.Value.DC.Substring(1)), False, False)
210:
                        End If
220:
                    Next
                ElseIf RTData.rtbEtherRainCommTest = True Then
181:                For Each d In GlobalData.Rain8UnitDictionary
                        ' The EtherRain branch walks the same unit dictionary as the Rain8Net
                        ' branch but selects entries by the device's own Valve and Version fields
                        ' rather than by key text.
                        Dim rd As Rain8Device = d.Value
                        ' Only valve "1" of an EtherRain module passes, so each matching unit's
                        ' send queue is cleared once rather than once per valve.
                        If rd.Valve = "1" And rd.Version = RTData.rtsModuleType(ModuleType.Etherrain) Then
111:                        RTData.rtoEtherRain(rd.index).ClearSendQueue()
141:
                        End If
                        rd = Nothing
221:
                    Next
230:
                End If
240:            RTData.rtbRain8NetCommTest = False
250:            RTData.rtbRain8UPBCommTest = False
                ' All three flags are cleared whatever branch ran, so the next non-abort request
                ' calls no test routine and only redraws the table.
                RTData.rtbEtherRainCommTest = False
260:            Common.FormatHTML(23, "", False)
270:            CommunicationTest_ASP = Rain8ASP.Rain8Page(oRequest)
            Else
                ' Initialize the communication test
300:            If RTData.rtbRain8NetCommTest = True Then
                    ' Runs on every non-abort request while the Rain8Net flag is set; if no flag
                    ' is set, only the screen is rendered.
                    RTData.oRain8Class.Rain8NetCommunicationTest()
360:
                ElseIf RTData.rtbRain8UPBCommTest = True Then
370:                RTData.oRain8UPBClass.Rain8UPBCommunicationTest()
                ElseIf RTData.rtbEtherRainCommTest = True Then
                    ' Only one test routine runs per request because the flags are checked in an
                    ' ElseIf chain: Rain8Net first, then UPB, then EtherRain.
                    RTData.oEtherClass.EtherRainCommunicationTest()
430:
                End If
440:
450:            CommunicationTest_ASP = FormatScreen(oRequest)
            End If

        Catch ex As Exception
490:        Common.hsWritelogEx("dalraTo", "CommunicationTestASP", ex.Message)
            ' On failure the caller receives an empty page after the exception message has been
            ' logged.
            CommunicationTest_ASP = ""
        End Try
    End Function
    ''' <summary>
    ''' Renders the results page: a header, a form holding the Stop button, two header rows, then
    ''' one row per device built into an in-memory DataTable so the rows can be sorted by module
    ''' before they are written out.
    ''' </summary>
    Private Function FormatScreen(ByVal oRequest) As String
        ' Colour word used to build the LED image name, or empty when no status image is shown.
        Dim errstat As String

        Try
20:         Dim numcolumns As String = "10"
30:         Dim rows As String = GlobalData.TABLEROWODD
            ' Accumulates the whole page; the Finally below disposes it even when building the
            ' table throws.
            Dim sHTML As New FastString

            Try '2
40:             sHTML.Add("<html><head>")
50:             If GlobalData.excludeHeaderAndFooter = False Then
                    ' Title text plus display version, passed as the first argument to
                    ' CustomHeader.
                    Dim sHdrBuf As New FastString
                    Try '1
                        With sHdrBuf
70:                         .Add("Communications Test")
80:                         .Add(GlobalData.gDisplayVersion)
90:                         sHTML.Add(HTMLIncludes.CustomHeader(.Value, GlobalData.gOnLoad, GlobalData.bca, "x", GlobalData.styleSheet, "", numcolumns, "", "", "", "", oRequest))
                            .Dispose()
100:
                        End With
                    Finally
                        ' Disposes the header buffer even if CustomHeader throws.
                        If Not (sHdrBuf Is Nothing) Then
                            DirectCast(sHdrBuf, IDisposable).Dispose()
                        End If
                    End Try
110:
                Else
120:                sHTML.Add(HTMLIncludes.CustomHeader("", GlobalData.gOnLoad, "", "x", "", "no", numcolumns, "no", "no", "", "yes", oRequest))
130:
                End If


140:            sHTML.Add("<div><center><small>")
150:            sHTML.Add("<form name='sprinklers' method='post'>")
160:            sHTML.Add("<input type='hidden' name='page' value='CommunicationTest'>")
170:            sHTML.Add("<input type='submit' name='abort' value='Stop Communication Test'><br>")
180:            sHTML.Add("<Table width='" & GlobalData.gTableWidth & "' border='5' frame='box'><tr>")
190:            sHTML.Add(HTMLIncludes.FormatCell("Test Cycles Attempted: " & GlobalData.gTestCycles, GlobalData.TABLEHEADER, "3", "Center"))
200:            sHTML.Add(HTMLIncludes.FormatCell("Now Testing Valve: " & GlobalData.gTestValve, GlobalData.TABLEHEADER, "5", "Center"))
                ' The first header row spans 3 and 5 columns, which totals the eight data columns
                ' that follow.
                sHTML.Add("</tr><tr>")
191:            sHTML.Add(HTMLIncludes.FormatCell("Stat", GlobalData.TABLEHEADER, "1", "Center"))
201:            sHTML.Add(HTMLIncludes.FormatCell("Module", GlobalData.TABLEHEADER, "1", "Center"))
210:            sHTML.Add(HTMLIncludes.FormatCell("Zone", GlobalData.TABLEHEADER, "1", "Center"))
220:            sHTML.Add(HTMLIncludes.FormatCell("Wrong<br>OFF<br>Count", GlobalData.TABLEHEADER, "1", "Center"))
230:            sHTML.Add(HTMLIncludes.FormatCell("Wrong<br>ON<br>Count", GlobalData.TABLEHEADER, "1", "Center"))
240:            sHTML.Add(HTMLIncludes.FormatCell("Timeout<br>Count", GlobalData.TABLEHEADER, "1", "Center"))
250:            sHTML.Add(HTMLIncludes.FormatCell("Framing/<br>Command<br>Count", GlobalData.TABLEHEADER, "1", "Center"))
260:            sHTML.Add(HTMLIncludes.FormatCell("Break/<br>Login<br>Count", GlobalData.TABLEHEADER, "1", "Center"))
270:            sHTML.Add("</tr>")
280:

                ' Create the data table and configure the columns to hold the working data (Creates it manually in memory)
                ' This allows for the results to be sorted without resorting to SQL scripts.  Key = UPBLink,+Zone used as the unique index.
                ' http://www.devnetwork.net/viewtopic.php?f=2&t=36165
290:            Dim dsListFieldsSort As New DataSet("Sorter")   ' Datasets can be temporary tables AND can hold multiple tables to manage
                ' Columns are typed so the counters are held as Int32, while Status, Zone and
                ' Module are strings and Module is used for sorting.
                Dim dtListFields As DataTable = dsListFieldsSort.Tables.Add("Items")    ' Table 0 is called Items
                With dtListFields.Columns
300:                .Add("Status", Type.GetType("System.String")) ' build my col in memory and assign a type
310:                .Add("Zone", Type.GetType("System.String")) ' build my col in memory and assign a type
320:                .Add("Module", Type.GetType("System.String")) ' build my col in memory and assign a type
330:                .Add("Off", Type.GetType("System.Int32")) ' build my col in memory and assign a type
340:                .Add("On", Type.GetType("System.Int32")) ' build my col in memory and assign a type
350:                .Add("Timeout", Type.GetType("System.Int32")) ' build my col in memory and assign a type
360:                .Add("Framing", Type.GetType("System.Int32")) ' build my col in memory and assign a type
370:                .Add("Break", Type.GetType("System.Int32")) ' build my col in memory and assign a type
380:
                End With
390:
410:            Dim rowTask As DataRow

                ' Rows come from Rain8DeviceDictionary, not the unit dictionary used on abort; the
                ' device indexer slots 0 to 4 feed the Off, On, Timeout, Framing and Break
                ' columns.
                For Each d In GlobalData.Rain8DeviceDictionary
420:                Dim w As Rain8Device = d.Value
430:                rowTask = dtListFields.NewRow
440:                rowTask("On") = w(1)
450:                rowTask("Off") = w(0)
460:                rowTask("Timeout") = w(2)
470:                rowTask("Framing") = w(3)
480:                rowTask("Break") = w(4)
481:                Dim ZZ As Integer = GlobalData.hs.DeviceExists(d.Value.DC)

                    ' DeviceExists returns a negative value when no device matches the DC code, so
                    ' the zone shows the code followed by "Unused".
                    If ZZ < 0 Then
482:                    rowTask("Zone") = d.Value.DC & " Unused"
                    Else
                        Dim X2 As Object = GlobalData.hs.GetDevice(ZZ)
                        ' The HS3 flag decides how the device name is read: through
                        ' oHS.Device_Name, or through a late-bound name property on the device
                        ' object.
                        If GlobalData.HS3 = True Then
490:                        rowTask("Zone") = d.Value.DC & " " & GlobalData.oHS.Device_Name(X2)
                        Else
491:                        rowTask("Zone") = d.Value.DC & " " & X2.name
                        End If

                    End If

500:                rowTask("Module") = w.Version & " Unit " & w.Unit & " Valve " & w.Valve

510:                If w(2) > 0 Or w(3) > 0 Or w(4) > 0 Or w(1) > 0 Or w(0) > 0 Then
530:                    errstat = "red"
540:
550:
560:
570:
580:
                    ElseIf GlobalData.gTestCycles = 0 Then
590:                    errstat = ""
600:
                    Else
610:                    errstat = "green"
620:
                    End If
630:
640:
650:
660:
670:
680:                If errstat = "" Then
690:                    rowTask("Status") = ""
700:
                    Else
710:                    rowTask("Status") = "<img src = ""/dalraTo/Images/led-" & errstat & ".gif"">"
720:
                    End If
                    ' By this point the status is red if any of the five counters is above zero,
                    ' blank when no test cycles have run, and green otherwise, so 4 cycles with
                    ' all counters at 0 give the led-green.gif image.
                    dtListFields.Rows.Add(rowTask)
730:                w = Nothing
740:
                Next
                ' Sorts by the Module text, which is ordinal text order, so "Unit 10" sorts before
                ' "Unit 2"; row shading then flips whenever the first seven characters change, and
                ' because shading starts at odd with an empty currentModule, the first row is
                ' drawn even.
                Dim dv As DataView = dtListFields.DefaultView
750:            dv.Sort = "Module"
760:            Dim currentModule As String = ""
770:
780:            For Each dr As DataRowView In dv
790:                If dr("Module").ToString.Substring(0, 7) <> currentModule Then
800:                    currentModule = dr("Module").ToString.Substring(0, 7)
810:                    If rows = GlobalData.TABLEROWEVEN Then
820:                        rows = GlobalData.TABLEROWODD
830:
                        Else
840:                        rows = GlobalData.TABLEROWEVEN
850:
                        End If
860:
                    End If
870:                sHTML.Add("<tr>")
880:                sHTML.Add(HTMLIncludes.FormatCell(dr("Status").ToString, rows, "1", "Center")) 'flash
890:                sHTML.Add(HTMLIncludes.FormatCell(dr("Module").ToString, rows, "1", "Left"))
900:                sHTML.Add(HTMLIncludes.FormatCell(dr("Zone").ToString, rows, "1", "Left"))
910:                sHTML.Add(HTMLIncludes.FormatCell(dr("Off").ToString, rows, "1", "Center"))
920:                sHTML.Add(HTMLIncludes.FormatCell(dr("On").ToString, rows, "1", "Center"))
930:                sHTML.Add(HTMLIncludes.FormatCell(dr("Timeout").ToString, rows, "1", "Center"))
940:                sHTML.Add(HTMLIncludes.FormatCell(dr("Framing").ToString, rows, "1", "Center"))
950:                sHTML.Add(HTMLIncludes.FormatCell(dr("Break").ToString, rows, "1", "Center"))
960:                sHTML.Add("</tr>")
970:
980:
                Next
990:
1000:           dtListFields = Nothing
1010:           sHTML.Add("</table></form></small></center></div>")
1020:           If RTData.rtbParentIsStandAlone = False Then
1030:               sHTML.Add(HTMLIncludes.customfooter())
1040:
                End If

                ' The page text is captured before the buffer is disposed.
                FormatScreen = sHTML.Value
                sHTML.Dispose()
            Finally
                If Not (sHTML Is Nothing) Then
                    DirectCast(sHTML, IDisposable).Dispose()
                End If
            End Try

        Catch ex As Exception
1060:       Common.hsWritelog("dalraTo", "CommunicationTest FormatScreen ")
1070:       FormatScreen = ""
        End Try

    End Function

#End Region

End Module
