''' <summary>
''' Checks start-up through the shared "Program" fixture: the config folder and database exist,
''' pages stay behind the registration notice until a trial starts, and /tray returns plain status
''' text. Every test in the collection shares one fixture, so a trial started anywhere affects them
''' all, which is why the unlicensed page comes from the fixture's earlier capture.
''' </summary>
<Collection("Program")>
Public Class StartTests
    Private ReadOnly oProgram As ProgramFixture

    Public Sub New(ByVal fixture As ProgramFixture)
        oProgram = fixture
    End Sub

    <Fact>
    Public Sub StartMakesFoldersAndDatabase()
        Assert.True(Directory.Exists(Path.Combine(oProgram.DataPath, "Config", "Alternate")))
        Assert.True(File.Exists(Path.Combine(oProgram.DataPath, "Data", "dalraTo", "dalraTo.db")))
        Assert.True(GALVOLOR.GlobalData.bDatabaseReady)
    End Sub

    <Fact>
    Public Sub UnlicensedPagesShowRegistrationUntilTrial()
        ' The page the fixture fetched at the start, before any test could press Trial.
        Assert.Contains("Registration or Trial required to proceed", oProgram.UnlicensedRunList)
        Assert.Contains("name='Register'", oProgram.UnlicensedRunList)
        Assert.DoesNotContain("Run List", oProgram.UnlicensedRunList)
        ' Starting the trial must end initialization before the Run List page is served.
        oProgram.StartTrial()
        Assert.False(GALVOLOR.RTData.rtbInitializationActive)
        Assert.Contains("Run List", oProgram.GetPage("/runlist"))
    End Sub

    <Fact>
    Public Sub TrayAnswersBehindTheGate()
        Dim sTray As String = oProgram.GetPage("/tray?Acknowledge=False")
        ' The tray poll gets key=value text such as "Status=", not an HTML page.
        Assert.DoesNotContain("<html", sTray.ToLower)
        Assert.Contains("Status=", sTray)
    End Sub
End Class
