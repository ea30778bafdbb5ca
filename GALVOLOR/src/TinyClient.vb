Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>
''' Receives UDP datagrams on a background thread. Each Receive call takes one datagram and then
''' starts a new thread for the next, so the loop is a chain of threads rather than a single one.
''' </summary>
Class TinyClient
    Implements IDisposable

    Private disposed As Boolean = False
    Private _ThreadReceive As Thread
    Private _ClientPort As Integer = 0
    Private _ServerPort As Integer = 0
    Private _ServerAddress As IPAddress = IPAddress.Any
    Private _Message As String = ""
    Private _UDPClient As UdpClient
    Private _BytesReceived As Integer = 0
    Private _RemoteIP As String = ""

    ''' <summary>
    ''' Only sets the flag; the socket and thread are released by Stop.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposed Then

            If disposing Then

            End If
        End If
        Me.disposed = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Event AfterReceive As EventHandler

    ''' <summary>
    ''' Contains the number of bytes that were sent by the TinyServer instance.
    ''' </summary>
    ''' <returns>Bytes sent</returns>
    ReadOnly Property BytesReceived() As Integer
        Get
            Return _BytesReceived
        End Get
    End Property

    ''' <summary>
    ''' Contains the latest message received by the Connected control.
    ''' </summary>
    ''' <returns>message received</returns>
    ReadOnly Property Message() As String
        Get
            Return _Message
        End Get
    End Property

    ''' <summary>
    ''' Contains the IP address of the TinyServer instance that sent the message to this client.
    ''' </summary>
    ''' <returns></returns>
    ReadOnly Property RemoteAddress() As String
        Get
            Return _RemoteIP
        End Get
    End Property

    ''' <summary>
    ''' Contains the TinyServer or the IP that the client is setup to receive the data from.
    ''' </summary>
    ''' <returns>IPEndPoint interface to the Server or target to send the message packet to.</returns>
    Property Server() As IPEndPoint
        Get
            Return New IPEndPoint(_ServerAddress, _ServerPort)
        End Get
        Set(ByVal value As IPEndPoint)
            _ServerAddress = value.Address
            _ServerPort = value.Port
        End Set
    End Property

    ''' <summary>
    ''' Contains the address of the TinyServer or the IP that the client is setup to receive the data from.
    ''' </summary>
    ''' <returns>IPAddress for the target to send the message packet to.</returns>
    Property ServerAddress() As IPAddress
        Get
            Return _ServerAddress
        End Get
        Set(ByVal value As IPAddress)
            _ServerAddress = value
        End Set
    End Property

    ''' <summary>
    ''' Contains the port of the TinyServer or the port of the device that the connection should be made to.
    ''' </summary>
    ''' <value>The port number</value>
    Property ServerPort() As Integer
        Get
            Return _ServerPort
        End Get
        Set(ByVal value As Integer)
            _ServerPort = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the port that the client is now using after it was started.
    ''' </summary>
    ''' <returns>Port number</returns>
    Property ClientPort() As Integer
        Get
            Return _ClientPort
        End Get
        Set(ByVal value As Integer)
            _ClientPort = value
        End Set
    End Property

    ''' <summary>
    ''' Blocks until a datagram arrives. The next receive thread is started in Finally, before this
    ''' message is decoded. AfterReceive handlers can therefore run while the next datagram is being
    ''' read, and may see Message replaced.
    ''' </summary>
    Public Sub Receive()
        Dim Data() As Byte = Nothing
        Dim IP_Remote As IPEndPoint

        Dim abort As Boolean
        Try
            IP_Remote = Server
            ' gets called byref and filled in
            Data = _UDPClient.Receive(IP_Remote)
            _RemoteIP = IP_Remote.Address.ToString()
            _BytesReceived = Data.Length
        Catch tae As System.Threading.ThreadAbortException
            ' own wrapper - ignore
            abort = True
            ' The abort flag keeps Finally from starting another receive thread, which is how Stop
            ' ends the chain.
            Exit Sub
        Catch ex As Exception
            ' Other failures restart receiving only while the socket is still open and bound. Data stays Nothing, so the decoding
            ' below throws, the error is swallowed and no event is raised for this attempt.
            Dim client As UdpClient = _UDPClient
            abort = client Is Nothing OrElse client.Client Is Nothing OrElse Not client.Client.IsBound OrElse TypeOf ex Is ObjectDisposedException
            If rtbDebugLog = True Then hsWritelogEx("dalraTo Debug", "TinyUDP Receive", ex.Message)
        Finally
            ' restart
            If abort = False Then
                InitializeThread()
            End If
        End Try
        Try
            ' Non-ASCII bytes become "?".
            _Message = Encoding.ASCII.GetString(Data)
            Data = Nothing
            ' Raised on the receive thread, not the UI thread; Windows Forms handlers must marshal
            ' before touching controls.
            RaiseEvent AfterReceive(Me, New System.EventArgs())
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Runs only while _UDPClient is Nothing, so later Start calls keep the first binding and
    ''' ignore their endpoint.
    ''' </summary>
    Private Sub InitializeClient(ByVal IP_Listen As IPEndPoint)
        Try
            If _UDPClient Is Nothing Then
                _UDPClient = New UdpClient()

                ' turn on broadcast and reuse of address so you can have multiple 
                ' processes bind to the same address
                _UDPClient.Client.SetSocketOption(SocketOptionLevel.Socket, _
                  SocketOptionName.Broadcast, 1)
                _UDPClient.Client.SetSocketOption(SocketOptionLevel.Socket, _
                  SocketOptionName.ReuseAddress, True)
                _UDPClient.Client.Bind(IP_Listen)

                ' keep track of the port the system gave you for logging
                ' not really needed for anything else
                Dim IP_Receive As IPEndPoint = _UDPClient.Client.LocalEndPoint
                ClientPort = IP_Receive.Port
                ' Server becomes loopback on the bound port; Receive starts from this endpoint.
                Server = New IPEndPoint(IPAddress.Loopback, IP_Receive.Port)
            End If
        Catch ex As Exception
            ' On failure only a log entry is written; Start still starts the receive thread.
            hsWritelogEx("dalraTo", "InitializeClient " & IP_Listen.Address.ToString, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Each call replaces _ThreadReceive, so Stop can only abort the thread started most recently.
    ''' </summary>
    Private Sub InitializeThread()
        Try
            _ThreadReceive = New System.Threading.Thread(AddressOf Receive)
            _ThreadReceive.Start()
        Catch ex As Exception
            If rtbDebugLog = True Then hsWritelogEx("dalraTo Debug", "TinyUDP InitializeThread", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Initializes the TinyClient component and starts listening at the specified port.
    ''' </summary>
    ''' <param name="EndPoint_Receive">Tool to indicate where the endpoint this client will be receiving data from.</param>
    Public Sub Start(ByVal EndPoint_Receive As IPEndPoint)
        ' Initialze Client
        InitializeClient(EndPoint_Receive)

        ' Initialize Threads
        InitializeThread()
    End Sub

    ''' <summary>
    ''' Stops all services and terminates all TinyClient threads for that specific TinyClient instance.
    ''' </summary>
    Public Sub [Stop]()
        Try
            _ThreadReceive.Abort()
            _ThreadReceive.Abort()

            ' The socket is set to Nothing, so a later Start builds and binds a new one.
            If Not (_UDPClient Is Nothing) Then
                _UDPClient.Close()
                _UDPClient = Nothing
            End If

            If Not (_ThreadReceive Is Nothing) Then
                _ThreadReceive.Join()
                _ThreadReceive = Nothing
            End If

        Catch ex As Exception
            If rtbDebugLog = True Then hsWritelogEx("dalraTo Debug", "TinyUDP Stop", ex.Message)
        End Try

    End Sub

End Class
