' Drives one Rain8Net link over either a serial port or a TCP socket, as gTCPPortNet says for this
' link's index into the global per-device settings. InitRain8NetCommPort or Rain8NetPortOpen must
' run before the first send, because OpenRain8NetPort creates the receive queue and the flow
' timer. Rain8NetSendData waits for the flow timer, writes the bytes, and restarts the timer.
' Replies arrive on the serial DataReceived event or on the socket's chained BeginRead callback,
' and both feed ProcessCommData. ProcessCommData buffers bytes in NetReceiveQueue and scans for
' three-byte replies. It matches each reply with gLastRain8NetSend to set gCommandAcknowledged and
' passes the last reply to RTData.oRain8Class.
Option Strict Off
Option Explicit On

Imports System.IO.Ports
Imports System.Net.Sockets
Imports System
Imports System.Timers

Public Class Rain8Net

    ''' <summary>
    ''' Created in OpenRain8NetPort. Its Elapsed handler only stops it, so Enabled stays True for
    ''' one interval after each send or reply, and Rain8NetSendData polls that flag.
    ''' </summary>
    Private WithEvents Rain8FlowTimer As Timers.Timer 'This timer keeps net command transmissions synchronized because if two commands issued in rapid succession 1st command often ignored

    Private WithEvents Rain8NetWinsock As System.Net.Sockets.TcpClient
    Private WithEvents Net_Port As SerialPort
    ''' <summary>
    ''' Raw received bytes are held between reads, so a reply split across two reads is completed on
    ''' a later call. The queue is created once in OpenRain8NetPort and locked on its SyncRoot,
    ''' because serial events and socket callbacks run on other threads.
    ''' </summary>
    Private NetReceiveQueue As Queue

    Private gConnectCountNet As Short 'Count number of failed commands. After (5) reinit port 
    Private iIndex As Short
    Private bTCPPortNet As Boolean
    ''' <summary>
    ''' Host and port text split out of the "IP:Port" string in OpenRain8Net_Socket.
    ''' </summary>
    Private sRain8IP As String
    Private sRain8Port As String
    Private oNetStream As NetworkStream = Nothing
    ''' <summary>
    ''' Receive buffer for the socket's BeginRead; an upper bound of 1024 gives 1025 bytes.
    ''' NetReadWorker copies each read out of it before posting the next read.
    ''' </summary>
    Private bBytes(1024) As Byte
    Private bSocketPortOpen As Boolean = False
    ''' <summary>
    ''' Set while a power-cycle reset runs in OpenRain8Net_Socket. Other calls into that method wait
    ''' in one-second sleeps until it clears.
    ''' </summary>
    Private bResetting As Boolean = False

    'Fix for UNR ==============
    Private Const NET_INPUT_MODE As Byte = 80           'P
    Private Const NET_INPUT_COUNTER As Byte = 224
    Private Const NET_INPUT_SWITCH As Byte = 239
    Private Const NET_INPUT_CLEAR As Byte = 231
    '===========================

    'XP Timer 25ms
    Private Const NET_TIMER_ADDRESS As Byte = 0         'Timer Number
    Private Const NET_TIMER_ENABLE As Byte = 6          'close contacts (turn on timer)
    Private Const NET_TIMER_VALUE As Byte = 25          '25ms value


    ''' <summary>
    ''' Index picks this link's entries in the global per-device arrays, such as gRain8IP,
    ''' gRain8Port, gTCPPortNet and gRain8NetDelay. gLastRain8NetSend is global, not a field, and is
    ''' cleared so that no earlier command is matched against replies.
    ''' </summary>
    Public Sub New(ByVal Index As Short)

        iIndex = Index
        gLastRain8NetSend = Nothing

    End Sub


    ''' <summary>
    ''' Closes both transports whatever the configured mode. Each helper skips a Nothing object and
    ''' clears its reference.
    ''' </summary>
    Public Sub ShutdownIO()
        Shutdown_Port()
        Shutdown_Socket()
    End Sub

    ''' <summary>
    ''' Counts failed connect rounds. OpenRain8Net_Socket adds one for each round of two failed
    ''' attempts, and NetConnectWorker resets it to zero once a connection succeeds.
    ''' </summary>
    Public Property ConnectCountNet() As Short
        Get
            Return gConnectCountNet
        End Get
        Set(ByVal Value As Short)
            gConnectCountNet = Value
        End Set
    End Property

    Function InitRain8NetCommPort() As Boolean
        'DESCRIPTION:   Open serial port to net port
        'PARAMETERS:
        'RETURNS:       False if fail

        Dim i As Integer
        Dim Index As Short
        Dim bp As Boolean

        Try
            i = 20
            Index = 0
            i = 30
            ' Makes at most two open attempts, and Index = 3 is the success marker that ends the
            ' loop. Example: the first try fails (no log, port closed, Index 1), the second
            ' succeeds, Index becomes 3 and the result is True. Two failures leave Index at 2 and
            ' return False.
            While Index < 2
                i = 40
                If (OpenRain8NetPort()) Then
                    i = 50
                    'Gets here if the port was opened
                    hsWritelogNoBlink("dalraTo", "Rain8Net Comm Port " & gRain8IP(iIndex) & " " & gRain8Port(iIndex) & " Opened")
                    i = 60
                    Index = 3
                    i = 70

                Else
                    i = 80
                    ' The error is logged only on the second failure, so a single failed try
                    ' leaves no error entry.
                    If Index = 1 Then
                        i = 90
                        hsWritelog("dalraTo", "Error Opening Rain8Net Comm Port number  " & gRain8IP(iIndex) & " " & gRain8Port(iIndex))
                        i = 100
                    End If
                    'Gets here if the port could not be opened
                    i = 110
                    ' The failed transport is closed before the retry; for TCP this also drops the
                    ' TcpClient reference.
                    CloseRain8NetPort()
                    i = 120
                    Index = CShort(Index + 1)
                    i = 130
                End If
                i = 140
            End While
            i = 150
            ' Reads as bp = (Index = 3), a comparison assigned to bp rather than a chained
            ' assignment.
            bp = Index = 3

        Catch ex As Exception
            i = 170
            hsWritelogEx("dalraTo", "InitRain8NetCommPort(" & iIndex & ")", ex.Message)
            bp = False
        End Try

        Return bp

    End Function

    Function OpenRain8NetPort() As Boolean
        'DESCRIPTION:   X10 and Rain8, connects computer to X10 or Rain8 via rs232 comm port
        'Return:        True or False

        Dim i As Integer
        Dim bp As Boolean

        Try

            'Create the Port Reply queue
            If NetReceiveQueue Is Nothing Then
                NetReceiveQueue = New Queue
                Rain8FlowTimer = New Timers.Timer
                Rain8FlowTimer.Stop()
                gConnectCountNet = 0
            End If


            i = 30

            ' The socket path receives host and port joined with a colon, and OpenRain8Net_Socket
            ' splits them again.
            If gTCPPortNet(iIndex) = False Then
                bp = OpenRain8Net_Port(gRain8Port(iIndex))
            Else


                bp = OpenRain8Net_Socket(gRain8IP(iIndex) & ":" & gRain8Port(iIndex))
            End If

        Catch ex As Exception
            i = 380
            hsWritelogEx("dalraTo", "OpenRain8NetPort", ex.Message)
            bp = False
        End Try

        Return bp

    End Function

    Function Rain8NetPortIsOpen() As Boolean
        'DESCRIPTION:   X10 and Rain8, connects computer to X10 or Rain8 via rs232 comm port
        'Return:        True or False

        Dim i As Integer
        Dim bp As Boolean

        Try
            i = 20
            ' For any gRain8Driver value other than 0, the link is reported open without checking
            ' either transport.
            If gRain8Driver(iIndex) = 0 Then

                i = 30
                If gTCPPortNet(iIndex) = False Then
                    bp = Rain8NetPortIsOpen_Port()
                Else
                    bp = Rain8NetPortIsOpen_Socket()
                End If
            Else
                i = 90
                bp = True
            End If

        Catch ex As Exception
            i = 120
            hsWritelogEx("dalraTo", "Rain8NetPortIsOpen", ex.Message)
            bp = False
        End Try

        Return bp

    End Function

    Function Rain8NetPortOpen() As Boolean
        'DESCRIPTION:       If port is open, return true else call OpenRain8NetPort to retry the open
        'PARAMATERS:        none
        'RETURNS:           True or false

        Dim i As Integer

        Try
            i = 20
            ' With driver 0 the open is retried. OpenRain8NetPort returns True at once if the
            ' serial port is already open or the socket is already connected with a stream.
            If gRain8Driver(iIndex) = 0 Then
                Return OpenRain8NetPort()
            End If

            Return True

        Catch ex As Exception
            i = 170
            hsWritelogEx("dalraTo", "Rain8NetPortOpen", ex.Message)
            Return False
        End Try

    End Function

    Sub CloseRain8NetPort()
        'DESCRIPTION:   Close X10 and Rain8 Port

        Dim i As Integer

        Try
            i = 20

            i = 30
            ' Any exception from either close is swallowed, so this never fails toward the caller.
            If gTCPPortNet(iIndex) = True Then
                i = 40
                CloseRain8Net_Socket()
                i = 50
            Else
                i = 60
                CloseRain8Net_Port()
                i = 70
            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' The bBytes parameter hides the class field of the same name, so only the caller's bytes are
    ''' written. Requires OpenRain8NetPort to have run, since Rain8FlowTimer is created there.
    ''' </summary>
    Public Sub Rain8NetSendData(ByVal bBytes() As Byte)


        '   I need to stop here until last Rain8NetSend has completed. Some commands like Hold Off can 
        'be 3 seconds and sometimes you can get more than 2 rain8net commands piled into the steam and 
        'then whole thing slows down. This has caused net port latency of over 30 seconds and date rollover.
        'rain8net connect and disconnect's in the same mili-second before the port has completly closed
        'and reopened.
        While Rain8FlowTimer.Enabled
            ' Polling in 100 ms steps blocks the calling thread until Rain8NetTimer_Tick stops the
            ' timer.
            System.Threading.Thread.Sleep(100)
        End While


        ' An exception from the socket write is not caught on that path, so it reaches the caller
        ' and the timer below is not started. The serial path logs its errors and continues.
        If gTCPPortNet(iIndex) = True Then
            Rain8NetSendData_Socket(bBytes)
        Else
            Rain8NetSendData_Port(bBytes)
        End If

        With Rain8FlowTimer
            ' Half of gRain8NetDelay spaces the sends. With a delay of 400 the interval is 200 ms,
            ' so the next send waits at least 200 ms, longer if an incoming reply restarts the
            ' count.
            .Interval = CDbl(gRain8NetDelay(iIndex) / 2)
            .Start()
        End With


    End Sub

    ''' <summary>
    ''' Discards any partial reply still buffered, so the next scan starts from newly received
    ''' bytes.
    ''' </summary>
    Sub ClearReceiveBuffer()
        'DESCRIPTION:   Clear receive buffer

        NetReceiveQueue.Clear()

    End Sub

    ''' <summary>
    ''' Both transport readers pass iStatus 2 for plain data, and codes 3 to 6 fall through the same
    ''' way. Other codes are treated as communication events: 1001 discards the buffer, and 1004 is
    ''' counted in comm-test mode.
    ''' </summary>
    Public Sub ProcessCommData(ByVal bData() As Byte, ByVal iStatus As Short)

        Dim i As Integer
        Dim b As Byte
        Dim bRespond(2) As Byte
        Dim sHex As String
        Dim iUnit As Byte
        Dim iU9Add As Short
        Dim sKey As String

        Try


            ' Setting Interval on a running System.Timers.Timer restarts its count. Each incoming
            ' reply therefore also holds off the next send for half of gRain8NetDelay.
            With Rain8FlowTimer
                .Interval = CDbl(gRain8NetDelay(iIndex) / 2)
                .Start()
            End With
            i = 40

            sHex = ToHexBytes(bData)


            i = 70

            If (RTData.rtbDebugLog) Then
                i = 80
                hsWritelog("dalraTo Debug", "Rain8Net Response Back " & CStr(iStatus) & " :" & sHex)
                i = 90
            End If


            i = 110
            Select Case iStatus

                Case 2
                    i = 120
                Case 3, 4, 5, 6
                    'Need to read bytes until no more data waiting to aviod the serial interface overun error
                    'if the reply is slow
                    i = 130
                Case Else
                    i = 140
                    If (RTData.rtbDebugLog) Then
                        i = 150
                        hsWritelog("dalraTo Debug", "Rain8 Comm Event Code=" & Str(iStatus))
                        i = 160
                    End If
                    i = 170
                    If (RTData.rtbRain8NetCommTest) Then
                        i = 180
                        ' In comm-test mode the event is credited to addresses 1 to 8 of the unit
                        ' named in byte 1 of the last command. 1001 calls
                        ' IncrementCommTestResult(4), 1004 calls IncrementCommTestResult(3), and
                        ' other codes add nothing; bData is then not queued.
                        iUnit = gLastRain8NetSend(1)
                        i = 190
                        For iU9Add = 1 To 8
                            i = 200
                            ' Module type, unit and address are joined with colons, so unit 3 and
                            ' address 5 give a key ending ":3:5".
                            sKey = RTData.rtsModuleType(0) & ":" & CStr(iUnit) & ":" & CStr(iU9Add)
                            i = 210
                            If (Rain8UnitDictionary.ContainsKey(sKey)) Then
                                i = 220
                                If (iStatus = 1001) Then
                                    i = 230

                                    Rain8UnitDictionary.Item(sKey).IncrementCommTestResult(4)
                                    i = 240
                                ElseIf (iStatus = 1004) Then
                                    i = 250
                                    Rain8UnitDictionary.Item(sKey).IncrementCommTestResult(3)
                                    i = 260
                                End If
                                i = 270
                            End If
                            i = 280
                        Next
                        i = 290
                        Exit Sub
                    End If
                    i = 310
            End Select


            ' Bytes are appended under the queue lock, because reads arrive on event and callback
            ' threads while a scan may be running.
            SyncLock NetReceiveQueue.SyncRoot
                For Each b In bData
                    NetReceiveQueue.Enqueue(b)
                Next
            End SyncLock

            i = 330


            ' Outside comm-test mode, a 1001 event still queues bData first. It then drops the
            ' whole queue, including any partial reply from earlier reads, and only the first byte
            ' is logged.
            If iStatus = 1001 Then
                'Having a problem with the serial port receiving garbage on power drops and overflows
                'This code try to suppress the processing of the garbage
                If NetReceiveQueue.Count > 0 Then
                    i = 340
                    EchoText("NET IN | Discarded due to Break (1001) Response " & ToHexByte(CByte(NetReceiveQueue.Peek)))

                    i = 360
                    If (RTData.rtbDebugLog) Then
                        i = 370
                        hsWritelog("dalraTo Debug", "Discarded due to Break (1001) Response " & ToHexByte(CByte(NetReceiveQueue.Peek)))
                        i = 380
                    End If
                    NetReceiveQueue.Clear()
                    i = 400
                End If
                i = 410
            Else

                SyncLock NetReceiveQueue.SyncRoot

                    'This routine loops through the bytes in the queue to find a command
                    'sometimes there is garbage in the front of the response.

                    bRespond(0) = &HA5
                    i = 420
                    ' &HA5 in bRespond(0) marks that no reply has been framed yet. The loop runs
                    ' while at least three bytes remain, and fewer are left queued for the next
                    ' call. Example: a queue of 00 40 12 34 55 drops 00, frames 40 12 34 and
                    ' leaves 55 waiting.
                    While NetReceiveQueue.Count > 2

                        b = CByte(NetReceiveQueue.Dequeue)

                        i = 430
                        ' A header byte takes the next two bytes as its reply. Any other byte is
                        ' discarded alone, which skips leading garbage one byte at a time.
                        If b = &H40 Or b = &H50 Then ' expected ack to send command from interface
                            ' When one scan frames several replies, only the last survives; the
                            ' earlier ones are logged as discarded.
                            If bRespond(0) <> &HA5 Then

                                EchoText("NET IN | Discarded Earlier Response " & ToHexBytes(bRespond))

                            End If
                            i = 440
                            bRespond(0) = b
                            bRespond(1) = CByte(NetReceiveQueue.Dequeue)
                            bRespond(2) = CByte(NetReceiveQueue.Dequeue)

                            If gLastRain8NetSend Is Nothing = False Then
                                ' If the last command's byte 2 is &HF0 or its byte 0 is &H50, any
                                ' framed reply counts as the acknowledgement. Otherwise the reply
                                ' must echo all three bytes: after sending 40 05 11, a reply of 40
                                ' 05 11 acknowledges it, while 40 05 12 is only logged in debug
                                ' mode.
                                If (gLastRain8NetSend(2) = &HF0) Or gLastRain8NetSend(0) = &H50 Then
                                    ' Some Rain8Net commands, have a different ACK ( $50 ). No need to check data, since
                                    ' it is always the same. In addition, the unit doesn't return the ack as entered ( if A8 A9 AE or AF )
                                    i = 460
                                    gCommandAcknowledged = True
                                ElseIf gLastRain8NetSend(0) = bRespond(0) And gLastRain8NetSend(1) = bRespond(1) And gLastRain8NetSend(2) = bRespond(2) Then
                                    gCommandAcknowledged = True
                                Else
                                    i = 361
                                    If (RTData.rtbDebugLog) Then
                                        i = 371
                                        hsWritelog("dalraTo Debug", "Response is not associated with last command " & ToHexBytes(gLastRain8NetSend) & ", Received=" & ToHexBytes(bRespond))
                                        i = 381
                                    End If
                                End If

                            Else
                                ' Although logged as discarded, this reply stays in bRespond and
                                ' is still handed on below unless a later reply replaces it.
                                EchoText("NET IN | Discarded Non-Requested Response " & ToHexBytes(bRespond))

                            End If
                            i = 490
                        Else
                            EchoText("NET IN | Discarded Response " & ToHexByte(b))
                            i = 520
                        End If
                        i = 530
                    End While

                    ' The last framed reply is passed to ProcessRain8Response with this link's
                    ' index, whether or not it was acknowledged. A scan that framed nothing passes
                    ' nothing.
                    If bRespond(0) <> &HA5 Then
                        i = 480
                        RTData.oRain8Class.ProcessRain8Response(iIndex, bRespond)

                    End If

                End SyncLock
                i = 540


            End If

        Catch ex As Exception
            i = 560
            hsWritelogEx("dalraTo", "ProcessCommData", ex.Message)
        End Try


    End Sub

#Region "NetPort"

    Private Sub Shutdown_Port()

        If Net_Port Is Nothing = False Then

            ' Unlike CloseRain8Net_Port, this clears the reference, so a later open creates a new
            ' SerialPort.
            Net_Port.Close()
            Net_Port.Dispose()
            Net_Port = Nothing
        End If

    End Sub

    Private Function OpenRain8Net_Port(ByVal sPort As String) As Boolean
        'DESCRIPTION:       Open Net Port
        'PARAMETERS:        sPort is the comm port number
        'RETURNS:           True or False

        Dim bOpen As Boolean

        Try

            bOpen = False

            ' An already open port is reused as it is; the settings below apply only when it is
            ' closed.
            If Net_Port Is Nothing = True Then
                Net_Port = New SerialPort()
            End If
            If Net_Port.IsOpen = True Then
                bOpen = True
            Else

                'Connect computer to Rain8Net via RS232 Port
                With Net_Port
                    ' sPort holds only the number, so "3" opens COM3. The link runs at 4800 baud
                    ' with 8 data bits, no parity, one stop bit and no handshake. A receive
                    ' threshold of 1 raises DataReceived as soon as any byte arrives, and writes
                    ' give up after 5 seconds.
                    .PortName = "COM" & sPort
                    .BaudRate = 4800
                    .Parity = Parity.None
                    .DataBits = 8
                    .StopBits = StopBits.One
                    .DtrEnable = True
                    .RtsEnable = True
                    .Encoding = System.Text.Encoding.UTF8

                    .Handshake = Handshake.None
                    .ReceivedBytesThreshold = 1
                    .WriteTimeout = 5000

                    .Open()

                    bOpen = .IsOpen
                End With

            End If

            Return bOpen

        Catch ex As Exception
            hsWritelogEx("dalraTo", "OpenRain8Net_Port " & sPort, ex.Message)

            Return False
        End Try

    End Function

    Private Function Rain8NetPortIsOpen_Port() As Boolean
        'DESCRIPTION:      Return Port Open Status
        'RETURNS:           True or False

        If Net_Port Is Nothing Then
            Return False
        End If

        Return Net_Port.IsOpen
    End Function

    Sub CloseRain8Net_Port()
        'DESCRIPTION:       Close Port Object
        'RETURNS:           nothing

        Dim i As Integer

        Try

            ' The reference is kept after Close and Dispose; Shutdown_Port is the path that clears
            ' it. Errors here are swallowed.
            If Net_Port Is Nothing = False Then
                i = 60
                Net_Port.Close()
                Net_Port.Dispose()
            End If

        Catch ex As Exception

        End Try

    End Sub

    Private Sub Rain8NetSendData_Port(ByVal bBytes() As Byte)

        Dim i As Integer = 0

        Try
            i = 20
            ' Write errors, including a timeout once the 5-second WriteTimeout passes, are logged
            ' and swallowed, so the caller still starts the flow timer.
            Net_Port.Write(bBytes, 0, bBytes.Length)

        Catch ex As Exception

            hsWritelogEx("dalraTo", "Rain8NetSendData_Port", ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread. It reads everything buffered at that moment into an array of
    ''' exactly that size and passes it on as status 2, returning early when nothing is waiting.
    ''' </summary>
    Private Sub Net_Port_OnComm(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles Net_Port.DataReceived
        'DESCRIPTION:   Port Events received here

        Dim bytesLeft As Integer
        Dim arByte() As Byte
        Dim i As Integer


        Try

            bytesLeft = Net_Port.BytesToRead
            If bytesLeft < 1 Then
                Return
            End If


            ReDim arByte(bytesLeft - 1)

            Net_Port.Read(arByte, 0, bytesLeft)

            'Successfully processed data is purged from queue in processcommdata sub
            i = 90
            ProcessCommData(arByte, 2)

            Return
        Catch ex As Exception

            i = 60
            hsWritelogEx("dalraTo", "Rain8 onCommERROR", ex.Message)

        End Try


    End Sub

#End Region

#Region "TCP"

    Private Sub Shutdown_Socket()

        ' Clears both client and stream, so Rain8NetPortIsOpen_Socket reports closed afterwards.
        If Not Rain8NetWinsock Is Nothing Then

            Rain8NetWinsock.Close()
            Rain8NetWinsock = Nothing

        End If

        If Not oNetStream Is Nothing Then

            oNetStream.Close()
            oNetStream = Nothing
        End If

    End Sub

    Public Function OpenRain8Net_Socket(ByVal sPort As String) As Boolean
        'PARAMETERS:        sPort is IP:Port
        'RETURNS:           True or False 

        Dim iCount As Integer

        Dim bError As Boolean
        Dim bConnected As Boolean
        Dim i As Short

        Dim iIndexStart As Integer
        Dim iResetCount As Short

        Try
            ' The string is split at its first colon. For "host:4000", InStr gives 5, so the host
            ' is the first 4 characters and the port is everything after the colon. A string with
            ' no colon makes Substring throw, and the outer catch returns False.
            iIndexStart = InStr(sPort, ":")

            sRain8IP = sPort.Substring(0, iIndexStart - 1)
            sRain8Port = sPort.Substring(iIndexStart)

            bConnected = False
            ' Allows up to two rounds of two connect attempts, so at most four BeginConnect calls,
            ' with a device reset possible after each failed round.
            iResetCount = 2
            While iResetCount > 0
                ' Waits while another call is power-cycling the device.
                While bResetting = True
                    System.Threading.Thread.Sleep(1000)
                End While

                i = 2
                While i > 0
                    If Rain8NetWinsock Is Nothing Then
                        Rain8NetWinsock = New System.Net.Sockets.TcpClient
                    End If
                    If Rain8NetWinsock.Client Is Nothing Then
                        Rain8NetWinsock = New System.Net.Sockets.TcpClient
                    End If


                    ' Already connected: success depends only on whether a stream was obtained
                    ' earlier, and no new connect is made.
                    If Rain8NetWinsock.Connected Then
                        bConnected = Not oNetStream Is Nothing
                        Return bConnected
                    End If

                    bError = False

                    Try

                        If (RTData.rtbDebugLog) Then
                            hsWritelog("dalraTo Debug", "OpenRain8Net BeginConnect " & sPort)
                        End If
                        ' The connect is asynchronous. NetConnectWorker runs when it completes,
                        ' while this thread polls Connected below.
                        Rain8NetWinsock.BeginConnect(sRain8IP, CInt(sRain8Port), AddressOf Me.NetConnectWorker, Rain8NetWinsock)

                    Catch ex As Exception
                        If (RTData.rtbDebugLog) Then
                            hsWritelogEx("dalraTo Debug", "OpenRain8Net_Socket Connect" & sPort, ex.Message)
                        End If
                        bError = True
                    End Try

                    If bError Then

                        ' A zero linger makes Close drop the socket at once. Client and stream are
                        ' then discarded, and one second passes before the next attempt.
                        Dim l As New LingerOption(True, 0) ' Linger for 0 seconds.
                        Rain8NetWinsock.LingerState = l

                        Try
                            Rain8NetWinsock.Close()
                        Catch ex As Exception
                            If (RTData.rtbDebugLog) Then
                                hsWritelogEx("dalraTo Debug", "OpenRain8Net_Socket Close" & sPort, ex.Message)
                            End If
                        End Try

                        Rain8NetWinsock = Nothing
                        Try
                            If Not oNetStream Is Nothing Then
                                oNetStream.Close()
                            End If
                        Catch
                        End Try
                        oNetStream = Nothing
                        System.Threading.Thread.Sleep(1000)

                    Else

                        iCount = 1
                        ' Polls Connected up to five times, 200 ms apart. Example: a connect that
                        ' finishes after 300 ms is seen on the third poll, at 400 ms, which gets
                        ' the stream and starts reading.
                        While iCount <= 5

                            If Rain8NetWinsock.Connected Then
                                oNetStream = Rain8NetWinsock.GetStream()

                                bSocketPortOpen = True

                                ' Reading starts as soon as the stream exists. NetReadWorker
                                ' re-arms itself after every read that returns data.
                                oNetStream.BeginRead(bBytes, 0, bBytes.Length, AddressOf NetReadWorker, oNetStream)
                                bConnected = Not oNetStream Is Nothing
                                Exit While

                            Else

                                System.Threading.Thread.Sleep(200)

                            End If
                            iCount = iCount + 1
                        End While

                        If (RTData.rtbDebugLog) Then
                            hsWritelog("dalraTo Debug", "OpenRain8Net Connected=" & CStr(Rain8NetWinsock.Connected))
                        End If
                    End If

                    i = CShort(i - 1)

                    If (RTData.rtbDebugLog) Then
                        hsWritelog("dalraTo Debug", "OpenRain8Net RetryOpenCount=" & CStr(i) & ", Returned = " & CStr(bConnected))
                    End If
                    If bConnected Then

                        Return bConnected

                    End If
                End While

                ' Reached only after both attempts in a round fail, so the counter grows by one
                ' per failed round.
                gConnectCountNet = CShort(gConnectCountNet + 1)
                ' A configured reset device is switched off, then on after 2 seconds, then the
                ' code waits gRain8ResetDelay seconds; "30" becomes 30000 ms and non-numeric text
                ' becomes 0. The path is xapGlobal when gXapMode is set and the name contains a
                ' dot. In stand-alone mode, numeric names go to oRain8UPBClass and others to
                ' oCM11AClass. Otherwise oHS.ExecX10 is used.
                If gRain8ResetDevice(iIndex) <> "" And bResetting = False Then
                    bResetting = True

                    'Rain8Net Server seems to lockup sometimes. Reset it here
                    If (RTData.rtbDebugLog) Then
                        hsWritelog("dalraTo Debug", "OpenRain8Net Resetting")
                    End If
                    If gXapMode And InStr(gRain8ResetDevice(iIndex), ".") > 0 Then
                        'XAP
                        xapGlobal.SendXapBuffered(gRain8ResetDevice(iIndex), "xapbsc.cmd", "output.state.1", "ID" & Chr(1) & "*" & Chr(0) & "State" & Chr(1) & "OFF", "", "")
                        System.Threading.Thread.Sleep(2000)
                        xapGlobal.SendXapBuffered(gRain8ResetDevice(iIndex), "xapbsc.cmd", "output.state.1", "ID" & Chr(1) & "*" & Chr(0) & "State" & Chr(1) & "ON", "", "")
                        System.Threading.Thread.Sleep(CInt(Val(gRain8ResetDelay(iIndex))) * 1000)
                    ElseIf RTData.rtbParentIsStandAlone Then
                        If IsNumeric(gRain8ResetDevice(iIndex)) Then
                            'UPB
                            If gRain8UPBPort <> "" Then
                                If RTData.oRain8UPBClass Is Nothing = False Then
                                    Dim sTemp As String
                                    sTemp = RTData.oRain8UPBClass.CommandUPB(CShort(gRain8ResetDevice(iIndex)), 0)
                                    RTData.oRain8UPBClass.Rain8UPBSend(sTemp, "", "", "")
                                    System.Threading.Thread.Sleep(2000)
                                    sTemp = RTData.oRain8UPBClass.CommandUPB(CShort(gRain8ResetDevice(iIndex)), 1)
                                    RTData.oRain8UPBClass.Rain8UPBSend(sTemp, "", "", "")
                                    System.Threading.Thread.Sleep(CInt(Val(gRain8ResetDelay(iIndex))) * 1000)
                                End If
                            End If
                        Else
                            'X10
                            If gRain8X10Port <> "" Then
                                If RTData.oCM11AClass Is Nothing = False Then

                                    RTData.oCM11AClass.SendCM11A(gRain8ResetDevice(iIndex), 3, 0, True)
                                    System.Threading.Thread.Sleep(2000)
                                    RTData.oCM11AClass.SendCM11A(gRain8ResetDevice(iIndex), 2, 0, True)
                                    System.Threading.Thread.Sleep(CInt(Val(gRain8ResetDelay(iIndex))) * 1000)

                                End If
                            End If
                        End If
                    Else
                        GlobalData.oHS.ExecX10(gRain8ResetDevice(iIndex), "OFF")
                        System.Threading.Thread.Sleep(2000)
                        GlobalData.oHS.ExecX10(gRain8ResetDevice(iIndex), "ON")
                        System.Threading.Thread.Sleep(CInt(Val(gRain8ResetDelay(iIndex))) * 1000)
                    End If

                End If
                bResetting = False
                iResetCount = CShort(iResetCount - 1)
            End While

            If Not bConnected Then
                If Not Rain8NetWinsock Is Nothing Then Rain8NetWinsock.Close()
            End If

            Return bConnected
        Catch ex As Exception
            hsWritelogEx("dalraTo", "OpenRain8Net_Socket " & sPort, ex.Message)

            Return False

        End Try
    End Function

    ''' <summary>
    ''' Open means a stream was obtained, not that the socket is still connected. A peer that closed
    ''' the connection still reads as open until the stream reference is cleared.
    ''' </summary>
    Private Function Rain8NetPortIsOpen_Socket() As Boolean
        'DESCIPTION:        CHECKS THE OPEN STATUS OF SOCKET
        'RETURNS:           True or False

        If Rain8NetWinsock Is Nothing Then
            Return False
        End If

        Return Not oNetStream Is Nothing

    End Function

    Private Sub CloseRain8Net_Socket()

        If Not Rain8NetWinsock Is Nothing Then

            Rain8NetWinsock.Close()

            If Not oNetStream Is Nothing Then

                oNetStream.Close()
                oNetStream = Nothing
            End If
            ' Once its stream was taken, a closed TcpClient keeps its closed socket as Client, so
            ' it is dropped and the next open makes a new one.
            Rain8NetWinsock = Nothing

        End If

    End Sub

    Private Sub Rain8NetSendData_Socket(ByVal bBytes() As Byte)

        ' With no writable stream the bytes are dropped, the drop is logged only in debug mode,
        ' and the caller still starts the flow timer.
        If oNetStream Is Nothing Then
            If (RTData.rtbDebugLog) Then
                hsWritelog("dalraTo", "Rain8NetSendData_Socket Steam is Nothing")
            End If
        ElseIf oNetStream.CanWrite Then

            oNetStream.Write(bBytes, 0, bBytes.Length)

        Else
            If (RTData.rtbDebugLog) Then
                hsWritelog("dalraTo", "Rain8NetSendData_Socket Steam cannot write")
            End If

        End If

    End Sub

    ''' <summary>
    ''' Completes one socket read and copies the received count out of the shared bBytes buffer,
    ''' since the next BeginRead reuses it. The copy is passed on as status 2.
    ''' </summary>
    Private Sub NetReadWorker(ByVal ar As IAsyncResult)

        Dim iCmdSize As Integer
        Dim stream As NetworkStream
        Dim bData() As Byte
        Dim j As Integer

        Try

            If ar.AsyncState Is Nothing Then
                Return
            End If

            stream = CType(ar.AsyncState, NetworkStream)

            Try

                iCmdSize = stream.EndRead(ar)

                If iCmdSize > 0 Then

                    ReDim bData(iCmdSize - 1)

                    For j = 0 To iCmdSize - 1

                        bData(j) = bBytes(j)

                    Next

                    ProcessCommData(bData, 2)

                End If

                ' A zero-byte read means the peer closed the connection, so no new read is posted
                ' and receiving stops. An exception from EndRead, for example after the stream is
                ' closed, also ends the chain.
                If iCmdSize > 0 Then stream.BeginRead(bBytes, 0, bBytes.Length, AddressOf NetReadWorker, stream)

            Catch ex As Exception
                If (RTData.rtbDebugLog) Then
                    hsWritelogEx("dalraTo Debug", "NetReadWorker", ex.Message)
                End If
            End Try

        Catch ex As Exception
            If (RTData.rtbDebugLog) Then
                hsWritelogEx("dalraTo", "NetReadWorker1", ex.Message)
            End If
        End Try


    End Sub

    'Handle the BeginConnect
    Private Sub NetConnectWorker(ByVal ar As IAsyncResult)
        Dim i As Integer = 10

        Try

            ' Runs when the asynchronous connect finishes, and acts only if the client reports
            ' connected.
            If Rain8NetWinsock Is Nothing = False Then
                If Rain8NetWinsock.Connected Then


                    i = 30
                    ' A count of 5 or more means earlier rounds failed, so the recovery is logged
                    ' before the count is reset.
                    If gConnectCountNet >= 5 Then
                        i = 40
                        hsWritelog("dalraTo", "Rain8Net TCP Connection has been reestablished")
                        i = 60
                    End If

                    i = 70
                    gConnectCountNet = 0


                    i = 80


                    'Do something to wake up the port

                    RTData.oRain8Class.Rain8NetSend(iIndex, Nothing, 22, "") 'send a byte to wakeup the Rain8Net
                End If
            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Stops the timer on its first Elapsed, so each Start gives a single interval during which
    ''' Rain8NetSendData waits.
    ''' </summary>
    Private Sub Rain8NetTimer_Tick(ByVal sender As Object, ByVal eventArgs As EventArgs) Handles Rain8FlowTimer.Elapsed
        'DESCRIPTION:       KEP FAST NET COMMAND PUT QUILT
        'RETURN:            Nothing

        With Rain8FlowTimer
            .Stop()

        End With

    End Sub

#End Region

End Class
