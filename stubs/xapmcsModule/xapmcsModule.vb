'*****************************************************************************************************
' xapmcsModule
'
' Stand-in for the xAP helper programs that the program starts by name: xapmcsAWSWeather.exe,
' xapmcsXMLWeather.exe, xapmcsCM17A.exe, xapmcsCM11A.exe, xapmcsW800.exe and xapmcsVoice.exe
' (branelorXap.ini *Startup=1, ProcessLauncher.StartupLaunch) and xapmcsMonitorRole.exe (BackupMode=3,
' ASPInit CommonIniPost). The build copies this one program under each of those names into
' Bin/dalraTo/; it takes its name from the file it was started as. Each is a plain xAP application:
' it listens on a loopback port of its own and sends its heartbeat (source branelor.<Name>.<computer>)
' to the hub on 127.0.0.1:3639 every 60 s. The role monitor also answers the program's Homeseer.Role
' query addressed to branelor.MonitorRole.<computer> with a Role.Notification from that source.
'*****************************************************************************************************
Module xapmcsModule

    Sub Main(ByVal args() As String)
        Dim sName As String = IO.Path.GetFileNameWithoutExtension(Reflection.Assembly.GetExecutingAssembly().Location)
        If sName.StartsWith("xapmcs", StringComparison.OrdinalIgnoreCase) Then sName = sName.Substring(6)
        Dim sSource As String = "branelor." & sName & "." & Dns.GetHostName()
        Dim sUID As String = "FF." & (Math.Abs(sName.GetHashCode()) Mod &H10000).ToString("X4") & ":00"
        Dim oSocket As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
        Dim oHub As New IPEndPoint(IPAddress.Loopback, 3639)
        Dim iPort As Integer = CType(oSocket.Client.LocalEndPoint, IPEndPoint).Port
        Dim sHeartbeat As String = "xap-hbeat" & vbLf & "{" & vbLf & "v=13" & vbLf & "hop=1" & vbLf & "uid=" & sUID & vbLf &
            "class=xap-hbeat.alive" & vbLf & "source=" & sSource & vbLf & "interval=60" & vbLf & "port=" & iPort & vbLf & "}" & vbLf
        Console.WriteLine("xapmcs" & sName & ": " & sSource & " on port " & iPort & " " & String.Join(" ", args))

        Dim dNextBeat As Date = Date.MinValue
        oSocket.Client.ReceiveTimeout = 1000
        Do
            If Now >= dNextBeat Then
                Send(oSocket, oHub, sHeartbeat)
                dNextBeat = Now.AddSeconds(60)
            End If
            Dim sMessage As String
            Try
                Dim oFrom As New IPEndPoint(IPAddress.Any, 0)
                sMessage = Encoding.ASCII.GetString(oSocket.Receive(oFrom))
            Catch ex As SocketException
                Continue Do
            End Try
            Dim sLower As String = sMessage.ToLower()
            If sName = "MonitorRole" AndAlso sLower.Contains("class=homeseer.role") AndAlso sLower.Contains("role.query") _
                AndAlso sLower.Contains("target=" & sSource.ToLower()) Then
                Send(oSocket, oHub, "xap-header" & vbLf & "{" & vbLf & "v=13" & vbLf & "hop=1" & vbLf & "uid=" & sUID & vbLf &
                     "class=Homeseer.Role" & vbLf & "source=" & sSource & vbLf & "}" & vbLf &
                     "Role.Notification" & vbLf & "{" & vbLf & "Role=role monitor" & vbLf & "}" & vbLf)
            End If
        Loop
    End Sub

    Private Sub Send(ByVal oSocket As UdpClient, ByVal oHub As IPEndPoint, ByVal sMessage As String)
        Dim abData() As Byte = Encoding.ASCII.GetBytes(sMessage)
        Try
            oSocket.Send(abData, abData.Length, oHub)
        Catch ex As SocketException
            ' no hub yet: the next heartbeat tries again
        End Try
    End Sub

End Module
