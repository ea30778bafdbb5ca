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
