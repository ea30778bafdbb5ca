Option Strict On
Option Explicit On

Imports System.IO.Ports
Imports System.Math
Imports System.Net

Public Class EtherIO
    Private WithEvents EtherFlowTimer As System.Timers.Timer       ' Ther timer used to estimate output completion
    Private EtherCommandQueue As Queue

    '----------------------------------------------------------------------------------
    ' Start of variables for Rain8Net
    '----------------------------------------------------------------------------------
    Private iIndex As Short  ' the port in this instance the same as the module index for the unit
    Private sEtherIP As String
    Private sEtherPort As String

    Private bBytes(1024) As Byte          ' Buffer for reading data
    Private bSocketPortOpen As Boolean = False
    Private sOperatingStatus As String
    Private sCommandStatus As String
    Private sOperatingResult As String
    Private sEtherName As String
    Private sLastCompletedValve As String = ""
    Private bLoginAccepted As Boolean = False
    Private bLoggedIn As Boolean = False
    Private sLastCommandSent As String = ""
    Private dLastLoginTime As Date = #1/1/2000#
    Private sLastEtherError As String = ""

    ' Rain 8 Net thread variables
    Private EtherThread As Threading.Thread
    Private oThreadBusy As Sync
    Private gSendTimerEventTime As Integer
    Private WithEvents EtherRainSendTimer As System.Timers.Timer

    ' Rain 8 Net collection
    Private EtherSendCollection As New Queue
    '----------------------------------------------------------------------------------
    ' End of variables for Rain8Net
    '----------------------------------------------------------------------------------

    Public Sub New(ByVal Index As Short) 'The New method, analogous to a constructor
        iIndex = Index
        GlobalData.gLastEtherRainSend = Nothing

        EtherCommandQueue = New Queue
        EtherFlowTimer = New System.Timers.Timer()
        EtherFlowTimer.Stop()
        GlobalData.gLastEtherRainSend = Nothing

        oThreadBusy = New Sync
        oThreadBusy.Busy = False
        gSendTimerEventTime = 0

        InitializeEtherRainTimers()

    End Sub

    '****************************************************************
    ' Utility functions to aid checking the state of the device
    '****************************************************************

    Public ReadOnly Property IsBusySending() As Boolean
        Get
            Return EtherRainSendTimer.Enabled
        End Get
    End Property

    Public ReadOnly Property SendQueueIsEmpty() As Boolean
        Get
            Return (EtherSendCollection.Count = 0)
        End Get
    End Property

    Public ReadOnly Property ModuleName() As String
        Get
            Return sEtherName
        End Get
    End Property

    Public Sub ClearSendQueue()
        ' clear the collection
        SyncLock (EtherSendCollection.SyncRoot)
            While EtherSendCollection.Count > 0
                EtherSendCollection.Dequeue()
            End While
        End SyncLock

    End Sub


    '****************************************************************
    ' Functions used to control the Ether Rain ports
    '****************************************************************

    Public Function EtherRainPortIsOpen() As Boolean
        Dim iStep As Integer
        Dim e As Exception

        Try
            EtherRainPortIsOpen = DateAdd("s", 100, dLastLoginTime) > Now()

        Catch ex As Exception

            e = ex
            iStep = 120
            Common.hsWritelogEx("dalraTo", "EtherRainPortIsOpen{" & iIndex.ToString & ")", e.Message)

            EtherRainPortIsOpen = False


        End Try

    End Function

    Public Sub CloseEtherRainPort()
        Dim iStep As Integer
        Dim e As Exception

        Try
            iStep = 20

            iStep = 40

        Catch ex As Exception

            e = ex

        End Try

    End Sub

    Public Function EtherRainSendData(ByVal sCommandIn As String, ByVal sDuration As String) As Boolean
        Dim iStep As Integer
        Dim e As Exception

        Try

            ' Check if the port is open
            If Not EtherRainPortIsOpen() Then

                'Check to see if we already know its address from an earlier test
                If Not RTData.rtbEtherRainByIP Then
                    'search the network for an Ether device
                    RTData.oEtherClass.Init_Find(sEtherName)
                End If

                'Log in to the unit
                If Not EtherRainOutput("Login", sDuration) Then
                    If RTData.rtbEtherRainCommTest Then UpdateEtherCommTestStatus(4)
                    If RTData.rtbDebugLog Then Common.hsWritelog("dalraTo Debug", "EtherRainSendData{" & iIndex.ToString & ") Login Failure")
                    Return False
                End If
            End If

            ' Clear the unit if necessary
            If IsNumeric(sCommandIn) Then
                If Not (EtherRainOutput("Off", "0")) Then
                    If RTData.rtbEtherRainCommTest Then UpdateEtherCommTestStatus(3)
                    If RTData.rtbDebugLog Then Common.hsWritelog("dalraTo Debug", "EtherRainSendData{" & iIndex.ToString & ") Clear Failure")
                    Return False
                End If
            End If

            ' send the data to the unit
            EtherRainSendData = EtherRainOutput(sCommandIn, sDuration)

            Exit Function

        Catch ex As Exception

            e = ex
            iStep = 560
            Common.hsWritelogEx("dalraTo", "EtherRainSendData{" & iIndex.ToString & ") " & sCommandIn, e.Message)

        End Try

    End Function

    Private Sub UpdateEtherCommTestStatus(ByVal iFailureType As Short)
        Dim iStep As Integer
        Dim e As Exception
        Dim oCurrentUnit As Rain8Device
        Dim sUnitKey As String

        Try

            sUnitKey = RTData.rtsModuleType(6) & ":" & CStr(iIndex + 1) & ":" & GlobalData.gTestValve.ToString
            '------------------------------------------------------------------------
            ' The new dictionary way
            '------------------------------------------------------------------------
            If GlobalData.Rain8UnitDictionary.ContainsKey(sUnitKey) Then
                oCurrentUnit = GlobalData.Rain8UnitDictionary.Item(sUnitKey)

                iStep = 170
                oCurrentUnit.IncrementCommTestResult(iFailureType)
            Else
                If RTData.rtbDebugLog Then Common.hsWritelog("dalraTo Debug", "UpdateEtherCommTestStatus{" & iIndex.ToString & ") Clear Failure")
            End If
        Catch ex As Exception

            e = ex
            iStep = 560
            Common.hsWritelogEx("dalraTo", "UpdateEtherCommTestStatus{" & iIndex.ToString & ") Type=" & iFailureType.ToString, e.Message)

        End Try

    End Sub

    Public Function EtherRainOutput(ByVal sCommand As String, ByVal sDuration As String) As Boolean
        Dim iStep As Integer
        Dim bResult As Boolean = True

        Dim sEtherPort As String = GlobalData.gEtherPort(iIndex)
        Dim sCommandString As String
        Dim sStatusResult(7) As String
        Dim sBuiltCommand As String
        Dim sLoginString As String
        If sEtherPort = "" Then sEtherPort = "80"

        Try

            If sCommand = "Off" Then
                sCommandString = "http://" & GlobalData.gEtherIP(iIndex) & ":" & sEtherPort & "/result.cgi?xr=1"
                bResult = SendEtherCommand(sCommandString, True)
                If RTData.rtbDebugLog Then Common.hsWritelog("dalraTo Debug", "EtherRainOutput{" & iIndex.ToString & ") Sent " & sCommandString & ", Return " & bResult.ToString)
            ElseIf sCommand = "Status" Then
                While EtherFlowTimer.Enabled
                    System.Threading.Thread.Sleep(1000)
                End While
                sLoginString = "http://" & GlobalData.gEtherIP(iIndex) & ":" & sEtherPort & "/result.cgi?xs"
                bResult = SendEtherCommand(sLoginString, True)
                If RTData.rtbDebugLog Then Common.hsWritelog("dalraTo Debug", "EtherRainOutput{" & iIndex.ToString & ") Sent " & sLoginString & ", Return " & bResult.ToString)
            ElseIf sCommand = "Login" Then
                sLoginString = "http://" & GlobalData.gEtherIP(iIndex) & ":" & sEtherPort & "/ergetcfg.cgi?lu=admin&lp=" & RTData.rtsEtherPassword
                bLoginAccepted = False
                bResult = SendEtherCommand(sLoginString, False)
                If RTData.rtbDebugLog Then Common.hsWritelog("dalraTo Debug", "EtherRainOutput{" & iIndex.ToString & ") Sent " & Replace(sLoginString, "lp=" & RTData.rtsEtherPassword, "lp=****") & ", Return " & bResult.ToString)

            ElseIf sCommand = "Name" Then
                ' as a side effect the login also gets the name
                sCommandString = "http://" & GlobalData.gEtherIP(iIndex) & ":" & sEtherPort & "/ergetcfg.cgi?ld=" & sDuration
                bLoginAccepted = False
                bResult = SendEtherCommand(sCommandString, False)
                If RTData.rtbDebugLog Then Common.hsWritelog("dalraTo Debug", "EtherRainOutput{" & iIndex.ToString & ") Sent " & sCommandString & ", Return " & bResult.ToString)
            Else
                ' set all the commands to 0 to prevent
                sBuiltCommand = "http://" & GlobalData.gEtherIP(iIndex) & ":" & sEtherPort & "/result.cgi?xi=0:"
                sStatusResult(0) = CStr(0)
                sStatusResult(1) = CStr(0)
                sStatusResult(2) = CStr(0)
                sStatusResult(3) = CStr(0)
                sStatusResult(4) = CStr(0)
                sStatusResult(5) = CStr(0)
                sStatusResult(6) = CStr(0)
                sStatusResult(7) = CStr(0)

                ' only set the command we want
                Dim iCommandValue As Integer = CInt(Val(sCommand))
                If iCommandValue < 1 Or iCommandValue > 8 Then
                    Common.hsWritelog("dalraTo", "EtherRainOutout{" & iIndex.ToString & ") Command for Value " & sCommand & " ignored because out of range")
                    bResult = False
                Else
                    sStatusResult(iCommandValue - 1) = sDuration

                    sLastCommandSent = sCommand
                    sCommandString = sBuiltCommand & Join(sStatusResult, ":")

                    bResult = SendEtherCommand(sCommandString, True)
                    If RTData.rtbDebugLog Then Common.hsWritelog("dalraTo Debug", "EtherRainOutput{" & iIndex.ToString & ") Sent " & sCommandString & ", Return " & bResult.ToString)

                    With EtherFlowTimer
                        .Interval = iCommandValue * 1000

                        'Start the timer
                        .Start()
                    End With
                End If
            End If

            If RTData.rtbEtherRainCommTest And Not bResult Then UpdateEtherCommTestStatus(3)

            Return bResult

        Catch ex As Exception

            Dim e As Exception

            e = ex
            iStep = 560
            Common.hsWritelogEx("dalraTo", "EtherRainOutput{" & iIndex.ToString & ") " & sCommand & "/" & sDuration, e.Message)

            Return False

        End Try

    End Function

    Private Function SendEtherCommand(ByVal sURL As String, ByVal bGetStatus As Boolean) As Boolean
        Dim iStep As Integer
        Dim e As Exception
        Dim oRequest As HttpWebRequest = Nothing
        Dim oResponse As HttpWebResponse = Nothing
        Dim sResponseString As String = ""
        Dim bDone As Boolean
        Dim bSuccess As Boolean = True
        Dim iRetryCount As Short = 0

        ' hide the password when the address is written to the logs
        Dim sLogURL As String = sURL
        Dim iPasswordPos As Integer = InStr(sURL, "&lp=", CompareMethod.Binary)
        If iPasswordPos > 0 Then sLogURL = sURL.Substring(0, iPasswordPos + 3) & "****"

        Do
            Try

                bSuccess = True

                If RTData.rtbDebugLog Then Common.hsWritelog("dalraTo Debug", "SendEtherCommand{" & iIndex.ToString & ") " & sLogURL & ", GetStatus=" & bGetStatus)
                oRequest = CType(WebRequest.Create(sURL), HttpWebRequest)
                oRequest.ProtocolVersion = HttpVersion.Version10
                oRequest.ReadWriteTimeout = RTData.rtiEtherDelay

            Catch ex As Exception

                e = ex
                bSuccess = False
                If Not (sLastEtherError = e.Message) Then
                    sLastEtherError = e.Message
                    Common.hsWritelogEx("dalraTo", "EtherRainCommand{" & iIndex.ToString & ") Request to " & sLogURL, e.Message)
                End If
                iStep = 80
                iStep = 130
                iStep = 140
                iStep = 150
                iStep = 180

            End Try

            If bSuccess Then
                Try

                    oResponse = CType(oRequest.GetResponse(), HttpWebResponse)

                Catch ex As Exception

                    e = ex

                    If Not (sLastEtherError = e.Message) Then
                        sLastEtherError = e.Message
                        Common.hsWritelogEx("dalraTo", "EtherRainCommand{" & iIndex.ToString & ") Response from " & sLogURL, e.Message)
                    End If

                    bSuccess = False

                End Try

                If bSuccess Then

                    Dim sr As New System.IO.StreamReader(oResponse.GetResponseStream)
                    Dim s As String = sr.ReadLine
                    Dim bEOF As Boolean = False

                    sLastEtherError = ""
                    sResponseString = ""
                    While Not bEOF
                        sResponseString = sResponseString & s
                        s = sr.ReadLine
                        If s Is Nothing Then
                            bEOF = True
                        End If
                    End While
                    ' closing the response gives its connection back; unclosed ones use up the host's connection limit
                    oResponse.Close()

                    If RTData.rtbDebugLog Then Common.hsWritelog("dalraTo Debug", "SendEtherCommand{" & iIndex.ToString & ") Response " & sResponseString)

                    If sResponseString.Length > 0 Then
                        bDone = ProcessCommData(sResponseString, bGetStatus)

                        If bDone Then
                            ' reset the hours to now that we have a successful recent login
                            If bLoginAccepted Then
                                dLastLoginTime = Now
                            End If

                            Exit Do
                        End If
                    Else
                        ' failed because no response
                        bSuccess = False

                    End If

                    System.Threading.Thread.Sleep(1000)
                End If
            End If

            iRetryCount = CShort(iRetryCount + 1)

        Loop Until iRetryCount > 1

        If RTData.rtbEtherRainCommTest And Not bSuccess Then UpdateEtherCommTestStatus(2)

        Return bSuccess

    End Function

    Public Function ProcessCommData(ByVal sResponse As String, ByVal bGetStatus As Boolean) As Boolean
        Dim iStep As Integer
        Dim e As Exception

        Try
            Dim bStatusCapture As Boolean = False
            Dim iCharFound As Integer
            Dim iCharFound1 As Integer

            iCharFound = InStr(sResponse, "os:", CompareMethod.Binary)
            If iCharFound > 0 Then
                sOperatingStatus = CStr(sResponse.Substring(iCharFound + 3, 2))
                bStatusCapture = True
            End If

            iCharFound = InStr(sResponse, "cs:", CompareMethod.Binary)
            If iCharFound > 0 Then
                sCommandStatus = CStr(sResponse.Substring(iCharFound + 3, 2))
                If sCommandStatus <> "OK" Then
                    bStatusCapture = False
                End If
            End If

            iCharFound = InStr(sResponse, "ri:", CompareMethod.Binary)
            If iCharFound > 0 Then
                sLastCompletedValve = CStr(sResponse.Substring(iCharFound + 3, 1))
            End If

            iCharFound = InStr(sResponse, "rz:", CompareMethod.Binary)
            If iCharFound > 0 Then
                sOperatingResult = CStr(sResponse.Substring(iCharFound + 3, 2))
            End If

            ' Process the result
            If bStatusCapture And bGetStatus Then
                iStep = 480
                ProcessEtherResponse()

            Else
                iCharFound = InStr(sResponse, "un:", CompareMethod.Binary)
                If iCharFound > 0 Then
                    iCharFound = iCharFound + 3
                    iCharFound1 = InStr(iCharFound, sResponse, "<", CompareMethod.Binary)
                    If iCharFound1 > 0 Then
                        sEtherName = Trim(sResponse.Substring(iCharFound - 1, iCharFound1 - iCharFound))
                    End If
                End If


                bLoginAccepted = (InStr(sResponse, "admin", CompareMethod.Binary) > 0)
                bStatusCapture = bLoginAccepted

            End If

            Return bStatusCapture

        Catch ex As Exception

            e = ex
            iStep = 560
            Common.hsWritelogEx("dalraTo", "EtherProcessCommData{" & iIndex.ToString & ")", e.Message)

            ' Return values on error
            Return False

        End Try

    End Function

    Public Sub ProcessEtherResponse()
        Dim iStep As Integer
        Dim sLastSend() As String = {"", ""}
        Dim e As Exception


        Try
            SyncLock (EtherSendCollection.SyncRoot)
                ' Get the latest event
                iStep = 80
                If RTData.rtbDebugLog Then
                    iStep = 90
                    Common.hsWritelog("dalraTo Debug", "EtherRain{" & iIndex.ToString & ") Response, SendCollectionCount=" & CStr(EtherSendCollection.Count))
                    iStep = 100
                End If

                If EtherSendCollection.Count > 0 Then
                    Dim x As ByteQueue = CType(EtherSendCollection.Peek, ByteQueue)
                    sLastSend = x.EtherValue
                    iStep = 82
                    If RTData.rtbDebugLog Then Common.hsWritelog("dalraTo Debug", "gLast{" & iIndex.ToString & ")=" & Join(GlobalData.gLastEtherRainSend, ":") & " | " & Join(x.EtherValue, ";"))
                End If
            End SyncLock

            iStep = 110
            ' if we did not send anything then ignore the data
            If GlobalData.gLastEtherRainSend Is Nothing Then
                Common.EchoText("ETHER IN | Response discarded because no data sent")
                iStep = 120
                Exit Sub
            End If

            Dim iRowIndexOut As Short

            GlobalData.gEtherRainFound(iIndex) = 2

            If sOperatingStatus = "RD" Then
                iRowIndexOut = 0
            ElseIf sOperatingStatus = "BZ" Then
                iRowIndexOut = CShort(Val(sLastCompletedValve))
                If iRowIndexOut >= 8 Then
                    iRowIndexOut = 1
                Else
                    iRowIndexOut = CShort(1 << iRowIndexOut)
                End If
            End If

            If sOperatingStatus = "WT" Then
                iStep = 510
            ElseIf sLastSend(0) <> "Status" Then
                iStep = 510
            Else
                Rain8Module.UpdateModuleStatus(CShort(iIndex + 1), iRowIndexOut, CShort(6))
                iStep = 510
            End If

        Catch ex As Exception

            e = ex
            iStep = 670
            Common.hsWritelogEx("dalraTo", "ProcessEtherResponse{" & iIndex.ToString & ")", e.Message)

        End Try

    End Sub

    Private Sub EtherRainTimer_Tick(ByVal sender As Object, ByVal eventArgs As System.EventArgs) Handles EtherFlowTimer.Elapsed

        'Disable the timer so that it doesn't run continuously
        EtherFlowTimer.Stop()

    End Sub

    '****************************************************************
    ' Functions to support asynchronous callbacks
    '****************************************************************

    Public Sub EtherRainSend(ByVal sCommand As String, Optional ByVal sDCIn As String = "", Optional ByVal sDuration As String = "")
        Dim oByteQueue As ByteQueue
        Dim iStep As Integer
        Dim e As Exception

        Try
            iStep = 21

            ' Display debugging
            If RTData.rtbDebugLog Then
                If Not sCommand Is Nothing Then
                    iStep = 31
                    Common.hsWritelog("dalraTo Debug", "EtherRainSend{" & iIndex.ToString & ") " & sCommand & ", QueueSize=" & CStr(EtherSendCollection.Count) & ", ThreadBusy=" & oThreadBusy.Busy.ToString)

                Else
                    iStep = 32
                    Common.hsWritelog("dalraTo Debug", "EtherRainSend{" & iIndex.ToString & ") from Queue Size=" & CStr(EtherSendCollection.Count) & ", ThreadBusy=" & oThreadBusy.Busy.ToString)

                    iStep = 40
                End If

            End If
            iStep = 60

            ' See if we have a new send to process
            If Not sCommand Is Nothing Then

                SyncLock (EtherSendCollection.SyncRoot)

                    iStep = 70

                    ' build the pair of commands to send
                    oByteQueue = New ByteQueue
                    iStep = 80
                    oByteQueue.AddEther(sCommand, sDuration, sDCIn)
                    iStep = 90
                    oByteQueue.RetryCount = 2
                    iStep = 100
                    oByteQueue.index = iIndex
                    iStep = 110

                    ' this is the only point that adds to the queue EtherSendCollection
                    EtherSendCollection.Enqueue(oByteQueue) 'oByteQueue will be added to the end of the queue

                    iStep = 120
                    oByteQueue = Nothing

                End SyncLock
                iStep = 140

            End If

            ' Spawn a thread to process the queue. 
            If EtherSendCollection.Count > 0 Then
                If RTData.rtbDebugLog Then Common.hsWritelog("dalraTo Debug", "EtherRainSend ThreadStart{" & iIndex.ToString & ") Size=" & EtherSendCollection.Count.ToString & ", ThreadBusy=" & oThreadBusy.Busy.ToString)

                SyncLock (oThreadBusy.SyncRoot)
                    If Not oThreadBusy.Busy Then
                        oThreadBusy.Busy = True

                        ' startup of the send timer and the thread can alternate here due to wait delays during a thread run
                        StartSendTimer(RTData.rtiEtherDelay * 3)

                        ' start the reading and sending process
                        InitializeThread()
                    End If
                End SyncLock

            End If

            If RTData.rtbDebugLog Then Common.hsWritelog("dalraTo Debug", "EtherRainSend Exit{" & iIndex.ToString & ") Size=" & EtherSendCollection.Count.ToString & ", ThreadBusy=" & oThreadBusy.Busy.ToString)

            Exit Sub

            ' End of the strong flow controlled version

        Catch ex As Exception

            e = ex
            iStep = 700
            Common.hsWritelogEx("dalraTo", "EtherRainSend{" & iIndex.ToString & ")", e.Message)

        End Try

    End Sub

    Private Sub EtherRainSendTimer_Tick(ByVal sender As Object, ByVal eventArgs As System.EventArgs) Handles EtherRainSendTimer.Elapsed

        SyncLock (oThreadBusy.SyncRoot)
            If EtherThread Is Nothing OrElse Not EtherThread.IsAlive Then oThreadBusy.Busy = False
        End SyncLock

        EtherRainSendTimer.Stop()

    End Sub

    Private Sub ProcessEtherQueue()
        ' used by the thread to dequeue and process events
        ' the gSendTimerEventTime may be 0 at first touch then will be last time stamp + iDelay, after that on waiting for
        ' the time out to complete it will be the last valve off time + iBurstDelay, which will always be greater than
        ' Environment.Tickcount.

        Dim sResendString() As String = Nothing
        Dim sCommandString As String
        Dim sDCString As String = ""
        Dim iCurrentRemainingItems As Integer = -1
        Dim iStep As Integer
        Dim e As Exception
        Dim bInactive As Boolean = False
        Dim iAddress As Short

        Try

            While EtherSendCollection.Count > 0

                ' Delay sending the next event if necessary. If we are running here without being allowed to send,
                ' then it is simply a case of a previously queued event having finished executing. This event is allowed
                ' to send immediately.

                If RTData.rtbDebugLog Then Common.hsWritelog("dalraTo Debug", "ProcessEtherQueue{" & iIndex.ToString & ") Size=" & EtherSendCollection.Count.ToString)

                ' Get the next event from the collection
                SyncLock (EtherSendCollection.SyncRoot)
                    iStep = 190

                    'get the next item on the queue and copy it to sResendString(), but do not dequeue it yet
                    Dim ByteQueueEvent As ByteQueue = CType(EtherSendCollection.Peek, ByteQueue)
                    iStep = 200
                    iAddress = ByteQueueEvent.index
                    Try
                        Dim string1 As String() = ByteQueueEvent.RetryEther
                        If string1 Is Nothing Then
                            sResendString = Nothing
                        Else
                            sResendString = CType(string1.Clone, String())
                        End If
                        iStep = 210
                    Catch
                        sResendString = Nothing

                    End Try

                    ' run when dequeue is clear
                    sDCString = ByteQueueEvent.DC

                End SyncLock

                If Not sResendString Is Nothing Then
                    ' Save a copy for the logs
                    GlobalData.gLastEtherRainSend = sResendString


                    iStep = 380
                    StartSendTimer(RTData.rtiEtherDelay * 3)

                    iStep = 390
                    ' Send the command.  If not successful then leave it in the queue for the next try
                    If RTData.rtoEtherRain(iAddress).EtherRainSendData(GlobalData.gLastEtherRainSend(0), GlobalData.gLastEtherRainSend(1)) Then

                        If RTData.rtbDebugLog Then Common.hsWritelog("dalraTo Debug", "ProcessEtherQueue{" & iIndex.ToString & ") Sent and Dequeued " & Join(GlobalData.gLastEtherRainSend, ":") & ", Size=" & EtherSendCollection.Count.ToString)

                        ' this is the only point that removes from the collection once initiated 
                        ' we do allow a more meaningful log entry to be created if needed by the device routine
                        SyncLock EtherSendCollection.SyncRoot
                            If EtherSendCollection.Count > 0 Then
                                EtherSendCollection.Dequeue()
                            End If
                        End SyncLock
                    Else
                        If RTData.rtbDebugLog Then Common.hsWritelog("dalraTo Debug", "ProcessEtherQueue{" & iIndex.ToString & ") Sent and Failed " & Join(GlobalData.gLastEtherRainSend, ":") & ", Size=" & EtherSendCollection.Count.ToString)
                    End If


                    ' Update the event display; 
                    If Not GlobalData.gLastEtherRainSend Is Nothing Then
                        If GlobalData.gLastEtherRainSend(0) <> "Status" Then
                            Dim sValue As String = GlobalData.gLastEtherRainSend(0)

                            If IsNumeric(sValue) Then sValue = "On " & sValue

                            iStep = 490

                            Common.EchoText("ETHER(" & iAddress & ") OUT | " & sValue & ", Duration=" & GlobalData.gLastEtherRainSend(1))
                        End If

                    Else
                        If RTData.rtbDebugLog Then Common.hsWritelog("dalraTo Debug", "EtherRainSend{" & iIndex.ToString & ") sent nothing because gLastRain8NetSend is Nothing")
                    End If

                    iStep = 500

                Else
                    ' This send failure error has not been logged yet
                    If RTData.rtbDebugLog Then Common.hsWritelog("dalraTo Debug", "ProcessEtherQueue{" & iIndex.ToString & ") Not Sent with failure log and Dequeued Size=" & EtherSendCollection.Count.ToString)

                    iStep = 501
                    SyncLock EtherSendCollection.SyncRoot
                        ' dequeue as once if we have tried to send and failed we treat like success so we do not get stuck in a loop
                        iStep = 502
                        If EtherSendCollection.Count > 0 Then
                            iStep = 510
                            EtherSendCollection.Dequeue()
                            iStep = 503
                        End If

                        iStep = 520

                        ' do this if we are dropping a system only the last one
                        iStep = 530
                        If (Not GlobalData.gPollingForUnits) And (Not bInactive) Then
                            Dim iLoop1 As Short = 1
                            Dim sUnitKey As String
                            Dim sDeviceDC As String
                            While iLoop1 <= 8
                                sUnitKey = RTData.rtsModuleType(6) & ":" & CStr(iAddress + 1) & ":" & CStr(iLoop1)
                                If GlobalData.Rain8UnitDictionary.ContainsKey(sUnitKey) Then
                                    Dim oCurrentUnit As Rain8Device = GlobalData.Rain8UnitDictionary.Item(sUnitKey)
                                    If oCurrentUnit.InUse Then
                                        sDCString = GlobalData.Rain8UnitDictionary.Item(sUnitKey).DC

                                        iStep = 540

                                        RTData.oRealTimeClass.UpdateZoneFailStatus(sDCString)
                                    End If
                                    oCurrentUnit = Nothing
                                End If
                                iLoop1 = CShort(iLoop1 + 1)
                            End While
                            iStep = 550
                        End If

                        ' check the queue again to see if we need to start another thread for another bad port
                        iStep = 560
                        iCurrentRemainingItems = EtherSendCollection.Count

                    End SyncLock

                    iStep = 640

                End If

            End While

        Catch ex As Exception

            e = ex
            iStep = 700
            Common.hsWritelogEx("dalraTo", "ProcessEtherQueue{" & iIndex.ToString & ")", e.Message)

        Finally

            ' Make sure the timer routine is disabled to prevent any more event executions from starting
            ' when we are not doing anything.
            EtherRainSendTimer.Stop()

            If RTData.rtbDebugLog Then Common.hsWritelog("dalraTo Debug", "ProcessEtherQueue{" & iIndex.ToString & ") Exit")

            ' Done
            SyncLock oThreadBusy.SyncRoot
                oThreadBusy.Busy = False
            End SyncLock

        End Try

    End Sub

    Private Sub InitializeThread()

        Try
            'Initialize the thread to start processing the send commands
            If RTData.rtbDebugLog Then Common.hsWritelog("dalraTo Debug", "InitializeThread for ProcessEtherQueue{" & iIndex.ToString & ")")
            EtherThread = New Threading.Thread(AddressOf ProcessEtherQueue)
            EtherThread.Start()

        Catch ex As Exception
            SyncLock oThreadBusy.SyncRoot
                oThreadBusy.Busy = False
            End SyncLock
        End Try

    End Sub

    Private Sub StartSendTimer(ByVal iDelay As Integer)
        Dim mySendTimer As System.Timers.Timer

        mySendTimer = EtherRainSendTimer
        ' Initialize and start the event timer. All event triggers will be inhibited until the timer has exited.
        gSendTimerEventTime = CInt(Environment.TickCount + iDelay - (iDelay / 10))

        mySendTimer.Stop()

        'Change the interval and start the timer again
        mySendTimer.Interval = iDelay
        mySendTimer.Start()
        mySendTimer = Nothing

    End Sub

    Public Sub InitializeEtherRainTimers()

        '******************************************************************
        ' New timers 
        '******************************************************************

        ' EtherRainSendTimer is used to impose a delay between events that were triggered close together. 
        ' Initialize the event timer.
        If EtherRainSendTimer Is Nothing Then
            EtherRainSendTimer = New System.Timers.Timer

            EtherRainSendTimer.Stop()

            ' Do not start the timer until an event callback is received

        End If

    End Sub

    Public Sub EtherNextSend()

        ' Stop the send timer
        EtherRainSendTimer.Stop()

        ' try sending the next one
        EtherRainSend(Nothing, "", CStr(0))

    End Sub

End Class
