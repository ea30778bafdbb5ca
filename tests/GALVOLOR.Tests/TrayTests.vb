Imports System.Reflection

''' <summary>
''' The tray's own jobs, on the tray form that the fixture handed to RegisterCallback: its poll of
''' /tray, its setup form and ini, its menus.
''' </summary>
<Collection("Program")>
Public Class TrayTests
    Private ReadOnly oProgram As ProgramFixture

    Public Sub New(ByVal fixture As ProgramFixture)
        oProgram = fixture
    End Sub

    Private Function Field(ByVal sName As String) As FieldInfo
        Return ProgramFixture.TrayField(sName)
    End Function

    Private Sub Invoke(ByVal sName As String, ParamArray aArgs() As Object)
        ProgramFixture.TrayMember(sName).Invoke(oProgram.Tray, aArgs)
    End Sub

    Private Function Icon() As Windows.Forms.NotifyIcon
        Return CType(Field("_NotifyIcon1").GetValue(oProgram.Tray), Windows.Forms.NotifyIcon)
    End Function

    <Fact>
    Public Sub PollShowsNextZoneAndNoticeThenAcknowledges()
        ' no acknowledgement pending from an earlier poll
        Field("bAcknowledge").SetValue(oProgram.Tray, False)
        Field("bAcknowledgeLocal").SetValue(oProgram.Tray, False)
        GALVOLOR.GlobalData.gClearNotifyMessage = False
        GALVOLOR.Common.TraceMessage("Rain inhibit", True, False)
        oProgram.Tray.GetTrayData()
        Assert.StartsWith("Next: ", Icon().Text)
        Assert.Equal("Rain inhibit", Icon().BalloonTipText)
        Assert.True(CBool(Field("bMessageDisplayed").GetValue(oProgram.Tray)))
        ' the notice was shown: the next poll carries the acknowledgement, which clears it
        GALVOLOR.GlobalData.gNotifyMessage = False
        oProgram.Tray.GetTrayData()
        Assert.True(CBool(Field("bAcknowledge").GetValue(oProgram.Tray)))
        oProgram.Tray.GetTrayData()
        Assert.False(GALVOLOR.GlobalData.gNotifyMessage)
    End Sub

    <Fact>
    Public Sub SetupFormSavesIniWhenHiddenAndInhibitDisablesLaunch()
        Dim sIni As String = Path.Combine(My.Application.Info.DirectoryPath, "Config", "dalraToTray.ini")
        Dim sShipped As String = File.ReadAllText(sIni)
        Try
            oProgram.Tray.Enabled = False
            Invoke("mnuTraySetup_Click", Nothing, EventArgs.Empty)   ' shown: read from the ini
            Assert.Equal("localhost", oProgram.Tray.aIP.Text)
            oProgram.Tray.aIP.Text = "127.0.0.1"
            oProgram.Tray.aLaunchInhibit.Checked = True
            Invoke("mnuTraySetup_Click", Nothing, EventArgs.Empty)   ' hidden: saved
            Dim sSaved As String = File.ReadAllText(sIni)
            Assert.Contains("IP=127.0.0.1" & vbCrLf, sSaved)
            Assert.Contains("Launch=1" & vbCrLf, sSaved)
            Invoke("mnuTraySetup_Click", Nothing, EventArgs.Empty)   ' shown again: read back
            Assert.Equal("127.0.0.1", oProgram.Tray.aIP.Text)
            Assert.False(oProgram.Tray.mnuLaunch.Enabled)
            ' The plug-in runs already: choosing Auto again leaves Launch off.
            oProgram.Tray.aLaunchAuto.Checked = True
            Assert.False(oProgram.Tray.mnuLaunch.Enabled)
        Finally
            File.WriteAllText(sIni, sShipped)
            oProgram.Tray.Enabled = False
            Invoke("mnuTraySetup_Click", Nothing, EventArgs.Empty)
            ProgramFixture.TrayField("sPort").SetValue(oProgram.Tray, CStr(oProgram.Port))
        End Try
    End Sub

    <Fact>
    Public Sub MenuOpensPageInIexploreWithSlash()
        ' a browser in place of Iexplore on PATH that writes down what it was asked to open
        Dim sBin As String = Path.Combine(oProgram.DataPath, "browser")
        Dim sSeen As String = Path.Combine(sBin, "seen.txt")
        Directory.CreateDirectory(sBin)
        File.WriteAllText(Path.Combine(sBin, "Iexplore"), "#!/bin/sh" & vbLf & "echo ""$@"" > '" & sSeen & "'" & vbLf)
        Process.Start("chmod", "+x " & Path.Combine(sBin, "Iexplore")).WaitForExit()
        Dim sPath As String = Environment.GetEnvironmentVariable("PATH")
        Environment.SetEnvironmentVariable("PATH", sBin & ":" & sPath)
        Try
            Invoke("mnuRunList_Click", Nothing, EventArgs.Empty)
            For i As Integer = 1 To 50
                If File.Exists(sSeen) Then Exit For
                Threading.Thread.Sleep(100)
            Next
            Assert.Equal("http://localhost:" & oProgram.Port & "/runlist", File.ReadAllText(sSeen).Trim())
        Finally
            Environment.SetEnvironmentVariable("PATH", sPath)
        End Try
    End Sub
End Class

''' <summary>
''' RESTART.exe, started as "RESTART.exe &lt;process name&gt;", waits for that process to end and then
''' starts dalraTo.exe from its own folder again.
''' </summary>
Public Class RestartTests
    <Fact>
    Public Sub RestartWaitsForTheProcessThenStartsTheTray()
        Dim sBin As String = AppDomain.CurrentDomain.BaseDirectory
        Dim sFolder As String = Path.Combine(Path.GetTempPath(), "dalraTo-restart-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(sFolder, "Config"))
        For Each sFile As String In {"RESTART.exe", "dalraTo.exe", "GALVOLOR.dll", "Mono.Data.Sqlite.dll", "MySql.Data.dll"}
            File.Copy(Path.Combine(sBin, sFile), Path.Combine(sFolder, sFile))
        Next
        ' the restarted tray only loads (Inhibit): its Load makes the Backup folder
        File.WriteAllText(Path.Combine(sFolder, "Config", "dalraToTray.ini"), "Launch=1" & vbCrLf)
        File.Copy("/bin/sleep", Path.Combine(sFolder, "waitme"))
        Process.Start("chmod", "+x " & Path.Combine(sFolder, "waitme")).WaitForExit()
        Dim oWaited As Process = Process.Start(Path.Combine(sFolder, "waitme"), "3")
        Dim oRestart As Process = Process.Start("mono", Path.Combine(sFolder, "RESTART.exe") & " waitme")
        Try
            Threading.Thread.Sleep(1500)
            Assert.False(Directory.Exists(Path.Combine(sFolder, "Backup")))
            For i As Integer = 1 To 150
                If Directory.Exists(Path.Combine(sFolder, "Backup")) Then Exit For
                Threading.Thread.Sleep(100)
            Next
            Assert.True(oWaited.HasExited)
            Assert.True(Directory.Exists(Path.Combine(sFolder, "Backup")))
        Finally
            For Each sPid As String In Directory.GetDirectories("/proc")
                Try
                    If File.ReadAllText(Path.Combine(sPid, "cmdline")).Contains(Path.Combine(sFolder, "dalraTo.exe")) Then
                        Process.GetProcessById(CInt(Path.GetFileName(sPid))).Kill()
                    End If
                Catch
                End Try
            Next
        End Try
    End Sub
End Class
