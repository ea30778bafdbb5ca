' Builds the sprinkler web page: each request refreshes weekly minutes, reads the area-sort
' setting, applies posted form changes only when the page reported a complete load, predicts the
' next watering time, then renders the screen. The module-level fields are state shared with the
' other members of this partial module.
Imports System.Security.Permissions

Partial Module SprinklerASP
    Const MANUAL_CYCLE As Boolean = True
    Const AUTO_CYCLE As Boolean = False
    ' these contants express the toggle bar state of the sprinklers. seasonal shutdown is when we shutoff due to rain or not watering this season of year.
    Const SEASONAL_SHUTDOWN_ON As String = "Seasonal or Emergency Shutdown"
    Const SEASONAL_SHUTDOWN_OFF As String = "Activate For Season"
    Dim dStartDate As DateTime
    Dim iZoneStop As Short
    Dim bAreaSort As Boolean
    Dim minuteCount As Integer
    Dim startDate2 As DateTime
    ''' <summary>
    ''' VB array bounds are inclusive upper bounds, so (7, 30) gives 8 by 31 cells.
    ''' </summary>
    Dim iMinutesUsed(7, 30) As Integer
    Dim iMinutesUsed2(7, 30) As Integer
    Dim TimesCollection(7, 30) As List(Of Times)
    Dim todayStartTime(7) As DateTime
    Dim bFirstZoneOfArea As Boolean

    Function SprinklerPage(ByVal RequestObject As Object) As String
        Return Sprinkler_ASP(RequestObject)
    End Function
    Private Function Sprinkler_ASP(ByVal oRequest As Object) As String
        Try

30:         MinutesForWeek()

            ' Quotes are stripped from the ini value, and a missing key yields "false".
            Dim SortKey As String = Replace(hs.GetIniSetting("Sprinklers", "SortKey", "false", "dalraTo_State.ini"), """", "")
            ' Only a case-insensitive "true" enables area sorting, so "True" gives True while
            ' "yes" or an empty value gives False.
            If SortKey <> "" Then
40:             bAreaSort = (SortKey.ToLower = "true")
            Else
                bAreaSort = False
            End If

50:         If hsForm(oRequest, "clientinput") <> "" Then
60:             If hsForm(oRequest, "complete") = "" Then
70:                 hsWritelog("dalraTo", "Rain8/Devices Changes not accepted due to detection of error during load of page")
                Else
90:                 ClientRequest(oRequest)
                End If
            End If
120:        gLastErrorNumber = ""
130:        If rtbDebugLog Then
140:            hsWritelog("dalraTo Debug", "SprinklerASP PredictNextWaterTime")
            End If
160:        PredictNextWaterTime()
170:        Return FormatScreen(oRequest)
        Catch e As Exception
220:        hsWritelogEx("dalraTo", "SprinklerASP", e.Message)
            ' Any exception is logged, and an empty string goes back to the caller in place of the
            ' page.
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' The script needs a form named sprinklers with an exit field, and it submits with exit set to
    ''' yes only if the user confirms.
    ''' </summary>
    Private Function ConfirmPopup() As String
        Using rr As New FastString
            With rr
                .Add("<script type='text/javascript'>" & vbCrLf)
                .Add("function verify(){" & vbCrLf)
                .Add("if (confirm('Are you certain you wish to terminate dalraTo?  If so it will be done within 60 seconds.')) {" & vbCrLf)
                .Add("document.sprinklers.exit.value='yes';" & vbCrLf)
                .Add("document.sprinklers.submit();" & vbCrLf)
                .Add("}}" & vbCrLf)
                .Add("</script>" & vbCrLf)
                ConfirmPopup = .Value
                .Dispose()
            End With
        End Using
    End Function

End Module
