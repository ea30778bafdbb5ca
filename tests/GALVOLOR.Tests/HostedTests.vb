''' <summary>
''' Issue 12: the controller hosted. The program's state is global and the shared fixture already
''' runs a standalone HSPI in this process, so a hosted HSPI can't run here: these tests run the
''' example host (stubs/HostExample: the real HSPI in the hands of the stand-in host) once, as a
''' separate process in a copy of its folder, and read what it printed: each host call with its
''' result, and every call that reached the stand-in host.
''' </summary>
<Collection("Program")>
Public Class HostedTests
    Private Shared ReadOnly oRun As New Lazy(Of String)(AddressOf RunExample)
    Private Shared iOutsideServersPort As Integer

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

    <Fact>
    Public Sub HostedStartRegistersMenusAndMakesStatusDevicesInTheHost()
        Dim sOut As String = oRun.Value
        Assert.Contains("host got RegisterMenu dalraTo Zone Status", sOut)
        Assert.Contains("host got RegisterEventCB 17 HomeseerApp", sOut)
        Assert.Contains("call status devices in the host returned 98", sOut)
        Assert.Contains("host got NewDeviceRef Site Status", sOut)
    End Sub

    <Fact>
    Public Sub HostApiAnswersFromTheZonesAndReportsToTheHost()
        Dim sOut As String = oRun.Value
        Assert.Contains("call ScheduledMinutes J1 returned 10", sOut)
        Assert.Contains("call OverallStatus returned J1 (Front Lawn)", sOut)
        Assert.Contains("host got ValueChangeEvent", sOut.Substring(sOut.IndexOf("call HSEvent X10 J2 on", StringComparison.Ordinal)))
        Assert.Contains("call VideoAsp status poll returned 3,", sOut)
        Assert.Contains("call ShutdownIO returned (done)", sOut)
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
End Class
