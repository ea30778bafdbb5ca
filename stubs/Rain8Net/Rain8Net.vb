'*****************************************************************************************************
' Rain8Net
'
' Stand-in for a chain of Rain8Net valve modules (eight valves each, plus a pulse counter and a
' switch input) behind a serial-to-TCP bridge, the device the program reaches over TCP at
' [RAIN8SETUP] Rain8IP / Rain8Port (Rain8Net.vb, Rain8.vb). It listens on 127.0.0.1 only and speaks
' the 3-byte frames the driver sends:
'   40 uu 3v  valve v of unit uu on,  answered with the same three bytes
'   40 uu 4v  valve v of unit uu off, answered with the same three bytes
'   40 uu F0  status of unit uu,      answered 40 uu ss (bit v-1 of ss set while valve v is on)
'   20 55 55  all valves of every unit off (a broadcast: no answer)
'   50 uu E0  pulse counter of unit uu, answered 50 hh ll (count = hh * 256 + ll)
'   50 uu EF  switch input of unit uu,  answered 50 EF 01 (open)
'   50 uu E7  clear the pulse counter of unit uu (no answer)
' A unit that is not in the chain does not answer. The counter counts one pulse per open valve
' of the unit each second. A broken valve (BrokenValve) acknowledges its commands but stays
' closed. Every frame received is kept in Frames and printed.
'
' Start: mono Rain8Net.exe <port> [units, e.g. 1,2]
'*****************************************************************************************************
Public Class Rain8NetModule
    Implements IDisposable

    Private ReadOnly oListener As TcpListener
    Private ReadOnly oValves As New Dictionary(Of Integer, Integer)
    Private ReadOnly oCounters As New Dictionary(Of Integer, Integer)
    Private ReadOnly oFrames As New List(Of String)
    Private ReadOnly oClients As New List(Of TcpClient)
    Private ReadOnly oPulseTimer As Timer
    Private bStopped As Boolean

    ''' <summary>A valve (1 to 8, 0 for none) whose solenoid is broken: every unit acknowledges
    ''' the command for it, but it stays closed.</summary>
    Public Property BrokenValve As Integer

    Public Sub New(ByVal iPort As Integer, ByVal aUnits() As Integer)
        For Each iUnit As Integer In aUnits
            oValves(iUnit) = 0
            oCounters(iUnit) = 0
        Next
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

    ''' <summary>The frames received so far, as hex text such as "40 01 31".</summary>
    Public Function Frames() As List(Of String)
        SyncLock oFrames
            Return New List(Of String)(oFrames)
        End SyncLock
    End Function

    ''' <summary>True while valve iValve (1 to 8) of unit iUnit is open.</summary>
    Public Function ValveOn(ByVal iUnit As Integer, ByVal iValve As Integer) As Boolean
        SyncLock oValves
            Return oValves.ContainsKey(iUnit) AndAlso (oValves(iUnit) And (1 << (iValve - 1))) <> 0
        End SyncLock
    End Function

    Private Sub CountPulses(ByVal state As Object)
        SyncLock oValves
            For Each iUnit As Integer In New List(Of Integer)(oValves.Keys)
                For iValve As Integer = 0 To 7
                    If (oValves(iUnit) And (1 << iValve)) <> 0 Then oCounters(iUnit) = (oCounters(iUnit) + 1) And &HFFFF
                Next
            Next
        End SyncLock
    End Sub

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
                If Not bStopped Then Console.WriteLine("Rain8Net accept: " & ex.Message)
            End Try
        End While
    End Sub

    Private Sub Serve(ByVal oState As Object)
        Dim oClient As TcpClient = CType(oState, TcpClient)
        Dim oStream As NetworkStream = oClient.GetStream()
        Dim oPending As New List(Of Byte)
        Dim aBuffer(255) As Byte
        Try
            Do
                Dim iRead As Integer = oStream.Read(aBuffer, 0, aBuffer.Length)
                If iRead <= 0 Then Exit Do
                For i As Integer = 0 To iRead - 1
                    oPending.Add(aBuffer(i))
                Next
                ' A frame starts with 20, 40 or 50; any other byte is line noise and is skipped.
                While oPending.Count > 0
                    If oPending(0) <> &H20 And oPending(0) <> &H40 And oPending(0) <> &H50 Then
                        oPending.RemoveAt(0)
                        Continue While
                    End If
                    If oPending.Count < 3 Then Exit While
                    Dim aFrame() As Byte = oPending.GetRange(0, 3).ToArray()
                    oPending.RemoveRange(0, 3)
                    Dim aReply() As Byte = Answer(aFrame)
                    If aReply IsNot Nothing Then oStream.Write(aReply, 0, aReply.Length)
                End While
            Loop
        Catch ex As Exception
            ' the program closed or reset the connection
        Finally
            oClient.Close()
        End Try
    End Sub

    Private Function Answer(ByVal aFrame() As Byte) As Byte()
        Dim sHex As String = BitConverter.ToString(aFrame).Replace("-", " ")
        SyncLock oFrames
            oFrames.Add(sHex)
        End SyncLock
        Console.WriteLine("Rain8Net IN  " & sHex)
        Dim iUnit As Integer = aFrame(1)
        SyncLock oValves
            If aFrame(0) = &H20 Then
                If aFrame(1) = &H55 And aFrame(2) = &H55 Then
                    For Each iKey As Integer In New List(Of Integer)(oValves.Keys)
                        oValves(iKey) = 0
                    Next
                End If
                Return Nothing
            End If
            If Not oValves.ContainsKey(iUnit) Then Return Nothing
            If aFrame(0) = &H40 Then
                Dim iValve As Integer = aFrame(2) And &HF
                Select Case aFrame(2) And &HF0
                    Case &H30
                        If iValve < 1 Or iValve > 8 Then Return Nothing
                        If iValve <> BrokenValve Then oValves(iUnit) = oValves(iUnit) Or (1 << (iValve - 1))
                        Return aFrame
                    Case &H40
                        If iValve < 1 Or iValve > 8 Then Return Nothing
                        oValves(iUnit) = oValves(iUnit) And Not (1 << (iValve - 1))
                        Return aFrame
                    Case &HF0
                        Return New Byte() {&H40, CByte(iUnit), CByte(oValves(iUnit))}
                End Select
            ElseIf aFrame(0) = &H50 Then
                Select Case aFrame(2)
                    Case &HE0
                        Return New Byte() {&H50, CByte(oCounters(iUnit) >> 8), CByte(oCounters(iUnit) And &HFF)}
                    Case &HEF
                        Return New Byte() {&H50, &HEF, CByte(1)}
                    Case &HE7
                        oCounters(iUnit) = 0
                End Select
            End If
        End SyncLock
        Return Nothing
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
        Dim iPort As Integer = If(args.Length > 0, CInt(args(0)), 4001)
        Dim sUnits As String = If(args.Length > 1, args(1), "1")
        Dim aUnits As New List(Of Integer)
        For Each s As String In sUnits.Split(","c)
            aUnits.Add(CInt(s))
        Next
        Dim oModule As New Rain8NetModule(iPort, aUnits.ToArray())
        Console.WriteLine("Rain8Net stand-in on 127.0.0.1:" & oModule.Port & ", units " & sUnits)
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module
