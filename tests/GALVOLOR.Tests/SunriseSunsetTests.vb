''' <summary>
''' The site's sunrise and sunset, which the engine's sunrise/sunset start times rest on.
''' </summary>
<Collection("Program")>
Public Class SunriseSunsetTests
    Private ReadOnly oProgram As ProgramFixture

    Public Sub New(ByVal fixture As ProgramFixture)
        oProgram = fixture
        oProgram.StartTrial()
    End Sub

    <Fact>
    Public Sub SunriseComesBeforeSunsetAtTheSite()
        ' Greenwich on the equinox: both within minutes of 06:00 and 18:00 UTC
        Dim dRise As Date = GALVOLOR.SunriseSunset.SunriseDay(51.48, 0, 2026, 3, 20, 0, False)
        Dim dSet As Date = GALVOLOR.SunriseSunset.SunsetDay(51.48, 0, 2026, 3, 20, 0, True)
        Assert.InRange(dRise, #3/20/2026 5:55:00 AM#, #3/20/2026 6:10:00 AM#)
        Assert.InRange(dSet, #3/20/2026 6:05:00 PM#, #3/20/2026 6:20:00 PM#)
    End Sub
End Class
