'*****************************************************************************************************
' HostExample
'
' A short example that plays the home-automation host (HomeSeer 2) for dalraTo: it creates HSPI,
' hands RegisterCallback its StandInHost, calls InitIO and then the host API, and prints what each
' call returned and what reached the stand-in host. The host licenses nothing, so the calls begin
' behind the licence gate; the example then presses the program's own Trial button on the
' plug-in's web server (TCPServerOption=1) as a user would, and goes on licensed by the trial.
' Its folder (the build output, a copy of the program's data tree) is the plug-in's data folder.
'*****************************************************************************************************
Imports System.Net
Imports System.Collections.Specialized

Module Program
    Private oHost As New StandInHost
    Private iShown As Integer

    Sub Main()
        Dim sFolder As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c)
        Dim iPort As Integer = FreePort()
        Dim sIni As String = "[Homeseer Devices]" & vbCrLf & "UseSQL=3" & vbCrLf & "Database=" & sFolder & "/Data/dalraTo/dalraTo.db" & vbCrLf &
                             "ServerPort=" & iPort & vbCrLf & "TCPServerOption=1" & vbCrLf & "Version=2" & vbCrLf
        ' The plug-in's settings: two zones whose valves the host switches by X10, and the
        ' host's soil probe K1 as area 1's moisture sensor. LoadSettings switches to a copy.
        sIni &= "[RAIN8SETUP]" & vbCrLf & "X10InterfaceOption=2" & vbCrLf & "Rain8HcUcJ0=2" & vbCrLf &
            "[Rain8Units]" & vbCrLf & "X10:J:1=J1,60,false" & vbCrLf & "X10:J:2=J2,60,false" & vbCrLf &
            "[WIRING]" & vbCrLf & "Valve0_0=J1" & vbCrLf & "WireName0_0=Front Lawn" & vbCrLf & "Valve0_1=J2" & vbCrLf & "WireName0_1=Back Lawn" & vbCrLf &
            "[ZONES]" & vbCrLf & "MaxZones0=2" & vbCrLf & "Valve0_0=X10:J:1" & vbCrLf & "AutoMins0_0=10" & vbCrLf & "ManualMins0_0=5" & vbCrLf &
            "Valve0_1=X10:J:2" & vbCrLf & "AutoMins0_1=10" & vbCrLf & "ManualMins0_1=5" & vbCrLf &
            "[AREA]" & vbCrLf & "AreaName0=Front" & vbCrLf & "startTime10=06:00" & vbCrLf &
            "MeasuredDevice0=K1" & vbCrLf & "MeasuredDevice0Source=4" & vbCrLf
        Directory.CreateDirectory(sFolder & "/Config/Alternate")
        File.WriteAllText(sFolder & "/Config/dalraTo.ini", sIni)
        File.WriteAllText(sFolder & "/Config/Alternate/HostExample.ini", sIni)
        oHost.SaveIniSetting("Settings", "gWebSvrSSLPort", "", "settings.ini")
        ' A soil moisture probe the host already has; the settings above make it area 1's sensor.
        oHost.SetDeviceValue(oHost.NewDeviceCode("Garden Soil Probe", "K1"), 37)

        Dim oPlugin As New GALVOLOR.HSPI()
        Show("RegisterCallback", Function() oPlugin.RegisterCallback(oHost))
        Show("InitIO", Function() oPlugin.InitIO(0))
        Show("ControlSystemsAsp dalraTo.asp?Page=status (before trial)", Function() Title(oPlugin.ControlSystemsAsp(New HostRequest("Page=status"), Nothing)))
        Show("web server /status (before trial)", Function() Title(Fetch(iPort, "/status", Nothing)))
        Dim iReads As Integer = oHost.PluginListReads
        Dim dUntil As Date = Now.AddSeconds(12)
        Do While oHost.PluginListReads = iReads And Now < dUntil
            Threading.Thread.Sleep(200)
        Loop
        Show("plug-in list read again by the licence timer", Function() oHost.PluginListReads > iReads)
        Show("web server /status (still unlicensed)", Function() Title(Fetch(iPort, "/status", Nothing)))

        Show("web server /registration Trial", Function() Title(Fetch(iPort, "/registration", New NameValueCollection From {{"Trial", "1st 15 Day Trial"}})))
        Show("web server /status (trial)", Function() Title(Fetch(iPort, "/status", Nothing)))
        Show("status devices in the host", Function() oHost.Devices.FindAll(Function(d) d.dev_type_string = "Sprinkler Status").Count)

        Show("ListOfHSDevices", Function() String.Join(",", oPlugin.ListOfHSDevices().Keys))
        Show("NextSprinklerZone(0)", Function() oPlugin.NextSprinklerZone(0))
        Act("SetManualControl J1 0:00:03", Sub() oPlugin.SetManualControl("J1", "000:00:03"))
        Show("ScheduledMinutes J1", Function() oPlugin.ScheduledMinutes("J1"))
        Show("RemainingMinutes J1", Function() oPlugin.RemainingMinutes("J1"))
        Threading.Thread.Sleep(6000)
        Show("host valve J1 status after a timer tick (2 on, 3 off)", Function() oHost.DeviceStatus("J1"))
        Show("host area 1 soil sensor device value", Function() oHost.DeviceValue(sStatusHc() & "38"))
        Show("CurrentSprinklerZone(0)", Function() oPlugin.CurrentSprinklerZone(0))
        Show("PreviousSprinklerZone(0)", Function() oPlugin.PreviousSprinklerZone(0))
        Show("OverallStatus", Function() oPlugin.OverallStatus(True))
        Dim sStatus As String = sStatusHc()
        Act("SetIO " & sStatus & "95 on (manual override)", Sub() oPlugin.SetIO(Nothing, sStatus, "95", 2, 0, 0, 0))
        Act("HSEvent X10 J2 on", Sub() oPlugin.HSEvent(New Object() {"1", "2", "J", "2", "", ""}))
        Dim oEvents As Object = oHost.EventCallbacks(0)
        Act("HomeseerApp.X10Event J2 off", Sub() oEvents.X10Event("2", "J", 3, "", ""))
        Act("HomeseerApp.HSEvent2 J1 off", Sub() oEvents.HSEvent2("1", "1", "J", "3", "", ""))
        Show("VideoAsp status poll", Function() oPlugin.VideoAsp(Nothing, Nothing))
        Act("ForceNewDay", Sub() oPlugin.ForceNewDay())
        For Each sPage As String In {"status", "sprinkler", "runlist", "other"}
            Show("ControlSystemsAsp dalraTo.asp?Page=" & sPage, Function() Title(oPlugin.ControlSystemsAsp(New HostRequest("Page=" & sPage), Nothing)))
        Next
        For Each oLink As Object In oHost.Links.ToArray()
            Show(TypeName(oLink) & ".RedirPage", Function() oLink.RedirPage(New HostRequest("")))
        Next
        Show("LoadSettings HostExample", Function() oPlugin.LoadSettings("HostExample"))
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

    Private Function sStatusHc() As String
        Return oHost.Devices.Find(Function(d) d.dev_type_string = "Sprinkler Status").hc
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
