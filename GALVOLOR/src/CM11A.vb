' Drives an X10 powerline interface reached through either a serial port or a TCP socket. It sends
' queued device commands and turns the bytes the interface uploads into device status changes.
' Commands enter the shared GlobalData.CM11ACollection through SendCM11A or SendCM11A_Status, and
' SendX10 sends them from the head of that queue with a byte handshake tracked in each entry's
' State. ReceiveX10Character advances that State on each reply byte, then calls SendCM11A with an
' empty address to push the next step. Four timers bound the exchange: a per-step reply timeout
' that counts retries, a per-command limit, a quiet period after serial traffic, and a watch over
' commands whose status reply is awaited. With the XAP interface option, commands go out as xAP
' messages and no byte handshake is used.
Imports System.Net.Sockets

Class CM11A

    Private iPort As Short
    Private sErr As String
    Private iErr As Integer
    ''' <summary>
    ''' Indexed by letter position (A = 0) to get the high-nibble value of a house code, and by unit
    ''' number minus one, divided by 16, to get the low nibble. Every entry is a multiple of 16, so
    ''' the division always leaves a whole number from 0 to 15.
    ''' </summary>
    Private HouseLookup() As Short
    ''' <summary>
    ''' Single-bit masks for bits 0 to 7. They are tested against the first byte of an uploaded
    ''' buffer to tell address bytes from function bytes.
    ''' </summary>
    Private Mask() As Short
    Private bPortOpened As Boolean
    Private bRing As Boolean
    ''' <summary>
    ''' Bytes still expected in the upload being collected, taken from its length byte. While this
    ''' is above zero, every received byte, &amp;H5A included, goes into x10ReceiveCommandQueue
    ''' until that queue's count reaches this value.
    ''' </summary>
    Private iReceivedCharacterCount As Short
    ''' <summary>
    ''' Inverse of HouseLookup, indexed by a nibble. HouseLookup(0) is 96, 96 / 16 = 6, and
    ''' ReverseLookup(6) is "A", so a received nibble maps back to the letter that produced it; unit
    ''' numbers are recovered as that letter's position plus one.
    ''' </summary>
    Private ReverseLookup() As String
    ''' <summary>
    ''' False only while the checksum the interface should echo for the bytes just sent equals
    ''' &amp;H5A, so ReceiveX10Character can tell that echo from an &amp;H5A poll. SendX10 sets it
    ''' True before each send and recomputes it for the two header sends; it is reset to True as
    ''' each byte arrives.
    ''' </summary>
    Private bNotExpecting5AChecksum As Boolean
    ''' <summary>
    ''' Set once the &amp;HC3 answer to a poll has been sent. The next byte received is then read as
    ''' the length of the upload rather than as a handshake reply.
    ''' </summary>
    Private bInReceiveFromCM11AMode As Boolean
    ''' <summary>
    ''' Address bytes gathered from uploads. They are kept across uploads until a function byte
    ''' arrives, then applied to that function and replaced by an empty list.
    ''' </summary>
    Private x10AddressCollection As List(Of Byte)
    Private gLastCommandedUnit As Short
    Private gLastReceiveStatusCount As Short
    Private oCM11AStream As NetworkStream = Nothing
    ''' <summary>
    ''' Receive buffer for the socket read loop, 1025 bytes because VB array bounds are inclusive.
    ''' CM11AReadWorker copies each read out of it before the next BeginRead reuses it.
    ''' </summary>
    Private bBytes(1024) As Byte
    ''' <summary>
    ''' Host and port split out of the "host:port" string by OpenX10Socket. They are kept so later
    ''' sends and reconnects can rebuild that string.
    ''' </summary>
    Private sCM11APort As String
    Private sCM11AIP As String

    Private WithEvents X10_Port As IO.Ports.SerialPort
    ''' <summary>
    ''' Reply timeout for a single handshake step, restarted at X10_TIMEOUT with every byte sent; on
    ''' expiry the head command gets a retry. Its Enabled flag is also the "reply awaited" test in
    ''' CM11AQueue and CM11AStatusTimer_Tick. These Timers.Timer handlers run on thread-pool threads
    ''' alongside the serial and socket callbacks.
    ''' </summary>
    Private WithEvents CM11ATimer As Timers.Timer
    ''' <summary>
    ''' Five-second limit started when a command's address header goes out. On expiry SendNextCM11A
    ''' hands the head to SendX10 again, which sends the next step for states 0, 2, 4 and 6 and
    ''' drops the command through X10Error in the other states.
    ''' </summary>
    Private WithEvents X10Command_Timer As Timers.Timer
    ''' <summary>
    ''' Restarted for one second on every serial receive. While it runs, SendX10 starts no new
    ''' command; its expiry sends the head if X10Command_Timer is not running. The socket read path
    ''' never restarts it.
    ''' </summary>
    Private WithEvents Powerline_Dead_Time_Timer As Timers.Timer
    ''' <summary>
    ''' Fires every 2.2 seconds while CM11AStatusResponseCollection has entries, looking for status
    ''' replies that are more than 15 seconds overdue.
    ''' </summary>
    Private WithEvents CM11AStatusTimer As Timers.Timer
    ''' <summary>
    ''' TCP transport, connected asynchronously by OpenX10Socket and read through oCM11AStream.
    ''' </summary>
    Private WithEvents Rain8X10Winsock As Net.Sockets.TcpClient

    ''' <summary>
    ''' Raw received bytes, fed one at a time to ReceiveX10Character by ReceiveX10.
    ''' </summary>
    Private X10ReceiveQueue As Queue
    ''' <summary>
    ''' Bytes of the upload being collected after a poll, emptied by ProcessReceivedX10Command.
    ''' </summary>
    Private x10ReceiveCommandQueue As Queue

    ''' <summary>
    ''' Milliseconds allowed for each handshake reply.
    ''' </summary>
    Const X10_TIMEOUT As Short = 2000

    ' Transmit states of X10Queue.State, numbered as in the error texts ("state 1" ... "state 7").
    ' The last 0x00 leaves the command in state 7, and the 0x55 that answers it is handled under
    ' X10_TRANSMIT_STATE_STATUS_REQUEST, so the two names are one state.
    Const X10_TRANSMIT_STATE_IDLE As Short = 0
    Const X10_TRANSMIT_STATE_ADDRESS_HEADER_SENT As Short = 1
    Const X10_TRANSMIT_STATE_ADDRESS_SENT As Short = 2
    Const X10_TRANSMIT_STATE_COMMAND_HEADER_SENT As Short = 3
    Const X10_TRANSMIT_STATE_COMMAND_SENT As Short = 4
    Const X10_TRANSMIT_STATE_SECOND_HEADER_SENT As Short = 5
    Const X10_TRANSMIT_STATE_SECONDCOMMAND_SENT As Short = 6
    Const X10_TRANSMIT_STATE_STATUS_REQUEST As Short = 7
    Const X10_TRANSMIT_STATE_SECOND_CMD_SENT As Short = X10_TRANSMIT_STATE_STATUS_REQUEST
    ''' <summary>
    ''' Checksum correct, transmit; the interface answers &amp;H55.
    ''' </summary>
    Const X10_TRANSMIT_COMMAND_END As Byte = &H0
    ''' <summary>
    ''' &amp;H5A from the interface means it has data to upload and is answered with &amp;HC3. The
    ''' same value can also be a checksum echo, which bNotExpecting5AChecksum tells apart.
    ''' </summary>
    Const X10_INTERFACE_POLL As Byte = &H5A
    ''' <summary>
    ''' &amp;HA5 from the interface is answered by SendClockAck, whether or not a command is queued.
    ''' </summary>
    Const X10_INTERFACE_CLOCK_REQUEST As Byte = &HA5
    ''' <summary>
    ''' Timeouts raise Retry from 0, and SendX10 drops a command once Retry exceeds 3, so four
    ''' timed-out attempts end it. A wrong reply byte restarts the command without counting.
    ''' </summary>
    Const X10_RETRY_START As Short = 0
    Const X10_RETRY_LIMIT As Short = 3
    ''' <summary>
    ''' The receive event of OnComm. W800 passes serial error codes in the same argument, and those
    ''' are not processed.
    ''' </summary>
    Const CM11A_DATA_RECEIVED As Short = 2
    ''' <summary>
    ''' X10 status request, sent after a command whose reply is awaited.
    ''' </summary>
    Const CM11A_DUMMY_COMMAND As Byte = 15

    Public Sub New()

        Mask = New Short() {1, 2, 4, 8, 16, 32, 64, 128}

        ReverseLookup = Split("M,E,C,K,O,G,A,I,N,F,D,L,P,H,B,J", ",")
        HouseLookup = New Short() {96, 224, 32, 160, 16, 144, 80, 208, 112, 240, 48, 176, 0, 128, 64, 192}

        ' Both shared collections are replaced, so anything queued before this instance was built
        ' is no longer reachable through GlobalData.
        GlobalData.CM11ACollection = New Queue
        GlobalData.CM11AStatusResponseCollection = New X10Dictionary
        iReceivedCharacterCount = 0
        ' Starts True so the first &H5A received is taken as a poll.
        bNotExpecting5AChecksum = True
        bPortOpened = False
        x10AddressCollection = New List(Of Byte)

    End Sub

    ''' <summary>
    ''' An empty port string returns False without opening anything. A successful open is followed
    ''' at once by the clock acknowledgement byte.
    ''' </summary>
    Public Function CM11AInit(ByVal sPort As String) As Boolean

        If sPort = "" Then
            bPortOpened = False
        Else
            bPortOpened = OpenPortX10(sPort)
        End If

        If bPortOpened = True Then
            ' SEND AN X10 CLOCK ACKNOWLEDGE RESPONSE
            Me.SendClockAck()
            Return True
        Else
            Return False
        End If


    End Function

    Public ReadOnly Property X10ComPort As IO.Ports.SerialPort
        Get
            Return X10_Port
        End Get
    End Property

    ''' <summary>
    ''' Timers and receive queues are released before the transports close. Because X10ReceiveQueue
    ''' ends as Nothing, the next OpenPortX10 builds fresh queues and timers.
    ''' </summary>
    Public Sub Shutdown_CM11A()

        If Not CM11ATimer Is Nothing Then CM11ATimer.Dispose()
        If Not X10Command_Timer Is Nothing Then X10Command_Timer.Dispose()
        If Not Powerline_Dead_Time_Timer Is Nothing Then Powerline_Dead_Time_Timer.Dispose()
        If Not CM11AStatusTimer Is Nothing Then CM11AStatusTimer.Dispose()
        CM11ATimer = Nothing
        X10Command_Timer = Nothing
        Powerline_Dead_Time_Timer = Nothing
        CM11AStatusTimer = Nothing
        X10ReceiveQueue = Nothing
        x10ReceiveCommandQueue = Nothing
        ShutdownCM11A_Port()
        ' Cleared before the socket closes so that CM11AReadWorker, whose pending read ends with
        ' no data, does not reconnect.
        GlobalData.gRain8X10PortOpened = False
        ShutdownCM11A_Socket()

    End Sub

    ''' <summary>
    ''' Creates only CM11ATimer, and only if it is missing. OpenPortX10 still replaces it with a new
    ''' timer whenever it builds the receive queues.
    ''' </summary>
    Public Sub SetupX10Timers()

        If CM11ATimer Is Nothing Then
            CM11ATimer = New System.Timers.Timer
            CM11ATimer.Stop()
        End If

    End Sub

    ''' <summary>
    ''' Chooses the transport by GlobalData.gTCPPortX10, as SendToCM11A and CloseRain8X10Port do.
    ''' OpenPortX10 instead chooses by whether the address contains a colon, so the flag and the
    ''' address format must agree or sends go to a transport that was never opened.
    ''' </summary>
    Public Function Rain8X10PortIsOpen() As Boolean

        If GlobalData.gTCPPortX10 Then
            Return X10SocketIsOpen()
        Else
            Return X10PortIsOpen()
        End If

    End Function

    ''' <summary>
    ''' Called by CM11AQueue before every send decision, so it acts both as the first open and as a
    ''' reopen check; each transport returns at once when it is already open. A failure is logged
    ''' and returns False.
    ''' </summary>
    Public Function OpenPortX10(ByVal sPort As String) As Boolean
        Dim iStep As Integer
        Try
            Dim bStatus As Boolean

            ' Queues and all four timers are built together, stopped, only when X10ReceiveQueue is
            ' Nothing (first use or after Shutdown_CM11A). The rest of the class assumes they
            ' exist.
            If X10ReceiveQueue Is Nothing Then
                X10ReceiveQueue = New Queue
                x10ReceiveCommandQueue = New Queue
                CM11ATimer = New System.Timers.Timer
                CM11ATimer.Stop()
                X10Command_Timer = New System.Timers.Timer
                X10Command_Timer.Stop()
                Powerline_Dead_Time_Timer = New System.Timers.Timer
                Powerline_Dead_Time_Timer.Stop()
                CM11AStatusTimer = New System.Timers.Timer
                CM11AStatusTimer.Stop()
            End If

            iStep = 30
            ' An address such as "host:5000" goes to the socket; a bare number such as "3" goes to
            ' serial port COM3.
            If InStr(sPort, ":") > 0 Then
                bStatus = OpenX10Socket(sPort)
            Else
                bStatus = OpenX10Port(sPort)
            End If

            Return bStatus
        Catch ex As Exception
            iStep = 390
            Common.hsWritelogEx("dalraTo", "CM11A OpenPortX10 " & sPort, ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The opened flag is cleared first so the socket read loop does not reconnect when the close
    ''' ends its read. Exceptions from closing are ignored.
    ''' </summary>
    Public Sub CloseRain8X10Port()
        Dim iStep As Integer
        Try
            iStep = 20
            GlobalData.gRain8X10PortOpened = False
            iStep = 30
            If GlobalData.gTCPPortX10 Then
                iStep = 40
                CloseX10Socket()
                iStep = 50
            Else
                CloseX10Port()
                iStep = 70
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Queues the command and then, unless bNoStatusUpdate is set or the address is empty, records
    ''' the expected result locally. Command 14 marks the device off and 13 marks it on, each only
    ''' if the device is not already in that state. The same flag reaches CM11AQueue as
    ''' bStatusExpected, so a caller that skips the local update gets an entry that waits for the
    ''' device's status reply instead.
    ''' </summary>
    Public Sub SendCM11A(ByVal sDC As String, ByVal iCommand As Byte, ByVal iRetryCommand As Byte, Optional ByVal bNoStatusUpdate As Boolean = False)
        Dim iStep As Integer
        Try
            iStep = 20
            ' With an empty sDC nothing is queued and no status is touched. The class relies on
            ' this, calling SendCM11A("", 0, 0, False) just to push the head of the queue.
            CM11AQueue(sDC, iCommand, iRetryCommand, bNoStatusUpdate)

            iStep = 30
            If bNoStatusUpdate = False And sDC <> "" Then
                iStep = 40
                If GlobalData.hs.isOff(sDC) = False And iCommand = 14 Then
                    ' SET DEVICE TO OFF
                    iStep = 50
                    GlobalData.hs.SetDeviceStatus(sDC, DeviceStatus.OFF_)

                    iStep = 60

                    ' SET LAST CHANGE TO NEW VALUE
                    If RTData.rtbUpdateTimeInAutoOnly = False Or Rain8Module.Override = False Then
                        iStep = 80
                        GlobalData.hs.SetDeviceLastChange(sDC, Date.Now)
                        iStep = 90
                    End If

                    iStep = 130
                    ' Saved only when the status was actually changed; a command matching the
                    ' current state leaves the database record alone.
                    Database.SaveDeviceToDB(sDC)

                    iStep = 140
                Else
                    If GlobalData.hs.isOn(sDC) = False And iCommand = 13 Then
                        ' SET DEVICE TO ON
                        iStep = 150
                        GlobalData.hs.SetDeviceStatus(sDC, DeviceStatus.ON_)

                        iStep = 160

                        ' SET LAST CHANGE TO NEW VALUE
                        If RTData.rtbUpdateTimeInAutoOnly = False Or Rain8Module.Override = False Then
                            iStep = 180
                            GlobalData.hs.SetDeviceLastChange(sDC, Date.Now)
                            iStep = 190
                        End If

                        iStep = 230
                        Database.SaveDeviceToDB(sDC)

                        iStep = 240
                    End If
                End If

                iStep = 250
            End If
        Catch ex As Exception
            iStep = 270
            Common.hsWritelogEx("dalraTo", "SendCM11A " & sDC & iCommand & ", bNoStatus=" & bNoStatusUpdate, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Same as SendCM11A with bNoStatusUpdate True: the entry waits for a status reply and no local
    ''' status is set.
    ''' </summary>
    Public Sub SendCM11A_Status(ByVal sDC As String, ByVal iCommand As Byte, ByVal iRetryCommand As Byte)
        Call CM11AQueue(sDC, iCommand, iRetryCommand, True)
    End Sub

    ''' <summary>
    ''' Reached when CM11ATimer expires or an upload length is out of range. The head command gets
    ''' one more Retry and returns to idle. The push after the lock then restarts it from its
    ''' address header, or drops it if Retry is now past X10_RETRY_LIMIT; on the serial path a
    ''' running quiet period delays that restart.
    ''' </summary>
    Private Sub CM11ATimeout()
        Dim oX10 As X10Queue
        Dim iStep As Integer

        If RTData.rtbDebugLog Then Common.hsWritelog("dalraTo Debug", "CM11ATimeout CM11ACollection.Count=" & GlobalData.CM11ACollection.Count)
        SyncLock GlobalData.CM11ACollection.SyncRoot
            Try
                iStep = 10
                If GlobalData.CM11ACollection.Count > 0 Then
                    iStep = 20
                    oX10 = GlobalData.CM11ACollection.Peek
                    oX10.Retry += 1
                    iStep = 40
                    oX10.State = X10_TRANSMIT_STATE_IDLE
                    iStep = 50
                    oX10 = Nothing
                    iStep = 60
                End If

            Catch ex As Exception
                Common.hsWritelogEx("dalraTo", "CM11ATimeout CM11ACollection.Count=" & GlobalData.CM11ACollection.Count, ex.Message)
            End Try
        End SyncLock
        iStep = 70
        ' Runs outside the lock because SendX10 takes the same lock when it drops a command.
        SendCM11A("", 0, 0, False)

    End Sub

    ''' <summary>
    ''' Builds a queue entry for a non-empty address and then sends the head, but only if CM11ATimer
    ''' is stopped. While a handshake reply is awaited, the new entry waits for the running command
    ''' to finish and push the queue.
    ''' </summary>
    Private Sub CM11AQueue(ByVal sDC As String, ByVal iCommand As Byte, ByVal iRetryCommand As Byte, ByVal bStatusExpected As Boolean)
        Dim oX10 As X10Queue
        Dim iStep As Integer
        Try

            iStep = 20
            If RTData.rtiX10InterfaceOption = cmX10InterfaceType.CM11 Then

                iStep = 30
                ' New entries are refused once gConnectCountX10 reaches 5, meaning five socket
                ' opens ran through both passes without finding a connection. CM11AConnectWorker
                ' sets the count back to 0 when a connection succeeds.
                If Not sDC = "" And GlobalData.gConnectCountX10 < 5 Then
                    Dim cHouse As String
                    Dim iUnit As String

                    iStep = 40
                    ' sDC is a house letter followed by a unit number, such as "B3". A letter past
                    ' P or a unit outside 1 to 16 indexes outside HouseLookup; the exception is
                    ' logged by the Catch below, and nothing is queued or sent.
                    cHouse = sDC.Substring(0, 1).ToUpper
                    iStep = 50
                    iUnit = sDC.Substring(1)

                    iStep = 60
                    oX10 = New X10Queue

                    iStep = 70
                    With oX10
                        iStep = 80
                        ' Add the Unit and House Codes together to get the correct Header addressing
                        .Tag = sDC & "=" & iCommand

                        iStep = 90
                        ' Worked for "B3": HouseLookup(1) = 224 and HouseLookup(2) / 16 = 32 / 16
                        ' = 2, so Header = 226 (&HE2), with the house value in the high nibble and
                        ' the unit value in the low nibble.
                        .Header = Val(HouseLookup(Asc(cHouse) - 65) + (HouseLookup(CInt(Val(iUnit)) - 1) / 16))
                        iStep = 100
                        .Command_Renamed = iCommand
                        iStep = 110
                        .State = X10_TRANSMIT_STATE_IDLE
                        iStep = 120
                        .Retry = X10_RETRY_START
                        iStep = 130
                        .StatusRetry = 0
                        iStep = 140
                        ' bStatusExpected decides what the closing &H55 does: the entry is
                        ' recorded for a status wait and turned into a status request, rather than
                        ' being removed.
                        .Status = bStatusExpected
                        iStep = 150
                        .DC = sDC
                        .RetryCommand = iRetryCommand

                        iStep = 160
                    End With

                    SyncLock GlobalData.CM11ACollection.SyncRoot
                        iStep = 170
                        GlobalData.CM11ACollection.Enqueue(oX10)
                    End SyncLock

                    iStep = 180
                    If RTData.rtbDebugLog Then
                        iStep = 190
                        Common.hsWritelog("dalraTo Debug", "CM11A Queue Add " & sDC & "=" & iCommand)
                        iStep = 200
                    End If

                    iStep = 210
                    oX10 = Nothing
                    iStep = 220
                End If
                ' IF THE PORT ISN'T OPENED, THEN DON'T CONTINUE
                If OpenPortX10(GlobalData.gRain8X10IPandPort) = False Then
                    GlobalData.CM11ACollection.Clear()
                    iStep = 240
                Else
                    iStep = 260
                    ' A running CM11ATimer means the head is waiting for a reply, so nothing is
                    ' sent now.
                    If CM11ATimer.Enabled = False Then
                        iStep = 270
                        If GlobalData.CM11ACollection.Count > 0 Then
                            iStep = 280
                            SendX10(GlobalData.CM11ACollection.Peek)
                            iStep = 290
                        End If
                        iStep = 300
                    End If

                    iStep = 320
                End If

                iStep = 330
            Else
                ' X10 FROM XAP

                If RTData.rtiX10InterfaceOption = cmX10InterfaceType.XAP Then

                    ' INITIALIZE A COUPLE OF MESSAGE TIMERS THAT
                    ' CONTROL THE DELAY OF MESSAGES THAT NEED
                    ' TO BE RESENT OR HAVE OTHER WAITING TIME
                    ' REQUIREMENTS

                    If X10Command_Timer Is Nothing Then
                        ' The XAP path builds its command and status timers here if needed but
                        ' reads CM11ATimer below, so SetupX10Timers or OpenPortX10 must have
                        ' created it first.
                        X10Command_Timer = New System.Timers.Timer
                        X10Command_Timer.Stop()
                    End If

                    If CM11AStatusTimer Is Nothing Then
                        CM11AStatusTimer = New System.Timers.Timer
                        CM11AStatusTimer.Stop()
                    End If

                    ' QUEUE THE MESSAGE ONLY IF IT IS NOT BEING
                    ' QUERIED FROM THE HOMESEER STATUS TEMPLATE AND
                    ' IT IS AN ACTUAL DEVICE IN THE SYSTEM.  IF THE DEVICE
                    ' ADDRESS (DC) IS BLANK, IT IS JUST AN IMAGE IN
                    ' THE SYSTEM AND NOT A DEVICE IN THE SYSTEM

                    If sDC <> "" Then
                        iStep = 340
                        ' XAP entries get no Header or State; SendX10 reads only Command_Renamed,
                        ' DC and Status from them.
                        oX10 = New X10Queue
                        iStep = 350
                        With oX10
                            iStep = 360
                            .Command_Renamed = iCommand
                            iStep = 370
                            .Retry = X10_RETRY_START
                            iStep = 380
                            .StatusRetry = 0
                            iStep = 390
                            .Status = bStatusExpected
                            iStep = 400
                            .DC = sDC
                            .RetryCommand = iRetryCommand
                            iStep = 410
                        End With

                        SyncLock GlobalData.CM11ACollection.SyncRoot
                            iStep = 420
                            GlobalData.CM11ACollection.Enqueue(oX10)
                        End SyncLock

                        iStep = 430
                        oX10 = Nothing

                    End If

                    iStep = 440
                    With CM11ATimer
                        iStep = 450
                        ' In the XAP path SendX10 starts CM11ATimer after each message, so while
                        ' it runs further entries wait. Its expiry pushes the next one, so queued
                        ' xAP commands go out about one per X10_TIMEOUT.
                        If .Enabled = False Then
                            iStep = 460
                            If GlobalData.CM11ACollection.Count > 0 Then
                                iStep = 281
                                SendX10(GlobalData.CM11ACollection.Peek)
                                iStep = 480
                            End If
                            iStep = 490
                        End If
                        iStep = 500
                    End With
                    iStep = 510
                End If
            End If
        Catch ex As Exception
            iStep = 530
            Common.hsWritelogEx("dalraTo", "CM11AQueue", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Sends whatever the head entry's State calls for; callers always pass CM11ACollection.Peek.
    ''' States 0, 2, 4 and 6 send the next part. States 1, 3, 5 and 7 mean a reply is still owed and
    ''' are reported through X10Error, which removes the head.
    ''' </summary>
    Private Sub SendX10(ByRef oQueue As X10Queue)
        Dim oX10private As X10Queue
        Dim iStep As Integer

        Try

            iStep = 20
            If RTData.rtiX10InterfaceOption = cmX10InterfaceType.CM11 Then


                iStep = 30

                ' SEND BYTES TO CM11A PORT BASED ON THE STATE OF THE KNOWN
                ' CM11A COMMAND STATE MACHINE

                With oQueue


                    iStep = 40
                    ' WE ARE NOT EXPECTING A CHECKSUM YET
                    bNotExpecting5AChecksum = True


                    ' Kept to compare by identity with the queue head after X10Error has already
                    ' removed this entry.
                    oX10private = GlobalData.CM11ACollection.Peek
                    iStep = 93
                    If RTData.rtbDebugLog Then
                        iStep = 103
                        Common.hsWritelog("dalraTo Debug", "SendX10-0 State=" & oX10private.State & ", Retry=" & oX10private.Retry)
                        iStep = 113
                    End If

                    iStep = 50
                    ' PROCESS THE X10 MESSAGE TO BE SENT

                    Select Case .State

                        Case X10_TRANSMIT_STATE_IDLE
                            iStep = 60
                            ' WE ARE IN THE IDLE STATE, AND WAITING TO SEND A COMMAND
                            If .Retry > X10_RETRY_LIMIT Then

                                iStep = 70
                                X10Error(oQueue, "CM11A Transmit Retry exceeded from state")

                                SyncLock GlobalData.CM11ACollection.SyncRoot

                                    iStep = 80
                                    ' X10Error has normally removed this entry already and may
                                    ' have started the next one, so the head is removed here only
                                    ' if it is still this same object.
                                    If GlobalData.CM11ACollection.Count > 0 AndAlso GlobalData.CM11ACollection.Peek Is oX10private Then
                                        iStep = 90
                                        ' IF THE LOGGING OF SEND IS TURNED ON
                                        If RTData.rtbDebugLog Then
                                            iStep = 100
                                            Call Common.hsWritelog("dalraTo Debug", "SendX10-1 Queue Remove " & oX10private.Tag)
                                            iStep = 110
                                        End If
                                        iStep = 120
                                        ' remove the command from the command queue
                                        GlobalData.CM11ACollection.Dequeue()
                                        iStep = 130
                                    End If
                                End SyncLock

                                iStep = 140
                                X10Command_Timer.Stop()

                                iStep = 150
                            Else

                                iStep = 160
                                ' Leaving the entry idle is enough: Powerline_Dead_Time_Timer_Tick
                                ' sends the head once the line has been quiet for a second.
                                If Powerline_Dead_Time_Timer.Enabled Then
                                    ' DON'T ALLOW ANY COMMANDS IF THE POWERLINE DEAD TIMER IS RUNNING
                                    iStep = 170
                                    Exit Sub
                                End If
                                ' CLOSE OFF THE X10 COMMAND TIMER
                                X10Command_Timer.Stop()
                                iStep = 190
                                ' The five-second command limit restarts only at the address
                                ' header, so it covers the whole handshake of one command.
                                X10Command_Timer.Interval = 5000
                                iStep = 200
                                X10Command_Timer.Start()
                                iStep = 210
                                ' The interface echoes the low byte of the sum of the bytes sent.
                                ' For Header &H56, &H04 + &H56 = &H5A, so the next &H5A must be
                                ' read as this checksum rather than as a poll; for "B3", &H04 +
                                ' &HE2 = &HE6 and the flag stays True.
                                bNotExpecting5AChecksum = CBool((.Header + &H4 And &HFF) <> &H5A)

                                iStep = 220
                                .State = X10_TRANSMIT_STATE_ADDRESS_HEADER_SENT
                                ' CM11ATimer restarts with every byte sent. ReceiveX10Character
                                ' stops it on each reply, so it fires only when a reply is
                                ' missing.
                                CM11ATimer.Stop()
                                iStep = 230
                                CM11ATimer.Interval = X10_TIMEOUT
                                iStep = 240
                                CM11ATimer.Start()
                                'This is for debugging
                                Common.EchoText("X10 OUT | " & .Tag & " - " & "04" & " " & Common.ToHex(.Header))
                                iStep = 250
                                Dim bytes() As Byte = {&H4, .Header}
                                iStep = 260
                                Call SendToCM11A(bytes)

                                iStep = 270
                                gLastCommandedUnit = .Header
                                iStep = 280
                            End If

                            iStep = 290

                        Case X10_TRANSMIT_STATE_ADDRESS_HEADER_SENT
                            iStep = 300
                            ' WE SHOULD NEVER HIT THIS CODE
                            X10Error(oQueue, "Expecting checksum, but sending from state 1")

                            iStep = 310
                            .State = X10_TRANSMIT_STATE_IDLE ' RESET THE STATE
                            iStep = 320

                        Case X10_TRANSMIT_STATE_ADDRESS_SENT
                            iStep = 330
                            If .Retry > X10_RETRY_LIMIT Then
                                iStep = 340
                                X10Error(oQueue, "CM11A Transmit Retry exceeded from state")

                                SyncLock GlobalData.CM11ACollection.SyncRoot

                                    iStep = 350
                                    ' IF THE LOGGING OF SEND IS TURNED ON
                                    If RTData.rtbDebugLog Then
                                        iStep = 360
                                        Call Common.hsWritelog("dalraTo Debug", "SendX10-2 Queue Remove " & oX10private.Tag)
                                        iStep = 370
                                    End If
                                    If GlobalData.CM11ACollection.Count > 0 Then
                                        iStep = 380
                                        ' remove the command from the command queue
                                        GlobalData.CM11ACollection.Dequeue()
                                    End If
                                End SyncLock

                                iStep = 390
                                X10Command_Timer.Stop()
                                iStep = 400
                            Else
                                iStep = 410
                                ' The address checksum matched, so &H00 confirms it and the entry
                                ' waits in state 3 for &H55.
                                .State = X10_TRANSMIT_STATE_COMMAND_HEADER_SENT
                                CM11ATimer.Stop()
                                iStep = 420
                                CM11ATimer.Interval = X10_TIMEOUT
                                iStep = 430
                                CM11ATimer.Start()

                                Dim bytes() As Byte = {X10_TRANSMIT_COMMAND_END}
                                iStep = 440
                                Call SendToCM11A(bytes)
                                iStep = 450
                            End If
                            iStep = 460

                        Case X10_TRANSMIT_STATE_COMMAND_HEADER_SENT
                            ' I SHOULD NEVER GET HERE, BUT JUST IN CASE, RESEND THE SAME COMMAND
                            iStep = 470
                            X10Error(oQueue, "CM11A Expecting 55, but sending from state 3")
                            ' ALWAYS SET THE STATE MACHINE BACK TO THE IDLE STATE
                            iStep = 480
                            .State = X10_TRANSMIT_STATE_IDLE
                            iStep = 490

                        Case X10_TRANSMIT_STATE_COMMAND_SENT
                            iStep = 500
                            If .Retry > X10_RETRY_LIMIT Then
                                iStep = 510
                                X10Error(oQueue, "CM11A Transmit Retry exceeded from state")

                                SyncLock GlobalData.CM11ACollection.SyncRoot

                                    iStep = 520
                                    ' IF THE LOGGING OF SEND IS TURNED ON
                                    If RTData.rtbDebugLog Then
                                        iStep = 530
                                        Call Common.hsWritelog("dalraTo Debug", "SendX10-4 Queue Remove " & oX10private.Tag)
                                        iStep = 540
                                    End If
                                    If GlobalData.CM11ACollection.Count > 0 Then
                                        iStep = 550
                                        ' remove the command from the command queue
                                        GlobalData.CM11ACollection.Dequeue()
                                    End If
                                End SyncLock
                                iStep = 560
                                X10Command_Timer.Stop()
                                iStep = 570
                            Else
                                iStep = 580
                                ' The function byte keeps Header's house nibble and puts the
                                ' command in the low nibble. For Header &HE2 and command 2 it is
                                ' &HE0 + 2 = &HE2, and the expected checksum is &H06 + &HE2 =
                                ' &HE8.
                                bNotExpecting5AChecksum = CBool(((.Header And &HF0) + .Command_Renamed + &H6 And &HFF) <> &H5A)

                                iStep = 590
                                .State = X10_TRANSMIT_STATE_SECOND_HEADER_SENT
                                CM11ATimer.Stop()
                                iStep = 600
                                CM11ATimer.Interval = X10_TIMEOUT
                                iStep = 610
                                CM11ATimer.Start()
                                iStep = 620
                                ' The Byte sum stays within 255 only while Command_Renamed is 15
                                ' or less, since the high nibble is at most &HF0. A larger value
                                ' overflows the Byte addition and throws, which the Catch below
                                ' logs.
                                Dim bytes() As Byte = {&H6, CByte(.Header And &HF0) + .Command_Renamed} ' AND THE SECOND HEADER
                                Dim bByte() As Byte
                                bByte = bytes
                                Call SendToCM11A(bByte)
                                iStep = 630
                            End If
                            iStep = 640

                        Case X10_TRANSMIT_STATE_SECOND_HEADER_SENT
                            iStep = 650
                            X10Error(oQueue, "CM11A Expecting checksum, but sending from state 5")
                            iStep = 660

                        Case X10_TRANSMIT_STATE_SECONDCOMMAND_SENT
                            iStep = 670
                            If .Retry > X10_RETRY_LIMIT Then
                                iStep = 680
                                X10Error(oQueue, "CM11A Transmit Retry exceeded from state")

                                SyncLock GlobalData.CM11ACollection.SyncRoot

                                    iStep = 690
                                    ' IF THE LOGGING OF SEND IS TURNED ON
                                    If RTData.rtbDebugLog Then
                                        iStep = 700
                                        Call Common.hsWritelog("dalraTo Debug", "SendX10-6 Queue Remove " & oX10private.Tag)
                                        iStep = 710
                                    End If
                                    If GlobalData.CM11ACollection.Count > 0 Then
                                        iStep = 720
                                        ' remove the command from the command queue
                                        GlobalData.CM11ACollection.Dequeue()
                                    End If
                                End SyncLock
                                iStep = 730
                                X10Command_Timer.Stop()
                                iStep = 740
                            Else
                                iStep = 750
                                .State = X10_TRANSMIT_STATE_SECOND_CMD_SENT
                                CM11ATimer.Stop()
                                iStep = 760
                                CM11ATimer.Interval = X10_TIMEOUT
                                iStep = 770
                                CM11ATimer.Start()
                                Dim bytes() As Byte = {X10_TRANSMIT_COMMAND_END} ' AND THE SECOND COMMAND
                                Dim bByte() As Byte
                                bByte = bytes
                                iStep = 780
                                Call SendToCM11A(bByte)
                                iStep = 790
                            End If
                            iStep = 800

                        Case X10_TRANSMIT_STATE_SECOND_CMD_SENT
                            iStep = 810
                            X10Error(oQueue, "CM11A Expecting 55, but sending from state 7")
                            iStep = 820


                        Case Else
                            iStep = 830


                    End Select
                    iStep = 840
                End With
                iStep = 850

            Else
                ' X10 FROM XAP
                If RTData.rtiX10InterfaceOption = cmX10InterfaceType.XAP Then

                    Dim oX10Temp As X10Queue
                    Dim sCommand As String

                    iStep = 860
                    oX10Temp = oQueue
                    ' DETERMINE THE COMMAND TO SEND IN THE NEXT MESSAGE
                    iStep = 870
                    ' Commands 2 and 3 go out as ON and OFF. Any other value, including the status
                    ' request 15, is sent as STATUS_REQUEST.
                    If oX10Temp.Command_Renamed = 2 Then
                        iStep = 880
                        sCommand = "ON"
                        iStep = 890
                    ElseIf oX10Temp.Command_Renamed = 3 Then
                        iStep = 900
                        sCommand = "OFF"
                    Else
                        sCommand = "STATUS_REQUEST"
                        iStep = 910
                    End If
                    ' SEND THE X-10 MESSAGE

                    iStep = 920
                    ' Inside the xAP body, Chr(1) separates each name from its value and a null
                    ' character separates the two entries.
                    xapGlobal.SendXapBuffered(RTData.rtsX10XapTargetAddress, _
                                 "xAP-X10.Request", "xAP-X10.Request", "Device" & Chr(1) & oX10Temp.DC & vbNullChar & "Command" & Chr(1) & sCommand, "", "")

                    ' Here CM11ATimer only paces the queue; its expiry pushes the next entry
                    ' through CM11ATimeout.
                    CM11ATimer.Stop()
                    iStep = 601
                    CM11ATimer.Interval = X10_TIMEOUT
                    iStep = 612
                    CM11ATimer.Start()
                    iStep = 930
                    With oX10Temp
                        ' The entry is removed right after sending. When a status reply is
                        ' expected, it is first recorded in CM11AStatusResponseCollection, which
                        ' waits for the reply and retries after 15 seconds.
                        If .Status = True Then
                            iStep = 940
                            Call UpdateCM11AStatusCollection(GlobalData.CM11ACollection.Peek)
                            iStep = 950
                        End If

                        SyncLock GlobalData.CM11ACollection.SyncRoot

                            If GlobalData.CM11ACollection.Count > 0 Then
                                iStep = 960
                                GlobalData.CM11ACollection.Dequeue()
                            End If
                        End SyncLock

                        iStep = 970
                        X10Command_Timer.Stop()

                    End With
                    iStep = 980
                    oX10Temp = Nothing
                    iStep = 990
                End If

            End If

        Catch ex As Exception
            iStep = 1010
            Common.hsWritelogEx("dalraTo", "SendX10", ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Chooses serial or socket by gTCPPortX10, then echoes the bytes in hex. The echo follows the
    ''' write, so a write that throws is not echoed.
    ''' </summary>
    Private Sub SendToCM11A(ByVal bytes() As Byte)

        If GlobalData.gTCPPortX10 Then
            SendX10Socket(bytes)
        Else
            SendX10Port(bytes)
        End If
        Common.EchoText("X10 OUT | " & Common.ToHexBytes(bytes))
    End Sub

    ''' <summary>
    ''' Called with Nothing, it only logs and pushes, so a bad received byte never removes a
    ''' command. Called with an entry, it logs that entry, removes the current queue head, reports
    ''' the entry's address to UpdateZoneFailStatus and then pushes the next command.
    ''' </summary>
    Private Sub X10Error(ByRef oQueue As X10Queue, ByVal sMessage As String)
        Dim oX10 As X10Queue
        Dim iStep As Integer

        Try
            Dim sTemp As String

            iStep = 20
            If oQueue Is Nothing Then
                iStep = 30
                Call Common.hsWritelog("dalraTo Debug", "CM11A Receive " & sMessage)
                iStep = 40
            Else

                iStep = 50
                oX10 = oQueue

                iStep = 130
                ' The address is read before the removal so the zone failure can be reported after
                ' the lock is released.
                sTemp = oX10.DC
                iStep = 60
                iStep = 70
                Call Common.hsWritelog("dalraTo Debug", sMessage & " " & oX10.DC & " " & oX10.State & " on command " & Common.ToHex(oX10.Header))

                SyncLock GlobalData.CM11ACollection.SyncRoot

                    If GlobalData.CM11ACollection.Count > 0 Then
                        iStep = 80
                        ' IF THE LOGGING OF SEND IS TURNED ON
                        If RTData.rtbDebugLog = True Then
                            iStep = 90
                            Call Common.hsWritelog("dalraTo Debug", "X10Error Queue Remove " & CType(GlobalData.CM11ACollection.Peek, X10Queue).Tag)
                            iStep = 100
                        End If

                        iStep = 110
                        GlobalData.CM11ACollection.Dequeue() ' REMOVE THE BAD X10 MESSAGE 
                    End If
                End SyncLock

                iStep = 120
                Common.TraceMessage("X10 Error", False, False)

                iStep = 140
                RTData.oRealTimeClass.UpdateZoneFailStatus(sTemp)

                iStep = 150
                iStep = 160
                oX10 = Nothing

                iStep = 170
            End If


            iStep = 180
            ' The push runs in both branches, so the head is sent again from whatever state it is
            ' now in.
            SendCM11A("", 0, 0, False)

        Catch ex As Exception
            iStep = 200
            Common.hsWritelogEx("dalraTo", "X10Error", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Entry point for bytes from both the serial handler and the socket read loop. An empty array
    ''' is ignored, and only iStatus = CM11A_DATA_RECEIVED is processed.
    ''' </summary>
    Public Sub ReceiveX10(ByVal bytes() As Byte, ByVal iStatus As Short)
        Dim b As Byte

        Dim iStep As Integer = 100
        If bytes.Length = 0 Then
            iStep = 60
            iStep = 70
            iStep = 80
            Exit Sub
        End If
        Dim sX10IN As String = Common.ToHexBytes(bytes) 'this is for debugging
        iStep = 61
        If RTData.rtbDebugLog Then
            iStep = 71
            Common.hsWritelog("dalraTo Debug", "Receive X10:" & sX10IN & ", Status=" & iStatus & ", Len(s)=" & bytes.Length)
            iStep = 81
        End If
        iStep = 90
        Common.EchoText("X10 IN | " & sX10IN)

        iStep = 110
        If iStatus = CM11A_DATA_RECEIVED Then
            'Copy the array of received X10 bytes into the queue
            ' one by one for processing in the background
            ' added checks to protect from blank values
            SyncLock X10ReceiveQueue.SyncRoot
                Try
                    iStep = 120
                    ' Bytes are always queued, but only a caller that found the queue empty drains
                    ' it. The drain runs under the lock, so bytes from different callers reach
                    ' ReceiveX10Character one at a time in arrival order.
                    Dim bIsEmpty As Boolean = (X10ReceiveQueue.Count = 0)
                    iStep = 130
                    For Each b In bytes
                        X10ReceiveQueue.Enqueue(b)
                    Next

                    ' This routine fixed random sprinkling issues
                    iStep = 140
                    If bIsEmpty Then
                        iStep = 150
                        While X10ReceiveQueue.Count <> 0
                            b = CByte(X10ReceiveQueue.Dequeue)
                            iStep = 180
                            Call ReceiveX10Character(b)
                            iStep = 190
                        End While
                        iStep = 200
                    End If
                    '-------------------------------------------------------------------
                Catch ex As Exception
                    Common.hsWritelogEx("dalraTo", "Receive X10: Null, Status=" & iStatus, ex.Message)
                End Try
            End SyncLock

            iStep = 210
        End If

    End Sub


    ''' <summary>
    ''' Each byte first stops CM11ATimer and consumes the checksum flag. It is then taken, in this
    ''' order of checks, as part of an upload being collected, a poll, the length of a new upload,
    ''' or a handshake reply for the head command.
    ''' </summary>
    Private Sub ReceiveX10Character(ByVal b As Byte)
        Dim bFirstByte As Boolean
        Dim bMessageComplete As Boolean
        Dim oX10 As X10Queue
        Dim iStep As Integer
        Try

            iStep = 20
            CM11ATimer.Stop()
            iStep = 30
            ' bFirstByte is False only when the awaited checksum equals &H5A. In that case &H5A
            ' falls through to the reply handling below instead of being taken as a poll.
            bFirstByte = bNotExpecting5AChecksum
            iStep = 40
            bNotExpecting5AChecksum = True
            iStep = 50
            ' IF WE RECEIVED A PORTION OF THE ADDRESS OR COMMAND FROM
            ' A KEYPAD OR CONTROLLER WALL SWITCH, THEN GO INTO RECEIVE MODE
            ' WHERE WE READ OTHER BYTES THAT ARE INTERRUPTED IN TRANSIT

            If iReceivedCharacterCount > 0 Then
                SyncLock x10ReceiveCommandQueue.SyncRoot
                    iStep = 60
                    x10ReceiveCommandQueue.Enqueue(b)
                    iStep = 70
                    ' The upload is complete when the queued count reaches the length byte. For a
                    ' length of 3, the third byte after the length byte triggers
                    ' ProcessReceivedX10Command.
                    If x10ReceiveCommandQueue.Count = iReceivedCharacterCount Then
                        bMessageComplete = True
                    Else
                        bMessageComplete = False
                    End If
                End SyncLock
                If bMessageComplete Then
                    iStep = 80
                    iReceivedCharacterCount = 0
                    iStep = 90
                    bInReceiveFromCM11AMode = False
                    iStep = 110
                    CM11ATimer.Stop()
                    iStep = 100
                    ProcessReceivedX10Command()
                    iStep = 120
                End If
                iStep = 130
            ElseIf b = X10_INTERFACE_POLL And bFirstByte = True Then
                ' Answering &HC3 makes the interface send its buffer; the restarted timer bounds
                ' the wait for the length byte.
                iStep = 140
                bInReceiveFromCM11AMode = True
                Dim bytes() As Byte = {&HC3}
                Dim bByte() As Byte
                bByte = bytes
                iStep = 150
                Call SendToCM11A(bByte)
                CM11ATimer.Stop()
                iStep = 160
                CM11ATimer.Interval = X10_TIMEOUT
                iStep = 170
                CM11ATimer.Start()

                SyncLock x10ReceiveCommandQueue.SyncRoot
                    'Remove the all 0x5A bytes that continue to show up!
                    While x10ReceiveCommandQueue.Count > 0 AndAlso CByte(x10ReceiveCommandQueue.Peek) = X10_INTERFACE_POLL
                        x10ReceiveCommandQueue.Dequeue()
                    End While
                End SyncLock

                iStep = 250
                If GlobalData.CM11ACollection.Count > 0 Then
                    oX10 = GlobalData.CM11ACollection.Peek
                    iStep = 260
                    With oX10
                        iStep = 270
                        ' GET THE CURRENT STATE OF THE X10 SEND STATE MACHINE

                        If .State = X10_TRANSMIT_STATE_STATUS_REQUEST Then
                            iStep = 280
                            If .Status = True Then
                                iStep = 290
                                Call UpdateCM11AStatusCollection(oX10)
                                iStep = 300
                            End If
                            iStep = 310
                            If RTData.rtbDebugLog = True Then
                                iStep = 320
                                Call Common.hsWritelog("dalraTo Debug", "ReceiveX10Character Queue Remove " & oX10.Tag)
                                iStep = 330
                            End If

                            SyncLock GlobalData.CM11ACollection.SyncRoot
                                iStep = 340
                                GlobalData.CM11ACollection.Dequeue()
                            End SyncLock

                            iStep = 350
                            X10Command_Timer.Stop()

                            iStep = 360
                            ' IF WE ARE NOT IN A X10 STATUS REQUEST RECEIVE MODE,
                            ' THEN RESET THE RETRY COUNT AND STATE
                        Else
                            iStep = 370
                            .Retry = X10_RETRY_START
                            iStep = 380
                            .State = X10_TRANSMIT_STATE_IDLE
                            iStep = 390
                        End If

                        iStep = 400
                    End With
                    iStep = 410

                End If
                iStep = 420
            Else
                ' ELSE GO INTO THE NORMAL MODE AND PROCESS
                ' INCOMING X10 STATUS FROM A CM11A DEVICE

                If bInReceiveFromCM11AMode Then

                    iStep = 430
                    ' The first byte after the &HC3 answer is the upload length. A value above 10
                    ' ends receive mode and counts as a timeout. A length of 0 leaves receive mode
                    ' on, so the following byte is read as a length again.
                    iReceivedCharacterCount = b
                    iStep = 440
                    gLastReceiveStatusCount = iReceivedCharacterCount
                    iStep = 450
                    If iReceivedCharacterCount < 0 Or iReceivedCharacterCount > 10 Then
                        iStep = 460
                        iReceivedCharacterCount = 0
                        iStep = 470
                        bInReceiveFromCM11AMode = False
                        iStep = 480
                        CM11ATimeout()
                        iStep = 490
                    End If

                    iStep = 500
                Else
                    ' PROCESS INCOMING X10 DATA

                    If GlobalData.CM11ACollection.Count > 0 Then
                        Dim oX10private As X10Queue
                        oX10private = GlobalData.CM11ACollection.Peek
                        iStep = 520
                        Select Case oX10private.State
                            ' GET THE STATE OF THE X10 COMMAND SEND STATE MACHINE

                            Case X10_TRANSMIT_STATE_IDLE
                                iStep = 530
                                ' IF IN IDLE STATE, EXPECTING TO SEE THE CLOCK REQUEST FROM THE CM11A
                                ' CHECK THE DOCUMENTATION, THE BYTE SHOULD BE 0xA5, NOT 0x9A
                                If b = X10_INTERFACE_CLOCK_REQUEST Then ' IT IS EXPECTING A 9A, BUT IT SEND A 0xA5
                                    iStep = 540
                                    Call SendClockAck()
                                    iStep = 550
                                Else
                                    iStep = 560
                                    ' Passing Nothing keeps the head queued; a stray byte in idle
                                    ' is only logged before the push.
                                    Call X10Error(Nothing, "CM11A Receiveing in State 0 " & Common.ToHexByte(b))
                                    iStep = 570
                                End If

                                iStep = 580
                            Case X10_TRANSMIT_STATE_ADDRESS_HEADER_SENT
                                iStep = 590
                                ' Worked: with Header &HE2 the expected echo is (&HE2 + &H04) And
                                ' &HFF = &HE6.
                                If b = (oX10private.Header + &H4 And &HFF) Then
                                    iStep = 600
                                    oX10private.State = X10_TRANSMIT_STATE_ADDRESS_SENT
                                    iStep = 610
                                Else
                                    ' IF WE RECEIVED THE WRONG VALUE, THEN GO BACK INTO IDLE MODE
                                    iStep = 620
                                    oX10private.State = X10_TRANSMIT_STATE_IDLE
                                    iStep = 630
                                End If

                                iStep = 640
                            Case X10_TRANSMIT_STATE_ADDRESS_SENT
                                iStep = 650
                                ' States 2, 4 and 6 are left at once by the push that follows each
                                ' reply, so a byte arriving in them is only logged.
                                Call X10Error(Nothing, "CM11A Receiveing in State 2 " & Common.ToHexByte(b))
                                iStep = 660
                            Case X10_TRANSMIT_STATE_COMMAND_HEADER_SENT
                                iStep = 670
                                If b = &H55 Then
                                    iStep = 680
                                    oX10private.State = X10_TRANSMIT_STATE_COMMAND_SENT
                                    iStep = 690
                                Else
                                    ' IF WE RECEIVED THE WRONG VALUE, THEN GO BACK INTO IDLE MODE
                                    iStep = 700
                                    oX10private.State = X10_TRANSMIT_STATE_IDLE
                                    iStep = 710
                                End If
                                iStep = 720
                            Case X10_TRANSMIT_STATE_COMMAND_SENT
                                iStep = 730
                                Call X10Error(Nothing, "CM11A Receiveing in State 4 " & Common.ToHexByte(b))
                                iStep = 740
                            Case X10_TRANSMIT_STATE_SECOND_HEADER_SENT
                                iStep = 750
                                If b = ((oX10private.Header And &HF0) + oX10private.Command_Renamed + &H6 And &HFF) Then
                                    iStep = 760
                                    oX10private.State = X10_TRANSMIT_STATE_SECONDCOMMAND_SENT
                                    ' GO INTO SECONDCOMMAND STATE
                                    iStep = 770
                                Else
                                    ' IF WE RECEIVED THE WRONG VALUE, THEN GO BACK INTO IDLE MODE
                                    iStep = 780
                                    oX10private.State = X10_TRANSMIT_STATE_IDLE
                                    iStep = 790
                                End If
                                iStep = 800
                            Case X10_TRANSMIT_STATE_SECONDCOMMAND_SENT
                                iStep = 810
                                Call X10Error(Nothing, "CM11A Receiveing in State 6 " & Common.ToHexByte(b))
                                iStep = 820
                            Case X10_TRANSMIT_STATE_STATUS_REQUEST
                                iStep = 830
                                ' The closing &H55. An entry expecting status is copied into
                                ' CM11AStatusResponseCollection and then rewritten in place as a
                                ' status request (command 15, Status False, retries cleared), so
                                ' it stays at the head for a full new handshake. Entries without a
                                ' status wait are removed. Both locks are taken status collection
                                ' first, as in CM11AStatusTimer_Tick.
                                If b = &H55 Then
                                    SyncLock GlobalData.CM11AStatusResponseCollection.SyncRoot
                                    SyncLock GlobalData.CM11ACollection.SyncRoot
                                        iStep = 870
                                        If RTData.rtbDebugLog = True Then
                                            iStep = 880
                                            Common.hsWritelog("dalraTo Debug", "ReceiveX10Character-7 Queue Remove " & CType(GlobalData.CM11ACollection.Peek, X10Queue).Tag)
                                            iStep = 890
                                        End If
                                        iStep = 840
                                        If oX10private.Status = True Then
                                            iStep = 850
                                            ' A copy is stored because the entry is rewritten just
                                            ' below. The copy keeps the original command and
                                            ' RetryCommand for CM11AStatusTimer_Tick's retry.
                                            Call UpdateCM11AStatusCollection(CopyX10Queue(oX10private))
                                            oX10private.Command_Renamed = CM11A_DUMMY_COMMAND
                                            oX10private.Retry = X10_RETRY_START
                                            oX10private.State = X10_TRANSMIT_STATE_IDLE
                                            oX10private.Tag = oX10private.DC & "=" & CM11A_DUMMY_COMMAND
                                            oX10private.StatusRetry = 0
                                            oX10private.Status = False
                                            oX10private.RetryCommand = CM11A_DUMMY_COMMAND
                                            iStep = 860
                                        Else

                                            iStep = 900
                                            GlobalData.CM11ACollection.Dequeue()
                                        End If
                                    End SyncLock
                                    End SyncLock
                                    iStep = 910
                                    X10Command_Timer.Stop()
                                Else
                                    ' IF WE RECEIVED THE WRONG VALUE, THEN GO BACK INTO IDLE MODE
                                    iStep = 930
                                    oX10private.State = X10_TRANSMIT_STATE_IDLE
                                    iStep = 940
                                End If
                                iStep = 950
                            Case Else
                                iStep = 960
                        End Select
                        iStep = 970
                        oX10private = Nothing

                        oX10 = Nothing
                        ' CM11ATimer was stopped on entry, so this push sends the step the head's
                        ' new state needs right away. A fresh address header still waits out the
                        ' serial quiet period.
                        SendCM11A("", 0, 0, False)
                        iStep = 990
                    Else
                        ' IF WE GET A STRAY CLOCK REQUEST WHEN THERE IS
                        ' NO COMMAND QUEUED, PROCESS IT
                        If b = X10_INTERFACE_CLOCK_REQUEST Then
                            iStep = 1000
                            Call SendClockAck()
                            iStep = 1010
                        Else
                            iStep = 1020
                        End If
                    End If

                End If
            End If

        Catch ex As Exception
            iStep = 1040
            Common.hsWritelogEx("dalraTo", "ReceiveX10 character", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps one entry per address: an address already waiting only has its TimeSent refreshed and
    ''' keeps its stored entry. Otherwise the given entry is stamped and stored as it is. Starts the
    ''' 2.2-second scan if it is not already running.
    ''' </summary>
    Private Sub UpdateCM11AStatusCollection(ByRef oX10 As X10Queue)

        Dim sDC As String
        Dim iStep As Integer

        Try
            Dim bRestartCM11AStatusTimer As Boolean

            iStep = 20
            sDC = oX10.DC
            iStep = 30
            bRestartCM11AStatusTimer = False


            SyncLock GlobalData.CM11AStatusResponseCollection.SyncRoot
                Try
                    If GlobalData.CM11AStatusResponseCollection.ContainsKey(sDC) = True Then
                        GlobalData.CM11AStatusResponseCollection.Item(sDC).TimeSent = Date.Now
                    Else
                        iStep = 130
                        oX10.TimeSent = Date.Now

                        iStep = 140
                        GlobalData.CM11AStatusResponseCollection.Add(sDC, oX10)

                        iStep = 150
                    End If
                Catch ex As Exception
                    Common.hsWritelogEx("dalraTo", "UpdateCM11AStatusCollection", ex.Message)
                End Try
            End SyncLock
            iStep = 160
            If CM11AStatusTimer.Enabled = False Then
                iStep = 170
                CM11AStatusTimer.Interval = 2200
                iStep = 180
                CM11AStatusTimer.Start()

                iStep = 190
            End If
        Catch ex As Exception
            iStep = 210
            Common.hsWritelogEx("dalraTo", "UpdateCM11AStatusCollection oX10 Nothing=" & (oX10 Is Nothing), ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Field-by-field copy, so the status collection and the command queue can hold separate
    ''' objects for the same command.
    ''' </summary>
    Private Function CopyX10Queue(ByVal oSource As X10Queue) As X10Queue
        Dim oCopy As New X10Queue
        With oCopy
            .Command_Renamed = oSource.Command_Renamed
            .DC = oSource.DC
            .Header = oSource.Header
            .Retry = oSource.Retry
            .RetryCommand = oSource.RetryCommand
            .State = oSource.State
            .Status = oSource.Status
            .StatusRetry = oSource.StatusRetry
            .Tag = oSource.Tag
            .TimeSent = oSource.TimeSent
        End With
        Return oCopy
    End Function

    ''' <summary>
    ''' Decodes a completed upload. Byte 0 is a bit map: bit i set marks byte i + 1 as a function
    ''' byte, and clear marks it as an address. Addresses accumulate in x10AddressCollection until a
    ''' function byte arrives, which is then applied to each of them.
    ''' </summary>
    Private Sub ProcessReceivedX10Command()
        Dim i As Short
        Dim iStatus As Short
        Dim iDim As Short
        Dim v As Byte
        Dim iMyX10Level As Short
        Dim sMyX10House As String
        Dim iMyX10Device As String
        Dim iMyX10Command As Short
        Dim xCommand() As Byte = Nothing
        Dim iTotalMessageSize As Short
        Dim iBit As Short
        Dim iStep As Integer

        Try

            ' SEE IF THIS IS A COMMAND OR A STATUS MESSAGE


            SyncLock x10ReceiveCommandQueue.SyncRoot
                Try
                    iStep = 40
                    ' The whole upload is taken out under the lock; an empty queue ends
                    ' processing.
                    iTotalMessageSize = CShort(x10ReceiveCommandQueue.Count)
                    If iTotalMessageSize = 0 Then
                        Exit Sub
                    End If

                    iDim = iTotalMessageSize - 1

                    ReDim xCommand(iDim)

                    For i = 0 To iTotalMessageSize - 1
                        xCommand(i) = CByte(x10ReceiveCommandQueue.Dequeue)
                    Next i
                Catch ex As Exception
                    Common.hsWritelogEx("dalraTo", "ProcessReceivedX10Command", ex.Message)
                End Try
            End SyncLock

            If Not xCommand Is Nothing Then
                v = xCommand(0)
            Else
                v = 0
            End If

            iStep = 50
            ' A zero bit map means every byte is an address. All are added and wait for a function
            ' byte in a later upload.
            If v = 0 Then
                iStep = 60
                ' FOR ALL UNITS THAT FIT IN A MASK POSITION, SET THE HOUSE CODE
                For i = 1 To iDim
                    iStep = 70
                    x10AddressCollection.Add(xCommand(i))
                    iStep = 80
                Next i
                iStep = 90
            Else
                iStep = 100
                iBit = -1
                iStep = 110
                ' Bit iBit is visited only while data byte iBit + 1 exists, and the loop stops
                ' after bit 7. Worked: upload {&H02, &H66, &H62} has size 3; bit 0 is clear, so
                ' &H66 is added as an address; bit 1 is set, so &H62 And &HF = 2 is the function.
                While ((iBit + 2) < iTotalMessageSize) And iBit < 7
                    iStep = 120
                    iBit += 1
                    iStep = 130
                    If (CByte(Val(Mask(iBit))) And v) = 0 Then
                        iStep = 140
                        If iTotalMessageSize > iBit + 1 Then
                            iStep = 150
                            x10AddressCollection.Add(xCommand(iBit + 1))
                            iStep = 160
                        Else
                            iStep = 170
                            Common.EchoText("X10 IN | x10 interface error, mask position is beyond length of packet")
                            iStep = 180
                            Exit While
                        End If
                        iStep = 200
                    Else
                        iStep = 210
                        iMyX10Command = CShort(xCommand(iBit + 1) And &HF)
                        iStep = 220
                        For Each b As Byte In x10AddressCollection
                            iStep = 230
                            iStatus = b
                            iStep = 240
                            ' Worked for &H66: high nibble 6 gives ReverseLookup(6) = "A" as the
                            ' house, and low nibble 6 gives "A" again, position 0, so unit 1; the
                            ' address becomes "A1".
                            sMyX10House = ReverseLookup(Int(iStatus / 16))
                            iStep = 250
                            iMyX10Device = (Asc(ReverseLookup((iStatus) And &HF)) - 65) + 1
                            iStep = 260
                            ' Functions 4 and 5 carry a level in the next byte, which is consumed
                            ' by advancing iBit; when that byte is missing, the level is 0.
                            If iMyX10Command = 4 Or iMyX10Command = 5 Then
                                iStep = 270
                                If iTotalMessageSize > iBit + 2 Then
                                    iStep = 280
                                    iMyX10Level = CShort(21000 / xCommand(iBit + 2))
                                    iStep = 290
                                    iBit += 1
                                    iStep = 300
                                Else
                                    iStep = 310
                                    iMyX10Level = 0
                                    iStep = 320
                                End If
                                iStep = 330
                            End If

                            iStep = 340
                            ' Only functions 2, 3, 13 and 14 change device state here: 2 and 13
                            ' mean on, 3 and 14 mean off, matching SendCM11A's use of 13 and 14.
                            If iMyX10Command = 13 Or _
                                       iMyX10Command = 14 Or _
                                       iMyX10Command = 2 Or _
                                       iMyX10Command = 3 Then
                                Dim sMyAddress As String
                                iStep = 350
                                sMyAddress = sMyX10House.ToUpper & iMyX10Device

                                ' REMOVE THE EXISTING ENTRY FOR THIS AF STATUS REQUEST SINCE WE HAVE JUST RECEIVED
                                ' THE OFFICIAL RESPONSE FROM THE DEVICE SITUATED AND THE CM11A

                                SyncLock GlobalData.CM11AStatusResponseCollection.SyncRoot

                                    ' Clearing the status wait stops CM11AStatusTimer_Tick from
                                    ' retrying this address or marking it failed.
                                    If GlobalData.CM11AStatusResponseCollection.Count > 0 Then
                                        If GlobalData.CM11AStatusResponseCollection.ContainsKey(sMyAddress) = True Then
                                            GlobalData.CM11AStatusResponseCollection.Remove(sMyAddress)
                                        End If
                                    End If
                                End SyncLock
                                iStep = 351
                                'REMOVE OUR QUEUE ENTRY
                                SyncLock GlobalData.CM11ACollection.SyncRoot
                                    ' The head is removed only when it is a command for this same
                                    ' address, since this report completes it; SendNextCM11A then
                                    ' sends whatever is at the head.
                                    If GlobalData.CM11ACollection.Count > 0 Then
                                        Dim oX10 As X10Queue = GlobalData.CM11ACollection.Peek
                                        If oX10.DC = sMyAddress Then
                                            GlobalData.CM11ACollection.Dequeue()
                                        End If
                                    End If
                                End SyncLock
                                SendNextCM11A()
                                iStep = 450
                                If RTData.rtbDebugLog Then
                                    iStep = 460
                                    Dim a(4) As String
                                    a(0) = "CM11A X10 STATUS ON/OFF Event "
                                    a(1) = sMyX10House
                                    a(2) = iMyX10Device
                                    a(3) = "="
                                    a(4) = iMyX10Command

                                    Common.hsWritelog("dalraTo Debug", String.Concat(a))
                                    iStep = 470
                                End If
                                iStep = 490
                                ' here we are actually physically changing the status of the Homeseer device to
                                ' match X10 
                                'only change the status of the HS device if necessary

                                RTData.oCommAndTimer.HSEvent2(New String() {1, iMyX10Device, sMyX10House, iMyX10Command, "0", "0"})
                                iStep = 500
                                If GlobalData.hs.isOff(sMyAddress) = False And (iMyX10Command = 14 Or iMyX10Command = 3) Then
                                    ' SET DEVICE TO OFF
                                    iStep = 510
                                    GlobalData.hs.SetDeviceStatus(sMyAddress, DeviceStatus.OFF_)

                                    iStep = 520

                                    ' SET LAST CHANGE TO NEW VALUE
                                    If RTData.rtbUpdateTimeInAutoOnly = False Or Rain8Module.Override = False Then
                                        iStep = 540
                                        GlobalData.hs.SetDeviceLastChange(sMyAddress, Date.Now)
                                        iStep = 550
                                    End If
                                    iStep = 590
                                    Database.SaveDeviceToDB(sMyAddress)

                                    iStep = 600
                                Else
                                    If GlobalData.hs.isOn(sMyAddress) = False And (iMyX10Command = 13 Or iMyX10Command = 2) Then
                                        ' SET DEVICE TO ON
                                        iStep = 610
                                        GlobalData.hs.SetDeviceStatus(sMyAddress, DeviceStatus.ON_)

                                        iStep = 620

                                        ' SET LAST CHANGE TO NEW VALUE
                                        If RTData.rtbUpdateTimeInAutoOnly = False Or Rain8Module.Override = False Then
                                            iStep = 640
                                            GlobalData.hs.SetDeviceLastChange(sMyAddress, Date.Now)
                                            iStep = 650
                                        End If
                                        iStep = 690
                                        Database.SaveDeviceToDB(sMyAddress)

                                        iStep = 700
                                    End If
                                End If
                                iStep = 710
                            Else
                                If iMyX10Command = 0 Then
                                    ' ALL UNITS OFF FOR THE HOUSE CODE
                                    iStep = 720
                                End If
                            End If
                            iStep = 730

                        Next
                        iStep = 740
                        ' A fresh list after each function byte, so later functions in the same
                        ' upload need their own address bytes.
                        x10AddressCollection = New List(Of Byte)
                        iStep = 750
                    End If
                    iStep = 760
                End While

                iStep = 770
            End If

        Catch ex As Exception
            iStep = 790
            Common.hsWritelogEx("dalraTo", "ProcessReceivedX10Command", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Sends the single byte &amp;H9B and pauses 10 ms before returning. Used at start-up and
    ''' whenever the interface sends &amp;HA5.
    ''' </summary>
    Private Sub SendClockAck()
        Dim bByte() As Byte
        Dim bytes() As Byte
        bytes = New Byte() {&H9B}
        bByte = bytes
        Call SendToCM11A(bByte)

        Call Common.WaitMS(10)
    End Sub

    ''' <summary>
    ''' Scans entries whose status reply is awaited. An entry older than 15 seconds is retried once:
    ''' it leaves the collection and is queued again. If it times out again, with StatusRetry
    ''' reaching 2, its zone is marked failed and it is dropped.
    ''' </summary>
    Private Sub CM11AStatusTimer_Tick(ByVal sender As Object, ByVal eventArgs As EventArgs) Handles CM11AStatusTimer.Elapsed

        Dim oX10 As X10Queue
        Dim oX10cloned As X10Queue
        Dim sDC As String
        Dim bExit As Boolean
        Dim bDeviceTimeout As Boolean
        Dim iStep As Integer

        Try

            iStep = 20
            bExit = False
            iStep = 30
            bDeviceTimeout = False
            iStep = 40
            ' Each change to the collection ends the For Each, and the While starts the scan
            ' again, so enumeration never continues over keys just removed. The loop ends after a
            ' full pass with no overdue entry.
            While bExit = False
                iStep = 50
                iStep = 60
                bExit = True
                SyncLock GlobalData.CM11AStatusResponseCollection.SyncRoot
                    For Each sDC In GlobalData.CM11AStatusResponseCollection.Keys
                        oX10 = GlobalData.CM11AStatusResponseCollection.Item(sDC)


                        iStep = 70
                        iStep = 80
                        With oX10
                            iStep = 90
                            If DateDiff(DateInterval.Second, .TimeSent, Date.Now()) > 15 Then
                                iStep = 100
                                .State = X10_TRANSMIT_STATE_IDLE
                                iStep = 110
                                .Retry = X10_RETRY_START
                                iStep = 120
                                .StatusRetry += 1
                                iStep = 130
                                If .StatusRetry < 2 Then
                                    iStep = 140

                                    ' IF THE LOGGING OF SEND IS TURNED ON
                                    If RTData.rtbDebugLog = True Then
                                        iStep = 150
                                        Call Common.hsWritelog("dalraTo Debug", "CM11AStatusTimer Queue Add " & oX10.Tag & " Retry=" & .StatusRetry)
                                        iStep = 160
                                    End If

                                    ' The clone is queued first with Status False, so it is sent
                                    ' once and removed. The original follows with Status True and
                                    ' re-enters the collection on its closing &H55, carrying
                                    ' StatusRetry = 1.
                                    oX10cloned = CopyX10Queue(oX10)
                                    With oX10cloned
                                        .Command_Renamed = oX10.RetryCommand
                                        .State = X10_TRANSMIT_STATE_IDLE
                                        .Status = False
                                        .Tag = oX10.Tag & " Retry " & oX10.RetryCommand
                                    End With

                                    SyncLock GlobalData.CM11ACollection.SyncRoot
                                        iStep = 170
                                        GlobalData.CM11ACollection.Enqueue(oX10cloned)
                                        iStep = 171
                                        GlobalData.CM11ACollection.Enqueue(oX10)
                                    End SyncLock
                                    iStep = 180
                                    bDeviceTimeout = True
                                    iStep = 212
                                    GlobalData.CM11AStatusResponseCollection.Remove(sDC)
                                    iStep = 222
                                    bExit = False
                                    Exit For
                                End If
                                ' Second timeout for this address: report its zone as failed and
                                ' drop the status wait.
                                Call Common.TraceMessage("CM11A Status Timer", False, False)
                                iStep = 200
                                RTData.oRealTimeClass.UpdateZoneFailStatus(oX10.DC)

                                iStep = 210
                                GlobalData.CM11AStatusResponseCollection.Remove(sDC)
                                iStep = 220
                                bExit = False
                                iStep = 230
                                Exit For
                            End If
                            iStep = 260
                            iStep = 270
                        End With
                        iStep = 280
                    Next sDC
                End SyncLock
                iStep = 290
            End While
            iStep = 300
            oX10 = Nothing
            oX10cloned = Nothing
            iStep = 310
            ' The timer keeps firing every 2.2 seconds only while some status wait remains.
            CM11AStatusTimer.Enabled = GlobalData.CM11AStatusResponseCollection.Count > 0
            iStep = 320
            With CM11ATimer
                iStep = 330
                ' A retry just queued is sent at once when no handshake reply is awaited.
                If .Enabled = False And bDeviceTimeout = True Then
                    iStep = 340
                    If GlobalData.CM11ACollection.Count > 0 Then
                        iStep = 350
                        SendX10(GlobalData.CM11ACollection.Peek)
                        iStep = 360
                    End If
                    iStep = 370
                End If
                iStep = 380
            End With
        Catch ex As Exception
            iStep = 400
            Common.hsWritelogEx("dalraTo", "CM11AStatusTimer_Timer", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Disabled first so the push in CM11ATimeout finds CM11ATimer stopped and resends.
    ''' </summary>
    Private Sub CM11ATimer_Tick(ByVal sender As Object, ByVal eventArgs As EventArgs) Handles CM11ATimer.Elapsed
        CM11ATimer.Enabled = False
        Me.CM11ATimeout()

    End Sub
    ''' <summary>
    ''' One-shot: disabled on expiry. It sends the head only if no command is inside its five-second
    ''' limit.
    ''' </summary>
    Private Sub Powerline_Dead_Time_Timer_Tick(ByVal sender As Object, ByVal eventArgs As EventArgs) Handles Powerline_Dead_Time_Timer.Elapsed
        Powerline_Dead_Time_Timer.Enabled = False
        If X10Command_Timer.Enabled = False Then
            If GlobalData.CM11ACollection.Count > 0 Then
                SendX10(GlobalData.CM11ACollection.Peek)
            End If
        End If

    End Sub

    Private Sub X10Command_Timer_Tick(ByVal sender As Object, ByVal eventArgs As EventArgs) Handles X10Command_Timer.Elapsed
        SendNextCM11A()

    End Sub

    ''' <summary>
    ''' Ends the command limit and moves on. For a head stuck mid-handshake, SendX10 sends the next
    ''' step or drops the command, depending on its state.
    ''' </summary>
    Private Sub SendNextCM11A()
        X10Command_Timer.Enabled = False
        If Powerline_Dead_Time_Timer.Enabled = False Then
            If GlobalData.CM11ACollection.Count > 0 Then
                SendX10(GlobalData.CM11ACollection.Peek)
            End If
        End If
    End Sub

    Private Sub ShutdownCM11A_Port()

        If X10_Port Is Nothing Then Exit Sub

        X10_Port.Close()
        X10_Port = Nothing

    End Sub

    Private Function X10PortIsOpen() As Boolean
        If X10_Port Is Nothing Then Return False

        Return X10_Port.IsOpen
    End Function

    ''' <summary>
    ''' sPort is a COM port number; a value that is not a positive number is logged and refused. An
    ''' already open port is reused as it is, so the settings below apply only when it is closed.
    ''' </summary>
    Private Function OpenX10Port(ByVal sPort As String) As Boolean
        Dim bStatus As Boolean
        Dim iStep As Integer
        Try

            bStatus = False


            If Val(sPort) <= 0 Then
                Call Common.hsWritelog("dalraTo", "CM11A port number " & sPort & " is not valid")
                Return False
            End If

            If X10_Port Is Nothing Then
                X10_Port = New System.IO.Ports.SerialPort
            End If

            If X10_Port.IsOpen Then
                Return True
            End If

            With X10_Port
                .PortName = "COM" & sPort
                ' Line settings are 4800 baud, 8 data bits, no parity and one stop bit, with DTR
                ' and RTS raised. A threshold of 1 raises DataReceived as soon as one byte is
                ' waiting.
                .BaudRate = 4800
                .Parity = IO.Ports.Parity.None
                .DataBits = 8
                .StopBits = IO.Ports.StopBits.One
                .DtrEnable = True
                .RtsEnable = True
                .Encoding = Text.Encoding.UTF8
                .Handshake = IO.Ports.Handshake.None
                .ReceivedBytesThreshold = 1
                .WriteTimeout = 5000
                .Open()
                bStatus = .IsOpen
            End With

            Return bStatus
        Catch ex As Exception
            iStep = 390
            Common.hsWritelogEx("dalraTo", "CM11A OpenPortX10 " & sPort, ex.Message)
            Return False
        End Try
    End Function

    Private Sub SendX10Port(ByVal bytes() As Byte)

        ' Synchronous write, bounded by the 5000 ms WriteTimeout set on open.
        X10_Port.Write(bytes, 0, bytes.Length)

    End Sub

    ''' <summary>
    ''' Closes and disposes the port but leaves the field referring to it; exceptions are ignored.
    ''' </summary>
    Public Sub CloseX10Port()
        ' close the serial port
        Dim iStep As Integer
        Try

            If Not X10_Port Is Nothing Then
                X10_Port.Close()
                X10_Port.Dispose()

                iStep = 70
            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Each receive restarts the one-second quiet timer before the bytes are read, so SendX10
    ''' starts no new command until the line has been silent for a second. The local bBytes hides
    ''' the socket buffer field. A count of zero gives an empty array, which ReceiveX10 ignores.
    ''' </summary>
    Private Sub X10_Port_OnComm(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles X10_Port.DataReceived
        Dim iCount As Short
        Dim bBytes() As Byte

        With Powerline_Dead_Time_Timer
            .Stop()
            .Interval = 1000
            .Start()

        End With

        iCount = CShort(X10_Port.BytesToRead)
        ReDim bBytes(iCount - 1)
        X10_Port.Read(bBytes, 0, iCount)
        ReceiveX10(bBytes, CM11A_DATA_RECEIVED)


    End Sub

    Private Sub X10_Port_OnError(ByVal sender As Object, ByVal e As System.IO.Ports.SerialErrorReceivedEventArgs) Handles X10_Port.ErrorReceived

    End Sub

    ''' <summary>
    ''' The client is closed and released only when it reports Connected; a client that never
    ''' connected keeps its reference.
    ''' </summary>
    Private Sub ShutdownCM11A_Socket()

        If Not (Rain8X10Winsock Is Nothing) Then
            If Rain8X10Winsock.Connected Then
                Rain8X10Winsock.Close()
                Rain8X10Winsock = Nothing
            End If
        End If

        If oCM11AStream Is Nothing Then Exit Sub

        oCM11AStream.Close()
        oCM11AStream = Nothing

    End Sub

    ''' <summary>
    ''' Reports open when both the client and stream objects exist; the client's Connected state is
    ''' not checked.
    ''' </summary>
    Private Function X10SocketIsOpen() As Boolean
        If Rain8X10Winsock Is Nothing Then Return False

        If oCM11AStream Is Nothing Then
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Makes up to two passes. A pass starts BeginConnect, then checks Connected five times 200 ms
    ''' apart, and on success takes the stream and starts the read loop. The next pass finds the
    ''' client connected and returns at once, so a successful open never raises gConnectCountX10.
    ''' Each pass blocks the caller for about a second.
    ''' </summary>
    Function OpenX10Socket(ByVal sPort As String) As Boolean
        Dim iStep As Integer

        Try
            Dim bStatus As Boolean
            Dim i As Integer
            Dim iRetryOpenCount As Int16

            bStatus = False

            iRetryOpenCount = 2
            While iRetryOpenCount > 0
                iStep = 50

                If Rain8X10Winsock Is Nothing Then
                    Rain8X10Winsock = New Net.Sockets.TcpClient
                    iStep = 381

                    ' SET THE SOCKET TO NOT HAVE A SOCKET LINGER ON CLOSING
                    Dim bLinger As New Net.Sockets.LingerOption(True, 0)
                    iStep = 382
                    Rain8X10Winsock.LingerState = bLinger
                End If


                If Rain8X10Winsock.Connected Then
                    iStep = 140
                    bStatus = Not (oCM11AStream Is Nothing)
                    Return bStatus
                Else
                    ' TRY TO OPEN THE PORT

                    ' ERROR RECOVERY ENHANCEMENT
                    ' NOTICE THAT I AM NOT RETRYING IF THE SOCKET IS ALREADY
                    ' OPENED 
                    Dim iPos As Integer = InStr(sPort, ":")
                    ' Worked: for "host:5000" InStr gives 5, so Substring(0, 4) is "host" and
                    ' Substring(5) is "5000". With no colon, iPos is 0 and Substring(0, -1)
                    ' throws, which the outer Catch logs before returning False.
                    sCM11AIP = sPort.Substring(0, iPos - 1)
                    sCM11APort = sPort.Substring(iPos)

                End If


                Dim bFaultOccurred As Boolean = False
                Try
                    iStep = 141
                    If RTData.rtbDebugLog Then
                        iStep = 150
                        Common.hsWritelog("dalraTo Debug", "OpenX10Socket BeginConnect " & sPort)
                        iStep = 160
                    End If
                    iStep = 103
                    ' The connect completes on another thread in CM11AConnectWorker; this method
                    ' only polls Connected below.
                    Rain8X10Winsock.BeginConnect(sCM11AIP, CInt(sCM11APort), AddressOf CM11AConnectWorker, Rain8X10Winsock)

                Catch ex As Exception
                    ' IF YOU WANT TO DISPLAY AN ERROR MESSAGE HERE
                    ' HAVE AT IT, BUT I JUST WANT TO STOP ANY
                    ' UNHANDLED EXCEPTION FROM BEING THROWN/RETHROWN 
                    ' HERE
                    If RTData.rtbDebugLog Then
                        iStep = 391
                        Common.hsWritelogEx("dalraTo Debug", "OpenX10Socket Connect " & sPort, ex.Message)
                        ' END SPECIAL CODE
                    End If
                    bFaultOccurred = True

                End Try

                ' After BeginConnect throws, the client and stream are discarded, and the next
                ' pass builds a new client after a one-second pause.
                If bFaultOccurred Then
                    iStep = 371
                    ' SPECIAL CODE TO RESET WINSOCK IF IT THROWS AN EXCEPTION
                    iStep = 372
                    ' SPECIAL WINSOCK CODE TO MAKE SURE WINSOCK CONTROL IS 
                    ' PROPERLY deallocated FOR THE GARBAGE COLLECTION       
                    Try
                        iStep = 383
                        Rain8X10Winsock.Close()
                    Catch ex As Exception
                        If RTData.rtbDebugLog Then
                            iStep = 394
                            Common.hsWritelogEx("dalraTo Debug", "OpenRain8Net_Socket Close" & sPort, ex.Message)
                        End If
                    End Try

                    Rain8X10Winsock = Nothing

                    Try
                        If Not oCM11AStream Is Nothing Then
                            iStep = 384
                            oCM11AStream.Close()
                        End If
                    Catch ex As Exception

                    End Try
                    oCM11AStream = Nothing
                    System.Threading.Thread.Sleep(1000)
                Else

                    iStep = 104
                    ' IF WE GET TO HERE AND WE ARE AT THE END OF OUR RETRY COUNT, THEN 
                    ' WE ARE DONE
                    For i = 1 To 5
                        Try
                            iStep = 143
                            If RTData.rtbDebugLog Then
                                If Rain8X10Winsock Is Nothing Then
                                    Common.hsWritelog("dalraTo Debug", "OpenX10Socket Connected= socket is null")
                                Else
                                    iStep = 153
                                    Common.hsWritelog("dalraTo Debug", "OpenX10Socket Connected=" & Rain8X10Winsock.Connected)
                                End If
                                iStep = 163
                            End If
                        Catch ex As Exception
                            iStep = 144
                            If RTData.rtbDebugLog Then
                                iStep = 154
                                Common.hsWritelog("dalraTo Debug", "OpenX10Socket Not Available for Connection")
                                iStep = 164
                            End If
                        End Try

                        iStep = 106
                        ' The stream is taken only once Connected is seen. Its first BeginRead
                        ' starts the read loop that CM11AReadWorker continues.
                        If Rain8X10Winsock.Connected Then
                            iStep = 107
                            oCM11AStream = Rain8X10Winsock.GetStream
                            iStep = 108
                            oCM11AStream.BeginRead(bBytes, 0, bBytes.Length, AddressOf CM11AReadWorker, oCM11AStream)
                            iStep = 109
                            bStatus = Not (oCM11AStream Is Nothing)

                            iStep = 110
                            Exit For
                        Else


                            ' TRY FOR 1 Sec before giving up
                            iStep = 105
                            System.Threading.Thread.Sleep(200)
                            iStep = 112
                        End If
                    Next

                End If
                iRetryOpenCount -= 1
                iStep = 142
                If RTData.rtbDebugLog Then
                    iStep = 152
                    Common.hsWritelog("dalraTo Debug", "OpenX10Socket RetryOpenCount=" & iRetryOpenCount)
                    iStep = 162
                End If

            End While

            ' Reached only when neither pass found the client already connected at its start.
            GlobalData.gConnectCountX10 += 1

            iStep = 148
            If RTData.rtbDebugLog Then
                iStep = 158
                Common.hsWritelog("dalraTo Debug", "OpenX10Socket Returned=" & bStatus)
                iStep = 168
            End If
            Return bStatus

        Catch ex As Exception
            iStep = 390
            Common.hsWritelogEx("dalraTo", "CM11A OpenX10Socket " & sPort, ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Closes the client but keeps the reference, and releases the stream, so X10SocketIsOpen
    ''' reports closed afterwards.
    ''' </summary>
    Private Sub CloseX10Socket()


        If Not (Rain8X10Winsock Is Nothing) Then
            Rain8X10Winsock.Close()
        End If

        If oCM11AStream Is Nothing Then Exit Sub

        oCM11AStream.Close()
        oCM11AStream = Nothing

    End Sub

    Private Sub SendX10Socket(ByVal bBytes() As Byte)

        ' Every send goes through OpenX10Socket first, which returns at once when connected and
        ' otherwise tries to reconnect; if that fails, the bytes are not sent.
        If OpenX10Socket(sCM11AIP & ":" & sCM11APort) Then
            If Rain8X10Winsock Is Nothing Then Exit Sub

            If oCM11AStream.CanWrite Then
                oCM11AStream.Write(bBytes, 0, bBytes.Length)
            Else
                If RTData.rtbDebugLog Then
                    Common.hsWritelog("dalraTo", "CM11ASendData_Socket Steam cannot write")
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Completes one BeginRead. The bytes read are copied out of the shared buffer and handled
    ''' through ReceiveX10 on this callback thread; only then is the next read started on the same
    ''' stream.
    ''' </summary>
    Private Sub CM11AReadWorker(ByVal ar As System.IAsyncResult)

        Dim stream As Net.Sockets.NetworkStream
        Dim bRead As Integer
        Dim i As Integer
        Dim iStep As Integer

        Try
            If ar.AsyncState Is Nothing Then
                Exit Sub
            End If

            stream = CType(ar.AsyncState, NetworkStream)

            bRead = 0
            Try
                bRead = stream.EndRead(ar)
            Catch ex As Exception

            End Try

            ' Zero bytes means the peer closed the stream or EndRead threw. The client is closed
            ' and, unless the port was closed on purpose, reopened, which restarts the read loop.
            If bRead > 0 Then
                iStep = 91
                Dim bytes(bRead - 1) As Byte
                For i = 0 To bRead - 1
                    bytes(i) = bBytes(i)
                Next
                ReceiveX10(bytes, CM11A_DATA_RECEIVED)


                stream.BeginRead(bBytes, 0, bBytes.Length, AddressOf CM11AReadWorker, stream)
            Else
                Try
                    iStep = 111
                    Rain8X10Winsock.Close()
                Catch ex As Exception

                End Try

                iStep = 121
                If GlobalData.gRain8X10PortOpened Then
                    OpenX10Socket(sCM11AIP & ":" & sCM11APort)
                End If
            End If

        Catch ex As Exception
            iStep = 60
            Common.hsWritelogEx("dalraTo", "CM11AReadWorker", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Runs when a BeginConnect attempt completes. If it succeeded, it resets gConnectCountX10 so
    ''' CM11AQueue accepts commands again, then pushes any queued command once the stream exists.
    ''' The reestablished message is logged only after more than five opens counted without a
    ''' connection.
    ''' </summary>
    Private Sub CM11AConnectWorker(ByVal ar As System.IAsyncResult)

        Try
            ' A failed connect ends here with no other state change; the polling in OpenX10Socket
            ' then sees Connected stay False.
            CType(ar.AsyncState, Net.Sockets.TcpClient).EndConnect(ar)
        Catch ex As Exception
            Exit Sub
        End Try

        ' From here on, a dropped connection makes CM11AReadWorker reconnect.
        GlobalData.gRain8X10PortOpened = True

        If GlobalData.gConnectCountX10 > 5 Then
            Common.hsWritelog("dalraTo", "CMA11 TCP Connection has been reestablished")
        End If
        GlobalData.gConnectCountX10 = 0

        ' The stream is set by OpenX10Socket's polling, which may not have seen Connected yet; in
        ' that case nothing is pushed here. The push passes an empty address, so it queues
        ' nothing.
        If Not oCM11AStream Is Nothing Then
            Call CM11AQueue("", 0, 0, False)
        End If
    End Sub

End Class
