' Computes the local time zone's bias in minutes, where UTC = local time + bias, adjusted for
' daylight saving now in effect.
Imports System.Globalization

Module TimeZoneNet


    Public Function GetCurrentTimeBias() As Integer

        Dim oTimeZone As TimeZone = System.TimeZone.CurrentTimeZone
        Dim bias As Integer
        Dim dtmSample As DateTime
        Dim utcOffset As TimeSpan

        ' Use a constant year to avoid leap year (Feb 29) date impact
        dtmSample = New DateTime(2000, 1, 1)
        ' Jan 1 2000 falls in daylight time in some southern zones, so its offset is reduced by
        ' that year's delta to give the standard offset.
        utcOffset = oTimeZone.GetUtcOffset(oTimeZone.ToLocalTime(dtmSample))
        If oTimeZone.IsDaylightSavingTime(oTimeZone.ToLocalTime(dtmSample)) Then
            utcOffset = utcOffset - oTimeZone.GetDaylightChanges(2000).Delta
        End If

        ' BIAS is based on UTC= local time + bias
        bias = -utcOffset.TotalMinutes

        ' Subtracts a fixed 60 minutes: UTC-5 gives 300, then 240 during daylight saving.
        If IsDaylightSavingsTime() Then
            bias = bias - 60
        End If

        GetCurrentTimeBias = bias

    End Function

    Public Function IsDaylightSavingsTime() As Boolean

        Dim oTimeZone As TimeZone = System.TimeZone.CurrentTimeZone
        Dim dltm As DaylightTime = oTimeZone.GetDaylightChanges(Now.Year)
        IsDaylightSavingsTime = System.TimeZone.IsDaylightSavingTime(Now, dltm)

    End Function

End Module
