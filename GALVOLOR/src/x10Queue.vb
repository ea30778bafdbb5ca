' Holds one queued item's values as a plain record: each property reads and writes only its own
' private field, with no validation and no link between properties.
Option Strict Off
Option Explicit On


''' <summary>
''' The ProgId attribute gives COM clients the programmatic identifier "X10Queue_NET.X10Queue" for
''' creating this class by name.
''' </summary>
<System.Runtime.InteropServices.ProgId("X10Queue_NET.X10Queue")>
Public Class X10Queue

    ''' <summary>
    ''' Fields start at their type defaults: the Byte and Short fields are zero, bStatus is False,
    ''' dTimeSent is DateTime.MinValue, and both strings are Nothing until assigned.
    ''' </summary>
    Private iHeader As Byte
    Private iRetryCommand As Byte
    Private iCommand As Byte
    Private iState As Short
    Private iRetry As Short
    Private iStatusRetry As Short
    Private bStatus As Boolean
    Private dTimeSent As DateTime
    Private sDC As String
    Private sTag As String

    Public Property Header() As Byte
        Get
            Return iHeader
        End Get
        Set(ByVal Value As Byte)
            iHeader = Value
        End Set
    End Property

    ''' <summary>
    ''' The property is exposed as Command_Renamed while its backing field is iCommand, so callers
    ''' must use this name to reach the command byte.
    ''' </summary>
    Public Property Command_Renamed() As Byte
        Get
            Return iCommand
        End Get
        Set(ByVal Value As Byte)
            iCommand = Value
        End Set
    End Property

    ''' <summary>
    ''' RetryCommand is stored apart from Command_Renamed, and setting one never changes the other.
    ''' </summary>
    Public Property RetryCommand() As Byte
        Get
            Return iRetryCommand
        End Get
        Set(ByVal Value As Byte)
            iRetryCommand = Value
        End Set
    End Property

    Public Property State() As Short
        Get
            Return iState
        End Get
        Set(ByVal Value As Short)
            iState = Value
        End Set
    End Property

    ''' <summary>
    ''' Retry and StatusRetry are independent Short fields; nothing here decrements or bounds them,
    ''' so any range rule is kept by the callers.
    ''' </summary>
    Public Property Retry() As Short
        Get
            Return iRetry
        End Get
        Set(ByVal Value As Short)
            iRetry = Value
        End Set
    End Property

    Public Property Status() As Boolean
        Get
            Return bStatus
        End Get
        Set(ByVal Value As Boolean)
            bStatus = Value
        End Set
    End Property

    ''' <summary>
    ''' TimeSent is only stored and never stamped here, so it reads DateTime.MinValue until a caller
    ''' sets it.
    ''' </summary>
    Public Property TimeSent() As DateTime
        Get
            Return dTimeSent
        End Get
        Set(ByVal Value As DateTime)
            dTimeSent = Value
        End Set
    End Property

    ''' <summary>
    ''' DC and Tag return Nothing if they were never assigned.
    ''' </summary>
    Public Property DC() As String
        Get
            Return sDC
        End Get
        Set(ByVal Value As String)
            sDC = Value
        End Set
    End Property

    Public Property Tag() As String
        Get
            Return sTag
        End Get
        Set(ByVal Value As String)
            sTag = Value
        End Set
    End Property

    Public Property StatusRetry() As Short
        Get
            Return iStatusRetry
        End Get
        Set(ByVal Value As Short)
            iStatusRetry = Value
        End Set
    End Property

End Class
