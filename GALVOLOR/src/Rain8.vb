' Drives a network of irrigation valve controllers. It reads per-port settings, builds three-byte
' command frames, and feeds them one at a time from the shared queue Rain8SendCollection to a
' serial, TCP or xAP transport, then matches each three-byte reply against the frame recorded in
' gLastRain8NetSend. Rain8NetSend is the single sender: enqueuing callers, reply handling, the
' send timer and polling all re-enter it to move to the next frame. A send timer bounds each wait,
' and retries come from the queued ByteQueue. Status replies feed UpdateRain8Status, which
' re-sends valve commands or marks zones failed. Unit discovery steps addresses 0 to 255 through
' FindRain8Modules and FindNextRain8Module.
Imports System.Threading
Imports System.Text

Class Rain8

#Region "Module Globals"
    Private Const NET_INPUT_MODE As Byte = &H50 'Sent from network card, not actually sent to Rain8Net
    ''' <summary>
    ''' Third byte of an input-mode request that asks for a counter reading; ProcessRain8Response
    ''' combines the reply's address and data bytes into a 16-bit count.
    ''' </summary>
    Private Const NET_INPUT_COUNTER As Byte = &HE0
    ''' <summary>
    ''' Third byte of an input-mode request that asks for a switch reading; a switch reply must also
    ''' carry this value in its address byte.
    ''' </summary>
    Private Const NET_INPUT_SWITCH As Byte = &HEF
    Private Const NET_INPUT_CLEAR As Byte = &HE7
    Private Const NET_TIMER_ADDRESS As Byte = 0
    Private Const NET_TIMER_ENABLE As Byte = 6
    Private Const NET_TIMER_VALUE As Byte = 25
    ''' <summary>
    ''' Upper bound in milliseconds that WaitForPollAbort waits for an active unit poll to finish.
    ''' </summary>
    Private Const POLL_ABORT_MILLISECONDS As Short = 5000
    ''' <summary>
    ''' Value given to gRain8Retry by Rain8AllOff and passed to IncrementCommTestResult on each
    ''' timeout during a communication test.
    ''' </summary>
    Private Const RAIN8_TRY_COMMAND_TIMES As Short = 2 'Number of times to try commands (since commands are not checked)

    ''' <summary>
    ''' One timer covers the wait for the reply to the frame most recently sent. Its Elapsed event
    ''' runs on a thread-pool thread, so it can run at the same time as reply processing.
    ''' </summary>
    Private WithEvents Rain8NetSendTimer As System.Timers.Timer
    ''' <summary>
    ''' Only serves as a deadline for WaitForPollAbort; its Elapsed handler just stops it.
    ''' </summary>
    Private WithEvents PollAbortTimer As System.Timers.Timer
    ''' <summary>
    ''' Tick count after which an Elapsed event of the send timer counts as a real timeout; set by
    ''' StartSendTimer.
    ''' </summary>
    Private gSendTimerEventTime As Integer
    ''' <summary>
    ''' Set while one caller owns the transmit step of Rain8NetSend, so that re-entrant or
    ''' concurrent calls only enqueue and do not send a second frame.
    ''' </summary>
    Private bSendBusy As Boolean = False
    Private oSendBusyLock As New Object
    ''' <summary>
    ''' Keys are the queued frames decoded as UTF-8 strings. This lets Rain8NetSend refuse a frame
    ''' that is already waiting. RemoveRain8Send keeps it in step with the queue.
    ''' </summary>
    Private oSendList As SortedList = New SortedList
#End Region

    ''' <summary>
    ''' Loads all Rain8 settings from dalraTo.ini, sizes the per-port arrays, and creates the
    ''' timers. It must run before any send, because Rain8NetSend reads the timers and the per-port
    ''' arrays it fills. Errors are logged, not raised.
    ''' </summary>
    Public Sub InitRain8Net()

        Dim bHardware_Rain8Net As Boolean
        Dim bHardware_Rain8WiFi As Boolean
        Dim i As Short
        Dim x As Integer

        Try

            ' x only records progress through the method; it is never reported.
            x = 20
            'Reset globals
            If rtbExpertMode Then
                x = 30
                bHardware_Rain8Net = True
                x = 40
                bHardware_Rain8WiFi = True
                x = 50
            Else
                x = 60
                bHardware_Rain8Net = InterviewBoolean("Hardware_Rain8Net")
                x = 70
                bHardware_Rain8WiFi = InterviewBoolean("Hardware_Rain8WiFi")
                x = 80
            End If
            x = 90
            ' Clearing the last-sent frame means a reply that arrives before the first send is
            ' discarded by ProcessRain8Response.
            gLastRain8NetSend = Nothing
            gSendTimerEventTime = 0
            x = 110

            gSendRain8toHsLog = Val(Replace(hs.GetIniSetting("RAIN8SETUP", "SendRain8toHsLog", "0", "dalraTo.ini"), Chr(34), ""))

            x = 120
            gRain8NewUnitNumber = Replace(hs.GetIniSetting("RAIN8SETUP", "Rain8NewUnitNumber", "", "dalraTo.ini"), Chr(34), "")

            x = 130
            gRain8StatusInterval = Val(Replace(hs.GetIniSetting("RAIN8SETUP", "Rain8StatusInterval", "", "dalraTo.ini"), Chr(34), ""))
            x = 140
            ' Setting the count equal to the interval makes the first status check fire at once.
            gRain8StatusCount = gRain8StatusInterval  'Request status on first request

            x = 150
            ' The ini holds a module count; it is turned into an upper bound. For example, 3
            ' modules gives ports 0 to 2. Both 0 and 1 give bound 0, so port 0 is always loaded.
            rtiRain8NetMasterUbound = Val(hs.GetIniSetting("RAIN8SETUP", "Rain8NetMasterModules", "0", "dalraTo.ini"))
            x = 160
            If rtiRain8NetMasterUbound > 0 Then
                x = 170
                rtiRain8NetMasterUbound -= 1 '0 based
                x = 180
            End If

            x = 190
            ' Arrays must be sized before the loop below writes gRain8Port and the other per-port
            ' values.
            ReDimRain8Net()

            InitializeRain8NetTimers()

            rtiRain8NetPollOption = hs.GetIniSetting("RAIN8SETUP", "Rain8NetPollOption", 1, "dalraTo.ini")

            x = 200
            For i = 0 To rtiRain8NetMasterUbound
                x = 210
                ' Quotes are stripped and the "COM" prefix is removed case-insensitively, so
                ' "com3" is stored as "3".
                gRain8Port(i) = Replace(Replace(hs.GetIniSetting("RAIN8SETUP", Rain8Key("Rain8Port", i), "", "dalraTo.ini"), Chr(34), ""), "COM", "", 1, , vbTextCompare)
                x = 220
                gRain8IP(i) = Trim(Replace(hs.GetIniSetting("RAIN8SETUP", Rain8Key("Rain8IP", i), "", "dalraTo.ini"), Chr(34), ""))
                x = 221
                gRain8ResetDevice(i) = Trim(Replace(hs.GetIniSetting("RAIN8SETUP", Rain8Key("Rain8ResetDevice", i), "", "dalraTo.ini"), Chr(34), ""))
                x = 222
                gRain8ResetDelay(i) = Trim(Replace(hs.GetIniSetting("RAIN8SETUP", Rain8Key("Rain8ResetDelay", i), "", "dalraTo.ini"), Chr(34), ""))
                x = 230
                ' A port counts as TCP whenever an IP address is set. Rain8NetSend uses this to
                ' decide whether to close the port after retries run out.
                gTCPPortNet(i) = gRain8IP(i) <> ""
                x = 240
                gRain8XapAddress(i) = hs.GetIniSetting("RAIN8SETUP", Rain8Key("Rain8XapAddress", i), "", "dalraTo.ini")
                x = 250
                gNetiomAddress(i) = hs.GetIniSetting("RAIN8SETUP", Rain8Key("NetiomAddress", i), "", "dalraTo.ini")
                x = 260
                ' Selects the transport in Rain8NetSend. Value 1 sends valve commands as xAP
                ' output.state, 2 wraps raw frames in hex for a NetIOM serial port, and any other
                ' value writes to the port object.
                gRain8Driver(i) = Val(hs.GetIniSetting("RAIN8SETUP", Rain8Key("Rain8Driver", i), "0", "dalraTo.ini"))
                x = 270
                gRain8NetDelay(i) = Val(Replace(hs.GetIniSetting("RAIN8SETUP", Rain8Key("Rain8NetDelay", i), "5000", "dalraTo.ini"), Chr(34), ""))
                x = 280
                ' Reply timeouts shorter than 500 ms are raised to 500; the default when unset is
                ' 5000.
                If gRain8NetDelay(i) < 500 Then
                    x = 290
                    gRain8NetDelay(i) = 500
                    x = 300
                End If

                x = 450
            Next i
        Catch ex As Exception
            x = 470
            hsWritelogEx("dalraTo", "InitRain8Net", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' The methods below pass port work straight to the per-port object at rtoRain8Net(index); the
    ''' index is not range-checked here.
    ''' </summary>
    Private Function InitRain8NetCommPort(index As Short) As Boolean
        Return rtoRain8Net(index).InitRain8NetCommPort()
    End Function

    ''' <summary>
    ''' Creates both timers only on the first call, so calling it again keeps the existing timers
    ''' and their handlers.
    ''' </summary>
    Public Sub InitializeRain8NetTimers()
        If Rain8NetSendTimer Is Nothing Then
            Rain8NetSendTimer = New System.Timers.Timer
            Rain8NetSendTimer.Stop()
            PollAbortTimer = New System.Timers.Timer
            PollAbortTimer.Stop()
        End If
    End Sub
    Public Function OpenRain8NetPort(index As Short) As Boolean
        Return rtoRain8Net(index).OpenRain8NetPort()
    End Function
    Public Sub CloseRain8NetPort(index As Short)
        rtoRain8Net(index).CloseRain8NetPort()
    End Sub
    Public Function Rain8NetPortIsOpen(index As Short) As Boolean
        Return rtoRain8Net(index).Rain8NetPortIsOpen()
    End Function

    ''' <summary>
    ''' Raw bytes from a port go to its port object, which is expected to assemble replies for
    ''' ProcessRain8Response.
    ''' </summary>
    Public Sub ProcessCommData(index As Short, bData() As Byte, iStatus As Short)
        rtoRain8Net(index).ProcessCommData(bData, iStatus)
    End Sub

    ''' <summary>
    ''' Checks a three-byte reply (mode, address, data) against the last frame sent and dispatches
    ''' on what that frame asked for. Every accepted reply dequeues the head frame, except a
    ''' mismatched data byte. Then the next frame is sent with the timer stopped, so at most one
    ''' frame is waiting for a reply at any time.
    ''' </summary>
    Public Sub ProcessRain8Response(index As Short, bResponse() As Byte)
        'Address is mislabeled. Out command address specifies the device which is responding. The valve number is located in
        'the Status Request portion of the response string
        Dim bModule As Byte
        Dim bDataResponse As Byte
        Dim bRxAddress As Byte
        Dim iRxModeResponse As Byte
        Dim iRxDataResponse As Byte
        Dim bStatusValve As Byte
        Dim dData As Double
        Dim sDevice As String
        Dim oQQ As ByteQueue

        Try

            ' Replies of any other length are ignored without logging, and the send timer is left
            ' to run.
            If bResponse.Length <> 3 Then Exit Sub
            iRxModeResponse = bResponse(0)
            bRxAddress = bResponse(1)
            iRxDataResponse = bResponse(2)
            ' The queue lock is held only for debug output here; the decision below uses
            ' gLastRain8NetSend.
            SyncLock Rain8SendCollection.SyncRoot
                If rtbDebugLog Then
                    hsWritelog("dalraTo Debug", "Rain8Net Response:" & ToHexByte(iRxModeResponse) & " " & ToHexByte(bRxAddress) & " " & ToHexByte(iRxDataResponse) & ", SendCollectionCount=" & Rain8SendCollection.Count)
                End If
                If Rain8SendCollection.Count > 0 Then
                    oQQ = Rain8SendCollection.Peek()
                    hsWritelog("dalraTo Debug", "gLast=" & ToHexBytes(gLastRain8NetSend) & " | " & ToHexBytes(oQQ.DataValue))
                End If
            End SyncLock
            ' Both branches take the expected mode, module and requested command from the recorded
            ' frame; a reply with no three-byte frame on record is dropped.
            If gLastRain8NetSend IsNot Nothing Then
                If gLastRain8NetSend Is Nothing OrElse gLastRain8NetSend.Length <> 3 Then
                    EchoText("NET IN | " & ToHexBytes(bResponse) & " discarded because no data sent")
                    Exit Sub
                End If

                bDataResponse = gLastRain8NetSend(0)
                bModule = gLastRain8NetSend(1)
                bStatusValve = gLastRain8NetSend(2)
            Else
                If gLastRain8NetSend Is Nothing OrElse gLastRain8NetSend.Length <> 3 Then
                    EchoText("NET IN | " & ToHexBytes(bResponse) & " discarded because no data sent")
                    Exit Sub
                End If

                bDataResponse = gLastRain8NetSend(0)
                bModule = gLastRain8NetSend(1)
                bStatusValve = gLastRain8NetSend(2)
            End If
            'Validate status response
            If iRxModeResponse <> bDataResponse Then
                EchoText("NET IN | Expecting Mode " & ToHexByte(bDataResponse) & ", Received " & ToHexByte(iRxModeResponse))
                Exit Sub
            ElseIf bRxAddress <> bModule And bDataResponse <> NET_INPUT_MODE Then    'Address of response is the status request, not the unit
                EchoText("NET IN | Expecting Address " & ToHexByte(bModule) & ", Received " & ToHexByte(bRxAddress))
                Exit Sub
            End If
            If bDataResponse = NET_INPUT_MODE Then
                SyncLock Rain8SendCollection.SyncRoot
                    If (Rain8SendCollection.Count > 0) Then Call RemoveRain8Send()
                End SyncLock
                EchoText("NET IN | " & ToHexBytes(bResponse) & " Input Mode Response")
                If bStatusValve = NET_INPUT_COUNTER Then
                    ' The count is high byte times 256 plus low byte. For example, address byte
                    ' &H01 and data &H2C give 256 + 44 = 300.
                    dData = ((CDbl(bRxAddress) * 256) + iRxDataResponse) And &H7FFFFFFF

                    UpdateNetInput(bModule, dData)
                ElseIf bStatusValve = NET_INPUT_SWITCH And bRxAddress = NET_INPUT_SWITCH Then
                    UpdateNetInput(bModule, iRxDataResponse)
                Else
                    If rtbDebugLog Then hsWritelog("dalraTo Debug", "Rain8Net Input Response not recognized:" & ToHex(iRxModeResponse) & " " & ToHex(bRxAddress) & " " & ToHex(iRxDataResponse))
                End If
                Rain8NetSendTimer.Stop()
                Call Rain8NetSend(0, Nothing, 3)

            ElseIf bStatusValve = &HF0 Then
                SyncLock Rain8SendCollection.SyncRoot
                    If (Rain8SendCollection.Count > 0) Then Call RemoveRain8Send()
                End SyncLock
                EchoText("NET IN | " & ToHexBytes(bResponse) & " Status Response")
                If rtbDebugLog Then hsWritelog("dalraTo Debug", "Rain8Net StatusResponse Polling=" & gPollingForUnits & ", Exists=" & Rain8UnitDictionary.ContainsKey(rtsModuleType(0) & ":" & bRxAddress & ":1"))
                If gPollingForUnits Then
                    'Add to list of Enabled devices
                    sDevice = rtsModuleType(0) & ":" & bRxAddress & ":1"
                    ' Keys have the form type:unit:valve, and valve 1 stands for the whole unit,
                    ' so a found unit is added and the ini list rewritten only once.
                    If Not Rain8UnitDictionary.ContainsKey(sDevice) Then
                        Rain8Module.AddRain8NetUnit(index, bRxAddress)
                        UpdateRain8UnitsList(index)
                    End If

                    ' Passes the last valve command this unit acknowledged, so UpdateRain8Status
                    ' can check the new status against it.
                    UpdateRain8Status(bRxAddress, iRxDataResponse, gLastValveCommandAcknowledged(bRxAddress))
                    FindNextRain8Module(gPollingIndex)
                Else
                    UpdateRain8Status(bRxAddress, iRxDataResponse, gLastValveCommandAcknowledged(bRxAddress))
                End If
                ' After the check, the stored acknowledgment is reset to the status code so the
                ' same command is not checked twice.
                gLastValveCommandAcknowledged(bRxAddress) = &HF0
                Rain8NetSendTimer.Stop()
                Call Rain8NetSend(0, Nothing, 4)
            ElseIf iRxDataResponse <> bStatusValve Then
                EchoText("NET IN | " & ToHexBytes(bResponse) & " Expecting " & ToHex(bStatusValve) & ", Received " & ToHex(iRxDataResponse))
                Rain8NetSendTimeout()
            ElseIf (iRxDataResponse > &H30 And iRxDataResponse <= &H38) Or (iRxDataResponse > &H40 And iRxDataResponse <= &H48) Then
                gLastValveCommandAcknowledged(bRxAddress) = iRxDataResponse
                SyncLock Rain8SendCollection.SyncRoot
                    If (Rain8SendCollection.Count > 0) Then Call RemoveRain8Send()
                End SyncLock
                EchoText("NET IN | " & ToHexBytes(bResponse) & " Valve Command Acknowledge")
                Rain8NetSendTimer.Stop()
                Call Rain8NetSend(0, Nothing, 5)
            Else
                SyncLock Rain8SendCollection.SyncRoot
                    If (Rain8SendCollection.Count > 0) Then Call RemoveRain8Send()
                End SyncLock
                EchoText("NET IN | " & ToHexBytes(bResponse) & " Response not recognized")
                If rtbDebugLog Then hsWritelog("dalraTo Debug", "Rain8Net Data Response Not Recognized:" & ToHex(iRxDataResponse))

                Rain8NetSendTimer.Stop()
                Call Rain8NetSend(0, Nothing, 6)
            End If
        Catch ex As Exception
            hsWritelogEx("dalraTo", "ProcessRain8Response", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Pushes a network input reading into the sensors registered under key "M" plus the unit
    ''' number. If meter sensors exist for the unit, the method returns after updating them and
    ''' switch sensors are not looked at. Exceptions are logged only when debug logging is on.
    ''' </summary>
    Private Sub UpdateNetInput(iUnit As Short, iInputData As Integer)
        Dim al As List(Of Sensor)
        Dim oAl As Sensor
        Dim sMsg As String
        Dim sNewData As String
        Dim sData As String
        Dim x As Integer

        x = 20
        If NetMeterCollection.Count > 0 Then
            Try
                If NetMeterCollection.ContainsKey("M" & iUnit) Then
                    x = 30
                    al = NetMeterCollection("M" & iUnit)
                    x = 60
                    For Each oAl In al
                        x = 70
                        With oAl
                            x = 80

                            sNewData = iInputData
                            x = 90
                            ' Change decides whether the value is new; only changed readings are
                            ' reformatted and stored.
                            If .Change(sNewData) Then
                                x = 100
                                sMsg = MakeNumber(StripHTML(.Current))
                                x = 110
                                FormatHTML(.index, sMsg & "<small><font color='gray'> (NET)</font></small>", False)
                                x = 120
                                ' The stored sensor reading is the displayed number times 100, so
                                ' a count of 300 is stored as 30000.
                                UpdateSensorReading(.Field, ValNum(sMsg) * 100)
                                x = 130
                            End If
                            x = 140
                        End With
                        x = 150
                    Next oAl
                    x = 160
                    Exit Sub

                End If
            Catch ex As Exception
                If rtbDebugLog Then
                    x = 440
                    hsWritelogEx("dalraTo", "UpdateNetInput Unit=" & iUnit & ", Value=" & iInputData, ex.Message)
                End If
            End Try
            x = 200
        End If

        x = 210
        If NetSwitchCollection.Count > 0 Then
            Try
                If NetSwitchCollection.ContainsKey("M" & iUnit) Then
                    x = 220
                    al = NetSwitchCollection("M" & iUnit)
                    x = 250
                    For Each oAl In al
                        x = 260
                        With oAl
                            x = 270
                            ' Zero input means CLOSED with reading "100"; any nonzero input means
                            ' OPEN with reading "0".
                            If iInputData = 0 Then
                                x = 280
                                sNewData = "CLOSED"
                                x = 290
                                sData = "100"
                                x = 300
                            Else
                                x = 310
                                sNewData = "OPEN"
                                x = 320
                                sData = "0"
                                x = 330
                            End If
                            x = 340
                            If .Change(sNewData) Then
                                x = 350
                                sMsg = StripHTML(.Current)
                                x = 360
                                FormatHTML(.index, sMsg & "<small><font color='gray'> (NET)</font></small>", sNewData = "CLOSED")
                                x = 370
                                UpdateSensorReading(.Field, sData)
                                x = 380

                            End If
                            x = 390
                        End With
                        x = 400
                    Next oAl
                End If
            Catch ex As Exception
                If rtbDebugLog Then
                    x = 441
                    hsWritelogEx("dalraTo", "UpdateNetInput Unit=" & iUnit & ", Value=" & iInputData, ex.Message)
                End If
            End Try
            x = 420
        End If

    End Sub

    ''' <summary>
    ''' Enqueues bData, if given, and then tries to transmit the head of the queue. Passing Nothing
    ''' only pumps the queue. iPath tags the caller in debug logs, and sDCIn is the zone code
    ''' reported as failed if the frame never succeeds. Transmission happens only when the busy flag
    ''' is free, the port is open and no reply is still awaited (the send timer is stopped).
    ''' </summary>
    Public Sub Rain8NetSend(iIndex As Short, bData() As Byte, iPath As Short, Optional sDCIn As String = "")

        Dim bSend() As Byte
        Dim iQQ As Integer
        Dim i As Integer
        Dim iIndexLast As Short
        Dim iLen As Integer
        Dim sHex As String
        Dim sDC As String = ""
        Dim bIsExpected As Boolean = False
        Dim x As Integer


        Try
            iQQ = Rain8SendCollection.Count
            x = 21
            If rtbDebugLog Then
                If bData IsNot Nothing Then
                    x = 31
                    hsWritelog("dalraTo Debug", "Rain8NetSend From " & iPath & " " & ToHexBytes(bData) & ", QueueSize=" & iQQ & ", Rain8NetSendTimer.Enabled=" & Rain8NetSendTimer.Enabled.ToString() & ", Busy=" & bSendBusy.ToString())
                Else
                    x = 32
                    hsWritelog("dalraTo Debug", "Rain8NetSend Null From " & iPath & " Queue Size=" & iQQ & ", Rain8NetSendTimer.Enabled=" & Rain8NetSendTimer.Enabled.ToString() & ", Busy=" & bSendBusy.ToString())
                    x = 40
                End If
            End If

            x = 50
            ' A new frame is queued if the port's connect count is under 5 or the queue is empty;
            ' otherwise bData is not queued.
            If rtoRain8Net(iIndex).ConnectCountNet < 5 Or Rain8SendCollection.Count = 0 Then
                x = 60
                If bData IsNot Nothing Then
                    Dim encoding As New System.Text.UTF8Encoding
                    Dim sDataString As String = encoding.GetString(bData)
                    SyncLock Rain8SendCollection.SyncRoot
                        ' An empty queue means no keys should remain, so the duplicate list is
                        ' reset to match.
                        If Rain8SendCollection.Count = 0 Then
                            oSendList.Clear()
                        End If
                        ' Duplicate suppression works on frame content: a second identical command
                        ' that is still queued is dropped. Its sDCIn is therefore not kept.
                        If Not oSendList.ContainsKey(sDataString) Then
                            oSendList.Add(sDataString, "")
                            Dim oQQ As New ByteQueue()
                            oQQ.AddDC(bData, sDCIn)
                            ' ByteQueue.Retry is asked for the bytes on each send attempt and
                            ' yields Nothing once retries run out; that drives the give-up branch
                            ' below.
                            oQQ.RetryCount = 4
                            oQQ.index = iIndex
                            Rain8SendCollection.Enqueue(oQQ)
                            oQQ = Nothing
                        Else
                            If rtbDebugLog Then hsWritelog("dalraTo Debug", "Command " & ToHexBytes(bData) & " discarded because already in queue")
                        End If
                    End SyncLock
                    x = 130
                End If
                x = 140
            End If
            Dim bAcquired As Boolean = False
            ' Test-and-set under a lock, so only one thread runs the transmit section at a time.
            SyncLock oSendBusyLock
                If Not bSendBusy Then
                    bSendBusy = True
                    bAcquired = True
                End If
            End SyncLock
            If bAcquired Then
                x = 150
                ' The frame goes out on the port of the queue head, not on the caller's port,
                ' because the head may have been queued by another port.
                Dim iPortIndex As Short = iIndex
                SyncLock Rain8SendCollection.SyncRoot
                    If Rain8SendCollection.Count > 0 Then
                        Dim oHead As ByteQueue = Rain8SendCollection.Peek()
                        iPortIndex = oHead.index
                    End If
                End SyncLock
                If rtoRain8Net(iPortIndex).Rain8NetPortOpen() Then
                    x = 170
                    ' A running send timer means a reply is still awaited, so nothing is sent and
                    ' the frame stays queued until the reply or the timeout pumps again.
                    If Not Rain8NetSendTimer.Enabled Then
                        x = 180
                        If Rain8SendCollection.Count > 0 Then
                            Dim oQQ As ByteQueue
                            SyncLock Rain8SendCollection.SyncRoot
                                x = 190
                                oQQ = Rain8SendCollection.Peek()
                                x = 200
                                iIndexLast = oQQ.index
                                Try
                                    x = 210
                                    ' Retry may throw instead of returning Nothing; both count as
                                    ' retries used up.
                                    bSend = oQQ.Retry.Clone()
                                Catch
                                    bSend = Nothing
                                End Try
                                sDC = oQQ.DC
                                ' Status requests are marked here so that running out of retries
                                ' on them does not raise a zone failure.
                                bIsExpected = (oQQ.DataValue(2) = &HF0)
                            End SyncLock  'Lock the send collection object to prevent access from multiple threads

                            If bSend IsNot Nothing Then
                                ' The copy is what ProcessRain8Response and Rain8NetSendTimeout
                                ' match replies against.
                                gLastRain8NetSend = bSend.Clone()
                                x = 260
                                ' NetIOM route: the frame is sent as "!" followed by hex bytes in
                                ' an xAP text command. For example, 40 05 F0 becomes "!" plus the
                                ' hex of each byte. The timer is started and the busy flag cleared
                                ' before returning early.
                                If gRain8Driver(iIndexLast) = 2 Then
                                    x = 270
                                    sHex = "!"
                                    x = 280
                                    For i = 0 To gLastRain8NetSend.Length - 1
                                        x = 290
                                        sHex = sHex & ToHexByte(gLastRain8NetSend(i))
                                        x = 300
                                    Next i
                                    x = 330
                                    xapGlobal.SendXapBuffered(gNetiomAddress(iIndexLast) & ":SerialPort.Out", _
                                    "xapbsc.cmd", _
                                    "output.state", _
                                    "state" & Chr(1) & "on" & vbNullChar & "id" & Chr(1) & "*" & vbNullChar & "text" & Chr(1) & sHex, "", "")
                                    StartSendTimer(gRain8NetDelay(iIndexLast))

                                    x = 340
                                    bSendBusy = False
                                    Exit Sub
                                End If
                                ' xAP route: the high nibble of byte 2 chooses the state (&H30 on,
                                ' &H40 off) and the low nibble is the valve. Any other nibble, for
                                ' example a status request, sends nothing.
                                If gRain8Driver(iIndexLast) = 1 Then
                                    Dim iModule As Short
                                    Dim iValve As Short
                                    Dim iState As Short
                                    Dim sState As String
                                    iModule = gLastRain8NetSend(1)
                                    iValve = gLastRain8NetSend(2) And &HF
                                    iState = gLastRain8NetSend(2) And &HF0
                                    x = 461
                                    Dim sID As String
                                    ' The default ID is a flat valve index. Module 2, valve 3
                                    ' gives (2 - 1) * 8 + 3 = 11, passed to ToHex. With rtbXapV13
                                    ' the hex of module and valve are joined instead.
                                    sID = ToHex((iModule - 1) * 8 + iValve)
                                    x = 571
                                    If rtbXapV13 Then
                                        x = 581
                                        sID = ToHex(iModule) & ToHex(iValve)
                                        x = 591
                                    End If

                                    If iState = &H30 Then
                                        x = 341
                                        sState = "on"
                                        x = 351
                                    ElseIf iState = &H40 Then
                                        x = 361
                                        sState = "off"
                                    Else
                                        sState = ""
                                        x = 371
                                    End If
                                    If sState <> "" Then
                                        x = 601
                                        xapGlobal.SendXapBuffered(gRain8XapAddress(iIndexLast) & ":>", _
                                        "xapbsc.cmd", _
                                        "output.state.1", _
                                        "ID" & Chr(1) & sID & vbNullChar & "State" & Chr(1) & sState, "", "")
                                    Else
                                        x = 602

                                    End If

                                    x = 350
                                ElseIf gTCPPortNet(iIndexLast) Then

                                    x = 380
                                    ' The flag is cleared before the send, so a reply handled
                                    ' during the send call can set it. In that case no timer is
                                    ' started.
                                    gCommandAcknowledged = False
                                    x = 390
                                    rtoRain8Net(iIndexLast).Rain8NetSendData(gLastRain8NetSend)
                                    If Not gCommandAcknowledged Then
                                        StartSendTimer(gRain8NetDelay(iIndexLast))
                                    End If
                                    x = 420
                                Else
                                    x = 450
                                    gCommandAcknowledged = False
                                    x = 460
                                    rtoRain8Net(iIndexLast).Rain8NetSendData(gLastRain8NetSend)
                                    If Not gCommandAcknowledged Then
                                        x = 452
                                        StartSendTimer(gRain8NetDelay(iIndexLast))
                                    End If
                                    x = 480
                                End If

                                If gLastRain8NetSend IsNot Nothing Then
                                    x = 490
                                    EchoText("NET(" & iIndexLast & ") OUT | " & ToHexBytes(gLastRain8NetSend))
                                    If rtbDebugLog Then
                                        Dim s As String = ""
                                        If bData IsNot Nothing Then s = ToHexBytes(bData)
                                        hsWritelog("dalraTo Debug", "Rain8NetSend Echo From=" & iPath.ToString & ", QueueSize=" & iQQ & ", NewData=" & s)
                                    End If
                                Else
                                    If rtbDebugLog Then
                                        hsWritelog("dalraTo Debug", "Rain8NetSend sent nothing because gLastRain8NetSend is Nothing")
                                    End If
                                End If
                                x = 500
                            Else
                                x = 501
                                SyncLock Rain8SendCollection.SyncRoot
                                    x = 502
                                    If Rain8SendCollection.Count > 0 Then
                                        'Only remove if the top of the queue matches the data to remove
                                        Dim oQ As ByteQueue = Rain8SendCollection.Peek()
                                        If rtbDebugLog Then hsWritelog("dalraTo Debug", "Rain8NetSend may be Removed " & ToHexBytes(oQ.DataValue) & ", LastSent = " & ToHexBytes(gLastRain8NetSend))
                                        ' The head is removed only if it is still the frame last
                                        ' sent, so a frame queued after a reply arrived is not
                                        ' dropped by mistake.
                                        If gLastRain8NetSend Is Nothing Then
                                            RemoveRain8Send()
                                        ElseIf gLastRain8NetSend(0) = oQ.DataValue(0) And gLastRain8NetSend(1) = oQ.DataValue(1) And gLastRain8NetSend(2) = oQ.DataValue(2) Then
                                            RemoveRain8Send()
                                        End If
                                        x = 503
                                    End If
                                    x = 504
                                End SyncLock  'Lock the send collection object to prevent access from multiple threads

                                x = 520
                                If sDC <> "" Then
                                    x = 530
                                    ' Zone failure is raised only for frames with a zone code,
                                    ' outside polling, and never for status requests.
                                    If Not gPollingForUnits And Not bIsExpected Then
                                        TraceMessage("Rain8NetSend", False, False)
                                        x = 540
                                        oRealTimeClass.UpdateZoneFailStatus(sDC)
                                        x = 550
                                    End If
                                    x = 560
                                End If

                                ' Serial ports are closed after a give-up; TCP links stay open.
                                If Not gTCPPortNet(iIndexLast) Then
                                    rtoRain8Net(iIndexLast).CloseRain8Net_Port()
                                End If

                                SyncLock Rain8SendCollection.SyncRoot
                                    iLen = Rain8SendCollection.Count
                                End SyncLock  'Lock the send collection object to prevent access from multiple threads
                                x = 570
                                ' With nothing left to send during polling, the silent address is
                                ' skipped by probing the next one.
                                If iLen = 0 Then
                                    x = 580
                                    If gPollingForUnits Then
                                        x = 590
                                        ' Cleared first, as below, so the next probe is sent
                                        ' rather than left waiting in the queue.
                                        bSendBusy = False
                                        FindNextRain8Module(gPollingIndex)
                                        x = 600
                                    End If
                                    x = 610
                                Else
                                    bSendBusy = False
                                    x = 620
                                    ' Clearing the busy flag first lets this nested call take the
                                    ' transmit step for the next frame.
                                    Rain8NetSend(0, Nothing, 7)
                                    x = 630
                                End If
                                x = 640
                            End If
                            x = 650
                        End If
                        x = 660
                    End If
                Else

                    ' The port is not open: the head frame is dropped, its zone reported as
                    ' failed, and the next frame tried if more remain.
                    Dim bEmpty As Boolean = False
                    SyncLock Rain8SendCollection.SyncRoot
                        If Rain8SendCollection.Count > 0 Then
                            Dim oQ As New ByteQueue()
                            oQ = Rain8SendCollection.Peek()
                            If oQ.DC <> "" Then oRealTimeClass.UpdateZoneFailStatus(oQ.DC)
                            RemoveRain8Send()
                            ' True when frames remain after the removal, despite the variable's
                            ' name; that is what triggers the recursive send.
                            bEmpty = (Rain8SendCollection.Count > 0)
                        End If
                    End SyncLock  'Lock the send collection object to prevent access from multiple threads
                    If bEmpty Then
                        bSendBusy = False
                        Rain8NetSend(iIndex, Nothing, 44)
                    End If

                    x = 680
                End If
                bSend = Nothing
                ' Reached on every path that held the flag, except the NetIOM early exit, which
                ' clears it itself.
                bSendBusy = False
            End If
        Catch ex As Exception
            x = 700
            hsWritelogEx("dalraTo", "Rain8NetSend", ex.Message)
            bSendBusy = False
        End Try

    End Sub
    ''' <summary>
    ''' Dequeues the head frame and removes its key from oSendList. Every caller holds the
    ''' Rain8SendCollection lock and checks the count first, because Dequeue on an empty queue
    ''' throws.
    ''' </summary>
    Private Sub RemoveRain8Send()
        'The DataValue of the ByteQueue must match the data used to populate oSendList
        Dim oQ As ByteQueue = Rain8SendCollection.Dequeue()
        Dim sDataString As String
        SyncLock oSendList.SyncRoot
            sDataString = New UTF8Encoding().GetString(oQ.DataValue)
            If oSendList.ContainsKey(sDataString) Then
                oSendList.Remove(sDataString)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Arms the reply timeout. The deadline is set at 90% of the interval, so an Elapsed event that
    ''' comes slightly early still counts as a timeout. For iDelay 5000, the deadline is TickCount +
    ''' 4500.
    ''' </summary>
    Private Sub StartSendTimer(iDelay As Integer)
        With Rain8NetSendTimer
            gSendTimerEventTime = Environment.TickCount + iDelay - (iDelay / 10)
            .Stop()
            .Interval = iDelay
            .Start()
        End With
    End Sub

    ''' <summary>
    ''' Drops the head frame and pumps the queue with the next one, but only if there was a head to
    ''' drop.
    ''' </summary>
    Private Sub Rain8NetSendNext()
        Dim bEmpty As Boolean

        SyncLock Rain8SendCollection.SyncRoot
            bEmpty = (Rain8SendCollection.Count > 0)
            If bEmpty Then Call RemoveRain8Send()
        End SyncLock  'Lock the send collection object to prevent access from multiple threads
        If bEmpty Then
            Call Rain8NetSend(0, Nothing, 8)
        End If
    End Sub

    ''' <summary>
    ''' Turns one zone on or off. It keeps the running-zones list, maps the zone code to its unit
    ''' and valve through Rain8DeviceDictionary, then sends an xAP command (driver 1) or queues a
    ''' frame followed by a status request for the unit. Zones not of the network module type are
    ''' logged and skipped.
    ''' </summary>
    Public Sub SetRain8NetZone(ByVal iDC As Short, ByVal bOn As Boolean, bNoLog As Boolean)
        Dim iUnit As Short
        Dim iValve As Short
        Dim iIndex As Short
        Dim sState As String
        Dim sDC As String
        Dim sID As String
        Dim sVersion As String
        Dim sModule As String
        Dim sValve As String
        Dim bOnUnits() As Byte
        Dim bOffData() As Byte

        Try

            sDC = rtsRain8HouseCode & iDC

            'Maintain the zones On list
            If rtsZonesRunningList.Contains(sDC) Then
                If Not bOn Then rtsZonesRunningList.Remove(sDC)
            ElseIf bOn Then
                rtsZonesRunningList.Add(sDC)
            End If
            If Rain8DeviceDictionary.ContainsKey(sDC) Then
                Dim oD As Rain8Device = Rain8DeviceDictionary(sDC)
                With oD
                    sVersion = .Version
                    sModule = .Unit
                    sValve = .Valve
                    iIndex = .index
                End With
                oD = Nothing
            Else
                hsWritelog("dalraTo", "SetRain8Zone: Unable to associate Device " & sDC & " with a Rain8 valve")
                Exit Sub
            End If


            If Not RTData.rtbParentIsStandAlone Then
                If gLogRain8Net And Not bNoLog Then
                    hsWritelog("dalraTo", "Rain8 Unit " & sModule & ", Valve " & sValve & " " & sDC & ": " & ZoneName(sDC) & " " & BooleanToOffOn(bOn))
                End If
            End If
            If sVersion <> rtsModuleType(0) Then
                hsWritelog("dalraTo", "SetRain8Zone: Device " & sDC & " is associated with Rain8 Unit " & sVersion & ":" & sModule & " rather than a Net Device")
                Exit Sub
            End If

            iValve = Val(sValve)
            iUnit = Val(sModule)

            If gRain8Driver(iIndex) = 1 Then
                If bOn Then
                    sState = "on"
                Else
                    sState = "off"
                End If
                ' For xAP the pending request is stored under the valve ID and the shared response
                ' timer is started at 10 s if idle. A new command for the same valve replaces the
                ' older pending one.
                Dim xSR As New xAPStatusRequest
                With xSR
                    .TransmitTime = Now
                    .State = sState
                    .Retry = 2
                    .Address = gRain8XapAddress(iIndex) & ":>"
                    .Content = "ID" & Chr(1) & Common.ToHex(iUnit) & Common.ToHex(iValve) & vbNullChar & "State" & Chr(1) & sState
                End With

                ' The dictionary key always uses the flat index, even when rtbXapV13 changes the
                ' ID sent on the wire below.
                sID = ToHex((iUnit - 1) * 8 + iValve)

                If Rain8NetXapResponseDictionary.ContainsKey(sID) Then
                    Rain8NetXapResponseDictionary.Remove(sID)
                End If
                Rain8NetXapResponseDictionary.Add(sID, xSR)
                With oXAP.xAPResponseTimer
                    If Not .Enabled Then
                        .Interval = 10000
                        .Start()
                    End If
                End With
                If rtbXapV13 Then
                    sID = Common.ToHex(iUnit) & Common.ToHex(iValve)

                End If

                xapGlobal.SendXapBuffered(gRain8XapAddress(iIndex) & ":>", _
                "xapbsc.cmd", _
                "output.state.1", _
                "ID" & Chr(1) & sID & vbNullChar & "State" & Chr(1) & sState, "", "")

                Exit Sub
            End If

            If bOn Then
                Dim sAddress As String = sVersion & ":" & sModule & ":"
                Dim iUnitCount As Short = 0
                Dim i As Short

                ' Counts other valves on this unit that are on. The count is used only in the
                ' debug log line.
                For i = 1 To 8
                    sState = sAddress & i
                    If Rain8UnitDictionary.ContainsKey(sState) Then
                        sState = Rain8UnitDictionary(sState).DC

                        If sState <> sDC And hs.isOn(sState) Then iUnitCount += 1
                    End If

                Next i

                If rtbDebugLog Then hsWritelog("dalraTo Debug", "SetRain8Zone ON, Units On= " & iUnitCount)

                ' Gives the status check that follows two chances to repeat the command before the
                ' zone is marked failed.
                gRain8Retry(iUnit) = 2
                bOnUnits = New Byte(2) {}
                bOnUnits(0) = &H40
                bOnUnits(1) = iUnit
                ' Byte 2 is &H30 plus the valve for on, so valve 3 is sent as &H33; off below uses
                ' &H40 plus the valve.
                bOnUnits(2) = &H30 + iValve
                Rain8NetSend(iIndex, bOnUnits, 25, sDC)
                ' Queued only when the poll option is 1; it lets a later status check confirm the
                ' valve change.
                AddRain8NetStatusRequest(iIndex, iUnit)

            Else
                If rtbDebugLog Then hsWritelog("dalraTo Debug", "SetRain8Zone OFF")
                gRain8Retry(iUnit) = 2
                bOffData = New Byte(2) {}
                bOffData(0) = &H40
                bOffData(1) = iUnit
                bOffData(2) = &H40 + iValve
                Rain8NetSend(iIndex, bOffData, 26, sDC)
                AddRain8NetStatusRequest(iIndex, iUnit)

            End If
        Catch ex As Exception
            hsWritelogEx("dalraTo", "SetRain8Zone", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Queues a status request (&amp;H40, unit, &amp;HF0) for every network unit, choosing one key
    ''' per unit by its ":1" suffix. sDC is attached to every request, though status requests never
    ''' raise zone failure in Rain8NetSend. On error only the method name is logged.
    ''' </summary>
    Public Sub RequestRain8Status(Optional ByVal sDC As String = "")
        Dim sRequest As Byte()
        Dim index As Short
        Dim iUnit As Short
        Dim oD As Rain8Device
        Dim x As Integer

        Try
            x = 20
            If rtbDebugLog Then
                x = 30
                hsWritelog("dalraTo Debug", "Request Rain8 Status " & gRain8StatusCount)
                x = 40
            End If

            x = 60
            For Each kvp1 As KeyValuePair(Of String, Rain8Device) In Rain8UnitDictionary
                x = 70
                ' The first three characters of the key are compared with the module type, and the
                ' ":1" suffix picks one entry per unit.
                If kvp1.Key.Substring(kvp1.Key.Length - 2) = ":1" And kvp1.Key.Substring(0, 3) = rtsModuleType(0) Then
                    oD = kvp1.Value
                    x = 80
                    With oD
                        x = 90
                        iUnit = Val(.Unit)
                        x = 100
                        index = .index
                        x = 110
                    End With
                    sRequest = {&H40, iUnit, &HF0}
                    x = 120
                    Rain8NetSend(index, sRequest, 27, sDC)
                    x = 130
                End If
                x = 140
            Next kvp1

            oD = Nothing
        Catch ex As Exception
            x = 160
            hsWritelog("dalraTo", "RequestRain8Status ")
            oD = Nothing
        End Try

    End Sub
    ''' <summary>
    ''' Only units 1 to 255 are asked; other values do nothing.
    ''' </summary>
    Public Sub RequestNetSwitchReading(ByVal iUnit As Short)
        If iUnit > 0 And iUnit < 256 Then
            RequestNetReading(iUnit, NET_INPUT_SWITCH)
        End If
    End Sub

    Public Sub RequestNetMeterReading(ByVal iUnit As Short)
        If iUnit > 0 And iUnit < 256 Then
            RequestNetReading(iUnit, NET_INPUT_COUNTER)
        End If
    End Sub
    ''' <summary>
    ''' Queues an input-mode request for a known network unit on the unit's own port; unknown units
    ''' are ignored without logging.
    ''' </summary>
    Private Sub RequestNetReading(iUnit As Short, iInputType As Short)
        Dim sKey As String
        Dim bSend() As Byte
        Dim x As Integer


        Try

            x = 20
            If rtbDebugLog Then
                x = 30
                hsWritelog("dalraTo Debug", "Request Rain8 Reading From Unit " & iUnit & ",Type=" & ToHex(iInputType))
                x = 40
            End If

            x = 50
            sKey = rtsModuleType(0) & ":" & iUnit & ":1"

            x = 60
            If Rain8UnitDictionary.ContainsKey(sKey) Then
                bSend = {NET_INPUT_MODE, iUnit, iInputType}
                x = 70
                Rain8NetSend(Rain8UnitDictionary(sKey).index, bSend, 9)
                x = 80
            End If
        Catch ex As Exception
            x = 100
            hsWritelogEx("dalraTo", "RequestNetReading", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Each call moves the test valve forward by one, wrapping 8 back to 1. For every unit it
    ''' queues off for seven valves, on for the test valve, then a status request. Identical frames
    ''' that are still queued are dropped by Rain8NetSend's duplicate check.
    ''' </summary>
    Public Sub SendRain8NetTestPattern()
        Dim index As Short
        Dim oD As Rain8Device
        Dim iUnit As Short
        Dim i As Short
        Dim btOnMode() As Byte
        Dim btOffMode() As Byte
        Dim btStatusRequest() As Byte
        Dim x As Integer


        Try

            x = 20
            If rtbDebugLog Then
                x = 30
                hsWritelog("dalraTo Debug", "SendRain8TestPattern " & gRain8StatusCount)
                x = 40
            End If
            gTestValve += 1
            If gTestValve > 8 Then gTestValve = 1
            gTestCycles += 1
            x = 60
            For Each kvp1 As KeyValuePair(Of String, Rain8Device) In Rain8UnitDictionary
                x = 70
                If kvp1.Key.Substring(kvp1.Key.Length - 2) = ":1" And kvp1.Key.Substring(0, 3) = rtsModuleType(0) Then
                    oD = kvp1.Value
                    x = 80
                    With oD
                        x = 100
                        iUnit = Val(.Unit)
                        x = 110
                        index = .index
                    End With
                    x = 90
                    For i = 1 To 8
                        x = 120
                        If i <> gTestValve Then
                            btOffMode = New Byte(2) {}
                            btOffMode(0) = &H40
                            btOffMode(1) = iUnit
                            btOffMode(2) = &H40 + i
                            x = 130
                            Rain8NetSend(index, btOffMode, 10)
                            x = 140
                        Else
                            btOnMode = New Byte(2) {}
                            btOnMode(0) = &H40
                            btOnMode(1) = iUnit
                            btOnMode(2) = &H30 + i
                            x = 150
                            Rain8NetSend(index, btOnMode, 11)
                            x = 160
                        End If
                        x = 170
                    Next i
                    x = 171

                    btStatusRequest = New Byte(2) {}
                    btStatusRequest(0) = &H40
                    btStatusRequest(1) = iUnit
                    btStatusRequest(2) = &HF0
                    x = 180
                    Rain8NetSend(index, btStatusRequest, 12)

                    x = 190
                    x = 200
                End If
                x = 210
            Next kvp1
            oD = Nothing
        Catch ex As Exception
            x = 230
            hsWritelogEx("dalraTo", "SendRain8NetTestPattern", ex.Message)
            oD = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Checks a status byte against the last acknowledged command for the unit. On mismatch it uses
    ''' up one of the unit's retries and re-sends the command with a status request, or marks the
    ''' zone failed when none remain. The status byte holds one bit per valve, tested with
    ''' gArrMask(valve - 1).
    ''' </summary>
    Private Sub UpdateRain8Status(iUnit As Short, iStatus As Short, iLastAcknowledgedValveCommand As Short)
        Dim index As Short
        Dim i As Short
        Dim oD As Rain8Device
        Dim bOnUnits() As Byte
        Dim bOffData() As Byte
        Dim x As Integer

        Try

            ' The module status is updated before any checking, so it shows the raw reply even
            ' when a retry follows.
            UpdateModuleStatus(iUnit, iStatus, 0)
            Dim sUnitKey As String = rtsModuleType(0) & ":" & iUnit & ":1"
            ' If the unit is not found, index stays 0 and any re-sends below go to port 0.
            If Rain8UnitDictionary.ContainsKey(sUnitKey) Then index = Rain8UnitDictionary(sUnitKey).index
            x = 730
            ' After all-off, any nonzero status means some valve is still on. Each valve then gets
            ' an off command and a status request, or all eight zones are failed.
            If iLastAcknowledgedValveCommand = &H20 Then
                x = 740
                If iStatus <> 0 Then
                    x = 750
                    hsWritelog("dalraTo", "Rain8Net Unit " & iUnit & " responded to ALL-OFF command with status of " & ToHex(iStatus))
                    x = 760
                    gRain8Retry(iUnit) -= 1
                    x = 770
                    If gRain8Retry(iUnit) > 0 Then
                        x = 780
                        For i = 1 To 8
                            bOffData = New Byte(2) {}
                            bOffData(0) = &H40
                            bOffData(1) = iUnit
                            bOffData(2) = &H40 + i
                            bOnUnits = bOffData
                            x = 790
                            Rain8NetSend(index, bOnUnits, 13)
                            bOnUnits(2) = &HF0
                            x = 800
                            ' The zone code sent with the retry is the house code plus the flat
                            ' valve index. Unit 2, valve 3 gives code 11.
                            Rain8NetSend(index, bOnUnits, 28, rtsRain8HouseCode & (((iUnit - 1) * 8) + i))
                            x = 810
                        Next i
                        x = 820
                    Else
                        x = 830
                        For i = 1 To 8
                            x = 840
                            UpdateZoneRain8FailStatus(iUnit, i)
                            x = 850
                        Next i
                        x = 860
                    End If
                    x = 870
                End If
                x = 880
            ElseIf iLastAcknowledgedValveCommand > &H30 And iLastAcknowledgedValveCommand <= &H38 Then
                x = 890
                ' An acknowledged &H33 gives valve 3, checked with gArrMask(2); a clear bit means
                ' the valve did not turn on.
                i = iLastAcknowledgedValveCommand - &H30
                x = 900
                If (gArrMask(i - 1) And iStatus) = 0 Then
                    x = 910
                    hsWritelog("dalraTo", "Rain8Net Unit " & iUnit & " responded to valve " & i & " command=ON with status of OFF")
                    x = 920
                    gRain8Retry(iUnit) -= 1
                    x = 930
                    If gRain8Retry(iUnit) > 0 Then
                        bOffData = New Byte(2) {}
                        bOffData(0) = &H40
                        bOffData(1) = iUnit
                        bOffData(2) = &H30 + i
                        bOnUnits = bOffData
                        x = 940
                        Rain8NetSend(index, bOnUnits, 14)
                        bOnUnits(2) = &HF0
                        x = 950
                        Rain8NetSend(index, bOnUnits, 29, rtsRain8HouseCode & (((iUnit - 1) * 8) + i))
                        x = 960
                    Else
                        x = 970
                        UpdateZoneRain8FailStatus(iUnit, i)
                        x = 980
                    End If
                    x = 990
                End If
                x = 1000
            ElseIf iLastAcknowledgedValveCommand > &H40 And iLastAcknowledgedValveCommand <= &H48 Then
                x = 1010
                ' An acknowledged &H43 gives valve 3; a set bit means the valve is still on after
                ' an off command.
                i = iLastAcknowledgedValveCommand - &H40
                x = 1020
                If (gArrMask(i - 1) And iStatus) <> 0 Then
                    x = 1030
                    hsWritelog("dalraTo", "Rain8Net Unit " & iUnit & " responded to valve " & i & " command=OFF with status of ON")
                    x = 1040
                    gRain8Retry(iUnit) -= 1
                    x = 1050
                    If gRain8Retry(iUnit) > 0 Then
                        bOnUnits = New Byte(2) {}
                        bOnUnits(0) = &H40
                        bOnUnits(1) = iUnit
                        bOnUnits(2) = &H40 + i
                        bOffData = bOnUnits
                        x = 1060
                        Rain8NetSend(index, bOffData, 15)
                        bOffData(2) = &HF0
                        x = 1070
                        Rain8NetSend(index, bOffData, 30, rtsRain8HouseCode & (((iUnit - 1) * 8) + i))
                        x = 1080
                    Else
                        x = 1090
                        UpdateZoneRain8FailStatus(iUnit, i)
                        x = 1100
                    End If
                    x = 1110
                End If
                x = 1120
            End If
            oD = Nothing
        Catch ex As Exception
            x = 1160
            hsWritelogEx("dalraTo", "UpdateRain8Status", ex.Message)
            oD = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Reports a zone failure for one valve, found by its type:unit:valve key; an unknown valve is
    ''' only logged when debug logging is on.
    ''' </summary>
    Public Sub UpdateZoneRain8FailStatus(iUnit As Short, iValve As Short)
        Dim sKey As String

        sKey = rtsModuleType(0) & ":" & iUnit & ":" & iValve

        If Rain8UnitDictionary.ContainsKey(sKey) Then
            TraceMessage("UpdateZoneRain8FailStatus", False, False)
            oRealTimeClass.UpdateZoneFailStatus(Rain8UnitDictionary(sKey).DC)
        ElseIf rtbDebugLog Then
            hsWritelog("dalraTo Debug", "UpdateZoneRain8FailStatus unable to find Unit " & iUnit & " Valve " & iValve & " in Rain8UnitDictionary")
        End If
    End Sub

    ''' <summary>
    ''' Creates a host device for a valve only when DeviceExists returns -1, using the HS3 accessor
    ''' object or the legacy device properties. It then resets the device to off with an empty
    ''' string and value 0, and records it in the Rain8Units ini section as "code,60,false".
    ''' Existing devices are left alone.
    ''' </summary>
    Public Sub NewRain8Device(ByVal DeviceCode As String, ByVal DeviceName As String, sIniKey As String)
        Dim dv As Object
        Dim dvRef As Integer
        Dim x As Integer


        Try

            x = 20
            dvRef = hs.DeviceExists(DeviceCode)
            x = 30
            If dvRef = -1 Then
                x = 40
                dv = hs.GetDevice(hs.NewDevice(DeviceName, DeviceCode))
                If HS3 Then
                    oHS.Device_Location(dv) = "Rain8"
                    oHS.Device_Code(dv) = DeviceCode
                    oHS.Device_TypeString(dv) = "Rain8"
                    oHS.Device_Interface(dv) = gParent
                    oHS.Device_IOMisc(dv) = "Rain8"
                Else
                    x = 50
                    With dv
                        x = 60
                        .Location = "Rain8"
                        x = 70
                        .Dev_type_string = "Rain8"
                        x = 80
                        ' The legacy model splits the code into a one-character house code and the
                        ' rest as the device code.
                        .HC = DeviceCode.Substring(0, 1)
                        x = 90
                        .DC = DeviceCode.Substring(1)
                        x = 100
                        .Interface = gParent
                        x = 110
                        .Misc = 0
                        x = 120
                        .IoType = 0S
                        x = 130
                        .IOMIsc = "Rain8"
                        x = 140
                        dv = Nothing
                        x = 150
                    End With
                End If
                x = 160
                With hs
                    x = 170
                    .SetDeviceString(DeviceCode, "")
                    x = 180
                    .SetDeviceStatus(DeviceCode, DeviceStatus.OFF_)
                    x = 190
                    .SetDeviceValue(DeviceCode, 0)
                    x = 200
                    .SetDeviceLastChange(DeviceCode, Now)
                    x = 210
                End With

                x = 220
                hs.SaveIniSetting("Rain8Units", sIniKey, DeviceCode & ",60,false", "dalraTo.ini")
                x = 230
            End If

        Catch ex As Exception
            x = 250
            hsWritelogEx("dalraTo", "NewRain8Device", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Handles a missing or wrong reply. During a communication test it counts the failure against
    ''' all eight valves of the addressed unit. It then stops the timer and pumps the queue. The
    ''' head frame is left in place, so the next pump asks ByteQueue.Retry for it again and uses up
    ''' one retry.
    ''' </summary>
    Public Sub Rain8NetSendTimeout()
        Dim iUnit As Short
        Dim sDC As String
        Dim sLastSend As String

        Dim x As Integer = 20

        Try

            If Not gCommandAcknowledged Then
                x = 30
                EchoText("Net Send Timeout")
                x = 40

                If rtbDebugLog Then
                    If gLastRain8NetSend Is Nothing Then
                        sLastSend = ""
                    Else
                        sLastSend = ToHexBytes(gLastRain8NetSend)
                    End If
                    x = 50
                    hsWritelog("dalraTo Debug", "Rain8Net Send Timeout for command " & sLastSend)
                    x = 60
                End If
                x = 70
            End If
            x = 80
            If rtbRain8NetCommTest And gLastRain8NetSend IsNot Nothing Then
                x = 90
                ' Only three-byte frames carry a unit number in byte 1.
                If gLastRain8NetSend.Length - 1 = 2 Then
                    x = 100
                    iUnit = gLastRain8NetSend(1)
                    x = 110

                    For i As Short = 1 To 8
                        x = 120
                        sDC = rtsModuleType(0) & ":" & iUnit & ":" & i
                        x = 130
                        If Rain8UnitDictionary.ContainsKey(sDC) Then
                            x = 140
                            Rain8UnitDictionary(sDC).IncrementCommTestResult(RAIN8_TRY_COMMAND_TIMES)
                            x = 150
                        End If
                        x = 160
                    Next
                    x = 170
                End If
                x = 180
            End If
            x = 190
            Rain8NetSendTimer.Stop()

            x = 200
            If Rain8SendCollection.Count > 0 Then
                x = 210
                Rain8NetSend(0, Nothing, 16)
                x = 220
            End If

        Catch ex As Exception
            x = 240
            hsWritelogEx("dalraTo", "Rain8NetSendTimeout", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Resets retries for all 256 unit numbers to two and sends the all-off frame. It then marks
    ''' each known network unit as having acknowledged all-off (&amp;H20) and queues a status
    ''' request, so UpdateRain8Status can check that every valve reports off.
    ''' </summary>
    Public Sub Rain8AllOff(index As Short)

        Dim bOnMode() As Byte
        Dim iUnit As Byte = 0
        Dim iRetryUnit As Short

        For iRetryUnit = 0 To 255
            gRain8Retry(iRetryUnit) = RAIN8_TRY_COMMAND_TIMES
        Next iRetryUnit

        bOnMode = {&H20, &H55, &H55}

        Rain8NetSend(index, bOnMode, 17)

        For Each kvp1 As KeyValuePair(Of String, Rain8Device) In Rain8UnitDictionary
            If kvp1.Key.Substring(kvp1.Key.Length - 2) = ":1" And kvp1.Key.Substring(0, 3) = rtsModuleType(0) Then
                iUnit = Val(kvp1.Value.Unit)
                gLastValveCommandAcknowledged(iUnit) = &H20
                bOnMode = {&H40, iUnit, &HF0}
                Rain8NetSend(index, bOnMode, 18)
            End If
        Next kvp1

    End Sub

    ''' <summary>
    ''' Starts discovery by sending a status request to address 0. Each status reply or give-up then
    ''' calls FindNextRain8Module, which moves on to the next address.
    ''' </summary>
    Public Sub FindRain8Modules(index As Short)
        Dim bSend() As Byte
        Dim x As Integer

        Try
            x = 20
            gPollingForUnits = True
            x = 30
            gPollingAddress = 0
            bSend = {&H40, gPollingAddress, &HF0}

            x = 40
            Rain8NetSend(index, bSend, 19)

        Catch ex As Exception
            x = 60
            hsWritelogEx("dalraTo", "FindRain8Modules", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Asks a running poll to stop and blocks for up to POLL_ABORT_MILLISECONDS, checking every 100
    ''' ms. It ends when polling clears or the abort timer's handler stops the timer. Polling is
    ''' forced off either way, and gAbortPoll stays set.
    ''' </summary>
    Public Sub WaitForPollAbort()
        gAbortPoll = True
        With PollAbortTimer
            .Stop()
            .Interval = POLL_ABORT_MILLISECONDS
            .Start()
            Do While .Enabled And gPollingForUnits
                Thread.Sleep(100)
            Loop
            .Enabled = False
            gPollingForUnits = False
        End With
    End Sub
    ''' <summary>
    ''' Drops the head frame (the previous probe) and probes the next address. When the address
    ''' reaches 256 or an abort is flagged, it ends polling instead. The 100 ms sleep runs on the
    ''' calling thread, which may be the reply path.
    ''' </summary>
    Public Sub FindNextRain8Module(index As Short)
        Dim bSend() As Byte
        Dim x As Integer

        Try

            SyncLock Rain8SendCollection.SyncRoot
                x = 20
                If (Rain8SendCollection.Count > 0) Then
                    Call RemoveRain8Send()
                    x = 40
                End If
            End SyncLock
            x = 50
            gPollingAddress += 1
            x = 60
            If gPollingAddress < 256 And Not gAbortPoll Then

                bSend = {&H40, gPollingAddress, &HF0}
                x = 70
                Rain8NetSend(index, bSend, 20)
                System.Threading.Thread.Sleep(100)
                x = 90
            Else
                x = 100
                gPollingForUnits = False
                x = 110
            End If
        Catch ex As Exception
            x = 130
            hsWritelogEx("dalraTo", "FindNextRain8Module", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Rewrites the Rain8NetUnits ini entry for one port as a quoted, comma-separated list of its
    ''' network unit numbers, with each unit listed once. Each entry adds ", " before the number, so
    ''' Substring(1) leaves a leading space: units 3 and 5 are saved as " 3, 5".
    ''' </summary>
    Public Sub UpdateRain8UnitsList(index As Short)
        Dim sUnits As String
        Dim sa() As String
        Dim x As Integer

        Dim oKeys As Dictionary(Of String, String)

        Try
            Using sl As New FastString()
                Dim sb As FastString = sl
                x = 30
                oKeys = New Dictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)
                x = 40

                If Rain8UnitDictionary.Count > 0 Then
                    x = 60
                    For Each kvp1 In Rain8UnitDictionary

                        x = 70
                        If kvp1.Key <> "" Then
                            x = 80
                            sa = Split(kvp1.Key, ":")
                            x = 90
                            ' Keys are split on ":" into type, unit and valve; only the unit part
                            ' goes into the list.
                            If sa(0) = rtsModuleType(0) Then        ' Ensures that only Rain8Net devices are written out
                                x = 100
                                If kvp1.Value.index = index Then    'Ensures that only devices on the calling port get written
                                    x = 110
                                    If Not oKeys.ContainsKey(sa(1)) Then
                                        x = 120
                                        oKeys.Add(sa(1), "")
                                        x = 130
                                        sb.Add(", ")
                                        x = 140
                                        sb.Add(sa(1))
                                        x = 150
                                    End If
                                    x = 160
                                End If
                                x = 170
                            End If
                            x = 180
                        End If
                        x = 190
                    Next  'kvp1
                    x = 200
                End If
                x = 210
                If oKeys.Count > 0 Then
                    x = 220
                    sUnits = sb.Value.Substring(1)
                    x = 230
                Else
                    x = 240
                    sUnits = ""
                    x = 250
                End If

                ' Disposed explicitly and again by Using at the end of the block.
                sb.Dispose()
                x = 260
                hs.SaveIniSetting("RAIN8SETUP", Rain8Key("Rain8NetUnits", index), Chr(34) & sUnits & Chr(34), "dalraTo.ini")
                x = 270

                sb = Nothing
            End Using
            x = 280
            oKeys = Nothing
        Catch ex As Exception
            x = 300
            hsWritelogEx("dalraTo", "UpdateRain8UnitsList", ex.Message)
        End Try
    End Sub
    Private Sub PollAbortTimer_Tick(sender As System.Object, eventArgs As System.EventArgs) Handles PollAbortTimer.Elapsed
        PollAbortTimer.Stop()
    End Sub
    ''' <summary>
    ''' Runs on a timer thread. A tick after the deadline is a timeout. An early tick re-arms the
    ''' timer for twice port 0's delay, whichever port sent the frame.
    ''' </summary>
    Private Sub Rain8NetSendTimer_Tick(sender As System.Object, eventArgs As System.EventArgs) Handles Rain8NetSendTimer.Elapsed
        If Environment.TickCount > gSendTimerEventTime Then
            Rain8NetSendTimeout()
        Else

            'Rain8SendCollection may be empty because a response was received as the event timer fired.
            'This is actually just fine.
            StartSendTimer(gRain8NetDelay(0) * 2)
        End If
    End Sub

    ''' <summary>
    ''' Queues a status check for a unit, only when the poll option is 1, and only once while it is
    ''' pending. The key packs port and unit as port + unit * 100, so port 1, unit 5 gives 501.
    ''' </summary>
    Public Sub AddRain8NetStatusRequest(ByVal index As Short, ByVal iUnit As Short)
        Dim iKey As Integer
        If rtiRain8NetPollOption = 1 Then
            SyncLock Rain8StatusCollection.SyncRoot
                iKey = index + (iUnit * 100)
                If Not Rain8StatusCollection.Contains(iKey) Then
                    Rain8StatusCollection.Enqueue(iKey)
                End If
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' Sends a new test pattern only when the queue is empty; otherwise, if no reply is awaited, it
    ''' only pumps the queue.
    ''' </summary>
    Public Sub Rain8NetCommunicationTest()

        If Rain8SendCollection.Count = 0 Then
            SendRain8NetTestPattern()
        ElseIf Not Rain8NetSendTimer.Enabled Then
            Rain8NetSend(0, Nothing, 21)
        End If
    End Sub


End Class
