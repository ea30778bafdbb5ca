'*****************************************************************************************************
' StandInHost
'
' Stand-in for the home-automation host program (HomeSeer 2) that loads dalraTo as a plug-in. The
' plug-in reaches it only late-bound: RegisterCallback gets this object as its form, asks it for
' version and GetHSIface (this object again), and from then on calls the members below. The host
' keeps its settings and devices in memory and does their work there: devices are created,
' found, switched (ExecX10) and read back; menus, pages and links are registered; log lines and
' e-mails are kept. Its plug-in list names only the unlicensed "dalraTo", so it licenses nothing.
' Every call that reaches it is also written to Received, which the example prints.
'*****************************************************************************************************
Public Class StandInHost
    Public ReadOnly Received As New List(Of String)
    Public ReadOnly Devices As New List(Of HostDevice)
    Public ReadOnly Settings As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public ReadOnly Links As New List(Of Object)
    Public ReadOnly EventCallbacks As New List(Of Object)
    Private iNextRef As Integer = 1
    Public PluginListReads As Integer

    Private Sub Note(ByVal sText As String)
        SyncLock Received
            Received.Add(sText)
        End SyncLock
    End Sub

    ' ---- identity, settings and plug-ins ---------------------------------------------------------
    Public Function version() As String
        Return "2.5.0.81"
    End Function

    Public Function GetHSIface() As Object
        Return Me
    End Function

    Public Function GetIniSetting(ByVal sSection As String, ByVal sKey As String, ByVal sDefault As String, ByVal sFile As String) As String
        Note("GetIniSetting " & sFile & " [" & sSection & "] " & sKey)
        Dim sValue As String = Nothing
        If Settings.TryGetValue(sFile & "|" & sSection & "|" & sKey, sValue) Then Return sValue
        Return sDefault
    End Function

    Public Sub SaveIniSetting(ByVal sSection As String, ByVal sKey As String, ByVal sValue As String, ByVal sFile As String)
        Settings(sFile & "|" & sSection & "|" & sKey) = sValue
    End Sub

    Public Function GetPluginsEX() As Object
        PluginListReads += 1
        Note("GetPluginsEX")
        Return New PluginEntry() {New PluginEntry With {.name = "dalraTo"}}
    End Function

    Public Sub RegisterMenu(ByVal sLink As String, ByVal sText As String, Optional ByVal sTitle As String = "")
        Note("RegisterMenu " & sLink & " " & sText)
    End Sub

    Public Sub RegisterPage(ByVal sPage As String, ByVal sPlugin As String, ByVal sInstance As String)
        Note("RegisterPage " & sPage)
    End Sub

    Public Sub RegisterLink(ByVal oLink As Object)
        Links.Add(oLink)
        Note("RegisterLink " & TypeName(oLink))
    End Sub

    Public Sub RegisterConfigLink(ByVal oLink As Object, ByVal sName As String)
        Links.Add(oLink)
        Note("RegisterConfigLink " & TypeName(oLink) & " " & sName)
    End Sub

    Public Sub RegisterLinkEx(ByVal oLink As Object, ByVal sName As String)
        Links.Add(oLink)
        Note("RegisterLinkEx " & TypeName(oLink) & " " & sName)
    End Sub

    Public Sub RegisterEventCB(ByVal iMask As Integer, ByVal oCallback As Object)
        EventCallbacks.Add(oCallback)
        Note("RegisterEventCB " & iMask & " " & TypeName(oCallback))
    End Sub

    ''' <summary>The next house code that no device uses (the letter's character code).</summary>
    Public Function GetNextFreeIOCode() As Short
        For Each c As Char In "ABCDEFGHIJKLMNOPQRSTUVWXYZ"
            If Not Devices.Exists(Function(d) d.hc = c) Then
                Note("GetNextFreeIOCode " & c)
                Return CShort(AscW(c))
            End If
        Next
        Return 0
    End Function

    Public Sub WriteLog(ByVal sType As String, ByVal sText As String)
        Note("WriteLog " & sType & ": " & sText)
    End Sub

    Public Sub SendEmail(ByVal sTo As String, ByVal sFrom As String, ByVal sSubject As String, ByVal sBody As String, Optional ByVal sAttachment As String = "")
        ' The mail is only recorded and never sent, unlike HomeSeer, which sends it.
        Note("SendEmail to " & sTo & " from " & sFrom & " subject " & sSubject & " attachment " & sAttachment)
    End Sub

    Public Sub Speak(ByVal sText As String)
        ' The text is only recorded, whereas HomeSeer speaks it aloud.
        Note("Speak " & sText)
    End Sub

    Public Function GetPageHeader(ByVal sTitle As String, ByVal sOnLoad As String, ByVal sHead As String, ByVal b1 As Boolean, ByVal b2 As Boolean, ByVal b3 As Boolean, ByVal b4 As Boolean, ByVal b5 As Boolean) As String
        Note("GetPageHeader " & sTitle)
        Return "<html><head><title>" & sTitle & "</title></head><body onload='" & sOnLoad & "'>"
    End Function

    Public Function StringItem(ByVal sText As String, ByVal iPosition As Integer, ByVal sDelimiter As String) As String
        Dim a() As String = Split(sText, sDelimiter)
        If iPosition >= 1 And iPosition <= a.Length Then Return a(iPosition - 1)
        Return ""
    End Function

    Public Function Sunrise() As String
        ' This stub returns fixed times, whereas HomeSeer works out sunrise and sunset from its
        ' location settings.
        Return "6:00 AM"
    End Function

    Public Function Sunset() As String
        Return "8:00 PM"
    End Function

    ' ---- devices ----------------------------------------------------------------------------------
    Private Function Find(ByVal sCode As String) As HostDevice
        Return Devices.Find(Function(d) String.Equals(d.hc & d.dc, sCode, StringComparison.OrdinalIgnoreCase))
    End Function

    Public Function DeviceExistsRef(ByVal sCode As String) As Integer
        Dim d As HostDevice = Find(sCode)
        If d Is Nothing Then Return -1
        Return d.ref
    End Function

    Public Function DeviceExists(ByVal sCode As String) As Integer
        Return DeviceExistsRef(sCode)
    End Function

    Public Function GetDeviceByRef(ByVal iRef As Integer) As Object
        Return Devices.Find(Function(d) d.ref = iRef)
    End Function

    Public Function GetDevice(ByVal iIndex As Integer) As Object
        If iIndex >= 1 And iIndex <= Devices.Count Then Return Devices(iIndex - 1)
        Return Nothing
    End Function

    Public Function DeviceCount() As Integer
        Return Devices.Count
    End Function

    Public Function NewDeviceRef(ByVal sName As String) As Integer
        Dim d As New HostDevice With {.name = sName}
        d.SetRef(iNextRef)
        iNextRef += 1
        Devices.Add(d)
        Note("NewDeviceRef " & sName & " = " & d.ref)
        Return d.ref
    End Function

    Public Function NewDeviceCode(ByVal sName As String, ByVal sCode As String) As String
        Dim d As HostDevice = GetDeviceByRef(NewDeviceRef(sName))
        d.hc = sCode.Substring(0, 1)
        d.dc = sCode.Substring(1)
        Return sCode
    End Function

    Public Function NewDevice(ByVal sName As String) As Object
        Return GetDeviceByRef(NewDeviceRef(sName))
    End Function

    Public Sub DeleteDevice(ByVal iRef As Integer)
        Devices.RemoveAll(Function(d) d.ref = iRef)
        Note("DeleteDevice " & iRef)
    End Sub

    Public Function GetDeviceEnumerator() As Object
        Return New DeviceEnumerator(Devices.ToArray())
    End Function

    Public Function DeviceStatus(ByVal sCode As String) As Integer
        Dim d As HostDevice = Find(sCode)
        If d Is Nothing Then Return 0
        Return d.Status
    End Function

    Public Sub SetDeviceStatus(ByVal sCode As String, ByVal iStatus As Integer)
        Dim d As HostDevice = Find(sCode)
        If d IsNot Nothing AndAlso d.Status <> iStatus Then
            d.Status = iStatus
            d.LastChange = Now
        End If
    End Sub

    Public Function DeviceValue(ByVal sCode As String) As Integer
        Dim d As HostDevice = Find(sCode)
        If d Is Nothing Then Return 0
        Return d.Value
    End Function

    Public Sub SetDeviceValue(ByVal sCode As String, ByVal iValue As Integer)
        Dim d As HostDevice = Find(sCode)
        If d IsNot Nothing Then d.Value = iValue
    End Sub

    ''' <summary>A plug-in reports a device's new value; the host stores it.</summary>
    Public Sub ValueChangeEvent(ByVal sCode As String, ByVal iValue As Integer)
        Note("ValueChangeEvent " & sCode & " = " & iValue)
        SetDeviceValue(sCode, iValue)
    End Sub

    Public Function DeviceString(ByVal sCode As String) As String
        Dim d As HostDevice = Find(sCode)
        If d Is Nothing Then Return ""
        Return d.Text
    End Function

    Public Sub SetDeviceString(ByVal sCode As String, ByVal sText As String, Optional ByVal bReset As Boolean = True)
        Dim d As HostDevice = Find(sCode)
        If d IsNot Nothing Then d.Text = sText
    End Sub

    Public Function DeviceLastChange(ByVal sCode As String) As Date
        Dim d As HostDevice = Find(sCode)
        If d Is Nothing Then Return Now
        Return d.LastChange
    End Function

    Public Sub SetDeviceLastChange(ByVal sCode As String, ByVal dWhen As Date)
        Dim d As HostDevice = Find(sCode)
        If d IsNot Nothing Then d.LastChange = dWhen
    End Sub

    ''' <summary>
    ''' Sends an X10 command to a device: ON sets its status to 2 (on), OFF to 3 (off), as the
    ''' host's device status does; a code the host doesn't know is only logged.
    ''' </summary>
    Public Sub ExecX10(ByVal sCode As String, ByVal sCommand As String, Optional ByVal iDim As Integer = 0, Optional ByVal iData As Integer = 0)
        ' Nothing is transmitted here, since the command only changes the stored device, whereas
        ' HomeSeer sends it out through its X10 interface.
        Note("ExecX10 " & sCode & " " & sCommand)
        Select Case UCase(Split(sCommand, " ")(0))
            Case "ON" : SetDeviceStatus(sCode, 2)
            Case "OFF" : SetDeviceStatus(sCode, 3)
        End Select
    End Sub

    Public Sub ExecX10NoLog(ByVal sCode As String, ByVal sCommand As String, Optional ByVal iDim As Integer = 0, Optional ByVal iData As Integer = 0)
        ExecX10(sCode, sCommand, iDim, iData)
    End Sub

    ''' <summary>A device the host made; its members are the ones the plug-in reads and sets late-bound.</summary>
    Public Class HostDevice
        Public name As String = ""
        Public location As String = ""
        Public hc As String = ""
        Public dc As String = ""
        Public [interface] As String = ""
        Public iomisc As String = ""
        Public misc As Integer
        Public iotype As Integer
        Public dev_type_string As String = ""
        Public Status As Integer = 3
        Public Value As Integer
        Public Text As String = ""
        Public LastChange As Date = Now
        Private iRef As Integer

        Public Sub SetRef(ByVal i As Integer)
            iRef = i
        End Sub

        Public Function ref(Optional ByVal o As Object = Nothing) As Integer
            Return iRef
        End Function
    End Class

    Public Class PluginEntry
        Public name As String
    End Class

    ''' <summary>Walks a snapshot of the device list the way the host's enumerator does.</summary>
    Public Class DeviceEnumerator
        Private ReadOnly aDevices() As HostDevice
        Private i As Integer

        Public Sub New(ByVal a() As HostDevice)
            aDevices = a
        End Sub

        Public Function Finished() As Boolean
            Return i >= aDevices.Length
        End Function

        Public Function CountChanged() As Boolean
            Return False
        End Function

        Public Function GetNext() As Object
            i += 1
            Return aDevices(i - 1)
        End Function
    End Class
End Class

''' <summary>The host's request object for a page: query string, form fields and server variables.</summary>
Public Class HostRequest
    Private ReadOnly oQuery As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly oForm As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly oServer As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Public Sub New(ByVal sQuery As String, Optional ByVal sForm As String = "")
        Fill(oQuery, sQuery)
        Fill(oForm, sForm)
        oServer("Host") = "localhost"
        oServer("AUTH_USER") = "admin"
    End Sub

    Private Shared Sub Fill(ByVal o As Dictionary(Of String, String), ByVal s As String)
        For Each sPair As String In Split(s, "&")
            If sPair = "" Then Continue For
            Dim a() As String = Split(sPair, "=", 2)
            o(Uri.UnescapeDataString(a(0))) = If(a.Length > 1, Uri.UnescapeDataString(a(1).Replace("+", " ")), "")
        Next
    End Sub

    Private Shared Function Item(ByVal o As Dictionary(Of String, String), ByVal sKey As String) As String
        Dim s As String = Nothing
        If o.TryGetValue(sKey, s) Then Return s
        Return ""
    End Function

    Public ReadOnly Property QueryString(ByVal sKey As String) As String
        Get
            Return Item(oQuery, sKey)
        End Get
    End Property

    Public ReadOnly Property Form(ByVal sKey As String) As String
        Get
            Return Item(oForm, sKey)
        End Get
    End Property

    Public ReadOnly Property ServerVariables(ByVal sKey As String) As String
        Get
            Return Item(oServer, sKey)
        End Get
    End Property
End Class
