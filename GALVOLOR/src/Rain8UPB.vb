' Switches and polls valves on UPB modules. Each module is a unit of eight valves with UPB ID
' (unit - 1) * 8 + valve, reached over a serial port, a TCP socket or xAP as gRain8UPBDriver
' selects. Work goes into the shared queue Rain8UPBSendCollection; Rain8UPBSend transmits its head
' only while Rain8UPBSendTimer is stopped, then starts the timer, whose timeout resends or skips
' the head. Received text from either transport is buffered and parsed 5 ms later by
' ProcessUPBCommData, which follows the reply chain PA, then PN or PK, then PU, with UPBReceive
' decoding state reports. InitRain8UPB loads settings and units; OpenRain8UPBPort creates the
' timers, so it must run before anything is sent.
Imports System.Text
Imports System.Windows.Forms
Imports System.IO.Ports
Imports System
Imports System.Net.Sockets


Friend Class Rain8UPB

#Region "Variables"

    Private Const msAppName As String = GlobalData.PLUGIN_NAME
    ''' <summary>
    ''' Passed as iAction to CommandUPB: 0 and 1 build a goto carrying level 00 or 64, and -1 builds
    ''' a report-state request.
    ''' </summary>
    Private Const UPB_STATUS_OFF As Short = 0
    Private Const UPB_STATUS_ON As Short = 1
    Private Const UPB_ACTION_STATUS As Short = -1

    ''' <summary>
    ''' Interval in milliseconds given to Rain8UPBSendTimer, both when a frame goes out and when a
    ''' PN or PK reply to a state request restarts the wait for the PU report.
    ''' </summary>
    Private Const RAIN8UPB_SEND_TIMEOUT As Short = 10000

    ''' <summary>
    ''' Number of attempts made by InitRain8UPBCommPort, and the RetryCount written onto entries
    ''' that Rain8UPBSendAgain puts at the tail of the queue.
    ''' </summary>
    Private Const RAIN8_TRY_COMMAND_TIMES As Short = 2

    ''' <summary>
    ''' UPB command bytes in decimal. CommandUPB uses UPB_GOTO and UPB_REPORT_STATE, and
    ''' ProcessUPBCommData compares offset 10 of the last sent frame with UPB_REPORT_STATE to tell
    ''' state requests from gotos.
    ''' </summary>
    Private Const UPB_ACTIVATE As Integer = 32
    Private Const UPB_DEACTIVATE As Integer = 33
    Private Const UPB_GOTO As Integer = 34
    Private Const UPB_FADE_START As Integer = 35
    Private Const UPB_FADE_STOP As Integer = 36
    Private Const UPB_BLINK As Integer = 37
    Private Const UPB_REPORT_STATE As Integer = 48
    Private Const UPB_STORE_PRESET As Integer = 49


    ''' <summary>
    ''' Level byte as two hex characters (hex 64 is 100). UPB_OFF_STATUS also serves as the fixed
    ''' second field that CommandUPB writes, and as the padding RequestRain8UPBStatus uses to build
    ''' its expected level.
    ''' </summary>
    Private Const UPB_OFF_STATUS = "00"
    Private Const UPB_ON_STATUS = "64"

    ''' <summary>
    ''' Written by UPBSend with the two characters at the target-ID position of each outgoing frame.
    ''' </summary>
    Private gLastSentDID As String
    Private gCommBuffer As String
    ''' <summary>
    ''' Holds the Rain8UPB entries taken out of Rain8UnitDictionary while InitRain8UPB runs, so that
    ''' AddRain8UPBUnit can give each valve key its old device code back. It is Nothing outside
    ''' InitRain8UPB, so AddRain8UPBUnit called at other times ends in its Catch for any key not
    ''' already in Rain8UnitDictionary.
    ''' </summary>
    Private CurrentDictionary As Dictionary(Of String, Rain8Device)

    Dim oUPBPlugin As Object
    ''' <summary>
    ''' Set only once a socket connection has delivered its stream; Rain8UPBPortIsOpen_Socket counts
    ''' the socket as open exactly when this is not Nothing.
    ''' </summary>
    Dim oUPBStream As NetworkStream = Nothing
    ''' <summary>
    ''' Receive buffer of 1025 bytes (VB array bounds are inclusive), shared by every BeginRead.
    ''' UPBReadWorker copies the bytes out before it starts the next read.
    ''' </summary>
    Private bBytes(1024) As Byte

    ''' <summary>
    ''' Host and port split from the "host:port" text given to OpenRain8UPB_Socket.
    ''' </summary>
    Private sRain8UPBPort As String
    Private sRain8UPBIP As String

    ''' <summary>
    ''' Enabled while a frame is awaiting its reply. Rain8UPBSend sends nothing while it runs, and
    ''' its Elapsed event resends the queue head or moves past it.
    ''' </summary>
    Private WithEvents Rain8UPBSendTimer As System.Timers.Timer
    Private WithEvents Rain8UPBWinsock As System.Net.Sockets.TcpClient

    ''' <summary>
    ''' Short delay that gathers incoming fragments before ProcessUPBCommData parses the buffer; its
    ''' handler disables it after each tick.
    ''' </summary>
    Private WithEvents UPBReceiveTimer As System.Timers.Timer
    ''' <summary>
    ''' Started for 2 seconds after a failed connect poll and stopped by UPBConnectWorker. When it
    ''' is Nothing, OpenRain8UPB_Socket builds a new TcpClient together with a new timer.
    ''' </summary>
    Private WithEvents Rain8UPBConnectTimer As System.Timers.Timer

    ''' <summary>
    ''' Created on the first serial open; its DataReceived event feeds ProcessUPBCommDataTimer.
    ''' </summary>
    Private WithEvents UPB_Port As SerialPort

#End Region

#Region "UPB Comm"

    ''' <summary>
    ''' Rebuilds the Rain8UPB setup from the RAIN8SETUP settings. It removes every Rain8UPB device
    ''' and parks the unit entries in CurrentDictionary. It then re-adds eight valves for each
    ''' numeric address in Rain8UPBModules, but only in expert mode or when Rain8UPB hardware is
    ''' selected. Finally it opens the link for driver 0 and sets the status interval. An exception
    ''' is logged and stops the work at that point, so later settings keep their earlier values.
    ''' </summary>
    Public Sub InitRain8UPB()

        Try

            GlobalData.gLastRain8UPBSend = ""

            ' Chr(34) is the double quote; quotes around stored values are removed.
            GlobalData.gRain8UPBNewUnitNumber = Replace(hs.GetIniSetting("RAIN8SETUP", "Rain8UPBNewUnitNumber", "", "dalraTo.ini"), Chr(34), "")
            ' Any "COM" is removed case-insensitively (start 1, count -1 means every occurrence),
            ' so "COM4", "com4" and "4" all store "4". OpenRain8UPB_Port adds the prefix back; on
            ' the socket path the value is the TCP port.
            GlobalData.gRain8UPBPort = Replace(Replace(hs.GetIniSetting("RAIN8SETUP", "Rain8UPBPort", "", "dalraTo.ini"), Chr(34), ""), "COM", "", 1, -1, CompareMethod.Text)
            GlobalData.gRain8UPBIP = Trim(Replace(hs.GetIniSetting("RAIN8SETUP", "Rain8UPBIP", "", "dalraTo.ini"), Chr(34), ""))
            ' A non-empty IP address selects the TCP socket over the serial port for every later
            ' open, close and send.
            GlobalData.gTCPPortUPB = (GlobalData.gRain8UPBIP <> "")

            GlobalData.gRain8UPBXapAddress = hs.GetIniSetting("RAIN8SETUP", "Rain8UPBXapAddress", "", "dalraTo.ini")
            GlobalData.gNetiomAddressUPB = hs.GetIniSetting("RAIN8SETUP", "NetiomAddressUPB", "", "dalraTo.ini")
            ' Val gives 0 for missing or non-numeric text. With 0 this class opens the serial port
            ' or socket itself; any other value skips opening and counts the link as open. With 1,
            ' SetRain8UPBZone sends xAP on/off messages; with 2, Rain8UPBSend sends queued frames
            ' as xAP and CloseRain8UPBPort closes nothing.
            GlobalData.gRain8UPBDriver = Val(hs.GetIniSetting("RAIN8SETUP", "Rain8UPBDriver", "0", "dalraTo.ini"))
            GlobalData.gRain8UPBModules = hs.GetIniSetting("RAIN8SETUP", "Rain8UPBModules", "", "dalraTo.ini")

            ' Network ID written into every frame by CommandUPB; it defaults to 1.
            GlobalData.gUPBNetID = Val(hs.GetIniSetting("RAIN8SETUP", "UPBNetID", "1", "dalraTo.ini"))

            GlobalData.gExpectedUPBResponse = ""
            GlobalData.gUPBCommBuffer = ""

            oUPBPlugin = Nothing

            ' remove the devices of the Rain8UPB type
            Dim bDone As Boolean = True
            ' Removing from a Dictionary inside For Each invalidates the enumerator. Each pass
            ' therefore removes at most one Rain8UPB device, leaves the For Each and starts a new
            ' pass. The loop ends after a pass that finds none.
            Do While bDone
                bDone = False
                If GlobalData.Rain8DeviceDictionary.Count > 0 Then

                    For Each oDevice As KeyValuePair(Of String, Rain8Device) In GlobalData.Rain8DeviceDictionary
                        ' Devices are matched by Version, which AddRain8UPBUnit sets to
                        ' rtsModuleType(5).
                        If oDevice.Value.Version = RTData.rtsModuleType(5) Then
                            GlobalData.Rain8DeviceDictionary.Remove(oDevice.Key)
                            bDone = True
                            Exit For
                        End If
                    Next

                End If


            Loop

            ' Keys are "type:address:valve", compared without regard to case, matching how
            ' AddRain8UPBUnit builds them.
            CurrentDictionary = New Dictionary(Of String, Rain8Device)(StringComparer.CurrentCultureIgnoreCase)

            bDone = True
            ' Same one-at-a-time removal as above, but each match is first copied into
            ' CurrentDictionary so that its device code survives the rebuild. Units no longer in
            ' the module list are not re-added and so drop out.
            Do While bDone
                bDone = False
                If GlobalData.Rain8UnitDictionary.Count > 0 Then

                    For Each oDevice As KeyValuePair(Of String, Rain8Device) In GlobalData.Rain8UnitDictionary
                        If oDevice.Value.Version = RTData.rtsModuleType(5) Then
                            CurrentDictionary.Add(oDevice.Key, oDevice.Value)
                            GlobalData.Rain8UnitDictionary.Remove(oDevice.Key)
                            bDone = True
                            Exit For
                        End If
                    Next

                End If

            Loop

            ' now look for Rain8UPB Unit entries in the list of modules
            If (GlobalData.gRain8UPBModules <> "") And (RTData.rtbExpertMode Or InterviewBoolean("Hardware_Rain8UPB")) Then

                ' Addresses are comma separated, so "3,5" adds units 3 and 5, each with eight
                ' valves.
                Dim saModules() As String = Split(GlobalData.gRain8UPBModules, ",")

                For i As Integer = 0 To saModules.Length - 1
                    ' A non-numeric entry is logged and skipped, and the rest of the list is still
                    ' processed.
                    If IsNumeric(saModules(i)) Then
                        AddRain8UPBUnit(Val(saModules(i)))
                    Else
                        Common.hsWritelog(msAppName & " Debug", "Rain8UPB module list contains and invalid modlue in range 1 to 250 " & GlobalData.gRain8UPBModules)
                    End If
                Next

            End If

            ' Released so that entries AddRain8UPBUnit did not reuse are discarded rather than
            ' offered again later.
            CurrentDictionary = Nothing

            If GlobalData.gRain8UPBDriver = 0 Then
                If GlobalData.gRain8UPBPort <> "" Then

                    ' Opens only when the link is not already open, so calling InitRain8UPB again
                    ' keeps a working link.
                    If Not Rain8UPBPortIsOpen() Then

                        GlobalData.gRain8UPBPortOpened = OpenRain8UPBPort()

                    End If

                    Dim sStatusInterval As String = Replace(hs.GetIniSetting("RAIN8SETUP", "Rain8UPBStatusInterval", "", "dalraTo.ini"), Chr(34), "")

                    If IsNumeric(sStatusInterval) Then
                        ' CType to Short throws for values above 32767. The outer Catch then logs
                        ' it, and the interval keeps its earlier value.
                        GlobalData.gRain8UPBStatusInterval = CType(sStatusInterval, Short)
                    Else
                        GlobalData.gRain8UPBStatusInterval = 0
                    End If

                Else
                    ' With no port configured, the interval is 0.
                    GlobalData.gRain8UPBStatusInterval = 0
                End If

                GlobalData.gRain8UPBStatusCount = GlobalData.gRain8UPBStatusInterval

            Else
                ' Drivers other than 0 open no local port, so the link is counted as open. The
                ' interval is read with Val, which yields 0 for empty or non-numeric text.
                GlobalData.gRain8UPBStatusInterval = CInt(Val(Replace(hs.GetIniSetting("RAIN8SETUP", "Rain8UPBStatusInterval", "", "dalraTo.ini"), Chr(34), "")))

                GlobalData.gRain8UPBPortOpened = True
            End If

        Catch ex As Exception
            Common.hsWritelogEx(msAppName, "InitRain8UPB", ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Tries OpenRain8UPBPort up to RAIN8_TRY_COMMAND_TIMES times and closes the link between
    ''' failures. Success sets iAttempts to 3, a value the counter cannot otherwise reach, which
    ''' both ends the loop and makes the result True. Two failures leave it at 2, so the result is
    ''' False.
    ''' </summary>
    Public Function InitRain8UPBCommPort() As Boolean

        Try

            Dim iAttempts As Short = 0

            While iAttempts < RAIN8_TRY_COMMAND_TIMES

                If OpenRain8UPBPort() Then
                    Common.hsWritelogNoBlink(msAppName, "Rain8UPB Comm Port " & GlobalData.gRain8UPBIP & " " & GlobalData.gRain8UPBPort & " Opened")
                    iAttempts = 3
                Else
                    ' Only the second failure is logged, so a single transient failure stays
                    ' quiet.
                    If iAttempts = 1 Then Common.hsWritelog(msAppName, "Error Opening Rain8UPB Comm Port number  " & GlobalData.gRain8UPBIP & " " & GlobalData.gRain8UPBPort)
                    CloseRain8UPBPort()
                    iAttempts = iAttempts + 1
                End If

            End While

            Return (iAttempts = 3)

        Catch ex As Exception
            Common.hsWritelogEx(msAppName, "InitRain8UPBCommPort", ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Opens the link for the selected driver and, after the first success, sends the one-time PIM
    ''' setup frame. When the Rain8UPB interface is not selected, the link is closed and False is
    ''' returned. Driver values other than 0 count as open without any I/O.
    ''' </summary>
    Public Function OpenRain8UPBPort() As Boolean
        Dim sError As String = ""
        Try
            sError = ""

            Dim bInterface As Boolean
            If RTData.rtbExpertMode Then
                bInterface = True ' it is selected by selecting Rain8UPB in the interface
            Else
                bInterface = InterviewBoolean("Hardware_Rain8UPB")
            End If

            OpenRain8UPBPort = False

            If bInterface Then

                ' The timers are created on the first open only, for every driver. Both start
                ' stopped, so Rain8UPBSend sees an idle link.
                If UPBReceiveTimer Is Nothing Then
                    UPBReceiveTimer = New System.Timers.Timer
                    UPBReceiveTimer.Stop()
                    Rain8UPBSendTimer = New System.Timers.Timer
                    Rain8UPBSendTimer.Stop()
                End If

                ' Only driver 0 touches a port. The socket is chosen when an IP is configured, and
                ' the IP and port are joined as "host:port" for OpenRain8UPB_Socket to split.
                If GlobalData.gRain8UPBDriver = 0 Then

                    If GlobalData.gTCPPortUPB Then
                        OpenRain8UPBPort = OpenRain8UPB_Socket(GlobalData.gRain8UPBIP & ":" & GlobalData.gRain8UPBPort)
                    Else
                        OpenRain8UPBPort = OpenRain8UPB_Port(GlobalData.gRain8UPBPort)
                    End If
                Else
                    OpenRain8UPBPort = True
                End If

            Else
                CloseRain8UPBPort()

            End If

            If OpenRain8UPBPort Then

                ' The flag is set straight after the frame is handed to SendPIMMessage, not on any
                ' reply, so an unanswered setup frame is not sent again by this method.
                If Not GlobalData.gUPBPIMInitialized Then

                    ' SendPIMMessage sets the expected reply to PA; with driver 2, UPBSend writes
                    ' nothing.
                    SendPIMMessage(ToHex(&H70) & ToHex(&H3))
                    '17 70 03 8C 
                    GlobalData.gUPBPIMInitialized = True
                End If
            End If

            Return OpenRain8UPBPort

        Catch ex As Exception
            Common.hsWritelog(msAppName, "OpenRain8UPBPort " & sError)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Clears the opened flag for every driver. Driver 2 has no local port, while drivers 0 and 1
    ''' close the socket or serial port that gTCPPortUPB selects.
    ''' </summary>
    Public Sub CloseRain8UPBPort()

        GlobalData.gRain8UPBPortOpened = False

        If GlobalData.gRain8UPBDriver = 2 Then

        Else
            If GlobalData.gTCPPortUPB Then

                CloseRain8UPB_Socket()
            Else
                CloseRain8UPB_Port()
            End If

        End If

    End Sub

    ''' <summary>
    ''' Checks without reconnecting. For the socket, open means a stream was obtained; for serial,
    ''' the port object exists and is open. Drivers other than 0 always report open.
    ''' </summary>
    Public Function Rain8UPBPortIsOpen() As Boolean

        Try
            If GlobalData.gRain8UPBDriver = 0 Then

                If GlobalData.gTCPPortUPB Then
                    Rain8UPBPortIsOpen = Rain8UPBPortIsOpen_Socket()
                Else
                    Rain8UPBPortIsOpen = Rain8UPBPortIsOpen_Port()
                End If

            Else
                Return True
            End If

        Catch ex As Exception
            Common.hsWritelogEx(msAppName, "Rain8UPBPortIsOpen", ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Unlike Rain8UPBPortIsOpen, a dropped TCP connection triggers OpenRain8UPBPort here, which
    ''' can block for about two seconds while the connect is polled. A serial port is not reopened
    ''' here. If no TcpClient exists yet, the exception is logged and False is returned.
    ''' </summary>
    Public Function Rain8UPBPortOpen() As Boolean

        Try
            If GlobalData.gRain8UPBDriver = 0 Then

                If GlobalData.gTCPPortUPB Then
                    If Rain8UPBWinsock.Connected Then
                        Return True
                    Else
                        Return OpenRain8UPBPort()
                    End If
                Else

                    If UPB_Port Is Nothing Then
                        Return False
                    Else
                        Return UPB_Port.IsOpen
                    End If

                End If

            Else
                Return True
            End If

        Catch ex As Exception
            Common.hsWritelogEx(msAppName, "Rain8UPBPortOpen", ex.Message)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Parses every complete reply in gUPBCommBuffer. A reply starts at "P", ends at a carriage
    ''' return and begins with a two-letter code. A PU reply carries a UPB message for UPBReceive,
    ''' while other codes advance gExpectedUPBResponse, which SendUPBMessage set to PA. Incomplete
    ''' data stays buffered while a send is pending and is discarded when none is.
    ''' </summary>
    Public Sub ProcessUPBCommData()

        Try

            ' A single leftover character is kept, since no reply can be that short.
            Do While GlobalData.gUPBCommBuffer.Length > 1

                Dim iEndMarker As Integer
                Dim sResponse As String

                ' InStr is 1-based: a result of 3 means two characters of noise precede the P, and
                ' Substring(2) drops them. After this step the buffer starts at a P whenever one
                ' exists.
                iEndMarker = InStr(GlobalData.gUPBCommBuffer, "P")


                If iEndMarker > 1 Then
                    GlobalData.gUPBCommBuffer = GlobalData.gUPBCommBuffer.Substring(iEndMarker - 1)


                End If

                ' After the trim, a carriage return at position 1, or none at all, means no
                ' complete reply is buffered yet.
                iEndMarker = InStr(GlobalData.gUPBCommBuffer, vbCr)


                If iEndMarker > 1 Then

                    ' Takes the reply without its carriage return, and Substring(iEndMarker) also
                    ' drops that carriage return from what stays buffered. For example, "PA", CR,
                    ' "PU..." gives "PA" and leaves "PU...".
                    sResponse = GlobalData.gUPBCommBuffer.Substring(0, iEndMarker - 1)
                    GlobalData.gUPBCommBuffer = GlobalData.gUPBCommBuffer.Substring(iEndMarker)

                    Dim sCode As String
                    Dim sUPBData As String
                    ' A one-character reply, a lone "P" before the carriage return, throws here
                    ' and ends this pass through the Catch.
                    sCode = sResponse.Substring(0, 2)
                    sResponse = sResponse.Substring(2)

                    Select Case sCode

                        Case "PU"

                            Dim sUPBHouseAddress As String
                            Dim sLastUPBHouseAddress As String
                            Dim bRetry As Boolean

                            ' Offset 6 of a frame built by CommandUPB is the target ID. Offset 8
                            ' of the PU body must carry the same ID; reports from other devices
                            ' are ignored, and the send timer keeps running.
                            sLastUPBHouseAddress = GlobalData.gLastRain8UPBSend.Substring(6, 2)

                            sUPBHouseAddress = sResponse.Substring(8, 2)


                            If sLastUPBHouseAddress = sUPBHouseAddress Then

                                GlobalData.gExpectedUPBResponse = ""
                                ' UPBReceive returns the level for a valve report, and an empty
                                ' string for meters, switches, bad checksums and other commands.
                                sUPBData = UPBReceive(sResponse)

                                ' dequeue an item
                                SyncLock GlobalData.Rain8UPBSendCollection

                                    If GlobalData.Rain8UPBSendCollection.Count > 0 Then

                                        ' is the message for the expected message
                                        If GlobalData.Rain8UPBSendCollection.Peek.Status = sUPBData Or GlobalData.Rain8UPBSendCollection.Peek.Status = "" Then
                                            ' Dequeuing does not stop the send timer, and
                                            ' Rain8UPBSend refuses to send while the timer runs,
                                            ' so the next head goes out when the timer elapses.
                                            GlobalData.Rain8UPBSendCollection.Dequeue()

                                            bRetry = False

                                        Else
                                            bRetry = True
                                        End If
                                    End If
                                End SyncLock

                                If bRetry Then
                                    ' Called outside the lock; Rain8UPBSendAgain takes the lock
                                    ' itself and then calls Rain8UPBSend.
                                    Rain8UPBSendAgain()
                                End If

                            End If

                        Case Else
                            ' Outside PU, the chain is PA followed by PN or PK. A code that does
                            ' not match the expected step is ignored.
                            If GlobalData.gExpectedUPBResponse = "PA" Then
                                If sCode = GlobalData.gExpectedUPBResponse Then
                                    GlobalData.gExpectedUPBResponse = "PN"
                                End If
                            ElseIf GlobalData.gExpectedUPBResponse = "PN" Then
                                If (sCode = GlobalData.gExpectedUPBResponse) Or (sCode = "PK") Then

                                    ' change the timeout and apply new timeout
                                    With Rain8UPBSendTimer
                                        SyncLock GlobalData.Rain8UPBSendCollection

                                            If GlobalData.Rain8UPBSendCollection.Count > 0 Then

                                                If RTData.rtbDebugLog Then
                                                    Common.hsWritelog(msAppName & " Debug", "ProcessUPBCommData gLastRain8UPBSend=" & GlobalData.gLastRain8UPBSend)
                                                End If

                                                ' Offset 10 of the last frame is its command. A
                                                ' state request keeps its queue entry and waits a
                                                ' fresh full timeout for the PU report, while a goto
                                                ' is finished here and dequeued.
                                                If GlobalData.gLastRain8UPBSend.Substring(10, 2) = ToHex(UPB_REPORT_STATE) Then
                                                    .Stop()
                                                    .Interval = RAIN8UPB_SEND_TIMEOUT

                                                    .Start()
                                                    GlobalData.gExpectedUPBResponse = "PU"
                                                Else
                                                    ' As with a PU match, the timer keeps running, so
                                                    ' the following head waits for it to elapse.
                                                    GlobalData.Rain8UPBSendCollection.Dequeue()
                                                    GlobalData.gExpectedUPBResponse = ""
                                                End If
                                            End If

                                        End SyncLock
                                    End With

                                End If
                            End If

                    End Select

                End If


                ' With no send pending, whatever remains is unsolicited and is discarded, which
                ' also ends the loop.
                If Not Rain8UPBSendTimer.Enabled Then
                    GlobalData.gUPBCommBuffer = ""
                ElseIf iEndMarker <= 1 Then
                    ' No whole reply yet: the rest waits for more data.
                    Exit Do
                End If

            Loop


        Catch ex As Exception
            Common.hsWritelogEx(msAppName, "ProcessUPBCommData", ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' The valve's UPB ID is (iUnit - 1) * 8 + iValve, so unit 2 valve 3 gives 11. sStatus is the
    ''' level the report must show, and sCommand is the frame to resend when it does not.
    ''' </summary>
    Public Sub RequestUPBStatus(ByVal iDC As Short, ByVal iUnit As Short, ByVal iValve As Short, ByVal sStatus As String, ByVal sCommand As String)

        Rain8UPBSend(CommandUPB(((iUnit - 1) * 8) + iValve, UPB_ACTION_STATUS), sStatus, RTData.rtsRain8HouseCode & iDC, sCommand)

    End Sub

    ''' <summary>
    ''' Drops the queue head without checking any reply, then starts sending the next entry.
    ''' </summary>
    Private Sub Rain8UPBSendNext()

        Dim bMore As Boolean = False

        SyncLock GlobalData.Rain8UPBSendCollection

            If RTData.rtbDebugLog Then Common.hsWritelog(msAppName & " Debug", "Rain8UPBSendNext Count=" & GlobalData.Rain8UPBSendCollection.Count)


            If GlobalData.Rain8UPBSendCollection.Count > 0 Then

                GlobalData.Rain8UPBSendCollection.Dequeue()
                bMore = True

            End If

        End SyncLock

        If bMore Then
            Rain8UPBSend("", "", "")
        End If

    End Sub

    ''' <summary>
    ''' Handles a report whose level did not match. If the entry carries a command and
    ''' CommandRetryCount is above 0, the command is queued again, followed by the report with one
    ''' retry fewer, both behind the other waiting entries. Otherwise the zone is marked failed.
    ''' Either way the head is removed and Rain8UPBSend is called.
    ''' </summary>
    Private Sub Rain8UPBSendAgain()

        Dim bMore As Boolean = False


        SyncLock GlobalData.Rain8UPBSendCollection
            If RTData.rtbDebugLog Then Common.hsWritelog(msAppName & " Debug", "Rain8UPBSendAgain Count=" & GlobalData.Rain8UPBSendCollection.Count)


            If GlobalData.Rain8UPBSendCollection.Count > 0 Then
                ' put the message back into the queue
                Dim oCommQueue As CommQueue = GlobalData.Rain8UPBSendCollection.Peek
                Dim oCommReport As CommQueue
                ' retry if there is a command for the device and the retry count has not been exhausted 
                If (oCommQueue.Command_Renamed <> "") And (oCommQueue.CommandRetryCount > 0) Then
                    oCommReport = New CommQueue
                    With oCommReport

                        ' The new entry carries only the command and the same device code, with
                        ' empty Status and Command, so any reply accepts it and it can never
                        ' trigger another resend.
                        .AddDC(oCommQueue.Command_Renamed, oCommQueue.DC)
                        .RetryCount = RAIN8_TRY_COMMAND_TIMES
                        .Status = ""
                        .Command_Renamed = ""

                    End With
                    GlobalData.Rain8UPBSendCollection.Enqueue(oCommReport)

                    With oCommQueue
                        .RetryCount = RAIN8_TRY_COMMAND_TIMES

                        ' CommandRetryCount starts at 3 in Rain8UPBSend: 3, 2 and 1 each resend
                        ' the command, and at 0 the zone is marked failed.
                        .CommandRetryCount = oCommQueue.CommandRetryCount - 1
                    End With
                    GlobalData.Rain8UPBSendCollection.Enqueue(oCommQueue)

                    oCommReport = Nothing
                Else
                    TraceMessage("Rain8UPBSendAgain", False, False)
                    RTData.oRealTimeClass.UpdateZoneFailStatus(oCommQueue.DC)
                End If
                oCommQueue = Nothing

                GlobalData.Rain8UPBSendCollection.Dequeue()
                bMore = True

            End If

        End SyncLock

        If bMore Then
            Rain8UPBSend("", "", "")
        End If

    End Sub

    ''' <summary>
    ''' Queues a state request to the given ID with no expected level and no device code. Any PU
    ''' from that ID dequeues it, and a failed request marks no zone. Val's result is narrowed to
    ''' Short for CommandUPB.
    ''' </summary>
    Public Sub RequestUPBMeterReading(ByVal sSourceDID As String)

        Rain8UPBSend(CommandUPB(Val(sSourceDID), UPB_ACTION_STATUS), "", "")

    End Sub


    ''' <summary>
    ''' Queues Data when it is given, then sends the queue head if the link is up and no frame is
    ''' awaiting a reply; calls with empty Data only try to send. New entries start with RetryCount
    ''' 4 and CommandRetryCount 3. The head stays queued after sending; a reply or the timeout
    ''' removes it.
    ''' </summary>
    Public Sub Rain8UPBSend(ByVal Data As String, Optional ByVal Status As String = "", Optional ByVal sDCIn As String = "", Optional ByVal sCommand As String = "")

        Try
            ' prepare the Rain8UPB Command, make sure the rain8 data is prepared for sending whilst waiting for the previous command to be issued to rain8

            If RTData.rtbDebugLog Then Common.hsWritelog(msAppName & " Debug", "Rain8UPBSend " & Data & ", CollectionCount=" & GlobalData.Rain8UPBSendCollection.Count)

            ' After five failed socket connects, new work is no longer queued. UPBConnectWorker
            ' resets the count on the next successful connect.
            If GlobalData.gConnectCountUPB < 5 Then

                If Data <> "" Then
                    ' only add a new command if there is a command to add

                    Dim oCommQueue As New CommQueue
                    oCommQueue.AddDC(Data, sDCIn)
                    oCommQueue.RetryCount = 4
                    oCommQueue.Status = Status
                    oCommQueue.CommandRetryCount = 3
                    oCommQueue.Command_Renamed = sCommand
                    SyncLock GlobalData.Rain8UPBSendCollection
                        GlobalData.Rain8UPBSendCollection.Enqueue(oCommQueue)
                    End SyncLock
                    oCommQueue = Nothing
                End If

            End If

            ' For TCP this check can reconnect. When the link is down, the entry queued above
            ' stays queued, but its zone is marked failed at once.
            If Rain8UPBPortOpen() Then
                With Rain8UPBSendTimer
                    If Not .Enabled Then
                        Dim bMore As Boolean

                        SyncLock GlobalData.Rain8UPBSendCollection
                            bMore = GlobalData.Rain8UPBSendCollection.Count > 0
                        End SyncLock

                        ' if the Rain8UPB queue is not empty then send another command
                        If bMore Then

                            Dim oCommJustSent As CommQueue
                            Dim sDC2 As String
                            ' Peek runs outside the lock. Retry supplies the frame to send, and an
                            ' empty result means the entry is dropped below.
                            oCommJustSent = GlobalData.Rain8UPBSendCollection.Peek

                            GlobalData.gLastRain8UPBSend = oCommJustSent.Retry

                            sDC2 = oCommJustSent.DC

                            If RTData.rtbDebugLog Then Common.hsWritelog(msAppName & " Debug", "Rain8UPBSend Retry " & sDC2 & " gLastRain8UPBSend=" & GlobalData.gLastRain8UPBSend)
                            oCommJustSent = Nothing


                            If GlobalData.gLastRain8UPBSend <> "" Then
                                ' The timer is restarted before writing, so its full timeout
                                ' covers the reply.
                                .Stop()

                                .Interval = RAIN8UPB_SEND_TIMEOUT

                                .Start()

                                ' Driver 2 wraps the bare frame, without the prefix, checksum and
                                ' carriage return SendUPBMessage adds, as xAP text: "!" followed
                                ' by each character's code in hex, so "07" becomes "!3037". The
                                ' Exit Sub skips the direct write.
                                If GlobalData.gRain8UPBDriver = 2 Then
                                    Dim sMessage As String = "!"
                                    For i As Integer = 1 To GlobalData.gLastRain8UPBSend.Length
                                        sMessage = sMessage & ToHex(Asc(GlobalData.gLastRain8UPBSend.Substring(i - 1, 1)))
                                    Next
                                    ' The message goes to the SerialPort.Out endpoint at
                                    ' gNetiomAddressUPB. Chr(1) separates each name from its
                                    ' value, and Chr(0) ends each pair.
                                    xapGlobal.SendXapBuffered(GlobalData.gNetiomAddressUPB & ":SerialPort.Out", "xapbsc.cmd", "output.state", "state" & Chr(1) & "on" & Chr(0) & "id" & Chr(1) & "*" & Chr(0) & "text" & Chr(1) & sMessage, "", "")
                                    Exit Sub

                                Else
                                    ' SendUPBMessage adds the prefix character, checksum and
                                    ' carriage return, sets the expected reply to PA and writes
                                    ' the frame.
                                    SendUPBMessage(GlobalData.gLastRain8UPBSend)
                                End If

                            Else
                                ' dequeue an item
                                SyncLock GlobalData.Rain8UPBSendCollection
                                    ' Removes the exhausted entry. Its zone is then marked failed
                                    ' unless a communication test is running, and sending moves on
                                    ' to the next entry.
                                    If GlobalData.Rain8UPBSendCollection.Count > 0 Then GlobalData.Rain8UPBSendCollection.Dequeue()
                                End SyncLock

                                If (sDC2 <> "") And (Not RTData.rtbRain8UPBCommTest) Then
                                    TraceMessage("Rain8UPBSends", False, False)
                                    RTData.oRealTimeClass.UpdateZoneFailStatus(sDC2) ' failed
                                End If

                                SyncLock GlobalData.Rain8UPBSendCollection

                                    bMore = GlobalData.Rain8UPBSendCollection.Count > 0

                                End SyncLock

                                If bMore Then
                                    ' Recursive call: each level drops one exhausted entry, so
                                    ' depth grows with the number of consecutive exhausted entries
                                    ' until one can be sent.
                                    Rain8UPBSend("", "", "")
                                End If

                            End If
                        End If

                    End If
                End With

            Else
                ' Marks the zone failed because the link is down. Calls with an empty sDCIn, such
                ' as queue restarts, mark nothing.
                If sDCIn <> "" Then
                    TraceMessage("Rain8UPBSend2", False, False)
                    RTData.oRealTimeClass.UpdateZoneFailStatus(sDCIn)
                End If
                Exit Sub
            End If

        Catch ex As Exception
            Common.hsWritelogEx(msAppName, "Rain8UPBSend", ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Switches one Rain8UPB valve, found in Rain8DeviceDictionary by the house code plus iDC.
    ''' Driver 1 sends an xAP on/off and returns. Other drivers queue a goto, then a state request
    ''' expecting the same level with the goto attached for resending. A device the hs side reports
    ''' as disabled is then shown as failed.
    ''' </summary>
    Public Sub SetRain8UPBZone(ByVal iDC As Short, ByVal bOn As Boolean, Optional ByVal bNoLog As Boolean = False)

        Try

            If RTData.rtbDebugLog Then
                Common.hsWritelog(msAppName & " Debug", "SetRain8UPBZone " & CShort(iDC) & ",Level=" & bOn)
            End If

            Dim sHouseDevice As String
            Dim iUPBID As Short

            Dim iNewStatus As Short
            Dim sMod As String

            Dim iUnit As Short
            Dim iValve As Short
            Dim sTmp As String
            Dim sVersion As String
            Dim sUnit As String
            Dim sValve As String

            sHouseDevice = RTData.rtsRain8HouseCode & CShort(iDC)

            If GlobalData.Rain8DeviceDictionary.ContainsKey(sHouseDevice) Then
                With GlobalData.Rain8DeviceDictionary.Item(sHouseDevice)
                    sVersion = .Version
                    sUnit = .Unit
                    sValve = .Valve
                End With
            Else
                Common.hsWritelog(msAppName, "SetRain8UPBZone: Unable to associate Device " & sHouseDevice & " with a Rain8UPB valve")
                Exit Sub
            End If


            If (Not RTData.rtbParentIsStandAlone) Then


                If GlobalData.gLogRain8Net And Not bNoLog Then

                    Common.hsWritelog(msAppName, "Rain8-UPB Unit " & sUnit & ", Valve " & sValve & " " & sHouseDevice & ": " & Common.ZoneName(sHouseDevice) & " " & Common.BooleanToOffOn(bOn))

                End If

            End If


            ' Only devices whose Version is the Rain8UPB module type are driven; others are logged
            ' and skipped.
            If sVersion <> RTData.rtsModuleType(5) Then
                Common.hsWritelog(msAppName, "SetRain8UPBZone: Device " & CStr(sHouseDevice) & " is associated with Rain8UPB Unit " & sVersion & ":" & sUnit & " rather than a UPB Device")
                Exit Sub
            End If


            iValve = CShort(Val(sValve))
            iUnit = CShort(Val(sUnit))
            ' Unit 3 valve 5 gives (3 - 1) * 8 + 5 = 21, the same mapping that UPBReceive
            ' reverses.
            iUPBID = CShort((iUnit - 1) * 8 + iValve)

            Select Case GlobalData.gRain8UPBDriver

                Case 1
                    If bOn Then
                        sMod = "on"
                    Else
                        sMod = "off"
                    End If

                    ' The xAP ID is the unit in hex followed by the valve in hex, not the UPB ID;
                    ' Chr(1) and Chr(0) separate names, values and pairs.
                    xapGlobal.SendXapBuffered(GlobalData.gRain8UPBXapAddress, "xapbsc.cmd", "output.state.1", "ID" & Chr(1) & Common.ToHex(iUnit) & Common.ToHex(iValve) & Chr(0) & "State" & Chr(1) & sMod, "", "")

                    Exit Sub

                Case Else
                    If bOn Then
                        If RTData.rtbDebugLog Then Common.hsWritelog(msAppName & " Debug", "SetRain8UPBZone ON, Units On= " & iNewStatus)

                        sTmp = CommandUPB(iUPBID, UPB_STATUS_ON)

                        ' The goto is queued first, so it goes out before the state request that
                        ' checks it. The request keeps sTmp so that a wrong level can resend the
                        ' goto.
                        Rain8UPBSend(sTmp, , sHouseDevice)

                        RequestUPBStatus(iDC, iUnit, iValve, UPB_ON_STATUS, sTmp)

                    Else
                        If RTData.rtbDebugLog Then Common.hsWritelog(msAppName & " Debug", "SetRain8UPBZone OFF")

                        sTmp = CommandUPB(iUPBID, UPB_STATUS_OFF)
                        Rain8UPBSend(sTmp, , sHouseDevice)

                        RequestUPBStatus(iDC, iUnit, iValve, UPB_OFF_STATUS, sTmp)

                    End If

            End Select

            ' Runs after the commands are queued; driver 1 has already returned and never reaches
            ' it.
            If hs.DeviceStatus(sHouseDevice) = DeviceStatus.DISABLED Then

                If RTData.rtoPumpDictionary.ContainsKey(sHouseDevice) Then
                    Common.FormatPump(sHouseDevice, "FAIL", False)

                ElseIf RTData.rtoFertDictionary.ContainsKey(sHouseDevice) Then
                    Common.FormatFert(sHouseDevice, "FAIL")

                ElseIf RTData.rtoValveDictionary.ContainsKey(sHouseDevice) Then
                    Common.FormatSprinkler(sHouseDevice, "FAIL", True)

                    ' The valve dictionary's value indexes the zone flag arrays. The zone loses
                    ' manual enable and is marked manually failed.
                    RTData.rtbZoneManualEnable(RTData.rtoValveDictionary(sHouseDevice)) = False
                    RTData.rtbZoneManualFailed(RTData.rtoValveDictionary(sHouseDevice)) = True
                End If
            End If

        Catch ex As Exception
            Common.hsWritelogEx(msAppName, "SetRain8UPBZone", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Queues a state request for every Rain8UPB valve and starts sending if idle. Odd valves are
    ''' expected at level 64 and even valves at 00. Each entry has RetryCount 1 and no command, so a
    ''' mismatch marks the zone failed instead of resending anything.
    ''' </summary>
    Public Sub RequestRain8UPBStatus(Optional ByVal sDC As String = "")
        ' queue a status request for each Rain8UPB valve
        Try
            Dim iUnit As Short
            Dim iValve As Short
            Dim uDevice As Rain8Device

            If RTData.rtbDebugLog Then
                Common.hsWritelog(msAppName & " Debug", "Request Rain8UPB Status " & CShort(GlobalData.gRain8UPBStatusCount))

            End If

            For Each oDevice As KeyValuePair(Of String, Rain8Device) In GlobalData.Rain8UnitDictionary
                ' Keys begin with the module type, so their first three characters are compared
                ' with rtsModuleType(5).
                If oDevice.Key.Substring(0, 3) = RTData.rtsModuleType(5) Then

                    uDevice = oDevice.Value
                    Dim oCommQueue As CommQueue
                    With uDevice

                        iUnit = CShort(Val(.Unit))
                        iValve = CShort(Val(.Valve))
                        oCommQueue = New CommQueue


                        oCommQueue.AddDC(CommandUPB(((iUnit - 1) * 8) + iValve, UPB_ACTION_STATUS), uDevice.DC)
                        oCommQueue.RetryCount = 1

                        ' (iValve Mod 2) * &H40 is 64 or 0, appended as decimal text. Valve 3
                        ' gives "0064" and keeps "64"; valve 4 gives "000" and keeps "00".
                        Dim s As String = UPB_OFF_STATUS & (iValve Mod 2) * &H40

                        oCommQueue.Status = s.Substring(s.Length - 2)

                        oCommQueue.CommandRetryCount = 0
                        oCommQueue.Command_Renamed = ""

                        SyncLock GlobalData.Rain8UPBSendCollection

                            GlobalData.Rain8UPBSendCollection.Enqueue(oCommQueue)

                        End SyncLock

                        oCommQueue = Nothing
                    End With
                End If
            Next
            uDevice = Nothing

            ' Starts the queue only when no reply is pending, since Rain8UPBSend would not send
            ' anyway.
            If Not Rain8UPBSendTimer.Enabled Then
                Rain8UPBSend("", "", "")
            End If

        Catch ex As Exception
            Common.hsWritelogEx(msAppName, "RequestRain8UPBStatus", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Advances gTestValve through 1 to 8, with 8 wrapping to 1. On every unit, it sets the
    ''' Rain8UPB valve with that number on and all other valves off. gTestCycles counts the calls
    ''' that found any units.
    ''' </summary>
    Public Sub SendRain8UPBTestPattern()
        ' sends a test pattern
        Try
            Dim iUnit As Short

            If RTData.rtbDebugLog Then
                Common.hsWritelog(msAppName & " Debug", "SendRain8TestPattern " & CShort(GlobalData.gRain8StatusCount))
            End If

            If GlobalData.Rain8UnitDictionary.Count > 0 Then

                GlobalData.gTestValve = GlobalData.gTestValve + 1
                If GlobalData.gTestValve > 8 Then GlobalData.gTestValve = 1
                GlobalData.gTestCycles = GlobalData.gTestCycles + 1

                For Each oDevice As KeyValuePair(Of String, Rain8Device) In GlobalData.Rain8UnitDictionary
                    If oDevice.Key.Substring(0, 3) = RTData.rtsModuleType(5) Then
                        ' The key ends in the valve number, so its last character is the valve (1
                        ' to 8); iUnit holds that valve number here.
                        iUnit = CShort(Val(oDevice.Key.Substring(oDevice.Key.Length - 1)))
                        If iUnit <> GlobalData.gTestValve Then
                            ' Dropping the first character of the device code leaves the number
                            ' that SetRain8UPBZone joins back onto the house code, so this relies
                            ' on a one-character house code.
                            SetRain8UPBZone(CShort(Val(oDevice.Value.DC.Substring(1))), False)
                        Else
                            SetRain8UPBZone(CShort(Val(oDevice.Value.DC.Substring(1))), True)

                        End If
                    End If
                Next

            End If

        Catch ex As Exception
            Common.hsWritelogEx(msAppName, "SendRain8UPBTestPattern", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Applies a reported valve state to the hs device only when it changes. It formats the pump,
    ''' fertiliser or valve display, sets the status, stamps the change time and saves the device.
    ''' The change time is skipped only when both rtbUpdateTimeInAutoOnly and Rain8Module.Override
    ''' are set.
    ''' </summary>
    Private Sub UpdateRain8UPBStatus(ByVal hsDevice As String, ByVal bOn As Boolean)

        Try
            If RTData.rtbDebugLog Then Common.hsWritelog(msAppName & " Debug", "UpdateRain8UPBStatus Unit=" & hsDevice & ", status=" & bOn)
            If bOn Then
                If Not hs.isOn(hsDevice) Then
                    ' One device can feed several pumps, and each is formatted with its own
                    ' normal-logic flag.
                    If RTData.rtoPumpDictionary.ContainsKey(hsDevice) Then
                        ' if the pump is on
                        For Each iPump As Short In RTData.rtoPumpDictionary.Item(hsDevice)
                            ' if the pump is off and needs to turn on then release it
                            Common.FormatPump(hsDevice, "ON", RTData.rtbAreaPumpNormalLogic(iPump))
                        Next

                    ElseIf RTData.rtoFertDictionary.ContainsKey(hsDevice) Then
                        Common.FormatFert(hsDevice, "ON")

                    ElseIf RTData.rtoValveDictionary.ContainsKey(hsDevice) Then
                        Common.FormatSprinkler(hsDevice, "ON", False) ' tag controlled by Rain8

                    End If

                    hs.SetDeviceStatus(hsDevice, ePlugIn.ExternalStatus.iStat_On)
                    If Not RTData.rtbUpdateTimeInAutoOnly Or Not Rain8Module.Override Then
                        ' only update sensor info when Rain8 is not in override
                        hs.SetDeviceLastChange(hsDevice, Now)
                    End If

                    SaveDeviceToDB(hsDevice)

                End If

            Else
                If Not hs.isOff(hsDevice) Then


                    If RTData.rtoPumpDictionary.ContainsKey(hsDevice) Then
                        ' if the pump is on
                        For Each iPump As Short In RTData.rtoPumpDictionary.Item(hsDevice)
                            Common.FormatPump(hsDevice, "OFF", RTData.rtbAreaPumpNormalLogic(iPump))
                        Next

                    ElseIf RTData.rtoFertDictionary.ContainsKey(hsDevice) Then
                        Common.FormatFert(hsDevice, "OFF")

                    ElseIf RTData.rtoValveDictionary.ContainsKey(hsDevice) Then
                        Common.FormatSprinkler(hsDevice, "OFF", False) ' tag controlled by Rain8

                    End If

                    hs.SetDeviceStatus(hsDevice, ePlugIn.ExternalStatus.iStat_Off)

                    If Not RTData.rtbUpdateTimeInAutoOnly Or Not Rain8Module.Override Then
                        ' only update sensor info when Rain8Net is not in override
                        hs.SetDeviceLastChange(hsDevice, Now)
                    End If

                    SaveDeviceToDB(hsDevice)

                End If

            End If

        Catch ex As Exception
            Common.hsWritelogEx(msAppName, "UpdateRain8UPBStatus", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Stops the timer so Rain8UPBSend may send again, then calls it to resend the head or move
    ''' past it. During a communication test, a missing PU report counts as result 2 for the head's
    ''' device. The expected reply is left as is until the next SendUPBMessage resets it.
    ''' </summary>
    Public Sub Rain8UPBSendTimeout()

        Try

            Rain8UPBSendTimer.Stop()

            Dim bMore As Boolean

            SyncLock GlobalData.Rain8UPBSendCollection

                bMore = GlobalData.Rain8UPBSendCollection.Count > 0

                If bMore Then
                    If RTData.rtbRain8UPBCommTest And (GlobalData.gExpectedUPBResponse = "PU") Then
                        If GlobalData.Rain8DeviceDictionary.ContainsKey(GlobalData.Rain8UPBSendCollection.Peek.DC) Then

                            GlobalData.Rain8DeviceDictionary.Item(GlobalData.Rain8UPBSendCollection.Peek.DC).IncrementCommTestResult(2)

                            If RTData.rtbDebugLog Then Common.hsWritelog(msAppName & " Debug", "Rain8UPB Comm Test Timeout")
                        End If
                    End If

                End If

            End SyncLock

            If bMore Then
                Rain8UPBSend("", "", "")

            End If

        Catch ex As Exception
            Common.hsWritelogEx(msAppName, "Rain8UPBSendTimeout", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Adds the eight valves of the unit at iAddress. It reuses device codes parked in
    ''' CurrentDictionary and otherwise takes the next free virtual device numbered 1 to 99 under
    ''' the house code. Each new valve is saved to the Rain8Units section as "dc,timeout,pump", so a
    ''' new valve saves its code followed by ",60,False". Keys that already exist are left alone.
    ''' </summary>
    Public Sub AddRain8UPBUnit(ByVal iAddress As Short)

        Try

            Dim iValve As Short


            If RTData.rtbDebugLog Then
                Common.hsWritelog(msAppName & " Debug", "AddRain8UPBUnit at " & CType(iAddress, String) & " on house code " & RTData.rtsRain8HouseCode)
            End If

            ' A house code is created on demand; if it is still empty afterwards, nothing is
            ' added.
            If RTData.rtsRain8HouseCode = "" Then
                Common.CreateRain8HouseCode()

                If RTData.rtbDebugLog Then
                    Common.hsWritelog(msAppName & " Debug", "AddRain8UPBUnit New HC at " & CType(iAddress, String) & " on house code " & RTData.rtsRain8HouseCode)

                End If

            End If


            If RTData.rtsRain8HouseCode <> "" Then

                Dim dc As String

                For iValve = 1 To 8

                    ' For address 4 and valve 2, the key is the module type followed by ":4:2".
                    Dim sUnitKey As String = RTData.rtsModuleType(5) & ":" & iAddress & ":" & iValve

                    If Not GlobalData.Rain8UnitDictionary.ContainsKey(sUnitKey) Then

                        If CurrentDictionary.ContainsKey(sUnitKey) Then
                            dc = CurrentDictionary.Item(sUnitKey).DC
                        Else
                            dc = Common.UseNextVirtualDevice(RTData.rtsRain8HouseCode, "Rain8", "Rain8UPB_Unit_" & iAddress & "_Valve " & iValve, 1, 99, "Rain8")
                        End If

                        ' When no device code is available, the remaining valves of this unit are
                        ' skipped, so a unit can end up with fewer than eight valves.
                        If dc = "" Then
                            Exit For
                        Else

                            Dim uDevice As New Rain8Device
                            With uDevice
                                .DC = dc
                                .TimeOut = 60

                                .DisplayDC = NextZoneInSequence(dc)
                                .Version = RTData.rtsModuleType(5)
                                .Unit = iAddress
                                .Valve = iValve

                                .Pump = False
                            End With

                            GlobalData.Rain8UnitDictionary.Add(sUnitKey, uDevice)

                            ' A device code that is already known keeps its existing entry in the
                            ' device dictionary.
                            If Not GlobalData.Rain8DeviceDictionary.ContainsKey(dc) Then
                                GlobalData.Rain8DeviceDictionary.Add(dc, uDevice)
                            End If

                            hs.SaveIniSetting("Rain8Units", sUnitKey, dc & "," & uDevice.TimeOut & "," & uDevice.Pump, "dalraTo.ini")

                            If RTData.rtbDebugLog Then
                                Common.hsWritelog(msAppName & " Debug", "AddRain8UPBUnit New Device at " & CType(iAddress, String) & " on DC " & dc)
                            End If

                            uDevice = Nothing

                        End If
                    Else

                        If RTData.rtbDebugLog Then
                            Common.hsWritelog(msAppName & " Debug", "AddRain8UPBUnit Existing Device at " & CType(iAddress, String) & " on DC " & GlobalData.Rain8UnitDictionary(sUnitKey).DC)
                        End If
                    End If

                Next

                ' Flushed once, after all eight valves.
                hs.FlushIniCache()

            End If
        Catch ex As Exception
            Common.hsWritelogEx(msAppName, "AddRain8UPBUnit", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Sends an off goto addressed to ID 0 and clears the acknowledged-command marker. It then
    ''' queues a state report for every Rain8UPB valve with no expected level, so each reply updates
    ''' the stored status.
    ''' </summary>
    Public Sub Rain8UPBAllOff()

        Rain8UPBSend(CommandUPB(0, UPB_STATUS_OFF))
        GlobalData.gLastUPBValveCommandAcknowledged = 0

        Dim uDevice As Rain8Device
        Dim iUnit As Short
        Dim iValve As Short

        For Each oDevice As KeyValuePair(Of String, Rain8Device) In GlobalData.Rain8UnitDictionary
            If oDevice.Key.Substring(0, 3) = RTData.rtsModuleType(5) Then

                uDevice = oDevice.Value
                With uDevice

                    iUnit = CShort(Val(.Unit))
                    iValve = CShort(Val(.Valve))
                    Rain8UPBSend(CommandUPB(((iUnit - 1) * 8) + iValve, UPB_ACTION_STATUS), "", "")
                End With
            End If
        Next
        uDevice = Nothing

    End Sub


    ''' <summary>
    ''' Starts an address scan: polling address 0 requests the state of ID 1, which is unit 1 valve
    ''' 1. FindNextRain8UPBModule continues from there.
    ''' </summary>
    Public Sub FindRain8UPBModules()

        Try
            GlobalData.gPollingForUnits = True
            GlobalData.gPollingAddress = 0
            ' The empty device code means a failed poll marks no zone.
            Rain8UPBSend(CommandUPB(1, UPB_ACTION_STATUS),, "")
        Catch ex As Exception
            Common.hsWritelogEx(msAppName, "FindRain8UPBModules", ex.Message)
        End Try

    End Sub

    Public Sub FindNextRain8UPBModule()

        Try

            GlobalData.gPollingAddress = GlobalData.gPollingAddress + 1

            If (GlobalData.gPollingAddress < 32) And Not GlobalData.gAbortPoll Then
                ' Polls valve 1 of the next unit, so address 1 gives ID 1 * 8 + 1 = 9, which is
                ' unit 2. Polling stops at address 32, past which the ID no longer fits in one
                ' byte, or on gAbortPoll.
                Rain8UPBSend(CommandUPB(((GlobalData.gPollingAddress) * 8) + 1, UPB_ACTION_STATUS), "", "")

            Else
                GlobalData.gPollingForUnits = False
            End If

        Catch ex As Exception
            Common.hsWritelogEx(msAppName, "FindNextRain8UPBModule", ex.Message)
        End Try

    End Sub


    Public Sub UPBSend(ByVal s As String)
        ' Offset 7 is the target ID because the framed message has one prefix character before the
        ' body. A PIM message (70 03) is shorter and has none, so Mid gives "" where Substring threw.
        gLastSentDID = Mid(s, 8, 2)


        ' With driver 2 nothing is written here; its queued frames go out as xAP from
        ' Rain8UPBSend.
        If GlobalData.gRain8UPBDriver = 2 Then

        Else
            If GlobalData.gTCPPortUPB Then
                Rain8UPBSendData_Socket(s)

                ' Both transports echo the outgoing frame.
                Common.EchoText("Rain8UPB OUT | " & s)
            Else
                Rain8UPBSendData_Port(s)

                Common.EchoText("Rain8UPB OUT | " & s)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Adds each pair of hex characters as a byte, modulo 256, and returns the two's complement, so
    ''' all bytes plus the checksum sum to 0 modulo 256. For "0710": 0x07 + 0x10 = 0x17, and -0x17
    ''' And 0xFF = 0xE9. An input of odd length throws on its last Substring.
    ''' </summary>
    Private Function Checksum(ByVal s As String) As String

        Dim param As Integer = s.Length
        Dim sum As Integer = 0
        For n As Integer = 1 To param Step 2
            sum = (sum + Sprinklers.FromHex(s.Substring(n - 1, 2))) And &HFF
        Next
        Return ToHex(-sum And &HFF)

    End Function

    ''' <summary>
    ''' Frames a PIM command as prefix Chr(&amp;H17), the hex body, its checksum and a carriage
    ''' return. The expected reply is set to PA before writing, so a reply that arrives quickly is
    ''' still matched.
    ''' </summary>
    Public Sub SendPIMMessage(ByVal sSend As String)

        GlobalData.gExpectedUPBResponse = "PA"
        UPBSend(Chr(&H17) & sSend & Checksum(sSend) & vbCr)

    End Sub

    ''' <summary>
    ''' Same framing as SendPIMMessage but with prefix Chr(&amp;H14). Rain8UPBSend uses it for every
    ''' queued frame except under driver 2.
    ''' </summary>
    Public Sub SendUPBMessage(ByVal sSend As String)
        GlobalData.gExpectedUPBResponse = "PA"
        UPBSend(Chr(&H14) & sSend & Checksum(sSend) & vbCr)

    End Sub


    Public Sub SendUPBMessageDelayed()


    End Sub

    ''' <summary>
    ''' Builds the hex body of a UPB frame: length, 00, network ID, target ID, FF, command and, for
    ''' a goto, the level. The length is the number of bytes here plus the checksum that
    ''' SendUPBMessage appends: 6 + 1 = 7 for a state request and 7 + 1 = 8 for a goto. Network 1,
    ''' ID 9, on gives 08 00 01 09 FF 22 64. An exception returns an empty string.
    ''' </summary>
    Public Function CommandUPB(ByVal iUPBID As Short, ByVal iAction As Short) As String

        Try
            ' data stream is a hexadecimal string, do not use lowercase in the string formatting

            Dim h As Short

            ' Stays 0, so the first field is just the length.
            Dim h2 As Short = 0 ' the high bits of the length byte
            Dim sStatus As String

            Dim length As Short

            If iAction = UPB_ACTION_STATUS Then

                h = UPB_REPORT_STATE
                length = &H7

                sStatus = ""

            Else
                h = UPB_GOTO
                length = &H8

                If iAction = UPB_STATUS_ON Then
                    sStatus = UPB_ON_STATUS
                Else
                    sStatus = UPB_OFF_STATUS
                End If

            End If


            Using oFastString As New FastString

                With oFastString

                    .Add(ToHex(h2 Or length))
                    .Add(UPB_OFF_STATUS)

                    ' the UPB network ID
                    .Add(ToHex(GlobalData.gUPBNetID))

                    ' the UPB ID of the target device 1 to 250
                    .Add(ToHex(iUPBID))

                    .Add("FF")
                    .Add(ToHex(h))

                    ' Only the goto, with length 8, carries the level byte.
                    If length > &H7 Then
                        .Add(sStatus) ' this is 64 on or 00 off
                    End If

                    CommandUPB = .Value

                    .Dispose()
                End With
            End Using
        Catch ex As Exception
            Common.hsWritelogEx(msAppName, "CommandUPB", ex.Message)
            Return ""
        End Try


    End Function

    ''' <summary>
    ''' Builds a state request like CommandUPB's, with 10 in the second field, and passes it to
    ''' AddToUPBQueue rather than to the send queue.
    ''' </summary>
    Public Sub RequestUPBState(ByVal sModuleID As String)

        Try

            Dim length As Short = &H7
            Using oFastString As New FastString

                With oFastString

                    .Add(ToHex(length))
                    .Add("10")

                    .Add(ToHex(GlobalData.gUPBNetID)) 'Network ID

                    .Add(ToHex(CShort(Val(sModuleID)))) 'Message ID 

                    .Add(ToHex(&HFF))

                    .Add(ToHex(UPB_REPORT_STATE)) 'Command = 48 report status

                    AddToUPBQueue(.Value)

                    .Dispose()
                End With
            End Using

        Catch ex As Exception
            Common.hsWritelogEx(msAppName, "RequestUPBState", ex.Message)
        End Try

    End Sub

    Public Sub AddToUPBQueue(ByVal sValue As String)

    End Sub


    ''' <summary>
    ''' Decodes the body of a PU reply: hex text after "PU", with the checksum last. Only command 86
    ''' is handled, and the module ID at offset 8 selects a meter, a switch or a valve. Meters and
    ''' switches update their sensors and return an empty string. Valves update their status, or the
    ''' communication test counters, and return the level text at offset 12 for ProcessUPBCommData
    ''' to match.
    ''' </summary>
    Public Function UPBReceive(ByVal sData As String) As String

        Try
            Dim iEnd As Short
            Dim sCommand As String
            Dim iModule As Short
            Dim iSource As Short
            Dim iValve As Short
            Dim iUnitExpected As Short
            Dim sKey As String
            Dim sValve As String
            Dim sWorkingDID As String
            Dim sReading As String
            Dim sDBValue As String
            Dim lReadValue As Integer
            Dim bCorrectdevice As Boolean
            Dim bMeterDevice As Boolean
            Dim bSwitchDevice As Boolean

            ' The last two characters are the checksum, so iEnd is the body length; a body shorter
            ' than 3 characters cannot hold a command.
            iEnd = sData.Length - 2
            If iEnd < 3 Then
                UPBReceive = ""
                Exit Function
            End If

            ' check the checksum
            If Checksum(sData.Substring(0, iEnd)) <> sData.Substring(iEnd) Then
                If RTData.rtbDebugLog Then Common.hsWritelog(msAppName & " Debug", "Rain8 UPB Response of " & sData & " has an invalid checksum, response discarded")
                UPBReceive = ""
                Exit Function
            End If

            sCommand = sData.Substring(10, 2)

            Select Case sCommand

                Case "86"

                    ' First data byte: the level for a valve, or the only or high byte of the
                    ' count for a meter.
                    sKey = sData.Substring(12, 2)

                    iModule = Sprinklers.FromHex(sData.Substring(8, 2))

                    iSource = Sprinklers.FromHex(sData.Substring(6, 2))

                    bMeterDevice = False
                    If Not GlobalData.UPBMeterCollection Is Nothing Then
                        If GlobalData.UPBMeterCollection.ContainsKey("M" & iModule) Then bMeterDevice = True
                    End If

                    bSwitchDevice = False
                    If Not GlobalData.UPBSwitchCollection Is Nothing Then
                        If GlobalData.UPBSwitchCollection.ContainsKey("M" & iModule) Then bSwitchDevice = True
                    End If

                    ' An "86" reply from a module that is a meter or switch sensor goes to those
                    ' sensors and returns "". Replies from valves are decoded and matched below.
                    If bMeterDevice Then
                        Dim oSensorCollection As List(Of Sensor)
                        Try
                            oSensorCollection = GlobalData.UPBMeterCollection("M" & iModule)
                        Catch ex As Exception
                            oSensorCollection = Nothing
                        End Try


                        If Not oSensorCollection Is Nothing Then

                            For Each oSensor As Sensor In oSensorCollection
                                ' Each sensor has its own Try, so one failing sensor does not stop
                                ' the others.
                                Try
                                    With oSensor

                                        ' The count is the data: one byte, or two with the high byte first.
                                        bCorrectdevice = True
                                        ' A body of length 14 holds one data byte and a body of 16
                                        ' holds two; data 01 02 gives 1 * 256 + 2 = 258. Any other
                                        ' length updates nothing.
                                        If iEnd = 14 Then
                                            lReadValue = Sprinklers.FromHex(sKey)
                                        ElseIf iEnd = 16 Then
                                            lReadValue = Sprinklers.FromHex(sKey) * 256 + Sprinklers.FromHex(sData.Substring(14, 2))
                                        Else
                                            bCorrectdevice = False
                                        End If

                                        If Not bCorrectdevice Then
                                            sKey = ""
                                        Else
                                            sKey = CStr(lReadValue)
                                            If .Change(sKey) Then

                                                sReading = Common.MakeNumber(Common.StripHTML(.Current))
                                                Common.FormatHTML(.index, sReading & "<small><font color='gray'> (UPB)</font></small>", False)
                                                ' The database field stores the reading multiplied
                                                ' by 100.
                                                Database.UpdateSensorReading(.Field, CStr(CSng(sReading) * 100))

                                            End If
                                        End If
                                    End With

                                Catch ex As Exception

                                End Try
                            Next
                        End If

                        UPBReceive = ""
                        Exit Function

                    ElseIf bSwitchDevice Then
                        Dim oSensorCollection As List(Of Sensor)
                        Try
                            oSensorCollection = GlobalData.UPBSwitchCollection("M" & iModule)
                        Catch ex As Exception
                            oSensorCollection = Nothing
                        End Try


                        If Not oSensorCollection Is Nothing Then

                            For Each oSensor As Sensor In oSensorCollection
                                Try
                                    With oSensor

                                        ' Reads one hex character, the high nibble of the last
                                        ' data byte: "40" gives 4 and OPEN, "00" gives CLOSED.
                                        ' CLOSED stores 100 and OPEN stores 0.
                                        sKey = CStr(Sprinklers.FromHex(sData.Substring(iEnd - 2, 1)))

                                        If Val(sKey) = 0 Then
                                            sKey = "CLOSED"
                                            sDBValue = "100"
                                        Else
                                            sKey = "OPEN"
                                            sDBValue = "0"
                                        End If

                                        If .Change(sKey) Then

                                            sReading = Common.StripHTML(.Current)

                                            Common.FormatHTML(.index, sReading & "<small><font color='gray'> (UPB)</font></small>", (sKey = "CLOSED"))
                                            Database.UpdateSensorReading(.Field, sDBValue)

                                        End If

                                    End With

                                Catch ex As Exception

                                End Try
                            Next
                        End If

                        UPBReceive = ""
                        Exit Function

                    End If

                    ' unit defined by base 8 value
                    iUnitExpected = CShort(Int((iModule - 1) / 8) + 1)

                    sValve = CStr(iModule)

                    iValve = CShort((iModule - 1) Mod 8 + 1)

                    sWorkingDID = RTData.rtsModuleType(5) & ":" & iUnitExpected & ":" & iValve

                    If GlobalData.Rain8UnitDictionary.ContainsKey(sWorkingDID) Then


                        ' During a communication test, the report is scored against gTestValve
                        ' instead of changing any status. Result 1 counts an unexpected on and
                        ' result 0 an unexpected off.
                        If RTData.rtbRain8UPBCommTest Then
                            ' check the expected valve (module)
                            With GlobalData.Rain8UnitDictionary(sWorkingDID)
                                'and the response is ON
                                If Val(CStr(Sprinklers.FromHex(sKey))) <> 0 Then

                                    If iValve <> GlobalData.gTestValve Then
                                        .IncrementCommTestResult(1)

                                        If RTData.rtbDebugLog Then
                                            Common.hsWritelog(msAppName & " Debug", "UPB Comm Test Unexpected ON")
                                        End If

                                    End If
                                Else
                                    If iValve = GlobalData.gTestValve Then
                                        .IncrementCommTestResult(0)

                                        If RTData.rtbDebugLog Then
                                            Common.hsWritelog(msAppName & " Debug", "UPB Comm Test Unexpected OFF")
                                        End If

                                    End If
                                End If
                            End With
                        Else
                            ' Any nonzero level counts as on.
                            UpdateRain8UPBStatus(GlobalData.Rain8UnitDictionary(sWorkingDID).DC, (Val(CStr(Sprinklers.FromHex(sKey))) <> 0))
                        End If
                    End If

                    ' Valves return their level whether or not their key is known, so the queue
                    ' can still advance.
                    UPBReceive = sKey

                Case Else
                    UPBReceive = ""
            End Select

        Catch ex As Exception
            Common.hsWritelogEx(msAppName, "UPBReceive", ex.Message)
            UPBReceive = ""
        End Try
    End Function

    ''' <summary>
    ''' Entry point for both transports. Status codes below 10 mark received text, which is appended
    ''' to gUPBCommBuffer; higher codes are link events. During a communication test, 1001 and 1004
    ''' count as results 4 and 3 for the head's device. Both receive paths pass 2. Parsing is
    ''' deferred to UPBReceiveTimer.
    ''' </summary>
    Public Sub ProcessUPBCommDataTimer(ByVal sData As String, ByVal iStatus As Short)
        ' the comm timer is always started after the last command response has been processed

        Try

            If RTData.rtbDebugLog Then Common.hsWritelog(msAppName & " Debug", "Rain8UPB Raw Data Received: " & sData)

            Common.EchoText("Rain8UPB IN | " & sData)

            If iStatus < 10 Then

                GlobalData.gUPBCommBuffer = GlobalData.gUPBCommBuffer & sData

                If RTData.rtbDebugLog Then Common.hsWritelog(msAppName & " Debug", "UPBReceiveBuffer=" & GlobalData.gUPBCommBuffer & ", Expected=" & GlobalData.gExpectedUPBResponse)
            Else
                If RTData.rtbDebugLog Then Common.hsWritelog(msAppName & " Debug", "Rain8UPB Comm Event Code=" & Str(iStatus))
                If (iStatus = 1001) Or (iStatus = 1004) Then
                    ' Tx Timeout
                    If RTData.rtbRain8UPBCommTest Then

                        SyncLock GlobalData.Rain8UPBSendCollection
                            If GlobalData.Rain8UPBSendCollection.Count > 0 Then
                                If GlobalData.Rain8DeviceDictionary.ContainsKey(GlobalData.Rain8UPBSendCollection.Peek.DC) Then
                                    If iStatus = 1001 Then ' timeout
                                        GlobalData.Rain8DeviceDictionary.Item(GlobalData.Rain8UPBSendCollection.Peek.DC).IncrementCommTestResult(4)

                                    ElseIf iStatus = 1004 Then 'invalid port
                                        GlobalData.Rain8DeviceDictionary.Item(GlobalData.Rain8UPBSendCollection.Peek.DC).IncrementCommTestResult(3)
                                    End If
                                End If
                            End If
                        End SyncLock
                    End If
                End If

            End If

            ' Starting the 5 ms timer only when it is not already running lets fragments that
            ' arrive close together be parsed in one pass. The timer must exist, which
            ' OpenRain8UPBPort ensures.
            If Not UPBReceiveTimer.Enabled Then
                With UPBReceiveTimer
                    .Stop()
                    .Interval = 5
                    .Start()
                End With
            End If
        Catch ex As Exception
            Common.hsWritelogEx(msAppName, "ProcessUPBCommDataTimer", ex.Message)
        End Try

    End Sub


    ''' <summary>
    ''' Runs when no reply came within the timeout. A partial reply still in the buffer is dropped
    ''' before the head is resent or skipped.
    ''' </summary>
    Private Sub Rain8UPBSendTimer_Tick(ByVal sender As Object, ByVal eventArgs As EventArgs) Handles Rain8UPBSendTimer.Elapsed

        If GlobalData.gUPBCommBuffer <> "" Then
            Common.EchoText("Rain8UPB | Discarded Response " & GlobalData.gUPBCommBuffer)
            GlobalData.gUPBCommBuffer = ""
        End If

        Rain8UPBSendTimeout()
    End Sub


    Private Sub UPBReceiveTimer_Tick(ByVal Sender As Object, ByVal eventArgs As EventArgs) Handles UPBReceiveTimer.Elapsed
        ' System.Timers.Timer repeats by default, so it is disabled here; ProcessUPBCommDataTimer
        ' starts it again for the next data.
        UPBReceiveTimer.Enabled = False ' only get one timer event
        ProcessUPBCommData()
    End Sub

    ''' <summary>
    ''' With an empty queue, it sets the next test pattern and queues state reports for every valve.
    ''' Otherwise it only restarts sending when nothing is awaiting a reply.
    ''' </summary>
    Public Sub Rain8UPBCommunicationTest()
        'sends a communication test pattern to the rain8, intended to be invoked by a timer.
        If GlobalData.Rain8UPBSendCollection.Count = 0 Then
            SendRain8UPBTestPattern()
            RequestRain8UPBStatus()
        ElseIf Not Rain8UPBSendTimer.Enabled Then
            Rain8UPBSend("")
        End If

    End Sub
#End Region

#Region "comm interface"

    ''' <summary>
    ''' Opens COM plus sPort at 4800 baud, 8 data bits, no parity and one stop bit, with DTR and RTS
    ''' raised and no handshake. A port that is already open is reported open without its settings
    ''' being changed.
    ''' </summary>
    Private Function OpenRain8UPB_Port(ByVal sPort As String) As Boolean

        Try

            Dim bReturn As Boolean = False

            If UPB_Port Is Nothing Then UPB_Port = New SerialPort

            If UPB_Port.IsOpen Then Return True

            With UPB_Port

                .PortName = "COM" & sPort
                .BaudRate = 4800
                .Parity = Parity.None
                .DataBits = 8
                .StopBits = StopBits.One
                .DtrEnable = True
                .RtsEnable = True
                .Encoding = Encoding.ASCII
                .Handshake = System.IO.Ports.Handshake.None

                ' DataReceived fires as soon as one byte is waiting, so replies arrive in
                ' fragments that the receive buffer reassembles.
                .ReceivedBytesThreshold = 1

                .Open()

                bReturn = .IsOpen

            End With

            Return bReturn

        Catch ex As Exception
            Common.hsWritelogEx(msAppName, "OpenRain8UPBPort_Port " & sPort, ex.Message)
            Return False
        End Try

    End Function

    Private Function Rain8UPBPortIsOpen_Port() As Boolean
        If UPB_Port Is Nothing Then Return False
        Return UPB_Port.IsOpen
    End Function

    Private Sub CloseRain8UPB_Port()

        ' Errors while closing or disposing are not reported.
        Try

            If UPB_Port Is Nothing Then Exit Sub

            With UPB_Port
                If .IsOpen Then .Close()
                .Dispose()
            End With

        Catch
        End Try

    End Sub

    Private Sub Rain8UPBSendData_Port(ByVal sData As String)
        ' SerialPort.Write uses the ASCII encoding set at open, so each frame character becomes
        ' one byte.
        UPB_Port.Write(sData)
    End Sub

    ''' <summary>
    ''' Raised on a thread-pool thread. Everything waiting is read and passed on with status 2,
    ''' which ProcessUPBCommDataTimer treats as data.
    ''' </summary>
    Private Sub UPB_Port_OnComm(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles UPB_Port.DataReceived

        Try

            ProcessUPBCommDataTimer(UPB_Port.ReadExisting, 2)
        Catch ex As Exception
            Common.hsWritelogEx(msAppName, "Rain8UPB onCommERROR", ex.Message)
        End Try

    End Sub

#End Region

#Region "socket interface"

    ''' <summary>
    ''' Closes the client only when it is connected, then closes the stream and drops the connect
    ''' timer, which makes the next OpenRain8UPB_Socket create a new TcpClient.
    ''' </summary>
    Private Sub Shutdown_Socket()

        ' try to close only if open
        If Rain8UPBWinsock.Connected Then
            Rain8UPBWinsock.Close()
            Rain8UPBWinsock = Nothing
        End If
        If oUPBStream Is Nothing Then

        Else
            oUPBStream.Close()
            oUPBStream = Nothing
        End If
        Rain8UPBConnectTimer = Nothing

    End Sub

    ''' <summary>
    ''' Splits "host:port", starts an asynchronous connect and polls Connected every 200 ms, up to
    ''' 10 times, blocking the caller for about two seconds at most. On connect it takes the stream
    ''' and starts the read loop. Otherwise it starts the connect timer and adds one to
    ''' gConnectCountUPB; at five, Rain8UPBSend stops queuing. If already connected, it only reports
    ''' whether a stream exists.
    ''' </summary>
    Public Function OpenRain8UPB_Socket(ByVal sPort As String) As Boolean

        Try
            Dim Port As Integer
            Dim i As Integer

            If Rain8UPBConnectTimer Is Nothing Then
                Rain8UPBConnectTimer = New System.Timers.Timer
                Rain8UPBWinsock = New System.Net.Sockets.TcpClient
            End If

            With Rain8UPBWinsock


                If Not .Connected Then

                    ' InStr is 1-based: for "host:10001" it returns 5, so Substring(5) is "10001"
                    ' and Substring(0, 4) is "host". Text without a colon gives 0, and
                    ' Substring(0, -1) throws into the Catch.
                    Port = InStr(sPort, ":")


                    sRain8UPBPort = sPort.Substring(Port)
                    sRain8UPBIP = sPort.Substring(0, Port - 1)

                    ' The connect continues in the background, and UPBConnectWorker ends it
                    ' whether or not the poll below sees it finish.
                    .BeginConnect(sRain8UPBIP, CInt(sRain8UPBPort), AddressOf UPBConnectWorker, Rain8UPBWinsock)


                    i = 1

                    Do While i <= 10

                        Threading.Thread.Sleep(200)

                        If .Connected Then

                            oUPBStream = Rain8UPBWinsock.GetStream()

                            ' Starts the read loop that UPBReadWorker keeps going; received bytes
                            ' land in the shared bBytes.
                            oUPBStream.BeginRead(bBytes, 0, bBytes.Length, AddressOf UPBReadWorker, oUPBStream)

                            Return Not (oUPBStream Is Nothing)

                        End If
                        i = i + 1

                    Loop
                    Rain8UPBConnectTimer.Stop()
                    Rain8UPBConnectTimer.Interval = 2000
                    Rain8UPBConnectTimer.Start()
                    GlobalData.gConnectCountUPB = GlobalData.gConnectCountUPB + 1
                    Return False
                Else
                    ' if the socket is open then nothing to be done
                    Return Not (oUPBStream Is Nothing)
                End If

            End With

        Catch ex As Exception
            Common.hsWritelogEx(msAppName, "OpenRain8UPB_Socket " & sPort, ex.Message)
            Return False
        End Try

    End Function

    Private Function Rain8UPBPortIsOpen_Socket() As Boolean

        If Rain8UPBWinsock Is Nothing Then
            Return False
        Else
            ' A connected client without a stream still counts as closed here.
            Return (Not (oUPBStream Is Nothing))
        End If

    End Function

    Private Sub CloseRain8UPB_Socket()
        If Not Rain8UPBWinsock Is Nothing Then Rain8UPBWinsock.Close()

        If Not oUPBStream Is Nothing Then
            oUPBStream.Close()
            oUPBStream = Nothing
        End If
        ' As in Shutdown_Socket: the next open makes a new TcpClient, since a closed one cannot connect again.
        Rain8UPBConnectTimer = Nothing

    End Sub

    ''' <summary>
    ''' Frames are ASCII hex plus control characters, so UTF-8 yields one byte per character.
    ''' oUPBStream must be set; otherwise the exception reaches a caller's Catch.
    ''' </summary>
    Private Sub Rain8UPBSendData_Socket(ByVal sData As String)

        Dim oArray As Byte()

        ' make sure the stream is open
        If oUPBStream.CanWrite Then

            oArray = System.Text.Encoding.UTF8.GetBytes(sData)

            oUPBStream.Write(oArray, 0, oArray.Length)

        Else
            If RTData.rtbDebugLog Then Common.hsWritelog(msAppName, "Rain8UPBSendData_Socket Steam cannot write")

        End If

    End Sub

    ''' <summary>
    ''' Callback for each completed read. It copies the received bytes out of bBytes, passes them on
    ''' as ASCII text with status 2, then starts the next read on the same stream. An exception is
    ''' logged, and no further read is started.
    ''' </summary>
    Private Sub UPBReadWorker(ByVal ar As IAsyncResult)

        Try

            Dim oNetworkStream As NetworkStream = CType(ar.AsyncState, NetworkStream)

            Dim iRead As Integer = oNetworkStream.EndRead(ar)
            ' 0 means the remote side closed the connection: the socket is dropped and opened
            ' again, as W800ReadWorker does.
            If iRead = 0 Then
                CloseRain8UPBPort()
                OpenRain8UPBPort()
                Exit Sub
            End If


            ' messages may be fragmented
            Dim iByte As Integer
            ' Copied out because BeginRead below reuses bBytes.
            Dim bytes2(iRead - 1) As Byte

            For iByte = 0 To iRead - 1
                bytes2(iByte) = bBytes(iByte)
            Next

            ProcessUPBCommDataTimer(System.Text.Encoding.ASCII.GetString(bytes2, 0, iRead), 2)


            oNetworkStream.BeginRead(bBytes, 0, bBytes.Length, AddressOf UPBReadWorker, oNetworkStream)

        Catch ex As Exception
            Common.hsWritelogEx(msAppName, "UPBReadWorker", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Completes the connect started in OpenRain8UPB_Socket; a failed connect ends quietly here. A
    ''' successful one marks the link open and logs the reconnect if five or more attempts had
    ''' failed. It then resets the failure count, so Rain8UPBSend queues again, and restarts the
    ''' queue.
    ''' </summary>
    Private Sub UPBConnectWorker(ByVal ar As IAsyncResult)

        Rain8UPBConnectTimer.Stop()

        Try
            CType(ar.AsyncState, Net.Sockets.TcpClient).EndConnect(ar)
        Catch ex As Exception
            Exit Sub
        End Try

        GlobalData.gRain8UPBPortOpened = True

        If GlobalData.gConnectCountUPB >= 5 Then
            Common.hsWritelog(msAppName, "Rain8UPB TCP Connection has been reestablished")
        End If

        GlobalData.gConnectCountUPB = 0

        Rain8UPBSend("", , "", "")

    End Sub

    Private Sub Rain8UPBConnectTimer_Tick(ByVal Sender As Object, ByVal eventArgs As EventArgs) Handles Rain8UPBConnectTimer.Elapsed

    End Sub


#End Region

End Class
