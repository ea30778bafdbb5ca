'*****************************************************************************************************
' HostExample
'
' A short example that plays the home-automation host (HomeSeer 2) for dalraTo: it creates HSPI,
' hands RegisterCallback its StandInHost, calls InitIO and then the host API, and prints what each
' call returned and what reached the stand-in host. The host licenses nothing, so the calls begin
' behind the licence gate; the example then presses the program's own Trial button on the
' plug-in's web server (TCPServerOption=1) as a user would, chooses the edition (the interview's
' first step) and goes on licensed by the trial: the host's two X10 valves run, the host's soil
' probe and thermometer are read, host events start and stop zones. It starts the stand-in for the
' outside web servers (stubs/WebServices) and points the framework's web proxy at it, so nothing
' the plug-in downloads leaves this machine. Its folder (the build output, a copy of the program's
' data tree) is the plug-in's data folder.
'*****************************************************************************************************
Imports System.Net
Imports System.Collections.Specialized

Module Program
    Private oHost As New StandInHost
    Private iShown As Integer

    Sub Main()
        Dim sFolder As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c)
        ' As the README's start sets http_proxy: every outside URL the plug-in downloads (the daily
        ' update check, weather, zip setup) goes to the outside-server stand-in on this machine.
        Dim oOutside As New WebServices.WebServicesServer(0, sFolder & "/weather.txt")
        oOutside.Start()
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:" & oOutside.Port)
        Dim iPort As Integer = FreePort()
        Dim sIni As String = "[Homeseer Devices]" & vbCrLf & "UseSQL=3" & vbCrLf & "Database=" & sFolder & "/Data/dalraTo/dalraTo.db" & vbCrLf &
                             "ServerPort=" & iPort & vbCrLf & "TCPServerOption=1" & vbCrLf & "Version=2" & vbCrLf
        ' The plug-in's settings: two zones whose valves the host switches by X10 (commands 2 s
        ' apart), the host's soil probe K1 as area 1's moisture sensor and its thermometer K2 as
        ' the temperature source. LoadSettings switches to a copy where zone J2 waters 12 minutes.
        sIni &= "WeatherSensorSource0=4" & vbCrLf & "TempDC=K2" & vbCrLf &
            "[RAIN8SETUP]" & vbCrLf & "X10InterfaceOption=2" & vbCrLf & "X10CommandDelay=2" & vbCrLf & "Rain8HcUcJ0=2" & vbCrLf &
            "[Rain8Units]" & vbCrLf & "X10:J:1=J1,60,false" & vbCrLf & "X10:J:2=J2,60,false" & vbCrLf &
            "[WIRING]" & vbCrLf & "Valve0_0=J1" & vbCrLf & "WireName0_0=Front Lawn" & vbCrLf & "Valve0_1=J2" & vbCrLf & "WireName0_1=Back Lawn" & vbCrLf &
            "[ZONES]" & vbCrLf & "MaxZones0=2" & vbCrLf & "Valve0_0=X10:J:1" & vbCrLf & "AutoMins0_0=10" & vbCrLf & "ManualMins0_0=5" & vbCrLf &
            "Valve0_1=X10:J:2" & vbCrLf & "AutoMins0_1=10" & vbCrLf & "ManualMins0_1=5" & vbCrLf &
            "[AREA]" & vbCrLf & "AreaName0=Front" & vbCrLf & "startTime10=06:00" & vbCrLf &
            "MeasuredDevice0=K1" & vbCrLf & "MeasuredDevice0Source=2" & vbCrLf
        Directory.CreateDirectory(sFolder & "/Config/Alternate")
        File.WriteAllText(sFolder & "/Config/dalraTo.ini", sIni)
        File.WriteAllText(sFolder & "/Config/Alternate/HostExample.ini", sIni.Replace("AutoMins0_1=10", "AutoMins0_1=12"))
        ' The interview's hardware step: the valves are X10 modules (sent through the host).
        File.WriteAllText(sFolder & "/Config/dalraTo_Interview.ini", "[Interview]" & vbCrLf & "Hardware_Rain8X10=1" & vbCrLf)
        oHost.SaveIniSetting("Settings", "gWebSvrSSLPort", "", "settings.ini")
        ' Two sensors the host already has, chosen above as the plug-in's soil and temperature
        ' sources; a host sensor device shows its reading as its value and its string.
        oHost.SetDeviceValue(oHost.NewDeviceCode("Garden Soil Probe", "K1"), 37)
        oHost.SetDeviceString("K1", "37")
        oHost.SetDeviceValue(oHost.NewDeviceCode("Garden Thermometer", "K2"), 64)
        oHost.SetDeviceString("K2", "64")

        Dim oPlugin As New GALVOLOR.HSPI()
        Show("RegisterCallback", Function() oPlugin.RegisterCallback(oHost))
        Show("InitIO", Function() oPlugin.InitIO(0))
        Show("ControlSystemsAsp dalraTo.asp?Page=status (before trial)", Function() Title(oPlugin.ControlSystemsAsp(New HostRequest("Page=status"), Nothing)))
        Show("web server /status (before trial)", Function() Title(Fetch(iPort, "/status", Nothing)))
        Dim iReads As Integer = oHost.PluginListReads
        WaitFor(Function() oHost.PluginListReads > iReads)
        Show("plug-in list read again by the licence timer", Function() oHost.PluginListReads > iReads)
        Show("web server /status (still unlicensed)", Function() Title(Fetch(iPort, "/status", Nothing)))

        Show("web server /registration Trial", Function() Title(Fetch(iPort, "/registration", New NameValueCollection From {{"Trial", "1st 15 Day Trial"}})))
        Show("web server /status (trial)", Function() Title(Fetch(iPort, "/status", Nothing)))
        ' The edition is the interview's first step, as after a trial in the tray.
        Show("web server /interview Version 2", Function() Title(Fetch(iPort, "/interview", New NameValueCollection From {{"Interview", "Version Configuration"}, {"Version", "2"}})))
        Show("status devices in the host", Function() oHost.Devices.FindAll(Function(d) d.dev_type_string = "Sprinkler Status").Count)
        Dim sStatus As String = sStatusHc()
        ' The plug-in reads its sensor sources on the licence timer's next tick.
        WaitFor(Function() oHost.DeviceString(StatusCode("Soil Moisture Sensor Area 1")).Contains("(HS)") And oHost.DeviceString(StatusCode("Temp Sensor")).Contains("(HS)"))
        Show("host soil sensor area 1 (from K1)", Function() Plain(oHost.DeviceString(StatusCode("Soil Moisture Sensor Area 1"))) & ", value " & oHost.DeviceValue(StatusCode("Soil Moisture Sensor Area 1")))
        Show("host temperature sensor value (from K2)", Function() oHost.DeviceValue(StatusCode("Temp Sensor")))

        Show("ListOfHSDevices", Function() String.Join(",", oPlugin.ListOfHSDevices().Keys))
        Act("SetManualControl J1 3:00", Sub() oPlugin.SetManualControl("J1", "3:00"))
        Show("ScheduledMinutes J1", Function() oPlugin.ScheduledMinutes("J1"))
        Act("SetManualControl J2 0:03", Sub() oPlugin.SetManualControl("J2", "0:03"))
        Act("SetIO " & sStatus & "45 on (area 1 runs now)", Sub() oPlugin.SetIO(Nothing, sStatus, "45", 2, 0, 0, 0))
        ' An evaluation the timer has running takes the request over; the valve follows it.
        WaitFor(Function() Reached("ExecX10 J1 ON") AndAlso oPlugin.CurrentSprinklerZone(0) <> "")
        Show("host valve J1 status (2 on, 3 off)", Function() oHost.DeviceStatus("J1"))
        Show("CurrentSprinklerZone(0)", Function() oPlugin.CurrentSprinklerZone(0))
        Show("NextSprinklerZone(0)", Function() oPlugin.NextSprinklerZone(0))
        Show("RemainingMinutes J1", Function() oPlugin.RemainingMinutes("J1"))
        Show("OverallStatus", Function() oPlugin.OverallStatus(True))
        ' A user switches a valve at the host: the host's device changes, then the host reports it.
        oHost.SetDeviceStatus("J1", 3)
        Dim dJ2Starts As Date = Now
        Act("HomeseerApp.HSEvent2 J1 off", Sub() oHost.EventCallbacks(0).HSEvent2("1", "1", "J", "3", "", ""))
        Show("CurrentSprinklerZone(0)", Function() oPlugin.CurrentSprinklerZone(0))
        ' J2's X10 command leaves the plug-in's queue X10CommandDelay after J1's.
        WaitFor(Function() Reached("ExecX10 J2 ON"))
        Show("host valve J2 status after its X10 ON (2 on, 3 off)", Function() oHost.DeviceStatus("J2"))
        ' When J2's 3 seconds are up, a user touches the host's Manual Override device: the
        ' plug-in evaluates again and ends J2's run.
        Threading.Thread.Sleep(Math.Max(0, CInt(3500 - (Now - dJ2Starts).TotalMilliseconds)))
        Act("HomeseerApp.X10Event " & sStatus & "95 on", Sub() oHost.EventCallbacks(0).X10Event("95", sStatus, 2, "", ""))
        WaitFor(Function() Reached("ExecX10 J2 OFF") AndAlso oPlugin.PreviousSprinklerZone(0) <> "")
        Show("host valve J2 status after its 3 seconds (2 on, 3 off)", Function() oHost.DeviceStatus("J2"))
        Show("PreviousSprinklerZone(0)", Function() oPlugin.PreviousSprinklerZone(0))
        oHost.SetDeviceStatus("J2", 2)
        Act("HSEvent J2 on", Sub() oPlugin.HSEvent(New Object() {"1", "2", "J", "2", "", ""}))
        WaitFor(Function() oPlugin.RemainingMinutes("J2") > 0)
        Show("RemainingMinutes J2", Function() oPlugin.RemainingMinutes("J2"))
        Act("SetIO " & sStatus & "45 off (area 1 stops)", Sub() oPlugin.SetIO(Nothing, sStatus, "45", 3, 0, 0, 0))
        WaitFor(Function() oHost.DeviceStatus("J2") = 3 And Reached("ExecX10 J2 OFF", 2))
        Show("host valve J2 status after the area stops (2 on, 3 off)", Function() oHost.DeviceStatus("J2"))
        Show("RemainingMinutes J2", Function() oPlugin.RemainingMinutes("J2"))
        ' A user ticks J2's Skip Cycle Today on the Zone Status page: J2 counts as watered today
        ' until a new day begins.
        Show("ControlSystemsAsp dalraTo.asp?Page=sprinkler Skip Cycle Today for J2", Function() Title(oPlugin.ControlSystemsAsp(New HostRequest("Page=sprinkler", "clientinput=1&complete=1&setwateredtoday1=on"), Nothing)))
        Show("Zone Status page, J2", Function() ZoneToday(oPlugin, 1))
        Act("ForceNewDay", Sub() oPlugin.ForceNewDay())
        Show("Zone Status page, J2", Function() ZoneToday(oPlugin, 1))
        Show("VideoAsp status poll", Function() oPlugin.VideoAsp(Nothing, Nothing))
        Show("OverallStatus", Function() oPlugin.OverallStatus(True))
        For Each sPage As String In {"status", "sprinkler", "runlist", "other"}
            Show("ControlSystemsAsp dalraTo.asp?Page=" & sPage, Function() Title(oPlugin.ControlSystemsAsp(New HostRequest("Page=" & sPage), Nothing)))
        Next
        For Each oLink As Object In oHost.Links.ToArray()
            Show(TypeName(oLink) & ".RedirPage", Function() oLink.RedirPage(New HostRequest("")))
        Next
        Show("ScheduledMinutes J2", Function() oPlugin.ScheduledMinutes("J2"))
        Show("LoadSettings HostExample", Function() oPlugin.LoadSettings("HostExample"))
        Show("ScheduledMinutes J2", Function() oPlugin.ScheduledMinutes("J2"))
        Act("ShutdownIO", Sub() oPlugin.ShutdownIO())
        Console.WriteLine("done")
        Environment.Exit(0)
    End Sub

    ''' <summary>Prints a call and its result, then every call that reached the host since the last one.</summary>
    Private Sub Show(ByVal sCall As String, ByVal oCall As Func(Of Object))
        Try
            Dim oResult As Object = oCall()
            Console.WriteLine("call " & sCall & " returned " & If(oResult Is Nothing, "(nothing)", CStr(oResult)))
        Catch ex As Exception
            Console.WriteLine("call " & sCall & " threw " & ex.Message)
        End Try
        ShowHost()
    End Sub

    Private Sub Act(ByVal sCall As String, ByVal oCall As Action)
        Show(sCall, Function()
                        oCall()
                        Return "(done)"
                    End Function)
    End Sub

    Private Sub ShowHost()
        SyncLock oHost.Received
            For i As Integer = iShown To oHost.Received.Count - 1
                Console.WriteLine("  host got " & oHost.Received(i))
            Next
            iShown = oHost.Received.Count
        End SyncLock
    End Sub

    ''' <summary>Waits up to 12 s (two ticks of the plug-in's unlicensed timer) for a condition.</summary>
    Private Sub WaitFor(ByVal oDone As Func(Of Boolean))
        Dim dUntil As Date = Now.AddSeconds(12)
        Do Until oDone() Or Now > dUntil
            Threading.Thread.Sleep(200)
        Loop
    End Sub

    ''' <summary>Whether a call has reached the host (so many times).</summary>
    Private Function Reached(ByVal sCall As String, Optional ByVal iTimes As Integer = 1) As Boolean
        SyncLock oHost.Received
            Return oHost.Received.FindAll(Function(s) s = sCall).Count >= iTimes
        End SyncLock
    End Function

    ''' <summary>The code of the status device the plug-in made in the host under a name.</summary>
    Private Function StatusCode(ByVal sName As String) As String
        Dim d As StandInHost.HostDevice = oHost.Devices.Find(Function(x) x.name = sName)
        If d Is Nothing Then Return ""
        Return d.hc & d.dc
    End Function

    Private Function sStatusHc() As String
        Return oHost.Devices.Find(Function(d) d.dev_type_string = "Sprinkler Status").hc
    End Function

    ''' <summary>What the Zone Status page offers for a zone today: to reset its watering or to skip it.</summary>
    Private Function ZoneToday(ByVal oPlugin As GALVOLOR.HSPI, ByVal iZone As Integer) As String
        Dim sPage As String = oPlugin.ControlSystemsAsp(New HostRequest("Page=sprinkler"), Nothing)
        If sPage.Contains("name='wateredtoday" & iZone & "'") Then Return "Reset to Allow Cycle Today"
        If sPage.Contains("name='setwateredtoday" & iZone & "'") Then Return "Skip Cycle Today"
        Return ""
    End Function

    ''' <summary>A status device's string without its HTML.</summary>
    Private Function Plain(ByVal sText As String) As String
        Return Text.RegularExpressions.Regex.Replace(sText, "<[^>]*>|&nbsp;", "").Trim()
    End Function

    Private Function Title(ByVal sPage As String) As String
        Dim i As Integer = sPage.IndexOf("<title>", StringComparison.OrdinalIgnoreCase)
        If i < 0 Then Return sPage.Length & " characters"
        Return sPage.Substring(i + 7, sPage.IndexOf("<", i + 7) - i - 7) & " (" & sPage.Length & " characters)"
    End Function

    Private Function Fetch(ByVal iPort As Integer, ByVal sPath As String, ByVal colForm As NameValueCollection) As String
        Using oClient As New WebClient()
            If colForm Is Nothing Then Return oClient.DownloadString("http://127.0.0.1:" & iPort & sPath)
            Return Text.Encoding.UTF8.GetString(oClient.UploadValues("http://127.0.0.1:" & iPort & sPath, colForm))
        End Using
    End Function

    Private Function FreePort() As Integer
        Dim oListener As New Sockets.TcpListener(IPAddress.Loopback, 0)
        oListener.Start()
        FreePort = CType(oListener.LocalEndpoint, IPEndPoint).Port
        oListener.Stop()
    End Function
End Module
