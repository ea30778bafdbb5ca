'*****************************************************************************************************
' CM11A
'
' Stand-in for the X10 CM11A powerline interface, a device. dalraTo reaches it over TCP at
' [RAIN8SETUP] Rain8X10IP:Rain8X10Port (CM11A.vb OpenX10Socket); it listens on 127.0.0.1 only.
' It speaks the CM11A's byte protocol: a header byte (bit 2 set; bit 1 set for a function) and a
' code byte are answered with their checksum (header + code, one byte); the &H00 that confirms
' them sends the code on the powerline and is answered with &H55. X10 heard on the powerline is
' announced with &H5A polls until the PC answers &HC3, then uploaded as size, mask and data
' bytes. After a power failure it asks for the clock with &HA5 until the PC answers &H9B.
' The modules on its powerline keep their on/off state and answer a status request with Status
' On or Status Off, which the interface hears and uploads like any other X10.
'
' Run: mono CM11A.exe <port>. Each line typed is heard on the powerline ("A3 ON", "A OFF" for a
' function alone); "power" is a power failure. What goes out on the powerline is printed.
'*****************************************************************************************************
Public Class CM11AInterface

    ' X10 code of house letters A..P and of units 1..16 (the same 4-bit table).
    Private Shared ReadOnly Codes() As Byte = {&H6, &HE, &H2, &HA, &H1, &H9, &H5, &HD, &H7, &HF, &H3, &HB, &H0, &H8, &H4, &HC}
    Public Shared ReadOnly Functions() As String = {"ALL UNITS OFF", "ALL LIGHTS ON", "ON", "OFF", "DIM", "BRIGHT", "ALL LIGHTS OFF", _
        "EXTENDED CODE", "HAIL REQUEST", "HAIL ACK", "PRESET DIM 1", "PRESET DIM 2", "EXTENDED DATA", "STATUS ON", "STATUS OFF", "STATUS REQUEST"}

    Private ReadOnly oListener As TcpListener
    Private oStream As NetworkStream
    Private ReadOnly oLock As New Object
    Private oPollTimer As Threading.Timer

    ''' <summary>Every transmission put on the powerline, as "A1 ON" (or "A ALL UNITS OFF").</summary>
    Public ReadOnly Transmitted As New List(Of String)
    Private ReadOnly colAddressed As New List(Of String)
    Private bLastWasFunction As Boolean
    Private ReadOnly dicModuleOn As New Dictionary(Of String, Boolean)
    Private ReadOnly colHeard As New List(Of Byte())
    Private iHeader As Integer = -1
    Private iCode As Integer = -1
    Private bPolling As Boolean
    Private bClockRequest As Boolean

    Public Sub New(ByVal iPort As Integer)
        oListener = New TcpListener(IPAddress.Loopback, iPort)
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(oListener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Public Sub Start()
        oListener.Start()
        oPollTimer = New Threading.Timer(AddressOf PollTick, Nothing, 1000, 1000)
        Dim oThread As New Threading.Thread(AddressOf AcceptLoop)
        oThread.IsBackground = True
        oThread.Start()
    End Sub

    Public Sub [Stop]()
        oPollTimer.Dispose()
        oListener.Stop()
        SyncLock oLock
            If oStream IsNot Nothing Then oStream.Close()
        End SyncLock
    End Sub

    ''' <summary>X10 heard on the powerline (a wall switch, a module's status): "A3" and "ON".</summary>
    Public Sub Hear(ByVal sAddress As String, ByVal sFunction As String)
        Dim iFunction As Integer = Array.IndexOf(Functions, sFunction.ToUpper)
        If iFunction < 0 Then Exit Sub
        SyncLock oLock
            If sAddress.Length > 1 Then colHeard.Add(New Byte() {Address(sAddress), 0})
            colHeard.Add(New Byte() {CByte(Codes(Asc(sAddress.ToUpper) - 65) * 16 + iFunction), 1})
        End SyncLock
        PollTick(Nothing)
    End Sub

    Public Sub PowerFail()
        bClockRequest = True
        PollTick(Nothing)
    End Sub

    Public Sub ClearTransmitted()
        SyncLock oLock
            Transmitted.Clear()
        End SyncLock
    End Sub

    Public Function WaitForTransmission(ByVal sText As String, ByVal iMilliseconds As Integer) As Boolean
        Dim dEnd As Date = Now.AddMilliseconds(iMilliseconds)
        Do
            SyncLock oLock
                If Transmitted.Contains(sText) Then Return True
            End SyncLock
            Threading.Thread.Sleep(50)
        Loop While Now < dEnd
        Return False
    End Function

    Private Shared Function Address(ByVal sAddress As String) As Byte
        Return CByte(Codes(Asc(sAddress.ToUpper) - 65) * 16 + Codes(CInt(sAddress.Substring(1)) - 1))
    End Function

    Private Shared Function Decode(ByVal iNibble As Integer) As Integer
        Return Array.IndexOf(Codes, CByte(iNibble And &HF))
    End Function

    ' Once a second: ask for the clock, else announce heard X10 with a poll.
    Private Sub PollTick(ByVal state As Object)
        SyncLock oLock
            If oStream Is Nothing Then Exit Sub
            If bClockRequest Then
                Send(&HA5)
            ElseIf colHeard.Count > 0 Then
                bPolling = True
                Send(&H5A)
            End If
        End SyncLock
    End Sub

    Private Sub AcceptLoop()
        Try
            Do
                Dim oClient As TcpClient = oListener.AcceptTcpClient()
                SyncLock oLock
                    If oStream IsNot Nothing Then oStream.Close()
                    oStream = oClient.GetStream()
                    iHeader = -1
                    iCode = -1
                End SyncLock
                Dim oThread As New Threading.Thread(AddressOf ReadLoop)
                oThread.IsBackground = True
                oThread.Start(oClient.GetStream())
            Loop
        Catch ex As Exception
            ' listener stopped
        End Try
    End Sub

    Private Sub ReadLoop(ByVal oState As Object)
        Dim oMyStream As NetworkStream = CType(oState, NetworkStream)
        Dim aBuffer(255) As Byte
        Try
            Do
                Dim iRead As Integer = oMyStream.Read(aBuffer, 0, aBuffer.Length)
                If iRead <= 0 Then Exit Do
                For i As Integer = 0 To iRead - 1
                    Receive(aBuffer(i))
                Next
            Loop
        Catch ex As Exception
            ' connection closed
        End Try
    End Sub

    Private Sub Receive(ByVal b As Byte)
        SyncLock oLock
            If iHeader >= 0 AndAlso iCode < 0 Then
                ' the code that follows a header: answer the checksum
                iCode = b
                Send(CByte((iHeader + iCode) And &HFF))
            ElseIf iCode >= 0 AndAlso b = &H0 Then
                ' checksum confirmed: send the code on the powerline
                Transmit(iHeader, iCode)
                iHeader = -1
                iCode = -1
                Send(&H55)
            ElseIf bPolling AndAlso b = &HC3 Then
                Upload()
            ElseIf b = &H9B Then
                ' the PC answers the clock request (the time bytes, when sent, are not headers)
                bClockRequest = False
                iHeader = -1
                iCode = -1
            ElseIf (b And &H4) <> 0 Then
                ' a new header, also when the PC sends again after a wrong checksum
                iHeader = b
                iCode = -1
            End If
        End SyncLock
    End Sub

    Private Sub Transmit(ByVal iHead As Integer, ByVal iWhat As Integer)
        Dim sHouse As String = Chr(65 + Decode(iWhat >> 4))
        If (iHead And &H2) = 0 Then
            If bLastWasFunction Then colAddressed.Clear()
            bLastWasFunction = False
            Dim sAddress As String = sHouse & (Decode(iWhat) + 1)
            If Not colAddressed.Contains(sAddress) Then colAddressed.Add(sAddress)
            Exit Sub
        End If
        bLastWasFunction = True
        Dim sFunction As String = Functions(iWhat And &HF)
        Dim bAny As Boolean = False
        For Each sAddress As String In colAddressed
            If sAddress.Substring(0, 1) <> sHouse Then Continue For
            bAny = True
            Log(sAddress & " " & sFunction)
            If sFunction = "ON" Or sFunction = "OFF" Then dicModuleOn(sAddress) = (sFunction = "ON")
            If sFunction = "STATUS REQUEST" Then
                ' the addressed module answers on the powerline
                colHeard.Add(New Byte() {Address(sAddress), 0})
                colHeard.Add(New Byte() {CByte((iWhat And &HF0) + If(dicModuleOn.ContainsKey(sAddress) AndAlso dicModuleOn(sAddress), 13, 14)), 1})
            End If
        Next
        If Not bAny Then Log(sHouse & " " & sFunction)
    End Sub

    Private Sub Log(ByVal sText As String)
        Transmitted.Add(sText)
        Console.WriteLine("X10 OUT " & sText)
    End Sub

    ' Upload buffer: size (mask and data bytes), mask (bit n set: data byte n is a function), data.
    Private Sub Upload()
        bPolling = False
        Dim iCount As Integer = Math.Min(colHeard.Count, 8)
        Dim aBytes(iCount + 1) As Byte
        aBytes(0) = CByte(iCount + 1)
        For i As Integer = 0 To iCount - 1
            aBytes(i + 2) = colHeard(i)(0)
            If colHeard(i)(1) = 1 Then aBytes(1) = CByte(aBytes(1) Or (1 << i))
        Next
        colHeard.RemoveRange(0, iCount)
        oStream.Write(aBytes, 0, aBytes.Length)
    End Sub

    Private Sub Send(ByVal b As Byte)
        Try
            oStream.Write(New Byte() {b}, 0, 1)
        Catch ex As Exception
            ' the PC has gone; it reconnects
        End Try
    End Sub
End Class

Module Program
    Sub Main(ByVal args() As String)
        Dim oInterface As New CM11AInterface(CInt(args(0)))
        oInterface.Start()
        Console.WriteLine("CM11A listening on 127.0.0.1:" & oInterface.Port)
        Do
            Dim sLine As String = Console.ReadLine()
            If sLine Is Nothing Then Threading.Thread.Sleep(Threading.Timeout.Infinite)
            sLine = sLine.Trim
            If sLine.ToLower = "power" Then
                oInterface.PowerFail()
            ElseIf sLine.Contains(" ") Then
                oInterface.Hear(sLine.Substring(0, sLine.IndexOf(" ")), sLine.Substring(sLine.IndexOf(" ") + 1))
            End If
        Loop
    End Sub
End Module
