' Holds one queued outgoing message and its bookkeeping: either a byte payload, or a command
' string with a duration, together with a DC tag, status, index and retry counters. Add, AddDC and
' AddEther each reset the retry counter to 2. After that, Retry or RetryEther, which share that
' one counter, hand the message back twice and then return Nothing.
Imports System.Runtime.InteropServices

''' <summary>
''' The ProgId attribute exposes the class to COM under this name.
''' </summary>
<ProgId("ByteQueue_NET.ByteQueue")> Public Class ByteQueue
    Dim bDataValue() As Byte
    Dim sStatus As String
    Dim iRetry As Short
    Dim sDC As String
    Dim bCommand As Byte
    Dim sCommand As String
    Dim iCommandRetryCount As Short
    Dim sDuration As String
    Dim iIndex As Short

    Public WriteOnly Property Add() As Byte()
        Set(ByVal Value As Byte())
            ' Cloning keeps later edits to the caller's array out of the queued payload. This path
            ' also clears DC and status.
            bDataValue = DirectCast(Value.Clone, Byte())
            sDC = ""
            iRetry = 2
            sStatus = ""
        End Set
    End Property
    Public ReadOnly Property Retry() As Byte()   'Returns data bytes to be resent... when decrement leads to a negative value, return nothing indicating no more retries.
        Get
            ' After an add sets the counter to 2, successive calls return the data, the data, and
            ' then Nothing.
            iRetry = CShort(iRetry - 1)
            If iRetry < 0 Then Return Nothing
            Return bDataValue
        End Get
    End Property
    Public ReadOnly Property RetryEther() As String() 'Returns data bytes to be resent... when decrement leads to a negative value, return nothing indicating no more retries.
        Get
            iRetry = CShort(iRetry - 1)
            If iRetry < 0 Then Return Nothing
            ' A two-element array holding the command and then the duration, the same layout that
            ' EtherValue returns.
            Dim s() As String = New String(1) {sCommand, sDuration}
            Return s
        End Get
    End Property
    Public Property index() As Short
        Set(ByVal value As Short)
            iIndex = value
        End Set
        Get
            Return iIndex
        End Get
    End Property
    Public Property RetryCount() As Short
        Set(ByVal Value As Short)
            iRetry = Value
        End Set
        Get
            Return iRetry
        End Get
    End Property
    Public Property CommandRetryCount() As Short
        Set(ByVal Value As Short)
            iCommandRetryCount = Value
        End Set
        Get
            Return iCommandRetryCount
        End Get
    End Property
    ''' <summary>
    ''' Returns the stored array itself, not a copy, so changes made by a caller alter the queued
    ''' payload.
    ''' </summary>
    Public ReadOnly Property DataValue() As Byte()
        Get
            Return bDataValue
        End Get
    End Property
    Public ReadOnly Property EtherValue() As String()
        Get
            Return New String() {sCommand, sDuration}
        End Get
    End Property
    Public ReadOnly Property DC() As String
        Get
            Return sDC
        End Get
    End Property
    Public Sub AddDC(ByVal bData() As Byte, ByVal s2 As String)
        ' Unlike the Add property, this path leaves Status unchanged.
        bDataValue = DirectCast(bData.Clone, Byte())
        sDC = s2
        iRetry = 2
    End Sub
    Public Sub AddEther(ByVal sIn As String, ByVal sDur As String, ByVal s2 As String)
        ' Only the command fields are set here; any byte payload from an earlier add stays in
        ' DataValue.
        sCommand = CStr(sIn.Clone)
        sDC = s2
        sDuration = sDur
        iRetry = 2
    End Sub
    Public Property Status() As String
        Set(ByVal Value As String)
            sStatus = Value
        End Set
        Get
            Return sStatus
        End Get
    End Property
    Public Property Duration() As String
        Set(ByVal Value As String)
            sDuration = Value
        End Set
        Get
            Return sDuration
        End Get
    End Property
    Public Property Command_Renamed() As Byte
        Set(ByVal value As Byte)
            bCommand = value
        End Set
        Get
            Return bCommand
        End Get
    End Property

End Class
