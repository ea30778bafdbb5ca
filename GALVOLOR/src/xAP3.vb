' Sends and receives xAP text messages over UDP. Init picks the destination address, creates the
' sender and binds a receiver; SendXap builds messages through XapMessage, and SendToSocket writes
' every outgoing message, heartbeats included. Inbound datagrams go from UDP_AfterReceive to
' ProcessReceivedMessage, which queues header messages and drains the queue through GetMessage
' into ReadMessage. BSCTimer sends queued gBSCCollection messages one per tick, xAPResponseTimer
' resends or fails Rain8 zones whose replies are overdue, and HeartbeatTimer repeats heartbeats.
' The XapUID and XapSource setters build the heartbeat prefix, and Init builds its suffix, so both
' must run before StartHeartbeat; ShutdownXAP releases the sockets and timers.
Option Strict Off
Option Explicit On

Imports System.Threading
Imports System.Net

Public Class xAP3

    Private sHost As String
    ''' <summary>
    ''' sHost holds the destination address chosen in Init from this value, and sIP holds the
    ''' interface address, which is used here only in the debug log.
    ''' </summary>
    Private sBroadcastAddress As String
    Private sInterfaceAddress As String
    Private sHBeat1 As String
    Private sHBeat2 As String
    Private iUDPPort As Integer
    Private sMessage As String

    ' Variables for the incoming messages
    Private ReceiveCollection As New Queue(Of String)
    Private oReceiveCallback As Object = Nothing

    Private bFilterHeartbeats As Boolean = True

    Private sIP As String
    Private iHB As Short
    Private bManagingReceiveCollection As Boolean = False
    Private iReceiveMesssagesCount As Long
    Private iProcessedMesssagesCount As Long

    ''' <summary>
    ''' Keeps one drain loop of ReceiveCollection running at a time: a message that arrives during a
    ''' drain is only enqueued, and the running loop picks it up.
    ''' </summary>
    Private bBusyWithReceivedMessage As Boolean = False

    Private xAP_Retry_Count As Short = 0

    Public WithEvents BSCTimer As System.Timers.Timer
    Public WithEvents xAPResponseTimer As System.Timers.Timer
    ''' <summary>
    ''' Created in SetupTimers as a disabled 2 ms one-shot; its Elapsed handler has an empty body.
    ''' </summary>
    Private WithEvents ReceiveMessageTimer As System.Timers.Timer

    Private WithEvents HeartbeatTimer As System.Timers.Timer

    ''' <summary>
    ''' UDP_Receive's AfterReceive event drives all inbound processing, and UDP_Send carries the
    ''' destination endpoint that Init sets.
    ''' </summary>
    Private WithEvents UDP_Receive As TinyClient
    Private WithEvents UDP_Send As TinyServer

    ''' <summary>
    ''' Time of the last heartbeat sent, used to keep timer-driven heartbeats at least 30 seconds
    ''' apart.
    ''' </summary>
    Private dHeartbeatTime As DateTime

    Public Sub SetupTimers()

        ' Assigning to the WithEvents field attaches BSCTimer_Tick through its Handles clause; the
        ' timer stays stopped until other code starts it.
        BSCTimer = New System.Timers.Timer
        BSCTimer.Stop()

        iReceiveMesssagesCount = 0
        iProcessedMesssagesCount = 0

        ' One-shot and disabled, so it fires only when something enables it.
        ReceiveMessageTimer = New Timers.Timer
        With ReceiveMessageTimer
            .AutoReset = False
            .Interval = 2
            .Enabled = False
        End With
        AddHandler ReceiveMessageTimer.Elapsed, AddressOf ReceiveMessageTimer_Elapsed

        ' response timer
        xAPResponseTimer = New System.Timers.Timer

    End Sub

    ''' <summary>
    ''' Expects Init to have created both sockets. Otherwise the Stop call throws, the exception
    ''' is swallowed, and gXAPLoaded and the timer fields keep their values.
    ''' </summary>
    Sub ShutdownXAP()

        Dim lStep As Integer

        Try

            lStep = 20

            ' The queue is released first, so a datagram that arrives during shutdown makes
            ' Enqueue throw inside ProcessReceivedMessage, where the error is caught and logged.
            ReceiveCollection = Nothing

            UDP_Receive.Stop()
            UDP_Send.Dispose()

            lStep = 60

            gXAPLoaded = False

            ' the simplest thing for now, if need to have this module properly support being reloaded later, come back to visit this
            If BSCTimer IsNot Nothing Then BSCTimer.Dispose()
            If ReceiveMessageTimer IsNot Nothing Then ReceiveMessageTimer.Dispose()
            If xAPResponseTimer IsNot Nothing Then xAPResponseTimer.Dispose()
            ' The handler added with AddHandler in StartHeartbeat is removed before disposal so
            ' the disposed timer keeps no delegate to this object.
            If HeartbeatTimer IsNot Nothing Then
                RemoveHandler HeartbeatTimer.Elapsed, AddressOf HeartBeatTimer_Elapsed
                HeartbeatTimer.Dispose()
            End If
            ' Setting WithEvents fields to Nothing also detaches their Handles-clause handlers.
            BSCTimer = Nothing
            ReceiveMessageTimer = Nothing
            xAPResponseTimer = Nothing
            HeartbeatTimer = Nothing
            UDP_Send = Nothing
            UDP_Receive = Nothing

        Catch Ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Returns the port the receiver bound, or 0 if anything throws before that port is read.
    ''' </summary>
    Public Function Init() As Integer

        Dim iReturn As Integer = 0
        Dim lStep As Integer

        Try

            lStep = 60

            ' Set before any setup step, so it stays True even when socket creation fails.
            gXAPLoaded = True

            ' True only when the value equals "default" in any case, which selects gHostIP; an
            ' empty value or any other text is used as given. Nothing compares equal to "" in VB,
            ' so OrElse stops before ToLower is called on it.
            If Not (sInterfaceAddress = "" OrElse sInterfaceAddress.ToLower <> "default") Then
                ' use default interface
                sIP = gHostIP
            Else
                sIP = sInterfaceAddress
            End If

            lStep = 41

            ' "Default" selects the limited broadcast address; otherwise the value is used as
            ' given, so an empty value makes IPAddress.Parse throw and Init return 0.
            If Not (sBroadcastAddress = "" OrElse sBroadcastAddress.ToLower <> "default") Then
                lStep = 51
                sHost = "255.255.255.255"
                lStep = 61
            Else
                lStep = 71
                sHost = sBroadcastAddress
                lStep = 80
            End If

            If rtbDebugLog Then hsWritelog("dalraTo Debug", "xAP Init IP=" & sIP & ", Destination=" & sHost)

            UDP_Send = New TinyServer
            ' 3639 is the standard xAP UDP port, and every outgoing message goes to this one
            ' endpoint.
            UDP_Send.Client = New System.Net.IPEndPoint(IPAddress.Parse(sHost), 3639)
            UDP_Receive = New TinyClient

            With UDP_Receive
                ' start listening on a random port
                .Start(New System.Net.IPEndPoint(IPAddress.Loopback, 0))
                iUDPPort = .ClientPort
            End With

            iReturn = iUDPPort

            lStep = 440

            ' Completes the heartbeat body after the interval value; with port 50123 it reads
            ' linefeed, "port=50123", linefeed, "}", linefeed.
            sHBeat2 = vbLf & "port=" & CStr(iUDPPort) & vbLf & "}" & vbLf

            lStep = 261
            If bTCPDebug Then

                lStep = 271
                TCPtsoWriteLine("xAP Init Port=" & iUDPPort)
                lStep = 281
            End If

            Init = iReturn

        Catch ex As Exception

            Init = iReturn

        End Try

    End Function

    ''' <summary>
    ''' Sends at most one queued message per tick, so a full queue drains at about five messages a
    ''' second and the timer stops itself once the queue is empty.
    ''' </summary>
    Private Sub BSCTimer_Tick(Sender As Object, e As System.Timers.ElapsedEventArgs) Handles BSCTimer.Elapsed

        Dim xapMessage As xapQueuedMessage
        Dim lStep As Integer

        Try

            lStep = 20
            ' Once the queue is empty the timer stays stopped until other code starts it again.
            If gBSCCollection.Count = 0 Then
                lStep = 30
                BSCTimer.Stop()
                lStep = 40
            Else

                ' Stop followed by Start restarts the 200 ms countdown before the send, so pacing
                ' holds whatever the first interval was.
                BSCTimer.Stop()
                lStep = 50
                BSCTimer.Interval = 200
                lStep = 60
                BSCTimer.Start()

                lStep = 70

                xapMessage = gBSCCollection.Dequeue

                lStep = 90

                With xapMessage
                    lStep = 100
                    ' An empty subaddress or UID falls back to the defaults inside SendXap.
                    SendXap(.MsgTarget, .MsgClass, .MsgSection, .MsgData, .MsgSubAddress, .MsgUID)
                    lStep = 110

                End With

                lStep = 120

                xapMessage = Nothing

                lStep = 130

            End If

        Catch ex As Exception

            lStep = 150
            hsWritelogEx("dalraTo", "BSCTimer_Timer", ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Checks pending Rain8 status requests: each entry more than 15 seconds old is resent or, once
    ''' its retries are used up, reported as a zone failure and dropped.
    ''' </summary>
    Private Sub xAPResponseTimer_Tick(Sender As Object, e As System.Timers.ElapsedEventArgs) Handles xAPResponseTimer.Elapsed

        Dim b As Boolean
        Dim lStep As Integer
        Dim Zone As Integer
        Dim Rain8Unit As Short
        Dim Rain8Channel As Short

        Try

            b = True

            ' Removing an entry during For Each would break the enumeration, so after each removal
            ' the loop exits and b = True starts a fresh scan.
            Do While b

                b = False
                lStep = 20

                If Rain8NetXapResponseDictionary.Count > 0 Then

                    ' if any zones in the Rain8XAPResponseDictionary, failure to receive XAP response within 15 seconds results in either a resend or a Rain8 control failure
                    SyncLock Rain8NetXapResponseDictionary

                        lStep = 40

                        For Each kvp As KeyValuePair(Of String, xAPStatusRequest) In Rain8NetXapResponseDictionary

                            lStep = 50
                            Dim Value As xAPStatusRequest = kvp.Value
                            lStep = 60

                            ' DateDiff counts whole seconds, so an entry is overdue only from 16
                            ' seconds after its TransmitTime.
                            If DateDiff(DateInterval.Second, Value.TransmitTime, Now) > 15 Then

                                lStep = 70

                                ' Retry is decremented before the test, so an entry whose Retry is
                                ' 0 fails on its first overdue check.
                                Value.Retry = Value.Retry - 1

                                lStep = 80

                                ' Example: key "0A" gives zone 10, unit Int(9 / 8) + 1 = 2,
                                ' channel (9 Mod 8) + 1 = 2.
                                Zone = FromHex(kvp.Key)

                                lStep = 90

                                ' Zones 1 to 8 map to unit 1, and zone 9 to unit 2 channel 1; zone
                                ' 8 gives Int(7 / 8) + 1 = 1 and channel (7 Mod 8) + 1 = 8.
                                Rain8Unit = (Int((Zone - 1) / 8)) + 1
                                lStep = 100
                                Rain8Channel = ((Zone - 1) Mod 8) + 1
                                lStep = 110

                                If Value.Retry < 0 Then

                                    lStep = 120

                                    ' The failure is recorded before the entry is removed.
                                    RTData.oRain8Class.UpdateZoneRain8FailStatus(Rain8Unit, Rain8Channel)

                                    lStep = 130
                                    ' remove the xap wait for this zone
                                    Rain8NetXapResponseDictionary.Remove(kvp.Key)
                                    b = True

                                    Exit For

                                Else

                                    lStep = 150
                                    ' resend the xap message
                                    SendXap(Value.Address, "xapbsc.cmd", "output.state.1", Value.Content)
                                    lStep = 160
                                    Value.TransmitTime = Now
                                    lStep = 170

                                    lStep = 180

                                End If

                            End If

                            lStep = 190
                            Value = Nothing
                            lStep = 200
                        Next
                    End SyncLock
                    lStep = 210
                End If

            Loop

            lStep = 220
            With xAPResponseTimer
                lStep = 230
                .Interval = 10000
                lStep = 240
                ' The timer stays enabled only while requests remain, checking every 10 seconds.
                .Enabled = (Rain8NetXapResponseDictionary.Count > 0)
                lStep = 250
            End With

        Catch ex As Exception

            lStep = 270
            hsWritelogEx("dalraTo", "xAPResponseTimer_Timer", ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' The timer is a one-shot, so Stop and Start re-arm it for the next interval.
    ''' </summary>
    Private Sub HeartBeatTimer_Elapsed(Sender As Object, e As System.Timers.ElapsedEventArgs) Handles HeartbeatTimer.Elapsed

        HeartbeatTimer.Stop()

        ' DateDiff with "s" measures seconds since the last heartbeat, so a tick under 30 seconds
        ' later sends nothing.
        If DateDiff("s", dHeartbeatTime, Now) >= 30 Then
            dHeartbeatTime = Now
            SendHeartbeat(HeartbeatTimer.Interval / 1000)
        End If

        HeartbeatTimer.Start()

    End Sub

    ''' <summary>
    ''' Creates the timer only on the first call; each call then resets dHeartbeatTime and sends a
    ''' heartbeat at once, so Init and the XapUID and XapSource setters must run first.
    ''' </summary>
    Public Sub StartHeartbeat()

        If HeartbeatTimer Is Nothing Then
            HeartbeatTimer = New System.Timers.Timer

            With HeartbeatTimer
                .Enabled = False
                .Interval = 60000
                .AutoReset = False
            End With
            AddHandler HeartbeatTimer.Elapsed, AddressOf HeartBeatTimer_Elapsed
        End If

        dHeartbeatTime = Now
        HeartbeatTimer.Start()
        SendHeartbeat(60)

    End Sub

    ''' <summary>
    ''' Datagrams that arrive while rtbInitializationActive is True are dropped rather than queued,
    ''' and any error is swallowed.
    ''' </summary>
    Private Sub UDP_AfterReceive(ByVal sender As Object, ByVal e As System.EventArgs) Handles UDP_Receive.AfterReceive
        Try

            If rtbInitializationActive = True Then
                Exit Sub
            End If

            Dim sMessage As String = UDP_Receive.Message
            Dim lStep As Integer

            lStep = 30
            ProcessReceivedMessage(sMessage)

            lStep = 261
            If bTCPDebug Then

                lStep = 271
                ' Logs only the first 100 characters, with linefeeds shown as " | ".
                TCPtsoWriteLine("Winsock1 DataArrival=" & Replace(Left(sMessage, 100), vbLf, " | "))
                lStep = 281

            End If

        Catch

        End Try
    End Sub

    ''' <summary>
    ''' Counts every non-empty message, but only text starting with "xap-head" in any case is
    ''' queued. "xap-hbeat" heartbeats never reach ReadMessage, and text shorter than 8 characters
    ''' makes Substring throw, which is caught and logged.
    ''' </summary>
    Private Sub ProcessReceivedMessage(sMessage As String)

        Dim lStep As Integer
        Dim sMsg As String
        Try

            ' confirm we have a complete message before processing

            If sMessage = "" Then

                Exit Sub

            Else

                iProcessedMesssagesCount += 1
                lStep = 20

                If sMessage.Substring(0, 8).ToLower = "xap-head" Then

                    lStep = 30

                    ' Add the message to the collection
                    ReceiveCollection.Enqueue(sMessage)

                    ' Messages queued before gInitComplete is True wait in the queue and are
                    ' drained with the next header message that arrives after initialization.
                    If bBusyWithReceivedMessage = False And gInitComplete = True Then

                        lStep = 50
                        bBusyWithReceivedMessage = True
                        lStep = 60
                        ' Priming sMsg with a non-empty value makes the loop run at least once;
                        ' GetMessage returns "" when the queue is empty, which ends it.
                        sMsg = "x"
                        lStep = 70

                        Do While sMsg <> ""
                            lStep = 80
                            sMsg = GetMessage
                            lStep = 90
                            If sMsg <> "" Then
                                lStep = 100
                                ' Messages reach ReadMessage one at a time in arrival order.
                                ReadMessage(sMsg)
                                lStep = 110
                            End If
                            lStep = 120
                        Loop

                        lStep = 130

                        bBusyWithReceivedMessage = False

                    End If

                    lStep = 40
                    lStep = 51
                    lStep = 61
                    lStep = 71
                    lStep = 81

                End If
            End If

        Catch ex As Exception
            lStep = 101
            hsWritelogNoBlinkEx("dalraTo", "ProcessReceivedMessage", ex.Message)

        End Try

    End Sub

    Private Sub ReceiveMessageTimer_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles ReceiveMessageTimer.Elapsed

    End Sub

    ''' <summary>
    ''' Returns the oldest queued message, or "" when the queue is empty; empty messages are never
    ''' queued, so "" always means empty.
    ''' </summary>
    Public ReadOnly Property GetMessage() As String
        Get
            If ReceiveCollection.Count > 0 Then
                Return ReceiveCollection.Dequeue()
            Else
                Return ""
            End If
        End Get
    End Property

    Public Property FilterHeartbeats() As Boolean
        Get
            Return bFilterHeartbeats
        End Get
        Set(ByVal Value As Boolean)
            bFilterHeartbeats = Value
        End Set
    End Property

    Public Property XapClass() As String
        Get
            Return sXapClass
        End Get
        Set(ByVal Value As String)
            sXapClass = Value
        End Set
    End Property

    Public Property BroadcastAddress() As String
        Get
            Return sBroadcastAddress
        End Get
        Set(ByVal Value As String)
            sBroadcastAddress = Value
        End Set
    End Property

    Public Property InterfaceAddress() As String
        Get
            Return sInterfaceAddress
        End Get
        Set(ByVal Value As String)
            sInterfaceAddress = Value
        End Set
    End Property

    ''' <summary>
    ''' Rebuilds the heartbeat prefix from the current UID and source, choosing v=13 or v=12 from
    ''' rtbXapV13 at the moment of the set. Every "|" becomes a linefeed, including any inside the
    ''' UID or source.
    ''' </summary>
    Public Property XapSource() As String
        Get
            Return sXapSource
        End Get
        Set(ByVal Value As String)

            sXapSource = Value

            If rtbXapV13 = True Then
                sHBeat1 = Replace("xap-hbeat|{|v=13|hop=1|uid=" & sXapUID & "|class=xap-hbeat.alive|source=" & sXapSource & "|interval=", "|", vbLf)
            Else
                sHBeat1 = Replace("xap-hbeat|{|v=12|hop=1|uid=" & sXapUID & "|class=xap-hbeat.alive|source=" & sXapSource & "|interval=", "|", vbLf)
            End If

        End Set
    End Property

    Public Property XapTarget() As String
        Get
            Return sXapTarget
        End Get
        Set(ByVal Value As String)

            sXapTarget = Value

            ' Rebuilds the same heartbeat prefix, so a later change to rtbXapV13 takes effect only
            ' when one of these setters runs again.
            If rtbXapV13 = True Then
                sHBeat1 = Replace("xap-hbeat|{|v=13|hop=1|uid=" & sXapUID & "|class=xap-hbeat.alive|source=" & sXapSource & "|interval=", "|", vbLf)
            Else
                sHBeat1 = Replace("xap-hbeat|{|v=12|hop=1|uid=" & sXapUID & "|class=xap-hbeat.alive|source=" & sXapSource & "|interval=", "|", vbLf)
            End If

        End Set
    End Property

    Public Property XapUID() As String
        Get
            Return sXapUID
        End Get
        Set(ByVal Value As String)
            sXapUID = Value
            ' Also rebuilds sHead1, the header prefix up to "uid=", for the same xAP version.
            If rtbXapV13 = True Then
                sHead1 = Replace("xap-header|{|v=13|hop=1|uid=", "|", vbLf)
                sHBeat1 = Replace("xap-hbeat|{|v=13|hop=1|uid=" & sXapUID & "|class=xap-hbeat.alive|source=" & sXapSource & "|interval=", "|", vbLf)
            Else
                sHead1 = Replace("xap-header|{|v=12|hop=1|uid=", "|", vbLf)
                sHBeat1 = Replace("xap-hbeat|{|v=12|hop=1|uid=" & sXapUID & "|class=xap-hbeat.alive|source=" & sXapSource & "|interval=", "|", vbLf)
            End If
        End Set
    End Property

    ''' <summary>
    ''' The sent text is the prefix, then "60", then the port suffix, such as "interval=60" followed
    ''' by "port=50123" and the closing brace.
    ''' </summary>
    Public Sub SendHeartbeat(LongInterval As Integer)

        Dim Ex As Exception
        Dim lStep As Integer

        Try

            SendToSocket(sHBeat1 & "60" & sHBeat2)
            ' SendToSocket catches its own errors, so this line is reached even when the send
            ' fails.
            gHeartbeatCount = 1

        Catch Ex
            lStep = 200
            hsWritelogNoBlinkEx("dalraTo", "SendHeartbeat", Ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' All outgoing traffic passes through here, and send errors are logged rather than raised to
    ''' the caller.
    ''' </summary>
    Private Sub SendToSocket(sFormattedMessage As String)

        Dim lStep As Integer
        Dim ex As Exception

        Try
            lStep = 261
            If bTCPDebug Then

                lStep = 271
                TCPtsoWriteLine("xAP2 SendToSocket Host=" & sHost)
                lStep = 281

            End If


            With UDP_Send
                .SendMessage(sFormattedMessage)
            End With

        Catch ex
            lStep = 200
            hsWritelogNoBlinkEx("dalraTo", "SendToSocket", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' sData holds items separated by NUL characters, each a key and a value joined by Chr(1);
    ''' items without Chr(1) are skipped. Returns an empty string on success, or the Erl() value and
    ''' the exception message on failure.
    ''' </summary>
    Public Function SendXap(sTarget As String, sClass As String, sSection As String, sData As String, Optional sSubaddress As String = "", Optional sUID As String = "") As String

        Dim asb() As String
        Dim i As Integer
        Dim l As Integer
        Dim c As Integer
        Dim s As String
        Dim Xap As XapMessage
        Dim msg As String
        Dim ex As Exception
        Dim lStep As Integer

        Dim sLength As String

        Dim sDataLen As String

        Try

            lStep = 20

            asb = Split(sData, vbNullChar)

            lStep = 30
            Xap = New XapMessage

            lStep = 40
            Xap.MsgClass = sClass
            lStep = 50
            If sSubaddress <> "" Then
                lStep = 60
                ' With a subaddress the source becomes "source:subaddress".
                Xap.msgSource = sXapSource & ":" & sSubaddress
                lStep = 70
            Else
                lStep = 80
                Xap.msgSource = sXapSource
                lStep = 90
            End If

            lStep = 100
            If sTarget <> "" Then
                lStep = 110
                Xap.MsgTarget = sTarget
                lStep = 120
            Else
                lStep = 130
                Xap.MsgTarget = ""
                lStep = 140
            End If

            lStep = 150
            If sUID <> "" Then
                lStep = 160
                Xap.MsgUID = sUID
                lStep = 170
            Else
                lStep = 180
                Xap.MsgUID = sXapUID
                lStep = 190
            End If

            lStep = 200
            Xap.AddHeader()
            lStep = 210
            Xap.AddSection(sSection)

            lStep = 220
            For c = 0 To (asb.Length - 1)
                lStep = 230
                ' InStr is 1-based: for "level" & Chr(1) & "50" it returns 6, so Substring(0, 5)
                ' gives the key "level" and Substring(6) gives the value "50".
                l = InStr(asb(c), Chr(&H1))
                lStep = 240
                If l > 0 Then
                    lStep = 250
                    Xap.AddItem(sSection, asb(c).Substring(0, l - 1), asb(c).Substring(l))
                    lStep = 260
                Else
                    lStep = 270
                    i = 0
                    lStep = 280
                End If

                lStep = 290

            Next c

            lStep = 310
            ' xapbsc.cmd messages carry a length item. "~~~~" is replaced by the last four digits
            ' of the full message length, placeholder included, so 187 becomes "0187" and 10234
            ' becomes "0234". Replace changes every "~~~~" in the message, including any in the
            ' data.
            If sClass.ToLower = "xapbsc.cmd" Then

                lStep = 320
                Xap.AddSection("Checksum")
                lStep = 330
                Xap.AddItem("Checksum", "Length", "~~~~")
                lStep = 340
                msg = Xap.ToXap
                sDataLen = "0000" & msg.Length
                lStep = 350
                sLength = sDataLen.Substring(sDataLen.Length - 4) ' need last four digits
                lStep = 360
                msg = Replace(msg, "~~~~", sLength)
                lStep = 370
                SendToSocket(msg)
                lStep = 380
            Else
                lStep = 390
                SendToSocket(Xap.ToXap)
                lStep = 400
            End If

            lStep = 281

            If rtbDebugLog Then
                lStep = 291

                ' NUL separators are shown as "|" and Chr(1) as "~".
                hsWritelog("dalraTo Debug", "xAP Send " & sClass & " " & Replace(Replace(sData, vbNullChar, "|"), Chr(&H1), "~"))

                lStep = 301


            End If

            lStep = 420

            Xap = Nothing

            lStep = 430

            ' An empty return tells callers the message was built and handed to SendToSocket.
            s = ""

        Catch ex
            lStep = 450
            s = Erl() & " " & ex.Message

        End Try

        Return (s)

    End Function

End Class
