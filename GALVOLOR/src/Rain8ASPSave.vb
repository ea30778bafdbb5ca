' Handles a posted Rain8 setup web form. Action buttons (all-off, X10/RF test sends, Ether
' discovery, aborting a running poll) are carried out first and return at once. Otherwise the form
' must carry the "complete" marker, and its values are written into dalraTo.ini through the helper
' Accept routines. The drivers are then re-initialised under the gSetupSync lock, and the
' Rain8Units section is pruned and rewritten. Finally the same "clientinput" value picks a comm
' test, a unit poll (PollForUnits), a timer read or write (PerformEPROMActions), or an INI flush
' and backup.
Partial Module Rain8ASP
    Private Sub AcceptRain8Changes(ByVal oRequest As Object)
        Dim iLoop As Integer
        Dim iLoop1 As Short
        ' Two slots: index 0 gets the INI key left of "=", index 1 the value right of it.
        Dim sTries() As String = New String(1) {}
        Dim sUnitElements() As String
        Dim iPos As Integer
        Dim sData As String
        Dim iElement As Integer
        Dim sRequestButton As String
        Dim sValue As String
        Dim iValue As Integer
        Dim sINI As String
        ' Case-insensitive set of the first value field of each valid Rain8Units entry, captured
        ' before the section is rewritten so host devices for units that disappear can be removed
        ' later.
        Dim dUniqueAttachedUnits As Dictionary(Of String, String)
        Dim sTemp As String()
        Dim sTemp1 As String()
        Dim sDevice As String
        Dim sAttachedUnits As String
        Dim sTempValue As String
        Dim sTempValue1 As String
        Dim kvpTemp As KeyValuePair(Of String, String)
        Dim kvpTemp1 As KeyValuePair(Of String, Rain8Device)
        Dim kvpTemp2 As KeyValuePair(Of String, Rain8Device)
        Dim kvpTemp3 As KeyValuePair(Of String, Rain8Device)
        Dim iEther As Integer
        Dim lKeepUnits As List(Of String)

        Try
            iLoop = 20
            sRequestButton = hsForm(oRequest, "clientinput")
            iLoop = 30
            sTempValue = hsForm(oRequest, "TestRF")
            iLoop = 40
            sTempValue1 = hsForm(oRequest, "TestX10")

            iLoop = 50
            ' Each master index from 0 through rtiRain8NetMasterUbound has its own button names,
            ' built by Rain8Key.
            For iLoop1 = 0 To rtiRain8NetMasterUbound
                iLoop = 60
                If (sRequestButton = Rain8Key("Rain8AllOff", iLoop1)) Then
                    iLoop = 70
                    oRain8Class.Rain8AllOff(iLoop1)
                    iLoop = 80
                    Exit Sub

                ElseIf sRequestButton = Rain8Key("FindRain8Modules", iLoop1) And gPollingForUnits = True Then
                    iLoop = 100
                    oRain8Class.WaitForPollAbort()
                    iLoop = 110
                    Exit Sub
                End If
                iLoop = 130
            Next
            iLoop = 140
            If sRequestButton = "Rain8UPBAllOff" Then
                iLoop = 150
                oRain8UPBClass.Rain8UPBAllOff()
                iLoop = 160
                Exit Sub
            End If
            ' "TestRF" switches address A1 on over RF, waits 10 seconds on the request thread,
            ' switches it off and saves nothing.
            If sTempValue <> "" Then
                iLoop = 190
                oRain8X10Class.Rain8RFSend("A1", X10CommandEnum.X10On)
                iLoop = 200
                Threading.Thread.Sleep(10000)
                iLoop = 210
                oRain8X10Class.Rain8RFSend("A1", X10CommandEnum.X10Off)
                iLoop = 230
                Exit Sub
            End If
            ' "TestX10" does the same through the CM11A with a 5 second hold.
            If sTempValue1 <> "" Then
                iLoop = 260
                oCM11AClass.SendCM11A("A1", X10CommandEnum.X10On, X10CommandEnum.X10On)
                iLoop = 270
                System.Threading.Thread.Sleep(5000)
                iLoop = 280
                oCM11AClass.SendCM11A("A1", X10CommandEnum.X10Off, X10CommandEnum.X10Off)
                iLoop = 300
                Exit Sub
            End If
            ' Ether discovery also returns without saving any form values.
            sTempValue = hsForm(oRequest, "FindEtherModules")
            If sTempValue <> "" Then
                oEtherClass.Init_Find("")
                System.Threading.Thread.Sleep(5000)
                Exit Sub
            End If
            gLastErrorNumber = "" 'clear errors on entry
            'complete is a hidden field inserted in the rain8HTML code, it is only output if the LoadSMS sub processed correctly
            iLoop = 320
            ' Without the marker the page did not load correctly, so saving its fields could
            ' overwrite good settings with blanks.
            sValue = hsForm(oRequest, "complete")
            If sValue = "" Then
                iLoop = 330
                hsWritelog("dalraTo", "Rain8/Devices Changes not accepted due to detection of error during load of page")
                iLoop = 340
                Exit Sub
            End If
            iLoop = 360
            dUniqueAttachedUnits = New Dictionary(Of String, String)(System.StringComparer.CurrentCultureIgnoreCase)

            iLoop = 370
            ' The section is returned as key=value entries separated by null characters, with
            ' double quotes stripped.
            sDevice = Replace(hs.GetINISection("Rain8Units", "dalraTo.ini"), Chr(34), "")
            iLoop = 380
            If sDevice <> "" Then
                iLoop = 390
                sUnitElements = Split(sDevice, vbNullChar)
                iLoop = 400
                For iElement = 0 To sUnitElements.Length - 1
                    iLoop = 410
                    If sUnitElements(iElement) <> "" Then
                        iLoop = 420
                        iPos = InStr(sUnitElements(iElement), "=")
                        iLoop = 430
                        ' InStr is 1-based, so iPos > 2 demands a key of at least two characters.
                        ' For "K1:K2:K3=V1,V2", iPos is 9, the key is "K1:K2:K3" and the value is
                        ' "V1,V2".
                        If iPos > 2 Then 'valid unit address
                            iLoop = 440
                            sTries(0) = sUnitElements(iElement).Substring(0, iPos - 1)
                            iLoop = 450
                            sTries(1) = sUnitElements(iElement).Substring(iPos)
                            iLoop = 460
                            If sTries(1) <> "" Then
                                iLoop = 470
                                sTemp = Split(sTries(0), ":")
                                iLoop = 480
                                sTemp1 = Split(sTries(1), ",")
                                iLoop = 490
                                ' An entry counts only with at least two comma-separated value
                                ' fields and at least three colon-separated key parts. Its first
                                ' value field is the attached unit, added once whatever its case.
                                If sTemp1.Length - 1 > 0 And sTemp.Length - 1 >= 2 Then
                                    iLoop = 500
                                    sAttachedUnits = sTemp1(0)
                                    iLoop = 510
                                    If Not dUniqueAttachedUnits.ContainsKey(sAttachedUnits) Then
                                        iLoop = 520
                                        dUniqueAttachedUnits.Add(sAttachedUnits, sAttachedUnits)
                                        iLoop = 530
                                    End If
                                    iLoop = 540
                                End If
                                iLoop = 550
                            End If
                            iLoop = 560
                        End If
                        iLoop = 570
                    End If
                    iLoop = 580
                Next
                iLoop = 590
            End If

            iLoop = 600
            ' The section is emptied first, so any setting not written again by the code below or
            ' by the Accept routines is lost.
            hs.ClearINISection("RAIN8SETUP", "dalraTo.ini")

            iLoop = 610
            hs.SaveIniSetting("RAIN8SETUP", "X10CommandDelay", hsForm(oRequest, "X10CommandDelay"), "dalraTo.ini")
            iLoop = 620
            hs.SaveIniSetting("RAIN8SETUP", "Rain8StatusInterval", hsForm(oRequest, "Rain8StatusInterval"), "dalraTo.ini")

            iLoop = 630
            For iLoop1 = 0 To rtiRain8NetMasterUbound
                iLoop = 640
                sINI = Rain8Key("Rain8NetDelay", iLoop1)
                iLoop = 650
                ' Val turns a blank or non-numeric field into 0. Anything under 500 is raised to
                ' 500, so "200" is stored as 500.
                iValue = Val(hsForm(oRequest, sINI))
                iLoop = 660
                If iValue < 500 Then
                    iLoop = 670
                    iValue = 500
                    iLoop = 680
                End If
                iLoop = 690
                hs.SaveIniSetting("RAIN8SETUP", sINI, iValue, "dalraTo.ini")
                iLoop = 700
            Next
            iLoop = 710
            ' These run after the section was cleared and before the drivers re-read the INI. The
            ' order matters because each writes part of the settings that re-initialisation reads
            ' back.
            AcceptRain8MasterCount(oRequest)
            AcceptEtherMasterCount(oRequest)
            iLoop = 720
            AcceptRain8X102Ack(oRequest)
            iLoop = 730
            AcceptEEPROMSetup(oRequest)
            iLoop = 740
            AcceptRain8NetDriver(oRequest)
            iLoop = 750
            AcceptRain8UPBDriver(oRequest)
            iLoop = 760
            AcceptRain8X10Driver(oRequest)
            iLoop = 770
            AcceptRain8RFDriver(oRequest)
            iLoop = 780
            AcceptRain8HcUcSelection(oRequest)
            iLoop = 790
            AcceptRain8NetSelection(oRequest)
            iLoop = 800
            AcceptRain8UPBSelection(oRequest)
            iLoop = 810
            AcceptRain8RFPumpSelection(oRequest)
            iLoop = 820
            AcceptHomeseerDevicesSelection(oRequest)

            ' Raised during re-initialisation; the Finally clears it even if an init call throws.
            rtbInitializationActive = True
            Try
            SyncLock gSetupSync.SyncRoot
                iLoop = 830
                ' Net and Ether are initialised before ASPIni and again after the unit list is
                ' rewritten, so the second pass sees the pruned list.
                oRain8Class.InitRain8Net()
                oEtherClass.InitEtherRain()
                iLoop = 840
                ASPIni()
                iLoop = 850
                lKeepUnits = New List(Of String)

                iLoop = 860
                ' Re-read after ASPIni. Entries are kept only when their first three characters,
                ' upper-cased, equal the Net module type or the first three characters of the UPB
                ' module type.
                sDevice = Replace(hs.GetINISection("Rain8Units", "dalraTo.ini"), Chr(34), "")
                iLoop = 870
                If sDevice <> "" Then
                    Dim sRain8Unit As String = rtsModuleType(Rain8TypeEnum.rUPB).Substring(0, 3)
                    iLoop = 880
                    sUnitElements = Split(sDevice, vbNullChar)
                    iLoop = 890
                    For iPos = 0 To sUnitElements.Length - 1
                        iLoop = 900
                        If Left(sUnitElements(iPos), 3).ToUpper = rtsModuleType(Rain8TypeEnum.rNet) Or _
                            Left(sUnitElements(iPos), 3).ToUpper = sRain8Unit Then
                            iLoop = 910
                            lKeepUnits.Add(sUnitElements(iPos))
                            iLoop = 920
                        End If
                        iLoop = 930
                    Next
                    iLoop = 940
                End If
                iLoop = 950
                ' Cleared before the kept entries are written back, so every other entry type is
                ' dropped from the section.
                hs.ClearINISection("Rain8Units", "dalraTo.ini")

                iLoop = 960
                For Each sData In lKeepUnits
                    iLoop = 970
                    iPos = InStr(sData, "=")
                    iLoop = 980
                    If iPos > 0 Then
                        ' The split is at the first "=", so any later "=" stays in the value.
                        hs.SaveIniSetting("Rain8Units", sData.Substring(0, iPos - 1), sData.Substring(iPos), "dalraTo.ini")
                        iLoop = 1000
                    End If
                    iLoop = 1010
                Next
                iLoop = 1020
                lKeepUnits = Nothing
                iLoop = 1030
                oRain8Class.InitRain8Net()

                iLoop = 1040
                oRain8UPBClass.InitRain8UPB()
                iLoop = 1050
                oRain8X10Class.InitRain8RFX10()
                oEtherClass.InitEtherRain()
                iLoop = 1060
                oCommAndTimer.InitHomeseerApp()
                iLoop = 1070
                ' An attached unit recorded earlier that no Rain8 device now uses is removed from
                ' the hs.Devices dictionary, if present.
                If dUniqueAttachedUnits.Count > 0 Then
                    iLoop = 1080
                    'endure not deleting UPB or ethedevices.
                    'this routine only compare hs units
                    Dim dUnits As Dictionary(Of String, Device) = hs.Devices
                    iLoop = 1110
                    For Each kvpTemp In dUniqueAttachedUnits
                        iLoop = 1120
                        sAttachedUnits = kvpTemp.Key
                        iLoop = 1130
                        If Not Rain8DeviceDictionary.ContainsKey(sAttachedUnits) Then
                            iLoop = 1140
                            If dUnits.ContainsKey(sAttachedUnits) Then
                                iLoop = 1150
                                dUnits.Remove(sAttachedUnits)
                                iLoop = 1160
                            End If
                            iLoop = 1170
                        End If
                        iLoop = 1180
                    Next
                    iLoop = 1190
                    dUnits = Nothing
                    iLoop = 1200
                End If
                iLoop = 1210
                dUniqueAttachedUnits = Nothing
            End SyncLock
            Finally
                rtbInitializationActive = False
            End Try

            iLoop = 1230
            ' The button is read again here; all earlier buttons have already returned, so only
            ' test, poll and timer buttons or a plain save reach this point.
            sRequestButton = hsForm(oRequest, "clientinput")
            iLoop = 1240
            ' Counters restart at valve 1 and zero cycles, and each device's previous result is
            ' cleared before the test pattern goes out.
            If sRequestButton = "CommTest" Then
                gTestValve = 1
                gTestCycles = 0
                iLoop = 1250
                If Rain8DeviceDictionary.Count > 0 Then
                    iLoop = 1280
                    For Each kvpTemp1 In Rain8DeviceDictionary
                        iLoop = 1290
                        kvpTemp1.Value.ResetCommTestResult()
                        iLoop = 1300
                    Next
                    iLoop = 1310
                End If
                iLoop = 1320
                ' The test flag is set before the pattern is sent.
                FormatHTML(23)
                iLoop = 1510
                rtbRain8NetCommTest = True
                oRain8Class.SendRain8NetTestPattern()
                iLoop = 1520
            Else
                If sRequestButton = "CommTestUPB" Then
                    gTestCycles = 0
                    gTestValve = 1
                    iLoop = 1530
                    If Rain8DeviceDictionary.Count > 0 Then
                        iLoop = 1560
                        For Each kvpTemp2 In Rain8DeviceDictionary
                            iLoop = 1570
                            kvpTemp2.Value.ResetCommTestResult()
                            iLoop = 1580
                        Next
                        iLoop = 1590
                    End If
                    iLoop = 1600
                    rtbRain8UPBCommTest = True
                    iLoop = 1610
                    FormatHTML(23)
                    iLoop = 1620
                    oRain8UPBClass.SendRain8UPBTestPattern()
                ElseIf sRequestButton = "CommTestEther" Then
                    gTestCycles = 0
                    gTestValve = 1
                    iLoop = 1531
                    If Rain8DeviceDictionary.Count > 0 Then
                        iLoop = 1561
                        For Each kvpTemp3 In Rain8DeviceDictionary
                            iLoop = 1571
                            kvpTemp3.Value.ResetCommTestResult()
                            iLoop = 1581
                        Next
                        iLoop = 1591
                    End If
                    ' Each Ether master's pending sends are dropped so that only the test pattern
                    ' is queued.
                    For iEther = 0 To rtiEtherRainMasterUbound
                        rtoEtherRain(iEther).ClearSendQueue()
                    Next
                    iLoop = 1601
                    rtbEtherRainCommTest = True
                    iLoop = 1611
                    FormatHTML(23)
                    iLoop = 1621
                    oEtherClass.SendEtherRainTestPattern()
                    iLoop = 1630
                ElseIf PollForUnits(sRequestButton) Then
                    iLoop = 1640
                    gAbortPoll = False
                    Dim bFound As Boolean = False

                    ' Removing an entry during For Each invalidates the dictionary enumerator, so
                    ' the scan stops after one removal and starts again. It ends after a full pass
                    ' removes no Net-type device.
                    While Not bFound
                        bFound = True
                        iLoop = 1650
                        If Rain8DeviceDictionary.Count > 0 Then
                            iLoop = 1660
                            For Each kvpTemp1 In Rain8DeviceDictionary
                                iLoop = 1670
                                If kvpTemp1.Value.Version = rtsModuleType(Rain8TypeEnum.rNet) Then
                                    iLoop = 1680
                                    Rain8DeviceDictionary.Remove(kvpTemp1.Key)
                                    bFound = False
                                    Exit For
                                End If
                                iLoop = 1700
                            Next
                            iLoop = 1710
                        End If
                    End While

                    bFound = False
                    ' The same restart-after-removal scan clears Net-type entries from the unit
                    ' dictionary before rediscovery.
                    While Not bFound
                        bFound = True
                        iLoop = 1720
                        If Rain8UnitDictionary.Count > 0 Then
                            iLoop = 1750
                            For Each kvpTemp3 In Rain8UnitDictionary
                                iLoop = 1760
                                If kvpTemp3.Value.Version = rtsModuleType(Rain8TypeEnum.rNet) Then
                                    iLoop = 1770
                                    Rain8UnitDictionary.Remove(kvpTemp3.Key)
                                    bFound = False
                                    Exit For
                                End If
                                iLoop = 1790
                            Next
                            iLoop = 1800
                        End If
                    End While
                    iLoop = 1810
                    ' gPollingIndex was set by PollForUnits from the digits after the button name.
                    oRain8Class.FindRain8Modules(gPollingIndex)
                    iLoop = 1820
                ElseIf PerformEPROMActions(oRequest) Then
                    iLoop = 1830
                Else
                    iLoop = 1840
                    ' Only a plain save flushes cached INI writes and then backs up the file.
                    hs.FlushIniCache()
                    iLoop = 1850
                    hs.BackupIni("dalraTo.ini")
                    iLoop = 1860
                End If
            End If
        Catch ex As Exception
            iLoop = 1880
            ' Only the message is logged. Settings already written before the exception stay in
            ' the INI.
            hsWritelogEx("dalraTo", "AcceptRain8Changes", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Also sets gPollingIndex as a side effect. Input shorter than 16 characters, or not starting
    ''' with the button name, returns False and leaves it unchanged.
    ''' </summary>
    Private Function PollForUnits(ByVal sInput As String) As Boolean
        If sInput.Length >= 16 Then
            If sInput.Substring(0, 16) = "FindRain8Modules" Then
                ' For "FindRain8Modules2" the name is removed and Val("2") gives index 2. With no
                ' digits Val gives 0.
                gPollingIndex = Val(Replace(sInput, "FindRain8Modules", ""))
                Return True  'in this case, we need to perform the test transmits and wait for the polls to (hopefully) complete
            End If
            Return False
        End If
        Return False
    End Function
    '
    Public Function PerformEPROMActions(ByVal oRequest As Object) As Boolean
        ' "WriteTimers" is tested first, so if both fields are posted only the write runs. Either
        ' action resets the programming objects before use.
        If hsForm(oRequest, "WriteTimers") <> "" Then
            oRain8X10Class.InitProgrammingObjects()
            oRain8X10Class.DownloadRain8Timers()
            Return True
        ElseIf hsForm(oRequest, "ReadTimers") <> "" Then
            oRain8X10Class.InitProgrammingObjects()
            oRain8X10Class.ReadRain8Timers()
            Return True
        End If
        Return False
    End Function
    Public Sub AcceptRain8UPBSelection(ByVal oRequest As Object)
        Dim sData As String
        Dim sTemp As String

        sTemp = hsForm(oRequest, "Rain8UPBUnitDelete")
        If sTemp <> "" Then
            ' Reset before RemoveDeletedUnits is called for the "Rain8UPBUnits" section.
            bIniCleared = False
            RemoveDeletedUnits("Rain8UPBUnits", 0, "", "UPB", oRequest)
        End If
        sTemp = hsForm(oRequest, "Rain8UPBModules")
        sData = sTemp
        ' Both values are stored exactly as posted, blank included.
        hs.SaveIniSetting("RAIN8SETUP", "UPBNetID", hsForm(oRequest, "UPBNetID"), "dalraTo.ini")
        hs.SaveIniSetting("RAIN8SETUP", "Rain8UPBModules", sData, "dalraTo.ini")
    End Sub

End Module
