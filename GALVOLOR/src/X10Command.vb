''' <summary>
''' Plain data holder for one command: the command text, a DC value, a module type, a retry command
''' and a flag that suppresses logging, exposed to COM under the given ProgId. Each property just
''' stores and returns its backing field with no checks, so any value, including Nothing, passes
''' through unchanged.
''' </summary>
<Runtime.InteropServices.ProgId("X10Command_NET.X10Command")> _
Public Class X10Command
    Private sCommand As String
    Private sDC As String
    Private iModuleType As Short
    Private bNoLog As Boolean
    Private sRetryCommand As String

    Public Property Command_Renamed() As String
        Get
            Return sCommand
        End Get
        Set(ByVal Value As String)
            sCommand = Value
        End Set
    End Property

    Public Property DC() As String
        Get
            Return sDC
        End Get
        Set(ByVal Value As String)
            sDC = Value
        End Set
    End Property

    Public Property ModuleType() As Short
        Get
            Return iModuleType
        End Get
        Set(ByVal Value As Short)
            iModuleType = Value
        End Set
    End Property

    Public Property RetryCommand() As String
        Get
            Return sRetryCommand
        End Get
        Set(ByVal Value As String)
            sRetryCommand = Value
        End Set
    End Property

    Public Property NoLog() As Boolean
        Get
            Return bNoLog
        End Get
        Set(ByVal Value As Boolean)
            bNoLog = Value
        End Set
    End Property

End Class
