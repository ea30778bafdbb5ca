' Sends five-byte command frames to an RF transmitter on a serial port by toggling the port's DTR
' and RTS lines instead of writing data. Callers pass in the SerialPort through ComObject, set
' ComPort, and then call Init, which opens the port and cycles both lines. Exec looks up the house
' and unit codes, builds the frame, and hands each byte to Send. Send clocks the bits out from the
' top bit down. Failures are caught and their text is kept for Status.
Option Strict Off
Option Explicit On 
Friend Class CM17A
    ' Commands
    ' Sequence:
    ' Byte 1 = 0xD5
    ' Byte 2 = 0xAA
    ' Byte 3 = House and ON/OFF level
    '
    ' On this system, DtrEnable of COM port is used for driving RF Out
    '
    Private iPort As Short
    Private sErr As String
    Private iErr As Integer
    Private UnitLookup() As Short
    Private HouseLookup() As Short
    Private Mask() As Short
    Private oPort As System.IO.Ports.SerialPort
    Private Sub Class_Initialize_Renamed()
        ' Mask selects bits 7 down to 0, so Send walks each byte starting from its top bit.
        Mask = New Short() {&H80S, &H40S, &H20S, &H10S, &H8S, &H4S, &H2S, &H1S}
        UnitLookup = New Short() {&H0S, &H10S, &H8S, &H18S, &H40S, &H50S, &H48S, &H58S}
        ' Indexed by the house letter minus "A", so "A" to "P" map to the sixteen entries; for
        ' example, "C" gives index 2 and &H40.
        HouseLookup = New Short() {&H60S, &H70S, &H40S, &H50S, &H80S, &H90S, &HA0S, &HB0S, &HE0S, &HF0S, &HC0S, &HD0S, &H0S, &H10S, &H20S, &H30S}
        iPort = 0
        sErr = ""
        iErr = 0
    End Sub
    Public Sub New()
        Class_Initialize_Renamed()
    End Sub
    Private Sub Class_Terminate_Renamed()
        oPort = Nothing
    End Sub
    Public ReadOnly Property Status() As String
        Get
            Return sErr
        End Get
    End Property
    Public Property ComPort() As Short
        Get
            Return iPort
        End Get
        Set(ByVal Value As Short)
            iPort = Value
        End Set
    End Property
    Public WriteOnly Property ComObject() As System.IO.Ports.SerialPort
        Set(ByVal Value As System.IO.Ports.SerialPort)
            oPort = Value
        End Set
    End Property
    Public Function Init() As Integer
        ' OpenPort reads IsOpen on oPort and configures that same object, so ComObject must be set
        ' before Init is called.
        Call OpenPort(iPort)

        If sErr = "" Then
            With oPort
                ' Both lines are dropped for 50 ms and then raised, leaving them high at rest,
                ' which is the state Send0 and Send1 pulse from.
                .DtrEnable = False
                .RtsEnable = False
                Call WaitMS(50)
                .DtrEnable = True
                .RtsEnable = True
            End With
        End If

        ' Only OpenPort sets this code: 0 on success, or -1 for a port number of zero or less or
        ' for an exception while opening.
        Init = iErr
    End Function
    Public Sub ResetCom()
        Dim x As System.IO.Ports.SerialPort
        Try
20:         x = oPort
30:         x.Close()
40:         x = Nothing

50:         sErr = ""
60:         iErr = 0

        Catch e As Exception
            ' On failure the message is kept, but iErr keeps its previous value.
            sErr = e.Message
        End Try

    End Sub
    ''' <summary>
    ''' Worked example: house "c", unit "10", command 0 sends &amp;HD5 and &amp;HAA. Next comes
    ''' HouseLookup(2)=&amp;H40 plus &amp;H4 for units 9 to 16, giving &amp;H44. Then &amp;H20 plus
    ''' UnitLookup(10-1-8)=&amp;H10, giving &amp;H30, and finally &amp;HAD. Command 1 starts from
    ''' &amp;H00 instead of &amp;H20. A unit outside 1 to 16 or a house outside A to P raises an
    ''' index error that ends in the Catch.
    ''' </summary>
    Public Sub Exec(ByVal sHouse As String, ByVal sUnit As String, ByVal iCommand As Short)
        Dim iByte As Short
        Dim iHouseCode As Short
        Dim iUnitCode As Short
        Dim iUnit As Short
        Dim bAllLightsMode As Boolean

        ' Every call waits two seconds before the frame begins.
        Try
30:         Call System.Threading.Thread.Sleep(2000)

            ' Send header and dim time
50:         Call Send(&HD5S)
60:         Call Send(&HAAS)

            ' Send house
70:         iHouseCode = Val(HouseLookup(Asc(sHouse.ToUpper) - Asc("A")))
80:         iUnitCode = CShort(Val(sUnit)) - 1
90:         If iUnitCode >= 8 Then
                ' Must send extended address commands
100:            Call Send(iHouseCode + &H4S)
110:
            Else
120:            Call Send(iHouseCode)
130:
            End If

140:        bAllLightsMode = True
150:        If iCommand = 1 Then
                ' Dim
160:            iByte = &H0S
170:
            Else
                ' ON or OFF
180:            iByte = &H20S
190:
            End If

            ' Add unit code
200:        If bAllLightsMode Then
210:            If iUnitCode >= 8 Then
220:                iUnit = iUnitCode - 8
230:
                Else
240:                iUnit = iUnitCode
250:
                End If

260:            iByte = iByte + CShort(Val(UnitLookup(iUnit)))
270:
            End If

280:        Call Send(iByte)
290:        Call Send(&HADS)

300:        sErr = ""
310:        iErr = 0
        Catch e As Exception
            ' Only sErr is set here; iErr is left as it was.
            sErr = "CM17A Exec " & e.Message
        End Try

    End Sub
    Private Sub Send(ByVal iByte As Short)
        Dim i As Short

        For i = 0 To 7
            ' For example, &H44 (01000100) becomes Send0, Send1, Send0, Send0, Send0, Send1,
            ' Send0, Send0.
            If (CShort(Val(Mask(i))) And iByte) = 0 Then
                Call Send0()
            Else
                Call Send1()
            End If
        Next

        Call EchoText("RF OUT | " & ToHexByte(CByte(iByte)))
    End Sub
    ''' <summary>
    ''' A 0 bit is a 1 ms low pulse on RTS while DTR stays high.
    ''' </summary>
    Private Sub Send0()
        With oPort
            .RtsEnable = False
            Call WaitMS(1)
            .RtsEnable = True
        End With
    End Sub
    ''' <summary>
    ''' A 1 bit is the same 1 ms pulse, but on DTR.
    ''' </summary>
    Private Sub Send1()
        With oPort
            .DtrEnable = False
            Call WaitMS(1)
            .DtrEnable = True
        End With
    End Sub
    Private Sub OpenPort(ByVal i As Short)
        Dim x As System.IO.Ports.SerialPort

        Try
            If i <= 0 Then
                Call hsWritelog("dalraTo", "CM17A port number " & i & " is not valid")
                sErr = "CM17A OpenPort port number " & i & " is not valid"
                iErr = -1
                Exit Sub
            End If
            ' A port that is already open keeps its current settings, and sErr and iErr are left
            ' unchanged.
            If oPort.IsOpen = True Then
                Exit Sub
            End If

20:         x = oPort
            ' The number is appended to "COM"; for example, 3 gives "COM3".
            x.PortName = "COM" & i
            x.ReceivedBytesThreshold = 1
            x.BaudRate = 4800
            x.Parity = System.IO.Ports.Parity.None
            x.DataBits = 8
            x.StopBits = System.IO.Ports.StopBits.One
            x.DtrEnable = True
            x.RtsEnable = True
            x.Encoding = System.Text.Encoding.UTF8
            x.Handshake = System.IO.Ports.Handshake.None

            Call x.Open()

150:        x = Nothing

160:        sErr = ""
170:        iErr = 0
        Catch e As Exception
            sErr = "CM17A OpenPort " & e.Message
            iErr = -1
        End Try
    End Sub
End Class
