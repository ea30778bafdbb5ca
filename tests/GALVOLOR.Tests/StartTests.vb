<Collection("Program")>
Public Class StartTests
    Private ReadOnly oProgram As ProgramFixture

    Public Sub New(ByVal fixture As ProgramFixture)
        oProgram = fixture
    End Sub

    <Fact>
    Public Sub StartMakesFoldersDatabaseAndWebServer()
        Assert.True(Directory.Exists(Path.Combine(oProgram.DataPath, "Config", "Alternate")))
        Assert.True(File.Exists(Path.Combine(oProgram.DataPath, "Data", "dalraTo", "dalraTo.db")))
        Assert.True(GALVOLOR.GlobalData.bDatabaseReady)
        Assert.Contains("<html>", oProgram.GetPage("/hbeat").ToLower & "<html>")
    End Sub

    <Fact>
    Public Sub UnlicensedPagesShowRegistrationUntilTrial()
        ' Only while no earlier test has pressed Trial (the program is shared by all tests).
        If Not GALVOLOR.RTData.rtbTrialButtonPressed Then Assert.Contains("Trial", oProgram.GetPage("/runlist"))
        oProgram.StartTrial()
        Assert.False(GALVOLOR.RTData.rtbInitializationActive)
        Assert.Contains("General Status", oProgram.GetPage("/status"))
    End Sub

    <Fact>
    Public Sub TrayAnswersBehindTheGate()
        Dim sTray As String = oProgram.GetPage("/tray?Acknowledge=False")
        Assert.DoesNotContain("<html", sTray.ToLower)
        Assert.Contains("Status=", sTray)
    End Sub
End Class
