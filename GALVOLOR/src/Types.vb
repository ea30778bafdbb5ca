''' <summary>
''' Three plain record types: a queued message with target, UID, class, section, data and subaddress
''' strings; a report with serial number, index, state, name, function type and two flags; and a
''' status request with transmit time, retry count, address, content and state. Each property only
''' stores and returns its own private field, with no validation, conversion or shared state, so the
''' values can be set in any order. The two public classes carry COM ProgIds so COM clients can
''' create them by those strings.
''' </summary>
Friend Class xapQueuedMessage
    ''' <summary>
    ''' Unassigned String fields stay Nothing, so a getter returns Nothing, not an empty string,
    ''' until its setter has run.
    ''' </summary>
    Private sTarget As String
    Private sClass As String
    Private sSection As String
    Private sData As String
    Private sSubaddress As String
    Private sUID As String
    ''' <summary>
    ''' The setters accept any value, including Nothing or empty text, and never check or trim it.
    ''' </summary>
    Public Property MsgTarget() As String
        Get
            Return sTarget
        End Get
        Set(ByVal Value As String)
            sTarget = Value
        End Set
    End Property
    Public Property MsgUID() As String
        Get
            Return sUID
        End Get
        Set(ByVal Value As String)
            sUID = Value
        End Set
    End Property
    Public Property MsgClass() As String
        Get
            Return sClass
        End Get
        Set(ByVal Value As String)
            sClass = Value
        End Set
    End Property
    Public Property MsgSection() As String
        Get
            Return sSection
        End Get
        Set(ByVal Value As String)
            sSection = Value
        End Set
    End Property
    Public Property MsgData() As String
        Get
            Return sData
        End Get
        Set(ByVal Value As String)
            sData = Value
        End Set
    End Property
    Public Property MsgSubAddress() As String
        Get
            Return sSubaddress
        End Get
        Set(ByVal Value As String)
            sSubaddress = Value
        End Set
    End Property
End Class

''' <summary>
''' Once the assembly is registered for COM interop, this ProgId is the string COM clients use to
''' create the class, so renaming it breaks late-bound callers that use the old string.
''' </summary>
<System.Runtime.InteropServices.ProgId("xAPReport_NET.xAPReport")> Public Class xAPReport
    ''' <summary>
    ''' Both flags read False until they are set.
    ''' </summary>
    Private bDB As Boolean
    Private bBSC As Boolean
    Private sIndex As String
    Private sState As String
    Private sFunctionType As String
    Private sName As String
    Private sSerialNumber As String
    Public Property SerialNumber() As String
        Get
            Return sSerialNumber
        End Get
        Set(ByVal Value As String)
            sSerialNumber = Value
        End Set
    End Property
    Public Property DB() As Boolean
        Get
            Return bDB
        End Get
        Set(ByVal Value As Boolean)
            bDB = Value
        End Set
    End Property
    Public Property BSC() As Boolean
        Get
            Return bBSC
        End Get
        Set(ByVal Value As Boolean)
            bBSC = Value
        End Set
    End Property
    Public Property UIDindex() As String
        Get
            Return sIndex
        End Get
        Set(ByVal Value As String)
            sIndex = Value
        End Set
    End Property
    Public Property State() As String
        Get
            Return sState
        End Get
        Set(ByVal Value As String)
            sState = Value
        End Set
    End Property
    ''' <summary>
    ''' VB is case-insensitive, so .NET callers may write this lowercase property as Name; COM
    ''' clients see it under its declared name.
    ''' </summary>
    Public Property name() As String
        Get
            Return sName
        End Get
        Set(ByVal Value As String)
            sName = Value
        End Set
    End Property
    Public Property FunctionType() As String
        Get
            Return sFunctionType
        End Get
        Set(ByVal Value As String)
            sFunctionType = Value
        End Set
    End Property
End Class

<System.Runtime.InteropServices.ProgId("xAPStatusRequest_NET.xAPStatusRequest")> Public Class xAPStatusRequest
    ''' <summary>
    ''' Until assigned, this field holds Date.MinValue, so reading TransmitTime before setting it
    ''' gives that value rather than a current time.
    ''' </summary>
    Private dTransmitTime As Date
    ''' <summary>
    ''' Short holds -32768 to 32767, and with VB's default overflow checking, raising it past 32767
    ''' throws an OverflowException.
    ''' </summary>
    Private iRetry As Short
    ''' <summary>
    ''' Content and Address are stored exactly as given, with no parsing or length limit.
    ''' </summary>
    Private sContent As String
    Private sAddress As String
    Private sState As String
    Public Property State() As String
        Get
            Return sState
        End Get
        Set(ByVal Value As String)
            sState = Value
        End Set
    End Property
    Public Property TransmitTime() As Date
        Get
            Return dTransmitTime
        End Get
        Set(ByVal Value As Date)
            dTransmitTime = Value
        End Set
    End Property
    Public Property Retry() As Short
        Get
            Return iRetry
        End Get
        Set(ByVal Value As Short)
            iRetry = Value
        End Set
    End Property
    Public Property Address() As String
        Get
            Return sAddress
        End Get
        Set(ByVal Value As String)
            sAddress = Value
        End Set
    End Property
    Public Property Content() As String
        Get
            Return sContent
        End Get
        Set(ByVal Value As String)
            sContent = Value
        End Set
    End Property
End Class
