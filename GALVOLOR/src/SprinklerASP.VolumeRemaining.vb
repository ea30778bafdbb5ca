' Formats the water a zone would use over a run time as a "|"-prefixed amount with a litre or
' gallon unit, or returns an empty string.
Partial Module SprinklerASP
    Private Function VolumeRemaining(izone As Integer, iRunSeconds As Integer) As String
        ' volume remaining
        Dim strS As String
        Dim strOut As String
        ' Gives an empty string unless the run time and the zone's flow or water rate are
        ' positive.
        If (RTData.rtiZoneFlow(izone) > 0 Or RTData.rtnZoneWaterRate(izone) > 0) And iRunSeconds > 0 Then
            If RTData.rtiZoneFlow(izone) > 0 Then
                ' Flow is treated as per minute, so flow 3 over 90 seconds gives 4.5, which
                ' Math.Round's default to-even rounding makes 4.
                strOut = "|" & Math.Round(CDbl(CSng(RTData.rtiZoneFlow(izone)) * CSng(iRunSeconds) / 60.0!))
            Else
                strOut = "|" & Math.Round(CDbl(RTData.rtnZoneWaterRate(izone) * iRunSeconds / 60.0!))
            End If
            ' Mid skips the leading "|", so amounts below 2 (including 0) drop the plural "s".
            If Val(Mid(strOut, 2)) < 2 Then
                strS = ""
            Else
                strS = "s"
            End If
            If RTData.rtbMetricRain Then
                strOut &= " ltr"
            Else
                strOut &= " gal"
            End If
            strOut &= strS
        Else
            strOut = ""
        End If
        Return strOut
    End Function

End Module
