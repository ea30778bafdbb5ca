' Drives a serial link to a Crestron controller. The port is opened at 4800 baud, incoming bytes
' are queued and parsed as three-byte frames, and recognised frames switch Rain8 valves through
' RTData.oCommAndTimer.HSEvent2 or report their state, each answered with a three-byte reply.
' InitCrestronCommPort wraps OpenCrestronPort with up to two attempts. OpenCrestronPort lazily
' creates the port, receive queue and timeout timer that the other methods share. DataReceived
' hands each batch to ProcessCrestronData, which restarts a two-second timer; if the line stays
' quiet until it elapses, the queue is cleared, so a stale partial frame is dropped.
' ShutdownCrestron releases the queue and timer and closes the port, and a later OpenCrestronPort
' rebuilds them.
Option Strict Off
Option Explicit On

Imports System.IO.Ports
Imports HoneywellPrecisionElite
Imports System.Timers
Imports System.Text

Friend Class Crestron
    ''' <summary>
    ''' Declared WithEvents, so each timer assigned here, including the replacements made in
    ''' OpenCrestronPort, is wired to CrestronTimeoutTimer_Tick; assigning Nothing unhooks it.
    ''' </summary>
    Private WithEvents CrestronTimeoutTimer As System.Timers.Timer
    ''' <summary>
    ''' WithEvents ties DataReceived to Crestron_Port_OnComm. The object is created once and reused
    ''' across close and reopen.
    ''' </summary>
    Private WithEvents Crestron_Port As System.IO.Ports.SerialPort

    ''' <summary>
    ''' Bytes waiting to form a complete frame; filled and drained by ProcessCrestronData and
    ''' emptied by the timeout timer.
    ''' </summary>
    Private CrestronReceiveQueue As Queue(Of Byte)
    Dim gConnectCountCrestron As Short
    ''' <summary>
    ''' Keeps the "Opened" log message to the first successful open.
    ''' </summary>
    Private bCrestronPortNotification As Boolean = False
    ''' <summary>
    ''' Must be below 10 for InitCrestronCommPort to attempt an open; a successful open resets it to
    ''' 0.
    ''' </summary>
    Dim Retry As Short

    ''' <summary>
    ''' Clearing the queue and timer references makes OpenCrestronPort create fresh ones on its next
    ''' call, while the port object itself is only closed and kept.
    ''' </summary>
    Public Sub ShutdownCrestron()

        CrestronReceiveQueue = Nothing
        CrestronTimeoutTimer = Nothing

        If Crestron_Port IsNot Nothing Then

            Crestron_Port.Close()

        End If

    End Sub

    ''' <summary>
    ''' Closes and disposes the port but keeps the reference, so Crestron_Port is still not Nothing
    ''' afterwards.
    ''' </summary>
    Public Sub CloseCrestronPort()
        If Crestron_Port IsNot Nothing Then
            Crestron_Port.Close()
            Crestron_Port.Dispose()
        End If

    End Sub

    ''' <summary>
    ''' Makes up to two attempts to open the port, closing it after each failure. idx is both loop
    ''' counter and result flag: two failures leave it at 2, and success sets it to 3, the only
    ''' value that returns True. When Retry is 10 or more nothing is tried and False is returned. An
    ''' exception is logged and the function returns its default, False.
    ''' </summary>
    Function InitCrestronCommPort(ByVal strPort As String) As Boolean
        Dim lLine As Integer
        Dim idx As Short
        Try
            lLine = 20
            idx = 0
            lLine = 30
            If Retry < 10 Then
                lLine = 40
                Do While idx < 2
                    lLine = 50
                    If OpenCrestronPort(strPort) Then
                        lLine = 60

                        If bCrestronPortNotification = False Then
                            lLine = 70
                            hsWritelogNoBlink("dalraTo", "Crestron Comm Port " & strPort & " Opened")
                            lLine = 80
                            bCrestronPortNotification = True
                            lLine = 90
                        End If
                        lLine = 100
                        ' 3 lies outside the 0 to 1 attempt range, so the loop ends and the final
                        ' comparison can tell success from exhausted attempts.
                        idx = 3
                        lLine = 110
                        Retry = 0
                        lLine = 120
                    Else
                        lLine = 130
                        hsWritelog("dalraTo", "Error Opening Crestron Comm Port number  " & strPort)
                        lLine = 140

                        CloseCrestronPort()
                        lLine = 150
                        idx = idx + 1
                        lLine = 160
                    End If
                    lLine = 170
                Loop
                lLine = 180
            End If

            lLine = 190
            Return (idx = 3)
        Catch ex As Exception
            lLine = 210
            hsWritelogEx("dalraTo", " InitCrestronCommPort", ex.Message)

        End Try
    End Function
    ''' <summary>
    ''' The port is created once, on the first call; the queue and timer then and again after
    ''' ShutdownCrestron. An already open port returns
    ''' True without reapplying settings. sPort is the number only: "3" opens COM3. Any exception is
    ''' logged and returns False.
    ''' </summary>
    Public Function OpenCrestronPort(ByVal sPort As String) As Boolean

        Dim lLine As Integer
        Try
            Dim CrestronPort As SerialPort

            If Crestron_Port Is Nothing Then
                Crestron_Port = New SerialPort
                CrestronReceiveQueue = New Queue(Of Byte)
                CrestronTimeoutTimer = New Timers.Timer
                CrestronTimeoutTimer.Stop()
            End If

            If CrestronReceiveQueue Is Nothing Then
                CrestronReceiveQueue = New Queue(Of Byte)
                CrestronTimeoutTimer = New Timers.Timer
            End If

            If Crestron_Port.IsOpen Then
                Return (True)
            End If

            CrestronPort = Crestron_Port
            With CrestronPort
                .PortName = "COM" & sPort

                .BaudRate = 4800
                .Parity = Parity.None
                .DataBits = 8
                .StopBits = StopBits.One
                .DtrEnable = True
                .RtsEnable = True
                .Encoding = Encoding.UTF8
                .Handshake = Handshake.None
                ' A threshold of 1 raises DataReceived as soon as any byte arrives, so one frame
                ' may be split across several events; the receive queue reassembles it.
                .ReceivedBytesThreshold = 1
                .Open()
                ' The result is what IsOpen reports after Open, not an assumed True.
                OpenCrestronPort = .IsOpen
            End With
        Catch ex As Exception
            lLine = 230
            hsWritelogEx("dalraTo Debug", "OpenCrestronPort", ex.Message)
            Return (False)
        End Try
    End Function
    ''' <summary>
    ''' Reads everything currently buffered and passes it with status 2, the frame case in
    ''' ProcessCrestronData.
    ''' </summary>
    Private Sub Crestron_Port_OnComm(ByVal sender As Object, ByVal e As SerialDataReceivedEventArgs) Handles Crestron_Port.DataReceived

        Dim byte_count As Integer = Crestron_Port.BytesToRead
        Dim byte_array(byte_count - 1) As Byte
        Crestron_Port.Read(byte_array, 0, byte_count)
        ProcessCrestronData(byte_array, 2)

    End Sub

    ''' <summary>
    ''' Appends a received batch to the queue and consumes complete three-byte frames. HexData
    ''' starts as the hex of the batch and gathers notes about discarded bytes. Each handled command
    ''' clears it after its reply, so the closing echo appears only when something was not acted on.
    ''' An exception abandons the rest of the batch and leaves unread bytes queued.
    ''' </summary>
    Private Sub ProcessCrestronData(ByVal bData() As Byte, ByVal jStatus As Short)

        Dim lLine As Integer
        Try
            Dim byteRead As Byte
            Dim iData As Byte
            lLine = 20
            Dim HexData As String = ToHexBytes(bData)
            lLine = 30
            If RTData.rtbDebugLog Then
                lLine = 40
                hsWritelog("dalraTo Debug", "Crestron Raw Data Received: " & HexData)
                lLine = 50
            End If


            EchoText("Crestron IN | " & HexData)
            lLine = 60
            Select Case jStatus
                Case 2 'Frame Event
                    lLine = 70
                    ' Each batch restarts the two-second countdown. Example: 40 01 arrives and the
                    ' line goes quiet, so the tick handler drops those two bytes instead of
                    ' pairing them with the next batch.
                    With CrestronTimeoutTimer
                        lLine = 80
                        .Stop()
                        lLine = 90
                        .Interval = 2000
                        .Start()
                        lLine = 100
                    End With

                    For Each byteRead In bData
                        lLine = 110
                        CrestronReceiveQueue.Enqueue(byteRead)
                    Next

                    lLine = 120
                    ' A frame is three bytes (0x40, unit, command, or 0x20 0x55 0x55 for all off), so the loop needs at least
                    ' three queued bytes before the two Dequeue calls after a start byte. Shorter
                    ' tails stay queued for the next event. Example: xx 40 01 31 40 drops xx,
                    ' handles 40 01 31 and keeps the last 40.
                    Do While CrestronReceiveQueue.Count > 2
                        byteRead = CrestronReceiveQueue.Dequeue()

                        lLine = 140
                        ' Any byte other than 0x40 or 0x20 is dropped one at a time, so the reader
                        ' realigns on the next start byte.
                        If byteRead <> &H40 And byteRead <> &H20 Then
                            lLine = 150
                            HexData &= " | Looking for Mode and Discarding " & ToHex(byteRead)
                            lLine = 170
                        Else
                            lLine = 180
                            ' Unit and command are consumed together with the start byte, so an
                            ' unrecognised frame loses all three bytes, though only the start byte
                            ' is noted in HexData.
                            Dim iUnit As Byte = CrestronReceiveQueue.Dequeue()
                            lLine = 190
                            Dim iCmd As Byte = CrestronReceiveQueue.Dequeue()
                            lLine = 200
                            ' Find is tested first, so it answers for either start byte, and its
                            ' reply begins with 0x70 rather than echoing the start byte.
                            If iCmd = &H70 Then
                                lLine = 210
                                HexData = ""
                                Dim byteArray() As Byte = {&H70, iUnit, iCmd} 'find
                                SendCrestronOut(byteArray, "Find")
                                lLine = 240
                            ElseIf byteRead = &H20 Then 'All off
                                lLine = 250
                                If iUnit = &H55 And iCmd = &H55 Then
                                    'Old Code - Only One Valid Command
                                    Dim byteArray() As Byte = {&H20, &H55, &H55}
                                    HexData = ""
                                    SendCrestronOut(byteArray, "All Off")
                                    lLine = 260

                                    RTData.oRain8Class.Rain8NetSend(0, byteArray, 2, "")

                                    lLine = 270
                                    Dim iValve As Short

                                    For iValve = 1 To 8
                                        lLine = 280
                                        ' iUnit is 0x55 here and a Byte concatenates as its
                                        ' decimal value, so the keys tried are NET:85:1 through
                                        ' NET:85:8.
                                        Dim sDC As String = "NET:" & iUnit & ":" & iValve

                                        lLine = 290
                                        If Rain8UnitDictionary.ContainsKey(sDC) Then
                                            Dim oRain8Device As Rain8Device = Rain8UnitDictionary.Item(sDC)
                                            lLine = 300
                                            With oRain8Device
                                                lLine = 310
                                                ' DC is split into its first character and the rest,
                                                ' and 3 is passed, as in the single-valve off
                                                ' command below.
                                                RTData.oCommAndTimer.HSEvent2(1, oRain8Device.DC.Substring(1), oRain8Device.DC.Substring(0, 1), 3, "0", "Crestron")

                                                lLine = 320
                                            End With
                                            lLine = 330
                                        End If
                                        lLine = 340
                                    Next iValve
                                    lLine = 350
                                Else
                                    lLine = 360
                                    HexData &= " | All Off ignored because 2nd and 3rd bytes are invalid for this command"
                                    lLine = 370
                                End If
                                lLine = 390
                            ElseIf iCmd = &H55 Then
                                'Allows the Crestron driver to iterate through the total unit count without needing to know the actual maximum unit identifier ID.  This command resets all units to their initial state
                                Dim byteArray() As Byte = {&H40, iUnit, iCmd} 'All Off
                                HexData = ""
                                lLine = 862
                                SendCrestronOut(byteArray, "All Off Data")

                                lLine = 410

                                If Rain8UnitDictionary.Count > 0 Then
                                    lLine = 430

                                    ' Unlike the single-valve commands, the unit byte does not
                                    ' filter this loop: every entry whose key starts with
                                    ' rtsModuleType(0) is switched off.
                                    For Each kvp As KeyValuePair(Of String, Rain8Device) In Rain8UnitDictionary
                                        lLine = 440

                                        If kvp.Key.Substring(0, 3) = rtsModuleType(0) Then
                                            Dim oRain8Device As Rain8Device = kvp.Value

                                            lLine = 450
                                            With oRain8Device

                                                lLine = 460
                                                RTData.oCommAndTimer.HSEvent2(1, oRain8Device.DC.Substring(1), oRain8Device.DC.Substring(0, 1), 3, "0", "Crestron")
                                                lLine = 470

                                            End With
                                            lLine = 480
                                        End If
                                        lLine = 490
                                    Next
                                    lLine = 500
                                End If
                                lLine = 520
                            ElseIf iCmd = &HF0 Then 'Status
                                lLine = 530

                                ' Builds a bitmask with valve 1 in bit 0: looping from valve 8
                                ' down, each step doubles the value and adds 1 when that valve is
                                ' on. Example: with valves 1 and 3 on, the value is 0 down to
                                ' valve 4, 1 at valve 3, 2 at valve 2 and 5 at valve 1, so the
                                ' reply is 40, unit, 05. Valves missing from the dictionary count
                                ' as off.
                                iData = 0

                                lLine = 540
                                For iValve As Short = 8 To 1 Step -1

                                    lLine = 550
                                    ' Doubling shifts the earlier valves up one bit; eight steps
                                    ' of at most one added bit keep the value within a Byte.
                                    iData += iData

                                    lLine = 560
                                    Dim sDC As String = rtsModuleType(0) & ":" & iUnit & ":" & iValve
                                    lLine = 570
                                    If Rain8UnitDictionary.ContainsKey(sDC) Then

                                        lLine = 590
                                        If GlobalData.hs.isOn(Rain8UnitDictionary(sDC).DC) Then
                                            lLine = 600
                                            iData += 1
                                            lLine = 610
                                        End If
                                        lLine = 630
                                    End If

                                    lLine = 640
                                Next
                                Dim byteArray() As Byte = {&H40, iUnit, iData}
                                lLine = 863
                                SendCrestronOut(byteArray, "Status")

                                HexData = ""
                                lLine = 670
                            ElseIf (iCmd And &HF0) = &H30 Then 'Turn on
                                lLine = 680
                                Dim iValve As Short = iCmd And &HF
                                lLine = 690
                                Dim sDC As String = rtsModuleType(0) & ":" & iUnit & ":" & iValve

                                lLine = 700
                                If Rain8UnitDictionary.ContainsKey(sDC) Then
                                    Dim oRain8Device As Rain8Device = Rain8UnitDictionary.Item(sDC)

                                    lLine = 710
                                    With oRain8Device
                                        lLine = 720
                                        RTData.oCommAndTimer.HSEvent2(1, oRain8Device.DC.Substring(1), oRain8Device.DC.Substring(0, 1), 2, "0", "Crestron")

                                        lLine = 730
                                    End With
                                Else
                                    If rtbDebugLog Then
                                        hsWritelog("dalraTo Debug", "Crestron ON Command not in Unit Dictionary for " & sDC)
                                    End If
                                    lLine = 740
                                End If

                                ' The command is echoed back whether or not the valve was found.
                                Dim byteArray() As Byte = {&H40, iUnit, iCmd} 'on
                                lLine = 861
                                SendCrestronOut(byteArray, "Valve On")
                                HexData = ""
                                lLine = 770

                            ElseIf (iCmd And &HF0) = &H40 Then 'Turn Off
                                lLine = 780
                                Dim iValve As Short = iCmd And &HF
                                lLine = 790
                                Dim sDC As String = rtsModuleType(0) & ":" & iUnit & ":" & iValve

                                lLine = 800
                                If Rain8UnitDictionary.ContainsKey(sDC) Then

                                    Dim oRain8Device As Rain8Device = Rain8UnitDictionary.Item(sDC)
                                    lLine = 810
                                    With oRain8Device

                                        lLine = 820
                                        RTData.oCommAndTimer.HSEvent2(1, oRain8Device.DC.Substring(1), oRain8Device.DC.Substring(0, 1), 3, "0", "Crestron")

                                        lLine = 830
                                    End With
                                Else
                                    If rtbDebugLog Then
                                        hsWritelog("dalraTo Debug", "Crestron OFF Command not in Unit Dictionary for " & sDC)
                                    End If
                                    lLine = 840
                                End If

                                Dim byteArray() As Byte = {&H40, iUnit, iCmd}

                                lLine = 860

                                SendCrestronOut(byteArray, "Valve Off")
                                HexData = ""
                                lLine = 870
                            Else
                                lLine = 880
                                HexData &= " | Discarding " & ToHex(byteRead)
                                lLine = 900
                            End If
                            lLine = 910
                        End If
                        lLine = 920
                    Loop
                    lLine = 930
                ' Only status 2 comes from the DataReceived handler; 3 is accepted and does
                ' nothing.
                Case 3
                    lLine = 940

                Case Else
                    lLine = 950

                    If rtbDebugLog Then
                        lLine = 960
                        hsWritelog("dalraTo Debug", "Crestron Comm Event Code=" & Str(iData))
                        lLine = 970

                    End If
                    lLine = 980
            End Select
            ' Echoes the batch a second time with the discard notes when no reply cleared it.
            If HexData <> "" Then
                EchoText("Crestron IN&nbsp;&nbsp;&nbsp;&nbsp;| " & HexData)
            End If


        Catch ex As Exception
            lLine = 1070
            hsWritelogEx("dalraTo", "ProcessCrestronData", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes a reply and echoes it in hex with a label; every reply in ProcessCrestronData goes
    ''' through here.
    ''' </summary>
    Private Sub SendCrestronOut(ByVal bytes() As Byte, ByVal sText As String)

        Crestron_Port.Write(bytes, 0, bytes.Length)
        EchoText("Crestron OUT | " & ToHexBytes(bytes) & " " & sText)

    End Sub
    ''' <summary>
    ''' Writes and echoes a single byte without a label.
    ''' </summary>
    Private Sub SendCrestron(ByVal b As Byte)

        Dim barray() As Byte = {b}
        Crestron_Port.Write(barray, 0, barray.Length)
        EchoText("Crestron OUT | " & ToHexBytes(barray))

    End Sub

    ''' <summary>
    ''' Fires after two quiet seconds and clears the queue, so a stale partial frame cannot merge
    ''' with the next one. Stop is needed because a Timers.Timer repeats by default.
    ''' </summary>
    Private Sub CrestronTimeoutTimer_Tick(ByVal sender As Object, ByVal eventArgs As EventArgs) Handles CrestronTimeoutTimer.Elapsed
        CrestronReceiveQueue.Clear()
        CrestronTimeoutTimer.Stop()
    End Sub

End Class
