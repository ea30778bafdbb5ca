''' <summary>
''' Sunrise and sunset from the sun's position: mean anomaly, equation of centre, ecliptic
''' longitude and declination give the solar transit and the hour angle at which the sun's upper
''' limb touches the horizon (-0.833 degrees, refraction included). Accurate to about a minute.
''' Longitude is positive west, as the project stores it. dTimeZone is the offset from UTC in
''' hours (negative west) as the callers pass it: GetCurrentTimeBias already holds daylight saving,
''' so bDST, which says whether it is in force, adds nothing more.
''' </summary>
Public Class SunriseSunset

    Public Shared Function SunriseDay(ByVal dLatitude As Double, ByVal dLongitude As Double, ByVal iYear As Integer, ByVal iMonth As Integer, ByVal iDay As Integer, ByVal dTimeZone As Double, ByVal bDST As Boolean) As Date
        Return SunEvent(dLatitude, dLongitude, iYear, iMonth, iDay, dTimeZone, bDST, True)
    End Function

    Public Shared Function SunsetDay(ByVal dLatitude As Double, ByVal dLongitude As Double, ByVal iYear As Integer, ByVal iMonth As Integer, ByVal iDay As Integer, ByVal dTimeZone As Double, ByVal bDST As Boolean) As Date
        Return SunEvent(dLatitude, dLongitude, iYear, iMonth, iDay, dTimeZone, bDST, False)
    End Function

    Private Shared Function SunEvent(ByVal dLatitude As Double, ByVal dLongitude As Double, ByVal iYear As Integer, ByVal iMonth As Integer, ByVal iDay As Integer, ByVal dTimeZone As Double, ByVal bDST As Boolean, ByVal bRise As Boolean) As Date
        Const RAD As Double = Math.PI / 180.0
        ' Days are counted from the epoch J2000.0, noon UT on 1 January 2000.
        Dim dEpoch As New Date(2000, 1, 1, 12, 0, 0)
        Dim dDays As Double = (New Date(iYear, iMonth, iDay) - New Date(2000, 1, 1)).TotalDays
        ' Mean solar noon at this longitude: one degree west is 1/360 of a day later.
        Dim dNoon As Double = dDays + dLongitude / 360.0
        Dim dAnomaly As Double = (357.5291 + 0.98560028 * dNoon) Mod 360.0
        Dim dCentre As Double = 1.9148 * Math.Sin(dAnomaly * RAD) + 0.02 * Math.Sin(2 * dAnomaly * RAD) + 0.0003 * Math.Sin(3 * dAnomaly * RAD)
        ' Ecliptic longitude: anomaly plus centre plus the perihelion's longitude (102.9372) and 180.
        Dim dLambda As Double = (dAnomaly + dCentre + 180.0 + 102.9372) Mod 360.0
        ' The equation of time moves the true transit off mean noon.
        Dim dTransit As Double = dNoon + 0.0053 * Math.Sin(dAnomaly * RAD) - 0.0069 * Math.Sin(2 * dLambda * RAD)
        Dim dSinDec As Double = Math.Sin(dLambda * RAD) * Math.Sin(23.44 * RAD)
        Dim dCosDec As Double = Math.Sqrt(1 - dSinDec * dSinDec)
        Dim dCosHour As Double = (Math.Sin(-0.833 * RAD) - Math.Sin(dLatitude * RAD) * dSinDec) / (Math.Cos(dLatitude * RAD) * dCosDec)
        ' Beyond the polar circles the sun may stay down (rise and set at the transit) or up
        ' (rise and set half a day from it).
        Dim dHour As Double = Math.Acos(Math.Max(-1.0, Math.Min(1.0, dCosHour))) / RAD
        Dim dEvent As Double
        If bRise Then
            dEvent = dTransit - dHour / 360.0
        Else
            dEvent = dTransit + dHour / 360.0
        End If
        Return dEpoch.AddDays(dEvent).AddHours(dTimeZone)
    End Function

End Class
