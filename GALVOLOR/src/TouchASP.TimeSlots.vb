' Builds a semicolon-separated list of last valid time slots, one per client zone, by looking up
' each zone's area, and provides helpers that clamp a value to 0–100 as text and step back to the
' previous zone with wrap-around, using the shared zone maps.
Option Explicit On

Imports GALVOLOR.GlobalImports
Imports GALVOLOR.Modular

Partial Module TouchASP

    Private Function GetTimeSlots() As String
        Dim iArea As Int16
        Dim iZone As Int16
        Dim iZoneFromServer As Int16

        Using s As New FastString
            For iZone = 0 To iZoneClientUbound
                s.Add(";")
                iZoneFromServer = iZoneMapFromServer(iZone)
                ' An out-of-range mapped zone, or an area outside 0–7, falls back to area 0, so
                ' LastValidTimeSlot is only read at indexes 0–7.
                If iZoneFromServer < 0 Or iZoneFromServer > rtiZoneUbound Then
                    iArea = 0
                Else
                    iArea = rtiZoneArea(iZoneFromServer)
                    If iArea < 0 Or iArea > 7 Then
                        iArea = 0
                    End If
                End If
                s.Add(LastValidTimeSlot(iArea))
            Next
            ' Every entry was prefixed with ";", so dropping the first character leaves separators
            ' only between entries.
            GetTimeSlots = s.Value.Substring(1)
            s.Dispose()
        End Using

    End Function

    Private Function Limited(ByVal i As Int16) As String

        If i < 0 Then
            Limited = "0"
        ElseIf i > 100 Then
            Limited = "100"
        Else
            ' Values inside 0–100 convert implicitly to their decimal text, while 150 gives "100"
            ' and -3 gives "0".
            Limited = i
        End If
    End Function

    Private Function PriorClientZone(ByVal iZoneFromServer As Int16) As Int16
        Dim iZone As Int16
        Dim ErrorNumber As Integer

        Try
            ErrorNumber = 20
            iZone = iZoneMapFromServer(iZoneFromServer)
            ErrorNumber = 30
            iZone -= 1
            ErrorNumber = 40
            ' Stepping back from zone 0 wraps to iZoneClientUbound.
            If iZone < 0 Then
                ErrorNumber = 50
                iZone = iZoneClientUbound
                ErrorNumber = 60
            End If
            ErrorNumber = 70
            PriorClientZone = iZoneMapFromClient(iZone)
        Catch ex As Exception
            ErrorNumber = 90
            ' Any exception is logged with the zone appended to the method name, and 0 is
            ' returned.
            hsWriteLogEx("dalraTo", "PriorClientZone" & iZoneFromServer, ex.Message)
            PriorClientZone = 0
        End Try

    End Function

End Module
