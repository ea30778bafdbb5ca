' Saves posted values from the Rain8 setup pages into the RAIN8SETUP section of dalraTo.ini, and
' builds a small poll page that reloads itself. Each Accept routine reads a form field with hsForm
' and writes it with hs.SaveIniSetting; the field name is almost always the ini key itself or the
' key with an underscore before an index. The pump-selection routine walks the shared
' GlobalData.Rain8DeviceDictionary and saves a slave setting only for devices that match a module
' type from RTData. Rain8Device is the per-device record held in that dictionary, with simple
' properties and a small array of communication-test counters.
Partial Module Rain8ASP

    'EEPROM SETUP page
    Public Sub AcceptEEPROMSetup(ByVal oRequest As Object)
        Dim index As Short
        'Rain8Programming Port
        hs.SaveIniSetting("RAIN8SETUP", "Rain8ProgrammingPort", hsForm(oRequest, "Rain8ProgrammingPort"), "dalraTo.ini")
        'Rain8ModuleType (S04+)
        hs.SaveIniSetting("RAIN8SETUP", "Rain8ModuleType", hsForm(oRequest, "Rain8ModuleType"), "dalraTo.ini")
        'Rain8BankOption (0 or 8)
        hs.SaveIniSetting("RAIN8SETUP", "Rain8BankOption", hsForm(oRequest, "Rain8BankOption"), "dalraTo.ini")
        'Rain8X102ConfigOption (0=Only Allow Rain8 commands  1=Allow Rain8 and Rain8X10 commands)
        hs.SaveIniSetting("RAIN8SETUP", "Rain8X102Config", hsForm(oRequest, "Rain8X102Config"), "dalraTo.ini")
        'Rain8EPROMHouseCode
        hs.SaveIniSetting("RAIN8SETUP", "Rain8EPROMHouseCode", hsForm(oRequest, "Rain8EPROMHouseCode"), "dalraTo.ini")
        'TimerSeconds
        hs.SaveIniSetting("RAIN8SETUP", "TimerSeconds", hsForm(oRequest, "TimerSeconds"), "dalraTo.ini")
        'EPROM_UPBNID
        hs.SaveIniSetting("RAIN8SETUP", "EPROM_UPBNID", hsForm(oRequest, "EPROM_UPBNID"), "dalraTo.ini")
        'EPROM_UPBInputDID
        hs.SaveIniSetting("RAIN8SETUP", "EPROM_UPBInputDID", hsForm(oRequest, "EPROM_UPBInputDID"), "dalraTo.ini")
        'EPROM_UPBSwitchInput
        hs.SaveIniSetting("RAIN8SETUP", "EPROM_UPBSwitchInput", hsForm(oRequest, "EPROM_UPBSwitchInput"), "dalraTo.ini")
        'TimerEnable
        hs.SaveIniSetting("RAIN8SETUP", "TimerEnable", hsForm(oRequest, "TimerEnable"), "dalraTo.ini")
        'RFValve8Pump
        hs.SaveIniSetting("RAIN8SETUP", "RFValve8Pump", hsForm(oRequest, "RFValve8Pump"), "dalraTo.ini")

        'Rain8Timeouts
        For index = 0 To 7
            ' Eight timeouts are stored. The form field has an underscore but the ini key does
            ' not, so for index 3 the value of "Rain8Timeout_3" is saved as "Rain8Timeout3".
            hs.SaveIniSetting("RAIN8SETUP", "Rain8Timeout" & CShort(index), hsForm(oRequest, "Rain8Timeout_" & CShort(index)), "dalraTo.ini")
        Next index
    End Sub
    'AcceptSerialDriver
    Public Sub AcceptRain8NetDriver(ByVal oRequest As Object)
        Dim index As Short

        ' The upper bound is inclusive, so there is one pass per network master from 0 through
        ' RTData.rtiRain8NetMasterUbound. Rain8Key builds each name from a base name and the
        ' index. That same string serves as both the form field name and the ini key, so the page
        ' must name its inputs with Rain8Key's output.
        For index = 0 To RTData.rtiRain8NetMasterUbound
            'Rain8IP
            Dim sKey_Rain8IP As String = Rain8Key("Rain8IP", index)
            hs.SaveIniSetting("RAIN8SETUP", sKey_Rain8IP, hsForm(oRequest, sKey_Rain8IP), "dalraTo.ini")

            'Rain8Port
            Dim sKey_Rain8Port As String = Rain8Key("Rain8Port", index)
            hs.SaveIniSetting("RAIN8SETUP", sKey_Rain8Port, hsForm(oRequest, sKey_Rain8Port), "dalraTo.ini")

            'Rain8IP
            Dim sKey_Rain8IP_RC As String = Rain8Key("Rain8IP", index)
            hs.SaveIniSetting("RAIN8SETUP", sKey_Rain8IP_RC, hsForm(oRequest, sKey_Rain8IP_RC), "dalraTo.ini")
            'Rain8Driver
            Dim sKey_Rain8Driver As String = Rain8Key("Rain8Driver", index)
            hs.SaveIniSetting("RAIN8SETUP", sKey_Rain8Driver, hsForm(oRequest, sKey_Rain8Driver), "dalraTo.ini")
            'Rain8XapAddress
            Dim sKey_Rain8XapAddress As String = Rain8Key("Rain8XapAddress", index)
            hs.SaveIniSetting("RAIN8SETUP", sKey_Rain8XapAddress, hsForm(oRequest, sKey_Rain8XapAddress), "dalraTo.ini")
            'NetiomAddress
            Dim sKey_NetiomAddress As String = Rain8Key("NetiomAddress", index)
            hs.SaveIniSetting("RAIN8SETUP", sKey_NetiomAddress, hsForm(oRequest, sKey_NetiomAddress), "dalraTo.ini")
        Next
    End Sub
    ''' <summary>
    ''' The UPB driver has a single connection, so its keys are fixed names with no index, unlike
    ''' the per-master keys in AcceptRain8NetDriver.
    ''' </summary>
    Public Sub AcceptRain8UPBDriver(ByVal oRequest As Object)
        'Rain8UPBIP
        hs.SaveIniSetting("RAIN8SETUP", "Rain8UPBIP", hsForm(oRequest, "Rain8UPBIP"), "dalraTo.ini")
        'Rain8UPBPort
        hs.SaveIniSetting("RAIN8SETUP", "Rain8UPBPort", hsForm(oRequest, "Rain8UPBPort"), "dalraTo.ini")
        'Rain8UPBDriver
        hs.SaveIniSetting("RAIN8SETUP", "Rain8UPBDriver", hsForm(oRequest, "Rain8UPBDriver"), "dalraTo.ini")
        'Rain8UPBXapAddress
        hs.SaveIniSetting("RAIN8SETUP", "Rain8UPBXapAddress", hsForm(oRequest, "Rain8UPBXapAddress"), "dalraTo.ini")
        'NetiomAddressUPB
        hs.SaveIniSetting("RAIN8SETUP", "NetiomAddressUPB", hsForm(oRequest, "NetiomAddressUPB"), "dalraTo.ini")
    End Sub
    'AcceptX10Driver
    Public Sub AcceptRain8X10Driver(ByVal oRequest As Object)
        'Rain8X10Port
        hs.SaveIniSetting("RAIN8SETUP", "Rain8X10Port", hsForm(oRequest, "Rain8X10Port"), "dalraTo.ini")
        'Rain8X10IP
        hs.SaveIniSetting("RAIN8SETUP", "Rain8X10IP", hsForm(oRequest, "Rain8X10IP"), "dalraTo.ini")
        'X10Interface  0=ActiveHome  1=CM17  2=CM15  3=Ocelot  4=CM11  5=Homeseer Only
        hs.SaveIniSetting("RAIN8SETUP", "X10InterfaceOption", hsForm(oRequest, "X10InterfaceOption"), "dalraTo.ini")
        'X10XapTargetAddress0
        hs.SaveIniSetting("RAIN8SETUP", "X10XapTargetAddress0", hsForm(oRequest, "X10XapTargetAddress_0"), "dalraTo.ini")
    End Sub
    'RF driver HTML setup page options
    Public Sub AcceptRain8RFDriver(ByVal oRequest As Object)
        'Rain8RFPort
        hs.SaveIniSetting("RAIN8SETUP", "Rain8RFPort", hsForm(oRequest, "Rain8RFPort"), "dalraTo.ini")
        '0=HomeSeer Only  1=Use PSC02 and allow reading TX04  2=Use PSC05 and allow reading TX02
        hs.SaveIniSetting("RAIN8SETUP", "RFInterfaceOption", hsForm(oRequest, "RFInterfaceOption"), "dalraTo.ini")
        'X10XapTargetAddress1
        hs.SaveIniSetting("RAIN8SETUP", "X10XapTargetAddress1", hsForm(oRequest, "X10XapTargetAddress_1"), "dalraTo.ini")
    End Sub

    'Rain8 package master select
    Public Sub AcceptRain8RFPumpSelection(ByVal oRequest As Object)
        'Pump Options...
        If GlobalData.Rain8DeviceDictionary.Count > 0 Then
            ' The Count check only guards the loop; an empty dictionary saves nothing.
            For Each i As KeyValuePair(Of String, Rain8Device) In GlobalData.Rain8DeviceDictionary

                ' A device gets a slave setting only if its Version equals the second entry of
                ' RTData.rtsModuleType and its Valve is 8 or 16. Any other device leaves its
                ' existing ini entry untouched.
                If i.Value.Version = RTData.rtsModuleType(1) And (i.Value.Valve = 8 Or i.Value.Valve = 16) Then
                    ' The ini key uses the device code in upper case, but the form field uses it
                    ' as stored. For DC "a1", the value is read from "Slave_a1" and written as
                    ' "SlaveA1". DC is set to an empty string at construction, so ToUpper has a
                    ' value on a new device.
                    hs.SaveIniSetting("RAIN8SETUP", "Slave" & i.Value.DC.ToUpper, hsForm(oRequest, "Slave_" & i.Value.DC), "dalraTo.ini")
                End If

            Next
        End If

    End Sub

    ''' <summary>
    ''' Returns an HTML page that shows sText in small red type. On load, checkWDT waits 1000 ms and
    ''' then submits WDTForm by GET, so the page requests itself again about once a second while it
    ''' is open. On any exception the error is logged and an empty string is returned.
    ''' </summary>
    Public Function PollUpdate(ByVal sText As String) As String
        Try
            Dim strHTML As String
            Dim Page As String

            Using sb As FastString = New FastString()
                With sb
                    ' WDT stuff
                    .Add("<HTML><HEAD>")
                    .Add("<SCRIPT LANGUAGE='JavaScript'>")
                    .Add("function TriggerWDT(){")
                    .Add("  document.WDTForm.submit();")
                    .Add("}")
                    .Add("function checkWDT(){")
                    .Add("setTimeout('TriggerWDT()',1000);")
                    .Add("}")
                    .Add("</script>")
                    .Add("</HEAD>")
                    .Add("<BODY onLoad='checkWDT()'>")
                    ' The form's target depends on which server serves the pages. Without the
                    ' built-in TCP server it goes to the ASP page with Page=poll; with it, it goes
                    ' to the "\poll" path.
                    If Not TCPServerModule.bTCPServer Then
                        Page = "/dalraTo/dalraTo.asp?Page=poll"
                    Else
                        Page = "\poll"
                    End If
                    .Add("<form NAME='WDTForm' METHOD='get' ACTION='" & Page & "'>")
                    ' A GET submission replaces the query string of the action URL with the form
                    ' fields, so this hidden field is what carries page=poll on each refresh.
                    .Add("<input type='hidden' name='page' value='poll'>")
                    .Add("</form>")
                    .Add("<small><font color='red'>")
                    ' sText is added as raw HTML, so any markup in it renders as markup rather
                    ' than text.
                    .Add(sText)
                    .Add("</font></small>")
                    .Add("</BODY>")
                    .Add("</HTML>")
                    ' The built string is captured here, before the builder is disposed.
                    strHTML = .Value
                    .Dispose()
                End With
            End Using
            Return strHTML
        Catch ex As Exception
            ' The log entry records only the routine name, not the exception details.
            Call hsWritelog("dalraTo", "PollUpdate")
            Return ""
        End Try
    End Function
End Module

''' <summary>
''' Holds one device's settings and state. The ProgId attribute gives the class a COM name so it can
''' be created by that name.
''' </summary>
<System.Runtime.InteropServices.ProgId("Rain8Device_NET.Rain8Device")> Public Class Rain8Device
    Private sUnit As String
    Private iIndex As Short
    Private sDC As String
    Private iStatus As Short
    Private iTimeout As Short
    Private sVersion As String
    Private sValve As String
    Private bInUse As Boolean
    'additional variables
    Private bPump As Boolean
    Private sColor As String
    Private iInArea As Short
    Private sDisplayDC As String
    ''' <summary>
    ''' Five counters, indexes 0 through 4. IncrementCommTestResult adds to them and the default
    ''' CommTestResult property reads them.
    ''' </summary>
    Private iCommTestResult(4) As Integer

    ''' <summary>
    ''' InArea starts at -1, and DC, Unit, Version and Valve start as empty strings. Color and
    ''' DisplayDC are not set here and stay Nothing until assigned.
    ''' </summary>
    Sub Class_Initialize_Renamed()
        bInUse = False
        iInArea = -1
        sDC = ""
        sUnit = ""
        sVersion = ""
        sValve = ""
    End Sub

    ''' <summary>
    ''' Every new instance goes through Class_Initialize_Renamed, so the defaults above hold before
    ''' any property is set.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

    ' UPGRADE_NOTE: Class_Terminate was upgraded to Class_Terminate_Renamed. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="A9E4979A-37FA-4718-9994-97DD76ED70A7"'
    Sub Class_Terminate_Renamed()
    End Sub

    ''' <summary>
    ''' Clears counters 0, 1 and 2 only. Counters 3 and 4 keep their values.
    ''' </summary>
    Public Sub ResetCommTestResult()
        iCommTestResult(0) = 0
        iCommTestResult(1) = 0
        iCommTestResult(2) = 0
    End Sub

    Public Sub IncrementCommTestResult(ByVal iResult As Short)
        ' Only results 0 (wrong off) up to the array's upper bound (4) are counted. Negative or
        ' larger values are ignored.
        If iResult >= 0 And iResult <= UBound(iCommTestResult) Then
            ' For example, calling IncrementCommTestResult(2) twice after a reset makes
            ' CommTestResult(2) return 2.
            iCommTestResult(iResult) += 1
        Else
            Dim iNothing As Integer = 0
        End If
    End Sub

    Public Property index() As Short
        Get
            index = iIndex
        End Get
        Set(ByVal Value As Short)
            iIndex = Value
        End Set
    End Property

    Public Property InUse() As Boolean
        Get
            InUse = bInUse
        End Get
        Set(ByVal Value As Boolean)
            bInUse = Value
        End Set
    End Property

    Public Property InArea() As Short
        Get
            InArea = iInArea
        End Get
        Set(ByVal Value As Short)
            iInArea = Value
        End Set
    End Property

    Public Property Color() As String
        Get
            Color = sColor
        End Get
        Set(ByVal Value As String)
            sColor = Value
        End Set
    End Property

    Public Property Unit() As String
        Get
            Unit = sUnit
        End Get
        Set(ByVal Value As String)
            sUnit = Value
        End Set
    End Property

    Public Property DC() As String
        Get
            DC = sDC
        End Get
        Set(ByVal Value As String)
            sDC = Value
        End Set
    End Property

    Public Property DisplayDC() As String
        Get
            DisplayDC = sDisplayDC
        End Get
        Set(ByVal Value As String)
            sDisplayDC = Value
        End Set
    End Property

    Public Property Status() As Short
        Get
            Status = iStatus
        End Get
        Set(ByVal Value As Short)
            iStatus = Value
        End Set
    End Property

    Public Property TimeOut() As Short
        Get
            TimeOut = iTimeout
        End Get
        Set(ByVal Value As Short)
            iTimeout = Value
        End Set
    End Property
    ''' <summary>
    ''' Valve is held as a string. AcceptRain8RFPumpSelection compares it against 8 and 16.
    ''' </summary>
    Public Property Valve() As String
        Get
            Valve = sValve
        End Get
        Set(ByVal Value As String)
            sValve = Value
        End Set
    End Property
    ''' <summary>
    ''' AcceptRain8RFPumpSelection compares Version against RTData.rtsModuleType(1) to pick which
    ''' devices get a slave setting.
    ''' </summary>
    Public Property Version() As String
        Get
            Version = sVersion
        End Get
        Set(ByVal Value As String)
            sVersion = Value
        End Set
    End Property
    Public Property Pump() As Boolean
        Get
            Pump = bPump
        End Get
        Set(ByVal Value As Boolean)
            bPump = Value
        End Set
    End Property

    ''' <summary>
    ''' As the default property, it lets a device be indexed directly, so device(2) reads counter 2.
    ''' Unlike IncrementCommTestResult it has no range check, so an index outside 0 to 4 throws
    ''' IndexOutOfRangeException.
    ''' </summary>
    Default Public ReadOnly Property CommTestResult(ByVal iResult As Short) As Integer
        Get
            CommTestResult = iCommTestResult(iResult)
        End Get
    End Property

End Class
