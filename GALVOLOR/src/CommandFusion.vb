Imports Scheduler
Imports Rain8
Imports HomeSeerAPI
Imports Microsoft.VisualBasic
Imports System
Imports System.Threading
Imports System.Net.Sockets
Imports System.Text
Imports System.Net
Imports System.Data
Imports System.Threading.Thread
Imports System.Web
Imports System.Diagnostics
Imports System.Windows.Forms
Imports System.Timers
''' <summary>
''' Runs a TCP server for touch-panel clients. WaitingForClient accepts sockets and starts one
''' ReadSocket thread per client, which queues raw text in msgList. ProcessMessages parses that text
''' into button presses and queues replies and screen updates in sendList. SendMessages drains
''' sendList onto the sockets. The Update methods compare live irrigation state with the cached
''' sShowing fields, so they queue only values that changed unless forced.
''' </summary>
Public Class CommandFusion
    ''' <summary>
    ''' One entry per accepted connection: the socket, the thread reading it, and the remote address
    ''' text. It is stored in dataHolder under its connection id.
    ''' </summary>
    Structure ClientData
        Dim structSocket As Socket
        Dim structThread As Thread
        Dim structIP As String
    End Structure
    'receiving
    Private tcpLsn As TcpListener
    ''' <summary>
    ''' Maps a Long connection id to its ClientData. Entries are added and removed under SyncLock
    ''' Me, and SendToAll and SendMsg walk or index it under the same lock.
    ''' </summary>
    Private dataHolder As Hashtable
    ''' <summary>
    ''' Runs WaitingForClient for the life of the instance.
    ''' </summary>
    Private tcpThd As Thread

    ''' <summary>
    ''' Runs ProcessMessages. Like sendThd below, it is restarted by RestartProcessing and exits
    ''' once UpdateTimer is disabled.
    ''' </summary>
    Private msgThd As Thread
    Private libraryThd As Thread
    ''' <summary>
    ''' Runs SendMessages, the only consumer of sendList.
    ''' </summary>
    Private sendThd As Thread
    Private loadingThd As Thread
    Private sIPAddress As String
    'sending
    Private msgList As Queue
    ''' <summary>
    ''' Outgoing strings queued by the Update methods and ProcessMessages. Like msgList, it is a
    ''' synchronized wrapper, so reader, processing, send and timer threads can enqueue and dequeue
    ''' at the same time.
    ''' </summary>
    Private sendList As Queue


    ''' <summary>
    ''' Set to Chr(3) in the constructor. It ends every outgoing message and splits incoming text
    ''' into separate commands.
    ''' </summary>
    Private delim As String

    'variables for holding status
    Private m_Password As String
    Private m_port As Integer

    ''' <summary>
    ''' Last next-zone and start time pushed to the panel. The -1 start value differs from every
    ''' valid zone index, so the first UpdateNextZone call always queues the image.
    ''' </summary>
    Private iNextScheduledZone As Int16 = -1
    Private iNextZoneDuration As Int16 = 0
    Private dNextScheduledTime As Date = #1/1/2000#

    ''' <summary>
    ''' The sShowing fields cache what the panel was last sent. Each Update method compares against
    ''' them and skips unchanged values unless called with bUnconditional = True.
    ''' </summary>
    Private sShowingMessage As String = ""
    Private iShowingArea As Int16 = 0
    Private iShowingZone As Int16 = 0
    Private iShowingNextZone As Int16 = 0
    Private bShowingOn As Boolean = False
    Private bShowingSkip As Boolean = False
    ''' <summary>
    ''' Holds either "Pause" or "Stop All". ProcessMessages reads it to decide what a pause press
    ''' does, and UpdateInhibits reads it to fill the last inhibit slot.
    ''' </summary>
    Private sShowingPause As String = "Pause"
    Private iInhibitArea As Int16 = 0
    Private bShowingPause As Boolean = False
    Private bShowingRunArea As Boolean = False
    Private bShowingRunZone As Boolean = False
    Private sShowingZoneDay As String = ""
    Private sShowingZoneTime As String = ""
    Private sShowingMoisture As String = ""
    Private sShowingNextMoisture As String = ""
    Private bShowingWAN As Boolean = False
    ''' <summary>
    ''' Five cached texts, one per inhibit line. UpdateInhibits sends them to ids 30 to 34.
    ''' </summary>
    Private sShowingArrInhibit() As String = {"", "", "", "", ""}
    Private iAreaMinutesRemaining As Int16 = 0
    Private iZoneMinutesRemaining As Int16 = 0
    Private iPriorInhibitCount As Int16 = 0
    Private sPriorNotification As String = ""
    Private bTimeWaterToggle As Boolean
    Private nZoneSoilLevel As Single
    Private sPriorInhibit As String = ""

    Private iAreaStatus(7) As Boolean
    Private sCurrentRunlist As String = ""
    Private bLandscape As Boolean = False
    ''' <summary>
    ''' True when the panel shows a single zone and False when it shows an area. Up and down presses
    ''' set it, and most Update and RunStop paths branch on it.
    ''' </summary>
    Private bZoneView As Boolean = False

    ''' <summary>
    ''' Selects the domain (True) or the IP (False) as host of sHTTPServer. A press on
    ''' VIEWER_SELECTED_WAN toggles it.
    ''' </summary>
    Private bWAN As Boolean = False
    Private m_ServerPort As String = "8008"
    Private m_Domain As String = ""
    Private m_IP As String

    ''' <summary>
    ''' Base URL placed in front of every image link. The ServerPort setter and UpdateWAN rebuild
    ''' it, so links queued before a rebuild keep the old host.
    ''' </summary>
    Private sHTTPServer As String

    ''' <summary>
    ''' Fires every 5 seconds. Its Enabled flag also serves as the run condition of ProcessMessages
    ''' and SendMessages, so stopping it ends both loops.
    ''' </summary>
    Private WithEvents UpdateTimer As Timers.Timer

    Private iShowingPage As Integer = 0
    Const PAGE_AREA_ON = 1000
    Const PAGE_AREA_OFF = 2000
    Const PAGE_ZONE_ON = 3000
    Const PAGE_ZONE_OFF = 4000
    ''' <summary>
    ''' Separates the joined trace lines in UpdateMessage.
    ''' </summary>
    Const LINE_BREAK As String = Chr(10)
    ''' <summary>
    ''' Milliseconds waited after each socket send and on every idle poll, to pace the panel and
    ''' keep the loops from spinning.
    ''' </summary>
    Const INTERMESSAGE_DELAY As Integer = 100
    ''' <summary>
    ''' Button ids shared by incoming press messages "d&lt;id&gt;=&lt;state&gt;" and outgoing
    ''' updates. The Update methods send text as "s&lt;id&gt;=" and a 0/1 state as "d&lt;id&gt;=".
    ''' </summary>
    Const VIEWER_LEFT As Int16 = 2
    Const VIEWER_RIGHT As Int16 = 3
    Const VIEWER_UP As Int16 = 4
    Const VIEWER_DOWN As Int16 = 5

    Const VIEWER_NEXT_IMAGE As Int16 = 12
    Const VIEWER_NEXT_DAY As Int16 = 13
    Const VIEWER_NEXT_START As Int16 = 14
    Const VIEWER_NEXT_MOISTURE As Int16 = 15

    Const VIEWER_SELECTED_MESSAGES As Int16 = 21
    Const VIEWER_SELECTED_IMAGE As Int16 = 22
    Const VIEWER_SELECTED_DAY As Int16 = 23
    Const VIEWER_SELECTED_START As Int16 = 24
    Const VIEWER_SELECTED_MOISTURE As Int16 = 25
    Const VIEWER_SELECTED_WAN As Int16 = 26
    Const VIEWER_SELECTED_SKIP As Int16 = 27
    Const VIEWER_RUN_STOP As Int16 = 28
    ''' <summary>
    ''' UpdateInhibits writes to 30 + i for i = 0 to 4, so inhibit text occupies ids 30 to 34, just
    ''' below VIEWER_PAUSE.
    ''' </summary>
    Const VIEWER_INHIBIT As Int16 = 30
    Const VIEWER_PAUSE As Int16 = 35


    Const AUTO_PROGRAM As Boolean = 0

    ''' <summary>
    ''' Shared by all instances and incremented once per accepted socket. The new value becomes the
    ''' reader thread's name and the dataHolder key, which is how ReadSocket finds its own entry.
    ''' </summary>
    Private Shared connectId As Long = 0

    '****** Source Code Begin ******
    Public WriteOnly Property Password() As String
        Set(ByVal Value As String)
            m_Password = Value
        End Set
    End Property

    ''' <summary>
    ''' Rebuilds sHTTPServer at once from whichever host bWAN currently selects. The Domain setter
    ''' only stores the value, so a new domain appears in links at the next rebuild.
    ''' </summary>
    Public WriteOnly Property ServerPort() As String
        Set(ByVal Value As String)
            m_ServerPort = Value
            If bWAN = True Then
                sHTTPServer = "http://" & m_Domain & ":" & m_ServerPort
            Else
                sHTTPServer = "http://" & m_IP & ":" & m_ServerPort
            End If

        End Set
    End Property


    Public WriteOnly Property Domain() As String
        Set(ByVal Value As String)
            m_Domain = Value
        End Set
    End Property


    Public ReadOnly Property Port() As Integer
        Get
            Port = m_port
        End Get
    End Property

    ''' <summary>
    ''' Starts listening on sIP:iPort and launches the accept thread. The refresh timer is created
    ''' but left stopped. Exceptions are logged rather than rethrown, so a bad address leaves the
    ''' instance built with no listener.
    ''' </summary>
    Public Sub New(ByVal sIP As String, ByVal iPort As Integer, ByVal sDomain As String)
        dataHolder = New Hashtable
        msgList = Queue.Synchronized(New Queue)
        sendList = Queue.Synchronized(New Queue)
        ' Must be set before any thread starts, because ReadSocket, ProcessMessages and the send
        ' paths all use it.
        delim = Chr(3)

        Try
            If rtbDebugLog = True Then
                hsWritelog("dalraTo Debug", "iViewer Start " & sIP & ":" & iPort.ToString & "/" & sDomain)
            End If
            m_port = iPort
            m_IP = sIP
            m_Domain = sDomain

            If Not tcpLsn Is Nothing Then
                tcpLsn.Stop()
                tcpLsn = Nothing
            End If
        Catch ex As Exception
            DebugMessage("dalraTo", "CommandFusion New", ex.Message)
        End Try

        Try
            'start server
            tcpLsn = New TcpListener(IPAddress.Parse(sIP), iPort)
            tcpLsn.Start()

            If Not tcpThd Is Nothing Then
                If tcpThd.ThreadState = System.Threading.ThreadState.Running Then
                    tcpThd.Abort()
                    tcpThd = Nothing
                End If
            End If
            tcpThd = New Thread(AddressOf WaitingForClient)
            tcpThd.Start()

            ' The timer stays stopped here. WaitingForClient starts it when the first client
            ' arrives, and SendToAll stops it when no client is left connected.
            Me.UpdateTimer = New System.Timers.Timer()
            With Me.UpdateTimer
                .Interval = 5000.0
                .AutoReset = True
                .Stop() 'auto start timer only when the first client connects
            End With
        Catch ex As Exception
            DebugMessage("dalraTo", "CommandFusion ProcessMessage", ex.Message)
        End Try

    End Sub


    ''' <summary>
    ''' Called when a client connects while the timer is disabled. Both loops end once the timer
    ''' stops, so each reconnection after an idle period needs fresh threads.
    ''' </summary>
    Private Sub RestartProcessing()
        ' always has two threads: one processing received messages and one sending queued messages.

        If Not msgThd Is Nothing Then
            If msgThd.IsAlive Then
                msgThd.Abort()
                msgThd = Nothing
            End If
        End If
        msgThd = New Thread(AddressOf ProcessMessages)
        msgThd.Start()


        If Not sendThd Is Nothing Then
            If sendThd.IsAlive Then
                sendThd.Abort()
                sendThd = Nothing
            End If
        End If
        sendThd = New Thread(AddressOf SendMessages)
        sendThd.Start()
    End Sub

    ''' <summary>
    ''' The periodic refresh passes False, so only values that changed since the last send are
    ''' queued.
    ''' </summary>
    Private Sub UpdateTimer_Tick(ByVal sender As Object, ByVal eventArgs As EventArgs) Handles UpdateTimer.Elapsed

        UpdateLandscape(False)
        UpdatePortrait(False)

    End Sub

    ''' <summary>
    ''' Blocks in AcceptSocket and loops forever. Any exception, such as a failed accept, is
    ''' swallowed and the loop waits for the next client.
    ''' </summary>
    Public Sub WaitingForClient()
        While True
            Try
                ' got a new connection
                Dim oClientData As ClientData
                oClientData.structSocket = tcpLsn.AcceptSocket()
                ' generate the next clientID
                Interlocked.Increment(connectId)
                oClientData.structIP = CType(oClientData.structSocket.RemoteEndPoint, IPEndPoint).Address.ToString
                oClientData.structThread = New Thread(AddressOf ReadSocket)
                oClientData.structThread.Name = connectId.ToString

                ' The timer must be enabled before RestartProcessing. Both new loops test
                ' UpdateTimer.Enabled first and would return at once otherwise.
                If Not UpdateTimer.Enabled Then
                    UpdateTimer.Start()
                    RestartProcessing()
                End If
                ' Add it to the dictionary so we can get it back in the callback
                SyncLock Me
                    ' The entry is added before the thread starts, so ReadSocket's lookup by
                    ' thread name finds it.
                    dataHolder.Add(connectId, oClientData)
                End SyncLock
                oClientData.structThread.Start()

            Catch ex As Exception

            End Try

        End While

    End Sub

    ''' <summary>
    ''' Per-client reader. Each Receive result is queued as a CFMessage with id, address and arrival
    ''' time. A zero-length read means the peer closed; that or any exception ends the loop. The
    ''' client is then removed from dataHolder and its socket closed.
    ''' </summary>
    Public Sub ReadSocket()
        Dim oClientData As ClientData
        Dim data As Byte()
        Dim lClientID As Long

        ' Arguments are placed in a hash for future expansion
        lClientID = CLng(Thread.CurrentThread.Name)
        oClientData = CType(dataHolder(lClientID), ClientData)
        Dim mySocket = oClientData.structSocket
        Dim length As Integer = 0
        Dim sInIP = oClientData.structIP

        While True
            Try
                If mySocket Is Nothing Then Exit While
                If Not (mySocket.Connected) Then Exit While
                ' Byte(100) gives 101 bytes, because VB sizes arrays by upper bound. Longer input
                ' arrives in several reads, each queued as its own CFMessage, and the whole buffer
                ' is decoded, not just the first length bytes.
                data = New Byte(100) {}
                length = mySocket.Receive(data, data.Length, 0)
                If length > 0 Then
                    msgList.Enqueue(New CFMessage(Encoding.ASCII.GetString(data), lClientID, sInIP, Now))
                Else
                    Exit While
                End If
            Catch ex As Exception

                Exit While
            End Try
        End While

        ' Removal is locked so it cannot interleave with SendToAll enumerating dataHolder.Values.
        SyncLock Me
            dataHolder.Remove(lClientID)
        End SyncLock
        If Not mySocket Is Nothing Then mySocket.Close()

    End Sub

    ''' <summary>
    ''' Encodes msg plus delim once and writes it to every connected client under the lock. A
    ''' SocketException from one client is ignored so the others still receive. When no client is
    ''' connected, the timer stops, which also ends both processing loops at their next check.
    ''' </summary>
    Private Sub SendToAll(ByVal msg As String)
        Dim data As Byte() = System.Text.Encoding.Default.GetBytes(msg & delim)
        Dim bHaveClient As Boolean = False
        Try
            SyncLock Me
                For Each oClientData As ClientData In dataHolder.Values
                    Try
                        If (oClientData.structSocket.Connected) Then
                            bHaveClient = True
                            If rtbDebugLog = True Then
                                hsWritelog("dalraTo Debug", "iViewer to " & oClientData.structIP & " " & Now.ToString("hh:mm:ss.fff") & " " & Replace(msg, delim, "|"))
                            End If
                            oClientData.structSocket.Send(data, data.Length, 0)
                        End If
                    Catch SocketEx As SocketException
                    End Try

                Next
            End SyncLock
            If bHaveClient = False Then UpdateTimer.Stop()
        Catch ex As Exception
            DebugMessage("dalraTo", "CommandFusion SendToAll", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Sends to one client only, and only while its id is still in dataHolder and its socket
    ''' reports Connected. Used for the password and heartbeat replies.
    ''' </summary>
    Private Sub SendMsg(ByVal msg As String, ByVal clientID As Long)
        Dim data As Byte() = System.Text.Encoding.Default.GetBytes(msg & delim)
        Try
            SyncLock Me
                If dataHolder.ContainsKey(clientID) Then
                    If dataHolder(clientID).structSocket.Connected Then
                        If rtbDebugLog Then
                            hsWritelog("dalraTo Debug", "iViewer to Client " & clientID.ToString & " " _
                                & Now.ToString("hh:mm:ss.fff") & " " & Replace(msg, delim, "|"))
                        End If
                        dataHolder(clientID).structSocket.Send(data, data.Length, SocketFlags.None)
                    End If
                End If
            End SyncLock

        Catch SocketEx As SocketException
            DebugMessage("dalraTo", "CommandFusion SendMsgSocket", SocketEx.Message)
        Catch ex As Exception
            DebugMessage("dalraTo", "CommandFusion SendMsg Client " & clientID.ToString & " " & msg, ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Drains all of sendList on each pass. Replies tagged h=1 or p=ok go to the one client whose
    ''' id follows the tag. Messages containing ".jpg" go out one at a time with a pause. All other
    ''' text is concatenated and sent as one block after the loop, so it reaches the panel after the
    ''' images from the same pass.
    ''' </summary>
    Private Sub SendMessages()
        While UpdateTimer.Enabled
            Try
                If sendList.Count > 0 Then
                    Dim sBuilder = New Text.StringBuilder
                    While sendList.Count > 0
                        Dim sMsg As String = CType(sendList.Dequeue(), String)
                        If sMsg <> "" Then
                            ' The tag parsing depends on delim being appended here. For "h=142"
                            ' plus delim (length 6), Substring(3, 6 - 4) yields "42". For "p=ok7"
                            ' plus delim, Substring(4, 6 - 5) yields "7".
                            sMsg = sMsg & delim
                            If sMsg.Substring(0, 3) = "h=1" Then
                                ' format: h=1<clientID>
                                SendMsg("h=1", CType(sMsg.Substring(3, sMsg.Length - 4), Long))
                            ElseIf sMsg.Substring(0, 4) = "p=ok" Then
                                ' format: p=ok<clientID>
                                SendMsg("p=ok", CType(sMsg.Substring(4, sMsg.Length - 5), Long))
                            ElseIf InStr(sMsg, ".jpg") = 0 Then
                                sBuilder.Append(sMsg)
                            Else
                                SendToAll(sMsg)
                                ' Each image send is paced by INTERMESSAGE_DELAY. The Finally adds
                                ' another delay per pass.
                                Application.DoEvents()
                                Thread.Sleep(INTERMESSAGE_DELAY)
                            End If
                        End If
                    End While
                    If sBuilder.Length > 0 Then
                        SendToAll(sBuilder.ToString())
                        Application.DoEvents()
                        Thread.Sleep(INTERMESSAGE_DELAY)
                    End If
                End If
            Catch ex As Exception
                DebugMessage("dalraTo", "CommandFusion SendMessages", ex.Message)
            Finally
                Thread.Sleep(INTERMESSAGE_DELAY)
            End Try
        End While
    End Sub

    ''' <summary>
    ''' Writes s1 and s2 under a fixed log heading, only while debug logging is on.
    ''' </summary>
    Private Sub DebugMessage(ByVal s0 As String, ByVal s1 As String, ByVal s2 As String)
        If rtbDebugLog = True Then hsWritelogNoBlinkEx("dalraTo Debug", s1, s2)
    End Sub


    ''' <summary>
    ''' Dequeues one CFMessage per pass and splits it on delim, so a single read can carry several
    ''' commands. Each part is dispatched by prefix in the order p=, i=, d, a, m, h=. When the queue
    ''' is empty, the thread sleeps and polls again.
    ''' </summary>
    Private Sub ProcessMessages()
        While UpdateTimer.Enabled
            Dim msg As CFMessage
            Dim msgParts As String()
            Dim sValue As String
            Dim bContinue As Boolean
            Dim iZoneIndex As Int16
            Dim iValue As Integer
            Try
                If msgList.Count <> 0 Then
                    Try
                        msg = CType(msgList.Dequeue(), CFMessage)
                        If rtbDebugLog = True Then
                            hsWritelog("dalraTo Debug", "iViewer from " & msg.clientID.ToString & " " & Now.ToString("hh:mm:ss.fff") & " " & Replace(msg.MsgString.Trim(), delim, "|"))
                        End If
                        Try
                            msgParts = msg.MsgString.Trim().Split(delim)
                            For Each sPart As String In msgParts
                                If sPart <> "" Then
                                    bContinue = True
                                    iZoneIndex = -1
                                    If sPart.StartsWith("p=") Then
                                        sValue = sPart.Substring(2)
                                        ' A match queues "p=ok<clientID>", which SendMessages
                                        ' routes back to that client alone.
                                        If sValue = m_Password Then
                                            sendList.Enqueue("p=ok" & msg.clientID.ToString)
                                        Else
                                            ' no password error msg defined, so a wrong password gets no reply and the panel is not let in
                                        End If

                                    ElseIf sPart.StartsWith("i=") Then
                                        'Return Screen prior to timeout
                                        If bZoneView Then UpdateLandscape(True) Else UpdatePortrait(True)
                                    ElseIf sPart.StartsWith("d") Then
                                        ' format "d<ButtonID>=<ButtonState>"
                                        Dim b As String
                                        Dim iButtonID As Int16
                                        ' For "d28=1", IndexOf("=") is 3, so Substring(1, 2) gives
                                        ' id 28 and the state is "1". A non-numeric state becomes
                                        ' 0, and only states above 0 act, so release messages
                                        ' ("=0") are ignored.
                                        iButtonID = CType(sPart.Substring(1, sPart.IndexOf("=") - 1), Int16)
                                        b = sPart.Substring(sPart.IndexOf("=") + 1)
                                        If IsNumeric(b) Then
                                            iValue = CType(b, Integer)
                                        Else
                                            iValue = 0
                                        End If
                                        If iValue > 0 Then
                                            If iButtonID = VIEWER_RUN_STOP Then
                                                ' Run/stop acts on the shown zone or area. The
                                                ' forced refresh then pushes the new run state and
                                                ' remaining-time text.
                                                If bZoneView Then RunStopZone(iValue) Else RunStopArea(iValue)
                                                UpdateSelectedZone(True)
                                            ElseIf iButtonID = VIEWER_SELECTED_SKIP Then
                                                If rtbZoneStopTomorrow = False Then
                                                    oRealTimeClass.StopTomorrow()
                                                Else
                                                    oRealTimeClass.StartTomorrow()
                                                End If
                                                UpdateSkip(True)
                                            ElseIf iButtonID = VIEWER_PAUSE Then
                                                ' While the label reads "Stop All", a press calls
                                                ' StopNow and sets rtbASPManualStop. Otherwise, a
                                                ' press when rtbASPStop is False stops everything
                                                ' and sets the flag, and a press when it is True
                                                ' calls ResumeNow.
                                                If sShowingPause <> "Stop All" Then
                                                    If rtbASPStop = False Then
                                                        StatusASP.StopAllNow(False)
                                                        FormatHTML(26, "", True)
                                                        rtbASPStop = True
                                                    Else
                                                        StatusASP.ResumeNow()
                                                    End If
                                                Else
                                                    rtbASPManualStop = True
                                                    oRealTimeClass.StopNow()
                                                End If
                                                UpdatePause(True)
                                            ElseIf iButtonID = VIEWER_SELECTED_WAN Then
                                                ' UpdateWAN sees the toggled flag, rebuilds
                                                ' sHTTPServer and echoes the new state.
                                                bWAN = Not bWAN
                                                UpdateWAN(True)

                                            ElseIf iButtonID = VIEWER_DOWN Then
                                                ' Down selects area view and up selects zone view.
                                                ' NewLandscape then pushes the label, image and
                                                ' values for the current selection in that view.
                                                bZoneView = False
                                                NewLandscape()

                                            ElseIf iButtonID = VIEWER_UP Then
                                                bZoneView = True
                                                NewLandscape()
                                            ElseIf iButtonID = VIEWER_RIGHT Then
                                                ' Steps iShowingZone forward, wrapping past
                                                ' rtiZoneUbound to 0, and skips zones with a
                                                ' negative area or auto mode disabled. iZoneIndex
                                                ' caps the attempts at rtiZoneUbound + 1. With
                                                ' rtiZoneUbound = 3 and no usable zone, four steps
                                                ' bring the selection back where it started and
                                                ' nothing is sent.
                                                If bZoneView Then
                                                    ' increment showing zone
                                                    Do While bContinue = True
                                                        iZoneIndex = iZoneIndex + 1
                                                        bContinue = (iZoneIndex < rtiZoneUbound)
                                                        iShowingZone = iShowingZone + 1
                                                        If iShowingZone > rtiZoneUbound Then iShowingZone = 0
                                                        If rtiZoneArea(iShowingZone) >= 0 Then
                                                            If rtbZoneAutoDisable(iShowingZone) = False Then
                                                                NewLandscape()
                                                                bContinue = False
                                                                Exit Do
                                                            End If
                                                        End If
                                                    Loop
                                                Else

                                                    ' increment showing area
                                                    Do While bContinue = True
                                                        iZoneIndex = iZoneIndex + 1
                                                        bContinue = (iZoneIndex < rtiZoneUbound)
                                                        iShowingArea = iShowingArea + 1
                                                        If iShowingArea > 7 Then iShowingArea = 0
                                                        If rtbAreaIsUsed(iShowingArea) = True Then
                                                            For iIndex As Integer = 0 To rtiZoneUbound
                                                                If rtbZoneAutoDisable(iIndex) = False Then
                                                                    NewLandscape()
                                                                    bContinue = False
                                                                    Exit For
                                                                End If
                                                            Next
                                                        End If
                                                    Loop
                                                End If


                                            ElseIf iButtonID = VIEWER_LEFT Then
                                                ' Mirrors the right-arrow search in reverse,
                                                ' wrapping from 0 up to rtiZoneUbound.
                                                If bZoneView Then
                                                    ' decrement showing zone
                                                    Do While bContinue = True
                                                        iZoneIndex = iZoneIndex + 1
                                                        bContinue = (iZoneIndex < rtiZoneUbound)
                                                        iShowingZone = iShowingZone - 1
                                                        If iShowingZone < 0 Then iShowingZone = rtiZoneUbound
                                                        If rtiZoneArea(iShowingZone) >= 0 Then
                                                            If rtbZoneAutoDisable(iShowingZone) = False Then
                                                                NewLandscape()
                                                                bContinue = False
                                                                Exit Do
                                                            End If
                                                        End If
                                                    Loop

                                                Else

                                                    ' decrement showing area
                                                    Do While bContinue = True
                                                        iZoneIndex = iZoneIndex + 1
                                                        bContinue = (iZoneIndex < rtiZoneUbound)
                                                        iShowingArea = iShowingArea - 1
                                                        If iShowingArea < 0 Then iShowingArea = 7
                                                        If rtbAreaIsUsed(iShowingArea) = True Then
                                                            For iIndex As Integer = 0 To rtiZoneUbound
                                                                If rtbZoneAutoDisable(iIndex) = False Then
                                                                    NewLandscape()
                                                                    bContinue = False
                                                                    Exit For
                                                                End If
                                                            Next
                                                        End If
                                                    Loop
                                                End If
                                            End If
                                        End If

                                    ElseIf sPart.StartsWith("a") Then
                                        ' auto program = <db_data>

                                    ElseIf sPart.StartsWith("m") Then
                                        ' mode - landscape or portrait
                                        Try
                                            NewLandscape()
                                            NewPortrait()
                                        Catch ex As Exception
                                        End Try
                                    ElseIf sPart.StartsWith("h=") Then
                                        ' Heartbeat reply, tagged with the client id so
                                        ' SendMessages answers only the sender.
                                        sendList.Enqueue("h=1" & msg.clientID.ToString)

                                    End If
                                End If
                            Next
                        Catch ex As Exception

                            DebugMessage("dalraTo", "CommandFusion ProcessMessages", ex.Message)
                        End Try

                    Catch ex As Exception

                    End Try
                Else
                    ' Idle pass: yield and sleep so the loop does not spin on an empty queue.
                    Application.DoEvents()
                    Thread.Sleep(INTERMESSAGE_DELAY)
                End If

            Catch ex As Exception
                DebugMessage("dalraTo", "CommandFusion ProcessMessages", ex.Message)
            End Try
        End While
    End Sub


    ''' <summary>
    ''' Queues the run button label and image for the current selection, then forces a full
    ''' landscape refresh. Area labels are one-based: iShowingArea 0 shows "Run Area 1" with image
    ''' A0.jpg. Because the image text contains ".jpg", SendMessages sends it on its own.
    ''' </summary>
    Private Sub NewLandscape()
        Dim imagePath As String
        Try
            If bZoneView Then
                imagePath = rtsZoneDeviceCode(iShowingZone)
                sendList.Enqueue("s" & VIEWER_RUN_STOP & "=Run Zone " & imagePath)
                sendList.Enqueue("s" & VIEWER_SELECTED_IMAGE & "=" & sHTTPServer & "/dalraTo/Buttons/Z" & iShowingZone & ".jpg")

            Else
                sendList.Enqueue("s" & VIEWER_RUN_STOP & "=Run Area " & (iShowingArea + 1))
                sendList.Enqueue("s" & VIEWER_SELECTED_IMAGE & "=" & sHTTPServer & "/dalraTo/Buttons/A" & iShowingArea & ".jpg")
            End If

            UpdateLandscape(True)

        Catch ex As Exception
            DebugMessage("dalraTo", "CommandFusion NewLandscape", ex.Message)
        End Try
    End Sub
    Private Sub NewPortrait()
        UpdatePortrait(True)
    End Sub

    ''' <summary>
    ''' Refreshes the next-scheduled-zone side: image, day and start, moisture, inhibits and pause.
    ''' With False, only changed values are queued.
    ''' </summary>
    Sub UpdatePortrait(ByVal bUnconditional As Boolean)

        Try
            UpdateNextZone(bUnconditional)
            UpdateNextMoisture(bUnconditional)
            UpdateInhibits(bUnconditional)
            UpdatePause(bUnconditional)
        Catch ex As Exception
            DebugMessage("dalraTo", "CommandFusion UpdatePortrait", ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Refreshes the selected-item side. Inhibits and pause also run in UpdatePortrait, but on the
    ''' timer tick the second call usually queues nothing because the caches were just updated.
    ''' </summary>
    Sub UpdateLandscape(ByVal bUnconditional As Boolean)
        Try
            UpdateWAN(bUnconditional)
            UpdateMessage(bUnconditional)
            UpdateSelectedZone(bUnconditional)
            If bZoneView Then
                UpdateMoisture(bUnconditional)
            Else
                UpdateAreaMoisture(bUnconditional)
            End If
            UpdateSkip(bUnconditional)
            UpdateInhibits(bUnconditional)
            UpdatePause(bUnconditional)
        Catch ex As Exception
            DebugMessage("dalraTo", "CommandFusion UpdateLandscape", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' LimitedPrediction is called before rtiNextScheduledZone is read. The image is resent only
    ''' when the zone changes or the refresh is forced. Day and start text are also resent when only
    ''' the scheduled time moved. A negative next zone queues nothing.
    ''' </summary>
    Private Sub UpdateNextZone(ByVal bUnConditional As Boolean)
        Dim iSelectedZone As Int16
        Dim iAreaIndex As Int16
        Dim iLastTimeSlot As Int16
        Dim sArr() As String

        Try
            TouchASP.LimitedPrediction("LEDUpdate")
            If rtiNextScheduledZone >= 0 Then
                iAreaIndex = rtiZoneArea(rtiNextScheduledZone)
                If iAreaIndex >= 0 And iAreaIndex <= 7 Then
                    iLastTimeSlot = LastValidTimeSlot(iAreaIndex)
                Else
                    iLastTimeSlot = 0
                End If
                If rtiNextScheduledZone <> iNextScheduledZone Or dZoneAutoTime(rtiNextScheduledZone) <> dNextScheduledTime Or bUnConditional = True Then
                    If (rtiNextScheduledZone <> iNextScheduledZone) Or (bUnConditional = True) Then
                        sendList.Enqueue("s" & VIEWER_NEXT_IMAGE & "=" & sHTTPServer & "/dalraTo/Buttons/Z" & rtiNextScheduledZone & ".jpg")
                    End If
                    iSelectedZone = rtiNextScheduledZone
                    iNextScheduledZone = rtiNextScheduledZone
                    dNextScheduledTime = dZoneAutoTime(rtiNextScheduledZone)
                    sArr = FormatDate(dZoneAutoTime(iSelectedZone), iSelectedZone, False)
                    ' Out of season, the formatted date is replaced by fixed text, whichever zone
                    ' is next.
                    If rtbNotInSeason = True Then
                        sArr(0) = "Shutdown"
                        sArr(1) = "N/A"
                    End If
                    sendList.Enqueue("s" & VIEWER_NEXT_DAY & "=" & sArr(0))
                    sendList.Enqueue("s" & VIEWER_NEXT_START & "=" & sArr(1))


                End If
            End If
        Catch ex As Exception
            DebugMessage("dalraTo", "CommandFusion UpdateNextZone", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' In both views, a running item shows "Remaining" and its minutes left, and an idle item shows
    ''' its next start day and time. The run/stop button state is then synced at the end. Running
    ''' minutes and idle start time share the sShowingZoneTime cache.
    ''' </summary>
    Private Sub UpdateSelectedZone(ByVal bUnconditional As Boolean)
        Dim bOn As Boolean
        Dim sStart As String
        Dim sValue As String()
        Dim sArea As String
        'Fix 2.14.0.15
        'Added dAreaStart for save earliest time for when searching by area
        Dim dAreaStart As DateTime
        Dim iAreaZone As Int16
        Dim iIndex As Int16
        Dim sRunValue As String

        Try
            If bZoneView Then
                bOn = GlobalData.hs.isOn((rtsZoneDeviceCode(iShowingZone)))
                If bOn Then
                    sStart = RemainingMinutes2(rtsZoneDeviceCode(iShowingZone), "")
                    If sStart <> sShowingZoneTime Or bUnconditional = True Then
                        sendList.Enqueue("s" & VIEWER_SELECTED_DAY & "=" & "Remaining")
                        sendList.Enqueue("s" & VIEWER_SELECTED_START & "=" & sStart & " min")
                        sShowingZoneTime = sStart
                    End If
                Else
                    sValue = FormatDate(dZoneAutoTime(iShowingZone), iShowingZone, rtbZoneManualEnable(iShowingZone))
                    If rtbNotInSeason = True Then
                        sValue(0) = "Shutdown"
                        sValue(1) = "N/A"
                    End If
                    If sValue(0) <> sShowingZoneDay Or sValue(1) <> sShowingZoneTime Or bUnconditional = True Then
                        sShowingZoneDay = sValue(0)
                        sShowingZoneTime = sValue(1)
                        sendList.Enqueue("s" & VIEWER_SELECTED_DAY & "=" & sValue(0))
                        sendList.Enqueue("s" & VIEWER_SELECTED_START & "=" & sValue(1))
                    End If
                End If
            Else
                ' area view
                sArea = rtsHouseCode & CType(45 + iShowingArea, Short)
                bOn = GlobalData.hs.isOn(sArea)
                If bOn Then
                    sStart = RemainingMinutes2(sArea, "")
                    If sStart <> sShowingZoneTime Or bUnconditional = True Then
                        sendList.Enqueue("s" & VIEWER_SELECTED_DAY & "=" & "Remaining")
                        sendList.Enqueue("s" & VIEWER_SELECTED_START & "=" & sStart & " min")
                        sShowingZoneTime = sStart
                    End If
                Else
                    '  fix 2.14.0.15
                    dAreaStart = #1/1/2099#
                    iAreaZone = -1

                    For iIndex = 0 To rtiZoneUbound
                        If rtiZoneArea(iIndex) = iShowingArea Then
                            If rtbZoneAutoDisable(iIndex) = False Then
                                If dZoneAutoTime(iIndex) < dAreaStart Then
                                    iAreaZone = iIndex
                                    dAreaStart = dZoneAutoTime(iIndex)
                                End If
                            End If
                        End If
                    Next
                    If iAreaZone >= 0 Then
                        sValue = FormatDate(dAreaStart, iAreaZone, rtbZoneManualEnable(iAreaZone))
                        If rtbNotInSeason = True Then
                            sValue(0) = "Shutdown"
                            sValue(1) = "N/A"
                        End If
                        If sValue(0) <> sShowingZoneDay Or sValue(1) <> sShowingZoneTime Or bUnconditional = True Then
                            sShowingZoneDay = sValue(0)
                            sShowingZoneTime = sValue(1)
                            sendList.Enqueue("s" & VIEWER_SELECTED_DAY & "=" & sValue(0))
                            sendList.Enqueue("s" & VIEWER_SELECTED_START & "=" & sValue(1))
                        End If
                    End If
                End If
            End If
            ' The on/off state is sent as 1 or 0 only on change or when forced. The cache is
            ' updated either way.
            If bOn <> bShowingRunZone Or bUnconditional = True Then
                If bOn Then
                    sRunValue = "1"
                Else
                    sRunValue = "0"
                End If
                sendList.Enqueue("d" & VIEWER_RUN_STOP & "=" & sRunValue)
            End If
            bShowingRunZone = bOn

        Catch ex As Exception
            DebugMessage("dalraTo", "CommandFusion UpdateSelectedZone", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Joins the trace lines with LINE_BREAK and strips the fixed prefix. The text is sent only
    ''' when it differs from the last message or the refresh is forced.
    ''' </summary>
    Private Sub UpdateMessage(ByVal bUnconditional As Boolean)
        'Fix 2.14.0.15
        Try
            Dim sMessage = Replace(Strings.Join(GlobalData.gTrace, LINE_BREAK), "dalraTo | ", "")
            If bUnconditional = True Or sMessage <> sShowingMessage Then
                sendList.Enqueue("s" & VIEWER_SELECTED_MESSAGES & "=" & sMessage)
            End If
            sShowingMessage = sMessage
        Catch ex As Exception
            DebugMessage("dalraTo", "CommandFusion UpdateMessage", ex.Message)
        End Try


    End Sub

    ''' <summary>
    ''' While the override is active, the label is "Stop All" and the button is forced off.
    ''' Otherwise the label is "Pause" and the button follows rtbASPStop. bShowingPause is only
    ''' updated in that second branch.
    ''' </summary>
    Private Sub UpdatePause(ByVal bUnconditional As Boolean)
        Dim bInhibit As Boolean

        Try
            bInhibit = Rain8Module.Override
            If bInhibit Then
                If bUnconditional = True Or sShowingPause <> "Stop All" Then
                    sShowingPause = "Stop All"
                    sendList.Enqueue("s" & VIEWER_PAUSE & "=" & sShowingPause)
                    sendList.Enqueue("d" & VIEWER_PAUSE & "=" & "0")
                End If
            Else
                If bUnconditional = True Or sShowingPause <> "Pause" Then
                    sShowingPause = "Pause"
                    sendList.Enqueue("s" & VIEWER_PAUSE & "=" & sShowingPause)
                End If
                If bUnconditional = True Or (rtbASPStop <> bShowingPause) Then
                    If rtbASPStop Then
                        sendList.Enqueue("d" & VIEWER_PAUSE & "=" & "1")
                    Else
                        sendList.Enqueue("d" & VIEWER_PAUSE & "=" & "0")
                    End If
                End If
                bShowingPause = rtbASPStop
            End If
        Catch ex As Exception
            DebugMessage("dalraTo", "CommandFusion UpdatePause", ex.Message)
        End Try


    End Sub

    ''' <summary>
    ''' Mirrors rtbZoneStopTomorrow onto the skip button as 1 or 0, queued only on change or when
    ''' forced.
    ''' </summary>
    Private Sub UpdateSkip(ByVal bUnconditional As Boolean)
        Dim sValue As String

        Try
            If bShowingSkip <> rtbZoneStopTomorrow Or bUnconditional = True Then
                If rtbZoneStopTomorrow Then
                    sValue = "1"
                Else
                    sValue = "0"
                End If
                sendList.Enqueue("d" & VIEWER_SELECTED_SKIP & "=" & sValue)
            End If
            bShowingSkip = rtbZoneStopTomorrow
        Catch ex As Exception
            DebugMessage("dalraTo", "CommandFusion UpdateSkip", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Builds a comma list from the active inhibits. Only the first "Start Time" entry is kept. An
    ''' entry of more than three words whose third word is "Time" is kept only when its second word
    ''' equals iAreaInhibit + 1. The list is then spread over five slots.
    ''' </summary>
    Private Sub UpdateInhibits(ByVal bUnconditional As Boolean)
        Dim iAreaInhibit As Int16
        Dim sName As String = ""
        Dim sBroadcast As String = ""
        Dim sInhibit As System.Collections.Generic.List(Of String)
        Dim S() As String
        Dim sTest As String()
        Dim s2 As String
        Dim i As Integer
        Dim iCountInhibits As Integer

        Try
            sInhibit = TouchASP.ActiveInhibitsCollection(iAreaInhibit)
            For Each s2 In sInhibit
                If s2 = "Start Time" Then
                    If sBroadcast = s2 Then
                        s2 = ""
                    Else
                        sBroadcast = s2
                    End If
                End If
                sTest = Split(s2, " ")
                If sTest.Length > 3 Then
                    If sTest(2) = "Time" Then 'rationalize elements of an dxp inhibit schedule
                        If sTest(1) <> CStr(iAreaInhibit + 1) Then s2 = ""
                    End If
                End If
                If s2 <> "" Then
                    If sName <> "" Then sName = sName & ", "
                    sName = sName & s2
                End If
            Next

            ' For "Rain, Wind", the split on "," gives "Rain" and " Wind", with a leading space.
            ' The count is 2, so slots 2 to 4 are blanked. ReDim Preserve to 4 drops any items
            ' past the fifth.
            S = Split(sName, ",")
            iCountInhibits = S.Length
            ReDim Preserve S(4)
            For i = iCountInhibits To 4
                S(i) = ""
            Next i
            ' While the override is active, the last slot always reads "Running Manual" and
            ' replaces any fifth inhibit.
            If sShowingPause = "Stop All" Then S(4) = "Running Manual"
            For i = 0 To 4
                If (bUnconditional = True) Or (S(i) <> sShowingArrInhibit(i)) Then
                    sendList.Enqueue("s" & CType(30 + i, Int16) & "=" & S(i))
                    sShowingArrInhibit(i) = S(i)
                End If
            Next


        Catch ex As Exception
            DebugMessage("dalraTo", "CommandFusion UpdateInhibits", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Reads measured moisture, by zone or by area as the area is set up, or calculated moisture
    ''' for other strategies. It shows a rounded percent: 0.456 shows "46 %". Math.Round rounds
    ''' halves to even, so 0.125 shows "12 %". A zone whose area is outside 0 to 7 sends nothing.
    ''' </summary>
    Private Sub UpdateMoisture(ByVal bUnconditional As Boolean)
        Dim iArea As Int16
        Dim iZone As Int16
        Dim nValue As Single
        Dim sValue As String

        Try
            iZone = iShowingZone
            iArea = rtiZoneArea(iZone)
            If iArea >= 0 And iArea < 8 Then
                If rtiAreaControlStrategy(iArea) = rtiMEASURED Then
                    If rtbAreaMoistureByZone(iArea) Then
                        nValue = rtnZoneMeasuredMoistureLevel(iZone)
                    Else
                        nValue = rtnAreaMeasuredMoistureLevel(iArea)
                    End If
                Else
                    nValue = rtnZoneCalculatedMoistureLevel(iZone)
                End If
                sValue = Math.Round((nValue * 100)) & " %"
                If sValue <> sShowingMoisture Or bUnconditional = True Then
                    sendList.Enqueue("s" & VIEWER_SELECTED_MOISTURE & "=" & sValue)
                    sShowingMoisture = sValue
                End If
            End If
        Catch ex As Exception
            DebugMessage("dalraTo", "CommandFusion UpdateMoisture", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Same source selection and formatting as UpdateMoisture, applied to the next scheduled zone
    ''' and cached separately.
    ''' </summary>
    Private Sub UpdateNextMoisture(ByVal bUnconditional As Boolean)
        Dim iArea As Int16
        Dim nValue As Single
        Dim sValue As String

        Try

            iArea = rtiZoneArea(rtiNextScheduledZone)
            If iArea >= 0 And iArea < 8 Then
                If rtiAreaControlStrategy(iArea) = rtiMEASURED Then
                    If rtbAreaMoistureByZone(iArea) Then
                        nValue = rtnZoneMeasuredMoistureLevel(rtiNextScheduledZone)
                    Else
                        nValue = rtnAreaMeasuredMoistureLevel(iArea)
                    End If
                Else
                    nValue = rtnZoneCalculatedMoistureLevel(rtiNextScheduledZone)
                End If
                sValue = Math.Round((nValue * 100)) & " %"
                If sValue <> sShowingNextMoisture Or bUnconditional = True Then
                    sendList.Enqueue("s" & VIEWER_NEXT_MOISTURE & "=" & sValue)
                    sShowingNextMoisture = sValue
                End If
            End If

        Catch ex As Exception
            DebugMessage("dalraTo", "CommandFusion UpdateNextMoisture", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Uses the area's measured level when the area measures moisture for the whole area. Otherwise
    ''' it takes the lowest calculated level among the area's zones: zones at 0.30 and 0.25 show "25
    ''' %". The 9.0 start value remains when no zone belongs to the area, and then "?" is shown.
    ''' </summary>
    Private Sub UpdateAreaMoisture(ByVal bUnconditional As Boolean)

        Dim nMoisture As Single
        Dim sValue As String
        Dim iZone As Int16

        Try
            nMoisture = 9.0
            If rtiAreaControlStrategy(iShowingArea) = rtiMEASURED And _
              rtbAreaMoistureByZone(iShowingArea) = False Then
                nMoisture = rtnAreaMeasuredMoistureLevel(iShowingArea)
                sValue = Math.Round(nMoisture * 100) & " %"
            Else
                For iZone = 0 To rtiZoneUbound
                    If rtiZoneArea(iZone) = iShowingArea Then
                        If rtnZoneCalculatedMoistureLevel(iZone) < nMoisture Then
                            nMoisture = rtnZoneCalculatedMoistureLevel(iZone)
                        End If
                    End If
                Next
                If nMoisture = 9 Then
                    sValue = "?"
                Else
                    sValue = Math.Round(nMoisture * 100) & " %"
                End If
            End If
            ' Shares sShowingMoisture with UpdateMoisture, so after a view switch the comparison
            ' is against the other view's value. NewLandscape's forced refresh resends it anyway.
            If sValue <> sShowingMoisture Or bUnconditional = True Then
                sendList.Enqueue("s" & VIEWER_SELECTED_MOISTURE & "=" & sValue)
                sShowingMoisture = sValue
            End If

        Catch ex As Exception
            DebugMessage("dalraTo", "CommandFusion UpdateAreaMoisture", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds sHTTPServer from the domain or the IP only when bWAN changed or the refresh is
    ''' forced. Images queued after this call use the new host.
    ''' </summary>
    Private Sub UpdateWAN(ByVal bUnconditional As Boolean)
        Dim sValue As String
        Try
            If bShowingWAN <> bWAN Or bUnconditional = True Then
                If bWAN = True Then
                    sHTTPServer = "http://" & m_Domain & ":" & m_ServerPort
                    sValue = "1"
                Else
                    sHTTPServer = "http://" & m_IP & ":" & m_ServerPort
                    sValue = "0"
                End If
                sendList.Enqueue("d" & VIEWER_SELECTED_WAN & "=" & sValue)
            End If
            bShowingWAN = bWAN
        Catch ex As Exception
            DebugMessage("dalraTo", "CommandFusion UpdateWAN", ex.Message)
        End Try


    End Sub
    ''' <summary>
    ''' Starts the shown area if its device reads off. Otherwise it turns that device off and stops
    ''' the area. iRun appears only in the log text.
    ''' </summary>
    Private Sub RunStopArea(ByVal iRun As Integer)
        Try
            If GlobalData.hs.isOn(rtsHouseCode & CType(45 + iShowingArea, Short)) = False Then
                oRealTimeClass.RunAreaNow(iShowingArea)
            Else
                Dim sOnDevice As String
                sOnDevice = rtsHouseCode & CType(45 + iShowingArea, Short)
                oRealTimeClass.TurnOffNow(sOnDevice)
                oRealTimeClass.StopAreaNow(iShowingArea)

            End If

        Catch ex As Exception
            DebugMessage("dalraTo", "CommandFusion RunStopArea " & iRun, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' An idle zone is marked for manual run, its failed flag is cleared, and evaluation runs at
    ''' once. A running zone is stopped. Under override, manual enable is cleared and rechecked
    ''' first.
    ''' </summary>
    Private Sub RunStopZone(ByVal iRun As Integer)

        Try
            If GlobalData.hs.isOn(rtsZoneDeviceCode(iShowingZone)) = False Then
                rtbZoneManualEnable(iShowingZone) = True
                rtbZoneManualFailed(iShowingZone) = False
                oRealTimeClass.CheckManualControl(iShowingZone)
                oRealTimeClass.WaitForEvaluateWaterNow()
            Else
                If Rain8Module.Override Then
                    rtbZoneManualEnable(iShowingZone) = False
                    oRealTimeClass.CheckManualControl(iShowingZone)
                    StopAutoModeZone(iShowingZone)
                Else
                    StopAutoModeZone(iShowingZone)
                End If
            End If
        Catch ex As Exception
            DebugMessage("dalraTo", "CommandFusion RunStopZone " & iRun, ex.Message)
        End Try


    End Sub


End Class
