''' <summary>
''' Holds the settings and last known state of one device as plain fields behind properties, with no
''' logic beyond the case handling of HC. A device code can be set in one step through DeviceCode,
''' which fills both HC and DC, or through HC and DC separately. index and ref read the same field.
''' </summary>
Class Device
    Private sLocation As String
    Private sType As String
    Private sHC As String
    Private sDC As String
    Private sInterface As String

    Private iMisc As Integer
    Private iIoType As Int16
    Private sIOMisc As String

    'is this device on or off?
    Private iStatus As Integer

    'display information
    Private iValue As Integer
    Private sString As String

    'when was last communication with device
    Private dDate As Date

    'index - so we know where we are in the grand scheme of things
    Private iIndex As Integer
    Private sName As String

    Private bHide As Boolean

    ''' <summary>
    ''' Sets Hide to False. New calls it, and because it is public, calling it later on a live
    ''' object resets Hide.
    ''' </summary>
    Public Sub Class_Initialize_Renamed()
        bHide = False
    End Sub

    Public Sub New()
        Class_Initialize_Renamed()
    End Sub

    Public Property Hide() As Boolean
        Get
            Hide = bHide
        End Get
        Set(ByVal Value As Boolean)
            bHide = Value
        End Set
    End Property

    Public Property index() As Integer
        Get
            index = iIndex
        End Get
        Set(ByVal Value As Integer)
            iIndex = Value
        End Set
    End Property

    ''' <summary>
    ''' Write-only. It splits a code into its first character, upper-cased into HC, and the rest
    ''' into DC. For example, "a12" gives HC "A" and DC "12", and a single character "b" gives HC
    ''' "B" and DC "". An empty or Nothing value compares equal to "" in VB, so it clears both.
    ''' </summary>
    Public WriteOnly Property DeviceCode() As String
        Set(ByVal Value As String)
            If Value = "" Then
                sHC = ""
                sDC = ""
            Else
                sHC = Value.Substring(0, 1).ToUpper()
                sDC = Value.Substring(1)
            End If
        End Set
    End Property

    Public Property DeviceValue() As Integer
        Get
            DeviceValue = iValue
        End Get
        Set(ByVal Value As Integer)
            iValue = Value
        End Set
    End Property

    Public Property DeviceString() As String
        Get
            DeviceString = sString
        End Get
        Set(ByVal Value As String)
            sString = Value
        End Set
    End Property

    Public Property DeviceStatus() As Integer
        Get
            DeviceStatus = iStatus
        End Get
        Set(ByVal Value As Integer)
            iStatus = Value
        End Set
    End Property

    Public Property DeviceLastChange() As Date
        Get
            DeviceLastChange = dDate
        End Get
        Set(ByVal Value As Date)
            dDate = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the same field as index, so setting index changes ref too. ref itself has no setter.
    ''' </summary>
    ReadOnly Property ref() As Integer
        Get
            ref = iIndex
        End Get
    End Property

    Public Property Location() As String
        Get
            Location = sLocation
        End Get
        Set(ByVal Value As String)
            sLocation = Value
        End Set
    End Property

    Public Property Dev_type_string() As String
        Get

            Dev_type_string = sType

        End Get
        Set(ByVal Value As String)

            sType = Value

        End Set
    End Property

    ''' <summary>
    ''' Upper-cases any non-empty value, just as DeviceCode does, so HC reads back in upper case
    ''' however it was set.
    ''' </summary>
    Public Property HC() As String
        Get
            HC = sHC
        End Get
        Set(ByVal Value As String)
            If Value <> "" Then
                sHC = Value.ToUpper()
            Else
                sHC = ""
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stored exactly as given, with no case change, unlike HC.
    ''' </summary>
    Public Property DC() As String
        Get
            DC = sDC
        End Get
        Set(ByVal Value As String)
            sDC = Value
        End Set
    End Property

    Public Property [Interface]() As String
        Get
            [Interface] = sInterface
        End Get
        Set(ByVal Value As String)
            sInterface = Value
        End Set
    End Property

    Public Property Misc() As Integer
        Get
            Misc = iMisc
        End Get
        Set(ByVal Value As Integer)
            iMisc = Value
        End Set
    End Property

    ''' <summary>
    ''' Kept as Int16, so an assigned value must fit between -32768 and 32767.
    ''' </summary>
    Public Property IoType() As Int16
        Get
            IoType = iIoType
        End Get
        Set(ByVal Value As Int16)
            iIoType = Value
        End Set
    End Property

    Public Property name() As String
        Get
            name = sName
        End Get
        Set(ByVal Value As String)
            sName = Value
        End Set
    End Property

    Public Property IOMIsc() As String
        Get
            IOMIsc = sIOMisc
        End Get
        Set(ByVal Value As String)
            sIOMisc = Value
        End Set
    End Property

End Class
