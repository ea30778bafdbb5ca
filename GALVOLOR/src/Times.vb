' Carries four Short values, StartTime, EndTime, OverbookCount and Flow, as plain properties with
' no checks or conversion.
Imports System.Runtime.InteropServices
''' <summary>
''' ProgId sets the name COM clients use to create this class, Times_NET.Times.
''' </summary>
<ProgId("Times_NET.Times")> _
Public Class Times

    Private iStartTime As Short
    Private iEndTime As Short
    Private iOverbookCount As Short
    Private iFlow As Short
    ''' <summary>
    ''' Setters accept any Short, including negative values, without checking that EndTime follows
    ''' StartTime.
    ''' </summary>
    Property StartTime() As Short
        Get
            StartTime = iStartTime
        End Get
        Set(ByVal Value As Short)
            iStartTime = Value
        End Set
    End Property
    Property EndTime() As Short
        Get
            EndTime = iEndTime
        End Get
        Set(ByVal Value As Short)
            iEndTime = Value
        End Set
    End Property
    Property OverbookCount() As Short
        Get
            OverbookCount = iOverbookCount
        End Get
        Set(ByVal Value As Short)
            iOverbookCount = Value
        End Set
    End Property
    Property Flow() As Short
        Get
            Flow = iFlow
        End Get
        Set(ByVal Value As Short)
            iFlow = Value
        End Set
    End Property
End Class
