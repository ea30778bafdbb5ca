' Carries a status request's DC string, transmit time and retry count as read/write properties
' that store values unchecked in private fields.
Imports System
Imports System.Runtime.CompilerServices

''' <summary>
''' The ProgID attribute gives COM clients the name they use to create this class.
''' </summary>
<System.Runtime.InteropServices.ProgID("StatusRequest_NET.StatusRequest")> _
Public Class StatusRequest
    Private sDC As String
    Private dTransmitTime As DateTime
    ''' <summary>
    ''' Int16 limits the retry count to the range -32768 to 32767.
    ''' </summary>
    Private iRetry As Int16

    Public Property DC() As String
        Get
            DC = sDC
        End Get
        Set(ByVal value As String)
            sDC = value
        End Set
    End Property
    Public Property TransmitTime() As DateTime
        Get
            TransmitTime = dTransmitTime
        End Get
        Set(ByVal value As DateTime)
            dTransmitTime = value
        End Set
    End Property
    Public Property Retry() As Int16
        Get
            Retry = iRetry
        End Get
        Set(ByVal value As Int16)
            iRetry = value
        End Set
    End Property
End Class
