'*****************************************************************************************************
' xapmcsHub
'
' Stand-in for xapmcsHub.exe, the xAP hub that the program starts from <home>/Bin/dalraTo/ when
' branelorXap.ini [Homeseer Devices] xAPStartHub=1 or BackupMode=3 (ProcessLauncher.StartupLaunch).
' Every xAP application on this machine sends its messages to UDP port 3639 and listens on a port of
' its own, which it names in its heartbeat (xap-hbeat ... port=N). The hub binds 127.0.0.1:3639 and
' relays each message it receives to every port announced in a heartbeat that is still alive (seen
' within two of its heartbeat intervals). A second hub finds the port taken and exits.
'*****************************************************************************************************
Module xapmcsHub

    ' announced port -> time the announcement expires
    Private ReadOnly oClients As New Dictionary(Of Integer, Date)

    Function Main(ByVal args() As String) As Integer
        Dim oHub As UdpClient
        Try
            ' No address reuse (Mono turns it on by default), so a second hub can't bind the port too.
            oHub = New UdpClient(AddressFamily.InterNetwork)
            oHub.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, False)
            oHub.Client.Bind(New IPEndPoint(IPAddress.Loopback, 3639))
        Catch ex As SocketException
            Console.Error.WriteLine("xapmcsHub: 127.0.0.1:3639 is taken (" & ex.Message & "), another hub is running")
            Return 1
        End Try
        Dim oRelay As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
        Console.WriteLine("xapmcsHub: relaying 127.0.0.1:3639")

        Do
            Dim oFrom As New IPEndPoint(IPAddress.Any, 0)
            Dim abData() As Byte
            Try
                abData = oHub.Receive(oFrom)
            Catch ex As SocketException
                Continue Do
            End Try
            Dim sMessage As String = Encoding.ASCII.GetString(abData)
            If sMessage.StartsWith("xap-hbeat", StringComparison.OrdinalIgnoreCase) Then Announce(sMessage)
            For Each iPort As Integer In LivePorts()
                Try
                    oRelay.Send(abData, abData.Length, New IPEndPoint(IPAddress.Loopback, iPort))
                Catch ex As SocketException
                    ' nobody on that port any more: it expires with its heartbeat
                End Try
            Next
        Loop
    End Function

    ''' <summary>Records the port= of a heartbeat, alive for twice its interval= (60 s if none).</summary>
    Private Sub Announce(ByVal sHeartbeat As String)
        Dim iPort As Integer = 0
        Dim iInterval As Integer = 60
        For Each sLine As String In sHeartbeat.Split(ChrW(10))
            Dim iEquals As Integer = sLine.IndexOf("="c)
            If iEquals < 0 Then Continue For
            Dim sKey As String = sLine.Substring(0, iEquals).Trim().ToLower()
            Dim sValue As String = sLine.Substring(iEquals + 1).Trim()
            If sKey = "port" Then Integer.TryParse(sValue, iPort)
            If sKey = "interval" AndAlso Integer.TryParse(sValue, iInterval) = False Then iInterval = 60
        Next
        If iPort <= 0 OrElse iPort > 65535 Then Exit Sub
        If Not oClients.ContainsKey(iPort) Then Console.WriteLine("xapmcsHub: client on port " & iPort)
        oClients(iPort) = Now.AddSeconds(2 * Math.Max(iInterval, 1))
    End Sub

    Private Function LivePorts() As List(Of Integer)
        Dim oLive As New List(Of Integer)
        For Each iPort As Integer In New List(Of Integer)(oClients.Keys)
            If oClients(iPort) < Now Then
                oClients.Remove(iPort)
            Else
                oLive.Add(iPort)
            End If
        Next
        Return oLive
    End Function

End Module
