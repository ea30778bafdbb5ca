'*****************************************************************************************************
' UPBPIM
'
' Stand-in for a UPB powerline interface module (PIM) behind a serial-to-TCP bridge, with Rain8UPB
' valve modules on its powerline, the device the program reaches over TCP at [RAIN8SETUP]
' Rain8UPBIP / Rain8UPBPort (Rain8UPB.vb). It listens on 127.0.0.1 only. Messages are ASCII hex
' ended by CR, each with a checksum byte that makes the bytes sum to 0 modulo 256:
'   17 <hex> <cs> CR        a command for the PIM itself (the driver's 70 03 set-up): answered PA
'   14 <hex> <cs> CR        a UPB packet to send on the line: answered PA (accepted), then PK when
'                           the addressed device acknowledged it, or PN when no device has that ID
'                           A packet with a bad checksum is answered PE.
' The packet is control word (2 bytes), network ID, destination ID, source ID, command, arguments:
'   command 22 (goto) level   valve on (level not 0) or off
'   command 30 (report state) the device answers with a state report (command 86), which the PIM
'                             passes on as PU <packet> CR: valves report their level (64 on, 00 off),
'                             the meter input its pulse count in two bytes, the switch input
'                             64 (open)
' Valve IDs are (unit - 1) * 8 + valve for the units given. The meter counts one pulse per open
' valve each second. Every packet received is kept in Packets and printed.
'
' Start: mono UPBPIM.exe <port> [units, e.g. 1] [network ID] [meter ID] [switch ID]
'*****************************************************************************************************
Public Class UPBPIMModule
    Implements IDisposable

    Private ReadOnly oListener As TcpListener
    Private ReadOnly oValves As New Dictionary(Of Integer, Boolean)
    Private ReadOnly oPackets As New List(Of String)
    Private ReadOnly oClients As New List(Of TcpClient)
    Private ReadOnly oPulseTimer As Timer
    Private ReadOnly iNetwork As Integer
    Private ReadOnly iMeterID As Integer
    Private ReadOnly iSwitchID As Integer
    Private iPulses As Integer
    Private bStopped As Boolean

    Public Sub New(ByVal iPort As Integer, ByVal aUnits() As Integer, Optional ByVal iNetworkID As Integer = 1, Optional ByVal iMeter As Integer = 0, Optional ByVal iSwitch As Integer = 0)
        For Each iUnit As Integer In aUnits
            For iValve As Integer = 1 To 8
                oValves((iUnit - 1) * 8 + iValve) = False
            Next
        Next
        iNetwork = iNetworkID
        iMeterID = iMeter
        iSwitchID = iSwitch
        oListener = New TcpListener(IPAddress.Loopback, iPort)
        oListener.Start()
        Dim oThread As New Thread(AddressOf AcceptLoop)
        oThread.IsBackground = True
        oThread.Start()
        oPulseTimer = New Timer(AddressOf CountPulses, Nothing, 1000, 1000)
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(oListener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    ''' <summary>The messages received so far as "kind:hex", kind being the start character in
    ''' hex (14 or 17) and hex the message up to the CR, checksum included.</summary>
    Public Function Packets() As List(Of String)
        SyncLock oPackets
            Return New List(Of String)(oPackets)
        End SyncLock
    End Function

    Public Function ValveOn(ByVal iID As Integer) As Boolean
        SyncLock oValves
            Return oValves.ContainsKey(iID) AndAlso oValves(iID)
        End SyncLock
    End Function

    Private Sub CountPulses(ByVal state As Object)
        SyncLock oValves
            For Each bOn As Boolean In oValves.Values
                If bOn Then iPulses = (iPulses + 1) And &HFFFF
            Next
        End SyncLock
    End Sub

    Private Shared Function Checksum(ByVal sHex As String) As String
        Dim iSum As Integer = 0
        For i As Integer = 0 To sHex.Length - 2 Step 2
            iSum = (iSum + Convert.ToInt32(sHex.Substring(i, 2), 16)) And &HFF
        Next
        Return ((-iSum) And &HFF).ToString("X2")
    End Function

    Private Sub AcceptLoop()
        While Not bStopped
            Try
                Dim oClient As TcpClient = oListener.AcceptTcpClient()
                SyncLock oClients
                    oClients.Add(oClient)
                End SyncLock
                Dim oThread As New Thread(AddressOf Serve)
                oThread.IsBackground = True
                oThread.Start(oClient)
            Catch ex As Exception
                If Not bStopped Then Console.WriteLine("UPBPIM accept: " & ex.Message)
            End Try
        End While
    End Sub

    Private Sub Serve(ByVal oState As Object)
        Dim oClient As TcpClient = CType(oState, TcpClient)
        Dim oStream As NetworkStream = oClient.GetStream()
        Dim sPending As String = ""
        Dim aBuffer(255) As Byte
        Try
            Do
                Dim iRead As Integer = oStream.Read(aBuffer, 0, aBuffer.Length)
                If iRead <= 0 Then Exit Do
                sPending &= Text.Encoding.ASCII.GetString(aBuffer, 0, iRead)
                Dim iEnd As Integer = sPending.IndexOf(vbCr)
                While iEnd >= 0
                    Dim sMessage As String = sPending.Substring(0, iEnd)
                    sPending = sPending.Substring(iEnd + 1)
                    For Each sReply As String In Answer(sMessage)
                        Dim aOut() As Byte = Text.Encoding.ASCII.GetBytes(sReply & vbCr)
                        oStream.Write(aOut, 0, aOut.Length)
                        Thread.Sleep(20)
                    Next
                    iEnd = sPending.IndexOf(vbCr)
                End While
            Loop
        Catch ex As Exception
            ' the program closed or reset the connection
        Finally
            oClient.Close()
        End Try
    End Sub

    Private Function Answer(ByVal sMessage As String) As List(Of String)
        Dim oReplies As New List(Of String)
        ' Anything before the last start character is noise.
        Dim iStart As Integer = Math.Max(sMessage.LastIndexOf(ChrW(&H14)), sMessage.LastIndexOf(ChrW(&H17)))
        If iStart < 0 Then Return oReplies
        Dim cKind As Char = sMessage(iStart)
        Dim sHex As String = sMessage.Substring(iStart + 1).ToUpper
        SyncLock oPackets
            oPackets.Add(Hex(AscW(cKind)) & ":" & sHex)
        End SyncLock
        Console.WriteLine("UPBPIM IN  " & Hex(AscW(cKind)) & " " & sHex)
        If sHex.Length < 4 OrElse sHex.Length Mod 2 <> 0 OrElse Checksum(sHex.Substring(0, sHex.Length - 2)) <> sHex.Substring(sHex.Length - 2) Then
            oReplies.Add("PE")
            Return oReplies
        End If
        oReplies.Add("PA")
        If cKind = ChrW(&H17) Then Return oReplies
        If sHex.Length < 14 Then
            oReplies.Add("PN")
            Return oReplies
        End If
        Dim iNet As Integer = Convert.ToInt32(sHex.Substring(4, 2), 16)
        Dim iDest As Integer = Convert.ToInt32(sHex.Substring(6, 2), 16)
        Dim iSource As Integer = Convert.ToInt32(sHex.Substring(8, 2), 16)
        Dim iCommand As Integer = Convert.ToInt32(sHex.Substring(10, 2), 16)
        Dim sArgs As String = sHex.Substring(12, sHex.Length - 14)
        Dim sReport As String = Nothing
        SyncLock oValves
            Dim bKnown As Boolean = iNet = iNetwork AndAlso (oValves.ContainsKey(iDest) OrElse (iDest = iMeterID And iMeterID > 0) OrElse (iDest = iSwitchID And iSwitchID > 0))
            If Not bKnown Then
                oReplies.Add("PN")
                Return oReplies
            End If
            oReplies.Add("PK")
            Select Case iCommand
                Case &H22
                    If oValves.ContainsKey(iDest) And sArgs.Length >= 2 Then oValves(iDest) = Convert.ToInt32(sArgs.Substring(0, 2), 16) <> 0
                Case &H30
                    Dim sData As String
                    If iDest = iMeterID And iMeterID > 0 Then
                        sData = (iPulses >> 8).ToString("X2") & (iPulses And &HFF).ToString("X2")
                    ElseIf iDest = iSwitchID And iSwitchID > 0 Then
                        sData = "64"
                    Else
                        sData = If(oValves(iDest), "64", "00")
                    End If
                    ' The report goes back to the requester: its destination is the source of the
                    ' request and its source is the device reporting.
                    Dim sBody As String = (7 + sData.Length \ 2).ToString("X2") & "00" & iNet.ToString("X2") & iSource.ToString("X2") & iDest.ToString("X2") & "86" & sData
                    sReport = "PU" & sBody & Checksum(sBody)
            End Select
        End SyncLock
        If sReport IsNot Nothing Then oReplies.Add(sReport)
        Return oReplies
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        bStopped = True
        oPulseTimer.Dispose()
        oListener.Stop()
        SyncLock oClients
            For Each oClient As TcpClient In oClients
                oClient.Close()
            Next
        End SyncLock
    End Sub
End Class

Module Program
    Sub Main(ByVal args() As String)
        Dim iPort As Integer = If(args.Length > 0, CInt(args(0)), 2101)
        Dim sUnits As String = If(args.Length > 1, args(1), "1")
        Dim iNetwork As Integer = If(args.Length > 2, CInt(args(2)), 1)
        Dim iMeter As Integer = If(args.Length > 3, CInt(args(3)), 0)
        Dim iSwitch As Integer = If(args.Length > 4, CInt(args(4)), 0)
        Dim aUnits As New List(Of Integer)
        For Each s As String In sUnits.Split(","c)
            aUnits.Add(CInt(s))
        Next
        Dim oModule As New UPBPIMModule(iPort, aUnits.ToArray(), iNetwork, iMeter, iSwitch)
        Console.WriteLine("UPB PIM stand-in on 127.0.0.1:" & oModule.Port & ", units " & sUnits & ", network " & iNetwork)
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module
