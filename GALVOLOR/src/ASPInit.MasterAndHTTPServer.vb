' Two setup routines reload runtime settings from dalraTo.ini into module-level variables that the
' rest of the program reads. MasterIni handles the watering restrictions: weekday, odd/even day,
' forecast, wind, temperature, ET, cycle limits and water tank. It toggles numbered hide flags as
' it goes and adjusts zone cycle limits when the global maximum changes. HTTPServerSetup reads the
' web interface settings, prebuilds HTML fragments and optionally creates the CommandFusion and
' HTTPServer objects. Both can be called again on reload, so objects that already exist are reused
' unless their settings demand a new one.
Option Strict Off
Option Explicit On


Imports System
Imports System.Data.SqlClient
Imports System.Math
Imports System.IO
Imports System.Web.HttpUtility
Imports Scheduler
Imports HomeSeerAPI

Partial Module ASPInit

#Region "HomeSeer Interface Sub Routines and Functions"

    Private Sub MasterIni()
        'all variables set here are considered RunTime Variables
        'and will be overwritten whenever the ini file is reloaded
        'or if a configuration variable changes
        Dim ErrStep As Integer
        Try
            Dim bb As Boolean = False
            Dim i As Int16
            For i = 0 To 6
                ' Any non-empty value marks that weekday as restricted. bb ends True if at least
                ' one of the seven days is set, so flag 2 is passed True only when no day is set.
                rtbAreaDontDayofWeek(i) = hs.GetIniSetting("DONTS", "DontDayOfWeek" & i, "", "dalraTo.ini") <> ""
                bb = bb Or rtbAreaDontDayofWeek(i)
            Next
            SetHideProperty(2, Not bb)
            ' re-initialize variables
            rtsDontVirtualDevice = UCase(Replace(hs.GetIniSetting("DONTS", "DontVirtualDevice", "", "dalraTo.ini"), """", ""))
            ' Values above 5 are lowered to 5, so a setting of 8 becomes 5. Nothing here raises
            ' values below any minimum.
            rtiForecastWithinDays = GetIniNumber("ForecastWithinDays0", 1, "DONTS")
            If rtiForecastWithinDays > 5 Then rtiForecastWithinDays = 5
            rtiForecastWithinLastDays = GetIniNumber("ForecastWithinDays1", 1, "DONTS")
            If rtiForecastWithinLastDays > 5 Then rtiForecastWithinLastDays = 5

            rtnForecastForInchesNext = InternationalDecimal(hs.GetIniSetting("DONTS", "ForecastForInches0", "0", "dalraTo.ini"))
            rtnForecastForInchesPrior = InternationalDecimal(hs.GetIniSetting("DONTS", "ForecastForInches1", "0", "dalraTo.ini"))
            rtnForecastForInchesToday = InternationalDecimal(hs.GetIniSetting("DONTS", "ForecastForInches2", "0", "dalraTo.ini"))


            rtbForecastWithin = (hs.GetIniSetting("DONTS", "ForecastWithin0", "", "dalraTo.ini") <> "")
            SetHideProperty(4, Not rtbForecastWithin)
            rtbForecastWithinLast = (hs.GetIniSetting("DONTS", "ForecastWithin1", "", "dalraTo.ini") <> "")
            SetHideProperty(5, Not rtbForecastWithinLast)
            rtbForecastWithinToday = (hs.GetIniSetting("DONTS", "ForecastWithin2", "", "dalraTo.ini") <> "")
            SetHideProperty(6, Not rtbForecastWithinToday)
            rtsDontWindSpeed = hs.GetIniSetting("DONTS", "DontWindSpeed", "", "dalraTo.ini")
            rtsDontTemperature = hs.GetIniSetting("DONTS", "DontTemperature", "", "dalraTo.ini")
            ' Val of the default empty string is 0, so the option is on only when the stored value
            ' is exactly 1.
            rtbContinueStartedAreas = Val(hs.GetIniSetting("DONTS", "ContinueStartedAreas", "", "dalraTo.ini")) = 1
            rtiWaterUseLimitOption = Val(hs.GetIniSetting("DONTS", "WaterUseLimitOption", "0", "dalraTo.ini"))
            rtiWaterUseLimit = Val(hs.GetIniSetting("DONTS", "WaterUseLimit", "", "dalraTo.ini"))
            SetHideProperty(7, rtsDontWindSpeed = "")
            SetHideProperty(21, rtsDontTemperature = "")

            ' A wind speed that is empty or not numeric falls back to 10. Flag 7 has already been
            ' set from whether the text is empty.
            If IsNumeric(rtsDontWindSpeed) Then
                rtiDontWindSpeed = InternationalDecimal(rtsDontWindSpeed)
            Else
                rtiDontWindSpeed = 10
            End If
            rtiDontWindMinutes = GetIniNumber("DontWindMinutes", 20, "DONTS")
            If rtsDontWindSpeed <> "" Then
                ' Wind checks run at a quarter of the wind window, with a 5 minute floor. 20
                ' minutes gives 5, 40 gives 10, and 12 gives 3, which is raised to 5.
                ' BackupWeather is called only when a wind limit is set.
                gAWSTime = rtiDontWindMinutes / 4
                If gAWSTime < 5 Then gAWSTime = 5
                Sprinklers.BackupWeather()
            Else
                gAWSTime = 30
            End If
            rtiDontTemperature = InternationalDecimal(rtsDontTemperature)
            rtbVirtualDeviceEnableOption = Val(hs.GetIniSetting("DONTS", "VirtualDeviceEnableOption", "0", "dalraTo.ini")) = 1
            SetHideProperty(9, rtsDontVirtualDevice = "")
            rtbDontOddDays = hs.GetIniSetting("DONTS", "DontOddDays", "", "dalraTo.ini") <> ""
            rtbDontEvenDays = hs.GetIniSetting("DONTS", "DontEvenDays", "", "dalraTo.ini") <> ""
            SetHideProperty(8, Not (rtbDontOddDays Or rtbDontEvenDays))
            Dim OldMaxCycles As Int16 = rtiMaxCycles
            rtiMaxCycles = GetIniNumber("MaxCycles", 24, "DONTS")
            'if maxcycles was changed then update zone values
            If (rtiMaxCycles <> OldMaxCycles) And rtbHWInitialized Then
                For i = 0 To rtiZoneUbound
                    rtiZoneMaxCycles(i) = rtiZoneMaxCycles(i) + (rtiMaxCycles - OldMaxCycles)
                Next i
                SaveState()
            End If
            ' With rtiVersion at 0, flag 25 is left as it was, per the existing comment.
            If rtiVersion = 0 Then
                'don't hide if conversion is in progress
            Else
                SetHideProperty(25, rtiMaxCycles = 0)
            End If
            rtnETDontLevel = GetSingle("ETDontLevel", 0.1, "DONTS")
            rtiETDontDays = GetIniNumber("ETDontDays", 1, "DONTS")
            rtbETDont = hs.GetIniSetting("DONTS", "ETDont", "", "dalraTo.ini") <> ""
            'have to call ETMaxDailyET after initialization of the dont variables
            rtnMaxDailyET = ETMaxDailyET(rtiETDontDays)
            ErrStep = 10
            Dim WaterTankMax As String = hs.GetIniSetting("Homeseer Devices", "WaterTankMax", "", "dalraTo.ini")
            ErrStep = 20
            Dim WaterTankMin As String = hs.GetIniSetting("Homeseer Devices", "WaterTankMin", "", "dalraTo.ini")
            ErrStep = 30
            Dim WaterTankRate As String = hs.GetIniSetting("Homeseer Devices", "WaterTankRate", "", "dalraTo.ini")
            Dim OldLevel As Integer = rtiWaterTankLevelMax
            rtiWaterTankLevelMax = Val(WaterTankMax)
            ' The current tank level is reset to the maximum only when the maximum has changed,
            ' for example from 500 to 600. Otherwise the running level is kept across reloads.
            If OldLevel <> rtiWaterTankLevelMax Then
                rtiWaterTankLevel = rtiWaterTankLevelMax
            End If
            rtiWaterTankLevelMin = Val(WaterTankMin)
            rtnWaterTankFillRatePerHour = Val(WaterTankRate)
        Catch ex As Exception
            ' A failure stops the routine at that setting. Variables assigned before it keep their
            ' new values, and later ones keep their previous values.
            hsWritelogEx("dalraTo", "MasterIni", ex.Message)
        End Try
    End Sub

#End Region
#Region "Initialization of TCPServer for dalraTo Web Interface"

    Public Sub HTTPServerSetup()
        Dim CFPort As Integer = 0
        Dim data As String = ""
        Try
            gBrowserWidth = Replace(hs.GetIniSetting("Homeseer Devices", "BrowserWidth", "", "dalraTo.ini"), """", "")
            gBrowserHeight = Replace(hs.GetIniSetting("Homeseer Devices", "BrowserHeight", "", "dalraTo.ini"), """", "")
            gBrowserX = Replace(hs.GetIniSetting("Homeseer Devices", "BrowserX", "", "dalraTo.ini"), """", "")
            gBrowserY = Replace(hs.GetIniSetting("Homeseer Devices", "BrowserY", "", "dalraTo.ini"), """", "")
            ' A standalone parent defaults the logo URL to "/status". Otherwise the default is
            ' "status" under HS3 or "/stat". A stored value overrides either default.
            If rtbParentIsStandAlone Then
                gmcsLogoURL = Replace(hs.GetIniSetting("Homeseer Devices", "branelorLogoURL", "/status", "dalraTo.ini"), """", "")
            Else
                Dim logourl As String
                If HS3 Then
                    logourl = "status"
                Else
                    logourl = "/stat"
                End If
                gmcsLogoURL = Replace(hs.GetIniSetting("Homeseer Devices", "branelorLogoURL", logourl, "dalraTo.ini"), """", "")
            End If
            ' Resizing needs both width and height above 100, and Val of an empty setting is 0.
            ' Width 800, height 600, X 0 and Y 0 give
            ' onload="javascript:window.resizeTo(800,600);window.moveTo(0,0);" followed by a
            ' space. A move alone needs both X and Y.
            If Val(gBrowserWidth) > 100 And Val(gBrowserHeight) > 100 Then
                If gBrowserX <> "" And gBrowserY <> "" Then
                    gOnLoad = "onload=""javascript:window.resizeTo(" & gBrowserWidth & "," & gBrowserHeight & ");window.moveTo(" & gBrowserX & "," & gBrowserY & ");"" "
                Else
                    gOnLoad = "onload=""javascript:window.resizeTo(" & gBrowserWidth & "," & gBrowserHeight & ");"" "
                End If
            Else
                If gBrowserX <> "" And gBrowserY <> "" Then
                    gOnLoad = "onload=""javascript:window.moveTo(" & gBrowserX & "," & gBrowserY & ");"" "
                Else
                    gOnLoad = ""
                End If
            End If

            GUIColor = Replace(hs.GetIniSetting("Homeseer Devices", "GUIColor", "#000000", "dalraTo.ini"), """", "")
            bca = Replace(hs.GetIniSetting("Homeseer Devices", "Background", "#204060", "dalraTo.ini"), """", "")
            styleSheet = Replace(hs.GetIniSetting("Homeseer Devices", "StyleSheet", "dalraToStyleNoBody.css", "dalraTo.ini"), """", "")
            ' A name not ending in css, compared in lower case, gets ".css" appended, so "Blue"
            ' becomes "Blue.css".
            If styleSheet = "" OrElse styleSheet.ToLower.EndsWith("css", StringComparison.Ordinal) Then
            Else
                styleSheet = styleSheet & ".css"
            End If
            'first if the user has a custom named css then dalraToxxxx.css is in the HTML directory
            If Not File.Exists(gDataPath & Slash & "HTML" & Slash & Replace(styleSheet, "/", Slash)) Then
                'if they don't have that file then use the file in the dalraTo directory
                If File.Exists(gDataPath & Slash & "dalraTo" & Slash & "HTML" & Slash & Replace(styleSheet, "/", Slash)) Then
                    ' The search order is the HTML folder, then the dalraTo HTML folder, then a
                    ' fixed fallback sheet. The prefix makes the path relative to the dalraTo
                    ' folder.
                    styleSheet = "dalraTo/" & styleSheet
                Else
                    styleSheet = "dalraTo/StyleNoBody.css"
                End If
            End If
            gLoginUserName = Replace(hs.GetIniSetting("Homeseer Devices", "LoginUserName", "", "dalraTo.ini"), """", "")
            If gLoginUserName Is Nothing Then
                gLoginUserName = ""
            End If
            ' The stored value passes through DeCryptVBS with "Login" before it is handed to
            ' CommandFusion below.
            gLoginPassword = DeCryptVBS(Replace(hs.GetIniSetting("Homeseer Devices", "LoginPassword", "", "dalraTo.ini"), """", ""), "Login")
            gHS2Headers = Val(hs.GetIniSetting("Homeseer Devices", "HS2Headers", "0", "dalraTo.ini")) <> 0
            gPictureLabel = Val(hs.GetIniSetting("Homeseer Devices", "PictureLabel", "0", "dalraTo.ini")) <> 0
            gZoneLabel = Val(hs.GetIniSetting("Homeseer Devices", "ZoneLabel", "0", "dalraTo.ini")) <> 0
            gServerPort = hs.GetIniSetting("Homeseer Devices", "ServerPort", "8008", "dalraTo.ini")
            Dim CFDomain As String = Replace(hs.GetIniSetting("Homeseer Devices", "CFDomain", "", "dalraTo.ini"), """", "")
            data = Replace(hs.GetIniSetting("Homeseer Devices", "CFPort", "", "dalraTo.ini"), """", "")
            ' CommandFusion is set up only when CFPort is numeric. The existing object is kept
            ' unless its port differs, so a change of CFDomain alone keeps the old object.
            ' ServerPort and Password are refreshed on every call.
            If IsNumeric(data) Then
                CFPort = CInt(data)
                If oCommandFusion Is Nothing Then oCommandFusion = New CommandFusion(gHostIP, CFPort, CFDomain)
                If oCommandFusion.Port <> CFPort Then
                    oCommandFusion = Nothing
                    oCommandFusion = New CommandFusion(gHostIP, CFPort, CFDomain)
                End If
                ' Under HS3 the port comes from the web server. Otherwise it comes from
                ' ServerPort, which defaults to 8008.
                If HS3 Then
                    oCommandFusion.ServerPort = hs.WebServerPort
                Else
                    oCommandFusion.ServerPort = gServerPort
                End If
                oCommandFusion.Password = gLoginPassword
            End If
            excludeHeaderAndFooter = hs.GetIniSetting("Homeseer Devices", "excludeHeaderAndFooter", "", "dalraTo.ini") <> ""
            gTableWidth = hs.GetIniSetting("Homeseer Devices", "TableWidth", "625", "dalraTo.ini") 'width for WebGUI Entry
            iconPixels = Replace(hs.GetIniSetting("Homeseer Devices", "iconPixels", "16", "dalraTo.ini"), """", "")
            ' This fragment starts in the middle of an img tag. A caller must write the opening of
            ' the tag and the icon name before it. With iconPixels 16 it begins ".gif' height='16'
            ' width='16'>". It then adds a blank spacer image, opens the next cell and opens a
            ' font tag in GUIColor.
            Using sb As New FastString
                With sb
                    .Add(".gif' height='")
                    .Add(iconPixels)
                    .Add("' width='")
                    .Add(iconPixels)
                    .Add("'><img alt=' ' src='/")
                    .Add("dalraTo")
                    .Add("/Images/Sensors/blank3.gif'></td><td valign='middle' align='left'>")
                    .Add("<font color='")
                    .Add(GUIColor)
                    .Add("'>")
                    iconSize = .Value
                    .Dispose()
                End With
            End Using
            bTCPDebug = (Val(hs.GetIniSetting("Homeseer Devices", "ServerDebug", "0", "dalraTo.ini")) = 1)
            ' Standalone mode forces the TCP server on, and the ini option is consulted only
            ' otherwise. If the Try above fails before this point, bTCPServer keeps its previous
            ' value.
            If rtbParentIsStandAlone Then
                bTCPServer = True 'standAlone always uses TCPServer
            Else
                bTCPServer = (Val(hs.GetIniSetting("Homeseer Devices", "TCPServerOption", "0", "dalraTo.ini")) = 1)
            End If
        Catch ex As Exception
            hsWritelogEx("dalraTo", "HTTPServerSetup CFPort=" & CFPort.ToString & "/" & data, ex.Message)
        End Try
        ' This runs even when reading the settings failed.
        If bTCPServer Then
            'Using HTTPServer2 facilitated the viewing of user comments, the entire section was totally rewritten
            Try
                ' The server is created only once. Later calls reuse it.
                If oHTTPServer Is Nothing Then oHTTPServer = New HTTPServer
            Catch ex As Exception
                hsWritelogEx("dalraTo", "HTTPServer2", ex.Message)
            End Try
            ' The file is created only while TCPtso is Nothing, so one debug file serves all later
            ' reloads. Slashes and colons in the current time text become underscores and commas
            ' are dropped, which makes the time usable in a file name.
            If bTCPDebug And TCPtso Is Nothing Then
                sPath = gDataPath & Slash & "Data" & Slash & "dalraTo" & Slash & "dalraTo_TCPServerDebug" & Replace(Replace(Replace(Now, "/", "_"), ":", "_"), ",", "") & ".txt" 'funky use of asterisk (*) in file names when special characters (:) are used
                Try
                    ' TextWriter.Synchronized serializes writes from concurrent threads. If
                    ' creation fails, TCPtso stays Nothing and the next call tries again.
                    TCPtso = TextWriter.Synchronized(File.CreateText(sPath))
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub

#End Region


End Module
