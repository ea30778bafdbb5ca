' Serves a touch-panel web page and a small file-backed line log. ClientRequest reads the posted
' ClientInput, ClientValue and zone fields and handles three kinds of request: zone selection,
' run/stop and program commands, and slider changes to manual time, auto time and moisture. For
' slider changes it returns SliderResponse's HTML, whose script writes next-start details into the
' parent frame and resubmits a hidden form after 15 seconds. These calls share module state: the
' current server zone and the client/server zone maps, which are indexed directly and so must be
' filled before any request arrives. tsoNet wraps a shared read/write FileStream that appends
' ASCII lines and reads the whole file back through a second stream.
Imports System.IO
Imports System.Text

Partial Module TouchASP
    ''' <summary>
    ''' Set from PriorClientZone only when a zone selection changes the current zone.
    ''' </summary>
    Private iStartZone As Short
    ''' <summary>
    ''' Server zone index the touch page is working on; zone selection, commands and slider posts
    ''' all replace it, but only zone selection saves it to the ini file.
    ''' </summary>
    Private iServerCurrentZone As Short
    ''' <summary>
    ''' Module copy of the next scheduled zone; SliderResponse has a local of the same name, so it
    ''' writes this field through the TouchASP qualifier.
    ''' </summary>
    Private iNextScheduledZone As Short
    Private dNextScheduledTime As Date
    ''' <summary>
    ''' Per server zone, the auto start time last sent to the page; SliderResponse writes it.
    ''' </summary>
    Private dZoneNextTime() As Date
    ''' <summary>
    ''' Maps a client index to a server zone; zone selection wraps indexes into
    ''' 0..iZoneClientUbound, while commands and sliders check them against this array's length.
    ''' </summary>
    Private iZoneMapFromClient() As Short
    ''' <summary>
    ''' Reverse map, used to name the page's hidden nstart field for a server zone.
    ''' </summary>
    Private iZoneMapFromServer() As Short
    Private iZoneClientUbound As Short
    ''' <summary>
    ''' Starts at the Date default, so the first LimitedPrediction call normally runs a prediction.
    ''' </summary>
    Private dLastPredictionTime As Date
    ''' <summary>
    ''' Throttles PredictNextWaterTime to one run per rtiTouchPredictionSeconds; sFrom only labels
    ''' the debug log. The test is strictly greater: with a 30-second limit, a call 30 seconds after
    ''' the last prediction is skipped and a call at 31 seconds runs.
    ''' </summary>
    Public Sub LimitedPrediction(ByVal sFrom As String)
        If DateDiff(DateInterval.Second, dLastPredictionTime, Now) > rtiTouchPredictionSeconds Then
            If rtbDebugLog Then hsWritelog("dalraTo Debug", sFrom & " dLastPredictionTime=" & dLastPredictionTime & ", rtiTouchPredictionSeconds=" & rtiTouchPredictionSeconds)
            ' The stamp is set before predicting, so a prediction that throws still starts a new
            ' waiting period.
            dLastPredictionTime = Now
            PredictNextWaterTime()
        End If
    End Sub
    ' returns script containing next start time information when the client polls to update and when the zone is recalculated within the web page
    Private Function SliderResponse(ByVal iServerZone As Short, ByVal oRequest As Object) As String
        ' Any exception is logged and an empty string is returned instead of a page.
        Try
            Dim iNextScheduledZone As Short
            Dim index As Integer
            Dim iClientZone As Short
            Dim sZoneName As String
            Dim sSTime As String
            Dim saDateString() As String
            Dim sZoneRunlist As String
            Using s As New FastString
                With s
                    .Add("<HTML><Head>")
                    .Add("<script type=""text/javascript"">")
                    .Add("function delaysubmit(){")
                    .Add("if (theForm) theForm.submit();")
                    .Add("}")
                    .Add("  function update() {" & vbCrLf)
                    ' The client index is needed to build the per-zone hidden field name nstart<n>
                    ' below.
                    iClientZone = iZoneMapFromServer(iServerZone)
                    ' Prediction may update rtiNextScheduledZone, so it runs before that value is
                    ' copied into the local, the module field and dNextScheduledTime.
                    LimitedPrediction("SliderResponse")
                    iNextScheduledZone = rtiNextScheduledZone
                    TouchASP.iNextScheduledZone = rtiNextScheduledZone
                    dNextScheduledTime = dZoneAutoTime(rtiNextScheduledZone)
                    ' DeviceExists returns -1 when the device code is unknown, which gives the
                    ' name "Unknown"; HS3 selects which name accessor is used.
                    index = hs.DeviceExists(rtsZoneDeviceCode(iNextScheduledZone))
                    If index > -1 Then
                        Dim ade As Object
                        ade = hs.GetDevice(index)
                        If HS3 Then
                            sZoneName = oHS.Device_Name(ade)
                        Else
                            sZoneName = ade.name
                        End If
                    Else
                        sZoneName = "Unknown"
                    End If
                    sZoneName = DisplayDC(rtsZoneDeviceCode(iNextScheduledZone)) & "&nbsp;" & sZoneName
                    ' The next scheduled zone is formatted with the manual flag False, while the
                    ' posted zone below uses its own rtbZoneManualEnable flag.
                    saDateString = FormatDate(dZoneAutoTime(iNextScheduledZone), iNextScheduledZone, False)
                    sSTime = SeasonalTime(saDateString)
                    ' Left counts markup characters too, so the six-character &nbsp; and the
                    ' display code share the 35-character limit.
                    .Add("if (parent.document.getElementById('nextzone1')) parent.document.getElementById('nextzone1').innerHTML=""&nbsp;&nbsp;&nbsp;&nbsp;" & Left(sZoneName, 35) & """;" & vbCrLf)
                    .Add("if (parent.document.getElementById('nextzone2')) parent.document.getElementById('nextzone2').innerHTML=""&nbsp;&nbsp;&nbsp;&nbsp;" & sSTime & """;" & vbCrLf)


                    ' The run list is rebuilt on every poll and sent as an image source.
                    sZoneRunlist = MakeRunlist(FormatRunList(True, oRequest))
                    .Add("if (parent.document.getElementById('runlistjpg')) parent.document.getElementById('runlistjpg').src=""" & sZoneRunlist & """;" & vbCrLf)
                    dZoneNextTime(iServerZone) = dZoneAutoTime(iServerZone)
                    saDateString = FormatDate(dZoneAutoTime(iServerZone), iServerZone, rtbZoneManualEnable(iServerZone))
                    .Add("if(parent.document.HiddenNext && parent.document.HiddenNext.nstart" & iClientZone & ")parent.document.HiddenNext.nstart" & iClientZone & ".value=""&nbsp;&nbsp;&nbsp;&nbsp;" & SeasonalTime(saDateString) & """;" & vbCrLf)
                    ' ClientRequest passes iServerCurrentZone here, so on that path the
                    ' nextstart1/nextstart2 lines are always written.
                    If iServerZone = iServerCurrentZone Then
                        index = hs.DeviceExists(rtsZoneDeviceCode(iServerCurrentZone))
                        If index > -1 Then
                            Dim aod As Object
                            aod = hs.GetDevice(index)
                            If HS3 Then
                                sZoneName = oHS.Device_Name(aod)
                            Else
                                sZoneName = aod.name
                            End If
                        Else
                            sZoneName = "Unknown"
                        End If
                        ' As with nextzone1, Left truncates the combined display code, &nbsp; and
                        ' name to 35 characters.
                        .Add("if (parent.document.getElementById('nextstart1'))parent.document.getElementById('nextstart1').innerHTML=""&nbsp;&nbsp;&nbsp;&nbsp;" & Left(DisplayDC(rtsZoneDeviceCode(iServerCurrentZone)) & "&nbsp;" & sZoneName, 35) & """;" & vbCrLf)
                        .Add("if (parent.document.getElementById('nextstart2'))parent.document.getElementById('nextstart2').innerHTML=""&nbsp;&nbsp;&nbsp;&nbsp;" & SeasonalTime(saDateString) & """;" & vbCrLf)
                    End If
                    ' update runs on body load and submits theForm after 15000 ms, so the frame
                    ' posts itself again about every 15 seconds.
                    .Add("setTimeout('delaysubmit()',15000);")
                    .Add("}")
                    .Add("</script>" & vbCrLf)
                    .Add("<Body onload='update()'>")
                    ' Standalone and HS3 post to /touch with Page and Frame as hidden fields;
                    ' otherwise the page posts to the .asp path with them in the query string.
                    ' Both send update=x.
                    If rtbParentIsStandAlone Or HS3 Then
                        .Add("<form name='theForm' method='post' action='/touch?frame=touchstatus&Page=touch'><input type='hidden' name='Page' value='touch'><input type='hidden' name='Frame' value='touchstatus'><input type='hidden' name='update' value='x'></form>")
                    Else
                        .Add("<form name='theForm' method='post' action='/dalraTo/dalraTo.asp?Page=touch&frame=touchstatus'><input type='hidden' name='update' value='x'></form>")
                    End If
                    .Add("</body></html>")
                    ' The text is read before Dispose; Using disposes s again at End Using.
                    SliderResponse = .Value
                    .Dispose()
                End With
            End Using
        Catch ex As Exception
            hsWritelogEx("dalraTo", "SliderResponse", ex.Message)
            SliderResponse = ""
        End Try
    End Function

    ''' <summary>
    ''' Routes one touch-page post and returns the text to send back. Zone selection gets an empty
    ''' reply, commands get TouchLEDUpdate output, and slider posts get SliderResponse's page.
    ''' Guests can only select zones.
    ''' </summary>
    Private Function ClientRequest(ByVal oRequest As Object) As String
        ' Declared outside Try so the Catch log can report the posted zone.
        Dim iClientZone As Short
        Try
            Dim sResponse As String
            Dim index As Integer
            Dim iValue As Integer
            Dim iZone As Short
            Dim iTimeSlot As Short
            Dim sDC As String
            Dim sZoneName As String
            Dim sClientControl As String
            Dim sClientValue As String
            Dim sClientZone As String
            Dim sLedGreen As String
            Dim sLedBlue As String


            ' Partial image path; a colour and file suffix are appended later to form the LED
            ' script.
            sLedGreen = "'/dalraTo/Images/led-"
            sClientControl = hsForm(oRequest, "ClientInput")
            sClientValue = hsForm(oRequest, "ClientValue")
            sClientZone = hsForm(oRequest, "zone")
            Select Case sClientControl
                ' Zone selection wraps instead of rejecting: with iZoneClientUbound 7, a value of
                ' 8 becomes 0 and any negative value becomes 7.
                Case "zone"
                    If IsNumeric(sClientValue) Then
                        ' Val goes into a Short, so a numeric value outside the Short range throws
                        ' and the Catch returns "".
                        iClientZone = Val(sClientValue)
                        If iClientZone < 0 Then
                            ' can't be - set to last valid
                            iClientZone = iZoneClientUbound
                        ElseIf iClientZone > iZoneClientUbound Then
                            ' first valid
                            iClientZone = 0
                        End If
                        iZone = iZoneMapFromClient(iClientZone)
                        ' The ini file and iStartZone change only when the selected zone differs
                        ' from the current one.
                        If iZone <> iServerCurrentZone Then
                            iServerCurrentZone = iZone
                            hs.SaveIniSetting("Touch", "CurrentZone", iServerCurrentZone, "dalraTo.ini")
                            iStartZone = PriorClientZone(iZone)
                        End If
                        ClientRequest = ""
                    Else
                        ClientRequest = "" ' client invalid null request
                    End If


                Case Else
                    ' Every control except zone selection returns an empty reply for guests.
                    If gGuest Then
                        Return ""
                    End If
                    Select Case sClientControl
                        Case "command"

                            ' request to start or stop a zone
                            If IsNumeric(sClientZone) Then
                                iClientZone = Val(sClientZone)
                                ' Out-of-range client zones are rejected here, not wrapped as in
                                ' zone selection.
                                If iClientZone < 0 Or iClientZone > iZoneMapFromClient.Length - 1 Then Return ""
                                sResponse = ""
                                iServerCurrentZone = iZoneMapFromClient(iClientZone)
                                ' A non-empty value shorter than 9 characters (10 for the
                                ' Stop_Zone_ test) makes Substring throw; the Catch turns that
                                ' into an empty reply.
                                If sClientValue <> "" AndAlso sClientValue.Substring(0, 9) = "Run_Zone_" Then
                                    ' The device suffix must resolve to the zone the page posted;
                                    ' if not, the command is only logged and sResponse stays
                                    ' empty.
                                    iZone = GetZoneIndex(sClientValue.Substring(9), iServerCurrentZone)
                                    If iZone <> iServerCurrentZone Then
                                        If rtbDebugLog Then hsWritelog("dalraTo Debug", "Touch Button " & sClientValue & " zone " & iZone & " does not match return zone " & iServerCurrentZone & ", command ignored")
                                    Else
                                        ' After a run starts, the LED image for client zone Y<n>
                                        ' is switched to green.gif.
                                        sLedBlue = "parent.document.images['Y" & sClientZone & "'].src=" & sLedGreen & "green.gif';"
                                        ' The zone is marked manual with its failure flag cleared
                                        ' before CheckManualControl acts on it, and then the
                                        ' button becomes Stop Zone.
                                        rtbZoneManualEnable(iZone) = True
                                        rtbZoneManualFailed(iZone) = False
                                        oRealTimeClass.CheckManualControl(iZone)
                                        sResponse = ButtonCommand("zonerun", "Stop_Zone_" & EncodeDevice(rtsZoneDeviceCode(iZone)), MakeTouchControl("Stop Zone " & rtsZoneDeviceCode(iZone))) & sLedBlue
                                        ' wait for evaluate water now thread to complete so zone is shown ON state when next polled
                                        oRealTimeClass.WaitForEvaluateWaterNow()
                                    End If
                                ElseIf sClientValue <> "" AndAlso sClientValue.Substring(0, 10) = "Stop_Zone_" Then
                                    iZone = GetZoneIndex(sClientValue.Substring(10), iServerCurrentZone)
                                    If iZone <> iServerCurrentZone Then
                                        If rtbDebugLog Then hsWritelog("dalraTo Debug", "Touch Button " & sClientValue & " zone " & iZone & " does not match return zone " & iServerCurrentZone & ", command ignored")
                                    ElseIf Override() Then
                                        ' The green prefix variable is overwritten here to hold
                                        ' the blue LED script.
                                        sLedGreen = "parent.document.images['Y" & sClientZone & "'].src=" & sLedGreen & "blue.gif';"
                                        rtbZoneManualEnable(iServerCurrentZone) = False
                                        oRealTimeClass.CheckManualControl(iServerCurrentZone)
                                        sResponse = ButtonCommand("zonerun", "Run_Zone_" & EncodeDevice(rtsZoneDeviceCode(iZone)), MakeTouchControl("Run Zone " & rtsZoneDeviceCode(iZone))) & sLedGreen
                                        StopAutoModeZone(iServerCurrentZone)
                                    Else
                                        StopAutoModeZone(iServerCurrentZone)
                                    End If
                                ElseIf sClientValue = "Pause Program" Then
                                    StopAllNow(False)
                                    ChangeButton("all1", "Resume Program", MakeTouchControl("Resume Program"))
                                    FormatHTML(26, "", True)
                                    rtbASPStop = True
                                ElseIf sClientValue = "Skip Tomorrow" Then
                                    oRealTimeClass.StopTomorrow()
                                    ChangeButton("all0", "Allow Tomorrow", MakeTouchControl("Allow Tomorrow"))
                                ElseIf sClientValue = "Resume Program" Then
                                    ResumeNow()
                                    ChangeButton("all1", "Pause Program", MakeTouchControl("Pause Program"))
                                ElseIf sClientValue = "Allow Tomorrow" Then
                                    oRealTimeClass.StartTomorrow()
                                    ChangeButton("all0", "Skip Tomorrow", MakeTouchControl("Skip Tomorrow"))
                                End If
                                ' sResponse (button and LED script, or "") goes to TouchLEDUpdate,
                                ' and its result is the reply.
                                ClientRequest = TouchLEDUpdate(oRequest, sResponse) ' update the touch LEDs with current values
                            Else
                                ClientRequest = ""
                            End If

                        ' Any other control is treated as a slider post for the zone in the zone
                        ' field.
                        Case Else
                            'request for slider change data
                            If IsNumeric(sClientZone) Then
                                iClientZone = Val(sClientZone)
                                If iClientZone < 0 Or iClientZone > iZoneMapFromClient.Length - 1 Then Return ""
                                iServerCurrentZone = iZoneMapFromClient(iClientZone)
                                sDC = rtsZoneDeviceCode(iServerCurrentZone)
                                ' Only Rain8 devices are handled; other zones get an empty reply.
                                ' The Version:Unit:Valve key gives the zone name used in ini keys,
                                ' and a missing key throws into the Catch.
                                If Rain8DeviceDictionary.ContainsKey(sDC) Then
                                    With Rain8DeviceDictionary(sDC)
                                        sDC = .Version & ":" & .Unit & ":" & .Valve
                                    End With
                                    sZoneName = rtoZoneKeyDictionary(sDC)
                                    sClientValue = hsForm(oRequest, "manual")
                                    If IsNumeric(sClientValue) Then
                                        rtiZoneManualDuration(iServerCurrentZone) = Val(sClientValue)
                                        hs.SaveIniSetting("ZONES", "ManualMins" & sZoneName, rtiZoneManualDuration(iServerCurrentZone), "dalraTo.ini")
                                    End If
                                    sClientValue = hsForm(oRequest, "autotime")
                                    If IsNumeric(sClientValue) Then
                                        ' An area index outside 0..7 falls back to area 0.
                                        index = rtiZoneArea(iServerCurrentZone)
                                        If index < 0 Or index > 7 Then index = 0
                                        iTimeSlot = LastValidTimeSlot(index)
                                        If rtnAreaDurationTime(index, iTimeSlot) > 0 Then
                                            ' The auto minutes are divided by the area's slot
                                            ' duration and the duration factor. For example, 30
                                            ' minutes with area time 1.5 and factor 2 gives 10.
                                            ' Math.Round rounds halves to even, so 2.5 becomes 2.
                                            rtiZoneDurationMonth(iTimeSlot, iServerCurrentZone) = Math.Round(CSng(Val(sClientValue)) / rtnAreaDurationTime(index, iTimeSlot) / rtnDurationFactor)
                                        Else
                                            rtiZoneDurationMonth(iTimeSlot, iServerCurrentZone) = 0
                                        End If
                                        ' Measured and calculated strategies use 100%. Others use
                                        ' this month's time-factor percentage (Now.Month - 1 gives
                                        ' 0..11), so 10 at 50% is stored as a base duration of 20.
                                        If rtiAreaControlStrategy(index) = rtiMEASURED Or rtiAreaControlStrategy(index) = rtiCALCULATED Then
                                            iValue = 100
                                        Else
                                            iValue = rtiAreaTimeFactorPercentage(index, Now.Month - 1)
                                        End If
                                        If iValue > 0 Then
                                            rtiZoneDuration(iTimeSlot, iServerCurrentZone) = Math.Round(CSng(rtiZoneDurationMonth(iTimeSlot, iServerCurrentZone) * 100.0F / iValue))
                                        Else
                                            rtiZoneDuration(iTimeSlot, iServerCurrentZone) = 0
                                        End If
                                        ' AutoTime0_23 builds the value saved for this slot from
                                        ' the new base duration.
                                        hs.SaveIniSetting("ZONES", "AutoMins" & sZoneName, AutoTime0_23(iTimeSlot, sZoneName, rtiZoneDuration(iTimeSlot, iServerCurrentZone), Nothing), "dalraTo.ini")
                                    End If
                                    sClientValue = hsForm(oRequest, "moisture")
                                    If IsNumeric(sClientValue) Then
                                        ' The posted value is a percentage stored as a fraction:
                                        ' 45 becomes 0.45.
                                        rtnZoneCalculatedMoistureLevel(iServerCurrentZone) = Val(sClientValue) / 100
                                    End If
                                    ClientRequest = SliderResponse(iServerCurrentZone, oRequest)
                                Else
                                    ClientRequest = ""
                                End If
                            Else
                                ClientRequest = "" ' invalid command
                            End If
                    End Select
            End Select
        Catch ex As Exception
            ' The log records the posted zone alongside both the wrap bound and the map's upper
            ' index.
            hsWritelogEx("dalraTo", "Touch ClientRequest Client Zone=" & iClientZone & ", iUbound=" & iZoneClientUbound & ", Ubound=" & iZoneMapFromClient.Length - 1, ex.Message)
            ClientRequest = ""
        End Try
    End Function
    ''' <summary>
    ''' Rain8 device codes are replaced by their display form; other codes come back unchanged.
    ''' </summary>
    Function DisplayDC(ByVal sDC As String) As String
        If Rain8DeviceDictionary.ContainsKey(sDC) Then
            Return Rain8DeviceDictionary(sDC).DisplayDC
        Else
            Return sDC
        End If
    End Function
End Module
''' <summary>
''' Appends ASCII lines to a file and reads it back whole, with errors logged instead of thrown.
''' SyncRoot is an object callers can lock around shared use; the class takes no lock itself.
''' </summary>
Public Class tsoNet
    Implements IDisposable
    Private disposed As Boolean = False
    Private ReadOnly m_SyncRoot As Object = New [Object]()
    Private oFileStream As FileStream
    Private sFile As String
    ' Protected implementation of Dispose pattern.
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' The stream is released whether or not disposing is set, and the disposed flag stops a
        ' second release.
        If Not Me.disposed Then
            If disposing Then
                ' Dispose managed resources.
            End If
            If oFileStream IsNot Nothing Then oFileStream.Dispose()
        End If
        Me.disposed = True
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)

    End Sub

    ''' <summary>
    ''' If opening fails, the error is logged and oFileStream stays Nothing. Clear and Close then do
    ''' nothing, and Writeline and ReadAll fail into their Catch blocks.
    ''' </summary>
    Public Sub New(ByVal sFileName As String)
        sFile = sFileName
        Try
            ' OpenOrCreate keeps existing contents, and FileShare.ReadWrite lets ReadAll open the
            ' same file again while this stream is open.
            oFileStream = New FileStream(sFile, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite)
        Catch ex As Exception
            hsWritelog("dalraTo", "tsoNet New " & sFile & " " & ex.Message)
        End Try
    End Sub
    Public ReadOnly Property SyncRoot As [Object]
        Get
            Return Me.m_SyncRoot
        End Get
    End Property
    Public Sub Clear()
        Try
            If oFileStream IsNot Nothing Then
                ' Truncating and seeking back to 0 makes the next Writeline start at the beginning
                ' of the file.
                oFileStream.SetLength(0)
                oFileStream.Seek(0, SeekOrigin.Begin)
            End If
        Catch ex As Exception
            hsWritelogEx("dalraTo", "tsoNet Clear", ex.Message)
        End Try
    End Sub
    Public Sub Close()
        Try
            ' Setting the field to Nothing below makes a repeated Close, or a later Dispose, a
            ' no-op.
            If oFileStream Is Nothing Then Exit Sub
            If rtbDebugLog Then
                If oFileStream.CanRead Then
                    hsWritelog("dalraTo Debug", "TSONet Close " & sFile & " ,FileLength=" & oFileStream.Length)
                Else
                    hsWritelog("dalraTo Debug", "TSONet Close " & sFile & " Cannot be read")
                End If
            End If
            oFileStream.Close()
            oFileStream.Dispose()
            oFileStream = Nothing
        Catch ex As Exception
            hsWritelogEx("dalraTo", "tsoNet Close", ex.Message)
        End Try
    End Sub
    Public Sub Writeline(ByVal s As String)
        Try
            Dim b() As Byte
            Dim enc As New System.Text.ASCIIEncoding()
            ' ASCII encoding replaces any non-ASCII character with '?', and each line ends in CR
            ' LF.
            b = enc.GetBytes(s & vbCrLf)
            oFileStream.Write(b, 0, b.Length)
            ' Each line is flushed so that ReadAll's separate stream sees it at once.
            oFileStream.Flush()
        Catch ex As Exception
            ' Errors whose message contains this text, from writing after the stream was closed,
            ' are not logged.
            If InStr(ex.Message, "The object was used after") = 0 Then hsWritelogEx("dalraTo", "tsoNet Writeline " & sFile, ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' The buffer is sized from the write stream's length, then filled through a new shared stream
    ''' until that many bytes arrive or Read returns 0. An empty file gives an empty array and "".
    ''' If the file shrank, unread bytes stay zero and come back as NUL characters.
    ''' </summary>
    Public Function ReadAll() As String
        Try
            Dim b() As Byte
            ReDim b(oFileStream.Length - 1)
            Dim iLen As Integer
            iLen = oFileStream.Length
            Dim iCount As Integer
            iCount = 0
            Dim iAvail As Integer
            Using oFs As New FileStream(sFile, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)
                While iLen > 0
                    iAvail = oFs.Read(b, iCount, iLen)
                    If iAvail = 0 Then Exit While
                    iCount += iAvail
                    iLen -= iAvail
                End While
                ' Buffer length is logged next to the file's current length so any difference
                ' shows in the debug log.
                iLen = b.Length
                If rtbDebugLog Then hsWritelog("dalraTo Debug", "ReadAll " & sFile & " ,Length=" & iLen & ", FileLength=" & oFs.Length)
                oFs.Close()
            End Using

            Dim oEncoding As New System.Text.ASCIIEncoding()
            ReadAll = oEncoding.GetString(b)
        Catch ex As Exception
            hsWritelog("dalraTo", "tsoNet ReadAll " & ex.Message)
            ReadAll = ""
        End Try
    End Function
End Class
