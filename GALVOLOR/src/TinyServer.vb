Imports System.Net.Sockets
Imports System.Net
Imports System.Text

''' <summary>
''' Sends each message as one UDP datagram from a new socket. The target defaults to address Any,
''' port 3639.
''' </summary>
Public Class TinyServer
    Implements IDisposable

    Private disposed As Boolean = False
    Private _ClientAddress As IPAddress = IPAddress.Any
    Private _ClientPort As Integer = 3639
    Private _LocalPort As Integer = 0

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
    ''' <summary>
    ''' Returns the local port that the TinyServer instance is using to send data from.  This only
    ''' applies if using the default port setting of 0.
    ''' </summary>
    Property LocalPort() As Integer
        Get
            Return _LocalPort
        End Get
        Set(ByVal value As Integer)
            _LocalPort = value
        End Set
    End Property

    Property Client() As IPEndPoint
        Get
            Return New IPEndPoint(_ClientAddress, _ClientPort)
        End Get
        Set(ByVal value As IPEndPoint)
            _ClientAddress = value.Address
            _ClientPort = value.Port
        End Set
    End Property

    Property ClientAddress() As IPAddress
        Get
            Return _ClientAddress
        End Get
        Set(ByVal value As IPAddress)
            _ClientAddress = value
        End Set
    End Property

    Property ClientPort() As Integer
        Get
            Return _ClientPort
        End Get
        Set(ByVal value As Integer)
            _ClientPort = value
        End Set
    End Property

    ''' <summary>
    ''' The message is ASCII-encoded, so non-ASCII characters go out as "?". Failures are logged
    ''' only with debug logging on; the caller gets no signal.
    ''' </summary>
    Sub SendMessage(ByVal message As String)

        Try

            Dim byteMessage(-1) As Byte
            byteMessage = Encoding.ASCII.GetBytes(message)
            SendUDPMessage(byteMessage)
            byteMessage = Nothing

        Catch ex As Exception
            If rtbDebugLog = True Then hsWritelogEx("dalraTo Debug", "TinyUDP SendMessage ", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the bytes sent, or 0 on any failure. The socket is closed in Finally even when the
    ''' send throws.
    ''' </summary>
    Private Function SendUDPMessage(ByVal _data As Byte()) As Integer

        Dim oClient As UdpClient = Nothing
        Dim bytesSent As Integer
        Dim IP_Remote As IPEndPoint

        Try
            oClient = New UdpClient()
            bytesSent = 0
            With oClient.Client
                .SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.Broadcast, 1)
                .SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
            End With
            IP_Remote = Client

            ' restore the behavior of the original LocalPort port behavior 
            ' if specified
            If _LocalPort <> 0 Then
                ' With port 0 the system picks the port at send time. ReuseAddress, set above,
                ' lets this bind share a port already bound with the same option.
                oClient.Client.Bind(New IPEndPoint(IPAddress.Any, _LocalPort))
            End If

            ' A datagram over the IPv4 UDP limit of 65507 bytes is not sent; the error is caught
            ' and 0 returned.
            bytesSent = oClient.Send(_data, _data.Length, IP_Remote)
        Catch ex As Exception
            If rtbDebugLog = True Then hsWritelogEx("dalraTo Debug", "TinyUDP SendUDPMessage ", ex.Message)
        Finally
            ' not sure that the mono team has finalization correct yet
            ' wrap everything in an explicit Dispose() instead of relying
            ' on the using construct to call the finalizer
            If Not oClient Is Nothing Then
                oClient.Close()
            End If

        End Try
        SendUDPMessage = bytesSent
    End Function


End Class
