' Receives X10 RF data from a W800 receiver over a serial port, or over TCP when
' GlobalData.gW800IP is set, and turns valid on/off frames into calls to
' RTData.oCommAndTimer.HSEvent2. Both transports pass received bytes to ProcessW800Data with
' status 2. ProcessW800Data appends them to a shared queue under its SyncRoot and consumes
' four-byte frames checked by complement bytes. RFTimeoutTimer clears partial input after 2 s of
' silence, and DebounceTimer suppresses repeats of the same command. OpenW800Port must run before
' any data arrives, since it creates the queue and both timers; timer and I/O callbacks run on
' other threads.
Option Strict Off
Option Explicit On

Imports System
Imports System.Text
Imports System.IO.Ports
Imports System.Threading
Imports System.Timers
Imports System.Net.Sockets

''' <summary>
''' Holds one W800 connection at a time; the serial and socket paths share the receive queue, the
''' timers and the duplicate-suppression state below.
''' </summary>
Friend Class W800

    ''' <summary>
    ''' Deadline for the connect wait in OpenW800_Socket; its Elapsed handler also retries the
    ''' connection while gConnectCountW800 is below 6.
    ''' </summary>
    Dim WithEvents W800ConnectTimer As System.Timers.Timer
    ''' <summary>
    ''' Enabled while an on/off event is inside the debounce window; DebounceTimer_Tick stops it, so
    ''' ProcessW800Data reads Enabled to tell whether the window is still open.
    ''' </summary>
    Dim WithEvents DebounceTimer As System.Timers.Timer
    ''' <summary>
    ''' Restarted on every received batch; after 2 s with no data it clears the queue, so a
    ''' half-received frame is not joined to later bytes.
    ''' </summary>
    Dim WithEvents RFTimeoutTimer As System.Timers.Timer

    ''' <summary>
    ''' FIFO of W800 input bytes not yet consumed, locked through SyncRoot because serial, socket
    ''' and timer callbacks run on pool threads.
    ''' </summary>
    Dim W800ReceiveQueue As Queue
    Dim WithEvents W800_Port As System.IO.Ports.SerialPort
    Dim WithEvents W800Winsock As System.Net.Sockets.TcpClient
    ''' <summary>
    ''' Counts W800ConnectTimer elapses since the last OpenW800Port call.
    ''' </summary>
    Dim gConnectCountW800 As Short = 0
    Dim bW800PortNotification As Boolean = False
    Dim Retry As Short = 0
    ''' <summary>
    ''' House code, unit code and state of the last event raised, compared with the next event while
    ''' the debounce window is open.
    ''' </summary>
    Dim gLastCommand As String = ""
    Dim gLastUnitCode As String = ""
    Dim oStream As NetworkStream = Nothing
    ''' <summary>
    ''' Receive buffer reused by every BeginRead; an upper bound of 1024 gives 1025 bytes.
    ''' </summary>
    Dim bBytes(1024) As Byte
    ''' <summary>
    ''' Port kept so the read and timer callbacks can reconnect.
    ''' </summary>
    Dim sW800Port As String


    Public Function InitW800CommPort(ByVal strPort As String) As Boolean
        Try

            bW800PortNotification = False

            Dim OpenPortStatus As Short = 0
            ' With Retry at 10 or more no attempt is made and OpenPortStatus stays 0, so False is
            ' returned.
            If Retry < 10 Then
                ' Each failure is logged, closes the port and adds one, so the loop ends after two
                ' failures (0 → 1 → 2). Success sets 3, which ends the loop and is the only value
                ' that returns True.
                Do While OpenPortStatus < 2

                    If OpenW800Port(strPort) Then
                        If bW800PortNotification = False Then
                            hsWritelogNoBlink("dalraTo", "W800 " & "Comm Port " & strPort & " Opened")
                            bW800PortNotification = True
                        End If
                        OpenPortStatus = 3
                        Retry = 0
                    Else
                        hsWritelog("dalraTo", "Error Opening W800 Comm Port number  " & strPort)
                        CloseW800Port()
                        OpenPortStatus += 1
                    End If

                Loop
            End If


            Return OpenPortStatus = 3
        Catch e As Exception
            hsWritelogEx("dalraTo", " InitW800CommPort", e.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Drops the timer references, then closes both transports; each helper does nothing when its
    ''' object is Nothing, so both are called whichever transport was opened.
    ''' </summary>
    Public Sub ShutdownW800()

        W800ConnectTimer = Nothing
        DebounceTimer = Nothing
        RFTimeoutTimer = Nothing

        ShutdownW800_Port()
        ShutdownW800_Socket()
    End Sub

    ''' <summary>
    ''' Resets the reconnect count and creates the queue and both timers on first use, stopped until
    ''' data arrives. It then opens TCP when gW800IP is set and the serial port otherwise, and sPort
    ''' is used as the TCP port number or as the COM suffix.
    ''' </summary>
    Public Function OpenW800Port(ByVal sPort As String) As Boolean
        Try
            gConnectCountW800 = 0
            OpenW800Port = False
            If W800ReceiveQueue Is Nothing Then
                W800ReceiveQueue = New Queue
                DebounceTimer = New System.Timers.Timer
                DebounceTimer.Stop()
                RFTimeoutTimer = New System.Timers.Timer
                RFTimeoutTimer.Stop()
            End If

            If GlobalData.gW800IP <> "" Then
                OpenW800Port = OpenW800_Socket(sPort)
            Else
                OpenW800Port = OpenW800_Port(sPort)
            End If

        Catch e As Exception
            hsWritelogEx("dalraTo Debug", "OpenW800Port", e.Message)
            OpenW800Port = False
        End Try

    End Function

    ''' <summary>
    ''' Chooses the transport by the same gW800IP test as OpenW800Port; any exception from closing
    ''' is ignored.
    ''' </summary>
    Public Sub CloseW800Port()
        Try
            If GlobalData.gW800IP <> "" Then
                CloseW800_Socket()
            Else
                CloseW800_Port()
            End If

        Catch e As Exception

        End Try

    End Sub

    ''' <summary>
    ''' jStatus 2 means bData holds received bytes; 3 is accepted with no action, and any other
    ''' value is only logged. Frames are four bytes: data, its complement, unit code, its
    ''' complement.
    ''' </summary>
    Public Sub ProcessW800Data(ByVal bData() As Byte, ByVal jStatus As Short)
        Dim Code() As Byte
        Dim sUnitCode As String
        Dim bUnitCode1 As Byte, bUnitCode2 As Byte
        Dim bData1 As Byte, bData2 As Byte
        Dim sEvent As String
        Dim sState As String
        Dim sHouseCode As String
        Dim bThisEnabled As Boolean
        Dim Data1 As Short

        Dim W800RawString As String
        Dim bByte As Byte

        Try

            sEvent = ""

            W800RawString = ToHexBytes(bData)

            If RTData.rtbDebugLog = True Then hsWritelog("dalraTo Debug", "W800 Raw Data Received: " & W800RawString)

            Select Case jStatus
                Case 2

                    'save the incoming X10 RAW data to a unique incoming queue
                    With RFTimeoutTimer

                        .Stop()  ' Make sure it's disabled.
                        .Interval = 2000
                        .Start()

                    End With

                    SyncLock W800ReceiveQueue.SyncRoot

                        For Each bByte In bData
                            W800ReceiveQueue.Enqueue(bByte)
                        Next
                        ' A frame needs four bytes, so fewer stay queued for the next batch. Each
                        ' pass removes at least one byte, so the loop ends.
                        Do While W800ReceiveQueue.Count > 3

                            ' Snapshot of the whole queue; only its first four entries are read,
                            ' and the queue itself changes only through Dequeue.
                            ReDim Code(CInt(W800ReceiveQueue.Count) - 1)
                            W800ReceiveQueue.CopyTo(Code, 0)

                            bUnitCode1 = Code(2)
                            bUnitCode2 = Code(3)

                            ' Verify that UnitCode byte and its complement are correct
                            If (bUnitCode1 Xor bUnitCode2) <> 255 Then
                                ' When bytes 2 and 3 are not complements, e.g. 0x30 and 0xCE (XOR
                                ' 0xFE), only one byte is dropped. The next pass then tests the
                                ' frame starting one byte later, which resynchronises after a lost
                                ' byte.
                                W800RawString = W800RawString & " | Discarding " & ToHex(Code(1))
                                'Discard first byte and loop
                                W800ReceiveQueue.Dequeue()
                            Else
                                ' The data is correct, let's process it

                                bData1 = Code(0)
                                bData2 = Code(1)
                                ' All four frame bytes leave the queue before the data check, so a
                                ' bad data pair costs the whole frame rather than one byte.
                                W800ReceiveQueue.Dequeue() ' unit code 1
                                W800ReceiveQueue.Dequeue() ' unit code 2
                                W800ReceiveQueue.Dequeue() ' data 1
                                W800ReceiveQueue.Dequeue() ' data 2


                                ' A data pair whose XOR is 15, e.g. 0x5A and 0x55, is skipped
                                ' together with the four bytes after it, and no event is raised.
                                If (bData1 Xor bData2) = 15 Then ' this is either a security sensor or something else. ignore
                                    W800RawString = W800RawString & " | Security=Ignore"
                                    W800ReceiveQueue.Dequeue() ' next byte 1
                                    W800ReceiveQueue.Dequeue() ' next byte 2
                                    W800ReceiveQueue.Dequeue() ' next byte 1
                                    W800ReceiveQueue.Dequeue() ' next byte 2
                                Else
                                    If (bData1 Xor bData2) <> 255 Then
                                        W800RawString = W800RawString & " | Discarding " & ToHex(bData1)
                                        'The frame's four bytes are already dequeued; loop to the next frame
                                    Else
                                        ' The parity is correct, let's process it

                                        sHouseCode = RTData.rtsArrHC((bData1 \ 16) And 15)
                                        ' The house index is the data byte's high nibble, e.g.
                                        ' 0x64 → 6. And binds tighter than Or, so the unit index
                                        ' joins data bit 0x04 with unit-code bits 0x58; all are
                                        ' multiples of 4, so /4 is exact. Data 0x64 with unit code
                                        ' 0x08 gives (4 Or 8)/4 = 3, and the range is 0 to 23.
                                        sUnitCode = RTData.rtsArrUC(CShort((bData1 And 4 Or bUnitCode1 And 88) / 4))
                                        ' Unit codes 0x11, 0x19, 0x09 and 0x01 are only logged;
                                        ' they neither raise an event nor touch the debounce
                                        ' window.
                                        If bUnitCode1 = 17 Then ' 0x11  ' got on data
                                            W800RawString = W800RawString & " | " & sEvent & "=Ignore"


                                        ElseIf bUnitCode1 = 25 Then ' 0x19  ' got off data
                                            W800RawString = W800RawString & " | " & sEvent & "=Ignore"

                                        ElseIf bUnitCode1 = 9 Then '0x9 ' got Preset Dim data value 1
                                            W800RawString = W800RawString & " | " & sEvent & "=Ignore"

                                        ElseIf bUnitCode1 = 1 Then '0x1 ' got preset dim data value 2
                                            W800RawString = W800RawString & " | " & sEvent & "=Ignore"
                                        Else

                                            ' Any other unit code is an on/off command: bit 0x20
                                            ' set gives OFF with Data1 3, and clear gives ON with
                                            ' Data1 2. For example, 0x28 → OFF and 0x08 → ON.
                                            If (bUnitCode1 And &H20) <> 0 Then ' turn off
                                                Data1 = 3
                                                sState = "OFF"
                                            Else
                                                Data1 = 2
                                                sState = "ON"
                                            End If

                                            gLastUnitCode = sUnitCode   'record unitcode for dimming use
                                            ' Enabled is read before the restart, so bThisEnabled
                                            ' tells whether the previous on/off came within
                                            ' rtiDebounceInterval; every on/off, raised or not,
                                            ' restarts the window.
                                            With DebounceTimer
                                                bThisEnabled = .Enabled
                                                .Stop()  '  for a X10 On\Off command
                                                .Interval = RTData.rtiDebounceInterval
                                                .Start()
                                            End With

                                            sEvent = sHouseCode & sUnitCode
                                            ' Raised unless the same house, unit and state repeats
                                            ' inside the window. With a 500 ms interval, two
                                            ' identical ON frames 100 ms apart give one event, and
                                            ' ON then OFF gives two. Because repeats restart the
                                            ' window, a steady stream of identical frames raises
                                            ' only one event.
                                            If Not bThisEnabled Or gLastCommand <> sEvent & sState Then
                                                W800RawString = W800RawString & " | " & sEvent & "=" & sState
                                                gLastCommand = sEvent & sState
                                                If RTData.rtbDebugLog = True Then hsWritelog("dalraTo Debug", "W800 X10 Event " & sUnitCode & sHouseCode & "=" & Data1)
                                                ' HSEvent2 receives the unit code before the house
                                                ' code, the reverse of the order in sEvent.
                                                RTData.oCommAndTimer.HSEvent2(1, sUnitCode, sHouseCode, Data1, "0", "0")
                                            Else
                                                W800RawString = W800RawString & " | Duplicate"

                                            End If

                                        End If
                                    End If
                                End If
                            End If
                        Loop

                    End SyncLock

                Case 3
                Case Else
                    If RTData.rtbDebugLog = True Then hsWritelog("dalraTo Debug", "W800 Comm Event Code=" & Str(Data1))
            End Select

            ' The trace of raw hex plus each decision is echoed once per call, for every status
            ' value.
            EchoText("W800 | " & W800RawString)

        Catch e As Exception
            hsWritelogEx("dalraTo", "ProcessW800Data", e.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Elapsed runs on a pool thread, so it takes the same lock as ProcessW800Data. Stopping after
    ''' the clear makes it fire once per silence rather than every 2 s.
    ''' </summary>
    Private Sub RFTimeoutTimer_Tick(ByVal sender As Object, ByVal eventArgs As EventArgs) Handles RFTimeoutTimer.Elapsed


        SyncLock W800ReceiveQueue.SyncRoot
            W800ReceiveQueue.Clear()

        End SyncLock

        RFTimeoutTimer.Stop()

    End Sub


    ''' <summary>
    ''' The timer auto-resets, so without this Stop it would stay Enabled and keep suppressing
    ''' identical commands indefinitely.
    ''' </summary>
    Private Sub DebounceTimer_Tick(ByVal sender As Object, ByVal eventArgs As EventArgs) Handles DebounceTimer.Elapsed

        DebounceTimer.Stop()

    End Sub

#Region "W800 Port"

    ''' <summary>
    ''' Closes and clears the reference, so the next OpenW800_Port builds a new SerialPort.
    ''' </summary>
    Private Sub ShutdownW800_Port()
        If W800_Port Is Nothing Then Exit Sub
        W800_Port.Close()
        W800_Port = Nothing

    End Sub


    ''' <summary>
    ''' An already open port is reused unchanged. Otherwise it is set to 4800 baud, 8 data bits, no
    ''' parity and one stop bit with DTR and RTS raised, then opened. sPort is only the number, e.g.
    ''' "3" gives COM3, and open errors are logged and give False.
    ''' </summary>
    Private Function OpenW800_Port(ByVal sPort As String) As Boolean
        Try
            Dim bResult As Boolean = False
            If W800_Port Is Nothing Then W800_Port = New System.IO.Ports.SerialPort

            If W800_Port.IsOpen Then
                bResult = True
            Else
                With W800_Port
                    .PortName = "COM" & sPort  ' your port name
                    .BaudRate = 4800 ' your baud rate

                    ' Below are not probably required
                    .Parity = System.IO.Ports.Parity.None
                    .DataBits = 8
                    .StopBits = System.IO.Ports.StopBits.One
                    .DtrEnable = True
                    .RtsEnable = True
                    .Encoding = System.Text.Encoding.UTF8
                    .Handshake = System.IO.Ports.Handshake.None


                    ' DataReceived fires as soon as one byte waits, so a frame may arrive split
                    ' across calls; the queue in ProcessW800Data joins the pieces.
                    .ReceivedBytesThreshold = 1

                    .WriteTimeout = 5000

                    .Open()

                    bResult = .IsOpen

                End With
            End If
            OpenW800_Port = bResult

        Catch e As Exception
            hsWritelogEx("dalraTo", "OpenW800_Port " & sPort, e.Message)
            OpenW800_Port = False
        End Try

    End Function

    Private Sub CloseW800_Port()
        If Not W800_Port Is Nothing Then
            W800_Port.Close()
            W800_Port.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Runs on a SerialPort worker thread; reads exactly the bytes available now and passes them on
    ''' as status 2.
    ''' </summary>
    Private Sub W800_Port_OnComm(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles W800_Port.DataReceived
        Dim iNoOfBytes As Short = W800_Port.BytesToRead
        Dim bData(iNoOfBytes - 1) As Byte
        W800_Port.Read(bData, 0, iNoOfBytes)
        ProcessW800Data(bData, 2)
    End Sub

    ''' <summary>
    ''' Serial errors go to RTData.oCM11AClass.ReceiveX10 as a single 0xFF byte with the SerialError
    ''' type, not to ProcessW800Data.
    ''' </summary>
    Private Sub W800_Port_OnError(ByVal sender As Object, ByVal e As System.IO.Ports.SerialErrorReceivedEventArgs) Handles W800_Port.ErrorReceived
        Dim bData() As Byte = {255}

        RTData.oCM11AClass.ReceiveX10(bData, e.EventType)

    End Sub

#End Region

#Region "W800Socket"

    '=========================================================================================================================

    Private Sub ShutdownW800_Socket()
        ' Unlike CloseW800_Socket, this also clears the client and the connect-timer reference, so
        ' the next OpenW800_Socket creates both anew.
        If Not W800Winsock Is Nothing Then
            W800Winsock.Close()
            W800Winsock = Nothing
            W800ConnectTimer = Nothing
        End If

        If oStream Is Nothing Then Exit Sub
        oStream.Close()
        oStream = Nothing

    End Sub

    Private Function W800SocketIsOpen() As Boolean
        W800SocketIsOpen = W800Winsock.Connected
    End Function

    ''' <summary>
    ''' Waits up to about 2 s, polling every 100 ms. ConnectWorker stops the timer when the connect
    ''' attempt completes either way, which ends the loop; the first poll is always made, since the
    ''' connect may complete before the loop starts. Without a connection the function returns False.
    ''' </summary>
    Public Function OpenW800_Socket(ByVal sPort As String) As Boolean
        Try
            sW800Port = sPort

            ' On first use, or after ShutdownW800_Socket, both the timer and the client are
            ' created.
            If W800ConnectTimer Is Nothing Then

                W800ConnectTimer = New System.Timers.Timer
                W800Winsock = New System.Net.Sockets.TcpClient
            ElseIf W800Winsock.Client Is Nothing OrElse Not W800Winsock.Connected Then
                ' A client that is closed or failed to connect cannot connect again, so a new one is made.
                W800Winsock.Close()
                W800Winsock = New System.Net.Sockets.TcpClient
            End If


            With W800Winsock
                If .Connected Then
                    ' Already connected: success is reported only if the read loop's stream
                    ' exists.
                    Return (Not oStream Is Nothing)
                End If

                ' CInt(sPort) is the TCP port, so a non-numeric value throws and the Catch returns
                ' False.
                .BeginConnect(GlobalData.gW800IP, CInt(sPort), New System.AsyncCallback(AddressOf ConnectWorker), W800Winsock)
                W800ConnectTimer.Stop()
                W800ConnectTimer.Interval = 2000
                W800ConnectTimer.Start()
                Do
                    System.Threading.Thread.Sleep(100)
                    If .Connected Then
                        W800ConnectTimer.Stop()
                        ' The read loop starts only once the connection is seen, and from here on
                        ' one BeginRead stays outstanding.
                        oStream = W800Winsock.GetStream()
                        oStream.BeginRead(bBytes, 0, bBytes.Length, New System.AsyncCallback(AddressOf W800ReadWorker), oStream)
                        Return Not oStream Is Nothing
                    End If
                Loop While W800ConnectTimer.Enabled
                oStream = Nothing
                hsWritelog("dalraTo", "Unable to connect to W800 via TCP " & sPort)
            End With
        Catch e As Exception
            hsWritelog("dalraTo Debug", "OpenW800_Socket")
            Return False
        End Try
    End Function

    Private Sub ConnectWorker(ByVal ar As IAsyncResult)
        W800ConnectTimer.Stop()
    End Sub


    ''' <summary>
    ''' Copies exactly c bytes out of the shared buffer before BeginRead reuses it. c = 0 means the
    ''' W800 closed the connection: the socket is dropped and opened again, as CM11AReadWorker does.
    ''' </summary>
    Private Sub W800ReadWorker(ByVal ar As IAsyncResult)
        Try
            Dim ns As NetworkStream = DirectCast(ar.AsyncState, NetworkStream)
            Dim c As Integer = ns.EndRead(ar)
            If c = 0 Then
                ShutdownW800_Socket()
                OpenW800_Socket(sW800Port)
                Exit Sub
            End If
            Dim bytes(c - 1) As Byte
            For i As Integer = 0 To c - 1
                bytes(i) = bBytes(i)
            Next
            ProcessW800Data(bytes, 2)
            ' The next read is issued only after ProcessW800Data returns, so at most one read is
            ' pending and bytes reach the queue in arrival order.
            ns.BeginRead(bBytes, 0, bBytes.Length, New System.AsyncCallback(AddressOf W800ReadWorker), ns)
        Catch e As Exception
            hsWritelogEx("dalraTo", "W800Winsock_W800ReadWorker", e.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Closes the client but keeps the reference; OpenW800_Socket then finds it disconnected and
    ''' replaces it with a new TcpClient.
    ''' </summary>
    Private Sub CloseW800_Socket()
        If Not W800Winsock Is Nothing Then
            W800Winsock.Close()
        End If
        If oStream Is Nothing Then Exit Sub
        oStream.Close()
        oStream = Nothing
    End Sub

    ''' <summary>
    ''' Writes the whole array synchronously; does nothing until a connection's stream exists.
    ''' </summary>
    Private Sub SendW800Socket(ByVal bBytes() As Byte)
        If W800Winsock Is Nothing Or oStream Is Nothing Then Exit Sub
        oStream.Write(bBytes, 0, bBytes.Length)
    End Sub

    ''' <summary>
    ''' Every elapse, including the one that ends the 2 s wait in OpenW800_Socket, adds one to the
    ''' count. While the count is under 6 and the client is disconnected, a new TcpClient makes a
    ''' blocking Connect, so at most five reconnects follow one OpenW800Port. The timer stops on the
    ''' sixth elapse, or on the first elapse after a connection is seen.
    ''' </summary>
    Private Sub W800ConnectTimer_Tick(ByVal sender As Object, ByVal eventArgs As EventArgs) Handles W800ConnectTimer.Elapsed
        gConnectCountW800 = gConnectCountW800 + 1

        With RTData.oCommAndTimer
            If gConnectCountW800 < 6 And Not W800Winsock.Connected() Then
                ' Close; a closed client cannot connect again, so a new one is made
                W800Winsock.Close()
                W800Winsock = New System.Net.Sockets.TcpClient
                ' Reopen 
                W800Winsock.Connect(GlobalData.gW800IP, CInt(sW800Port))
            Else
                W800ConnectTimer.Stop()
            End If
        End With

    End Sub
    '=========================================================================================================================
#End Region

End Class
