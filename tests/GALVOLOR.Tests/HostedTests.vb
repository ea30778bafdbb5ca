''' <summary>
''' The controller hosted. The program's state is global and the shared fixture already
''' runs a standalone HSPI in this process, so a hosted HSPI can't run here: these tests run the
''' example host (stubs/HostExample: the real HSPI in the hands of the stand-in host) once, as a
''' separate process in a copy of its folder, and read what it printed: each host call with its
''' result, and every call that reached the stand-in host.
''' </summary>
<Collection("Program")>
Public Class HostedTests
    Private Shared ReadOnly oRun As New Lazy(Of String)(AddressOf RunExample)
    Private Shared iOutsideServersPort As Integer
    Private Shared sPictures As String

    Public Sub New(ByVal fixture As ProgramFixture)
        iOutsideServersPort = fixture.OutsideServers.Port
    End Sub

    Private Shared Function RunExample() As String
        Dim sBuilt As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../stubs/HostExample/bin/Debug/net48"))
        Dim sFolder As String = Path.Combine(Path.GetTempPath(), "dalraTo-hosted-" & Guid.NewGuid().ToString("N"))
        For Each sFile As String In Directory.GetFiles(sBuilt, "*", SearchOption.AllDirectories)
            Dim sTarget As String = Path.Combine(sFolder, sFile.Substring(sBuilt.Length + 1))
            Directory.CreateDirectory(Path.GetDirectoryName(sTarget))
            File.Copy(sFile, sTarget)
        Next
        ' Two pictures whose names differ only by a space and an underscore: the start's rename of
        ' the first finds its new name taken.
        sPictures = Path.Combine(sFolder, "HTML", "dalraTo", "Pictures")
        Directory.CreateDirectory(sPictures)
        Using oBitmap As New Drawing.Bitmap(4, 3)
            oBitmap.Save(Path.Combine(sPictures, "Side Bed.jpg"), Drawing.Imaging.ImageFormat.Jpeg)
            oBitmap.Save(Path.Combine(sPictures, "Side_Bed.jpg"), Drawing.Imaging.ImageFormat.Jpeg)
        End Using
        Dim oStart As New ProcessStartInfo("mono", """" & Path.Combine(sFolder, "HostExample.exe") & """") With {.UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = sFolder}
        oStart.EnvironmentVariables("MONO_IOMAP") = "all"
        ' As the README's start does: the example's downloads (the update check of its new day) go
        ' to the fixture's outside-server stand-in instead of waiting out their 45 s timers.
        oStart.EnvironmentVariables("http_proxy") = "http://127.0.0.1:" & iOutsideServersPort
        Using oExample As Process = Process.Start(oStart)
            Dim sOutput As String = oExample.StandardOutput.ReadToEnd()
            oExample.WaitForExit()
            Return sOutput
        End Using
    End Function

    ''' <summary>
    ''' The result the example printed for a host call ("call &lt;sCall&gt; returned &lt;result&gt;"),
    ''' the first such line after sAfter when that is given.
    ''' </summary>
    Private Shared Function Result(ByVal sCall As String, Optional ByVal sAfter As String = "") As String
        Dim sOut As String = oRun.Value
        Dim i As Integer = sOut.IndexOf(sAfter, StringComparison.Ordinal)
        Dim sLine As String = "call " & sCall & " returned "
        If i >= 0 Then i = sOut.IndexOf(sLine, i, StringComparison.Ordinal)
        If i < 0 Then Return "(not printed)"
        i += sLine.Length
        Dim j As Integer = sOut.IndexOf(vbLf, i, StringComparison.Ordinal)
        If j < 0 Then j = sOut.Length
        Return sOut.Substring(i, j - i).TrimEnd(ChrW(13))
    End Function

    <Fact>
    Public Sub HostedStartRegistersMenusAndMakesStatusDevicesInTheHost()
        Dim sOut As String = oRun.Value
        Assert.Contains("host got RegisterMenu dalraTo Zone Status", sOut)
        Assert.Contains("host got RegisterEventCB 17 HomeseerApp", sOut)
        Assert.Contains("call status devices in the host returned 98", sOut)
        Assert.Contains("host got NewDeviceRef Site Status", sOut)
        Assert.True(File.Exists(Path.Combine(sPictures, "Side Bed.jpg")))
    End Sub

    <Fact>
    Public Sub HostApiAnswersFromTheZonesAndReportsToTheHost()
        Dim sOut As String = oRun.Value
        Assert.Equal("J1 (Front Lawn) with 3 Minutes Left", Result("OverallStatus"))
        Assert.Equal("5", Result("RemainingMinutes J2", "call HSEvent J2 on"))
        Assert.Contains("host got ValueChangeEvent", sOut.Substring(sOut.IndexOf("call HSEvent J2 on", StringComparison.Ordinal)))
        Assert.StartsWith("3,", Result("VideoAsp status poll"))
        Assert.Equal("(done)", Result("ShutdownIO"))
    End Sub

    <Fact>
    Public Sub PagesComeThroughTheHostsRequestObjectAndLinks()
        Dim sOut As String = oRun.Value
        Assert.Contains("call ControlSystemsAsp dalraTo.asp?Page=sprinkler returned    Zone Status", sOut)
        Assert.Contains("call ControlSystemsAsp dalraTo.asp?Page=runlist returned    Run List", sOut)
        Assert.Contains("call HSLinkClass.RedirPage returned <HTML><BODY onload=""window.parent.location.href='http://localhost:", sOut)
    End Sub

    <Fact>
    Public Sub UnlicensedHostKeepsCheckingAndStaysBehindTheGate()
        Dim sOut As String = oRun.Value
        Assert.Contains("call plug-in list read again by the licence timer returned True", sOut)
        Assert.Contains("call web server /status (still unlicensed) returned    Registration", sOut)
        Assert.Contains("call web server /status (trial) returned    General Status", sOut)
    End Sub

    ''' <summary>With X10InterfaceOption=2 the area's first valve goes on through the host's ExecX10.</summary>
    <Fact>
    Public Sub ValveCommandsThroughTheHostReachItsExecX10()
        Dim sOut As String = oRun.Value
        Dim iRun As Integer = sOut.IndexOf("call SetIO A45 on", StringComparison.Ordinal)
        Assert.True(iRun >= 0 AndAlso sOut.IndexOf("host got ExecX10 J1 ON", iRun, StringComparison.Ordinal) > 0, "ExecX10 J1 ON did not reach the host after the area run")
        Assert.Equal("2", Result("host valve J1 status (2 on, 3 off)"))
    End Sub

    ''' <summary>
    ''' The host's soil probe (area 1's HS soil source) and thermometer (HomeSeer temperature
    ''' source) are read into the status devices, and the clean-up keeps the probe in the host.
    ''' </summary>
    <Fact>
    Public Sub HostDevicesChosenAsSensorSourcesAreRead()
        Assert.Equal("37 (HS), value 3700", Result("host soil sensor area 1 (from K1)"))
        Assert.Equal("6400", Result("host temperature sensor value (from K2)"))
        Assert.DoesNotContain("host got DeleteDevice 1" & vbLf, oRun.Value.Replace(vbCr, ""))
    End Sub

    <Fact>
    Public Sub SetIOAreaOffSwitchesTheRunningValveOffAtTheHost()
        Assert.Equal("3", Result("host valve J2 status after the area stops (2 on, 3 off)"))
    End Sub

    <Fact>
    Public Sub SetManualControlSetsTheZonesManualMinutes()
        Assert.Equal("3", Result("ScheduledMinutes J1", "call SetManualControl J1 3:00"))
    End Sub

    <Fact>
    Public Sub CurrentSprinklerZoneIsTheValveTheAreaRuns()
        Assert.Equal("J1", Result("CurrentSprinklerZone(0)", "call SetIO A45 on"))
    End Sub

    <Fact>
    Public Sub NextSprinklerZoneIsTheAreasNextValveDue()
        Assert.Equal("J2", Result("NextSprinklerZone(0)", "call SetIO A45 on"))
    End Sub

    <Fact>
    Public Sub PreviousSprinklerZoneIsTheValveThatRanItsTime()
        Assert.Equal("J2", Result("PreviousSprinklerZone(0)"))
    End Sub

    ''' <summary>J2 marked watered today on the Zone Status page is due again after ForceNewDay.</summary>
    <Fact>
    Public Sub ForceNewDayClearsWateredToday()
        Assert.Equal("Reset to Allow Cycle Today > Skip Cycle Today", Result("Zone Status page, J2") & " > " & Result("Zone Status page, J2", "call ForceNewDay"))
    End Sub

    ''' <summary>The alternate configuration gives zone J2 12 minutes instead of 10.</summary>
    <Fact>
    Public Sub LoadSettingsSwitchesToTheAlternateConfiguration()
        Assert.Equal("10 > 12", Result("ScheduledMinutes J2") & " > " & Result("ScheduledMinutes J2", "call LoadSettings HostExample"))
    End Sub

    <Fact>
    Public Sub ListOfHSDevicesNamesTheZoneDevicesInTheHost()
        Assert.Contains("FRONT_LAWN", Result("ListOfHSDevices").Split(","c))
    End Sub
End Class
