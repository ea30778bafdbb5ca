'*****************************************************************************************************
' W800
'
' Stand-in for the W800RF32 X10 RF receiver, a device. dalraTo reaches it over TCP at
' [REMOTE] W800IP:W800Port (W800.vb OpenW800_Socket); it listens on 127.0.0.1 only. For each RF
' command it receives from a remote it sends the PC four bytes: the X10 RF house byte and its
' complement, then the unit/command byte and its complement, in the order W800.vb reads them.
' House byte: house code in the high nibble, &H04 for units 9-16. Unit/command byte: unit bits
' (&H10 for +1, &H08 for +2, &H40 for +4) and &H20 for OFF.
'
' Run: mono W800.exe <port>. Each line typed is a button press on an X10 RF remote ("A3 ON").
'*****************************************************************************************************
Public Class W800Receiver

    ' X10 RF house nibble of house letters A..P.
    Private Shared ReadOnly Houses() As Byte = {&H6, &H7, &H4, &H5, &H8, &H9, &HA, &HB, &HE, &HF, &HC, &HD, &H0, &H1, &H2, &H3}

    Private ReadOnly oListener As TcpListener
    Private oStream As NetworkStream
    Private ReadOnly oLock As New Object

    Public Sub New(ByVal iPort As Integer)
        oListener = New TcpListener(IPAddress.Loopback, iPort)
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(oListener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Public ReadOnly Property Connected As Boolean
        Get
            Return oStream IsNot Nothing
        End Get
    End Property

    Public Sub Start()
        oListener.Start()
        Dim oThread As New Threading.Thread(AddressOf AcceptLoop)
        oThread.IsBackground = True
        oThread.Start()
    End Sub

    Public Sub [Stop]()
        oListener.Stop()
        SyncLock oLock
            If oStream IsNot Nothing Then oStream.Close()
        End SyncLock
    End Sub

    ''' <summary>The W800 (or the network bridge it sits behind) drops the connection; it keeps listening.</summary>
    Public Sub DropConnection()
        SyncLock oLock
            If oStream IsNot Nothing Then oStream.Close()
            oStream = Nothing
        End SyncLock
    End Sub

    ''' <summary>A remote sends "A3" ON or OFF; the frame goes to the PC, in one write after aNoise (garbled
    ''' RF bytes heard just before it). False when no PC is connected.</summary>
    Public Function Receive(ByVal sAddress As String, ByVal bOn As Boolean, Optional ByVal aNoise() As Byte = Nothing) As Boolean
        Dim iUnit As Integer = CInt(sAddress.Substring(1)) - 1
        Dim bHouse As Byte = CByte(Houses(Asc(sAddress.ToUpper) - 65) * 16 + If(iUnit >= 8, &H4, 0))
        Dim bUnit As Byte = CByte(If((iUnit And 1) <> 0, &H10, 0) + If((iUnit And 2) <> 0, &H8, 0) + If((iUnit And 4) <> 0, &H40, 0) + If(bOn, 0, &H20))
        Dim lBytes As New List(Of Byte)(If(aNoise, New Byte() {}))
        lBytes.AddRange({bHouse, CByte(bHouse Xor &HFF), bUnit, CByte(bUnit Xor &HFF)})
        Dim aFrame() As Byte = lBytes.ToArray()
        SyncLock oLock
            If oStream Is Nothing Then Return False
            Try
                oStream.Write(aFrame, 0, aFrame.Length)
            Catch ex As Exception
                oStream = Nothing
                Return False
            End Try
        End SyncLock
        Console.WriteLine("W800 RF " & sAddress & If(bOn, " ON", " OFF"))
        Return True
    End Function

    Private Sub AcceptLoop()
        Try
            Do
                Dim oClient As TcpClient = oListener.AcceptTcpClient()
                SyncLock oLock
                    If oStream IsNot Nothing Then oStream.Close()
                    oStream = oClient.GetStream()
                End SyncLock
            Loop
        Catch ex As Exception
            ' listener stopped
        End Try
    End Sub
End Class

Module Program
    Sub Main(ByVal args() As String)
        Dim oReceiver As New W800Receiver(CInt(args(0)))
        oReceiver.Start()
        Console.WriteLine("W800 listening on 127.0.0.1:" & oReceiver.Port)
        Do
            Dim sLine As String = Console.ReadLine()
            If sLine Is Nothing Then Threading.Thread.Sleep(Threading.Timeout.Infinite)
            Dim aParts() As String = sLine.Trim.Split(" "c)
            If aParts.Length = 2 AndAlso Not oReceiver.Receive(aParts(0), aParts(1).ToUpper = "ON") Then
                Console.WriteLine("no PC connected")
            End If
        Loop
    End Sub
End Module
