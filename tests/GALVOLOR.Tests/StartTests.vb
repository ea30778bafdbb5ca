<Collection("Program")>
Public Class StartTests
    Private ReadOnly oProgram As ProgramFixture

    Public Sub New(ByVal fixture As ProgramFixture)
        oProgram = fixture
    End Sub

    <Fact>
    Public Sub StartMakesFoldersSchemaAndWebServer()
        Assert.True(Directory.Exists(Path.Combine(oProgram.DataPath, "Data", "dalraTo")))
        Assert.True(File.Exists(Path.Combine(oProgram.DataPath, "Data", "dalraTo", "dalraTo.db")))
        Assert.True(GALVOLOR.GlobalData.bDatabaseReady)
        Assert.Contains("<", oProgram.GetPage("/status"))
    End Sub
End Class
