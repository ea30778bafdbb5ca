'*****************************************************************************************************
' EtherRain
'
' Stand-in for an EtherRain valve controller (eight valves, driven over HTTP), the device the
' program reaches at [RAIN8SETUP] EtherIP / EtherPort with EtherPassword (EtherIO.vb, EtherRain.vb).
' It listens on 127.0.0.1 only and answers what the driver asks:
'   /ergetcfg.cgi?lu=admin&lp=<password>  log in; the answer is the configuration page (user
'                                           admin, unit name "un:"), or a refusal
'   /result.cgi?xi=<delay>:<d1>:...:<d8>  run the valves in turn, valve n for dn minutes, after
'                                           <delay> minutes
'   /result.cgi?xr=1                       stop: every valve off
'   /result.cgi?xs                         status
' The result pages carry "os: RD|WT|BZ" (ready, waiting for the delay, busy), "cs: OK|LK" (command
' taken, or refused while not logged in), "rz: OK|IR" (last run completed or interrupted) and
' "ri: n" (0-based index of the valve running). It also answers the discovery datagram
' "eviro_id_request1" on UDP (port 8089 on 127.0.0.1 by default) with its name, HTTP port and type.
' Every request received is kept in Requests and printed.
'
' Start: mono EtherRain.exe <http port> [password] [name] [udp port]
'*****************************************************************************************************
Public Class EtherRainModule
    Implements IDisposable

    Private ReadOnly oListener As TcpListener
    Private ReadOnly oUdp As UdpClient
    Private ReadOnly oRequests As New List(Of String)
    Private ReadOnly oLock As New Object
    Private ReadOnly sPassword As String
    Private ReadOnly sName As String
    Private bLoggedIn As Boolean
    Private dRunStart As DateTime = DateTime.MinValue
    Private aMinutes(7) As Integer
    Private bInterrupted As Boolean
    Private bStopped As Boolean

    Public Sub New(ByVal iHttpPort As Integer, ByVal sPasswordIn As String, ByVal sNameIn As String, Optional ByVal iUdpPort As Integer = 8089)
        sPassword = sPasswordIn
        sName = sNameIn
        oListener = New TcpListener(IPAddress.Loopback, iHttpPort)
        oListener.Start()
        Dim oThread As New Thread(AddressOf AcceptLoop)
        oThread.IsBackground = True
        oThread.Start()
        If iUdpPort > 0 Then
            oUdp = New UdpClient()
            oUdp.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
            oUdp.Client.Bind(New IPEndPoint(IPAddress.Loopback, iUdpPort))
            Dim oUdpThread As New Thread(AddressOf DiscoveryLoop)
            oUdpThread.IsBackground = True
            oUdpThread.Start()
        End If
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(oListener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    ''' <summary>The requests received so far: the path and query of each HTTP request, or the
    ''' text of each discovery datagram.</summary>
    Public Function Requests() As List(Of String)
        SyncLock oRequests
            Return New List(Of String)(oRequests)
        End SyncLock
    End Function

    ''' <summary>0 when no valve is open, else the valve (1 to 8) running now.</summary>
    Public Function RunningValve() As Integer
        SyncLock oLock
            Dim iIndex As Integer = RunningIndex(DateTime.Now)
            Return If(iIndex < 0, 0, iIndex + 1)
        End SyncLock
    End Function

    ' The valve index running at dNow: -1 while waiting, when idle or when the run has ended.
    Private Function RunningIndex(ByVal dNow As DateTime) As Integer
        If dRunStart = DateTime.MinValue OrElse dNow < dRunStart Then Return -1
        Dim dEnd As DateTime = dRunStart
        For i As Integer = 0 To 7
            dEnd = dEnd.AddMinutes(aMinutes(i))
            If dNow < dEnd Then Return i
        Next
        Return -1
    End Function

    Private Function OperatingStatus(ByVal dNow As DateTime) As String
        If dRunStart = DateTime.MinValue Then Return "RD"
        If dNow < dRunStart Then Return "WT"
        If RunningIndex(dNow) >= 0 Then Return "BZ"
        Return "RD"
    End Function

    Private Sub Record(ByVal sText As String)
        SyncLock oRequests
            oRequests.Add(sText)
        End SyncLock
        Console.WriteLine("EtherRain IN  " & sText)
    End Sub

    Private Sub DiscoveryLoop()
        While Not bStopped
            Try
                Dim oFrom As New IPEndPoint(IPAddress.Any, 0)
                Dim aData() As Byte = oUdp.Receive(oFrom)
                Dim sText As String = Text.Encoding.ASCII.GetString(aData)
                Record(sText)
                If sText.StartsWith("eviro_id_request") Then
                    Dim aReply() As Byte = Text.Encoding.ASCII.GetBytes("Cmd=0x80 p=" & Port & " n=" & sName & " t=ER8 ")
                    oUdp.Send(aReply, aReply.Length, oFrom)
                End If
            Catch ex As Exception
                If Not bStopped Then Console.WriteLine("EtherRain discovery: " & ex.Message)
            End Try
        End While
    End Sub

    Private Sub AcceptLoop()
        While Not bStopped
            Try
                Dim oClient As TcpClient = oListener.AcceptTcpClient()
                Dim oThread As New Thread(AddressOf Serve)
                oThread.IsBackground = True
                oThread.Start(oClient)
            Catch ex As Exception
                If Not bStopped Then Console.WriteLine("EtherRain accept: " & ex.Message)
            End Try
        End While
    End Sub

    Private Sub Serve(ByVal oState As Object)
        Dim oClient As TcpClient = CType(oState, TcpClient)
        Try
            Using oStream As NetworkStream = oClient.GetStream()
                Dim oReader As New IO.StreamReader(oStream, Text.Encoding.ASCII)
                Dim sRequestLine As String = oReader.ReadLine()
                Dim sHeader As String = oReader.ReadLine()
                While sHeader IsNot Nothing AndAlso sHeader <> ""
                    sHeader = oReader.ReadLine()
                End While
                If sRequestLine Is Nothing Then Exit Sub
                Dim aParts() As String = sRequestLine.Split(" "c)
                Dim sTarget As String = If(aParts.Length > 1, aParts(1), "/")
                Record(sTarget)
                Dim sBody As String = Answer(sTarget)
                Dim sStatus As String = If(sBody Is Nothing, "404 Not Found", "200 OK")
                If sBody Is Nothing Then sBody = "<html><body>not found</body></html>"
                Dim aOut() As Byte = Text.Encoding.ASCII.GetBytes("HTTP/1.0 " & sStatus & vbCrLf & "Content-Type: text/html" & vbCrLf & "Content-Length: " & sBody.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf & sBody)
                oStream.Write(aOut, 0, aOut.Length)
            End Using
        Catch ex As Exception
            Console.WriteLine("EtherRain serve: " & ex.Message)
        Finally
            oClient.Close()
        End Try
    End Sub

    Private Function Answer(ByVal sTarget As String) As String
        Dim iQuery As Integer = sTarget.IndexOf("?"c)
        Dim sPath As String = If(iQuery < 0, sTarget, sTarget.Substring(0, iQuery))
        Dim oQuery As New Dictionary(Of String, String)
        If iQuery >= 0 Then
            For Each sPair As String In sTarget.Substring(iQuery + 1).Split("&"c)
                Dim iEq As Integer = sPair.IndexOf("="c)
                If iEq < 0 Then oQuery(sPair) = "" Else oQuery(sPair.Substring(0, iEq)) = Uri.UnescapeDataString(sPair.Substring(iEq + 1))
            Next
        End If
        SyncLock oLock
            Select Case sPath.ToLower
                Case "/ergetcfg.cgi"
                    If oQuery.ContainsKey("lu") Then bLoggedIn = (oQuery("lu") = "admin" And oQuery.ContainsKey("lp") AndAlso oQuery("lp") = sPassword)
                    If Not bLoggedIn Then Return "<html><body>EtherRain login refused<br></body></html>"
                    Return "<html><body>EtherRain configuration<br>un: " & sName & "<br>lu: admin<br>" & "ip: 127.0.0.1<br>pt: " & Port & "<br></body></html>"
                Case "/result.cgi"
                    Dim dNow As DateTime = DateTime.Now
                    Dim sCommand As String = "OK"
                    If Not bLoggedIn Then
                        sCommand = "LK"
                    ElseIf oQuery.ContainsKey("xi") Then
                        Dim aValues() As String = oQuery("xi").Split(":"c)
                        If aValues.Length <> 9 Then
                            sCommand = "ER"
                        Else
                            If RunningIndex(dNow) >= 0 Then bInterrupted = True
                            For i As Integer = 0 To 7
                                aMinutes(i) = CInt(Val(aValues(i + 1)))
                            Next
                            dRunStart = dNow.AddMinutes(Val(aValues(0)))
                        End If
                    ElseIf oQuery.ContainsKey("xr") Then
                        If RunningIndex(dNow) >= 0 Or OperatingStatus(dNow) = "WT" Then bInterrupted = True
                        dRunStart = DateTime.MinValue
                    ElseIf Not oQuery.ContainsKey("xs") Then
                        sCommand = "ER"
                    End If
                    If OperatingStatus(dNow) = "BZ" Then bInterrupted = False
                    Dim iRunning As Integer = Math.Max(RunningIndex(dNow), 0)
                    Return "<html><body>un: " & sName & "<br>os: " & OperatingStatus(dNow) & "<br>cs: " & sCommand & "<br>rz: " & If(bInterrupted, "IR", "OK") & "<br>ri: " & iRunning & "<br></body></html>"
            End Select
        End SyncLock
        Return Nothing
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        bStopped = True
        oListener.Stop()
        If oUdp IsNot Nothing Then oUdp.Close()
    End Sub
End Class

Module Program
    Sub Main(ByVal args() As String)
        Dim iPort As Integer = If(args.Length > 0, CInt(args(0)), 8080)
        Dim sPassword As String = If(args.Length > 1, args(1), "pw")
        Dim sName As String = If(args.Length > 2, args(2), "EtherRain1")
        Dim iUdpPort As Integer = If(args.Length > 3, CInt(args(3)), 8089)
        Dim oModule As New EtherRainModule(iPort, sPassword, sName, iUdpPort)
        Console.WriteLine("EtherRain stand-in '" & sName & "' on http://127.0.0.1:" & oModule.Port & "/, discovery on udp 127.0.0.1:" & iUdpPort)
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module
