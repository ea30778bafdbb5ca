' Loads the Rain8 sprinkler settings from dalraTo.ini. It builds the unit and device dictionaries
' for RF, X10 and X102 valve banks, opens the RF and X10 links, and sends valve on/off either
' through CM17A or as an xAP request. It also reads and writes timer EPROMs over a separate
' programming serial port. OpenProgrammingPort closes every other link that uses the same COM port
' and sets a reopen flag for each one it closes. SendProgrammingCommand sets how many reply bytes
' to wait for and queues the bytes through SendRain8Bytes, which allows one write in flight, paced
' by Rain8ProgrammingTimer. Received bytes flow from Programming_OnComm to ProcessProgrammingData,
' which hands each reply of the expected size to ProcessProgrammingResponse. That step either
' sends the timer block, stores a read dump through ShowTimerValues, or calls ReopenPorts to
' restore the closed links.
Imports System.IO

Friend Class Rain8RFX10

    ''' <summary>
    ''' Created in InitRain8RFX10 only when the RF interface option is 0 and the RF port is numeric.
    ''' Rain8RFSend calls it only while gRain8RFPortOpened is true, so with the flag false a Nothing
    ''' value here is never touched.
    ''' </summary>
    Dim oCM17A As CM17A

    Dim TimingLock As CRITICAL_SECTION
	Structure CRITICAL_SECTION
		Dim dummy As Integer
	End Structure

    ''' <summary>
    ''' SendProgrammingCommand sends each non-UPB command as this byte three times.
    ''' ProcessProgrammingResponse then checks the first reply byte against the read, write and ack
    ''' values, and the check differs by gRain8ModuleType.
    ''' </summary>
    Private Const TIMER_WRITE As Byte = &H21        'define the various commands used for timers in Rain8 Units
    Private Const TIMER_WRITE_ACK As Byte = &H22
    Private Const TIMER_READ As Byte = &H23
    Private Const TIMER_READ_ACK As Byte = &H24
    Private Const TIMER_WRITE_UPB_ACK As Byte = &H63
    Private Const TIMER_WRITE_UPB_NACK As Byte = &H42
    ''' <summary>
    ''' The UPB read request goes out whole. Its first byte equals the "P" that SendTimerValues puts
    ''' at the front of a UPB timer block, so SendProgrammingCommand tells the two apart by the
    ''' second byte as well.
    ''' </summary>
    Private TIMER_READ_UPB() As Byte = {&H50, TIMER_READ, &HD}
    Private TIMER_WRITE_UPB() As Byte = {&H50, TIMER_WRITE}

    Private Const ATTENTION_THROWAWAY As Integer = 240


    ''' <summary>
    ''' These are single-byte replies to a downloaded timer block, checked in
    ''' ProcessProgrammingResponse. 99 counts as accepted, and 66 means the EPROM was left
    ''' unchanged.
    ''' </summary>
    Private Const DOWNLOAD_ACK_GOOD As Integer = 99
    Private Const DOWNLOAD_ACK_FAIL As Integer = 66

    Private Const DOWNLOAD_PSEUDO_COMMAND As Short = &H0                    'this was for dsigning my own set of commands.  I no longer use this
    ''' <summary>
    ''' These bits are ORed into option byte 6 by SendTimerValues, and ShowTimerValues tests the
    ''' same offset of a read dump. Some masks share a value, such as &amp;H2 for X102 ack and
    ''' master mode, and &amp;H10 for RF pump and input mode, so what a bit means depends on the
    ''' module type.
    ''' </summary>
    Private Const ENABLE_TIMER_MASK As Short = &H1                          'Enable Timer Mask in programming
    Private Const ENABLE_X102_COMMAND_ACK As Short = &H2                    'Enable transmission of returm ACK from RF Cmd.
    Private Const ENABLE_RF_PUMP As Integer = &H10
    Private Const ENABLE_TIMER_SECONDS_MASK As Short = &H4                  'Enable timer above in seconds
    Private Const ENABLE_MASTER_MODE_MASK As Short = &H2                    'if set the Rain8 is in Master mode
    Private Const ENABLE_INPUT_SWITCH_MASK As Short = &H8                   'if set, a master (Rain8UPB only) switch change will causes a sprinkler reset event
    Private Const ENABLE_INPUT_MODE_MASK As Short = &H10                    'if set, the master (Rain8UPB only) switch will causes a sprinkler ON event

    ''' <summary>
    ''' SendRain8Bytes multiplies this by the number of bytes written to set the reply timeout: a
    ''' three-byte command gets 300 ms, and the 32-byte timer block gets 3200 ms.
    ''' </summary>
    Private Const RAIN8_PROGRAMMING_TIMEOUT As Short = 100                  '100 milli seconds for each byte sent (we once timed out at 50)
    ''' <summary>
    ''' ReadRain8Timers blocks its caller for this long, polling the timer's Enabled flag.
    ''' </summary>
    Private Const READ_TIMEOUT_MILLISECONDS As Short = 10000                'Will try to read EPROM values for 10 seconds

    ''' <summary>
    ''' All four are WithEvents, so the handlers in the events region attach when an object is
    ''' assigned and detach when the field is set to Nothing. InitProgrammingObjects creates the
    ''' programming port and both timers together, and OpenRain8RFPort creates CM17A_Port lazily.
    ''' </summary>
    Private WithEvents Rain8ProgrammingTimer As System.Timers.Timer
    Private WithEvents ReadTimeoutTimer As System.Timers.Timer
    Private WithEvents Programming_Port As Ports.SerialPort
    Private WithEvents CM17A_Port As Ports.SerialPort

    ''' <summary>
    ''' Holds bytes across DataReceived events until gRain8CharactersExpected of them are present,
    ''' so a reply split over several events is put back together. OpenProgrammingPort creates it on
    ''' first use.
    ''' </summary>
    Private ProgrammingReceiveQueue As Queue(Of Byte)

    Private x10ReceiveCommandQueue As Queue(Of Byte)

    'Routine to setup key parameters for later use

    Public Sub InitRain8RFX10()
        Dim iIndex, i, iUnit, iValve, iTemp As Short
        Dim bPump As Boolean
        Dim sLineName As String
        Dim sUnitDC As String
        Dim pair1 As KeyValuePair(Of String, Rain8Device)
        Dim pair2 As KeyValuePair(Of String, Rain8Device)
        Dim bDeleteOccurred As Boolean

        ' Runs at startup. It reads the interface and port settings, drops dictionary entries of
        ' other module types, adds an RF/X10/X102 bank for each house-code row configured in the
        ' ini, marks wired and zoned valves, and opens the RF and X10 ports as the options
        ' require. An exception logs and skips every step after it.
        Try
            'initialize the reopen port flags
            For iIndex = 0 To rtiRain8NetMasterUbound
                ' All reopen flags start false, so ReopenPorts does nothing until
                ' OpenProgrammingPort records which links it had to close.
                bReopenNetPort(iIndex) = False
            Next iIndex
            bReopenRFPort = False
            bReopenX10Port = False
            bReopenW800Port = False
            bReopenCrestronPort = False
            bReopenUPBPort = False


            ' Not standalone forces 0. Standalone reads the stored value, which defaults to 1 when
            ' the key is absent.
            If rtbParentIsStandAlone = False Then
                gRain8X102ConfigUsed = 0
            Else
                gRain8X102ConfigUsed = Val(hs.GetIniSetting("RAIN8SETUP", "Rain8X102ConfigUsed", "1", "dalraTo.ini"))          'store this since parent may be stand alone and reassign gRain8X102ConfigUsed
            End If

            rtiX10InterfaceOption = Val(hs.GetIniSetting("RAIN8SETUP", "X10InterfaceOption", "0", "dalraTo.ini"))
            rtiRFInterfaceOption = Val(hs.GetIniSetting("RAIN8SETUP", "RFInterfaceOption", "0", "dalraTo.ini"))
            ' Port settings keep only the number: "COM" is removed without regard to case, so
            ' "com4" becomes "4". OpenProgrammingPort puts "COM" back, and the IsNumeric test
            ' before opening the RF port depends on this form.
            gRain8ProgrammingPort = Replace(hs.GetIniSetting("RAIN8SETUP", "Rain8ProgrammingPort", "", "dalraTo.ini"), "COM", "", , , vbTextCompare)
            gRain8RFPort = Replace(hs.GetIniSetting("RAIN8SETUP", "Rain8RFPort", "", "dalraTo.ini"), "COM", "", , , vbTextCompare)
            gRain8X10Port = Replace(hs.GetIniSetting("RAIN8SETUP", "Rain8X10Port", "", "dalraTo.ini"), "COM", "", , , vbTextCompare)
            gRain8X10IP = Trim(hs.GetIniSetting("RAIN8SETUP", "Rain8X10IP", "", "dalraTo.ini"))       '#27
            ' With an IP set, the X10 target becomes the IP, a colon and the port number. Without
            ' one it is the bare port number, and either form goes straight to CM11AInit.
            If gRain8X10IP <> "" Then
                gTCPPortX10 = True
                gRain8X10IPandPort = gRain8X10IP & ":" & gRain8X10Port
            Else
                gTCPPortX10 = False
                gRain8X10IPandPort = gRain8X10Port
            End If

            rtiX10CommandDelay = Val(hs.GetIniSetting("RAIN8SETUP", "X10CommandDelay", "8", "dalraTo.ini"))           '#57
            ' Values outside 2 to 10 seconds fall back to 8 before the conversion. For example 5
            ' becomes 5000 ms, while 15, or a non-numeric entry that Val reads as 0, becomes 8000
            ' ms.
            If rtiX10CommandDelay < 2 Or rtiX10CommandDelay > 10 Then
                rtiX10CommandDelay = 8              'had over 20 seconds lag in some cases
            End If
            rtiX10CommandDelay *= 1000              'convert to milliseconds

            gRain8ModuleType = Val(hs.GetIniSetting("RAIN8SETUP", "Rain8ModuleType", "0", "dalraTo.ini"))
            ' Any non-empty value counts as enabled, which matches ShowTimerValues writing "1" or
            ' an empty string.
            gTimerEnable = hs.GetIniSetting("RAIN8SETUP", "TimerEnable", "", "dalraTo.ini") <> ""
            gRFValve8Pump = CShort(Val(hs.GetIniSetting("RAIN8SETUP", "RFValve8Pump", "0", "dalraTo.ini")))
            gRain8BankOption = CShort(Val(hs.GetIniSetting("RAIN8SETUP", "Rain8BankOption", "0", "dalraTo.ini")))
            gRain8X102Config = CShort(Val(hs.GetIniSetting("RAIN8SETUP", "Rain8X102Config", "0", "dalraTo.ini")))    '#85
            gEPROM_UPBSwitchInput = CShort(Val(hs.GetIniSetting("RAIN8SETUP", "EPROM_UPBSwitchInput", "0", "dalraTo.ini")))

            TraceMessage("Startup 601", False, False)

            'To resolve the Rain8NetVersion and Rain8RFVersion split
            bDeleteOccurred = True
            While bDeleteOccurred
                bDeleteOccurred = False
                If Rain8DeviceDictionary.Count > 0 Then
                    With Rain8DeviceDictionary
                        For Each pair1 In Rain8DeviceDictionary
                            sLineName = pair1.Value.Version                                                         'v4.0.2.2
                            If sLineName <> rtsModuleType(0) And sLineName <> rtsModuleType(5) And sLineName <> rtsModuleType(6) Then
                                Rain8DeviceDictionary.Remove(pair1.Key)                                             'its not Rain8net or UPB, RF, X10, or x102, so it must be invalid and should be removed
                                bDeleteOccurred = True
                                Exit For
                            End If
                        Next
                    End With
                End If
            End While

            'To resolve the Rain8NetVersion and Rain8RFVersion pair
            bDeleteOccurred = True
            ' This is the same one-removal-per-pass sweep, applied to the unit dictionary, which
            ' is keyed by TYPE:UNIT:VALVE rather than by device code.
            While bDeleteOccurred
                bDeleteOccurred = False
                If Rain8UnitDictionary.Count > 0 Then
                    With Rain8UnitDictionary
                        For Each pair2 In Rain8UnitDictionary
                            sLineName = pair2.Value.Version                                                         'v4.0.2.2
                            If sLineName <> rtsModuleType(0) And sLineName <> rtsModuleType(5) And sLineName <> rtsModuleType(6) Then
                                Rain8UnitDictionary.Remove(pair2.Key)                                               'its not Rain8net or UPB, RF, X10, or x102, so it must be invalid and should be removed
                                bDeleteOccurred = True
                                Exit For
                            End If
                        Next
                    End With
                End If
            End While


            ' Each house code A to P has two rows: row 0 covers units 1 to 8 and row 1 covers
            ' units 9 to 16. gRain8HcUc(house, row) keeps the type index from the ini, and isRF
            ' reads it later. Types 1 to 3 create a bank, so house C row 1 with value 2 calls
            ' AddRain8RFX10Unit(rtsModuleType(2), "C9", False).
            For iUnit = Asc("A") To Asc("P")
                For iValve = 0 To 1
                    iTemp = CShort(Val(hs.GetIniSetting("RAIN8SETUP", "Rain8HcUc" & Chr(iUnit) & iValve, "0", "dalraTo.ini")))
                    gRain8HcUc(iUnit - Asc("A"), iValve) = iTemp
                    If iTemp = 1 Or iTemp = 2 Or iTemp = 3 Then
                        If iTemp = 1 Then                                                                           'its a pump valve
                            ' Only type 1 reads a pump flag. It comes from the Slave key for the
                            ' last valve of the row (8 or 16) and is true only when that key is
                            ' exactly "1".
                            bPump = hs.GetIniSetting("RAIN8SETUP", "Slave" & Chr(iUnit) & (iValve * 8 + 8), "0", "dalraTo.ini") = "1"
                        Else
                            bPump = False
                        End If
                        If (iTemp = 1 And rtiRFInterfaceOption = 2) Or ((iTemp = 2 Or iTemp = 3) And rtiX10InterfaceOption = rtiX10_INTERFACE_HOMESEER) Then
                            AddRain8RFX10Unit(rtsModuleType(iTemp), Chr(iUnit) & (iValve * 8 + 1), bPump)
                        Else
                            AddRain8RFX10Unit(rtsModuleType(iTemp), Chr(iUnit) & (iValve * 8 + 1), bPump)
                        End If

                    End If
                Next iValve
            Next iUnit

            TraceMessage("Startup 602", False, False)
            ' For each of the 32 wiring groups, every named line marks its unit or device as
            ' InUse. The upper bound is inclusive, so the default of 8 scans entries 0 to 8. The
            ' unit dictionary is checked first, so a name found there never also updates the
            ' device dictionary.
            For iUnit = 0 To 31
                sUnitDC = "Valve" & iUnit & "_"                                                                     'v3.3.0.30
                For iValve = 0 To GetIniNumber("MaxWires" & iUnit, 8, "WIRING")
                    sLineName = hs.GetIniSetting("WIRING", sUnitDC & iValve, "", "dalraTo.ini")
                    If sLineName <> "" Then

                        If rtbDebugLog Then Call hsWritelog("dalraTo Debug", "InitRain8RFX10 " & sLineName & " Rain8UnitDictionary.ContainsKey= " & Rain8UnitDictionary.ContainsKey(sLineName) & ", Rain8DeviceDictionary.ContainsKey= " & Rain8DeviceDictionary.ContainsKey(sLineName))
                        If Rain8UnitDictionary.ContainsKey(sLineName) Then
                            Rain8UnitDictionary(sLineName).InUse = True
                        ElseIf Rain8DeviceDictionary.ContainsKey(sLineName) Then
                            Rain8DeviceDictionary(sLineName).InUse = True
                        End If
                    End If
                Next iValve
            Next iUnit

            TraceMessage("Startup 603", False, False)
            'Now fill in the Rain8 Area membership of each unit/device
            For iUnit = 0 To 7
                sUnitDC = "Valve" & iUnit & "_"                                                                     'v3.3.0.40
                For iValve = 0 To GetIniNumber("MaxZones" & iUnit, 8, "ZONES")
                    sLineName = hs.GetIniSetting("ZONES", sUnitDC & iValve, "", "dalraTo.ini")
                    If sLineName <> "" Then
                        If Rain8UnitDictionary.ContainsKey(sLineName) Then
                            Rain8UnitDictionary(sLineName).InArea = iUnit
                        ElseIf Rain8DeviceDictionary.ContainsKey(sLineName) Then
                            Rain8DeviceDictionary(sLineName).InArea = iUnit
                        End If
                    End If
                Next iValve
            Next iUnit

            TraceMessage("Startup 604", False, False)
            ' Timeouts stay as strings and are empty when their key is missing.
            ' DownloadRain8Timers checks their range only when a download is requested.
            For i = 0 To 7
                gRain8Timeout(i) = hs.GetIniSetting("RAIN8SETUP", "Rain8Timeout" & i, "", "dalraTo.ini")
            Next i

            ' A new CM17A is created whenever the RF port is not yet open, and OpenRain8RFPort
            ' needs that object to be set or it returns False.
            If rtiRFInterfaceOption = 0 And IsNumeric(gRain8RFPort) Then              '#57
                If Not gRain8RFPortOpened Then
                    oCM17A = New CM17A
                    gRain8RFPortOpened = OpenRain8RFPort()
                End If
            End If

            TraceMessage("Startup 605", False, False)
            ' xAP mode only prepares the X10 queues and timers. Internal mode opens the serial X10
            ' link, and only when a port is configured and the link is not already open.
            If rtiX10InterfaceOption = rtiX10_INTERFACE_XAP Then
                CM11ACollection = New Queue                 '#57
                CM11AStatusResponseCollection = New X10Dictionary                '#57
                oCM11AClass.SetupX10Timers()                '#57
            Else
                If rtiX10InterfaceOption = rtiX10_INTERFACE_INTERNAL Then
                    If gRain8X10Port <> "" Then
                        If Not oCM11AClass.Rain8X10PortIsOpen Then
                            gRain8X10PortOpened = OpenRain8X10Port()
                        End If
                    End If
                End If
            End If
            TraceMessage("Startup 606", False, False)

        Catch ex As Exception
            hsWritelogEx("dalraTo", "InitRain8RFX10", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Disposes both timers and the two serial ports this class owns. Setting the WithEvents fields
    ''' to Nothing also detaches their handlers, and because Programming_Port is then Nothing, a
    ''' later InitProgrammingObjects builds fresh objects.
    ''' </summary>
    Public Sub ShutdownRFX10()
        Try
            If Not Me.Rain8ProgrammingTimer Is Nothing Then Me.Rain8ProgrammingTimer.Dispose()
            Me.Rain8ProgrammingTimer = Nothing
            If Not Me.ReadTimeoutTimer Is Nothing Then Me.ReadTimeoutTimer.Dispose()
            Me.ReadTimeoutTimer = Nothing

            'Rain8 programming cleanup
            If Not Me.Programming_Port Is Nothing Then
                With Me.Programming_Port
                    .Close()
                    .Dispose()
                End With
                Me.Programming_Port = Nothing
            End If

            If Not Me.CM17A_Port Is Nothing Then
                With Me.CM17A_Port
                    .Close()
                    .Dispose()
                End With
                Me.CM17A_Port = Nothing
            End If

        Catch ex As Exception
            hsWritelogEx("dalraTo", "ShutdownRFX10", ex.Message)
        End Try
    End Sub

    'This code extracted out of module to keep module lean


    'Sub to open the ports when state of HSRF button changes to HSRF
    Private Function OpenRain8RFPort() As Boolean
        ' The port opens only when expert mode is on or the wireless hardware interview is true,
        ' and only when InitRain8RFX10 has created oCM17A. If RF and X10 share a port number, the
        ' X10 link is opened and its SerialPort is handed to CM17A instead of a second one. The
        ' result is True only when Init returns 0, and the disabled case closes the RF side and
        ' returns False.
        Dim bEnabled, status As Boolean
        Dim ioPort As CM17A
        Try
            If rtbExpertMode Then
                bEnabled = True
            Else
                bEnabled = InterviewBoolean("Hardware_Rain8Wireless")
            End If
            If bEnabled Then
                If Not oCM17A Is Nothing Then
                    ioPort = oCM17A

                    ' The two port settings are compared as the bare number strings left after
                    ' "COM" was removed.
                    If gRain8RFPort <> gRain8X10Port Then
                        'Create the new port instances
                        If CM17A_Port Is Nothing Then CM17A_Port = New Ports.SerialPort
                        ioPort.ComObject = CM17A_Port                                           'note that reopen ports logic is in Public sub RFXHSRFInit()
                    Else
                        Call OpenRain8X10Port()
                        ioPort.ComObject = oCM11AClass.X10ComPort
                    End If

                    ioPort.ComPort = Val(gRain8RFPort)
                    status = (ioPort.Init = 0)                                              '#27

                    If status Then
                        Call hsWritelogNoBlink("dalraTo", "Port " & gRain8RFPort & " opened for Rain8RF")
                    End If

                    Return status
                Else
                    Return False
                End If


            Else
                CloseRain8RFPort()
                Return False
            End If
        Catch ex As Exception
            hsWritelogEx("dalraTo", "OpenRain8RFPort", ex.Message)
            Return False
        End Try

    End Function

    Public Sub CloseRain8RFPort()
        Try
            ' If ResetCom throws, the error is discarded and the opened flag keeps its old value.
            If Not oCM17A Is Nothing Then
                oCM17A.ResetCom()                               'v3.3.1.0 was die(), 2nd def not used
            End If
            gRain8RFPortOpened = False
        Catch ex As Exception
        End Try
    End Sub

    'Replacement for X10Send
    Public Sub Rain8RFSend(ByVal sDC As String, ByVal iLevel As Short)
        ' Level 14 sets the stored status to OFF and level 13 sets it to ON, but only when the
        ' device is not already in that state, so repeated calls write nothing. The last-change
        ' time is skipped only when rtbUpdateTimeInAutoOnly and Override() are both true.
        Dim sCommand As String
        Try
            If Not hs.isOff(sDC) And iLevel = 14 Then
                hs.SetDeviceStatus(sDC, DeviceStatus.OFF_)
                If Not (rtbUpdateTimeInAutoOnly And Override()) Then
                    hs.SetDeviceLastChange(sDC, Now())
                End If
                SaveDeviceToDB(sDC)
            ElseIf Not hs.isOn(sDC) And iLevel = 13 Then
                hs.SetDeviceStatus(sDC, DeviceStatus.ON_)
                If Not (rtbUpdateTimeInAutoOnly And Override()) Then
                    hs.SetDeviceLastChange(sDC, Now())
                End If
                SaveDeviceToDB(sDC)
            End If

            ' Option 0 sends through CM17A, passing the house letter, the rest of the code and 3
            ' minus the level, so "B12" at level 14 becomes Exec("B", "12", -11). Option 1 sends
            ' only in xAP mode.
            If rtiRFInterfaceOption = 0 Then
                If gRain8RFPortOpened Then
                    oCM17A.Exec(sDC.Substring(0, 1), sDC.Substring(1), (CShort(3 - iLevel)))                       'v3.3.0.53 moved it here to prevent timeout broadcast fm being trigger at site that do not use x10
                End If
            ElseIf rtiRFInterfaceOption = 1 Then
                If gXapMode = True Then
                    ' Only level 2 maps to ON; every other level is sent as OFF. The body pairs
                    ' each name and value with Chr(1) and separates the pairs with a null char.
                    If iLevel = 2 Then
                        sCommand = "ON"
                    Else
                        sCommand = "OFF"
                    End If
                    xapGlobal.SendXapBuffered(rtsRFXapTargetAddress, "xAP-X10.Request", "xAP-X10.Request", "Device" & Chr(1) & sDC & vbNullChar & "Command" & Chr(1) & sCommand, "", "")
                End If
            End If
        Catch ex As Exception
            hsWritelogEx("dalraTo", "Rain8RFSend", ex.Message)
        End Try
    End Sub



    'Sub to open the ports when state of HSRF button changes to X10
    Private Function OpenRain8X10Port() As Boolean
        ' Either the Rain8X10 or the Rain8X102 hardware answer is enough to open the link through
        ' CM11AInit, using the host:port or plain port built in InitRain8RFX10. If neither is
        ' enabled, the X10 port is closed and the result is False.
        Dim bRain8Enabled, bX102Enabled As Boolean
        If rtbExpertMode Then
            bRain8Enabled = True
            bX102Enabled = True
        Else
            bRain8Enabled = InterviewBoolean("Hardware_Rain8X10")
            bX102Enabled = InterviewBoolean("Hardware_Rain8X102")
        End If
        If bRain8Enabled Or bX102Enabled Then
            Return oCM11AClass.CM11AInit(gRain8X10IPandPort)                                           'make sure oCM11 is firstly set to nothing in initX10()
        Else
            oCM11AClass.CloseRain8X10Port()
            Return False
        End If

    End Function


    Public Function OpenProgrammingPort() As Boolean                            'returns false if fails
        ' Frees the programming COM port by closing any other link that uses the same port number,
        ' then opens it at 4800 baud, 8N1. Each reopen flag is rewritten on every call, true only
        ' for a link closed here, and ReopenPorts uses the flags once programming ends.
        Dim sPort As String = ""
        Dim status As Boolean
        Dim i As Short

        Try
            If ProgrammingReceiveQueue Is Nothing Then                                                          'v3.3.0.77
                ProgrammingReceiveQueue = New Queue(Of Byte)
            End If

            sPort = gRain8ProgrammingPort

            ' Each Rain8Net master is checked separately, because any of them may have been set to
            ' the programming port.
            For i = 0 To rtiRain8NetMasterUbound
                If gRain8Port(i) = sPort And oRain8Class.Rain8NetPortIsOpen(i) Then
                    oRain8Class.CloseRain8NetPort(i)
                    bReopenNetPort(i) = True
                Else
                    bReopenNetPort(i) = False
                End If
            Next i

            If gRain8RFPort = sPort And gRain8RFPortOpened Then
                CloseRain8RFPort()
                bReopenRFPort = True
            Else
                bReopenRFPort = False
            End If

            If gRain8X10Port = sPort And oCM11AClass.Rain8X10PortIsOpen Then
                oCM11AClass.CloseRain8X10Port()
                bReopenX10Port = True
            Else
                bReopenX10Port = False
            End If

            If gW800Port = sPort And gW800PortOpened Then
                oW800Class.CloseW800Port()
                bReopenW800Port = True
            Else
                bReopenW800Port = False
            End If

            If gCrestronPort = sPort And gCrestronPortOpened Then
                oCrestronClass.CloseCrestronPort()
                bReopenCrestronPort = True
            Else
                bReopenCrestronPort = False
            End If


            If gRain8UPBPort = sPort And oRain8UPBClass.Rain8UPBPortIsOpen Then
                oRain8UPBClass.CloseRain8UPBPort()
                bReopenUPBPort = True
            Else
                bReopenUPBPort = False
            End If

            ' This must run before the IsOpen test, because the port object exists only after
            ' InitProgrammingObjects has created it.
            InitProgrammingObjects()

            status = False

            ' An already open port is returned as is and its settings are not applied again.
            If Me.Programming_Port.IsOpen Then
                Return True
            End If

            With Me.Programming_Port
                ' A threshold of 1 raises DataReceived as soon as any byte arrives, and
                ' ProcessProgrammingData puts replies back together from those pieces. The write
                ' timeout makes a stalled write throw after 5 s, which the Catch turns into False.
                ' The Encoding setting does not affect the byte-array Read and Write calls used
                ' with this port.
                .PortName = "COM" & sPort
                .BaudRate = 4800                     'hard wired
                .Parity = Ports.Parity.None
                .DataBits = 8
                .StopBits = Ports.StopBits.One
                .DtrEnable = True                      't9
                .RtsEnable = True                      't9
                .Encoding = System.Text.Encoding.UTF8           't9
                .Handshake = Ports.Handshake.None
                .ReceivedBytesThreshold = 1

                .WriteTimeout = 5000                                      'v3.0.2.41
                .Open()
                status = .IsOpen
            End With

            Return status

        Catch ex As Exception
            hsWritelogEx("dalraTo", "OpenProgrammingPort " & sPort, ex.Message)
            Return False
        End Try
    End Function

    Public Sub CloseProgrammingPort()
        Try
            ' The flag is cleared first, so it ends false even when no port object exists. The
            ' field is not set to Nothing, and the object is disposed only when it was open.
            gRain8ProgrammingPortOpened = False
            If Me.Programming_Port Is Nothing Then Exit Sub

            With Me.Programming_Port
                If .IsOpen Then
                    .Close()
                    .Dispose()
                End If
            End With

        Catch ex As Exception

        End Try
    End Sub

    Public Sub InitProgrammingObjects()
        ' All three objects are created together, keyed on the port field alone, so the timers
        ' exist whenever Programming_Port does.
        If Me.Programming_Port Is Nothing Then
            Me.Programming_Port = New System.IO.Ports.SerialPort
            Me.Rain8ProgrammingTimer = New System.Timers.Timer
            Me.Rain8ProgrammingTimer.Stop()
            Me.ReadTimeoutTimer = New System.Timers.Timer
            Me.ReadTimeoutTimer.Stop()
        End If
    End Sub

    Public Sub DownloadRain8Timers()
        Dim DownloadBytes() As Byte
        Dim PumpMask As Short
        Dim i As Integer
        Dim sTimeout As String = ""
        Dim sHouseCode As String
        Try

            ' The address is checked for each module type before anything is sent. Type 0 needs a
            ' number from 1 to 255, and type 5 accepts 2 to 247 under the strict comparisons.
            ' Other types need a house-code string between "A" and "P". A failure sets gPopupIndex
            ' to 1 and stops here.
            sHouseCode = hs.GetIniSetting("RAIN8SETUP", "Rain8EPROMHouseCode", "", "dalraTo.ini")
            If gRain8ModuleType = 0 Then                                                                'RF net
                If Val(sHouseCode) > 0 And Val(sHouseCode) < 256 Then
                Else
                    hsWritelog("dalraTo", "Rain8Net module address must be in range 1 to 255")
                    gPopupIndex = 1
                    Exit Sub
                End If
            ElseIf gRain8ModuleType = 5 Then                                                                    'UPB
                If Val(sHouseCode) > 1 And Val(sHouseCode) < 248 Then
                Else
                    hsWritelog("dalraTo", "Rain8UPB module address must be in range 1 to 248")
                    gPopupIndex = 1
                    Exit Sub
                End If
            Else
                If sHouseCode <> "" AndAlso (sHouseCode.ToUpper >= "A" And sHouseCode.ToUpper <= "P") Then
                Else
                    hsWritelog("dalraTo", "Rain8 House Code must be in range A to P")
                    gPopupIndex = 1
                    Exit Sub
                End If
            End If


            ' PumpMask is reused as the lowest timer value allowed. It is 0 for types 1 to 3 and 1
            ' otherwise, so types 0 and 5 reject zero or empty timers. For example, Rain8Timeout3
            ' = "300" adds ",3=300", and the logged list drops the leading comma.
            If gRain8ModuleType = 2 Or gRain8ModuleType = 3 Then
                PumpMask = &H0
            ElseIf gRain8ModuleType = 1 Then
                PumpMask = &H0
            Else
                PumpMask = &H1
            End If
            sTimeout = ""
            For i = 0 To gRain8Timeout.Length - 1
                If Val(gRain8Timeout(i)) < PumpMask Or Val(gRain8Timeout(i)) > 255 Then
                    sTimeout &= "," & i & "=" & gRain8Timeout(i)
                End If
            Next i
            If sTimeout <> "" Then
                hsWritelog("dalraTo", "Rain8 Timers must be in range " & PumpMask & "-255, invalid are: " & sTimeout.Substring(1))
                gPopupIndex = 2
                Exit Sub
            End If

            ' Non-UPB units first get the TIMER_WRITE command, and the 32-byte timer block follows
            ' only when ProcessProgrammingResponse sees the write ack. UPB units get the block
            ' straight away.
            If gRain8ModuleType <> 5 Then
                DownloadBytes = {TIMER_WRITE}
                SendProgrammingCommand(DownloadBytes)
            Else
                SendProgrammingCommand(SendTimerValues())                     'v2.14 moved from commandline to here
            End If


        Catch ex As Exception
            hsWritelogEx("dalraTo", "DownloadRain8Timers", ex.Message)
        End Try


    End Sub

    Public Sub ReadRain8Timers()
        Dim ReadBytes() As Byte


        'Setup the read timeout watchdog timer
        With ReadTimeoutTimer
            .Stop()
            .Interval = READ_TIMEOUT_MILLISECONDS
            .Start()

            If gRain8ModuleType = 5 Then
                'Send the Rain8UPB programming code
                ReadBytes = TIMER_READ_UPB
                SendProgrammingCommand(ReadBytes)
            Else
                'Send the Rain8Net programming code
                ReadBytes = {TIMER_READ}
                SendProgrammingCommand(ReadBytes)
            End If

            'Wait for the read timer to expire
            Do While .Enabled
                Threading.Thread.Sleep(300)
            Loop
        End With

    End Sub


#Region "Rain8 Programming"
    Public Sub SendProgrammingCommand(ByVal bCommand() As Byte)
        ' Non-UPB commands go out as their first byte repeated three times (TIMER_READ gives &H23
        ' &H23 &H23), and UPB commands go out whole. The whole command is kept in gProgrammingCommand so the reply handler can
        ' match it.
        Dim bWriteBytes() As Byte = If(gRain8ModuleType = 5, bCommand, New Byte() {bCommand(0), bCommand(0), bCommand(0)})

        Try
            ' The port opens lazily on the first command, and OpenProgrammingPort closes any links
            ' that share it at that point.
            If Not gRain8ProgrammingPortOpened Then
                gRain8ProgrammingPortOpened = OpenProgrammingPort()
            End If

            If gRain8ProgrammingPortOpened Then
                ' The expected reply size drives ProcessProgrammingData: read commands on types 0
                ' and 5 expect the 32-byte dump, and everything else expects one byte. Type 1 also
                ' queues its command with a retry count of 10. For non-UPB types an empty or
                ' Nothing command throws while the tripled array is built, and that exception
                ' reaches the caller.
                If gRain8ModuleType = 1 Then
                    gRain8CharactersExpected = 1
                    SendRain8Bytes(bWriteBytes, 10)
                ElseIf gRain8ModuleType = 0 Then
                    If bCommand(0) = TIMER_READ Then
                        gRain8CharactersExpected = 32
                    Else
                        gRain8CharactersExpected = 1
                    End If
                    SendRain8Bytes(bWriteBytes, 0)
                ElseIf gRain8ModuleType = 5 Then
                    ' For UPB the read command and the timer block from SendTimerValues both start
                    ' with the same byte, so the second byte tells the read apart.
                    If bCommand(0) = TIMER_READ_UPB(0) AndAlso bCommand.Length > 1 AndAlso bCommand(1) = TIMER_READ_UPB(1) Then
                        gRain8CharactersExpected = 32
                    Else
                        gRain8CharactersExpected = 1
                    End If
                    SendRain8Bytes(bWriteBytes, 0)
                Else
                    gRain8CharactersExpected = 1
                    SendRain8Bytes(bWriteBytes, 0)
                End If
                ' The whole command is stored after the send is queued, and
                ' ProcessProgrammingResponse compares its first byte to decide what a reply
                ' answers.
                gProgrammingCommand = bCommand
            Else
                EchoText("Programming | Unable to Open Comm Port for Programming Rain8 Timers")
            End If

        Catch ex As Exception
            hsWritelogEx("dalraTo", "SendProgrammingCommand", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Only status 2 carries data. The loop takes exactly gRain8CharactersExpected bytes at a time.
    ''' For example, while expecting 32, pieces of 20 and then 15 bytes give one reply on the second
    ''' event and leave 3 bytes queued. ProcessProgrammingResponse may change the count inside the
    ''' loop, either raising it to 32 or setting it to 0, and 0 ends the loop with any remaining
    ''' bytes left in the queue.
    ''' </summary>
    Public Sub ProcessProgrammingData(ByVal bData() As Byte, ByVal iStatus As Short)
        Dim bTemp As Byte
        Dim i As Short
        Dim bResponse() As Byte
        Dim sText As String

        Try
            'Queue the Serial bytes in the Programming Received Data Queue
            sText = ToHexBytes(bData)
            EchoText("Programming IN | " & sText)

            Select Case iStatus
                Case 2                              'New Data in Receive Buffer

                    'Fill the Serial Receive Queue (This prevents partial data set from getting loss)
                    For Each bTemp In bData
                        ProgrammingReceiveQueue.Enqueue(bTemp)
                    Next

                    Do While ProgrammingReceiveQueue.Count >= gRain8CharactersExpected And gRain8CharactersExpected > 0

                        ReDim bResponse(gRain8CharactersExpected - 1)                           'create a local response string

                        For i = 0 To gRain8CharactersExpected - 1
                            bResponse(i) = ProgrammingReceiveQueue.Dequeue
                        Next i

                        ' A full reply stops the per-byte timeout, and the next queued send, if
                        ' any, goes out.
                        Rain8ProgrammingTimer.Stop()
                        If Rain8ProgrammingCollection.Count > 0 Then
                            SendRain8Bytes(Nothing, 0)
                        End If
                        ProcessProgrammingResponse(bResponse)
                    Loop

                Case 3

                Case Else
                    If rtbDebugLog Then Call hsWritelog("dalraTo Debug", "Rain8 Programming Event Code=" & Str(iStatus))

            End Select
        Catch ex As Exception
            hsWritelogEx("dalraTo", "ProcessProgrammingData", ex.Message)
        End Try

    End Sub


    ''' <summary>
    ''' The caller always passes exactly the expected number of bytes. While single-byte replies are
    ''' expected, the first byte and the last command select the step: a read ack switches to a
    ''' 32-byte dump, and a write ack sends the timer block. A reply to the block, UPB replies and
    ''' unexpected bytes all end the session through ReopenPorts. A 32-byte reply is stored by
    ''' ShowTimerValues.
    ''' </summary>
    Private Sub ProcessProgrammingResponse(ByVal bResponse() As Byte)
        Dim bFirstByte As Byte
        Try
            bFirstByte = bResponse(0)

            If gRain8CharactersExpected < 32 Then
                ' Type 2 acknowledges a read with TIMER_READ_ACK, while types 1 and 3 echo
                ' TIMER_READ, and the echo counts only when the last command was a read. Raising
                ' the count makes the calling loop collect the next 32 bytes as the dump.
                If (bFirstByte = TIMER_READ_ACK And gRain8ModuleType = 2) Or (bFirstByte = TIMER_READ And (gRain8ModuleType = 1 Or gRain8ModuleType = 3) And gProgrammingCommand(0) = TIMER_READ) Then
                    'This is an Total Read Response (Could be a RFX10 or a RFX102)
                    gRain8CharactersExpected = 32
                ElseIf (bFirstByte = TIMER_WRITE And gProgrammingCommand(0) = TIMER_WRITE And (gRain8ModuleType = 1 Or gRain8ModuleType = 3)) Or (bFirstByte = TIMER_WRITE_ACK And gProgrammingCommand(0) = TIMER_WRITE And gRain8ModuleType <> 1) Then
                    'This is a response to the Total Write Command
                    'At this point we need to start burning the eprom by sending the HouseCode byte

                    System.Threading.Thread.Sleep(50)

                    ' Only type 0 waits for a one-byte verdict on the block. With 0 expected,
                    ' ProcessProgrammingData hands over no further replies.
                    If gRain8ModuleType = 0 Then
                        gRain8CharactersExpected = 1
                    Else
                        gRain8CharactersExpected = 0                    'Rain8RF Basically doesn't an ACK in response to its Housecode.
                    End If

                    ReDim gProgrammingCommand(0)
                    gProgrammingCommand(0) = &H0                        'this functions as a psuedocommand (Not a Rain8 Protocol Command)
                    SendRain8Bytes(SendTimerValues(), 1)

                ElseIf gProgrammingCommand(0) = &H0 Then
                    'This is a response to the Timer Download
                    If bFirstByte = DOWNLOAD_ACK_FAIL Then
                        EchoText("Programming IN |  Download ACK failed, No change made to EPROM")
                        gPopupIndex = 4
                    End If
                    ' Ports are reopened whether the download succeeded or failed, and only a
                    ' DOWNLOAD_ACK_FAIL sets popup 4.
                    ReopenPorts()
                ElseIf gRain8ModuleType = 5 Then
                    If bFirstByte = DOWNLOAD_ACK_FAIL Then
                        EchoText("Programming IN |  UPB EPROM write was reject by Rain8UPB, No change made to EPROM")
                    ElseIf bFirstByte <> DOWNLOAD_ACK_GOOD Then
                        EchoText("Programming IN |  UPB EPROM setup expecting response of " & ToHex(DOWNLOAD_ACK_GOOD) & ", but received " & ToHexByte(bFirstByte))
                    End If
                    ReopenPorts()
                Else
                    EchoText("Programming IN | Timer setup not expecting response of " & ToHexByte(bFirstByte))
                    ReopenPorts()
                End If
            ElseIf gRain8CharactersExpected = 32 Then
                ShowTimerValues(bResponse)
                ReopenPorts()
            Else
                'We For some other reason got a response that we didn't understand
            End If

        Catch ex As Exception
            hsWritelogEx("dalraTo", "ProcessProgrammingResponse", ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Stores a 32-byte read dump in the globals and in dalraTo.ini, so the next
    ''' DownloadRain8Timers sends the same values back. Byte 6 is the option byte. The eight timers
    ''' are at offsets 24 to 31 when iTimerStart is 25, and at 8 to 15 when it is 9, as
    ''' SendTimerValues lays them out.
    ''' </summary>
    Private Sub ShowTimerValues(ByVal bResponse() As Byte)
        Dim iTimerStart As Short
        Dim iTemp As Short
        Dim sHouseCode As String
        Try
            If gRain8ModuleType = 0 Then                                    'RF Net
                iTimerStart = 25

                ' Type 0 keeps the address as decimal text of byte 0, so &H2A is saved as "42".
                sHouseCode = bResponse(0)
                hs.SaveIniSetting("RAIN8SETUP", "Rain8EPROMHouseCode", sHouseCode, "dalraTo.ini")                 'Writes the house code to ini. EPROM upload is made from ini file.

                If (bResponse(6) And ENABLE_TIMER_MASK) <> 0 Then
                    gTimerEnable = True
                    hs.SaveIniSetting("RAIN8SETUP", "TimerEnable", "1", "dalraTo.ini")
                Else
                    gTimerEnable = False
                    hs.SaveIniSetting("RAIN8SETUP", "TimerEnable", "", "dalraTo.ini")
                End If

                ' The switch input setting is encoded across two bits. With the &H10 bit clear it
                ' is 0. With &H10 set it is 1 if the &H8 bit is clear and 2 if both are set.
                ' SendTimerValues writes 1 as &H10 and 2 as &H18, so the values survive a read and
                ' write.
                If (bResponse(6) And ENABLE_RF_PUMP) = 0 Then
                    gEPROM_UPBSwitchInput = 0                 'v3.3.0.87
                Else
                    If (bResponse(6) And ENABLE_INPUT_SWITCH_MASK) = 0 Then
                        gEPROM_UPBSwitchInput = 1             'v3.3.0.87
                    Else
                        gEPROM_UPBSwitchInput = 2             'v3.3.0.87
                    End If
                End If
                hs.SaveIniSetting("RAIN8SETUP", "EPROM_UPBSwitchInput", gEPROM_UPBSwitchInput, "dalraTo.ini")

            ElseIf gRain8ModuleType = 5 Then            'UPB
                iTimerStart = 25
                ' UPB stores the bytes at offsets 2, 4 and 5 as single characters built with Chr.
                gEPROM_UPBNID = Chr(bResponse(2))                'v3.3.0.87 no package, but settting moved to house code setup
                hs.SaveIniSetting("RAIN8SETUP", "EPROM_UPBNID", gEPROM_UPBNID, "dalraTo.ini")            'Writes the house code to ini. EPROM upload is made from ini file.

                sHouseCode = Chr(bResponse(4))
                hs.SaveIniSetting("RAIN8SETUP", "Rain8EPROMHouseCode", sHouseCode, "dalraTo.ini")         'Writes the house code to ini. EPROM upload is made from ini file.

                gEPROM_UPBInputDID = Chr(bResponse(5))
                hs.SaveIniSetting("RAIN8SETUP", "EPROM_UPBInputDID", gEPROM_UPBInputDID, "dalraTo.ini")

                If (bResponse(6) And ENABLE_TIMER_MASK) <> 0 Then
                    gTimerEnable = True
                    hs.SaveIniSetting("RAIN8SETUP", "TimerEnable", "1", "dalraTo.ini")
                Else
                    gTimerEnable = False
                    hs.SaveIniSetting("RAIN8SETUP", "TimerEnable", "", "dalraTo.ini")
                End If

                If (bResponse(6) And ENABLE_TIMER_SECONDS_MASK) <> 0 Then
                    gTimerSeconds = True
                    hs.SaveIniSetting("RAIN8SETUP", "TimerSeconds", "1", "dalraTo.ini")
                Else
                    gTimerSeconds = False
                    hs.SaveIniSetting("RAIN8SETUP", "TimerSeconds", "0", "dalraTo.ini")
                End If

                If (bResponse(6) And ENABLE_RF_PUMP) = 0 Then
                    gEPROM_UPBSwitchInput = 0                 'v3.3.0.87
                Else
                    If (bResponse(6) And ENABLE_INPUT_SWITCH_MASK) = 0 Then
                        gEPROM_UPBSwitchInput = 1             'v3.3.0.87
                    Else
                        gEPROM_UPBSwitchInput = 2             'v3.3.0.87
                    End If
                End If
                hs.SaveIniSetting("RAIN8SETUP", "EPROM_UPBSwitchInput", gEPROM_UPBSwitchInput, "dalraTo.ini")

            Else
                iTimerStart = 9

                ' The low nibble gives the house letter and bit 7 gives the bank. For example &H83
                ' gives 3, which is "D", with bank 1, the same byte SendTimerValues builds for "D"
                ' in bank 1.
                sHouseCode = Chr((bResponse(0) And &HF) + Asc("A"))
                hs.SaveIniSetting("RAIN8SETUP", "Rain8EPROMHouseCode", sHouseCode, "dalraTo.ini")        'Writes the house code to ini. EPROM upload is made from ini file.

                If (bResponse(0) And &H80) = 0 Then
                    gRain8BankOption = 0
                Else
                    gRain8BankOption = 1
                End If
                hs.SaveIniSetting("RAIN8SETUP", "Rain8BankOption", gRain8BankOption, "dalraTo.ini")

                If gRain8ModuleType = 1 Then                   'RF Valve 8
                    If (bResponse(6) And ENABLE_RF_PUMP) <> 0 Then
                        gRFValve8Pump = "1"
                    Else
                        gRFValve8Pump = "0"
                    End If
                    hs.SaveIniSetting("RAIN8SETUP", "RFValve8Pump", gRFValve8Pump, "dalraTo.ini")

                ElseIf gRain8ModuleType = 3 Then
                    ' Type 3 reads its timers from the last eight bytes, like types 0 and 5,
                    ' matching where SendTimerValues writes them for type 3.
                    iTimerStart = 25                    'v3.3.0.49
                    If (bResponse(6) And ENABLE_TIMER_MASK) <> 0 Then           'v3.3.1.0 moved gTimerStart before if
                        gTimerEnable = True
                        hs.SaveIniSetting("RAIN8SETUP", "TimerEnable", "1", "dalraTo.ini")
                    Else
                        gTimerEnable = False
                        hs.SaveIniSetting("RAIN8SETUP", "TimerEnable", "", "dalraTo.ini")
                    End If
                    If (bResponse(6) And ENABLE_X102_COMMAND_ACK) <> 0 Then     'v3.3.0.60
                        gRain8X102Config = "1"
                    Else
                        gRain8X102Config = "0"
                    End If
                    hs.SaveIniSetting("RAIN8SETUP", "Rain8X102Config", gRain8X102Config, "dalraTo.ini")
                End If

            End If
            For i As Short = 0 To 7
                ' Each timer byte is stored as its decimal text, so 240 becomes "240".
                gRain8Timeout(i) = bResponse(i + iTimerStart - 1)
                hs.SaveIniSetting("RAIN8SETUP", "Rain8Timeout" & CStr(i), gRain8Timeout(i), "dalraTo.ini")
            Next i

        Catch ex As Exception
            hsWritelogEx("dalraTo", "ShowTimerValues", ex.Message)
        End Try

    End Sub

    Private Sub ReopenPorts()
        Dim i As Short
        Try
            ' Ends a programming session. The programming port is closed first so a link that
            ' shares its COM port can take it back. Each flag is cleared before its reopen call,
            ' so a failed reopen is not attempted again on the next session.
            CloseProgrammingPort()
            gRain8ProgrammingPortOpened = False

            For i = 0 To rtiRain8NetMasterUbound
                If bReopenNetPort(i) Then
                    bReopenNetPort(i) = False
                    oRain8Class.OpenRain8NetPort(i)
                End If
            Next i

            If bReopenRFPort Then          '#57
                bReopenRFPort = False
                ' If RF and X10 share a port, this call opens the X10 link itself before handing
                ' its SerialPort to CM17A.
                gRain8RFPortOpened = OpenRain8RFPort()
            End If
            If bReopenX10Port Then         '#57
                bReopenX10Port = False
                gRain8X10PortOpened = OpenRain8X10Port()
            End If

            If bReopenW800Port Then         '#60
                bReopenW800Port = False
                gW800PortOpened = oW800Class.OpenW800Port(gW800Port)
            End If
            If bReopenCrestronPort Then
                bReopenCrestronPort = False
                gCrestronPortOpened = oCrestronClass.OpenCrestronPort(gCrestronPort)
            End If

            If bReopenUPBPort Then              'v3.3.0.69
                bReopenUPBPort = False
                gRain8UPBPortOpened = oRain8UPBClass.OpenRain8UPBPort()
            End If

        Catch ex As Exception
            hsWritelogEx("dalraTo", "ReopenPorts", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Builds the 32-byte EPROM block. Offsets 0 to 4 hold the address header, offset 5 the UPB
    ''' input DID or 0, offset 6 the option byte and offset 7 "U". Offsets 8 to 15 and 16 to 23
    ''' follow, and offsets 24 to 31 come last, with the timers in one of the two outer groups by
    ''' type. Values go in as Chr characters and come back out with Asc. A CByte overflow or any
    ''' other exception returns Nothing.
    ''' </summary>
    Private Function SendTimerValues() As Byte()
        Dim bCommand() As Byte
        Dim i As Short
        Dim iTimerStart As Short
        Dim bResponse() As Byte
        Dim sHouseCode As String

        Try
            sHouseCode = hs.GetIniSetting("RAIN8SETUP", "Rain8EPROMHouseCode", "", "dalraTo.ini")
            If sHouseCode <> "" Then sHouseCode = sHouseCode.ToUpper

            Using oCommand As New FastString
                With oCommand

                    If gRain8ModuleType = 5 Then
                        ' The UPB header is "P", "!", the network ID, a zero byte and the numeric
                        ' address. An empty ID reads as Val 0.
                        .Add("P")
                        .Add("!")
                        .Add(Chr(CByte(Val(hs.GetIniSetting("RAIN8SETUP", "EPROM_UPBNID", "", "dalraTo.ini")))))            'v3.3.0.87
                        .Add(Chr(0))
                        .Add(Chr(CByte(Val(sHouseCode))))    'v3.3.0.87
                    Else

                        If gRain8ModuleType = 0 Then                            'RF Net Hs21                        'v3.3.0.36
                            ' Type 0 sends its address as one numeric byte, so "42" becomes byte
                            ' 42.
                            .Add(Chr(CByte(Val(sHouseCode))))   'v3.3.0.87 was val(
                        Else
                            ' Letters become 0 to 15 counted from "A", and bank 1 adds bit 7. For
                            ' example "D" gives 3 in bank 0 and &H83 in bank 1.
                            If gRain8BankOption = 0 Then     'v3.3.0.37, enhancement to accept 0 as BankA, and 1 as BankB regardless of house code
                                .Add(Chr(Asc(sHouseCode) - Asc("A")))                                                               'v3.3.1.116 was AscW(
                            Else
                                .Add(Chr((Asc(sHouseCode) - Asc("A")) + &H80))
                            End If
                        End If

                        ' Only for non-UPB types, a timer that reads as 0 or above 255, such as an
                        ' empty entry, is replaced in gRain8Timeout itself, so the new value
                        ' persists in memory after the download.
                        For i = 0 To 7
                            If Val(gRain8Timeout(i)) = 0 Or Val(gRain8Timeout(i)) > 255 Then       'incase its a null string or spaces
                                gRain8Timeout(i) = "240"                    'for 4 minutes, ie. off
                            End If
                        Next
                        .Add(Chr(0))                                'set pump option in a different line, due to Hs2.1/2.2 compiling problem, however, this would be ignore in X10, X102, and RF Valve8
                        .Add(Chr(0))
                        .Add(Chr(0))
                        .Add(Chr(0))
                    End If

                    If gRain8ModuleType = 5 Then    'UPB
                        ' The UPB input DID is reduced mod 256 so it fits one byte, so 300 becomes
                        ' 44.
                        .Add(Chr(CShort(Val(hs.GetIniSetting("RAIN8SETUP", "EPROM_UPBInputDID", "", "dalraTo.ini")) Mod 256)))        'v3.3.1.132
                    Else
                        .Add(Chr(0))                                'v3.3.1.132                                'master unit doesn't have a unit at Month
                    End If

                    ' Type 0 example: timer enabled with switch input "2" gives 1 + 8 + 16 = &H19,
                    ' and input "1" gives &H11.
                    If gRain8ModuleType = 0 Then
                        If hs.GetIniSetting("RAIN8SETUP", "TimerEnable", "", "dalraTo.ini") <> "" Then
                            i = ENABLE_TIMER_MASK
                        Else
                            i = 0
                        End If
                        If hs.GetIniSetting("RAIN8SETUP", "EPROM_UPBSwitchInput", "0", "dalraTo.ini") = "2" Then                  't3 Add input mask
                            i += ENABLE_INPUT_SWITCH_MASK + ENABLE_INPUT_MODE_MASK                             't3
                        ElseIf hs.GetIniSetting("RAIN8SETUP", "EPROM_UPBSwitchInput", "0", "dalraTo.ini") = "1" Then              't8 Add input mask
                            i += ENABLE_INPUT_MODE_MASK                             't8
                        End If

                        .Add(Chr(i))   'Option 1 byte            'v3.3.0.87

                    ElseIf gRain8ModuleType = 5 Then    'UPB
                        If hs.GetIniSetting("RAIN8SETUP", "TimerEnable", "", "dalraTo.ini") <> "" Then
                            i = ENABLE_TIMER_MASK
                        Else
                            i = 0
                        End If

                        ' UPB example: timer enabled, seconds on and switch input "1" gives 1 + 4
                        ' + 16 = &H15.
                        If hs.GetIniSetting("RAIN8SETUP", "TimerSeconds", "0", "dalraTo.ini") = "1" Then
                            i += ENABLE_TIMER_SECONDS_MASK
                        End If
                        If hs.GetIniSetting("RAIN8SETUP", "EPROM_UPBSwitchInput", "0", "dalraTo.ini") = "2" Then                  't3 Add input mask
                            i += ENABLE_INPUT_SWITCH_MASK + ENABLE_INPUT_MODE_MASK                             't3
                        ElseIf hs.GetIniSetting("RAIN8SETUP", "EPROM_UPBSwitchInput", "0", "dalraTo.ini") = "1" Then              't8 Add input mask
                            i += ENABLE_INPUT_MODE_MASK                             't8
                        End If
                        .Add(Chr(i))   'Option 1 byte
                    ElseIf gRain8ModuleType = 3 Then
                        ' The low two bits follow ENABLE_TIMER_MASK and ENABLE_X102_COMMAND_ACK,
                        ' the bits ShowTimerValues reads for type 3, on top of a fixed &HC. Any
                        ' nonzero gRain8X102Config counts as true.
                        If gRain8X102Config Then                    'v3.3.0.87 replaced gX10Or102Config in place of gRain8X102ConfigUsed
                            If gTimerEnable Then
                                .Add(Chr(&HF))              '15
                            Else
                                .Add(Chr(&HE))                                  '14
                            End If
                        Else
                            If gTimerEnable Then
                                .Add(Chr(&HD))    'v3.3.1.0 and ealier defination
                            Else
                                .Add(Chr(&HC))
                            End If
                        End If
                    ElseIf gRain8ModuleType = 1 Then  '3.3.1.95                      'for Rain8RF
                        ' The two values differ only by ENABLE_RF_PUMP, which ShowTimerValues
                        ' turns back into RFValve8Pump.
                        If gRFValve8Pump Then                           'v3.3.0.43 enable pump if first character is 1
                            .Add(Chr(&H1F))           '31
                        Else
                            .Add(Chr(&HF))
                        End If
                    Else    'Rain8RFX10 '3.3.1.95
                        .Add(Chr(&HF))
                    End If

                    .Add("U")
                    ' Types other than 0, 3 and 5 put the timers right after "U" at offsets 8 to
                    ' 15. That matches iTimerStart 9 in ShowTimerValues, and those types get zeros
                    ' in the last group instead.
                    If gRain8ModuleType <> 0 And gRain8ModuleType <> 3 And gRain8ModuleType <> 5 Then
                        .Add(Chr(CByte(Val(gRain8Timeout(0)))))  'Timeout A 1 byte
                        .Add(Chr(CByte(Val(gRain8Timeout(1)))))   'Timeout B 1 byte
                        .Add(Chr(CByte(Val(gRain8Timeout(2)))))  'Timeout C 1 byte
                        .Add(Chr(CByte(Val(gRain8Timeout(3)))))  'Timeout D 1 byte
                        .Add(Chr(CByte(Val(gRain8Timeout(4)))))  'Timeout E 1 byte
                        .Add(Chr(CByte(Val(gRain8Timeout(5)))))  'Timeout F 1 byte
                        .Add(Chr(CByte(Val(gRain8Timeout(6)))))  'Timeout G 1 byte
                        .Add(Chr(CByte(Val(gRain8Timeout(7)))))  'Timeout H 1 byte
                    Else
                        .Add(Chr(0))
                        .Add(Chr(0))
                        .Add(Chr(0))
                        .Add(Chr(0))
                        .Add(Chr(0))
                        .Add(Chr(0))
                        .Add(Chr(0))
                        .Add(Chr(0))
                    End If

                    .Add(Chr(0))
                    .Add(Chr(0))
                    .Add(Chr(0))
                    .Add(Chr(0))
                    .Add(Chr(0))
                    .Add(Chr(0))
                    .Add(Chr(0))
                    .Add(Chr(0))


                    ' Types 0, 3 and 5 put the timers in the last eight bytes, offsets 24 to 31,
                    ' which matches iTimerStart 25 in ShowTimerValues.
                    If gRain8ModuleType = 0 Or gRain8ModuleType = 3 Or gRain8ModuleType = 5 Then
                        .Add(Chr(CByte(Val(gRain8Timeout(0)))))  'Timeout A 1 byte
                        .Add(Chr(CByte(Val(gRain8Timeout(1)))))   'Timeout B 1 byte
                        .Add(Chr(CByte(Val(gRain8Timeout(2)))))  'Timeout C 1 byte
                        .Add(Chr(CByte(Val(gRain8Timeout(3)))))  'Timeout D 1 byte
                        .Add(Chr(CByte(Val(gRain8Timeout(4)))))  'Timeout E 1 byte
                        .Add(Chr(CByte(Val(gRain8Timeout(5)))))  'Timeout F 1 byte
                        .Add(Chr(CByte(Val(gRain8Timeout(6)))))  'Timeout G 1 byte
                        .Add(Chr(CByte(Val(gRain8Timeout(7)))))  'Timeout H 1 byte
                    Else
                        .Add(Chr(0))
                        .Add(Chr(0))
                        .Add(Chr(0))
                        .Add(Chr(0))
                        .Add(Chr(0))
                        .Add(Chr(0))
                        .Add(Chr(0))
                        .Add(Chr(0))
                    End If

                    bCommand = Array.ConvertAll(Of Char, Byte)(.Value.ToCharArray(), Function(c) CByte(Asc(c)))
                    .Dispose()
                End With
            End Using


            Return bCommand

        Catch ex As Exception
            hsWritelogEx("dalraTo", "SendTimerValues", ex.Message)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Queues a send and paces writes so only one waits for a reply at a time. New data is always
    ''' queued first. The queue is drained only when the timer is idle, and it stops after the first
    ''' entry written. A call with Nothing pushes the next queued entry, which is what
    ''' ProcessProgrammingData does after a full reply and Rain8ProgrammingTimeout does after a
    ''' timeout. While the port flag is false, the data is dropped without being queued.
    ''' </summary>
    Public Sub SendRain8Bytes(ByVal bData() As Byte, Optional ByVal iRetryCount As Short = 0)
        Dim b(), bKeepCopy() As Byte
        Dim bytequeue As ByteQueue
        Try
            If gRain8ProgrammingPortOpened Then

                If Not bData Is Nothing Then
                    bytequeue = New ByteQueue
                    bytequeue.Add = bData

                    If Not IsNothing(iRetryCount) Then
                        ' A retry count is set only when it is above 0, so the default of 0 leaves
                        ' the ByteQueue setting unchanged.
                        If iRetryCount > 0 Then
                            bytequeue.RetryCount = iRetryCount
                        End If
                    End If

                    Rain8ProgrammingCollection.Enqueue(bytequeue)
                    bytequeue = Nothing
                End If

                With Rain8ProgrammingTimer
                    If Not .Enabled Then
                        Do While Rain8ProgrammingCollection.Count > 0
                            bytequeue = Rain8ProgrammingCollection.Dequeue()
                            b = bytequeue.DataValue          'Actual Data to be send
                            bKeepCopy = bytequeue.Retry         'Copy of data for retry purpose
                            bytequeue = Nothing

                            ' An entry with no Retry copy is discarded and the loop moves on. If
                            ' the triggering call carried fewer than 4 bytes or none, popup 5 is
                            ' set.
                            If bKeepCopy Is Nothing Then
                                If bData Is Nothing OrElse bData.Length < 4 Then
                                    gPopupIndex = 5
                                End If
                            Else
                                EchoText("Programming OUT | " & ToHexBytes(bKeepCopy))

                                gCharacterBytesSent = bKeepCopy
                                Me.Programming_Port.Write(bKeepCopy, 0, bKeepCopy.Length)

                                ' The interval grows with the write size, from 300 ms for a
                                ' tripled command to 3200 ms for the 32-byte block. Starting the
                                ' timer also blocks later drains until a reply or timeout stops
                                ' it.
                                .Interval = RAIN8_PROGRAMMING_TIMEOUT * bKeepCopy.Length       'we once ran into timeout
                                .Start()
                                Exit Do
                            End If
                        Loop
                    End If

                End With
            End If

        Catch ex As Exception
            hsWritelogEx("dalraTo", "SendRain8Bytes", ex.Message)
        End Try

    End Sub
    Public Sub Rain8ProgrammingTimeout()
        Try

            ' Runs when no full reply arrived in time. The timer is stopped so the queue can drain
            ' again, and the next queued entry, if any, goes out.
            Rain8ProgrammingTimer.Stop()
            gProgrammingBuffer = ""
            If Rain8ProgrammingCollection.Count > 0 Then
                Call SendRain8Bytes(Nothing, 0)
            End If

        Catch ex As Exception
            hsWritelogEx("dalraTo", "Rain8ProgrammingTimeout", ex.Message)
        End Try
    End Sub


    Public Function isRF(ByVal sDC As String) As Boolean
        Dim HouseCode As Integer
        Dim UnitCode As Short
        If sDC = "" Then
            Return False
        End If

        Try
            ' The house letter is upper-cased before the check, so "c5" is treated as house C, and
            ' "Q5" gives 16 and returns False.
            HouseCode = Asc(sDC.Substring(0, 1).ToUpper) - Asc("A")
            If HouseCode < 0 Or HouseCode > 15 Then
                Return False
            End If

            ' Units 1-8 map to row 0 and 9-16 to row 1. "A1" gives Int(0) = 0, "A9" gives 1, "A17"
            ' gives 2 and is rejected. A code with no digits gives Int(-0.125) = -1.
            UnitCode = Int(Val(sDC.Substring(1)) / 8 - 0.125)         'v3.3.0.21 enhancement to extract non valve8
            If UnitCode < 0 Or UnitCode > 1 Then
                Return False
            End If

            ' True only when the ini gave this house and row type 1, the same index InitRain8RFX10
            ' uses for rtsModuleType(1).
            Return (gRain8HcUc(HouseCode, UnitCode) = 1)
        Catch ex As Exception
            hsWritelogEx("dalraTo", "isRF", ex.Message)
            Return False
        End Try
    End Function

    'Routine to add Rain8net, X10, x102, W800, Crestron, RF and timer only device dictionary. This were once in separate routine, but are
    'amalgamated into 1 subroutine for easier maintenance

    Public Sub AddRain8RFX10Unit(ByVal sType As String, ByVal sBaseAddress As String, ByVal bPump As Boolean)
        Dim iPort As Short
        Dim bRain8Enabled, bX10Enabled, bX102Enabled, bW800Enabled, bCrestronEnabled, bRFEnabled, bRain8UPBEnabled As Boolean
        Dim iTimer As Short
        Dim sUnit As String
        Dim newRain8Device As Rain8Device
        Dim sDC As String
        Dim sDictionaryKey As String

        Try
            ' Expert mode, or an unchanged key, enables all three types. Otherwise the hardware
            ' interview decides. Types other than rtsModuleType(1), (2) and (3) always leave at
            ' the next check.
            If rtbExpertMode Or Not gKeyChanged Then                                                                                'v3.3.0.49 add Or Not gKeyChanged for key available
                bX10Enabled = True
                bX102Enabled = True
                bRFEnabled = True
            Else
                bX10Enabled = InterviewBoolean("Hardware_Rain8X10")                   'v3.3.0.36
                bX102Enabled = InterviewBoolean("Hardware_Rain8X102")
                bRFEnabled = InterviewBoolean("Hardware_Rain8Wireless")
            End If

            If (Not ((sType = rtsModuleType(2) And bX10Enabled) Or (sType = rtsModuleType(3) And bX102Enabled) Or (sType = rtsModuleType(1) And bRFEnabled))) Then             'v3.3.0.16 fix Hardware_Rain8Links; v3.3.0.24 key change for x102 enable
                Exit Sub
            End If

            If rtbDebugLog Then Call hsWritelog("dalraTo Debug", "AddRain8RFX10Unit at " & sBaseAddress)

            ' The base address sets the eight valves of the bank, so "C9" gives unit C and valves
            ' 9 to 16, with keys such as "TYPE:C:9".
            sUnit = sBaseAddress.Substring(0, 1).ToUpper
            iPort = Val(sBaseAddress.Substring(1))
            For iTimer = iPort To iPort + 7

                sDictionaryKey = sType.ToUpper & ":" & sUnit & ":" & iTimer

                sDC = sUnit & iTimer
                ' If DeviceExists returns -1 for the plain code, the code comes from
                ' UseNextVirtualDevice, and that code is what both device maps store.
                If hs.DeviceExists(sDC) = -1 Then          'v3.3.0.29
                    sDC = UseNextVirtualDevice(sUnit, "Rain8", "Rain8_Unit_" & sUnit & "_Valve " & iTimer, iTimer, DOWNLOAD_ACK_GOOD, "")
                End If

                ' This is reset on every pass, and a valve whose unit key already exists reuses
                ' the stored device in the device and X102 maps below.
                newRain8Device = Nothing
                If Not Rain8UnitDictionary.ContainsKey(sDictionaryKey) Then            'v3.3.0.66
                    newRain8Device = New Rain8Device
                    With newRain8Device
                        .DC = sDC
                        .TimeOut = 60
                        .DisplayDC = NextZoneInSequence(sDC)
                        .Version = sType
                        .Unit = sUnit
                        .Valve = iTimer
                        ' Only the bank's last valve, iPort + 7, can be the pump, and only when
                        ' bPump is true.
                        .Pump = bPump And (iTimer = (iPort + 7))
                    End With
                    Rain8UnitDictionary.Add(sDictionaryKey, newRain8Device)
                Else
                    newRain8Device = Rain8UnitDictionary(sDictionaryKey)
                End If

                ' Existing device-code and X102 entries are never replaced, so the first bank to
                ' claim a code keeps it.
                If Not Rain8DeviceDictionary.ContainsKey(sDC) Then
                    Rain8DeviceDictionary.Add(sDC, newRain8Device)
                End If


                If sType = rtsModuleType(3) Then
                    If Not X102Dictionary.ContainsKey(sDC) Then
                        X102Dictionary.Add(sDC, newRain8Device)             'Map each X10 dev address as a key to the parent class Device in CommandLine; one entry/device at command Lin; mutiple entries/device at other places
                    End If
                End If

                ' Each valve is written as the device code, timeout and pump flag, for example
                ' "C9,60,False". Boolean concatenation gives True or False, and the write happens
                ' whether or not the unit was new.
                hs.SaveIniSetting("Rain8Units", sDictionaryKey, sDC & "," & CStr(newRain8Device.TimeOut) & "," & newRain8Device.Pump, "dalraTo.ini")
            Next

            ' One flush after the whole bank writes out all eight saved lines together.
            hs.FlushIniCache()

        Catch ex As Exception
            hsWritelogEx("dalraTo", "AddRain8RFX10Unit", ex.Message)
        End Try

    End Sub

#End Region

#Region " Rain8 Programming Events "


    ''' <summary>
    ''' SerialPort raises DataReceived on a secondary thread, not the thread that sent the command.
    ''' All bytes then waiting are read and passed on as status 2, and when none are waiting the
    ''' array is empty and nothing is queued.
    ''' </summary>
    Private Sub Programming_OnComm(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles Programming_Port.DataReceived
        Dim iBytesInBuffer As Integer
        Dim bLocalBytes() As Byte
        Try
            iBytesInBuffer = Me.Programming_Port.BytesToRead

            ReDim bLocalBytes(iBytesInBuffer - 1)
            Me.Programming_Port.Read(bLocalBytes, 0, iBytesInBuffer)

            Call ProcessProgrammingData(bLocalBytes, 2)

        Catch ex As Exception
            hsWritelogEx("dalraTo", "Rain8Programming onCommERROR", ex.Message)
        End Try

    End Sub

    Private Sub ReadTimeoutTimer_Tick(sender As Object, eventArgs As System.EventArgs) Handles ReadTimeoutTimer.Elapsed
        'this is triggered when the Read timer has finished waiting for has expired
        'The Read program mode waits for a bit, listening for input, to see what programming mode port the Rain8 unit is set for
        'After this time _elapses, this function is called, and it stops the timer and exits programming
        EchoText("Programming | Read EPROM response timeout")
        ' Stopping sets Enabled to false, which ends the wait loop in ReadRain8Timers.
        ReadTimeoutTimer.Stop()
    End Sub

    Private Sub Rain8ProgrammingTimer_Tick(sender As Object, eventArgs As System.EventArgs) Handles Rain8ProgrammingTimer.Elapsed
        ' Elapsed fires once the per-send interval set in SendRain8Bytes passes with no full
        ' reply. ProcessProgrammingData stops the timer first if a full reply arrives.
        Call Rain8ProgrammingTimeout()
    End Sub

#End Region


End Class
