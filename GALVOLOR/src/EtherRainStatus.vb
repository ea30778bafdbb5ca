' Holds one outgoing byte payload with a small retry budget, plus status strings and a command
' byte that callers set and read freely. Add or AddDC stores a copy of the payload and resets the
' budget to 2; AddDC also records a DC string, while Add clears it. Each read of Retry then spends
' one unit of that budget, handing back the payload until it runs out.
Option Strict Off
Option Explicit On

Public Class EtherRainStatus
    Private bDataValue() As Byte
    Private sOperatingStatus As String
    Private sCommandStatus As String
    Private sOperatingResult As String
    Private sMostRecent As String
    Private sRainStatus As String
    Private iRetry As Short
    Private sDC As String
    Private bCommand As Byte
    Private iCommandRetryCount As Short

    Private iIndex As Short
    Public WriteOnly Property Add() As Byte()
        Set(ByVal Value As Byte())
            ' Clone keeps a copy, so changes the caller later makes to its own array don't alter
            ' the stored payload.
            bDataValue = CType(Value.Clone(), System.Byte())
            sDC = ""
            iRetry = 2


        End Set
    End Property

    Public ReadOnly Property Retry() As Byte()
        Get
            ' Reading this property spends one try. After Add sets 2, the first read leaves 1 and
            ' the second leaves 0, and both return the payload; the third read leaves -1 and
            ' returns Nothing, as does every later read.
            iRetry = iRetry - 1
            If iRetry < 0 Then
                Return Nothing
            Else
                Return bDataValue
            End If
        End Get
    End Property
    Public Property index() As Short
        Get
            index = iIndex
        End Get
        Set(ByVal Value As Short)
            iIndex = Value
        End Set
    End Property
    Public Property RetryCount() As Short
        Get
            ' Reads the budget without spending it. Setting it directly changes how many more
            ' Retry reads return the payload.
            RetryCount = iRetry
        End Get
        Set(ByVal Value As Short)
            iRetry = Value

        End Set
    End Property

    Public Property CommandRetryCount() As Short
        Get
            CommandRetryCount = iCommandRetryCount
        End Get
        Set(ByVal Value As Short)
            iCommandRetryCount = Value
        End Set
    End Property
    Public ReadOnly Property DataValue() As Byte()
        Get
            DataValue = bDataValue
        End Get
    End Property
    Public ReadOnly Property DC() As String
        Get
            DC = sDC
        End Get
    End Property
    Public Property OperatingStatus() As String
        Get
            OperatingStatus = sOperatingStatus
        End Get
        Set(ByVal Value As String)
            sOperatingStatus = Value
        End Set
    End Property
    Public Property CommandStatus() As String
        Get
            CommandStatus = sCommandStatus
        End Get
        Set(ByVal Value As String)
            sCommandStatus = Value
        End Set
    End Property
    Public Property OperatingResult() As String
        Get
            OperatingResult = sOperatingResult
        End Get
        Set(ByVal Value As String)
            sOperatingResult = Value

        End Set
    End Property
    Public Property MostRecent() As String
        Get
            MostRecent = sMostRecent
        End Get
        Set(ByVal Value As String)
            sMostRecent = Value

        End Set
    End Property
    Public Property RainStatus() As String
        Get
            RainStatus = sRainStatus
        End Get
        Set(ByVal Value As String)
            sRainStatus = Value

        End Set
    End Property
    Public Property Command_Renamed() As Byte
        Get
            Command_Renamed = bCommand
        End Get
        Set(ByVal Value As Byte)
            bCommand = Value
        End Set
    End Property
    Public Sub AddDC(ByVal bData() As Byte, ByVal s2 As String)
        bDataValue = CType(bData.Clone(), System.Byte())
        ' Unlike Add, which clears DC, this keeps s2 alongside the payload so DC reports it.
        sDC = s2
        iRetry = 2
    End Sub

End Class
